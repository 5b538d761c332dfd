// Stands in for the CAD host's add-in API: analysis display (spatial field results) and the energy analysis model.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB.Analysis
{
    public enum AnalysisDisplayStyleColorSettingsType { GradientColor = 0, SolidColorRanges = 1 }

    public class AnalysisDisplayColorEntry
    {
        public AnalysisDisplayColorEntry(Color color) { Color = color; }
        public AnalysisDisplayColorEntry(Color color, double value) { Color = color; Value = value; IsBound = true; }
        public Color Color { get; set; }
        public double Value { get; set; }
        public bool IsBound { get; }
    }

    public class AnalysisDisplayColorSettings
    {
        private List<AnalysisDisplayColorEntry> _intermediate = new List<AnalysisDisplayColorEntry>();
        public AnalysisDisplayColorSettings() { }
        public AnalysisDisplayColorSettings(AnalysisDisplayColorSettings other)
        {
            ColorSettingsType = other.ColorSettingsType; MaxColor = other.MaxColor; MinColor = other.MinColor; _intermediate = other._intermediate.ToList();
        }
        public AnalysisDisplayStyleColorSettingsType ColorSettingsType { get; set; }
        public Color MaxColor { get; set; } = new Color(255, 0, 0);
        public Color MinColor { get; set; } = new Color(0, 0, 255);
        public IList<AnalysisDisplayColorEntry> GetIntermediateColors() => _intermediate.ToList();
        public void SetIntermediateColors(IList<AnalysisDisplayColorEntry> map) => _intermediate = map.ToList();
    }

    public class AnalysisDisplayColoredSurfaceSettings
    {
        public AnalysisDisplayColoredSurfaceSettings() { }
        public bool ShowGridLines { get; set; }
        public bool ShowContourLines { get; set; }
        public int Transparency { get; set; }
    }

    public class AnalysisDisplayLegendSettings
    {
        public AnalysisDisplayLegendSettings() { }
        public bool ShowLegend { get; set; } = true;
        public bool ShowDataDescription { get; set; } = true;
        public bool ShowDataName { get; set; } = true;
        public bool ShowUnits { get; set; } = true;
        public double Rounding { get; set; }
        public int NumberOfSteps { get; set; } = 10;
        public ElementId TextTypeId { get; set; } = ElementId.InvalidElementId;
        public double Width { get; set; }
        public double ColorRangeHeight { get; set; }
        public double ColorRangeWidth { get; set; }
    }

    public class AnalysisDisplayLegend : Element
    {
        public ElementId TextTypeId { get; set; } = ElementId.InvalidElementId;
    }

    public class AnalysisDisplayStyle : Element
    {
        private AnalysisDisplayColorSettings _colors;
        private AnalysisDisplayColoredSurfaceSettings _surface;
        private AnalysisDisplayLegendSettings _legend;

        public static AnalysisDisplayStyle CreateAnalysisDisplayStyle(Document document, string name, AnalysisDisplayColoredSurfaceSettings coloredSurfaceSettings, AnalysisDisplayColorSettings colorSettings, AnalysisDisplayLegendSettings legendSettings)
        {
            if (!IsNameUnique(document, name, null)) throw new Autodesk.Revit.Exceptions.ArgumentException("The name of the analysis display style is already used.");
            return document.AddElement(new AnalysisDisplayStyle { Name = name, _colors = colorSettings, _surface = coloredSurfaceSettings, _legend = legendSettings });
        }

        public static bool IsNameUnique(Document document, string name, AnalysisDisplayStyle styleToExclude)
            => !document.AllElements.OfType<AnalysisDisplayStyle>().Any(s => s != styleToExclude && s.Name == name);

        public AnalysisDisplayColorSettings GetColorSettings() => _colors == null ? null : new AnalysisDisplayColorSettings(_colors);
        public void SetColorSettings(AnalysisDisplayColorSettings colorSettings) { _colors = colorSettings; Touch(null); }
        public AnalysisDisplayColoredSurfaceSettings GetColoredSurfaceSettings() => _surface;
        public void SetColoredSurfaceSettings(AnalysisDisplayColoredSurfaceSettings coloredSurfaceSettings) { _surface = coloredSurfaceSettings; Touch(null); }
        public AnalysisDisplayLegendSettings GetLegendSettings() => _legend;
        public void SetLegendSettings(AnalysisDisplayLegendSettings legendSettings) { _legend = legendSettings; Touch(null); }
    }

    public class AnalysisResultSchema
    {
        private List<string> _unitNames = new List<string>();
        private List<double> _multipliers = new List<double>();
        public AnalysisResultSchema(string name, string description) { Name = name; Description = description; }
        public string Name { get; set; }
        public string Description { get; set; }
        public ElementId AnalysisDisplayStyleId { get; set; } = ElementId.InvalidElementId;
        public bool IsVisible { get; set; } = true;
        public int CurrentUnits { get; set; }
        public void SetUnits(IList<string> names, IList<double> multipliers)
        {
            if (names.Count != multipliers.Count) throw new Autodesk.Revit.Exceptions.ArgumentException("names and multipliers differ in size.");
            _unitNames = names.ToList(); _multipliers = multipliers.ToList();
        }
        public int GetNumberOfUnits() => _unitNames.Count;
        public string GetUnitsName(int index) => _unitNames[index];
        public double GetUnitsMultiplier(int index) => _multipliers[index];
        internal AnalysisResultSchema Copy() => (AnalysisResultSchema)MemberwiseClone();
    }

    public abstract class FieldDomainPoints
    {
        internal abstract int Count { get; }
    }

    public class FieldDomainPointsByUV : FieldDomainPoints
    {
        internal readonly List<UV> Points;
        public FieldDomainPointsByUV(IList<UV> points) { Points = points.ToList(); }
        internal override int Count => Points.Count;
    }

    public class FieldDomainPointsByXYZ : FieldDomainPoints
    {
        internal readonly List<XYZ> Points;
        public FieldDomainPointsByXYZ(IList<XYZ> points) { Points = points.ToList(); }
        internal override int Count => Points.Count;
    }

    public class ValueAtPoint
    {
        public ValueAtPoint(IList<double> values) { Values = values.ToList(); }
        internal List<double> Values { get; }
        public IList<double> GetValues() => Values.ToList();
    }

    public class FieldValues
    {
        public FieldValues(IList<ValueAtPoint> values) { Values = values.ToList(); }
        internal List<ValueAtPoint> Values { get; }
    }

    /// <summary>The analysis results shown in one view: primitives (a face each) with values at points, per registered result.</summary>
    public class SpatialFieldManager : Element
    {
        internal class Primitive
        {
            public Reference Reference;
            public readonly Dictionary<int, (FieldDomainPoints points, FieldValues values)> Results = new Dictionary<int, (FieldDomainPoints, FieldValues)>();
        }

        private readonly List<AnalysisResultSchema> _schemas = new List<AnalysisResultSchema>();
        internal readonly Dictionary<int, Primitive> Primitives = new Dictionary<int, Primitive>();
        private List<string> _measurementNames = new List<string>();
        private int _nextPrimitive;
        private AnalysisDisplayLegend _legend;

        public int NumberOfMeasurements { get; private set; }
        public ElementId ViewId => OwnerViewId;

        public static SpatialFieldManager GetSpatialFieldManager(View view)
            => view.Document.FieldManagers.TryGetValue(view.Id.Value, out var m) && m.IsValidObject ? m : null;

        public static SpatialFieldManager CreateSpatialFieldManager(View view, int numberOfMeasurements)
        {
            if (GetSpatialFieldManager(view) != null) throw new Autodesk.Revit.Exceptions.ArgumentException("The view already has a spatial field manager.");
            var m = view.Document.AddElement(new SpatialFieldManager { NumberOfMeasurements = numberOfMeasurements, OwnerViewId = view.Id, Name = string.Empty });
            view.Document.FieldManagers[view.Id.Value] = m;
            return m;
        }

        public int RegisterResult(AnalysisResultSchema resultSchema)
        {
            if (_schemas.Any(s => s != null && s.Name == resultSchema.Name)) throw new Autodesk.Revit.Exceptions.ArgumentException("A result schema of that name is already registered.");
            _schemas.Add(resultSchema.Copy());
            return _schemas.Count - 1;
        }
        public IList<int> GetRegisteredResults() => Enumerable.Range(0, _schemas.Count).Where(i => _schemas[i] != null).ToList();
        public AnalysisResultSchema GetResultSchema(int idx) => _schemas[idx].Copy();
        public void SetResultSchema(int idx, AnalysisResultSchema resultSchema) { _schemas[idx] = resultSchema.Copy(); Touch(null); }
        public bool IsResultSchemaNameUnique(string name, int resultIndexToSkip) => !_schemas.Where((s, i) => i != resultIndexToSkip && s != null).Any(s => s.Name == name);

        public void SetMeasurementNames(IList<string> names)
        {
            if (names.Count != NumberOfMeasurements) throw new Autodesk.Revit.Exceptions.ArgumentException("One name per measurement is needed.");
            _measurementNames = names.ToList();
        }
        public IList<string> GetMeasurementNames() => _measurementNames.ToList();

        public int AddSpatialFieldPrimitive() => AddSpatialFieldPrimitive(null);
        public int AddSpatialFieldPrimitive(Reference reference)
        {
            var idx = _nextPrimitive++;
            Primitives[idx] = new Primitive { Reference = reference };
            return idx;
        }
        public void RemoveSpatialFieldPrimitive(int idx) { Primitives.Remove(idx); Touch(null); }
        public void Clear() { Primitives.Clear(); Touch(null); }

        public void UpdateSpatialFieldPrimitive(int idx, FieldDomainPoints fieldDomainPoints, FieldValues fieldValues, int resultIndex)
        {
            if (!Primitives.TryGetValue(idx, out var p)) throw new Autodesk.Revit.Exceptions.ArgumentException("No spatial field primitive of that index.");
            if (resultIndex < 0 || resultIndex >= _schemas.Count || _schemas[resultIndex] == null) throw new Autodesk.Revit.Exceptions.ArgumentException("The result index is not registered.");
            if (fieldDomainPoints.Count != fieldValues.Values.Count) throw new Autodesk.Revit.Exceptions.ArgumentException("Points and values differ in count.");
            if (fieldValues.Values.Any(v => v.Values.Count != NumberOfMeasurements)) throw new Autodesk.Revit.Exceptions.ArgumentException("Each point needs one value per measurement.");
            p.Results[resultIndex] = (fieldDomainPoints, fieldValues);
            Touch(null);
        }

        public AnalysisDisplayLegend GetLegend()
        {
            if (_legend == null || !_legend.IsValidObject) _legend = Document.AddElement(new AnalysisDisplayLegend { OwnerViewId = OwnerViewId, Name = string.Empty });
            return _legend;
        }
    }

    // ---- energy analysis ----

    public enum AnalysisMode { ConceptualMasses = 0, BuildingElements = 1, ConceptualMassesAndBuildingElements = 2, RoomsOrSpaces = 3 }
    public enum EnergyModelType { SpatialElement = 0, BuildingElement = 1 }
    public enum EnergyAnalysisDetailModelTier { NotComputed = 0, FirstLevelBoundaries = 1, SecondLevelBoundaries = 2, Final = 3 }
    public enum gbXMLExportComplexity { Simple = 0, Complex = 1, SimpleWithShadingSurfaces = 2, ComplexWithShadingSurfaces = 3, ComplexWithMullionsAndShadingSurfaces = 4 }
    public enum gbXMLExportBuildingEnvelope { UseFunctionParameter = 0, IdentifyExteriorElements = 1 }
    public enum gbXMLSurfaceType { Shade = 0, Air, ExteriorWall, InteriorWall, InteriorFloor, Ceiling, UndergroundCeiling, UndergroundWall, UndergroundSlab, RaisedFloor, SlabOnGrade, Roof, FreestandingColumn, EmbeddedColumn, NoOfSurfaceTypes }
    public enum gbXMLOpeningType { FixedWindow = 0, OperableWindow, FixedSkylight, OperableSkylight, SlidingDoor, NonSlidingDoor, Air }
    public enum gbXMLBuildingType
    {
        AutomotiveFacility, ConventionCenter, Courthouse, DiningBarLoungeOrLeisure, DiningCafeteriaFastFood, DiningFamily, Dormitory, ExerciseCenter, FireStation, Gymnasium, HospitalOrHealthcare, Hotel, Library, Manufacturing, Motel, MotionPictureTheatre, MultiFamily, Museum, Office, ParkingGarage, Penitentiary, PerformingArtsTheater, PoliceStation, PostOffice, ReligiousBuilding, Retail, SchoolOrUniversity, SportsArena, TownHall, Transportation, Warehouse, Workshop, NoOfBuildingTypes, SingleFamily
    }

    public class EnergyDataSettings : Element
    {
        public AnalysisMode AnalysisType { get; set; } = AnalysisMode.RoomsOrSpaces;
        public ElementId ExportCategory { get; set; } = ElementId.InvalidElementId;
        public ElementId ProjectPhase { get; set; } = ElementId.InvalidElementId;
        public gbXMLExportComplexity ExportComplexity { get; set; } = gbXMLExportComplexity.Simple;
        public gbXMLExportBuildingEnvelope BuildingEnvelopeDeterminationMethod { get; set; } = gbXMLExportBuildingEnvelope.UseFunctionParameter;
        public gbXMLBuildingType BuildingType { get; set; } = gbXMLBuildingType.Office;
        public double SliverSpaceTolerance { get; set; } = 1.0;
        public bool IncludeThermalProperties { get; set; }
        public static EnergyDataSettings GetFromDocument(Document document) => document.AllElements.OfType<EnergyDataSettings>().First();
    }

    public class EnergyAnalysisDetailModelOptions
    {
        public EnergyAnalysisDetailModelOptions() { }
        public EnergyAnalysisDetailModelTier Tier { get; set; } = EnergyAnalysisDetailModelTier.Final;
        public EnergyModelType EnergyModelType { get; set; } = EnergyModelType.SpatialElement;
        public bool ExportMullions { get; set; } = true;
        public bool IncludeShadingSurfaces { get; set; }
        public bool SimplifyCurtainSystems { get; set; }
    }

    public class Polyloop
    {
        private readonly List<XYZ> _points;
        internal Polyloop(IEnumerable<XYZ> points) { _points = points.ToList(); }
        public IList<XYZ> GetPoints() => _points.ToList();
        public int NumberOfPoints => _points.Count;
        public XYZ GetCenter() => _points.Aggregate(XYZ.Zero, (a, p) => a + p) / Math.Max(1, _points.Count);
        public XYZ GetNormal() => new PlanarFace(_points).FaceNormal;
        public double CalculatePerimeter()
        {
            double s = 0;
            for (int i = 0; i < _points.Count; i++) s += _points[i].DistanceTo(_points[(i + 1) % _points.Count]);
            return s;
        }
        public double CalculateArea() => new PlanarFace(_points).Area;
    }

    public class EnergyAnalysisSpace : Element
    {
        internal ElementId SpatialElementId = ElementId.InvalidElementId;
        public string CADObjectUniqueId { get; internal set; } = string.Empty;
        public string SpaceName { get; internal set; } = string.Empty;
        public string ComposedName => SpaceName;
        public double Area { get; internal set; }
        public double AnalyticalVolume { get; internal set; }
        public ElementId GetSpatialElementId() => SpatialElementId;
        public IList<EnergyAnalysisSurface> GetAnalyticalSurfaces()
            => Document.AllElements.OfType<EnergyAnalysisSurface>().Where(s => s.SpaceId == Id || s.AdjacentSpaceId == Id).ToList();
    }

    public class EnergyAnalysisSurface : Element
    {
        internal ElementId SpaceId = ElementId.InvalidElementId;
        internal ElementId AdjacentSpaceId = ElementId.InvalidElementId;
        internal Polyloop Loop;
        public string CADObjectUniqueId { get; internal set; } = string.Empty;
        public string CADLinkUniqueId { get; internal set; } = string.Empty;
        public string OriginatingElementDescription { get; internal set; } = string.Empty;
        public gbXMLSurfaceType SurfaceType { get; internal set; }
        public XYZ Normal { get; internal set; } = XYZ.BasisZ;
        public XYZ Corner { get; internal set; } = XYZ.Zero;
        public double Width { get; internal set; }
        public double Height { get; internal set; }
        public double Tilt { get; internal set; }
        public double Azimuth { get; internal set; }
        public string SurfaceName => Name;
        public EnergyAnalysisSpace GetAnalyticalSpace() => Document.GetElement(SpaceId) as EnergyAnalysisSpace;
        public EnergyAnalysisSpace GetAdjacentAnalyticalSpace() => Document.GetElement(AdjacentSpaceId) as EnergyAnalysisSpace;
        public IList<Polyloop> GetPolyloops() => Loop == null ? new List<Polyloop>() : new List<Polyloop> { Loop };
        public IList<EnergyAnalysisOpening> GetAnalyticalOpenings()
            => Document.AllElements.OfType<EnergyAnalysisOpening>().Where(o => o.SurfaceId == Id).ToList();
    }

    public class EnergyAnalysisOpening : Element
    {
        internal ElementId SurfaceId = ElementId.InvalidElementId;
        public string CADObjectUniqueId { get; internal set; } = string.Empty;
        public string CADLinkUniqueId { get; internal set; } = string.Empty;
        public gbXMLOpeningType OpeningType { get; internal set; }
        public string OpeningName => Name;
        public EnergyAnalysisSurface GetAnalyticalSurface() => Document.GetElement(SurfaceId) as EnergyAnalysisSurface;
    }

    /// <summary>
    /// The energy model: one analytical space per room (or space), one analytical surface per planar face of the walls,
    /// floors, roofs and ceilings that a space's extents touch, one opening per window or door hosted by such an element.
    /// No geometry engine: it works on the planar faces and boxes the elements carry.
    /// </summary>
    public class EnergyAnalysisDetailModel : Element
    {
        public static EnergyAnalysisDetailModel GetMainEnergyAnalysisDetailModel(Document document)
            => document.AllElements.OfType<EnergyAnalysisDetailModel>().FirstOrDefault();

        public static EnergyAnalysisDetailModel Create(Document document, EnergyAnalysisDetailModelOptions options)
        {
            var old = GetMainEnergyAnalysisDetailModel(document);
            if (old != null) old.Destroy();
            var model = document.AddElement(new EnergyAnalysisDetailModel { Name = "Energy Analysis Model" });
            var settings = EnergyDataSettings.GetFromDocument(document);
            var spatialType = options.EnergyModelType == EnergyModelType.SpatialElement && settings.ExportCategory == new ElementId(BuiltInCategory.OST_MEPSpaces)
                ? typeof(Autodesk.Revit.DB.Mechanical.Space) : typeof(Autodesk.Revit.DB.Architecture.Room);
            var spaces = new List<(EnergyAnalysisSpace space, BoundingBoxXYZ box)>();
            foreach (SpatialElement se in document.AllElements.Where(e => spatialType.IsInstanceOfType(e)).Cast<SpatialElement>().ToList())
            {
                var solid = se.SolidOf();
                if (solid == null) continue;
                var space = document.AddElement(new EnergyAnalysisSpace
                {
                    Name = se.Name, SpaceName = se.Name, CADObjectUniqueId = se.UniqueId, SpatialElementId = se.Id,
                    Area = se.Area, AnalyticalVolume = solid.Volume, OwnerViewId = ElementId.InvalidElementId
                });
                spaces.Add((space, solid.GetBoundingBox()));
            }

            var hosts = document.AllElements.Where(e => e is Wall || e is Floor || e is RoofBase || e is Ceiling).ToList();
            int n = 0;
            foreach (var host in hosts)
            {
                foreach (var face in GeometryUtil.Faces(host.ComputeShape()).OfType<PlanarFace>())
                {
                    var center = face.Outline.Aggregate(XYZ.Zero, (a, p) => a + p) / face.Outline.Count;
                    var touching = spaces.Where(s => Grow(s.box, 1.0).Contains(center)).Select(s => s.space).ToList();
                    if (touching.Count == 0) continue;
                    var type = SurfaceTypeOf(host, face, touching.Count);
                    var bb = BoundingBoxXYZ.Around(face.Outline);
                    var surface = document.AddElement(new EnergyAnalysisSurface
                    {
                        Name = "Surface " + (++n),
                        CADObjectUniqueId = host.UniqueId,
                        OriginatingElementDescription = host.Category?.Name ?? string.Empty,
                        SurfaceType = type,
                        Normal = face.FaceNormal,
                        Corner = bb.Min,
                        Loop = new Polyloop(face.Outline),
                        SpaceId = touching[0].Id,
                        AdjacentSpaceId = touching.Count > 1 ? touching[1].Id : ElementId.InvalidElementId,
                        Width = Math.Sqrt((bb.Max.X - bb.Min.X) * (bb.Max.X - bb.Min.X) + (bb.Max.Y - bb.Min.Y) * (bb.Max.Y - bb.Min.Y)),
                        Height = bb.Max.Z - bb.Min.Z,
                        Tilt = Math.Acos(Math.Max(-1, Math.Min(1, face.FaceNormal.Z))),
                        Azimuth = Math.Atan2(face.FaceNormal.X, face.FaceNormal.Y)
                    });
                    foreach (FamilyInstance insert in document.AllElements.OfType<FamilyInstance>().Where(f => f.HostId == host.Id))
                    {
                        var cat = insert.Category?.BuiltInCategory;
                        if (cat != BuiltInCategory.OST_Windows && cat != BuiltInCategory.OST_Doors) continue;
                        document.AddElement(new EnergyAnalysisOpening
                        {
                            Name = insert.Name, CADObjectUniqueId = insert.UniqueId, SurfaceId = surface.Id,
                            OpeningType = cat == BuiltInCategory.OST_Doors ? gbXMLOpeningType.NonSlidingDoor : gbXMLOpeningType.FixedWindow
                        });
                    }
                }
            }
            return model;
        }

        private static BoundingBoxXYZ Grow(BoundingBoxXYZ b, double d) => new BoundingBoxXYZ { Min = b.Min - new XYZ(d, d, d), Max = b.Max + new XYZ(d, d, d) };

        private static gbXMLSurfaceType SurfaceTypeOf(Element host, PlanarFace face, int spaceCount)
        {
            bool interior = spaceCount > 1;
            switch (host)
            {
                case Wall _: return interior ? gbXMLSurfaceType.InteriorWall : gbXMLSurfaceType.ExteriorWall;
                case RoofBase _: return gbXMLSurfaceType.Roof;
                case Ceiling _: return gbXMLSurfaceType.Ceiling;
                default:
                    if (interior) return gbXMLSurfaceType.InteriorFloor;
                    var level = host.Document.GetElement(host.LevelId) as Level;
                    return level != null && level.Elevation > 0.5 ? gbXMLSurfaceType.RaisedFloor : gbXMLSurfaceType.SlabOnGrade;
            }
        }

        private void Destroy()
        {
            var doomed = Document.AllElements.Where(e => e is EnergyAnalysisSpace || e is EnergyAnalysisSurface || e is EnergyAnalysisOpening).Select(e => e.Id).ToList();
            doomed.Add(Id);
            Document.Delete(doomed);
        }

        public IList<EnergyAnalysisSpace> GetAnalyticalSpaces() => Document.AllElements.OfType<EnergyAnalysisSpace>().ToList();
        public IList<EnergyAnalysisSurface> GetAnalyticalSurfaces() => Document.AllElements.OfType<EnergyAnalysisSurface>().ToList();
        public IList<EnergyAnalysisOpening> GetAnalyticalOpenings() => Document.AllElements.OfType<EnergyAnalysisOpening>().ToList();
        public IList<EnergyAnalysisSurface> GetAnalyticalShadingSurfaces() => new List<EnergyAnalysisSurface>();
    }
}
