// Stand-in for the CAD host's database API (Autodesk.Revit.DB), written for this project's
// code only; it is not the real product. A model is a plain text file of "Key=Value" lines:
//   Workshared=1            the model is workshared
//   Central=1               the file is a central model
//   CentralPath=<path>      a local's central model (set by CreateNewLocal)
//   Link=<name>|<path>      a linked model
//   View3D=<name>           a 3D view
//   CADLink=<name>          a CAD link
//   Entity=<schema guid>|<field>|<value>   a schema field stored on the project information
//   Dialog=<message>        a dialog the host shows when the model opens
//   Warning=<text> / Error=<text>   a failure raised when the model is saved or synchronized
// Any other line is model content, kept as it is.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.DB.ExtensibleStorage;

namespace Autodesk.Revit.DB
{
    public class ElementId
    {
        public ElementId(int id) { IntegerValue = id; }
        public int IntegerValue { get; private set; }
        public override bool Equals(object obj) { var o = obj as ElementId; return o != null && o.IntegerValue == IntegerValue; }
        public override int GetHashCode() { return IntegerValue; }
        public override string ToString() { return IntegerValue.ToString(); }
    }

    /// <summary>
    /// This stub's ElementSet has no members at all, unlike Revit's, which is a set of elements
    /// with Insert, Erase, Size and enumeration.
    /// </summary>
    public class ElementSet { }

    public class Element
    {
        internal readonly Dictionary<Guid, Dictionary<string, string>> Entities = new Dictionary<Guid, Dictionary<string, string>>();
        public ElementId Id { get; internal set; }
        public virtual string Name { get; set; }
        public Document Document { get; internal set; }

        public Entity GetEntity(Schema schema)
        {
            Dictionary<string, string> values;
            if (schema != null && Entities.TryGetValue(schema.GUID, out values))
                return new Entity(schema, values);
            return new Entity();
        }

        public void SetEntity(Entity entity)
        {
            Document.CheckModifiable();
            Entities[entity.Schema.GUID] = new Dictionary<string, string>(entity.Values);
        }
    }

    public class ProjectInfo : Element { }
    public class View : Element { public bool IsTemplate { get; internal set; } }
    public class View3D : View { }
    public class ElementType : Element { }
    public class RevitLinkType : ElementType { internal string LinkPath; }
    public class ImportInstance : Element { }

