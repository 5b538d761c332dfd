// Added: the add-in's own helpers that its files call as members of host objects (written as extension methods of
// the add-in; the host API itself is untouched). Behaviour from the callers and names.
using System;
using System.Globalization;
using System.Linq;
using System.Windows.Media.Imaging;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.UI;

namespace teldavik
{
    public static class HostExtensions
    {
        // Generic models the add-in creates (AWGenericModel): their type is kept in a shared parameter.
        public static AWGenericModelType GetAWGenericModelType(this Element e) => AWGenericModel.GetType(e);
        public static AWGenericModelType GetGenericModelType(this Element e) => AWGenericModel.GetType(e);
        public static AWGenericModelType sdx_GetGenericModelType(this Element e) => AWGenericModel.GetType(e);
        public static bool IsAWGenericModel(this Element e) => AWGenericModel.GetType(e) != AWGenericModelType.Unknown;
        public static ElementId GetElementId(this Element e) => e.Id;
        public static ElementId sdx_GetSolarMapResultsId(this Element e) => e.Id;
        public static void DisposeAWElement(this Element e) => e.Dispose();
        public static void sdx_TryCleanResultsDisplay(this Element e) => e.Dispose();

        // Transactions
        public static void aw_transaction_begin(this Transaction t) => t.Start();
        public static void aw_transaction_commit(this Transaction t) => t.Commit();
        public static void aw_transaction_rollback(this Transaction t) => t.RollBack();

        // Parameters
        public static void set_double_parameter(this Parameter p, string value) => Aw_Application.WideUpdateParameterNumerical(p, value);

        public static void set_bool_parameter(this SpatialElement e, Guid guid, bool value)
        {
            Parameter p = e.get_Parameter(guid);
            if (p != null && !p.IsReadOnly)
                p.Set(value ? 1 : 0);
        }

        /// <summary>A room that is not placed (no location or no area).</summary>
        public static bool is_temporary_element(this Room room) => room.Location == null || room.Area <= 0;

        // Documents
        public static Element GetElementByName(this Document doc, string name)
        {
            return new FilteredElementCollector(doc).WhereElementIsNotElementType().FirstOrDefault(e => e.Name == name);
        }

        /// <summary>Identifier of the document used in folder names: its project information's unique id.</summary>
        public static string GetDocIdentifier(this Document doc) => doc.ProjectInformation == null ? doc.Title : doc.ProjectInformation.UniqueId;

        /// <summary>The first wall type when the face is vertical (its normal at a right angle to the vertical).</summary>
        public static WallType GetWallFamily(this Document doc, double angle)
        {
            if (Math.Abs(angle - Math.PI / 2) > 1e-3)
                return null;
            return new FilteredElementCollector(doc).OfClass(typeof(WallType)).Cast<WallType>().FirstOrDefault();
        }

        /// <summary>True when the document is the model open in the viewer.</summary>
        public static bool establish_aw_connection(this Document doc) => Sync_Aw_Data_Event.IsDataModelOpen(doc);

        /// <summary>The document's default 3D view, created when it has none.</summary>
        public static View3D CreateDefault3d(this Document doc, string template_name, bool activate)
        {
            View3D view = new FilteredElementCollector(doc).OfClass(typeof(View3D)).Cast<View3D>().FirstOrDefault(v => !v.IsTemplate);
            if (view != null)
                return view;
            ViewFamilyType type = new FilteredElementCollector(doc).OfClass(typeof(ViewFamilyType)).Cast<ViewFamilyType>()
                .FirstOrDefault(t => t.ViewFamily == ViewFamily.ThreeDimensional);
            if (type == null)
                return null;
            using (Transaction t = new Transaction(doc, "Default 3D view"))
            {
                t.Start();
                view = View3D.CreateIsometric(doc, type.Id);
                t.Commit();
            }
            return view;
        }

        // Views
        /// <summary>Refreshes the view's display after an undo/redo in the viewer.</summary>
        public static void touch_display_mesh(this View3D view) => view.DisplayStyle = view.DisplayStyle;

        /// <summary>True when the view shows a visible analysis result of this name.</summary>
        public static bool IsAnalysisDisplayStyleActive(this View view, string name)
        {
            Autodesk.Revit.DB.Analysis.SpatialFieldManager manager = Autodesk.Revit.DB.Analysis.SpatialFieldManager.GetSpatialFieldManager(view);
            if (manager == null)
                return false;
            return manager.GetRegisteredResults().Any(index => manager.GetResultSchema(index).Name == name && manager.GetResultSchema(index).IsVisible);
        }

        // Ribbon
        public static void SetIconBitmap(this PushButton button, BitmapImage image) => button.LargeImage = image;

        public static void toggleIcon(this Autodesk.Windows.RibbonToggleButton button, bool state) => button.IsChecked = state;

        // Exceptions
        public static string Borne(this Exception ex) => ex.Message;
        public static string ToFullString(this Exception ex) => ex.ToString();
    }
}
