/*
 * Models a reversible heat pump that also produces domestic hot water indirectly, for data of type
 * BRAROTO_PAC_MG_Avec_ECS_Data, by handing the work to three parts: a heating generator, a cooling
 * generator and an indirect hot-water part. Data must be set before Initialise, which gives all
 * three parts the same Data and copies their nominal powers. Each hour, Init_OnNewHour resets the
 * hourly totals, then Run_Ch, Run_Fr or Run_Ecs can be called. Run_Ch and Run_Fr pass the coupling
 * inputs to their generator, run it, and copy its results through the last-used station. They then
 * give that generator's consumption to the hot-water part for heat recovery. Waux_Pro and
 * Taux_Charge add up over the calls of an hour, while each run clears Q_cons, Phi_vc and the
 * consumption tables.
 */
using System;
using System.ComponentModel.Composition;
using RT2012.Extensions;
using System.Xml.Serialization;
using BRAROTO_PAC_MG;

namespace ELTAZA.Moteur
{
    /// <summary>
    /// The DataType metadata names the data class that pData casts Data to.
    /// </summary>
    [Export(typeof(IMoteur_Generateur_Extension))]

    [ExportMetadata("DataType", "BRAROTO_PAC_MG.BRAROTO_PAC_MG_Avec_ECS_Data")]
    class ELTAZA_Avec_ECS: Moteur_Object_Base, IMoteur_Generateur_Thermodynamique_Reversible
    {
        private Gen_Thermo_MG_Chauffage m_Generateur_Thermo_Chauffage;
        private Generateur_Thermo_MG_Refroidissement m_Generateur_Thermo_Refroidissement;
        private Production_Indirecte_ECS m_Production_Indirecte_ECS;
        /// <summary>
        /// Set by Run_Ch or Run_Fr and read by Calcul_Final_Donnees_Sortie; Init_Variables sets it
        /// back to null, so outputs may only be copied after a run has set it.
        /// </summary>
        private Generateur_Thermo_MG_MonoPoste m_Poste_Utilise_En_Dernier;

        /// <summary>
        /// The hot-water part is not built here but in Initialise, so Init_OnNewHour or any Run_*
        /// call before Initialise reaches a null m_Production_Indirecte_ECS.
        /// </summary>
        public ELTAZA_Avec_ECS()
        {
            Q_Cef_Ch = new RT_Consommations_Energies();
            Q_Cef_Fr = new RT_Consommations_Energies();
            Q_Cef_Ecs = new RT_Consommations_Energies();
            m_Generateur_Thermo_Chauffage = new Gen_Thermo_MG_Chauffage();
            m_Generateur_Thermo_Refroidissement = new Generateur_Thermo_MG_Refroidissement();
        }
    
        ~ELTAZA_Avec_ECS()
        {
            m_Generateur_Thermo_Chauffage = null;
            m_Generateur_Thermo_Refroidissement = null;
            Q_Cef_Ch = null;
            Q_Cef_Fr = null;
            Q_Cef_Ecs = null;
        }
        
        /// <summary>
        /// Returns null when Data is another type, and then Id_Fou_Gen, Id_En_Gen and Initialise
        /// throw.
        /// </summary>
        private BRAROTO_PAC_MG_Avec_ECS_Data pData
        {
            get { return Data as BRAROTO_PAC_MG_Avec_ECS_Data; }
        }

        public RT_Types_Fonctionnements_Generateur Id_Fou_Gen
        {
            get { return pData.Id_Fou_Gen; }
        }

        public double Pmax
        {
            get;
            private set;
        }

        public RT_Types_Energies Id_En_Gen { get { return pData.Id_En_Gen; } }
        public int IdEcs_Seul { get; set; }
        
        #region Gestion Interfaçage

        #region Propriété de couplage avec les autres modules
        public IMoteur_Source_Amont Source_Amont { get; set; }

        public double Theta_amont { get; set; }

        public double Waux_Am { get; set; }

        #endregion
        /// <summary>
        /// The same instance is given by reference to all three parts in Initialise.
        /// </summary>
        public ICOMETH_Data_Generateur Data { get; set; }
        #endregion

        #region variables d'entrées
        public double Theta_amb { get; set; }
        #endregion
        #region variables calculées en sortie
        public double Eta_eff { get; private set; }
        public double Q_fou { get; private set; }
        public double Q_cons { get; private set; }
        public double Qrest { get; private set; }
        public double Waux_Pro { get; private set; }
        public double Taux_Charge { get; private set; }
        public double Phi_Rejet { get; private set; }
        public double Phi_vc { get; private set; }
        public double Qprelec { get; private set; }
        public double R_fonctecs { get; private set; }
        #endregion

