using System.Runtime.CompilerServices;

namespace BRAROTO_GenerateurThermodynamiqueGazDoubleService
{
    /// <summary>
    /// Classe Générateur Thermodynamique Gaz MonoPoste
    /// </summary>
    internal abstract class Generateur_Thermo_Gaz_MonoPoste : Moteur_Object_Base, RT2012.Extensions.IMoteur_Generateur_Thermodynamique, RT2012.Extensions.IMoteur_Generateur
    {



        #region Champs - Privés


        protected int m_I_Theta_Am_1;
        protected int m_I_Theta_Am_2;
        protected double m_Theta_Am_1;
        protected double m_Theta_Am_2;
        protected int m_Nb_Theta_Amont;
        protected double m_CTheta_Am;
        protected double m_Theta_Av_1;
        protected double m_Theta_Av_2;
        protected int m_Nb_Theta_Aval;
        protected int m_I_Theta_Av_1;
        protected int m_I_Theta_Av_2;
        protected double m_CTheta_Av;
        protected double m_Pgaz_pc;
        protected double m_Pfou_pc;
        protected double m_Paux_pc;
        protected double m_Pfou_LR;
        protected double m_LR;
        protected double m_Pgaz_cons_LR;
        protected double m_Pgaz_ma_LR;
        protected double m_GUE_LR;
        protected double m_Pgaz_LR;
        protected double m_Paux;
        protected double m_GUE_pc;

        /// <summary>
        /// Temperature à l'amont en °C.
        /// </summary>
        protected double[] m_Val_Theta_Amont;

        /// <summary>
        /// Val Theta Aval
        /// </summary>
        protected double[] m_Val_Theta_Aval;

        /// <summary>
        /// Matrice des performances à pleine charge du générateur.
        /// </summary>
        protected double[,] m_Matrice_Performances;

        /// <summary>
        /// Matrice des puissances a Pleine Charge du générateur(kW).
        /// </summary>
        protected double[,] m_Matrice_Puissance_Absorbee_Pleine_Charge;


        /// <summary>
        /// Matrice des puissances auxiliaires à Pleine Charge du générateur.
        /// </summary>
        protected double[,] m_Matrice_Puissance_Auxi_Pleine_Charge;

        #endregion

        #region Propriétés
        /// <summary>
        /// Get Data
        /// </summary>
        protected BRAROTO_GenerateurThermodynamiqueGazDoubleService_Data pData
        {
            get { return this.Data as BRAROTO_GenerateurThermodynamiqueGazDoubleService_Data; }
        }

        /// <summary>
        /// Puissances thermiques absorbées à pleine charge du générateur
        /// </summary>
        protected double[,] Matrice_Puissance_Absorbee_Pleine_Charge
        {
            get { return m_Matrice_Puissance_Absorbee_Pleine_Charge; }
            set { m_Matrice_Puissance_Absorbee_Pleine_Charge = value; }
        }

        /// <summary>
        /// Performances à pleine charge du générateur
        /// </summary>
        protected double[,] Matrice_Performances
        {
            get { return m_Matrice_Performances; }
            set { m_Matrice_Performances = value; }
        }

        /// <summary>
        /// Puissances auxiliaires à pleine charge du générateur
        /// </summary>
        protected double[,] Matrice_Puissance_Auxi_Pleine_Charge
        {
            get { return m_Matrice_Puissance_Auxi_Pleine_Charge; }
            set { m_Matrice_Puissance_Auxi_Pleine_Charge = value; }
        }

        /// <summary>
        /// Pabs Nom
        /// </summary>
        protected double Pabs_Nom { get; set; }

        /// <summary>
        /// Paux0
        /// </summary>
        protected double m_Paux0 { get; set; }

        /// <summary>
        /// Qreq act
        /// </summary>
        protected double Qreqact { get; set; }

        /// <summary>
        /// Puissance électrique consommée des auxiliaires de régulation du générateur (kW).
        /// </summary>
        protected double Paux
        {
            get { return m_Paux; }
        }

