// Stand-in for the calculation engine's outlet objects of a ventilation unit (supply and extract
// outlets the plug-ins read and write) and its outlet air-exchange record.
using System;

namespace RT2012.Extensions
{
    /// <summary>Air exchange of a supply outlet: Qmaj, the mass flow of air exchanged (kg/s).</summary>
    public class Echange_Air : IEchange_Air
    {
        public double Qmaj { get; set; }
    }

    /// <summary>
    /// Extract outlet. The project gives the base flow (Qv, m3/h; Qv_ZN and Qv_CH, the flows of the
    /// variable-air-volume modes zone need / heating need, default Qv), the indoor state and the
    /// authorisations; Calcul_Debits_Volumiques resets the flows from the base flows (duct flow =
    /// flow x (1 + leakage ratio), in m3/s), Calcul_Massique_Specifique gives Qm = Qv x Rho (kg/s).
    /// </summary>
    public class Bouche_Reprise : IMoteur_Ventil_Specifique_Repris_DAV
    {
        public double Qv_Base { get; set; }
        public double Qv_ZN_Base { get; set; }
        public double Qv_CH_Base { get; set; }
        public int Index_Groupe { get; set; }
        public double W_Int { get; set; }
        public double Rho_Int { get; set; }
        public double Temp_Int { get; set; }
        public double Qv_rep { get; set; }
        public double Qv_rep_cond { get; set; }
        public double Qv_rep_fuites { get; set; }
        public double Qv_rep_dep_occ { get; set; }
        public double Ratfuitevc { get; set; }
        public double A_cond_rep { get; set; }
        public double R_rep { get; set; }
        public double C_vent_Qv { get; set; }
        public double Qm { get; set; }
        public int Aut_Ch_Int { get; set; }
        public int Aut_Fr_Int { get; set; }
        public bool Aut_Fr_Int_pro { get; set; }
        public double Theta_op_h_1 { get; set; }
        public bool Irelance { get; set; }
        public int I_rafnoc_active { get; set; }
        public double Qv_modeCH_rep { get; set; }
        public double Qv_modeCH_rep_cond { get; set; }
        public double Qv_modeFR_rep { get; set; }
        public double Qv_modeFR_rep_cond { get; set; }
        public double Qv_rep_ZN_cond { get; set; }
        public double Qv_rep_CH_cond { get; set; }

        /// <summary>The plug-ins work in m3/s with extracted flows negative (out of the zone); the design flow Qv_rep_dep_occ is positive.</summary>
        public void Calcul_Debits_Volumiques()
        {
            Qv_rep = -Qv_Base / 3600.0;
            Qv_rep_fuites = Qv_rep * Ratfuitevc;
            Qv_rep_cond = Qv_rep + Qv_rep_fuites;
            Qv_rep_ZN_cond = -Qv_ZN_Base / 3600.0 * (1 + Ratfuitevc);
            Qv_rep_CH_cond = -Qv_CH_Base / 3600.0 * (1 + Ratfuitevc);
            Qv_rep_dep_occ = Qv_Base / 3600.0;
        }

        public void Calcul_Massique_Specifique()
        {
            Qm = Qv_rep * Rho_Int;
        }
    }

    /// <summary>Supply outlet; same rules as Bouche_Reprise. Qsys_ch/Qsys_fr are what the unit brings to the zone.</summary>
    public class Bouche_Soufflage : IMoteur_Ventil_Specifique_Souffle_DAV
    {
        public Bouche_Soufflage() { Echange_Air = new Echange_Air(); }
        public double Qv_Base { get; set; }
        public double Qv_ZN_Base { get; set; }
        public double Qv_CH_Base { get; set; }
        public int Index_Groupe { get; set; }
        public double Rho_Souff { get; set; }
        public double Temp_Souff { get; set; }
        public double W_Souff { get; set; }
        public double Temp_Int { get; set; }
        public double W_Int { get; set; }
        public double Qv_souf { get; set; }
        public double Qv_souf_cond { get; set; }
        public double Qv_souf_fuites { get; set; }
        public double Qv_souf_dep_occ { get; set; }
        public double Ratfuitevc { get; set; }
        public double A_cond_souf { get; set; }
        public double R_souf { get; set; }
        public double C_vent_Qv { get; set; }
        public double Qm { get; set; }
        public double Qsys_ch { get; set; }
        public double Qsys_fr { get; set; }
        public bool Is_Gen_report_Ch_h_1 { get; set; }
        public bool Is_Gen_report_Fr_h_1 { get; set; }
        public int I_rafnoc_active { get; set; }
        public double Qv_modeCH_souf { get; set; }
        public double Qv_modeCH_souf_cond { get; set; }
        public double Qv_modeFR_souf { get; set; }
        public double Qv_modeFR_souf_cond { get; set; }
        public double Qv_souf_ZN_cond { get; set; }
        public double Qv_souf_CH_cond { get; set; }
        public Echange_Air Echange_Air { get; private set; }
        IEchange_Air IMoteur_Ventil_Specifique_Souffle.Echange_Air { get { return Echange_Air; } }

        public void Calcul_Debits_Volumiques()
        {
            Qv_souf = Qv_Base / 3600.0;
            Qv_souf_fuites = Qv_souf * Ratfuitevc;
            Qv_souf_cond = Qv_souf + Qv_souf_fuites;
            Qv_souf_ZN_cond = Qv_ZN_Base / 3600.0 * (1 + Ratfuitevc);
            Qv_souf_CH_cond = Qv_CH_Base / 3600.0 * (1 + Ratfuitevc);
            Qv_souf_dep_occ = Qv_souf;
        }

        public void Calcul_Massique_Specifique()
        {
            double lRho = Rho_Souff > 0 ? Rho_Souff : 1.2;
            Qm = Qv_souf * lRho;
            Echange_Air.Qmaj = Qm;
        }
    }
}
