using System;
using RT2012.Extensions;
using RT2012.Extensions.Enums;
using System.IO;

namespace T5_Elvilio_TELDATIA_CET
{
	[System.ComponentModel.Composition.ExportMetadata("DataType", "T5_Elvilio_TELDATIA_CET.T5_Elvilio_TELDATIA_CET_Data")]
	[System.ComponentModel.Composition.Export(typeof(RT2012.Extensions.IMoteur_Generateur_Extension))]
	class T5_Elvilio_TELDATIA_CET_Moteur : RT2012.Extensions.IMoteur_Generateur_Extension
	{
		// constante caracterisant la chaleur spécifique du fluide caloporteur
		const double Cpa = 1006; // J/kg/K

		// valeur par defaut du paramètre LRContMin dans le cas d'un moteur électrique
		const double LRContMin_Elec_Default = 0.4;
		const double CCP_LRContMin_Elec_Default = 1.0;

		// valeurs des corrections
		const double LRContMin_Correction = 0.05;
		const double CcpLRContMin_Correction = 0.9;
		const double Taux_ChEcs_Default = 0.02;
		const double Taux_Correction = 1.1;
		const double COP_Pabs_Correction = 0.9;

		//----------------- Variables d'entree au modèle -------------------

		// EQUIPEMENT ECS 
		public RT_Types_Fonctionnements_Generateur Id_Fou_Gen { get { return _Data.Id_Fou_Gen; } }

		// la variable suivante caracterise le compresseur
		public RT_Types_Energies Id_En_Gen { get { return RT_Types_Energies.Electricite; } }

		//--------------- Variables de sortie du modèle ------------------

		// PERFORMANCES  en entrée
		public double Pn_Gen_Ch { get; set; }

		public double Pn_Gen_Ecs { get; set; }

		public double Pmax { get; set; }

		public double Q_cons { get; set; }

		public double Q_fou { get; set; }

		public double Qprelec { get; set; }

		public double Qrest { get; set; }

		public double Taux_Charge { get; set; }

		// DETAILS de fonctionnement 

		public double R_fonctecs { get; set; }

		public double Waux_Pro { get; set; }

		public double Phi_vc { get; set; }

		public RT_Consommations_Energies Q_Cef_Ch { get; set; }

		public RT_Consommations_Energies Q_Cef_Ecs { get; set; }

		public double Phi_Rejet { get; set; }

		// Variables de sortie supplémentaires nécessaires au chaudiere
		[RT_SortieClimat(RT_Types_SortiesClimat.TEMP_EXT_INST)]
		public ISortieMoteur<double> Text { get; set; }

		[RT_SortieClimat(RT_Types_SortiesClimat.TEMP_EXT_BASE)]
		public ISortieMoteur<double> Text_base { get; set; }
		[RT_SortieClimat(RT_Types_SortiesClimat.TEMP_CW)]
		public ISortieMoteur<double> theta_cw { get; set; }

		[RT_SortieCalendrier(RT_Types_SortiesCalendrier.HEURE_LEGALE)]
		public ISortieMoteur<int> Heure_legal { get; set; }
		[RT_SortieCalendrier(RT_Types_SortiesCalendrier.NUM_MOIS)]
		public ISortieMoteur<RT_Mois> NumMois { get; set; }

		[RT_SortieCalendrier(RT_Types_SortiesCalendrier.NUM_JOUR)]
		public ISortieMoteur<int> NumJour { get; set; }

		[RT_SortieCalendrier(RT_Types_SortiesCalendrier.NUM_PAS_TEMPS)]
		public ISortieMoteur<int> Pastemps { get; set; }

		double Pastemps_moins1;
		double Recup_Qreq_ECS;
		double Theta_aval_ECS;
		double Q_fou_ECS;
		double Q_cons_ECS;
		double Q_rest_ECS;
		double Recup_Qreq_CH;
		double Theta_aval_CH;
		double Q_fou_CH;
		double Q_cons_CH;
		double Q_rest_CH;

		//----------------- Variables globales privées -----------------

		const string Cst_Nom_Fichier_Debug_Extension_Excel_ecs = "Sortie_base_ecs.txt";
		const string Cst_Nom_Fichier_Debug_Extension_Excel_ch = "Sortie_base_ch.txt";
		const string Cst_Nom_Fichier_Debug_Extension_Excel_chauffe = "Sortie_chauffe.txt";

		double theta_depart_em;
		double theta_retour_em;
		double mtheta_amont_calcule = 20;
		double mtheta_amont_considere;
		double LRcontmin;
		double CCP_LRcontmin;
		double Deq;
		double Dfou0;
		double Deq_conventionnel = 0.5; // conventionnel
		double Dfou0_Ecs = 26.0;

		// Taux Paux/Pabs au point pivot
		protected double Taux;
		// Vocabulaire du modéliste
		protected double Pabs_Nom; // Puissance absorbee au point pivot
		protected double Qreqact; // puissance fournie par la PAC a l amont utilise dans les calculs (en kW)
		// Limites de sollicitation de la PAC
		protected double Theta_Max_Av;
		// Indicateur sur la méthode à utiliser pour prendre en compte les limites imposées
		protected E_Lim_T Lim_Theta;
		protected double Theta_Min_Am;
		// caracteristiques du groupe ECS
		protected double m_Val_Cop_Ecs;
		protected double m_Val_Pabs_Ecs;
		// Données Teldatia
		protected int m_pivot_am;
		protected int m_pivot_av;
		protected double[] m_Val_Theta_Amont;
		protected double[] m_Val_Theta_Aval;
		protected double[,] m_Matrice_Performances;
		protected double[,] m_Matrice_Puissance_Absorbee_Pleine_Charge;
		double COP_util_max_Ecs = 3.7;
		double[] Cnnav_COP;
		double[] Cnnam_COP;
		double[] Cnnav_Pabs;
		double[] Cnnam_Pabs;
		protected int m_Nb_Theta_Amont;
		protected int m_I_Theta_Am_1;
		protected int m_I_Theta_Am_2;
		protected double m_Theta_Am_1;
		protected double m_Theta_Am_2;
		protected double m_CTheta_Am;
		protected int m_Nb_Theta_Aval;
		protected double m_Theta_Av_1;
		protected double m_Theta_Av_2;
		protected int m_I_Theta_Av_1;
		protected int m_I_Theta_Av_2;
		protected double m_CTheta_Av;
		// issues du calcul de la performance a PC
		protected double m_Pabs_pc;
		protected double m_Pfou_pc;
		protected double m_Pcomp_pc;
		protected double m_COP_pc;
		// issues du calcul de la performance a taux de charge LR
		protected double m_Pfou_LR;
		protected double m_LR;
		protected double m_Pcomp_LR;
		protected double m_Pcompma;
		protected double m_COP_LR;
		protected double m_Pabs_LR;
		protected double m_Pcomp_LRcontmin;
		protected double m_LR_cycl;
		protected double m_CCP_LRcontmin_net;
		protected double m_COP_LR_net;
		protected double m_COP_pc_net;
		protected double m_Paux;

		double id_ch_on;
		double Phi_rejet_ECS;
		double phi_rejet_ch;
		double DH_14;
		double Coef_BV;
		double cumul_coef_BV;
		double nb_cumul_coef_BV;
		double moy_coef_BV;
		double Bch_recal;
		double moy_glis_Bch_recal;
		double moy_glis_phi_rejet;
		double ad_moy_glis_Bch_recal_phi_rejet_hmoins1;
		double ad_moy_glis_Bch_recal_phi_rejet;
		double seuil_compt_phi_rejet;
		double cumul_id_ch_on;
		double phi_rejet_cum_hiver;
		double id_tempo_phi_rejet_cum;
		double id_tempo_phi_rejet_cum_bis;
		double tempo_phi_rejet_cum_inter;
		

