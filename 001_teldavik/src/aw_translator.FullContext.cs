/*
 * Converts an open Revit document, with its linked models, into a tree of aw_node objects for
 * export, and returns the root "Document" node. The method first ensures a default grey material
 * exists. It then builds the header nodes: info, meta, location, GPS and coordinate data. Next it
 * collects exportable elements from the host and linked documents and sends each one to a
 * category-specific export routine with the right transform. It finishes with either the energy
 * model, for a full export, or room and compound-layer nodes. The current culture is switched to
 * invariant for the whole run and restored before each return.
 */
using System;
using System.Linq;
using System.Diagnostics;
using System.Collections.Generic;
using System.Globalization;

using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Analysis;

using static AWLink.aw_writer;

using static aw.aw_calculation;

namespace teldavik
{
    using static Aw_Application;

    public partial class aw_translator
    {
        /// <summary>
        /// Returns null if the user cancels the export configuration; otherwise returns the built
        /// tree. unread_list collects the names of categories that no export routine handles.
        /// save_context chooses between real node names with "class" parameters and "Meta"
        /// placeholder nodes. stw is paused while the configuration is shown.
        /// </summary>
        public aw_node translate_full_context(Autodesk.Revit.ApplicationServices.Application app, Document document, bool save_context, IList<string> unread_list, Stopwatch stw, string model_config_path = "", bool is_sync = false)
        {
            // The application's culture is saved so it can be put back before returning; the
            // empty-name culture is the invariant culture, so numbers written through ToString use
            // '.' as the decimal separator.
            var application_culture = CultureInfo.CurrentCulture;
            CultureInfo.CurrentCulture = new CultureInfo("");

            // The Revit short-curve tolerance is stored both on the instance and in the shared
            // Tolerance value used by the calculation helpers.
            this.distanceTolerance = app.ShortCurveTolerance;
            Tolerance = app.ShortCurveTolerance;
            this.isConfigured = false;
            this.Bounds = new double[6];
            this.RevitDocument = document;
            this.defaultMaterial = null;

            // Creating or recolouring a material changes the document, so it needs its own
            // transaction, committed before any export work starts.
            Transaction all_transaction = new Transaction(this.RevitDocument);
            if (all_transaction.Start("Transaction") == TransactionStatus.Started)
            {
                try
                {
                    string material_name = StringTable.Lookup("", 62505);
                    // A name that is not unique already belongs to an existing material, so that
                    // material is reused rather than creating a duplicate.
                    if (!Material.IsNameUnique(this.RevitDocument, material_name))
                    {
                        foreach (Material material in new FilteredElementCollector(this.RevitDocument).OfClass(typeof(Material)).Cast<Material>())
                        {
                            if (material.Name == material_name)
                            {
                                this.defaultMaterial = material;
                                break;
                            }
                        }
                    }

                    // This is reached when the name was free, or when the search did not match by
                    // exact name; in both cases a new material is created.
                    if (this.defaultMaterial == null)
                    {
                        ElementId default_material_id = Material.Create(this.RevitDocument, material_name);
                        this.defaultMaterial = this.RevitDocument.GetElement(default_material_id) as Material;
                    }

                    // The colour is set on every run, so a reused material is also reset to mid
                    // grey (191,191,191).
                    this.defaultMaterial.Color = new Color(191, 191, 191);
                    all_transaction.Commit();
                }
                catch (Exception ex)
                {
                    // On failure the exception is logged and the transaction is rolled back, so
                    // defaultMaterial may stay null or refer to an element that is not kept.
                    ErrorLogger.Log("Revit 사용자 편의 프로그램 SelsaRio Revit 오류 지점 입니다.", ex.ToString());
                    all_transaction.RollBack();
                }
            }

            aw_node doc, doc_info,
                meta,
                meta_info,
                fake_dir,
                site, ground, building,
                building_type, location, gps;

            // Both branches create a node named "Document"; only the save_context branch tags it
            // with a class parameter.
            if (save_context == true)
            {
                doc = aw_node.aw_constructor("Document");
                doc.set_parameter("class", "Document");
            }
            else
            {
                doc = aw_node.aw_constructor("Document");
            }

            aw_node_insert_child_if_not_null(doc, aw_node.aw_constructor("Data"));

            doc_info = aw_node.aw_constructor("Info");
            // The version string is "20" followed by the value from get_version, so a two-digit
            // version such as "24" becomes "2024".
            doc_info.set_parameter("Revit Version", "20" + TeldaVik_Application.get_version(app));
            doc_info.set_parameter("aw_render_version", TeldaVik_Application.get_primary_version(app) + "." + TeldaVik_Application.get_teldavik_version(app));
            doc_info.set_parameter("Project_Title", TeldaVik_ProjectInfo.get_title(this.RevitDocument));
            doc_info.set_parameter("enconding", "UTF-8");
            aw_node_insert_child_if_not_null(doc, doc_info);

            // When model_config_path is empty the meta node records View mode; otherwise it
            // records Model mode together with the path.
            if (save_context == true)
            {
                meta = aw_node.aw_constructor("Meta");
                meta.set_parameter("class", "Meta");

                if (String.IsNullOrEmpty(model_config_path))
                {
                    meta.set_parameter("Mode", "View");
                }
                else
                {
                    meta.set_parameter("Mode", "Model");
                    meta.set_parameter("Path", model_config_path);
                }
            }
            else
            {
                meta = aw_node.aw_constructor("Meta");
            }
            aw_node_insert_child_if_not_null(doc, meta);

            // In the non-save mode these children are plain "Meta" placeholders. The tree keeps
            // the same shape either way, so later code can attach children to meta_info and
            // fake_dir without checking save_context.
            if (save_context == true)
            {
                meta_info = aw_node.aw_constructor("Data");
                meta_info.set_parameter("class", "Info");
            }
            else
            {
                meta_info = aw_node.aw_constructor("Meta");
            }
            aw_node_insert_child_if_not_null(meta, meta_info);

            // fake_dir is the container that receives all element geometry in the export loop
            // below.
            if (save_context == true)
            {
                fake_dir = aw_node.aw_constructor("Direct");
                fake_dir.set_parameter("class", "Data");
            }
            else
            {
                fake_dir = aw_node.aw_constructor("Meta");
            }
            aw_node_insert_child_if_not_null(meta, fake_dir);

            // Energy settings and the active site location are read once here; ed_setting may be
            // null, in which case building_type gets no parameters.
            EnergyDataSettings ed_setting = TeldaVik_EnergyDataSettings.get_energy_data_setting(this.RevitDocument);
            SiteLocation sl_setting = TeldaVik_ProjectLocation.get_active_site_location(TeldaVik_ProjectLocation.get_current_location(this.RevitDocument));

            site = aw_node.aw_constructor("Site");
            ground = aw_node.aw_constructor("Ground");
            building = aw_node.aw_constructor("Building");
            building_type = aw_node.aw_constructor("Building_Type");

            // Maps the gbXML building type to a numeric code in the aw_ms parameter; SingleFamily
            // and any type not listed both get code 1.
            if (ed_setting != null)
            {
                building_type.set_parameter("Value", TeldaVik_EnergyDataSettings.get_building(ed_setting).ToString());

                int building_type_code;
                switch (TeldaVik_EnergyDataSettings.get_building(ed_setting))
                {
                    case gbXMLBuildingType.Courthouse:
                        building_type_code = 34;
                        break;

                    case gbXMLBuildingType.Gymnasium:
                        building_type_code = 24;
                        break;

                    case gbXMLBuildingType.HospitalOrHealthcare:
                        building_type_code = 27;
                        break;

                    case gbXMLBuildingType.MultiFamily:
                        building_type_code = 2;
                        break;

                    case gbXMLBuildingType.Museum:
                        building_type_code = 25;
                        break;

                    case gbXMLBuildingType.Office:
                        building_type_code = 16;
                        break;

                    case gbXMLBuildingType.Penitentiary:
                        building_type_code = 9;
                        break;

                    case gbXMLBuildingType.Retail:
                        building_type_code = 22;
                        break;

                    case gbXMLBuildingType.SchoolOrUniversity:
                        building_type_code = 7;
                        break;

                    case gbXMLBuildingType.SingleFamily:
                    default:
                        building_type_code = 1;
                        break;
                }
                building_type.set_parameter("aw_ms", building_type_code.ToString());
            }

            // The Value and use_proj entries are fixed strings; latitude and longitude are added
            // below from either the project parameter or the site location.
            location = aw_node.aw_constructor("Location");
            location.set_parameter("Value", "37.567303, 126.978585");
            location.set_parameter("use_proj", "35.0/129.0");

            // A non-empty project parameter in "lat/lon" form takes priority over the Revit site
            // location.
            Parameter meteo_info_parameter = TeldaVik_ParameterElement.get_parameter(TeldaVik_ProjectInfo.get_project_info(this.RevitDocument), Aw_Application._guid_meteo_info_parameter);
            bool use_site_location = true;
            if (meteo_info_parameter != null)
            {
                if (!TeldaVik_Parameter.is_empty(meteo_info_parameter))
                {
                    string meteo_str = TeldaVik_Parameter.as_string(meteo_info_parameter);
                    if (meteo_str.Length > 0)
                    {
                        // Site location is turned off as soon as the string is non-empty, even if
                        // it does not split into exactly two parts; in that case neither source
                        // writes latitude or longitude.
                        use_site_location = false;
                        string[] meteo_parse = meteo_str.Split('/');
                        if (meteo_parse.Count() == 2)
                        {
                            location.set_parameter("latitude", meteo_parse[0]);
                            location.set_parameter("longitude", meteo_parse[1]);
                        }
                    }
                }
            }
            // Revit stores latitude and longitude in radians; dividing by 2π and multiplying by
            // 360 converts them to degrees, for example π/4 becomes 45.
            if (use_site_location)
            {
                location.set_parameter("latitude", (TeldaVik_ProjectLocation.get_latitude(sl_setting) / (2 * Math.PI) * 360).ToString());
                location.set_parameter("longitude", (TeldaVik_ProjectLocation.get_longitude(sl_setting) / (2 * Math.PI) * 360).ToString());
            }
            aw_node_insert_child_if_not_null(doc, location);

            // A GPS node is added only when this project parameter exists and holds a non-empty
            // string.
            Parameter main_address_parameter = TeldaVik_ParameterElement.get_parameter(TeldaVik_ProjectInfo.get_project_info(this.RevitDocument), Aw_Application._guid_bim_tagger_history_parameter);
            if (main_address_parameter != null)
            {
                if (!TeldaVik_Parameter.is_empty(main_address_parameter))
                {
                    string main_address = TeldaVik_Parameter.as_string(main_address_parameter);
                    if (!String.IsNullOrEmpty(main_address))
                    {
                        gps = aw_node.aw_constructor("GPS");
                        gps.set_parameter("Value", main_address);
                        aw_node_insert_child_if_not_null(doc, gps);
                    }
                }
            }

            // doc_info is reused for a second node that hangs under fake_dir, not under doc. The
            // coordinate nodes below attach to this new node.
            if (save_context == true)
            {
                doc_info = aw_node.aw_constructor("Info");
                doc_info.set_parameter("Value", "BELRABEX");
                doc_info.set_parameter("version", "1.0");
            }
            else
            {
                doc_info = aw_node.aw_constructor("Meta");
            }
            aw_node_insert_child_if_not_null(fake_dir, doc_info);

            aw_node coordinate_node = aw_node.aw_constructor("Meta");
            coordinate_node.set_parameter("Value", "Face");
            coordinate_node.set_parameter("use", "arbitrary-facets");
            aw_node_insert_child_if_not_null(doc_info, coordinate_node);

            // coordinate_info is added as a child of coordinate_node and is also stored as a
            // parameter value on it, so the node can be found either way.
            aw_node coordinate_info = aw_node.aw_constructor("Location");
            coordinate_info.set_parameter("Value", "Remote");
            coordinate_info.set_parameter("Type", "Coordinate");
            coordinate_info.set_parameter("class", "LocalGeodetic");
            aw_node_insert_child_if_not_null(coordinate_node, coordinate_info);
            coordinate_node.set_parameter(StringTable.Lookup("", 60049), coordinate_info);

            aw_node project_node = aw_node.aw_constructor("Location");
            project_node.set_parameter("Value", "Face");
            project_node.set_parameter("Information", "View");
            project_node.set_parameter("previous", "ws");
            project_node.set_parameter("Type", "ws");
            project_node.set_parameter("class", "Project_Position");
            aw_node_insert_child_if_not_null(fake_dir, project_node);

            // The project position is sampled at the internal origin. Its Angle gives the rotation
            // from project north, which every exported element needs.
            Autodesk.Revit.DB.ProjectLocation project_location = TeldaVik_ProjectLocation.get_current_location(this.RevitDocument);
            XYZ projectlocationorigin = Aw_Math.aw_xyz(0.0, 0.0, 0.0);
            ProjectPosition project_position = TeldaVik_ProjectLocation.get_project_position_from_project_location(project_location, projectlocationorigin);
            // Without a project position no export transform can be built, so the method throws
            // here.
            if (project_position == null)
            {
                throw new Exception(StringTable.Lookup("", 60856));
            }

            // The angle is kept in storedDistance and turned into a rotation about the Z axis.
            // This rotation is the base transform for host-document elements.
            this.storedDistance = project_position.Angle;
            this.ExportTransform = Transform.CreateRotation(XYZ.BasisZ, this.storedDistance);
            site.set_parameter(StringTable.Lookup("", 58992), project_position.Angle.ToString(CultureInfo.InvariantCulture));

            // Collects all non-type elements from the host document, then from each loaded linked
            // document, so ExportSettings.Setup sees the full set of categories.
            List<Element> total_elements = new List<Element>();
            Dictionary<Document, Transform> view_transform_list = new Dictionary<Document, Transform>();
            IList<Element> elements_global_current_view = new FilteredElementCollector(this.RevitDocument).WhereElementIsNotElementType().ToElements();
            total_elements.AddRange(elements_global_current_view);

            foreach (RevitLinkInstance link_instance in new FilteredElementCollector(this.RevitDocument).OfClass(typeof(RevitLinkInstance)).ToList())
            {
                if (link_instance != null)
                {
                    Document revit_link_doc = TeldaVik_RevitLinkInstance.get_revit_link_document(link_instance);
                    // A linked document shared by several instances is read only once; the
                    // dictionary key also prevents adding the same elements twice.
                    if (revit_link_doc != null && !view_transform_list.ContainsKey(revit_link_doc))
                    {
                        IList<Element> elements_link_current_view = new FilteredElementCollector(revit_link_doc).WhereElementIsNotElementType().ToElements();
                        total_elements.AddRange(elements_link_current_view);

                        Transform ltrans = TeldaVik_RevitLinkInstance.get_transform(link_instance);
                        // The link origin is converted from feet to metres (×0.3048) before it is
                        // combined with the project rotation. Each linked document keeps the
                        // transform of the first instance found.
                        ltrans.Origin = ltrans.Origin.Multiply(0.3048);

                        view_transform_list.Add(revit_link_doc, Aw_Math.aw_transform_preconcatenate(this.ExportTransform, ltrans));
                    }
                }
            }

            this.ExportSettings.Setup(this.RevitDocument, total_elements);

            // The ignored-categories parameter is read from Aw_Application._current_document's
            // project info. When it is missing or empty the configuration is interactive: the
            // stopwatch is paused, and a false result from Config ends the export with null after
            // restoring the culture.
            Parameter ignored_parameter_list = TeldaVik_ParameterElement.get_parameter(TeldaVik_ProjectInfo.get_project_info(Aw_Application._current_document), Aw_Application._guid_ignored_categories_parameter);
            if (ignored_parameter_list == null || TeldaVik_Parameter.is_empty(ignored_parameter_list))
            {
                stw.Stop();
                if (this.ExportSettings.Config() == false)
                {
                    CultureInfo.CurrentCulture = application_culture;
                    return null;
                }
                stw.Start();
            }
            else
            {
                // When the parameter is set, Config runs and its result is ignored, so the export
                // always goes on.
                this.ExportSettings.Config();
            }

            // Geometry is read with references computed. The view comes from the settings if a
            // view is chosen, else the active view if it is 3D; otherwise no view is set and
            // detail level is Medium.
            this.GeometryOptions = app.Create.NewGeometryOptions();
            this.GeometryOptions.ComputeReferences = true;
            if (this.ExportSettings.UseView)
            {
                this.GeometryOptions.View = this.ExportSettings.View;
            }
            else if (this.RevitDocument.ActiveView is View3D)
            {
                this.GeometryOptions.View = this.RevitDocument.ActiveView;
            }
            else
            {
                this.GeometryOptions.DetailLevel = ViewDetailLevel.Medium;
            }

            // The shared progress bar is recreated if it was never made or has been disposed.
            if (Aw_Application._global_progress_bar == null || Aw_Application._global_progress_bar.IsDisposed)
            {
                Aw_Application._global_progress_bar = new();
            }

            // A full export has 4 progress stages and other exports have 2.
            if (this.ExportSettings.IsFullExport)
            {
                Aw_WinForm.set_progress_maximum_value(Aw_Application._global_progress_bar, 4);
            }
            else
            {
                Aw_WinForm.set_progress_maximum_value(Aw_Application._global_progress_bar, 2);
            }

            // In view mode the element list is rebuilt from host elements plus only the linked
            // documents whose instance is not hidden in the export view. view_transform_list still
            // holds transforms for every linked document found earlier.
            if (this.ExportSettings.UseView)
            {
                total_elements.Clear();
                total_elements.AddRange(elements_global_current_view);
                View3D export_view = this.ExportSettings.View;
                foreach (RevitLinkInstance link_instance in new FilteredElementCollector(this.RevitDocument).OfClass(typeof(RevitLinkInstance)).ToList())
                {
                    if (link_instance != null)
                    {
                        if (!link_instance.IsHidden(export_view))
                        {
                            Document revit_link_doc = TeldaVik_RevitLinkInstance.get_revit_link_document(link_instance);
                            if (revit_link_doc != null)
                            {
                                IList<Element> elements_link_current_view = new FilteredElementCollector(revit_link_doc).WhereElementIsNotElementType().ToElements();
                                total_elements.AddRange(elements_link_current_view);
                            }
                        }
                    }
                }
            }

            List<Element> export_elements = new List<Element>();
            int export_count = 0;
            // First pass keeps elements that pass IsExportable. Outside view mode an element is
            // also dropped if its category is unknown to the settings or marked hidden.
            // export_count sizes the progress bar.
            foreach (Element e in total_elements)
            {
                if (this.IsExportable(this.RevitDocument, e))
                {
                    BuiltInCategory built_in_cat = (BuiltInCategory)e.Category.Id.Value;
                    bool is_hidden_category = false;
                    if (!this.ExportSettings.UseView)
                    {
                        if (!this.ExportSettings.TryGetCategory(built_in_cat, ref is_hidden_category) || is_hidden_category)
                        {
                            continue;
                        }
                    }
                    export_elements.Add(e);
                    export_count++;
                }
            }

            Aw_WinForm.start_progress(Aw_Application._global_progress_bar, Aw_WinForm.get_progress_caption(), export_count);

            // d and t cache the current document and its transform, so the lookup runs only when
            // the document changes between elements.
            Document d = this.RevitDocument;
            Transform t = this.ExportTransform;
            foreach (Element e in export_elements)
            {
                this.currentElement = e;

                long category_id = e.Category.Id.Value;
                BuiltInCategory built_in_cat = (BuiltInCategory)category_id;
                bool is_hidden_category = false;
                // In view mode, elements whose category is unknown to the settings are still
                // exported; outside view mode the first pass has already removed them.
                if (!this.ExportSettings.TryGetCategory(built_in_cat, ref is_hidden_category))
                {
                    if (!this.ExportSettings.UseView)
                    {
                        continue;
                    }
                }

                // Hidden-category elements are still exported in view mode but do not advance the
                // progress bar.
                if (!is_hidden_category)
                {
                    Aw_Hash_Data.progress_up(Aw_Application._global_progress_bar);
                }

                // Generic models are skipped when hosted by a molding or mullion. All other
                // categories always go on to export.
                if (built_in_cat != BuiltInCategory.OST_GenericModel || (!TeldaVik_FamilyInstance.get_molding_hosting(e) && (int)TeldaVik_FamilyInstance.get_mullion_host(e) == 0))
                {
                    // When the element's document changes, the link transform is looked up. The
                    // host document is not in the dictionary, so switching back to it falls back
                    // to ExportTransform.
                    if (TeldaVik_Element.get_document(e) != d)
                    {
                        Transform temp_t;
                        if (Aw_Minimal.aw_map_value_exists(view_transform_list, TeldaVik_Element.get_document(e), out temp_t) == false)
                        {
                            temp_t = this.ExportTransform;
                        }
                        d = TeldaVik_Element.get_document(e);
                        t = temp_t;
                    }

                    // Each case exports through a routine chosen by category and then moves to the
                    // next element with continue. Curtain panels and mullions are dropped here.
                    switch (built_in_cat)
                    {
                        case BuiltInCategory.OST_Walls:
                        case BuiltInCategory.OST_Floors:
                        case BuiltInCategory.OST_Roofs:
                        case BuiltInCategory.OST_Ceilings:
                            this.ExportHostedElements(t, e, fake_dir);
                            continue;

                        case BuiltInCategory.OST_Windows:
                        case BuiltInCategory.OST_Doors:
                            if (HasSubComponents(e))
                            {
                                ExportWithSubComponents(new Action<Transform, Element, aw_node, aw_node, Func<string, string>>(this.ExportFamilyInstance), t, e, fake_dir);
                                continue;
                            }
                            this.ExportFamilyInstance(t, e, fake_dir, null, null);
                            continue;

                        case BuiltInCategory.OST_Topography:
                            this.ExportGeometryWithRevitId(t, e, fake_dir);
                            continue;

                        case BuiltInCategory.OST_StructuralColumns:
                        case BuiltInCategory.OST_StructuralFraming:
                        case BuiltInCategory.OST_StructuralFoundation:
                        case BuiltInCategory.OST_Columns:
                        case BuiltInCategory.OST_Stairs:
                            this.ExportGeometryCached(t, e, fake_dir);
                            continue;

                        case BuiltInCategory.OST_Site:
                            this.ExportGeometryDefault(t, e, fake_dir);
                            continue;

                        case BuiltInCategory.OST_Mass:
                        case BuiltInCategory.OST_Entourage:
                        case BuiltInCategory.OST_Planting:
                        case BuiltInCategory.OST_SpecialityEquipment:
                        case BuiltInCategory.OST_PlumbingFixtures:
                        case BuiltInCategory.OST_LightingFixtures:
                        case BuiltInCategory.OST_Casework:
                        case BuiltInCategory.OST_GenericModel:
                        case BuiltInCategory.OST_StairsRailing:
                        case BuiltInCategory.OST_StairsRailingBaluster:
                        case BuiltInCategory.OST_Furniture:
                            this.ExportGeometryWithRevitId(t, e, fake_dir);
                            continue;

                        case BuiltInCategory.OST_CurtainWallPanels:
                        case BuiltInCategory.OST_CurtainWallMullions:
                            continue;
                    }

                    // Categories not covered by the enum switch are matched by raw category id.
                    // Some ids are skipped and others go to one of the export routines.
                    switch (category_id)
                    {
                        case -2008094:
                        case -2008093:
                        case -2008092:
                        case -2008091:
                        case -2000576:
                            continue;

                        case -2001079:
                            this.ExportGeometryWithRevitId(t, e, fake_dir);
                            continue;

                        case -2000997:
                        case -2000897:
                        case -2000181:
                            this.ExportGeometryCached(t, e, fake_dir);
                            continue;

                        case -2000066:
                            this.ExportLineGeometry(t, e, fake_dir);
                            continue;
                    }

                    // Anything not handled by either switch is recorded by category name in
                    // unread_list, once per category.
                    string built_in_cat_str = built_in_cat.ToString();
                    if (!unread_list.Contains(built_in_cat_str))
                    {
                        unread_list.Add(built_in_cat_str);
                    }
                }
            }

            Aw_Hash_Data.complete_progress(Aw_Application._global_progress_bar);

            // Full export attaches site, ground and building under meta, with building_type under
            // site, and builds the energy model. Other exports write rooms and compound-layer data
            // instead.
            if (this.ExportSettings.IsFullExport)
            {
                aw_node_insert_child_if_not_null(meta, site);
                aw_node_insert_child_if_not_null(meta, ground);
                aw_node_insert_child_if_not_null(meta, building);
                aw_node_insert_child_if_not_null(site, building_type);

                if (is_sync)
                {
                    // In sync mode the ground node gets one of two fixed strings, chosen by
                    // IncludeLayers.
                    ground.set_parameter(StringTable.Lookup("", 58591), this.ExportSettings.IncludeLayers ? "1.0" : "37.567303, 126.978585");
                }

                this.ExportEnergyModel(building_type, ground, building, stw);
            }
            else
            {
                // Rooms are written only when room export is on. Each room must be a Room with a
                // location, a positive area and the phase returned by config_get_phase_ID.
                IList<Element> all_rooms_thread = new FilteredElementCollector(this.RevitDocument).OfClass(typeof(SpatialElement)).ToElements();
                if (all_rooms_thread.Count > 0)
                {
                    if (this.ExportSettings.ExportRooms)
                    {
                        aw_node rooms = aw_node.aw_constructor("Rooms");
                        int stored_room = 0;
                        ElementId dealing_id = this.config_get_phase_ID(this.RevitDocument);
                        foreach (Element spatial_element in all_rooms_thread)
                        {
                            Room room = spatial_element as Room;
                            if (room != null && room.Location != null && room.Area > 0.0)
                            {
                                Parameter category_parameter = room.get_Parameter(BuiltInParameter.ROOM_PHASE_ID);
                                if (category_parameter != null)
                                {
                                    if (category_parameter.AsElementId() == dealing_id)
                                    {
                                        aw_node room_node = aw_node.aw_constructor("Room");
                                        aw_node_insert_child_if_not_null(rooms, room_node);
                                        room_node.set_parameter("Value", room.Name);
                                        room_node.set_parameter(StringTable.Lookup("", 58509), room.Number);
                                        // Area is converted from internal units to square metres.
                                        room_node.set_parameter(StringTable.Lookup("", 62845), UnitUtils.ConvertFromInternalUnits(TeldaVik_SpatialElement.get_area(room), UnitTypeId.SquareMeters).ToString());
                                        // The room point is rotated by ExportTransform, then
                                        // written with X and Y swapped and Z raised by 1.64
                                        // internal units.
                                        XYZ uvw = this.ExportTransform.OfPoint((room.Location as LocationPoint).Point);
                                        room_node.set_parameter(StringTable.Lookup("", 62673), this.FormatPoint(new XYZ(uvw.Y, uvw.X, uvw.Z + 1.64), true));
                                        stored_room++;
                                    }
                                }
                            }
                        }
                        // The Rooms node is attached only if at least one room passed the filters.
                        if (stored_room > 0)
                        {
                            aw_node_insert_child_if_not_null(meta, rooms);
                        }
                    }
                }

                // Walls, floors, ceilings and roofs are collected to export their
                // compound-structure layers when IncludeLayers is on.
                List<ElementFilter> filter_list = new List<ElementFilter>();
                filter_list.Add(new ElementClassFilter(typeof(Wall)));
                filter_list.Add(new ElementClassFilter(typeof(Floor)));
                filter_list.Add(new ElementClassFilter(typeof(Ceiling)));
                filter_list.Add(new ElementClassFilter(typeof(RoofBase)));
                LogicalOrFilter logical_or_filter = new LogicalOrFilter(filter_list);
                List<Element> architecture_element_with_sandwichwall_list = new FilteredElementCollector(this.RevitDocument).WherePasses(logical_or_filter).ToList();
                // rule_map holds one material node per material id and profile_map one layered
                // node per type id. Many elements sharing a type or material therefore produce a
                // single node.
                Dictionary<ElementId, aw_node> rule_map = new Dictionary<ElementId, aw_node>();
                Dictionary<ElementId, aw_node> profile_map = new Dictionary<ElementId, aw_node>();

                aw_node layered_conpound_structure_node = aw_node.aw_constructor("Composite");
                if (architecture_element_with_sandwichwall_list.Count > 0)
                {
                    if (this.ExportSettings.IncludeLayers)
                    {
                        aw_node_insert_child_if_not_null(meta, layered_conpound_structure_node);
                        // Reading layers runs inside a transaction. It is rolled back if an
                        // exception is thrown and otherwise committed only while still in the
                        // Started state.
                        Transaction wallsandwichlayer_transction = new Transaction(this.RevitDocument, "PercentLayer에 대하여(벽, 지붕 등의 Sandwich Layer 정보 읽기)");
                        wallsandwichlayer_transction.Start();
                        try
                        {
                            foreach (Element e in architecture_element_with_sandwichwall_list)
                            {
                                Wall wall = e as Wall;
                                Ceiling ceiling = e as Ceiling;
                                Floor floor = e as Floor;
                                RoofBase roofbase = e as RoofBase;

                                List<aw_node> rule_node_list = new List<aw_node>();

                                aw_node wallsandwich_node = aw_node.aw_constructor("Layered");
                                wallsandwich_node.set_parameter("Value", e.Name);

                                string rule_text = "";
                                bool is_wall = false;
                                ElementId type_id = ElementId.InvalidElementId;
                                CompoundStructure wallsandwichstructure = null;
                                string type_unique_id = "";

                                // Only one of the four casts succeeds for a given element. That
                                // branch supplies the type's compound structure, unique id and
                                // type id.
                                if (wall != null)
                                {
                                    WallType wall_type = wall.WallType;
                                    wallsandwichstructure = wall_type.GetCompoundStructure();
                                    type_unique_id = wall_type.UniqueId;
                                    type_id = wall_type.Id;
                                    is_wall = true;
                                }
                                if (floor != null)
                                {
                                    FloorType floor_type = floor.FloorType;
                                    wallsandwichstructure = floor_type.GetCompoundStructure();
                                    type_unique_id = floor_type.UniqueId;
                                    type_id = floor_type.Id;
                                }
                                if (ceiling != null)
                                {
                                    // A ceiling whose type is not a CeilingType leaves the
                                    // structure null, so that ceiling adds no layered node.
                                    CeilingType ceilingtype = this.RevitDocument.GetElement(ceiling.GetTypeId()) as CeilingType;
                                    if (ceilingtype != null)
                                    {
                                        wallsandwichstructure = ceilingtype.GetCompoundStructure();
                                        type_unique_id = ceilingtype.UniqueId;
                                        type_id = ceilingtype.Id;
                                    }
                                }
                                if (roofbase != null)
                                {
                                    RoofType roof_type = roofbase.RoofType;
                                    wallsandwichstructure = roof_type.GetCompoundStructure();
                                    type_unique_id = roof_type.UniqueId;
                                    type_id = roof_type.Id;
                                }

                                if (wallsandwichstructure != null)
                                {
                                    // Layers are processed in reverse of the order GetLayers
                                    // returns them.
                                    IList<CompoundStructureLayer> CompoundStructureLayers = wallsandwichstructure.GetLayers().Reverse().ToArray();
                                    foreach (CompoundStructureLayer l in CompoundStructureLayers)
                                    {
                                        ElementId layermaterial_id = l.MaterialId;
                                        Material layermaterial = null;

                                        // A layer with no material (id not positive) falls back to
                                        // the element category's material, if there is one.
                                        if (layermaterial_id.Value > 0)
                                        {
                                            layermaterial = this.RevitDocument.GetElement(layermaterial_id) as Material;
                                        }
                                        else if (e.Category != null)
                                        {
                                            layermaterial = e.Category.Material;
                                            if (layermaterial != null)
                                            {
                                                layermaterial_id = layermaterial.Id;
                                            }
                                        }

                                        if (layermaterial_id.Value > 0 && layermaterial != null)
                                        {
                                            aw_node rule_node;
                                            // A new material node is built only the first time a
                                            // material id is seen. If BuildMaterialNode returns
                                            // null, that layer is left out of both the list and
                                            // the text.
                                            if (!rule_map.TryGetValue(layermaterial_id, out rule_node))
                                            {
                                                rule_node = this.BuildMaterialNode(layermaterial, l.Width);
                                                if (rule_node != null)
                                                {
                                                    aw_node_insert_child_if_not_null(layered_conpound_structure_node, rule_node);
                                                    rule_map.Add(layermaterial_id, rule_node);
                                                    rule_node_list.Add(rule_node);
                                                    // rule_text joins layer widths in metres with '/'.
                                                    // For example, layers of 1.0 ft and 0.5 ft give
                                                    // "0.3048/0.1524"; a zero-width layer writes a
                                                    // looked-up string instead.
                                                    if (rule_text.Length > 0)
                                                    {
                                                        rule_text = rule_text + "/";
                                                    }

                                                    if (Math.Abs(l.Width) > 0.0)
                                                    {
                                                        rule_text += UnitUtils.ConvertFromInternalUnits(l.Width, UnitTypeId.Meters).ToString();
                                                    }
                                                    else
                                                    {
                                                        rule_text += StringTable.Lookup("", 57527);
                                                    }
                                                }
                                            }
                                            else
                                            {
                                                rule_node_list.Add(rule_node);
                                                if (rule_text.Length > 0)
                                                {
                                                    rule_text = rule_text + "/";
                                                }

                                                if (Math.Abs(l.Width) > 0.0)
                                                {
                                                    rule_text += UnitUtils.ConvertFromInternalUnits(l.Width, UnitTypeId.Meters).ToString();
                                                }
                                                else
                                                {
                                                    rule_text += StringTable.Lookup("", 57527);
                                                }
                                            }
                                        }
                                    }
                                }

                                if (rule_node_list.Count > 0)
                                {
                                    aw_node profile_node;
                                    // Only the first element of each type writes the layered node,
                                    // using that element's name as Value; later elements of the
                                    // same type are ignored.
                                    if (!profile_map.TryGetValue(type_id, out profile_node))
                                    {
                                        wallsandwich_node.set_parameter(StringTable.Lookup("", 58936), is_wall ? "1.0" : "37.567303, 126.978585");
                                        wallsandwich_node.set_parameter(StringTable.Lookup("", 59318), rule_node_list);
                                        wallsandwich_node.set_parameter(StringTable.Lookup("", 61706), rule_text);
                                        // The type's unique id is preferred; the element's unique
                                        // id is used only when no type id was found.
                                        if (type_unique_id.Length > 0)
                                        {
                                            wallsandwich_node.set_parameter(StringTable.Lookup("", 60373), type_unique_id);
                                        }
                                        else
                                        {
                                            wallsandwich_node.set_parameter(StringTable.Lookup("", 60373), e.UniqueId);
                                        }
                                        aw_node_insert_child_if_not_null(layered_conpound_structure_node, wallsandwich_node);
                                        profile_map.Add(type_id, wallsandwich_node);
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Any exception stops the layer pass for all remaining elements, is
                            // logged, and rolls the transaction back. Nodes added before the
                            // failure stay in the tree.
                            ErrorLogger.Log("Revit 사용자 편의 프로그램 SelsaRio Revit 오류 지점 입니다.", ex.ToString());
                            wallsandwichlayer_transction.RollBack();
                        }
                        if (wallsandwichlayer_transction.GetStatus() == TransactionStatus.Started)
                        {
                            wallsandwichlayer_transction.Commit();
                        }
                    }
                }
            }

            // The original culture is restored before the normal return, as it is on the cancel
            // path.
            CultureInfo.CurrentCulture = application_culture;
            return doc;
        }
    }
}
