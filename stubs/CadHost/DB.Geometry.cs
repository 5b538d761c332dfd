// Stands in for the CAD host's add-in API: geometry as plain data (points, vectors, transforms, lines, planar faces, solids, meshes).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class XYZ
    {
        public XYZ(double x, double y, double z) { X = x; Y = y; Z = z; }
        public double X { get; }
        public double Y { get; }
        public double Z { get; }
        public double this[int idx] => idx == 0 ? X : idx == 1 ? Y : Z;

        public static XYZ Zero { get; } = new XYZ(0, 0, 0);
        public static XYZ BasisX { get; } = new XYZ(1, 0, 0);
        public static XYZ BasisY { get; } = new XYZ(0, 1, 0);
        public static XYZ BasisZ { get; } = new XYZ(0, 0, 1);

        public XYZ Add(XYZ source) => new XYZ(X + source.X, Y + source.Y, Z + source.Z);
        public XYZ Subtract(XYZ source) => new XYZ(X - source.X, Y - source.Y, Z - source.Z);
        public XYZ Multiply(double value) => new XYZ(X * value, Y * value, Z * value);
        public XYZ Divide(double value) => new XYZ(X / value, Y / value, Z / value);
        public XYZ Negate() => new XYZ(-X, -Y, -Z);
        public double DotProduct(XYZ source) => X * source.X + Y * source.Y + Z * source.Z;
        public XYZ CrossProduct(XYZ source) => new XYZ(Y * source.Z - Z * source.Y, Z * source.X - X * source.Z, X * source.Y - Y * source.X);
        public double GetLength() => Math.Sqrt(X * X + Y * Y + Z * Z);
        public double DistanceTo(XYZ source) => Subtract(source).GetLength();
        public bool IsZeroLength() => GetLength() < 1e-9;
        public XYZ Normalize() { var l = GetLength(); return l < 1e-12 ? new XYZ(0, 0, 0) : Divide(l); }
        public double AngleTo(XYZ source)
        {
            var d = Normalize().DotProduct(source.Normalize());
            return Math.Acos(Math.Max(-1.0, Math.Min(1.0, d)));
        }

        public static XYZ operator +(XYZ a, XYZ b) => a.Add(b);
        public static XYZ operator -(XYZ a, XYZ b) => a.Subtract(b);
        public static XYZ operator *(XYZ a, double b) => a.Multiply(b);
        public static XYZ operator /(XYZ a, double b) => a.Divide(b);

        public override string ToString() => string.Format(System.Globalization.CultureInfo.InvariantCulture, "({0:0.000000000}, {1:0.000000000}, {2:0.000000000})", X, Y, Z);
    }

    public class UV
    {
        public UV(double u, double v) { U = u; V = v; }
        public double U { get; }
        public double V { get; }
        public static UV Zero { get; } = new UV(0, 0);
        public UV Subtract(UV source) => new UV(U - source.U, V - source.V);
        public static UV operator -(UV a, UV b) => a.Subtract(b);
        public override string ToString() => string.Format(System.Globalization.CultureInfo.InvariantCulture, "({0:0.000000000}, {1:0.000000000})", U, V);
    }

    public class Transform : APIObject
    {
        public Transform(Transform source)
        {
            Origin = source.Origin; BasisX = source.BasisX; BasisY = source.BasisY; BasisZ = source.BasisZ;
        }
        private Transform() { }

        public XYZ Origin { get; set; } = XYZ.Zero;
        public XYZ BasisX { get; set; } = XYZ.BasisX;
        public XYZ BasisY { get; set; } = XYZ.BasisY;
        public XYZ BasisZ { get; set; } = XYZ.BasisZ;

        public static Transform Identity => new Transform();

        public static Transform CreateTranslation(XYZ vector) => new Transform { Origin = vector };

        public static Transform CreateRotation(XYZ axis, double angle) => CreateRotationAtPoint(axis, angle, XYZ.Zero);

        public static Transform CreateRotationAtPoint(XYZ axis, double angle, XYZ origin)
        {
            var k = axis.Normalize();
            XYZ Rot(XYZ v) => v * Math.Cos(angle) + k.CrossProduct(v) * Math.Sin(angle) + k * (k.DotProduct(v) * (1 - Math.Cos(angle)));
            var t = new Transform { BasisX = Rot(XYZ.BasisX), BasisY = Rot(XYZ.BasisY), BasisZ = Rot(XYZ.BasisZ) };
            t.Origin = origin - t.OfVector(origin);
            return t;
        }

        public XYZ OfVector(XYZ vec) => BasisX * vec.X + BasisY * vec.Y + BasisZ * vec.Z;
        public XYZ OfPoint(XYZ point) => Origin + OfVector(point);

        public Transform Multiply(Transform right) => new Transform
        {
            Origin = OfPoint(right.Origin),
            BasisX = OfVector(right.BasisX),
            BasisY = OfVector(right.BasisY),
            BasisZ = OfVector(right.BasisZ)
        };
    }

    public class BoundingBoxXYZ : APIObject
    {
        public BoundingBoxXYZ() { }
        public XYZ Min { get; set; } = XYZ.Zero;
        public XYZ Max { get; set; } = XYZ.Zero;
        public Transform Transform { get; set; } = Transform.Identity;
        public bool Enabled { get; set; } = true;

        internal BoundingBoxXYZ Copy() => new BoundingBoxXYZ { Min = Min, Max = Max, Transform = new Transform(Transform), Enabled = Enabled };

        internal static BoundingBoxXYZ Around(IEnumerable<XYZ> points)
        {
            var list = points.ToList();
            return new BoundingBoxXYZ
            {
                Min = new XYZ(list.Min(p => p.X), list.Min(p => p.Y), list.Min(p => p.Z)),
                Max = new XYZ(list.Max(p => p.X), list.Max(p => p.Y), list.Max(p => p.Z))
            };
        }

        internal bool Contains(XYZ p) => p.X >= Min.X - 1e-9 && p.Y >= Min.Y - 1e-9 && p.Z >= Min.Z - 1e-9 && p.X <= Max.X + 1e-9 && p.Y <= Max.Y + 1e-9 && p.Z <= Max.Z + 1e-9;
    }

    public class BoundingBoxUV : APIObject
    {
        public BoundingBoxUV(double minU, double minV, double maxU, double maxV) { Min = new UV(minU, minV); Max = new UV(maxU, maxV); }
        public UV Min { get; set; } = UV.Zero;
        public UV Max { get; set; } = UV.Zero;
    }

    public abstract class GeometryObject : APIObject
    {
        internal Element Owner;
        public ElementId GraphicsStyleId { get; internal set; } = ElementId.InvalidElementId;
    }

    public abstract class Curve : GeometryObject
    {
        public abstract XYZ GetEndPoint(int index);
        public virtual double Length => GetEndPoint(0).DistanceTo(GetEndPoint(1));
        public bool IsBound { get; internal set; } = true;
        public abstract Curve CreateTransformed(Transform transform);
    }

    public class Line : Curve
    {
        private XYZ _start, _end, _direction;
        private Line() { }

        public static Line CreateBound(XYZ endpoint1, XYZ endpoint2)
        {
            if (endpoint1.DistanceTo(endpoint2) < 1e-6)
                throw new Autodesk.Revit.Exceptions.ArgumentsInconsistentException("The points are too close to make a line.");
            return new Line { _start = endpoint1, _end = endpoint2, _direction = (endpoint2 - endpoint1).Normalize() };
        }

        public static Line CreateUnbound(XYZ origin, XYZ direction)
            => new Line { _start = origin, _end = origin + direction.Normalize(), _direction = direction.Normalize(), IsBound = false };

        public XYZ Origin => _start;
        public XYZ Direction => _direction;
        public override XYZ GetEndPoint(int index)
        {
            if (!IsBound) throw new Autodesk.Revit.Exceptions.InvalidOperationException("An unbound line has no end points.");
            return index == 0 ? _start : _end;
        }
        public override double Length => IsBound ? _start.DistanceTo(_end) : double.PositiveInfinity;
        public override Curve CreateTransformed(Transform transform)
            => IsBound ? CreateBound(transform.OfPoint(_start), transform.OfPoint(_end)) : CreateUnbound(transform.OfPoint(_start), transform.OfVector(_direction));
    }

    public class Arc : Curve
    {
        private XYZ _start, _end;
        private Arc() { }
        public XYZ Center { get; private set; }
        public XYZ Origin => Center;
        public XYZ Normal { get; private set; }
        public double Radius { get; private set; }
        public override XYZ GetEndPoint(int index) => index == 0 ? _start : _end;
        public override Curve CreateTransformed(Transform transform)
            => new Arc { _start = transform.OfPoint(_start), _end = transform.OfPoint(_end), Center = transform.OfPoint(Center), Normal = transform.OfVector(Normal), Radius = Radius };
    }

    public class CurveLoop : IEnumerable<Curve>
    {
        private readonly List<Curve> _curves = new List<Curve>();
        public CurveLoop() { }
        public static CurveLoop Create(IList<Curve> curves)
        {
            var loop = new CurveLoop();
            foreach (var c in curves) loop.Append(c);
            return loop;
        }
        public void Append(Curve curve) => _curves.Add(curve);
        internal List<XYZ> Points() => _curves.Select(c => c.GetEndPoint(0)).ToList();
        public IEnumerator<Curve> GetEnumerator() => _curves.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public abstract class Surface : APIObject { }

    public class Plane : Surface
    {
        private Plane() { }
        public static Plane CreateByNormalAndOrigin(XYZ normal, XYZ origin)
        {
            var n = normal.Normalize();
            // The origin is dropped in this stub, so the plane keeps only its normal; the host's
            // plane also keeps its origin and in-plane axes.
            return new Plane { Normal = n };
        }
        public static Plane CreateByThreePoints(XYZ point1, XYZ point2, XYZ point3)
            => CreateByNormalAndOrigin((point2 - point1).CrossProduct(point3 - point1), point1);
        public XYZ Normal { get; private set; }
    }

    public abstract class Face : GeometryObject
    {
        internal int Index;
        public ElementId MaterialElementId { get; internal set; } = ElementId.InvalidElementId;
        public abstract double Area { get; }
        public Reference Reference => Owner == null ? null : new Reference(Owner, Index);
        public abstract XYZ Evaluate(UV params_);
        public abstract XYZ ComputeNormal(UV point);
        public abstract BoundingBoxUV GetBoundingBox();
        public abstract bool IsInside(UV point);
        public abstract Mesh Triangulate();
        public abstract UV ProjectToUV(XYZ point);
    }

    /// <summary>A planar polygonal face: an outline of points on one plane.</summary>
    public class PlanarFace : Face
    {
        internal readonly List<XYZ> Outline;
        private readonly List<UV> _uv;

        internal PlanarFace(IList<XYZ> outline)
        {
            Outline = outline.ToList();
            // Newell's normal.
            double nx = 0, ny = 0, nz = 0;
            for (int i = 0; i < Outline.Count; i++)
            {
                var a = Outline[i]; var b = Outline[(i + 1) % Outline.Count];
                nx += (a.Y - b.Y) * (a.Z + b.Z); ny += (a.Z - b.Z) * (a.X + b.X); nz += (a.X - b.X) * (a.Y + b.Y);
            }
            FaceNormal = new XYZ(nx, ny, nz).Normalize();
            Origin = Outline[0];
            var xv = Outline.Skip(1).Select(p => p - Origin).FirstOrDefault(v => !v.IsZeroLength()) ?? XYZ.BasisX;
            XVector = (xv - FaceNormal * xv.DotProduct(FaceNormal)).Normalize();
            YVector = FaceNormal.CrossProduct(XVector);
            _uv = Outline.Select(ProjectToUVInternal).ToList();
        }

        public XYZ FaceNormal { get; }
        public XYZ Origin { get; }
        public XYZ XVector { get; }
        public XYZ YVector { get; }

        private UV ProjectToUVInternal(XYZ p) { var d = p - Origin; return new UV(d.DotProduct(XVector), d.DotProduct(YVector)); }
        public override UV ProjectToUV(XYZ point) => ProjectToUVInternal(point);

        public override double Area
        {
            get
            {
                double s = 0;
                for (int i = 0; i < _uv.Count; i++) { var a = _uv[i]; var b = _uv[(i + 1) % _uv.Count]; s += a.U * b.V - b.U * a.V; }
                return Math.Abs(s) / 2;
            }
        }

        public override XYZ Evaluate(UV params_) => Origin + XVector * params_.U + YVector * params_.V;
        public override XYZ ComputeNormal(UV point) => FaceNormal;
        public override BoundingBoxUV GetBoundingBox() => new BoundingBoxUV(_uv.Min(p => p.U), _uv.Min(p => p.V), _uv.Max(p => p.U), _uv.Max(p => p.V));

        public override bool IsInside(UV point)
        {
            bool inside = false;
            for (int i = 0, j = _uv.Count - 1; i < _uv.Count; j = i++)
            {
                var a = _uv[i]; var b = _uv[j];
                if ((a.V > point.V) != (b.V > point.V) && point.U < (b.U - a.U) * (point.V - a.V) / (b.V - a.V) + a.U) inside = !inside;
            }
            return inside;
        }

        public override Mesh Triangulate()
        {
            var mesh = new Mesh { MaterialElementId = MaterialElementId };
            mesh.VerticesList.AddRange(Outline);
            for (int i = 1; i + 1 < Outline.Count; i++) mesh.TriangleList.Add(new MeshTriangle(mesh, 0, i, i + 1));
            return mesh;
        }

        /// <summary>Where a ray meets this face, as the distance along the ray (or null).</summary>
        internal double? Intersect(XYZ origin, XYZ direction)
        {
            var denom = direction.DotProduct(FaceNormal);
            if (Math.Abs(denom) < 1e-12) return null;
            var t = (Origin - origin).DotProduct(FaceNormal) / denom;
            if (t < 0) return null;
            return IsInside(ProjectToUV(origin + direction * t)) ? t : (double?)null;
        }
    }

    public class FaceArray : APIObject, IEnumerable<Face>
    {
        internal readonly List<Face> Items = new List<Face>();
        public int Size => Items.Count;
        public Face get_Item(int index) => Items[index];
        public IEnumerator<Face> GetEnumerator() => Items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class Solid : GeometryObject
    {
        internal Solid(IEnumerable<Face> faces)
        {
            int i = 0;
            foreach (var f in faces) { f.Index = i++; Faces.Items.Add(f); }
        }
        public FaceArray Faces { get; } = new FaceArray();
        public double Volume
        {
            get
            {
                // Divergence theorem over the planar faces.
                double v = 0;
                foreach (var f in Faces.Items.OfType<PlanarFace>()) v += f.Origin.DotProduct(f.FaceNormal) * f.Area;
                return Math.Abs(v) / 3.0;
            }
        }
        public BoundingBoxXYZ GetBoundingBox()
        {
            var pts = Faces.Items.OfType<PlanarFace>().SelectMany(f => f.Outline).ToList();
            return pts.Count == 0 ? new BoundingBoxXYZ() : BoundingBoxXYZ.Around(pts);
        }

        internal void SetOwner(Element owner)
        {
            Owner = owner;
            foreach (var f in Faces.Items) f.Owner = owner;
        }

        /// <summary>An axis-aligned box solid (the stand-in's geometry of an element known only by its extents).</summary>
        internal static Solid Box(XYZ min, XYZ max)
        {
            XYZ P(double x, double y, double z) => new XYZ(x, y, z);
            double x0 = min.X, y0 = min.Y, z0 = min.Z, x1 = max.X, y1 = max.Y, z1 = max.Z;
            return new Solid(new Face[]
            {
                new PlanarFace(new[] { P(x0,y0,z0), P(x0,y1,z0), P(x1,y1,z0), P(x1,y0,z0) }), // bottom, normal -Z
                new PlanarFace(new[] { P(x0,y0,z1), P(x1,y0,z1), P(x1,y1,z1), P(x0,y1,z1) }), // top, +Z
                new PlanarFace(new[] { P(x0,y0,z0), P(x1,y0,z0), P(x1,y0,z1), P(x0,y0,z1) }), // -Y
                new PlanarFace(new[] { P(x1,y0,z0), P(x1,y1,z0), P(x1,y1,z1), P(x1,y0,z1) }), // +X
                new PlanarFace(new[] { P(x1,y1,z0), P(x0,y1,z0), P(x0,y1,z1), P(x1,y1,z1) }), // +Y
                new PlanarFace(new[] { P(x0,y1,z0), P(x0,y0,z0), P(x0,y0,z1), P(x0,y1,z1) }), // -X
            });
        }
    }

    public class Mesh : GeometryObject
    {
        internal readonly List<XYZ> VerticesList = new List<XYZ>();
        internal readonly List<MeshTriangle> TriangleList = new List<MeshTriangle>();
        public ElementId MaterialElementId { get; internal set; } = ElementId.InvalidElementId;
        public IList<XYZ> Vertices => VerticesList;
        public int NumTriangles => TriangleList.Count;
        public MeshTriangle get_Triangle(int idx) => TriangleList[idx];
    }

    public class MeshTriangle : APIObject
    {
        private readonly uint[] _index;
        internal MeshTriangle(Mesh mesh, int a, int b, int c) { _index = new[] { (uint)a, (uint)b, (uint)c }; }
        public uint get_Index(int idx) => _index[idx];
    }

    public class GeometryElement : GeometryObject, IEnumerable<GeometryObject>
    {
        private readonly List<GeometryObject> _items;
        internal GeometryElement(IEnumerable<GeometryObject> items) { _items = items.ToList(); }
        public IEnumerator<GeometryObject> GetEnumerator() => _items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
        public GeometryElement GetTransformed(Transform transform) => new GeometryElement(_items.Select(g => GeometryUtil.Transformed(g, transform)));
    }

    public class GeometryInstance : GeometryObject
    {
        private readonly GeometryElement _symbolGeometry;
        internal GeometryInstance(GeometryElement symbolGeometry, Transform transform) { _symbolGeometry = symbolGeometry; Transform = transform; }
        public Transform Transform { get; }
        public GeometryElement GetInstanceGeometry() => _symbolGeometry.GetTransformed(Transform);
    }

    public enum ViewDetailLevel { Undefined, Coarse, Medium }

    public class Options : APIObject
    {
        public Options() { }
        public bool ComputeReferences { get; set; }
        public ViewDetailLevel DetailLevel { get; set; } = ViewDetailLevel.Medium;
        public View View { get; set; }
    }

    public class Location : APIObject
    {
        internal Element Owner;
        public virtual bool Move(XYZ translation) { Owner?.Touch(null); return true; }
        public virtual bool Rotate(Line axis, double angle) { Owner?.Touch(null); return true; }
    }

    public class LocationPoint : Location
    {
        internal LocationPoint(XYZ point) { Point = point; }
        public XYZ Point { get; set; }
        public double Rotation { get; internal set; }
        public override bool Move(XYZ translation) { Point = Point + translation; return base.Move(translation); }
        public override bool Rotate(Line axis, double angle)
        {
            Point = Transform.CreateRotationAtPoint(axis.Direction, angle, axis.Origin).OfPoint(Point);
            Rotation += angle;
            return base.Rotate(axis, angle);
        }
    }

    public class LocationCurve : Location
    {
        internal LocationCurve(Curve curve) { Curve = curve; }
        public Curve Curve { get; set; }
        public override bool Move(XYZ translation) { Curve = Curve.CreateTransformed(Transform.CreateTranslation(translation)); return base.Move(translation); }
        public override bool Rotate(Line axis, double angle)
        {
            Curve = Curve.CreateTransformed(Transform.CreateRotationAtPoint(axis.Direction, angle, axis.Origin));
            return base.Rotate(axis, angle);
        }
    }

    public static class ElementTransformUtils
    {
        public static void RotateElement(Document document, ElementId elementId, Line axis, double angle)
        {
            var e = document.GetElement(elementId) ?? throw new Autodesk.Revit.Exceptions.ArgumentException("The element does not exist in the document.");
            e.Location?.Rotate(axis, angle);
        }

    }

    public static class GeometryCreationUtilities
    {
        /// <summary>Extrudes planar polygon profiles (the end points of their curves) along a direction.</summary>
        public static Solid CreateExtrusionGeometry(IList<CurveLoop> profileLoops, XYZ extrusionDir, double extrusionDist)
        {
            if (profileLoops == null || profileLoops.Count == 0) throw new Autodesk.Revit.Exceptions.ArgumentException("No profile to extrude.");
            var d = extrusionDir.Normalize() * extrusionDist;
            var faces = new List<Face>();
            foreach (var loop in profileLoops)
            {
                var pts = loop.Points();
                if (pts.Count < 3) throw new Autodesk.Revit.Exceptions.ArgumentException("A profile needs at least three points.");
                var bottom = new PlanarFace(pts);
                // The bottom face looks away from the extrusion.
                if (bottom.FaceNormal.DotProduct(d) > 0) { pts.Reverse(); bottom = new PlanarFace(pts); }
                faces.Add(bottom);
                var top = pts.Select(p => p + d).ToList();
                top.Reverse();
                faces.Add(new PlanarFace(top));
                for (int i = 0; i < pts.Count; i++)
                {
                    var a = pts[i]; var b = pts[(i + 1) % pts.Count];
                    faces.Add(new PlanarFace(new[] { b, a, a + d, b + d }));
                }
            }
            return new Solid(faces);
        }
    }

    public enum FindReferenceTarget { Element, Mesh, Edge, Curve, Face }

    public class Reference : APIObject
    {
        internal readonly int FaceIndex;
        internal readonly string UniqueId;
        internal Reference(Element element, int faceIndex = -1)
        {
            ElementId = element.Id;
            UniqueId = element.UniqueId;
            FaceIndex = faceIndex;
        }
        public Reference(Element element) : this(element, -1) { }
        public ElementId ElementId { get; }

        /// <summary>
        /// The string here is the unique id, plus a colon and the face index for a face; the host's
        /// stable strings have a different layout.
        /// </summary>
        public string ConvertToStableRepresentation(Document document) => FaceIndex >= 0 ? UniqueId + ":" + FaceIndex : UniqueId;

        public static Reference ParseFromStableRepresentation(Document document, string representation)
        {
            var parts = (representation ?? string.Empty).Split(':');
            var e = document.GetElement(parts[0]) ?? throw new Autodesk.Revit.Exceptions.ArgumentException("The representation names no element of this document.");
            return new Reference(e, parts.Length > 1 && int.TryParse(parts[1], out var i) ? i : -1);
        }
    }

    public class ReferenceWithContext : APIObject
    {
        private readonly Reference _reference;
        internal ReferenceWithContext(Reference reference, double proximity) { _reference = reference; Proximity = proximity; }
        public double Proximity { get; }
        public Reference GetReference() => _reference;
    }

    /// <summary>Casts rays against the planar faces of the elements that pass the filter and are shown in the 3D view.</summary>
    public class ReferenceIntersector : APIObject
    {
        private readonly ElementFilter _filter;
        private readonly View3D _view;
        /// <summary>
        /// The target type is ignored: every hit is a planar face, whichever FindReferenceTarget is
        /// asked for, unlike in the host.
        /// </summary>
        public ReferenceIntersector(ElementFilter filter, FindReferenceTarget targetType, View3D view3d)
        {
            _filter = filter; _view = view3d;
        }

        public IList<ReferenceWithContext> Find(XYZ origin, XYZ direction)
        {
            var hits = new List<ReferenceWithContext>();
            var dir = direction.Normalize();
            var collector = new FilteredElementCollector(_view.Document, _view.Id);
            foreach (var e in collector)
            {
                if (_filter != null && !_filter.PassesFilter(e)) continue;
                foreach (var face in GeometryUtil.Faces(e.ComputeShape()).OfType<PlanarFace>())
                {
                    var t = face.Intersect(origin, dir);
                    if (t == null) continue;
                    var r = new Reference(e, face.Index);
                    hits.Add(new ReferenceWithContext(r, t.Value));
                }
            }
            return hits.OrderBy(h => h.Proximity).ToList();
        }

        public ReferenceWithContext FindNearest(XYZ origin, XYZ direction) => Find(origin, direction).FirstOrDefault();
    }

    internal static class GeometryUtil
    {
        internal static IEnumerable<Face> Faces(IEnumerable<GeometryObject> shape)
        {
            foreach (var g in shape)
            {
                if (g is Solid s) foreach (var f in s.Faces) yield return f;
                else if (g is GeometryInstance gi) foreach (var f in Faces(gi.GetInstanceGeometry())) yield return f;
                else if (g is GeometryElement ge) foreach (var f in Faces(ge)) yield return f;
            }
        }

        internal static IEnumerable<XYZ> Points(IEnumerable<GeometryObject> shape)
        {
            foreach (var g in shape)
            {
                if (g is Solid s) { foreach (var f in s.Faces.Items.OfType<PlanarFace>()) foreach (var p in f.Outline) yield return p; }
                else if (g is Mesh m) { foreach (var p in m.Vertices) yield return p; }
                else if (g is Curve c && c.IsBound) { yield return c.GetEndPoint(0); yield return c.GetEndPoint(1); }
                else if (g is GeometryInstance gi) { foreach (var p in Points(gi.GetInstanceGeometry())) yield return p; }
            }
        }

        internal static GeometryObject Transformed(GeometryObject g, Transform t)
        {
            switch (g)
            {
                case Solid s:
                    // Faces that are not planar are kept as they are, untransformed, in this stub,
                    // where the host transforms every face.
                    var faces = s.Faces.Items.Select(f => f is PlanarFace pf ? (Face)new PlanarFace(pf.Outline.Select(t.OfPoint).ToList()) { MaterialElementId = pf.MaterialElementId } : f);
                    var copy = new Solid(faces) { GraphicsStyleId = s.GraphicsStyleId };
                    copy.SetOwner(s.Owner);
                    return copy;
                case Curve c: return c.CreateTransformed(t);
                case Mesh m:
                    var mesh = new Mesh { MaterialElementId = m.MaterialElementId };
                    mesh.VerticesList.AddRange(m.VerticesList.Select(t.OfPoint));
                    foreach (var tri in m.TriangleList) mesh.TriangleList.Add(new MeshTriangle(mesh, (int)tri.get_Index(0), (int)tri.get_Index(1), (int)tri.get_Index(2)));
                    return mesh;
                // Other kinds, such as a nested GeometryInstance or GeometryElement, come back
                // untransformed here, while the host's GetTransformed transforms all of its
                // geometry.
                default: return g;
            }
        }
    }
}