		// Accumulation de Bch_recal sur les 24 dernieres heures
		double val_Bch_recal_hmoins23 = 0;
		double val_Bch_recal_hmoins22 = 0;
		double val_Bch_recal_hmoins21 = 0;
		double val_Bch_recal_hmoins20 = 0;
		double val_Bch_recal_hmoins19 = 0;
		double val_Bch_recal_hmoins18 = 0;
		double val_Bch_recal_hmoins17 = 0;
		double val_Bch_recal_hmoins16 = 0;
		double val_Bch_recal_hmoins15 = 0;
		double val_Bch_recal_hmoins14 = 0;
		double val_Bch_recal_hmoins13 = 0;
		double val_Bch_recal_hmoins12 = 0;
		double val_Bch_recal_hmoins11 = 0;
		double val_Bch_recal_hmoins10 = 0;
		double val_Bch_recal_hmoins9 = 0;
		double val_Bch_recal_hmoins8 = 0;
		double val_Bch_recal_hmoins7 = 0;
		double val_Bch_recal_hmoins6 = 0;
		double val_Bch_recal_hmoins5 = 0;
		double val_Bch_recal_hmoins4 = 0;
		double val_Bch_recal_hmoins3 = 0;
		double val_Bch_recal_hmoins2 = 0;
		double val_Bch_recal_hmoins1 = 0;
		double val_Bch_recal_h = 0;
		// Accumulation de phi_rejet_ECS sur les 24 dernieres heures
		double val_phi_rejet_ECS_hmoins23 = 0;
		double val_phi_rejet_ECS_hmoins22 = 0;
		double val_phi_rejet_ECS_hmoins21 = 0;
		double val_phi_rejet_ECS_hmoins20 = 0;
		double val_phi_rejet_ECS_hmoins19 = 0;
		double val_phi_rejet_ECS_hmoins18 = 0;
		double val_phi_rejet_ECS_hmoins17 = 0;
		double val_phi_rejet_ECS_hmoins16 = 0;
		double val_phi_rejet_ECS_hmoins15 = 0;
		double val_phi_rejet_ECS_hmoins14 = 0;
		double val_phi_rejet_ECS_hmoins13 = 0;
		double val_phi_rejet_ECS_hmoins12 = 0;
		double val_phi_rejet_ECS_hmoins11 = 0;
		double val_phi_rejet_ECS_hmoins10 = 0;
		double val_phi_rejet_ECS_hmoins9 = 0;
		double val_phi_rejet_ECS_hmoins8 = 0;
		double val_phi_rejet_ECS_hmoins7 = 0;
		double val_phi_rejet_ECS_hmoins6 = 0;
		double val_phi_rejet_ECS_hmoins5 = 0;
		double val_phi_rejet_ECS_hmoins4 = 0;
		double val_phi_rejet_ECS_hmoins3 = 0;
		double val_phi_rejet_ECS_hmoins2 = 0;
		double val_phi_rejet_ECS_hmoins1 = 0;
		double val_phi_rejet_ECS_h = 0;

		public T5_Elvilio_TELDATIA_CET_Data _Data;
	
		private delegate void D_Calcul_Performance_Charge_Partielle();
		private D_Calcul_Performance_Charge_Partielle Calcul_Perf_Charge_Partielle;

		public T5_Elvilio_TELDATIA_CET_Moteur()
		{
			Q_Cef_Ecs = new RT_Consommations_Energies();
			Q_Cef_Ch = new RT_Consommations_Energies();
		}

		~T5_Elvilio_TELDATIA_CET_Moteur()
		{
			Q_Cef_Ecs = null;
			Q_Cef_Ch = null;
		}


		//---------------------------- Log / Debug --------------------------------
		public void Initialise_fichiers_sortie()
		{
			System.IO.StreamWriter fichier_sortie32;
			System.IO.StreamWriter fichier_sortie33;
			System.IO.StreamWriter fichier_sortie52;
			// Files are opened in append mode, so each Initialise adds another header row to any
			// existing file in the working directory.
			fichier_sortie32 = new System.IO.StreamWriter(Cst_Nom_Fichier_Debug_Extension_Excel_ecs , true);
			fichier_sortie32.Write("Mois");
			fichier_sortie32.Write("\t" + "Jour du mois");
			fichier_sortie32.Write("\t" + "Pas de temps");
			fichier_sortie32.Write("\t" + "Besoin ECS brute (Wh)");
			fichier_sortie32.Write("\t" + "Temp aval(°C)");
			fichier_sortie32.Write("\t" + "Tamont considere(°C)");
			fichier_sortie32.Write("\t" + "Qreact(kWh)");
			fichier_sortie32.Write("\t" + "Q_fou(Wh)");
			fichier_sortie32.Write("\t" + "Q_cons(Wh)");
			fichier_sortie32.Write("\t" + "COP_LR");
			fichier_sortie32.Write("\t" + "Phi_Rejet(Wh)");
			fichier_sortie32.Write("\t" + "Qrest(Wh)");
			fichier_sortie32.WriteLine();
			fichier_sortie32.Close();

			fichier_sortie33 = new System.IO.StreamWriter(Cst_Nom_Fichier_Debug_Extension_Excel_ch , true);
			fichier_sortie33.Write("Mois");
			fichier_sortie33.Write("\t" + "Jour du mois");
			fichier_sortie33.Write("\t" + "Pas de temps");


			fichier_sortie33.Write("\t" + "Id_ch_on");
			fichier_sortie33.Write("\t" + "Besoin CH brute (Wh)");
			fichier_sortie33.Write("\t" + "Temp aval(°C)");
			fichier_sortie33.Write("\t" + "Q_fou(Wh)");
			fichier_sortie33.Write("\t" + "Q_cons(Wh)");
			fichier_sortie33.Write("\t" + "Q_rest(Wh)");
			fichier_sortie33.Write("\t" + "Tretour_PCBT(°C)");		

			fichier_sortie33.WriteLine();
			fichier_sortie33.Close();

			fichier_sortie52 = new System.IO.StreamWriter(Cst_Nom_Fichier_Debug_Extension_Excel_chauffe , true);
			fichier_sortie52.Write("Mois");
			fichier_sortie52.Write("\t" + "Jour du mois");
			fichier_sortie52.Write("\t" + "Pas de temps");


			fichier_sortie52.Write("\t" + "id_ch_on");
			fichier_sortie52.Write("\t" + "cumul_id_ch_on");	
			fichier_sortie52.Write("\t" + "Phi_rejet_ECS");
			fichier_sortie52.Write("\t" + "phi_rejet_ch");
			fichier_sortie52.Write("\t" + "phi_rejet_cum_hiver");
			fichier_sortie52.Write("\t" + "id_tempo_phi_rejet_cum");
			fichier_sortie52.Write("\t" + "id_tempo_phi_rejet_cum_bis");
			fichier_sortie52.Write("\t" + "tempo_phi_rejet_cum_inter");
			fichier_sortie52.Write("\t" + "Bch_recal");
			fichier_sortie52.Write("\t" + "moy_glis_Bch_recal");
			fichier_sortie52.Write("\t" + "moy_glis_phi_rejet");
			fichier_sortie52.Write("\t" + "ad_moy_glis_Bch_recal_phi_rejet");
			fichier_sortie52.Write("\t" + "seuil_compt_phi_rejet");
			fichier_sortie52.WriteLine();
			fichier_sortie52.Close();
		}

		public void Ecriture_fichier_ecs()
		{
			StreamWriter fichier_sortie52 = new System.IO.StreamWriter(Cst_Nom_Fichier_Debug_Extension_Excel_ecs, true);

			string in2 = NumMois.Valeur.ToString();
			in2 = in2 + "\t" + NumJour.Valeur;
			in2 = in2 + "\t" + Pastemps.Valeur;
			in2 = in2 + "\t" + Recup_Qreq_ECS;
			in2 = in2 + "\t" + Theta_aval_ECS;
			in2 = in2 + "\t" + mtheta_amont_considere;
			in2 = in2 + "\t" + Qreqact;
			in2 = in2 + "\t" + Q_fou_ECS;
			in2 = in2 + "\t" + Q_cons_ECS;
			in2 = in2 + "\t" + m_COP_LR;
			in2 = in2 + "\t" + Phi_Rejet;
			in2 = in2 + "\t" + Q_rest_ECS;


			fichier_sortie52.WriteLine(in2);
			fichier_sortie52.Close();
		}

