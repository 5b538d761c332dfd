using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using System;
using System.Collections.Generic;
using System.Linq;

namespace teldavik
{
    public partial class AnalysisResultUtils
    {
        private Document doc;
        private View view;
        private View3D view3d;
        private AnalysisResultType resultType;
        private int subType;
        private BoundingBoxXYZ boundingBox;
        private bool isBoundBox;
        private SpatialFieldManager analysisResults;
        private int currentAnalysis;
        private AnalysisResultSchema resultSchema;

        /// <summary>
        /// Creates an instance of AnalysisResultUtils class
        /// </summary>
        public AnalysisResultUtils(Document doc, AnalysisResultType type, int subType = -1, View view = null)
        {
            this.doc = doc;
            this.view = (view is null ? doc.ActiveView : view);
            this.resultType = type;
            this.view3d = this.view as View3D;
            this.subType = subType;
            this.boundingBox = view3d != null && view3d.IsSectionBoxActive ? view3d.GetSectionBox() : null;
            this.isBoundBox = this.boundingBox != null;
            this.analysisResults = null;
            this.currentAnalysis = -1;
            this.resultSchema = null;
        }

        /// <summary>
        /// Returns the document set in the constructor
        /// </summary>
        public Document Document { get { return this.doc; } }

        /// <summary>
        /// Returns the definitive view to be analysed based on document and view set in the constructor
        /// </summary>
        public View ActiveView { get { return this.view; } }

        /// <summary>
        /// Returns the type of result analysed
        /// </summary>
        public AnalysisResultType ResultType { get { return this.resultType; } }

        /// <summary>
        /// Returns the sub type of result analysed
        /// </summary>
        public int SubType { get { return this.subType; } }

        /// <summary>
        /// Removes any analysis display in the current view
        /// </summary>
        public void RemoveAnalysis()
        {
            if (analysisResults == null)
            {
                try
                {
                    analysisResults = GetSpatialFieldManager(this.view);
                }
                catch (Exception)
                {
                    return;
                }
            }
            WriteEXSettings(bltPoints: true);
        }

        /// <summary>
        /// Verifies if there's any analysis run in relation to the informend result type
        /// </summary>
        public bool AnalysisExistsInDocument(AnalysisResultType resultType)
        {
            return ResultsCount(this.doc, resultType) > 0;
        }

