/*
 * Computes the hourly heating output and electricity use of the heating half of a dual-service
 * heat pump. Initialise reads the _Ch fields of the shared data object, builds the COP and
 * absorbed-power tables for the declared source type, and binds the part-load routine that matches
 * the compressor mode. Each hour, Run_Ch resets state and tests the stop conditions. If the pump
 * runs, Calcul_Differencie interpolates the full-load COP in the base class, then derives the
 * absorbed and delivered full-load powers, then applies the part-load routine.
 * Calcul_Final_Donnees_Sortie scales the per-unit results by Rdim. Initialise must run before
 * Run_Ch, because the tables, the delegate and Paux are set there.
 */
using System;
using RT2012.Extensions;

namespace LorleFen
{
	/// <summary>
	/// Heating half of the dual-service heat pump. Initialise builds the performance tables from
	/// the _Ch data, and its auxiliary power Paux is handed to the hot water half by LorleFen.
	/// </summary>
	class Generateur_Thermo_Elec_Chauffage : Generateur_Thermo_Elec_MonoPoste, IMoteur_Service_Chauffage
	{
		/// <summary>
		/// The default Taux applies when its status is default; a justified Taux is multiplied by
		/// Taux_Correction, so a declared 0.02 becomes 0.022.
		/// </summary>
		internal static readonly double Taux_ChEcs_Default = 0.02;		// [-]
		internal static readonly double Taux_Correction = 1.1;			// [-]

		const double Deq_conventionnel = 0.5;
		/// <summary>
		/// These defaults apply only in continuous mode with default status. Justified values get
		/// +0.05 on LRcontmin and ×0.9 on CCP, so a declared 0.3 and 1.2 become 0.35 and 1.08.
		/// </summary>
		const double LRContMin_Elec_Default = 0.4;
		const double CCP_LRContMin_Elec_Default = 1.0;
		const double LRContMin_Correction = 0.05;
		const double CcpLRContMin_Correction = 0.9;

		/// <summary>
		/// Upper cap on the usable COP passed to the table builder, one per source type.
		/// </summary>
		const double COP_util_max_air_eau_Ch = 3.5;
		const double COP_util_max_eau_de_nappe_eau_Ch = 4.7;
		const double COP_util_max_eau_glycolee_eau_Ch = 3.7;

		/// <summary>
		/// Initialise binds this to the continuous or on/off routine, and Calcul_Differencie calls
		/// it; it stays null until Initialise runs.
		/// </summary>
		private delegate void D_Calcul_Performance_Charge_Non_Nulle_Partielle(double aRat_puiDispo);
		private D_Calcul_Performance_Charge_Non_Nulle_Partielle Calcul_Performance_Charge_Non_Nulle_Partielle;

		/// <summary>
		/// Part-load intermediates, overwritten on each call that reaches part load.
		/// </summary>
		protected double m_Pcomp_LRcontmin = 0.0;
		protected double m_LR_cycl = 0.0;
		protected double m_CCP_LRcontmin_net = 0.0;
		protected double m_COP_LR_net = 0.0;
		protected double m_COP_pc_net = 0.0;

		private E_Fonctionnement_Compresseur Fonctionnement_Compresseur { get; set; }
		private double LRcontmin { get; set; }
		private double CCP_LRcontmin { get; set; }
		private double Deq { get; set; }
		private double Dfou0 { get; set; }

		public Generateur_Thermo_Elec_Chauffage() : base()
		{
			// Created here so that Run_Ch can Clear it on the first hour.
			Q_Cef_Ch = new RT_Consommations_Energies();
		}

		~Generateur_Thermo_Elec_Chauffage()
		{
			Q_Cef_Ch = null;
		}

