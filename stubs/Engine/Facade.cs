// Stand-in for the calculation engine's facade (RT2012.RT_Facade, and RE2020.RT_Facade through the
// same implementation): loads the plug-in assemblies of a folder, pairs each engine class with its
// data class through their MEF [Export] and ExportMetadata("DataType"), and drives them hour by
// hour on a project (RT_Data_Projet). The figures are those of the plug-ins' own code.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using System.Xml.Serialization;
using RT2012.Extensions;

namespace RT2012
{
    public delegate void D_Receive_Status(object sender, string aMessage);

    /// <summary>aTSimul: 0-based step; aDureeSimul: number of steps.</summary>
    public delegate void D_Receive_Timer(object sender, int aTSimul, int aDureeSimul);

    public class RT_Facade
    {
        public const string Fichier_Sorties = "RT_Sorties.xml";
        public const string Fichier_Entrees = "RT_Entrees.xml";

        private readonly string m_Dossier;
        private readonly Dictionary<string, Type> m_Types_Donnees = new Dictionary<string, Type>();
        private readonly Dictionary<string, Type> m_Types_Moteurs = new Dictionary<string, Type>();
        private readonly List<string> m_Messages_Chargement = new List<string>();

        public string OutputPath { get; set; }
        public bool Is_AutoWriting_XMLFile { get; set; }
        public event D_Receive_Status ReceiveStatusMessage;
        public event D_Receive_Timer ReceiveTimeStep;

        public RT_Facade(string aExtensionsDir)
        {
            m_Dossier = aExtensionsDir;
            OutputPath = Path.GetTempPath();
            AppDomain.CurrentDomain.AssemblyResolve += Resoudre;
            Charger_Extensions();
        }

        #region Loading

        private Assembly Resoudre(object sender, ResolveEventArgs args)
        {
            AssemblyName lNom = new AssemblyName(args.Name);
            Assembly lMoteur = typeof(RT_Facade).Assembly;
            if (lNom.Name == lMoteur.GetName().Name) return lMoteur;
            string lChemin = Path.Combine(Path.GetFullPath(m_Dossier), lNom.Name + ".dll");
            return File.Exists(lChemin) ? Assembly.LoadFrom(lChemin) : null;
        }

        private void Charger_Extensions()
        {
            if (!Directory.Exists(m_Dossier))
            {
                m_Messages_Chargement.Add("Dossier d'extensions introuvable : " + Path.GetFullPath(m_Dossier));
                return;
            }
            string lMoteur = typeof(RT_Facade).Assembly.GetName().Name;
            foreach (string lFichier in Directory.GetFiles(m_Dossier, "*.dll").OrderBy(f => f, StringComparer.Ordinal))
            {
                Type[] lTypes;
                try
                {
                    if (AssemblyName.GetAssemblyName(lFichier).Name == lMoteur) continue;
                    lTypes = Assembly.LoadFrom(lFichier).GetTypes();
                }
                catch (ReflectionTypeLoadException e)
                {
                    lTypes = e.Types.Where(t => t != null).ToArray();
                    m_Messages_Chargement.Add("Extension " + Path.GetFileName(lFichier) + " chargée en partie : " + e.LoaderExceptions.First().Message);
                }
                catch (Exception e)
                {
                    m_Messages_Chargement.Add("Extension " + Path.GetFileName(lFichier) + " ignorée : " + e.Message);
                    continue;
                }
                foreach (Type t in lTypes)
                    Enregistrer(t);
            }
        }

        private void Enregistrer(Type t)
        {
            if (!t.GetCustomAttributes(typeof(ExportAttribute), false).Any()) return;
            ExportMetadataAttribute lMeta = t.GetCustomAttributes(typeof(ExportMetadataAttribute), false)
                                             .Cast<ExportMetadataAttribute>().FirstOrDefault(m => m.Name == "DataType");
            if (lMeta != null)
            {
                m_Types_Moteurs[Convert.ToString(lMeta.Value)] = t;
                return;
            }
            XmlRootAttribute lRacine = (XmlRootAttribute)t.GetCustomAttributes(typeof(XmlRootAttribute), false).FirstOrDefault();
            string lBalise = lRacine != null && !string.IsNullOrEmpty(lRacine.ElementName) ? lRacine.ElementName : t.Name;
            m_Types_Donnees[lBalise] = t;
        }

        #endregion

        #region Elements of a run

        private enum Genre { Generateur, Ventilation, Source_Amont, Gestion_Ballon }

        private class Element
        {
            public object Moteur, Donnees;
            public int Index;
            public string Nom, Balise;
            public Genre Genre;
            public XElement Sorties;
        }

        private class Besoin
        {
            public Element Gen;
            public string Service;
            public MethodInfo Run;
            public XElement Def;
            public List<XElement> Heures;
            public Dictionary<string, double> Totaux = new Dictionary<string, double>();
        }

        private class Ballon
        {
            public Element Gestion;
            public List<XElement> Heures;
            public double[] V, Pertes, Theta, Theta_h_1, Theta_h_2;
            public double Theta_c, Delta_theta, P_base, P_appoint, Q_base, Q_appoint;
            public int Z_reg;
        }

        private RT_Data_Projet m_Projet;
        private int m_Pas;
        private XElement m_Climat;
        private List<Element> m_Elements;

