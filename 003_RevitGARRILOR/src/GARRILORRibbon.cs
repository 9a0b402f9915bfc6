/*
 * Adds a custom ribbon tab to Revit and runs background housekeeping around it. OnStartup decides
 * whether to build the ribbon and attaches handlers. The ApplicationInitialized handler shows a
 * notice when a scheduled automation task matches this Revit version. The DocumentOpened handler
 * appends a line to a model-open log and shows a notice when a model's tracked Excel files have
 * changed. OnShutdown compares installed library versions with a downloaded or networked list and
 * may launch an updater. Settings are kept in plain "[Key]=Value" text files that ReadValueFromIni
 * and WriteorCreateValueAndIni read and write.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Windows.Media.Imaging;

using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB.Events;
using System.IO.Compression;

using System.Runtime.InteropServices;

using System.Windows.Forms;

using System.Net;
using System.Diagnostics;

using WinForms = System.Windows.Forms;

using Microsoft.Win32;
using System.Drawing;
using Properties = Ribbon.Properties;
using Autodesk.Revit.DB.ExtensibleStorage;
using Microsoft.VisualBasic;



namespace Revit.GARRILOR
{
    /// <summary>
    /// Revit calls OnStartup when it loads this add-in and OnShutdown when it closes. The
    /// ExternalEvent fields are filled later by the event handlers, so they stay null until a
    /// matching notice is shown.
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    [Journaling(JournalingMode.NoCommandData)]
    public class GARRILORRibbon : IExternalApplication
    {
        /// <summary>
        /// These folder paths are resolved once, when the class is first used, and are shared by
        /// every method. The roaming application-data folder holds the per-user add-in manifest
        /// that OnStartup may delete.
        /// </summary>
        private static string UserAppDataPath = Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData);
        /// <summary>
        /// This is the machine-wide program-data folder, where OnStartup looks for the
        /// install-manager add-in bundle.
        /// </summary>
        private static string AppDataPath = Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData);
        /// <summary>
        /// My Documents is the root for the settings ini, the automation task list, the model-open
        /// log and the updates folder.
        /// </summary>
        private static string MyDocsPath = Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);
        /// <summary>
        /// This year string is built into file names, ini keys, update URLs and the dll names that
        /// are swapped in assembly paths. OnStartup also compares it to Revit's VersionNumber to
        /// decide whether to build the ribbon.
        /// </summary>
        public const string VersionYear = "2022";


        /// <summary>
        /// This field is created in OnOpen just before the Excel-change notice is built with this
        /// instance, so the event already exists when the notice is given this object.
        /// </summary>
        public Autodesk.Revit.UI.ExternalEvent ShouldOpenDraftXL = null;

        /// <summary>
        /// This field is created in OnApplicationInitialized before the automation notice is built
        /// with this instance.
        /// </summary>
        public Autodesk.Revit.UI.ExternalEvent ShouldStartRFAutomation = null;


        /// <summary>
        /// This Win32 import returns the handle of the window that currently has keyboard focus.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("user32.dll")]
        private static extern IntPtr GetForegroundWindow();

        /// <summary>
        /// This Win32 import copies up to count minus one characters of a window's title into the
        /// buffer and returns the number copied, or 0 on failure or an empty title.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("user32.dll")]
        private static extern int GetWindowText(IntPtr hWnd, System.Text.StringBuilder text, int count);

        /// <summary>
        /// Returns the title of the foreground window, or null when the title is empty or cannot be
        /// read. Titles longer than 255 characters are cut short, because the buffer and the count
        /// are both 256.
        /// </summary>
        private string GetActiveWindowTitle()
        {
            IntPtr handle = IntPtr.Zero;
            System.Text.StringBuilder Buff = new System.Text.StringBuilder(256);
            handle = GetForegroundWindow();

            // A result of 0 covers both "no title" and "call failed", so both cases give null.
            if (GetWindowText(handle, Buff, 256) > 0)
            {
                return Buff.ToString();
            }
            return null;
        }

   

        /// <summary>
        /// Entry point called by Revit. When it returns Failed, Revit reports that the add-in did
        /// not start. Any exception raised while building the ribbon is shown in a message box and
        /// also ends in Failed.
        /// </summary>
        public Autodesk.Revit.UI.Result OnStartup(UIControlledApplication application)
        {
            try
            {
                Autodesk.Revit.ApplicationServices.ControlledApplication app = application.ControlledApplication;

                // This path points to the manifest of an install-manager bundle under the common
                // program-data folder. When that manifest exists, the first branch below is
                // skipped.
                string AddInFilePath = AppDataPath + "\\Autodesk\\ApplicationPlugins\\ZenvaRexToolsInstallManager2022.bundle" + "\\ZenvaRexToolsInstallManager2022.addin";

         
                // This is the same settings ini that CreateGARRILORRibbon reads later, with one
                // difference: here the network-settings redirection is not applied.
                string IniFilePath = MyDocsPath + "\\BradeRia Files\\RFSettings.ini";

                // ReadValueFromIni returns "" for a missing file or key, and the value test is
                // case sensitive. So this branch runs only when the manifest is absent and the ini
                // holds the exact text "True". In that case no ribbon is built on this start.
                if (!File.Exists(AddInFilePath) && ReadValueFromIni("CreatedByInstallManager2022", IniFilePath) == "True")
                {
                    try
                    {
                        // The ini is deleted first. If that throws, the catch below also skips
                        // deleting the per-user manifest.
                        File.Delete(IniFilePath);
                        // This per-user manifest path is fixed to the 2022 folder rather than
                        // built from VersionYear.
                        string oldAddinFile = UserAppDataPath + "\\Autodesk\\Revit\\Addins\\2022\\ZenvarexToolsForRevit2022.addin";
                        File.Delete(oldAddinFile);
                    }
                    catch (Exception)
                    { }
                }
                else
                {
                    // VersionNumber is a string such as "2022". Any other Revit version stops
                    // startup here with Failed, before the ribbon or the event handlers are set
                    // up.
                    if (app.VersionNumber.ToString() != VersionYear)
                    {
                        return Autodesk.Revit.UI.Result.Failed;
                    }
                    // Reads the show/hide flags and creates the tab, panels and buttons. An
                    // exception thrown in here goes to the catch at the end of this method.
                    CreateGARRILORRibbon(application);
                }
                // The handlers are attached in both branches above. So model-open logging and the
                // notices run even on a start where the ribbon was not built.
                if (app != null)
                {
               
                    // OnOpen runs for every document Revit opens, including documents opened
                    // through the API or by other add-ins.
                    app.DocumentOpened += new EventHandler<Autodesk.Revit.DB.Events.DocumentOpenedEventArgs>(OnOpen);
                    // OnApplicationInitialized runs once, after Revit has finished starting, when
                    // a UIApplication can be created.
                    app.ApplicationInitialized += new EventHandler<Autodesk.Revit.DB.Events.ApplicationInitializedEventArgs>(OnApplicationInitialized);
                }
                return Autodesk.Revit.UI.Result.Succeeded;
            
        }
            catch (Exception ex)
            {
                // The full exception text, stack trace included, is shown so the failing step can
                // be found.
                System.Windows.Forms.MessageBox.Show(ex.ToString(), "Ribbon");
                return Autodesk.Revit.UI.Result.Failed;
            }
        }


        /// <summary>
        /// Shows a modeless notice when the automation task list holds at least one task for the
        /// running Revit version. The notice stays open while Revit keeps running.
        /// </summary>
        public void OnApplicationInitialized(object obj, Autodesk.Revit.DB.Events.ApplicationInitializedEventArgs args)
        {

            // The sender of ApplicationInitialized is the database-level Application. It is
            // wrapped in a UIApplication so the notice can work with the UI.
            var app = obj as Autodesk.Revit.ApplicationServices.Application;
            UIApplication uiapp = new UIApplication(app);

            string myDocsPath = null;
            myDocsPath = Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);

            // This re-reads My Documents rather than using MyDocsPath, so it gives the same
            // folder. The task list sits beside the model-open log written by OnOpen.
            string NoticesFlagFilePath = myDocsPath + "\\BradeRia Files\\RFAutomation\\RFAutomationTaskList.txt";

            if (File.Exists(NoticesFlagFilePath))
            {
      

                bool IsThereAnAutomationTask = false;
                string[] filelines = File.ReadAllLines(NoticesFlagFilePath);

                // Each line is split on tabs and only the third field is checked. The loop stops
                // at the first match.
                foreach (var line in filelines)
                {
                    var fields = line.Split('\t');
                    string thisValue = "";
                    try
                    {
                        // A line with fewer than three fields leaves thisValue as "". An empty
                        // string never equals a version number, so such lines never count as a
                        // task.
                        if (fields.Length > 2)
                        {
                            thisValue = fields[2];
                        }
                        // Example: a line "A\tB\t2022" matches when Revit's VersionNumber is
                        // "2022". The same line is ignored under any other version.
                        if (thisValue == app.VersionNumber.ToString())
                        {
                            IsThereAnAutomationTask = true;
                            break;
                        }
                    }
                    catch (Exception)
                    { }
                }

                if (IsThereAnAutomationTask == true)
                {
                    // The handler and the ExternalEvent are created here, inside a Revit event
                    // callback. They are stored before the notice is built, so the event exists
                    // once the notice holds this instance.
                    StartRFAutomationHandler handle2 = new StartRFAutomationHandler();
                    this.ShouldStartRFAutomation = ExternalEvent.Create(handle2);

                    ModelessRFAutomationNotice RFAutomationNotice = new ModelessRFAutomationNotice(this,uiapp);

                    // GetWorkingArea returns the area of the screen that holds the form, minus the
                    // taskbar. This keeps the centred position on that monitor.
                    Rectangle screen = System.Windows.Forms.Screen.GetWorkingArea(RFAutomationNotice);
                    // Centres the notice in the working area: with a 1920x1040 working area at the
                    // origin and a 400x200 form, the form lands at (760, 420).
                    RFAutomationNotice.Location = new System.Drawing.Point(screen.Left + screen.Width / 2 - RFAutomationNotice.Size.Width / 2, screen.Top + screen.Height / 2 - RFAutomationNotice.Size.Height / 2);
                    // Show is modeless. Revit keeps running while the notice is open.
                    RFAutomationNotice.Show();
                }

            }
        }



        /// <summary>
        /// Turns a path on a mapped drive into its network share form. Any other path is returned
        /// unchanged. Example: if Z: is mapped to share S, "Z:\Jobs\a.rvt" becomes S followed by
        /// "\Jobs\a.rvt". A null input makes the Length check throw, which the empty catch
        /// swallows, so the method returns null.
        /// </summary>
        public static string GetUNCPath(string localPath)
        {
            string outputPath = localPath;

            try
            {
                // A path must be at least three characters long and have a colon as its second
                // character. So "Z:" alone, relative paths and UNC paths skip the lookup.
                if (localPath.Length > 2)
               {
                if (localPath.Substring(1, 1) == ":")
               {

                // The buffer capacity of 512 is passed as the length in characters. On a
                // successful call the share name fits within it.
                System.Text.StringBuilder retPath = new System.Text.StringBuilder(512);
                int length = retPath.Capacity;
                string mappedDrive = localPath.Substring(0, 2);
                // WNetGetConnection is given only the drive part, for example "Z:". It writes the
                // remote name into retPath.
                uint result = WNetGetConnection(mappedDrive, retPath, ref length);
                // 0 is the Win32 success code. Any other result leaves the path as it was, which
                // is what happens for a drive that is not a network connection.
                if (result == 0)
                {
                    // The remote name replaces the two-character drive prefix. The rest of the
                    // path, starting with its backslash, is kept.
                    outputPath = retPath.ToString() + localPath.Substring(2);
                }
                }
                }
            }
            catch { }
            return outputPath;
        }

        /// <summary>
        /// Unicode marshalling matches the StringBuilder buffer. bufferLen is passed by reference
        /// because the call can report the size it needs.
        /// </summary>
        [DllImport("mpr.dll", CharSet = CharSet.Unicode)]
        private static extern uint WNetGetConnection([MarshalAs(UnmanagedType.LPTStr)] string localPath, [MarshalAs(UnmanagedType.LPTStr)] System.Text.StringBuilder remotePath, ref int bufferLen);

        /// <summary>
        /// Runs on every DocumentOpened event. It first appends one tab-separated line to
        /// ModelOpenHistory.txt, then checks whether the model's tracked Excel files have changed.
        /// Failures in the logging step are swallowed so they never stop the Excel check.
        /// </summary>
        public void OnOpen(object obj, Autodesk.Revit.DB.Events.DocumentOpenedEventArgs args)
        {
            // The sender is the database Application, as in OnApplicationInitialized.
            var app = obj as Autodesk.Revit.ApplicationServices.Application;
            UIApplication uiapp = new UIApplication(app);
            // The opened document comes with the event: it need not be the active UI document,
            // and a document opened without a UI view has none.
            UIDocument uidoc = uiapp.ActiveUIDocument;
            // The document that was just opened is taken from the event arguments, not from the
            // UI.
            Document document = args.Document;

            try
            {

                //Log all project open activity in a file
                bool GetOpenData = true;
                if (GetOpenData == true)
                {
                    try
                    {

                        string docPath;
                        ModelPath oCentralModelPath = null;
                        ModelPath cloudPath = null;
                        // Only workshared models have a central path. Cloud models add a cloud
                        // path as well.
                        if (document.IsWorkshared == true)
                        {
                            oCentralModelPath = document.GetWorksharingCentralModelPath();
                            if (document.IsModelInCloud == true)
                            {
                                cloudPath = document.GetCloudModelPath();
                            }
                        }

                        string Project = "";
                        string Model = "";
                        string Region = "";

                        // LoginUserId is the Autodesk sign-in identity. It names the per-user
                        // folder of the local collaboration cache.
                        string Username = uiapp.Application.LoginUserId.ToString();

                        // Example: with Revit 2022 and user id U, NewPath ends in
                        // "\Autodesk\Revit\Autodesk Revit 2022\CollaborationCache\U\".
                        string NewPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
                        NewPath = NewPath + "\\Autodesk\\Revit\\Autodesk Revit " + uiapp.Application.VersionNumber + "\\CollaborationCache\\" + Username + "\\";

                        bool is360Model = false;

                        // For a workshared model whose central lives on a server, the project
                        // GUID, model GUID and region fill the Project, Model and Region columns
                        // of the log. They stay empty for every other model.
                        if (oCentralModelPath != null)
                        {
                            if (oCentralModelPath.ServerPath == true)
                            {
                                is360Model = true;
                                Project = oCentralModelPath.GetProjectGUID().ToString();
                                Model = oCentralModelPath.GetModelGUID().ToString();
                                Region = oCentralModelPath.Region;

                                // A server-hosted model is cached as <project GUID>\<model
                                // GUID>.rvt under the collaboration cache folder.
                                docPath = NewPath + Project + "\\" + Model + ".rvt";
                            }
                            else

                                docPath = document.PathName;
                        }
                        else

                            docPath = document.PathName;

                        string localPath = null;


                        // For workshared models the logged path is the user-visible central path,
                        // not the local copy's PathName.
                        if (document.IsWorkshared == true)
                        { if (document.GetWorksharingCentralModelPath() != null)
                                localPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(document.GetWorksharingCentralModelPath()); }
                        // Non-workshared models, and workshared ones without a central path, fall
                        // back to PathName. PathName is empty for a document that has never been
                        // saved.
                        if (localPath == null)
                        { localPath = document.PathName; }

                        string myFilename = "";
                        // Path.GetFileName of an empty path gives "". That leaves myFilename empty
                        // and skips the log write below.
                        if (localPath != null)
                        { myFilename = Path.GetFileName(localPath); }

                        // Mapped drive letters are logged as network share paths, so entries made
                        // on different machines point to the same location.
                        localPath = GetUNCPath(localPath);


                        string LogFilePath = null;
                        LogFilePath = MyDocsPath + "\\BradeRia Files\\RFAutomation\\";
                        // CreateDirectory does nothing when the folder already exists, so calling
                        // it on every open is harmless.
                        Directory.CreateDirectory(LogFilePath);

                        LogFilePath += "ModelOpenHistory.txt";
                        // DateTime.Now.ToString uses the current culture's format, so the
                        // timestamp text differs between machines with different regional
                        // settings.
                        string TimeCloseSave = DateTime.Now.ToString();
                        string MyUserName = Environment.UserName;

                        string RevitVersionNumber = app.VersionNumber;



                        string RevitBuildVersion = app.VersionBuild;
                        string ComputerName = Environment.MachineName;
                        string RevitUserName = app.Username;



                        // Only documents with a file name are logged. A new, unsaved document gets
                        // no line.
                        if (myFilename != "")
                        {
                            // The columns are, in order: time, file name, path, Revit version,
                            // project GUID, model GUID, region, build, machine name, Revit user
                            // name and Windows user name. Empty columns are still separated by
                            // tabs so positions stay fixed. AppendAllText creates the file with
                            // this encoding when it is missing.
                            File.AppendAllText(LogFilePath, TimeCloseSave + "\t" + myFilename + "\t" + localPath + "\t" + RevitVersionNumber + "\t" + Project + "\t" + Model + "\t" + Region + "\t" + RevitBuildVersion + "\t" + ComputerName + "\t" + RevitUserName + "\t" + MyUserName + Environment.NewLine, System.Text.Encoding.Unicode);
                        }
                    }

                    catch (Exception)
                    {
                    }
                }
            }
            catch (Exception)
            {
            }
            //end log



            if (CheckIfUpdatedExcelFilesExist(document) == true)
            {

                // A new handler and ExternalEvent are created for each qualifying document open.
                // Each one replaces the one stored by an earlier open.
                OpenDraftXLHandler handle = new OpenDraftXLHandler();
                this.ShouldOpenDraftXL = ExternalEvent.Create(handle);



                // The notice is given this instance and the UIApplication, after ShouldOpenDraftXL
                // has been assigned.
                ModelessDraftXLNotice DraftXLNotice = new ModelessDraftXLNotice(this, uiapp);


                Rectangle screen = System.Windows.Forms.Screen.GetWorkingArea(DraftXLNotice);
                // This places the notice in the bottom-right corner of the working area. Example:
                // a 1920x1040 area at the origin and a 300x150 form give a location of (1620,
                // 890).
                DraftXLNotice.Location = new System.Drawing.Point(screen.Right - DraftXLNotice.Size.Width, screen.Bottom - DraftXLNotice.Size.Height);
                DraftXLNotice.Show();
            }
        }
        //Finding all updated files


        public bool CheckIfUpdatedExcelFilesExist(Document MyDoc)
        {

            // GetDraftXLFilePath returns the full path of the model's flag file. It returns ""
            // when the target folder does not exist.
            string FlagFile = GetDraftXLFilePath(MyDoc);

            // Both null and "" mean there is no flag file to check, so the answer is false.
            if (FlagFile == null)
                return false;
            if (FlagFile == "")
                return false;


            // Each line of the flag file describes one Excel file. Field 0 is its path and field 4
            // is the write time saved when it was last used, written as six underscore-separated
            // numbers.
            if (File.Exists(FlagFile))
            {
                string[] filelines = File.ReadAllLines(FlagFile);
                foreach (var line in filelines)
                {
                    var fields = line.Split('\t');
                    // A blank line gives an empty path. File.Exists reports that path as missing,
                    // so the check at 370 returns true for it.
                    string ExcelPath = fields[0];
                    string ExcelDates = "";
                    try
                    {
                        // A line with fewer than five fields leaves ExcelDates as "". The date
                        // parsing below then throws and that line is skipped, unless its file is
                        // missing.
                        ExcelDates = fields[4];
                    }
                    catch (Exception)
                    { }

                    string SavedExcelDate = "";

                    string ExcelFilePath = ExcelPath;
                    // A leading %UserProfile% token is expanded by hand, so the flag file can hold
                    // paths that work for each user.
                    if (ExcelPath.StartsWith("%UserProfile%") == true)
                    {
                        string UserProfile = System.Environment.GetFolderPath(System.Environment.SpecialFolder.UserProfile);
                        ExcelFilePath = ExcelPath.Replace("%UserProfile%", UserProfile);
                    }
                    // A referenced Excel file that no longer exists counts as an update. The
                    // method returns true at once, without reading later lines.
                    if (File.Exists(ExcelFilePath) == false)
                        return true;

                    try
                    {

                        FileInfo fi = new FileInfo(ExcelFilePath);
                        DateTime date = fi.LastWriteTime;

                        // The six parts are year, month, day, hour, minute and second, in that
                        // order. Fewer than six parts, or any part that is not a number, throws
                        // and skips the line.
                        string[] datestrings = ExcelDates.Split('_');
                        string Xyear = datestrings[0];
                        string Xmonth = datestrings[1];
                        string Xday = datestrings[2];
                        string Xhour = datestrings[3];
                        string Xminute = datestrings[4];
                        string Xsecond = datestrings[5];

                        //Convert numerical values from date string to date

                        DateTime SavedDate = new DateTime(Convert.ToInt32(Xyear), Convert.ToInt32(Xmonth), Convert.ToInt32(Xday), Convert.ToInt32(Xhour), Convert.ToInt32(Xminute), Convert.ToInt32(Xsecond));



                        // Compare gives -1 when the saved stamp is earlier than the file's current
                        // LastWriteTime. That means the Excel file changed after it was recorded,
                        // so the method returns true. Equal or later stamps move on to the next
                        // line.
                        switch (DateTime.Compare(SavedDate, date))
                        {
                            case -1:
                                {

                                    return true;
                                }

                            case 0:
                                {
                                    break;
                                }
                            case 1:
                                {
                                    break;
                                }
                        }
                    }
                    catch (Exception)
                    {
                    }

                }
            }
            else
            {
                // A missing flag file means nothing is tracked, so there is no notice.
                return false;
            }
            return false;

        }


        //Determine which Projects a model belongs to 
        //Uses the shared files path stored in the project, otherwise the model's folder; returns an empty string if the folder does not exist
        private string GetDraftXLFilePath(Document MyDoc)
        {

            // Builds the flag-file path as <folder>DraftXLProjectFiles_<model name>.txt. The
            // folder is the shared-files path stored in the model when one is set, and the model's
            // own folder otherwise.
            string ModelPath;
            string ModelName = null;
            string ModelFolderPath;

            string LocalServerPath = null;


            // Workshared models are named after their central file, so every local copy of one
            // central points to the same flag file.
            if (MyDoc.IsWorkshared == true)
            {
                { Autodesk.Revit.DB.ModelPath oCentralModelPath;
                    oCentralModelPath = MyDoc.GetWorksharingCentralModelPath();
                    if (oCentralModelPath != null)
                        LocalServerPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(oCentralModelPath); }
            }
            ModelPath = MyDoc.PathName;
            string MyFilename = "";
            if (LocalServerPath != null)
            { MyFilename = LocalServerPath; }
            else
            { MyFilename = ModelPath; }

            ModelName = Path.GetFileName(MyFilename);
            // The last four characters, normally ".rvt", are removed. Example: "Tower.rvt" becomes
            // "Tower". Names of four characters or fewer are kept whole.
            if (ModelName.Length > 4)
            {
                ModelName = ModelName.Substring(0, ModelName.Length - 4);
            }



            ModelFolderPath = Path.GetDirectoryName(MyFilename);
            // Strings.Right takes the last character. A trailing backslash is added once, so the
            // file name can be appended directly.
            if (Strings.Right(ModelFolderPath, 1) != "\\")
                ModelFolderPath += "\\";

            string RFFilePath = "";
            try
            {
                // The schema GUID and field name must match the ones used by whichever code writes
                // the path. Otherwise the entity lookup finds nothing and the model folder is
                // used.
                var schemaBuilder = new SchemaBuilder(new Guid("DF0080CB-DA99-40DC-9415-E53F280AA1FD"));

                // Any add-in may read this schema, but only code with the vendor id set below may
                // write it.
                schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
                schemaBuilder.SetWriteAccessLevel(AccessLevel.Vendor);
                schemaBuilder.SetVendorId("RUSH");

                var fieldBuilder = schemaBuilder.AddSimpleField("RFSharedFilesPath", typeof(string));
                schemaBuilder.SetSchemaName("RFProjects");

                // Finish builds the schema from this builder. Any exception here or in the entity
                // lookup is swallowed by the catch below, and the model folder is used instead.
                Schema schema = schemaBuilder.Finish();

                Entity entity = new Entity(schema);

                Field projectpath = schema.GetField("RFSharedFilesPath");

                // ProjectInformation carries the entity. A model that never stored the path has
                // none, or has one without a schema, and keeps the model folder.
                Entity gotEntity = MyDoc.ProjectInformation.GetEntity(schema);
                if (gotEntity != null)
                {
                    if (gotEntity.Schema != null)
                    {

                        try
                        {
                            // The stored path gets the same %UserProfile% expansion as the Excel
                            // paths. Example: "%UserProfile%\Shared" becomes the user's profile
                            // folder followed by "\Shared\".
                            RFFilePath = gotEntity.Get<string>(projectpath);
                            if (RFFilePath.StartsWith("%UserProfile%") == true)
                            {
                                string UserProfile = System.Environment.GetFolderPath(System.Environment.SpecialFolder.UserProfile);
                                RFFilePath = RFFilePath.Replace("%UserProfile%", UserProfile);
                            }
                            ModelFolderPath = RFFilePath;
                            if (Strings.Right(ModelFolderPath, 1) != "\\")
                                ModelFolderPath += "\\";
                        }
                        catch (Exception)
                        { }
                    }
                }

            }

            catch (Exception)
            { }

            // This treats a null read the same as an empty one, so the checks below only need to
            // test for "".
            if (RFFilePath == null)
                RFFilePath = "";

            if (RFFilePath == "")
            {
                if (!Directory.Exists(ModelFolderPath))
                {
                    return "";
                }
            }
        
            // This check applies to both cases. If the folder from the stored path or the model's
            // folder is missing, the result is "" and CheckIfUpdatedExcelFilesExist returns false.
            if (!Directory.Exists(ModelFolderPath))
            {
                return "";
            }


            // Example: the model C:\Jobs\Tower.rvt, with no stored path, gives
            // C:\Jobs\DraftXLProjectFiles_Tower.txt.
            string DraftXLFlagFile = ModelFolderPath + "DraftXLProjectFiles_" + ModelName + ".txt";


            return DraftXLFlagFile;

        }





        //END DETERMINE PROJECT PROJECTS
        public Autodesk.Revit.UI.Result OnShutdown(UIControlledApplication application)
        {

            // This counts the libraries whose web version is newer than the local one. It doubles
            // as the next free index in FilesToUpdate.
            int FilesToUpdateCount = 0;

            // Users whose domain contains the given text use the network-share update check.
            // Everyone else uses the web ini comparison below.
            if (Environment.UserDomainName.ToUpper().Contains("GARNETRA2"))
            {
                CheckRibbonUpdates();
            }
            else
            {

                //Local Update Check
                string myDocsPath = null;
                myDocsPath = Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);

                string UpdateSettingsFilePathGARRILOR = null;
                string ParameterTransformer = null;
                string AddIns = null;
                string Bridge = null;
                string FormGraph = null;
                string Ribbon = null;

                string WebParameterTransformer = null;
                string WebAddIns = null;
                string WebBridge = null;
                string WebFormGraph = null;
                string WebRibbon = null;

                // Update files live in an "Updates" folder beside the other settings. Creating the
                // folder first lets the download below write into it.
                UpdateSettingsFilePathGARRILOR = myDocsPath + "\\BradeRia Files\\Updates\\";
                Directory.CreateDirectory(UpdateSettingsFilePathGARRILOR);
                

                string UpdateSettingsFilePathFull = null;

                // This local ini holds the installed version of each of the five libraries, under
                // keys made of the year and the library name.
                UpdateSettingsFilePathFull = UpdateSettingsFilePathGARRILOR + "Updates" + VersionYear + ".ini";

                if (File.Exists(UpdateSettingsFilePathFull))
                {
                    ParameterTransformer = ReadValueFromIni(VersionYear + "ParameterXfmr", UpdateSettingsFilePathFull);
                    AddIns = ReadValueFromIni(VersionYear +"AddIns", UpdateSettingsFilePathFull);
                    Bridge = ReadValueFromIni(VersionYear + "Bridge", UpdateSettingsFilePathFull);
                    FormGraph = ReadValueFromIni(VersionYear + "FormGraph", UpdateSettingsFilePathFull);
                    Ribbon = ReadValueFromIni(VersionYear + "Ribbon", UpdateSettingsFilePathFull);
                }
                else
                {
                    // When the local ini is missing, FileRoutines.CreateNewUpdateIni is called and
                    // the same keys are read again. If no file results, ReadValueFromIni returns
                    // "" for each key.
                    FileRoutines.CreateNewUpdateIni();

                    ParameterTransformer = ReadValueFromIni(VersionYear + "ParameterXfmr", UpdateSettingsFilePathFull);
                    AddIns = ReadValueFromIni(VersionYear + "AddIns", UpdateSettingsFilePathFull);
                    Bridge = ReadValueFromIni(VersionYear + "Bridge", UpdateSettingsFilePathFull);
                    FormGraph = ReadValueFromIni(VersionYear + "FormGraph", UpdateSettingsFilePathFull);
                    Ribbon = ReadValueFromIni(VersionYear + "Ribbon", UpdateSettingsFilePathFull);
                }

                //Web Update Check
                string WebUpdateIni = null;
                // The downloaded ini is saved next to the local one and overwrites any earlier
                // copy.
                WebUpdateIni = UpdateSettingsFilePathGARRILOR + "WebUpdates" + VersionYear + ".ini";

                try
                {
                    // Any download error is swallowed. The File.Exists check below then reads
                    // whatever file is already at that path, which may be a copy from an earlier
                    // session.
                    WebClient DownloadIni = new WebClient();

                    // Set the proxy to use the default when making the web request
                    DownloadIni.Proxy = WebRequest.DefaultWebProxy;

                    // Pass the network credentials explicitly
                    DownloadIni.Proxy.Credentials = CredentialCache.DefaultCredentials;
                    DownloadIni.DownloadFile("https://updates.tools-vendor.example/updates/WebUpdates"  + VersionYear + ".ini", WebUpdateIni);
                }
                catch (Exception)
                {
                }

                // "Temp" is the marker for "no web ini was read". With the web ini present, this
                // becomes the five web versions joined without separators. That joined string is
                // what a skipped update is remembered by.
                string FilesWithUpdates = "Temp";
                if (File.Exists(WebUpdateIni))
                {
                    WebParameterTransformer = ReadValueFromIni(VersionYear + "ParameterXfmr", WebUpdateIni);
                    WebAddIns = ReadValueFromIni(VersionYear + "AddIns", WebUpdateIni);
                    WebBridge = ReadValueFromIni(VersionYear + "Bridge", WebUpdateIni);
                    WebFormGraph = ReadValueFromIni(VersionYear + "FormGraph", WebUpdateIni);
                    WebRibbon = ReadValueFromIni(VersionYear +"Ribbon", WebUpdateIni);

                    FilesWithUpdates = WebParameterTransformer + WebAddIns + WebBridge + WebFormGraph + WebRibbon;
                }
                else
                {
                    WebParameterTransformer = "1.0.0.07";
                    WebAddIns = "1.0.0.09";
                    WebBridge = "1.0.0.03";
                    WebFormGraph = "1.0.0.01";
            WebRibbon = "1.0.0.04";

                }


                string LocalIni = null;
                String SkipUpDate = null;

                LocalIni = myDocsPath + "\\BradeRia Files\\RFSettings.ini";

                // This reads the joined version string that the user chose to skip last time. An
                // empty result never matches a real joined string or "Temp".
                SkipUpDate = ReadValueFromIni(VersionYear + "UpdateVersionToSkip", LocalIni);
                //Compare web version to the local version to skip
                if (FilesWithUpdates == SkipUpDate)
                {
                    // The same web versions that were skipped before end the check silently. Any
                    // change to any web version changes the joined string, so the prompt comes
                    // back.
                    return Autodesk.Revit.UI.Result.Succeeded;
                }

                // The array starts with one empty slot. The first Resize to count + 1 keeps that
                // length and fills index 0. Each later match grows it by one.
                string[] FilesToUpdate = { "" };
                Array.Resize(ref FilesToUpdate, 1);

                // Without a web ini nothing is compared, and shutdown finishes quietly.
                if (FilesWithUpdates == "Temp")
                {
                    return Autodesk.Revit.UI.Result.Succeeded;
                }

                if (CompareVersions(WebParameterTransformer, ParameterTransformer) > 0)
                { Array.Resize(ref FilesToUpdate, FilesToUpdateCount + 1); FilesToUpdate[FilesToUpdateCount] = VersionYear +"ParameterXfmr.dll"; FilesToUpdateCount += 1; }
                if (CompareVersions(WebAddIns, AddIns) > 0)
                { Array.Resize(ref FilesToUpdate, FilesToUpdateCount + 1); FilesToUpdate[FilesToUpdateCount] = VersionYear +"AddIns.dll"; FilesToUpdateCount += 1; }
                if (CompareVersions(WebBridge, Bridge) > 0)
                { Array.Resize(ref FilesToUpdate, FilesToUpdateCount + 1); FilesToUpdate[FilesToUpdateCount] = VersionYear + "Bridge.dll"; FilesToUpdateCount += 1; }
                if (CompareVersions(WebFormGraph, FormGraph) > 0)
                { Array.Resize(ref FilesToUpdate, FilesToUpdateCount + 1); FilesToUpdate[FilesToUpdateCount] = VersionYear + "FormGraph.dll"; FilesToUpdateCount += 1; }
                bool RibbonUpdateAvailable = false;
                // Only the ribbon library sets RibbonUpdateAvailable. Every library, the ribbon
                // one included, adds to FilesToUpdateCount.
                if (CompareVersions(WebRibbon, Ribbon) > 0)
                {
                    Array.Resize(ref FilesToUpdate, FilesToUpdateCount + 1); FilesToUpdate[FilesToUpdateCount] = VersionYear + "Ribbon.dll"; FilesToUpdateCount += 1;

                    RibbonUpdateAvailable = true;
                }


                // When no library is newer, nothing is shown and shutdown returns Succeeded.
                if (FilesToUpdateCount == 0)
                {
                }
                else
                {


                    // One prompt covers all newer libraries. The answer decides between writing
                    // and launching the updater, or offering to skip.
                    DialogResult QuestionOutcome = MessageBox.Show("New features for ZenvaRex Tools for Revit are now available.  Would you like to update now?\n\nRelease notes are available using the documentation button or on www.tools-vendor.example", "BradeRia Update", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1);

                    if (QuestionOutcome == DialogResult.Yes)
                    {

                        try
                        {
                            string ExecutablePath = null;
                            // The updater exe is written into the updates folder under My
                            // Documents first, when that folder is on drive C.
                            ExecutablePath = UpdateSettingsFilePathGARRILOR + VersionYear +"BradeRiaWebUpdtr.exe";

                            //Create executable
                            if (ExecutablePath.Contains("C:"))
                            {
                                try
                                {
                                    // The exe bytes come from an embedded resource, so the updater
                                    // is written fresh each time before it is started.
                                    File.WriteAllBytes(ExecutablePath, Properties.Resources._2022DaltaZa);
                                }
                                catch (Exception)
                                {
                                    ExecutablePath = Path.GetTempPath() + VersionYear +"BradeRiaWebUpdtr.exe";
                                    File.WriteAllBytes(ExecutablePath, Properties.Resources._2022DaltaZa);
                                }
                            }
                            else
                            {
                                try
                                {
                                    ExecutablePath = Path.GetTempPath() + VersionYear +"BradeRiaWebUpdtr.exe";
                                    File.WriteAllBytes(ExecutablePath, Properties.Resources._2022DaltaZa);
                                }
                                catch (Exception)
                                {
                                    ExecutablePath = UpdateSettingsFilePathGARRILOR + VersionYear +"BradeRiaWebUpdtr.exe";
                                    File.WriteAllBytes(ExecutablePath, Properties.Resources._2022DaltaZa);
                                }
                            }

                           
                            // devenvRunning is set to false and never changed here, so the start
                            // block below runs whenever the exe was written.
                            bool devenvRunning = false;



                            ProcessStartInfo startInfo = new ProcessStartInfo();
                            // UseShellExecute starts the exe through the Windows shell, as a
                            // double-click would. The exe runs as a separate process after Revit
                            // exits.
                            startInfo.UseShellExecute = true;
                            startInfo.FileName = (ExecutablePath);


                            if (!devenvRunning)
                            {
                                try
                                {
                                    Process.Start(startInfo);

                                }
                                catch (Exception)
                                {
                                    // The retry clears Verb and calls Start again with the same
                                    // file. If that also throws, the outer catch handles it.
                                    startInfo.Verb = "";
                                    Process.Start(startInfo);

                                }

                            }
                        }
                        catch (Exception ex)
                        {

                            // An IO error whose message mentions the file being in use is passed
                            // over silently. This can happen when the exe is still running from an
                            // earlier launch. Any other error is shown to the user.
                            if (ex.Message.Contains("being used"))
                            {
                            }
                            else
                            {
                                MessageBox.Show("Error loading updater: " + ex.Message, "BradeRia Update");
                            }
                        }
                    }
                    else
                    {
                        // Declining the update leads to a second prompt. Answering Yes there
                        // stores the current joined web versions as the version to skip.
                        DialogResult QuestionOutcome2 = MessageBox.Show("Would you like to skip this update?  You will not be reminded until a newer version is available.", "BradeRia Update", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1);

                        if (QuestionOutcome2 == DialogResult.Yes)
                        {
                            // This writes "[2022UpdateVersionToSkip]=<joined versions>" into the
                            // settings ini, creating the ini if needed. The check at 645 reads
                            // that value on the next shutdown.
                            WriteorCreateValueAndIni(LocalIni, VersionYear + "UpdateVersionToSkip", FilesWithUpdates);
                            MessageBox.Show("Skipped.  Use the Get Updates button at any time to manually update.  You can also download the latest .exe installer from www.tools-vendor.example to receive the latest features.", "BradeRia Update Skipped");
                        }
                    }
                }


            }
            // Shutdown always reports Succeeded on the paths shown. An exception thrown outside
            // the inner try blocks would escape to Revit.
            return Autodesk.Revit.UI.Result.Succeeded;
        }








        // Dotted versions compare by their numbers, so 1.0.10 is newer than 1.0.9; any other text
        // compares as text.
        private static int CompareVersions(string web, string local)
        {
            Version webVersion, localVersion;
            if (Version.TryParse(web, out webVersion) && Version.TryParse(local, out localVersion))
                return webVersion.CompareTo(localVersion);
            // Plain string comparison is culture-sensitive. It is used when either side is empty
            // or not a version, for example "" compares lower than any version text.
            return web.CompareTo(local);
        }

        /// <summary>
        /// Reads show/hide flags from the settings ini, picks which Bridge.dll the buttons load,
        /// and builds the tab and its panels. A panel is only created when at least one of its
        /// buttons is visible.
        /// </summary>
        private void CreateGARRILORRibbon(UIControlledApplication application)
        {
            // Swapping the ribbon dll's file name for the help page's relative path points help at
            // a page installed beside this assembly. Example: "...\Contents\2022Ribbon.dll"
            // becomes "...\Contents\Help/" followed by the help page name.
            string AssemblyPath = typeof(GARRILORRibbon).Assembly.Location.Replace(VersionYear + "Ribbon.dll", "Help/ZenvarexToolsForRevit" + VersionYear +  "Help.htm");

            // The Url type lets Revit open the help page path when F1 is pressed over a button
            // that has this help attached.
            ContextualHelp MainHelp = new ContextualHelp(ContextualHelpType.Url, AssemblyPath);

            if (application.ControlledApplication.VersionNumber != VersionYear)
            {
                System.Windows.Forms.MessageBox.Show("This version of Revit appears to be unsupported by this application.  Please contact the supplier if you feel you have received this in error.", "BradeRia Version Exception");
            }
            else
            {
                bool forGarnetra = false;
                bool contextualHelp = false;

                // Both flags are set here: forGarnetra is false and contextualHelp is true. So the
                // tab name comes from the ini, help is attached to every button, and the Settings
                // panel below is always built.
                forGarnetra = false;
                contextualHelp = true;
                string myDocsPath = null;

                myDocsPath = Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);

                string BradeRiaFilesFolder = null;
                BradeRiaFilesFolder = myDocsPath + "\\BradeRia Files\\";
                try
                {
                    Directory.CreateDirectory(BradeRiaFilesFolder);
                }
                catch (Exception)
                { }

                string SettingsFilePath = BradeRiaFilesFolder + "RFSettings.ini";

        
                // When this flag is "true" in any letter case, every later key is read from the
                // file named by NetworkSettingsFilePath instead of the local ini.
                if (ReadValueFromIni("UseNetworkSettings", SettingsFilePath).ToLower() == "true")
                {
                    SettingsFilePath = ReadValueFromIni("NetworkSettingsFilePath", SettingsFilePath);
                        
                }
                //Tab and Panel Stuff

                string TabName = ReadValueFromIni("ToolBarName", SettingsFilePath);
                // A missing or empty ToolBarName key falls back to the default tab name.
                if (String.IsNullOrEmpty(TabName))
                { TabName = "BradeRia"; }



                // Each flag starts as true and is turned off only by the value "false" in any
                // letter case. Example: "[ShowButton_DraftXL]=False" hides DraftXL, while a
                // missing key or any other value shows it.
                bool showParamXfmr = true;
                if (ReadValueFromIni("ShowButton_ParameterTransformer", SettingsFilePath).ToLower() == "false")
                { showParamXfmr = false; }

                bool show3DSections = true;
                if (ReadValueFromIni("ShowButton_3DSections", SettingsFilePath).ToLower() == "false")
                { show3DSections = false; }

                bool showParameterScheduler = true;
                if (ReadValueFromIni("ShowButton_ParameterScheduler", SettingsFilePath).ToLower() == "false")
                { showParameterScheduler = false; }

                bool showProjectSetup = true;
                if (ReadValueFromIni("ShowButton_ProjectSetup", SettingsFilePath).ToLower() == "false")
                { showProjectSetup = false; }

                bool showParameterLinker = true;
                if (ReadValueFromIni("ShowButton_ParameterLinker", SettingsFilePath).ToLower() == "false")
                { showParameterLinker = false; }

                bool showDraftXL = true;
                if (ReadValueFromIni("ShowButton_DraftXL", SettingsFilePath).ToLower() == "false")
                { showDraftXL = false; }

                bool showElementTag = true;
                if (ReadValueFromIni("ShowButton_ElementTag", SettingsFilePath).ToLower() == "false")
                { showElementTag = false; }

                bool showQuickClash = true;
                if (ReadValueFromIni("ShowButton_QuickClash", SettingsFilePath).ToLower() == "false")
                { showQuickClash = false; }

                bool showProjectFolder = true;
                if (ReadValueFromIni("ShowButton_ProjectFolder", SettingsFilePath).ToLower() == "false")
                { showProjectFolder = false; }

                bool showExportRvtTool = true;
                if (ReadValueFromIni("ShowButton_ExportRVTNWC", SettingsFilePath).ToLower() == "false")
                { showExportRvtTool = false; }

                bool showRFAutomation = true;
                if (ReadValueFromIni("ShowButton_RFAutomator", SettingsFilePath).ToLower() == "false")
                { showRFAutomation = false; }

                bool showCSTool = true;
                if (ReadValueFromIni("ShowButton_RunCS", SettingsFilePath).ToLower() == "false")
                { showCSTool = false; }

                bool showRaytrace = true;
                if (ReadValueFromIni("ShowButton_RayCastTools", SettingsFilePath).ToLower() == "false")
                { showRaytrace = false; }

                bool showZoomToSel = true;
                if (ReadValueFromIni("ShowButton_ZoomSelection", SettingsFilePath).ToLower() == "false")
                { showZoomToSel = false; }

                bool showCADLinkTools = true;
                if (ReadValueFromIni("ShowButton_OpenCADLink", SettingsFilePath).ToLower() == "false")
                { showCADLinkTools = false; }

                bool showCircTools = true;
                if (ReadValueFromIni("ShowButton_Circuiting", SettingsFilePath).ToLower() == "false")
                { showCircTools = false; }

                bool showFreeMove = true;
                if (ReadValueFromIni("ShowButton_FreeMove", SettingsFilePath).ToLower() == "false")
                { showFreeMove = false; }

                bool showSpaceAndZone = true;
                if (ReadValueFromIni("ShowButton_SpaceAndZoneTools", SettingsFilePath).ToLower() == "false")
                { showSpaceAndZone = false; }

                bool showUpdates = true;
                if (ReadValueFromIni("ShowButton_GetUpdates", SettingsFilePath).ToLower() == "false")
                { showUpdates = false; }

                bool showLicensing = true;
                if (ReadValueFromIni("ShowButton_Licensing", SettingsFilePath).ToLower() == "false")
                { showLicensing = false; }







                // By default the tool buttons load the Bridge.dll beside this assembly, found by
                // swapping the year-prefixed ribbon dll name in this assembly's path.
                string MainRevitToolPath = typeof(GARRILORRibbon).Assembly.Location.Replace(VersionYear + "Ribbon.dll", VersionYear+ "Bridge.dll");
                string RibbonTab;
                if (forGarnetra)
                {
                    RibbonTab = "GARNETRA";

                }
                else
                {
                    // The tab uses the name read from the ini, or its default.
                    RibbonTab = TabName;

                    myDocsPath = Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);

                    string AltMainRevitToolPath = null;
                    AltMainRevitToolPath = myDocsPath + "\\BradeRia Files\\Updates\\" + VersionYear + "UpdatedLibraries\\" + VersionYear + "Bridge.dll";

                    // A Bridge.dll in the user's updated-libraries folder takes precedence over
                    // one under C:\BradeRia, and both take precedence over the copy next to this
                    // assembly. All tool buttons below bind to whichever path is chosen.
                    if (File.Exists(AltMainRevitToolPath))
                    {
                        MainRevitToolPath = AltMainRevitToolPath;
                    }
                    else if (File.Exists("C:\\BradeRia\\" + VersionYear + "UpdatedLibraries\\" + VersionYear + "Bridge.dll"))
                    {
                        AltMainRevitToolPath = "C:\\BradeRia\\" + VersionYear + "UpdatedLibraries\\" + VersionYear + "Bridge.dll";
                        MainRevitToolPath = AltMainRevitToolPath;
                    }
                }



                // The tab must exist before CreateRibbonPanel is called with its name. An
                // exception here reaches the catch in OnStartup.
                application.CreateRibbonTab(RibbonTab);




                string SharedToolPaneName = "Shared Tools";

                RibbonPanel SharedToolPane = null;
                // The panel is created only when at least one shared tool is visible. Every block
                // below that uses SharedToolPane is guarded by one of these flags, so the panel is
                // never null where it is used. A new shared button needs its flag added here too.
                if (showRaytrace || showZoomToSel || showCADLinkTools || showExportRvtTool || showProjectFolder || showDraftXL || showParameterLinker || showParameterScheduler || show3DSections || showParamXfmr || showElementTag
                    || showProjectSetup || showQuickClash || showRFAutomation || showCSTool)
                { SharedToolPane = application.CreateRibbonPanel(RibbonTab, SharedToolPaneName); }


                


                if (showParamXfmr == true)
                {

                    // The arguments are an internal name, a label, the assembly path and the full
                    // class name. Revit loads that class from MainRevitToolPath when the button is
                    // clicked. "\n" splits the label onto two lines.
                    var ModifyParameters = new Autodesk.Revit.UI.PushButtonData("ParameterTransformer", "Model Manager\n/Parameter Transformer", (MainRevitToolPath), "Revit.GARRILOR.Updateparametermodifier");
                    var ModifyParametersButton = SharedToolPane.AddItem(ModifyParameters) as Autodesk.Revit.UI.PushButton;
                    ModifyParametersButton.ToolTip = "Export and import data to/from Excel. Advanced filtering of elements based on parameter or property values.  Modify parameter data of multiple families and categories simultaneously.";
                    // Each icon comes in two sizes: the 16-pixel image is used when the button is
                    // small or stacked, and the 32-pixel one when it is shown large.
                    ModifyParametersButton.Image = LoadBitmap(Properties.Resources.ParameterTransformer16);
                    ModifyParametersButton.LargeImage = LoadBitmap(Properties.Resources.ParameterTransformer32);
                    string ModifyParameterTransformerLongDesc = "Model Manager/Parameter Transformer Features:\n";
                    //1
                    ModifyParameterTransformerLongDesc += "\n     •  Perform advanced filtering of elements by parameter or property values";
                    //2
                    ModifyParameterTransformerLongDesc += "\n     •  Export element data to Excel for advanced manipulation, concatenation, and calculations";
                    //3
                    ModifyParameterTransformerLongDesc += "\n     •  Import modified data from Excel into Revit elements";
                    //4
                    ModifyParameterTransformerLongDesc += "\n     •  Search and export model data including parameters, locations, creator of elements, etc.";
                    //5
                    ModifyParameterTransformerLongDesc += "\n     •  Modify parameters of multiple families and categories simultaneously and export to shared Excel schedule ";
                    //6
                    ModifyParameterTransformerLongDesc += "\n     •  Automatically fill out parameter values with sequential numbering";
                    //7
                    ModifyParameterTransformerLongDesc += "\n     •  Find and replace text in parameter values";
                    //8
                    ModifyParameterTransformerLongDesc += "\n     •  Filter and select project settings like copying and pasting only selected view templates between projects";
                    //9
                    ModifyParameterTransformerLongDesc += "\n     •  Edit Key Schedules using Excel";
                    //10
                    ModifyParameterTransformerLongDesc += "\n     •  Create new shared parameters with associated data when importing from Excel";
                    //11
                    ModifyParameterTransformerLongDesc += "\n     •  Query and export linked model data";
                    //12
                    ModifyParameterTransformerLongDesc += "\n     •  Rename family types using Excel";
                    //13
                    ModifyParameterTransformerLongDesc += "\n     •  Purge categories or filtered selection out of a model";
                    //14
                    ModifyParameterTransformerLongDesc += "\n     •  Insert existing views onto existing sheets by specifying a sheet number in Excel";
                    //15
                    ModifyParameterTransformerLongDesc += "\n     •  Control alignment and view visual styles of all viewports using Excel";
                    // The long description shows in the extended tooltip when the cursor rests on
                    // the button.
                    ModifyParametersButton.LongDescription = ModifyParameterTransformerLongDesc;
                    if (contextualHelp)
                    {
                        ModifyParametersButton.SetContextualHelp(MainHelp);
                    }

                }

                if (show3DSections == true)
                {

                    // A pulldown has no command of its own. Its child buttons can only be added
                    // through the PulldownButton returned by AddItem, which is why they follow it.
                    PulldownButtonData Create3DView = new PulldownButtonData("3DViews", "3D Sections");
                    Create3DView.ToolTip = "Create custom 3D section boxes for coordination";
                    Create3DView.Image = LoadBitmap(Properties.Resources.SectionBox16);
                    Create3DView.LargeImage = LoadBitmap(Properties.Resources.SectionBox32);
                    if (contextualHelp)
                    {
                        Create3DView.SetContextualHelp(MainHelp);
                    }
                    PulldownButton Create3DViewButton = SharedToolPane.AddItem(Create3DView) as PulldownButton;

                    // All six children bind to classes in the same chosen Bridge.dll. Each
                    // internal name must be unique within the panel.
                    PushButton Create3DBoxFromPlanRectangle = Create3DViewButton.AddPushButton(new PushButtonData("3DBox", "Draw Box", (MainRevitToolPath), "Revit.GARRILOR.UpdateCreate3DViewsDrawBox"));
                    Create3DBoxFromPlanRectangle.ToolTip = "Draw a rectangle to create a 3D Section Box of your selection";
                    Create3DBoxFromPlanRectangle.LargeImage = LoadBitmap(Properties.Resources.SectionBox32);
                    Create3DBoxFromPlanRectangle.Image = LoadBitmap(Properties.Resources.SectionBox16);
                    if (contextualHelp)
                    {
                        Create3DBoxFromPlanRectangle.SetContextualHelp(MainHelp);
                    }

                    PushButton Create3DBoxFromPlanRectangleWithCutPlane = Create3DViewButton.AddPushButton(new PushButtonData("3DBoxShowCutPlane", "Draw Box (Show Cut Plane)", (MainRevitToolPath), "Revit.GARRILOR.UpdateCreate3DViewsDrawBoxShowCutPlane"));
                    Create3DBoxFromPlanRectangleWithCutPlane.ToolTip = "Draw a rectangle to create a 3D Section Box of your selection based on the current view range.  Show the cut plane of the current view range.";
                    Create3DBoxFromPlanRectangleWithCutPlane.LargeImage = LoadBitmap(Properties.Resources.SectionBox32);
                    Create3DBoxFromPlanRectangleWithCutPlane.Image = LoadBitmap(Properties.Resources.SectionBox16);
                    if (contextualHelp)
                    {
                        Create3DBoxFromPlanRectangleWithCutPlane.SetContextualHelp(MainHelp);
                    }


                    PushButton Create3DFromSelection = Create3DViewButton.AddPushButton(new PushButtonData("SelectedItems", "Selected Items", (MainRevitToolPath), "Revit.GARRILOR.UpdateCreate3DViewsSelectedItems"));
                    Create3DFromSelection.ToolTip = "Create a 3D Section Box around your selected items";
                    Create3DFromSelection.LargeImage = LoadBitmap(Properties.Resources.SectionBox32);
                    Create3DFromSelection.Image = LoadBitmap(Properties.Resources.SectionBox16);
                    if (contextualHelp)
                    {
                        Create3DFromSelection.SetContextualHelp(MainHelp);
                    }


                    PushButton Create3DLevelOnly = Create3DViewButton.AddPushButton(new PushButtonData("3DLevelOnly", "Current Level", (MainRevitToolPath), "Revit.GARRILOR.UpdateCreate3DViewsLevelOnly"));
                    Create3DLevelOnly.ToolTip = "Create a new 3D View for the current level";
                    Create3DLevelOnly.LargeImage = LoadBitmap(Properties.Resources.FloorPlan3D32);
                    Create3DLevelOnly.Image = LoadBitmap(Properties.Resources.FloorPlan3D16);
                    if (contextualHelp)
                    {
                        Create3DLevelOnly.SetContextualHelp(MainHelp);
                    }

                    PushButton Create3DCeilingViewsOnly = Create3DViewButton.AddPushButton(new PushButtonData("3DCeiling", "Current Level Ceiling", (MainRevitToolPath), "Revit.GARRILOR.UpdateCreate3DViewsCeiling"));
                    Create3DCeilingViewsOnly.ToolTip = "Create a new 3D View for the ceiling space of the current level (Use tool in 3D view or other non-plan view to create for all levels)";
                    Create3DCeilingViewsOnly.LargeImage = LoadBitmap(Properties.Resources.CeilingSlice32);
                    Create3DCeilingViewsOnly.Image = LoadBitmap(Properties.Resources.CeilingSlice16);
                    if (contextualHelp)
                    {
                        Create3DCeilingViewsOnly.SetContextualHelp(MainHelp);
                    }


                    PushButton Create3DViews = Create3DViewButton.AddPushButton(new PushButtonData("3DLevels", "All Levels", (MainRevitToolPath), "Revit.GARRILOR.UpdateCreate3DViews"));
                    Create3DViews.ToolTip = "Create a new 3D View for each level in the project";
                    Create3DViews.LargeImage = LoadBitmap(Properties.Resources.LevelSlice32);
                    Create3DViews.Image = LoadBitmap(Properties.Resources.LevelSlice16);
                    if (contextualHelp)
                    {
                        Create3DViews.SetContextualHelp(MainHelp);
                    }



                }

                if (showParameterScheduler == true)
                {
                    // Unlike the first button, the icons and tooltip here are set on the data
                    // object before AddItem. Revit applies them when it creates the button.
                    var ParamScheduler = new Autodesk.Revit.UI.PushButtonData("ParamScheduler", "Parameter\nScheduler", (MainRevitToolPath), "Revit.GARRILOR.UpdateFamilyParamScheduler");
                    ParamScheduler.Image = LoadBitmap(Properties.Resources.ParameterScheduler16);
                    ParamScheduler.LargeImage = LoadBitmap(Properties.Resources.ParameterScheduler32);
                    ParamScheduler.ToolTip = "Import, export, and transfer Shared Parameters between projects, families, and Shared Parameter Files.";
                    if (contextualHelp)
                    {
                        ParamScheduler.SetContextualHelp(MainHelp);
                    }

                    var ParamSchedulerButton = SharedToolPane.AddItem(ParamScheduler) as Autodesk.Revit.UI.PushButton;
                }

                if (showProjectSetup == true)
                {
                    var ProjectSetup = new Autodesk.Revit.UI.PushButtonData("ProjectSetup", "Project\nSetup", (MainRevitToolPath), "Revit.GARRILOR.UpdateCreateViewsAndSheets");
                    ProjectSetup.ToolTip = "Automate project setup including sheets and views from templates or Excel list.";
                    ProjectSetup.Image = LoadBitmap(Properties.Resources.ProjectSetup16);
                    ProjectSetup.LargeImage = LoadBitmap(Properties.Resources.ProjectSetup32);
                    if (contextualHelp)
                    {
                        ProjectSetup.SetContextualHelp(MainHelp);
                    }

                    var ProjectSetupButton = SharedToolPane.AddItem(ProjectSetup) as Autodesk.Revit.UI.PushButton;
                }

                if (showParameterLinker == true)
                {
                    var ParameterLinker = new Autodesk.Revit.UI.PushButtonData("ParameterLinker", "Parameter\nLinker", (MainRevitToolPath), "Revit.GARRILOR.UpdatePLinker");
                    ParameterLinker.ToolTip ="Link parameter values and synchronize between elements including reading from those in linked models.  Link diagrams to floor plans, rooms to spaces, and more.";
                    ParameterLinker.Image = LoadBitmap(Properties.Resources.Parameter_Linker16);
                    ParameterLinker.LargeImage = LoadBitmap(Properties.Resources.Parameter_Linker32);
                    if (contextualHelp)
                    {
                        ParameterLinker.SetContextualHelp(MainHelp);
                    }

                    var ParameterLinkerButton = SharedToolPane.AddItem(ParameterLinker) as Autodesk.Revit.UI.PushButton;
                }

                if (showDraftXL == true)
                {
                    var DraftXLPush = new Autodesk.Revit.UI.PushButtonData("DraftXL", "DraftXL", (MainRevitToolPath), "Revit.GARRILOR.UpdateDXL");
                    DraftXLPush.ToolTip = "Convert Excel File to Revit Drafting View or CAD File";
                    DraftXLPush.Image = LoadBitmap(Properties.Resources.DraftXL16);
                    DraftXLPush.LargeImage = LoadBitmap(Properties.Resources.DraftXL32);
                    if (contextualHelp)
                    {
                        DraftXLPush.SetContextualHelp(MainHelp);
                    }
                    var DraftXLButton = SharedToolPane.AddItem(DraftXLPush) as Autodesk.Revit.UI.PushButton;
                }

                if (showElementTag == true)
                {


                    var ElementTag = new Autodesk.Revit.UI.PushButtonData("ElementTag", "Element\nTagger", (MainRevitToolPath), "Revit.GARRILOR.UpdateElementTag");
                    ElementTag.ToolTip = "Tag all elements in multiple views and define preset tags with preset offsets.";
                    ElementTag.Image = LoadBitmap(Properties.Resources.ElementTagger16);
                    ElementTag.LargeImage = LoadBitmap(Properties.Resources.ElementTagger32);
                    if (contextualHelp)
                    {
                        ElementTag.SetContextualHelp(MainHelp);
                    }
                    var ElementTagButton = SharedToolPane.AddItem(ElementTag) as Autodesk.Revit.UI.PushButton;
                }

                if (showQuickClash == true)
                {
                    var QuickClash = new Autodesk.Revit.UI.PushButtonData("QuickClash", "Display\nClashes", (MainRevitToolPath), "Revit.GARRILOR.UpdateQuickClash");
                    QuickClash.ToolTip = "Display clashes in sheets and views.  Generator a report of clashes in each sheet/view.";
                    QuickClash.LargeImage = LoadBitmap(Properties.Resources.Clash32);
                    QuickClash.Image = LoadBitmap(Properties.Resources.Clash16);
                    if (contextualHelp)
                    {
                        QuickClash.SetContextualHelp(MainHelp);
                    }

                    var QuickClashButton = SharedToolPane.AddItem(QuickClash) as Autodesk.Revit.UI.PushButton;
                }

                if (showProjectFolder == true)
                {
                    var ProjPath = new Autodesk.Revit.UI.PushButtonData("OpenProjectFolder", "Project\nFolder", (MainRevitToolPath), "Revit.GARRILOR.UpdateOpenProjectFolder");
                    ProjPath.ToolTip = "Open Project Folder";
                    ProjPath.Image = LoadBitmap(Properties.Resources.folder16);
                    ProjPath.LargeImage = LoadBitmap(Properties.Resources.folder32);
                    if (contextualHelp)
                    {
                        ProjPath.SetContextualHelp(MainHelp);
                    }

                    var ProjFolder = SharedToolPane.AddItem(ProjPath) as Autodesk.Revit.UI.PushButton;
                }




                if (showExportRvtTool == true)
                {

                    // This button and those after it follow the same pattern: build the data, add
                    // help, then add it to the shared panel.
                    var ExportRVTNWC = new Autodesk.Revit.UI.PushButtonData("ExportRVTNWC", "RVT/NWC\nExport", (MainRevitToolPath), "Revit.GARRILOR.UpdateModelExport");
                    ExportRVTNWC.ToolTip = "Export model and/or links to a backup folder.  Works with BIM360 projects.";
                    ExportRVTNWC.Image = LoadBitmap(Properties.Resources.RvtExport16);
                    ExportRVTNWC.LargeImage = LoadBitmap(Properties.Resources.RvtExport32);
                    if (contextualHelp)
                    {
                        ExportRVTNWC.SetContextualHelp(MainHelp);
                    }
                    var ExportRVTNWCButton = SharedToolPane.AddItem(ExportRVTNWC) as Autodesk.Revit.UI.PushButton;
                }

                if (showRFAutomation == true)
                {

                    var RFAutomationExport = new Autodesk.Revit.UI.PushButtonData("RFAutomator", "RF\nAutomator", (MainRevitToolPath), "Revit.GARRILOR.UpdateRunRFAutomator");
                    RFAutomationExport.ToolTip = "Schedule automation tasks to run at a set time or on a recurring schedule.";
                    RFAutomationExport.Image = LoadBitmap(Properties.Resources.RFAutomator16);
                    RFAutomationExport.LargeImage = LoadBitmap(Properties.Resources.RFAutomator32);
                    if (contextualHelp)
                    {
                        RFAutomationExport.SetContextualHelp(MainHelp);
                    }
                    var RFAutomationButton= SharedToolPane.AddItem(RFAutomationExport) as Autodesk.Revit.UI.PushButton;

                }


                if (showCSTool == true)
                {

                    var CSRun = new Autodesk.Revit.UI.PushButtonData("RunCS", "Run  C#\nCode", (MainRevitToolPath), "Revit.GARRILOR.UpdateCSRunner");
                    CSRun.ToolTip = "Load and run your own C# code.  Example code is provided to edit and learn from.";
                    CSRun.Image = LoadBitmap(Properties.Resources.CSLogo16);
                    CSRun.LargeImage = LoadBitmap(Properties.Resources.CSLogo32);
                    if (contextualHelp)
                    {
                        CSRun.SetContextualHelp(MainHelp);
                    }
                    var CSRunButton = SharedToolPane.AddItem(CSRun) as Autodesk.Revit.UI.PushButton;
                }

                //Stacking of external tools and raytrace
                if (showRaytrace || showZoomToSel || showCADLinkTools)
                {
                    var Raytrace = new Autodesk.Revit.UI.PulldownButtonData("RayCastTools", "Ray Cast Tools");
                    Raytrace.ToolTip = "Cast vector rays to find closest geometry for moving or hosting.";
                    Raytrace.Image = LoadBitmap(Properties.Resources.RaytraceCreator16);
                    Raytrace.LargeImage = LoadBitmap(Properties.Resources.RaytraceCreator32);
                    if (contextualHelp)
                    {
                        Raytrace.SetContextualHelp(MainHelp);
                    }

                    var ShowSel = new Autodesk.Revit.UI.PushButtonData("ZoomSelection", "Zoom Selection", (MainRevitToolPath), "Revit.GARRILOR.UpdateShowSelection");
                    ShowSel.ToolTip = "Zoom to fit around current selected elements";
                    ShowSel.Image = LoadBitmap(Properties.Resources.magnify16);
                    ShowSel.LargeImage = LoadBitmap(Properties.Resources.magnify32);
                    if (contextualHelp)
                    {
                        ShowSel.SetContextualHelp(MainHelp);
                    }

                    var CADLinkLiasion = new Autodesk.Revit.UI.PulldownButtonData("CADLinkTools", "CAD Link Tools");
                    CADLinkLiasion.ToolTip = "Reload or Open a CAD Link for Editing.";
                    CADLinkLiasion.Image = LoadBitmap(Properties.Resources.LinkCAD16);
                    CADLinkLiasion.LargeImage = LoadBitmap(Properties.Resources.LinkCAD32);
                    if (contextualHelp)
                    {
                        CADLinkLiasion.SetContextualHelp(MainHelp);
                    }

                    PulldownButton RaytraceButton = null;
                    PulldownButton CADLinkLiasionButton = null;

                    // AddStackedItems takes two or three items. So three visible items are stacked
                    // together, pairs are stacked, and a single item uses AddItem. The seven
                    // branches cover every combination with at least one flag on. The final else
                    // matches only when all three are off, which the outer condition already
                    // excludes.
                    if (showRaytrace && showZoomToSel && showCADLinkTools)
                    {
                        IList<RibbonItem> SharedButtons = SharedToolPane.AddStackedItems(Raytrace, ShowSel, CADLinkLiasion);
                        RaytraceButton = SharedButtons[0] as PulldownButton;
                        PushButton ShowSelButton = SharedButtons[1] as PushButton;
                        CADLinkLiasionButton = SharedButtons[2] as PulldownButton;
                    }
                    else if (showRaytrace && showZoomToSel == true && showCADLinkTools == false)
                    {
                        IList<RibbonItem> SharedButtons = SharedToolPane.AddStackedItems(Raytrace, ShowSel);
                        RaytraceButton = SharedButtons[0] as PulldownButton;
                        PushButton ShowSelButton = SharedButtons[1] as PushButton;

                    }

                    else if (showRaytrace && showZoomToSel == false && showCADLinkTools == false)
                    {
                        RaytraceButton = SharedToolPane.AddItem(Raytrace) as PulldownButton;
                    }

                    else if (showRaytrace && showZoomToSel == false && showCADLinkTools)
                    {
                        IList<RibbonItem> SharedButtons = SharedToolPane.AddStackedItems(Raytrace, CADLinkLiasion);
                        RaytraceButton = SharedButtons[0] as PulldownButton;
                        CADLinkLiasionButton = SharedButtons[1] as PulldownButton;
                    }

                    else if (showRaytrace == false && showZoomToSel && showCADLinkTools)
                    {
                        IList<RibbonItem> SharedButtons = SharedToolPane.AddStackedItems(ShowSel, CADLinkLiasion);
                        PushButton ShowSelButton = SharedButtons[0] as PushButton;
                        CADLinkLiasionButton = SharedButtons[1] as PulldownButton;
                    }

                    else if (showRaytrace == false && showZoomToSel == true && showCADLinkTools == false)
                    {
                        // When Zoom Selection is the only visible item it is added as a normal
                        // button. Neither pulldown variable is set in this case.
                        PushButton RaytraceButton2 = SharedToolPane.AddItem(ShowSel) as PushButton;

                    }

                    else if (showRaytrace == false && showZoomToSel == false && showCADLinkTools)
                    {
                        CADLinkLiasionButton = SharedToolPane.AddItem(CADLinkLiasion) as PulldownButton;

                    }

                    else
                    {
                    }

                    // CADLinkLiasionButton is set only in the branches where showCADLinkTools
                    // is true, so this dereference relies on the branch table above staying in
                    // step with this flag.
                    if (showCADLinkTools)
                    {
                        PushButton OpenCADLink = CADLinkLiasionButton.AddPushButton(new PushButtonData("OpenCADLink", "Open CAD Link", (MainRevitToolPath), "Revit.GARRILOR.UpdateOpenSelectedLink"));
                        OpenCADLink.ToolTip = "Open selected linked CAD file for editing.";
                        OpenCADLink.LargeImage = LoadBitmap(Properties.Resources.LinkCAD32);
                        OpenCADLink.Image = LoadBitmap(Properties.Resources.LinkCAD16);
                        if (contextualHelp)
                        {
                            OpenCADLink.SetContextualHelp(MainHelp);
                        }
                        PushButton ReloadCADLink = CADLinkLiasionButton.AddPushButton(new PushButtonData("ReloadCADLink", "Reload CAD Link", (MainRevitToolPath), "Revit.GARRILOR.UpdateReloadCADLink"));
                        ReloadCADLink.ToolTip = "Reload selected CAD link.";
                        ReloadCADLink.LargeImage = LoadBitmap(Properties.Resources.LinkCAD32);
                        ReloadCADLink.Image = LoadBitmap(Properties.Resources.LinkCAD16);
                        if (contextualHelp)
                        {
                            ReloadCADLink.SetContextualHelp(MainHelp);
                        }
                    }

                    // RaytraceButton is set in every branch above where showRaytrace is true, so
                    // the children can be added here. Each child is a separate command in the same
                    // Bridge.dll.
                    if (showRaytrace)
                    {
                        PushButton RayCastDown = RaytraceButton.AddPushButton(new PushButtonData("RayCastMoveDown", "Ray Cast Move - Down", (MainRevitToolPath), "Revit.GARRILOR.UpdateRaytraceMoveDown"));
                        RayCastDown.ToolTip = "Move element down to nearest surface (e.g. Roof or Site Topography).  Note: Some constraints or family editor templates used may prevent elements from moving.";
                        RayCastDown.LargeImage = LoadBitmap(Properties.Resources.RaytraceMoveDown32red);
                        RayCastDown.Image = LoadBitmap(Properties.Resources.RaytraceMoveDown16red);
                        if (contextualHelp)
                        {
                            RayCastDown.SetContextualHelp(MainHelp);
                        }

                        PushButton RayCastUp = RaytraceButton.AddPushButton(new PushButtonData("RayCasteMoveUp", "Ray Cast Move - Up", (MainRevitToolPath), "Revit.GARRILOR.UpdateRaytraceMoveUp"));
                        RayCastUp.ToolTip = "Move element up to nearest surface (e.g. Ceiling or Floor).  Note: Some constraints or family editor templates used may prevent elements from moving.";
                        RayCastUp.LargeImage = LoadBitmap(Properties.Resources.RaytraceMoveUp32red);
                        RayCastUp.Image = LoadBitmap(Properties.Resources.RaytraceMoveUp16red);
                        if (contextualHelp)
                        {
                            RayCastUp.SetContextualHelp(MainHelp);
                        }

                        PushButton RayCastLeftRight = RaytraceButton.AddPushButton(new PushButtonData("RayCastMoveToClosestWall", "Ray Cast Move - Closest Wall", (MainRevitToolPath), "Revit.GARRILOR.UpdateRaytraceMoveToClosestWall"));
                        RayCastLeftRight.ToolTip = "Move element to nearest wall.";
                        RayCastLeftRight.LargeImage = LoadBitmap(Properties.Resources.RaytraceMoveLeftRight32);
                        RayCastLeftRight.Image = LoadBitmap(Properties.Resources.RaytraceMoveLeftRight16);
                        if (contextualHelp)
                        {
                            RayCastLeftRight.SetContextualHelp(MainHelp);
                        }

                        PushButton RayCastCopyWindows = RaytraceButton.AddPushButton(new PushButtonData("RayCastElementCopy", "Ray Cast Element Copy: Windows", (MainRevitToolPath), "Revit.GARRILOR.UpdateRaytraceCopyWindows"));
                        RayCastCopyWindows.ToolTip = "Energy Modeling Tool: Copy windows from linked model to walls in current model.";
                        RayCastCopyWindows.LargeImage = LoadBitmap(Properties.Resources.CopyWindows32);
                        RayCastCopyWindows.Image = LoadBitmap(Properties.Resources.CopyWindows16);
                        if (contextualHelp)
                        {
                            RayCastCopyWindows.SetContextualHelp(MainHelp);
                        }

                    }
                }
                //End stacking of external tools and raytrace

                string MEPToolPane = "MEP Tools";

                RibbonPanel MEPPane = null;
                // The MEP panel is created only when at least one of its three tools is visible.
                // The same condition guards the block that fills it.
                if (showFreeMove || showCircTools || showSpaceAndZone)
                {
                    MEPPane = application.CreateRibbonPanel(RibbonTab, MEPToolPane);
                }

                //Stacking of CKT and Move buttons from Space And Zone tools
                if (showCircTools || showFreeMove || showSpaceAndZone)
                {
                    var Circuiting = new Autodesk.Revit.UI.PulldownButtonData("Circuiting", "Circuiting");
                    Circuiting.ToolTip = "Circuiting Tools";
                    Circuiting.Image = LoadBitmap(Properties.Resources.CktMove16);
                    Circuiting.LargeImage = LoadBitmap(Properties.Resources.CktMove32);
                    if (contextualHelp)
                    {
                        Circuiting.SetContextualHelp(MainHelp);
                    }

                    var MoveOnly = new Autodesk.Revit.UI.PushButtonData("FreeMove", "Free Move", (MainRevitToolPath), "Revit.GARRILOR.UpdateFreeMove");
                    MoveOnly.ToolTip = "Move elements freely without losing circuit information.  NOTE: Certain constraints set within the family editor may prevent some types of elements from being moved away from their host.";
                    MoveOnly.Image = LoadBitmap(Properties.Resources.move16);
                    MoveOnly.LargeImage = LoadBitmap(Properties.Resources.move32);
                    if (contextualHelp)
                    {
                        MoveOnly.SetContextualHelp(MainHelp);
                    }

                    var SpaceAndZone = new Autodesk.Revit.UI.PushButtonData("SpaceAndZoneTools", "Space And Zone Tools", (MainRevitToolPath), "Revit.GARRILOR.UpdateSpaceAndZoneTools");
                    SpaceAndZone.Image = LoadBitmap(Properties.Resources.RFLogo16);
                    SpaceAndZone.LargeImage = LoadBitmap(Properties.Resources.RFLogo32);
                    SpaceAndZone.ToolTip = "Tools for creating and naming spaces and zones.";
                    if (contextualHelp)
                    {
                        SpaceAndZone.SetContextualHelp(MainHelp);
                    }

                    PulldownButton CircuitingButton = null;

                    // These branches follow the same two-or-three stacking rule as the shared
                    // tools. CircuitingButton is assigned in every branch where showCircTools is
                    // true, and the child buttons at 1471 rely on that.
                    if (showCircTools && showFreeMove && showSpaceAndZone)
                    {
                        IList<RibbonItem> CircuitingButtons = MEPPane.AddStackedItems(Circuiting, MoveOnly, SpaceAndZone);
                        CircuitingButton = CircuitingButtons[0] as PulldownButton;

                    }
                    else if (showCircTools && showFreeMove == true && showSpaceAndZone == false)
                    {
                        IList<RibbonItem> CircuitingButtons = MEPPane.AddStackedItems(Circuiting, MoveOnly);
                        CircuitingButton = CircuitingButtons[0] as PulldownButton;

                    }

                    else if (showCircTools && showFreeMove == false && showSpaceAndZone == false)
                    {
                        CircuitingButton = MEPPane.AddItem(Circuiting) as PulldownButton;
                    }

                    else if (showCircTools && showFreeMove == false && showSpaceAndZone == true)
                    {
                        IList<RibbonItem> CircuitingButtons = MEPPane.AddStackedItems(Circuiting, SpaceAndZone);
                        CircuitingButton = CircuitingButtons[0] as PulldownButton;


                    }

                    else if (showCircTools == false && showFreeMove && showSpaceAndZone)
                    {
                        // Free Move and Space And Zone stacked without Circuiting leave
                        // CircuitingButton null. That is fine, because showCircTools is false
                        // here.
                        IList<RibbonItem> CircuitingButtons = MEPPane.AddStackedItems(MoveOnly, SpaceAndZone);
                    }

                    else if (showCircTools == false && showFreeMove == true && showSpaceAndZone == false)
                    {
                        var MoveOnlyButton = MEPPane.AddItem(MoveOnly) as Autodesk.Revit.UI.PushButton;

                    }

                    else if (showCircTools == false && showFreeMove == false && showSpaceAndZone)
                    {
                        var SpaceAndZoneButton = MEPPane.AddItem(SpaceAndZone) as Autodesk.Revit.UI.PushButton;
                    }

                    else
                    {

                    }


                    // All four circuiting commands hang under the Circuiting pulldown and load
                    // from the chosen Bridge.dll.
                    if (showCircTools)
                    {
                        PushButton RemoveFromCkt = CircuitingButton.AddPushButton(new PushButtonData("RemoveFromCkt", "Remove From Circuit", (MainRevitToolPath), "Revit.GARRILOR.UpdateRemoveFromCkt"));
                        RemoveFromCkt.ToolTip = "Remove selected elements from circuits";
                        RemoveFromCkt.Image = LoadBitmap(Properties.Resources.Disconnect16);
                        RemoveFromCkt.LargeImage = LoadBitmap(Properties.Resources.Disconnect32);
                        if (contextualHelp)
                        {
                            RemoveFromCkt.SetContextualHelp(MainHelp);
                        }

                        PushButton MergeCkts = CircuitingButton.AddPushButton(new PushButtonData("MergeCkts", "Merge/Move Circuits", (MainRevitToolPath), "Revit.GARRILOR.UpdateMergeCkts"));
                        MergeCkts.ToolTip = "Merge selected circuits or move all circuits to a new panel";
                        MergeCkts.Image = LoadBitmap(Properties.Resources.CktMove16);
                        MergeCkts.LargeImage = LoadBitmap(Properties.Resources.CktMove32);
                        if (contextualHelp)
                        {
                            MergeCkts.SetContextualHelp(MainHelp);
                        }

                        PushButton CktNameAndRating = CircuitingButton.AddPushButton(new PushButtonData("CktNameAndRating", "SPARE Rating/Rename", (MainRevitToolPath), "Revit.GARRILOR.UpdateCktNameAndRating"));
                        CktNameAndRating.ToolTip = "Capitalize SPARE and SPACE names in schedules and set default breaker rating to 20A.";
                        CktNameAndRating.Image = LoadBitmap(Properties.Resources.RFLogo16);
                        CktNameAndRating.LargeImage = LoadBitmap(Properties.Resources.RFLogo32);
                        if (contextualHelp)
                        {
                            CktNameAndRating.SetContextualHelp(MainHelp);
                        }

                        PushButton HomeRunCreator = CircuitingButton.AddPushButton(new PushButtonData("CreateHomeRuns", "Create Home Runs", (MainRevitToolPath), "Revit.GARRILOR.UpdateHomeRunCreator"));
                        HomeRunCreator.ToolTip = "Create a home run for each circuit in the view.";
                        HomeRunCreator.Image = LoadBitmap(Properties.Resources.HomeRunCreate16);
                        HomeRunCreator.LargeImage = LoadBitmap(Properties.Resources.HomeRunCreate32);
                        if (contextualHelp)
                        {
                            HomeRunCreator.SetContextualHelp(MainHelp);
                        }
                    }
                }
                //End creation of Space And Zone button w/Shared Tools
                if (contextualHelp)
                {
                // The Settings panel always gets the Customize and Documentation buttons, so it is
                // created without checking any flags.
                string SettingsPaneName = "Settings";
                RibbonPanel SettingsPane = application.CreateRibbonPanel(RibbonTab, SettingsPaneName);

                #region General
                if (showUpdates)
                {
                    // Get Updates loads its command from this ribbon assembly itself, not from the
                    // chosen Bridge.dll. It stays usable even if the Bridge path is wrong.
                    var UpdateChecker = new Autodesk.Revit.UI.PushButtonData("Updates", "Get Updates", (typeof(GARRILORRibbon).Assembly.Location), "Revit.GARRILOR.ManualUpdatesCheck");
                    var UpdateCheckerButton = SettingsPane.AddItem(UpdateChecker) as Autodesk.Revit.UI.PushButton;
                    UpdateCheckerButton.ToolTip = "Check for updates.";
                    UpdateCheckerButton.LargeImage = LoadBitmap(Properties.Resources.RF_Download32);
                    UpdateCheckerButton.Image = LoadBitmap(Properties.Resources.RF_Download16);
                    UpdateCheckerButton.SetContextualHelp(MainHelp);
                }



                // The Customize button has no show flag, so it is always added. Users can turn
                // other buttons back on from it even after hiding them all.
                var DrwToolList = new Autodesk.Revit.UI.PushButtonData("Customize", "Customize\nToolbar", (MainRevitToolPath), "Revit.GARRILOR.ConfigureToolbar");
                var DrwToolListButton = SettingsPane.AddItem(DrwToolList) as Autodesk.Revit.UI.PushButton;
                DrwToolListButton.ToolTip = "Show/Hide Tools and Buttons.";
                DrwToolListButton.LargeImage = LoadBitmap(Properties.Resources.Survey32);
                DrwToolListButton.Image = LoadBitmap(Properties.Resources.Survey16);
                DrwToolListButton.SetContextualHelp(MainHelp);





                //Licensing Tool

                if (showLicensing)
                {
                    // The Licensing command loads from the chosen Bridge.dll, like the tool
                    // buttons.
                    var AdminLogin = new Autodesk.Revit.UI.PushButtonData("License", "Licensing/\nActivation", (MainRevitToolPath), "Revit.GARRILOR.UpdateLicenseInfo");
                    var AdminLoginButton = SettingsPane.AddItem(AdminLogin) as Autodesk.Revit.UI.PushButton;
                    AdminLoginButton.ToolTip = "View or activate your license information.";
                    AdminLoginButton.LargeImage = LoadBitmap(Properties.Resources.key32);
                    AdminLoginButton.Image = LoadBitmap(Properties.Resources.key16);
                    AdminLoginButton.SetContextualHelp(MainHelp);
                }


                //end License Tool



                var Documentation = new Autodesk.Revit.UI.PushButtonData("Documentation", "Documentation", (typeof(GARRILORRibbon).Assembly.Location), "Revit.GARRILOR.DocumentationOpen");
                // Documentation also loads from this assembly, through the DocumentationOpen
                // class.
                var DocumentationButton = SettingsPane.AddItem(Documentation) as Autodesk.Revit.UI.PushButton;
                DocumentationButton.ToolTip = "Show/Hide Tools and Buttons.";
                DocumentationButton.LargeImage = LoadBitmap(Properties.Resources.book32);
                DocumentationButton.Image = LoadBitmap(Properties.Resources.RFLogo16);
                DocumentationButton.SetContextualHelp(MainHelp);


                // The test button appears only for one Windows user name on a domain whose name
                // contains the given text.
                if (Environment.UserDomainName.ToUpper().Contains("GARNETRA") && Environment.UserName== "GARRILOR")
                {
                    var TestButton = new Autodesk.Revit.UI.PushButtonData("TestButton", "Test\nButton", (MainRevitToolPath), "Revit.GARRILOR.UpdateOtherTool2");
                    var TestButtonButton = SettingsPane.AddItem(TestButton) as Autodesk.Revit.UI.PushButton;
                    TestButtonButton.ToolTip = "Caution: Only press if you know what you are doing.";
                    TestButtonButton.LargeImage = LoadBitmap(Properties.Resources.RFLogo32);
                    TestButtonButton.Image = LoadBitmap(Properties.Resources.RFLogo16);
                    TestButtonButton.SetContextualHelp(MainHelp);
                }

                #endregion
                }

            } //end else to begin creating Ribbon

        }


        /// <summary>
        /// This import frees a GDI object. LoadBitmap uses it to release the handle made by
        /// GetHbitmap.
        /// </summary>
        [DllImport("gdi32.dll")]
        private static extern bool DeleteObject(IntPtr hObject);

        /// <summary>
        /// Converts an embedded WinForms bitmap into the WPF BitmapSource type that ribbon Image
        /// and LargeImage need. It is called once per icon while the ribbon is built.
        /// </summary>
        private BitmapSource LoadBitmap(Bitmap source)
        {
            BitmapSource ret;

            // GetHbitmap allocates a GDI handle; the BitmapSource holds its own copy, so the handle
            // is released here.
            IntPtr hBitmap = source.GetHbitmap();
            ret = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero,
                                                                        System.Windows.Int32Rect.Empty,
                                                                BitmapSizeOptions.FromEmptyOptions());
            DeleteObject(hBitmap);
            return ret;
        }





        /// <summary>
        /// Updates the per-user updater and libraries from a network share. It reads the share
        /// folder from a network ini, copies a newer UpdateUI2022.exe locally, and launches it when
        /// the network's ribbon or Bridge dll is newer than the installed one. If the network ini
        /// is missing, it may write an embedded copy to that path instead.
        /// </summary>
        public void CheckRibbonUpdates()
        {
            DateTime LocalDateAndTime = new DateTime();
            DateTime NetworkDateAndTime = new DateTime();

            string NetworkFilePath = null;
            // The local bundle path is fixed to 2022 under the roaming add-ins folder. The updater
            // and both libraries are expected in its Contents folder.
            string Localpath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\Autodesk\\Revit\\Addins\\2022\\ZenvarexToolsForRevit2022.bundle\\";
            string LocalUpdaterPath = null;
            LocalUpdaterPath = Localpath + "Contents\\UpdateUI2022.exe";
            string LocalLibraryPath = null;
            LocalLibraryPath = "";
            string BradeRiaIniPath = null;



            // The exact domain name chooses which network ini is read. Every other domain reaches
            // this method only through OnShutdown's domain test and uses the second path.
            if (System.Environment.UserDomainName.ToUpper() == "GLUMACSH")
            {
                BradeRiaIniPath = "\\\\fileserver-sh.example\\Data\\GARNETRA RESOURCE\\STANDARDS\\Revit\\Tools\\AddIns\\_Installer\\BradeRiaShanghai.ini";
            }
            else
            {
                BradeRiaIniPath = "\\\\fileserver.example\\Revit\\Tools\\AddIns\\_Installer\\BradeRia.ini";
            }



            if (File.Exists(BradeRiaIniPath))
            {
                try
                {
                    // A copy of the network ini is kept at C:\Revit\Common and overwritten each
                    // time. A failed copy is ignored.
                    File.Copy(BradeRiaIniPath, "C:\\Revit\\Common\\BradeRia.ini", true);
                }
                catch { }




                //reading line by line
                FileStream fs = new FileStream(BradeRiaIniPath, FileMode.Open, FileAccess.Read);
                // The whole network ini is scanned. When the key appears on more than one line,
                // the last match wins.
                StreamReader Reader = new StreamReader(fs);
                String InputLine;
                string NetworkAddinsPath = "";

                while ((InputLine = Reader.ReadLine()) != null)
                {

                    // The key is searched for with IndexOf, but the value is cut at a fixed
                    // offset. So the key must start the line.
                    int index = InputLine.IndexOf("[2022AddinsNetworkPath]=");
                    if (index == -1)
                    {
                    }
                    else
                    {

                        // 24 is the length of "[2022AddinsNetworkPath]=". Example:
                        // "[2022AddinsNetworkPath]=\\share\AddIns\" gives "\\share\AddIns\", which
                        // must end in a backslash for the file names appended to it.
                        NetworkAddinsPath = InputLine.Substring(24);
                        NetworkFilePath = NetworkAddinsPath + "UpdateUI2022.exe";
                    }

                }

                // Closing the reader also closes the FileStream beneath it.
                Reader.Close();
                //end reading line by line




                if (System.IO.File.Exists(LocalUpdaterPath) == true && System.IO.File.Exists(NetworkFilePath) == true)
                {

                    //Check if local file is older than remote file

                    LocalDateAndTime = File.GetLastWriteTime(LocalUpdaterPath);
                    // Both updaters exist, so only their write times are compared. A network copy
                    // that is newer overwrites the local one.
                    NetworkDateAndTime = File.GetLastWriteTime(NetworkFilePath);
                    // DateTime.Compare gives -1 when the local file is older. The equal and newer
                    // cases leave the local updater as it is.
                    switch (DateTime.Compare(LocalDateAndTime, NetworkDateAndTime))
                    {

                        case -1:
                            {
                                File.Copy(NetworkFilePath, LocalUpdaterPath, true);
                                break;
                            }
                        case 0:
                            {
                                break;
                            }
                        case 1:
                            {
                                break;
                            }
                    }
                }
                else
                {
                    // When the local updater is missing, the network copy is installed if it
                    // exists. If the key was never found, NetworkFilePath is null, File.Exists
                    // reports false, and nothing is copied.
                    if (System.IO.File.Exists(NetworkFilePath) == true)
                    {
                        File.Copy(NetworkFilePath, LocalUpdaterPath, true);
                    }
                }


                // The library checks below need a local updater to launch. Without one the method
                // ends here.
                if (System.IO.File.Exists(LocalUpdaterPath) == true)
                {




                    //Utilities

                    LocalLibraryPath = Localpath + "Contents\\2022Ribbon.dll";
                    NetworkFilePath = NetworkAddinsPath + "2022Ribbon.dll";

                    // GetLastWriteTime on a missing file returns a fixed early time instead of
                    // throwing. So a missing local ribbon dll counts as older than the network
                    // one.
                    LocalDateAndTime = File.GetLastWriteTime(LocalLibraryPath);

                    if (System.IO.File.Exists(NetworkFilePath) == true)
                    {
                        NetworkDateAndTime = File.GetLastWriteTime(NetworkFilePath);
                        // A newer network ribbon dll starts the updater and returns at once. The
                        // Bridge check is then skipped, since the updater process is already
                        // running.
                        switch (DateTime.Compare(LocalDateAndTime, NetworkDateAndTime))
                        {
                            case -1:
                                {
                                    Process pRun = new Process();
                                    pRun.StartInfo.FileName = LocalUpdaterPath;
                                    pRun.Start();

                                    return;
                                }

                            case 0:
                                {
                                    break;
                                }
                            case 1:
                                {
                                    break;
                                }
                        }
                    }

                    //Bridge 

                    LocalLibraryPath = Localpath + "Contents\\2022Bridge.dll";
                    // The Bridge dll is compared the same way, but the case break below lets the
                    // method run to its end.
                    NetworkFilePath = NetworkAddinsPath + "2022Bridge.dll";

                    LocalDateAndTime = File.GetLastWriteTime(LocalLibraryPath);
                    if (System.IO.File.Exists(NetworkFilePath) == true)
                    {
                        NetworkDateAndTime = File.GetLastWriteTime(NetworkFilePath);
                        switch (DateTime.Compare(LocalDateAndTime, NetworkDateAndTime))
                        {
                            case -1:
                                {
                                    Process pRun = new Process();
                                    pRun.StartInfo.FileName = LocalUpdaterPath;
                                    pRun.Start();



                                    // Unlike the ribbon case this only breaks, and the method then
                                    // ends normally.
                                    break;
                                }

                            case 0:
                                {
                                    break;
                                }
                            case 1:
                                {
                                    break;
                                }
                        }
                    }
                }
            }
            else
            {
                //Testing if we are on garnetra network in which case we want to auto-update the ini file
                string checkIfOnGarnetraNet = null;
                // The presence of this local file is the test for the company network described in
                // the comment above.
                checkIfOnGarnetraNet = "C:\\Revit\\Common\\FilePaths.ini";
                if (File.Exists(checkIfOnGarnetraNet))
                {
                    // When the network ini is missing but the company path file exists locally, the
                    // embedded ini is written to the network path; an unreachable share is ignored.
                    try
                    {
                        File.WriteAllText(BradeRiaIniPath, Properties.Resources.BradeRia);
                    }
                    catch { }
                }

            }

        }

        /// <summary>
        /// Returns the name part of a path, but only for files that exist. Example: "C:\Jobs\a.txt"
        /// gives "a.txt" when the file exists and "" when it does not.
        /// </summary>
        public static string ExtractFilename(string filepath)
        {
            // A path ending in a backslash, after trimming, names a folder, so the result is
            // empty.
            if (filepath.Trim().EndsWith("\\")) return String.Empty;

            int ind = filepath.LastIndexOf('\\');
            // A bare name with no backslash is looked up in the process's current directory. If
            // found, the input is returned unchanged.
            if (ind == -1)
            {
                string p = Environment.CurrentDirectory;
                char c = Path.DirectorySeparatorChar;
                if (File.Exists(p + c + filepath)) return filepath;

                return String.Empty;
            }
            // ind + 1 skips the last backslash, so only the name after it is returned.
            if (File.Exists(filepath)) return filepath.Substring(ind + 1);

            return String.Empty;
        }



        /// <summary>
        /// Returns the text after "[ParameterName]=" on the first line that contains it, or "" when
        /// the file or the key is missing. Callers rely on the "" result when they call ToLower or
        /// compare it directly. The key match is case sensitive.
        /// </summary>
        public static string ReadValueFromIni(string ParameterName, string INIPathToRead)
        {
            string ReadValue;
            ReadValue = "";

            //Check to see if ini file exists

            if (!String.IsNullOrEmpty(FileSystem.Dir(INIPathToRead, FileAttribute.Normal)))
            {


                string[] IniFileLines = null;
                List<string> IniLines = new List<string>();

                IniFileLines = File.ReadAllLines(INIPathToRead);
                IniLines.AddRange(IniFileLines);
                // Array.Clear only blanks the array's slots. The lines were already copied into
                // IniLines, which the loop reads.
                Array.Clear(IniFileLines, 0, IniFileLines.Length);




                // Lines are searched in order and the first line containing the key wins. The key
                // may sit after other text on the line.
                for (int i = 0; i <= (IniLines.Count - 1); i++)
                {

                    if (Strings.InStr(IniLines[i],  "[" + ParameterName + "]=", CompareMethod.Binary) > 0)
                    {
                        // Strings.Mid is 1-based, so starting at the key's position + name length
                        // + 3 skips "[", the name, "]" and "=" and lands on the first value char.
                        // Example: "[ToolBarName]=BradeRia" has the key at 1 and name length 11,
                        // Mid from 15 returns "BradeRia"; text before "[" is skipped too.
                        ReadValue = Strings.Mid(IniLines[i], Strings.InStr(IniLines[i], "[" + ParameterName + "]=", CompareMethod.Binary) + Strings.Len(ParameterName) + 3);
                        break;
                    }
                }
            }
            return ReadValue;
        }

        /// <summary>
        /// Sets "[ParameterName]=ValueToWrite" in an ini. It replaces the first line that contains
        /// the key, appends a new line when the key is absent, and creates the file with just that
        /// line when the file does not exist. It returns true on every path that does not throw.
        /// </summary>
        public static bool WriteorCreateValueAndIni(string IniFilePath, string ParameterName, string ValueToWrite)
        {
            string[] IniFileLines = null;
            List<string> IniLines = new List<string>();
            if (File.Exists(IniFilePath))
            {
                IniFileLines = File.ReadAllLines(IniFilePath);
                IniLines.AddRange(IniFileLines);
                Array.Clear(IniFileLines, 0, IniFileLines.Length);

                int ItIsFound;
                ItIsFound = -1;

                for (int i = 0; i <= (IniLines.Count - 1); i++)
                {
                    // CompareMethod.Text makes this match ignore case. Example: writing "abc"
                    // replaces an existing "[ABC]=..." line, while ReadValueFromIni's
                    // case-sensitive match would not find "[ABC]" when asked for "abc".
                    if (Strings.InStr(IniLines[i],  "[" + ParameterName + "]=", CompareMethod.Text) > 0)
                    {
                        ItIsFound = i;
                        break;
                    }
                }

                if (ItIsFound == -1)
                {
                    // Inserting at Count appends the new key as the last line.
                    IniLines.Insert(IniLines.Count, "[" + ParameterName + "]=" + ValueToWrite);
                }
                else
                {
                    // The whole matching line is replaced, so any text before "[" on that line is
                    // dropped.
                    IniLines[ItIsFound] = "[" + ParameterName + "]=" + ValueToWrite;
                }



                IniFileLines = IniLines.ToArray();
                // The file is rewritten in full in UTF-16. Every line, not only the changed one,
                // is written back in that encoding.
                File.WriteAllLines(IniFilePath, IniFileLines, System.Text.Encoding.Unicode);



                return true;
            }
            else
            {
                IniLines.Add("[" + ParameterName + "]=" + ValueToWrite);
                IniFileLines = IniLines.ToArray();
                // A missing ini is created with just this key. Its folder must already exist, or
                // WriteAllLines throws to the caller.
                File.WriteAllLines(IniFilePath, IniFileLines, System.Text.Encoding.Unicode);
                return true;
            }
        }

    }

}
