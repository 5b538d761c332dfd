/*
 * Copies values held by AW_transfer_class into Revit element parameters: heating and lighting
 * values on rooms, type comments on the elements behind energy-analysis surfaces, and eleven
 * composition values on each window. UpdateRoomsParameters works on rooms or on MEP spaces,
 * depending on the export category in the document's energy settings. For spaces, it looks each
 * value up by the space's UniqueId but writes it onto the room that contains the space.
 * UpdateWallParameters and UpdateOpeningParams each open their own transaction on
 * _current_document, and any exception rolls back every write. UpdateRoomsParameters opens no
 * transaction, so its parameter writes rely on one the caller has started.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.UI;

namespace teldavik
{
    public partial class Aw_Application : IExternalApplication
    {
        #region TeldaVik methods...

        /// <summary>
        /// Writes a parameter only when two things hold: GetProperty returns true for that key and
        /// this element, and the element carries the shared parameter with that GUID. If the export
        /// category is neither rooms nor spaces, no branch runs and nothing changes.
        /// </summary>
        public static void UpdateRoomsParameters()
        {
            // The export category chosen in the energy settings decides which element set is
            // updated, rooms or MEP spaces.
            ElementId export_category_id = EnergyDataSettings.GetFromDocument(_current_document).ExportCategory;

            Category area = null, space = null;

            // Reused as the out target of every GetProperty call below, so it holds only the value
            // from the most recent lookup.
            string value_str = "";

            area = Category.GetCategory(_current_document, BuiltInCategory.OST_Rooms);

            space = Category.GetCategory(_current_document, BuiltInCategory.OST_MEPSpaces);

            #region UPDATE PARAMS BUILDING ROOMS...
            // Rooms branch. Rooms with an area of 1E-5 or less are skipped, so rooms with zero
            // area are never written.
            if (export_category_id.Equals(area.Id))
            {
                foreach (Autodesk.Revit.DB.Architecture.Room room in new FilteredElementCollector(_current_document).OfClass(typeof(SpatialElement)).OfCategory(BuiltInCategory.OST_Rooms).Cast<Room>().Where(x => x.Area > 1E-5))
                {
                    #region ADD/UPDATE HEATING PARAMETERS
                    // unheated space
                    if (AW_transfer_class.GetProperty("Pièce_Heating_Parameters", "IsUnheated", out value_str, room.UniqueId))
                    {
                        // The match on "true" ignores case; any other text, including "1", writes
                        // 0 to this flag.
                        Parameter updated_parameter = room.get_Parameter(_guid_unheated_space_room_parameter);

                        if (updated_parameter != null)
                        {
                            // update heating parameters
                            updated_parameter.Set(value_str.ToLower() == "true" ? 1 : 0);
                        }
                    }

                    // unheated space type
                    if (AW_transfer_class.GetProperty("Pièce_Heating_Parameters", "TypeUnheatedSpace", out value_str, room.UniqueId))
                    {
                        Parameter updated_parameter = room.get_Parameter(_guid_unheated_space_type_room_parameter);

                        if (updated_parameter != null)
                        {
                            // The stored value is an index into the semicolon-separated option
                            // list, not the label. For example, "1" against a list "a;b;c" writes
                            // "b". A non-number, a negative index or an index past the end leaves
                            // the parameter unchanged.
                            int option = -1;

                            // update heating parameters
                            if (int.TryParse(value_str, out option))
                            {
                                // The option list is rebuilt for each room, so any change in what
                                // _type_unheated_space_string_parameter returns applies to the
                                // next element.
                                string[] options = _type_unheated_space_string_parameter().Split(';');

                                if (option >= 0 && option < options.Length)
                                {
                                    updated_parameter.Set(options[option]);
                                }
                            }
                        }
                    }

                    // renewal rate
                    if (AW_transfer_class.GetProperty("Pièce_Heating_Parameters", "AirRenewalRateHour", out value_str, room.UniqueId))
                    {
                        // The raw string goes to WideUpdateParameterNumerical unparsed; that
                        // helper decides how to store it.
                        Parameter updated_parameter = room.get_Parameter(_guid_air_renewal_rate_room_parameter);

                        if (updated_parameter != null)
                        {
                            // update heating parameters
                            WideUpdateParameterNumerical(updated_parameter, value_str);
                        }
                    }

                    // ubat?
                    if (AW_transfer_class.GetProperty("Pièce_Heating_Parameters", "IsSurfaceUBatCummulative", out value_str, room.UniqueId))
                    {
                        // This mapping is the reverse of the unheated flag: "true" (in any case)
                        // writes 0, and every other value writes 1.
                        Parameter updated_parameter = room.get_Parameter(_guid_regular_surface_room_parameter);

                        if (updated_parameter != null)
                        {
                            // update heating parameters
                            updated_parameter.Set(value_str.ToLower() != "true" ? 1 : 0);
                        }
                    }
                    #endregion

                    #region ADD/UPDATE LIGHTING PARAMETERS
                    // light need type
                    if (AW_transfer_class.GetProperty("Pièce_Coloself_02_Parameters", "Eclairage", "ParameterNecessityLight", out value_str, room.UniqueId))
                    {
                        // Lighting values use the three-part key form of GetProperty, with the
                        // extra "Eclairage" level under the parameter group.
                        Parameter updated_parameter = room.get_Parameter(_guid_light_need_type_room_parameter);

                        if (updated_parameter != null)
                        {
                            // The same index-into-list rule as the unheated space type applies,
                            // here against the light-need option list.
                            int option = -1;

                            if (int.TryParse(value_str, out option))
                            {
                                string[] options = _type_light_need_string_parameter().Split(';');

                                if (option >= 0 && option < options.Length)
                                {
                                    updated_parameter.Set(options[option]);
                                }
                            }
                        }
                    }

                    // needlight
                    if (AW_transfer_class.GetProperty("Pièce_Coloself_02_Parameters", "Eclairage", "LightNeed", out value_str, room.UniqueId))
                    {
                        // Numeric light need, passed on as text just like the air renewal rate.
                        Parameter updated_parameter = room.get_Parameter(_guid_light_need_room_parameter);

                        if (updated_parameter != null)
                        {
                            WideUpdateParameterNumerical(updated_parameter, value_str);
                        }
                    }
                    #endregion
                }
            }
            #endregion

            #region UPDATE PARAMS MECHANICAL SPACES...
            else if (export_category_id.Equals(space.Id))
            {
                // Spaces branch. The same area filter applies, and the six parameters are handled
                // exactly as in the rooms branch.
                foreach (Space room in new FilteredElementCollector(_current_document).OfClass(typeof(SpatialElement)).OfCategory(BuiltInCategory.OST_MEPSpaces).Cast<Space>().Where(x => x.Area > 1E-5))
                {
                    // Space.Room gives the room the space lies in. A space with no such room is
                    // skipped entirely, even when values exist for its UniqueId.
                    var aw_room = room.Room;
                    if (aw_room != null)
                    {
                        #region ADD/UPDATE HEATING PARAMETERS
                        // unheated space
                        if (AW_transfer_class.GetProperty("Pièce_Heating_Parameters", "IsUnheated", out value_str, room.UniqueId))
                        {
                            // The value is keyed by the space's UniqueId, but the parameter is
                            // read from and written to the containing room. If several spaces
                            // share one room, the last space processed sets the room's value.
                            Parameter updated_parameter = aw_room.get_Parameter(_guid_unheated_space_room_parameter);

                            if (updated_parameter != null)
                            {
                                // update heating parameters
                                updated_parameter.Set(value_str.ToLower() == "true" ? 1 : 0);
                            }
                        }

                        // unheated space type
                        if (AW_transfer_class.GetProperty("Pièce_Heating_Parameters", "TypeUnheatedSpace", out value_str, room.UniqueId))
                        {
                            // Index-into-list rule as in the rooms branch: an invalid index leaves
                            // the room's parameter as it was.
                            Parameter updated_parameter = aw_room.get_Parameter(_guid_unheated_space_type_room_parameter);

                            if (updated_parameter != null)
                            {
                                int option = -1;

                                // update heating parameters
                                if (int.TryParse(value_str, out option))
                                {
                                    string[] options = _type_unheated_space_string_parameter().Split(';');

                                    if (option >= 0 && option < options.Length)
                                    {
                                        updated_parameter.Set(options[option]);
                                    }
                                }
                            }
                        }

                        // renewal rate
                        if (AW_transfer_class.GetProperty("Pièce_Heating_Parameters", "AirRenewalRateHour", out value_str, room.UniqueId))
                        {
                            // Numeric value handed to WideUpdateParameterNumerical unchanged.
                            Parameter updated_parameter = aw_room.get_Parameter(_guid_air_renewal_rate_room_parameter);

                            if (updated_parameter != null)
                            {
                                // update heating parameters
                                WideUpdateParameterNumerical(updated_parameter, value_str);
                            }
                        }

                        // ubat?
                        if (AW_transfer_class.GetProperty("Pièce_Heating_Parameters", "IsSurfaceUBatCummulative", out value_str, room.UniqueId))
                        {
                            // Reversed boolean mapping, as in the rooms branch.
                            Parameter updated_parameter = aw_room.get_Parameter(_guid_regular_surface_room_parameter);

                            if (updated_parameter != null)
                            {
                                // update heating parameters
                                updated_parameter.Set(value_str.ToLower() != "true" ? 1 : 0);
                            }
                        }
                        #endregion

                        #region ADD/UPDATE LIGHTING PARAMETERS
                        // light need type
                        if (AW_transfer_class.GetProperty("Pièce_Coloself_02_Parameters", "Eclairage", "ParameterNecessityLight", out value_str, room.UniqueId))
                        {
                            // Index-into-list rule against the light-need options.
                            Parameter updated_parameter = aw_room.get_Parameter(_guid_light_need_type_room_parameter);

                            if (updated_parameter != null)
                            {
                                int option = -1;

                                if (int.TryParse(value_str, out option))
                                {
                                    string[] options = _type_light_need_string_parameter().Split(';');

                                    if (option >= 0 && option < options.Length)
                                    {
                                        updated_parameter.Set(options[option]);
                                    }
                                }
                            }
                        }

                        // needlight
                        if (AW_transfer_class.GetProperty("Pièce_Coloself_02_Parameters", "Eclairage", "LightNeed", out value_str, room.UniqueId))
                        {
                            // Numeric light need written onto the containing room.
                            Parameter updated_parameter = aw_room.get_Parameter(_guid_light_need_room_parameter);

                            if (updated_parameter != null)
                            {
                                WideUpdateParameterNumerical(updated_parameter, value_str);
                            }
                        }
                        #endregion
                    }
                }
            }
            #endregion
        }

        /// <summary>
        /// GetProperty returns two semicolon-joined strings whose entries pair up by position: keys
        /// of energy-analysis surfaces and the text to store. Each key is resolved to the CAD
        /// element behind the surface, and its value goes into that element's
        /// ALL_MODEL_TYPE_COMMENTS parameter.
        /// </summary>
        public static void UpdateWallParameters()
        {
            string value_str = string.Empty, json_keys = string.Empty;

            AW_transfer_class.GetProperty(out json_keys, out value_str);

            string[] keys = json_keys.Split(';');
            string[] values = value_str.Split(';');

            // If the counts differ, no pairing is possible, so the method reports it and returns
            // before any transaction starts.
            if (keys.Length != values.Length)
            {
                System.Windows.MessageBox.Show("UpdateWallParameters Data count..");
                return;
            }

            // Fetches the built-in type comments parameter from whichever element is passed in.
            System.Func<Element, Parameter> WALLTYPECOMMENTS_LAMBDA = (x) => x.get_Parameter(BuiltInParameter.ALL_MODEL_TYPE_COMMENTS);

            Transaction setup_transact = new Transaction(_current_document, "SET TYPE COMMENTS...");
            setup_transact.Start();
            try
            {
                // Records which CAD elements have already been written in this run, so a second
                // surface on the same element can be detected.
                HashSet<string> found_ids = new HashSet<string>();

                for (var key_idx = 0; key_idx < values.Length; key_idx++)
                {
                    string wall_id_str = keys[key_idx];

                    // Document.GetElement with a string looks the element up by UniqueId; unknown
                    // keys are skipped.
                    Element updated_Element = _current_document.GetElement(wall_id_str);

                    if (updated_Element == null)
                        continue;

                    // Only energy-analysis surfaces are used. A key that resolves to any other
                    // element is dropped by the null check below.
                    if (updated_Element is EnergyAnalysisSurface solarsurface)
                    {
                        updated_Element = _current_document.GetElement(solarsurface.CADObjectUniqueId);
                    }
                    else updated_Element = null;

                    if (updated_Element != null)
                    {
                        bool double_value = false;
                        // Duplicates are tracked by the CAD element's UniqueId, not the surface
                        // key, because several surfaces can come from one element.
                        wall_id_str = updated_Element.UniqueId;
                        if (!found_ids.Contains(wall_id_str))
                        {
                            found_ids.Add(wall_id_str);
                        }
                        else
                        {
                            double_value = true;
                        }

                        Parameter updated_parameter = WALLTYPECOMMENTS_LAMBDA(updated_Element);

                        if (updated_parameter != null)
                        {
                            string old_value = updated_parameter.AsString();

                            string new_value = values[key_idx] + string.Empty;

                            // This check runs only for the second and later surfaces of an
                            // element. If the value now stored is empty or equal to the new text,
                            // it is simply overwritten. Otherwise the marker string is written
                            // instead. Example: surfaces A and B of one wall with values "X" and
                            // "Y": A writes "X", then B finds "X" ≠ "Y" and writes the marker. A
                            // third surface with "Z" then finds the marker and writes the marker
                            // again.
                            if (double_value)
                            {
                                if (!(string.IsNullOrEmpty(old_value) || old_value == new_value))
                                {
                                    updated_parameter.Set("##___SAME_GEOM___##");
                                    continue;
                                }
                            }

                            // Also reached for the first surface of an element, whatever the
                            // parameter held before this run.
                            updated_parameter.Set(new_value);
                        }
                    }
                }

                // Commits only after every pair is processed, so all writes land together.
                setup_transact.Commit();
            }
            catch (Exception)
            {
                // Any exception undoes every write made in this call, and the exception is not
                // passed on.
                setup_transact.RollBack();
                return;
            }
            finally
            {
                setup_transact.Dispose();
            }
        }

        /// <summary>
        /// Will update opening for AW on demand...
        /// </summary>
        public static void UpdateOpeningParams()
        {
            // Building results parameter composition key
            string[] opening_composition_key_array = null;

            // For each window instance, the value keyed by its UniqueId is split on '~' and must
            // give exactly 11 fields. Each field is written as a string, in this order:
            // composition, ubb, sw, tlw, vitrage, ug, sg, tlg, cadre, uf, protection.
            Parameter updated_parameter = null;

            int parameter_index = default;

            // The category filter alone also returns window types; the FamilyInstance check below
            // skips them.
            FilteredElementCollector collector = new FilteredElementCollector(_current_document).OfCategory(BuiltInCategory.OST_Windows); ;

            string building_result_key = string.Empty;

            Transaction setup_transact = new Transaction(_current_document, "UPDATE OPENING...");
            setup_transact.Start();
            try
            {
                // get all instance windows
                foreach (var el in collector)
                {
                    if (el is not FamilyInstance instance)
                        continue;

                    building_result_key = string.Empty;

                    // Overwritten by the out argument for every window, so nothing carries over
                    // from the previous window.
                    AW_transfer_class.GetProperty(instance.UniqueId, out building_result_key);

                    opening_composition_key_array = building_result_key.Split('~');

                    // A value with 10 or 12 fields, or an empty one that splits into a single
                    // field, skips the window; none of its parameters are touched.
                    if (opening_composition_key_array.Length != 11)
                        continue;

                    // Starts at -1 and is pre-incremented before each read, so the eleven reads
                    // use indexes 0 through 10 in the order listed above.
                    parameter_index = -1;

                    ++parameter_index;
                    updated_parameter = el.get_Parameter(_guid_opening_composition_parameter);
                    if (updated_parameter != null)
                    {
                        updated_parameter.Set(opening_composition_key_array[parameter_index]);
                    }

                    ++parameter_index;
                    // Index 1. Every field is written as text with Set(string), whatever the
                    // parameter's storage type.
                    updated_parameter = el.get_Parameter(_guid_opening_ubb_parameter);
                    if (updated_parameter != null)
                    {
                        updated_parameter.Set(opening_composition_key_array[parameter_index]);
                    }

                    ++parameter_index;
                    updated_parameter = el.get_Parameter(_guid_opening_sw_parameter);
                    if (updated_parameter != null)
                    {
                        updated_parameter.Set(opening_composition_key_array[parameter_index]);
                    }

                    ++parameter_index;
                    updated_parameter = el.get_Parameter(_guid_opening_tlw_parameter);
                    if (updated_parameter != null)
                    {
                        updated_parameter.Set(opening_composition_key_array[parameter_index]);
                    }

                    ++parameter_index;
                    updated_parameter = el.get_Parameter(_guid_opening_vitrage_parameter);
                    if (updated_parameter != null)
                    {
                        updated_parameter.Set(opening_composition_key_array[parameter_index]);
                    }

                    ++parameter_index;
                    updated_parameter = el.get_Parameter(_guid_opening_ug_parameter);
                    if (updated_parameter != null)
                    {
                        updated_parameter.Set(opening_composition_key_array[parameter_index]);
                    }

                    ++parameter_index;
                    updated_parameter = el.get_Parameter(_guid_opening_sg_parameter);
                    if (updated_parameter != null)
                    {
                        updated_parameter.Set(opening_composition_key_array[parameter_index]);
                    }

                    ++parameter_index;
                    updated_parameter = el.get_Parameter(_guid_opening_tlg_parameter);
                    if (updated_parameter != null)
                    {
                        updated_parameter.Set(opening_composition_key_array[parameter_index]);
                    }

                    ++parameter_index;
                    updated_parameter = el.get_Parameter(_guid_opening_cadre_parameter);
                    if (updated_parameter != null)
                    {
                        updated_parameter.Set(opening_composition_key_array[parameter_index]);
                    }

                    ++parameter_index;
                    updated_parameter = el.get_Parameter(_guid_opening_uf_parameter);
                    if (updated_parameter != null)
                    {
                        updated_parameter.Set(opening_composition_key_array[parameter_index]);
                    }

                    ++parameter_index;
                    // Index 10, the last of the eleven fields.
                    updated_parameter = el.get_Parameter(_guid_opening_protection_parameter);
                    if (updated_parameter != null)
                    {
                        updated_parameter.Set(opening_composition_key_array[parameter_index]);
                    }
                }

                // One commit covers all windows; a failure on any window rolls back the whole
                // batch below.
                setup_transact.Commit();
                return;
            }
            catch (Exception)
            {
                // The exception is swallowed after the rollback, so callers get no sign of
                // failure.
                setup_transact.RollBack();
                return;
            }
            finally
            {
                setup_transact.Dispose();
            }
        }

        #endregion
    }
}