        private void Statut(string aMessage)
        {
            D_Receive_Status h = ReceiveStatusMessage;
            if (h != null) h(this, aMessage);
        }

        private static string Cle(Element e) { return "<" + e.Balise + "> Index " + e.Index; }

        #endregion

        #region Climate and calendar of the current step

        static readonly int[] s_Jours_Mois = { 31, 28, 31, 30, 31, 30, 31, 31, 30, 31, 30, 31 };

        private double Valeur_Climat(RT_Types_SortiesClimat k)
        {
            switch (k)
            {
                case RT_Types_SortiesClimat.Text: return RT_Data_Projet.Reel(m_Climat, "Text", 0);
                case RT_Types_SortiesClimat.TEMP_EXT_BASE: return RT_Data_Projet.Reel(m_Climat, "Tbase", -7);
                case RT_Types_SortiesClimat.Teau: return RT_Data_Projet.Reel(m_Climat, "Teau", 10);
                case RT_Types_SortiesClimat.Masse_volumique: return RT_Data_Projet.Reel(m_Climat, "Rho", 1.2);
                case RT_Types_SortiesClimat.Humidite_Specifique: return RT_Data_Projet.Reel(m_Climat, "Wext", 0.005);
                case RT_Types_SortiesClimat.Hs: return RT_Data_Projet.Reel(m_Climat, "Hs", 0);
                case RT_Types_SortiesClimat.Te_ciel: return RT_Data_Projet.Reel(m_Climat, "Tciel", RT_Data_Projet.Reel(m_Climat, "Text", 0));
                default: return 0;
            }
        }

        private double Valeur_Calendrier(RT_Types_SortiesCalendrier k)
        {
            int lJourAn = (m_Pas / 24) % 365, lMois = 0;
            while (lJourAn >= s_Jours_Mois[lMois]) { lJourAn -= s_Jours_Mois[lMois]; lMois++; }
            switch (k)
            {
                case RT_Types_SortiesCalendrier.HL:
                case RT_Types_SortiesCalendrier.Heure_Hiver: return RT_Data_Projet.Entier(m_Climat, "HL", m_Pas % 24);
                case RT_Types_SortiesCalendrier.Mois: return RT_Data_Projet.Entier(m_Climat, "Mois", lMois + 1);
                case RT_Types_SortiesCalendrier.Jour_du_mois: return RT_Data_Projet.Entier(m_Climat, "Jour", lJourAn + 1);
                case RT_Types_SortiesCalendrier.Jour_de_la_semaine: return RT_Data_Projet.Entier(m_Climat, "JourSemaine", (m_Pas / 24) % 7 + 1);
                case RT_Types_SortiesCalendrier.Pastemps: return m_Pas;
                default: return 0;
            }
        }

        /// <summary>Assigns every [RT_SortieClimat] / [RT_SortieCalendrier] ISortieMoteur property of a plug-in.</summary>
        private void Alimenter_Sorties(object aMoteur)
        {
            foreach (PropertyInfo p in aMoteur.GetType().GetProperties(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic))
            {
                if (!p.PropertyType.IsGenericType || p.PropertyType.GetGenericTypeDefinition() != typeof(ISortieMoteur<>)) continue;
                Func<double> lSource = null;
                RT_SortieClimatAttribute c = (RT_SortieClimatAttribute)p.GetCustomAttributes(typeof(RT_SortieClimatAttribute), true).FirstOrDefault();
                RT_SortieCalendrierAttribute d = (RT_SortieCalendrierAttribute)p.GetCustomAttributes(typeof(RT_SortieCalendrierAttribute), true).FirstOrDefault();
                if (c != null) { RT_Types_SortiesClimat k = c.Type; lSource = () => Valeur_Climat(k); }
                else if (d != null) { RT_Types_SortiesCalendrier k = d.Type; lSource = () => Valeur_Calendrier(k); }
                if (lSource == null || p.GetSetMethod(true) == null) continue;
                Type lSortie = typeof(Sortie<>).MakeGenericType(p.PropertyType.GetGenericArguments()[0]);
                Acces.Ecrire(aMoteur, p, Activator.CreateInstance(lSortie, lSource));
            }
        }

        #endregion

        #region Binding

