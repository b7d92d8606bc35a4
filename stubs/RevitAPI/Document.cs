// Plain stand-in for Autodesk Revit 2019's API, not Autodesk's code: a document holds the
// lines of its model file in memory; collectors filter them, transactions guard changes, and
// Save, SaveAs, Close and the Navisworks export write or drop what they say.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB.Events;

namespace Autodesk.Revit.DB
{
    public class Document
    {
        internal ApplicationServices.Application app;
        internal List<Record> records;
        internal Record info;
        internal bool inTransaction;
        internal List<FailureMessageAccessor> failures = new List<FailureMessageAccessor>();
        internal Dictionary<int, Document> links = new Dictionary<int, Document>();
        private string path;

        internal Document(ApplicationServices.Application application, string file)
        {
            app = application;
            path = file;
            records = ModelFile.Read(file);
            info = records.FirstOrDefault(r => r.Class == "Document");
            if (info == null) records.Insert(0, info = new Record { Id = 0, Class = "Document", Name = Path.GetFileNameWithoutExtension(file) });
            if (!records.Any(r => r.Class == "ProjectInfo")) records.Add(new Record { Id = NextId(), Class = "ProjectInfo", Category = "Project Information", Name = "Project Information" });
        }

        /// <summary>A full path of this machine for a path given the Windows way.</summary>
        internal static string Local(string path) { return Path.GetFullPath(path.Replace('\\', '/')); }

        internal IEnumerable<Record> Elements { get { return records.Where(r => r != info); } }
        internal int NextId() { return records.Max(r => r.Id) + 1; }
        internal Record Find(int id) { return Elements.FirstOrDefault(r => r.Id == id); }

        internal void CheckModifiable()
        {
            if (!inTransaction) throw new InvalidOperationException("Attempt to modify the model outside of a transaction.");
        }

