using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using RT2012.Extensions;
using RT2012.Extensions.Boucle_Solaire;
using RT2012.Extensions.PlugOut;
using System.ComponentModel.Composition;

namespace T5_CALDEDEX_PAC_Heliothermique
{
    [Export(typeof(IMoteur_Generateur_Extension))]
    [ExportMetadata("DataType", "T5_CALDEDEX_PAC_Heliothermique.PAC_Heliothermique_Data")]
    public class PAC_Heliothermique_Moteur : IMoteur_Boucle_Solaire, IMoteur_Generateur, IMoteur_Service_ECS, IMoteur_Service_Chauffage, IMoteur_Generateur_Extension, IMoteur_Extension
    {

        /// <summary>
        /// The tank routines turn a moved volume and a temperature difference into energy as volume
        /// × Rho_w × C_w × ΔT. Because Rho_w is 1, some formulas leave it out and use C_w alone.
        /// </summary>
        public const double Rho_w = 1.0;
        public const double C_w = 1.163;

        /// <summary>
        /// Charge target for the tank. Run_Ch sets it to the night maximum downstream temperature
        /// plus DTe_eq, and the charging routine injects water at this temperature into stratum 4.
        /// </summary>
        private double Tcons_ball;
        /// <summary>
        /// Column cursor into Tz_i, shared by the discharge, mixing and charge routines.
        /// Calcul_melange_zones only works on column i, so each routine writes column i before
        /// mixing, and the charge routine keeps advancing i from where the discharge stopped.
        /// </summary>
        private int i;
        /// <summary>
        /// Upper bound on draw iterations per loop. With the four equal strata built in
        /// Initialise_Ballon_Stockage, Vtot / Vz_min is exactly 4 for a positive Vtot, and all
        /// per-call array sizes derive from this value.
        /// </summary>
        private double Nb_iter;
        /// <summary>
        /// Stratum temperatures at the start of the current hour, with indices 1..4 used and 0
        /// unused. Each Run_Ch call copies them into column 0 of Tz_i, so several calls within the
        /// same hour all start from the same state.
        /// </summary>
        private double[] Tz_h_moins_1;
        /// <summary>
        /// Per-stratum volumes, with indices 1..4 used. Each holds Vtot / 4, so every
        /// volume-weighted average in the mixing and mean-temperature code reduces to a plain
        /// average.
        /// </summary>
        private double[] Vz;
        private double Vz_min;
        /// <summary>
        /// Loss coefficient of the whole tank after the certified, justified or default rule. Uz
        /// spreads it over the strata in proportion to volume.
        /// </summary>
        private double UA_utile;
        private double[] Uz;
        /// <summary>
        /// Per-stratum losses Uz × (temperature − Theta_amb). The cooling step at the end of each
        /// charge uses them, and their sum is Pe.
        /// </summary>
        private double[] Pez;
        /// <summary>
        /// Volumes moved in each iteration: Vb_j while charging and Vb_i while discharging. Both
        /// are capped at Vz_min.
        /// </summary>
        private double[] Vb_j;
        private double[] Vb_i;
        /// <summary>
        /// Demand still to be covered at the start of each discharge iteration (index 1 holds the
        /// full request). The _report_ array holds what is left after that iteration and becomes
        /// the next entry.
        /// </summary>
        private double[] Qw_sto_unit_i;
        private double[] Qw_sto_unit_report_i;
        private double[] Qfou_PAC_ball_report;
        /// <summary>
        /// Energy delivered by the tank during the latest discharge. It is subtracted from the
        /// heating request to give Qrest_ch.
        /// </summary>
        private double Qsto_fou_ch;
        /// <summary>
        /// Heating demand not yet covered. The tank discharge sets it first, and the direct PAC
        /// output then reduces it further.
        /// </summary>
        private double Qrest_ch;
        /// <summary>
        /// Stratum temperatures, one row per stratum (1..4) and one column per successive state.
        /// Column 0 holds the start-of-hour values, and the width 4*Nb_iter+4 leaves room for both
        /// draw loops plus the loss step.
        /// </summary>
        private double[,] Tz_i;
        private double Qw_sto_unit_report;
        private double[] Tz;
        /// <summary>
        /// Total tank loss, the sum of Pez. It is added to the charge demand and reported as Phi_vc
        /// when the tank position is not 0.
        /// </summary>
        private double Pe;
        /// <summary>
        /// Energy requested to bring the tank up to Tcons_ball. It is zero unless DTe_eq reaches
        /// 10.
        /// </summary>
        private double Qreq_ball;
        /// <summary>
        /// Auxiliary power shared by the heating and double-service hot-water calculations. It is
        /// set only for PAC_DS, as pivot Pabs × Taux.
        /// </summary>
        private double Paux_commune_Ch;
        /// <summary>
        /// Auxiliary power used in CET mode, set only for CET. It is added to every CET step's
        /// absorbed power, including steps where the unit delivers nothing.
        /// </summary>
        private double Paux_Ecs;

        #region IMoteur_Service_ECS Membres

        /// <summary>
        /// The hour is compared inclusively with Debut_fonct/Fin_fonct, and it also drives the
        /// night tracking from hour 20 until hour 10.
        /// </summary>
        [RT_SortieCalendrier(RT_Types_SortiesCalendrier.Heure_Hiver)]
        public ISortieMoteur<int> Heure_Legal { get; set; }

        /// <summary>
        /// Cast to int, this indexes the 13-entry Debut_fonct/Fin_fonct arrays, whose entry 0 is a
        /// placeholder 0.
        /// </summary>
        [RT_SortieCalendrier(RT_Types_SortiesCalendrier.Mois)]
        public ISortieMoteur<RT_Mois> IMOIS { get; set; }

        [RT_SortieCalendrier(RT_Types_SortiesCalendrier.Jour_de_la_semaine)]
        public ISortieMoteur<RT_Jour> Jsem { get; set; }

        [RT_SortieCalendrier(RT_Types_SortiesCalendrier.Jour_du_mois)]
        public ISortieMoteur<int> Jmois { get; set; }

        /// <summary>
        /// A value of 0 marks the first step: it resets Theta_aval_max_nuit and skips the loss
        /// recomputation, so the losses from Initialise_Ballon_Stockage are used.
        /// </summary>
        [RT_SortieCalendrier(RT_Types_SortiesCalendrier.Temps_du_pas_de_temps)]
        public ISortieMoteur<int> T_Simul { get; set; }

        /// <summary>
        /// Used as the base of the equivalent temperature and as the ambient temperature for tank
        /// losses when the tank position is 0.
        /// </summary>
        [RT_SortieClimat(RT_Types_SortiesClimat.Te)]
        public ISortieMoteur<double> Theta_ext { get; set; }

        /// <summary>
        /// Below 0.01, the equivalent-temperature formulas add a sky-radiation term built from
        /// Te_ciel − Theta_ext and the tilt Beta.
        /// </summary>
        [RT_SortieClimat(RT_Types_SortiesClimat.Hs)]
        public ISortieMoteur<double> Hs { get; set; }

        [RT_SortieClimat(RT_Types_SortiesClimat.Te_ciel)]
        public ISortieMoteur<double> Te_ciel { get; set; }

        public int[] Id_Mas { get; set; }
        public int Id_Ori { get; set; }
        /// <summary>
        /// Added to the radiation term before the 0.02 factor in both equivalent-temperature
        /// formulas.
        /// </summary>
        public double Isr_star { get; set; }
        public IMoteur_Masque_Collection Masque_Collection { get; set; }
        public double p_p { get; internal set; }
        public double p_sol { get; internal set; }

        /// <summary>
        /// Written only by Calcul_Te_eq, which Run_Ecs calls in PAC_DS mode. Run_Ch reads it as the
        /// upstream temperature, so it holds whatever the last Run_Ecs call left.
        /// </summary>
        private double Te_eq { get; set; }
        /// <summary>
        /// Lowest Te_eq seen since hour 20. It starts at 0 until the first hour-20 reset.
        /// </summary>
        private double Te_eq_min_nuit { get; set; }
        /// <summary>
        /// Te_eq minus the night minimum. Tank charging is requested only when this is at least 10,
        /// and it is also added to Tcons_ball.
        /// </summary>
        private double DTe_eq { get; set; }
        /// <summary>
        /// Highest downstream temperature seen since hour 20 or the first step. The tank target
        /// Tcons_ball is built from it.
        /// </summary>
        private double Theta_aval_max_nuit { get; set; }

        /// <summary>
        /// Load rate used by the double-service hot-water mode in this step. Run_Ch subtracts it
        /// from the available power ratio.
        /// </summary>
        private double Taux_charge_PAC_Ecs { get; set; }

        /// <summary>
        /// ECS axes: 6 upstream temperatures (columns) and 7 downstream temperatures (rows) of the
        /// ECS tables.
        /// </summary>
        public double[] TableauValTempAmont_Ecs { get; private set; }
        public double[] TableauValTempAval_Ecs { get; private set; }
        /// <summary>
        /// 7×6 ECS COP and Pabs tables. The Pabs values are already multiplied by 1000.
        /// </summary>
        public double[,] TableauPerformance_Ecs { get; private set; }
        public double[,] TableauPabs_Ecs { get; private set; }

        public double Pn_Gen_Ecs { get; internal set; }
        /// <summary>
        /// When 1, the double-service hot-water mode charges the full Paux_commune_Ch whatever the
        /// load, including steps where the PAC is off.
        /// </summary>
        public int IdEcs_Seul { get; set; }
        public RT_Consommations_Energies Q_Cef_Ecs { get; internal set; }
        public double R_fonctecs { get; internal set; }

        /// <summary>
        /// Chooses the calculation from _Data.Type_Systeme and returns the heat delivered. Any
        /// other value throws.
        /// </summary>
        public double Run_Ecs(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            double Qfou = 0;

            switch (_Data.Type_Systeme)
            {
                case PAC_Heliothermique_Data.E_Type_Systeme.CET:
                    Qfou = Calcul_puissance_fournie_PAC_CET(aQreq, aTheta_aval);
                    break;

                case PAC_Heliothermique_Data.E_Type_Systeme.PAC_DS:

                    //Calcul de la température équivalente pour la PAC double service
                    Calcul_Te_eq();

                    // Te_eq, computed just above, is passed as the upstream temperature. Run_Ch
                    // reuses this same value later in the step.
                    Qfou = Calcul_puissance_fournie_PAC_DS_ECS(aQreq, aTheta_aval, Te_eq);
                    // Kept before Run_Ch runs, because Run_Ch overwrites Taux_Charge with its own
                    // rate.
                    Taux_charge_PAC_Ecs = Taux_Charge;
                    break;
                default:
                    throw new Exception(String.Format("Type_Systeme non valide dans {0}. Voulu : 0 (CET) ou 1 (PAC Double Service).", _Data.Name));
            }

            return Qfou;
        }

        #endregion

        #region IMoteur_Service_Chauffage Membres

        /// <summary>
        /// Cap on the Ch COP pivot. A declared COP becomes min(0.8 × COP, 3.5): for example, 4
        /// gives 3.2 and 5 gives 3.5, and without a declared value the pivot is 3.5 × 0.8 = 2.8.
        /// </summary>
        protected const double Val_util_max_Ch = 3.5;

        public double Pn_Gen_Ch { get; internal set; }
        public RT_Consommations_Energies Q_Cef_Ch { get; internal set; }
        /// <summary>
        /// Active axes read by interpolerDepuisMatriceAvalAmont. Each power method points them at
        /// the ECS or Ch axes before interpolating, so calling them in any order still uses the
        /// right axes.
        /// </summary>
        public double[] TableauValTempAmont { get; private set; }
        public double[] TableauValTempAval { get; private set; }
        public double[] TableauValTempAmont_Ch { get; private set; }
        public double[] TableauValTempAval_Ch { get; private set; }
        public double[,] TableauPerformance_Ch { get; private set; }
        public double[,] TableauPabs_Ch { get; private set; }
        /// <summary>
        /// Raw 5×7 Ch input matrices as parsed or built from the pivot.
        /// Construire_Matrices_COP_Pabs_Ch copies them into the public tables, fills zero cells and
        /// scales Pabs.
        /// </summary>
        protected double[,] _TableauPabs_Ch;
        protected double[,] _TableauPerformance_Ch;
        protected double[,] _TableauCOR_Ch;