		public void Ecriture_fichier_ch()
		{
			StreamWriter fichier_sortie52 = new System.IO.StreamWriter(Cst_Nom_Fichier_Debug_Extension_Excel_ch, true);

			string in2 = NumMois.Valeur.ToString();
			in2 = in2 + "\t" + NumJour.Valeur;
			in2 = in2 + "\t" + Pastemps_moins1;
			in2 = in2 + "\t" + id_ch_on;
			in2 = in2 + "\t" + Recup_Qreq_CH;
			in2 = in2 + "\t" + Theta_aval_CH;
			in2 = in2 + "\t" + Q_fou_CH;
			in2 = in2 + "\t" + Q_cons_CH;
			in2 = in2 + "\t" + Q_rest_CH;
			in2 = in2 + "\t" + mtheta_amont_calcule;
			

			fichier_sortie52.WriteLine(in2);
			fichier_sortie52.Close();
		}
		public void Ecriture_fichier_chauffe()
		{
			StreamWriter fichier_sortie52 = new System.IO.StreamWriter(Cst_Nom_Fichier_Debug_Extension_Excel_chauffe, true);

			string in2 = NumMois.Valeur.ToString();
			in2 = in2 + "\t" + NumJour.Valeur;
			in2 = in2 + "\t" + Pastemps_moins1;
			in2 = in2 + "\t" + id_ch_on;
			in2 = in2 + "\t" + cumul_id_ch_on;
			in2 = in2 + "\t" + Phi_rejet_ECS;
			in2 = in2 + "\t" + phi_rejet_ch;
			in2 = in2 + "\t" + phi_rejet_cum_hiver;
			in2 = in2 + "\t" + id_tempo_phi_rejet_cum;
			in2 = in2 + "\t" + id_tempo_phi_rejet_cum_bis;
			in2 = in2 + "\t" + tempo_phi_rejet_cum_inter;
			in2 = in2 + "\t" + Bch_recal;
			in2 = in2 + "\t" + moy_glis_Bch_recal;
			in2 = in2 + "\t" + moy_glis_phi_rejet;
			in2 = in2 + "\t" + ad_moy_glis_Bch_recal_phi_rejet;
			in2 = in2 + "\t" + seuil_compt_phi_rejet;

			fichier_sortie52.WriteLine(in2);
			fichier_sortie52.Close();

		}

		//-------------------- AFFECTATION DES VARIABLES FOURNIES DIRECTEMENT PAR LE MOTEUR AU COMPRESSEUR-------
		// affectation d'une variable locale aux variable de RT
		public double Theta_amb { get; set; }

		public int IdEcs_Seul { get; set; }

		public RT2012.Extensions.ICOMETH_Data_Generateur Data
		{
			get
			{
				return _Data;
			}
			set
			{
				_Data = (T5_Elvilio_TELDATIA_CET_Data)value;
			}
		}

		// affectation des variables locales au compresseur, récupérées du moteur
		public RT2012.Extensions.IMoteur_Source_Amont Source_Amont { get; set; }

		public double Theta_amont { get; set; } 

		public double Waux_Am { get; set; }

		//-------------------------- PREMIERE ETAPE : INITIALISATION INTERNE DU GENERATEUR ----------------------

		// initialisation des calculs pour un pas
		public void Initialise()
		{
			Initialise_fichiers_sortie();
			IdEcs_Seul = 1;
			Deq = Deq_conventionnel;
			Dfou0 = Dfou0_Ecs;
		
			// Zero is rejected because the pivot absorbed power scales the whole power table, and
			// a zero table makes the full-load output zero and the load-ratio division undefined.
			if (_Data.Val_Pabs_Ecs == 0)
				throw new ArgumentException("La valeur de la puissance absorbée au point pivot du CET ne peut être nulle.");

			// dans le cas ou le compresseur est donne comme etant en fonctionnement continu 
			if (_Data.Fonctionnement_Compresseur == E_Fonctionnement_Compresseur.Fonctionnement_mode_continu_compresseur)
			{
				// dans le cas ou les performances en fonctionnement continu sont par defaut
				if (_Data.Statut_Fonctionnement_Continu == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Par_Defaut)
				{
					// le LRcontmin par defaut est de 0,4 pour un fonctionnement avec compresseur electrique
					LRcontmin = LRContMin_Elec_Default;
					// le coefficient CCP_LRcontmin par defaut est de 1.0
					CCP_LRcontmin = CCP_LRContMin_Elec_Default;
				}
				// cas ou le fonctionnement en mode continu est justifie
				else if (_Data.Statut_Fonctionnement_Continu == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Justifiee)
				{
					// le LRcontmin justifie est calcule comme étant égal au LRcontmin declare augmente de 0,05
					LRcontmin = _Data.LRcontmin + LRContMin_Correction;
					// le coefficient CCP_LRcontmin justifie est calcule comme etant le CCP_LRcontmin declare multiplie par 0,9
					CCP_LRcontmin = _Data.CCP_LRcontmin * CcpLRContMin_Correction;
				}
				// cas ou la valeur declaree de fonctionnement du mode continu est certifiee
				else if (_Data.Statut_Fonctionnement_Continu == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Certifiee)
				{
					LRcontmin = _Data.LRcontmin;
					CCP_LRcontmin = _Data.CCP_LRcontmin;
					// LRcontmin is used as a divisor in the part-load calculation, so a certified
					// value of zero is refused.
					if (LRcontmin == 0)
						throw new ArgumentException("La valeur certifiée de LRcontmin ne peut être nulle, changer son statut ou sa valeur.");
				}
				// Cas où le statut n'existe pas (ecriture incorrecte)
				else throw new Exception("La valeur prise par Statut_Fonctionnement_Continu est inconnue. Choisir entre 0, 1 ou 2");
			}
			// dans le cas contraire (cycle marche - arret)
			else
			{
				// les parametres LRcontmin et CCP_LRcontmin sont mis à 1.0
				LRcontmin = 1.0;
				CCP_LRcontmin = 1.0;
			}

			// dans le cas ou le taux est par defaut
			if (_Data.Statut_Taux == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Par_Defaut)
				// le taux ed charge pour la PAC est de 2 % par defaut
				Taux = Taux_ChEcs_Default;
			// dans le cas ou le taux est justifie
			else if (_Data.Statut_Taux == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Justifiee)
				// le taux justifie est calcule comme etant le taux declare multiplie par 1.1
				Taux = _Data.Taux * Taux_Correction;
			// Cas où le taux est certifie
			else if (_Data.Statut_Taux  == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Certifiee)
				Taux = _Data.Taux ;
			// Cas où le statut du taux est inconnu
			else throw new Exception("La valeur prise par Statut_Taux est inconnue. Choisir entre 0, 1 ou 2");

			// affectation du delegate suivant le mode de fonctionnement du compresseur
			if (_Data.Fonctionnement_Compresseur == E_Fonctionnement_Compresseur.Fonctionnement_mode_continu_compresseur)
				Calcul_Perf_Charge_Partielle = Calcul_Perf_Charge_Partielle_Mode_Continu;
			else if (_Data.Fonctionnement_Compresseur == E_Fonctionnement_Compresseur.Fonctionnement_cycle_marche_arret_compresseur)
				Calcul_Perf_Charge_Partielle = Calcul_Perf_Charge_Partielle_En_Fonctionnement_Cycle_Marche_Arret;
			else if (_Data.Fonctionnement_Compresseur == E_Fonctionnement_Compresseur.Valeur_Par_Defaut)
				Calcul_Perf_Charge_Partielle = Calcul_Perf_Charge_Partielle_En_Fonctionnement_Cycle_Marche_Arret;
			// cas non supporté
			else throw new NotSupportedException("Ce type de fonctionnement du compresseur n'est pas supporté.");

			// déclaration des matrices de performance et de puissance absorbée (attention la notion d'amont et d'aval est inversée en ce qui concerne les indices matrices x et y).
			// les matrices sont utilisées comme variables internes dans la suite des calculs (upcast) à cause des calculs d'interpolation
			m_Matrice_Performances = new double[7, 4];
			m_Matrice_Puissance_Absorbee_Pleine_Charge = new double[7, 4];
			m_Val_Theta_Aval = new double[7] {5, 15, 25, 35, 45, 55, 65};
			m_Nb_Theta_Aval = 7;
			m_Val_Theta_Amont = new double[4] {20, 25, 30, 35};
			m_Nb_Theta_Amont = 4;
			m_pivot_av = 4;
			m_pivot_am = 1;
			// Affectation des matrices de corrections et des coefficients intermediaires pour le calcul des matrices de performance COP
			Cnnav_COP = new double[7] {1.8, 1.6, 1.4, 1.2, 1, .8, .6};
			Cnnam_COP = new double[4] {.9, 1, 1.1, 1.2};
			Cnnav_Pabs = new double[7] {1.4, 1.3, 1.2, 1.1, 1, .9, .8};
			Cnnam_Pabs = new double[4] {.95, 1, 1.05, 1.1};
			// récupération des limites de sollicitation de la pompe
			Theta_Max_Av = _Data.Theta_Max_Av_Ecs;
			Theta_Min_Am = _Data.Theta_Min_Am_Ecs;
			Lim_Theta = _Data.Lim_Theta_Ecs;
		
			// calcul des matrices de performance eau/eau à partir des données de la bibliographie du bureau d'études Teldatia
			// puissance absorbée maximale en mode régime permanent
			Create_Matrice_Pac_eau_eau_Ecs_Teldatia();
		
			// Mise en memoire de la puissance absorbee au point pivot pour le calcul des indicateurs
			Pabs_Nom = m_Matrice_Puissance_Absorbee_Pleine_Charge[m_pivot_av, m_pivot_am];
		
			// Calcul des puissances nominales en entrée ECS et CH du compresseur
			Pn_Gen_Ecs = m_Matrice_Puissance_Absorbee_Pleine_Charge[m_pivot_av, m_pivot_am] * m_Matrice_Performances[m_pivot_av, m_pivot_am];
			// Nominal output is Pabs times COP at the pivot. Example: a default COP of 0.8 * 3.7 =
			// 2.96 with Pabs 1 kW gives 2.96 kW.
			Pn_Gen_Ch = 0;

			// calcul de la puissance du compresseur utilisée en mode veille
			m_Paux = Taux * Pabs_Nom;
			Pmax = Pn_Gen_Ecs;
		
		}

