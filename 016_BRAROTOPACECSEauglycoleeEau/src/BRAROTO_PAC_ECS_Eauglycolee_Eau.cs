using System;
using System.ComponentModel.Composition;
using CSTB_Data;
using RT2012.Extensions;

namespace BRAROTO_PAC_ECS_Eauglycolee_Eau
{
    /// <summary>
    /// Méthodes de calcul permettant le calcul des consommations d'une pompe à chaleur Eau glycolée-Eau pour la production d'ECS.
    /// Cette méthode de calcul concerne :
    /// - les pompes à chaleur Eau glycolée-Eau de petites puissances (inférieures à 70 kW) ;
    /// - pour la production d'ECS uniquement ;
    /// - avec un ou plusieurs compresseur(s).
    /// </summary>
    [Export(typeof(IMoteur_Generateur_Extension))]
    [ExportMetadata("DataType", "BRAROTO_PAC_ECS_Eauglycolee_Eau.BRAROTO_PAC_ECS_Eauglycolee_Eau_Data")]
    internal class BRAROTO_PAC_ECS_Eauglycolee_Eau : Moteur_Object_Base, IMoteur_Generateur_Extension
    {

        #region Constantes

        //constantes pour 1fr_G5_HYP2
        internal static readonly double Taux_ChEcs_Default = 0.02;
        internal static readonly double Taux_Correction = 1.1;

        //Constantes valeurs par défaut
        private const double Deq_conventionnel = 0.5;
        private const double Cpa = 1006.0; // Chaleur massique de l’air [J/kg/K]

        private const double COP_util_max = 2.8;

        private const double LRContMin_Elec_Default = 0.4;
        private const double CCP_LRContMin_Elec_Default = 1.0;
        private const double LRContMin_Correction = 0.05;
        private const double CcpLRContMin_Correction = 0.9;

        #endregion

        #region Variables protégées de la classe

        protected int m_I_Theta_Am_1;
        protected int m_I_Theta_Am_2;
        private double m_Theta_Am_1;
        private double m_Theta_Am_2;
        private int m_Nb_Theta_Amont;
        protected double m_CTheta_Am;
        private double m_Theta_Av_1;
        private double m_Theta_Av_2;
        private int m_Nb_Theta_Aval;
        protected int m_I_Theta_Av_1;
        protected int m_I_Theta_Av_2;
        protected double m_CTheta_Av;
        protected double m_Pabs_pc;
        protected double m_Pfou_pc;
        protected double m_Pfou_pc_lim;
        protected double m_Pcomp_pc;
        protected double m_Pfou_LR;
        protected double m_LR;
        protected double m_Ccp;
        protected double m_Pcomp_LR;
        protected double m_Pcomp_LRcontmin;
        protected double m_Pcons;
        protected double m_Pcompma;
        protected double m_LR_cycl;
        protected double m_CCP_LRcontmin_net;
        protected double m_COP_LR_net;
        protected double m_Pabs_LR;
        protected double m_COP_pc;
        protected double m_COP_pc_net;
        private double m_Paux;
        private double[] m_Val_Theta_Amont;
        private double[] m_Val_Theta_Aval;
        private double[,] m_Matrice_Performances;
        private double[,] m_Matrice_Puissance_Absorbee_Pleine_Charge;

        private delegate void D_Calcul_Performance_Charge_Non_Nulle_Partielle();
        private D_Calcul_Performance_Charge_Non_Nulle_Partielle Calcul_Performance_Charge_Non_Nulle_Partielle;

        #endregion

        /// <summary>
        /// Constructeur.
        /// </summary>
        public BRAROTO_PAC_ECS_Eauglycolee_Eau()
            : base()
        {
        }

        /// <summary>
        /// Destructeur.
        /// </summary>
        ~BRAROTO_PAC_ECS_Eauglycolee_Eau()
        {
            Q_Cef_Ecs = null;
            Val_Theta_Amont = null;
            Matrice_Performances = null;
            Matrice_Puissance_Absorbee_Pleine_Charge = null;
        }