        /// <summary>
        /// Serves the heating demand in two ways. Without a tank, the PAC serves it directly. With
        /// a tank, the tank discharges first, the PAC covers the rest directly, and then whatever
        /// power ratio is left charges the tank. The consumption, output, load and rejection of
        /// both PAC calls are added together at the end.
        /// </summary>
        public double Run_Ch(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            double Qcompr = 0;
            double Qfou = 0;
            double Wpivo = 0;
            double Phi_Rejet_PAC = 0;
            double Qfou_ball = 0;
            double Qcompr_ball = 0;
            double Wpivo_ball = 0;
            double Phi_Rejet_ball = 0;
            double theta_ball_moy = 0;
            double Wcircu_ball = 0;
            double Wcircu = 0;

            // Hot water has priority: for example, an available ratio of 1 with an ECS load of 0.3
            // leaves 0.7 for heating.
            aRat_puiDispo = aRat_puiDispo - Taux_charge_PAC_Ecs;
            switch (_Data.Ind_Stockage)
            {
                case PAC_Heliothermique_Data.E_Ind_Stockage_Ch.Sans_stockage_tampon_chauffage:
                    // Auxiliary power is scaled by the ratio left for heating.
                    Qfou = Calcul_puissance_fournie_PAC_DS_Ch(aQreq, aRat_puiDispo * Paux_commune_Ch, aTheta_aval, Te_eq, aRat_puiDispo);
                    // These values are copied out now because the next call to the Ch power method
                    // overwrites Q_cons, Taux_Charge and Phi_Rejet.
                    Qcompr = Q_cons;
                    Wpivo = Taux_Charge;
                    Phi_Rejet_PAC = Phi_Rejet;
                    Qrest_ch = Math.Max(aQreq - Qfou, 0);
                    Phi_vc = 0;
                    break;

                case PAC_Heliothermique_Data.E_Ind_Stockage_Ch.Avec_stockage_tampon_chauffage:
                    // The night maximum restarts on the first step and at hour 20, then grows
                    // through hours 21..23 and 0..9.
                    if (T_Simul.Valeur == 0)
                    {
                        Theta_aval_max_nuit = aTheta_aval;
                    }

                    if (Heure_Legal.Valeur == 20)
                    {
                        Theta_aval_max_nuit = aTheta_aval;
                    }

                    if ((Heure_Legal.Valeur > 20) || (Heure_Legal.Valeur < 10))
                    {
                        Theta_aval_max_nuit = Math.Max(aTheta_aval, Theta_aval_max_nuit);
                    }

			        //Condition 1 - Répercussion directe des apports de la PAC sur chauffage
                    Calcul_fourniture_chauffage_ballon_tampon(aQreq, aTheta_aval); //Attention, <Qrest_ch est calculé ici
                    // The PAC only sees what the tank discharge left, and Qrest_ch was set inside
                    // the discharge routine just above.
                    Qfou = Calcul_puissance_fournie_PAC_DS_Ch(Qrest_ch, aRat_puiDispo * Paux_commune_Ch, aTheta_aval, Te_eq, aRat_puiDispo);
				    Qcompr = Q_cons;
				    Wpivo = Taux_Charge;
				    Phi_Rejet_PAC = Phi_Rejet;
				    // Circulator power is taken as proportional to the load rate.
				    Wcircu = Wpivo * _Data.Pcircu_PAC_ball;
                    Qrest_ch = Math.Max(Qrest_ch - Qfou, 0);

				    //Condition 2 - Mise en charge du stockage tampon
				    double Usr_Pauxch_ball_PAC = aRat_puiDispo - Taux_Charge;
				    // For example, a night maximum of 45 and a DTe_eq of 12 give a charge target
				    // of 57.
				    Tcons_ball = Theta_aval_max_nuit + DTe_eq;
				    // Must run before the charge demand is computed, because Pe is added to it.
				    // The losses use the start-of-hour temperatures.
				    Calcul_pertes_stockage_tampon();

                    if ((int)_Data.Pos_stock_tampon == 0)
                    {
                        //Pertes thermiques dans le local où est implanté le stockage
                        Phi_vc = 0;
                    }
                    else
                    {
                        //Charges internes dans le local où est implanté le stockage
                        Phi_vc = Pe;
                    }

                    // Reads column i of Tz_i as left by the discharge, so it must follow
                    // Calcul_fourniture_chauffage_ballon_tampon.
                    Calcul_puissance_requise_ballon_tampon_PAC();
				    // Mean of stratum 1 after the discharge and at the start of the hour. Stratum
				    // 1 is where the charge routine draws the water it heats, so this mean serves
				    // as the downstream temperature for interpolation.
				    theta_ball_moy = (Tz_i[1, i] + Tz_h_moins_1[1]) / 2;
				    // Auxiliary power is 0 here because the direct call above already counted it,
				    // and the charge uses only the ratio the direct call left.
				    Qfou_ball = Calcul_puissance_fournie_PAC_DS_Ch(Qreq_ball, 0, theta_ball_moy, Te_eq, Usr_Pauxch_ball_PAC);
				    Qcompr_ball = Q_cons;
				    Wpivo_ball = Taux_Charge;
				    Phi_Rejet_ball = Phi_Rejet;
				    Wcircu_ball = Wpivo_ball * _Data.Pcircu_PAC_ball;
				    // Advances i further in Tz_i, applies the losses, mixes, and writes the result
				    // into Tz.
				    Calcul_temperatures_apres_apports_PAC_et_pertes(Qfou_ball);
                    break;

                default:
                    throw new Exception(String.Format("Ind_Stockage non valide dans {0}. Voulu : 0 (Sans stockage tampon) ou 1 (Avec stockage tampon).", _Data.Name));
            }

            //Calcul des trois consommations pour la PAC double service
            Q_cons = Qcompr + Qcompr_ball; // Prend en compte les apports à partir du ballon de stockage tampon de chauffage
            // Circulator power from the direct and the tank-charging runs, reported as auxiliary
            // consumption.
            Waux_Pro = Wcircu_ball + Wcircu;  // Pour les deux cas avec ou sans stockage tampon. La variable Wcircu_ball est initialisée à zéro dans le cas sans ballon
            // Electricity for heating counts compressor energy plus circulators, while Q_cons
            // alone excludes the circulators.
            Q_Cef_Ch[RT_Types_Energies.Electricite] = Q_cons + Waux_Pro;

            Q_fou = Qfou + Qfou_ball;
            // Sum of the direct and tank-charging load rates for this step.
            Taux_Charge = Wpivo + Wpivo_ball;  // La variable Wpivo_ball est initialisée à zéro dans le cas sans ballon
            // Demand left after the tank and the direct PAC output, never below 0.
            Qrest = Qrest_ch;

            // Le paramètre "Phi_Rejet" est une grandeur fournie pour information mais pas utilisée par la suite dans le calcul, elle reste à garder en mémoire
            Phi_Rejet = Phi_Rejet_PAC + Phi_Rejet_ball;
            Qprelec = 0.0;

            return Q_fou;
        }
		
        #endregion

        #region IMoteur_Generateur Membres

        /// <summary>
        /// Multipliers that spread a single pivot value across the table cells: _am_ factors scale
        /// the upstream columns and _av_ factors the downstream rows. Some are also reused as plain
        /// coefficients, for example Cnn_Pabs_av_35_45 (0.9) for justified values and
        /// Cnn_COP_av_35_25 (1.1) for justified Taux and UA.
        /// </summary>
        protected const double Cnn_COP_am_7_moins7 = 0.5;
        protected const double Cnn_COP_am_7_moins15 = 0.4;
        protected const double Cnn_COP_am_7_2 = 0.8;
        protected const double Cnn_COP_am_7_20 = 1.25;
        protected const double Cnn_COP_am_7_35 = 1.50;
        protected const double Cnn_COP_am_7_60 = 2.06;
        protected const double Cnn_COP_av_35_25 = 1.1;
        protected const double Cnn_COP_av_35_45 = 0.8;
        protected const double Cnn_COP_av_35_55 = 0.6400000000000001;
        protected const double Cnn_COP_av_35_65 = 0.5120000000000001;
        protected const double Cnn_Pabs_am_7_moins7 = 0.86;
        protected const double Cnn_Pabs_am_7_moins15 = 0.7912;
        protected const double Cnn_Pabs_am_7_2 = 0.95;
        protected const double Cnn_Pabs_am_7_20 = 1.13;
        protected const double Cnn_Pabs_am_7_35 = 1.28;
        protected const double Cnn_Pabs_am_7_60 = 1.53;
        protected const double Cnn_Pabs_av_35_25 = 1.09;
        protected const double Cnn_Pabs_av_35_45 = 0.9;
        protected const double Cnn_Pabs_av_35_55 = 0.8235;
        protected const double Cnn_Pabs_av_35_65 = 0.7493850000000001;

        /// <summary>
        /// Double-service hot-water output. It interpolates capacity from the ECS tables, runs only
        /// inside the hourly window with Te_eq above -7 and a positive demand, and models absorbed
        /// power with a continuous-compressor or an intermittent law. Unlike the heating version,
        /// it also sets Qrest, Pmax and R_fonctecs.
        /// </summary>
        private double Calcul_puissance_fournie_PAC_DS_ECS(double ipQreq, double ipTheta_aval, double ipTheta_amont)
        {
            double Ensemble_Pelec;
            double Pu_pivo_fou;
            double _Pu_fou_pivo_max = 0;

            // Cleared here, then set again by Run_Ecs from Taux_Charge once this method returns.
            Taux_charge_PAC_Ecs = 0;

            // Switches the interpolation axes to the ECS ones before the two lookups below.
            TableauValTempAmont = TableauValTempAmont_Ecs;
            TableauValTempAval = TableauValTempAval_Ecs;

            double Taux_charge;
            double QnonPEC;
            double _pelec;
            double Pu_pivo_compr;

            //Calcul de la puissance fournie par la PAC double service pour le fonctionnement en mode ECS
            // Q_req/Rdim
            double Qreq_act = ipQreq / _Data.Rdim;

            // Rp = hp * Rp_max
            double hp = interpolerDepuisMatriceAvalAmont(TableauPerformance_Ecs, ipTheta_amont, ipTheta_aval);

            // Rs = hs * Pabs_max
            double Rs = interpolerDepuisMatriceAvalAmont(TableauPabs_Ecs, ipTheta_amont, ipTheta_aval);

            // Pu_fou_pivo_max = Rs * Rp
            _Pu_fou_pivo_max = Rs * hp;

            // Indice pour accès aux valeurs choisies par l'utilisateur
            int _Id_Mois = (int)IMOIS.Valeur;

            // Both hour bounds are inclusive. For example, with Debut 10 and Fin 21, hours 10
            // through 21 qualify, but only while Te_eq is above -7 and there is demand.
            if ((Heure_Legal.Valeur >= Debut_fonct[_Id_Mois]) && (Heure_Legal.Valeur <= Fin_fonct[_Id_Mois]) && (Te_eq > -7) && (Qreq_act > 0))
            {
                // Puissance utile fournie (répercussion directe)
                Pu_pivo_fou = Math.Min(Qreq_act, _Pu_fou_pivo_max); // kW

                // Besoin non satisfait
                QnonPEC = Qreq_act - Pu_pivo_fou; // kW

                // Puissance thermique maximale que la PAC pourrait fournir en régime continu à ces UEA
                double _Pu_cont_pivo_pivo_max = mLRContmin * _Pu_fou_pivo_max; // kW

                // Taux de charge
                Taux_charge = (Pu_pivo_fou / _Pu_fou_pivo_max);
                // Example: with a capacity of 10, mLRContmin 0.4 and a delivery of 2, Taux_charge
                // is 0.2 and LRProg is 0.5. Auxiliary power is Taux_charge × Paux when IdEcs_Seul
                // is not 1, and the full Paux when it is.
                double LRProg = (Pu_pivo_fou / _Pu_cont_pivo_pivo_max);

                // Consommation auxiliaire base régime continu [kW]                                                               
                double Paux_base_fct_cont = (Taux_charge * Paux_commune_Ch) + (((IdEcs_Seul == 1 ? 1.0 : 0.0) * (1 - Taux_charge)) * Paux_commune_Ch);

                // Puissance absorbée à pleine charge hors auxiliaires [kW] 
                double P_Abs_P_plnch = (Rs - Paux_commune_Ch);
                // A ratio built from the pivot absorbed power without auxiliaries. With the on/off
                // defaults (mLRContmin = mCCP_LRContmin = 1), it reduces to exactly 1.
                double puiss_absorbee_maxPP = (mLRContmin * P_Abs_P_plnch) * mCCP_LRContmin / (mLRContmin * Rs - (mCCP_LRContmin * Paux_commune_Ch));

                // Performance à pleine charge
                double pelec_maxPP = _Pu_fou_pivo_max / P_Abs_P_plnch;

                // Performance modulée au taux de charge minimal en régime continu
                double _p_max = pelec_maxPP * puiss_absorbee_maxPP; // Puissance absorbée, modulée sur le cycle de charge partielle

                // The continuous law applies only to declared continuous-mode compressors running
                // at or above the minimum continuous output. Everything else uses the intermittent
                // law.
                if ((_Data.Statut_Fonct_Part_Ch == PAC_Heliothermique_Data.E_Valeur_Declaree_Defaut.Valeur_Declaree) &&
                    (_Data.Fonctionnement_Compresseur_Ch == PAC_Heliothermique_Data.E_Fonctionnement_Compresseur.Fonctionnement_mode_continu_compresseur) &&
                   (Pu_pivo_fou >= _Pu_cont_pivo_pivo_max))
                {
                    // En cas de fonctionnement continu du compresseur
                    double _pe_maxPP_cont = pelec_maxPP * (1 + ((puiss_absorbee_maxPP - 1) * ((1 - Taux_charge) / (1 - mLRContmin))));

                    // Puissance électrique absorbée modulée
                    _pelec = (Pu_pivo_fou / _pe_maxPP_cont);

                    // Part intermittente de puissance électrique absorbée
                    Pu_pivo_compr = 0;
                }
                else
                {
                    // Pas de fonctionnement continu du compresseur
                    double _pe_cont = _Pu_cont_pivo_pivo_max / _p_max;

                    // Puissance électrique absorbée modulée
                    _pelec = (_pe_cont) * (1 - ((mLRContmin - Taux_charge) / (mLRContmin)));

                    // Cas intermittent
                    double _NP = 0.50; // Puis.brulé / puis. th. fourn. PAC
                    // In this branch, _pelec simplifies to _pe_cont × LRProg, and the cycling term
                    // _pe_cont × 0.5 × LRProg × (1 − LRProg) / 26 peaks at LRProg 0.5 and vanishes
                    // at 0 and 1.
                    double _NT = 26; // Temperature ambiante retenue pour le calcul

                    // Calcul de la puissance instantanée brûlée hors cycle
                    Pu_pivo_compr = _pe_cont * (_NP * LRProg * (1 - LRProg) / _NT);
                }

                // Calcul de la puissance totale absorbée 
                Ensemble_Pelec = _pelec + Paux_base_fct_cont + Pu_pivo_compr;
            }
            else
            {
                // Cas où la PAC ne fonctionne pas
                if (this.IdEcs_Seul == 1)
                {
                    // When off, auxiliary power is still charged if IdEcs_Seul is 1, and the whole
                    // demand is left unmet.
                    Ensemble_Pelec = Paux_commune_Ch;
                    Pu_pivo_fou = 0;
                    _Pu_fou_pivo_max = 0;
                    Taux_charge = 0;
                    QnonPEC = Qreq_act;
                }
                else
                {
                    Ensemble_Pelec = 0;
                    Pu_pivo_fou = 0;
                    _Pu_fou_pivo_max = 0;
                    Taux_charge = 0;
                    QnonPEC = Qreq_act;
                }
                _pelec = 0;
                Pu_pivo_compr = 0;
            }

            // The ECS mode reports no internal gains.
            Phi_vc = 0.0;

            // Per-unit powers are multiplied back by Rdim, which the demand was divided by at
            // entry.
            Q_cons = (Ensemble_Pelec * _Data.Rdim);
            Q_Cef_Ecs[RT_Types_Energies.Electricite] = Q_cons;

            double Q_fou = (Pu_pivo_fou * _Data.Rdim);

            this.Q_fou = Q_fou;
            this.Taux_Charge = Taux_charge;

            // Unmet demand scaled back by Rdim. Phi_Rejet below reads this.Q_fou just assigned,
            // and Math.Min with 0 keeps its bracket at or below zero.
            this.Qrest = QnonPEC * _Data.Rdim;

            // Puissance thermique récupérée
            this.Phi_Rejet = _Data.Rdim * Math.Min(0, _pelec + Pu_pivo_compr - this.Q_fou);
            this.R_fonctecs = 0;
            // Pmax is 0 in the off case because _Pu_fou_pivo_max was reset there.
            this.Pmax = _Pu_fou_pivo_max;
            this.Qprelec = 0;
            this.Waux_Pro = 0;

            return Q_fou;
        }

