/*
 * Revit external command that runs in one manual transaction. It builds surface results requested
 * as the light-map type, and when the resulting type is neither LightMap nor RoomAnalysis, it
 * deletes the element whose id sdx_GetSolarMapResultsId returns for each room-floor generic model
 * and cleans that model's results display. If anything throws, the transaction is rolled back, the
 * full exception text goes into message, a message box is shown and Failed is returned. Otherwise
 * it commits and returns Succeeded.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.UI;
using System;
using System.Linq;
using System.Windows.Forms;

namespace teldavik
{
    [Transaction(TransactionMode.Manual)]
    public class RemoveLightMap : IExternalCommand
    {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            Document doc = commandData.Application.ActiveUIDocument.Document;
            Transaction transaction = new Transaction(doc, "Test");
            transaction.Start();
            try
            {
                AnalysisResultUtils analysisResultUtils = new AnalysisResultUtils(doc, AnalysisResultType.LightMap, -1, null);
                analysisResultUtils.InitSurfaceResults();
                // Deletion runs only when InitSurfaceResults leaves Type as something other than
                // LightMap or RoomAnalysis. In both of those cases the transaction commits without
                // changes.
                if (analysisResultUtils.Type != AnalysisResultType.LightMap)
                {
                    if (analysisResultUtils.Type != AnalysisResultType.RoomAnalysis)
                    {
                        foreach (Element item in new FilteredElementCollector(doc).OfCategory(BuiltInCategory.OST_GenericModel).ToList())
                        {
                            if (item != null && item.IsValidObject)
                            {
                                // Only room-floor generic models are processed. Every other
                                // generic model is skipped.
                                if (item.sdx_GetGenericModelType() != AWGenericModelType.RoomFloor)
                                {
                                    continue;
                                }
                                doc.Delete(item.sdx_GetSolarMapResultsId());
                                item.sdx_TryCleanResultsDisplay();
                            }
                        }
                        transaction.Commit();
                        return Result.Succeeded;
                    }
                }
                transaction.Commit();
            }
            catch (Exception exception)
            {
                transaction.RollBack();
                message = exception.ToString();
                MessageBox.Show("SetPhotoAnalysis Failed" + exception.Message);
                return Result.Failed;
            }
            return Result.Succeeded;
        }
    }
}
