// Stand-in for the CAD host's application and UI API (Autodesk.Revit.ApplicationServices,
// .UI, .UI.Events, .Attributes), written for this project's code only; it is not the real
// product. Settings: REVITSTUB_VERSION names the host year (default 2022), REVITSTUB_USER the
// host's user name (default the login name), REVITSTUB_CLOUD the folder of cloud models.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;

namespace Autodesk.Revit.ApplicationServices
{
    /// <summary>
    /// Only enumeration is offered here, whereas Revit's DocumentSet also has members such as Size
    /// and Contains.
    /// </summary>
    public class DocumentSet : IEnumerable
    {
        private readonly List<Document> items;
        internal DocumentSet(IEnumerable<Document> docs) { items = docs.ToList(); }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }

    public class Application
    {
        private readonly List<Document> documents = new List<Document>();
        internal Document ActiveDocument;

        /// <summary>Where the host prints what it did (the host program sets it).</summary>
        public static Action<string> Log = Console.WriteLine;

        public Application()
        {
            // The year comes from REVITSTUB_VERSION here, and is 2022 when that variable is unset,
            // whereas Revit reports the year of the product that is running.
            VersionNumber = Environment.GetEnvironmentVariable("REVITSTUB_VERSION") ?? "2022";
            Username = Environment.GetEnvironmentVariable("REVITSTUB_USER") ?? Environment.UserName;
        }

        public string VersionNumber { get; private set; }
        public string VersionBuild { get { return VersionNumber == "2022" ? "22.1.40.95" : VersionNumber.Substring(2) + ".0.0.0"; } }
        public string Username { get; private set; }
        /// <summary>
        /// Here this is always the same as Username, whereas in Revit it is the user id of the
        /// signed-in Autodesk account, which differs from the Revit user name.
        /// </summary>
        public string LoginUserId { get { return Username; } }
        public DocumentSet Documents { get { return new DocumentSet(documents); } }

        public event EventHandler<DocumentOpenedEventArgs> DocumentOpened;
        public event EventHandler<ApplicationInitializedEventArgs> ApplicationInitialized;
        public event EventHandler<FailuresProcessingEventArgs> FailuresProcessing;
        internal event EventHandler<DialogBoxShowingEventArgs> DialogBoxShowing;

        internal void Report(string text) { Log("[host] " + text); }

        public void RaiseApplicationInitialized()
        {
            var handler = ApplicationInitialized;
            if (handler != null) handler(this, new ApplicationInitializedEventArgs());
        }

        internal void RaiseFailuresProcessing(FailuresProcessingEventArgs args)
        {
            var handler = FailuresProcessing;
            if (handler != null) handler(this, args);
        }

        internal void AddDialogHandler(EventHandler<DialogBoxShowingEventArgs> h) { DialogBoxShowing += h; }
        internal void RemoveDialogHandler(EventHandler<DialogBoxShowingEventArgs> h) { DialogBoxShowing -= h; }

        public Document OpenDocumentFile(string path) { return Open(ModelPathUtils.ConvertUserVisiblePathToModelPath(path), new OpenOptions(), false); }

        public Document OpenDocumentFile(ModelPath path, OpenOptions options) { return Open(path, options, false); }

