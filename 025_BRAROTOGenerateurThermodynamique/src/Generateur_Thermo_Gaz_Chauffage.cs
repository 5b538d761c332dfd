using System;
using System.Linq;
using RT2012.Extensions;
using System.Runtime.CompilerServices;

namespace BRAROTO_GenerateurThermodynamiqueGazDoubleService
{

    internal class Generateur_Thermo_Gaz_Chauffage : Generateur_Thermo_Gaz_MonoPoste, IMoteur_Service_Chauffage
    {
        #region Constantes

        /// <summary>
        /// The constants below are used as they stand. The two GUE_util_max values are passed to
        /// the matrix preprocessing as a ceiling depending on the system type. The LRContMin
        /// constants apply the default and justified-data corrections.
        /// </summary>
        private const double Cpa = 1006;
        private const double GUE_util_max_autres = 1.51;
        private const double GUE_util_max_gahp_eau_eau = 1.65;
        private const double LRContMin_Elec_Default = 0.7;
        private const double CCP_LRContMin_Elec_Default = 0.9;
        private const double LRContMin_Correction = 0.1;
        private const double CcpLRContMin_Correction = 0.9;

        #endregion

        #region Champs - Privés

        /// <summary>
        /// Décodage de fonctionnement bruleur puisque l'interface ne le décode pas
        /// </summary>
        private E_Fonctionnement_Bruleur Fonctionnement_Bruleur { get; set; }


        private double m_Pertes;
        private double m_Pertes_amb;
        private double m_Rdt_Comp;
        protected double m_Tcyc;
        protected double m_Acont;
        protected double m_Pgaz_LRcontmin;
        protected double m_LR_cycl;
        protected double m_CCP_LR;
        protected double m_COP_pc_net;
        /// <summary>
        /// Selected once in Initialise according to how the burner operates. Calling Run_Ch before
        /// Initialise leaves it null.
        /// </summary>
        private delegate void D_Calcul_Performance_Charge_Non_Nulle_Partielle(double aRat_puiDispo);
        private D_Calcul_Performance_Charge_Non_Nulle_Partielle Calcul_Performance_Charge_Non_Nulle_Partielle;

        #endregion

        #region Constructeur
        /// <summary>
        /// Constructeur
        /// </summary>
        public Generateur_Thermo_Gaz_Chauffage()
        {
            Q_Cef_Ch = new RT2012.Extensions.RT_Consommations_Energies();
        }

        /// <summary>
        /// C'est bien de nettoyer ses affaires...
        /// </summary>
        ~Generateur_Thermo_Gaz_Chauffage()
        {
            Q_Cef_Ch = null;
        }
        #endregion

        #region Accesseurs

        /// <summary>
        /// Limite inférieur sur le ratio de teps de fonctionnement.
        /// </summary>
        private double LRcontmin { get; set; }

        /// <summary>
        /// CCP_LRcontmin
        /// </summary>
        private double CCP_LRcontmin { get; set; }

        /// <summary>
        /// Pertes nominales
        /// </summary>
        private double Deq { get; set; }

        /// <summary>
        /// Temps d'arret pour la consommation electrique
        /// </summary>
        private double Dfou0 { get; set; }

        #endregion