        /// <summary>
        /// CET output. It computes its own equivalent temperature locally without touching Te_eq,
        /// interpolates capacity from the ECS tables, runs inside the CET hour window above -7, and
        /// always adds Paux_Ecs.
        /// </summary>
        private double Calcul_puissance_fournie_PAC_CET(double ipQreq, double ipTheta_aval)
        {
            #region Calcul de la température équivalent du local pour la PAC en mode CET (ou Vidange)

            double _Ray_min_sur_surface;
            // Example: at Hs 0, Te_ciel −5, Theta_ext 5 and Beta 0, the radiation term is 5.5 ×
            // (−10) × 1 = −55.
            if (Hs.Valeur < 0.01)
                _Ray_min_sur_surface = 5.5 * (Te_ciel.Valeur - Theta_ext.Valeur) * Math.Max(Math.Cos(_Data.Beta * Math.PI / 180), 0); // mettre l'angle en rad
            else
                _Ray_min_sur_surface = 0;

            // Continuing the example with Isr_star 0: 0.02 × (−55) + 5 = 3.9. This value stays
            // local, so Run_Ch never sees it.
            double _Te_eq = 0.02 * (_Ray_min_sur_surface + 1.0 * Isr_star) + Theta_ext.Valeur;

            //Tableau en entrée de la PAC Cet
            TableauValTempAmont = TableauValTempAmont_Ecs;
            TableauValTempAval = TableauValTempAval_Ecs;
            #endregion Calcul de la température équivalent du local pour la PAC en mode CET
            
            #region Calcul de la puissance fournie par la PAC en mode CET

            // Both equal 1, so the apparent full-load power below collapses to Rs, and the
            // modulated power becomes Rs × load rate.
            const double Ks = 1.0;
            const double LRContmin_CET = 1.0;

            //Q_req/Rdim
            double Qreq_act = ipQreq / _Data.Rdim;

            // Rp = hp * Rp_max
            double hp = interpolerDepuisMatriceAvalAmont(TableauPerformance_Ecs, _Te_eq, ipTheta_aval);

            // Rs = hs * Pabs_max
            double Rs = interpolerDepuisMatriceAvalAmont(TableauPabs_Ecs, _Te_eq, ipTheta_aval);

            // Pu_fou_pivo_max = Rs * Rp
            double _Pu_fou_pivo_max = Rs * hp;

            //Indice pour accès aux valeurs choisies par l'utilisateur
            int Id_Mois = (int)IMOIS.Valeur;

            //Condition de température extérieure minimale nécessaire pour utiliser le fonctionnement CET (Commande Electrique de Température) ou Vidange
            double _P_Abs_C;
            // The CET window comes from Debut_fonct/Fin_fonct, which Initialise filled with the
            // CET hours.
            if ((Heure_Legal.Valeur >= Debut_fonct[Id_Mois]) && (Heure_Legal.Valeur <= Fin_fonct[Id_Mois]))
            {
                if (_Te_eq > -7)
                    _P_Abs_C = _Pu_fou_pivo_max;
                else
                    _P_Abs_C = 0;
            }
            else
                _P_Abs_C = 0;
     
            // Delivery is the demand capped by the capacity, or 0 outside the window.
            double _Ps_CET = Math.Min(Qreq_act, _P_Abs_C);

            // Taux de charge
            double _LR_CET = _Ps_CET / _Pu_fou_pivo_max;

            // Puissance absorbable à pleine charge apparente
            double _pPP_CET = _Pu_fou_pivo_max * Ks;
            // _CCP_CET = (Pmax × Ks) / (hp × Ks) = Rs. For example, Rs 2000 at a load of 0.5 gives
            // _pelec_CET 1000 plus the cycling term 2000 × 0.5 × 0.25 / 26 ≈ 9.6.
            double _COP_au_dela_de_KSCOP_LR100 = hp * Ks;

            // Puissance absorbée apparente
            double _CCP_CET = _pPP_CET / _COP_au_dela_de_KSCOP_LR100;

            // Puissance électrique absorbée modulée
            double _pelec_CET = _CCP_CET * (1 - (LRContmin_CET - _LR_CET) / LRContmin_CET);

            // Cas intermittent
            double _Pcompr_CET = _CCP_CET * (0.5 * _LR_CET * (1 - _LR_CET)) / 26;

            // Determination de la puissance absorbée [kW]
            double Ensemble_Pelec = _pelec_CET + Paux_Ecs + _Pcompr_CET;

            // The heat delivered equals the capped delivery.
            double Ensemble_Qw = _Ps_CET;

            double _Qcons = Ensemble_Pelec * _Data.Rdim;

            // Calcul du taux de charge apparent de la PAC en mode CET
            double _Stc_CET = _Ps_CET / _Pu_fou_pivo_max;
            double _Wauxp = 0;

            double Q_fou = Ensemble_Qw * _Data.Rdim;

            // CET reports no unmet demand.
            double _Qrest = 0;

            // Puissance thermique récupérée
            double _Att_rej = Math.Min(0, Ensemble_Pelec - Ensemble_Qw) * _Data.Rdim;
            #endregion

            //Calcul des énergies consommées pour la PAC CET
            Q_Cef_Ecs[RT_Types_Energies.Electricite] = _Qcons;

            this.R_fonctecs = Taux_Charge;
            this.Phi_vc = 0;
            this.Q_cons = _Qcons;
            this.Q_fou = Q_fou;

            this.Qprelec = 0;
            this.Qrest = _Qrest;
            this.Taux_Charge = _Stc_CET;
            this.Waux_Pro = _Wauxp;
            this.Phi_Rejet = _Att_rej;

            // Row 4 is the 45 downstream row and column 2 the 7 upstream column, which is the
            // pivot point. The Pabs table already carries the factor 1000.
            Pn_Gen_Ecs = this.TableauPabs_Ecs[4, 2] * this.TableauPerformance_Ecs[4, 2];

            // Pn_Gen_Ecs just above reduces to Pabs pivot (×1000) × COP pivot, because row 4,
            // column 2 of both ECS tables holds the unscaled pivots.
            this.Pmax = _Pu_fou_pivo_max;
            return Q_fou;
        }

        /// <summary>
        /// Heating output of the double-service PAC. Capacity is interpolated from the Ch tables
        /// and capped by the available power ratio, and the same continuous or intermittent law as
        /// in hot water is used, with the emitter's Dfou0 as cycling divisor. It returns the heat
        /// delivered but leaves the Q_fou property to Run_Ch.
        /// </summary>
        private double Calcul_puissance_fournie_PAC_DS_Ch(double ipQreq, double ipPauxCh, double ipTheta_aval, double ipTheta_amont, double ipRat_puiDispo)
        {
            double Ensemble_Pelec;
            double Pu_pivo_fou;
            double _Pu_fou_pivo_max = 0;

            // Switches to the 5×7 Ch axes before interpolating.
            TableauValTempAmont = TableauValTempAmont_Ch;
            TableauValTempAval = TableauValTempAval_Ch;

            double Taux_charge;
            double _pelec;
            double Pu_pivo_compr;

            //Calcul de la puissance fournie par la PAC double service pour le fonctionnement en mode chauffage
            // Q_req/Rdim
            double Qreq_act = ipQreq / _Data.Rdim;

            // Rp = hp * Rp_max
            double hp = interpolerDepuisMatriceAvalAmont(TableauPerformance_Ch, ipTheta_amont, ipTheta_aval);

            // Rs = hs * Pabs_max
            double Rs = interpolerDepuisMatriceAvalAmont(TableauPabs_Ch, ipTheta_amont, ipTheta_aval);

            // Pu_fou_pivo_max = Rs * Rp
            _Pu_fou_pivo_max = Rs * hp;

            // Whether the PAC runs depends on demand, the available ratio and the temperature
            // limits, not on the hourly window.
            if (DeterminerPacEstSolliciteeEtFonctionnelleCh(ipRat_puiDispo, Qreq_act, ipTheta_aval, ipTheta_amont))
            {
                // Puissance utile fournie, limitée par la part de puissance disponible
                Pu_pivo_fou = Math.Min(Qreq_act, _Pu_fou_pivo_max * ipRat_puiDispo); // kW

                // Puissance thermique maximale que la PAC pourrait fournir en régime continu
                double _Pu_cont_pivo_pivo_max = mLRContmin * _Pu_fou_pivo_max; // kW

                // Taux de charge
                Taux_charge = (Pu_pivo_fou / _Pu_fou_pivo_max);
                // Delivery is capped by Pmax × ratio. For example, a capacity of 10 with a ratio
                // of 0.5 caps it at 5.
                double LRProg = (Pu_pivo_fou / _Pu_cont_pivo_pivo_max);

                // Puissance absorbée à pleine charge hors auxiliaires [kW] 
                double P_Abs_P_plnch = (Rs - Paux_commune_Ch);
                double puiss_absorbee_maxPP = (mLRContmin * P_Abs_P_plnch) * mCCP_LRContmin / (mLRContmin * Rs - (mCCP_LRContmin * Paux_commune_Ch));

                // Performance à pleine charge
                double pelec_maxPP = _Pu_fou_pivo_max / P_Abs_P_plnch;

                // Performance modulée au taux de charge minimal en régime continu
                double _p_max = pelec_maxPP * puiss_absorbee_maxPP;

                // Same choice of law as in hot water: continuous only when declared and the output
                // reaches mLRContmin × capacity.
                if ((_Data.Statut_Fonct_Part_Ch == PAC_Heliothermique_Data.E_Valeur_Declaree_Defaut.Valeur_Declaree) &&
                    (_Data.Fonctionnement_Compresseur_Ch == PAC_Heliothermique_Data.E_Fonctionnement_Compresseur.Fonctionnement_mode_continu_compresseur) &&
                   (Pu_pivo_fou >= _Pu_cont_pivo_pivo_max))
                {
                    // En cas de fonctionnement continu du compresseur
                    double _pe_maxPP_cont = pelec_maxPP * (1 + ((puiss_absorbee_maxPP - 1) * ((1 - Taux_charge) / (1 - mLRContmin))));

                    // Puissance électrique absorbée modulée
                    _pelec = (Pu_pivo_fou / _pe_maxPP_cont);

                    // Part intermittente de puissance électrique absorbée
                    Pu_pivo_compr = 0;
                }
                else
                {
                    // Pas de fonctionnement continu du compresseur
                    double _pe_cont = _Pu_cont_pivo_pivo_max / _p_max;

                    // Puissance électrique absorbée modulée
                    _pelec = (_pe_cont) * (1 - ((mLRContmin - Taux_charge) / (mLRContmin)));

                    // Cas intermittent
                    double _NP = 0.50;
                    // Each emitter type maps to its own divisor. Systemes_a_air uses 2 and floors
                    // use 32, so at LRProg 0.5 the cycling term is 0.0625 × _pe_cont for air and
                    // about 0.0039 × _pe_cont for floors.
                    double _Dfou0 = _listeCorrespondanceTypoEmetteurDfou0[_Data.Typo_Emetteur_Ch];

                    Pu_pivo_compr = _pe_cont * (_NP * LRProg * (1 - LRProg) / _Dfou0);
                }

                // Calcul de la puissance totale absorbée 
                Ensemble_Pelec = _pelec + ipPauxCh + Pu_pivo_compr;
            }
            else
            {
                // When idle, the auxiliary power passed in is still consumed: ratio × Paux for the
                // direct call, and 0 for tank charging.
                Ensemble_Pelec = ipPauxCh;
                Pu_pivo_fou = 0;
                _Pu_fou_pivo_max = 0;
                Taux_charge = 0;
                Pu_pivo_compr = 0;
                _pelec = 0;
            }

            // Only Q_cons, Taux_Charge and Phi_Rejet are published here. The caller must capture
            // them before calling again.
            Q_cons = Ensemble_Pelec * _Data.Rdim;
            double Qfou = Pu_pivo_fou * _Data.Rdim;
            Taux_Charge = Taux_charge;
            Phi_Rejet = _Data.Rdim * Math.Min(0, _pelec + Pu_pivo_compr - Q_fou);
            return Qfou;
        }

        /// <summary>
        /// Returns false for zero demand or a zero available ratio, then applies the limit rule
        /// chosen in _Data.Lim_Theta_Ch.
        /// </summary>
        private bool DeterminerPacEstSolliciteeEtFonctionnelleCh(double ipRat_puiDispo, double ipQreq_act, double ipTheta_aval, double ipThetaAmont)
        {
            // Pas de sollicitation ou pas de puissance disponible
            if (ipQreq_act == 0 || ipRat_puiDispo == 0)
            {
                return false;
            }

            switch (_Data.Lim_Theta_Ch)
            {
                case PAC_Heliothermique_Data.E_Lim_Theta.Limite_Thetamax_et_Thetamin:
                    // This rule blocks only when both are out of range. With a minimum upstream of
                    // 0 and a maximum downstream of 55, upstream −3 and downstream 50 still runs.
                    return !(ipThetaAmont < _Data.Theta_Min_Am_Ch && ipTheta_aval > _Data.Theta_Max_Av_Ch);

                case PAC_Heliothermique_Data.E_Lim_Theta.Limite_Thetamax_ou_Thetamin:
                    // This rule blocks when either is out of range, so the same −3/50 case does
                    // not run.
                    return !(ipThetaAmont < _Data.Theta_Min_Am_Ch || ipTheta_aval > _Data.Theta_Max_Av_Ch);

                default:
                    // Any other limit setting imposes no temperature limit.
                    return true;
            }
        }

        #endregion