        /// <summary>Opens a model file: shows its dialogs, then raises DocumentOpened.</summary>
        internal Document Open(ModelPath path, OpenOptions options, bool activate)
        {
            var visible = ModelPathUtils.ConvertModelPathToUserVisiblePath(path);
            bool detach = options.DetachFromCentralOption != DetachFromCentralOption.DoNotDetach;
            // A detached open is a copy of its own; any other open of an open model returns it.
            var open = detach ? null : documents.FirstOrDefault(d => d.PathName == visible);
            if (open == null)
            {
                if (!System.IO.File.Exists(path.LocalFile))
                    throw new Autodesk.Revit.Exceptions.InvalidOperationException("The model " + visible + " does not exist.");
                open = new Document(this, path, detach);
                documents.Add(open);
                Report("Opened " + visible + " (detach: " + options.DetachFromCentralOption + ", worksets: " + options.GetOpenWorksetsConfiguration().Option + ")");
                int n = 0;
                foreach (var message in open.Model.Values("Dialog"))
                {
                    var args = new TaskDialogShowingEventArgs("TaskDialog_Model_" + (++n), message);
                    var handler = DialogBoxShowing;
                    if (handler != null) handler(new UIApplication(this), args);
                    Report("Dialog '" + message + "' " + (args.Result.HasValue ? "answered with " + args.Result : "shown, nobody answered"));
                }
            }
            if (activate) ActiveDocument = open;
            var opened = DocumentOpened;
            if (opened != null)
                foreach (EventHandler<DocumentOpenedEventArgs> handler in opened.GetInvocationList())
                {
                    // The host reports a handler that throws and goes on, as it does for add-ins.
                    try { handler(this, new DocumentOpenedEventArgs(open)); }
                    catch (Exception ex) { Report("A DocumentOpened handler threw " + ex.GetType().Name + ": " + ex.Message); }
                }
            return open;
        }

        internal void Close(Document document)
        {
            documents.Remove(document);
            Report("Closed " + (document.PathName == "" ? document.Title : document.PathName));
        }
    }

    public class ControlledApplication
    {
        internal readonly Application App;
        internal ControlledApplication(Application app) { App = app; }
        public string VersionNumber { get { return App.VersionNumber; } }
        public event EventHandler<DocumentOpenedEventArgs> DocumentOpened { add { App.DocumentOpened += value; } remove { App.DocumentOpened -= value; } }
        public event EventHandler<ApplicationInitializedEventArgs> ApplicationInitialized { add { App.ApplicationInitialized += value; } remove { App.ApplicationInitialized -= value; } }
    }
}

namespace Autodesk.Revit.Attributes
{
    public enum TransactionMode { Automatic, Manual, ReadOnly }
    public enum RegenerationOption { Automatic, Manual }
    public enum JournalingMode { UsingCommandData, NoCommandData }

    [AttributeUsage(AttributeTargets.Class)]
    public class TransactionAttribute : Attribute { public TransactionAttribute(TransactionMode mode) { Mode = mode; } public TransactionMode Mode { get; private set; } }
    [AttributeUsage(AttributeTargets.Class)]
    public class RegenerationAttribute : Attribute { public RegenerationAttribute(RegenerationOption option) { Option = option; } public RegenerationOption Option { get; private set; } }
    [AttributeUsage(AttributeTargets.Class)]
    public class JournalingAttribute : Attribute { public JournalingAttribute(JournalingMode mode) { Mode = mode; } public JournalingMode Mode { get; private set; } }
}

namespace Autodesk.Revit.UI.Events
{
    public class DialogBoxShowingEventArgs : EventArgs
    {
        internal int? Result;
        internal DialogBoxShowingEventArgs(string dialogId) { DialogId = dialogId; }
        public string DialogId { get; private set; }
        public bool OverrideResult(int resultCode) { Result = resultCode; return true; }
    }

    public class TaskDialogShowingEventArgs : DialogBoxShowingEventArgs
    {
        internal TaskDialogShowingEventArgs(string dialogId, string message) : base(dialogId) { Message = message; }
        public string Message { get; private set; }
    }
}

namespace Autodesk.Revit.UI
{
    using Autodesk.Revit.ApplicationServices;

    public enum Result { Failed = -1, Succeeded = 0, Cancelled = 1 }

    public interface IExternalApplication
    {
        Result OnStartup(UIControlledApplication application);
        Result OnShutdown(UIControlledApplication application);
    }

