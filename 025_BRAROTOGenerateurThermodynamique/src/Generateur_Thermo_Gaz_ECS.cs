/*
 * Computes the hourly hot-water output, gas consumption and auxiliary power of one gas
 * thermodynamic generator. Initialise builds matrices of performance, absorbed gas power and
 * auxiliary power over upstream and downstream temperature points, choosing the builder from
 * Sys_Thermo_ds. Run_Ecs divides the demand by Rdim, then either stops the machine (zero demand or
 * a temperature limit reached) or runs Calcul_Differencie for full-load interpolation and
 * part-load figures. Calcul_Final_Donnees_Sortie then scales the results back by Rdim.
 * Interpolation indices and weights are the m_ fields shared with Generateur_Thermo_Gaz_MonoPoste.
 */
using System;
using System.Linq;
using System.ComponentModel.Composition;
using RT2012.Extensions;

namespace BRAROTO_GenerateurThermodynamiqueGazDoubleService
{
    class Generateur_Thermo_Gaz_ECS : Generateur_Thermo_Gaz_MonoPoste, IMoteur_Service_ECS
    {
        #region Constructeur & Destructeur
        public Generateur_Thermo_Gaz_ECS()
            : base()
        {
            this.Q_Cef_Ecs = new RT_Consommations_Energies();
        }

        ~Generateur_Thermo_Gaz_ECS()
        {
            this.Q_Cef_Ecs = null;
        }
        #endregion

        #region Propriétés d'interfaces
        public int IdEcs_Seul { get; set; }
        public override RT_Types_Fonctionnements_Generateur Id_Fou_Gen
		{
			get { return RT_Types_Fonctionnements_Generateur.ecs; }
		}

		public double Pn_Gen_Ecs { get; private set; }

		#endregion

		#region Variables

        #region - G
        private const double Cpa = 1006;
		/// <summary>
		/// Passed to every matrix builder in Convert_Donnees_Generateur.
		/// </summary>
		private const double GUE_util_max = 1.13;
        #endregion

        #endregion


        #region Propriétés membres de la classe

        public RT_Consommations_Energies Q_Cef_Ecs { get; private set; }

        /// <summary>
        /// Equals the part-load ratio of the last run, zero when the machine was stopped.
        /// </summary>
        public double R_fonctecs { get; private set; }
        #endregion

        #region Méthodes

