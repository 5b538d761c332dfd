/*
 * Supplies the hot-water mode of a heat-pump generator. Initialise builds the interpolation
 * matrices. Run_Ecs then calls RunPac, which interpolates performance and full-load absorbed power
 * at the current upstream and downstream temperatures and decides whether the pump runs. If it
 * runs, RunPac computes its electricity use from auxiliaries, part-load degradation and cycling
 * losses, and writes the results into base-class fields. The adjusted minimum continuous load
 * ratio and its coefficient are computed together on first read and then cached. The static
 * mR_fonctecs is shared by every instance: Run_Ecs sets it and Init_OnNewHour resets it to 0.
 */
using System;
using RT2012.Extensions;
using T5_LORMEVEX_PAC_TS.interne.elementbase;

namespace T5_LORMEVEX_PAC_TS.interne.elementbase
{
    internal abstract class GenPac_Ecs : GenPacBase, IMoteur_Extension, IMoteur_Service_ECS
    {
        #region inner type

        /// <summary>
        /// Uses the same numeric values as E_Lim_Theta. DeterminerPacEstSolliciteeEtFonctionnelle
        /// reads it.
        /// </summary>
        internal enum EnumLimTheta
        {
            PasDeLimite = 0,
            LimiteUneEtAutreTemperatureSource = 1,
            LimiteUneOuAutreTemperatureSource = 2
        }

        /// <summary>
        /// InitialiserValeurAjustee handles only Declare and ParDefaut. SansObjet reaches its
        /// default case and throws.
        /// </summary>
        internal enum EnumStatutFonctPart
        {
            SansObjet = 0,
            Declare = 1,
            ParDefaut = 2
        }

        internal enum EnumFoncCompr
        {
            Continu = 1,
            CycleMarcheArret = 2
        }

        /// <summary>
        /// Matters only when the part-load status is Declare and the compressor runs continuously.
        /// </summary>
        internal enum EnumStatutFonctContinu
        {
            Certifie = 0,
            Justifie = 1,
            ParDefaut = 2
        }

        #endregion
        #region abstract & virtual

        /// <summary>
        /// The downstream pivot index is 4 for all three source types.
        /// </summary>
        protected override int _indexPivotTav
        {
            get
            {
                int lv_valRetour = 0;
                switch (mSyst_thermo_TS)
                {
                    case EnumSyst_thermo_TS.Air_Eau:
                        lv_valRetour = 4;
                        break;
                    case EnumSyst_thermo_TS.Eau_nappe_Eau:
                        lv_valRetour = 4;
                        break;
                    case EnumSyst_thermo_TS.Eau_glycolee_Eau:
                        lv_valRetour = 4;
                        break;
                    default:
                        throw new T5Exception(string.Format("Syst_thermo_TS non valide dans {0}", base.Donnees.Name));
                }
                return lv_valRetour;
            }
        }


        /// <summary>
        /// The upstream pivot index is 2 for air sources and 1 for both water sources.
        /// </summary>
        protected override int _indexPivotTam
        {
            get
            {
                int lv_valRetour = 0;
                switch (mSyst_thermo_TS)
                {
                    case EnumSyst_thermo_TS.Air_Eau:
                        lv_valRetour = 2;
                        break;
                    case EnumSyst_thermo_TS.Eau_nappe_Eau:
                        lv_valRetour = 1;
                        break;
                    case EnumSyst_thermo_TS.Eau_glycolee_Eau:
                        lv_valRetour = 1;
                        break;
                    default:
                        throw new T5Exception(string.Format("Syst_thermo_TS non valide dans {0}", base.Donnees.Name));
                }
                return lv_valRetour;
            }
        }

