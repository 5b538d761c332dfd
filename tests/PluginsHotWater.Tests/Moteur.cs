using System;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;

/// <summary>Project changes and outputs of the hot-water plug-in tests (the run: Shared/Moteur.cs).</summary>
static partial class Moteur
{
    /// <summary>Sets one data value of the plug-in element of the given Index.</summary>
    public static XDocument Donnee(this XDocument aProjet, int aIndex, string aNom, object aValeur)
    {
        XElement e = aProjet.Root.Element("Extensions").Elements().First(x => (int)x.Element("Index") == aIndex);
        e.SetElementValue(aNom, Convert.ToString(aValeur, CultureInfo.InvariantCulture));
        return aProjet;
    }

    /// <summary>Applies "Name=value;Name=value" data changes to the plug-in element of the given Index.</summary>
    public static XDocument Donnees(this XDocument aProjet, int aIndex, string aChangements)
    {
        foreach (string c in aChangements.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
            aProjet.Donnee(aIndex, c.Split('=')[0], c.Split('=')[1]);
        return aProjet;
    }

    /// <summary>Sets the demand of step t (Q in Wh) on a generator's service.</summary>
    public static XDocument Besoin(this XDocument aProjet, int aIndex, string aService, int t, double aQ)
    {
        aProjet.Root.Elements("Besoins").First(b => (int)b.Attribute("Generateur") == aIndex && (string)b.Attribute("Service") == aService)
               .Elements("Heure").ElementAt(t).SetAttributeValue("Q", aQ.ToString(CultureInfo.InvariantCulture));
        return aProjet;
    }

    /// <summary>Sets an attribute of the climate row of step t.</summary>
    public static XDocument Climat(this XDocument aProjet, int t, string aNom, double aValeur)
    {
        aProjet.Root.Element("Climat").Elements("Heure").ElementAt(t).SetAttributeValue(aNom, aValeur.ToString(CultureInfo.InvariantCulture));
        return aProjet;
    }

    public static XElement Nominal(this XElement aSorties, int aIndex)
    {
        return Generateur(aSorties, aIndex).Element("Nominal");
    }
}
