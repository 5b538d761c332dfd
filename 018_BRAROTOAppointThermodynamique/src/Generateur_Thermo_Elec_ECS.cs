using System;
using System.Linq;
using System.ComponentModel.Composition;
using RT2012.Extensions;
using GARTARA.RT.FichierBase.EAU;
using GARTARA.RT.FichierBase;

namespace BRAROTO_Appoint_Thermodynamique
{
    class Generateur_Thermo_Elec_ECS : Generateur_Thermo_Elec_MonoPoste, IMoteur_Service_ECS
    {
        private const double Cpa = 1006;

        // Valeurs par défaut
        internal static readonly double Taux_ChEcs_Default = 0.02;	// (m) Valeur par défaut du Taux représentatif des auxiliaires, valeur conventionelle car absence de valeur par défaut dans la XB30
        internal static readonly double Taux_Correction = 1.10;		// (m) Facteur multiplicateur de correction de la valeur déclarée de Taux
        internal static readonly double LRContMin_Elec_Default = 0.40;	// (m) Valeur par défaut de LRcontmin pour les STD, données pour le cas électrique
        internal static readonly double CCP_LRContMin_Elec_Default = 1.0;// (m) Valeur par défaut de CCP_LRcontmin pour les STD, données pour le cas électrique
        internal static readonly double LRContMin_Correction = 0.05;		// (m) Terme correctif à ajouter à la valeur déclarée de LRcontmin
        internal static readonly double CcpLRContMin_Correction = 0.9;	// (m) Facteur multiplicateur de correction de la valeur déclarée de CCP_LRcontmin
        internal static readonly double Deq_conventionnel = 0.5; 		// (m) Fraction de l’énergie de démarrage-arrêt du compresseur restituée au milieu durant l’arrêt - conventionel
        internal static readonly double Dfou0_conventionnel = 26;		// (m) Durée conventionnelle de cycle du compresseur [mn]

        // Valeurs du COP utile max par défaut - Valeur conventionelle 
        internal static readonly double COP_util_max_air_eau_Ecs = 2.7;
        internal static readonly double COP_util_max_air_extrait_eau_Ecs = 3.2;
        internal static readonly double COP_util_max_air_ambiant_eau_Ecs = 3.1;
        internal static readonly double COP_util_max_eau_de_nappe_eau_Ecs = 3.7;
        internal static readonly double COP_util_max_eau_glycolee_eau_Ecs = 2.8;

        #region Parametres d'entree de TH-28
        private double m_Paux_Ecs;		// kW
        #endregion

        private delegate void D_Calcul_Performance_Charge_Partielle(double aRat_puiDispo);

        // Variables internes
        private D_Calcul_Performance_Charge_Partielle Calcul_Performance_Charge_Partielle;
        protected double m_Pcomp_LRcontmin = 0;
        protected double m_LR_cycl = 0;
        protected double m_CCP_LRcontmin_net = 0;
        protected double m_COP_LR_net = 0;
        protected double m_COP_pc_net = 0;
        #region Variables liées à la gestion des données d'entrée
        private E_Fonctionnement_Compresseur Fonctionnement_Compresseur { get; set; } // C6.1
        private double LRcontmin { get; set; }
        private double CCP_LRcontmin { get; set; }
        // (m) Paramétres conventionnels fixés par la RT à des fins de calcul
        // Fraction de l’énergie de démarrage-arrêt du compresseur restituée au milieu durant l’arrêt
        // Durée conventionnelle de cycle du compresseur [mn]
        private double Deq { get; set; }
        private double Dfou0 { get; set; }
        public double Paux_Ecs
        {
            get { return m_Paux_Ecs; }
            set { m_Paux_Ecs = value; }
        }
        #endregion

        public Generateur_Thermo_Elec_ECS()
        {
            Q_Cef_Ecs = new RT_Consommations_Energies();
        }
        ~Generateur_Thermo_Elec_ECS()
        {
            Q_Cef_Ecs = null;
        }