        /// <summary>
        /// The hot-water COP ceiling is lower than in heating mode: 2.7 for air, 3.7 for
        /// groundwater and 2.8 for glycol water.
        /// </summary>
        protected override double _COP_util_max
        {
            get
            {
                double lv_valRetour = 0.0;
                switch (mSyst_thermo_TS)
                {
                    case EnumSyst_thermo_TS.Air_Eau:
                        lv_valRetour = 2.7;
                        break;
                    case EnumSyst_thermo_TS.Eau_nappe_Eau:
                        lv_valRetour = 3.7;
                        break;
                    case EnumSyst_thermo_TS.Eau_glycolee_Eau:
                        lv_valRetour = 2.8;
                        break;
                    default:
                        throw new T5Exception(string.Format("Syst_thermo_TS non valide dans {0}", base.Donnees.Name));
                }
                return lv_valRetour;
            }
        }

        /// <summary>
        /// The hot-water downstream axis has 7 entries for every source type.
        /// </summary>
        protected override int _tailleTableauIndiceTav
        {
            get
            {
                int lv_valRetour = 0;
                switch (mSyst_thermo_TS)
                {
                    case EnumSyst_thermo_TS.Air_Eau:
                        lv_valRetour = 7;
                        break;
                    case EnumSyst_thermo_TS.Eau_nappe_Eau:
                        lv_valRetour = 7;
                        break;
                    case EnumSyst_thermo_TS.Eau_glycolee_Eau:
                        lv_valRetour = 7;
                        break;
                    default:
                        throw new T5Exception(string.Format("Syst_thermo_TS non valide dans {0}", base.Donnees.Name));
                }
                return lv_valRetour;
            }
        }

        

        /// <summary>
        /// The upstream axis has 5 entries for air and glycol-water sources and 4 for groundwater.
        /// </summary>
        protected override int _tailleTableauIndiceTam
        {
            get
            {
                int lv_valRetour = 0;
                switch (mSyst_thermo_TS)
                {
                    case EnumSyst_thermo_TS.Air_Eau:
                        lv_valRetour = 5;
                        break;
                    case EnumSyst_thermo_TS.Eau_nappe_Eau:
                        lv_valRetour = 4;
                        break;
                    case EnumSyst_thermo_TS.Eau_glycolee_Eau:
                        lv_valRetour = 5;
                        break;
                    default:
                        throw new T5Exception(string.Format("Syst_thermo_TS non valide dans {0}", base.Donnees.Name));
                }
                return lv_valRetour;
            }
        }
        #endregion


        public GenPac_Ecs()
        {
            // Q_Cef_Ecs is created here so that Run_Ecs can index it directly.
            Q_Cef_Ecs = new RT_Consommations_Energies();
        }

        #region Propriétés

       
        public EnumLimTheta LimTheta { get; set; }

        /// <summary>
        /// The pump is compared against this downstream upper limit and Theta_Min_Am, combined as
        /// LimTheta specifies.
        /// </summary>
        public double Theta_Max_Av { get; set; }

        public double Theta_Min_Am { get; set; }

        public EnumStatutFonctPart Statut_Fonct_Part { get; set; }

        public EnumStatutFonctContinu Statut_Fonctionnement_Continu { get; set; }

        public EnumFoncCompr Fonctionnement_Compresseur { get; set; }

        /// <summary>
        /// This is the raw input value. Calculations read LRContminAjuste, which may replace or
        /// shift it.
        /// </summary>
        public double LRContminInitial { get; set; }

        /// <summary>
        /// null means not yet computed. One call to InitialiserValeurAjustee fills this field and
        /// _CcpLRcontminAjuste together.
        /// </summary>
        private double? _LRContminAjuste;
        
        /// <summary>
        /// Computed on first read and then cached. Later changes to the status properties or the
        /// initial values do not refresh it.
        /// </summary>
        public double LRContminAjuste
        {
            get
            {
                if (_LRContminAjuste == null)
                {
                    InitialiserValeurAjustee(out _LRContminAjuste, out _CcpLRcontminAjuste);
                }
                return (double)_LRContminAjuste;
            }
        }

        public double CcpLRContminInitial { get; set; }

        private double? _CcpLRcontminAjuste;

        /// <summary>
        /// Shares its lazy computation with LRContminAjuste, so reading either property fills both.
        /// </summary>
        public double CcpLRContminAjuste
        {
            get
            {
                if (_CcpLRcontminAjuste == null)
                {
                    InitialiserValeurAjustee(out _LRContminAjuste, out _CcpLRcontminAjuste);
                }
                return (double)_CcpLRcontminAjuste;
            }
        }

        
        #endregion

