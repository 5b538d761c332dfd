/*
 * Computes, step by step, the fan consumption, the extract and supply air temperatures and the
 * per-terminal heat terms for a ventilation unit that moves heat from extract air to fresh air
 * with an efficiency epsilon. The unit serves two lists of terminals, one for supply and one for
 * extract, in heating or cooling, either by extra airflow or by recycling indoor air. Initialise
 * runs Convert_Data once, which turns the pData inputs and the terminal base flows into mode
 * flows, leak flows, efficiencies and starting densities held in fields. Each
 * Calcul_Debits_PartieII call sums the terminals' heating and cooling needs and picks a cooling,
 * heating or idle path. Each path sets the fan powers, then the extract temperatures, then the
 * supply temperatures, and writes the results back onto the terminals. Densities from one call are
 * kept in the _h_1 fields for the next call, so successive calls depend on each other.
 */
using RT2012.Extensions;
using RT2012.Extensions.EspaceTampon;
using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Linq;
using LorreNex;

namespace BRAROTO_VMCDF_2Fonctions
{
    /// <summary>
    /// MEF exports the class under the IMoteur_Ventilation_Mecanique_Extension contract, with a
    /// DataType metadata entry naming LorreNex.LorreNex_Data so a container can match it to that
    /// data type; pData later casts Data to the same type.
    /// </summary>
    [Export(typeof(IMoteur_Ventilation_Mecanique_Extension))]
    [ExportMetadata("DataType", "LorreNex.LorreNex_Data")]
    public class BRAROTO_VMCDF_2Fonctions : Moteur_Object_Base, IMoteur_Ventilation_Mecanique_Extension, IMoteur_Ventilation_Mecanique_Multi_Fonctions, IMoteur_Element_Systeme_Connecte_Espace_Tampon
    {        
        #region Déclaration des constantes
        /// <summary>
        /// Constant in every heat balance below: each temperature change is a power divided by m_Ca
        /// times a mass flow, so m_Ca*Qm converts a power into a temperature rise of the stream.
        /// </summary>
        private const double m_Ca = 1006;
        /// <summary>
        /// Static rather than const, but nothing in this class writes it; it scales fan power into
        /// the temperature rise of the extract and supply streams.
        /// </summary>
        private static double m_Pel = 0.80;
        private const double m_Theta_ref = 20;
        /// <summary>
        /// Starting value for the supply and recycle densities and their previous-step copies, set
        /// at the end of Convert_Data; 351.6 / (273 + 20) also gives 1.2, so it matches the density
        /// formula used later at 20 degrees.
        /// </summary>
        private const double m_Rho_ref = 1.2;
        private const double m_Epsilon_util_max = 0.5;
        /// <summary>
        /// Raised to the power 0.667 in both recycle leak formulas; 80^0.667 is about 18.6.
        /// </summary>
        private const double m_dP = 80;
        private const double m_BP = 0.2;
        /// <summary>
        /// Multiplies mass flow times humidity drop in Calcul_Deshumidification_FR to give the
        /// correction added to each terminal's Qsys_fr.
        /// </summary>
        private const double m_L= 2.501E06;
        #endregion

        #region Déclaration des variables

        #region Collections
        /// <summary>
        /// Entries are added through the getter and must be in place before Initialise, because
        /// Convert_Data sums their base flows and writes the per-terminal mode flows onto them.
        /// </summary>
        private List<IMoteur_Ventil_Specifique_Repris> m_Ventil_Specifique_Repris_Collection;
        public List<IMoteur_Ventil_Specifique_Repris> Ventil_Specifique_Repris_Collection
        {
            get { return m_Ventil_Specifique_Repris_Collection; }
        }

        /// <summary>
        /// Supply terminals; besides Convert_Data, every supply step rewrites their flow,
        /// temperature, density and heat terms in place.
        /// </summary>
        private List<IMoteur_Ventil_Specifique_Souffle> m_Ventil_Specifique_Soufflage_Collection;
        public List<IMoteur_Ventil_Specifique_Souffle> Ventil_Specifique_Soufflage_Collection
        {
            get { return m_Ventil_Specifique_Soufflage_Collection; }
        }
        #endregion

        /// <summary>
        /// Weight of outdoor temperature in the wall-side temperature Tair_mur = (1 - b)*Temp_Int +
        /// b*Theta_ext used in every conduit exchange; the default 1 puts the wall fully at outdoor
        /// temperature, and 0 puts it at the terminal's indoor temperature.
        /// </summary>
        private double m_b = 1;
        public double B2nd
        {
            get { return m_b; }
            set { m_b = value; }
        }

        private int[] m_Ivent;
        public int[] Ivent
        {
            get { return m_Ivent; }
            set { m_Ivent = value; }
        }

        #region Initialisées en Init
        // Données mode CH
        private double m_Qv_modeCH_rep;

        /// <summary>
        /// Heating-mode supply total including each terminal's leak times Ratfuitevc; the _cond
        /// variants add the whole leak and are the flows used for conduction along the conduit.
        /// </summary>
        private double m_Qv_modeCH_souf;

        private double m_Qv_modeCH_rep_cond;

        private double m_Qv_modeCH_souf_cond;

        /// <summary>
        /// Set only in the recycle branch: recycled conduction flow plus 3600 times the terminals'
        /// base flows, before leak shares are added.
        /// </summary>
        private double m_Qsouf_modeCH_dep;

        /// <summary>
        /// Heating efficiency after the certificate rules in Convert_Data; it multiplies (T_extr2 -
        /// T_AN) in both the extract and the supply temperatures.
        /// </summary>
        private double m_Epsilon_CH;

        // Données mode FR

        private double m_Qv_modeFR_rep;

        private double m_Qv_modeFR_souf;

        private double m_Qv_modeFR_rep_cond;

        private double m_Qv_modeFR_souf_cond;

        private double m_Qsouf_modeFR_dep;

        /// <summary>
        /// Keeps its previous value, zero on first use, when FR is not recycling and the function
        /// is not Chauffage_Refroidissement.
        /// </summary>
        private double m_Epsilon_FR;

        /// <summary>
        /// Recycle-circuit leak in heating; m_Qv_recycle_CH adds only its Rat_vc_recyclage share,
        /// m_Qv_recycle_CH_cond adds all of it.
        /// </summary>
        private double m_Qv_recycle_CH_fuites;

        private double m_Qv_recycle_CH;

        private double m_Qv_recycle_CH_cond;

        private double m_Qv_recycle_FR_fuites;

        private double m_Qv_recycle_FR;

        private double m_Qv_recycle_FR_cond;

        /// <summary>
        /// Chosen from the recycle tightness class; any class other than A, B or C takes the
        /// largest coefficient.
        /// </summary>
        private double m_Kres_recyclage;

        #endregion


        #region Modifiées dans CalculPartieII
        /// <summary>
        /// Working values rewritten by whichever Calcul_Debits_PartieII path runs; fields a path
        /// does not touch keep their earlier values, so getters such as T_Extrait can report an
        /// older step.
        /// </summary>
        private double m_Pvent_rep;
        private double m_Pvent_souf;
        /// <summary>
        /// Extract chain: T_extr1 after conduit exchange, T_extr2 after fan heating, T_extr3 after
        /// the exchanger; T_souf1 and T_souf2 are the matching supply steps.
        /// </summary>
        private double m_T_extr1;
        private double m_T_extr2;
        private double m_T_extr3;
        private double m_T_AN;
        private double m_T_souf1;
        private double m_T_souf2;
        private double m_T_air_souffle;
        private double m_W_air_souffle;
        private double m_Rho_air_souffle;
        /// <summary>
        /// Previous-step densities, copied from the current ones at the end of each
        /// Calcul_Debits_PartieII call and read by the next call's fan-heating and recycle-conduit
        /// terms.
        /// </summary>
        private double m_Rho_air_souffle_h_1;
        private double m_T_air_recyclage;
        private double m_W_i_moy_recyclage;
        private double m_Rho_air_recyclage;
        private double m_Rho_air_recyclage_h_1;
        private double m_T_souf_melange;
        private double m_H_cond_recyclage;
        private double m_Delta_W;
        private double m_W_sat;
        private double m_Qsys_lat_fr;
        private double m_T_evap_eq;
        private double m_C_vent;
        private double m_Qm_sou_cond;
        private double m_Qm_rep_cond;
        private double m_T_air_extrait;
        private double m_Qm_air_extrait;
        #endregion

        #endregion

        /// <summary>
        /// Outdoor climate values read through Valeur during each calculation; Theta_ext also sets
        /// T_AN and enters every wall-side temperature.
        /// </summary>
        [RT_SortieClimat(RT_Types_SortiesClimat.Temperature)]
        public ISortieMoteur<double> Theta_ext { get; set; }
        [RT_SortieClimat(RT_Types_SortiesClimat.Masse_volumique)]
        public ISortieMoteur<double> Rho_ext { get; set; }
        [RT_SortieClimat(RT_Types_SortiesClimat.Humidite_Specifique)]
        public ISortieMoteur<double> W_ext { get; set; }

