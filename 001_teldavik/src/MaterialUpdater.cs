using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace teldavik
{
    /// <summary>
    /// IUpdater that fires after a thermal asset is edited.
    /// Compares the thermal conductivity, specific heat and density of every material
    /// using the asset with the values held by AW_transfer_class and forwards the
    /// changed ones so the viewer application reflects the latest material data.
    /// </summary>
    public class MaterialUpdater : IUpdater
    {
        private static AddInId _addInId;
        private static UpdaterId _updaterId;

        /// <summary>
        /// Constructs the updater and builds a stable UpdaterId derived from
        /// the add-in ID and a fixed GUID, so the ID is identical across sessions.
        /// </summary>
        /// <param name="id">The AddInId issued by Revit for this add-in.</param>
        public MaterialUpdater(AddInId id)
        {
            _addInId = id;
            _updaterId = new UpdaterId(_addInId, new Guid("B3C4D5E6-F7A8-9012-3456-789ABCDEF012"));
        }

        /// <summary>
        /// Called by Revit after a thermal asset is modified.
        /// The updater is disabled while it runs. For each changed PropertySetElement
        /// holding a thermal asset, every material that uses it is checked: the stored
        /// value of each property is requested from AW_transfer_class and, when it differs
        /// from the asset, the rounded asset value is pushed as a material_update_g_value
        /// transfer. Values that are empty or non-numeric are skipped.
        /// </summary>
        /// <param name="data">Revit updater context; contains the changed element IDs.</param>
        public void Execute(UpdaterData data)
        {
            Document doc = data.GetDocument();

            if (!doc.IsValidObject || Aw_Application.AW_transfer_class == null)
                return;

            UpdaterRegistry.DisableUpdater(_updaterId);

            int modifiedCount = data.GetModifiedElementIds().Count;
            string valueStr = "";
            double updateValue = 0;

            if (modifiedCount > 0)
            {
                foreach (ElementId elementId in data.GetModifiedElementIds())
                {
                    PropertySetElement tAsset = doc.GetElement(elementId) as PropertySetElement;

                    if (tAsset != null)
                    {
                        // Skip property sets without a thermal asset
                        ThermalAsset thermalAsset = tAsset.GetThermalAsset();

                        if (thermalAsset != null)
                        {
                            FilteredElementCollector collector = new FilteredElementCollector(doc);
                            collector.OfClass(typeof(Material));

                            List<Material> materials = collector.Cast<Material>().Where(a => a.ThermalAssetId == elementId).ToList();

                            foreach (Material material in materials)
                            {
                                // Thermal conductivity
                                Aw_Application.AW_transfer_class.Request_Single_Info
                                    ("material_update_g_value", "mat_update_conductivity", ref valueStr, material.Id);

                                // Skip null or empty string values
                                if (!string.IsNullOrEmpty(valueStr) && double.TryParse(valueStr, System.Globalization.NumberStyles.Any, Aw_Application.revit_number_format, out updateValue))
                                {
                                    updateValue = Math.Round(updateValue, Aw_Application.conductivity_dec_place);

                                    if (Math.Abs(updateValue - thermalAsset.ThermalConductivity) >= 0.0001f)
                                    {
                                        updateValue = Math.Round(thermalAsset.ThermalConductivity, Aw_Application.conductivity_dec_place);

                                        Aw_Application.AW_transfer_class.Transfer_Single_Info
                                            ("material_update_g_value", "mat_update_conductivity", 
                                            updateValue.ToString(Aw_Application.revit_number_format), material.Id);
                                    }
                                }



                                // Heat capacity
                                Aw_Application.AW_transfer_class.Request_Single_Info
                                    ("material_update_g_value", "mat_update_heat_capacity", ref valueStr, material.Id);

                                // Skip null or empty string values
                                if (!string.IsNullOrEmpty(valueStr) && double.TryParse(valueStr, System.Globalization.NumberStyles.Any, Aw_Application.revit_number_format, out updateValue))
                                {
                                    updateValue = Math.Round(updateValue, Aw_Application.heat_capacity_dec_place);

                                    if (Math.Abs(updateValue - thermalAsset.SpecificHeat) >= 0.0001f)
                                    {
                                        updateValue = Math.Round(thermalAsset.SpecificHeat, Aw_Application.heat_capacity_dec_place);

                                        Aw_Application.AW_transfer_class.Transfer_Single_Info
                                            ("material_update_g_value", "mat_update_heat_capacity", 
                                            updateValue.ToString(Aw_Application.revit_number_format), material.Id);
                                    }
                                }



                                // Density
                                Aw_Application.AW_transfer_class.Request_Single_Info
                                    ("material_update_g_value", "mat_update_density", ref valueStr, material.Id);

                                // Skip null or empty string values
                                if (!string.IsNullOrEmpty(valueStr) && double.TryParse(valueStr, System.Globalization.NumberStyles.Any, Aw_Application.revit_number_format, out updateValue))
                                {
                                    updateValue = Math.Round(updateValue, Aw_Application.density_dec_place);

                                    if (Math.Abs(updateValue - thermalAsset.Density) >= 0.0001f)
                                    {
                                        updateValue = Math.Round(thermalAsset.Density, Aw_Application.density_dec_place);

                                        Aw_Application.AW_transfer_class.Transfer_Single_Info
                                            ("material_update_g_value", "mat_update_density", 
                                            updateValue.ToString(Aw_Application.revit_number_format), material.Id);
                                    }
                                }
                            }
                        }
                    }
                }
            }

            UpdaterRegistry.EnableUpdater(_updaterId);
        }

        /// <summary>
        /// Returns a human-readable description shown in Revit's updater registry UI.
        /// </summary>
        public string GetAdditionalInformation()
        {
            return "Updates the Awosome! energy modelling software.";
        }

        /// <summary>
        /// Tells Revit when this updater fires relative to other updaters.
        /// </summary>
        public ChangePriority GetChangePriority()
        {
            return ChangePriority.FreeStandingComponents;
        }

        /// <summary>
        /// Returns the unique ID Revit uses to identify this updater.
        /// </summary>
        public UpdaterId GetUpdaterId()
        {
            return _updaterId;
        }

        /// <summary>
        /// Returns a short display name for the updater shown in the Revit updater registry.
        /// </summary>
        public string GetUpdaterName()
        {
            return "AW_MaterialUpdater";
        }

        /// <summary>
        /// Returns the unique ID for this updater. Used by the add-in entry point
        /// to register filters that bind the updater to material elements.
        /// </summary>
        public static UpdaterId GetId()
        {
            return _updaterId;
        }
    }
}
