// Added: the methods and constants of Aw_Application that its pieces and the commands call and none defines
// (behaviour from their callers and names).
using System;
using System.Globalization;
using System.IO;
using System.Windows.Media.Imaging;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace teldavik
{
    public partial class Aw_Application
    {
        /// <summary>The application object the host created (read by the data classes).</summary>
        public static Aw_Application instance;

        public Aw_Application()
        {
            instance = this;
        }

        // Names of the viewer's analysis table and its columns (DataRead).
        public const string AnalysisString = "Analysis";
        public const string CategoryHeader = "Category";
        public const string PremiereHeader = "Premiere";
        public const string AWTypeHeader = "AWType";
        public const string InternalProperty = "InternalProperty";
        public const string ResultIDHeader = "ResultID";

        /// <summary>Prefix of the folder, next to the model, holding the families the add-in exports.</summary>
        public const string CE_LINK_FOLDER_NAME = "CE_LINK_";

        /// <summary>Number format of the values the viewer exchanges.</summary>
        public static CultureInfo _current_culture_info = CultureInfo.InvariantCulture;

        /// <summary>The add-in's data folder (families and data shipped with it).</summary>
        public static string AWDataFolder => Path.Combine(dll_path ?? Path.GetDirectoryName(typeof(Aw_Application).Assembly.Location), "Data");

        public void InitializeFormatProvider(Document document)
        {
            _current_culture_info = CultureInfo.InvariantCulture;
        }

        public static string AWGenericModelTypeToString(AWGenericModelType type)
        {
            return type.ToString();
        }

        public static void debug_output(string message)
        {
            Log.Write(message);
        }

        public static void debug_output(string title, string message)
        {
            Log.AddLogError(title, message);
        }

        public static string exception_message(Exception ex)
        {
            return ex == null ? string.Empty : ex.Message;
        }

        public static void logDebugMessage(string source, string name, string value)
        {
            Log.Write(source + " " + name + "=" + value);
        }

        public static void LogIn(Element element)
        {
            LogAWMessage("Log in: " + element.UniqueId);
        }

        public static void DisplayDialog(string message)
        {
            TaskDialog.Show(typeof(Aw_Application).Assembly.GetName().Name, message);
        }

        public static string DisplayServiceNotAvailableError()
        {
            string message = "The viewer service is not available.";
            DisplayDialog(message);
            return message;
        }

        public static Parameter getMaterialParameter(Material material, Guid guid)
        {
            return material == null ? null : material.get_Parameter(guid);
        }

        // Factors from the host's internal units to the SI units the viewer uses.
        public static double thickness_length_unit_factor() => UnitUtils.ConvertFromInternalUnits(1.0, UnitTypeId.Meters);
        public static double conductivity_unit_factor() => UnitUtils.ConvertFromInternalUnits(1.0, UnitTypeId.WattsPerMeterKelvin);
        public static double specific_heat_unit_factor() => UnitUtils.ConvertFromInternalUnits(1.0, UnitTypeId.JoulesPerKilogramDegreeCelsius);
        public static double masse_volumic_unit_factor() => UnitUtils.ConvertFromInternalUnits(1.0, UnitTypeId.KilogramsPerCubicMeter);

        /// <summary>Options of the unheated-space-type room parameter, in the viewer's order.</summary>
        public static string _type_unheated_space_string_parameter()
        {
            return "Heated;Garage;Cellar;Attic;Crawl space;Stairwell;Veranda;Other";
        }

        /// <summary>Options of the light-need-type room parameter, in the viewer's order.</summary>
        public static string _type_light_need_string_parameter()
        {
            return "None;Low;Medium;High";
        }

        public static string Aw_Get_List_of_Unheated_Space_Types() => _type_unheated_space_string_parameter();
        public static string Aw_Get_List_of_Light_Need_Types() => _type_light_need_string_parameter();

        /// <summary>Writes a number received as text into a parameter of any storage type.</summary>
        public static void WideUpdateParameterNumerical(Parameter parameter, string value)
        {
            if (!double.TryParse(value, NumberStyles.Any, _current_culture_info, out double number))
                return;
            switch (parameter.StorageType)
            {
                case StorageType.Double:
                    parameter.Set(number);
                    break;
                case StorageType.Integer:
                    parameter.Set((int)Math.Round(number));
                    break;
                case StorageType.String:
                    parameter.Set(number.ToString(_current_culture_info));
                    break;
            }
        }

        /// <summary>Documents the add-in leaves alone: families and none.</summary>
        private static bool _is_cancel_open_document(Document document)
        {
            return document == null || document.IsFamilyDocument;
        }

        public static string doc_path(UIDocument uidoc)
        {
            return uidoc == null ? string.Empty : uidoc.Document.PathName;
        }

        /// <summary>The model shown in the viewer is this document: the availability classes compare it.</summary>
        public static void InitVisualisation(string path)
        {
            _model_path = path ?? string.Empty;
            _model_title = _current_uidoc == null ? string.Empty : _current_uidoc.Document.Title;
        }

        public static void InitAppData()
        {
            if (string.IsNullOrEmpty(app_datapath))
                app_datapath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "teldavik");
            Directory.CreateDirectory(app_datapath);
        }

        /// <summary>The add-in's own file: its folder is the install location.</summary>
        public static object GetInstallLocation()
        {
            return typeof(Aw_Application).Assembly.Location;
        }

        public static string GetQtConfRccFile()
        {
            string path = Path.Combine(Path.GetTempPath(), "qt_conf.rcc");
            return File.Exists(path) ? path.Replace("\\", "/") : CreateQtConfRccFile();
        }

        /// <summary>Creates the viewer link for the active document when there is none.</summary>
        public static bool InitTransferClass()
        {
            if (AW_transfer_class == null && _current_uidoc != null)
                InitAW(_current_uidoc);
            return AW_transfer_class != null;
        }

        public static void InitConnection()
        {
            if (InitTransferClass())
                UpdateRibbonLayout();
        }

        public static void HideView()
        {
            _aw_view_visible = false;
            AW_transfer_class?.HideAW();
        }

        public static void ResetState()
        {
            _intercept_idle = false;
            _intercept_progress = false;
        }

        /// <summary>Upload-button state: the model can be synced once a link and a saved model exist.</summary>
        public static void UpdateContextState4visu()
        {
            if (_aw_sync_button != null)
                _aw_sync_button.Enabled = AW_transfer_class != null && !string.IsNullOrEmpty(_model_path);
        }

        public static void UpdateDisplayState()
        {
            UpdateRibbonLayout();
            AWBar.UpdateAvailability();
        }

        /// <summary>The viewer has started: show it and refresh the ribbon.</summary>
        public static void VisualisationStartup()
        {
            // The viewer's modules start: the module shared parameters of the open document are made afresh.
            if (_current_document != null)
            {
                ResetModuleSharedParameters(_current_document);
                CreateModuleSharedParameters(_current_document);
            }
            _aw_view_visible = AW_transfer_class != null && AW_transfer_class.IsVisible();
            UpdateContextState4visu();
            UpdateRibbonLayout();
            AWBar.UpdateAvailability();
        }

        /// <summary>The results bar shows the play/pause state the ribbon shows.</summary>
        public static void UpdatePlayPauseIcons(BitmapImage play, BitmapImage pause)
        {
            AWBar.SetSimulationStatus(play, pause);
        }

        /// <summary>Ctrl+S: send the model to the viewer.</summary>
        public static void Trigger_sync_3D(Document document)
        {
            if (AW_transfer_class != null && document != null)
                AwPipeJSONClass.ResponseModel(AW_transfer_class, true);
        }

        private static void initialize_user_interface()
        {
            _btn_aw_selection_list = new System.Collections.Generic.List<Autodesk.Windows.RibbonToggleButton>();
            _aw_btn_selection_icons_list = new System.Collections.Generic.List<BitmapImage>();
        }

        /// <summary>Results saved next to an open model (in its results folder, where SaveResults puts them) are shown
        /// again: at start-up (nothing is open yet) and when a document is opened.</summary>
        private static void add_buttons_showing_results_from_aw_existing_folder()
        {
            if (_current_document != null && !string.IsNullOrEmpty(_current_document.PathName))
                AnalysisResultData.LoadResults(_current_document, Path.Combine(Path.GetDirectoryName(_current_document.PathName), uHelper.GetResultPath(_current_document)), false);
        }
    }
}
