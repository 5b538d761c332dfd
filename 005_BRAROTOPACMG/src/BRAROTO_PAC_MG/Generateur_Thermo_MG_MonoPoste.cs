/*
 * Provides the full-load part of a gas heat pump calculation for derived generators. It locates
 * the upstream and downstream temperatures on the table axes, computes bilinear weights,
 * interpolates the performance matrix, and turns interpolated gas power into delivered power.
 * Derived classes fill the axes and matrices in Convert_Donnees_Generateur, compute m_Pgaz_pc, and
 * implement Calcul_Differencie and Calcul_Final_Donnees_Sortie. The 1-based index fields and the
 * weight fields are shared with the derived interpolation code. Init_Variables clears per-step
 * intermediates and Init_OnNewHour clears the hourly outputs.
 */
using RT2012.Extensions;

namespace BRAROTO_PAC_MG
{
    abstract class Generateur_Thermo_MG_MonoPoste : Moteur_Object_Base, IMoteur_Generateur_Thermodynamique
    {

        #region Variables_internes

        #region variables_de_calcul_de_la_temperature_amont
        /// <summary>
        /// 1-based indices of the two bracketing nodes on the upstream axis; both are equal when
        /// the temperature is clamped to an end of the axis.
        /// </summary>
        protected int m_I_Theta_Am_1, m_I_Theta_Am_2;
        protected double m_Theta_Am_1, m_Theta_Am_2;
        protected int m_Nb_Theta_Amont;
        /// <summary>
        /// Weight of the second upstream node in the bilinear formulas; the first node gets 1 minus
        /// this value.
        /// </summary>
        protected double m_CTheta_Am;
        #endregion variables_de_calcul_de_la_temperature_amont

        #region variables_de_calcul_de_la_temperature_aval

        protected double m_Theta_Av_1, m_Theta_Av_2;
        protected int m_Nb_Theta_Aval, m_I_Theta_Av_1, m_I_Theta_Av_2;
        protected double m_CTheta_Av;
        #endregion variables_de_calcul_de_la_temperature_aval

        /// <summary>
        /// Full-load per-unit powers: absorbed gas, delivered, auxiliary and internal auxiliary;
        /// m_Pfou_pc equals m_Pgaz_pc × m_GUE_pc.
        /// </summary>
        protected double m_Pgaz_pc, m_Pfou_pc, m_Paux_pc, m_Paux_int;
        /// <summary>
        /// Part-load results for the current step; Init_Variables zeroes most of them before each
        /// step.
        /// </summary>
        protected double m_Pfou_LR, m_LR, m_Pgaz_cons_LR, m_Pgaz_ma_LR, m_Pgaz_LR;
        protected double m_GUE_LR;

        protected double m_Paux;
        protected double m_Pth_ecs;

        protected double m_GUE_pc;
        #endregion Variables_internes

        protected double[] m_Val_Theta_Amont, m_Val_Theta_Aval;
        /// <summary>
        /// Indexed [downstream node, upstream node] from 0, which is why every read subtracts 1
        /// from the 1-based index fields.
        /// </summary>
        protected double[,] m_Matrice_Performances;
        protected double[,] m_Matrice_Puissance_Absorbee_Pleine_Charge;
        protected double[,] m_Matrice_Puissance_Auxi_Pleine_Charge;

        /// <summary>
        /// Data cast to the concrete data type; with as, any other type yields null, and the next
        /// member access then throws.
        /// </summary>
        protected BRAROTO_PAC_MG_Sans_ECS_Data pData
        {
            get { return Data as BRAROTO_PAC_MG_Sans_ECS_Data; }
        }

        protected double[,] Matrice_Puissance_Absorbee_Pleine_Charge
        {
            get { return m_Matrice_Puissance_Absorbee_Pleine_Charge; }
            set { m_Matrice_Puissance_Absorbee_Pleine_Charge = value; }
        }

        protected double[,] Matrice_Performances
        {
            get { return m_Matrice_Performances; }
            set { m_Matrice_Performances = value; }
        }

        protected double[,] Matrice_Puissance_Auxi_Pleine_Charge
        {
            get { return m_Matrice_Puissance_Auxi_Pleine_Charge; }
            set { m_Matrice_Puissance_Auxi_Pleine_Charge = value; }
        }
       