        #region Méthodes d'initialisation
        /// <summary>
        /// Must run once before the Run_ methods. It fills the ECS tables and the hour windows for
        /// both system types, Paux_Ecs only for CET, and the Ch parameters, tables, tank and
        /// Paux_commune_Ch only for PAC_DS.
        /// </summary>
        public void Initialise()
        {
            #region Initialisation des matrices de puissance absorbée et de performance à pleine charge pour la PAC en mode ECS

            // Initialisation des matrices pour mode ECS
            double ipCOP_pivot;
            double ipPabs_pivot;

            // The ECS COP pivot depends on its status. A declared COP of 3.5 becomes min(2.8, 2.5)
            // = 2.5, a justified value is multiplied by 0.9, and the default is 2.0.
            switch (_Data.Statut_Performances_Ecs)
            {
                case PAC_Heliothermique_Data.E_Statut_Performances.Certifie:
                    ipCOP_pivot = _Data.COP_pivot_Ecs;  // car certifié 
                    break;
                case PAC_Heliothermique_Data.E_Statut_Performances.Justifie:
                    ipCOP_pivot = _Data.COP_pivot_Ecs * Cnn_Pabs_av_35_45;
                    break;
                case PAC_Heliothermique_Data.E_Statut_Performances.Declare:
                    ipCOP_pivot = Math.Min(_Data.COP_pivot_Ecs * 0.8, COP_util_max_Ecs);
                    break;
                case PAC_Heliothermique_Data.E_Statut_Performances.Defaut:
                    ipCOP_pivot = 2.0;
                    break;
                default:
                    throw new Exception(String.Format("Statut_Performances non valide dans {0}. Voulu : 0 (Certifie) ou 1 (Justifie).", _Data.Name));
            }

            // The Pabs pivot is multiplied by 1000 here, so every ECS Pabs cell carries that
            // factor.
            ipPabs_pivot = _Data.Pabs_pivot_Ecs * 1000;

            // The axes must stay in ascending order, because PointInterpolationTheta scans them
            // for the first value at or above the target.
            TableauValTempAmont_Ecs = new double[6] { -7, 2, 7, 20, 35, 60 };
            TableauValTempAval_Ecs = new double[7] { 5, 15, 25, 35, 45, 55, 65 };

            double _COP_am_7_moins7 = Cnn_COP_am_7_moins7;
            double _COP_am_7_2 = Cnn_COP_am_7_2;
            double _COP_am_7_20 = Cnn_COP_am_7_20;
            double _COP_am_7_35 = Cnn_COP_am_7_35;
            double _COP_am_7_60 = Cnn_COP_am_7_60;
            // Downstream-row factors, taken relative to the 45 row, which itself is unscaled.
            double _COP_av_45_5 = 1.8;
            double _COP_av_45_15 = 1.6;
            double _COP_av_45_25 = 1.4;
            double _COP_av_45_35 = 1.2;
            double _COP_av_45_55 = 0.8;
            double _COP_av_45_65 = 0.6;

            double _Pabs_am_7_moins7 = Cnn_Pabs_am_7_moins7;
            double _Pabs_am_7_2 = Cnn_Pabs_am_7_2;
            double _Pabs_am_7_20 = Cnn_Pabs_am_7_20;
            double _Pabs_am_7_35 = Cnn_Pabs_am_7_35;
            double _Pabs_am_7_60 = Cnn_Pabs_am_7_60;
            double _Pabs_av_45_5 = 1.4;
            double _Pabs_av_45_15 = 1.3;
            double _Pabs_av_45_25 = 1.2;
            double _Pabs_av_45_35 = Cnn_COP_av_35_25;
            double _Pabs_av_45_55 = Cnn_Pabs_av_35_45;
            double _Pabs_av_45_65 = 0.8;

            // Cell [row, column] = pivot × upstream factor × downstream factor, with row 4 and
            // column 2 unscaled. For example, [0, 0] with a pivot of 2.5 is 2.5 × 0.5 × 1.8 =
            // 2.25.
            TableauPerformance_Ecs = new double[,]
            {
                {ipCOP_pivot * _COP_am_7_moins7 * _COP_av_45_5, ipCOP_pivot * _COP_am_7_2 * _COP_av_45_5, ipCOP_pivot * _COP_av_45_5, ipCOP_pivot * _COP_am_7_20 * _COP_av_45_5, ipCOP_pivot * _COP_am_7_35 * _COP_av_45_5, ipCOP_pivot * _COP_am_7_60 * _COP_av_45_5},
                {ipCOP_pivot * _COP_am_7_moins7 * _COP_av_45_15, ipCOP_pivot * _COP_am_7_2 * _COP_av_45_15, ipCOP_pivot * _COP_av_45_15, ipCOP_pivot * _COP_am_7_20 * _COP_av_45_15, ipCOP_pivot * _COP_am_7_35 * _COP_av_45_15, ipCOP_pivot * _COP_am_7_60 * _COP_av_45_15},
                {ipCOP_pivot * _COP_am_7_moins7 * _COP_av_45_25, ipCOP_pivot * _COP_am_7_2 * _COP_av_45_25, ipCOP_pivot * _COP_av_45_25, ipCOP_pivot * _COP_am_7_20 * _COP_av_45_25, ipCOP_pivot * _COP_am_7_35 * _COP_av_45_25, ipCOP_pivot * _COP_am_7_60 * _COP_av_45_25},
                {ipCOP_pivot * _COP_am_7_moins7 * _COP_av_45_35, ipCOP_pivot * _COP_am_7_2 * _COP_av_45_35, ipCOP_pivot * _COP_av_45_35, ipCOP_pivot * _COP_am_7_20 * _COP_av_45_35, ipCOP_pivot * _COP_am_7_35 * _COP_av_45_35, ipCOP_pivot * _COP_am_7_60 * _COP_av_45_35},
                {ipCOP_pivot * _COP_am_7_moins7, ipCOP_pivot * _COP_am_7_2, ipCOP_pivot, ipCOP_pivot * _COP_am_7_20, ipCOP_pivot * _COP_am_7_35, ipCOP_pivot * _COP_am_7_60},
                {ipCOP_pivot * _COP_am_7_moins7 * _COP_av_45_55, ipCOP_pivot * _COP_am_7_2 * _COP_av_45_55, ipCOP_pivot * _COP_av_45_55, ipCOP_pivot * _COP_am_7_20 * _COP_av_45_55, ipCOP_pivot * _COP_am_7_35 * _COP_av_45_55, ipCOP_pivot * _COP_am_7_60 * _COP_av_45_55},
                {ipCOP_pivot * _COP_am_7_moins7 * _COP_av_45_65, ipCOP_pivot * _COP_am_7_2 * _COP_av_45_65, ipCOP_pivot * _COP_av_45_65, ipCOP_pivot * _COP_am_7_20 * _COP_av_45_65, ipCOP_pivot * _COP_am_7_35 * _COP_av_45_65, ipCOP_pivot * _COP_am_7_60 * _COP_av_45_65}
            };

            // Built like the COP table, from the Pabs pivot (already ×1000) and the Pabs factors.
            TableauPabs_Ecs = new double[,]
            {
                {ipPabs_pivot * _Pabs_am_7_moins7 * _Pabs_av_45_5, ipPabs_pivot * _Pabs_am_7_2 * _Pabs_av_45_5, ipPabs_pivot * _Pabs_av_45_5, ipPabs_pivot * _Pabs_am_7_20 * _Pabs_av_45_5, ipPabs_pivot * _Pabs_am_7_35 * _Pabs_av_45_5, ipPabs_pivot * _Pabs_am_7_60 * _Pabs_av_45_5},
                {ipPabs_pivot * _Pabs_am_7_moins7 * _Pabs_av_45_15, ipPabs_pivot * _Pabs_am_7_2 * _Pabs_av_45_15, ipPabs_pivot * _Pabs_av_45_15, ipPabs_pivot * _Pabs_am_7_20 * _Pabs_av_45_15, ipPabs_pivot * _Pabs_am_7_35 * _Pabs_av_45_15, ipPabs_pivot * _Pabs_am_7_60 * _Pabs_av_45_15},
                {ipPabs_pivot * _Pabs_am_7_moins7 * _Pabs_av_45_25, ipPabs_pivot * _Pabs_am_7_2 * _Pabs_av_45_25, ipPabs_pivot * _Pabs_av_45_25, ipPabs_pivot * _Pabs_am_7_20 * _Pabs_av_45_25, ipPabs_pivot * _Pabs_am_7_35 * _Pabs_av_45_25, ipPabs_pivot * _Pabs_am_7_60 * _Pabs_av_45_25},
                {ipPabs_pivot * _Pabs_am_7_moins7 * _Pabs_av_45_35, ipPabs_pivot * _Pabs_am_7_2 * _Pabs_av_45_35, ipPabs_pivot * _Pabs_av_45_35, ipPabs_pivot * _Pabs_am_7_20 * _Pabs_av_45_35, ipPabs_pivot * _Pabs_am_7_35 * _Pabs_av_45_35, ipPabs_pivot * _Pabs_am_7_60 * _Pabs_av_45_35},
                {ipPabs_pivot * _Pabs_am_7_moins7, ipPabs_pivot * _Pabs_am_7_2, ipPabs_pivot, ipPabs_pivot * _Pabs_am_7_20, ipPabs_pivot * _Pabs_am_7_35, ipPabs_pivot * _Pabs_am_7_60},
                {ipPabs_pivot * _Pabs_am_7_moins7 * _Pabs_av_45_55, ipPabs_pivot * _Pabs_am_7_2 * _Pabs_av_45_55, ipPabs_pivot * _Pabs_av_45_55, ipPabs_pivot * _Pabs_am_7_20 * _Pabs_av_45_55, ipPabs_pivot * _Pabs_am_7_35 * _Pabs_av_45_55, ipPabs_pivot * _Pabs_am_7_60 * _Pabs_av_45_55},
                {ipPabs_pivot * _Pabs_am_7_moins7 * _Pabs_av_45_65, ipPabs_pivot * _Pabs_am_7_2 * _Pabs_av_45_65, ipPabs_pivot * _Pabs_av_45_65, ipPabs_pivot * _Pabs_am_7_20 * _Pabs_av_45_65, ipPabs_pivot * _Pabs_am_7_35 * _Pabs_av_45_65, ipPabs_pivot * _Pabs_am_7_60 * _Pabs_av_45_65}
            };
            #endregion

            #region Calcul des débuts et fins de fonctionnement
            // Calcul des dates de début et de fin de fonctionnement en ECS

            switch (_Data.Type_Systeme)
            {
                // CET window: 10 to 18 in entries 1–3 and 10–12, and 11 to 17 in entries 4–9.
                // Entry 0 is unused.
                case PAC_Heliothermique_Data.E_Type_Systeme.CET:

                    ////Toutes les dates de début et de fin de fonctionnement sont précisées pour chaque mois dans cette option horaire
                    Debut_fonct = new double[13] { 0, 10, 10, 10, 11, 11, 11, 11, 11, 11, 10, 10, 10 };
                    Fin_fonct = new double[13] { 0, 18, 18, 18, 17, 17, 17, 17, 17, 17, 18, 18, 18 };
                    break;

                case PAC_Heliothermique_Data.E_Type_Systeme.PAC_DS:
                    // The double-service window depends on the clock: both clocks start at 10 or
                    // 11 and end at 21 or 18. Any other value throws.
                    switch (_Data.Type_horloge)
                    {
                        //Choix de l'utilisateur concernant le type d'horloge
                        //Dates de début et de fin choisie pour l'horloge 1
                        case PAC_Heliothermique_Data.E_Horloge.Horloge_1:
                            Debut_fonct = new double[13] { 0, 10, 10, 10, 11, 11, 11, 11, 11, 11, 10, 10, 10 };
                            Fin_fonct = new double[13] { 0, 21, 21, 21, 21, 21, 21, 21, 21, 21, 21, 21, 21 };
                            break;

                        //Dates de début et de fin choisie pour l'horloge 2
                        case PAC_Heliothermique_Data.E_Horloge.Horloge_2:   
                            Debut_fonct = new double[13] { 0, 10, 10, 10, 11, 11, 11, 11, 11, 11, 10, 10, 10 };
                            Fin_fonct = new double[13] { 0, 18, 18, 18, 18, 18, 18, 18, 18, 18, 18, 18, 18 };
                            break;

                        default:
                            throw new Exception(String.Format("Type_horloge non valide dans {0}. Voulu : 0 (Horloge 1 : 10/21h hiver et 11/21h été) ou 1 (Horloge 2 : : 10/18h hiver et 11/18h été).", _Data.Name));
                    }
                    break;
                default:
                    throw new Exception(String.Format("Type_Systeme non valide dans {0}. Voulu : 0 (CET) ou 1 (PAC Double Service).", _Data.Name));
            }
            #endregion

            #region Initialisation pour la fonction Vidange
            // Calcul du taux de consommation de l'auxiliaire électrique utilisé en mode Vidange

            double Taux;
            // For CET only, Paux_Ecs = Pabs pivot × Taux × 1000. Otherwise it keeps its initial 0.
            if (_Data.Type_Systeme == PAC_Heliothermique_Data.E_Type_Systeme.CET)
            {
                switch (_Data.Statut_Taux_Ecs)
                {
                    case PAC_Heliothermique_Data.E_Valeur_Certifie_Justifiee_Defaut.Valeur_Certifiee:
                        Taux = _Data.Taux_Ecs;
                        break;
                    case PAC_Heliothermique_Data.E_Valeur_Certifie_Justifiee_Defaut.Valeur_Justifiee:
                        Taux = _Data.Taux_Ecs * Cnn_COP_av_35_25;
                        break;
                    case PAC_Heliothermique_Data.E_Valeur_Certifie_Justifiee_Defaut.Valeur_Par_Defaut:
                        Taux = 0.02;
                        break;
                    default:
                        throw new Exception(String.Format("Statut_Taux non valide dans {0}. Voulu : 0 (Certifie) ou 1 (Justifie) ou 2 (Par défaut).", _Data.Name));
                }

                // For example, a Pabs pivot of 2 with the default rate of 0.02 gives 40.
                Paux_Ecs = _Data.Pabs_pivot_Ecs * Taux * 1000;
            }
            #endregion

            #region Consommation d'auxiliaires en mode chauffage
            if (_Data.Type_Systeme == PAC_Heliothermique_Data.E_Type_Systeme.PAC_DS)
            {

                #region Détermination des paramètres du régime continu - Fct_Cont - ChoixUtilisateur ou Defaut

                // Sets mLRContmin and mCCP_LRContmin. Only a declared continuous-mode compressor
                // takes values from _Data: as given, justified (+0.05 and ×0.9), or default (0.4
                // and 1). Every other case uses 1 and 1.
                switch(_Data.Statut_Fonct_Part_Ch)
                {
                    case PAC_Heliothermique_Data.E_Valeur_Declaree_Defaut.Valeur_Declaree:

                        switch (_Data.Fonctionnement_Compresseur_Ch)
                        {
                            case PAC_Heliothermique_Data.E_Fonctionnement_Compresseur.Fonctionnement_mode_continu_compresseur:

                                // Les données LRcontmin_Ch, CCP_LRcontmin_Ch et Pabs_pivot_Ecs sont obligatoires
                                // Soit elles sont données
                                // Soit elles sont déterminées par calcul à partir d'un COP à pleine charge et d'une Pabs_pivot

                                switch (_Data.Statut_Fonctionnement_Continu_Ch)
                                {
                                    case PAC_Heliothermique_Data.E_Valeur_Certifie_Justifiee_Defaut.Valeur_Certifiee:
                                        mLRContmin = _Data.LRcontmin_Ch;
                                        mCCP_LRContmin = _Data.CCP_LRcontmin_Ch;
                                        break;
                                    case PAC_Heliothermique_Data.E_Valeur_Certifie_Justifiee_Defaut.Valeur_Justifiee:
                                        mLRContmin = _Data.LRcontmin_Ch + 0.05; 
                                        mCCP_LRContmin = _Data.CCP_LRcontmin_Ch * Cnn_Pabs_av_35_45;
                                        break;
                                    case PAC_Heliothermique_Data.E_Valeur_Certifie_Justifiee_Defaut.Valeur_Par_Defaut:
                                        mLRContmin = Cnn_COP_am_7_moins15;
                                        mCCP_LRContmin = 1;
                                        break;
                                    default:
                                        throw new Exception(String.Format("Valeur de Statut_Fonctionnement_Continu_Ch dans {0} non prise en charge", _Data.Name));
                                }
                                break;
                            case PAC_Heliothermique_Data.E_Fonctionnement_Compresseur.Fonctionnement_cycle_marche_arret_compresseur:
                                // With both at 1, LRProg equals the load rate and
                                // puiss_absorbee_maxPP is 1.
                                mLRContmin = 1.0;
                                mCCP_LRContmin = 1.0;
                                break;
                            default:
                                throw new Exception(String.Format("Valeur de Fonctionnement_Compresseur_Ch dans {0} non prise en charge", _Data.Name));
                        }
                        break;

                    case PAC_Heliothermique_Data.E_Valeur_Declaree_Defaut.Valeur_Par_Defaut:
                        mLRContmin = 1.0;
                        mCCP_LRContmin = 1.0;
                        break;
                    default:
                        throw new Exception(String.Format("Valeur de Statut_Fonct_Part_Ch dans {0} non prise en charge", _Data.Name));
                }
                #endregion

                // Order matters: the raw matrices are read and validated first, then the axes and
                // output tables are created, because Construire_Matrices_COP_Pabs_Ch reads them
                // all.
                InitialiserMatriceDepuisEntreePacCh();//Lecture des matrices concernant les performances de la PAC en mode chauffage
                VerifierEntreePacCh();//Vérification de la cohérence entre les données introduites
                // VerifierValeursDefautsPacCh sorts these arrays in place. They are already
                // ascending, so they come out unchanged.
                TableauValTempAmont_Ch = new double[] { -15, -7, 2, 7, 20, 35, 60 };
                TableauValTempAval_Ch = new double[] { 23.5, 32.5, 42.5, 51, 60 };
                TableauPerformance_Ch = new double[5, 7];
                TableauPabs_Ch = new double[5, 7];

                Construire_Matrices_COP_Pabs_Ch();

                #region Initialisation pour le ballon en mode chauffage
                // The tank is set up only when storage is selected, so its arrays stay null
                // otherwise.
                if (_Data.Ind_Stockage == PAC_Heliothermique_Data.E_Ind_Stockage_Ch.Avec_stockage_tampon_chauffage)
                    Initialise_Ballon_Stockage();
                #endregion

                #region Calcul du taux de consommation de l'auxiliaire électrique utilisé en mode Chauffage
                switch (_Data.Statut_Taux_Ch)
                {
                    case PAC_Heliothermique_Data.E_Valeur_Certifie_Justifiee_Defaut.Valeur_Certifiee:
                        Taux = _Data.Taux_Ch;
                        break;
                    case PAC_Heliothermique_Data.E_Valeur_Certifie_Justifiee_Defaut.Valeur_Justifiee:
                        Taux = _Data.Taux_Ch * Cnn_COP_av_35_25;
                        break;
                    case PAC_Heliothermique_Data.E_Valeur_Certifie_Justifiee_Defaut.Valeur_Par_Defaut:
                        Taux = 0.02;
                        break;
                    default:
                        throw new Exception(String.Format("Statut_Taux non valide dans {0}. Voulu : 0 (Certifie) ou 1 (Justifie) ou 2 (Par défaut).", _Data.Name));
                }

                // Row 1, column 3 is the 32.5 downstream / 7 upstream pivot after ×1000. For
                // example, a pivot of 2 gives 2000, and with Taux 0.02 that makes 40.
                Paux_commune_Ch = TableauPabs_Ch[1, 3] * Taux;
                #endregion
            }
            #endregion

        }
	
