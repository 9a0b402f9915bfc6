/*
 * Drives the ribbon add-in through TestHost: startup against the host year, the automation notice,
 * the model-open history, the DraftXL spreadsheet check, and the update prompts at shutdown. Most
 * facts begin with TestHost.Started. It writes an RFSettings.ini flagged as created by the install
 * manager, so OnStartup attaches its handlers without building a ribbon. Each new TestHost wipes
 * TestHost.Files, so no fact sees another's settings, history or update files. Web replies come
 * from FakeWeb.Serve, which must be called before OnShutdown.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Revit.GARRILOR;
using Xunit;

namespace RibbonTests
{
    public class StartupTests
    {
        [Fact]
        public void OtherHostYearFailsTheStart()
        {
            // This variable sets the year the host reports. 2021 differs from the add-in's year,
            // which is 2022 in the other facts, so startup fails and adds no tab. The finally
            // block clears it so later facts get the default year.
            Environment.SetEnvironmentVariable("REVITSTUB_VERSION", "2021");
            try
            {
                var host = new TestHost();
                Assert.Equal(Result.Failed, host.Ribbon.OnStartup(host.Controlled));
                Assert.Empty(host.Controlled.Tabs);
            }
            finally { Environment.SetEnvironmentVariable("REVITSTUB_VERSION", null); }
        }

        [Fact]
        public void InstallManagerRemovedStateDeletesSettingsAndStillAttachesHandlers()
        {
            // Started wrote RFSettings.ini with the install-manager flag. Startup is expected to
            // delete that file and add no tab. The open below still writes ModelOpenHistory.txt,
            // which shows the document-open handler was attached anyway.
            var host = new TestHost().Started();
            Assert.False(File.Exists(Path.Combine(TestHost.Files, "RFSettings.ini")));
            Assert.Empty(host.Controlled.Tabs);
            host.UiApp.OpenAndActivateDocument(host.Model("Attached.rvt", "Data=x\n"));
            Assert.True(File.Exists(Path.Combine(TestHost.Files, "RFAutomation", "ModelOpenHistory.txt")));
        }
    }

    public class AutomationNoticeTests
    {
        /// <summary>
        /// Writes a tab-separated header and one row per year. Each row holds: model name, central
        /// path, year, two empty columns, and the action Open.
        /// </summary>
        private static void WriteTasks(params string[] years)
        {
            Directory.CreateDirectory(Path.Combine(TestHost.Files, "RFAutomation"));
            File.WriteAllLines(Path.Combine(TestHost.Files, "RFAutomation", "RFAutomationTaskList.txt"),
                new[] { "ModelName\tCentralPath\tRevitVersion" }.Concat(years.Select(y => "M\t/m.rvt\t" + y + "\t\t\tOpen")));
        }

        [Fact]
        public void TaskForThisYearShowsTheNoticeWithItsEvent()
        {
            // The notice appears only after ApplicationInitialized is raised, and only the 2022
            // row matches this host.
            var host = new TestHost().Started();
            WriteTasks("2021", "2022");
            host.App.RaiseApplicationInitialized();
            var notice = TestHost.OpenForm<ModelessRFAutomationNotice>();
            Assert.NotNull(notice);
            // The external event is created together with the notice. Clicking Cancel closes the
            // form and leaves the event not pending.
            Assert.NotNull(host.Ribbon.ShouldStartRFAutomation);
            notice.Controls.OfType<System.Windows.Forms.Button>().Single(b => b.Text == "Cancel").PerformClick();
            Assert.Null(TestHost.OpenForm<ModelessRFAutomationNotice>());
            Assert.False(host.Ribbon.ShouldStartRFAutomation.IsPending);
        }

        [Fact]
        public void OnlyOtherYearsShowNoNotice()
        {
            var host = new TestHost().Started();
            // Neither 2021 nor 2023 is this host's year. No notice is shown, and the event is
            // never created: it stays null rather than merely not pending.
            WriteTasks("2021", "2023");
            host.App.RaiseApplicationInitialized();
            Assert.Null(TestHost.OpenForm<ModelessRFAutomationNotice>());
            Assert.Null(host.Ribbon.ShouldStartRFAutomation);
        }
    }

    public class ModelOpenHistoryTests
    {
        [Fact]
        public void EachOpenAppendsOneUtf16LineAndAModelWithoutFileNameNone()
        {
            // Four opens run but only three lines are expected. The detached copy of the
            // workshared Shared.rvt, which the fact's name treats as a model without a file name,
            // logs nothing. Link.rvt, opened without activation, still logs as the third line.
            var host = new TestHost().Started();
            var first = host.Model("First.rvt", "Data=1\n");
            host.UiApp.OpenAndActivateDocument(first);
            host.UiApp.OpenAndActivateDocument(host.Model("Second.rvt", "Data=2\n"));
            var detached = new OpenOptions { DetachFromCentralOption = DetachFromCentralOption.DetachAndPreserveWorksets };
            host.UiApp.OpenAndActivateDocument(ModelPathUtils.ConvertUserVisiblePathToModelPath(host.Model("Shared.rvt", "Workshared=1\nCentral=1\n")), detached, false);
            // Opened without a view, as a link is: the opened document is logged, not the active one.
            host.App.OpenDocumentFile(host.Model("Link.rvt", "Data=3\n"));

            var history = Path.Combine(TestHost.Files, "RFAutomation", "ModelOpenHistory.txt");
            // FF FE is the UTF-16 little-endian byte order mark.
            Assert.Equal(new byte[] { 0xFF, 0xFE }, File.ReadAllBytes(history).Take(2));
            var lines = File.ReadAllLines(history, Encoding.Unicode);
            Assert.Equal(3, lines.Length);
            Assert.Equal("Link.rvt", lines[2].Split('\t')[1]);
            // Each line has 11 tab-separated columns: 1 is the file name, 2 the full path, 3 the
            // year, 7 the host build and 9 the user name. The other columns are not checked here.
            var columns = lines[0].Split('\t');
            Assert.Equal(11, columns.Length);
            Assert.Equal(new[] { "First.rvt", first, "2022" }, columns.Skip(1).Take(3));
            Assert.Equal(host.App.VersionBuild, columns[7]);
            Assert.Equal(host.App.Username, columns[9]);
            Assert.Equal("Second.rvt", lines[1].Split('\t')[1]);
        }
    }

    public class DraftXLTests
    {
        /// <summary>
        /// A flag row holds: spreadsheet path, sheet, view, an unchecked column, then the saved
        /// time as year_month_day_hour_minute_second with no zero padding.
        /// </summary>
        private static string Flag(string spreadsheet, string savedTime) { return spreadsheet + "\tsheet\tview\tx\t" + savedTime; }

        /// <summary>
        /// Sets the file's last-write time, the value the check compares with the saved time in the
        /// flag row.
        /// </summary>
        private static string Spreadsheet(TestHost host, string name, DateTime written)
        {
            var path = Path.Combine(host.Models, name);
            File.WriteAllText(path, "cells");
            File.SetLastWriteTime(path, written);
            return path;
        }

        [Fact]
        public void ChangedSpreadsheetShowsTheNoticeWhichRaisesOpenDraftXL()
        {
            var host = new TestHost().Started();
            // The sheet was written at 10:00 but recorded as saved at 9:00, so it counts as
            // changed when Tower.rvt opens. The flag file is named DraftXLProjectFiles_ plus the
            // model name without its extension, and sits in the model's folder.
            var sheet = Spreadsheet(host, "a.xlsx", new DateTime(2026, 1, 1, 10, 0, 0));
            File.WriteAllText(Path.Combine(host.Models, "DraftXLProjectFiles_Tower.txt"), Flag(sheet, "2026_1_1_9_0_0"));
            host.UiApp.OpenAndActivateDocument(host.Model("Tower.rvt", "Data=x\n"));
            var notice = TestHost.OpenForm<ModelessDraftXLNotice>();
            Assert.NotNull(notice);
            // Clicking Open DraftXL closes the notice, marks ShouldOpenDraftXL pending and queues
            // an event named Open DraftXL.
            notice.Controls.OfType<System.Windows.Forms.Button>().Single(b => b.Text == "Open DraftXL").PerformClick();
            Assert.True(host.Ribbon.ShouldOpenDraftXL.IsPending);
            Assert.Null(TestHost.OpenForm<ModelessDraftXLNotice>());
            Assert.Equal("Open DraftXL", ExternalEvent.TakeNextPending().GetName());
        }

        [Fact]
        public void SavedTimeAgainstTheSpreadsheetDecides()
        {
            // Without Started no handlers run on open, so CheckIfUpdatedExcelFilesExist is called
            // directly and no notice gets in the way.
            var host = new TestHost();
            var written = new DateTime(2026, 3, 4, 5, 6, 7);
            var sheet = Spreadsheet(host, "b.xlsx", written);
            var doc = host.App.OpenDocumentFile(host.Model("Site.rvt", "Data=x\n"));
            var flag = Path.Combine(host.Models, "DraftXLProjectFiles_Site.txt");

            Assert.False(host.Ribbon.CheckIfUpdatedExcelFilesExist(doc));   // no flag file
            File.WriteAllText(flag, Flag(sheet, "2026_3_4_5_6_7"));
            Assert.False(host.Ribbon.CheckIfUpdatedExcelFilesExist(doc));   // same time
            File.WriteAllText(flag, Flag(sheet, "2026_3_4_5_6_8"));
            Assert.False(host.Ribbon.CheckIfUpdatedExcelFilesExist(doc));   // recorded later
            File.WriteAllText(flag, Flag(sheet, "not a time"));
            Assert.False(host.Ribbon.CheckIfUpdatedExcelFilesExist(doc));   // malformed: skipped
            // Saved at 5:06:06, written at 5:06:07: the spreadsheet is one second newer than the
            // record, so the check is true.
            File.WriteAllText(flag, Flag(sheet, "2026_3_4_5_6_6"));
            Assert.True(host.Ribbon.CheckIfUpdatedExcelFilesExist(doc));    // spreadsheet newer
            // A row naming a spreadsheet that no longer exists counts as updated, even with a
            // matching time.
            File.WriteAllText(flag, Flag(Path.Combine(host.Models, "gone.xlsx"), "2026_3_4_5_6_7"));
            Assert.True(host.Ribbon.CheckIfUpdatedExcelFilesExist(doc));    // spreadsheet missing
        }

        [Fact]
        public void StoredSharedFilesFolderHoldsTheFlagFile()
        {
            var host = new TestHost();
            var shared = Directory.CreateDirectory(Path.Combine(host.Models, "shared")).FullName;
            // The model stores an entity whose RFSharedFilesPath field points at the shared
            // folder. With that set, the flag file beside the model is not read; only the one in
            // the shared folder counts.
            var doc = host.App.OpenDocumentFile(host.Model("Bay.rvt", "Entity=DF0080CB-DA99-40DC-9415-E53F280AA1FD|RFSharedFilesPath|" + shared + "\n"));
            File.WriteAllText(Path.Combine(host.Models, "DraftXLProjectFiles_Bay.txt"), Flag(Path.Combine(host.Models, "gone.xlsx"), "2026_1_1_1_1_1"));
            Assert.False(host.Ribbon.CheckIfUpdatedExcelFilesExist(doc));
            File.WriteAllText(Path.Combine(shared, "DraftXLProjectFiles_Bay.txt"), Flag(Path.Combine(host.Models, "gone.xlsx"), "2026_1_1_1_1_1"));
            Assert.True(host.Ribbon.CheckIfUpdatedExcelFilesExist(doc));
        }
    }

    public class UpdateTests
    {
        /// <summary>
        /// Web reply in which ParameterXfmr (1.0.1) and Bridge (1.0.2) are above the 1.0.0 assumed
        /// when no local Updates ini exists.
        /// </summary>
        private const string NewerWeb = "[2022ParameterXfmr]=1.0.1\r\n[2022AddIns]=1.0.0\r\n[2022Bridge]=1.0.2\r\n[2022FormGraph]=1.0.0\r\n[2022Ribbon]=1.0.0\r\n";
        private static string Updater { get { return Path.Combine(Path.GetTempPath(), "2022BradeRiaWebUpdtr.exe"); } }
        /// <summary>
        /// The expected bytes are those of the built updater executable in the repository, so the
        /// written file is compared byte for byte.
        /// </summary>
        private static byte[] BuiltUpdater { get { return File.ReadAllBytes(Path.Combine(TestHost.RepoRoot, "004_DaltaZa", "src", "bin", "2022DaltaZa.exe")); } }
        private static string Settings { get { return Path.Combine(TestHost.Files, "RFSettings.ini"); } }

        [Fact]
        public void ShutdownWithoutUpdatesIniCreatesItAtTheAssumedVersions()
        {
            var host = new TestHost();
            // With null text the web request throws. Shutdown still succeeds and writes 1.0.0 for
            // all five libraries.
            FakeWeb.Serve(null);
            Assert.Equal(Result.Succeeded, host.Ribbon.OnShutdown(host.Controlled));
            var ini = Path.Combine(TestHost.Files, "Updates", "Updates2022.ini");
            foreach (var library in new[] { "ParameterXfmr", "AddIns", "Bridge", "FormGraph", "Ribbon" })
                Assert.Equal("1.0.0", GARRILORRibbon.ReadValueFromIni("2022" + library, ini));
        }

        [Fact]
        public void NewerWebVersionsPromptAndYesWritesAndStartsTheUpdater()
        {
            var host = new TestHost();
            // Deleting the updater first shows that this run wrote it.
            File.Delete(Updater);
            FakeWeb.Serve(NewerWeb);
            using (var answers = new MessageBoxAnswers("Yes"))
            {
                Assert.Equal(Result.Succeeded, host.Ribbon.OnShutdown(host.Controlled));
                Assert.Single(answers.Shown);
            }
            Assert.Equal(BuiltUpdater, File.ReadAllBytes(Updater));
        }

        [Fact]
        public void VersionsCompareByTheirNumbers()
        {
            var host = new TestHost();
            Directory.CreateDirectory(Path.Combine(TestHost.Files, "Updates"));
            // Local Bridge is 1.0.9 and web Bridge is 1.0.10. Compared as text, 1.0.10 would sort
            // below 1.0.9. The two boxes shown prove the comparison is by number.
            File.WriteAllText(Path.Combine(TestHost.Files, "Updates", "Updates2022.ini"), NewerWeb.Replace("1.0.2", "1.0.9"));
            FakeWeb.Serve(NewerWeb.Replace("1.0.2", "1.0.10"));
            using (var answers = new MessageBoxAnswers("No", "No"))
            {
                host.Ribbon.OnShutdown(host.Controlled);
                Assert.Equal(2, answers.Shown.Count);
            }
        }

        [Fact]
        public void SkippedReleaseStaysQuietUntilTheWebVersionsChange()
        {
            var host = new TestHost();
            FakeWeb.Serve(NewerWeb);
            // Answering No, then Yes, then OK stores the skip value checked below.
            using (var answers = new MessageBoxAnswers("No", "Yes", "OK"))
            {
                host.Ribbon.OnShutdown(host.Controlled);
                Assert.Equal(3, answers.Shown.Count);
            }
            // The skip value joins the five web versions in the order ParameterXfmr, AddIns,
            // Bridge, FormGraph, Ribbon: 1.0.1 + 1.0.0 + 1.0.2 + 1.0.0 + 1.0.0.
            Assert.Equal("1.0.11.0.01.0.21.0.01.0.0", GARRILORRibbon.ReadValueFromIni("2022UpdateVersionToSkip", Settings));

            // The web versions are the same as the stored skip value, so no box is shown at all.
            using (var answers = new MessageBoxAnswers())
            {
                host.Ribbon.OnShutdown(host.Controlled);
                Assert.Empty(answers.Shown);
            }
            // Changing only the Ribbon version changes the joined value, so prompting resumes.
            FakeWeb.Serve(NewerWeb.Replace("[2022Ribbon]=1.0.0", "[2022Ribbon]=1.0.1"));
            using (var answers = new MessageBoxAnswers("No", "No"))
            {
                host.Ribbon.OnShutdown(host.Controlled);
                Assert.Equal(2, answers.Shown.Count);
            }
        }

        [Fact]
        public void GetUpdatesCommandWritesTheUpdater()
        {
            var host = new TestHost();
            File.Delete(Updater);
            string message = "";
            // The manual command writes the same updater without going through shutdown.
            Assert.Equal(Result.Succeeded, new ManualUpdatesCheck().Execute(new ExternalCommandData(host.UiApp), ref message, new ElementSet()));
            Assert.Equal(BuiltUpdater, File.ReadAllBytes(Updater));
        }
    }
}
