''' <summary>
''' Models one generator of a building energy calculation. Its configuration round-trips through
''' CX_node with FromXML and ToXml. m_init_generateur turns that configuration into working fT_
''' values, sizes every (building, zone) array and calls one family initialiser chosen from the
''' decoded type code. Callers fill the public fi_/fI_puis_a_fournir_* demand arrays;
''' m_INIT_Pas_En_Cours zeroes the per-step values that m_perte_conso_Horaire then fills, and for
''' heat pumps it adds into the annual arrays through m_Consommation_Thermodyn and
''' m_Consommation_auxiliaire_Thermodyn. Annual methods derive efficiencies (the heating one reads
''' the weights from m_occupation) and consumptions, and m_Sorties_an pushes the results to
''' VELLATRO_BIBLIO.OUT; Clear drops derived state and result arrays, which m_init_generateur
''' allocates again.
''' </summary>
Public Class VELLATRO_GENERATEUR


#Region "VARIABLE ET PROPRIETE DE PERSISTANCE DES DONNEES"

    ''' <summary>
    ''' Persisted configuration: FromXML reads and ToXml writes the same tag set for these c_
    ''' fields. Initialisers overwrite some of them (c_Nb_identique, c_Loi_eau_ch/fr,
    ''' c_Regulation_ch/fr, Energie_fr when 0), so a later ToXml saves the adjusted values rather
    ''' than what was read.
    ''' </summary>
    Private c_name As String
    ''' <summary>
    ''' Energy index for heating; it selects the primary-energy factor through OUT.c_CEP and is also
    ''' the energy under which ECS is reported in m_Sortie_ECS_an.
    ''' </summary>
    Private c_Energie_ch As Short
    Private c_Energie_fr As Short
    ''' <summary>
    ''' Production code decoded by m_mode_production: 1 heating, 2 cooling, 3 heating and cooling, 4
    ''' heating and ECS, 5 ECS only; any other value sets no service flag.
    ''' </summary>
    Private c_Mode_production As Short
    ''' <summary>
    ''' Holds the family in its hundreds and the subtype in the remainder (Mod 1000 for codes above
    ''' 999); m_init_generateur splits it into fT_Type_generateur and fT_Spe_Type_Generateur.
    ''' </summary>
    Private c_Type_Generateur As Short 'Specification du type de generateur (Gaz-fioul-effet joule-chauffe eau,THERMODYN,réseau de chaleur)
    ''' <summary>
    ''' Nominal heating power, shared by the Pnom and P_nom properties; the initialisers copy it
    ''' into fT_Pn.
    ''' </summary>
    Private c_Pnom As Double
    Private c_Pnom_fr As Double
    ''' <summary>
    ''' Auxiliary electric power copied to fT_Pcirg by most initialisers; for a heat network the
    ''' value -1 asks m_init_Reseau_chaleur to derive it from fT_Pn.
    ''' </summary>
    Private c_Pelec_Aux As Double
    Private c_Pint As Double
    Private c_Pmin As Double
    ''' <summary>
    ''' -1 asks m_perte_GENERATEUR_EFFET_JOULE for its default auxiliary power; any other value is
    ''' read as a daily figure and divided over 24 hours.
    ''' </summary>
    Private c_cce As Double
    ''' <summary>
    ''' Passed only to storages of type 5 or 6, by m_Init_Accumulateur_gaz.
    ''' </summary>
    Private c_Ce As Double
    ''' <summary>
    ''' Stored unscaled; initialisers that use it set fT_Pv to c_Pv / 1000, the others force fT_Pv
    ''' to 0.
    ''' </summary>
    Private c_Pv As Double
    Private c_QP0 As Double
    ''' <summary>
    ''' Number of identical units: losses and standby terms are multiplied by it and annual ECS
    ''' demand is divided by it to get a per-unit figure. m_init_generateur forces it to 1 for the
    ''' PACBE, DRV and FRIGO heat-pump variants, and m_Init_effet_joule does so for subtype 1.
    ''' </summary>
    Private c_Nb_identique As Short
    ''' <summary>
    ''' Created in the constructor, so FromXML, ToXml and every loop over Count find an instance;
    ''' items are indexed from 1.
    ''' </summary>
    Private c_STOCKAGES_ECS As VELLATRO_STOCKAGES_ECS
    ''' <summary>
    ''' Only the values 1 and 2 are tested, in m_Consommation_auxiliaire_Thermodyn, where they
    ''' decide which heating and cooling auxiliary terms are counted.
    ''' </summary>
    Private c_Auxiliaire_ext As Short
    Private c_Regulation_ch As Short
    Private c_Loi_eau_fr As Double
    Private c_Loi_eau_ch As Short
    Private c_Regulation_fr As Short
    ''' <summary>
    ''' User-corrected COP; m_Consommation_Thermodyn uses it directly unless CLIMAT.fT_calcul_projet
    ''' is 1, in which case fT_Ccop * c_COP_nom replaces it. c_EER_corr works the same way for
    ''' cooling.
    ''' </summary>
    Private c_COP_corr As Double
    Private c_EER_corr As Double
    Private c_Standard As Short
    Private c_COP_nom As Double
    Private c_EER_nom As Double
    ''' <summary>
    ''' -1 means not given; m_init_THERMODYN then derives both low-temperature COP values from
    ''' c_COP_nom.
    ''' </summary>
    Private c_COP_m7_degiv As Double
    Private c_Type_echangeur As Short
    ''' <summary>
    ''' 1 selects the kept-warm variant in the ECS and heating efficiency formulas and the longer
    ''' run time in m_perte_parois_an.
    ''' </summary>
    Private c_Maintenu As Short
    Private c_Classe_Isolation_secondaire As Short
    Private c_Rpn As Double
    Private c_Rpint As Double
    Private c_instantannee As Short
    Private c_Compression_Chaud As Short
    Private c_Compression_Froid As Short
    Private c_Absorption As Short
    Private c_T5_ECS_thermo As Short
    Private c_T5_COP_ECS As Double

    Public fT_is_CH As Boolean 'indique si le générateur produit du chauffage
    Public fT_is_FR As Boolean 'indique si le générateur produit du froid
    Public fT_is_ECS As Boolean 'indique si le générateur produit de l'ecs
    Public fT_is_cascade_GFL As Boolean 'indique si le générateur fait partie d'une voie de génération
    ''' <summary>
    ''' Key passed to OUT.Get_D_chauff_generation in m_perte_parois_an; it is not assigned in this
    ''' class.
    ''' </summary>
    Public fT_cle_id_generation As Short
    Public fT_ratio_Pnom As Double
    Public fT_Cep_ch As Double
    Public fT_Cep_fr As Double
    Public fT_RrecGen As Double
    Public fT_Pn As Double
    Public fT_Pn_fr As Double
    Public fT_ratio_int As Double
    ''' <summary>
    ''' Read with fT_Regulation in m_Rendement_generation_CH_an to get each load band's water
    ''' temperature; neither is assigned in this class.
    ''' </summary>
    Public fT_T100 As Double
    Public fT_Rconv_ECS As Double
    Public fT_Rconv_FR As Double
    Public fT_occupation As Short
    ''' <summary>
    ''' Hours taken off the 8760-hour year in the ECS efficiency, and passed to each storage's
    ''' annual loss call.
    ''' </summary>
    Public fT_duree_vacances_max_an As Short
    Public fT_duree_vacances_usage As Short
    Public fT_duree_vacances_usage_z As Integer(,)
    Public fT_duree_perte_arret As Double
    ''' <summary>
    ''' Annual heating efficiency written by m_Rendement_generation_CH_an, or set to 1 by
    ''' m_Consommation_gaz_fioul_liquide_an; m_Consommation_gaz_fioul_liquide_CH_an divides demand
    ''' by it and books 0 when it is 0.
    ''' </summary>
    Public fT_Rconv_CH As Double
    Public fT_Regulation As Short
    Public fT_Pcirg As Double
    Public fT_Type_generateur As Short
    ''' <summary>
    ''' Divides the first nine load-band midpoints in m_Rendement_generation_CH_an when the
    ''' generator is not in a cascade.
    ''' </summary>
    Public fT_Cdimref_ch As Double
    Public fT_Pv As Double
    ''' <summary>
    ''' Subtype decoded from c_Type_Generateur; each family initialiser gives its own meaning to the
    ''' values 1 to 8.
    ''' </summary>
    Public fT_Spe_Type_Generateur As Short
    ''' <summary>
    ''' Temperature in the effet-joule auxiliary loss term; at 70 the factor (fT_Twhg - 20) / 50
    ''' equals 1.
    ''' </summary>
    Public fT_Twhg As Double
    Public fT_is_PACBE As Boolean
    Public fT_is_DRV As Boolean
    Public fT_is_FRIGO As Boolean
    ''' <summary>
    ''' Eleven-slot arrays (0 to 10) allocated by m_init_generateur; only slots 1 to 10, one per
    ''' load band, are read. fT_TxCharg_ch and fT_R_generateur supply load rates and weights when
    ''' fT_is_cascade_GFL is True.
    ''' </summary>
    Public fT_TxCharg_ch() As Double
    Public fT_Part_Global_ch() As Double
    Public fT_Part_Fourni_ch() As Double
    Public fT_Epartiel_ch() As Double
    Public fT_R_generateur() As Double
    ''' <summary>
    ''' Load-band weights allocated by m_occupation rather than by m_init_generateur; the cascade
    ''' path of m_Rendement_generation_CH_an overwrites them with fT_R_generateur.
    ''' </summary>
    Public fT_coef_pond_ch() As Double
    Public fT_Part_Global_totale_ecs As Double
    Public fT_Part_Global_totale_ch As Double
    Public fT_Part_Global_totale_ch_old As Double
    Public fT_Part_Global_totale_fr As Double
    Public fT_Id As Short
    ''' <summary>
    ''' 0 lets m_perte_parois_an compute a winter wall loss; 1 or any other value gives none.
    ''' </summary>
    Public fT_Ind_VC_HVC As Short
    ''' <summary>
    ''' Temperature used in place of 70 by m_perte_RESEAU_CHALEUR in a step without ECS demand.
    ''' </summary>
    Public fT_TWh_ss As Double

#End Region


#Region " VARIABLES PRIVEES "

    ''' <summary>
    ''' 1 selects the floor-heating regulation factors in m_init_THERMODYN; it is reset to 0 at the
    ''' start of that method and by Clear.
    ''' </summary>
    Private fT_plancher As Short
    ''' <summary>
    ''' Multiplier inside fT_Ccop (and the _fr one inside fT_CEER); the seasonal path recomputes the
    ''' heating one as a weighted average of COP ratios.
    ''' </summary>
    Private ft_Impact_air_eau_ext_ch As Double
    Private ft_Impact_air_eau_ext_fr As Double
    ''' <summary>
    ''' 1 routes m_init_THERMODYN to the temperature-bin calculation instead of a fixed impact
    ''' factor.
    ''' </summary>
    Private ft_COP_Saisonnier As Short
    Private ft_COP_m7_degiv As Double
    Private ft_COP_m7_ssdegiv As Double
    ''' <summary>
    ''' Share of heat rejected by cooling that counts as recovered; m_INIT_Pas_En_Cours sets 0.8
    ''' each step and Clear sets 0.
    ''' </summary>
    Private ft_Ret As Double
    Private fT_Rpn As Double
    ''' <summary>
    ''' Copy of c_QP0 made by m_init_generateur and replaced by a computed value for wood boilers.
    ''' </summary>
    Private fT_QP0 As Double
    ''' <summary>
    ''' Standby loss rescaled for the ECS temperature by m_Rendement_generation_ECS_an.
    ''' </summary>
    Private fT_Qp0_corr As Double
    ''' <summary>
    ''' Load rate where the part-load loss curve of m_Rendement_generation_CH_an changes from its
    ''' first to its second segment.
    ''' </summary>
    Private fT_charge_min_rw As Double
    ''' <summary>
    ''' Set True only by m_init_generateur_Gaz_Fioul (subtypes 5-6 and 3-4); m_init_generateur
    ''' resets both to False first.
    ''' </summary>
    Private fT_Condensation As Boolean
    Private fT_Basse_temperature As Boolean
    Private fT_Pint_ch As Double
    Private fT_coef_rpint As Double
    Private fT_c5 As Double
    Private fT_c6 As Double
    ''' <summary>
    ''' Set by the radiator and radiant-tube initialisers and read only for families 4 and 5 in
    ''' m_Rendement_generation_CH_an.
    ''' </summary>
    Private fT_maj As Double
    Private fT_Pconso_pondere_fonctionnement_ch() As Double
    Private fT_Pfournie_ponderee_ch() As Double
    Private fT_charge_partielle_init_ch() As Double
    ''' <summary>
    ''' Set by m_init_Reseau_chaleur: fT_Dss acts as a weight below 1, fT_Tprs as a temperature and
    ''' fT_Bss as a loss coefficient, all combined in m_perte_RESEAU_CHALEUR.
    ''' </summary>
    Private fT_Dss As Double
    Private fT_Tprs As Double
    Private fT_Bss As Double
    Private fT_regul_ch As Double
    Private fT_eau_ch As Double
    Private fT_cop_p3 As Double
    Private fi_conso_generateur As Double
    ''' <summary>
    ''' Factor that, times c_COP_nom, gives the project COP when CLIMAT.fT_calcul_projet is 1;
    ''' fT_CEER plays the same role for EER.
    ''' </summary>
    Private fT_Ccop As Double
    Private fT_CEER As Double
    Private fT_cop_inf3 As Double
    Private fT_cop_sup7 As Double
    Private fT_cop_37 As Double
    Private fT_coeff_theta As Double
    ''' <summary>
    ''' Step consumptions from Mode 1 of m_Consommation_Thermodyn; the DRV/FRIGO path reads the
    ''' cooling one and then zeroes both.
    ''' </summary>
    Private fi_conso_THERMODYN_ch As Double
    Private fi_conso_THERMODYN_fr As Double
    ''' <summary>
    ''' Selects 0.75 rather than 0.5 of fT_QP0 as the wall-loss base in m_perte_parois_an.
    ''' </summary>
    Private fi_is_ventilateur As Boolean
    Private fi_Cop_Total As Double
    Private fi_Cpt_cop As Short
    Private fi_EER_Total As Short
    Private fi_Cpt_EER As Short
    ''' <summary>
    ''' Per-step (building, zone) demand shares that the DRV/FRIGO path passes to Mode 2 of
    ''' m_Consommation_Thermodyn; in each branch one of the two is replaced by a clone of the full
    ''' demand.
    ''' </summary>
    Private fi_puis_a_fournir_DRV_ch_z As Double(,)
    Private fi_puis_a_fournir_DRV_fr_z As Double(,)

#End Region

#Region " VARIABLES PUBLIQUES "
    ''' <summary>
    ''' Lower bound of the boiler water temperature in every load band of
    ''' m_Rendement_generation_CH_an, and the temperature of its standby term for gas and fuel
    ''' boilers.
    ''' </summary>
    Public fI_Tmin As Double
    Public fi_Qgw_ecs_an As Double
    Public fI_Qgw_rec_an As Double
    Public fi_Qgw_recupere_an As Double
    ''' <summary>
    ''' Annual (building, zone) storage losses; m_Consommation_gaz_fioul_liquide_ECS_an adds
    ''' fi_Qgw_ecs_Z_an to the ECS consumption.
    ''' </summary>
    Public fi_Qgw_ecs_Z_an As Double(,)
    Public fI_Qgw_rec_Z_an As Double(,)
    Public fI_Qgw_recupere_Z_an As Double(,)
    Public fI_Qss_an As Double
    Public fI_puis_a_fournir_fr As Double
    ''' <summary>
    ''' Demands come in three forms: a step scalar, a step (building, zone) array and an annual
    ''' (building, zone) array; the arrays are sized by m_init_generateur and read from index 1.
    ''' </summary>
    Public fI_puis_a_fournir_fr_z As Double(,)
    Public fI_puis_a_fournir_fr_z_an As Double(,)
    Public fI_puis_a_fournir_ch As Double
    Public fi_puis_a_fournir_ch_z As Double(,)
    Public fI_puis_a_fournir_ch_z_an As Double(,)
    Public fI_puis_a_fournir_ecs As Double
    Public fI_puis_a_fournir_ecs_z As Double(,)
    Public fI_puis_a_fournir_ecs_z_an As Double(,)
    Public fI_consommation_ecs As Double
    Public fI_consommation_ch As Double
    Public fI_consommation_fr As Double
    Public fI_QPx As Double
    Public fI_consommation_ecs_z_an As Double(,)
    Public fI_consommation_ch_z_an As Double(,)
    Public fI_consommation_fr_z_an As Double(,)
    ''' <summary>
    ''' The step array holds one step of auxiliary electricity and is zeroed by m_INIT_Pas_En_Cours;
    ''' the end of m_Consommation_auxiliaire_Thermodyn adds it into the annual array.
    ''' </summary>
    Public fI_Consommation_Qcirg_z As Double(,)
    Public fI_Consommation_Qcirg_z_an As Double(,)
    ''' <summary>
    ''' Per-building share of the recoverable wall loss, written by m_perte_parois_an.
    ''' </summary>
    Public fI_Qpar_recupere_B_an() As Double
    Public fI_Qpar As Double
    Public fI_Qg_recuperable As Double
    Public fi_Qg As Double
    ''' <summary>
    ''' Sum of effet-joule standby losses, zeroed by m_init_generateur and spread over zones as
    ''' convector losses in m_Consommation_gaz_fioul_liquide_CH_an.
    ''' </summary>
    Private fi_Qq_an As Double
    Public fI_Energie_Primaire_ecs_an As Double
    Public fI_Energie_Primaire_ch_an As Double
    Public fI_Energie_Primaire_fr_an As Double
    Public fI_Energie_Primaire_aux As Double
    Public fi_COP_corr As Double
    Public fi_EER_corr As Double
    ''' <summary>
    ''' The COP_EF/COP_CONSO and EER_EF/EER_CONSO pairs are annual delivered and consumed totals;
    ''' the heat-pump methods add to them only when CLIMAT.FLAG_ENV_ThE is True, and
    ''' m_init_generateur zeroes them.
    ''' </summary>
    Public fi_COP_EF_an As Double
    Public fi_COP_CONSO_an As Double
    Public fi_EER_CONSO_an As Double
    Public fi_EER_EF_an As Double
    ''' <summary>
    ''' Heating and cooling left after PACBE offsets rejected against drawn heat; the cooling one is
    ''' cleared right after use while the heating one stays on the instance.
    ''' </summary>
    Public fi_PACBE_reste_fournir_ch As Double
    Public fi_PACBE_reste_fournir_fr As Double
    Public fi_Puiss_ecrete_PACBE_ch As Double
    ''' <summary>
    ''' Per-building recovery ratios applied to annual demand by m_Correctif_ratio_recuperation_an.
    ''' </summary>
    Public fi_R_recuperes_ch_B_an() As Double
    Public fi_R_recuperes_fr_B_an() As Double

    ''' <summary>
    ''' The hourly arrays get 8761 hour slots from m_init_generateur and are set to Nothing by
    ''' Clear.
    ''' </summary>
    Public fI_ECS_Qw_generateur_z_h(,,) As Double
    Public fI_ECS_Qw_generateur_z_an(,) As Double
    Public fI_ECS_Qw_generateur_h() As Double
    Public fI_ECS_Qw_generateur_an As Double

    Public fI_ECS_Qdw_generateur_z_h(,,) As Double
    Public fI_ECS_Qdw_generateur_z_an(,) As Double
    Public fI_ECS_Qdw_generateur_h() As Double
    Public fI_ECS_Qdw_generateur_an As Double

    Public fI_ECS_Qdwrec_generateur_z_h(,,) As Double
    Public fI_ECS_Qdwrec_generateur_z_an(,) As Double
    Public fI_ECS_Qdwrec_generateur_h() As Double
    Public fI_ECS_Qdwrec_generateur_an As Double

    Public fI_ECS_Qgw_generateur_z_an(,) As Double
    Public fI_ECS_Qgw_generateur_an As Double

    Public fI_ECS_Qgwrec_generateur_z_an(,) As Double
    Public fI_ECS_Qgwrec_generateur_an As Double

#End Region

#Region "VARIABLES PARAMETRABLES"

    Public Property name() As String
        Get
            Return c_name
        End Get
        Set(ByVal value As String)
            c_name = value
        End Set
    End Property

    Public Property Energie_ch() As Short
        Get
            Return c_Energie_ch
        End Get
        Set(ByVal value As Short)
            c_Energie_ch = value
        End Set
    End Property
    Public Property Energie_fr() As Short
        Get
            Return c_Energie_fr
        End Get
        Set(ByVal value As Short)
            c_Energie_fr = value
        End Set
    End Property
    Public Property Nb_identique() As Short
        Get
            Return c_Nb_identique
        End Get
        Set(ByVal value As Short)
            c_Nb_identique = value
        End Set
    End Property
    Public Property Mode_production() As Short
        Get
            Return c_Mode_production
        End Get
        Set(ByVal value As Short)
            c_Mode_production = value
        End Set
    End Property

    Public Property Type_generateur() As Short
        Get
            Return c_Type_Generateur
        End Get
        Set(ByVal value As Short)
            c_Type_Generateur = value
        End Set
    End Property
    ''' <summary>
    ''' Pnom and P_nom read and write the same field, c_Pnom.
    ''' </summary>
    Public Property Pnom() As Double
        Get
            Return c_Pnom
        End Get
        Set(ByVal value As Double)
            c_Pnom = value
        End Set
    End Property


    Public Property Pnom_fr() As Double
        Get
            Return c_Pnom_fr
        End Get
        Set(ByVal value As Double)
            c_Pnom_fr = value
        End Set
    End Property

    Public Property QP0() As Double
        Get
            Return c_QP0
        End Get
        Set(ByVal value As Double)
            c_QP0 = value
        End Set
    End Property

    Public Property Pelec_Aux() As Double
        Get
            Return c_Pelec_Aux
        End Get
        Set(ByVal value As Double)
            c_Pelec_Aux = value
        End Set
    End Property


    Public Property Standard() As Short
        Get
            Return c_Standard
        End Get
        Set(ByVal value As Short)
            c_Standard = value
        End Set
    End Property
    Public Property Pv_Renamed() As Double
        Get
            Return c_Pv
        End Get
        Set(ByVal value As Double)
            c_Pv = value
        End Set
    End Property
    Public Property Rpn() As Double
        Get
            Return c_Rpn
        End Get
        Set(ByVal value As Double)
            c_Rpn = value
        End Set
    End Property
    Public Property P_nom() As Double
        Get
            Return c_Pnom
        End Get
        Set(ByVal value As Double)
            c_Pnom = value
        End Set
    End Property
    Public Property Rpint() As Double
        Get
            Return c_Rpint
        End Get
        Set(ByVal value As Double)
            c_Rpint = value
        End Set
    End Property
    Public Property instantannee() As Short
        Get
            Return c_instantannee
        End Get
        Set(ByVal value As Short)
            c_instantannee = value
        End Set
    End Property
    Public Property Maintenu() As Short
        Get
            Return c_Maintenu
        End Get
        Set(ByVal value As Short)
            c_Maintenu = value
        End Set
    End Property

    Public Property Pint() As Double
        Get
            Return c_Pint
        End Get
        Set(ByVal value As Double)
            c_Pint = value
        End Set
    End Property

    Public Property Pmin() As Double
        Get
            Return c_Pmin
        End Get
        Set(ByVal value As Double)
            c_Pmin = value
        End Set
    End Property


    Public Property cce() As Double
        Get
            Return c_cce
        End Get
        Set(ByVal value As Double)
            c_cce = value
        End Set
    End Property

    Public Property ce() As Double
        Get
            Return c_Ce
        End Get
        Set(ByVal value As Double)
            c_Ce = value
        End Set
    End Property


    Public Property Regulation_ch() As Short
        Get
            Return c_Regulation_ch
        End Get
        Set(ByVal value As Short)
            c_Regulation_ch = value
        End Set
    End Property

    Public Property Regulation_fr() As Short
        Get
            Return c_Regulation_fr
        End Get
        Set(ByVal value As Short)
            c_Regulation_fr = value
        End Set
    End Property

    Public Property Loi_eau_ch() As Short
        Get
            Return c_Loi_eau_ch
        End Get
        Set(ByVal value As Short)
            c_Loi_eau_ch = value
        End Set
    End Property
    Public Property Loi_eau_fr() As Short
        Get
            Return c_Loi_eau_fr
        End Get
        Set(ByVal value As Short)
            c_Loi_eau_fr = value
        End Set
    End Property
    Public Property COP_m7_degiv() As Double
        Get
            Return c_COP_m7_degiv
        End Get
        Set(ByVal value As Double)
            c_COP_m7_degiv = value
        End Set
    End Property
    Public Property Cop_nom() As Double
        Get
            Return c_COP_nom
        End Get
        Set(ByVal value As Double)
            c_COP_nom = value
        End Set
    End Property

    Public Property EER_nom() As Double
        Get
            Return c_EER_nom
        End Get
        Set(ByVal value As Double)
            c_EER_nom = value
        End Set
    End Property
    Public Property COP_corr() As Double
        Get
            Return c_COP_corr
        End Get
        Set(ByVal value As Double)
            c_COP_corr = value
        End Set
    End Property

    Public Property EER_corr() As Double
        Get
            Return c_EER_corr
        End Get
        Set(ByVal value As Double)
            c_EER_corr = value
        End Set
    End Property


    ''' <summary>
    ''' Exposed as Double but stored in a Short field, so an assigned value is rounded to a whole
    ''' number on the way in.
    ''' </summary>
    Public Property Auxiliaire_ext() As Double
        Get
            Return c_Auxiliaire_ext
        End Get
        Set(ByVal value As Double)
            c_Auxiliaire_ext = value
        End Set
    End Property
    Public Property Type_echangeur() As Short
        Get
            Return c_Type_echangeur
        End Get
        Set(ByVal value As Short)
            c_Type_echangeur = value
        End Set
    End Property

    Public Property Classe_Isolation_secondaire() As Short
        Get
            Return c_Classe_Isolation_secondaire
        End Get
        Set(ByVal value As Short)
            c_Classe_Isolation_secondaire = value
        End Set
    End Property

    ''' <summary>
    ''' Every storage loop in this class reads whatever collection is set here, including the one
    ''' FromXML fills.
    ''' </summary>
    Public Property STOCKAGES_ECS() As VELLATRO_STOCKAGES_ECS
        Get
            Return c_STOCKAGES_ECS
        End Get
        Set(ByVal value As VELLATRO_STOCKAGES_ECS)
            c_STOCKAGES_ECS = value
        End Set
    End Property

    Public Property Absorption() As Short
        Get
            Return c_Absorption
        End Get
        Set(ByVal value As Short)
            c_Absorption = value
        End Set
    End Property

    Public Property Compression_Chaud() As Short
        Get
            Return c_Compression_Chaud
        End Get
        Set(ByVal value As Short)
            c_Compression_Chaud = value
        End Set
    End Property
    Public Property Compression_Froid() As Short
        Get
            Return c_Compression_Froid
        End Get
        Set(ByVal value As Short)
            c_Compression_Froid = value
        End Set
    End Property

    ''' <summary>
    ''' 1, together with T5_COP_ECS above 0, lets m_Consommation_gaz_fioul_liquide_ECS_an divide the
    ''' ECS consumption of electric ECS-only generators by T5_COP_ECS.
    ''' </summary>
    Public Property T5_ECS_thermo() As Short
        Get
            Return c_T5_ECS_thermo
        End Get
        Set(ByVal value As Short)
            c_T5_ECS_thermo = value
        End Set
    End Property
    Public Property T5_COP_ECS() As Double
        Get
            Return c_T5_COP_ECS
        End Get
        Set(ByVal value As Double)
            c_T5_COP_ECS = value
        End Set
    End Property

#End Region

#Region "FONCTIONS PUBLIQUES"

    ''' <summary>
    ''' Loads the configuration from a node by tag name. Decimal fields pass through Replace(",",
    ''' ".") before Val because Val stops at a comma: "12,5" becomes 12.5 instead of 12.
    ''' Whole-number fields go straight to Val, and assigning Val's Double to a Short rounds it.
    ''' Storages are read last from the STOCKAGE child nodes into the collection the constructor
    ''' created.
    ''' </summary>
    Friend Sub FromXML(ByRef node As CX_node)
        Me.c_name = node.Fieldnode("Name").value
        Me.c_Energie_ch = Val(node.Fieldnode("Energie_ch").value)
        Me.c_Energie_fr = Val(node.Fieldnode("Energie_fr").value)
        Me.c_Mode_production = Val(node.Fieldnode("Mode_production").value)
        Me.c_Type_Generateur = Val(node.Fieldnode("Type_Generateur").value)
        Me.c_Pnom = Val(Replace(node.Fieldnode("Pnom").value, ",", "."))
        Me.c_Pnom_fr = Val(Replace(node.Fieldnode("Pnom_fr").value, ",", "."))
        Me.c_QP0 = Val(Replace(node.Fieldnode("QP0").value, ",", "."))
        Me.c_Pelec_Aux = Val(Replace(node.Fieldnode("Pelec_Aux").value, ",", "."))
        Me.c_Rpn = Val(Replace(node.Fieldnode("Rpn").value, ",", "."))
        Me.c_Pint = Val(Replace(node.Fieldnode("Pint").value, ",", "."))
        Me.c_Pmin = Val(Replace(node.Fieldnode("Pmin").value, ",", "."))
        Me.c_Ce = Val(Replace(node.Fieldnode("ce").value, ",", "."))
        Me.c_Pv = Val(Replace(node.Fieldnode("Pv").value, ",", "."))
        Me.c_Standard = Val(node.Fieldnode("Standard").value)
        Me.c_Maintenu = Val(Replace(node.Fieldnode("Maintenu").value, ",", "."))
        Me.c_Rpint = Val(Replace(node.Fieldnode("Rpint").value, ",", "."))
        Me.c_instantannee = Val(node.Fieldnode("instantannee").value)
        Me.c_cce = Val(Replace(node.Fieldnode("cce").value, ",", "."))
        Me.c_Regulation_ch = Val(node.Fieldnode("Regulation_ch").value)
        Me.c_Regulation_fr = Val(node.Fieldnode("Regulation_fr").value)
        Me.c_Absorption = Val(node.Fieldnode("Absorption").value)
        Me.c_Compression_Chaud = Val(node.Fieldnode("Compression_Chaud").value)
        Me.c_Compression_Froid = Val(node.Fieldnode("Compression_Froid").value)
        Me.c_Loi_eau_ch = Val(node.Fieldnode("Loi_eau_ch").value)
        Me.c_Loi_eau_fr = Val(node.Fieldnode("Loi_eau_fr").value)
        Me.c_COP_m7_degiv = Val(Replace(node.Fieldnode("COP_m7_degiv").value, ",", "."))
        Me.c_COP_nom = Val(Replace(node.Fieldnode("COP_nom").value, ",", "."))
        Me.c_EER_nom = Val(Replace(node.Fieldnode("EER_nom").value, ",", "."))
        Me.c_COP_corr = Val(Replace(node.Fieldnode("COP_corr").value, ",", "."))
        Me.c_EER_corr = Val(Replace(node.Fieldnode("EER_corr").value, ",", "."))
        Me.c_Auxiliaire_ext = Val(node.Fieldnode("Auxiliaire_ext").value)
        Me.c_Nb_identique = Val(node.Fieldnode("Nb_identique").value)

        Me.c_Type_echangeur = Val(node.Fieldnode("Type_echangeur").value)
        Me.c_Classe_Isolation_secondaire = Val(node.Fieldnode("Classe_Isolation_secondaire").value)
        Me.c_T5_ECS_thermo = Val(Replace(node.Fieldnode("T5_ECS_thermo").value, ",", "."))
        Me.c_T5_COP_ECS = Val(Replace(node.Fieldnode("T5_COP_ECS").value, ",", "."))

        Me.c_STOCKAGES_ECS.FromXML(node.Fieldsnodes("STOCKAGE"))
    End Sub

    ''' <summary>
    ''' Builds a GENERATEUR node with one child per configuration field, then one child per storage.
    ''' node.Nodes(node.Nodes.Count) addresses the child just added, so each SetValues must follow
    ''' its Add. CStr formats with the current culture and may write a decimal comma, which
    ''' FromXML's comma-to-dot Replace reads back.
    ''' </summary>
    Friend Function ToXml() As CX_node
        Dim node As New CX_node, i As Short
        node.name = "GENERATEUR"
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Name", c_name)
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Energie_ch", CStr(c_Energie_ch))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Energie_fr", CStr(c_Energie_fr))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Mode_production", c_Mode_production)
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Type_Generateur", c_Type_Generateur)
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Pnom", CStr(c_Pnom))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("COP_m7_degiv", CStr(c_COP_m7_degiv))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Standard", CStr(c_Standard))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Pnom_fr", CStr(c_Pnom_fr))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("QP0", CStr(c_QP0))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Pelec_Aux", CStr(c_Pelec_Aux))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Pint", CStr(c_Pint))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Pmin", CStr(c_Pmin))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("cce", CStr(c_cce))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("ce", CStr(c_Ce))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Maintenu", CStr(c_Maintenu))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Pv", CStr(c_Pv))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Rpn", CStr(c_Rpn))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Rpint", CStr(c_Rpint))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("instantannee", CStr(c_instantannee))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Regulation_ch", CStr(c_Regulation_ch))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Regulation_fr", CStr(c_Regulation_fr))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Absorption", CStr(c_Absorption))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Compression_Chaud", CStr(c_Compression_Chaud))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Compression_Froid", CStr(c_Compression_Froid))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Loi_eau_ch", CStr(c_Loi_eau_ch))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Loi_eau_fr", CStr(c_Loi_eau_fr))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("COP_nom", CStr(c_COP_nom))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("EER_nom", CStr(c_EER_nom))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("COP_corr", CStr(c_COP_corr))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("EER_corr", CStr(c_EER_corr))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Auxiliaire_ext", CStr(c_Auxiliaire_ext))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Nb_identique", CStr(c_Nb_identique))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Type_echangeur", CStr(c_Type_echangeur))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Classe_Isolation_secondaire", CStr(c_Classe_Isolation_secondaire))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("T5_ECS_thermo", CStr(c_T5_ECS_thermo))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("T5_COP_ECS", CStr(c_T5_COP_ECS))

        ' Storage nodes follow the scalar fields in collection order, starting at index 1.
        For i = 1 To c_STOCKAGES_ECS.Count
            node.Nodes.Add(c_STOCKAGES_ECS(i).ToXml)
        Next
        Return node
    End Function


    ''' <summary>
    ''' Per-step work chosen by fT_Type_generateur: electric heaters compute standby loss, heat
    ''' networks add substation loss and heat pumps (family 9) book consumption and auxiliaries
    ''' through the Thermodyn methods; families 2 to 8 have no step work in this method. cle_bat_ch
    ''' and cle_bat_fr are late-bound (building, zone) key arrays handed on to
    ''' m_Consommation_auxiliaire_Thermodyn, and flag_demande_ecs goes to m_perte_RESEAU_CHALEUR.
    ''' </summary>
    Sub m_perte_conso_Horaire(ByRef ft_is_PLANCHER_APPOINT_ELEC As Boolean, ByRef cle_bat_ch As Object, ByRef cle_bat_fr As Object, ByRef flag_demande_ecs As Short)

        Dim reste_fournit_fr As Double
        Dim reste_fournit_fr_chaud As Double
        Dim part_cop As Double
        Dim part_ch As Double
        Dim i As Short
        Dim j As Short


        Select Case fT_Type_generateur
            Case 1
                ' With an electric floor backup the step consumption is the heating demand itself
                ' and no standby loss is computed.
                If ft_is_PLANCHER_APPOINT_ELEC = True Then
                    Me.fi_conso_generateur = fI_puis_a_fournir_ch
                Else
                    m_perte_GENERATEUR_EFFET_JOULE()
                End If

            Case 2, 3, 4, 5, 6, 7, 8

            Case 10
                ' Network losses are counted only for heating or ECS service; a cooling-only
                ' network has no step work here.
                If fT_is_CH = True Or fT_is_ECS = True Then
                    m_perte_RESEAU_CHALEUR(flag_demande_ecs)
                End If

            Case 9

                ' DRV and FRIGO share one path: Mode 1 first gives scalar consumptions used to
                ' size the heat rejected by cooling, then Mode 2 books the share of demand that
                ' recovered heat does not cover.
                If fT_is_DRV = True Or fT_is_FRIGO = True Then
                    m_Consommation_Thermodyn(1)
                    ' Heat available for recovery is the cooling demand plus the recovered part of
                    ' the compressor input. Example: cooling 10, cooling consumption 3 and ft_Ret
                    ' 0.8 give 12.4.
                    reste_fournit_fr = fI_puis_a_fournir_fr + ft_Ret * fi_conso_THERMODYN_fr
                    ' Recovered heat covers the whole heating demand; the Mode 1 scalars are
                    ' cleared because the step is booked again in Mode 2 from the scaled arrays.
                    If reste_fournit_fr >= Me.fI_puis_a_fournir_ch Then
                        Me.fi_conso_THERMODYN_ch = 0
                        Me.fi_conso_THERMODYN_fr = 0
                        If fT_is_DRV = True Then
                            reste_fournit_fr_chaud = 0
                            ' For DRV none of the heating demand is booked on the COP; a FRIGO
                            ' books only the part above fT_Pn.
                            part_cop = 0
                        Else
                            ' Example: heating demand 12 and fT_Pn 10 leave 2 above nominal, so
                            ' part_cop = 2 / 12 ≈ 0.167; the zero test avoids dividing by a zero
                            ' demand.
                            reste_fournit_fr_chaud = Max(0, fI_puis_a_fournir_ch - fT_Pn)
                            If fI_puis_a_fournir_ch > 0 Then
                                part_cop = reste_fournit_fr_chaud / fI_puis_a_fournir_ch
                            Else
                                part_cop = 0
                            End If
                        End If

                        ' Scales each (building, zone) heating demand by part_cop into the DRV
                        ' array that Mode 2 reads.
                        For i = 1 To UBound(fi_puis_a_fournir_ch_z, 1)
                            For j = 1 To UBound(fi_puis_a_fournir_ch_z, 2)
                                fi_puis_a_fournir_DRV_ch_z(i, j) = fi_puis_a_fournir_ch_z(i, j) * part_cop
                            Next j
                        Next i

                        ' A copy, not the same array, so that later writes through
                        ' fi_puis_a_fournir_DRV_fr_z leave fI_puis_a_fournir_fr_z untouched.
                        fi_puis_a_fournir_DRV_fr_z = fI_puis_a_fournir_fr_z.Clone

                        ' Mode 2 books heating from the scaled array and cooling from the clone,
                        ' that is the full cooling demand.
                        m_Consommation_Thermodyn(2)
                        ' Rejection handed to the auxiliaries is the recoverable heat minus the
                        ' heating part still booked on the COP.
                        m_Consommation_auxiliaire_Thermodyn(cle_bat_ch, cle_bat_fr, reste_fournit_fr - reste_fournit_fr_chaud)
                    Else
                        ' Recovered heat falls short of the heating demand, so the roles swap: the
                        ' cooling demand is scaled and the full heating demand is booked.
                        Me.fi_conso_THERMODYN_ch = 0
                        Me.fi_conso_THERMODYN_fr = 0

                        If fT_is_DRV = True Then
                            reste_fournit_fr_chaud = 0
                            part_ch = 0
                        Else
                            ' Example: cooling demand 8 and fT_Pn_fr 6 give part_ch = 2 / 8 =
                            ' 0.25.
                            reste_fournit_fr_chaud = Max(0, fI_puis_a_fournir_fr - fT_Pn_fr)
                            If fI_puis_a_fournir_fr > 0 Then
                                part_ch = reste_fournit_fr_chaud / fI_puis_a_fournir_fr
                            Else
                                part_ch = 0
                            End If
                        End If
                        For i = 1 To UBound(fI_puis_a_fournir_fr_z, 1)
                            For j = 1 To UBound(fI_puis_a_fournir_fr_z, 2)
                                fi_puis_a_fournir_DRV_fr_z(i, j) = fI_puis_a_fournir_fr_z(i, j) * part_ch
                            Next j
                        Next i
                        ' A copy here too, so fi_puis_a_fournir_ch_z keeps the real demand.
                        fi_puis_a_fournir_DRV_ch_z = fi_puis_a_fournir_ch_z.Clone
                        m_Consommation_Thermodyn(2)
                        ' The rejection passed here is the heating demand that recovery leaves
                        ' uncovered, positive in this branch because reste_fournit_fr is below
                        ' fI_puis_a_fournir_ch.
                        m_Consommation_auxiliaire_Thermodyn(cle_bat_ch, cle_bat_fr, fI_puis_a_fournir_ch - reste_fournit_fr)
                    End If

                ElseIf fT_is_PACBE = True Then
                    ' PACBE books its full demands in Mode 0, then offsets heat drawn for heating
                    ' against heat rejected by cooling.
                    m_Consommation_Thermodyn()
                    Dim puis_reste_chaud_tot As Double
                    Dim puis_reste_froid_tot As Double
                    Dim valeur_chaud_froid_moy As Double
                    ' Heat rejected by cooling is demand × (1 + 1/EER) and heat drawn for heating
                    ' is demand × (1 − 1/COP); Max(0.0001, …) keeps the divisors above zero.
                    ' Example: cooling 10 at EER 2.5 gives 14, heating 8 at COP 4 gives 6.
                    puis_reste_froid_tot = (fI_puis_a_fournir_fr * (1 + 1 / Max(0.0001, fi_EER_corr)))
                    puis_reste_chaud_tot = Me.fI_puis_a_fournir_ch * (1 - 1 / Max(0.0001, fi_COP_corr))


                    ' The smaller flow times ft_Ret is matched on both sides. Continuing the
                    ' example, min(6, 14) × 0.8 = 4.8 leaves 1.2 for heating and 9.2 for cooling.
                    valeur_chaud_froid_moy = Min(Math.Abs(puis_reste_chaud_tot), Math.Abs(puis_reste_froid_tot)) * ft_Ret
                    fi_PACBE_reste_fournir_ch = puis_reste_chaud_tot - valeur_chaud_froid_moy
                    fi_PACBE_reste_fournir_fr = puis_reste_froid_tot - valeur_chaud_froid_moy

                    ' Only the cooling remainder feeds the auxiliary calculation and it is cleared
                    ' afterwards.
                    m_Consommation_auxiliaire_Thermodyn(cle_bat_ch, cle_bat_fr, fi_PACBE_reste_fournir_fr)
                    fi_PACBE_reste_fournir_fr = 0

                Else
                    ' Other heat pumps book full demand in Mode 0 and their auxiliaries without a
                    ' rejection term.
                    m_Consommation_Thermodyn()
                    m_Consommation_auxiliaire_Thermodyn(cle_bat_ch, cle_bat_fr)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Asks each ECS storage for its annual gross and recoverable losses, then sums them times
    ''' c_Nb_identique. Totals are zeroed first, so a generator without ECS reports 0.
    ''' m_Rendement_generation_ECS_an reads fi_Qgw_ecs_an for family 7, so for that family this must
    ''' run before it.
    ''' </summary>
    Friend Sub m_perte_stockages_an()
        Dim j As Short
        Me.fi_Qgw_ecs_an = 0
        Me.fI_Qgw_rec_an = 0
        Me.fi_Qgw_recupere_an = 0
        If Me.fT_is_ECS = True Then
            For j = 1 To Me.c_STOCKAGES_ECS.Count
                ' The storage computes its figures in this call; the sums below read what it has
                ' just stored.
                c_STOCKAGES_ECS(j).m_Pertes_brutes_pertes_recuperables_an(fT_duree_vacances_max_an)
                Me.fi_Qgw_ecs_an = Me.fi_Qgw_ecs_an + c_STOCKAGES_ECS(j).fI_Qgw_an * c_Nb_identique
                Me.fI_Qgw_rec_an = Me.fI_Qgw_rec_an + c_STOCKAGES_ECS(j).fI_Qgw_rec_an * Me.c_Nb_identique
                Me.fi_Qgw_recupere_an = Me.fi_Qgw_recupere_an + c_STOCKAGES_ECS(j).fi_Qgw_recupere_an * c_Nb_identique
            Next j
        End If
    End Sub
    ''' <summary>
    ''' Computes the generator's annual winter wall loss and splits it among buildings in
    ''' fI_Qpar_recupere_B_an by their share of annual demand. durecs_b_an is late-bound and read
    ''' from index 1; only its largest entry is used, as ECS run time. A loss arises only when
    ''' fT_Ind_VC_HVC is 0 and the family is 2, 6 or 8; every other case distributes 0.
    ''' </summary>
    Public Sub m_perte_parois_an(ByRef durecs_b_an)
        Dim i As Short
        Dim durecs_maxb_an As Double
        Dim Qpar_generateur_Hiver As Double
        Dim coeff_maintien As Double
        Dim Bgw_ecs_z As Double
        Dim Bgw_ch_z As Double
        Dim Bgw_z As Double

        durecs_maxb_an = 0
        For i = 1 To UBound(durecs_b_an)
            durecs_maxb_an = Max(durecs_maxb_an, durecs_b_an(i))
        Next i
        Select Case fT_Ind_VC_HVC
            Case 0
                If fi_is_ventilateur = True Then 'Si on fait ca on ventile tous les composants de l'installation si on a un ventilo sur le generateur ????? & Pas de différence entre zone ventilé et pas ventilé???
                    ' The wall-loss base is a fixed fraction of fT_QP0, larger when the generator
                    ' has a fan.
                    fI_Qpar = fT_QP0 * 0.75
                Else 'Sinon c'est qu'on ne met pas de ventilo pour accélérer le refroidissement
                    fI_Qpar = fT_QP0 * 0.5
                End If

                ' coeff_maintien raises the heating run-time estimate: 0.6 for a kept-warm
                ' generator instead of 0.3.
                If c_Maintenu = 1 Then
                    coeff_maintien = 0.6
                Else
                    coeff_maintien = 0.3
                End If
                Select Case fT_Type_generateur
                    Case 2, 6, 8
                        If fT_is_CH = True Then
                            ' Heating run time is the annual heating demand per unit times (1 +
                            ' coeff_maintien) over 30 % of fT_Pn, capped by the generation heating
                            ' duration. Example: demand 6000 over 2 units, coeff 0.3 and fT_Pn 20
                            ' give 3000 × 1.3 / 6 = 650 before the cap.
                            Bgw_ch_z = Min(VELLATRO_BIBLIO.OUT.Get_D_chauff_generation(fT_cle_id_generation), Somme_matrice2D(fI_puis_a_fournir_ch_z_an) / c_Nb_identique * (1 + coeff_maintien) / (0.3 * Me.fT_Pn))
                        End If
                        If Me.fT_is_ECS = True Then
                            If c_Maintenu = 1 Then
                                ' Kept warm: the generation duration less the longest vacation;
                                ' otherwise the duration scaled by the ECS hours net of usage
                                ' vacation over 8760. A negative result is clamped to 0 just
                                ' after.
                                Bgw_ecs_z = VELLATRO_BIBLIO.OUT.Get_D_chauff_generation(fT_cle_id_generation) - fT_duree_vacances_max_an
                            Else
                                Bgw_ecs_z = VELLATRO_BIBLIO.OUT.Get_D_chauff_generation(fT_cle_id_generation) * (durecs_maxb_an - fT_duree_vacances_usage) / 8760
                            End If
                            If Bgw_ecs_z < 0 Then Bgw_ecs_z = 0
                        End If
                        If fT_is_CH = True And fT_is_ECS = True Then
                            ' Combined service is capped at the generation duration so heating and
                            ' ECS time together cannot exceed it.
                            Bgw_z = Min(Bgw_ch_z + Bgw_ecs_z, VELLATRO_BIBLIO.OUT.Get_D_chauff_generation(fT_cle_id_generation))
                        ElseIf fT_is_CH = True Then
                            Bgw_z = Bgw_ch_z
                        ElseIf Me.fT_is_ECS Then
                            Bgw_z = Bgw_ecs_z
                        End If
                        ' Annual loss is 0.48 × fI_Qpar × run time × unit count.
                        Qpar_generateur_Hiver = 0.48 * (Me.fI_Qpar) * Bgw_z * c_Nb_identique

                    Case 3, 4, 5
                        Qpar_generateur_Hiver = 0
                End Select

            Case 1
                Qpar_generateur_Hiver = 0
        End Select

        ' Each building gets the loss times its share somme_matrice(…, i) over the total demand.
        ' Example: 300 out of 1000 gives 30 %. When the total is 0 the array keeps its previous
        ' values.
        If Me.fT_is_CH = True And Me.fT_is_ECS = True Then
            Dim nbrheuresgeneration_an As Double
            nbrheuresgeneration_an = Somme_matrice2D(fI_puis_a_fournir_ch_z_an) + Somme_matrice2D(fI_puis_a_fournir_ecs_z_an)
            If nbrheuresgeneration_an > 0 Then
                For i = 1 To UBound(fI_puis_a_fournir_ch_z_an, 1)
                    Me.fI_Qpar_recupere_B_an(i) = Qpar_generateur_Hiver * ((somme_matrice(fI_puis_a_fournir_ecs_z_an, i) + somme_matrice(fI_puis_a_fournir_ch_z_an, i)) / nbrheuresgeneration_an)
                Next i
            End If
        ElseIf Me.fT_is_CH = True Then
            Dim nbrheuresgeneration_an As Double
            nbrheuresgeneration_an = Somme_matrice2D(fI_puis_a_fournir_ch_z_an)
            If nbrheuresgeneration_an > 0 Then
                For i = 1 To UBound(fI_puis_a_fournir_ch_z_an, 1)
                    Me.fI_Qpar_recupere_B_an(i) = Qpar_generateur_Hiver * (somme_matrice(fI_puis_a_fournir_ch_z_an, i) / nbrheuresgeneration_an)
                Next i
            End If
        ElseIf Me.fT_is_ECS = True Then
            Dim nbrheuresgeneration_an As Double
            nbrheuresgeneration_an = Somme_matrice2D(fI_puis_a_fournir_ecs_z_an)
            If nbrheuresgeneration_an > 0 Then
                For i = 1 To UBound(fI_puis_a_fournir_ecs_z_an, 1)
                    Me.fI_Qpar_recupere_B_an(i) = Qpar_generateur_Hiver * (somme_matrice(fI_puis_a_fournir_ecs_z_an, i) / nbrheuresgeneration_an)
                Next i
            End If

        End If

    End Sub
    ''' <summary>
    ''' Adds the annual auxiliary electricity of a combustion generator to
    ''' fI_Consommation_Qcirg_z_an: fT_Pcirg times the equivalent full-power hours (demand / fT_Pn),
    ''' divided by 1000, first for heating and then for ECS. Example: fT_Pcirg 150, demand 2000 and
    ''' fT_Pn 20 give 150 × 100 / 1000 = 15. Values are added and never reset here, so each call
    ''' adds again.
    ''' </summary>
    Public Sub m_consommation_auxilliaires_GENERATEUR_COMBUSTION_ch_ecs_an()
        Dim i As Short
        Dim j As Short
        Dim puissance_auxiliaire As Double
        ' The sum test skips a service that has no annual demand.
        If Somme_matrice2D(Me.fI_puis_a_fournir_ch_z_an) > 0 Then
            For i = 1 To UBound(fI_puis_a_fournir_ch_z_an, 1)
                For j = 1 To UBound(fI_puis_a_fournir_ch_z_an, 2)
                    fI_Consommation_Qcirg_z_an(i, j) = fI_Consommation_Qcirg_z_an(i, j) + (fT_Pcirg) * fI_puis_a_fournir_ch_z_an(i, j) / fT_Pn / 1000
                Next j
            Next i
        End If
        If Somme_matrice2D(Me.fI_puis_a_fournir_ecs_z_an) > 0 Then
            For i = 1 To UBound(fI_puis_a_fournir_ecs_z_an, 1)
                For j = 1 To UBound(fI_puis_a_fournir_ecs_z_an, 2)
                    puissance_auxiliaire = fT_Pcirg * fI_puis_a_fournir_ecs_z_an(i, j) / fT_Pn / 1000
                    fI_Consommation_Qcirg_z_an(i, j) = fI_Consommation_Qcirg_z_an(i, j) + puissance_auxiliaire
                Next j
            Next i
        End If
    End Sub
    ''' <summary>
    ''' Standby loss of an electric generator for one step. Subtype 2 derives an auxiliary power,
    ''' from fT_Pn when c_cce is -1, and raises it with a temperature factor to the power 1.25;
    ''' subtype 3 has none; other subtypes keep the previous fi_Qg. The result is scaled by unit
    ''' count and heating-season flag and, when FLAG_ENV_ThE is True, added to fi_Qq_an.
    ''' </summary>
    Private Sub m_perte_GENERATEUR_EFFET_JOULE()
        Dim puissance_auxiliaire As Double

        If fT_Spe_Type_Generateur = 2 Then
            If Me.c_cce = -1 Then
                ' Example: fT_Pn 5 gives 170 + 0.023 × 5000 = 285.
                puissance_auxiliaire = 170 + 0.023 * fT_Pn * 1000
            Else
                puissance_auxiliaire = 1000 * c_cce / 24 ' On passe d'une consommation donné par jour à une valeur valable à l'heure.
            End If
            ' With fT_Twhg 70 the factor (70 − 20) / 50 is 1, so 285 gives 285^1.25 / 1000 ≈ 1.17.
            Me.fi_Qg = ((puissance_auxiliaire * (fT_Twhg - 20) / 50) ^ 1.25 / 1000)
        ElseIf fT_Spe_Type_Generateur = 3 Then
            fi_Qg = 0
        End If
        ' Multiplying by Flag_Saison_chauffe zeroes the loss outside the heating season.
        fi_Qg = fi_Qg * c_Nb_identique * VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe 'A la base j'ai mis la consommation saisonnière
        If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True Then
            Me.fi_Qq_an = Me.fi_Qq_an + Me.fi_Qg
        End If
    End Sub

    ''' <summary>
    ''' Derives the COP and EER correction factors of a heat pump. An impact factor and a floor flag
    ''' come from c_Absorption for subtype 3 or from c_Compression_Chaud / c_Compression_Froid
    ''' otherwise, and some codes also overwrite c_Loi_eau_* and c_Regulation_* in the persisted
    ''' configuration. Then fT_Ccop = water law × regulation × impact for heating (or the
    ''' temperature-bin result when ft_COP_Saisonnier is 1) and fT_CEER likewise for cooling. A code
    ''' not listed keeps impact 0, which makes the factor 0.
    ''' </summary>
    Friend Sub m_init_THERMODYN()
        fT_Part_Global_totale_fr = 1

        fT_Pv = 0
        Me.ft_COP_Saisonnier = 0
        ft_Impact_air_eau_ext_ch = 0
        fT_plancher = 0
        ft_Impact_air_eau_ext_fr = 0
        fT_plancher = 0
        ' Absorption units take heating factors only in modes 1 and 3, whereas compression units
        ' test fT_is_CH, which mode 4 also sets.
        If fT_Spe_Type_Generateur = 3 Then '----Absorption----'
            If c_Mode_production = 1 Or c_Mode_production = 3 Then
                Select Case Me.c_Absorption
                    Case 0 'eau glycolee/eau
                        Me.ft_COP_Saisonnier = 0
                        Me.ft_Impact_air_eau_ext_ch = 1.0#
                        ' With the water law off, no floor flag and regulation forced to 1, code 0
                        ' yields fT_Ccop = 1.0 × 0.85 × 1.0 = 0.85.
                        Me.c_Loi_eau_ch = 0
                        fT_plancher = 0
                        Me.c_Regulation_ch = 1 '"Aucune regulation

                    Case 1 'eau glycolee/eau avec VT
                        ' Seasonal flag 1 with impact 0: the impact is recomputed from temperature
                        ' bins further down.
                        Me.ft_COP_Saisonnier = 1
                        Me.ft_Impact_air_eau_ext_ch = 0.0#
                    Case 2 'eau glycolee/eau pour installation de plancher ra
                        fT_plancher = 1
                        Me.ft_COP_Saisonnier = 1
                        Me.ft_Impact_air_eau_ext_ch = 0.0#
                    Case 3 'air/air
                        Me.ft_COP_Saisonnier = 0
                        Me.ft_Impact_air_eau_ext_ch = 1
                    Case 4 'groupe à eau standard
                        Me.ft_COP_Saisonnier = 0
                        Me.ft_Impact_air_eau_ext_ch = 1.1
                    Case 5 'UTA air/air
                        Me.ft_COP_Saisonnier = 0
                        Me.ft_Impact_air_eau_ext_ch = 1.0#
                    Case 6 'UTA eau glycolee/air pour installation de plancher
                        fT_plancher = 1
                        Me.ft_COP_Saisonnier = 0
                        Me.ft_Impact_air_eau_ext_ch = 1.1
                End Select
            End If

            If fT_is_FR = True Then
                Select Case Me.c_Absorption
                    Case 0 'eau glycolee/eau
                        Me.ft_Impact_air_eau_ext_fr = 1.0#
                        Me.c_Loi_eau_fr = 0
                        fT_plancher = 0
                        Me.c_Regulation_fr = 1 '"Aucune regulation

                    Case 1 'eau glycolee/eau avec VT
                        Me.ft_Impact_air_eau_ext_fr = 1.1
                    Case 2 'eau glycolee/eau pour installation de plancher ra
                        fT_plancher = 1
                        Me.c_Loi_eau_fr = 0
                        Me.ft_Impact_air_eau_ext_fr = 1.1
                        Me.c_Loi_eau_fr = 0
                    Case 3 'air/air
                        Me.ft_Impact_air_eau_ext_fr = 1.0#
                    Case 4 'groupe à eau standard
                        Me.ft_Impact_air_eau_ext_fr = 1.0#
                    Case 5 'UTA air/air
                        fT_plancher = 1
                        Me.ft_Impact_air_eau_ext_fr = 1.0#
                    Case 6 'UTA eau glycolee/air pour installation
                        fT_plancher = 1
                        Me.ft_Impact_air_eau_ext_fr = 1.0#
                End Select
            End If
        Else
            If Me.fT_is_CH = True Then
                Select Case Me.c_Compression_Chaud
                    Case 0 'eau glycolee/eau
                        Me.ft_COP_Saisonnier = 0
                        Me.ft_Impact_air_eau_ext_ch = 1.0#
                        ' Same forcing as absorption code 0, so compression code 0 also yields
                        ' fT_Ccop 0.85.
                        Me.c_Loi_eau_ch = 0
                        fT_plancher = 0
                        Me.c_Regulation_ch = 1 '"Aucune regulation

                    Case 1 'eau glycolee/eau avec VT
                        Me.c_Loi_eau_ch = 0
                        Me.ft_COP_Saisonnier = 1
                        Me.ft_Impact_air_eau_ext_ch = 0.0#
                    Case 2 'eau glycolee/air
                        Me.c_Loi_eau_ch = 0
                        Me.ft_COP_Saisonnier = 0
                        Me.ft_Impact_air_eau_ext_ch = 1.0#
                    Case 3 'eau glycolee/air avec VT
                        Me.c_Loi_eau_ch = 0
                        Me.ft_COP_Saisonnier = 0
                        Me.ft_Impact_air_eau_ext_ch = 1.1
                    Case 4 'eau glycolee/eau pour installation de plancher ra
                        Me.ft_COP_Saisonnier = 1
                        Me.ft_Impact_air_eau_ext_ch = 0.0#
                    Case 5 'eau glycolee/eau pour installation de plancher ra
                        Me.ft_COP_Saisonnier = 0
                        Me.ft_Impact_air_eau_ext_ch = 1.0#
                    Case 6 'eau glycolee/eau pour installation de plancher ra
                        fT_plancher = 1
                        Me.ft_COP_Saisonnier = 1
                        Me.ft_Impact_air_eau_ext_ch = 0.0#
                    Case 7 'eau glycolee/air pour installation de plancher chauffant
                        fT_plancher = 1
                        Me.ft_COP_Saisonnier = 0
                        Me.ft_Impact_air_eau_ext_ch = 1.0#
                    Case 8 'eau/eau
                        Me.c_Loi_eau_ch = 0
                        Me.ft_COP_Saisonnier = 0
                        Me.ft_Impact_air_eau_ext_ch = 1.0#
                    Case 9 'eau/eau avec ventilo
                        Me.c_Loi_eau_ch = 0
                        Me.ft_COP_Saisonnier = 0
                        Me.ft_Impact_air_eau_ext_ch = 1.05
                    Case 10 'eau/air
                        Me.ft_COP_Saisonnier = 0
                        Me.ft_Impact_air_eau_ext_ch = 1.0#
                    Case 11 'eau/air  avec ventilo
                        Me.ft_COP_Saisonnier = 0
                        Me.ft_Impact_air_eau_ext_ch = 1.1
                    Case 12 'eau/eau pour installation de plancher rayonnant
                        fT_plancher = 1
                        Me.ft_COP_Saisonnier = 0
                        Me.ft_Impact_air_eau_ext_ch = 1.0#
                    Case 13 'eau/air pour installation de plancher chauffant r
                        fT_plancher = 1
                        Me.ft_COP_Saisonnier = 0
                        Me.ft_Impact_air_eau_ext_ch = 1.1
                    Case 14 'air/eau
                        Me.ft_COP_Saisonnier = 0
                        Me.ft_Impact_air_eau_ext_ch = 1.1
                    Case 15  'air/eau pour installation de plancher chauffant ra
                        fT_plancher = 1
                        Me.ft_COP_Saisonnier = 0
                        Me.ft_Impact_air_eau_ext_ch = 1.1
                    Case 16 'air/air
                        Me.c_Loi_eau_ch = 0
                        Me.ft_COP_Saisonnier = 0
                        Me.ft_Impact_air_eau_ext_ch = 1.1
                    Case 17 'air/air avec VT
                        Me.c_Loi_eau_ch = 0
                        Me.ft_COP_Saisonnier = 1
                        Me.ft_Impact_air_eau_ext_ch = 0.0#
                    Case 18 'monosplit air/air
                        Me.ft_COP_Saisonnier = 0
                        Me.ft_Impact_air_eau_ext_ch = 1.0#
                    Case 19 'bibloc-acp
                        fT_plancher = 1
                        Me.ft_COP_Saisonnier = 0
                        Me.ft_Impact_air_eau_ext_ch = 1.0#
                End Select

            End If

            If fT_is_FR = True Then
                Select Case Me.c_Compression_Froid
                    Case 0 'eau glycolee/eau
                        Me.ft_Impact_air_eau_ext_fr = 0.9
                        Me.c_Loi_eau_fr = 0
                        fT_plancher = 0
                        Me.c_Regulation_fr = 1 '"Aucune regulation
                    Case 1 'eau glycolee/eau avec VT
                        Me.c_Loi_eau_fr = 0
                        Me.ft_Impact_air_eau_ext_fr = 1.1
                    Case 2 'eau glycolee/air
                        Me.c_Loi_eau_fr = 0
                        Me.ft_Impact_air_eau_ext_fr = 1.0#
                    Case 3 'eau glycolee/air avec VT
                        Me.c_Loi_eau_fr = 0
                        Me.ft_Impact_air_eau_ext_fr = 0.9
                    Case 4 'eau glycolee/eau pour installation de plancher ra
                        Me.ft_Impact_air_eau_ext_fr = 1.1
                    Case 5 'eau glycolee/eau pour installation de plancher ra
                        Me.c_Loi_eau_fr = 0
                        Me.ft_Impact_air_eau_ext_fr = 1.1
                    Case 6  'eau glycolee/eau pour installation de plancher ra
                        Me.c_Loi_eau_fr = 0
                        Me.ft_Impact_air_eau_ext_fr = 1.0#
                    Case 7 'eau glycolee/air pour installation de plancher chauffant
                        Me.c_Loi_eau_fr = 0
                        Me.ft_Impact_air_eau_ext_fr = 1.05
                    Case 8 'eau/eau
                        Me.ft_Impact_air_eau_ext_fr = 1.0#
                    Case 9 'eau/eau avec ventilo
                        Me.ft_Impact_air_eau_ext_fr = 1.0#
                    Case 10 'eau/air
                        Me.ft_Impact_air_eau_ext_fr = 1.0#
                    Case 11 'eau/air  avec ventilo
                        Me.ft_Impact_air_eau_ext_fr = 1.0#
                    Case 12 'eau/eau pour installation de plancher rayonnant
                        Me.c_Loi_eau_fr = 0
                        Me.ft_Impact_air_eau_ext_fr = 1.1
                    Case 13 'eau/air pour installation de plancher chauffant r
                        Me.c_Loi_eau_fr = 0
                        Me.ft_Impact_air_eau_ext_fr = 1.1
                    Case 14 'air/eau
                        Me.ft_Impact_air_eau_ext_fr = 1.0#
                    Case 15  'air/eau pour installation de plancher chauffant ra
                        Me.ft_Impact_air_eau_ext_fr = 1.0#
                End Select
            End If
        End If
        ' fT_Pn is set here only for a heating generator; cooling power goes to fT_Pn_fr below.
        If fT_is_CH = True Then
            fT_Pn = c_Pnom
            If (fT_plancher = 1) Then
                ' A regulation code outside the table keeps the previous fT_regul_ch, which is 0
                ' after Clear.
                Select Case (Me.c_Regulation_ch)
                    Case 1 '"P.C.E fixe
                        fT_regul_ch = 0.95

                    Case 2, 3 '"P.P.I  CCC continue, "Programmable
                        fT_regul_ch = 1.05
                End Select
            Else
                Select Case (c_Regulation_ch)
                    Case 1 '"P.C.E fixe
                        fT_regul_ch = 0.85

                    Case 2 '"P.P.I  CCC continue

                        fT_regul_ch = 0.95

                    Case 3 '"Programmable

                        fT_regul_ch = 1.05

                End Select
            End If
            If (c_Loi_eau_ch = 1) Then '"Oui Loi d'eau
                fT_eau_ch = 1.05
            Else

                fT_eau_ch = 1.0#

            End If
            ' Example: floor heating, regulation 2, water law on and impact 1.1 give 1.05 × 1.05 ×
            ' 1.1 ≈ 1.213.
            If (ft_COP_Saisonnier = 0) Then
                fT_Ccop = fT_eau_ch * fT_regul_ch * ft_Impact_air_eau_ext_ch
            Else
                '--------------------------------'
                ' Ajout du 15 janvier 2007
                '--------------------------------'
                ' Paragraphe ajouté suite au document LE 07157 "COP saisonnier et correction climatique"
                ft_COP_m7_degiv = c_COP_m7_degiv
                ' -1 means the COP at θ = −7 of m_Calcul_fT_Ccop was not given: the value without
                ' defrost is taken as 0.8 × c_COP_nom and the value with defrost as 0.93 of that,
                ' so c_COP_nom 3.5 gives 2.8 and 2.604. Otherwise the no-defrost value is derived
                ' back from the given one.
                If (c_COP_m7_degiv = -1) Then
                    ft_COP_m7_ssdegiv = 0.8 * c_COP_nom
                    ft_COP_m7_degiv = 0.93 * ft_COP_m7_ssdegiv
                Else
                    ft_COP_m7_ssdegiv = ft_COP_m7_degiv / 0.93
                End If
                ' Must follow the setting of fT_eau_ch and fT_regul_ch, which the called method
                ' multiplies into fT_Ccop.
                Call m_Calcul_Thermodyn_Impact_air_eau_ext_ch()
            End If


        End If
        If (fT_is_FR = True) Then
            ' reg and eau start at 0, so an unlisted regulation code gives fT_CEER 0.
            Dim reg As Double
            Dim eau As Double
            fT_Pn_fr = c_Pnom_fr
            If (fT_plancher = 1) Then
                Select Case (c_Regulation_fr)
                    Case 1 '"P.C.E fixe
                        reg = 0.95

                    Case 2, 3 '"P.P.I  CCC continue, "Programmable
                        reg = 1.05
                End Select
            Else
                Select Case c_Regulation_fr
                    Case 1 '"P.C.E fixe
                        reg = 0.85

                    Case 2 '"P.P.I  CCC continue
                        reg = 0.95

                    Case 3 '"Programmable
                        reg = 1.05
                End Select
            End If
            If (c_Loi_eau_fr = 1) Then '"Oui Loi d'eau

                eau = 1.05

            Else

                eau = 1

            End If
            Me.fT_CEER = eau * reg * (ft_Impact_air_eau_ext_fr)
        End If
        ' Outside project mode the user-corrected values are used; m_Consommation_Thermodyn makes
        ' the same choice again on each call.
        If VELLATRO_BIBLIO.CLIMAT.fT_calcul_projet = 0 Then
            fi_COP_corr = Me.c_COP_corr
            fi_EER_corr = Me.c_EER_corr
        End If

    End Sub

    ''' <summary>
    ''' Computes the seasonal impact as Σ COP(θ) × weight(θ) / c_COP_nom over eight 2.5-degree bins
    ''' centred from -3.75 to 13.75. Each climate table's weights add up to 1, so the result is a
    ''' weighted mean ratio to the nominal COP; a zone other than H1 to H3 gives weights 0 and an
    ''' impact of 0.
    ''' </summary>
    Private Sub m_Calcul_Thermodyn_Impact_air_eau_ext_ch()
        Dim moyenne_ponderee As Double
        Dim tab_temperature(8) As Double
        Dim i As Short

        ' COP at θ = 3 read on the line from ft_COP_m7_degiv at -7 to c_COP_nom at 7, then lowered
        ' by 4 %. Example: 3.5 and 2.604 give 3.5 − 0.896 × 4/14 = 3.244, then 3.114.
        Me.fT_cop_p3 = 0.96 * ((c_COP_nom - ft_COP_m7_degiv) * -4 / 14 + c_COP_nom)
        tab_temperature(1) = -3.75
        tab_temperature(2) = -1.25
        tab_temperature(3) = 1.25
        tab_temperature(4) = 3.75
        tab_temperature(5) = 6.25
        tab_temperature(6) = 8.75
        tab_temperature(7) = 11.25
        tab_temperature(8) = 13.75
        ft_Impact_air_eau_ext_ch = 0
        For i = 1 To 8

            moyenne_ponderee = m_Calcul_fT_Ccop(tab_temperature(i)) * m_Calcul_Thermodyn_Coeff_theta(tab_temperature(i)) / c_COP_nom
            ft_Impact_air_eau_ext_ch = ft_Impact_air_eau_ext_ch + moyenne_ponderee
        Next i
        ft_Impact_air_eau_ext_ch = ft_Impact_air_eau_ext_ch
        ' Same product as the non-seasonal branch, now with the computed impact.
        Me.fT_Ccop = fT_eau_ch * fT_regul_ch * ft_Impact_air_eau_ext_ch

    End Sub
    ''' <summary>
    ''' Piecewise-linear COP against outside temperature θ: from ft_COP_m7_degiv at -7 to fT_cop_p3
    ''' at 3, from fT_cop_p3 to c_COP_nom at 7, then rising above 7 with slope (c_COP_nom −
    ''' ft_COP_m7_ssdegiv) / 14. Example with 3.5, 2.604 and 3.114: θ = 1.25 gives 2.604 + 0.051 ×
    ''' 8.25 ≈ 3.025. fT_cop_p3 must be set before the first call.
    ''' </summary>
    Private Function m_Calcul_fT_Ccop(ByRef theta As Double) As Double
        If (theta >= 7) Then
            m_Calcul_fT_Ccop = (c_COP_nom - ft_COP_m7_ssdegiv) / 14 * (theta - 7) + c_COP_nom
        ElseIf (theta >= 3 And theta < 7) Then
            m_Calcul_fT_Ccop = (c_COP_nom - fT_cop_p3) / 4 * (theta - 7) + c_COP_nom
        ElseIf (theta < 3) Then
            m_Calcul_fT_Ccop = (fT_cop_p3 - ft_COP_m7_degiv) / 10 * (theta + 7) + ft_COP_m7_degiv
        End If
    End Function
    ''' <summary>
    ''' Weight of the 2.5-degree bin holding θ, from a table chosen by the first two characters of
    ''' CLIMAT.Zone_climatique. θ outside -5 to 15, or an unmatched zone, returns 0.
    ''' </summary>
    Private Function m_Calcul_Thermodyn_Coeff_theta(ByRef theta As Double) As Double
        Dim tab_coeff_theta(12, 6) As Double
        Select Case Mid(CLIMAT.Zone_climatique, 1, 2)
            'Dans zone mixtes on prend la fiche H1 par defaut (sans plus de precisions)
            Case "H1"
                ' Example: θ = 6.25 falls in [5, 7.5) and weighs 0.24 here, 0.29 for H2.
                If (theta >= -5 And theta < -2.5) Then
                    m_Calcul_Thermodyn_Coeff_theta = 0.03
                ElseIf (theta >= -2.5 And theta < 0) Then
                    m_Calcul_Thermodyn_Coeff_theta = 0.05
                ElseIf (theta >= 0 And theta < 2.5) Then
                    m_Calcul_Thermodyn_Coeff_theta = 0.2
                ElseIf (theta >= 2.5 And theta < 5) Then
                    m_Calcul_Thermodyn_Coeff_theta = 0.26
                ElseIf (theta >= 5 And theta < 7.5) Then
                    m_Calcul_Thermodyn_Coeff_theta = 0.24
                ElseIf (theta >= 7.5 And theta < 10) Then
                    m_Calcul_Thermodyn_Coeff_theta = 0.13
                ElseIf (theta >= 10 And theta < 12.5) Then
                    m_Calcul_Thermodyn_Coeff_theta = 0.07
                ElseIf (theta >= 12.5 And theta < 15) Then
                    m_Calcul_Thermodyn_Coeff_theta = 0.02
                End If
            Case "H2"
                If (theta >= -5 And theta < -2.5) Then
                    m_Calcul_Thermodyn_Coeff_theta = 0
                ElseIf (theta >= -2.5 And theta < 0) Then
                    m_Calcul_Thermodyn_Coeff_theta = 0.05
                ElseIf (theta >= 0 And theta < 2.5) Then
                    m_Calcul_Thermodyn_Coeff_theta = 0.06
                ElseIf (theta >= 2.5 And theta < 5) Then
                    m_Calcul_Thermodyn_Coeff_theta = 0.17
                ElseIf (theta >= 5 And theta < 7.5) Then
                    m_Calcul_Thermodyn_Coeff_theta = 0.29
                ElseIf (theta >= 7.5 And theta < 10) Then
                    m_Calcul_Thermodyn_Coeff_theta = 0.27
                ElseIf (theta >= 10 And theta < 12.5) Then
                    m_Calcul_Thermodyn_Coeff_theta = 0.13
                ElseIf (theta >= 12.5 And theta < 15) Then
                    m_Calcul_Thermodyn_Coeff_theta = 0.03

                End If
            Case "H3"
                If (theta >= -5 And theta < -2.5) Then
                    m_Calcul_Thermodyn_Coeff_theta = 0
                ElseIf (theta >= -2.5 And theta < 0) Then
                    m_Calcul_Thermodyn_Coeff_theta = 0

                ElseIf (theta >= 0 And theta < 2.5) Then
                    m_Calcul_Thermodyn_Coeff_theta = 0

                ElseIf (theta >= 2.5 And theta < 5) Then
                    m_Calcul_Thermodyn_Coeff_theta = 0.06

                ElseIf (theta >= 5 And theta < 7.5) Then
                    m_Calcul_Thermodyn_Coeff_theta = 0.2

                ElseIf (theta >= 7.5 And theta < 10) Then
                    m_Calcul_Thermodyn_Coeff_theta = 0.41

                ElseIf (theta >= 10 And theta < 12.5) Then
                    m_Calcul_Thermodyn_Coeff_theta = 0.26
                ElseIf (theta >= 12.5 And theta < 15) Then
                    m_Calcul_Thermodyn_Coeff_theta = 0.07

                End If
        End Select
    End Function

    ''' <summary>
    ''' Books heat-pump consumption as demand / corrected COP or EER. Mode 0 adds the full step
    ''' arrays to the annual consumption and to the COP/EER totals; Mode 1 only sets the scalars
    ''' fi_conso_THERMODYN_ch/fr; Mode 2 books the DRV arrays prepared by m_perte_conso_Horaire.
    ''' Annual additions happen only when CLIMAT.FLAG_ENV_ThE is True, and Max(0.0001, …) keeps each
    ''' divisor positive.
    ''' </summary>
    Friend Sub m_Consommation_Thermodyn(Optional ByRef Mode_calcul As Short = 0)
        Dim ii As Short
        Dim jj As Short
        If fT_is_CH = True Then
            ' Project mode uses fT_Ccop × c_COP_nom from m_init_THERMODYN; example: 0.85 and 3.5
            ' give 2.975.
            If VELLATRO_BIBLIO.CLIMAT.fT_calcul_projet = 1 Then
                fi_COP_corr = fT_Ccop * Me.c_COP_nom
            Else
                fi_COP_corr = c_COP_corr

            End If
            If Mode_calcul = 1 Then

                ' Warns when the zone arrays exceed the step scalar by more than 1, meaning the
                ' per-zone split does not match the total.
                If Somme_matrice2D(fi_puis_a_fournir_ch_z) - fI_puis_a_fournir_ch > 1 Then MsgBox("Probleme de répartition ")

                ' Example: demand 12 at COP 3 gives 4.
                fi_conso_THERMODYN_ch = fI_puis_a_fournir_ch / Max(0.0001, fi_COP_corr)
            ElseIf Mode_calcul = 0 Then

                If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True Then

                    For ii = 1 To UBound(fi_puis_a_fournir_ch_z, 1)
                        For jj = 1 To UBound(fi_puis_a_fournir_ch_z, 2)
                            fI_consommation_ch_z_an(ii, jj) = fI_consommation_ch_z_an(ii, jj) + fi_puis_a_fournir_ch_z(ii, jj) / Max(0.0001, fi_COP_corr)
                            Me.fi_COP_CONSO_an = Me.fi_COP_CONSO_an + fi_puis_a_fournir_ch_z(ii, jj) / Max(0.0001, fi_COP_corr)
                            Me.fi_COP_EF_an = Me.fi_COP_EF_an + fi_puis_a_fournir_ch_z(ii, jj)
                        Next jj
                    Next ii

                End If
            ElseIf Mode_calcul = 2 Then
                If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True Then

                    For ii = 1 To UBound(fi_puis_a_fournir_DRV_ch_z, 1)
                        For jj = 1 To UBound(fi_puis_a_fournir_DRV_ch_z, 2)
                            fI_consommation_ch_z_an(ii, jj) = fI_consommation_ch_z_an(ii, jj) + fi_puis_a_fournir_DRV_ch_z(ii, jj) / Max(0.0001, fi_COP_corr)
                            Me.fi_COP_CONSO_an = Me.fi_COP_CONSO_an + fi_puis_a_fournir_DRV_ch_z(ii, jj) / Max(0.0001, fi_COP_corr)
                            ' The delivered total takes the full zone demand while the consumption
                            ' takes only the scaled DRV share.
                            Me.fi_COP_EF_an = Me.fi_COP_EF_an + fi_puis_a_fournir_ch_z(ii, jj)
                        Next jj
                    Next ii
                End If
            End If
        End If

        If fT_is_FR = True Then


            ' Paragraphe ajouté suite au document LE 07157 "COP saisonnier et correction climatique"
            If VELLATRO_BIBLIO.CLIMAT.fT_calcul_projet = 1 Then
                fi_EER_corr = Me.fT_CEER * Me.c_EER_nom
            Else
                fi_EER_corr = c_EER_corr

            End If
            If Mode_calcul = 1 Then
                If Somme_matrice2D(fI_puis_a_fournir_fr_z) - fI_puis_a_fournir_fr > 1 Then MsgBox("Probleme de répartition ")

                fi_conso_THERMODYN_fr = fI_puis_a_fournir_fr / Max(0.0001, fi_EER_corr)

            ElseIf Mode_calcul = 0 Then
                If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True Then
                    ' Cooling adds nothing in a step without positive cooling demand.
                    If (Me.fI_puis_a_fournir_fr > 0) Then
                        For ii = 1 To UBound(fI_puis_a_fournir_fr_z, 1)
                            For jj = 1 To UBound(fI_puis_a_fournir_fr_z, 2)
                                fI_consommation_fr_z_an(ii, jj) = fI_consommation_fr_z_an(ii, jj) + fI_puis_a_fournir_fr_z(ii, jj) / Max(0.0001, fi_EER_corr)
                                Me.fi_EER_CONSO_an = Me.fi_EER_CONSO_an + fI_puis_a_fournir_fr_z(ii, jj) / Max(0.0001, fi_EER_corr)
                                Me.fi_EER_EF_an = Me.fi_EER_EF_an + fI_puis_a_fournir_fr_z(ii, jj)
                            Next jj
                        Next ii

                    End If
                End If


            ElseIf Mode_calcul = 2 Then
                If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True Then
                    If (Me.fI_puis_a_fournir_fr > 0) Then
                        For ii = 1 To UBound(fi_puis_a_fournir_DRV_fr_z, 1)
                            For jj = 1 To UBound(fi_puis_a_fournir_DRV_fr_z, 2)
                                fI_consommation_fr_z_an(ii, jj) = fI_consommation_fr_z_an(ii, jj) + fi_puis_a_fournir_DRV_fr_z(ii, jj) / Max(0.0001, fi_EER_corr)
                                Me.fi_EER_CONSO_an = Me.fi_EER_CONSO_an + fi_puis_a_fournir_DRV_fr_z(ii, jj) / Max(0.0001, fi_EER_corr)
                                Me.fi_EER_EF_an = Me.fi_EER_EF_an + fI_puis_a_fournir_fr_z(ii, jj)
                            Next jj
                        Next ii
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Adds one step of substation loss to fI_Qss_an. Tss blends fT_Tprs and a second temperature
    ''' with weight fT_Dss; the loss coefficient grows with the cube root of fT_Pn / 1000 and
    ''' applies to Tss − 20. Example, exchanger type 1: 0.6 × 105 + 0.4 × 70 = 91; fT_Bss 4.9 and
    ''' fT_Pn 1000 give 4.9 × 71 / 1000 ≈ 0.35 per unit.
    ''' </summary>
    Friend Sub m_perte_RESEAU_CHALEUR(ByRef flag_demande_ecs As Short)

        Dim Tss As Double
        Dim bSS As Double

        ' A step with ECS demand uses 70 as the second temperature, otherwise fT_TWh_ss.
        If flag_demande_ecs = 1 Then
            Tss = fT_Dss * fT_Tprs + (1 - fT_Dss) * 70
        Else
            Tss = fT_Dss * fT_Tprs + (1 - fT_Dss) * fT_TWh_ss

        End If

        bSS = Me.fT_Bss * (Me.fT_Pn / 1000) ^ (1 / 3)

        ' Added only when FLAG_ENV_ThE is True; m_Consommation_Energie_reseau_chaleur_an later
        ' shares the total between heating and ECS.
        If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True Then
            Me.fI_Qss_an = Me.fI_Qss_an + bSS * (Tss - 20) / 1000 * Me.c_Nb_identique
        End If
    End Sub

    ''' <summary>
    ''' Electric auxiliaries of a heat pump for one step, written into fI_Consommation_Qcirg_z and
    ''' finally added to the annual array. Running auxiliaries are demand × 0.08 × (COP − c) / COP,
    ''' with c = 1, 0.8 or 0.9 by subtype and 0 otherwise; cooling uses 0.08 × (EER + c) / EER.
    ''' Standby auxiliaries (Tmf × power / COP) are added when a service has no demand, and
    ''' absorption units add 1 % of power. cle_bat_ch and cle_bat_fr must be 2D and indexed like the
    ''' demand arrays.
    ''' </summary>
    Friend Sub m_Consommation_auxiliaire_Thermodyn(ByRef cle_bat_ch As Object, ByRef cle_bat_fr As Object, Optional ByVal rejet_DRV_THERMO_PACBE As Double = 0)
        Dim Tmf As Double
        Dim ii As Short
        Dim jj As Short
        Dim coeff_part_charge_2 As Single

        If fT_Spe_Type_Generateur = 1 Then
            coeff_part_charge_2 = 1
        ElseIf fT_Spe_Type_Generateur = 2 Then
            coeff_part_charge_2 = 0.8
        ElseIf fT_Spe_Type_Generateur = 3 Then
            coeff_part_charge_2 = 0.9
        End If
        If c_Mode_production = 1 Then
            If c_Auxiliaire_ext = 2 Then
                If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True Then


                    For ii = 1 To UBound(fi_puis_a_fournir_ch_z, 1)
                        For jj = 1 To UBound(fi_puis_a_fournir_ch_z, 2)

                            ' Example: COP 3 and c 1 give 0.08 × 2 / 3 ≈ 0.053, so demand 10 gives
                            ' 0.53, times the building key and season flag. The inner Max keeps
                            ' COP − c positive. This assigns rather than adds, relying on the step
                            ' reset.
                            fI_Consommation_Qcirg_z(ii, jj) = (cle_bat_ch(ii, jj) * VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe) * fi_puis_a_fournir_ch_z(ii, jj) / Max(0.0001, fi_COP_corr / ((0.08 * (Max(coeff_part_charge_2 + 0.001, fi_COP_corr) - coeff_part_charge_2))))
                            Me.fi_COP_CONSO_an = Me.fi_COP_CONSO_an + (cle_bat_ch(ii, jj) * VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe) * fi_puis_a_fournir_ch_z(ii, jj) / Max(0.0001, fi_COP_corr / ((0.08 * (Max(coeff_part_charge_2 + 0.001, fi_COP_corr) - coeff_part_charge_2))))

                        Next jj
                    Next ii
                End If
            End If
        ElseIf c_Mode_production = 2 Then

            If c_Auxiliaire_ext = 2 Or c_Auxiliaire_ext = 1 Then

                For ii = 1 To UBound(fi_puis_a_fournir_ch_z, 1)
                    For jj = 1 To UBound(fi_puis_a_fournir_ch_z, 2)
                        ' Example: EER 3 and c 0.8 give 0.08 × 3.8 / 3 ≈ 0.101 per unit of cooling
                        ' demand. Cooling runs for auxiliary code 1 or 2, heating above only for
                        ' 2.
                        fI_Consommation_Qcirg_z(ii, jj) = (cle_bat_fr(ii, jj) * VELLATRO_BIBLIO.CLIMAT.Flag_Saison_refroidissement) * fI_puis_a_fournir_fr_z(ii, jj) / Max(0.0001, fi_EER_corr / ((0.08 * (fi_EER_corr + coeff_part_charge_2))))
                        Me.fi_EER_CONSO_an = Me.fi_EER_CONSO_an + (cle_bat_fr(ii, jj) * VELLATRO_BIBLIO.CLIMAT.Flag_Saison_refroidissement) * fI_puis_a_fournir_fr_z(ii, jj) / Max(0.0001, fi_EER_corr / ((0.08 * (fi_EER_corr + coeff_part_charge_2))))
                    Next jj
                Next ii
            End If
        Else
            ' Modes other than 1 and 2 split by variant: FRIGO with code 2 and PACBE with code 1
            ' base their auxiliaries on the rejection argument; other variants with code 1 or 2
            ' use the zone demands.
            If fT_is_FRIGO = True And c_Auxiliaire_ext = 2 Then

                If VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe > 0 Or VELLATRO_BIBLIO.CLIMAT.Flag_Saison_refroidissement > 0 Then
                    If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True Then


                        For ii = 1 To UBound(fi_puis_a_fournir_ch_z, 1)
                            For jj = 1 To UBound(fi_puis_a_fournir_ch_z, 2)
                                ' Each zone gets the mean of its two building keys times the
                                ' auxiliary for the whole rejection value.
                                fI_Consommation_Qcirg_z(ii, jj) = ((cle_bat_ch(ii, jj) + cle_bat_fr(ii, jj)) / 2 * (rejet_DRV_THERMO_PACBE / Max(0.0001, fi_COP_corr / ((0.08 * (Max(coeff_part_charge_2 + 0.001, fi_COP_corr) - coeff_part_charge_2))))))
                            Next jj
                        Next ii
                    End If
                    ' With both seasons active the rejection auxiliary goes half to the COP total
                    ' and half to the EER total; otherwise it all goes to the active season's
                    ' total.
                    If VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe > 0 And VELLATRO_BIBLIO.CLIMAT.Flag_Saison_refroidissement > 0 Then
                        If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True Then
                            Me.fi_COP_CONSO_an = Me.fi_COP_CONSO_an + rejet_DRV_THERMO_PACBE / 2 / Max(0.0001, fi_COP_corr / ((0.08 * (Max(coeff_part_charge_2 + 0.001, fi_COP_corr) - coeff_part_charge_2))))
                            Me.fi_EER_CONSO_an = Me.fi_EER_CONSO_an + rejet_DRV_THERMO_PACBE / 2 / Max(0.0001, fi_COP_corr / ((0.08 * (Max(coeff_part_charge_2 + 0.001, fi_COP_corr) - coeff_part_charge_2))))
                        End If
                    ElseIf VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe > 0 Then
                        If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True Then
                            Me.fi_COP_CONSO_an = Me.fi_COP_CONSO_an + rejet_DRV_THERMO_PACBE / Max(0.0001, fi_COP_corr / ((0.08 * (Max(coeff_part_charge_2 + 0.001, fi_COP_corr) - coeff_part_charge_2))))

                        End If
                    ElseIf (VELLATRO_BIBLIO.CLIMAT.Flag_Saison_refroidissement > 0) Then
                        If (VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True) Then
                            Me.fi_EER_CONSO_an = Me.fi_EER_CONSO_an + rejet_DRV_THERMO_PACBE / Max(0.0001, fi_COP_corr / ((0.08 * (Max(coeff_part_charge_2 + 0.001, fi_COP_corr) - coeff_part_charge_2))))
                        End If
                    End If
                End If
            ElseIf fT_is_PACBE = True And c_Auxiliaire_ext = 1 Then
                If VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe > 0 Or VELLATRO_BIBLIO.CLIMAT.Flag_Saison_refroidissement > 0 Then
                    If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True Then


                        For ii = 1 To UBound(fi_puis_a_fournir_ch_z, 1)
                            For jj = 1 To UBound(fi_puis_a_fournir_ch_z, 2)
                                ' PACBE applies the cooling formula to the rejection value.
                                fI_Consommation_Qcirg_z(ii, jj) = ((cle_bat_ch(ii, jj) + cle_bat_fr(ii, jj)) / 2 * (rejet_DRV_THERMO_PACBE) / Max(0.0001, fi_EER_corr / ((0.08 * (fi_EER_corr + coeff_part_charge_2)))))

                            Next jj
                        Next ii
                    End If
                End If
                If VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe > 0 And VELLATRO_BIBLIO.CLIMAT.Flag_Saison_refroidissement > 0 Then
                    If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True Then

                        Me.fi_COP_CONSO_an = Me.fi_COP_CONSO_an + rejet_DRV_THERMO_PACBE / 2 / Max(0.0001, fi_EER_corr / ((0.08 * (fi_EER_corr + coeff_part_charge_2))))
                        Me.fi_EER_CONSO_an = Me.fi_EER_CONSO_an + rejet_DRV_THERMO_PACBE / 2 / Max(0.0001, fi_EER_corr / ((0.08 * (fi_EER_corr + coeff_part_charge_2))))

                    End If
                ElseIf VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe > 0 Then
                    If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True Then
                        Me.fi_COP_CONSO_an = Me.fi_COP_CONSO_an + rejet_DRV_THERMO_PACBE / Max(0.0001, fi_EER_corr / ((0.08 * (fi_EER_corr + coeff_part_charge_2))))

                    End If
                ElseIf (VELLATRO_BIBLIO.CLIMAT.Flag_Saison_refroidissement > 0) Then
                    If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True Then
                        Me.fi_EER_CONSO_an = Me.fi_EER_CONSO_an + rejet_DRV_THERMO_PACBE / Max(0.0001, fi_EER_corr / ((0.08 * (fi_EER_corr + coeff_part_charge_2))))
                    End If
                End If

            ElseIf c_Auxiliaire_ext = 2 Or c_Auxiliaire_ext = 1 Then


                'Air rejete ---> Source froide pour le chaud

                'Air rejete ---> Source chaude pour le froid


                For ii = 1 To UBound(fi_puis_a_fournir_ch_z, 1)
                    For jj = 1 To UBound(fi_puis_a_fournir_ch_z, 2)


                        ' Heating auxiliaries are assigned only for code 2; the cooling term is
                        ' then added, so with code 1 it adds to the zero left by
                        ' m_INIT_Pas_En_Cours.
                        If c_Auxiliaire_ext = 2 Then
                            Me.fI_Consommation_Qcirg_z(ii, jj) = VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe * fi_puis_a_fournir_ch_z(ii, jj) / Max(0.0001, fi_COP_corr / ((0.08 * (Max(coeff_part_charge_2 + 0.001, fi_COP_corr) - coeff_part_charge_2))))
                        End If
                        Me.fI_Consommation_Qcirg_z(ii, jj) = Me.fI_Consommation_Qcirg_z(ii, jj) + fI_puis_a_fournir_fr_z(ii, jj) * VELLATRO_BIBLIO.CLIMAT.Flag_Saison_refroidissement / Max(0.0001, fi_EER_corr / ((0.08 * (fi_EER_corr + coeff_part_charge_2))))


                        If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True Then

                            If c_Auxiliaire_ext = 2 Then
                                Me.fi_COP_CONSO_an = Me.fi_COP_CONSO_an + VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe * fi_puis_a_fournir_ch_z(ii, jj) / Max(0.0001, fi_COP_corr / ((0.08 * (Max(coeff_part_charge_2 + 0.001, fi_COP_corr) - coeff_part_charge_2))))

                            End If
                            Me.fi_EER_CONSO_an = Me.fi_EER_CONSO_an + fI_puis_a_fournir_fr_z(ii, jj) * VELLATRO_BIBLIO.CLIMAT.Flag_Saison_refroidissement / Max(0.0001, fi_EER_corr / ((0.08 * (fi_EER_corr + coeff_part_charge_2))))

                        End If

                    Next jj
                Next ii
            End If

        End If

        ' Tmf is the standby fraction of nominal power used below: 0.01 for subtype 1, else 0.004.
        If fT_Spe_Type_Generateur = 1 Then
            Tmf = 0.01

        Else
            Tmf = 0.004
        End If
        '-----Pcirg recuperée-----
        Select Case c_Mode_production
            Case 1
                ' Standby is booked only in a step with zero heating demand. Example: 1 unit, key
                ' 1, season 1, Tmf 0.004, fT_Pn 10 and COP 3 give ≈ 0.013.
                If fI_puis_a_fournir_ch = 0 Then
                    For ii = 1 To UBound(fi_puis_a_fournir_ch_z, 1)
                        For jj = 1 To UBound(fi_puis_a_fournir_ch_z, 2)
                            fI_Consommation_Qcirg_z(ii, jj) = fI_Consommation_Qcirg_z(ii, jj) + ((c_Nb_identique * cle_bat_ch(ii, jj)) * VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe * (Tmf) * fT_Pn / Max(0.0001, fi_COP_corr))
                        Next jj
                    Next ii

                    If (VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True) Then
                        fi_COP_CONSO_an = fi_COP_CONSO_an + c_Nb_identique * VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe * Tmf * fT_Pn / Max(0.0001, fi_COP_corr)

                    End If

                End If
            Case 2
                If fI_puis_a_fournir_fr = 0 Then
                    For ii = 1 To UBound(fi_puis_a_fournir_ch_z, 1)
                        For jj = 1 To UBound(fi_puis_a_fournir_ch_z, 2)
                            fI_Consommation_Qcirg_z(ii, jj) = fI_Consommation_Qcirg_z(ii, jj) + ((c_Nb_identique * cle_bat_fr(ii, jj)) * VELLATRO_BIBLIO.CLIMAT.Flag_Saison_refroidissement * (Tmf) * fT_Pn_fr / Max(0.0001, fi_EER_corr))
                        Next jj
                    Next ii
                    If (VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True) Then


                        fi_EER_CONSO_an = fi_EER_CONSO_an + c_Nb_identique * VELLATRO_BIBLIO.CLIMAT.Flag_Saison_refroidissement * Tmf * fT_Pn_fr / Max(0.0001, fi_EER_corr)
                    End If
                End If
            Case 3
                ' For the three variants standby applies only when both demands are 0, and only
                ' one side is booked, the heating side whenever the heating-season flag is 1.
                If fT_is_FRIGO Or fT_is_DRV Or fT_is_PACBE Then
                    If (VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe = 1 Or VELLATRO_BIBLIO.CLIMAT.Flag_Saison_refroidissement = 1) Then
                        If fI_puis_a_fournir_ch = 0 And fI_puis_a_fournir_fr = 0 Then
                            If (VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe = 1) Then
                                For ii = 1 To UBound(fi_puis_a_fournir_ch_z, 1)
                                    For jj = 1 To UBound(fi_puis_a_fournir_ch_z, 2)
                                        fI_Consommation_Qcirg_z(ii, jj) = fI_Consommation_Qcirg_z(ii, jj) + ((c_Nb_identique * cle_bat_ch(ii, jj)) * (Tmf) * fT_Pn / Max(0.0001, fi_COP_corr))
                                    Next jj
                                Next ii
                                If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True Then
                                    Me.fi_COP_CONSO_an = Me.fi_COP_CONSO_an + c_Nb_identique * Tmf * fT_Pn / Max(0.0001, fi_COP_corr)

                                End If

                            Else
                                For ii = 1 To UBound(fi_puis_a_fournir_ch_z, 1)
                                    For jj = 1 To UBound(fi_puis_a_fournir_ch_z, 2)
                                        fI_Consommation_Qcirg_z(ii, jj) = fI_Consommation_Qcirg_z(ii, jj) + ((c_Nb_identique * cle_bat_fr(ii, jj)) * (Tmf) * fT_Pn_fr / Max(0.0001, fi_EER_corr))

                                    Next jj
                                Next ii
                                If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True Then
                                    Me.fi_EER_CONSO_an = Me.fi_EER_CONSO_an + c_Nb_identique * Tmf * fT_Pn_fr / Max(0.0001, fi_EER_corr)
                                End If
                            End If
                        End If

                    End If
                Else
                    ' Other mode-3 generators test each side on its own when both season flags are
                    ' 1; with a single flag at 1 only that side is checked.
                    If (VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe = 1 And VELLATRO_BIBLIO.CLIMAT.Flag_Saison_refroidissement = 1) Then
                        If fI_puis_a_fournir_ch = 0 Then
                            For ii = 1 To UBound(fi_puis_a_fournir_ch_z, 1)
                                For jj = 1 To UBound(fi_puis_a_fournir_ch_z, 2)
                                    fI_Consommation_Qcirg_z(ii, jj) = fI_Consommation_Qcirg_z(ii, jj) + ((c_Nb_identique * cle_bat_ch(ii, jj)) * (Tmf) * fT_Pn / Max(0.0001, fi_COP_corr))
                                Next jj
                            Next ii
                            If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True Then
                                Me.fi_COP_CONSO_an = Me.fi_COP_CONSO_an + c_Nb_identique * Tmf * fT_Pn / Max(0.0001, fi_COP_corr)
                            End If
                        End If
                        If fI_puis_a_fournir_fr = 0 Then
                            For ii = 1 To UBound(fi_puis_a_fournir_ch_z, 1)
                                For jj = 1 To UBound(fi_puis_a_fournir_ch_z, 2)
                                    fI_Consommation_Qcirg_z(ii, jj) = fI_Consommation_Qcirg_z(ii, jj) + ((c_Nb_identique * cle_bat_fr(ii, jj)) * (Tmf) * fT_Pn_fr / Max(0.0001, fi_EER_corr))
                                Next jj
                            Next ii
                            If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True Then
                                Me.fi_EER_CONSO_an = Me.fi_EER_CONSO_an + c_Nb_identique * Tmf * fT_Pn_fr / Max(0.0001, fi_EER_corr)

                            End If
                        End If

                    ElseIf (VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe = 1 And VELLATRO_BIBLIO.CLIMAT.Flag_Saison_refroidissement = 0) Then
                        If fI_puis_a_fournir_ch = 0 Then
                            For ii = 1 To UBound(fi_puis_a_fournir_ch_z, 1)
                                For jj = 1 To UBound(fi_puis_a_fournir_ch_z, 2)
                                    fI_Consommation_Qcirg_z(ii, jj) = fI_Consommation_Qcirg_z(ii, jj) + ((c_Nb_identique * cle_bat_ch(ii, jj)) * (Tmf) * fT_Pn / Max(0.0001, fi_COP_corr))
                                Next jj
                            Next ii
                            If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True Then
                                Me.fi_COP_CONSO_an = Me.fi_COP_CONSO_an + c_Nb_identique * Tmf * fT_Pn / Max(0.0001, fi_COP_corr)

                            End If
                        End If
                    ElseIf (VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe = 0 And VELLATRO_BIBLIO.CLIMAT.Flag_Saison_refroidissement = 1) Then
                        If fI_puis_a_fournir_fr = 0 Then
                            For ii = 1 To UBound(fi_puis_a_fournir_ch_z, 1)
                                For jj = 1 To UBound(fi_puis_a_fournir_ch_z, 2)
                                    fI_Consommation_Qcirg_z(ii, jj) = fI_Consommation_Qcirg_z(ii, jj) + ((c_Nb_identique * cle_bat_fr(ii, jj)) * (Tmf) * fT_Pn_fr / Max(0.0001, fi_EER_corr))
                                Next jj
                            Next ii
                            If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True Then


                                Me.fi_EER_CONSO_an = Me.fi_EER_CONSO_an + c_Nb_identique * Tmf * fT_Pn_fr / Max(0.0001, fi_EER_corr)

                            End If
                        End If

                    End If
                End If
        End Select
        '----------------------------------'
        If fT_Spe_Type_Generateur = 3 Then

            Select Case c_Mode_production
                Case 1
                    ' Absorption units add 1 % of nominal power as auxiliary whenever there is
                    ' demand.
                    If fI_puis_a_fournir_ch > 0 Then

                        For ii = 1 To UBound(fi_puis_a_fournir_ch_z, 1)
                            For jj = 1 To UBound(fi_puis_a_fournir_ch_z, 2)

                                fI_Consommation_Qcirg_z(ii, jj) = fI_Consommation_Qcirg_z(ii, jj) + c_Nb_identique * cle_bat_ch(ii, jj) * (0.01) * fT_Pn * VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe
                            Next jj
                        Next ii
                        If (VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True) Then
                            fi_COP_CONSO_an = fi_COP_CONSO_an + 0.01 * fT_Pn * VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe
                        End If

                    End If
                Case 2
                    If fI_puis_a_fournir_fr > 0 Then
                        For ii = 1 To UBound(fi_puis_a_fournir_ch_z, 1)
                            For jj = 1 To UBound(fi_puis_a_fournir_ch_z, 2)

                                fI_Consommation_Qcirg_z(ii, jj) = fI_Consommation_Qcirg_z(ii, jj) + c_Nb_identique * cle_bat_fr(ii, jj) * (0.01) * fT_Pn_fr * VELLATRO_BIBLIO.CLIMAT.Flag_Saison_refroidissement

                            Next jj
                        Next ii
                        If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True Then
                            fi_EER_CONSO_an = fi_EER_CONSO_an + c_Nb_identique * (0.01) * fT_Pn_fr * VELLATRO_BIBLIO.CLIMAT.Flag_Saison_refroidissement
                        End If
                    End If
                Case 3
                    If fI_puis_a_fournir_ch > 0 Or fI_puis_a_fournir_fr > 0 Then
                        If (VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe = 1 And VELLATRO_BIBLIO.CLIMAT.Flag_Saison_refroidissement = 1) Then
                            For ii = 1 To UBound(fi_puis_a_fournir_ch_z, 1)
                                For jj = 1 To UBound(fi_puis_a_fournir_ch_z, 2)
                                    ' Both seasons active: the mean key times 1 % of the mean of
                                    ' heating and cooling power.
                                    fI_Consommation_Qcirg_z(ii, jj) = fI_Consommation_Qcirg_z(ii, jj) + c_Nb_identique * (cle_bat_ch(ii, jj) + cle_bat_fr(ii, jj)) / 2 * 0.01 * ((fT_Pn + fT_Pn_fr) / 2)
                                Next jj
                            Next ii
                            If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True Then
                                Me.fi_COP_CONSO_an = Me.fi_COP_CONSO_an + c_Nb_identique * 0.01 * ((fT_Pn + fT_Pn_fr) / 2)
                                Me.fi_EER_CONSO_an = Me.fi_EER_CONSO_an + c_Nb_identique * 0.01 * ((fT_Pn + fT_Pn_fr) / 2)
                            End If
                        Else

                            For ii = 1 To UBound(fi_puis_a_fournir_ch_z, 1)
                                For jj = 1 To UBound(fi_puis_a_fournir_ch_z, 2)
                                    fI_Consommation_Qcirg_z(ii, jj) = fI_Consommation_Qcirg_z(ii, jj) + c_Nb_identique * cle_bat_ch(ii, jj) * 0.01 * fT_Pn * VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe + c_Nb_identique * cle_bat_fr(ii, jj) * 0.01 * fT_Pn_fr * VELLATRO_BIBLIO.CLIMAT.Flag_Saison_refroidissement

                                Next jj
                            Next ii
                            If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True Then
                                Me.fi_COP_CONSO_an = Me.fi_COP_CONSO_an + c_Nb_identique * 0.01 * fT_Pn * VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe
                                Me.fi_EER_CONSO_an = Me.fi_EER_CONSO_an + c_Nb_identique * 0.01 * fT_Pn_fr * VELLATRO_BIBLIO.CLIMAT.Flag_Saison_refroidissement
                            End If
                        End If
                    End If
            End Select
        End If
        ' Step values reach the annual array only here and only under FLAG_ENV_ThE; because they
        ' are added, the step array has to be zeroed before every step.
        If (VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE = True) Then
            For ii = 1 To UBound(fi_puis_a_fournir_ch_z, 1)
                For jj = 1 To UBound(fi_puis_a_fournir_ch_z, 2)

                    fI_Consommation_Qcirg_z_an(ii, jj) = fI_Consommation_Qcirg_z_an(ii, jj) + fI_Consommation_Qcirg_z(ii, jj)
                Next jj
            Next ii

        End If

    End Sub
    ''' <summary>
    ''' Gas water heater: fT_Pv from c_Pv / 1000; subtypes 1 and 2 get Tmin 20 and no fan, others
    ''' keep the previous fI_Tmin. fT_Pint_ch comes straight from c_Pint.
    ''' </summary>
    Friend Sub m_init_chauffe_eau_gaz()
        fT_Pv = c_Pv / 1000
        Select Case fT_Spe_Type_Generateur
            Case 1
                fI_Tmin = 20
                fi_is_ventilateur = False
            Case 2
                fI_Tmin = 20
                fi_is_ventilateur = False
        End Select
        fT_Pn = c_Pnom
        Me.fT_Pint_ch = c_Pint
        Me.fT_Pcirg = c_Pelec_Aux
    End Sub
    ''' <summary>
    ''' Subtype 1 is forced to a single unit and does not set fT_Pn here; subtypes 2 and 3 take
    ''' fT_Pn from c_Pnom.
    ''' </summary>
    Friend Sub m_Init_effet_joule()
        If fT_Spe_Type_Generateur = 1 Then
            c_Nb_identique = 1
        End If
        If fT_Spe_Type_Generateur = 2 Or fT_Spe_Type_Generateur = 3 Then
            fT_Pn = c_Pnom
        End If
    End Sub
    '-------------------------------------------------------------------------
    ' (1) OUI les coef.MAJ = facteurs correctifs sont revus pour le nouveau DPE
    '-------------------------------------------------------------------------
    Friend Sub m_init_generateur_Gaz_Fioul()

        ' Boiler values: subtypes 1-2 take Tmin 45 when c_Standard is 1 and 50 otherwise, 3-4 are
        ' flagged low-temperature with Tmin 35, 5-6 condensing with Tmin 20, and even subtypes
        ' have a fan. These flags drive the load-band losses in m_Rendement_generation_CH_an.
        ' fT_Pint_ch is 30 % of fT_Pn and does not use c_Pint.
        fT_Pv = c_Pv / 1000

        Select Case fT_Spe_Type_Generateur

            Case 1
                If (c_Standard = 1) Then
                    fI_Tmin = 45
                Else
                    fI_Tmin = 50
                End If
                fi_is_ventilateur = False
            Case 2
                If (c_Standard = 1) Then
                    fI_Tmin = 45
                Else
                    fI_Tmin = 50
                End If
                fi_is_ventilateur = True
            Case 3
                fT_Basse_temperature = True
                fI_Tmin = 35
                fi_is_ventilateur = False
            Case 4
                fT_Basse_temperature = True
                fi_is_ventilateur = True
                fI_Tmin = 35
            Case 5
                fI_Tmin = 20
                fT_Condensation = True
                fi_is_ventilateur = False
            Case 6
                fI_Tmin = 20
                fT_Condensation = True
                fi_is_ventilateur = True
        End Select
        fT_Pn = c_Pnom
        ' Example: fT_Pn 24 gives 7.2; m_init_generateur then sets fT_ratio_int to 0.3 when fT_Rpn
        ' > 0.
        fT_Pint_ch = 0.3 * fT_Pn
        Me.fT_Pcirg = c_Pelec_Aux
    End Sub

    '------------------------------------------'
    ' (1) OUI les coef.MAJ sont revus pour le nouveau DPE
    '------------------------------------------'
    Friend Sub m_init_radiateurs_gaz()
        ' Gas radiators: every listed subtype has a fan, and fT_maj (1.02, 1.06 or 1.04) scales
        ' the proportional losses that m_Rendement_generation_CH_an computes for families 4 and 5.
        fT_Pv = c_Pv / 1000
        Select Case fT_Spe_Type_Generateur
            Case 1
                fT_maj = 1.02
                fi_is_ventilateur = True
            Case 2
                fT_maj = 1.02
                fi_is_ventilateur = True
            Case 3
                fT_maj = 1.06
                fi_is_ventilateur = True
            Case 4
                fT_maj = 1.04
                fi_is_ventilateur = True
        End Select
        fI_Tmin = 20
        fT_Pn = c_Pnom
        fT_Pint_ch = c_Pint
        Me.fT_Pcirg = c_Pelec_Aux
    End Sub
    Friend Sub m_init_Tubes_panneaux_radiants()
        ' Radiant tubes and panels have no pilot and no intermediate power; fT_maj 1 for subtypes
        ' 3-4 leaves their proportional losses unscaled.
        fT_Pv = 0
        Select Case fT_Spe_Type_Generateur
            Case 1
                fT_maj = 1.06
                fi_is_ventilateur = False
            Case 2
                fT_maj = 1.06
                fi_is_ventilateur = True
            Case 3
                fT_maj = 1.0#
                fi_is_ventilateur = False
            Case 4
                fT_maj = 1.0#
                fi_is_ventilateur = True
        End Select
        fI_Tmin = 20
        fT_Pn = c_Pnom
        fT_Pint_ch = 0
        Me.fT_Pcirg = c_Pelec_Aux
    End Sub
    Friend Sub m_init_air_chaud_gaz()
        ' Gas warm-air units: Tmin 20 for every listed subtype, a fan on the even ones, and
        ' intermediate power at half of fT_Pn set below.
        fT_Pv = 0
        Select Case fT_Spe_Type_Generateur
            Case 1
                fI_Tmin = 20
                fi_is_ventilateur = False
            Case 2
                fI_Tmin = 20
                fi_is_ventilateur = True
            Case 3
                fI_Tmin = 20
                fi_is_ventilateur = False
            Case 4
                fI_Tmin = 20
                fi_is_ventilateur = True
            Case 5
                fI_Tmin = 20
                fi_is_ventilateur = False
            Case 6
                fI_Tmin = 20
                fi_is_ventilateur = True
            Case 7
                fI_Tmin = 20
                fi_is_ventilateur = False
            Case 8
                fI_Tmin = 20
                fi_is_ventilateur = True
        End Select
        fT_Pn = c_Pnom
        fT_Pint_ch = 0.5 * fT_Pn
        Me.fT_Pcirg = c_Pelec_Aux
    End Sub
    Friend Sub m_Init_Accumulateur_gaz()
        ' Gas accumulators: subtypes 1-2 keep a pilot (c_Pv / 1000) and Tmin 45, subtypes 3-4 have
        ' none and Tmin 20. Storages of type 5 or 6 receive c_Ce; m_init_generateur raises alert
        ' 14 when a storage above type 4 sits on another family.
        Select Case fT_Spe_Type_Generateur
            Case 1
                fI_Tmin = 45
                fT_Pv = c_Pv / 1000
            Case 2
                fI_Tmin = 45
                fT_Pv = c_Pv / 1000
            Case 3
                fI_Tmin = 20
                fT_Pv = 0
            Case 4
                fI_Tmin = 20
                fT_Pv = 0
        End Select
        fT_Pn = c_Pnom
        Me.fT_Pint_ch = c_Pint
        Me.fT_Pcirg = c_Pelec_Aux
        Dim jj As Short
        For jj = 1 To Me.c_STOCKAGES_ECS.Count
            If c_STOCKAGES_ECS(jj).Type_stockage = 5 Or c_STOCKAGES_ECS(jj).Type_stockage = 6 Then
                c_STOCKAGES_ECS(jj).fT_Ce = c_Ce
            End If
        Next jj
    End Sub

    '--------------------------------------------------------
    ' (1) OUI les coefficent cf : evolue les coefficients de perte
    '   ici uniquement c5 et c6 dans compdpe (ç)
    '       donc il faut l'enlever ici
    '   voir les corrigng pour DPE
    '--------------------------------------------------------
    Friend Sub m_init_Chaudieres_bois()

        '--------------------------------------------------------
        ' (1) on change les pourcentages des coefficients de perte
        '   c5 => c7 va descendre 
        '   c6 => c et c7 => c8 vont descendre
        '   donc plus de pertes
        '   (voir les corrigng pour DPE, la modif a été faite en 2005 sur les 2 premiers
        ' les pertes TRES fortes seront donc laissées, par contre faire évoluer les
        ' coefficients de répartition des pertes)
        '--------------------------------------------------------

        Me.fT_Pv = 0
        ' Every subtype starts without a fan; subtypes 4 to 6 switch it on below.
        Me.fi_is_ventilateur = False

        ' fT_c5 and fT_c6 shape the standby-loss curve; a subtype outside 1-6 keeps the previous
        ' values, 0 at first.
        Select Case fT_Spe_Type_Generateur
            Case 1
                fT_c5 = 8
                fT_c6 = -0.27
            Case 2
                fT_c5 = 7
                fT_c6 = -0.3
            Case 3
                fT_c5 = 8.5
                fT_c6 = -0.4
            Case 4
                fT_c5 = 9
                fT_c6 = -0.28
                fi_is_ventilateur = True ' L'auxiliaire est un ventilateur
            Case 5
                fT_c5 = 7.5
                fT_c6 = -0.31
                fi_is_ventilateur = True ' L'auxiliaire est un ventilateur
            Case 6
                fT_c5 = 8.5
                fT_c6 = -0.4
                fi_is_ventilateur = True ' L'auxiliaire est un ventilateur
        End Select

        '========================================
        '1:2.2 calcul de la température minimale
        '========================================
        fI_Tmin = 20

        '=======================================
        '1:4 calcul du QP0
        '================================
        fT_Pn = c_Pnom
        Me.fT_Pint_ch = c_Pmin
        ' Standby loss is fT_Pn × c5 % × min(400, fT_Pn)^c6, so power above 400 no longer lowers
        ' the ratio. Example, subtype 1 with fT_Pn 30: 30 × 0.08 × 30^-0.27 ≈ 2.4 × 0.399 ≈ 0.96.
        ' This replaces the c_QP0 copy made by m_init_generateur.
        Me.fT_QP0 = fT_Pn * (fT_c5 / 100) * Min(400, fT_Pn) ^ (fT_c6)
        Me.fT_Pcirg = c_Pelec_Aux
    End Sub

    ''' <summary>
    ''' Substation values: the loss coefficient comes from ptab(exchanger type, insulation class)
    ''' and a temperature and a weight from per-type tables. Both inputs must lie in 0 to 4: the
    ''' tables are filled from 1, so 0 reads 0 and values above 4 raise IndexOutOfRangeException.
    ''' </summary>
    Friend Sub m_init_Reseau_chaleur()
        'I operations
        '------------
        Dim ptab(4, 4) As Double
        Dim dss(4) As Short
        ' dss = part global en statistique
        ' * pour t<115 on a un part global de 60 % (0.6 pour le premier) sinon 0.4
        ' * pour t>115 on a un part global de 60 % (0.4 pour le premier) sinon 0.4
        ' * pour t<130 on a un part global de 60 % (0.5 pour le premier) sinon 0.4
        ' * pour t>130 on a un part global de 60 % (0.4 pour le premier) sinon 0.4

        ' type_echangeur (1) echangeur graphique
        ' (2)echangeur plaque
        ' (3) echangeur tubulaire

        'II sorties
        '---------
        Dim tprs(4) As Double

        Dim Bss_echangeur As Double

        fT_Pv = 0
        fT_Part_Global_totale_fr = 1

        dss(1) = 105
        dss(2) = 150
        dss(3) = 110
        dss(4) = 180

        tprs(1) = 0.6
        tprs(2) = 0.4
        tprs(3) = 0.5
        tprs(4) = 0.4

        'module de chaque echangeur a considerer pour le bssr

        ptab(1, 1) = 4.9
        ptab(1, 2) = 4.4
        ptab(1, 3) = 4
        ptab(1, 4) = 3.5
        ptab(2, 1) = 4.3
        ptab(2, 2) = 3.9
        ptab(2, 3) = 3.5
        ptab(2, 4) = 3.1
        ptab(3, 1) = 3.9
        ptab(3, 2) = 3.5
        ptab(3, 3) = 3.2
        ptab(3, 4) = 2.8
        ptab(4, 1) = 3.7
        ptab(4, 2) = 3.3
        ptab(4, 3) = 3
        ptab(4, 4) = 2.6

        fT_Pn = c_Pnom
        fI_Tmin = 45

        ' Example: exchanger type 1 with insulation class 4 gives 3.5.
        Bss_echangeur = ptab(c_Type_echangeur, c_Classe_Isolation_secondaire)

        fT_Bss = Bss_echangeur
        ' fT_Tprs takes the dss temperature and fT_Dss the tprs fraction, matching
        ' m_perte_RESEAU_CHALEUR, which weights fT_Tprs by fT_Dss. Example: type 2 gives 150 and
        ' 0.4.
        fT_Tprs = dss(c_Type_echangeur)
        fT_Dss = tprs(c_Type_echangeur)

        ' -1 asks for a default auxiliary power; fT_Pn 100 gives 20 + 160 = 180.
        If (c_Pelec_Aux = -1) Then
            Me.fT_Pcirg = 20 + 1.6 * fT_Pn
        Else
            Me.fT_Pcirg = c_Pelec_Aux
        End If

        Array.Clear(ptab, 0, ptab.Length)
        Array.Clear(dss, 0, dss.Length)
        Array.Clear(tprs, 0, tprs.Length)
        If (Me.Mode_production = 2 Or Mode_production = 3) Then
            ' A zero cooling power only appends message 30 to the shared CST.MsgERR;
            ' initialisation carries on with fT_Pn_fr 0.
            If (Me.c_Pnom_fr = 0) Then
                VELLATRO_BIBLIO.CST.MsgERR = VELLATRO_BIBLIO.CST.MsgERR & "30- Erreur - La puissance nominale en froid ne peut-être nulle" & vbCrLf
            End If
            Me.fT_Pn_fr = c_Pnom_fr

        End If
        Me.fT_Part_Global_totale_ch = 1
    End Sub

    ''' <summary>
    ''' Mode 3 is the only code that sets both heating and cooling and mode 4 the only one pairing
    ''' heating with ECS; values outside 1-5 leave all three flags False.
    ''' </summary>
    Public Sub m_mode_production()
        Me.fT_is_CH = False
        Me.fT_is_FR = False
        Me.fT_is_ECS = False
        Select Case Me.Mode_production
            Case 1
                Me.fT_is_CH = True
            Case 2
                Me.fT_is_FR = True
            Case 3
                Me.fT_is_CH = True
                Me.fT_is_FR = True
            Case 4
                Me.fT_is_CH = True
                Me.fT_is_ECS = True
            Case 5
                Me.fT_is_ECS = True
        End Select
    End Sub


    ''' <summary>
    ''' Prepares the generator for a run: zeroes annual totals, sets service flags, sizes the
    ''' (building, zone) arrays to (nbat, nbZone) and the hourly ECS arrays to 8761 hours, decodes
    ''' the type code and calls the family initialiser, then sets primary-energy factors and
    ''' initialises storages. Arrays are 0-based but every loop reads from 1. fT_RrecGen must be set
    ''' before this call to reach the storages.
    ''' </summary>
    Friend Sub m_init_generateur(ByRef id As Short, ByRef nbat As Short, ByRef nbZone As Short)
        Me.fT_Id = id
        Me.fi_Qq_an = 0
        Me.fi_COP_CONSO_an = 0
        Me.fi_EER_CONSO_an = 0
        Me.fi_EER_EF_an = 0
        Me.fi_COP_EF_an = 0
        ' The flags follow the current Mode_production; those of an earlier mode are cleared.
        m_mode_production()
        ' A zero cooling energy is replaced by 1 through the property, so the persisted value
        ' changes too.
        If Energie_fr = 0 Then Energie_fr = 1
        ' New Double(10) gives 11 slots, 0 to 10; the load-band loops use 1 to 10.
        Me.fT_TxCharg_ch = New Double(10) {}
        Me.fT_Part_Global_ch = New Double(10) {}
        Me.fT_Part_Fourni_ch = New Double(10) {}
        Me.fT_Epartiel_ch = New Double(10) {}
        Me.fT_R_generateur = New Double(10) {}
        ReDim Me.fi_puis_a_fournir_ch_z(nbat, nbZone)
        ReDim Me.fI_puis_a_fournir_ecs_z(nbat, nbZone)
        ReDim Me.fI_puis_a_fournir_ch_z_an(nbat, nbZone)
        ReDim Me.fI_puis_a_fournir_ecs_z_an(nbat, nbZone)
        ReDim Me.fI_puis_a_fournir_fr_z(nbat, nbZone)
        ReDim Me.fI_puis_a_fournir_fr_z_an(nbat, nbZone)
        ReDim Me.fi_puis_a_fournir_DRV_ch_z(nbat, nbZone)
        ReDim Me.fi_puis_a_fournir_DRV_fr_z(nbat, nbZone)

        ReDim Me.fI_Qgw_rec_Z_an(nbat, nbZone)
        ReDim Me.fi_Qgw_ecs_Z_an(nbat, nbZone)
        ReDim Me.fI_Qgw_recupere_Z_an(nbat, nbZone)
        ReDim Me.fi_R_recuperes_ch_B_an(nbat)
        ReDim Me.fi_R_recuperes_fr_B_an(nbat)

        ReDim Me.fI_Consommation_Qcirg_z_an(nbat, nbZone)
        ReDim Me.fI_Consommation_Qcirg_z(nbat, nbZone)
        ReDim Me.fI_consommation_ecs_z_an(nbat, nbZone)
        ReDim Me.fI_consommation_ch_z_an(nbat, nbZone)
        ReDim Me.fI_consommation_fr_z_an(nbat, nbZone)
        ReDim Me.fI_Qpar_recupere_B_an(nbat)

        ' Each hourly (hour, building, zone) array holds 8761 × (nbat + 1) × (nbZone + 1) values;
        ' nbat 2 and nbZone 3 give 105,132 Doubles, about 0.84 MB each.
        ReDim Me.fI_ECS_Qw_generateur_z_h(8760, nbat, nbZone)
        ReDim Me.fI_ECS_Qw_generateur_z_an(nbat, nbZone)
        ReDim Me.fI_ECS_Qw_generateur_h(8760)
        Me.fI_ECS_Qw_generateur_an = 0

        ReDim Me.fI_ECS_Qdw_generateur_z_h(8760, nbat, nbZone)
        ReDim Me.fI_ECS_Qdw_generateur_z_an(nbat, nbZone)
        ReDim Me.fI_ECS_Qdw_generateur_h(8760)
        Me.fI_ECS_Qdw_generateur_an = 0

        ReDim Me.fI_ECS_Qdwrec_generateur_z_h(8760, nbat, nbZone)
        ReDim Me.fI_ECS_Qdwrec_generateur_z_an(nbat, nbZone)
        ReDim Me.fI_ECS_Qdwrec_generateur_h(8760)
        Me.fI_ECS_Qdwrec_generateur_an = 0

        ReDim Me.fI_ECS_Qgw_generateur_z_an(nbat, nbZone)
        Me.fI_ECS_Qgw_generateur_an = 0

        ReDim Me.fI_ECS_Qgwrec_generateur_z_an(nbat, nbZone)
        Me.fI_ECS_Qgwrec_generateur_an = 0

        ' Working copies of Rpn and QP0 read by the efficiency methods; the wood-boiler
        ' initialiser replaces fT_QP0.
        Me.fT_Rpn = Me.c_Rpn
        Me.fT_QP0 = Me.c_QP0
        ' Cleared here so that only m_init_generateur_Gaz_Fioul can set them for this run.
        Me.fT_Basse_temperature = False
        Me.fT_Condensation = False


        Me.fT_Part_Global_totale_ecs = 1
        Me.fT_Part_Global_totale_ch = 1

        ' Assigning the Double quotient to a Short rounds it to the nearest whole number: 203
        ' gives 2.03, so family 2, subtype 3; 1003 gives family 10 and, through Mod 1000, subtype
        ' 3.
        Me.fT_Type_generateur = Me.c_Type_Generateur / 100
        If Me.c_Type_Generateur > 999 Then
            Me.fT_Spe_Type_Generateur = Me.c_Type_Generateur Mod 1000
        Else
            Me.fT_Spe_Type_Generateur = Me.c_Type_Generateur Mod 100
        End If
        Select Case Me.fT_Type_generateur
            Case 1 ''effet joule
                m_Init_effet_joule()
            Case 2 'gaz et fioul
                m_init_generateur_Gaz_Fioul()
            Case 3 'convecteurs gaz
                m_init_air_chaud_gaz()
            Case 4 'tubes et panneaux
                m_init_Tubes_panneaux_radiants()
            Case 5 'radiateurs gaz
                m_init_radiateurs_gaz()
            Case 6 'Chauffe eau gaz
                m_init_chauffe_eau_gaz()
            Case 7 'Accumulateur gaz
                m_Init_Accumulateur_gaz()
            Case 8 'Chaudières bois
                m_init_Chaudieres_bois()
            Case 9 ''THERMODYN
                ' Compression code pairs pick the heat-pump variant: heating 9 with cooling 7 is
                ' PACBE, 17 with 13 is DRV, cooling 14 or 15 is FRIGO. The cooling codes differ,
                ' so at most one flag is True, and each variant forces a single unit.
                If (c_Compression_Chaud = 9 And c_Compression_Froid = 7) Then
                    Me.fT_is_PACBE = True
                    c_Nb_identique = 1
                Else
                    Me.fT_is_PACBE = False
                End If
                If (c_Compression_Chaud = 17 And c_Compression_Froid = 13) Then
                    Me.fT_is_DRV = True
                    c_Nb_identique = 1
                Else
                    Me.fT_is_DRV = False
                End If
                If (c_Compression_Froid = 14 Or c_Compression_Froid = 15) Then
                    Me.fT_is_FRIGO = True
                    c_Nb_identique = 1
                Else
                    Me.fT_is_FRIGO = False
                End If
                ' Runs after the variant and service flags are set, since m_init_THERMODYN reads
                ' them.
                Me.m_init_THERMODYN()
            Case 10 'Reseau de chaleur
                m_init_Reseau_chaleur()
        End Select
        ' fT_ratio_int changes only when fT_Rpn > 0, otherwise it keeps its previous value.
        ' Example: fT_Pint_ch 7.2 and fT_Pn 24 give 0.3.
        If (Me.fT_Rpn > 0) Then Me.fT_ratio_int = Me.fT_Pint_ch / Me.fT_Pn
        Me.fI_Qss_an = 0
        ' A cooling-only generator gets no heating primary factor, and only modes 2 and 3 get a
        ' cooling one.
        If (Me.c_Mode_production = 2) Then
            Me.fT_Cep_ch = 0
        Else
            Me.fT_Cep_ch = VELLATRO_BIBLIO.OUT.c_CEP(Me.c_Energie_ch)
        End If
        If ((Me.c_Mode_production <> 2) And (Me.c_Mode_production <> 3)) Then
            Me.fT_Cep_fr = 0
        Else
            Me.fT_Cep_fr = VELLATRO_BIBLIO.OUT.c_CEP(Me.c_Energie_fr)
        End If

        Me.fI_Energie_Primaire_ch_an = 0
        Me.fI_Energie_Primaire_ecs_an = 0
        Me.fI_Energie_Primaire_fr_an = 0
        Dim j As Short
        ' Each storage is checked against the family, receives fT_RrecGen and is initialised; the
        ' alert does not stop the loop.
        For j = 1 To Me.c_STOCKAGES_ECS.Count

            If fT_Type_generateur <> 7 And c_STOCKAGES_ECS(j).Type_stockage > 4 Then
                Call VELLATRO_BIBLIO.OUT.m_Flag_ALERTE(14)
            End If
            c_STOCKAGES_ECS(j).fT_RrecGen = Me.fT_RrecGen
            c_STOCKAGES_ECS(j).m_Init()
        Next j
        Me.fI_Energie_Primaire_aux = 0
    End Sub
    ''' <summary>
    ''' Stores the occupancy code and fills fT_coef_pond_ch with load-band weights for
    ''' m_Rendement_generation_CH_an. Each table's weights 1 to 10 add up to 1; an unlisted code
    ''' leaves them all 0, which makes that method's weighted delivered power 0 and fT_Rconv_CH 0.
    ''' It allocates the array itself, so it has to run before the heating efficiency.
    ''' </summary>
    Public Sub m_occupation(ByRef T_occupation As Short)
        Me.fT_occupation = T_occupation
        Me.fT_coef_pond_ch = New Double(10) {}
        Select Case Me.fT_occupation
            Case 1

                ' Table TH-C-Ex 6 (parc collectif)
                Me.fT_coef_pond_ch(1) = 0.075
                Me.fT_coef_pond_ch(2) = 0.2
                Me.fT_coef_pond_ch(3) = 0.175
                Me.fT_coef_pond_ch(4) = 0.125
                Me.fT_coef_pond_ch(5) = 0.1
                Me.fT_coef_pond_ch(6) = 0.075
                Me.fT_coef_pond_ch(7) = 0.05
                Me.fT_coef_pond_ch(8) = 0.025
                Me.fT_coef_pond_ch(9) = 0.025
                Me.fT_coef_pond_ch(10) = 0.15
            Case 2
                Me.fT_coef_pond_ch(1) = 0.1
                Me.fT_coef_pond_ch(2) = 0.2
                Me.fT_coef_pond_ch(3) = 0.2
                Me.fT_coef_pond_ch(4) = 0.15
                Me.fT_coef_pond_ch(5) = 0.1
                Me.fT_coef_pond_ch(6) = 0.075
                Me.fT_coef_pond_ch(7) = 0.05
                Me.fT_coef_pond_ch(8) = 0.025
                Me.fT_coef_pond_ch(9) = 0.025
                Me.fT_coef_pond_ch(10) = 0.075
            Case 3
                Me.fT_coef_pond_ch(1) = 0.1
                Me.fT_coef_pond_ch(2) = 0.25
                Me.fT_coef_pond_ch(3) = 0.2
                Me.fT_coef_pond_ch(4) = 0.15
                Me.fT_coef_pond_ch(5) = 0.1
                Me.fT_coef_pond_ch(6) = 0.1
                Me.fT_coef_pond_ch(7) = 0.05
                Me.fT_coef_pond_ch(8) = 0.025
                Me.fT_coef_pond_ch(9) = 0.025
                Me.fT_coef_pond_ch(10) = 0
        End Select
    End Sub
    ''' <summary>
    ''' Per-step reset: zeroes the step auxiliary array, step demands and consumptions and the Mode
    ''' 1 scalars, and sets ft_Ret to 0.8. m_Consommation_auxiliaire_Thermodyn both assigns into and
    ''' adds to the step array and then adds it to the annual one, so without this reset earlier
    ''' steps would be counted again. Each storage runs its own step reset.
    ''' </summary>
    Friend Sub m_INIT_Pas_En_Cours()
        Dim j As Short
        Dim i As Short
        Dim ii As Short

        For i = 1 To UBound(fI_Consommation_Qcirg_z, 1)
            For ii = 1 To UBound(fI_Consommation_Qcirg_z, 2)
                Me.fI_Consommation_Qcirg_z(i, ii) = 0.0#
            Next ii
        Next i
        Me.ft_Ret = 0.8
        Me.fI_puis_a_fournir_ch = 0.0#
        Me.fI_puis_a_fournir_ecs = 0.0#
        Me.fI_puis_a_fournir_fr = 0.0#
        Me.fI_Qg_recuperable = 0.0#
        Me.fI_consommation_ecs = 0.0#
        Me.fI_consommation_fr = 0.0#
        Me.fI_consommation_ch = 0.0#
        Me.fI_Energie_Primaire_aux = 0.0#
        ' The annual storage-loss totals are zeroed here as well; m_perte_stockages_an recomputes
        ' them.
        Me.fi_Qgw_ecs_an = 0.0#
        Me.fI_Qgw_rec_an = 0.0#
        Me.fi_conso_THERMODYN_fr = 0.0#
        Me.fi_conso_THERMODYN_ch = 0.0#
        For j = 1 To Me.c_STOCKAGES_ECS.Count
            Me.c_STOCKAGES_ECS(j).m_INITIALISE_STOCKAGE_ECS_Pas_En_Cours()
        Next j
    End Sub
    ''' <summary>
    ''' Pushes annual heating, cooling, ECS and auxiliary consumption to OUT, in that order.
    ''' </summary>
    Public Sub m_Sorties_an()
        m_Sortie_chaud_an()
        m_Sortie_refroid_an()
        m_Sortie_ECS_an()
        m_Sortie_Aux_an()

    End Sub
    ''' <summary>
    ''' Each (building, zone) heating consumption goes to the zone table under Energie_ch and to the
    ''' building synthesis.
    ''' </summary>
    Public Sub m_Sortie_chaud_an()

        Dim ii As Short
        Dim jj As Short
        For ii = 1 To UBound(fI_consommation_ch_z_an, 1)
            For jj = 1 To UBound(fI_consommation_ch_z_an, 2)
                VELLATRO_BIBLIO.OUT.Add_KiloWatt_zone(ii, jj, VELLATRO_BIBLIO.OUT.p_chauffage, Me.Energie_ch, Me.fI_consommation_ch_z_an(ii, jj))

                VELLATRO_BIBLIO.OUT.Add_synthese_KiloWatt(ii, VELLATRO_BIBLIO.OUT.synt_conso_ch, Me.fI_consommation_ch_z_an(ii, jj))
            Next jj
        Next ii

    End Sub
    Public Sub m_Sortie_refroid_an()

        Dim ii As Short
        Dim jj As Short
        For ii = 1 To UBound(fI_consommation_fr_z_an, 1)
            For jj = 1 To UBound(fI_consommation_fr_z_an, 2)
                VELLATRO_BIBLIO.OUT.Add_KiloWatt_zone(ii, jj, VELLATRO_BIBLIO.OUT.p_Refroid, Me.Energie_fr, Me.fI_consommation_fr_z_an(ii, jj))
                VELLATRO_BIBLIO.OUT.Add_synthese_KiloWatt(ii, VELLATRO_BIBLIO.OUT.synt_conso_fr, Me.fI_consommation_fr_z_an(ii, jj))
            Next jj
        Next ii
    End Sub
    ''' <summary>
    ''' ECS is reported under Energie_ch, the same energy as heating.
    ''' </summary>
    Public Sub m_Sortie_ECS_an()
        Dim ii As Short
        Dim jj As Short
        For ii = 1 To UBound(fI_consommation_ecs_z_an, 1)
            For jj = 1 To UBound(fI_consommation_ecs_z_an, 2)
                VELLATRO_BIBLIO.OUT.Add_KiloWatt_zone(ii, jj, VELLATRO_BIBLIO.OUT.p_ECS, Me.Energie_ch, Me.fI_consommation_ecs_z_an(ii, jj))
                VELLATRO_BIBLIO.OUT.Add_synthese_KiloWatt(ii, VELLATRO_BIBLIO.OUT.synt_conso_ecs, Me.fI_consommation_ecs_z_an(ii, jj))
            Next jj
        Next ii
    End Sub
    ''' <summary>
    ''' Auxiliaries are always reported as electricity; the loop bounds come from the ECS array,
    ''' which m_init_generateur sizes like the auxiliary array.
    ''' </summary>
    Private Sub m_Sortie_Aux_an()
        Dim ii As Short
        Dim jj As Short
        For ii = 1 To UBound(fI_consommation_ecs_z_an, 1)
            For jj = 1 To UBound(fI_consommation_ecs_z_an, 2)
                VELLATRO_BIBLIO.OUT.Add_KiloWatt_zone(ii, jj, VELLATRO_BIBLIO.OUT.p_auxiliaires, VELLATRO_BIBLIO.OUT.e_Elec, Me.fI_Consommation_Qcirg_z_an(ii, jj))
                VELLATRO_BIBLIO.OUT.Add_synthese_KiloWatt(ii, VELLATRO_BIBLIO.OUT.synt_conso_aux_generation, Me.fI_Consommation_Qcirg_z_an(ii, jj))
            Next jj
        Next ii
    End Sub
    ''' <summary>
    ''' Creates the storage collection before FromXML, ToXml or any storage loop can reach it.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        Me.c_STOCKAGES_ECS = New VELLATRO_STOCKAGES_ECS
        Me.fI_QPx = 0.0#
        Me.fi_Puiss_ecrete_PACBE_ch = 0
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    ''' <summary>
    ''' Heat-network consumption: each zone's demand plus a share of the annual loss fI_Qss_an,
    ''' split between heating and ECS by their annual totals and then within a service by zone
    ''' demand. Example: heating 800, ECS 200 and loss 50 give a heating zone with 400 a value of
    ''' 400 + 50 × 0.8 × 400 / 800 = 420. With no demand the consumption arrays are left as they
    ''' were.
    ''' </summary>
    Public Sub m_Consommation_Energie_reseau_chaleur_an()

        Dim ii As Short
        Dim jj As Short
        Dim somme_ch_ecs_BT As Double
        Dim part_ch_an As Double
        Dim part_ecs_an As Double
        Dim res_ch_an As Double
        Dim res_ecs_an As Double

        somme_ch_ecs_BT = Somme_matrice2D(fI_puis_a_fournir_ch_z_an) + Somme_matrice2D(fI_puis_a_fournir_ecs_z_an)
        If somme_ch_ecs_BT > 0 Then
            part_ch_an = Somme_matrice2D(fI_puis_a_fournir_ch_z_an) / somme_ch_ecs_BT
            part_ecs_an = Somme_matrice2D(fI_puis_a_fournir_ecs_z_an) / somme_ch_ecs_BT
            If fT_is_CH = True Then
                res_ch_an = Somme_matrice2D(fI_puis_a_fournir_ch_z_an)
                If res_ch_an > 0 Then
                    For ii = 1 To UBound(fI_puis_a_fournir_ch_z_an, 1)
                        For jj = 1 To UBound(fI_puis_a_fournir_ch_z_an, 2)
                            fI_consommation_ch_z_an(ii, jj) = fI_puis_a_fournir_ch_z_an(ii, jj) + fI_Qss_an * part_ch_an * fI_puis_a_fournir_ch_z_an(ii, jj) / res_ch_an
                        Next jj
                    Next ii
                End If
            End If
            If fT_is_ECS = True Then
                res_ecs_an = Somme_matrice2D(fI_puis_a_fournir_ecs_z_an)
                If res_ecs_an > 0 Then
                    For ii = 1 To UBound(fI_puis_a_fournir_ecs_z_an, 1)
                        For jj = 1 To UBound(fI_puis_a_fournir_ecs_z_an, 2)
                            fI_consommation_ecs_z_an(ii, jj) = fI_puis_a_fournir_ecs_z_an(ii, jj) + fI_Qss_an * part_ecs_an * fI_puis_a_fournir_ecs_z_an(ii, jj) / res_ecs_an
                        Next jj
                    Next ii
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Cooling-network consumption is the annual demand itself, with no loss term.
    ''' </summary>
    Public Sub m_Consommation_Energie_reseau_refroidissement_an()
        Dim ii As Short
        Dim jj As Short
        For ii = 1 To UBound(fI_puis_a_fournir_fr_z_an, 1)
            For jj = 1 To UBound(fI_puis_a_fournir_fr_z_an, 2)
                fI_consommation_fr_z_an(ii, jj) = fI_puis_a_fournir_fr_z_an(ii, jj)
            Next jj
        Next ii

    End Sub

    ''' <summary>
    ''' Annual consumption of combustion and electric generators: ECS first, then heating, each as
    ''' an efficiency followed by a consumption. durecs is passed to a Short parameter and so
    ''' rounded. For family 7 the ECS efficiency needs fi_Qgw_ecs_an from m_perte_stockages_an, and
    ''' the heating one needs m_occupation's weights.
    ''' </summary>
    Public Sub m_Consommation_gaz_fioul_liquide_an(ByVal durecs As Double, ByVal priorite As Short)
        If Me.fT_is_ECS = True Then
            If fT_Type_generateur = 1 And fT_Spe_Type_Generateur = 3 Then
                ' --------------------------------
                ' Convecteur gaz de type C
                fT_Rconv_ECS = 1
            Else
                'Calcul du rendement de generation de l'ECS en mode annuel
                Call m_Rendement_generation_ECS_an(durecs)

            End If
            ' Calcul de la consommation annuelle de générateurs à gaz ou fioul
            Call m_Consommation_gaz_fioul_liquide_ECS_an()
        End If
        If Me.fT_is_CH = True Then
            If fT_Type_generateur = 1 And fT_Spe_Type_Generateur = 2 Then
                ' --------------------------------
                ' Convecteur gaz de type B3
                fT_Rconv_CH = 1
            Else
                Call m_Rendement_generation_CH_an(priorite)
            End If

            ' Calcul de la consommation annuelle de générateurs à gaz ou fioul
            Call m_Consommation_gaz_fioul_liquide_CH_an()
        End If
    End Sub
    ''' <summary>
    ''' ECS consumption per zone is demand / fT_Rconv_ECS plus storage loss; a zero efficiency books
    ''' only the storage loss.
    ''' </summary>
    Public Sub m_Consommation_gaz_fioul_liquide_ECS_an()
        Dim ii As Short
        Dim jj As Short

        For ii = 1 To UBound(fI_puis_a_fournir_ecs_z_an, 1)
            For jj = 1 To UBound(fI_puis_a_fournir_ecs_z_an, 2)
                If fT_Rconv_ECS > 0 Then
                    fI_consommation_ecs_z_an(ii, jj) = (fI_puis_a_fournir_ecs_z_an(ii, jj)) / (fT_Rconv_ECS) + Me.fi_Qgw_ecs_Z_an(ii, jj)
                Else
                    fI_consommation_ecs_z_an(ii, jj) = Me.fi_Qgw_ecs_Z_an(ii, jj)
                End If
                ' Family 1 subtype 2 in ECS-only mode with energy 1 and T5_ECS_thermo 1 divides by
                ' T5_COP_ECS. Example: 3000 / 1 + 200 = 3200, then / 2.5 = 1280.
                If fT_Type_generateur = 1 And fT_Spe_Type_Generateur = 2 And Mode_production = 5 And Energie_ch = 1 Then
                    If T5_ECS_thermo = 1 And T5_COP_ECS > 0 Then
                        Me.fI_consommation_ecs_z_an(ii, jj) = fI_consommation_ecs_z_an(ii, jj) / T5_COP_ECS
                    End If
                End If
            Next jj
        Next ii

    End Sub
    ''' <summary>
    ''' Heating consumption per zone is demand / fT_Rconv_CH; family 1 subtype 2 first adds its
    ''' share of fi_Qq_an and reports it as generation loss. A zero efficiency books 0.
    ''' </summary>
    Public Sub m_Consommation_gaz_fioul_liquide_CH_an()
        Dim ii As Short
        Dim jj As Short
        Dim pertes_convecteurB3_z_an(,) As Double
        ReDim pertes_convecteurB3_z_an(UBound(fI_puis_a_fournir_ch_z_an, 1), UBound(fI_puis_a_fournir_ch_z_an, 2))
        If fT_Type_generateur = 1 And fT_Spe_Type_Generateur = 2 Then
            For ii = 1 To UBound(fI_puis_a_fournir_ch_z_an, 1)
                For jj = 1 To UBound(fI_puis_a_fournir_ch_z_an, 2)
                    If Somme_matrice2D(fI_puis_a_fournir_ch_z_an) > 0 Then
                        ' Shared by demand: a zone with 300 of 1200 gets a quarter of fi_Qq_an.
                        pertes_convecteurB3_z_an(ii, jj) = fi_Qq_an * (fI_puis_a_fournir_ch_z_an(ii, jj)) / Somme_matrice2D(fI_puis_a_fournir_ch_z_an)
                        VELLATRO_BIBLIO.OUT.Add_synthese_KiloWatt(ii, VELLATRO_BIBLIO.OUT.synt_perte_totale_gene, pertes_convecteurB3_z_an(ii, jj))
                    End If
                Next jj
            Next ii
        End If
        For ii = 1 To UBound(fI_puis_a_fournir_ch_z_an, 1)
            For jj = 1 To UBound(fI_puis_a_fournir_ch_z_an, 2)
                If fT_Rconv_CH > 0 Then
                    If fT_Type_generateur = 1 And fT_Spe_Type_Generateur = 2 Then
                        fI_consommation_ch_z_an(ii, jj) = (pertes_convecteurB3_z_an(ii, jj) + fI_puis_a_fournir_ch_z_an(ii, jj)) / (fT_Rconv_CH)
                    Else
                        fI_consommation_ch_z_an(ii, jj) = (fI_puis_a_fournir_ch_z_an(ii, jj)) / (fT_Rconv_CH)
                    End If
                Else
                    fI_consommation_ch_z_an(ii, jj) = 0
                End If
            Next jj
        Next ii
    End Sub
    ''' <summary>
    ''' ECS uses the heating factor fT_Cep_ch, since ECS shares Energie_ch.
    ''' </summary>
    Public Sub m_calcul_Energie_primaire_an()
        Me.fI_Energie_Primaire_ecs_an = Somme_matrice2D(fI_consommation_ecs_z_an) * fT_Cep_ch
        Me.fI_Energie_Primaire_ch_an = Somme_matrice2D(fI_consommation_ch_z_an) * fT_Cep_ch
        Me.fI_Energie_Primaire_fr_an = Somme_matrice2D(fI_consommation_fr_z_an) * fT_Cep_fr
    End Sub
    ''' <summary>
    ''' Electric heating: consumption equals annual demand and primary energy uses CST.CEP_ELEC
    ''' rather than fT_Cep_ch. Loop bounds come from the step array, which has the same size as the
    ''' annual one.
    ''' </summary>
    Public Sub m_Consommation_Energie_primaire_effet_joule_an()
        Dim ii As Short
        Dim jj As Short
        For ii = 1 To UBound(fi_puis_a_fournir_ch_z, 1)
            For jj = 1 To UBound(fi_puis_a_fournir_ch_z, 2)
                fI_consommation_ch_z_an(ii, jj) = fI_puis_a_fournir_ch_z_an(ii, jj)
            Next jj
        Next ii

        Me.fI_Energie_Primaire_ch_an = Somme_matrice2D(fI_consommation_ch_z_an) * VELLATRO_BIBLIO.CST.CEP_ELEC

    End Sub
    ''' <summary>
    ''' Base-10 logarithm through natural logarithms; X must be positive for a finite result.
    ''' </summary>
    Private Function LOG10(ByVal X As Double) As Double
        Return Math.Log(X) / Math.Log(10)
    End Function
    Private Sub Class_Terminate_Renamed()
        Me.c_STOCKAGES_ECS = Nothing
    End Sub

    ''' <summary>
    ''' Resets derived and step state, sets the result arrays to Nothing and clears each storage,
    ''' while the c_ configuration is kept. Released arrays must be allocated again by
    ''' m_init_generateur before any method reads them.
    ''' </summary>
    Friend Sub Clear()
        Me.ft_Impact_air_eau_ext_ch = 0
        Me.ft_Impact_air_eau_ext_fr = 0
        Me.ft_COP_Saisonnier = 0
        Me.fT_plancher = 0
        Me.ft_Ret = 0
        Me.fT_Cep_ch = 0
        Me.fT_Cep_fr = 0
        Me.fT_RrecGen = 0
        Me.fI_Tmin = 0
        Me.fT_Pn = 0
        Me.fT_Pn_fr = 0
        Me.fT_Pcirg = 0
        Me.fT_Type_generateur = 0
        Me.fT_Spe_Type_Generateur = 0
        Me.fT_Twhg = 0

        Me.fI_Qgw_rec_an = 0
        Me.fi_Qgw_ecs_an = 0
        Me.fi_Qgw_recupere_an = 0
        Me.fI_puis_a_fournir_fr = 0
        Me.fI_puis_a_fournir_ch = 0
        Me.fI_puis_a_fournir_ecs = 0
        Me.fI_consommation_ecs = 0
        Me.fI_consommation_ch = 0
        Me.fI_consommation_fr = 0
        Me.fI_QPx = 0

        Me.fI_Qpar_recupere_B_an = Nothing
        Me.fI_Qpar = 0
        Me.fI_Qg_recuperable = 0
        Me.fi_Qg = 0
        Me.fi_conso_generateur = 0
        Me.fI_Energie_Primaire_ecs_an = 0
        Me.fI_Energie_Primaire_ch_an = 0
        Me.fI_Energie_Primaire_fr_an = 0
        Me.fI_Energie_Primaire_aux = 0

        Me.fI_ECS_Qw_generateur_z_h = Nothing
        Me.fI_ECS_Qw_generateur_z_an = Nothing
        Me.fI_ECS_Qw_generateur_h = Nothing
        Me.fI_ECS_Qw_generateur_an = 0

        Me.fI_ECS_Qdw_generateur_z_h = Nothing
        Me.fI_ECS_Qdw_generateur_z_an = Nothing
        Me.fI_ECS_Qdw_generateur_h = Nothing
        Me.fI_ECS_Qdw_generateur_an = 0

        Me.fI_ECS_Qdwrec_generateur_z_h = Nothing
        Me.fI_ECS_Qdwrec_generateur_z_an = Nothing
        Me.fI_ECS_Qdwrec_generateur_h = Nothing
        Me.fI_ECS_Qdwrec_generateur_an = 0

        Me.fI_ECS_Qgw_generateur_z_an = Nothing
        Me.fI_ECS_Qgw_generateur_an = 0

        Me.fI_ECS_Qgwrec_generateur_z_an = Nothing
        Me.fI_ECS_Qgwrec_generateur_an = 0

        Me.fT_Ccop = 0
        Me.fT_CEER = 0
        Me.fT_cop_inf3 = 0
        Me.fT_cop_sup7 = 0
        Me.fT_cop_37 = 0
        Me.fi_conso_THERMODYN_ch = 0
        Me.fi_conso_THERMODYN_fr = 0
        Me.fi_COP_corr = 0
        Me.fi_EER_corr = 0
        Me.fT_Dss = 0
        Me.fT_Tprs = 0
        Me.fT_Bss = 0
        Me.fT_regul_ch = 0
        Me.fT_eau_ch = 0
        Me.fT_cop_p3 = 0
        Me.fT_is_PACBE = False
        Me.fT_is_DRV = False
        Me.fT_is_FRIGO = False

        Me.fi_PACBE_reste_fournir_ch = 0
        Me.fi_PACBE_reste_fournir_fr = 0
        Me.fi_Puiss_ecrete_PACBE_ch = 0
        Dim j As Short
        For j = 1 To Me.c_STOCKAGES_ECS.Count
            c_STOCKAGES_ECS(j).Clear()
        Next j


    End Sub

#End Region
    ''' <summary>
    ''' Annual ECS efficiency per unit: 1 / Rconv = 1 / fT_Rpn + standby loss over its hours / Qw +
    ''' pilot loss over its hours / Qw. A generator that also heats counts half the pilot, and
    ''' family 7 adds storage losses fi_Qgw_ecs_an. Kept-warm generators lose standby over the year
    ''' less vacations, others over the ECS hours less usage vacation. Qw ≤ 0 gives 0.
    ''' </summary>
    Public Function m_Rendement_generation_ECS_an(ByVal T_duree_ecs As Short) As Double

        '================================================================================='
        'Rendement de generation en mode annuel'
        '================================================================================='
        'I operations'
        '------------
        Dim Qw As Double
        Dim Tmin As Double
        ' Qw is the annual ECS demand per unit.
        Qw = Somme_matrice2D(fI_puis_a_fournir_ecs_z_an) / Me.c_Nb_identique
        Select Case Me.fT_Type_generateur
            Case 8 'Chaudieres bois
                Me.fT_Qp0_corr = Me.fT_QP0
            Case 6

                Me.fT_Qp0_corr = Me.fT_QP0

            Case Else
                ' Other families rescale QP0 to the storage temperature by ((Tmin − 20) / 30)^1.25
                ' / fT_Rpn. Example: Tmin 70 gives (50/30)^1.25 ≈ 1.894, so QP0 0.2 and fT_Rpn 0.9
                ' give ≈ 0.421.
                If (Me.c_instantannee = 1) Then
                    Tmin = 50
                Else
                    Tmin = 70
                End If
                Me.fT_Qp0_corr = Me.fT_QP0 * ((Tmin - 20) / 30) ^ 1.25 / Me.fT_Rpn

        End Select
        If (Qw > 0) Then
            If (Me.fT_is_CH = True) Then
                If (Me.c_Maintenu = 1) Then
                    ' Example: fT_Rpn 0.9, Qp0_corr 0.421, no vacation, Qw 20000 and no pilot:
                    ' 0.421 × 8760 / 20000 ≈ 0.184, so Rconv = 1 / (1.111 + 0.184) ≈ 0.772.
                    fT_Rconv_ECS = 1 / (1 / Me.fT_Rpn + (Me.fT_Qp0_corr * (8760 - Me.fT_duree_vacances_max_an) / Qw) + ((8760 - T_duree_ecs - Me.fT_duree_vacances_max_an + fT_duree_vacances_usage) * 0.5 * Me.fT_Pv / Qw))
                Else
                    fT_Rconv_ECS = 1 / (1 / Me.fT_Rpn + (Me.fT_Qp0_corr * (T_duree_ecs - fT_duree_vacances_usage) / Qw) + ((8760 - T_duree_ecs - Me.fT_duree_vacances_max_an + fT_duree_vacances_usage) * 0.5 * Me.fT_Pv / Qw))
                End If
            Else

                ' fi_Qgw_ecs_an must already hold this generator's storage losses from
                ' m_perte_stockages_an.
                If Me.fT_Type_generateur = 7 Then 'POUR LE THERMODYN DANS LE CALCUL DE L'EI
                    If (Me.c_Maintenu = 1) Then
                        Me.fT_Rconv_ECS = 1 / (1 / Me.fT_Rpn + ((Me.fT_Qp0_corr * (8760 - Me.fT_duree_vacances_max_an) + Me.fi_Qgw_ecs_an) / Qw) + ((8760 - T_duree_ecs - Me.fT_duree_vacances_max_an + fT_duree_vacances_usage) * Me.fT_Pv / Qw))
                    Else
                        Me.fT_Rconv_ECS = 1 / (1 / Me.fT_Rpn + ((Me.fT_Qp0_corr * (8760 - Me.fT_duree_vacances_max_an) + Me.fi_Qgw_ecs_an) / Qw) + ((8760 - T_duree_ecs - Me.fT_duree_vacances_max_an + fT_duree_vacances_usage) * Me.fT_Pv / Qw))
                    End If
                Else
                    If (Me.c_Maintenu = 1) Then
                        fT_Rconv_ECS = 1 / (1 / Me.fT_Rpn + (Me.fT_Qp0_corr * (8760 - Me.fT_duree_vacances_max_an) / Qw) + ((8760 - T_duree_ecs - Me.fT_duree_vacances_max_an + fT_duree_vacances_usage) * Me.fT_Pv / Qw))
                    Else
                        fT_Rconv_ECS = 1 / (1 / Me.fT_Rpn + (Me.fT_Qp0_corr * (T_duree_ecs - fT_duree_vacances_usage) / Qw) + ((8760 - T_duree_ecs - Me.fT_duree_vacances_max_an + fT_duree_vacances_usage) * Me.fT_Pv / Qw))
                    End If
                End If


            End If
        Else
            Me.fT_Rconv_ECS = 0
        End If

        Return (Me.fT_Rconv_ECS)

    End Function

    ''' <summary>
    ''' Annual heating efficiency over ten load bands: each band gets a water temperature, a standby
    ''' loss and losses at intermediate and full power, from which the loss at the band's load is
    ''' interpolated; delivered and consumed power are then weighted by fT_coef_pond_ch. fT_Rconv_CH
    ''' = Σ delivered / (Σ consumed + standby × duration + pilot), or 0 when that denominator is 0.
    ''' Needs m_occupation (or the cascade arrays), fT_T100, fT_Regulation and fT_Cdimref_ch.
    ''' </summary>
    Public Sub m_Rendement_generation_CH_an(ByRef priorite As Short)
        Dim i As Short
        Dim ch_partielles_init_an(10) As Double
        Dim Tmin_df(10) As Double
        Dim Qp0_etoile_df(10) As Double
        Dim rpint_df(10) As Double
        Dim ei_Rpn_regimebasse_df(10) As Double
        Dim pint_generateur_tot_df(10) As Double
        Dim Pc_coll_conso_normale_df(10) As Double
        Dim rw_df(10) As Double
        Dim pc_df(10) As Double
        Dim prw_df(10) As Double
        Dim pmin_df(10) As Double
        Dim pertes_charge_partielles_an(10) As Double
        Dim pertes_arret_an As Double
        ' Low-temperature and condensing boilers put the first break point at 15 % load; others
        ' use the intermediate ratio.
        If Me.fT_Basse_temperature Or Me.fT_Condensation = True Then
            Me.fT_charge_min_rw = 0.15
        Else
            Me.fT_charge_min_rw = Me.fT_ratio_int
        End If

        If Me.fT_Condensation = True Then
            Me.fT_coef_rpint = 0.002
        Else
            Me.fT_coef_rpint = 0.001
        End If

        ' Standby loss counts for 60 % of the time when kept warm, 30 % otherwise.
        If Me.c_Maintenu = 1 Then
            Me.fT_duree_perte_arret = 0.6
        Else
            Me.fT_duree_perte_arret = 0.3
        End If

        ReDim Me.fT_charge_partielle_init_ch(10)

        Me.fT_charge_partielle_init_ch(1) = 0.05
        Me.fT_charge_partielle_init_ch(2) = 0.15
        Me.fT_charge_partielle_init_ch(3) = 0.25
        Me.fT_charge_partielle_init_ch(4) = 0.35
        Me.fT_charge_partielle_init_ch(5) = 0.45
        Me.fT_charge_partielle_init_ch(6) = 0.55
        Me.fT_charge_partielle_init_ch(7) = 0.65
        Me.fT_charge_partielle_init_ch(8) = 0.75
        Me.fT_charge_partielle_init_ch(9) = 0.85
        Me.fT_charge_partielle_init_ch(10) = 0.95
        ' In a cascade, band loads and weights come from the cascade arrays; otherwise the
        ' midpoints 0.05 to 0.85 are divided by fT_Cdimref_ch and the top band stays 0.95.
        ' Example: fT_Cdimref_ch 1.5 turns 0.15 into 0.1.
        If (Me.fT_is_cascade_GFL = True) Then
            For i = 1 To 10
                ch_partielles_init_an(i) = fT_TxCharg_ch(i)
                fT_coef_pond_ch(i) = fT_R_generateur(i)
            Next i
        Else
            For i = 1 To 9
                ch_partielles_init_an(i) = Me.fT_charge_partielle_init_ch(i) / Me.fT_Cdimref_ch
            Next i
            ch_partielles_init_an(10) = Me.fT_charge_partielle_init_ch(10)
        End If
        For i = 1 To 10
            ' Band water temperature falls linearly with load from fT_T100 but not below fI_Tmin.
            ' Example: fT_T100 70, fT_Regulation 1 and load 0.25 give 70 − 0.75 × 50 = 32.5,
            ' raised to a Tmin of 45.
            Tmin_df(i) = Max(Me.fI_Tmin, (Me.fT_T100 - (1 - ch_partielles_init_an(i)) * Me.fT_Regulation * (Me.fT_T100 - 20)))
        Next i
        Select Case Me.fT_Type_generateur
            Case 2 ' Chaudieres gaz et fioul
                For i = 1 To 10
                    ' Gas and fuel boilers rescale QP0 to each band's temperature as the ECS
                    ' method does; other families use QP0 unchanged.
                    Qp0_etoile_df(i) = Me.fT_QP0 * ((Tmin_df(i) - 20) / 30) ^ 1.25 / Me.fT_Rpn

                Next i
            Case 8 'Chaudieres bois
                For i = 1 To 10
                    Qp0_etoile_df(i) = Me.fT_QP0
                Next i
            Case Else
                For i = 1 To 10
                    Qp0_etoile_df(i) = Me.fT_QP0
                Next i
        End Select
        Select Case Me.fT_Type_generateur
            Case 2 ' Chaudieres gaz et fioul'
                If Me.fT_Condensation Then
                    For i = 1 To 10
                        ' Intermediate-power efficiency rises as the band temperature drops below
                        ' 33 (condensing), 40 (low-temperature) or 50. Example: c_Rpint 0.95 at 45
                        ' for a condensing boiler gives 0.95 − 0.024 = 0.926.
                        rpint_df(i) = Me.c_Rpint + 0.002 * (33 - Tmin_df(i))
                    Next i
                ElseIf Me.fT_Basse_temperature Then
                    For i = 1 To 10
                        rpint_df(i) = Me.c_Rpint + 0.001 * (40 - Tmin_df(i))
                    Next i
                Else
                    For i = 1 To 10
                        rpint_df(i) = Me.c_Rpint + 0.001 * (50 - Tmin_df(i))
                    Next i
                End If
            Case 4, 5
                Dim rapport_puiss_generateur_gaz_fioul As Double
                ' Families 4 and 5 derive one efficiency from the standby share of QP0 + fT_Pn.
                ' Example: QP0 1 and fT_Pn 19 give 0.05, so fT_Rpn / 1.1167.
                rapport_puiss_generateur_gaz_fioul = Me.fT_QP0 / (Me.fT_QP0 + Me.fT_Pn)


                For i = 1 To 10
                    rpint_df(i) = Me.fT_Rpn / (1 + rapport_puiss_generateur_gaz_fioul * (7 / 3))
                Next i

            Case Else
                For i = 1 To 10
                    rpint_df(i) = Me.c_Rpint
                Next i
        End Select
        For i = 1 To 10
            ' Losses at intermediate power, (1 − r) × fT_Pint_ch / r. Example: r 0.926 and
            ' fT_Pint_ch 7.2 give ≈ 0.575.
            ei_Rpn_regimebasse_df(i) = (1 - rpint_df(i)) * fT_Pint_ch / rpint_df(i)
        Next i

        For i = 1 To 10
            Select Case Me.fT_Type_generateur
                Case 2 ' Chaudieres gaz et fioul
                    ' Full-power efficiency of gas and fuel boilers rises by 0.001 per degree
                    ' below 70.
                    pint_generateur_tot_df(i) = Me.fT_Rpn + 0.001 * (70 - Tmin_df(i))

                Case Else
                    pint_generateur_tot_df(i) = Me.fT_Rpn
            End Select
        Next i

        For i = 1 To 10
            ' Losses at full power, same form as at intermediate power but on c_Pnom.
            Pc_coll_conso_normale_df(i) = (1 - pint_generateur_tot_df(i)) * c_Pnom / pint_generateur_tot_df(i)
        Next i

        For i = 1 To 10
            Select Case Me.fT_Type_generateur
                Case 4, 5
                Case Else
                    ' Losses at the first break point, scaled from the intermediate losses by
                    ' charge_min / ratio_int; families 4 and 5 do not use it.
                    pmin_df(i) = ei_Rpn_regimebasse_df(i) * Me.fT_charge_min_rw / fT_ratio_int
            End Select
        Next i

        For i = 1 To 10
            pc_df(i) = ch_partielles_init_an(i) * c_Pnom
        Next i
        For i = 1 To 10
            Select Case Me.fT_Type_generateur
                Case 4, 5
                    ' Families 4 and 5 take losses proportional to delivered power, scaled by
                    ' fT_maj and clamped at 0.
                    prw_df(i) = Me.fT_maj * (1 - Me.fT_Rpn) * pc_df(i) / Me.fT_Rpn
                    If prw_df(i) < 0 Then prw_df(i) = 0
                Case Else
                    ' Three segments: from standby loss at load 0 to pmin at fT_charge_min_rw,
                    ' then to the intermediate losses at fT_ratio_int, then to the full-power
                    ' losses at load 1. Example: ratio_int 0.3 and load 0.65 land at 0.35 / 0.7,
                    ' halfway along the last segment.
                    If ch_partielles_init_an(i) < Me.fT_charge_min_rw Then
                        prw_df(i) = Qp0_etoile_df(i) + ch_partielles_init_an(i) * (pmin_df(i) - Qp0_etoile_df(i)) / Me.fT_charge_min_rw
                    ElseIf ch_partielles_init_an(i) < Me.fT_ratio_int Then
                        prw_df(i) = pmin_df(i) + (ei_Rpn_regimebasse_df(i) - pmin_df(i)) * (ch_partielles_init_an(i) - Me.fT_charge_min_rw) / (Me.fT_ratio_int - Me.fT_charge_min_rw)
                    Else
                        prw_df(i) = Pc_coll_conso_normale_df(i)
                        prw_df(i) = prw_df(i) - ei_Rpn_regimebasse_df(i)
                        prw_df(i) = prw_df(i) * (ch_partielles_init_an(i) - Me.fT_ratio_int)
                        prw_df(i) = prw_df(i) / (1 - Me.fT_ratio_int)
                        prw_df(i) = prw_df(i) + ei_Rpn_regimebasse_df(i)
                    End If
            End Select
        Next i

        For i = 1 To 10
            If pc_df(i) = 0 Then
                pertes_charge_partielles_an(i) = 0
            Else
                ' Consumed over delivered power for the band; a band with zero load stores 0.
                pertes_charge_partielles_an(i) = (pc_df(i) + prw_df(i)) / pc_df(i)
            End If
        Next i

        For i = 1 To 10
            If pertes_charge_partielles_an(i) = 0 Then
                rw_df(i) = 1
            Else
                rw_df(i) = 1 / pertes_charge_partielles_an(i)
            End If
        Next i

        ReDim Me.fT_Pfournie_ponderee_ch(10)

        For i = 1 To 10
            ' Delivered power weighted by the band's weight; the consumed value below multiplies
            ' it by the band's ratio.
            Me.fT_Pfournie_ponderee_ch(i) = Me.c_Pnom * ch_partielles_init_an(i) * Me.fT_coef_pond_ch(i)
        Next i

        ReDim Me.fT_Pconso_pondere_fonctionnement_ch(10)

        For i = 1 To 10
            Me.fT_Pconso_pondere_fonctionnement_ch(i) = Me.fT_Pfournie_ponderee_ch(i) * pertes_charge_partielles_an(i)
        Next i
        Dim res_pond As Double
        res_pond = 0
        For i = 1 To 10
            res_pond = res_pond + Me.fT_Pfournie_ponderee_ch(i)
        Next i
        Dim res_pond_conso As Double
        res_pond_conso = 0
        For i = 1 To 10
            res_pond_conso = res_pond_conso + Me.fT_Pconso_pondere_fonctionnement_ch(i)
        Next i
        Dim rw_gene_tot As Double
        If res_pond_conso <> 0 Then
            rw_gene_tot = res_pond / res_pond_conso
        Else
            rw_gene_tot = 0
        End If
        ' A kept-warm generator that also makes ECS gets no standby term here; its ECS efficiency
        ' already includes standby over the year.
        If Me.c_Maintenu = 1 And Me.fT_is_ECS = True Then
            pertes_arret_an = 0
        Else
            Select Case Me.fT_Type_generateur
                Case 2 ' Chaudieres gaz et fioul
                    ' Gas and fuel boilers rescale standby to fI_Tmin like the band losses; other
                    ' families use QP0.
                    pertes_arret_an = Me.fT_QP0 / Me.fT_Rpn * ((Me.fI_Tmin - 20) / 30) ^ 1.25

                Case Else
                    pertes_arret_an = Me.fT_QP0
            End Select
        End If
        Dim pertes_arret_net As Double
        ' Standby loss counted only for the fT_duree_perte_arret share of time.
        pertes_arret_net = pertes_arret_an * Me.fT_duree_perte_arret
        Dim ei_sum_consof_tot_an As Double = res_pond_conso
        ' Only the kept-warm ECS case leaves standby out; every other case uses the same
        ' denominator with standby and pilot.
        If Me.fT_is_ECS Then
            If Me.c_Maintenu = 1 Then
                If (ei_sum_consof_tot_an + Me.fT_Pv) <> 0 Then
                    Me.fT_Rconv_CH = res_pond / (ei_sum_consof_tot_an + Me.fT_Pv)
                Else
                    Me.fT_Rconv_CH = 0
                End If
            Else
                If (ei_sum_consof_tot_an + pertes_arret_net + 1 * Me.fT_Pv) <> 0 Then
                    Me.fT_Rconv_CH = res_pond / (ei_sum_consof_tot_an + pertes_arret_net + 1 * Me.fT_Pv)
                Else
                    Me.fT_Rconv_CH = 0
                End If
            End If
        Else
            If Me.c_Maintenu = 1 Then
                If (ei_sum_consof_tot_an + pertes_arret_net + 1 * Me.fT_Pv) <> 0 Then
                    Me.fT_Rconv_CH = res_pond / (ei_sum_consof_tot_an + pertes_arret_net + 1 * Me.fT_Pv)
                Else
                    Me.fT_Rconv_CH = 0
                End If
            Else
                If (ei_sum_consof_tot_an + pertes_arret_net + 1 * Me.fT_Pv) <> 0 Then
                    Me.fT_Rconv_CH = res_pond / (ei_sum_consof_tot_an + pertes_arret_net + 1 * Me.fT_Pv)
                Else
                    Me.fT_Rconv_CH = 0
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scales annual heating and cooling demand by each building's recovery ratio; both arrays must
    ''' have the same dimensions, and each call scales them again.
    ''' </summary>
    Public Sub m_Correctif_ratio_recuperation_an()
        Dim i As Short
        Dim j As Short
        For i = 1 To UBound(fI_puis_a_fournir_ch_z_an, 1)
            For j = 1 To UBound(fI_puis_a_fournir_ch_z_an, 2)
                fI_puis_a_fournir_ch_z_an(i, j) = fI_puis_a_fournir_ch_z_an(i, j) * fi_R_recuperes_ch_B_an(i)
                fI_puis_a_fournir_fr_z_an(i, j) = fI_puis_a_fournir_fr_z_an(i, j) * fi_R_recuperes_fr_B_an(i)
            Next j
        Next i
    End Sub
End Class
