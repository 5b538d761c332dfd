// Stands in for the CAD host's add-in API: views, view types, graphic overrides and schedules.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public enum ViewType { Undefined = 0, FloorPlan = 1, ThreeD = 4, Schedule = 5 }

    public enum ViewFamily { ThreeDimensional = 102, FloorPlan = 109 + 1, Schedule = 117 }

    public enum DisplayStyle { Wireframe = 1, HLR = 2, FlatColors = 8 }

    public enum ViewDiscipline { Mechanical = 4, Coordination = 4095 }

    public class ViewFamilyType : ElementType
    {
        public ViewFamily ViewFamily { get; internal set; }
        internal override void CopyStateTo(Element copy) { ((ViewFamilyType)copy).ViewFamily = ViewFamily; }
    }

    public class OverrideGraphicSettings : APIObject
    {
        public OverrideGraphicSettings() { }
        public OverrideGraphicSettings(OverrideGraphicSettings other)
        {
            Halftone = other.Halftone; Transparency = other.Transparency; SurfaceForegroundPatternColor = other.SurfaceForegroundPatternColor;
            SurfaceForegroundPatternId = other.SurfaceForegroundPatternId; IsSurfaceForegroundPatternVisible = other.IsSurfaceForegroundPatternVisible;
            ProjectionLineColor = other.ProjectionLineColor;
        }
        /// <summary>
        /// IsValidObject is fixed at true in this stub. In Revit it turns false once the object is
        /// disposed or no longer valid.
        /// </summary>
        public bool IsValidObject => true;
        public bool Halftone { get; private set; }
        public int Transparency { get; private set; }
        public Color SurfaceForegroundPatternColor { get; private set; } = Color.InvalidColorValue;
        public ElementId SurfaceForegroundPatternId { get; private set; } = ElementId.InvalidElementId;
        public bool IsSurfaceForegroundPatternVisible { get; private set; } = true;
        public Color ProjectionLineColor { get; private set; } = Color.InvalidColorValue;

        public OverrideGraphicSettings SetHalftone(bool halftone) { Halftone = halftone; return this; }
        public OverrideGraphicSettings SetSurfaceTransparency(int transparency)
        {
            if (transparency < 0 || transparency > 100) throw new Autodesk.Revit.Exceptions.ArgumentOutOfRangeException(nameof(transparency));
            Transparency = transparency; return this;
        }
        public OverrideGraphicSettings SetSurfaceForegroundPatternColor(Color color) { SurfaceForegroundPatternColor = color; return this; }
        public OverrideGraphicSettings SetSurfaceForegroundPatternId(ElementId fillPatternId) { SurfaceForegroundPatternId = fillPatternId; return this; }
        public OverrideGraphicSettings SetSurfaceForegroundPatternVisible(bool visible) { IsSurfaceForegroundPatternVisible = visible; return this; }
    }

    public class View : Element
    {
        internal readonly HashSet<long> HiddenElements = new HashSet<long>();
        internal readonly HashSet<long> HiddenCategories = new HashSet<long>();
        internal readonly Dictionary<long, OverrideGraphicSettings> CategoryOverrides = new Dictionary<long, OverrideGraphicSettings>();
        internal readonly Dictionary<long, OverrideGraphicSettings> ElementOverrides = new Dictionary<long, OverrideGraphicSettings>();
        internal readonly List<ElementId> Filters = new List<ElementId>();
        internal readonly HashSet<long> DisabledFilters = new HashSet<long>();
        internal readonly HashSet<long> HiddenFilters = new HashSet<long>();
        private DisplayStyle _displayStyle = DisplayStyle.HLR;

        public ViewType ViewType { get; internal set; } = ViewType.Undefined;
        /// <summary>
        /// IsTemplate is never set in this stub, so every view reads false. In Revit, template
        /// views report true.
        /// </summary>
        public bool IsTemplate { get; }
        public DisplayStyle DisplayStyle { get => _displayStyle; set { _displayStyle = value; Touch(null); } }
        public ViewDiscipline Discipline { get; set; } = ViewDiscipline.Coordination;
        public bool AreAnnotationCategoriesHidden { get; set; }
        public bool AreAnalyticalModelCategoriesHidden { get; set; }

        internal override void AddBuiltIns(Document document)
            => BuiltIn(BuiltInParameter.VIEW_PHASE, StorageType.ElementId).Set(document.Phases.get_Item(document.Phases.Size - 1).Id);

        public void HideElements(ICollection<ElementId> elementIds) { foreach (var id in elementIds) HiddenElements.Add(id.Value); Touch(null); }
        public void UnhideElements(ICollection<ElementId> elementIds) { foreach (var id in elementIds) HiddenElements.Remove(id.Value); Touch(null); }

        public bool IsCategoryOverridable(ElementId categoryId)
        {
            var c = Category.GetCategory(Document, categoryId);
            return c != null && c.get_AllowsVisibilityControl(this);
        }

        public OverrideGraphicSettings GetCategoryOverrides(ElementId categoryId)
            => CategoryOverrides.TryGetValue(categoryId.Value, out var o) ? new OverrideGraphicSettings(o) : new OverrideGraphicSettings();
        public void SetCategoryOverrides(ElementId categoryId, OverrideGraphicSettings overrideGraphicSettings)
        {
            // This stub accepts any category id and checks for no open transaction. Revit throws
            // when the category cannot be overridden in the view, and it refuses this change
            // outside a transaction.
            CategoryOverrides[categoryId.Value] = new OverrideGraphicSettings(overrideGraphicSettings); Touch(null);
        }
        public OverrideGraphicSettings GetElementOverrides(ElementId elementId)
            => ElementOverrides.TryGetValue(elementId.Value, out var o) ? new OverrideGraphicSettings(o) : new OverrideGraphicSettings();
        public void SetElementOverrides(ElementId elementId, OverrideGraphicSettings overrideGraphicSettings)
        {
            ElementOverrides[elementId.Value] = new OverrideGraphicSettings(overrideGraphicSettings); Touch(null);
        }

        /// <summary>
        /// This stub counts every workset as visible. Revit answers from the view's workset
        /// visibility settings.
        /// </summary>
        public bool IsWorksetVisible(WorksetId worksetId) => true;
        public ICollection<ElementId> GetFilters() => Filters.ToList();
        public bool GetIsFilterEnabled(ElementId filterElementId) => !DisabledFilters.Contains(filterElementId.Value);
        public bool GetFilterVisibility(ElementId filterElementId) => !HiddenFilters.Contains(filterElementId.Value);
    }

    public class View3D : View
    {
        private BoundingBoxXYZ _sectionBox;
        private bool _sectionBoxActive;


        internal override void AddBuiltIns(Document document)
        {
            base.AddBuiltIns(document);
            BuiltIn(BuiltInParameter.VIEWER_BOUND_OFFSET_FAR, StorageType.Double);
        }
        public bool IsSectionBoxActive
        {
            get => _sectionBoxActive;
            set { _sectionBoxActive = value; if (value && _sectionBox == null) _sectionBox = ModelExtents(); Touch(null); }
        }

        public BoundingBoxXYZ GetSectionBox() => (_sectionBox ?? ModelExtents()).Copy();
        public void SetSectionBox(BoundingBoxXYZ boundingBoxXYZ)
        {
            _sectionBox = boundingBoxXYZ.Copy();
            _sectionBoxActive = true;
            BuiltIn(BuiltInParameter.VIEWER_BOUND_OFFSET_FAR, StorageType.Double).Set(_sectionBox.Max.Z);
        }

        private BoundingBoxXYZ ModelExtents()
        {
            var pts = Document.AllElements.Where(e => !(e is ElementType) && !(e is View))
                .Select(e => e.get_BoundingBox(this)).Where(b => b != null).SelectMany(b => new[] { b.Min, b.Max }).ToList();
            return pts.Count == 0 ? new BoundingBoxXYZ { Min = new XYZ(-50, -50, -50), Max = new XYZ(50, 50, 50) } : BoundingBoxXYZ.Around(pts);
        }

        public static View3D CreateIsometric(Document document, ElementId viewFamilyTypeId)
        {
            if (!(document.GetElement(viewFamilyTypeId) is ViewFamilyType vft) || vft.ViewFamily != ViewFamily.ThreeDimensional)
                throw new Autodesk.Revit.Exceptions.ArgumentException("viewFamilyTypeId is not a 3D view family type.");
            int n = document.AllElements.OfType<View3D>().Count() + 1;
            return document.AddElement(new View3D { ViewType = ViewType.ThreeD, Name = "3D View " + n, TypeId = viewFamilyTypeId });
        }
    }

    public class ViewPlan : View { }

    public class TableView : View { }

    /// <summary>
    /// Only Instance exists in this stub. Revit's enum also has members such as ElementType and
    /// Count.
    /// </summary>
    public enum ScheduleFieldType { Instance = 0 }

    /// <summary>
    /// This stub defines no filter types. Revit's enum lists comparisons such as Equal and
    /// Contains.
    /// </summary>
    public enum ScheduleFilterType { }

    public class ScheduleFieldId
    {
        internal ScheduleFieldId(int value) { IntegerValue = value; }
        public int IntegerValue { get; }
        public override bool Equals(object obj) => obj is ScheduleFieldId o && o.IntegerValue == IntegerValue;
        public override int GetHashCode() => IntegerValue;
    }

    public class SchedulableField
    {
        public SchedulableField(ScheduleFieldType fieldType, ElementId parameterId) { FieldType = fieldType; ParameterId = parameterId; }
        public ScheduleFieldType FieldType { get; set; }
        public ElementId ParameterId { get; set; } = ElementId.InvalidElementId;
        public bool IsValidObject => true;
        internal string Name = string.Empty;
    }

    public class ScheduleField
    {
        internal ScheduleField(ScheduleFieldId id, SchedulableField source) { FieldId = id; ColumnHeading = source.Name; }
        public ScheduleFieldId FieldId { get; }
        public string ColumnHeading { get; set; }
        public double GridColumnWidth { get; set; } = 1.0 / 12.0;
        public bool IsHidden { get; set; }
        public bool IsValidObject => true;
    }

    public class ScheduleFilter
    {
        /// <summary>
        /// This stub drops both arguments. Revit's ScheduleFilter keeps its field id and filter
        /// type.
        /// </summary>
        public ScheduleFilter(ScheduleFieldId fieldId, ScheduleFilterType filterType) { }
    }

    public class ScheduleSortGroupField
    {
        /// <summary>
        /// This stub drops the field id. Revit's ScheduleSortGroupField keeps it.
        /// </summary>
        public ScheduleSortGroupField(ScheduleFieldId fieldId) { }
        public bool ShowHeader { get; set; }
        public bool ShowFooter { get; set; }
    }

    public class ScheduleDefinition
    {
        private readonly ViewSchedule _owner;
        private readonly List<ScheduleField> _fields = new List<ScheduleField>();
        private readonly List<ScheduleFilter> _filters = new List<ScheduleFilter>();
        private readonly List<ScheduleSortGroupField> _sorts = new List<ScheduleSortGroupField>();
        private int _nextField;
        internal ScheduleDefinition(ViewSchedule owner) { _owner = owner; }

        public ElementId CategoryId { get; internal set; } = ElementId.InvalidElementId;
        public bool IsItemized { get; set; } = true;
        public bool ShowGrandTotal { get; set; }
        public int GetFieldCount() => _fields.Count;

        /// <summary>The instance parameters the elements of the schedule's category carry (own and bound).</summary>
        public IList<SchedulableField> GetSchedulableFields()
        {
            var doc = _owner.Document;
            var result = new List<SchedulableField>();
            var seen = new HashSet<long>();
            foreach (var e in doc.AllElements.Where(e => !(e is ElementType) && e.Category != null && e.Category.Id == CategoryId))
                foreach (var p in e.GetOrderedParameters())
                    if (p.Id != ElementId.InvalidElementId && seen.Add(p.Id.Value))
                        result.Add(new SchedulableField(ScheduleFieldType.Instance, p.Id) { Name = p.Definition.Name });
            var cat = Category.GetCategory(doc, CategoryId);
            foreach (var entry in doc.ParameterBindings.Entries)
                if (entry.Value is InstanceBinding b && b.Categories.Contains(cat))
                {
                    var id = doc.ParameterBindings.IdOf(entry.Key);
                    if (id != ElementId.InvalidElementId && seen.Add(id.Value))
                        result.Add(new SchedulableField(ScheduleFieldType.Instance, id) { Name = entry.Key.Name });
                }
            return result;
        }

        public ScheduleField AddField(SchedulableField schedulableField)
        {
            var f = new ScheduleField(new ScheduleFieldId(_nextField++), schedulableField);
            _fields.Add(f);
            return f;
        }
        public void AddFilter(ScheduleFilter filter) => _filters.Add(filter);
        public void AddSortGroupField(ScheduleSortGroupField sortGroupField) => _sorts.Add(sortGroupField);
    }

    public class ViewSchedule : TableView
    {
        public ScheduleDefinition Definition { get; private set; }

        public static ViewSchedule CreateSchedule(Document document, ElementId categoryId)
        {
            var vs = new ViewSchedule { ViewType = ViewType.Schedule };
            vs.Definition = new ScheduleDefinition(vs) { CategoryId = categoryId };
            var cat = Category.GetCategory(document, categoryId);
            vs.Name = (cat?.Name ?? "Multi-Category") + " Schedule";
            return document.AddElement(vs);
        }
    }
}