        /// <summary>
        /// Clears the hourly outputs; m_Paux is reset here, while Init_Variables leaves it alone.
        /// </summary>
        public void Init_OnNewHour()
        {
            Q_fou = 0.0;
            Qrest = 0.0;
            Waux_Pro = 0.0;
            Eta_eff= 0.0;
            Qprelec = 0.0;
            Taux_Charge = 0.0;
            Waux_Am = 0.0;
            m_Paux = 0.0;
        }

        protected double Pabs_Nom { get; set;}

        protected double m_Paux0 { get; set; }

        protected abstract void Convert_Donnees_Generateur();

        protected double Qreqact { get; set; }


        protected abstract void Calcul_Differencie(double aQreq, double aTheta_aval, double aRat_puiDispo);
        protected double Paux { get { return m_Paux; } }

        protected abstract void Calcul_Final_Donnees_Sortie(double aQreq);

        protected double[] Val_Theta_Amont
        {
            get { return m_Val_Theta_Amont; }
            set { m_Val_Theta_Amont = value; }
        }

        protected double[] Val_Theta_Aval
        {
            get { return m_Val_Theta_Aval; }
            set { m_Val_Theta_Aval = value; }
        }

        public double Phi_Vc_Gen { get { return Phi_vc; } }

        public double Q_fou { get; protected set; }


        public double Eta_eff { get; protected set; }

        #region methods

        /// <summary>
        /// Runs at the start of each step so the no-load path sees zero capacity and consumption;
        /// m_Paux and the interpolation fields are not cleared.
        /// </summary>
        protected void Init_Variables()
        {
            Q_cons = 0;
            Phi_vc = 0.0d;
            m_Pfou_LR = 0.0;
            m_LR = 0.0;
            m_Pfou_pc = 0.0;
            m_Pgaz_LR = 0.0;
            m_Pgaz_cons_LR = 0.0;
            Qreqact = 0.0;
        }


        /// <summary>
        /// The four steps must run in this order: both bracket searches set the node temperatures
        /// the weights use, and the weights feed the final interpolation.
        /// </summary>
        protected void Calcul_Performance_Pleine_Charge(double aTheta_aval)
        {
            Calcul_Theta_Amont();
            Calcul_Theta_Aval(aTheta_aval);
            Calcul_Coefficients_interpolation(aTheta_aval);
            Calcul_Performance_Pleine_Charge_Final();
        }