        /// <summary>The document of a link type's file, opened (once) as a link when the file exists.</summary>
        internal Document LinkDocument(Record linkType)
        {
            if (linkType.Link == "-") return null;
            if (!links.TryGetValue(linkType.Id, out var d))
            {
                string file = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(path)), linkType.Link);
                d = File.Exists(file) ? app.Open(file) : null;
                links[linkType.Id] = d;
            }
            return d;
        }

        public ApplicationServices.Application Application { get { return app; } }
        public string PathName { get { return path; } }
        public string Title { get { return Path.GetFileNameWithoutExtension(path); } }
        public bool IsWorkshared { get { return info.Flag("@workshared"); } }
        public Guid WorksharingCentralGUID { get { return info.Get("@centralguid") != null ? new Guid(info.Get("@centralguid")) : Guid.Empty; } }

        public ModelPath GetWorksharingCentralModelPath()
        {
            if (!IsWorkshared || info.Get("@central") == null) return null;
            return new ModelPath(info.Get("@central"), info.Flag("@server"), info.Get("@projectguid"), info.Get("@modelguid"));
        }

        public ProjectInfo ProjectInformation { get { return (ProjectInfo)Element.Wrap(this, records.First(r => r.Class == "ProjectInfo")); } }
        public Settings Settings { get { return new Settings(this); } }

        public View ActiveView
        {
            get
            {
                var r = Find(int.Parse(info.Get("@activeview") ?? "-1")) ?? Elements.FirstOrDefault(e => (e.Class == "View" || e.Class == "View3D") && !e.Flag("@template"));
                return r == null ? null : (View)Element.Wrap(this, r);
            }
        }

        internal List<ElementId> Selection
        {
            get { return (info.Get("@selection") ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(s => new ElementId(int.Parse(s))).ToList(); }
        }

        public Element GetElement(ElementId id)
        {
            var r = id == null ? null : Find(id.IntegerValue);
            return r == null ? null : Element.Wrap(this, r);
        }

        /// <summary>Deletes the elements and the tags that tag them, as Revit deletes dependents.</summary>
        public ICollection<ElementId> Delete(ICollection<ElementId> elementIds)
        {
            CheckModifiable();
            var ids = new HashSet<int>(elementIds.Select(i => i.IntegerValue));
            var gone = Elements.Where(r => ids.Contains(r.Id) || (r.Class == "IndependentTag" && ids.Contains(int.Parse(r.Get("@tagged") ?? "-1")))).ToList();
            foreach (var r in gone)
            {
                if (r.Get("@warning") != null) failures.Add(new FailureMessageAccessor(FailureSeverity.Warning, r.Get("@warning")));
                records.Remove(r);
            }
            return gone.Select(r => new ElementId(r.Id)).ToList();
        }

        public ICollection<ElementId> Delete(ElementId elementId) { return Delete(new List<ElementId> { elementId }); }

        public Units GetUnits() { return new Units(info.Get("@units") ?? "ft"); }

        public bool Close(bool saveModified)
        {
            if (app.ActiveDocument == this) throw new InvalidOperationException("The active document can't be closed.");
            if (saveModified) Save(new SaveOptions());
            app.documents.Remove(this);
            return true;
        }

        public void Save(SaveOptions options)
        {
            if (IsWorkshared && GetWorksharingCentralModelPath() == null) throw new InvalidOperationException("A detached workshared model must be saved with SaveAs first.");
            ModelFile.Write(path, records, null);
        }

        public void SaveAs(string filepath, SaveAsOptions options)
        {
            if (File.Exists(Local(filepath)) && !options.OverwriteExistingFile) throw new InvalidOperationException("The file already exists: " + filepath);
            if (IsWorkshared && options.WorksharingOptions != null && options.WorksharingOptions.SaveAsCentral)
            {
                info.Set("@central", Local(filepath));
                if (GetWorksharingCentralModelPath() == null || info.Get("@centralguid") == null) info.Set("@centralguid", Guid.NewGuid().ToString());
            }
            path = Local(filepath);
            ModelFile.Write(path, records, null);
        }

        /// <summary>Writes the exported elements (the model's, or those shown in the view) to folder\name.</summary>
        public void Export(string folder, string name, NavisworksExportOptions options)
        {
            // Unlike Revit, which writes a Navisworks NWC file through the installed exporter,
            // this stub writes model-file lines and only names the options in a header line. It
            // does not act on FindMissingMaterials, and the SelectedElements scope exports the
            // whole model.
            var skipped = new[] { "ElementType", "FamilySymbol", "RevitLinkType", "ProjectInfo", "View", "View3D", "IndependentTag" };
            IEnumerable<Record> exported = Elements.Where(r => !skipped.Contains(r.Class));
            if (options.ExportScope == NavisworksExportScope.View)
            {
                if (options.ViewId == null || Find(options.ViewId.IntegerValue) == null) throw new ArgumentException("The view to export is not in this document.");
                exported = exported.Where(r => r.Views.Contains(options.ViewId.IntegerValue));
            }
            ModelFile.Write(Path.Combine(Local(folder), name), exported.ToList(),
                "NWC export of " + Title + " scope=" + options.ExportScope + (options.ExportScope == NavisworksExportScope.View ? " view=" + options.ViewId : "") +
                " coordinates=" + options.Coordinates + " links=" + options.ExportLinks + " levels=" + options.DivideFileIntoLevels + " properties=" + options.ConvertElementProperties);
        }
    }

    public class DocumentSet : IEnumerable
    {
        private readonly List<Document> docs = new List<Document>();
        public bool Insert(Document d) { if (docs.Contains(d)) return false; docs.Add(d); return true; }
        public int Size { get { return docs.Count; } }
        public IEnumerator GetEnumerator() { return docs.ToList().GetEnumerator(); }
    }

    public class Settings
    {
        private readonly Document doc;
        internal Settings(Document d) { doc = d; }
        /// <summary>
        /// This stub lists only the categories that some element of the model uses, unlike Revit,
        /// whose Settings.Categories holds every category of the document, used or not.
        /// </summary>
        public Categories Categories { get { return new Categories(doc.Elements.Select(r => Category.Named(r.Category)).Where(c => c != null).Distinct().OrderBy(c => c.Name)); } }
    }

    public class CategoryNameMap : IEnumerable
    {
        internal List<Category> items;
        internal CategoryNameMap(IEnumerable<Category> c) { items = c.ToList(); }
        public int Size { get { return items.Count; } }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }

    public class Categories : CategoryNameMap
    {
        internal Categories(IEnumerable<Category> c) : base(c) { }
    }

    public enum BuiltInCategory { OST_Views = -2000279, OST_RvtLinks = -2001352 }

    /// <summary>Categories are named in the model files and shared by all documents, as Revit's are.</summary>
    public class Category
    {
        private static readonly Dictionary<string, Category> byName = new Dictionary<string, Category>();
        private static readonly Dictionary<BuiltInCategory, string> builtIn = new Dictionary<BuiltInCategory, string>
        {
            { BuiltInCategory.OST_Views, "Views" }, { BuiltInCategory.OST_RvtLinks, "RVT Links" }
        };

        private Category(string name, int id) { Name = name; Id = new ElementId(id); }
        public string Name { get; }
        public ElementId Id { get; }
        public bool IsTagCategory { get { return Name.EndsWith(" Tags"); } }
        /// <summary>
        /// This stub always returns an empty map, unlike Revit, which gives the category's
        /// subcategories.
        /// </summary>
        public CategoryNameMap SubCategories { get { return new CategoryNameMap(new Category[0]); } }

        internal static Category Named(string name)
        {
            if (name == null || name == "-") return null;
            lock (byName)
            {
                if (!byName.TryGetValue(name, out var c))
                {
                    var b = builtIn.Where(p => p.Value == name).Select(p => (int?)p.Key).FirstOrDefault();
                    byName[name] = c = new Category(name, b ?? -3000000 - byName.Count);
                }
                return c;
            }
        }

        internal static Category Of(BuiltInCategory b) { return Named(builtIn[b]); }
    }

    public abstract class ElementFilter
    {
        internal abstract bool Passes(Element e);
    }

    public class ElementCategoryFilter : ElementFilter
    {
        private readonly ElementId id;
        public ElementCategoryFilter(ElementId categoryId) { id = categoryId; }
        public ElementCategoryFilter(BuiltInCategory category) { id = Category.Of(category).Id; }
        internal override bool Passes(Element e) { return e.Category != null && e.Category.Id == id; }
    }

    public class ElementClassFilter : ElementFilter
    {
        private readonly Type type;
        public ElementClassFilter(Type type) { this.type = type; }
        internal override bool Passes(Element e) { return type.IsInstanceOfType(e); }
    }

    public class LogicalAndFilter : ElementFilter
    {
        private readonly ElementFilter a, b;
        public LogicalAndFilter(ElementFilter filter1, ElementFilter filter2) { a = filter1; b = filter2; }
        internal override bool Passes(Element e) { return a.Passes(e) && b.Passes(e); }
    }

    public class FilteredElementCollector : IEnumerable<Element>
    {
        private readonly Document doc;
        private readonly List<Func<Element, bool>> tests = new List<Func<Element, bool>>();

        public FilteredElementCollector(Document document) { doc = document; }

        public FilteredElementCollector(Document document, ElementId viewId)
        {
            doc = document;
            tests.Add(e => e.rec.Views.Contains(viewId.IntegerValue));
        }

        private FilteredElementCollector Add(Func<Element, bool> t) { tests.Add(t); return this; }
        public FilteredElementCollector OfCategory(BuiltInCategory category) { return WherePasses(new ElementCategoryFilter(category)); }
        public FilteredElementCollector OfClass(Type type) { return WherePasses(new ElementClassFilter(type)); }
        public FilteredElementCollector WherePasses(ElementFilter filter) { return Add(filter.Passes); }
        public FilteredElementCollector WhereElementIsNotElementType() { return Add(e => !(e is ElementType)); }
        public FilteredElementCollector WhereElementIsViewIndependent() { return Add(e => !e.ViewSpecific); }
        public IList<Element> ToElements() { return this.ToList(); }

        /// <summary>
        /// In this stub a collector with no filter yields every element, unlike Revit, which throws
        /// when a collector with no filter applied is iterated.
        /// </summary>
        public IEnumerator<Element> GetEnumerator()
        {
            return doc.Elements.ToList().Select(r => Element.Wrap(doc, r)).Where(e => tests.All(t => t(e))).GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public enum TransactionStatus { Uninitialized, Started, Committed, RolledBack }

    public class Transaction
    {
        private readonly Document doc;
        /// <summary>
        /// This stub ignores the name, unlike Revit, which shows it in the undo list.
        /// </summary>
        public Transaction(Document document, string name) { doc = document; }

        public TransactionStatus Start()
        {
            if (doc.inTransaction) throw new InvalidOperationException("A transaction is already open in this document.");
            doc.inTransaction = true;
            doc.failures.Clear();
            return TransactionStatus.Started;
        }

        /// <summary>Failures posted by the changes go to the FailuresProcessing handlers; warnings left over are printed.</summary>
        public TransactionStatus Commit()
        {
            if (doc.failures.Count > 0)
            {
                var accessor = new FailuresAccessor(doc.failures);
                doc.app.RaiseFailuresProcessing(new FailuresProcessingEventArgs(accessor));
                foreach (var f in doc.failures) Console.Error.WriteLine("Revit warning: " + f.Text);
                doc.failures.Clear();
            }
            doc.inTransaction = false;
            return TransactionStatus.Committed;
        }
    }

    public class ModelPath
    {
        internal string Visible, ProjectGuid, ModelGuid;
        internal ModelPath(string visible, bool server, string project, string model) { Visible = visible; ServerPath = server; ProjectGuid = project; ModelGuid = model; }
        public bool ServerPath { get; }
        public Guid GetProjectGUID() { return new Guid(ProjectGuid); }
        public Guid GetModelGUID() { return new Guid(ModelGuid); }
    }

    public static class ModelPathUtils
    {
        public static string ConvertModelPathToUserVisiblePath(ModelPath path) { return path.Visible; }
        public static ModelPath ConvertUserVisiblePathToModelPath(string path) { return new ModelPath(path, false, null, null); }
    }

    public enum DetachFromCentralOption { DoNotDetach, DetachAndPreserveWorksets, DetachAndDiscardWorksets }
    public enum WorksetConfigurationOption { OpenAllWorksets, CloseAllWorksets, OpenLastViewed }
    public enum SimpleWorksetConfiguration { AllWorksets, LastViewed, AskUserToSpecify }

    public class WorksetConfiguration
    {
        /// <summary>
        /// This stub drops the option, and SetOpenWorksetsConfiguration below ignores its argument,
        /// so no worksets are opened or closed, unlike Revit.
        /// </summary>
        public WorksetConfiguration(WorksetConfigurationOption option) { }
    }

    public class OpenOptions
    {
        public DetachFromCentralOption DetachFromCentralOption { get; set; }
        public void SetOpenWorksetsConfiguration(WorksetConfiguration config) { }
    }

    public class WorksharingSaveAsOptions
    {
        public bool SaveAsCentral { get; set; }
        public SimpleWorksetConfiguration OpenWorksetsDefault { get; set; }
    }

    public class SaveAsOptions
    {
        internal WorksharingSaveAsOptions WorksharingOptions;
        public bool OverwriteExistingFile { get; set; }
        public void SetWorksharingOptions(WorksharingSaveAsOptions options) { WorksharingOptions = options; }
    }

    public class SaveOptions { }

    public enum NavisworksCoordinates { Internal, Shared }
    public enum NavisworksExportScope { Model, View, SelectedElements }

    public class NavisworksExportOptions
    {
        public bool ConvertElementProperties { get; set; }
        public NavisworksCoordinates Coordinates { get; set; }
        public bool DivideFileIntoLevels { get; set; }
        public bool ExportLinks { get; set; }
        public bool FindMissingMaterials { get; set; }
        public NavisworksExportScope ExportScope { get; set; }
        public ElementId ViewId { get; set; }
    }

    public enum FailureSeverity { None, Warning, Error, DocumentCorruption }
    public enum FailureProcessingResult { Continue, ProceedWithCommit, ProceedWithRollBack, WaitForUserInput }

    public class FailureMessageAccessor
    {
        internal readonly string Text;
        private readonly FailureSeverity severity;
        internal FailureMessageAccessor(FailureSeverity s, string text) { severity = s; Text = text; }
        public FailureSeverity GetSeverity() { return severity; }
    }

    public class FailuresAccessor
    {
        private readonly List<FailureMessageAccessor> list;
        internal FailuresAccessor(List<FailureMessageAccessor> failures) { list = failures; }
        public IList<FailureMessageAccessor> GetFailureMessages() { return list.ToList(); }
        public void DeleteWarning(FailureMessageAccessor f) { if (f.GetSeverity() == FailureSeverity.Warning) list.Remove(f); }
    }

    public enum DisplayUnitType { DUT_DECIMAL_FEET, DUT_DECIMAL_INCHES, DUT_MILLIMETERS, DUT_CENTIMETERS, DUT_METERS }

    public class Units
    {
        private readonly string unit;
        internal Units(string u) { unit = u; }
        /// <summary>
        /// This stub ignores the unit type, so every unit type gets the model's one display unit,
        /// unlike Revit, which keeps format options for each unit type.
        /// </summary>
        public FormatOptions GetFormatOptions(UnitType unitType)
        {
            var d = new Dictionary<string, DisplayUnitType> { { "ft", DisplayUnitType.DUT_DECIMAL_FEET }, { "in", DisplayUnitType.DUT_DECIMAL_INCHES }, { "mm", DisplayUnitType.DUT_MILLIMETERS }, { "cm", DisplayUnitType.DUT_CENTIMETERS }, { "m", DisplayUnitType.DUT_METERS } };
            return new FormatOptions { DisplayUnits = d[unit] };
        }
    }

    public class FormatOptions
    {
        public DisplayUnitType DisplayUnits { get; set; }
    }

    public static class UnitUtils
    {
        private static double Feet(DisplayUnitType u)
        {
            switch (u)
            {
                case DisplayUnitType.DUT_DECIMAL_INCHES: return 12;
                case DisplayUnitType.DUT_MILLIMETERS: return 304.8;
                case DisplayUnitType.DUT_CENTIMETERS: return 30.48;
                case DisplayUnitType.DUT_METERS: return 0.3048;
                default: return 1;
            }
        }

        public static double ConvertToInternalUnits(double value, DisplayUnitType displayUnit) { return value / Feet(displayUnit); }
        public static double ConvertFromInternalUnits(double value, DisplayUnitType displayUnit) { return value * Feet(displayUnit); }
    }
}

namespace Autodesk.Revit.DB.Events
{
    public class FailuresProcessingEventArgs : EventArgs
    {
        private readonly FailuresAccessor accessor;
        internal FailuresProcessingEventArgs(FailuresAccessor a) { accessor = a; }
        public FailuresAccessor GetFailuresAccessor() { return accessor; }
        /// <summary>
        /// This stub ignores the result and the commit goes on, unlike Revit, where a result such
        /// as ProceedWithRollBack rolls the transaction back.
        /// </summary>
        public void SetProcessingResult(FailureProcessingResult result) { }
    }

    public class DocumentOpenedEventArgs : EventArgs
    {
        internal DocumentOpenedEventArgs(Document d) { Document = d; }
        public Document Document { get; }
    }
}

namespace Autodesk.Revit.DB.Architecture
{
    /// <summary>Placeholder: the namespace is imported but none of its types are used.</summary>
    public class Room : Element { }
}
