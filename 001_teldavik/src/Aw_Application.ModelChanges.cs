/*
 * Keeps the Revit model, the ribbon and the connected AW side in step. application_DocumentChanged
 * reacts to commits, undos and redos: it refreshes the active 3D view, gives new spatial elements
 * default flag values and, while a connection holds, copies stored node data back onto rooms and
 * material thermal assets. UpdateRibbonLayout reads connection, simulation, undo and selection
 * state into the static ribbon controls CreateRibbon stored. UpdateNodeParameter and
 * LightMapLoadedCall only queue work and raise external events, so changes run later in Revit's
 * API context, and CleanRoomParameters resets room shared parameters, optionally inside its own
 * transaction.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.UI;
using Autodesk.Windows;
using AWLink;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using System.Xml;
using System.Xml.Serialization;
using System.Security.Cryptography;

namespace teldavik
{
	public partial class Aw_Application : IExternalApplication
	{
		#region IExternalApplication Members

		/// <summary>
		/// The three if blocks are independent checks on the same event: an undo or redo can take
		/// both the view refresh path and the node-data path, while a plain commit only takes the
		/// new-room path.
		/// </summary>
		public void application_DocumentChanged(
			object sender,
			Autodesk.Revit.DB.Events.DocumentChangedEventArgs args)
		{
			Document document = args.GetDocument();

			if (args.Operation == Autodesk.Revit.DB.Events.UndoOperation.TransactionUndone
				|| args.Operation == Autodesk.Revit.DB.Events.UndoOperation.TransactionRedone)
			{
				var view3d_ids = args.GetModifiedElementIds(new ElementClassFilter(typeof(View3D)));

				foreach (ElementId view3d_id in view3d_ids)
				{
					View3D view3d = document.GetElement(view3d_id) as View3D;

					if (view3d != null)
					{
						// Only the active view is touched, and the loop breaks at the first match
						// because ActiveView can equal at most one of the modified ids.
						if (view3d.Id == document.ActiveView.Id)
						{
							view3d.touch_display_mesh();

							break;
						}
					}
				}
			}

			// Only committed transactions reach this step, so elements that come back through a
			// redo keep the values they had; each newly added spatial element gets both flags set
			// to false.
			if (args.Operation == Autodesk.Revit.DB.Events.UndoOperation.TransactionCommitted)
			{
				var spatial_element_ids = args.GetAddedElementIds(new ElementClassFilter(typeof(SpatialElement)));

				foreach (ElementId spatial_element_id in spatial_element_ids)
				{
					SpatialElement spatial_element = document.GetElement(spatial_element_id) as SpatialElement;

					if (spatial_element != null)
					{
						spatial_element.set_bool_parameter(_guid_unheated_space_room_parameter, false);
						spatial_element.set_bool_parameter(_guid_regular_surface_room_parameter, false);
					}
				}
			}

			// The rest needs both a connection for this document and a non-null AW_transfer_class;
			// otherwise the node data is not consulted at all.
			if (document.establish_aw_connection())
			{
				if (AW_transfer_class != null)
				{
					if (args.Operation == Autodesk.Revit.DB.Events.UndoOperation.TransactionUndone
						|| args.Operation == Autodesk.Revit.DB.Events.UndoOperation.TransactionRedone)
					{
						var spatial_element_ids = args.GetModifiedElementIds(new ElementClassFilter(typeof(SpatialElement)));

						foreach (ElementId spatial_element_id in spatial_element_ids)
						{
							// Areas, spaces and other spatial elements that are not Room fail the
							// as-cast and are skipped.
							Room room = document.GetElement(spatial_element_id) as Room;

							if (room == null)
							{
								continue;
							}

							// str_uh starts empty and the node's stored value is rewritten only
							// when it differs from room.UniqueId: an empty or stale value is
							// replaced, a matching one causes no write.
							string str_uh = "";

							AW_transfer_class.get_node_parameter_data_string(StringLookup.Lookup("", 62480), StringLookup.Lookup("", 62137), ref str_uh, room.Id);

							if (str_uh != room.UniqueId)
							{
								AW_transfer_class.set_node_parameter_data_string(StringLookup.Lookup("", 62480), StringLookup.Lookup("", 62137), room.UniqueId, room.Id);
							}
						}

						var material_ids = args.GetModifiedElementIds(new ElementClassFilter(typeof(Material)));

						foreach (ElementId material_id in material_ids)
						{
							Material material = document.GetElement(material_id) as Material;

							// The thermal asset is reached through ThermalAssetId; when that id
							// names no PropertySetElement the as-cast gives null and the material
							// is left alone.
							var property_set_element = document.GetElement(material.ThermalAssetId) as PropertySetElement;

							if (property_set_element != null)
							{
								var thermal_asset = property_set_element.GetThermalAsset();

								if (thermal_asset != null)
								{
									// str is shared by the three reads below and passed by ref, so
									// each parse sees whatever the preceding get call left in it.
									string str = "";

									double lambda_value = 0;

									AW_transfer_class.get_node_parameter_data_string(StringLookup.Lookup("", 59351), StringLookup.Lookup("", 60198), ref str, material.Id);

									// Parsing uses the invariant culture, so a stored "0.035"
									// reads as 0.035 whatever the user's decimal separator; text
									// that does not parse leaves the asset property unchanged.
									if (double.TryParse(str, NumberStyles.Any, CultureInfo.InvariantCulture, out lambda_value))
									{
										// The node value is in W/(m·K) while the asset holds Revit
										// internal units, so it is converted before being compared
										// or assigned.
										lambda_value = UnitUtils.ConvertToInternalUnits(lambda_value, UnitTypeId.WattsPerMeterKelvin);

										// A difference under 0.0001 internal units counts as
										// equal, so rounding noise from the unit conversion does
										// not cause an assignment.
										if (Math.Abs(lambda_value - thermal_asset.ThermalConductivity) >= 0.0001f)
										{
											thermal_asset.ThermalConductivity = lambda_value;
										}
									}

									AW_transfer_class.get_node_parameter_data_string(StringLookup.Lookup("", 59351), StringLookup.Lookup("", 59519), ref str, material.Id);

									if (double.TryParse(str, NumberStyles.Any, CultureInfo.InvariantCulture, out lambda_value))
									{
										lambda_value = UnitUtils.ConvertToInternalUnits(lambda_value, UnitTypeId.JoulesPerKilogramDegreeCelsius);

										if (Math.Abs(lambda_value - thermal_asset.SpecificHeat) >= 0.0001f)
										{
											thermal_asset.SpecificHeat = lambda_value;
										}
									}

									AW_transfer_class.get_node_parameter_data_string(StringLookup.Lookup("", 59351), StringLookup.Lookup("", 59183), ref str, material.Id);

									if (double.TryParse(str, NumberStyles.Any, CultureInfo.InvariantCulture, out lambda_value))
									{
										// Same pattern for density in kg/m³; lambda_value is
										// reused for all three quantities, not only conductivity.
										lambda_value = UnitUtils.ConvertToInternalUnits(lambda_value, UnitTypeId.KilogramsPerCubicMeter);

										if (Math.Abs(lambda_value - thermal_asset.Density) >= 0.0001f)
										{
											thermal_asset.Density = lambda_value;
										}
									}

									// The asset is written back after all three checks, even when
									// none of the values changed.
									property_set_element.SetThermalAsset(thermal_asset);
								}
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Three exits: a disconnected client clears model path and title, checks the first
		/// selection button and locks the plugin; a connected client whose current document is not
		/// connected leaves every control as it was; otherwise each stored control is refreshed
		/// from AW_transfer_class.
		/// </summary>
		public static void UpdateRibbonLayout ()
		{
			if (AW_transfer_class != null)
			{
				if (!AW_transfer_class.client_connected_state())
				{
					_aw_view_visible = false;

					_model_path = "";
					_model_title = "";

					_btn_aw_selection_list[0].IsChecked = true;
					_btn_aw_selection_list[1].IsChecked = false;
					_btn_aw_selection_list[2].IsChecked = false;
					_btn_aw_selection_list[3].IsChecked = false;

					// With the lock set, UpdateNodeParameter drops every update except the opaque
					// reflectance parameter.
					_plugin_locked = true;

					return;
				}
				else if (!_current_document.establish_aw_connection())
				{
					return;
				}

				if (AW_transfer_class.IsVisible())
				{
					_show_hide_AW_view.IsChecked = true;
					_aw_view_visible = true;
				}
				else
				{
					_show_hide_AW_view.IsChecked = false;
					_aw_view_visible = false;
				}

				// These toggles are queried by key from the AW side, while the results-bar toggle
				// mirrors the local _show_results_bar flag.
				_solar_imagery_button.IsChecked = AW_transfer_class.get_toggle_state(StringLookup.Lookup("", 60486));
				_shadows_button.IsChecked = AW_transfer_class.get_toggle_state(StringLookup.Lookup("", 59741));

				_show_hide_results_bar_button.IsChecked = _show_results_bar;

				// While a simulation runs, pause shows icon 0 and play icon 1; when stopped, pause
				// shows icon 1 and play shows icon 0 if real time is active, else icon 2.
				// SolarLib.aw_link_icon gets the same pair.
				if (AW_transfer_class.isSimulationRunning())
				{
					_btn_aw_pause.LargeImage = _aw_btn_pause_icon[0];
					_btn_aw_play.LargeImage = _aw_btn_play_icon[1];

					SolarLib.aw_link_icon(_aw_btn_play_icon[1], _aw_btn_pause_icon[0]);
				}
				else
				{
					_btn_aw_pause.LargeImage = _aw_btn_pause_icon[1];

					if (AW_transfer_class.real_time_is_active())
					{
						_btn_aw_play.LargeImage = _aw_btn_play_icon[0];
						SolarLib.aw_link_icon(_aw_btn_play_icon[0], _aw_btn_pause_icon[1]);
					}
					else
					{
						_btn_aw_play.LargeImage = _aw_btn_play_icon[2];
						SolarLib.aw_link_icon(_aw_btn_play_icon[2], _aw_btn_pause_icon[1]);
					}
				}

				// Index 0 of the undo and redo icon arrays marks an available step and index 1 an
				// unavailable one.
				if (AW_transfer_class.CanUndo())
				{
					_btn_aw_undo.Image = _aw_btn_undo_icon[0];
				}
				else
				{
					_btn_aw_undo.Image = _aw_btn_undo_icon[1];
				}

				if (AW_transfer_class.CanRedo())
				{
					_btn_aw_redo.Image = _aw_btn_redo_icon[0];
				}
				else
				{
					_btn_aw_redo.Image = _aw_btn_redo_icon[1];
				}

				// Mode maps to button index: 5 checks button 3, 2 checks button 2, 1 checks button
				// 1, and any other value, e.g. 0 or 3, falls through to button 0; each branch
				// clears the other three so one stays checked.
				int aw_mode = AW_transfer_class.GetSelectionMode();

				if (aw_mode == 5)
				{
					_btn_aw_selection_list[0].IsChecked = false;
					_btn_aw_selection_list[1].IsChecked = false;
					_btn_aw_selection_list[2].IsChecked = false;
					_btn_aw_selection_list[3].IsChecked = true;

					return;
				}
				else if (aw_mode == 2)
				{
					_btn_aw_selection_list[0].IsChecked = false;
					_btn_aw_selection_list[1].IsChecked = false;
					_btn_aw_selection_list[2].IsChecked = true;
					_btn_aw_selection_list[3].IsChecked = false;

					return;
				}
				else if (aw_mode == 1)
				{
					_btn_aw_selection_list[0].IsChecked = false;
					_btn_aw_selection_list[1].IsChecked = true;
					_btn_aw_selection_list[2].IsChecked = false;
					_btn_aw_selection_list[3].IsChecked = false;

					return;
				}

				_btn_aw_selection_list[0].IsChecked = true;
				_btn_aw_selection_list[1].IsChecked = false;
				_btn_aw_selection_list[2].IsChecked = false;
				_btn_aw_selection_list[3].IsChecked = false;

			}
		}

		/// <summary>
		/// Callable outside Revit's API context: it only queues the values in the handler and
		/// raises the external event, and the handler applies them when Revit runs it.
		/// </summary>
		public static void UpdateNodeParameter(string node_name, string parameter_name, string unique_id, string str_value)
		{
			if (_plugin_locked)
			{
				if (parameter_name != "SolarSimulator::Solid::Opaque::Reflectance")
				{
					return;
				}
			}

			_update_node_parameter_handler.AddNodeParamToUpdate(node_name, parameter_name, unique_id, str_value);
			_update_node_parameter_event.Raise();
		}

		public static void LightMapLoadedCall(Document doc, Autodesk.Revit.DB.Transform transform, ProjectPosition position, List<DirectShape> shapes, List<Face> faces, bool daylightFactor, string ids, AnalysisResultSchema resultSchema, AnalysisResultUtils resultUtils)
		{
			// All arguments go to the handler unchanged; the light map is applied only when Revit
			// runs the raised event.
			_light_map_loaded_handler.AddLightMapLoadedUpdate(doc, transform, position, shapes, faces, daylightFactor, ids, resultSchema, resultUtils);
			_light_map_loaded_event.Raise();
		}

		/// <summary>
		/// Does nothing when the bar is missing or disposed; a marquee-style bar has its value
		/// reset to Minimum and is not shown here, while any other style is shown.
		/// </summary>
		public static void UpdateGlobalProgressBar()
		{
			if (_global_progress_bar == null || _global_progress_bar.IsDisposed)
			{
				return;
			}

			if (_global_progress_bar.Style == System.Windows.Forms.ProgressBarStyle.Marquee)
			{
				_global_progress_bar.Value = _global_progress_bar.Minimum;
				return;
			}

			_global_progress_bar.Show();
		}

		#endregion


		#region Manage room parameters

		/// <summary>
		/// bUseTransaction decides ownership: when true the method opens and commits or rolls back
		/// its own transaction; when false the caller must already have one open, since Revit
		/// accepts parameter changes only inside a transaction.
		/// </summary>
		public static void CleanRoomParameters(bool bUseTransaction, bool bCleanInputParameters, bool bCleanCalculatedParameters)
		{
			Transaction transaction = null;

			string str_value = "";

			if (bUseTransaction)
			{
				// transaction stays null when bUseTransaction is false, and every use below checks
				// the same flag, so the null is never dereferenced.
				transaction = SolarLib.aw_transaction(_current_document, "Clean room parameters");
			}

			try
			{
				if (bUseTransaction)
				{
					transaction.aw_transaction_begin();
				}

				// OST_Rooms narrows the SpatialElement collection to rooms so Cast<Room> succeeds;
				// temporary elements are excluded before any parameter is written.
				IEnumerable<Room> rooms =
				new FilteredElementCollector(_current_document)
				.OfClass(typeof(SpatialElement))
				.OfCategory(BuiltInCategory.OST_Rooms)
				.Cast<Room>()
				.Where<Room>(r => !r.is_temporary_element());

				foreach (Room room in rooms)
				{
					Parameter parameter = null;

					// Input parameters are reset by kind: the two also written by
					// set_bool_parameter in application_DocumentChanged get 0, text ones get the
					// empty string through SetValueString, and the rest go through
					// set_double_parameter with that same empty string.
					if (bCleanInputParameters)
					{
						parameter = room.get_Parameter(_guid_unheated_space_room_parameter);
						if (parameter != null)
						{
							parameter.Set(0);
						}

						parameter = room.get_Parameter(_guid_unheated_space_type_room_parameter);
						if (parameter != null)
						{
							parameter.SetValueString(str_value);
						}

						parameter = room.get_Parameter(_guid_air_renewal_rate_room_parameter);
						if (parameter != null)
						{
							parameter.set_double_parameter(str_value);
						}

						parameter = room.get_Parameter(_guid_regular_surface_room_parameter);
						if (parameter != null)
						{
							parameter.Set(0);
						}

						parameter = room.get_Parameter(_guid_light_need_type_room_parameter);
						if (parameter != null)
						{
							parameter.SetValueString(str_value);
						}

						parameter = room.get_Parameter(_guid_light_need_room_parameter);
						if (parameter != null)
						{
							parameter.set_double_parameter(str_value);
						}
					}

					// Calculated results are reset the same way; the exposed-openings parameter is
					// the only one here set with the integer 0.
					if (bCleanCalculatedParameters)
					{
						parameter = room.get_Parameter(_guid_luminous_autonomy_room_parameter);
						if (parameter != null)
						{
							parameter.set_double_parameter(str_value);
						}

						parameter = room.get_Parameter(_guid_luminous_comfort_room_parameter);
						if (parameter != null)
						{
							parameter.set_double_parameter(str_value);
						}

						parameter = room.get_Parameter(_guid_en12831_transmission_heat_loss_coefficient_room_parameter);
						if (parameter != null)
						{
							parameter.set_double_parameter(str_value);
						}

						parameter = room.get_Parameter(_guid_exposed_openings_room_parameter);
						if (parameter != null)
						{
							parameter.Set(0);
						}

						parameter = room.get_Parameter(_guid_exposed_openings_area_room_parameter);
						if (parameter != null)
						{
							parameter.set_double_parameter(str_value);
						}

						parameter = room.get_Parameter(_guid_en12831_wind_exposure_factor_room_parameter);
						if (parameter != null)
						{
							parameter.set_double_parameter(str_value);
						}

						parameter = room.get_Parameter(_guid_en12831_nominal_thermic_load_room_parameter);
						if (parameter != null)
						{
							parameter.set_double_parameter(str_value);
						}
					}
				}

				if (bUseTransaction)
				{
					transaction.aw_transaction_commit();
				}
			}
			catch (Exception e)
			{
				// The rollback happens only when this method owns the transaction; the exception
				// is shown and logged but not rethrown, so the caller continues as if the reset
				// had finished.
				if (bUseTransaction)
				{
					transaction.aw_transaction_rollback();
				}

				MessageBox.Show("New execption occurs: " + e.ToString());
				Log.AddLogError("CleanRoomParameters", e.ToString());
			}
		}

		#endregion
	}
}
