// Stands in for the CAD host's add-in API: the host's model files, in a plain line format of the stand-in's own
// (one element per line, "kind key=value ...", lengths in metres, angles in degrees), so that a model can be written by hand.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;

namespace CadHost
{
    /// <summary>
    /// Reads a model file into a document. Lines:
    /// <code>
    /// project   name=.. latitude=48.85 longitude=2.35 angle=0 number=.. address=..
    /// level     id=L1 name="Level 1" elevation=0
    /// material  id=M1 name=Concrete color=128,128,128 transparency=0 conductivity=1.75 density=2400 specificheat=880
    /// walltype  id=WT1 name="Wall 20" layers=M1:0.2,M2:0.1 [kind=curtain]      (also floortype, rooftype, ceilingtype)
    /// wall      id=W1 type=WT1 level=L1 from=0,0 to=10,0 height=3
    /// floor     id=F1 type=FT1 level=L1 outline=0,0;10,0;10,8;0,8 thickness=0.2  (also roof, ceiling; roof/ceiling sit at offset=)
    /// room      id=R1 name=Living number=1 level=L1 min=0,0,0 max=10,8,3           (also space, with room=R1)
    /// window    id=G1 host=W1 level=L1 at=5,0,1 width=1.2 height=1.4 type="Window 120" (also door)
    /// view3d    name="{3D}" [active=1]
    /// shared    guid=.. name=.. type=text|number|length|yesno|integer categories=Rooms,Walls [group=..]
    /// value     element=R1 guid=..|name=.. value=..       (a shared parameter value, or a parameter of the element's own)
    /// </code>
    /// </summary>
    public static class ModelFile
    {
        private const double M = 1.0 / 0.3048;

        public static void Read(Document doc, string path)
        {
            var ids = new Dictionary<string, Element>(StringComparer.Ordinal);
            int lineNo = 0;
            foreach (var raw in File.ReadAllLines(path, Encoding.UTF8))
            {
                lineNo++;
                var line = raw.Trim();
                if (line.Length == 0 || line[0] == '#') continue;
                var (kind, a) = Split(line);
                try { ReadLine(doc, kind, a, ids); }
                catch (Exception ex) when (!(ex is InvalidDataException))
                {
                    throw new InvalidDataException(path + ":" + lineNo + ": " + ex.Message, ex);
                }
            }
        }

