/*
 * Models a heat pump in cooling mode for one time step. The abstract base class turns a requested
 * load, an aval temperature and an available-power ratio into delivered, consumed, leftover and
 * rejected energy. The derived cooling class builds the 5×5 performance and absorbed-power tables
 * that the base interpolates. Initialise must run first: it fills the temperature grids and both
 * matrices, through a preprocessing tool for air/water units or through
 * Construire_Matrices_EER_Pabs_PAC_Eau_Eau for water units, and sets the nominal power. Each
 * Run_Fr call then goes through RunPacChFr, which checks source temperature limits, interpolates
 * capacity and absorbed power, and chooses between a continuous part-load formula and an on/off
 * cycling formula using a lazily cached minimum-load ratio and its correction. Results are written
 * to inherited members such as Q_cons, Q_fou, Qrest and Phi_Rejet, and Run_Fr reads them back.
 */
#region directives
using System;
using System.Collections.Generic;
using System.Linq;
using RT2012.Extensions;

#endregion

namespace T5_LORMEVEX_PAC_TS.interne.elementbase
{
    /// <summary>
    /// Partie des traitements destinés à tous les générateurs pac côté froid uniquement.
    /// </summary>
    abstract class GenPacBaseChFr : GenPacBase
    {
        /// <summary>
        /// Part-load efficiency from the latest RunPacChFr call: delivered part-load power divided
        /// by total consumed power. It is reset to 0 at the start of every run and stays 0 when the
        /// pump is off.
        /// </summary>
        protected double dCOP_LR; 
        /// <summary>
        /// Auxiliary power of the latest RunPacChFr call, reset to 0 first and recomputed in both
        /// the running and the stopped branch.
        /// </summary>
        protected double dPauxChFr;
        /// <summary>
        /// Selects how DeterminerPacEstSolliciteeEtFonctionnelleAerothermie applies the temperature
        /// limits. PasDeLimite never blocks, the "Ou" value blocks when either limit is crossed,
        /// and the "Et" value blocks only when both are crossed.
        /// </summary>
        internal enum EnumLimTheta
        {
            PasDeLimite = 0,
            LimiteUneOuAutreTemperatureSource = 2,
            LimiteUneEtAutreTemperatureSource = 1,
        }


        /// <summary>
        /// Source of the part-load data for InitialiserValeurAjustee. Declare uses the compressor
        /// mode and the continuous status, ParDefaut forces both adjusted values to 1, and
        /// SansObjet makes the adjusted getters throw. SansObjet is also the default 0 of an unset
        /// property.
        /// </summary>
        internal enum EnumStatutFonctPart
        {
            SansObjet = 0,
            Declare = 1,
            ParDefaut = 2
        }

        /// <summary>
        /// Refines Declare when the compressor runs continuously. Certifie keeps the initial
        /// values, Justifie adds 0.05 to the ratio and scales the correction by 0.9, and ParDefaut
        /// replaces them with 0.4 and 1.
        /// </summary>
        internal enum EnumStatutFonctContinu
        {
            Certifie = 0,
            Justifie = 1,
            ParDefaut = 2,
        }

        /// <summary>
        /// Compressor mode. It has no 0 member, so an unset value matches neither case in
        /// InitialiserValeurAjustee and throws when the part-load status is Declare. Only Continu
        /// with Declare enables the modulation formula in RunPacChFr.
        /// </summary>
        internal enum EnumFoncCompr
        {
            Continu = 1,
            CycleMarcheArret = 2,
        }

        /// <summary>
        /// Emitter inertia class, used only as the key into _listeCorrespondanceTypoEmetteurDfou0
        /// in the cycling branch. An unset value (0) is not a key, so the dictionary lookup throws
        /// KeyNotFoundException.
        /// </summary>
        public enum EnumTypoEmetteur
        {
            TypoInertieForte = 1,
            TypoInertieMoyenne = 2,
            TypoInertieLegere = 3,
            TypoInertieTresLegere = 4
        }
        #region SIG_EventHandlers
        #endregion
        #region Attributs

        public EnumStatutFonctPart Statut_Fonct_Part { get; set; }
        public EnumStatutFonctContinu Statut_Fonctionnement_Continu { get; set; }
        public EnumLimTheta LimTheta { get; set; }
        /// <summary>
        /// Source temperature bounds checked before each run. The cooling branch uses Theta_Max_Am
        /// and Theta_Min_Av, the other branch uses Theta_Min_Am and Theta_Max_Av, and LimTheta
        /// decides whether one crossed bound is enough to block.
        /// </summary>
        public double Theta_Max_Av { get; set; }

        public double Theta_Min_Am { get; set; }

        public double Theta_Min_Av { get; set; }

        public double Theta_Max_Am { get; set; }

        /// <summary>
        /// Declared minimum continuous load ratio, read only by InitialiserValeurAjustee;
        /// RunPacChFr always uses the adjusted value.
        /// </summary>
        public double LRContminInitial { get; set; }

        /// <summary>
        /// Backing cache for the adjusted ratio; it stays null until the first read of either
        /// adjusted property.
        /// </summary>
        private double? _LRContminAjuste;
        public double LRContminAjuste
        {
            get
            {
                // Both adjusted values are computed together on the first read and then cached.
                // Later changes to the status properties or initial values do not reach them, so
                // those inputs must be set before the first run.
                if (!_LRContminAjuste.HasValue)
                {
                    InitialiserValeurAjustee(out _LRContminAjuste, out _CcpLRcontminAjuste);   
                }
                return _LRContminAjuste.Value;
            }
        }

        /// <summary>
        /// Declared correction coefficient at minimum continuous load, adjusted in the same call as
        /// the ratio.
        /// </summary>
        public double CcpLRContminInitial { get; set; }

        private double? _CcpLRcontminAjuste;
        public double CcpLRContminAjuste
        {
            get
            {
                // Same shared initialisation as LRContminAjuste, so whichever getter runs first
                // fills both caches.
                if (!_CcpLRcontminAjuste.HasValue)
                {
                    InitialiserValeurAjustee(out _LRContminAjuste, out _CcpLRcontminAjuste);
                }
                return _CcpLRcontminAjuste.Value;
            }
        }

