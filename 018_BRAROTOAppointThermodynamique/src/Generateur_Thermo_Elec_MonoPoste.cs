/*
 * Computes the full-load coefficient of performance of an electrically driven thermodynamic
 * generator by bilinear interpolation in a performance matrix indexed by downstream and upstream
 * temperatures, and holds the state that derived generators fill in for the rest of the
 * calculation. Calcul_Performance_Pleine_Charge runs four steps in a fixed order: bracket the
 * upstream temperature, bracket the downstream temperature, compute the two interpolation weights,
 * then blend four matrix cells into m_COP_pc. The bracket indices, bracket temperatures and
 * weights live in protected fields shared between these steps, so each step reads what the
 * previous one wrote. The energy type is fixed to electricity, while the differentiated
 * calculation, the final outputs and the operating mode are left to subclasses.
 */
using RT2012.Extensions;

namespace BRAROTO_Appoint_Thermodynamique
{
    abstract class Generateur_Thermo_Elec_MonoPoste : Moteur_Object_Base ,IMoteur_Generateur_Thermodynamique, IMoteur_Generateur
    {
        /// <summary>
        /// One-based indices into Val_Theta_Amont of the lower and upper bracket around
        /// Theta_amont; they are equal when the temperature lies outside the table or the table has
        /// one entry.
        /// </summary>
        protected int m_I_Theta_Am_1 = 0;
        protected int m_I_Theta_Am_2 = 0;
        /// <summary>
        /// Temperatures bounding Theta_amont, used only for the weight; outside the table one of
        /// them is Theta_amont itself.
        /// </summary>
        protected double m_Theta_Am_1 = 0;
        protected double m_Theta_Am_2 = 0;
        /// <summary>
        /// Must equal the length of Val_Theta_Amont and be at least 1, since the last entry is read
        /// at index m_Nb_Theta_Amont - 1.
        /// </summary>
        protected int m_Nb_Theta_Amont = 0;
        /// <summary>
        /// Upstream interpolation weight: 0 selects the lower bracket column, 1 the upper.
        /// </summary>
        protected double m_CTheta_Am = 0;
        protected double m_Theta_Av_1 = 0;
        protected double m_Theta_Av_2 = 0;
        /// <summary>
        /// Length of Val_Theta_Aval, which is also the row count Matrice_Performances needs.
        /// </summary>
        protected int m_Nb_Theta_Aval = 0;
        protected int m_I_Theta_Av_1 = 0;
        protected int m_I_Theta_Av_2 = 0;
        protected double m_CTheta_Av = 0;
        protected double m_Pabs_pc = 0;
        protected double m_Pfou_pc = 0;
        protected double m_Pcomp_pc = 0;
        protected double m_Pfou_LR = 0;
        protected double m_LR = 0;
        protected double m_Pcomp_LR = 0;
        protected double m_Pcompma = 0;
        protected double m_COP_LR = 0;
        protected double m_Pabs_LR = 0;
        protected double m_COP_pc = 0;
        protected double m_Paux = 0;
        /// <summary>
        /// Breakpoint temperatures; the bracketing search assumes they are in ascending order.
        /// </summary>
        protected double[] m_Val_Theta_Amont;
        protected double[] m_Val_Theta_Aval;
        /// <summary>
        /// Rows follow Val_Theta_Aval and columns follow Val_Theta_Amont, read with zero-based
        /// indices.
        /// </summary>
        protected double[,] m_Matrice_Performances;
        protected double[,] m_Matrice_Puissance_Absorbee_Pleine_Charge;
        private double m_Taux;
        private double m_Pabs_Nom;
        private double m_Qreqact;
        private double m_Theta_Max_Av;
        private E_Lim_T m_Lim_Theta;
        private double m_Theta_Min_Am;
        private double m_Q_fou;
        private double m_Eta_eff;
        private IMoteur_Source_Amont m_Source_Amont;
        private double m_Theta_amont;
        private double m_Waux_Am;
        private ICOMETH_Data_Generateur m_Data;
        private double m_Theta_amb;
        private double m_Phi_Rejet;
        private double m_Qrest;
        private double m_Phi_vc;
        private double m_Qprelec;
        private double m_Waux_Pro;
        private double m_Pmax;
        private double m_Q_cons;
        private double m_Taux_Charge;

