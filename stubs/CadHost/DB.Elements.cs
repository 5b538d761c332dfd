// Stands in for the CAD host's add-in API: model element classes (walls, floors, roofs, families, materials, levels, project data).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class Color : APIObject
    {
        private readonly bool _valid;
        public Color(byte red, byte green, byte blue) { Red = red; Green = green; Blue = blue; _valid = true; }
        private Color() { }
        public static Color InvalidColorValue => new Color();
        public byte Red { get; }
        public byte Green { get; }
        public byte Blue { get; }
        public bool IsValid => _valid;
    }

    public class Level : Element
    {
        public double Elevation { get; set; }
    }

    public class HostObject : Element
    {
    }

    public class HostObjAttributes : ElementType
    {
        internal CompoundStructure Structure;
        public CompoundStructure GetCompoundStructure() => Structure;
        internal override void CopyStateTo(Element copy) { ((HostObjAttributes)copy).Structure = Structure; }
    }

    public enum WallKind { Basic = 0, Curtain = 1 }

    public class WallType : HostObjAttributes
    {
        public WallKind Kind { get; internal set; } = WallKind.Basic;
        public double Width => Structure?.GetWidth() ?? 0.0;
        internal override void CopyStateTo(Element copy) { base.CopyStateTo(copy); ((WallType)copy).Kind = Kind; }
    }

    public class FloorType : HostObjAttributes { }
    public class RoofType : HostObjAttributes { }
    public class CeilingType : HostObjAttributes { }

    public class Wall : HostObject
    {
        public WallType WallType => Document?.GetElement(TypeId) as WallType;
        public CurtainGrid CurtainGrid { get; internal set; }
        public XYZ Orientation { get; internal set; } = XYZ.BasisY;
    }

    public class Floor : HostObject
    {
        public FloorType FloorType => Document?.GetElement(TypeId) as FloorType;
    }

    public class Ceiling : HostObject { }

    public class RoofBase : HostObject
    {
        public RoofType RoofType => Document?.GetElement(TypeId) as RoofType;
        public CurtainGridSet CurtainGrids { get; } = new CurtainGridSet();
    }

    public class FootPrintRoof : RoofBase { }

    public enum MaterialFunctionAssignment { None, Structure }

    public class CompoundStructureLayer
    {
        /// <summary>
        /// The function argument is dropped in this stub, so layers have no Function property; the
        /// host's layer keeps the function and exposes it.
        /// </summary>
        public CompoundStructureLayer(double width, MaterialFunctionAssignment function, ElementId materialId)
        {
            Width = width; MaterialId = materialId;
        }
        public double Width { get; set; }
        public ElementId MaterialId { get; set; } = ElementId.InvalidElementId;
    }

    public class CompoundStructure : APIObject
    {
        private readonly List<CompoundStructureLayer> _layers;
        private CompoundStructure(IList<CompoundStructureLayer> layers) { _layers = layers.ToList(); }
        public static CompoundStructure CreateSimpleCompoundStructure(IList<CompoundStructureLayer> layers) => new CompoundStructure(layers);
        public IList<CompoundStructureLayer> GetLayers() => _layers.ToList();
        public double GetWidth() => _layers.Sum(l => l.Width);
    }

    public class CurtainGrid : APIObject
    {
        internal readonly List<ElementId> PanelIds = new List<ElementId>();
        internal readonly List<ElementId> MullionIds = new List<ElementId>();
        public ICollection<ElementId> GetPanelIds() => PanelIds.ToList();
        public ICollection<ElementId> GetMullionIds() => MullionIds.ToList();
    }

    public class CurtainGridSet : APIObject, IEnumerable
    {
        internal readonly List<CurtainGrid> Items = new List<CurtainGrid>();
        public int Size => Items.Count;
        public IEnumerator GetEnumerator() => Items.GetEnumerator();
    }

    // ---- families ----

    public class Family : Element
    {
        internal readonly List<ElementId> SymbolIds = new List<ElementId>();
        public ISet<ElementId> GetFamilySymbolIds() => new HashSet<ElementId>(SymbolIds.Where(i => Document.GetElement(i) != null));
    }

    public class FamilySymbol : ElementType
    {
        internal bool Active;
        public Family Family { get; internal set; }
        internal override void AddBuiltIns(Document document)
        {
            base.AddBuiltIns(document);
            BuiltIn(BuiltInParameter.FAMILY_WIDTH_PARAM, StorageType.Double);
            BuiltIn(BuiltInParameter.FAMILY_HEIGHT_PARAM, StorageType.Double);
        }
        public string FamilyName => Family?.Name ?? string.Empty;
        public bool IsActive => Active;
        public void Activate() { Active = true; Touch(null); }

        public override ElementType Duplicate(string name)
        {
            var copy = (FamilySymbol)base.Duplicate(name);
            copy.Family?.SymbolIds.Add(copy.Id);
            return copy;
        }
        internal override void CopyStateTo(Element copy) { ((FamilySymbol)copy).Family = Family; }
    }

    public class FamilyInstance : Element
    {
        internal ElementId SuperComponentId = ElementId.InvalidElementId;
        internal ElementId HostId = ElementId.InvalidElementId;
        internal ElementId FromRoomId = ElementId.InvalidElementId;
        internal ElementId ToRoomId = ElementId.InvalidElementId;

        public FamilySymbol Symbol => Document?.GetElement(TypeId) as FamilySymbol;
        internal override void AddBuiltIns(Document document)
        {
            BuiltIn(BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM, StorageType.ElementId).Set(LevelId);
            BuiltIn(BuiltInParameter.INSTANCE_ELEVATION_PARAM, StorageType.Double);
        }
        public Element SuperComponent => Document?.GetElement(SuperComponentId);
        public Element Host => Document?.GetElement(HostId);
        public ICollection<ElementId> GetSubComponentIds()
            => Document.AllElements.OfType<FamilyInstance>().Where(f => f.SuperComponentId == Id).Select(f => f.Id).ToList();
        public Autodesk.Revit.DB.Architecture.Room FromRoom => Document?.GetElement(FromRoomId) as Autodesk.Revit.DB.Architecture.Room;
        public Autodesk.Revit.DB.Architecture.Room ToRoom => Document?.GetElement(ToRoomId) as Autodesk.Revit.DB.Architecture.Room;
        public XYZ FacingOrientation { get; internal set; } = XYZ.BasisY;

    }

    public class PanelType : ElementType { }

    public class Panel : FamilyInstance
    {
        public PanelType PanelType => Document?.GetElement(TypeId) as PanelType;
        public ElementId GetHostId() => HostId;
    }

    public class Mullion : FamilyInstance { }

    // ---- materials ----

    public class Material : Element
    {
        private Color _color = new Color(127, 127, 127);
        private ElementId _thermalAssetId = ElementId.InvalidElementId;

        public Color Color { get => _color; set { _color = value; Touch(null); } }
        public int Transparency { get; set; }
        /// <summary>
        /// This is a fixed empty string with no setter in this stub; the host's MaterialClass can
        /// be both read and set.
        /// </summary>
        public string MaterialClass { get; } = string.Empty;
        public ElementId ThermalAssetId { get => _thermalAssetId; set { _thermalAssetId = value ?? ElementId.InvalidElementId; Touch(null); } }

        public static ElementId Create(Document document, string name)
        {
            if (!IsNameUnique(document, name)) throw new Autodesk.Revit.Exceptions.ArgumentException("The material name is already in use.");
            return document.AddElement(new Material { Name = name }).Id;
        }

        public static bool IsNameUnique(Document document, string name)
            => !document.AllElements.OfType<Material>().Any(m => string.Equals(m.Name, name, StringComparison.OrdinalIgnoreCase));
    }

    public enum ThermalMaterialType { Undefined = 0, Solid = 1, Liquid = 2, Gas = 3 }

    public enum StructuralBehavior { Isotropic = 0, Orthotropic = 1, TransverseIsotropic = 2 }

    public class ThermalAsset
    {
        /// <summary>
        /// The type argument is ignored here, so the asset does not record solid, liquid or gas;
        /// the host's asset keeps it as its ThermalMaterialType.
        /// </summary>
        public ThermalAsset(string name, ThermalMaterialType type) { Name = name; }
        public string Name { get; set; }
        public StructuralBehavior Behavior { get; set; }
        public double ThermalConductivity { get; set; }
        public double SpecificHeat { get; set; }
        public double Density { get; set; }
        public double Permeability { get; set; }
        internal ThermalAsset Copy() => (ThermalAsset)MemberwiseClone();
    }

    /// <summary>A property set holding a thermal asset; its values are readable as parameters too.</summary>
    public class PropertySetElement : Element
    {
        private ThermalAsset _thermal;

        public static PropertySetElement Create(Document document, ThermalAsset thermalAsset)
        {
            var e = document.AddElement(new PropertySetElement { Name = thermalAsset.Name });
            e.Write(thermalAsset, false);
            return e;
        }

        public ThermalAsset GetThermalAsset()
        {
            if (_thermal == null) return null;
            var a = _thermal.Copy();
            a.ThermalConductivity = get_Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_THERMAL_CONDUCTIVITY).AsDouble();
            a.SpecificHeat = get_Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_SPECIFIC_HEAT).AsDouble();
            a.Density = get_Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_DENSITY).AsDouble();
            return a;
        }

        public void SetThermalAsset(ThermalAsset thermalAsset) => Write(thermalAsset, true);

        private void Write(ThermalAsset asset, bool touch)
        {
            _thermal = asset.Copy();
            BuiltIn(BuiltInParameter.PHY_MATERIAL_PARAM_THERMAL_CONDUCTIVITY, StorageType.Double).Set(asset.ThermalConductivity);
            BuiltIn(BuiltInParameter.PHY_MATERIAL_PARAM_SPECIFIC_HEAT, StorageType.Double).Set(asset.SpecificHeat);
            BuiltIn(BuiltInParameter.PHY_MATERIAL_PARAM_DENSITY, StorageType.Double).Set(asset.Density);
            BuiltIn(BuiltInParameter.PROPERTY_SET_THERMAL_CONDUCTIVITY, StorageType.Double).Set(asset.ThermalConductivity);
            BuiltIn(BuiltInParameter.PROPERTY_SET_THERMAL_SPECIFIC_HEAT_CAPACITY, StorageType.Double).Set(asset.SpecificHeat);
            BuiltIn(BuiltInParameter.PROPERTY_SET_THERMAL_DENSITY, StorageType.Double).Set(asset.Density);
        }
    }

    // ---- project data ----

    public class ProjectInfo : Element
    {
        public string Number { get => BuiltIn(BuiltInParameter.PROJECT_NUMBER, StorageType.String).AsString(); set => BuiltIn(BuiltInParameter.PROJECT_NUMBER, StorageType.String).Set(value); }
        public string Address { get => BuiltIn(BuiltInParameter.PROJECT_ADDRESS, StorageType.String).AsString(); set => BuiltIn(BuiltInParameter.PROJECT_ADDRESS, StorageType.String).Set(value); }
    }

    public class SiteLocation : Element
    {
        private double _latitude, _longitude;
        /// <summary>Radians.</summary>
        public double Latitude { get => _latitude; set { _latitude = value; Touch(null); } }
        /// <summary>Radians.</summary>
        public double Longitude { get => _longitude; set { _longitude = value; Touch(null); } }
        public string PlaceName { get; set; } = string.Empty;
    }

    public class ProjectPosition : APIObject
    {
        public ProjectPosition(double ew, double ns, double elevation, double angle) { EastWest = ew; NorthSouth = ns; Elevation = elevation; Angle = angle; }
        public double EastWest { get; set; }
        public double NorthSouth { get; set; }
        public double Elevation { get; set; }
        /// <summary>Rotation from project north to true north, radians.</summary>
        public double Angle { get; set; }
    }

    public class ProjectLocation : Element
    {
        internal SiteLocation Site;
        internal ProjectPosition Position = new ProjectPosition(0, 0, 0, 0);
        public SiteLocation GetSiteLocation() => Site;
        /// <summary>
        /// The point is ignored in this stub and the one stored position comes back for every
        /// point, while the host gives the position at the point asked for.
        /// </summary>
        public ProjectPosition GetProjectPosition(XYZ point) => new ProjectPosition(Position.EastWest, Position.NorthSouth, Position.Elevation, Position.Angle);
        /// <summary>
        /// The point argument is ignored here too; only the position is stored.
        /// </summary>
        public void SetProjectPosition(XYZ point, ProjectPosition position) { Position = position; Touch(null); }
    }

    public class RevitLinkInstance : Element
    {
        internal Document LinkDocument;
        public Document GetLinkDocument() => LinkDocument;
        /// <summary>
        /// This is always the identity in this stub, whereas the host returns the placement of the
        /// link instance.
        /// </summary>
        public Transform GetTotalTransform() => Transform.Identity;
    }

    public class AreaVolumeSettings : Element
    {
        private bool _computeVolumes;
        public bool ComputeVolumes { get => _computeVolumes; set { _computeVolumes = value; Touch(null); } }
        public static AreaVolumeSettings GetAreaVolumeSettings(Document document) => document.AllElements.OfType<AreaVolumeSettings>().First();
    }

    // ---- spatial elements ----

    public enum SpatialElementBoundaryLocation { Finish = 0, Center = 1 }

    public class SpatialElementBoundaryOptions
    {
        public SpatialElementBoundaryOptions() { }
        public SpatialElementBoundaryLocation SpatialElementBoundaryLocation { get; set; } = SpatialElementBoundaryLocation.Finish;
        public bool StoreFreeBoundaryFaces { get; set; }
    }

    public class SpatialElement : Element
    {
        public override string Name
        {
            get => BuiltIn(BuiltInParameter.ROOM_NAME, StorageType.String).AsString() ?? string.Empty;
            set => BuiltIn(BuiltInParameter.ROOM_NAME, StorageType.String).Set(value);
        }
        public string Number
        {
            get => BuiltIn(BuiltInParameter.ROOM_NUMBER, StorageType.String).AsString() ?? string.Empty;
            set => BuiltIn(BuiltInParameter.ROOM_NUMBER, StorageType.String).Set(value);
        }
        public Level Level => Document?.GetElement(LevelId) as Level;

        internal override void AddBuiltIns(Document document)
        {
            BuiltIn(BuiltInParameter.ROOM_NAME, StorageType.String);
            BuiltIn(BuiltInParameter.ROOM_NUMBER, StorageType.String);
            BuiltIn(BuiltInParameter.ROOM_PHASE_ID, StorageType.ElementId).Set(CreatedPhaseId != ElementId.InvalidElementId ? CreatedPhaseId : document.Phases.get_Item(0).Id);
            BuiltIn(BuiltInParameter.ROOM_DESIGN_HEATING_LOAD_PARAM, StorageType.Double);
            var area = BuiltIn(BuiltInParameter.ROOM_AREA, StorageType.Double);
            area.Set(Area);
            area.ReadOnlyFlag = true;
            var volume = BuiltIn(BuiltInParameter.ROOM_VOLUME, StorageType.Double);
            volume.Set(Volume);
            volume.ReadOnlyFlag = true;
        }

        /// <summary>Internal units (square feet): from the element's solid when it has one, else from its extents.</summary>
        public double Area
        {
            get
            {
                var solid = SolidOf();
                if (solid != null)
                    return solid.Faces.Items.OfType<PlanarFace>().Where(f => f.FaceNormal.Z < -0.999).Sum(f => f.Area);
                return 0.0;
            }
        }

        public double Volume => SolidOf()?.Volume ?? 0.0;


        internal Solid SolidOf()
        {
            var s = ComputeShape().OfType<Solid>().FirstOrDefault();
            if (s != null) return s;
            if (Box != null) { var b = Solid.Box(Box.Min, Box.Max); b.SetOwner(this); return b; }
            return null;
        }
    }

    public class SpatialElementGeometryCalculator
    {
        /// <summary>
        /// The document and the options are ignored, so boundary location and free boundary faces
        /// make no difference here, unlike in the host.
        /// </summary>
        public SpatialElementGeometryCalculator(Document document, SpatialElementBoundaryOptions options) { }
        public SpatialElementGeometryResults CalculateSpatialElementGeometry(SpatialElement spatialElement)
        {
            var solid = spatialElement.SolidOf() ?? throw new Autodesk.Revit.Exceptions.ArgumentException("The spatial element is not bounded.");
            return new SpatialElementGeometryResults(solid);
        }
    }

    public class SpatialElementGeometryResults
    {
        private readonly Solid _solid;
        internal SpatialElementGeometryResults(Solid solid) { _solid = solid; }
        public Solid GetGeometry() => _solid;
    }

    // ---- other elements ----

    public class DirectShape : Element
    {
        public static DirectShape CreateElement(Document document, ElementId categoryId)
        {
            var cat = Category.GetCategory(document, categoryId) ?? throw new Autodesk.Revit.Exceptions.ArgumentException("Not a category of this document.");
            return document.AddElement(new DirectShape { Category = cat, Name = string.Empty });
        }
        public void SetShape(IList<GeometryObject> shape)
        {
            Shape.Clear();
            Shape.AddRange(shape);
            foreach (var s in shape.OfType<Solid>()) s.SetOwner(this);
            Touch(null);
        }
    }

    public class CurveElement : Element
    {
    }

    public class ModelCurve : CurveElement { }

    public class SketchPlane : Element
    {
        /// <summary>
        /// The plane is dropped in this stub, so the new sketch plane keeps no geometry; the host's
        /// sketch plane is built on the given plane.
        /// </summary>
        public static SketchPlane Create(Document document, Plane plane) => document.AddElement(new SketchPlane { Name = string.Empty });
    }

    public class GraphicsStyle : Element
    {
        /// <summary>
        /// This is always null in this stub; in the host it gives the category or subcategory of
        /// the style.
        /// </summary>
        public Category GraphicsStyleCategory { get; }
    }


    public class FillPattern : APIObject
    {
        /// <summary>
        /// This is always false in this stub, while the host reports true for a solid fill pattern.
        /// </summary>
        public bool IsSolidFill { get; }
    }

    public class FillPatternElement : Element
    {
        internal FillPattern Pattern = new FillPattern();
        public FillPattern GetFillPattern() => Pattern;
    }

    public enum ImageTypeSource { Import = 0 }

    public class ImageTypeOptions
    {
        /// <summary>
        /// Only the path is kept; the relative-path flag and the source type are ignored here,
        /// unlike in the host.
        /// </summary>
        public ImageTypeOptions(string path, bool useRelativePath, ImageTypeSource sourceType) { Path = path; }
        public string Path { get; set; }
    }

    public class ImageType : ElementType
    {
        public string Path { get; internal set; }
        public static ImageType Create(Document document, ImageTypeOptions options)
        {
            if (!System.IO.File.Exists(options.Path)) throw new Autodesk.Revit.Exceptions.ArgumentException("The image file does not exist.");
            return document.AddElement(new ImageType { Path = options.Path, Name = System.IO.Path.GetFileName(options.Path) });
        }
    }

    public class TextNoteType : ElementType { }

    public class FilterElement : Element { }

    public class ParameterFilterElement : FilterElement
    {
        internal readonly List<ElementId> CategoryIds = new List<ElementId>();
        internal ElementFilter Filter;
        public ICollection<ElementId> GetCategories() => CategoryIds.ToList();
        public ElementFilter GetElementFilter() => Filter;
    }

    public class SelectionFilterElement : FilterElement
    {
        internal readonly List<ElementId> Ids = new List<ElementId>();
        public ICollection<ElementId> GetElementIds() => Ids.ToList();
    }

    public class AddInId
    {
        /// <summary>
        /// The GUID is ignored in this stub, so instances carry no id; the host's AddInId keeps it.
        /// </summary>
        public AddInId(Guid val) { }
    }
}