        private BRAROTO_PAC_ECS_Eauglycolee_Eau_Data pData
        {
            get { return Data as BRAROTO_PAC_ECS_Eauglycolee_Eau_Data; }
        }

        #region Variables privées de la classe
        private double[,] Matrice_Puissance_Absorbee_Pleine_Charge
        {
            get { return m_Matrice_Puissance_Absorbee_Pleine_Charge; }
            set { m_Matrice_Puissance_Absorbee_Pleine_Charge = value; }
        }

        private double[,] Matrice_Performances
        {
            get { return m_Matrice_Performances; }
            set { m_Matrice_Performances = value; }
        }

        private E_Fonctionnement_Compresseur Fonctionnement_Compresseur { get; set; }
        private double LRcontmin { get; set; }
        private double CCP_LRcontmin { get; set; }
        private double Deq { get; set; }
        private double Dfou0 { get; set; }
        private double Taux { get; set; }
        private double Pabs_Nom { get; set; }
        private double Pabs_LR { get; set; }
        private double Pfou_LR { get; set; }
        private double Pfou_pc_brut { get; set; }
        private double Pfou_pc { get; set; }
        private double Qreqact { get; set; }

        #endregion

        #region Propriétés Publique

        public double Paux
        {
            get { return m_Paux; }
        }

        public double[] Val_Theta_Amont
        {
            get { return m_Val_Theta_Amont; }
            set { m_Val_Theta_Amont = value; }
        }


        public double Theta_Max_Av { get; set; }

        public E_Lim_T Lim_Theta { get; set; }


        public double Theta_Min_Am { get; set; }

        /// <summary>
        /// Chaleur émise par le générateur (Wh)
        /// </summary>
        public double Phi_Vc_Gen
        {
            get { return Phi_vc; }
        }

        #endregion

        #region Méthodes privées de la classe

        /// <summary>
        /// Convertit les données d'entrée présentes dans le XMLPour les transformer en variables utilisée dans les méthodes de calcul.
        /// </summary>
        private void Convert_Donnees_Generateur()
        {
            m_Id = pData.Index;
            m_Name = pData.Name;
            Theta_Max_Av = pData.Theta_Max_Av;
            Theta_Min_Am = pData.Theta_Min_Am;
            Lim_Theta = pData.Lim_Theta;
            Deq = Deq_conventionnel;
            Dfou0 = 26.0;
            // LRcontmin and CCP_LRcontmin are only set in continuous mode. They are read only by
            // the continuous-mode calculation chosen in Initialise.
            if (pData.Fonctionnement_Compresseur == E_Fonctionnement_Compresseur.Fonctionnement_mode_continu_compresseur)
            {
                if (pData.Statut_Fonctionnement_Continu == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Par_Defaut)
                {
                    LRcontmin = LRContMin_Elec_Default;
                    CCP_LRcontmin = CCP_LRContMin_Elec_Default;
                }
                else if (pData.Statut_Fonctionnement_Continu == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Justifiee)
                {
                    // A justified value is made less favourable: LRcontmin is raised by 0.05 and
                    // CCP_LRcontmin is scaled by 0.9. For example 0.30 and 1.00 become 0.35 and
                    // 0.90.
                    LRcontmin = pData.LRcontmin + LRContMin_Correction;
                    CCP_LRcontmin = pData.CCP_LRcontmin * CcpLRContMin_Correction;
                }
                else if (pData.Statut_Fonctionnement_Continu == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Certifiee)
                {
                    LRcontmin = pData.LRcontmin;
                    CCP_LRcontmin = pData.CCP_LRcontmin;
                }
                else
                {
                    throw new Exception("La valeur prise par Statut_Fonctionnement_Continu est inconnue. Choisir entre 0, 1 ou 2");
                }
            }

            if (pData.Statut_Taux == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Par_Defaut)
            {
                Taux = Taux_ChEcs_Default;
            }
            else if (pData.Statut_Taux == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Justifiee)
            {
                // A justified rate is raised by 10 percent. For example 0.03 becomes 0.033.
                Taux = pData.Taux * Taux_Correction;
            }
            else if (pData.Statut_Taux == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Certifiee)
            {
                Taux = pData.Taux;
            }
            else
            {
                throw new Exception("La valeur prise par Statut_Taux est inconnue. Choisir entre 0, 1 ou 2");
            }

            // When the part-load mode is left at its default, on/off cycling is used whatever
            // compressor mode the data declares.
            if (pData.Statut_Fonct_Part == E_Valeur_Declaree_Defaut.Valeur_Par_Defaut)
            {
                Fonctionnement_Compresseur = E_Fonctionnement_Compresseur.Fonctionnement_cycle_marche_arret_compresseur;
            }
            else
            {
                Fonctionnement_Compresseur = pData.Fonctionnement_Compresseur;
            }
            Outils_Prepro_Generateur.Create_Matrices_Pac_eau_glycolee_eau_Ecs(pData.Name,
                                        (int)pData.Statut_Donnee, (int)pData.Statut_Val_Pivot, pData.Val_Pabs, pData.Val_Cop, 
                                        COP_util_max, pData.Pabs, pData.Performance, pData.COR, out m_Val_Theta_Amont, out m_Val_Theta_Aval,
                                        out m_Matrice_Performances, out m_Matrice_Puissance_Absorbee_Pleine_Charge);
            m_Nb_Theta_Amont = m_Val_Theta_Amont.Length;
            m_Nb_Theta_Aval = m_Val_Theta_Aval.Length;
            // Matrix index [4, 1] is the fifth downstream row and second upstream column, so the
            // rated point, Pn_Gen_Ecs and Paux all assume the tables have at least five rows and
            // two columns.
            Pabs_Nom = Matrice_Puissance_Absorbee_Pleine_Charge[4, 1];
            Pn_Gen_Ecs = Matrice_Puissance_Absorbee_Pleine_Charge[4, 1] * Matrice_Performances[4, 1];
            Pmax = Pn_Gen_Ecs;

            // Paux is a fixed share of nominal absorbed power. With Taux 0.02 and Pabs_Nom 3000 W,
            // Paux is 60 W, drawn every hour even when no load is served.
            m_Paux = Taux * Pabs_Nom;
        }

