/*
 * Provides a Revit command that removes room analysis results, plus two selection filters that
 * limit picking to spaces or to rooms. The command works inside a single manual transaction: it
 * first asks AnalysisResultUtils to remove the room analysis. Only when neither the light map
 * cache nor the room analysis cache is still valid does it also delete AW generic models of the
 * room-floor type. Any exception rolls the whole transaction back and is reported to the user.
 */
using System;
using System.Linq;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using System.Windows.Forms;

namespace teldavik
{
    /// <summary>
    /// Manual mode lets Execute open and commit its own transaction.
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    public class RemoveRoomAnalysis : IExternalCommand
    {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            Result result = Result.Failed;
            Document document = commandData.Application.ActiveUIDocument.Document;
            Transaction transaction = new Transaction(document, "remove room");
            transaction.Start();
            try
            {
                var analysisResultUtils = new AnalysisResultUtils(document, AnalysisResultType.RoomAnalysis, -1, null);
                analysisResultUtils.RemoveAnalysis();
                // A valid cache for either type ends the command here, committing only the
                // RemoveAnalysis changes and leaving room-floor models in place.
                if (analysisResultUtils.IsValidCache(AnalysisResultType.LightMap) ||
                    analysisResultUtils.IsValidCache(AnalysisResultType.RoomAnalysis))
                {
                    transaction.Commit();
                    return Result.Succeeded;
                }
                // The collector is copied into a list first, so deleting elements during the loop
                // does not disturb the iteration.
                var list = new FilteredElementCollector(document).OfCategory(BuiltInCategory.OST_GenericModel)
                    .ToList();
                var enumerator = list.GetEnumerator();
                try
                {
                    while (enumerator.MoveNext())
                    {
                        var element = enumerator.Current;
                        if (element != null)
                        {
                            if (!element.IsAWGenericModel())
                            {
                                continue;
                            }

                            if (element.GetAWGenericModelType() != AWGenericModelType.RoomFloor)
                            {
                                continue;
                            }

                            // The element is deleted from the document before DisposeAWElement
                            // releases the add-in's data for it.
                            document.Delete(element.GetElementId());
                            element.DisposeAWElement();
                        }
                    }
                }
                finally
                {
                    enumerator.Dispose();
                }

                transaction.Commit();
                result = Result.Succeeded;
            }
            catch (Exception ex)
            {
                // Rollback undoes RemoveAnalysis as well as any deletions; Revit receives the
                // stack trace as the failure message, while the user sees only the exception text.
                transaction.RollBack();
                message = ex.StackTrace;
                MessageBox.Show(string.Concat("--", ex.Message));
                result = Result.Failed;
            }

            return result;
        }
    }

    /// <summary>
    /// Accepts only MEP Space elements; because AllowReference returns false, faces, edges and
    /// points cannot be picked.
    /// </summary>
    public class SpaceSelectionFilter : ISelectionFilter
    {
        private Document doc;

        public SpaceSelectionFilter(Document doc)
        {
            this.doc = doc;
        }

        public bool AllowElement(Element elem)
        {
            return elem is Space;
        }

        public bool AllowReference(Reference reference, XYZ position)
        {
            return false;
        }
    }

    /// <summary>
    /// Works like the space filter but accepts only Room elements.
    /// </summary>
    public class RoomSelectionFilter : ISelectionFilter
    {
        private Document doc;

        public RoomSelectionFilter(Document doc)
        {
            this.doc = doc;
        }

        public bool AllowElement(Element elem)
        {
            return elem is Room;
        }

        public bool AllowReference(Reference reference, XYZ position)
        {
            return false;
        }
    }
}
