/*
 * Combines two gas-fired thermodynamic sub-generators, one for heating and one for hot water,
 * behind a single double-service generator. Initialise hands the same data object to both and
 * copies their nominal powers. Each hour, Init_OnNewHour resets the outputs and both
 * sub-generators. Run_Ecs or Run_Ch clears both consumption tables, passes the ambient temperature
 * to the matching sub-generator and runs it. The results are then copied into this object's
 * outputs through m_Poste_Utilise_En_Dernier, with auxiliary consumption added under
 * auxiliairesCollectifs.
 */
using System;
using System.ComponentModel.Composition;
using RT2012.Extensions;

namespace BRAROTO_GenerateurThermodynamiqueGazDoubleService
{
    [Export(typeof(IMoteur_Generateur_Extension))]
    [ExportMetadata("DataType", "BRAROTO_GenerateurThermodynamiqueGazDoubleService.BRAROTO_GenerateurThermodynamiqueGazDoubleService_Data")]
    class BRAROTO_GenerateurThermodynamiqueGazDoubleService : Moteur_Object_Base, IMoteur_Generateur_Extension, IMoteur_Generateur_Thermodynamique_Double_service
    {
        #region Variables
        private Generateur_Thermo_Gaz_Chauffage m_Generateur_Thermo_Chauffage;
        private Generateur_Thermo_Gaz_ECS m_Generateur_Thermo_ECS;

        /// <summary>
        /// Sub-generator run most recently; Calcul_Final_Donnees_Sortie reads every output from it,
        /// so it must be set before that call or a NullReferenceException follows, since
        /// Init_Variables resets it to null.
        /// </summary>
        private Generateur_Thermo_Gaz_MonoPoste m_Poste_Utilise_En_Dernier;
        #endregion

        #region Constructeur & Destructeur
        public BRAROTO_GenerateurThermodynamiqueGazDoubleService()
            : base()
        {
            this.Q_Cef_Ecs = new RT_Consommations_Energies();
            this.Q_Cef_Ch = new RT_Consommations_Energies();
            m_Generateur_Thermo_Chauffage = new Generateur_Thermo_Gaz_Chauffage();
            m_Generateur_Thermo_ECS = new Generateur_Thermo_Gaz_ECS();
        }

        ~BRAROTO_GenerateurThermodynamiqueGazDoubleService()
        {
            m_Generateur_Thermo_Chauffage = null;
            m_Generateur_Thermo_ECS = null;
            this.Q_Cef_Ecs = null;
            this.Q_Cef_Ch = null;
        }

        /// <summary>
        /// Null when Data holds another type, in which case Initialise fails on the first member
        /// access.
        /// </summary>
        private BRAROTO_GenerateurThermodynamiqueGazDoubleService_Data pData
        {
            get { return Data as BRAROTO_GenerateurThermodynamiqueGazDoubleService_Data; }
        }
        #endregion

        #region Propriétés de l'interface

        /// <summary>
        /// Returns Phi_vc, which Init_Variables sets to zero before each run.
        /// </summary>
        public double Phi_Vc_Gen
        {
            get { return Phi_vc; }
        }
        public double Q_fou { get; private set; }
        public double Eta_eff { get; private set; }
        public double Rat_Fonct_ECS { get; private set; }

        public IMoteur_Generateur_Thermodynamique Generateur_Thermo_Chauffage
        {
            get { return m_Generateur_Thermo_Chauffage; }
        }

        public IMoteur_Generateur_Thermodynamique Generateur_Thermo_ECS
        {
            get
            {
                return m_Generateur_Thermo_ECS;
            }
        }

        public ICOMETH_Data_Generateur Data { get; set; }
        public double Theta_amb { get; set; }

        public IMoteur_Source_Amont Source_Amont { get; set; }
        public double Theta_amont { get; set; }
        public double Waux_Am { get; set; }

        public int IdEcs_Seul {get; set;}
        public RT_Types_Energies Id_En_Gen { get { return RT_Types_Energies.Gaz; } }
        public double Phi_Rejet { get; set; }
        public RT_Types_Fonctionnements_Generateur Id_Fou_Gen { get { return RT_Types_Fonctionnements_Generateur.ecs_chauffage; } }
        public double Qrest { get; private set; }

        public double Phi_vc { get; private set; }

		public double Qprelec { get; private set; }

        public double Waux_Pro { get; private set; }

        public double Pmax { get; private set; }

        public double Q_cons { get; private set; }

        public double Taux_Charge { get; private set; }

        public double R_fonctecs { get { return this.Rat_Fonct_ECS; } }

		public double Pn_Gen_Ecs { get; private set; }
		public double Pn_Gen_Ch { get; private set; }

        #endregion

        #region IMoteur_Object_Base
        /// <summary>
        /// Data must be assigned before this call; both sub-generators receive the same data
        /// object, and the nominal powers are read only after their own Initialise calls.
        /// </summary>
        public void Initialise()
        {
            // Les noms dans la classe et la librairie doivent être différent...
            m_Id = pData.Index;
            m_Name = pData.Name;

            m_Generateur_Thermo_Chauffage.Data = this.Data as ICOMETH_Data_Generateur;
            m_Generateur_Thermo_Chauffage.Initialise();

            m_Generateur_Thermo_ECS.Data = this.Data as ICOMETH_Data_Generateur;
            m_Generateur_Thermo_ECS.Initialise();

			Pn_Gen_Ch = m_Generateur_Thermo_Chauffage.Pn_Gen_Ch;
			Pn_Gen_Ecs = m_Generateur_Thermo_ECS.Pn_Gen_Ecs;
        }


