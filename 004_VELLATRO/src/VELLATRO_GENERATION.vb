''' <summary>
''' Turns the zone needs of several buildings into power, losses and consumption for a set of
''' generators, with an optional inner water network and solar systems, and reads and writes that
''' setup as a CX_node tree. m_Init sizes every (building, zone) array and totals the nominal
''' powers; m_init_ch_fr_ecs and m_init_cascade_ch then derive surface keys and load-class shares.
''' Each step runs m_INIT_Pas_En_Cours, m_Energie_a_fournir and
''' m_charge_perte_consommation_de_la_generation in that order, each reading the totals and keys the
''' previous one left. Yearly methods derive recovered losses, ratios and consumption, and generator
''' 1 takes special paths depending on its flags.
''' </summary>
Public Class VELLATRO_GENERATION
#Region "Variables"

    '***********************grandeur d'entree
    '-propriétés
    Private c_name As String
    ''' <summary>
    ''' Written to every generator's fT_cle_id_generation in m_Init and stored as the Id field by
    ''' ToXml.
    ''' </summary>
    Private c_Id As Int16
    ''' <summary>
    ''' When 0, m_Init gives each generator an fT_RrecGen of 0.6, and any other value gives 0;
    ''' m_init_cascade_ch also copies it to each cascade generator.
    ''' </summary>
    Private c_Ind_VC_HVC As Int16
    ''' <summary>
    ''' A value of 1 makes the operating temperature the larger of fT_Twm and the generators'
    ''' minimum and raises that minimum to it; values above 1 set each generator's fT_Regulation to
    ''' 1, values of 1 or less set it to 0.
    ''' </summary>
    Private c_Gestion_Temperature As Int16
    ''' <summary>
    ''' A value of 0 splits demand among generators in proportion to nominal power; any other value
    ''' fills generators in collection order, each up to its nominal power, and demand still left
    ''' raises alert 12. m_init_cascade_ch only has branches for 0 and 1.
    ''' </summary>
    Private c_Type_gestion As Int16

    ''' <summary>
    ''' Generators indexed from 1. Item 1 is read alone for the fT_is_PACBE, fT_is_FRIGO and
    ''' fT_is_DRV flags that switch the whole distribution, and it is the only generator used in the
    ''' direct-joule path.
    ''' </summary>
    Private c_GENERATEURS As VELLATRO_GENERATEURS


    '-composition
    Private c_Reseau_Inter As VELLATRO_Reseau_eau_INTER
    ''' <summary>
    ''' Created empty by the constructor, so Count can be read before FromXML; only item 1 feeds
    ''' m_Apport_solaire and the floor-appoint check in m_Init.
    ''' </summary>
    Public c_SOLAIRES_SYSTEMES As VELLATRO_SOLAIRES_SYSTEMS
    '-nombre de batiment
    Public fT_Reseau_Inter_Existe As Boolean
    ''' <summary>
    ''' Set by FromXML, by the SOLAIRES_SYSTEMES property when it holds at least one system, and by
    ''' Clear; it gates the solar branches of m_Init, the charge step and m_Sorties.
    ''' </summary>
    Public fT_SOLAIRE_SYSTEME_Existe As Boolean
    ''' <summary>
    ''' Floor for the generation operating temperature fI_Twhg and the reference value for the
    ''' network temperature Tw100.
    ''' </summary>
    Public fT_Twm As Double
    ''' <summary>
    ''' Zone count per building, read from index 1 to the building count; m_Init stores the caller's
    ''' array object itself, so later changes made by the caller are seen here.
    ''' </summary>
    Public ft_Nbzone() As Int32
    ''' <summary>
    ''' Largest zone count over all buildings and the second dimension of every (building, zone)
    ''' array, so buildings with fewer zones leave trailing cells at zero.
    ''' </summary>
    Public ft_NbzoneMax As Int16
    ''' <summary>
    ''' Passed to m_occupation of each generator from the cascade start index in m_init_cascade_ch.
    ''' </summary>
    Public fT_occupation As Int16
    Public fT_duree_vacances_max_an As Int16
    ''' <summary>
    ''' Hours subtracted from fI_durecs when recovered ECS distribution is spread over buildings;
    ''' when the difference is not positive, no such term is added.
    ''' </summary>
    Public fT_duree_vacances_usage As Int16
    ''' <summary>
    ''' Per (building, zone) values, sized and filled by m_Init_Duree_vacances.
    ''' </summary>
    Public fT_duree_vacances_usage_z(,) As Int32
    ''' <summary>
    ''' Set by m_Detection_systeme when a generator of family 1 and subtype 1 exists and the
    ''' floor-appoint flag is off; it routes the step and the yearly consumption through generator 1
    ''' alone.
    ''' </summary>
    Public ft_flag_direct_joule As Boolean
    ''' <summary>
    ''' Set by m_Detection_systeme when any generator is family 10 or produces heating or ECS; it
    ''' selects the first heating branch of the charge step.
    ''' </summary>
    Public ft_flag_reseau_ch As Boolean
    ''' <summary>
    ''' Set when a family-9 generator produces heating.
    ''' </summary>
    Public ft_flag_PAC_CH As Boolean
    ''' <summary>
    ''' Set when a generator of family 1 with a subtype above 1, or of families 2 to 8, produces
    ''' heating or ECS; it enables the cascade preparation in m_init_cascade_ch.
    ''' </summary>
    Public ft_flag_Gaz_liquide_fioul As Boolean
    ''' <summary>
    ''' Production flags rebuilt from the generators by m_Mode_production_globale, which m_Init
    ''' calls.
    ''' </summary>
    Public ft_Flag_production_ch As Boolean
    Public ft_Flag_production_fr As Boolean
    ''' <summary>
    ''' Weekly ECS durations per (building, zone), sized in m_Init and handed to every ECS storage
    ''' on the first simulation step.
    ''' </summary>
    Public fT_Duree_Hebdo_ecs_z(,) As Int32

    Public fT_Shon_ch As Double
    Public fT_Shon_fr As Double
    Public fT_Shon_ecs As Double


    '***********************grandeur de sortie
    'grandeur de sortie
    Private fT_CdimRef As Double
    Private fT_Pnom_totale_fr As Double
    ''' <summary>
    ''' Heating nominal total: m_Init sums fT_Pn × Nb_identique over heating generators, then
    ''' m_INIT_Pas_En_Cours recomputes it each step over Mode_production 1, 3 or 4; the charge step
    ''' clips demand above it.
    ''' </summary>
    Private fT_Pnom_totale_ch As Double
    ''' <summary>
    ''' Sum of fi_PCC100_partiel over all cells; only m_Init resets it, so m_init_cascade_ch adds to
    ''' whatever it already holds.
    ''' </summary>
    Private fT_PCC100_Total_ch As Double
    Private fT_NB_Bat As Int16
    Private fT_surf_ch_tot As Double
    Private fT_surf_fr_tot As Double
    ''' <summary>
    ''' Highest generator minimum temperature, at least 20; it is maximised against its own value
    ''' and only Clear resets it, so it keeps the largest value seen since then.
    ''' </summary>
    Private fT_Tmin As Double
    Private fT_nf_file As Int16
    ''' <summary>
    ''' Set by m_Init when solar system 1 has Systeme 4 and a family-1 subtype-1 generator exists;
    ''' that generator then gets a nominal power of 10^30, m_Detection_systeme leaves the
    ''' direct-joule flag off, and the charge step bypasses peak clipping.
    ''' </summary>
    Private ft_is_PLANCHER_APPOINT_ELEC As Boolean

    ''' <summary>
    ''' Step totals reset by m_INIT_Pas_En_Cours; the auxiliary one receives each generator's
    ''' circulation consumption plus the solar auxiliary value.
    ''' </summary>
    Private fI_consommation_generation_ch As Double
    Private fI_consommation_generation_fr As Double
    Private fI_consommation_generation_Aux As Double

    Private fI_Energie_primaire_generation_ch As Double
    Private fI_Energie_primaire_generation_fr As Double
    Private fI_Energie_primaire_generation_Aux As Double

    ''' <summary>
    ''' Step loss totals reset by m_INIT_Pas_En_Cours; the solar branch adds its ECS loss figures,
    ''' and m_Reattribution_Par_Batiment_generateur_autres spreads the recovered and storage parts
    ''' over zones.
    ''' </summary>
    Private fI_perte_recuperee As Double
    Private fI_perte_generation As Double
    Private fI_perte_paroi_generateurs As Double
    Private fI_perte_stockages As Double
    ''' <summary>
    ''' Per (building, zone) share of recovered generation losses, replaced at each step by the
    ''' reattribution method.
    ''' </summary>
    Private fI_Qrecuperee_generation_an(,) As Double
    Private fI_Perte_totale_generation(,) As Double
    Private fI_Perte_totale_paroi_generateurs(,) As Double
    ''' <summary>
    ''' Per (building, zone) storage losses, which the reattribution method adds to at every step
    ''' until m_Init resizes the array.
    ''' </summary>
    Private fI_Perte_totale_stockages_generateurs_an(,) As Double
    Private fI_conso_generation_ch(,) As Double
    Private fI_conso_generation_fr(,) As Double
    Private fI_conso_generation_aux(,) As Double
    Private fI_conso_generation_part_fr_Latent(,) As Double
    '-chauffage
    Private fI_Twhg As Double
    ''' <summary>
    ''' Demand totals for the step, with cooling including latent; m_Energie_a_fournir builds them
    ''' and the charge step then reduces them by solar and clipping before splitting them among
    ''' generators.
    ''' </summary>
    Private fI_puis_a_fournir_Total_ch As Double
    Private fI_puis_a_fournir_Total_fr As Double

    ''' <summary>
    ''' Set to 1 by each charge step, and to 0 when there is no heating, cooling or ECS demand and
    ''' no clipped peak; the network temperature then falls back to 20.
    ''' </summary>
    Private fI_flag_marche As Int16
    ''' <summary>
    ''' Month whose solar data were last computed. When CLIMAT.IMOIS passes it, m_Apport_solaire
    ''' runs for the month it still holds and the field then takes the new month.
    ''' </summary>
    Private fI_mois_1 As Int16
    'solaire
    Private fI_solaire_Fecs As Double
    Private fI_solaire_Fch As Double
    ''' <summary>
    ''' Solar ECS figures converted by m_Apport_solaire from monthly Wh to a mean power over the
    ''' hours of the month.
    ''' </summary>
    Private fI_solaire_ecs_Qdwsa As Double
    Private fI_solaire_ecs_Qgw As Double
    Private fI_solaire_ecs_Qgw_rec As Double
    Private fI_solaire_Cax As Double
    ''' <summary>
    ''' Parts of the step's initial heating and ECS demand covered by solar, which m_Sorties reports
    ''' per zone.
    ''' </summary>
    Private fI_fournie_par_solaire_ch As Double
    Private fI_fournie_par_solaire_ecs As Double
    'pointe
    Private fi_Puiss_ecrete_ch As Double
    Private fi_Puiss_ecrete_fr As Double
    ''' <summary>
    ''' Step countdown: a heating phase flag of 2 sets it to 4, each other step lowers it by one
    ''' down to 0, and while it is positive clipping raises no alert.
    ''' </summary>
    Private fi_Duree_max_ch As Int16
    Private fi_Duree_max_fr As Int16


    'autre'

    Private fI_Qgw As Double
    Private fI_Qgw_rec As Double

    ''' <summary>
    ''' Monthly sums of heating and ECS demand indexed 1 to 12 by CLIMAT.IMOIS, handed to the solar
    ''' system, which receives copies scaled by 1000.
    ''' </summary>
    Private fI_puis_a_fournir_Total_ch_mois() As Double
    Private fI_puis_a_fournir_Total_ecs_mois() As Double
    '-batiment
    Private fI_Cle_Bat_ch(,) As Double
    Private fI_Flag_bat_ch As Int16
    Private fI_Cle_Bat_fr(,) As Double
    Private fI_Flag_bat_fr As Int16

    ''' <summary>
    ''' Surface keys per (building, zone) from m_init_ch_fr_ecs, used when a step has no demand of
    ''' that kind.
    ''' </summary>
    Private fI_Cle_Zone_Surf_fr(,) As Double
    Private fI_Cle_Zone_Surf_ch(,) As Double
    ''' <summary>
    ''' Keys passed to each generator's m_perte_conso_Horaire: the demand keys when the matching
    ''' flag is set, otherwise the surface keys; they refer to the same array objects, not copies.
    ''' </summary>
    Private fi_cle_pac_ch(,) As Double
    Private fi_cle_pac_fr(,) As Double


    ''' <summary>
    ''' Gross energy to supply per (building, zone): requirement, air-handling requirement and
    ''' distribution losses, set to 0 out of season.
    ''' </summary>
    Private fI_En_a_fournir_ch(,) As Double
    Private fI_En_a_fournir_fr(,) As Double
    Private fI_En_a_fournir_fr_Latent(,) As Double
    ''' <summary>
    ''' True when the cooling demand exceeds the cooling nominal total; it forces proportional
    ''' cooling shares even when cascade management is chosen.
    ''' </summary>
    Private fi_Depassement_froid As Boolean
    Private fi_puis_a_fournir_Total_init_ecs As Double
    Private fi_puis_a_fournir_Total_init_ch As Double
    '-reseau
    Public fi_PCC100_partiel(,) As Double
    ''' <summary>
    ''' Recoverable heating distribution minus recoverable cooling distribution per zone, recomputed
    ''' by the reattribution method.
    ''' </summary>
    Public fi_Q_recuperable(,) As Double
    ''' <summary>
    ''' Zone surfaces for heating and cooling, filled by the caller after m_Init; m_init_ch_fr_ecs
    ''' turns them into totals and keys.
    ''' </summary>
    Public fI_Surface_ch(,) As Double
    Public fI_Surface_fr(,) As Double
    Public fI_Platent(,) As Double
    ''' <summary>
    ''' Requirements per (building, zone) filled by the caller after m_INIT_Pas_En_Cours has zeroed
    ''' them, and summed into the gross needs by m_Energie_a_fournir.
    ''' </summary>
    Public fI_En_Requis_ch(,) As Double
    Public fI_En_Requis_fr(,) As Double
    Public fI_En_Requis_fr_Latent(,) As Double
    Public fI_En_Requis_CTA_ch(,) As Double
    Public fI_En_Requis_CTA_fr(,) As Double
    Public fI_En_Requis_fr_CTA_latent(,) As Double

    ''' <summary>
    ''' Distribution losses and circulation auxiliaries per zone, added from the inner network's
    ''' totals in proportion to surface.
    ''' </summary>
    Public fI_Pdis_perdu_ch(,) As Double
    Public fI_Pdis_recuperable_ch(,) As Double

    Public fI_Caux_Circ_ch(,) As Double

    Public fI_Pdis_perdu_fr(,) As Double
    Public fI_Pdis_recuperable_fr(,) As Double
    Public fI_Caux_Circ_fr(,) As Double

    ''' <summary>
    ''' Highest network flow temperature and lowest return temperature of the step, started at 0 and
    ''' 99999 so the first network values replace them.
    ''' </summary>
    Public fI_Tdep_max_ch As Double
    Public fI_Tret_min_ch As Double
    ''' <summary>
    ''' Phase flags set by the caller; a heating value of 2 starts the four-step peak hold and makes
    ''' fT_Twm the network temperature.
    ''' </summary>
    Public fI_flag_phase_max_ch As Int16
    Public fI_flag_phase_max_fr As Int16
    ''' <summary>
    ''' Occupied days per month, built from fI_Occ / 24 at each step and handed to the solar system.
    ''' </summary>
    Public fI_TOcc_mois() As Double
    Public fI_Occ As Int16

    ''' <summary>
    ''' Step demand per (building, zone) after solar and clipping, rebuilt by the distribution
    ''' methods before the generator shares are applied.
    ''' </summary>
    Public fI_puis_a_fournir_Total_z_ch(,) As Double
    Public fI_puis_a_fournir_Total_z_fr(,) As Double
    ''' <summary>
    ''' Hours compared with fT_duree_vacances_usage in the recovered-loss split and passed to the
    ''' combustion consumption method; m_Init sets it to 0.
    ''' </summary>
    Public fI_durecs As Int16
    ''' <summary>
    ''' Per-building values passed to each generator's wall-loss method.
    ''' </summary>
    Public fI_durecs_b_an() As Int32


    ''' <summary>
    ''' Recovered losses per building for heating and cooling, added up by
    ''' m_Repartition_pertes_Recuperees_ECS_an and subtracted from generator demand in
    ''' m_Ratio_de_correction_an.
    ''' </summary>
    Public fI_Qg_recuperees_B_ch_an() As Double
    Public fI_Qg_recuperees_B_fr_an() As Double


    '=======================================ECS===========================================

    Public fT_ECS_Flag_prod_generation As Boolean
    ''' <summary>
    ''' Sum of fT_Pn × Nb_identique over ECS generators, the denominator of the proportional ECS
    ''' shares.
    ''' </summary>
    Private fT_ECS_Pnom_generation As Double
    ''' <summary>
    ''' 1 when the step has ECS demand, which selects the ECS power keys over the ECS surface keys.
    ''' </summary>
    Private fI_ECS_Flag_bat_generation As Int16
    ''' <summary>
    ''' Each zone's share of the step's ECS power, Qw plus Qdw, computed in m_Energie_a_fournir.
    ''' </summary>
    Private fI_ECS_Cle_puiss_generation_z(,) As Double
    Public fI_ECS_Surf_z(,) As Double
    Private fT_ECS_Surf_tot As Double

    ''' <summary>
    ''' Each zone's share of total ECS surface, the fallback key when a step or a generator has no
    ''' ECS demand.
    ''' </summary>
    Private fI_ECS_Cle_surf_generation_z(,) As Double
    '=========================================================================================
    '***********************grandeur de sortie******************************************
    '---------------------------------------------------------------------------------------------------
    '-ECS--------------------------EAU------------------------------------------
    Public fI_ECS_Qw_generation_z_h(,) As Double
    Public fI_ECS_Qw_generation_b_h() As Double
    Public fI_ECS_Qw_generation_h As Double
    Public fI_ECS_Qw_generation_z_an(,) As Double
    Public fI_ECS_Qw_generation_b_an() As Double
    Public fI_ECS_Qw_generation_an As Double
    '-ECS--------------------------ELECtricite------------------------------------------------
    Public fI_ECS_Qdw_generation_z_h(,) As Double
    Public fI_ECS_Qdw_generation_b_h() As Double
    Public fI_ECS_Qdw_generation_h As Double

    Public fI_ECS_Qdw_generation_z_an(,) As Double
    Public fI_ECS_Qdw_generation_b_an() As Double
    Public fI_ECS_Qdw_generation_an As Double
    'ECS Energie recuperer
    Public fI_ECS_Qdwrec_generation_z_h(,) As Double
    Public fI_ECS_Qdwrec_generation_b_h() As Double
    Public fI_ECS_Qdwrec_generation_h As Double

    Public fI_ECS_Qdwrec_generation_z_an(,) As Double
    Public fI_ECS_Qdwrec_generation_b_an() As Double
    Public fI_ECS_Qdwrec_generation_an As Double
    ' ECS pertes_reseau
    Public fI_ECS_Qgw_generation_z_an(,) As Double
    Public fI_ECS_Qgw_generation_an As Double

    Public fI_ECS_Qgwrec_generation_z_an(,) As Double
    Public fI_ECS_Qgwrec_generation_an As Double


    Public fI_ECS_Puiss_generation_z_an(,) As Double
    Public fI_ECS_Puiss_generation_an As Double

