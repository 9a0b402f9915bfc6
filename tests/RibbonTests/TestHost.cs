/*
 * Gives the ribbon tests their shared setup. TestHost clears the settings folder, closes open
 * forms and builds fresh host objects for each fact. MessageBoxAnswers clicks message box buttons
 * from a timer. FakeWeb answers web requests for the update address with a text the test can set.
 * The settings folder, open forms and FakeWeb.Text are shared across the process, so the assembly
 * attribute turns off parallel runs.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Windows.Forms;
using Autodesk.Revit.UI;
using Revit.GARRILOR;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace RibbonTests
{
    /// <summary>
    /// Starts the add-in as the host does, in the test run's own HOME (Documents is HOME here).
    /// </summary>
    internal sealed class TestHost
    {
        /// <summary>
        /// The settings root under the Personal folder. Every TestHost deletes and recreates it.
        /// </summary>
        public static string Files { get { return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "BradeRia Files"); } }
        /// <summary>
        /// Three folders above the test assembly's folder; the built updater's path is found from
        /// here.
        /// </summary>
        public static string RepoRoot { get { return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(typeof(TestHost).Assembly.Location), "..", "..", "..")); } }

        public readonly Autodesk.Revit.ApplicationServices.Application App = new Autodesk.Revit.ApplicationServices.Application();
        public readonly UIControlledApplication Controlled;
        public readonly UIApplication UiApp;
        public readonly GARRILORRibbon Ribbon = new GARRILORRibbon();
        public readonly string Models;

        public TestHost()
        {
            // Deleting and recreating removes anything left by an earlier fact. Forms are closed
            // from a copied list, because closing a form changes Application.OpenForms during the
            // loop.
            if (Directory.Exists(Files)) Directory.Delete(Files, true);
            Directory.CreateDirectory(Files);
            foreach (Form form in Application.OpenForms.Cast<Form>().ToList()) form.Close();
            Controlled = new UIControlledApplication(App);
            UiApp = new UIApplication(App);
            // Each host gets its own model folder, so models and flag files from different facts
            // never mix.
            Models = Path.Combine(Path.GetTempPath(), "ribbon-tests-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Models);
        }

        /// <summary>The install-manager-removed start: the handlers are attached without the ribbon (which needs WPF).</summary>
        public TestHost Started()
        {
            // Overwrites any existing RFSettings.ini. If OnStartup does not succeed, the fact
            // stops here.
            File.WriteAllText(Path.Combine(Files, "RFSettings.ini"), "[CreatedByInstallManager2022]=True\r\n");
            Assert.Equal(Result.Succeeded, Ribbon.OnStartup(Controlled));
            return this;
        }

        public string Model(string name, string text)
        {
            var path = Path.Combine(Models, name);
            File.WriteAllText(path, text);
            return path;
        }

        /// <summary>
        /// Returns the first open form of the type, or null once it has closed.
        /// </summary>
        public static T OpenForm<T>() where T : Form { return Application.OpenForms.OfType<T>().FirstOrDefault(); }
    }

    /// <summary>Answers message boxes shown on this thread with the given buttons, in order.</summary>
    internal sealed class MessageBoxAnswers : IDisposable
    {
        /// <summary>
        /// A Windows Forms timer ticks through the thread's message loop. A modal message box keeps
        /// that loop running, so the tick can find the box and click it.
        /// </summary>
        private readonly Timer timer = new Timer { Interval = 200 };
        public readonly System.Collections.Generic.List<string> Shown = new System.Collections.Generic.List<string>();

        public MessageBoxAnswers(params string[] buttons)
        {
            var answers = new System.Collections.Generic.Queue<string>(buttons);
            timer.Tick += (s, e) =>
            {
                // Only visible forms of type MessageBoxForm are answered. The list is copied
                // because clicking closes the box.
                foreach (var box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm" && f.Visible).ToList())
                {
                    // Answers a box only if one of its buttons, with & marks removed, matches the
                    // next queued answer. Otherwise the box is left for a later tick, and with an
                    // empty queue nothing is clicked.
                    var button = box.Controls.OfType<Button>().FirstOrDefault(b => answers.Count > 0 && b.Text.Replace("&", "") == answers.Peek());
                    if (button == null) continue;
                    // Records the box caption with the answer given, so tests can count the boxes
                    // that appeared.
                    Shown.Add(box.Text + ": " + answers.Dequeue());
                    button.PerformClick();
                }
            };
            timer.Start();
        }

        /// <summary>
        /// Disposing stops the timer; boxes shown after that are not answered.
        /// </summary>
        public void Dispose() { timer.Dispose(); }
    }

    /// <summary>Serves a fixed text for one web address, as the update server would.</summary>
    internal sealed class FakeWeb : IWebRequestCreate
    {
        public static string Text;

        /// <summary>
        /// Registers FakeWeb for the update address prefix once, the first time the class is used.
        /// </summary>
        static FakeWeb() { WebRequest.RegisterPrefix("https://updates.tools-vendor.example/", new FakeWeb()); }
        public static void Serve(string text) { Text = text; }
        public WebRequest Create(Uri uri) { return new Request(); }

        private sealed class Request : WebRequest
        {
            public override IWebProxy Proxy { get; set; }
            public override ICredentials Credentials { get; set; }
            public override WebResponse GetResponse()
            {
                // A null Text throws, as a failed name lookup would. Otherwise the response uses
                // whatever Text holds at that moment.
                if (Text == null) throw new WebException("The remote name could not be resolved");
                return new Response();
            }
        }

        private sealed class Response : WebResponse
        {
            /// <summary>
            /// Length and stream are both taken from Text as UTF-8, so they agree.
            /// </summary>
            public override long ContentLength { get { return Encoding.UTF8.GetByteCount(Text); } set { } }
            public override Stream GetResponseStream() { return new MemoryStream(Encoding.UTF8.GetBytes(Text)); }
        }
    }
}
