/*
 * Gives this manufacturer's glass file path and copies details from a cloned node onto the target
 * node, filling the powder-coat placeholder inside the base64 glass text.
 */
using Autodesk.Revit.DB;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace teldavik;

public partial class SkylightDornevia : Skylight
{ 
    public override string GetSkylightGlassFile(string id)
    {
        // The path is the assembly directory plus "<id>.gdl", so id "A12" gives "A12.gdl" in that
        // folder.
        var name = $"{id}.gdl";
        return Path.Combine(AppDomainUtil.GetAssemblyDirectory(), name);
    }

    public override void ApplyManufacturerDetails(FamilySymbol symbol, aw_node node, aw_node clone)
    {
        node.set_parameter("Fail", "1");
        node.set_parameter("IsTraceOn", "0");
        node.add_parameter(clone.get_parameter("MFG ID"));

        Parameter? powerCoatParam = symbol.GetParameters("Powder Coat").FirstOrDefault();

        var powerCoatPresent = powerCoatParam == null ? false : true;
        string? powerCoatValue = powerCoatPresent ? powerCoatParam?.AsValueString() : null;
        // A missing parameter and an empty value both become an empty string, so every "POWDER
        // COAT" occurrence is removed rather than replaced.
        if (string.IsNullOrEmpty(powerCoatValue))
        {
            powerCoatValue = string.Empty;
        }

        aw_parameter skyLightGlass = clone.get_parameter("CGDFILE");
        string glassText = skyLightGlass._value;
        // CGDFILE holds base64 of UTF-8 text that is decoded, edited and re-encoded; invalid
        // base64 throws FormatException before CGDFILE or WIDTH reach the node.
        byte[] bytes = Convert.FromBase64String(glassText);
        glassText = Encoding.UTF8.GetString(bytes);
        glassText = glassText.Replace("POWDER COAT", powerCoatValue);
        glassText = Convert.ToBase64String(Encoding.UTF8.GetBytes(glassText));
        skyLightGlass._value = glassText;
        node.add_parameter(skyLightGlass);

        node.set_parameter("WIDTH", clone.get_parameter("WIDTH")._value);
    }
}