    public class FilteredElementCollector : IEnumerable<Element>
    {
        private IEnumerable<Element> elements;
        /// <summary>
        /// An unfiltered collector here yields every element of the document, unlike Revit, which
        /// throws when elements are taken from a collector that has no filter applied.
        /// </summary>
        public FilteredElementCollector(Document document) { elements = document.Elements.ToList(); }
        public FilteredElementCollector OfClass(Type type) { elements = elements.Where(type.IsInstanceOfType).ToList(); return this; }
        public IList<Element> ToElements() { return elements.ToList(); }
        public ICollection<ElementId> ToElementIds() { return elements.Select(e => e.Id).ToList(); }
        public IEnumerator<Element> GetEnumerator() { return elements.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public class ModelPath
    {
        internal string Path;
        internal Guid ProjectGuid, ModelGuid;
        public bool ServerPath { get; internal set; }
        public string Region { get; internal set; }
        public Guid GetProjectGUID() { return ProjectGuid; }
        public Guid GetModelGUID() { return ModelGuid; }

        /// <summary>The file behind the path: cloud models live in the folder that REVITSTUB_CLOUD names.</summary>
        internal string LocalFile
        {
            get
            {
                if (!ServerPath) return Path;
                string folder = Environment.GetEnvironmentVariable("REVITSTUB_CLOUD") ?? "cloud";
                return System.IO.Path.Combine(folder, ProjectGuid.ToString(), ModelGuid + ".rvt");
            }
        }
    }

    public static class ModelPathUtils
    {
        public const string CloudRegionUS = "US";

        public static ModelPath ConvertUserVisiblePathToModelPath(string path) { return new ModelPath { Path = path }; }

        public static string ConvertModelPathToUserVisiblePath(ModelPath path)
        {
            if (path.ServerPath) return "Cloud://" + path.ProjectGuid + "/" + path.ModelGuid + ".rvt";
            return path.Path;
        }

        public static ModelPath ConvertCloudGUIDsToCloudPath(string region, Guid projectGuid, Guid modelGuid)
        {
            var p = new ModelPath { ServerPath = true, Region = region, ProjectGuid = projectGuid, ModelGuid = modelGuid };
            p.Path = ConvertModelPathToUserVisiblePath(p);
            return p;
        }
    }

    public class BasicFileInfo
    {
        public bool IsCentral { get; private set; }

        public static BasicFileInfo Extract(string file)
        {
            var model = ModelFile.Read(file);
            return new BasicFileInfo { IsCentral = model.Flag("Workshared") && model.Flag("Central") };
        }
    }

    /// <summary>The text of one model file, read and written line by line.</summary>
    internal class ModelFile
    {
        internal readonly List<KeyValuePair<string, string>> Lines = new List<KeyValuePair<string, string>>();

        internal static ModelFile Read(string file)
        {
            var m = new ModelFile();
            foreach (var line in File.ReadAllLines(file))
            {
                int i = line.IndexOf('=');
                m.Lines.Add(i < 0 ? new KeyValuePair<string, string>("", line) : new KeyValuePair<string, string>(line.Substring(0, i), line.Substring(i + 1)));
            }
            return m;
        }

        internal bool Flag(string key) { var v = Value(key); return v == "1" || string.Equals(v, "true", StringComparison.OrdinalIgnoreCase); }
        internal string Value(string key) { return Values(key).FirstOrDefault(); }
        internal IEnumerable<string> Values(string key) { return Lines.Where(l => l.Key == key).Select(l => l.Value); }

        internal void Set(string key, string value)
        {
            Lines.RemoveAll(l => l.Key == key);
            if (value != null) Lines.Insert(0, new KeyValuePair<string, string>(key, value));
        }

        internal void Write(string file)
        {
            File.WriteAllLines(file, Lines.Select(l => l.Key == "" ? l.Value : l.Key + "=" + l.Value));
        }
    }

    public class Document
    {
        internal ModelFile Model;
        internal List<Element> Elements = new List<Element>();
        internal ModelPath Source;
        internal int OpenTransactions;
        private int nextId = 1;

        public Application Application { get; internal set; }
        public string PathName { get; internal set; }
        public string Title { get { return System.IO.Path.GetFileNameWithoutExtension(ModelPathUtils.ConvertModelPathToUserVisiblePath(Source).Replace('\\', '/')); } }
        public bool IsWorkshared { get; internal set; }
        internal bool IsDetached;
        public bool IsLinked { get; internal set; }
        public bool IsModelInCloud { get { return Source != null && Source.ServerPath; } }
        public ProjectInfo ProjectInformation { get; private set; }

        internal Document(Application app, ModelPath source, bool detach)
        {
            Application = app;
            Source = source;
            Model = ModelFile.Read(source.LocalFile);
            IsWorkshared = Model.Flag("Workshared");
            IsDetached = detach && IsWorkshared;
            PathName = IsDetached ? "" : ModelPathUtils.ConvertModelPathToUserVisiblePath(source);
            ProjectInformation = Add(new ProjectInfo { Name = "Project Information" });
            foreach (var l in Model.Lines)
            {
                var parts = l.Value.Split('|');
                if (l.Key == "View3D") Add(new View3D { Name = l.Value });
                else if (l.Key == "CADLink") Add(new ImportInstance { Name = l.Value });
                else if (l.Key == "Link") Add(new RevitLinkType { Name = parts[0], LinkPath = parts.Length > 1 ? parts[1] : "" });
                else if (l.Key == "Entity" && parts.Length > 2)
                {
                    Dictionary<string, string> values;
                    var guid = new Guid(parts[0]);
                    if (!ProjectInformation.Entities.TryGetValue(guid, out values)) ProjectInformation.Entities[guid] = values = new Dictionary<string, string>();
                    values[parts[1]] = string.Join("|", parts.Skip(2));
                }
            }
        }

        private T Add<T>(T e) where T : Element
        {
            e.Id = new ElementId(nextId++);
            e.Document = this;
            Elements.Add(e);
            return e;
        }

        internal void CheckModifiable()
        {
            if (OpenTransactions == 0)
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("Attempt to modify the model outside of transaction.");
        }

        public Element GetElement(ElementId id) { return Elements.FirstOrDefault(e => e.Id.Equals(id)); }

        public ICollection<ElementId> Delete(ICollection<ElementId> ids)
        {
            CheckModifiable();
            // This stub returns exactly the ids passed in, including ones no element has. Revit
            // instead returns the ids of every element it deleted, with dependent elements
            // included.
            var gone = ids.ToList();
            Elements.RemoveAll(e => gone.Contains(e.Id));
            return gone;
        }

        public ModelPath GetWorksharingCentralModelPath()
        {
            if (!IsWorkshared || IsDetached) return null;
            if (Source.ServerPath) return Source;
            var central = Model.Value("CentralPath");
            return ModelPathUtils.ConvertUserVisiblePathToModelPath(central ?? PathName);
        }

        public ModelPath GetCloudModelPath()
        {
            if (!IsModelInCloud) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The document is not a cloud model.");
            return Source;
        }

        /// <summary>The model's current text: its content with the elements and entities it holds now.</summary>
        internal ModelFile Snapshot()
        {
            var m = new ModelFile();
            m.Lines.AddRange(Model.Lines.Where(l => l.Key != "View3D" && l.Key != "CADLink" && l.Key != "Link" && l.Key != "Entity"));
            foreach (var e in Elements)
            {
                if (e is View3D) m.Lines.Add(new KeyValuePair<string, string>("View3D", e.Name));
                else if (e is ImportInstance) m.Lines.Add(new KeyValuePair<string, string>("CADLink", e.Name));
                else if (e is RevitLinkType) m.Lines.Add(new KeyValuePair<string, string>("Link", e.Name + "|" + ((RevitLinkType)e).LinkPath));
                foreach (var entity in e.Entities)
                    foreach (var v in entity.Value)
                        m.Lines.Add(new KeyValuePair<string, string>("Entity", entity.Key.ToString().ToUpper() + "|" + v.Key + "|" + v.Value));
            }
            return m;
        }

        /// <summary>Raises FailuresProcessing for the model's failures; an error nobody resolved stops the save.</summary>
        private void ProcessFailures(string action)
        {
            var messages = Model.Lines.Where(l => l.Key == "Warning" || l.Key == "Error")
                .Select(l => new FailureMessageAccessor(l.Value, l.Key == "Warning" ? FailureSeverity.Warning : FailureSeverity.Error)).ToList();
            if (messages.Count == 0) return;
            var accessor = new FailuresAccessor(messages);
            var args = new FailuresProcessingEventArgs(accessor);
            Application.RaiseFailuresProcessing(args);
            foreach (var m in messages)
            {
                Application.Report(action + " failure '" + m.GetDescriptionText() + "' (" + m.GetSeverity() + "): " +
                    (m.Deleted ? "deleted" : m.Resolved ? "resolved with " + m.GetCurrentResolutionType() : "not handled"));
                if (m.GetSeverity() != FailureSeverity.Warning && !m.Resolved)
                    throw new Autodesk.Revit.Exceptions.InvalidOperationException("The failure '" + m.GetDescriptionText() + "' was not resolved.");
            }
        }

        private void WriteTo(string file) { Snapshot().Write(file); }

        public void Save() { Save(new SaveOptions()); }

        public void Save(SaveOptions options)
        {
            if (string.IsNullOrEmpty(PathName)) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The document has no file to save to; use SaveAs.");
            ProcessFailures("Save");
            WriteTo(Source.LocalFile);
            Application.Report("Saved " + PathName);
        }

        public void SaveAs(string filepath, SaveAsOptions options)
        {
            if (File.Exists(filepath) && (options == null || !options.OverwriteExistingFile))
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("The file " + filepath + " already exists.");
            ProcessFailures("SaveAs");
            var m = Snapshot();
            m.Set("CentralPath", null);
            m.Write(filepath);
            Source = ModelPathUtils.ConvertUserVisiblePathToModelPath(filepath);
            Model = m;
            PathName = filepath;
            IsDetached = false;
            Application.Report("Saved as " + filepath);
        }

        public void SynchronizeWithCentral(TransactWithCentralOptions transactOptions, SynchronizeWithCentralOptions syncOptions)
        {
            var central = GetWorksharingCentralModelPath();
            if (central == null) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The document is not connected to a central model.");
            ProcessFailures("Synchronize");
            var m = Snapshot();
            if (!Source.ServerPath)
            {
                m.Write(Source.LocalFile);
                m.Set("CentralPath", null);
                m.Set("Central", "1");
            }
            m.Write(central.LocalFile);
            Application.Report("Synchronized " + PathName + " with central " + ModelPathUtils.ConvertModelPathToUserVisiblePath(central) +
                (syncOptions != null && syncOptions.Relinquish != null ? " (relinquished)" : ""));
        }

        public bool Close(bool saveModified)
        {
            if (Application.ActiveDocument == this)
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("The active document may not be closed from the API.");
            if (saveModified) Save();
            Application.Close(this);
            return true;
        }

        /// <summary>Writes the NWC file: a text record of what was exported and with which options.</summary>
        public bool Export(string folder, string name, NavisworksExportOptions options)
        {
            var lines = new List<string> { "NWC export of " + (string.IsNullOrEmpty(PathName) ? Title : PathName),
                "Scope=" + options.ExportScope, "Coordinates=" + options.Coordinates,
                "ExportLinks=" + options.ExportLinks, "DivideFileIntoLevels=" + options.DivideFileIntoLevels };
            if (options.ExportScope == NavisworksExportScope.View)
                lines.Add("View=" + GetElement(options.ViewId).Name);
            lines.AddRange(Snapshot().Lines.Where(l => l.Key == "View3D" || l.Key == "Link" || l.Key == "CADLink").Select(l => l.Key + "=" + l.Value));
            var file = System.IO.Path.Combine(folder, name.EndsWith(".nwc", StringComparison.OrdinalIgnoreCase) ? name : name + ".nwc");
            File.WriteAllLines(file, lines);
            Application.Report("Exported " + file);
            return true;
        }
    }

    public enum TransactionStatus { Uninitialized, Started, RolledBack, Committed, Pending, Error }

    public class Transaction : IDisposable
    {
        private readonly Document document;
        private TransactionStatus status = TransactionStatus.Uninitialized;
        /// <summary>
        /// The name is ignored here, unlike Revit, where the name labels the undo entry and Start
        /// throws if the transaction has no name.
        /// </summary>
        public Transaction(Document document, string name) { this.document = document; }
        /// <summary>
        /// Start here never fails and counts again on a second call, unlike Revit, which throws
        /// when the transaction has already been started.
        /// </summary>
        public TransactionStatus Start() { document.OpenTransactions++; return status = TransactionStatus.Started; }
        /// <summary>
        /// Commit here neither checks that the transaction was started nor runs failure processing.
        /// Revit throws for a transaction not started and raises FailuresProcessing at commit. In
        /// this stub, failures are processed only on save and synchronize.
        /// </summary>
        public TransactionStatus Commit() { End(); return status = TransactionStatus.Committed; }
        public TransactionStatus RollBack() { End(); return status = TransactionStatus.RolledBack; }
        private void End() { if (status == TransactionStatus.Started) document.OpenTransactions--; }
        public void Dispose() { if (status == TransactionStatus.Started) RollBack(); }
    }

    public static class ExternalFileUtils
    {
        public static ExternalFileReference GetExternalFileReference(Document document, ElementId id)
        {
            var link = document.GetElement(id) as RevitLinkType;
            return link == null ? null : new ExternalFileReference(link.LinkPath);
        }
    }

    public class ExternalFileReference
    {
        private readonly string path;
        internal ExternalFileReference(string path) { this.path = path; }
        public ModelPath GetAbsolutePath() { return ModelPathUtils.ConvertUserVisiblePathToModelPath(path); }
    }

    public class RelinquishOptions
    {
        public RelinquishOptions(bool relinquishEverything)
        {
            CheckedOutElements = FamilyWorksets = StandardWorksets = UserWorksets = ViewWorksets = relinquishEverything;
        }
        public bool CheckedOutElements { get; set; }
        public bool FamilyWorksets { get; set; }
        public bool StandardWorksets { get; set; }
        public bool UserWorksets { get; set; }
        public bool ViewWorksets { get; set; }
    }

    public class TransactWithCentralOptions { }

    public class SynchronizeWithCentralOptions
    {
        internal RelinquishOptions Relinquish;
        public void SetRelinquishOptions(RelinquishOptions options) { Relinquish = options; }
    }

    public class SaveOptions { }

    public class SaveAsOptions
    {
        public bool OverwriteExistingFile { get; set; }
    }

    public static class WorksharingUtils
    {
        public static void CreateNewLocal(ModelPath sourcePath, ModelPath targetPath)
        {
            var m = ModelFile.Read(sourcePath.LocalFile);
            m.Set("Central", null);
            m.Set("CentralPath", ModelPathUtils.ConvertModelPathToUserVisiblePath(sourcePath));
            m.Write(targetPath.LocalFile);
        }

        public static object RelinquishOwnership(Document document, RelinquishOptions options, TransactWithCentralOptions transactOptions)
        {
            if (!document.IsWorkshared || document.IsDetached)
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("The document is not connected to a central model.");
            document.Application.Report("Relinquished " + document.PathName);
            // Always null in this stub, unlike Revit, which returns a RelinquishedItems describing
            // what was given up.
            return null;
        }
    }

    public enum DetachFromCentralOption { DoNotDetach, DetachAndPreserveWorksets, DetachAndDiscardWorksets, ClearTransmittedSaveAsNewCentral }
    public enum WorksetConfigurationOption { OpenAllWorksets, CloseAllWorksets, OpenLastViewed }

    public class WorksetConfiguration
    {
        public WorksetConfiguration(WorksetConfigurationOption option) { Option = option; }
        public WorksetConfigurationOption Option { get; private set; }
    }

    public class OpenOptions
    {
        internal WorksetConfiguration Worksets = new WorksetConfiguration(WorksetConfigurationOption.OpenAllWorksets);
        public DetachFromCentralOption DetachFromCentralOption { get; set; }
        public void SetOpenWorksetsConfiguration(WorksetConfiguration config) { Worksets = config; }
        public WorksetConfiguration GetOpenWorksetsConfiguration() { return Worksets; }
    }

    public interface IOpenFromCloudCallback { }
    public class DefaultOpenFromCloudCallback : IOpenFromCloudCallback { }

    public enum NavisworksExportScope { Model, SelectedElements, View }
    public enum NavisworksCoordinates { Internal, Shared }

    public class NavisworksExportOptions
    {
        public NavisworksExportOptions() { ExportScope = NavisworksExportScope.Model; Coordinates = NavisworksCoordinates.Shared; ExportLinks = true; }
        public NavisworksExportScope ExportScope { get; set; }
        public NavisworksCoordinates Coordinates { get; set; }
        public bool ExportLinks { get; set; }
        public bool DivideFileIntoLevels { get; set; }
        public ElementId ViewId { get; set; }
    }

    public enum FailureSeverity { None, Warning, Error, DocumentCorruption }
    public enum FailureResolutionType { Invalid, Default, CreateElements, DeleteElements, SkipElements, MoveElements, FixElements, DetachElements, QuitEditMode, UnlockConstraints, SetValue, SaveDocument, ShowElements, Others }
    public enum FailureProcessingResult { Continue, ProceedWithRollBack, ProceedWithCommit, WaitForUserInput }

    public class FailureMessageAccessor
    {
        private readonly string text;
        private readonly FailureSeverity severity;
        private FailureResolutionType current = FailureResolutionType.Invalid;
        internal bool Deleted, Resolved;

        internal FailureMessageAccessor(string text, FailureSeverity severity) { this.text = text; this.severity = severity; }
        public string GetDescriptionText() { return text; }
        public FailureSeverity GetSeverity() { return severity; }
        /// <summary>An error of a stand-in model can be resolved by deleting the elements it names.</summary>
        public bool HasResolutionOfType(FailureResolutionType type) { return severity != FailureSeverity.Warning && type == FailureResolutionType.DeleteElements; }
        public void SetCurrentResolutionType(FailureResolutionType type)
        {
            if (!HasResolutionOfType(type)) throw new Autodesk.Revit.Exceptions.ArgumentException("The failure has no resolution of type " + type + ".");
            current = type;
        }
        public FailureResolutionType GetCurrentResolutionType() { return current; }
    }

    public class FailureHandlingOptions
    {
        public bool ClearAfterRollback { get; private set; }
        public FailureHandlingOptions SetClearAfterRollback(bool clear) { ClearAfterRollback = clear; return this; }
    }

    public class FailuresAccessor
    {
        private readonly List<FailureMessageAccessor> messages;
        private FailureHandlingOptions options = new FailureHandlingOptions();
        internal FailuresAccessor(List<FailureMessageAccessor> messages) { this.messages = messages; }
        public IList<FailureMessageAccessor> GetFailureMessages() { return messages.Where(m => !m.Deleted && !m.Resolved).ToList(); }
        public void DeleteWarning(FailureMessageAccessor message)
        {
            if (message.GetSeverity() != FailureSeverity.Warning) throw new Autodesk.Revit.Exceptions.ArgumentException("Only warnings can be deleted.");
            message.Deleted = true;
        }
        public void ResolveFailure(FailureMessageAccessor message)
        {
            if (message.GetCurrentResolutionType() == FailureResolutionType.Invalid) throw new Autodesk.Revit.Exceptions.ArgumentException("No resolution was chosen.");
            message.Resolved = true;
        }
        public FailureHandlingOptions GetFailureHandlingOptions() { return options; }
        public void SetFailureHandlingOptions(FailureHandlingOptions options) { this.options = options; }
    }
}

namespace Autodesk.Revit.DB.Events
{
    public class RevitAPIEventArgs : EventArgs { }

