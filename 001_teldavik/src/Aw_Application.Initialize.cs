/*
 * Sets up the add-in's shared state when Revit loads it, in one method with two independent try
 * blocks. The first block builds the user interface, fills the static GUID fields that later code
 * hands to get_Parameter to reach shared parameters, resets the status flags and pairs three
 * handlers with ExternalEvent objects. Only after all that does it subscribe the application
 * handlers, so each handler finds its state ready. The second block registers four dynamic model
 * updaters with their triggers and adds result buttons. A failure in either block sets the ref
 * result to Failed and reports the exception, yet the other block still runs.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using System.Windows.Interop;
using System.Xml.Serialization;
using Xceed.Wpf.AvalonDock.Layout.Serialization;
using AnalysisOption = Autodesk.Revit.DB.Analysis.EnergyAnalysisDetailModelOptions;
using Form = System.Windows.Forms.Form;
using Application = Autodesk.Revit.ApplicationServices.Application;
using DialogResult = System.Windows.Forms.DialogResult;
using Panel = System.Windows.Controls.StackPanel;

namespace teldavik
{
  public partial class Aw_Application : IExternalApplication
  {
    #region::Methods : Private
    /// <summary>
    /// Nothing here sets result to Succeeded: the caller's value is left as passed unless one of
    /// the two catch blocks sets it to Failed.
    /// </summary>
    private void InitializePlugin(UIControlledApplication application, ref Result result)
    {
      try
      {
        // Runs first and shares the try with everything down to the event subscriptions, so if it
        // throws, no GUID, flag, external event or subscription below is set up; the updater
        // registration in the second block still goes ahead.
        initialize_user_interface();

        // Each GUID is matched against shared parameter definitions by get_Parameter(Guid), as
        // CleanRoomParameters does for the room fields; the lookup returns null when an element
        // has no parameter with that GUID, which is why those call sites check for null.
        _guid_config_path_parameter = new Guid("30af8547-f916-4070-bd89-f02ecd251f53");

        _guid_analytical_surface_room_parameter = new Guid("feb79119-3a8c-41ce-ba3a-b76970a76acc");
        _guid_analytical_surface_adjacent_room_parameter = new Guid("ce7ca826-eb2c-49ba-9ed3-980795b2a7c8");
        _guid_analytical_surface_reference_level_parameter = new Guid("4ce16b74-ee86-4f59-9208-1de8b69af79b");

        _guid_composition_floor_parameter = new Guid("85b4e649-b627-40e8-82df-7109af37c512");
        _guid_composition_ceiling_parameter = new Guid("3b6f7637-62d6-428b-aa1b-19ec8618d7f7");
        _guid_composition_roof_parameter = new Guid("632d3e1b-8095-4a31-8e9a-a24c45e747bf");
        _guid_opening_composition_parameter = new Guid("c0c9e28d-0003-4e1e-923a-e071b08217b7");
        _guid_composition_wall_parameter = new Guid("68204117-bca8-4e78-9924-41ddae8c7f5b");

        _guid_opening_ubb_parameter = new Guid("f0af8497-2efb-44e2-a15f-7e77e20ce537");
        _guid_opening_sw_parameter = new Guid("df314a22-52cd-47bb-8e91-507bb922f775");
        _guid_opening_tlw_parameter = new Guid("aeec0a3a-3776-4e7a-a250-d8b4e1ecb326");
        _guid_opening_vitrage_parameter = new Guid("e31cb9ef-39bf-47e3-976e-4ab5f5a67322");

        _guid_opening_ug_parameter = new Guid("bdea8e37-db1e-4cd8-b433-5ee202eecf56");
        _guid_opening_sg_parameter = new Guid("dfef6aa9-3747-4344-a751-08fdc3cf9ea7");
        _guid_opening_tlg_parameter = new Guid("cc1242f6-296f-4e55-89a8-e6ea77edf593");
        _guid_opening_cadre_parameter = new Guid("f6cfd51f-4a77-4c9f-8712-d31431c42dbf");

        _guid_opening_uf_parameter = new Guid("b0a8d07d-0572-4e95-b717-82cb7876b802");
        _guid_opening_protection_parameter = new Guid("b45dec8f-e403-4473-b135-95485d23ca31");

        _guid_generic_model_type_parameter = new Guid("7de33f25-e1b0-4cd3-8c29-a3afa1d84f2d");
        _guid_generic_model_reference_uid_parameter = new Guid("d0038f79-0157-4f87-979d-ad517ad25d78");

        _guid_thickness_material_parameter = new Guid("8a1ac49a-29b3-4a00-bd23-24ba15d87c2b");

        _guid_homogeneous_material_parameter = new Guid("0d00e989-82e8-4734-9afc-16a29fc5deaa");

        _guid_texture_material_parameter = new Guid("097ced7e-75a9-4fac-bc7e-a42e3de68e58");

        _guid_is_rt12_insulation_material_parameter = new Guid("46ece146-c64c-40b8-abd9-8c1242e24c66");

        _guid_light_need_room_parameter = new Guid("e0c671f1-bb9b-47b3-ad42-2aaddae6a011");
        _guid_light_need_type_room_parameter = new Guid("f4c3ef9d-97eb-493c-87b7-befab219e9d0");
        _guid_zone_type_room_parameter = new Guid("ef4fa180-c39b-42c4-a26c-786ebb4883d6");
        _guid_luminous_autonomy_room_parameter = new Guid("e9e9d74e-8362-44b0-9a25-adfbb2c1c0ea");

        _guid_lighting_diagram_room_parameter = new Guid("f5c6d1d8-1cef-4667-9e22-05907f4c7621");

        _guid_luminous_comfort_room_parameter = new Guid("f1ddeb17-f29f-4a11-8433-3eb0abab129e");

        _guid_en12831_transmission_heat_loss_coefficient_room_parameter = new Guid("f118c7d7-f139-41d8-8f45-67b58762ccd1");
        _guid_exposed_openings_room_parameter = new Guid("e2062098-86f4-4276-802a-c27df0066c48");
        _guid_exposed_openings_area_room_parameter = new Guid("f5bf43e9-93ec-4155-bd14-69054770af8d");
        _guid_en12831_wind_exposure_factor_room_parameter = new Guid("eb13239d-804a-482a-9fcb-a96b9046fb3b");
        _guid_en12831_nominal_thermic_load_room_parameter = new Guid("eeb0264c-9734-4fed-acf1-30dc5fd33b00");

        _guid_unheated_space_room_parameter = new Guid("f1b4a9ca-1f2b-437f-a6df-05983a4411bb");
        _guid_unheated_space_type_room_parameter = new Guid("f156411b-8e42-455c-9db7-e42a0955ef9b");
        _guid_air_renewal_rate_room_parameter = new Guid("ed553067-46ec-4a84-9fa4-3cedd21ab980");
        _guid_regular_surface_room_parameter = new Guid("e34e7b20-76d8-40c1-bc2c-edeac3f56100");

        _guid_show_warnings_parameter = new Guid("f01e0991-6719-4b9f-a708-7324077bfc1c");
        _guid_ignored_categories_parameter = new Guid("f2385057-c8f8-4d62-bebb-7bdbfa612d7d");

        _guid_meteo_info_parameter = new Guid("e6df51cb-56ab-406b-85f1-cbf59e3a1a2a");

        _guid_bim_tagger_history_parameter = new Guid("f247a646-bd9c-4fb5-9527-c84a9f0957b6");

        // _aw_view_visible starts false and is later kept in step with the AW view by
        // UpdateRibbonLayout, which also clears it when the client disconnects.
        _aw_selection = "";
        _aw_add_selection = false;
        _aw_view_visible = false;
        _aw_menus_visible = true;

        // The handlers must exist before their events, since ExternalEvent.Create takes the
        // handler; UpdateNodeParameter and LightMapLoadedCall queue work into these same handler
        // objects before raising the matching event.
        _update_aw_events_handler = new UpdateAWEvent();
        _update_node_parameter_handler = new UpdateNodeParameter();
        _light_map_loaded_handler = new LightMapLoaded();

        // Raise on one of these events does not run the handler at once: Revit calls the handler's
        // Execute later, when API calls are allowed, so queued work is applied outside the
        // caller's own context.
        _update_aw_events_event = ExternalEvent.Create(_update_aw_events_handler);
        _update_node_parameter_event = ExternalEvent.Create(_update_node_parameter_handler);
        _light_map_loaded_event = ExternalEvent.Create(_light_map_loaded_handler);

        // _plugin_locked and _current_document are static fields read by UpdateRibbonLayout and
        // UpdateNodeParameter; _current_document starts null, and _plugin_locked at false lets
        // every node parameter update through until UpdateRibbonLayout sees a disconnected client.
        _intercept_idle = false;
        _intercept_progress = false;
        _project_location_changed = false;
        _current_document = null;
        _current_uidoc = null;
        _plugin_locked = false;

        // Every edition flag starts false; _show_results_bar defaults to true and only changes
        // below when the ribbon item lookup finds a match.
        _aw_premium_version = false;
        _aw_pro_version = false;
        _aw_dev_version = false;
        _show_results_bar = true;

        parameterBindings = new();
        devUiAdded = false;

        // When find_item returns null the default of true stays; otherwise the show_results_bar
        // property stored on that item decides the results-bar state.
        object aw_ribbon_button = ribbon.aw_ribbon.find_item(StringLookup.Lookup("", 60666), StringLookup.Lookup("", 60950));
        if (aw_ribbon_button != null)
        {
          _show_results_bar = ribbon.component.get_bool_property(ribbon.component.get_properties(aw_ribbon_button), "show_results_bar");
        }

        // All feature-availability flags start false, so any check reading them before one is set
        // to true treats that feature as unavailable.
        _aw_acv2020_available = false;
        _aw_re2020_available = false;
        _aw_rt2012_available = false;
        _aw_acv_available = false;
        _aw_rtex_available = false;
        _aw_step_available = false;
        _aw_stl_available = false;
        _aw_en12831_available = false;

        // Subscriptions come last so no handler can fire before the GUIDs, flags and external
        // events above exist; if an earlier line throws, none of these nine handlers is attached.
        application.ViewActivated += application_OnViewActivated;
        application.ControlledApplication.DocumentChanged += application_DocumentChanged;
        application.ControlledApplication.DocumentClosing += application_DocumentClosing;
        application.ControlledApplication.DocumentSaving += application_DocumentSaving;
        application.ControlledApplication.DocumentSavingAs += application_DocumentSavingAs;
        application.ViewActivating += application_OnViewActivating;
        // Idling is raised repeatedly while Revit waits for input, so application_OnIdling runs
        // far more often than the document events.
        application.Idling += application_OnIdling;
        application.DialogBoxShowing += application_OnAppDialogShowing;
        application.ControlledApplication.ProgressChanged += application_ProgressChanged;
      }
      catch (Exception e)
      {
        // The exception is traced and shown in a TaskDialog, then execution continues into the
        // second block instead of returning.
        result = Result.Failed;
        Trace.WriteLine(StringLookup.Lookup("", 60331) + e.ToString());
        TaskDialog.Show(StringLookup.Lookup("", 63236), e.ToString());
      }

      // Independent of the first block: the updaters and result buttons are still registered when
      // the interface setup above failed.
      try
      {
        // ProjectLocationUpdater runs on any change to a ProjectLocation element, since
        // GetChangeTypeAny covers additions, deletions and modifications.
        ProjectLocationUpdater projet_location_updater = new ProjectLocationUpdater(application.ActiveAddInId);
        UpdaterRegistry.RegisterUpdater(projet_location_updater);
        UpdaterRegistry.AddTrigger(projet_location_updater.GetUpdaterId()
          , new ElementClassFilter(typeof(ProjectLocation))
          , Element.GetChangeTypeAny());

        // RoomUpdater reacts only to edits of the room number or room name on SpatialElement
        // instances; one filter object serves both triggers, each added under the same updater id.
        RoomUpdater room_updater = new RoomUpdater(application.ActiveAddInId);
        UpdaterRegistry.RegisterUpdater(room_updater);
        ElementClassFilter family_filter = new ElementClassFilter(typeof(SpatialElement));
        // The built-in parameter enum value is cast to long to form the ElementId that
        // GetChangeTypeParameter expects.
        UpdaterRegistry.AddTrigger(room_updater.GetUpdaterId()
          , family_filter
          , Element.GetChangeTypeParameter(new ElementId((long)BuiltInParameter.ROOM_NUMBER)));
        UpdaterRegistry.AddTrigger(room_updater.GetUpdaterId()
          , family_filter
          , Element.GetChangeTypeParameter(new ElementId((long)BuiltInParameter.ROOM_NAME)));

        // MaterialUpdater watches thermal conductivity, specific heat capacity and density on
        // PropertySetElement instances, the same three thermal asset values
        // application_DocumentChanged writes back after an undo or redo.
        MaterialUpdater material_updater = new MaterialUpdater(application.ActiveAddInId);
        UpdaterRegistry.RegisterUpdater(material_updater);
        ElementClassFilter propertysetelement_filter = new ElementClassFilter(typeof(PropertySetElement));
        UpdaterRegistry.AddTrigger(material_updater.GetUpdaterId()
          , propertysetelement_filter
          , Element.GetChangeTypeParameter(new ElementId((long)BuiltInParameter.PROPERTY_SET_THERMAL_CONDUCTIVITY)));
        UpdaterRegistry.AddTrigger(material_updater.GetUpdaterId()
          , propertysetelement_filter
          , Element.GetChangeTypeParameter(new ElementId((long)BuiltInParameter.PROPERTY_SET_THERMAL_SPECIFIC_HEAT_CAPACITY)));
        UpdaterRegistry.AddTrigger(material_updater.GetUpdaterId()
          , propertysetelement_filter
          , Element.GetChangeTypeParameter(new ElementId((long)BuiltInParameter.PROPERTY_SET_THERMAL_DENSITY)));

        // SectionBoxUpdater fires only when a View3D's far bound offset parameter changes, not on
        // other view edits.
        SectionBoxUpdater section_box_updater = new SectionBoxUpdater(application.ActiveAddInId);
        UpdaterRegistry.RegisterUpdater(section_box_updater);
        ElementClassFilter viewupdater_filter = new ElementClassFilter(typeof(View3D));
        UpdaterRegistry.AddTrigger(section_box_updater.GetUpdaterId()
          , viewupdater_filter
          , Element.GetChangeTypeParameter(new ElementId((long)BuiltInParameter.VIEWER_BOUND_OFFSET_FAR)));

        // Shares the try with the registrations, so it runs only when all four updaters registered
        // without an exception.
        add_buttons_showing_results_from_aw_existing_folder();
      }
      catch (Exception e)
      {
        // Uses a different lookup key for its trace prefix than the first catch but the same
        // dialog title, so the trace output tells the two blocks apart.
        result = Result.Failed;
        Trace.WriteLine(StringLookup.Lookup("", 58755) + e.ToString());
        TaskDialog.Show(StringLookup.Lookup("", 63236), e.ToString());
      }
    }

    #endregion
  }
}