		private void Create_Matrice_Pac_eau_eau_Ecs_Teldatia()
		{
			for (int i = 0; i < m_Nb_Theta_Aval; i++)
			{
				for (int j = 0; j < m_Nb_Theta_Amont; j++)
				{
					m_Matrice_Performances[i, j] = 0;
					m_Matrice_Puissance_Absorbee_Pleine_Charge[i, j] = 0;
				}
			}
			// affectation de la valeur de la puissance absorbee
			m_Val_Pabs_Ecs = _Data.Val_Pabs_Ecs;
			// Mise a jour de m_Val_Cop en fonction du statut de la valeur 
			if (_Data.Statut_Val_Pivot_Ecs == E_Valeur_Certifiee_Justifiee_Declaree_Defaut.Valeur_Par_Defaut) 
				// si valeur par defaut prendre 0,8 fois le coefficient de performance maximal pour les CE = 3,7
				m_Val_Cop_Ecs = 0.8 * COP_util_max_Ecs;
			else if (_Data.Statut_Val_Pivot_Ecs == E_Valeur_Certifiee_Justifiee_Declaree_Defaut.Valeur_Declaree) 
				// si valeur declaree prendre en compte 0,8 fois le coefficient de performance obtenu par declaration ou de facon plafonnee par 3,7 valeur maximale du COP pour les CE
				m_Val_Cop_Ecs = Math.Min(0.8 * _Data.Val_Cop_Ecs, COP_util_max_Ecs);
			else if (_Data.Statut_Val_Pivot_Ecs == E_Valeur_Certifiee_Justifiee_Declaree_Defaut.Valeur_Justifiee) 
				// si valeur justifiee prendre en compte 0,9 fois le coefficient de performance declare
				m_Val_Cop_Ecs = 0.9 * _Data.Val_Cop_Ecs;
			else if (_Data.Statut_Val_Pivot_Ecs == E_Valeur_Certifiee_Justifiee_Declaree_Defaut.Valeur_Certifiee) 
				// prendre en compte la valeur certifiee
				m_Val_Cop_Ecs = _Data.Val_Cop_Ecs; // on considere aussi la possibilité pour un modéliste de donner à cette pac une valeur supérieure au COP maxi des CE de 3,7
			
			// affectation de la performance de la pompe a chaleur pour le mode pleine charge au point pivot
			m_Matrice_Performances[m_pivot_av, m_pivot_am] = m_Val_Cop_Ecs;
			m_Matrice_Puissance_Absorbee_Pleine_Charge[m_pivot_av, m_pivot_am] = m_Val_Pabs_Ecs;
		
			// calcul des matrices de performances 
			// calcul de la performance en pleine charge pour les n valeurs de température d'amont protec thermodynamique mini = 12°C
			for (int i = 0; i < m_Nb_Theta_Aval; i++)
			{
				// si performance inconnue ou nulle calcul par defaut selon teldatia
				if (m_Matrice_Performances[i, m_pivot_am] == 0)
					m_Matrice_Performances[i, m_pivot_am] = m_Matrice_Performances[m_pivot_av, m_pivot_am] * Cnnav_COP[i];
			
				for (int j = 0; j < m_Nb_Theta_Amont; j++)
					m_Matrice_Performances[i, j] = m_Matrice_Performances[i, m_pivot_am] * Cnnam_COP[j];
			
				// calcul de la puissance absorbee pour les n valeurs de température d'amont
				// si puissance inconnue ou nulle calcul par defaut selon teldatia
				if (m_Matrice_Puissance_Absorbee_Pleine_Charge[i, m_pivot_am] == 0)
					m_Matrice_Puissance_Absorbee_Pleine_Charge[i, m_pivot_am] = m_Matrice_Puissance_Absorbee_Pleine_Charge[m_pivot_av, m_pivot_am] * Cnnav_Pabs[i];
			
				for (int k = 0; k < m_Nb_Theta_Amont; k++)
					m_Matrice_Puissance_Absorbee_Pleine_Charge[i, k] = m_Matrice_Puissance_Absorbee_Pleine_Charge[i, m_pivot_am] * Cnnam_Pabs[k];
			}
		}

		public void Termine(object sender, EventArgs e) { }


		// Nouvelle heure