		/// <summary>
		/// An exception thrown for an unrecognised enum value stops Initialise before the delegate
		/// is bound.
		/// </summary>
		private void Convert_Donnees_Generateur()
		{
			m_Id = pData.Index;
			m_Name = pData.Name;

			Deq = Deq_conventionnel;

			// Dfou0 by emitter inertia.
			if (pData.Typo_Emetteur_Ch == E_Emetteur.Plancher_et_plafond_chauffant_ou_rafraichissant_integres_au_bati_inertie_forte)
				Dfou0 = 32.0;
			else if (pData.Typo_Emetteur_Ch == E_Emetteur.Radiateurs_et_plafonds_chauffants_ou_rafraichissant_d_inertie_moyenne)
				Dfou0 = 19.0;
			else if (pData.Typo_Emetteur_Ch == E_Emetteur.VCV_plafonds_chauffants_ou_rafraichissant_d_inertie_faible)
				Dfou0 = 6.0;
			else if (pData.Typo_Emetteur_Ch == E_Emetteur.systemes_a_air)
				Dfou0 = 2.0;
			else
				throw new Exception("La valeur du type d'emetteur en chauffage n'est pas correctement saisie");

			// A default status forces on/off cycling, whatever mode is declared.
			if (pData.Statut_Fonct_Part_Ch == E_Valeur_Declaree_Defaut.Valeur_Par_Defaut)
				Fonctionnement_Compresseur = E_Fonctionnement_Compresseur.Fonctionnement_cycle_marche_arret_compresseur;
			else
				Fonctionnement_Compresseur = pData.Fonctionnement_Compresseur_Ch;

			// Only the continuous mode uses declared minimum-ratio values; on/off cycling gets 1.
			if (Fonctionnement_Compresseur == E_Fonctionnement_Compresseur.Fonctionnement_mode_continu_compresseur)
			{
				if (pData.Statut_Fonctionnement_Continu_Ch == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Par_Defaut)
				{
					LRcontmin = LRContMin_Elec_Default;
					CCP_LRcontmin = CCP_LRContMin_Elec_Default;
				}
				else if (pData.Statut_Fonctionnement_Continu_Ch == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Justifiee)
				{
					LRcontmin = pData.LRcontmin_Ch + LRContMin_Correction;
					CCP_LRcontmin = pData.CCP_LRcontmin_Ch * CcpLRContMin_Correction;
				}
				else if (pData.Statut_Fonctionnement_Continu_Ch == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Certifiee)
				{
					LRcontmin = pData.LRcontmin_Ch;
					CCP_LRcontmin = pData.CCP_LRcontmin_Ch;
				}
				else
					throw new Exception("La valeur prise par Statut_Fonctionnement_Continu est inconnue. Choisir entre 0, 1 ou 2");
			}
			else
			{
				// With both values at 1, every load below full load goes through the cycling
				// formula, and LR_cycl equals LR.
				LRcontmin = 1.0;
				CCP_LRcontmin = 1.0;
			}

			if (pData.Statut_Taux_Ch == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Par_Defaut)
				Taux = Taux_ChEcs_Default;
			else if (pData.Statut_Taux_Ch == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Justifiee)
				Taux = pData.Taux_Ch * Taux_Correction;
			else if (pData.Statut_Taux_Ch == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Certifiee)
				Taux = pData.Taux_Ch;
			else
				throw new Exception("La valeur prise par Statut_Taux est inconnue. Choisir entre 0, 1 ou 2");

			// These limits feed the stop test in Run_Ch.
			Theta_Max_Av = pData.Theta_Max_Av_Ch;
			Theta_Min_Am = pData.Theta_Min_Am_Ch;
			Lim_Theta = pData.Lim_Theta_Ch;

			if (pData.Sys_Thermo_ds == E_Systeme_Thermodynamique_Double_Service.Pac_air_exterieur_eau)
			{
				// Fills the temperature axes and both tables through the out fields, capping the
				// usable COP at the constant for this source type.
				Outils_Prepro_Generateur.Create_Matrices_Pac_air_exterieur_eau_Ch(
					pData.Name, (int)pData.Statut_Donnee_Ch, (int)pData.Statut_Val_Pivot_Ch,
					pData.Val_Pabs_Ch, pData.Val_Cop_Ch, COP_util_max_air_eau_Ch,
					pData.Pabs_Ch, pData.Performance_Ch, pData.COR_Ch,
					out m_Val_Theta_Amont, out m_Val_Theta_Aval, out m_Matrice_Performances,
					out m_Matrice_Puissance_Absorbee_Pleine_Charge,
					(int)pData.Theta_Aval_Air_Eau_Ch, (int)pData.Theta_Amont_Air_Eau_Ch);
				// The nominal node is [1, 3] for outdoor air, [1, 1] for the water sources.
				Pabs_Nom = Matrice_Puissance_Absorbee_Pleine_Charge[1, 3];
				// Nominal heating power is the nominal absorbed power times the COP at that node;
				// for example, 2 kW × 3 gives 6 kW.
				Pn_Gen_Ch = Matrice_Puissance_Absorbee_Pleine_Charge[1, 3] * Matrice_Performances[1, 3];
			}
			else if (pData.Sys_Thermo_ds == E_Systeme_Thermodynamique_Double_Service.Pac_eau_de_nappe_eau)
			{
				Outils_Prepro_Generateur.Create_Matrices_Pac_eau_de_nappe_eau_Ch(
					pData.Name, (int)pData.Statut_Donnee_Ch, (int)pData.Statut_Val_Pivot_Ch,
					pData.Val_Pabs_Ch, pData.Val_Cop_Ch, COP_util_max_eau_de_nappe_eau_Ch,
					pData.Pabs_Ch, pData.Performance_Ch, pData.COR_Ch,
					out m_Val_Theta_Amont, out m_Val_Theta_Aval, out m_Matrice_Performances,
					out m_Matrice_Puissance_Absorbee_Pleine_Charge,
					(int)pData.Theta_Aval_Eau_De_Nappe_Eau_Ch, (int)pData.Theta_Amont_Eau_De_Nappe_Eau_Ch);
				Pabs_Nom = Matrice_Puissance_Absorbee_Pleine_Charge[1, 1];
				Pn_Gen_Ch = Matrice_Puissance_Absorbee_Pleine_Charge[1, 1] * Matrice_Performances[1, 1];
			}
			else if (pData.Sys_Thermo_ds == E_Systeme_Thermodynamique_Double_Service.Pac_eau_glycolee_eau)
			{
				Outils_Prepro_Generateur.Create_Matrices_Pac_eau_glycolee_eau_Ch(
					pData.Name, (int)pData.Statut_Donnee_Ch, (int)pData.Statut_Val_Pivot_Ch,
					pData.Val_Pabs_Ch, pData.Val_Cop_Ch, COP_util_max_eau_glycolee_eau_Ch,
					pData.Pabs_Ch, pData.Performance_Ch, pData.COR_Ch,
					out m_Val_Theta_Amont, out m_Val_Theta_Aval, out m_Matrice_Performances,
					out m_Matrice_Puissance_Absorbee_Pleine_Charge,
					(int)pData.Theta_Aval_Eau_Glycolee_Eau_Ch, (int)pData.Theta_Amont_Eau_Glycolee_Eau_Ch);
				Pabs_Nom = Matrice_Puissance_Absorbee_Pleine_Charge[1, 1];
				Pn_Gen_Ch = Matrice_Puissance_Absorbee_Pleine_Charge[1, 1] * Matrice_Performances[1, 1];
			}
			else
				throw new Exception("La valeur prise par Sys_Thermo_ds est inconnue. Choisir entre 1, 2 ou 3");

			// Auxiliary power, shared with the hot water half.
			m_Paux = Taux * Pabs_Nom;

			// The base class brackets temperatures using these counts, so each axis needs at least
			// one point.
			m_Nb_Theta_Amont = m_Val_Theta_Amont.Length;
			m_Nb_Theta_Aval = m_Val_Theta_Aval.Length;

			// Pmax starts at nominal power; after each hour, Calcul_Final_Donnees_Sortie replaces
			// it with that hour's full-load output.
			Pmax = Pn_Gen_Ch;
		}