        /// <summary>
        /// Convert_Donnees_Generateur
        /// </summary>
        private void Convert_Donnees_Generateur()
        {
            m_Id = pData.Index;
            m_Name = pData.Name;

            if ((pData.Sys_Thermo_ds == E_Systeme_Thermodynamique_Gaz_Double_Service.gahp_air_eau_haute_temperature))
            {
                // Deq is the cycling-loss equivalent duration used in m_Pgaz_ma_LR. It is smaller
                // for the air-water high-temperature system.
                Deq = 0.5;
            }
            else
            {
                Deq = 1.3;
            }

            //Selon le type d'emetteur, il faut prendre un temps d'arret du brûleur  choisi selon le tableau ci-dessous correspondant au cas pratique
            if (pData.Typo_Emetteur_Ch == E_Emetteur.Plancher_et_plafond_chauffant_ou_rafraichissant_integres_au_bati_inertie_forte)
            {
                // Dfou0 is the burner stop time, chosen by emitter inertia: 32 for high inertia,
                // 19 for medium, 6 for low and 2 for air systems. Any other emitter type stops
                // initialisation.
                Dfou0 = 32;
            }
            else if (pData.Typo_Emetteur_Ch == E_Emetteur.Radiateurs_et_plafonds_chauffants_ou_rafraichissant_d_inertie_moyenne)
            {
                Dfou0 = 19;
            }
            else if (pData.Typo_Emetteur_Ch == E_Emetteur.VCV_plafonds_chauffants_ou_rafraichissant_d_inertie_faible)
            {
                Dfou0 = 6;
            }
            else if (pData.Typo_Emetteur_Ch == E_Emetteur.systemes_a_air)
            {
                Dfou0 = 2;
            }
            else
            {
                throw new Exception("La valeur du type d'emetteur en chauffage n'est pas correctement saisie");

            }

            //Temperature de l'aval peut dépassée lorsque la machine fonctionne
            Theta_Max_Av = pData.Theta_Max_Av_Ch;

            /// <summary>
            /// Température de l'amont ne peut pas être inférieure pendant la période de chauffage.
            /// </summary>
            Theta_Min_Am = pData.Theta_Min_Am_Ch;

            /// <summary>
            /// Limite_Te
            /// </summary>
            Lim_Theta = pData.Lim_Theta_Ch;

            //Récupération des données matricielles
            if (pData.Sys_Thermo_ds == E_Systeme_Thermodynamique_Gaz_Double_Service.gahp_air_eau_haute_temperature)
            {
                //CALCUL DES MATRICES DE DONNEES GAHP air-eau haute temperature
                Outils_Prepro_Generateur.Create_Matrices_Gahp_air_eau_haute_temperature_Ch(
                    pData.Name // p_Name
                    , (int)(pData.Statut_Donnee_Ch) // p_Statut_Donnee_Ch
                    , (int)pData.Statut_Val_Pivot_Ch // p_Statut_Val_Pivot_Ch
                    , pData.Val_Pabs_Ch // ADSD Puissance absorbée pleine charge pivot
                    , pData.Val_GUE_Ch // Données certifiée : pas de modification
                    , GUE_util_max_autres // Valeur par défaut : modifiée
                    , (int)pData.Statut_Paux_Pivot_Ch // Données certifiée : pas de modification
                    , pData.Val_Paux_pc_Ch // ADSD Puissance Pleine Charge Paux Pivot
                    , pData.Pabs_Ch // Valeur par défaut : pas de modification
                    , pData.Performance_Ch // Valeur par défaut : pas de modification
                    , pData.Paux_pc_Ch // Valeur par défaut : pas de modification
                    , pData.COR_Ch // Données certifiée : pas de modification
                    , ref m_Val_Theta_Amont // OUT Matrice des Températures amont pivots
                    , ref m_Val_Theta_Aval  // OUT Matrice des Températures aval pivots
                    , ref m_Matrice_Performances // OUT Matrice des performances de type pivot
                    , ref m_Matrice_Puissance_Absorbee_Pleine_Charge // OUT Matrice des puissances absorbées à pleine charge de type pivot
                    , ref m_Matrice_Puissance_Auxi_Pleine_Charge // OUT Matrice des puissances auxiliaires à pleine charge de type pivot
                    , (int)pData.Theta_Aval_Air_Eau_Haute_Temperature_Ch // Valeur par défaut : pas de modification
                    , (int)pData.Theta_Amont_Air_Eau_Haute_Temperature_Ch // Données certifiée : pas de modification
                    );
                // The nominal point is read at a fixed matrix position that depends on the system
                // type. It assumes the preprocessing returned matrices with at least 3 rows and
                // enough columns.
                Pabs_Nom = Matrice_Puissance_Absorbee_Pleine_Charge[2, 3];
                Pn_Gen_Ch = Matrice_Puissance_Absorbee_Pleine_Charge[2, 3] * Matrice_Performances[2, 3];
            }
            else if (pData.Sys_Thermo_ds == E_Systeme_Thermodynamique_Gaz_Double_Service.Gahp_eau_glycolee_eau_haute_temperature)
            {
                //CALCUL DES MATRICES DE DONNEES GAHP eau-eau haute temperature
                Outils_Prepro_Generateur.Create_Matrices_Gahp_eau_glycolee_eau_haute_temperature_Ch(
                    pData.Name // p_Name
                    , (int)pData.Statut_Donnee_Ch // p_Statut_Donnee_Ch
                    , (int)pData.Statut_Val_Pivot_Ch // p_Statut_Val_Pivot_Ch
                    , pData.Val_Pabs_Ch // ADSD Puissance absorbée pleine charge pivot
                    , pData.Val_GUE_Ch // Données certifiée : pas de modification
                    , GUE_util_max_autres // Valeur par défaut : modifiée
                    , (int)pData.Statut_Paux_Pivot_Ch // Données certifiée : pas de modification
                    , pData.Val_Paux_pc_Ch // ADSD Puissance Pleine Charge Paux Pivot
                    , pData.Pabs_Ch // Valeur par défaut : pas de modification
                    , pData.Performance_Ch // Valeur par défaut : pas de modification
                    , pData.Paux_pc_Ch // Valeur par défaut : pas de modification
                    , pData.COR_Ch // Données certifiée : pas de modification
                    , ref m_Val_Theta_Amont // OUT Matrice des Températures amont pivots
                    , ref m_Val_Theta_Aval  // OUT Matrice des Températures aval pivots
                    , ref m_Matrice_Performances // OUT Matrice des performances de type pivot
                    , ref m_Matrice_Puissance_Absorbee_Pleine_Charge // OUT Matrice des puissances absorbées à pleine charge de type pivot
                    , ref m_Matrice_Puissance_Auxi_Pleine_Charge // OUT Matrice des puissances auxiliaires à pleine charge de type pivot
                    , (int)pData.Theta_Aval_Eau_Glycolee_Eau_Haute_Temperature_Ch // Valeur par défaut : pas de modification
                    , (int)pData.Theta_Amont_Eau_Glycolee_Eau_Haute_Temperature_Ch // Données certifiée : pas de modification
                    );
                Pabs_Nom = Matrice_Puissance_Absorbee_Pleine_Charge[2, 0];
                Pn_Gen_Ch = Matrice_Puissance_Absorbee_Pleine_Charge[2, 0] * Matrice_Performances[2, 0];
            }
            else if (pData.Sys_Thermo_ds == E_Systeme_Thermodynamique_Gaz_Double_Service.Gahp_eau_eau)
            {
                //CALCUL DES MATRICES DE DONNEES GAHP eau-eau
                Outils_Prepro_Generateur.Create_Matrices_Gahp_eau_eau_Ch(
                    pData.Name // p_Name
                    , (int)(pData.Statut_Donnee_Ch) // p_Statut_Donnee_Ch
                    , (int)pData.Statut_Val_Pivot_Ch // p_Statut_Val_Pivot_Ch
                    , pData.Val_Pabs_Ch // ADSD Puissance absorbée pleine charge pivot
                    , pData.Val_GUE_Ch // Données certifiée : pas de modification
                    , GUE_util_max_gahp_eau_eau // Valeur par défaut : modifiée
                    , (int)pData.Statut_Paux_Pivot_Ch // Données certifiée : pas de modification
                    , pData.Val_Paux_pc_Ch // ADSD Puissance Pleine Charge Paux Pivot
                    , pData.Pabs_Ch // Valeur par défaut : pas de modification
                    , pData.Performance_Ch // Valeur par défaut : pas de modification
                    , pData.Paux_pc_Ch // Valeur par défaut : pas de modification
                    , pData.COR_Ch // Données certifiée : pas de modification
                    , ref m_Val_Theta_Amont // OUT Matrice des Températures amont pivots
                    , ref m_Val_Theta_Aval // OUT Matrice des  Températures aval pivots
                    , ref m_Matrice_Performances // OUT Matrice des performances de type pivot
                    , ref m_Matrice_Puissance_Absorbee_Pleine_Charge // OUT Matrice des puissances absorbées à pleine charge de type pivot
                    , ref m_Matrice_Puissance_Auxi_Pleine_Charge // OUT Matrice des puissances auxiliaires à pleine charge de type pivot
                    , (int)pData.Theta_Aval_Eau_Eau_Ch // Valeur par défaut : pas de modification
                    , (int)pData.Theta_Amont_Eau_Eau_Ch // Données certifiée : pas de modification
                    );
                Pabs_Nom = Matrice_Puissance_Absorbee_Pleine_Charge[2, 1];
                Pn_Gen_Ch = Matrice_Puissance_Absorbee_Pleine_Charge[2, 1] * Matrice_Performances[2, 1];
            }
            else
            {
                throw new Exception("La valeur prise par Sys_Thermo_ds est inconnue. Choisir entre 1, 2, 3");
            }
            // Pivot counts are taken after the preprocessing, because that step replaces the
            // arrays through ref.
            m_Nb_Theta_Amont = m_Val_Theta_Amont.Length;
            m_Nb_Theta_Aval = m_Val_Theta_Aval.Length;

            Pmax = Pn_Gen_Ch;

            //Décodage de fonctionnement bruleur si absence de valeur utilisateur
            if (pData.Statut_Bruleur_Ch == E_Valeur_Declaree_Defaut.Valeur_Par_Defaut) { Fonctionnement_Bruleur = E_Fonctionnement_Bruleur.Fonctionnement_cycles_marche_arret_bruleur; }
            else { Fonctionnement_Bruleur = pData.Fonctionnement_Bruleur_Ch; }
            // Only the continuous mode uses real LRcontmin and CCP_LRcontmin values. Pure on/off
            // cycling sets both to 1, so m_LR_cycl equals m_LR.
            if (Fonctionnement_Bruleur == E_Fonctionnement_Bruleur.Fonctionnement_mode_continu_bruleur_ou_cycles_marche_arret)
            {

                if (pData.Statut_Autres_Donnees_Ch == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Certifiee)
                {
                    LRcontmin = pData.LRcontmin_Ch;
                    CCP_LRcontmin = pData.CCP_LRcontmin_Ch;
                }
                else if (pData.Statut_Autres_Donnees_Ch == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Par_Defaut)//autres donnees par defaut
                {
                    LRcontmin = LRContMin_Elec_Default;
                    CCP_LRcontmin = CCP_LRContMin_Elec_Default;
                }
                else if (pData.Statut_Autres_Donnees_Ch == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Justifiee)
                {
                    // Justified data are penalised: LRcontmin is raised by 0.1 and CCP is scaled
                    // by 0.9. Example: 0.5 and 0.95 become 0.6 and 0.855.
                    LRcontmin = pData.LRcontmin_Ch + LRContMin_Correction;
                    CCP_LRcontmin = pData.CCP_LRcontmin_Ch * CcpLRContMin_Correction;
                }
                else
                {
                    throw new Exception("La valeur prise par Statut_Autres_Donnees est inconnue. Choisir entre 0, 1 ou 2");
                }
            }
            else
            {
                this.LRcontmin = 1;
                this.CCP_LRcontmin = 1;
            }

            if (pData.Statut_Autres_Donnees_Ch == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Certifiee)
            {
                m_Paux0 = pData.Paux0;
                // Rdt_Comp is entered as a percentage and converted to a fraction. Example: 92
                // becomes 0.92.
                m_Rdt_Comp = pData.Rdt_Comp / 100.0D;
                m_Pertes = pData.Pertes_40deg;
            }
            else if (pData.Statut_Autres_Donnees_Ch == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Justifiee)
            {
                if (pData.Statut_Echangeur == E_Valeur_Declaree_Defaut.Valeur_Par_Defaut)
                {
                    m_Rdt_Comp = (pData.Rdt_Comp / 100.0D) * 0.95;
                }
                else if (pData.Statut_Echangeur == E_Valeur_Declaree_Defaut.Valeur_Declaree)
                {
                    if (pData.Echangeur_Eau_Ch_Fumee == E_Oui_Non.Oui)
                    {
                        // With a flue-gas heat exchanger, justified data give 1.1·r - 0.12.
                        // Example: r = 0.9 gives 0.87.
                        m_Rdt_Comp = 1.1 * (pData.Rdt_Comp / 100.0D) - 0.12;
                    }
                    else
                    {
                        m_Rdt_Comp = (pData.Rdt_Comp / 100.0D) * 0.95;
                    }
                }
                else
                {
                    throw new Exception("La valeur de Statut_Echangeur n'est pas correctement saisie !");
                }
                this.m_Pertes = pData.Pertes_40deg * 1.1;
                m_Paux0 = pData.Paux0 * 1.1;
            }
            else if (pData.Statut_Autres_Donnees_Ch == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Par_Defaut)
            {
                if (pData.Statut_Echangeur == E_Valeur_Declaree_Defaut.Valeur_Par_Defaut)
                {
                    this.m_Rdt_Comp = 0.8;
                }
                else if (pData.Statut_Echangeur == E_Valeur_Declaree_Defaut.Valeur_Declaree)
                {
                    if (pData.Echangeur_Eau_Ch_Fumee == E_Oui_Non.Oui)
                    {
                        // The default efficiency depends on the highest downstream pivot plus 5
                        // °C. Example: a maximum of 55 gives 1.1 - 0.003·60 = 0.92.
                        this.m_Rdt_Comp = 1.1 - 0.003 * (m_Val_Theta_Aval.Max() + 5);
                    }
                    else
                    {
                        this.m_Rdt_Comp = 0.8;
                    }
                }
                else
                {
                    throw new Exception("La valeur de Statut_Echangeur n'est pas correctement saisie !");
                }

                // Defaults are interpolated linearly between 20 kW and 400 kW, with Pn_Gen_Ch
                // taken in W and clamped at both ends. Example: 210 kW gives losses of 4600·0.5 +
                // 900 = 3200 and Paux0 = 135 + 30 = 165.
                if (Pn_Gen_Ch <= 20 * 1000.0D)
                {
                    this.m_Pertes = 900;
                    m_Paux0 = 30;

                }
                else if (Pn_Gen_Ch >= 400 * 1000.0D)
                {
                    this.m_Pertes = 5500;
                    m_Paux0 = 300;
                }
                else
                {
                    this.m_Pertes = 4600 * (Pn_Gen_Ch - 20000) / 380000 + 900;
                    m_Paux0 = 270 * (Pn_Gen_Ch - 20000) / 380000 + 30;
                }
            }
            else
            {
                throw new Exception("La valeur prise par Statut_Autres_Donnees est inconnue. Choisir entre 0, 1 ou 2");
            }


        }