        /// <summary>
        /// The as-cast yields null when Data is another type, so every member that reads pData
        /// would then throw NullReferenceException.
        /// </summary>
        private LorreNex_Data pData { get { return Data as LorreNex_Data; } }

        /// <summary>
        /// Creates empty terminal lists so the getters never return null.
        /// </summary>
        public BRAROTO_VMCDF_2Fonctions()
            : base()
        {
            m_Ventil_Specifique_Repris_Collection = new List<IMoteur_Ventil_Specifique_Repris>();
            m_Ventil_Specifique_Soufflage_Collection = new List<IMoteur_Ventil_Specifique_Souffle>();
        }

        ~BRAROTO_VMCDF_2Fonctions()
        {
        }

        #region Private Methods

        /// <summary>
        /// Called from Initialise. It turns user inputs into mode flows, leak flows, efficiencies
        /// and starting densities. Terminal flows are scaled by 3600 before they are compared with
        /// or added to the pData flows. Results go both into fields and onto the terminals. If the
        /// base flows sum to zero, the proportional shares and the log ratio below divide by zero,
        /// which doubles turn into NaN or infinity rather than an exception.
        /// </summary>
        private void Convert_Data()
        {
            // m_Id and m_Name are not declared in this class, so they come from
            // Moteur_Object_Base.
            this.m_Id = pData.Index;
            this.m_Name = pData.Name;

            // Calcul sommes des débits de base des ventilateurs spécifiques
            double lsouf_vc = 0;
            // Sum of the supply terminals' Qv_souf_dep_occ; it is the minimum for the entered
            // supply flow and the denominator of each terminal's share.
            foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
            { lsouf_vc = lsouf_vc + v.Qv_souf_dep_occ; }

            double lrep_vc = 0;
            foreach (var v in m_Ventil_Specifique_Repris_Collection)
            { lrep_vc = lrep_vc + v.Qv_rep_dep_occ; }

            // Gestion des modes
            if (pData.Id_mode_CH == E_Type_Mode_Boost.Pas_de_recyclage_air)
            {
                // Entered flows below the combined base flow are rejected: with a base sum of 0.1,
                // anything under 360 throws, and the exception leaves Initialise unfinished.
                if (pData.Qrep_modeCH_dep_saisi < 3600 * lrep_vc) { throw new Exception("Le débit volumique d’air repris en mode de chauffage doit être supérieur ou égal au débit volumique en mode ventilation seule"); }
                if (pData.Qsouf_modeCH_dep_saisi < 3600 * lsouf_vc) { throw new Exception("Le débit volumique d’air soufflé en mode de chauffage doit être supérieur ou égal au débit volumique en mode ventilation seule"); }

                // Totals start from the entered flow; the plain total adds each leak times
                // Ratfuitevc, while the _cond total adds the whole leak.
                m_Qv_modeCH_rep = pData.Qrep_modeCH_dep_saisi;
                m_Qv_modeCH_rep_cond = pData.Qrep_modeCH_dep_saisi;
                foreach (var v in m_Ventil_Specifique_Repris_Collection)
                {
                    m_Qv_modeCH_rep = m_Qv_modeCH_rep + 3600 * v.Qv_rep_fuites * v.Ratfuitevc;
                    m_Qv_modeCH_rep_cond = m_Qv_modeCH_rep_cond + 3600 * v.Qv_rep_fuites;
                }

                m_Qv_modeCH_souf = pData.Qsouf_modeCH_dep_saisi;
                m_Qv_modeCH_souf_cond = pData.Qsouf_modeCH_dep_saisi;
                foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
                {
                    m_Qv_modeCH_souf = m_Qv_modeCH_souf + 3600 * v.Qv_souf_fuites * v.Ratfuitevc;
                    m_Qv_modeCH_souf_cond = m_Qv_modeCH_souf_cond + 3600 * v.Qv_souf_fuites;
                }

                //Calcul débits local en mode chauffage
                //Calcul proportionnel au débits locaux de base, corrigé par les fuites locales
                foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
                {
                    // Each supply terminal gets the entered flow in proportion to its base flow,
                    // plus its Ratfuitevc leak share; the _cond value adds the remaining leak.
                    // Example: entered 360, two terminals of base 0.05, leak 0.001, Ratfuitevc
                    // 0.5: share 180, Qv_modeCH_souf 181.8, Qv_modeCH_souf_cond 183.6.
                    v.Qv_modeCH_souf = pData.Qsouf_modeCH_dep_saisi * (v.Qv_souf_dep_occ / lsouf_vc) + 3600 * v.Qv_souf_fuites * v.Ratfuitevc;
                    v.Qv_modeCH_souf_cond = v.Qv_modeCH_souf + 3600 * v.Qv_souf_fuites * (1 - v.Ratfuitevc);
                }

                foreach (var v in m_Ventil_Specifique_Repris_Collection)
                {
                    // Extract terminals take the same share but subtract the leaks, so the same
                    // numbers give 178.2 and 176.4.
                    v.Qv_modeCH_rep = pData.Qrep_modeCH_dep_saisi * (v.Qv_rep_dep_occ / lrep_vc) - 3600 * v.Qv_rep_fuites * v.Ratfuitevc;
                    v.Qv_modeCH_rep_cond = v.Qv_modeCH_rep - 3600 * v.Qv_rep_fuites * (1 - v.Ratfuitevc);
                }
            }

            else if (pData.Id_mode_CH == E_Type_Mode_Boost.Recyclage_air_interieur)
            {
                // Calcul des fuites vers extérieur
                if (pData.Classe_Etancheite_Recyclage == E_Classe_Etancheite.Classe_A)
                { m_Kres_recyclage = 0.000027; }
                else if (pData.Classe_Etancheite_Recyclage == E_Classe_Etancheite.Classe_B)
                { m_Kres_recyclage = 0.000009; }
                else if (pData.Classe_Etancheite_Recyclage == E_Classe_Etancheite.Classe_C)
                { m_Kres_recyclage = 0.000003; }
                else
                { m_Kres_recyclage = 0.0000675; }                

                // Leak equals 3600 times 2 % of the recycled flow times 80^0.667 times Kres.
                // Example: Qrecycle_CH 1000 with class B (0.000009) gives 3600 * 20 * 18.6 *
                // 0.000009, about 12.05.
                m_Qv_recycle_CH_fuites = 3600 * (0.02 * pData.Qrecycle_CH) * Math.Pow(m_dP, 0.667) * m_Kres_recyclage;

                // Application du paramètre fuites
                m_Qv_recycle_CH = pData.Qrecycle_CH + pData.Rat_vc_recyclage * m_Qv_recycle_CH_fuites;
                m_Qv_recycle_CH_cond = pData.Qrecycle_CH + m_Qv_recycle_CH_fuites; // Calcul pour conduction

                // Calcul du débit total souffler 
                m_Qsouf_modeCH_dep = m_Qv_recycle_CH_cond;
                // In this branch the supply total is built from the recycle conduction flow plus
                // the base flows; no minimum check is made, and the extract totals are not set
                // here.
                foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
                { m_Qsouf_modeCH_dep = m_Qsouf_modeCH_dep + 3600 * v.Qv_souf_dep_occ; }


                // Calcul débit soufflé total
                m_Qv_modeCH_souf = m_Qsouf_modeCH_dep;
                // Ratfuitevc leak shares go into m_Qv_modeCH_souf, and the remainder is added on
                // top for the _cond total, so _cond carries each terminal's whole leak.
                foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
                { m_Qv_modeCH_souf = m_Qv_modeCH_souf + 3600 * v.Qv_souf_fuites * v.Ratfuitevc; }

                m_Qv_modeCH_souf_cond = m_Qv_modeCH_souf;
                foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
                { m_Qv_modeCH_souf_cond = m_Qv_modeCH_souf_cond + 3600 * v.Qv_souf_fuites * (1 - v.Ratfuitevc); }

                //Calcul débits local en mode chauffage
                //Calcul proportionnel au débits locaux de base, corrigé par les fuites locales
                foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
                {
                    // Terminal shares come from the recycle-inclusive total m_Qsouf_modeCH_dep
                    // instead of an entered value.
                    v.Qv_modeCH_souf = m_Qsouf_modeCH_dep * (v.Qv_souf_dep_occ / lsouf_vc) + 3600 * v.Qv_souf_fuites * v.Ratfuitevc;
                    v.Qv_modeCH_souf_cond = v.Qv_modeCH_souf + 3600 * v.Qv_souf_fuites * (1 - v.Ratfuitevc);
                }
            }

            // Mode FR
            if (pData.Id_fonction == E_Type_Fonct.Chauffage_Refroidissement)
            {

                // FR flows are computed only when the function is Chauffage_Refroidissement;
                // otherwise they keep their earlier values, which are zero after the first
                // Initialise.
                if (pData.Id_mode_FR == E_Type_Mode_Boost.Pas_de_recyclage_air)
                {
                    // Same minimum check as in heating, against the FR entered flows.
                    if (pData.Qrep_modeFR_dep_saisi < 3600 * lrep_vc) { throw new Exception("Le débit volumique d’air repris en mode de Refroidissement doit être supérieur ou égal au débit volumique en mode ventilation seule"); }
                    if (pData.Qsouf_modeFR_dep_saisi < 3600 * lsouf_vc) { throw new Exception("Le débit volumique d’air soufflé en mode de Refroidissement doit être supérieur ou égal au débit volumique en mode ventilation seule"); }

                    m_Qv_modeFR_rep = pData.Qrep_modeFR_dep_saisi;
                    m_Qv_modeFR_rep_cond = pData.Qrep_modeFR_dep_saisi;
                    foreach (var v in m_Ventil_Specifique_Repris_Collection)
                    {
                        m_Qv_modeFR_rep = m_Qv_modeFR_rep + 3600 * v.Qv_rep_fuites * v.Ratfuitevc;
                        m_Qv_modeFR_rep_cond = m_Qv_modeFR_rep_cond + 3600 * v.Qv_rep_fuites;
                    }

                    m_Qv_modeFR_souf = pData.Qsouf_modeFR_dep_saisi;
                    m_Qv_modeFR_souf_cond = pData.Qsouf_modeFR_dep_saisi;
                    foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
                    {
                        m_Qv_modeFR_souf = m_Qv_modeFR_souf + 3600 * v.Qv_souf_fuites * v.Ratfuitevc;
                        m_Qv_modeFR_souf_cond = m_Qv_modeFR_souf_cond + 3600 * v.Qv_souf_fuites;
                    }

                    //Calcul débits local en mode chauffage
                    //Calcul proportionnel au débits locaux de base, corrigé par les fuites locales
                    foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
                    {
                        v.Qv_modeFR_souf = pData.Qsouf_modeFR_dep_saisi * (v.Qv_souf_dep_occ / lsouf_vc) + 3600 * v.Qv_souf_fuites * v.Ratfuitevc;
                        v.Qv_modeFR_souf_cond = v.Qv_modeFR_souf + 3600 * v.Qv_souf_fuites * (1 - v.Ratfuitevc);
                    }

                    foreach (var v in m_Ventil_Specifique_Repris_Collection)
                    {
                        v.Qv_modeFR_rep = pData.Qrep_modeFR_dep_saisi * (v.Qv_rep_dep_occ / lrep_vc) - 3600 * v.Qv_rep_fuites * v.Ratfuitevc;
                        v.Qv_modeFR_rep_cond = v.Qv_modeFR_rep - 3600 * v.Qv_rep_fuites * (1 - v.Ratfuitevc);
                    }
                }

                else if (pData.Id_mode_FR == E_Type_Mode_Boost.Recyclage_air_interieur)
                {
                    // Calcul des fuites vers extérieur
                    if (pData.Classe_Etancheite_Recyclage == E_Classe_Etancheite.Classe_A)
                    { m_Kres_recyclage = 0.000027; }
                    else if (pData.Classe_Etancheite_Recyclage == E_Classe_Etancheite.Classe_B)
                    { m_Kres_recyclage = 0.000009; }
                    else if (pData.Classe_Etancheite_Recyclage == E_Classe_Etancheite.Classe_C)
                    { m_Kres_recyclage = 0.000003; }
                    else
                    { m_Kres_recyclage = 0.0000675; }                

                    // Same leak formula on Qrecycle_FR; m_Kres_recyclage is recomputed from the
                    // same class, so it holds the same value whichever mode set it.
                    m_Qv_recycle_FR_fuites = 3600 * (0.02 * pData.Qrecycle_FR) * Math.Pow(m_dP, 0.667) * m_Kres_recyclage;

                    // Application du paramètre fuites
                    m_Qv_recycle_FR = pData.Qrecycle_FR + pData.Rat_vc_recyclage * m_Qv_recycle_FR_fuites;
                    m_Qv_recycle_FR_cond = pData.Qrecycle_FR + m_Qv_recycle_FR_fuites; // Calcul pour conduction

                    // Calcul du débit total souffler 
                    m_Qsouf_modeFR_dep = m_Qv_recycle_FR_cond;
                    foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
                    { m_Qsouf_modeFR_dep = m_Qsouf_modeFR_dep + 3600 * v.Qv_souf_dep_occ; }

                    // Calcul débit soufflé total
                    m_Qv_modeFR_souf = m_Qsouf_modeFR_dep;
                    foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
                    { m_Qv_modeFR_souf = m_Qv_modeFR_souf + 3600 * v.Qv_souf_fuites * v.Ratfuitevc; }

                    m_Qv_modeFR_souf_cond = m_Qv_modeFR_souf;
                    foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
                    { m_Qv_modeFR_souf_cond = m_Qv_modeFR_souf_cond + 3600 * v.Qv_souf_fuites * (1 - v.Ratfuitevc); }

                    //Calcul débits local en mode chauffage
                    //Calcul proportionnel au débits locaux de base, corrigé par les fuites locales
                    foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
                    {
                        v.Qv_modeFR_souf = m_Qsouf_modeFR_dep * (v.Qv_souf_dep_occ / lsouf_vc) + 3600 * v.Qv_souf_fuites * v.Ratfuitevc;
                        v.Qv_modeFR_souf_cond = v.Qv_modeFR_souf + 3600 * v.Qv_souf_fuites * (1 - v.Ratfuitevc);
                    }
                }            
            }


            // Calcul conductance recyclage
            double lqv0 = 0.02 * Math.Max(pData.Qrecycle_FR, pData.Qrecycle_CH);
            // Conductance of the recycle conduit, used by both recycle supply steps and computed
            // even without recycling. Example: larger recycle flow 1000 gives 20, and Rrecyclage
            // 0.98 gives 20 / 1.0 = 20.
            m_H_cond_recyclage = lqv0 / (pData.Rrecyclage + 0.02);

            // Calcul efficacité
            if (pData.Id_mode_CH == E_Type_Mode_Boost.Recyclage_air_interieur)
            { // Forcede justif
                // In heating recycle mode the CH-specific certificate is ignored: MPCEE keeps
                // Epsilon, CoolPac takes 90 %, and anything else takes 80 % capped at 0.5, so 0.7
                // becomes min(0.56, 0.5) = 0.5.
                if (pData.Certificat_Efficacite_Echangeur == RT_Certificat_Efficacite_Echangeur.MPCEE) { m_Epsilon_CH = pData.Epsilon; }
                else if (pData.Certificat_Efficacite_Echangeur == RT_Certificat_Efficacite_Echangeur.CoolPac) { m_Epsilon_CH = pData.Epsilon * 0.90; }
                else { m_Epsilon_CH = Math.Min(pData.Epsilon * 0.8, 0.5); }
            }
            else
            { // Défaut justif
                // Without recycling, the CH certificate selects the entered value, 90 % of it, or
                // 80 % capped at 0.5; any other value falls through to the flow-dependent rule
                // below.
                if (pData.Certificat_Efficacite_Echangeur_Ch == E_Certificat_Efficacite_Echangeur.Efficacite_Echangeur_Certifiee) { m_Epsilon_CH = pData.Epsilon_CH_saisi; }
                else if (pData.Certificat_Efficacite_Echangeur_Ch == E_Certificat_Efficacite_Echangeur.Efficacite_Echangeur_Justifiee) { m_Epsilon_CH = pData.Epsilon_CH_saisi * 0.90; }
                else if (pData.Certificat_Efficacite_Echangeur_Ch == E_Certificat_Efficacite_Echangeur.Efficacite_Echangeur_Declaree) { m_Epsilon_CH = Math.Min(pData.Epsilon_CH_saisi * 0.8, 0.5); }
                else
                { // Efficacité thermodynamique
                    // Correction factor min(1, 1 - 0.4 ln(entered / base)): equal flows give ln 1
                    // = 0 and a factor of 1, and double flow gives 1 - 0.4*0.693 = 0.72. An
                    // entered flow below base would push the factor above 1, and it is capped at
                    // 1.
                    if (pData.Certificat_Efficacite_Echangeur == RT_Certificat_Efficacite_Echangeur.MPCEE) { m_Epsilon_CH = pData.Epsilon * Math.Min(1, 1 - 0.4 * Math.Log(pData.Qsouf_modeCH_dep_saisi / (3600 * lsouf_vc))); }
                    else if (pData.Certificat_Efficacite_Echangeur == RT_Certificat_Efficacite_Echangeur.CoolPac) { m_Epsilon_CH = pData.Epsilon * 0.90 * Math.Min(1, 1 - 0.4 * Math.Log(pData.Qsouf_modeCH_dep_saisi / (3600 * lsouf_vc))); }
                    else { m_Epsilon_CH = Math.Min(pData.Epsilon * 0.8, 0.5) * Math.Min(1, 1 - 0.4 * Math.Log(pData.Qsouf_modeCH_dep_saisi / (3600 * lsouf_vc))); }
                }
            }

            // FR follows the same rules; when FR is not recycling and the function is not
            // Chauffage_Refroidissement, m_Epsilon_FR is left as it was.
            if (pData.Id_mode_FR == E_Type_Mode_Boost.Recyclage_air_interieur)
            { // Forcede justif
                if (pData.Certificat_Efficacite_Echangeur == RT_Certificat_Efficacite_Echangeur.MPCEE) { m_Epsilon_FR = pData.Epsilon; }
                else if (pData.Certificat_Efficacite_Echangeur == RT_Certificat_Efficacite_Echangeur.CoolPac) { m_Epsilon_FR = pData.Epsilon * 0.90; }
                else { m_Epsilon_FR = Math.Min(pData.Epsilon * 0.8, 0.5); }
            }
            else if (pData.Id_fonction == E_Type_Fonct.Chauffage_Refroidissement)
            { // Défaut justif
                if (pData.Certificat_Efficacite_Echangeur_Fr == E_Certificat_Efficacite_Echangeur.Efficacite_Echangeur_Certifiee) { m_Epsilon_FR = pData.Epsilon_FR_saisi; }
                else if (pData.Certificat_Efficacite_Echangeur_Fr == E_Certificat_Efficacite_Echangeur.Efficacite_Echangeur_Justifiee) { m_Epsilon_FR = pData.Epsilon_FR_saisi * 0.90; }
                else if (pData.Certificat_Efficacite_Echangeur_Fr == E_Certificat_Efficacite_Echangeur.Efficacite_Echangeur_Declaree) { m_Epsilon_FR = Math.Min(pData.Epsilon_FR_saisi * 0.8, 0.5); }
                else
                { // Efficacité thermodynamique
                    // The ratio uses the FR entered supply flow.
                    if (pData.Certificat_Efficacite_Echangeur == RT_Certificat_Efficacite_Echangeur.MPCEE) { m_Epsilon_FR = pData.Epsilon * Math.Min(1, 1 - 0.4 * Math.Log(pData.Qsouf_modeFR_dep_saisi / (3600 * lsouf_vc))); }
                    else if (pData.Certificat_Efficacite_Echangeur == RT_Certificat_Efficacite_Echangeur.CoolPac) { m_Epsilon_FR = pData.Epsilon * 0.90 * Math.Min(1, 1 - 0.4 * Math.Log(pData.Qsouf_modeFR_dep_saisi / (3600 * lsouf_vc))); }
                    else { m_Epsilon_FR = Math.Min(pData.Epsilon * 0.8, 0.5) * Math.Min(1, 1 - 0.4 * Math.Log(pData.Qsouf_modeFR_dep_saisi / (3600 * lsouf_vc))); }
                }
            }

            // Initialisation des densités de l'air à 20°C
            m_Rho_air_souffle = m_Rho_ref;
            // Densities and their previous-step copies start at m_Rho_ref, so the first
            // Calcul_Debits_PartieII call has non-zero values to divide by.
            m_Rho_air_souffle_h_1 = m_Rho_ref;
            m_Rho_air_recyclage = m_Rho_ref;
            m_Rho_air_recyclage_h_1 = m_Rho_ref;
        }