		public void Init_OnNewHour(object sender, EventArgs e)
		{
			double Text_h = this.Text.Valeur;
			DH_14 = 14 - Text_h;

			// At exactly 14 degrees outside the ratio has no divisor, so Coef_BV is forced to 0
			// and that hour is left out of the running average below.
			if (DH_14 != 0)
			{
				Coef_BV = Recup_Qreq_CH / DH_14;
			}
			else
			{
				Coef_BV = 0;
			}

			if (Coef_BV != 0)
			{
				cumul_coef_BV += Coef_BV;
				nb_cumul_coef_BV += 1;
				moy_coef_BV = cumul_coef_BV / nb_cumul_coef_BV;
			}

			// The average only updates on hours where Coef_BV is nonzero, so hours with no heating
			// need keep the last average and Bch_recal becomes that average times the gap 14 -
			// Text. Example: averages of 200 Wh/K and Text = 4 give Bch_recal = 200 * 10 = 2000.
			Bch_recal = Math.Abs(moy_coef_BV) * DH_14;


			// Twenty-four values shift down one place each hour, oldest first. Assigning in the
			// other order would copy the newest value into every slot.
			val_Bch_recal_hmoins23 = val_Bch_recal_hmoins22;
			val_Bch_recal_hmoins22 = val_Bch_recal_hmoins21;
			val_Bch_recal_hmoins21 = val_Bch_recal_hmoins20;
			val_Bch_recal_hmoins20 = val_Bch_recal_hmoins19;
			val_Bch_recal_hmoins19 = val_Bch_recal_hmoins18;
			val_Bch_recal_hmoins18 = val_Bch_recal_hmoins17;
			val_Bch_recal_hmoins17 = val_Bch_recal_hmoins16;
			val_Bch_recal_hmoins16 = val_Bch_recal_hmoins15;
			val_Bch_recal_hmoins15 = val_Bch_recal_hmoins14;
			val_Bch_recal_hmoins14 = val_Bch_recal_hmoins13;
			val_Bch_recal_hmoins13 = val_Bch_recal_hmoins12;
			val_Bch_recal_hmoins12 = val_Bch_recal_hmoins11;
			val_Bch_recal_hmoins11 = val_Bch_recal_hmoins10;
			val_Bch_recal_hmoins10 = val_Bch_recal_hmoins9;
			val_Bch_recal_hmoins9 = val_Bch_recal_hmoins8;
			val_Bch_recal_hmoins8 = val_Bch_recal_hmoins7;
			val_Bch_recal_hmoins7 = val_Bch_recal_hmoins6;
			val_Bch_recal_hmoins6 = val_Bch_recal_hmoins5;
			val_Bch_recal_hmoins5 = val_Bch_recal_hmoins4;
			val_Bch_recal_hmoins4 = val_Bch_recal_hmoins3;
			val_Bch_recal_hmoins3 = val_Bch_recal_hmoins2;
			val_Bch_recal_hmoins2 = val_Bch_recal_hmoins1;
			val_Bch_recal_hmoins1 = val_Bch_recal_h;
			val_Bch_recal_h = Bch_recal;

			moy_glis_Bch_recal = val_Bch_recal_h + val_Bch_recal_hmoins1 + val_Bch_recal_hmoins2 + val_Bch_recal_hmoins3 + val_Bch_recal_hmoins4 + val_Bch_recal_hmoins5 + val_Bch_recal_hmoins6 + val_Bch_recal_hmoins7 + val_Bch_recal_hmoins8 + val_Bch_recal_hmoins9 + val_Bch_recal_hmoins10 + val_Bch_recal_hmoins11 + val_Bch_recal_hmoins12 + val_Bch_recal_hmoins13 + val_Bch_recal_hmoins14 + val_Bch_recal_hmoins15 + val_Bch_recal_hmoins16 + val_Bch_recal_hmoins17 + val_Bch_recal_hmoins18 + val_Bch_recal_hmoins19 + val_Bch_recal_hmoins20 + val_Bch_recal_hmoins21 + val_Bch_recal_hmoins22 + val_Bch_recal_hmoins23;
			// The divisor is always 24, even during the first day when some slots still hold their
			// initial zero, so the average ramps up from zero over the first 24 hours.
			moy_glis_Bch_recal /= 24;

			val_phi_rejet_ECS_hmoins23 = val_phi_rejet_ECS_hmoins22;
			val_phi_rejet_ECS_hmoins22 = val_phi_rejet_ECS_hmoins21;
			val_phi_rejet_ECS_hmoins21 = val_phi_rejet_ECS_hmoins20;
			val_phi_rejet_ECS_hmoins20 = val_phi_rejet_ECS_hmoins19;
			val_phi_rejet_ECS_hmoins19 = val_phi_rejet_ECS_hmoins18;
			val_phi_rejet_ECS_hmoins18 = val_phi_rejet_ECS_hmoins17;
			val_phi_rejet_ECS_hmoins17 = val_phi_rejet_ECS_hmoins16;
			val_phi_rejet_ECS_hmoins16 = val_phi_rejet_ECS_hmoins15;
			val_phi_rejet_ECS_hmoins15 = val_phi_rejet_ECS_hmoins14;
			val_phi_rejet_ECS_hmoins14 = val_phi_rejet_ECS_hmoins13;
			val_phi_rejet_ECS_hmoins13 = val_phi_rejet_ECS_hmoins12;
			val_phi_rejet_ECS_hmoins12 = val_phi_rejet_ECS_hmoins11;
			val_phi_rejet_ECS_hmoins11 = val_phi_rejet_ECS_hmoins10;
			val_phi_rejet_ECS_hmoins10 = val_phi_rejet_ECS_hmoins9;
			val_phi_rejet_ECS_hmoins9 = val_phi_rejet_ECS_hmoins8;
			val_phi_rejet_ECS_hmoins8 = val_phi_rejet_ECS_hmoins7;
			val_phi_rejet_ECS_hmoins7 = val_phi_rejet_ECS_hmoins6;
			val_phi_rejet_ECS_hmoins6 = val_phi_rejet_ECS_hmoins5;
			val_phi_rejet_ECS_hmoins5 = val_phi_rejet_ECS_hmoins4;
			val_phi_rejet_ECS_hmoins4 = val_phi_rejet_ECS_hmoins3;
			val_phi_rejet_ECS_hmoins3 = val_phi_rejet_ECS_hmoins2;
			val_phi_rejet_ECS_hmoins2 = val_phi_rejet_ECS_hmoins1;
			val_phi_rejet_ECS_hmoins1 = val_phi_rejet_ECS_h;
			// Phi_rejet_ECS is never positive (it comes from Math.Min(..., 0) in Run_Ecs), so
			// Math.Abs turns it into a positive magnitude comparable with Bch_recal.
			val_phi_rejet_ECS_h = Math.Abs(Phi_rejet_ECS); //un phi_rejet ECS positif signifie un besoin de froid (dans le batiment)
			moy_glis_phi_rejet = val_phi_rejet_ECS_h + val_phi_rejet_ECS_hmoins1 + val_phi_rejet_ECS_hmoins2 + val_phi_rejet_ECS_hmoins3 + val_phi_rejet_ECS_hmoins4 + val_phi_rejet_ECS_hmoins5 + val_phi_rejet_ECS_hmoins6 + val_phi_rejet_ECS_hmoins7 + val_phi_rejet_ECS_hmoins8 + val_phi_rejet_ECS_hmoins9 + val_phi_rejet_ECS_hmoins10 + val_phi_rejet_ECS_hmoins11 + val_phi_rejet_ECS_hmoins12 + val_phi_rejet_ECS_hmoins13 + val_phi_rejet_ECS_hmoins14 + val_phi_rejet_ECS_hmoins15 + val_phi_rejet_ECS_hmoins16 + val_phi_rejet_ECS_hmoins17 + val_phi_rejet_ECS_hmoins18 + val_phi_rejet_ECS_hmoins19 + val_phi_rejet_ECS_hmoins20 + val_phi_rejet_ECS_hmoins21 + val_phi_rejet_ECS_hmoins22 + val_phi_rejet_ECS_hmoins23;
			moy_glis_phi_rejet /= 24;


			// The previous value must be saved before the new sum overwrites it, because the
			// season logic below detects a crossing of the threshold by comparing the value from
			// one hour ago with the current one.
			ad_moy_glis_Bch_recal_phi_rejet_hmoins1 = ad_moy_glis_Bch_recal_phi_rejet;
			ad_moy_glis_Bch_recal_phi_rejet = moy_glis_Bch_recal + moy_glis_phi_rejet;


			// The threshold only moves in hours where a heating demand was received, so it keeps
			// its last value through hours without heating.
			if (Recup_Qreq_CH != 0)
			{
				seuil_compt_phi_rejet = moy_glis_Bch_recal;
			}

			// id_ch_on is still the value Run_Ch left during the hour that just ended; it is reset
			// to 0 only after this block, so this branch means Run_Ch was not called in that hour.
			if (id_ch_on == 0)
			{
				cumul_id_ch_on += 1;

				// The time-step bounds split the year into periods: before 1415 the heating-side
				// rejection is always carried; from 1415 to 4343 it is carried for the first 168
				// hours without heating, then subject to the threshold test until 720 hours, then
				// dropped; from 4344 to 6071 it is always dropped; from 6072 on it comes back
				// after the threshold is crossed upward.
				if (Pastemps.Valeur < 1415)
				{
					phi_rejet_cum_hiver = (phi_rejet_ch);
				}
				else if (Pastemps.Valeur >= 1415 && Pastemps.Valeur < 4344)
				{
					if (cumul_id_ch_on <= 168)
					{
						phi_rejet_cum_hiver = (phi_rejet_ch);

					}
					else if (cumul_id_ch_on > 168 && cumul_id_ch_on < 720)
					{

						// A downward crossing of the threshold: one hour ago the sum was at or
						// above it, and now it is below. Only the second and later crossings zero
						// the carried value; the second one saves the value first so it can be
						// restored later in the year.
						if (ad_moy_glis_Bch_recal_phi_rejet_hmoins1 >= seuil_compt_phi_rejet && ad_moy_glis_Bch_recal_phi_rejet < seuil_compt_phi_rejet)
						{
							phi_rejet_cum_hiver = (phi_rejet_ch);
							id_tempo_phi_rejet_cum += 1;
							if (id_tempo_phi_rejet_cum == 2)
							{
								tempo_phi_rejet_cum_inter = phi_rejet_cum_hiver;
								phi_rejet_cum_hiver = 0;
							}
							else if (id_tempo_phi_rejet_cum > 2)
							{
								phi_rejet_cum_hiver = 0;
							}
						}
						else if (id_tempo_phi_rejet_cum >= 2)
						{
							phi_rejet_cum_hiver = 0;
						}
						else
						{
							phi_rejet_cum_hiver = (phi_rejet_ch);
						}
					}
					else
					{
						phi_rejet_cum_hiver = 0;
					}
				}
				else if (Pastemps.Valeur >= 4344 && Pastemps.Valeur < 6072)
				{
					phi_rejet_cum_hiver = 0;
				}
				else
				{

					// An upward crossing. The first one restores the value saved at the second
					// downward crossing, and later ones carry phi_rejet_ch again. Before any
					// upward crossing the carried value stays at zero.
					if (ad_moy_glis_Bch_recal_phi_rejet_hmoins1 < seuil_compt_phi_rejet && ad_moy_glis_Bch_recal_phi_rejet >= seuil_compt_phi_rejet)
					{
						id_tempo_phi_rejet_cum_bis += 1;
						if (id_tempo_phi_rejet_cum_bis == 1)
						{
							phi_rejet_cum_hiver = tempo_phi_rejet_cum_inter;
						}
						else if (id_tempo_phi_rejet_cum_bis > 1)
						{
							phi_rejet_cum_hiver = (phi_rejet_ch);
						}
					}
					else if (id_tempo_phi_rejet_cum_bis >= 1)
					{
						phi_rejet_cum_hiver = (phi_rejet_ch);
					}
					else
					{
						phi_rejet_cum_hiver = 0;
					}
				}
			}

			else
			{
				phi_rejet_cum_hiver = 0;
				// Any hour with heating resets the count of consecutive hours without heating, so
				// the 168 and 720 limits count unbroken runs only.
				cumul_id_ch_on = 0;
			}

			// Pastemps_moins1 labels the rows written below with the previous step, because the
			// values describe the hour that has just ended.
			Pastemps_moins1 = Pastemps.Valeur - 1;
			Ecriture_fichier_ch();
			Ecriture_fichier_chauffe();
			// ----------------- Reinitialisation des variables de ce compresseur lorsqu'il est pas en fonctionnement -----------------
			id_ch_on = 0;
			//------------------- Variables de RT nécessitant une reinitialisation à chaque pas de temps ------------
			phi_rejet_ch = 0;
			Phi_rejet_ECS = 0;

			Q_cons = 0;
			Q_fou = 0;
			Qprelec = 0;
			Qrest = 0;
			Taux_Charge = 0;
			R_fonctecs = 0;
			Waux_Pro = 0;
			Phi_vc = 0;
			Phi_Rejet = 0;
			Q_Cef_Ecs.Clear();

			Recup_Qreq_ECS = 0;
			Theta_aval_ECS = 0;
			Qreqact = 0;
			Q_fou_ECS = 0;
			Q_cons_ECS = 0;
			Q_rest_ECS = 0;
			Q_Cef_Ch.Clear();

			Recup_Qreq_CH = 0;
			Theta_aval_CH = 0;
			Q_fou_CH = 0;
			Q_cons_CH = 0;
			Q_rest_CH = 0;

			theta_depart_em = 0;
			theta_retour_em = 0;
			mtheta_amont_considere = 0;
			// Performances

			// Variables à reinitialiser pour chacune des fonctions : Calcul_COP_Pabs_Pfou_Pleine_Charge et Calcul_COP_Pabs_Pfou_Charge_Partielle.
			// pour la fonction de calcul pleine charge vec les interpolations
			m_I_Theta_Am_1 = 0;
			m_I_Theta_Am_2 = 0;
			m_Theta_Am_1 = 0;
			m_Theta_Am_2 = 0;
			m_CTheta_Am = 0;
			m_Theta_Av_1 = 0;
			m_Theta_Av_2 = 0;
			m_I_Theta_Av_1 = 0;
			m_I_Theta_Av_2 = 0;
			m_CTheta_Av = 0;
			// variables issues du calcul de la performance a pleine charge
			m_Pabs_pc = 0;
			m_COP_pc = 0;

			// variables issues du calcul de la performance a taux de charge LR de la PAC
			m_Pfou_pc = 0;
			m_Pcomp_pc = 0;
			m_Pfou_LR = 0;
			m_LR = 0;
			m_Pcomp_LR = 0;
			m_Pcompma = 0;
			m_COP_LR = 0;
			m_Pabs_LR = 0;
			m_Pcomp_LRcontmin = 0;
			m_LR_cycl = 0;
			m_CCP_LRcontmin_net = 0;
			m_COP_LR_net = 0;
			m_COP_pc_net = 0;
		}


