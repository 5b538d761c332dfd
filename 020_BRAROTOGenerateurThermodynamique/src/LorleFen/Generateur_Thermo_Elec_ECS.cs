/*
 * Models a thermodynamic electric generator in its domestic hot water mode. Initialise turns the
 * input data into a rate Taux, temperature limits and interpolation matrices. Each Run_Ecs call
 * then either stops the machine or runs the full-load and part-load steps, and it scales the
 * results back by Data.Rdim. Calcul_Differencie chains four steps that pass results through shared
 * m_ fields, so their order matters. The caller sets Paux_Ecs and IdEcs_Seul; Paux_Ecs is
 * subtracted from full-load absorbed power to get compressor power and is added back as auxiliary
 * power.
 */
using System;
using RT2012.Extensions;

namespace LorleFen
{
	class Generateur_Thermo_Elec_ECS : Generateur_Thermo_Elec_MonoPoste, IMoteur_Service_ECS
	{
		// Variables d'état

		internal static readonly double Taux_ChEcs_Default = 0.02;		// [-]
		/// <summary>
		/// Multiplies a justified rate, so an input Taux_Ch of 0.05 becomes 0.055. A certified rate
		/// is taken as it is.
		/// </summary>
		internal static readonly double Taux_Correction = 1.1;			// [-]	
		
		// Ecs
		const double Cpa = 1006;									// [J/kg/K]
		/// <summary>
		/// Upper COP limit handed to the air/water matrix builder; the groundwater and glycol-water
		/// builders get their own limits below.
		/// </summary>
		const double COP_util_max_air_eau_Ecs = 2.7;
		const double COP_util_max_eau_de_nappe_eau_Ecs = 3.7;		// [-]
		const double COP_util_max_eau_glycolee_eau_Ecs = 2.8;


		/// <summary>
		/// Stays 0 until LorleFen.Initialise copies the heating generator's Paux into it.
		/// </summary>
		private double m_Paux_Ecs = 0.0;

		
		public double Paux_Ecs
		{
			get { return m_Paux_Ecs; }
			set { m_Paux_Ecs = value; }
		}


		/// <summary>
		/// Used as a flag in the auxiliary power formula: only 1 keeps the idle share.
		/// </summary>
		public int IdEcs_Seul { get; set; }							// 1-oui,  2-non, (3-E_fonctionnementECS.SansObjet)
		
		
		// Constructeur/destructeur
		public Generateur_Thermo_Elec_ECS() : base()
		{
			// Created once here; Run_Ecs clears and refills it on every call rather than
			// allocating a new table.
			Q_Cef_Ecs = new RT_Consommations_Energies();
		}

		~Generateur_Thermo_Elec_ECS()
		{
			Q_Cef_Ecs = null;
		}

