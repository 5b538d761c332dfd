// Stand-in for the calculation engine's data and engine contracts (namespace RT2012.Extensions and
// its sub-namespaces), as the plug-ins implement and call them.
using System;
using System.Collections.Generic;
using RT2012.Extensions.Boucle_Solaire;

namespace RT2012.Extensions
{
    #region Data contracts

    public interface IRT_Data_Generateur
    {
        int Index { get; }
        string Name { get; }
    }

    public interface ICOMETH_Data_Generateur
    {
        int Index { get; set; }
        string Name { get; set; }
        /// <summary>Number of identical generators.</summary>
        int Rdim { get; }
        RT_Types_Fonctionnements_Generateur Id_Fou_Gen { get; }
        E_Id_Fluide Id_Fl_Aval { get; }
    }

    public interface IData_Source_Ballon_Base_Extension : ICOMETH_Data_Generateur { }

    public interface IData_Generateur_Instantane_Extension : ICOMETH_Data_Generateur { }

    public interface IData_Generateur_Thermodynamique : ICOMETH_Data_Generateur, IRT_Data_Generateur,
        IData_Source_Ballon_Base_Extension, IData_Generateur_Instantane_Extension { }

    public interface IData_Service_ECS { }

    /// <summary>Heating service of a generator's data (a data class listing it answers the generator members anew, e.g. Id_Fou_Gen).</summary>
    public interface IData_Service_Chauffage : ICOMETH_Data_Generateur { }

    public interface ICOMETH_Data_Source_Amont
    {
        int Index { get; }
        string Name { get; }
        RT_Type_Fluide Id_Fl_Amont { get; }
        RT_Types_Source_Amont_Air Source_Amont_Air { get; }
        RT_Source_Amont_Eau Source_Amont_Eau { get; }
    }

    public interface IData_Source_Amont_Extension : ICOMETH_Data_Source_Amont { }

    public interface ICOMETH_Data_Ventilation_Mecanique { }

    public interface IData_Ventilation_Mecanique_Extension : ICOMETH_Data_Ventilation_Mecanique
    {
        int Index { get; }
        string Name { get; }
        RT_Type_Ven_Meca Type_Ventilation_Mecanique { get; }
        double T_aux_AN { get; }
        int Id_Puits_Climatique { get; }
        int Id_Et { get; }
        int Is_Rafnoc { get; }
    }

    #endregion

    #region Engine contracts

    /// <summary>Lifecycle the engine drives (handler signatures).</summary>
    public interface IMoteur_Extension
    {
        void Initialise();
        void Termine(object sender, EventArgs e);
        void Init_OnNewHour(object sender, EventArgs e);
    }

    public interface IMoteur_Generateur
    {
        ICOMETH_Data_Generateur Data { get; set; }
        RT_Types_Fonctionnements_Generateur Id_Fou_Gen { get; }
        RT_Types_Energies Id_En_Gen { get; }
        /// <summary>Input: ambient temperature at the generator, °C.</summary>
        double Theta_amb { get; set; }
        double Q_fou { get; }
        double Q_cons { get; }
        double Qrest { get; }
        double Qprelec { get; }
        double Waux_Pro { get; }
        double Taux_Charge { get; }
        double Phi_Rejet { get; }
        double Phi_vc { get; }
        double Pmax { get; }
    }

    public interface IMoteur_Generateur_Extension : IMoteur_Generateur, IMoteur_Extension { }

    public interface IMoteur_Generateur_Thermodynamique : IMoteur_Generateur
    {
        IMoteur_Source_Amont Source_Amont { get; set; }
        /// <summary>Input: upstream-source temperature, °C.</summary>
        double Theta_amont { get; set; }
        double Waux_Am { get; set; }
    }

    public interface IMoteur_Generateur_Thermodynamique_Reversible : IMoteur_Generateur_Thermodynamique, IMoteur_Generateur_Extension
    {
        IMoteur_Generateur_Thermodynamique Generateur_Thermo_Chauffage { get; }
        IMoteur_Generateur_Thermodynamique Generateur_Thermo_Refroidissement { get; }
    }

    public interface IMoteur_Generateur_Thermodynamique_Double_service : IMoteur_Generateur_Thermodynamique, IMoteur_Generateur_Extension
    {
        IMoteur_Generateur_Thermodynamique Generateur_Thermo_Chauffage { get; }
        IMoteur_Generateur_Thermodynamique Generateur_Thermo_ECS { get; }
    }

    /// <summary>Heating: aQreq Wh for all Rdim units, aTheta_aval °C, aRat_puiDispo 0..1; returns the energy supplied.</summary>
    public interface IMoteur_Service_Chauffage
    {
        double Run_Ch(double aQreq, double aTheta_aval, double aRat_puiDispo);
        double Pn_Gen_Ch { get; }
        RT_Consommations_Energies Q_Cef_Ch { get; }
    }