		public void Initialise()
		{
			// Must come first, since it sets the compressor mode tested below.
			Convert_Donnees_Generateur();
			if (Fonctionnement_Compresseur == E_Fonctionnement_Compresseur.Fonctionnement_mode_continu_compresseur)
				Calcul_Performance_Charge_Non_Nulle_Partielle = Calcul_Performance_Charge_Non_Nulle_Partielle_Mode_Continu;
			else if (Fonctionnement_Compresseur == E_Fonctionnement_Compresseur.Fonctionnement_cycle_marche_arret_compresseur)
				Calcul_Performance_Charge_Non_Nulle_Partielle = Calcul_Performance_Charge_Non_Nulle_Partielle_En_Fonctionnement_Cycle_Marche_Arret;
			else
				throw new NotSupportedException("Ce type de fonctionnement du compresseur n'est pas supporté.");
		}

		protected override void Calcul_Differencie(double aQreq, double aTheta_aval, double aRat_puiDispo)
		{
			// The order is required: absorbed power reuses the bracket indices and coefficients
			// set by the COP step, and delivered power needs both results.
			Calcul_Performance_Pleine_Charge(aTheta_aval);
			Calcul_Puissance_Absorbee_Pleine_Charge(aRat_puiDispo);
			Calcul_Puissance_Fournie_Pleine_Charge();
			// With zero full-load output or zero request, only the scaled auxiliaries draw. This
			// also keeps the part-load step from dividing by m_Pfou_pc.
			if (m_Pfou_pc != 0 && Qreqact != 0)
				Calcul_Performance_Charge_Non_Nulle_Partielle(aRat_puiDispo);
			else
				m_Pabs_LR = m_Paux * aRat_puiDispo;
		}

