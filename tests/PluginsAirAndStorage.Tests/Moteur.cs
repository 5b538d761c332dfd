using System;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;

/// <summary>Project changes and outputs of the air and storage plug-in tests (the run: Shared/Moteur.cs).</summary>
static partial class Moteur
{
    /// <summary>Sets a data element of the plug-in element aBalise.</summary>
    public static XDocument Donnee(this XDocument aProjet, string aBalise, string aNom, object aValeur)
    {
        XElement e = aProjet.Root.Element("Extensions").Element(aBalise);
        e.SetElementValue(aNom, Convert.ToString(aValeur, CultureInfo.InvariantCulture));
        return aProjet;
    }

    /// <summary>The output row of step t of the element of the given kind (Generateur, Ventilation ...).</summary>
    public static XElement Pas(this XElement aSorties, string aGenre, int t)
    {
        return aSorties.Element(aGenre).Elements("Pas").First(p => (int)p.Attribute("t") == t);
    }
}
