/*
 * Maps fixed grille and diffuser family names to category labels for this Skylight subclass, and
 * lazily resolves a "DorneVia" folder under the Revit user root. ParseBimLabel checks the name
 * against seven static lists in a fixed order and returns the label of the first list holding it.
 * The folder path is cached in a static field once the root directory exists.
 */
using System.Collections.Generic;
using System.IO;
using AWLink;
using AWLink.Revit.Document;

namespace teldavik;


public partial class SkylightDornevia : Skylight
{
     /// <summary>
     /// Cached folder path; it stays null until the root directory exists, so each read of
     /// DorneviaFolder retries until then.
     /// </summary>
     private static string? EmptyValue;

    public static string? DorneviaFolder {
        get {
            if (EmptyValue == null)
            {
                string? revitFolder = RevitLink.UserrootDir;
                // A null or missing root gives a null result; once cached, the path is not
                // rechecked.
                if (Directory.Exists(revitFolder))
                {
                    EmptyValue = Path.Combine(revitFolder, "DorneVia");
                }
            }
            return EmptyValue;
        }
    }

    private static readonly IList<string> ParameterNamesA = new List<string>
    {
        "Destination Air Compensator Grille", "Destination Right Angle Grille",
        "Internal Air Transfer Grille", "Passthrough Air Transfer Slotted Face Bar Grille",
        "Transfer Grille"
    };

    private static readonly IList<string> ParameterNamesB = new List<string>
    {
        "Dampered Return/Exhaust Air Grille", "Fixed Bar Return/Exhaust Air Grille"
    };
    
    private static readonly IList<string> ParameterNamesC = new List<string>
    {
        "Dampered Supply Air Grille", "Directional Supply Air Extractor Grille",
        "Directional Supply Air Grille"
    };

    private static readonly IList<string> ParameterNamesD = new List<string>
    {
        "High Level Return/Exhaust Air Grille", "High Level Slotted Face Bar Return Air Grille"
    };

    private static readonly IList<string> ParameterNamesE = new List<string>
    {
        "High Level Diffusing Supply Air Diffuser", "High Level Diffusing Supply Air Grille"
    };

    private static readonly IList<string> ParameterNamesF = new List<string>
    {
        "Linear Supply Air Diffuser Grille Rectangular Frame Single Direction"
    };

    private static readonly IList<string> ParameterNamesG = new List<string>
    {
        "Rectangular Normal Bar Return Air Grille"
    };
    
    /// <summary>
    /// Matching is exact and case-sensitive, so "transfer grille" or a null name falls through to
    /// "UNKNOWN"; this never returns null.
    /// </summary>
    public override string? ParseBimLabel(string name)
    {
        if (ParameterNamesA.Contains(name))
        {
            // Air-transfer grilles get "DISCARD" rather than a supply or return label.
            return "DISCARD";
        }
        if (ParameterNamesB.Contains(name))
        {
            return "STATIC REGAIN";
        }
        if (ParameterNamesC.Contains(name))
        {
            return "STATIC SUPPLY";
        }
        if (ParameterNamesD.Contains(name))
        {
            return "HIGH WALL REGAIN";
        }
        if (ParameterNamesE.Contains(name))
        {
            return "HIGH WALL SUPPLY";
        }
        if (ParameterNamesF.Contains(name))
        {
            return "DIFFUSER SUPPLY";
        }
        if (ParameterNamesG.Contains(name))
        {
            return "CEILING VENT";
        }
        return "UNKNOWN";
    }
}