        private Element Lier(XElement aBalise)
        {
            string lBalise = aBalise.Name.LocalName;
            Type lTypeDonnees;
            if (!m_Types_Donnees.TryGetValue(lBalise, out lTypeDonnees))
                throw new Exception("L'élément <" + lBalise + "> du projet ne correspond à aucune extension du dossier '" + m_Dossier
                                    + "' (données connues : " + (m_Types_Donnees.Count == 0 ? "aucune" : string.Join(", ", m_Types_Donnees.Keys.OrderBy(k => k))) + ").");
            object lDonnees;
            try
            {
                using (var r = aBalise.CreateReader())
                    lDonnees = new XmlSerializer(lTypeDonnees).Deserialize(r);
            }
            catch (Exception e)
            {
                string lMsg = e.Message;
                for (Exception i = e.InnerException; i != null; i = i.InnerException) lMsg += " " + i.Message;
                throw new Exception("Données <" + lBalise + "> illisibles : " + lMsg, e);
            }
            Type lTypeMoteur;
            if (!m_Types_Moteurs.TryGetValue(lTypeDonnees.FullName, out lTypeMoteur))
                throw new Exception("Aucun moteur d'extension n'a pour DataType \"" + lTypeDonnees.FullName + "\" (données <" + lBalise + ">).");
            object lMoteur = Activator.CreateInstance(lTypeMoteur, true);
            PropertyInfo lData = Acces.Propriete(lTypeMoteur, "Data");
            if (lData == null || lData.GetSetMethod(true) == null)
                throw new Exception("Le moteur " + lTypeMoteur.FullName + " n'a pas de propriété Data modifiable.");
            try { Acces.Ecrire(lMoteur, lData, lDonnees); }
            catch (Exception e) { throw new Exception("Le moteur " + lTypeMoteur.FullName + " refuse les données <" + lBalise + "> : " + e.Message, e); }
            Alimenter_Sorties(lMoteur);

            Element lElt = new Element { Moteur = lMoteur, Donnees = lDonnees, Balise = lBalise };
            lElt.Index = (int)(Acces.LireReel(lDonnees, "Index") ?? 0);
            object lNom = Acces.Lire(lDonnees, Acces.Propriete(lTypeDonnees, "Name"));
            lElt.Nom = lNom == null ? lBalise : lNom.ToString();
            if (lMoteur is IMoteur_Ventilation_Mecanique || Acces.Methode(lTypeMoteur, "Calcul_Debits_PartieII", 0) != null) lElt.Genre = Genre.Ventilation;
            else if (lMoteur is IMoteur_Source_Amont || Acces.Methode(lTypeMoteur, "Run_Temp_Amont", 0) != null) lElt.Genre = Genre.Source_Amont;
            else if (Acces.Methode(lTypeMoteur, "Zone_Recoit_Chaleur", 11) != null) lElt.Genre = Genre.Gestion_Ballon;
            else lElt.Genre = Genre.Generateur;
            lElt.Sorties = new XElement(lElt.Genre.ToString(), new XAttribute("Index", lElt.Index), new XAttribute("Nom", lElt.Nom),
                                        new XAttribute("Donnees", lTypeDonnees.FullName), new XAttribute("Moteur", lTypeMoteur.FullName));
            return lElt;
        }

        private Element Trouver(int aIndex, Genre aGenre, string aOu)
        {
            Element e = m_Elements.FirstOrDefault(x => x.Index == aIndex && x.Genre == aGenre);
            if (e == null)
                throw new Exception(aOu + " : aucune extension de type " + aGenre + " d'Index " + aIndex + " dans le projet.");
            return e;
        }

        private static void Ajouter_A_Liste(object aMoteur, string aNom, object aObjet)
        {
            PropertyInfo p = Acces.Propriete(aMoteur.GetType(), aNom);
            if (p == null) return;
            IList l = Acces.Lire(aMoteur, p) as IList;
            if (l == null && p.GetSetMethod(true) != null)
            {
                l = (IList)Activator.CreateInstance(p.PropertyType.IsInterface ? typeof(List<>).MakeGenericType(p.PropertyType.GetGenericArguments()) : p.PropertyType);
                Acces.Ecrire(aMoteur, p, l);
            }
            if (l != null) l.Add(aObjet);
        }

        /// <summary>Supply and extract outlets of each ventilation unit.</summary>
        private readonly Dictionary<Element, List<Bouche_Soufflage>> m_Soufflages = new Dictionary<Element, List<Bouche_Soufflage>>();
        private readonly Dictionary<Element, List<Bouche_Reprise>> m_Reprises = new Dictionary<Element, List<Bouche_Reprise>>();
        /// <summary>Hourly loads (Qsys_ch, Qsys_fr) of the zone each ventilation unit serves.</summary>
        private readonly Dictionary<Element, List<XElement>> m_Charges_Ventilation = new Dictionary<Element, List<XElement>>();

