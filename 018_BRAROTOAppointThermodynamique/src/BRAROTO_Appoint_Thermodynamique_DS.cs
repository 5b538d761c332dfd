/*
 * Models a double-service generator for heating and domestic hot water, and exports it through MEF
 * with DataType metadata naming the DS data class. It is built from a thermodynamic heating
 * generator, a thermodynamic ECS generator and an electric resistance back-up that serves hot
 * water only. Initialise gives the shared data to both inner generators, initialising heating
 * first so that its auxiliary power can seed the ECS generator. Init_OnNewHour zeroes the hourly
 * outputs and both inner generators. Run_Ecs and Run_Ch each clear both consumption vectors, run
 * one inner generator, mark it as last used and let Calcul_Final_Donnees_Sortie copy its results;
 * of the two, only Run_Ecs adds the back-up.
 */
using CSTB_Data;
using System;
using System.Xml.Serialization;
using System.ComponentModel.Composition;
using RT2012.Extensions;

namespace BRAROTO_Appoint_Thermodynamique
{
    #region Corps de calcul BRAROTO_Appoint_Thermodynamique

    /// <summary>
    /// Moteur DS BRAROTO_Appoint_Thermodynamique
    /// </summary>
    [Export(typeof(IMoteur_Generateur_Extension))]
    [ExportMetadata("DataType", "BRAROTO_Appoint_Thermodynamique.BRAROTO_Appoint_Thermodynamique_DS_Data")]
    class BRAROTO_Appoint_Thermodynamique_DS : Moteur_Object_Base, IMoteur_Generateur_Thermodynamique_Double_service
    {
        #region Fields

        /// <summary>
        /// ECS part: runs on each Run_Ecs call, and its nominal power becomes Pn_Gen_Ecs.
        /// </summary>
        private Generateur_Thermo_Elec_ECS m_Generateur_Thermo_ECS;
        /// <summary>
        /// Resistance back-up used only on the hot water path, under the same day and night rule as
        /// the single-service class.
        /// </summary>
        private Generateur_Elec_Secours m_Generateur_Elec_Appoint;
        /// <summary>
        /// Heating part: runs on each Run_Ch call; its Paux also seeds the ECS generator's Paux_Ecs
        /// in Initialise.
        /// </summary>
        private Generateur_Thermo_Elec_Chauffage m_Generateur_Thermo_Chauffage;
        #endregion
        //-----------------------------------------------------------
        #region Constructeur dÈstructeur
        //----------------------------------------------------------
        /// <summary>
        /// Constructeur de la classe
        /// </summary>
        public BRAROTO_Appoint_Thermodynamique_DS()
        {
            Q_Cef_Ecs = new RT_Consommations_Energies();
            Q_Cef_Ch = new RT_Consommations_Energies();
            m_Generateur_Thermo_Chauffage = new Generateur_Thermo_Elec_Chauffage();
            m_Generateur_Thermo_ECS = new Generateur_Thermo_Elec_ECS();
            m_Generateur_Elec_Appoint = new Generateur_Elec_Secours();
        }
        //-------------------------------------------------------
        /// <summary>
        /// Destructeur de la classe
        /// </summary>
        ~BRAROTO_Appoint_Thermodynamique_DS()
        {
            m_Generateur_Thermo_Chauffage = null;
            m_Generateur_Thermo_ECS = null;
            m_Generateur_Elec_Appoint = null;
            Q_Cef_Ecs = null;
            Q_Cef_Ch = null;

        }
        #endregion
        //--------------------------------------------------------------
        #region Propriétés
        //--------------------------------------------------------------
        /// <summary>
        /// Donne les données d'entrée du générateur
        /// </summary>
        BRAROTO_Appoint_Thermodynamique_ECS_Data pData { get { return Data as BRAROTO_Appoint_Thermodynamique_DS_Data; } }
        public double Phi_Vc_Gen { get { return Phi_vc; } }
        public double Q_fou
        {
            get;
            private set;
        }
        public double Eta_eff
        {
            get;
            private set;
        }

        public double Rat_Fonct_ECS
        {
            get;
            private set;
        }