        /// <summary>
        /// Calcuale les différents points de fonctionnement de la pac
        /// </summary>
        /// <param name="aQreq"></param>
        /// <param name="aTheta_aval"></param>
        protected void Calcul_Differencie(double aQreq, double aTheta_aval)
        {
            // Qreqact is the hourly demand divided by Rdim. Every output is multiplied back by
            // Rdim, so all intermediate powers are per unit of Rdim.
            Qreqact = aQreq / Data.Rdim;

            // Order matters here. The bracket indices and interpolation coefficients set while
            // computing the COP are reused for absorbed power, and both are needed before
            // delivered power and part load can be computed.
            Calcul_Performance_Pleine_Charge(aTheta_aval);
            Calcul_Puissance_Absorbee_Pleine_Charge();
            Calcul_Puissance_Fournie_Pleine_Charge(aTheta_aval);
            Calcul_Performance_Charge_Partielle();
            Calcul_Rejet();
        }

        /// <summary>
        /// Calcul la température d'amont, la température d'aval, les coefficient d'interpolation et termine par lecalcul des performances à pleine puissance.
        /// </summary>
        /// <param name="aTheta_aval"></param>
        private void Calcul_Performance_Pleine_Charge(double aTheta_aval)
        {
            Calcul_Theta_Amont();
            Calcul_Theta_Aval(aTheta_aval);
            Calcul_Coefficients_interpolation(aTheta_aval);
            Calcul_Performance_Pleine_Charge_Final();
        }