        private void Lier_Ventilation(XElement v)
        {
            Element e = Trouver(RT_Data_Projet.Entier(v, "Unite", 0), Genre.Ventilation, "<Ventilation>");
            foreach (XElement b in v.Elements("Reprise"))
            {
                Bouche_Reprise r = new Bouche_Reprise
                {
                    Qv_Base = RT_Data_Projet.Reel(b, "Qv", 0), Qv_ZN_Base = RT_Data_Projet.Reel(b, "Qv_ZN", RT_Data_Projet.Reel(b, "Qv", 0)), Qv_CH_Base = RT_Data_Projet.Reel(b, "Qv_CH", RT_Data_Projet.Reel(b, "Qv", 0)),
                    Temp_Int = RT_Data_Projet.Reel(b, "Temp_Int", 20), W_Int = RT_Data_Projet.Reel(b, "W_Int", 0.007),
                    Rho_Int = RT_Data_Projet.Reel(b, "Rho_Int", 1.2), Ratfuitevc = RT_Data_Projet.Reel(b, "Ratfuitevc", 0), Index_Groupe = RT_Data_Projet.Entier(b, "Groupe", 1),
                    Aut_Ch_Int = RT_Data_Projet.Entier(b, "Aut_Ch_Int", 1), Aut_Fr_Int = RT_Data_Projet.Entier(b, "Aut_Fr_Int", 0),
                    Aut_Fr_Int_pro = RT_Data_Projet.Entier(b, "Aut_Fr_Int", 0) == 1, Theta_op_h_1 = RT_Data_Projet.Reel(b, "Temp_Int", 20), R_rep = RT_Data_Projet.Reel(b, "R", 0),
                };
                r.Calcul_Debits_Volumiques(); r.Calcul_Massique_Specifique();
                if (!m_Reprises.ContainsKey(e)) m_Reprises[e] = new List<Bouche_Reprise>();
                m_Reprises[e].Add(r);
                Ajouter_A_Liste(e.Moteur, "Ventil_Specifique_Repris_Collection", r);
            }
            foreach (XElement b in v.Elements("Soufflage"))
            {
                Bouche_Soufflage s = new Bouche_Soufflage
                {
                    Qv_Base = RT_Data_Projet.Reel(b, "Qv", 0), Qv_ZN_Base = RT_Data_Projet.Reel(b, "Qv_ZN", RT_Data_Projet.Reel(b, "Qv", 0)), Qv_CH_Base = RT_Data_Projet.Reel(b, "Qv_CH", RT_Data_Projet.Reel(b, "Qv", 0)),
                    Temp_Int = RT_Data_Projet.Reel(b, "Temp_Int", 20), W_Int = RT_Data_Projet.Reel(b, "W_Int", 0.007),
                    Rho_Souff = RT_Data_Projet.Reel(b, "Rho_Souff", 1.2), Ratfuitevc = RT_Data_Projet.Reel(b, "Ratfuitevc", 0), Index_Groupe = RT_Data_Projet.Entier(b, "Groupe", 1),
                    R_souf = RT_Data_Projet.Reel(b, "R", 0), Temp_Souff = RT_Data_Projet.Reel(b, "Temp_Int", 20),
                };
                s.Calcul_Debits_Volumiques(); s.Calcul_Massique_Specifique();
                if (!m_Soufflages.ContainsKey(e)) m_Soufflages[e] = new List<Bouche_Soufflage>();
                m_Soufflages[e].Add(s);
                Ajouter_A_Liste(e.Moteur, "Ventil_Specifique_Soufflage_Collection", s);
            }
            Acces.EcrireSiPresent(e.Moteur, "B2nd", RT_Data_Projet.Reel(v, "B2nd", 0));
            Acces.EcrireSiPresent(e.Moteur, "Ivent", Enumerable.Repeat(RT_Data_Projet.Entier(v, "Ivent", 1), m_Projet.Duree).ToArray());
            m_Charges_Ventilation[e] = v.Elements("Heure").ToList();
        }

        private List<Element> Lier_Source(XElement s)
        {
            Element e = Trouver(RT_Data_Projet.Entier(s, "Source", 0), Genre.Source_Amont, "<Source_Amont>");
            if (s.Attribute("Ventilation") != null)
                Acces.EcrireSiPresent(e.Moteur, "VMC_DF_SF_Extraction", Trouver(RT_Data_Projet.Entier(s, "Ventilation", 0), Genre.Ventilation, "<Source_Amont>").Moteur);
            List<Element> lGens = RT_Data_Projet.Reels(s, "Generateurs", new double[0])
                                                .Select(i => Trouver((int)i, Genre.Generateur, "<Source_Amont>")).ToList();
            Acces.EcrireSiPresent(e.Moteur, "Generateurs_Thermodynamiques_connectes",
                                  lGens.Select(g => g.Moteur).OfType<IMoteur_Generateur_Thermodynamique>().ToList());
            foreach (Element g in lGens)
                Acces.EcrireSiPresent(g.Moteur, "Source_Amont", e.Moteur);
            Acces.EcrireSiPresent(e.Moteur, "Theta_ET", RT_Data_Projet.Reel(s, "Theta_ET", 15));
            Acces.EcrireSiPresent(e.Moteur, "B2nd", RT_Data_Projet.Reel(s, "B2nd", 0));
            return lGens;
        }

        private Besoin Lier_Besoin(XElement b)
        {
            Element g = Trouver(RT_Data_Projet.Entier(b, "Generateur", 0), Genre.Generateur, "<Besoins>");
            string lService = (string)b.Attribute("Service") ?? "";
            MethodInfo lRun = Acces.Methode(g.Moteur.GetType(), "Run_" + lService, 3);
            if (lRun == null)
                throw new Exception("Le moteur " + g.Moteur.GetType().FullName + " n'a pas de Run_" + lService + " (" + Cle(g) + ").");
            return new Besoin { Gen = g, Service = lService, Run = lRun, Def = b, Heures = b.Elements("Heure").ToList() };
        }