        private void Calcul_Sans_Chauffage()
        {
            // No temperatures or terminal values are recomputed; only fan consumption drops to
            // zero, so T_Extrait and Qm_Air_Extrait keep their last values.
            m_C_vent = 0;            
        }

        /// <summary>
        /// Splits the supply and extract fan powers among the terminals by mass-flow share, using
        /// each terminal's Qm as it stands. Example: Pvent_souf 60 with Qm of 1 and 2 gives 20 and
        /// 40. A total of zero gives NaN or infinity for the terminals.
        /// </summary>
        private void Calcul_Conso_Bouches()
        {
            // Calcul consommation split soufflage

            // Calcul somme debit masse souffle
            double lqm_souf_totaux = 0;
            foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
            { lqm_souf_totaux = lqm_souf_totaux + v.Qm; }

            foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
            {
                v.C_vent_Qv = m_Pvent_souf * v.Qm / lqm_souf_totaux;
            }

            double lqm_rep_totaux = 0;
            foreach (var v in m_Ventil_Specifique_Repris_Collection)
            { lqm_rep_totaux = lqm_rep_totaux + v.Qm; }

            // Calcul consommation split repris
            foreach (var v in m_Ventil_Specifique_Repris_Collection)
            {
                v.C_vent_Qv = m_Pvent_rep * v.Qm / lqm_rep_totaux;
            }
        }

