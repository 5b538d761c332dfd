// Stands in for the CAD host's add-in API: analysis display (spatial field results) and the energy analysis model.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB.Analysis
{
    /// <summary>
    /// Keeps analysis display styles, result schemas and per-view spatial field results as plain
    /// objects, and builds a box-based energy model from rooms or spaces and the walls, floors,
    /// roofs and ceilings facing them.
    /// </summary>
    public enum AnalysisDisplayStyleColorSettingsType { GradientColor = 0, SolidColorRanges = 1 }

    public class AnalysisDisplayColorEntry
    {
        public AnalysisDisplayColorEntry(Color color, double value) { Color = color; Value = value; }
        public Color Color { get; set; }
        public double Value { get; set; }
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
    }

    public class AnalysisDisplayLegendSettings
    {
        public AnalysisDisplayLegendSettings() { }
        public bool ShowLegend { get; set; } = true;
        public bool ShowDataDescription { get; set; } = true;
        public double Rounding { get; set; }
        public int NumberOfSteps { get; set; } = 10;
        public ElementId TextTypeId { get; set; } = ElementId.InvalidElementId;
    }

    public class AnalysisDisplayLegend : Element
    {
    }

    public class AnalysisDisplayStyle : Element
    {
        private AnalysisDisplayColorSettings _colors;

        /// <summary>
        /// The coloured-surface and legend settings are dropped in this stub, and only the name and
        /// colour settings are kept; the host API stores all three with the new style.
        /// </summary>
        public static AnalysisDisplayStyle CreateAnalysisDisplayStyle(Document document, string name, AnalysisDisplayColoredSurfaceSettings coloredSurfaceSettings, AnalysisDisplayColorSettings colorSettings, AnalysisDisplayLegendSettings legendSettings)
        {
            if (!IsNameUnique(document, name, null)) throw new Autodesk.Revit.Exceptions.ArgumentException("The name of the analysis display style is already used.");
            return document.AddElement(new AnalysisDisplayStyle { Name = name, _colors = colorSettings });
        }

        public static bool IsNameUnique(Document document, string name, AnalysisDisplayStyle styleToExclude)
            => !document.AllElements.OfType<AnalysisDisplayStyle>().Any(s => s != styleToExclude && s.Name == name);

        public AnalysisDisplayColorSettings GetColorSettings() => _colors == null ? null : new AnalysisDisplayColorSettings(_colors);
        public void SetColorSettings(AnalysisDisplayColorSettings colorSettings) { _colors = colorSettings; Touch(null); }
        /// <summary>
        /// The argument is ignored in this stub, which only marks the style changed; the host API
        /// stores the given coloured-surface settings on the style.
        /// </summary>
        public void SetColoredSurfaceSettings(AnalysisDisplayColoredSurfaceSettings coloredSurfaceSettings) { Touch(null); }
        /// <summary>
        /// The argument is ignored in this stub, which only marks the style changed; the host API
        /// stores the given legend settings on the style.
        /// </summary>
        public void SetLegendSettings(AnalysisDisplayLegendSettings legendSettings) { Touch(null); }
    }

    public class AnalysisResultSchema
    {
        public AnalysisResultSchema(string name, string description) { Name = name; Description = description; }
        public string Name { get; set; }
        public string Description { get; set; }
        public ElementId AnalysisDisplayStyleId { get; set; } = ElementId.InvalidElementId;
        public bool IsVisible { get; set; } = true;
        /// <summary>
        /// Only the list sizes are checked in this stub, and the unit names and multipliers are
        /// then discarded; the host API stores them on the schema.
        /// </summary>
        public void SetUnits(IList<string> names, IList<double> multipliers)
        {
            if (names.Count != multipliers.Count) throw new Autodesk.Revit.Exceptions.ArgumentException("names and multipliers differ in size.");
        }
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

    public class ValueAtPoint
    {
        public ValueAtPoint(IList<double> values) { Values = values.ToList(); }
        internal List<double> Values { get; }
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
            public readonly Dictionary<int, (FieldDomainPoints points, FieldValues values)> Results = new Dictionary<int, (FieldDomainPoints, FieldValues)>();
        }

        private readonly List<AnalysisResultSchema> _schemas = new List<AnalysisResultSchema>();
        internal readonly Dictionary<int, Primitive> Primitives = new Dictionary<int, Primitive>();
        private int _nextPrimitive;
        private AnalysisDisplayLegend _legend;

        public int NumberOfMeasurements { get; private set; }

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

        /// <summary>
        /// Only the count is checked in this stub, and the names are not kept; the host API stores
        /// them as the measurement names of the manager.
        /// </summary>
        public void SetMeasurementNames(IList<string> names)
        {
            if (names.Count != NumberOfMeasurements) throw new Autodesk.Revit.Exceptions.ArgumentException("One name per measurement is needed.");
        }

        /// <summary>
        /// The reference is ignored in this stub: each call only hands out the next index with an
        /// empty primitive, while the host API ties the new primitive to the referenced face or
        /// element.
        /// </summary>
        public int AddSpatialFieldPrimitive(Reference reference)
        {
            var idx = _nextPrimitive++;
            Primitives[idx] = new Primitive();
            return idx;
        }
        public void RemoveSpatialFieldPrimitive(int idx) { Primitives.Remove(idx); Touch(null); }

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

    public enum AnalysisMode { RoomsOrSpaces = 3 }
    public enum EnergyModelType { SpatialElement = 0 }
    public enum EnergyAnalysisDetailModelTier { Final = 3 }
    public enum gbXMLExportComplexity { Simple = 0, Complex = 1 }
    public enum gbXMLExportBuildingEnvelope { UseFunctionParameter = 0, IdentifyInteriorElements = 1 }
    public enum gbXMLSurfaceType { Shade = 0, Air, ExteriorWall, InteriorWall, InteriorFloor, Ceiling, UndergroundCeiling, UndergroundWall, UndergroundSlab, RaisedFloor, SlabOnGrade, Roof }
    public static class EnergyAnalysisSurfaceType
    {
        public const gbXMLSurfaceType InteriorWall = gbXMLSurfaceType.InteriorWall;
    }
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
        public gbXMLExportBuildingEnvelope gbXMLBuildingEnvelope { get; set; } = gbXMLExportBuildingEnvelope.UseFunctionParameter;
        public gbXMLExportBuildingEnvelope BuildingEnvelopeSelectType { get => gbXMLBuildingEnvelope; set => gbXMLBuildingEnvelope = value; }
        public gbXMLBuildingType BuildingType { get; } = gbXMLBuildingType.Office;
        public ElementId ViewId { get; set; } = ElementId.InvalidElementId;
        /// <summary>The category (rooms or spaces) whose boundaries the energy model follows: the export category.</summary>
        public ElementId GetSpatialElementBoundaryLevelCategory() => ExportCategory;
        public void SetSpatialElementBoundaryLevelCategory(ElementId categoryId) => ExportCategory = categoryId;
        public static EnergyDataSettings GetFromDocument(Document document) => document.AllElements.OfType<EnergyDataSettings>().FirstOrDefault();
    }

    public class EnergyAnalysisDetailModelOptions
    {
        public EnergyAnalysisDetailModelOptions() { }
        public EnergyAnalysisDetailModelTier Tier { get; set; } = EnergyAnalysisDetailModelTier.Final;
        public EnergyModelType EnergyModelType { get; set; } = EnergyModelType.SpatialElement;
        public bool ExportMullions { get; set; } = true;
        public bool IncludeShadingSurfaces { get; set; }
    }

    public class Polyloop
    {
        private readonly List<XYZ> _points;
        internal Polyloop(IEnumerable<XYZ> points) { _points = points.ToList(); }
        public IList<XYZ> GetPoints() => _points.ToList();
        public XYZ GetCenter() => _points.Aggregate(XYZ.Zero, (a, p) => a + p) / Math.Max(1, _points.Count);
        public double CalculatePerimeter()
        {
            double s = 0;
            for (int i = 0; i < _points.Count; i++) s += _points[i].DistanceTo(_points[(i + 1) % _points.Count]);
            return s;
        }
    }

    public class EnergyAnalysisSpace : Element
    {
        public string CADObjectUniqueId { get; internal set; } = string.Empty;
        public string SpaceName { get; internal set; } = string.Empty;
        public double Area { get; internal set; }
        public double AnalyticalVolume { get; internal set; }
    }

    public class EnergyAnalysisSurface : Element
    {
        internal ElementId SpaceId = ElementId.InvalidElementId;
        internal ElementId AdjacentSpaceId = ElementId.InvalidElementId;
        internal Polyloop Loop;
        public string CADObjectUniqueId { get; internal set; } = string.Empty;
        public string CADLinkUniqueId { get; } = string.Empty;
        public string OriginatingElementDescription { get; internal set; } = string.Empty;
        public gbXMLSurfaceType SurfaceType { get; internal set; }
        public XYZ Normal { get; internal set; } = XYZ.BasisZ;
        public double Width { get; internal set; }
        public double Height { get; internal set; }
        public EnergyAnalysisSpace GetAnalyticalSpace() => Document.GetElement(SpaceId) as EnergyAnalysisSpace;
        public EnergyAnalysisSpace GetAdjacentAnalyticalSpace() => Document.GetElement(AdjacentSpaceId) as EnergyAnalysisSpace;
        public IList<Polyloop> GetPolyloops() => Loop == null ? new List<Polyloop>() : new List<Polyloop> { Loop };
    }

    public class EnergyAnalysisOpening : Element
    {
        public string CADObjectUniqueId { get; internal set; } = string.Empty;
    }

    /// <summary>
    /// The energy model: one analytical space per room (or space); the side faces of walls, floors, roofs and ceilings cut
    /// to the spaces in front of them, one surface per piece (two pieces facing each other over one spot make one interior
    /// surface); one opening per window or door on such a surface. No geometry engine: planar faces and space boxes only.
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
                    Name = se.Name, SpaceName = se.Name, CADObjectUniqueId = se.UniqueId,
                    Area = se.Area, AnalyticalVolume = solid.Volume, OwnerViewId = ElementId.InvalidElementId
                });
                // The space's own parameters the host schedules (ids as the host numbers them): its room's number and
                // name, the room across (none for a room space) and its level.
                space.BuiltIn((BuiltInParameter)(-1114825), StorageType.String).Set(se.Number ?? string.Empty);
                space.BuiltIn((BuiltInParameter)(-1114820), StorageType.String).Set(se.Name);
                space.BuiltIn((BuiltInParameter)(-1114821), StorageType.String).Set(string.Empty);
                space.BuiltIn((BuiltInParameter)(-1114817), StorageType.String).Set((document.GetElement(se.LevelId) as Level)?.Name ?? string.Empty);
                spaces.Add((space, solid.GetBoundingBox()));
            }

            var hosts = document.AllElements.Where(e => e is Wall || e is Floor || e is RoofBase || e is Ceiling).ToList();
            var inserts = document.AllElements.OfType<FamilyInstance>().ToList();
            int n = 0;
            foreach (var host in hosts)
            {
                var faces = GeometryUtil.Faces(host.ComputeShape()).OfType<PlanarFace>().ToList();
                if (faces.Count == 0) continue;
                bool isWall = host is Wall;
                var sides = isWall
                    ? faces.Where(f => Math.Abs(f.FaceNormal.Z) < 0.1).ToList()
                    : faces.Where(f => Math.Abs(f.FaceNormal.Z) > 0.9).ToList();
                if (sides.Count == 0) continue;
                var biggest = sides.Max(f => f.Area);
                sides = sides.Where(f => f.Area >= 0.25 * biggest).ToList();
                var hostPts = faces.SelectMany(f => f.Outline).ToList();

                // Each side face, cut to each space in front of it.
                var pieces = new List<(PlanarFace face, EnergyAnalysisSpace space, List<XYZ> poly)>();
                foreach (var f in sides)
                {
                    var dots = hostPts.Select(p => p.DotProduct(f.FaceNormal)).ToList();
                    var thickness = dots.Max() - dots.Min() + 0.1;
                    foreach (var (space, box) in spaces)
                    {
                        var center = (box.Min + box.Max) / 2;
                        if ((center - f.Origin).DotProduct(f.FaceNormal) <= 0) continue;
                        var g = new XYZ(Math.Abs(f.FaceNormal.X) > 0.5 ? thickness : 0.01, Math.Abs(f.FaceNormal.Y) > 0.5 ? thickness : 0.01, Math.Abs(f.FaceNormal.Z) > 0.5 ? thickness : 0.01);
                        var poly = ClipToBox(f.Outline, box.Min - g, box.Max + g);
                        if (poly.Count >= 3 && new PlanarFace(poly).Area > 0.01) pieces.Add((f, space, poly));
                    }
                }

                // Pieces on opposite faces over the same spot bound two spaces: one interior surface.
                var used = new HashSet<int>();
                for (int i = 0; i < pieces.Count; i++)
                {
                    if (used.Contains(i)) continue;
                    var a = pieces[i];
                    var ca = Center(a.poly);
                    int match = -1;
                    for (int j = i + 1; j < pieces.Count && match < 0; j++)
                    {
                        var b = pieces[j];
                        if (used.Contains(j) || b.space == a.space || b.face.FaceNormal.DotProduct(a.face.FaceNormal) > -0.9) continue;
                        var d = Center(b.poly) - ca;
                        if ((d - a.face.FaceNormal * d.DotProduct(a.face.FaceNormal)).GetLength() < 0.5) match = j;
                    }
                    used.Add(i);
                    if (match >= 0) used.Add(match);
                    var type = SurfaceTypeOf(host, a.face, match >= 0);
                    var bb = BoundingBoxXYZ.Around(a.poly);
                    var surface = document.AddElement(new EnergyAnalysisSurface
                    {
                        Name = "Surface " + (++n),
                        CADObjectUniqueId = host.UniqueId,
                        OriginatingElementDescription = host.Category?.Name ?? string.Empty,
                        SurfaceType = type,
                        Normal = a.face.FaceNormal.Negate(),
                        Loop = new Polyloop(a.poly),
                        SpaceId = a.space.Id,
                        AdjacentSpaceId = match >= 0 ? pieces[match].space.Id : ElementId.InvalidElementId,
                        Width = Math.Sqrt((bb.Max.X - bb.Min.X) * (bb.Max.X - bb.Min.X) + (bb.Max.Y - bb.Min.Y) * (bb.Max.Y - bb.Min.Y)),
                        Height = bb.Max.Z - bb.Min.Z
                    });
                    // The surface's own scheduled sizes: area, volume (none for a surface) and perimeter.
                    surface.BuiltIn((BuiltInParameter)(-1114246), StorageType.Double).Set(new PlanarFace(a.poly).Area);
                    surface.BuiltIn((BuiltInParameter)(-1114400), StorageType.Double).Set(0.0);
                    surface.BuiltIn((BuiltInParameter)(-1114247), StorageType.Double).Set(a.poly.Select((p, k) => p.DistanceTo(a.poly[(k + 1) % a.poly.Count])).Sum());
                    var grown = new BoundingBoxXYZ { Min = bb.Min - new XYZ(1, 1, 1), Max = bb.Max + new XYZ(1, 1, 1) };
                    foreach (var insert in inserts.Where(f => f.HostId == host.Id && f.Location is LocationPoint lp && grown.Contains(lp.Point)).ToList())
                    {
                        var cat = insert.Category?.BuiltInCategory;
                        if (cat != BuiltInCategory.OST_Windows && cat != BuiltInCategory.OST_Doors) continue;
                        inserts.Remove(insert);
                        document.AddElement(new EnergyAnalysisOpening
                        {
                            Name = insert.Name, CADObjectUniqueId = insert.UniqueId
                        });
                    }
                }
            }
            return model;
        }

        private static gbXMLSurfaceType SurfaceTypeOf(Element host, PlanarFace face, bool interior)
        {
            switch (host)
            {
                case Wall _: return interior ? gbXMLSurfaceType.InteriorWall : gbXMLSurfaceType.ExteriorWall;
                case RoofBase _: return interior ? gbXMLSurfaceType.Ceiling : gbXMLSurfaceType.Roof;
                case Ceiling _: return gbXMLSurfaceType.Ceiling;
                default:
                    if (interior) return gbXMLSurfaceType.InteriorFloor;
                    if (face.FaceNormal.Z < 0) return gbXMLSurfaceType.Roof; // a floor with a space below only
                    var level = host.Document.GetElement(host.LevelId) as Level;
                    return level != null && level.Elevation > 0.5 ? gbXMLSurfaceType.RaisedFloor : gbXMLSurfaceType.SlabOnGrade;
            }
        }

        private static XYZ Center(List<XYZ> poly) => poly.Aggregate(XYZ.Zero, (a, p) => a + p) / poly.Count;

        /// <summary>Cuts a planar polygon to an axis-aligned box (one half-space after another).</summary>
        private static List<XYZ> ClipToBox(IEnumerable<XYZ> polygon, XYZ min, XYZ max)
        {
            var poly = polygon.ToList();
            for (int axis = 0; axis < 3 && poly.Count > 0; axis++)
            {
                poly = ClipHalf(poly, axis, min[axis], true);
                poly = ClipHalf(poly, axis, max[axis], false);
            }
            return poly;
        }

        private static List<XYZ> ClipHalf(List<XYZ> poly, int axis, double bound, bool keepAbove)
        {
            bool Inside(XYZ p) => keepAbove ? p[axis] >= bound : p[axis] <= bound;
            var result = new List<XYZ>();
            for (int i = 0; i < poly.Count; i++)
            {
                var a = poly[i]; var b = poly[(i + 1) % poly.Count];
                bool ia = Inside(a), ib = Inside(b);
                if (ia) result.Add(a);
                if (ia != ib)
                {
                    var t = (bound - a[axis]) / (b[axis] - a[axis]);
                    result.Add(a + (b - a) * t);
                }
            }
            return result;
        }

        private void Destroy()
        {
            var doomed = Document.AllElements.Where(e => e is EnergyAnalysisSpace || e is EnergyAnalysisSurface || e is EnergyAnalysisOpening).Select(e => e.Id).ToList();
            doomed.Add(Id);
            Document.Delete(doomed);
        }

        public IList<EnergyAnalysisSpace> GetAnalyticalSpaces() => Document.AllElements.OfType<EnergyAnalysisSpace>().ToList();
    }
}