        #endregion

        #region Methodes privées

        #region Concernant le chauffage
        /// <summary>
        /// 13 entries indexed by the month value, with entry 0 unused. Hours between Debut and Fin,
        /// inclusive, allow hot-water operation.
        /// </summary>
        public double[] Debut_fonct { get; private set; }
        public double[] Fin_fonct { get; private set; }
        /// <summary>
        /// Minimum continuous load rate and the related power ratio. They are set only for PAC_DS
        /// and stay 0 otherwise.
        /// </summary>
        public double mLRContmin { get; private set; }
        public double mCCP_LRContmin { get; private set; }

        /// <summary>
        /// Makes the temperatures reached at the end of the last step the starting point for every
        /// call in the new hour.
        /// </summary>
        private void Init_OnNewHour_Ballon_Stockage()
        {
            // Mémorisation des températures des strates de l'heure précédente
            for (int ii = 1; ii < 5; ii++)
                Tz_h_moins_1[ii] = Tz[ii];
        }
        /// <summary>
        /// Splits Vtot into four equal strata, sets their initial temperature from the emitter
        /// type, derives UA_utile and the per-stratum losses, and computes the first Pe.
        /// </summary>
        private void Initialise_Ballon_Stockage()
        {

            int ii;

            Vz = new double[5];

            for (ii = 1; ii < 5; ii++)
            {
                Vz[ii] = _Data.Vtot / 4.0; //Distribution du volume total du ballon à parts égales dans chaque strate thermique pour calculer Vz_min. On prendra ensuite le Vzmin comme référence pour calculer Nb_iter
            }

            // With equal strata, Vz_min is Vtot / 4.
            Vz_min = Math.Min(Vz[1], Vz[4]);
            Vz_min = Math.Min(Vz_min, Vz[2]);
            Vz_min = Math.Min(Vz_min, Vz[3]);

            // Vtot / (Vtot / 4) gives 4.
            Nb_iter = Math.Floor(_Data.Vtot / Vz_min);

            //Initialisation des températures au sein du ballon de stockage
            Tz = new double[5];
            Tz_h_moins_1 = new double[5];

            double Theta_stock_init=0;
            // The initial temperature depends on the emitter type. Any other emitter type throws.
            switch (_Data.Typo_Emetteur_Ch)
            {
                case PAC_Heliothermique_Data.E_Type_Emetteur.Plancher_et_plafond_chauffant_ou_rafraichissants_integres_au_bati_inertie_forte:
                    Theta_stock_init = 35;
                    break;
                case PAC_Heliothermique_Data.E_Type_Emetteur.Radiateurs_et_plafonds_chauffants_ou_rafraichissants_inertie_moyenne:
                    Theta_stock_init = 55;
                    break;
                case PAC_Heliothermique_Data.E_Type_Emetteur.VCV_et_plafonds_chauffants_ou_rafraichissants_inertie_faible:
                    Theta_stock_init = 45;
                    break;
                case PAC_Heliothermique_Data.E_Type_Emetteur.Systemes_a_air:
                    Theta_stock_init = 45;
                    break;
                default:
                    throw new Exception(String.Format("Typo_Emetteur non valide dans {0}.", _Data.Name));
            }

            for (ii = 1; ii < 5; ii++)
            {
                Tz[ii] = Theta_stock_init;
            }

            for (ii = 1; ii < 5; ii++)
            {
                Tz_h_moins_1[ii] = Tz[ii];
            }

            //Calcul du coefficient de déperdition à prendre en compte pour la suite
            Uz = new double[5];

            // UA status: justified UA is multiplied by 1.1, certified UA is used as given, and the
            // default depends on volume. Any other status throws.
            switch (_Data.Statut_UA)
            {
                case PAC_Heliothermique_Data.E_Statut_UA.Justifiee:
                    UA_utile = _Data.UA * Cnn_COP_av_35_25;
                    break;
                case PAC_Heliothermique_Data.E_Statut_UA.Certifiee:
                    UA_utile = _Data.UA;
                    break;
                case PAC_Heliothermique_Data.E_Statut_UA.Par_defaut:
                    // For example, a Vtot of 300 gives 0.175 × 300^0.55 ≈ 4.03.
                    UA_utile = 0.175 * Math.Pow(_Data.Vtot, 0.55); // On prend la valeur de UA définie par RT2012 comme dépendant du volume
                    break;
                default:
                    throw new Exception(String.Format("Statut_UA non valide dans {0}. Voulu : 0 (Justifiée) ou 1 (Certifiée) ou 2 (Par défaut) .", _Data.Name));
            }

            for (ii = 1; ii < 5; ii++)
            {
                // Equal strata each get a quarter of UA_utile.
                Uz[ii] = UA_utile * Vz[ii] / _Data.Vtot; // Répartition de UA au prorata du volume de chaque strate
            }

            // Si le paramètre Position du stockage Tampon est 'Conditionné' (et plus "Non Chauffé"), la température ambiante utilisée pour calculer les pertes dans le ballon n'est plus la température extérieure RT, mais bien la température du volume chauffé.
            if ((int)_Data.Pos_stock_tampon == 0)
                Theta_amb = Theta_ext.Valeur;

            // These initial losses serve the first step, because Calcul_pertes_stockage_tampon
            // skips the step with T_Simul 0.
            Pez = new double[5];
            Pe = 0;
            for (ii = 1; ii < 5; ii++)
            {
                Pez[ii] = Uz[ii] * (Tz[ii] - Theta_amb); // Calcul des Pertes de la strate couche based on the average heat losses coefficient
                Pe = Pe + Pez[ii];
            }
        }

        // La fonction calcul_fourniture_chauffage_ballon_tampon calcule la fourniture de chauffage par le stockage tampon.
        // Des volumes successifs (au plus Vz_min) sont soutirés de la strate 4 et remplacés par de l'eau à la température de départ des émetteurs dans la strate 1,
        // le contenu des strates étant décalé à chaque itération, puis les strates sont mélangées si nécessaire.

        private void Calcul_fourniture_chauffage_ballon_tampon(double Qreq_ch, double Tch_max_gen)
        {
            // Arrays are rebuilt on every call. With Nb_iter 4, the per-iteration arrays hold 7
            // entries and Tz_i has 20 columns, which is enough for at most 5 discharge iterations,
            // up to 5 charge iterations and the loss step.
            Qw_sto_unit_i = new double[(int)Nb_iter + 3];
            Qw_sto_unit_report_i = new double[(int)Nb_iter + 3];
            Vb_i = new double[(int)Nb_iter + 3];
            Tz_i = new double[5, 4 * (int)Nb_iter + 4];

            Qsto_fou_ch = 0.0;

            for (int ii = 1; ii < 5; ii++)
            {
                // Column 0 starts from the start-of-hour temperatures, not from Tz, so earlier
                // calls in the same hour do not carry over.
                Tz_i[ii, 0] = Tz_h_moins_1[ii];
            }

            // Index 0 is unused, and iteration i reads entry i.
            Qw_sto_unit_i[1] = Qreq_ch;

            // The discharge starts the shared column cursor at 1, and the charge routine continues
            // from where it stops.
            i = 0;
            do
            {
                i = i + 1;
                // Condition sur rapport de stockage si temp de stratification top du ballon > Tdepart émetteurs
                // Si le contenu prêt à servir est chaud et le système doit chauffer
                if (Tz_i[4, i - 1] >= Tch_max_gen)
                {
                    // Water is drawn only when the top stratum is at least as hot as the emitter
                    // supply temperature, and the draw yields C_w × ΔT per unit volume.
                    double DT = Tz_i[4, i - 1] - Tch_max_gen;

                    // Example: a demand of 10 with ΔT 10 needs 10 / 11.63 ≈ 0.86, below a Vz_min
                    // of 75, so 0.86 is drawn and nothing is carried over.
                    Vb_i[i] = Math.Min(Qw_sto_unit_i[i] / (C_w * DT), Vz_min);
                    Qw_sto_unit_report_i[i] = Qw_sto_unit_i[i] - C_w * Vb_i[i] * DT;
                }
                else
                {
                    // When the top is too cool nothing is drawn, but the demand stays positive, so
                    // the loop keeps running until i passes Nb_iter without changing any
                    // temperatures.
                    Vb_i[i] = 0.0;
                    Qw_sto_unit_report_i[i] = Qw_sto_unit_i[i];
                }

                // Accumulates the same C_w × Vb × ΔT removed from the demand, so Qsto_fou_ch plus
                // the remainder equals the request.
                Qsto_fou_ch = Qsto_fou_ch + Vb_i[i] * Rho_w * C_w * (Tz_i[4, i - 1] - Tch_max_gen);

                // Calcul de la température résultant du soutirage pour chacune des strates
                Tz_i[1, i] = (Tz_i[1, i - 1] * (Vz[1] - Vb_i[i]) + Tch_max_gen * Vb_i[i]) / Vz[1];
                // Each stratum loses Vb to the one above and receives Vb from the one below.
                // Stratum 1 receives water at the emitter supply temperature.
                for (int jj = 2; jj < 5; jj++)
                    Tz_i[jj, i] = (Tz_i[jj, i - 1] * (Vz[jj] - Vb_i[i]) + Tz_i[jj - 1, i - 1] * Vb_i[i]) / Vz[jj];

                // Melange des différentes zones pour déterminer les températures définitives des strates pour l'itération suivante
                Tz_i = Calcul_melange_zones(Tz_i, Vz);

                // Report du besoin restant sur l'itération suivante
                Qw_sto_unit_i[i + 1] = Qw_sto_unit_report_i[i];
            }
            while (i <= (int)Nb_iter && Qw_sto_unit_report_i[i] > 0);

            // Permet de vérifier la stratification des couches à la fin du remplissage.
            Tz_i = Calcul_melange_zones(Tz_i, Vz);

            // Residues below 0.1 are dropped, and any negative value also ends at 0.
            Qrest_ch = Qreq_ch - Qsto_fou_ch;
            if (Qrest_ch < 0.1)  // pour s'affranchir du pb de calcul
                Qrest_ch = 0;
        }

        // Cette méthode f_melange teste que les strates ont bien des températures croissantes de la strate 1 vers la strate 4.
        // Dans le cas contraire, on assimile les volumes et on retourne une seule température pour les zones mélangées.

