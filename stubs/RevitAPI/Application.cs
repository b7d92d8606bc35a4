// Plain stand-in for Autodesk Revit 2019's API, not Autodesk's code: the session (open
// documents, events), attributes and extensible storage this project calls.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI.Events;

namespace Autodesk.Revit.ApplicationServices
{
    public enum LanguageType { Unknown, English_USA, German, Spanish, French, Italian, Dutch, Chinese_Simplified, Chinese_Traditional, Japanese, Korean, Russian, Czech, Polish, Hungarian, Brazilian_Portuguese, English_GB }

    public class Application
    {
        internal readonly List<Document> documents = new List<Document>();
        internal Document ActiveDocument;
        internal readonly ControlledApplication Controlled;
        internal readonly List<UI.RevitCommandId> Posted = new List<UI.RevitCommandId>();
        internal EventHandler<DialogBoxShowingEventArgs> DialogBoxShowing;

        internal Application() { Controlled = new ControlledApplication(this); }

        public DocumentSet Documents
        {
            get
            {
                var set = new DocumentSet();
                foreach (var d in documents) set.Insert(d);
                return set;
            }
        }

        /// <summary>
        /// This stub always reports English_USA, unlike Revit, which gives the language the session
        /// runs in.
        /// </summary>
        public LanguageType Language { get { return LanguageType.English_USA; } }
        public Creation.Application Create { get { return new Creation.Application(); } }
        /// <summary>
        /// This stub returns the Windows user name, unlike Revit, which gives the id of the
        /// Autodesk account signed in to the session.
        /// </summary>
        public string LoginUserId { get { return Environment.UserName; } }
        public string VersionNumber { get { return "2019"; } }

        public event EventHandler<FailuresProcessingEventArgs> FailuresProcessing;

        internal void RaiseFailuresProcessing(FailuresProcessingEventArgs e) { FailuresProcessing?.Invoke(this, e); }

        /// <summary>Opens a model file, or returns it when it is open already.</summary>
        internal Document Open(string file)
        {
            string full = Document.Local(file);
            var d = documents.FirstOrDefault(x => x.PathName == full);
            if (d != null) return d;
            d = new Document(this, full);
            documents.Add(d);
            return d;
        }

        /// <summary>
        /// Opens and activates a model as Revit does: links are loaded, a missing one raises the
        /// "Unresolved References" dialog (answered by a DialogBoxShowing handler, else shown),
        /// DocumentOpened follows, and then the model becomes the active one.
        /// </summary>
        internal Document OpenAndActivate(string file, bool detach)
        {
            var d = Open(file);
            if (detach && d.IsWorkshared) d.info.Set("@central", null);
            var missing = d.Elements.Where(r => r.Class == "RevitLinkType" && d.LinkDocument(r) == null).Select(r => r.Name).ToList();
            if (missing.Count > 0)
            {
                var args = new TaskDialogShowingEventArgs("TaskDialog_Unresolved_References", "Revit could not find or read " + missing.Count + " references: " + string.Join(", ", missing));
                DialogBoxShowing?.Invoke(this, args);
                if (!args.Answered) System.Windows.Forms.MessageBox.Show(args.Message, "Unresolved References");
            }
            Controlled.RaiseDocumentOpened(d);
            ActiveDocument = d;
            return d;
        }
    }

    public class ControlledApplication
    {
        private readonly Application app;
        internal ControlledApplication(Application a) { app = a; }
        public string VersionNumber { get { return app.VersionNumber; } }
        public event EventHandler<DocumentOpenedEventArgs> DocumentOpened;
        internal void RaiseDocumentOpened(Document d) { DocumentOpened?.Invoke(app, new DocumentOpenedEventArgs(d)); }
    }
}

namespace Autodesk.Revit.Creation
{
    public class Application
    {
        public Options NewGeometryOptions() { return new Options(); }
    }
}

namespace Autodesk.Revit.Attributes
{
    public enum TransactionMode { Manual, ReadOnly }
    public enum RegenerationOption { Manual }
    public enum JournalingMode { NoCommandData, UsingCommandData }

    [AttributeUsage(AttributeTargets.Class)]
    public class TransactionAttribute : Attribute { public TransactionAttribute(TransactionMode mode) { } }

    [AttributeUsage(AttributeTargets.Class)]
    public class RegenerationAttribute : Attribute { public RegenerationAttribute(RegenerationOption option) { } }

    [AttributeUsage(AttributeTargets.Class)]
    public class JournalingAttribute : Attribute { public JournalingAttribute(JournalingMode mode) { } }
}

namespace Autodesk.Revit.DB.ExtensibleStorage
{
    public enum AccessLevel { Public, Vendor, Application }

    public class FieldBuilder { }

    public class Field
    {
        internal Field(string name) { FieldName = name; }
        public string FieldName { get; }
    }

    /// <summary>Schemas are kept for the session by GUID; finishing a known GUID again throws, so it is looked up.</summary>
    public class Schema
    {
        private static readonly Dictionary<Guid, Schema> all = new Dictionary<Guid, Schema>();
        internal readonly List<string> Fields = new List<string>();
        public Guid GUID { get; private set; }
        public string SchemaName { get; private set; }
        public Field GetField(string name) { return Fields.Contains(name) ? new Field(name) : null; }

        public static Schema Lookup(Guid guid)
        {
            lock (all) return all.TryGetValue(guid, out var s) ? s : null;
        }

        internal static Schema Register(Guid guid, string name, List<string> fields)
        {
            lock (all)
            {
                if (all.ContainsKey(guid)) throw new InvalidOperationException("A schema with this GUID already exists.");
                var s = all[guid] = new Schema { GUID = guid, SchemaName = name };
                s.Fields.AddRange(fields);
                return s;
            }
        }
    }

    public class SchemaBuilder
    {
        private readonly Guid guid;
        private string name;
        private readonly List<string> fields = new List<string>();
        public SchemaBuilder(Guid guid) { this.guid = guid; }
        /// <summary>
        /// This stub ignores the read and write access levels and the vendor id, unlike Revit,
        /// which stores them in the schema and enforces them when entities are read and written.
        /// </summary>
        public SchemaBuilder SetReadAccessLevel(AccessLevel level) { return this; }
        public SchemaBuilder SetWriteAccessLevel(AccessLevel level) { return this; }
        public SchemaBuilder SetVendorId(string vendorId) { return this; }
        /// <summary>
        /// This stub drops the field type and keeps only the name, so every field holds a string,
        /// unlike Revit, which keeps the type and checks it on Get and Set.
        /// </summary>
        public FieldBuilder AddSimpleField(string fieldName, Type fieldType) { fields.Add(fieldName); return new FieldBuilder(); }
        public SchemaBuilder SetSchemaName(string schemaName) { name = schemaName; return this; }
        public Schema Finish() { return Schema.Register(guid, name, fields); }
    }

    /// <summary>String fields only, as this project stores; an entity read from an element that holds none has no Schema.</summary>
    public class Entity
    {
        internal readonly Dictionary<string, string> Values = new Dictionary<string, string>();
        public Entity() { }
        public Entity(Schema schema) { Schema = schema; }
        internal Entity(Schema schema, Dictionary<string, string> values) { Schema = schema; Values = values; }
        public Schema Schema { get; }
        public T Get<T>(Field field) { return Values.TryGetValue(field.FieldName, out var v) ? (T)(object)v : default(T); }
        public void Set<T>(Field field, T value) { Values[field.FieldName] = (string)(object)value; }
    }
}
