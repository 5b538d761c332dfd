using System;
using System.Linq;
using RT2012.Extensions;
using RT2012.Extensions.Enums;
using ELTAZA;

namespace BRAROTO_PAC_MG
{
    //T5_PAC_MG_Frigo
    internal class Generateur_Thermo_MG_Refroidissement : Generateur_Thermo_MG_MonoPoste, IMoteur_Service_Refroidissement
    {
        private const double Cpa = 1006; // chaleur massique de l'air humide  
        private const double GUE_util_max_air_air = 1.25; // "valeur basée sur le dire d'expert et spécifiée dans la documenttation en ligne TH-BCE2012";
        private const double LRContMin_Elec_Default = 0.7; //T5_1=0,7 * 0,9 pour corriger les ecarts entre nos courbes testées et les courbes Th-BCE V6b  
        private const double CCP_LRContMin_Elec_Default = 0.9;
        private const double LRContMin_Correction = 0.1; //T5_2
        private const double CcpLRContMin_Correction = 0.9;  // "valeur basée sur le dire d'expert et spécifiée  dans la documentation en ligne TH-BCE2012"    

        protected double m_Tcyc; //Temps de cycle des modes marche-arrêt (i.e. temps de marche + temps d'arrêt d'un cycle) (en heures) pour une température extérieure donnée ou un mode de fonctionnement en continu
        protected double m_Acont; //Paramètre de fonctionnement en mode continu en deçà du taux de charge minimal de régulation de puissance
        protected double m_Pgaz_LRcontmin; //Consommation d'énergie de gaz avec le compresseur fonctionnant à LRContMin (Load Ratio Contact minimum, soit un taux de charge minimal en mode continu)
        protected double m_LR_cycl; //Taux de charge en marche forcée de la pompe à chaleur fonctionnant en mode cyclagemarche - arrêt en dessous duLRcontmin
        protected double m_CCP_LR; //Coefficient défini pour le performances GUE et COP pour les conditions d'un taux de charge LR < de LRcontmin
        protected double m_COP_pc_net;

        public Generateur_Thermo_MG_Refroidissement()
        {
            Q_Cef_Fr = new RT_Consommations_Energies();
        }

        ~Generateur_Thermo_MG_Refroidissement()
        {
            Q_Cef_Fr = null;
        }

        private E_Fonctionnement_Moteur Fonct_Moteur
        {
            get
            {
                return pData.Fonct_Moteur_Fr;
            }
        }

        private double LRcontmin { get; set; }

        private double CCP_LRcontmin { get; set; }

        private double Deq { get; set; }

        private double Dfou0 { get; set; }