        private double[,] Calcul_melange_zones(double[,] Tz_i, double[] Vz)
        {
            // Restores temperatures that do not decrease from stratum 1 up to stratum 4 in column
            // i. An inversion is merged with the next strata, as a volume-weighted mix, as long as
            // the mix stays hotter than the stratum above it, and the scan then restarts from
            // stratum 1.
            double Tz_mixed;
            int ii = 1;
            // Loops while any adjacent pair starting at ii is inverted. The parameter Tz_i hides
            // the field, but the column comes from the field i.
            while (!(Tz_i[ii, i] <= Tz_i[ii + 1, i]) || !(Tz_i[ii + 1, i] <= Tz_i[ii + 2, i]) || !(Tz_i[ii + 2, i] <= Tz_i[ii + 3, i]))
            {
                // At the first inversion, two, three or all four strata starting at ii are merged.
                // Each wider mix is tried only if the narrower mix is still hotter than the next
                // stratum up.
                if (ii + 1 <= 4 && Tz_i[ii, i] > Tz_i[ii + 1, i])
                {
                    if (ii + 2 <= 4 && (Vz[ii] * Tz_i[ii, i] + Vz[ii + 1] * Tz_i[ii + 1, i]) / (Vz[ii] + Vz[ii + 1]) > Tz_i[ii + 2, i])
                    {
                        if (ii + 3 <= 4 && (Vz[ii] * Tz_i[ii, i] + Vz[ii + 1] * Tz_i[ii + 1, i] + Vz[ii +2] * Tz_i[ii + 2, i]) / (Vz[ii] + Vz[ii + 1] + Vz[ii + 2 ]) > Tz_i[ii + 3, i])
                        {
                            Tz_mixed = (Vz[ii] * Tz_i[ii, i] + Vz[ii + 1] * Tz_i[ii + 1, i] + Vz[ii + 2] * Tz_i[ii + 2, i] + Vz[ii + 3] * Tz_i[ii + 3, i]) / (Vz[ii] + Vz[ii + 1] + Vz[ii + 2] + Vz[ii + 3]);

                            Tz_i[ii + 3, i] = Tz_mixed;
                            Tz_i[ii + 2, i] = Tz_mixed;
                            Tz_i[ii + 1, i] = Tz_mixed;
                            Tz_i[ii, i] = Tz_mixed;

                            // After a merge the scan restarts at stratum 1, because a merge can
                            // create a new inversion lower down.
                            ii = 1;
                        }
                        else
                        {
                            Tz_mixed = (Vz[ii] * Tz_i[ii, i] + Vz[ii + 1] * Tz_i[ii + 1, i] + Vz[ii + 2] * Tz_i[ii + 2, i]) / (Vz[ii] + Vz[ii + 1] + Vz[ii + 2]);

                            Tz_i[ii + 2, i] = Tz_mixed;
                            Tz_i[ii + 1, i] = Tz_mixed;
                            Tz_i[ii, i] = Tz_mixed;
                            ii = 1;
                        }
                    }
                    else
                    {
                        // Example with equal volumes: 40, 50, 45, 60 becomes 40, 47.5, 47.5, 60,
                        // because 47.5 is not above 60.
                        Tz_mixed = (Vz[ii] * Tz_i[ii, i] + Vz[ii + 1] * Tz_i[ii + 1, i]) / (Vz[ii] + Vz[ii + 1]);
                        Tz_i[ii + 1, i] = Tz_mixed;
                        Tz_i[ii, i] = Tz_mixed;
                        ii = 1;
                    }
                }
                else
                {
                    // This pair is in order, so the scan moves up one stratum.
                    ii = ii + 1;
                }
            }
            return Tz_i;
        }

        private void Calcul_pertes_stockage_tampon()
        {
            // On the first step the losses from Initialise_Ballon_Stockage are kept. Later steps
            // recompute them from the start-of-hour temperatures.
            if (T_Simul.Valeur != 0)
            {
                // Si le paramètre Position du stockage Tampon est 'Conditionné' (et plus "Non Chauffé"), la température ambiante utilisée pour calculer les pertes dans le ballon n'est plus la température extérieure RT, mais bien la température du volume chauffé.
                if ((int)_Data.Pos_stock_tampon == 0)
                    Theta_amb = Theta_ext.Valeur;

                Pe = 0;
                for (int ii = 1; ii < 5; ii++)
                {
                    Pez[ii] = Uz[ii] * (Tz_h_moins_1[ii] - Theta_amb); // Calcul des Pertes de la strate couche based on the average heat losses coefficient
                    Pe = Pe + Pez[ii];
                }
            }
        }

        private void Calcul_puissance_requise_ballon_tampon_PAC()
        {
            // Mean tank temperature in column i, weighted by volume. With equal strata this is the
            // plain average.
            double Tcz_moy = 0;
            for (int ii = 1; ii < 5; ii++)
            {
                Tcz_moy = Tcz_moy + Vz[ii] * Tz_i[ii, i] / _Data.Vtot;
            }

            // Example: Vtot 300, target 50, mean 45 and Pe 20 give 1.163 × 300 × 5 + 20 = 1764.5.
            // Below a DTe_eq of 10 nothing is requested, and a negative result becomes 0.
            if (DTe_eq >= 10)
            {
                Qreq_ball = C_w * _Data.Vtot * (Tcons_ball - Tcz_moy) + Pe; // J'ajoute une condition pour empêcher le ballon de se recharger.
                if (Qreq_ball < 0)
                {
                    Qreq_ball = 0;
                }
            }
            else
            {
                Qreq_ball = 0;
            }
        }

        /// <summary>
        /// Pushes the charged heat into the tank, lets the strata lose Pez, mixes, and stores the
        /// final column in Tz. It runs after the discharge in the same call and continues advancing
        /// i in Tz_i.
        /// </summary>
        private void Calcul_temperatures_apres_apports_PAC_et_pertes(double ipQfou_PAC_ball)
        {
            // Entry 0 of the carry-over array holds the full charge, and each iteration j uses
            // entry j−1.
            Vb_j = new double[(int)Nb_iter + 3];
            Qfou_PAC_ball_report = new double[(int)Nb_iter + 3];
            Qfou_PAC_ball_report[0] = ipQfou_PAC_ball;

            int _j = 0;
            // When no heat is delivered, the temperatures only undergo the loss step below.
            if (ipQfou_PAC_ball > 0)
            {
                // Boucle de I à n pour que les températures des strates de stockage prennent désormais en compte les déperditions.

                do
                {
                    i = i + 1;
                    _j = _j + 1;
                    // Water is taken from stratum 1 and heated to Tcons_ball. Example: a charge of
                    // 1000 with Tcons 55 and stratum 1 at 40 moves 1000 / 17.445 ≈ 57.3, under a
                    // Vz_min of 75.
                    Vb_j[_j] = Math.Min(Qfou_PAC_ball_report[_j - 1] / (C_w * (Tcons_ball - Tz_i[1, i - 1])), Vz_min);
                    Qfou_PAC_ball_report[_j] = Qfou_PAC_ball_report[_j - 1] - Vb_j[_j] * Rho_w * C_w * (Tcons_ball - Tz_i[1, i - 1]);
                    // Heated water enters stratum 4, and each lower stratum receives water from
                    // the one above, the reverse of the discharge.
                    Tz_i[4, i] = (Tz_i[4, i - 1] * (Vz[4] - Vb_j[_j]) + Tcons_ball * Vb_j[_j]) / Vz[4];

                    for (int jj = 1; jj < 4; jj++)
                    {
                        Tz_i[jj, i] = (Tz_i[jj, i - 1] * (Vz[jj] - Vb_j[_j]) + Tz_i[jj + 1, i - 1] * Vb_j[_j]) / Vz[jj];
                    }

                    Tz_i = Calcul_melange_zones(Tz_i, Vz);
                }
                while (_j <= (int)Nb_iter && Qfou_PAC_ball_report[_j] > 0);
            }

            // The losses occupy a column of their own after the last charge column.
            i = i + 1;
            for (int ii = 1; ii < 5; ii++)
            {
                // Each stratum cools by Pez / (C_w × Vz). For example, a Pez of 5 with a Vz of 75
                // lowers it by about 0.057.
                Tz_i[ii, i] = Tz_i[ii, i - 1] - Pez[ii] / (C_w * Vz[ii]);
            }

            Tz_i = Calcul_melange_zones(Tz_i, Vz);

            // Tz becomes the end-of-step state. It is copied to Tz_h_moins_1 only at the next new
            // hour.
            for (int ii = 1; ii < 5; ii++)
            {
                Tz[ii] = Tz_i[ii, i];
            }
        }
        #endregion

        #region Utilitaires
        /// <summary>
        /// Divisor of the intermittent cycling term in the Ch power method, chosen per emitter
        /// type. A type missing from this table makes the lookup throw.
        /// </summary>
        Dictionary<PAC_Heliothermique_Data.E_Type_Emetteur, double> _listeCorrespondanceTypoEmetteurDfou0 = new Dictionary<PAC_Heliothermique_Data.E_Type_Emetteur, double>()
        {
            { PAC_Heliothermique_Data.E_Type_Emetteur.Plancher_et_plafond_chauffant_ou_rafraichissants_integres_au_bati_inertie_forte, 32},
            { PAC_Heliothermique_Data.E_Type_Emetteur.Radiateurs_et_plafonds_chauffants_ou_rafraichissants_inertie_moyenne, 19 },
            { PAC_Heliothermique_Data.E_Type_Emetteur.VCV_et_plafonds_chauffants_ou_rafraichissants_inertie_faible, 6 },
            { PAC_Heliothermique_Data.E_Type_Emetteur.Systemes_a_air, 2}
        };

        /// <summary>
        /// Cap applied to a declared ECS COP pivot after its 0.8 reduction.
        /// </summary>
        public const double COP_util_max_Ecs = 2.5; // cop utile maxi retenu pour le calcul

        /// <summary>
        /// Locates a temperature on an ascending axis. It returns the two bracketing indices I1/I2
        /// and the fraction C between them, and clamps temperatures outside the axis to the nearest
        /// end.
        /// </summary>
        internal class PointInterpolationTheta
        {
            public PointInterpolationTheta(double[] ipTableauValTheta, double ipThetaH)
            {
                ThetaH = ipThetaH;

                // Below the axis, both indices are 0 and Theta1 equals ThetaH, so C is 0 and all
                // the weight goes to the first entry.
                if (ipThetaH < ipTableauValTheta[0])
                {
                    I1 = 0;
                    I2 = 0;
                    Theta1 = ThetaH;
                    Theta2 = ipTableauValTheta[0];
                }
                else if (ipThetaH > ipTableauValTheta[ipTableauValTheta.Length - 1])
                {
                    // Above the axis, both indices are the last entry and Theta2 equals ThetaH, so
                    // C is 1 and all the weight goes to the last entry.
                    I1 = ipTableauValTheta.Length - 1;
                    I2 = ipTableauValTheta.Length - 1;
                    Theta1 = ipTableauValTheta[ipTableauValTheta.Length - 1];
                    Theta2 = ipThetaH;
                }
                else
                {
                    // Takes the first entry at or above ThetaH. For example, 10 on {−7, 2, 7, 20,
                    // 35, 60} gives I1 2, I2 3, and C = 3 / 13 ≈ 0.23.
                    for (int i = 1; i < ipTableauValTheta.Length; ++i)
                    {
                        if (ipThetaH <= ipTableauValTheta[i])
                        {
                            I1 = i - 1;
                            I2 = i;
                            Theta1 = ipTableauValTheta[I1];
                            Theta2 = ipTableauValTheta[I2];
                            break;
                        }
                    }
                }
            }

            public double ThetaH { get; private set; }
            public int I1 { get; private set; }
            public double Theta1 { get; private set; }
            public int I2 { get; private set; }
            public double Theta2 { get; private set; }
            public double C
            {
                get
                {
                    // Linear fraction between the two bracketing temperatures, from 0 at Theta1 to
                    // 1 at Theta2.
                    return (ThetaH - Theta1) / (Theta2 - Theta1);
                }
            }
        }

        /// <summary>
        /// The consumption holders must exist before the Run_ methods store electricity in them.
        /// </summary>
        public PAC_Heliothermique_Moteur()
        {
            Q_Cef_Ecs = new RT_Consommations_Energies();
            Q_Cef_Ch = new RT_Consommations_Energies();
        }
        ~PAC_Heliothermique_Moteur()
        {
            Q_Cef_Ecs = null;
            Q_Cef_Ch = null;
        }

        /// <summary>
        /// Bilinear interpolation with the matrix indexed [downstream row, upstream column] on
        /// whichever axes the caller set. For example, an upstream C of 0.5 and a downstream C of
        /// 0.25 weight the four corners 0.375, 0.375, 0.125 and 0.125.
        /// </summary>
        private double interpolerDepuisMatriceAvalAmont(double[,] ipMatriceAvalAmont, double ipTheta_Amont, double ipTheta_Aval)
        {
            PointInterpolationTheta _pointInterpolationAmont = new PointInterpolationTheta(TableauValTempAmont, ipTheta_Amont);
            PointInterpolationTheta _pointInterpolationAval = new PointInterpolationTheta(TableauValTempAval, ipTheta_Aval);

            // CAS A : Deux sondes pour l'interpolation (Theta_amont, Theta_aval)
            return
                (1 - _pointInterpolationAmont.C) * (1 - _pointInterpolationAval.C) * ipMatriceAvalAmont[_pointInterpolationAval.I1, _pointInterpolationAmont.I1]
                + (_pointInterpolationAmont.C) * (1 - _pointInterpolationAval.C) * ipMatriceAvalAmont[_pointInterpolationAval.I1, _pointInterpolationAmont.I2]
                + (_pointInterpolationAval.C) * (1 - _pointInterpolationAmont.C) * ipMatriceAvalAmont[_pointInterpolationAval.I2, _pointInterpolationAmont.I1]
                + (_pointInterpolationAmont.C) * (_pointInterpolationAval.C) * ipMatriceAvalAmont[_pointInterpolationAval.I2, _pointInterpolationAmont.I2];
        }

        /// <summary>
        /// Updates Te_eq, its night minimum and DTe_eq for the current step. The heating mode
        /// relies on these values, so they must be computed before Run_Ch.
        /// </summary>
        private void Calcul_Te_eq()
        {
            //Calcul de la température équivalente du local pour la PAC
            double _Ray_min_sur_surface;
            if (Hs.Valeur < 0.01)
                _Ray_min_sur_surface = 5.5 * (Te_ciel.Valeur - Theta_ext.Valeur) * Math.Max(Math.Cos(_Data.Beta * Math.PI / 180), 0); // mettre l'angle en rad
            else
                _Ray_min_sur_surface = 0;

            Te_eq = 0.02 * (_Ray_min_sur_surface + 1.0 * Isr_star) + Theta_ext.Valeur;

            // The night minimum restarts at hour 20 and keeps falling through hour 9.
            if (Heure_Legal.Valeur == 20)
            {
                Te_eq_min_nuit = Te_eq;
            }

            if ((Heure_Legal.Valeur > 20) || (Heure_Legal.Valeur < 10))
            {
                Te_eq_min_nuit = Math.Min(Te_eq, Te_eq_min_nuit);
            }

            // For example, a night minimum of 3 and a current value of 15 give 12, enough to
            // request a tank charge.
            DTe_eq = Te_eq - Te_eq_min_nuit;
        }

        //Utilitaires Rajoutées 20150220
        T[,] LireMatriceTexte<T>(string ipMatriceTexte)
        {
            // Parses rows separated by ';' and columns separated by single spaces, sizing the
            // columns from the first row. For example, "1.5 2;3 4" gives a 2×2 matrix. Null or
            // empty text returns null, and shorter rows leave zeros in their trailing columns.
            T[,] toReturn;
            if (!string.IsNullOrEmpty(ipMatriceTexte))
            {
                var split = ipMatriceTexte.Split(';');
                int _NbColonnes = split[0].Trim().Split(' ').Length;
                toReturn = new T[split.Length, _NbColonnes];

                int _ligne = 0;
                foreach (string colonnes in split)
                {
                    int _colonne = 0;
                    foreach (string valeur in colonnes.Trim().Split(' '))
                    {
                        toReturn[_ligne, _colonne] = this.ConvertirChaine<T>(valeur);
                        _colonne = _colonne + 1;
                    }
                    _ligne = _ligne + 1;
                }
            }
            else
            {
                toReturn = null;
            }
            return toReturn;
        }