        /// <summary>
        /// Temperature a l'amont
        /// </summary>
        protected double[] Val_Theta_Amont
        {
            get { return m_Val_Theta_Amont; }
            set { m_Val_Theta_Amont = value; }
        }

        /// <summary>
        /// Valeurs pivot de la temperature départ du fluide support thermodynamique en sortie de l'échangeur du générateur (°C)
        /// </summary>
        protected double[] Val_Theta_Aval
        {
            get { return m_Val_Theta_Aval; }
            set { m_Val_Theta_Aval = value; }
        }

        /// <summary>
        /// Max température Aval
        /// </summary>
        protected double Theta_Max_Av { get; set; }

        /// <summary>
        /// Lim_T
        /// </summary>
        protected E_Lim_T Lim_Theta { get; set; }

        /// <summary>
        /// Min Température Amont
        /// </summary>
        protected double Theta_Min_Am { get; set; }

        /// <summary>
        /// Phi Vc Générateur. Les pertes thermiques du cycle thermodynamique. (kW)
        /// </summary>
        public double Phi_Vc_Gen
        {
            get { return Phi_vc; }
        }

        /// <summary>
        /// Energie finale fourni. (ou prélevée sur la source) (kWh)
        /// </summary>
        public double Q_fou { get; protected set; }

        /// <summary>
        /// Efficacité
        /// </summary>
        public double Eta_eff { get; protected set; }

        #endregion

        #region Méthodes


        /// <summary>
        /// init Variables
        /// </summary>
        protected void Init_Variables()
        {
            // Resets the part-load results at the start of each Run_Ch. When the machine is
            // stopped, only some of these fields are rewritten, so without this reset the previous
            // hour's values would carry over.
            Q_cons = 0;
            Phi_vc = 0;
            m_Pfou_LR = 0;
            m_LR = 0;
            m_Pfou_pc = 0;
            m_Pgaz_LR = 0;
            m_Pgaz_cons_LR = 0;
            Qreqact = 0;

        }

        /// <summary>
        /// Initialise le générateur en sortie d'heure.
        /// </summary>
        public void Init_OnNewHour()
        {
            // Clears the hourly outputs. Run_Ch overwrites most of them through
            // Calcul_Final_Donnees_Sortie, but Qprelec and Waux_Am are not recomputed there.
            Q_fou = 0;
            Qrest = 0;
            Waux_Pro = 0;
            Eta_eff = 0;
            Qprelec = 0;
            Taux_Charge = 0;
            Waux_Am = 0;
            m_Paux = 0;


        }

        #region Calcul Puissance Et Performance à Pleine Charge

        /// <summary>
        /// Calculs des performances à pleine charge.
        /// </summary>
        protected void Calcul_Performance_Pleine_Charge(double aTheta_aval)
        {
            // Order matters: the upstream and downstream brackets must exist before the weights
            // are computed, and the weights must exist before the interpolation.
            Calcul_Theta_Amont();
            Calcul_Theta_Aval(aTheta_aval);
            Calcul_Coefficients_interpolation(aTheta_aval);
            Calcul_Performance_Pleine_Charge_Final();
        }