        /// <summary>
        /// Finds the bracketing nodes for Theta_amont on an ascending axis. Outside the axis both
        /// indices point to the end node, so the value is clamped. Inside, the first node not below
        /// the temperature is the upper bound: axis {-7, 2, 7} with 4 gives indices 2 and 3, nodes
        /// 2 and 7.
        /// </summary>
        protected void Calcul_Theta_Amont()
        {
            if (Theta_amont < Val_Theta_Amont[0])
            {
                m_I_Theta_Am_1 = 1; m_I_Theta_Am_2 = 1;
                m_Theta_Am_1 = Theta_amont; m_Theta_Am_2 = Val_Theta_Amont[0];
            }
            else if (Theta_amont > Val_Theta_Amont[m_Nb_Theta_Amont-1])
            {
                m_I_Theta_Am_1 = m_Nb_Theta_Amont; m_I_Theta_Am_2 = m_Nb_Theta_Amont;
                m_Theta_Am_1 = Val_Theta_Amont[m_Nb_Theta_Amont-1]; m_Theta_Am_2 = Theta_amont;
            }
            else
            {
                // A single node leaves m_Theta_Am_1 and m_Theta_Am_2 unchanged, but with both
                // indices at 1 any weight returns that node's value.
                if (m_Nb_Theta_Amont == 1)
                {
                    m_I_Theta_Am_1 = 1; m_I_Theta_Am_2 = 1;
                }
                else
                {
                    for( int i = 2; i <= m_Nb_Theta_Amont; i++)
                    {
                        if (Theta_amont <= Val_Theta_Amont[i-1])
                        {
                            m_I_Theta_Am_1 = i-1; m_I_Theta_Am_2 = i;
                            m_Theta_Am_1 = Val_Theta_Amont[m_I_Theta_Am_1-1]; m_Theta_Am_2 = Val_Theta_Amont[m_I_Theta_Am_2-1];
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Same search on the downstream axis, using the supplied temperature instead of a
        /// property.
        /// </summary>
        protected void Calcul_Theta_Aval(double aTheta_aval)
        {
            if (aTheta_aval < m_Val_Theta_Aval[0])
            {
                m_I_Theta_Av_1 = 1; m_I_Theta_Av_2 = 1;
                m_Theta_Av_1 = aTheta_aval; m_Theta_Av_2 = m_Val_Theta_Aval[0];
            }
            else if (aTheta_aval > m_Val_Theta_Aval[m_Nb_Theta_Aval-1])
            {
                m_I_Theta_Av_1 = m_Nb_Theta_Aval; m_I_Theta_Av_2 = m_Nb_Theta_Aval;
                m_Theta_Av_1 = m_Val_Theta_Aval[m_Nb_Theta_Aval-1]; m_Theta_Av_2 = aTheta_aval;
            }
            else
            {
                if (m_Nb_Theta_Aval == 1)
                {
                        m_I_Theta_Av_1 = 1 ; m_I_Theta_Av_2 = 1 ;
                }else{
                    for (int i=2; i <= m_Nb_Theta_Aval; i++ ) {
                        if (aTheta_aval <= m_Val_Theta_Aval[i-1]) {
                             m_I_Theta_Av_1 = i-1; m_I_Theta_Av_2 = i;
                             m_Theta_Av_1 = m_Val_Theta_Aval[m_I_Theta_Av_1-1] ;  m_Theta_Av_2 = m_Val_Theta_Aval[m_I_Theta_Av_2-1];
                             break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Linear weights within each bracket; equal bounds give 0. In the clamped cases the
        /// formula gives 0 below the axis and 1 above it, and since both indices then match, the
        /// result is the end node either way. For example, 4 between 2 and 7 gives 0.4.
        /// </summary>
        protected void Calcul_Coefficients_interpolation(double aTheta_aval)
        {
            if (m_Theta_Am_2 == m_Theta_Am_1)
            {
                m_CTheta_Am = 0.0;
            }
            else
            {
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
        /// Full-load GUE at the current temperatures; with upstream weight 0.4 and downstream
        /// weight 0, it is 0.6 × node (Av1, Am1) + 0.4 × node (Av1, Am2).
        /// </summary>
        protected void Calcul_Performance_Pleine_Charge_Final()
        {
            #region Calcul_des_performances_en_charge_pleine_0_Chaud

            double CTheta_Avc = 1 - m_CTheta_Av;
            double CTheta_Amc = 1 - m_CTheta_Am;

            m_GUE_pc = CTheta_Avc * CTheta_Amc * Matrice_Performances[m_I_Theta_Av_1 - 1,m_I_Theta_Am_1 - 1]
                        + CTheta_Avc * m_CTheta_Am * Matrice_Performances[m_I_Theta_Av_1 - 1,m_I_Theta_Am_2 - 1]
                        + m_CTheta_Av * CTheta_Amc * Matrice_Performances[m_I_Theta_Av_2 - 1,m_I_Theta_Am_1 - 1]
                        + m_CTheta_Av * m_CTheta_Am * Matrice_Performances[m_I_Theta_Av_2 - 1,m_I_Theta_Am_2 - 1];
            #endregion
        }

        /// <summary>
        /// Needs m_Pgaz_pc from the derived class and m_GUE_pc from
        /// Calcul_Performance_Pleine_Charge, so it runs after both.
        /// </summary>
        protected void Calcul_Puissance_Fournie_Pleine_Charge()
        {
            #region Calcul_des_puissances_fournies_en_charge_pleine_0_Chaud
            m_Pfou_pc = m_Pgaz_pc * m_GUE_pc;
            #endregion
        }
        #endregion methods
        #region partie_Interne
        public IMoteur_Source_Amont Source_Amont { get; set; }
        public double Theta_amont { get; set; }
        public double Waux_Am { get; set; }
        public ICOMETH_Data_Generateur Data { get; set; }
        public double Theta_amb { get; set; }

        /// <summary>
        /// Energy key under which the derived Run_Ch records gas consumption in its consumption
        /// table.
        /// </summary>
        public RT_Types_Energies Id_En_Gen { get { return RT_Types_Energies.Gaz; } }
        public double Phi_Rejet { get; protected set; }
        public double Qrest { get; protected set; }
        public double Phi_vc { get; protected set; }
        public double Qprelec { get; protected set; }
        public double Waux_Pro { get; protected set; }
        public double Pmax { get; protected set; }
        public double Q_cons { get; protected set; }
        public double Taux_Charge { get; protected set; }

        public abstract RT_Types_Fonctionnements_Generateur Id_Fou_Gen { get; }

        #endregion

    }
}