         public RT_Consommations_Energies Q_Cef_Fr { get; private set; }

        public RT_Consommations_Energies Q_Cef_Ch { get; private set; }

        public RT_Consommations_Energies Q_Cef_Ecs { get; private set; }

        public double Pn_Gen_Ch { get; private set; }
        public double Pn_Gen_Fr { get; private set; }
        public double Pn_Gen_Ecs { get; private set; }

        public int Id_Refroidi { get; set; }
        public double Rat_TempsdeBasculement_Fr { get; private set; }

        /// <summary>
        /// Initialisation 
        /// </summary>
        public void Initialise()
        {
            // Data must already be a BRAROTO_PAC_MG_Avec_ECS_Data, otherwise pData is null and this
            // throws.
            m_Id = pData.Index;
            m_Name = pData.Name;
            m_Generateur_Thermo_Chauffage.Data = Data;
            m_Generateur_Thermo_Chauffage.Initialise();
            m_Generateur_Thermo_Refroidissement.Data = Data;
            m_Generateur_Thermo_Refroidissement.Initialise();
            m_Production_Indirecte_ECS = new Production_Indirecte_ECS();
            m_Production_Indirecte_ECS.Data = Data;
            m_Production_Indirecte_ECS.Initialise();
            Pn_Gen_Ch = m_Generateur_Thermo_Chauffage.Pn_Gen_Ch;
            Pn_Gen_Fr = m_Generateur_Thermo_Refroidissement.Pn_Gen_Fr;
            Pn_Gen_Ecs = m_Production_Indirecte_ECS.Pn_Gen_Ecs;
        }

        /// <summary>
        /// Terminaison du moteur
        /// </summary>
        public void Termine(object sender,EventArgs e)
        {
        }

        /// <summary>
        /// Runs at the start of every Run_* call and clears only the outputs of a single call;
        /// Q_fou, Qrest, Waux_Pro and Taux_Charge hold hourly values and are reset only by
        /// Init_OnNewHour.
        /// </summary>
        public void Init_Variables()
        {
            Q_cons = 0;
            Phi_vc = 0;
            m_Poste_Utilise_En_Dernier = null;
            Q_Cef_Ch.Clear();
            Q_Cef_Fr.Clear();
            Q_Cef_Ecs.Clear();
        }
        /// <summary>
        /// Fonctionnement elementaire du générateur : impact du changement d'heure
        /// Ne pas utiliser quand le générateur est en cascade !
        /// Utiliser alors le Init_OnNewHour du générateur cascade
        /// </summary>
        public void Init_OnNewHour(object sender, EventArgs e)
        {
            // Resets the hourly totals, including the upstream auxiliary energy Waux_Am, then lets
            // each part reset its own hourly state.
            Q_fou = 0;
            Qrest = 0;
            Waux_Pro = 0;
            Taux_Charge = 0;
            Waux_Am = 0;
            m_Generateur_Thermo_Chauffage.Init_OnNewHour();
            m_Generateur_Thermo_Refroidissement.Init_OnNewHour();
            m_Production_Indirecte_ECS.Init_OnNewHour();
        }

        public double Run_Ch(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            Init_Variables();
            Transfert_Data(m_Generateur_Thermo_Chauffage);
            m_Generateur_Thermo_Chauffage.Run_Ch(aQreq, aTheta_aval, aRat_puiDispo);
            // Only the generator's own energy entry and the auxiliaries entry are filled; the
            // other entries stay as Init_Variables cleared them.
            Q_Cef_Ch[Id_En_Gen] = m_Generateur_Thermo_Chauffage.Q_Cef_Ch[Id_En_Gen];
            Q_Cef_Ch[RT_Types_Energies.Auxiliaires] = m_Generateur_Thermo_Chauffage.Waux_Pro;
            // Weighted by the share of available power. For example, a call with aRat_puiDispo 0.5
            // and a generator load rate of 0.8 adds 0.4, and a second call in the same hour with
            // 0.5 and 0.6 brings the total to 0.7.
            Taux_Charge += aRat_puiDispo * m_Generateur_Thermo_Chauffage.Taux_Charge;
            m_Poste_Utilise_En_Dernier = m_Generateur_Thermo_Chauffage;
            // Must come after the generator has run, so that its Q_cons and Theta_amont belong to
            // this call when the hot-water part computes the heat it recovers.
            m_Production_Indirecte_ECS.Calcul_RecupECS_Ch(m_Generateur_Thermo_Chauffage.Q_cons, m_Generateur_Thermo_Chauffage.Theta_amont, aTheta_aval);
            Calcul_Final_Donnees_Sortie();
            return Q_fou;
        }