        public double Qreq_Resistance_Elec
        {
            get;
            private set;
        }
        [RT_SortieCalendrier(RT_Types_SortiesCalendrier.Heure_legale)]
        public ISortieMoteur<int> Hleg
        {
            get;
            set;
        }
        /// <summary>
        /// These two expose the inner generators through the thermodynamic generator interface, so
        /// callers can read each service's own results.
        /// </summary>
        public IMoteur_Generateur_Thermodynamique Generateur_Thermo_ECS { get { return m_Generateur_Thermo_ECS; } }
        public IMoteur_Generateur_Thermodynamique Generateur_Thermo_Chauffage { get { return m_Generateur_Thermo_Chauffage; } }


        #region IMoteur_Generateur_Thermodynamique Member
        /// <summary>
        /// Shared input set; pData reads it with an as cast to the DS data type, so data of another
        /// type gives null and Initialise fails on pData.Index.
        /// </summary>
        public ICOMETH_Data_Generateur Data { get; set; }

        public double Theta_amb { get; set; }

        public IMoteur_Source_Amont Source_Amont { get; set; }

        public double Theta_amont { get; set; }

        public double Waux_Am { get; set; }

        public int IdEcs_Seul { get; set; }

        /// <summary>
        /// All consumption, on both services and from the back-up, is booked under electricity.
        /// </summary>
        public RT_Types_Energies Id_En_Gen { get { return RT_Types_Energies.Electricite; } }
        public double Phi_Rejet { get; set; }
        public RT_Types_Fonctionnements_Generateur Id_Fou_Gen { get { return this.Data.Id_Fou_Gen; } }
	    #endregion
        public double Qrest
        {
            get;
            private set;
        }

        public double Phi_vc
        {
            get;
            private set;
        }

        public double Qprelec
        {
            get;
            private set;
        }

        public double Waux_Pro
        {
            get;
            private set;
        }

        public double Pmax
        {
            get;
            private set;
        }

        public double Q_cons
        {
            get;
            private set;
        }

        public double Taux_Charge
        {
            get;
            private set;
        }

        #endregion
        //------------------------------------------------------
        #region IMoteur_Generateur Member
        //------------------------------------------------------
        public double R_fonctecs
        {
            get { return Rat_Fonct_ECS; }
        }

        public double Pn_Gen_Ecs {get;private set;}
        public RT_Consommations_Energies Q_Cef_Ecs { get; private set; }
        /// <summary>
        /// Heating counterparts of Pn_Gen_Ecs and Q_Cef_Ecs, taken from the heating generator.
        /// </summary>
        public double Pn_Gen_Ch { get; private set; }
        public RT_Consommations_Energies Q_Cef_Ch { get; private set; }

        /// <summary>
        /// Permet de récuperer les donnée dans le constructeur Fabrique.
        /// Et apelle la routine Initialise de l'objet interne qu'il gère
        /// </summary>
        public void Initialise()
        {
            // Data must be assigned before this call, because every line that follows reads it
            // through pData or passes it on.
            m_Id = pData.Index;
            m_Name = pData.Name;
            m_Generateur_Thermo_Chauffage.Data = this.Data;
            // Heating is initialised before ECS so that its Paux is read on the line below only
            // after its own Initialise has run.
            m_Generateur_Thermo_Chauffage.Initialise();
            m_Generateur_Thermo_ECS.Data = this.Data;
            m_Generateur_Thermo_ECS.Initialise();
            m_Generateur_Thermo_ECS.Paux_Ecs = m_Generateur_Thermo_Chauffage.Paux;
            Pn_Gen_Ch = m_Generateur_Thermo_Chauffage.Pn_Gen_Ch;
            Pn_Gen_Ecs = m_Generateur_Thermo_ECS.Pn_Gen_Ecs;
        }
        public void Termine(object sender, EventArgs e)
        {
        }
        public void Init_Variables()
        {
            Q_cons = 0.0;
            this.Phi_vc = 0;
            // The back-up's last results are added to every Run_Ecs: clear them for a call where it does not run.
            m_Generateur_Elec_Appoint.Qfou = 0; m_Generateur_Elec_Appoint.Qcons = 0;

            m_Poste_Utilise_En_Dernier = null;
        }
        /// <summary>
        /// AppelŽ ˆ chaque nouveau pas de temps avant un appel ˆ Run
        /// </summary>
        public void Init_OnNewHour(object sender, EventArgs e)
        {
            // Hourly outputs are reset; Taux_Charge and Waux_Pro accumulate over the calls of the
            // hour, so they must start from zero.
            this.Q_fou = 0;
            Qrest = 0;
            this.Rat_Fonct_ECS = 0;
            this.Waux_Pro = 0;
            this.Eta_eff = 0;
            this.Qprelec = 0;
            this.Taux_Charge = 0;
            this.Waux_Am = 0;
            this.Qreq_Resistance_Elec = 0;
            // Each inner generator clears its own hourly state as well.
            m_Generateur_Thermo_Chauffage.Init_OnNewHour();
            m_Generateur_Thermo_ECS.Init_OnNewHour();
        }