		/// <summary>
		/// Bilinear interpolation of the absorbed power, scaled by the available power ratio.
		/// </summary>
		private void Calcul_Puissance_Absorbee_Pleine_Charge(double aRat_puiDispo)
		{
			// Bilinear weights; for example, CTheta_Av 0.25 and CTheta_Am 0.5 give weights 0.375,
			// 0.375, 0.125 and 0.125 on the four nodes.
			double lX1 = 1.0 - m_CTheta_Av;
			double lY1 = 1.0 - m_CTheta_Am;
			m_Pabs_pc = (lX1 * lY1 * Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_1 - 1, m_I_Theta_Am_1 - 1]
						+ lX1 * m_CTheta_Am * Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_1 - 1, m_I_Theta_Am_2 - 1]
						+ m_CTheta_Av * lY1 * Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_2 - 1, m_I_Theta_Am_1 - 1]
						+ m_CTheta_Av * m_CTheta_Am * Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_2 - 1, m_I_Theta_Am_2 - 1]) * aRat_puiDispo;
		}

		private void Init_Calcul_Performance_Charge_Non_Nulle_Partielle(double aRat_puiDispo)
		{
			// The compressor share excludes the auxiliaries, scaled like Pabs_pc.
			m_Pcomp_pc = m_Pabs_pc - m_Paux * aRat_puiDispo;
			// The Min caps LR at 1. For example, Qreqact 3 with Pfou_pc 6 gives LR 0.5; with
			// LRcontmin 0.4, that gives LR_cycl 1.25.
			m_Pfou_LR = Math.Min(Qreqact, m_Pfou_pc);
			m_LR = m_Pfou_LR / m_Pfou_pc;
			m_LR_cycl = m_LR / LRcontmin;
			m_COP_pc_net = m_Pfou_pc / m_Pcomp_pc;
			// Restates the gross CCP in compressor-only terms by taking the scaled auxiliaries out
			// of the absorbed power at LRcontmin.
			m_CCP_LRcontmin_net = LRcontmin * m_Pcomp_pc * CCP_LRcontmin / (LRcontmin * m_Pabs_pc - CCP_LRcontmin * m_Paux * aRat_puiDispo);
		}

		private void Calcul_Performance_Charge_Non_Nulle_Partielle_Mode_Continu(double aRat_puiDispo)
		{
			Init_Calcul_Performance_Charge_Non_Nulle_Partielle(aRat_puiDispo);
			// For example, COP_pc_net 4, CCP_net 1.1, LRcontmin 0.4 and LR 0.7 give 4 × (1 + 0.1 ×
			// 0.3 / 0.6) = 4.2.
			if (m_LR >= LRcontmin)
			{
				// From CCP_net times COP_pc_net at LRcontmin to COP_pc_net at full load.
				if (LRcontmin < 1)
					m_COP_LR_net = m_COP_pc_net * (1 + (m_CCP_LRcontmin_net - 1) * (1 - m_LR) / (1 - LRcontmin));
				else
					m_COP_LR_net = m_COP_pc_net * m_CCP_LRcontmin_net;
				// Running continuously above LRcontmin carries no cycling loss.
				m_Pcomp_LR = m_Pfou_LR / m_COP_LR_net;
				m_Pcompma = 0.0;
			}
			else
				Calcul_Cycle_Marche_Arret();
			// Absorbed power is compressor power plus scaled auxiliaries plus any cycling loss.
			m_Pabs_LR = m_Pcomp_LR + m_Paux * aRat_puiDispo + m_Pcompma;
		}

		private void Calcul_Performance_Charge_Non_Nulle_Partielle_En_Fonctionnement_Cycle_Marche_Arret(double aRat_puiDispo)
		{
			Init_Calcul_Performance_Charge_Non_Nulle_Partielle(aRat_puiDispo);
			// The cycling formula applies at every part load, because LRcontmin is 1 in this mode.
			Calcul_Cycle_Marche_Arret();
			m_Pabs_LR = m_Pcomp_LR + m_Paux * aRat_puiDispo + m_Pcompma;
		}

		/// <summary>
		/// Below LRcontmin the compressor cycles at its minimum continuous point, with the cycling
		/// loss Pcomp_LRcontmin * Deq * LR_cycl * (1 - LR_cycl) / Dfou0.
		/// </summary>
		private void Calcul_Cycle_Marche_Arret()
		{
			// For example, Pfou_pc 6, LRcontmin 1, COP_pc_net 4 and CCP_net 1 give 1.5.
			m_Pcomp_LRcontmin = m_Pfou_pc * LRcontmin / (m_COP_pc_net * m_CCP_LRcontmin_net);
			// This reduces to Pcomp_LRcontmin × LR / LRcontmin, so LR 0.5 gives 0.75.
			m_Pcomp_LR = m_Pcomp_LRcontmin * (1 - (LRcontmin - m_LR) / LRcontmin);
			// Continuing the example with Dfou0 19: 1.5 × 0.5 × 0.5 × 0.5 / 19 ≈ 0.0099. The loss
			// falls to zero when LR_cycl is 1.
			m_Pcompma = m_Pcomp_LRcontmin * Deq * m_LR_cycl * (1 - m_LR_cycl) / Dfou0;
		}

		protected override void Calcul_Final_Donnees_Sortie(double aQreq)
		{
			// A zero full-load output gives a load ratio of 0 instead of a division by zero.
			if (m_Pfou_pc == 0.0)
				Taux_Charge = 0;
			else
				Taux_Charge = m_Pfou_LR / m_Pfou_pc;
			// Per-unit powers are multiplied back by Rdim to give totals.
			Q_cons = Data.Rdim * m_Pabs_LR;
			Q_fou = Data.Rdim * m_Pfou_LR;
			Eta_eff = Q_fou / Q_cons;
			Qrest = Data.Rdim * (Qreqact - m_Pfou_LR);
			Phi_Rejet = Math.Min(0.0, (m_Pcomp_LR + m_Pcompma - m_Pfou_LR) * Data.Rdim);
			Pmax = m_Pfou_pc;
		}

		public override RT_Types_Fonctionnements_Generateur Id_Fou_Gen
		{
			get { return RT_Types_Fonctionnements_Generateur.Chauffage; }
		}

		public double Pn_Gen_Ch { get; private set; }

		public RT_Consommations_Energies Q_Cef_Ch { get; private set; }

		public double Run_Ch(double aQreq, double aTheta_aval, double aRat_puiDispo)
		{
			Q_Cef_Ch.Clear();
			Init_Variables();
			// The request is converted to a per-unit value to match the tables; outputs are scaled
			// back by Rdim.
			Qreqact = aQreq / pData.Rdim;

			// Stopped on a zero request, no available power, or when the source temperatures break
			// the limit rule (1: both limits crossed, 2: either one); only the auxiliaries then draw.
			if (aQreq != 0 && aRat_puiDispo != 0
				&& !(Lim_Theta == E_Lim_T.Limite_sur_Tmax_et_Tmin && Theta_amont < Theta_Min_Am && aTheta_aval > Theta_Max_Av)
				&& !(Lim_Theta == E_Lim_T.Limite_sur_Tmax_ou_Tmin && (Theta_amont < Theta_Min_Am || aTheta_aval > Theta_Max_Av)))
			{
				Calcul_Differencie(aQreq, aTheta_aval, aRat_puiDispo);
			}
			else
			{
				m_LR = 0.0;
				// When stopped, only the auxiliaries draw, scaled by the available-power ratio;
				// nothing is delivered.
				m_Pabs_LR = aRat_puiDispo * Paux;
				m_Pfou_LR = 0.0;
			}

			Calcul_Final_Donnees_Sortie(aQreq);
			// Consumption is recorded under electricity, the only energy this generator reports.
			Q_Cef_Ch[Id_En_Gen] = m_Pabs_LR * Data.Rdim;
			// The return value is the heat delivered this hour, already scaled by Rdim.
			return Q_fou;
		}
	}
}