        public void Termine(object sender, EventArgs e)
        {
        }
        #endregion

        #region Méthode RT_Gen_Bllr_cond

        /// <summary>
        /// Called at the start of each run; Taux_Charge is left alone so that load ratios from
        /// several runs in the same hour add up.
        /// </summary>
        public void Init_Variables()
        {
            this.Q_cons = 0d;
            this.Phi_vc = 0d;

            this.m_Poste_Utilise_En_Dernier = null;
        }

        /// <summary>
        /// Taux_Charge is reset only here, so it accumulates across every Run_Ecs and Run_Ch until
        /// the next hour.
        /// </summary>
        public void Init_OnNewHour(object sender, EventArgs e)
        {
            this.Q_fou =0d;
            this.Qrest = 0d;
            this.Rat_Fonct_ECS = 0d;
            this.Waux_Pro = 0d;
            this.Eta_eff = 0d;
            this.Qprelec = 0d;

            this.Taux_Charge = 0d;

            this.Waux_Am = 0d;

            this.m_Generateur_Thermo_Chauffage.Init_OnNewHour();
            this.m_Generateur_Thermo_ECS.Init_OnNewHour();
        }

        public RT_Consommations_Energies Q_Cef_Ecs { get; private set; }

		/// <summary>
		/// The hot-water load ratio is added as is, while Run_Ch weights the heating ratio by
		/// aRat_puiDispo: hot water at 0.3, then heating at 0.5 with aRat_puiDispo 0.4, gives 0.3 +
		/// 0.2 = 0.5 for the hour.
		/// </summary>
		public double Run_Ecs(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            // Both tables are cleared, so after a later Run_Ch in the same hour the hot-water
            // table is empty; read it before running heating.
            this.Q_Cef_Ch.Clear();
            this.Q_Cef_Ecs.Clear();

            this.Init_Variables();

            this.Transfert_Data(this.m_Generateur_Thermo_ECS);
            this.m_Generateur_Thermo_ECS.IdEcs_Seul = this.IdEcs_Seul;
            // Calcul_Final_Donnees_Sortie later overwrites Q_fou with the same sub-generator's
            // value.
            this.Q_fou = m_Generateur_Thermo_ECS.Run_Ecs(aQreq, aTheta_aval, aRat_puiDispo);

            this.Q_Cef_Ecs[this.Id_En_Gen] = this.m_Generateur_Thermo_ECS.Q_Cef_Ecs[this.Id_En_Gen];
            this.Rat_Fonct_ECS = this.m_Generateur_Thermo_ECS.R_fonctecs;

            this.m_Poste_Utilise_En_Dernier = this.m_Generateur_Thermo_ECS;


            this.Taux_Charge += this.m_Generateur_Thermo_ECS.Taux_Charge;

            Calcul_Final_Donnees_Sortie();
            
            // Written after Calcul_Final_Donnees_Sortie so that Waux_Pro holds this run's
            // auxiliary power.
            Q_Cef_Ecs[RT_Types_Energies.auxiliairesCollectifs] = Waux_Pro;

            return Q_fou;
        }
        
        public RT_Consommations_Energies Q_Cef_Ch { get; private set; }

		/// <summary>
		/// The sub-generator's return value is not used; Q_fou comes from
		/// Calcul_Final_Donnees_Sortie, which copies it from the heating sub-generator.
		/// </summary>
		public double Run_Ch(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            this.Q_Cef_Ch.Clear();
            this.Q_Cef_Ecs.Clear();

            this.Init_Variables();

            this.Transfert_Data(this.m_Generateur_Thermo_Chauffage);

            this.m_Generateur_Thermo_Chauffage.Run_Ch(aQreq, aTheta_aval, aRat_puiDispo);

            this.Q_Cef_Ch[this.Id_En_Gen] = this.m_Generateur_Thermo_Chauffage.Q_Cef_Ch[this.Id_En_Gen];

            this.Taux_Charge += aRat_puiDispo * this.m_Generateur_Thermo_Chauffage.Taux_Charge;

            this.m_Poste_Utilise_En_Dernier = this.m_Generateur_Thermo_Chauffage;

            Calcul_Final_Donnees_Sortie();

            Q_Cef_Ch[RT_Types_Energies.auxiliairesCollectifs] = Waux_Pro;

            return Q_fou;
        }

        /// <summary>
        /// Only the ambient temperature is pushed down before a run.
        /// </summary>
        private void Transfert_Data(Generateur_Thermo_Gaz_MonoPoste lGenerateur)
        {
            lGenerateur.Theta_amb = this.Theta_amb;
        }

        private void Calcul_Final_Donnees_Sortie()
        {
            this.Q_cons = m_Poste_Utilise_En_Dernier.Q_cons;
            this.Q_fou = m_Poste_Utilise_En_Dernier.Q_fou;
            this.Eta_eff = m_Poste_Utilise_En_Dernier.Eta_eff;

            this.Qrest = m_Poste_Utilise_En_Dernier.Qrest;
            this.Phi_Rejet = m_Poste_Utilise_En_Dernier.Phi_Rejet;

            this.Pmax = m_Poste_Utilise_En_Dernier.Pmax;
            this.Waux_Pro = m_Poste_Utilise_En_Dernier.Waux_Pro;

        } 
        #endregion
    }
}