        private Ballon Lier_Ballon(XElement b)
        {
            Ballon l = new Ballon { Gestion = Trouver(RT_Data_Projet.Entier(b, "Gestion", 0), Genre.Gestion_Ballon, "<Ballon>"), Heures = b.Elements("Heure").ToList() };
            l.V = RT_Data_Projet.Reels(b, "Volumes", new double[] { 50, 50, 50, 50 });
            l.Pertes = RT_Data_Projet.Reels(b, "Pertes", new double[l.V.Length]);
            if (l.V.Length < 4 || l.Pertes.Length != l.V.Length || l.V.Any(x => x <= 0))
                throw new Exception("<Ballon> : au moins 4 zones de volume non nul, autant de pertes que de volumes.");
            l.Theta_c = RT_Data_Projet.Reel(b, "Theta_c", 55);
            l.Delta_theta = RT_Data_Projet.Reel(b, "Delta_theta", 5);
            l.Z_reg = RT_Data_Projet.Entier(b, "Z_reg", 1);
            l.P_base = RT_Data_Projet.Reel(b, "P_base", 0);
            l.P_appoint = RT_Data_Projet.Reel(b, "P_appoint", 0);
            l.Theta = Enumerable.Repeat(RT_Data_Projet.Reel(b, "Theta_init", l.Theta_c), l.V.Length).ToArray();
            l.Theta_h_1 = (double[])l.Theta.Clone();
            l.Theta_h_2 = (double[])l.Theta.Clone();
            return l;
        }

        #endregion

        #region Run

        private void Cycle(Element e, string aMethode, EventArgs aArgs)
        {
            MethodInfo m = Acces.Methode(e.Moteur.GetType(), aMethode, aArgs == null ? 0 : 2);
            if (m == null) return;
            try { Acces.Appeler(e.Moteur, m, aArgs == null ? new object[0] : new object[] { this, aArgs }); }
            catch (Exception x) { throw new Exception(aMethode + " de " + Cle(e) + " (" + e.Moteur.GetType().Name + ") : " + x.Message, x); }
        }

        static readonly string[] s_Sorties_Gen = { "Q_fou", "Q_cons", "Qrest", "Qprelec", "Waux_Pro", "Waux_Am", "Taux_Charge", "Phi_Rejet", "Phi_vc", "Pmax", "R_fonctecs", "Eta_eff", "Rat_Fonct_ECS", "p_p", "p_sol" };
        static readonly string[] s_Sorties_Vent = { "C_Vent", "Q_Chaud", "Q_Froid", "Q_Chaud_Antigel", "Q_Chaud_Humidificateur", "Q_Chaud_Prechaud", "T_Extrait", "Qm_Air_Extrait", "Aut_Ch", "Aut_Fr", "T_air_int_moy" };
        static readonly string[] s_Sorties_Soufflage = { "Qv_souf", "Qv_souf_cond", "Qm", "Temp_Souff", "Rho_Souff", "Qsys_ch", "Qsys_fr", "C_vent_Qv" };
        static readonly string[] s_Sorties_Reprise = { "Qv_rep", "Qv_rep_cond", "Qm", "C_vent_Qv" };
        static readonly string[] s_Sorties_Source = { "Theta_Amont_Gnr", "Theta_be", "Pvent_Gaine", "Pvent_Tour", "Ppompes_Tour" };

        private static void Ajouter_Sorties(XElement aLigne, object aMoteur, IEnumerable<string> aNoms)
        {
            foreach (string n in aNoms)
            {
                double? v = Acces.LireReel(aMoteur, n);
                if (v.HasValue) aLigne.Add(new XAttribute(n, v.Value));
            }
        }

        private static string Nom_Energie(RT_Types_Energies k)
        {
            switch (k)
            {
                case RT_Types_Energies.Electricite: return "Electricite";
                case RT_Types_Energies.Gaz: return "Gaz";
                case RT_Types_Energies.Auxiliaires: return "Auxiliaires";
                default: return "Energie_" + (int)k;
            }
        }

        private static void Cumuler(Dictionary<string, double> aTotaux, string aCle, double aValeur)
        {
            double v;
            aTotaux.TryGetValue(aCle, out v);
            aTotaux[aCle] = v + aValeur;
        }