    public interface IMoteur_Service_ECS
    {
        double Run_Ecs(double aQreq, double aTheta_aval, double aRat_puiDispo);
        double Pn_Gen_Ecs { get; }
        RT_Consommations_Energies Q_Cef_Ecs { get; }
        int IdEcs_Seul { get; set; }
        double R_fonctecs { get; }
    }

    public interface IMoteur_Service_Refroidissement
    {
        double Run_Fr(double aQreq, double aTheta_aval, double aRat_puiDispo);
        double Pn_Gen_Fr { get; }
        RT_Consommations_Energies Q_Cef_Fr { get; }
        int Id_Refroidi { get; set; }
    }

    /// <summary>Upstream source (source amont) of thermodynamic generators.</summary>
    public interface IMoteur_Source_Amont
    {
        int Index { get; }
        int Id_Et { get; }
        /// <summary>1 = water, 2 = air, 3 = solar thermal.</summary>
        int Id_Fl_Amont { get; }
        int Id_DF_SF_Extraction { get; }
        RT_Source_Amont_Eau Idamont_Eau_Type { get; }
        RT_Types_Source_Amont_Air Idamont_Air_Type { get; }
        List<IMoteur_Generateur_Thermodynamique> Generateurs_Thermodynamiques_connectes { get; set; }
        IMoteur_Ventilation_Mecanique VMC_DF_SF_Extraction { get; set; }
        double Theta_ET { get; set; }
        double B2nd { get; set; }
        double Theta_Amont_Gnr { get; }
        double Theta_be { get; }
        double Pvent_Gaine { get; set; }
        double Qv_nom_tour { get; }
        double Theta_Es_Tour_Consigne { get; }
        double Pvent_Tour { get; set; }
        double Ppompes_Tour { get; set; }
        D_Calcul_Puissance_Fournie_Maximale Calcul_Puissance_Fournie_Maximale { get; }
        void Run_Conso_Aux(int aAut_gen_ch, int aAut_gen_fr, int aId_encl_e, List<IMoteur_Generateur> aGenerateur_en_froid);
        void Run_Temp_Amont();
    }

    public interface IMoteur_Source_Amont_Extension : IMoteur_Source_Amont, IMoteur_Extension
    {
        ICOMETH_Data_Source_Amont Data { get; set; }
    }

    /// <summary>Mechanical ventilation unit.</summary>
    public interface IMoteur_Ventilation_Mecanique
    {
        int Index { get; }
        int Aut_Ch { get; }
        int Aut_Fr { get; }
        int Id_Et { get; }
        double C_Vent { get; }
        double Q_Chaud { get; }
        double Q_Froid { get; }
        double Q_Chaud_Antigel { get; }
        double Q_Chaud_Humidificateur { get; }
        double Q_Chaud_Prechaud { get; }
        double Qm_Air_Extrait { get; }
        double T_air_int_moy { get; }
        double T_Extrait { get; }
        double B2nd { get; set; }
        /// <summary>Indexed by time step; 0 = no ventilation during that step.</summary>
        int[] Ivent { get; set; }
        List<IMoteur_Ventil_Specifique_Repris> Ventil_Specifique_Repris_Collection { get; }
        List<IMoteur_Ventil_Specifique_Souffle> Ventil_Specifique_Soufflage_Collection { get; }
        void Init();
        void Run();
        void Calcul_Debits_PartieII();
    }

    public interface IMoteur_Ventilation_Mecanique_Extension : IMoteur_Ventilation_Mecanique, IMoteur_Extension
    {
        ICOMETH_Data_Ventilation_Mecanique Data { get; set; }
    }

    public interface IMoteur_Ventilation_Mecanique_Multi_Fonctions { }

    /// <summary>Air exchange of a supply outlet (only Qmaj is read).</summary>
    public interface IEchange_Air
    {
        double Qmaj { get; }
    }

    /// <summary>Extract outlet of a ventilation unit; the engine implements it.</summary>
    public interface IMoteur_Ventil_Specifique_Repris
    {
        int Index_Groupe { get; }
        double W_Int { get; }
        double Rho_Int { get; }
        double Temp_Int { get; }
        double Qv_rep { get; set; }
        double Qv_rep_cond { get; set; }
        double Qv_rep_fuites { get; }
        double Qv_rep_dep_occ { get; }
        double Ratfuitevc { get; }
        double A_cond_rep { get; set; }
        double R_rep { get; }
        double C_vent_Qv { set; }
        double Qm { get; }
        int Aut_Ch_Int { get; }
        int Aut_Fr_Int { get; }
        bool Aut_Fr_Int_pro { get; }
        double Theta_op_h_1 { get; }
        bool Irelance { get; }
        int I_rafnoc_active { set; }
        double Qv_modeCH_rep { get; set; }
        double Qv_modeCH_rep_cond { get; set; }
        double Qv_modeFR_rep { get; set; }
        double Qv_modeFR_rep_cond { get; set; }
        void Calcul_Massique_Specifique();
        void Calcul_Debits_Volumiques();
    }

