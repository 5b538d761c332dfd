using System;
using System.Linq;
using System.ComponentModel.Composition;

using RT2012.Extensions;

namespace T5_YACK_TorroTor
{
    [Export(typeof(RT2012.Extensions.IMoteur_Generateur_Extension))]
    [ExportMetadata("DataType", "T5_YACK_TorroTor.TorroTor_Data")]
    public class TorroTor_Moteur : RT2012.Extensions.IMoteur_Service_ECS, RT2012.Extensions.IMoteur_Generateur_Thermodynamique,
        RT2012.Extensions.IMoteur_Generateur_Extension
    {

        #region Paramètres

        /// <summary>
        /// Scop pivot
        /// </summary>
        public double COP_pc;

        /// <summary>
        /// Puissance absorbée en kW
        /// </summary>
        public double Pabs_pc;


        /// <summary>
        /// Énergie requise au pas actuel converti de Ws en Wh par unitaire (non multiplié par le nombre d'unitaire)
        /// </summary>
        public double Qreq_act;

        /// <summary>
        /// Données du générateur
        /// </summary>
        private TorroTor_Data _Data;

        #endregion


        [RT_SortieCalendrier(RT_Types_SortiesCalendrier.HL)]       
        public ISortieMoteur<int> Heure_Legal { get; set; }

        [RT_SortieCalendrier(RT_Types_SortiesCalendrier.MOIS)]
        public ISortieMoteur<RT_Mois> IMOIS { get; set; }

        [RT_SortieClimat(RT_Types_SortiesClimat.Theta_ext)]
        public ISortieMoteur<double> Theta_ext { get; set; }

        [RT_SortieClimat(RT_Types_SortiesClimat.Teau)]
        public ISortieMoteur<double> Teau { get; set; }


        /// <summary>
        /// Indentifiant de l'ECS seul, non implémenté
        /// </summary>
        public int IdEcs_Seul { get; set; }


        /// <summary>
        /// Puissance nominale du générateur en W
        /// </summary>
        public double Pn_Gen_Ecs { get; internal set; }

        /// <summary>
        /// Consommation d'électricité du générateur en Ws
        /// </summary>
        public RT_Consommations_Energies Q_Cef_Ecs { get; internal set; }


        /// <summary>
        /// Taux de fonctionnement pour l'ECS, R_22
        /// </summary>
        public double R_fonctecs { get; internal set; }


        /// <summary>
        /// ECS seule , R22-R25
        /// </summary>
        /// <param name="aQreq"></param>
        /// <param name="aTheta_aval"></param>
        /// <returns></returns>
        public double Run_Ecs(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {

            #region R23

            // Current outdoor and water temperatures are the two axes for the table lookups.
            double actTemp_amb = Theta_ext.Valeur;
            double actTemp_eau = Teau.Valeur;


            // Définition des grandeurs d'entrée, par générateur
            Qreq_act = (aQreq / this._Data.Rdim);


            // Détermination du COP et de Pabs à partir des températures
            COP_pc = interpolerDepuisMatriceAvalAmont(this.TableauPerformance, actTemp_amb, actTemp_eau);
            // Table values are in kW; multiplied by 1000 so every later quantity is in W.
            Pabs_pc = interpolerDepuisMatriceAvalAmont(this.TableauPabs, actTemp_amb, actTemp_eau) * 1000;       // convertion de kw en w


            // Puissance maximale fournie
            double actPouMax = Pabs_pc * COP_pc;


            // Puissance fournie = MIN(Qreq; PMax)
            double actPabs_Cal = Math.Min(Qreq_act, actPouMax);


            // Besoin restant = Qreq - Pabs_Cal
            double actqrest = (Qreq_act - actPabs_Cal);

            // Taux de charge = Pabs_Cal / PMax
            double ActcapaMax = (actPabs_Cal / actPouMax);


            // Puissance absorbée nominale
            double actPabsn = TableauPabs[2, 2] * 1000;


            // Puissance des auxiliaires = Taux x Pabsn
            double actTaux = this.mTaux * actPabsn;


            // The multiplication by 1 leaves the maximum output unchanged.
            double i28 = actPouMax * 1;


            // Puissance absorbée hors auxiliaires
            double actPabs = Pabs_pc - actTaux;


            // COP hors auxiliaires
            double actCOP_Hors_Aux = actPouMax / actPabs;

            // Numerator and denominator are the same quantity, so the ratio is 1 unless the
            // auxiliary power equals Pabs_pc, which gives 0/0.
            double actRatio_Pabs = 1 * actPabs * 1 / (1 * Pabs_pc - 1 * actTaux);

            double actCaPommax3 = actCOP_Hors_Aux * actRatio_Pabs;

            // Equals the absorbed power excluding auxiliaries scaled by the load ratio; at full
            // load it is actPabs, at half load half of it.
            double actCaPommax4 = i28 / actCaPommax3 * (1 - (1 - ActcapaMax) / 1);

            // Consommation du circulateur
            double actConso_Circulateur = 0;

            // Puissance absorbée totale
            double actpuissmod = actCaPommax4 + actTaux + actConso_Circulateur;

            // Computed but not reported in any output.
            double actCoeffcharge = actPabs_Cal / actpuissmod;


            // Consommation totale des générateurs
            double actqconsmod = actpuissmod * this._Data.Rdim;


            // Same value as ActcapaMax; with zero demand it is 0, and a zero maximum output makes
            // it undefined.
            double actqcsmod = actPabs_Cal / actPouMax;


            // Consommation des auxiliaires
            double actpaux = actTaux * this._Data.Rdim;


            // Énergie fournie
            double actqfou = actPabs_Cal * this._Data.Rdim;


            // Besoin restant
            double actqrestmod = actqrest * this._Data.Rdim;


            // Puissance rejetée
            double actphirejet = Math.Min(0, actpuissmod - actPabs_Cal) * this._Data.Rdim;


            // Electricity use for all identical units, reported under the reference electricity
            // entry.
            Q_Cef_Ecs[RT_Types_Energies.Electricite_Reference] = actqconsmod;

            R_fonctecs = ActcapaMax;

            // Outputs are overwritten on every call, so they hold only the last step's values.
            Phi_vc = 0; // Non géré en ECS
            Q_cons = actqconsmod;

            Q_fou = actqfou;

            // Always 0 for this generator.
            Qprelec = 0; // = 0, ceci n'est pas un EAI
            Qrest = actqrestmod;
            Taux_Charge = actqcsmod;
            Waux_Pro = actpaux;
            Phi_Rejet = actphirejet;

            // Nominal power is the product of the centre cells, the pivot values, converted from kW
            // to W; with pivot COP 3 and 1.5 kW absorbed this gives 4500 W.
            Pn_Gen_Ecs = TableauPabs[2, 2] * 1000 * TableauPerformance[2, 2];

            // Full-load output available in this step, per unit like Pn_Gen_Ecs.
            Pmax = actPouMax;

            #endregion

            return actqfou;
        }


        #region IGE_Générateur


        /// <summary>
        /// Impl IMoteur_Generateur 
        /// </summary>
        public ICOMETH_Data_Generateur Data
        {
            get
            {
                return this._Data;
            }
            set
            {
                // The cast throws if the host passes another data type; Initialise and Run_Ecs
                // rely on this field being set.
                this._Data = (TorroTor_Data)value;
            }
        }


        /// <summary>
        /// Impl IMoteur_Generateur 
        /// </summary>
        public RT_Types_Energies Id_En_Gen // S008
        {
            get { return RT_Types_Energies.Electricite_Reference; }
        }
        

        /// <summary>
        /// Non utilisé. Cependant pour un générateur avec appoint, on peut voir le moteur comme un convertisseur EnR.L’électricité complémentaire 
        /// fourni peut venir totalement ou partiellement d’une sommation des problématiques PV + auxiliaires.
        /// Entrées la demande énergétique [besoins + pertes + consommations], et selon le besoin disponible, en tenir
        /// compte en sortie dans le calcul des consommations d'électricité.
        /// Impl IMoteur_Generateur 
        /// besoins utiles [en Wh]
        /// </summary>
        public double Phi_vc { get; internal set; }


        /// <summary>
        /// Valeur Max calculée à chaque pas de temps
        /// </summary>
        public double Pmax { get; internal set; }


        /// <summary>
        /// Impl IMoteur_Generateur 
        /// </summary>
        public double Q_cons { get; internal set; }


        /// <summary>
        /// Impl IMoteur_Generateur 
        /// </summary>
        public double Q_fou { get; internal set; }


        /// <summary>
        /// Impl IMoteur_Generateur 
        /// </summary>
        public double Theta_amb { get; set; }


        /// <summary>
        /// Impl IMoteur_Generateur 
        /// </summary>
        public double Waux_Pro { get; internal set; }


        /// <summary>
        /// Impl IMoteur_Generateur 
        /// </summary>
        public double Phi_Rejet { get; internal set; }

        #endregion

        #region IMoteur_Generateur_Thermodynamique

        /// <summary>
        /// Impl IMoteur_Generateur_Thermodynamique
        /// </summary>
        public IMoteur_Source_Amont Source_Amont { get; set; }
        
        /// <summary>
        /// Impl IMoteur_Generateur_Thermodynamique
        /// </summary>
        public double Theta_amont { get; set; }

        /// <summary>
        /// Impl IMoteur_Generateur_Thermodynamique
        /// </summary>
        public double Waux_Am { get; set; }

        #endregion  // IMoteur_Generateur_Thermodynamique






        #region IMoteur_Service_ECS

        /// <summary>
        /// Impl IMoteur_Service_ECS 
        /// </summary>
        public RT_Types_Fonctionnements_Generateur Id_Fou_Gen // S001
        {
            get
            {
                return RT_Types_Fonctionnements_Generateur.ECS;
            }
        }

        /// <summary>
        /// Impl IMoteur_Service_ECS 
        /// </summary>
        public double Qprelec { get; internal set; }


        /// <summary>
        /// Impl IMoteur_Service_ECS 
        /// </summary>
        public double Qrest { get; internal set; }


        /// <summary>
        /// Taux de charge affecté au fonctionnement du générateur
        /// </summary>
        public double Taux_Charge
        {
            get;
            internal set; //S007
        }

        #endregion

        /// <summary>
        ///  ctor() Impl IMoteur
        /// </summary>
        public TorroTor_Moteur()
        {
            // Created here so Run_Ecs can write into it without a null check.
            this.Q_Cef_Ecs = new RT_Consommations_Energies();
        }


        /// <summary>
        /// DEST
        /// </summary>
        ~TorroTor_Moteur()
        {
            this.Q_Cef_Ecs = null;
        }


        #region Event

        /// <summary>
        /// Init_OnNewHour
        /// </summary>
        /// <param name="sender">La source de l'événement</param>
        /// <param name="e">Un objet RT2012_MoteurEventArgs contenant la donnée de l'heure et de la minute</param>
        public void Init_OnNewHour(object sender, EventArgs e)
        {
        }


        #endregion

        public double[] TableauGenereValTempAmont { get; private set; }

        public double[] TableauGenereValTempAval { get; private set; }

        public double[,] TableauPerformance { get; private set; }

        public double[,] TableauPabs { get; private set; }

        public double mTaux { get; private set; }



        /// <summary>
        /// Must run after Data is set and before Run_Ecs, which reads mTaux and both tables.
        /// </summary>
        public void Initialise()
        {


            double actCOPN = _Data.ValCOP_Pivot;
            double actPabsN = _Data.ValPabs_Pivot;

            // Taux auxiliaires puissance
            switch (_Data.Statut_Taux)
            {
                // Default status uses a fixed 2 % auxiliary share regardless of the declared Taux.
                case TorroTor_Data.E_Valeur_Certifiee_Justifiee_Defaut_Taux.Defaut:
                    this.mTaux = 0.02;
                    break;
                case TorroTor_Data.E_Valeur_Certifiee_Justifiee_Defaut_Taux.Justifiee:
                    // Justified values carry a 10 % penalty: 0.05 becomes 0.055.
                    this.mTaux = _Data.Taux * 1.1;
                    break;
                case TorroTor_Data.E_Valeur_Certifiee_Justifiee_Defaut_Taux.Certifiee:
                    this.mTaux = _Data.Taux;
                    break;
                default:
                    // Only the three declared statuses are accepted; an unknown value stops
                    // initialisation.
                    throw new Exception("Statut_Taux non valide");
            }

            // Températures amont et aval des matrices
            this.TableauGenereValTempAmont = new double[] { -7, 2, 7, 20, 35 };
            // Both axes must stay in ascending order with 5 entries each to match the 5×5 tables
            // and the search in PointInterpolationTheta.
            this.TableauGenereValTempAval = new double[] { 2, 10, 15, 20, 26 };



            // Coefficents de correction issu des valeurs pivot
            const double kCorr_COP_N_ma_e = 0.500;
            // Column factors along the upstream axis; the pivot column (7 °C, index 2) has factor
            // 1.
            const double kCorr_COP_N_m_e = 0.800;
            const double kCorr_COP_N_e = 1.250;
            const double kCorr_COP_N_p_e = 1.500;

            // Row factors along the water axis; the pivot row (15 °C, index 2) has factor 1.
            const double kCorr_COP_N_ma_n = 1.26;
            const double kCorr_COP_N_m_n = 1.10;
            const double kCorr_COP_N_p_n = 0.90;
            const double kCorr_COP_N_ma_p = 0.78;

            // COP
            this.TableauPerformance = new double[,] { 
                {actCOPN*kCorr_COP_N_ma_e*kCorr_COP_N_ma_n,actCOPN*kCorr_COP_N_m_e*kCorr_COP_N_ma_n,actCOPN*kCorr_COP_N_ma_n,actCOPN*kCorr_COP_N_e*kCorr_COP_N_ma_n,actCOPN*kCorr_COP_N_p_e*kCorr_COP_N_ma_n},
                {actCOPN*kCorr_COP_N_ma_e*kCorr_COP_N_m_n,actCOPN*kCorr_COP_N_m_e*kCorr_COP_N_m_n,actCOPN*kCorr_COP_N_m_n,actCOPN*kCorr_COP_N_e*kCorr_COP_N_m_n,actCOPN*kCorr_COP_N_p_e*kCorr_COP_N_m_n},
                {actCOPN*kCorr_COP_N_ma_e,actCOPN*kCorr_COP_N_m_e,actCOPN,actCOPN*kCorr_COP_N_e,actCOPN*kCorr_COP_N_p_e},
                {actCOPN*kCorr_COP_N_ma_e*kCorr_COP_N_p_n,actCOPN*kCorr_COP_N_m_e*kCorr_COP_N_p_n,actCOPN*kCorr_COP_N_p_n,actCOPN*kCorr_COP_N_e*kCorr_COP_N_p_n,actCOPN*kCorr_COP_N_p_e*kCorr_COP_N_p_n},
                {actCOPN*kCorr_COP_N_ma_e*kCorr_COP_N_ma_p,actCOPN*kCorr_COP_N_m_e*kCorr_COP_N_ma_p,actCOPN*kCorr_COP_N_ma_p,actCOPN*kCorr_COP_N_e*kCorr_COP_N_ma_p,actCOPN*kCorr_COP_N_p_e*kCorr_COP_N_ma_p}
             };



            // Coefficients de correction pour la puissance absorbée
            const double kCorr_Pabs_N_ma_e = 0.860;
            const double kCorr_Pabs_N_m_e = 0.950;
            const double kCorr_Pabs_N_e = 1.13;
            const double kCorr_Pabs_N_p_e = 1.28;
            const double kCorr_Pabs_N_ma_n = 1.13;
            const double kCorr_Pabs_N_m_n = 1.05;
            const double kCorr_Pabs_N_p_n = 0.95;
            const double kCorr_Pabs_N_ma_p = 0.89;


            // Rows follow the water axis and columns the upstream axis, the same layout as the COP
            // table; each cell is pivot × row factor × column factor, e.g. 2 kW × 1.13 × 0.86 ≈
            // 1.94 kW at [0, 0].
            this.TableauPabs = new double[,] {
                {actPabsN*kCorr_Pabs_N_ma_e*kCorr_Pabs_N_ma_n, actPabsN*kCorr_Pabs_N_m_e*kCorr_Pabs_N_ma_n, actPabsN*kCorr_Pabs_N_ma_n,actPabsN*kCorr_Pabs_N_e*kCorr_Pabs_N_ma_n,actPabsN*kCorr_Pabs_N_p_e*kCorr_Pabs_N_ma_n},
                {actPabsN*kCorr_Pabs_N_ma_e*kCorr_Pabs_N_m_n, actPabsN*kCorr_Pabs_N_m_e*kCorr_Pabs_N_m_n, actPabsN*kCorr_Pabs_N_m_n,actPabsN*kCorr_Pabs_N_e*kCorr_Pabs_N_m_n,actPabsN*kCorr_Pabs_N_p_e*kCorr_Pabs_N_m_n}, 
                {actPabsN*kCorr_Pabs_N_ma_e, actPabsN*kCorr_Pabs_N_m_e, actPabsN,actPabsN*kCorr_Pabs_N_e,actPabsN*kCorr_Pabs_N_p_e}, 
                {actPabsN*kCorr_Pabs_N_ma_e*kCorr_Pabs_N_p_n, actPabsN*kCorr_Pabs_N_m_e*kCorr_Pabs_N_p_n, actPabsN*kCorr_Pabs_N_p_n,actPabsN*kCorr_Pabs_N_e*kCorr_Pabs_N_p_n,actPabsN*kCorr_Pabs_N_p_e*kCorr_Pabs_N_p_n}, 
                {actPabsN*kCorr_Pabs_N_ma_e*kCorr_Pabs_N_ma_p, actPabsN*kCorr_Pabs_N_m_e*kCorr_Pabs_N_ma_p, actPabsN*kCorr_Pabs_N_ma_p,actPabsN*kCorr_Pabs_N_e*kCorr_Pabs_N_ma_p,actPabsN*kCorr_Pabs_N_p_e*kCorr_Pabs_N_ma_p}
            };

        }




        public void Termine(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Fonction d'interpolation à deux variables
        /// Exemple:
        ///    Interpolation de la matrice puissance absorbée 
        ///    ipMatriceAvalAmont   : Matrice à interpoler
        ///    Tableau Puissance    :Définition des tableaux de valeurs de température amont et aval interpollées    
        ///    ipTheta_Amont        : Température amont
        ///    ipTheta_Aval         : Température aval
        /// </summary>
        /// <returns></returns>
        private double interpolerDepuisMatriceAvalAmont(double[,] ipMatriceAvalAmont, double ipTheta_Amont, double ipTheta_Aval)
        {
            // Locates each temperature in its axis and gives the weights for bilinear
            // interpolation.
            PointInterpolationTheta aPointAmont = new PointInterpolationTheta(TableauGenereValTempAmont, ipTheta_Amont);
            PointInterpolationTheta aPointAval = new PointInterpolationTheta(TableauGenereValTempAval, ipTheta_Aval);

            // Matrix is indexed [water, upstream]; the four weights sum to 1 inside the grid.
            double aIp1 = (1 - aPointAmont.C) * (1 - aPointAval.C) * ipMatriceAvalAmont[aPointAval.I1, aPointAmont.I1];
            double aIp2 = (aPointAmont.C) * (1 - aPointAval.C) * ipMatriceAvalAmont[aPointAval.I1, aPointAmont.I2];
            double aIp3 = (aPointAval.C) * (1 - aPointAmont.C) * ipMatriceAvalAmont[aPointAval.I2, aPointAmont.I1];
            double aIp4 = (aPointAmont.C) * (aPointAval.C) * ipMatriceAvalAmont[aPointAval.I2, aPointAmont.I2];

            return (aIp1 + aIp2 + aIp3 + aIp4);
        }


        /// <summary>
        /// Positionne dans un tableau de température
        /// </summary>
        internal class PointInterpolationTheta
        {
            /// <summary>
            /// ctor() Positionne dans un tableau de température
            /// </summary>
            /// <param name="ipTableauValTheta"></param>
            /// <param name="ipThetaH"></param>
            public PointInterpolationTheta(double[] ipTableauValTheta, double ipThetaH)
            {
                this.ThetaH = ipThetaH;

                // Below the first entry both indices are 0 so the edge value is used; C may be
                // nonzero but the weights still sum to 1 and hit the same cell.
                if (ipThetaH < ipTableauValTheta[0])
                {
                    this.I1 = 0;
                    this.I2 = 0;
                    this.Theta1 = this.ThetaH;
                    this.Theta2 = ipTableauValTheta[0];
                    return;
                }

                // Above the last entry both indices point at the last cell, holding the edge value
                // constant.
                if (ipThetaH > ipTableauValTheta[ipTableauValTheta.Length - 1])
                {
                    this.I1 = ipTableauValTheta.Length - 1;
                    this.I2 = ipTableauValTheta.Length - 1;

                    this.Theta1 = ipTableauValTheta[ipTableauValTheta.Length - 1];
                    this.Theta2 = ipThetaH;
                    return;
                }


                // Starts at 1 because each step compares against the upper bound of the segment
                // [i-1, i]. Example: 10 on the upstream axis gives I1=2 (7), I2=3 (20), the segment
                // 7–20, so C = (10-7)/13 ≈ 0.23.
                for (int i = 1; i < ipTableauValTheta.Length; i++)
                {
                    // A value equal to an entry falls into the segment ending there, giving C = 1.
                    if (ipThetaH <= ipTableauValTheta[i])
                    {
                        this.I1 = i - 1;
                        this.I2 = i;

                        this.Theta1 = ipTableauValTheta[I1];
                        this.Theta2 = ipTableauValTheta[I2];
                        return;
                    }
                }
            }


            /// <summary>
            /// Température
            /// </summary>
            public double ThetaH { get; private set; }


            /// <summary>
            /// Index
            /// </summary>
            public int I1 { get; private set; }


            /// <summary>
            /// Température 1
            /// </summary>
            public double Theta1 { get; private set; }


            /// <summary>
            /// Index
            /// </summary>
            public int I2 { get; private set; }


            /// <summary>
            /// Température 2
            /// </summary>
            public double Theta2 { get; private set; }


            /// <summary>
            /// Coefficient d'interpolation
            /// </summary>
            public double C { get { return ((this.ThetaH - this.Theta1) / (this.Theta2 - this.Theta1)); } }
        }


        #region Enum.

        /// <summary>
        /// Indique la provenance d'une donnée, certifié ou non.
        /// </summary>
        internal enum EnumStatutDonnee
        {
            ValPerfCertif = 1,
            ValPerfNonCertif = 2,
        }


        /// <summary>
        /// Indique la source d'origine de la donnée Src_ValPivot.
        /// </summary>
        internal enum EnumStatutValPivot
        {
            ValDeclaree = 1,
            ValDefaut = 2
        }

        #endregion 
    }

}
