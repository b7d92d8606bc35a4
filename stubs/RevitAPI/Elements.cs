// Plain stand-in for Autodesk Revit 2019's API, not Autodesk's code: the element classes this
// project calls. As in Revit, every lookup hands out a new wrapper around the element's data, so
// two wrappers of one element are equal only through their ids.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB.ExtensibleStorage;

namespace Autodesk.Revit.DB
{
    public class ElementId
    {
        public static ElementId InvalidElementId { get { return new ElementId(-1); } }
        public ElementId(int id) { IntegerValue = id; }
        public int IntegerValue { get; }
        public static bool operator ==(ElementId a, ElementId b)
        {
            if (ReferenceEquals(a, null) || ReferenceEquals(b, null)) return ReferenceEquals(a, b);
            return a.IntegerValue == b.IntegerValue;
        }
        public static bool operator !=(ElementId a, ElementId b) { return !(a == b); }
        public override bool Equals(object obj) { return obj is ElementId o && o.IntegerValue == IntegerValue; }
        public override int GetHashCode() { return IntegerValue; }
        public override string ToString() { return IntegerValue.ToString(); }
    }

    public class LinkElementId
    {
        internal LinkElementId(ElementId linked) { LinkedElementId = linked; }
        public ElementId LinkedElementId { get; }
    }

    public class ElementSet { }

    public class Element
    {
        internal Document doc;
        internal Record rec;

        internal static Element Wrap(Document d, Record r)
        {
            Element e;
            switch (r.Class)
            {
                case "Element": e = new Element(); break;
                case "ElementType": e = new ElementType(); break;
                case "FamilySymbol": e = new FamilySymbol(); break;
                case "FamilyInstance": e = new FamilyInstance(); break;
                case "View": e = new View(); break;
                case "View3D": e = new View3D(); break;
                case "IndependentTag": e = new IndependentTag(); break;
                case "RevitLinkType": e = new RevitLinkType(); break;
                case "RevitLinkInstance": e = new RevitLinkInstance(); break;
                case "ImportInstance": e = new ImportInstance(); break;
                case "Floor": e = new Floor(); break;
                case "Ceiling": e = new Ceiling(); break;
                case "RevisionCloud": e = new RevisionCloud(); break;
                case "FabricationPart": e = new FabricationPart(); break;
                case "ProjectInfo": e = new ProjectInfo(); break;
                case "Level": e = new Level(); break;
                default: throw new FormatException("Unknown element class in model: " + r.Class);
            }
            e.doc = d;
            e.rec = r;
            return e;
        }

        public Document Document { get { return doc; } }
        public ElementId Id { get { return new ElementId(rec.Id); } }
        public string Name { get { return rec.Name; } }
        public Category Category { get { return Category.Named(rec.Category); } }
        public ElementId GetTypeId() { return new ElementId(rec.TypeId); }
        /// <summary>
        /// In this stub only tags count as view-specific, unlike Revit, where dimensions, text
        /// notes, detail items and other annotation elements are view-specific too.
        /// </summary>
        public bool ViewSpecific { get { return this is IndependentTag; } }
        public ElementId OwnerViewId { get { return ViewSpecific && rec.Views.Count > 0 ? new ElementId(rec.Views[0]) : ElementId.InvalidElementId; } }

        public Location Location
        {
            get
            {
                string l = rec.Location;
                if (l == "-") return null;
                if (l.StartsWith("arc ")) return new LocationCurve(new Arc { Center = ModelFile.Point(l.Substring(4)) });
                if (l.Contains("/"))
                {
                    var ends = l.Split('/').Select(ModelFile.Point).ToArray();
                    return new LocationCurve(new Line { Ends = ends });
                }
                return new LocationPoint(ModelFile.Point(l));
            }
        }

        /// <summary>The box of "@bbox=minX,minY,minZ,maxX,maxY,maxZ"; the same in every view.</summary>
        public BoundingBoxXYZ BoundingBox(View view)
        {
            var c = Corners();
            return c == null ? null : BoundingBoxXYZ.Around(c);
        }

        public GeometryElement Geometry(Options options)
        {
            var c = Corners();
            return c == null ? null : new GeometryElement { Corners = c };
        }

        private List<XYZ> Corners()
        {
            string b = rec.Get("@bbox");
            if (b == null) return null;
            var v = b.Split(',').Select(s => double.Parse(s, System.Globalization.CultureInfo.InvariantCulture)).ToArray();
            var list = new List<XYZ>();
            foreach (var x in new[] { v[0], v[3] }) foreach (var y in new[] { v[1], v[4] }) foreach (var z in new[] { v[2], v[5] }) list.Add(new XYZ(x, y, z));
            return list;
        }

        /// <summary>A type is valid for an element when both are in the same category.</summary>
        public bool IsValidType(ElementId typeId)
        {
            var t = doc.GetElement(typeId);
            return t is ElementType && t.rec.Category == rec.Category;
        }

