/*
 * Applies material data from the external transfer object to the active Revit document inside one
 * transaction. Execute boots the application helper, opens the transaction and calls
 * TryImportMaterials. That method reads a flat list of fields separated by character 7, taken in
 * records of nine. For each named material found in the document, it writes its flags, texture,
 * thickness, class and a new thermal asset. It then sends the touched materials' unique ids and
 * names back to the transfer object as one string. The transaction commits only when
 * TryImportMaterials reports success; otherwise it is rolled back.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Common;

namespace teldavik
{
    [Transaction(TransactionMode.Manual)]
    public partial class ImportMaterials : IExternalCommand
    {
        Result IExternalCommand.Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            ApplicationHelper.Is_booted(commandData.Application);

            Document doc = commandData.Application.ActiveUIDocument.Document;
            // Checked before the transaction starts, so a missing transfer object fails the
            // command without opening or rolling back anything.
            if (Aw_Application.AW_transfer_class == null) return Result.Failed;

            Transaction t = new Transaction(doc, "IFC material assignments");
            t.Start();
            try
            {
                // A Failed result, for example when no material was recorded, rolls back every
                // parameter and thermal asset change made so far. The user is notified on both the
                // failure and success paths.
                if (TryImportMaterials(doc) != Result.Succeeded)
                {
                    t.RollBack();
                    Notifier.Notify("IFC material assignments");
                    return Result.Failed;
                }

                t.Commit();

                Notifier.Notify("IFC material assignments");
            }
            catch (Exception e)
            {
                // Any exception also rolls back. The full exception text goes into message, which
                // Revit can show to the user.
                t.RollBack();
                message = e.ToString();
                { Common_debug.Show("Command Failed Because of : " + e); return Result.Failed; };
            }
            return Result.Succeeded;
        }

        /// <summary>
        /// Returns Failed when the transfer object is missing or when no material was recorded;
        /// callers such as Execute must supply an open transaction.
        /// </summary>
        public static Result TryImportMaterials(Document doc)
        {
            if (Aw_Application.AW_transfer_class == null) return Result.Failed;

            StringBuilder sb = new StringBuilder();
            {
                string str = "";
                Aw_Application.AW_transfer_class.Get_list_of_construction_with_missing_thermal_asset(ref str);
                // StringSplitOptions.None keeps empty fields, so field positions stay fixed within
                // each nine-field record.
                string[] materials = str.Split(new[] { (char)7 }, StringSplitOptions.None);

                string matName = "";
                // Only whole records are read. With 19 fields, i takes the values 0 and 9, then
                // stops at 18 because 26 < 19 is false. The trailing field is ignored, and an
                // empty string yields no records.
                for (int i = 0; i + 8 < materials.Length; i += 9)
                {
                    matName = materials[i];

                    bool bAlreadyExists = false;

                    {
                        if (Revit_utilities.Does_material_exist(doc, matName) == true) bAlreadyExists = true;
                    }
                    if (bAlreadyExists == false)
                    {
                        // The first material whose element name equals matName is recorded
                        // unchanged.
                        foreach (var material in new FilteredElementCollector(doc).OfClass(typeof(Material)).Cast<Material>())
                            if (Unicode.Get_element_name(material) == matName)
                            {

                                sb.Append("\u0007" + material.UniqueId + "\u0007" + Unicode.Get_element_name(material));
                                break;
                            }
                    }
                    else
                    {
                        string strRT12_type = materials[i + 1];
                        string strHomogeneous = materials[i + 2];
                        string strTexture = materials[i + 3];

                        string strConductivity = materials[i + 4]; /*W/(m.K)*/
                        string strDensity = materials[i + 5];      /*kg/m3*/
                        string strThickness = materials[i + 6]; /*d en m*/
                        string strHeat_Capacity = materials[i + 7];

                        string sClass = materials[i + 8];

                        Material mat = doc.GetElement(
                            Revit_utilities.Get_material_id(doc, matName)) as Material;

                        Parameter? param = mat.LookupParameter(Aw_Application._guid_is_rt12_insulation_material_parameter);
                        // Any value other than "I", including an empty field, sets the flag to 1.
                        // Only exactly "I" sets it to 0.
                        if (param != null) param.Set(strRT12_type != "I" ? 1 : 0);

                        param = mat.LookupParameter(Aw_Application._guid_homogeneous_material_parameter);
                        if (param != null) param.Set(strHomogeneous != "I" ? 1 : 0);

                        param = mat.LookupParameter(Aw_Application._guid_texture_material_parameter);
                        if (param != null) param.Set(strTexture);

                        param = mat.LookupParameter(Aw_Application._guid_thickness_material_parameter);
                        double value = 0;
                        // Thickness is parsed with the invariant culture, so "0.2" reads as 0.2
                        // metres before conversion to internal units. An unparsable value leaves
                        // the parameter untouched.
                        if (param != null)
                            if (double.TryParse(strThickness, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture,
                                out value))
                                param.Set(Revit_utilities.Revit_to_Internal_unit(value, UnitTypeId.Meters));

                        // Conductivity, density and specific heat are each converted to internal
                        // units and set on this asset only when they parse. Otherwise the asset
                        // keeps its default for that property.
                        ThermalAsset ta = Revit_utilities.Get_material_thermal_asset(Unicode.Get_element_name(mat), ThermalMaterialType.Solid);

                        if (double.TryParse(strConductivity, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture,
                            out value))
                            ta.ThermalConductivity = Revit_utilities.Revit_to_Internal_unit(value, UnitTypeId.WattsPerMeterKelvin);

                        if (double.TryParse(strDensity, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture,
                            out value))
                            ta.Density = Revit_utilities.Revit_to_Internal_unit(value, UnitTypeId.KilogramsPerCubicMeter);

                        if (double.TryParse(strHeat_Capacity, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture,
                            out value))
                            ta.SpecificHeat = Revit_utilities.Revit_to_Internal_unit(value, UnitTypeId.JoulesPerKilogramDegreeCelsius);

                        // on recupere la class et l assigne ensuite 
                        param = mat.LookupParameter(Aw_Application._guid_material_category_parameter);
                        if (param != null)
                        {
                            // The class text from the ninth field is mapped to an integer before
                            // it is stored.
                            int iClass = Method_Get_sMatClass(sClass);
                            param.Set(iClass);
                        }

                        PropertySetElement? propertySetElement = null;
                        Revit_utilities.Create_material_thermal_property_set(doc, ta, ref propertySetElement);
                        // The new property set is assigned only when creation produced one;
                        // otherwise the material keeps its current thermal asset.
                        if (propertySetElement != null) mat.ThermalAssetId = propertySetElement.Id;

                        sb.Append("\u0007" + mat.UniqueId + "\u0007" + Unicode.Get_element_name(mat));
                    }
                }
            }

            if (sb.Length <= 0) return Result.Failed;
            // Drops the leading separator, so the result reads id, name, id, name joined by
            // character 7 with no empty first field.
            sb.Remove(0, 1);
            string matches = sb.ToString();

            Aw_Application.AW_transfer_class.Add_warning_message(matches);
            return Result.Succeeded;
        }
    }
}