        public double Run_Ecs(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            // Both vectors are cleared, so after this call Q_Cef_Ch is empty and only the
            // electricity entry of Q_Cef_Ecs holds a value.
            Q_Cef_Ecs.Clear();
            Q_Cef_Ch.Clear();
            Init_Variables();
            // This class's Transfert_Data passes the ambient temperature and the upstream source
            // only.
            this.Transfert_Data(m_Generateur_Thermo_ECS);
            m_Generateur_Thermo_ECS.IdEcs_Seul = this.IdEcs_Seul;
            // The returned energy is kept in Q_fou long enough to size the resistance demand
            // below.
            Q_fou = m_Generateur_Thermo_ECS.Run_Ecs(aQreq, aTheta_aval, aRat_puiDispo);
            Q_Cef_Ecs[Id_En_Gen] = m_Generateur_Thermo_ECS.Q_Cef_Ecs[Id_En_Gen];
            Rat_Fonct_ECS = m_Generateur_Thermo_ECS.R_fonctecs;

            // The ECS load rate is added unweighted, unlike the heating path in Run_Ch.
            Taux_Charge = Taux_Charge + m_Generateur_Thermo_ECS.Taux_Charge;
            
            // Set before Calcul_Final_Donnees_Sortie, because Init_Variables nulled it.
            m_Poste_Utilise_En_Dernier = m_Generateur_Thermo_ECS;

            // Same rule as the single-service class: Jour_Et_Nuit allows any hour, while
            // Nuit_Seulement needs a legal hour above 23 or below 5.
            if (pData.Is_Resistance_Elec == E_Presence_Resistance_Electrique.Jour_Et_Nuit ||

                (pData.Is_Resistance_Elec == E_Presence_Resistance_Electrique.Nuit_Seulement && (Hleg.Valeur > 23 || Hleg.Valeur < 5)))
            {
                // Example: with Rat_faux 0.5, aQreq 10 and a returned Q_fou of 6, the back-up is
                // asked for 0.5 × (10 − 6) = 2.
                Qreq_Resistance_Elec = pData.Rat_faux * (aQreq - Q_fou);
                m_Generateur_Elec_Appoint.Run_Ecs(Qreq_Resistance_Elec);
            }
            // Copies the ECS generator's outputs and adds its Waux_Pro to the hourly total.
            Calcul_Final_Donnees_Sortie();


            // Added after the copy so that it survives; the back-up figures are zero when the
            // resistance did not run, because Init_Variables cleared them.
            Q_cons = Q_cons + m_Generateur_Elec_Appoint.Qcons;
            Q_Cef_Ecs[Id_En_Gen] = Q_Cef_Ecs[Id_En_Gen] + m_Generateur_Elec_Appoint.Qcons;
            Q_fou = Q_fou + m_Generateur_Elec_Appoint.Qfou;
            return Q_fou;
        }

