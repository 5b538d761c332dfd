/*
 * Simulates a rooftop air-handling unit serving one group of zones. It totals the supply and
 * extract flows of its terminal objects, then derives the outdoor-air share, exchanger
 * effectiveness, Antigel preheat, mixing-box state and fan heat, and from these the supply-air
 * conditions and electrical consumption. Initialise must run first: Convert_Data checks the single
 * group, fixes the starting effectiveness and binds the delegates that pick the Deux_Volets or
 * Trois_Volets/Quatre_Volets variant, the exchanger model, the flow regulation and the
 * night-cooling mode. Each step then calls Init, Run and Calcul_Debits_PartieII, and all stages
 * share the m_ fields.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel.Composition;

using RT2012.Extensions;
using RT2012.Extensions.EspaceTampon;

namespace BRAROTO_UAT
{
    /// <summary>
    /// The MEF attributes export the class as an IMoteur_Ventilation_Mecanique_Extension and attach
    /// metadata naming BRAROTO_UAT_Data as its data type, so a composition container can find the
    /// engine and pair it with that data class.
    /// </summary>
    [ExportMetadata("DataType", "BRAROTO_UAT.BRAROTO_UAT_Data")]
    [Export(typeof(IMoteur_Ventilation_Mecanique_Extension))]
    public class BRAROTO_UAT : Moteur_Object_Base, IMoteur_Ventilation_Mecanique_Extension
    {
        /// <summary>
        /// m_Ca turns a mass flow into a heat-capacity rate: every temperature change below has the
        /// form power / (m_Ca * Qm), and the exchanger capacity rates are m_Ca times the flow.
        /// </summary>
        const double m_Ca = 1006;
        const double m_Theta_ref = 20;
        /// <summary>
        /// Convert_Data gives every supply terminal this density so the first supply mass-flow pass
        /// has a value before Calcul_T_Air_Souffle recomputes it from temperature.
        /// </summary>
        const double m_Rho_ref = 1.2;
        const double m_Epsilon_util_max = 0.5;
        const double m_dP = 80;
        /// <summary>
        /// m_L multiplies mass flow by the humidity drop across the cooling coil to give the latent
        /// cooling power.
        /// </summary>
        const double m_L = 2.501e6;
        const double m_BP = 0.2;

        /// <summary>
        /// The 'as' cast yields null when Data is some other implementation, so every pData access
        /// below would then throw NullReferenceException.
        /// </summary>
        private BRAROTO_UAT_Data pData
        {
            get { return Data as BRAROTO_UAT_Data; }
        }
        private List<IMoteur_Ventil_Specifique_Repris> m_Ventil_Specifique_Repris_Collection;
        private List<IMoteur_Ventil_Specifique_Souffle> m_Ventil_Specifique_Soufflage_Collection;
        /// <summary>
        /// Weight used for the air around the ducts: Theta_Int_m = (1 - m_b) * Temp_Int + m_b *
        /// Theta_ext. With the default of 1 the ducts see only the outdoor temperature. B2nd sets
        /// it.
        /// </summary>
        private double m_b = 1;
        /// <summary>
        /// Indexed by Tsimul.Valeur on every step. A zero entry selects the unoccupied ZN flows and
        /// fan powers unless m_Irelance is set, so the array must cover every simulated step.
        /// </summary>
        private int[] m_Ivent;
        private double m_Qv_souf_cond;
        /// <summary>
        /// Starting humidities. The terminals get m_W_air_souffle in Run until
        /// MAJ_Donnees_Chauffage_refroidissement_Partie_II replaces it with the humidity leaving
        /// the coil.
        /// </summary>
        private double m_W_air_souffle = 0.002;
        private double m_W_souf_Ch_Fr = 0.005;
        private double m_Epsilon_ini;
        private double m_Epsilon_h;
        private double m_Pvent_souf;
        private double m_P_ZN;
        private double m_T_AN;
        private double m_Rho_AN;
        private double m_T_souf1;
        private double m_T_souf2;
        private double m_T_air_souffle;
        private double m_T_ech_min;
        private double m_T_souf_melange;
        private double m_W_souf_mel;
        private double m_Delta_W;
        private double m_W_sat;
        private double m_Qm_air_neuf;
        private double m_T_e_ech_min;
        private double m_Qm_souf_spec;
        /// <summary>
        /// Copied from the first extract terminal in Init. Under Debit_Constant it forces the CH
        /// flows and fan powers even when Ivent is zero.
        /// </summary>
        private bool m_Irelance;
        /// <summary>
        /// 1 means the exchanger is bypassed: effectiveness and exchanger electricity are then both
        /// zero.
        /// </summary>
        private int m_Ind_ByPass;
        /// <summary>
        /// Share, between 0 and 1, of the maximum heating or cooling power that is used. It weights
        /// the fan consumption in MAJ_Conso_Bouches_Partie_II.
        /// </summary>
        private double m_Taux_Ch_Fr;
        private double m_T_sou_bouches;
        private double m_P_sys_Ch_Fr_Max;
        private double m_Qsys_ch_tot;
        private double m_Qsys_fr_tot;
        private bool m_Is_Gen_report_Ch_h_1;
        private bool m_Is_Gen_report_Fr_h_1;
        private double m_T_batt;
        private double m_Qsys_lat_fr;
        private double m_T_souf_Ch_Fr;
        private double m_Qv_rep_cond;
        private double m_Pvent_rep;
        private double m_T_extr1;
        private double m_T_extr2;
        private double m_T_extr3;
        private double m_T_souff_ag;
        private double m_W_extr;
        private double m_C_air_repris;
        private double m_C_air_neuf;
        private double m_C_air_rejete;
        private double m_C;
        private double m_NUT;
        private double m_Qm_rep_spec;
        private double m_T_recy;
        private double m_W_recy;
        private double m_Conso_vent;
        private double m_Conso_ech;
        private double m_Conso_ag;
        private double m_Qm_souf_cond;
        private double m_Qm_rep_cond;
        private double m_T_air_extrait;
        private double m_Qm_air_extrait;
        private double m_T_aux_AN;

        /// <summary>
        /// These delegates are bound once in Convert_Data, so Run and Calcul_Debits_PartieII
        /// dispatch on the configuration without branching. All except the two rafnoc delegates
        /// start null, so calling Run before Initialise throws.
        /// </summary>
        private delegate void DCalcul_Debits_Massiques();
        private delegate void DCalcul_Temp_et_W();
        private delegate void DCalcul_Epsilon();
        private delegate void DCalcul_Donnees_Echangeur_et_Antigel();
        private delegate void DCalcul_Donnees_Boite_de_Melange();
        private delegate void DCalcul_Puissances();
        private delegate void DCalcul_T_souf_bouches();
        private DCalcul_Debits_Massiques Calcul_Debits_Massiques_Repris_Partie_I;
        private DCalcul_Debits_Massiques MAJ_Debits_Massiques_Repris_Partie_II;
        private DCalcul_Puissances Calcul_Puissances_Conso_vent_Partie_I;
        private DCalcul_Puissances MAJ_Puissances_Conso_vent_Partie_II;
        private DCalcul_Temp_et_W Calcul_T_et_W_repris;
        private DCalcul_Temp_et_W Calcul_T_Air_Rejete;
        private DCalcul_Temp_et_W Calcul_Qm_Air_Rejete;
        private DCalcul_Temp_et_W MAJ_T_Air_Rejete;
        private DCalcul_Temp_et_W MAJ_Qm_Air_Rejete;
        private DCalcul_Epsilon Calcul_Ind_Epsilon;
        private DCalcul_Epsilon Calcul_Epsilon_Sans_ByPass;
        private DCalcul_Donnees_Echangeur_et_Antigel Calcul_Donnees_Echangeur_et_Antigel;
        private DCalcul_Donnees_Boite_de_Melange Calcul_Donnees_Boite_de_Melange;
        private DCalcul_T_souf_bouches Calcul_T_souf_bouches;
        


        /// <summary>
        /// Starts with empty terminal lists. The host fills them through the collection properties
        /// before Initialise, which validates them.
        /// </summary>
        public BRAROTO_UAT()
        {
            
            m_Ventil_Specifique_Repris_Collection = new List<IMoteur_Ventil_Specifique_Repris>();
            m_Ventil_Specifique_Soufflage_Collection = new List<IMoteur_Ventil_Specifique_Souffle>();
        }

        ~BRAROTO_UAT()
        {
            
        }        

        /// <summary>
        /// Climate and calendar outputs supplied by the host. Only their Valeur for the current
        /// step is read.
        /// </summary>
        [RT_SortieClimat(RT_Types_SortiesClimat.TEMP_EXT)]
        public ISortieMoteur<double> Theta_ext {get; set;}

        [RT_SortieClimat(RT_Types_SortiesClimat.RHO_EXT)]
        public ISortieMoteur<double> Rho_ext { get; set; }

        [RT_SortieCalendrier(RT_Types_SortiesCalendrier.SIMUL)]
        public ISortieMoteur<int> Tsimul { get; set; }

        [RT_SortieClimat(RT_Types_SortiesClimat.HUMID_EXT)]
        public ISortieMoteur<double> Wext { get; set; }

        [RT_SortieClimat(RT_Types_SortiesClimat.TEMP_EAU)]
        public ISortieMoteur<double> Teau { get; set; }

        [RT_SortieCalendrier(RT_Types_SortiesCalendrier.HEURE_LEGALE)]
        public ISortieMoteur<int> Heure_Legal { get; set; }

        #region COMMON INTERFACE IMPLEMENTATION               
        /// <summary>
        /// Must hold a BRAROTO_UAT_Data instance, because pData casts it to that type.
        /// </summary>
        public ICOMETH_Data_Ventilation_Mecanique Data
        {
            get;
            set;
        }

        public List<IMoteur_Ventil_Specifique_Repris> Ventil_Specifique_Repris_Collection
        {
            get { return m_Ventil_Specifique_Repris_Collection; }
        }

        public List<IMoteur_Ventil_Specifique_Souffle> Ventil_Specifique_Soufflage_Collection
        {
            get { return m_Ventil_Specifique_Soufflage_Collection; }
        }

        public double B2nd
        {
            get
            {
                return m_b;
            }
            set
            {
                m_b = value;
            }
        }

        public int[] Ivent
        {
            get
            {
                return m_Ivent;
            }
            set
            {
                m_Ivent = value;
            }
        }

        #endregion

        #region SYSTEME TAMPON 

        /// <summary>
        /// Runs once from Initialise. It validates the terminals, derives constants and binds every
        /// configuration-dependent delegate, so a change of pData after this call has no effect on
        /// the bindings.
        /// </summary>
        private void Convert_Data()
        {
            // Each supply terminal is compared with each extract terminal, so any Index_Groupe
            // mismatch throws. If either list is empty, nothing is checked.
            foreach (var item in m_Ventil_Specifique_Repris_Collection)
            {
                foreach (var item_bis in m_Ventil_Specifique_Soufflage_Collection)
                {
                    if (item_bis.Index_Groupe != item.Index_Groupe)
                    {
                        throw new Exception("« Un système de ventilation de type unité de toiture ne peut desservir qu’un groupe uniquement.");
                    }
                }               
            }
            m_Id = pData.Index;
            m_Name = pData.Name;
            // Worked example for Epsilon = 0.75: OUI keeps 0.75, OUI_EN_COURS gives 0.675, and any
            // other certificate gives Math.Min(0.6, 0.5) = 0.5. The result is used directly only
            // by the SIMPLIFIE exchanger model.
            if (pData.Certificat_Efficacite_Echangeur == RT_Certificat_Efficacite_Echangeur.OUI)
            {
                m_Epsilon_ini = pData.Epsilon;
            }
            else if (pData.Certificat_Efficacite_Echangeur == RT_Certificat_Efficacite_Echangeur.OUI_EN_COURS)
            {
                m_Epsilon_ini = pData.Epsilon * 0.9;
            }
            else
            {
                m_Epsilon_ini = Math.Min(pData.Epsilon * 0.8, 0.5);
            }
            foreach (var item in m_Ventil_Specifique_Soufflage_Collection)
            {
                item.Rho_Souff = m_Rho_ref;
            }

            // Without bypass hardware, only active night cooling can set m_Ind_ByPass. With it,
            // temperature thresholds can set it too.
            if (pData.Is_ByPass == RT_Oui_Non.NON)
            {
                Calcul_Ind_Epsilon = Calcul_Ind_Epsilon_Sans_Bypass_h;
            }
            else
            {
                Calcul_Ind_Epsilon = Calcul_Ind_Epsilon_Avec_Bypass_h;
            }

            // The detailed branch uses counter-flow or parallel-flow formulas, and any other
            // Type_Echangeur_Detaille falls through to cross-flow.
            if (pData.Type_Echangeur == RT_Type_Echangeur_Ventilation.SIMPLIFIE)
            {
                Calcul_Epsilon_Sans_ByPass = Calcul_Epsilon_Echangeur_Simplifie;
            }
            else
            {
                if (pData.Type_Echangeur_Detaille == RT_Type_Echangeur_Detaille.CONTRE_COURANT)
                {
                    Calcul_Epsilon_Sans_ByPass = Calcul_Epsilon_Echangeur_Contre_Courant;
                }
                else if (pData.Type_Echangeur_Detaille == RT_Type_Echangeur_Detaille.COURANTS_PARALLELES)
                {
                    Calcul_Epsilon_Sans_ByPass = Calcul_Epsilon_Echangeur_Courants_Parallèles;
                }
                else
                {
                    Calcul_Epsilon_Sans_ByPass = Calcul_Epsilon_Echangeur_Courants_Croises;
                }
            }

            if (pData.Id_Regulation_Debit == E_Type_Regulation_Debit.Debit_Constant)
            {
                Calcul_T_souf_bouches = Calcul_T_souf_bouches_Debit_Constant;
            }
            else
            {
                Calcul_T_souf_bouches = Calcul_T_souf_bouches_Debit_Variable;
            }

            // Deux_Volets binds the same extract-flow method for both passes, has no exchanger
            // step (Methode_Vide) and reports no rejected air. Every other value uses the 3ou4
            // methods.
            if (pData.Id_Type_UT_DF == E_Type_UT_DF.Deux_Volets)
            {
                Calcul_Debits_Massiques_Repris_Partie_I = Calcul_Debits_Massiques_Repris_2Volets;
                MAJ_Debits_Massiques_Repris_Partie_II = Calcul_Debits_Massiques_Repris_2Volets;
                Calcul_Puissances_Conso_vent_Partie_I = Calcul_Puissances_Conso_vent_2Volets;
                MAJ_Puissances_Conso_vent_Partie_II = MAJ_Puissances_2Volets_Partie_II;
                Calcul_T_et_W_repris = Calcul_T_air_repris_2Volets;
                Calcul_T_Air_Rejete = Calcul_T_Air_Rejete_2_Volets;
                Calcul_Qm_Air_Rejete = Calcul_Qm_Air_Rejete_2_Volets;
                MAJ_T_Air_Rejete = Calcul_T_Air_Rejete_2_Volets;
                MAJ_Qm_Air_Rejete = Calcul_Qm_Air_Rejete_2_Volets;
                Calcul_Donnees_Echangeur_et_Antigel = Methode_Vide;
                Calcul_Donnees_Boite_de_Melange = Calcul_Donnees_Boite_de_melange_2_Volets;
            }
            else
            {
                Calcul_Debits_Massiques_Repris_Partie_I = Calcul_Debits_Massiques_Repris_3ou4Volets_Partie_I;
                MAJ_Debits_Massiques_Repris_Partie_II = MAJ_Debits_Massiques_Rep_3ou4_Volets_Partie_II;
                Calcul_Puissances_Conso_vent_Partie_I = Calcul_Puissances_Conso_vent_3ou4_Volets;
                MAJ_Puissances_Conso_vent_Partie_II = MAJ_Puissances_3ou4_Volets_Partie_II;
                Calcul_T_et_W_repris = Calcul_T_air_repris_3ou4_Volets;
                Calcul_T_Air_Rejete = Calcul_T_Air_Rejete_3ou4_Volets;
                Calcul_Qm_Air_Rejete = Calcul_Qm_Air_Rejete_3ou4_Volets;
                Calcul_Donnees_Echangeur_et_Antigel = Calcul_Donnees_Echangeur_et_Antigel_3ou4_Volets;
                Calcul_Donnees_Boite_de_Melange = Calcul_Donnees_Boite_de_melange_3ou4_Volets;
                // The Part II rejected-air delegates are bound only for Trois_Volets and
                // Quatre_Volets, which differ in how the rejected temperature is built.
                if (pData.Id_Type_UT_DF == E_Type_UT_DF.Trois_Volets)
                {
                    MAJ_T_Air_Rejete = MAJ_T_Rejetee_3Volets;
                    MAJ_Qm_Air_Rejete = MAJ_Qm_Rejetee_3Volets;
                }
                else if (pData.Id_Type_UT_DF == E_Type_UT_DF.Quatre_Volets)
                {
                    MAJ_T_Air_Rejete = MAJ_T_Rejetee_4Volets;
                    MAJ_Qm_Air_Rejete = MAJ_Qm_Rejetee_4Volets;
                }
            }
            
            // Conditioned duct areas start at zero. While they stay zero, H is 0, so 1 - exp(0) =
            // 0 and the duct heat-exchange term drops out of every supply and extract temperature.
            foreach (var item in m_Ventil_Specifique_Soufflage_Collection)
            {
                item.A_cond_souf = 0;
            }
            foreach (var item in m_Ventil_Specifique_Repris_Collection)
            {
                item.A_cond_rep = 0;
            }
            // Is_Rafnoc 0 disables night cooling. With 1, the season flag follows Aut_Fr_pro each
            // step, and the summer parameters are read once here. With any other value, the season
            // flag is set to 1 once, and the summer or mid-season parameters are chosen each step.
            if (pData.Is_Rafnoc != 0)
            {                
                if(pData.Is_Rafnoc == 1)
                {    //processus été
                    // Parameter arrays hold the start hour at index 0 and the end hour at index 1,
                    // followed by four thresholds at indices 2 to 5, so each needs at least six
                    // entries.
                    Test_Coherence_Param_Saisonniers_Rafnoc(pData.Param_Rafnoc_Ete[0], pData.Param_Rafnoc_Ete[1]);
                    Calcul_Aut_saison = Calcul_Aut_saison_Ete;
                    Calcul_Params_Rafnoc_Ete();
                }
                else
                { //Processus toute l’année avec modulation saisonnière
                    //tester la cohérence des heures légales de debut et de fin de rafraichissement nocturne en fonction des 2 périodes saison été et mi saison                    
                    Test_Coherence_Param_Saisonniers_Rafnoc(pData.Param_Rafnoc_Ete[0], pData.Param_Rafnoc_Ete[1]);
                    Test_Coherence_Param_Saisonniers_Rafnoc(pData.Param_Rafnoc_MiSaison[0], pData.Param_Rafnoc_MiSaison[1]);                    
                    Calcul_Aut_saison_toute_Lannee();
                    Calcul_Params_Rafnoc = Calcul_Params_Rafnoc_toute_Lannee;
                }
            }
        }
        /// <summary>
        /// Both hours must lie in the night window: values strictly between 8 and 21 are rejected,
        /// while 8 and 21 themselves are accepted. The end must also come after the start within
        /// that window. Start 22 and end 6 pass, because the window wraps past midnight. Start 23
        /// with end 22, start 2 with end 1, and start 6 with end 22 all throw.
        /// </summary>
        private void Test_Coherence_Param_Saisonniers_Rafnoc(double Hleg_deb_rafnoc, double Hleg_fin_rafnoc)
        {
            if (Hleg_deb_rafnoc > 8 && Hleg_deb_rafnoc < 21)
            {
                throw new Exception("L'heure légale de début de période de rafraichissement nocturne doit être comprise entre 21h et 8h");
            }
            if (Hleg_fin_rafnoc > 8 && Hleg_fin_rafnoc < 21)
            {
                throw new Exception("L'heure légale de fin de période de rafraichissement nocturne doit être comprise entre 21h et 8h");
            }
            if ((Hleg_fin_rafnoc >= 21 && Hleg_deb_rafnoc >= 21 && Hleg_fin_rafnoc < Hleg_deb_rafnoc) || (Hleg_fin_rafnoc <= 8 && Hleg_deb_rafnoc <= 8 && Hleg_fin_rafnoc < Hleg_deb_rafnoc) || (Hleg_fin_rafnoc >= 21 && Hleg_deb_rafnoc <= 8))
            {
                throw new Exception("Sur la période nuit (21h à 8h), l'heure légale de fin de période de rafraichissement nocturne doit être ultérieure à l'heure légale de début");
            }
        }
        


        #endregion

        #region RAFRAICHIS NUIT

        /// <summary>
        /// No-op target for delegates that a configuration does not need, such as the exchanger
        /// step of Deux_Volets.
        /// </summary>
        private static void Methode_Vide()
        {
        }
        protected delegate void D_Calcul_Params_Rafnoc();
        protected delegate void D_Calcul_Aut_saison();

        /// <summary>
        /// Each night-cooling flag is 0 or 1, and m_i_rafnoc_active is their product, so all four
        /// must be 1.
        /// </summary>
        protected int m_Aut_Saison;
        protected int m_Aut_tempo;
        protected int m_Aut_rafnoc;
        protected int m_i_rafnoc_commun_h;
        protected double m_Hleg_deb_rafnoc;
        protected double m_Hleg_fin_rafnoc;
        protected double m_Theta_sd_dec_rafnoc;
        protected double m_Theta_sd_arr_rafnoc;
        protected double m_Delta_Theta_lim_rafnoc;
        protected double m_Theta_ext_rafnoc;

        protected D_Calcul_Params_Rafnoc Calcul_Params_Rafnoc = Methode_Vide;
        protected D_Calcul_Aut_saison Calcul_Aut_saison = Methode_Vide;

        /// <summary>
        /// Summer-only mode: the season authorisation follows the combined cooling permission of
        /// all extract terminals.
        /// </summary>
        private void Calcul_Aut_saison_Ete()
        {
            if (Aut_Fr_pro == 1)
            {
                m_Aut_Saison = 1;
            }
            else
            {
                m_Aut_Saison = 0;
            }
        }
        private void Calcul_Aut_saison_toute_Lannee()
        {
            m_Aut_Saison = 1;
        }

        private void Calcul_Params_Rafnoc_Ete()
        {
            m_Hleg_deb_rafnoc = pData.Param_Rafnoc_Ete[0];
            m_Hleg_fin_rafnoc = pData.Param_Rafnoc_Ete[1];
            m_Theta_sd_dec_rafnoc = pData.Param_Rafnoc_Ete[2];
            m_Theta_sd_arr_rafnoc = pData.Param_Rafnoc_Ete[3];
            m_Delta_Theta_lim_rafnoc = pData.Param_Rafnoc_Ete[4];
            m_Theta_ext_rafnoc = pData.Param_Rafnoc_Ete[5];
        }

        /// <summary>
        /// All-year mode: the summer parameters apply while Aut_Fr_pro is 1, and the mid-season
        /// parameters apply otherwise. The choice is re-evaluated each step.
        /// </summary>
        private void Calcul_Params_Rafnoc_toute_Lannee()
        {
            if (Aut_Fr_pro == 1)
            {
                m_Hleg_deb_rafnoc = pData.Param_Rafnoc_Ete[0];
                m_Hleg_fin_rafnoc = pData.Param_Rafnoc_Ete[1];
                m_Theta_sd_dec_rafnoc = pData.Param_Rafnoc_Ete[2];
                m_Theta_sd_arr_rafnoc = pData.Param_Rafnoc_Ete[3];
                m_Delta_Theta_lim_rafnoc = pData.Param_Rafnoc_Ete[4];
                m_Theta_ext_rafnoc = pData.Param_Rafnoc_Ete[5];
            }
            else {
                m_Hleg_deb_rafnoc = pData.Param_Rafnoc_MiSaison[0];
                m_Hleg_fin_rafnoc = pData.Param_Rafnoc_MiSaison[1];
                m_Theta_sd_dec_rafnoc = pData.Param_Rafnoc_MiSaison[2];
                m_Theta_sd_arr_rafnoc = pData.Param_Rafnoc_MiSaison[3];
                m_Delta_Theta_lim_rafnoc = pData.Param_Rafnoc_MiSaison[4];
                m_Theta_ext_rafnoc = pData.Param_Rafnoc_MiSaison[5];
            }            
        }

        /// <summary>
        /// Both ends are inclusive. If the end is not before the start, the window is a plain
        /// range. Otherwise it wraps midnight. Worked example with start 22 and end 6: hours 23 and
        /// 3 give 1, and hour 12 gives 0.
        /// </summary>
        private void Calcul_Aut_tempo()
        {
            if (m_Hleg_fin_rafnoc >= m_Hleg_deb_rafnoc)
            {
                if (Heure_Legal.Valeur >= m_Hleg_deb_rafnoc && Heure_Legal.Valeur <= m_Hleg_fin_rafnoc)
                {
                    m_Aut_tempo = 1;
                }
                else
                {
                    m_Aut_tempo = 0;
                }
            }
            else
            {//On est sur la période nuit  
                if (Heure_Legal.Valeur >= m_Hleg_deb_rafnoc || Heure_Legal.Valeur <= m_Hleg_fin_rafnoc)
                {
                    m_Aut_tempo = 1;
                }
                else
                {
                    m_Aut_tempo = 0;
                }
            }
        }
        
        /// <summary>
        /// The outdoor temperature must be at least m_Theta_ext_rafnoc and at most the warmest zone
        /// minus the margin. Worked example: with a minimum of 12, Theta_op_act 27 and a margin of
        /// 2, outdoor temperatures from 12 to 25 authorise night cooling.
        /// </summary>
        private void Calcul_Aut_rafnoc_Text()
        {
            if (Theta_ext.Valeur >= m_Theta_ext_rafnoc && Theta_ext.Valeur <= Theta_op_act - m_Delta_Theta_lim_rafnoc)
            {
                m_Aut_rafnoc = 1;
            }
            else
            {
                m_Aut_rafnoc = 0;
            }
        }

        /// <summary>
        /// Hysteresis: the flag latches to 1 once the warmest zone reaches the start threshold and
        /// stays set while the coolest zone remains at or above the stop threshold.
        /// m_i_rafnoc_commun_h persists between steps and is what carries the latch.
        /// </summary>
        private void Calcul_i_rafnoc_commun()
        {
            if (Theta_op_desact >= m_Theta_sd_arr_rafnoc)
            {
                if ((Theta_op_act >= m_Theta_sd_dec_rafnoc) || (m_i_rafnoc_commun_h == 1))
                {
                    m_i_rafnoc_commun_h = 1;
                }
                else { 
                    m_i_rafnoc_commun_h = 0 ;
                }
            }
            else
            {
                m_i_rafnoc_commun_h = 0;
            }
        }

        /// <summary>
        /// Product of the four 0/1 authorisations, so the result is 1 only when season, time
        /// window, outdoor temperature and zone hysteresis all allow it.
        /// </summary>
        private void Calcul_i_rafnoc_active()
        {
            m_i_rafnoc_active = m_Aut_Saison * m_Aut_tempo * m_Aut_rafnoc * m_i_rafnoc_commun_h;
        }

        /// <summary>
        /// Every terminal on both sides receives the same flag, so their own flow calculations
        /// match the unit's mode.
        /// </summary>
        private void Transmet_I_rafnoc_Aux_Ventil_Spec()
        {
            foreach (var item in m_Ventil_Specifique_Repris_Collection)
            {
                item.I_rafnoc_active = m_i_rafnoc_active;
            }
            foreach (var item_bis in m_Ventil_Specifique_Soufflage_Collection)
            {
                item_bis.I_rafnoc_active = m_i_rafnoc_active;
            }
        }

        /// <summary>
        /// Called from Init before the terminal flows are computed. The parameters must be
        /// refreshed before the time and temperature tests read them. Nothing happens when
        /// Is_Rafnoc is 0, so m_i_rafnoc_active keeps its previous value.
        /// </summary>
        public void Calcul_Rafnoc()
        {
            if (pData.Is_Rafnoc != 0)
            {
                Calcul_Params_Rafnoc();
                Calcul_Aut_tempo();
                Calcul_Aut_saison();
                Calcul_Aut_rafnoc_Text();
                Calcul_i_rafnoc_commun();
                Calcul_i_rafnoc_active();
                Transmet_I_rafnoc_Aux_Ventil_Spec();
            }
        }

        /// <summary>
        /// Read by the bypass choice, the supply and extract flows, the outdoor-air share and the
        /// fan powers.
        /// </summary>
        protected int m_i_rafnoc_active;
        #endregion


        #region TRAITEMENT DE L AIR

        /// <summary>
        /// Deux_Volets return-air temperature, computed only when the extract flow is negative
        /// (some air is recirculated). Otherwise m_T_recy and m_W_recy keep their previous values.
        /// Only the first extract terminal is used.
        /// </summary>
        private void Calcul_T_air_repris_2Volets()
        {
            if (m_Qm_rep_cond < 0)
            {
                double A_rep_fuites;
                double H_rep;
                double Theta_Int_m;
                double R_grille = 0.02;

                //Cf. NF XP Guide UT Version 0.0 Juillet 2016 GARTARA Page 27
                A_rep_fuites = (1.0f - m_Ventil_Specifique_Repris_Collection[0].Ratfuitevc) * m_Ventil_Specifique_Repris_Collection[0].A_cond_rep;
                H_rep = A_rep_fuites / (m_Ventil_Specifique_Repris_Collection[0].R_rep + R_grille);
                Theta_Int_m = (1 - m_b) * m_Ventil_Specifique_Repris_Collection[0].Temp_Int + m_b * Theta_ext.Valeur;
                // T_SM blends the mean interior temperature, weighted by the specific extract
                // flow, with the duct surroundings for the rest. If m_Qm_rep_spec equals
                // m_Qm_rep_cond, T_SM is simply T_air_int_moy.
                double T_SM = (m_Qm_rep_spec * T_air_int_moy + (m_Qm_rep_cond - m_Qm_rep_spec) * Theta_Int_m) / m_Qm_rep_cond;
                // The exponential is the duct exchange toward Theta_Int_m. With H_rep = 0 the
                // factor 1 - exp(0) is 0 and T_R = T_SM.
                double T_R = T_SM - (T_SM - Theta_Int_m) * (1 - Math.Exp(-H_rep / (m_Ca * m_Qm_rep_cond)));

                m_T_recy = T_R;
                m_W_recy = m_Ventil_Specifique_Repris_Collection[0].W_Int;
            }
        }

        /// <summary>
        /// Trois_Volets/Quatre_Volets extract temperature. Each terminal's duct-corrected T_R is
        /// weighted by the same total flow, so m_T_extr1 is the plain average of the T_R values.
        /// Worked example: two terminals at 20 and 24 give 22. The first terminal is indexed, so at
        /// least one is needed.
        /// </summary>
        private void Calcul_T_air_repris_3ou4_Volets()
        {
            double R_grille = 0.02;
            double A_tot_rep = 0f;
            double T_SM;
            double A_rep_fuites;
            double H_rep;
            double Theta_Int_m;
            double T_R;


            foreach (var item in m_Ventil_Specifique_Repris_Collection)
            {
                //Cf. NF XP Guide UT Version 0.0 Juillet 2016 GARTARA Page 27
                A_rep_fuites = (1.0f - item.Ratfuitevc) * item.A_cond_rep;
                H_rep = A_rep_fuites / (item.R_rep + R_grille);
                Theta_Int_m = (1 - m_b) * item.Temp_Int + m_b * Theta_ext.Valeur;
                T_SM = (m_Qm_rep_spec * T_air_int_moy + (m_Qm_rep_cond - m_Qm_rep_spec) * Theta_Int_m) / m_Qm_rep_cond;
                T_R = T_SM - (T_SM - Theta_Int_m) * (1 - Math.Exp(-H_rep / (m_Ca * Math.Abs(m_Qm_rep_cond))));
                A_tot_rep += T_R * m_Qm_rep_cond;
            }
            m_T_extr1 = A_tot_rep / (m_Qm_rep_cond * m_Ventil_Specifique_Repris_Collection.Count);
            // Adds extract-fan heat. Worked example: Pvent_rep 500 and |Qm| 1 give 0.8 * 500 /
            // (1006 * 1), about 0.40 above m_T_extr1.
            m_T_extr2 = m_T_extr1 + m_Pel * m_Pvent_rep / (m_Ca * Math.Abs(m_Qm_rep_cond));

            m_W_extr = m_Ventil_Specifique_Repris_Collection[0].W_Int;
        }

        /// <summary>
        /// The exchanger step must come first because Calcul_Donnees_Antigel reads m_Epsilon_h.
        /// </summary>
        private void Calcul_Donnees_Echangeur_et_Antigel_3ou4_Volets()
        {
            Calcul_Epsilon_h();
            Calcul_Donnees_Antigel();
        }

        /// <summary>
        /// Active night cooling always bypasses. Otherwise the exchanger is bypassed when outdoor
        /// air is colder than the mean interior and both exceed their limits: the winter limits
        /// apply while any terminal allows heating (Aut_Ch), and the summer limits apply otherwise.
        /// </summary>
        private void Calcul_Ind_Epsilon_Avec_Bypass_h()
        {
            if (m_i_rafnoc_active == 1)
            {
                m_Ind_ByPass = 1;
            }
            else
            {
                if (Aut_Ch == 1f)
                {
                    if ((Theta_ext.Valeur < T_air_int_moy) && (Theta_ext.Valeur > pData.T_ext_bp_hiver) && (T_air_int_moy > pData.T_int_bp_hiver))
                    {
                        m_Ind_ByPass = 1;
                    }
                    else
                    {
                        m_Ind_ByPass = 0;
                    }
                }
                else
                {
                    if ((Theta_ext.Valeur < T_air_int_moy) && (Theta_ext.Valeur > pData.T_ext_bp_ete) && (T_air_int_moy > pData.T_int_bp_ete))
                    {
                        m_Ind_ByPass = 1;
                    }
                    else
                    {
                        m_Ind_ByPass = 0;
                    }
                }
            }
        }
        private void Calcul_Ind_Epsilon_Sans_Bypass_h()
        {
            if (m_i_rafnoc_active == 1)
            {
                m_Ind_ByPass = 1;
            }
            else
            {
                m_Ind_ByPass = 0;
            }
        }

        /// <summary>
        /// Resets the effectiveness, then lets the bypass indicator decide. When bypassed, the
        /// exchanger neither transfers heat nor draws Pelec_ech. Otherwise the model bound in
        /// Convert_Data sets m_Epsilon_h.
        /// </summary>
        private void Calcul_Epsilon_h()
        {
            m_Epsilon_h = 0f;
            Calcul_Ind_Epsilon();
            if (m_Ind_ByPass == 1)
            {
                m_Epsilon_h = 0f;
                m_Conso_ech = 0f;
            }
            else
            {
                m_Conso_ech = pData.Pelec_ech;
                Calcul_Epsilon_Sans_ByPass();
            }
        }
        /// <summary>
        /// Capacity rates of the outdoor-air and rejected streams, with the rejected flow taken as
        /// a magnitude. C = Cmin/Cmax is at most 1, and NUT = UA/Cmin. Worked example: outdoor 1
        /// and rejected -0.8 give 1006 and 804.8, so C = 0.8. It reads m_Qm_air_extrait, which
        /// Calcul_Qm_Air_Rejete sets earlier in the same pass.
        /// </summary>
        private void Calcul_Donnees_Echangeur_Detaille()
        {
            m_C_air_rejete = m_Ca * Math.Abs(m_Qm_air_extrait);
            m_C_air_neuf = m_Ca * m_Qm_air_neuf;
            m_C = Math.Min(m_C_air_neuf, m_C_air_rejete) / Math.Max(m_C_air_neuf, m_C_air_rejete);
            m_NUT = pData.UA / Math.Min(m_C_air_neuf, m_C_air_rejete);
        }
        //Cf. NF XP Guide UT Version 0.0 Juillet 2016 GARTARA Page 26
        private void Calcul_Epsilon_Echangeur_Contre_Courant()
        {
            Calcul_Donnees_Echangeur_Detaille();
            // For C = 1 the general counter-flow formula becomes 0/0, so its limit NUT/(NUT + 1)
            // is used. Worked example: NUT 1 gives 0.5.
            if (m_C == 1f)
            {
                m_Epsilon_h = m_NUT / (m_NUT + 1f);
            }
            else {

                m_Epsilon_h = (1f - Math.Exp(-m_NUT * (1f - m_C))) / (1f - m_C * Math.Exp(-m_NUT * (1f - m_C)));
            }
            // Rescaling by Cmin / C_air_neuf expresses the effectiveness on the outdoor-air side,
            // which is the side Calcul_Donnees_Antigel applies it to.
            m_Epsilon_h *= Math.Min(m_C_air_neuf, m_C_air_rejete) / m_C_air_neuf;
        }
        //Cf. NF XP Guide UT Version 0.0 Juillet 2016 GARTARA Page 26
        private void Calcul_Epsilon_Echangeur_Courants_Parallèles()
        {
            Calcul_Donnees_Echangeur_Detaille();
            // Parallel-flow effectiveness, rescaled to the outdoor-air side in the same way as the
            // counter-flow model.
            m_Epsilon_h = (1 - Math.Exp(-m_NUT * (1f + m_C))) / (1f + m_C);
            m_Epsilon_h *= Math.Min(m_C_air_neuf, m_C_air_rejete) / m_C_air_neuf;
        }
        //Cf. NF XP Guide UT Version 0.0 Juillet 2016 GARTARA Page 26
        private void Calcul_Epsilon_Echangeur_Courants_Croises()
        {
            Calcul_Donnees_Echangeur_Detaille();
            // Cross-flow expression in NUT and C, then the same outdoor-side rescaling.
            m_Epsilon_h = 1 / ((1 / (1 - Math.Exp(-m_NUT))) + (m_C / (1 - Math.Exp(-m_NUT * m_C))) - 1 / m_NUT);
            m_Epsilon_h *= Math.Min(m_C_air_neuf, m_C_air_rejete) / m_C_air_neuf;
        }

        /// <summary>
        /// Simplified model: the constant derived in Convert_Data from the certificate.
        /// </summary>
        private void Calcul_Epsilon_Echangeur_Simplifie()
        {
            m_Epsilon_h = m_Epsilon_ini;
        }

        //Cf. NF XP Guide UT Version 0.0 Juillet 2016 GARTARA Page 26-28

        private void Calcul_Donnees_Antigel()
        {
            // Only with heating allowed and an active exchanger: the Antigel step preheats outdoor
            // air just enough to keep the exchanger exhaust at T_s_ech_rep_LIM. Worked example:
            // T_AN -10, T_extr2 20 and Epsilon 0.7 give T_extr3 -1, so with a limit of 2 the inlet
            // minimum is -10 + 3/0.7, about -5.71. The heat drawn is Qm * 1006 * 4.29.
            if (Aut_Ch == 1f && m_Epsilon_h > 0f)
            {
                m_T_extr3 = m_T_extr2 - m_Epsilon_h * (m_T_extr2 - m_T_AN);
                m_T_e_ech_min = m_T_AN + (pData.T_s_ech_rep_LIM - m_T_extr3) / m_Epsilon_h;
                m_T_souff_ag = Math.Max(m_T_AN, m_T_e_ech_min);
                m_Conso_ag = m_Qm_air_neuf * m_Ca * Math.Max(0, m_T_souff_ag - m_T_AN);
            }
            else
            {
                m_T_souff_ag = m_T_AN;
                m_Conso_ag = 0f;
            }
            // Final exchanger outlets use the preheated inlet. Continuing the example: T_souf1 is
            // about -5.71 + 0.7 * 25.71 = 12.29, and T_extr3 is about 2.0, which is the limit.
            m_T_souf1 = m_T_souff_ag + m_Epsilon_h * (m_T_extr2 - m_T_souff_ag);
            m_T_extr3 = m_T_extr2 - m_Epsilon_h * (m_T_extr2 - m_T_souff_ag);
        }

        /// <summary>
        /// The recirculated part (supply minus outdoor) enters at the extract temperature after its
        /// fan, and the outdoor part at the exchanger outlet. Worked example: supply 2, outdoor
        /// 0.5, 22 and 12 give (1.5 * 22 + 0.5 * 12) / 2 = 19.5. Humidity mixes the extract
        /// humidity with Wext in the same way.
        /// </summary>
        private void Calcul_Donnees_Boite_de_melange_3ou4_Volets()
        {
            m_T_souf_melange = ((m_Qm_souf_cond - m_Qm_air_neuf) * m_T_extr2 + m_Qm_air_neuf * m_T_souf1) / m_Qm_souf_cond;
            m_W_souf_mel = ((m_Qm_souf_cond - m_Qm_air_neuf) * m_W_extr + m_Qm_air_neuf * Wext.Valeur) / m_Qm_souf_cond;
        }

        /// <summary>
        /// Deux_Volets has no exchanger, so outdoor air enters the mix at the raw outdoor
        /// temperature, and the recirculated air at m_T_recy.
        /// </summary>
        private void Calcul_Donnees_Boite_de_melange_2_Volets()
        {
            m_T_souf_melange = ((m_Qm_souf_cond - m_Qm_air_neuf) * m_T_recy + m_Qm_air_neuf * m_T_AN) / m_Qm_souf_cond;
            m_W_souf_mel = ((m_Qm_souf_cond - m_Qm_air_neuf) * m_W_recy + m_Qm_air_neuf * Wext.Valeur) / m_Qm_souf_cond;
        }

        /// <summary>
        /// Supply pass I. The terminals must implement IMoteur_Ventil_Specifique_Souffle_DAV, or
        /// the casts throw. Leak flows are subtracted in place from the terminals' conditioned
        /// flows, floored at 1e-6, so later reads of Qv_souf_ZN_cond or Qv_souf_CH_cond see the
        /// reduced values.
        /// </summary>
        private void Calcul_Debits_Massiques_Souf_Partie_I()
        {
            double A_tot = 0;
            double RhoQv = 0;
            double Qm_tot = 0;
            double RhoQv_spec = 0;
            double A_souf_fuites = 0;


            //Cf. NF XP Guide UT Version 0.0 Juillet 2016 GARTARA Page 29
            foreach (var item in m_Ventil_Specifique_Soufflage_Collection)
            {
                if (m_i_rafnoc_active == 1)
                {
                    item.Qv_souf_cond -= item.Qv_souf_fuites;
                    item.Qv_souf_cond = Math.Max(Math.Pow(10, -6), item.Qv_souf_cond);
                }
                ((IMoteur_Ventil_Specifique_Souffle_DAV)item).Qv_souf_ZN_cond -= item.Qv_souf_fuites;
                ((IMoteur_Ventil_Specifique_Souffle_DAV)item).Qv_souf_ZN_cond = Math.Max(Math.Pow(10, -6), ((IMoteur_Ventil_Specifique_Souffle_DAV)item).Qv_souf_ZN_cond);
                ((IMoteur_Ventil_Specifique_Souffle_DAV)item).Qv_souf_CH_cond -= item.Qv_souf_fuites;
                ((IMoteur_Ventil_Specifique_Souffle_DAV)item).Qv_souf_CH_cond = Math.Max(Math.Pow(10, -6), ((IMoteur_Ventil_Specifique_Souffle_DAV)item).Qv_souf_CH_cond);
            }

            // Flow choice: Debit_Constant uses ZN flows when Ivent is zero and there is no
            // relaunch, and CH flows otherwise. Debit_Variable always uses ZN flows. During night
            // cooling, Qv_souf_cond keeps the value the terminal already holds.
            if (pData.Id_Regulation_Debit == E_Type_Regulation_Debit.Debit_Constant)
            {
                if (Ivent[Tsimul.Valeur] == 0 && !m_Irelance)
                {
                    foreach (var item in m_Ventil_Specifique_Soufflage_Collection)
                    {
                        if (m_i_rafnoc_active != 1)
                        {
                            item.Qv_souf_cond = ((IMoteur_Ventil_Specifique_Souffle_DAV)item).Qv_souf_ZN_cond;
                        }
                        RhoQv = item.Rho_Souff * item.Qv_souf_cond;
                        A_souf_fuites = item.Rho_Souff * (1 - item.Ratfuitevc) * A_tot;
                        Qm_tot += RhoQv;
                        // Mass flows below 1e-5 count entirely as specific flow. Larger ones have
                        // the leak term A_souf_fuites removed before being added to the specific
                        // total.
                        if (RhoQv < Math.Pow(10, -5))
                        {
                            RhoQv_spec += RhoQv;
                        }
                        else { RhoQv_spec += RhoQv - A_souf_fuites; }
                        item.Qv_souf = (RhoQv < Math.Pow(10, -5) ? RhoQv : RhoQv - A_souf_fuites) / item.Rho_Souff;
                    }
                }
                else
                {
                    foreach (var item in m_Ventil_Specifique_Soufflage_Collection)
                    {
                        if (m_i_rafnoc_active != 1)
                        {
                            item.Qv_souf_cond = ((IMoteur_Ventil_Specifique_Souffle_DAV)item).Qv_souf_CH_cond;
                        }
                        RhoQv = item.Rho_Souff * item.Qv_souf_cond;
                        A_souf_fuites = item.Rho_Souff * (1 - item.Ratfuitevc) * A_tot;
                        Qm_tot += RhoQv;
                        if (RhoQv < Math.Pow(10, -5))
                        {
                            RhoQv_spec += RhoQv;
                        }
                        else { RhoQv_spec += RhoQv - A_souf_fuites; }

                        item.Qv_souf = (RhoQv < Math.Pow(10, -5) ? RhoQv : RhoQv - A_souf_fuites) / item.Rho_Souff;
                    }
                }
            }
            else if (pData.Id_Regulation_Debit == E_Type_Regulation_Debit.Debit_Variable)
            {
                foreach (var item in m_Ventil_Specifique_Soufflage_Collection)
                {
                    if (m_i_rafnoc_active != 1)
                    {
                        item.Qv_souf_cond = ((IMoteur_Ventil_Specifique_Souffle_DAV)item).Qv_souf_ZN_cond;
                    }
                    RhoQv = item.Rho_Souff * item.Qv_souf_cond;
                    A_souf_fuites = item.Rho_Souff * (1 - item.Ratfuitevc) * A_tot;
                    Qm_tot += RhoQv;
                    if (RhoQv < Math.Pow(10, -5))
                    {
                        RhoQv_spec += RhoQv;
                    }
                    else { RhoQv_spec += RhoQv - A_souf_fuites; }
                    item.Qv_souf = (RhoQv < Math.Pow(10, -5) ? RhoQv : RhoQv - A_souf_fuites) / item.Rho_Souff;
                }
            }
            // m_Qm_souf_cond divides the mix, fan-heat and outdoor-share formulas that follow.
            m_Qm_souf_cond = Qm_tot;
            m_Qm_souf_spec = RhoQv_spec;
        }

        /// <summary>
        /// Outdoor-air mass flow. Night cooling uses all supply air. Otherwise A_tot, the sum of
        /// the terminals' ZN mass flows, is the minimum. The density line is used only in the
        /// extract leak terms.
        /// </summary>
        private void Calcul_Donnees_AN()
        {
            m_T_AN = Theta_ext.Valeur;
            m_Rho_AN = 351.6 / (273 + m_T_AN);
            if (m_i_rafnoc_active == 1)
            {
                m_Qm_air_neuf = m_Qm_souf_cond;
            }
            else { 

                double A_tot = 0;
                foreach (var item in m_Ventil_Specifique_Soufflage_Collection)
                {
                    A_tot += item.Rho_Souff * ((IMoteur_Ventil_Specifique_Souffle_DAV)item).Qv_souf_ZN_cond;
                }
               if (m_T_AN <= pData.T_ENC)
                {
                    m_Qm_air_neuf = A_tot;
                }
                else if (m_T_AN > pData.T_ENC && m_T_AN < pData.T_ENF)
                {
                    // Linear ramp between T_ENC and T_ENF. Worked example: T_ENC 10, T_ENF 16,
                    // T_AN 13, minimum 0.5 and supply 2 give 0.5 + 1.5 * 0.5 = 1.25.
                    m_Qm_air_neuf = A_tot + (m_Qm_souf_cond - A_tot) * ((m_T_AN - pData.T_ENC) / (pData.T_ENF - pData.T_ENC));
                }
                else if (pData.Type_regul_AN == E_Type_Regulation.Regulation_standard)
                {
                    m_Qm_air_neuf = A_tot;
                }
                else if (pData.Type_regul_AN == E_Type_Regulation.Regulation_optimisee)
                {
                    if (m_T_AN < T_air_int_moy)
                    {
                        m_Qm_air_neuf = m_Qm_souf_cond;
                    }
                    else
                    {
                        m_Qm_air_neuf = A_tot;
                    }
                }
            }
            // Outdoor-air fraction. A value below 1 makes the rejected-air methods keep some
            // extract air for recirculation.
            m_T_aux_AN = m_Qm_air_neuf / m_Qm_souf_cond;
        }

        /// <summary>
        /// Extract pass I. Extract flows are negative here. Leaks are subtracted in place, and
        /// Math.Min keeps each value at or below 1e-6. The terminals must implement
        /// IMoteur_Ventil_Specifique_Repris_DAV.
        /// </summary>
        private void Calcul_Debits_Massiques_Repris_3ou4Volets_Partie_I()
        {
            double A_tot = 0;
            double RhoQv = 0;
            double Qm_tot = 0;
            double RhoQv_spec = 0;
            double A_rep_fuites = 0;

            //Cf. NF XP Guide UT Version 0.0 Juillet 2016 GARTARA Page 30
            foreach (var item in m_Ventil_Specifique_Repris_Collection)
            {
                if (m_i_rafnoc_active == 1)
                {
                    item.Qv_rep_cond -= item.Qv_rep_fuites;
                    item.Qv_rep_cond = Math.Min(Math.Pow(10, -6), item.Qv_rep_cond);
                }
                ((IMoteur_Ventil_Specifique_Repris_DAV)item).Qv_rep_ZN_cond -= item.Qv_rep_fuites;
                ((IMoteur_Ventil_Specifique_Repris_DAV)item).Qv_rep_ZN_cond = Math.Min(Math.Pow(10, -6), ((IMoteur_Ventil_Specifique_Repris_DAV)item).Qv_rep_ZN_cond);
                ((IMoteur_Ventil_Specifique_Repris_DAV)item).Qv_rep_CH_cond -= item.Qv_rep_fuites;
                ((IMoteur_Ventil_Specifique_Repris_DAV)item).Qv_rep_CH_cond = Math.Min(Math.Pow(10, -6), ((IMoteur_Ventil_Specifique_Repris_DAV)item).Qv_rep_CH_cond);
            }
            // Same flow selection as the supply pass, except that night cooling uses each
            // terminal's Qv_rep_cond directly.
            if (pData.Id_Regulation_Debit == E_Type_Regulation_Debit.Debit_Constant)
            {
                if (Ivent[Tsimul.Valeur] == 0 && !m_Irelance)
                {
                    foreach (var item in m_Ventil_Specifique_Repris_Collection)
                    {
                        if (m_i_rafnoc_active == 1f)
                        {
                            RhoQv = item.Rho_Int * ((IMoteur_Ventil_Specifique_Repris)((IMoteur_Ventil_Specifique_Repris_DAV)item)).Qv_rep_cond;
                        }
                        else
                        {
                            RhoQv = item.Rho_Int * ((IMoteur_Ventil_Specifique_Repris_DAV)item).Qv_rep_ZN_cond;
                        }

                        A_rep_fuites = m_Rho_AN * (1 - item.Ratfuitevc) * A_tot;
                        Qm_tot += RhoQv;
                        // The threshold mirrors the supply side for negative flows: anything above
                        // -1e-5 counts wholly as specific extract flow.
                        if (RhoQv > -Math.Pow(10, -5))
                        {
                            RhoQv_spec += RhoQv;
                        }
                        else { RhoQv_spec += RhoQv - A_rep_fuites; }

                        item.Qv_rep = (RhoQv > -Math.Pow(10, -5) ? RhoQv : RhoQv - A_rep_fuites) / item.Rho_Int;
                    }
                }
                else
                {
                    foreach (var item in m_Ventil_Specifique_Repris_Collection)
                    {                       
                        if (m_i_rafnoc_active == 1f)
                        {
                            RhoQv = item.Rho_Int*item.Qv_rep_cond;
                        }
                        else
                        {
                            RhoQv = item.Rho_Int * ((IMoteur_Ventil_Specifique_Repris_DAV)item).Qv_rep_CH_cond;
                        }

                        A_rep_fuites = m_Rho_AN * (1 - item.Ratfuitevc) * A_tot;
                        Qm_tot += RhoQv;
                        if (RhoQv > -Math.Pow(10, -5))
                        {
                            RhoQv_spec += RhoQv;
                        }
                        else { RhoQv_spec += RhoQv - A_rep_fuites; }

                        item.Qv_rep = (RhoQv > -Math.Pow(10, -5) ? RhoQv : RhoQv - A_rep_fuites) / item.Rho_Int;
                    }
                }
            }
            else if (pData.Id_Regulation_Debit == E_Type_Regulation_Debit.Debit_Variable)
            {
                foreach (var item in m_Ventil_Specifique_Repris_Collection)
                {
                    if (m_i_rafnoc_active == 1f)
                    {
                        RhoQv = item.Rho_Int * item.Qv_rep_cond;
                    }
                    else
                    {
                        RhoQv = item.Rho_Int * ((IMoteur_Ventil_Specifique_Repris_DAV)item).Qv_rep_ZN_cond;
                    }

                    A_rep_fuites = m_Rho_AN * (1 - item.Ratfuitevc) * A_tot;
                    Qm_tot += RhoQv;
                    if (RhoQv > -Math.Pow(10, -5))
                    {
                        RhoQv_spec += RhoQv;
                    }
                    else { RhoQv_spec += RhoQv - A_rep_fuites; }

                    item.Qv_rep = (RhoQv > -Math.Pow(10, -5) ? RhoQv : RhoQv - A_rep_fuites) / item.Rho_Int;
                }
            }
            m_Qm_rep_cond = Qm_tot;
            m_Qm_rep_spec = RhoQv_spec;
        }

        /// <summary>
        /// Deux_Volets extract equals minus the recirculated air. Worked example: supply 2 and
        /// outdoor 0.5 give -1.5, added to the first terminal's Qv_rep_cond. With full outdoor air
        /// the result is not negative, and the specific extract is set to zero.
        /// </summary>
        private void Calcul_Debits_Massiques_Repris_2Volets()
        {
            double A_rep_fuites = 0;
            double Qm_tot = 0;
            m_Qm_rep_cond = -(m_Qm_souf_cond - m_Qm_air_neuf);
            m_Ventil_Specifique_Repris_Collection[0].Qv_rep_cond += m_Qm_rep_cond / m_Ventil_Specifique_Repris_Collection[0].Rho_Int;
            if (m_Qm_rep_cond < 0)
            {
                A_rep_fuites = m_Rho_AN * (1 - m_Ventil_Specifique_Repris_Collection[0].Ratfuitevc) * Qm_tot;
                m_Qm_rep_spec = Math.Min(0, m_Qm_rep_cond - A_rep_fuites);
                m_Ventil_Specifique_Repris_Collection[0].Qv_rep = m_Qm_rep_spec / m_Ventil_Specifique_Repris_Collection[0].Rho_Int;
            }
            else
            {
                m_Qm_rep_spec = 0;
                m_Ventil_Specifique_Repris_Collection[0].Qv_rep = 0;
            }
        }

        /// <summary>
        /// Night cooling uses its own supply fan power. Debit_Constant picks the ZN_inocc or CH
        /// power with the same Ivent/relaunch test as the flows. Debit_Variable ignores m_Irelance
        /// and switches between the ZN_inocc and ZN_occ powers.
        /// </summary>
        private void Calcul_Puissances_Souf()
        {
            if (m_i_rafnoc_active ==1)
            {
                m_Pvent_souf = pData.Pvent_rafnoc_souf;
            }
            else {
                if (pData.Id_Regulation_Debit == E_Type_Regulation_Debit.Debit_Constant)
                {
                    if ((Ivent[Tsimul.Valeur] == 0 && !m_Irelance))
                    {
                        m_Pvent_souf = pData.Pvent_souf_ZN_inocc;
                    }
                    else
                    {
                        m_Pvent_souf = pData.Pvent_souf_CH;
                    }
                }
                else if (pData.Id_Regulation_Debit == E_Type_Regulation_Debit.Debit_Variable)
                {
                    if (Ivent[Tsimul.Valeur] == 0)
                    {
                        m_Pvent_souf = pData.Pvent_souf_ZN_inocc;
                    }
                    else
                    {
                        m_Pvent_souf = pData.Pvent_souf_ZN_occ;
                    }
                }
            }
        }

        /// <summary>
        /// The extract fan power follows the same rules as the supply fan power. The total here
        /// excludes exchanger electricity, which Calcul_Conso_Bouches adds.
        /// </summary>
        private void Calcul_Puissances_Conso_vent_3ou4_Volets()
        {
            Calcul_Puissances_Souf();

            if (m_i_rafnoc_active ==1)
            {
                m_Pvent_rep = pData.Pvent_rafnoc_rep;
            }
            else 
            { 
                if (pData.Id_Regulation_Debit == E_Type_Regulation_Debit.Debit_Constant)
                {
                    if (Ivent[Tsimul.Valeur] == 0 && !m_Irelance)
                    {
                        m_Pvent_rep = pData.Pvent_rep_ZN_inocc;
                    }
                    else
                    {
                        m_Pvent_rep = pData.Pvent_rep_CH;
                    }
                }
                else if (pData.Id_Regulation_Debit == E_Type_Regulation_Debit.Debit_Variable)
                {
                    if (Ivent[Tsimul.Valeur] == 0)
                    {
                        m_Pvent_rep = pData.Pvent_rep_ZN_inocc;
                    }
                    else
                    {
                        m_Pvent_rep = pData.Pvent_rep_ZN_occ;
                    }
                }
            }
            
            m_Conso_vent = m_Pvent_rep + m_Pvent_souf;
        }

        /// <summary>
        /// Deux_Volets has no extract fan power, so only the supply fan counts.
        /// </summary>
        private void Calcul_Puissances_Conso_vent_2Volets()
        {
            Calcul_Puissances_Souf();
            m_Pvent_rep = 0;
            m_Conso_vent = m_Pvent_rep + m_Pvent_souf;
        }

        /// <summary>
        /// The Deux_Volets variant reports a fixed extract temperature of -99 together with a zero
        /// rejected flow.
        /// </summary>
        private void Calcul_T_Air_Rejete_2_Volets()
        {
            m_T_air_extrait = -99;
        }
        private void Calcul_Qm_Air_Rejete_2_Volets()
        {
            m_Qm_air_extrait = 0;
        }

        /// <summary>
        /// The rejected air leaves at the exchanger's exhaust outlet temperature.
        /// </summary>
        private void Calcul_T_Air_Rejete_3ou4_Volets()
        {
            m_T_air_extrait = m_T_extr3;
        }
        //Cf. NF XP Guide UT Version 0.0 Juillet 2016 GARTARA Page 30
        private void Calcul_Qm_Air_Rejete_3ou4_Volets()
        {
            if (m_T_aux_AN < 1f)
            {
                // When outdoor air is below 100 %, the extract is made at least as large in
                // magnitude as the recirculated flow, and the surplus is rejected. Worked example:
                // supply 2, outdoor 0.5, extract -1.8 gives -0.3 rejected. An extract of -1.0 is
                // raised to -1.5 and gives 0.
                m_Qm_rep_cond = Math.Min(m_Qm_rep_cond, m_Qm_air_neuf - m_Qm_souf_cond);
                m_Qm_air_extrait = m_Qm_rep_cond + m_Qm_souf_cond - m_Qm_air_neuf;
            }
            else
            {
                m_Qm_air_extrait = m_Qm_rep_cond;
            }
        }

        /// <summary>
        /// Supply fan heat added to the mix temperature. It is skipped below 1e-5 to avoid dividing
        /// by a near-zero flow. Worked example: Pvent 1000 and flow 2 add 0.8 * 1000 / 2012, about
        /// 0.40.
        /// </summary>
        private void Calcul_T_Souf2()
        {
            if (m_Qm_souf_cond < Math.Pow(10, -5))
            {
                m_T_souf2 = m_T_souf_melange;
            }
            else
            {
                m_T_souf2 = m_T_souf_melange + m_Pel * m_Pvent_souf / (m_Ca * m_Qm_souf_cond);
            }
        }

        /// <summary>
        /// Duct exchange between the unit and each terminal, using that terminal's own mass flow in
        /// the exponent. The density is recomputed from the new temperature and is reused by pass
        /// II and the consumption split. Extract terminals then refresh their specific mass flows.
        /// </summary>
        private void Calcul_T_Air_Souffle()
        {
            m_T_air_souffle = m_T_souf2;
            double A_souf_fuites, H_souf, Theta_Int_m;
            double R_grille = 0.02;

            //Cf. NF XP Guide UT Version 0.0 Juillet 2016 GARTARA Page 31
            foreach (var item in m_Ventil_Specifique_Soufflage_Collection)
            {
                A_souf_fuites = (1.0f - item.Ratfuitevc) * item.A_cond_souf;
                H_souf = A_souf_fuites / (item.R_souf + R_grille);
                Theta_Int_m = (1 - m_b) * item.Temp_Int + m_b * Theta_ext.Valeur;
                item.Temp_Souff = m_T_air_souffle - (m_T_air_souffle - Theta_Int_m) * (1 - Math.Exp(-H_souf / (m_Ca * item.Rho_Souff * item.Qv_souf_cond)));
                item.W_Souff = m_W_air_souffle;
                item.Rho_Souff = 351.6 / (273 + item.Temp_Souff);
                item.Calcul_Massique_Specifique();                
            }
            foreach (var item in m_Ventil_Specifique_Repris_Collection)
            {
                item.Calcul_Massique_Specifique();
            }
        }

        /// <summary>
        /// Total electricity (fans plus exchanger) is split in proportion to each terminal's
        /// specific supply mass flow. Worked example: 1200 with a terminal carrying 0.6 of 1.5
        /// gives 480.
        /// </summary>
        private void Calcul_Conso_Bouches()
        {
            m_Conso_vent = m_Pvent_rep + m_Pvent_souf + m_Conso_ech;
            foreach (var item in m_Ventil_Specifique_Soufflage_Collection)
            {
                item.C_vent_Qv = m_Conso_vent * item.Rho_Souff * item.Qv_souf / m_Qm_souf_spec;
            }
        }

        /// <summary>
        /// Sums the terminals' heating (positive) and cooling (negative) demands, and ORs their
        /// carry-over flags from the previous hour.
        /// </summary>
        private void Calcul_Qsys_Ch_Fr()
        {
            m_Qsys_fr_tot = 0;
            m_Qsys_ch_tot = 0;
            m_Is_Gen_report_Ch_h_1 = false;
            m_Is_Gen_report_Fr_h_1 = false;
            foreach (var item in m_Ventil_Specifique_Soufflage_Collection)
            {
                m_Qsys_fr_tot += item.Qsys_fr;
                m_Qsys_ch_tot += item.Qsys_ch;
                m_Is_Gen_report_Ch_h_1 = m_Is_Gen_report_Ch_h_1 || item.Is_Gen_report_Ch_h_1;
                m_Is_Gen_report_Fr_h_1 = m_Is_Gen_report_Fr_h_1 || item.Is_Gen_report_Fr_h_1;
            }
        }

        private void Calcul_P_ZN()
        {
            m_P_ZN = 0;
            foreach (var item in m_Ventil_Specifique_Soufflage_Collection)
            {
                m_P_ZN += (m_Ca + m_Cpv * m_W_souf_mel) * item.Qm * (item.Temp_Souff - item.Temp_Int);
            }
        }

        private void MAJ_Debits_Massiques_Souf_Partie_II()
        {
            double A_tot = 0;
            double RhoQv = 0;
            double Qm_tot = 0;
            double RhoQv_spec = 0;
            double A_souf_fuites = 0;

            foreach (var item in m_Ventil_Specifique_Soufflage_Collection)
            {
                item.Qv_souf_cond = ((IMoteur_Ventil_Specifique_Souffle_DAV)item).Qv_souf_CH_cond;
                RhoQv = item.Rho_Souff * item.Qv_souf_cond;
                A_souf_fuites = item.Rho_Souff * (1 - item.Ratfuitevc) * A_tot;
                Qm_tot += RhoQv;
                if (RhoQv < Math.Pow(10, -5))
                {
                    RhoQv_spec += RhoQv;
                }
                else { RhoQv_spec += RhoQv - A_souf_fuites; }

                item.Qv_souf = (RhoQv < Math.Pow(10, -5) ? RhoQv : RhoQv - A_souf_fuites) / item.Rho_Souff;
            }

            m_Qm_souf_cond = Qm_tot;
            m_Qm_souf_spec = RhoQv_spec;
        }

        /// <summary>
        /// Extract counterpart of the supply pass II, again on the already-reduced CH flows.
        /// </summary>
        private void MAJ_Debits_Massiques_Rep_3ou4_Volets_Partie_II()
        {
            double A_tot = 0;
            double RhoQv = 0;
            double Qm_tot = 0;
            double RhoQv_spec = 0;
            double A_rep_fuites = 0;

            foreach (var item in m_Ventil_Specifique_Repris_Collection)
            {
                RhoQv = item.Rho_Int * ((IMoteur_Ventil_Specifique_Repris_DAV)item).Qv_rep_CH_cond;
                A_rep_fuites = m_Rho_AN * (1 - item.Ratfuitevc) * A_tot;
                Qm_tot += RhoQv;
                if (RhoQv > -Math.Pow(10, -5))
                {
                    RhoQv_spec += RhoQv;
                }
                else { RhoQv_spec += RhoQv - A_rep_fuites; }
                item.Qv_rep = (RhoQv > -Math.Pow(10, -5) ? RhoQv : RhoQv - A_rep_fuites) / item.Rho_Int;
            }
            m_Qm_rep_cond = Qm_tot;
            m_Qm_rep_spec = RhoQv_spec;
        }

        private void MAJ_Puissances_2Volets_Partie_II()
        {
            m_Pvent_souf = pData.Pvent_souf_CH;
        }

        /// <summary>
        /// Pass II runs the fans at their CH powers.
        /// </summary>
        private void MAJ_Puissances_3ou4_Volets_Partie_II()
        {
            m_Pvent_rep = pData.Pvent_rep_CH;
            m_Pvent_souf = pData.Pvent_souf_CH;
        }

        private void MAJ_T_Rejetee_3Volets()
        {
            m_T_air_extrait = m_T_extr3;
        }

        private void MAJ_Qm_Rejetee_3Volets()
        {
            if (m_T_aux_AN < 1f)
            {
                m_Qm_rep_cond = Math.Min(m_Qm_rep_cond, m_Qm_air_neuf - m_Qm_souf_cond);
                m_Qm_air_extrait = m_Qm_rep_cond + m_Qm_souf_cond - m_Qm_air_neuf;
            }
            else
            {
                m_Qm_air_extrait = m_Qm_rep_cond;
            }
        }

        /// <summary>
        /// Quatre_Volets rejected temperature blends exchanger exhaust with air at outdoor
        /// temperature. Worked example: supply 2, outdoor 0.5, extract -1.8 give 0.3 at m_T_extr3
        /// and 1.5 at m_T_AN, divided by 1.8. It relies on MAJ_Qm_Rejetee_4Volets having run first.
        /// </summary>
        private void MAJ_T_Rejetee_4Volets()
        {
            double Qm_bypass;
            double Qm_extrait_theta_ext;
            double Qm_extrait_theta_m_ext;
            Qm_bypass = m_Qm_souf_cond - m_Qm_air_neuf;
            Qm_extrait_theta_ext = -Math.Min(0, m_Qm_rep_cond + Qm_bypass);
            Qm_extrait_theta_m_ext = -Math.Min(0, m_Qm_air_extrait + Qm_extrait_theta_ext);
            m_T_air_extrait = (Qm_extrait_theta_m_ext * m_T_AN + Qm_extrait_theta_ext * m_T_extr3) / Math.Abs(m_Qm_air_extrait);
        }

        private void MAJ_Qm_Rejetee_4Volets()
        {
            m_Qm_air_extrait = m_Qm_rep_cond;
        }

        private void MAJ_T_Souf2_Partie_II()
        {
            m_T_souf2 = m_T_souf_melange + m_Pel * m_Pvent_souf / (m_Ca * m_Qm_souf_cond);
        }

        /// <summary>
        /// Debit_Constant keeps full rate and solves for the outlet temperature that meets demand
        /// plus P_ZN; heating takes precedence. Worked example: interior 20, demand 3000, P_ZN
        /// -1000, W 0.008, specific flow 1.5 give 20 + 2000 / 1530.96, about 21.31.
        /// </summary>
        private void Calcul_T_souf_bouches_Debit_Constant()
        {
            m_Taux_Ch_Fr = 1f;
            if ((m_Qsys_ch_tot > 0) || (m_Is_Gen_report_Ch_h_1))
            {
                m_T_sou_bouches = T_air_int_moy + (m_Qsys_ch_tot + m_P_ZN) / ((m_Ca + m_Cpv * m_W_souf_mel) * m_Qm_souf_spec);
            }
            else if ((m_Qsys_fr_tot < 0) || (m_Is_Gen_report_Fr_h_1))
            {
                m_T_sou_bouches = T_air_int_moy + (m_Qsys_fr_tot + m_P_ZN) / ((m_Ca + m_Cpv * m_W_souf_mel) * m_Qm_souf_spec);
            }
        }

        /// <summary>
        /// Debit_Variable first tries the nominal temperature, computes the power it could deliver
        /// and runs at demand/capacity capped at 1. Only when that share reaches 1 (or with
        /// carry-over or zero capacity) is the temperature recomputed from demand, as in constant
        /// flow.
        /// </summary>
        private void Calcul_T_souf_bouches_Debit_Variable()
        {
            if ((m_Qsys_ch_tot > 0) || (m_Is_Gen_report_Ch_h_1))
            {
                m_T_sou_bouches = pData.T_sou_nom_chaud;
                m_P_sys_Ch_Fr_Max = Math.Max(0, (m_Ca + m_Cpv * m_W_souf_mel) * m_Qm_souf_spec * (m_T_sou_bouches - T_air_int_moy) - m_P_ZN);
                if ((m_P_sys_Ch_Fr_Max == 0) || m_Is_Gen_report_Ch_h_1)
                {
                    m_Taux_Ch_Fr = 1;
                }
                else { m_Taux_Ch_Fr = Math.Min(1, m_Qsys_ch_tot / m_P_sys_Ch_Fr_Max); }

                if (m_Taux_Ch_Fr == 1)
                {
                    m_T_sou_bouches = T_air_int_moy + (m_Qsys_ch_tot + m_P_ZN) / ((m_Ca + m_Cpv * m_W_souf_mel) * m_Qm_souf_spec);
                }

            }
            else if ((m_Qsys_fr_tot < 0) || (m_Is_Gen_report_Fr_h_1))
            {
                double A_souf_fuites, H_souf, Theta_Int_m;
                double Temp_mel_bouches = 0;
                double R_grille = 0.02;
                foreach (var item in m_Ventil_Specifique_Soufflage_Collection)
                {
                    A_souf_fuites = (1 - item.Ratfuitevc) * item.A_cond_souf;
                    H_souf = A_souf_fuites / (item.R_souf + R_grille);
                    Theta_Int_m = (1 - m_b) * item.Temp_Int + m_b * Theta_ext.Valeur;
                    // Cooling branch: the outlet temperature is the mass-weighted average over
                    // terminals of the duct-cooled T_souf2, then capped at T_sou_nom_froid.
                    Temp_mel_bouches += item.Qv_souf_cond * item.Rho_Souff / m_Qm_souf_cond * (m_T_souf2 - ((m_T_souf2 - Theta_Int_m) * (1 - Math.Exp(-H_souf / (m_Ca * m_Qm_souf_cond)))));
                }
                m_T_sou_bouches = Math.Min(Temp_mel_bouches, pData.T_sou_nom_froid);
                m_P_sys_Ch_Fr_Max = Math.Min(0, (m_Ca + m_Cpv * m_W_souf_mel) * m_Qm_souf_spec * (m_T_sou_bouches - T_air_int_moy) - m_P_ZN);
                if ((m_P_sys_Ch_Fr_Max == 0) || m_Is_Gen_report_Fr_h_1)
                {
                    m_Taux_Ch_Fr = 1;
                }
                else { m_Taux_Ch_Fr = Math.Min(1, m_Qsys_fr_tot / m_P_sys_Ch_Fr_Max); }
                if (m_Taux_Ch_Fr == 1)
                {
                    m_T_sou_bouches = T_air_int_moy + (m_Qsys_fr_tot + m_P_ZN) / ((m_Ca + m_Cpv * m_W_souf_mel) * m_Qm_souf_spec);
                }
            }
        }

        /// <summary>
        /// Inverts the duct exchange: outlet = T_unit * e + Theta_Int_m * (1 - e), so T_unit =
        /// (outlet - Theta_Int_m * (1 - e)) / e. The required unit temperature is then
        /// mass-averaged. With H_souf = 0, e = 1 and the unit temperature equals the outlet target.
        /// </summary>
        private void MAJ_T_Air_Souffle_Partie_II()
        {
            Calcul_T_souf_bouches();
            double A_souf_fuites, H_souf, Theta_Int_m, Qm_som;
            double Temp_E_mel_bouches = 0;
            double R_grille = 0.02;
            //nouvelel méthode NF XP BGuide UT page 31-32
            foreach (var item in m_Ventil_Specifique_Soufflage_Collection)
            {
                A_souf_fuites = (1 - item.Ratfuitevc) * item.A_cond_souf;
                H_souf = A_souf_fuites / (item.R_souf + R_grille);
                Theta_Int_m = (1 - m_b) * item.Temp_Int + m_b * Theta_ext.Valeur;
                Qm_som = item.Rho_Souff * item.Qv_souf_cond;
                Temp_E_mel_bouches += Qm_som * (m_T_sou_bouches - Theta_Int_m * (1.0f - Math.Exp(-H_souf / (m_Ca * Qm_som)))) / Math.Exp(-H_souf / (m_Ca * Qm_som));
            }
            m_T_air_souffle = Temp_E_mel_bouches / m_Qm_souf_cond;
        }

        private void MAJ_Donnees_Chauffage_refroidissement_Partie_II()
        {
            double Qm_souf_ZN;
            m_T_souf_Ch_Fr = m_T_air_souffle;
            if (m_Qsys_ch_tot > 0)
            {
                // Coil power is the share times the capacity rate times the rise above T_souf2,
                // clipped at zero so heating never turns negative.
                m_Qsys_ch_tot = m_Taux_Ch_Fr * (m_Ca + m_Cpv * m_W_souf_mel) * m_Qm_souf_cond * (m_T_souf_Ch_Fr - m_T_souf2);
                m_Qsys_ch_tot = Math.Max(0, m_Qsys_ch_tot);
                m_W_souf_Ch_Fr = m_W_souf_mel;
            }
            else if (m_Qsys_fr_tot < 0)
            {
                m_Qsys_fr_tot = m_Taux_Ch_Fr * (m_Ca + m_Cpv * m_W_souf_mel) * m_Qm_souf_cond * (m_T_souf_Ch_Fr - m_T_souf2);
                m_Qsys_fr_tot = Math.Min(0, m_Qsys_fr_tot);
                if (m_Qsys_fr_tot < 0)
                {
                    // Coil surface temperature: the cooling drop divided by 0.8, floored at 9.
                    // Worked example: T_souf2 24 and target 14 give 24 - 12.5 = 11.5.
                    m_T_batt = Math.Max(9, m_T_souf2 + (m_T_souf_Ch_Fr - m_T_souf2) / 0.8);
                    m_W_sat = 0.001 * Math.Exp(18.8161 - (4110.34 / (m_T_batt + 235.0)));
                    // Dehumidification happens only when the mix humidity exceeds the saturation
                    // value at the coil temperature. The latent power from m_L makes the cooling
                    // total more negative.
                    m_Delta_W = Math.Min(m_W_sat - m_W_souf_mel, 0) * 0.8;
                    m_W_souf_Ch_Fr = m_W_souf_mel + m_Delta_W;
                    m_Qsys_lat_fr = m_Taux_Ch_Fr * m_Qm_souf_cond * m_L * m_Delta_W;
                    m_Qsys_fr_tot += m_Qsys_lat_fr;
                }
                else
                {
                    m_W_souf_Ch_Fr = m_W_souf_mel;
                }
            }
            else
            {
                m_W_souf_Ch_Fr = m_W_souf_mel;
            }
            m_W_air_souffle = m_W_souf_Ch_Fr;
            // Terminals get the humidity after the coil and a share of the coil power proportional
            // to their mass flow.
            foreach (var item in m_Ventil_Specifique_Soufflage_Collection)
            {
                item.Temp_Souff = m_T_souf2;
                item.W_Souff = m_W_air_souffle;
                item.Calcul_Massique_Specifique();
                Qm_souf_ZN = item.Rho_Souff * item.Qv_souf_cond;
                item.Qsys_ch = m_Qsys_ch_tot * Qm_souf_ZN / m_Qm_souf_cond;
                item.Qsys_fr = m_Qsys_fr_tot * Qm_souf_ZN / m_Qm_souf_cond;
            }
        }

        private void MAJ_Conso_Bouches_Partie_II()
        {
            m_Conso_vent = m_Taux_Ch_Fr * (m_Pvent_rep + m_Pvent_souf) + (1 - m_Taux_Ch_Fr) * m_Conso_vent + m_Conso_ech;
            foreach (var item in m_Ventil_Specifique_Soufflage_Collection)
            {
                item.C_vent_Qv = m_Conso_vent * item.Rho_Souff * item.Qv_souf / m_Qm_souf_spec;
            }
        }

        #endregion TRAITEMENT DE L AIR

        #region Outputs

        /// <summary>
        /// 1 only when every extract terminal permits cooling, including when the list is empty. It
        /// feeds the night-cooling season choice.
        /// </summary>
        public int Aut_Fr_pro
        {
            get
            {
                foreach (var item in m_Ventil_Specifique_Repris_Collection)
                {
                    if (item.Aut_Fr_Int_pro == false)
                    {
                        return 0;
                    }
                }
                return 1;
            }
        }

        /// <summary>
        /// Warmest Theta_op_h_1 among extract terminals. Seeding with element 0 requires a
        /// non-empty list. Theta_op_desact below is the coolest.
        /// </summary>
        public double Theta_op_act
        {
            get
            {
                double val = m_Ventil_Specifique_Repris_Collection[0].Theta_op_h_1;
                foreach (var item in m_Ventil_Specifique_Repris_Collection)
                {
                    val = Math.Max(item.Theta_op_h_1, val);
                }
                return val;
            }
        }

        public double Theta_op_desact
        {
            get
            {
                double val = m_Ventil_Specifique_Repris_Collection[0].Theta_op_h_1;
                foreach (var item in m_Ventil_Specifique_Repris_Collection)
                {
                    val = Math.Min(item.Theta_op_h_1, val);
                }
                return val;
            }
        }

        public double C_Vent
        {
            get { return m_Conso_vent; }
        }

        public int Id_Et
        {
            get { return pData.Id_Et; }
        }

        public double T_Extrait
        {
            get { return m_T_air_extrait; }
        }

        public double Qm_Air_Extrait
        {
            get { return m_Qm_air_extrait; }
        }

        /// <summary>
        /// 1 as soon as any extract terminal allows heating, unlike Aut_Fr_pro, which needs all of
        /// them. Aut_Fr below follows the same any-terminal rule.
        /// </summary>
        public int Aut_Ch
        {
            get
            {
                foreach (var item in Ventil_Specifique_Repris_Collection)
                {
                    if (item.Aut_Ch_Int != 0)
                    {
                        return 1;
                    }
                }
                return 0;
            }            
        }

        public int Aut_Fr
        {
            get
            {
                foreach (var item in Ventil_Specifique_Repris_Collection)
                {
                    if (item.Aut_Fr_Int != 0)
                    {
                        return 1;
                    }
                }
                return 0;
            }
        }

        /// <summary>
        /// Extract-mass-weighted interior temperature. Each flow is clamped to at most -1e-6, so no
        /// weight is zero and the signs cancel. Worked example: 20 at -1 and 24 at -3 with equal
        /// densities give 23. An empty list gives NaN.
        /// </summary>
        public double T_air_int_moy
        {
            get {
                double A_tot = 0;
                double Qm_tot = 0;
                foreach (var item in m_Ventil_Specifique_Repris_Collection)
                {
                    A_tot += item.Temp_Int * item.Rho_Int * Math.Min(-Math.Pow(10, -6), item.Qv_rep_cond);
                    Qm_tot += item.Rho_Int * Math.Min(-Math.Pow(10, -6), item.Qv_rep_cond);

                }
                return A_tot / Qm_tot;

            }
        }

        /// <summary>
        /// The only heating energy the unit reports is the Antigel preheat. The cooling, humidifier
        /// and Prechaud totals are constant zeros.
        /// </summary>
        public double Q_Chaud
        {
            get { return (m_Conso_ag); }
        }

        public double Q_Froid
        {
            get { return 0; }
        }

        public double Q_Chaud_Antigel
        {
            get { return m_Conso_ag; }
        }

        public double Q_Chaud_Humidificateur
        {
            get { return 0; }
        }

        public double Q_Chaud_Prechaud
        {
            get { return 0; }
        }

        #endregion
        #region METHODES

        #region IMoteur_Object_Base
        public void Init_OnNewHour(object sender, EventArgs e)
        {}
        #endregion
        public void Run()
        {
            Calcul_Debits_Massiques_Souf_Partie_I();
            Calcul_Donnees_AN();
            Calcul_Debits_Massiques_Repris_Partie_I();
            Calcul_Qm_Air_Rejete();
            Calcul_Puissances_Conso_vent_Partie_I();
            Calcul_T_et_W_repris();
            Calcul_Donnees_Echangeur_et_Antigel();
            Calcul_Donnees_Boite_de_Melange();
            Calcul_T_Air_Rejete();
            Calcul_T_Souf2();
            Calcul_Conso_Bouches();
            Calcul_T_Air_Souffle();
        }

        /// <summary>
        /// Per-step preparation. It must run before Run, because night cooling decides which flows
        /// the terminals compute and which flows the supply and extract passes read.
        /// </summary>
        public void Init()
        {
            m_Irelance = m_Ventil_Specifique_Repris_Collection[0].Irelance;
            Calcul_Rafnoc();
            foreach (var item in m_Ventil_Specifique_Repris_Collection)
            {
                item.Calcul_Debits_Volumiques();
                item.Calcul_Massique_Specifique();
            }

            foreach (var item in m_Ventil_Specifique_Soufflage_Collection)
            {
                item.Calcul_Debits_Volumiques();
                item.Calcul_Massique_Specifique();
            }           

        }

        public void Calcul_Debits_PartieII()
        {
            Calcul_Qsys_Ch_Fr();
            if ((Aut_Ch == 1) && (m_Is_Gen_report_Ch_h_1 || (m_Qsys_ch_tot > 0)) || (Aut_Fr == 1 && (m_Is_Gen_report_Fr_h_1 || (m_Qsys_fr_tot < 0))))
            {
                Calcul_P_ZN();
                MAJ_Debits_Massiques_Souf_Partie_II();
                Calcul_Donnees_AN();
                MAJ_Debits_Massiques_Repris_Partie_II();
                MAJ_Qm_Air_Rejete();
                MAJ_Puissances_Conso_vent_Partie_II();
                Calcul_T_et_W_repris();
                Calcul_Donnees_Echangeur_et_Antigel();
                Calcul_Donnees_Boite_de_Melange();
                MAJ_T_Air_Rejete();
                MAJ_T_Souf2_Partie_II();
                MAJ_T_Air_Souffle_Partie_II();
                MAJ_Donnees_Chauffage_refroidissement_Partie_II();
                MAJ_Conso_Bouches_Partie_II();
            }
        }

        /// <summary>
        /// Méthode d'initialisation des données du Moteur 
        /// </summary>
        public void Initialise()
        {
            // Must be called once before the first Init or Run, since the delegates bound in
            // Convert_Data are otherwise null.
            Convert_Data();                   
        }

        /// <summary>
        /// Méthode d'échange et de consolidation des données de sorties avant le prochain pas de temps
        /// </summary>
        /// <param name="sender">L'objet à l'origine de l'événement</param>
        /// <param name="e">Une instance de la classe EventArgs contenant l'index du pas de temps de la simulation</param>
        public void Termine(object sender, EventArgs e)
        {
        }

        #endregion

        /// <summary>
        /// m_Pel is the share of fan power that heats the air stream, used for both m_T_extr2 and
        /// m_T_souf2. m_Cpv times humidity is added to m_Ca in every humid capacity term.
        /// </summary>
        private static double m_Pel = 0.8;
        private static double m_Cpv = 1830;
        private static double m_Cpe = 4180;
    }
}
