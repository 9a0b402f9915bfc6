// Stand-in for the CAD host program's part in running an add-in; it is not the real product.
//   mono RevitHost.exe <manifest.addin> [model.rvt ...] [--command <class>] [--click <button text> ...]
// It reads the manifest, loads its assembly, creates its application class and calls OnStartup,
// raises ApplicationInitialized, opens each model (raising DocumentOpened), runs the command as a
// button click would, and calls OnShutdown at the end. Between steps it keeps the Windows Forms
// loop running while a form is open or a raised external event waits, and runs raised handlers
// when idle. Message boxes are answered with the next --click text they offer, else with their
// last button; another form takes the next --click text it offers, and one that nobody answers
// is closed after a while. It prints what it did.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitApplication = Autodesk.Revit.ApplicationServices.Application;

namespace RevitHost
{
    internal static class Program
    {
        private static readonly Queue<string> clicks = new Queue<string>();
        private static readonly List<Assembly> addinAssemblies = new List<Assembly>();
        private static UIApplication uiapp;
        private static ApplicationContext pumpContext;
        private static bool runningHandler;
        private static DateTime lastChange = DateTime.Now;

        private static void Say(string text) { Console.WriteLine("[host] " + text); }

        private static string Describe(Exception ex)
        {
            ex = ex.GetBaseException();
            var missing = ex as FileNotFoundException;
            return ex.GetType().Name + ": " + ex.Message + (missing != null && missing.FileName != null ? " (" + missing.FileName + ")" : "");
        }

        private static int Main(string[] args)
        {
            if (args.Length == 0)
            {
                Console.WriteLine("usage: RevitHost.exe <manifest.addin> [model.rvt ...] [--command <class>] [--click <button text> ...]");
                return 2;
            }
            string manifest = args[0], command = null;
            var models = new List<string>();
            for (int i = 1; i < args.Length; i++)
            {
                if (args[i] == "--command") command = args[++i];
                else if (args[i] == "--click") clicks.Enqueue(args[++i]);
                else models.Add(Path.GetFullPath(args[i]));
            }

            var app = new RevitApplication();
            uiapp = new UIApplication(app);
            var controlled = new UIControlledApplication(app);
            Say("Host " + app.VersionNumber + " (build " + app.VersionBuild + ") started for user " + app.Username);

            // Two timers: a Mono timer does not fire again while its own Tick runs, and a
            // handler may show a modal message box that must still be answered.
            var answerTimer = new Timer { Interval = 100 };
            answerTimer.Tick += (s, e) => AnswerForms();
            answerTimer.Start();
            var idleTimer = new Timer { Interval = 100 };
            idleTimer.Tick += (s, e) => Tick();
            idleTimer.Start();

            var applications = new List<IExternalApplication>();
            var xml = new XmlDocument();
            xml.Load(manifest);
            foreach (XmlElement addin in xml.SelectNodes("/RevitAddIns/AddIn[@Type='Application']"))
            {
                string assemblyPath = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(manifest)), addin["Assembly"].InnerText);
                string className = addin["FullClassName"].InnerText;
                try
                {
                    var assembly = Assembly.LoadFrom(assemblyPath);
                    addinAssemblies.Add(assembly);
                    var application = (IExternalApplication)assembly.CreateInstance(className);
                    applications.Add(application);
                    Say("Loaded " + className + " from " + assemblyPath);
                    Say("OnStartup: " + Run(() => application.OnStartup(controlled)));
                }
                catch (Exception ex)
                {
                    Say("Could not load " + className + " from " + assemblyPath + ": " + Describe(ex));
                }
            }
            foreach (var panel in controlled.Panels)
            {
                Say("Ribbon tab '" + panel.Tab + "', panel '" + panel.Name + "':");
                foreach (var item in panel.Items) Say("    " + item.Describe());
            }

            Say("Raising ApplicationInitialized");
            Run(() => { app.RaiseApplicationInitialized(); return Result.Succeeded; });
            Pump();