        /// <summary>
        /// Heating call: only the heating generator runs, and the back-up is neither run nor added.
        /// </summary>
        public double Run_Ch(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            Q_Cef_Ch.Clear();
            // Clearing Q_Cef_Ecs here means that a heating call leaves that vector empty, even
            // after an earlier ECS call.
            Q_Cef_Ecs.Clear();
            Init_Variables();
            this.Transfert_Data(m_Generateur_Thermo_Chauffage);
            // The return value is not used; Q_fou comes from the heating generator's own Q_fou
            // through Calcul_Final_Donnees_Sortie.
            m_Generateur_Thermo_Chauffage.Run_Ch(aQreq, aTheta_aval, aRat_puiDispo);
            Q_Cef_Ch[Id_En_Gen] = m_Generateur_Thermo_Chauffage.Q_Cef_Ch[Id_En_Gen];
            // The heating load rate is weighted by the available power ratio: aRat_puiDispo 0.5
            // with an inner rate of 0.8 adds 0.4.
            Taux_Charge = Taux_Charge + aRat_puiDispo * m_Generateur_Thermo_Chauffage.Taux_Charge;
            // Must precede Calcul_Final_Donnees_Sortie, which reads this field without a null
            // check.
            m_Poste_Utilise_En_Dernier = m_Generateur_Thermo_Chauffage;

            Calcul_Final_Donnees_Sortie();

            // Q_fou now holds the heating generator's supplied energy.
            return Q_fou;
        }
	    #endregion
        /// <summary>
        /// Gives the chosen inner generator the ambient temperature and the upstream source before
        /// it runs.
        /// </summary>
        private void Transfert_Data(Generateur_Thermo_Elec_MonoPoste lGenerateur)
        {
            lGenerateur.Theta_amb = Theta_amb;
            lGenerateur.Source_Amont = this.Source_Amont;
        }

        #region PrivatE
        // Le dernier élément qui a appelé ChauEcs ou Clim
        private Generateur_Thermo_Elec_MonoPoste m_Poste_Utilise_En_Dernier =null;
        /// <summary>
        /// Calcul final aprés là réalisation des deux poste 
        /// Chauffage et ECS
        /// </summary>
        private void Calcul_Final_Donnees_Sortie()
        {

            #region Gestion des postes

            // Requires m_Poste_Utilise_En_Dernier to be set by the caller; the fields below are
            // overwritten on every call.
            this.Q_cons = m_Poste_Utilise_En_Dernier.Q_cons;
            this.Q_fou = m_Poste_Utilise_En_Dernier.Q_fou;
            this.Eta_eff = m_Poste_Utilise_En_Dernier.Eta_eff;
            this.Qrest = m_Poste_Utilise_En_Dernier.Qrest;
            this.Phi_Rejet = m_Poste_Utilise_En_Dernier.Phi_Rejet;
            this.Pmax = m_Poste_Utilise_En_Dernier.Pmax;
            // Unlike the fields above, Waux_Pro accumulates until Init_OnNewHour; an ECS call
            // giving 0.2 followed by a heating call giving 0.3 leaves 0.5.
            this.Waux_Pro = this.Waux_Pro + m_Poste_Utilise_En_Dernier.Waux_Pro;
            #endregion
        }
        #endregion
    }

    #endregion
}

    #region Enumérations

namespace BRAROTO_Appoint_Thermodynamique
{
    /// <summary>
    /// Each member's XmlEnum string equals its numeric value, so the XML holds "0" to "4".
    /// CSTB_Data_EnumAttribute carries the label text, and 0 stands for no emitter. The enums below
    /// follow the same pattern.
    /// </summary>
    public enum E_Emetteur
    {
        /// <summary>
        /// Sans objet
        /// </summary>        
        [XmlEnum("0")]
        Sans_objet = 0,
        /// <summary>
        /// Plancher et plafond chauffant ou rafraichissant intŽgrŽs au bâti d'inertie forte
        /// </summary>
        [XmlEnum("1")][CSTB_Data_EnumAttribute("Plancher et plafond chauffant ou rafraichissant intégrés au bâti d'inertie forte")]
        Plancher_et_plafond_chauffant_ou_rafraichissant_integres_au_bati_inertie_forte = 1,

        /// <summary>
        /// Radiateurs, plafonds chauffants ou rafraichissant d'inertie moyenne
        /// </summary>
        [XmlEnum("2")][CSTB_Data_EnumAttribute("Radiateurs, plafonds chauffants ou rafraichissant d'inertie moyenne")]
        Radiateurs_et_plafonds_chauffants_ou_rafraichissant_d_inertie_moyenne = 2,