        /// <summary>
        /// Calcul du la température d'amont
        /// </summary>
        private void Calcul_Theta_Amont()
        {
            // Below the first table point, both indices pin to the first column, and the
            // coefficient then weights one table value twice. The table value is held flat rather
            // than extrapolated.
            if (Theta_amont < Val_Theta_Amont[0])
            {
                m_I_Theta_Am_1 = 1;
                m_I_Theta_Am_2 = 1;
                m_Theta_Am_1 = Theta_amont;
                m_Theta_Am_2 = Val_Theta_Amont[0];
            }
            else if (Theta_amont > Val_Theta_Amont[m_Nb_Theta_Amont - 1])
            {
                m_I_Theta_Am_1 = m_Nb_Theta_Amont;
                m_I_Theta_Am_2 = m_Nb_Theta_Amont;
                m_Theta_Am_1 = Val_Theta_Amont[m_Nb_Theta_Amont - 1];
                m_Theta_Am_2 = Theta_amont;
            }
            else
            {
                // With a single table point and the temperature on it, the bracket temperatures
                // are left from the previous call. The coefficient is multiplied by equal table
                // entries, so the result is unchanged.
                if (m_Nb_Theta_Amont == 1)
                {
                    m_I_Theta_Am_1 = 1;
                    m_I_Theta_Am_2 = 1;
                }
                else
                {
                    // Indices are one-based, and the array is read at i - 1. The loop takes the
                    // first point at or above the temperature, so the table must be in ascending
                    // order.
                    for (int i = 2; i <= m_Nb_Theta_Amont; i++)
                    {
                        if (Theta_amont <= Val_Theta_Amont[i - 1])
                        {
                            m_I_Theta_Am_1 = i - 1;
                            m_I_Theta_Am_2 = i;
                            m_Theta_Am_1 = Val_Theta_Amont[m_I_Theta_Am_1 - 1];
                            m_Theta_Am_2 = Val_Theta_Amont[m_I_Theta_Am_2 - 1];
                            break;
                        }
                    }
                }
            }

        }

