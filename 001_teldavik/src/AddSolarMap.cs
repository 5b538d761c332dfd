/*
 * Runs a solar analysis on the active 3D view and shows its values on element faces. Execute
 * checks that the external link is connected and of a matching version, shows a settings form,
 * gathers elements of the chosen categories (picked by the user or all in the view) and opens one
 * transaction. GetSolarMapPoints, GetPerimCoords and GetFaceCoords sample points on each face,
 * rotate them by the project angle and write them as text, which goes to analyze_surfaces.
 * SetResultValues maps the returned values back to faces. The sampling fills three structures in
 * lockstep: the position and normal text, a UV list where null closes each face, and one face
 * reference per null. SetResultValues depends on that order, and all steps drive the shared
 * progress bar held on Aw_Application.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Windows.Forms;

namespace teldavik
{
    [Transaction(TransactionMode.Manual)]
    public partial class AddSolarMap : IExternalCommand
    {
        /// <summary>
        /// Graphics-style category id tested against door solids in GetPerimCoords: when door
        /// frames are not requested, a door solid is kept only if it has no style or its style
        /// category has this id.
        /// </summary>
        private const long DoorSubcategoryId = -2000025;

        public Result Execute(
         ExternalCommandData commandData,
         ref string message,
         ElementSet elements)
        {
            UIApplication uiapp = commandData.Application;
            // access current document
            Document activeDocument = commandData.Application.ActiveUIDocument.Document;
            UIDocument ActiveUIDocument = commandData.Application.ActiveUIDocument;

            // Check if Aw_Application exists before instantiating analysis results
            View3D view3d = activeDocument.ActiveView as View3D;
            // A missing link object or a non-3D active view fails with no message. The checks
            // below show a message and return Succeeded instead.
            if (Aw_Application.AW_transfer_class == null || view3d == null)
            {
                // If no 3d view is active or AWLink isn't running canceling action
                return Result.Failed;
            }
            else
            {
                if (Aw_Application.AW_transfer_class.revit_busy || !Aw_Application.AW_transfer_class.link_running)
                {
                    AWLink.Message.Show(AWLink.Message.NO_CONNECTION);
                    return Result.Succeeded;
                }

                if (!Aw_Application.AW_transfer_class.check_version("Solar Map"))
                {
                    AWLink.Message.Show(AWLink.Message.WRONG_AEC_VERSION);
                    return Result.Succeeded;
                }
            }

            // The form supplies the selection mode, the category filter, the window and door frame
            // options and the fill-gaps flag, all of which are read later.
            var form = new SolarMapConfForm(activeDocument);
            // Process form data
            if (form.ShowDialog() == DialogResult.Cancel)
                return Result.Succeeded;
            Boolean pickSurface = form.ComputeSelection;

            // Every step below runs in this one transaction. Each early failure rolls it back, and
            // so does the catch block on any exception.
            Transaction transaction = new Transaction(activeDocument, "Solar Map Analysis");
            transaction.Start();

            AnalysisResultUtils analysisResult = null;

            try
            {
                string temp1 = "";
                // Settings come from the link as text. A value that does not parse as an integer
                // rolls back and fails. ID is later passed to both Create and AddContent.
                Aw_Application.AW_transfer_class.get_env("Solar Map", "AW_SOLAR_ID", ref temp1);
                int ID;
                if (Int32.TryParse(temp1, out ID) == false)
                {
                    System.Diagnostics.Debug.WriteLine("Error! AW_SOLAR_ID is incorrectly defined! Value: " + temp1 + "to double");
                    transaction.RollBack();
                    return Result.Failed;
                }

                string temp2 = "";
                Aw_Application.AW_transfer_class.get_env("Solar Map", "AW_SOLAR_TYPE", ref temp2);
                int Type;
                if (Int32.TryParse(temp2, out Type) == false)
                {
                    System.Diagnostics.Debug.WriteLine("Error! AW_SOLAR_TYPE is incorrectly defined! Value: " + temp2 + "to double");
                    transaction.RollBack();
                    return Result.Failed;
                }

                if (activeDocument.ActiveView.DisplayStyle == DisplayStyle.Wireframe)
                {
                    activeDocument.ActiveView.DisplayStyle = DisplayStyle.HLR;
                }

                string description = "";
                Aw_Application.AW_transfer_class.get_solar_description(ref description);
                // Type indexes the semicolon-separated result names; for instance, names "A;B;C"
                // with Type 1 give "B". A Type past the last name throws and ends in the catch
                // block.
                string resultName = AnalysisResultUtils.ResultNames.Split(new[] { ';' }, StringSplitOptions.None)[Type];
                AnalysisResultUtils.Create(activeDocument, Type, resultName, description, ID, ref analysisResult, true, null);
                activeDocument.Regenerate();

                // The project position at the internal origin gives the angle used to rotate every
                // sampled point and normal.
                ProjectPosition projectPosition = activeDocument.ActiveProjectLocation.GetProjectPosition(new XYZ(0, 0, 0));
                if (projectPosition == null)
                    throw new Exception("Unable to read the project position");

                string temp3 = "";
                Aw_Application.AW_transfer_class.get_env("Solar Map", "AW_SOLAR_PRECISION", ref temp3);
                int precision;
                if (Int32.TryParse(temp3, out precision) == false)
                {
                    System.Diagnostics.Debug.WriteLine("Error! AW_SOLAR_ID is incorrectly defined! Value: " + temp3 + "to double");
                    transaction.RollBack();
                    return Result.Failed;
                }

                // Rotation about the vertical axis, applied in GetFaceCoords after any instance
                // transform.
                Transform transform = Transform.CreateRotation(XYZ.BasisZ, projectPosition.Angle);

                //Categories of the elements to analyse
                List<long> categories = form.GetFilter();

                // An empty category filter means nothing can match, so the run stops before any
                // geometry is read.
                if (categories.Count == 0)
                {
                    AWLink.Message.Show(AWLink.Message.NO_ELEMENTS);
                    transaction.RollBack();
                    return Result.Failed;
                }

                //This List will hold the needed elements
                List<Element> TargetElements = new List<Element>();

                //In Selection mode, get the selected elements
                if (pickSurface)
                {
                    IList<Reference> Selected_Elements = null;
                    try
                    {
                        // Pressing Escape throws OperationCanceledException. The analysis result
                        // created above is then finished and committed, with no values.
                        Selected_Elements = ActiveUIDocument.Selection.PickObjects(ObjectType.Element); //Select Surfaces
                    }
                    catch (Autodesk.Revit.Exceptions.OperationCanceledException)
                    {
                        analysisResult.FinishAnalysis();
                        transaction.Commit();
                        return Result.Succeeded;
                    }

                    foreach (Reference r in Selected_Elements)
                    {
                        Element element = activeDocument.GetElement(r.ElementId);

                        // Picked elements outside the chosen categories are dropped silently.
                        if (categories.Contains(element.Category.Id.Value))
                            TargetElements.Add(element);
                    }
                }
                else //In Automatic mode, get all elements of the view
                {
                    // Collects every non-type element visible in the 3D view. Elements with no
                    // category are skipped below.
                    List<Element> allElements = new FilteredElementCollector(activeDocument, view3d.Id).WhereElementIsNotElementType().ToList();

                    foreach (Element element in allElements)
                    {
                        if (element != null)
                        {
                            if (element.Category != null)
                            {
                                if (categories.Contains(element.Category.Id.Value))
                                {
                                    TargetElements.Add(element);
                                }
                            }
                        }
                    }
                }

                if (TargetElements.Count == 0)
                {
                    AWLink.Message.Show(AWLink.Message.NO_ELEMENTS);
                    transaction.RollBack();
                    return Result.Failed;
                }
                List<Reference> references = new List<Reference>(); // Face references, one per sampled face
                List<UV> _sun_points = new List<UV>(); // for storing points of visibility
                StringBuilder pos = new StringBuilder(); // Insantiation of list of points of visibility
                StringBuilder nor = new StringBuilder(); // Insantiation of list of normals
                int j = 0; // Total Number of Mesh Points

                // The bar is disposed at the end of a successful run, so a new one is made
                // whenever the stored one is null or disposed.
                if (Aw_Application._global_progress_bar is null || Aw_Application._global_progress_bar.IsDisposed)
                {
                    Aw_Application._global_progress_bar = new aw_global_progress_bar();
                }

                Aw_Application._global_progress_bar.Start(System.Windows.Forms.Form.ActiveForm).Link(4);
                //Get the normals and points
                GetSolarMapPoints(transform, references, _sun_points, pos, nor, activeDocument, TargetElements, ref j, precision, form.windowFrames, form.IsDoorsFrameChecked());

                // Both builders must hold more than one character, otherwise no face yielded a
                // point. Their first character is removed before they are sent.
                if (nor.Length > 1 && pos.Length > 1)
                {
                    pos = pos.Remove(0, 1);
                    nor = nor.Remove(0, 1);
                }
                else
                {
                    AWLink.Message.Show(AWLink.Message.NO_POINTS);
                    analysisResult.FinishAnalysis();
                    transaction.RollBack();
                    return Result.Failed;
                }
                string results = "";
                Aw_Application._global_progress_bar.increment_step();
                // The step count uses integer division: 2500 points give 2, and fewer than 1000
                // give 0.
                Aw_Application._global_progress_bar.start_step(AWLink.Message.ANALYSING_SURFACES, j / 1000);

                Aw_Application.AW_transfer_class.analyze_surfaces(pos.ToString(), nor.ToString(), ref results);

                Aw_Application._global_progress_bar.finish_step();

                List<double> sr = new List<double>();
                // The reply is split on single spaces and each token is parsed in the invariant
                // culture. A bad token becomes 0, so tokens "12.5 x 3" give 12.5, 0, 3. The values
                // must line up, in order, with the non-null UVs in _sun_points.
                String[] resultList = results.Split(' ');
                for (int i = 0; i < resultList.Length; i++)
                {
                    double n;
                    if (Double.TryParse(resultList[i], NumberStyles.Any, CultureInfo.InvariantCulture, out n) == false)
                    {
                        n = 0;
                        System.Diagnostics.Debug.WriteLine("Invalid Result. Unable to convert" + resultList[i] + "to double");
                    }
                    sr.Add(n);
                }
                string power = "";
                string unit = "";
                double conversion;
                // Type 1 reads the _0 settings with factor 1, Type 2 reads the _1 settings with
                // factor 0.01, and any other Type reads the plain settings with factor 1.
                if (Type == 1)
                {
                    conversion = 1;
                    Aw_Application.AW_transfer_class.get_env("Solar Map", "AW_SOLAR_POWER_0", ref power);
                    Aw_Application.AW_transfer_class.get_env("Solar Map", "AW_SOLAR_UNIT_0", ref unit);
                }
                else if (Type == 2)
                {
                    conversion = 0.01;
                    Aw_Application.AW_transfer_class.get_env("Solar Map", "AW_SOLAR_POWER_1", ref power);
                    Aw_Application.AW_transfer_class.get_env("Solar Map", "AW_SOLAR_UNIT_1", ref unit);
                }
                else
                {
                    conversion = 1;
                    Aw_Application.AW_transfer_class.get_env("Solar Map", "AW_SOLAR_POWER", ref power);
                    Aw_Application.AW_transfer_class.get_env("Solar Map", "AW_SOLAR_UNIT", ref unit);
                }

                SetResultValues(form.ApplyZero, references, _sun_points, sr, analysisResult, resultName);

                AnalysisDisplayColorSettings colorSettings = new AnalysisDisplayColorSettings();
                AnalysisResultUtils.SetResultColors(power, unit, conversion, colorSettings);
                analysisResult.AddContent(ID);
                analysisResult.StyleAnalysis(resultName, colorSettings, description.Length > 0, 1.0, true);
                analysisResult.FinishAnalysis();
                Aw_Application._global_progress_bar.finish_step();
                Aw_Application._global_progress_bar.Hide();
                transaction.Commit();
                // The bar is disposed after commit, so the finally block skips Close on success.
                Aw_Application._global_progress_bar.Reset();
                Aw_Application._global_progress_bar.Dispose();
            }//try
            catch (Exception ex)
            {
                // The full exception text goes back through message for Revit to report.
                transaction.RollBack();
                message = ex.ToString();
                System.Diagnostics.Debug.WriteLine("AW - Revit Add On" + ex.Message);
                return Result.Failed;
            }
            finally
            {
                // Closes the bar on early returns and after exceptions, when it has not already
                // been disposed.
                if (!(Aw_Application._global_progress_bar is null) && !Aw_Application._global_progress_bar.IsDisposed)
                    Aw_Application._global_progress_bar.Close();
            }
            return Result.Succeeded;

        }//execute buton

        //Retrieves the face coordinates and normals of the elements
        public static void GetSolarMapPoints(Transform transform, List<Reference> references, List<UV> solarMapData, StringBuilder positions, StringBuilder normals, Document doc, List<Element> elements, ref int points, int precision, bool windowFrames, bool doorFrames)
        {
            // References must be computed: GetFaceCoords ignores faces whose Reference is null,
            // and each stored reference is where SetResultValues places that face's values.
            Autodesk.Revit.DB.Options options = new Options();
            options.ComputeReferences = true;

            // One progress increment per element, including elements whose geometry is null.
            Aw_Application._global_progress_bar.start_step(AWLink.Message.READING_GEOMETRY, elements.Count);

            foreach (Element element in elements)
            {
                Aw_Application._global_progress_bar.increment_step();

                GeometryElement geomElem = element.get_Geometry(options);

                if (geomElem == null)
                {
                    continue;
                }

                // Category is read without a null check. Both collection paths only admit elements
                // whose category id is in the filter.
                BuiltInCategory elementCategory = (BuiltInCategory)element.Category.Id.Value;

                // The frame flags are set only when the element is of that category and the
                // matching form option is on.
                bool isWindow = (elementCategory == BuiltInCategory.OST_Windows && windowFrames);
                bool isDoor = (elementCategory == BuiltInCategory.OST_Doors && doorFrames);

                // Top-level geometry starts with the identity as its instance transform.
                GetPerimCoords(geomElem, element, transform, Transform.Identity, references, solarMapData,
                                positions, normals, doc, ref points, precision, elementCategory, isWindow, isDoor);

                Aw_Application._global_progress_bar.Update();
            }
            Aw_Application._global_progress_bar.finish_step();
        }
        /// <summary>
        /// Walks a geometry tree. Faces and the faces of solids are sampled directly, and geometry
        /// instances are recursed into with their transform and the adaptive flag set.
        /// GetInstanceGeometry already returns model-space geometry, and the flag makes
        /// GetFaceCoords skip the instance transform so it is not applied twice.
        /// </summary>
        private static void GetPerimCoords(GeometryElement geomE, Element e, Transform transform,
                                            Transform transform2,
                                            List<Reference> references, List<UV> solarMapData,
                                            StringBuilder positions, StringBuilder normals,
                                            Document doc, ref int points, int precision,
                                            BuiltInCategory category, bool isWindow, bool isDoor,
                                            bool adaptivePoint = false)
        {
            foreach (GeometryObject obj in geomE.ToList())
            {
                Solid solid = obj as Solid;
                if (solid == null)
                {
                    Face face = obj as Face;
                    if (face != null)
                    {
                        GetFaceCoords(transform, transform2, e, references, solarMapData, positions, normals, doc, face, ref points, precision, category, isWindow, isDoor, adaptivePoint);
                    }
                    else
                    {
                        GeometryInstance geomInst = obj as GeometryInstance;
                        if (geomInst != null)
                        {
                            GeometryElement geomElem = geomInst.GetInstanceGeometry();
                            if (geomElem != null)
                            {
                                GetPerimCoords(geomElem, e, transform, geomInst.Transform, references, solarMapData, positions, normals, doc, ref points, precision, category, isWindow, isDoor, true);
                            }
                        }
                    }
                }
                else
                {
                    // For doors without the frame option, only solids whose graphics style
                    // category matches DoorSubcategoryId, or whose style is not found, are
                    // sampled.
                    if (category == BuiltInCategory.OST_Doors && !isDoor)
                    {
                        GraphicsStyle doorStyle = doc.GetElement(solid.GraphicsStyleId) as GraphicsStyle;
                        if (doorStyle != null && doorStyle.GraphicsStyleCategory.Id.Value != DoorSubcategoryId)
                        {
                            continue;
                        }
                    }
                    foreach (Face face in solid.Faces)
                    {
                        GetFaceCoords(transform, transform2, e, references, solarMapData, positions, normals, doc, face, ref points, precision, category, isWindow, isDoor, adaptivePoint);
                    }
                }
            }
        }
        /// <summary>
        /// Samples a grid of UV points inside the face's UV bounding box in four sweeps, plus two
        /// extra lines for window or door frames. Each accepted point appends a position, a normal
        /// and its UV. After at least one point, the face reference and a null marker are appended,
        /// which keeps references one per null.
        /// </summary>
        private static void GetFaceCoords(Transform transform, Transform transform2,
                                           Element ele, List<Reference> references,
                                           List<UV> solarMapData, StringBuilder positions,
                                           StringBuilder normals, Document doc, Face face,
                                           ref int points, int precision,
                                           BuiltInCategory category, bool isWindow, bool isDoor,
                                           bool adaptive)
        {
            if (face == null || face.Reference == null)
                return;
            // With the frame option off, a window face is sampled only if its material, or else
            // the category material, has transparency above zero. A face with neither material is
            // skipped.
            if (category == BuiltInCategory.OST_Windows)
            {
                if (!isWindow)
                {
                    Material material = doc.GetElement(face.MaterialElementId) as Material;
                    if (material == null)
                    {
                        material = ele.Category.Material;
                        if (material == null)
                        {
                            return;
                        }
                    }
                    if (material.Transparency <= 0)
                        return;
                }
            }
            BoundingBoxUV bbox = face.GetBoundingBox();
            UV bmin = bbox.Min;
            UV bmax = bbox.Max;
            int startCount = solarMapData.Count;
            double rangeU = bmax.U - bmin.U;
            double rangeV = bmax.V - bmin.V;
            bool isMass = category == BuiltInCategory.OST_Mass;
            // Grid spacing per axis comes from StepCount. The edge offset is a tenth of the grid
            // step when the range exceeds 1, and a tenth of the range otherwise: a range of 0.5
            // gives an offset of 0.05.
            double gridX = AnalysisResultUtils.StepCount(precision, rangeU + rangeV / rangeU, isMass);
            double gridY = AnalysisResultUtils.StepCount(precision, rangeV + rangeU / rangeV, isMass);
            double xSteps = rangeU > 1 ? gridX / 10 : rangeU / 10;
            double ySteps = rangeV > 1 ? gridY / 10 : rangeV / 10;

            Func<double, double, int> func;

            // Returns 1 when the UV lies on the face and was recorded, 0 otherwise, so points
            // counts recorded samples. In the branch writing "0 " placeholders, the UV is still
            // stored so the returned values stay aligned.
            func = delegate(double xV, double yV)
            {
                UV uv = new UV(xV, yV);
                if (!face.IsInside(uv))
                {
                    return 0;
                }
                XYZ xYZ = face.Evaluate(uv);
                XYZ normal = face.ComputeNormal(uv);
                if (!adaptive)
                {
                    xYZ = transform2.OfPoint(xYZ);
                    normal = transform2.OfVector(normal);
                }
                if (!AnalysisResultUtils.toShowWindowFrames() && doc.GetWallFamily(xYZ.AngleTo(normal)) != null)
                {
                    positions.Append("0 ");
                    normals.Append("0 ");
                    solarMapData.Add(uv);
                    return 1;
                }
                // Positions are written as Y, X, Z in meters after the project rotation. Normals
                // are rotated the same way and written in the same Y, X, Z order.
                xYZ = transform.OfPoint(xYZ);
                string x = "{" + UnitUtils.ConvertFromInternalUnits(xYZ.Y, UnitTypeId.Meters).ToString(CultureInfo.InvariantCulture)
                    + "," + UnitUtils.ConvertFromInternalUnits(xYZ.X, UnitTypeId.Meters).ToString(CultureInfo.InvariantCulture)
                    + "," + UnitUtils.ConvertFromInternalUnits(xYZ.Z, UnitTypeId.Meters).ToString(CultureInfo.InvariantCulture);
                positions.Append(x);
                normal = transform.OfVector(normal);
                x = "{" + normal.Y.ToString(CultureInfo.InvariantCulture) + "," + normal.X.ToString(CultureInfo.InvariantCulture) + "," + normal.Z.ToString(CultureInfo.InvariantCulture);
                normals.Append(x);
                solarMapData.Add(uv);
                return 1;
            };
            double _y;
            double x2 = bmin.U + xSteps;
            // Four sweeps start offset from each corner and move toward bmax / 2 on both axes. For
            // example, with a box from (0,0) to (10,6), both steps 2 and offsets 0.2, the first
            // sweep visits U 0.2, 2.2, 4.2 and V 0.2, 2.2. The second visits V 5.8, 3.8, the third
            // U 9.8, 7.8, 5.8, and the fourth combines the two upper ranges.
            while (x2 < bmax.U / 2.0)
            {
                _y = bmin.V + ySteps;
                while (_y < bmax.V / 2.0)
                {
                    points += func(x2, _y);
                    _y += gridY;
                }
                x2 += gridX;
            }
            x2 = bmin.U + xSteps;
            while (x2 < bmax.U / 2.0)
            {
                _y = bmax.V - ySteps;
                while (_y > bmax.V / 2.0)
                {
                    points += func(x2, _y);
                    _y -= gridY;
                }
                x2 += gridX;
            }
            x2 = bmax.U - xSteps;
            while (x2 > bmax.U / 2.0)
            {
                _y = bmin.V + ySteps;
                while (_y < bmax.V / 2.0)
                {
                    points += func(x2, _y);
                    _y += gridY;
                }
                x2 -= gridX;
            }
            x2 = bmax.U - xSteps;
            while (x2 > bmax.U / 2.0)
            {
                _y = bmax.V - ySteps;
                while (_y > bmax.V / 2.0)
                {
                    points += func(x2, _y);
                    _y -= gridY;
                }
                x2 -= gridX;
            }
            // For frames, two more lines cross the whole box at V = bmax.V / 2 and U = bmax.U / 2.
            // In the example box above, the first line visits U 0.2, 2.2, 4.2, 6.2, 8.2 at V 3.
            if (isWindow | isDoor)
            {
                x2 = bmin.U + xSteps;
                while (x2 < bmax.U)
                {
                    points += func(x2, bmax.V / 2.0);
                    x2 += gridX;
                }
                _y = bmin.V + ySteps;
                while (_y < bmax.V)
                {
                    points += func(bmax.U / 2.0, _y);
                    _y += gridY;
                }
            }
            // A face with no recorded point adds neither a reference nor a null marker.
            if (solarMapData.Count <= startCount)
                return;

            references.Add(face.Reference);
            solarMapData.Add(null);
        }
        /// <summary>
        /// Walks the UV list, taking one result value per UV and the next reference at each null
        /// marker. A face is sent with all its points when any value is positive. Otherwise, with
        /// fillGaps, it is sent as a single zero at its last UV; without fillGaps it gets nothing.
        /// For example, UVs a, b, null, c, null with values 0, 4, 0 send face one fully, and send
        /// face two only as a zero at c.
        /// </summary>
        private void SetResultValues(bool fillGaps, List<Reference> references, List<UV> solarMapData,
                                      List<double> results, AnalysisResultUtils analysisResult, string name)
        {
            Aw_Application._global_progress_bar.increment_step();
            Aw_Application._global_progress_bar.start_step(AWLink.Message.SETTING_RESULTS, references.Count);
            Reference r = null;
            int refCount = -1;
            int resultCount = -1;
            List<UV> facePoints = new List<UV>();
            List<double> totalValues = new List<double>();
            analysisResult.Reset(false);
            double value = 0;
            Boolean hasValues = false;

            for (int i = 0; i < solarMapData.Count; i++)
            {
                UV uv = solarMapData[i];

                if (uv == null) //End of a face
                {
                    // References were added one per null marker, so refCount stays in step with
                    // the faces.
                    r = references[++refCount];

                    if (hasValues)
                        analysisResult.AddPointResult(r, facePoints, totalValues);
                    else if (fillGaps && i > 0)
                    {
                        facePoints.Clear();
                        facePoints.Add(solarMapData[i - 1]);
                        totalValues.Clear();
                        totalValues.Add(0);
                        analysisResult.AddPointResult(r, facePoints, totalValues);
                    }

                    facePoints.Clear();
                    totalValues.Clear();
                    hasValues = false;

                    Aw_Application._global_progress_bar.Update();
                    continue;
                }

                // The values are consumed in the same order the UVs were recorded.
                value = results[++resultCount];
                if (!hasValues)
                    hasValues = value > 0;
                facePoints.Add(uv);
                totalValues.Add(value);
            }
            Aw_Application._global_progress_bar.finish_step();
        }// SetResultValues
    }// Public Class AddSolarMap
}// NameSpace teldavik
