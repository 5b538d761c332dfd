// Added: the state of Aw_Application that its pieces read and write and none declares (types from their use).
using System;
using System.Collections.Generic;
using System.Windows.Media.Imaging;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace teldavik
{
    public partial class Aw_Application
    {
        // Viewer link and current model
        public static AWLink.AWLinkClass AW_transfer_class;
        /// <summary>
        /// The active host document. VisualisationStartup resets and recreates its module shared
        /// parameters only when this is not null, and saved results are reloaded only when it has a
        /// non-empty path.
        /// </summary>
        public static Document _current_document;
        /// <summary>
        /// InitTransferClass builds the viewer link from this UI document. While it is null no link
        /// is made, and InitConnection does not refresh the ribbon.
        /// </summary>
        public static UIDocument _current_uidoc;
        /// <summary>
        /// Set by InitVisualisation, which turns a null path into an empty string. The upload
        /// button is enabled only when this is non-empty and AW_transfer_class exists.
        /// </summary>
        public static string _model_path;
        /// <summary>
        /// The title of _current_uidoc's document at the time InitVisualisation runs, or an empty
        /// string when no UI document is set.
        /// </summary>
        public static string _model_title;
        public static string _aw_selection;
        /// <summary>Guards _aw_selection and _aw_add_selection: the viewer sets them from its thread, the idle and closing handlers read and clear them.</summary>
        public static readonly object _aw_selection_lock = new object();
        /// <summary>
        /// When this is null, AWDataFolder falls back to the folder of the assembly itself, so an
        /// assembly in folder F gives F\Data.
        /// </summary>
        public static string dll_path;
        /// <summary>
        /// GetQtConfRccFile answers with qt_conf.rcc in the temp folder, with backslashes turned
        /// into forward slashes, or creates the file when it does not exist.
        /// </summary>
        public static string qtconf_rcc_file;
        /// <summary>The add-in's application data folder, handed to the viewer when the link starts (InitAppData creates it).</summary>
        public static string app_datapath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "teldavik");

        // State flags
        public static bool _plugin_locked;
        public static bool _open_model_available;
        /// <summary>
        /// HideView clears this flag. VisualisationStartup sets it from the link's IsVisible, and
        /// it is false when there is no link.
        /// </summary>
        public static bool _aw_view_visible;
        public static bool _aw_menus_visible;
        public static bool _aw_add_selection;
        /// <summary>
        /// ResetState clears this flag together with _intercept_progress.
        /// </summary>
        public static bool _intercept_idle;
        public static bool _intercept_progress;
        public static bool _project_location_changed;
        public static bool _show_results_bar;
        public static bool devUiAdded;

        // Edition flags (set from the viewer link in InitAW)
        public static bool _aw_re2020_available;
        /// <summary>
        /// Each flag is false, the bool default, until InitAW sets it, so every edition reads as
        /// unavailable before the link starts.
        /// </summary>
        public static bool _aw_acv2020_available;
        public static bool _aw_rt2012_available;
        public static bool _aw_acv_available;
        public static bool _aw_rtex_available;
        public static bool _aw_step_available;
        public static bool _aw_stl_available;
        public static bool _aw_en12831_available;
        public static bool _aw_premium_version;
        public static bool _aw_pro_version;
        public static bool _aw_dev_version;

        /// <summary>
        /// Both start at 0.0, which is a real point on the equator, so the values alone cannot tell
        /// an unset location from a site there.
        /// </summary>
        public static double _project_location_latitude;
        public static double _project_location_longitude;

        // Shared-parameter GUIDs (set in InitializePlugin)
        public static Guid _guid_config_path_parameter;
        /// <summary>
        /// Each GUID is Guid.Empty until it is assigned.
        /// </summary>
        public static Guid _guid_analytical_surface_room_parameter;
        public static Guid _guid_analytical_surface_adjacent_room_parameter;
        public static Guid _guid_analytical_surface_reference_level_parameter;
        public static Guid _guid_composition_floor_parameter;
        public static Guid _guid_composition_ceiling_parameter;
        public static Guid _guid_composition_roof_parameter;
        public static Guid _guid_opening_composition_parameter;
        public static Guid _guid_composition_wall_parameter;
        public static Guid _guid_opening_ubb_parameter;
        public static Guid _guid_opening_sw_parameter;
        public static Guid _guid_opening_tlw_parameter;
        public static Guid _guid_opening_vitrage_parameter;
        public static Guid _guid_opening_ug_parameter;
        public static Guid _guid_opening_sg_parameter;
        public static Guid _guid_opening_tlg_parameter;
        public static Guid _guid_opening_cadre_parameter;
        public static Guid _guid_opening_uf_parameter;
        public static Guid _guid_opening_protection_parameter;
        public static Guid _guid_generic_model_type_parameter;
        public static Guid _guid_generic_model_reference_uid_parameter;
        /// <summary>
        /// The material GUIDs are read through getMaterialParameter, which returns null for a null
        /// material without using the GUID.
        /// </summary>
        public static Guid _guid_thickness_material_parameter;
        public static Guid _guid_homogeneous_material_parameter;
        public static Guid _guid_texture_material_parameter;
        public static Guid _guid_is_rt12_insulation_material_parameter;
        public static Guid _guid_material_category_parameter;
        public static Guid _guid_light_need_room_parameter;
        public static Guid _guid_light_need_type_room_parameter;
        public static Guid _guid_zone_type_room_parameter;
        public static Guid _guid_luminous_autonomy_room_parameter;
        public static Guid _guid_lighting_diagram_room_parameter;
        public static Guid _guid_luminous_comfort_room_parameter;
        public static Guid _guid_en12831_transmission_heat_loss_coefficient_room_parameter;
        public static Guid _guid_exposed_openings_room_parameter;
        public static Guid _guid_exposed_openings_area_room_parameter;
        public static Guid _guid_en12831_wind_exposure_factor_room_parameter;
        public static Guid _guid_en12831_nominal_thermic_load_room_parameter;
        public static Guid _guid_unheated_space_room_parameter;
        public static Guid _guid_unheated_space_type_room_parameter;
        public static Guid _guid_air_renewal_rate_room_parameter;
        public static Guid _guid_regular_surface_room_parameter;
        public static Guid _guid_show_warnings_parameter;
        public static Guid _guid_ignored_categories_parameter;
        public static Guid _guid_meteo_info_parameter;
        public static Guid _guid_bim_tagger_history_parameter;

        public static FailureDefinitionId _id_interior_wall_warning;
        public static FailureDefinitionId _id_material_invalid_thermal_properties;
        public static DockablePaneId _aw_bar_guid;
        public static DockablePaneId _aw_main_window_guid;

        // Ribbon items
        public static Autodesk.Windows.RibbonTab ribbonTab;
        public static PulldownButton _about_data_pulldown_button;
        public static SplitButton _aw_main_button;
        public static SplitButton _section_box_axis;
        public static SplitButton _wall_set_split_button;
        public static PushButton _aw_new_button;
        public static PushButton _aw_load_button;
        /// <summary>
        /// This is the upload button. UpdateContextState4visu enables it only when a viewer link
        /// and a model path both exist, and skips it while it is null.
        /// </summary>
        public static PushButton _aw_sync_button;
        public static PushButton _btn_aw_play;
        public static PushButton _btn_aw_pause;
        public static PushButton _btn_aw_undo;
        public static PushButton _btn_aw_redo;
        public static Autodesk.Windows.RibbonToggleButton _show_hide_AW_view;
        public static Autodesk.Windows.RibbonToggleButton _show_hide_results_bar_button;
        public static Autodesk.Windows.RibbonToggleButton _section_box_toggle_button;
        public static Autodesk.Windows.RibbonToggleButton _section_box_reverse;
        public static Autodesk.Windows.RibbonToggleButton _solar_imagery_button;
        public static Autodesk.Windows.RibbonToggleButton _shadows_button;
        /// <summary>
        /// Null until initialize_user_interface sets it to a new empty list, at the same time as
        /// the selection icon list; code that indexes or adds to it before then throws.
        /// </summary>
        public static List<Autodesk.Windows.RibbonToggleButton> _btn_aw_selection_list;
        // The ribbon images are kept in a nested holder so that the application class itself loads where the
        // image library is missing (the holder is loaded only when an image is used).
        public static List<BitmapImage> _aw_btn_selection_icons_list { get => RibbonImages.selection; set => RibbonImages.selection = value; }
        public static BitmapImage[] _aw_btn_play_icon { get => RibbonImages.play; set => RibbonImages.play = value; }
        public static BitmapImage[] _aw_btn_pause_icon { get => RibbonImages.pause; set => RibbonImages.pause = value; }
        public static BitmapImage[] _aw_btn_undo_icon { get => RibbonImages.undo; set => RibbonImages.undo = value; }
        public static BitmapImage[] _aw_btn_redo_icon { get => RibbonImages.redo; set => RibbonImages.redo = value; }
        /// <summary>
        /// Like the other image properties, this reads and writes a field of RibbonImages rather
        /// than a field of this class.
        /// </summary>
        public static BitmapImage _aw_icon { get => RibbonImages.on; set => RibbonImages.on = value; }
        public static BitmapImage _aw_off_icon { get => RibbonImages.off; set => RibbonImages.off = value; }

        /// <summary>
        /// Its fields have no initializers, so each image and the selection list stay null until
        /// assigned.
        /// </summary>
        private static class RibbonImages
        {
            public static List<BitmapImage> selection;
            public static BitmapImage[] play, pause, undo, redo;
            public static BitmapImage on, off;
        }
        public static Autodesk.Revit.UI.TextBox _section_box_step;
        public static System.Drawing.Icon _icon;

        // Progress bar and translator
        public static aw_global_progress_bar _global_progress_bar;
        public static Translator _translator;

        // External events and their handlers
        public static UpdateAWEvent _update_aw_events_handler;
        public static UpdateNodeParameter _update_node_parameter_handler;
        public static LightMapLoaded _light_map_loaded_handler;
        public static ExternalEvent _update_aw_events_event;
        public static ExternalEvent _update_node_parameter_event;
        public static ExternalEvent _light_map_loaded_event;

        // Callbacks handed to the viewer link (kept alive while it holds their pointers)
        public static UpdateRibbonLayoutDelegate update_ribbon_delegate;
        public static UpdateEventDelegate _update_event_delegate;
        public static UpdateSelectionDelegate _update_selection_delegate;
        public static UpdateNodeParameterDelegate _update_node_parameter_delegate;
        public static UpdateGlobalProgressBarDelegate update_global_progress_bar_delegate;

        // Number formatting of values exchanged with the viewer
        public static IFormatProvider revit_number_format = System.Globalization.CultureInfo.InvariantCulture;
        /// <summary>
        /// These are digit counts after the decimal point, one per material quantity; heat capacity
        /// uses 0, so it is whole numbers only.
        /// </summary>
        public static int conductivity_dec_place = 3;
        public static int heat_capacity_dec_place = 0;
        public static int thermal_resistance_dec_place = 2;
        public static int density_dec_place = 2;

        // Keyboard / mouse hook state
        private static List<PaneInfo> parameterBindings = new List<PaneInfo>();
        private static System.Threading.Thread mouseHookThread;
        private static System.Threading.CancellationTokenSource mouseHookCancellation;
        private static IntPtr mouseHookHandle;
        private static IntPtr keyboardHookHandle;
        private static IntPtr moduleHandle;
        private static bool mouseHookActive;
        private static bool hasPendingCommand;
        private static ApplicationState hookProcedure;
        private static ApplicationState ExceptionDescriber;
        /// <summary>
        /// A private lock object, separate from _aw_selection_lock.
        /// </summary>
        private static readonly object syncRoot = new object();
        private static int wheelDirection;
        private static long wheelTimeoutTicks;
        /// <summary>
        /// These are TimeSpan ticks of 100 ns each, so 2,000,000 × 100 ns = 0.2 s.
        /// wheelTimeoutTicks is on the same scale.
        /// </summary>
        private const long WheelDelayTicks = 2000000L; // 200 ms
        /// <summary>
        /// 0x0100 is 256 in decimal and is the Win32 message number of WM_KEYDOWN.
        /// </summary>
        private const int MaxBufferLength = 0x0100; // message posted to the focus window (WM_KEYDOWN)
    }
}
