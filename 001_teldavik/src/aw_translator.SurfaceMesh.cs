/*
 * Turns energy-analysis geometry into Revit meshes and picks out points along a segment.
 * FilterPointsInBox takes a list ordered by comp and returns the points that fall in the box
 * spanned by A and B, widened by Tolerance. Points close to the last kept point are dropped, and
 * the result is ordered from the A end. BuildSurfaceMesh triangulates the element's own first
 * solid face when its area matches d; otherwise it extrudes the projected outline and triangulates
 * a matching face, and it returns null if nothing fits.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;

namespace teldavik
{
    public partial class aw_translator
    {
        private List<XYZ> FilterPointsInBox(ref List<XYZ> pts, XYZ A, XYZ B, XYZCompare comp)
        {
            double xmin, ymin, zmin, xmax, ymax, zmax;
            XYZ S;
            int id0, id1;

            // Each axis range is taken from whichever of A and B is smaller and padded by
            // Tolerance, so A and B may come in either order; for example, A.Z=5 and B.Z=2 give
            // zmin=2-Tolerance and zmax=5+Tolerance.
            if (DoubleCmp(A.Z, B.Z)>0)
            {
                zmin = B.Z - Tolerance;
                zmax = A.Z + Tolerance;
            }
            else
            {
                zmin = A.Z - Tolerance;
                zmax = B.Z + Tolerance;
            }

            if(DoubleCmp(A.X, B.X) > 0)
            {
                xmin = B.X - Tolerance;
                xmax = A.X + Tolerance;
            }
            else
            {
                xmin = A.X - Tolerance;
                xmax = B.X + Tolerance;
            }

            if (DoubleCmp(A.Y, B.Y) > 0)
            {
                ymin = B.Y - Tolerance;
                ymax = A.Y + Tolerance;
            }
            else
            {
                ymin = A.Y - Tolerance;
                ymax = B.Y + Tolerance;
            }
          

            S = new XYZ(xmin, ymin, zmin);

            // The binary searches assume pts is ordered by comp. A negative result is the
            // complement of the insertion point, and the start steps back one place so a neighbour
            // just below S is still tested.
            id0 = BinarySearch(pts, S, comp);
            if (id0 < 0)
                id0 = ~id0;
            if (id0 > 0)
                id0--;
            id1 = BinarySearch(pts, new XYZ(xmax, ymax, zmax), comp);
            if (id1 < 0)
                id1 = ~id1;
            // id1 is capped at Count, so the loop below never reads past the end of pts.
            if (id1 < pts.Count())
                id1++;

            List<XYZ> result = new List<XYZ>();
            // Only the index window is scanned, and PointInInterval does the real containment
            // test. A point within Tolerance of the last kept point is skipped, so runs of
            // repeated points collapse to one.
            for (int i = id0; i < id1; i++)
            {
                if (PointInInterval(pts[i], A, B, comp))
                {
                    if (result.Count() == 0)
                        result.Add(pts[i]);
                    else
                    {
                        if (pts[i].DistanceTo(result.Last()) > Tolerance)
                            result.Add(pts[i]);
                    }
                }
            }
            if (result.Count() == 0) return result;
            // If the first kept point is nearer B than A, the list is reversed so it runs from A
            // towards B.
            if (DoubleCmp(result[0].DistanceTo(A), result[0].DistanceTo(B)) > 0)
                result.Reverse();
            return result;
        }


        private Mesh BuildSurfaceMesh(EnergyAnalysisSurface origElem, Polyloop boundary, IList<XYZ> projection, Options opt, double d, XYZCompare comp)
        {
            GeometryElement ge = origElem.get_Geometry(opt);
            Face face = null;

            if (!(ge == null))
            {
                using (IEnumerator<GeometryObject> enumerator = ge.GetEnumerator())
                {
                    while (enumerator.MoveNext())
                    {
                        Solid so = enumerator.Current as Solid;
                        if (!(so == null))
                        {
                            if (so.Faces.Size > 0)
                            {
                                face = so.Faces.get_Item(0);
                                break;
                            }
                        }
                    }
                }

                if (!((face == null)))
                {
                    // The element face is triangulated directly only when its area equals d under
                    // DoubleCmp.
                    if ( (DoubleCmp(d, face.Area) == 0))
                        return face.Triangulate();
                }
            }

            try
            {
                List<CurveLoop> loops = new List<CurveLoop>();
                Solid solid = null;
                List<Curve> curves = new List<Curve>();
                for (int j = 0; j < projection.Count; j++)
                {
                    XYZ start = projection[j];
                    // Projection points closer than distanceTolerance to the next one are skipped.
                    // The modulo wraps the last segment back to the first point, which closes the
                    // loop.
                    while (start.DistanceTo(projection[(j + 1) % projection.Count]) < distanceTolerance && j < projection.Count)
                        j++;
                    if (j >= projection.Count)
                        break;
                    curves.Add(Line.CreateBound(start, projection[(j + 1) % projection.Count]));
                }

                if (curves.Count == 0)
                {
                    if (!(face == null))
                        return face.Triangulate();
                    return null;
                }

                CurveLoop curveloop = CurveLoop.Create(curves);
                loops.Add(curveloop);
                // The outline is extruded 0.1 along the boundary plane normal. The face taken is
                // one whose area matches d within 0.1 and whose normal equals that normal under
                // comp.
                solid = GeometryCreationUtilities.CreateExtrusionGeometry(loops, polyBoundaryPlane(boundary).Normal, 0.1);
                if (!(solid == null))
                {
                    foreach (Face face1 in solid.Faces)
                    {
                        if (DoubleCmp(d, face1.Area, 0.1) == 0)
                        {
                            PlanarFace pFace = face1 as PlanarFace;
                            if (pFace != null)
                            {
                                if (comp.Compare(polyBoundaryPlane(boundary).Normal, pFace.FaceNormal) == 0)
                                    return face1.Triangulate();
                            }
                        }
                    }
                    // If no face matches, the extrusion's first face is used.
                    if (solid.Faces.Size > 0)
                    {
                        return solid.Faces.get_Item(0).Triangulate();
                    }
                }
            }
            catch (Exception)
            {
            }

            // This is reached when the extrusion gives no face or any step above throws, since the
            // catch swallows every exception.
            if (!(face == null))
                return face.Triangulate();

            return null;

        }
    }
}
