/*
 * Prepares and shows a preview of the document's energy analysis model as a Revit external
 * command. Execute runs one fixed sequence: find or create a named 3D view and set which
 * categories it shows, make sure volumes are computed, and optionally replace the main energy
 * analysis model, then create one if none remains. It then copies room and level values into
 * shared parameters on the analytical surfaces and openings, and finds or creates two named
 * schedules. Each change is made in its own transaction; most failures only show a balloon and
 * carry on, while failures around volumes and the energy model end the command with Failed.
 * Finally the three views are activated in turn, and GetLayoutDocumentPaneGroup lets the docking
 * layout be rebuilt with the 3D view on the left and the two schedules stacked on the right.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.UI;
using AWLink;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using UIFramework;
using Xceed.Wpf.AvalonDock;
using Xceed.Wpf.AvalonDock.Layout;
using DockingManager = Xceed.Wpf.AvalonDock.DockingManager;

namespace teldavik
{

    /// <summary>
    /// Manual mode means Revit opens no transaction around the command, so every change below
    /// starts and commits its own.
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    public class PreviewEnergyModel : IExternalCommand
    {
        /// <summary>
        /// Enum values given as plain numbers: the first four are written into the energy settings
        /// and the model options while the model is created, and the last sets the kind of filter
        /// put on the surface schedule's level field.
        /// </summary>
        private const gbXMLExportComplexity EnergyExportComplexity = (gbXMLExportComplexity)1;
        private const gbXMLExportBuildingEnvelope EnergyBuildingEnvelope = (gbXMLExportBuildingEnvelope)1;
        private const AnalysisMode EnergyAnalysisMode = (AnalysisMode)3;
        private const EnergyModelType EnergyModelSpatialType = (EnergyModelType)2;
        private const ScheduleFilterType LevelFilterType = (ScheduleFilterType)16;

        /// <summary>
        /// Built-in parameter ids given as plain numbers; each is matched against
        /// SchedulableField.ParameterId to pick schedule columns, and SpaceLevelParameter is also
        /// read from a surface's analytical space.
        /// </summary>
        private const BuiltInParameter RoomNumberParameter = (BuiltInParameter)(-1114825);
        private const BuiltInParameter RoomNameParameter = (BuiltInParameter)(-1114820);
        private const BuiltInParameter AdjacentRoomParameter = (BuiltInParameter)(-1114821);
        private const BuiltInParameter SpaceLevelParameter = (BuiltInParameter)(-1114817);
        private const BuiltInParameter AreaParameter = (BuiltInParameter)(-1114246);
        private const BuiltInParameter VolumeParameter = (BuiltInParameter)(-1114400);
        private const BuiltInParameter PerimeterParameter = (BuiltInParameter)(-1114247);

        /// <summary>
        /// Searches the docking layout depth first and returns the first LayoutDocumentPaneGroup
        /// met in child order, or null when the tree holds none. A child that is itself a group is
        /// returned at once without looking inside it; any other child that is a container is
        /// searched fully before the next sibling is tried.
        /// </summary>
        public LayoutDocumentPaneGroup GetLayoutDocumentPaneGroup(ILayoutContainer container)
        {
            if (container.ChildrenCount > 0)
            {
                foreach (ILayoutElement lel in container.Children)
                {
                    if (lel is LayoutDocumentPaneGroup) return lel as LayoutDocumentPaneGroup;
                    if (lel is ILayoutContainer)
                    {
                        LayoutDocumentPaneGroup ldpg = GetLayoutDocumentPaneGroup(lel as ILayoutContainer);
                        if (ldpg != null) return ldpg;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Runs the whole preview; it returns Failed with the exception text in message if anything
        /// escapes the inner handlers, and Succeeded whether or not the window layout could be
        /// rearranged.
        /// </summary>
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            try
            {
                Document doc = commandData.Application.ActiveUIDocument.Document;
                UIDocument uidoc = commandData.Application.ActiveUIDocument;

                //First try to find if the 3D view is already created
                FilteredElementCollector col = new FilteredElementCollector(doc).OfClass(typeof(View3D));

                // The view is found by exact name; if several 3D views share that name, the last
                // one in the collector is used.
                string viewName = "3D Solar (Design Glazing)";
                View3D v3D = null;
                foreach (View3D v in col)
                {
                    if (v.Name.Equals(viewName))
                    {
                        v3D = v;
                    }
                }

                //not found
                if (v3D == null)
                {
                    //First find a default 3D ViewFamilyType:
                    ViewFamilyType vft3D = (from v in new FilteredElementCollector(doc).OfClass(typeof(ViewFamilyType)).Cast<ViewFamilyType>() where v.ViewFamily == ViewFamily.ThreeDimensional select v).FirstOrDefault();

                    //a new transaction to handle both creating 3d view and setting default display settings
                    using (Transaction t = new Transaction(doc, "Solar Apertures")) //this transaction name will be used in undo option!
                    {
                        try
                        {
                            // The view family type is the first three-dimensional one found; if
                            // there is none, reading its Id throws before v3D is assigned, and the
                            // catch rolls the transaction back.
                            t.Start();
                            //Create a 3D view based on the 3DViewType "3D":
                            v3D = View3D.CreateIsometric(doc, vft3D.Id);

                            //Set the name of the view
                            v3D.Name = viewName;

                            // These display settings are applied only when the view is newly made;
                            // an existing view with this name keeps whatever settings it already
                            // has.
                            v3D.Discipline = ViewDiscipline.Mechanical;
                            v3D.DisplayStyle = DisplayStyle.FlatColors;
                            v3D.AreAnalyticalModelCategoriesHidden = false;
                            v3D.AreAnnotationCategoriesHidden = true;
                            v3D.IsSectionBoxActive = true;

                            t.Commit();
                        }
                        catch (Exception e2)
                        {
                            // A failure here is only reported and the command goes on; the view
                            // steps below run only when v3D is not null.
                            Debug.Print("Transaction Failed! " + e2.Message);
                            Aw_Balloon.ShowBalloon("Transaction Failed!", e2.Message);
                            t.RollBack();
                        }
                    }
                }

                // Activation has to come before the next transaction because every visibility and
                // override call in it targets doc.ActiveView.
                if (v3D != null)
                {
                    //Make the view active in active UIDocument window
                    uidoc.ActiveView = v3D;

                    /******************setup Category visibility and override graphic settings.******************/
                    using (Transaction t = new Transaction(doc, "Design Glazing"))
                    {
                        try
                        {
                            t.Start();
                            // Categories that are neither model nor analytical model types are
                            // hidden outright; model categories are shown only if they appear in
                            // the list below, and the shown ones get their halftone turned off.
                            foreach (Category cat in doc.Settings.Categories)
                            {
                                if (cat.get_AllowsVisibilityControl(doc.ActiveView))
                                {
                                    if (cat.CategoryType != CategoryType.AnalyticalModel && cat.CategoryType != CategoryType.Model)
                                    {
                                        cat.set_Visible(doc.ActiveView, false);
                                        continue;
                                    }

                                    //only allow visible categories of the energy model
                                    if (!new List<ElementId>()
                                    {
                                        // Only the energy model categories listed here stay
                                        // visible; the list is built again for each category
                                        // checked.
                                        new ElementId(BuiltInCategory.OST_Walls),
                                        new ElementId(BuiltInCategory.OST_Floors),
                                        new ElementId(BuiltInCategory.OST_Ceilings),
                                        new ElementId(BuiltInCategory.OST_Roofs),
                                        new ElementId(BuiltInCategory.OST_Doors),
                                        new ElementId(BuiltInCategory.OST_Windows),
                                        new ElementId(BuiltInCategory.OST_CurtainWallMullions),
                                        new ElementId(BuiltInCategory.OST_CurtainWallPanels),
                                        new ElementId(BuiltInCategory.OST_Mass),
                                        new ElementId(BuiltInCategory.OST_Columns),
                                        new ElementId(BuiltInCategory.OST_StructuralColumns),
                                        new ElementId(BuiltInCategory.OST_AnalyticSpaces),
                                        new ElementId(BuiltInCategory.OST_AnalyticSurfaces),
                                        new ElementId(BuiltInCategory.OST_ShaftOpening),
                                    }.Contains(cat.Id))
                                    {
                                        cat.set_Visible(doc.ActiveView, false);
                                        continue;
                                    }

                                    cat.set_Visible(doc.ActiveView, true);

                                    //now start override the cat
                                    if (!doc.ActiveView.IsCategoryOverridable(cat.Id)) continue;
                                    OverrideGraphicSettings ogs = doc.ActiveView.GetCategoryOverrides(cat.Id);
                                    // The existing overrides are fetched and edited, so other
                                    // settings already on the category are kept; categories that
                                    // cannot be overridden stay visible but unchanged.
                                    if (ogs is null || !ogs.IsValidObject) continue;
                                    ogs.SetHalftone(false);

                                    //make walls and floors transparent
                                    if (cat.Id.Equals(new ElementId(BuiltInCategory.OST_Walls)) ||
                                        cat.Id.Equals(new ElementId(BuiltInCategory.OST_Floors)))
                                    {
                                        // 50 is the transparency percentage, so walls and floors
                                        // are drawn half transparent.
                                        ogs.SetSurfaceTransparency(50);
                                    }
                                    // Writing the edited settings back to the view is the step
                                    // that applies them.
                                    doc.ActiveView.SetCategoryOverrides(cat.Id, ogs);
                                }
                            }

                            t.Commit();
                        }
                        catch (Exception e2)
                        {
                            // A failure rolls back all visibility changes together, and the
                            // command continues.
                            Debug.Print("Transaction Failed! " + e2.Message);
                            Aw_Balloon.ShowBalloon("Transaction Failed!", e2.Message);
                            t.RollBack();
                        }
                    }
                }

                /***************** geometry translation ********************/
                if (Aw_Application._translator is null) Aw_Application._translator = new Translator();

                /**********************make sure volumes are computed****************/
                AreaVolumeSettings volumeSettings = AreaVolumeSettings.GetAreaVolumeSettings(doc);
                // Volume computation is switched on before the energy model is built; if this
                // change cannot be committed, the command stops with Failed. The transaction name
                // is the label shown in undo.
                if (!volumeSettings.ComputeVolumes)
                {
                    using (Transaction t = new Transaction(doc, "Create Project Location"))
                    {
                        t.Start();
                        try
                        {
                            volumeSettings.ComputeVolumes = true;
                            t.Commit();
                        }
                        catch (Exception e2)
                        {
                            Aw_Balloon.ShowBalloon("Transaction Failed!", e2.Message);
                            t.RollBack();
                            return Result.Failed;
                        }
                    }
                }

                /********** remove an existing energy model if wanted ************/
                EnergyAnalysisDetailModel model = EnergyAnalysisDetailModel.GetMainEnergyAnalysisDetailModel(doc);
                // The question is asked only when a main energy model already exists. Yes deletes
                // it so a fresh one is built below; No keeps it, and creation is then skipped
                // because model stays non-null.
                if (model != null && TaskDialog.Show("Energy Model Setup", "Need to create a simple energy model to proceed. Create with default settings?", TaskDialogCommonButtons.Yes | TaskDialogCommonButtons.No) == TaskDialogResult.Yes)
                {
                    using (Transaction t = new Transaction(doc, "Create Energy Model"))
                    {
                        t.Start();
                        try
                        {
                            // Clearing model after the delete is what sends control into the
                            // creation block that follows.
                            doc.Delete(model.Id);
                            model = null;
                            t.Commit();
                        }
                        catch (Exception e2)
                        {
                            Aw_Balloon.ShowBalloon("Transaction Failed!", e2.Message);
                            t.RollBack();
                            return Result.Failed;
                        }
                    }
                }

                /********** create energy analysis settings and model ************/
                if (model is null)
                {
                    using (Transaction t = new Transaction(doc, "Create Energy Model"))
                    {
                        // The failures preprocessor is attached to this transaction's options, so
                        // failures posted while committing the new model are passed to
                        // EnergyAnalysisWarningSwallower.
                        FailureHandlingOptions failOpt = t.GetFailureHandlingOptions();
                        failOpt.SetFailuresPreprocessor(new EnergyAnalysisWarningSwallower());
                        t.SetFailureHandlingOptions(failOpt);

                        t.Start();
                        // compute the energy model of the current document
                        gbXMLExportComplexity step1 = 0;
                        gbXMLExportBuildingEnvelope step2 = 0;
                        ElementId step3 = ElementId.InvalidElementId;
                        EnergyDataSettings settings = EnergyDataSettings.GetFromDocument(doc);
                        try
                        {
                            if (settings != null)
                            {
                                step1 = settings.ExportComplexity;
                                settings.ExportComplexity = EnergyExportComplexity;
                                step2 = settings.BuildingEnvelopeSelectType;
                                settings.BuildingEnvelopeSelectType = EnergyBuildingEnvelope;
                                step3 = settings.ViewId;
                                // Analysis type has no saved copy, so it keeps the new value after
                                // the command.
                                settings.AnalysisType = EnergyAnalysisMode;
                                // The view used for the energy model is whatever id the shared
                                // translator returns for this document; the translator is created
                                // once and then kept on Aw_Application for later runs.
                                settings.ViewId = Aw_Application._translator.Translate(doc);
                            }

                            // Options other than tier, model type and shading surfaces keep their
                            // defaults.
                            EnergyAnalysisDetailModelOptions opt = new EnergyAnalysisDetailModelOptions(); //just use default for other parameters
                            opt.Tier = EnergyAnalysisDetailModelTier.Final;
                            opt.EnergyModelType = EnergyModelSpatialType;
                            opt.IncludeShadingSurfaces = true;
                            model = EnergyAnalysisDetailModel.Create(doc, opt);

                            // Restoring inside the same transaction means the original complexity,
                            // envelope and view id are committed together with the new model.
                            if (settings != null)
                            {
                                settings.ExportComplexity = step1;
                                settings.BuildingEnvelopeSelectType = step2;
                                settings.ViewId = step3;
                            }

                            // A commit that does not end Committed, or a create that gave no
                            // model, ends the command with Failed.
                            if (t.Commit() != TransactionStatus.Committed || model is null)
                            {
                                return Result.Failed;
                            }
                        }
                        catch (Exception e2)
                        {
                            Aw_Balloon.ShowBalloon("Transaction Failed!", e2.Message);
                            t.RollBack();

                            return Result.Failed;
                        }
                    }
                }

                // Shared parameters for analytical surfaces are set up first, so the get_Parameter
                // lookups below can find them through the ids held on Aw_Application.
                Aw_Application.CreateAnalyticalSurfaceSharedParameters(doc);
                // These locals hold the parameter ids seen on the first surface that carries each
                // shared parameter. They stay invalid if no surface has that parameter, and they
                // later decide which columns the surface schedule gets.
                ElementId _guid_analytical_surface_room_parameter = ElementId.InvalidElementId;
                ElementId _guid_analytical_surface_adjacent_room_parameter = ElementId.InvalidElementId;
                ElementId _guid_analytical_surface_reference_level_parameter = ElementId.InvalidElementId;

                // Surfaces and openings are gathered into one id list and are told apart below by
                // casting each element.
                FilteredElementCollector coll_energy = new FilteredElementCollector(doc).OfClass(typeof(EnergyAnalysisSurface)).UnionWith(new FilteredElementCollector(doc).OfClass(typeof(EnergyAnalysisOpening)));
                ICollection<ElementId> surface = coll_energy.ToElementIds();

                // With no analytical elements, no parameters are written and the surface schedule
                // gets no room or level columns.
                if (surface.Count > 0)
                {
                    //write room and level information into the surfaces and openings
                    using (Transaction t = new Transaction(doc, "Set Analytical Parameters"))
                    {
                        try
                        {
                            // There is no Commit inside the try. On the normal path the finally
                            // commits because the transaction is still started; after a rollback
                            // in the catch, it is no longer started and nothing is committed.
                            t.Start();
                            foreach (ElementId id in surface)
                            {
                                EnergyAnalysisSurface es = doc.GetElement(id) as EnergyAnalysisSurface;
                                EnergyAnalysisOpening eo = doc.GetElement(id) as EnergyAnalysisOpening;

                                if (es == null && eo == null)
                                    continue;
                                if (eo != null)
                                {
                                    // An opening is traced back to the element it came from; only
                                    // family instances are handled, and other openings get no
                                    // values.
                                    FamilyInstance fi = doc.GetElement(eo.CADObjectUniqueId) as FamilyInstance;
                                    if (fi != null)
                                    {
                                        Parameter par = null;

                                        par = eo.get_Parameter(Aw_Application._guid_analytical_surface_room_parameter);
                                        if (par != null)
                                        {
                                            // The room is written as its number followed by its
                                            // name in parentheses, for example number 101 and name
                                            // Office give 101(Office). The from room is used
                                            // first, and the to room only when there is no from
                                            // room.
                                            if (fi.FromRoom != null)
                                            {
                                                string roomname = fi.FromRoom.get_Parameter(BuiltInParameter.ROOM_NAME).AsString();
                                                par.Set(String.Format("{0}({1})", fi.FromRoom.Number, roomname));
                                            }
                                            else if (fi.ToRoom != null)
                                            {
                                                string roomname = fi.ToRoom.get_Parameter(BuiltInParameter.ROOM_NAME).AsString();
                                                par.Set(String.Format("{0}({1})", fi.ToRoom.Number, roomname));
                                            }
                                        }

                                        //how about adjacent room
                                        par = eo.get_Parameter(Aw_Application._guid_analytical_surface_adjacent_room_parameter);
                                        if (par != null)
                                        {
                                            // An adjacent room is written only when the instance
                                            // has rooms on both sides, and then it is the to room,
                                            // since the from room already went into the room
                                            // parameter.
                                            if (fi.ToRoom != null && fi.FromRoom != null)
                                            {
                                                string roomname = fi.ToRoom.get_Parameter(BuiltInParameter.ROOM_NAME).AsString();
                                                par.Set(String.Format("{0}({1})", fi.ToRoom.Number, roomname));
                                            }
                                        }

                                        //use the level of the hosting instance
                                        par = eo.get_Parameter(Aw_Application._guid_analytical_surface_reference_level_parameter);
                                        if (par != null)
                                        {
                                            // The level name comes from the family instance's own
                                            // level; instances without a valid level leave the
                                            // parameter untouched.
                                            if (fi.LevelId != ElementId.InvalidElementId)
                                            {
                                                Level level = doc.GetElement(fi.LevelId) as Level;
                                                if (level != null)
                                                {
                                                    if (level.IsValidObject)
                                                        par.Set(level.Name);
                                                }

                                            }
                                        }

                                    }
                                }
                                else
                                {
                                    // For surfaces, the first parameter id seen is recorded for
                                    // the schedule, and the value comes from the analytical
                                    // space's name rather than from a room.
                                    Parameter par = es.get_Parameter(Aw_Application._guid_analytical_surface_room_parameter);
                                    if (par != null)
                                    {
                                        if (_guid_analytical_surface_room_parameter == ElementId.InvalidElementId)
                                        {
                                            _guid_analytical_surface_room_parameter = par.Id;
                                        }
                                    }

                                    if (par != null)
                                    {
                                        if (es.GetAnalyticalSpace() != null)
                                        {
                                            par.Set(es.GetAnalyticalSpace().SpaceName);
                                        }
                                    }

                                    // The adjacent side follows the same pattern: the id is
                                    // recorded once, and the value is taken from the adjacent
                                    // analytical space when there is one.
                                    par = es.get_Parameter(Aw_Application._guid_analytical_surface_adjacent_room_parameter);
                                    if (par != null)
                                    {
                                        if (_guid_analytical_surface_adjacent_room_parameter == ElementId.InvalidElementId)
                                        {
                                            _guid_analytical_surface_adjacent_room_parameter = par.Id;
                                        }
                                    }
                                    if (par != null)
                                    {
                                        if (es.GetAdjacentAnalyticalSpace() != null)
                                        {
                                            par.Set(es.GetAdjacentAnalyticalSpace().SpaceName);
                                        }
                                    }

                                    //for surface, use the level of its space
                                    par = es.get_Parameter(Aw_Application._guid_analytical_surface_reference_level_parameter);
                                    if (par != null)
                                    {
                                        if (_guid_analytical_surface_reference_level_parameter == ElementId.InvalidElementId)
                                        {
                                            _guid_analytical_surface_reference_level_parameter = par.Id;
                                        }
                                    }
                                    if (par != null)
                                    {
                                        if (es.GetAnalyticalSpace() != null)
                                        {
                                            // The level is read from the surface's space and
                                            // written as its display string, so the surface shows
                                            // the same text as the space.
                                            Parameter level_par = es.GetAnalyticalSpace().get_Parameter(SpaceLevelParameter);
                                            if (level_par != null && level_par.HasValue)
                                            {
                                                par.Set(level_par.AsValueString());
                                            }
                                        }

                                    }

                                }
                            }
                        }
                        catch (Exception e2)
                        {
                            // Any error rolls back all parameter writes and shows the full
                            // exception text; the command still carries on to the schedules.
                            t.RollBack();
                            Aw_Balloon.ShowBalloon("Transaction Failed!", e2.ToString());
                        }
                        finally
                        {
                            if (t.GetStatus() == TransactionStatus.Started)
                            {
                                t.Commit();
                            }
                        }
                    }

                }

                // Both schedules are found by exact name, so a schedule already in the document
                // with one of these names is reused as it is and not rebuilt. These names are also
                // matched against window titles when the layout is arranged.
                string scheudle_name = "3D Solar (Analytical Aperture)";
                string scheudle_name2 = "3D Solar (Analytical Surface)";
                ViewSchedule vs = null;
                ViewSchedule vs2 = null;
                foreach (ViewSchedule v in new FilteredElementCollector(doc).OfClass(typeof(ViewSchedule)))
                {
                    if (v.Name.Equals(scheudle_name))
                    {
                        vs = v;
                    }
                    if (v.Name.Equals(scheudle_name2))
                    {
                        vs2 = v;
                    }
                }


                if (vs == null)
                {
                    ViewFamilyType vft = (from v in new FilteredElementCollector(doc).OfClass(typeof(ViewFamilyType)).Cast<ViewFamilyType>() where v.ViewFamily == ViewFamily.Schedule select v).FirstOrDefault();

                    //a new transaction to handle both creating schedule and setting default properties etc.
                    using (Transaction t = new Transaction(doc, "Design Glazing"))
                    {
                        try
                        {
                            t.Start();
                            // The aperture schedule lists analytical spaces.
                            vs = ViewSchedule.CreateSchedule(doc, new ElementId(BuiltInCategory.OST_AnalyticSpaces));
                            vs.Name = scheudle_name;

                            ScheduleDefinition def = vs.Definition;
                            IList<SchedulableField> list = def.GetSchedulableFields();
                            // First throws when no instance field has the given id, and the catch
                            // then rolls back the whole schedule transaction.
                            SchedulableField number_field = list.Where(sf => sf.FieldType == ScheduleFieldType.Instance && sf.ParameterId == new ElementId(RoomNumberParameter)).First();
                            SchedulableField name_field = list.Where(sf => sf.FieldType == ScheduleFieldType.Instance && sf.ParameterId == new ElementId(RoomNameParameter)).First();
                            SchedulableField adjacent_field = list.Where(sf => sf.FieldType == ScheduleFieldType.Instance && sf.ParameterId == new ElementId(AdjacentRoomParameter)).First();
                            SchedulableField level_field = list.Where(sf => sf.FieldType == ScheduleFieldType.Instance && sf.ParameterId == new ElementId(SpaceLevelParameter)).First();

                            ScheduleField fid = null;
                            if (number_field != null)
                            {
                                if (number_field.IsValidObject)
                                {
                                    fid = def.AddField(number_field);
                                    // The number column is widened by half; for example, a width
                                    // of 1 becomes 1.5.
                                    fid.GridColumnWidth = 1.5 * fid.GridColumnWidth;
                                }
                            }

                            if (name_field != null)
                            {
                                if (name_field.IsValidObject)
                                {
                                    def.AddField(name_field);
                                }
                            }
                            if (adjacent_field != null)
                            {
                                if (adjacent_field.IsValidObject)
                                {
                                    def.AddField(adjacent_field);
                                }
                            }
                            if (level_field != null)
                            {
                                if (level_field.IsValidObject)
                                {
                                    // Level is hidden as a column but used as the first sort and
                                    // group key, with a header and footer for each level; the
                                    // number sort added after it orders rows within each level.
                                    ScheduleField fieldLevel = def.AddField(level_field);
                                    fieldLevel.IsHidden = true;
                                    ScheduleSortGroupField sortField = new ScheduleSortGroupField(fieldLevel.FieldId);
                                    sortField.ShowHeader = true;
                                    sortField.ShowFooter = true;
                                    def.AddSortGroupField(sortField);
                                }
                            }
                            if (fid != null)
                            {
                                if (fid.IsValidObject)
                                {
                                    ScheduleSortGroupField sortField = new ScheduleSortGroupField(fid.FieldId);
                                    def.AddSortGroupField(sortField);
                                }
                            }

                            t.Commit();
                        }
                        catch (Exception e2)
                        {
                            Debug.Print("Transaction Failed! " + e2.Message);
                            Aw_Balloon.ShowBalloon("Transaction Failed!", e2.Message);
                            t.RollBack();
                        }
                    }

                }

                // Activating each view opens it in its own window. The 3D view is activated last
                // so it ends as the active window, which the layout code below takes as the main
                // pane.
                if (vs != null)
                {
                    uidoc.ActiveView = vs;
                }


                if (vs2 == null)
                {
                    ViewFamilyType vft = (from v in new FilteredElementCollector(doc).OfClass(typeof(ViewFamilyType)).Cast<ViewFamilyType>() where v.ViewFamily == ViewFamily.Schedule select v).FirstOrDefault();

                    //a new transaction to handle both creating schedule and setting default properties etc.
                    using (Transaction t = new Transaction(doc, "Design Glazing"))
                    {
                        try
                        {
                            t.Start();
                            // The surface schedule lists analytical surfaces, one row per surface,
                            // with no grand total.
                            vs2 = ViewSchedule.CreateSchedule(doc, new ElementId(BuiltInCategory.OST_AnalyticSurfaces));
                            vs2.Name = scheudle_name2;

                            vs2.Definition.IsItemized = true;
                            vs2.Definition.ShowGrandTotal = false;

                            ScheduleDefinition def = vs2.Definition;
                            // Only instance fields are considered. Room and level columns use the
                            // parameter ids recorded from surfaces and are skipped when no surface
                            // gave one. Area, volume and perimeter must exist, or First throws and
                            // the schedule is rolled back.
                            IEnumerable<SchedulableField> list = def.GetSchedulableFields().Where(sf => sf.FieldType == ScheduleFieldType.Instance);
                            SchedulableField fromroom_field = _guid_analytical_surface_room_parameter == ElementId.InvalidElementId ? null : list.First(sf => sf.ParameterId == _guid_analytical_surface_room_parameter);
                            SchedulableField toroom_field = _guid_analytical_surface_adjacent_room_parameter == ElementId.InvalidElementId ? null : list.First(sf => sf.ParameterId == _guid_analytical_surface_adjacent_room_parameter);
                            SchedulableField level_field = _guid_analytical_surface_reference_level_parameter == ElementId.InvalidElementId ? null : list.First(sf => sf.ParameterId == _guid_analytical_surface_reference_level_parameter);
                            SchedulableField area_field = list.First(sf => sf.ParameterId == new ElementId(AreaParameter));
                            SchedulableField volume_field = list.First(sf => sf.ParameterId == new ElementId(VolumeParameter));
                            SchedulableField perimeter_field = list.First(sf => sf.ParameterId == new ElementId(PerimeterParameter));

                            if (level_field != null)
                            {
                                if (level_field.IsValidObject)
                                {
                                    // Level comes first: it is widened, grouped with a header and
                                    // footer, sorted first and given a filter of the kind set by
                                    // LevelFilterType.
                                    ScheduleField f = def.AddField(level_field);
                                    f.GridColumnWidth = 1.5 * f.GridColumnWidth;
                                    // A trailing " *" is cut from the heading; for example, "Level
                                    // *" has length 7, so Substring(0, 5) gives "Level".
                                    if (f.ColumnHeading.EndsWith(" *"))
                                    {
                                        f.ColumnHeading = f.ColumnHeading.Substring(0, f.ColumnHeading.Length - 2);
                                    }

                                    ScheduleSortGroupField sortField = new ScheduleSortGroupField(f.FieldId);
                                    sortField.ShowHeader = true;
                                    sortField.ShowFooter = true;
                                    def.AddSortGroupField(sortField);
                                    def.AddFilter(new ScheduleFilter(f.FieldId, LevelFilterType));
                                }
                            }
                            if (fromroom_field != null)
                            {
                                if (fromroom_field.IsValidObject)
                                {
                                    ScheduleField f = def.AddField(fromroom_field);
                                    if (f.ColumnHeading.EndsWith(" *"))
                                    {
                                        f.ColumnHeading = f.ColumnHeading.Substring(0, f.ColumnHeading.Length - 2);
                                    }
                                    f.GridColumnWidth = 1.5 * f.GridColumnWidth;

                                    // From room is the second sort and group key within each
                                    // level; area and volume then act as plain sort keys in that
                                    // order.
                                    ScheduleSortGroupField sortField = new ScheduleSortGroupField(f.FieldId);
                                    sortField.ShowHeader = true;
                                    sortField.ShowFooter = true;
                                    def.AddSortGroupField(sortField);
                                }
                            }
                            if (toroom_field != null)
                            {
                                if (toroom_field.IsValidObject)
                                {
                                    ScheduleField f = def.AddField(toroom_field);
                                    if (f.ColumnHeading.EndsWith(" *"))
                                    {
                                        f.ColumnHeading = f.ColumnHeading.Substring(0, f.ColumnHeading.Length - 2);
                                    }
                                    f.GridColumnWidth = 1.5 * f.GridColumnWidth;
                                }
                            }

                            if (area_field != null)
                            {
                                if (area_field.IsValidObject)
                                {
                                    ScheduleField f = def.AddField(area_field);
                                    ScheduleSortGroupField sortField = new ScheduleSortGroupField(f.FieldId);
                                    def.AddSortGroupField(sortField);
                                }
                            }

                            if (volume_field != null)
                            {
                                if (volume_field.IsValidObject)
                                {
                                    ScheduleField f = def.AddField(volume_field);
                                    ScheduleSortGroupField sortField = new ScheduleSortGroupField(f.FieldId);
                                    def.AddSortGroupField(sortField);
                                }
                            }

                            if (perimeter_field != null)
                            {
                                if (perimeter_field.IsValidObject)
                                {
                                    // Perimeter is shown as a column but not sorted on.
                                    def.AddField(perimeter_field);
                                }
                            }

                            t.Commit();
                        }
                        catch (Exception e2)
                        {
                            Debug.Print("Transaction Failed! " + e2.Message);
                            Aw_Balloon.ShowBalloon("Transaction Failed!", e2.Message);
                            t.RollBack();
                        }
                    }

                }

                if (vs2 != null)
                {
                    uidoc.ActiveView = vs2;
                }

                if (v3D != null)
                {
                    uidoc.ActiveView = v3D;
                }

                /***********get the open document windows and arrange them************/
                MFCMDIChildFrameControl[] acts = Autodesk.Windows.ComponentManager.DockablePaneProviderManager.GetActivities();
                // Each document window frame is checked: frames without a LayoutDocument are
                // skipped, the active frame becomes target, and the other docked ones are
                // collected to be moved.
                List<LayoutDocument> active_v = new List<LayoutDocument>();
                LayoutDocument target = new LayoutDocument();
                foreach (MFCMDIChildFrameControl act in acts)
                {
                    LayoutDocument ld = act.DataContext as LayoutDocument;
                    if (ld == null)
                    {
                        continue;
                    }
                    // A floating window that is not active stops the arrangement, and the command
                    // returns Succeeded with the layout unchanged; an active floating window is
                    // only skipped.
                    if (ld.IsFloating)
                    {
                        if (ld.IsActive)
                        {
                            continue;
                        }
                        return Result.Succeeded;
                    }
                    if (!ld.IsActive)
                    {
                        active_v.Add(ld);
                    }
                    else
                    {
                        target = ld;
                    }
                }

                // With no other docked windows there is nothing to arrange.
                if (active_v.Count < 1)
                {
                    return Result.Succeeded;
                }

                // The docking manager is looked up from the frame whose DataContext is target, and
                // the first document pane group in its layout is the one that gets rebuilt.
                DockingManager dm = Autodesk.Windows.ComponentManager.DockablePaneProviderManager.GetDockingManager(acts.FirstOrDefault(c => object.Equals(c.DataContext, target))) as DockingManager;
                LayoutDocumentPaneGroup ldoc_pg = GetLayoutDocumentPaneGroup(dm.Layout);
                if (ldoc_pg == null)
                {
                    return Result.Succeeded;
                }
                // The group is emptied and rebuilt as a horizontal split, with a pane holding
                // target on the left and a vertical group on the right.
                ldoc_pg.Children.Clear();
                LayoutDocumentPane ldoc_p = new LayoutDocumentPane(target);
                LayoutDocumentPaneGroup ldoc_pg_h = new LayoutDocumentPaneGroup();
                // Star widths of 0.7 and 1 - 0.7 = 0.3 give the left pane 70 percent of the width
                // and the right group 30 percent.
                double percent = 0.7;
                ldoc_pg.Orientation = System.Windows.Controls.Orientation.Horizontal;
                ldoc_p.DockWidth = new System.Windows.GridLength(percent, System.Windows.GridUnitType.Star);
                ldoc_pg_h.Orientation = System.Windows.Controls.Orientation.Vertical;
                ldoc_pg_h.DockWidth = new System.Windows.GridLength(1 - percent, System.Windows.GridUnitType.Star);


                foreach (LayoutDocument ld in active_v)
                {
                    // Titles are trimmed and compared with the schedule names. The surface
                    // schedule is appended to the right group, and the aperture schedule is put at
                    // index 0 so it ends on top whichever comes first. Every other window becomes
                    // a tab in the left pane.
                    string title = ld.Title.Trim();
                    if (title == scheudle_name2)
                    {
                        ldoc_pg_h.Children.Add(new LayoutDocumentPane(ld));
                    }
                    else if (title == scheudle_name)
                    {
                        if (ldoc_pg_h.ChildrenCount > 0)
                        {
                            ldoc_pg_h.Children.Insert(0, new LayoutDocumentPane(ld));
                        }
                        else
                        {
                            ldoc_pg_h.Children.Add(new LayoutDocumentPane(ld));
                        }
                    }
                    else
                    {
                        ldoc_p.Children.Add(ld);
                    }
                }
                //at last will refresh the order
                ldoc_pg.Children.Add(ldoc_p);
                // The left pane is added before the right group so it sits on the left. Its first
                // tab is target, given in the pane's constructor, and selecting it keeps the 3D
                // view in front.
                ldoc_p.Children.FirstOrDefault().IsSelected = true;
                ldoc_pg.Children.Add(ldoc_pg_h);

                return Result.Succeeded;
            }
            catch (Exception e)
            {
                // Any exception not handled above ends up here; its full text goes into message,
                // which Revit shows to the user together with the Failed result.
                message = e.ToString();
                Debug.Print("Failed. " + e.Message);
                return Result.Failed;
            }
        }
    }

}