        /// <summary>
        /// Reports the Ecs operating type for this hot-water generator.
        /// </summary>
        public override RT_Types_Fonctionnements_Generateur Id_Fou_Gen
        {
            get
            {
                return RT_Types_Fonctionnements_Generateur.Ecs;
            }
        }

        /// <summary>
        /// Static, so the last Run_Ecs on any instance overwrites it for all instances.
        /// </summary>
        public static double mR_fonctecs { get; internal set; }
        /// <summary>
        /// When set to 1, RunPac charges the common auxiliaries for the whole time step even when
        /// the pump is idle or at part load.
        /// </summary>
        public int IdEcs_Seul { get; set; }
        public double Pn_Gen_Ecs { get; internal set; }
        public RT_Consommations_Energies Q_Cef_Ecs { get; internal set; }

        public double R_fonctecs { get; internal set; }


        /// <summary>
        /// Méthode Run_Ecs
        /// </summary>
        public double Run_Ecs(double ipQreq, double ipTheta_aval, double ipRat_puiDispo)
        {
            // RunPac returns the delivered energy lv_Qf_act. Run_Ecs passes that value back to its
            // caller.
            double pac_Pelec_trans = this.RunPac(ipQreq, ipTheta_aval, ipRat_puiDispo);

            this.Q_Cef_Ecs[RT_Types_Energies.Elec] = this.Q_cons;

            Pn_Gen_Ecs = _ValPabsAjuste * _ValCopOuEerAjuste * 1000.0;

            // The load ratio is stored both per instance and in the shared static.
            R_fonctecs = this.Taux_Charge;
            mR_fonctecs = this.Taux_Charge;

            return pac_Pelec_trans;
        }