        /// <summary>
        ///  Ventilo-convecteurs, plafonds chauffants ou rafraichissant d'inertie faible
        /// </summary>
        [XmlEnum("3")][CSTB_Data_EnumAttribute("Ventilo-convecteurs, plafonds chauffants ou rafraichissant d'inertie faible")]
        VCV_plafonds_chauffants_ou_rafraichissant_d_inertie_faible = 3,

        /// <summary>
        /// Read and written as "4" in XML, the highest emitter code.
        /// </summary>
        [XmlEnum("4")]
        [CSTB_Data_EnumAttribute("Systèmes à air")]
        systemes_a_air = 4,
    }
    //---------------------------------------------------
    public enum E_Id_Fou_Gen
    {
        /// <summary>
        /// Sans objet
        /// </summary>        
        [XmlEnum("0")] Sans_objet = 0,

        /// <summary>
        /// ECS seule
        /// </summary>
        [XmlEnum("1")][CSTB_Data_EnumAttribute("ECS seule")]
        ECS_Seule = 1,
        /// <summary>
        /// Chauffage et ECS
        /// </summary>
        [XmlEnum("2")]
        [CSTB_Data_EnumAttribute("Chauffage et ECS")]
        Chauffage_Et_ECS = 2,
    }
    //---------------------------------------------------
    public enum E_Fonctionnement_Compresseur
    {
        /// <summary>
        /// Sans objet
        /// </summary>        
        [XmlEnum("0")]
        Sans_objet = 0,
        /// <summary>
        /// Fonctionnement en mode continu du compresseur ou en cycle marche arrêt du compresseur
        /// </summary>
        [XmlEnum("1")][CSTB_Data_EnumAttribute("Fonctionnement en mode continu du compresseur ou en cycle marche arrêt du compresseur")]
        Fonctionnement_mode_continu_compresseur = 1,
        //---------------------------------------------------
        /// <summary>
        /// Fonctionnement en cycle marche arrêt du compresseur
        /// </summary>
        [XmlEnum("2")][CSTB_Data_EnumAttribute("Fonctionnement en cycle marche arrêt du compresseur")]
        Fonctionnement_cycle_marche_arret_compresseur = 2
    }
    //---------------------------------------------------
    public enum E_Existe_Valeur_Certifiee
    {
        /// <summary>
        /// Sans objet (cas PAC hydrothermique)
        /// </summary>        
        [XmlEnum("0")][CSTB_Data_EnumAttribute("Sans objet")]
        Sans_objet = 0,
        /// <summary>
        /// Il existe des valeurs de performance certifées ou mesurées
        /// </summary>
        [XmlEnum("1")][CSTB_Data_EnumAttribute("Il existe des valeurs de performance certifiées ou mesurées")]
        Val_Perf_Certifiee_ou_Mesuree = 1,
        //---------------------------------------------------
        /// <summary>
        /// Il n'existe aucune valeur certifiée ou mesurée
        /// </summary>
        [XmlEnum("2")][CSTB_Data_EnumAttribute("Il n’existe aucune valeur certifiée ou mesurée")]
        Aucune_Val_Per_Certifiee_ou_Mesuree = 2
    }
    //---------------------------------------------------
    public enum E_Lim_T
        {
            /// <summary>
            /// Pas de limite des températures de sources
            /// </summary>
            [XmlEnum("0")][CSTB_Data_EnumAttribute("Pas de limite des températures de sources")]
            Pas_de_limite = 0,
            /// <summary>
            /// Arrêt sur les limites des deux température de source simultanément
            /// </summary>
            [XmlEnum("1")][CSTB_Data_EnumAttribute("Arrêt sur les limites des deux température de source simultanément")]
            Limite_sur_Tmax_et_Tmin = 1,
            //---------------------------------------------------
            /// <summary>
            /// Arrêt sur la limite de l'une ou l'autre température de source
            /// </summary>
            [XmlEnum("2")][CSTB_Data_EnumAttribute("Arrêt sur la limite de l'une ou l'autre température de source")]
            Limite_sur_Tmax_ou_Tmin = 2
        }
#endregion
}