        /// <summary>
        /// Convertit les données du générateur en variables utilisables dans les méthodes de calculs
        /// </summary>
        protected override void Convert_Donnees_Generateur()
        {
            m_Id = pData.Index;
            m_Name = pData.Name;
            
            //Valeurs GTC
            Deq = 0.5; // choix pour GTC T5_1
            Dfou0 = 2; // heures
            //Détermination des coefficients de calcul en fonction du choix de performance (pour compresseurs ON/OFF)
            //T5_2_2
            if (Fonct_Moteur == E_Fonctionnement_Moteur.Vitesse_variable)
            {
                // Only variable-speed compressors use declared part-load data. A justified value
                // is penalised by +0.05 on LRcontmin and ×0.9 on the CCP.
                if (pData.Statut_CP_Fr == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Par_Defaut)
                {
                    LRcontmin = 0.4;
                    CCP_LRcontmin = 1.0;
                }
                else if (pData.Statut_CP_Fr == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Justifiee)
                {
                    LRcontmin = pData.LRcontmin_Fr + 0.05;
                    CCP_LRcontmin = pData.CCP_LRcontmin_Fr * CcpLRContMin_Correction;
                }
                else if (pData.Statut_CP_Fr == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Certifiee)
                {
                    LRcontmin = pData.LRcontmin_Fr;
                    CCP_LRcontmin = pData.CCP_LRcontmin_Fr;
                }
                else
                {
                    throw new System.Exception("La valeur prise par Statut_CP_Fr est aberrante. Ce paramètre doit être compris entre 0 et 2");
                }
            }
            else //Compresseurs mono-étagés ou bi-étagés: T5_2_1
            {
                // With LRcontmin = 1, any load below full load is treated as on/off cycling.
                LRcontmin = 1.0;//Valeurs imposees par Th-BCE pour ce type de compresseurs
                CCP_LRcontmin = 1.0;//Valeurs imposees par Th-BCE pour ce type de compresseurs

            }
            pData.Create_Matrices_Pac_Gaz_air_exterieur_air_Fr
               (
                               pData.Name,
                               (int)pData.Statut_Donnee_PC_Fr,
                               (int)pData.Statut_Val_EER_Pivot,
                               pData.Val_Pabs_pivot_Fr,
                               pData.Val_EER_pivot,
                               GUE_util_max_air_air,
                               (int)pData.Statut_Val_Paux_uext_Pivot_Fr,
                               pData.Val_Paux_uext_Pivot_Fr,
                               pData.Pabs_Fr,
                               pData.EER,
                               pData.Paux_uext_Fr,
                               pData.Statut_Fr,
                               // outputs
                               ref m_Val_Theta_Amont,
                               ref m_Val_Theta_Aval,
                               ref m_Matrice_Performances,
                               ref m_Matrice_Puissance_Absorbee_Pleine_Charge,
                               ref m_Matrice_Puissance_Auxi_Pleine_Charge,
                               (int)pData.Theta_Aval_Air_Air_Fr,
                               (int)pData.Theta_Amont_Air_Air_Fr
               );


            //Calcul initialisations
            Pabs_Nom = m_Matrice_Puissance_Absorbee_Pleine_Charge[1, 3];
            // Nominal cooling output is the absorbed power times the performance at the reference
            // matrix cell [1,3]. Pmax takes this value until the first hourly run overwrites it.
            Pn_Gen_Fr = (m_Matrice_Puissance_Absorbee_Pleine_Charge[1, 3]) * (m_Matrice_Performances[1, 3]);
            m_Nb_Theta_Amont = m_Val_Theta_Amont.Length;
            m_Nb_Theta_Aval = m_Val_Theta_Aval.Length;
            Pmax = Pn_Gen_Fr;
            if (pData.Statut_Paux_uint_Fr == RT_Valeur_Declaree_Defaut.Statut_Valeur_Declaree)//T5_3_1
            {
                // Declared values are given in kW and converted to W.
                m_Paux_int = pData.Paux_uint_Fr * 1000;
            }
            else if (pData.Statut_Paux_uint_Fr == RT_Valeur_Declaree_Defaut.Statut_Valeur_Par_Defaut)//T5_3_2
            {
                // The default internal auxiliary power is 6 % of the nominal absorbed power.
                m_Paux_int = 0.06 * Pabs_Nom; //Modification du 08/10/12
            }
            else
            {
                throw new System.Exception("La valeur prise par Statut_Val_Paux_uint est inconnue. Choisir entre 1 ou 2");
            }
            if (pData.Statut_Paux0_Fr == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Certifiee ||
                (pData.Statut_Paux0_Fr == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Justifiee))
            {
                m_Paux0 = pData.Paux0_Fr * 1000;
            }
            else if (pData.Statut_Paux0_Fr == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Par_Defaut)
            {
                m_Paux0 = 120; // ajout 15/06/12
            }
            else
            {
                throw new System.Exception("La valeur prise par Statut_Paux0 est inconnue. Choisir entre 1 ou 2");
            }
        }