        internal double RunPac(double ipQreq, double ipTheta_aval, double ipRat_puiDispo)
        {
            double lv_cons = double.NaN;
            double lv_RetProd_Pabs_ouv = double.NaN;
            double lv_Pelec_trans = 0.0;
            double lv_Pf_act;
            double lv_Qrest_act;
            double lv_Taux_Charge;
            double lv_Pec;

            // Throws before any computation if calendar data were never supplied.
            if (_DonneesCalendrier == null)
            {
                throw new T5Exception("Données calendrier absentes");
            }

            // Demand is divided by Rdim and scaled back at the end. For example, Qreq 12 with Rdim
            // 2 gives 6.
            double lv_Pf = ipQreq / Donnees.Rdim; // [kW]

            // Both values are interpolated on the matrices built in Initialise, at Theta_amont and
            // the requested downstream temperature.
            double lv_Perf = interpolerDepuisMatriceAvalAmont(this._TableauGenereMatricePerformances, Theta_amont, ipTheta_aval);
            double lv_Pabs = interpolerDepuisMatriceAvalAmont(this._TableauGenereMatricePuissanceAbsorbeePleineCharge, Theta_amont, ipTheta_aval);
            // Full-load output is performance × absorbed power. For example, 3 × 2 = 6.
            double lv_Pmax = lv_Perf * lv_Pabs;

            if (DeterminerPacEstSolliciteeEtFonctionnelle(lv_Pf, ipTheta_aval, Theta_amont))
            {

                // Output is capped at Pmax. Any excess demand goes to Qrest.
                lv_Pf_act = System.Math.Min(lv_Pf, lv_Pmax);

                lv_Qrest_act = lv_Pf - lv_Pf_act;

                // This is the load below which the compressor can no longer run continuously. For
                // example, 0.4 × 6 = 2.4.
                double lv_QpreAuxApel = this.LRContminAjuste * lv_Pmax;
                lv_Taux_Charge = lv_Pf_act / lv_Pmax;
                // LR measures the delivered output against that threshold rather than against
                // Pmax.
                double lv_LR = lv_Pf_act/lv_QpreAuxApel;

                // With IdEcs_Seul set to 1, the auxiliaries are charged for the whole hour;
                // otherwise only in proportion to the load ratio.
                lv_Pec = lv_Taux_Charge * this.Paux_Commune + (IdEcs_Seul == 1 ? 1.0 : 0.0) * (1 - lv_Taux_Charge) * this.Paux_Commune;
                
                // This is the absorbed power without the auxiliaries.
                double lv_Pebpcr = lv_Pabs - lv_Pec;
                // Example with LRContmin 0.4, Ccp 1, Pabs 2 and Pec 0.1: 0.4 × 1.9 × 1 / (0.8 −
                // 0.1) ≈ 1.086.
                double lv_CDppc = LRContminAjuste * lv_Pebpcr * CcpLRContminAjuste / (LRContminAjuste * lv_Pabs - CcpLRContminAjuste * lv_Pec);
                // This is the full-load performance without auxiliaries. With the figures above, 6
                // / 1.9 ≈ 3.16.
                double lv_UPCM = lv_Pmax / lv_Pebpcr;
                double lv_CDpc = lv_UPCM * lv_CDppc;

                // The continuous-running formula is used only for a declared continuous compressor
                // at or above the minimum continuous load. Every other case is treated as on/off
                // cycling.
                if (this.Statut_Fonct_Part == EnumStatutFonctPart.Declare && this.Fonctionnement_Compresseur == EnumFoncCompr.Continu && lv_Pf_act >= lv_QpreAuxApel)
                {
                    // Performance varies linearly with load ratio. At load ratio 1 it equals UPCM,
                    // and at load ratio LRContmin it equals UPCM × CDppc.
                    double lv_perf = lv_UPCM * (1 + (lv_CDppc - 1) * ((1 - lv_Taux_Charge) / (1 - LRContminAjuste)));
                    lv_Pelec_trans = lv_Pf_act / lv_perf;
                    // Continuous running has no cycling loss.
                    lv_RetProd_Pabs_ouv = 0.0;
                }
                else
                {
                    // This is the absorbed power at the minimum continuous load. With the figures
                    // above, 2.4 / 3.43 ≈ 0.70.
                    double lv_PabsLimExc = lv_QpreAuxApel / lv_CDpc;
                    // The expression simplifies to PabsLimExc × Taux_Charge / LRContmin. For
                    // example, 0.70 × 0.2 / 0.4 = 0.35.
                    lv_Pelec_trans = lv_PabsLimExc * (1 - (LRContminAjuste - lv_Taux_Charge) / LRContminAjuste);
                    double lv_iple = 0.5;
                    double lv_ncycb = 26.0;
                    // The cycling loss peaks at LR 0.5 and is zero at LR 0 and at LR 1. At LR 0.5
                    // it is 0.70 × 0.5 × 0.25 / 26 ≈ 0.0034.
                    lv_RetProd_Pabs_ouv = lv_PabsLimExc * (lv_iple * lv_LR * (1 - lv_LR) / lv_ncycb);
                }

                // Total consumption is the compressor power plus the auxiliaries plus the cycling
                // loss.
                lv_cons = lv_Pelec_trans + lv_Pec + lv_RetProd_Pabs_ouv;
            }
            else
            {
                // The pump is idle here, either because there is no demand or because the
                // temperatures are out of range. All demand is passed to Qrest.
                if (this.IdEcs_Seul == 1)
                {
                    //cas des PAC qui alimentent un ballon avec éléments électriques et dont la PAC ne fonctionne pas (Par exemple T° hors plage)
                    lv_cons = this.Paux_Commune;
                    lv_Pf_act = 0.0;
                    lv_Taux_Charge = 0.0;
                    lv_Qrest_act = lv_Pf;
                }
                else
                {
                    lv_cons = 0.0;
                    lv_Pf_act = 0.0;
                    lv_Taux_Charge = 0.0;
                    lv_Qrest_act = lv_Pf;
                }

                // Zeroed so that the Phi_Rejet formula below sees no compressor power.
                lv_Pec = 0.0; 
                lv_Pelec_trans = 0.0;
                lv_RetProd_Pabs_ouv = 0.0;
            }

            Phi_vc = 0.0;
            // Energy results are scaled back up by Rdim. Pmax is stored unscaled.
            Q_cons = lv_cons * Donnees.Rdim;
            double lv_Qf_act = lv_Pf_act * Donnees.Rdim;
            Q_fou = lv_Qf_act;
            Taux_Charge = lv_Taux_Charge;
            Qrest = lv_Qrest_act * Donnees.Rdim;
            // Phi_Rejet is never positive, because of Math.Min with 0.
            Phi_Rejet = Donnees.Rdim * System.Math.Min(0d, lv_Pelec_trans + lv_RetProd_Pabs_ouv - lv_Pf_act);
            Pmax = lv_Pmax;

            // This mode produces neither of these two quantities, so both are set to 0.
            Qprelec = 0.0;
            Waux_Pro = 0.0;

            return lv_Qf_act;
        }