        private void Executer_Besoin(Besoin b, Dictionary<Element, double> aTheta_Amont_Source)
        {
            XElement h = RT_Data_Projet.Ligne(b.Heures, m_Pas);
            double lQ = RT_Data_Projet.Reel(h, "Q", 0), lAval = RT_Data_Projet.Reel(h, "Theta_aval", b.Service == "Ecs" ? 55 : b.Service == "Fr" ? 7 : 35);
            double lRat = RT_Data_Projet.Reel(h, "Rat", 1);
            object g = b.Gen.Moteur;
            Acces.EcrireSiPresent(g, "Theta_amb", RT_Data_Projet.Reel(h, "Theta_amb", RT_Data_Projet.Reel(b.Def, "Theta_amb", 20)));
            double lAmont;
            if (!aTheta_Amont_Source.TryGetValue(b.Gen, out lAmont))
                lAmont = RT_Data_Projet.Reel(h, "Theta_amont", RT_Data_Projet.Reel(b.Def, "Theta_amont", Valeur_Climat(RT_Types_SortiesClimat.Text)));
            Acces.EcrireSiPresent(g, "Theta_amont", lAmont);
            // A double-service generator shows the engine its inner heating and hot-water generators: their upstream temperature too.
            IMoteur_Generateur_Thermodynamique_Double_service lDs = g as IMoteur_Generateur_Thermodynamique_Double_service;
            if (lDs != null) { lDs.Generateur_Thermo_Chauffage.Theta_amont = lAmont; lDs.Generateur_Thermo_ECS.Theta_amont = lAmont; }
            if (b.Service == "Ecs") Acces.EcrireSiPresent(g, "IdEcs_Seul", RT_Data_Projet.Entier(b.Def, "IdEcs_Seul", 1));
            // Solar loop: irradiance on the collector plane this hour (W/m2).
            if (g is Extensions.Boucle_Solaire.IMoteur_Boucle_Solaire) Acces.EcrireSiPresent(g, "Isr_star", RT_Data_Projet.Reel(m_Climat, "Isr", 0));
            if (b.Service == "Fr" && b.Def.Attribute("Id_Refroidi") != null) Acces.EcrireSiPresent(g, "Id_Refroidi", RT_Data_Projet.Entier(b.Def, "Id_Refroidi", 1));
            object lRetour;
            try { lRetour = Acces.Appeler(g, b.Run, lQ, lAval, lRat); }
            catch (Exception x) { throw new Exception("Run_" + b.Service + " de " + Cle(b.Gen) + " au pas " + m_Pas + " : " + x.Message, x); }

            XElement lLigne = new XElement("Pas", new XAttribute("t", m_Pas), new XAttribute("Service", b.Service),
                                           new XAttribute("Q_req", lQ), new XAttribute("Theta_aval", lAval), new XAttribute("Theta_amont", lAmont),
                                           new XAttribute("Rat", lRat), new XAttribute("Retour", Convert.ToDouble(lRetour)));
            Ajouter_Sorties(lLigne, g, s_Sorties_Gen);
            Cumuler(b.Totaux, "Q_req", lQ);
            foreach (XAttribute a in lLigne.Attributes().Where(a => s_Sorties_Gen.Contains(a.Name.LocalName)))
                Cumuler(b.Totaux, a.Name.LocalName, (double)a);
            RT_Consommations_Energies lCef = Acces.Lire(g, Acces.Propriete(g.GetType(), "Q_Cef_" + b.Service)) as RT_Consommations_Energies;
            if (lCef != null)
                foreach (var kv in lCef.Valeurs)
                {
                    lLigne.Add(new XAttribute("Cef_" + Nom_Energie(kv.Key), kv.Value));
                    Cumuler(b.Totaux, "Cef_" + Nom_Energie(kv.Key), kv.Value);
                }
            b.Gen.Sorties.Add(lLigne);
        }

        private void Executer_Ballon(Ballon b)
        {
            const double Rho_Cp_Eau = 1.163; // Wh/(L.K)
            int n = b.V.Length;
            object lGestion = b.Gestion.Moteur;
            MethodInfo lCalcul_fp = Acces.Methode(lGestion.GetType(), "Calcul_de_f_p", 0);
            MethodInfo lZone = Acces.Methode(lGestion.GetType(), "Zone_Recoit_Chaleur", 11);
            double lSoutirage = RT_Data_Projet.Reel(RT_Data_Projet.Ligne(b.Heures, m_Pas), "Soutirage", 0);
            double lTeau = Valeur_Climat(RT_Types_SortiesClimat.Teau);
            int lFp = Convert.ToInt32(Acces.Appeler(lGestion, lCalcul_fp));
            bool[] lBase = new bool[n], lAppoint = new bool[n];
            for (int z = 0; z < n; z++)
            {
                lBase[z] = lFp == 1 && (bool)Acces.Appeler(lGestion, lZone, z, true, b.Theta_c, Rho_Cp_Eau, lSoutirage, b.Z_reg, b.Delta_theta, b.Theta_h_1, b.Theta_h_2, b.V, b.Pertes);
                lAppoint[z] = (bool)Acces.Appeler(lGestion, lZone, z, false, b.Theta_c, Rho_Cp_Eau, lSoutirage, b.Z_reg, b.Delta_theta, b.Theta_h_1, b.Theta_h_2, b.V, b.Pertes);
            }
            // Draw-off: each zone (0 = bottom) takes the share of the zone below, the bottom takes cold water; then the losses.
            double[] t = (double[])b.Theta.Clone();
            for (int z = n - 1; z >= 0; z--)
            {
                double lDessous = z == 0 ? lTeau : b.Theta[z - 1];
                t[z] += Math.Min(1.0, lSoutirage / b.V[z]) * (lDessous - t[z]);
                t[z] -= b.Pertes[z] / (b.V[z] * Rho_Cp_Eau);
            }
            // Heating of the zones allowed this hour, up to the set point, with the base power then the back-up power.
            double lBase_Dispo = b.P_base, lAppoint_Dispo = b.P_appoint, lQb = 0, lQa = 0;
            for (int z = 0; z < n; z++)
            {
                double lBesoin = Math.Max(0, (b.Theta_c - t[z]) * b.V[z] * Rho_Cp_Eau);
                if (lBase[z]) { double q = Math.Min(lBesoin, lBase_Dispo); lBase_Dispo -= q; lBesoin -= q; lQb += q; t[z] += q / (b.V[z] * Rho_Cp_Eau); }
                if (lAppoint[z]) { double q = Math.Min(lBesoin, lAppoint_Dispo); lAppoint_Dispo -= q; lQa += q; t[z] += q / (b.V[z] * Rho_Cp_Eau); }
            }
            b.Theta_h_2 = b.Theta_h_1;
            b.Theta_h_1 = t;
            b.Theta = (double[])t.Clone();
            b.Q_base += lQb; b.Q_appoint += lQa;
            b.Gestion.Sorties.Add(new XElement("Pas", new XAttribute("t", m_Pas), new XAttribute("f_p", lFp), new XAttribute("Soutirage", lSoutirage),
                new XAttribute("Base", string.Join(" ", lBase.Select(x => x ? 1 : 0))), new XAttribute("Appoint", string.Join(" ", lAppoint.Select(x => x ? 1 : 0))),
                new XAttribute("Q_base", lQb), new XAttribute("Q_appoint", lQa), new XAttribute("Theta_z", string.Join(" ", t.Select(x => x.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture))))));
        }