		//------------------------ SECONDE ETAPE : CALCULS PROPREMENT-DITS, UN POUR CHAQUE SERVICE
		//  renvoie la production par le GCond en kWh
		public double Run_Ecs(double aQreq, double aTheta_aval, double aRat_puiDispo)
		{
			double qp = 0;
			double valeur_double = 0;
			double pourcent = 0;
			Recup_Qreq_ECS = aQreq;
			Theta_aval_ECS = aTheta_aval;
			// The upstream temperature comes from mtheta_amont_calcule, which Run_Ch sets to the
			// emitter return temperature. A heating call made in the same hour before this one
			// therefore changes this result, and before any heating call the field's initial value
			// of 20 is used.
			mtheta_amont_considere = mtheta_amont_calcule;
			Theta_amont = mtheta_amont_considere;
			// controle de fonctionnement par rapport a la demande, et aux plages de temperatures limites données sur le systeme thermodynamique
			if (aQreq == 0 || ((Lim_Theta == E_Lim_T.Limite_sur_Tmax_et_Tmin) && (Theta_amont < Theta_Min_Am && aTheta_aval > Theta_Max_Av)) ||
			((Lim_Theta == E_Lim_T.Limite_sur_Tmax_ou_Tmin) && ((Theta_amont < Theta_Min_Am) || (aTheta_aval > Theta_Max_Av))))
			{
				// dans le cas ou pas de demande, ou bien en dehors des plages de temperature utilisees on applique la recuperation de l'energie thermodynamique
				m_LR = 0;
				m_COP_LR = 0;
				m_Pfou_LR = 0;
				// When the pump is off it still draws the standby power m_Paux, so Q_cons_ECS is
				// not zero in these hours.
				m_Pabs_LR = m_Paux;
			}
			else
			{
				// Calcul des coefficients a la demande 
				Calcul_PAC_ON(aQreq, aTheta_aval, mtheta_amont_considere);
			}
			
			// Valeur rapportée par la fonction : QPRI
			valeur_double = m_Pfou_pc * 1000.0;
			Q_cons_ECS = _Data.Rdim * m_Pabs_LR * 1000.0;
			Q_fou_ECS = _Data.Rdim * m_Pfou_LR * 1000.0;
			// Qreqact is in kW per unit (aQreq / Rdim / 1000), so Q_rest_ECS is scaled by Rdim
			// and converted back to Wh like Q_fou_ECS. Qreqact is also 0 when the
			// pump did not run.
			Q_rest_ECS = _Data.Rdim * (Qreqact - m_Pfou_LR) * 1000.0;
			pourcent = m_LR;

			// This only keeps the part where the absorbed power is below the delivered power, so
			// it is 0 or negative. Example: Pabs 0.5 kW, Pfou 1.5 kW, Rdim 2 gives -2000 Wh.
			Phi_rejet_ECS = Math.Min(m_Pabs_LR - (m_Pfou_LR), 0) * _Data.Rdim * 1000.0;

			//--------------------------- Variables de RT nécessitant une MàJ sur le pas de temps ------------
			Pmax = valeur_double;
			Q_cons = Q_cons_ECS;
			Q_fou = Q_fou_ECS;
			Qrest = Q_rest_ECS;
			Taux_Charge = pourcent;
			R_fonctecs = Taux_Charge;

			Waux_Pro = 0;
			Qprelec = 0;

			Phi_vc = 0;
			Phi_Rejet = Phi_rejet_ECS;

			//Variables necessaires au 24h15
			phi_rejet_ch = Phi_rejet_ECS + phi_rejet_cum_hiver;

			qp = Q_fou_ECS;
			Q_Cef_Ecs[Id_En_Gen] = Q_cons;
			Ecriture_fichier_ecs();

			return qp;
		}