            foreach (var model in models)
            {
                Say("Opening " + model);
                Run(() => { uiapp.OpenAndActivateDocument(model); return Result.Succeeded; });
                Pump();
            }

            if (command != null)
            {
                var type = addinAssemblies.Select(a => a.GetType(command)).FirstOrDefault(t => t != null);
                if (type == null) Say("No add-in holds the command " + command);
                else
                {
                    string message = "";
                    Say("Command " + command + ": " + Run(() => ((IExternalCommand)Activator.CreateInstance(type)).Execute(new ExternalCommandData(uiapp), ref message, new ElementSet())));
                    Pump();
                }
            }

            foreach (var application in applications)
                Say("OnShutdown: " + Run(() => application.OnShutdown(controlled)));
            Pump();
            Say("Host closed");
            return 0;
        }

        /// <summary>Runs a call into the add-in; an exception it throws is reported as the host reports it.</summary>
        private static Result Run(Func<Result> call)
        {
            try { return call(); }
            catch (Exception ex)
            {
                Say("The add-in threw " + Describe(ex));
                return Result.Failed;
            }
        }

        /// <summary>Keeps the Windows Forms loop running while a form is open or a raised event waits.</summary>
        private static void Pump()
        {
            pumpContext = new ApplicationContext();
            lastChange = DateTime.Now;
            Application.Run(pumpContext);
            pumpContext = null;
        }

        private static void Tick()
        {
            if (pumpContext == null || runningHandler) return;
            var handler = ExternalEvent.TakeNextPending();
            if (handler != null)
            {
                runningHandler = true;
                Say("Idle: running external event '" + handler.GetName() + "'");
                try { handler.Execute(uiapp); }
                catch (Exception ex)
                {
                    Say("The external event '" + handler.GetName() + "' threw " + Describe(ex));
                }
                runningHandler = false;
                lastChange = DateTime.Now;
                return;
            }
            var open = Application.OpenForms.Cast<Form>().Where(f => f.Visible).ToList();
            if (open.Count == 0) pumpContext.ExitThread();
            else if ((DateTime.Now - lastChange).TotalSeconds > 15)
            {
                foreach (var form in open)
                {
                    Say("Nobody answered '" + form.Text + "'; closing it");
                    form.Close();
                }
                lastChange = DateTime.Now;
            }
        }

        private static IEnumerable<Control> AllControls(Control parent)
        {
            foreach (Control c in parent.Controls)
            {
                yield return c;
                foreach (var inner in AllControls(c)) yield return inner;
            }
        }

        private static readonly HashSet<Form> seen = new HashSet<Form>();

        /// <summary>The host's user: answers message boxes and clicks the --click buttons.</summary>
        private static void AnswerForms()
        {
            foreach (var form in Application.OpenForms.Cast<Form>().Where(f => f.Visible).ToList())
            {
                bool messageBox = form.GetType().Name == "MessageBoxForm";
                if (seen.Add(form))
                {
                    string text = messageBox ? MessageText(form) : string.Join(" ", AllControls(form).OfType<Label>().Select(l => l.Text.Replace("\n", " ")));
                    Say((messageBox ? "Message box '" : "Window '") + form.Text + "': " + text);
                    lastChange = DateTime.Now;
                    continue;   // answered on the next tick, once it is drawn
                }
                var buttons = AllControls(form).OfType<Button>().Where(b => b.Visible).ToList();
                Button button = clicks.Count > 0 ? buttons.FirstOrDefault(b => b.Text.Replace("&", "") == clicks.Peek()) : null;
                if (button != null) clicks.Dequeue();
                else if (messageBox) button = buttons.LastOrDefault();
                if (button == null) continue;
                Say("Clicked '" + button.Text.Replace("&", "") + "' in '" + form.Text + "'");
                lastChange = DateTime.Now;
                button.PerformClick();
            }
        }

        private static string MessageText(Form form)
        {
            var field = form.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic);
            return field == null ? form.Text : Convert.ToString(field.GetValue(form));
        }
    }
}
