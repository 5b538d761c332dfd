// Stands in for the CAD host's add-in API: the model database core (ids, elements, parameters, documents).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class APIObject : IDisposable
    {
        public virtual bool IsReadOnly => false;
        public virtual void Dispose() { }
    }

    public class ElementId : IEquatable<ElementId>, IComparable<ElementId>
    {
        private readonly long _value;
        public ElementId(long id) { _value = id; }
        public ElementId(int id) { _value = id; }
        public ElementId(BuiltInCategory id) { _value = (long)id; }
        public ElementId(BuiltInParameter id) { _value = (long)id; }

        public static ElementId InvalidElementId { get; } = new ElementId(-1L);
        public long Value => _value;
        public int IntegerValue => (int)_value;

        public bool Equals(ElementId other) => !(other is null) && other._value == _value;
        public override bool Equals(object obj) => Equals(obj as ElementId);
        public override int GetHashCode() => _value.GetHashCode();
        public int CompareTo(ElementId other) => other is null ? 1 : _value.CompareTo(other._value);
        public override string ToString() => _value.ToString();

        public static bool operator ==(ElementId a, ElementId b) => a is null ? b is null : a.Equals(b);
        public static bool operator !=(ElementId a, ElementId b) => !(a == b);
    }

    public class WorksetId
    {
        /// <summary>
        /// The id argument is dropped, so no WorksetId here carries a number; Revit's WorksetId
        /// keeps the id it is given and returns it from IntegerValue.
        /// </summary>
        public WorksetId(int id) { }
    }

    public enum ElementOnPhaseStatus { None, Past, Existing, Demolished, New, Temporary, Future }

    /// <summary>What an updater trigger reacts to.</summary>
    public class ChangeType
    {
        internal int Kind;            // 0 any, 1 addition, 2 deletion, 3 parameter, 4 geometry
        internal ElementId ParameterId;
        internal ChangeType(int kind, ElementId parameterId = null) { Kind = kind; ParameterId = parameterId; }
    }

    public class Element : IDisposable
    {
        internal readonly List<Parameter> OwnParameters = new List<Parameter>();
        internal readonly List<GeometryObject> Shape = new List<GeometryObject>();
        internal bool Deleted;
        private string _name = string.Empty;

        public Element() { UniqueId = Guid.NewGuid().ToString(); }

        public Document Document { get; internal set; }
        public ElementId Id { get; internal set; } = ElementId.InvalidElementId;
        public string UniqueId { get; internal set; }
        public virtual string Name { get => _name; set { _name = value ?? string.Empty; Touch(null); } }
        public Category Category { get; internal set; }
        public ElementId LevelId { get; internal set; } = ElementId.InvalidElementId;
        public ElementId OwnerViewId { get; internal set; } = ElementId.InvalidElementId;
        /// <summary>
        /// Always null in this stub, as if every element were in the main model; Revit returns the
        /// design option of an element that belongs to one.
        /// </summary>
        public DesignOption DesignOption { get; }
        public WorksetId WorksetId { get; } = new WorksetId(0);
        public Location Location { get; internal set; }
        public bool IsValidObject => !Deleted;
        internal ElementId TypeId = ElementId.InvalidElementId;
        internal ElementId CreatedPhaseId = ElementId.InvalidElementId;
        internal BoundingBoxXYZ Box;

        public ElementId GetTypeId() => TypeId;

        public ParameterSet Parameters
        {
            get
            {
                Document?.MaterializeBoundParameters(this);
                var set = new ParameterSet();
                foreach (var p in OwnParameters) set.Insert(p);
                return set;
            }
        }

        public IList<Parameter> GetOrderedParameters()
        {
            Document?.MaterializeBoundParameters(this);
            return OwnParameters.ToList();
        }

        public IList<Parameter> GetParameters(string name)
        {
            Document?.MaterializeBoundParameters(this);
            return OwnParameters.Where(p => p.Definition.Name == name).ToList();
        }

        public Parameter LookupParameter(string name)
        {
            var p = OwnParameters.FirstOrDefault(x => x.Definition.Name == name);
            if (p != null) return p;
            Document?.MaterializeBoundParameters(this);
            return OwnParameters.FirstOrDefault(x => x.Definition.Name == name);
        }

        public Parameter get_Parameter(BuiltInParameter parameterId)
            => OwnParameters.FirstOrDefault(x => x.Definition is InternalDefinition d && d.BuiltInParameter == parameterId);

        public Parameter get_Parameter(Guid guid)
        {
            var p = OwnParameters.FirstOrDefault(x => x.IsShared && x.GUID == guid);
            if (p != null) return p;
            Document?.MaterializeBoundParameters(this);
            return OwnParameters.FirstOrDefault(x => x.IsShared && x.GUID == guid);
        }

        public Parameter LookupParameter(Guid guid) => get_Parameter(guid);

        /// <summary>
        /// The view argument is ignored in this stub, so every view gets the same model box; Revit
        /// gives the element's box as shown in the given view when a view is passed.
        /// </summary>
        public BoundingBoxXYZ get_BoundingBox(View view)
        {
            if (Box != null) return Box.Copy();
            var pts = GeometryUtil.Points(Shape).ToList();
            if (Location is LocationPoint lp) pts.Add(lp.Point);
            if (Location is LocationCurve lc && lc.Curve != null) { pts.Add(lc.Curve.GetEndPoint(0)); pts.Add(lc.Curve.GetEndPoint(1)); }
            return pts.Count == 0 ? null : BoundingBoxXYZ.Around(pts);
        }

        /// <summary>
        /// The options are ignored in this stub, so detail level, view and reference computation
        /// change nothing; in Revit they shape the geometry that is returned.
        /// </summary>
        public GeometryElement get_Geometry(Options options)
        {
            var shape = ComputeShape();
            return shape.Count == 0 ? null : new GeometryElement(shape);
        }

        internal virtual List<GeometryObject> ComputeShape()
        {
            foreach (var g in Shape) { if (g is Solid s) s.SetOwner(this); else g.Owner = this; }
            return Shape.ToList();
        }

        public bool IsHidden(View view) => view != null && view.HiddenElements.Contains(Id.Value);

        /// <summary>
        /// This stub orders phases by their id values, not by their sequence in the project, and
        /// never returns Past, Demolished or Temporary; Revit works out the status from the
        /// element's created and demolished phases in phase order.
        /// </summary>
        public ElementOnPhaseStatus GetPhaseStatus(ElementId phaseId)
        {
            if (CreatedPhaseId == ElementId.InvalidElementId || phaseId == null) return ElementOnPhaseStatus.None;
            if (CreatedPhaseId == phaseId) return ElementOnPhaseStatus.New;
            return CreatedPhaseId.Value < phaseId.Value ? ElementOnPhaseStatus.Existing : ElementOnPhaseStatus.Future;
        }

        public static ChangeType GetChangeTypeAny() => new ChangeType(0);
        public static ChangeType GetChangeTypeParameter(ElementId parameterId) => new ChangeType(3, parameterId);

        public virtual void Dispose() { }

        /// <summary>The built-in parameters an element of this class carries from its creation.</summary>
        internal virtual void AddBuiltIns(Document document) { }

        /// <summary>Records a change of this element in the open transaction of its document.</summary>
        internal void Touch(ElementId parameterId) => Document?.RecordModified(this, parameterId);

        internal Parameter AddParameter(Definition definition, ElementId id)
        {
            var p = new Parameter(this, definition, id);
            OwnParameters.Add(p);
            return p;
        }

        /// <summary>The built-in parameter of this element, created (empty) when it does not exist yet.</summary>
        internal Parameter BuiltIn(BuiltInParameter bip, StorageType storage, bool readOnly = false)
        {
            var p = get_Parameter(bip);
            if (p == null)
            {
                p = AddParameter(new InternalDefinition(bip, storage), new ElementId(bip));
                p.ReadOnlyFlag = readOnly;
            }
            return p;
        }
    }

    public enum StorageType { None, Integer, Double, String, ElementId }

    public class Parameter : APIObject
    {
        private int _int;
        private double _double;
        private string _string;
        private ElementId _elementId = ElementId.InvalidElementId;
        internal bool ReadOnlyFlag;

        internal Parameter(Element element, Definition definition, ElementId id)
        {
            Element = element;
            Definition = definition;
            Id = id ?? ElementId.InvalidElementId;
        }

        public Element Element { get; }
        public Definition Definition { get; }
        public ElementId Id { get; }
        public StorageType StorageType => Definition.Storage;
        public bool HasValue { get; private set; }
        public override bool IsReadOnly => ReadOnlyFlag;
        public bool IsShared => Definition is ExternalDefinition;
        public Guid GUID => Definition is ExternalDefinition e ? e.GUID : throw new Autodesk.Revit.Exceptions.InvalidOperationException("The parameter is not a shared parameter.");

        public double AsDouble() => StorageType == StorageType.Double ? _double : 0.0;
        public int AsInteger() => StorageType == StorageType.Integer ? _int : 0;
        public string AsString() => StorageType == StorageType.String ? _string : null;
        public ElementId AsElementId() => StorageType == StorageType.ElementId ? _elementId : ElementId.InvalidElementId;

        public string AsValueString()
        {
            if (!HasValue) return null;
            switch (StorageType)
            {
                case StorageType.Integer:
                    return Definition.GetDataType() == SpecTypeId.Boolean.YesNo ? (_int != 0 ? "Yes" : "No") : _int.ToString(System.Globalization.CultureInfo.CurrentCulture);
                case StorageType.Double:
                    var unit = UnitUtils.DisplayUnitFor(Definition.GetDataType());
                    var v = unit == null ? _double : UnitUtils.ConvertFromInternalUnits(_double, unit);
                    return v.ToString("0.###", System.Globalization.CultureInfo.CurrentCulture);
                case StorageType.String: return _string;
                case StorageType.ElementId:
                    var e = Element?.Document?.GetElement(_elementId);
                    return e != null ? e.Name : _elementId.ToString();
            }
            return null;
        }

        private bool Store(StorageType type, Action assign)
        {
            if (ReadOnlyFlag || StorageType != type) return false;
            Element?.Document?.CheckModifiable();
            assign();
            HasValue = true;
            Element?.Touch(Id);
            return true;
        }

        public bool Set(double value) => Store(StorageType.Double, () => _double = value);
        public bool Set(int value) => Store(StorageType.Integer, () => _int = value);
        public bool Set(string value) => Store(StorageType.String, () => _string = value);
        public bool Set(ElementId value) => Store(StorageType.ElementId, () => _elementId = value ?? ElementId.InvalidElementId);

        /// <summary>Parses a value written in display units (as a user would type it).</summary>
        public bool SetValueString(string valueString)
        {
            if (ReadOnlyFlag || valueString == null) return false;
            var s = valueString.Trim();
            switch (StorageType)
            {
                case StorageType.String: return Set(valueString);
                case StorageType.Integer:
                    return int.TryParse(s, out var i) && Set(i);
                case StorageType.Double:
                    var num = new string(s.TakeWhile(c => char.IsDigit(c) || c == '.' || c == ',' || c == '-' || c == '+' || c == 'e' || c == 'E').ToArray()).Replace(',', '.');
                    if (!double.TryParse(num, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out var d)) return false;
                    var unit = UnitUtils.DisplayUnitFor(Definition.GetDataType());
                    return Set(unit == null ? d : UnitUtils.ConvertToInternalUnits(d, unit));
            }
            return false;
        }

    }

    public class ParameterSet : APIObject, IEnumerable
    {
        private readonly List<Parameter> _items = new List<Parameter>();
        public bool Insert(Parameter item) { if (_items.Contains(item)) return false; _items.Add(item); return true; }
        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    /// <summary>
    /// This stub can only be enumerated and has no way to add elements, so it is always empty;
    /// Revit's ElementSet can be filled with Insert and also reports Size and IsEmpty.
    /// </summary>
    public class ElementSet : APIObject, IEnumerable
    {
        private readonly List<Element> _items = new List<Element>();
        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    public class ElementType : Element
    {
        internal override void AddBuiltIns(Document document) => BuiltIn(BuiltInParameter.ALL_MODEL_TYPE_COMMENTS, StorageType.String);

        /// <summary>
        /// This stub does not check that the new name is unused; Revit throws an ArgumentException
        /// when another type already has that name.
        /// </summary>
        public virtual ElementType Duplicate(string name)
        {
            var copy = (ElementType)MemberwiseCloneElement();
            copy.Name = name;
            return copy;
        }

        internal Element MemberwiseCloneElement()
        {
            var copy = (Element)Activator.CreateInstance(GetType(), true);
            copy.Category = Category;
            copy.TypeId = TypeId;
            CopyStateTo(copy);
            foreach (var p in OwnParameters)
            {
                var q = copy.AddParameter(p.Definition, p.Id);
                q.ReadOnlyFlag = p.ReadOnlyFlag;
                if (p.HasValue)
                {
                    switch (p.StorageType)
                    {
                        case StorageType.Double: q.Set(p.AsDouble()); break;
                        case StorageType.Integer: q.Set(p.AsInteger()); break;
                        case StorageType.String: q.Set(p.AsString()); break;
                        case StorageType.ElementId: q.Set(p.AsElementId()); break;
                    }
                }
            }
            Document.AddElement(copy);
            return copy;
        }

        /// <summary>Copies the class's own state (family, structure...) when the type is duplicated.</summary>
        internal virtual void CopyStateTo(Element copy) { }
    }

    public class Definition : APIObject
    {
        internal ForgeTypeId DataType = new ForgeTypeId();
        internal Definition(string name) { Name = name; }
        public string Name { get; }
        public ForgeTypeId GetDataType() => DataType;

        internal StorageType Storage
        {
            get
            {
                if (this is InternalDefinition i && i.StorageOverride != StorageType.None) return i.StorageOverride;
                return SpecTypeId.StorageOf(DataType);
            }
        }
    }

    public class InternalDefinition : Definition
    {
        internal StorageType StorageOverride;
        internal InternalDefinition(BuiltInParameter bip, StorageType storage) : base(bip.ToString())
        {
            BuiltInParameter = bip;
            StorageOverride = storage;
        }
        internal InternalDefinition(string name, ForgeTypeId dataType) : base(name)
        {
            BuiltInParameter = BuiltInParameter.INVALID;
            DataType = dataType ?? new ForgeTypeId();
        }
        public BuiltInParameter BuiltInParameter { get; }
    }

    public class ExternalDefinition : Definition
    {
        internal ExternalDefinition(ExternalDefinitionCreationOptions options, DefinitionGroup group) : base(options.Name)
        {
            GUID = options.GUID == Guid.Empty ? Guid.NewGuid() : options.GUID;
            DataType = options.Type ?? new ForgeTypeId();
            Visible = options.Visible;
            UserModifiable = options.UserModifiable;
            Description = options.Description ?? string.Empty;
        }
        public Guid GUID { get; }
        public bool Visible { get; }
        public bool UserModifiable { get; }
        public string Description { get; }
    }

    public class SharedParameterElement : Element
    {
        internal ExternalDefinition Definition;
        public Guid GuidValue => Definition.GUID;

        public static SharedParameterElement Lookup(Document document, Guid guid)
            => document.AllElements.OfType<SharedParameterElement>().FirstOrDefault(s => s.GuidValue == guid);
    }

    public class ParameterElement : Element { }

    public class DesignOption : Element
    {
        /// <summary>
        /// Always true in this stub; Revit reports true only for the primary option of each option
        /// set.
        /// </summary>
        public bool IsPrimary { get; } = true;
    }

    public class Phase : Element { }

    public class PhaseArray : APIObject, IEnumerable
    {
        internal readonly List<Phase> Items = new List<Phase>();
        public int Size => Items.Count;
        public Phase get_Item(int index) => Items[index];
        public IEnumerator GetEnumerator() => Items.GetEnumerator();
    }
}

namespace Autodesk.Revit.DB
{
    /// <summary>The host application as the add-in's ribbon helper names it (its alias only).</summary>
    public abstract class Application : Autodesk.Revit.ApplicationServices.Application
    {
    }
}
