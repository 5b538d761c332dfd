using System;
using System.Linq;
using System.Xml.Linq;
using Xunit;

/// <summary>Project changes of the multi-service plug-in tests (the run: Shared/Moteur.cs).</summary>
static partial class Moteur
{
    /// <summary>Sets (or adds) the child element aNom of the plug-in data element.</summary>
    public static XDocument Donnee(this XDocument aProjet, string aNom, object aValeur)
    {
        XElement lDonnees = aProjet.Root.Element("Extensions").Elements().First();
        XElement e = lDonnees.Element(aNom);
        if (e == null) lDonnees.Add(new XElement(aNom, aValeur));
        else e.Value = Convert.ToString(aValeur, System.Globalization.CultureInfo.InvariantCulture);
        return aProjet;
    }

    /// <summary>Sets an attribute on every hourly demand row of one service.</summary>
    public static XDocument Besoin(this XDocument aProjet, string aService, string aNom, object aValeur, int aGenerateur = 1)
    {
        foreach (XElement b in aProjet.Root.Elements("Besoins").Where(b => (string)b.Attribute("Service") == aService && (int)b.Attribute("Generateur") == aGenerateur))
            foreach (XElement h in b.Elements("Heure"))
                h.SetAttributeValue(aNom, aValeur);
        return aProjet;
    }

    public static Exception Erreur(XDocument aProjet)
    {
        return Assert.ThrowsAny<Exception>(() => aProjet.Executer());
    }
}