		public double Run_Ch(double aQreq, double aTheta_aval, double aRat_puiDispo)
		{

			double qp = 0;
			Recup_Qreq_CH = aQreq;
			Theta_aval_CH = aTheta_aval;
			double Text_Limite = 20;
			double Text2 = 15;
			// This is the supply temperature minus the design temperature drop, used as the return
			// temperature in the constant-return cases below.
			double Theta_dep_PAC = _Data.Theta_Dep_Dim_Ch - _Data.Delta_Theta_Em_Dim_Ch;

			// si la demande est O theta_depart = theta_retour = theta_consigne

			if (aQreq == 0)
			{
				theta_depart_em = aTheta_aval;
				theta_retour_em = aTheta_aval;
			}
			// cas general
			else
			{
				// theta_depart = theta_consigne
				if (aTheta_aval == _Data.Theta_Dep_Dim_Ch)
				{
					theta_depart_em = _Data.Theta_Dep_Dim_Ch;
					theta_retour_em = Theta_dep_PAC;
				}
				else if (_Data.Gest_2nd_Ch == RT_Gest_2nd_Ch.Constant)
				{
					// theta depart = theta depart
					theta_depart_em = _Data.Theta_Dep_Dim_Ch;
					// explicitation de la formule theta_retour_em = 2 * theta_aval - theta_depart_em
					theta_retour_em = 2 * aTheta_aval - theta_depart_em;
				}
				else if (_Data.Gest_2nd_Ch == RT_Gest_2nd_Ch.Variable_apres_mesure)
				{
					theta_retour_em = Theta_dep_PAC;
					theta_depart_em = 2 * aTheta_aval - theta_retour_em;
				}
				else
				{
					// sinon c'est le calcul pour Gest_2nd_Ch.Variable
					// gestion de l'emetteur de chaleur
					// calcul de theta_depart_em

					if (Text.Valeur >= Text2)
					{
						theta_depart_em = Text_Limite;
					}
					else if (Text.Valeur <= Text_base.Valeur)
					{
						theta_depart_em = _Data.Theta_Dep_Dim_Ch;
					}
					else
					{
						// Linear between the design supply temperature at Text_base and 20 degrees
						// at an outside temperature of 15. Example: design 45, Text_base -5, Text
						// 5 gives 45 + (-25 / 20) * 10 = 32.5.
						theta_depart_em = _Data.Theta_Dep_Dim_Ch + ((Text_Limite - _Data.Theta_Dep_Dim_Ch) / (Text2 - Text_base.Valeur)) * (Text.Valeur - Text_base.Valeur);

					}
					// calcul de theta_retour_em
					theta_retour_em = 2 * aTheta_aval - theta_depart_em;
				}
			}

			// calcul de theta_amont_calcule pour la resolution avec l'adiabatique d'entree de PAC (Cf. Note fabricant pour le surdimensionnement No RT2012-DB-XX-O)
			mtheta_amont_calcule = theta_retour_em;

			// Valeur rapportée par la fonction : QPRI

			Q_cons_CH = 0;
			Q_fou_CH = 0;
			// No heat is produced for heating here. The remaining need is the demand minus
			// phi_rejet_ch, and since phi_rejet_ch is never positive after the water-heating call,
			// this increases the remaining need.
			Q_rest_CH = aQreq - phi_rejet_ch;
			

			//--------------------------- Variables de RT nécessitant une MàJ sur le pas de temps ------------
			Q_cons = Q_cons_CH;
			Q_fou = Q_fou_CH;
			Qrest = Q_rest_CH;
			Pn_Gen_Ch = 0;
			Pmax = 0;
			Qprelec = 0;
			Taux_Charge = 0;
			Phi_vc = 0;

			Waux_Pro = 0;

			// Pour toutes les fonctions  

			Q_Cef_Ch[Id_En_Gen] = 0;
			// This flag is read at the next hourly update to tell whether heating ran. It is reset
			// to 0 only after that update has used it.
			id_ch_on = 1;
			return qp;
		}
		// calcul de la production en service ch si la PAC fonctionne (cas ou la demande est non nulle)
		private void Calcul_PAC_ON(double aQreq, double aTheta_aval, double mtheta_amont_considere)
		{
			// aQreq is in Wh for the whole installation, so dividing by Rdim and by 1000 gives kW
			// per unit. Rdim must be nonzero.
			Qreqact = aQreq / _Data.Rdim / 1000;
			Calcul_COP_Pabs_Pfou_Pleine_Charge(aTheta_aval, mtheta_amont_considere);
			Calcul_COP_Pabs_Pfou_Charge_Partielle();
		}

		// calcul des performances à pleine charge
		private void Calcul_COP_Pabs_Pfou_Pleine_Charge(double aTheta_aval, double mtheta_amont_considere)
		{
			// appel des fonctions de calcul de données
			Calcul_Theta_Amont(mtheta_amont_considere);
			Calcul_Theta_Aval(aTheta_aval);
			Calcul_Coefficients_interpolation(aTheta_aval, mtheta_amont_considere);
			Calcul_COP_Pleine_Charge();
			Calcul_Pabs_Pleine_Charge();
			Calcul_Pfou_Pleine_Charge();
		}

		// calcul de theta_amont
		private void Calcul_Theta_Amont(double mtheta_amont_considere)
		{
			// traitement pour T amont < minimum : point 1 = mini matrice point 2 = hors matrice
			if (mtheta_amont_considere < m_Val_Theta_Amont[0])
			{
				// Indices here are 1-based; the matrix reads subtract 1. Below the table both
				// indices point to the first column, and since the interpolation coefficient is
				// still computed, the result extrapolates toward row/column values that are
				// identical, which leaves the edge value unchanged.
				m_I_Theta_Am_1 = 1;
				m_I_Theta_Am_2 = 1;
				m_Theta_Am_1 = mtheta_amont_considere;
				m_Theta_Am_2 = m_Val_Theta_Amont[0];
			}
			// traitement pour T amont hors matrice du maxi a l infini
			else if (mtheta_amont_considere > m_Val_Theta_Amont[m_Nb_Theta_Amont - 1])
			{
				m_I_Theta_Am_1 = m_Nb_Theta_Amont;
				m_I_Theta_Am_2 = m_Nb_Theta_Amont;
				m_Theta_Am_1 = m_Val_Theta_Amont[m_Nb_Theta_Amont - 1];
				m_Theta_Am_2 = mtheta_amont_considere;
			}
			// cas ou la matrice est en temperature d amont a temperature d'aval constante
			else if (m_Nb_Theta_Amont == 1)
			{
				m_I_Theta_Am_1 = 1;
				m_I_Theta_Am_2 = 1;
			}
			// traitement dans la matrice hors des cas precedents
			else
			{
				// The search stops at the first grid value at or above the temperature, so a value
				// exactly on a grid point gets that point as the upper bound with a coefficient of
				// 1.
				for (int i = 2; i <= m_Nb_Theta_Amont; i++)
				{
					if (mtheta_amont_considere <= m_Val_Theta_Amont[i - 1])
					{
						m_I_Theta_Am_1 = i - 1;
						m_I_Theta_Am_2 = i;
						m_Theta_Am_1 = m_Val_Theta_Amont[m_I_Theta_Am_1 - 1];
						m_Theta_Am_2 = m_Val_Theta_Amont[m_I_Theta_Am_2 - 1];
						break;
					}
				}

			}
		}

		// calcul de theta_aval considere
		private void Calcul_Theta_Aval(double aTheta_aval)
		{
			// traitement pour T aval < minimum : point 1 = mini matrice point 2 = hors matrice
			if (aTheta_aval < m_Val_Theta_Aval[0])
			{
				m_I_Theta_Av_1 = 1;
				m_I_Theta_Av_2 = 1;
				m_Theta_Av_1 = aTheta_aval;
				m_Theta_Av_2 = m_Val_Theta_Aval[0];
			}
			// traitement pour T aval hors matrice du maxi a l infini
			else if (aTheta_aval > m_Val_Theta_Aval[m_Nb_Theta_Aval - 1])
			{
				m_I_Theta_Av_1 = m_Nb_Theta_Aval;
				m_I_Theta_Av_2 = m_Nb_Theta_Aval;
				m_Theta_Av_1 = m_Val_Theta_Aval[m_Nb_Theta_Aval - 1];
				m_Theta_Av_2 = aTheta_aval;
			}
			// cas ou la matrice est en temperature d amont a temperature d'aval constante
			else if (m_Nb_Theta_Aval == 1)
			{
				m_I_Theta_Av_1 = 1;
				m_I_Theta_Av_2 = 1;
			}
			// traitement dans la matrice hors des cas precedents
			else
			{
				for (int i = 2; i <= m_Nb_Theta_Aval; i++)
				{
					if (aTheta_aval <= m_Val_Theta_Aval[i - 1])
					{
						m_I_Theta_Av_1 = i - 1;
						m_I_Theta_Av_2 = i;
						m_Theta_Av_1 = m_Val_Theta_Aval[m_I_Theta_Av_1 - 1];
						m_Theta_Av_2 = m_Val_Theta_Aval[m_I_Theta_Av_2 - 1];
						break;
					}
				}

			}
		}

