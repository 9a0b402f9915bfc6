/*
 * Revit command that writes an updater executable from embedded resources to disk and launches it.
 * It prefers an Updates folder under the user's Documents when that path contains "C:", and
 * otherwise the temp folder, switching to the other location if the first write fails. Elevation
 * is requested when the add-in is loaded from a ProgramData path, and the launch is retried
 * without it if that fails. Any error is shown in a message box, and the command still returns
 * Succeeded.
 */
using System;

namespace Revit.GARRILOR
{
    [Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)]
    [Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)]
    [Autodesk.Revit.Attributes.Journaling(Autodesk.Revit.Attributes.JournalingMode.NoCommandData)]

    public class ManualUpdatesCheck : Autodesk.Revit.UI.IExternalCommand
    {
        public Autodesk.Revit.UI.Result Execute(Autodesk.Revit.UI.ExternalCommandData revit, ref string message, Autodesk.Revit.DB.ElementSet elements)
        {
            var personalDir = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            var path = personalDir + @"\BradeRia Files\Updates\";
            // CreateDirectory builds every missing folder in the chain and does nothing if the
            // folder exists, so the first write has a target even on a first run.
            System.IO.Directory.CreateDirectory(path);
            // The file name is prefixed with this year value: for example, 2022 yields
            // "2022BradeRiaWebUpdtr.exe".
            var year = GARRILORRibbon.VersionYear;
            try
            {
                var updaterPath = path + year + "BradeRiaWebUpdtr.exe";
                // A Documents folder whose path contains "C:" is tried first, with temp as the
                // fallback; for any other drive, the order is reversed.
                if (updaterPath.Contains("C:"))
                {
                    try
                    {
                        System.IO.File.WriteAllBytes(updaterPath, Ribbon.Properties.Resources._2022DaltaZa);
                    }
                    catch (Exception)
                    {
                        // If this second write also throws, control goes to the outer catch and
                        // nothing is launched.
                        updaterPath = System.IO.Path.GetTempPath() + year + "BradeRiaWebUpdtr.exe";
                        System.IO.File.WriteAllBytes(updaterPath, Ribbon.Properties.Resources._2022DaltaZa);
                    }
                }
                else
                {
                    try
                    {
                        updaterPath = System.IO.Path.GetTempPath() + year + "BradeRiaWebUpdtr.exe";
                        System.IO.File.WriteAllBytes(updaterPath, Ribbon.Properties.Resources._2022DaltaZa);
                    }
                    catch (Exception)
                    {
                        updaterPath = path + year + "BradeRiaWebUpdtr.exe";
                        System.IO.File.WriteAllBytes(updaterPath, Ribbon.Properties.Resources._2022DaltaZa);
                    }
                }
                var oInf = new System.Diagnostics.ProcessStartInfo();
                // Major version 6 and above is Windows Vista or later, where the runas verb raises
                // a UAC elevation prompt.
                if (System.Environment.OSVersion.Version.Major >= 6)
                {
                    // Lowercasing makes the check case-insensitive; only installs under a
                    // ProgramData path ask for elevation.
                    if (typeof(GARRILORRibbon).Assembly.Location.ToLower().Contains("programdata"))
                    {
                        oInf.Verb = "runas";
                    }

                }

                oInf.UseShellExecute = true;
                oInf.FileName = updaterPath;
                try
                {
                    System.Diagnostics.Process.Start(oInf);
                }
                catch (Exception)
                {
                    // Clearing the verb retries as a normal launch, for example after the
                    // elevation prompt is declined.
                    oInf.Verb = "";
                    System.Diagnostics.Process.Start(oInf);
                }
            }
            catch (Exception e)
            {
                // Write or launch errors end up here, but the result stays Succeeded, so Revit
                // records no failure.
                System.Windows.Forms.MessageBox.Show("Error loading updater: " + e.Message);
            }
            return Autodesk.Revit.UI.Result.Succeeded;
        }
    }
}