        /// <summary>Runs the whole simulation of the project and writes its outputs into OutputPath; throws on a project it can't run.</summary>
        public void Run_From_Project(RT_Data_Projet aProjet)
        {
            if (aProjet == null || aProjet.Document == null)
                throw new Exception("Projet non chargé : appeler Load_From_XMLFile avant Run_From_Project.");
            foreach (string m in m_Messages_Chargement) Statut(m);
            Statut("Extensions : " + m_Types_Moteurs.Count + " moteur(s), " + m_Types_Donnees.Count + " donnée(s) dans '" + m_Dossier + "'");
            m_Projet = aProjet;
            m_Pas = 0;
            m_Climat = RT_Data_Projet.Ligne(aProjet.Climat, 0);
            m_Soufflages.Clear(); m_Reprises.Clear(); m_Charges_Ventilation.Clear();
            if (aProjet.Donnees.Count == 0)
                throw new Exception("Le projet " + aProjet.Nom + " ne contient aucune donnée d'extension (<Extensions> vide).");
            m_Elements = aProjet.Donnees.Select(Lier).ToList();
            foreach (var d in m_Elements.GroupBy(e => new { e.Index, e.Genre }).Where(g => g.Count() > 1))
                throw new Exception("Deux extensions de type " + d.Key.Genre + " ont l'Index " + d.Key.Index + ".");
            foreach (XElement v in aProjet.Ventilations) Lier_Ventilation(v);
            var lSources = aProjet.Sources_Amont.Select(s => new { Source = Trouver(RT_Data_Projet.Entier(s, "Source", 0), Genre.Source_Amont, "<Source_Amont>"), Gens = Lier_Source(s) }).ToList();
            List<Besoin> lBesoins = aProjet.Besoins.Select(Lier_Besoin).ToList();
            List<Ballon> lBallons = aProjet.Ballons.Select(Lier_Ballon).ToList();
            Statut("Projet " + aProjet.Nom + " : " + m_Elements.Count + " extension(s), " + aProjet.Duree + " pas de temps");

            foreach (Element e in m_Elements) Cycle(e, "Initialise", null);
            foreach (Element e in m_Elements)
            {
                XElement lNominal = new XElement("Nominal");
                Ajouter_Sorties(lNominal, e.Moteur, new[] { "Pn_Gen_Ch", "Pn_Gen_Fr", "Pn_Gen_Ecs", "Pmax" });
                if (lNominal.HasAttributes) e.Sorties.Add(lNominal);
            }

            for (m_Pas = 0; m_Pas < aProjet.Duree; m_Pas++)
            {
                m_Climat = RT_Data_Projet.Ligne(aProjet.Climat, m_Pas);
                foreach (Element e in m_Elements) Cycle(e, "Init_OnNewHour", EventArgs.Empty);

                foreach (Element v in m_Elements.Where(x => x.Genre == Genre.Ventilation))
                {
                    // The outlets' flows of the hour (before the unit's own part II), and the zone's loads of the
                    // hour on the supply outlets, shared in proportion to their flows.
                    List<Bouche_Soufflage> lBouches;
                    List<Bouche_Reprise> lReprises;
                    List<XElement> lCharges;
                    XElement lCharge = m_Charges_Ventilation.TryGetValue(v, out lCharges) && lCharges.Count > 0 ? RT_Data_Projet.Ligne(lCharges, m_Pas) : null;
                    if (m_Reprises.TryGetValue(v, out lReprises))
                        foreach (Bouche_Reprise r in lReprises) { r.Calcul_Debits_Volumiques(); r.Calcul_Massique_Specifique(); }
                    if (m_Soufflages.TryGetValue(v, out lBouches))
                    {
                        double lTotal = lBouches.Sum(s => s.Qv_Base);
                        foreach (Bouche_Soufflage s in lBouches)
                        {
                            double lPart = lTotal > 0 ? s.Qv_Base / lTotal : 1.0 / lBouches.Count;
                            s.Calcul_Debits_Volumiques(); s.Calcul_Massique_Specifique();
                            s.Qsys_ch = lPart * RT_Data_Projet.Reel(lCharge, "Qsys_ch", 0);
                            s.Qsys_fr = lPart * RT_Data_Projet.Reel(lCharge, "Qsys_fr", 0);
                        }
                    }
                    Cycle(v, "Init", null); Cycle(v, "Run", null); Cycle(v, "Calcul_Debits_PartieII", null);
                    XElement l = new XElement("Pas", new XAttribute("t", m_Pas));
                    Ajouter_Sorties(l, v.Moteur, s_Sorties_Vent);
                    if (m_Soufflages.TryGetValue(v, out lBouches))
                        foreach (Bouche_Soufflage s in lBouches) { XElement b = new XElement("Soufflage"); Ajouter_Sorties(b, s, s_Sorties_Soufflage); l.Add(b); }
                    if (m_Reprises.TryGetValue(v, out lReprises))
                        foreach (Bouche_Reprise r in lReprises) { XElement b = new XElement("Reprise"); Ajouter_Sorties(b, r, s_Sorties_Reprise); l.Add(b); }
                    v.Sorties.Add(l);
                }

                Dictionary<Element, double> lAmont = new Dictionary<Element, double>();
                foreach (var s in lSources)
                {
                    Cycle(s.Source, "Run_Temp_Amont", null);
                    double lTheta = Acces.LireReel(s.Source.Moteur, "Theta_Amont_Gnr") ?? 0;
                    foreach (Element g in s.Gens) lAmont[g] = lTheta;
                }

                foreach (Besoin b in lBesoins) Executer_Besoin(b, lAmont);

                foreach (var s in lSources)
                {
                    Func<string, bool> lDemande = svc => lBesoins.Any(b => s.Gens.Contains(b.Gen) && b.Service == svc && RT_Data_Projet.Reel(RT_Data_Projet.Ligne(b.Heures, m_Pas), "Q", 0) > 0);
                    List<IMoteur_Generateur> lEnFroid = lBesoins.Where(b => s.Gens.Contains(b.Gen) && b.Service == "Fr").Select(b => b.Gen.Moteur).OfType<IMoteur_Generateur>().Distinct().ToList();
                    MethodInfo lConso = Acces.Methode(s.Source.Moteur.GetType(), "Run_Conso_Aux", 4);
                    if (lConso != null)
                        Acces.Appeler(s.Source.Moteur, lConso, lDemande("Ch") ? 1 : 0, lDemande("Fr") ? 1 : 0, lDemande("Ch") || lDemande("Fr") || lDemande("Ecs") ? 1 : 0, lEnFroid);
                    XElement l = new XElement("Pas", new XAttribute("t", m_Pas));
                    Ajouter_Sorties(l, s.Source.Moteur, s_Sorties_Source);
                    D_Calcul_Puissance_Fournie_Maximale lPmax = Acces.Lire(s.Source.Moteur, Acces.Propriete(s.Source.Moteur.GetType(), "Calcul_Puissance_Fournie_Maximale")) as D_Calcul_Puissance_Fournie_Maximale;
                    if (lPmax != null) l.Add(new XAttribute("P_fournie_max", lPmax(1.0)));
                    s.Source.Sorties.Add(l);
                }

                foreach (Ballon b in lBallons) Executer_Ballon(b);

                foreach (Element e in m_Elements) Cycle(e, "Termine", EventArgs.Empty);

                D_Receive_Timer h = ReceiveTimeStep;
                if (h != null) h(this, m_Pas, aProjet.Duree);
            }

            foreach (Besoin b in lBesoins)
                b.Gen.Sorties.Add(new XElement("Total", new XAttribute("Service", b.Service), b.Totaux.Select(kv => new XAttribute(kv.Key, kv.Value))));
            foreach (Ballon b in lBallons)
                b.Gestion.Sorties.Add(new XElement("Total", new XAttribute("Q_base", b.Q_base), new XAttribute("Q_appoint", b.Q_appoint)));
            Ecrire_Resultats(aProjet);
            Statut("Calcul terminé : " + aProjet.Duree + " pas de temps");
        }

