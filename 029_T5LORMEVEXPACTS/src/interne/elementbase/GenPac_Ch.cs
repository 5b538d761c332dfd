/*
 * Supplies the heating-mode behaviour of a heat-pump generator on top of GenPacBaseChFr. Several
 * getters pick per-source constants from mSyst_thermo_TS: the pivot indices, the table sizes and
 * the COP ceiling. Any source type other than the three handled throws T5Exception. Initialise
 * loads and checks the inputs, then has Outils_Prepro_Generateur build the generated temperature
 * axes and the performance and absorbed-power matrices through out parameters. It then derives the
 * nominal power and the auxiliary power. Each call to Run_Ch runs the base RunPacChFr computation
 * and copies its consumption into Q_Cef_Ch.
 */
using System;
using RT2012.Extensions;
using T5_LORMEVEX_PAC_TS.interne.elementbase;

namespace T5_LORMEVEX_PAC_TS.interne.elementbase
{
    internal abstract class GenPac_Ch : GenPacBaseChFr, IMoteur_Service_Chauffage
    {
        #region abstract & virtual

        /// <summary>
        /// The downstream pivot index is 1 for all three source types.
        /// </summary>
        protected override int _indexPivotTav
        {
            get
            {
                int lv_valRetour = 0;
                switch (mSyst_thermo_TS)
                {
                    case EnumSyst_thermo_TS.Air_Eau:
                        lv_valRetour = 1;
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
        /// The upstream pivot index is 3 for air sources and 1 for both water sources.
        /// </summary>
        protected override int _indexPivotTam
        {
            get
            {
                int lv_valRetour = 0;
                switch (mSyst_thermo_TS)
                {
                    case EnumSyst_thermo_TS.Air_Eau:
                        lv_valRetour = 3;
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
        /// The downstream axis has 5 entries for every source type.
        /// </summary>
        protected override int _tailleTableauIndiceTav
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
                        lv_valRetour = 5;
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

        /// <summary>
        /// The upstream axis has 5 entries for air and glycol-water sources but only 4 for
        /// groundwater.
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

        /// <summary>
        /// This COP ceiling is passed to the matrix builder in Initialise: 3.5 for air, 4.7 for
        /// groundwater and 3.7 for glycol water.
        /// </summary>
        protected override double _COP_util_max
        {
            get
            {
                double lv_valRetour = 0.0;
                switch (mSyst_thermo_TS)
                {
                    case EnumSyst_thermo_TS.Air_Eau:
                        lv_valRetour = 3.5;
                        break;
                    case EnumSyst_thermo_TS.Eau_nappe_Eau:
                        lv_valRetour = 4.7;
                        break;
                    case EnumSyst_thermo_TS.Eau_glycolee_Eau:
                        lv_valRetour = 3.7;
                        break;
                    default:
                        throw new T5Exception(string.Format("Syst_thermo_TS non valide dans {0}", base.Donnees.Name));
                }
                return lv_valRetour;
            }
        }

        #endregion

        /// <summary>
        /// Q_Cef_Ch is created here so that Run_Ch can index it without a null check.
        /// </summary>
        public GenPac_Ch()
        {
            this.Q_Cef_Ch = new RT_Consommations_Energies();
        }

        #region Init

        /// <summary>
        /// Reports the ChFr operating type for this heating generator.
        /// </summary>
        public override RT_Types_Fonctionnements_Generateur Id_Fou_Gen
        {
            get
            {
                return RT_Types_Fonctionnements_Generateur.ChFr;
            }
        }

        /// <summary>
        /// Méthode d'initialisation appelée depuis Init_Chauffage
        /// </summary>
        public virtual void Initialise()
        {
            // The input tables must be filled before verifierEntree checks them and before the
            // builder reads _TableauPabs, _TableauPerformance and _TableauCOR.
            InitialiserMatriceDepuisEntree();

            verifierEntree();

            //Création et Validation des matrices
            switch (this.mSyst_thermo_TS)
            {
                // All three branches pass the same arguments to a builder specific to the source
                // type. Each builder returns the four generated tables through out parameters.
                case EnumSyst_thermo_TS.Air_Eau:
                    new Outils_Prepro_Generateur().Create_Matrices_Pac_air_exterieur_eau_Ch(Donnees.Name, (int) this.StatutDonnee, (int) this.StatutValPivot, this.Val_Pabs, this.Val_EerOuCop, this._COP_util_max, this._TableauPabs, this._TableauPerformance, this._TableauCOR, out this._TableauGenereValTempAmont, out this._TableauGenereValTempAval, out this._TableauGenereMatricePerformances, out this._TableauGenereMatricePuissanceAbsorbeePleineCharge, this.ChoixTempAval, this.ChoixTempAmont);
                    break;
                case EnumSyst_thermo_TS.Eau_nappe_Eau:
                    new Outils_Prepro_Generateur().Create_Matrices_Pac_eau_de_nappe_eau_Ch(Donnees.Name, (int) this.StatutDonnee, (int) this.StatutValPivot, this.Val_Pabs, this.Val_EerOuCop, this._COP_util_max, this._TableauPabs, this._TableauPerformance, this._TableauCOR, out this._TableauGenereValTempAmont, out this._TableauGenereValTempAval, out this._TableauGenereMatricePerformances, out this._TableauGenereMatricePuissanceAbsorbeePleineCharge, this.ChoixTempAval, this.ChoixTempAmont);
                    break;
                case EnumSyst_thermo_TS.Eau_glycolee_Eau:
                    new Outils_Prepro_Generateur().Create_Matrices_Pac_eau_glycolee_eau_Ch(Donnees.Name, (int) this.StatutDonnee, (int) this.StatutValPivot, this.Val_Pabs, this.Val_EerOuCop, this._COP_util_max, this._TableauPabs, this._TableauPerformance, this._TableauCOR, out this._TableauGenereValTempAmont, out this._TableauGenereValTempAval, out this._TableauGenereMatricePerformances, out this._TableauGenereMatricePuissanceAbsorbeePleineCharge, this.ChoixTempAval, this.ChoixTempAmont);
                    break;
                default:
                    throw new T5Exception(string.Format("Syst_thermo_TS non valide dans {0}", Donnees.Name));
            }

            // Nominal power is the adjusted absorbed power × 1000 × the adjusted COP. For example,
            // 2 × 1000 × 3.5 = 7000.
            Pn_Gen_Ch = this._ValPabsAjuste * 1000d * this._ValCopOuEerAjuste;
            // Auxiliary power is TauxAjuste × the adjusted absorbed power × 1000. For example,
            // 0.02 × 2 × 1000 = 40.
            Paux_Commune_Ch = this.TauxAjuste * this._ValPabsAjuste * 1000d;
        }
        #endregion

        #region IProcesseur_Chauffage

        /// <summary>
        /// Set at the end of Initialise and again on every Run_Ch call.
        /// </summary>
        public double Pn_Gen_Ch { get; internal set; }

        public double Paux_Commune_Ch { get; set; }

        /// <summary>
        /// Holds the consumption per energy type. Only the Elec entry is written here.
        /// </summary>
        public RT_Consommations_Energies Q_Cef_Ch { get; internal set; }


        /// <summary>
        /// Méthode Run_Ch
        /// </summary>
        public double Run_Ch(double ipQreq, double ipTheta_aval, double ipRat_puiDispo)
        {
            // RunPacChFr fills the base results (Q_cons, Q_fou and the others) that the next lines
            // read.
            RunPacChFr(ipQreq, ipTheta_aval, ipRat_puiDispo);

            // All consumption is booked as electricity.
            this.Q_Cef_Ch[RT_Types_Energies.Elec] = this.Q_cons;

            // Recomputed on every call with the same formula as Initialise.
            Pn_Gen_Ch = _ValPabsAjuste * _ValCopOuEerAjuste * 1000.0;

            // Returns the energy delivered, not the energy consumed.
            return this.Q_fou;
        }

     

        /// <summary>
        /// Méthode Init_OnNewHour
        /// </summary>
        public void Init_OnNewHour(object sender, EventArgs e)
        {
         
        }


        /// <summary>
        /// Méthode appelée à la "Fin" des traitements
        /// </summary>
        /// <param name="sender">System.Object</param>
        /// <param name="e">System.EventArgs</param>
        public virtual void Termine(object sender, EventArgs e)
        {

        }


        #endregion
    }
}
