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
        var name = $"{id}.gdl";
        return Path.Combine(AppDomainUtil.GetAssemblyDirectory(), name);
    }

    public override void ApplyManufacturerDetails(FamilySymbol symbol, aw_node node, aw_node clone)
    {
        node.Set("Fail", "1");
        node.Set("IsTraceOn", "0");
        node.Add(clone.Get("MFG ID"));

        Parameter? powerCoatParam = symbol.GetParameters("Powder Coat").FirstOrDefault();

        var powerCoatPresent = powerCoatParam == null ? false : true;
        string? powerCoatValue = powerCoatPresent ? powerCoatParam?.AsValueString() : null;
        if (string.IsNullOrEmpty(powerCoatValue))
        {
            powerCoatValue = string.Empty;
        }

        aw_parameter skyLightGlass = clone.Get("CGDFILE");
        string glassText = skyLightGlass._value;
        byte[] bytes = Convert.FromBase64String(glassText);
        glassText = Encoding.UTF8.GetString(bytes);
        glassText = glassText.Replace("POWDER COAT", powerCoatValue);
        glassText = Convert.ToBase64String(Encoding.UTF8.GetBytes(glassText));
        skyLightGlass._value = glassText;
        node.Add(skyLightGlass);

        node.Set("WIDTH", clone.Get("WIDTH")._value);
    }
}