        public ElementId ChangeTypeId(ElementId typeId)
        {
            doc.CheckModifiable();
            if (!IsValidType(typeId)) throw new ArgumentException("The type is not valid for this element.");
            rec.TypeId = typeId.IntegerValue;
            if (this is IndependentTag) rec.Name = doc.GetElement(typeId).Name;
            return typeId;
        }

        public Parameter LookupParameter(string name)
        {
            foreach (var p in rec.Params)
            {
                if (p.Key.StartsWith("@")) continue;
                var parts = p.Key.Split(':');
                if (parts[0] == name) return new Parameter(name, parts.Length > 1 ? parts[1] : "text", p.Value);
            }
            return null;
        }

        public Entity GetEntity(Schema schema)
        {
            string prefix = "@es:" + schema.GUID.ToString().ToUpperInvariant() + ":";
            var values = rec.Params.Where(p => p.Key.StartsWith(prefix)).ToDictionary(p => p.Key.Substring(prefix.Length), p => p.Value);
            return values.Count == 0 ? new Entity() : new Entity(schema, values);
        }

        public void SetEntity(Entity entity)
        {
            doc.CheckModifiable();
            string prefix = "@es:" + entity.Schema.GUID.ToString().ToUpperInvariant() + ":";
            foreach (var v in entity.Values) rec.Set(prefix + v.Key, v.Value);
        }
    }

    public class ElementType : Element
    {
        public string FamilyName { get { return rec.Get("@family") ?? ""; } }
    }

    public class FamilySymbol : ElementType
    {
        /// <summary>
        /// In this stub each call gives a new Family with id -1 that is not among the document's
        /// elements, unlike Revit, which gives the family element with its own id.
        /// </summary>
        public Family Family { get { return new Family { doc = doc, rec = new Record { Id = -1, Class = "Family", Name = FamilyName } }; } }
    }

    public class Family : Element { }

    public class Instance : Element
    {
        public Transform GetTotalTransform()
        {
            var t = new Transform(rec.Get("@origin") != null ? ModelFile.Point(rec.Get("@origin")) : (Location as LocationPoint)?.Point ?? new XYZ());
            double deg = double.Parse(rec.Get("@rotation") ?? "0", System.Globalization.CultureInfo.InvariantCulture);
            var r = Transform.CreateRotationAtPoint(XYZ.BasisZ, deg * Math.PI / 180, new XYZ());
            t.X = r.X; t.Y = r.Y;
            return t;
        }
    }

    public class FamilyInstance : Instance
    {
        public XYZ HandOrientation { get { return ModelFile.Point(rec.Get("@hand") ?? "1,0,0"); } }
        public XYZ FacingOrientation { get { return ModelFile.Point(rec.Get("@facing") ?? "0,1,0"); } }
        public bool CanFlipWorkPlane { get { return rec.Flag("@canflipworkplane"); } }
        public bool IsWorkPlaneFlipped { get { return rec.Flag("@workplaneflipped"); } }
        public bool FacingFlipped { get { return rec.Flag("@facingflipped"); } }
    }

    public enum LinkedFileStatus { Loaded, NotFound }

    public class RevitLinkType : ElementType
    {
        /// <summary>
        /// This stub returns only Loaded or NotFound, unlike Revit, which also reports a link that
        /// is unloaded.
        /// </summary>
        public LinkedFileStatus GetLinkedFileStatus() { return doc.LinkDocument(rec) != null ? LinkedFileStatus.Loaded : LinkedFileStatus.NotFound; }
    }

    public class RevitLinkInstance : Instance
    {
        public Document GetLinkDocument()
        {
            var type = doc.Find(rec.TypeId);
            return type == null ? null : doc.LinkDocument(type);
        }
    }

    public class ImportInstance : Instance { }
    public class Floor : Element { }
    public class Ceiling : Element { }
    public class RevisionCloud : Element { }
    public class Level : Element { }
    public class ProjectInfo : Element { }

    public class FabricationPart : Element
    {
        public XYZ Origin { get { return ModelFile.Point(rec.Get("@origin")); } }
    }

    public enum ViewType
    {
        Undefined, FloorPlan, CeilingPlan, Elevation, ThreeD, Schedule, DrawingSheet, ProjectBrowser, Report,
        DraftingView, Legend, SystemBrowser, EngineeringPlan, AreaPlan, Section, Detail, CostReport, LoadsReport,
        PresureLossReport, ColumnSchedule, PanelSchedule, Walkthrough, Rendering, Internal
    }

    public class View : Element
    {
        public ViewType ViewType { get { return (ViewType)Enum.Parse(typeof(ViewType), rec.Get("@viewtype") ?? (this is View3D ? "ThreeD" : "FloorPlan")); } }
        public int Scale { get { return int.Parse(rec.Get("@scale") ?? "96"); } }
        public bool IsTemplate { get { return rec.Flag("@template"); } }
        public string ViewName { get { return Name; } }
        public XYZ UpDirection { get { return ModelFile.Point(rec.Get("@up") ?? "0,1,0"); } }
        public XYZ RightDirection { get { return ModelFile.Point(rec.Get("@right") ?? "1,0,0"); } }
    }