        /// <summary>
        /// The outdoor temperature enters the exchanger unchanged as the fresh-air temperature.
        /// </summary>
        private void Calcul_T_AN()
        {
            m_T_AN = Theta_ext.Valeur;
        }

        /// <summary>
        /// Order matters: fan powers first, then T_AN, then the extract step, because the supply
        /// step reads m_T_extr2; the power split comes last, after the supply terminals are
        /// refreshed.
        /// </summary>
        private void Calcul_Chauffage_Boost_Surdebit_air()
        {
            // Données mode CH
            Calcul_Conso_vent_CH();
            Calcul_T_AN();
            Calcul_T_extraction_CH_surdebit();
            Calcul_T_air_souffle_CH_surdebit();
            Calcul_Conso_Bouches();
        }

        /// <summary>
        /// Mixes each extract terminal's mode flow at the mean indoor temperature with its leak at
        /// the wall-side temperature and moves the mix toward the wall along the conduit. The
        /// results are then mass-averaged into T_extr1.
        /// </summary>
        private void Calcul_T_extraction_CH_surdebit()
        {

            double lh_cond_repris = 0.02;
            double lSoumu = 0;
            double lqm_rep_cond = 0;

            foreach (var v in m_Ventil_Specifique_Repris_Collection)
            { lqm_rep_cond = lqm_rep_cond + v.Rho_Int * v.Qv_modeCH_rep_cond; }
            // Volume per hour times density divided by 3600 gives the mass flow used in the fan
            // and conduit terms; without recycling it is also the extracted mass flow.
            m_Qm_rep_cond = lqm_rep_cond / 3600;
            m_Qm_air_extrait = m_Qm_rep_cond;


            foreach (var v in m_Ventil_Specifique_Repris_Collection)
            {
                // Only the non-Ratfuitevc share of the conduit area exchanges heat, and 0.02 is
                // added to the resistance before inverting.
                double A = (1 - v.Ratfuitevc) * v.A_cond_rep;
                double H = A / (v.R_rep + lh_cond_repris);
                double Tair_mur = (1 - m_b) * v.Temp_Int + m_b * Theta_ext.Valeur;
                double Qv_cond = v.Qv_modeCH_rep_cond;
                double Qv_modeCH = v.Qv_modeCH_rep;
                double Qv_fuite = Qv_cond - Qv_modeCH;
                // Leak flow is the gap between conduction and mode flows; with zero leak the mix
                // equals T_air_int_moy.
                double T_souf_conduit = (Qv_modeCH * T_air_int_moy + Qv_fuite * Tair_mur) / Qv_cond;
                // Exponential approach: H near zero leaves T_souf_conduit unchanged, and a large H
                // brings it to Tair_mur; the exponent divides by the unit's total mass flow
                // m_Qm_rep_cond.
                double lSou = T_souf_conduit - (T_souf_conduit - Tair_mur) * (1 - Math.Exp(-H / (m_Ca * m_Qm_rep_cond)));

                lSoumu = lSoumu + lSou * v.Rho_Int * Qv_cond;

            }
            m_T_extr1 = lSoumu / lqm_rep_cond;
            // Fan heating m_Pel * Pvent_rep / (m_Ca * Qm). Example: 0.8 * 60 / (1006 * 0.5) = 48 /
            // 503, about 0.095 added.
            m_T_extr2 = m_T_extr1 + m_Pel * m_Pvent_rep / (m_Ca * m_Qm_rep_cond);
            // T_extr3 loses epsilon*(1 - Ind_ByPass) of its gap to T_AN. Example: epsilon 0.5,
            // T_extr2 20, T_AN 0 give T_extr3 10 and T_souf1 10; with Ind_ByPass 1 both the
            // exchange and the drop vanish.
            m_T_extr3 = m_T_extr2 - m_Epsilon_CH * (1 - Ind_ByPass) * (m_T_extr2 - m_T_AN);

            m_T_air_extrait = m_T_extr3;
        }