        /// <summary>
        /// Calcul de la température d'aval
        /// </summary>
        /// <param name="aTheta_aval"></param>
        private void Calcul_Theta_Aval(double aTheta_aval)
        {
            // The downstream bracket follows the same rules as the upstream one. Values outside
            // the table are clamped to the nearest edge row.
            if (aTheta_aval < m_Val_Theta_Aval[0])
            {
                m_I_Theta_Av_1 = 1;
                m_I_Theta_Av_2 = 1;
                m_Theta_Av_1 = aTheta_aval;
                m_Theta_Av_2 = m_Val_Theta_Aval[0];
            }
            else if (aTheta_aval > m_Val_Theta_Aval[m_Nb_Theta_Aval - 1])
            {
                m_I_Theta_Av_1 = m_Nb_Theta_Aval;
                m_I_Theta_Av_2 = m_Nb_Theta_Aval;
                m_Theta_Av_1 = m_Val_Theta_Aval[m_Nb_Theta_Aval - 1];
                m_Theta_Av_2 = aTheta_aval;
            }
            else
            {
                if (m_Nb_Theta_Aval == 1)
                {
                    m_I_Theta_Av_1 = 1;
                    m_I_Theta_Av_2 = 1;
                }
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
        }

        /// <summary>
        /// Calcul des coefficients d'interpolation en amont et en aval.
        /// </summary>
        /// <param name="aTheta_aval"></param>
        private void Calcul_Coefficients_interpolation(double aTheta_aval)
        {
            // Equal bracket temperatures would divide by zero. A zero coefficient makes the
            // interpolation use the first index only.
            if (m_Theta_Am_2 == m_Theta_Am_1)
            {
                m_CTheta_Am = 0.0;
            }
            else
            {
                // Example: upstream 0 °C between -1.5 and 3.5 gives a coefficient of 1.5 / 5 =
                // 0.3.
                m_CTheta_Am = (Theta_amont - m_Theta_Am_1) / (m_Theta_Am_2 - m_Theta_Am_1);
            }

            if (m_Theta_Av_2 == m_Theta_Av_1)
            {
                m_CTheta_Av = 0.0;
            }
            else
            {
                m_CTheta_Av = (aTheta_aval - m_Theta_Av_1) / (m_Theta_Av_2 - m_Theta_Av_1);
            }
        }

        /// <summary>
        /// Calcul de la Performance à pleine puissance
        /// </summary>
        private void Calcul_Performance_Pleine_Charge_Final()
        {
            // Bilinear interpolation across the four surrounding table cells. The four weights
            // always sum to 1.
            double C11 = 1.0 - m_CTheta_Av;
            double C22 = 1.0 - m_CTheta_Am;
            m_COP_pc = C11 * C22 * Matrice_Performances[m_I_Theta_Av_1 - 1, m_I_Theta_Am_1 - 1] +
                       C11 * m_CTheta_Am * Matrice_Performances[m_I_Theta_Av_1 - 1, m_I_Theta_Am_2 - 1] +
                       m_CTheta_Av * C22 * Matrice_Performances[m_I_Theta_Av_2 - 1, m_I_Theta_Am_1 - 1] +
                       m_CTheta_Av * m_CTheta_Am * Matrice_Performances[m_I_Theta_Av_2 - 1, m_I_Theta_Am_2 - 1];
        }

        /// <summary>
        /// Calcul de la puissance absorbée
        /// </summary>
        private void Calcul_Puissance_Absorbee_Pleine_Charge()
        {
            double C11 = 1.0 - m_CTheta_Av;
            double C22 = 1.0 - m_CTheta_Am;
            m_Pabs_pc = C11 * C22 * Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_1 - 1, m_I_Theta_Am_1 - 1] +
                        C11 * m_CTheta_Am * Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_1 - 1, m_I_Theta_Am_2 - 1] +
                        m_CTheta_Av * C22 * Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_2 - 1, m_I_Theta_Am_1 - 1] +
                        m_CTheta_Av * m_CTheta_Am * Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_2 - 1, m_I_Theta_Am_2 - 1];

        }

        /// <summary>
        /// Calcul de la puissance fournie à pleine puissance
        /// </summary>
        /// <param name="aTheta_aval"></param>
        private void Calcul_Puissance_Fournie_Pleine_Charge(double aTheta_aval)
        {
            m_Pfou_pc = m_Pabs_pc * m_COP_pc;
            // In "or" mode, either limit stops the pump. In "and" mode, both limits must be
            // exceeded together. With no limit, nothing is changed.
            if (Lim_Theta == E_Lim_T.Limite_sur_Tmax_ou_Tmin)
            {
                if ((Theta_amont < Theta_Min_Am) || (aTheta_aval > Theta_Max_Av)) m_Pfou_pc = 0;
            }
            else if (Lim_Theta == E_Lim_T.Limite_sur_Tmax_et_Tmin)
            {
                if ((Theta_amont < Theta_Min_Am) && (aTheta_aval > Theta_Max_Av)) m_Pfou_pc = 0;
            }
        }

        /// <summary>
        /// Calcul de la performance à charge partielle
        /// </summary>
        private void Calcul_Performance_Charge_Partielle()
        {
            // Zero capacity or zero demand skips the part-load formulas, which would otherwise
            // divide by m_Pfou_pc. Only Paux is then consumed.
            if (m_Pfou_pc != 0 && Qreqact != 0)
            {
                Calcul_Performance_Charge_Non_Nulle_Partielle();
            }
            else
            {
                Calcul_Performance_Charge_Nulle();
            }
        }

        private void Calcul_Performance_Charge_Nulle()
        {
            m_Pabs_LR = m_Paux;
        }

        /// <summary>
        /// Copie des valeurs entre les deux calcul suivant les différents modes de fonctionnement possible du compresseur(nombre de pallier et fonctionnement)
        /// </summary>
        private void Init_Calcul_Performance_Charge_Non_Nulle_Partielle()
        {
            // The compressor's share excludes the auxiliaries, because the part-load formulas
            // scale only compressor power.
            m_Pcomp_pc = m_Pabs_pc - m_Paux;
            // Delivery is capped at full-load capacity, so m_LR stays in (0, 1]. Any unmet demand
            // becomes Qrest.
            m_Pfou_LR = Math.Min(Qreqact, m_Pfou_pc);
            m_LR = m_Pfou_LR / m_Pfou_pc;
        }

        /// <summary>
        /// Calcul de la performance en charge partielle en mode continu
        /// </summary>
        private void Calcul_Performance_Charge_Non_Nulle_Partielle_Mode_Continu()
        {
            Init_Calcul_Performance_Charge_Non_Nulle_Partielle();
            // Ratio of the load to the minimum continuous load. It is used only below LRcontmin,
            // where it lies in (0, 1).
            m_LR_cycl = m_LR / LRcontmin;

            m_COP_pc_net = m_Pfou_pc / m_Pcomp_pc;
            // Corrects the rated CCP to exclude auxiliary power. Example: LRcontmin 0.4, Pcomp_pc
            // 2940, Pabs_pc 3000, CCP 1, Paux 60 gives 1176 / (1200 - 60) ≈ 1.032.
            m_CCP_LRcontmin_net = (LRcontmin * m_Pcomp_pc * CCP_LRcontmin) /
                                  ((LRcontmin * m_Pabs_pc) - (CCP_LRcontmin * m_Paux));

            if (m_LR >= LRcontmin)
            {
                if (LRcontmin < 1.0)
                {
                    // Net COP moves linearly from CCP_net times COP_pc_net at LRcontmin to
                    // COP_pc_net at full load. The division is guarded by LRcontmin < 1.
                    m_COP_LR_net = m_COP_pc_net * (1.0 + (m_CCP_LRcontmin_net - 1.0) * ((1.0 - m_LR) / (1.0 - LRcontmin)));
                }
                else
                {
                    m_COP_LR_net = m_COP_pc_net * m_CCP_LRcontmin_net;
                }
                m_Pcomp_LR = m_Pfou_LR / m_COP_LR_net;
                m_Pcompma = 0.0;
            }
            else
            {
                // Below LRcontmin the compressor cycles at its minimum continuous point. Power is
                // scaled by LR / LRcontmin, and a cycling loss peaks at m_LR_cycl = 0.5.
                m_Pcomp_LRcontmin = (m_Pfou_pc * LRcontmin) / (m_COP_pc_net * m_CCP_LRcontmin_net);
                m_Pcomp_LR = m_Pcomp_LRcontmin * (1.0 - ((LRcontmin - m_LR) / LRcontmin));
                m_Pcompma = (m_Pcomp_LRcontmin * Deq * m_LR_cycl * (1.0 - m_LR_cycl)) / Dfou0;
            }
            m_Pabs_LR = m_Pcomp_LR + m_Paux + m_Pcompma;
        }

        /// <summary>
        /// Calcul de la performance en charge partielle en cycle marche arret
        /// </summary>
        private void Calcul_Performance_Charge_Non_Nulle_Partielle_En_Fonctionnement_Cycle_Marche_Arret()
        {
            Init_Calcul_Performance_Charge_Non_Nulle_Partielle();
            m_Pcomp_LR = m_Pcomp_pc * m_LR;
            // On/off cycling loss is Deq * LR * (1 - LR) / Dfou0 of compressor power. Example:
            // with LR 0.5 that is 0.5 * 0.25 / 26 ≈ 0.48 percent.
            m_Pcompma = (m_Pcomp_pc * Deq * m_LR * (1.0 - m_LR)) / Dfou0;
            m_Pabs_LR = m_Pcomp_LR + m_Paux + m_Pcompma;
        }

        /// <summary>
        /// Calcul du rejet
        /// </summary>
        private void Calcul_Rejet()
        {
            // Math.Min with 0 keeps the result at zero or below.
            Phi_Rejet = Math.Min(0.0, ((m_Pcomp_LR + m_Pcompma - m_Pfou_LR) * Data.Rdim));
        }

        /// <summary>
        /// calcul du taux de fonctionnement en ECS
        /// </summary>
        private void Calcul_Rat_Fonct_ECS()
        {
            Rat_Fonct_ECS = Pmax == 0.0 ? 0.0 : Q_fou / (Data.Rdim * Pmax);
        }

        /// <summary>
        /// Calcul des valeurs finales en sortie de la pac
        /// </summary>
        /// <param name="aQreq"></param>
        private void Calcul_Final_Donnees_Sortie(double aQreq)
        {
            // A stopped or out-of-limit pump reports zero load rather than dividing by zero.
            if (m_Pfou_pc == 0.0)
            {
                Taux_Charge = 0.0;
            }
            else
            {
                Taux_Charge = m_Pfou_LR / m_Pfou_pc;
            }

            // Pmax is overwritten every hour with the current full-load capacity, so Rat_Fonct_ECS
            // is relative to the hour's capacity, not to the rated Pn_Gen_Ecs.
            Pmax = m_Pfou_pc;
            Q_cons = Data.Rdim * m_Pabs_LR;
            Q_fou = Data.Rdim * m_Pfou_LR;

            // When nothing is delivered, Q_cons still holds Paux * Rdim, so Eta_eff is 0 unless
            // Rdim or Paux is zero.
            Eta_eff = Q_fou / Q_cons;
            Qrest = Data.Rdim * (Qreqact - m_Pfou_LR);
            // m_Pfou_LR is never above Qreqact, so a negative value can only come from a negative
            // demand.
            if (Qrest < 0)
            {
                throw new Exception("Un report d'énergie ne peut pas être négatif.");
            }
            Calcul_Rat_Fonct_ECS();
        }

        #endregion

        #region Implémentation de l'interface IMoteur_Generateur_Extension

        /// <summary>
        /// Structure de donnée associé à la méthode de calcul
        /// </summary>
        public ICOMETH_Data_Generateur Data { get; set; }

        /// <summary>
        /// Température de l'air intérieur (°C)
        /// </summary>
        public double Theta_amb { get; set; }
        public IMoteur_Source_Amont Source_Amont { get; set; }

        /// <summary>
        /// Température d’air extérieur (°C).
        /// </summary>
        public double Theta_amont { get; set; }

        /// <summary>
        /// Puissance électrique aux auxiliaires situés côté amont (W).
        /// </summary>
        public double Waux_Am { get; set; }


        /// <summary>
        /// Si Vrai : moteur de calcul en mode ECS seul
        /// </summary>
        public int IdEcs_Seul { get; set; }

        /// <summary>
        /// Id de l'énergie utilisée par le générateur
        /// </summary>
        public RT_Types_Energies Id_En_Gen
        {
            get { return RT_Types_Energies.EC; }
        }

        /// <summary>
        /// Puissance abandonnée du fait de la limite en puissance du générateur
        /// </summary>
        public double Phi_Rejet { get; set; }

        /// <summary>
        /// Id du fonctionnement par défaut du générateur
        /// </summary>
        public RT_Types_Fonctionnements_Generateur Id_Fou_Gen
        {
            get { return RT_Types_Fonctionnements_Generateur.Intermittent; }
        }

        #endregion

        #region Implémentation de l'interface IMoteur_Generateur_Thermodynamique

        /// <summary>
        /// Quantité d'ECS non délivré par le générateur et reportée au pas de temps suivant
        /// </summary>
        public double Qrest { get; private set; }

        /// <summary>
        /// Chaleur émise par le générateur (Wh)
        /// </summary>
        public double Phi_vc { get; private set; }

        /// <summary>
        /// Quantité d'ECS à produire avant que le générateur n'actualise la quantité effectivement produite
        /// </summary>
        public double Qprelec { get; private set; }

        /// <summary>
        /// Puissance calorifique maximale fournie au générateur (W)
        /// </summary>
        public double Waux_Pro { get; private set; }

        /// <summary>
        /// Puissance calorifique maximale disponible en sortie du générateur (W)
        /// </summary>
        public double Pmax { get; private set; }

        /// <summary>
        /// Énergie consommée par le générateur (Wh)
        /// </summary>
        public double Q_cons { get; private set; }

        /// <summary>
        /// Taux Charge du générateur
        /// </summary>
        public double Taux_Charge { get; private set; }


        #endregion

        #region Implémentation de l'interface IMoteur_Generateur

        /// <summary>
        /// Ratio Energie fournie sur Puissance Max du moteur ECS seul
        /// </summary>
        public double R_fonctecs
        {
            get { return Rat_Fonct_ECS; }
        }


        /// <summary>
        /// Puissance nominale du générateur - Pour l'ECS (W)
        /// </summary>
        public double Pn_Gen_Ecs { get; private set; }

        #endregion

        #region Implémentation de l'interface IMoteur_Service_ECS
        /// <summary>
        /// Energie consommée par le service ECS (Wh)
        /// </summary>
        public RT_Consommations_Energies Q_Cef_Ecs { get; private set; }

        /// <summary>
        /// Quantité d’ECS produite par le moteur ECS seul pour la période considérée (Wh)
        /// </summary>
        public double Q_fou { get; private set; }

        /// <summary>
        /// Efficacité réelle du système ECS (Wh)
        /// </summary>
        public double Eta_eff { get; private set; }

        /// <summary>
        /// Rapport EFourni/PMax
        /// </summary>
        public double Rat_Fonct_ECS { get; private set; }

        /// <summary>
        /// Is executed before any other method when Calcul Th-BCE is launched.
        /// 
        /// </summary>
        public void Initialise()
        {
            Convert_Donnees_Generateur();
            Q_Cef_Ecs = new RT_Consommations_Energies();
            // The part-load method is bound once here. Run_Ecs calls it through the delegate, so
            // Initialise must run before Run_Ecs.
            if (Fonctionnement_Compresseur == E_Fonctionnement_Compresseur.Fonctionnement_mode_continu_compresseur)
            {
                Calcul_Performance_Charge_Non_Nulle_Partielle = Calcul_Performance_Charge_Non_Nulle_Partielle_Mode_Continu;
            }
            else if (Fonctionnement_Compresseur == E_Fonctionnement_Compresseur.Fonctionnement_cycle_marche_arret_compresseur)
            {
                Calcul_Performance_Charge_Non_Nulle_Partielle = Calcul_Performance_Charge_Non_Nulle_Partielle_En_Fonctionnement_Cycle_Marche_Arret;
            }
            else
            {
                throw new NotSupportedException("Ce type de fonctionnement du compresseur n'est pas supporté.");
            }
        }

        /// <summary>
        /// Is executed after all data has been send to the method,
        /// i.e. at the end of Calcul Th-BCE method.
        /// </summary>
        public void Termine(Object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Is executed before the first sending of data by Calcul Th-BCE at day.
        /// </summary>
        public void Init_Variables()
        {
            Q_cons = 0.0;
            Phi_vc = 0.0;
            m_Pcomp_pc = 0.0;
            m_Pfou_LR = 0.0;
            m_LR = 0.0;
            m_Pfou_pc = 0.0;
            m_Pabs_LR = 0.0;
            Qreqact = 0.0;
        }

        /// <summary>
        /// Is executed before the first sending of data by Calcul Th-BCE, for each new hour.
        /// </summary>
        public void Init_OnNewHour(Object sender, EventArgs e)
        {
            Q_fou = 0.0;
            Qrest = 0.0;
            Rat_Fonct_ECS = 0.0;
            Waux_Pro = 0.0;
            Eta_eff = 0.0;
            Qprelec = 0.0;
            Taux_Charge = 0.0;
            Waux_Am = 0.0;
        }

        /// <summary>
        /// Retourne Q_fou, moteur de calcul pour l'ECS
        /// </summary>
        /// <param name="aQreq"></param>
        /// <param name="aTheta_aval"></param>
        /// <param name="aRat_puiDispo"></param>
        /// <returns></returns>
        public double Run_Ecs(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            // Per-call state is reset before the calculation, so nothing carries over between
            // hours except configuration and matrices.
            Q_Cef_Ecs.Clear();
            Init_Variables();
            Calcul_Differencie(aQreq, aTheta_aval);
            Calcul_Final_Donnees_Sortie(aQreq);
            // Consumption is booked under Id_En_Gen, which is always the EC energy type.
            Q_Cef_Ecs[Id_En_Gen] = m_Pabs_LR * Data.Rdim;
            return Q_fou;
        }


        #endregion
    }
}