        /// <summary>
        /// Reads only the hot-water fields of the data; any Sys_Thermo_ds other than the three
        /// system types, Sans_objet included, throws.
        /// </summary>
        private void Convert_Donnees_Generateur()
        {
            this.m_Id = pData.Index;
            this.m_Name = pData.Name;
            this.m_Paux0 = this.pData.Paux0;

            Theta_Max_Av = this.pData.Theta_Max_Av_Ecs;
            Theta_Min_Am = this.pData.Theta_Min_Am_Ecs;
            Lim_Theta = this.pData.Lim_Theta_Ecs;
            //--------------- - CHOIX DE L’EQUATION APPLICABLE --------------- - -
            if (this.pData.Sys_Thermo_ds == E_Systeme_Thermodynamique_Gaz_Double_Service.gahp_air_eau_haute_temperature)
            {
                Outils_Prepro_Generateur.Create_Matrices_Gahp_air_eau_haute_temperature_Ecs(
                    this.pData.Name,
                    (int)this.pData.Statut_Donnee_Ecs,
                    (int)this.pData.Statut_Val_Pivot_Ecs, this.pData.Val_Pabs_Ecs, this.pData.Val_GUE_Ecs,
                    GUE_util_max,
                    (int)this.pData.Statut_Paux_Pivot_Ecs, this.pData.Val_Paux_pc_Ecs,
                    this.pData.Pabs_Ecs, this.pData.Performance_Ecs, this.pData.Paux_pc_Ecs, this.pData.COR_Ecs,
                    ref m_Val_Theta_Amont, ref m_Val_Theta_Aval,
                    ref m_Matrice_Performances, ref m_Matrice_Puissance_Absorbee_Pleine_Charge, ref m_Matrice_Puissance_Auxi_Pleine_Charge,
                    (int)this.pData.Theta_Aval_Air_Eau_Haute_Temperature_Ecs,
                    (int)this.pData.Theta_Amont_Air_Eau_Haute_Temperature_Ecs);
                // Nominal absorbed power comes from a fixed cell that differs by system type;
                // Pn_Gen_Ecs is that power times the performance in the same cell, e.g. 30 × 1.5 =
                // 45.
                this.Pabs_Nom = this.m_Matrice_Puissance_Absorbee_Pleine_Charge[4, 3];
                this.Pn_Gen_Ecs = this.m_Matrice_Puissance_Absorbee_Pleine_Charge[4, 3] * this.m_Matrice_Performances[4, 3];
            }
            else if (this.pData.Sys_Thermo_ds == E_Systeme_Thermodynamique_Gaz_Double_Service.Gahp_eau_glycolee_eau_haute_temperature)
            {
                Outils_Prepro_Generateur.Create_Matrices_Gahp_eau_glycolee_eau_haute_temperature_Ecs(
                                           this.pData.Name,
                                           (int)this.pData.Statut_Donnee_Ecs,
                                           (int)this.pData.Statut_Val_Pivot_Ecs, this.pData.Val_Pabs_Ecs, this.pData.Val_GUE_Ecs,
                                           GUE_util_max,
                                           (int)this.pData.Statut_Paux_Pivot_Ecs, this.pData.Val_Paux_pc_Ecs,
                                           this.pData.Pabs_Ecs, this.pData.Performance_Ecs, this.pData.Paux_pc_Ecs, this.pData.COR_Ecs,
                                           ref m_Val_Theta_Amont, ref m_Val_Theta_Aval,
                                           ref m_Matrice_Performances, ref m_Matrice_Puissance_Absorbee_Pleine_Charge, ref m_Matrice_Puissance_Auxi_Pleine_Charge,
                                           (int)this.pData.Theta_Aval_Eau_Glycolee_Eau_Haute_Temperature_Ecs,
                                           (int)this.pData.Theta_Amont_Eau_Glycolee_Eau_Haute_Temperature_Ecs);
                this.Pabs_Nom = this.m_Matrice_Puissance_Absorbee_Pleine_Charge[4, 0];
                this.Pn_Gen_Ecs = this.m_Matrice_Puissance_Absorbee_Pleine_Charge[4, 0] * this.m_Matrice_Performances[4, 0];
            }

            else if (this.pData.Sys_Thermo_ds == E_Systeme_Thermodynamique_Gaz_Double_Service.Gahp_eau_eau)
            {
                Outils_Prepro_Generateur.Create_Matrices_Gahp_eau_eau_Ecs(
                                   this.pData.Name,
                                   (int)this.pData.Statut_Donnee_Ecs,
                                   (int)this.pData.Statut_Val_Pivot_Ecs, this.pData.Val_Pabs_Ecs, this.pData.Val_GUE_Ecs,
                                   GUE_util_max,
                                   (int)this.pData.Statut_Paux_Pivot_Ecs, this.pData.Val_Paux_pc_Ecs,
                                   this.pData.Pabs_Ecs, this.pData.Performance_Ecs, this.pData.Paux_pc_Ecs, this.pData.COR_Ecs,
                                   ref m_Val_Theta_Amont, ref m_Val_Theta_Aval,
                                   ref m_Matrice_Performances, ref m_Matrice_Puissance_Absorbee_Pleine_Charge, ref m_Matrice_Puissance_Auxi_Pleine_Charge,
                                   (int)this.pData.Theta_Aval_Eau_Eau_Ecs,
                                   (int)this.pData.Theta_Amont_Eau_Eau_Ecs);
                this.Pabs_Nom = this.m_Matrice_Puissance_Absorbee_Pleine_Charge[4, 1];
                this.Pn_Gen_Ecs = this.m_Matrice_Puissance_Absorbee_Pleine_Charge[4, 1] * this.m_Matrice_Performances[4, 1];
            }
            else
            {
                throw new Exception("La valeur prise par Sys_Thermo_ds est inconnue. Choisir entre 1, 2, 3");
            }


            // The temperature-point arrays are filled by the builder through ref, so their lengths
            // are known only here.
            m_Nb_Theta_Amont = this.m_Val_Theta_Amont.Length;
            m_Nb_Theta_Aval = this.m_Val_Theta_Aval.Length;


            // Starts at the nominal power; each run then replaces Pmax with the full-load output
            // m_Pfou_pc.
            this.Pmax = Pn_Gen_Ecs;
        }