#End Region
#Region "Variable d'entree et de sortie"
    '=========================================================================================
    Public Property name As String
        Get
            name = c_name
        End Get
        Set(value As String)
            c_name = value
        End Set
    End Property
    Public Property id As Int16
        Get
            id = c_Id
        End Get
        Set(value As Int16)
            c_Id = value
        End Set
    End Property


    Public Property Type_gestion As Int16
        Get
            Type_gestion = c_Type_gestion
        End Get
        Set(value As Int16)
            c_Type_gestion = value
        End Set
    End Property

    Public Property Ind_VC_HVC As Int16
        Get
            Ind_VC_HVC = c_Ind_VC_HVC
        End Get
        Set(value As Int16)
            c_Ind_VC_HVC = value
        End Set
    End Property

    Public Property Gestion_Temperature As Int16
        Get
            Gestion_Temperature = c_Gestion_Temperature
        End Get
        Set(value As Int16)
            c_Gestion_Temperature = value
        End Set
    End Property


    ''' <summary>
    ''' Reading or setting a network raises fT_Reseau_Inter_Existe; a Nothing value leaves the flag
    ''' as it was.
    ''' </summary>
    Public Property Reseau_Inter As VELLATRO_Reseau_eau_INTER
        Get
            Reseau_Inter = c_Reseau_Inter
            If c_Reseau_Inter Is Nothing Then
            Else
                fT_Reseau_Inter_Existe = True
            End If
        End Get
        Set(value As VELLATRO_Reseau_eau_INTER)
            c_Reseau_Inter = value
            If c_Reseau_Inter Is Nothing Then
            Else
                fT_Reseau_Inter_Existe = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reading or setting raises fT_SOLAIRE_SYSTEME_Existe when at least one system is held; Count
    ''' is read with no Nothing check, so the collection must exist.
    ''' </summary>
    Public Property SOLAIRES_SYSTEMES As VELLATRO_SOLAIRES_SYSTEMS
        Get
            SOLAIRES_SYSTEMES = c_SOLAIRES_SYSTEMES
            If c_SOLAIRES_SYSTEMES.Count > 0 Then
                fT_SOLAIRE_SYSTEME_Existe = True
            End If
        End Get
        Set(value As VELLATRO_SOLAIRES_SYSTEMS)
            c_SOLAIRES_SYSTEMES = value
            If c_SOLAIRES_SYSTEMES.Count > 0 Then
                fT_SOLAIRE_SYSTEME_Existe = True
            End If
        End Set
    End Property

    Public Property GENERATEURS() As VELLATRO_GENERATEURS
        Get
            GENERATEURS = c_GENERATEURS
        End Get
        Set(value As VELLATRO_GENERATEURS)
            c_GENERATEURS = value
        End Set
    End Property

    ''' <summary>
    ''' Creates the empty solar and generator collections so Count can be read before FromXML,
    ''' clears both presence flags and sets both vacation durations to 2760.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        c_SOLAIRES_SYSTEMES = New VELLATRO_SOLAIRES_SYSTEMS
        fT_Reseau_Inter_Existe = False
        fT_SOLAIRE_SYSTEME_Existe = False
        GENERATEURS = New VELLATRO_GENERATEURS
        fT_Shon_ch = 0
        fT_Shon_fr = 0
        fT_Shon_ecs = 0
        fT_duree_vacances_max_an = 2760
        fT_duree_vacances_usage = 2760
    End Sub

#End Region
#Region "initialisation"
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub
    ''' <summary>
    ''' Sizes the per (building, zone) vacation array and fills cells 1..value_b by 1..value_z with
    ''' 2760; index 0 in each dimension stays 0.
    ''' </summary>
    Public Sub m_Init_Duree_vacances(value_b As Int16, value_z As Int16)
        ReDim fT_duree_vacances_usage_z(value_b, value_z)
        For b As Int16 = 1 To value_b
            For z As Int16 = 1 To value_z
                fT_duree_vacances_usage_z(b, z) = 2760
            Next
        Next
    End Sub
    ''' <summary>
    ''' Drops references to the network, solar systems, generators and result arrays; On Error
    ''' Resume Next lets it continue past any assignment that fails.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        On Error Resume Next
        c_Reseau_Inter = Nothing
        c_SOLAIRES_SYSTEMES = Nothing
        GENERATEURS = Nothing
        fI_Qrecuperee_generation_an = Nothing
        fI_Perte_totale_generation = Nothing
        fI_Perte_totale_paroi_generateurs = Nothing
        fI_Perte_totale_stockages_generateurs_an = Nothing
        fI_conso_generation_ch = Nothing
        fI_conso_generation_fr = Nothing
        fI_conso_generation_aux = Nothing
        fI_conso_generation_part_fr_Latent = Nothing
        fI_Cle_Bat_ch = Nothing
        fI_Cle_Bat_fr = Nothing
        fI_Cle_Zone_Surf_fr = Nothing
        fI_Cle_Zone_Surf_ch = Nothing
        fI_En_a_fournir_ch = Nothing
        fI_En_a_fournir_fr = Nothing
        fI_En_a_fournir_fr_Latent = Nothing

        fI_Pdis_perdu_ch = Nothing
        fI_Pdis_recuperable_ch = Nothing
        fI_Caux_Circ_ch = Nothing
        fI_Pdis_perdu_fr = Nothing
        fI_Pdis_recuperable_fr = Nothing
        fI_Caux_Circ_fr = Nothing

        fI_TOcc_mois = Nothing
        fi_Q_recuperable = Nothing
        fI_ECS_Cle_puiss_generation_z = Nothing
        fI_ECS_Cle_surf_generation_z = Nothing
        fI_ECS_Qw_generation_z_h = Nothing
        fI_ECS_Qw_generation_b_h = Nothing
        fI_ECS_Qw_generation_h = Nothing
        fI_ECS_Qw_generation_z_an = Nothing
        fI_ECS_Qw_generation_b_an = Nothing
        fI_ECS_Qw_generation_an = Nothing
        '-ECS--------------------------ELECtricite------------------------------------------------
        fI_ECS_Qdw_generation_z_h = Nothing
        fI_ECS_Qdw_generation_b_h = Nothing
        fI_ECS_Qdw_generation_h = Nothing
        fI_ECS_Qdw_generation_z_an = Nothing
        fI_ECS_Qdw_generation_b_an = Nothing
        fI_ECS_Qdw_generation_an = Nothing
        'ECS Energie recuperer
        fI_ECS_Qdwrec_generation_z_h = Nothing
        fI_ECS_Qdwrec_generation_b_h = Nothing
        fI_ECS_Qdwrec_generation_h = Nothing
        fI_ECS_Qdwrec_generation_z_an = Nothing
        fI_ECS_Qdwrec_generation_b_an = Nothing
        fI_ECS_Qdwrec_generation_an = Nothing
        ' ECS pertes_reseau
        fI_ECS_Qgw_generation_z_an = Nothing
        fI_ECS_Qgw_generation_an = Nothing

        fI_ECS_Qgwrec_generation_z_an = Nothing
        fI_ECS_Qgwrec_generation_an = Nothing
    End Sub