        protected double[,] Matrice_Puissance_Absorbee_Pleine_Charge
        {
            get { return this.m_Matrice_Puissance_Absorbee_Pleine_Charge; }
            set { this.m_Matrice_Puissance_Absorbee_Pleine_Charge = value; }
        }

        protected double[,] Matrice_Performances
        {
            get { return this.m_Matrice_Performances; }
            set { this.m_Matrice_Performances = value; }
        }

        /// <summary>
        /// Null when Data holds another implementation, because of the as cast.
        /// </summary>
        protected BRAROTO_Appoint_Thermodynamique_ECS_Data pData
        {
            get { return this.Data as BRAROTO_Appoint_Thermodynamique_ECS_Data; }
        }

        protected double Taux
        {
            get => m_Taux;
            set => m_Taux = value;
        }

        protected double Pabs_Nom
        {
            get => m_Pabs_Nom;
            set => m_Pabs_Nom = value;
        }

        protected double Qreqact
        {
            get => m_Qreqact;
            set => m_Qreqact = value;
        }

        public double Paux
        {
            get { return this.m_Paux; }
        }

        protected double[] Val_Theta_Amont
        {
            get { return this.m_Val_Theta_Amont; }
            set { this.m_Val_Theta_Amont = value; }
        }

        protected double[] Val_Theta_Aval
        {
            get { return this.m_Val_Theta_Aval; }
            set { this.m_Val_Theta_Aval = value; }
        }

        protected double Theta_Max_Av
        {
            get => m_Theta_Max_Av;
            set => m_Theta_Max_Av = value;
        }

        protected E_Lim_T Lim_Theta
        {
            get => m_Lim_Theta;
            set => m_Lim_Theta = value;
        }

        protected double Theta_Min_Am
        {
            get => m_Theta_Min_Am;
            set => m_Theta_Min_Am = value;
        }

        public IMoteur_Source_Amont Source_Amont { get => m_Source_Amont; set => m_Source_Amont = value; }

        public double Theta_amont { get => m_Theta_amont; set => m_Theta_amont = value; }

        public double Waux_Am { get => m_Waux_Am; set => m_Waux_Am = value; }

        public ICOMETH_Data_Generateur Data { get => m_Data; set => m_Data = value; }

        public double Theta_amb { get => m_Theta_amb; set => m_Theta_amb = value; }

        public RT_Types_Energies Id_En_Gen
        {
            get
            {
                // Every subclass reports electricity as its energy type.
                return RT_Types_Energies.T_ELECTRICITE;
            }
        }

        public double Phi_Vc_Gen
        {
            get
            {
                return this.Phi_vc;
            }
        }

        public double Phi_Rejet { get => m_Phi_Rejet; protected set => m_Phi_Rejet = value; }

        public double Qrest { get => m_Qrest; protected set => m_Qrest = value; }

        public double Phi_vc { get => m_Phi_vc; protected set => m_Phi_vc = value; }

        public double Qprelec { get => m_Qprelec; protected set => m_Qprelec = value; }

        public double Waux_Pro { get => m_Waux_Pro; protected set => m_Waux_Pro = value; }

        public double Pmax { get => m_Pmax; protected set => m_Pmax = value; }

        public double Q_cons { get => m_Q_cons; protected set => m_Q_cons = value; }

        public double Q_fou
        {
            get => m_Q_fou;
            protected set => m_Q_fou = value;
        }

        public double Eta_eff { get => m_Eta_eff; protected set => m_Eta_eff = value; }

        public double Taux_Charge { get => m_Taux_Charge; protected set => m_Taux_Charge = value; }

        /// <summary>
        /// Clears intermediate results only; Q_fou, Qrest and the auxiliary energies are not
        /// touched here but in Init_OnNewHour.
        /// </summary>
        protected void Init_Variables()
        {
            this.Q_cons = 0;
            this.Phi_vc = 0;
            this.m_Pcomp_pc = 0;
            this.m_Pfou_LR = 0;
            this.m_LR = 0;
            this.m_Pfou_pc = 0;
            this.m_Pabs_LR = 0;
            this.Qreqact = 0;
        }