    public class View3D : View { }

    public enum TagMode { TM_ADDBY_CATEGORY, TM_ADDBY_MULTICATEGORY, TM_ADDBY_MATERIAL }
    public enum TagOrientation { Horizontal, Vertical }
    public enum LeaderEndCondition { Attached, Free }

    public class IndependentTag : Element
    {
        /// <summary>
        /// Tags the referenced element in the view with the first loaded tag type of the
        /// element's tag category ("Doors" takes "Door Tags"), as tagging by category does, or of
        /// "Multi-Category Tags" when tagging by multi-category.
        /// </summary>
        public static IndependentTag Create(Document document, ElementId ownerDBViewId, Reference referenceToTag, bool addLeader, TagMode tagMode, TagOrientation tagOrientation, XYZ pnt)
        {
            document.CheckModifiable();
            var tagged = referenceToTag.Document.GetElement(referenceToTag.ElementId);
            string cat = tagged?.rec.Category ?? "-";
            string tagCat = tagMode == TagMode.TM_ADDBY_MULTICATEGORY ? "Multi-Category Tags" : (cat.EndsWith("s") ? cat.Substring(0, cat.Length - 1) : cat) + " Tags";
            var type = document.records.FirstOrDefault(r => r.Class == "FamilySymbol" && r.Category == tagCat);
            if (type == null) throw new InvalidOperationException("There is no tag type loaded for category " + cat + ".");
            var rec = new Record { Id = document.NextId(), Class = "IndependentTag", Category = tagCat, Name = type.Name, TypeId = type.Id, Location = ModelFile.Point(pnt) };
            rec.Views.Add(ownerDBViewId.IntegerValue);
            if (referenceToTag.LinkInstanceId != null)
            {
                rec.Set("@tagged", "-1");
                rec.Set("@linkinstance", referenceToTag.LinkInstanceId.ToString());
                rec.Set("@linked", referenceToTag.ElementId.ToString());
            }
            else rec.Set("@tagged", referenceToTag.ElementId.ToString());
            rec.Set("@orientation", tagOrientation.ToString());
            rec.Set("@leader", addLeader.ToString());
            document.records.Add(rec);
            return (IndependentTag)Wrap(document, rec);
        }

        public ElementId TaggedLocalElementId { get { return new ElementId(int.Parse(rec.Get("@tagged") ?? "-1")); } }

        public LinkElementId TaggedElementId
        {
            get
            {
                return new LinkElementId(rec.Get("@linked") != null ? new ElementId(int.Parse(rec.Get("@linked"))) : TaggedLocalElementId);
            }
        }

        public XYZ TagHeadPosition { get { return ModelFile.Point(rec.Location); } }

        public bool HasLeader
        {
            get { return rec.Flag("@leader"); }
            set { doc.CheckModifiable(); rec.Set("@leader", value.ToString()); }
        }

        public LeaderEndCondition LeaderEndCondition
        {
            get { return rec.Get("@leaderend") == "Free" ? LeaderEndCondition.Free : LeaderEndCondition.Attached; }
            set { doc.CheckModifiable(); rec.Set("@leaderend", value.ToString()); }
        }
    }

    public class Reference
    {
        internal Document Document;
        internal ElementId ElementId;
        internal ElementId LinkInstanceId;

        public Reference(Element element) { Document = element.doc; ElementId = element.Id; }

        public Reference CreateLinkReference(RevitLinkInstance linkInstance)
        {
            return new Reference(Document.GetElement(ElementId)) { LinkInstanceId = linkInstance.Id };
        }
    }

    public enum StorageType { None, Integer, Double, String, ElementId }
    public enum UnitType { UT_Undefined, UT_Length, UT_Number }

    public class Definition
    {
        internal Definition(string name, UnitType unitType) { Name = name; UnitType = unitType; }
        public string Name { get; }
        public UnitType UnitType { get; }
    }

    /// <summary>A parameter of the model file: "Name" text, "Name:length" feet, "Name:number", "Name:integer".</summary>
    public class Parameter
    {
        private readonly string kind, value;

        internal Parameter(string name, string kind, string value)
        {
            this.kind = kind;
            this.value = value;
            Definition = new Definition(name, kind == "length" ? UnitType.UT_Length : kind == "text" ? UnitType.UT_Undefined : UnitType.UT_Number);
        }

        public Definition Definition { get; }

        public StorageType StorageType
        {
            get { return kind == "text" ? StorageType.String : kind == "integer" ? StorageType.Integer : StorageType.Double; }
        }

        public string AsString() { return StorageType == StorageType.String ? value : null; }
        public double AsDouble() { return StorageType == StorageType.Double ? double.Parse(value, System.Globalization.CultureInfo.InvariantCulture) : 0; }
        public int AsInteger() { return StorageType == StorageType.Integer ? int.Parse(value) : 0; }
    }
}