#End Region
#Region "CX_class"
    ''' <summary>
    ''' Reads numeric fields with Val, so a missing or non-numeric value becomes 0, then builds the
    ''' network when its node is present and loads the solar systems and generators.
    ''' </summary>
    Friend Sub FromXML(ByRef node As CX_node)
        Dim nodeF As CX_node

        c_name = node.Fieldnode("Name").value
        c_Id = Val(node.Fieldnode("Id").value)
        c_Type_gestion = Val(node.Fieldnode("Type_gestion").value)
        c_Gestion_Temperature = Val(node.Fieldnode("Gestion_Temperature").value)
        c_Ind_VC_HVC = Val(node.Fieldnode("Ind_VC_HVC").value)

        nodeF = New CX_node
        nodeF = node.Fieldnode("RESEAU_INTER")
        ' An absent child is recognised by an empty node name, and the presence flag follows, so
        ' ToXml and the step methods agree on whether a network exists.
        If nodeF.name <> "" Then


            c_Reseau_Inter = New VELLATRO_Reseau_eau_INTER
            c_Reseau_Inter.FromXML(nodeF)
            nodeF = Nothing
            fT_Reseau_Inter_Existe = True
        Else
            fT_Reseau_Inter_Existe = False
        End If

        nodeF = node.Fieldnode("SOLAIRE_SYSTEME")
        If nodeF.name <> "" Then

            ' Presence is tested on the first SOLAIRE_SYSTEME node, but every node with that name
            ' is handed to the collection.
            c_SOLAIRES_SYSTEMES.FromXML(node.Fieldsnodes("SOLAIRE_SYSTEME"))
            fT_SOLAIRE_SYSTEME_Existe = True
        Else
            fT_SOLAIRE_SYSTEME_Existe = False
        End If

        ' Generators are read whether or not any GENERATEUR node exists.
        GENERATEURS.FromXML(node.Fieldsnodes("GENERATEUR"))
    End Sub

    ''' <summary>
    ''' Writes Id, Name and the three integer settings, then the network when present, each
    ''' generator and each solar system, in that order; Nodes is read at Nodes(Count), the node just
    ''' added.
    ''' </summary>
    Friend Function ToXml() As CX_node
        Dim i As Int16

        ToXml = New CX_node

        ToXml.name = "GENERATION"

        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("Id", CStr(c_Id))
        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("Name", c_name)

        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("Type_gestion", c_Type_gestion)
        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("Gestion_Temperature", c_Gestion_Temperature)
        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("Ind_VC_HVC", c_Ind_VC_HVC)

        Dim nodeF = New CX_node
        If fT_Reseau_Inter_Existe Then
            nodeF.name = "RESEAU_INTER"
            ' The node returned by the network replaces the one just named, so the name comes from
            ' the network's own ToXml.
            nodeF = c_Reseau_Inter.ToXml

            ToXml.Nodes.Add(nodeF)
        End If

        'générateur 
        For i = 1 To GENERATEURS.Count
            ToXml.Nodes.Add(GENERATEURS.Item(i).ToXml)
        Next

        If fT_SOLAIRE_SYSTEME_Existe Then
            For i = 1 To c_SOLAIRES_SYSTEMES.Count
                ToXml.Nodes.Add(c_SOLAIRES_SYSTEMES.Item(i).ToXml)
            Next
        End If


    End Function
#End Region
#Region "Méthodes mois par mois"
    ' multi batiment multi zone
    Friend Sub m_Init(nb As Int16, ByRef Nbzone_par_bat() As Int32)
        '-----------------------------déclaration des variables
        Dim z As Int16
        ' Prepares a run for nb buildings: finds the largest zone count, sizes every result array
        ' to (nb, ft_NbzoneMax) with ReDim, which zero-fills and drops earlier content,
        ' initialises each generator, sets production flags and nominal totals, sizes network
        ' arrays and sets solar starting fractions. Example: zone counts 3 and 5 give arrays
        ' dimensioned (2, 5), used from index 1.
        Dim b As Int16
        fI_durecs = 0


        ft_NbzoneMax = 0
        ' Element 0 of the caller's array is never read; the loop covers buildings 1 to nb.
        ft_Nbzone = Nbzone_par_bat
        'Boucle sur les batiments
        For b = 1 To nb
            ft_NbzoneMax = Max(ft_Nbzone(b), ft_NbzoneMax)
        Next
        ReDim fI_Qrecuperee_generation_an(nb, ft_NbzoneMax)
        ReDim fI_Perte_totale_generation(nb, ft_NbzoneMax)
        ReDim fI_Perte_totale_paroi_generateurs(nb, ft_NbzoneMax)
        ReDim fI_Perte_totale_stockages_generateurs_an(nb, ft_NbzoneMax)
        Dim temp(,) As Double
        ReDim temp(nb, ft_NbzoneMax)
        ReDim fI_conso_generation_ch(nb, ft_NbzoneMax)
        ReDim fI_conso_generation_fr(nb, ft_NbzoneMax)
        ReDim fI_conso_generation_aux(nb, ft_NbzoneMax)
        ReDim fI_conso_generation_part_fr_Latent(nb, ft_NbzoneMax)
        ReDim fI_puis_a_fournir_Total_z_ch(nb, ft_NbzoneMax)
        ReDim fI_ECS_Puiss_generation_z_an(nb, ft_NbzoneMax)
        ReDim fI_puis_a_fournir_Total_z_fr(nb, ft_NbzoneMax)
        ReDim fT_Duree_Hebdo_ecs_z(nb, ft_NbzoneMax)
        ReDim fI_durecs_b_an(nb)
        ' Month arrays are dimensioned 12 so CLIMAT.IMOIS can index months 1 to 12 directly.
        ReDim fI_puis_a_fournir_Total_ch_mois(12)
        ReDim fI_puis_a_fournir_Total_ecs_mois(12)

        fT_surf_ch_tot = 0
        fT_ECS_Surf_tot = 0
        fT_surf_fr_tot = 0

        ReDim fI_Qg_recuperees_B_ch_an(nb)
        ReDim fI_Qg_recuperees_B_fr_an(nb)


        fT_NB_Bat = nb
        '-----------------------------initialisation des generateurs
        Dim k As Int16
        Dim gene As VELLATRO_GENERATEUR

        ' Each generator gets this generation's id, a recovery ratio from Ind_VC_HVC and its own
        ' arrays sized from its index, nb and ft_NbzoneMax, before any flag is read from it.
        For k = 1 To c_GENERATEURS.Count
            gene = c_GENERATEURS.Item(k)
            gene.fT_cle_id_generation = id
            If Ind_VC_HVC = 0 Then
                gene.fT_RrecGen = 0.6
            Else
                gene.fT_RrecGen = 0
            End If
            gene.m_init_generateur(k, nb, ft_NbzoneMax)
            gene = Nothing
        Next
        'determine si la production de chaud eest presente on relation avec la présence de la génération
        m_Mode_production_globale()



        ' Nominal totals count every identical unit, and a generator flagged for both heating and
        ' ECS adds to both totals. Example: fT_Pn 20 with Nb_identique 2 adds 40 to each.
        fT_PCC100_Total_ch = 0
        fT_Pnom_totale_ch = 0
        fT_Pnom_totale_fr = 0
        fT_ECS_Pnom_generation = 0

        For k = 1 To c_GENERATEURS.Count
            Dim generateur As VELLATRO_GENERATEUR
            generateur = c_GENERATEURS.Item(k)
            If generateur.fT_is_CH Then
                fT_Pnom_totale_ch = fT_Pnom_totale_ch + generateur.fT_Pn * generateur.Nb_identique
            End If


            If generateur.fT_is_FR Then
                fT_Pnom_totale_fr = fT_Pnom_totale_fr + generateur.fT_Pn_fr * generateur.Nb_identique

            End If
            If generateur.fT_is_ECS Then
                fT_ECS_Pnom_generation = fT_ECS_Pnom_generation + generateur.fT_Pn * generateur.Nb_identique
            End If

            generateur = Nothing
        Next

        ' Must follow the ft_NbzoneMax computation above, since every network array takes that
        ' second dimension.
        m_Init_reseau(nb)

        fi_Puiss_ecrete_ch = 0
        fi_Puiss_ecrete_fr = 0
        fi_Duree_max_ch = 0
        fi_Duree_max_fr = 0

        ReDim fI_TOcc_mois(12)
        For z = 1 To 12
            fI_puis_a_fournir_Total_ch_mois(z) = 0
            fI_puis_a_fournir_Total_ecs_mois(z) = 0
            fI_TOcc_mois(z) = 0
        Next

        fI_Occ = 0
        ' Starting at month 1 means solar is first computed when CLIMAT.IMOIS reaches 2.
        fI_mois_1 = 1

        '==============solaire=================================================================


        If fT_SOLAIRE_SYSTEME_Existe Then
            ' Each system with collector or water-heater surface sets the starting fractions;
            ' Systeme below 3 leaves the heating fraction at 0. The last qualifying system
            ' decides, and when none qualifies the fractions keep their earlier values.
            Dim s As Int16
            For s = 1 To c_SOLAIRES_SYSTEMES.Count
                c_SOLAIRES_SYSTEMES.Item(s).m_Init()

                If c_SOLAIRES_SYSTEMES.Item(s).SOLAIRES_CAPTEURS.SurfaceTotale > 0 Or c_SOLAIRES_SYSTEMES.Item(s).SOLAIRES_CHAUFFE_EAUX.SurfaceTotale > 0 Then
                    If c_SOLAIRES_SYSTEMES.Item(s).Systeme < 3 Then
                        fI_solaire_Fecs = 0.2
                        fI_solaire_Fch = 0.0
                    Else
                        fI_solaire_Fch = 0.2
                        fI_solaire_Fecs = 0.2
                    End If
                End If
            Next
        Else
            fI_solaire_Fecs = 0
            fI_solaire_Fch = 0
        End If

        fI_solaire_ecs_Qdwsa = 0
        fI_solaire_ecs_Qgw = 0
        fI_solaire_ecs_Qgw_rec = 0
        fI_solaire_Cax = 0

        ' Only solar system 1 is tested, and the check reads the generator type codes that
        ' m_Detection_systeme derives.
        ft_is_PLANCHER_APPOINT_ELEC = False
        If Me.fT_SOLAIRE_SYSTEME_Existe Then
            If Me.c_SOLAIRES_SYSTEMES(1).Systeme = 4 Then
                Dim kgene As Int16
                For kgene = 1 To Me.c_GENERATEURS.Count
                    If Me.c_GENERATEURS(kgene).fT_Type_generateur = 1 And Me.c_GENERATEURS(kgene).fT_Spe_Type_Generateur = 1 Then
                        ft_is_PLANCHER_APPOINT_ELEC = True
                        ' With a nominal power of 10^30 the capacity comparisons of the cascade
                        ' never limit this generator.
                        c_GENERATEURS(kgene).fT_Pn = 10 ^ 30

                    End If

                Next

            End If

        End If

    End Sub

    ''' <summary>
    ''' Derives each generator's family and subtype from Type_generateur, then sets the
    ''' direct-joule, heating-network, heat-pump and combustion flags. Family is the integer
    ''' division by 100; subtype is the remainder by 1000 above 999 and by 100 otherwise. Example:
    ''' 905 gives family 9, subtype 5; 1203 gives family 12, subtype 203; 101 gives family 1,
    ''' subtype 1.
    ''' </summary>
    Sub m_Detection_systeme()
        Dim k As Int16
        For k = 1 To c_GENERATEURS.Count
            c_GENERATEURS.Item(k).m_mode_production()

            c_GENERATEURS.Item(k).fT_Type_generateur = c_GENERATEURS.Item(k).Type_generateur \ 100
            If c_GENERATEURS.Item(k).Type_generateur > 999 Then
                c_GENERATEURS.Item(k).fT_Spe_Type_Generateur = c_GENERATEURS.Item(k).Type_generateur Mod 1000
            Else
                c_GENERATEURS.Item(k).fT_Spe_Type_Generateur = c_GENERATEURS.Item(k).Type_generateur Mod 100
            End If
        Next

        ft_flag_direct_joule = False
        ' The floor-appoint flag from m_Init keeps the family-1 subtype-1 generator out of the
        ' direct-joule path.
        If ft_is_PLANCHER_APPOINT_ELEC = False Then
            For k = 1 To c_GENERATEURS.Count

                If c_GENERATEURS.Item(k).fT_Type_generateur = 1 And c_GENERATEURS.Item(k).fT_Spe_Type_Generateur = 1 Then
                    ft_flag_direct_joule = True
                End If
            Next
        End If
        ' Direct joule combined with another generator only appends error 14 to CST.MsgERR; the
        ' flags are still set and the method carries on.
        If (c_GENERATEURS.Count > 1 And ft_flag_direct_joule) Then CST.MsgERR = CST.MsgERR & "14- Erreur - GENERATEUR présent avec effet joule direct cas interdit" + vbCrLf

        ft_flag_reseau_ch = False
        For k = 1 To c_GENERATEURS.Count
            If c_GENERATEURS.Item(k).fT_Type_generateur = 10 Or c_GENERATEURS.Item(k).fT_is_CH Or c_GENERATEURS.Item(k).fT_is_ECS Then
                ft_flag_reseau_ch = True
            End If
        Next

        ft_flag_PAC_CH = False
        For k = 1 To c_GENERATEURS.Count
            If c_GENERATEURS.Item(k).fT_Type_generateur = 9 And c_GENERATEURS.Item(k).fT_is_CH Then
                ft_flag_PAC_CH = True
            End If
        Next

        ft_flag_Gaz_liquide_fioul = False
        For k = 1 To c_GENERATEURS.Count
            With c_GENERATEURS.Item(k)
                ' Family 1 counts here only for subtypes above 1, which keeps the direct-joule
                ' subtype out of this flag.
                If ((.fT_Type_generateur = 1 And .fT_Spe_Type_Generateur > 1) Or .fT_Type_generateur = 3 Or .fT_Type_generateur = 7 Or .fT_Type_generateur = 8 Or _
                   .fT_Type_generateur = 6 Or .fT_Type_generateur = 2 Or .fT_Type_generateur = 5 Or .fT_Type_generateur = 4) And (.fT_is_CH Or .fT_is_ECS) Then
                    ft_flag_Gaz_liquide_fioul = True
                End If
            End With

        Next

    End Sub

    ''' <summary>
    ''' For each building and generator, stores in fi_R_recuperes the part of the generator's yearly
    ''' demand left after the building's recovered losses, then lets each generator correct its
    ''' figures. Example: yearly heating demand 1000 and recovered 150 give 0.85; a demand of 0
    ''' gives 1. The whole building amount is subtracted for each generator, and a recovered amount
    ''' above the demand gives a negative ratio.
    ''' </summary>
    Private Sub m_Ratio_de_correction_an()
        'détermination des besoins effectifs mois par mois (an)
        Dim a, b As Int16

        Dim Q_recuperes_needs_ch_B_an As Double
        Dim Q_recuperes_needs_fr_B_an As Double
        Dim tab_R() As Double
        Dim generateur As VELLATRO_GENERATEUR
        For a = 1 To fT_NB_Bat
            For b = 1 To c_GENERATEURS.Count
                generateur = c_GENERATEURS.Item(b)
                Q_recuperes_needs_ch_B_an = somme_matrice(generateur.fI_puis_a_fournir_ch_z_an, a)
                If Q_recuperes_needs_ch_B_an > 0 Then
                    ' The ratio array is read from the generator, one building cell is changed,
                    ' and the array is written back through the same member.
                    tab_R = generateur.fi_R_recuperes_ch_B_an
                    tab_R(a) = (somme_matrice(generateur.fI_puis_a_fournir_ch_z_an, a) - fI_Qg_recuperees_B_ch_an(a)) / Q_recuperes_needs_ch_B_an
                    generateur.fi_R_recuperes_ch_B_an = tab_R
                Else
                    tab_R = generateur.fi_R_recuperes_ch_B_an
                    tab_R(a) = 1
                    generateur.fi_R_recuperes_ch_B_an = tab_R
                End If
                generateur = Nothing
            Next
        Next
        '
        For a = 1 To fT_NB_Bat
            For b = 1 To c_GENERATEURS.Count
                generateur = c_GENERATEURS.Item(b)
                Q_recuperes_needs_fr_B_an = somme_matrice(generateur.fI_puis_a_fournir_fr_z_an, a)
                If Q_recuperes_needs_fr_B_an > 0 Then
                    tab_R = generateur.fi_R_recuperes_fr_B_an
                    tab_R(a) = (somme_matrice(generateur.fI_puis_a_fournir_fr_z_an, a) - fI_Qg_recuperees_B_fr_an(a)) / somme_matrice(generateur.fI_puis_a_fournir_fr_z_an, a)
                    generateur.fi_R_recuperes_fr_B_an = tab_R
                Else
                    tab_R = generateur.fi_R_recuperes_fr_B_an
                    tab_R(a) = 1
                    generateur.fi_R_recuperes_fr_B_an = tab_R

                End If
                generateur = Nothing
            Next
        Next

        'sollicitation du recuperateur de generateur
        For b = 1 To c_GENERATEURS.Count
            c_GENERATEURS.Item(b).m_Correctif_ratio_recuperation_an()
        Next

    End Sub

    ''' <summary>
    ''' Yearly storage and wall losses, computed only when heating or ECS is produced and direct
    ''' joule is off. Families 1 and 7 get storage losses; families 2 to 6 and 8 get wall losses,
    ''' plus storage losses when they produce ECS; other families add nothing. The recovered parts
    ''' are then spread over zones and buildings.
    ''' </summary>
    Sub m_Calcul_pertes_recuperees_an()
        Dim k As Int16
        'reseau primaire
        If (ft_Flag_production_ch Or fT_ECS_Flag_prod_generation) And ft_flag_direct_joule = False Then
            For k = 1 To c_GENERATEURS.Count
                With c_GENERATEURS.Item(k)
                    Select Case .fT_Type_generateur
                        Case 1, 7
                            .m_perte_stockages_an()
                        Case 2, 6, 8
                            If .fT_is_ECS Then
                                .m_perte_stockages_an()
                            End If
                            .m_perte_parois_an(fI_durecs_b_an)
                        Case 3, 4, 5

                            If .fT_is_ECS Then
                                .m_perte_stockages_an()
                            End If
                            .m_perte_parois_an(fI_durecs_b_an)
                    End Select
                End With
            Next

            ' Runs after every generator's loss method because it reads their yearly ECS network
            ' totals.
            m_Repartition_pertes_Recuperees_ECS_an()
        End If

    End Sub

    ''' <summary>
    ''' Splits each ECS generator's yearly network losses over zones by that generator's demand
    ''' share, then builds per-building recovered heating and cooling amounts.
    ''' </summary>
    Private Sub m_Repartition_pertes_Recuperees_ECS_an()
        Dim b As Int16
        Dim z As Int16
        Dim k As Int16
        Dim Cle_puiss_ecs_z As Double
        Dim tab_temp(,) As Double

        For b = 1 To fT_NB_Bat
            For z = 1 To ft_Nbzone(b)
                For k = 1 To c_GENERATEURS.Count
                    If c_GENERATEURS.Item(k).fT_is_ECS Then
                        ' Key = zone demand over the generator's total ECS demand; with no demand
                        ' the ECS surface key is used. Example: 600 and 400 kWh give 0.6 and 0.4,
                        ' so a Qgw of 50 becomes 30 and 20.
                        Cle_puiss_ecs_z = Somme_matrice2D(c_GENERATEURS.Item(k).fI_puis_a_fournir_ecs_z_an)
                        If Cle_puiss_ecs_z > 0 Then
                            Cle_puiss_ecs_z = c_GENERATEURS.Item(k).fI_puis_a_fournir_ecs_z_an(b, z) / Cle_puiss_ecs_z
                        Else
                            Cle_puiss_ecs_z = fI_ECS_Cle_surf_generation_z(b, z)
                        End If

                        ' Each of the three loss arrays is copied out of the generator, one cell
                        ' set and written back.
                        tab_temp = c_GENERATEURS.Item(k).fi_Qgw_ecs_Z_an
                        tab_temp(b, z) = c_GENERATEURS.Item(k).fi_Qgw_ecs_an * Cle_puiss_ecs_z
                        c_GENERATEURS.Item(k).fi_Qgw_ecs_Z_an = tab_temp
                        tab_temp = c_GENERATEURS.Item(k).fI_Qgw_rec_Z_an
                        tab_temp(b, z) = c_GENERATEURS.Item(k).fI_Qgw_rec_an * Cle_puiss_ecs_z
                        c_GENERATEURS.Item(k).fI_Qgw_rec_Z_an = tab_temp
                        tab_temp = c_GENERATEURS.Item(k).fI_Qgw_recupere_Z_an
                        tab_temp(b, z) = c_GENERATEURS.Item(k).fi_Qgw_recupere_an * Cle_puiss_ecs_z
                        c_GENERATEURS.Item(k).fI_Qgw_recupere_Z_an = tab_temp
                    End If
                Next
            Next
        Next

        ' Heating: for every generator, adds the building's heating-period factor from OUT times
        ' that generator's recovered network losses in the building, plus its recovered wall
        ' losses. The arrays are added to, so each call builds on earlier values until m_Init
        ' resets them.
        For b = 1 To fT_NB_Bat
            For k = 1 To c_GENERATEURS.Count
                '--------------------ch
                fI_Qg_recuperees_B_ch_an(b) = fI_Qg_recuperees_B_ch_an(b) + OUT.Get_D_chauff_bat(b) * somme_matrice(c_GENERATEURS.Item(k).fI_Qgw_recupere_Z_an, b) + c_GENERATEURS.Item(k).fI_Qpar_recupere_B_an(b)
                '------------------ch ecs
            Next
            ' When fI_durecs exceeds the vacation hours, a share of the building's recovered ECS
            ' distribution is added. The hours cancel: with d 8760 and v 2760, 6000/8760 × Q/6000
            ' = Q/8760.
            If fI_durecs - fT_duree_vacances_usage > 0 Then
                fI_Qg_recuperees_B_ch_an(b) = fI_Qg_recuperees_B_ch_an(b) + OUT.Get_D_chauff_bat(b) * ((fI_durecs - fT_duree_vacances_usage) / 8760) * (fI_ECS_Qdwrec_generation_b_an(b) / (fI_durecs - fT_duree_vacances_usage))
            End If
        Next
        ' Cooling uses the cooling-period factor and has no wall-loss term.
        For b = 1 To fT_NB_Bat
            For k = 1 To c_GENERATEURS.Count
                fI_Qg_recuperees_B_fr_an(b) = fI_Qg_recuperees_B_fr_an(b) + OUT.Get_periode_refroid(b) * somme_matrice(c_GENERATEURS.Item(k).fI_Qgw_recupere_Z_an, b)
            Next
            If fI_durecs - fT_duree_vacances_usage > 0 Then
                fI_Qg_recuperees_B_fr_an(b) = fI_Qg_recuperees_B_fr_an(b) + OUT.Get_periode_refroid(b) * ((fI_durecs - fT_duree_vacances_usage) / 8760) * (fI_ECS_Qdwrec_generation_b_an(b) / (fI_durecs - fT_duree_vacances_usage))

            End If
        Next

    End Sub

    ''' <summary>
    ''' Reports each building's yearly heating demand for generators in Mode_production 1, 3 or 4 to
    ''' OUT under the generator's Energie_ch; nothing is computed here.
    ''' </summary>
    Sub m_Sortie_EF_CHAUFFAGE_an()
        'energie pour information
        Dim b As Int16
        Dim k As Int16
        For k = 1 To c_GENERATEURS.Count
            With (c_GENERATEURS.Item(k))
                If .Mode_production = 1 Or .Mode_production = 3 Or .Mode_production = 4 Or .Mode_production = 4 Then
                    For b = 1 To fT_NB_Bat
                        OUT.Add_Generation_EF_CH_KiloWatt(b, OUT.p_chauffage, .Energie_ch, somme_matrice(.fI_puis_a_fournir_ch_z_an, b))

                    Next
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Yearly consumption. In the direct-joule case generator 1 alone gets its electric
    ''' consumption, energy set to OUT.e_Elec and conversion ratio 1. Otherwise heating and ECS,
    ''' then cooling consumption are computed per family, auxiliaries are added for generators that
    ''' are neither family 9 nor cooling, and primary energy is derived for every generator. Both
    ''' paths end with each generator's yearly outputs.
    ''' </summary>
    Sub m_Calcul_Consommation_an()
        Dim b As Int16
        Dim k As Int16
        '-detection generateur direct effet joule
        If ft_flag_direct_joule Then


            c_GENERATEURS.Item(1).m_Consommation_Energie_primaire_effet_joule_an()
            c_GENERATEURS.Item(1).Energie_ch = OUT.e_Elec
            c_GENERATEURS.Item(1).fT_Rconv_CH = 1

        Else


            If (ft_Flag_production_ch Or fT_ECS_Flag_prod_generation) Then

                m_Calcul_Consommation_Autres_generateurs_ch_an()
                For k = 1 To c_GENERATEURS.Count
                    ' Compares the family fT_Type_generateur, so heat pumps are left out.
                    ' Cooling generators are left out.
                    If c_GENERATEURS.Item(k).fT_Type_generateur <> 9 And c_GENERATEURS.Item(k).fT_is_FR = False Then
                        c_GENERATEURS.Item(k).m_consommation_auxilliaires_GENERATEUR_COMBUSTION_ch_ecs_an()
                    End If
                Next

            End If

            If ft_Flag_production_fr Then
                m_Calcul_Consommation_Autres_generateurs_fr_an()
            End If

            For k = 1 To c_GENERATEURS.Count
                ' Runs after the consumption calls above so each generator's primary energy uses
                ' its final consumption.
                c_GENERATEURS.Item(k).m_calcul_Energie_primaire_an()

            Next


        End If


        '=======================================================================================
        '-----sorties
        '-------------consommation-----------------------------------------
        For b = 1 To c_GENERATEURS.Count
            c_GENERATEURS.Item(b).m_Sorties_an()
        Next


    End Sub

    ''' <summary>
    ''' Yearly heating and ECS consumption by family: families 1 to 8 call the combustion method
    ''' with fI_durecs and the management type, family 10 calls the network method and gets ratios
    ''' of 1, and family 9 derives its heating conversion ratio from demand and consumption.
    ''' </summary>
    Private Sub m_Calcul_Consommation_Autres_generateurs_ch_an()
        Dim k As Int16
        Dim b As Int16
        Dim z As Int16
        Dim i As Int16
        Dim j As Int16
        Dim A_Qar As Double
        Dim A_PY As Double
        Dim Q_chauff_sc_ar_z_an(,) As Double
        For k = 1 To c_GENERATEURS.Count
            With c_GENERATEURS.Item(k)
                If .fT_is_CH Or .fT_is_ECS Then
                    Select Case .fT_Type_generateur
                        '-------------générateur combustion------------------------------------
                        Case 1, 2, 3, 4, 5, 6, 7, 8
                            .m_Consommation_gaz_fioul_liquide_an(Me.fI_durecs, Me.c_Type_gestion)
                        Case 9 'PAC
                            'calcul de consommation de pac
                            'COP consommé venat du recup
                            If .fi_COP_CONSO_an > 0 Then
                                ' Bounds come from the consumption array, and the loops start at
                                ' 1. Each cell is scaled by its building's recovery ratio, then
                                ' Rconv_CH = total demand / (scaled consumption + circulation).
                                ' Example: demand 1200, consumption 400 × 0.9 = 360 and
                                ' circulation 40 give 1200 / 400 = 3.
                                b = UBound(.fI_consommation_ch_z_an, 1)
                                z = UBound(.fI_consommation_ch_z_an, 2)
                                A_Qar = 0
                                A_PY = 0
                                For i = 1 To b
                                    For j = 1 To z
                                        Q_chauff_sc_ar_z_an = .fI_consommation_ch_z_an
                                        Q_chauff_sc_ar_z_an(i, j) = Q_chauff_sc_ar_z_an(i, j) * .fi_R_recuperes_ch_B_an(i)
                                        .fI_consommation_ch_z_an = Q_chauff_sc_ar_z_an
                                        A_Qar = A_Qar + .fI_consommation_ch_z_an(i, j) + .fI_Consommation_Qcirg_z_an(i, j)
                                        A_PY = A_PY + .fI_puis_a_fournir_ch_z_an(i, j)
                                    Next
                                Next
                                .fT_Rconv_CH = A_PY / A_Qar
                            End If

                        Case 10
                            .m_Consommation_Energie_reseau_chaleur_an()
                            .fT_Rconv_CH = 1
                            .fT_Rconv_ECS = 1

                    End Select

                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Cooling consumption: a family-9 generator with positive EER consumption gets Rconv_FR =
    ''' fi_EER_EF_an / fi_EER_CONSO_an, so 3.0 / 2.5 gives 1.2; family 10 calls the cooling-network
    ''' method; other families are left as they are.
    ''' </summary>
    Private Sub m_Calcul_Consommation_Autres_generateurs_fr_an()

        Dim k As Int16
        For k = 1 To c_GENERATEURS.Count
            With c_GENERATEURS.Item(k)
                If .fT_is_FR Then
                    Select Case .fT_Type_generateur
                        '-------------pac------------------------------------
                        Case 9
                            'calcul de consommation de pac
                            If .fi_EER_CONSO_an > 0 Then
                                .fT_Rconv_FR = .fi_EER_EF_an / .fi_EER_CONSO_an
                            End If

                        Case 10
                            .m_Consommation_Energie_reseau_refroidissement_an()

                    End Select

                End If
            End With
        Next

    End Sub

    'multimode

    Private Sub m_Reattribution_Par_Batiment_generateur_autres()
        ' Spreads the step's recovered and storage losses over zones. With heating or ECS demand,
        ' a zone's share is the sum of its heating and ECS keys over the number of active flags:
        ' with both set, keys 0.3 and 0.5 give 0.4, and since each key set sums to 1 the shares
        ' still sum to 1. Otherwise combined heating and ECS surfaces are used, and with no
        ' surface the cells stay as they were.
        Dim z As Int16
        Dim b As Int16
        For b = 1 To fT_NB_Bat
            For z = 1 To ft_Nbzone(b)

                ' Recoverable cooling distribution is subtracted from heating distribution for the
                ' zone.
                fi_Q_recuperable(b, z) = fI_Pdis_recuperable_ch(b, z) - fI_Pdis_recuperable_fr(b, z)
                If fI_Flag_bat_ch = 1 Or fI_ECS_Flag_bat_generation = 1 Then

                    fI_Qrecuperee_generation_an(b, z) = fI_perte_recuperee * (fI_Cle_Bat_ch(b, z) + fI_ECS_Cle_puiss_generation_z(b, z)) / (fI_Flag_bat_ch + fI_ECS_Flag_bat_generation)
                    ' Storage losses add up over the steps, whereas the recovered share above is
                    ' replaced.
                    fI_Perte_totale_stockages_generateurs_an(b, z) = fI_Perte_totale_stockages_generateurs_an(b, z) + fI_perte_stockages * (fI_Cle_Bat_ch(b, z) + fI_ECS_Cle_puiss_generation_z(b, z)) / (fI_Flag_bat_ch + fI_ECS_Flag_bat_generation)
                Else

                    If (fT_ECS_Surf_tot + fT_surf_ch_tot) > 0 Then
                        fI_Qrecuperee_generation_an(b, z) = fI_perte_recuperee * (fI_ECS_Surf_z(b, z) + fI_Surface_ch(b, z)) / (fT_ECS_Surf_tot + fT_surf_ch_tot)
                        fI_Perte_totale_stockages_generateurs_an(b, z) = fI_Perte_totale_stockages_generateurs_an(b, z) + fI_perte_stockages * (fI_ECS_Surf_z(b, z) + fI_Surface_ch(b, z)) / (fT_ECS_Surf_tot + fT_surf_ch_tot)
                    End If

                End If


            Next
        Next

    End Sub

    ''' <summary>
    ''' Direct-joule step: adds each zone's gross heating energy to generator 1's yearly demand,
    ''' reports it, and zeroes recovered, generation and storage losses, heating distribution and
    ''' the ECS step and run figures, since the split among generators is skipped in this case.
    ''' </summary>
    Private Sub m_cumul_energie_fournir_effet_joule_direct()
        Dim b As Int16
        Dim z As Int16
        Dim temp(,) As Double
        For b = 1 To fT_NB_Bat
            For z = 1 To ft_Nbzone(b)
                temp = c_GENERATEURS.Item(1).fI_puis_a_fournir_ch_z_an
                temp(b, z) = temp(b, z) + fI_En_a_fournir_ch(b, z) 'effet joule direct
                c_GENERATEURS.Item(1).fI_puis_a_fournir_ch_z_an = temp
                If CLIMAT.FLAG_ENV_ThE Then
                    OUT.Add_Energies_requises(b, z, OUT.p_chauffage, fI_En_a_fournir_ch(b, z))
                End If

                ' Energie recuperer stockage ballon ecs generateur
                fi_Q_recuperable(b, z) = 0
                fI_Qrecuperee_generation_an(b, z) = 0
                fI_Perte_totale_generation(b, z) = 0
                fI_Perte_totale_paroi_generateurs(b, z) = 0
                fI_Perte_totale_stockages_generateurs_an(b, z) = 0

                'energie disponible pont ch fr  ecs

                fI_Pdis_recuperable_ch(b, z) = 0
                fI_Pdis_perdu_ch(b, z) = 0
                fI_ECS_Qdw_generation_z_h(b, z) = 0
                fI_ECS_Qdw_generation_b_h(b) = 0
                fI_ECS_Qdw_generation_h = 0
                fI_ECS_Qdw_generation_z_an(b, z) = 0
                fI_ECS_Qdw_generation_b_an(b) = 0
                fI_ECS_Qdw_generation_an = 0
                fI_ECS_Qdwrec_generation_z_h(b, z) = 0
                fI_ECS_Qdwrec_generation_b_h(b) = 0
                fI_ECS_Qdwrec_generation_h = 0
                fI_ECS_Qdwrec_generation_z_an(b, z) = 0
                fI_ECS_Qdwrec_generation_b_an(b) = 0
                fI_ECS_Qdwrec_generation_an = 0

            Next
        Next

    End Sub
    ''' <summary>
    ''' Sets the generation operating temperature from the generators' highest minimum, fT_Twm and a
    ''' floor of 20. Example: minima up to 35 and fT_Twm 45 give 45 in both modes; with
    ''' Gestion_Temperature 1 the minimum also becomes 45, otherwise it stays 35. When a family-10
    ''' generator exists, a network temperature Tw100 is also computed and given to every generator.
    ''' </summary>
    Sub m_Calcul_la_temperature_de_fonctionnement_de_la_génération_fin()

        'détermination de la température de départ
        '*********************************************************
        'la température de marche chauffage TW_hg
        '********************************************************
        '1ere etape déterminer Tmin de generateur
        Dim k As Int16
        Dim generateur As VELLATRO_GENERATEUR
        For k = 1 To c_GENERATEURS.Count
            generateur = c_GENERATEURS.Item(k)
            fT_Tmin = Max(generateur.fI_Tmin, fT_Tmin)
            generateur = Nothing
        Next

        'gestion type T forced

        If Gestion_Temperature = 1 Then
            ' In this mode the minimum is raised to the operating temperature, so generators
            ' receive one value for both.
            fI_Twhg = Max(fT_Twm, fT_Tmin)
            fI_Twhg = Max(fI_Twhg, 20)
            fT_Tmin = fI_Twhg
        Else

            fT_Tmin = Max(fT_Tmin, 20)
            fI_Twhg = Max(fT_Tmin, fT_Twm)

        End If
        'si presence de reseau cette dernière Twhg  = twhg generateur
        Dim flag_presence_reseau As Boolean
        flag_presence_reseau = False
        For k = 1 To c_GENERATEURS.Count
            If c_GENERATEURS.Item(k).fT_Type_generateur = 10 Then
                flag_presence_reseau = True
            End If
        Next

        If flag_presence_reseau Then
            Dim Tw100 As Double
            ' When running and Gestion_Temperature is not 1, phase 2 uses fT_Twm and other steps
            ' interpolate between fT_Twm and 20 according to CLIMAT.Tei relative to CLIMAT.Teb.
            ' Example: fT_Twm 60, Teb −5 and Tei 7.5 give 60 + 12.5/25 × (−40) = 40. A stopped
            ' generation gives 20.
            If fI_flag_marche = 1 Then
                If Gestion_Temperature = 1 Then
                    For k = 1 To c_GENERATEURS.Count
                        generateur = c_GENERATEURS.Item(k)
                        Tw100 = Max(generateur.fI_Tmin, Tw100)
                        generateur = Nothing
                    Next

                    Tw100 = Max(fT_Tmin, fT_Twm)

                Else
                    If fI_flag_phase_max_ch = 2 Then
                        Tw100 = fT_Twm
                    Else
                        Tw100 = fT_Twm + (CLIMAT.Tei - CLIMAT.Teb) / (20 - CLIMAT.Teb) * (20 - fT_Twm)
                    End If
                    Tw100 = Max(fT_Tmin, Tw100)
                End If
                Tw100 = Max(Tw100, 20)
            Else
                Tw100 = 20
            End If
            For k = 1 To c_GENERATEURS.Count
                ' Every generator receives the same network temperature.
                c_GENERATEURS.Item(k).fT_TWh_ss = Tw100
            Next

        End If
        '--------------------------
        For k = 1 To c_GENERATEURS.Count
            ' Every generator gets the same regulation flag, T100, minimum and operating
            ' temperature.
            With c_GENERATEURS.Item(k)
                If Gestion_Temperature > 1 Then
                    .fT_Regulation = 1
                Else
                    .fT_Regulation = 0
                End If
                c_GENERATEURS.Item(k).fT_T100 = fI_Twhg
                c_GENERATEURS.Item(k).fI_Tmin = fT_Tmin
                c_GENERATEURS.Item(k).fT_Twhg = fI_Twhg

            End With
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds the heating, cooling and ECS production flags from the generators' fT_is flags;
    ''' they are cleared first, so a kind that no generator produces any more ends up False.
    ''' </summary>
    Private Sub m_Mode_production_globale()
        Dim k As Int16
        ft_Flag_production_ch = False
        ft_Flag_production_fr = False
        fT_ECS_Flag_prod_generation = False

        For k = 1 To c_GENERATEURS.Count
            With c_GENERATEURS.Item(k)
                If .fT_is_CH Then
                    ft_Flag_production_ch = True
                End If
                If .fT_is_FR Then
                    ft_Flag_production_fr = True
                End If
                If .fT_is_ECS Then
                    fT_ECS_Flag_prod_generation = True
                End If

            End With
        Next
    End Sub

    ''' <summary>
    ''' Prepares heating cascade data when combustion-family generators heat: dimensioning ratio,
    ''' each generator's share of nominal power and, for ten load classes, the global share,
    ''' supplied part, weighted part, load rate and weights. The loops start at generator 2 when
    ''' generator 1 has fT_is_PACBE or fT_is_FRIGO, which keeps it outside the cascade.
    ''' </summary>
    Public Sub m_init_cascade_ch()
        Dim z As Int16
        Dim b As Int16
        Dim k As Int16
        Dim CHAUFFAGE_NB_CASCADE As Int16
        Dim Pente() As Double
        Dim ratio_Pnom() As Double
        Dim Ratio_PCC_ch_z_temp() As Double

        Dim part_global() As Double
        Dim part_temp() As Double
        Dim epartiel() As Double
        Dim coef_pond_part() As Double
        Dim TxCharg() As Double

        If ft_Flag_production_ch And ft_flag_direct_joule = False Then
            'calcul du PCC100 GLOBAL
            For b = 1 To UBound(fi_PCC100_partiel, 1)
                For z = 1 To UBound(fi_PCC100_partiel, 2)
                    fT_PCC100_Total_ch = fT_PCC100_Total_ch + fi_PCC100_partiel(b, z)
                Next
            Next

            If (ft_flag_Gaz_liquide_fioul And ft_Flag_production_ch) Or (ft_flag_Gaz_liquide_fioul And ft_Flag_production_ch And ft_flag_PAC_CH) Then

                'prise en compte de la pac bivalent ou de la pac frigo en mode combustion
                CHAUFFAGE_NB_CASCADE = IIf(c_GENERATEURS.Item(1).fT_is_PACBE Or c_GENERATEURS.Item(1).fT_is_FRIGO, 2, 1)

                'calcul du dimension ELEC elec
                If fT_PCC100_Total_ch > 0 Then
                    ' Example: 30 kW nominal against 40 kW PCC100 gives 0.75, under 1, so alert 12
                    ' is raised. With a PCC100 total of 0 the ratio keeps its previous value.
                    fT_CdimRef = fT_Pnom_totale_ch / fT_PCC100_Total_ch
                    If fT_CdimRef < 1 Then
                        OUT.m_Flag_ALERTE(12)
                    End If

                    ' Only generators from the cascade start index receive the dimensioning ratio.
                    For k = CHAUFFAGE_NB_CASCADE To c_GENERATEURS.Count
                        c_GENERATEURS.Item(k).fT_Cdimref_ch = fT_CdimRef
                    Next
                End If


                For k = CHAUFFAGE_NB_CASCADE To c_GENERATEURS.Count
                    With c_GENERATEURS.Item(k)
                        If .Mode_production = 1 Or .Mode_production = 3 Or .Mode_production = 4 Or .Mode_production = 4 Then

                            'Cascade

                            If fT_Pnom_totale_ch > 0 Then

                                If c_GENERATEURS.Item(1).fT_is_PACBE = False And c_GENERATEURS.Item(1).fT_is_FRIGO = False Then
                                    ' Share of heating nominal power; when generator 1 is outside
                                    ' the cascade, its power is removed from the denominator.
                                    ' Example: 20 kW out of a 50 kW total, with generator 1 at 10
                                    ' kW, gives 20 / 40 = 0.5.
                                    .fT_ratio_Pnom = (.fT_Pn * .Nb_identique) / fT_Pnom_totale_ch
                                Else
                                    .fT_ratio_Pnom = (.fT_Pn * .Nb_identique) / (fT_Pnom_totale_ch - c_GENERATEURS.Item(1).fT_Pn * c_GENERATEURS.Item(1).Nb_identique)
                                End If


                            End If


                        End If
                        ' Occupation and Ind_VC_HVC go to every generator from the start index,
                        ' whatever its Mode_production.
                        .m_occupation(fT_occupation)
                        .fT_Ind_VC_HVC = Ind_VC_HVC
                    End With
                Next


                ReDim Pente(10)
                ReDim ratio_Pnom(10)
                For k = 1 To 10
                    ' Ten load classes at 0.05, 0.15 up to 0.95; classes 1 to 9 are divided by
                    ' fT_CdimRef and class 10 is fixed at 0.95. Example: fT_CdimRef 1.25 gives
                    ' 0.04 for class 1 and 0.36 for class 5. When fT_CdimRef is 0 or less, all ten
                    ' stay 0.
                    Pente(k) = 0.05 + (k - 1) * 0.1
                    If fT_CdimRef > 0 Then
                        If (k < 10) Then
                            ratio_Pnom(k) = Pente(k) / fT_CdimRef
                        Else
                            ratio_Pnom(10) = 0.95
                        End If
                    End If

                Next
                '                   FT_GESTION_SEQ = 0 selon cascade

                Select Case c_Type_gestion
                    Case 0
                        'transfert des parts GLOBAL au prorata
                        'on récupère les Pent elec opti

                        Dim NBpente_eg As Int16 = 0

                        ' Proportional mode: each class is split by the number of identical units
                        ' among generators in Mode_production 1, 3 or 4. Example: 1 and 3 units
                        ' with a class ratio of 0.4 give 0.1 and 0.3.
                        For k = CHAUFFAGE_NB_CASCADE To GENERATEURS.Count

                            If GENERATEURS.Item(k).Mode_production = 1 Or GENERATEURS.Item(k).Mode_production = 3 Or GENERATEURS.Item(k).Mode_production = 4 Or GENERATEURS.Item(k).Mode_production = 4 Then
                                NBpente_eg = NBpente_eg + 1 * GENERATEURS.Item(k).Nb_identique
                            End If

                        Next
                        For k = CHAUFFAGE_NB_CASCADE To GENERATEURS.Count


                            ReDim part_global(10)
                            For z = 1 To 10


                                part_global(z) = ratio_Pnom(z) * GENERATEURS.Item(k).Nb_identique / NBpente_eg

                            Next

                            GENERATEURS.Item(k).fT_Part_Global_ch = part_global.Clone


                        Next

                    Case 1

                        'CascadeZERO
                        'Répartition par priorité 
                        'Nous appliquons la repartition generateur par generateur

                        ReDim Ratio_PCC_ch_z_temp(10)
                        ' Priority mode: per class, the first generator takes up to its nominal
                        ' share and each next one takes from what remains; the remainders restart
                        ' from the class ratios on the first generator. Example: a class of 0.6
                        ' with shares 0.5 and 0.5 gives 0.5 and 0.1.
                        For k = CHAUFFAGE_NB_CASCADE To GENERATEURS.Count
                            'dans un premier temps
                            ReDim part_global(10)

                            For z = 1 To 10
                                If k = CHAUFFAGE_NB_CASCADE Then
                                    Ratio_PCC_ch_z_temp(z) = ratio_Pnom(z)
                                End If
                                part_global(z) = Min(Ratio_PCC_ch_z_temp(z), GENERATEURS.Item(k).fT_ratio_Pnom)

                                Ratio_PCC_ch_z_temp(z) = Ratio_PCC_ch_z_temp(z) - Min(Ratio_PCC_ch_z_temp(z), GENERATEURS.Item(k).fT_ratio_Pnom)
                            Next

                            GENERATEURS.Item(k).fT_Part_Global_ch = part_global.Clone
                        Next

                End Select
                'affectation du coef de pond pour la global et fourni
                For k = CHAUFFAGE_NB_CASCADE To GENERATEURS.Count


                    ' Supplied part per class = global share / class ratio, and 0 where the class
                    ' ratio is 0. Example: 0.1 of 0.4 gives 0.25.
                    ReDim part_temp(10)
                    For z = 1 To 10
                        If ratio_Pnom(z) > 0 Then
                            part_temp(z) = GENERATEURS.Item(k).fT_Part_Global_ch(z) / ratio_Pnom(z)
                        Else
                            part_temp(z) = 0
                        End If
                    Next

                    GENERATEURS.Item(k).fT_Part_Fourni_ch = part_temp.Clone

                    GENERATEURS.Item(k).fT_Part_Global_totale_ch = 0
                    ReDim epartiel(10)

                    ' Weighted parts use the generator's fT_coef_pond_ch; their total is also kept
                    ' in the _old field, which m_Part_a_fournir_THERMOFRIGOPOMPE later scales.
                    For z = 1 To 10

                        epartiel(z) = GENERATEURS.Item(k).fT_Part_Fourni_ch(z) * GENERATEURS.Item(k).fT_coef_pond_ch(z)
                        GENERATEURS.Item(k).fT_Part_Global_totale_ch = GENERATEURS.Item(k).fT_Part_Global_totale_ch + epartiel(z)



                    Next

                    GENERATEURS.Item(k).fT_Epartiel_ch = epartiel.Clone

                    GENERATEURS.Item(k).fT_Part_Global_totale_ch_old = GENERATEURS.Item(k).fT_Part_Global_totale_ch

                    'Cle de répartition pour la gestion globale depuis @cascade
                    ReDim TxCharg(10)
                    ' Load rate per class = global share / the generator's nominal share, capped
                    ' at 1 only when there are several generators. Example: 0.3 of 0.5 gives 0.6.
                    For z = 1 To 10
                        If GENERATEURS.Item(k).fT_ratio_Pnom > 0 Then


                            If GENERATEURS.Count > 1 Then
                                TxCharg(z) = Min(1, GENERATEURS.Item(k).fT_Part_Global_ch(z) / GENERATEURS.Item(k).fT_ratio_Pnom)
                            Else
                                TxCharg(z) = GENERATEURS.Item(k).fT_Part_Global_ch(z) / GENERATEURS.Item(k).fT_ratio_Pnom
                            End If

                        Else
                            TxCharg(z) = 0
                        End If

                    Next

                    GENERATEURS.Item(k).fT_TxCharg_ch = TxCharg.Clone


                    ReDim coef_pond_part(10)
                    ' Weights are each class's weighted part over their total, so they sum to 1
                    ' when the total is positive and are all 0 otherwise.
                    For z = 1 To 10

                        If GENERATEURS.Item(k).fT_Part_Global_totale_ch > 0 Then
                            coef_pond_part(z) = GENERATEURS.Item(k).fT_Epartiel_ch(z) / GENERATEURS.Item(k).fT_Part_Global_totale_ch

                        Else
                            coef_pond_part(z) = 0
                        End If

                    Next

                    GENERATEURS.Item(k).fT_R_generateur = coef_pond_part.Clone
                Next
                'cas ou cascade 
                For k = CHAUFFAGE_NB_CASCADE To GENERATEURS.Count

                    ' Cascade generators are those in Mode_production 1, 3 or 4 from the start
                    ' index.
                    If GENERATEURS.Item(k).Mode_production = 1 Or GENERATEURS.Item(k).Mode_production = 3 Or GENERATEURS.Item(k).Mode_production = 4 Or GENERATEURS.Item(k).Mode_production = 4 Then
                        GENERATEURS.Item(k).fT_is_cascade_GFL = True

                    End If
                Next


            End If



        End If
    End Sub
    ''' <summary>
    ''' Sums heating, cooling and ECS surfaces over all zones and turns each zone into its share of
    ''' the total, or 0 when the total is 0. Example: 100 and 300 m² give 0.25 and 0.75. The totals
    ''' are added to and only m_Init resets them, so a second call without m_Init doubles the totals
    ''' and halves the keys.
    ''' </summary>
    Friend Sub m_init_ch_fr_ecs()
        'calcul de ratio de surface des zones pour repartition entre systeme
        Dim z As Int16
        Dim b As Int16
        For b = 1 To fT_NB_Bat
            For z = 1 To ft_Nbzone(b)
                fT_surf_fr_tot = fT_surf_fr_tot + fI_Surface_fr(b, z)
                fT_surf_ch_tot = fT_surf_ch_tot + fI_Surface_ch(b, z)
                fT_ECS_Surf_tot = fT_ECS_Surf_tot + fI_ECS_Surf_z(b, z)
            Next
        Next
        For b = 1 To fT_NB_Bat
            For z = 1 To ft_Nbzone(b)

                If fT_surf_ch_tot > 0 Then
                    Me.fI_Cle_Zone_Surf_ch(b, z) = fI_Surface_ch(b, z) / fT_surf_ch_tot
                Else
                    Me.fI_Cle_Zone_Surf_ch(b, z) = 0
                End If
                If fT_ECS_Surf_tot > 0 Then
                    Me.fI_ECS_Cle_surf_generation_z(b, z) = fI_ECS_Surf_z(b, z) / fT_ECS_Surf_tot
                Else
                    Me.fI_ECS_Cle_surf_generation_z(b, z) = 0
                End If


                If fT_surf_fr_tot > 0 Then
                    fI_Cle_Zone_Surf_fr(b, z) = fI_Surface_fr(b, z) / fT_surf_fr_tot
                Else

                    fI_Cle_Zone_Surf_fr(b, z) = 0
                End If
            Next
        Next
    End Sub


    ''' <summary>
    ''' Sizes every network, requirement, key and ECS array to (nb, ft_NbzoneMax), which must
    ''' already be set, and zeroes the ECS scalar totals, so all run accumulations of ECS figures
    ''' restart here.
    ''' </summary>
    Friend Sub m_Init_reseau(ByRef nb As Int16)
        '-----------------------------déclaration des variables générateur energie à fournir
        ReDim fi_PCC100_partiel(nb, ft_NbzoneMax)
        ReDim fi_Q_recuperable(nb, ft_NbzoneMax)
        ReDim fI_Platent(nb, ft_NbzoneMax)
        ReDim fI_En_Requis_ch(nb, ft_NbzoneMax)
        ReDim fI_En_Requis_fr(nb, ft_NbzoneMax)
        ReDim fI_En_Requis_fr_Latent(nb, ft_NbzoneMax)
        ReDim fI_En_Requis_CTA_ch(nb, ft_NbzoneMax)
        ReDim fI_En_Requis_CTA_fr(nb, ft_NbzoneMax)
        ReDim fI_En_Requis_fr_CTA_latent(nb, ft_NbzoneMax)
        ReDim fI_En_a_fournir_ch(nb, ft_NbzoneMax)
        ReDim fI_En_a_fournir_fr(nb, ft_NbzoneMax)
        ReDim fI_En_a_fournir_fr_Latent(nb, ft_NbzoneMax)


        ReDim fI_ECS_Surf_z(nb, ft_NbzoneMax)

        ReDim fI_Surface_ch(nb, ft_NbzoneMax)
        ReDim fI_Surface_fr(nb, ft_NbzoneMax)
        Dim z As Int16
        Dim b As Int16
        Dim Nbr_reseau_b_z_ch(,) As Int16
        Dim Nbr_reseau_b_z_fr(,) As Int16
        ReDim Nbr_reseau_b_z_ch(nb, ft_NbzoneMax)
        ReDim Nbr_reseau_b_z_fr(nb, ft_NbzoneMax)

        ReDim fI_Pdis_perdu_ch(nb, ft_NbzoneMax)
        ReDim fI_Pdis_recuperable_ch(nb, ft_NbzoneMax)
        ReDim fI_Caux_Circ_ch(nb, ft_NbzoneMax)
        ReDim fI_Pdis_perdu_fr(nb, ft_NbzoneMax)
        ReDim fI_Pdis_recuperable_fr(nb, ft_NbzoneMax)
        ReDim fI_Caux_Circ_fr(nb, ft_NbzoneMax)

        ReDim fI_Cle_Bat_ch(nb, ft_NbzoneMax)
        ReDim fI_ECS_Cle_puiss_generation_z(nb, ft_NbzoneMax)
        ReDim fI_Cle_Bat_fr(nb, ft_NbzoneMax)

        ReDim fI_Cle_Zone_Surf_fr(nb, ft_NbzoneMax)
        ReDim fI_Cle_Zone_Surf_ch(nb, ft_NbzoneMax)
        ReDim fI_ECS_Cle_surf_generation_z(nb, ft_NbzoneMax)

        ReDim fI_ECS_Qw_generation_z_h(nb, ft_NbzoneMax)
        ReDim fI_ECS_Qw_generation_b_h(nb)
        fI_ECS_Qw_generation_h = 0
        ReDim fI_ECS_Qw_generation_z_an(nb, ft_NbzoneMax)
        ReDim fI_ECS_Qw_generation_b_an(nb)
        fI_ECS_Qw_generation_an = 0
        '-ECS--------------------------ELECtricite------------------------------------------------
        ReDim fI_ECS_Qdw_generation_z_h(nb, ft_NbzoneMax)
        ReDim fI_ECS_Qdw_generation_b_h(nb)
        fI_ECS_Qdw_generation_h = 0
        ReDim fI_ECS_Qdw_generation_z_an(nb, ft_NbzoneMax)
        ReDim fI_ECS_Qdw_generation_b_an(nb)
        fI_ECS_Qdw_generation_an = 0
        'ECS Energie recuperer
        ReDim fI_ECS_Qdwrec_generation_z_h(nb, ft_NbzoneMax)
        ReDim fI_ECS_Qdwrec_generation_b_h(nb)
        fI_ECS_Qdwrec_generation_h = 0
        ReDim fI_ECS_Qdwrec_generation_z_an(nb, ft_NbzoneMax)
        ReDim fI_ECS_Qdwrec_generation_b_an(nb)
        fI_ECS_Qdwrec_generation_an = 0
        ' ECS pertes_reseau
        ReDim fI_ECS_Qgw_generation_z_an(nb, ft_NbzoneMax)
        fI_ECS_Qgw_generation_an = 0
        ReDim fI_ECS_Qgwrec_generation_z_an(nb, ft_NbzoneMax)
        fI_ECS_Qgwrec_generation_an = 0

        For b = 1 To nb
            For z = 1 To ft_NbzoneMax
                fI_Cle_Bat_ch(b, z) = 0
                fI_ECS_Cle_puiss_generation_z(b, z) = 0
                fI_Cle_Bat_fr(b, z) = 0


            Next
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Start of a step. On the first simulation step it copies weekly ECS durations into every ECS
    ''' storage, fixes the operating temperature and computes the network UL values where surfaces
    ''' exist; every step it initialises the network and generators, rebuilds the heating nominal
    ''' total and zeroes the step totals and per-zone needs. Run totals ending in _an are left as
    ''' they are.
    ''' </summary>
    Friend Sub m_INIT_Pas_En_Cours()
        Dim b As Int16
        Dim z As Int16
        Dim k As Int16


        If CLIMAT.T_simul = 1 Then

            For k = 1 To c_GENERATEURS.Count
                'calcule la température de départ de consigne pour le mois en cours

                For b = 1 To c_GENERATEURS.Item(k).STOCKAGES_ECS.Count
                    ' Each storage receives the same array object as this class, not a copy.
                    c_GENERATEURS.Item(k).STOCKAGES_ECS.Item(b).fT_Duree_Hebdo_ecs_z = fT_Duree_Hebdo_ecs_z

                Next
                'ca dépend du type de stockage pourles capacités
                'affeccte le Flag durée si le stockage est dans la période

            Next

            m_Calcul_la_temperature_de_fonctionnement_de_la_génération_fin()
            If fT_Reseau_Inter_Existe Then
                ' Relies on m_init_ch_fr_ecs having summed the surfaces; with zero surface no UL
                ' is computed for that kind.
                If (fT_surf_ch_tot > 0) Then
                    c_Reseau_Inter.m_Calcul_UL_ch()
                End If

                If (fT_surf_fr_tot > 0) Then
                    c_Reseau_Inter.m_Calcul_UL_fr()
                End If
            End If

        End If
        If fT_Reseau_Inter_Existe Then
            c_Reseau_Inter.m_INIT_Pas_En_Cours()

        End If


        fI_Tdep_max_ch = 0
        ' Start values chosen so the first network figures replace them through Max and Min.
        fI_Tret_min_ch = 99999
        fT_Pnom_totale_ch = 0

        For b = 1 To c_GENERATEURS.Count
            c_GENERATEURS.Item(b).m_INIT_Pas_En_Cours()
            ' The total is read after each generator's own step initialisation and counts
            ' Mode_production 1, 3 or 4, not fT_is_CH as in m_Init.
            If c_GENERATEURS.Item(b).Mode_production = 1 Or c_GENERATEURS.Item(b).Mode_production = 3 Or c_GENERATEURS.Item(b).Mode_production = 4 Or c_GENERATEURS.Item(b).Mode_production = 4 Then
                fT_Pnom_totale_ch = fT_Pnom_totale_ch + c_GENERATEURS.Item(b).fT_Pn * c_GENERATEURS.Item(b).Nb_identique

            End If
        Next
        fI_puis_a_fournir_Total_ch = 0
        fI_puis_a_fournir_Total_fr = 0
        fI_ECS_Puiss_generation_an = 0
        fI_consommation_generation_ch = 0
        fI_consommation_generation_fr = 0
        fI_consommation_generation_Aux = 0

        fI_Energie_primaire_generation_ch = 0
        fI_Energie_primaire_generation_fr = 0
        fI_Energie_primaire_generation_Aux = 0

        fI_perte_recuperee = 0
        fI_perte_generation = 0
        fI_perte_paroi_generateurs = 0
        fI_perte_stockages = 0

        ' The heating phase flag is reset here, so the four-step hold only starts when it is set
        ' to 2 after this method and before the charge step.
        fI_flag_phase_max_ch = 0
        For b = 1 To fT_NB_Bat
            For z = 1 To ft_Nbzone(b)


                fI_Platent(b, z) = 0
                fI_En_Requis_ch(b, z) = 0
                fI_En_Requis_fr(b, z) = 0
                fI_En_a_fournir_ch(b, z) = 0
                fI_En_a_fournir_fr(b, z) = 0
                fI_En_Requis_fr_Latent(b, z) = 0
                fI_En_a_fournir_fr_Latent(b, z) = 0
                'energie recuperable
                fi_Q_recuperable(b, z) = 0
                'Besoin CTA
                fI_En_Requis_CTA_fr(b, z) = 0
                fI_En_Requis_CTA_ch(b, z) = 0
                fI_En_Requis_fr_CTA_latent(b, z) = 0
                'energie disponible pont ch fr  ecs
                fI_Pdis_perdu_ch(b, z) = 0
                fI_Pdis_recuperable_ch(b, z) = 0
                fI_Caux_Circ_ch(b, z) = 0
                fI_Pdis_perdu_fr(b, z) = 0
                fI_Pdis_recuperable_fr(b, z) = 0
                fI_Caux_Circ_fr(b, z) = 0

                fI_ECS_Qw_generation_z_h(b, z) = 0
                fI_ECS_Qw_generation_b_h(b) = 0

                fI_ECS_Qdw_generation_z_h(b, z) = 0
                fI_ECS_Qdw_generation_b_h(b) = 0
                fI_ECS_Qdwrec_generation_z_h(b, z) = 0
                fI_ECS_Qdwrec_generation_b_h(b) = 0




            Next
        Next


        '-----------------------------réinitialisation des variables d'entrée  
        '------paramétre occupation
        fI_Occ = 0
        '================initialisation flag_presence deperdition complémentaire comptable==============
        fI_Qgw = 0
        fI_Qgw_rec = 0
        '=====================================================================
    End Sub
    ''' <summary>
    ''' Builds the step's gross needs per zone, adding inner-network losses spread by surface,
    ''' totals them and derives each zone's demand key. m_INIT_Pas_En_Cours must run first, because
    ''' the totals and per-zone losses are added to.
    ''' </summary>
    Friend Sub m_Energie_a_fournir()
        '-----------------------------déclaration des variables
        Dim z As Int16
        Dim b As Int16

        '-calcul des pertes du reseau interne
        If fT_Reseau_Inter_Existe Then
            ' Network losses are computed only in the matching season and when the network's UL
            ' for that kind is positive.
            If (c_Reseau_Inter.fi_UL_ch > 0 And CLIMAT.Flag_Saison_chauffe) Then
                c_Reseau_Inter.m_Calcul_Pertes_Distribution_ch()
            End If
            If (c_Reseau_Inter.fi_UL_fr > 0 And CLIMAT.Flag_Saison_refroidissement) Then
                c_Reseau_Inter.m_Calcul_Pertes_Distribution_fr()
            End If

            For b = 1 To fT_NB_Bat
                For z = 1 To ft_Nbzone(b)
                    If CLIMAT.Flag_Saison_chauffe = 1 And fT_surf_ch_tot > 0 Then
                        ' Each zone takes network losses in proportion to its surface. Example:
                        ' 200 m² out of 1000 m² and a network loss of 5 give 1.
                        fI_Pdis_perdu_ch(b, z) = fI_Pdis_perdu_ch(b, z) + (fI_Surface_ch(b, z) * c_Reseau_Inter.fI_Pdis_perdu_ch / fT_surf_ch_tot)
                        fI_Pdis_recuperable_ch(b, z) = fI_Pdis_recuperable_ch(b, z) + (fI_Surface_ch(b, z) * c_Reseau_Inter.fI_Pdis_recuperable_ch / fT_surf_ch_tot)

                        fI_Caux_Circ_ch(b, z) = fI_Caux_Circ_ch(b, z) + (fI_Surface_ch(b, z) * c_Reseau_Inter.fI_Cir_Caux_ch / fT_surf_ch_tot)
                    End If

                    If CLIMAT.Flag_Saison_refroidissement = 1 And fT_surf_fr_tot > 0 Then
                        fI_Pdis_perdu_fr(b, z) = fI_Pdis_perdu_fr(b, z) + (fI_Surface_fr(b, z) * c_Reseau_Inter.fI_Pdis_perdu_fr / fT_surf_fr_tot)
                        fI_Pdis_recuperable_fr(b, z) = fI_Pdis_recuperable_fr(b, z) + (fI_Surface_fr(b, z) * c_Reseau_Inter.fI_Pdis_recuperable_fr / fT_surf_fr_tot)

                        fI_Caux_Circ_fr(b, z) = fI_Caux_Circ_fr(b, z) + (fI_Surface_fr(b, z) * c_Reseau_Inter.fI_Cir_Caux_fr / fT_surf_fr_tot)
                    End If

                Next
            Next


            fI_Tdep_max_ch = Max(fI_Tdep_max_ch, c_Reseau_Inter.fi_TetaD_ch)
            fI_Tret_min_ch = Min(fI_Tret_min_ch, c_Reseau_Inter.fi_TetaR_ch)
        End If
        '********************************************************************************


        '======================================================================================================================================================

        '------------calcul de chaque besoin nommés Brut Etape-1&2 dans les calculs réglementaires
        'utilisation du generateur cascade
        'clé de division
        'métrés ch et fr
        'Uniquement pour la saison de chauffe ou de refroidissement
        'weight_en_a_fournir

        'Brut et Brut Latent si FR
        '=============================================================================
        For b = 1 To fT_NB_Bat
            For z = 1 To ft_Nbzone(b)
                ' Lost and recoverable distribution losses both count in the gross need; latent
                ' cooling is kept apart here but joins the cooling total below.
                fI_En_a_fournir_ch(b, z) = fI_En_Requis_CTA_ch(b, z) + fI_En_Requis_ch(b, z) + (fI_Pdis_perdu_ch(b, z) + fI_Pdis_recuperable_ch(b, z))
                fI_En_a_fournir_fr(b, z) = fI_En_Requis_CTA_fr(b, z) + fI_En_Requis_fr(b, z) + (fI_Pdis_perdu_fr(b, z) + fI_Pdis_recuperable_fr(b, z))
                fI_En_a_fournir_fr_Latent(b, z) = fI_En_Requis_fr_CTA_latent(b, z) + fI_Platent(b, z)

            Next
        Next
        ' Occupied hours of the step become days, so 12 hours add 0.5 to the month.
        fI_TOcc_mois(CLIMAT.IMOIS) = fI_TOcc_mois(CLIMAT.IMOIS) + (fI_Occ / 24)
        'Traitement par batiment et par zone des flags
        'remise à zéro begin

        For b = 1 To fT_NB_Bat
            For z = 1 To ft_Nbzone(b)

                ' Out of season the gross need of that kind is set to 0 after being built, so
                ' requirements filled by the caller for that kind reach neither the totals nor the
                ' keys.
                If CLIMAT.Flag_Saison_chauffe = 0 Then
                    fI_En_a_fournir_ch(b, z) = 0
                End If
                If CLIMAT.Flag_Saison_refroidissement = 0 Then
                    fI_En_a_fournir_fr(b, z) = 0
                    fI_En_a_fournir_fr_Latent(b, z) = 0
                End If
                fI_puis_a_fournir_Total_fr = fI_puis_a_fournir_Total_fr + fI_En_a_fournir_fr(b, z) + fI_En_a_fournir_fr_Latent(b, z)
                fI_puis_a_fournir_Total_ch = fI_puis_a_fournir_Total_ch + fI_En_a_fournir_ch(b, z)
                'puissance à fournir total ecs
                fI_ECS_Puiss_generation_an = fI_ECS_Puiss_generation_an + fI_ECS_Qw_generation_z_h(b, z) + fI_ECS_Qdw_generation_z_h(b, z)

            Next
        Next

        For b = 1 To fT_NB_Bat
            For z = 1 To ft_Nbzone(b)
                ' Keys are each zone's share of the step total. Example: 3 and 1 kW give 0.75 and
                ' 0.25. The flag is rewritten for each zone from the same total, so it is the same
                ' for all zones.
                If fI_puis_a_fournir_Total_ch > 0 Then
                    fI_Flag_bat_ch = 1
                    fI_Cle_Bat_ch(b, z) = fI_En_a_fournir_ch(b, z) / fI_puis_a_fournir_Total_ch
                Else
                    fI_Flag_bat_ch = 0
                    fI_Cle_Bat_ch(b, z) = 0
                End If

                If fI_puis_a_fournir_Total_fr > 0 Then
                    fI_Flag_bat_fr = 1
                    fI_Cle_Bat_fr(b, z) = (fI_En_a_fournir_fr(b, z) + fI_En_a_fournir_fr_Latent(b, z)) / fI_puis_a_fournir_Total_fr
                Else
                    fI_Flag_bat_fr = 0
                    fI_Cle_Bat_fr(b, z) = 0
                End If

                ' The ECS key uses the zone's step Qw plus Qdw recorded earlier by
                ' m_ECS_reseau_energie_pertes_recup.
                If fI_ECS_Puiss_generation_an > 0 Then
                    fI_ECS_Flag_bat_generation = 1
                    fI_ECS_Cle_puiss_generation_z(b, z) = (fI_ECS_Qw_generation_z_h(b, z) + fI_ECS_Qdw_generation_z_h(b, z)) / fI_ECS_Puiss_generation_an
                Else
                    fI_ECS_Flag_bat_generation = 0
                    fI_ECS_Cle_puiss_generation_z(b, z) = 0
                End If

            Next
        Next

    End Sub

    ''' <summary>
    ''' Splits the step's needs among generators. Direct joule goes to generator 1; otherwise demand
    ''' receives last step's clipped peak, the solar reduction and clipping above nominal power,
    ''' then heating, ECS and cooling shares are set by proportional or cascade rules, each
    ''' generator computes its losses and consumption, and recovered losses are spread over zones.
    ''' </summary>
    Public Sub m_charge_perte_consommation_de_la_generation()
        Dim flag_is_respecte As Boolean
        Dim i As Double, j As Double
        Dim k As Int16

        'determination Du mode de répartition
        'AUTRE HORS reseau  et solaire et integration pont au prorata



        'Puissance Fioul/Gaz
        'Integration pour connaitre le modede gestion Fioul/reseau/PAC




        If ft_flag_direct_joule Then
            'batiment direct joule
            m_cumul_energie_fournir_effet_joule_direct()

        Else

            'puissance fournir total pont Global========================================================
            fI_puis_a_fournir_Total_fr = fI_puis_a_fournir_Total_fr + fi_Puiss_ecrete_fr
            ' Power clipped at the previous step is added back. Example: 10 kW now plus 2 kW
            ' clipped last step gives 12.
            fI_puis_a_fournir_Total_ch = fI_puis_a_fournir_Total_ch + fi_Puiss_ecrete_ch

            'puissance fournir theorique (de base) ecs 
            fI_ECS_Puiss_generation_an = (fI_ECS_Puiss_generation_an)

            '========================================================================================
            '-cumul des energies requises par mois
            fi_puis_a_fournir_Total_init_ecs = fI_ECS_Puiss_generation_an
            ' Values before solar and clipping feed the monthly sums and the solar-covered parts.
            fi_puis_a_fournir_Total_init_ch = fI_puis_a_fournir_Total_ch

            fI_puis_a_fournir_Total_ch_mois(CLIMAT.IMOIS) = fI_puis_a_fournir_Total_ch_mois(CLIMAT.IMOIS) + fi_puis_a_fournir_Total_init_ch
            fI_puis_a_fournir_Total_ecs_mois(CLIMAT.IMOIS) = fI_puis_a_fournir_Total_ecs_mois(CLIMAT.IMOIS) + fi_puis_a_fournir_Total_init_ecs

            '============================================================================================================================
            If fT_SOLAIRE_SYSTEME_Existe Then


                ' Solar is recomputed once per month change, for the month fI_mois_1 still holds,
                ' so a month's fractions apply from the next month on; it is skipped when
                ' CLIMAT.Err_Renamed equals the code tested here.
                If CLIMAT.Err_Renamed <> "0020 EOF" Then
                    'si apport solaire installé
                    If fI_mois_1 < CLIMAT.IMOIS Then
                        m_Apport_solaire()
                        fI_mois_1 = CLIMAT.IMOIS
                    End If

                End If

            End If

            ' Heating is reduced by its solar fraction. For ECS, 10 kW demand, Qdwsa 1, Fecs 0.2
            ' and Qgw 0.5 give 11 × 0.8 + 0.5 = 9.3.
            fI_puis_a_fournir_Total_ch = fI_puis_a_fournir_Total_ch * (1 - fI_solaire_Fch)
            fI_ECS_Puiss_generation_an = (fi_puis_a_fournir_Total_init_ecs + fI_solaire_ecs_Qdwsa) * (1 - fI_solaire_Fecs) + fI_solaire_ecs_Qgw

            fI_fournie_par_solaire_ch = fi_puis_a_fournir_Total_init_ch * fI_solaire_Fch
            fI_fournie_par_solaire_ecs = fi_puis_a_fournir_Total_init_ecs * fI_solaire_Fecs

            'Part d'énergie à foarnir déduites de la durée de surchauffe

            'On tient compe de la duree de surchauffe

            '4 jours au lieu de 5







            If Not c_GENERATEURS.Item(1).fT_is_DRV And Not c_GENERATEURS.Item(1).fT_is_PACBE And Not ft_is_PLANCHER_APPOINT_ELEC Then


                ' A phase flag of 2 restarts the four-step hold; during it excess is clipped
                ' without alert, afterwards clipping raises alert 12. Example: 55 kW against 50 kW
                ' clips 5, leaving 50 now and adding 5 at the next step. The whole block is
                ' skipped when generator 1 has fT_is_DRV or fT_is_PACBE or the floor-appoint flag
                ' is set.
                If fI_flag_phase_max_ch = 2 Then

                    fi_Duree_max_ch = 4
                Else
                    fi_Duree_max_ch = Max(0, fi_Duree_max_ch - 1)
                End If

                If fi_Duree_max_ch > 0 Then
                    'test si y a toujours présence de pointe

                    If fI_puis_a_fournir_Total_ch > fT_Pnom_totale_ch Then
                        fi_Puiss_ecrete_ch = Max(0, fI_puis_a_fournir_Total_ch - fT_Pnom_totale_ch)
                        fI_puis_a_fournir_Total_ch = fI_puis_a_fournir_Total_ch - fi_Puiss_ecrete_ch
                    Else
                        fi_Puiss_ecrete_ch = 0
                    End If
                Else
                    If (fI_puis_a_fournir_Total_ch > fT_Pnom_totale_ch) Then
                        fi_Puiss_ecrete_ch = Max(0, fI_puis_a_fournir_Total_ch - fT_Pnom_totale_ch)
                        fI_puis_a_fournir_Total_ch = fI_puis_a_fournir_Total_ch - fi_Puiss_ecrete_ch
                    Else
                        fi_Puiss_ecrete_ch = 0
                    End If

                    If fi_Puiss_ecrete_ch <> 0 Then
                        OUT.m_Flag_ALERTE(12)
                    End If
                End If

            End If
            'Détection d'un depassement de dimensionnement
            If fI_puis_a_fournir_Total_fr > fT_Pnom_totale_fr Then
                fi_Depassement_froid = True
            Else
                fi_Depassement_froid = False
            End If

            fI_flag_marche = 1


            ' No demand flag of any kind and no clipped peak mark the generation as stopped, which
            ' the network temperature computation reads.
            If fI_ECS_Flag_bat_generation = 0 And fI_Flag_bat_ch = 0 And fI_Flag_bat_fr = 0 Then
                If fi_Puiss_ecrete_ch = 0 Then
                    fI_flag_marche = 0
                End If
            End If

            'Calcul de la puissance a fournir par génèrateurs
            'Gestion du reseau 
            'si PAC bivalente 
            If c_GENERATEURS.Item(1).fT_is_PACBE Then

                ' Generator 1 takes the whole heating and cooling totals; what it leaves is later
                ' passed to the other generators by m_PACBE_ASSIGNATION_PUISSANCE.
                c_GENERATEURS.Item(1).fI_puis_a_fournir_ch = fI_puis_a_fournir_Total_ch
                c_GENERATEURS.Item(1).fI_puis_a_fournir_fr = fI_puis_a_fournir_Total_fr

                m_PACBE_CUMUL_ENERGIE_REQUISE()
                'si FROID seul mode de repartition 

            End If
            If ft_Flag_production_ch Then
                'reseau ou PAC_CH et pas PACBE
                If ft_flag_reseau_ch And c_GENERATEURS.Item(1).fT_is_PACBE = False Then
                    ' Example with 30 kW demand and heating generators of 20 and 40 kW:
                    ' proportional mode gives 10 and 20, while cascade mode gives 20 and 10;
                    ' demand left after the last generator raises alert 12.
                    If (c_Type_gestion = 0) Then
                        'transfert des parts GLOBAL au prorata
                        For k = 1 To c_GENERATEURS.Count
                            With c_GENERATEURS.Item(k)
                                If .fT_is_CH Then
                                    .fI_puis_a_fournir_ch = fI_puis_a_fournir_Total_ch * (.fT_Pn * .Nb_identique) / fT_Pnom_totale_ch
                                End If
                            End With
                        Next

                    Else
                        'Cascade avec limitation de puissance a plein temps
                        j = fI_puis_a_fournir_Total_ch
                        For k = 1 To c_GENERATEURS.Count
                            With c_GENERATEURS.Item(k)
                                If .fT_is_CH Then
                                    'par ordre de priorité on priviligie le premier
                                    .fI_puis_a_fournir_ch = Min(j, .fT_Pn * .Nb_identique)
                                    j = Max(0, j - (.fT_Pn * .Nb_identique))
                                End If
                            End With
                        Next

                        If j > 0 Then
                            OUT.m_Flag_ALERTE(12)
                        End If
                    End If

                    'boucle itérative

                    m_Repartitions_Energie_a_fournir_CH(True)

                ElseIf ft_flag_PAC_CH And ft_flag_Gaz_liquide_fioul = False And c_GENERATEURS.Item(1).fT_is_PACBE = False Then
                    'si PAC seule et pas bivalente en mode combustion

                    If (c_Type_gestion = 0) Then
                        'transfert des parts GLOBAL au prorata
                        For k = 1 To c_GENERATEURS.Count
                            With c_GENERATEURS.Item(k)
                                If .fT_is_CH Then
                                    .fI_puis_a_fournir_ch = fI_puis_a_fournir_Total_ch * (.fT_Pn * .Nb_identique) / fT_Pnom_totale_ch
                                End If
                            End With
                        Next

                    Else
                        'Cascade avec limitation de puissance a plein temps
                        'redistribution au prorata
                        i = fI_puis_a_fournir_Total_ch

                        For k = 1 To c_GENERATEURS.Count
                            With c_GENERATEURS.Item(k)
                                If .fT_is_CH Then
                                    'par ordre de priorité on priviligie le premier

                                    .fI_puis_a_fournir_ch = Min(i, .fT_Pn * .Nb_identique)

                                    i = Max(0, i - (.fT_Pn * .Nb_identique))


                                End If
                            End With
                        Next
                        If i > 0 Then
                            OUT.m_Flag_ALERTE(12)
                        End If

                    End If

                    m_Repartitions_Energie_a_fournir_CH(True)

                ElseIf ft_flag_Gaz_liquide_fioul And c_GENERATEURS.Item(1).fT_is_PACBE = False And ft_flag_reseau_ch = False Then
                    'si FIOUL seul ou gaz ou GPL 
                    'si Frigopompe en appoint chauffage
                    If c_GENERATEURS.Item(1).fT_is_FRIGO Then
                        m_Part_a_fournir_THERMOFRIGOPOMPE()
                    End If

                    ' Shares are kept from m_init_cascade_ch or from the thermo-frigo split, so
                    ' False skips turning assigned power into shares.
                    m_Repartitions_Energie_a_fournir_CH(False)


                End If
            End If

            If fT_ECS_Flag_prod_generation Then

                If c_GENERATEURS.Item(1).fT_is_PACBE = False Then

                    'calcul des parts
                    If (c_Type_gestion = 0) Then
                        'transfert des parts GLOBAL TOTALE au prorata
                        j = 0
                        ' Proportional ECS shares use the ECS nominal total from m_Init; j sums
                        ' the same powers for the alert test.
                        For k = 1 To c_GENERATEURS.Count
                            With c_GENERATEURS.Item(k)
                                If .fT_is_ECS Then
                                    j = j + (.fT_Pn * .Nb_identique)
                                    .fT_Part_Global_totale_ecs = (.fT_Pn * .Nb_identique) / fT_ECS_Pnom_generation
                                End If
                            End With
                        Next
                        If j < fT_ECS_Pnom_generation Then
                            OUT.m_Flag_ALERTE(12)
                        End If


                    Else

                        ' Cascade: each ECS generator's share is the power it takes from what
                        ' remains, over the step's ECS demand. Example: 9 kW demand and generators
                        ' of 6 and 6 kW give 6/9 and 3/9.
                        i = fI_ECS_Puiss_generation_an

                        For k = 1 To c_GENERATEURS.Count
                            With c_GENERATEURS.Item(k)

                                If .fT_is_ECS Then
                                    If fI_ECS_Puiss_generation_an > 0 Then
                                        'par ordre de priorité on priviligie le premier
                                        .fT_Part_Global_totale_ecs = Min(i, (.fT_Pn * .Nb_identique)) / fI_ECS_Puiss_generation_an


                                        i = Max(0, i - (.fT_Pn * .Nb_identique))
                                    Else
                                        .fT_Part_Global_totale_ecs = 0
                                    End If
                                End If
                            End With
                        Next
                        If i > 0 Then
                            OUT.m_Flag_ALERTE(12)
                        End If
                    End If


                    m_Repartitions_Energie_a_fournir_ECS()


                End If

            End If

            If ft_Flag_production_fr Then
                'PAC EM et reseau idem
                If c_GENERATEURS.Item(1).fT_is_PACBE = False Then
                    'ajout pour prise en compte du pont au prorata de la pac Bivalente
                    'si besoin frequent 
                    'nous allons appliquer une cascade = 0 meme si FT_GESTION_SEQ = 0 est demandée
                    If (c_Type_gestion = 0 Or fi_Depassement_froid) Then

                        ' Proportional cooling shares by cooling nominal power, used also whenever
                        ' cooling demand exceeds the cooling nominal total.
                        For k = 1 To c_GENERATEURS.Count
                            With c_GENERATEURS.Item(k)
                                If .fT_is_FR Then
                                    .fT_Part_Global_totale_fr = (.fT_Pn_fr * .Nb_identique) / fT_Pnom_totale_fr
                                End If

                            End With
                        Next
                    Else

                        'si Frigo-pompe Cascade froid pour Gestion par cascade


                        i = fI_puis_a_fournir_Total_fr


                        'Cascade en froid


                        For k = 1 To c_GENERATEURS.Count
                            With c_GENERATEURS.Item(k)

                                ' The cooling cascade covers generators in Mode_production 2 or 3,
                                ' while the proportional branch selects them by fT_is_FR.
                                If .Mode_production = 2 Or .Mode_production = 3 Then
                                    If (fI_puis_a_fournir_Total_fr > 0) Then
                                        'par ordre de priorité on priviligie le premier
                                        .fT_Part_Global_totale_fr = Min(i, (.fT_Pn_fr * .Nb_identique)) / fI_puis_a_fournir_Total_fr
                                        i = Max(0, i - (.fT_Pn_fr * .Nb_identique))
                                    Else
                                        .fT_Part_Global_totale_fr = 0
                                    End If
                                End If
                            End With
                        Next


                        If i > 0 Then
                            OUT.m_Flag_ALERTE(12)
                        End If

                    End If

                    m_Repartitions_Energie_a_fournir_FR()

                End If

            End If

            'fin_PAC EM
            'transfert des infos par batiment
            If fI_Flag_bat_ch Then
                ' The same array objects are handed on, not copies.
                fi_cle_pac_ch = fI_Cle_Bat_ch
            Else
                fi_cle_pac_ch = fI_Cle_Zone_Surf_ch

            End If
            If fI_Flag_bat_fr Then
                fi_cle_pac_fr = fI_Cle_Bat_fr
            Else
                fi_cle_pac_fr = fI_Cle_Zone_Surf_fr
            End If


            For k = 1 To c_GENERATEURS.Count

                With c_GENERATEURS.Item(k)
                    ' When generator 1 has fT_is_PACBE, the assignment to the other generators
                    ' runs before each of them, once per generator after the first.
                    flag_is_respecte = c_GENERATEURS.Item(1).fT_is_PACBE And k > 1
                    If flag_is_respecte Then
                        m_PACBE_ASSIGNATION_PUISSANCE()
                    End If


                    ' Each generator computes its step losses and consumption from its assigned
                    ' power and the keys chosen above.
                    .m_perte_conso_Horaire(ft_is_PLANCHER_APPOINT_ELEC, fi_cle_pac_ch, fi_cle_pac_fr, fI_ECS_Flag_bat_generation)


                End With

            Next

            '--------------------------ECS-----------------------------------------------------------

            '====================================================================================================
            'determiné l'energie utilisé pour fournir les pertes
            For k = 1 To c_GENERATEURS.Count
                With c_GENERATEURS.Item(k)
                    ' Auxiliary consumption sums each generator's per-zone circulation
                    ' consumption.
                    fI_consommation_generation_Aux = fI_consommation_generation_Aux + Somme_matrice2D(.fI_Consommation_Qcirg_z)
                End With

            Next

            '-------------------------- ENERGIE solaire conso aux ----------------------------------
            'prise en compte solaire pompe
            If fT_SOLAIRE_SYSTEME_Existe And fI_mois_1 > 1 Then
                ' determination de la consommation solaire en KW
                fI_perte_stockages = fI_perte_stockages
            End If

            ' Solar losses and auxiliaries join the totals only once fI_mois_1 has passed 1, that
            ' is after the first solar computation; auxiliary primary energy uses CST.CEP_ELEC.
            If fT_SOLAIRE_SYSTEME_Existe And fI_mois_1 > 1 Then
                '-------------------------- ENERGIE solaire prise en compte ----------------------------------
                'total generateur
                fI_perte_recuperee = fI_perte_recuperee + fI_solaire_ecs_Qgw_rec
                fI_perte_generation = fI_perte_generation + fI_solaire_ecs_Qgw + fI_solaire_ecs_Qdwsa * (1 - fI_solaire_Fecs)
                fI_perte_stockages = fI_perte_stockages + fI_solaire_ecs_Qgw

                fI_consommation_generation_Aux = fI_consommation_generation_Aux + fI_solaire_Cax


                'ECS
                fI_Energie_primaire_generation_Aux = fI_Energie_primaire_generation_Aux + fI_solaire_Cax * CST.CEP_ELEC
            End If

            ' Runs last so the zone shares use this step's recovered and storage loss totals.
            m_Reattribution_Par_Batiment_generateur_autres()


        End If
        ' Outputs are written in both the direct-joule and the general case when FLAG_ENV_ThE is
        ' set.
        If CLIMAT.FLAG_ENV_ThE Then m_Sorties()


    End Sub

    ''' <summary>
    ''' Feeds solar system 1 with occupancy and monthly heating and ECS sums, runs its calculation
    ''' and reads back the fractions and figures of month fI_mois_1.
    ''' </summary>
    Friend Sub m_Apport_solaire()

        'probleme de parametre maison vacances & parti pris maison occupée 24h/24h

        Dim num_sol As Int16 = 1
        Dim tab_Q() As Double
        With c_SOLAIRES_SYSTEMES.Item(num_sol)
            .fI_NjOcc = fI_TOcc_mois
            If .Systeme < 3 Then 'ECS
                .fI_Q_ECS = fI_puis_a_fournir_Total_ecs_mois

            Else 'ECS + Chauffage
                .fI_Q_ECS = fI_puis_a_fournir_Total_ecs_mois
                .fI_Q_CH = fI_puis_a_fournir_Total_ch_mois


            End If

            .fI_mois = fI_mois_1
            'convertir en wh
            tab_Q = CType(.fI_Q_CH.Clone, Double())
            For i As Int16 = 1 To 12
                tab_Q(i) = tab_Q(i) * 1000
            Next
            .fI_Q_CH = tab_Q
            tab_Q = CType(.fI_Q_ECS.Clone, Double())
            For i As Int16 = 1 To 12
                tab_Q(i) = tab_Q(i) * 1000
            Next
            .fI_Q_ECS = tab_Q

            .m_Conso_perte_auxilaire()

            ' Column 1 of fI_F holds the ECS fraction and column 2 the heating fraction for the
            ' month.
            fI_solaire_Fecs = .fI_F(fI_mois_1, 1)
            fI_solaire_Fch = .fI_F(fI_mois_1, 2)

            ' Monthly Wh become a mean power: divide by 1000 and by the month length times 24.
            ' Example: 720 000 Wh over 30 days give 720 / 720 = 1.
            fI_solaire_ecs_Qdwsa = .fI_Qdwsa(fI_mois_1) / 1000 / (CLIMAT.Duree_mois(fI_mois_1) * 24)
            fI_solaire_ecs_Qgw = .fI_Qgw_appoint(fI_mois_1) / 1000 / (CLIMAT.Duree_mois(fI_mois_1) * 24)
            fI_solaire_ecs_Qgw_rec = .fI_Qgw_rec(fI_mois_1) / 1000 / (CLIMAT.Duree_mois(fI_mois_1) * 24)


            fI_solaire_Cax = .fI_Cax(fI_mois_1) / 1000 / (CLIMAT.Duree_mois(fI_mois_1) * 24)

        End With


    End Sub


    ''' <summary>
    ''' Thermo-frigo split: generator 1 takes its nominal power over demand, capped at 1, and the
    ''' other heating generators share the rest by their saved cascade shares. Example: 8 kW over 20
    ''' kW gives 0.4, and a saved share of 0.5 becomes 0.6 × 0.5 = 0.3. Zero demand gives generator
    ''' 1 a share of 0, so the others keep their full saved shares.
    ''' </summary>
    Private Sub m_Part_a_fournir_THERMOFRIGOPOMPE()
        Dim k As Int16

        'calcul de la part ch total du premier generateur
        With c_GENERATEURS.Item(1)
            If .fT_is_CH Then
                If (fI_puis_a_fournir_Total_ch > 0) Then
                    .fT_Part_Global_totale_ch = (.fT_Pn * .Nb_identique) / fI_puis_a_fournir_Total_ch
                    If (.fT_Part_Global_totale_ch > 1) Then .fT_Part_Global_totale_ch = 1 Else .fT_Part_Global_totale_ch = .fT_Part_Global_totale_ch

                Else
                    .fT_Part_Global_totale_ch = 0
                End If
            End If
        End With

        'generateur autre que le premier chauffage

        For k = 2 To c_GENERATEURS.Count
            With c_GENERATEURS.Item(k)
                If .fT_is_CH Then
                    .fT_Part_Global_totale_ch = (1 - c_GENERATEURS.Item(1).fT_Part_Global_totale_ch) * .fT_Part_Global_totale_ch_old
                End If
            End With
        Next

    End Sub

    ''' <summary>
    ''' Turns generator shares into per-zone power. With bCalcPart, each heating generator's
    ''' assigned power becomes its share of the total and is reset, so the loops rebuild it; without
    ''' it, the shares already on the generators are used and the power is added to its current
    ''' value.
    ''' </summary>
    Private Sub m_Repartitions_Energie_a_fournir_CH(ByVal bCalcPart As Boolean)
        '-----------------------------déclaration des variables
        Dim z As Int16
        Dim b As Int16
        Dim k As Int16
        Dim temp(,) As Double


        If bCalcPart Then
            For k = 1 To c_GENERATEURS.Count
                With c_GENERATEURS.Item(k)
                    If .fT_is_CH Then
                        '-----ch
                        'ajout de la part
                        If fI_puis_a_fournir_Total_ch > 0 Then
                            .fT_Part_Global_totale_ch = .fI_puis_a_fournir_ch / fI_puis_a_fournir_Total_ch
                        Else
                            .fT_Part_Global_totale_ch = 0
                        End If
                        .fI_puis_a_fournir_ch = 0
                    End If
                End With
            Next

        End If

        'par zone
        For b = 1 To fT_NB_Bat
            For z = 1 To ft_Nbzone(b)
                fI_puis_a_fournir_Total_z_ch(b, z) = 0
                If ft_Flag_production_ch Then
                    If fI_Flag_bat_ch = 1 Then
                        ' Zone power = total × demand key, or × surface key when the step has no
                        ' heating demand. Example: total 20 and key 0.25 give 5, and a generator
                        ' share of 0.6 gives that generator 3.
                        fI_puis_a_fournir_Total_z_ch(b, z) = fI_puis_a_fournir_Total_ch * fI_Cle_Bat_ch(b, z)
                    Else
                        fI_puis_a_fournir_Total_z_ch(b, z) = fI_puis_a_fournir_Total_ch * fI_Cle_Zone_Surf_ch(b, z)

                    End If
                End If
            Next
        Next
        '-valeur des générateurs
        For b = 1 To fT_NB_Bat
            For z = 1 To ft_Nbzone(b)
                For k = 1 To c_GENERATEURS.Count
                    With c_GENERATEURS.Item(k)
                        If .fT_is_CH Then
                            .fI_puis_a_fournir_ch = .fI_puis_a_fournir_ch + fI_puis_a_fournir_Total_z_ch(b, z) * .fT_Part_Global_totale_ch
                            'par zone
                            temp = .fi_puis_a_fournir_ch_z
                            temp(b, z) = fI_puis_a_fournir_Total_z_ch(b, z) * .fT_Part_Global_totale_ch
                            .fi_puis_a_fournir_ch_z = temp


                            ' The yearly per-zone arrays and the OUT requirements are filled only
                            ' when FLAG_ENV_ThE is set.
                            If CLIMAT.FLAG_ENV_ThE Then
                                temp = .fI_puis_a_fournir_ch_z_an
                                temp(b, z) = temp(b, z) + .fi_puis_a_fournir_ch_z(b, z)
                                .fI_puis_a_fournir_ch_z_an = temp
                                OUT.Add_Energies_requises(b, z, OUT.p_chauffage, .fi_puis_a_fournir_ch_z(b, z))
                            End If
                        End If
                    End With
                Next

            Next


        Next
    End Sub

    ''' <summary>
    ''' Same split for cooling, for generators in Mode_production 2 or 3, using the cooling keys and
    ''' fT_Part_Global_totale_fr; the generator's cooling power is added to and not reset here.
    ''' </summary>
    Private Sub m_Repartitions_Energie_a_fournir_FR()
        '-----------------------------déclaration des variables
        Dim z As Int16
        Dim b As Int16
        Dim k As Int16
        Dim temp(,) As Double


        For b = 1 To fT_NB_Bat
            For z = 1 To ft_Nbzone(b)

                fI_puis_a_fournir_Total_z_fr(b, z) = 0
                If fI_Flag_bat_fr = 1 Then
                    'par batiment
                    fI_puis_a_fournir_Total_z_fr(b, z) = fI_puis_a_fournir_Total_fr * fI_Cle_Bat_fr(b, z)
                Else
                    'par zone
                    fI_puis_a_fournir_Total_z_fr(b, z) = fI_puis_a_fournir_Total_fr * fI_Cle_Zone_Surf_fr(b, z)
                End If


            Next
        Next
        '-valeur des générateurs
        For b = 1 To fT_NB_Bat
            For z = 1 To ft_Nbzone(b)
                For k = 1 To c_GENERATEURS.Count
                    With c_GENERATEURS.Item(k)
                        If .Mode_production = 2 Or .Mode_production = 3 Then
                            .fI_puis_a_fournir_fr = .fI_puis_a_fournir_fr + fI_puis_a_fournir_Total_z_fr(b, z) * .fT_Part_Global_totale_fr
                            'par zone
                            temp = .fI_puis_a_fournir_fr_z
                            temp(b, z) = fI_puis_a_fournir_Total_z_fr(b, z) * .fT_Part_Global_totale_fr
                            .fI_puis_a_fournir_fr_z = temp

                            'cumul par batiment
                            If CLIMAT.FLAG_ENV_ThE Then
                                temp = .fI_puis_a_fournir_fr_z_an
                                temp(b, z) = temp(b, z) + .fI_puis_a_fournir_fr_z(b, z)
                                .fI_puis_a_fournir_fr_z_an = temp
                                OUT.Add_Energies_requises(b, z, OUT.p_Refroid, .fI_puis_a_fournir_fr_z(b, z))
                            End If

                        End If
                    End With
                Next
            Next

        Next
    End Sub
    ''' <summary>
    ''' Same split for ECS with the ECS power or surface keys; besides the requirement, the
    ''' generator's ECS energy is reported to OUT under its Energie_ch.
    ''' </summary>
    Private Sub m_Repartitions_Energie_a_fournir_ECS()
        '-----------------------------déclaration des variables
        Dim z As Int16
        Dim b As Int16
        Dim k As Int16
        Dim temp(,) As Double


        For b = 1 To fT_NB_Bat
            For z = 1 To ft_Nbzone(b)

                fI_ECS_Puiss_generation_z_an(b, z) = 0

                If fT_ECS_Flag_prod_generation Then
                    'par batiment
                    If fI_ECS_Flag_bat_generation = 1 Then
                        fI_ECS_Puiss_generation_z_an(b, z) = fI_ECS_Puiss_generation_an * fI_ECS_Cle_puiss_generation_z(b, z)
                    Else
                        'par zone
                        fI_ECS_Puiss_generation_z_an(b, z) = fI_ECS_Puiss_generation_an * fI_ECS_Cle_surf_generation_z(b, z)
                    End If
                End If

            Next
        Next
        '-valeur des générateurs
        For b = 1 To fT_NB_Bat
            For z = 1 To ft_Nbzone(b)
                For k = 1 To c_GENERATEURS.Count
                    With c_GENERATEURS.Item(k)
                        If .fT_is_ECS Then
                            .fI_puis_a_fournir_ecs = .fI_puis_a_fournir_ecs + fI_ECS_Puiss_generation_z_an(b, z) * .fT_Part_Global_totale_ecs
                            'par zone
                            temp = .fI_puis_a_fournir_ecs_z
                            temp(b, z) = fI_ECS_Puiss_generation_z_an(b, z) * .fT_Part_Global_totale_ecs
                            .fI_puis_a_fournir_ecs_z = temp

                            If CLIMAT.FLAG_ENV_ThE Then
                                temp = .fI_puis_a_fournir_ecs_z_an
                                temp(b, z) = temp(b, z) + .fI_puis_a_fournir_ecs_z(b, z)
                                .fI_puis_a_fournir_ecs_z_an = temp
                                OUT.Add_Energies_requises(b, z, OUT.p_ECS, .fI_puis_a_fournir_ecs_z(b, z))
                                OUT.Add_Generation_EF_CH_KiloWatt(b, OUT.p_ECS, .Energie_ch, .fI_puis_a_fournir_ecs_z(b, z))
                            End If
                        End If
                    End With
                Next
            Next

        Next
    End Sub
    ''' <summary>
    ''' Records one zone's ECS figures for the step: the zone cell is replaced while the building
    ''' and overall step values and the run totals are added to. Building step values are reset each
    ''' step by m_INIT_Pas_En_Cours; overall step values only by m_Init_reseau and the direct-joule
    ''' path.
    ''' </summary>
    Sub m_ECS_reseau_energie_pertes_recup(num_b As Int16, num_z As Int16, Qw As Double, Qdw As Double, Qdwrec As Double)
        'cumul sur la journee
        fI_ECS_Qw_generation_z_h(num_b, num_z) = Qw
        fI_ECS_Qw_generation_b_h(num_b) = fI_ECS_Qw_generation_b_h(num_b) + Qw
        fI_ECS_Qw_generation_h = fI_ECS_Qw_generation_h + Qw
        '----------------------------------------------------------------
        'cumul sur le mois
        fI_ECS_Qw_generation_z_an(num_b, num_z) = fI_ECS_Qw_generation_z_an(num_b, num_z) + Qw
        fI_ECS_Qw_generation_b_an(num_b) = fI_ECS_Qw_generation_b_an(num_b) + Qw
        fI_ECS_Qw_generation_an = fI_ECS_Qw_generation_an + Qw
        '----------------------------------------------------------------


        'cumul sur la journee
        fI_ECS_Qdw_generation_z_h(num_b, num_z) = Qdw
        fI_ECS_Qdw_generation_b_h(num_b) = fI_ECS_Qdw_generation_b_h(num_b) + Qdw
        fI_ECS_Qdw_generation_h = fI_ECS_Qdw_generation_h + Qdw
        '----------------------------------------------------------------
        'cumul sur le mois
        fI_ECS_Qdw_generation_z_an(num_b, num_z) = fI_ECS_Qdw_generation_z_an(num_b, num_z) + Qdw
        fI_ECS_Qdw_generation_b_an(num_b) = fI_ECS_Qdw_generation_b_an(num_b) + Qdw
        fI_ECS_Qdw_generation_an = fI_ECS_Qdw_generation_an + Qdw
        '----------------------------------------------------------------


        'cumul sur la journee
        fI_ECS_Qdwrec_generation_z_h(num_b, num_z) = Qdwrec
        fI_ECS_Qdwrec_generation_b_h(num_b) = fI_ECS_Qdwrec_generation_b_h(num_b) + Qdwrec
        fI_ECS_Qdwrec_generation_h = fI_ECS_Qdwrec_generation_h + Qdwrec
        '----------------------------------------------------------------
        'cumul sur le mois
        fI_ECS_Qdwrec_generation_z_an(num_b, num_z) = fI_ECS_Qdwrec_generation_z_an(num_b, num_z) + Qdwrec
        fI_ECS_Qdwrec_generation_b_an(num_b) = fI_ECS_Qdwrec_generation_b_an(num_b) + Qdwrec
        fI_ECS_Qdwrec_generation_an = fI_ECS_Qdwrec_generation_an + Qdwrec
        '----------------------------------------------------------------


    End Sub

    ''' <summary>
    ''' Reports per zone the requirements, solar energy split by demand or surface key, the zone
    ''' need under the solar coverage entries, total generation losses, circulation auxiliaries and
    ''' solar auxiliaries spread by the ECS keys.
    ''' </summary>
    Public Sub m_Sorties()

        Dim b As Int16
        Dim z As Int16
        For b = 1 To fT_NB_Bat
            For z = 1 To ft_Nbzone(b)
                With OUT
                    .Add_synthese_KiloWatt(b, .synt_requis_ch, fI_En_Requis_ch(b, z) + fI_En_Requis_CTA_ch(b, z))
                    .Add_synthese_KiloWatt(b, .synt_requis_fr, fI_En_Requis_fr(b, z) + fI_En_Requis_CTA_fr(b, z))
                    .Add_synthese_KiloWatt(b, .synt_requis_ecs, fI_ECS_Qw_generation_z_h(b, z) + fI_ECS_Qdw_generation_z_h(b, z))

                    If fI_Flag_bat_ch = 1 Then
                        .Add_synthese_KiloWatt(b, .synt_solaire_energie_ch, (fI_fournie_par_solaire_ch * fI_Cle_Bat_ch(b, z)))
                        .Add_synthese_KiloWatt(b, .Synt_Taux_couverture_solaire_ch, (fI_En_a_fournir_ch(b, z)))
                    Else
                        .Add_synthese_KiloWatt(b, .synt_solaire_energie_ch, (fI_fournie_par_solaire_ch * fI_Cle_Zone_Surf_ch(b, z)))
                        .Add_synthese_KiloWatt(b, .Synt_Taux_couverture_solaire_ch, (fI_En_a_fournir_ch(b, z)))
                    End If
                    If fI_ECS_Flag_bat_generation = 1 Then
                        .Add_synthese_KiloWatt(b, .Synt_solaire_energie_ecs, (fI_fournie_par_solaire_ecs * fI_ECS_Cle_puiss_generation_z(b, z)))
                        .Add_synthese_KiloWatt(b, .Synt_Taux_couverture_solaire_ecs, (fI_ECS_Qw_generation_z_h(b, z) + fI_ECS_Qdw_generation_z_h(b, z)))
                    Else
                        .Add_synthese_KiloWatt(b, .Synt_solaire_energie_ecs, (fI_fournie_par_solaire_ecs * fI_ECS_Cle_surf_generation_z(b, z)))
                        .Add_synthese_KiloWatt(b, .Synt_Taux_couverture_solaire_ecs, (fI_ECS_Qw_generation_z_h(b, z) + fI_ECS_Qdw_generation_z_h(b, z)))

                    End If


                    If fI_ECS_Flag_bat_generation = 1 Then

                        ' Total losses add distribution losses of both kinds, the zone's ECS Qdw,
                        ' its generation losses and its share of solar Qdwsa.
                        .Add_synthese_KiloWatt(b, .synt_perte_totale_gene, (fI_Pdis_perdu_fr(b, z) + fI_Pdis_recuperable_fr(b, z) + fI_Pdis_perdu_ch(b, z) + fI_Pdis_recuperable_ch(b, z) + fI_ECS_Qdw_generation_z_h(b, z) + fI_Perte_totale_generation(b, z) + (fI_solaire_ecs_Qdwsa * fI_ECS_Cle_puiss_generation_z(b, z))))
                    Else

                        .Add_synthese_KiloWatt(b, .synt_perte_totale_gene, (fI_Pdis_perdu_fr(b, z) + fI_Pdis_recuperable_fr(b, z) + fI_Pdis_perdu_ch(b, z) + fI_Pdis_recuperable_ch(b, z) + fI_ECS_Qdw_generation_z_h(b, z) + fI_Perte_totale_generation(b, z) + (fI_solaire_ecs_Qdwsa * fI_ECS_Cle_surf_generation_z(b, z))))
                    End If
                End With

                '--------------------------------------
                'TSLR consommer par la generation
                If fI_Flag_bat_ch = 1 Then
                    OUT.Add_KiloWatt_zone(b, z, OUT.p_chauffage, OUT.e_solaire, fI_fournie_par_solaire_ch * fI_Cle_Bat_ch(b, z))
                Else
                    OUT.Add_KiloWatt_zone(b, z, OUT.p_chauffage, OUT.e_solaire, fI_fournie_par_solaire_ch * fI_Cle_Zone_Surf_ch(b, z))
                End If

                If fI_ECS_Flag_bat_generation = 1 Then
                    OUT.Add_KiloWatt_zone(b, z, OUT.p_ECS, OUT.e_solaire, (fI_fournie_par_solaire_ecs * fI_ECS_Cle_puiss_generation_z(b, z)))
                Else
                    OUT.Add_KiloWatt_zone(b, z, OUT.p_ECS, OUT.e_solaire, (fI_fournie_par_solaire_ecs * fI_ECS_Cle_surf_generation_z(b, z)))

                End If


                OUT.Add_KiloWatt_zone(b, z, OUT.p_auxiliaires, OUT.e_Elec, fI_Caux_Circ_ch(b, z))
                OUT.Add_synthese_KiloWatt(b, OUT.synt_conso_aux_dist_ch, fI_Caux_Circ_ch(b, z))

                OUT.Add_KiloWatt_zone(b, z, OUT.p_auxiliaires, OUT.e_Elec, fI_Caux_Circ_fr(b, z))
                OUT.Add_synthese_KiloWatt(b, OUT.synt_conso_aux_dist_fr, fI_Caux_Circ_fr(b, z))
                'energies auxilliaires du solaire


                If fT_SOLAIRE_SYSTEME_Existe Then

                    If fI_ECS_Flag_bat_generation = 1 Then


                        OUT.Add_KiloWatt_zone(b, z, OUT.p_auxiliaires, OUT.e_Elec, fI_solaire_Cax * fI_ECS_Cle_puiss_generation_z(b, z))
                        OUT.Add_synthese_KiloWatt(b, OUT.synt_conso_aux_generation, (fI_solaire_Cax * fI_ECS_Cle_puiss_generation_z(b, z)))

                    Else

                        OUT.Add_KiloWatt_zone(b, z, OUT.p_auxiliaires, OUT.e_Elec, fI_solaire_Cax * fI_ECS_Cle_surf_generation_z(b, z))
                        OUT.Add_synthese_KiloWatt(b, OUT.synt_conso_aux_generation, (fI_solaire_Cax * fI_ECS_Cle_surf_generation_z(b, z)))

                    End If

                End If


            Next
        Next


    End Sub


    ''' <summary>
    ''' Case where generator 1 has fT_is_PACBE: splits the heating and cooling totals over zones by
    ''' demand or surface key and reports them, then gives generator 1 per-zone values from its
    ''' assigned power and the demand keys, adding to its yearly arrays whether or not FLAG_ENV_ThE
    ''' is set.
    ''' </summary>
    Private Sub m_PACBE_CUMUL_ENERGIE_REQUISE()
        Dim b As Int16
        Dim z As Int16
        Dim temp(,) As Double

        ' puissance Total a fournir ch ou fr
        ' calcul des parts à fournir par batiment
        For b = 1 To fT_NB_Bat
            For z = 1 To ft_Nbzone(b)

                fI_puis_a_fournir_Total_z_ch(b, z) = 0

                If ft_Flag_production_ch Then
                    'par batiment
                    If fI_Flag_bat_ch = 1 Then

                        fI_puis_a_fournir_Total_z_ch(b, z) = fI_puis_a_fournir_Total_ch * fI_Cle_Bat_ch(b, z)
                    Else
                        'par zone
                        fI_puis_a_fournir_Total_z_ch(b, z) = fI_puis_a_fournir_Total_ch * fI_Cle_Zone_Surf_ch(b, z)

                    End If
                End If

            Next
        Next
        For b = 1 To fT_NB_Bat
            For z = 1 To ft_Nbzone(b)
                If CLIMAT.FLAG_ENV_ThE Then
                    OUT.Add_Energies_requises(b, z, OUT.p_chauffage, fI_puis_a_fournir_Total_z_ch(b, z))
                End If

            Next
        Next


        For b = 1 To fT_NB_Bat
            For z = 1 To ft_Nbzone(b)

                fI_puis_a_fournir_Total_z_fr(b, z) = 0

                If fI_Flag_bat_fr = 1 Then
                    'par batiment
                    fI_puis_a_fournir_Total_z_fr(b, z) = fI_puis_a_fournir_Total_fr * fI_Cle_Bat_fr(b, z)
                Else
                    'par zone
                    fI_puis_a_fournir_Total_z_fr(b, z) = fI_puis_a_fournir_Total_fr * fI_Cle_Zone_Surf_fr(b, z)
                End If


            Next
        Next

        For b = 1 To fT_NB_Bat
            For z = 1 To ft_Nbzone(b)

                If CLIMAT.FLAG_ENV_ThE Then
                    OUT.Add_Energies_requises(b, z, OUT.p_Refroid, fI_puis_a_fournir_Total_z_fr(b, z))
                End If

            Next
        Next

        For b = 1 To fT_NB_Bat

            For z = 1 To ft_Nbzone(b)
                With c_GENERATEURS.Item(1)

                    If .fT_is_CH Then
                        '------ch
                        'par zone
                        temp = .fi_puis_a_fournir_ch_z
                        ' Zone values use the demand keys even when the surface keys served the
                        ' totals above, so with no heating demand they come out 0.
                        temp(b, z) = .fI_puis_a_fournir_ch * fI_Cle_Bat_ch(b, z)
                        .fi_puis_a_fournir_ch_z = temp

                        'cumul par batiment
                        temp = .fI_puis_a_fournir_ch_z_an
                        temp(b, z) = temp(b, z) + .fi_puis_a_fournir_ch_z(b, z)
                        .fI_puis_a_fournir_ch_z_an = temp
                        '------fr
                    End If
                    If .fT_is_FR Then
                        'par zone
                        temp = .fI_puis_a_fournir_fr_z
                        temp(b, z) = .fI_puis_a_fournir_fr * fI_Cle_Bat_fr(b, z)
                        .fI_puis_a_fournir_fr_z = temp
                        'cumul par batiment
                        temp = .fI_puis_a_fournir_fr_z_an
                        temp(b, z) = temp(b, z) + .fI_puis_a_fournir_fr_z(b, z)
                        .fI_puis_a_fournir_fr_z_an = temp


                    End If
                End With
            Next
        Next
    End Sub

    ''' <summary>
    ''' Gives the other generators what generator 1 leaves: its remaining heating plus its clipped
    ''' peak, and its remaining cooling. Heating goes by cascade up to each generator's nominal
    ''' power, with the same four-step hold and alert as the main clipping; cooling also goes by
    ''' cascade unless it exceeds their combined cooling power, in which case it is split by
    ''' proportion.
    ''' </summary>
    Private Sub m_PACBE_ASSIGNATION_PUISSANCE()
        Dim b As Int16
        Dim z As Int16
        'premiere phase
        'partage de la puissance entre PACBE et reste
        Dim puiss_a_fournir_ch_totale As Double = c_GENERATEURS.Item(1).fi_PACBE_reste_fournir_ch + c_GENERATEURS.Item(1).fi_Puiss_ecrete_PACBE_ch
        Dim puiss_a_fournir_fr_totale As Double = c_GENERATEURS.Item(1).fi_PACBE_reste_fournir_fr

        Dim temp(,) As Double
        Dim k As Int16
        Dim flag_is_reste_fr As Boolean
        Dim Somme_Puissance_nominal_fr_ch As Double
        Dim Somme_Puissance_nominal_fr_fr As Double

        Somme_Puissance_nominal_fr_ch = 0
        Somme_Puissance_nominal_fr_fr = 0

        For k = 2 To c_GENERATEURS.Count
            With c_GENERATEURS.Item(k)
                Somme_Puissance_nominal_fr_ch = Somme_Puissance_nominal_fr_ch + (.fT_Pn * .Nb_identique)
                Somme_Puissance_nominal_fr_fr = Somme_Puissance_nominal_fr_fr + (.fT_Pn_fr * .Nb_identique)
            End With
        Next

        ' Each call moves the hold counter, and the charge step runs this method once per
        ' generator after the first.
        If fI_flag_phase_max_ch = 2 Then
            fi_Duree_max_ch = 4
        Else
            fi_Duree_max_ch = Max(0, fi_Duree_max_ch - 1)
        End If

        If fi_Duree_max_ch > 0 Then
            'test si y a toujours présence de pointe

            If puiss_a_fournir_ch_totale > Somme_Puissance_nominal_fr_ch Then
                c_GENERATEURS.Item(1).fi_Puiss_ecrete_PACBE_ch = Max(0, puiss_a_fournir_ch_totale - Somme_Puissance_nominal_fr_ch)
                puiss_a_fournir_ch_totale = puiss_a_fournir_ch_totale - c_GENERATEURS.Item(1).fi_Puiss_ecrete_PACBE_ch
            Else
                c_GENERATEURS.Item(1).fi_Puiss_ecrete_PACBE_ch = 0
            End If

        Else

            If puiss_a_fournir_ch_totale > Somme_Puissance_nominal_fr_ch Then
                c_GENERATEURS.Item(1).fi_Puiss_ecrete_PACBE_ch = Max(0, puiss_a_fournir_ch_totale - Somme_Puissance_nominal_fr_ch)

                puiss_a_fournir_ch_totale = puiss_a_fournir_ch_totale - c_GENERATEURS.Item(1).fi_Puiss_ecrete_PACBE_ch
            Else

                c_GENERATEURS.Item(1).fi_Puiss_ecrete_PACBE_ch = 0
            End If

            If c_GENERATEURS.Item(1).fi_Puiss_ecrete_PACBE_ch <> 0 Then
                OUT.m_Flag_ALERTE(12)
            End If

        End If

        flag_is_reste_fr = False

        ' Example: 40 kW of cooling against 10 and 20 kW gives 13.33 and 26.67 by proportion, and
        ' the cascade below leaves these cooling values in place.
        If Somme_Puissance_nominal_fr_fr < puiss_a_fournir_fr_totale Then
            'cas ou la PACBE ne peut pas assurer la totallité de la puissance
            flag_is_reste_fr = True
            For k = 2 To c_GENERATEURS.Count
                With c_GENERATEURS.Item(k)
                    'transfert des parts GLOBAL au prorata
                    .fI_puis_a_fournir_fr = puiss_a_fournir_fr_totale * (.fT_Pn_fr * .Nb_identique) / Somme_Puissance_nominal_fr_fr

                End With
            Next

        End If


        ' Starting amounts are kept to turn assigned powers into shares. Example: 30 kW of heating
        ' against 20 and 15 kW gives 20 and 10, so shares of 0.667 and 0.333.
        Dim puiss_ch_cascade As Double = puiss_a_fournir_ch_totale
        Dim puiss_fr_cascade As Double = puiss_a_fournir_fr_totale
        For k = 2 To c_GENERATEURS.Count
            With c_GENERATEURS.Item(k)
                .fI_puis_a_fournir_ch = Min(puiss_a_fournir_ch_totale, .fT_Pn * .Nb_identique)
                puiss_a_fournir_ch_totale = Max(0, puiss_a_fournir_ch_totale - (.fT_Pn * .Nb_identique))
                If flag_is_reste_fr = False Then
                    .fI_puis_a_fournir_fr = Min(puiss_a_fournir_fr_totale, .fT_Pn_fr * .Nb_identique)
                    puiss_a_fournir_fr_totale = Max(0, puiss_a_fournir_fr_totale - (.fT_Pn_fr * .Nb_identique))
                End If

            End With
        Next
        'Récupération des parts globales TOTAL ch & fr
        For k = 2 To c_GENERATEURS.Count
            With c_GENERATEURS.Item(k)

                If .fT_is_CH Then
                    If puiss_ch_cascade > 0 Then
                        .fT_Part_Global_totale_ch = .fI_puis_a_fournir_ch / puiss_ch_cascade
                    Else
                        .fT_Part_Global_totale_ch = 0
                    End If
                End If

                If .fT_is_FR Then
                    If puiss_fr_cascade > 0 Then
                        .fT_Part_Global_totale_fr = .fI_puis_a_fournir_fr / puiss_fr_cascade
                    Else
                        .fT_Part_Global_totale_fr = 0
                    End If
                End If


            End With
        Next

        ' Per-zone values use the demand keys and add to the generators' yearly arrays at every
        ' step.
        For b = 1 To fT_NB_Bat
            For z = 1 To ft_Nbzone(b)

                For k = 2 To c_GENERATEURS.Count
                    With c_GENERATEURS.Item(k)
                        'CHV
                        If .fT_is_CH Then
                            '------ch
                            'par zone
                            temp = .fi_puis_a_fournir_ch_z
                            temp(b, z) = .fI_puis_a_fournir_ch * fI_Cle_Bat_ch(b, z)
                            .fi_puis_a_fournir_ch_z = temp

                            'cumul par batiment
                            temp = .fI_puis_a_fournir_ch_z_an
                            temp(b, z) = temp(b, z) + .fi_puis_a_fournir_ch_z(b, z)
                            .fI_puis_a_fournir_ch_z_an = temp
                            '------fr
                        End If
                        If .fT_is_FR Then
                            'par zone
                            temp = .fI_puis_a_fournir_fr_z
                            temp(b, z) = .fI_puis_a_fournir_fr * fI_Cle_Bat_fr(b, z)
                            .fI_puis_a_fournir_fr_z = temp
                            'cumul par batiment
                            temp = .fI_puis_a_fournir_fr_z_an
                            temp(b, z) = temp(b, z) + .fI_puis_a_fournir_fr_z(b, z)
                            .fI_puis_a_fournir_fr_z_an = temp

                        End If
                    End With
                Next
            Next
        Next
    End Sub