        /// <summary>
        /// Initialise
        /// </summary>
        public void Initialise()
        {

            // The burner operating mode must be decoded before the part-load method is chosen.
            Convert_Donnees_Generateur();

            if (Fonctionnement_Bruleur == E_Fonctionnement_Bruleur.Fonctionnement_mode_continu_bruleur_ou_cycles_marche_arret)
            {
                Calcul_Performance_Charge_Non_Nulle_Partielle = Calcul_Performance_Charge_Non_Nulle_Partielle_Mode_Continu;
            }
            else if (Fonctionnement_Bruleur == E_Fonctionnement_Bruleur.Fonctionnement_cycles_marche_arret_bruleur)
            {
                Calcul_Performance_Charge_Non_Nulle_Partielle = Calcul_Performance_Charge_Non_Nulle_Partielle_En_Fonctionnement_Cycle_Marche_Arret;
            }
            else
            {
                throw new NotSupportedException("Ce type de fonctionnement du compresseur n'est pas supporté.");
            }
        }

        #region Calcul Puissance Et Performance à Pleine Charge

        /// <summary>
        /// Calcul Differencie
        /// </summary>
        protected override void Calcul_Differencie(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            // Calcul de la performance à pleine charge.
            Calcul_Performance_Pleine_Charge(aTheta_aval);

            // Calcul de la puissance absorbée à pleine charge
            Calcul_Puissance_Absorbee_Pleine_Charge(aRat_puiDispo);

            //Calcul de la Puissance Auxiliaire à Pleine Charges.
            Calcul_Puissance_Auxiliaire_Pleine_Charge(aRat_puiDispo);

            //Calcul de la Puissance Fournie à Pleine Charges
            Calcul_Puissance_Fournie_Pleine_Charge();

            // Must run last, because it uses m_Pfou_pc and m_Paux_pc, which are computed just
            // above.
            this.Calcul_Performance_Charge_Partielle(aRat_puiDispo);
        }