        /// <summary>
        /// Returns false when demand is exactly 0. Mode 1 stops the pump only when the upstream
        /// temperature is below its minimum and the downstream temperature is above its maximum.
        /// Mode 2 stops it when either is out of range. With limits of −5 and 60 and readings of
        /// −10 and 55, mode 1 runs the pump and mode 2 stops it. PasDeLimite and any other value
        /// always run the pump.
        /// </summary>
        private bool DeterminerPacEstSolliciteeEtFonctionnelle(double ipQreq_act, double ipTheta_aval, double ipThetaAmont)
        {
            bool lv_Fonctionnement;
            if (!((ipQreq_act == 0)))
            {
                switch (this.LimTheta)
                {
                    case EnumLimTheta.LimiteUneEtAutreTemperatureSource:
                        if ((ipThetaAmont < Theta_Min_Am) && (ipTheta_aval > Theta_Max_Av))
                        {
                            lv_Fonctionnement = false;
                        }
                        else
                        {
                            lv_Fonctionnement = true;
                        }
                        break;
                    case EnumLimTheta.LimiteUneOuAutreTemperatureSource:
                        if ((ipThetaAmont < Theta_Min_Am) || (ipTheta_aval > Theta_Max_Av))
                        {
                            lv_Fonctionnement = false;
                        }
                        else
                        {
                            lv_Fonctionnement = true;
                        }
                        break;
                    default:
                        lv_Fonctionnement = true;
                        break;
                }
            }
            else
            {
                lv_Fonctionnement = false;
            }
            return lv_Fonctionnement;
        }

        /// <summary>
        /// If Declare, Continu and Certifie, the inputs are kept. Justifie adds 0.05 to the ratio
        /// and multiplies the coefficient by 0.9, so 0.3 and 1.0 become 0.35 and 0.9. ParDefaut
        /// gives 0.4 and 1.0. On/off cycling, or a part-load status of ParDefaut, gives 1.0 and
        /// 1.0. Any other combination throws.
        /// </summary>
        private void InitialiserValeurAjustee(out double? opLRContminAjuste, out double? opCcpLRContminAjuste)
        {
            switch (Statut_Fonct_Part)
            {
                case EnumStatutFonctPart.Declare:
                    switch (Fonctionnement_Compresseur)
                    {
                        case EnumFoncCompr.Continu:
                            switch (Statut_Fonctionnement_Continu)
                            {
                                case EnumStatutFonctContinu.Certifie:
                                    opLRContminAjuste = this.LRContminInitial;
                                    opCcpLRContminAjuste = this.CcpLRContminInitial;
                                    return;
                                case EnumStatutFonctContinu.Justifie:
                                    opLRContminAjuste = this.LRContminInitial + 0.05;
                                    opCcpLRContminAjuste = this.CcpLRContminInitial * 0.9;
                                    return;
                                case EnumStatutFonctContinu.ParDefaut:
                                    opLRContminAjuste = 0.4;
                                    opCcpLRContminAjuste = 1.0;
                                    return;
                                default:
                                    throw new T5Exception("Valeur de Statut_Fonctionnement_Continu non prise en charge");
                            }
                        case EnumFoncCompr.CycleMarcheArret:
                            opLRContminAjuste = 1.0;
                            opCcpLRContminAjuste = 1.0;
                            return;
                        default:
                            throw new T5Exception("Valeur de Fonctionnement_Compresseur non prise en charge");
                    }
                case EnumStatutFonctPart.ParDefaut:
                    opLRContminAjuste = 1.0;
                    opCcpLRContminAjuste = 1.0;
                    return;
                default:
                    throw new T5Exception("Valeur de Statut_Fonct_Part non prise en charge");
            }
        }