#Region "memoire descriptor"
    ''' <summary>
    ''' Resets step and run figures: value fields return to zero or False and arrays are released,
    ''' so m_Init must run again before any step method. Presence flags are then rebuilt from the
    ''' current network and solar systems, and the network, solar systems and generators clear their
    ''' own state.
    ''' </summary>
    Friend Sub Clear()
        fT_Twm = Nothing

        fT_Pnom_totale_fr = Nothing
        fT_Pnom_totale_ch = Nothing
        fT_ECS_Pnom_generation = Nothing

        fT_NB_Bat = Nothing
        fT_ECS_Surf_tot = Nothing
        fT_surf_ch_tot = Nothing
        fT_surf_fr_tot = Nothing

        fT_Tmin = Nothing

        fT_nf_file = Nothing
        fI_consommation_generation_ch = Nothing
        fI_consommation_generation_fr = Nothing
        fI_consommation_generation_Aux = Nothing

        fI_Energie_primaire_generation_ch = Nothing
        fI_Energie_primaire_generation_fr = Nothing
        fI_Energie_primaire_generation_Aux = Nothing

        fI_perte_recuperee = Nothing
        fI_perte_generation = Nothing
        fI_perte_paroi_generateurs = Nothing
        fI_perte_stockages = Nothing
        fI_Qrecuperee_generation_an = Nothing
        fI_Perte_totale_generation = Nothing
        fI_Perte_totale_paroi_generateurs = Nothing
        fI_Perte_totale_stockages_generateurs_an = Nothing
        fi_Q_recuperable = Nothing
        fI_conso_generation_ch = Nothing
        fI_conso_generation_fr = Nothing
        fI_conso_generation_aux = Nothing
        fI_conso_generation_part_fr_Latent = Nothing
        '-chauffage
        fI_Twhg = Nothing
        fI_puis_a_fournir_Total_ch = Nothing
        fI_puis_a_fournir_Total_fr = Nothing
        fI_ECS_Puiss_generation_an = Nothing

        fI_flag_marche = Nothing
        fI_mois_1 = Nothing
        'solaire
        fI_solaire_Fecs = Nothing
        fI_solaire_Fch = Nothing
        fI_solaire_ecs_Qdwsa = Nothing
        fI_solaire_ecs_Qgw = Nothing
        fI_solaire_ecs_Qgw_rec = Nothing
        fI_solaire_Cax = Nothing
        fI_fournie_par_solaire_ch = Nothing
        fI_fournie_par_solaire_ecs = Nothing
        'pointe
        fi_Puiss_ecrete_ch = Nothing
        fi_Puiss_ecrete_fr = Nothing
        fi_Duree_max_ch = Nothing
        fi_Duree_max_fr = Nothing


        'autre'

        fI_Qgw = Nothing
        fI_Qgw_rec = Nothing

        fI_puis_a_fournir_Total_ch_mois = Nothing
        fI_puis_a_fournir_Total_ecs_mois = Nothing
        '-batiment
        fI_Cle_Bat_ch = Nothing
        fI_Flag_bat_ch = Nothing
        fI_ECS_Cle_puiss_generation_z = Nothing
        fI_ECS_Flag_bat_generation = Nothing
        fI_Cle_Bat_fr = Nothing
        fI_Flag_bat_fr = Nothing

        fI_Cle_Zone_Surf_fr = Nothing
        fI_Cle_Zone_Surf_ch = Nothing
        fI_ECS_Cle_surf_generation_z = Nothing


        fI_En_a_fournir_ch = Nothing
        fI_En_a_fournir_fr = Nothing
        fI_En_a_fournir_fr_Latent = Nothing
        fI_ECS_Surf_z = Nothing
        fI_Surface_ch = Nothing
        fI_Surface_fr = Nothing

        fI_Platent = Nothing
        fI_En_Requis_ch = Nothing
        fI_En_Requis_fr = Nothing
        fI_En_Requis_fr_Latent = Nothing
        fI_En_Requis_CTA_ch = Nothing
        fI_En_Requis_CTA_fr = Nothing
        fI_En_Requis_fr_CTA_latent = Nothing

        fI_Pdis_perdu_ch = Nothing
        fI_Pdis_recuperable_ch = Nothing
        fI_Caux_Circ_ch = Nothing
        fI_Pdis_perdu_fr = Nothing
        fI_Pdis_recuperable_fr = Nothing
        fI_Caux_Circ_fr = Nothing

        fI_Tdep_max_ch = Nothing
        fI_Tret_min_ch = Nothing
        fI_flag_phase_max_ch = Nothing
        fI_flag_phase_max_fr = Nothing
        fI_TOcc_mois = Nothing
        fI_Occ = Nothing
        fi_Depassement_froid = Nothing
        fi_puis_a_fournir_Total_init_ecs = Nothing
        fi_puis_a_fournir_Total_init_ch = Nothing
        'variables

        'reseau/solaire
        If Reseau_Inter Is Nothing Then
            fT_Reseau_Inter_Existe = Nothing
        Else
            fT_Reseau_Inter_Existe = True
        End If


        ' Reading the network through the property above can also raise its flag; here each flag
        ' ends False when its part is absent.
        If c_SOLAIRES_SYSTEMES.Count > 0 Then
            fT_SOLAIRE_SYSTEME_Existe = True
        Else
            fT_SOLAIRE_SYSTEME_Existe = Nothing
        End If

        fI_ECS_Qw_generation_z_h = Nothing
        fI_ECS_Qw_generation_z_h = Nothing

        fI_ECS_Qw_generation_b_h = Nothing
        fI_ECS_Qw_generation_b_h = Nothing
        fI_ECS_Qw_generation_h = Nothing
        fI_ECS_Qw_generation_z_an = Nothing
        fI_ECS_Qw_generation_z_an = Nothing
        fI_ECS_Qw_generation_b_an = Nothing
        fI_ECS_Qw_generation_b_an = Nothing
        fI_ECS_Qw_generation_an = Nothing
        '-ECS--------------------------ELECtricite------------------------------------------------
        fI_ECS_Qdw_generation_z_h = Nothing
        fI_ECS_Qdw_generation_z_h = Nothing

        fI_ECS_Qdw_generation_b_h = Nothing
        fI_ECS_Qdw_generation_b_h = Nothing
        fI_ECS_Qdw_generation_h = Nothing

        fI_ECS_Qdw_generation_z_an = Nothing
        fI_ECS_Qdw_generation_z_an = Nothing

        fI_ECS_Qdw_generation_b_an = Nothing
        fI_ECS_Qdw_generation_b_an = Nothing
        fI_ECS_Qdw_generation_an = Nothing
        'ECS Energie recuperer
        fI_ECS_Qdwrec_generation_z_h = Nothing
        fI_ECS_Qdwrec_generation_z_h = Nothing

        fI_ECS_Qdwrec_generation_b_h = Nothing
        fI_ECS_Qdwrec_generation_b_h = Nothing
        fI_ECS_Qdwrec_generation_h = Nothing

        fI_ECS_Qdwrec_generation_z_an = Nothing
        fI_ECS_Qdwrec_generation_z_an = Nothing

        fI_ECS_Qdwrec_generation_b_an = Nothing
        fI_ECS_Qdwrec_generation_b_an = Nothing
        fI_ECS_Qdwrec_generation_an = Nothing
        'variables  calcul ECS
        ' ECS pertes_reseau
        fI_ECS_Qgw_generation_z_an = Nothing
        fI_ECS_Qgw_generation_z_an = Nothing
        fI_ECS_Qgw_generation_an = Nothing

        fI_ECS_Qgwrec_generation_z_an = Nothing
        fI_ECS_Qgwrec_generation_z_an = Nothing
        fI_ECS_Qgwrec_generation_an = Nothing
        ft_is_PLANCHER_APPOINT_ELEC = False

        ' Nested objects are cleared after this class's own figures.
        If c_Reseau_Inter IsNot Nothing Then
            c_Reseau_Inter.Clear()

        End If

        For s As Int16 = 1 To c_SOLAIRES_SYSTEMES.Count
            c_SOLAIRES_SYSTEMES.Item(s).Clear()
        Next

        For k As Int16 = 1 To c_GENERATEURS.Count
            c_GENERATEURS.Item(k).Clear()

        Next
    End Sub
#End Region

End Class
