// Stands in for the CAD host's add-in API: views, view types, graphic overrides and schedules.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public enum ViewType { Undefined = 0, FloorPlan = 1, CeilingPlan = 2, Elevation = 3, ThreeD = 4, Schedule = 5, DrawingSheet = 6, ProjectBrowser = 7, Report = 8, DraftingView = 10, Legend = 11, EngineeringPlan = 115, AreaPlan = 116, Section = 117, Detail = 118, CostReport = 119, LoadsReport = 120, PresureLossReport = 121, ColumnSchedule = 122, PanelSchedule = 123, Walkthrough = 124, Rendering = 125, SystemsAnalysisReport = 126, Internal = 214 }

    public enum ViewFamily { Invalid = 0, ThreeDimensional = 102, Walkthrough = 103, ImageView = 104, CostReport = 106, Sheet = 107, Drafting = 108, Legend = 109, FloorPlan = 109 + 1, CeilingPlan = 111, AreaPlan = 112, Elevation = 113, Section = 114, Detail = 115, StructuralPlan = 116, Schedule = 117, GraphicalColumnSchedule = 118, PanelSchedule = 119, LoadsReport = 120, PressureLossReport = 121, SystemsAnalysisReport = 122 }

    public enum DisplayStyle { Undefined = 0, Wireframe = 1, HLR = 2, Shading = 3, ShadingWithEdges = 4, Rendering = 6, Realistic = 7, FlatColors = 8, RealisticWithEdges = 9 }

    public enum ViewDiscipline { Architectural = 1, Structural = 2, Mechanical = 4, Electrical = 8, Plumbing = 16, Coordination = 4095 }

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
        public bool IsTemplate { get; internal set; }
        public DisplayStyle DisplayStyle { get => _displayStyle; set { _displayStyle = value; Touch(null); } }
        public ViewDiscipline Discipline { get; set; } = ViewDiscipline.Coordination;
        public ViewDetailLevel DetailLevel { get; set; } = ViewDetailLevel.Coarse;
        public bool AreAnnotationCategoriesHidden { get; set; }
        public bool AreAnalyticalModelCategoriesHidden { get; set; }
        public ElementId AnalysisDisplayStyleId { get; set; } = ElementId.InvalidElementId;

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
            CategoryOverrides[categoryId.Value] = new OverrideGraphicSettings(overrideGraphicSettings); Touch(null);
        }
        public OverrideGraphicSettings GetElementOverrides(ElementId elementId)
            => ElementOverrides.TryGetValue(elementId.Value, out var o) ? new OverrideGraphicSettings(o) : new OverrideGraphicSettings();
        public void SetElementOverrides(ElementId elementId, OverrideGraphicSettings overrideGraphicSettings)
        {
            ElementOverrides[elementId.Value] = new OverrideGraphicSettings(overrideGraphicSettings); Touch(null);
        }

        public bool IsWorksetVisible(WorksetId worksetId) => true;
        public ICollection<ElementId> GetFilters() => Filters.ToList();
        public bool GetIsFilterEnabled(ElementId filterElementId) => !DisabledFilters.Contains(filterElementId.Value);
        public bool GetFilterVisibility(ElementId filterElementId) => !HiddenFilters.Contains(filterElementId.Value);
        public void AddFilter(ElementId filterElementId) { if (!Filters.Contains(filterElementId)) Filters.Add(filterElementId); }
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

    public enum ScheduleFieldType { Instance = 0, ElementType = 1, Count = 2, ViewBased = 3, Formula = 4, Percentage = 5 }

    public enum ScheduleFilterType { Invalid = -1, Equal = 0, NotEqual = 1, GreaterThan = 2, GreaterThanOrEqual = 3, LessThan = 4, LessThanOrEqual = 5, Contains = 6, NotContains = 7, BeginsWith = 8, NotBeginsWith = 9, EndsWith = 10, NotEndsWith = 11, HasParameter = 12, HasValue = 13, HasNoValue = 14 }

    public class ScheduleFieldId
    {
        internal ScheduleFieldId(int value) { IntegerValue = value; }
        public int IntegerValue { get; }
        public override bool Equals(object obj) => obj is ScheduleFieldId o && o.IntegerValue == IntegerValue;
        public override int GetHashCode() => IntegerValue;
    }

    public class SchedulableField
    {
        public SchedulableField() { }
        public SchedulableField(ScheduleFieldType fieldType, ElementId parameterId) { FieldType = fieldType; ParameterId = parameterId; }
        public ScheduleFieldType FieldType { get; set; }
        public ElementId ParameterId { get; set; } = ElementId.InvalidElementId;
        public bool IsValidObject => true;
        internal string Name = string.Empty;
        public string GetName(Document document) => Name;
    }

    public class ScheduleField
    {
        internal ScheduleField(ScheduleFieldId id, SchedulableField source) { FieldId = id; ParameterId = source.ParameterId; FieldType = source.FieldType; ColumnHeading = source.Name; }
        public ScheduleFieldId FieldId { get; }
        public ElementId ParameterId { get; }
        public ScheduleFieldType FieldType { get; }
        public string ColumnHeading { get; set; }
        public double GridColumnWidth { get; set; } = 1.0 / 12.0;
        public bool IsHidden { get; set; }
        public bool IsValidObject => true;
        public string GetName() => ColumnHeading;
    }

    public class ScheduleFilter
    {
        public ScheduleFilter() { }
        public ScheduleFilter(ScheduleFieldId fieldId, ScheduleFilterType filterType) { FieldId = fieldId; FilterType = filterType; }
        public ScheduleFilter(ScheduleFieldId fieldId, ScheduleFilterType filterType, string value) : this(fieldId, filterType) { StringValue = value; }
        public ScheduleFieldId FieldId { get; set; }
        public ScheduleFilterType FilterType { get; set; }
        public string StringValue { get; set; }
    }

    public class ScheduleSortGroupField
    {
        public ScheduleSortGroupField() { }
        public ScheduleSortGroupField(ScheduleFieldId fieldId) { FieldId = fieldId; }
        public ScheduleFieldId FieldId { get; set; }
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
        public ScheduleField AddField(ScheduleFieldType fieldType, ElementId parameterId) => AddField(new SchedulableField(fieldType, parameterId));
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