        /// <summary>
        /// Calcul les bornes pour la température Amont.
        /// </summary>
        protected void Calcul_Theta_Amont()
        {
            // Pivot indices are 1-based: 1 is the first table entry and m_Nb_Theta_Amont the last.
            // Every matrix read subtracts 1. Below the table, both indices point at the first
            // pivot, and the bounds are set to (Theta_amont, first pivot), so the interpolation
            // weights resolve to the first column alone.
            if (Theta_amont < Val_Theta_Amont[0])
            {
                m_I_Theta_Am_1 = 1;
                m_I_Theta_Am_2 = 1;
                m_Theta_Am_1 = Theta_amont;
                m_Theta_Am_2 = m_Val_Theta_Amont[0];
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
                // With a single pivot inside the range, Theta_amont equals that pivot. The bounds
                // m_Theta_Am_1/2 are not rewritten here and keep the previous call's values.
                if (m_Nb_Theta_Amont == 1)
                {
                    m_I_Theta_Am_1 = 1;
                    m_I_Theta_Am_2 = 1;
                }
                else
                {
                    // Assumes Val_Theta_Amont is sorted ascending. The first pivot that is greater
                    // than or equal to Theta_amont closes the bracket. Example: pivots {-7, 2, 7}
                    // with Theta_amont = 5 give indices 2 and 3 and bounds 2 and 7.
                    for (int i = 2; i <= m_Nb_Theta_Amont; i++)
                    {
                        if (Theta_amont <= Val_Theta_Amont[i - 1])
                        {
                            m_I_Theta_Am_1 = (int)(i - 1);
                            m_I_Theta_Am_2 = (int)i;
                            m_Theta_Am_1 = Val_Theta_Amont[m_I_Theta_Am_1 - 1];
                            m_Theta_Am_2 = Val_Theta_Amont[m_I_Theta_Am_2 - 1];
                            break;
                        }
                    }
                }
            }

        }