        /// <summary>
        /// Convert les donnees aux formats ASD_Appoint_Thermodynamique en donnees utilisées sur un type Double
        ///  avec le nommage historique Titre V - Th-S     
        /// </summary>
        void Convert_Donnees_Generateur()
        {
            m_Id = pData.Index;
            m_Name = pData.Name;

            //'\\\\\\\\\\ B - Paramètres fixés par la RT à des fins de calcul
            //' Fraction de l’énergie de démarrage-arrêt du compresseur restituée au milieu durant l’arrêt - Tirée de Th-S initialement
            Deq = Deq_conventionnel;
            //' Durée conventionnelle de cycle du compresseur [mn]	- Tirée de Th-S initialement
            Dfou0 = Dfou0_conventionnel; // [mn]

            // '\\\\\\\\\\ C - Paramètres de définition du générateur incontournable (donnée saisie impérativement)
            if (pData.Statut_Fonct_Part == E_Valeur_Declaree_Defaut.Valeur_Par_Defaut)
                Fonctionnement_Compresseur = E_Fonctionnement_Compresseur.Fonctionnement_cycle_marche_arret_compresseur;
            else
                Fonctionnement_Compresseur = pData.Fonctionnement_Compresseur;



            if (Fonctionnement_Compresseur == E_Fonctionnement_Compresseur.Fonctionnement_mode_continu_compresseur)
            {
                if (pData.Statut_Fonctionnement_Continu == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Par_Defaut)
                {
                    // reprise de 'Titre V - Th-S
                    // P2t
                    LRcontmin = LRContMin_Elec_Default;
                    CCP_LRcontmin = CCP_LRContMin_Elec_Default;
                }
                else if (pData.Statut_Fonctionnement_Continu == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Justifiee)
                {
                    // reprise de 'Titre V - Th-S
                    // P22
                    LRcontmin = pData.LRcontmin + LRContMin_Correction;
                    CCP_LRcontmin = pData.CCP_LRcontmin * CcpLRContMin_Correction;
                }
                else if (pData.Statut_Fonctionnement_Continu == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Certifiee)
                {
                    // reprise de 'Titre V - Th-S
                    // P2t
                    LRcontmin = pData.LRcontmin;
                    CCP_LRcontmin = pData.CCP_LRcontmin;
                }
                else
                    throw (new Exception("La valeur prise par Statut_Fonctionnement_Continu est inconnue. Choisir entre 0, 1 ou 2"));
            }
            else
            {
                // On/off compressor: with both values at 1, the ECS-only calculation always takes
                // the LR < LRcontmin branch below full load, which is pure cycling.
                LRcontmin = 1;
                CCP_LRcontmin = 1;
            }

            if (pData.Statut_Taux == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Par_Defaut)
            {
                Taux = Taux_ChEcs_Default;//reprise de "Titre V - Th_27"
            }
            else if (pData.Statut_Taux == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Justifiee)
                Taux = pData.Taux * Taux_Correction; // '\\Facteur multiplicateur de correction de la valeur déclarée de pData.Taux
            else if (pData.Statut_Taux == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Certifiee)
                Taux = pData.Taux; // '\\Si valeurs déclarées par le fabriquant en dessous
            else
                throw (new Exception("La valeur prise par Statut_Taux est inconnue. Choisir entre 0, 1 ou 2"));

            // '\\\\\\\\\\ D - Valeurs des paramètres déclarés par le fabriquant - Valeurs nécessaires au calcul

            // '\\Plafonnement téhta (Température d’air extérieur °C au-dessus de laquelle la PAC ne démarre pas en chauffage, intervalle [12, 20 °C])
            Theta_Max_Av = pData.Theta_Max_Av_Ecs;
            // '\\Plafonnement téhta (Température d’air extérieur °C en-dessous de laquelle la PAC ne démarre pas en chauffage, intervalle [-20, 7 °C])
            Theta_Min_Am = pData.Theta_Min_Am_Ecs;
            Lim_Theta = pData.Lim_Theta_Ecs;

            if (pData.Sys_Thermo == E_Systeme_Thermodynamique_Double_Service.Pac_air_exterieur_eau)
            {
                Outils_Prepro_Generateur.InstancePartagee.Create_Matrices_Pac_air_exterieur_eau_Ecs(
                    pData.Name, (int)pData.Statut_Donnee_Ecs, (int)pData.Statut_Val_Pivot_Ecs,
                    pData.Val_Pabs_Ecs, pData.Val_Cop_Ecs, COP_util_max_air_eau_Ecs,
                    pData.Pabs_Ecs, pData.Performance_Ecs, pData.COR_Ecs,
                    ref m_Val_Theta_Amont, ref m_Val_Theta_Aval, ref m_Matrice_Performances,
                    ref m_Matrice_Puissance_Absorbee_Pleine_Charge,
                    (int)pData.Theta_Aval_Air_Eau_Ecs, (int)pData.Theta_Amont_Air_Eau_Ecs);
                // P45 Valeur_Conventionnelle_Eau_Glacee_Ou_Eau_Chaude_Des_Reseaux_De_Chaleur = 7 °C
                // P45 Valeur_Conventionnelle_Air = Val_Ou_Plages_Accessibles_18_7_Best_35
                Pabs_Nom = m_Matrice_Puissance_Absorbee_Pleine_Charge[4, 2]; // valeur nominale du générateur
                // Row 4, column 2 is the node taken as nominal for this system; the nominal output
                // is absorbed power times COP, multiplied by the number of installations, while
                // Pabs_Nom stays per unit.
                Pn_Gen_Ecs = m_Matrice_Puissance_Absorbee_Pleine_Charge[4, 2] * m_Matrice_Performances[4, 2] * pData.Rdim;// ='valeur nominale du générateur'* COP nominal ' Puissance utile NOMINALE pour un générateur

            }
            else if (pData.Sys_Thermo == E_Systeme_Thermodynamique_Double_Service.Pac_eau_de_nappe_eau)
            {
                Outils_Prepro_Generateur.InstancePartagee.Create_Matrices_Pac_eau_de_nappe_eau_Ecs(
                    pData.Name, (int)pData.Statut_Donnee_Ecs, (int)pData.Statut_Val_Pivot_Ecs,
                    pData.Val_Pabs_Ecs, pData.Val_Cop_Ecs, COP_util_max_eau_de_nappe_eau_Ecs,
                    pData.Pabs_Ecs, pData.Performance_Ecs, pData.COR_Ecs,
                    ref m_Val_Theta_Amont, ref m_Val_Theta_Aval, ref m_Matrice_Performances,
                    ref m_Matrice_Puissance_Absorbee_Pleine_Charge,
                    (int)pData.Theta_Aval_Eau_De_Nappe_Eau_Ecs, (int)pData.Theta_Amont_Eau_De_Nappe_Eau_Ecs);
                Pabs_Nom = m_Matrice_Puissance_Absorbee_Pleine_Charge[4, 1];
                Pn_Gen_Ecs = m_Matrice_Puissance_Absorbee_Pleine_Charge[4, 1] * m_Matrice_Performances[4, 1] * pData.Rdim;
            }
            else if (pData.Sys_Thermo == E_Systeme_Thermodynamique_Double_Service.Pac_eau_glycolee_eau)
            {
                Outils_Prepro_Generateur.InstancePartagee.Create_Matrices_Pac_eau_glycolee_eau_Ecs(
                    pData.Name, (int)pData.Statut_Donnee_Ecs, (int)pData.Statut_Val_Pivot_Ecs,
                    pData.Val_Pabs_Ecs, pData.Val_Cop_Ecs, COP_util_max_eau_glycolee_eau_Ecs,
                    pData.Pabs_Ecs, pData.Performance_Ecs, pData.COR_Ecs,
                    ref m_Val_Theta_Amont, ref m_Val_Theta_Aval, ref m_Matrice_Performances,
                    ref m_Matrice_Puissance_Absorbee_Pleine_Charge);
                Pabs_Nom = m_Matrice_Puissance_Absorbee_Pleine_Charge[4, 1];
                Pn_Gen_Ecs = m_Matrice_Puissance_Absorbee_Pleine_Charge[4, 1] * m_Matrice_Performances[4, 1] * pData.Rdim;
            }
            else if (pData.Sys_Thermo == E_Systeme_Thermodynamique_Double_Service.Pac_sol_eau)
            {
                double aPn_Gen = 0; double aPabs_Nom = 0;

                // '\\\\\\\\\\ variables en entrée modifiées
                int nb_pn_int = 3;
                int[] Tab_Jeu_Theta_Pn = { (int)E_Nom_Pn.Nom_Theta_Aval4, (int)E_Nom_Pn.Nom_B0 };

                // This call goes through the static class rather than the shared instance, and it
                // returns the nominal output and absorbed power through ref arguments instead of
                // reading them from the matrices.
                Outils_Prepro_Generateur.Create_Matrices_sol_eau_Ecs(pData.Name, (int)pData.Statut_Donnee_Ecs, (int)pData.Statut_Val_Pivot_Ecs,
                    Tab_Jeu_Theta_Pn, pData.Pabs_Ecs, ref aPabs_Nom,
                    (int)pData.Theta_Aval_Sol_Eau_Ecs, (int)pData.Theta_Amont_Sol_Eau_Ecs, pData.Performance_Ecs,
                    ref m_Matrice_Performances, ref m_Val_Theta_Amont, ref m_Val_Theta_Aval,
                    pData.COR_Ecs, ref m_Matrice_Puissance_Absorbee_Pleine_Charge,
                    pData.Val_Pabs_Ecs, pData.Val_Cop_Ecs, nb_pn_int,
                    ref aPn_Gen);
                Pn_Gen_Ecs = aPn_Gen;
                Pabs_Nom = aPabs_Nom;
            }
            else if (pData.Sys_Thermo == E_Systeme_Thermodynamique_Double_Service.Pac_air_extrait_eau)
            {
                Outils_Prepro_Generateur.InstancePartagee.Create_Matrices_Pac_air_extrait_eau_Ecs(
                    pData.Name, (int)pData.Statut_Donnee_Ecs, (int)pData.Statut_Val_Pivot_Ecs,
                    pData.Val_Pabs_Ecs, pData.Val_Cop_Ecs, COP_util_max_air_extrait_eau_Ecs,
                    pData.Pabs_Ecs, pData.Performance_Ecs, pData.COR_Ecs,
                    ref m_Val_Theta_Amont, ref m_Val_Theta_Aval, ref m_Matrice_Performances,
                    ref m_Matrice_Puissance_Absorbee_Pleine_Charge,
                    (int)pData.Theta_Aval_Air_Extrait_Eau_Ecs, (int)pData.Theta_Amont_Air_Extrait_Eau_Ecs);
                Pabs_Nom = m_Matrice_Puissance_Absorbee_Pleine_Charge[4, 3];
                Pn_Gen_Ecs = m_Matrice_Puissance_Absorbee_Pleine_Charge[4, 3] * m_Matrice_Performances[4, 3] * pData.Rdim;
            }
            else if (pData.Sys_Thermo == E_Systeme_Thermodynamique_Double_Service.Pac_air_ambiant_eau)
            {
                Outils_Prepro_Generateur.InstancePartagee.Create_Matrices_Pac_Air_Ambiant_eau_Ecs(
                    pData.Name, (int)pData.Statut_Donnee_Ecs, (int)pData.Statut_Val_Pivot_Ecs,
                    pData.Val_Pabs_Ecs, pData.Val_Cop_Ecs, COP_util_max_air_ambiant_eau_Ecs,
                    pData.Pabs_Ecs, pData.Performance_Ecs, pData.COR_Ecs,
                    ref m_Val_Theta_Amont, ref m_Val_Theta_Aval, ref m_Matrice_Performances,
                    ref m_Matrice_Puissance_Absorbee_Pleine_Charge,
                    (int)pData.Theta_Aval_Air_Ambiant_Eau_Ecs, (int)pData.Theta_Amont_Air_Ambiant_Eau_Ecs);
                Pabs_Nom = m_Matrice_Puissance_Absorbee_Pleine_Charge[4, 2];
                // Absorbed power and COP are both read at the nominal node [4, 2].
                Pn_Gen_Ecs = m_Matrice_Puissance_Absorbee_Pleine_Charge[4, 2] * m_Matrice_Performances[4, 2] * pData.Rdim;
            }
            else
                throw (new Exception("La valeur prise par Sys_Thermo est inconnue, il doit être compris entre 1 et 6"));

            // Only the array lengths are stored; the interpolation indices must stay within these
            // bounds.
            m_Nb_Theta_Amont = m_Val_Theta_Amont.Length;
            m_Nb_Theta_Aval = m_Val_Theta_Aval.Length;

            Pmax = Pn_Gen_Ecs;
            // Auxiliary power is the rate times the nominal absorbed power per unit; e.g. the
            // default 0.02 with Pabs_Nom 2 kW gives 0.04 kW.
            m_Paux_Ecs = Taux * Pabs_Nom;
        }

