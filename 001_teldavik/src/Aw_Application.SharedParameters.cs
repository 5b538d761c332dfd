/*
 * Writes the add-in's shared parameter definitions into a temporary shared parameter file and
 * binds them to Revit categories in a document. CreateModuleSharedParameters and
 * CreateAnalyticalSurfaceSharedParameters share one sequence: start a transaction, recreate an
 * empty file in the temp folder, point the application's SharedParametersFilename at it, and open
 * it as a DefinitionFile. They then add definitions and bind them, restore the previous filename
 * and delete the temp file. UpdateSharedParameters does the binding work for project information,
 * rooms, walls, floors, ceilings, roofs, windows and generic models, and can also unbind
 * definitions. GetTemporaryDirectory is a standalone helper that creates a uniquely named folder
 * under the temp path.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Controls;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using AW2015.Helpers;
using AW2015.Tools.EnergyTools.GenericModel;
using AW2015.Tools.Tagging;
using AWlnLib;
using DotNetHelper;
using DotNetHelper.FastReport.MVVM.Handler.FastReport;
using Microsoft.Win32;
using Xceed.Wpf.AvalonDock;


namespace teldavik
{
    public partial class Aw_Application : IExternalApplication
    {
        /// <summary>
        /// Creates each definition in parafile and binds it to one category through
        /// doc.ParameterBindings. When remove is true, several sections instead unbind an already
        /// bound definition and pass its GUID to DeleteSharedParameter. Callers must have an open
        /// transaction and must pass a file where the groups "APP_WIND", "THERMIQUE" and "ENERGY"
        /// do not exist yet, because the method creates them with Groups.Create. Any exception is
        /// reported and logged here and is not rethrown, so the caller's transaction still commits
        /// the bindings made before the failure.
        /// </summary>
        public static void UpdateSharedParameters(Autodesk.Revit.DB.Document doc, DefinitionFile parafile, bool remove)
        {
            //Declaration of variable
            CategorySet cat_set;
            // Reused for each category section: cat_set and setting are rebuilt before the room
            // definitions are bound, so each section binds to its own category.
            InstanceBinding setting;

            // The document's binding map is shared by every section below, including the
            // composition and opening lambdas that capture it.
            BindingMap bindingMap = doc.ParameterBindings;

            try
            {
                // The first set of definitions binds to the single Project Information element, so
                // the values act as document-wide settings.
                Category CategoryShared = doc.Settings.Categories.get_Item(BuiltInCategory.OST_ProjectInformation);
                cat_set = doc.Application.Create.NewCategorySet();
                cat_set.Insert(CategoryShared);
                setting = doc.Application.Create.NewInstanceBinding(cat_set);

                // The "APP_WIND" group is created fresh because the caller supplies a newly
                // created, empty parameter file; calling Create for a group that already exists
                // would make this section fail.
                DefinitionGroup defGroupShared = parafile.Groups.Create("APP_WIND"); // This is where the parameter definition are


                #region GENERAL_SHARED_PARAMETER

                // Each options object carries a fixed GUID from a class field, so the definition
                // created in the temporary file keeps the same shared parameter identity across
                // sessions and documents.
                ExternalDefinitionCreationOptions opconfpatsharedparameter = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionParameterConfigPath, SpecTypeId.String.Text);
                opconfpatsharedparameter.GUID = _guid_config_path_parameter;
                // Hidden and not user-editable: the value is meant to be written only by code, not
                // in the Properties palette.
                opconfpatsharedparameter.Visible = false;
                opconfpatsharedparameter.UserModifiable = false;

                ExternalDefinitionCreationOptions opmeteinfosharedparameter = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionMeteoInfo, SpecTypeId.String.Text);
                opmeteinfosharedparameter.GUID = _guid_meteo_info_parameter;
                opmeteinfosharedparameter.Visible = false;
                opmeteinfosharedparameter.UserModifiable = false;

                ExternalDefinitionCreationOptions opBimTaggerHistoryparameter = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionBimTaggerHistory, SpecTypeId.String.Text);
                opBimTaggerHistoryparameter.GUID = _guid_bim_tagger_history_parameter;
                opBimTaggerHistoryparameter.Visible = false;
                opBimTaggerHistoryparameter.UserModifiable = false;

                // Unlike the three definitions above, this one is left visible, though still not
                // user-modifiable.
                ExternalDefinitionCreationOptions opignoredcategoriessharedparameter = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionIgnoredCategory,SpecTypeId.String.Text);
                opignoredcategoriessharedparameter.GUID = _guid_ignored_categories_parameter;
                opignoredcategoriessharedparameter.Visible = true;
                opignoredcategoriessharedparameter.UserModifiable = false;

                // Only Visible is set here; UserModifiable keeps the library's default, so this
                // yes/no setting is not locked the way the text definitions above are.
                ExternalDefinitionCreationOptions opshowwarningssharedparameter = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionShowAutomaticWarnings,SpecTypeId.Boolean.YesNo);
                opshowwarningssharedparameter.GUID = _guid_show_warnings_parameter;
                opshowwarningssharedparameter.Visible = true;

                #region Check if the parameter are already bound, if not, bind them, if yes and removal is asked, remove them


                    #region OPCONFPATH
                    // The same pattern repeats for each definition: create it in the group, check
                    // the binding map, insert if absent, or remove and delete if present and
                    // remove is true.
                    Definition opconfpathdefinition = defGroupShared.Definitions.Create(opconfpatsharedparameter);
                    // Not bound yet: bind it, regardless of remove, so a call with remove set to
                    // true still binds definitions that were missing.
                    if (bindingMap.Contains(opconfpathdefinition) is false)
                    {
                        bindingMap.Insert(opconfpathdefinition, setting, new ForgeTypeId());
                    }
                    else
                    {
                        if (remove)
                        {
                            // Unbinding happens before DeleteSharedParameter is called with the
                            // definition's GUID, so the deletion runs against a parameter that is
                            // no longer bound to the category.
                            bindingMap.Remove(opconfpathdefinition);
                            DeleteSharedParameter(doc, opconfpatsharedparameter.GUID);
                        }
                    }
                    #endregion

                    #region OPMETEINFO
                    Definition opmeteinfodefinition = defGroupShared.Definitions.Create(opmeteinfosharedparameter);
                    if (bindingMap.Contains(opmeteinfodefinition) is false)
                    {
                        bindingMap.Insert(opmeteinfodefinition, setting, new ForgeTypeId());
                    }
                    else
                    {
                        if (remove)
                        {
                            bindingMap.Remove(opmeteinfodefinition);
                            DeleteSharedParameter(doc, opmeteinfosharedparameter.GUID);
                        }
                    }
                    #endregion
                    
                    #region OPBIMTAGGERHISTORY
                    Definition opbimtaggerhistorydefinition = defGroupShared.Definitions.Create(opBimTaggerHistoryparameter);
                    if (bindingMap.Contains(opbimtaggerhistorydefinition) is false)
                    {
                        bindingMap.Insert(opbimtaggerhistorydefinition, setting, new ForgeTypeId());
                    }
                    else
                    {
                        if (remove)
                        {
                            bindingMap.Remove(opbimtaggerhistorydefinition);
                            DeleteSharedParameter(doc, opBimTaggerHistoryparameter.GUID);
                        }
                    }
                    #endregion

                    #region OPIGNORECATEGORIESPARAMETER
                    Definition opignoredcategoriesdefinition = defGroupShared.Definitions.Create(opignoredcategoriessharedparameter);
                    if (bindingMap.Contains(opignoredcategoriesdefinition) is false)
                    {
                        bindingMap.Insert(opignoredcategoriesdefinition, setting, new ForgeTypeId());
                    }
                    else
                    {
                        if (remove)
                        {
                            bindingMap.Remove(opignoredcategoriesdefinition);
                            DeleteSharedParameter(doc, opignoredcategoriessharedparameter.GUID);
                        }
                    }
                    #endregion
                    
                    #region OPSHOWWARNINGS
                    Definition opshowwarningsdefinition = defGroupShared.Definitions.Create(opshowwarningssharedparameter);
                    if (bindingMap.Contains(opshowwarningsdefinition) is false)
                    {
                        bindingMap.Insert(opshowwarningsdefinition, setting, new ForgeTypeId());
                    }
                    else
                    {
                        if (remove)
                        {
                            bindingMap.Remove(opshowwarningsdefinition);
                            DeleteSharedParameter(doc, opshowwarningssharedparameter.GUID);
                        }
                    }
                    #endregion
                #endregion

                #endregion
                
                #region ROOM SHARED PARAMETER

                // The room section rebuilds cat_set and setting for OST_Rooms, so the definitions
                // below bind only to rooms and not to Project Information.
                Category CategoryRoom = doc.Settings.Categories.get_Item(BuiltInCategory.OST_Rooms);
                cat_set = doc.Application.Create.NewCategorySet();
                cat_set.Insert(CategoryRoom);
                setting = doc.Application.Create.NewInstanceBinding(cat_set);

                // "THERMIQUE" is created here and is later looked up by name in the composition
                // and opening lambdas; they depend on this line running first, because get_Item on
                // a missing group would return nothing to work with.
                defGroupShared = parafile.Groups.Create("THERMIQUE");

                #region DECLARE SHARED PARAMETER AS VARIABLE
            
                    // Room definitions mix yes/no, text and plain number types; the SpecTypeId
                    // passed here fixes the storage type once the parameter is bound.
                    ExternalDefinitionCreationOptions opUnheatedSpaceRoomParameter = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionUnheatedSpace,SpecTypeId.Boolean.YesNo);
                    opUnheatedSpaceRoomParameter.GUID = _guid_unheated_space_room_parameter;
                    opUnheatedSpaceRoomParameter.Visible = false;

                    ExternalDefinitionCreationOptions opUnheatedSpaceTypeRoomParameter = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionUnheatedSpaceType,SpecTypeId.String.Text);
                    opUnheatedSpaceTypeRoomParameter.GUID = _guid_unheated_space_type_room_parameter;
                    opUnheatedSpaceTypeRoomParameter.Visible = false;

                    ExternalDefinitionCreationOptions opAirRenewalRateRoomParameter = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionAirRenewalRate,SpecTypeId.Number);
                    opAirRenewalRateRoomParameter.GUID = _guid_air_renewal_rate_room_parameter;
                    opAirRenewalRateRoomParameter.Visible = false;

                    ExternalDefinitionCreationOptions opRegularSurfaceRoomParameter = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionRegularSurface,SpecTypeId.Boolean.YesNo);
                    opRegularSurfaceRoomParameter.GUID = _guid_regular_surface_room_parameter;
                    opRegularSurfaceRoomParameter.Visible = false;

                    ExternalDefinitionCreationOptions opLightNeedTypeRoomParameter = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionLightNeedType,SpecTypeId.String.Text);
                    opLightNeedTypeRoomParameter.GUID = _guid_light_need_type_room_parameter;
                    opLightNeedTypeRoomParameter.Visible = false;

                    ExternalDefinitionCreationOptions opLightNeedRoomParameter = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionLightNeed,SpecTypeId.Number);
                    opLightNeedRoomParameter.GUID = _guid_light_need_room_parameter;
                    opLightNeedRoomParameter.Visible = false;

                    ExternalDefinitionCreationOptions opZoneTypeParameter = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionZoneType,SpecTypeId.String.Text);
                    opZoneTypeParameter.GUID = _guid_zone_type_room_parameter;
                    opZoneTypeParameter.Visible = false;

                    ExternalDefinitionCreationOptions opLuminousAutonomyRoomParameter = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionLuminousAutonomy,SpecTypeId.Number);
                    opLuminousAutonomyRoomParameter.GUID = _guid_luminous_autonomy_room_parameter;
                    opLuminousAutonomyRoomParameter.Visible = false;

                    // The only room definition left visible in the palette; the rest of this group
                    // is hidden.
                    ExternalDefinitionCreationOptions opLightingDiagramRoomParameter = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionLightingDiagramRoom,SpecTypeId.String.Text);
                    opLightingDiagramRoomParameter.GUID = _guid_lighting_diagram_room_parameter;
                    opLightingDiagramRoomParameter.Visible = true;

                    ExternalDefinitionCreationOptions opLuminousComfortRoomParameter = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionLuminousComfort,SpecTypeId.Number);
                    opLuminousComfortRoomParameter.GUID = _guid_luminous_comfort_room_parameter;
                    opLuminousComfortRoomParameter.Visible = false;

                    ExternalDefinitionCreationOptions opEn12831TransmissionHeatLossCoefficientRoomParameter = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionEn12831TransmissionHeatLossCoefficient,SpecTypeId.Number);
                    opEn12831TransmissionHeatLossCoefficientRoomParameter.GUID = _guid_en12831_transmission_heat_loss_coefficient_room_parameter;
                    opEn12831TransmissionHeatLossCoefficientRoomParameter.Visible = false;
                
                    ExternalDefinitionCreationOptions opExposedOpeningsGuidRoomParameter = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionExposedOpeningsGuid,SpecTypeId.String.Text);
                    opExposedOpeningsGuidRoomParameter.GUID = _guid_exposed_openings_room_parameter;
                    opExposedOpeningsGuidRoomParameter.Visible = false;

                    ExternalDefinitionCreationOptions opExposedOpeningsAreaRoomParameter = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionExposedOpeningsArea,SpecTypeId.String.Text);
                    opExposedOpeningsAreaRoomParameter.GUID = _guid_exposed_openings_area_room_parameter;
                    opExposedOpeningsAreaRoomParameter.Visible = false;

                    ExternalDefinitionCreationOptions opEn12831WindExposureFactorRoomParameter = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionEn12831WindExpositionFactor,SpecTypeId.Number);
                    opEn12831WindExposureFactorRoomParameter.GUID = _guid_en12831_wind_exposure_factor_room_parameter;
                    opEn12831WindExposureFactorRoomParameter.Visible = false;
                
                    ExternalDefinitionCreationOptions opEn12831NominalThermicLoadRoomParameter = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionEn12831NominalThermicLoad,SpecTypeId.Number);
                    opEn12831NominalThermicLoadRoomParameter.GUID = _guid_en12831_nominal_thermic_load_room_parameter;
                    opEn12831NominalThermicLoadRoomParameter.Visible = false;
                
                #endregion

                #region Check if the parameter are already bound, if not, bind them, if yes and removal is asked, remove them
                
                    #region OPUNHEATEDSPACEROOM
                        // Each room definition below follows the same bind-or-remove branches as
                        // the project information ones.
                        Definition unheatedspaceroomdefinition = defGroupShared.Definitions.Create(opUnheatedSpaceRoomParameter);
                        if (bindingMap.Contains(unheatedspaceroomdefinition) is false)
                        {
                            bindingMap.Insert(unheatedspaceroomdefinition, setting, new ForgeTypeId());
                        }
                        else
                        {
                            if (remove)
                            {
                                bindingMap.Remove(unheatedspaceroomdefinition);
                                DeleteSharedParameter(doc, opUnheatedSpaceRoomParameter.GUID);
                            }
                        }
                    #endregion

                    #region OPUNHEATEDSPACETYPEROOM
                        Definition unheatedspacetyperoomdefinition = defGroupShared.Definitions.Create(opUnheatedSpaceTypeRoomParameter);
                        if (bindingMap.Contains(unheatedspacetyperoomdefinition) is false)
                        {
                            bindingMap.Insert(unheatedspacetyperoomdefinition, setting, new ForgeTypeId());
                        }
                        else
                        {
                            if (remove)
                            {
                                bindingMap.Remove(unheatedspacetyperoomdefinition);
                                DeleteSharedParameter(doc, opUnheatedSpaceTypeRoomParameter.GUID);
                            }
                        }
                    #endregion

                    #region OPAIRRENEWALRATEROOM
                        Definition airrenewalrateroomdefinition = defGroupShared.Definitions.Create(opAirRenewalRateRoomParameter);
                        if (bindingMap.Contains(airrenewalrateroomdefinition) is false)
                        {
                            bindingMap.Insert(airrenewalrateroomdefinition, setting, new ForgeTypeId());
                        }
                        else
                        {
                            if (remove)
                            {
                                bindingMap.Remove(airrenewalrateroomdefinition);
                                DeleteSharedParameter(doc, opAirRenewalRateRoomParameter.GUID);
                            }
                        }
                    #endregion

                    #region OPREGULARSURFACEROOM
                        Definition regularsurfaceroomdefinition = defGroupShared.Definitions.Create(opRegularSurfaceRoomParameter);
                        if (bindingMap.Contains(regularsurfaceroomdefinition) is false)
                        {
                            bindingMap.Insert(regularsurfaceroomdefinition, setting, new ForgeTypeId());
                        }
                        else
                        {
                            if (remove)
                            {
                                bindingMap.Remove(regularsurfaceroomdefinition);
                                DeleteSharedParameter(doc, opRegularSurfaceRoomParameter.GUID);
                            }
                        }
                    #endregion

                    #region OPLIGHTNEEDTYPEROOM
                        Definition lightneedtyperoomdefinition = defGroupShared.Definitions.Create(opLightNeedTypeRoomParameter);
                        if (bindingMap.Contains(lightneedtyperoomdefinition) is false)
                        {
                            bindingMap.Insert(lightneedtyperoomdefinition, setting, new ForgeTypeId());
                        }
                        else
                        {
                            if (remove)
                            {
                                bindingMap.Remove(lightneedtyperoomdefinition);
                                DeleteSharedParameter(doc, opLightNeedTypeRoomParameter.GUID);
                            }
                        }
                    #endregion

                    #region OPLIGHTNEEDROOM
                        Definition lightneedroomdefinition = defGroupShared.Definitions.Create(opLightNeedRoomParameter);
                        if (bindingMap.Contains(lightneedroomdefinition) is false)
                        {
                            bindingMap.Insert(lightneedroomdefinition, setting, new ForgeTypeId());
                        }
                        else
                        {
                            if (remove)
                            {
                                bindingMap.Remove(lightneedroomdefinition);
                                DeleteSharedParameter(doc, opLightNeedRoomParameter.GUID);
                            }
                        }
                    #endregion

                    #region OPZONETYPEROOM
                        Definition zonetyperoomdefinition = defGroupShared.Definitions.Create(opZoneTypeParameter);
                        if (bindingMap.Contains(zonetyperoomdefinition) is false)
                        {
                            bindingMap.Insert(zonetyperoomdefinition, setting, new ForgeTypeId());
                        }
                        else
                        {
                            if (remove)
                            {
                                bindingMap.Remove(zonetyperoomdefinition);
                                DeleteSharedParameter(doc, opZoneTypeParameter.GUID);
                            }
                        }
                    #endregion

                    #region OPLUMINOUSAUTONOMYROOM
                        Definition luminousautonomyroomdefinition = defGroupShared.Definitions.Create(opLuminousAutonomyRoomParameter);
                        if (bindingMap.Contains(luminousautonomyroomdefinition) is false)
                        {
                            bindingMap.Insert(luminousautonomyroomdefinition, setting, new ForgeTypeId());
                        }
                        else
                        {
                            if (remove)
                            {
                                bindingMap.Remove(luminousautonomyroomdefinition);
                                DeleteSharedParameter(doc, opLuminousAutonomyRoomParameter.GUID);
                            }
                        }
                    #endregion

                    #region OPLIGHTINGDIAGRAMROOM
                        // This definition has no insert branch: it is created in the file but only
                        // touched in the document when remove is true and it is already bound, in
                        // which case it is unbound and deleted.
                        Definition lightingdiagramroomdefinition = defGroupShared.Definitions.Create(opLightingDiagramRoomParameter);
                        if (remove)
                        {
                            if (bindingMap.Contains(lightingdiagramroomdefinition))
                            {
                                bindingMap.Remove(lightingdiagramroomdefinition);
                                DeleteSharedParameter(doc, opLightingDiagramRoomParameter.GUID);
                            }
                        }
                    #endregion
                    
                    #region OPLUMINOUSCOMFORTROOM
                        // Back to the usual pattern: bind when absent, unbind and delete when
                        // present and remove is true.
                        Definition luminouscomfortroomdefinition = defGroupShared.Definitions.Create(opLuminousComfortRoomParameter);
                        if (bindingMap.Contains(luminouscomfortroomdefinition) is false)
                        {
                            bindingMap.Insert(luminouscomfortroomdefinition, setting, new ForgeTypeId());
                        }
                        else
                        {
                            if (remove)
                            {
                                bindingMap.Remove(luminouscomfortroomdefinition);
                                DeleteSharedParameter(doc, opLuminousComfortRoomParameter.GUID);
                            }
                        }
                    #endregion

                    #region OPEN12831NOMINALTHERMICLOADROOM
                        // The nominal load definition is bound before the transmission coefficient
                        // one, which is the reverse of the order in which their options were
                        // declared above; the order does not affect the result because each
                        // binding is independent.
                        Definition en12831nominalthermicloadroomdefinition = defGroupShared.Definitions.Create(opEn12831NominalThermicLoadRoomParameter);
                        if (bindingMap.Contains(en12831nominalthermicloadroomdefinition) is false)
                        {
                            bindingMap.Insert(en12831nominalthermicloadroomdefinition, setting, new ForgeTypeId());
                        }
                        else
                        {
                            if (remove)
                            {
                                bindingMap.Remove(en12831nominalthermicloadroomdefinition);
                                DeleteSharedParameter(doc, opEn12831NominalThermicLoadRoomParameter.GUID);
                            }
                        }
                    #endregion

                    #region OPEN12831TRANSMISSIONHEATLOSSCOEFFICIENTROOM
                        Definition en12831transmissionheatlosscoefficientroomdefinition = defGroupShared.Definitions.Create(opEn12831TransmissionHeatLossCoefficientRoomParameter);
                        if (bindingMap.Contains(en12831transmissionheatlosscoefficientroomdefinition) is false)
                        {
                            bindingMap.Insert(en12831transmissionheatlosscoefficientroomdefinition, setting, new ForgeTypeId());
                        }
                        else
                        {
                            if (remove)
                            {
                                bindingMap.Remove(en12831transmissionheatlosscoefficientroomdefinition);
                                DeleteSharedParameter(doc, opEn12831TransmissionHeatLossCoefficientRoomParameter.GUID);
                            }
                        }
                    #endregion

                    #region OPEXPOSEDOPENINGSGUIDROOM
                        Definition exposedopeningsguidroomdefinition = defGroupShared.Definitions.Create(opExposedOpeningsGuidRoomParameter);
                        if (bindingMap.Contains(exposedopeningsguidroomdefinition) is false)
                        {
                            bindingMap.Insert(exposedopeningsguidroomdefinition, setting, new ForgeTypeId());
                        }
                        else
                        {
                            if (remove)
                            {
                                bindingMap.Remove(exposedopeningsguidroomdefinition);
                                DeleteSharedParameter(doc, opExposedOpeningsGuidRoomParameter.GUID);
                            }
                        }
                    #endregion

                    #region OPEXPOSEDOPENINGAREAROOM
                        Definition exposedopeningsarearoomdefinition = defGroupShared.Definitions.Create(opExposedOpeningsAreaRoomParameter);
                        if (bindingMap.Contains(exposedopeningsarearoomdefinition) is false)
                        {
                            bindingMap.Insert(exposedopeningsarearoomdefinition, setting, new ForgeTypeId());
                        }
                        else
                        {
                            if (remove)
                            {
                                bindingMap.Remove(exposedopeningsarearoomdefinition);
                                DeleteSharedParameter(doc, opExposedOpeningsAreaRoomParameter.GUID);
                            }
                        }
                    #endregion

                    #region OPEN12831WINDEXPOSUREFACTORROOM
                        Definition en12831windexposurefactorroomdefinition = defGroupShared.Definitions.Create(opEn12831WindExposureFactorRoomParameter);
                        if (bindingMap.Contains(en12831windexposurefactorroomdefinition) is false)
                        {
                            bindingMap.Insert(en12831windexposurefactorroomdefinition, setting, new ForgeTypeId());
                        }
                        else
                        {
                            if (remove)
                            {
                                bindingMap.Remove(en12831windexposurefactorroomdefinition);
                                DeleteSharedParameter(doc, opEn12831WindExposureFactorRoomParameter.GUID);
                            }
                        }
                    #endregion
                    
                #endregion
                
                #endregion
                
                #region COMPOSITION SHARED PARAMETER

                #region Declare shared parameter as variable

                // Declared as null and then assigned so the lambda can capture doc, parafile,
                // bindingMap and remove; it binds one text definition to one category per call.
                Action<BuiltInCategory, string, Guid> compositionSpWorker = null;
                // For example, the first call below builds a category set holding OST_Walls, an
                // instance binding on it, and a hidden, read-only text definition named
                // DataCaptionComposition with the wall composition GUID.
                compositionSpWorker = (category, paraname, compositionSpGuid) =>
                {
                    Category compCategory = doc.Settings.Categories.get_Item(category);
                    CategorySet compCategorySet = doc.Application.Create.NewCategorySet();
                    compCategorySet.Insert(compCategory);
                    InstanceBinding compInstanceBinding = doc.Application.Create.NewInstanceBinding(compCategorySet);

                    ExternalDefinitionCreationOptions optCompositionSpd = new ExternalDefinitionCreationOptions(paraname, SpecTypeId.String.Text);
                    optCompositionSpd.GUID = compositionSpGuid;
                    optCompositionSpd.Visible = false;
                    optCompositionSpd.UserModifiable = false;
        
                    // Looks up the group created in the room section instead of creating it again,
                    // which would fail since the name is already taken.
                    DefinitionGroup defGroupShared_composition = parafile.Groups.get_Item("THERMIQUE");

                    #region Check if the parameter are already set, if not, create them, if yes, update them


                    // Lookup is by definition name in the group, not by GUID; a definition with
                    // the same name already in "THERMIQUE" is bound as is, without checking
                    // remove.
                    if (defGroupShared_composition.Definitions.get_Item(optCompositionSpd.Name) != null)
                    {
                        // Inserting on the already existing definition binds it to this call's
                        // category.
                        bindingMap.Insert(defGroupShared_composition.Definitions.get_Item(optCompositionSpd.Name), compInstanceBinding, new ForgeTypeId());
                        
                    }
                    else
                    {
                        // Only when remove is false is a new definition created in the group and
                        // bound; with remove true and no existing definition, nothing is done for
                        // this category.
                        if (remove is false)
                        {
                            defGroupShared_composition.Definitions.get_Item(optCompositionSpd.Name);
                            // Create adds the definition to the temporary file, and its return
                            // value is bound in the same statement.
                            doc.ParameterBindings.Insert(defGroupShared_composition.Definitions.Create(optCompositionSpd), compInstanceBinding, new ForgeTypeId());
                            
                        }
                    }
        
                    #endregion
                };

                // Four calls, one per host category, each with its own caption and GUID, so walls,
                // floors, ceilings and roofs get separate composition parameters.
                compositionSpWorker(BuiltInCategory.OST_Walls, AwCaptions.DataCaptionComposition, _guid_composition_wall_parameter);
                compositionSpWorker(BuiltInCategory.OST_Floors, AwCaptions.DataCaptionCompositionFloor, _guid_composition_floor_parameter);
                compositionSpWorker(BuiltInCategory.OST_Ceilings, AwCaptions.DataCaptionCompositionCeiling, _guid_composition_ceiling_parameter);
                compositionSpWorker(BuiltInCategory.OST_Roofs, AwCaptions.DataCaptionCompositionRoof, _guid_composition_roof_parameter);

                #endregion

                #endregion

                #region OPENING SHARED PARAMETER

                #region Declare shared parameter as variable

                // The opening lambda binds one composition text definition plus ten further
                // definitions to a single category, all with the same instance binding.
                Action<BuiltInCategory, string, List<Guid>, List<string>> openingSpWorker = null;
                // paraguidList needs at least 11 entries and paraoptionList at least 10; a shorter
                // list throws an index exception inside the lambda, which the outer catch reports.
                openingSpWorker = (category, paraname, paraguidList, paraoptionList) =>
                {
                    Category opCategory = doc.Settings.Categories.get_Item(category);
                    CategorySet opCategorySet = doc.Application.Create.NewCategorySet();
                    opCategorySet.Insert(opCategory);
                    InstanceBinding opInstanceBinding = doc.Application.Create.NewInstanceBinding(opCategorySet);
                    
                    // Depends on the "THERMIQUE" group created earlier in this method, like the
                    // composition lambda.
                    DefinitionGroup defGroupShared_op = parafile.Groups.get_Item("THERMIQUE");

                    defGroupShared_op.Definitions.get_Item(paraname);
                    
                    // The main opening definition takes paraname and paraguidList[0]; the extra
                    // definitions shift by one, so option i pairs with GUID i + 1.
                    ExternalDefinitionCreationOptions optOpSpd = new ExternalDefinitionCreationOptions(paraname, SpecTypeId.String.Text);
                    // Visible is set to false but UserModifiable is left at its default for every
                    // opening definition, unlike the composition ones.
                    optOpSpd.GUID = paraguidList[0];
                    optOpSpd.Visible = false;
                    
                    #region Check if the parameter are already set, if not, create them, if yes, update them

                    // Same rule as the composition lambda: an existing name in the group is bound
                    // without regard to remove; a missing one is created and bound only when
                    // remove is false.
                    if (defGroupShared_op.Definitions.get_Item(optOpSpd.Name) != null)
                    {
                        bindingMap.Insert(defGroupShared_op.Definitions.get_Item(optOpSpd.Name), opInstanceBinding, new ForgeTypeId());
                        
                    }
                    else
                    {
                        if (remove is false)
                        {
                            defGroupShared_op.Definitions.get_Item(optOpSpd.Name);
                            doc.ParameterBindings.Insert(defGroupShared_op.Definitions.Create(optOpSpd), opInstanceBinding, new ForgeTypeId());
                        }
                    }

                    #endregion
                    
                    // Worked pairing for the call below: paraoptionList[0] is
                    // DataCaptionU_Wall_U_Door and paraguidList[1] is _guid_opening_ubb_parameter,
                    // giving a hidden number definition with that name and GUID.
                    ExternalDefinitionCreationOptions optOpSp_ubb = new ExternalDefinitionCreationOptions(paraoptionList[0], SpecTypeId.Number);
                    optOpSp_ubb.GUID = paraguidList[1];
                    optOpSp_ubb.Visible = false;
                    
                    #region Check if the parameter are already set, if not, create them, if yes, update them

                    // Each extra definition fetches the group again by the same name; all these
                    // lookups resolve to the one "THERMIQUE" group.
                    DefinitionGroup defGroupShared_op_ubb = parafile.Groups.get_Item("THERMIQUE");

                    if (defGroupShared_op_ubb.Definitions.get_Item(optOpSp_ubb.Name) != null)
                    {
                        bindingMap.Insert(defGroupShared_op_ubb.Definitions.get_Item(optOpSp_ubb.Name), opInstanceBinding, new ForgeTypeId());
                        
                    }
                    else
                    {
                        if (remove is false)
                        {
                            defGroupShared_op_ubb.Definitions.get_Item(optOpSp_ubb.Name);
                            doc.ParameterBindings.Insert(defGroupShared_op_ubb.Definitions.Create(optOpSp_ubb), opInstanceBinding, new ForgeTypeId());
                            
                        }
                    }

                    #endregion
                    
                    // paraoptionList[1] (DataCaptionSolarCustumShading) pairs with paraguidList[2]
                    // (_guid_opening_sw_parameter) as a number definition.
                    ExternalDefinitionCreationOptions optOpSp_sw = new ExternalDefinitionCreationOptions(paraoptionList[1], SpecTypeId.Number);
                    optOpSp_sw.GUID = paraguidList[2];
                    optOpSp_sw.Visible = false;

                    #region Check if the parameter are already set, if not, create them, if yes, update them

                    DefinitionGroup defGroupShared_op_sw = parafile.Groups.get_Item("THERMIQUE");

                    if (defGroupShared_op_sw.Definitions.get_Item(optOpSp_sw.Name) != null)
                    {
                        bindingMap.Insert(defGroupShared_op_sw.Definitions.get_Item(optOpSp_sw.Name), opInstanceBinding, new ForgeTypeId());
                        
                    }
                    else
                    {
                        if (remove is false)
                        {
                            defGroupShared_op_sw.Definitions.get_Item(optOpSp_sw.Name);
                            doc.ParameterBindings.Insert(defGroupShared_op_sw.Definitions.Create(optOpSp_sw), opInstanceBinding, new ForgeTypeId());
                            
                        }
                    }

                    #endregion
                    
                    // paraoptionList[2] pairs with paraguidList[3], again stored as a number.
                    ExternalDefinitionCreationOptions optOpSp_tlw = new ExternalDefinitionCreationOptions(paraoptionList[2], SpecTypeId.Number);
                    optOpSp_tlw.GUID = paraguidList[3];
                    optOpSp_tlw.Visible = false;

                    #region Check if the parameter are already set, if not, create them, if yes, update them

                    DefinitionGroup defGroupShared_op_tlw = parafile.Groups.get_Item("THERMIQUE");

                    if (defGroupShared_op_tlw.Definitions.get_Item(optOpSp_tlw.Name) != null)
                    {
                        bindingMap.Insert(defGroupShared_op_tlw.Definitions.get_Item(optOpSp_tlw.Name), opInstanceBinding, new ForgeTypeId());
                        
                    }
                    else
                    {
                        if (remove is false)
                        {
                            defGroupShared_op_tlw.Definitions.get_Item(optOpSp_tlw.Name);
                            doc.ParameterBindings.Insert(defGroupShared_op_tlw.Definitions.Create(optOpSp_tlw), opInstanceBinding, new ForgeTypeId());
                            
                        }
                    }

                    #endregion                    
                    
                    
                    // The only extra opening definition stored as text: paraoptionList[3]
                    // (DataCaptionGlazingPanel) with paraguidList[4]
                    // (_guid_opening_vitrage_parameter).
                    ExternalDefinitionCreationOptions optOpSp_vitrage = new ExternalDefinitionCreationOptions(paraoptionList[3], SpecTypeId.String.Text);
                    optOpSp_vitrage.GUID = paraguidList[4];
                    optOpSp_vitrage.Visible = false;

                    #region Check if the parameter are already set, if not, create them, if yes, update them

                    DefinitionGroup defGroupShared_op_vitrage = parafile.Groups.get_Item("THERMIQUE");

                    if (defGroupShared_op_vitrage.Definitions.get_Item(optOpSp_vitrage.Name) != null)
                    {
                        bindingMap.Insert(defGroupShared_op_vitrage.Definitions.get_Item(optOpSp_vitrage.Name), opInstanceBinding, new ForgeTypeId());
                        
                    }
                    else
                    {
                        if (remove is false)
                        {
                            defGroupShared_op_vitrage.Definitions.get_Item(optOpSp_vitrage.Name);
                            doc.ParameterBindings.Insert(defGroupShared_op_vitrage.Definitions.Create(optOpSp_vitrage), opInstanceBinding, new ForgeTypeId());
                            
                        }
                    }

                    #endregion      
                    
                    // paraoptionList[4] with paraguidList[5], stored as a number.
                    ExternalDefinitionCreationOptions optOpSp_ug = new ExternalDefinitionCreationOptions(paraoptionList[4], SpecTypeId.Number);
                    optOpSp_ug.GUID = paraguidList[5];
                    optOpSp_ug.Visible = false;

                    #region Check if the parameter are already set, if not, create them, if yes, update them

                    DefinitionGroup defGroupShared_op_ug = parafile.Groups.get_Item("THERMIQUE");

                    if (defGroupShared_op_ug.Definitions.get_Item(optOpSp_ug.Name) != null)
                    {
                        bindingMap.Insert(defGroupShared_op_ug.Definitions.get_Item(optOpSp_ug.Name), opInstanceBinding, new ForgeTypeId());
                        
                    }
                    else
                    {
                        if (remove is false)
                        {
                            defGroupShared_op_ug.Definitions.get_Item(optOpSp_ug.Name);
                            doc.ParameterBindings.Insert(defGroupShared_op_ug.Definitions.Create(optOpSp_ug), opInstanceBinding, new ForgeTypeId());
                            
                        }
                    }

                    #endregion  
                    
                    // paraoptionList[5] with paraguidList[6], stored as a number.
                    ExternalDefinitionCreationOptions optOpSp_sg = new ExternalDefinitionCreationOptions(paraoptionList[5], SpecTypeId.Number);
                    optOpSp_sg.GUID = paraguidList[6];
                    optOpSp_sg.Visible = false;

                    #region Check if the parameter are already set, if not, create them, if yes, update them

                    DefinitionGroup defGroupShared_op_sg = parafile.Groups.get_Item("THERMIQUE");

                    if (defGroupShared_op_sg.Definitions.get_Item(optOpSp_sg.Name) != null)
                    {
                        bindingMap.Insert(defGroupShared_op_sg.Definitions.get_Item(optOpSp_sg.Name), opInstanceBinding, new ForgeTypeId());
                        
                    }
                    else
                    {
                        if (remove is false)
                        {
                            defGroupShared_op_sg.Definitions.get_Item(optOpSp_sg.Name);
                            doc.ParameterBindings.Insert(defGroupShared_op_sg.Definitions.Create(optOpSp_sg), opInstanceBinding, new ForgeTypeId());
                            
                        }
                    }

                    #endregion  
                    
                    // paraoptionList[6] with paraguidList[7], stored as a number.
                    ExternalDefinitionCreationOptions optOpSp_tlg = new ExternalDefinitionCreationOptions(paraoptionList[6], SpecTypeId.Number);
                    optOpSp_tlg.GUID = paraguidList[7];
                    optOpSp_tlg.Visible = false;

                    #region Check if the parameter are already set, if not, create them, if yes, update them

                    DefinitionGroup defGroupShared_op_tlg = parafile.Groups.get_Item("THERMIQUE");

                    if (defGroupShared_op_tlg.Definitions.get_Item(optOpSp_tlg.Name) != null)
                    {
                        bindingMap.Insert(defGroupShared_op_tlg.Definitions.get_Item(optOpSp_tlg.Name), opInstanceBinding, new ForgeTypeId());
                        
                    }
                    else
                    {
                        if (remove is false)
                        {
                            defGroupShared_op_tlg.Definitions.get_Item(optOpSp_tlg.Name);
                            doc.ParameterBindings.Insert(defGroupShared_op_tlg.Definitions.Create(optOpSp_tlg), opInstanceBinding, new ForgeTypeId());
                            
                        }
                    }

                    #endregion

                    // paraoptionList[7] with paraguidList[8], stored as a number.
                    ExternalDefinitionCreationOptions optOpSp_frame = new ExternalDefinitionCreationOptions(paraoptionList[7], SpecTypeId.Number);
                    optOpSp_frame.GUID = paraguidList[8];
                    optOpSp_frame.Visible = false;

                    #region Check if the parameter are already set, if not, create them, if yes, update them

                    DefinitionGroup defGroupShared_op_frame = parafile.Groups.get_Item("THERMIQUE");

                    if (defGroupShared_op_frame.Definitions.get_Item(optOpSp_frame.Name) != null)
                    {
                        bindingMap.Insert(defGroupShared_op_frame.Definitions.get_Item(optOpSp_frame.Name), opInstanceBinding, new ForgeTypeId());
                    }
                    else
                    {
                        if (remove is false)
                        {
                            defGroupShared_op_frame.Definitions.get_Item(optOpSp_frame.Name);
                            doc.ParameterBindings.Insert(defGroupShared_op_frame.Definitions.Create(optOpSp_frame), opInstanceBinding, new ForgeTypeId());
                        }
                    }

                    #endregion

                    // paraoptionList[8] with paraguidList[9], stored as a number.
                    ExternalDefinitionCreationOptions optOpSp_uf = new ExternalDefinitionCreationOptions(paraoptionList[8], SpecTypeId.Number);
                    optOpSp_uf.GUID = paraguidList[9];
                    optOpSp_uf.Visible = false;

                    #region Check if the parameter are already set, if not, create them, if yes, update them

                    DefinitionGroup defGroupShared_op_uf = parafile.Groups.get_Item("THERMIQUE");

                    if (defGroupShared_op_uf.Definitions.get_Item(optOpSp_uf.Name) != null)
                    {
                        bindingMap.Insert(defGroupShared_op_uf.Definitions.get_Item(optOpSp_uf.Name), opInstanceBinding, new ForgeTypeId());
                        
                    }
                    else
                    {
                        if (remove is false)
                        {
                            defGroupShared_op_uf.Definitions.get_Item(optOpSp_uf.Name);
                            doc.ParameterBindings.Insert(defGroupShared_op_uf.Definitions.Create(optOpSp_uf), opInstanceBinding, new ForgeTypeId());
                            
                        }
                    }

                    #endregion

                    // Last extra definition: paraoptionList[9] with paraguidList[10], the highest
                    // indices this lambda reads from either list.
                    ExternalDefinitionCreationOptions optOpSp_protection = new ExternalDefinitionCreationOptions(paraoptionList[9], SpecTypeId.Number);
                    optOpSp_protection.GUID = paraguidList[10];
                    optOpSp_protection.Visible = false;

                    #region Check if the parameter are already set, if not, create them, if yes, update them

                    DefinitionGroup defGroupShared_op_protection = parafile.Groups.get_Item("THERMIQUE");

                    if (defGroupShared_op_protection.Definitions.get_Item(optOpSp_protection.Name) != null)
                    {
                        bindingMap.Insert(defGroupShared_op_protection.Definitions.get_Item(optOpSp_protection.Name), opInstanceBinding, new ForgeTypeId());
                        
                    }
                    else
                    {
                        if (remove is false)
                        {
                            defGroupShared_op_protection.Definitions.get_Item(optOpSp_protection.Name);
                            doc.ParameterBindings.Insert(defGroupShared_op_protection.Definitions.Create(optOpSp_protection), opInstanceBinding, new ForgeTypeId());
                            
                        }
                    }

                    #endregion
                    
                };

                // Only windows use the opening lambda; the GUID list starts with the composition
                // GUID for paraname, and the caption list lines up with GUIDs from index 1 onward.
                openingSpWorker(BuiltInCategory.OST_Windows, AwCaptions.DataCaptionOpeningComposition, new List<Guid> { _guid_opening_composition_parameter, _guid_opening_ubb_parameter, _guid_opening_sw_parameter, _guid_opening_tlw_parameter, _guid_opening_vitrage_parameter, _guid_opening_ug_parameter, _guid_opening_sg_parameter, _guid_opening_tlg_parameter, _guid_opening_cadre_parameter, _guid_opening_uf_parameter, _guid_opening_protection_parameter  },
                    new List<string> { AwCaptions.DataCaptionU_Wall_U_Door, AwCaptions.DataCaptionSolarCustumShading, AwCaptions.DataCaptionTransmissionLightCorrection, AwCaptions.DataCaptionGlazingPanel, AwCaptions.DataCaptionCentralGlazingTransmittance, AwCaptions.DataCaptionCentralSolarFactor, AwCaptions.DataCaptionCentralLightTransmission, AwCaptions.DataCaptionHeightFrameMaterial, AwCaptions.DataCaptionThermalTransmittance_uf, AwCaptions.DataCaptionShadingCoefficient_protection, AwCaptions.DataCaptionOpeningGlassPanes });
                
                #endregion

                #endregion
                
                #region GENERIC MODEL SHARED PARAMETER
                
                #region Declare shared parameter as variable
                
                // Generic models get their own category set and binding object so these
                // definitions do not share the room or window bindings.
                Category GenericCategory = doc.Settings.Categories.get_Item(BuiltInCategory.OST_GenericModel);
                CategorySet genericCategorySet = doc.Application.Create.NewCategorySet();
                genericCategorySet.Insert(GenericCategory);
                InstanceBinding genericInstanceBinding = doc.Application.Create.NewInstanceBinding(genericCategorySet);

                // A third group, "ENERGY", is created in the same file, so this section also needs
                // a file where that group name is not yet taken.
                DefinitionGroup defGroupShared_genericmodeltype = parafile.Groups.Create("ENERGY"); // This is where the parameter definition are
                
                ExternalDefinitionCreationOptions optGenericModeltype = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionFamilies, SpecTypeId.String.Text);
                optGenericModeltype.GUID = _guid_generic_model_type_parameter;
                optGenericModeltype.Visible = false;
                optGenericModeltype.UserModifiable = false;

                #region Check if the parameter are already bound, if not, bind them, if yes and removal is asked, remove them

                // Uses the same bind-or-remove branches as the project information and room
                // definitions, here against the generic model binding.
                Definition genericmodeltypedefinition = defGroupShared_genericmodeltype.Definitions.Create(optGenericModeltype);
                if (bindingMap.Contains(genericmodeltypedefinition) is false)
                {
                    bindingMap.Insert(genericmodeltypedefinition, genericInstanceBinding, new ForgeTypeId());
                }
                else
                {
                    if (remove)
                    {
                        bindingMap.Remove(genericmodeltypedefinition);
                        DeleteSharedParameter(doc, optGenericModeltype.GUID);
                    }
                }

                #endregion
                
                // The reference UID definition goes in the same "ENERGY" group and binds to the
                // same generic model category as the type definition above.
                ExternalDefinitionCreationOptions optGenericModelUid = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionReferenceUid, SpecTypeId.String.Text);
                optGenericModelUid.GUID = _guid_generic_model_reference_uid_parameter;
                optGenericModelUid.Visible = false;
                optGenericModelUid.UserModifiable = false;

                #region Check if the parameter are already bound, if not, bind them, if yes and removal is asked, remove them

                Definition genericmodeluiddefinition = defGroupShared_genericmodeltype.Definitions.Create(optGenericModelUid);
                if (bindingMap.Contains(genericmodeluiddefinition) is false)
                {
                    bindingMap.Insert(genericmodeluiddefinition, genericInstanceBinding, new ForgeTypeId());
                }
                else
                {
                    if (remove)
                    {
                        bindingMap.Remove(genericmodeluiddefinition);
                        DeleteSharedParameter(doc, optGenericModelUid.GUID);
                    }
                }

                #endregion

                #endregion
                
                #endregion
            }
            catch (Exception exception)
            {
                // The message shown to the user and the logged text both carry the exception's
                // stack trace; nothing is rethrown, so the caller cannot tell that binding stopped
                // part way.
                ErrorReporter.AdWindowsDialog(LanguageManager.GetLang.Language.strDefinitionSharedParameterError + teldavik.ExceptionDescriber.GetExceptionStackTrace(exception));
                ErrorLogger.LogStackSpace(LanguageManager.GetLang.Language.strtitleerror, teldavik.ExceptionDescriber.GetExceptionStackTrace(exception));
            }
        }

        /// <summary>
        /// Runs UpdateSharedParameters with remove set to false inside its own transaction, so
        /// every section binds missing definitions and leaves bound ones in place. The
        /// application's shared parameter file setting is switched to a temp file only for the
        /// duration of the call.
        /// </summary>
        public static void CreateModuleSharedParameters(Autodesk.Revit.DB.Document doc)
        {
            // Revit only allows changes to ParameterBindings inside an open transaction on the
            // document, so this wraps the whole operation.
            Transaction t = new Transaction(doc, LanguageManager.GetLang.Language.strCreateSharedParameter);

            try
            {
                t.Start();

                // The file path is built from the user's temp folder plus two captions; their
                // values are not interpreted here.
                string DirectInfos = Path.GetTempPath();
                
                // Appends the first caption only when the temp path does not already contain it,
                // so the segment is not added twice.
                if (DirectInfos.Contains(AwCaptions.DataCaptionNoControl)is false)
                {
                    DirectInfos += AwCaptions.DataCaptionNoControl;
                }
                
                // The final path names the shared parameter file that will be recreated and opened
                // below.
                DirectInfos += AwCaptions.DataCaptionParameterBIBLIO;

                //Clean exiting file.
                if (File.Exists(DirectInfos))
                {
                    // A failed delete is ignored; the create step below then works on whatever
                    // file is there.
                    try
                    {
                        File.Delete(DirectInfos);
                    }
                    catch (Exception)
                    {
                        
                    }
                }

                try
                {
                    // Close releases the handle returned by File.Create so Revit can open the
                    // file; the result is an empty file, which is why UpdateSharedParameters can
                    // create its groups without clashing.
                    File.Create(DirectInfos).Close();
                }
                catch (Exception)
                { }
                
                Autodesk.Revit.ApplicationServices.Application app = doc.Application;
                BindingMap bmap = doc.ParameterBindings;
                // Saved so the user's own shared parameter file setting can be put back after the
                // temporary file has been used.
                string originalSharedParameterFile = app.SharedParametersFilename;

                // OpenSharedParameterFile reads whatever file this property names, so it must be
                // switched before opening.
                app.SharedParametersFilename = DirectInfos;

                //Open for writing:
                DefinitionFile apakfile = app.OpenSharedParameterFile();


                // With remove set to false, missing definitions are bound and existing bindings
                // are kept; errors inside are handled there and do not reach this method's catch.
                UpdateSharedParameters(doc, apakfile, false);

                //Restore originals
                app.SharedParametersFilename = (originalSharedParameterFile);
                // Runs after the filename has been restored, so the temp file is no longer the
                // application's current shared parameter file when it is removed.
                File.Delete(DirectInfos);

            }
            catch (Exception Ex)
            {
                // Rolling back leaves the status no longer Started, so the finally block does not
                // commit afterwards.
                t.RollBack();
                ErrorLogger.LogStackSpace(LanguageManager.GetLang.Language.strCreateSharedParameterError, ExceptionMessageFormatter.GetExceptionStackTrace(Ex));
            }
            finally
            {
                // Commits only when the transaction is still open, which is the normal path and
                // also the path where UpdateSharedParameters swallowed an error.
                if (t.GetStatus() == TransactionStatus.Started)
                {
                    t.Commit();
                }
            }
        }

        /// <summary>
        /// Same temporary-file and transaction sequence as CreateModuleSharedParameters, but binds
        /// three hidden text definitions to analytical surfaces and never removes anything.
        /// </summary>
        public static void CreateAnalyticalSurfaceSharedParameters(Autodesk.Revit.DB.Document doc)
        {
            Transaction t = new Transaction(doc, LanguageManager.GetLang.Language.strCreateSharedParameter);

            try
            {
                t.Start();

                string DirectInfos = Path.GetTempPath();
                
                if (DirectInfos.Contains(AwCaptions.DataCaptionNoControl)is false)
                {
                    DirectInfos += AwCaptions.DataCaptionNoControl;
                }
                
                DirectInfos += AwCaptions.DataCaptionParameterBIBLIO;

                //Clean exiting file.
                if (File.Exists(DirectInfos))
                {
                    try
                    {
                        File.Delete(DirectInfos);
                    }
                    catch (Exception)
                    {
                        
                    }
                }
                
                try
                {
                    File.Create(DirectInfos).Close();
                }
                catch (Exception)
                { }
                
                Autodesk.Revit.ApplicationServices.Application app = doc.Application;
                BindingMap bindingMap = doc.ParameterBindings;
                string originalSharedParameterFile = app.SharedParametersFilename;

                app.SharedParametersFilename = DirectInfos;

                //Open for writing:
                DefinitionFile parafile = app.OpenSharedParameterFile();

                // The three definitions below share one instance binding on the analytical surface
                // category.
                Category AnalyticalSurfaceCategory = doc.Settings.Categories.get_Item(BuiltInCategory.OST_AnalyticalSurfaces);
                CategorySet analyticalsurfaceCategorySet = app.Create.NewCategorySet();
                analyticalsurfaceCategorySet.Insert(AnalyticalSurfaceCategory);
                InstanceBinding analyticalsurfaceInstanceBinding = app.Create.NewInstanceBinding(analyticalsurfaceCategorySet);

                // Creates its own "APP_WIND" group in the freshly recreated file; this method does
                // not call UpdateSharedParameters, so the name is free here.
                DefinitionGroup defGroupShared = parafile.Groups.Create("APP_WIND");
                ExternalDefinitionCreationOptions optionAnalyticalSurfaceRoom = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionAnalyticalSurfaceRoom, SpecTypeId.String.Text);
                optionAnalyticalSurfaceRoom.GUID = _guid_analytical_surface_room_parameter;
                optionAnalyticalSurfaceRoom.Visible = false;
                
                ExternalDefinitionCreationOptions optionAnalyticalSurfaceAdjacentRoom = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionAnalyticalSurfaceAdjacentRoom, SpecTypeId.String.Text);
                optionAnalyticalSurfaceAdjacentRoom.GUID = _guid_analytical_surface_adjacent_room_parameter;
                optionAnalyticalSurfaceAdjacentRoom.Visible = false;
                
                ExternalDefinitionCreationOptions optionAnalyticalsurfacereferencelevel = new ExternalDefinitionCreationOptions(AwCaptions.DataCaptionAnalyticalSurfaceReferenceLevel, SpecTypeId.String.Text);
                optionAnalyticalsurfacereferencelevel.GUID = _guid_analytical_surface_reference_level_parameter;
                optionAnalyticalsurfacereferencelevel.Visible = false;

                // Each definition is bound only when the binding map does not already contain it;
                // an existing binding is left untouched.
                Definition analyticalsurfaceroomdefinition = defGroupShared.Definitions.Create(optionAnalyticalSurfaceRoom);
                if (bindingMap.Contains(analyticalsurfaceroomdefinition) is false)
                {
                    bindingMap.Insert(analyticalsurfaceroomdefinition, analyticalsurfaceInstanceBinding, new ForgeTypeId());
                }
                Definition analyticalsurfaceadjacentroomdefinition = defGroupShared.Definitions.Create(optionAnalyticalSurfaceAdjacentRoom);
                if (bindingMap.Contains(analyticalsurfaceadjacentroomdefinition) is false)
                {
                    bindingMap.Insert(analyticalsurfaceadjacentroomdefinition, analyticalsurfaceInstanceBinding, new ForgeTypeId());
                }
                Definition analyticalsurfacereferenceleveldefinition = defGroupShared.Definitions.Create(optionAnalyticalsurfacereferencelevel);
                if (bindingMap.Contains(analyticalsurfacereferenceleveldefinition) is false)
                {
                    bindingMap.Insert(analyticalsurfacereferenceleveldefinition, analyticalsurfaceInstanceBinding, new ForgeTypeId());
                }
                

                //Restore originals
                app.SharedParametersFilename = (originalSharedParameterFile);
                // As in the module method, the temp file is deleted only after the original shared
                // parameter filename is back in place.
                File.Delete(DirectInfos);

            }
            catch (Exception Ex)
            {
                // A failure anywhere in the steps above undoes all bindings made in this
                // transaction and is written to the log.
                t.RollBack();
                ErrorLogger.LogStackSpace(LanguageManager.GetLang.Language.strCreateSharedParameterError, ExceptionMessageFormatter.GetExceptionStackTrace(Ex));
            }
            finally
            {
                // After a rollback the status is no longer Started, so only a successful run
                // reaches Commit.
                if (t.GetStatus() == TransactionStatus.Started)
                {
                    t.Commit();
                }
            }
        }

        /// <summary>
        /// Returns the full path of a newly created folder under the temp path with a random name,
        /// such as the temp path joined with an eight-character name, a dot and a three-character
        /// extension.
        /// </summary>
        public static string GetTemporaryDirectory()
        {
            // GetRandomFileName only generates a name and creates nothing on disk, so the folder
            // exists only after the CreateDirectory call below.
            string tempDirectory = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            // If a file already has that name, a new random name is tried recursively until the
            // check passes.
            if (File.Exists(tempDirectory))
            {
                return GetTemporaryDirectory();
            }
            // CreateDirectory also succeeds when the folder already exists, so the returned path
            // always names an existing folder.
            Directory.CreateDirectory(tempDirectory);
            return tempDirectory;
        }
    }
}