		/// <summary>
		/// Reached through Initialise, which must come before any Run_Ecs call because this fills
		/// the matrices and limits the run reads. An unknown rate status or system kind throws
		/// rather than leaving them unset.
		/// </summary>
		private void Convert_Donnees_Generateur()
		{
			m_Id = pData.Index;
			m_Name = pData.Name;

			if (pData.Statut_Taux_Ch != E_Valeur_Certifie_Justifiee_Defaut.Valeur_Par_Defaut
				&& pData.Statut_Taux_Ch != E_Valeur_Certifie_Justifiee_Defaut.Valeur_Justifiee
				&& pData.Statut_Taux_Ch != E_Valeur_Certifie_Justifiee_Defaut.Valeur_Certifiee )
				throw new Exception("La valeur prise par Statut_Taux est inconnue. Choisir entre 0, 1 ou 2");
			else if ( pData.Statut_Taux_Ch == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Par_Defaut )
				Taux = Taux_ChEcs_Default;
			else if ( pData.Statut_Taux_Ch == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Justifiee )
				Taux = pData.Taux_Ch * Taux_Correction;
			else
				Taux = pData.Taux_Ch;
						

			 // Regles de def par defaut regle 4.2.2.9.2 mode operatoire
			Theta_Max_Av = pData.Theta_Max_Av_Ecs; // T Aval max accepté par l'appareil
			Theta_Min_Am = pData.Theta_Min_Am_Ecs;  // T Amont min accepté par l'appareil
			// In Run_Ecs, Lim_Theta decides whether crossing one limit or both stops the
			// generator.
			Lim_Theta = pData.Lim_Theta_Ecs;

		    // Each system kind has its own matrix builder and COP limit. Only the air/water and
		    // groundwater builders receive the chosen upstream and downstream temperature sets.
		    if (pData.Sys_Thermo_ds == E_Systeme_Thermodynamique_Double_Service.Pac_air_exterieur_eau)
		    {
				Outils_Prepro_Generateur.Create_Matrices_Pac_air_exterieur_eau_Ecs(
					pData.Name,
					(int)pData.Statut_Donnee_Ecs,
					(int)pData.Statut_Val_Pivot_Ecs,
					pData.Val_Pabs_Ecs,
					pData.Val_Cop_Ecs,
					COP_util_max_air_eau_Ecs,
					pData.Pabs_Ecs,
					pData.Performance_Ecs,
					pData.COR_Ecs,
					out m_Val_Theta_Amont,
					out m_Val_Theta_Aval,
					out m_Matrice_Performances,
					out m_Matrice_Puissance_Absorbee_Pleine_Charge,
		             (int)pData.Theta_Aval_Air_Eau_Ecs,
		             (int)pData.Theta_Amont_Air_Eau_Ecs
						);
		        // Nominal absorbed power and nominal output come from one fixed matrix cell. With
		        // 2000 W absorbed and a performance of 2.5 there, Pn_Gen_Ecs is 5000 W.
		        Pabs_Nom = Matrice_Puissance_Absorbee_Pleine_Charge[4, 2];
				Pn_Gen_Ecs = m_Matrice_Puissance_Absorbee_Pleine_Charge[4, 2] * m_Matrice_Performances[4, 2];
		    }
            else if (pData.Sys_Thermo_ds == E_Systeme_Thermodynamique_Double_Service.Pac_eau_de_nappe_eau)
		    {
                Outils_Prepro_Generateur.Create_Matrices_Pac_eau_de_nappe_eau_Ecs(
					pData.Name,
					(int)pData.Statut_Donnee_Ecs,
					(int)pData.Statut_Val_Pivot_Ecs,
					pData.Val_Pabs_Ecs,
					pData.Val_Cop_Ecs,
					COP_util_max_eau_de_nappe_eau_Ecs,
					pData.Pabs_Ecs,
					pData.Performance_Ecs,
					pData.COR_Ecs,
					out m_Val_Theta_Amont,
					out m_Val_Theta_Aval,
					out m_Matrice_Performances,
					out m_Matrice_Puissance_Absorbee_Pleine_Charge,
                    (int)pData.Theta_Aval_Eau_De_Nappe_Eau_Ecs,
                    (int)pData.Theta_Amont_Eau_De_Nappe_Eau_Ecs
						);
                Pabs_Nom = Matrice_Puissance_Absorbee_Pleine_Charge[4, 1];
                Pn_Gen_Ecs = Matrice_Puissance_Absorbee_Pleine_Charge[4, 1] * m_Matrice_Performances[4, 1];
		    }
            else if (pData.Sys_Thermo_ds == E_Systeme_Thermodynamique_Double_Service.Pac_eau_glycolee_eau)
		    {
                Outils_Prepro_Generateur.Create_Matrices_Pac_eau_glycolee_eau_Ecs(
					pData.Name,
					(int)pData.Statut_Donnee_Ecs,
					(int)pData.Statut_Val_Pivot_Ecs,
					pData.Val_Pabs_Ecs,
					pData.Val_Cop_Ecs,
					COP_util_max_eau_glycolee_eau_Ecs,
					pData.Pabs_Ecs,
					pData.Performance_Ecs,
					pData.COR_Ecs,
					out m_Val_Theta_Amont,
					out m_Val_Theta_Aval,
					out m_Matrice_Performances,
					out m_Matrice_Puissance_Absorbee_Pleine_Charge);

                Pabs_Nom = Matrice_Puissance_Absorbee_Pleine_Charge[4, 1];
                Pn_Gen_Ecs = Matrice_Puissance_Absorbee_Pleine_Charge[4, 1] * m_Matrice_Performances[4, 1];
		    }
			else
		    {
		        // Sans_objet and any undefined value end here, so a generator without a system
		        // kind cannot be initialised.
		        throw new Exception("La valeur prise par Sys_Thermo_ds est inconnue. Choisir entre 1, 2 ou 3");
		    }

			m_Nb_Theta_Amont = m_Val_Theta_Amont.Length;
			m_Nb_Theta_Aval = m_Val_Theta_Aval.Length;
			// This is only a starting value; Calcul_Final_Donnees_Sortie replaces Pmax with the
			// full-load output of each run.
			Pmax = Pn_Gen_Ecs;


        }