        protected abstract void Calcul_Differencie(double aQreq, double aTheta_aval, double aRat_puiDispo);

        protected abstract void Calcul_Final_Donnees_Sortie(double aQreq);

        /// <summary>
        /// Resets the hourly outputs and the upstream auxiliary energy; m_COP_pc and the bracket
        /// fields are not cleared and are recomputed by Calcul_Performance_Pleine_Charge.
        /// </summary>
        public void Init_OnNewHour()
        {
            this.Q_fou = 0;
            this.Qrest = 0;
            this.Waux_Pro = 0;
            this.Eta_eff = 0;
            this.Qprelec = 0;
            this.Taux_Charge = 0;
            this.Waux_Am = 0;
        }

        /// <summary>
        /// Order matters: the weights need both bracket pairs and the final blend needs the indices
        /// and weights. Theta_amont and the breakpoint tables must be set before the call.
        /// </summary>
        protected void Calcul_Performance_Pleine_Charge(double aTheta_aval)
        {
            this.Calcul_Theta_Amont();
            this.Calcul_Theta_Aval(aTheta_aval);
            this.Calcul_Coefficients_interpolation(aTheta_aval);
            this.Calcul_Performance_Pleine_Charge_Final();
        }

        protected void Calcul_Theta_Amont()
        {
            // Below the table: both indices point at the first entry and m_Theta_Am_1 is
            // Theta_amont itself, so the weight becomes 0 and the first column is used unchanged.
            if (this.Theta_amont < this.Val_Theta_Amont[0])
            {
                this.m_I_Theta_Am_1 = 1;
                this.m_I_Theta_Am_2 = 1;
                this.m_Theta_Am_1 = this.Theta_amont;
                this.m_Theta_Am_2 = this.Val_Theta_Amont[0];
            }
            else if (this.Theta_amont > this.Val_Theta_Amont[this.m_Nb_Theta_Amont - 1])
            {
                // Above the table: both indices point at the last entry; the weight comes out as 1
                // but, with equal indices, the blend still returns the last column, so values are
                // clamped rather than extrapolated.
                this.m_I_Theta_Am_1 = this.m_Nb_Theta_Amont;
                this.m_I_Theta_Am_2 = this.m_Nb_Theta_Amont;
                this.m_Theta_Am_1 = this.Val_Theta_Amont[this.m_Nb_Theta_Amont - 1];
                this.m_Theta_Am_2 = this.Theta_amont;
            }
            else
            {
                // A single-entry table reaches here only when Theta_amont equals that entry; the
                // bracket temperatures keep their previous values, which does not change the
                // result because equal indices make the blend independent of the weight.
                if (this.m_Nb_Theta_Amont == 1)
                {
                    this.m_I_Theta_Am_1 = 1;
                    this.m_I_Theta_Am_2 = 1;
                }
                else
                {
                    // Finds the first entry not below Theta_amont; for example, with {-7, 2, 7}
                    // and 4.5, i=2 fails (4.5 > 2) and i=3 gives indices 2 and 3 with temperatures
                    // 2 and 7. An exact match on the first entry gives indices 1 and 2 with weight
                    // 0.
                    for (int i = 2; i <= this.m_Nb_Theta_Amont; i++)
                    {
                        if (this.Theta_amont <= this.Val_Theta_Amont[i - 1])
                        {
                            this.m_I_Theta_Am_1 = i - 1;
                            this.m_I_Theta_Am_2 = i;
                            this.m_Theta_Am_1 = this.Val_Theta_Amont[this.m_I_Theta_Am_1 - 1];
                            this.m_Theta_Am_2 = this.Val_Theta_Amont[this.m_I_Theta_Am_2 - 1];
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Same bracketing as Calcul_Theta_Amont, applied to the downstream temperature passed in,
        /// with the same clamping at both ends of the table.
        /// </summary>
        protected void Calcul_Theta_Aval(double aTheta_aval)
        {
            if (aTheta_aval < this.m_Val_Theta_Aval[0])
            {
                this.m_I_Theta_Av_1 = 1;
                this.m_I_Theta_Av_2 = 1;
                this.m_Theta_Av_1 = aTheta_aval;
                this.m_Theta_Av_2 = this.m_Val_Theta_Aval[0];
            }
            else if (aTheta_aval > this.m_Val_Theta_Aval[this.m_Nb_Theta_Aval - 1])
            {
                this.m_I_Theta_Av_1 = this.m_Nb_Theta_Aval;
                this.m_I_Theta_Av_2 = this.m_Nb_Theta_Aval;
                this.m_Theta_Av_1 = this.m_Val_Theta_Aval[this.m_Nb_Theta_Aval - 1];
                this.m_Theta_Av_2 = aTheta_aval;
            }
            else
            {
                if (this.m_Nb_Theta_Aval == 1)
                {
                    this.m_I_Theta_Av_1 = 1;
                    this.m_I_Theta_Av_2 = 1;
                }
                else
                {
                    for (int i = 2; i <= this.m_Nb_Theta_Aval; i++)
                    {
                        if (aTheta_aval <= this.m_Val_Theta_Aval[i - 1])
                        {
                            this.m_I_Theta_Av_1 = i - 1;
                            this.m_I_Theta_Av_2 = i;
                            this.m_Theta_Av_1 = this.m_Val_Theta_Aval[this.m_I_Theta_Av_1 - 1];
                            this.m_Theta_Av_2 = this.m_Val_Theta_Aval[this.m_I_Theta_Av_2 - 1];
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Linear weights within each bracket, where equal bracket temperatures give 0 instead of a
        /// division by zero. For 4.5 between 2 and 7 the weight is (4.5 - 2) / (7 - 2) = 0.5.
        /// </summary>
        protected void Calcul_Coefficients_interpolation(double aTheta_aval)
        {
            if (this.m_Theta_Am_2 == this.m_Theta_Am_1)
                this.m_CTheta_Am = 0;
            else
                this.m_CTheta_Am = (this.Theta_amont - this.m_Theta_Am_1) / (this.m_Theta_Am_2 - this.m_Theta_Am_1);

            if (this.m_Theta_Av_2 == this.m_Theta_Av_1)
                this.m_CTheta_Av = 0;
            else
                this.m_CTheta_Av = (aTheta_aval - this.m_Theta_Av_1) / (this.m_Theta_Av_2 - this.m_Theta_Av_1);
        }

        /// <summary>
        /// Bilinear blend of the four cells around the point, with weights summing to 1. With both
        /// weights at 0.5 the result is the average of the four cells, and a weight of 0 on an axis
        /// leaves only the lower index on that axis.
        /// </summary>
        protected void Calcul_Performance_Pleine_Charge_Final()
        {
            double complementAv = 1 - this.m_CTheta_Av;
            double complementAm = 1 - this.m_CTheta_Am;
            this.m_COP_pc = complementAv * complementAm * this.Matrice_Performances[this.m_I_Theta_Av_1 - 1, this.m_I_Theta_Am_1 - 1] + complementAv * this.m_CTheta_Am * this.Matrice_Performances[this.m_I_Theta_Av_1 - 1, this.m_I_Theta_Am_2 - 1] + this.m_CTheta_Av * complementAm * this.Matrice_Performances[this.m_I_Theta_Av_2 - 1, this.m_I_Theta_Am_1 - 1] + this.m_CTheta_Av * this.m_CTheta_Am * this.Matrice_Performances[this.m_I_Theta_Av_2 - 1, this.m_I_Theta_Am_2 - 1]; // interpolation des valeurs de coefficients de performance
        }

        /// <summary>
        /// Needs m_Pabs_pc set beforehand and m_COP_pc already computed by
        /// Calcul_Performance_Pleine_Charge; for example, 2 kW absorbed at a COP of 3 gives 6 kW
        /// supplied.
        /// </summary>
        protected void Calcul_Puissance_Fournie_Pleine_Charge()
        {
            this.m_Pfou_pc = this.m_Pabs_pc * this.m_COP_pc;
        }

        /// <summary>
        /// Each subclass decides which operating mode it reports.
        /// </summary>
        public abstract RT_Types_Fonctionnements_Generateur Id_Fou_Gen
        {
            get;
        }
    }
}