        /// <summary>
        /// Calculs de la puissance auxiliaire à pleine charge.
        /// </summary>
        protected void Calcul_Puissance_Auxiliaire_Pleine_Charge(double aRat_puiDispo)
        {
            double lCTh_V_av_pc = 1 - m_CTheta_Av;
            double lCTh_V_am_pc = 1 - m_CTheta_Am;
            m_Paux_pc = (lCTh_V_av_pc * lCTh_V_am_pc * Matrice_Puissance_Auxi_Pleine_Charge[m_I_Theta_Av_1 - 1, m_I_Theta_Am_1 - 1]
                            + lCTh_V_av_pc * m_CTheta_Am * Matrice_Puissance_Auxi_Pleine_Charge[m_I_Theta_Av_1 - 1, m_I_Theta_Am_2 - 1]
                            + m_CTheta_Av * lCTh_V_am_pc * Matrice_Puissance_Auxi_Pleine_Charge[m_I_Theta_Av_2 - 1, m_I_Theta_Am_1 - 1]
                            + m_CTheta_Av * m_CTheta_Am * Matrice_Puissance_Auxi_Pleine_Charge[m_I_Theta_Av_2 - 1, m_I_Theta_Am_2 - 1]) * aRat_puiDispo;
        }

        /// <summary>
        /// Puissance Absorbée à Pleine Charge
        /// </summary>
        protected void Calcul_Puissance_Absorbee_Pleine_Charge(double aRat_puiDispo)
        {
            double lCTh_V_av_pc = 1 - m_CTheta_Av;
            double lCTh_V_am_pc = 1 - m_CTheta_Am;
            m_Pgaz_pc = (lCTh_V_av_pc * lCTh_V_am_pc * Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_1 - 1, m_I_Theta_Am_1 - 1]
                        + lCTh_V_av_pc * m_CTheta_Am * Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_1 - 1, m_I_Theta_Am_2 - 1]
                        + m_CTheta_Av * lCTh_V_am_pc * Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_2 - 1, m_I_Theta_Am_1 - 1]
                        + m_CTheta_Av * m_CTheta_Am * Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_2 - 1, m_I_Theta_Am_2 - 1]) * aRat_puiDispo;
        }

        #endregion

        #region Calcul Performance à Charge Partielle

        /// <summary>
        /// Calcul Performance à Charge Partielle
        /// </summary>
        private void Calcul_Performance_Charge_Partielle(double aRat_puiDispo)
        {
            Calcul_Performance_Charge_Non_Nulle_Partielle(aRat_puiDispo);
        }

        /// <summary>
        /// Calcul Puissance Auxiliaire Charge Partielle.
        /// </summary>
        private void Calcul_Puissance_Auxiliaire_Charge_Partielle(double aRat_puiDispo)
        {
            // Auxiliary power rises linearly from Paux0 at LR = 0 to Paux_pc at LR = LRcontmin,
            // and is capped at Paux_pc. Example: Paux0 = 0.03, Paux_pc = 0.1, LR = 0.35 and
            // LRcontmin = 0.7 give 0.065.
            m_Paux = Math.Min(m_Paux_pc, m_Paux0 * aRat_puiDispo + (m_Paux_pc - m_Paux0 * aRat_puiDispo) * m_LR / LRcontmin);
        }

        /// <summary>
        /// Initialisation du calcul des performances à charge partielle nulle
        /// </summary>
        private void Init_Calcul_Performance_Charge_Non_Nulle_Partielle()
        {
            // Delivered power is capped at the full-load capacity. If m_Pfou_pc is 0, LR comes out
            // as NaN, because the division is not guarded.
            m_Pfou_LR = Math.Min(Qreqact, m_Pfou_pc);

            m_LR = m_Pfou_LR / m_Pfou_pc;
            m_LR_cycl = m_LR / LRcontmin;
        }

        /// <summary>
        /// Calcul des performances à charge partielle non nulle en mode continu (issue du argument 14640 de la note de part ape 2645-001/A.5)
        /// </summary>
        private void Calcul_Performance_Charge_Non_Nulle_Partielle_Mode_Continu(double aRat_puiDispo)
        {
            this.Init_Calcul_Performance_Charge_Non_Nulle_Partielle();
            // Three regimes: full load, continuous modulation down to LRcontmin with linear CCP
            // degradation, and on/off cycling below LRcontmin.
            if (m_LR == 1)
            {
                m_Pgaz_LR = m_Pfou_LR / m_GUE_pc;
                m_Pgaz_ma_LR = 0;
            }
            else if (m_LR >= LRcontmin)
            {
                m_Acont = m_GUE_pc * (CCP_LRcontmin - 1) / (1 - LRcontmin);
                // CCP goes from 1 at LR = 1 down to CCP_LRcontmin at LR = LRcontmin. Example:
                // CCP_LRcontmin = 0.9, LRcontmin = 0.7 and LR = 0.85 give 0.95.
                m_CCP_LR = 1 + m_Acont * (1 - m_LR) / m_GUE_pc;
                m_Pgaz_LR = m_Pfou_LR / (m_CCP_LR * m_GUE_pc);
                m_Pgaz_ma_LR = 0;
            }
            else
            {
                m_Pgaz_LRcontmin = m_Pfou_pc * LRcontmin / (m_GUE_pc * CCP_LRcontmin);
                m_Pgaz_LR = m_Pgaz_LRcontmin * m_LR_cycl;
                // The cycle time is shortest when m_LR_cycl = 0.5. At m_LR_cycl = 1 the division
                // is by zero, giving an infinite Tcyc and no start-up loss.
                m_Tcyc = Dfou0 / (m_LR_cycl * (1 - m_LR_cycl));
                m_Pgaz_ma_LR = m_Pgaz_LRcontmin * Deq / m_Tcyc + m_Pertes / m_Rdt_Comp * (1 - m_LR);
            }

            m_Pgaz_cons_LR = m_Pgaz_ma_LR + m_Pgaz_LR;

            // Pgaz_cons_LR is 0 only when Pfou_LR is 0, which gives 0/0.
            m_GUE_LR = m_Pfou_LR / m_Pgaz_cons_LR;

            this.Calcul_Puissance_Auxiliaire_Charge_Partielle(aRat_puiDispo);
        }


        /// <summary>
        /// Calcul des performances à charge partielle non nulle en fonctionnement par cycles marche/arrêt (issue du argument 14639 de la note de part ape 2645-001/A.5)
        /// </summary>
        private void Calcul_Performance_Charge_Non_Nulle_Partielle_En_Fonctionnement_Cycle_Marche_Arret(double aRat_puiDispo)
        {
            this.Init_Calcul_Performance_Charge_Non_Nulle_Partielle();

            m_Pgaz_LRcontmin = m_Pfou_pc * LRcontmin / (m_GUE_pc * CCP_LRcontmin);
            m_Pgaz_LR = m_Pgaz_LRcontmin * m_LR_cycl;

            m_Tcyc = Dfou0 / (m_LR_cycl * (1 - m_LR_cycl));

            // Standby losses are given at a 40 K difference to 60 °C and scaled with the ambient
            // temperature. Example: Theta_amb = 20 gives Pertes·1.
            m_Pertes_amb = m_Pertes * (60 - Theta_amb) / 40;

            m_Pgaz_ma_LR = m_Pgaz_LRcontmin * Deq / m_Tcyc + m_Pertes_amb / m_Rdt_Comp * (1 - m_LR);

            m_Pgaz_cons_LR = m_Pgaz_ma_LR + m_Pgaz_LR;

            m_GUE_LR = m_Pfou_LR / m_Pgaz_cons_LR;

            this.Calcul_Puissance_Auxiliaire_Charge_Partielle(aRat_puiDispo);

        }

        #endregion

        #region ICOMETH_Software Membres

        /// <summary>
        /// Pn Gen Ch
        /// </summary>
        public double Pn_Gen_Ch { get; private set; }

        /// <summary>
        /// Q Cef Ch
        /// </summary>
        public RT2012.Extensions.RT_Consommations_Energies Q_Cef_Ch { get; private set; }

        /// <summary>
        /// Run Ch
        /// </summary>
        public double Run_Ch(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            Q_Cef_Ch.Clear();

            this.Init_Variables();

            //Calcul des données ramenées à une puissance de 1 kW.
            Qreqact = aQreq / pData.Rdim;

            // Zero load, zero available power, or a temperature outside the limits stops the
            // machine. Under Tmax_et_Tmin both limits must be exceeded, while under Tmax_ou_Tmin
            // either one is enough. Only standby auxiliary power remains.
            if (aQreq == 0 || aRat_puiDispo == 0 ||
                (Lim_Theta == E_Lim_T.Limite_sur_Tmax_et_Tmin && Theta_amont < Theta_Min_Am && aTheta_aval > Theta_Max_Av)
                || (Lim_Theta == E_Lim_T.Limite_sur_Tmax_ou_Tmin && (Theta_amont < Theta_Min_Am || aTheta_aval > Theta_Max_Av)))
            //Controle des conditions aux limites pour lesquelles le GAHPGAZ ne fonctionnera pas
            {
                m_LR = 0;
                m_Pgaz_cons_LR = 0;
                m_Pfou_LR = 0;
                m_Paux = m_Paux0 * aRat_puiDispo;
            }
            else
            {
                Calcul_Differencie(aQreq, aTheta_aval, aRat_puiDispo);
            }

            //**********************************************************
            //Calcul des sorties du modele
            //**********************************************************
            Calcul_Final_Donnees_Sortie(aQreq);

            // Gas consumption is reported per kW multiplied by Rdim.
            Q_Cef_Ch[Id_En_Gen] = m_Pgaz_cons_LR * Data.Rdim;

            //Retour de la fonction avec la puissance fournie.
            return Q_fou;
        }

        /// <summary>
        /// Calcul_Final_Donnees_Sortie
        /// </summary>
        protected override void Calcul_Final_Donnees_Sortie(double aQreq)
        {
            // Guards the stopped state, where m_Pfou_pc stays at 0.
            if (m_Pfou_pc == 0)
            {
                Taux_Charge = 0;
            }
            else
            {
                Taux_Charge = m_Pfou_LR / m_Pfou_pc;
            }

            Q_cons = Data.Rdim * (m_Pgaz_cons_LR);
            Q_fou = Data.Rdim * m_Pfou_LR;

            // When the machine is stopped, Q_cons is 0, so the efficiency is set to 0.
            Eta_eff = (Q_cons == 0) ? 0 : Q_fou / Q_cons;

            // Unmet load: Qreqact minus the delivered part, scaled back by Rdim. For example,
            // Qreqact = 1.2 with full-load capacity 1 leaves 0.2·Rdim.
            Qrest = Data.Rdim * (Qreqact - m_Pfou_LR);
            Phi_Rejet = Math.Min(0, Q_cons - Q_fou);

            //Mise a jour des données nécessaire au tableau_de_bord en fin du TimeStep
            Pmax = m_Pfou_pc;
            Waux_Pro = m_Paux;

        }

        /// <summary>
        /// Get Id Fou Generateur
        /// </summary>
        public override RT2012.Extensions.RT_Types_Fonctionnements_Generateur Id_Fou_Gen
        {
            get { return RT2012.Extensions.RT_Types_Fonctionnements_Generateur.Chauffage; }
        }


        #endregion

    }

}