        public double Run_Fr(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
           Init_Variables();
           Transfert_Data(m_Generateur_Thermo_Refroidissement);
           m_Generateur_Thermo_Refroidissement.Run_Fr(aQreq, aTheta_aval, aRat_puiDispo);
           Q_Cef_Fr[Id_En_Gen] = m_Generateur_Thermo_Refroidissement.Q_Cef_Fr[Id_En_Gen];
           Q_Cef_Fr[RT_Types_Energies.Auxiliaires] = m_Generateur_Thermo_Refroidissement.Waux_Pro;
           Taux_Charge += aRat_puiDispo * m_Generateur_Thermo_Refroidissement.Taux_Charge;
           m_Poste_Utilise_En_Dernier = m_Generateur_Thermo_Refroidissement;
           // The cooling counterpart of the heating recovery step, fed with the cooling
           // generator's consumption and temperatures.
           m_Production_Indirecte_ECS.Calcul_RecupECS_Fr(m_Generateur_Thermo_Refroidissement.Q_cons, m_Generateur_Thermo_Refroidissement.Theta_amont, aTheta_aval);
           Calcul_Final_Donnees_Sortie();
            return Q_fou;
        }

        /// <summary>
        /// Does not run either thermodynamic generator and leaves m_Poste_Utilise_En_Dernier null.
        /// Q_fou, Eta_eff and Qrest keep their earlier values, and the result comes from the
        /// hot-water part.
        /// </summary>
        public double Run_Ecs(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            double Q_Cons = 0;
            Init_Variables();
            Q_Cons =  m_Production_Indirecte_ECS.Run_Ecs(aQreq, aTheta_aval, aRat_puiDispo);
            // Adds the pump consumption to the hourly auxiliary total, keeping any auxiliary
            // energy accumulated earlier this hour.
            Waux_Pro += m_Production_Indirecte_ECS.Wpompe_ecs;
            Q_Cef_Ecs[RT_Types_Energies.Auxiliaires] = m_Production_Indirecte_ECS.Wpompe_ecs;
            return Q_Cons;
        }

        /// <summary>
        /// Called before each run, so any change to Theta_amb, Source_Amont or Theta_amont between
        /// calls reaches the generator that runs.
        /// </summary>
        void Transfert_Data(Generateur_Thermo_MG_MonoPoste lGenerateur)
        {
            lGenerateur.Theta_amb = Theta_amb;
            lGenerateur.Source_Amont = Source_Amont;
            lGenerateur.Theta_amont = Theta_amont;
        }

        /// <summary>
        /// Every output is overwritten except Waux_Pro, which is added. If heating and hot water
        /// both run in the same hour, the auxiliary energy of both is summed until Init_OnNewHour.
        /// </summary>
        void Calcul_Final_Donnees_Sortie()
        {
            Q_cons = m_Poste_Utilise_En_Dernier.Q_cons;
            Q_fou = m_Poste_Utilise_En_Dernier.Q_fou;
            Eta_eff = m_Poste_Utilise_En_Dernier.Eta_eff;
            Qrest = m_Poste_Utilise_En_Dernier.Qrest;
            Phi_Rejet = m_Poste_Utilise_En_Dernier.Phi_Rejet;
            Pmax = m_Poste_Utilise_En_Dernier.Pmax;
            Waux_Pro += m_Poste_Utilise_En_Dernier.Waux_Pro;
        }
        

        #region IMoteur_Generateur_Thermodynamique_Reversible Membres


        /// <summary>
        /// Explicit implementations: the generators can be reached only through the interface, and
        /// only as IMoteur_Generateur_Thermodynamique.
        /// </summary>
        IMoteur_Generateur_Thermodynamique IMoteur_Generateur_Thermodynamique_Reversible.Generateur_Thermo_Chauffage
        {
            get { return m_Generateur_Thermo_Chauffage; }
        }

        IMoteur_Generateur_Thermodynamique IMoteur_Generateur_Thermodynamique_Reversible.Generateur_Thermo_Refroidissement
        {
            get { return m_Generateur_Thermo_Refroidissement; }
        }

        #endregion

        private Production_Indirecte_ECS Production_Indirecte_ECS
        {
            get { return m_Production_Indirecte_ECS; }
        }
    }
}
