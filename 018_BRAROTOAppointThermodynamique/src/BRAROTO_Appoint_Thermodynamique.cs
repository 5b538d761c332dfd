/*
 * Models a thermodynamic domestic hot water generator with an electric resistance back-up, and
 * exports it through MEF as a generator extension whose DataType metadata names the ECS data
 * class. Initialise passes the shared input data to the inner heat pump generator and to the
 * back-up, then reads the nominal power from the heat pump generator. Init_OnNewHour zeroes the
 * hourly outputs. Each Run_Ecs call then runs the heat pump generator and, depending on the
 * resistance setting and the legal hour, sends part of the uncovered demand to the back-up.
 * Calcul_Final_Donnees_Sortie copies the heat pump's results, and the back-up's energy and
 * consumption are added on top, all booked as electricity.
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
    /// Moteur ECS BRAROTO_Appoint_Thermodynamique
    /// </summary>
    [Export(typeof(IMoteur_Generateur_Extension))]
    [ExportMetadata("DataType", "BRAROTO_Appoint_Thermodynamique.BRAROTO_Appoint_Thermodynamique_ECS_Data")]
    class BRAROTO_Appoint_Thermodynamique : Moteur_Object_Base, IMoteur_Generateur_Thermodynamique, IMoteur_Service_ECS
    {
        #region Fields

        /// <summary>
        /// Inner heat pump generator that does the thermodynamic part of every Run_Ecs call;
        /// Calcul_Final_Donnees_Sortie copies its results into this object's outputs.
        /// </summary>
        private Generateur_Thermo_Elec_ECS m_Generateur_Thermo_ECS;
        /// <summary>
        /// Electric resistance back-up that shares the same input data; it runs only when the
        /// resistance setting and the hour allow it.
        /// </summary>
        private Generateur_Elec_Secours m_Generateur_Elec_Appoint;
        #endregion
        //-----------------------------------------------------------
        #region Constructeur dÈstructeur
        //----------------------------------------------------------
        /// <summary>
        /// Constructeur de la classe
        /// </summary>
        public BRAROTO_Appoint_Thermodynamique()
        {
            Q_Cef_Ecs = new RT_Consommations_Energies();
            m_Generateur_Thermo_ECS = new Generateur_Thermo_Elec_ECS();
            m_Generateur_Elec_Appoint = new Generateur_Elec_Secours();
        }
        //-------------------------------------------------------
        /// <summary>
        /// Destructeur de la classe
        /// </summary>
        ~BRAROTO_Appoint_Thermodynamique()
        {
            m_Generateur_Thermo_ECS = null;
            m_Generateur_Elec_Appoint = null;
            Q_Cef_Ecs = null;
        }
        #endregion
        //--------------------------------------------------------------
        #region Propriétés
        //--------------------------------------------------------------
        /// <summary>
        /// Donne les données d'entrée du générateur
        /// </summary>
        BRAROTO_Appoint_Thermodynamique_ECS_Data pData { get { return Data as BRAROTO_Appoint_Thermodynamique_ECS_Data; } }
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
        /// <summary>
        /// Legal hour, tagged as a calendar output; Run_Ecs reads its Valeur for the night-only
        /// resistance test.
        /// </summary>
        [RT_SortieCalendrier(RT_Types_SortiesCalendrier.Heure_legale)]
        public ISortieMoteur<int> Hleg
        {
            get;
            set;
        }

        public IMoteur_Generateur_Thermodynamique Generateur_Thermo_ECS { get { return m_Generateur_Thermo_ECS; } }


        #region IMoteur_Generateur_Thermodynamique Member
        /// <summary>
        /// Shared input set; pData reads it back with an as cast, so data of another type gives
        /// null and Initialise then fails on pData.Index.
        /// </summary>
        public ICOMETH_Data_Generateur Data { get; set; }

        public double Theta_amb { get; set; }

        public IMoteur_Source_Amont Source_Amont { get; set; }

        public double Theta_amont { get; set; }

        public double Waux_Am { get; set; }

        public int IdEcs_Seul { get; set; }

        /// <summary>
        /// Every amount this generator books, the back-up's included, goes under electricity, so
        /// Run_Ecs fills only this one entry of Q_Cef_Ecs.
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
        /// Permet de récuperer les donnée dans le constructeur Fabrique.
        /// Et apelle la routine Initialise de l'objet interne qu'il gère
        /// </summary>
        public void Initialise()
        {
            // Data must be set before this call; both inner generators receive the same object,
            // and the heat pump generator is initialised before its Pn_Gen_Ecs is read.
            m_Id = pData.Index;
            m_Name = pData.Name;
            m_Generateur_Thermo_ECS.Data = this.Data;
            m_Generateur_Thermo_ECS.Initialise();
            m_Generateur_Elec_Appoint.Data = this.Data;
            Pn_Gen_Ecs = m_Generateur_Thermo_ECS.Pn_Gen_Ecs;
            // Pmax starts at the nominal power and is replaced by the heat pump generator's Pmax
            // after each Run_Ecs.
            this.Pmax = this.Pn_Gen_Ecs;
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
            // Hourly outputs are reset here; Taux_Charge adds up over every Run_Ecs call of the
            // hour, so it must be zeroed before the first call.
            this.Q_fou = 0;
            Qrest = 0;
            this.Rat_Fonct_ECS = 0;
            this.Waux_Pro = 0;
            this.Eta_eff = 0;
            this.Qprelec = 0;
            this.Taux_Charge = 0;
            this.Waux_Am = 0;
            this.Qreq_Resistance_Elec = 0;
            m_Generateur_Thermo_ECS.Init_OnNewHour();
        }

        public double Run_Ecs(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            // Cleared first so that the vector holds only this call's consumption.
            Q_Cef_Ecs.Clear();
            // Init_Variables clears Q_cons, Phi_vc, the back-up results and the last-used generator. It leaves
            // Taux_Charge and the other hourly outputs untouched.
            Init_Variables();
            // The ambient temperature, the upstream source and the upstream temperature are handed
            // to the heat pump generator before it runs.
            this.Transfert_Data(m_Generateur_Thermo_ECS);
            m_Generateur_Thermo_ECS.IdEcs_Seul = this.IdEcs_Seul;
            // This is the heat pump's returned energy; the resistance demand below uses it before
            // Calcul_Final_Donnees_Sortie overwrites Q_fou.
            Q_fou = m_Generateur_Thermo_ECS.Run_Ecs(aQreq, aTheta_aval, aRat_puiDispo);
            Q_Cef_Ecs[Id_En_Gen] = m_Generateur_Thermo_ECS.Q_Cef_Ecs[Id_En_Gen];
            Rat_Fonct_ECS = m_Generateur_Thermo_ECS.R_fonctecs;

            // The load rate accumulates across the calls of the hour and is reset only in
            // Init_OnNewHour.
            Taux_Charge = Taux_Charge + m_Generateur_Thermo_ECS.Taux_Charge;

            // Must be set before Calcul_Final_Donnees_Sortie, because Init_Variables nulled it and
            // that method dereferences it without a check.
            m_Poste_Utilise_En_Dernier = m_Generateur_Thermo_ECS;

            // Jour_Et_Nuit allows the resistance at any hour; Nuit_Seulement allows it only when
            // the legal hour is above 23 or below 5, so hour 3 qualifies and hour 6 does not.
            if (pData.Is_Resistance_Elec == E_Presence_Resistance_Electrique.Jour_Et_Nuit ||

                (pData.Is_Resistance_Elec == E_Presence_Resistance_Electrique.Nuit_Seulement && (Hleg.Valeur > 23 || Hleg.Valeur < 5))){
                // The back-up demand is Rat_faux times the part the heat pump left uncovered: with
                // Rat_faux 0.5, aQreq 10 and Q_fou 6, it is 0.5 × 4 = 2.
                Qreq_Resistance_Elec = pData.Rat_faux * (aQreq - Q_fou);
                m_Generateur_Elec_Appoint.Run_Ecs(Qreq_Resistance_Elec);
            }
            // Overwrites Q_cons, Q_fou, Eta_eff, Qrest, Phi_Rejet and Pmax with the heat pump's
            // values, so the back-up has to be added after this call.
            Calcul_Final_Donnees_Sortie();
            
            
            // The back-up figures are zero when it did not run this call, so these sums then leave
            // the heat pump's values as they are; for example, heat pump Q_fou 6 plus back-up Qfou
            // 2 returns 8.
            Q_cons = Q_cons + m_Generateur_Elec_Appoint.Qcons;
            Q_Cef_Ecs[Id_En_Gen] = Q_Cef_Ecs[Id_En_Gen] + m_Generateur_Elec_Appoint.Qcons;
            Q_fou = Q_fou + m_Generateur_Elec_Appoint.Qfou;
            return Q_fou;
        }

	    #endregion
        /// <summary>
        /// Gives the inner generator the ambient and upstream conditions held by this object.
        /// </summary>
        private void Transfert_Data(Generateur_Thermo_Elec_MonoPoste lGenerateur)
        {
            lGenerateur.Theta_amb = Theta_amb;
            lGenerateur.Source_Amont = this.Source_Amont;
            lGenerateur.Theta_amont = this.Theta_amont;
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

            // Requires m_Poste_Utilise_En_Dernier to have been set by the caller after
            // Init_Variables.
            this.Q_cons = m_Poste_Utilise_En_Dernier.Q_cons;
            this.Q_fou = m_Poste_Utilise_En_Dernier.Q_fou;
            this.Eta_eff = m_Poste_Utilise_En_Dernier.Eta_eff;
            this.Qrest = m_Poste_Utilise_En_Dernier.Qrest;
            this.Phi_Rejet = m_Poste_Utilise_En_Dernier.Phi_Rejet;
            this.Pmax = m_Poste_Utilise_En_Dernier.Pmax;
            #endregion
        }
        #endregion
    }

    #endregion
}
