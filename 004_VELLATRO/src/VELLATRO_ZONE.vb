' Models one zone of a building for a stepped thermal, airflow and ECS simulation. The zone stores
' its inputs and owns collections of groups, CTAs and ECS networks, writes and reads them as a
' CX_node tree, and drives the children in a fixed order. Setup methods fill week profiles,
' setpoints, gains, the ECS coefficient, leakage and façade pressure tables; m_init_permea_zone
' depends on fT_AtBat_z_autre_cas from m_AtBat. Each step, m_INIT_Pas_En_Cours picks the active
' CTA flows. m_Calcule_Besoin_De_la_Zone then runs setpoints and gains, mean interior conditions,
' window and duct ventilation, CTA keys and mass flows, an air mass balance solved for interior
' pressure by ZBRENF, group needs, ECS and the save for the next step. Fields such as fI_pib,
' fI_Iocc and fI_FlagDAC_DAV carry state between methods and steps, so the call order matters.
Imports System.Math
Imports VELLATRO.bibliio
'##ModelId=5A4B8F8B0219
Public Class VELLATRO_ZONE

    '   énumérations publiques
    '   variables privées
    Private c_name As String
    ''' <summary>
    ''' The c_ fields hold the zone inputs behind the public properties. ToXml writes them and
    ''' FromXML reads them back, while m_INIT_ZONE and m_AFFECTATION_PROFILS turn them into the fT_
    ''' working values used during the simulation.
    ''' </summary>
    Private c_Id As Short
    Private c_usage As Short
    ''' <summary>
    ''' Multiplies the hourly ECS draw in m_Calcule_ECS. In m_INIT_ZONE it is divided by nb_maison
    ''' (usage 1) or nb_Logement (usage 2) to get the per-unit value that selects the ECS
    ''' coefficient formula.
    ''' </summary>
    Private c_nu As Double
    Private c_nb_Logement As Short
    ''' <summary>
    ''' A percentage: m_INIT_ZONE turns it into fT_Ratio_reduction_ecs = 1 − value/100, so 20 gives
    ''' 0.8. Project mode forces the input back to 0 and the ratio to 1.
    ''' </summary>
    Private c_Reduction_ecs As Short
    ''' <summary>
    ''' Passed to every group as ft_Hz. When fT_ihtt is not 1 it sets the stack height Htt =
    ''' Min(value, 15)/2, and it also enters the XP_max term of m_Init_PCC100.
    ''' </summary>
    Private c_hz As Double
    Private c_Ind_TE As Short
    Private c_TypeProgrammateur_ch As Short
    Private c_TypeProgrammateur_fr As Short
    ''' <summary>
    ''' The value 99 makes m_init_permea_zone use the usage table value Usage_type(10, usage)/10
    ''' instead of this input as the per-area leakage.
    ''' </summary>
    Private c_q4pasurf As Double
    Private c_nb_maison As Short
    ''' <summary>
    ''' Each Scenario flag pairs with a plan string. When the flag is 1 and CLIMAT.faisabilite is 1,
    ''' m_AFFECTATION_PROFILS replaces the built-in hourly or weekly profile with the plan string
    ''' split on "/".
    ''' </summary>
    Private c_saisir_occ As Short
    Private c_plan_occ As String
    Private c_saisir_vacances As Short
    Private c_plan_vacances As String
    Private c_saisir_ventilation As Short
    Private c_plan_ventilation As String
    Private c_saisir_eclairage As Short
    Private c_plan_eclairage As String
    ''' <summary>
    ''' For c_appInt and c_ECS_a, -1 means keep the usage-table value. Any other value overrides
    ''' that value, but only when CLIMAT.faisabilite is 1.
    ''' </summary>
    Private c_appInt As Double
    Private c_ECS_a As Double

    '   autres variables privées
    '   variables publiques    
    '##ModelId=5A4B8F8B023E    
    Public fT_Ratio_reduction_ecs As Double

    '##ModelId=5A4B8F8B022C
    Public ft_Az As Double
    '##ModelId=5A4B8F8B0208
    Public ft_NumeroZone As Short
    '##ModelId=5A4B8F8B01F4
    Public fT_cle_bat As Short
    Public fT_AZe As Double
    ''' <summary>
    ''' Sum of the groups' fT_ATbat_groupe, rebuilt by m_AtBat.
    ''' </summary>
    Public fT_AtBat_z As Double
    ''' <summary>
    ''' fT_AtBat_z minus the share belonging to ventilations with systeme_ventilation 1.
    ''' m_init_permea_zone multiplies the per-area leakage by it, so m_AtBat has to run before that
    ''' method or the zone leakage keeps only the group terms.
    ''' </summary>
    Public fT_AtBat_z_autre_cas As Double
    '##ModelId=5A4B8F8B01A6
    Public fT_At_z As Double
    ''' <summary>
    ''' Per-step Hv values from m_Calcul_Hv. After m_COMPILATION_Debits_moyens_Annuel_Groupe they
    ''' hold the yearly average instead.
    ''' </summary>
    Public fT_Hv_hors_permea As Double
    Public fT_Hv_total As Double
    ''' <summary>
    ''' ft_H = ft_Ht + yearly mean fT_Hv_total, set by m_COMPILATION_Debits_moyens_Annuel_Groupe and
    ''' handed to each group's m_INIT_Emetteur.
    ''' </summary>
    Public ft_H As Double
    Public ft_Ht As Double
    ''' <summary>
    ''' A copy of ft_Ht kept only when m_Calcul_Ht_zone runs in project mode or with FLAG_ENV_ThE.
    ''' </summary>
    Public ft_Ht_C_Cref As Double
    ''' <summary>
    ''' Running sums of the per-step Hv values. Neither Clear nor any init in this class resets
    ''' them, so they grow with every call to m_Calcul_Hv.
    ''' </summary>
    Public fT_Hv_hors_permea_moyen As Double
    Public ft_Hv_total_moyen As Double
    Public fT_volume As Double
    ''' <summary>
    ''' Set by usage code in m_INIT_ZONE and copied into each ECS network; for usages 7 to 10 the
    ''' yearly maximum is 46 × 5 × 12 = 2760.
    ''' </summary>
    Public fT_duree_vacances_max_an_ecs As Short
    Public fT_duree_vacances_usage_ecs As Short

    Private fT_p_Az As Double
    ''' <summary>
    ''' Total zone leakage coefficient from m_init_permea_zone. The leakage law in m_QMDEFALG scales
    ''' each share by (Δp/4)^(2/3), so this is the flow at a pressure difference of 4. It is split
    ''' into fI_Q4pait and also used by m_Init_PCC100.
    ''' </summary>
    Private fT_Q4pa As Double

    ''' <summary>
    ''' Building height given to m_INIT_ZONE. It selects the Hbi class: below 15 → 1, from 15 to 50
    ''' → 2, above 50 → 3.
    ''' </summary>
    Private fT_hbat As Double
    ''' <summary>
    ''' Set to 1 or 2 from Usage_type(11), overridden for usage 2 by Ind_TE. A value of 1 uses two
    ''' façade columns in the leakage, inlet and pressure tables; 2 uses three.
    ''' </summary>
    Private fT_It As Short
    ''' <summary>
    ''' Set from Usage_type(12). A value of 1 gives stack height 1.5 and, together with fT_It 1, the
    ''' Cplnt coefficients and inlets on the first row only; otherwise Cplt is used and inlets are
    ''' spread over both rows.
    ''' </summary>
    Private fT_ihtt As Short

    '   pour pas en cours
    Private fI_FlagRelance_ch As Short
    ''' <summary>
    ''' Set by m_Relance: 1 means the current unoccupied hour already uses the setpoint of the next
    ''' occupied hour.
    ''' </summary>
    Private fI_FlagRelance_fr As Short
    Private fI_Tcc As Double
    ''' <summary>
    ''' A zone-wide latch for CTAs in m_Calcule_DEBIT_SPEC_CTA. It is set to 1 when an unoccupied
    ''' step in season switches a type 2 CTA to occupied flows, and reset by an occupied step or the
    ''' step right after occupancy. All CTAs of the zone share it.
    ''' </summary>
    Private fI_FlagDAC_DAV As Short
    '   pour 1er passage
    Private fT_Profil_Eclairage As Short
    Private fT_Profil_ventilation As Short
    ''' <summary>
    ''' Hourly flags indexed by hour of week 1..168 and weekly flags indexed by week 1..53, with
    ''' index 0 unused. Their product is the occupancy state fI_Iocc.
    ''' </summary>
    Private fT_OCCUPATION_Fhocc() As Short
    Private fT_OCCUPATION_Fwocc() As Short
    ''' <summary>
    ''' Setpoints per hour of week, plus the reduced values used outside occupancy; all are filled
    ''' by m_AFFECTATION_PROFILS.
    ''' </summary>
    Private fT_CONSIGNES_Tcc_semaine() As Double
    Private fT_CONSIGNES_Tcc_reduit As Double
    Private fT_CONSIGNES_Tcf_semaine() As Double
    Private fT_CONSIGNES_Tcf_reduit As Double
    ''' <summary>
    ''' Gains profiles cloned from the occupancy profiles. m_GESTION_GROUPES multiplies them by the
    ''' unit values and by each group's area.
    ''' </summary>
    Private fT_APPORTS_Fhappsens() As Short
    Private fT_APPORTS_Fwappsens() As Short
    Private fT_APPORTS_Fhapplat() As Short
    Private fT_APPORTS_Fwapplat() As Short
    Private fT_APPORTS_AppSensUnit As Double
    Private fT_APPORTS_ApplatUnit As Double
    Private fT_APPORTS_RatioConv As Double
    '##ModelId=5A5E71CC03CA
    Private fT_ECS_a As Double
    ''' <summary>
    ''' Hourly ECS draw profile chosen by Usage_type(13). fT_ECS_a is the coefficient it multiplies,
    ''' and m_Calcule_duree_hebdo_ecs counts its non-zero hours.
    ''' </summary>
    Private fT_ECS_ah() As Double
    ''' <summary>
    ''' Restart lead times in hours, one for JSEM 1 and one for other days. They come from the
    ''' CST.duree_relance tables according to the programmer type.
    ''' </summary>
    Private fT_Relance_Lundi_ch As Double
    Private fT_Relance_Semaine_ch As Double
    Private fT_Relance_Lundi_fr As Double
    Private fT_Relance_Semaine_fr As Double
    ''' <summary>
    ''' Lighting hourly and weekly flags. Their product becomes each group's fI_IEcl.
    ''' </summary>
    Private fT_ECLAIRAGE_FhEcl() As Short
    Private fT_ECLAIRAGE_FwEcl() As Short

    ''' <summary>
    ''' Result of m_Init_PCC100 before any CTA with gas or fuel takes its ventilation share.
    ''' </summary>
    Private fT_PCC100 As Double

    '   variable privées
    '   variables publiques
    '   pour bilan thermhydrique
    '##ModelId=5A4B8F8D0392
    Private fI_Timoyenne As Double
    '##ModelId=5A4B8F8D03B0 Désherdité de la zone 
    Private fI_Wimoyenne As Double
    '##ModelId=5A4B8F8D03CF
    Private fI_pib As Double

    '##ModelId=5A4B8F8D03E8
    Private fI_SmeaTot As Double
    Private fI_Timoy_Gr_entree As Double
    Private fI_Wimoy_Gr_entree As Double
    Private fI_Timoy_Gr_intermediaire As Double
    Private fI_Wimoy_Gr_intermediaire As Double
    Private fI_Timoy_Gr_extraction As Double
    Private fI_Wimoy_Gr_extraction As Double
    '   pour bilan ECS
    '   moyenne quotidienne
    Private fi_Qw As Double
    ''' <summary>
    ''' fi_Qw is the ECS energy for the step and fi_CECS the draw, both from m_Calcule_ECS.
    ''' fi_Qw_rec sums recoverable network losses and is reset in m_INIT_Pas_En_Cours.
    ''' </summary>
    Private fi_CECS As Double
    Private fi_Qw_rec As Double
    'pour CTA2
    Private fI_QmaTsouffle As Double
    ''' <summary>
    ''' Sums over CTAs of return and supply mass flows from
    ''' m_CTA_Debit_massique_des_Groupes_et_de_la_zone; both enter the mass balance f.
    ''' </summary>
    Private fI_QmaTrepris As Double

    'pour définir VRC
    Private fI_Pe(,) As Double
    ''' <summary>
    ''' fI_Smea, fI_Q4pait and fI_Pe share one layout. Row j4 (1..2) uses stack height ch(j4), and
    ''' column Jtf (1..3) is a façade; index 0 stays unused.
    ''' </summary>
    Private fI_Smea(,) As Double
    Private fI_Q4pait(,) As Double
    'pour calcul des perméabilités
    Public fI_Qmententr As Double
    ''' <summary>
    ''' Inflow (positive) and outflow (negative) parts of the inlet (ent) and leakage (def) flows at
    ''' the solved interior pressure, converted to per-second values.
    ''' </summary>
    Private fI_Qmentextr As Double
    Public fI_Qmdefentr As Double
    Private fI_Qmdefextr As Double
    ''' <summary>
    ''' Zone totals of duct flows gathered by m_ventilation_naturelle; fI_QmCondalg also enters f.
    ''' </summary>
    Private fI_QmCondalg As Double
    Private fI_QvcondExt As Double
    Private fI_QvcondEnt As Double
    'pour calcul du débit hygienique réduit
    '##ModelId=5A4B8F8E003B
    Public fI_Iocc As Short
    ''' <summary>
    ''' Hbi is the height class that picks the row of cp, and Htt is the stack height stored in
    ''' ch(1).
    ''' </summary>
    Private Hbi As Short
    Private Htt As Double
    ''' <summary>
    ''' cp(Hbi, façade) is copied from CST.Cplnt or CST.Cplt, and only row Hbi is filled. ch(1) =
    ''' Htt and ch(2) = 0, so row 2 of fI_Pe carries the wind term only.
    ''' </summary>
    Private cp(3, 3) As Double
    Private ch(2) As Double
    ''' <summary>
    ''' Ro_i comes from the zone mean interior conditions and Ro_e from the outside conditions of
    ''' the step, both as Patm/Rv/(DeltaG + W)/(T + 273.15). The flow laws use them by direction.
    ''' </summary>
    Private Ro_i As Double
    Private Ro_e As Double
    ''' <summary>
    ''' Yearly counts copied from the first group after its monthly calculation.
    ''' </summary>
    Private fI_Nb_occ_an As Double
    Private fI_Nb_inocc_an As Double

    '   variables privées	
    '   variables publiques	
    Private c_RESEAUX_ECS As VELLATRO_RESEAUX_ECS

    '   autres variables publiques	

    '   autres variables privées	
    Private c_GROUPES As VELLATRO_GROUPES
    ''' <summary>
    ''' Collections owned by the zone, created in the constructor. Membership between ventilations
    ''' and CTAs is decided by matching Id_CTA with the CTA id, and between emissions and DAV CTAs
    ''' by id_DAV.
    ''' </summary>
    Private c_CTAS As VELLATRO_CTAS

    '   propriétés publiques

    Public Property RESEAUX_ECS() As VELLATRO_RESEAUX_ECS
        Get
            Return c_RESEAUX_ECS
        End Get
        Set(ByVal Value As VELLATRO_RESEAUX_ECS)
            c_RESEAUX_ECS = Value
        End Set
    End Property
    Public Property name() As String
        Get
            name = c_name
        End Get
        Set(ByVal Value As String)
            c_name = Value
        End Set
    End Property

    Public Property q4pasurf() As Double
        Get
            q4pasurf = c_q4pasurf
        End Get
        Set(ByVal Value As Double)
            c_q4pasurf = Value
        End Set
    End Property


    Public Property nb_Logement() As Short
        Get
            nb_Logement = c_nb_Logement
        End Get
        Set(ByVal Value As Short)
            c_nb_Logement = Value
        End Set
    End Property

    Public Property Reduction_ecs() As Short
        Get
            Reduction_ecs = c_Reduction_ecs
        End Get
        Set(ByVal Value As Short)
            c_Reduction_ecs = Value
        End Set
    End Property

    Public Property usage() As Short
        Get
            usage = c_usage
        End Get
        Set(ByVal Value As Short)
            c_usage = Value
        End Set
    End Property

    Public Property nu() As Double
        Get
            nu = c_nu
        End Get
        Set(ByVal Value As Double)
            c_nu = Value
        End Set
    End Property

    Public Property hz() As Double
        Get
            hz = c_hz
        End Get
        Set(ByVal Value As Double)
            c_hz = Value
        End Set
    End Property

    Public Property nb_maison() As Short
        Get
            nb_maison = c_nb_maison
        End Get
        Set(ByVal Value As Short)
            c_nb_maison = Value
        End Set
    End Property

    Public Property Ind_TE() As Short
        Get
            Ind_TE = c_Ind_TE
        End Get
        Set(ByVal Value As Short)
            c_Ind_TE = Value
        End Set
    End Property


    Public Property TypeProgrammateur_ch() As Short
        Get
            TypeProgrammateur_ch = c_TypeProgrammateur_ch
        End Get
        Set(ByVal Value As Short)
            c_TypeProgrammateur_ch = Value
        End Set
    End Property

    Public Property TypeProgrammateur_fr() As Short
        Get
            TypeProgrammateur_fr = c_TypeProgrammateur_fr
        End Get
        Set(ByVal Value As Short)
            c_TypeProgrammateur_fr = Value
        End Set
    End Property

    '##ModelId=5A512BEE014A
    Friend Property Nb_occ_an() As Double
        Get
            Nb_occ_an = fI_Nb_occ_an
        End Get
        Set(ByVal Value As Double)
            fI_Nb_occ_an = Value
        End Set
    End Property

    '##ModelId=5A512BF00257
    Friend Property Nb_inocc_an() As Double
        Get
            Nb_inocc_an = fI_Nb_inocc_an
        End Get
        Set(ByVal Value As Double)
            fI_Nb_inocc_an = Value
        End Set
    End Property


    '##ModelId=5A4B8F8B046B
    Public Property id() As Short
        Get
            id = c_Id
        End Get
        Set(ByVal Value As Short)
            c_Id = Value
        End Set
    End Property


    '##ModelId=5A4B8F8B0521
    Public Property GROUPES() As VELLATRO_GROUPES
        Get
            GROUPES = c_GROUPES
        End Get
        Set(ByVal Value As VELLATRO_GROUPES)
            c_GROUPES = Value
        End Set
    End Property

    '##ModelId=5A4B8F8B0540
    Public Property CTAS() As VELLATRO_CTAS
        Get
            CTAS = c_CTAS
        End Get
        Set(ByVal Value As VELLATRO_CTAS)
            c_CTAS = Value
        End Set
    End Property

    '##ModelId=5A51ABE10299
    Public Property Scenario_occupation() As Short
        Get
            Scenario_occupation = c_saisir_occ
        End Get
        Set(ByVal Value As Short)
            c_saisir_occ = Value
        End Set
    End Property

    '##ModelId=5A4BABBF03C1
    Public Property occupation() As String
        Get
            occupation = c_plan_occ
        End Get
        Set(ByVal Value As String)
            c_plan_occ = Value
        End Set
    End Property


    '##ModelId=5A51ACEC008E
    Public Property Scenario_vacances() As Short
        Get
            Scenario_vacances = c_saisir_vacances
        End Get
        Set(ByVal Value As Short)
            c_saisir_vacances = Value
        End Set
    End Property

    '##ModelId=5A4BAC50031D
    Public Property vacances() As String
        Get
            vacances = c_plan_vacances
        End Get
        Set(ByVal Value As String)
            c_plan_vacances = Value
        End Set
    End Property

    '##ModelId=5A51ACE701B4
    Public Property Scenario_ventilation() As Short
        Get
            Scenario_ventilation = c_saisir_ventilation
        End Get
        Set(ByVal Value As Short)
            c_saisir_ventilation = Value
        End Set
    End Property

    '##ModelId=5A4BB494023A
    Public Property ventilation() As String
        Get
            ventilation = c_plan_ventilation
        End Get
        Set(ByVal Value As String)
            c_plan_ventilation = Value
        End Set
    End Property

    '##ModelId=5A51ACE40229
    Public Property Scenario_eclairage() As Short
        Get
            Scenario_eclairage = c_saisir_eclairage
        End Get
        Set(ByVal Value As Short)
            c_saisir_eclairage = Value
        End Set
    End Property

    '##ModelId=5A4BB51702AE
    Public Property eclairage() As String
        Get
            eclairage = c_plan_eclairage
        End Get
        Set(ByVal Value As String)
            c_plan_eclairage = Value
        End Set
    End Property

    '##ModelId=5A4BADA7011C
    Public Property AppInt() As Double
        Get
            AppInt = c_appInt
        End Get
        Set(ByVal Value As Double)
            c_appInt = Value
        End Set
    End Property

    '##ModelId=5A4BB9220068
    Public Property ECS_a() As Double
        Get
            ECS_a = c_ECS_a
        End Get
        Set(ByVal Value As Double)
            c_ECS_a = Value
        End Set
    End Property

    '   propriétés privées	
    '   méthodes publiques	
    '##ModelId=5A5E71CF0054
    Private Sub Class_Initialize_Renamed()
        ' Creates the three child collections and sizes the fixed tables. Hour-of-week arrays run
        ' 0..168 and week arrays 0..53, and the code reads them from index 1.
        GROUPES = New VELLATRO_GROUPES
        CTAS = New VELLATRO_CTAS
        RESEAUX_ECS = New VELLATRO_RESEAUX_ECS
        ' Rows 1..2 by façade columns 1..3 are used; row and column 0 stay zero.
        ReDim fI_Pe(2, 3)
        ReDim fI_Q4pait(2, 3)
        ReDim fI_Smea(2, 3)
        ReDim fT_OCCUPATION_Fhocc(168)
        ReDim fT_OCCUPATION_Fwocc(53)
        ReDim fT_CONSIGNES_Tcc_semaine(168)
        ReDim fT_CONSIGNES_Tcf_semaine(168)
        ReDim fT_APPORTS_Fhappsens(168)
        ReDim fT_APPORTS_Fwappsens(53)
        ReDim fT_APPORTS_Fhapplat(168)
        ReDim fT_APPORTS_Fwapplat(53)
        ReDim fT_ECS_ah(168)
        ReDim fT_ECLAIRAGE_FhEcl(168)
        ReDim fT_ECLAIRAGE_FwEcl(53)
        '   init bilans
        fI_Timoyenne = 18
        fI_Wimoyenne = 0.01

        fT_volume = 0
        ft_Az = 0
        fT_ECS_a = 0
        fi_Qw = 0
        fi_CECS = 0
        fI_SmeaTot = 0

        fI_Nb_occ_an = 0
        fI_Nb_inocc_an = 0
    End Sub
    '##ModelId=5A4B8F8C01BC
    Public Sub New()
        ' All setup happens in Class_Initialize_Renamed, so a new zone always has empty,
        ' non-Nothing collections.
        Class_Initialize_Renamed()
    End Sub
    '##ModelId=5A5E71D101C0
    Private Sub Class_Terminate_Renamed()
        GROUPES = Nothing
        CTAS = Nothing
        RESEAUX_ECS = Nothing

        fI_Pe = Nothing
        fI_Q4pait = Nothing
        fI_Smea = Nothing

        fT_OCCUPATION_Fhocc = Nothing
        fT_OCCUPATION_Fwocc = Nothing
        fT_CONSIGNES_Tcc_semaine = Nothing
        fT_CONSIGNES_Tcf_semaine = Nothing
        fT_APPORTS_Fhappsens = Nothing
        fT_APPORTS_Fwappsens = Nothing
        fT_APPORTS_Fhapplat = Nothing
        fT_APPORTS_Fwapplat = Nothing
        fT_ECS_ah = Nothing
        fT_ECLAIRAGE_FhEcl = Nothing
        fT_ECLAIRAGE_FwEcl = Nothing
    End Sub
    '	##ModelId=5A4DB4AD00DB
    Friend Function ToXml() As CX_node
        ' Builds a "ZONE" node in a fixed order: scalar inputs, then the ECS network, group and
        ' CTA nodes produced by the children, then scenario flags, plan strings, gains and the ECS
        ' coefficient.
        Dim xnode As New CX_node
        Dim i As Short
        xnode.name = "ZONE"

        xnode.Nodes.Add(New CX_node)
        ' Each field is added as an empty node and then filled through Nodes(Nodes.Count), the
        ' node just appended, so the collection is 1-based. Str writes non-negative numbers with a
        ' leading space and a "." decimal point.
        xnode.Nodes(xnode.Nodes.Count).SetValues("Id", Str(c_Id))

        xnode.Nodes.Add(New CX_node)
        xnode.Nodes(xnode.Nodes.Count).SetValues("Name", c_name)


        xnode.Nodes.Add(New CX_node)
        xnode.Nodes(xnode.Nodes.Count).SetValues("Usage", Str(c_usage))

        xnode.Nodes.Add(New CX_node)
        xnode.Nodes(xnode.Nodes.Count).SetValues("nu", Str(c_nu))

        xnode.Nodes.Add(New CX_node)
        xnode.Nodes(xnode.Nodes.Count).SetValues("hz", Str(c_hz))


        xnode.Nodes.Add(New CX_node)
        xnode.Nodes(xnode.Nodes.Count).SetValues("Ind_TE", Str(c_Ind_TE))

        xnode.Nodes.Add(New CX_node)
        xnode.Nodes(xnode.Nodes.Count).SetValues("nb_Logement", Str(c_nb_Logement))

        xnode.Nodes.Add(New CX_node)
        xnode.Nodes(xnode.Nodes.Count).SetValues("Reduction_ecs", Str(c_Reduction_ecs))


        xnode.Nodes.Add(New CX_node)
        xnode.Nodes(xnode.Nodes.Count).SetValues("TypeProgrammateur_ch", Str(c_TypeProgrammateur_ch))

        xnode.Nodes.Add(New CX_node)
        xnode.Nodes(xnode.Nodes.Count).SetValues("TypeProgrammateur_fr", Str(c_TypeProgrammateur_fr))

        xnode.Nodes.Add(New CX_node)
        xnode.Nodes(xnode.Nodes.Count).SetValues("q4pasurf", Str(c_q4pasurf))

        xnode.Nodes.Add(New CX_node)
        xnode.Nodes(xnode.Nodes.Count).SetValues("nb_maison", Str(c_nb_maison))


        ' Child nodes come from each item's own ToXml, so their layout is defined by those
        ' classes.
        For i = 1 To RESEAUX_ECS.Count
            xnode.Nodes.Add(RESEAUX_ECS.Item(i).ToXml)
        Next i

        For i = 1 To GROUPES.Count
            xnode.Nodes.Add(GROUPES.Item(i).ToXml)
        Next i

        For i = 1 To CTAS.Count
            xnode.Nodes.Add(CTAS.Item(i).ToXml)
        Next i

        ' Scenario values are written through the properties, which return the same c_ fields.
        xnode.Nodes.Add(New CX_node)
        xnode.Nodes(xnode.Nodes.Count).SetValues("Scenario_occupation", Str(Scenario_occupation))

        xnode.Nodes.Add(New CX_node)
        xnode.Nodes(xnode.Nodes.Count).SetValues("Scenario_vacances", Str(Scenario_vacances))

        xnode.Nodes.Add(New CX_node)
        xnode.Nodes(xnode.Nodes.Count).SetValues("Scenario_ventilation", Str(Scenario_ventilation))


        xnode.Nodes.Add(New CX_node)
        xnode.Nodes(xnode.Nodes.Count).SetValues("Scenario_eclairage", Str(Scenario_eclairage))


        xnode.Nodes.Add(New CX_node)
        xnode.Nodes(xnode.Nodes.Count).SetValues("occupation", occupation)
        xnode.Nodes.Add(New CX_node)
        xnode.Nodes(xnode.Nodes.Count).SetValues("vacances", vacances)
        xnode.Nodes.Add(New CX_node)
        xnode.Nodes(xnode.Nodes.Count).SetValues("ventilation", ventilation)
        xnode.Nodes.Add(New CX_node)
        xnode.Nodes(xnode.Nodes.Count).SetValues("eclairage", eclairage)

        xnode.Nodes.Add(New CX_node)
        xnode.Nodes(xnode.Nodes.Count).SetValues("Apports_internes", Str(AppInt))

        xnode.Nodes.Add(New CX_node)
        xnode.Nodes(xnode.Nodes.Count).SetValues("a", Str(ECS_a))
        ToXml = xnode
    End Function
    '   ##ModelId=5A5E71DC027A
    Friend Sub FromXML(ByRef node As CX_node)
        ' Reads each field by name with Val. Val accepts only "." as a decimal separator, so
        ' decimal fields first replace "," with ".": "1,5" becomes 1.5 instead of 1. Values are
        ' narrowed to Short where the field is Short.
        c_name = node.Fieldnode("Name").value
        c_Id = Val(node.Fieldnode("Id").value)
        c_usage = Val(node.Fieldnode("Usage").value)
        c_nu = Val(Replace(node.Fieldnode("nu").value, ",", "."))
        c_nb_Logement = Val(node.Fieldnode("nb_Logement").value)
        c_hz = Val(Replace(node.Fieldnode("hz").value, ",", "."))
        c_Ind_TE = Val(Replace(node.Fieldnode("Ind_TE").value, ",", "."))
        c_TypeProgrammateur_ch = Val(node.Fieldnode("TypeProgrammateur_ch").value)
        c_TypeProgrammateur_fr = Val(node.Fieldnode("TypeProgrammateur_fr").value)
        c_Reduction_ecs = Val(node.Fieldnode("Reduction_ecs").value)
        c_nb_maison = Val(node.Fieldnode("nb_maison").value)
        c_q4pasurf = Val(Replace(node.Fieldnode("q4pasurf").value, ",", "."))


        ' Children rebuild themselves from the list of matching child nodes; the collections must
        ' already exist, which the constructor ensures.
        RESEAUX_ECS.FromXML(node.Fieldsnodes("RESEAU_ECS"))
        GROUPES.FromXML(node.Fieldsnodes("GROUPE"))

        CTAS.FromXML(node.Fieldsnodes("CTA"))
        Scenario_occupation = Val(Replace(node.Fieldnode("Scenario_occupation").value, ",", "."))
        Scenario_vacances = Val(Replace(node.Fieldnode("Scenario_vacances").value, ",", "."))
        Scenario_ventilation = Val(Replace(node.Fieldnode("Scenario_ventilation").value, ",", "."))
        Scenario_eclairage = Val(Replace(node.Fieldnode("Scenario_eclairage").value, ",", "."))
        occupation = node.Fieldnode("occupation").value
        vacances = node.Fieldnode("vacances").value
        ventilation = node.Fieldnode("ventilation").value
        eclairage = node.Fieldnode("eclairage").value
        AppInt = Val(Replace(node.Fieldnode("Apports_internes").value, ",", "."))
        ECS_a = Val(Replace(node.Fieldnode("a").value, ",", "."))
    End Sub
    '##ModelId=5A4BD782002E
    Public Sub m_Calcule_Tic_zone_ThE()
        ' Runs each group's no-inertia interior calculation, then saves group and CTA state so the
        ' next step sees this step's values.
        Dim jGr As Short
        '   calcul des gains internes
        '   calcul des temperatures interieures sans inertie
        For jGr = 1 To GROUPES.Count
            '   modifié le 26/04/2019
            GROUPES.Item(jGr).m_THE_Calcul_Tic_du_Groupe()
        Next jGr
        '   sauvegarde des temperatures et humidités interieures du pas actuel
        m_SAUVEGARDE_Conditions_Zone_Pour_Pas_Suivant()
    End Sub

    '##ModelId=5A5AAD7C02F8
    Private Sub m_Calcule_ECS()

        ' Computes the ECS draw for the current hour. The draw is non-zero only when both the
        ' hourly and the weekly occupancy flags are 1. It then converts the draw to energy and
        ' spreads it over the ECS networks.
        Dim fi_QA_ecs As Double

        ' Example: fT_ECS_a 20, hourly profile value 0.1 and nu 4 give a draw of 8 in an occupied
        ' hour; any unoccupied hour gives 0.
        If fT_OCCUPATION_Fhocc(CLIMAT.Hslo) * fT_OCCUPATION_Fwocc(CLIMAT.ISEM) = 1 Then
            fi_QA_ecs = fT_ECS_a * fT_ECS_ah(CLIMAT.Hslo) * c_nu
        Else
            fi_QA_ecs = 0
        End If
        ' Energy uses CST.Row × CST.CW times the draw and the difference CST.Tuw − CLIMAT.Teau;
        ' fi_CECS is the draw as mass per second.
        fi_Qw = CST.Row * CST.CW * fi_QA_ecs * (CST.Tuw - CLIMAT.Teau)
        fi_CECS = fi_QA_ecs * CST.Row / 3600
        Dim Jx As Short
        ' Each network gets its ratio_ecs share of fi_Qw divided by 1000, computes its losses with
        ' this step's occupancy, reduction ratio and hourly profile value, and adds its
        ' recoverable loss to fi_Qw_rec.
        For Jx = 1 To c_RESEAUX_ECS.Count
            '   Modifié le 02/02/2011
            c_RESEAUX_ECS.Item(Jx).fi_Qw = fi_Qw * c_RESEAUX_ECS.Item(Jx).ratio_ecs / 1000
            '   modifié le 26/04/2019
            c_RESEAUX_ECS.Item(Jx).m_pertes_reseau_ecs(fI_Iocc, fT_Ratio_reduction_ecs, fT_ECS_ah(CLIMAT.Hslo))

            fi_Qw_rec = fi_Qw_rec + c_RESEAUX_ECS.Item(Jx).fi_Qdw_rec
        Next Jx
    End Sub
    '##ModelId=5A4B8F91035A
    Public Sub m_Calcule_Besoin_De_la_Zone()

        ' One simulation step for the zone, in an order the later steps rely on. Group setpoints
        ' and gains come first, then mean interior conditions, and then window and duct flows,
        ' which adjust CTA return specs before the CTA keys are computed. CTA flows and the air
        ' balance follow, then group lines and needs, DAV real flows, ECS, emitter and ECS energy,
        ' the second DAV pass, and return conditions. Monthly totals and the save happen outside
        ' ThC mode, and Hv is accumulated in ThE mode.
        Dim jz As Short
        Dim jventil As Boolean
        ' Sets fI_Iocc, setpoints and gains in every group; m_Relance may replace the setpoints
        ' here.
        m_GESTION_GROUPES()
        m_Calcule_Temperature_moyenne_de_la_zone()

        ' Window flows come before duct flows. m_ventilation_naturelle can add hybrid return specs
        ' to CTAs, which m_CTA_CLE_Ventilation then divides by.
        m_ventilation_fenetre()
        m_ventilation_naturelle()

        ' Distribution keys have to exist before any CTA flow is spread onto ventilations.
        m_CTA_CLE_Ventilation()
        '   debit de ventilation avant 1er passage
        '   Gestion des debit differentie 
        'DAC-DAV
        For jz = 1 To CTAS.Count
            ' Types 0 to 2 set their flows with m_CTA_DFH_ou_DAC; type 3 does a first DAV pass
            ' that ignores group needs. After each CTA, the mass flows of groups and zone are
            ' recomputed, so fI_QmaTsouffle and fI_QmaTrepris are current for f.
            Select Case Me.CTAS.Item(jz).fT_TypeCta
                Case 0, 1, 2
                    '   gestion de debit DFH-DAC
                    Me.CTAS.Item(jz).m_CTA_DFH_ou_DAC()
                Case 3
                    '   calcul du DAV sans tenir compte des besoins du groupe 
                    Me.CTAS.Item(jz).m_DAV_Calcul_Mode1()
            End Select
            '   Modifié le 09/06/2017
            m_CTA_Debit_massique_des_Groupes_et_de_la_zone()
        Next jz

        '----------- Bilan aéraulique de la Zone
        m_Bilan_Aeraulique_zone()

        ' With the air balance solved, each group builds its line from the new flows.
        For jz = 1 To GROUPES.Count
            GROUPES.Item(jz).m_DROITE_GROUPE()
        Next jz

        'bilan hydro_thermique
        For jz = 1 To GROUPES.Count
            ' Group heat and moisture balance, which sets the demands read by m_DAV_DEBITS_REELS.
            GROUPES.Item(jz).m_Calcule_Besoin_du_Groupe()
        Next jz


        'DAC-DAV
        '   Modifié le 26/10/2015
        For jz = 1 To CTAS.Count
            ' m_DAV_DEBITS_REELS loops over all type 3 CTAs itself, so it runs once for each type
            ' 3 CTA found.
            Select Case Me.CTAS.Item(jz).fT_TypeCta
                Case 3
                    m_DAV_DEBITS_REELS()
            End Select

        Next jz

        ' ECS comes after the group balances, so fi_Qw and fi_CECS are ready for the per-group ECS
        ' call below.
        m_Calcule_ECS()

        For jz = 1 To GROUPES.Count
            '   modifié le 25/02/2011
            GROUPES.Item(jz).m_Calcule_bilan_hydrique_Energie_Emetteurs_du_Groupe()
            ' Every group receives the same zone ECS totals and zone area; the split by group is
            ' left to the group.
            GROUPES.Item(jz).m_Calcule_ECS_du_Groupe(fi_CECS, fi_Qw, ft_Az)
        Next jz

        ' Becomes True when any type 3 CTA did its second DAV pass, which requires group and zone
        ' mass flows to be recomputed from the new CTA flows.
        jventil = False
        'DAC-DAV
        For jz = 1 To CTAS.Count
            Select Case Me.CTAS.Item(jz).fT_TypeCta
                Case 3
                    Me.CTAS.Item(jz).m_DAV_Calcul_Mode2()
                    'DAC-DAV
                    jventil = True
            End Select
        Next jz
        '---------------------------------------------------------------
        'DAC-DAV
        If jventil Then
            m_CTA_Debit_massique_des_Groupes_et_de_la_zone()
        End If
        ' Return-air conditions use the group states of this step, so this comes after the flows
        ' are final.
        m_Affectation_CTA_Condition_Reprise()

        ' Outside ThC mode the groups add their monthly totals and the yearly counts are copied
        ' from group 1, so at least one group must exist.
        If Not (CLIMAT.FLAG_ENV_ThC) Then

            For jz = 1 To GROUPES.Count
                GROUPES.Item(jz).m_Calcul_Mensuelle_Groupe()
            Next jz
            fI_Nb_inocc_an = Me.c_GROUPES.Item(1).Nb_inocc_an
            fI_Nb_occ_an = Me.c_GROUPES.Item(1).Nb_occ_an
            m_SAUVEGARDE_Conditions_Zone_Pour_Pas_Suivant()
        End If
        ' In ThE mode each step adds its Hv to the running sums averaged later by
        ' m_COMPILATION_Debits_moyens_Annuel_Groupe.
        If CLIMAT.FLAG_ENV_ThE Then
            '   calcul des HV
            m_Calcul_Hv()
        End If

    End Sub
    '   procedure privee
    '   Projet_DPE
    '   Calcul hv pour calcul des ponts thermiques 100%
    '##ModelId=5A512B760085
    Private Sub m_Calcul_Hv()

        ' Converts the zone's entering mass flows into volume flows in m3/h with a fixed density
        ' of 1.22. Hv is then 0.34 times their sum, so 100 m3/h gives 34.
        Dim jcta, jg, j As Short
        Dim fi_QvhfSOUK, fi_QvhfSOUJ, fi_QvRepKJ, fi_QvrepKK As Double
        Dim RO As Double

        RO = 1.22
        ' Inlet inflow and leakage inflow (both per second) become m3/h: 0.0122 × 3600 / 1.22 =
        ' 36.
        fi_QvrepKK = Me.fI_Qmententr * 3600 / RO
        fi_QvhfSOUK = Me.fI_Qmdefentr * 3600 / RO

        '   débit d'air entrant dans la zone K en extraction sur les CTAs
        fi_QvRepKJ = 0
        ' Adds the supply volume of every CTA; the sum is taken in absolute value below.
        For jcta = 1 To c_CTAS.Count
            fi_QvRepKJ = fi_QvRepKJ + c_CTAS.Item(jcta).fI_Qvasou
        Next jcta
        '   débit d'air entrant dans la zone K par défaut sur les ventilations
        fi_QvhfSOUJ = 0
        For jg = 1 To c_GROUPES.Count
            For j = 1 To c_GROUPES.Item(jg).VENTILATIONS.Count
                ' Uses each ventilation's occupied or unoccupied window flow according to this
                ' step's fI_Iocc.
                If fI_Iocc = 1 Then
                    fi_QvhfSOUJ = fi_QvhfSOUJ + c_GROUPES.Item(jg).VENTILATIONS.Item(j).fT_QvfenSou_occ
                Else
                    fi_QvhfSOUJ = fi_QvhfSOUJ + c_GROUPES.Item(jg).VENTILATIONS.Item(j).fT_QvfenSou_inoc
                End If
            Next j
        Next jg
        '   calcul de hv hors permeabilite ecart de l'ancien coeff c1_hv_ntrv / 0.34
        fT_Hv_hors_permea = 0.34 * (Abs(fi_QvRepKJ) + fi_QvhfSOUJ + fi_QvrepKK)
        ' The "hors_permea" value leaves out the leakage inflow fi_QvhfSOUK; the total includes
        ' it.
        fT_Hv_total = 0.34 * (Abs(fi_QvRepKJ) + fi_QvhfSOUJ + fi_QvhfSOUK + fi_QvrepKK)

        fT_Hv_hors_permea_moyen = fT_Hv_hors_permea_moyen + fT_Hv_hors_permea
        ft_Hv_total_moyen = ft_Hv_total_moyen + fT_Hv_total


    End Sub

    '##ModelId=5A4DC029011B
    Public Sub m_COMPILATION_Debits_moyens_Annuel_Groupe()
        ' Divides the sums by 365 × 24 = 8760, which gives an hourly mean when m_Calcul_Hv has run
        ' once per hour of a year. It also refreshes ft_H from ft_Ht.
        fT_Hv_hors_permea = fT_Hv_hors_permea_moyen / (365 * 24)
        fT_Hv_total = ft_Hv_total_moyen / (365 * 24)
        ft_H = ft_Ht + fT_Hv_total
    End Sub
    Public Sub m_SAUVEGARDE_Conditions_Zone_Pour_Pas_Suivant()
        ' Groups save their own state. Each CTA stores the product of its supply hour and week
        ' profile values, which m_Calcule_DEBIT_SPEC_CTA reads on the next step as
        ' fi_profil_ventil_prev.
        Dim jgr, jcta As Short

        For jgr = 1 To c_GROUPES.Count
            c_GROUPES.Item(jgr).m_SAUVEGARDE_Conditions_Groupe_Pour_Pas_Suivant()
        Next jgr
        For jcta = 1 To c_CTAS.Count
            With c_CTAS
                .Item(jcta).fi_profil_ventil_prev = .Item(jcta).T_PROFIL_FhsouCTA(CLIMAT.Hslo) * .Item(jcta).T_PROFIL_FwsouCTA(CLIMAT.ISEM)
            End With
        Next jcta

    End Sub
    '##ModelId=5A26B83A03E6
    Public Sub m_Calcule_ResistanceRC_de_mes_Groupes()
        ' For each group, computes its fixed RC resistances, then the values of m_calcul_pnc_pnf.
        Dim jGr As Short
        For jGr = 1 To Me.GROUPES.Count
            With Me.GROUPES.Item(jGr)
                .m_Calcule_ResistancesRC_Fixes()
                .m_calcul_pnc_pnf()
            End With
        Next jGr

    End Sub

    Public Sub m_INIT_Pas_En_Cours()
        Dim Jg, jcta, je As Short
        ' At the first simulation step in ThE mode only, the weekly and yearly ECS durations are
        ' written into the generation objects.
        If CLIMAT.T_simul = 1 And CLIMAT.FLAG_ENV_ThE Then
            m_Calcule_duree_hebdo_ecs()
        End If
        ' Outside density for this step, used for inflows in m_QMDEFALG and m_QMENTALG.
        Ro_e = CST.Patm / CST.Rv / (CST.DeltaG + CLIMAT.Wei) / (CLIMAT.Tei + 273.15)
        fi_Qw_rec = 0
        For Jg = 1 To Me.c_GROUPES.Count
            ' Groups get the interior pressure solved on the previous step before their own step
            ' init.
            c_GROUPES.Item(Jg).fI_pib = fI_pib
            c_GROUPES.Item(Jg).m_INIT_Pas_En_Cours()
        Next Jg

        ' After each CTA's init, its fi_besoin_groupe_DAC_DAV takes fI_EnRequis_ch −
        ' fI_EnRequis_fr of the groups linked to it; when several groups match, the last one wins.
        ' These group values come from earlier balances, and they must be set before
        ' m_Calcule_DEBIT_SPEC_CTA reads them.
        For jcta = 1 To Me.c_CTAS.Count
            Me.c_CTAS.Item(jcta).m_INIT_Pas_En_Cours()
            For Jg = 1 To c_GROUPES.Count
                For je = 1 To Me.c_GROUPES.Item(Jg).VENTILATIONS.Count
                    If Me.c_GROUPES.Item(Jg).VENTILATIONS.Item(je).Id_CTA = Me.c_CTAS.Item(jcta).id Then
                        Me.c_CTAS.Item(jcta).fi_besoin_groupe_DAC_DAV = Me.c_GROUPES.Item(Jg).fI_EnRequis_ch - Me.c_GROUPES.Item(Jg).fI_EnRequis_fr
                    End If
                Next
            Next Jg

        Next jcta
        ' Chooses this step's CTA spec flows; it must follow the CTA inits and the need values
        ' above.
        m_Calcule_DEBIT_SPEC_CTA()

        ' ECS networks reset their step values last.
        For Jg = 1 To Me.c_RESEAUX_ECS.Count
            Me.c_RESEAUX_ECS.Item(Jg).m_INIT_Pas_En_Cours()

        Next Jg

    End Sub

    '##ModelId=5A4BD7820242
    Friend Sub m_THE_Condition_initiale(ByRef c_hbat)

        ' Delegates the initial conditions to each group.
        Dim i As Short
        '   Modifié le 12/02/2008
        For i = 1 To c_GROUPES.Count
            c_GROUPES.Item(i).m_THE_Condition_initiale()
        Next i

    End Sub

    '##ModelId=5A4BE5EE00CC
    Friend Sub m_INIT_ZONE(ByRef c_hbat As Double)

        Dim jGr As Short
        Dim ntvgr As Double

        ' Example: Reduction_ecs 25 gives a ratio of 0.75. In project mode the ratio is forced to
        ' 1 and the input to 0.
        fT_Ratio_reduction_ecs = 1 - c_Reduction_ecs / 100
        If CLIMAT.fT_calcul_projet = 1 Then
            fT_Ratio_reduction_ecs = 1
            c_Reduction_ecs = 0
        End If

        ' Sets up the zone once before simulation, in an order that later steps depend on. Groups
        ' are initialised first, which yields fI_SmeaTot and fT_volume. ECS coefficient, inertia
        ' and envelope classes and restart times follow, and then the profiles. After that come
        ' the CTA, emitter, pressure and spec-flow inits, and finally the ECS networks.
        fT_hbat = c_hbat
        fI_SmeaTot = 0
        fT_volume = 0
        ' Each group gets building key, zone number, zone area, usage, height and Ind_TE before
        ' m_INIT_GROUPE, then adds its inlet surface and volume to the zone totals that
        ' m_init_repartition_permea_entree_air_façade and the mean temperature rely on.
        For jGr = 1 To c_GROUPES.Count
            '       calcul de la surface de la zone
            With c_GROUPES
                .Item(jGr).fT_cle_bat = fT_cle_bat
                .Item(jGr).fT_cle_Zone = ft_NumeroZone
                .Item(jGr).ft_Az = ft_Az
                .Item(jGr).fT_Usage = c_usage
                .Item(jGr).ft_Hz = c_hz
                .Item(jGr).fT_Ind_TE = c_Ind_TE

                .Item(jGr).m_INIT_GROUPE()
                fI_SmeaTot = fI_SmeaTot + .Item(jGr).fT_Meagr
                fT_volume = fT_volume + .Item(jGr).fT_Vol
            End With
        Next jGr


        '   determination du taux d'occupation efh
        If c_usage = 1 And c_nb_maison > 0 Then
            ' The divisor is used only when positive; any other usage, or a zero count, gives
            ' ntvgr = 1.
            ntvgr = c_nu / c_nb_maison
        ElseIf c_usage = 2 And c_nb_Logement > 0 Then
            ntvgr = c_nu / c_nb_Logement
        Else
            ntvgr = 1
        End If

        Select Case c_usage
            Case 1, 2
                ' Usages 1 and 2 use (470.9 ln n − 1075)/n from n = 27 up: n = 27 gives about
                ' 17.67, near the 17.7 used below that, and n = 100 gives about 10.94. Other
                ' usages take row 5 of Usage_type.
                If ntvgr >= 27 Then
                    fT_ECS_a = (470.9 * Log(ntvgr) - 1075) / ntvgr
                Else
                    fT_ECS_a = 17.7
                End If
            Case Else
                fT_ECS_a = CST.Usage_type(5, c_usage)
        End Select

        ' The ECS_a input overrides the computed coefficient only when it is not -1 and
        ' faisabilite is 1.
        If Not (ECS_a = -1) And CLIMAT.faisabilite = 1 Then
            fT_ECS_a = ECS_a
        End If


        '   recupere le type d'înertie des usages tertiaires
        '   inertie
        Select Case CST.Usage_type(11, c_usage)
            ' Usage_type(11) values other than 0 and 1 leave fT_It as it was; usage 2 is then
            ' overridden by Ind_TE (1 gives 2, anything else 1).
            Case 0
                fT_It = 1
            Case 1
                fT_It = 2
        End Select
        If c_usage = 2 Then
            If c_Ind_TE = 1 Then
                fT_It = 2
            Else
                fT_It = 1
            End If
        End If
        '   initialise le type d'enveloppe traité respectivement
        Select Case CST.Usage_type(12, c_usage)
            ' Usage_type(12) maps 0 → 1 and 1 → 2; other values leave fT_ihtt unchanged.
            Case 0
                fT_ihtt = 1
            Case 1
                fT_ihtt = 2
        End Select


        '   temps de relance    

        Select Case c_TypeProgrammateur_ch
            ' Types 1 to 3 read the row of the same number, column 2 for the JSEM 1 lead time and
            ' column 1 for other days. Type 4 sets no lead time, and any other value keeps the
            ' previous ones.
            Case 1
                fT_Relance_Lundi_ch = CST.duree_relance_ch(1, 2)
                fT_Relance_Semaine_ch = CST.duree_relance_ch(1, 1)
            Case 2
                fT_Relance_Lundi_ch = CST.duree_relance_ch(2, 2)
                fT_Relance_Semaine_ch = CST.duree_relance_ch(2, 1)
            Case 3
                fT_Relance_Lundi_ch = CST.duree_relance_ch(3, 2)
                fT_Relance_Semaine_ch = CST.duree_relance_ch(3, 1)
            Case 4
                fT_Relance_Lundi_ch = 0
                fT_Relance_Semaine_ch = 0
        End Select


        ' Cooling has no case for type 4, so that type keeps the values already stored (zero after
        ' construction or Clear).
        Select Case c_TypeProgrammateur_fr
            Case 1
                fT_Relance_Lundi_fr = CST.duree_relance_fr(1, 2)
                fT_Relance_Semaine_fr = CST.duree_relance_fr(1, 1)
            Case 2
                fT_Relance_Lundi_fr = CST.duree_relance_fr(2, 2)
                fT_Relance_Semaine_fr = CST.duree_relance_fr(2, 1)
            Case 3
                fT_Relance_Lundi_fr = CST.duree_relance_fr(3, 2)
                fT_Relance_Semaine_fr = CST.duree_relance_fr(3, 1)

        End Select

        ' Profiles come after the restart times and before m_init_cta, because they set each CTA's
        ' supply profiles.
        m_AFFECTATION_PROFILS()

        ' m_INIT_Emetteur reads TypeGroupe and emitter flags prepared by the group inits above.
        m_init_cta()
        m_INIT_Emetteur()

        ' Needs fT_ihtt, fT_It, fT_hbat and c_hz, all set above.
        m_Init_Pression_Exterieure_Equivalente()
        m_Init_CTA_DEBIT_SPEC()

        ' Usages 7 to 10 get a yearly maximum of 46 × 5 × 12 = 2760 and a usage value of 0, 575,
        ' 164 or 329; every other code gets 0 and 0.
        Select Case c_usage
            Case 1 To 6, 11 To 31

                fT_duree_vacances_max_an_ecs = 0
                fT_duree_vacances_usage_ecs = 0

            Case 7
                fT_duree_vacances_max_an_ecs = 46 * 5 * 12
                fT_duree_vacances_usage_ecs = 0
            Case 8
                fT_duree_vacances_max_an_ecs = 46 * 5 * 12
                fT_duree_vacances_usage_ecs = 575

            Case 9
                fT_duree_vacances_max_an_ecs = 46 * 5 * 12
                fT_duree_vacances_usage_ecs = 164

            Case 10
                fT_duree_vacances_max_an_ecs = 46 * 5 * 12
                fT_duree_vacances_usage_ecs = 329
            Case Else
                fT_duree_vacances_max_an_ecs = 0
                fT_duree_vacances_usage_ecs = 0
        End Select
        ' Each ECS network receives usage, vacation values, zone area and its own area ft_Az ×
        ' ratio_ecs before its m_Init; for example 500 × 0.4 gives 200.
        For jGr = 1 To c_RESEAUX_ECS.Count

            '   recuperation des usages 
            '   provisoire dans les réseau 
            c_RESEAUX_ECS.Item(jGr).fT_Usage = c_usage
            c_RESEAUX_ECS.Item(jGr).fT_duree_vacances_usage_ecs = fT_duree_vacances_usage_ecs
            c_RESEAUX_ECS.Item(jGr).fT_duree_vacances_max_an_ecs = fT_duree_vacances_max_an_ecs

            c_RESEAUX_ECS.Item(jGr).ft_Az = ft_Az
            c_RESEAUX_ECS.Item(jGr).ft_Az_ecs = ft_Az * c_RESEAUX_ECS.Item(jGr).ratio_ecs

            c_RESEAUX_ECS.Item(jGr).m_Init()

        Next jGr
        ' The CTA latch starts cleared for the simulation.
        fI_FlagDAC_DAV = 0
    End Sub

    ''' <summary>
    ''' Returns 2 for the listed usage codes and 3 for all others.
    ''' </summary>
    Private Function m_SmeaTot_conv_nr() As Double
        Select Case Me.c_usage
            Case 3, 4, 7 To 11, 14 To 25, 31 To 35
                m_SmeaTot_conv_nr = 2
            Case Else
                m_SmeaTot_conv_nr = 3
        End Select
    End Function
    '   procedure publique
    '##ModelId=5A65B55500BB
    Public Sub m_init_permea_zone()
        ' Example: per-area leakage 1.2 × fT_AtBat_z_autre_cas 300 gives 360, and group extras of
        ' 40 bring fT_Q4pa to 400.
        If c_q4pasurf = 99 Then
            fT_Q4pa = CST.Usage_type(10, c_usage) / 10
        Else
            fT_Q4pa = c_q4pasurf
        End If
        Dim jgr As Short
        Dim fi_p_perme_Q4paGr As Double
        fi_p_perme_Q4paGr = 0
        ' Each group's own leakage, fT_Q4pa_gr, is added on top of the area-based part.
        For jgr = 1 To c_GROUPES.Count
            fi_p_perme_Q4paGr = fi_p_perme_Q4paGr + c_GROUPES.Item(jgr).fT_Q4pa_gr
        Next

        fT_Q4pa = fT_Q4pa * fT_AtBat_z_autre_cas + fi_p_perme_Q4paGr

    End Sub
    '  procedure privee
    '##ModelId=5A4DB4AD02CC
    Public Sub m_CTA_Debit_massique_des_Groupes_et_de_la_zone()
        'DAC-DAV
        '   Debit soufflé'
        fI_QmaTrepris = 0
        fI_QmaTsouffle = 0
        '   modifié le 26/10/2015
        Dim jGr, je As Short
        Dim ro_cta, ro_ext As Double
        Dim fi_Tai_Entr As Double
        Dim fi_Wai_Entr As Double
        Dim jcta As Short

        ' For each CTA and each linked ventilation, the supply and return mass flows are split by
        ' the keys fI_clesou and fI_clerep. Volumes use the CTA supply density for supply and the
        ' group interior density for return. The second loop then rebuilds each group's totals and
        ' its mass-weighted supply temperature and humidity from all of its ventilations.
        For jcta = 1 To Me.c_CTAS.Count
            'DAC-DAV
            '   modifié le 09/06/2017
            For jGr = 1 To c_GROUPES.Count
                '   modifié le 26/10/2015
                c_GROUPES.Item(jGr).fI_QmaSou = 0
                c_GROUPES.Item(jGr).fI_QmaRep = 0
                '   modifié le 26/10/2015
                ro_cta = CST.Patm / CST.Rv / (CST.DeltaG + CTAS.Item(jcta).fI_Wasou) / (CTAS.Item(jcta).fI_Tasou + 273.15)
                ' Return volume uses the group's interior state, since return air is taken from
                ' the group.
                ro_ext = CST.Patm / CST.Rv / (CST.DeltaG + Me.c_GROUPES.Item(jGr).fI_Wi) / (Me.c_GROUPES.Item(jGr).fI_Ti + 273.15)

                'DAC-DAV
                For je = 1 To c_GROUPES.Item(jGr).VENTILATIONS.Count
                    '   Modifié le 31/10/2017
                    If c_GROUPES.Item(jGr).VENTILATIONS.Item(je).Id_CTA = CTAS.Item(jcta).id Then
                        '   débit massique d'air pris sur la ventilation par la cta en souffle
                        c_GROUPES.Item(jGr).VENTILATIONS.Item(je).fI_QmaSou = CTAS.Item(jcta).fI_QmaSou * c_GROUPES.Item(jGr).VENTILATIONS.Item(je).fI_clesou
                        '   débit volumique d'air pris sur la ventilation par la cta en souffle
                        c_GROUPES.Item(jGr).VENTILATIONS.Item(je).fI_Qvasou = c_GROUPES.Item(jGr).VENTILATIONS.Item(je).fI_QmaSou * 3600 / ro_cta

                        '   il faut avoir toujours la meme temp de souffle
                        c_GROUPES.Item(jGr).VENTILATIONS.Item(je).fI_Tasou = CTAS.Item(jcta).fI_Tasou
                        ' A ventilation always takes the supply temperature and humidity of its
                        ' CTA, so the group average below mixes CTA supply states.
                        c_GROUPES.Item(jGr).VENTILATIONS.Item(je).fI_Wasou = CTAS.Item(jcta).fI_Wasou
                        '   calcul du debit d'air repris par les ventilateurs durant la periode de ventilation
                        '   débit massique d'air pris sur la ventilation par la cta en reprise 
                        c_GROUPES.Item(jGr).VENTILATIONS.Item(je).fI_QmaRep = CTAS.Item(jcta).fI_QmaRep * c_GROUPES.Item(jGr).VENTILATIONS.Item(je).fI_clerep
                        c_GROUPES.Item(jGr).VENTILATIONS.Item(je).fI_Qvarep = c_GROUPES.Item(jGr).VENTILATIONS.Item(je).fI_QmaRep * 3600 / ro_ext
                    End If
                Next je
            Next jGr
            '   Modifié le 09/06/2017
            fI_QmaTrepris = fI_QmaTrepris + CTAS.Item(jcta).fI_QmaRep
            ' Zone totals that f adds into the air mass balance.
            fI_QmaTsouffle = fI_QmaTsouffle + CTAS.Item(jcta).fI_QmaSou

        Next jcta


        ' The group flows reset in the first loop are rebuilt here from the ventilations, so the
        ' earlier per-CTA reset has no lasting effect.
        For jGr = 1 To c_GROUPES.Count
            fi_Tai_Entr = 0
            fi_Wai_Entr = 0
            'DAC-DAV
            c_GROUPES.Item(jGr).fi_QvaSouffle = 0
            c_GROUPES.Item(jGr).fI_QmaSou = 0
            c_GROUPES.Item(jGr).fi_QvaRepris = 0
            '   cumul du debit volumique d'air en entrée de la cta
            For je = 1 To c_GROUPES.Item(jGr).VENTILATIONS.Count
                With c_GROUPES.Item(jGr).VENTILATIONS.Item(je)
                    c_GROUPES.Item(jGr).fi_QvaSouffle = c_GROUPES.Item(jGr).fi_QvaSouffle + .fI_Qvasou
                    c_GROUPES.Item(jGr).fI_QmaSou = c_GROUPES.Item(jGr).fI_QmaSou + .fI_QmaSou
                    c_GROUPES.Item(jGr).fi_QvaRepris = c_GROUPES.Item(jGr).fi_QvaRepris + .fI_Qvarep
                    c_GROUPES.Item(jGr).fI_QmaRep = c_GROUPES.Item(jGr).fI_QmaRep + .fI_QmaRep
                    '   calcul de la temperature moyenne à l'entrée de la CTA
                    fi_Tai_Entr = fi_Tai_Entr + .fI_Tasou * .fI_QmaSou
                    ' Example: 0.1 at 20 °C and 0.3 at 16 °C give (2 + 4.8)/0.4 = 17 °C.
                    fi_Wai_Entr = fi_Wai_Entr + .fI_Wasou * .fI_QmaSou
                End With
            Next je
            '   determination de Tai et Wai
            If c_GROUPES.Item(jGr).fI_QmaSou <= 0.0001 Then
                ' At or below 0.0001 supply mass, -99 marks "no supply" and humidity is 0, which
                ' avoids dividing by zero.
                c_GROUPES.Item(jGr).fI_Tasou = -99
                c_GROUPES.Item(jGr).fI_Wasou = 0
            Else
                c_GROUPES.Item(jGr).fI_Tasou = fi_Tai_Entr / c_GROUPES.Item(jGr).fI_QmaSou
                c_GROUPES.Item(jGr).fI_Wasou = fi_Wai_Entr / c_GROUPES.Item(jGr).fI_QmaSou
            End If
        Next jGr
    End Sub
    '   procedure privee
    '##ModelId=5A4BF1BE0055
    Private Sub m_Relance(ByRef jg As Short)
        ' Decides, for group jg during an unoccupied hour, whether the setpoint of the next
        ' occupied hour should already apply. The method looks ahead in the hourly occupancy
        ' profile and compares the hours remaining with the lead time for the day. If they fit, it
        ' replaces the group's heating and cooling setpoints and flags the group.
        Dim j6 As Short
        Dim fT_OCCUPATION_Fwocc_min As Short

        '   modif le 28/01/2011

        Select Case c_TypeProgrammateur_ch
            Case 3 'CDC Option 1: relance à la fin du mode de fonctionnement réduit, déterminée de telle sorte que le bâtiment soit porté à sa température de consigne à l'instant initial du mode de fonctionnement normal
                '   modifié le 26/04/2019
                Dim pente_relance, Cte_relance As Double
                ' Programmer type 3 recomputes the JSEM 1 lead as 3 × (15 − Tei)/(15 − Teb),
                ' capped at 3 and rounded. With Teb = −5 and Tei = 0 this gives 2.25 → 2; Tei = 15
                ' gives 0.
                pente_relance = -3 / (15 - CLIMAT.Teb)
                Cte_relance = -15 * pente_relance
                fT_Relance_Lundi_ch = Round(Min(3, CLIMAT.Tei * pente_relance + Cte_relance), 0)

        End Select


        ' In occupied hours both flags are cleared and the setpoints from m_GESTION_GROUPES stay.
        If fI_Iocc = 1 Then
            fI_FlagRelance_ch = 0
            fI_FlagRelance_fr = 0
        Else
            If fT_OCCUPATION_Fwocc(CLIMAT.ISEM) = 1 Then

                ' Heating uses the JSEM 1 lead or the other-days lead, stored as a whole number of
                ' hours.
                If 1 = CLIMAT.JSEM Then
                    fT_OCCUPATION_Fwocc_min = fT_Relance_Lundi_ch
                Else
                    fT_OCCUPATION_Fwocc_min = fT_Relance_Semaine_ch
                End If

                '   Recherche de l'heure d'occupation min à partir de laquelle 
                j6 = 0
                Dim fvr_bidon As Boolean = False
                Dim Jsem_prev As Short
                ' Counts hours forward from Hslo until the first occupied one or the end of the
                ' week. If none is found, j6 becomes 168. Example: Hslo 100 with occupancy at 103
                ' gives j6 = 3, so a lead of 3 or more starts the restart.
                While j6 + CLIMAT.Hslo <> 169 And Not fvr_bidon
                    If fT_OCCUPATION_Fhocc(j6 + CLIMAT.Hslo) = 1 Then
                        fvr_bidon = True
                    Else
                        j6 = j6 + 1
                    End If
                End While
                If Not fvr_bidon Then
                    j6 = 168
                End If
                ' Equality counts: a lead equal to the hours remaining still triggers.
                If j6 <= fT_OCCUPATION_Fwocc_min Then
                    fI_FlagRelance_ch = 1


                    '   modifié le 26/04/2019

                    If (j6 + CLIMAT.Hslo - CLIMAT.JSEM * 24) >= 23 Then
                        ' When j6 + Hslo is at least JSEM × 24 + 23, the target hour uses the next
                        ' week's flag ISEM + 1. The restart is cancelled if that week is
                        ' unoccupied.
                        If fT_OCCUPATION_Fwocc(CLIMAT.ISEM + 1) = 0 Then
                            fI_FlagRelance_ch = 0
                        End If
                        Jsem_prev = CLIMAT.ISEM + 1
                    Else
                        Jsem_prev = CLIMAT.ISEM
                    End If
                    If fI_FlagRelance_ch = 1 Then
                        Dim fi_teti, fi_tetireduit As Double
                        '
                        fi_teti = fT_CONSIGNES_Tcc_semaine(j6 + CLIMAT.Hslo) * fT_OCCUPATION_Fwocc(Jsem_prev)
                        ' During restart the heating setpoint is the larger of the next occupied
                        ' hour's setpoint (zero if that week is unoccupied) and the reduced
                        ' setpoint, so it never falls below the reduced value.
                        fi_tetireduit = fT_CONSIGNES_Tcc_reduit
                        '   Pendant la relance la consigne reduite n'a plus sa valeur reduite mais representee par la consigne occupe
                        c_GROUPES.Item(jg).fI_Ticc = Max(fi_teti, fi_tetireduit)
                        ' The zone copy fI_Tcc follows the last group processed.
                        c_GROUPES.Item(jg).fI_Tcc = c_GROUPES.Item(jg).fI_Ticc
                        fI_Tcc = c_GROUPES.Item(jg).fI_Tcc

                    End If

                End If

            End If

            ' Cooling repeats the same search with the cooling leads. Only the flag and setpoint
            ' are set here; cooling is not passed to the group as a Boolean.
            If fT_OCCUPATION_Fwocc(CLIMAT.ISEM) = 1 Then

                If 1 = CLIMAT.JSEM Then
                    fT_OCCUPATION_Fwocc_min = fT_Relance_Lundi_fr
                Else
                    fT_OCCUPATION_Fwocc_min = fT_Relance_Semaine_fr
                End If

                '   Recherche de l'heure d'occupation min à partir de laquelle 
                j6 = 0
                Dim fvr_bidon As Boolean = False
                ' Same forward search as for heating; j6 is recomputed because the lead differs.
                While j6 + CLIMAT.Hslo <> 169 And Not fvr_bidon
                    If fT_OCCUPATION_Fhocc(j6 + CLIMAT.Hslo) = 1 Then
                        fvr_bidon = True
                    Else
                        j6 = j6 + 1
                    End If
                End While
                If Not fvr_bidon Then
                    j6 = 168
                End If
                If j6 <= fT_OCCUPATION_Fwocc_min Then
                    fI_FlagRelance_fr = 1
                    Dim Jsem_prev As Short

                    '   modifié le 26/04/2019

                    If (j6 + CLIMAT.Hslo - CLIMAT.JSEM * 24) >= 23 Then
                        ' Same next-week rule as heating: an unoccupied next week cancels the
                        ' cooling restart.
                        If fT_OCCUPATION_Fwocc(CLIMAT.ISEM + 1) = 0 Then
                            fI_FlagRelance_fr = 0
                        End If
                        Jsem_prev = CLIMAT.ISEM + 1
                    Else
                        Jsem_prev = CLIMAT.ISEM
                    End If
                    If fI_FlagRelance_fr = 1 Then
                        Dim fi_teti, fi_tetireduit As Double
                        fi_teti = fT_CONSIGNES_Tcf_semaine(j6 + CLIMAT.Hslo) * fT_OCCUPATION_Fwocc(Jsem_prev)
                        ' The cooling setpoint is a blend chosen by the week flag: the occupied
                        ' value when the week flag is 1, the reduced value when it is 0.
                        fi_tetireduit = fT_CONSIGNES_Tcf_reduit * (1 - fT_OCCUPATION_Fwocc(Jsem_prev))
                        c_GROUPES.Item(jg).fI_Ticf = fi_teti + fi_tetireduit
                        c_GROUPES.Item(jg).fI_Tcf = c_GROUPES.Item(jg).fI_Ticf

                    End If
                End If
            End If
        End If

        ' Only the heating restart state reaches the group, as fi_Flag_relance_ch.
        If fI_FlagRelance_ch = 1 Then
            c_GROUPES.Item(jg).fi_Flag_relance_ch = True
        Else
            c_GROUPES.Item(jg).fi_Flag_relance_ch = False
        End If


    End Sub
    '##ModelId=5A59270001A7
    Private Sub m_GESTION_GROUPES()
        ' For each group, sets occupancy and lighting states from the zone profiles, computes
        ' heating and cooling setpoints for this hour, lets m_Relance adjust them, derives the
        ' equivalent setpoint, and sets sensible and latent gains from the profiles and the group
        ' area.
        Dim jx As Short
        Dim fi_teti, fi_tetireduit As Double
        Dim fi_tetfi, fi_tetfireduit As Double
        For jx = 1 To Me.c_GROUPES.Count
            With c_GROUPES.Item(jx)
                ' Every group gets the same zone profiles, so the zone copy fI_Iocc ends equal to
                ' each group's value.
                .fI_Iocc = fT_OCCUPATION_Fwocc(CLIMAT.ISEM) * fT_OCCUPATION_Fhocc(CLIMAT.Hslo)
                fI_Iocc = .fI_Iocc
                .fI_IEcl = fT_ECLAIRAGE_FwEcl(CLIMAT.ISEM) * fT_ECLAIRAGE_FhEcl(CLIMAT.Hslo)
                ' In an unoccupied week the weekly setpoint term becomes 0, so Max returns the
                ' reduced setpoint.
                fi_teti = fT_CONSIGNES_Tcc_semaine(CLIMAT.Hslo) * fT_OCCUPATION_Fwocc(CLIMAT.ISEM)
                fi_tetireduit = fT_CONSIGNES_Tcc_reduit
                .fI_Ticc = Max(fi_teti, fi_tetireduit)
                .fI_Tcc = c_GROUPES.Item(jx).fI_Ticc
                fI_Tcc = c_GROUPES.Item(jx).fI_Tcc
                ' Cooling blends by the week flag: weekly value × flag + reduced × (1 − flag).
                fi_tetfi = fT_CONSIGNES_Tcf_semaine(CLIMAT.Hslo) * fT_OCCUPATION_Fwocc(CLIMAT.ISEM)
                fi_tetfireduit = fT_CONSIGNES_Tcf_reduit * (1 - fT_OCCUPATION_Fwocc(CLIMAT.ISEM))
                .fI_Ticf = fi_tetfi + fi_tetfireduit
                .fI_Tcf = c_GROUPES.Item(jx).fI_Ticf

                ' Must follow the base setpoints, since a restart overwrites them.
                m_Relance(jx)

                ' Uses the final setpoints, including any restart.
                .m_Consigne_equivalente()
                ' Example: hourly and weekly flags 1, unit value 5 and group area 100 give 500; a
                ' zero flag gives 0.
                .fI_AppSens = fT_APPORTS_Fhappsens(CLIMAT.Hslo) * fT_APPORTS_Fwappsens(CLIMAT.ISEM) * fT_APPORTS_AppSensUnit * .AGr
                .fI_Applat = fT_APPORTS_Fhapplat(CLIMAT.Hslo) * fT_APPORTS_Fwapplat(CLIMAT.ISEM) * fT_APPORTS_ApplatUnit * .AGr

            End With
        Next jx


    End Sub

    '   procedure privee

    '##ModelId=5A4BF15C0034
    Private Sub m_Calcule_Temperature_moyenne_de_la_zone()
        ' Volume-weighted mean interior temperature and humidity over the groups, then the
        ' interior density. fT_volume comes from m_INIT_ZONE and must be non-zero or the means
        ' become non-finite. Example: 20 °C in 100 m3 and 16 °C in 300 m3 give 17 °C.
        Dim i As Short
        fI_Timoyenne = 0
        fI_Wimoyenne = 0
        For i = 1 To Me.c_GROUPES.Count
            With Me.c_GROUPES.Item(i)
                '   Modifié le 16/04/2008
                fI_Timoyenne = fI_Timoyenne + .fI_Ti * .fT_Vol
                fI_Wimoyenne = fI_Wimoyenne + .fI_Wi * .fT_Vol
            End With
        Next i
        '   Projet_DPE
        fI_Timoyenne = fI_Timoyenne / fT_volume
        ' This density is the one used for outflows in m_QMDEFALG and m_QMENTALG.
        fI_Wimoyenne = fI_Wimoyenne / fT_volume
        Ro_i = CST.Patm / CST.Rv / (CST.DeltaG + fI_Wimoyenne) / (fI_Timoyenne + 273.15)
    End Sub

    '   procedure privee

    '##ModelId=5A4BF1DE00C8
    Public Sub m_init_repartition_permea_entree_air_façade()
        ' Clears all cells, then spreads the zone leakage fT_Q4pa and the inlet surface fI_SmeaTot
        ' over the façade cells used by fT_It and fT_ihtt. It must follow m_init_permea_zone and
        ' m_INIT_ZONE, which set both totals.
        Dim j4, Jtf As Short
        For j4 = 1 To 2
            For Jtf = 1 To 3
                fI_Q4pait(j4, Jtf) = 0
                fI_Smea(j4, Jtf) = 0
            Next Jtf
        Next j4
        '   init du debit en convection naturelle repartit dans chaque facade
        If fT_It = 1 Then
            ' fT_It 1 uses 2 × 2 cells, each with a quarter: fT_Q4pa 600 gives 150 per cell.
            ' Otherwise 2 × 3 cells get 100 each.
            For j4 = 1 To 2
                For Jtf = 1 To 2
                    fI_Q4pait(j4, Jtf) = fT_Q4pa / 4
                Next Jtf
            Next j4

        Else
            ' Six cells, each with one sixth of the leakage.
            For j4 = 1 To 2
                For Jtf = 1 To 3
                    fI_Q4pait(j4, Jtf) = fT_Q4pa / 6
                Next Jtf
            Next j4


        End If

        ' With fT_ihtt 1 all inlet surface sits on row 1, split over 2 or 3 façades; row 2 gets
        ' none.
        If fT_ihtt = 1 Then
            '      fi_SmeaTot est seulement compose si usage residentiel
            If fT_It = 1 Then
                For Jtf = 1 To 2
                    fI_Smea(1, Jtf) = fI_SmeaTot / 2
                    fI_Smea(2, Jtf) = 0
                Next Jtf
            Else
                For Jtf = 1 To 3
                    fI_Smea(1, Jtf) = fI_SmeaTot / 3
                    fI_Smea(2, Jtf) = 0
                Next Jtf
            End If
        Else
            '   fenetre toujours sur la façade
            For Jtf = 1 To 3
                ' Otherwise inlets are split evenly over all six cells: fI_SmeaTot 0.06 gives 0.01
                ' each.
                fI_Smea(1, Jtf) = fI_SmeaTot / 6
                fI_Smea(2, Jtf) = fI_SmeaTot / 6
            Next Jtf

        End If
    End Sub
    '   procedure privee

    '##ModelId=5A4BF1EB00D6
    Private Sub m_Debit_Permea_Entree_Air()
        ' Solves the air mass balance for the interior pressure: ZBRENF searches the bracket −100
        ' to 100, to about 2 significant digits or until |f| ≤ 0.01, with at most 100 calls of f.
        Dim fT_NBI, fT_NBN, fT_MBNI As Short
        Dim X1 As Double = -100
        Dim X2 As Double = 100
        Dim r As Double
        fT_NBI = 100
        Dim fi_Eps As Double = 0.01
        fT_NBN = 2
        fT_MBNI = 1
        ' X1 and X2 are passed by reference: after the call X2 holds the root estimate and fT_NBI
        ' the number of calls.
        Call ZBRENF(fi_Eps, fT_NBN, X1, X2, fT_NBI, fT_MBNI)
        ' The solved pressure is stored for this step and handed to the groups on the next step's
        ' init.
        fI_pib = X2
        ' The last call inside ZBRENF may not be at the final estimate, so f is called once more
        ' to leave the inlet and leakage fields matching fI_pib.
        r = f(fI_pib)
    End Sub

    '   procedure privee
    '##ModelId=5A4BF1F400BC
    Private Sub m_Repartition_Debits_Par_Groupe()
        '   Projet_DPE
        Dim j As Short
        '   repartition des debits d'entree et d'extraction par groupe
        For j = 1 To Me.c_GROUPES.Count
            With Me.c_GROUPES.Item(j)
                ' Leakage flows go to groups by their ft_p_Agr_permea share. Inlet flows go by
                ' inlet surface share, with the denominator floored at 0.01: fT_Meagr 2 of
                ' fI_SmeaTot 8 gives 25%.
                .fI_Qmdefentr = fI_Qmdefentr * .ft_p_Agr_permea
                .fI_Qmdefextr = fI_Qmdefextr * .ft_p_Agr_permea
                '   Modifié le 07/01/08
                .fI_Qmententr = fI_Qmententr * .fT_Meagr / Max(0.01, Me.fI_SmeaTot)
                ' The 0.01 floor keeps a zone with no inlet surface from dividing by zero.
                .fI_Qmentextr = fI_Qmentextr * .fT_Meagr / Max(0.01, Me.fI_SmeaTot)
            End With
        Next j
    End Sub
    '   procedure privee
    '##ModelId=5A4BF1FE00DA
    Private Sub m_Debit_Entre_Groupes()
        ' Moves air from entry groups to extraction groups. An entry group's positive net flow
        ' counts as air passed on; an extraction group's negative net flow counts as air received.
        ' Every extraction group then receives the mass-weighted mean temperature and humidity of
        ' the entry groups.
        Dim jGr As Short
        Dim Qma(Me.c_GROUPES.Count) As Double
        Dim TMbRec(Me.c_GROUPES.Count) As Double
        Dim TMa As Double
        Dim WMa As Double
        Dim SQmarecubat As Double
        Dim SMQA As Double
        Dim SMQArecu As Double
        TMa = 0
        WMa = 0
        SMQA = 0
        SMQArecu = 0
        SQmarecubat = 0

        For jGr = 1 To Me.c_GROUPES.Count
            ' Calcul du debit massique d'air livre en Groupe
            With Me.c_GROUPES.Item(jGr)
                ' Outside air received by the group is its leakage plus inlet inflow.
                .fI_QmaParext = .fI_Qmdefentr + .fI_Qmententr
                .fI_Qmarecu = 0
                '   SIMUL_ECS
                .fI_Tarecu = 20
                ' Default received-air state for groups that are not extraction groups.
                .fI_Warecu = 0.01
                '   récupération de l'air dans les locaux d'extraction

                If .TypeGroupe = 1 Then 'ENTREE D'AIR
                    ' Entry group net flow is the sum of all its supply, return, leakage and inlet
                    ' terms, floored at 0.
                    Qma(jGr) = Max(0, .fI_QmaSou + .fI_QmaRep + .fI_Qmdefentr + .fI_Qmdefextr + .fI_Qmententr + .fI_Qmentextr)

                    TMa = TMa + .fI_Ti * Qma(jGr)
                    WMa = WMa + .fI_Wi * Qma(jGr)
                    SMQA = SMQA + Qma(jGr)

                    '   récupération de l'air dans toutes les zones 
                    SQmarecubat = SQmarecubat + Qma(jGr)
                ElseIf .TypeGroupe = 2 Then 'extraction
                    ' The opposite sign is used here, so only a net outflow deficit is counted as
                    ' air received.
                    .fI_Qmarecu = Max(0, -(.fI_QmaRep + .fI_Qmdefentr + .fI_Qmdefextr + .fI_Qmententr + .fI_Qmentextr + .fI_QmaSou))
                    SMQArecu = SMQArecu + .fI_Qmarecu

                End If
            End With
        Next jGr

        ' The 0.0001 floor avoids dividing by zero; with no entry flow the sums are 0, so
        ' extraction groups receive 0 °C and humidity 0.
        TMa = TMa / Max(0.0001, SMQA)
        WMa = WMa / Max(0.0001, SMQA)

        For jGr = 1 To Me.c_GROUPES.Count
            With Me.c_GROUPES.Item(jGr)
                If .TypeGroupe = 2 Then 'extraction
                    '   air recu de l'entree
                    .fI_Tarecu = TMa
                    .fI_Warecu = WMa
                End If
            End With

        Next jGr

    End Sub
    '   Projet_DPE
    '##ModelId=5A4BF20E0326
    Private Sub m_Init_Pression_Exterieure_Equivalente()
        ' Clears fI_Pe, then fixes the stack height Htt and height class Hbi, and copies one row
        ' of façade coefficients from CST. It must follow the setting of fT_ihtt, fT_It and
        ' fT_hbat in m_INIT_ZONE.
        Dim j4, Jtf As Short

        For j4 = 1 To 2
            For Jtf = 1 To 3
                fI_Pe(j4, Jtf) = 0
            Next Jtf
        Next j4

        '   modifié le 25/02/2011

        If fT_ihtt = 1 Then
            ' Example: fT_ihtt other than 1 with c_hz 10 gives Htt 5; c_hz 40 is capped to give
            ' 7.5.
            Htt = 1.5
        Else
            Htt = (Min(c_hz, 15) / 2)
        End If

        ' Boundaries: 15 and 50 both fall in class 2.
        If fT_hbat < 15 Then
            Hbi = 1
        ElseIf fT_hbat >= 15 And fT_hbat <= 50 Then
            Hbi = 2
        Else
            Hbi = 3
        End If

        '   modifié le 25/02/2011
        ch(1) = Htt
        ' Row 2 has no stack term, so its pressure depends on wind only.
        ch(2) = 0
        ' Two façades with Cplnt only when both fT_ihtt and fT_It are 1; otherwise three façades
        ' with Cplt.
        If fT_ihtt = 1 Then
            If fT_It = 1 Then
                For Jtf = 1 To 2
                    cp(Hbi, Jtf) = CST.Cplnt(Hbi, Jtf)
                Next Jtf
            Else

                For Jtf = 1 To 3
                    cp(Hbi, Jtf) = CST.Cplt(Hbi, Jtf)
                Next Jtf
            End If
        Else
            For Jtf = 1 To 3
                cp(Hbi, Jtf) = CST.Cplt(Hbi, Jtf)
            Next Jtf
        End If
    End Sub

    '##ModelId=5A4BF21800C6
    Private Sub m_Calcule_Pression_Exterieure_Equivalente()
        ' Fills fI_Pe for every used cell as CST.Ro_Pe × (0.5 × cp × (0.9 × Ve)² − ch(j4) ×
        ' (Timoyenne − Tei) × g / T_pe). Wind pushes in, and a warmer interior lowers the row-1
        ' value through the stack term.
        Dim j4, Jtf As Short

        ' The façade count matches the one used when the leakage and inlet tables were filled.
        If fT_ihtt = 1 And fT_It = 1 Then
            For Jtf = 1 To 2
                For j4 = 1 To 2
                    fI_Pe(j4, Jtf) = CST.Ro_Pe * (0.5 * cp(Hbi, Jtf) * (0.9 * CLIMAT.Ve) ^ 2 - ch(j4) * (fI_Timoyenne - CLIMAT.Tei) * CST.g / CST.T_pe)
                Next j4
            Next Jtf

        Else
            For Jtf = 1 To 3
                For j4 = 1 To 2
                    fI_Pe(j4, Jtf) = CST.Ro_Pe * (0.5 * cp(Hbi, Jtf) * (0.9 * CLIMAT.Ve) ^ 2 - ch(j4) * (fI_Timoyenne - CLIMAT.Tei) * CST.g / CST.T_pe)
                Next j4

            Next Jtf
        End If
    End Sub

    '   procedure publique
    '##ModelId=5A4DB4DB0188
    Public Sub m_Bilan_Aeraulique_zone()


        ' The air balance in order: façade pressures from this step's weather and mean
        ' temperature, then the root search, then the split of the resulting flows to groups, then
        ' transfers between groups.
        m_Calcule_Pression_Exterieure_Equivalente()
        m_Debit_Permea_Entree_Air()
        m_Repartition_Debits_Par_Groupe()
        m_Debit_Entre_Groupes()
    End Sub
    ''' <summary>
    ''' Finds a root of f between a and b. It keeps a bracket [b, c] with f(b)·f(c) ≤ 0 and steps by
    ''' secant or inverse quadratic interpolation, falling back to bisection when the step is poor.
    ''' On return b holds the best estimate and Maxfn the number of f calls. IER is 0, 129 when the
    ''' call limit is reached, or 130 when f has the same sign at both ends.
    ''' </summary>
    Private Sub ZBRENF(ByRef EPS As Double, ByRef NSIG As Short, ByRef a As Double, ByRef b As Double, ByRef Maxfn As Short, ByRef IER As Short)

        Dim DELTA, d, c, fa, fb, fc, SW As Double
        Dim ITER As Short
        Dim ctemp, CONTSAV, PREC, e, R1 As Double
        Dim GOTO9, GOTO20 As Boolean
        Dim B1, TOL, CTK As Double
        Dim NOCONV, DFDX, BISECT, TSTTOL, SIGNERR As Boolean
        '***************************************************************ZBRENF
        '  finds a zero of the real function f between the real numbers
        '  a and b.

        GOTO9 = False
        GOTO20 = False
        BISECT = False
        DFDX = False
        TSTTOL = False
        NOCONV = False
        SIGNERR = False

        IER = 0

        ' NSIG 2 gives a relative precision of 0.01; ITER starts at 2 for the two endpoint calls
        ' below.
        PREC = 10 ^ (-NSIG)
        ITER = 2
        CONTSAV = a
        fa = f(CONTSAV)
        CONTSAV = b
        fb = f(CONTSAV)
        ' Same sign at both ends means no bracket: the search is skipped, and a and b are returned
        ' unchanged.
        If (fa * fb > 0) Then
            SIGNERR = True
        End If

        If Not SIGNERR Then
            Do
                ' A new bracket starts with c at the previous point a; d and e hold the last two
                ' step sizes.
                c = a
                fc = fa
                d = b - c
                e = d
                Do
                    ' Swaps so b is always the end with the smaller |f|, the current best
                    ' estimate.
                    If Abs(fc) < Abs(fb) Then
                        a = b
                        b = c
                        c = a
                        fa = fb
                        fb = fc
                        fc = fa
                    End If

                    ' Tolerance is relative above |b| = 0.1: b = 50 gives 0.5, while |b| ≤ 0.1
                    ' gives 0.001.
                    If (Abs(b) > 0.1) Then
                        TOL = PREC * Abs(b)
                    Else
                        TOL = PREC * 0.1
                    End If
                    ctemp = (c - b) * 0.5
                    TSTTOL = False
                    NOCONV = False
                    BISECT = False
                    DFDX = False

                    ' Stops when |f(b)| is within EPS or the bracket is within TOL; reaching Maxfn
                    ' calls stops with NOCONV.
                    If (Abs(fb) <= EPS) Then
                        TSTTOL = True
                    End If
                    If (Abs(c - b) <= TOL) Then
                        TSTTOL = True
                    End If
                    If (Not (ITER < Maxfn)) Then
                        NOCONV = True
                    End If
                    ' Bisects when the previous step was smaller than TOL or when interpolation
                    ' would not improve on |f(a)|.
                    If Abs(e) < TOL Then
                        BISECT = True
                    End If
                    If Abs(fa) <= Abs(fb) Then
                        BISECT = True
                    End If

                    If Not TSTTOL And Not NOCONV And Not BISECT Then
                        CONTSAV = fb / fa
                        ' With only two distinct points a secant step is used; otherwise inverse
                        ' quadratic interpolation on a, b and c gives the step as B1/CTK.
                        If (a = c) Then
                            B1 = (c - b) * CONTSAV
                            CTK = 1 - CONTSAV
                        Else
                            CTK = fa / fc
                            SW = fb / fc
                            R1 = SW - 1
                            B1 = CONTSAV * ((c - b) * CTK * (CTK - SW) - (b - a) * R1)
                            CTK = (CTK - 1) * R1 * (CONTSAV - 1)
                        End If

                        ' Makes B1 non-negative and moves its sign onto CTK, so the tests below
                        ' compare magnitudes.
                        If (B1 > 0) Then
                            CTK = -CTK
                        End If
                        If (B1 < 0) Then
                            B1 = -B1
                        End If
                        CONTSAV = e
                        e = d
                        DFDX = False
                        ' Rejects the interpolated step if it would exceed three quarters of the
                        ' bracket, or if it exceeds half of the step before last.
                        If (B1 + B1 >= 3 * ctemp * CTK) Then
                            BISECT = True
                        End If
                        If B1 + B1 >= Abs(CONTSAV * CTK) Then
                            BISECT = True
                        End If
                        d = B1 / CTK
                        DFDX = True
                    End If

                    ' Bisection steps by half the bracket, (c − b)/2.
                    If BISECT Then
                        e = ctemp
                        d = e
                    End If

                    If DFDX Or BISECT Then
                        a = b
                        fa = fb
                        DELTA = d
                        ' Steps smaller than half the tolerance are raised to that size, toward c.
                        If (Abs(DELTA) <= 0.5 * TOL) Then
                            If (ctemp >= 0) Then
                                DELTA = Abs(0.5 * TOL)
                            Else
                                DELTA = -Abs(0.5 * TOL)
                            End If
                        End If

                        ' a keeps the previous estimate before b moves, so the next secant or
                        ' quadratic step has history.
                        b = b + DELTA
                        CONTSAV = b
                        fb = f(CONTSAV)
                        ITER = ITER + 1
                        GOTO20 = False
                        GOTO9 = False
                        ' When the new point has the same sign as c, the bracket is lost. The
                        ' inner loop exits and the outer loop restarts with c set to the previous
                        ' b.
                        If Not (fb * fc <= 0) Then
                            GOTO9 = False
                            GOTO20 = True
                        End If
                    End If
                Loop Until GOTO20 Or TSTTOL Or NOCONV
            Loop Until GOTO9 Or TSTTOL Or NOCONV
        End If

        ' On convergence a is set to c, the other end of the final bracket.
        If TSTTOL Then
            a = c
            Maxfn = ITER
        End If

        ' Reaching the call limit returns code 129 with b at the last estimate.
        If NOCONV Then
            IER = 129
            a = c
            Maxfn = ITER
        End If

        ' No bracket returns code 130; a and b keep their input values.
        If SIGNERR Then
            IER = 130
            Maxfn = ITER
        End If

    End Sub
    ''' <summary>
    ''' Net air mass flow of the zone at interior pressure X: leakage plus inlets at X, plus the
    ''' fixed CTA supply, CTA return and duct totals. ZBRENF seeks the X where this is zero. Each
    ''' call also overwrites the inflow and outflow fields of leakage and inlets.
    ''' </summary>
    Private Function f(ByRef X As Double) As Double

        f = m_QMDEFALG(X) + m_QMENTALG(X) + fI_QmaTsouffle + _
            fI_QmaTrepris + fI_QmCondalg
        '   modification le 29/03/2011

    End Function
    ''' <summary>
    ''' Leakage flow per façade cell follows Q4pait × (|Pe − X|/4)^(2/3); positive when outside
    ''' pressure is higher. Inflows use Ro_e and outflows Ro_i. Example: Δp 32 gives (8)^(2/3) = 4
    ''' times the cell coefficient. The parameter shadows the fI_pib field, so the search does not
    ''' change it.
    ''' </summary>
    Private Function m_QMDEFALG(ByRef fI_pib As Double) As Double
        'Projet_DPE
        Dim j4, Jtf As Short

        Dim fi_deltapi, QMIT, fi_DQmait, QV, Qentr, Qs As Double
        Dim fi_Qma(2, 3) As Double

        QV = 0
        QMIT = 0
        Qentr = 0
        Qs = 0
        fi_DQmait = 0
        fI_Qmdefextr = 0
        fI_Qmdefentr = 0
        For j4 = 1 To 2
            For Jtf = 1 To 3
                ' The sign of Pe − X gives the direction: negative means air leaves through that
                ' cell.
                fi_deltapi = (fI_Pe(j4, Jtf) - fI_pib)
                ' Outflow: negative volume flow times interior density.
                If fi_deltapi < 0 Then
                    QV = -fI_Q4pait(j4, Jtf) * (Abs(fi_deltapi) / 4) ^ 0.6666666666666666
                    QMIT = QV * Ro_i
                    fi_Qma(j4, Jtf) = QMIT
                Else
                    ' Inflow: outside density is used because the air comes from outside.
                    QV = fI_Q4pait(j4, Jtf) * (Abs(fi_deltapi) / 4) ^ 0.6666666666666666
                    QMIT = QV * Ro_e
                    fi_Qma(j4, Jtf) = QMIT
                End If
                ' Despite their names, positive parts go to fI_Qmdefentr and negative parts to
                ' fI_Qmdefextr below.
                Qentr = Min(0, QMIT)
                Qs = Max(0, QMIT)
                '
                fi_DQmait = fi_DQmait + QMIT
                fI_Qmdefentr = fI_Qmdefentr + Qs
                fI_Qmdefextr = fI_Qmdefextr + Qentr
            Next Jtf
        Next j4
        '   projet_DPE
        fi_DQmait = fi_DQmait / 3600
        '   projet_DPE
        fI_Qmdefentr = fI_Qmdefentr / 3600
        ' Totals are divided by 3600, giving per-second values that match the other terms of f.
        fI_Qmdefextr = fI_Qmdefextr / 3600
        m_QMDEFALG = fi_DQmait
    End Function
    ''' <summary>
    ''' Inlet flow per cell, scaled by its surface share fI_Smea. Below a difference of 24.78 it
    ''' follows a square-root law, 1.1 × Smea × (|Δp|/20)^0.5. At or above 24.78 it becomes linear,
    ''' 0.6 × Smea × Δp/80 + 92 × Smea/80. Mass uses the square root of the flow density times
    ''' CST.Ro_ref.
    ''' </summary>
    Private Function m_QMENTALG(ByRef fI_pib As Double) As Double
        'Projet_DPE
        Dim j4, Jtf As Short
        Dim fi_Delta_Pi As Double
        Dim QMIT, fi_DQmait, QV, Qs, Qentr As Double
        Dim fi_Qma(2, 3) As Double

        QV = 0
        QMIT = 0
        Qentr = 0
        Qs = 0
        fi_DQmait = 0
        fI_Qmentextr = 0
        fI_Qmententr = 0

        For j4 = 1 To 2
            For Jtf = 1 To 3

                ' Same sign convention as the leakage: positive means the outside pressure is
                ' higher than X.
                fi_Delta_Pi = (fI_Pe(j4, Jtf) - fI_pib)

                ' For a negative difference, −Δp/|Δp| is 1, so the flow is −1.1 × Smea ×
                ' (|Δp|/20)^0.5.
                If fi_Delta_Pi < 0 Then
                    QV = -1.1 * fI_Smea(j4, Jtf) * (-fi_Delta_Pi / Abs(fi_Delta_Pi)) * (Abs(fi_Delta_Pi) / 20) ^ 0.5
                    QMIT = QV * Ro_i ^ 0.5 * CST.Ro_ref ^ 0.5
                    fi_Qma(j4, Jtf) = QMIT
                ElseIf fi_Delta_Pi >= 24.78 Then
                    ' Example: Δp 80 gives 0.6 × Smea + 1.15 × Smea = 1.75 × Smea.
                    QV = 0.6 * fI_Smea(j4, Jtf) * (fi_Delta_Pi / 80) + 92 * fI_Smea(j4, Jtf) / 80
                    QMIT = QV * Ro_e ^ 0.5 * CST.Ro_ref ^ 0.5
                    fi_Qma(j4, Jtf) = QMIT
                ElseIf fi_Delta_Pi = 0 Then
                    ' Exactly zero difference is handled apart, since the other branches divide by
                    ' |Δp|.
                    QV = 0
                    QMIT = 0
                    fi_Qma(j4, Jtf) = QMIT

                Else

                    ' Example: Δp 20 gives 1.1 × Smea.
                    QV = 1.1 * fI_Smea(j4, Jtf) * (fi_Delta_Pi / Abs(fi_Delta_Pi)) * (Abs(fi_Delta_Pi) / 20) ^ 0.5
                    'Smea = Surface des entrées d'air(m2)	
                    QMIT = QV * Ro_e ^ 0.5 * CST.Ro_ref ^ 0.5
                    fi_Qma(j4, Jtf) = QMIT

                End If
                ' As in m_QMDEFALG, positive parts go into fI_Qmententr and negative parts into
                ' fI_Qmentextr.
                Qentr = Min(0, QMIT)
                Qs = Max(0, QMIT)
                fi_Qma(j4, Jtf) = QMIT

                fi_DQmait = fi_DQmait + QMIT
                fI_Qmententr = fI_Qmententr + Qs
                fI_Qmentextr = fI_Qmentextr + Qentr
            Next Jtf
        Next j4

        ' Per-second conversion to match the other terms of f.
        fi_DQmait = fi_DQmait / 3600
        '   projet_DPE
        fI_Qmententr = fI_Qmententr / 3600
        fI_Qmentextr = fI_Qmentextr / 3600
        m_QMENTALG = fi_DQmait
    End Function
    '	##ModelId=5A4BE3ED019A
    Public Sub m_Affectation_CTA_Condition_Reprise()

        ' For each CTA, sets the return-air temperature and humidity as the sum of group states
        ' weighted by the fI_clerep keys of the linked ventilations. Example: keys 0.6 at 20 °C
        ' and 0.4 at 22 °C give 20.8 °C. A CTA with no linked ventilation gets 0 and 0.
        Dim jgr, jj, jcta As Short
        Dim TMbRep, WMbRep As Double
        Dim fi_ChekBidon, fi_NbCle As Short
        '   modifié le 09/06/2017
        For jcta = 1 To c_CTAS.Count
            TMbRep = 0
            WMbRep = 0
            fi_ChekBidon = 0
            fi_NbCle = 0
            For jgr = 1 To c_GROUPES.Count
                For jj = 1 To c_GROUPES.Item(jgr).VENTILATIONS.Count
                    ' Only ventilations whose Id_CTA matches this CTA count.
                    If c_CTAS.Item(jcta).id = c_GROUPES.Item(jgr).VENTILATIONS.Item(jj).Id_CTA Then
                        '   modifié le 09/06/2017
                        fi_ChekBidon = fi_ChekBidon + 1
                        ' The first non-zero key restarts the sums, dropping any zone-mean
                        ' placeholder set by an earlier zero key.
                        If c_GROUPES.Item(jgr).VENTILATIONS.Item(jj).fI_clerep <> 0 Then
                            If fi_NbCle = 0 Then
                                TMbRep = 0
                                WMbRep = 0
                            End If
                            fi_NbCle = fi_NbCle + 1
                            TMbRep = TMbRep + c_GROUPES.Item(jgr).fI_Ti * c_GROUPES.Item(jgr).VENTILATIONS.Item(jj).fI_clerep
                            WMbRep = WMbRep + c_GROUPES.Item(jgr).fI_Wi * c_GROUPES.Item(jgr).VENTILATIONS.Item(jj).fI_clerep
                        ElseIf fi_NbCle = 0 Then
                            ' Until a non-zero key is found, a zero-key link uses the zone mean
                            ' state.
                            TMbRep = fI_Timoyenne
                            WMbRep = fI_Wimoyenne
                        End If

                    End If
                Next jj
            Next jgr
            '   modifié le 08/12/15
            c_CTAS.Item(jcta).fi_TaamontRep = TMbRep
            ' These are the upstream return conditions the CTA uses on its return side.
            c_CTAS.Item(jcta).fi_WaamontRep = WMbRep
        Next jcta

    End Sub
    ''' <summary>
    ''' Fills all time profiles of the zone from the usage tables in CST. Each profile may be
    ''' replaced by a user plan string when its Scenario flag and CLIMAT.faisabilite are both 1. It
    ''' sets occupancy, gains, heating and cooling setpoints, ECS draw, CTA supply profiles and
    ''' lighting. Profile length comes from Usage_type(2): 3, 2 or 1.
    ''' </summary>
    Private Sub m_AFFECTATION_PROFILS()
        'DAC-DAV
        '   Projet_DPE
        '   AFFECTATION des profils chronogramme à la Zone dans le cas défini
        '   par l'utilisateur de la Cle_Type_Bat
        Dim j, jter As Short

        ' fi_tab_profil_ecs holds, per hour of week, the index into the setpoint tables (1 to 3)
        ' used by the loops below.
        Dim fi_Profil_TEMPNORMALISEE(168) As Double
        Dim fi_tab_profil_ecs As Object
        fi_tab_profil_ecs = Nothing

        '   Modification le 30/06/2017
        Select Case CST.Usage_type(2, Me.c_usage)
            ' Plain array assignment makes fT_OCCUPATION_Fhocc refer to the shared CST array
            ' instead of a copy.
            Case 3
                fT_OCCUPATION_Fhocc = CST.Fhocc_occupation_long ' modif le 28/10/2011
            Case 2
                fT_OCCUPATION_Fhocc = CST.Fhocc_occupation_moyen ' modif le 28/10/2011
            Case 1
                fT_OCCUPATION_Fhocc = CST.Fhocc_occupation_court
        End Select

        If Me.Scenario_occupation = 1 And CLIMAT.faisabilite = 1 Then

            ' The plan string is split on "/" into integer values, replacing the whole hourly
            ' array.
            fT_OCCUPATION_Fhocc = bibliio.TraitementLigne_Int(c_plan_occ, "/")
        End If

        Select Case (CST.Usage_type(3, Me.c_usage))
            ' Usage_type(3) picks one of two weekly tables; other values leave the weekly array
            ' unchanged.
            Case 0
                fT_OCCUPATION_Fwocc = CST.Fwocc_occupation_hors_enseignement
            Case 1
                fT_OCCUPATION_Fwocc = CST.Fwocc_occupation_enseignement
        End Select


        If Me.Scenario_vacances = 1 And CLIMAT.faisabilite = 1 Then
            fT_OCCUPATION_Fwocc = bibliio.TraitementLigne_Int(c_plan_vacances, "/")
        End If


        '		Fhapp_sens
        fT_APPORTS_Fhappsens = fT_OCCUPATION_Fhocc.Clone
        ' Clone gives the gains profiles their own arrays, separate from the occupancy arrays.
        fT_APPORTS_Fwappsens = fT_OCCUPATION_Fwocc.Clone
        ' Sensible gain per unit area from row 8 of Usage_type, or AppInt when it is not -1 and
        ' faisabilite is 1.
        fT_APPORTS_AppSensUnit = CST.Usage_type(8, Me.c_usage)
        If Not (Me.AppInt = -1) And CLIMAT.faisabilite = 1 Then
            fT_APPORTS_AppSensUnit = Me.AppInt
        End If
        fT_APPORTS_Fhapplat = fT_OCCUPATION_Fhocc.Clone
        fT_APPORTS_Fwapplat = fT_OCCUPATION_Fwocc.Clone
        ' The latent unit value is divided by 1000 and has no user override.
        fT_APPORTS_ApplatUnit = CST.Usage_type(9, Me.c_usage) / 1000

        ' Index tables for setpoints follow the same long, medium or short choice as occupancy.
        Select Case CST.Usage_type(2, Me.c_usage)
            Case 3
                fi_tab_profil_ecs = CST.Fhocc_profil_consigne_long
            Case 2
                fi_tab_profil_ecs = CST.Fhocc_profil_consigne_moyen
            Case 1
                fi_tab_profil_ecs = CST.Fhocc_profil_consigne_court
        End Select

        '   consigne chauffage

        Select Case CST.Usage_type(6, Me.c_usage)
            ' Usage_type(6) picks the high, medium or reduced heating table. Programmer type 4
            ' uses entry 2 for every hour and for the reduced value. Other types look up each
            ' hour's entry by the index profile and use entry 3 as the reduced value.
            Case 3
                If c_TypeProgrammateur_ch = 4 Then
                    For jter = 1 To 168
                        fT_CONSIGNES_Tcc_semaine(jter) = CST.Consigne_conventionnelle_chauffage_Eleve(2)
                    Next
                    fT_CONSIGNES_Tcc_reduit = CST.Consigne_conventionnelle_chauffage_Eleve(2)
                Else
                    ' Example: an hour whose index is 1 takes entry 1 of the selected table.
                    For jter = 1 To 168
                        fT_CONSIGNES_Tcc_semaine(jter) = CST.Consigne_conventionnelle_chauffage_Eleve(fi_tab_profil_ecs(jter))
                    Next
                    fT_CONSIGNES_Tcc_reduit = CST.Consigne_conventionnelle_chauffage_Eleve(3)
                End If

            Case 2
                If c_TypeProgrammateur_ch = 4 Then
                    For jter = 1 To 168
                        fT_CONSIGNES_Tcc_semaine(jter) = CST.Consigne_conventionnelle_chauffage_Moyen(2)
                    Next
                    fT_CONSIGNES_Tcc_reduit = CST.Consigne_conventionnelle_chauffage_Moyen(2)
                Else
                    For jter = 1 To 168
                        fT_CONSIGNES_Tcc_semaine(jter) = CST.Consigne_conventionnelle_chauffage_Moyen(fi_tab_profil_ecs(jter))
                    Next
                    fT_CONSIGNES_Tcc_reduit = CST.Consigne_conventionnelle_chauffage_Moyen(3)
                End If

            Case 1
                If c_TypeProgrammateur_ch = 4 Then
                    For jter = 1 To 168
                        fT_CONSIGNES_Tcc_semaine(jter) = CST.Consigne_conventionnelle_chauffage_Reduit(2)
                    Next
                    fT_CONSIGNES_Tcc_reduit = CST.Consigne_conventionnelle_chauffage_Reduit(2)
                Else
                    For jter = 1 To 168
                        fT_CONSIGNES_Tcc_semaine(jter) = CST.Consigne_conventionnelle_chauffage_Reduit(fi_tab_profil_ecs(jter))
                    Next
                    fT_CONSIGNES_Tcc_reduit = CST.Consigne_conventionnelle_chauffage_Reduit(3)
                End If
        End Select

        ' consigne refroidissement

        If c_TypeProgrammateur_fr = 3 Then
            ' Cooling programmer type 3 uses entry 2 for every hour. Usages 1 and 2 use one table
            ' and other usages the "_Autre" table.
            For jter = 1 To 168
                If c_usage = 1 Or c_usage = 2 Then
                    fT_CONSIGNES_Tcf_semaine(jter) = CST.Consigne_conventionnelle_refroidissement(2)
                Else
                    fT_CONSIGNES_Tcf_semaine(jter) = CST.Consigne_conventionnelle_refroidissement_Autre(2)
                End If
            Next
            ' In both branches the reduced cooling value comes from the first table, whatever the
            ' usage.
            fT_CONSIGNES_Tcf_reduit = CST.Consigne_conventionnelle_refroidissement(2)

        Else

            ' Other cooling programmer types follow the hourly index profile, with entry 3 as the
            ' reduced value.
            For jter = 1 To 168
                If c_usage = 1 Or c_usage = 2 Then
                    fT_CONSIGNES_Tcf_semaine(jter) = CST.Consigne_conventionnelle_refroidissement(fi_tab_profil_ecs(jter))
                Else
                    fT_CONSIGNES_Tcf_semaine(jter) = CST.Consigne_conventionnelle_refroidissement_Autre(fi_tab_profil_ecs(jter))
                End If
            Next
            fT_CONSIGNES_Tcf_reduit = CST.Consigne_conventionnelle_refroidissement(3)


        End If


        '   modifié le 17/11/2018

        '   fonction_paramétrique
        Select Case CST.Usage_type(13, c_usage)
            ' Usage_type(13) values 1 to 6 pick the ECS hourly table; any other value keeps the
            ' array as it was.
            Case 1
                fT_ECS_ah = CST.Fhocc_ecs_Logement
            Case 2
                fT_ECS_ah = CST.Fhocc_ecs_Etab_Sanit
            Case 3
                fT_ECS_ah = CST.Fhocc_ecs_self_1_repas
            Case 4
                fT_ECS_ah = CST.Fhocc_ecs_self_2_repas
            Case 5
                fT_ECS_ah = CST.Fhocc_ecs_hotellerie
            Case 6
                fT_ECS_ah = CST.Fhocc_ecs_sportif
        End Select

        '   profil soufflage de la cta est par default profil d'occupation des locaux

        '   modif traitement maternelle le 14/02/2012
        If c_usage = 32 Or c_usage = 33 Then

            '   recuperation des fT_RENOUVELLEMENT_AIR_Fhou pour les appensions par occupation
            '   modif Maison de santé ajoutée le 05/02/2012
            For j = 1 To c_CTAS.Count
                ' Usages 32 and 33 give every CTA the medium kitchen supply profile.
                c_CTAS.Item(j).T_PROFIL_FhsouCTA = CST.Fhocc_ventilation_moyen_cuisine
            Next j
        ElseIf c_usage = 32 Or c_usage = 33 Then


            '   traitement cuisine (EFH + hotel)
            '   modif Maison de santé ajoutée le 05/02/2012
            For j = 1 To c_CTAS.Count
                c_CTAS.Item(j).T_PROFIL_FhsouCTA = CST.Fhocc_ventilation_court_cuisine
            Next j
        Else
            ' Other usages take the supply profile length from Usage_type(2), with an optional
            ' plan-string override for each CTA.
            fT_Profil_ventilation = CST.Usage_type(2, c_usage)
            '   modif Maison de santé ajoutée le 05/02/2012
            For j = 1 To c_CTAS.Count

                ' A CTA's supply state on a step is the product of this hourly value and the
                ' weekly value below.
                Select Case fT_Profil_ventilation
                    Case 3
                        c_CTAS.Item(j).T_PROFIL_FhsouCTA = CST.Fhocc_ventilation_long

                        ' The same plan string is applied to every CTA of the zone.
                        If Me.Scenario_ventilation = 1 And CLIMAT.faisabilite = 1 Then

                            '   Projet_DPE
                            c_CTAS.Item(j).T_PROFIL_FhsouCTA = bibliio.TraitementLigne_Int(c_plan_ventilation, "/")
                        End If

                    Case 2
                        c_CTAS.Item(j).T_PROFIL_FhsouCTA = CST.Fhocc_ventilation_moyen

                        If Me.Scenario_ventilation = 1 And CLIMAT.faisabilite = 1 Then

                            '   Projet_DPE
                            c_CTAS.Item(j).T_PROFIL_FhsouCTA = bibliio.TraitementLigne_Int(c_plan_ventilation, "/")
                        End If

                    Case 1
                        c_CTAS.Item(j).T_PROFIL_FhsouCTA = CST.Fhocc_ventilation_court

                        If Me.Scenario_ventilation = 1 And CLIMAT.faisabilite = 1 Then

                            '   Projet_DPE
                            c_CTAS.Item(j).T_PROFIL_FhsouCTA = bibliio.TraitementLigne_Int(c_plan_ventilation, "/")
                        End If
                End Select
                ' Each CTA gets its own clone of the weekly occupancy profile.
                c_CTAS.Item(j).T_PROFIL_FwsouCTA = fT_OCCUPATION_Fwocc.Clone
            Next
        End If

        '   recuperation des fT_APPORTS_INTERNES pour les appensions par occupation
        fT_Profil_Eclairage = CST.Usage_type(2, c_usage) * CST.Usage_type(4, c_usage)
        ' Lighting uses the product of Usage_type(2) and Usage_type(4). A product of 1 to 3 picks
        ' the short, medium or long table, optionally replaced by the plan, and scales it by
        ' Usage_type(4). A product of 0 clears the hourly lighting flags.
        Dim fT_OCCUPATION_Fhecl(168) As Short

        Select Case fT_Profil_Eclairage
            Case 3
                For j = 1 To 168
                    fT_OCCUPATION_Fhecl(j) = CST.Fhocc_eclairage_long(j)
                Next j
                If Me.Scenario_eclairage = 1 And CLIMAT.faisabilite = 1 Then
                    '   Projet_DPE
                    fT_OCCUPATION_Fhecl = bibliio.TraitementLigne_Int(c_plan_eclairage, "/")
                End If
                For j = 1 To 168
                    ' Example: a table value of 1 with Usage_type(4) 1 keeps 1; with Usage_type(4)
                    ' 0 the product case 0 applies instead.
                    fT_ECLAIRAGE_FhEcl(j) = fT_OCCUPATION_Fhecl(j) * CST.Usage_type(4, c_usage)
                Next j

            Case 2
                For j = 1 To 168
                    fT_OCCUPATION_Fhecl(j) = CST.Fhocc_eclairage_moyen(j)
                Next j
                If Me.Scenario_eclairage = 1 And CLIMAT.faisabilite = 1 Then
                    '   Projet_DPE
                    fT_OCCUPATION_Fhecl = bibliio.TraitementLigne_Int(c_plan_eclairage, "/")
                End If
                For j = 1 To 168
                    fT_ECLAIRAGE_FhEcl(j) = fT_OCCUPATION_Fhecl(j) * CST.Usage_type(4, c_usage)
                Next j

            Case 1
                For j = 1 To 168
                    fT_OCCUPATION_Fhecl(j) = CST.Fhocc_eclairage_court(j)
                Next j
                If Me.Scenario_eclairage = 1 And CLIMAT.faisabilite = 1 Then
                    '   Projet_DPE
                    fT_OCCUPATION_Fhecl = bibliio.TraitementLigne_Int(c_plan_eclairage, "/")

                End If
                For j = 1 To 168
                    fT_ECLAIRAGE_FhEcl(j) = fT_OCCUPATION_Fhecl(j) * CST.Usage_type(4, c_usage)
                Next j


            Case 0

                ' No lighting in any hour of the week.
                For j = 1 To 168
                    fT_ECLAIRAGE_FhEcl(j) = 0
                Next j

        End Select

        '   Traitement éclairage
        fT_ECLAIRAGE_FwEcl = fT_OCCUPATION_Fwocc.Clone
    End Sub

    '	##ModelId=5A526CD0023E
    Public Sub m_Calcule_duree_hebdo_ecs()
        ' Counts the hours of the week with a positive ECS draw, stores that count for this
        ' building and zone in each network's generation object, and raises the yearly ECS
        ' duration to at least count × 52. Example: 40 hours gives 2080.
        Dim itt, j As Short
        Dim fT_ECS_Nbocc As Short

        fT_ECS_Nbocc = 0
        ' Only the sign of fT_ECS_ah matters here, not its size.
        For itt = 1 To 168
            If fT_ECS_ah(itt) > 0 Then fT_ECS_Nbocc = fT_ECS_Nbocc + 1
        Next
        '   Modif tranche horaires 03/07/2009
        For j = 1 To Me.c_RESEAUX_ECS.Count
            '   modif VELLATRO du 21/02/2008

            With Me.c_RESEAUX_ECS.Item(j).fi_generation_ecs
                ' Indexed by building key and zone number, both set before this runs.
                .fT_Duree_Hebdo_ecs_z(fT_cle_bat, ft_NumeroZone) = fT_ECS_Nbocc

                '   Modif tranche horaires 03/07/2009
                '   correction et harmonosation de la Duree_Hebdo_ecs 22/11/2011
                .fI_durecs = Max(fT_ECS_Nbocc * 52, .fI_durecs)
                ' Max keeps the largest zone duration when several zones share a generation.
                .fI_durecs_b_an(fT_cle_bat) = Max(.fI_durecs_b_an(fT_cle_bat), fT_ECS_Nbocc * 52)
            End With

        Next j
    End Sub

    '##ModelId=5A4BD7820280
    Private Sub m_init_cta()
        ' Adds each linked ventilation's conventional fan power onto its CTA, then lets each CTA
        ' run its own init with building key, zone number, zone area and usage, and compute its
        ' Cfres.
        Dim j, j3, j4 As Short


        ' The fan power is added onto the existing CTA value, which is not cleared here.
        For j = 1 To c_GROUPES.Count
            For j4 = 1 To c_GROUPES.Item(j).VENTILATIONS.Count
                For j3 = 1 To c_CTAS.Count
                    If c_CTAS.Item(j3).id = c_GROUPES.Item(j).VENTILATIONS.Item(j4).Id_CTA Then
                        '   modifié le 14/01/2016
                        c_CTAS.Item(j3).ft_Pventilateur_conv = c_CTAS.Item(j3).ft_Pventilateur_conv + c_GROUPES.Item(j).VENTILATIONS.Item(j4).fT_P_ventil_conv
                    End If
                Next
            Next j4
        Next j
        '   modifié le 23/11/2018
        For j = 1 To c_CTAS.Count
            ' m_init_cta receives the zone area, so ft_Az must be set before m_INIT_ZONE runs.
            c_CTAS.Item(j).m_init_cta(fT_cle_bat, ft_NumeroZone, ft_Az, c_usage)
            '   modifié le 22/03/2017
            c_CTAS.Item(j).m_Calcul_Cfres()
        Next j

    End Sub

    '	##ModelId=5A4BFE0F029E
    Private Sub m_Init_CTA_DEBIT_SPEC()
        ' Builds each CTA's spec flow totals from its linked ventilations. Usages 1 and 2 use
        ' single supply and return specs. Other usages use occupied and unoccupied specs for CTA
        ' types 0 to 2, and minimum, minimum-unoccupied and maximum specs for type 3, which also
        ' go into group totals.
        Dim jcta, jgr, je As Short
        For jcta = 1 To c_CTAS.Count
            ' Per-CTA totals for the single, occupied and unoccupied specs start from zero; the
            ' minimum totals are not reset here.
            c_CTAS.Item(jcta).fi_QvaSouSpec = 0
            c_CTAS.Item(jcta).fi_QvaRepSpec = 0
            c_CTAS.Item(jcta).fi_QvaSouSpec_occ = 0
            c_CTAS.Item(jcta).fi_QvaRepSpec_occ = 0
            c_CTAS.Item(jcta).fi_QvaSouSpec_inoc = 0
            c_CTAS.Item(jcta).fi_QvaRepSpec_inoc = 0
            For jgr = 1 To c_GROUPES.Count
                ' Group min and max totals are cleared only while handling the first CTA, so later
                ' CTAs add onto them. With no CTA they are not touched.
                If jcta = 1 Then
                    c_GROUPES.Item(jgr).fi_QvaSouffle_mini = 0
                    c_GROUPES.Item(jgr).fi_QvaRepris_mini = 0
                    c_GROUPES.Item(jgr).fi_QvaSouffle_mini_inoc = 0
                    c_GROUPES.Item(jgr).fi_QvaRepris_mini_inoc = 0
                    c_GROUPES.Item(jgr).fi_QvaSouffle_maxi = 0
                    c_GROUPES.Item(jgr).fi_QvaRepris_maxi = 0
                End If
                With c_GROUPES.Item(jgr)
                    For je = 1 To .VENTILATIONS.Count
                        If .VENTILATIONS.Item(je).Id_CTA = c_CTAS.Item(jcta).id Then
                            With .VENTILATIONS.Item(je)
                                If c_usage = 1 Or c_usage = 2 Then
                                    ' Ventilations of Type_ventilation 8 are left out here; their
                                    ' return is added each step by m_ventilation_naturelle.
                                    If Not (.Type_ventilation = 8) Then
                                        c_CTAS.Item(jcta).fi_QvaSouSpec = c_CTAS.Item(jcta).fi_QvaSouSpec + .fT_QvaSouSpec
                                        ' ft_QvaRepSpec and fi_QvaRepSpec both end up holding the
                                        ' running return total. ft_QvaRepSpec is the base that
                                        ' m_Calcule_DEBIT_SPEC_CTA restores each step.
                                        c_CTAS.Item(jcta).ft_QvaRepSpec = c_CTAS.Item(jcta).fi_QvaRepSpec + .ft_QvaRepSpec
                                        c_CTAS.Item(jcta).fi_QvaRepSpec = c_CTAS.Item(jcta).ft_QvaRepSpec
                                    End If
                                Else
                                    ' CTA types 0 to 2 keep the occupied and unoccupied totals and
                                    ' choose between them per step.
                                    Select Case c_CTAS.Item(jcta).fT_TypeCta
                                        Case 0, 1, 2
                                            '   pas besoin de savoir si occupe ou inoccupe
                                            c_CTAS.Item(jcta).fi_QvaSouSpec_occ = c_CTAS.Item(jcta).fi_QvaSouSpec_occ + .fT_QvaSouSpec_Occ
                                            c_CTAS.Item(jcta).fi_QvaRepSpec_occ = c_CTAS.Item(jcta).fi_QvaRepSpec_occ + .fT_QvaRepSpec_Occ
                                            c_CTAS.Item(jcta).fi_QvaSouSpec_inoc = c_CTAS.Item(jcta).fi_QvaSouSpec_inoc + .fT_QvaSouSpec_Inoc
                                            c_CTAS.Item(jcta).fi_QvaRepSpec_inoc = c_CTAS.Item(jcta).fi_QvaRepSpec_inoc + .fT_QvaRepSpec_Inoc
                                        Case 3
                                            c_CTAS.Item(jcta).fi_QvaSouSpec_mini = c_CTAS.Item(jcta).fi_QvaSouSpec_mini + .fT_QvasouSpec_mini
                                            c_CTAS.Item(jcta).fi_QvaRepSpec_mini = c_CTAS.Item(jcta).fi_QvaRepSpec_mini + .fT_QvaRepSpec_mini
                                            c_CTAS.Item(jcta).fi_QvaSouSpec_mini_inoc = c_CTAS.Item(jcta).fi_QvaSouSpec_mini_inoc + .fT_QvasouSpec_mini_inoc
                                            c_CTAS.Item(jcta).fi_QvaRepSpec_mini_inoc = c_CTAS.Item(jcta).fi_QvaRepSpec_mini_inoc + .fT_QvaRepSpec_mini_inoc
                                            ' For type 3 the groups also keep their own min and
                                            ' max supply and return totals, used by
                                            ' m_DAV_DEBITS_REELS.
                                            c_GROUPES.Item(jgr).fi_QvaSouffle_mini = c_GROUPES.Item(jgr).fi_QvaSouffle_mini + .fT_QvasouSpec_mini
                                            c_GROUPES.Item(jgr).fi_QvaRepris_mini = c_GROUPES.Item(jgr).fi_QvaRepris_mini + .fT_QvaRepSpec_mini
                                            c_GROUPES.Item(jgr).fi_QvaSouffle_mini_inoc = c_GROUPES.Item(jgr).fi_QvaSouffle_mini_inoc + .fT_QvasouSpec_mini_inoc
                                            c_GROUPES.Item(jgr).fi_QvaRepris_mini_inoc = c_GROUPES.Item(jgr).fi_QvaRepris_mini_inoc + .fT_QvaRepSpec_mini_inoc
                                            c_GROUPES.Item(jgr).fi_QvaSouffle_maxi = c_GROUPES.Item(jgr).fi_QvaSouffle_maxi + .fT_QvasouSpec_maxi
                                            c_GROUPES.Item(jgr).fi_QvaRepris_maxi = c_GROUPES.Item(jgr).fi_QvaRepris_maxi + .fT_QvaRepSpec_maxi

                                    End Select
                                End If


                            End With
                        End If
                    Next je
                End With
            Next jgr
        Next jcta


    End Sub

    '   procedure privee
    '	##ModelId=5A4BFE19001A
    Private Sub m_Calcule_DEBIT_SPEC_CTA()
        'DAC-DAV
        '   Modifié le 03/07/2009

        Dim jargh As Short
        '   le 25/01/2011 en cas de bâtiment conventionnel
        For jargh = 1 To c_CTAS.Count
            ' Chooses, per CTA and step, which spec flows are active and records the mode in
            ' fi_Fcvrl_dac_dav: 1 when supply is scheduled, 2 when out-of-schedule flows are
            ' forced, 0 otherwise. It reads the previous step's profile and the group need set in
            ' m_INIT_Pas_En_Cours.
            c_CTAS.Item(jargh).fi_Fcvrl_dac_dav = 0
            ' Usages 1 and 2 restore the base return total each step, so hybrid additions from the
            ' previous step do not pile up.
            If Me.c_usage = 1 Or Me.c_usage = 2 Then
                c_CTAS.Item(jargh).fi_QvaRepSpec = c_CTAS.Item(jargh).ft_QvaRepSpec
            Else
                ' CTA types outside 0 to 3 keep the spec flows they already had.
                Select Case c_CTAS.Item(jargh).fT_TypeCta
                    Case 0, 1
                        '   modifié le 06/08/2015
                        If (c_CTAS.Item(jargh).T_PROFIL_FhsouCTA(CLIMAT.Hslo) * c_CTAS.Item(jargh).T_PROFIL_FwsouCTA(CLIMAT.ISEM)) = 1 Then
                            ' Types 0 and 1 follow the supply profile: occupied specs when it is
                            ' 1, unoccupied specs otherwise.
                            c_CTAS.Item(jargh).fi_QvaSouSpec = c_CTAS.Item(jargh).fi_QvaSouSpec_occ
                            c_CTAS.Item(jargh).fi_QvaRepSpec = c_CTAS.Item(jargh).fi_QvaRepSpec_occ
                            'DAC-DAV
                            c_CTAS.Item(jargh).fi_Fcvrl_dac_dav = 1
                        Else
                            c_CTAS.Item(jargh).fi_QvaSouSpec = c_CTAS.Item(jargh).fi_QvaSouSpec_inoc
                            c_CTAS.Item(jargh).fi_QvaRepSpec = c_CTAS.Item(jargh).fi_QvaRepSpec_inoc
                            'DAC-DAV
                            c_CTAS.Item(jargh).fi_Fcvrl_dac_dav = 0
                        End If
                    ' Type 2 outside the supply schedule depends on Gestion_DAC_DAV, the heating
                    ' and cooling season flags, the previous step's profile and the zone latch.
                    Case 2
                        '   modifié le 06/08/2015
                        If (c_CTAS.Item(jargh).T_PROFIL_FhsouCTA(CLIMAT.Hslo) * c_CTAS.Item(jargh).T_PROFIL_FwsouCTA(CLIMAT.ISEM)) = 1 Then
                            c_CTAS.Item(jargh).fi_QvaSouSpec = c_CTAS.Item(jargh).fi_QvaSouSpec_occ
                            c_CTAS.Item(jargh).fi_QvaRepSpec = c_CTAS.Item(jargh).fi_QvaRepSpec_occ
                            ' A scheduled step clears the zone latch.
                            fI_FlagDAC_DAV = 0
                            'DAC-DAV
                            c_CTAS.Item(jargh).fi_Fcvrl_dac_dav = 1
                        Else
                            '   nouvelle condition appliquée à compter du 31/10/2017
                            If c_CTAS.Item(jargh).Gestion_DAC_DAV = 1 Then
                                ' With Gestion_DAC_DAV 1, occupied flows are forced throughout the
                                ' heating or cooling season; outside both seasons the CTA is off.
                                If CLIMAT.Flag_Saison_chauffe = 1 Or CLIMAT.Flag_Saison_refroidissement = 1 Then
                                    c_CTAS.Item(jargh).fi_QvaSouSpec = c_CTAS.Item(jargh).fi_QvaSouSpec_occ
                                    c_CTAS.Item(jargh).fi_QvaRepSpec = c_CTAS.Item(jargh).fi_QvaRepSpec_occ
                                    'DAC-DAV
                                    c_CTAS.Item(jargh).fi_Fcvrl_dac_dav = 2

                                Else
                                    c_CTAS.Item(jargh).fi_QvaSouSpec = 0
                                    c_CTAS.Item(jargh).fi_QvaRepSpec = 0
                                    'DAC-DAV
                                    c_CTAS.Item(jargh).fi_Fcvrl_dac_dav = 0

                                End If
                            Else
                                ' Without that option, flows are only considered in season;
                                ' outside both seasons the CTA is off.
                                If CLIMAT.Flag_Saison_chauffe = 1 Or CLIMAT.Flag_Saison_refroidissement = 1 Then
                                    ' The first step after a scheduled one falls back to
                                    ' unoccupied flows and clears the latch.
                                    If c_CTAS.Item(jargh).fi_profil_ventil_prev = 1 Then
                                        '   modification du 06/08/2015
                                        c_CTAS.Item(jargh).fi_QvaSouSpec = c_CTAS.Item(jargh).fi_QvaSouSpec_inoc
                                        c_CTAS.Item(jargh).fi_QvaRepSpec = c_CTAS.Item(jargh).fi_QvaRepSpec_inoc

                                        fI_FlagDAC_DAV = 0
                                        'DAC-DAV
                                        c_CTAS.Item(jargh).fi_Fcvrl_dac_dav = 0
                                    Else
                                        ' With no group need and no latch, unoccupied flows apply.
                                        ' Otherwise occupied flows are forced and the latch is
                                        ' set, which keeps them forced on later steps until a
                                        ' scheduled step or a reset clears it.
                                        If c_CTAS.Item(jargh).fi_besoin_groupe_DAC_DAV = 0 And fI_FlagDAC_DAV = 0 Then
                                            '   modification du 06/08/2015
                                            c_CTAS.Item(jargh).fi_QvaSouSpec = c_CTAS.Item(jargh).fi_QvaSouSpec_inoc
                                            c_CTAS.Item(jargh).fi_QvaRepSpec = c_CTAS.Item(jargh).fi_QvaRepSpec_inoc
                                            fI_FlagDAC_DAV = 0
                                            'DAC-DAV
                                            c_CTAS.Item(jargh).fi_Fcvrl_dac_dav = 0
                                        Else
                                            '   modification du 06/08/2015
                                            c_CTAS.Item(jargh).fi_QvaSouSpec = c_CTAS.Item(jargh).fi_QvaSouSpec_occ
                                            c_CTAS.Item(jargh).fi_QvaRepSpec = c_CTAS.Item(jargh).fi_QvaRepSpec_occ
                                            'DAC-DAV

                                            fI_FlagDAC_DAV = 1
                                            ' Mode 2 marks forced flows outside the schedule.
                                            c_CTAS.Item(jargh).fi_Fcvrl_dac_dav = 2
                                        End If

                                    End If
                                Else
                                    ' Out of season the CTA is off.
                                    c_CTAS.Item(jargh).fi_QvaSouSpec = 0
                                    c_CTAS.Item(jargh).fi_QvaRepSpec = 0
                                    'DAC-DAV
                                    c_CTAS.Item(jargh).fi_Fcvrl_dac_dav = 0
                                End If

                            End If
                        End If

                    ' Type 3 uses the minimum specs when scheduled. Outside the schedule it
                    ' mirrors type 2, using minimum-unoccupied or zero flows in place of the
                    ' unoccupied ones.
                    Case 3
                        ' Same schedule test as the other types.
                        If (c_CTAS.Item(jargh).T_PROFIL_FhsouCTA(CLIMAT.Hslo) * c_CTAS.Item(jargh).T_PROFIL_FwsouCTA(CLIMAT.ISEM)) = 1 Then
                            c_CTAS.Item(jargh).fi_QvaSouSpec = c_CTAS.Item(jargh).fi_QvaSouSpec_mini
                            c_CTAS.Item(jargh).fi_QvaRepSpec = c_CTAS.Item(jargh).fi_QvaRepSpec_mini
                            'DAC-DAV
                            c_CTAS.Item(jargh).fi_Fcvrl_dac_dav = 1
                        Else
                            '   nouvelle condition appliquée à compter du 31/10/2017
                            If c_CTAS.Item(jargh).Gestion_DAC_DAV = 1 Then
                                ' With Gestion_DAC_DAV 1 the minimum-unoccupied flows run in
                                ' season; outside both seasons the CTA is off.
                                If CLIMAT.Flag_Saison_chauffe = 1 Or CLIMAT.Flag_Saison_refroidissement = 1 Then
                                    c_CTAS.Item(jargh).fi_QvaSouSpec = c_CTAS.Item(jargh).fi_QvaSouSpec_mini_inoc
                                    c_CTAS.Item(jargh).fi_QvaRepSpec = c_CTAS.Item(jargh).fi_QvaRepSpec_mini_inoc
                                    'DAC-DAV
                                    c_CTAS.Item(jargh).fi_Fcvrl_dac_dav = 2

                                Else
                                    c_CTAS.Item(jargh).fi_QvaSouSpec = 0
                                    c_CTAS.Item(jargh).fi_QvaRepSpec = 0
                                    'DAC-DAV
                                    c_CTAS.Item(jargh).fi_Fcvrl_dac_dav = 0

                                End If
                            Else
                                ' Without that option the season flags are not checked here: after
                                ' a scheduled step the minimum-unoccupied flows apply. Later steps
                                ' run at zero unless there is a group need or the latch is set, in
                                ' which case the minimum flows are forced.
                                If c_CTAS.Item(jargh).fi_profil_ventil_prev = 1 Then
                                    c_CTAS.Item(jargh).fi_QvaSouSpec = c_CTAS.Item(jargh).fi_QvaSouSpec_mini_inoc
                                    c_CTAS.Item(jargh).fi_QvaRepSpec = c_CTAS.Item(jargh).fi_QvaRepSpec_mini_inoc

                                    'DAC-DAV
                                    c_CTAS.Item(jargh).fi_Fcvrl_dac_dav = 0
                                Else
                                    ' This branch reads the latch but never sets it.
                                    If c_CTAS.Item(jargh).fi_besoin_groupe_DAC_DAV = 0 And fI_FlagDAC_DAV = 0 Then
                                        c_CTAS.Item(jargh).fi_QvaSouSpec = 0
                                        c_CTAS.Item(jargh).fi_QvaRepSpec = 0
                                        'DAC-DAV
                                        c_CTAS.Item(jargh).fi_Fcvrl_dac_dav = 0
                                    Else
                                        'DAC-DAV
                                        c_CTAS.Item(jargh).fi_QvaSouSpec = c_CTAS.Item(jargh).fi_QvaSouSpec_mini
                                        ' Minimum flows forced outside the schedule, flagged as
                                        ' mode 2.
                                        c_CTAS.Item(jargh).fi_QvaRepSpec = c_CTAS.Item(jargh).fi_QvaRepSpec_mini
                                        c_CTAS.Item(jargh).fi_Fcvrl_dac_dav = 2
                                    End If
                                End If
                            End If
                        End If
                        '   ajout le 08/12/15

                End Select
            End If
        Next jargh

    End Sub
    '	##ModelId=5A4C12F4003C
    '   Cette procedure permet de calculer la cle de 
    '   ventilation de chaque groupe dans une CTA
    '   lorsque celle-ci réalise une ventilation
    '   en double flux.
    '   Il s'agit du premier élement de recalage
    '   entre les débits différentiés et la
    '   ventilation double flux

    '   remplacement de fi_clecta par c_CTAS.Item(jargh).fi_QvaSouSpec
    'DAC-DAV
    Private Sub m_CTA_CLE_Ventilation()

        ' Sets each linked ventilation's supply and return keys as its own spec divided by the
        ' CTA's active spec, using the same branch that m_Calcule_DEBIT_SPEC_CTA took. Example:
        ' 200 of an active 500 gives a key of 0.4. A zero CTA spec gives a key of 0, which avoids
        ' dividing by zero.
        Dim jgr, jargh, je As Short

        For jargh = 1 To c_CTAS.Count
            For jgr = 1 To c_GROUPES.Count
                For je = 1 To c_GROUPES.Item(jgr).VENTILATIONS.Count
                    ' Only ventilations linked by Id_CTA get keys; keys of other ventilations keep
                    ' their old values.
                    If c_GROUPES.Item(jgr).VENTILATIONS.Item(je).Id_CTA = c_CTAS.Item(jargh).id Then

                        ' Usages 1 and 2 use the single specs whatever the schedule.
                        If c_usage = 1 Or c_usage = 2 Then
                            ' A CTA with zero supply spec gives every linked ventilation a supply
                            ' key of 0.
                            If c_CTAS.Item(jargh).fi_QvaSouSpec = 0 Then
                                c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clesou = 0
                            Else
                                c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clesou = c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fT_QvaSouSpec / c_CTAS.Item(jargh).fi_QvaSouSpec
                            End If

                            '   formule differente en amont pour DAC
                            If c_CTAS.Item(jargh).fi_QvaRepSpec = 0 Then
                                c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clerep = 0
                            Else
                                c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clerep = c_GROUPES.Item(jgr).VENTILATIONS.Item(je).ft_QvaRepSpec / c_CTAS.Item(jargh).fi_QvaRepSpec
                            End If
                        Else
                            ' Other usages pick the occupied, unoccupied or minimum ventilation
                            ' specs that match the CTA type and the schedule.
                            Select Case c_CTAS.Item(jargh).fT_TypeCta
                                Case 0, 1

                                    '   Modifié le 30/06/2011
                                    '   précédente erreur car manque c_CTAS.Item(jargh).T_PROFIL_FwsouCTA(CLIMAT.ISEM)
                                    '   modifié le 06/08/2015

                                    If (c_CTAS.Item(jargh).T_PROFIL_FhsouCTA(CLIMAT.Hslo) * c_CTAS.Item(jargh).T_PROFIL_FwsouCTA(CLIMAT.ISEM)) = 1 Then

                                        '   modifié le 06/08/2015
                                        If c_CTAS.Item(jargh).fi_QvaSouSpec = 0 Then
                                            c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clesou = 0
                                        Else
                                            ' Occupied ventilation specs divided by the active
                                            ' occupied total.
                                            c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clesou = c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fT_QvaSouSpec_Occ / c_CTAS.Item(jargh).fi_QvaSouSpec
                                        End If
                                        '   formule differente en amont pour DAC
                                        If c_CTAS.Item(jargh).fi_QvaRepSpec = 0 Then
                                            c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clerep = 0
                                        Else
                                            c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clerep = c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fT_QvaRepSpec_Occ / c_CTAS.Item(jargh).fi_QvaRepSpec
                                        End If
                                    Else
                                        If c_CTAS.Item(jargh).fi_QvaSouSpec = 0 Then
                                            c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clesou = 0
                                        Else
                                            '   modifié le 06/08/2015
                                            c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clesou = c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fT_QvaSouSpec_Inoc / c_CTAS.Item(jargh).fi_QvaSouSpec
                                        End If

                                        If c_CTAS.Item(jargh).fi_QvaRepSpec = 0 Then
                                            c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clerep = 0
                                        Else
                                            '   modifié le 06/08/2015
                                            c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clerep = c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fT_QvaRepSpec_Inoc / c_CTAS.Item(jargh).fi_QvaRepSpec
                                        End If
                                    End If

                                ' Type 2 when scheduled uses the occupied specs.
                                Case 2
                                    '   Modifié le 06/08/2015
                                    If (c_CTAS.Item(jargh).T_PROFIL_FhsouCTA(CLIMAT.Hslo) * c_CTAS.Item(jargh).T_PROFIL_FwsouCTA(CLIMAT.ISEM)) = 1 Then

                                        '   modifié le 06/08/2015
                                        If c_CTAS.Item(jargh).fi_QvaSouSpec = 0 Then
                                            c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clesou = 0
                                        Else
                                            c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clesou = c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fT_QvaSouSpec_Occ / c_CTAS.Item(jargh).fi_QvaSouSpec
                                        End If
                                        '   formule differente en amont pour DAC
                                        If c_CTAS.Item(jargh).fi_QvaRepSpec = 0 Then
                                            c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clerep = 0
                                        Else
                                            c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clerep = c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fT_QvaRepSpec_Occ / c_CTAS.Item(jargh).fi_QvaRepSpec
                                        End If

                                    Else

                                        ' Outside the schedule, the branch is told apart by
                                        ' comparing the active supply with the unoccupied total.
                                        ' Equal values use the unoccupied keys; otherwise the
                                        ' occupied keys apply, which covers forced mode. When the
                                        ' active supply is zero, every key is 0.
                                        If c_CTAS.Item(jargh).fi_QvaSouSpec = c_CTAS.Item(jargh).fi_QvaSouSpec_inoc Then
                                            '   modifié le 06/08/2015
                                            If c_CTAS.Item(jargh).fi_QvaSouSpec = 0 Then
                                                c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clesou = 0
                                            Else
                                                c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clesou = c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fT_QvaSouSpec_Inoc / c_CTAS.Item(jargh).fi_QvaSouSpec
                                            End If
                                            If c_CTAS.Item(jargh).fi_QvaRepSpec = 0 Then
                                                c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clerep = 0
                                            Else
                                                c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clerep = c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fT_QvaRepSpec_Inoc / c_CTAS.Item(jargh).fi_QvaRepSpec
                                            End If
                                        Else
                                            If c_CTAS.Item(jargh).fi_QvaSouSpec = 0 Then
                                                c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clesou = 0
                                            Else
                                                '   modifié le 06/08/2015
                                                c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clesou = c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fT_QvaSouSpec_Occ / c_CTAS.Item(jargh).fi_QvaSouSpec
                                            End If
                                            If c_CTAS.Item(jargh).fi_QvaRepSpec = 0 Then
                                                c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clerep = 0
                                            Else
                                                '   modifié le 06/08/2015
                                                c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clerep = c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fT_QvaRepSpec_Occ / c_CTAS.Item(jargh).fi_QvaRepSpec
                                            End If
                                        End If

                                        '   Modif que maternelle 11/02/2013

                                    End If
                                ' Type 3 uses the minimum specs when scheduled and the
                                ' minimum-unoccupied specs otherwise.
                                Case 3
                                    If (c_CTAS.Item(jargh).T_PROFIL_FhsouCTA(CLIMAT.Hslo) * c_CTAS.Item(jargh).T_PROFIL_FwsouCTA(CLIMAT.ISEM)) = 1 Then

                                        '   modifié le 06/08/2015
                                        If c_CTAS.Item(jargh).fi_QvaSouSpec = 0 Then
                                            c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clesou = 0
                                        Else
                                            ' Keys are shares of the active minimum total.
                                            c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clesou = c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fT_QvasouSpec_mini / c_CTAS.Item(jargh).fi_QvaSouSpec
                                        End If
                                        '   formule differente en amont pour DAC
                                        If c_CTAS.Item(jargh).fi_QvaRepSpec = 0 Then
                                            c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clerep = 0
                                        Else
                                            '   modifié le 06/08/2015
                                            c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clerep = c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fT_QvaRepSpec_mini / c_CTAS.Item(jargh).fi_QvaRepSpec
                                        End If
                                    Else
                                        '   modifié le 06/08/2015
                                        If c_CTAS.Item(jargh).fi_QvaSouSpec = 0 Then
                                            c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clesou = 0
                                        Else
                                            c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clesou = c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fT_QvasouSpec_mini_inoc / c_CTAS.Item(jargh).fi_QvaSouSpec
                                        End If
                                        If c_CTAS.Item(jargh).fi_QvaRepSpec = 0 Then
                                            c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clerep = 0
                                        Else
                                            '   modifié le 06/08/2015
                                            c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fI_clerep = c_GROUPES.Item(jgr).VENTILATIONS.Item(je).fT_QvaRepSpec_mini_inoc / c_CTAS.Item(jargh).fi_QvaRepSpec
                                        End If
                                    End If
                            End Select

                        End If

                    End If
                Next je
            Next jgr
        Next jargh

    End Sub
    '   procedure publique
    '##ModelId=5A4C083E036B
    Public Sub m_INIT_Emetteur()
        '###################################################################
        Dim jgr, je As Short
        ' Initialises each group's emitters with ft_H. It picks as reference the entry group
        ' (TypeGroupe 1) with the largest positive AGr, and reports entry groups that lack a
        ' heating emitter. Extraction groups (TypeGroupe 2) then inherit from the reference any
        ' heating or cooling emitters they lack.
        Dim treschaud_collect As Double
        Dim ir_choix As Short
        '   projet_DPE
        For jgr = 1 To c_GROUPES.Count
            ' ft_H comes from m_COMPILATION_Debits_moyens_Annuel_Groupe; before that runs it is 0.
            c_GROUPES.Item(jgr).m_INIT_Emetteur(ft_H)
        Next
        '   Recuperer le multiplicateur le plus élevé
        For jgr = 1 To c_GROUPES.Count
            If c_GROUPES.Item(jgr).TypeGroupe = 1 Then
                ' treschaud_collect starts at 0, so a reference exists only if an entry group has
                ' AGr above 0; ir_choix stays 0 otherwise and the extraction branch is skipped.
                If c_GROUPES.Item(jgr).AGr > treschaud_collect Then
                    treschaud_collect = c_GROUPES.Item(jgr).AGr
                    ir_choix = jgr
                End If
            End If
        Next
        '   Modifie le reseau chauffage si la zone possede un reseau de ventillation 
        For jgr = 1 To c_GROUPES.Count
            If c_GROUPES.Item(jgr).TypeGroupe = 1 Then
                If Not c_GROUPES.Item(jgr).fT_Flag_Emetteur_chaud Then
                    ' The message is appended to CST.MsgERR; processing continues.
                    CST.MsgERR = CST.MsgERR & "01- Erreur - GROUPE Les locaux d'entrée d'air doivent être toujours équipés d'un système de chauffage" & vbCrLf
                End If
            ElseIf c_GROUPES.Item(jgr).TypeGroupe = 2 And ir_choix > 0 Then


                ' Extraction groups without a cooling emitter take the reference group's
                ' Ind_CE1_CE2.
                If Not (c_GROUPES.Item(jgr).fT_Flag_Emetteur_froid) Then

                    c_GROUPES.Item(jgr).Ind_CE1_CE2 = c_GROUPES.Item(ir_choix).Ind_CE1_CE2

                End If


                ' Cooling is inherited only if the reference group has it. Existing emitters lose
                ' their cooling ratio, the cooling flag is set, and a copy of every reference
                ' emitter is appended with its heating side neutralised.
                If Not (c_GROUPES.Item(jgr).fT_Flag_Emetteur_froid) And c_GROUPES.Item(ir_choix).fT_Flag_Emetteur_froid Then
                    With c_GROUPES.Item(jgr)
                        For je = 1 To .EMISSIONS.Count
                            With .EMISSIONS.Item(je)
                                .ratio_emission_fr = 0
                            End With
                        Next je
                        .fT_Flag_Emetteur_froid = True
                        For je = 1 To c_GROUPES.Item(ir_choix).EMISSIONS.Count
                            ' CopyEmetteur gives the copy its own new network object, so zeroing
                            ' the generation id below does not change the reference group's
                            ' network.
                            .EMISSIONS.Add(New VELLATRO_EMISSION)
                            'DAC-DAV
                            CopyEmetteur(.EMISSIONS.Item(.EMISSIONS.Count), c_GROUPES.Item(ir_choix).EMISSIONS.Item(je))
                            With .EMISSIONS.Item(.EMISSIONS.Count)
                                ' With heating id, heating temperature differences, heating ratio
                                ' and heating emitter type zeroed, the copy serves cooling only.
                                .RESEAU.Id_Generation_ch = 0
                                .fT_Dtvsch = 0
                                .Dtvtch = 0
                                '   Projet_DPE
                                .ratio_emission_ch = 0
                                .Type_emetteur_ch = 0
                            End With
                        Next je
                        '   ajout du 21/04/2010
                    End With
                End If

                ' Heating is always inherited when missing, without checking the reference.
                ' Existing emitters lose their heating ratio, and copies are appended with their
                ' cooling side neutralised.
                If Not (c_GROUPES.Item(jgr).fT_Flag_Emetteur_chaud) Then


                    With c_GROUPES.Item(jgr)
                        For je = 1 To .EMISSIONS.Count
                            With .EMISSIONS.Item(je)
                                .ratio_emission_ch = 0
                            End With

                        Next je
                        .fT_Flag_Emetteur_chaud = True

                        For je = 1 To c_GROUPES.Item(ir_choix).EMISSIONS.Count

                            .EMISSIONS.Add(New VELLATRO_EMISSION)
                            'DAC-DAV
                            CopyEmetteur(.EMISSIONS.Item(.EMISSIONS.Count), c_GROUPES.Item(ir_choix).EMISSIONS.Item(je))
                            With .EMISSIONS.Item(.EMISSIONS.Count)
                                '   modif 14/04/2010
                                '   Projet_DPE
                                .RESEAU.Id_Generation_fr = 0
                                ' With cooling id, cooling temperature differences, cooling ratio
                                ' and cooling emitter type zeroed, the copy serves heating only.
                                .fT_Dtvsfr = 0
                                .fT_Dtvtfr = 0
                                .ratio_emission_fr = 0
                                .Type_emetteur_fr = 0
                            End With
                        Next je

                    End With
                End If
            End If
        Next jgr

    End Sub
    '   procedure_privee

    '	##ModelId=5A4C118A00FA
    Private Sub CopyEmetteur(ByRef clone As VELLATRO_EMISSION, ByRef mere As VELLATRO_EMISSION)

        ' Copies the listed emitter fields from mere into clone and gives clone a new network
        ' built by CopyReseau. Both network loss flags are set to 1, so copied emitters are marked
        ' without losses.
        With clone
            .name = mere.name
            .Type_emetteur_ch = mere.Type_emetteur_ch
            .Type_emetteur_fr = mere.Type_emetteur_fr
            .TypeRegulation_fr = mere.TypeRegulation_fr
            .ratio_emission_ch = mere.ratio_emission_ch
            .ratio_emission_fr = mere.ratio_emission_fr
            .Dtvsch = mere.Dtvsch
            .Dtvtch = mere.Dtvtch
            .Dtvsfr = mere.Dtvsfr
            .Dtvtfr = mere.Dtvtfr
            .classe_variation_spatiale_ch = mere.classe_variation_spatiale_ch
            .classe_variation_spatiale_fr = mere.classe_variation_spatiale_fr
            .hauteur_locaux = mere.hauteur_locaux
            .variation_temporelle_ch = mere.variation_temporelle_ch
            .variation_temporelle_fr = mere.variation_temporelle_fr
            .Xb = mere.Xb
            .Type_Gest_Ventilateur = mere.Type_Gest_Ventilateur
            .ventilateur_PUIS = mere.ventilateur_PUIS
            .id_DAV = mere.id_DAV
            ' A new network object, so later edits to the clone's network do not reach the source
            ' emitter.
            .RESEAU = CopyReseau(mere.RESEAU)
            .fT_cle_bat = mere.fT_cle_bat
            ' Set after the copy so they override the source values.
            .RESEAU.Sans_Pertes_ch = 1
            .RESEAU.Sans_Pertes_fr = 1
        End With

    End Sub

    '	##ModelId=5A4C133903DC
    Private Function CopyReseau(ByRef mere As VELLATRO_RESEAU_EAU_EMETTEUR) As VELLATRO_RESEAU_EAU_EMETTEUR
        ' Returns a new network with the listed fields copied from mere; fields not in the list
        ' keep the new object's defaults.
        CopyReseau = New VELLATRO_RESEAU_EAU_EMETTEUR
        With CopyReseau
            .Circulateur_presence_ch = mere.Circulateur_presence_ch
            .Circulateur_presence_fr = mere.Circulateur_presence_fr
            .circulateur_puissance_ch = mere.circulateur_puissance_ch
            .circulateur_puissance_fr = mere.circulateur_puissance_fr
            .Circulateur_vitesse_ch = mere.Circulateur_vitesse_ch
            .Circulateur_vitesse_fr = mere.Circulateur_vitesse_fr
            .ClasseIsolant_ext_ch = mere.ClasseIsolant_ext_ch
            .ClasseIsolant_ext_fr = mere.ClasseIsolant_ext_fr
            .fI_Agdis_ch = mere.fI_Agdis_ch
            .fI_Agdis_fr = mere.fI_Agdis_fr
            .fI_Ares_ch = mere.fI_Ares_ch
            .fI_Ares_fr = mere.fI_Ares_fr

            .fI_Cir_Caux_ch = mere.fI_Cir_Caux_ch
            .fI_Cir_Caux_fr = mere.fI_Cir_Caux_fr
            .fi_generation_ch = mere.fi_generation_ch
            .fi_generation_fr = mere.fi_generation_fr
            .fI_nbgdis_ch = mere.fI_nbgdis_ch
            .fI_nbgdis_fr = mere.fI_nbgdis_fr
            .fI_P15 = mere.fI_P15
            .fI_P50 = mere.fI_P50

            .fI_Pcirc_ch = mere.fI_Pcirc_ch
            .fI_Pcirc_fr = mere.fI_Pcirc_fr
            .fI_Pdis_perdu_ch = mere.fI_Pdis_perdu_ch
            .fI_Pdis_perdu_fr = mere.fI_Pdis_perdu_fr
            .fI_Pdis_recuperable_ch = mere.fI_Pdis_recuperable_ch
            .fI_Pdis_recuperable_fr = mere.fI_Pdis_recuperable_fr
            .fi_Qvnom_ch = mere.fi_Qvnom_ch
            .fi_Qvnom_fr = mere.fi_Qvnom_fr
            .fi_TetaD_ch = mere.fi_TetaD_ch
            .fi_TetaR_ch = mere.fi_TetaR_ch

            .fi_UL_ext_ch = mere.fi_UL_ext_ch
            .fi_UL_ext_fr = mere.fi_UL_ext_fr
            .fi_UL_int_ch = mere.fi_UL_int_ch
            .fi_UL_int_fr = mere.fi_UL_int_fr
            .ft_Num_BAT = mere.ft_Num_BAT
            .Gestion_Dis_ch = mere.Gestion_Dis_ch
            .Grand_volume = mere.Grand_volume
            .Id_Generation_ch = mere.Id_Generation_ch
            .Id_Generation_fr = mere.Id_Generation_fr
            .Ind_VC_HVC = mere.Ind_VC_HVC
            .Lvc_ch = mere.Lvc_ch
            .Lvc_fr = mere.Lvc_fr
            ' The name gets a "_copy" suffix to tell it apart from the source network.
            .name = mere.name & "_copy"
            .NBN = mere.NBN
            .Sans_Pertes_ch = mere.Sans_Pertes_ch
            .Sans_Pertes_fr = mere.Sans_Pertes_fr
            .Temp_distribution_ch = mere.Temp_distribution_ch
            .Temp_distribution_fr = mere.Temp_distribution_fr
            .Type_reseau_distribution_ch = mere.Type_reseau_distribution_ch
            .Type_reseau_distribution_fr = mere.Type_reseau_distribution_fr

        End With

    End Function
    '   procedure privee
    'DAC-DAV
    Private Sub m_DAV_DEBITS_REELS()
        ' For each type 3 CTA, works out the real supply mass each linked group needs from the
        ' demand of its emitters tied to that DAV. Heating demand takes the group's maximum
        ' supply. Cooling demand takes the current supply plus the extra mass for the sensible
        ' load. Otherwise the current supply is kept. The method sets the emitters' recirculation
        ' and the CTA's supply and return specs.
        Dim jctav, je, jgrv, jt As Short
        Dim fi_Qvaj, fi_QmaCTa, fi_QmaGrCTAs, fi_Qprendssousurplusj, fi_Qrecssouholdj, fi_Qmaj, ro_ext1 As Double
        Dim fi_nbv As Short

        '   Calcule des debits reels et du besoin par CTA(V)
        'DAC-DAV
        For jctav = 1 To Me.CTAS.Count
            '   init du debit total de source du DAV
            'DAC-DAV
            fi_QmaCTa = 0
            '   modifié le 26/10/2015
            If Me.CTAS.Item(jctav).fT_TypeCta = 3 Then
                '   modifié le 26/10/2015
                '   Calcul Ro soufflage de la Cta
                ro_ext1 = CST.Patm / CST.Rv / (CST.DeltaG + CTAS.Item(jctav).fI_Wasou) / (CTAS.Item(jctav).fI_Tasou + 273.15)
                ' ro_ext1 is computed from the CTA supply temperature and humidity, and is used to
                ' turn volume into mass and back.
                For jgrv = 1 To c_GROUPES.Count
                    '   initialise les variables du calcul   
                    fi_Qvaj = 0
                    fi_QmaGrCTAs = 0
                    fi_Qprendssousurplusj = 0
                    fi_Qmaj = 0
                    fi_Qrecssouholdj = 0
                    '   modifié le 26/10/2015
                    fi_nbv = 0
                    ' Only emissions whose id_DAV matches this CTA count; fi_nbv counts them for
                    ' the split below.
                    For je = 1 To c_GROUPES.Item(jgrv).EMISSIONS.Count
                        If c_GROUPES.Item(jgrv).EMISSIONS.Item(je).id_DAV = CTAS.Item(jctav).id Then
                            c_GROUPES.Item(jgrv).EMISSIONS.Item(je).fI_QmarecircBatt = 0
                            fi_nbv = fi_nbv + 1
                            ' Heating demand: the group's maximum supply volume × fI_clesou ×
                            ' density / 3600 for each ventilation linked to this CTA.
                            If c_GROUPES.Item(jgrv).EMISSIONS.Item(je).fI_PsensCHAreq > 0 Then
                                '   modifié le 26/10/2015
                                For jt = 1 To c_GROUPES.Item(jgrv).VENTILATIONS.Count
                                    '   modifié le 26/10/2015
                                    If c_GROUPES.Item(jgrv).VENTILATIONS.Item(jt).Id_CTA = CTAS.Item(jctav).id Then
                                        ' Example: maximum supply 3600 m3/h, key 0.5 and density
                                        ' 1.2 give 0.6 per second.
                                        fi_Qvaj = fi_Qvaj + c_GROUPES.Item(jgrv).fi_QvaSouffle_maxi * c_GROUPES.Item(jgrv).VENTILATIONS.Item(jt).fI_clesou * ro_ext1 / 3600
                                    End If
                                Next jt
                            Else
                                ' Cooling demand without heating: the current supply mass share
                                ' plus an extra mass from the sensible cooling demand.
                                If c_GROUPES.Item(jgrv).EMISSIONS.Item(je).fI_PsensREFreq > 0 Then
                                    For jt = 1 To c_GROUPES.Item(jgrv).VENTILATIONS.Count
                                        If c_GROUPES.Item(jgrv).VENTILATIONS.Item(jt).Id_CTA = CTAS.Item(jctav).id Then
                                            fi_QmaGrCTAs = fi_QmaGrCTAs + c_GROUPES.Item(jgrv).fI_QmaSou * c_GROUPES.Item(jgrv).VENTILATIONS.Item(jt).fI_clesou
                                        End If
                                    Next jt
                                    ' The extra mass is fI_PsensREFreq divided by CST.CpAir, times
                                    ' (group Ti − CTA supply temperature), over 3600; it grows
                                    ' with that temperature difference.
                                    fi_Qrecssouholdj = c_GROUPES.Item(jgrv).EMISSIONS.Item(je).fI_PsensREFreq / CST.CpAir * (c_GROUPES.Item(jgrv).fI_Ti - CTAS.Item(jctav).fI_Tasou) / 3600
                                    fi_QmaGrCTAs = fi_QmaGrCTAs + fi_Qrecssouholdj
                                Else
                                    For jt = 1 To c_GROUPES.Item(jgrv).VENTILATIONS.Count
                                        If c_GROUPES.Item(jgrv).VENTILATIONS.Item(jt).Id_CTA = CTAS.Item(jctav).id Then
                                            ' No demand: the group keeps its current supply mass
                                            ' share.
                                            fi_Qprendssousurplusj = fi_Qprendssousurplusj + c_GROUPES.Item(jgrv).fI_QmaSou * c_GROUPES.Item(jgrv).VENTILATIONS.Item(jt).fI_clesou
                                        End If
                                    Next jt
                                End If
                            End If
                        End If

                    Next je
                    ' Group requirement for this CTA, the sum of the three parts.
                    fi_Qmaj = fi_QmaGrCTAs + fi_Qvaj + fi_Qprendssousurplusj
                    For je = 1 To c_GROUPES.Item(jgrv).EMISSIONS.Count
                        If c_GROUPES.Item(jgrv).EMISSIONS.Item(je).id_DAV = CTAS.Item(jctav).id Then
                            ' The gap between the requirement and the group's current supply is
                            ' split evenly over the matching emissions: need 0.5, supply 0.3 and 2
                            ' emitters give 0.1 each. With no matching emission this loop does
                            ' nothing, so fi_nbv is never 0 here.
                            c_GROUPES.Item(jgrv).EMISSIONS.Item(je).fI_QmarecircBatt = (fi_Qmaj - c_GROUPES.Item(jgrv).fI_QmaSou) / fi_nbv
                        End If
                    Next je
                    ' Totals over all groups for this CTA.
                    fi_QmaCTa = fi_QmaCTa + fi_Qmaj
                Next jgrv
                '   modifié le 17/08/2015

                Me.CTAS.Item(jctav).fi_QvaSouSpec = fi_QmaCTa * 3600 / ro_ext1

                ' Return spec is set equal to the new supply spec; m_DAV_Calcul_Mode2 runs
                ' afterwards in m_Calcule_Besoin_De_la_Zone.
                Me.CTAS.Item(jctav).fi_QvaRepSpec = Me.CTAS.Item(jctav).fi_QvaSouSpec

            End If
        Next jctav
    End Sub

    '	##ModelId=5A4C141A0032
    Private Sub m_ventilation_fenetre()
        Dim jgr As Short

        For jgr = 1 To c_GROUPES.Count
            ' Each group computes its window flows, which m_Calcul_Hv reads per ventilation.
            c_GROUPES.Item(jgr).m_Calcul_debit_fenetre()
        Next
        '   ajout le 30/12/2017
    End Sub
    '	##ModelId=5A4C1A2F008C
    Private Sub m_ventilation_naturelle()


        ' Rebuilds the duct flows of each group and of the zone from scratch. Type 7 ventilations
        ' always run as ducts. Type 8 hybrids run as ducts only outside the fixed mid-day and
        ' evening windows and when m_Gestion_Ventilation_Hybride allows it; otherwise their hybrid
        ' return spec is added to their CTA.
        Dim jgr, je, jty As Short
        Dim ventil_cond As Boolean
        ' Zone, group and ventilation totals are zeroed first, so a step never carries duct flows
        ' over from the previous one.
        fI_QmCondalg = 0
        fI_QvcondExt = 0
        fI_QvcondEnt = 0
        For jgr = 1 To c_GROUPES.Count
            With c_GROUPES.Item(jgr)
                .fI_QmCondalg = 0
                .fI_Qvcondalg = 0
                .fI_QvcondExt = 0
                .fI_QvcondEnt = 0
                For je = 1 To .VENTILATIONS.Count
                    '   condition du 09/09/2017
                    .VENTILATIONS.Item(je).fI_QmCondalg = 0
                    .VENTILATIONS.Item(je).fI_Qvcondalg = 0
                    .VENTILATIONS.Item(je).fI_QvcondEnt = 0
                    .VENTILATIONS.Item(je).fI_QvcondExt = 0
                    ' Only types 7 and 8 take part; other types keep zero duct flow.
                    Select Case .VENTILATIONS.Item(je).Type_ventilation
                        Case 7
                            ' Calcul du debit de renouvellement par conduit de ventil en l/s
                            'DAC-DAV
                            .VENTILATIONS.Item(je).m_Débit_conduit_Qmcondalg()
                            ' Each type 7 flow is added to its group and to the zone; the zone
                            ' mass total enters f.
                            .fI_QmCondalg = .fI_QmCondalg + .VENTILATIONS.Item(je).fI_QmCondalg
                            '   ajout pour VMR
                            .fI_Qvcondalg = .fI_Qvcondalg + .VENTILATIONS.Item(je).fI_Qvcondalg

                            '   debit masique d'air repris uniquement dans une seule cta
                            '   Modifié le 26/08/2015

                            fI_QmCondalg = fI_QmCondalg + .VENTILATIONS.Item(je).fI_QmCondalg
                            '   modifié le 16/06/2015
                            .fI_QvcondExt = .fI_QvcondExt + .VENTILATIONS.Item(je).fI_QvcondExt
                            ' Outside and entry volume totals are tracked both per group and per
                            ' zone.
                            fI_QvcondExt = fI_QvcondExt + .VENTILATIONS.Item(je).fI_QvcondExt
                            .fI_QvcondEnt = .fI_QvcondEnt + .VENTILATIONS.Item(je).fI_QvcondEnt
                            fI_QvcondEnt = fI_QvcondEnt + .VENTILATIONS.Item(je).fI_QvcondEnt

                        Case 8
                            '   vérifier condition ventilation hybride
                            '   Modifié le 31/10/2017
                            ventil_cond = False
                            '   modifié le 16/09/2017
                            If .VENTILATIONS.Item(je).QvRep_base = .VENTILATIONS.Item(je).QvRep_pointe Then
                                ' A hybrid whose base and peak return specs are equal is never
                                ' held in mechanical mode by the time windows.
                                ventil_cond = False
                            Else
                                ' Usage 1 windows are hours 11–12 and 18–19; other usages use
                                ' 11–13 and 18–20, bounds included.
                                If c_usage = 1 Then
                                    If (CLIMAT.Hjlo >= 11) And (CLIMAT.Hjlo <= 12) Then
                                        ventil_cond = True
                                    End If
                                    If CLIMAT.Hjlo >= 18 And CLIMAT.Hjlo <= 19 Then
                                        ventil_cond = True
                                    End If
                                Else
                                    ' Example: Hjlo 13 falls in the window for usage 3 but not for
                                    ' usage 1.
                                    If CLIMAT.Hjlo >= 11 And CLIMAT.Hjlo <= 13 Then
                                        ventil_cond = True
                                    End If
                                    If CLIMAT.Hjlo >= 18 And CLIMAT.Hjlo <= 20 Then
                                        ventil_cond = True
                                    End If
                                End If

                            End If
                            ' Outside the windows the hybrid may run as a duct, if
                            ' m_Gestion_Ventilation_Hybride returns True.
                            If Not (ventil_cond) Then
                                ' The decision is left to the ventilation's own
                                ' m_Gestion_Ventilation_Hybride.
                                If .VENTILATIONS.Item(je).m_Gestion_Ventilation_Hybride() Then
                                    .VENTILATIONS.Item(je).m_Débit_conduit_Qmcondalg()
                                    .fI_QmCondalg = .fI_QmCondalg + .VENTILATIONS.Item(je).fI_QmCondalg
                                    .fI_Qvcondalg = .fI_Qvcondalg + .VENTILATIONS.Item(je).fI_Qvcondalg
                                    '   debit masique d'air repris uniquement dans une seule cta
                                    '   Modifié le 26/08/2015

                                    fI_QmCondalg = fI_QmCondalg + .VENTILATIONS.Item(je).fI_QmCondalg

                                    .fI_QvcondExt = .fI_QvcondExt + .VENTILATIONS.Item(je).fI_QvcondExt
                                    fI_QvcondExt = fI_QvcondExt + .VENTILATIONS.Item(je).fI_QvcondExt
                                    .fI_QvcondEnt = .fI_QvcondEnt + .VENTILATIONS.Item(je).fI_QvcondEnt
                                    fI_QvcondEnt = fI_QvcondEnt + .VENTILATIONS.Item(je).fI_QvcondEnt

                                    ' In duct mode the hybrid has no mechanical return spec.
                                    .VENTILATIONS.Item(je).ft_QvaRepSpec = 0

                                Else
                                    ' In mechanical mode the hybrid return spec is added onto the
                                    ' CTA's active return spec, after m_Calcule_DEBIT_SPEC_CTA and
                                    ' before the keys, so the keys include it.
                                    .VENTILATIONS.Item(je).ft_QvaRepSpec = .VENTILATIONS.Item(je).fT_QvaRepSpecHybride
                                    '   modifié le  31/08/2017
                                    For jty = 1 To Me.c_CTAS.Count
                                        If c_GROUPES.Item(jgr).VENTILATIONS.Item(je).Id_CTA = Me.c_CTAS.Item(jty).id Then
                                            ' Only the CTA whose id matches the ventilation's
                                            ' Id_CTA is raised.
                                            Me.c_CTAS.Item(jty).fi_QvaRepSpec = Me.c_CTAS.Item(jty).fi_QvaRepSpec + .VENTILATIONS.Item(je).ft_QvaRepSpec
                                        End If
                                    Next jty
                                End If
                            Else
                                ' Inside the time windows the hybrid always runs in mechanical
                                ' mode and adds its return spec to its CTA.
                                .VENTILATIONS.Item(je).ft_QvaRepSpec = .VENTILATIONS.Item(je).fT_QvaRepSpecHybride
                                '   modifié le  31/08/2017

                                For jty = 1 To Me.c_CTAS.Count
                                    If c_GROUPES.Item(jgr).VENTILATIONS.Item(je).Id_CTA = Me.c_CTAS.Item(jty).id Then
                                        Me.c_CTAS.Item(jty).fi_QvaRepSpec = Me.c_CTAS.Item(jty).fi_QvaRepSpec + .VENTILATIONS.Item(je).ft_QvaRepSpec
                                    End If
                                Next jty
                            End If
                    End Select
                Next je
            End With
        Next jgr


    End Sub

    '##ModelId=5A4C1A460230
    Friend Sub Clear()
        ' Resets the zone's working state to defaults while keeping inputs and collections.
        ' Scalars are zeroed, and the tables are reallocated at their fixed sizes. The mean
        ' conditions go back to 18 and 0.01, the pressure coefficients are cleared, and every
        ' group, ECS network and CTA is cleared in turn.
        fT_Ratio_reduction_ecs = 0
        ft_Az = 0
        ft_NumeroZone = 0
        fT_cle_bat = 0

        fT_AZe = 0
        fT_p_Az = 0
        fT_Q4pa = 0
        fT_hbat = 0

        fT_It = 0
        fT_ihtt = 0
        '   pour pas en cours
        fI_FlagRelance_ch = 0
        fI_FlagRelance_fr = 0
        fI_Tcc = 0

        fI_FlagDAC_DAV = 0
        '   pour 1er passage
        fT_volume = 0
        fT_Profil_Eclairage = 0
        fT_Profil_ventilation = 0

        fT_CONSIGNES_Tcc_reduit = 0
        fT_CONSIGNES_Tcf_reduit = 0

        fT_APPORTS_AppSensUnit = 0
        fT_APPORTS_ApplatUnit = 0
        fT_APPORTS_RatioConv = 0
        fT_ECS_a = 0

        fT_Relance_Lundi_ch = 0
        fT_Relance_Semaine_ch = 0
        fT_Relance_Lundi_fr = 0
        fT_Relance_Semaine_fr = 0


        '   init bilans
        fI_Timoyenne = 0
        fI_Wimoyenne = 0
        fI_pib = 0

        fI_SmeaTot = 0
        fI_Timoy_Gr_entree = 0
        fI_Wimoy_Gr_entree = 0
        fI_Timoy_Gr_intermediaire = 0
        fI_Wimoy_Gr_intermediaire = 0
        fI_Timoy_Gr_extraction = 0
        fI_Wimoy_Gr_extraction = 0
        '   pour bilan ECS
        '   moyenne quotidienne
        fi_Qw = 0
        fi_CECS = 0
        fi_Qw_rec = 0
        'pour CTA2
        fI_QmaTsouffle = 0
        fI_QmaTrepris = 0

        'pour définir VRC
        fI_Qmententr = 0
        fI_Qmentextr = 0
        fI_Qmdefentr = 0
        fI_Qmdefextr = 0
        fI_QmCondalg = 0
        fI_QvcondExt = 0
        fI_QvcondEnt = 0
        'pour calcul du débit hygienique
        fI_Iocc = 0
        'pour calcul du débit hygienique réduit

        Hbi = 0
        Htt = 0
        Ro_i = 0
        Ro_e = 0

        fI_Nb_occ_an = 0
        fI_Nb_inocc_an = 0
        ' ReDim without Preserve gives new zeroed arrays of the same sizes as the constructor;
        ' profiles must then be rebuilt by m_AFFECTATION_PROFILS.
        ReDim fI_Pe(2, 3)
        ReDim fI_Q4pait(2, 3)
        ReDim fI_Smea(2, 3)

        ReDim fT_OCCUPATION_Fhocc(168)
        ReDim fT_OCCUPATION_Fwocc(53)
        ReDim fT_CONSIGNES_Tcc_semaine(168)
        ReDim fT_CONSIGNES_Tcf_semaine(168)
        ReDim fT_APPORTS_Fhappsens(168)
        ReDim fT_APPORTS_Fwappsens(53)
        ReDim fT_APPORTS_Fhapplat(168)
        ReDim fT_APPORTS_Fwapplat(53)
        ReDim fT_ECS_ah(168)
        ReDim fT_ECLAIRAGE_FhEcl(168)
        ReDim fT_ECLAIRAGE_FwEcl(53)
        '   init bilans
        fI_Timoyenne = 18
        ' The same starting means as the constructor, replacing the zeros set above.
        fI_Wimoyenne = 0.01

        ' Clearing all nine cp cells means m_Init_Pression_Exterieure_Equivalente must run again
        ' before pressures are computed.
        cp(1, 1) = 0
        cp(1, 2) = 0
        cp(1, 3) = 0
        cp(2, 1) = 0
        cp(2, 2) = 0
        cp(2, 3) = 0
        cp(3, 1) = 0
        cp(3, 2) = 0
        cp(3, 3) = 0
        ch(1) = 0
        ch(2) = 0

        Dim j As Short
        ' Children clear their own state.
        For j = 1 To c_GROUPES.Count
            c_GROUPES.Item(j).Clear()
        Next j
        '   calcule de ECS
        '   moyenne quotidienne
        For j = 1 To c_RESEAUX_ECS.Count
            c_RESEAUX_ECS.Item(j).Clear()
        Next j
        For j = 1 To c_CTAS.Count
            c_CTAS.Item(j).Clear()
        Next j
    End Sub

    '   Calcul des AtBat

    '   ##ModelId=5A51BB8A02D9
    Public Sub m_AtBat()
        ' Sums each group's At and ATbat after giving it the zone usage. It then subtracts, for
        ' every ventilation with systeme_ventilation 1, the group ATbat weighted by the
        ' ventilation area over ft_Az. ft_Az must be non-zero when such a ventilation exists.
        Dim i, je As Short
        Dim fT_SVMC_new As Double

        fT_At_z = 0
        fT_AtBat_z = 0
        fT_AtBat_z_autre_cas = 0
        For i = 1 To Me.GROUPES.Count
            Me.GROUPES.Item(i).fT_Usage = Me.c_usage
            ' m_At_Groupe returns the group's value and may also set fT_ATbat_groupe, which is
            ' read on the next line.
            fT_At_z = fT_At_z + Me.GROUPES.Item(i).m_At_Groupe()
            fT_AtBat_z = fT_AtBat_z + Me.GROUPES.Item(i).fT_ATbat_groupe
        Next i

        '   calcul de fT_AtBat_z autre
        fT_SVMC_new = 0
        For i = 1 To Me.GROUPES.Count
            '   modifié le 18/04/2019
            For je = 1 To Me.GROUPES.Item(i).VENTILATIONS.Count
                If Me.GROUPES.Item(i).VENTILATIONS.Item(je).systeme_ventilation = 1 Then
                    ' Example: group ATbat 200 with ventilation area 50 in a zone of 100 takes off
                    ' 100.
                    fT_SVMC_new = fT_SVMC_new + Me.GROUPES.Item(i).fT_ATbat_groupe * Me.GROUPES.Item(i).VENTILATIONS.Item(je).Agr_v / ft_Az
                End If
            Next je
        Next i
        ' The result feeds m_init_permea_zone.
        fT_AtBat_z_autre_cas = fT_AtBat_z - fT_SVMC_new
    End Sub

    '	##ModelId=5A51BBA2000A
    Public Sub m_init_ubat()
        Dim i4 As Short


        ' Each group initialises first, so the group Ht values exist when the zone total is
        ' summed.
        For i4 = 1 To Me.GROUPES.Count
            Me.GROUPES.Item(i4).m_init_ubat()
        Next i4
        '   le 11/02/2012 somme des ht des groupes de la zone
        m_Calcul_Ht_zone()


    End Sub
    '	##ModelId=5A51BE5E0096
    Public Sub m_Calcul_Ht_zone()
        ' Zone Ht is the plain sum of the group values.
        Dim jGr As Short
        ft_Ht = 0

        For jGr = 1 To GROUPES.Count
            With GROUPES.Item(jGr)
                ft_Ht = ft_Ht + .ft_Ht_groupe
            End With
        Next jGr
        '   sauvegarde dans les differents cas
        If CLIMAT.fT_calcul_projet = 1 Or CLIMAT.FLAG_ENV_ThE Then
            ' The copy is kept only in project mode or ThE mode; otherwise ft_Ht_C_Cref stays as
            ' before.
            ft_Ht_C_Cref = ft_Ht
        End If

    End Sub

    '	##ModelId=5A51F00001A0
    Public Sub m_Init_PCC100()
        '   calcul du groupe
        Dim Jx, je, jex As Short
        ' Computes the zone heating peak value fT_PCC100 as (Ht + hygienic return term + extra
        ' leakage term) × Cp1 / 1000, where Cp1 is the gap between the setpoint and Teb. The
        ' result is then shared over emitter networks. It needs fT_Q4pa from m_init_permea_zone
        ' and ft_Ht from m_Calcul_Ht_zone.
        Dim ft_QvaRep, ft_QvaSou As Double

        Dim ft_Q4pa_equiv, Bv As Double
        Dim fT_XB_max, fT_XP_max, fT_Cp1, fT_Cp2, fT_QtVP1, fT_QtP1 As Double
        Dim fT_QtIP1, fT_U100, fT_Qtc, Qt100, Qt100_cta As Double


        Dim ft_Agr As Double
        ' Hygienic return and supply flows are summed over every ventilation of every group.
        ft_QvaRep = 0
        ft_QvaSou = 0

        For Jx = 1 To c_GROUPES.Count
            For je = 1 To c_GROUPES.Item(Jx).VENTILATIONS.Count
                ft_QvaRep = ft_QvaRep + c_GROUPES.Item(Jx).VENTILATIONS.Item(je).m_debit_Rep_hygienique()
                ft_QvaSou = ft_QvaSou + c_GROUPES.Item(Jx).VENTILATIONS.Item(je).m_debit_Sou_hygienique()
            Next
        Next
        ' Bv is the imbalance between return and supply; it shifts the leakage term through
        ' fT_QtIP1.
        Bv = ft_QvaRep - ft_QvaSou
        ' Example: 500 m3/h of hygienic return gives Qt100 = 170.
        Qt100 = 0.34 * ft_QvaRep
        ft_Agr = 0
        ' Surface term: the sum of fT_Meagr_v × Agr_v over all ventilations, weighted by 0.45 into
        ' the equivalent leakage.
        For Jx = 1 To c_GROUPES.Count
            For je = 1 To c_GROUPES.Item(Jx).VENTILATIONS.Count
                ft_Agr = ft_Agr + c_GROUPES.Item(Jx).VENTILATIONS.Item(je).fT_Meagr_v * c_GROUPES.Item(Jx).VENTILATIONS.Item(je).Agr_v
            Next
        Next

        ' Cp1 = |entry 2 of the setpoint table − Teb|; for example 19 and −5 give 24.
        ' Usage_type(6) values outside 1 to 3 leave it at 0, which makes the result 0.
        Select Case CST.Usage_type(6, Me.c_usage)
            Case 1
                fT_Cp1 = Abs(CST.Consigne_conventionnelle_chauffage_Reduit(2) - CLIMAT.Teb)
            Case 2
                fT_Cp1 = Abs(CST.Consigne_conventionnelle_chauffage_Moyen(2) - CLIMAT.Teb)
            Case 3
                fT_Cp1 = Abs(CST.Consigne_conventionnelle_chauffage_Eleve(2) - CLIMAT.Teb)

        End Select

        '   chauffage avec temperature de l'air reprise
        ft_Q4pa_equiv = fT_Q4pa + 0.45 * ft_Agr
        ' The fixed pressure scale is XB_max = 3, so the QtVP1 factor (0.75 × 9)^0.667 is about
        ' 3.57 and QtVP1 ≈ 0.275 × the equivalent leakage.
        fT_Cp2 = 1
        fT_XB_max = fT_Cp2 * 3
        ' Stack part grows with (Cp1 × c_hz)^0.667.
        fT_XP_max = 0.0146 * ft_Q4pa_equiv * (fT_Cp1 * c_hz) ^ 0.667

        '   calcul des pertes thermiques maximales
        fT_QtVP1 = 0.0769 * ft_Q4pa_equiv * (0.75 * (fT_XB_max * fT_Cp2) ^ 2) ^ 0.667

        ' The cross term divides by the equivalent leakage, so it is dropped when that is 0.
        If ft_Q4pa_equiv > 0 Then
            ' The larger of the two leakage parts plus a cross term.
            fT_QtP1 = Max(fT_XP_max, fT_QtVP1) + 0.14 * fT_QtVP1 * fT_XP_max / ft_Q4pa_equiv
        Else
            fT_QtP1 = Max(fT_XP_max, fT_QtVP1)
        End If

        ' The share from the imbalance is weighted between the two parts; when both are 0 it is 0.
        If (fT_XP_max + fT_QtVP1) > 0 Then
            fT_QtIP1 = -Bv * (fT_XP_max / 2 + 2 * fT_QtVP1 / 3) / (fT_XP_max + fT_QtVP1)
        Else
            fT_QtIP1 = 0
        End If
        '   calcul de la somme de QT du groupe
        fT_U100 = Max(0, fT_QtP1 + fT_QtIP1)
        ' The leakage term is floored at 0 before the 0.34 factor.
        fT_Qtc = 0.34 * fT_U100

        ' Example: Ht 200, Qt100 170, Qtc 30 and Cp1 24 give (400 × 24)/1000 = 9.6.
        fT_PCC100 = (ft_Ht + Qt100 + fT_Qtc) * fT_Cp1 / 1000
        ' Without a qualifying CTA, the groups share the full value.
        Qt100_cta = fT_PCC100
        '   modifié le 25/01/2019
        With c_CTAS
            For jex = 1 To .Count
                '   modifié le 04/02/2019
                If .Item(jex).TypeCTA = 1 Or .Item(jex).TypeCTA = 2 Then
                    ' A CTA of TypeCTA 1 or 2 with gas or fuel takes the hygienic part as its own
                    ' ft_PCC100_partiel, and the groups keep only the Ht and leakage parts.
                    If .Item(jex).fT_Presence_Gaz_fioul_liquide Then
                        .Item(jex).ft_PCC100_partiel = Qt100 * fT_Cp1 / 1000
                        Qt100_cta = (ft_Ht + fT_Qtc) * fT_Cp1 / 1000
                    End If
                End If
            Next
        End With
        ' The remaining value is shared over the emitter networks.
        Call Me.m_Repartition_PCC100(Qt100_cta)

    End Sub

    ''' <summary>
    ''' Gives each emitter's network PCC100_GROUPE × its heating ratio divided by the number of
    ''' groups. Example: 12 with 3 groups and a ratio of 1 gives 4. With no group the loop does not
    ''' run.
    ''' </summary>
    Private Sub m_Repartition_PCC100(ByRef PCC100_GROUPE As Double)
        Dim je, jgr As Short
        Dim Nb_ventils As Double
        Nb_ventils = 0
        '   calcul de la surface chauffé de l'ensemble des ventilations
        Nb_ventils = c_GROUPES.Count

        ' The divisor is the group count, not the emitter count.
        For jgr = 1 To c_GROUPES.Count
            For je = 1 To c_GROUPES.Item(jgr).EMISSIONS.Count
                c_GROUPES.Item(jgr).EMISSIONS.Item(je).RESEAU.ft_PCC100_partiel = PCC100_GROUPE * c_GROUPES.Item(jgr).EMISSIONS.Item(je).ratio_emission_ch / Nb_ventils
            Next
        Next

    End Sub

End Class