        /// <summary>
        /// Supply side of the same exchange. Fresh air gains what the extract air lost, then fan
        /// heat, then each terminal's conduit exchange. The fan term reads the previous step's
        /// density, so it lags one call behind the density computed here.
        /// </summary>
        private void Calcul_T_air_souffle_CH_surdebit()
        {
            m_T_souf1 = m_T_AN + m_Epsilon_CH * (1 - Ind_ByPass) * (m_T_extr2 - m_T_AN);
            // Volume per hour needs the 3600 factor. Example: 3600*0.8*60 = 172800 over
            // 1006*1.2*360 = 434592 adds about 0.40.
            m_T_souf2 = m_T_souf1 + 3600 * m_Pel * m_Pvent_souf / (m_Ca * m_Rho_air_souffle_h_1 * m_Qv_modeCH_souf_cond);
            m_T_air_souffle = m_T_souf2;
            // Density from temperature: 351.6 / 293 = 1.2 at 20 degrees, and 351.6 / 303 is about
            // 1.16 at 30.
            m_Rho_air_souffle = 351.6 / (273 + m_T_air_souffle);
            // Without recycling, the supply humidity is the outdoor humidity.
            m_W_air_souffle = W_ext.Valeur;

            m_Qm_sou_cond = m_Rho_air_souffle * m_Qv_modeCH_souf_cond / 3600;

            double lh_cond_souffle = 0.02;

            foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
            {

                double A = (1 - v.Ratfuitevc) * v.A_cond_souf;
                double H = A / (v.R_souf + lh_cond_souffle);
                double Tair_mur = (1 - m_b) * v.Temp_Int + m_b * Theta_ext.Valeur;
                // The previous step's flow, temperature and density are captured before the
                // terminal is overwritten; the heat delta below needs them.
                double Qv_souff_h_1 = 3600 * v.Qv_souf;
                double temp_souf_h_1 = v.Temp_Souff;
                double rho_souf_h_1 = v.Rho_Souff;
                double qmlocal_souf_h_1 = rho_souf_h_1 * Qv_souff_h_1 / 3600;
                double Qv_cond = v.Qv_modeCH_souf;
                double qmlocal_souf_cond = m_Rho_air_souffle * Qv_cond / 3600;

                v.Rho_Souff = m_Rho_air_souffle;
                // The conduit exchange uses the terminal's Qv_souf_cond as it stands, together
                // with the new density.
                v.Temp_Souff = m_T_air_souffle - (m_T_air_souffle - Tair_mur) * (1 - Math.Exp(-H / (m_Ca * v.Rho_Souff * v.Qv_souf_cond)));


                // Qv_souf is stored per second, so the next step's 3600 * v.Qv_souf gets back the
                // per-hour flow.
                v.Qv_souf = Qv_cond / 3600;
                v.Calcul_Massique_Specifique();

                // Heating gain of the change: the new mass flow times (indoor mean minus new
                // supply temperature), minus the previous step's same product, clipped at zero and
                // added, so Qsys_ch can only grow here.
                double qsys_ch = m_Ca * Math.Max(0, qmlocal_souf_cond * (T_air_int_moy - v.Temp_Souff) - qmlocal_souf_h_1 * (T_air_int_moy - temp_souf_h_1));
                v.Qsys_ch = v.Qsys_ch + qsys_ch;
            }            
        }

        /// <summary>
        /// Same order as the extra-airflow path, with recycle-aware extract and supply steps.
        /// </summary>
        private void Calcul_Chauffage_Boost_Recyclage_air()
        {
            Calcul_Conso_vent_CH();
            Calcul_T_AN();
            Calcul_T_extraction_CH_recyclage();
            Calcul_T_air_souffle_CH_recyclage();
            Calcul_Conso_Bouches();
        }

        /// <summary>
        /// Uses each terminal's current Qv_rep and Qv_rep_cond, not the mode flows, and pools all
        /// terminals: indoor temperatures weighted by Qv_rep, plus leaks at the wall-side
        /// temperature.
        /// </summary>
        private void Calcul_T_extraction_CH_recyclage()
        {
            double lh1_cond_repris = 0.02;
            double lSoumu = 0; double lqm_rep_cond = 0; double lsou_eq = 0;
            double levapeqvc = 0; double lqv_veqvc = 0; double lqv_fuite_conduit = 0;
            double lqv_cond = 0;

            foreach (var v in m_Ventil_Specifique_Repris_Collection)
            {
                levapeqvc = levapeqvc + 3600 * v.Qv_rep * v.Temp_Int;
                lqv_veqvc = lqv_veqvc + 3600 * v.Qv_rep;
                lqv_fuite_conduit = lqv_fuite_conduit + 3600 * (v.Qv_rep_cond - v.Qv_rep);
            }

            foreach (var v in m_Ventil_Specifique_Repris_Collection)
            {
                lqv_cond = 3600 * v.Qv_rep_cond;
                double A = (1 - v.Ratfuitevc) * v.A_cond_rep;
                double H = A / (v.R_rep + lh1_cond_repris);
                double Tair_mur = (1 - m_b) * v.Temp_Int + m_b * Theta_ext.Valeur;

                // The pooled mix is redone per terminal with that terminal's Ratfuitevc and wall
                // temperature. Example: 7200 over 360 with leak 36, Ratfuitevc 0.5 and Tair_mur 0
                // gives 7200 / 378, about 19.05.
                lsou_eq = (levapeqvc + (1 - v.Ratfuitevc) * lqv_fuite_conduit * Tair_mur) / (lqv_veqvc + (1 - v.Ratfuitevc) * lqv_fuite_conduit);

                // Math.Abs keeps the exponent negative even for a negative flow; the 3600 matches
                // the per-hour volume in lqv_cond.
                double lSou = lsou_eq - (lsou_eq - Tair_mur) * (1 - Math.Exp(-3600 * H / (m_Ca * Math.Abs(v.Rho_Int * lqv_cond))));

                lSoumu = lSoumu + lSou * v.Rho_Int * lqv_cond;
                lqm_rep_cond = lqm_rep_cond + v.Rho_Int * lqv_cond;
            }
            // m_Qm_air_extrait is not set here; the recycle supply step derives it from this mass
            // flow.
            m_Qm_rep_cond = lqm_rep_cond / 3600;
            m_T_extr1 = lSoumu / lqm_rep_cond;
            m_T_extr2 = m_T_extr1 + m_Pel * m_Pvent_rep / (m_Ca * Math.Abs(m_Qm_rep_cond));
            m_T_extr3 = m_T_extr2 - m_Epsilon_CH * (1 - Ind_ByPass) * (m_T_extr2 - m_T_AN);
        }
        