        /// <summary>
        /// Must be called before any Run_Fr. It selects the part-load routine from the compressor
        /// mode; any other mode throws.
        /// </summary>
        public void Initialise()
        {
            Convert_Donnees_Generateur();

            if (this.Fonct_Moteur == E_Fonctionnement_Moteur.Vitesse_variable)
            {
                Calcul_Performance_Charge_Non_Nulle_Partielle = Calcul_Performance_Charge_Non_Nulle_Partielle_Mode_Continu;
            }
            else if (this.Fonct_Moteur == E_Fonctionnement_Moteur.Marche_arret)
            {
                Calcul_Performance_Charge_Non_Nulle_Partielle = Calcul_Performance_Charge_Non_Nulle_Partielle_En_Fonctionnement_Cycle_Marche_Arret;
            }
            else
            {
                throw new System.NotSupportedException("Ce type de fonctionnement du compresseur n'est pas supporté.");
            }
        }

        protected override void Calcul_Differencie(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            // Order matters. Full-load performance sets the interpolation indices and weights used
            // by the absorbed and auxiliary powers, and the delivered full-load power must exist
            // before the part-load step.
            Calcul_Performance_Pleine_Charge(aTheta_aval);
            Calcul_Puissance_Absorbee_Pleine_Charge(aRat_puiDispo);
            Calcul_Puissance_Auxiliaire_Pleine_Charge(aRat_puiDispo);
            Calcul_Puissance_Fournie_Pleine_Charge();


            Calcul_Performance_Charge_Partielle(aRat_puiDispo);
        }

        protected void Calcul_Puissance_Auxiliaire_Pleine_Charge(double aRat_puiDispo)
        {
            // Bilinear interpolation between the two bracketing upstream and downstream
            // temperatures of the matrix. Indices are 1-based, hence the -1.
            double lC_Theta_Am_1 = 1 - m_CTheta_Am;//Coefficient de pondération de b1
            double lC_Theta_Av_1 = 1 - m_CTheta_Av;//Coefficient de pondération de a1

            m_Paux_pc = (
                lC_Theta_Av_1 * lC_Theta_Am_1 * (m_Matrice_Puissance_Auxi_Pleine_Charge[m_I_Theta_Av_1 - 1, m_I_Theta_Am_1 - 1])
                + lC_Theta_Av_1 * m_CTheta_Am * (m_Matrice_Puissance_Auxi_Pleine_Charge[m_I_Theta_Av_1 - 1, m_I_Theta_Am_2 - 1])
                + m_CTheta_Av * lC_Theta_Am_1 * (m_Matrice_Puissance_Auxi_Pleine_Charge[m_I_Theta_Av_2 - 1, m_I_Theta_Am_1 - 1])
                + m_CTheta_Av * m_CTheta_Am * (m_Matrice_Puissance_Auxi_Pleine_Charge[m_I_Theta_Av_2 - 1, m_I_Theta_Am_2 - 1])) * aRat_puiDispo;
        }