        T ConvertirChaine<T>(string ipChaine)
        {
            T toReturn;
            // Only double and int are converted. Any other type yields its default value.
            if (typeof(T) == typeof(double))
            {
                double d;
                // The value is tried as written with the invariant culture, then with '.' and ','
                // swapped either way, so both decimal separators parse. Unparsable text becomes 0,
                // which the build treats as a missing value.
                if (!double.TryParse(ipChaine, NumberStyles.Float, CultureInfo.InvariantCulture, out d) && !double.TryParse(ipChaine.Replace('.', ','), NumberStyles.Float, CultureInfo.InvariantCulture, out d) && !double.TryParse(ipChaine.Replace(',', '.'), NumberStyles.Float, CultureInfo.InvariantCulture, out d))
                {
                    d = 0.0;
                }
                toReturn = (T)(object)d;
            }
            else if (typeof(T) == typeof(int))
            {
                // Unlike the double case, int parsing uses the current culture and falls back to
                // 0.
                int i;
                if (!int.TryParse(ipChaine, out i))
                {
                    i = 0;
                }
                toReturn = (T)(object)i;
            }
            else
                toReturn = default(T);
            return toReturn;
        }

        /// <summary>
        /// Keeps only cell [1, 3], the 32.5 downstream / 7 upstream pivot on the Ch axes, and
        /// zeroes every other cell.
        /// </summary>
        void MettreMatriceAZeroSaufPivot(ref double[,] iopMatrice)
        {
            for (int i = 0; i < iopMatrice.GetLength(0); i++)
            {
                for (int j = 0; j < iopMatrice.GetLength(1); j++)
                {
                    if (i != 1 || j != 3)
                    {
                        iopMatrice[i, j] = 0.0;
                    }
                }
            }
        }

        /// <summary>
        /// Fills the raw Ch matrices. Without certified data, it creates pivot-only matrices from
        /// Val_Pabs_Ch (×1000) and the COP rule. Otherwise it parses the text matrices, but only if
        /// they are still null.
        /// </summary>
        protected void InitialiserMatriceDepuisEntreePacCh()
        {
            // Si Statut_Donnee = "Aucune valeur de performance certifiée ou mesurée"
            if (_Data.Statut_Donnee_Ch == PAC_Heliothermique_Data.E_Existe_Valeur_Certifiee_Mesuree.Aucune_Val_Perf_Certifiee_ou_Mesuree)
            {
                // Every cell except the pivot stays 0, so Construire_Matrices_COP_Pabs_Ch builds
                // the full table from the pivot alone.
                _TableauPabs_Ch = new double[5, 7];
                if (_Data.Val_Pabs_Ch <= 0)
                {
                    throw new Exception(String.Format("La valeur Val_Pabs_Ch de la matrice des puissances absorbées à pleine charge est nulle dans {0}, la valeur doit être positive non nulle", _Data.Name));
                }
                _TableauPabs_Ch[1, 3] = _Data.Val_Pabs_Ch * 1000;

                _TableauPerformance_Ch = new double[5, 7];
                if (_Data.Statut_Val_Pivot_Ch == PAC_Heliothermique_Data.E_Valeur_Declaree_Defaut.Valeur_Declaree)
                {
                    if (_Data.Val_Cop_Ch <= 0)
                    {
                        throw new Exception(String.Format("La valeur Val_Cop_Ch de la matrice des performances (COP) est nulle dans {0}, la valeur doit être positive non nulle", _Data.Name));
                    }
                    _TableauPerformance_Ch[1, 3] = Math.Min(_Data.Val_Cop_Ch * 0.8, Val_util_max_Ch);
                }
                else
                {
                    _TableauPerformance_Ch[1, 3] = Val_util_max_Ch * 0.8;
                }
                // An empty COR matrix is created so that the null check in VerifierEntreePacCh
                // passes.
                _TableauCOR_Ch = new double[5, 7];
                return;
            }

            // A matrix already loaded is kept, so calling this method again does not parse the
            // text a second time.
            if (_TableauPabs_Ch == null)
            {
                _TableauPabs_Ch = LireMatriceTexte<double>(_Data.Pabs_Ch);

                // When only the 7 / 32.5 point is specified, every other parsed value is
                // discarded.
                if (_Data.Theta_Amont_Ch == PAC_Heliothermique_Data.E_Temperatures_Amont_Ch.Sept_celsius
                    && _Data.Theta_Aval_Ch == PAC_Heliothermique_Data.E_Temperatures_Aval_Ch.Trente_deux_et_demi_celsius)
                {
                    MettreMatriceAZeroSaufPivot(ref _TableauPabs_Ch);
                }
            }
            if (_TableauPerformance_Ch == null)
            {
                _TableauPerformance_Ch = LireMatriceTexte<double>(_Data.Performance_Ch);
                if (_Data.Theta_Amont_Ch == PAC_Heliothermique_Data.E_Temperatures_Amont_Ch.Sept_celsius
                    && _Data.Theta_Aval_Ch == PAC_Heliothermique_Data.E_Temperatures_Aval_Ch.Trente_deux_et_demi_celsius)
                {
                    MettreMatriceAZeroSaufPivot(ref _TableauPerformance_Ch);
                }
            }
            if (_TableauCOR_Ch == null)
            {
                _TableauCOR_Ch = LireMatriceTexte<double>(_Data.COR_Ch);
                if (_Data.Theta_Amont_Ch == PAC_Heliothermique_Data.E_Temperatures_Amont_Ch.Sept_celsius
                    && _Data.Theta_Aval_Ch == PAC_Heliothermique_Data.E_Temperatures_Aval_Ch.Trente_deux_et_demi_celsius)
                {
                    MettreMatriceAZeroSaufPivot(ref _TableauCOR_Ch);
                }
            }
        }

        /// <summary>
        /// Rejects null matrices (for example from empty text) and any matrix that is not 5×7. With
        /// certified data, both temperature tags must be set.
        /// </summary>
        protected void VerifierEntreePacCh()
        {
            if (_TableauCOR_Ch == null || _TableauPerformance_Ch == null || _TableauPabs_Ch == null)
            {
                throw new Exception(String.Format("Au moins une matrice d'entrée de la PAC dans {0} n'est pas spécifiée", _Data.Name));
            }

            if (_TableauPerformance_Ch.GetLength(0) != 5)
            {
                throw new Exception(String.Format("La matrice Performance_Ch dans {0} doit comporter 5 lignes.", _Data.Name));
            }

            if (_TableauPerformance_Ch.GetLength(1) != 7)
            {
                throw new Exception(String.Format("La matrice Performance_Ch dans {0} doit comporter 7 colonnes.", _Data.Name));
            }

            if (_TableauPabs_Ch.GetLength(0) != 5)
            {
                throw new Exception(String.Format("La matrice Pabs_Ch dans {0} doit comporter 5 lignes.", _Data.Name));
            }

            if (_TableauPabs_Ch.GetLength(1) != 7)
            {
                throw new Exception(String.Format("La matrice Pabs_Ch dans {0} doit comporter 7 colonnes.", _Data.Name));
            }

            if (_TableauCOR_Ch.GetLength(0) != 5)
            {
                throw new Exception(String.Format("La matrice COR_Ch dans {0} doit comporter 5 lignes.", _Data.Name));
            }

            if (_TableauCOR_Ch.GetLength(1) != 7)
            {
                throw new Exception(String.Format("La matrice COR_Ch dans {0} doit comporter 7 colonnes.", _Data.Name));
            }

            if (_Data.Statut_Donnee_Ch == PAC_Heliothermique_Data.E_Existe_Valeur_Certifiee_Mesuree.Val_Perf_Certifiee_ou_Mesuree)
            {
                if (_Data.Theta_Amont_Ch == PAC_Heliothermique_Data.E_Temperatures_Amont_Ch.Sans_objet || _Data.Theta_Aval_Ch == PAC_Heliothermique_Data.E_Temperatures_Aval_Ch.Sans_objet)
                {
                    throw new Exception(String.Format("Une des balises Theta_Amont_Ch ou Theta_Aval_Ch dans {0} n'est pas spécifiée", _Data.Name));
                }
            }
        }