        /// <summary>
        /// Must run before Run_Ecs; it converts the input data and binds the partial-load method
        /// for this operating type, throwing for any other type.
        /// </summary>
        public void Initialise()
        {
            Convert_Donnees_Generateur();
            
            if (Data.Id_Fou_Gen == RT_Types_Fonctionnements_Generateur.Fonctionnement_ECS_seule)
                Calcul_Performance_Charge_Partielle = Calcul_Performance_Charge_Partielle_ECS_Seule;
            else if (Data.Id_Fou_Gen == RT_Types_Fonctionnements_Generateur.Fonctionnement_chauffage_ECS)
                Calcul_Performance_Charge_Partielle = Calcul_Performance_Charge_Partielle_Double_Service;
            else
                throw new NotSupportedException("Titre V Appoint thermodynamique: cette valeur du paramètre Id_Fou_Gen est invalide.");
        }

        /// <summary>
        /// The order matters: each step reads the interpolation coefficients and full-load powers
        /// written by the one before, and the partial-load delegate must be set by Initialise first
        /// or it is null.
        /// </summary>
        protected override void Calcul_Differencie(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            Calcul_Performance_Pleine_Charge(aTheta_aval);
            Calcul_Puissance_Absorbee_Pleine_Charge();
            Calcul_Puissance_Fournie_Pleine_Charge();
            Calcul_Performance_Charge_Partielle(aRat_puiDispo);
        }
        /// <summary>
        /// Bilinear interpolation over the four neighbouring matrix nodes; the m_I_Theta indices
        /// are 1-based, hence the -1. With both coefficients at 0.5 the result is the mean of the
        /// four nodes.
        /// </summary>
        private void Calcul_Puissance_Absorbee_Pleine_Charge()
        {
            double aTheta_amont1, aTheta_amont2, aTheta_aval1, aTheta_aval2;

            // '\\*****************************************************************************
            // '\\**** FPD : ' Titre_V_Appoint_Thermo_Elec.Calcul_Puissance_Absorbee_Pleine_Charge
            // '*******************************************************************************
            // '\\
            // '\\Calcul des valeurs de la quadruple interpolation bilinéaire en Theta_amont et theta_Aval
            aTheta_amont1 = 1 - m_CTheta_Am;
            aTheta_amont2 = m_CTheta_Am;
            aTheta_aval1 = 1 - m_CTheta_Av;
            aTheta_aval2 = m_CTheta_Av;
            // '\\Puissance absorbee du generateur en pleine charge

            m_Pabs_pc = aTheta_aval1 * aTheta_amont1 * Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_1 - 1, m_I_Theta_Am_1 - 1] +
                    aTheta_aval1 * aTheta_amont2 * Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_1 - 1, m_I_Theta_Am_2 - 1] +
                    aTheta_aval2 * aTheta_amont1 * Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_2 - 1, m_I_Theta_Am_1 - 1] +
                    aTheta_aval2 * aTheta_amont2 * Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_2 - 1, m_I_Theta_Am_2 - 1];
        }

        #region Calculs Charge Partielle

        private void Init_Calcul_Performance_Charge_Non_Nulle_Partielle(double aRat_puiDispo)
        {
            // '\\*************************************************************************************
            // '\\**** FPD_1, _2 et _3 :' Paramètres en commun
            // '***************************************************************************************
            // '\\Puissance du compresseur à pleine charge ' RT2012,A1.2.2.3.1
            m_Pcomp_pc = m_Pabs_pc - m_Paux * aRat_puiDispo;
            // '\\Puissance fournie demandée ramenée à la puissance fournie en pleine charge: LR
            // '\\Pfou_LR: Puissance fournie
            m_Pfou_LR = Math.Min(Qreqact, m_Pfou_pc);
            // '\\Taux de charge instantané
            m_LR = m_Pfou_LR / m_Pfou_pc; // '\\Taux de charge LR
        }

        /// <summary>
        /// calcul en charge partielle pour un fonctionnement ECS seule
        /// </summary>
        private void Calcul_Performance_Charge_Partielle_ECS_Seule(double aRat_puiDispo)
        {
            // '"""""""""""""""""""""""""""";
            //' FPD_1;
            //' Conditions d'utilisation
            //'"""""""""""""""""""""""""""";
            Init_Calcul_Performance_Charge_Non_Nulle_Partielle(aRat_puiDispo);

            m_LR_cycl = m_LR / LRcontmin; // ' '\Sert de test pour savoir sur l'on est en dessous ou au dessus de LR_min
            m_COP_pc_net = m_Pfou_pc / m_Pcomp_pc;// 'Sans prise en compte des auxiliaires
            // Net part-load ratio at LRcontmin with the auxiliary share removed from both terms;
            // when LRcontmin = 1 and CCP_LRcontmin = 1 (on/off operation) it reduces to Pcomp_pc /
            // (Pabs_pc - Paux * aRat_puiDispo), which is 1 when Pcomp_pc was derived that way.
            m_CCP_LRcontmin_net = LRcontmin * m_Pcomp_pc * CCP_LRcontmin / (LRcontmin * m_Pabs_pc - CCP_LRcontmin * m_Paux * aRat_puiDispo);

            if (m_LR >= LRcontmin)
            {
                // '\\Pour LR >= LRcontmin
                if (LRcontmin < 1)
                    // '\\Si de 0 à 100% en mode ON/OFF, COP à light = COP au min + [CCP_Light-1] / [Ploss/PLmin]
                    //' Commentaire EEP: CCP_LRcontmin*(1-(1-LR)/(1-LRcontmin))
                    m_COP_LR_net = m_COP_pc_net * (1 + (m_CCP_LRcontmin_net - 1) * ((1 - m_LR) / (1 - LRcontmin)));

                else
                    // '\\fixe / variable
                    m_COP_LR_net = m_COP_pc_net * m_CCP_LRcontmin_net;// ' variable

                // '\\Puissance absorbée sans auxiliaires = Pfou_LR / COP
                // '\\COP de la machine chargée à LR donné RT2012, formule A6.15
                m_Pcomp_LR = m_Pfou_LR / m_COP_LR_net;

                // '\\Pas de pertes par cycle
                m_Pcompma = 0;

            }
            else
            {
                // '\\Pour Lr inférieur à LRcontmin, 1 de 0 à LR_min en ON/OFF

                m_Pcomp_LRcontmin = m_Pfou_pc * LRcontmin / (m_COP_pc_net * m_CCP_LRcontmin_net);
                // Equals Pcomp_LRcontmin * LR / LRcontmin, so absorbed power scales linearly from
                // zero up to the value at LRcontmin; LRcontmin must be non-zero here and in the
                // LR_cycl ratio.
                m_Pcomp_LR = m_Pcomp_LRcontmin * (1 - (LRcontmin - m_LR) / LRcontmin);

                // '\\Pertes du fonctionnement par cycle RT2012, A6.19 = Pcomp_LRcontmin * [Diffeq * LR_cycl * (1 - LR_cycl)]/Dfou0
                m_Pcompma = m_Pcomp_LRcontmin * Deq * m_LR_cycl * (1 - m_LR_cycl) / Dfou0;
            }

            //' RT2005: Option: CCP avec aux puis zoom sur pfou
            m_Pabs_LR = m_Pcomp_LR + m_Paux * aRat_puiDispo + m_Pcompma;
            Finalisation_Calcul_Performances_Charge_Partielle();
        }



        /// <summary>
        /// calcul en charge partielle pour un fonctionnement double service (chauffage et ECS)
        /// </summary>
        private void Calcul_Performance_Charge_Partielle_Double_Service(double aRat_puiDispo)
        {
            // '"""""""""""""""""""""""""""";
            //' FPD_2;
            //' Conditions d'utilisation;
            //'"""""""""""""""""""""""""""";
            Init_Calcul_Performance_Charge_Non_Nulle_Partielle(aRat_puiDispo);

            // '\\Puissance absorbée en LR sans auxiliaire
            // '\\Hypothèse de rendement constant entre charge partielle et pleine charge
            //'\\NB:pas de performances ECS en charge partielle

            m_Pcomp_LR = m_LR * m_Pcomp_pc;

            // '\\Pertes du fonctionnement par cycl: RT2012, A6.19, non pris en compte car pas de m_LRcontmin en hors_ECS_seule'
            m_Pcompma = 0;

            Finalisation_Calcul_Performances_Charge_Partielle();
        }

        /// <summary>
        /// factorisation du comportement attendu à la fin d'un calcul de performance en charge partielle
        /// </summary>
        private void Finalisation_Calcul_Performances_Charge_Partielle()
        {
            // '\\Prise en compte du surplus de besoins Besoin d'ecs en sortie par rapport ch    
            m_Paux = m_LR * m_Paux_Ecs + (IdEcs_Seul == 1 ? 1.0 : 0.0) * (1 - m_LR) * m_Paux_Ecs;// ' '\\Si besoins ECS supérieurs aux besoins chauffage, cas PAC mixte (Ech_Eau_Ambiant ou glycolé): puissance du reste de l'appoint ajoutée
            m_Pabs_LR = m_Pcomp_LR + m_Paux + m_Pcompma;
            // '\\COP de la machine en charge partielle ' RT2012 A6.34
            // '\\Commentaire EEP toujours pas de CCP car il ferait intervenir le Paux qui est toujours > 0
            m_COP_LR = m_Pfou_LR / m_Pabs_LR;
        }
        #endregion

        protected override void Calcul_Final_Donnees_Sortie(double aQreq)
        {
            //'\\Idem calcul chauffage

            this.Taux_Charge = m_LR; //'pour retour RT_CH
            this.Q_cons = Data.Rdim * m_Pabs_LR;            // "Besoin d'énergie finale. NB: kW=kJ/s"
            this.Q_fou = Data.Rdim * m_Pfou_LR;             // "Besoin d'énergie utile. NB: kW=kJ/s"
            this.Eta_eff = m_COP_LR;
            // Qreqact is already per installation, so the unmet remainder times Rdim gives the
            // building total.
            this.Qrest = Data.Rdim * (Qreqact - m_Pfou_LR); // 'valeur déjà divisée par Nb_Installation -> non besoin de diviser Pfou_LR par Nb_Installation
            // '\\Multiplaction par Data.Rdim car les puissances retournées sont en puissance par installation
            // '  '\\Phi restitué négatif = dissipé
            this.Phi_Rejet = Math.Min(0, (m_Pcomp_LR + m_Pcompma - m_Pfou_LR) * Data.Rdim);

            Pmax = m_Pfou_pc;// ' modification du 26/05/2014

            R_fonctecs = m_LR;
        }


        #region IMoteur_Service_ECS Membres

        public int IdEcs_Seul { get; set; }

        public override RT_Types_Fonctionnements_Generateur Id_Fou_Gen
        {
            get { return RT_Types_Fonctionnements_Generateur.Fonctionnement_ECS_seule; }
        }

        public double Pn_Gen_Ecs { get; private set; }

        public RT_Consommations_Energies Q_Cef_Ecs { get; private set; }

        public double R_fonctecs { get; private set; }

        public double Run_Ecs(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            // Clearing first keeps values from the previous step from carrying over into this one.
            Q_Cef_Ecs.Clear();
            Init_Variables();

            // Demand is handled per installation, so every power result is multiplied back by
            // Rdim.
            Qreqact = aQreq / pData.Rdim;

            // With limits on Tmax and Tmin the unit stops only when both limits are exceeded; with
            // Tmax or Tmin a single one is enough. A zero demand also stops it.
            if (aQreq == 0
                || ((Lim_Theta == E_Lim_T.Limite_sur_Tmax_et_Tmin) && (Theta_amont < Theta_Min_Am) && (aTheta_aval > Theta_Max_Av))//sélections suivant les limitations portées sur la température amont et aval 
                || ((Lim_Theta == E_Lim_T.Limite_sur_Tmax_ou_Tmin) && ((Theta_amont < Theta_Min_Am) || (aTheta_aval > Theta_Max_Av))))
            {
                m_LR = 0;
                m_COP_LR = 0;
                m_Pfou_LR = 0;
                // An ECS-only unit still charges its auxiliaries while stopped; otherwise nothing
                // is consumed.
                if (IdEcs_Seul == 1)
                    m_Pabs_LR = m_Paux_Ecs; // 'Pour tenir compte des auxiliaires quand l'ionsolation 
                //' sonore coupe la PAC pour passer en mode tisane (déclenchement de l'appoint électrique)
                else
                    m_Pabs_LR = 0;

            }
            else
                Calcul_Differencie(aQreq, aTheta_aval, aRat_puiDispo);

            Calcul_Final_Donnees_Sortie(aQreq);
            //'\\nécessaire car hors des parts de fonctionnement chauffage (non collectées en Q_Cef_Ch)
            Q_Cef_Ecs[Id_En_Gen] = m_Pabs_LR * Data.Rdim;
            return this.Q_fou;
        }


        #endregion
    }
}