        private void Ecrire_Resultats(RT_Data_Projet aProjet)
        {
            string lDossier = string.IsNullOrEmpty(OutputPath) ? "." : OutputPath;
            Directory.CreateDirectory(lDossier);
            string lSorties = Path.Combine(lDossier, Fichier_Sorties);
            new XDocument(new XElement("RT_Sorties", new XAttribute("Projet", aProjet.Nom), new XAttribute("Duree", aProjet.Duree),
                                       m_Elements.Select(e => e.Sorties))).Save(lSorties);
            Statut("Sorties écrites : " + Path.GetFullPath(lSorties));
            if (Is_AutoWriting_XMLFile)
            {
                XDocument lEntrees = new XDocument(aProjet.Document);
                XElement lExt = lEntrees.Root.Element("Extensions");
                lExt.RemoveNodes();
                foreach (Element e in m_Elements)
                {
                    XDocument d = new XDocument();
                    using (var w = d.CreateWriter())
                        new XmlSerializer(e.Donnees.GetType()).Serialize(w, e.Donnees);
                    lExt.Add(d.Root);
                }
                string lChemin = Path.Combine(lDossier, Fichier_Entrees);
                lEntrees.Save(lChemin);
                Statut("Entrées écrites : " + Path.GetFullPath(lChemin));
            }
        }

        #endregion
    }
}

namespace RE2020
{
    /// <summary>The same facade under the RE2020 name.</summary>
    public class RT_Facade : RT2012.RT_Facade
    {
        public RT_Facade(string aExtensionsDir) : base(aExtensionsDir) { }
    }

    /// <summary>The same project under the RE2020 name.</summary>
    public class RT_Data_Projet : RT2012.RT_Data_Projet { }
}
