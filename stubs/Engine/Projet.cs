// Stand-in for the calculation engine's project (RT2012/RE2020 RT_Data_Projet): reads a project
// written in this stand-in's own plain XML form.
//
// <RT_Projet Nom="..." Duree="168">                 Duree = number of hourly steps
//   <Climat>                                         one <Heure> per step, repeated cyclically up to Duree
//     <Heure Text="5" Wext="0.005" Rho="1.25" Teau="10" Tciel="-5" Hs="0" Tbase="-7" Isr="0"
//            HL="0" Jour="1" Mois="1" JourSemaine="1"/>    (Isr: irradiance on a solar loop's collectors, W/m2)
//   </Climat>                                        every attribute optional; calendar attributes absent are
//                                                    derived from the step (step 0 = 1 January 00:00, a Monday,
//                                                    365-day year, no summer time); Rho 1.2, Teau 10 by default
//   <Extensions>                                     plug-in data objects: each element as XmlSerializer writes
//     <T5_YACK_TorroTor>...</T5_YACK_TorroTor>       the data class (its XmlRoot name), enums as "0","1",...,
//   </Extensions>                                    matrices as text "1 2 3;4 5 6"
//   <Besoins Generateur="1" Service="Ecs" Theta_amb="20" Theta_amont="7" IdEcs_Seul="1">
//     <Heure Q="1500" Theta_aval="55" Rat="1"/>      demand on the generator whose data has Index 1, one
//   </Besoins>                                       <Heure> per step (cyclic): Service Ch, Fr or Ecs, Q in Wh
//                                                    for all its units, Theta_aval °C, Rat = available power
//                                                    ratio 0..1; Theta_amont defaults to the outdoor temperature,
//                                                    Theta_amb to 20 °C (both may also be given per <Heure>);
//                                                    several <Besoins> run in document order within the hour
//   <Ventilation Unite="2" B2nd="0" Ivent="1">       ventilation unit (data Index 2) and its outlets
//     <Reprise Qv="120" Temp_Int="20" W_Int="0.007" Rho_Int="1.2" Ratfuitevc="0" Aut_Ch_Int="1" Aut_Fr_Int="0" Groupe="1"/>
//     <Soufflage Qv="120" Temp_Int="20" W_Int="0.007" Rho_Souff="1.2" Ratfuitevc="0" Groupe="1"/>
//     <Heure Qsys_ch="800" Qsys_fr="0"/>             heating / cooling (negative) load of the zone, W, per step (cyclic),
//   </Ventilation>                                   shared by the supply outlets in proportion to their flows;
//                                                    flows m3/h (the outlets hold them in m3/s, extraction negative);
//                                                    Qv_ZN / Qv_CH (variable air volume, zone need /
//                                                    heating need) default to Qv; Ivent 1 = ventilated every step
//   <Source_Amont Source="3" Ventilation="2" Generateurs="1 4" Theta_ET="15" B2nd="0"/>
//                                                    upstream source (data Index 3) linked to the extraction unit
//                                                    2 and the generators 1 and 4, whose Theta_amont is then the
//                                                    source's Theta_Amont_Gnr
//   <Ballon Gestion="5" Theta_c="55" Delta_theta="5" Z_reg="1" Volumes="50 50 50 50" Pertes="10 10 10 10"
//           Theta_init="55" P_base="1500" P_appoint="3000">
//     <Heure Soutirage="20"/>                        litres drawn per step (cyclic); zone 0 is the bottom
//   </Ballon>                                        4+ zone hot-water tank run by the thermostat-management
// </RT_Projet>                                       plug-in of Index 5 (base / back-up powers in W, losses W/zone)
// Outputs (RT_Facade.OutputPath): RT_Sorties.xml, one element per plug-in with its hourly and total outputs;
// RT_Entrees.xml, the project with the data objects as read, when Is_AutoWriting_XMLFile is set.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace RT2012
{
    public class RT_Data_Projet
    {
        public string Nom { get; private set; }
        public int Duree { get; private set; }
        /// <summary>The project as read (copied to the outputs when the facade writes its inputs).</summary>
        public XDocument Document { get; private set; }
        /// <summary>Plug-in data elements, deserialised by the facade with the plug-in data classes.</summary>
        public List<XElement> Donnees { get; private set; }
        internal List<XElement> Climat { get; private set; }
        internal List<XElement> Besoins { get; private set; }
        internal List<XElement> Ventilations { get; private set; }
        internal List<XElement> Sources_Amont { get; private set; }
        internal List<XElement> Ballons { get; private set; }

        public RT_Data_Projet()
        {
            Donnees = new List<XElement>();
            Climat = new List<XElement>();
            Besoins = new List<XElement>();
            Ventilations = new List<XElement>();
            Sources_Amont = new List<XElement>();
            Ballons = new List<XElement>();
        }

        public void Load_From_XMLFile(string aPath)
        {
            if (!File.Exists(aPath))
                throw new FileNotFoundException("Fichier projet introuvable : " + aPath, aPath);
            XDocument lDoc;
            try { lDoc = XDocument.Load(aPath); }
            catch (Exception e) { throw new Exception("Fichier projet illisible (" + aPath + ") : " + e.Message, e); }
            XElement lRacine = lDoc.Root;
            if (lRacine == null || lRacine.Name.LocalName != "RT_Projet")
                throw new Exception("Le fichier " + aPath + " n'est pas un projet : l'élément racine doit être <RT_Projet>.");
            Document = lDoc;
            Nom = (string)lRacine.Attribute("Nom") ?? Path.GetFileNameWithoutExtension(aPath);
            Climat = Enfants(lRacine.Element("Climat"), "Heure");
            if (Climat.Count == 0)
                throw new Exception("Le projet " + Nom + " n'a pas de climat : au moins une <Heure> dans <Climat>.");
            Duree = Entier(lRacine, "Duree", Climat.Count);
            if (Duree <= 0)
                throw new Exception("Le projet " + Nom + " a une durée nulle.");
            XElement lExt = lRacine.Element("Extensions");
            Donnees = lExt == null ? new List<XElement>() : lExt.Elements().ToList();
            Besoins = lRacine.Elements("Besoins").ToList();
            Ventilations = lRacine.Elements("Ventilation").ToList();
            Sources_Amont = lRacine.Elements("Source_Amont").ToList();
            Ballons = lRacine.Elements("Ballon").ToList();
            foreach (XElement b in Besoins.Concat(Ballons))
                if (!b.Elements("Heure").Any())
                    throw new Exception("Le projet " + Nom + " : <" + b.Name.LocalName + "> sans <Heure>.");
        }

        private static List<XElement> Enfants(XElement aParent, string aNom)
        {
            return aParent == null ? new List<XElement>() : aParent.Elements(aNom).ToList();
        }

        #region Attribute reading (shared with the facade)

        internal static double Reel(XElement e, string aNom, double aDefaut)
        {
            XAttribute a = e == null ? null : e.Attribute(aNom);
            if (a == null) return aDefaut;
            double v;
            if (!double.TryParse(a.Value, NumberStyles.Float, CultureInfo.InvariantCulture, out v))
                throw new Exception("Valeur non numérique " + aNom + "=\"" + a.Value + "\" dans <" + e.Name.LocalName + ">.");
            return v;
        }

        internal static int Entier(XElement e, string aNom, int aDefaut)
        {
            return (int)Math.Round(Reel(e, aNom, aDefaut));
        }

        internal static double[] Reels(XElement e, string aNom, double[] aDefaut)
        {
            XAttribute a = e == null ? null : e.Attribute(aNom);
            if (a == null) return aDefaut;
            return a.Value.Split(new[] { ' ', ';', '\t' }, StringSplitOptions.RemoveEmptyEntries)
                          .Select(v => double.Parse(v, CultureInfo.InvariantCulture)).ToArray();
        }

        /// <summary>The row of a cyclic hourly series for step t.</summary>
        internal static XElement Ligne(List<XElement> aLignes, int t)
        {
            return aLignes[t % aLignes.Count];
        }

        #endregion
    }
}
