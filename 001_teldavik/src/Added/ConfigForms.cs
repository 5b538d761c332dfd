// Added: the translator calls the export and material dialogs under other names than theirs; these members give
// those calls, each built on the dialog's own member of the same role (Setup, Config, getExportView, GetPhaseId,
// Is3DViewExport, IsExported, the option check boxes).
using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace teldavik
{
    public partial class ExportConfigForm
    {
        private static ExportConfigForm instance;

        /// <summary>The export settings of the session (one dialog keeps the user's choices).</summary>
        public static ExportConfigForm GetExportConfigForm()
        {
            if (instance == null || instance.IsDisposed)
                instance = new ExportConfigForm();
            return instance;
        }


        /// <summary>Links hidden in the export view are left out.</summary>
        public bool check_ignore_external => Is3DViewExport();
        public bool UseView => Is3DViewExport() && getExportView() != null;
        public View3D View => getExportView();
        public bool ExportEnergyModel => IsEnergyAnalysisDetailModelExported();
        public bool IsFullExport => IsEnergyAnalysisDetailModelExported();
        public bool IncludeLayers => IsExportWallType();
        public bool ExportRooms => IsExportRoomNames();

        /// <summary>True when the dialog lists the category; is_hidden tells whether it is unchecked.</summary>
        public bool TryGetCategory(BuiltInCategory category, ref bool is_hidden)
        {
            bool exported = IsExported(category, out bool not_managed);
            is_hidden = !exported;
            return !not_managed;
        }
    }

    public partial class MaterialConfig
    {
        private static MaterialConfig instance;

        public static MaterialConfig GetMatConfigForm()
        {
            if (instance == null || instance.IsDisposed)
                instance = new MaterialConfig();
            return instance;
        }

    }
}
