/*
 * Draws lines, arcs and the twelve edges of bounding boxes into a Revit document as model curves
 * for visual debugging. ShowLine, and ShowBox through it, record each line curve in a static
 * dictionary keyed by the application's journal file name. ClearLines deletes the recorded curves
 * for that key. ShowArc does not record its curve, so ClearLines does not remove arcs. The Show
 * methods open a SubTransaction and ClearLines deletes elements directly, so callers need a
 * transaction already open on the document.
 */
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace teldavik
{
    /// <summary>
    /// Debugging class to visualize line segments and bounding boxes in Revit model
    /// </summary>
    public static class RevitDebug
    {
        /// <summary>
        /// Dictionary to store model curves by journal file name key
        /// </summary>
        private static Dictionary<string, List<ModelCurve>> _lineDebug = new();
        
        /// <summary>
        /// Removes all debug lines associated with the current journal file from the Revit document
        /// </summary>
        /// <param name="rvtDoc">Revit document to clear debug lines from</param>
        public static void ClearLines(Document rvtDoc)
        {
            // The key ties recorded curves to the current session's journal. If nothing was drawn
            // under this key, the method returns without touching the document.
            string logKey = rvtDoc.Application.RecordingJournalFilename;
            if (!_lineDebug.ContainsKey(logKey)) return;
            // Walks from the last recorded curve to the first. It skips null entries and curves
            // whose IsValidObject is false, such as elements already deleted by an undo, so Delete
            // is called only on live elements.
            for (int i = _lineDebug[logKey].Count - 1; i >= 0; i--)
            {
                if (_lineDebug[logKey][i] != null)
                {
                    if (_lineDebug[logKey][i].IsValidObject)
                        rvtDoc.Delete(_lineDebug[logKey][i].Id);
                }
            }

            // The list is emptied but its key stays, so a later ShowLine appends to the same list.
            _lineDebug[logKey].Clear();
        }
        
        /// <summary>
        /// Get a perpendicular vector to the given vector using geometric techniques
        /// Source: https://stackoverflow.com/questions/12079461/how-to-get-perpendicular-vector
        /// </summary>
        /// <param name="vector">Input vector</param>
        /// <returns>Perpendicular vector to input</returns>
        public static XYZ GetPerpendicularVector(XYZ vector)
        {
            // Each candidate is the cross product of the vector with a shuffled copy of itself.
            // That product is perpendicular to both unless the copy is parallel to the input. For
            // (1,0,0), the first two copies equal the input, so their products are zero length and
            // are rejected. The third copy, (0,0,1), gives (0,-1,0), which is returned.
            XYZ temp = new XYZ(vector.X, -vector.Y, vector.Z);
            XYZ result = vector.CrossProduct(temp).Normalize();

            // The dot product must be exactly 0.0, so a candidate with rounding error is rejected
            // and the next shuffle is tried.
            if (result.IsZeroLength() == false && 0.0 == result.DotProduct(vector))
                return result;
            
            temp = new XYZ(vector.X, -vector.Z, vector.Y);
            result = vector.CrossProduct(temp).Normalize();
            
            if (result.IsZeroLength() == false && 0.0 == result.DotProduct(vector))
                return result;
            
            temp =new XYZ(vector.Z, vector.Y, vector.X);
            result = vector.CrossProduct(temp).Normalize();
            
            if (result.IsZeroLength() == false && 0.0 == result.DotProduct(vector))
                return result;

            // Reached only when all three candidates fail the checks above.
            result = new XYZ(1,1,1);
            return result;
        }

        /// <summary>
        /// Creates temporary model line for debugging purposes
        /// </summary>
        /// <param name="rvtBoundLine">Revit model line</param>
        /// <param name="rvtDoc">Revit document to create line in</param>
        public static void ShowLine(Line rvtBoundLine, Document rvtDoc)
        {
            // A normal perpendicular to the line, through its start point, gives a plane that
            // contains the whole line. NewModelCurve needs such a plane to place the curve on the
            // sketch plane.
            Plane plane = Plane.CreateByNormalAndOrigin(GetPerpendicularVector(rvtBoundLine.Direction), 
                rvtBoundLine.GetEndPoint(0)); 
            // The sketch plane is created before the SubTransaction starts, so it stays in the
            // document even when the curve creation below fails.
            SketchPlane skPlane = SketchPlane.Create(rvtDoc, plane);
            using var trans = new SubTransaction(rvtDoc);
            trans.Start();
            try
            {
                // The list for the journal key is added before NewModelCurve runs, so a failed
                // creation can still leave an empty list.
                if (_lineDebug.ContainsKey(rvtDoc.Application.RecordingJournalFilename) == false)
                    _lineDebug.Add(rvtDoc.Application.RecordingJournalFilename, new List<ModelCurve>());
                _lineDebug[rvtDoc.Application.RecordingJournalFilename]
                    .Add(rvtDoc.FamilyCreate.NewModelCurve(rvtBoundLine, skPlane));
            }
            catch (System.Exception)
            {
                // ignored
            }

            // Any creation exception is swallowed and the subtransaction is committed either way,
            // so a failed debug line never interrupts the caller.
            trans.Commit();
        }

        /// <summary>
        /// Creates temporary arc model line for debugging purposes
        /// </summary>
        /// <param name="rvtArc">Revit arc segment</param>
        /// <param name="rvtDoc">Revit document to create line in</param>
        public static void ShowArc(Arc rvtArc, Document rvtDoc)
        {
            Plane plane = Plane.CreateByNormalAndOrigin(rvtArc.Normal, rvtArc.Origin); 
            SketchPlane skPlane = SketchPlane.Create(rvtDoc, plane);
            using var trans = new SubTransaction(rvtDoc);
            trans.Start();
            try
            {
                rvtDoc.FamilyCreate.NewModelCurve(rvtArc, skPlane);
            }
            catch (System.Exception)
            {
                // ignored
            }
            trans.Commit();
        }

        /// <summary>
        /// Creates temporary bounding box model lines for debugging purposes
        /// </summary>
        /// <param name="rvtBox">Revit BoundingBoxXYZ</param>
        /// <param name="rvtDoc">Revit Document to create lines in</param>
        public static void ShowBox(BoundingBoxXYZ rvtBox, Document rvtDoc)
        {
            try
            {
                // Corners are built in the box's local coordinates from Min and Max, then mapped
                // to model coordinates by the box Transform. The first four lines close the face
                // at Min.Y, the next four close the face at Max.Y, and the last four join the two
                // faces along Y. All twelve lines are created before any is drawn. If
                // Line.CreateBound throws, for example on a box with a zero-length side, the catch
                // below leaves nothing drawn.
                Line[] boxLines = new[]
                {
                    Line.CreateBound(
                        rvtBox.Transform.OfPoint(rvtBox.Min),
                        rvtBox.Transform.OfPoint(new XYZ(rvtBox.Max.X, rvtBox.Min.Y, rvtBox.Min.Z))),
                    Line.CreateBound(
                        rvtBox.Transform.OfPoint(new XYZ(rvtBox.Max.X, rvtBox.Min.Y, rvtBox.Min.Z)),
                        rvtBox.Transform.OfPoint(new XYZ(rvtBox.Max.X, rvtBox.Min.Y, rvtBox.Max.Z))),
                    Line.CreateBound(
                        rvtBox.Transform.OfPoint(new XYZ(rvtBox.Max.X, rvtBox.Min.Y, rvtBox.Max.Z)),
                        rvtBox.Transform.OfPoint(new XYZ(rvtBox.Min.X, rvtBox.Min.Y, rvtBox.Max.Z))),
                    Line.CreateBound(
                        rvtBox.Transform.OfPoint(new XYZ(rvtBox.Min.X, rvtBox.Min.Y, rvtBox.Max.Z)),
                        rvtBox.Transform.OfPoint(rvtBox.Min)),
                    Line.CreateBound(
                        rvtBox.Transform.OfPoint(new XYZ(rvtBox.Min.X, rvtBox.Max.Y, rvtBox.Min.Z)),
                        rvtBox.Transform.OfPoint(new XYZ(rvtBox.Max.X, rvtBox.Max.Y, rvtBox.Min.Z))),
                    Line.CreateBound(
                        rvtBox.Transform.OfPoint(new XYZ(rvtBox.Max.X, rvtBox.Max.Y, rvtBox.Min.Z)),
                        rvtBox.Transform.OfPoint(rvtBox.Max)),
                    Line.CreateBound(
                        rvtBox.Transform.OfPoint(rvtBox.Max),
                        rvtBox.Transform.OfPoint(new XYZ(rvtBox.Min.X, rvtBox.Max.Y, rvtBox.Max.Z))),
                    Line.CreateBound(
                        rvtBox.Transform.OfPoint(new XYZ(rvtBox.Min.X, rvtBox.Max.Y, rvtBox.Max.Z)),
                        rvtBox.Transform.OfPoint(new XYZ(rvtBox.Min.X, rvtBox.Max.Y, rvtBox.Min.Z))),
                    Line.CreateBound(
                        rvtBox.Transform.OfPoint(rvtBox.Min),
                        rvtBox.Transform.OfPoint(new XYZ(rvtBox.Min.X, rvtBox.Max.Y, rvtBox.Min.Z))),
                    Line.CreateBound(
                        rvtBox.Transform.OfPoint(new XYZ(rvtBox.Max.X, rvtBox.Min.Y, rvtBox.Min.Z)),
                        rvtBox.Transform.OfPoint(new XYZ(rvtBox.Max.X, rvtBox.Max.Y, rvtBox.Min.Z))),
                    Line.CreateBound(
                        rvtBox.Transform.OfPoint(new XYZ(rvtBox.Max.X, rvtBox.Min.Y, rvtBox.Max.Z)),
                        rvtBox.Transform.OfPoint(rvtBox.Max)),
                    Line.CreateBound(
                        rvtBox.Transform.OfPoint(new XYZ(rvtBox.Min.X, rvtBox.Min.Y, rvtBox.Max.Z)),
                        rvtBox.Transform.OfPoint(new XYZ(rvtBox.Min.X, rvtBox.Max.Y, rvtBox.Max.Z)))
                };

                for (var i = 0; i < boxLines.Length; i++)
                {
                    // ShowLine gives each edge its own sketch plane and subtransaction and records
                    // it, so ClearLines removes the box.
                    ShowLine(boxLines[i], rvtDoc);
                }
            }
            catch
            {
            }
        }
    }
}