        public void Initialise()
        {
            this.Convert_Donnees_Generateur();
        }

        /// <summary>
        /// Order matters: each step reads values produced by the previous ones, and the part-load
        /// step needs the full-load output and GUE.
        /// </summary>
        protected override void Calcul_Differencie(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            Calcul_Performance_Pleine_Charge(aTheta_aval);
            Calcul_Puissance_Absorbee_Pleine_Charge();
            Calcul_Puissance_Auxiliaire_Pleine_Charge();
            Calcul_Puissance_Fournie_Pleine_Charge();
            Calcul_Performance_Charge_Partielle();
        }


        #region Result intermediaire
        /// <summary>
        /// Bilinear interpolation between the four matrix corners around the current temperatures;
        /// indices are stored 1-based, hence the −1. With m_CTheta_Av = 0.25 and m_CTheta_Am = 0.5
        /// the corner weights are 0.375, 0.375, 0.125 and 0.125, summing to 1.
        /// </summary>
        protected virtual void Calcul_Puissance_Auxiliaire_Pleine_Charge()
        {
            double CThetaAmComp = 1d - m_CTheta_Av;
            double CThetaAvComp = 1d - m_CTheta_Am;

            m_Paux_pc = CThetaAmComp * CThetaAvComp * m_Matrice_Puissance_Auxi_Pleine_Charge[m_I_Theta_Av_1 - 1, m_I_Theta_Am_1 - 1]
                      + CThetaAmComp * m_CTheta_Am * m_Matrice_Puissance_Auxi_Pleine_Charge[m_I_Theta_Av_1 - 1, m_I_Theta_Am_2 - 1]
                      + m_CTheta_Av * CThetaAvComp * m_Matrice_Puissance_Auxi_Pleine_Charge[m_I_Theta_Av_2 - 1, m_I_Theta_Am_1 - 1]
                      + m_CTheta_Av * m_CTheta_Am * m_Matrice_Puissance_Auxi_Pleine_Charge[m_I_Theta_Av_2 - 1, m_I_Theta_Am_2 - 1];
        }
        /// <summary>
        /// Same weights as the auxiliary interpolation, applied to the absorbed gas power matrix.
        /// </summary>
        protected virtual void Calcul_Puissance_Absorbee_Pleine_Charge()
        {
            double CThetaAmComp = 1d - m_CTheta_Av;
            double CThetaAvComp = 1d - m_CTheta_Am;

            //--------------- - CALCUL DE LA PUISSANCE GAZ ABSORBEE A PLEINE CHARGE --------------- - -
            m_Pgaz_pc = CThetaAmComp * CThetaAvComp * m_Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_1 - 1, m_I_Theta_Am_1 - 1]
                      + CThetaAmComp * m_CTheta_Am * m_Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_1 - 1, m_I_Theta_Am_2 - 1]
                      + m_CTheta_Av * CThetaAvComp * m_Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_2 - 1, m_I_Theta_Am_1 - 1]
                      + m_CTheta_Av * m_CTheta_Am * m_Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_2 - 1, m_I_Theta_Am_2 - 1];
        }
        #endregion

        #region Resultat
        /// <summary>
        /// Output is capped at full-load power, and the load ratio follows from it: Qreqact 6 with
        /// m_Pfou_pc 8 gives m_Pfou_LR 6 and m_LR 0.75. m_Pfou_pc and m_GUE_pc must be non-zero.
        /// </summary>
        private void Calcul_Performance_Charge_Partielle()
        {
            //--------------- - CALCUL DES PUISSANCES EN CHARGE PARTIELLE --------------- - -
            this.m_Pfou_LR = Math.Min(Qreqact, this.m_Pfou_pc);
            this.m_LR = this.m_Pfou_LR / this.m_Pfou_pc;
            this.m_Pgaz_LR = this.m_Pfou_LR / this.m_GUE_pc;
            this.m_Pgaz_ma_LR = 0;
            // Auxiliaries scale with load, and the idle share (1 − m_LR) of m_Paux0 is counted
            // only when IdEcs_Seul is 1: m_LR 0.4, m_Paux_pc 100, m_Paux0 10 give 46, or 40
            // otherwise.
            this.m_Paux = this.m_LR * this.m_Paux_pc + (this.IdEcs_Seul == 1 ? 1.0 : 0.0) * (1 - this.m_LR) * this.m_Paux0;
            //---------------------------------------------------------------- - 
            this.m_Pgaz_cons_LR = this.m_Pgaz_LR + this.m_Pgaz_ma_LR;
            // With m_Pgaz_ma_LR at zero, this reduces to m_GUE_pc whenever output is positive.
            this.m_GUE_LR = this.m_Pfou_LR / this.m_Pgaz_cons_LR;
        }


        /// <summary>
        /// Energies are scaled back by Rdim, while Waux_Pro keeps the unscaled auxiliary power.
        /// </summary>
        protected override void Calcul_Final_Donnees_Sortie(double aQreq)
        {
            //--------------- - OUTPUT VENANT DE Gestion_Fonctionnement --------------- - -
            this.Taux_Charge = this.m_LR;
            //----------------------CALCUL DES DONNEES DE SORTIE------------------------
            this.Q_cons = this.Data.Rdim * this.m_Pgaz_cons_LR;
            this.Q_fou = this.Data.Rdim * this.m_Pfou_LR;
            this.Eta_eff = this.m_GUE_LR;
            // Unmet demand: Qreqact 10 against m_Pfou_pc 8 leaves 2 × Rdim.
            this.Qrest = this.Data.Rdim * (this.Qreqact - this.m_Pfou_LR);

            // Math.Min with 0 keeps Phi_Rejet at or below zero.
            this.Phi_Rejet = Math.Min(0, this.Q_cons - this.Q_fou);

            this.Pmax = this.m_Pfou_pc;
            this.R_fonctecs = this.m_LR;
            this.Waux_Pro = this.m_Paux;
        }


        #endregion 
        #endregion

        /// <summary>
        /// Results are left in the output properties and in Q_Cef_Ecs; the return value is the
        /// supplied energy.
        /// </summary>
        public double Run_Ecs(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            this.Q_Cef_Ecs.Clear();
            this.Init_Variables();

            // Works per unit: aQreq 20 with Rdim 2 gives Qreqact 10, and outputs are multiplied
            // back by Rdim.
            this.Qreqact = aQreq / this.pData.Rdim;


            // Stops on zero demand; with Limite_sur_Tmax_et_Tmin only when the upstream
            // temperature is below its minimum and the downstream one is above its maximum; with
            // Limite_sur_Tmax_ou_Tmin when either holds; Pas_de_limite never stops on temperature.
            if (aQreq == 0 || (this.Lim_Theta == E_Lim_T.Limite_sur_Tmax_et_Tmin && this.Theta_amont < this.Theta_Min_Am && aTheta_aval > this.Theta_Max_Av) || (this.Lim_Theta == E_Lim_T.Limite_sur_Tmax_ou_Tmin && (this.Theta_amont < this.Theta_Min_Am || aTheta_aval > this.Theta_Max_Av)))
            {
                //--------------- - CALCUL DES PUISSANCES EN CHARGE PARTIELLE --------------- - -
                m_LR = 0d;
                m_GUE_LR = 0d;
                m_Pfou_LR = 0d;
                m_Pgaz_cons_LR = 0d;
                // A stopped machine still draws its standby auxiliary power when IdEcs_Seul is 1.
                if (this.IdEcs_Seul == 1)
                {
                    m_Paux = this.m_Paux0;
                }
                else
                {
                    m_Paux = 0d;
                }
            }
            else
            {
                //--------------- - RESULTAT INTERMEDIAIRE --------------- - -
                Calcul_Differencie(aQreq, aTheta_aval, aRat_puiDispo);
            }

            //--------------- - RESULTAT FINAUX --------------- - -
            Calcul_Final_Donnees_Sortie(aQreq);


            // Only the generator's own energy type is written; the table was cleared at the start
            // of the run.
            this.Q_Cef_Ecs[this.Id_En_Gen] = this.Q_cons;

            return this.Q_fou;
        }
    }
}