        /// <summary>
        /// Verifies if there's any analysis run in relation to the informend result type and visible on the current view
        /// </summary>
        public bool AnalysisExists(AnalysisResultType resultType)
        {

            if (analysisResults == null)
            {
                try
                {
                    analysisResults = GetSpatialFieldManager(this.view);
                }
                catch (Exception)
                {
                    return false;
                }
            }
            IList<int> primitives = analysisResults.GetRegisteredResults();

            List<AnalysisResultData> resultsData = ReadEXSettings(this.doc).Where(a => a.resultType == resultType).ToList();
            foreach (int primitive in primitives)
            {
                AnalysisResultSchema resultSchema = this.analysisResults.GetResultSchema(primitive);
                if (resultsData.Count(a => a.Label == resultSchema.Name) > 0)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Creates a data scheme for some types of result and makes it ready to receive analysis data
        /// </summary>
        /// <param name="schemaName">A name for the analysis result</param>
        /// <param name="resultSchema">Output AnalysisResultSchema component</param>
        /// <param name="unitNames">List of units for the analysis</param>
        /// <param name="unitMultipliers">List of unti multipliers</param>
        /// <param name="schemaDescription">Shcema description</param>
        /// <param name="setVisibility">If true, puts the new analysis visibility set to true, hides the others</param>
        public void StartAnalysis(string schemaName, out AnalysisResultSchema resultSchema, List<string> unitNames = null, List<double> unitMultipliers = null, string schemaDescription = "", bool setVisibility = true)
        {
            int currentResult = -1;
            resultSchema = null;
            try
            {
                analysisResults = GetSpatialFieldManager(this.view);
            }
            catch (Exception)
            {
                return;
            }
            // Change boundingbox to false to avoid creating a secondary analysis
            if (this.isBoundBox) this.view3d.IsSectionBoxActive = false;
            // Gets the existing schemas
            foreach (int analysisDataIndex in analysisResults.GetRegisteredResults())
            {
                resultSchema = analysisResults.GetResultSchema(analysisDataIndex);
                // If the scheme already existis for the building type, verify if visibility is true
                if (resultSchema.Name == schemaName)
                {
                    currentResult = analysisDataIndex;
                    // If visibility is false, leave the analysis as it is
                    if (!setVisibility)
                    {
                        continue;
                    }
                    // If visibility is true, show this analysis
                    resultSchema.IsVisible = true;
                    analysisResults.SetResultSchema(analysisDataIndex, resultSchema);
                }
                else if (setVisibility)
                {
                    // Deactivate any other building type analysis that is not the selected building type
                    resultSchema.IsVisible = false;
                    analysisResults.SetResultSchema(analysisDataIndex, resultSchema);
                }
            }
            //If there is no scheme for the building type, create schema
            if (currentResult == -1)
            {
                resultSchema = new AnalysisResultSchema(schemaName, schemaDescription.Count() > 0 ? schemaDescription : "");
                // Include the Unit Names and Unit Multiplier values
                if (unitNames != null && unitMultipliers != null)
                {
                    // Sets the unit names and multipliers for the AnalysisResultSchema
                    resultSchema.SetUnits(unitNames, unitMultipliers);
                }
                // Add the scheme to the FieldManager
                // Obtains the currentResult -> Integer
                currentResult = analysisResults.RegisterResult(resultSchema);
            }
            else
            {
                resultSchema = analysisResults.GetResultSchema(currentResult);
                resultSchema.Description = schemaDescription.Count() > 0 ? schemaDescription : "";
            }
            analysisResults.SetMeasurementNames(new List<string>(new[] { string.Empty }));
            // Store all these attributes for later usage
            this.currentAnalysis = currentResult;
            this.resultSchema = resultSchema;
            return;
        }

        /// <summary>
        /// Returns true if there is an analysis of given type active in the current view.
        /// </summary>
        /// <param name="view">View to analyse</param>
        /// <param name="schemaName">The name of the analysis schema</param>
        public static bool IsAnalysisActive(View view, string schemaName)
        {
            if (view == null || string.IsNullOrWhiteSpace(schemaName))
            {
                return false;
            }
            SpatialFieldManager results = null;
            try
            {
                results = GetSpatialFieldManager(view);
            }
            catch (Exception)
            {
                return false;
            }
            if (results == null)
            {
                return false;
            }
            foreach (int primitiveId in results.GetRegisteredResults())
            {
                AnalysisResultSchema doc = results.GetResultSchema(primitiveId);
                if (doc.Name != schemaName)
                {
                    continue;
                }

                return doc.IsVisible;
            }
            return false;
        }

        /// <summary>
        /// Show or hide a given analysis schema in the current view.
        /// </summary>
        /// <param name="schemaName">The name of the analysis schema</param>
        /// <param name="status">New status</param>
        public void SetDisplayAnalysis(string schemaName, bool status)
        {
            try
            {
                analysisResults = GetSpatialFieldManager(this.view);
            }
            catch (Exception)
            {
                return;
            }

            foreach (int primitiveId in analysisResults.GetRegisteredResults())
            {
                AnalysisResultSchema doc = analysisResults.GetResultSchema(primitiveId);
                if (doc.Name != schemaName)
                {
                    continue;
                }
                doc.IsVisible = status;
                analysisResults.SetResultSchema(primitiveId, doc);
                return;
            }
        }

        /// <summary>
        /// Creates the Analysis Style and Legent (if necessary, updates object properties) and connects the legend to the AnalysisResultSchema.
        /// </summary>
        /// <param name="styleName">A name for the analysis style</param>
        /// <param name="colorSettings">The colour setting</param>
        /// <param name="description">Include legend's description</param>
        /// <param name="rounding">The rounding value for the legend</param>
        /// <param name="overwrite">Indicates if the AnalysisDisplayStyle is updated based on inputs</param>
        public void StyleAnalysis(string styleName, AnalysisDisplayColorSettings colorSettings, bool description = false, double rounding = 0.05, bool overwrite = false)
        {
            if (this.resultSchema == null)
            {
                return;
            }
            GetResultData(this.doc, this.resultType, this.subType, this.view.Id).ColorSettings = colorSettings;

            AnalysisDisplayColoredSurfaceSettings analysisSettings = new AnalysisDisplayColoredSurfaceSettings
            {
                ShowGridLines = false
            };

            AnalysisDisplayLegendSettings legendSettings = new AnalysisDisplayLegendSettings
            {
                NumberOfSteps = 10,
                Rounding = rounding,
                ShowDataDescription = description,
                ShowLegend = true
            };

            FilteredElementCollector analysisCollector = new FilteredElementCollector(this.doc).OfClass(typeof(AnalysisDisplayStyle));
            IEnumerable<Element> analysisFound = analysisCollector.Where(a => a.Name == styleName);

            FilteredElementCollector fec = new FilteredElementCollector(this.doc);
            fec.OfClass(typeof(TextNoteType));
            IEnumerable<Element> types = fec.Where(ttt => ttt.Name == "AWSolarAnalysis");
            if (types.Count() > 0)
            {
                TextNoteType noteType = (TextNoteType)types.Cast<TextNoteType>().ElementAt(0);
                legendSettings.TextTypeId = noteType.Id;
            }

            AnalysisDisplayStyle analysisDisplayStyle = analysisFound.Count() == 0 ? AnalysisDisplayStyle.CreateAnalysisDisplayStyle(this.doc, styleName, analysisSettings, colorSettings, legendSettings) : (AnalysisDisplayStyle)analysisFound.Cast<AnalysisDisplayStyle>().ElementAt(0); // Creates display style type
            if (analysisFound.Count() > 0 && overwrite)
            {
                analysisDisplayStyle.SetColoredSurfaceSettings(analysisSettings);
                analysisDisplayStyle.SetColorSettings(colorSettings);
                analysisDisplayStyle.SetLegendSettings(legendSettings);

            }
            // Point the AnalysisResultSchema to the appropriate Analysis Display Style
            this.resultSchema.AnalysisDisplayStyleId = analysisDisplayStyle.Id;
            this.analysisResults.SetResultSchema(this.currentAnalysis, this.resultSchema);

            AnalysisDisplayLegend legend = this.analysisResults.GetLegend();
            if (ResultsCount(this.doc, this.view.Id) > 1)
            {
                return;
            }

            if (legend == null)
            {
                return;
            }
            // Get the legend geometry
            Options objectOptions = new Options();
            objectOptions.ComputeReferences = true;
            objectOptions.View = this.view;

            GeometryElement obstacles = legend.get_Geometry(objectOptions);
            if (obstacles == null)
            {
                return;
            }
            foreach (GeometryObject item in obstacles)
            {
                if (item == null)
                {
                    continue;
                }
                if (item is Line line)
                {
                    legend.Location.Move(new XYZ(-line.Origin.Y, -line.Origin.X, 0));
                    break;
                }
            }

            return;
        }

        /// <summary>
        /// Retrieves a Revit Analysis Display Style instance based on the schemaName.
        /// </summary>
        /// <param name="document">Revit Document</param>
        /// <param name="schemaName">The name of the analysis schema</param>
        public static AnalysisDisplayStyle GetAnalysisDisplayStyle(Document document, string schemaName)
        {
            AnalysisDisplayStyle analysisStyle = null;
            IEnumerable<Element> analysisFound = new FilteredElementCollector(document).OfClass(typeof(AnalysisDisplayStyle))
                .Where(a => a.Name == schemaName);
            if (analysisFound.Count() > 0)
            {
                analysisStyle = (AnalysisDisplayStyle)analysisFound.Cast<AnalysisDisplayStyle>().ElementAt(0);
            }
            return analysisStyle;
        }

        /// <summary>
        /// Writes the user content data on a scheme for some types of result
        /// </summary>
        /// <param name="content">Variant containing object with data to be stored on SpatialFieldManager</param>
        public void AddContent(object content)
        {
            if (resultSchema is null)
            {
                return;
            }
            GetResultData(this.doc, this.resultType, this.subType, this.view.Id).Content = content;
        }

        /// <summary>
        /// Writes the analysis data on a scheme for some types of result against a 2D planar element
        /// </summary>
        public int ApplyAnalysis(Reference reference, List<UV> uvs, List<double> values)
        {
            if (resultSchema is null)
            {
                return -1;
            }

            List<ValueAtPoint> valPerPoint = new List<ValueAtPoint>();
            foreach (var item in values)
            {
                valPerPoint.Add(new ValueAtPoint(new List<double>() { item }));
            }

            int mainResultIndex = -1;
            try
            {
                mainResultIndex = this.analysisResults.AddSpatialFieldPrimitive(reference);
                this.analysisResults.UpdateSpatialFieldPrimitive(mainResultIndex, new FieldDomainPointsByUV(uvs), new FieldValues(valPerPoint), this.currentAnalysis);

                AnalysisResultData resultData = UpdateExistingAnalysisResults(
                    this.doc,
                    this.resultType,
                    this.view.Id,
                    reference.ConvertToStableRepresentation(this.doc),
                    this.subType,
                    resultSchema.Name,
                    resultSchema.Description,
                    uvs,
                    values
                );
                if (resultData != null)
                {
                    resultData.Primitives.Add(mainResultIndex);
                }
            }
            catch (Exception)
            {
            }
            return mainResultIndex;
        }

        /// <summary>
        /// Writes the analysis data on a scheme for some types of result against a 2D planar element
        /// </summary>
        public int ApplyAnalysis(AnalysisResultUV data)
        {
            if (this.resultSchema == null || data is null)
            {
                return -1;
            }

            Reference reference = data.GetReference(this.doc);
            if (reference is null)
            {
                return -1;
            }

            int mainResultIndex = this.analysisResults.AddSpatialFieldPrimitive(reference);
            this.analysisResults.UpdateSpatialFieldPrimitive(mainResultIndex, data.getUVs(), data.getValues(), this.currentAnalysis);
            return mainResultIndex;
        }

        /// <summary>
        /// Commits current analysis to view
        /// </summary>
        public void FinishAnalysis()
        {
            if (this.isBoundBox)
            {
                this.view3d.IsSectionBoxActive = true;
                this.view3d.SetSectionBox(this.boundingBox);
            }
        }

        /// <summary>
        /// Removes a specific analysis from current view
        /// </summary>
        public void RemoveAnalysisFromView(List<int> primitives, string schemaName = "")
        {
            if (this.analysisResults == null)
            {
                return;
            }
            try
            {
                // Indexes for each registered result
                IList<int> analysesIds = this.analysisResults.GetRegisteredResults();
                // Remove all updated results from registered AnalysisResults primitives
                for (int x = primitives.Count - 1; x >= 0; x--)
                {
                    this.analysisResults.RemoveSpatialFieldPrimitive(primitives[x]);
                }
                if (!string.IsNullOrWhiteSpace(schemaName))
                {
                    AnalysisResultSchema resultSchema = null;
                    foreach (int analysisDataIndex in analysesIds)
                    {
                        resultSchema = this.analysisResults.GetResultSchema(analysisDataIndex);
                        if (resultSchema.Name == schemaName)
                        {
                            resultSchema.IsVisible = false;
                            if (this.doc.GetElement(resultSchema.AnalysisDisplayStyleId) != null)
                            {
                                this.doc.Delete(resultSchema.AnalysisDisplayStyleId);
                            }
                            this.analysisResults.SetResultSchema(analysisDataIndex, resultSchema);
                            break;
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
            primitives.Clear();
        }

        /// <summary>
        /// Returns the instance of the SpatialFieldManager wheter it already exists or a new one.
        /// </summary>
        /// <param name="view">View to analyse</param>
        private static SpatialFieldManager GetSpatialFieldManager(View view)
        {
            SpatialFieldManager spatialFieldManager = SpatialFieldManager.GetSpatialFieldManager(view);
            if (spatialFieldManager != null)
            {
                return spatialFieldManager;
            }
            try
            {
                return SpatialFieldManager.CreateSpatialFieldManager(view, 1);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Obtains the top face of a given  element
        /// </summary>
        /// <param name="elem">Element to extract the face from</param>
        public static Face GetTopFace(Element elem)
        {
            if (elem is null || !elem.IsValidObject)
            {
                return null;
            }
            GeometryElement geomElement = null;
            Options options = new Options();
            options.ComputeReferences = true;
            geomElement = elem.get_Geometry(options);
            if (geomElement == null)
            {
                return null;
            }

            foreach (object item in geomElement.ToList())
            {
                Solid solid = item as Solid;
                if (solid == null)
                {
                    continue;
                }
                foreach (Face tempFace in solid.Faces)
                {
                    if (tempFace == null || tempFace.Reference == null)
                    {
                        continue;
                    }
                    var uvBBox = tempFace.GetBoundingBox();
                    if (tempFace.ComputeNormal(uvBBox.Max - uvBBox.Min).Z <= 0.0)
                    {
                        continue;
                    }
                    return tempFace;
                }
            }
            return null;
        }

        /// <summary>
        /// Adds direct shapes to the model
        /// </summary>
        public static void CreateDirectShapes(Document doc, List<XYZ> contours, List<Face> faces, List<DirectShape> shapes, List<SpatialElement> rooms)
        {
            int index = 0;
            foreach (SpatialElement item in rooms)
            {
                List<Curve> crvs = new List<Curve>();
                for (int point = index + 1; point < contours.Count; point++)
                {
                    index = point;
                    if (contours[point] == null)
                    {
                        index++;
                        break;
                    }
                    crvs.Add(Line.CreateBound(contours[point - 1], contours[point]));
                }
                if (crvs.Count == 0)
                {
                    shapes.Add(null);
                    faces.Add(null);
                    ErrorReporter.Show(StringLookup.Lookup("", 59263));
                    continue;
                }
                DirectShape shape = CreateDirectShape(doc,
                    AWGenericModelType.RoomFloor,
                    item.Id,
                    CurveLoop.Create(crvs),
                    new XYZ(0, 0, 1),
                    100, null);
                if (shape == null)
                {
                    shapes.Add(null);
                    faces.Add(null);
                    ErrorReporter.Show(StringLookup.Lookup("", 59263));
                    continue;
                }
                doc.Regenerate();
                Face face = GetTopFace(shape);
                if (face != null)
                {
                    shapes.Add(shape);
                    faces.Add(face);
                    continue;
                }
                shapes.Add(null);
                faces.Add(null);
                doc.Delete(shape.Id);
                ErrorReporter.Show(StringLookup.Lookup("", 59665));
            }
        }
    }
}