        protected void Calcul_Puissance_Absorbee_Pleine_Charge(double aRat_puiDispo)
        {
            double lC_Theta_Am_1 = 1 - m_CTheta_Am;//Coefficient de pondération de b1
            double lC_Theta_Av_1 = 1 - m_CTheta_Av;//Coefficient de pondération de a1

            // Full-load gas power, scaled by the fraction of the machine available this step.
            m_Pgaz_pc = (
                lC_Theta_Av_1 * lC_Theta_Am_1 * (m_Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_1 - 1, m_I_Theta_Am_1 - 1])
                + lC_Theta_Av_1 * m_CTheta_Am * (m_Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_1 - 1, m_I_Theta_Am_2 - 1])
                + m_CTheta_Av * lC_Theta_Am_1 * (m_Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_2 - 1, m_I_Theta_Am_1 - 1])
                + m_CTheta_Av * m_CTheta_Am * (m_Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_2 - 1, m_I_Theta_Am_2 - 1])) * aRat_puiDispo;
        }

        private void Calcul_Performance_Charge_Partielle(double aRat_puiDispo)
        {
            Calcul_Performance_Charge_Non_Nulle_Partielle(aRat_puiDispo);
        }

        private delegate void D_Calcul_Performance_Charge_Non_Nulle_Partielle(double aRat_puiDispo);
        private D_Calcul_Performance_Charge_Non_Nulle_Partielle Calcul_Performance_Charge_Non_Nulle_Partielle;

        private void Init_Calcul_Performance_Charge_Non_Nulle_Partielle()
        {
            // Delivery is capped at full-load output, so LR stays within (0, 1]. Callers only
            // reach here with a non-zero demand and non-zero available power.
            m_Pfou_LR = Math.Min(Qreqact, m_Pfou_pc); //Qreq = "Puissance thermique entrante demandée arrivant à la machine
            m_LR = m_Pfou_LR / m_Pfou_pc; //Taux de charge résultant (Offre/besoin)           
            // Load ratio relative to the minimum continuous load. With LRcontmin = 1 (on/off and
            // staged compressors) it equals LR.
            m_LR_cycl = m_LR / LRcontmin;
        }

        private void Calcul_Performance_Charge_Non_Nulle_Partielle_Mode_Continu(double aRat_puiDispo)
        {
            Init_Calcul_Performance_Charge_Non_Nulle_Partielle();

            // Calcul de la consommation de gaz "Pgaz_LR" nécessaire pour fournir la puissance "Pfou_LR" en fonction du taux de charge 
            if (m_LR == 1)
            {
                m_Pgaz_LR = m_Pfou_LR / m_GUE_pc;
                m_Pgaz_ma_LR = 0;
            }
            else
            {
                if (m_LR >= LRcontmin)
                {
                    // Slope of the correction factor between LR = LRcontmin and LR = 1: CCP_LR
                    // equals CCP_LRcontmin at LRcontmin and 1 at full load. If LRcontmin is 1 this
                    // divides by zero, but then LR ≥ LRcontmin only when LR is 1, which the branch
                    // above takes first.
                    m_Acont = m_GUE_pc * (CCP_LRcontmin - 1) / (1 - LRcontmin);

                    // Worked example: GUE_pc 1.2, CCP_LRcontmin 0.9, LRcontmin 0.4 gives Acont =
                    // 1.2 * -0.1 / 0.6 = -0.2; at LR 0.7, CCP_LR = 1 - 0.2 * 0.3 / 1.2 = 0.95.
                    m_CCP_LR = 1 + m_Acont * (1 - m_LR) / m_GUE_pc;
                    m_Pgaz_LR = m_Pfou_LR / (m_CCP_LR * m_GUE_pc);
                    m_Pgaz_ma_LR = 0;
                }
                else
                {
                    // Gas drawn when running continuously at LRcontmin; below that point the
                    // machine cycles and gas use scales linearly with LR_cycl.
                    m_Pgaz_LRcontmin = m_Pfou_pc * LRcontmin / (m_GUE_pc * CCP_LRcontmin);
                    m_Pgaz_LR = m_Pgaz_LRcontmin * m_LR_cycl;//Pertes d'énergie gaz linéaires entre LR= 1, LR = LRcontmin, cycl
                    // T5_4 GTCV6
                    m_Tcyc = Dfou0 / (m_LR_cycl * (1 - m_LR_cycl));
                    m_Pgaz_ma_LR = m_Pgaz_LRcontmin * Deq / m_Tcyc;
                }
            }
            m_Pgaz_cons_LR = m_Pgaz_ma_LR + m_Pgaz_LR;
            m_GUE_LR = m_Pfou_LR / m_Pgaz_cons_LR;

            Calcul_Puissance_Auxiliaire_Charge_Partielle(aRat_puiDispo);
        }

        protected void Calcul_Puissance_Auxiliaire_Charge_Partielle(double aRat_puiDispo)
        {
            // Adds the internal auxiliaries once per call. This relies on
            // Calcul_Puissance_Auxiliaire_Pleine_Charge having reset m_Paux_pc earlier in the same
            // hour.
            m_Paux_pc = m_Paux_pc + m_Paux_int;//Mise à jour des calculs de Paux_pc
            // Auxiliary power rises linearly from Paux0 at LR = 0 to the full-load value at LR =
            // LRcontmin, then stays capped at Paux_pc. Paux_pc must already include Paux_int, so
            // the line above has to run first.
            m_Paux = Math.Min(m_Paux_pc, (m_Paux0 * aRat_puiDispo) + ((m_Paux_pc - m_Paux0 * aRat_puiDispo) * m_LR / LRcontmin));
        }

        private void Calcul_Performance_Charge_Non_Nulle_Partielle_En_Fonctionnement_Cycle_Marche_Arret(double aRat_puiDispo)
        {
            Init_Calcul_Performance_Charge_Non_Nulle_Partielle();

            m_Pgaz_LRcontmin = m_Pfou_pc * LRcontmin / (m_GUE_pc * CCP_LRcontmin);
            m_Pgaz_LR = m_Pgaz_LRcontmin * m_LR_cycl;//Pertes d'énergie gaz linéaires entre LR= 1, LR = LRcontmin, cycl
            // T5_4 GTCV6
            m_Tcyc = Dfou0 / (m_LR_cycl * (1 - m_LR_cycl));
            m_Pgaz_ma_LR = m_Pgaz_LRcontmin * Deq / m_Tcyc;

            m_Pgaz_cons_LR = m_Pgaz_ma_LR + m_Pgaz_LR;
            m_GUE_LR = m_Pfou_LR / m_Pgaz_cons_LR;

            Calcul_Puissance_Auxiliaire_Charge_Partielle(aRat_puiDispo);
        }

        protected override void Calcul_Final_Donnees_Sortie(double aQreq)
        {
            //Données de sortie
            if (m_Pfou_pc == 0)
            {
                Taux_Charge = 0;
            }
            else
            {
                Taux_Charge = m_Pfou_LR / m_Pfou_pc; //Taux de charge résultant (Offre/besoin)
            }
            Q_cons = Data.Rdim * m_Pgaz_cons_LR;
            Q_fou = Data.Rdim * m_Pfou_LR;
            // When demand or available power is zero, Q_cons is 0, so the efficiency is set to 0.
            Eta_eff = (Q_cons == 0.0) ? 0.0 : Q_fou / Q_cons;
            Qrest = Data.Rdim * (Qreqact - m_Pfou_LR);
            // Heat rejected equals gas consumed plus heat extracted from the cooled side.
            Phi_Rejet = Q_cons + Q_fou;
            Pmax = m_Pfou_pc; // Puissance maximale fournie
            Waux_Pro = Data.Rdim * m_Paux;
        }


        public int Id_Refroidi
        {
            get
            {
                return m_Id_Refroidi;
            }
            set
            {
                m_Id_Refroidi = value;
            }
        }
        private int m_Id_Refroidi;



        public override RT_Types_Fonctionnements_Generateur Id_Fou_Gen
        {
            get { return RT_Types_Fonctionnements_Generateur.Froid; }
        }

        public double Pn_Gen_Fr
        {
            get;
            private set;
        }

        public RT_Consommations_Energies Q_Cef_Fr
        {
            get;
            private set;
        }

        public double Run_Fr(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            Q_Cef_Fr.Clear();
            Init_Variables();
            // Demand is made per unit by dividing by Rdim; the outputs are multiplied back by
            // Rdim.
            Qreqact = aQreq / pData.Rdim;

            // With no demand or no available power, only the standby auxiliary Paux0 is charged,
            // scaled by the available fraction, and no gas is used.
            if (aQreq == 0 || aRat_puiDispo == 0)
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
            Calcul_Final_Donnees_Sortie(aQreq);
            // Gas consumption is booked under the generator's own energy type.
            Q_Cef_Fr[Id_En_Gen] = m_Pgaz_cons_LR * Data.Rdim;
            return Q_fou;
        }
    }
}
