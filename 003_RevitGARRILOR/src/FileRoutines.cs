using System;

namespace Revit.GARRILOR
{
    /// <summary>
    /// The update ini files. Reading and writing values are GARRILORRibbon.ReadValueFromIni and
    /// GARRILORRibbon.WriteorCreateValueAndIni.
    /// </summary>
    internal static class FileRoutines
    {
        /// <summary>
        /// Creates Documents\BradeRia Files\Updates\Updates2022.ini with each library at 1.0.0,
        /// the version the updater assumes for a new file.
        /// </summary>
        public static void CreateNewUpdateIni()
        {
            string UpdatesFolder = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\BradeRia Files\\Updates\\";
            System.IO.Directory.CreateDirectory(UpdatesFolder);
            string UpdateIni = UpdatesFolder + "Updates" + GARRILORRibbon.VersionYear + ".ini";
            foreach (var Library in new[] { "ParameterXfmr", "AddIns", "Bridge", "FormGraph", "Ribbon" })
            {
                GARRILORRibbon.WriteorCreateValueAndIni(UpdateIni, GARRILORRibbon.VersionYear + Library, "1.0.0");
            }
        }
    }
}