    /// <summary>Supply outlet of a ventilation unit; the engine implements it.</summary>
    public interface IMoteur_Ventil_Specifique_Souffle
    {
        int Index_Groupe { get; }
        double Rho_Souff { get; set; }
        double Temp_Souff { get; set; }
        double W_Souff { set; }
        double Temp_Int { get; }
        double W_Int { get; }
        double Qv_souf { get; set; }
        double Qv_souf_cond { get; set; }
        double Qv_souf_fuites { get; }
        double Qv_souf_dep_occ { get; }
        double Ratfuitevc { get; }
        double A_cond_souf { get; set; }
        double R_souf { get; }
        double C_vent_Qv { set; }
        double Qm { get; }
        double Qsys_ch { get; set; }
        double Qsys_fr { get; set; }
        bool Is_Gen_report_Ch_h_1 { get; }
        bool Is_Gen_report_Fr_h_1 { get; }
        int I_rafnoc_active { set; }
        double Qv_modeCH_souf { get; set; }
        double Qv_modeCH_souf_cond { set; }
        double Qv_modeFR_souf { get; set; }
        double Qv_modeFR_souf_cond { set; }
        IEchange_Air Echange_Air { get; }
        void Calcul_Massique_Specifique();
        void Calcul_Debits_Volumiques();
    }

    public interface IMoteur_Ventil_Specifique_Repris_DAV : IMoteur_Ventil_Specifique_Repris
    {
        double Qv_rep_ZN_cond { get; set; }
        double Qv_rep_CH_cond { get; set; }
    }

    public interface IMoteur_Ventil_Specifique_Souffle_DAV : IMoteur_Ventil_Specifique_Souffle
    {
        double Qv_souf_ZN_cond { get; set; }
        double Qv_souf_CH_cond { get; set; }
    }

    #endregion
}

namespace RT2012.Extensions.Helper
{
    /// <summary>Marker: the namespace is imported by the plug-ins.</summary>
    internal static class Marqueur { }
}

namespace RT2012.Extensions.EspaceTampon
{
    public interface IMoteur_Element_Systeme_Connecte_Espace_Tampon
    {
        int Id_Et { get; }
    }
}

namespace RT2012.Extensions.PlugOut
{
    /// <summary>Data of a tank back-up generator (018).</summary>
    public interface IData_Source_Ballon_Appoint_Extension : ICOMETH_Data_Generateur { }
}

namespace RT2012.Extensions.Boucle_Solaire
{
    public interface IMoteur_Masque_Collection { }

    public interface ICOMETH_Data_Masque_Collection { }

    public class Data_Masque_Collection : ICOMETH_Data_Masque_Collection { }

    /// <summary>Solar loop of a solar-assisted generator (024).</summary>
    public interface IMoteur_Boucle_Solaire
    {
        int[] Id_Mas { get; set; }
        int Id_Ori { get; set; }
        double Isr_star { get; set; }
        IMoteur_Masque_Collection Masque_Collection { get; set; }
        double p_p { get; }
        double p_sol { get; }
    }
}

namespace RT2012.Extensions.Production_Stockage
{
    /// <summary>Hot-water tank thermostat management (031).</summary>
    public interface IMoteur_Gestion_Regulation_Thermostat_Ballon_Extension : IMoteur_Extension
    {
        Interfaces_Extension.Production_Stockage.Data.COMETH.ICOMETH_Data_Gestion_Regulation_Thermostat_Ballon Data { get; set; }
        int Index { get; }
        string Name { get; }
        /// <summary>1 = the thermostat may heat this hour.</summary>
        int Calcul_de_f_p();
        bool Zone_Recoit_Chaleur(int zone, bool IsBase, double theta_c, double Rho_Cp_Eau, double vp_tot, int z_reg, double delta_theta,
                                 double[] theta_z_prec, double[] theta_z_prec_h_2, double[] v_z, double[] p_e_z);
    }

    public interface IData_Gestion_Regulation_Thermostat_Ballon_Extension
        : Interfaces_Extension.Production_Stockage.Data.COMETH.ICOMETH_Data_Gestion_Regulation_Thermostat_Ballon
    {
        RT_Gestion_Thermostat_Ballon_Extension Type_gestion_th_base { get; }
        RT_Gestion_Thermostat_Ballon_Extension Type_gestion_th_appoint { get; }
    }
}

namespace RT2012.Extensions.Interfaces_Extension.Production_Stockage.Data.COMETH
{
    public interface ICOMETH_Data_Gestion_Regulation_Thermostat_Ballon
    {
        RT_Gestion_Thermostat_Ballon Type_gestion_base { get; }
    }
}

namespace RT2012.Extensions.Ventilation_Mecanique
{
    public interface IData_Ventilation_Mecanique_DAV { }
}