        /// <summary>
        /// Mixes the outdoor stream leaving the exchanger with the recycled indoor stream, adds fan
        /// heat, then updates every supply terminal; it must follow the extract step, which sets
        /// m_T_extr2 and m_T_extr3.
        /// </summary>
        private void Calcul_T_air_souffle_CH_recyclage()
        {
            m_T_souf1 = m_T_AN + m_Epsilon_CH * (1 - Ind_ByPass) * (m_T_extr2 - m_T_AN);

            ///Calcul des grandeurs pondérées
            double lmasse_totale = 0;

            double lqv_modeCH_souf = 0;
            
            double Wintm = 0;
            foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
            {
                // The outdoor-side mass flow comes from the terminals' previous Qv_souf_cond and
                // Rho_Souff, read before the final loop overwrites Rho_Souff.
                lmasse_totale = lmasse_totale + v.Qv_souf_cond * v.Rho_Souff;
                lqv_modeCH_souf = lqv_modeCH_souf + v.Qv_modeCH_souf;
                Wintm = Wintm + v.Qv_modeCH_souf * v.W_Int;

            }
            // Indoor humidity weighted by the terminals' heating flows, divided by the unit total
            // m_Qv_modeCH_souf.
            m_W_i_moy_recyclage = Wintm / m_Qv_modeCH_souf;

            double Tair_mur = 0;
            double lsou_eq = 0;
            foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
            {
                Tair_mur = (1 - m_b) * v.Temp_Int + m_b * Theta_ext.Valeur;
                lsou_eq = lsou_eq + Tair_mur * v.Qv_modeCH_souf;
            }
            // lsou_eq is the flow-weighted mean wall temperature, and lsou_conduit below is the
            // flow-weighted mean indoor temperature; both divide by the per-terminal flow sum, so
            // a zero sum gives NaN.
            lsou_eq = lsou_eq / lqv_modeCH_souf;

            double lsou_conduit = 0;
            foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
            {
                lsou_conduit = lsou_conduit + v.Temp_Int * v.Qv_modeCH_souf;
            }
            lsou_conduit = lsou_conduit / lqv_modeCH_souf;

            // Recycled air at the indoor mean, plus the non-Rat_vc share of its leak at the wall
            // temperature, over the conduction flow. Example: 1006 at 20 plus 6 at 0 over 1012
            // gives about 19.9.
            double Tair_melange = (m_Qv_recycle_CH * lsou_conduit + (1 - pData.Rat_vc_recyclage) * m_Qv_recycle_CH_fuites * lsou_eq) / m_Qv_recycle_CH_cond;

            // Total supply mass per second: the outdoor side plus the recycled conduction flow at
            // the recycle density from the previous computation.
            m_Qm_sou_cond = lmasse_totale + m_Rho_air_recyclage * m_Qv_recycle_CH_cond / 3600;
            // Recycle conduit exchange toward lsou_eq, using m_H_cond_recyclage and the previous
            // step's recycle density.
            m_T_air_recyclage = Tair_melange - (Tair_melange - lsou_eq) * (1 - Math.Exp(-3600 * m_H_cond_recyclage / (m_Ca * m_Rho_air_recyclage_h_1 * m_Qv_recycle_CH_cond)));
            m_Rho_air_recyclage = 351.6 / (273 + m_T_air_recyclage);
            // Mass-weighted mix of the exchanger outlet T_souf1 and the recycled air.
            m_T_souf_melange = (lmasse_totale * m_T_souf1 + m_Rho_air_recyclage * m_Qv_recycle_CH_cond * m_T_air_recyclage / 3600) / m_Qm_sou_cond;
            // The mass flow is already per second, so fan heating needs no 3600 factor here,
            // unlike the extra-airflow supply step.
            m_T_souf2 = m_T_souf_melange + m_Pel * m_Pvent_souf / (m_Ca * m_Qm_sou_cond);
            m_T_air_souffle = m_T_souf2;
            m_Rho_air_souffle = 351.6 / (273 + m_T_air_souffle);
            // Humidity mix of outdoor air and recycled indoor air; the recycled part uses the
            // supply density just computed.
            m_W_air_souffle = (lmasse_totale * W_ext.Valeur + m_Rho_air_souffle * m_Qv_recycle_CH * m_W_i_moy_recyclage / 3600) / m_Qm_sou_cond;

            // Removes the Qrecycle_CH_ext part of the extract stream, taken at outdoor density and
            // T_AN. Example: 0.5 at 10 minus 0.1 at 0 gives 5 / 0.4 = 12.5.
            m_Qm_air_extrait = m_Qm_rep_cond - Rho_ext.Valeur * pData.Qrecycle_CH_ext / 3600;
            m_T_air_extrait = (m_Qm_rep_cond * m_T_extr3 - Rho_ext.Valeur * pData.Qrecycle_CH_ext * m_T_AN / 3600) / m_Qm_air_extrait;

            ///Calcul température des splits
            double lh_cond_souffle = 0.02;
            foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
            {
                double A = (1 - v.Ratfuitevc) * v.A_cond_souf;
                double H = A / (v.R_souf + lh_cond_souffle);
                Tair_mur = (1 - m_b) * v.Temp_Int + m_b * Theta_ext.Valeur;
                // The previous flow, temperature and density are saved before they are
                // overwritten, as in the extra-airflow path.
                double VdotLoc = 3600 * v.Qv_souf;
                double TSouloc0 = v.Temp_Souff;
                double RhoSouloc0 = v.Rho_Souff;
                double Massefluidelocal0 = RhoSouloc0 * VdotLoc / 3600;
                VdotLoc = v.Qv_modeCH_souf;
                // Read before Rho_Souff is replaced, so it combines the previous density with the
                // new flow.
                double Massefluidelocal1 = v.Rho_Souff * VdotLoc / 3600;
                v.Rho_Souff = m_Rho_air_souffle;
                v.Temp_Souff = m_T_air_souffle - (m_T_air_souffle - Tair_mur) * (1 - Math.Exp(-H / (m_Ca * v.Qv_souf_cond * v.Rho_Souff)));
                v.Qv_souf = VdotLoc / 3600;
                v.Calcul_Massique_Specifique();
                // Same clipped heating gain as in Calcul_T_air_souffle_CH_surdebit.
                double qsys_ch = m_Ca * Math.Max(0, Massefluidelocal1 * (T_air_int_moy - v.Temp_Souff) - Massefluidelocal0 * (T_air_int_moy - TSouloc0));
                v.Qsys_ch = v.Qsys_ch + qsys_ch;
            }
        }

        /// <summary>
        /// Heating fan powers come straight from the data, and C_Vent reports their sum.
        /// </summary>
        private void Calcul_Conso_vent_CH()
        {
            m_Pvent_rep = pData.Pvent_modeCH_rep;
            m_Pvent_souf = pData.Pvent_modeCH_souf;
            m_C_vent = m_Pvent_rep + m_Pvent_souf;
        }

        /// <summary>
        /// Cooling counterpart of Calcul_Conso_vent_CH.
        /// </summary>
        private void Calcul_Conso_vent_FR()
        {
            m_Pvent_rep = pData.Pvent_modeFR_rep;
            m_Pvent_souf = pData.Pvent_modeFR_souf;
            m_C_vent = m_Pvent_rep + m_Pvent_souf;
        }

        /// <summary>
        /// Same call order as the heating path without recycling.
        /// </summary>
        private void Calcul_Refroidissement_Sans_recyclage_air()
        {
            // Données mode FR
            Calcul_Conso_vent_FR();
            Calcul_T_AN();
            Calcul_T_extraction_FR_surdebit();
            Calcul_T_air_souffle_FR_surdebit();
            Calcul_Conso_Bouches();
        }

        /// <summary>
        /// Mirrors Calcul_T_extraction_CH_surdebit with the FR flows and m_Epsilon_FR.
        /// </summary>
        private void Calcul_T_extraction_FR_surdebit()
        {

            double lh_cond_repris = 0.02;
            double lSoumu = 0;
            double lqm_rep_cond = 0;

            foreach (var v in m_Ventil_Specifique_Repris_Collection)
            { lqm_rep_cond = lqm_rep_cond + v.Rho_Int * v.Qv_modeFR_rep_cond; }
            m_Qm_rep_cond = lqm_rep_cond / 3600;
            m_Qm_air_extrait = m_Qm_rep_cond;

            foreach (var v in m_Ventil_Specifique_Repris_Collection)
            {
                double A = (1 - v.Ratfuitevc) * v.A_cond_rep;
                double H = A / (v.R_rep + lh_cond_repris);
                double Tair_mur = (1 - m_b) * v.Temp_Int + m_b * Theta_ext.Valeur;
                double Qv_cond = v.Qv_modeFR_rep_cond;
                double Qv_modeFR = v.Qv_modeFR_rep;
                double Qv_fuite = Qv_cond - Qv_modeFR;
                double T_souf_conduit = (Qv_modeFR * T_air_int_moy + Qv_fuite * Tair_mur) / Qv_cond;
                double lSou = T_souf_conduit - (T_souf_conduit - Tair_mur) * (1 - Math.Exp(-H / (m_Ca * m_Qm_rep_cond)));

                lSoumu = lSoumu + lSou * v.Rho_Int * Qv_cond;

            }
            m_T_extr1 = lSoumu / lqm_rep_cond;
            m_T_extr2 = m_T_extr1 + m_Pel * m_Pvent_rep / (m_Ca * m_Qm_rep_cond);
            m_T_extr3 = m_T_extr2 - m_Epsilon_FR * (1 - Ind_ByPass) * (m_T_extr2 - m_T_AN);

            m_T_air_extrait = m_T_extr3;
        }

        /// <summary>
        /// Mirrors the heating supply step, but it totals the cooling terms, and a negative total
        /// triggers dehumidification.
        /// </summary>
        private void Calcul_T_air_souffle_FR_surdebit()
        {
            m_T_souf1 = m_T_AN + m_Epsilon_FR * (1 - Ind_ByPass) * (m_T_extr2 - m_T_AN);
            m_T_souf2 = m_T_souf1 + 3600 * m_Pel * m_Pvent_souf / (m_Ca * m_Rho_air_souffle_h_1 * m_Qv_modeFR_souf_cond);
            m_T_air_souffle = m_T_souf2;
            m_Rho_air_souffle = 351.6 / (273 + m_T_air_souffle);
            m_W_air_souffle = W_ext.Valeur;

            m_Qm_sou_cond = m_Rho_air_souffle * m_Qv_modeFR_souf_cond / 3600;

            double lh_cond_souffle = 0.02;
            double WQsys_fr_T_W_int_souf = 0;
            double lQsys_fr = 0;
            double lQmaj = 0;
            foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
            {

                double A = (1 - v.Ratfuitevc) * v.A_cond_souf;
                double H = A / (v.R_souf + lh_cond_souffle);
                double Tair_mur = (1 - m_b) * v.Temp_Int + m_b * Theta_ext.Valeur;
                double Qv_souff_h_1 = 3600 * v.Qv_souf;
                double temp_souf_h_1 = v.Temp_Souff;
                double rho_souf_h_1 = v.Rho_Souff;
                double qmlocal_souf_h_1 = rho_souf_h_1 * Qv_souff_h_1 / 3600;
                double Qv_cond = v.Qv_modeFR_souf;
                double qmlocal_souf_cond = m_Rho_air_souffle * Qv_cond / 3600;

                v.Rho_Souff = m_Rho_air_souffle;
                v.Temp_Souff = m_T_air_souffle - (m_T_air_souffle - Tair_mur) * (1 - Math.Exp(-H / (m_Ca * v.Qv_souf_cond * v.Rho_Souff)));

                v.Qv_souf = Qv_cond / 3600;
                v.Calcul_Massique_Specifique();

                // Sums each terminal's Echange_Air.Qmaj as the mass flow passed to
                // dehumidification.
                lQmaj = lQmaj + v.Echange_Air.Qmaj;

                // The increment is not clipped; the running Qsys_fr is clipped to zero or below on
                // the next line, so a positive increment can only cancel earlier cooling.
                lQsys_fr = m_Ca * (qmlocal_souf_cond * (T_air_int_moy - v.Temp_Souff) - qmlocal_souf_h_1 * (T_air_int_moy - temp_souf_h_1));

                v.Qsys_fr = v.Qsys_fr + lQsys_fr;
                v.Qsys_fr = Math.Min(0, v.Qsys_fr);

                // Adds the clipped values, so the sum is zero or negative, and dehumidification
                // runs only when it is negative.
                WQsys_fr_T_W_int_souf = WQsys_fr_T_W_int_souf + v.Qsys_fr;
                
            }

            if (WQsys_fr_T_W_int_souf < 0)
            {
                Calcul_Deshumidification_FR(WQsys_fr_T_W_int_souf, lQmaj);
            }
        }

