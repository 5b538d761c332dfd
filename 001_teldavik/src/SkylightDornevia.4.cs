using Autodesk.Revit.DB;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace teldavik;

public class SkylightDornevia : Skylight
{ 
    private static string EmptyValue = "";
    private static readonly IList<string> ParameterNamesA = new List<string>
    {
         "4160",
         "4150"
    }.AsReadOnly();
    private static readonly IList<string> ParameterNamesB = new List<string>
    {
         "4060",
        "4050"
    }.AsReadOnly();
    private static readonly IList<string> ParameterNamesC = new List<string>
    {
        
    }.AsReadOnly();
    private static readonly IList<string> ParameterNamesD = new List<string>
    {
        "4180"
      
    }.AsReadOnly();
    private static readonly IList<string> ParameterNamesE = new List<string>
    {
         "4150"
    }.AsReadOnly();
    private static readonly IList<string> ParameterNamesF = new List<string>
    {
          "4160"
    }.AsReadOnly();
    private static readonly IList<string> ParameterNamesG = new List<string>
    {
         "2695",
         "3695"
    }.AsReadOnly();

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