        public void Initialise()
        {
            Convert_Donnees_Generateur();
        }

		/// <summary>
		/// The absorbed-power step reads interpolation indices and weights that it does not set, so
		/// those must be ready first. The part-load step reads m_Pabs_pc and m_Pfou_pc, so it comes
		/// last. Demand comes from Qreqact, not from aQreq.
		/// </summary>
		protected override void Calcul_Differencie(double aQreq, double aTheta_aval, double aRat_puiDispo)
		{
			Calcul_Performance_Pleine_Charge(aTheta_aval);
			Calcul_Puissance_Absorbee_Pleine_Charge();
			Calcul_Puissance_Fournie_Pleine_Charge();
			Calcul_Performance_Charge_Partielle();
		}

		private void Calcul_Puissance_Absorbee_Pleine_Charge()
		{
			// Bilinear interpolation in the full-load absorbed-power matrix, with rows by
			// downstream and columns by upstream temperature; the indices are 1-based, hence the
			// -1. With m_CTheta_Av 0.25 and m_CTheta_Am 0.5, the four cells get weights 0.375,
			// 0.375, 0.125 and 0.125.
			double lX1 = 1.0 - m_CTheta_Av;
			double lY1 = 1.0 - m_CTheta_Am;

			m_Pabs_pc = lX1 * lY1 * Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_1 - 1, m_I_Theta_Am_1 - 1]
						+ lX1 * m_CTheta_Am * Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_1 - 1, m_I_Theta_Am_2 - 1]
						+ m_CTheta_Av * lY1 * Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_2 - 1, m_I_Theta_Am_1 - 1]
						+ m_CTheta_Av * m_CTheta_Am * Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_2 - 1, m_I_Theta_Am_2 - 1];
		}

		private void Calcul_Performance_Charge_Partielle()
		{
			// classe générateur thermo
			m_Pcomp_pc = m_Pabs_pc - m_Paux_Ecs;
			// Output is capped at full-load capacity, so LR cannot exceed 1. With Qreqact 3000 W
			// and m_Pfou_pc 6000 W, LR is 0.5 and compressor power is halved.
			m_Pfou_LR = Math.Min(Qreqact, m_Pfou_pc);
			m_LR = m_Pfou_LR / m_Pfou_pc;
			m_Pcomp_LR = m_LR * m_Pcomp_pc;
			m_Pcompma = 0.0;
			Finalisation_Calcul_Performances_Charge_Partielle();
		}

		private void Finalisation_Calcul_Performances_Charge_Partielle()
		{
			// Auxiliaries run in proportion to LR, plus the idle share when IdEcs_Seul is 1. With LR
			// 0.5, IdEcs_Seul 1 and Paux 100 W this gives 50 + 50 = 100 W.
			m_Paux = m_LR * m_Paux_Ecs + (IdEcs_Seul == 1 ? 1.0 : 0.0) * (1 - m_LR) * m_Paux_Ecs;
			m_Pabs_LR = m_Pcomp_LR + m_Paux + m_Pcompma;
			// COP is delivered over absorbed power, both still per unit of Rdim.
			m_COP_LR = m_Pfou_LR / m_Pabs_LR;
		}

		protected override void Calcul_Final_Donnees_Sortie(double aQreq)
		{
			// classe generateurthermo
			Taux_Charge = m_LR;
			// Per-unit values are scaled back by Rdim. With Rdim 2 and aQreq 8000 W, Qreqact is
			// 4000 W; if 3000 W is delivered, Q_fou is 6000 W and Qrest is 2000 W, which is aQreq
			// minus Q_fou.
			Q_cons = Data.Rdim * m_Pabs_LR;
			Q_fou = Data.Rdim * m_Pfou_LR;
			Eta_eff = m_COP_LR;
			Qrest = Data.Rdim * (Qreqact - m_Pfou_LR);
			Phi_Rejet = Math.Min(0.0, (m_Pcomp_LR + m_Pcompma - m_Pfou_LR) * Data.Rdim); 
			Pmax = m_Pfou_pc;  
			
			// classe generateurmonoposte
			R_fonctecs = m_LR;
		}

		public override RT_Types_Fonctionnements_Generateur Id_Fou_Gen
		{
			get { return RT_Types_Fonctionnements_Generateur.ECS; }
		}

		/// <summary>
		/// Set once in Convert_Donnees_Generateur and read by LorleFen.Initialise.
		/// </summary>
		public double Pn_Gen_Ecs { get; private set; }

		public RT_Consommations_Energies Q_Cef_Ecs { get; private set; }

		/// <summary>
		/// Equals the load ratio of the last Run_Ecs; LorleFen copies it into Rat_Fonct_ECS.
		/// </summary>
		public double R_fonctecs { get; private set; }

		public double Run_Ecs(double aQreq, double aTheta_aval, double aRat_puiDispo)
		{
			Q_Cef_Ecs.Clear();

			Init_Variables();

			// Demand per unit of Rdim; Calcul_Final_Donnees_Sortie multiplies every output back by
			// Data.Rdim.
			Qreqact = aQreq / pData.Rdim;

			// Stop cases are no demand or source temperatures outside limits.
			// Limite_sur_Tmax_et_Tmin needs both the upstream minimum and the downstream maximum
			// crossed, while Limite_sur_Tmax_ou_Tmin needs only one. Pas_de_limite matches neither
			// test.
			if (aQreq == 0
				|| (Lim_Theta == E_Lim_T.Limite_sur_Tmax_et_Tmin && Theta_amont < Theta_Min_Am && aTheta_aval > Theta_Max_Av)
				|| (Lim_Theta == E_Lim_T.Limite_sur_Tmax_ou_Tmin && (Theta_amont < Theta_Min_Am || aTheta_aval > Theta_Max_Av)))
			{
				m_LR = 0.0;
				m_COP_LR = 0.0;
				m_Pfou_LR = 0.0;
				// When stopped, absorbed power is the hot water auxiliary power only if IdEcs_Seul
				// is 1, and zero otherwise. Output and COP are zero either way.
				if(IdEcs_Seul == 1)
				{
					m_Pabs_LR = m_Paux_Ecs;
				}
				else
				{
					m_Pabs_LR = 0.0;	
				}

			}
			else
			{
				Calcul_Differencie(aQreq, aTheta_aval, aRat_puiDispo);
			}

			// Runs in both branches, so a stopped generator still publishes zero output, the whole
			// demand as Qrest, and its standby use.
			Calcul_Final_Donnees_Sortie(aQreq); 

			Q_Cef_Ecs[Id_En_Gen] = m_Pabs_LR * Data.Rdim;

            return Q_fou;
		}

	}
}