		// calcul des coefficients pour l'interpolation
		private void Calcul_Coefficients_interpolation(double aTheta_aval, double mtheta_amont_considere)
		{
			// coefficients 

			// coefficient pour interpolation si Tamont non exactement dans ce domaine par rapport a la matrice 
			if (m_Theta_Am_2 == m_Theta_Am_1)
				m_CTheta_Am = 0;
			else
				m_CTheta_Am = (mtheta_amont_considere - m_Theta_Am_1) / (m_Theta_Am_2 - m_Theta_Am_1);

			// coefficient pour interpolation si Taval non exactement dans ce domaine par rapport a la matrice 
			if (m_Theta_Av_2 == m_Theta_Av_1)
				m_CTheta_Av = 0;
			else
				m_CTheta_Av = (aTheta_aval - m_Theta_Av_1) / (m_Theta_Av_2 - m_Theta_Av_1);
		}

		// calcul de COP a pleine charge
		private void Calcul_COP_Pleine_Charge()
		{
			// calcul avec interpolation en temperature d'amont et d'aval
			double one_minus_m_CTheta_Av = (1 - m_CTheta_Av);
			double one_minus_m_CTheta_Am = (1 - m_CTheta_Am);

			// Bilinear interpolation. The first index is downstream (aval) and the second is
			// upstream (amont), the reverse of the argument order. With both coefficients at 0.5,
			// the result is the mean of the four corners.
			m_COP_pc = one_minus_m_CTheta_Av * one_minus_m_CTheta_Am * m_Matrice_Performances[m_I_Theta_Av_1 - 1, m_I_Theta_Am_1 - 1] +
			one_minus_m_CTheta_Av * m_CTheta_Am * m_Matrice_Performances[m_I_Theta_Av_1 - 1, m_I_Theta_Am_2 - 1] +
			m_CTheta_Av * one_minus_m_CTheta_Am * m_Matrice_Performances[m_I_Theta_Av_2 - 1, m_I_Theta_Am_1 - 1] +
			m_CTheta_Av * m_CTheta_Am * m_Matrice_Performances[m_I_Theta_Av_2 - 1, m_I_Theta_Am_2 - 1];
		}

		// calcul de Pabs a pleine charge
		private void Calcul_Pabs_Pleine_Charge()
		{
			// calcul avec interpolation en temperature d'amont et d'aval
			double one_minus_m_CTheta_Av = (1 - m_CTheta_Av);
			double one_minus_m_CTheta_Am = (1 - m_CTheta_Am);

			m_Pabs_pc = one_minus_m_CTheta_Av * one_minus_m_CTheta_Am * m_Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_1 - 1, m_I_Theta_Am_1 - 1] +
			one_minus_m_CTheta_Av * m_CTheta_Am * m_Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_1 - 1, m_I_Theta_Am_2 - 1] +
			m_CTheta_Av * one_minus_m_CTheta_Am * m_Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_2 - 1, m_I_Theta_Am_1 - 1] +
			m_CTheta_Av * m_CTheta_Am * m_Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_2 - 1, m_I_Theta_Am_2 - 1];

		}

		// calcul de Pfou a pleine charge en kW
		private void Calcul_Pfou_Pleine_Charge()
		{
			m_Pfou_pc = m_Pabs_pc * m_COP_pc;
		}

		private void Calcul_COP_Pabs_Pfou_Charge_Partielle()
		{
			m_Pcomp_pc = m_Pabs_pc - m_Paux;

			// protection du LR pour que celui ci ne soit pas plus grand que 1
			m_Pfou_LR = Math.Min(Qreqact, m_Pfou_pc);
			m_LR = m_Pfou_LR / m_Pfou_pc;
			m_LR_cycl = m_LR / (LRcontmin);

			//  Calcul du coefficient pour compenser dans le cas d'un mode continu les pertes par surchauffe à faible charge (voir sous fonction magiques pour détail)
			m_COP_pc_net = m_Pfou_pc / m_Pcomp_pc;
			// The denominator is zero when LRcontmin * Pabs equals CCP_LRcontmin * Paux. With the
			// defaults (0.4, 1.0, Paux 2 percent of Pabs) it stays positive.
			m_CCP_LRcontmin_net = LRcontmin * m_Pcomp_pc * CCP_LRcontmin / (LRcontmin * m_Pabs_pc - CCP_LRcontmin * m_Paux);

			// sortie du delegate correspondant à la methode de calcul liée au type de fonctionnement du compresseur (fonctionnement mode continu compresseur ou cycle marche arret compresseur)
			Calcul_Perf_Charge_Partielle();

		}

		private void Calcul_Perf_Charge_Partielle_Mode_Continu()
		{
			// cas ou LR est plus grand ou egal a LRcontmin
			if (m_LR >= LRcontmin)
			{
				//calcul du COP_LR_net par versant le LR tel que quand LR = LRcontmin c'est egale a CCP_LRcontmin_net
				if (LRcontmin < 1)
					m_COP_LR_net = m_COP_pc_net * (1 + (m_CCP_LRcontmin_net - 1) * ((1 - m_LR) / (1 - LRcontmin)));
				else
					m_COP_LR_net = m_COP_pc_net * m_CCP_LRcontmin_net;

				// calcul de la performance a charge partielle en chaud ou froid 
				m_Pcomp_LR = m_Pfou_LR / m_COP_LR_net;
				// et pas de cyclage
				m_Pcompma = 0;
			}
			else
			{
				// This is the compressor power at the minimum continuous load. Below that load the
				// compressor power scales down in proportion, and the cycling loss Deq * x * (1 -
				// x) / Dfou0 is added, where x = LR / LRcontmin. Example: x = 0.5 with Deq 0.5 and
				// Dfou0 26 gives a loss factor of about 0.0048.
				m_Pcomp_LRcontmin = m_Pfou_pc * LRcontmin / (m_COP_pc_net * m_CCP_LRcontmin_net);

				// compresseur marche permanente
				m_Pcomp_LR = m_Pcomp_LRcontmin * (1 - (LRcontmin - m_LR) / LRcontmin);
				// sinon calcul du cyclage 
				m_Pcompma = m_Pcomp_LRcontmin * Deq * m_LR_cycl * (1 - m_LR_cycl) / Dfou0;
			}
			// Puissance absorbee 
			m_Pabs_LR = m_Pcomp_LR + m_Paux + m_Pcompma;

			// COP a charge partielle
			m_COP_LR = m_Pfou_LR / m_Pabs_LR;

		}

		private void Calcul_Perf_Charge_Partielle_En_Fonctionnement_Cycle_Marche_Arret()
		{
			// Calcul du fonctionnement en cycle
			// Calcul de la puissance du compresseur à LRRcontmin
			m_Pcomp_LRcontmin = m_Pfou_pc * LRcontmin / (m_COP_pc_net * m_CCP_LRcontmin_net);

			// Puissance du compresseur pour le taux de charge minimum
			m_Pcomp_LR = m_Pcomp_LRcontmin * (1 - (LRcontmin - m_LR) / LRcontmin);
			// puissance de cyclage
			m_Pcompma = m_Pcomp_LRcontmin * Deq * m_LR_cycl * (1 - m_LR_cycl) / Dfou0;
			// Puissance absorbee 
			m_Pabs_LR = m_Pcomp_LR + m_Paux + m_Pcompma;

			// COP a charge partielle
			m_COP_LR = m_Pfou_LR / m_Pabs_LR;
		}
	}
}