        /// <summary>
        /// Calcul les bornes pour la température Aval.
        /// </summary>
        protected void Calcul_Theta_Aval(double aTheta_aval)
        {
            // Same bracketing as for the upstream side, applied to the downstream pivots. Indices
            // are 1-based, and values outside the table are clamped onto the nearest pivot through
            // equal indices.
            if (aTheta_aval < m_Val_Theta_Aval[0])
            {
                m_I_Theta_Av_1 = 1;
                m_I_Theta_Av_2 = 1;
                m_Theta_Av_1 = aTheta_aval;
                m_Theta_Av_2 = m_Val_Theta_Aval[0];
            }
            else if (aTheta_aval > m_Val_Theta_Aval[m_Nb_Theta_Aval - 1])
            {
                m_I_Theta_Av_1 = (int)m_Nb_Theta_Aval;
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
                    // Requires m_Val_Theta_Aval in ascending order. If that does not hold, no
                    // bracket may be found and the indices from the previous call remain.
                    for (int i = 2; i <= m_Nb_Theta_Aval; i++)
                    {
                        if (aTheta_aval <= m_Val_Theta_Aval[i - 1])
                        {
                            m_I_Theta_Av_1 = (int)(i - 1);
                            m_I_Theta_Av_2 = (int)i;
                            m_Theta_Av_1 = m_Val_Theta_Aval[m_I_Theta_Av_1 - 1];
                            m_Theta_Av_2 = m_Val_Theta_Aval[m_I_Theta_Av_2 - 1];
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Calcul les coefficients d'interpolation.
        /// </summary>
        protected void Calcul_Coefficients_interpolation(double aTheta_aval)
        {

            // Equal bounds, either from a zero-width bracket or from an exact hit on a pivot, give
            // a weight of 0. This avoids a division by zero and selects index 1. Outside the table
            // the bounds differ, so the weight is computed. It comes out as 0 when Theta is below
            // the table and as 1 when it is above, and since both indices are equal either value
            // lands on the edge pivot.
            if (m_Theta_Am_2 == m_Theta_Am_1)
            {
                m_CTheta_Am = 0;
            }
            else
            {
                // Weight in [0,1] inside a bracket. Example: bounds 2 and 7 with Theta_amont = 5
                // give (5-2)/(7-2) = 0.6.
                m_CTheta_Am = (Theta_amont - m_Theta_Am_1) / (m_Theta_Am_2 - m_Theta_Am_1);
            }

            if (m_Theta_Av_2 == m_Theta_Av_1)
            {
                m_CTheta_Av = 0;
            }
            else
            {
                m_CTheta_Av = (aTheta_aval - m_Theta_Av_1) / (m_Theta_Av_2 - m_Theta_Av_1);
            }


        }

        /// <summary>
        /// Calcul la performance à pleine charge finale.
        /// </summary>
        protected void Calcul_Performance_Pleine_Charge_Final()
        {
            // Bilinear interpolation in which rows are downstream indices and columns are upstream
            // indices. Each corner weight is the product of the complementary weights. Example:
            // CTheta_Av = 0.5 and CTheta_Am = 0.6 give weights 0.2, 0.3, 0.2 and 0.3.
            double lCTh_V_av_pc = 1 - m_CTheta_Av;
            double lCTh_V_am_pc = 1 - m_CTheta_Am;
            m_GUE_pc = lCTh_V_av_pc * lCTh_V_am_pc * Matrice_Performances[m_I_Theta_Av_1 - 1, m_I_Theta_Am_1 - 1]
                + lCTh_V_av_pc * m_CTheta_Am * Matrice_Performances[m_I_Theta_Av_1 - 1, m_I_Theta_Am_2 - 1]
                + m_CTheta_Av * lCTh_V_am_pc * Matrice_Performances[m_I_Theta_Av_2 - 1, m_I_Theta_Am_1 - 1]
                + m_CTheta_Av * m_CTheta_Am * Matrice_Performances[m_I_Theta_Av_2 - 1, m_I_Theta_Am_2 - 1];
        }

        /// <summary>
        /// Calcul Puissance fournie à pleine charge.
        /// </summary>
        protected void Calcul_Puissance_Fournie_Pleine_Charge()
        {
            // Both factors must be computed for the current hour before this call. In
            // Calcul_Differencie, m_Pgaz_pc is set by Calcul_Puissance_Absorbee_Pleine_Charge,
            // which runs first.
            m_Pfou_pc = m_Pgaz_pc * m_GUE_pc;
        }


        #endregion


        #region IMoteur_Generateur_Thermodynamique Membres

        /// <summary>
        /// Moteur_ Source_ Amont.
        /// </summary>
        public RT2012.Extensions.IMoteur_Source_Amont Source_Amont { get; set; }

        /// <summary>
        /// Thetaamont en .C
        /// </summary>
        public double Theta_amont { get; set; }

        /// <summary>
        /// Waux Am
        /// </summary>
        public double Waux_Am { get; set; }

        /// <summary>
        /// ICOMETH_ Data_ Generateur.
        /// </summary>
        public RT2012.Extensions.ICOMETH_Data_Generateur Data { get; set; }

        /// <summary>
        /// Theta amb
        /// </summary>
        public double Theta_amb { get; set; }

        /// <summary>
        /// Get Id En_Gen
        /// </summary>
        public RT2012.Extensions.RT_Types_Energies Id_En_Gen
        {
            get { return RT2012.Extensions.RT_Types_Energies.Gaz; }
        }

        /// <summary>
        /// Phi Rejet
        /// </summary>
        public double Phi_Rejet { get; protected set; }

        /// <summary>
        /// Qrest
        /// </summary>
        public double Qrest { get; protected set; }

        /// <summary>
        /// Phi_vc
        /// </summary>
        public double Phi_vc { get; protected set; }

        /// <summary>
        /// Qprelec
        /// </summary>
        public double Qprelec { get; protected set; }

        /// <summary>
        /// Waux pro
        /// </summary>
        public double Waux_Pro { get; protected set; }

        /// <summary>
        /// Pmax
        /// </summary>
        public double Pmax { get; protected set; }

        /// <summary>
        /// Q_cons
        /// </summary>
        public double Q_cons { get; protected set; }

        /// <summary>
        /// Taux charge
        /// </summary>
        public double Taux_Charge { get; protected set; }

        /// <summary>
        /// Calcul Differencie
        /// </summary>
        protected abstract void Calcul_Differencie(double aQreq, double aTheta_aval, double aRat_puiDispo);

        /// <summary>
        /// Calcul Final_Donnees_Sortie
        /// </summary>
        protected abstract void Calcul_Final_Donnees_Sortie(double aQreq);

        /// <summary>
        /// Get Id Fou Generateur
        /// </summary>
        public abstract RT2012.Extensions.RT_Types_Fonctionnements_Generateur Id_Fou_Gen { get; }

        #endregion

        #endregion



    }

}