        /// <summary>
        /// Méthode Init_OnNewHour
        /// </summary>
        public void Init_OnNewHour(object sender, EventArgs e)
        {
            // Resets the shared static at each new hour, before any Run_Ecs call in that hour.
            mR_fonctecs = 0.0;
        }

        /// <summary>
        /// Méthode d'initialisation appelée depuis Init_ECS
        /// </summary>
        public virtual void Initialise()
        {
            //Contrôle des entrées
            InitialiserMatriceDepuisEntree();

            // Inputs are checked after the tables are loaded and before the matrices are built
            // from them.
            verifierEntree();

            //Création et Validation des matrices
            switch (this.mSyst_thermo_TS)
            {
                case EnumSyst_thermo_TS.Air_Eau:
                    new Outils_Prepro_Generateur().Create_Matrices_Pac_air_exterieur_eau_Ecs(Donnees.Name, (int) this.StatutDonnee, (int) this.StatutValPivot, this.Val_Pabs, this.Val_EerOuCop, this._COP_util_max, this._TableauPabs, this._TableauPerformance, this._TableauCOR, out this._TableauGenereValTempAmont, out this._TableauGenereValTempAval, out this._TableauGenereMatricePerformances, out this._TableauGenereMatricePuissanceAbsorbeePleineCharge, this.ChoixTempAval, this.ChoixTempAmont);
                    break;
                case EnumSyst_thermo_TS.Eau_nappe_Eau:
                    new Outils_Prepro_Generateur().Create_Matrices_Pac_eau_de_nappe_eau_Ecs(Donnees.Name, (int) this.StatutDonnee, (int) this.StatutValPivot, this.Val_Pabs, this.Val_EerOuCop, this._COP_util_max, this._TableauPabs, this._TableauPerformance, this._TableauCOR, out this._TableauGenereValTempAmont, out this._TableauGenereValTempAval, out this._TableauGenereMatricePerformances, out this._TableauGenereMatricePuissanceAbsorbeePleineCharge, this.ChoixTempAval, this.ChoixTempAmont);
                    break;
                case EnumSyst_thermo_TS.Eau_glycolee_Eau:
                    // Unlike the other two branches, this builder call receives no ChoixTempAval
                    // or ChoixTempAmont arguments.
                    new Outils_Prepro_Generateur().Create_Matrices_Pac_eau_glycolee_eau_Ecs(Donnees.Name, (int) this.StatutDonnee, (int) this.StatutValPivot, this.Val_Pabs, this.Val_EerOuCop, this._COP_util_max, this._TableauPabs, this._TableauPerformance, this._TableauCOR, out this._TableauGenereValTempAmont, out this._TableauGenereValTempAval, out this._TableauGenereMatricePerformances, out this._TableauGenereMatricePuissanceAbsorbeePleineCharge);
                    break;
                default:
                    throw new T5Exception(string.Format("Syst_thermo_TS non valide dans {0}", Donnees.Name));
            }

            // Same formula as heating mode, for example 2 × 1000 × 2.7 = 5400. Auxiliaries are not
            // recomputed here.
            Pn_Gen_Ecs = this._ValPabsAjuste * 1000d * this._ValCopOuEerAjuste;
        }

        /// <summary>
        /// Méthode appelée à la "Fin" des traitements
        /// </summary>
        /// <param name="sender">System.Object</param>
        /// <param name="e">System.EventArgs</param>
        public virtual void Termine(object sender, EventArgs e)
        {

        }
    }
}