    public class DocumentOpenedEventArgs : RevitAPIEventArgs
    {
        internal DocumentOpenedEventArgs(Document document) { Document = document; }
        public Document Document { get; private set; }
    }

    public class ApplicationInitializedEventArgs : RevitAPIEventArgs { }

    public class FailuresProcessingEventArgs : RevitAPIEventArgs
    {
        private readonly FailuresAccessor accessor;
        private FailureProcessingResult result = FailureProcessingResult.Continue;
        internal FailuresProcessingEventArgs(FailuresAccessor accessor) { this.accessor = accessor; }
        public FailuresAccessor GetFailuresAccessor() { return accessor; }
        public void SetProcessingResult(FailureProcessingResult value) { result = value; }
        public FailureProcessingResult GetProcessingResult() { return result; }
    }
}

namespace Autodesk.Revit.DB.ExtensibleStorage
{
    public enum AccessLevel { Public, Vendor, Application }

    public class Field
    {
        internal Field(string name, Type type) { FieldName = name; ValueType = type; }
        public string FieldName { get; private set; }
        public Type ValueType { get; private set; }
    }

    public class FieldBuilder
    {
        internal FieldBuilder() { }
    }

    public class Schema
    {
        private static readonly Dictionary<Guid, Schema> registry = new Dictionary<Guid, Schema>();
        internal readonly List<Field> Fields = new List<Field>();
        public Guid GUID { get; private set; }
        public string SchemaName { get; internal set; }
        public string VendorId { get; internal set; }