        /// <summary>
        /// Produces the public 5×7 Ch tables. Without certified data, every cell comes from the
        /// pivot and the multipliers. Otherwise the input is validated, COR 2 cells are reduced,
        /// zero cells are filled from column 3 and row 1, and Pabs is scaled by 1000 at the end.
        /// </summary>
        protected void Construire_Matrices_COP_Pabs_Ch()
        {
            if (_Data.Statut_Donnee_Ch == PAC_Heliothermique_Data.E_Existe_Valeur_Certifiee_Mesuree.Aucune_Val_Perf_Certifiee_ou_Mesuree)
            {
                // For example, a pivot of 2.8 gives [0, 0] = 2.8 × 0.4 × 1.1 = 1.232. Pabs is not
                // scaled again in this branch, because the pivot already carries the ×1000.
                double _COP_pivot = _TableauPerformance_Ch[1, 3];
                TableauPerformance_Ch = new double[,] 
                { 
                    { _COP_pivot * Cnn_COP_am_7_moins15 * Cnn_COP_av_35_25, _COP_pivot * Cnn_COP_am_7_moins7 * Cnn_COP_av_35_25, _COP_pivot * Cnn_COP_am_7_2 * Cnn_COP_av_35_25, _COP_pivot * Cnn_COP_av_35_25, _COP_pivot * Cnn_COP_am_7_20 * Cnn_COP_av_35_25, _COP_pivot * Cnn_COP_am_7_35 * Cnn_COP_av_35_25, _COP_pivot * Cnn_COP_am_7_60 * Cnn_COP_av_35_25},
                    { _COP_pivot * Cnn_COP_am_7_moins15,                    _COP_pivot * Cnn_COP_am_7_moins7,                    _COP_pivot * Cnn_COP_am_7_2,                    _COP_pivot,                       _COP_pivot * Cnn_COP_am_7_20,                    _COP_pivot * Cnn_COP_am_7_35,                    _COP_pivot * Cnn_COP_am_7_60},
                    { _COP_pivot * Cnn_COP_am_7_moins15 * Cnn_COP_av_35_45, _COP_pivot * Cnn_COP_am_7_moins7 * Cnn_COP_av_35_45, _COP_pivot * Cnn_COP_am_7_2 * Cnn_COP_av_35_45, _COP_pivot * Cnn_COP_av_35_45, _COP_pivot * Cnn_COP_am_7_20 * Cnn_COP_av_35_45, _COP_pivot * Cnn_COP_am_7_35 * Cnn_COP_av_35_45, _COP_pivot * Cnn_COP_am_7_60 * Cnn_COP_av_35_45},
                    { _COP_pivot * Cnn_COP_am_7_moins15 * Cnn_COP_av_35_55, _COP_pivot * Cnn_COP_am_7_moins7 * Cnn_COP_av_35_55, _COP_pivot * Cnn_COP_am_7_2 * Cnn_COP_av_35_55, _COP_pivot * Cnn_COP_av_35_55, _COP_pivot * Cnn_COP_am_7_20 * Cnn_COP_av_35_55, _COP_pivot * Cnn_COP_am_7_35 * Cnn_COP_av_35_55, _COP_pivot * Cnn_COP_am_7_60 * Cnn_COP_av_35_55},
                    { _COP_pivot * Cnn_COP_am_7_moins15 * Cnn_COP_av_35_65, _COP_pivot * Cnn_COP_am_7_moins7 * Cnn_COP_av_35_65, _COP_pivot * Cnn_COP_am_7_2 * Cnn_COP_av_35_65, _COP_pivot * Cnn_COP_av_35_65, _COP_pivot * Cnn_COP_am_7_20 * Cnn_COP_av_35_65, _COP_pivot * Cnn_COP_am_7_35 * Cnn_COP_av_35_65, _COP_pivot * Cnn_COP_am_7_60 * Cnn_COP_av_35_65}
                };

                double _Pabs_pivot = _TableauPabs_Ch[1, 3];
                TableauPabs_Ch = new double[,] 
                {
                    { _Pabs_pivot * Cnn_Pabs_am_7_moins15 * Cnn_Pabs_av_35_25, _Pabs_pivot * Cnn_Pabs_am_7_moins7 * Cnn_Pabs_av_35_25, _Pabs_pivot * Cnn_Pabs_am_7_2 * Cnn_Pabs_av_35_25, _Pabs_pivot * Cnn_Pabs_av_35_25, _Pabs_pivot * Cnn_Pabs_am_7_20 * Cnn_Pabs_av_35_25, _Pabs_pivot * Cnn_Pabs_am_7_35 * Cnn_Pabs_av_35_25, _Pabs_pivot * Cnn_Pabs_am_7_60 * Cnn_Pabs_av_35_25},
                    { _Pabs_pivot * Cnn_Pabs_am_7_moins15,                    _Pabs_pivot * Cnn_Pabs_am_7_moins7,                    _Pabs_pivot * Cnn_Pabs_am_7_2,                    _Pabs_pivot,                       _Pabs_pivot * Cnn_Pabs_am_7_20,                    _Pabs_pivot * Cnn_Pabs_am_7_35,                    _Pabs_pivot * Cnn_Pabs_am_7_60},
                    { _Pabs_pivot * Cnn_Pabs_am_7_moins15 * Cnn_Pabs_av_35_45, _Pabs_pivot * Cnn_Pabs_am_7_moins7 * Cnn_Pabs_av_35_45, _Pabs_pivot * Cnn_Pabs_am_7_2 * Cnn_Pabs_av_35_45, _Pabs_pivot * Cnn_Pabs_av_35_45, _Pabs_pivot * Cnn_Pabs_am_7_20 * Cnn_Pabs_av_35_45, _Pabs_pivot * Cnn_Pabs_am_7_35 * Cnn_Pabs_av_35_45, _Pabs_pivot * Cnn_Pabs_am_7_60 * Cnn_Pabs_av_35_45},
                    { _Pabs_pivot * Cnn_Pabs_am_7_moins15 * Cnn_Pabs_av_35_55, _Pabs_pivot * Cnn_Pabs_am_7_moins7 * Cnn_Pabs_av_35_55, _Pabs_pivot * Cnn_Pabs_am_7_2 * Cnn_Pabs_av_35_55, _Pabs_pivot * Cnn_Pabs_av_35_55, _Pabs_pivot * Cnn_Pabs_am_7_20 * Cnn_Pabs_av_35_55, _Pabs_pivot * Cnn_Pabs_am_7_35 * Cnn_Pabs_av_35_55, _Pabs_pivot * Cnn_Pabs_am_7_60 * Cnn_Pabs_av_35_55},
                    { _Pabs_pivot * Cnn_Pabs_am_7_moins15 * Cnn_Pabs_av_35_65, _Pabs_pivot * Cnn_Pabs_am_7_moins7 * Cnn_Pabs_av_35_65, _Pabs_pivot * Cnn_Pabs_am_7_2 * Cnn_Pabs_av_35_65, _Pabs_pivot * Cnn_Pabs_av_35_65, _Pabs_pivot * Cnn_Pabs_am_7_20 * Cnn_Pabs_av_35_65, _Pabs_pivot * Cnn_Pabs_am_7_35 * Cnn_Pabs_av_35_65, _Pabs_pivot * Cnn_Pabs_am_7_60 * Cnn_Pabs_av_35_65}
                };
                return;
            }
            // The enum values are mapped to the sets of certified temperatures. Cells outside
            // these sets must be 0.
            double[] _Temps_Amont_Ch = ExtraireTemps_Amont_Ch((int)_Data.Theta_Amont_Ch);
            double[] _Temps_Aval_Ch = ExtraireTemps_Aval_Ch((int)_Data.Theta_Aval_Ch);
            if (!VerifierValeursDefautsPacCh(_TableauPerformance_Ch, TableauValTempAval_Ch, TableauValTempAmont_Ch, _Temps_Aval_Ch, _Temps_Amont_Ch))
            {
                throw new Exception(String.Format("Certaines valeurs de la matrice Performance_Ch en dehors de celles nécessaires ne sont pas nulles dans {0}", _Data.Name));
            }
            if (!VerifierValeursDefautsPacCh(_TableauPabs_Ch, TableauValTempAval_Ch, TableauValTempAmont_Ch, _Temps_Aval_Ch, _Temps_Amont_Ch))
            {
                throw new Exception(String.Format("Certaines valeurs de la matrice Pabs_Ch en dehors de celles nécessaires ne sont pas nulles dans {0}", _Data.Name));
            }
            if (!VerifierValeursDefautsPacCh(_TableauCOR_Ch, TableauValTempAval_Ch, TableauValTempAmont_Ch, _Temps_Aval_Ch, _Temps_Amont_Ch))
            {
                throw new Exception(String.Format("Certaines valeurs de la matrice COR_Ch en dehors de celles nécessaires ne sont pas nulles dans {0}", _Data.Name));
            }

            // Input values are copied so that the zero cells can be filled without altering the
            // raw matrices.
            for (int i = 0; i < TableauPabs_Ch.GetLength(0); i++)
            {
                for (int j = 0; j < TableauPabs_Ch.GetLength(1); j++)
                {
                    TableauPabs_Ch[i, j] = _TableauPabs_Ch[i, j];
                }
            }

            for (int i = 0; i < _TableauPerformance_Ch.GetLength(0); i++)
            {
                for (int j = 0; j < _TableauPerformance_Ch.GetLength(1); j++)
                {
                    TableauPerformance_Ch[i, j] = _TableauPerformance_Ch[i, j];
                }
            }

            // A COR of 2 reduces the COP by 0.9. Any value other than 1 or 2 throws, unless the
            // COP cell is 0.
            for (int i = 0; i < _TableauCOR_Ch.GetLength(0); i++)
            {
                for (int j = 0; j < _TableauCOR_Ch.GetLength(1); j++)
                {
                    if (_TableauCOR_Ch[i, j] == 2)
                        TableauPerformance_Ch[i, j] = TableauPerformance_Ch[i, j] * Cnn_Pabs_av_35_45;
                    else if (_TableauCOR_Ch[i, j] != 1 && TableauPerformance_Ch[i, j] != 0)
                        throw new Exception(String.Format("La valeur de la matrice COR_Ch située en ligne {0} et colonne {1} doit valoir 1 ou 2 dans {2}", i, j, _Data.Name));
                }
            }

            // Column 3 is completed first, from row 1, because the row loop below derives every
            // other column from column 3.
            if (TableauPerformance_Ch[0, 3] == 0)
            {
                TableauPerformance_Ch[0, 3] = TableauPerformance_Ch[1, 3] * Cnn_COP_av_35_25;
            }

            if (TableauPerformance_Ch[2, 3] == 0)
            {
                TableauPerformance_Ch[2, 3] = TableauPerformance_Ch[1, 3] * 0.8;
            }

            if (TableauPerformance_Ch[3, 3] == 0)
            {
                TableauPerformance_Ch[3, 3] = TableauPerformance_Ch[1, 3] * Cnn_COP_av_35_55;
            }

            if (TableauPerformance_Ch[4, 3] == 0)
            {
                TableauPerformance_Ch[4, 3] =
                    TableauPerformance_Ch[1, 3] * Cnn_COP_av_35_65;
            }

            // For example, with only [1, 3] = 3.0 given, [2, 3] becomes 2.4 and then [2, 0]
            // becomes 2.4 × 0.4 = 0.96.
            for (int i = 0; i < TableauValTempAval_Ch.Length; i++)
            {
                if (TableauPerformance_Ch[i, 0] == 0)
                {
                    TableauPerformance_Ch[i, 0] =
                        TableauPerformance_Ch[i, 3] * Cnn_COP_am_7_moins15;
                }

                if (TableauPerformance_Ch[i, 1] == 0)
                {
                    TableauPerformance_Ch[i, 1] =
                        TableauPerformance_Ch[i, 3] * Cnn_COP_am_7_moins7;
                }

                if (TableauPerformance_Ch[i, 2] == 0)
                {
                    TableauPerformance_Ch[i, 2] =
                        TableauPerformance_Ch[i, 3] * Cnn_COP_am_7_2;
                }

                if (TableauPerformance_Ch[i, 4] == 0)
                {
                    TableauPerformance_Ch[i, 4] =
                        TableauPerformance_Ch[i, 3] * Cnn_COP_am_7_20;
                }

                if (TableauPerformance_Ch[i, 5] == 0)
                {
                    TableauPerformance_Ch[i, 5] =
                        TableauPerformance_Ch[i, 3] * Cnn_COP_am_7_35;
                }

                if (TableauPerformance_Ch[i, 6] == 0)
                {
                    TableauPerformance_Ch[i, 6] =
                        TableauPerformance_Ch[i, 3] * Cnn_COP_am_7_60;
                }
            }

            if (TableauPabs_Ch[0, 3] == 0)
            {
                TableauPabs_Ch[0, 3] =
                    TableauPabs_Ch[1, 3] * Cnn_Pabs_av_35_25;
            }

            if (TableauPabs_Ch[2, 3] == 0)
            {
                TableauPabs_Ch[2, 3] =
                    TableauPabs_Ch[1, 3] * Cnn_Pabs_av_35_45;
            }

            if (TableauPabs_Ch[3, 3] == 0)
            {
                TableauPabs_Ch[3, 3] =
                    TableauPabs_Ch[1, 3] * Cnn_Pabs_av_35_55;
            }

            if (TableauPabs_Ch[4, 3] == 0)
            {
                TableauPabs_Ch[4, 3] =
                    TableauPabs_Ch[1, 3] * Cnn_Pabs_av_35_65;
            }

            for (int i = 0; i < TableauValTempAval_Ch.Length; i++)
            {
                if (TableauPabs_Ch[i, 0] == 0)
                {
                    TableauPabs_Ch[i, 0] =
                        TableauPabs_Ch[i, 3] * Cnn_Pabs_am_7_moins15;
                }

                if (TableauPabs_Ch[i, 1] == 0)
                {
                    TableauPabs_Ch[i, 1] =
                        TableauPabs_Ch[i, 3] * Cnn_Pabs_am_7_moins7;
                }

                if (TableauPabs_Ch[i, 2] == 0)
                {
                    TableauPabs_Ch[i, 2] =
                        TableauPabs_Ch[i, 3] * Cnn_Pabs_am_7_2;
                }

                if (TableauPabs_Ch[i, 4] == 0)
                {
                    TableauPabs_Ch[i, 4] =
                        TableauPabs_Ch[i, 3] * Cnn_Pabs_am_7_20;
                }

                if (TableauPabs_Ch[i, 5] == 0)
                {
                    TableauPabs_Ch[i, 5] =
                        TableauPabs_Ch[i, 3] * Cnn_Pabs_am_7_35;
                }

                if (TableauPabs_Ch[i, 6] == 0)
                {
                    TableauPabs_Ch[i, 6] =
                        TableauPabs_Ch[i, 3] * Cnn_Pabs_am_7_60;
                }
            }

            // Runs after the fill, so the derived cells are scaled by 1000 as well as the given
            // ones.
            for (int i = 0; i < TableauValTempAval_Ch.Length; i++)
            {
                for (int j = 0; j < TableauValTempAmont_Ch.Length; j++)
                {
                    TableauPabs_Ch[i, j] *= 1000;
                }
            }
        }

        //Renvoie les températures aval à partir des informations dans le type String pour Température aval
        public double[] ExtraireTemps_Aval_Ch(int etempAval)
        {
            // Each code adds one temperature to the previous code's set, and any other code
            // returns null. The order does not matter, because the checker sorts the set.
            switch (etempAval)
            {
                case 1:
                    return new double[] { 32.5 };
                case 2:
                    return new double[] { 32.5, 42.5 };
                case 3:
                    return new double[] { 32.5, 42.5, 51 };
                case 4:
                    return new double[] { 32.5, 42.5, 51, 23.5 };
                case 5:
                    return new double[] { 32.5, 42.5, 51, 23.5, 60 };
                default:
                    return null;
            }
        }

        //Renvoie les températures amont à partir des informations dans le type String
        public double[] ExtraireTemps_Amont_Ch(int etempAmont)
        {
            switch (etempAmont)
            {
                case 1:
                    return new double[] { 7 };
                case 2:
                    return new double[] { 7, -7 };
                case 3:
                    return new double[] { 7, -7, 2 };
                case 4:
                    return new double[] { 7, -7, 2, 20 };
                case 5:
                    return new double[] { 7, -7, 2, 20, -15 };
                case 6:
                    return new double[] { 7, -7, 2, 20, -15, 35};
                case 7:
                    return new double[] { 7, -7, 2, 20, -15, 35, 60 };
                default:
                    return null;
            }
        }

        // Méthode qui permet de vérifier que aux interstices entre température aval et température amont aux autres valeurs que les températures extrêmes correspondent bien des zéros dans la matrice entrée
        public bool VerifierValeursDefautsPacCh(double[,] Matrice_Comp,
            double[] ipVal_Temp_Aval, double[] ipVal_Temp_Amont,
            double[] ipTemps_Aval, double[] ipTemps_Amont)
        {
            // Sorts all four arrays in place, including the caller's axes and extracted sets.
            // Every extracted temperature must appear exactly on its axis for IndexOf to find it.
            Array.Sort(ipVal_Temp_Aval);//on trie les tableaux afin de s'assurer que les valeurs spécifiées dans ipTemps_ sont bien dans ipVal_Temp_
            Array.Sort(ipVal_Temp_Amont);
            Array.Sort(ipTemps_Aval);
            Array.Sort(ipTemps_Amont);
            // A copy that keeps only the allowed rows and columns. Any nonzero input cell outside
            // them makes it differ from the input.
            double[,] _allTemps = new double[ipVal_Temp_Aval.Length, ipVal_Temp_Amont.Length];
            for (int index_aval = 0; index_aval < ipTemps_Aval.Length; index_aval++)//on a aucun problème avec les deux index puisque ipTemps_ est obligatoirement inférieur a ipVal_Temp_ par nature.
            {
                int iseries = Array.IndexOf(ipVal_Temp_Aval, ipTemps_Aval[index_aval]);
                for (int istemps = 0; istemps < ipTemps_Amont.Length; istemps++)
                {
                    int istemp = Array.IndexOf(ipVal_Temp_Amont, ipTemps_Amont[istemps]);
                    // Example: downstream code 2 allows rows 32.5 and 42.5, and upstream code 2
                    // allows columns −7 and 7. A nonzero value in the 23.5 row then fails the
                    // check.
                    _allTemps[iseries, istemp] = Matrice_Comp[iseries, istemp];
                }
            }
            //on compare _allTemps et Matrice_Comp, s'ils sont identiques alors on renvoie true, sinon on renvoie false.
            return Comparer_Matrices_Ch(_allTemps, Matrice_Comp);
        }

        /// <summary>
        /// The matrices match only with the same dimensions and exactly equal cells.
        /// </summary>
        private bool Comparer_Matrices_Ch(double[,] Matrice_1, double[,] Matrice_2)
        {
            if (Matrice_1.GetLength(0) != Matrice_2.GetLength(0) || Matrice_1.GetLength(1) != Matrice_2.GetLength(1))
            {
                return false;
            }
            for (int index_series = 0; index_series < Matrice_1.GetLength(0); index_series++)
            {
                for (int index_temps = 0; index_temps < Matrice_1.GetLength(1); index_temps++)
                {
                    if (Matrice_1[index_series, index_temps] != Matrice_2[index_series, index_temps])
                        return false;
                }
            }
            return true;
        }
        # endregion


        /// <summary>
        /// Setting the property casts to PAC_Heliothermique_Data, so any other data type throws on
        /// assignment.
        /// </summary>
        public RT2012.Extensions.ICOMETH_Data_Generateur Data 
        { 
            get => (RT2012.Extensions.ICOMETH_Data_Generateur)_Data;
            set => _Data = (PAC_Heliothermique_Data)value; 
        }
        /// <summary>
        /// All consumption is reported as electricity.
        /// </summary>
        public RT_Types_Energies Id_En_Gen => RT_Types_Energies.Electricite;
        public double Phi_vc { get; internal set; }

        public double Pmax { get; internal set; }

        public double Q_cons { get; internal set; }

        public double Q_fou { get; internal set; }

        /// <summary>
        /// When the tank position is 0, the loss code overwrites this with Theta_ext. Otherwise the
        /// externally set value is used.
        /// </summary>
        public double Theta_amb { get; set; }

        public double Waux_Pro { get; internal set; }

        public double Phi_Rejet
        {
            get;
            internal set;
        }

        public RT_Types_Fonctionnements_Generateur Id_Fou_Gen
        {
            get
            {
                return this._Data.Id_Fou_Gen;
            }
        }

        public double Qprelec
        {
            get;
            internal set;
        }

        public double Qrest
        {
            get;
            internal set;
        }

        public double Taux_Charge
        {
            get;
            internal set;
        }

        #region IMoteur_Extension Membres

        private PAC_Heliothermique_Data _Data;

        /// <summary>
        /// Copies the tank temperatures only for double-service units with a tank. Other
        /// configurations have no tank arrays to copy.
        /// </summary>
        public void Init_OnNewHour(object sender, EventArgs e)
        {
            if (_Data.Type_Systeme == PAC_Heliothermique_Data.E_Type_Systeme.PAC_DS && _Data.Ind_Stockage == PAC_Heliothermique_Data.E_Ind_Stockage_Ch.Avec_stockage_tampon_chauffage)
            {
                Init_OnNewHour_Ballon_Stockage();
            }
        }

        public void Termine(object sender, EventArgs e)
        {
        }
        
        #endregion
        #endregion
    }
}
