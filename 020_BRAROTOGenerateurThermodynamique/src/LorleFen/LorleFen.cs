/*
 * Presents a dual-service heat pump as one generator, exported through MEF for the data type named
 * in its metadata. It holds a heating sub-generator and a hot water sub-generator that share the
 * same Data. Initialise must run first: it initialises both and passes the heating generator's
 * auxiliary power to the hot water one. Each Run_Ch or Run_Ecs call clears both consumption
 * tables, runs one sub-generator, copies its electricity consumption and records it as the last
 * one used. Calcul_Final_Donnees_Sortie then copies the shared outputs from that sub-generator.
 */
using System;
using System.ComponentModel.Composition;
using RT2012.Extensions;

namespace LorleFen
{
	/// <summary>
	/// MEF lets a host find this class through IMoteur_Generateur_Extension and select it by the
	/// DataType metadata.
	/// </summary>
	[Export(typeof(IMoteur_Generateur_Extension))]
	[ExportMetadata("DataType", "BRAROTO_GenerateurThermodynamiqueDoubleService.BRAROTO_GenerateurThermodynamiqueDoubleService_Data")]
	/// <summary>
	/// Classe métier du calcul du générateur.
	/// </summary>
	internal class LorleFen : Moteur_Object_Base, IMoteur_Generateur_Extension, IMoteur_Generateur_Thermodynamique_Double_service
	{
		#region Members

		private Generateur_Thermo_Elec_Chauffage m_Generateur_Thermo_Chauffage;

		private Generateur_Thermo_Elec_ECS m_Generateur_Thermo_ECS;

		/// <summary>
		/// Each run sets this and Calcul_Final_Donnees_Sortie reads it. Init_Variables nulls it, so
		/// outputs can only be copied after a run assigns it.
		/// </summary>
		private Generateur_Thermo_Elec_MonoPoste m_Poste_Utilise_En_Dernier;

		#endregion Members

		#region Methods

		/// <summary>
		/// Constructeur.
		/// </summary>
		public LorleFen()
		{
            // Both tables live as long as the object and are cleared, not replaced, on each run.
            Q_Cef_Ecs = new RT_Consommations_Energies();
            Q_Cef_Ch = new RT_Consommations_Energies();
			m_Generateur_Thermo_Chauffage = new Generateur_Thermo_Elec_Chauffage();
			m_Generateur_Thermo_ECS = new Generateur_Thermo_Elec_ECS();
		}

		/// <summary>
		/// Destructeur.
		/// </summary>
		~LorleFen()
		{
			m_Generateur_Thermo_Chauffage = null;
			m_Generateur_Thermo_ECS = null;
            Q_Cef_Ecs = null;
            Q_Cef_Ch = null;
		}

		#endregion Methods

		#region Properties

		/// <summary>
		/// Null when Data is not a BRAROTO_GenerateurThermodynamiqueDoubleService_Data.
		/// </summary>
		BRAROTO_GenerateurThermodynamiqueDoubleService_Data pData { get { return this.Data as BRAROTO_GenerateurThermodynamiqueDoubleService_Data; } }

		public double Phi_Vc_Gen { get { return this.Phi_vc; } } //ajout version 5.4.6 correction cas t5

		public double Q_fou { get; private set; }

		public double Eta_eff { get; private set; }

        /// <summary>
        /// Rat_Fonct_ECS       [-]     Ratio de fonctionement du générateur
        /// </summary>
        public double Rat_Fonct_ECS { get; private set; }

		public IMoteur_Generateur_Thermodynamique Generateur_Thermo_Chauffage { get { return this.m_Generateur_Thermo_Chauffage; } }

		public IMoteur_Generateur_Thermodynamique Generateur_Thermo_ECS { get { return this.m_Generateur_Thermo_ECS; } }

		public ICOMETH_Data_Generateur Data { get; set; }
		public double Theta_amb { get; set; }

		public IMoteur_Source_Amont Source_Amont { get; set; }
		public double Theta_amont { get; set; }
		public double Waux_Am { get; set; }

		/// <summary>
		/// Copied into the hot water sub-generator at each Run_Ecs, so a change takes effect on the
		/// next run.
		/// </summary>
		public int IdEcs_Seul { get; set; }

		public RT_Types_Energies Id_En_Gen { get { return RT_Types_Energies.Electricite; } }

		/// <summary>
		/// Phi_Rejet : Puissance thermique [W] rejetée par le générateur thermodynamique
		/// </summary>
		public double Phi_Rejet { get; set; }

		public RT_Types_Fonctionnements_Generateur Id_Fou_Gen { get { return RT_Types_Fonctionnements_Generateur.Chauffage_et_ECS; } }

		public double Qrest { get; private set; }

		public double Phi_vc { get; private set; }

		public double Qprelec { get; private set; }

		public double Waux_Pro { get; private set; }

		public double Pmax { get; private set; }

		public double Q_cons { get; private set; }

		public double Taux_Charge { get; private set; }

		/// <summary>
		/// Forwards Rat_Fonct_ECS, which Run_Ecs sets and Init_OnNewHour zeroes.
		/// </summary>
		public double R_fonctecs { get { return Rat_Fonct_ECS; } }

		public double Pn_Gen_Ecs { get; private set; }

		/// <summary>
		/// Pn_Gen_Ch :     Puissance nominale du générateur de chauffage [W]
		/// </summary>
		public double Pn_Gen_Ch { get; private set; }


        public RT_Consommations_Energies Q_Cef_Ecs { get; private set; }


        public RT_Consommations_Energies Q_Cef_Ch { get; private set; }