        /// <summary>
        /// In this stub the whole model is built from these lines, with each element's geometry,
        /// category and links set by hand; the host makes walls, floors, openings and views through
        /// its own Create calls and works out their geometry itself.
        /// </summary>
        private static void ReadLine(Document doc, string kind, Dictionary<string, string> a, Dictionary<string, Element> ids)
        {
            Category Cat(BuiltInCategory c) => doc.Settings.Categories.get_Item(c);
            T Ref<T>(string key) where T : Element
                => a.TryGetValue(key, out var k) ? (ids.TryGetValue(k, out var e) ? e as T : throw new InvalidDataException("unknown id " + k)) : null;
            void Keep(Element e)
            {
                if (a.TryGetValue("id", out var k)) ids[k] = e;
                // Model elements are made in the project's phase, as the host's are.
                if (e.CreatedPhaseId == ElementId.InvalidElementId && e.Category?.CategoryType == CategoryType.Model) e.CreatedPhaseId = doc.Phases.get_Item(0).Id;
            }
            string Name(string fallback) => a.TryGetValue("name", out var n) ? n : fallback;

            switch (kind)
            {
                case "project":
                    var site = doc.ActiveProjectLocation.GetSiteLocation();
                    site.Latitude = Num(a, "latitude", 0) * Math.PI / 180;
                    site.Longitude = Num(a, "longitude", 0) * Math.PI / 180;
                    site.PlaceName = a.TryGetValue("place", out var place) ? place : string.Empty;
                    doc.ActiveProjectLocation.Position = new ProjectPosition(0, 0, 0, Num(a, "angle", 0) * Math.PI / 180);
                    if (a.TryGetValue("number", out var number)) doc.ProjectInformation.Number = number;
                    if (a.TryGetValue("address", out var address)) doc.ProjectInformation.Address = address;
                    if (a.TryGetValue("name", out var pname)) doc.ProjectInformation.Name = pname;
                    break;

                case "level":
                    Keep(doc.AddElement(new Level { Name = Name("Level"), Elevation = Num(a, "elevation", 0) * M, Category = Cat(BuiltInCategory.OST_Levels) }));
                    break;

                case "material":
                {
                    var m = doc.AddElement(new Material { Name = Name("Material") });
                    if (a.TryGetValue("color", out var c)) { var rgb = c.Split(',').Select(byte.Parse).ToArray(); m.Color = new Color(rgb[0], rgb[1], rgb[2]); }
                    m.Transparency = (int)Num(a, "transparency", 0);
                    if (a.ContainsKey("conductivity") || a.ContainsKey("density") || a.ContainsKey("specificheat"))
                    {
                        var asset = new ThermalAsset(m.Name, ThermalMaterialType.Solid)
                        {
                            ThermalConductivity = UnitUtils.ConvertToInternalUnits(Num(a, "conductivity", 0), UnitTypeId.WattsPerMeterKelvin),
                            Density = UnitUtils.ConvertToInternalUnits(Num(a, "density", 0), UnitTypeId.KilogramsPerCubicMeter),
                            SpecificHeat = UnitUtils.ConvertToInternalUnits(Num(a, "specificheat", 0), UnitTypeId.JoulesPerKilogramDegreeCelsius)
                        };
                        m.ThermalAssetId = PropertySetElement.Create(doc, asset).Id;
                    }
                    Keep(m);
                    break;
                }

                case "walltype":
                case "floortype":
                case "rooftype":
                case "ceilingtype":
                {
                    HostObjAttributes t = kind == "walltype" ? new WallType() : kind == "floortype" ? new FloorType() : kind == "rooftype" ? (HostObjAttributes)new RoofType() : new CeilingType();
                    t.Name = Name(kind);
                    var layers = new List<CompoundStructureLayer>();
                    if (a.TryGetValue("layers", out var ls))
                        foreach (var l in ls.Split(','))
                        {
                            var p = l.Split(':');
                            var mat = ids.TryGetValue(p[0], out var me) ? me.Id : throw new InvalidDataException("unknown material " + p[0]);
                            layers.Add(new CompoundStructureLayer(double.Parse(p[1], CultureInfo.InvariantCulture) * M, MaterialFunctionAssignment.Structure, mat));
                        }
                    t.Structure = CompoundStructure.CreateSimpleCompoundStructure(layers);
                    if (t is WallType wt && a.TryGetValue("kind", out var k) && k == "curtain") wt.Kind = WallKind.Curtain;
                    Keep(doc.AddElement(t));
                    break;
                }

                case "wall":
                {
                    var type = Ref<WallType>("type");
                    var level = Ref<Level>("level");
                    var from = Pt(a["from"]); var to = Pt(a["to"]);
                    double z0 = level?.Elevation ?? 0, h = Num(a, "height", 3) * M;
                    from = new XYZ(from.X, from.Y, z0); to = new XYZ(to.X, to.Y, z0);
                    var w = new Wall { Name = type?.Name ?? "Wall", TypeId = type?.Id ?? ElementId.InvalidElementId, LevelId = level?.Id ?? ElementId.InvalidElementId };
                    var line = Line.CreateBound(from, to);
                    w.Location = new LocationCurve(line) { Owner = w };
                    var dir = (to - from).Normalize();
                    w.Orientation = new XYZ(-dir.Y, dir.X, 0);
                    var half = Math.Max(type?.Width ?? 0.2 * M, 0.01) / 2;
                    var n = w.Orientation * half;
                    var profile = CurveLoop.Create(new List<Curve> { Line.CreateBound(from - n, to - n), Line.CreateBound(to - n, to + n), Line.CreateBound(to + n, from + n), Line.CreateBound(from + n, from - n) });
                    w.Shape.Add(GeometryCreationUtilities.CreateExtrusionGeometry(new[] { profile }, XYZ.BasisZ, h));
                    if (type != null && type.Kind == WallKind.Curtain) w.CurtainGrid = new CurtainGrid();
                    Keep(doc.AddElement(w));
                    break;
                }

                case "floor":
                case "roof":
                case "ceiling":
                {
                    var level = Ref<Level>("level");
                    var pts = a["outline"].Split(';').Select(Pt).ToList();
                    double z = (level?.Elevation ?? 0) + Num(a, "offset", 0) * M, th = Num(a, "thickness", 0.2) * M;
                    var loop = new List<Curve>();
                    for (int i = 0; i < pts.Count; i++)
                        loop.Add(Line.CreateBound(new XYZ(pts[i].X, pts[i].Y, z), new XYZ(pts[(i + 1) % pts.Count].X, pts[(i + 1) % pts.Count].Y, z)));
                    HostObject e = kind == "floor" ? new Floor() : kind == "roof" ? (HostObject)new FootPrintRoof() : new Ceiling();
                    var type = Ref<ElementType>("type");
                    e.Name = type?.Name ?? kind;
                    e.TypeId = type?.Id ?? ElementId.InvalidElementId;
                    e.LevelId = level?.Id ?? ElementId.InvalidElementId;
                    // Floors hang below their level, roofs and ceilings rise from their offset.
                    var solid = kind == "floor"
                        ? GeometryCreationUtilities.CreateExtrusionGeometry(new[] { CurveLoop.Create(loop) }, XYZ.BasisZ.Negate(), th)
                        : GeometryCreationUtilities.CreateExtrusionGeometry(new[] { CurveLoop.Create(loop) }, XYZ.BasisZ, th);
                    e.Shape.Add(solid);
                    Keep(doc.AddElement(e));
                    break;
                }

                // Rooms and spaces here are axis-aligned boxes from min and max, located at the
                // box centre; the host places a room at a point on a level and bounds it by the
                // walls and floors around it.
                case "room":
                case "space":
                {
                    var level = Ref<Level>("level");
                    SpatialElement r = kind == "room" ? new Room() : (SpatialElement)new Autodesk.Revit.DB.Mechanical.Space();
                    r.LevelId = level?.Id ?? ElementId.InvalidElementId;
                    var min = Pt(a["min"]); var max = Pt(a["max"]);
                    r.Box = new BoundingBoxXYZ { Min = min, Max = max };
                    r.Location = new LocationPoint((min + max) / 2) { Owner = r };
                    r.CreatedPhaseId = doc.Phases.get_Item(0).Id;
                    doc.AddElement(r);
                    r.Name = Name(kind == "room" ? "Room" : "Space");
                    r.Number = a.TryGetValue("number", out var num) ? num : r.Id.ToString();
                    if (r is Autodesk.Revit.DB.Mechanical.Space sp && Ref<Room>("room") is Room linked) sp.RoomId = linked.Id;
                    Keep(r);
                    break;
                }

                case "window":
                case "door":
                {
                    var bic = kind == "window" ? BuiltInCategory.OST_Windows : BuiltInCategory.OST_Doors;
                    var typeName = a.TryGetValue("type", out var tn) ? tn : kind;
                    var family = doc.AllElements.OfType<Family>().FirstOrDefault(f => f.Category == Cat(bic))
                                 ?? doc.AddElement(new Family { Name = kind == "window" ? "Window" : "Door", Category = Cat(bic) });
                    var symbol = family.SymbolIds.Select(doc.GetElement).OfType<FamilySymbol>().FirstOrDefault(s => s.Name == typeName);
                    if (symbol == null)
                    {
                        symbol = doc.AddElement(new FamilySymbol { Name = typeName, Family = family, Category = Cat(bic), Active = true });
                        family.SymbolIds.Add(symbol.Id);
                        symbol.BuiltIn(BuiltInParameter.FAMILY_WIDTH_PARAM, StorageType.Double).Set(Num(a, "width", 1) * M);
                        symbol.BuiltIn(BuiltInParameter.FAMILY_HEIGHT_PARAM, StorageType.Double).Set(Num(a, "height", 1.2) * M);
                    }
                    var host = Ref<Element>("host");
                    var level = Ref<Level>("level") ?? (host == null ? null : doc.GetElement(host.LevelId) as Level);
                    var at = Pt(a["at"]);
                    var fi = new FamilyInstance { Name = typeName, Category = Cat(bic), TypeId = symbol.Id, HostId = host?.Id ?? ElementId.InvalidElementId, LevelId = level?.Id ?? ElementId.InvalidElementId };
                    fi.Location = new LocationPoint(at) { Owner = fi };
                    if (host is Wall hw) fi.FacingOrientation = hw.Orientation;
                    var w = Num(a, "width", 1) * M / 2; var h = Num(a, "height", 1.2) * M;
                    fi.Box = new BoundingBoxXYZ { Min = at - new XYZ(w, w, 0), Max = at + new XYZ(w, w, h) };
                    // The instance's own shape: the box of the opening.
                    XYZ b0 = fi.Box.Min, b1 = new XYZ(fi.Box.Max.X, b0.Y, b0.Z), b2 = new XYZ(fi.Box.Max.X, fi.Box.Max.Y, b0.Z), b3 = new XYZ(b0.X, fi.Box.Max.Y, b0.Z);
                    fi.Shape.Add(GeometryCreationUtilities.CreateExtrusionGeometry(new[] { CurveLoop.Create(new List<Curve> { Line.CreateBound(b0, b1), Line.CreateBound(b1, b2), Line.CreateBound(b2, b3), Line.CreateBound(b3, b0) }) }, XYZ.BasisZ, h));
                    doc.AddElement(fi);
                    // The rooms on either side of the opening.
                    var rooms = doc.AllElements.OfType<Room>().Where(r => r.Box != null).ToList();
                    var n = fi.FacingOrientation * 0.5;
                    fi.ToRoomId = rooms.FirstOrDefault(r => r.Box.Contains(at + n + new XYZ(0, 0, 0.1)))?.Id ?? ElementId.InvalidElementId;
                    fi.FromRoomId = rooms.FirstOrDefault(r => r.Box.Contains(at - n + new XYZ(0, 0, 0.1)))?.Id ?? ElementId.InvalidElementId;
                    Keep(fi);
                    break;
                }

                case "view3d":
                {
                    var vft = doc.AllElements.OfType<ViewFamilyType>().First(v => v.ViewFamily == ViewFamily.ThreeDimensional);
                    var v = doc.AddElement(new View3D { ViewType = ViewType.ThreeD, Name = Name("{3D}"), TypeId = vft.Id });
                    if (a.TryGetValue("active", out var act) && act == "1") doc.ActiveView = v;
                    Keep(v);
                    break;
                }

                case "plan":
                {
                    var level = Ref<Level>("level");
                    var v = doc.AddElement(new ViewPlan { ViewType = ViewType.FloorPlan, Name = Name(level?.Name ?? "Plan"), LevelId = level?.Id ?? ElementId.InvalidElementId });
                    if (a.TryGetValue("active", out var act) && act == "1") doc.ActiveView = v;
                    Keep(v);
                    break;
                }

                case "shared":
                {
                    var options = new ExternalDefinitionCreationOptions(a["name"], SpecOf(a.TryGetValue("type", out var ty) ? ty : "text")) { GUID = new Guid(a["guid"]) };
                    // Definitions here come from a definition file made from null, with no file
                    // behind it, and are always bound as instance parameters in the Data group;
                    // the host takes shared definitions from the shared parameter file the
                    // application opens.
                    var file = new DefinitionFile(null);
                    var def = file.Groups.Add(a.TryGetValue("group", out var g) ? g : "Model").Definitions.Add(options);
                    var cats = new CategorySet();
                    foreach (var c in (a.TryGetValue("categories", out var cs) ? cs : string.Empty).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                        cats.Insert(doc.Settings.Categories.get_Item(c) ?? throw new InvalidDataException("unknown category " + c));
                    doc.ParameterBindings.Insert(def, new InstanceBinding(cats), GroupTypeId.Data);
                    break;
                }

                case "value":
                {
                    var e = Ref<Element>("element") ?? throw new InvalidDataException("value needs element=");
                    Parameter p;
                    if (a.TryGetValue("guid", out var guid)) p = e.get_Parameter(new Guid(guid));
                    else
                    {
                        // When the element has no parameter of that name, this stub adds one to
                        // that element alone; the host adds parameters to elements only through
                        // bindings to whole categories.
                        p = e.LookupParameter(a["name"]);
                        if (p == null)
                            p = e.AddParameter(new InternalDefinition(a["name"], SpecOf(a.TryGetValue("type", out var ty) ? ty : "text")), ElementId.InvalidElementId);
                    }
                    if (p == null) throw new InvalidDataException("the element has no such parameter");
                    var v = a["value"];
                    switch (p.StorageType)
                    {
                        case StorageType.String: p.Set(v); break;
                        case StorageType.Integer: p.Set(int.Parse(v, CultureInfo.InvariantCulture)); break;
                        case StorageType.Double:
                            var unit = UnitUtils.DisplayUnitFor(p.Definition.GetDataType());
                            var d = double.Parse(v, CultureInfo.InvariantCulture);
                            p.Set(unit == null ? d : UnitUtils.ConvertToInternalUnits(d, unit));
                            break;
                        case StorageType.ElementId: p.Set(ids.TryGetValue(v, out var re) ? re.Id : ElementId.InvalidElementId); break;
                    }
                    break;
                }

                default:
                    throw new InvalidDataException("unknown kind " + kind);
            }
        }

        private static ForgeTypeId SpecOf(string type)
        {
            switch (type)
            {
                case "text": return SpecTypeId.String.Text;
                case "number": return SpecTypeId.Number;
                case "length": return SpecTypeId.Length;
                case "area": return SpecTypeId.Area;
                case "volume": return SpecTypeId.Volume;
                case "yesno": return SpecTypeId.Boolean.YesNo;
                case "integer": return SpecTypeId.Int.Integer;
                case "material": return SpecTypeId.Reference.Material;
                case "image": return SpecTypeId.Reference.Image;
            }
            throw new InvalidDataException("unknown parameter type " + type);
        }

        private static double Num(Dictionary<string, string> a, string key, double fallback)
            => a.TryGetValue(key, out var v) ? double.Parse(v, CultureInfo.InvariantCulture) : fallback;

        /// <summary>A point in metres ("x,y" or "x,y,z") to internal units.</summary>
        private static XYZ Pt(string s)
        {
            var p = s.Split(',').Select(x => double.Parse(x, CultureInfo.InvariantCulture) * M).ToArray();
            return new XYZ(p[0], p[1], p.Length > 2 ? p[2] : 0);
        }

        private static (string kind, Dictionary<string, string> args) Split(string line)
        {
            var args = new Dictionary<string, string>(StringComparer.Ordinal);
            int i = 0;
            string Word()
            {
                var sb = new StringBuilder();
                while (i < line.Length && !char.IsWhiteSpace(line[i]) && line[i] != '=') sb.Append(line[i++]);
                return sb.ToString();
            }
            var kind = Word();
            while (i < line.Length)
            {
                while (i < line.Length && char.IsWhiteSpace(line[i])) i++;
                if (i >= line.Length) break;
                var key = Word();
                if (i >= line.Length || line[i] != '=') throw new InvalidDataException("expected key=value near " + key);
                i++;
                var sb = new StringBuilder();
                if (i < line.Length && line[i] == '"')
                {
                    i++;
                    while (i < line.Length && line[i] != '"') sb.Append(line[i++]);
                    i++;
                }
                else
                    while (i < line.Length && !char.IsWhiteSpace(line[i])) sb.Append(line[i++]);
                args[key] = sb.ToString();
            }
            return (kind, args);
        }
    }
}