        /// <summary>
        /// Adds a humidity correction to each terminal's Qsys_fr. An equivalent temperature is
        /// taken from the supply temperature and the total cooling, floored at 9, and the
        /// saturation humidity is computed from it. Only a drop below the supply humidity counts.
        /// </summary>
        private void Calcul_Deshumidification_FR(double aQsys_fr_tot, double aQm_spec_tot)
        {
            // Example: supply 18, total -2012, total Qmaj 0.5 give 18 - 2012 / 402.4 = 13, which
            // is kept. A zero total Qmaj drives the quotient to minus infinity, and the floor
            // returns 9.
            m_T_evap_eq = Math.Max(9, m_T_air_souffle + aQsys_fr_tot / (aQm_spec_tot * 0.8 * m_Ca));

            m_W_sat = 0.001 * Math.Exp(18.8161 - 4110.34 / (m_T_evap_eq + 235)) ;
            // Math.Min keeps Delta_W at zero or below, so each terminal's Qsys_fr is lowered or
            // left unchanged; 0.8 scales the drop.
            m_Delta_W = Math.Min(0, m_W_sat - m_W_air_souffle) * 0.8;

            foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
            {
                v.Qsys_fr = v.Qsys_fr + v.Echange_Air.Qmaj * m_Delta_W * m_L;
            }
        }

        /// <summary>
        /// Same call order as the heating recycle path, with FR powers and steps.
        /// </summary>
        private void Calcul_Refroidissement_Avec_recyclage_air()
        {
            // Données mode FR
            Calcul_Conso_vent_FR();
            Calcul_T_AN();
            Calcul_T_extraction_FR_recyclage();
            Calcul_T_air_souffle_FR_recyclage();
            Calcul_Conso_Bouches();
        }

        /// <summary>
        /// Mirrors Calcul_T_extraction_CH_recyclage with m_Epsilon_FR.
        /// </summary>
        private void Calcul_T_extraction_FR_recyclage()
        {
            double lh1_cond_repris = 0.02;
            double lSoumu = 0; double lqm_rep_cond = 0; double lsou_eq = 0;
            double levapeqvc = 0; double lqv_veqvc = 0; double lqv_fuite_conduit = 0;
            double lqv_cond = 0;

            foreach (var v in m_Ventil_Specifique_Repris_Collection)
            {
                levapeqvc = levapeqvc + 3600 * v.Qv_rep * v.Temp_Int;
                lqv_veqvc = lqv_veqvc + 3600 * v.Qv_rep;
                lqv_fuite_conduit = lqv_fuite_conduit + 3600 * (v.Qv_rep_cond - v.Qv_rep);
            }

            foreach (var v in m_Ventil_Specifique_Repris_Collection)
            {
                lqv_cond = 3600 * v.Qv_rep_cond;
                double A = (1 - v.Ratfuitevc) * v.A_cond_rep;
                double H = A / (v.R_rep + lh1_cond_repris);
                double Tair_mur = (1 - m_b) * v.Temp_Int + m_b * Theta_ext.Valeur;

                lsou_eq = (levapeqvc + (1 - v.Ratfuitevc) * lqv_fuite_conduit * Tair_mur) / (lqv_veqvc + (1 - v.Ratfuitevc) * lqv_fuite_conduit);

                double lSou = lsou_eq - (lsou_eq - Tair_mur) * (1 - Math.Exp(-3600 * H / (m_Ca * Math.Abs(v.Rho_Int * lqv_cond))));

                lSoumu = lSoumu + lSou * v.Rho_Int * lqv_cond;
                lqm_rep_cond = lqm_rep_cond + v.Rho_Int * lqv_cond;
            }

            m_Qm_rep_cond = lqm_rep_cond / 3600;

            m_T_extr1 = lSoumu / lqm_rep_cond;
            m_T_extr2 = m_T_extr1 + m_Pel * m_Pvent_rep / (m_Ca * Math.Abs(m_Qm_rep_cond));
            m_T_extr3 = m_T_extr2 - m_Epsilon_FR * (1 - Ind_ByPass) * (m_T_extr2 - m_T_AN);
        }

        /// <summary>
        /// Mirrors the heating recycle supply step with FR flows, except that the humidity mix is
        /// computed before the supply density is updated, so it uses the density from the previous
        /// computation.
        /// </summary>
        private void Calcul_T_air_souffle_FR_recyclage()
        {
            m_T_souf1 = m_T_AN + m_Epsilon_FR * (1 - Ind_ByPass) * (m_T_extr2 - m_T_AN);

            ///Calcul des grandeurs pondérées
            double lmasse_totale = 0;

            double lqv_modeFR_souf = 0;

            double Wintm = 0;
            foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
            {
                lmasse_totale = lmasse_totale + v.Qv_souf_cond * v.Rho_Souff;
                lqv_modeFR_souf = lqv_modeFR_souf + v.Qv_modeFR_souf;
                Wintm = Wintm + v.Qv_modeFR_souf * v.W_Int;
            }
            m_W_i_moy_recyclage = Wintm / m_Qv_modeFR_souf;

            double Tair_mur = 0;
            double lsou_eq = 0;
            foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
            {
                Tair_mur = (1 - m_b) * v.Temp_Int + m_b * Theta_ext.Valeur;
                lsou_eq = lsou_eq + Tair_mur * v.Qv_modeFR_souf;
            }
            lsou_eq = lsou_eq / lqv_modeFR_souf;

            double lsou_conduit = 0;
            foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
            {
                lsou_conduit = lsou_conduit + v.Temp_Int * v.Qv_modeFR_souf;
            }
            lsou_conduit = lsou_conduit / lqv_modeFR_souf;

            double Tair_melange = (m_Qv_recycle_FR * lsou_conduit + (1 - pData.Rat_vc_recyclage) * m_Qv_recycle_FR_fuites * lsou_eq) / m_Qv_recycle_FR_cond;

            m_Qm_sou_cond = lmasse_totale + m_Rho_air_recyclage * m_Qv_recycle_FR_cond / 3600;
            m_T_air_recyclage = Tair_melange - (Tair_melange - lsou_eq) * (1 - Math.Exp(-3600 * m_H_cond_recyclage / (m_Ca * m_Rho_air_recyclage_h_1 * m_Qv_recycle_FR_cond)));
            m_Rho_air_recyclage = 351.6 / (273 + m_T_air_recyclage);
            m_W_air_souffle = (lmasse_totale * W_ext.Valeur + m_Rho_air_souffle * m_Qv_recycle_FR * m_W_i_moy_recyclage / 3600) / m_Qm_sou_cond;
            m_T_souf_melange = (lmasse_totale * m_T_souf1 + m_Rho_air_recyclage * m_Qv_recycle_FR_cond * m_T_air_recyclage / 3600) / m_Qm_sou_cond;
            m_T_souf2 = m_T_souf_melange + m_Pel * m_Pvent_souf / (m_Ca * m_Qm_sou_cond);
            m_T_air_souffle = m_T_souf2;
            m_Rho_air_souffle = 351.6 / (273 + m_T_air_souffle);

            // Same extracted-air balance, using Qrecycle_FR_ext.
            m_Qm_air_extrait = m_Qm_rep_cond - Rho_ext.Valeur * pData.Qrecycle_FR_ext / 3600;
            m_T_air_extrait = (m_Qm_rep_cond * m_T_extr3 - Rho_ext.Valeur * pData.Qrecycle_FR_ext * m_T_AN / 3600) / m_Qm_air_extrait;

            ///Calcul température des splits
            double lh_cond_souffle = 0.02;
            double lQsys_fr = 0;
            double WQsys_fr_T_W_int_souf = 0;
            double lQmaj = 0;
            foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
            {

                double A = (1 - v.Ratfuitevc) * v.A_cond_souf;
                double H = A / (v.R_souf + lh_cond_souffle);
                Tair_mur = (1 - m_b) * v.Temp_Int + m_b * Theta_ext.Valeur;
                double Qv_souff_h_1 = 3600 * v.Qv_souf;
                double temp_souf_h_1 = v.Temp_Souff;
                double rho_souf_h_1 = v.Rho_Souff;
                double qmlocal_souf_h_1 = rho_souf_h_1 * Qv_souff_h_1 / 3600;
                double Qv_cond = v.Qv_modeFR_souf;
                // Combines the previous terminal density with the new flow, as in the heating
                // recycle loop.
                double qmlocal_souf_cond = v.Rho_Souff * Qv_cond / 3600;

                v.Rho_Souff = m_Rho_air_souffle;
                v.Temp_Souff = m_T_air_souffle - (m_T_air_souffle - Tair_mur) * (1 - Math.Exp(-H / (m_Ca * v.Qv_souf_cond * v.Rho_Souff)));

                v.Qv_souf = Qv_cond / 3600;
                v.Calcul_Massique_Specifique();

                lQmaj = lQmaj + v.Echange_Air.Qmaj;

                // Cooling increment and clipping as in Calcul_T_air_souffle_FR_surdebit.
                lQsys_fr = m_Ca * (qmlocal_souf_cond * (T_air_int_moy - v.Temp_Souff) - qmlocal_souf_h_1 * (T_air_int_moy - temp_souf_h_1));

                v.Qsys_fr = v.Qsys_fr + lQsys_fr;
                v.Qsys_fr = Math.Min(0, v.Qsys_fr);

                WQsys_fr_T_W_int_souf = WQsys_fr_T_W_int_souf + v.Qsys_fr;

            }

            if (WQsys_fr_T_W_int_souf < 0)
            {
                Calcul_Deshumidification_FR(WQsys_fr_T_W_int_souf, lQmaj);
            }
        }

