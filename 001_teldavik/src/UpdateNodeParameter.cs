/*
 * Queues parameter edits reported by named nodes and applies them to the active Revit document in
 * one batch. AddNodeParamToUpdate adds each edit to a shared list, collapsing repeat edits for
 * some nodes into their latest value. Execute, the external event handler entry point, drains that
 * list inside a single transaction. It routes each entry by node name to project information
 * parameters, to room or space parameters through UpdateRoomParameters, to material parameters and
 * thermal assets through UpdateMaterialParameters, to envelope helpers, or to an export. Once the
 * transaction starts, the list is emptied whether the batch commits or rolls back, so failed edits
 * are dropped rather than retried.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.UI;
namespace teldavik
{
    public class UpdateNodeParameter : IExternalEventHandler
    {
        /// <summary>
        /// One pending edit. The node name selects the branch in Execute, the unique id names the
        /// target element (it may be empty for document-wide nodes), and the value is always
        /// carried as text and parsed by the branch that uses it.
        /// </summary>
        public struct NodeParamUpdate
        {
            public string _node_name;
            public string _parameter_name;
            public string _unique_id;
            public string _str_value;
            /// <summary>
            /// Every argument is optional and defaults to an empty string.
            /// </summary>
            public NodeParamUpdate(string node_name = "", string parameter_name = "", string unique_id = "", string str_value = "")
            {
                _node_name = node_name;
                _parameter_name = parameter_name;
                _unique_id = unique_id;
                _str_value = str_value;
            }
        }

        /// <summary>
        /// Pending edits in arrival order. The same instance is also the lock object in Execute and
        /// AddNodeParamToUpdate, so both must keep locking this list for queuing and draining not
        /// to interleave.
        /// </summary>
        private List<NodeParamUpdate> Temporary_State;

        public UpdateNodeParameter()
        {
            Temporary_State = new List<NodeParamUpdate>();
        }

        public void Execute(UIApplication app)
        {
            try
            {
                // Returning here, before the lock, leaves the queue untouched, so pending edits
                // stay for a later run.
                if (app.ActiveUIDocument == null) return;

                // Several branches read current values from AW_transfer_class, so without it
                // nothing is applied and the queue is kept.
                if (Aw_Application.AW_transfer_class == null) return;

                Document document = app.ActiveUIDocument.Document;

                lock (Temporary_State)
                {
                    // Queued edits cannot be applied to a document that is no longer valid, so
                    // they are discarded.
                    if (!document.IsValidObject)
                    {
                        Temporary_State.Clear();
                        return;
                    }

                    // One transaction covers the whole batch: an exception from any entry rolls
                    // back every edit in it, not just the failing one.
                    Transaction t = new Transaction(document, "Param Changed");
                    t.Start();

                    try
                    {
                        // Each begin call here is matched by an end call on both the commit path
                        // and the rollback path; any new exit from this block must keep that
                        // pairing.
                        UpdaterBatchBegin.j(LightMapEventSource.j());
                        UpdaterBatchBegin.j(NodeEventSource.j());

                        foreach (NodeParamUpdate p in Temporary_State)
                        {
                            // Every entry goes through AWBar.UpdateParameters before the
                            // node-specific branch, including entries that no branch below
                            // handles.
                            AWBar.UpdateParameters(p);

                            // A missing project information parameter skips only this entry
                            // through continue; the rest of the batch still runs.
                            if (p._node_name == "Aw_Path()")
                            {
                                if (p._parameter_name == "_name")
                                {
                                    Parameter parameter = document.ProjectInformation.get_Parameter(Aw_Application._guid_config_path_parameter);

                                    if (parameter == null) continue;

                                    parameter.Set(p._str_value);
                                }
                            }
                            else if (p._node_name == "Aw_Meteo()")
                            {
                                // A change to either field re-reads both current values from the
                                // transfer class instead of using the queued value, and stores
                                // them joined by an asterisk, e.g. "a.epw" and "Site" give
                                // "a.epw*Site". If either read fails, the entry is skipped.
                                if (p._parameter_name == "_output_meteo_file_path" || p._parameter_name == "_meteo_name")
                                {
                                    string str_meteo_file_path = "";
                                    string str_meteo_name = "";

                                    if (!Aw_Application.AW_transfer_class.Aw_Text(p._node_name, "_output_meteo_file_path", ref str_meteo_file_path)) continue;
                                    if (!Aw_Application.AW_transfer_class.Aw_Text(p._node_name, "_meteo_name", ref str_meteo_name)) continue;

                                    Parameter parameter = document.ProjectInformation.get_Parameter(Aw_Application._guid_meteo_info_parameter);

                                    if (parameter == null) continue;

                                    parameter.Set(str_meteo_file_path + "*" + str_meteo_name);
                                }
                            }
                            else if (p._node_name == "Aw_Top()")
                            {
                                // Only entries that carry an element id reach the room handler; an
                                // empty id skips the entry.
                                if (p._unique_id.Length > 0)
                                {
                                    UpdateRoomParameters(document, p);
                                }
                            }
                            else if (p._node_name == "Aw_Setting()")
                            {
                                // Same rule as for rooms: an empty id skips the entry.
                                if (p._unique_id.Length > 0)
                                {
                                    UpdateMaterialParameters(document, p);
                                }
                            }
                            else if (p._node_name == "Aw_Envelope()")
                            {
                                if (p._parameter_name == "_name")
                                {
                                    // The open transaction is passed along with the element id and
                                    // the new name.
                                    EnvelopeUtility.SetEnvelopeName(document, p._unique_id, p._str_value, t);
                                }
                            }
                            else if (p._node_name == "Aw_Layer()")
                            {
                                // Layer entries are forwarded whole, without checking the
                                // parameter name or id.
                                EnvelopeUtility.SetComponentLayer(p);
                            }
                            else if (p._node_name == "Aw_Export_OpenStudio_SDD()")
                            {
                                // The export runs once for each queued export entry, while the
                                // transaction is still open.
                                OpenStudioSDDExporter.Export();
                            }
                        }

                        // The queue is emptied before Commit; if Commit throws, the catch below
                        // clears it again and rolls back.
                        Temporary_State.Clear();

                        t.Commit();

                        UpdaterBatchEnd.j(LightMapEventSource.j());
                        UpdaterBatchEnd.j(NodeEventSource.j());
                    }
                    catch (Exception e)
                    {
                        // The error is logged and the whole batch is discarded, so the caller must
                        // queue the edits again to retry.
                        ErrorLogger.j("Aw_Execute", ExceptionDescriber.j(e));

                        Temporary_State.Clear();

                        t.RollBack();

                        UpdaterBatchEnd.j(LightMapEventSource.j());
                        UpdaterBatchEnd.j(NodeEventSource.j());
                    }
                }
            }
            catch (Exception e)
            {
                // Reached for errors outside the inner block, such as a failing Start; in that
                // case the queue is not cleared and stays for the next run.
                ErrorLogger.j("Aw_Execute", ExceptionDescriber.j(e));
            }
        }
        /// <summary>
        /// Resolves the unique id to an element and, for a space, moves to its room, then tests the
        /// parameter name against each known name in turn. The first match writes one shared
        /// parameter, found by its GUID, and returns. A missing element, a missing parameter or an
        /// unknown name changes nothing and raises no error.
        /// </summary>
        public void UpdateRoomParameters(Autodesk.Revit.DB.Document document, NodeParamUpdate param)
        {
            Element e = document.GetElement(param._unique_id);

            Space s = e as Space;

            if (s != null)
            {
                // A space with no bound room leaves e null, and the check below returns.
                e = s.Room;
            }

            if (e == null) return;

            Parameter parameter = null;

            if (param._parameter_name == "_unheated_space")
            {
                parameter = e.get_Parameter(Aw_Application._guid_unheated_space_room_parameter);

                if (parameter == null) return;

                // The comparison is exact and case-sensitive: "true" stores 1, and anything else,
                // "True" included, stores 0.
                parameter.Set(param._str_value == "true" ? 1 : 0);
                return;
            }

            if (param._parameter_name == "_material_id" && param._str_value.Length > 0)
            {
                // A non-empty value renames the element. An empty value falls through the later
                // checks, none of which match, so nothing changes.
                e.Name = param._str_value;
                return;
            }

            if (param._parameter_name == "_unheated_space_type")
            {
                parameter = e.get_Parameter(Aw_Application._guid_unheated_space_type_room_parameter);

                if (parameter == null) return;

                // The value is an index into the semicolon list, e.g. list "A;B;C" with "1" stores
                // "B". A non-numeric or out-of-range index leaves the parameter unchanged.
                // StringSplitOptions.None keeps empty items, so indexes stay aligned with
                // positions.
                int i = -1;
                if (int.TryParse(param._str_value, out i) == false) return;

                string[] list = Aw_Application.Aw_Get_List_of_Unheated_Space_Types().Split(new char[] { ';' }, StringSplitOptions.None);

                if (i >= 0 && i < list.Length)
                {
                    parameter.Set(list[i]);
                }
                return;
            }

            if (param._parameter_name == "_air_renewal_rate")
            {
                parameter = e.get_Parameter(Aw_Application._guid_air_renewal_rate_room_parameter);

                if (parameter == null) return;

                // The text, which may carry units, is handed to Revit's SetValueString for parsing
                // rather than converted here.
                parameter.SetValueString(param._str_value);
                return;
            }

            if (param._parameter_name == "_regular_surface")
            {
                parameter = e.get_Parameter(Aw_Application._guid_regular_surface_room_parameter);

                if (parameter == null) return;

                parameter.Set(param._str_value != "true" ? 1 : 0);
                return;
            }

            if (param._parameter_name == "_light_need_type")
            {
                parameter = e.get_Parameter(Aw_Application._guid_light_need_type_room_parameter);

                if (parameter == null) return;

                int i = -1;
                if (int.TryParse(param._str_value, out i) == false) return;

                // Same index lookup as for unheated space types, using the light need list.
                string[] list = Aw_Application.Aw_Get_List_of_Light_Need_Types().Split(new char[] { ';' }, StringSplitOptions.None);

                if (i >= 0 && i < list.Length)
                {
                    parameter.Set(list[i]);
                }
                return;
            }

            if (param._parameter_name == "_light_need")
            {
                parameter = e.get_Parameter(Aw_Application._guid_light_need_room_parameter);

                if (parameter == null) return;

                parameter.SetValueString(param._str_value);
                return;
            }

            if (param._parameter_name == "_zone_type")
            {
                parameter = e.get_Parameter(Aw_Application._guid_zone_type_room_parameter);

                if (parameter == null) return;

                parameter.Set(param._str_value);
                return;
            }

            if (param._parameter_name == "_luminous_autonomy")
            {
                parameter = e.get_Parameter(Aw_Application._guid_luminous_autonomy_room_parameter);

                if (parameter == null) return;

                parameter.SetValueString(param._str_value);
                return;
            }

            if (param._parameter_name == "_luminous_comfort")
            {
                parameter = e.get_Parameter(Aw_Application._guid_luminous_comfort_room_parameter);

                if (parameter == null) return;

                parameter.SetValueString(param._str_value);
                return;
            }

            if (param._parameter_name == "_EN12831_Transmission_Heat_Loss_coefficient")
            {
                parameter = e.get_Parameter(Aw_Application._guid_en12831_transmission_heat_loss_coefficient_room_parameter);

                if (parameter == null) return;

                parameter.SetValueString(param._str_value);
                return;
            }

            if (param._parameter_name == "_temporary_exposed_openings")
            {
                parameter = e.get_Parameter(Aw_Application._guid_exposed_openings_room_parameter);

                if (parameter == null) return;

                // int.Parse throws on non-numeric text, and Execute's catch then rolls back the
                // whole batch.
                int i = int.Parse(param._str_value);

                parameter.Set(i);
                return;
            }

            if (param._parameter_name == "_temporary_exposed_openings_area")
            {
                double area = 0;
                // The invariant culture makes "12.5" parse the same on any machine locale. A value
                // that does not parse skips the edit.
                if (double.TryParse(param._str_value, NumberStyles.Any, CultureInfo.InvariantCulture, out area) == false) return;

                // Converts square meters to Revit internal units, e.g. 12.5 m² becomes about
                // 134.55 internal (square-foot) units.
                area = UnitUtils.ConvertToInternalUnits(area, UnitTypeId.SquareMeters);

                parameter = e.get_Parameter(Aw_Application._guid_exposed_openings_area_room_parameter);

                if (parameter == null) return;

                parameter.Set(area);
                return;
            }

            if (param._parameter_name == "_EN12831_Wind_Exposure_Factor")
            {
                parameter = e.get_Parameter(Aw_Application._guid_en12831_wind_exposure_factor_room_parameter);

                if (parameter == null) return;

                parameter.SetValueString(param._str_value);
                return;
            }

            if (param._parameter_name == "_EN12831_nominal_thermic_load")
            {
                double thermic_load = 0;
                if (double.TryParse(param._str_value, NumberStyles.Any, CultureInfo.InvariantCulture, out thermic_load) == false) return;

                thermic_load = UnitUtils.ConvertToInternalUnits(thermic_load, UnitTypeId.Watts);

                parameter = e.get_Parameter(Aw_Application._guid_en12831_nominal_thermic_load_room_parameter);

                // The room parameter and, when the element came from a space, the space's design
                // heating load are written independently, so a missing one does not block the
                // other.
                if (parameter != null)
                {
                    parameter.Set(thermic_load);
                }

                if (s != null)
                {
                    parameter = s.get_Parameter(BuiltInParameter.ROOM_DESIGN_HEATING_LOAD_PARAM);

                    if (parameter != null)
                    {
                        parameter.Set(thermic_load);
                    }
                }
            }
        }
        /// <summary>
        /// Acts only when the id resolves to a Material. For the three thermal names, it either
        /// edits the existing thermal asset's property set in place or builds a new solid asset,
        /// fills the other two properties from the transfer class's current values for this
        /// material, and attaches it.
        /// </summary>
        public void UpdateMaterialParameters(Autodesk.Revit.DB.Document document, NodeParamUpdate param)
        {
            Element e = document.GetElement(param._unique_id);

            if (e is Material m)
            {
                Parameter parameter = null;

                if (param._parameter_name == "_material_category")
                {
                    parameter = m.get_Parameter(Aw_Application._guid_material_category_parameter);

                    if (parameter == null) return;

                    // A non-numeric value throws here, which rolls back the whole batch in
                    // Execute.
                    int i = int.Parse(param._str_value);

                    parameter.Set(i);
                }
                else if (param._parameter_name == "_description")
                {
                    // The description edit renames the material.
                    m.Name = param._str_value;
                }
                else if (param._parameter_name == "_is_rt12")
                {
                    parameter = m.get_Parameter(Aw_Application._guid_is_rt12_insulation_material_parameter);

                    if (parameter == null) return;

                    parameter.Set(param._str_value != "true" ? 1 : 0);
                }
                else if (param._parameter_name == "_homogeneous")
                {
                    parameter = m.get_Parameter(Aw_Application._guid_homogeneous_material_parameter);

                    if (parameter == null) return;

                    parameter.Set(param._str_value != "true" ? 1 : 0);
                }
                else if (param._parameter_name == "_texture")
                {
                    parameter = m.get_Parameter(Aw_Application._guid_texture_material_parameter);

                    if (parameter == null) return;

                    parameter.Set(param._str_value);
                }
                else if (param._parameter_name == "_thickness")
                {
                    parameter = m.get_Parameter(Aw_Application._guid_thickness_material_parameter);

                    if (parameter == null) return;

                    parameter.SetValueString(param._str_value);
                }
                else if (param._parameter_name == "_Conductivity")
                {
                    ElementId thermal_asset_element_id = m.ThermalAssetId;

                    double conductivity = 0;
                    if (double.TryParse(param._str_value, NumberStyles.Any, CultureInfo.InvariantCulture, out conductivity) == false) return;

                    conductivity = UnitUtils.ConvertToInternalUnits(conductivity, UnitTypeId.WattsPerMeterKelvin);

                    // An existing thermal asset is edited in place through its property set
                    // element.
                    if (thermal_asset_element_id != ElementId.InvalidElementId)
                    {
                        PropertySetElement pse = document.GetElement(thermal_asset_element_id) as PropertySetElement;

                        if (pse != null)
                        {
                            parameter = pse.get_Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_THERMAL_CONDUCTIVITY);

                            parameter.Set(conductivity);
                        }
                    }
                    else
                    {
                        // With no thermal asset yet, a new one is named after the material so that
                        // all three properties can be filled together.
                        ThermalAsset thermalAsset = new ThermalAsset(m.Name, ThermalMaterialType.Solid);

                        thermalAsset.ThermalConductivity = conductivity;

                        string str_value = "";
                        // The return value is ignored: when the read fails, str_value stays empty,
                        // TryParse fails, and that property keeps the asset's default.
                        Aw_Application.AW_transfer_class.Aw_Text(param._node_name, "_mean_temperature", ref str_value, param._unique_id);

                        double d_value = 0;

                        if (double.TryParse(str_value, NumberStyles.Any, CultureInfo.InvariantCulture, out d_value))
                        {
                            thermalAsset.SpecificHeat = UnitUtils.ConvertToInternalUnits(d_value, UnitTypeId.JoulesPerKilogramDegreeCelsius);
                        }
                        str_value = "";
                        Aw_Application.AW_transfer_class.Aw_Text(param._node_name, "_MaxUseTemperature", ref str_value, param._unique_id);

                        d_value = 0;

                        if (double.TryParse(str_value, NumberStyles.Any, CultureInfo.InvariantCulture, out d_value))
                        {
                            thermalAsset.Density = UnitUtils.ConvertToInternalUnits(d_value, UnitTypeId.KilogramsPerCubicMeter);
                        }

                        PropertySetElement pse = null;
                        // The new asset is attached only when creation produced an element; after
                        // 1000 failed attempts the material keeps no asset.
                        CreateThermalAsset(document, thermalAsset, out pse);

                        if (pse != null)
                        {
                            m.ThermalAssetId = pse.Id;
                        }
                    }
                }
                else if (param._parameter_name == "_mean_temperature")
                {
                    // Follows the conductivity branch: edit in place when an asset exists,
                    // otherwise build a new asset from this value and the other two current
                    // values.
                    ElementId thermal_asset_element_id = m.ThermalAssetId;

                    double d = 0;
                    if (double.TryParse(param._str_value, NumberStyles.Any, CultureInfo.InvariantCulture, out d) == false) return;

                    d = UnitUtils.ConvertToInternalUnits(d, UnitTypeId.JoulesPerKilogramDegreeCelsius);

                    if (thermal_asset_element_id != ElementId.InvalidElementId)
                    {
                        PropertySetElement pse = document.GetElement(thermal_asset_element_id) as PropertySetElement;

                        if (pse != null)
                        {
                            parameter = pse.get_Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_SPECIFIC_HEAT);

                            parameter.Set(d);
                        }
                    }
                    else
                    {
                        ThermalAsset thermalAsset = new ThermalAsset(m.Name, ThermalMaterialType.Solid);

                        thermalAsset.SpecificHeat = d;

                        string str_value = "";
                        Aw_Application.AW_transfer_class.Aw_Text(param._node_name, "_Conductivity", ref str_value, param._unique_id);

                        double d_value = 0;

                        if (double.TryParse(str_value, NumberStyles.Any, CultureInfo.InvariantCulture, out d_value))
                        {
                            thermalAsset.ThermalConductivity = UnitUtils.ConvertToInternalUnits(d_value, UnitTypeId.WattsPerMeterKelvin);
                        }
                        str_value = "";
                        Aw_Application.AW_transfer_class.Aw_Text(param._node_name, "_MaxUseTemperature", ref str_value, param._unique_id);

                        d_value = 0;

                        if (double.TryParse(str_value, NumberStyles.Any, CultureInfo.InvariantCulture, out d_value))
                        {
                            thermalAsset.Density = UnitUtils.ConvertToInternalUnits(d_value, UnitTypeId.KilogramsPerCubicMeter);
                        }

                        PropertySetElement pse = null;
                        CreateThermalAsset(document, thermalAsset, out pse);

                        if (pse != null)
                        {
                            m.ThermalAssetId = pse.Id;
                        }
                    }
                }
                else if (param._parameter_name == "_MaxUseTemperature")
                {
                    // Same in-place-or-create pattern as the two branches above.
                    ElementId thermal_asset_element_id = m.ThermalAssetId;

                    double d = 0;
                    if (double.TryParse(param._str_value, NumberStyles.Any, CultureInfo.InvariantCulture, out d) == false) return;

                    d = UnitUtils.ConvertToInternalUnits(d, UnitTypeId.KilogramsPerCubicMeter);

                    if (thermal_asset_element_id != ElementId.InvalidElementId)
                    {
                        PropertySetElement pse = document.GetElement(thermal_asset_element_id) as PropertySetElement;

                        if (pse != null)
                        {
                            parameter = pse.get_Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_DENSITY);

                            parameter.Set(d);
                        }
                    }
                    else
                    {
                        ThermalAsset thermalAsset = new ThermalAsset(m.Name, ThermalMaterialType.Solid);

                        thermalAsset.Density = d;

                        string str_value = "";
                        Aw_Application.AW_transfer_class.Aw_Text(param._node_name, "_mean_temperature", ref str_value, param._unique_id);

                        double d_value = 0;

                        if (double.TryParse(str_value, NumberStyles.Any, CultureInfo.InvariantCulture, out d_value))
                        {
                            thermalAsset.SpecificHeat = UnitUtils.ConvertToInternalUnits(d_value, UnitTypeId.JoulesPerKilogramDegreeCelsius);
                        }
                        str_value = "";
                        Aw_Application.AW_transfer_class.Aw_Text(param._node_name, "_Conductivity", ref str_value, param._unique_id);

                        d_value = 0;

                        if (double.TryParse(str_value, NumberStyles.Any, CultureInfo.InvariantCulture, out d_value))
                        {
                            thermalAsset.ThermalConductivity = UnitUtils.ConvertToInternalUnits(d_value, UnitTypeId.WattsPerMeterKelvin);
                        }

                        PropertySetElement pse = null;
                        CreateThermalAsset(document, thermalAsset, out pse);

                        if (pse != null)
                        {
                            m.ThermalAssetId = pse.Id;
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Tries to create a property set element for the asset and returns true with pse set on
        /// the first success. After each exception it renames the asset to the original name plus
        /// the attempt count and tries again, up to 1000 times. Suffixes are not cumulative: "Wall"
        /// is retried as "Wall1", then "Wall2", never "Wall12". ThAsset keeps the last name tried,
        /// and a false result leaves pse null.
        /// </summary>
        public static bool CreateThermalAsset(Document document, Autodesk.Revit.DB.ThermalAsset ThAsset, out Autodesk.Revit.DB.PropertySetElement pse)
        {
            pse = null;

            string name = ThAsset.Name;

            int attempt = 0;
            while (attempt < 1000)
            {
                try
                {
                    pse = Autodesk.Revit.DB.PropertySetElement.Create(document, ThAsset);
                    return true;
                }
                catch (Exception )
                {
                    attempt++;
                    ThAsset.Name = name + attempt.ToString();
                    if (pse != null)
                    {
                        break;
                    }
                }
            }
            return false;
        }
        public string GetName()
        {
            // Returned through IExternalEventHandler so that Revit can identify this handler.
            return "UpdateNodeParameter";
        }

        /// <summary>
        /// Producer side of the queue: it only records the edit, and nothing touches the document
        /// until Execute runs.
        /// </summary>
        public void AddNodeParamToUpdate(string node_name, string parameter_name, string unique_id, string str_value)
        {
            lock (Temporary_State)
            {
                // Only settings, top-level room edits and the meteo altitude are collapsed; every
                // other node keeps each edit as a separate entry.
                bool replace_existing = node_name == "Aw_Setting()" || node_name == "Aw_Top()" || (node_name == "Aw_Meteo()" && parameter_name == "altitude");

                if (replace_existing)
                {
                    // An entry matching id, node and parameter is overwritten in place and keeps
                    // its queue position, e.g. "_light_need" queued as "300" and then "400" for
                    // one room leaves a single entry holding "400".
                    for (int i = Temporary_State.Count - 1; i >= 0; --i)
                    {
                        if (Temporary_State[i]._unique_id == unique_id)
                        {
                            if (Temporary_State[i]._node_name == node_name)
                            {
                                if (Temporary_State[i]._parameter_name == parameter_name)
                                {
                                    Temporary_State[i] = new NodeParamUpdate(node_name, parameter_name, unique_id, str_value);
                                    return;
                                }
                            }
                        }
                    }
                }

                // Entries that are not collapsed are appended every time, so two path name edits
                // are both applied in order and the last one wins.
                Temporary_State.Add(new NodeParamUpdate(node_name, parameter_name, unique_id, str_value));
            }
        }
    }
}