        internal Schema(Guid guid) { GUID = guid; }
        public static Schema Lookup(Guid guid) { Schema s; return registry.TryGetValue(guid, out s) ? s : null; }
        internal static Schema Register(Schema s) { var known = Lookup(s.GUID); if (known != null) return known; registry[s.GUID] = s; return s; }
        public Field GetField(string name) { return Fields.FirstOrDefault(f => f.FieldName == name); }
    }

    public class SchemaBuilder
    {
        private readonly Schema schema;
        public SchemaBuilder(Guid guid) { schema = new Schema(guid); }
        /// <summary>
        /// Both access levels are ignored here, unlike Revit. There, Vendor or Application access
        /// limits reading or writing entities to add-ins with the matching vendor id or application
        /// GUID.
        /// </summary>
        public SchemaBuilder SetReadAccessLevel(AccessLevel level) { return this; }
        public SchemaBuilder SetWriteAccessLevel(AccessLevel level) { return this; }
        public SchemaBuilder SetVendorId(string vendorId) { schema.VendorId = vendorId; return this; }
        public SchemaBuilder SetSchemaName(string name) { schema.SchemaName = name; return this; }
        public FieldBuilder AddSimpleField(string name, Type type) { schema.Fields.Add(new Field(name, type)); return new FieldBuilder(); }
        public Schema Finish() { return Schema.Register(schema); }
    }

    public class Entity
    {
        internal readonly Dictionary<string, string> Values = new Dictionary<string, string>();
        public Entity() { }
        public Entity(Schema schema) { Schema = schema; }
        internal Entity(Schema schema, Dictionary<string, string> values) { Schema = schema; Values = new Dictionary<string, string>(values); }
        public Schema Schema { get; private set; }

        public T Get<T>(Field field)
        {
            if (Schema == null) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The entity is not valid.");
            string v;
            if (!Values.TryGetValue(field.FieldName, out v)) return default(T);
            return (T)Convert.ChangeType(v, typeof(T));
        }


        public void Set<T>(Field field, T value)
        {
            if (Schema == null) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The entity is not valid.");
            // Any field name is accepted and stored as text here, unlike Revit, which throws when
            // the field is not part of the entity's schema or the value's type does not match the
            // field.
            Values[field.FieldName] = Convert.ToString(value);
        }

    }
}

namespace Autodesk.Revit.Exceptions
{
    public class InvalidOperationException : System.InvalidOperationException { public InvalidOperationException(string m) : base(m) { } }
    public class ArgumentException : System.ArgumentException { public ArgumentException(string m) : base(m) { } }
}