        /// <summary>
        /// Picks the adjusted minimum load ratio and its correction from the status flags. Example
        /// for Declare, Continu, Justifie with LRContminInitial 0.3 and CcpLRContminInitial 0.95:
        /// ratio 0.35, correction 0.855. Cycle-on/off or a default part-load status gives ratio 1
        /// and correction 1, and RunPacChFr always handles those cases in its cycling branch.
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
                                    opLRContminAjuste = LRContminInitial;
                                    opCcpLRContminAjuste = CcpLRContminInitial;
                                    break;
                                case EnumStatutFonctContinu.Justifie:
                                    opLRContminAjuste = LRContminInitial+ 0.05;
                                    opCcpLRContminAjuste = CcpLRContminInitial * 0.9;
                                    break;
                                case EnumStatutFonctContinu.ParDefaut:
                                    // Default continuous data: 40 % minimum load and no
                                    // correction.
                                    opLRContminAjuste = 0.4;
                                    opCcpLRContminAjuste = 1;
                                    break;
                                default:
                                    throw new T5Exception("Valeur de Statut_Fonctionnement_Continu non prise en charge");
                            }
                            break;
                        case EnumFoncCompr.CycleMarcheArret:
                            opLRContminAjuste = 1;
                            opCcpLRContminAjuste = 1;
                            break;
                        default:
                            throw new T5Exception("Valeur de Fonctionnement_Compresseur non prise en charge");
                    }
                    break;
                case EnumStatutFonctPart.ParDefaut:
                    opLRContminAjuste = 1;
                    opCcpLRContminAjuste = 1;
                    break;
                // SansObjet and any value outside the enum end up here.
                default:
                    throw new T5Exception("Valeur de Statut_Fonct_Part non prise en charge");
            }
        }

        public EnumTypoEmetteur Typo_Emetteur { get; set; }

        public EnumFoncCompr Fonctionnement_Compresseur { get; set; }

        #endregion
        #region Constructeur

        public GenPacBaseChFr()
        {
        }
        #endregion

        #region Destructeur
        #endregion

        #region Outils_de_base
        /// <summary>
        /// Constant factor in the cycling degradation term FD_comp of RunPacChFr.
        /// </summary>
        const double _Deq = 0.5;
        /// <summary>
        /// Divisor DF_MaxL of the cycling degradation term, chosen by emitter inertia; a larger
        /// value gives a smaller cycling loss. Example with TauxDecharge 0.5: TypoInertieForte
        /// gives 0.5 × 0.25 / 32 ≈ 0.0039, and TypoInertieTresLegere gives 0.5 × 0.25 / 2 = 0.0625.
        /// </summary>
        private Dictionary<EnumTypoEmetteur, double> _listeCorrespondanceTypoEmetteurDfou0 = new Dictionary<EnumTypoEmetteur, double>()
        {
            {EnumTypoEmetteur.TypoInertieForte, 32},
            {EnumTypoEmetteur.TypoInertieMoyenne, 19},
            {EnumTypoEmetteur.TypoInertieLegere, 6},
            {EnumTypoEmetteur.TypoInertieTresLegere, 2},
        };

        /// <summary>
        /// Traite le fonctionnement de la PAC
        /// </summary>
        /// <param name="ipQreq"></param>
        /// <param name="ipTheta_aval"></param>
        /// <param name="ipRat_puiDispo"></param>
        /// <returns></returns>
        protected double RunPacChFr(double ipQreq, double ipTheta_aval, double ipRat_puiDispo)
        {
            // Runs one time step. Demand is divided by Donnees.Rdim, computed per unit, then
            // multiplied back by Rdim on output. Example: ipQreq 6000 with Rdim 2 gives Pqref
            // 3000. If full-load capacity times ipRat_puiDispo is 2000, then 2000 is delivered per
            // unit, 1000 goes to Prest, and 4000 is returned and stored in Q_fou.
            double TauxCharge;
            double qFou; // en W
            // Full-load capacity at the current temperatures. It stays 0 when the pump is off, so
            // Pmax is then reported as 0.
            double QCnnPacTb = 0; // en W

            #region initialiste
            // Reset so that values from the previous step never carry into this one.
            dCOP_LR = 0d;
            dPauxChFr = 0d;
            #endregion

            // A missing calendar stops the run before any result member is written.
            if (_DonneesCalendrier == null)
            {
                throw new T5Exception("Données calendrier absentes");
            }

            double Pac_fonc_part; // en W
            double Prest; // en W
            double Qfou; // en W
            double Paux_fonc_cycl; // en W
            // Prel is never changed in this method, so Qprelec is always reported as 0.
            double Prel = 0; // en W
            double Pqref = ipQreq / Donnees.Rdim; // en W
            double Qfournie; // en W

            #region Puissances, consommations et rendement en fonctionnement PAC

            // The pump is off when demand or ratio is zero or when the source temperatures are
            // outside the limits. Theta_amont comes from inherited state and ipTheta_aval from the
            // caller.
            if (DeterminerPacEstSolliciteeEtFonctionnelleAerothermie(ipRat_puiDispo, Pqref, ipTheta_aval, Theta_amont))
            {
                //(1)	Détermination du rendement prévisionnel
                double tCCU_Pac_mod = interpolerDepuisMatriceAvalAmont(_TableauGenereMatricePerformances, Theta_amont, ipTheta_aval);
                // Both matrices are read at the same (amont, aval) point, so capacity is
                // performance times absorbed power. Example: performance 4 and 2500 W give 10000
                // W.
                double Pabs = interpolerDepuisMatriceAvalAmont(_TableauGenereMatricePuissanceAbsorbeePleineCharge, Theta_amont, ipTheta_aval);
                QCnnPacTb = tCCU_Pac_mod * Pabs;

                //(2)	Calcul du fonctionnement part de la PAC
                Pac_fonc_part = Math.Min(Pqref, QCnnPacTb * ipRat_puiDispo);
                // The pump covers at most its available capacity, and the rest of the per-unit
                // demand is reported as Prest.
                Prest = Pqref - Pac_fonc_part;

                // Minimum continuous capacity; with the default ratio 1 it equals the full
                // capacity.
                double Pcnn_pac_tb = LRContminAjuste * QCnnPacTb;
                
                //(3)	jour où la pac est sollicitée et fonctionnelle 
                TauxCharge = Pac_fonc_part / QCnnPacTb;
                // TauxCharge is relative to full capacity and TauxDecharge to minimum continuous
                // capacity. Example: capacity 10000, ratio 0.4 and 3000 delivered give 0.3 and
                // 0.75.
                double TauxDecharge = Pac_fonc_part / Pcnn_pac_tb;

                // GenPac_Fr implements IMoteur_Service_Refroidissement, so its instances always
                // take this branch. The auxiliary share then depends on GenPac_Ecs.mR_fonctecs
                // rather than on ipRat_puiDispo.
                if (this is IMoteur_Service_Refroidissement)
                {
                    dPauxChFr = (1 - GenPac_Ecs.mR_fonctecs) * Paux_Commune;
                }
                else
                {
                    dPauxChFr = ipRat_puiDispo * Paux_Commune;
                }

                double PabsCompresseur = Pabs - dPauxChFr;
                // Correction of the compressor alone, obtained by removing the auxiliary power
                // from both the minimum-load and the full-load consumption. With dPauxChFr 0 it
                // reduces to CcpLRContminAjuste; with a ratio and correction of 1 it is 1.
                double CcpCompresseur = LRContminAjuste * PabsCompresseur * CcpLRContminAjuste / (LRContminAjuste * Pabs - CcpLRContminAjuste * dPauxChFr);
                double CopCompresseur = QCnnPacTb / PabsCompresseur;
                // Compressor COP at minimum continuous load, used as the reference in the cycling
                // branch.
                double CopLRContmin = CopCompresseur * CcpCompresseur;

                // Continuous modulation applies only to declared continuous operation at or above
                // the minimum continuous load. Everything else, including cycle-on/off and the
                // default status, is treated as on/off cycling.
                if (Statut_Fonct_Part == EnumStatutFonctPart.Declare
                    && Fonctionnement_Compresseur == EnumFoncCompr.Continu
                    && Pac_fonc_part >= Pcnn_pac_tb)
                {
                    // The correction moves linearly from 1 at full load to CcpCompresseur at
                    // minimum load. Example: ratio 0.4, CcpCompresseur 1.2 and TauxCharge 0.7 give
                    // 1 + 0.2 × 0.3 / 0.6 = 1.1, so CopPc is 1.1 times CopCompresseur.
                    double CopPc = CopCompresseur * (1 + ((CcpCompresseur - 1) * ((1 - TauxCharge) / (1 - LRContminAjuste))));
                    Qfou = Pac_fonc_part / CopPc; // en W
                    // There is no cycling loss when the compressor modulates continuously.
                    Paux_fonc_cycl = 0;
                }
                else
                {
                    // Compressor consumption while running at minimum continuous load.
                    double Fcc_pc = Pcnn_pac_tb / CopLRContmin;
                    // Equals Fcc_pc × TauxCharge / LRContminAjuste, which is Fcc_pc ×
                    // TauxDecharge, so consumption scales with the share of the step spent at
                    // minimum load. Example: ratio 1 and TauxCharge 0.5 give half of Fcc_pc.
                    Qfou = Fcc_pc * (1 - ((LRContminAjuste - TauxCharge) / LRContminAjuste));
                    double DF_MaxL = _listeCorrespondanceTypoEmetteurDfou0[Typo_Emetteur];
                    // Degradation peaks at TauxDecharge 0.5 and is 0 at 0 or 1. Example: 0.5 with
                    // TypoInertieMoyenne gives 0.5 × 0.25 / 19 ≈ 0.0066.
                    double FD_comp = _Deq * TauxDecharge * (1 - TauxDecharge) / DF_MaxL;
                    Paux_fonc_cycl = Fcc_pc * FD_comp;
                }
                // Total per-unit consumption adds compressor, auxiliaries and cycling loss.
                qFou = Qfou + dPauxChFr + Paux_fonc_cycl;
                // Example: 3000 delivered for 1000 consumed gives dCOP_LR 3.
                dCOP_LR = Pac_fonc_part / qFou;
            }
            else
            {
                // Pump off: nothing is delivered and the whole per-unit demand goes to Prest, but
                // the auxiliaries are still computed and counted.
                dCOP_LR = 0;
                TauxCharge = 0;
                Pac_fonc_part = 0; // en W
                Prest = Pqref; // en W
                Qfou = 0; // en W
                Paux_fonc_cycl = 0; // en W
                if (this is IMoteur_Service_Refroidissement)
                {
                    dPauxChFr = (1 - GenPac_Ecs.mR_fonctecs) * Paux_Commune;
                }
                else
                {
                    dPauxChFr = ipRat_puiDispo * Paux_Commune;
                }
                // qFou holds only the auxiliary power here, so Q_cons can be non-zero even when
                // nothing is delivered.
                qFou = dPauxChFr;
            }
            #endregion

            #region Chauffage 
            // Phi_vc, Qprelec and Waux_Pro are always reported as 0 by this method.
            Phi_vc = 0;

            //Besoins
            Q_cons = qFou * Donnees.Rdim; //en W

            //Fournitures
            Qfournie = Pac_fonc_part * Donnees.Rdim; // en W
            // Q_fou carries the same value as the return value; Run_Fr reads it back from here.
            Q_fou = Qfournie;

            Taux_Charge = TauxCharge;

            //Restitution
            Qrest = Prest * Donnees.Rdim; // en W

            //Chaleur rejetee dans les tests de certification EN 14511
            if (this is IMoteur_Service_Refroidissement)
            {
                // The cooling service adds the delivered cold to the consumed energy. Math.Max
                // against 0 keeps only non-negative values, so the rejected heat is reported as
                // zero or positive.
                Phi_Rejet = Donnees.Rdim * Math.Max(0.0d, Qfou + Paux_fonc_cycl + Pac_fonc_part);
            }
            else
            {
                // Other services subtract the supplied energy instead of adding it. Math.Min
                // against 0 keeps only non-positive values, the heat drawn from the source.
                Phi_Rejet = Donnees.Rdim * Math.Min(0.0d, Qfou + Paux_fonc_cycl - Pac_fonc_part);
            }

            //Donées utilisées par le réglage
            Pmax = QCnnPacTb;
            Qprelec = Prel; // en W
            Waux_Pro = 0; // en w
            #endregion

            return Qfournie;
        }

        /// <summary>
        /// Returns whether the pump runs this step, and an exact zero demand or ratio stops it
        /// first. In cooling with LimiteUneOuAutreTemperatureSource, amont 35 against Theta_Max_Am
        /// 30 stops the pump whatever the aval value. With LimiteUneEtAutreTemperatureSource, the
        /// same amont stops it only if ipTheta_aval is also below Theta_Min_Av.
        /// </summary>
        private bool DeterminerPacEstSolliciteeEtFonctionnelleAerothermie(double ipRat_puiDispo, double ipQreq_act, double ipTheta_aval, double ipThetaAmont)
        {
            // The comparison is exact, so any tiny non-zero value leaves the decision to the
            // temperature checks.
            if (ipQreq_act == 0d || ipRat_puiDispo == 0d)
            {
                return false;
            }
            // Cooling units are blocked by a too-warm amont or a too-cold aval.
            if (this is IMoteur_Service_Refroidissement)
            {
                switch (LimTheta)
                {
                    case EnumLimTheta.LimiteUneOuAutreTemperatureSource:
                        if (ipThetaAmont > Theta_Max_Am || ipTheta_aval < Theta_Min_Av)
                        {
                            return false;
                        }
                        return true;
                    case EnumLimTheta.LimiteUneEtAutreTemperatureSource:
                        if (ipThetaAmont > Theta_Max_Am && ipTheta_aval < Theta_Min_Av)
                        {
                            return false;
                        }
                        return true;
                    default:
                        return true;
                }
            }
            // Other units are blocked by a too-cold amont or a too-warm aval.
            switch (LimTheta)
            {
                case EnumLimTheta.LimiteUneOuAutreTemperatureSource:
                    if (ipThetaAmont < Theta_Min_Am || ipTheta_aval > Theta_Max_Av)
                    {
                        return false;
                    }
                    return true;
                case EnumLimTheta.LimiteUneEtAutreTemperatureSource:
                    if (ipThetaAmont < Theta_Min_Am && ipTheta_aval > Theta_Max_Av)
                    {
                        return false;
                    }
                    return true;
                default:
                    return true;
            }
        }
        #endregion
    }

    /// <summary>
    /// Partie des traitements destinés à tous les générateurs pac PART2 (coté froid ou chaud)
    /// </summary>
    abstract class GenPac_Fr : GenPacBaseChFr, IMoteur_Extension, IMoteur_Service_Refroidissement
    {
        #region matrice en fonction des TempsRef composées en chaud et reutilisé en froid

        /// <summary>
        /// Ratios from the 32.5 amont column (index 3) to the 2.5, 12.5, 22.5 and 42.5 columns of
        /// the performance table. The av constants are ratios from the 9.5 aval row (index 1) to
        /// the 4, 15, 20.5 and 26 rows. A derived cell is pivot × row factor × column factor, e.g.
        /// 4 × 1.075 × 1.4 = 6.02 at aval 15, amont 12.5.
        /// </summary>
        protected const double Cnn_EER_am_32_2 = 1.6;
        protected const double Cnn_EER_am_32_12 = 1.4;
        protected const double Cnn_EER_am_32_22 = 1.2;
        protected const double Cnn_EER_am_32_42 = 0.8;
        protected const double Cnn_EER_av_9_4 = 0.9;
        protected const double Cnn_EER_av_9_15 = 1.075;
        protected const double Cnn_EER_av_9_20 = 1.15;
        protected const double Cnn_EER_av_9_26 = 1.225;

        /// <summary>
        /// Same layout of factors for the absorbed-power table.
        /// </summary>
        protected const double Cnn_Pabs_am_32_2 = 1.3;
        protected const double Cnn_Pabs_am_32_12 = 1.2;
        protected const double Cnn_Pabs_am_32_22 = 1.1;
        protected const double Cnn_Pabs_am_32_42 = 0.9;
        protected const double Cnn_Pabs_av_9_4 = 0.945;
        protected const double Cnn_Pabs_av_9_15 = 1.055;
        protected const double Cnn_Pabs_av_9_20 = 1.11;
        protected const double Cnn_Pabs_av_9_26 = 1.165;

        #endregion

        #region Variables
        #endregion

        #region SIG_EventHandlers
        #endregion

        #region Constructeur
        /// <summary>
        /// Creates the consumption container that Run_Fr writes into, so it exists before any run.
        /// </summary>
        public GenPac_Fr()
            : base()
        {
            #region Indépendants
            Q_Cef_Fr = new RT_Consommations_Energies();
            #endregion
        }
        #endregion

        #region Destructeur
        #endregion

        #region Implémentation de l'interface IMoteur_Service_Refroidissement



        public Int32 Id_Refroidi
        {
            get;
            set;
        }

        /// <summary>
        /// Nominal cooling power, _ValPabsAjuste × _ValCopOuEerAjuste × 1000, set by Initialise and
        /// refreshed on each Run_Fr.
        /// </summary>
        public double Pn_Gen_Fr
        {
            get;
            internal set;
        }

        public RT_Consommations_Energies Q_Cef_Fr
        {
            get;
            internal set;
        }

        /// <summary>
        /// Cooling entry point for one step, and Initialise must have built the matrices first. The
        /// return value of RunPacChFr is not used because Q_fou, returned at the end, holds the
        /// same delivered energy.
        /// </summary>
        public double Run_Fr(double ipQreq, double ipTheta_aval, double ipRat_puiDispo)
        {
            RunPacChFr(ipQreq, ipTheta_aval, ipRat_puiDispo);
            // Only the Q_Cef entry of the container is written.
            Q_Cef_Fr[RT_Types_Energies.Q_Cef] = Q_cons;
            Pn_Gen_Fr = _ValPabsAjuste * _ValCopOuEerAjuste * 1000;
            return Q_fou;
        }  
        #endregion


        #region Implementation de abstract

        /// <summary>
        /// Upper bound on COP, used when non-certified data build the pivot in
        /// Construire_Matrices_EER_Pabs_PAC_Eau_Eau and passed to the air/water preprocessing. Any
        /// other system type throws.
        /// </summary>
        protected override double _COP_util_max
        {
            get
            {
                double dCOP_Util = 0;
                switch (mSyst_thermo_TS)
                {
                    case EnumSyst_thermo_TS.Air_Eau:
                        dCOP_Util = 2.5;
                        break;
                    case EnumSyst_thermo_TS.Eau_nappe_Eau:
                        dCOP_Util = 3.7;
                        break;
                    case EnumSyst_thermo_TS.Eau_glycolee_Eau:
                        dCOP_Util = 3.7;
                        break;
                    default:
                        throw new T5Exception(string.Format("Syst_thermo_TS non valide dans {0}", Donnees.Name));
                }
                return dCOP_Util;
            }
        }

        /// <summary>
        /// Row of the pivot cell (aval 9.5) in the 5×5 tables. It is the same for all three
        /// supported systems, and any other system throws.
        /// </summary>
        protected override int _indexPivotTav
        {
            get
            {
                int leUnIndexPivotTAV = 0;
                switch (mSyst_thermo_TS)
                {
                    case EnumSyst_thermo_TS.Air_Eau:
                        leUnIndexPivotTAV = 1;
                        break;
                    case EnumSyst_thermo_TS.Eau_nappe_Eau:
                        leUnIndexPivotTAV = 1;
                        break;
                    case EnumSyst_thermo_TS.Eau_glycolee_Eau:
                        leUnIndexPivotTAV = 1;
                        break;
                    default:
                        throw new T5Exception(string.Format("Syst_thermo_TS non valide dans {0}", Donnees.Name));
                }
                return leUnIndexPivotTAV;
            }
        }

        /// <summary>
        /// Column of the pivot cell (amont 32.5). Together with _indexPivotTav it selects cell
        /// [1,3], where both factors of a derived cell equal 1.
        /// </summary>
        protected override int _indexPivotTam
        {
            get
            {
                int leUnIndexPivotTAM = 0;
                switch (mSyst_thermo_TS)
                {
                    case EnumSyst_thermo_TS.Air_Eau:
                        leUnIndexPivotTAM = 3;
                        break;
                    case EnumSyst_thermo_TS.Eau_nappe_Eau:
                        leUnIndexPivotTAM = 3;
                        break;
                    case EnumSyst_thermo_TS.Eau_glycolee_Eau:
                        leUnIndexPivotTAM = 3;
                        break;
                    default:
                        throw new T5Exception(string.Format("Syst_thermo_TS non valide dans {0}", Donnees.Name));
                }
                return leUnIndexPivotTAM;
            }
        }

        /// <summary>
        /// Every supported system uses a 5-point aval grid.
        /// </summary>
        protected override int _tailleTableauIndiceTav
        {
            get
            {
                int leUneTailleTableauIndice = 0;
                switch (mSyst_thermo_TS)
                {
                    case EnumSyst_thermo_TS.Air_Eau:
                        leUneTailleTableauIndice = 5;
                        break;
                    case EnumSyst_thermo_TS.Eau_nappe_Eau:
                        leUneTailleTableauIndice = 5;
                        break;
                    case EnumSyst_thermo_TS.Eau_glycolee_Eau:
                        leUneTailleTableauIndice = 5;
                        break;
                    default:
                        throw new T5Exception(string.Format("Syst_thermo_TS non valide dans {0}", Donnees.Name));
                }
                return leUneTailleTableauIndice;
            }
        }

        /// <summary>
        /// Every supported system uses a 5-point amont grid.
        /// </summary>
        protected override int _tailleTableauIndiceTam
        {
            get
            {
                int leUneTailleTableauIndice = 0;
                switch (mSyst_thermo_TS)
                {
                    case EnumSyst_thermo_TS.Air_Eau:
                        leUneTailleTableauIndice = 5;
                        break;
                    case EnumSyst_thermo_TS.Eau_nappe_Eau:
                        leUneTailleTableauIndice = 5;
                        break;
                    case EnumSyst_thermo_TS.Eau_glycolee_Eau:
                        leUneTailleTableauIndice = 5;
                        break;
                    default:
                        throw new T5Exception(string.Format("Syst_thermo_TS non valide dans {0}", Donnees.Name));
                }
                return leUneTailleTableauIndice;
            }
        }

        #endregion

        #region IMoteur_Service_Create
        public override RT_Types_Fonctionnements_Generateur Id_Fou_Gen
        {
            get { return RT_Types_Fonctionnements_Generateur.PAC; }
        }
        #endregion
        #region Methode from init

        public void Init_OnNewHour(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Must run before Run_Fr. Input matrices are loaded and checked, then the temperature
        /// grids and the two matrices interpolated by RunPacChFr are produced according to the
        /// system type.
        /// </summary>
        public virtual void Initialise()
        {
            InitialiserMatriceDepuisEntree();
            verifierEntree();
            switch (mSyst_thermo_TS)
            {
                case EnumSyst_thermo_TS.Air_Eau:
                    {
                        // For air/water units the preprocessing tool fills the grids and both
                        // generated matrices through ref parameters, starting from the declared
                        // values.
                        new Outils_Prepro_Generateur().Create_Matrices_Pac_air_exterieur_eau_Fr(
                                Donnees.Name,
                                (int) StatutDonnee,
                                (int) StatutValPivot,
                                Val_Pabs,
                                Val_EerOuCop,
                                _COP_util_max,
                                _TableauPabs,
                                _TableauPerformance,
                                _TableauCOR,
                                ref _TableauGenereValTempAmont,
                                ref _TableauGenereValTempAval,
                                ref _TableauGenereMatricePerformances,
                                ref _TableauGenereMatricePuissanceAbsorbeePleineCharge,
                                ChoixTempAval,
                                ChoixTempAmont);
                        break;
                    }
                case EnumSyst_thermo_TS.Eau_nappe_Eau:
                    {
                        // Fixed grids that must be set before
                        // Construire_Matrices_EER_Pabs_PAC_Eau_Eau, because its declared-data path
                        // looks temperatures up in them. The aval values index rows and the amont
                        // values index columns.
                        _TableauGenereValTempAmont = new double[] {2.5, 12.5, 22.5, 32.5, 42.5};
                        _TableauGenereValTempAval = new double[] {4, 9.5, 15, 20.5, 26};
                        Construire_Matrices_EER_Pabs_PAC_Eau_Eau();
                        // The generated matrices point to the same arrays as the input tables, so
                        // later writes to one are seen through the other.
                        _TableauGenereMatricePerformances = _TableauPerformance;
                        _TableauGenereMatricePuissanceAbsorbeePleineCharge = _TableauPabs;
                        break;
                    }
                case EnumSyst_thermo_TS.Eau_glycolee_Eau:
                    {
                        _TableauGenereValTempAmont = new double[] {2.5, 12.5, 22.5, 32.5, 42.5};
                        _TableauGenereValTempAval = new double[] {4, 9.5, 15, 20.5, 26};
                        Construire_Matrices_EER_Pabs_PAC_Eau_Eau();
                        _TableauGenereMatricePerformances = _TableauPerformance;
                        _TableauGenereMatricePuissanceAbsorbeePleineCharge = _TableauPabs;
                        break;
                    }
                default:
                    throw new T5Exception(string.Format("Syst_thermo_TS non valide dans {0}", Donnees.Name));
            }
            //Calcul de Pn
            Pn_Gen_Fr = _ValPabsAjuste * 1000 * _ValCopOuEerAjuste;
        }

        public virtual void Termine(object sender, EventArgs e)
        {
        }
        #endregion

#region Construction des matrices  EER et Pabs en fonction des températures pour les PAC eau/eau
       /// <summary>
       /// Construction des matrices  EER et Pabs en fonction des températures pour les PAC eau/eau
       /// </summary>
        protected void Construire_Matrices_EER_Pabs_PAC_Eau_Eau()
        {
            // Turns the declared 5×5 tables into complete performance and absorbed-power tables,
            // with absorbed power in W. All three tables must exist and be 5×5. Certified data
            // also need non-zero counts of measured aval and amont temperatures.
            if (_TableauCOR == null || _TableauPerformance == null || _TableauPabs == null)
            {
                throw new Exception(string.Format("Au moins une matrice d'entrée dans {0} n'est pas spécifiée", Donnees.Name));
            }
            if (_TableauPerformance.GetLength(0) != 5)
            {
                throw new Exception(string.Format("La matrice des performances dans {0} doit comporter 5 lignes.", Donnees.Name));
            }
            if (_TableauPerformance.GetLength(1) != 5)
            {
                throw new Exception(string.Format("La matrice des performances dans {0} doit comporter 5 colonnes.", Donnees.Name));
            }
            if (_TableauPabs.GetLength(0) != 5)
            {
                throw new Exception(string.Format("La matrice des puissances absorbées dans {0} doit comporter 5 lignes.", Donnees.Name));
            }
            if (_TableauPabs.GetLength(1) != 5)
            {
                throw new Exception(string.Format("La matrice des puissances absorbées dans {0} doit comporter 5 colonnes.", Donnees.Name));
            }
            if (_TableauCOR.GetLength(0) != 5)
            {
                throw new Exception(string.Format("La matrice des indicateurs de certification dans {0} doit comporter 5 lignes.", Donnees.Name));
            }
            if (_TableauCOR.GetLength(1) != 5)
            {
                throw new Exception(string.Format("La matrice des indicateurs de certification dans {0} doit comporter 5 colonnes.", Donnees.Name));
            }
            if (StatutDonnee == EnumStatutDonnee.ValPerfCertif)
            {
                if (ChoixTempAmont == 0 || ChoixTempAval == 0)
                {
                    throw new Exception(string.Format("Une des balises Theta_Amont ou Theta_Aval dans {0} n'est pas spécifiée", Donnees.Name));
                }
            }
            #region Pprocédure comune geothermie: on calcule les tablaux d'EER et d pabs
            //=====================================================================
            if (StatutDonnee == EnumStatutDonnee.ValPerfNonCertif)
            {
            // Non-certified data: the whole performance table is generated from one pivot value.
            // Example: declared value 4 on a water unit gives min(4 × 0.8, 3.7) = 3.2, then cell
            // [0,0] = 3.2 × 1.6 × 0.9 = 4.608.
            double dCOP_0 = 0;

            //calcul dcop_theta_0
            if (StatutValPivot == EnumStatutValPivot.ValDeclaree)
            {
                if (Val_EerOuCop == 0)
                {
                    throw new Exception(string.Format("La valeur 'pivot' de la matrice  des performances dans {0} est nulle", Donnees.Name));
                }
                dCOP_0 = Math.Min(Val_EerOuCop * Cnn_EER_am_32_42, _COP_util_max);
            }
            else
            {
                // With no declared pivot, the value is 0.8 × 3.7 = 2.96 for water units.
                dCOP_0 = Cnn_EER_am_32_42 * _COP_util_max;
            }

            //Calcul des Tableau_performance 
            _TableauPerformance = new double[,] { 
                { dCOP_0 * Cnn_EER_am_32_2 * Cnn_EER_av_9_4,  dCOP_0 * Cnn_EER_am_32_12 * Cnn_EER_av_9_4, dCOP_0 * 1.2  * Cnn_EER_av_9_4, dCOP_0 * Cnn_EER_av_9_4, dCOP_0 * Cnn_EER_am_32_42  * Cnn_EER_av_9_4},
                {dCOP_0 * Cnn_EER_am_32_2  , dCOP_0 * Cnn_EER_am_32_12 , dCOP_0 * 1.2 ,  dCOP_0 , dCOP_0 * Cnn_EER_am_32_42 },
                {dCOP_0 * Cnn_EER_am_32_2 *Cnn_EER_av_9_15, dCOP_0 * Cnn_EER_am_32_12 * Cnn_EER_av_9_15, dCOP_0 * 1.2 * Cnn_EER_av_9_15, dCOP_0 * Cnn_EER_av_9_15, dCOP_0 * Cnn_EER_am_32_42 * Cnn_EER_av_9_15},
                {dCOP_0 * Cnn_EER_am_32_2 *Cnn_EER_av_9_20, dCOP_0 * Cnn_EER_am_32_12 * Cnn_EER_av_9_20,dCOP_0 * 1.2 * Cnn_EER_av_9_20,dCOP_0 * Cnn_EER_av_9_20, dCOP_0 * Cnn_EER_am_32_42 * Cnn_EER_av_9_20},
                { dCOP_0 * Cnn_EER_am_32_2*Cnn_EER_av_9_26, dCOP_0 * Cnn_EER_am_32_12 * Cnn_EER_av_9_26,dCOP_0 * 1.2 * Cnn_EER_av_9_26 ,dCOP_0 * Cnn_EER_av_9_26, dCOP_0 * Cnn_EER_am_32_42 * Cnn_EER_av_9_26}
            };

            // The pivot Pabs is read from the declared table at [1,3], the 9.5 row that carries
            // factor 1 above; it is in kW and converted to W like the declared matrices.
            double dPabs_0 = _TableauPabs[_indexPivotTav, _indexPivotTam] * 1000;
                // The pivot is read before the table is replaced. Every cell is the pivot times
                // its row and column factors and is already in W, so no later conversion runs on
                // this path.
                _TableauPabs = new double[,]{
                { dPabs_0 * Cnn_Pabs_am_32_2 * Cnn_Pabs_av_9_4,dPabs_0 * 1.2 * Cnn_Pabs_av_9_4, dPabs_0 * Cnn_Pabs_am_32_22 * Cnn_Pabs_av_9_4, dPabs_0 * Cnn_Pabs_av_9_4, dPabs_0 * 0.9 * Cnn_Pabs_av_9_4 },
                { dPabs_0 * Cnn_Pabs_am_32_2 , dPabs_0 * 1.2 , dPabs_0 * Cnn_Pabs_am_32_22 , dPabs_0 , dPabs_0 * 0.9 },
                { dPabs_0 * Cnn_Pabs_am_32_2 * Cnn_Pabs_av_9_15, dPabs_0 * 1.2 * Cnn_Pabs_av_9_15, dPabs_0 * Cnn_Pabs_am_32_22 * Cnn_Pabs_av_9_15, dPabs_0 * Cnn_Pabs_av_9_15, dPabs_0 * 0.9 * Cnn_Pabs_av_9_15 },
                { dPabs_0 * Cnn_Pabs_am_32_2 * Cnn_Pabs_av_9_20  , dPabs_0 * 1.2 * Cnn_Pabs_av_9_20, dPabs_0 * Cnn_Pabs_am_32_22 * Cnn_Pabs_av_9_20, dPabs_0 * Cnn_Pabs_av_9_20, dPabs_0 * 0.9 * Cnn_Pabs_av_9_20 },
                { dPabs_0 * Cnn_Pabs_am_32_2 * Cnn_Pabs_av_9_26, dPabs_0 * 1.2 * Cnn_Pabs_av_9_26, dPabs_0 * Cnn_Pabs_am_32_22 * Cnn_Pabs_av_9_26, dPabs_0 * Cnn_Pabs_av_9_26, dPabs_0 * 0.9 * Cnn_Pabs_av_9_26 }
            };
            }
            //=====================================================================
            #endregion

            #region procedure a partir du relevé de donnees 
            //=====================================================================
            else
            {

                #region extraction des temperatures température
                // Certified data: only cells at measured temperatures may be non-zero. Count N
                // keeps the first N values of each list. A count outside 1 to 5 returns null, and
                // Array.Sort in VerifierValeursDefauts rejects null with an exception.
                var tempAmont = ExtraireTemps_Amont(ChoixTempAmont);
                var tempAval = ExtraireTemps_Aval(ChoixTempAval);

                if (!VerifierValeursDefauts(_TableauPerformance, _TableauGenereValTempAval, _TableauGenereValTempAmont, tempAval, tempAmont))
                {
                    throw new Exception(string.Format("Certaines valeurs de la matrice Performance en dehors de celles nécessaires ne sont pas nulles dans {0}", Donnees.Name));
                }
                if (!VerifierValeursDefauts(_TableauPabs, _TableauGenereValTempAval, _TableauGenereValTempAmont, tempAval, tempAmont))
                {
                    throw new Exception(string.Format("Certaines valeurs de la matrice Pabs en dehors de celles nécessaires ne sont pas nulles dans {0}", Donnees.Name));
                }
                if (!VerifierValeursDefauts(_TableauCOR, _TableauGenereValTempAval, _TableauGenereValTempAmont, tempAval, tempAmont))
                {
                    throw new Exception(string.Format("Certaines valeurs de la matrice COR en dehors de celles nécessaires ne sont pas nulles dans {0}", Donnees.Name));
                }
                #endregion extraction des temperatures

                #region recopie des pabs
                int x, y, u, v;
                for (x = 0; x < _TableauPabs.GetLength(0); x++)
                {
                    for (y = 0; y < _TableauPabs.GetLength(1); y++)
                    {
                        _TableauPabs[x, y] = _TableauPabs[x, y];
                    }
                }
                #endregion recopie des pabs

                #region recopie des eer

                for (u = 0; u < _TableauPerformance.GetLength(0); u++)
                {
                    for (v = 0; v < _TableauPerformance.GetLength(1); v++)
                    {
                        _TableauPerformance[u, v] = _TableauPerformance[u, v];

                    }
                }
                #endregion 

                #region cas ou COR_pac_EE different de 0 et de 1
                // A COR value of 2 scales the performance cell by 0.9, and 1 leaves it unchanged.
                // Any other value is accepted only on a zero performance cell. Example: 5 with COR
                // 2 becomes 4.5.
                for (int i = 0; i < _TableauCOR.GetLength(0); i++)
                {
                    for (int elem = 0; elem < _TableauCOR.GetLength(1); elem++)
                    {
                        if (_TableauCOR[i, elem] == 2)
                        {
                            _TableauPerformance[i, elem] = _TableauPerformance[i, elem] * 0.9;
                        }
                        else if (_TableauCOR[i, elem] != 1 && _TableauPerformance[i, elem] != 0d)
                        {
                            throw new Exception(string.Format("La valeur de la matrice COR située en ligne {0} et colonne {1} doit valoir 1 ou 2 dans {2}", i, elem, Donnees.Name));
                        }
                    }
                }
                // Empty cells of the 32.5 column are filled first from the 9.5 row, so the row
                // loop below has a base value in every row. Example: [1,3] = 5 and [3,3] = 0 give
                // [3,3] = 5.75.
                if (_TableauPerformance[0, 3] == 0d)
                {
                    _TableauPerformance[0, 3] = _TableauPerformance[1, 3] * Cnn_EER_av_9_4;
                }
                if (_TableauPerformance[2, 3] == 0d)
                {
                    _TableauPerformance[2, 3] = _TableauPerformance[1, 3] * Cnn_EER_av_9_15;
                }
                if (_TableauPerformance[3, 3] == 0d)
                {
                    _TableauPerformance[3, 3] = _TableauPerformance[1, 3] * Cnn_EER_av_9_20;
                }
                if (_TableauPerformance[4, 3] == 0d)
                {
                    _TableauPerformance[4, 3] = _TableauPerformance[1, 3] * Cnn_EER_av_9_26;
                }
                // Each row then fills its empty columns from its column-3 value, e.g. 5.75 × 1.6 =
                // 9.2 at amont 2.5. Only zero cells are replaced, so measured values are kept.
                for (int j = 0; j < _TableauGenereValTempAval.Length; j++)
                {
                    if (_TableauPerformance[j, 0] == 0d)
                    {
                        _TableauPerformance[j, 0] = _TableauPerformance[j, 3] * Cnn_EER_am_32_2;
                    }
                    if (_TableauPerformance[j, 1] == 0d)
                    {
                        _TableauPerformance[j, 1] = _TableauPerformance[j, 3] * Cnn_EER_am_32_12;
                    }
                    if (_TableauPerformance[j, 2] == 0d)
                    {
                        _TableauPerformance[j, 2] = _TableauPerformance[j, 3] * Cnn_EER_am_32_22;
                    }
                    if (_TableauPerformance[j, 4] == 0d)
                    {
                        _TableauPerformance[j, 4] = _TableauPerformance[j, 3] * Cnn_EER_am_32_42;
                    }
                }

                #endregion


                #region cas ou Pabs_pac_CEE différent de 0
                // Same two-stage fill for absorbed power, still in kW, using the Pabs factors.
                if (_TableauPabs[0, 3] == 0d)
                {
                    _TableauPabs[0, 3] = _TableauPabs[1, 3] * Cnn_Pabs_av_9_4;
                }
                if (_TableauPabs[2, 3] == 0d)
                {
                    _TableauPabs[2, 3] = _TableauPabs[1, 3] * Cnn_Pabs_av_9_15;
                }
                if (_TableauPabs[3, 3] == 0d)
                {
                    _TableauPabs[3, 3] = _TableauPabs[1, 3] * Cnn_Pabs_av_9_20;
                }
                if (_TableauPabs[4, 3] == 0d)
                {
                    _TableauPabs[4, 3] = _TableauPabs[1, 3] * Cnn_Pabs_av_9_26;
                }
                for (int j = 0; j < _TableauGenereValTempAval.Length; j++)
                {
                    if (_TableauPabs[j, 0] == 0d)
                    {
                        _TableauPabs[j, 0] = _TableauPabs[j, 3] * Cnn_Pabs_am_32_2;
                    }
                    if (_TableauPabs[j, 1] == 0d)
                    {
                        _TableauPabs[j, 1] = _TableauPabs[j, 3] * Cnn_Pabs_am_32_12;
                    }
                    if (_TableauPabs[j, 2] == 0d)
                    {
                        _TableauPabs[j, 2] = _TableauPabs[j, 3] * Cnn_Pabs_am_32_22;
                    }
                    if (_TableauPabs[j, 4] == 0d)
                    {
                        _TableauPabs[j, 4] = _TableauPabs[j, 3] * Cnn_Pabs_am_32_42;
                    }
                }
                #endregion cas ou Pabs_pac_CEE différent de 0

                #region transformation en W

                // Runs after the fill so that the factors act on kW values; each cell is converted
                // once.
                for (int j = 0; j < _TableauGenereValTempAval.Length; j++)
                {
                    for (int i = 0; i < _TableauGenereValTempAmont.Length; i++)
                    {
                        // Declared Pabs values are in kW and are converted to W here.
                        _TableauPabs[j, i] *= 1000; // on passe en W
                    }
                }
                #endregion transformation en W
            }
            //=====================================================================
            #endregion
        }
#endregion

        #region Methodes ajoutees en vue des matrices pour pac eau/eau
        /// <summary>
        /// Maps the number of measured aval temperatures (1 to 5) to their values, starting with
        /// 9.5; any other count returns null.
        /// </summary>
        public double[] ExtraireTemps_Aval(int etempAval)
        {
            if (etempAval == 1)
            {
                return new[] {9.5};
            }
            if (etempAval == 2)
            {
                return new[] {9.5, 20.5};
            }
            if (etempAval == 3)
            {
                return new[] {9.5, 20.5, 15};
            }
            if (etempAval == 4)
            {
                return new[] {9.5, 20.5, 15, 26};
            }
            if (etempAval == 5)
            {
                return new[] {9.5, 20.5, 15, 26, 4};
            }
            return null;
        }

        /// <summary>
        /// Maps the number of measured amont temperatures to their values, starting with 32.5; any
        /// other count returns null.
        /// </summary>
        public double[] ExtraireTemps_Amont(int etempAmont)
        {
            if (etempAmont == 1)
            {
                return new[] {32.5};
            }
            if (etempAmont == 2)
            {
                return new[] {32.5, 22.5};
            }
            if (etempAmont == 3)
            {
                return new[] {32.5, 22.5, 12.5};
            }
            if (etempAmont == 4)
            {
                return new[] {32.5, 22.5, 12.5, 2.5};
            }
            if (etempAmont == 5)
            {
                return new[] {32.5, 22.5, 12.5, 2.5, 42.5};
            }
            return null;
        }

        /// <summary>
        /// Checks that a declared matrix has values only at measured temperatures. A copy keeps the
        /// cells at every (aval, amont) pair from the lists and leaves the rest 0, and it must
        /// equal the original. Example: aval {9.5, 20.5} and amont {32.5} allow only cells [1,3]
        /// and [3,3]. All four arrays are sorted in place, including the shared grids.
        /// </summary>
        public bool VerifierValeursDefauts(double[,] Matrice_Comp, double[] ipVal_Temp_Aval,
                                           double[] ipVal_Temp_Amont, double[] ipTemps_Aval, double[] ipTemps_Amont)
        {
            Array.Sort(ipVal_Temp_Aval);
            Array.Sort(ipVal_Temp_Amont);
            Array.Sort(ipTemps_Aval);
            Array.Sort(ipTemps_Amont);
            var tmp_Matrice = new double[ipVal_Temp_Aval.Length, ipVal_Temp_Amont.Length];
            //Parcours des ipTemps_Aval pour verification des valeurs de la matrice
            for (var j = 0; j < ipTemps_Aval.Length; j++)
            {
                // IndexOf searches the sorted grid; a temperature missing from it would give -1,
                // which is out of range as an index.
                int index_ipTemps_Aval = Array.IndexOf(ipVal_Temp_Aval, ipTemps_Aval[j]);
                //Parcours des ipTemps_Amont pour verification des valeurs de la matrice
                for (var i = 0; i < ipTemps_Amont.Length; i++)
                {
                    int index_ipTemps_Amont = Array.IndexOf(ipVal_Temp_Amont, ipTemps_Amont[i]);
                    tmp_Matrice[index_ipTemps_Aval, index_ipTemps_Amont] =
                        Matrice_Comp[index_ipTemps_Aval, index_ipTemps_Amont];
                }
            }
            //Tableau de 0 contient les valeurs qu'il ne doit pas y avoir dans la matrice.
            //Si on trouve une valeur non nulle, on a un problème!
            return Comparer_Matrices(tmp_Matrice, Matrice_Comp);
        }

        /// <summary>
        /// True only if both dimensions match and every cell is exactly equal; the first difference
        /// returns false.
        /// </summary>
        private bool Comparer_Matrices(double[,] Matrice_1, double[,] Matrice_2)
        {
            if (Matrice_1.GetLength(0) != Matrice_2.GetLength(0) ||
                Matrice_1.GetLength(1) != Matrice_2.GetLength(1))
            {
                return false;
            }
            for (var i = 0; i < Matrice_1.GetLength(0); i++)
            {
                for (var j = 0; j < Matrice_1.GetLength(1); j++)
                {
                    if (Matrice_1[i, j] != Matrice_2[i, j])
                    {
                        return false;
                    }
                }
            }
            return true;
        }
        #endregion
    }
}