		/// <summary>
		/// Initialiser le moteur.
		/// </summary>
		public void Initialise()
		{
			// pData is null unless Data is the double-service data type, so these lines throw on
			// any other data.
			m_Id = pData.Index;
			m_Name = pData.Name;

			// Both sub-generators read the same Data object and build their own matrices from it.
			m_Generateur_Thermo_Chauffage.Data = this.Data;
			m_Generateur_Thermo_Chauffage.Initialise();
			m_Generateur_Thermo_ECS.Data = this.Data;
			m_Generateur_Thermo_ECS.Initialise();

			// Must follow the heating Initialise so that Paux is already computed.
			m_Generateur_Thermo_ECS.Paux_Ecs = m_Generateur_Thermo_Chauffage.Paux;
			
			Pn_Gen_Ch = m_Generateur_Thermo_Chauffage.Pn_Gen_Ch;
			Pn_Gen_Ecs = m_Generateur_Thermo_ECS.Pn_Gen_Ecs;
		}

		/// <summary>
		/// Terminer le calcul.
		/// </summary>
		public void Termine(Object sender, EventArgs e)
		{

		}

		/// <summary>
		/// Initialiser les variables.
		/// </summary>
		public void Init_Variables()
		{
			// Reset before each run, whereas the hourly values are reset only by Init_OnNewHour.
			Q_cons = 0.0;
			Phi_vc = 0.0;
			m_Poste_Utilise_En_Dernier = null;
		}

		/// <summary>
		/// Initialiser les données au début d'une nouvelle heure.
		/// </summary>
		public void Init_OnNewHour(Object sender, EventArgs e)
		{
			// Taux_Charge is zeroed here and not in Init_Variables, because Run_Ch and Run_Ecs add
			// to it across the hour.
			Q_fou = 0.0;
			Qrest = 0.0;
			Rat_Fonct_ECS = 0.0;
			Waux_Pro = 0.0;
			
			Eta_eff = 0.0;

			Qprelec = 0.0;
            Taux_Charge = 0.0;
			Waux_Am = 0.0;

			m_Generateur_Thermo_Chauffage.Init_OnNewHour();
			m_Generateur_Thermo_ECS.Init_OnNewHour();
		}

        public double Run_Ecs(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            // Both tables are cleared, so after a hot water run the heating table is empty for
            // this call.
            Q_Cef_Ch.Clear();
            Q_Cef_Ecs.Clear();

            Init_Variables();

            this.Transfert_Data(m_Generateur_Thermo_ECS);
            this.m_Generateur_Thermo_ECS.IdEcs_Seul = this.IdEcs_Seul;
            // The returned value becomes Q_fou, and Calcul_Final_Donnees_Sortie then copies it
            // again from the same sub-generator.
            Q_fou = m_Generateur_Thermo_ECS.Run_Ecs(aQreq, aTheta_aval, aRat_puiDispo);
            // Only the electricity entry is carried over, matching Id_En_Gen.
            Q_Cef_Ecs[this.Id_En_Gen] = m_Generateur_Thermo_ECS.Q_Cef_Ecs[this.Id_En_Gen];
            Rat_Fonct_ECS = m_Generateur_Thermo_ECS.R_fonctecs;
			// Adds the full hot water load ratio, whereas Run_Ch weights heating by aRat_puiDispo.
			// Hot water at 0.3, then heating at 0.8 with aRat_puiDispo 0.5, gives 0.3 + 0.4 = 0.7
			// for the hour.
			Taux_Charge = Taux_Charge + m_Generateur_Thermo_ECS.Taux_Charge;
			m_Poste_Utilise_En_Dernier = m_Generateur_Thermo_ECS;

            Calcul_Final_Donnees_Sortie();
            return Q_fou;
        }

        public double Run_Ch(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            Q_Cef_Ch.Clear();
            Q_Cef_Ecs.Clear();

            Init_Variables();

            this.Transfert_Data(m_Generateur_Thermo_Chauffage);
            // The return value is not used; Q_fou comes from Calcul_Final_Donnees_Sortie below.
            m_Generateur_Thermo_Chauffage.Run_Ch(aQreq, aTheta_aval, aRat_puiDispo);
            Q_Cef_Ch[this.Id_En_Gen] = m_Generateur_Thermo_Chauffage.Q_Cef_Ch[this.Id_En_Gen];
			Taux_Charge = Taux_Charge + aRat_puiDispo * m_Generateur_Thermo_Chauffage.Taux_Charge;
			m_Poste_Utilise_En_Dernier = m_Generateur_Thermo_Chauffage;

            Calcul_Final_Donnees_Sortie();
            return Q_fou;
        }

        /// <summary>
        /// Only the ambient temperature is passed down. Other inputs reach the sub-generators
        /// through Data or through properties set in Run_Ecs.
        /// </summary>
        private void Transfert_Data(Generateur_Thermo_Elec_MonoPoste lGenerateur)
		{
			lGenerateur.Theta_amb = this.Theta_amb;
		}

		/// <summary>
		/// Overwrites the shared outputs with those of the last sub-generator run. The callers
		/// handle Taux_Charge and the consumption tables.
		/// </summary>
		private void Calcul_Final_Donnees_Sortie()
		{
            this.Q_cons = m_Poste_Utilise_En_Dernier.Q_cons;
			this.Q_fou = m_Poste_Utilise_En_Dernier.Q_fou;
			this.Eta_eff = m_Poste_Utilise_En_Dernier.Eta_eff;
			this.Qrest = m_Poste_Utilise_En_Dernier.Qrest;
			this.Phi_Rejet = m_Poste_Utilise_En_Dernier.Phi_Rejet;
			this.Pmax = m_Poste_Utilise_En_Dernier.Pmax;
		}

		#endregion Methods
	}
}
