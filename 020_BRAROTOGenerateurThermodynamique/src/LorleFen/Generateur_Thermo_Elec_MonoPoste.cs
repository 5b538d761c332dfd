using RT2012.Extensions;

namespace LorleFen
{
	/// <summary>
	/// Base of the two services of the dual-service heat pump: each hour it interpolates the
	/// full-load COP from the tables built at Initialise, indexed by downstream (rows) and upstream
	/// (columns) temperature. Indices are 1-based, hence the "- 1" on every access.
	/// </summary>
	abstract class Generateur_Thermo_Elec_MonoPoste : Moteur_Object_Base, IMoteur_Generateur_Thermodynamique, IMoteur_Generateur
	{
		protected int m_I_Theta_Am_1 = 0;
		protected int m_I_Theta_Am_2 = 0;
		protected double m_Theta_Am_1 = 0;
		protected double m_Theta_Am_2 = 0;
		protected int m_Nb_Theta_Amont = 0;
		protected double m_CTheta_Am = 0;
		protected double m_Theta_Av_1 = 0;
		protected double m_Theta_Av_2 = 0;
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
		protected double[] m_Val_Theta_Amont;
		protected double[] m_Val_Theta_Aval;
		protected double[,] m_Matrice_Performances;
		protected double[,] m_Matrice_Puissance_Absorbee_Pleine_Charge;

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

		/// <summary>
		/// Both services read their own _Ch or _Ecs fields from the one data object.
		/// </summary>
		protected BRAROTO_GenerateurThermodynamiqueDoubleService_Data pData
		{
			get { return Data as BRAROTO_GenerateurThermodynamiqueDoubleService_Data; }
		}

		protected double Taux { get; set; }

		protected double Pabs_Nom { get; set; }

		protected double Qreqact { get; set; }

		public double Paux
		{
			get { return m_Paux; }
		}

		protected double Theta_Max_Av { get; set; }

		protected E_Lim_T Lim_Theta { get; set; }

		protected double Theta_Min_Am { get; set; }

		public IMoteur_Source_Amont Source_Amont { get; set; }

		public double Theta_amont { get; set; }

		public double Waux_Am { get; set; }

		public ICOMETH_Data_Generateur Data { get; set; }

		public double Theta_amb { get; set; }

		public RT_Types_Energies Id_En_Gen
		{
			get { return RT_Types_Energies.Electricite; }
		}

		public double Phi_Rejet { get; protected set; }

		public double Qrest { get; protected set; }

		public double Phi_vc { get; protected set; }

		public double Qprelec { get; protected set; }

		public double Waux_Pro { get; protected set; }

		public double Pmax { get; protected set; }

		public double Q_cons { get; protected set; }

		public double Q_fou { get; protected set; }

		public double Eta_eff { get; protected set; }

		public double Taux_Charge { get; protected set; }

		public abstract RT_Types_Fonctionnements_Generateur Id_Fou_Gen { get; }

		protected abstract void Calcul_Differencie(double aQreq, double aTheta_aval, double aRat_puiDispo);

		protected abstract void Calcul_Final_Donnees_Sortie(double aQreq);

		/// <summary>
		/// Clears the results of the previous call; the hourly outputs are reset in Init_OnNewHour.
		/// </summary>
		protected void Init_Variables()
		{
			Q_cons = 0;
			Phi_vc = 0;
			m_Pcomp_pc = 0;
			m_Pfou_LR = 0;
			m_LR = 0;
			m_Pfou_pc = 0;
			m_Pabs_LR = 0;
			Qreqact = 0;
		}

		public void Init_OnNewHour()
		{
			Q_fou = 0;
			Qrest = 0;
			Waux_Pro = 0;
			Eta_eff = 0;
			Qprelec = 0;
			Taux_Charge = 0;
			Waux_Am = 0;
		}

		/// <summary>
		/// Brackets the upstream and downstream temperatures, then interpolates the COP. The order
		/// matters: the coefficients read the brackets, the final step reads the coefficients.
		/// </summary>
		protected void Calcul_Performance_Pleine_Charge(double aTheta_aval)
		{
			Calcul_Theta_Amont();
			Calcul_Theta_Aval(aTheta_aval);
			Calcul_Coefficients_interpolation(aTheta_aval);
			Calcul_Performance_Pleine_Charge_Final();
		}

		/// <summary>
		/// Outside the table both indices point at the edge point (held flat, not extrapolated);
		/// inside, the first point at or above the temperature closes the bracket.
		/// </summary>
		private void Calcul_Theta_Amont()
		{
			if (Theta_amont < m_Val_Theta_Amont[0])
			{
				m_I_Theta_Am_1 = 1;
				m_I_Theta_Am_2 = 1;
				m_Theta_Am_1 = Theta_amont;
				m_Theta_Am_2 = m_Val_Theta_Amont[0];
			}
			else if (Theta_amont > m_Val_Theta_Amont[m_Nb_Theta_Amont - 1])
			{
				m_I_Theta_Am_1 = m_Nb_Theta_Amont;
				m_I_Theta_Am_2 = m_Nb_Theta_Amont;
				m_Theta_Am_1 = m_Val_Theta_Amont[m_Nb_Theta_Amont - 1];
				m_Theta_Am_2 = Theta_amont;
			}
			else if (m_Nb_Theta_Amont == 1)
			{
				m_I_Theta_Am_1 = 1;
				m_I_Theta_Am_2 = 1;
			}
			else
			{
				for (int i = 2; i <= m_Nb_Theta_Amont; i++)
				{
					if (Theta_amont <= m_Val_Theta_Amont[i - 1])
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

		private void Calcul_Theta_Aval(double aTheta_aval)
		{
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
			else if (m_Nb_Theta_Aval == 1)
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

		/// <summary>
		/// Share of the way from point 1 to point 2; equal bracket temperatures give 0.
		/// </summary>
		private void Calcul_Coefficients_interpolation(double aTheta_aval)
		{
			if (m_Theta_Am_2 == m_Theta_Am_1)
				m_CTheta_Am = 0;
			else
				m_CTheta_Am = (Theta_amont - m_Theta_Am_1) / (m_Theta_Am_2 - m_Theta_Am_1);

			if (m_Theta_Av_2 == m_Theta_Av_1)
				m_CTheta_Av = 0;
			else
				m_CTheta_Av = (aTheta_aval - m_Theta_Av_1) / (m_Theta_Av_2 - m_Theta_Av_1);
		}

		private void Calcul_Performance_Pleine_Charge_Final()
		{
			double lX1 = 1.0 - m_CTheta_Av;
			double lY1 = 1.0 - m_CTheta_Am;
			m_COP_pc = lX1 * lY1 * Matrice_Performances[m_I_Theta_Av_1 - 1, m_I_Theta_Am_1 - 1]
					 + lX1 * m_CTheta_Am * Matrice_Performances[m_I_Theta_Av_1 - 1, m_I_Theta_Am_2 - 1]
					 + m_CTheta_Av * lY1 * Matrice_Performances[m_I_Theta_Av_2 - 1, m_I_Theta_Am_1 - 1]
					 + m_CTheta_Av * m_CTheta_Am * Matrice_Performances[m_I_Theta_Av_2 - 1, m_I_Theta_Am_2 - 1];
		}

		/// <summary>
		/// m_Pabs_pc and m_COP_pc must both be set for the current hour first.
		/// </summary>
		protected void Calcul_Puissance_Fournie_Pleine_Charge()
		{
			m_Pfou_pc = m_Pabs_pc * m_COP_pc;
		}
	}
}