        #endregion Private Methods

        #region Extension

        /// <summary>
        /// Input record for this unit; pData casts it to LorreNex_Data.
        /// </summary>
        public ICOMETH_Data_Ventilation_Mecanique Data { get; set; }

        /// <summary>
        /// Every efficiency term multiplies by (1 - Ind_ByPass), so 1 removes the exchange and 0
        /// keeps it whole.
        /// </summary>
        public int Ind_ByPass { get; set; }

        /// <summary>
        /// Sum of the fan powers of the last path that ran, or zero after the idle path.
        /// </summary>
        public double C_Vent
        {
            get { return m_C_vent; }
        }
        public int Id_Et
        {
            get { return pData.Id_Et; }
        }

        /// <summary>
        /// Extract temperature after the exchanger, or in recycle modes the balance left after
        /// removing the Qrecycle_*_ext part.
        /// </summary>
        public double T_Extrait
        {
            get { return m_T_air_extrait; }
        }

        public double Qm_Air_Extrait
        {
            get { return m_Qm_air_extrait; }
        }

        /// <summary>
        /// Returns 1 as soon as any extract terminal has a non-zero Aut_Ch_Int; an empty list gives
        /// 0.
        /// </summary>
        public int Aut_Ch
        {
            get
            {
                foreach(var sv in Ventil_Specifique_Repris_Collection)
                {
                    if (sv.Aut_Ch_Int != 0)
                    {
                        return 1;
                    }
                }
                return 0;
            }
        }

        /// <summary>
        /// Same rule on Aut_Fr_Int.
        /// </summary>
        public int Aut_Fr
        {
            get
            {
                foreach (var sv in Ventil_Specifique_Repris_Collection)
                {
                    if (sv.Aut_Fr_Int != 0)
                    {
                        return 1;
                    }
                }
                return 0;
            }
        }

        /// <summary>
        /// Mass-weighted mean indoor temperature over the extract terminals, with weights Rho_Int *
        /// Qv_rep_cond. Example: 20 with weight 1 and 24 with weight 3 give 92 / 4 = 23. An empty
        /// list gives 0/0, which is NaN. It is recomputed on every read, including once per
        /// terminal inside the supply loops.
        /// </summary>
        public double T_air_int_moy
        {
            get
            {
                // Calcul intensité
                double ln = 0;
                double ld = 0;
                foreach (var v in m_Ventil_Specifique_Repris_Collection)
                {
                    ln = ln + v.Temp_Int * v.Rho_Int * v.Qv_rep_cond;
                    ld = ld + v.Rho_Int * v.Qv_rep_cond;
                }

                return ln / ld;
            }
        }

        /// <summary>
        /// Returns 0, as do the other Q_ getters below.
        /// </summary>
        public double Q_Chaud
        {
            get
            {
                return 0;
            }
        }

        public double Q_Chaud_Antigel
        {
            get
            {
                return 0;
            }
        }

        public double Q_Chaud_Humidificateur
        {
            get
            {
                return 0;
            }
        }

        public double Q_Chaud_Prechaud
        {
            get
            {
                return 0;
            }
        }

        /// <summary>
        /// Throws NotSupportedException on any read, as H_vent does.
        /// </summary>
        public double T_melange
        {
            get { throw new NotSupportedException(); }
        }

        public double Q_Froid
        {
            get
            {
                return 0;
            }
        }

        public double H_vent
        {
            get { throw new NotSupportedException(); }
        }

        /// <summary>
        /// Does nothing when raised.
        /// </summary>
        public void Init_OnNewHour(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Has no body; the calculations run through Initialise and Calcul_Debits_PartieII.
        /// </summary>
        public void Run()
        {
        }

        public void Init()
        {
        }

        #endregion

        /// <summary>
        /// Step entry point. When any extract terminal allows heating or cooling, it runs cooling
        /// if the supply Qsys_fr sum is negative or a cooling flag is set. Otherwise it runs
        /// heating if the Qsys_ch sum is positive or a heating flag is set, else the idle path.
        /// Cooling is tested first, so it wins when both hold. A mode value other than the two
        /// listed runs nothing in that branch.
        /// </summary>
        public void Calcul_Debits_PartieII()

        {
            // Calcul volume gen
            double lSGen_Souff_Q_Souff_Ch = 0; double lSGen_Souff_Q_Souff_Fr = 0; bool lChSurdebitSouffle = false; bool lFrSurdebitSouffle = false;
            foreach (var v in m_Ventil_Specifique_Soufflage_Collection)
            {
                lSGen_Souff_Q_Souff_Ch = lSGen_Souff_Q_Souff_Ch + v.Qsys_ch;
                lSGen_Souff_Q_Souff_Fr = lSGen_Souff_Q_Souff_Fr + v.Qsys_fr;

                // |= keeps a flag true once any terminal reports it.
                lChSurdebitSouffle |= v.Is_Gen_report_Ch_h_1;
                lFrSurdebitSouffle |= v.Is_Gen_report_Fr_h_1;
            }

            if (Aut_Ch == 1 || Aut_Fr == 1)
            {
                if (lSGen_Souff_Q_Souff_Fr < 0 || lFrSurdebitSouffle)
                {
                    // Refroidissement
                    if(pData.Id_mode_FR == E_Type_Mode_Boost.Pas_de_recyclage_air)
                    { Calcul_Refroidissement_Sans_recyclage_air(); }
                    else if(pData.Id_mode_FR == E_Type_Mode_Boost.Recyclage_air_interieur)
                    { Calcul_Refroidissement_Avec_recyclage_air(); }
                }
                else if (lSGen_Souff_Q_Souff_Ch > 0 || lChSurdebitSouffle)
                {
                    // Chauffage
                    if(pData.Id_mode_CH == E_Type_Mode_Boost.Pas_de_recyclage_air)
                    { Calcul_Chauffage_Boost_Surdebit_air(); }
                    else if(pData.Id_mode_CH == E_Type_Mode_Boost.Recyclage_air_interieur)
                    { Calcul_Chauffage_Boost_Recyclage_air(); }
                }
                else
                {
                    //sans chauffage
                    Calcul_Sans_Chauffage();                    
                }
            }
            else
            {
                Calcul_Sans_Chauffage();               
            } 

            // Current densities become the previous-step values for the next call; this runs after
            // every path, and the idle path leaves them unchanged.
            m_Rho_air_souffle_h_1 = m_Rho_air_souffle;
            m_Rho_air_recyclage_h_1 = m_Rho_air_recyclage;
        }

        #region Extension

        /// <summary>
        /// Must run after the terminal lists are filled and before the first Calcul_Debits_PartieII
        /// call; exceptions from the flow checks reach the caller.
        /// </summary>
        public void Initialise()
        {
            Convert_Data();
        }

        /// <summary>
        /// Does nothing when raised.
        /// </summary>
        public void Termine(object sender, EventArgs e)
        {

        }

        #endregion



    }
}
