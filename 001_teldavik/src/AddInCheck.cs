using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;

using AWLink;

namespace teldavik
{
    public class AddInCheck : IExternalCommandAvailability
    {
        /// <summary>
        /// The command is available when a project document (not a family document) is open.
        /// </summary>
        public bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories)
        {
            UIDocument uiDoc = applicationData.ActiveUIDocument;
            if (uiDoc != null)
                if ((uiDoc.Document) != null)
                    if ((! uiDoc.Document.IsFamilyDocument))
                        return true;
            return false;
        }
    }
}