    public interface IExternalCommand
    {
        Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements);
    }

    public interface IExternalEventHandler
    {
        void Execute(UIApplication app);
        string GetName();
    }

    public class ExternalCommandData
    {
        public ExternalCommandData(UIApplication app) { Application = app; }
        public UIApplication Application { get; private set; }
    }

    public enum ExternalEventRequest { Accepted, Pending, Denied, TimedOut }

    /// <summary>A raised event waits until the host is next idle; the host then runs its handler.</summary>
    public class ExternalEvent
    {
        private static readonly List<ExternalEvent> raised = new List<ExternalEvent>();
        private readonly IExternalEventHandler handler;
        private ExternalEvent(IExternalEventHandler handler) { this.handler = handler; }

        public static ExternalEvent Create(IExternalEventHandler handler) { return new ExternalEvent(handler); }
        public bool IsPending { get { lock (raised) return raised.Contains(this); } }

        public ExternalEventRequest Raise()
        {
            lock (raised) { if (raised.Contains(this)) return ExternalEventRequest.Pending; raised.Add(this); }
            return ExternalEventRequest.Accepted;
        }

        /// <summary>The host's idle step: takes the handler of the event raised first, or null.</summary>
        public static IExternalEventHandler TakeNextPending()
        {
            lock (raised)
            {
                if (raised.Count == 0) return null;
                var next = raised[0];
                raised.RemoveAt(0);
                return next.handler;
            }
        }
    }

    public class UIDocument
    {
        public UIDocument(Document document) { Document = document; }
        public Document Document { get; private set; }
    }

    public class UIApplication
    {
        public UIApplication(Application app) { Application = app; }
        public Application Application { get; private set; }

        public UIDocument ActiveUIDocument { get { return Application.ActiveDocument == null ? null : new UIDocument(Application.ActiveDocument); } }

        public event EventHandler<DialogBoxShowingEventArgs> DialogBoxShowing { add { Application.AddDialogHandler(value); } remove { Application.RemoveDialogHandler(value); } }

        public UIDocument OpenAndActivateDocument(string path) { return OpenAndActivateDocument(ModelPathUtils.ConvertUserVisiblePathToModelPath(path), new OpenOptions(), false); }

        public UIDocument OpenAndActivateDocument(ModelPath path, OpenOptions options, bool detachAndPrompt)
        {
            return new UIDocument(Application.Open(path, options, true));
        }

        /// <summary>
        /// The callback is never called here, whereas Revit calls it to settle a conflict between a
        /// local copy and the cloud model.
        /// </summary>
        public UIDocument OpenAndActivateDocument(ModelPath path, OpenOptions options, bool detachAndPrompt, IOpenFromCloudCallback callback)
        {
            return OpenAndActivateDocument(path, options, detachAndPrompt);
        }
    }

    public class UIControlledApplication
    {
        public readonly List<string> Tabs = new List<string>();
        public readonly List<RibbonPanel> Panels = new List<RibbonPanel>();

        public UIControlledApplication(Application app) { ControlledApplication = new ControlledApplication(app); }
        public ControlledApplication ControlledApplication { get; private set; }

        public void CreateRibbonTab(string tabName)
        {
            if (Tabs.Contains(tabName)) throw new Autodesk.Revit.Exceptions.ArgumentException("A tab named " + tabName + " already exists.");
            Tabs.Add(tabName);
        }

        public RibbonPanel CreateRibbonPanel(string tabName, string panelName)
        {
            // Only a missing tab is rejected here, so a second panel with the same name in one tab
            // is accepted, whereas Revit throws an ArgumentException for it.
            if (!Tabs.Contains(tabName)) throw new Autodesk.Revit.Exceptions.ArgumentException("There is no tab named " + tabName + ".");
            var panel = new RibbonPanel(tabName, panelName);
            Panels.Add(panel);
            return panel;
        }
    }

    public enum ContextualHelpType { None, Url, ContextId, Chm }

    public class ContextualHelp
    {
        public ContextualHelp(ContextualHelpType type, string path) { HelpType = type; HelpPath = path; }
        public ContextualHelpType HelpType { get; private set; }
        public string HelpPath { get; private set; }
    }

    /// <summary>What a button shows, on its data and on the button made from it.</summary>
    public abstract class RibbonDisplay
    {
        public string ToolTip { get; set; }
        // Images are kept as object so that the types load where WPF is missing.
        private object image, largeImage;
        public System.Windows.Media.ImageSource Image { get { return (System.Windows.Media.ImageSource)image; } set { image = value; } }
        public System.Windows.Media.ImageSource LargeImage { get { return (System.Windows.Media.ImageSource)largeImage; } set { largeImage = value; } }
        internal ContextualHelp Help;
        public void SetContextualHelp(ContextualHelp help) { Help = help; }
    }

    public abstract class RibbonItemData : RibbonDisplay
    {
        protected RibbonItemData(string name, string text) { Name = name; Text = text; }
        public string Name { get; private set; }
        public string Text { get; set; }
    }

    public class PushButtonData : RibbonItemData
    {
        public PushButtonData(string name, string text, string assemblyName, string className) : base(name, text) { AssemblyName = assemblyName; ClassName = className; }
        public string AssemblyName { get; set; }
        public string ClassName { get; set; }
    }

    public class PulldownButtonData : RibbonItemData
    {
        public PulldownButtonData(string name, string text) : base(name, text) { }
    }

    public abstract class RibbonItem : RibbonDisplay
    {
        public string Name { get; internal set; }
        public string ItemText { get; set; }
        public string LongDescription { get; set; }
        public abstract string Describe();
    }

    public class PushButton : RibbonItem
    {
        public string AssemblyName { get; internal set; }
        public string ClassName { get; internal set; }
        public override string Describe() { return Name + " \"" + ItemText.Replace("\n", " ") + "\" -> " + System.IO.Path.GetFileName(AssemblyName) + " : " + ClassName; }
    }

    public class PulldownButton : RibbonItem
    {
        public readonly List<PushButton> Buttons = new List<PushButton>();
        public PushButton AddPushButton(PushButtonData data) { var b = (PushButton)RibbonPanel.Make(data); Buttons.Add(b); return b; }
        public override string Describe() { return Name + " \"" + ItemText + "\" [" + string.Join("; ", Buttons.Select(b => b.Describe())) + "]"; }
    }

    public class RibbonPanel
    {
        public readonly List<RibbonItem> Items = new List<RibbonItem>();
        internal RibbonPanel(string tab, string name) { Tab = tab; Name = name; }
        public string Tab { get; private set; }
        public string Name { get; private set; }

        internal static RibbonItem Make(RibbonItemData data)
        {
            var push = data as PushButtonData;
            RibbonItem item = push != null ? new PushButton { AssemblyName = push.AssemblyName, ClassName = push.ClassName } : (RibbonItem)new PulldownButton();
            // Image, LargeImage and any long description on the data are not copied to the new
            // item here, so its Image and LargeImage stay null, whereas in Revit a button shows
            // the images set on its data.
            item.Name = data.Name;
            item.ItemText = data.Text;
            item.ToolTip = data.ToolTip;
            item.Help = data.Help;
            return item;
        }

        /// <summary>
        /// No name check is made here, so two items with the same name can sit in one panel,
        /// whereas Revit rejects a name already used in the panel.
        /// </summary>
        public RibbonItem AddItem(RibbonItemData data) { var item = Make(data); Items.Add(item); return item; }

        /// <summary>
        /// The items are added one after another, exactly as separate AddItem calls would add them,
        /// whereas Revit stacks them in a single column of the panel.
        /// </summary>
        public IList<RibbonItem> AddStackedItems(RibbonItemData a, RibbonItemData b) { return new[] { AddItem(a), AddItem(b) }; }
        public IList<RibbonItem> AddStackedItems(RibbonItemData a, RibbonItemData b, RibbonItemData c) { return new[] { AddItem(a), AddItem(b), AddItem(c) }; }
    }
}
