Imports System.Math

Public Class VELLATRO_GROUPE


#Region "CXF & ERREURS "


    Private c_name As String

#End Region

    Public ft_p_Agr_permea As Double

#Region "CX3 variables"


    Private c_TypeGroupe As Short

    ''' <summary>
    ''' Exposes fI_Tic_ThE. m_INIT_GROUPE seeds it at 20, m_ThE_Determine_Tic_groupe raises it as
    ''' steps run, and m_THE_Calcul_Tic_du_Groupe writes 9999 when Ind_CE1_CE2 is not 1. So 9999
    ''' marks a group for which the value was not computed.
    ''' </summary>
    Public ReadOnly Property Tic() As Double
        Get
            Tic = fI_Tic_ThE
        End Get
    End Property


    Private c_Id As Short

    ''' <summary>
    ''' Group area. It scales the volume (3 × AGr), inertia, lighting load and nominal flows in
    ''' m_INIT_GROUPE. It is also the divisor of the Agr_v/AGr weights there and of the 28-day means
    ''' in m_periode_chaud_froid_28j, so it must be nonzero before those run.
    ''' </summary>
    Private c_AGr As Double

    ''' <summary>
    ''' S_farid and S_baiefarid only affect results when CLIMAT.calcul_projet is 0 and FLAG_ENV_ThE
    ''' is set. In that case m_Surface_paroies_baies caps the vertical bay area at half of S_farid.
    ''' </summary>
    Private c_S_farid As Double

    Private c_S_baiefarid As Double
    ''' <summary>
    ''' Horizontal counterpart of the S_farid pair. Under the same mode test,
    ''' m_Surface_paroies_baies caps horizontal bay area at 10 percent of S_plancherHaut_reno.
    ''' </summary>
    Private c_S_plancherHaut_reno As Double

    Private c_S_baie_plancherHaut_reno As Double

    ''' <summary>
    ''' These two collections are created here at declaration; the other five are created in
    ''' Class_Initialize_Renamed. Clear resets the items of those five but leaves the items of these
    ''' two untouched.
    ''' </summary>
    Private c_LINEAIRES As New VELLATRO_LINEAIRES
    Private c_PAROI_OPAQUES As New VELLATRO_Paroi_opaques


    ''' <summary>
    ''' Group averages filled by m_Facteur_solaire_moyen. The _c values become Sw_1 of the generated
    ''' walls in m_affecte_parois_projet: opv for the four vertical walls and oph for the horizontal
    ''' one.
    ''' </summary>
    Public fT_S_oph_c As Double
    Public fT_S_oph_e As Double
    Public fT_S_opv_c As Double
    Public fT_S_opv_e As Double

    ''' <summary>
    ''' Both emitter flags start True. m_INIT_Emetteur sets one False only when every emission has a
    ''' zero type for that mode. The cooling flag decides in m_Calcule_besoin whether a negative
    ''' flux is served.
    ''' </summary>
    Public fT_Flag_Emetteur_chaud As Boolean
    Public fT_Flag_Emetteur_froid As Boolean
    Public fT_Flag_Presence_Emetteur_chaud As Boolean
    Public fT_Flag_Presence_Emetteur_froid As Boolean
    Public ft_Az As Double
    Public fT_cle_Zone As Short
    Public fT_cle_bat As Short
    ''' <summary>
    ''' fT_Nb_baie counts the bay walls at the head of PAROIS, and fT_ipmax is that count plus five
    ''' generated walls. Loops over bays stop at fT_Nb_baie; loops over all walls run to fT_ipmax.
    ''' </summary>
    Public fT_Nb_baie As Short
    Public fT_ipmax As Short
    ''' <summary>
    ''' Set to 3 × AGr in m_INIT_GROUPE. It sizes the 10 × Vol test flux in m_FLOCAL and the air
    ''' mass in the humidity balance.
    ''' </summary>
    Public fT_Vol As Double
    Public fT_Em_Count As Short
    Public fT_Usage As Short
    Public ft_Hz As Double
    ''' <summary>
    ''' Sum of opaque conductance, bay conductance and 0.34 × fT_Qnomtot, built in
    ''' m_Calcule_ResistancesRC_Fixes. m_calcul_pnc_pnf and m_THE_Dti read it afterwards.
    ''' </summary>
    Public fT_Rc_H As Double
    Public fT_Ind_TE As Short
    Public fT_RC_Hgms As Double
    Public fT_Ap_ver_gr As Double
    Public fT_Ap_horiz_gr As Double
    Public fT_Ap_op_plancherbas_gr As Double
    Public fT_Ap_baie_hor_gr As Double
    Public fT_Ap_baie_ver_gr As Double
    Public fT_AT_baie_gr As Double
    Public fT_AT_groupe As Double
    Public fT_ATbat_groupe As Double
    Public ft_Ubat_groupe As Double
    Public fT_Ubat_baie_groupe As Double
    Public fT_Ubat_op_groupe As Double
    Public ft_Ht_groupe As Double
    Public fT_AT_op_groupe As Double
    Public fT_p_Agr As Double
    ''' <summary>
    ''' Ventilation values weighted by Agr_v/AGr in m_INIT_GROUPE. m_EQUIVAERO uses it to set
    ''' fi_Tnc: 0 gives fI_Ti and 1 gives the outdoor temperature.
    ''' </summary>
    Public fT_b_equiv As Double
    Public fT_Q4pa_gr As Double

    Public fi_QvaSouffle As Double
    Public fi_QvaRepris As Double
    Public fi_QvaSouffle_mini As Double
    Public fi_QvaSouffle_mini_inoc As Double
    Public fi_QvaSouffle_maxi As Double
    Public fi_QvaRepris_mini As Double
    Public fi_QvaRepris_mini_inoc As Double
    Public fi_QvaRepris_maxi As Double
    ''' <summary>
    ''' Temperature assigned to the Qmententr inflow in m_EQUIVAERO. It is outdoor temperature when
    ''' CLIMAT.FLAG_ENV_ThC is set, and interpolated between fI_Ti and outdoor temperature
    ''' otherwise.
    ''' </summary>
    Public fi_Tnc As Double
    Public fI_AppSens As Double
    Public fI_Applat As Double
    ''' <summary>
    ''' Occupancy indicator. m_Calcul_Mensuelle_Groupe uses it as a 0/1 weight, and other methods
    ''' compare it with 1 or 0, so only those two values give a consistent occupied/unoccupied
    ''' split.
    ''' </summary>
    Public fI_Iocc As Short
    Public fI_IEcl As Short
    Public fI_Ticc As Double
    Public fI_Ticf As Double
    Public fI_Tcc As Double
    Public fI_Tcf As Double
    Public fI_Tarecu As Double
    Public fI_Warecu As Double
    Public fI_Qmarecu As Double
    Public fI_Tasou As Double
    Public fI_Wasou As Double
    Public fI_QmaSou As Double
    Public fI_QmaParext As Double
    Public fI_Qmdefentr As Double
    Public fI_Qmdefextr As Double
    Public fI_Qmententr As Double
    Public fI_Qmentextr As Double
    Public fI_QmafenSou As Double
    Public fI_QmafenRep As Double
    Public fI_QmCondalg As Double
    Public fI_Qvcondalg As Double
    Public fI_QvcondExt As Double
    Public fI_QvcondEnt As Double
    Public fI_QvfenSou As Double
    Public fI_QvdefEnt_moy_occ As Double
    Public fI_QvdefExt_moy_occ As Double
    Public fI_QventEnt_moy_occ As Double
    Public fI_QventExt_moy_occ As Double
    Public fI_QvafenSou_moy_occ As Double
    Public fI_QvafenRep_moy_occ As Double
    Public fI_QvaSou_moy_occ As Double
    Public fI_Qvarep_moy_occ As Double
    Public fI_QvCondEnt_moy_occ As Double
    Public fI_QvCondExt_moy_occ As Double
    Public fI_QvdefEnt_moy_inoc As Double
    Public fI_QvdefExt_moy_inoc As Double
    Public fI_QventEnt_moy_inoc As Double
    Public fI_QventExt_moy_inoc As Double
    Public fI_QvafenSou_moy_inoc As Double
    Public fI_QvafenRep_moy_inoc As Double
    Public fI_QvaSou_moy_inoc As Double
    Public fI_Qvarep_moy_inoc As Double
    Public fI_QvCondEnt_moy_inoc As Double
    Public fI_QvCondExt_moy_inoc As Double
    Public fI_Ti As Double
    Public fI_Wi As Double
    Public fI_Tic_ThE As Double
    Public fI_EnRequis_ch As Double
    Public fI_EnRequis_fr As Double
    Public fI_QmaRep As Double
    Public fI_plat As Double
    ''' <summary>
    ''' When set, m_Energie_requise_par_reseau raises each heating network's phase flag to at least
    ''' 2 instead of 1.
    ''' </summary>
    Public fi_Flag_relance_ch As Boolean
    Public fI_FthRecup As Double
    Public fI_FthRecup_ventilateur As Double
    Public fI_Tmini As Double
    Public fI_Fsl As Double
    Public fI_Fsh As Double
    Public fI_Fsd As Double
    Public fI_Fsvl As Double
    Public fI_Nbh_ch As Short
    Public fI_Nbh_fr As Short
    Public fI_pib As Double
    Public ft_FreeFile As Short
    Public fT_Meagr As Double

    ''' <summary>
    ''' Computed once by m_THE_Dti and subtracted from fI_TOP after every summer solve in
    ''' m_THE_Calcul_Tic_du_Groupe.
    ''' </summary>
    Private fi_dti As Double
    ''' <summary>
    ''' Indoor and outdoor air densities from Patm/Rv/(DeltaG + W)/(T + 273.15). m_INIT_Pas_En_Cours
    ''' refreshes both; Roair_int is refreshed again after the humidity balance. They convert
    ''' between volume and mass flows.
    ''' </summary>
    Private Roair_int As Double
    Private Roair_ext As Double
    ''' <summary>
    ''' Slope and intercept of the line Fsysc = AGROUPE × T + BGROUPE fitted in m_FLOCAL.
    ''' m_Calcule_besoin evaluates it at setpoints and m_ThE_FL at trial temperatures.
    ''' </summary>
    Private fI_AGROUPE As Double
    Private fI_BGROUPE As Double
    Private fi_Qw_gr As Double
    Private fi_CECS_gr As Double
    ''' <summary>
    ''' Convective system flux fed into the RC network. m_Calcule_besoin sets it positive to heat
    ''' and negative to cool; m_FLOCAL and the summer solve set it temporarily.
    ''' </summary>
    Private fI_Fsysc As Double
    Private fI_Fsysr As Double
    ''' <summary>
    ''' fI_Fsysc_b keeps the raw flux. fI_Fsysc_f is the flux actually served: negative values
    ''' become 0 when the group has no cooling emitter.
    ''' </summary>
    Private fI_Fsysc_b As Double
    Private fI_Fsysc_f As Double
    Private fI_Einat_gr As Double
    Private fI_Fintc As Double
    Private fI_Fintr As Double
    Private fI_TMFIN As Double
    Private fI_TOP As Double
    Private fI_Ch_ecl_Gr As Double
    Private fI_Pventil As Double
    ''' <summary>
    ''' Daily heating and cooling totals for 28 days, used at indices 1 to 28 (index 0 of the 0..28
    ''' array is never written). m_periode_chaud_froid_28j fills them and averages them.
    ''' </summary>
    Private fi_Chmoy_28j As Double
    Private fi_Frmoy_28j As Double
    Private fi_besointmp_ch(28) As Double
    Private fi_besointmp_fr(28) As Double
    ''' <summary>
    ''' Running sums for the current day. They reset when CLIMAT.IHJ is 1 and are stored into the
    ''' 28-day arrays when it is 24.
    ''' </summary>
    Private tmp_jour_ch As Double
    Private tmp_jour_fr As Double
    Private fI_Aouvete As Double
    Private fI_Rouvete As Double
    ''' <summary>
    ''' Operative temperature of the previous step, copied in m_INIT_Pas_En_Cours before the step
    ''' changes fI_TOP. The opening ratio in m_ThE_calcul_Rouvete_Aouvete depends on it.
    ''' </summary>
    Private fI_TOP_prev As Double
    Private fI_Qv_ouvete As Double
    Private fI_Rsurvete As Double
    Private fi_Qv_survete As Double
    Private fI_Qv_ete As Double
    Private fI_Qma_ete As Double
    Private fi_cpr As Double
    Private fI_Hges As Double
    ''' <summary>
    ''' Indoor humidity at the start of the step, the starting point of the exponential approach in
    ''' m_calcule_Bilan_hydrique. It takes fI_Wi only in
    ''' m_SAUVEGARDE_Conditions_Groupe_Pour_Pas_Suivant.
    ''' </summary>
    Private fI_wiprev As Double
    ''' <summary>
    ''' The two indoor temperatures from m_FLOCAL: fI_Tin with no system flux and fI_Tic with the 10
    ''' × Vol test flux. Their difference sets the slope fI_AGROUPE.
    ''' </summary>
    Private fI_Tin As Double
    Private fI_Tic As Double
    Private fI_Prs As Double
    Private fI_PWint As Double
    Private fI_FeclC As Double
    Private fI_FeclR As Double
    Private fI_Teieq As Double
    Private fI_Weieq As Double
    Private fI_Qmaeieq As Double
    ''' <summary>
    ''' RC node results from m_Calcule_Temperatures_RC_CALCTNET. fI_TM is the mean of start and end
    ''' mass temperatures, fI_TS is the surface node, and fI_TRM = 2 × TOP − Ti.
    ''' </summary>
    Private fI_TM As Double
    Private fI_TS As Double
    Private fI_TRM As Double
    ''' <summary>
    ''' Counts of occupied and unoccupied calls to m_Calcul_Mensuelle_Groupe.
    ''' m_COMPILATION_Debits_moyens_Annuel_Groupe uses them as divisors.
    ''' </summary>
    Private fI_Nb_occ_an As Double
    Private fI_Nb_inocc_an As Double

    Public Property name() As String
        Get
            name = c_name
        End Get
        Set(ByVal value As String)
            c_name = value
        End Set
    End Property
    Public Property TypeGroupe() As Short
        Get
            TypeGroupe = c_TypeGroupe
        End Get
        Set(ByVal value As Short)
            c_TypeGroupe = value
        End Set
    End Property


    Public Property id() As Short
        Get
            id = c_Id
        End Get
        Set(ByVal value As Short)
            c_Id = value
        End Set
    End Property
    Public Property AGr() As Double
        Get
            AGr = c_AGr
        End Get
        Set(ByVal value As Double)
            c_AGr = value
        End Set
    End Property

    Public Property S_farid() As Double
        Get
            S_farid = c_S_farid
        End Get
        Set(ByVal value As Double)
            c_S_farid = value
        End Set
    End Property


    Public Property S_baiefarid() As Double
        Get
            S_baiefarid = c_S_baiefarid
        End Get
        Set(ByVal value As Double)
            c_S_baiefarid = value
        End Set
    End Property

    Public Property S_plancherHaut_reno() As Double
        Get
            S_plancherHaut_reno = c_S_plancherHaut_reno
        End Get
        Set(ByVal value As Double)
            c_S_plancherHaut_reno = value
        End Set
    End Property


    Public Property S_baie_plancherHaut_reno() As Double
        Get
            S_baie_plancherHaut_reno = c_S_baie_plancherHaut_reno
        End Get
        Set(ByVal value As Double)
            c_S_baie_plancherHaut_reno = value
        End Set
    End Property

    Private c_Am As Double
    Private c_Cm As Double
    Private c_Cms As Double

    Public Property Am() As Double
        Get
            Am = c_Am
        End Get
        Set(ByVal value As Double)
            c_Am = value
        End Set
    End Property

    Public Property Cm() As Double
        Get
            Cm = c_Cm
        End Get
        Set(ByVal value As Double)
            c_Cm = value
        End Set
    End Property

    Public Property Cms() As Double
        Get
            Cms = c_Cms
        End Get
        Set(ByVal value As Double)
            c_Cms = value
        End Set

    End Property

    Private c_Ind_CE1_CE2 As Short

    Public Property Ind_CE1_CE2() As Short
        Get
            Ind_CE1_CE2 = c_Ind_CE1_CE2
        End Get
        Set(ByVal value As Short)
            c_Ind_CE1_CE2 = value
        End Set
    End Property

    Private c_Httf As Double

    Public Property Httf() As Double
        Get
            Httf = c_Httf
        End Get
        Set(ByVal value As Double)
            c_Httf = value
        End Set
    End Property


    Private c_Qv_survetedis As Double


    Public Property Qv_survetedis() As Double
        Get
            Qv_survetedis = c_Qv_survetedis
        End Get
        Set(ByVal value As Double)
            c_Qv_survetedis = value
        End Set
    End Property

    Private c_Aouvete As Double

    Public Property Aouvete() As Double
        Get
            Aouvete = c_Aouvete
        End Get
        Set(ByVal value As Double)
            c_Aouvete = value
        End Set
    End Property


    Private c_PAROIS As VELLATRO_PAROIS



    ''' <summary>
    ''' The m_affecte_* methods and Clear replace this collection object with a new one. Any
    ''' reference taken before those calls keeps pointing to the old walls.
    ''' </summary>
    Friend Property PAROIS() As VELLATRO_PAROIS

        Get
            PAROIS = c_PAROIS
        End Get

        Set(ByVal value As VELLATRO_PAROIS)
            c_PAROIS = value
        End Set

    End Property

    Private c_BAIES_PROJET As VELLATRO_BAIES_PROJET


    Public Property BAIES_PROJET() As VELLATRO_BAIES_PROJET
        Get
            BAIES_PROJET = c_BAIES_PROJET
        End Get

        Set(ByVal value As VELLATRO_BAIES_PROJET)
            c_BAIES_PROJET = value
        End Set
    End Property

    Private c_classeinertie As Short

    Public Property classeInertie() As Short
        Get
            classeInertie = c_classeinertie
        End Get

        Set(ByVal value As Short)
            c_classeinertie = value
        End Set
    End Property

    Private c_classeinertie_seq As Short

    Public Property classeInertie_seq() As Short
        Get
            classeInertie_seq = c_classeinertie_seq
        End Get

        Set(ByVal value As Short)
            c_classeinertie_seq = value
        End Set
    End Property

    Private c_ECLAIRAGES As VELLATRO_ECLAIRAGES


    Public Property ECLAIRAGES() As VELLATRO_ECLAIRAGES
        Get
            ECLAIRAGES = c_ECLAIRAGES
        End Get
        Set(ByVal value As VELLATRO_ECLAIRAGES)
            c_ECLAIRAGES = value
        End Set
    End Property

    Private c_EMISSIONS As VELLATRO_EMISSIONS

    Public Property EMISSIONS() As VELLATRO_EMISSIONS
        Get
            EMISSIONS = c_EMISSIONS
        End Get

        Set(ByVal value As VELLATRO_EMISSIONS)
            c_EMISSIONS = value
        End Set
    End Property

    Private c_VENTILATIONS As VELLATRO_VENTILATIONS

    Public Property VENTILATIONS() As VELLATRO_VENTILATIONS
        Get
            VENTILATIONS = c_VENTILATIONS
        End Get
        Set(ByVal value As VELLATRO_VENTILATIONS)
            c_VENTILATIONS = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the occupied-step counter that m_Calcul_Mensuelle_Groupe increments; Nb_inocc_an
    ''' below does the same for unoccupied steps.
    ''' </summary>
    Friend Property Nb_occ_an() As Double
        Get
            Nb_occ_an = fI_Nb_occ_an
        End Get
        Set(ByVal value As Double)
            fI_Nb_occ_an = value
        End Set
    End Property

    Friend Property Nb_inocc_an() As Double
        Get
            Nb_inocc_an = fI_Nb_inocc_an
        End Get
        Set(ByVal value As Double)
            fI_Nb_inocc_an = value
        End Set
    End Property

    Public Property LINEAIRES() As VELLATRO_LINEAIRES
        Get
            LINEAIRES = c_LINEAIRES
        End Get
        Set(ByVal value As VELLATRO_LINEAIRES)
            c_LINEAIRES = value
        End Set
    End Property

    Public Property PAROI_OPAQUES() As VELLATRO_Paroi_opaques
        Get
            PAROI_OPAQUES = c_PAROI_OPAQUES
        End Get
        Set(ByVal value As VELLATRO_Paroi_opaques)
            c_PAROI_OPAQUES = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the start state that the first simulated step reads. It creates the collections that
    ''' are not created at declaration, and sets both emitter flags True until m_INIT_Emetteur
    ''' decides otherwise.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        c_PAROIS = New VELLATRO_PAROIS
        c_ECLAIRAGES = New VELLATRO_ECLAIRAGES
        c_EMISSIONS = New VELLATRO_EMISSIONS
        c_VENTILATIONS = New VELLATRO_VENTILATIONS
        c_BAIES_PROJET = New VELLATRO_BAIES_PROJET
        fT_Flag_Emetteur_froid = True
        fT_Flag_Emetteur_chaud = True
        fT_Ap_ver_gr = 0
        fT_Ap_horiz_gr = 0
        fT_Ap_op_plancherbas_gr = 0
        fT_Ap_baie_hor_gr = 0
        fT_Ap_baie_ver_gr = 0
        fT_cle_Zone = 0
        fT_Nb_baie = 0
        fT_ipmax = 0
        fT_p_Agr = 0
        fT_Cm = 0
        fT_Cms = 0
        fT_Am = 0
        fT_Vol = 0
        fT_Aeclnat = 0
        fT_RC_Htl = 0
        fT_RC_Hth = 0
        fT_Apinterne_groupe = 0
        fT_RC_hrs = 0
        fT_RC_his = 0
        fT_RC_Hgis = 0
        fT_RC_Hgms = 0
        fT_RC_Hgem = 0
        fT_RC_Ptop = 0
        fT_RC_Prm = 0
        fT_RC_Prmd = 0
        fT_RC_Prsd = 0
        fT_Rc_H = 0
        c_TypeGroupe = 0
        fI_AppSens = 0
        fI_Applat = 0
        fI_Tarecu = 0
        fI_Warecu = 0
        fI_Qmarecu = 0
        fI_Tasou = 0
        fI_Wasou = 0
        fI_QmaSou = 0
        fI_QmaParext = 0
        fI_FthRecup = 0
        fI_FthRecup_ventilateur = 0
        fI_Fsysc = 0
        fI_Fsysc_f = 0
        fI_Fsysc_b = 0
        fI_Fsysr = 0
        fI_QmaRep = 0
        ' Indoor, mass, surface and inflow temperatures start at 18 and humidities at 0.01. This
        ' gives the first RC update (through fI_Tmini) and the first humidity balance (through
        ' fI_wiprev) a defined starting point.
        fI_Ti = 18
        fI_Wi = 0.01
        fI_Tin = 18
        fI_TMFIN = 18
        fI_TM = 18
        fI_TS = 18
        fI_TRM = 18
        fI_Ti = 18
        fI_Wi = 0.01
        fI_Tcc = 0
        fI_Tcf = 0
        fI_Teieq = 18
        fI_Weieq = 0.01
        fT_Hgei = 0
        fI_Tmini = 18
        fI_wiprev = 0.01
        fI_Hgei = 0
        fI_Hges = 0
        fI_Prs = 0
        fI_Fsl = 0
        fI_Fsh = 0
        fI_Fsd = 0
        fI_Fsvl = 0
        fI_Fintc = 0
        fI_Fintr = 0
        fI_AGROUPE = 0
        fI_BGROUPE = 0
        fI_PWint = 0
        fI_Qmaeieq = 0
        fI_Iocc = 0
        fI_Einat_gr = 0
        fI_IEcl = 0
        fI_Ch_ecl_Gr = 0
        fI_FeclC = 0
        fI_FeclR = 0
        fI_Nb_occ_an = 0
        fI_Nb_inocc_an = 0
        fI_Nbh_ch = 0
        fI_Nbh_fr = 0
        fI_QvdefEnt_moy_occ = 0
        fI_QvdefExt_moy_occ = 0
        fI_QventEnt_moy_occ = 0
        fI_QventExt_moy_occ = 0
        fI_QvafenSou_moy_occ = 0
        fI_QvafenRep_moy_occ = 0
        fI_QvaSou_moy_occ = 0
        fI_Qvarep_moy_occ = 0
        fI_QvCondEnt_moy_occ = 0
        fI_QvCondExt_moy_occ = 0
        fI_QvdefEnt_moy_inoc = 0
        fI_QvdefExt_moy_inoc = 0
        fI_QventEnt_moy_inoc = 0
        fI_QventExt_moy_inoc = 0
        fI_QvafenSou_moy_inoc = 0
        fI_QvafenRep_moy_inoc = 0
        fI_QvaSou_moy_inoc = 0
        fI_Qvarep_moy_inoc = 0
        fI_QvCondEnt_moy_inoc = 0
        fI_QvCondExt_moy_inoc = 0
    End Sub

    ''' <summary>
    ''' All set-up happens in Class_Initialize_Renamed, so a new group starts in the same state that
    ''' Clear restores for most fields.
    ''' </summary>
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Drops the five collections created in Class_Initialize_Renamed and zeroes both 28-day
    ''' histories. c_LINEAIRES and c_PAROI_OPAQUES are left as they are.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        c_PAROIS = Nothing
        c_ECLAIRAGES = Nothing
        c_EMISSIONS = Nothing
        c_VENTILATIONS = Nothing
        c_BAIES_PROJET = Nothing
        System.Array.Clear(fi_besointmp_ch, 0, fi_besointmp_ch.Length)
        System.Array.Clear(fi_besointmp_fr, 0, fi_besointmp_fr.Length)
    End Sub

    ''' <summary>
    ''' Builds a "GROUPE" node. Each scalar becomes a child holding a name and a text value,
    ''' followed by the serialized children of each collection. FromXML reads the same names back.
    ''' </summary>
    Friend Function ToXml() As CX_node
        Dim lT_node As New CX_node
        Dim I As Short

        lT_node.name = "GROUPE"
        lT_node.Nodes.Add(New CX_node)
        ' Appending an empty node and then addressing Nodes(Nodes.Count) fills the child just
        ' added; this depends on the collection being 1-based.
        lT_node.Nodes(lT_node.Nodes.Count).SetValues("Id", Str(c_Id))
        lT_node.Nodes.Add(New CX_node)
        lT_node.Nodes(lT_node.Nodes.Count).SetValues("Name", c_name)
        lT_node.Nodes.Add(New CX_node)
        ' TypeGroupe goes through CStr, while the other numbers use Str. Str writes a leading
        ' space for non-negative values and always uses a period as decimal separator.
        lT_node.Nodes(lT_node.Nodes.Count).SetValues("TypeGroupe", CStr(c_TypeGroupe))
        lT_node.Nodes.Add(New CX_node)
        lT_node.Nodes(lT_node.Nodes.Count).SetValues("Agr", Str(c_AGr))
        lT_node.Nodes.Add(New CX_node)
        lT_node.Nodes(lT_node.Nodes.Count).SetValues("Ind_CE1_CE2", Str(c_Ind_CE1_CE2))
        lT_node.Nodes.Add(New CX_node)
        lT_node.Nodes(lT_node.Nodes.Count).SetValues("classeinertie", Str(c_classeinertie))
        lT_node.Nodes.Add(New CX_node)
        lT_node.Nodes(lT_node.Nodes.Count).SetValues("classeinertie_Seq", Str(c_classeinertie_seq))
        lT_node.Nodes.Add(New CX_node)
        lT_node.Nodes(lT_node.Nodes.Count).SetValues("Cm", Str(c_Cm))
        lT_node.Nodes.Add(New CX_node)
        lT_node.Nodes(lT_node.Nodes.Count).SetValues("Cms", Str(c_Cms))
        lT_node.Nodes.Add(New CX_node)
        lT_node.Nodes(lT_node.Nodes.Count).SetValues("Am", Str(c_Am))
        lT_node.Nodes.Add(New CX_node)
        lT_node.Nodes(lT_node.Nodes.Count).SetValues("Httf", Str(c_Httf))
        lT_node.Nodes.Add(New CX_node)
        lT_node.Nodes(lT_node.Nodes.Count).SetValues("Qv_survetedis", Str(c_Qv_survetedis))
        lT_node.Nodes.Add(New CX_node)
        lT_node.Nodes(lT_node.Nodes.Count).SetValues("Aouvete", Str(c_Aouvete))
        lT_node.Nodes.Add(New CX_node)
        lT_node.Nodes(lT_node.Nodes.Count).SetValues("S_farid", Str(c_S_farid))
        lT_node.Nodes.Add(New CX_node)
        lT_node.Nodes(lT_node.Nodes.Count).SetValues("S_baiefarid", Str(c_S_baiefarid))
        lT_node.Nodes.Add(New CX_node)
        lT_node.Nodes(lT_node.Nodes.Count).SetValues("S_plancherHaut_reno", Str(c_S_plancherHaut_reno))
        lT_node.Nodes.Add(New CX_node)
        lT_node.Nodes(lT_node.Nodes.Count).SetValues("S_baie_plancherHaut_reno", Str(c_S_baie_plancherHaut_reno))

        ' Child collections are written in a fixed order: bays, lighting, emissions, ventilations,
        ' opaque walls, linear items. Each loop runs from 1 to Count, so an empty collection adds
        ' nothing.
        For I = 1 To c_BAIES_PROJET.Count
            lT_node.Nodes.Add(c_BAIES_PROJET(I).ToXml())
        Next I
        For I = 1 To ECLAIRAGES.Count
            lT_node.Nodes.Add(ECLAIRAGES(I).ToXml())
        Next I
        For I = 1 To EMISSIONS.Count
            lT_node.Nodes.Add(EMISSIONS(I).ToXml())
        Next I
        For I = 1 To c_VENTILATIONS.Count
            lT_node.Nodes.Add(VENTILATIONS(I).ToXml())
        Next I
        For I = 1 To c_PAROI_OPAQUES.Count
            lT_node.Nodes.Add(PAROI_OPAQUES(I).ToXml())
        Next I
        For I = 1 To c_LINEAIRES.Count
            lT_node.Nodes.Add(c_LINEAIRES(I).ToXml())
        Next I

        ToXml = lT_node
    End Function

    ''' <summary>
    ''' Restores the scalars written by ToXml and hands each child list to its collection's own
    ''' FromXML. Numbers go through Val, which stops at the first character it cannot read, so a
    ''' missing or empty value becomes 0.
    ''' </summary>
    Friend Sub FromXML(ByRef node As CX_node)
        c_name = node.Fieldnode("Name").value
        ' Commas are turned into periods before Val, because Val only accepts a period as decimal
        ' point; "12,5" then reads as 12.5 instead of 12. CShort raises an error for values
        ' outside the Short range.
        c_TypeGroupe = CShort(Val(Replace(node.Fieldnode("TypeGroupe").value, ",", ".")))
        c_Ind_CE1_CE2 = CShort(Val(Replace(node.Fieldnode("Ind_CE1_CE2 ").value, ",", ".")))
        ' The inertia codes are read without the comma replacement. For a value such as "3,0", Val
        ' stops at the comma and still gives 3.
        c_classeinertie = CShort(Val(node.Fieldnode("classeinertie").value))
        c_classeinertie_seq = CShort(Val(node.Fieldnode("classeinertie_Seq").value))
        c_Httf = Val(Replace(node.Fieldnode("Httf").value, ",", "."))
        c_Qv_survetedis = Val(Replace(node.Fieldnode("Qv_survetedis").value, ",", "."))
        c_Aouvete = Val(Replace(node.Fieldnode("Aouvete").value, ",", "."))
        c_Cm = Val(Replace(node.Fieldnode("Cm").value, ",", "."))
        c_Cms = Val(Replace(node.Fieldnode("Cms").value, ",", "."))
        c_Am = Val(Replace(node.Fieldnode("Am").value, ",", "."))
        c_S_farid = Val(Replace(node.Fieldnode("S_farid").value, ",", "."))
        c_S_baiefarid = Val(Replace(node.Fieldnode("S_baiefarid").value, ",", "."))
        c_S_plancherHaut_reno = Val(Replace(node.Fieldnode("S_plancherHaut_reno").value, ",", "."))
        c_S_baie_plancherHaut_reno = Val(Replace(node.Fieldnode("S_baie_plancherHaut_reno").value, ",", "."))
        ' When the NumeroGroupe lookup returns a node with an empty name, the identifier comes
        ' from the "Id" child that ToXml writes; otherwise NumeroGroupe wins.
        If node.Fieldnode("NumeroGroupe").name = "" Then
            c_Id = CShort(Val(Replace(node.Fieldnode("Id").value, ",", ".")))
        Else
            c_Id = CShort(Val(Replace(node.Fieldnode("NumeroGroupe").value, ",", ".")))
        End If
        c_AGr = Val(Replace(node.Fieldnode("Agr").value, ",", "."))

        ' Each collection receives only the child nodes with its tag. This replaces the
        ' collection's content from the document.
        c_BAIES_PROJET.FromXML(node.Fieldsnodes("BAIE"))
        c_ECLAIRAGES.FromXML(node.Fieldsnodes("ECLAIRAGE"))
        c_EMISSIONS.FromXML(node.Fieldsnodes("EMISSION"))
        c_VENTILATIONS.FromXML(node.Fieldsnodes("VENTILATION"))
        c_PAROI_OPAQUES.FromXML(node.Fieldsnodes("PAROI_OPAQUE"))
        c_LINEAIRES.FromXML(node.Fieldsnodes("LINEAIRE"))
    End Sub

    ''' <summary>
    ''' Keeps a running maximum of the operative temperature used as the group's comfort result. At
    ''' the first simulated step the result is reset to fI_TOP, so values from an earlier run do not
    ''' carry over.
    ''' </summary>
    Public Sub m_ThE_Determine_Tic_groupe()
        If CLIMAT.T_simul = 1 Then fI_Tic_ThE = fI_TOP
        Select Case fT_Usage
            ' For this list of usage codes, the maximum is updated when CLIMAT.JSEM is 7. For
            ' other usages it is updated only when JSEM is 5 and the step is occupied. Example:
            ' fI_TOP 27.3 against a stored 26.8 gives 27.3.
            Case 1, 2, 3, 18, 19, 20, 21, 22, 23, 24, 25, 8
                If CLIMAT.JSEM = 7 Then fI_Tic_ThE = Max(fI_TOP, fI_Tic_ThE)
            Case Else
                If CLIMAT.JSEM = 5 Then If fI_Iocc = 1 Then fI_Tic_ThE = Max(fI_TOP, fI_Tic_ThE)
        End Select
        ' When CLIMAT.fT_calcul_projet is 0 the result is never below 26. For example, a maximum
        ' of 24.5 is reported as 26.
        If CLIMAT.fT_calcul_projet = 0 Then fI_Tic_ThE = Max(26, fI_Tic_ThE)
    End Sub

    ''' <summary>
    ''' Working inertia values set from the inertia class in m_INIT_GROUPE. m_Patch_RC_Hgem_negatif
    ''' may overwrite fT_Am and fT_Cm afterwards.
    ''' </summary>
    Private fT_Cm As Double
    Private fT_Am As Double
    Private fT_Cms As Double

    Private fT_Aeclnat As Double
    Private fT_Qnomtot As Double
    Private fT_ctnt As Double
    Private fT_Rouvmax As Double

    ''' <summary>
    ''' Reference coefficient table indexed 1 to 11 by wall, linear or bay reference type.
    ''' m_UBAT_Remplissage_ai fills it, and m_Ubat reads it in reference mode.
    ''' </summary>
    Private fT_matrice_ai() As Double

    '-------------debivariable-------
    Private fT_Pnf As Double
    ''' <summary>
    ''' Nominal heating (fT_Pnc) and cooling (fT_Pnf) powers from m_calcul_pnc_pnf. They are passed
    ''' to each emission network in m_Init_Reseau_Emetteur_ch.
    ''' </summary>
    Private fT_Pnc As Double

    ''' <summary>
    ''' Copies of the renovation surfaces used by m_Surface_paroies_baies. They are forced to 0
    ''' outside the renovation reference mode, so the alert tests that follow compare against 0.
    ''' </summary>
    Private fT_S_farid As Double
    Private fT_S_baiefarid As Double

    Private fT_S_plancherHaut_reno As Double
    Private fT_S_baie_plancherHaut_reno As Double

    Private fT_RC_Htl As Double
    Private fT_RC_Hth As Double
    Private fT_Apinterne_groupe As Double
    Private fT_RC_hrs As Double
    Private fT_RC_his As Double
    Private fT_RC_Hgis As Double
    Private fT_RC_Hgem As Double
    Private fT_RC_Ptop As Double
    Private fT_RC_Prm As Double
    Private fT_RC_Prmd As Double
    Private fT_RC_Prsd As Double
    ''' <summary>
    ''' fI_Hgei is the per-step air-exchange conductance. fT_Hgei is a copy taken in
    ''' m_THE_Calcul_Tic_du_Groupe.
    ''' </summary>
    Private fI_Hgei As Double
    Private fT_Hgei As Double
    ''' <summary>
    ''' Bay conductance (bay area × bay U). It is part of fT_Rc_H and of fI_Hges.
    ''' </summary>
    Private fT_Htw_Pn As Double

#End Region


    ''' <summary>
    ''' Builds the RC conductances that do not change from step to step, from areas and U-values
    ''' fixed earlier. m_Ubat, m_At_Groupe and m_INIT_GROUPE (fT_Am, fT_Cm, fT_Qnomtot) must have
    ''' run first.
    ''' </summary>
    Public Sub m_Calcule_ResistancesRC_Fixes()
        fT_Htw_Pn = 0
        fT_RC_Htl = 0 '#carac cep
        fT_RC_Hth = 0
        fT_RC_hrs = 0
        fT_RC_his = 0
        fT_RC_Hgis = 0
        fT_RC_Hgms = 0
        fT_RC_Hgem = 0
        fT_RC_Ptop = 0
        fT_RC_Prm = 0
        fT_RC_Prmd = 0
        fT_RC_Prsd = 0
        fT_Rc_H = 0
        ' Opaque conductance = opaque area × opaque U. Example: 270 × 0.39 ≈ 105.
        fT_RC_Hth = fT_AT_op_groupe * fT_Ubat_op_groupe
        fT_Htw_Pn = fT_AT_baie_gr * fT_Ubat_baie_groupe '------coeff glob deperd d'un groupe
        ' Total group conductance: opaque plus bay conductance plus the nominal ventilation flow
        ' times 0.34. Example: 105 + 45 + 0.34 × 300 = 252.
        fT_Rc_H = fT_RC_Hth + fT_Htw_Pn + fT_Qnomtot * 0.34
        ' Internal exchange area is 4.5 times the group area; AGr 100 gives 450. Prm, Prmd, Prs
        ' and Hgis all use it.
        fT_Apinterne_groupe = 4.5 * c_AGr

        ' Surface coefficients: hrs = 1.2 × CST.hri and his = CST.hci + hrs. Ptop then weights
        ' surface against air temperature in fI_TOP.
        fT_RC_hrs = 1.2 * CST.hri  ' exterieure / surface semi interne -coeff d'echange surfacique
        fT_RC_his = CST.hci + fT_RC_hrs ' surface interne / surface semi interne - coeff d'echange surfacique
        fT_RC_Ptop = 0.5 * (1 + CST.hci / fT_RC_hrs)
        fT_RC_Hgis = fT_Apinterne_groupe / (1 / CST.hci - 1 / fT_RC_his) 'resist coeff echange surfacique interne / global semi interne
        ' Conductance between the surface node and the mass is his times the mass area fT_Am.
        fT_RC_Hgms = fT_RC_his * fT_Am  ' semi interne / capacite interne
        ' Exterior-to-mass conductance is the series remainder 1/Hgem = 1/Hth − 1/Hgms. Max guards
        ' against division by zero. Example: Hth 200, Hgms 1000 gives 1/(0.005 − 0.001) = 250.
        fT_RC_Hgem = 1 / (1 / Max(0.00001, fT_RC_Hth) - 1 / Max(0.00001, fT_RC_Hgms)) 'exterieur/capacite interne
        ' When Hth ≥ Hgms the remainder is zero or negative; Hth 1200 with Hgms 1000 gives a
        ' negative value. The patch changes the mass parameters and recomputes, and the Exit skips
        ' the share calculations, which the recursive call has already done.
        If fT_RC_Hgem <= 0 Then
            Call m_Patch_RC_Hgem_negatif()
            Exit Sub
        End If

        ' Solar and internal shares sent to the mass (Prm, Prmd) and surface (Prsd). Prmd and Prsd
        ' divide by internal area minus bay area, so bay area must stay below 4.5 × AGr.
        fT_RC_Prm = fT_Am / fT_Apinterne_groupe
        fT_RC_Prmd = fT_Am / (fT_Apinterne_groupe - fT_AT_baie_gr)
        fT_RC_Prsd = (fT_Apinterne_groupe - fT_Am - fT_AT_baie_gr - fT_RC_Htl / fT_RC_his) / (fT_Apinterne_groupe - fT_AT_baie_gr)

    End Sub
    ''' <summary>
    ''' Replaces fT_Am so that Hgms sits just above Hth, which makes Hgem large and positive. It
    ''' also adjusts fT_Cm to keep the combined term 1/(Cm·ω)² + 1/(his·Am)² unchanged at a one-day
    ''' period, then reruns the fixed calculation.
    ''' </summary>
    Private Sub m_Patch_RC_Hgem_negatif()
        Dim lT_A As Double
        Dim lT_Am As Double
        Dim lT_Cm As Double
        Dim lT_Wi As Double
        Dim lT_Wk As Double

        ' A = 1/Hth − 1e-7, so the new Hgms = his × Am = 1/A is slightly above Hth. Example: Hth
        ' 1200 gives Hgms ≈ 1200.17, and the rerun then finds Hgem ≈ 1/1e-7 = 1e7 instead of
        ' recursing again.
        lT_A = 1 / fT_RC_Hth - 0.0000001
        lT_Am = 1 / (fT_RC_his * lT_A)
        lT_Wi = 2 * CST.Pi / 86400
        ' Reads the old fT_Am before it is overwritten below. Swapping the assignments would make
        ' the last two terms cancel and leave fT_Cm unchanged.
        lT_Wk = 1 / (fT_Cm * lT_Wi) ^ 2 + 1 / (fT_RC_his * fT_Am) ^ 2 - 1 / (fT_RC_his * lT_Am) ^ 2
        lT_Cm = 1 / Sqrt(lT_Wk)
        lT_Cm = lT_Cm / lT_Wi
        fT_Am = lT_Am
        fT_Cm = lT_Cm
        Call m_Calcule_ResistancesRC_Fixes()

    End Sub

    ''' <summary>
    ''' Nominal powers divided by 1000. Example with fT_Rc_H 250 and CLIMAT.Teb −7: fT_Pnc = 250 ×
    ''' 27/1000 = 6.75. fT_Rc_H must be computed first.
    ''' </summary>
    Friend Sub m_calcul_pnc_pnf()

        fT_Pnc = fT_Rc_H * (20 - CLIMAT.Teb) / 1000
        fT_Pnf = fT_Rc_H * 9 / 1000 + 0.03 * c_AGr + 0.25 * fT_AT_baie_gr


    End Sub

    ''' <summary>
    ''' Per-step preparation of the group before the need calculation. It mixes inflows, computes
    ''' the radiation on every wall, then lighting, internal gains, variable conductances and solar
    ''' fluxes, and finally fits the flux/temperature line.
    ''' </summary>
    Public Sub m_DROITE_GROUPE()
        Dim J As Short '< pour variable compteur

        fI_Fsl = 0
        fI_Fsh = 0
        fI_Fsd = 0
        fI_Fsvl = 0 '< initialisation
        fI_Fintc = 0
        fI_Fintr = 0

        ' Runs first because m_Calcule_ResistancesRC_Variables and the RC solve read fI_Qmaeieq,
        ' fI_Weieq and fI_Teieq from it.
        Call m_EQUIVAERO()

        ' Runs up to fT_ipmax, so it covers the five generated walls too. PAROIS must already hold
        ' that many items, which m_Init_commun provides.
        For J = 1 To fT_ipmax
            With PAROIS(J)
                'calcul des Dépendant de l'orientation et fixe 
                .fI_DRP = CLIMAT.Drp(.ori)
                .fI_DFP = CLIMAT.Dfp(.ori)
                .fI_RRP = CLIMAT.Rrp(.ori)
                ' Wall types 3 and 4 are bays and get shading factors from their own masks; opaque
                ' walls are unshaded. fI_Isr then adds direct and diffuse radiation, each shaded,
                ' to the reflected part.
                If .fT_Ityp = 3 Or .fT_Ityp = 4 Then
                    .m_MASQUES_baie_Degre_mp_ml()
                Else ' paroi opaque
                    .fI_FFDir = 1.0#
                    .fI_FFDiff = 1.0#
                End If
                .fI_Isr = .fI_DRP * .fI_FFDir + .fI_DFP * .fI_FFDiff + .fI_RRP
            End With
        Next J

        ' The order is required: shading position needs fI_Isr, internal gains need the lighting
        ' heat, the variable conductances need the mixed inflow, and m_FLOCAL needs all of them.
        Call m_PROTECTION_SOLAIRE_ECLAIRAGE_2005()
        Call m_Calcule_APPORT_INTERNE()
        Call m_Calcule_ResistancesRC_Variables()
        Call m_Calcule_Flux_solaire_Groupe()
        Call m_FLOCAL()

    End Sub
    ''' <summary>
    ''' Recomputes the conductances that change each step: air exchange (mass inflow × moist-air
    ''' heat capacity), fI_Hges, and the surface share fI_Prs.
    ''' </summary>
    Private Sub m_Calcule_ResistancesRC_Variables()
        fI_Hgei = 0
        fI_Hges = 0
        fI_Prs = 0
        fI_Hgei = fI_Qmaeieq * (CST.CpAir + CST.CpVap * fI_Weieq)
        fI_Hges = fT_RC_Htl + fT_Htw_Pn
        ' Share of internal radiative gains that reaches the surface node. It uses the same
        ' internal area as the fixed shares.
        fI_Prs = (fT_Apinterne_groupe - fT_Am - fI_Hges / fT_RC_his) / fT_Apinterne_groupe

    End Sub


    ''' <summary>
    ''' Order matters: m_POSITION_PROTECTION_SOLAIRE sets fI_plin, which m_Calcule_Einat_Groupe_2005
    ''' reads. That daylight value then sets the lighting load.
    ''' </summary>
    Private Sub m_PROTECTION_SOLAIRE_ECLAIRAGE_2005()

        Call m_POSITION_PROTECTION_SOLAIRE() 'Ajustement de la position de le protection solaire en fonction de la radiation
        Call m_Calcule_Einat_Groupe_2005() 'Calcul de l'Eclairement intérieur naturel de rencontre 
        Call m_Calcule_Eclairage_Groupe() 'Calcul des charges internes 

    End Sub
    ''' <summary>
    ''' Integrates indoor humidity over the step for each emission and takes out condensation at the
    ''' coil when humidity reaches the coil's saturation value. Humidity follows an exponential
    ''' approach W(t) = Wstart + Wmx(1 − exp(−Wpx·t)), with t the fraction of the step. fI_Wi
    ''' becomes the ratio-weighted sum of end values and fI_plat the summed latent load.
    ''' </summary>
    Public Sub m_calcule_Bilan_hydrique()

        Dim sT_Plat As Double 'flux latent
        Dim sT_W As Double
        Dim I As Short
        Dim sT_Roair_int As Double
        Dim sT_Wsat As Double
        Dim sT_ex As Double
        Dim sT_Wmx As Double
        Dim sT_Wpx As Double
        Dim sT_qvx As Double
        Dim sT_Wx As Double
        Dim sT_Tau As Double
        Dim sT_Wxc As Double
        Dim sT_ratio_lissage_thE As Double

        fI_plat = 0
        fI_Wi = 0
        ' Air density from start-of-step humidity and current fI_Ti, used to turn mass flows into
        ' air changes per step.
        sT_Roair_int = CST.Patm / CST.Rv / (CST.DeltaG + fI_wiprev) / (fI_Ti + 273.15)
        Dim lI_Tsat As Double
        For I = 1 To c_EMISSIONS.Count
            Dim sT_EMISSION As VELLATRO_EMISSION = c_EMISSIONS(I)
            sT_Plat = 0
            ' Emissions with id_DAV 0 get a saturation humidity from the coil temperature: the
            ' cooling Tsat when the served flux is negative, CST.Tsat_ch otherwise. Other
            ' emissions take the previous humidity, which places the start exactly at saturation.
            If sT_EMISSION.id_DAV = 0 Then
                If fI_Fsysc_f < 0 Then lI_Tsat = sT_EMISSION.fI_Tsat_fr Else lI_Tsat = CST.Tsat_ch
                ' Example with a coil at 10: exp(18.8161 − 4110.34/245) = exp(2.039) ≈ 7.68,
                ' divided by 1000 gives ≈ 0.00768.
                sT_EMISSION.fi_Wsat = Exp(18.8161 - 4110.34 / (lI_Tsat + 235)) / 1000 'temp saturation en fonction de la temp de refroidissement
            Else
                sT_EMISSION.fi_Wsat = fI_wiprev
            End If
            sT_Wsat = sT_EMISSION.fi_Wsat
            sT_qvx = sT_EMISSION.fI_QmarecircBatt
            ' Picks the emission's share: the cooling ratio if it carries cooling power, the
            ' heating ratio if it carries heating power. Otherwise the ratio depends on the
            ' climate zone code, with the four listed codes using the cooling ratio.
            If sT_EMISSION.fI_PsensREF <> 0 Then
                sT_ratio_lissage_thE = sT_EMISSION.ratio_emission_fr
            ElseIf sT_EMISSION.fI_PsensCHA <> 0 Then
                sT_ratio_lissage_thE = sT_EMISSION.ratio_emission_ch
            Else
                Select Case CLIMAT.Zone_climatique
                    Case "GUY"
                        sT_ratio_lissage_thE = sT_EMISSION.ratio_emission_fr
                    Case "REU"
                        sT_ratio_lissage_thE = sT_EMISSION.ratio_emission_fr
                    Case "GUA"
                        sT_ratio_lissage_thE = sT_EMISSION.ratio_emission_fr
                    Case "MAR"
                        sT_ratio_lissage_thE = sT_EMISSION.ratio_emission_fr
                    Case Else
                        sT_ratio_lissage_thE = sT_EMISSION.ratio_emission_ch
                End Select
                ' A zero share would cancel both sums, so it falls back to the larger of 1 and the
                ' cooling ratio.
                If sT_ratio_lissage_thE = 0 Then sT_ratio_lissage_thE = Max(1, sT_EMISSION.ratio_emission_fr) 'modif 01/12/2016
            End If
            ' Inflow weighted by the share and floored at 1e-7, so the averages below never divide
            ' by zero.
            sT_W = Max(0.0000001, fI_Qmaeieq) * sT_ratio_lissage_thE
            ' Wmx is the gap between the equilibrium humidity and the start value. The equilibrium
            ' mixes inflow, internal moisture and coil flow at saturation.
            sT_Wmx = (fI_Weieq * sT_W + fI_PWint * sT_ratio_lissage_thE + sT_qvx * sT_Wsat) / Max(0.000001, sT_W + sT_qvx) - fI_wiprev 'concentration max dans le batiment
            ' Wpx is the decay rate for the step: total flow over one step (× 3600) divided by the
            ' air mass (volume × density × share).
            sT_Wpx = (sT_W + sT_qvx) * 3600 / (fT_Vol * sT_Roair_int * Max(0.01, sT_ratio_lissage_thE)) 'concentration moyenne au pas de temps
            sT_Tau = 1
            ' First estimate of end-of-step humidity with the coil flow included. It remains the
            ' result when the start equals the saturation value exactly, because neither branch
            ' below runs then.
            sT_Wxc = fI_wiprev + sT_Wmx * (1 - Exp(-sT_Wpx * sT_Tau))
            ' Start above saturation: the coil condenses from the beginning. If the end is still
            ' above saturation, the latent load uses the mean humidity over the whole step.
            If fI_wiprev > sT_Wsat Then
                sT_Wxc = fI_wiprev + sT_Wmx * (1.0 - Exp(-sT_Wpx * sT_Tau))
                If sT_Wxc > sT_Wsat Then
                    ' Mean over the step of the exponential, Wstart + Wmx(1 − (1 − e^(−Wpx))/Wpx);
                    ' Wpx is floored at 0.01.
                    sT_Wx = fI_wiprev + sT_Wmx * (1.0 - (1.0 - Exp(-sT_Wpx * sT_Tau)) / Max(0.01, sT_Wpx) / sT_Tau)
                    sT_Plat = (2501000 * sT_qvx) * (sT_Wx - sT_Wsat)
                End If
                If sT_Wxc < sT_Wsat Then
                    ' If humidity drops to saturation inside the step, ex = e^(−Wpx·Tau), so Tau =
                    ' −ln(ex)/Wpx is the fraction of the step spent condensing. When ex ≤ 0 the
                    ' crossing is not reached, and Plat and the end value stay as they were.
                    sT_ex = 1 - (sT_Wsat - fI_wiprev) / sT_Wmx
                    If sT_ex > 0 Then
                        sT_Tau = (-Log(sT_ex) / sT_Wpx)
                        sT_Wx = fI_wiprev + sT_Wmx * (1 - (1 - Exp(-sT_Wpx * sT_Tau)) / sT_Wpx / sT_Tau)
                        sT_Plat = (2501000 * sT_qvx) * sT_Tau * (sT_Wx - sT_Wsat)
                        ' After saturation is reached, the rest of the step (1 − Tau) runs without
                        ' coil flow, starting from saturation.
                        sT_Wmx = (fI_Weieq * sT_W + fI_PWint * sT_ratio_lissage_thE) / Max(0.000001, sT_W) - sT_Wsat
                        sT_Wpx = (sT_W) * 3600 / (fT_Vol * sT_Roair_int * sT_ratio_lissage_thE)
                        sT_Wxc = sT_Wsat + sT_Wmx * (1 - Exp(-sT_Wpx * (1 - sT_Tau)))
                    End If
                End If
            End If
            ' Start below saturation: the first part runs without coil flow. If the end passes
            ' saturation, Tau is the dry fraction, and condensation with coil flow covers the
            ' remaining 1 − Tau.
            If fI_wiprev < sT_Wsat Then
                sT_Wmx = (fI_Weieq * sT_W + fI_PWint * sT_ratio_lissage_thE) / Max(0.000001, sT_W) - fI_wiprev
                sT_Wpx = sT_W * 3600 / (fT_Vol * sT_Roair_int * Max(0.01, sT_ratio_lissage_thE))
                sT_Tau = 1
                sT_Wxc = fI_wiprev + sT_Wmx * (1 - Exp(-sT_Wpx * sT_Tau))
                If sT_Wxc < sT_Wsat Then
                    sT_Wx = fI_wiprev + sT_Wmx * (1.0 - (1.0 - Exp(-sT_Wpx * sT_Tau)) / Max(0.01, sT_Wpx) / sT_Tau)
                End If
                If sT_Wxc > sT_Wsat Then
                    sT_ex = 1.0 - (sT_Wsat - fI_wiprev) / sT_Wmx
                    If sT_ex > 0 Then
                        sT_Tau = (-Log(sT_ex) / sT_Wpx)
                        sT_Wmx = (fI_Weieq * sT_W + fI_PWint * sT_ratio_lissage_thE + sT_qvx * sT_Wsat) / Max(0.000001, sT_W + sT_qvx) - sT_Wsat
                        sT_Wpx = (sT_W + sT_qvx) * 3600 / (fT_Vol * sT_Roair_int * sT_ratio_lissage_thE)
                        sT_Wx = sT_Wsat + sT_Wmx * (1 - (1 - Exp(-sT_Wpx * (1.0 - sT_Tau))) / sT_Wpx / (1 - sT_Tau))
                        ' Latent load uses the mean excess over saturation during the wet fraction
                        ' only. Example: Tau 0.25 weights the excess by 0.75.
                        sT_Plat = (2501000 * sT_qvx) * (1 - sT_Tau) * (sT_Wx - sT_Wsat)
                        sT_Wxc = sT_Wsat + sT_Wmx * (1 - Exp(-sT_Wpx * (1 - sT_Tau)))
                    End If
                End If
            End If

            ' Only emissions serving the active mode contribute to fI_Wi. Latent load is summed
            ' only while cooling is required. With no need, the zone code picks cooling or heating
            ' emitters. If no emission matches, fI_Wi stays 0.
            If fI_EnRequis_fr <> 0 Then
                If sT_EMISSION.Type_emetteur_fr > 0 Then
                    fI_Wi = fI_Wi + sT_Wxc * sT_ratio_lissage_thE
                    fI_plat = fI_plat + sT_Plat
                End If
            ElseIf fI_EnRequis_ch <> 0 Then
                If sT_EMISSION.Type_emetteur_ch > 0 Then
                    fI_Wi = fI_Wi + sT_Wxc * sT_ratio_lissage_thE
                End If
            Else
                Select Case CLIMAT.Zone_climatique
                    Case "GUY"
                        If sT_EMISSION.Type_emetteur_fr > 0 Then fI_Wi = fI_Wi + sT_Wxc * sT_ratio_lissage_thE
                    Case "REU"
                        If sT_EMISSION.Type_emetteur_fr > 0 Then fI_Wi = fI_Wi + sT_Wxc * sT_ratio_lissage_thE
                    Case "GUA"
                        If sT_EMISSION.Type_emetteur_fr > 0 Then fI_Wi = fI_Wi + sT_Wxc * sT_ratio_lissage_thE
                    Case "MAR"
                        If sT_EMISSION.Type_emetteur_fr > 0 Then fI_Wi = fI_Wi + sT_Wxc * sT_ratio_lissage_thE
                    Case Else
                        If sT_EMISSION.Type_emetteur_ch > 0 Then fI_Wi = fI_Wi + sT_Wxc * sT_ratio_lissage_thE
                End Select
            End If
            ' The per-emission latent load is stored for m_Energie_requise_par_reseau, which
            ' passes it to the cooling network divided by 1000.
            sT_EMISSION.fI_Platent = sT_Plat
        Next I
    End Sub


    ''' <summary>
    ''' Combines the lighting heat split from m_Calcule_Eclairage_Groupe with the sensible internal
    ''' gains, and turns latent gains into the moisture term used in the humidity balance.
    ''' </summary>
    Private Sub m_Calcule_APPORT_INTERNE()


        Dim sT_FintRad As Double
        Dim sT_FintConv As Double

        ' The RatioConv share of fI_AppSens joins fI_FeclC in fI_Fintc, and the rest joins
        ' fI_FeclR in fI_Fintr. Example: AppSens 1000 with RatioConv 0.4 gives 400 and 600.
        sT_FintRad = (fI_AppSens) * CST.RatioConv
        sT_FintConv = (fI_AppSens) * (1 - CST.RatioConv)

        fI_Fintc = fI_FeclC + (sT_FintRad)
        fI_Fintr = fI_FeclR + (sT_FintConv)

        ' Latent gains divided by 3600 give the moisture source fI_PWint read by the humidity
        ' balance.
        fI_PWint = (fI_Applat / 3600)

    End Sub

    ''' <summary>
    ''' Computes a group daylight figure from each bay's shaded direct, diffuse and reflected
    ''' radiation. Each bay is weighted by a transmission ratio over the naturally lit floor area,
    ''' blending the two transmission states with fI_plin.
    ''' </summary>
    Private Sub m_Calcule_Einat_Groupe_2005()

        Dim sT_Aecl_mp As Double
        Dim sT_Aecl_ml As Double
        Dim sT_Asolaire As Double
        Dim sT_Anonmasque As Double
        Dim sT_Amasquelointain As Double
        Dim sT_Aeinat As Double
        Dim sT_Aeinat_gr As Double
        Dim I As Short

        sT_Aeinat_gr = 0
        For I = 1 To fT_Nb_baie
            ' Each component is scaled by 100. The mix counts diffuse fully, direct at 0.2 and
            ' reflected at 0.6.
            sT_Asolaire = 100 * PAROIS(I).fI_DRP * PAROIS(I).fI_FFDir
            sT_Anonmasque = 100 * PAROIS(I).fI_DFP * PAROIS(I).fI_FFDiff
            sT_Amasquelointain = 100 * PAROIS(I).fI_RRP
            sT_Aeinat = sT_Anonmasque + (0.2 * sT_Asolaire) + (0.6 * sT_Amasquelointain)
            ' With no naturally lit lighting area (fT_Aeclnat 0), every bay weight is 0 and the
            ' group figure is 0, which keeps lighting at full load. Example weight: Tl 0.6, area
            ' 2, Aeclnat 20 gives 2.16/67.5 = 0.032.
            If fT_Aeclnat <> 0 Then
                sT_Aecl_mp = (1.8 * PAROIS(I).fT_Tl_1 * PAROIS(I).Aparoi) / Max(0.001, (4.5 * fT_Aeclnat * 0.75))
                sT_Aecl_ml = (1.8 * PAROIS(I).fT_Tl_2 * PAROIS(I).Aparoi) / Max(0.001, (4.5 * fT_Aeclnat * 0.75))
            Else
                sT_Aecl_mp = 0
                sT_Aecl_ml = 0
            End If
            ' fI_plin blends the Tl_2 weight against the Tl_1 weight. Example: plin 0.3 takes 70
            ' percent of the Tl_1 weight and 30 percent of the Tl_2 weight.
            sT_Aeinat_gr = sT_Aeinat_gr + (sT_Aecl_mp * (1 - PAROIS(I).fI_plin) + sT_Aecl_ml * PAROIS(I).fI_plin) * sT_Aeinat
        Next I
        fI_Einat_gr = sT_Aeinat_gr 'retourne valeur à la sub
    End Sub

    ''' <summary>
    ''' Sets each bay's blend factor fI_plin from the mode, the usage and the radiation fI_Isr
    ''' computed just before in m_DROITE_GROUPE.
    ''' </summary>
    Private Sub m_POSITION_PROTECTION_SOLAIRE()
        Dim I As Short '< pour variable compteur

        For I = 1 To fT_Nb_baie
            With PAROIS(I)
                'determine degre d'occultation
                If Not CLIMAT.FLAG_ENV_ThE Then
                    .fI_plin = 1
                Else
                    ' Outside ThE mode the factor is 1; usages below 3 get 0. Other usages follow
                    ' radiation while occupied and keep their previous value when unoccupied.
                    If fT_Usage < 3 Then
                        .fI_plin = 0
                    Else
                        If fI_Iocc = 1 Then
                            ' Example: fI_Isr 300 gives 0.3; 800 is capped at 0.5.
                            .fI_plin = Min(0.5, 0.001 * .fI_Isr)
                        End If
                    End If
                End If
            End With
        Next I
    End Sub

    ''' <summary>
    ''' Lighting heat for the group. Each lighting entry's power density × lit share × AGr × C1 is
    ''' reduced by a daylight factor, then multiplied by the lighting indicator fI_IEcl.
    ''' </summary>
    Private Sub m_Calcule_Eclairage_Groupe()

        Dim J As Short '< pour variable compteur
        Dim sT_Accesns As Short
        Dim sT_Einatref As Double
        Dim sT_C34ref As Double
        Dim sT_C3 As Double

        ' Declared as an empty array. It is sized Count+1 only when lighting entries exist, so
        ' indices 1 to Count are valid.
        Dim sT_C1eq(-1) As Double

        If ECLAIRAGES.Count = 0 Then Else ReDim sT_C1eq(ECLAIRAGES.Count)
        fI_Ch_ecl_Gr = 0

        For J = 1 To ECLAIRAGES.Count
            sT_Accesns = ECLAIRAGES(J).Acces_E_N
            sT_Einatref = ECLAIRAGES(J).fT_Einatref
            sT_C34ref = ECLAIRAGES(J).fT_C34ref

            Select Case sT_Accesns
                Case 1

                    ' For access code 1 the factor is piecewise linear in daylight. It is 1 up to
                    ' 100, falls to C34ref at Einatref, then to 0 at 2800, and is 0 above.
                    ' Example: Einatref 500, C34ref 0.4, daylight 300 gives 0.7.
                    If fI_Einat_gr <= 100 Then
                        sT_C1eq(J) = 1
                    ElseIf fI_Einat_gr > 100 And fI_Einat_gr <= sT_Einatref Then
                        sT_C1eq(J) = (1 - sT_C34ref) / (100 - sT_Einatref) * fI_Einat_gr + 1 - 100 * (1 - sT_C34ref) / (100 - sT_Einatref)
                    ElseIf fI_Einat_gr > sT_Einatref And fI_Einat_gr <= 2800 Then
                        sT_C1eq(J) = sT_C34ref / (sT_Einatref - 2800) * fI_Einat_gr + sT_C34ref * 2800 / (2800 - sT_Einatref)
                    Else
                        sT_C1eq(J) = 0
                    End If
                ' Codes 2 and 3 get full load. Any other code leaves the array's default 0, so
                ' that entry adds no heat.
                Case 2
                    sT_C1eq(J) = 1
                Case 3
                    sT_C1eq(J) = 1
            End Select

            sT_C3 = ECLAIRAGES(J).Pecl * ECLAIRAGES(J).Part_Surfacique_Ecl * c_AGr * ECLAIRAGES(J).fT_C1 * sT_C1eq(J)

            fI_Ch_ecl_Gr = fI_Ch_ecl_Gr + sT_C3 * fI_IEcl

        Next J

        ' Lighting heat is split evenly between the two internal heat terms used by
        ' m_Calcule_APPORT_INTERNE.
        fI_FeclC = 0.5 * fI_Ch_ecl_Gr
        fI_FeclR = 0.5 * fI_Ch_ecl_Gr

    End Sub


    ''' <summary>
    ''' Mixes all inflow streams into one equivalent stream. Mass flows are summed, humidity is
    ''' mass-weighted, and temperature comes from the mass-weighted enthalpy and the mixed humidity.
    ''' </summary>
    Private Sub m_EQUIVAERO()
        Dim sT_Tai_ent_Heq As Double

        Dim lT_Hsou As Double
        Dim lT_Hren As Double
        Dim lT_Hnts As Double
        Dim lT_Hfen As Double
        Dim lT_Teg As Double

        '------------------flux entrant gr, debit total du groupe----------------------------
        fI_Qmaeieq = fI_Qmdefentr 'debit d'air entrant par infiltration
        ' Only the five inflow streams enter the sum. Window extraction (fI_QmafenRep) and the
        ' extract flows are not part of it.
        fI_Qmaeieq = fI_Qmaeieq + fI_Qmententr
        fI_Qmaeieq = fI_Qmaeieq + fI_QmaSou ' debit d'air soufflé
        fI_Qmaeieq = fI_Qmaeieq + fI_Qmarecu   ' debit Air par la ventilation traversante
        fI_Qmaeieq = fI_Qmaeieq + fI_QmafenSou ' flux d'air par les fenetres
        '-----------------------------------------------------

        fI_Weieq = (fI_Qmdefentr + fI_Qmententr) * CLIMAT.Wei
        ' Mixed humidity. Infiltration, Qmententr and window supply carry outdoor humidity; the
        ' other two streams carry their own. The 0.0001 floor makes a zero inflow give 0 instead
        ' of a division error.
        fI_Weieq = fI_Weieq + fI_Qmarecu * fI_Warecu
        fI_Weieq = fI_Weieq + fI_QmaSou * fI_Wasou
        fI_Weieq = fI_Weieq + fI_QmafenSou * CLIMAT.Wei
        fI_Weieq = fI_Weieq / Max(0.0001, fI_Qmaeieq)

        ' Enthalpy of moist air per stream: (CpAir + CpVap·W)·T + Hfg·W.
        lT_Hnts = (CST.CpAir + CST.CpVap * CLIMAT.Wei) * CLIMAT.Tei + CST.Hfg * CLIMAT.Wei

        ' fi_Tnc interpolates with fT_b_equiv. Example: Ti 20, outdoor 0, b 0.6 gives 20 − 0.6 ×
        ' 20 = 8.
        If CLIMAT.FLAG_ENV_ThC Then
            fi_Tnc = CLIMAT.Tei
        Else
            fi_Tnc = fI_Ti - fT_b_equiv * (fI_Ti - CLIMAT.Tei)
        End If

        ' The Qmententr stream takes temperature fi_Tnc but outdoor humidity.
        lT_Teg = (CST.CpAir + CST.CpVap * CLIMAT.Wei) * fi_Tnc + CST.Hfg * CLIMAT.Wei
        lT_Hfen = (CST.CpAir + CST.CpVap * CLIMAT.Wei) * CLIMAT.Tei + CST.Hfg * CLIMAT.Wei

        lT_Hren = (CST.CpAir + CST.CpVap * fI_Warecu) * fI_Tarecu + CST.Hfg * fI_Warecu
        lT_Hsou = (CST.CpAir + CST.CpVap * fI_Wasou) * fI_Tasou + CST.Hfg * fI_Wasou

        sT_Tai_ent_Heq = (lT_Hnts * fI_Qmdefentr + lT_Teg * fI_Qmententr + lT_Hren * fI_Qmarecu + lT_Hsou * fI_QmaSou + lT_Hfen * fI_QmafenSou)
        sT_Tai_ent_Heq = sT_Tai_ent_Heq / Max(0.0001, fI_Qmaeieq)
        ' Inverts the enthalpy formula with the mixed humidity to get the equivalent inflow
        ' temperature. With zero inflow both numerator terms are 0, so fI_Teieq becomes 0.
        fI_Teieq = (sT_Tai_ent_Heq - CST.Hfg * fI_Weieq) / (CST.CpAir + CST.CpVap * fI_Weieq)

    End Sub

    ''' <summary>
    ''' Each wall computes its own four solar terms, and the group keeps their sums. This must
    ''' follow the radiation and shading updates in m_DROITE_GROUPE.
    ''' </summary>
    Private Sub m_Calcule_Flux_solaire_Groupe()

        Dim J As Short

        fI_Fsl = 0
        fI_Fsh = 0
        fI_Fsd = 0
        fI_Fsvl = 0

        For J = 1 To fT_ipmax
            Dim sT_PAROI As VELLATRO_PAROI = PAROIS(J)
            sT_PAROI.m_Calcule_Flux_solaire_paroi()

            fI_Fsl = fI_Fsl + sT_PAROI.fI_Fsl
            fI_Fsh = fI_Fsh + sT_PAROI.fI_Fsh
            fI_Fsd = fI_Fsd + sT_PAROI.fI_Fsd
            fI_Fsvl = fI_Fsvl + sT_PAROI.fI_Fsvl

        Next

    End Sub

    ''' <summary>
    ''' Fits the straight line between system flux and indoor temperature by solving the RC network
    ''' twice with the same start state: once without flux, once with 10 × Vol. The network is
    ''' linear in Fsysc, so two points define the line.
    ''' </summary>
    Private Sub m_FLOCAL()      'appele que pour calcul Tic en theE

        fI_Fsysc = 0
        fI_Fsysr = 0

        ' Both solves read fI_Tmini and the other inputs, none of which change between them. Only
        ' fI_Fsysc differs, so the two results differ by the flux alone.
        Call m_Calcule_Temperatures_RC_CALCTNET()
        fI_Tin = fI_Ti
        fI_Fsysc = 10.0# * fT_Vol
        Call m_Calcule_Temperatures_RC_CALCTNET()
        fI_Tic = fI_Ti

        ' Example: Vol 300 gives a test flux of 3000. With Tin 15 and Tic 17, A = 1500 and B =
        ' 3000 − 1500 × 17 = −22500; the line gives 0 at 15 and 6000 at 19.
        fI_AGROUPE = 10 * fT_Vol / (fI_Tic - fI_Tin)
        fI_BGROUPE = 10 * fT_Vol - fI_AGROUPE * fI_Tic
        fI_Fsysc = 0

    End Sub

    Private Sub m_Calcule_Temperatures_RC_CALCTNET()
        '--------------------------------------------------------------
        Dim lT_TEI As Double
        ' Solves the three-node network (air, surface, mass) for one step. The mass temperature is
        ' advanced with equal weights on its start and end values, then the surface and air nodes
        ' are solved at the step mean.
        Dim lT_Tps As Double
        Dim lT_Asu As Double
        Dim lT_Tms As Double
        Dim lT_Hgis As Double
        Dim lT_Cms As Double
        Dim lT_Epsm As Double
        Dim lT_Adp As Double
        Dim lT_Bdp As Double

        lT_TEI = CLIMAT.Tei
        ' Equivalent exterior temperatures. Tps adds the flux sent to the glazing path, and Asu
        ' adds the flux sent to the mass path through Hgem and Hgms in series.
        lT_Tps = lT_TEI + fI_Fsl / Max(0.00001, fI_Hges)
        lT_Asu = lT_TEI + fI_Fsh * (1 / Max(0.00001, fT_RC_Hgem) + 1 / Max(0.00001, fT_RC_Hgms))
        ' Heat delivered directly to the air node: solar, internal and system convective fluxes
        ' plus fan heat recovery.
        lT_Epsm = fI_Fsvl + CST.Fsa * fI_Fsd + fI_Fintc + fI_Fsysc + fI_FthRecup

        ' Radiative heat shared between the surface node (Adp) and the mass node (Bdp) using the
        ' shares computed in the fixed and variable RC steps.
        lT_Adp = fT_RC_Prsd * (1 - CST.Fsa) * fI_Fsd + fI_Prs * fI_Fintr + fI_Prs * fI_Fsysr
        lT_Bdp = fT_RC_Prmd * (1 - CST.Fsa) * fI_Fsd + fT_RC_Prm * fI_Fintr + fT_RC_Prm * fI_Fsysr
        ' Air exchange and surface-to-air conductances in series, then added to Hges, give the
        ' path from the surface node to the outside.
        lT_Hgis = 1 / (1 / Max(0.00001, fI_Hgei) + 1 / Max(0.00001, fT_RC_Hgis))
        lT_Cms = lT_Hgis + fI_Hges
        lT_Tms = 1 / (1 / lT_Cms + 1 / fT_RC_Hgms)
        fI_TMFIN = lT_Bdp + fT_RC_Hgem * lT_Asu + lT_Tms * (lT_Adp + fI_Hges * lT_Tps + lT_Hgis * (lT_Epsm / Max(0.00001, fI_Hgei) + fI_Teieq)) / Max(0.00001, lT_Cms)
        ' Mass update with half weight on start and end values: TMFIN = (Tmini·(Cm/3600 − ½H) +
        ' source)/(Cm/3600 + ½H), with H the mass's total coupling. A large Cm keeps TMFIN close
        ' to Tmini.
        fI_TMFIN = (fI_Tmini * (fT_Cm / 3600 - 0.5 * (lT_Tms + fT_RC_Hgem)) + fI_TMFIN) / (fT_Cm / 3600 + 0.5 * (lT_Tms + fT_RC_Hgem))
        fI_TM = 0.5 * (fI_TMFIN + fI_Tmini)
        ' Surface node balance at the mean mass temperature. Each Max keeps a zero conductance
        ' from dividing by zero.
        fI_TS = (fT_RC_Hgms * fI_TM + lT_Adp + fI_Hges * lT_Tps + lT_Hgis * (fI_Teieq + lT_Epsm / Max(0.00001, fI_Hgei))) / Max(0.00001, fT_RC_Hgms + fI_Hges + lT_Hgis)
        fI_Ti = (fT_RC_Hgis * fI_TS + fI_Hgei * fI_Teieq + lT_Epsm) / Max(0.00001, fT_RC_Hgis + fI_Hgei)
        ' Operative temperature weights surface and air nodes by fT_RC_Ptop.
        fI_TOP = fT_RC_Ptop * fI_TS + (1 - fT_RC_Ptop) * fI_Ti
        fI_TRM = 2 * fI_TOP - fI_Ti

    End Sub

    ''' <summary>
    ''' Resets the per-step window and summer flows, starts each emission's step, and refreshes both
    ''' air densities. It must run before m_Calcul_debit_fenetre, which adds to these flows and
    ''' reads the densities.
    ''' </summary>
    Public Sub m_INIT_Pas_En_Cours()
        Dim I As Short

        fI_QmafenSou = 0
        fI_QvfenSou = 0
        fI_QmafenRep = 0

        fi_Qv_survete = 0
        fI_Qv_ouvete = 0
        fI_Qv_ete = 0
        fI_Qma_ete = 0

        fi_CECS_gr = 0
        fi_Qw_gr = 0

        For I = 1 To c_EMISSIONS.Count
            c_EMISSIONS(I).m_INIT_Pas_En_Cours()
        Next
        ' The heating and cooling networks are set up only at the first simulated step. fT_Pnc and
        ' fT_Pnf must already exist then.
        If CLIMAT.T_simul = 1 Then Call m_Init_Reseau_Emetteur_ch()

        Roair_int = CST.Patm / CST.Rv / (CST.DeltaG + fI_Wi) / (fI_Ti + 273.15)  'vapeur
        Roair_ext = CST.Patm / CST.Rv / (CST.DeltaG + CLIMAT.Wei) / (CLIMAT.Tei + 273.15)

        ' Keeps the operative temperature before this step changes it, for the opening ratio in
        ' the summer calculation.
        fI_TOP_prev = fI_TOP

    End Sub

    ''' <summary>
    ''' Passes current indoor conditions to every ventilation and adds the flows of window-type
    ''' entries (type 4). Supply is converted to mass with outdoor density; extraction with indoor
    ''' density and a negative sign.
    ''' </summary>
    Public Sub m_Calcul_debit_fenetre()

        Dim J As Short

        For J = 1 To c_VENTILATIONS.Count
            Dim lT_ventilation As VELLATRO_VENTILATION = c_VENTILATIONS(J)
            lT_ventilation.fI_pib = fI_pib
            lT_ventilation.fI_Ti = fI_Ti
            lT_ventilation.fI_roair = Roair_int  'VAPEUR
            If lT_ventilation.Type_ventilation = 4 Then 'fenetre
                If fI_Iocc = 1 Then
                    ' Occupied steps use the _occ flows, others the _inoc flows. Example: 360
                    ' volume units with density 1.2 add 360 × 1.2/3600 = 0.12 to the mass flow.
                    fI_QmafenSou = fI_QmafenSou + lT_ventilation.fT_QvfenSou_occ * Roair_ext / 3600
                    fI_QvfenSou = fI_QvfenSou + lT_ventilation.fT_QvfenSou_occ
                    fI_QmafenRep = fI_QmafenRep - lT_ventilation.fT_QvfenRep_occ * Roair_int / 3600
                Else
                    fI_QmafenSou = fI_QmafenSou + lT_ventilation.fT_QvfenSou_inoc * Roair_ext / 3600
                    fI_QvfenSou = fI_QvfenSou + lT_ventilation.fT_QvfenSou_inoc
                    fI_QmafenRep = fI_QmafenRep - lT_ventilation.fT_QvfenRep_inoc * Roair_int / 3600
                End If
            End If

        Next J

    End Sub


    ''' <summary>
    ''' Chooses which bay values the simulation uses. Project mode copies the project bays.
    ''' Reference mode uses the Cepref values when both ThE and ThC flags are set, and the Ticref
    ''' values otherwise.
    ''' </summary>
    Private Sub m_Init_BAIES()

        If CLIMAT.fT_calcul_projet = 1 Then
            m_affecte_Baies_du_projet()


        Else
            If CLIMAT.FLAG_ENV_ThE And CLIMAT.FLAG_ENV_ThC Then
                m_affecte_Baies_valeurs_reference_Cepref()


            Else
                m_affecte_Baies_valeurs_reference_Ticref()


            End If
        End If

    End Sub

    ''' <summary>
    ''' Loads the reference coefficient table, indexed 1 to 11, that m_Ubat multiplies with each
    ''' wall, linear item and bay. The table depends on the climate zone prefix and altitude.
    ''' </summary>
    Private Sub m_UBAT_Remplissage_ai()
        Dim lT_ai_maison_avant(11) As Double
        Dim lT_ai_maison_apres(11) As Double
        fT_matrice_ai = New Double(11) {}
        '-----------ai modif 01/07/2014 Valeurs reference avant 2006-------------------------
        lT_ai_maison_avant(1) = 0.36
        lT_ai_maison_avant(2) = 0.2 '      'plancher bas maison
        lT_ai_maison_avant(3) = 0.27 '     'plancher haut maison
        lT_ai_maison_avant(4) = 0.27 '     'plancher haut maison
        lT_ai_maison_avant(5) = 1.5 'porte avant 2006
        lT_ai_maison_avant(6) = 2.1 'mur exterieure avant 2006
        lT_ai_maison_avant(7) = 1.8 'mur ext avant 2006
        lT_ai_maison_avant(8) = 0.5
        lT_ai_maison_avant(9) = 0.9 'proport masque
        lT_ai_maison_avant(10) = 0.9 'proport masque
        lT_ai_maison_avant(11) = 0.0 'pas de plancher mitoyen
        '---------------ai modif 01/07/2014 Valeurs reference apres 2006------------------------------------
        lT_ai_maison_apres(1) = 0.4
        lT_ai_maison_apres(2) = 0.25 '    'plancher bas maison
        lT_ai_maison_apres(3) = 0.27 '     'plancher haut maison
        lT_ai_maison_apres(4) = 0.36 '    'plancher haut maison sans grenier
        lT_ai_maison_apres(5) = 1.5 'porte apres 2006
        lT_ai_maison_apres(6) = 2.3 'mur exterieure apres 2006
        lT_ai_maison_apres(7) = 2.1 'mur ext apres 2006
        lT_ai_maison_apres(8) = 0.5
        lT_ai_maison_apres(9) = 0.9 'proport masque
        lT_ai_maison_apres(10) = 0.9 'proport masque
        lT_ai_maison_apres(11) = 0.0 'plancher mitoyen
        ' Zones starting "H1" or "H2", and "H3" above 800 of altitude, get the first table; "H3"
        ' at or below 800 and every other prefix get the second.
        Select Case Mid$(CLIMAT.Zone_climatique, 1, 2)
            Case "H1", "H2"
                ' Clone gives fT_matrice_ai its own copy, so the table does not share storage with
                ' the local arrays.
                fT_matrice_ai = lT_ai_maison_avant.Clone
            Case "H3"
                If CLIMAT.Altitude <= 800 Then
                    fT_matrice_ai = lT_ai_maison_apres.Clone
                Else
                    fT_matrice_ai = lT_ai_maison_avant.Clone
                End If
            Case Else
                fT_matrice_ai = lT_ai_maison_apres.Clone
        End Select

    End Sub

    ''' <summary>
    ''' Computes the group's mean U. In project mode it divides the summed A·U and linear losses by
    ''' wall and bay area. In reference mode it weights each item by the reference table and by the
    ''' area ratios from m_Surface_paroies_baies, which must run first (through m_At_Groupe).
    ''' </summary>
    Public Sub m_Ubat() 'coefficient global déperdition
        Dim SigmaUABp As Double
        Dim lT_Ult As Double
        Dim lT_An As Double
        Dim lT_Ap As Double
        Dim J As Short

        Call m_UBAT_Remplissage_ai()

        If CLIMAT.fT_calcul_projet > 0 Then
            ft_Ubat_groupe = (c_BAIES_PROJET.m_AU() + c_PAROI_OPAQUES.m_AU() + c_LINEAIRES.m_Lpsi()) /
                             (c_PAROI_OPAQUES.m_Surface_PAROIS_OPAQUES + c_BAIES_PROJET.m_Surface_baies)
        Else
            SigmaUABp = 0
            lT_An = 0
            lT_Ap = 0
            lT_Ult = 0

            lT_Ult = lT_Ult + c_PAROI_OPAQUES.m_Surface_PAROIS_OPAQUES 'calcul surface opaque +planche haut+bas  et mur ext
            lT_Ap = c_BAIES_PROJET.m_Surface_baies()  'calcul surface baies
            lT_An = lT_Ap + lT_Ult 'calcul surface toutes parois projet
            Dim nb_PAROI_OPAQUE As Int16 = c_PAROI_OPAQUES.Count
            ' Each opaque wall counts its area times its reference coefficient times both
            ' adjustment ratios. Walls on which a ratio was never set therefore depend on that
            ' ratio's current value.
            For J = 1 To nb_PAROI_OPAQUE
                Dim sT_PAROI_OPAQUE As VELLATRO_Paroi_opaque = c_PAROI_OPAQUES(J)
                SigmaUABp = SigmaUABp + sT_PAROI_OPAQUE.Surface * fT_matrice_ai(sT_PAROI_OPAQUE.Type_paroi_ref) * sT_PAROI_OPAQUE.fT_Ratio_op_ver * sT_PAROI_OPAQUE.fT_Ratio_op_hor


            Next J

            Dim Nb_LINEAIRE As Int16 = c_LINEAIRES.Count
            For J = 1 To Nb_LINEAIRE
                ' Linear items add length × coefficient, looked up in the same table through their
                ' own reference type.
                Dim sT_LINEAIRE As VELLATRO_LINEAIRE = LINEAIRES(J)

                ' sT_LINEAIRE.Type_Lineaire_ref = le type de ref en venant de bdd 
                SigmaUABp = SigmaUABp + sT_LINEAIRE.Longueur * fT_matrice_ai(sT_LINEAIRE.Type_Lineaire_ref)

            Next J
            Dim nb_BAIE As Int16 = c_BAIES_PROJET.Count
            For J = 1 To nb_BAIE
                With c_BAIES_PROJET(J)
                    ' Bays with reference type 6 and Type_baie 1 use a fixed 5.8 instead of the
                    ' table entry.
                    If .Type_baie_ref = 6 And .Type_baie = 1 Then
                        SigmaUABp = SigmaUABp + .Aparoi * .fT_ratio_baie_ver * 5.8 * .fT_ratio_baie_hor
                    Else
                        SigmaUABp = SigmaUABp + .Aparoi * .fT_ratio_baie_ver * .fT_ratio_baie_hor * fT_matrice_ai(.Type_baie_ref)
                    End If
                End With
            Next J
            ' The division happens only for a positive total area. Otherwise ft_Ubat_groupe keeps
            ' its previous value.
            If lT_An > 0 Then ft_Ubat_groupe = SigmaUABp / lT_An

        End If

        ' Bay U comes from the project bays in both modes.
        If c_BAIES_PROJET.m_Surface_baies > 0 Then fT_Ubat_baie_groupe = c_BAIES_PROJET.m_AU() / c_BAIES_PROJET.m_Surface_baies
        ' Opaque U is what remains of the total conductance once the bays are taken out. Example:
        ' Ubat 0.5 × AT 300 = 150, bays 30 at 1.5 = 45, opaque area 270 gives 105/270 ≈ 0.39.
        If fT_Ap_ver_gr + fT_Ap_horiz_gr + fT_Ap_op_plancherbas_gr > 0 Then fT_Ubat_op_groupe = (ft_Ubat_groupe * fT_AT_groupe - fT_Ubat_baie_groupe * (fT_Ap_baie_hor_gr + fT_Ap_baie_ver_gr)) / (fT_Ap_ver_gr + fT_Ap_horiz_gr + fT_Ap_op_plancherbas_gr)

    End Sub

    ''' <summary>
    ''' Splits the envelope into vertical and horizontal, opaque and glazed areas. In renovation
    ''' reference mode it caps glazed areas and moves the excess to opaque area. It then stores
    ''' ratios so that per-item areas in m_Ubat add up to these adjusted totals.
    ''' </summary>
    Public Sub m_Surface_paroies_baies()
        Dim I As Short
        Dim lT_ratio_baie As Double

        fT_Ap_horiz_gr = 0
        fT_Ap_baie_hor_gr = 0
        ' Bays with orientation 5 are horizontal; all other orientations are vertical.
        For I = 1 To c_BAIES_PROJET.Count
            If c_BAIES_PROJET(I).ori = 5 Then fT_Ap_baie_hor_gr = fT_Ap_baie_hor_gr + c_BAIES_PROJET(I).Aparoi
        Next I

        fT_Ap_ver_gr = 0
        fT_Ap_baie_ver_gr = 0
        For I = 1 To c_BAIES_PROJET.Count
            If Not c_BAIES_PROJET(I).ori = 5 Then fT_Ap_baie_ver_gr = fT_Ap_baie_ver_gr + c_BAIES_PROJET(I).Aparoi
        Next I

        ' The cap applies when calcul_projet is 0 and FLAG_ENV_ThE is set. Example: vertical bays
        ' 40, S_farid 60, S_baiefarid 35: since 35 > 30, the bay area becomes 40 − 35 + 30 = 35.
        If CLIMAT.calcul_projet = 0 And CLIMAT.FLAG_ENV_ThE Then
            fT_S_farid = c_S_farid
            fT_S_baiefarid = c_S_baiefarid
            If fT_S_baiefarid > 0.5 * fT_S_farid Then
                fT_Ap_baie_ver_gr = fT_Ap_baie_ver_gr - fT_S_baiefarid + 0.5 * fT_S_farid
            End If
        Else
            fT_S_farid = 0 '0 en calcul neuf
            fT_S_baiefarid = 0
        End If
        ' Alert 1 is raised when the declared renovation bay area exceeds the glazed vertical area
        ' after adjustment; alert 13 below does the same for horizontal area.
        If fT_S_baiefarid > fT_Ap_baie_ver_gr Then OUT.m_Flag_ALERTE(1)

        If CLIMAT.calcul_projet = 0 And CLIMAT.FLAG_ENV_ThE Then
            fT_S_plancherHaut_reno = c_S_plancherHaut_reno
            fT_S_baie_plancherHaut_reno = c_S_baie_plancherHaut_reno
            ' Horizontal cap uses 10 percent. Example: roof area 200 with 30 declared bays gives
            ' bays − 30 + 20.
            If fT_S_baie_plancherHaut_reno > 0.1 * fT_S_plancherHaut_reno Then
                fT_Ap_baie_hor_gr = fT_Ap_baie_hor_gr - fT_S_baie_plancherHaut_reno + 0.1 * fT_S_plancherHaut_reno
            End If
        Else
            fT_S_plancherHaut_reno = 0 '0 en calcul neuf
            fT_S_baie_plancherHaut_reno = 0
        End If
        If fT_S_baie_plancherHaut_reno > fT_Ap_baie_hor_gr Then OUT.m_Flag_ALERTE(13)

        fT_Ap_ver_gr = 0
        For I = 1 To c_PAROI_OPAQUES.Count
            If c_PAROI_OPAQUES(I).Type_paroi_ref = 1 Or c_PAROI_OPAQUES(I).Type_paroi_ref = 5 Then
                fT_Ap_ver_gr = fT_Ap_ver_gr + c_PAROI_OPAQUES(I).Surface 'calcul surface_vertical_projet tout sauf fenetre
            End If 'les murs exterieure
        Next I
        For I = 1 To c_BAIES_PROJET.Count
            If Not c_BAIES_PROJET(I).ori = 5 Then fT_Ap_ver_gr = fT_Ap_ver_gr + c_BAIES_PROJET(I).Aparoi
        Next I
        ' Opaque vertical area = type 1 and 5 walls + all vertical bays − adjusted bays, so the
        ' total vertical area stays the same. Example: 100 + 40 − 35 = 105.
        fT_Ap_ver_gr = fT_Ap_ver_gr - fT_Ap_baie_ver_gr

        'calcul surface planchérbas et plancher haut
        fT_Ap_horiz_gr = 0
        ' Type 4 walls go to the low-floor total. Types 2 and 3 plus horizontal bays, minus the
        ' adjusted bays, go to the horizontal opaque total. A negative horizontal result appends
        ' message 23 to CST.MsgERR.
        fT_Ap_op_plancherbas_gr = 0
        For I = 1 To c_PAROI_OPAQUES.Count
            If c_PAROI_OPAQUES(I).Type_paroi_ref = 4 Then 'mur planchér bas et en terre_plaine
                fT_Ap_op_plancherbas_gr = fT_Ap_op_plancherbas_gr + c_PAROI_OPAQUES(I).Surface
            ElseIf c_PAROI_OPAQUES(I).Type_paroi_ref = 2 Or c_PAROI_OPAQUES(I).Type_paroi_ref = 3 Then 'plancher bas et haut
                fT_Ap_horiz_gr = fT_Ap_horiz_gr + c_PAROI_OPAQUES(I).Surface
            End If
        Next I
        For I = 1 To c_BAIES_PROJET.Count
            If c_BAIES_PROJET(I).ori = 5 Then fT_Ap_horiz_gr = fT_Ap_horiz_gr + c_BAIES_PROJET(I).Aparoi
        Next I
        fT_Ap_horiz_gr = fT_Ap_horiz_gr - fT_Ap_baie_hor_gr 'EXTRACTION POUR FAIRE LA DIFFERENCE  - Surface_baie_horizontale_projet
        If fT_Ap_horiz_gr < 0 Then CST.MsgERR = CST.MsgERR & "23- Erreur - Probleme de dimensionnement des paroies horizontales plancher bas"

        '---calcul ratio plancher bas /ajusté pour conservation des surface
        lT_ratio_baie = 0
        ' Each type 2 or 3 wall gets adjusted total ÷ raw total as its horizontal ratio. When the
        ' raw total is 0, no wall of those types exists, so nothing is assigned.
        For I = 1 To c_PAROI_OPAQUES.Count
            If c_PAROI_OPAQUES(I).Type_paroi_ref = 2 Or c_PAROI_OPAQUES(I).Type_paroi_ref = 3 Then
                lT_ratio_baie = lT_ratio_baie + c_PAROI_OPAQUES(I).Surface
            End If
        Next I
        If lT_ratio_baie > 0 Then lT_ratio_baie = fT_Ap_horiz_gr / lT_ratio_baie
        For I = 1 To c_PAROI_OPAQUES.Count
            If c_PAROI_OPAQUES(I).Type_paroi_ref = 2 Or c_PAROI_OPAQUES(I).Type_paroi_ref = 3 Then
                c_PAROI_OPAQUES(I).fT_Ratio_op_hor = lT_ratio_baie
            End If
        Next I
        '-- premiere estimation du ratio des baies
        lT_ratio_baie = 0
        For I = 1 To c_BAIES_PROJET.Count
            If c_BAIES_PROJET(I).ori = 5 Then
                lT_ratio_baie = lT_ratio_baie + c_BAIES_PROJET(I).Aparoi
            End If
        Next I
        ' Horizontal bays get adjusted ÷ raw horizontal bay area. Without a cap this is 1; with
        ' the earlier example 35/40 = 0.875 for vertical bays.
        If lT_ratio_baie > 0 Then lT_ratio_baie = fT_Ap_baie_hor_gr / lT_ratio_baie
        For I = 1 To c_BAIES_PROJET.Count
            If c_BAIES_PROJET(I).ori = 5 Then
                c_BAIES_PROJET(I).fT_ratio_baie_hor = lT_ratio_baie
            End If
        Next I

        '--calcul ratio mur vertical ajusté
        lT_ratio_baie = 0
        For I = 1 To c_PAROI_OPAQUES.Count
            If c_PAROI_OPAQUES(I).Type_paroi_ref = 1 Or c_PAROI_OPAQUES(I).Type_paroi_ref = 5 Then
                lT_ratio_baie = lT_ratio_baie + c_PAROI_OPAQUES(I).Surface
            End If
        Next I
        ' Vertical opaque ratio: 105/100 = 1.05 in the running example, so the walls absorb the
        ' area removed from the bays.
        If lT_ratio_baie > 0 Then lT_ratio_baie = fT_Ap_ver_gr / lT_ratio_baie
        For I = 1 To c_PAROI_OPAQUES.Count
            If c_PAROI_OPAQUES(I).Type_paroi_ref = 1 Or c_PAROI_OPAQUES(I).Type_paroi_ref = 5 Then
                c_PAROI_OPAQUES(I).fT_Ratio_op_ver = lT_ratio_baie
            End If
        Next I

        '-- premiere estimation du ratio des baies
        lT_ratio_baie = 0
        For I = 1 To c_BAIES_PROJET.Count
            If Not c_BAIES_PROJET(I).ori = 5 Then
                lT_ratio_baie = lT_ratio_baie + c_BAIES_PROJET(I).Aparoi
            End If
        Next I
        If lT_ratio_baie > 0 Then lT_ratio_baie = fT_Ap_baie_ver_gr / lT_ratio_baie
        For I = 1 To c_BAIES_PROJET.Count
            If Not c_BAIES_PROJET(I).ori = 5 Then
                c_BAIES_PROJET(I).fT_ratio_baie_ver = lT_ratio_baie
            End If
        Next I

    End Sub
    ''' <summary>
    ''' Refreshes all surfaces and returns the group's total area including the low floor.
    ''' fT_ATbat_groupe excludes that floor and feeds fT_Q4pa_gr in m_INIT_GROUPE.
    ''' </summary>
    Public Function m_At_Groupe() As Double
        m_Surface_paroies_baies()
        fT_ATbat_groupe = fT_Ap_baie_hor_gr + fT_Ap_baie_ver_gr + fT_Ap_ver_gr + fT_Ap_horiz_gr
        fT_AT_groupe = fT_ATbat_groupe + fT_Ap_op_plancherbas_gr
        fT_AT_op_groupe = fT_Ap_ver_gr + fT_Ap_horiz_gr + fT_Ap_op_plancherbas_gr
        fT_AT_baie_gr = fT_Ap_baie_hor_gr + fT_Ap_baie_ver_gr
        m_At_Groupe = fT_AT_groupe
    End Function
    ''' <summary>
    ''' m_HT uses fT_AT_groupe, so m_At_Groupe must have run before this.
    ''' </summary>
    Public Sub m_init_ubat()

        m_Ubat()
        m_HT()

    End Sub


    ''' <summary>
    ''' Appends five opaque walls after the bays, one per orientation 1 to 5. Each vertical wall
    ''' gets a quarter of the vertical opaque area, the horizontal one all of the horizontal opaque
    ''' area, and all five use the opaque U and mean solar factors.
    ''' </summary>
    Private Sub m_affecte_parois_projet()
        Dim I As Short
        Dim sT_orientation As Short
        Dim sT_Lnom As String

        sT_orientation = 1

        ' The loop runs from fT_Nb_baie + 1 to fT_Nb_baie + 5. Addressing c_PAROIS(I) after Add
        ' therefore relies on PAROIS holding exactly fT_Nb_baie items on entry.
        For I = fT_Nb_baie + 1 To fT_ipmax
            PAROIS.Add(New VELLATRO_PAROI)

            With c_PAROIS(I)
                .ori = sT_orientation

                sT_Lnom = ""

                If sT_orientation = 1 Then sT_Lnom = "Paroi opaque verticale Nord"
                If sT_orientation = 2 Then sT_Lnom = "Paroi opaque verticale Sud"
                If sT_orientation = 3 Then sT_Lnom = "Paroi opaque verticale Ouest"
                If sT_orientation = 4 Then sT_Lnom = "Paroi opaque verticale Est"
                If sT_orientation = 5 Then sT_Lnom = "Paroi opaque horizontale"

                c_PAROIS(I).name = sT_Lnom
                If .ori < 5 Then

                    ' Example: vertical opaque area 120 gives 30 per wall. The low-floor area
                    ' fT_Ap_op_plancherbas_gr gets no generated wall.
                    .Aparoi = 0.25 * fT_Ap_ver_gr
                    .U = fT_Ubat_op_groupe

                    .Sw_1 = fT_S_opv_c

                Else
                    .Aparoi = fT_Ap_horiz_gr
                    .U = fT_Ubat_op_groupe
                    .Sw_1 = fT_S_oph_c

                End If
                .Sw_2 = .Sw_1
                .fT_Sw_1 = .Sw_1
                .fT_Sw_2 = .Sw_1
                .fT_Up_1 = .U
                .fT_Up_2 = .U
                ' Zero light transmission keeps these walls out of the daylight sum in
                ' m_Calcule_Einat_Groupe_2005.
                .Tl_1 = 0
                .Tl_2 = 0
                .fT_Tl_1 = 0 'ajout 09/02/2013
                .fT_Tl_2 = 0 'ajout 09/02/2013

            End With

            sT_orientation = sT_orientation + 1

        Next I
    End Sub
    ''' <summary>
    ''' Total conductance = total area × mean U.
    ''' </summary>
    Public Sub m_HT()
        ft_Ht_groupe = fT_AT_groupe * ft_Ubat_groupe
    End Sub


    ''' <summary>
    ''' Area-weighted solar factors of the opaque walls, horizontal (orientation 5) and vertical
    ''' kept apart. Linear items add length-weighted values to the sums but not to the areas.
    ''' </summary>
    Private Sub m_Facteur_solaire_moyen()
        Dim sT_opaque_aire As Double
        Dim sT_aire_oh As Double
        Dim I As Short
        Dim sT_PAROI_OPAQUE As VELLATRO_Paroi_opaque
        Dim sT_LINEAIRE As VELLATRO_LINEAIRE

        sT_opaque_aire = 0#
        sT_aire_oh = 0
        fT_S_oph_c = 0
        fT_S_opv_c = 0
        fT_S_opv_e = 0
        fT_S_oph_e = 0

        For I = 1 To c_PAROI_OPAQUES.Count
            sT_PAROI_OPAQUE = c_PAROI_OPAQUES(I)
            If sT_PAROI_OPAQUE.ori = 5 Then
                fT_S_oph_c = fT_S_oph_c + sT_PAROI_OPAQUE.fT_S_oph_c * sT_PAROI_OPAQUE.Surface
                fT_S_oph_e = fT_S_oph_e + sT_PAROI_OPAQUE.fT_S_oph_e * sT_PAROI_OPAQUE.Surface
                sT_aire_oh = sT_aire_oh + sT_PAROI_OPAQUE.Surface
            Else
                fT_S_opv_c = fT_S_opv_c + sT_PAROI_OPAQUE.fT_S_opv_c * sT_PAROI_OPAQUE.Surface
                fT_S_opv_e = fT_S_opv_e + sT_PAROI_OPAQUE.fT_S_opv_e * sT_PAROI_OPAQUE.Surface
                sT_opaque_aire = sT_opaque_aire + sT_PAROI_OPAQUE.Surface
            End If
        Next

        For I = 1 To c_LINEAIRES.Count
            sT_LINEAIRE = c_LINEAIRES(I)
            fT_S_oph_c = fT_S_oph_c + sT_LINEAIRE.fT_S_oph_c * sT_LINEAIRE.Longueur
            fT_S_opv_c = fT_S_opv_c + sT_LINEAIRE.fT_S_opv_c * sT_LINEAIRE.Longueur
            fT_S_oph_e = fT_S_oph_e + sT_LINEAIRE.fT_S_oph_e * sT_LINEAIRE.Longueur
            fT_S_opv_e = fT_S_opv_e + sT_LINEAIRE.fT_S_opv_e * sT_LINEAIRE.Longueur
        Next

        ' When a side has no wall area the sum is not divided, so it holds only the linear items'
        ' contributions, or 0.
        If sT_aire_oh > 0 Then
            fT_S_oph_c = fT_S_oph_c / sT_aire_oh
            fT_S_oph_e = fT_S_oph_e / sT_aire_oh
        End If
        If sT_opaque_aire > 0 Then
            fT_S_opv_c = fT_S_opv_c / sT_opaque_aire
            fT_S_opv_e = fT_S_opv_e / sT_opaque_aire
        End If

    End Sub


    ''' <summary>
    ''' Set-up shared by m_INIT_GROUPE and m_THE_Condition_initiale. The solar averages must exist
    ''' before the generated walls copy them, and PAROIS must be rebuilt with bays only before it is
    ''' counted.
    ''' </summary>
    Public Sub m_Init_commun()
        Dim I As Short

        m_Facteur_solaire_moyen()
        m_Init_BAIES()

        ' After m_Init_BAIES, PAROIS holds one entry per project bay, so this count is the bay
        ' count.
        fT_Nb_baie = c_PAROIS.Count
        fT_ipmax = fT_Nb_baie + 5

        ' Uses fT_Ap_ver_gr, fT_Ap_horiz_gr and fT_Ubat_op_groupe, so m_At_Groupe and m_Ubat must
        ' already have run.
        m_affecte_parois_projet()

        For I = 1 To c_PAROIS.Count
            c_PAROIS(I).m_Init_Paroi()
        Next I
    End Sub

    ''' <summary>
    ''' One-off set-up of a group. It initializes the children, builds the walls, then derives the
    ''' nominal ventilation flow, area-weighted ventilation values, daylit area, volume, inertia and
    ''' opening parameters from the inputs.
    ''' </summary>
    Public Sub m_INIT_GROUPE()
        Dim I As Short

        For I = 1 To PAROI_OPAQUES.Count
            PAROI_OPAQUES(I).m_Init()
        Next

        For I = 1 To LINEAIRES.Count
            LINEAIRES(I).m_Init()
        Next


        ' Runs after the opaque and linear items are initialized, because m_Facteur_solaire_moyen
        ' reads their factors.
        Call m_Init_commun()
        fi_Chmoy_28j = 0
        fi_Frmoy_28j = 0
        fT_Em_Count = c_EMISSIONS.Count
        fT_Qnomtot = 0
        ' Each ventilation first gets the group usage and ft_Hz, then computes its own values,
        ' which are read right after.
        For I = 1 To c_VENTILATIONS.Count
            c_VENTILATIONS(I).fT_Usage = fT_Usage
            c_VENTILATIONS(I).ft_Hz = ft_Hz
            c_VENTILATIONS(I).m_Init()
            ' System type 1 adds the larger of extract and supply flow times ft_crdb_conv.
            ' Otherwise the ventilation type picks one nominal flow, and types 7 and 8 add 2 ×
            ' AGr. Unlisted types add nothing.
            If c_VENTILATIONS(I).systeme_ventilation = 1 Then
                fT_Qnomtot = fT_Qnomtot + Max(c_VENTILATIONS(I).ft_QvaRepspec_conv, c_VENTILATIONS(I).ft_QvaSouspec_conv) * c_VENTILATIONS(I).ft_crdb_conv
            Else
                Select Case c_VENTILATIONS(I).Type_ventilation
                    Case 1
                        fT_Qnomtot = fT_Qnomtot + c_VENTILATIONS(I).QvaNomRep_occ
                    Case 2
                        fT_Qnomtot = fT_Qnomtot + c_VENTILATIONS(I).QvaNomSou_occ
                    Case 3
                        fT_Qnomtot = fT_Qnomtot + c_VENTILATIONS(I).QvaNomSou_mini
                    Case 4
                        fT_Qnomtot = fT_Qnomtot + c_VENTILATIONS(I).QvaNomSou_occ
                    Case 5
                        fT_Qnomtot = fT_Qnomtot + c_VENTILATIONS(I).QvRep_base
                    Case 6
                        fT_Qnomtot = fT_Qnomtot + c_VENTILATIONS(I).QvRep_base
                    Case 7
                        fT_Qnomtot = fT_Qnomtot + 2 * c_AGr
                    Case 8
                        fT_Qnomtot = fT_Qnomtot + 2 * c_AGr
                End Select
            End If
        Next I
        fT_Meagr = 0
        fT_b_equiv = 0
        fT_Q4pa_gr = 0
        ' Each ventilation's share is Agr_v/AGr. Example: two ventilations over 60 and 40 of AGr
        ' 100 with b 1 and 0 give fT_b_equiv 0.6.
        For I = 1 To c_VENTILATIONS.Count
            fT_Q4pa_gr = fT_Q4pa_gr + c_VENTILATIONS(I).fT_Q4pa_v * fT_ATbat_groupe * c_VENTILATIONS(I).Agr_v / c_AGr 'en m3/h.m2
            fT_Meagr = fT_Meagr + c_VENTILATIONS(I).fT_Meagr_v * c_VENTILATIONS(I).Agr_v ' modif d_04_2015
            fT_b_equiv = fT_b_equiv + c_VENTILATIONS(I).b_equiv_v * c_VENTILATIONS(I).Agr_v / c_AGr
        Next I

        ' Sums the floor area of lighting entries with natural access code 1. It is the divisor in
        ' the daylight weights.
        fT_Aeclnat = 0
        For I = 1 To c_ECLAIRAGES.Count
            c_ECLAIRAGES(I).fT_Usage = fT_Usage
            ' Residential usages (below 3) take lighting power from CST.Pecl_res before the entry
            ' initializes.
            If fT_Usage < 3 Then c_ECLAIRAGES(I).Pecl = CST.Pecl_res
            c_ECLAIRAGES(I).m_init_eclairage()
            If c_ECLAIRAGES(I).Acces_E_N = 1 Then
                fT_Aeclnat = fT_Aeclnat + c_ECLAIRAGES(I).Part_Surfacique_Ecl * c_AGr
            Else
                fT_Aeclnat = fT_Aeclnat
            End If
        Next I


        'CALCUL DE L'INERTI INTERNE ET EXTERNE

        fT_Vol = 3 * c_AGr

        ' Volume is set to 3 × AGr just above. Inertia classes 1 to 5 fix capacity and mass area
        ' per unit of AGr; class 6 uses the Cm and Am inputs. Example: AGr 100, class 3 gives Cm
        ' 16,500,000 and Am 250. Any other class keeps the previous fT_Cm and fT_Am.
        Select Case c_classeinertie
            Case 1
                fT_Cm = 80 * AGr * 1000
                fT_Am = 2.5 * AGr
            Case 2
                fT_Cm = 110 * AGr * 1000
                fT_Am = 2.5 * AGr
            Case 3
                fT_Cm = 165 * AGr * 1000
                fT_Am = 2.5 * AGr
            Case 4
                fT_Cm = 260 * AGr * 1000

                fT_Am = 3 * AGr
            Case 5
                fT_Cm = 370 * AGr * 1000

                fT_Am = 3.5 * AGr

            Case 6
                fT_Cm = c_Cm * AGr * 1000

                fT_Am = c_Am * AGr
        End Select

        ' Sequence class 0 or 1 reuses fT_Cm. Classes 2 to 4 fix it per AGr, and 5 uses the Cms
        ' input. fT_Cms feeds m_THE_Dti.
        Select Case c_classeinertie_seq
            Case 0
                fT_Cms = fT_Cm
            Case 1
                fT_Cms = fT_Cm
            Case 2
                fT_Cms = 250 * AGr * 1000

            Case 3
                fT_Cms = 500 * AGr * 1000
            Case 4
                fT_Cms = 850 * AGr * 1000
            Case 5
                fT_Cms = c_Cms * AGr * 1000
        End Select
        ' Column 14 of the usage table picks the constant term of the opening-flow formula. For
        ' usage 2, fT_Ind_TE overrides it.
        Select Case CST.Usage_type(14, fT_Usage)
            Case 0
                fT_ctnt = 0.001
            Case 1
                fT_ctnt = 0.01
        End Select
        If fT_Usage = 2 Then
            Select Case fT_Ind_TE
                Case 0
                    fT_ctnt = 0.001
                Case 1
                    fT_ctnt = 0.01
            End Select
        End If
        ' Column 15 of the usage table, divided by 100, gives the maximum opening ratio per bay
        ' area.
        fT_Rouvmax = CST.Usage_type(15, fT_Usage) / 100
        fI_Tic_ThE = 20
    End Sub

    ''' <summary>
    ''' Rebuilds PAROIS with one wall per project bay, in the same order, so PAROIS(J) corresponds
    ''' to BAIES_PROJET(J).
    ''' </summary>
    Public Sub m_affecte_Baies_du_projet()

        PAROIS = Nothing
        PAROIS = New VELLATRO_PAROIS

        For J As Short = 1 To BAIES_PROJET.Count
            PAROIS.Add(New VELLATRO_PAROI)
            CopyBaie(PAROIS(J), BAIES_PROJET(J))

        Next

    End Sub

    ''' <summary>
    ''' Same rebuild, then Ityp 3 bays take the _ref solar and light values. Ityp 4 bays keep the
    ''' project Sw_1 on both states and the project light values.
    ''' </summary>
    Public Sub m_affecte_Baies_valeurs_reference_Cepref()

        PAROIS = Nothing
        PAROIS = New VELLATRO_PAROIS
        For J As Short = 1 To BAIES_PROJET.Count

            PAROIS.Add(New VELLATRO_PAROI)

            CopyBaie(PAROIS(J), BAIES_PROJET(J))


            With PAROIS(J)

                If .fT_Ityp = 3 Then
                    .Sw_1 = BAIES_PROJET(J).Sw_1_ref
                    .Sw_2 = BAIES_PROJET(J).Sw_2_ref

                    .Tl_1 = BAIES_PROJET(J).Tl_1_ref
                    .Tl_2 = BAIES_PROJET(J).Tl_2_ref
                Else
                    .Sw_1 = BAIES_PROJET(J).Sw_1
                    .Sw_2 = BAIES_PROJET(J).Sw_1
                End If

            End With
        Next

    End Sub

    ''' <summary>
    ''' Same rebuild, then Ityp 3 bays take the _3_ref values on both states. Other bays take
    ''' Sw_3_ref on both states and keep project light values.
    ''' </summary>
    Private Sub m_affecte_Baies_valeurs_reference_Ticref()

        PAROIS = Nothing
        PAROIS = New VELLATRO_PAROIS
        For J As Short = 1 To BAIES_PROJET.Count
            PAROIS.Add(New VELLATRO_PAROI)

            CopyBaie(PAROIS(J), BAIES_PROJET(J))

            With PAROIS(J)

                If .fT_Ityp = 3 Then

                    .Sw_1 = BAIES_PROJET(J).Sw_3_ref
                    .Sw_2 = BAIES_PROJET(J).Sw_3_ref
                    .Tl_1 = BAIES_PROJET(J).Tl_3_ref
                    .Tl_2 = BAIES_PROJET(J).Tl_3_ref
                    .Angleml = BAIES_PROJET(J).Angleml
                    .Anglemph = BAIES_PROJET(J).Anglemph
                Else
                    .Sw_2 = BAIES_PROJET(J).Sw_3_ref
                    .Sw_1 = BAIES_PROJET(J).Sw_3_ref
                End If
            End With
        Next

    End Sub
    ''' <summary>
    ''' Copies one project bay into a wall, giving the same U to U, fT_Up_1 and fT_Up_2. Reference
    ''' type 5 becomes wall type 4 and any other becomes 3; m_DROITE_GROUPE treats both as bays.
    ''' </summary>
    Private Sub CopyBaie(ByRef clone As VELLATRO_PAROI, ByRef mere As VELLATRO_BAIE_PROJET)

        'Lecture BDD
        clone.name = mere.name
        clone.Aparoi = mere.Aparoi
        clone.ori = mere.ori

        clone.Sw_1 = mere.Sw_1
        clone.Tl_1 = mere.Tl_1
        clone.Sw_2 = mere.Sw_2
        clone.Tl_2 = mere.Tl_2
        clone.Anglemph = mere.Anglemph
        clone.Angleml = mere.Angleml
        clone.IBR = mere.IBR
        clone.Ori_masque_oph = mere.Ori_masque_oph
        clone.fT_Up_1 = mere.U
        clone.U = mere.U
        clone.fT_Up_2 = mere.U
        If mere.Type_baie_ref = 5 Then
            clone.fT_Ityp = 4
        Else
            clone.fT_Ityp = 3
        End If
    End Sub

    ''' <summary>
    ''' Brent's bracketing root finder applied to f. It mixes secant, inverse quadratic
    ''' interpolation and bisection between a and b. On return, IER 129 means the evaluation limit
    ''' was hit and 130 means f(a) and f(b) have the same sign. Maxfn returns the number of
    ''' evaluations.
    ''' </summary>
    Private Sub ZBRENF(ByRef EPS As Double, ByRef NSIG As Short, ByRef a As Double, ByRef b As Double, ByRef Maxfn As Short, ByRef IER As Short)
        Dim fa As Double
        Dim fb As Double
        Dim fc As Double
        Dim fd As Double
        Dim fe As Double
        Dim lT_Tol As Double
        Dim lT_Xm As Double
        Dim lT_P As Double
        Dim lT_Q As Double
        Dim lT_R As Double
        Dim lT_Rm1 As Double
        Dim lT_S As Double
        Dim lT_Ratio As Double
        Dim lT_Eprev As Double
        Dim lT_Step As Double
        Dim lT_BRent As Double
        Dim lT_I As Short

        Dim sT_mflag As Boolean
        Dim sT_Outflag As Boolean
        Dim sT_endflag As Boolean
        Dim sT_Ddflag As Boolean
        Dim sT_Mchflag As Boolean

        Dim sT_Dflag As Boolean
        Dim sT_Nomaxflag As Boolean

        sT_endflag = False
        sT_Nomaxflag = False

        '    ..................................................................
        '
        '        SUBROUTINE ZBRENT
        '
        '        PURPOSE
        '           TO FIND A ZERO OF AN EQUATION F(X) = 0.0 WITHIN AN
        '           INTERVAL A,B.
        '
        '      EPS represents the desired accuracy of the zero, NSIG the
        '      number of significant digits that are maintained, and Maxfn
        '      the maximum number of evaluations of f(x) that are allowed.
        '      IER is the error parameter.
        '      ON RETURN
        '        A    - THIS VALUE IS REPLACED BY THE VALUE OF X FOR WHICH
        '               (hopefully) F(X)=0.0.
        '        B    - Contains the current upper bound of the interval
        '        IER  - IER=129 Maximum number of function evaluations reached.
        '               IER=130 Root not found within upper and lower bounds
        '                       supplied.
        '
        '        BRENT, 'NUMERICAL METHODS THAT USUALLY WORK', PRENTICE-
        '        HALL, 1971, CHAPT. 4.
        '    ..................................................................

        'implemente pour ThE
        'on cherche la temp int / emetteur soit donné precisemment par le Qthmax
        ' On résoud f(x)= ffroid-fchaud=0
        IER = 0
        ' NSIG sets the relative tolerance 10^−NSIG; the caller's 2 gives 0.01.
        lT_BRent = 10.0# ^ (-NSIG)

        ' The counter starts at 2 because f is evaluated at both ends before the loop.
        lT_I = 2
        Dim X As Double
        X = a

        fa = f(X)
        X = b
        fb = f(X)


        ' With no sign change between the ends the loop is skipped, so a and b keep their inputs.
        ' The caller then reads b, which is 50.
        If fa * fb > 0 Then
            sT_Nomaxflag = True
        End If
        If Not sT_Nomaxflag Then
            Do
                'LOOK FOR NEW BOUNDS. EACH PASS THRO DO LOOP NARROWS INTERVAL
                'FROM A TO B. A IS PREVIOUS VALUE OF B (EXCEPT AT BEGINNING).
                'C IS PREVIOUS VALUE OF A.
                fc = a
                ' In this routine fc holds the abscissa c (the other bracket end), fd holds f(c),
                ' and fe the last step. The outer loop restarts the bracket from the previous b
                ' whenever the inner loop loses the sign change.
                fd = fa
                fe = b - fc
                lT_S = fe
                Do
                    '   SWITCHES ORDER OF B AND C, AND ASSOCIATED FUNCTION VALUES
                    '   SO THAT B IS THE BEST ESTIMATE
                    If System.Math.Abs(fd) < System.Math.Abs(fb) Then
                        ' Swaps so that b has the smallest |f| and stays the best estimate.
                        a = b
                        b = fc
                        fc = a
                        fa = fb
                        fb = fd
                        fd = fa

                    End If

                    'CONVERGENCE CHECK
                    ' IF ABS(B) IS LESS THAN 0.1 ,THE TOLERANCE
                    ' USED IS OF 0.1 TIMES 10**-NSIG
                    'OTHERWISE THE TOLERANCE USED IS B TIMES 10 **-NSIG
                    If System.Math.Abs(b) <= 0.1 Then
                        lT_Tol = Int(lT_BRent * 0.1)
                    Else
                        lT_Tol = Int(System.Math.Abs(b) * lT_BRent)
                    End If

                    lT_Xm = (fc - b) * 0.5
                    'IS FUNCTION VALUE SMALL ENOUGH???
                    sT_Mchflag = False
                    ' Stops on |f(b)| ≤ EPS or a bracket narrower than the tolerance (Mchflag), or
                    ' on reaching Maxfn evaluations (Ddflag).
                    sT_Ddflag = False
                    sT_endflag = False
                    sT_Dflag = False
                    If System.Math.Abs(fb) <= EPS Then sT_Mchflag = True
                    If System.Math.Abs(fc - b) <= lT_Tol Then sT_Mchflag = True

                    'IS NUMBER OF FUNCTION EVALUATIONS THE MAX'?'
                    If Not (lT_I < Maxfn) Then sT_Ddflag = True

                    'DO  INTERPOLATION OR DO  BISECTION?
                    If System.Math.Abs(lT_S) < lT_Tol Then sT_endflag = True
                    If System.Math.Abs(fa) <= System.Math.Abs(fb) Then sT_endflag = True
                    ' Interpolation is tried only if the last step was not too small and f(a) is
                    ' larger than f(b). With two distinct points it uses the secant; with three it
                    ' uses inverse quadratic interpolation.
                    If Not sT_Mchflag And Not sT_Ddflag And Not sT_endflag Then
                        lT_Ratio = fb / fa
                        If a = fc Then
                            'THIS CASE DO LINEAR INTERPOLATION
                            lT_P = (fc - b) * lT_Ratio
                            lT_Q = 1 - lT_Ratio
                        Else
                            'THE CASE DO INVERSE QUADRATIC INTERPOLATION CASE
                            lT_Q = fa / fd
                            lT_R = fb / fd
                            lT_Rm1 = lT_R - 1.0#
                            lT_P = lT_Ratio * ((fc - b) * lT_Q * (lT_Q - lT_R) - (b - a) * lT_Rm1)
                            lT_Q = (lT_Q - 1.0#) * lT_Rm1 * (lT_Ratio - 1.0#)
                        End If

                        'SET UP FOR BACKUP TEST, BELOW,
                        'IN WHICH lT_P MUST BE POSITIVE.
                        If lT_P > 0.0# Then lT_Q = -lT_Q
                        ' The sign is moved into the divisor so that p is positive for the
                        ' acceptance tests.
                        If lT_P < 0.0# Then lT_P = -lT_P
                        lT_Eprev = lT_S
                        lT_S = fe
                        sT_Dflag = False
                        'THIS IS THE CRUCIAL CHECK OF GOODNESS DO WE HAVE AN B ACCEPTABLE ?
                        If lT_P + lT_P >= 3.0# * lT_Xm * lT_Q Then sT_endflag = True

                        '    .. OR WORSE THAN BISECTION..
                        If lT_P + lT_P >= System.Math.Abs(lT_Eprev * lT_Q) Then sT_endflag = True

                        ' The interpolated step is used unless it would leave three quarters of
                        ' the half-bracket or is not under half of the step before last; in those
                        ' cases bisection replaces it.
                        fe = lT_P / lT_Q
                        sT_Dflag = True
                    End If
                    'DO BISECTION
                    If sT_endflag Then
                        lT_S = lT_Xm
                        fe = lT_S
                    End If
                    '
                    ' MAKE CORRECTION
                    '    WHETHER OF SIZE lT_Tol ALONG BOTTOM OF
                    '    INTERVAL OR OF SIZE less than lT_Tol .
                    If sT_Dflag Or sT_endflag Then
                        a = b
                        fa = fb
                        lT_Step = fe
                        ' A step shorter than half the tolerance is enlarged to that size, toward
                        ' c, so b always moves.
                        If System.Math.Abs(lT_Step) <= 0.5 * lT_Tol Then
                            If lT_Xm >= 0.0# Then lT_Step = System.Math.Abs(0.5 * lT_Tol)
                            If lT_Xm < 0.0# Then lT_Step = -System.Math.Abs(0.5 * lT_Tol)
                        End If
                        b = b + lT_Step
                        'RECALCULATE FUNCTION FOR NEW B VALUE
                        X = b
                        ' Each new b costs one evaluation of f, which also recomputes the summer
                        ' flows as a side effect.
                        fb = f(X)

                        lT_I = lT_I + 1
                        sT_mflag = False
                        sT_Outflag = False
                        'ADJUST THE BOUNDS IF NECESSARY TO KEEP root WITHIN THEM
                        If fb * fd <= 0.0# Then

                        Else
                            ' When f(b) and f(c) have the same sign, mflag ends the inner loop and
                            ' the outer loop rebuilds the bracket from the previous point.
                            sT_Outflag = False
                            sT_mflag = True

                        End If
                    End If
                Loop While Not sT_mflag And Not sT_Mchflag And Not sT_Ddflag
            Loop While Not sT_Outflag And Not sT_Mchflag And Not sT_Ddflag

        End If

        ' On convergence or exhaustion a receives c and Maxfn the evaluation count; b keeps the
        ' best estimate.
        If sT_Mchflag Then
            a = fc
            Maxfn = lT_I
        End If


        If sT_Ddflag Then
            IER = 129
            a = fc
            Maxfn = lT_I
        End If

        If sT_Nomaxflag Then
            IER = 130 'pas de Maximum trouvé a l'intérieur
            Maxfn = lT_I
        End If


    End Sub


    ''' <summary>
    ''' Difference between the flux the group's line requires at temperature X and the ventilation
    ''' flux at X. Its root is the temperature where summer ventilation alone meets the group's
    ''' need.
    ''' </summary>
    Private Function f(ByRef X As Double) As Double
        f = m_ThE_FL(X) - m_ThE_FPfroid(X)
    End Function

    ''' <summary>
    ''' Adds each emission's spatial and temporal offsets, weighted by its ratio, to the heating and
    ''' cooling setpoints. It adds to fI_Tcc and fI_Tcf rather than resetting them, so the result
    ''' depends on their values before the call.
    ''' </summary>
    Public Sub m_Consigne_equivalente()
        Dim I As Short
        For I = 1 To c_EMISSIONS.Count
            fI_Tcc = fI_Tcc + (EMISSIONS(I).fT_Dtvsch + EMISSIONS(I).fT_Dtvtch) * EMISSIONS(I).ratio_emission_ch
            ' Without cooling emitters, occupied steps use 25 plus the offsets. Unoccupied steps,
            ' and every step outside ThE mode, get 100, so m_Calcule_besoin does not ask for
            ' cooling.
            If fT_Flag_Emetteur_froid Then
                fI_Tcf = fI_Tcf + (EMISSIONS(I).fT_Dtvsfr + EMISSIONS(I).fT_Dtvtfr) * EMISSIONS(I).ratio_emission_fr
            Else
                If fI_Iocc = 1 Then
                    fI_Tcf = 25 + (EMISSIONS(I).fT_Dtvsfr + EMISSIONS(I).fT_Dtvtfr) * EMISSIONS(I).ratio_emission_fr
                Else
                    fI_Tcf = 100 'si il n'y a pas de data on impose 100 pour etre sur de chercher froid
                End If
            End If
            If Not CLIMAT.FLAG_ENV_ThE Then fI_Tcf = 100

        Next

        ' Keeps the cooling setpoint above the heating one, so the dead band in m_Calcule_besoin
        ' never closes.
        If fI_Tcf < fI_Tcc Then fI_Tcf = fI_Tcc + 0.001 'modif 01/12/2016
    End Sub

    ''' <summary>
    ''' Carries the end-of-step mass temperature and humidity over as the next step's start. It must
    ''' run after the step's last RC and humidity calculation.
    ''' </summary>
    Public Sub m_SAUVEGARDE_Conditions_Groupe_Pour_Pas_Suivant() 'appele par SIM_Calcul_Tic_du_groupe
        '-----------------------------------------------------
        fI_Tmini = fI_TMFIN  'Fin etape 1
        fI_wiprev = fI_Wi
    End Sub
    ''' <summary>
    ''' Accumulates the step's flows, converted to volume with indoor density and × 3600, into
    ''' separate occupied and unoccupied sums. It also counts each kind of step and, in ThE mode,
    ''' reports the lighting load to OUT.
    ''' </summary>
    Public Sub m_Calcul_Mensuelle_Groupe()


        If CLIMAT.FLAG_ENV_ThE Then
            OUT.Add_Watt_zone(fT_cle_bat, fT_cle_Zone, OUT.p_Eclairage, OUT.e_Elec, fI_Ch_ecl_Gr)
        End If
        ' fI_Iocc acts as a 0/1 weight, so each flow lands in exactly one of the two sums for
        ' values 0 and 1.
        fI_QvdefEnt_moy_occ = fI_QvdefEnt_moy_occ + fI_Qmdefentr / Roair_int * 3600 * fI_Iocc
        fI_QvdefExt_moy_occ = fI_QvdefExt_moy_occ + fI_Qmdefextr / Roair_int * 3600 * fI_Iocc
        fI_QventEnt_moy_occ = fI_QventEnt_moy_occ + fI_Qmententr / Roair_int * 3600 * fI_Iocc
        fI_QventExt_moy_occ = fI_QventExt_moy_occ + fI_Qmentextr / Roair_int * 3600 * fI_Iocc
        fI_QvafenSou_moy_occ = fI_QvafenSou_moy_occ + fI_QmafenSou / Roair_int * 3600 * fI_Iocc
        fI_QvafenRep_moy_occ = fI_QvafenRep_moy_occ + fI_QmafenRep / Roair_int * 3600 * fI_Iocc
        fI_QvaSou_moy_occ = fI_QvaSou_moy_occ + fI_QmaSou / Roair_int * 3600 * fI_Iocc
        fI_Qvarep_moy_occ = fI_Qvarep_moy_occ + fI_QmaRep / Roair_int * 3600 * fI_Iocc
        fI_QvCondEnt_moy_occ = fI_QvCondEnt_moy_occ + fI_QvcondEnt * fI_Iocc
        fI_QvCondExt_moy_occ = fI_QvCondExt_moy_occ + fI_QvcondExt * fI_Iocc

        fI_QvdefEnt_moy_inoc = fI_QvdefEnt_moy_inoc + fI_Qmdefentr / Roair_int * 3600 * (1 - fI_Iocc)
        fI_QvdefExt_moy_inoc = fI_QvdefExt_moy_inoc + fI_Qmdefextr / Roair_int * 3600 * (1 - fI_Iocc)
        fI_QventEnt_moy_inoc = fI_QventEnt_moy_inoc + fI_Qmententr / Roair_int * 3600 * (1 - fI_Iocc)
        fI_QventExt_moy_inoc = fI_QventExt_moy_inoc + fI_Qmentextr / Roair_int * 3600 * (1 - fI_Iocc)
        fI_QvafenSou_moy_inoc = fI_QvafenSou_moy_inoc + fI_QmafenSou / Roair_int * 3600 * (1 - fI_Iocc)
        fI_QvafenRep_moy_inoc = fI_QvafenRep_moy_inoc + fI_QmafenRep / Roair_int * 3600 * (1 - fI_Iocc)
        fI_QvaSou_moy_inoc = fI_QvaSou_moy_inoc + fI_QmaSou / Roair_int * 3600 * (1 - fI_Iocc)
        fI_Qvarep_moy_inoc = fI_Qvarep_moy_inoc + fI_QmaRep / Roair_int * 3600 * (1 - fI_Iocc)
        fI_QvCondEnt_moy_inoc = fI_QvCondEnt_moy_inoc + fI_QvcondEnt * (1 - fI_Iocc)
        fI_QvCondExt_moy_inoc = fI_QvCondExt_moy_inoc + fI_QvcondExt * (1 - fI_Iocc)

        ' Only values 0 and 1 increment a counter.
        Select Case fI_Iocc
            Case 0
                fI_Nb_inocc_an = fI_Nb_inocc_an + 1
            Case 1
                fI_Nb_occ_an = fI_Nb_occ_an + 1
        End Select

    End Sub

    ''' <summary>
    ''' Turns the accumulated sums into means per occupied and per unoccupied step. A zero count
    ''' gives NaN or Infinity, since dividing a Double by zero does not raise an error.
    ''' </summary>
    Friend Sub m_COMPILATION_Debits_moyens_Annuel_Groupe()

        fI_QvdefEnt_moy_occ = fI_QvdefEnt_moy_occ / fI_Nb_occ_an
        fI_QvdefExt_moy_occ = fI_QvdefExt_moy_occ / fI_Nb_occ_an
        fI_QventEnt_moy_occ = fI_QventEnt_moy_occ / fI_Nb_occ_an
        fI_QventExt_moy_occ = fI_QventExt_moy_occ / fI_Nb_occ_an
        fI_QvafenSou_moy_occ = fI_QvafenSou_moy_occ / fI_Nb_occ_an
        fI_QvafenRep_moy_occ = fI_QvafenRep_moy_occ / fI_Nb_occ_an
        fI_QvaSou_moy_occ = fI_QvaSou_moy_occ / fI_Nb_occ_an
        fI_Qvarep_moy_occ = fI_Qvarep_moy_occ / fI_Nb_occ_an
        fI_QvCondEnt_moy_occ = fI_QvCondEnt_moy_occ / fI_Nb_occ_an
        fI_QvCondExt_moy_occ = fI_QvCondExt_moy_occ / fI_Nb_occ_an

        fI_QvdefEnt_moy_inoc = fI_QvdefEnt_moy_inoc / fI_Nb_inocc_an
        fI_QvdefExt_moy_inoc = fI_QvdefExt_moy_inoc / fI_Nb_inocc_an
        fI_QventEnt_moy_inoc = fI_QventEnt_moy_inoc / fI_Nb_inocc_an
        fI_QventExt_moy_inoc = fI_QventExt_moy_inoc / fI_Nb_inocc_an
        fI_QvafenSou_moy_inoc = fI_QvafenSou_moy_inoc / fI_Nb_inocc_an
        fI_QvafenRep_moy_inoc = fI_QvafenRep_moy_inoc / fI_Nb_inocc_an
        fI_QvaSou_moy_inoc = fI_QvaSou_moy_inoc / fI_Nb_inocc_an
        fI_Qvarep_moy_inoc = fI_Qvarep_moy_inoc / fI_Nb_inocc_an
        fI_QvCondEnt_moy_inoc = fI_QvCondEnt_moy_inoc / fI_Nb_inocc_an
        fI_QvCondExt_moy_inoc = fI_QvCondExt_moy_inoc / fI_Nb_inocc_an

    End Sub
    ''' <summary>
    ''' Per-step heating/cooling sequence. The need comes from the fitted line, the RC network is
    ''' solved again with that flux to get actual temperatures, then the 28-day history and the
    ''' emitter energy are updated.
    ''' </summary>
    Public Sub m_Calcule_Besoin_du_Groupe()
        m_Calcule_besoin()
        m_Calcule_Temperatures_RC_CALCTNET()
        m_periode_chaud_froid_28j()
        m_Calcule_Energie_requise_par_les_Emetteurs_avec_perte_au_dos()

    End Sub

    ''' <summary>
    ''' Emitter air flows must come first because the humidity balance reads each emission's coil
    ''' flow. The network loads then use the latent load just computed.
    ''' </summary>
    Public Sub m_Calcule_bilan_hydrique_Energie_Emetteurs_du_Groupe()
        m_Calcule_Debit_air_Conso_ventilateur_des_Emetteurs()
        m_calcule_Bilan_hydrique()
        m_Energie_requise_par_reseau()
        ' Refreshes indoor density with the new humidity and temperature for later conversions in
        ' this step.
        Roair_int = CST.Patm / CST.Rv / (CST.DeltaG + fI_Wi) / (fI_Ti + 273.15)
    End Sub

    ''' <summary>
    ''' Scales zone-level hot-water values to the group by AGr/Az; fi_CECS is also multiplied by
    ''' 3600. Example: AGr 50 in Az 200 takes a quarter.
    ''' </summary>
    Public Sub m_Calcule_ECS_du_Groupe(ByRef fi_CECS As Double, ByRef fi_Qw As Double, ByRef ft_Az As Double)
        fi_CECS_gr = fi_CECS * 3600 * c_AGr / ft_Az
        fi_Qw_gr = fi_Qw * c_AGr / ft_Az

    End Sub
    ''' <summary>
    ''' Passes each emission's required power (divided by 1000) to its distribution network so the
    ''' network can compute its losses. It also raises the heating phase flag, which only increases.
    ''' </summary>
    Private Sub m_Energie_requise_par_reseau()
        Dim I As Short
        For I = 1 To c_EMISSIONS.Count
            Dim lT_EMISSION As VELLATRO_EMISSION = c_EMISSIONS(I)

            If lT_EMISSION.Type_emetteur_ch > 0 Then

                '----modif_01_2016 --maxi des frequences pour calcul--
                If fi_Flag_relance_ch Then
                    ' Max keeps the highest phase reached. A relaunch forces at least 2, a heating
                    ' demand at least 1, and otherwise the flag is unchanged.
                    lT_EMISSION.RESEAU.fi_generation_ch.fI_flag_phase_max_ch = Max(2, lT_EMISSION.RESEAU.fi_generation_ch.fI_flag_phase_max_ch)
                Else
                    If lT_EMISSION.fI_PsensCHAreq > 0 Then
                        lT_EMISSION.RESEAU.fi_generation_ch.fI_flag_phase_max_ch = Max(1, lT_EMISSION.RESEAU.fi_generation_ch.fI_flag_phase_max_ch)
                    Else
                        lT_EMISSION.RESEAU.fi_generation_ch.fI_flag_phase_max_ch = Max(0, lT_EMISSION.RESEAU.fi_generation_ch.fI_flag_phase_max_ch)
                    End If
                End If
                '---------------------------------------------------------

                If lT_EMISSION.ratio_emission_ch > 0 Then

                    ' Heating losses are computed only for a nonzero heating ratio. Cooling losses
                    ' need id_DAV 0 as well and also receive the latent load.
                    lT_EMISSION.RESEAU.m_Calcul_Pdis_emetteurs_ch(lT_EMISSION.fI_PsensCHAreq / 1000, lT_EMISSION.Type_emetteur_ch)
                End If

            End If
            If lT_EMISSION.id_DAV = 0 Then

                If lT_EMISSION.Type_emetteur_fr > 0 Then
                    If lT_EMISSION.ratio_emission_fr > 0 Then

                        lT_EMISSION.RESEAU.m_Calcul_Pdis_emetteurs_fr(lT_EMISSION.fI_PsensREFreq / 1000, _
                                                               c_EMISSIONS(I).fI_Platent / 1000, _
                                                               lT_EMISSION.Type_emetteur_fr)
                    End If
                End If
            End If

        Next
    End Sub
    ''' <summary>
    ''' Applies the dead band. Inside the band the flux is 0. Below the heating setpoint or above
    ''' the cooling setpoint, the flux is the line's value at that setpoint. Example: A 1500, B
    ''' −22500, Tcc 19 gives 6000.
    ''' </summary>
    Private Sub m_Calcule_besoin()

        '            _ _ _ _          ch  fr >< _ _ _ _
        '-40       14        Tcc      Tin Tcf     +45   temperature
        'Temperature confort et flottante

        If fI_Tin > fI_Tcc And fI_Tin < fI_Tcf Then
            ' When fI_Tin equals a setpoint exactly, neither branch below runs and fI_Fsysc keeps
            ' its value, which m_FLOCAL has just set to 0.
            fI_Fsysc = 0
        Else
            If fI_Tin < fI_Tcc Then fI_Fsysc = fI_Tcc * fI_AGROUPE + fI_BGROUPE
            If fI_Tin > fI_Tcf Then fI_Fsysc = fI_Tcf * fI_AGROUPE + fI_BGROUPE
        End If

        '------hors variables critiques
        fI_Fsysc_b = fI_Fsysc
        ' A negative (cooling) flux is served only when the group has a cooling emitter; otherwise
        ' it becomes 0.
        fI_Fsysc_f = 0
        If fI_Fsysc > 0 Then fI_Fsysc_f = fI_Fsysc

        If fI_Fsysc < 0 Then
            If fT_Flag_Emetteur_froid Then
                fI_Fsysc_f = fI_Fsysc
            Else
                fI_Fsysc_f = 0
            End If
        End If


    End Sub


    ''' <summary>
    ''' Splits the served flux between emissions by their heating or cooling ratios and the season
    ''' flag, then adds each emission's back loss (× (1 + Xb)) to get the required power. Group
    ''' totals go to fI_EnRequis_ch and fI_EnRequis_fr.
    ''' </summary>
    Private Sub m_Calcule_Energie_requise_par_les_Emetteurs_avec_perte_au_dos()
        Dim I As Short

        fI_EnRequis_ch = 0
        fI_EnRequis_fr = 0

        For I = 1 To c_EMISSIONS.Count
            Dim sT_EMISSION As VELLATRO_EMISSION = c_EMISSIONS(I)

            If fI_Fsysc_f < 0 Then
                If sT_EMISSION.ratio_emission_fr <> 0 Then
                    ' Example: flux 6000, ratio 0.5, season flag 1 gives 3000. With Xb 0.1 the
                    ' required power is 3300.
                    sT_EMISSION.fI_PsensREF = Abs(fI_Fsysc_f) * sT_EMISSION.ratio_emission_fr * CLIMAT.Flag_Saison_refroidissement
                    sT_EMISSION.fI_PsensCHA = 0
                End If
            Else
                If fI_Fsysc_f > 0 Then
                    If sT_EMISSION.ratio_emission_ch <> 0 Then
                        sT_EMISSION.fI_PsensCHA = Abs(fI_Fsysc_f) * sT_EMISSION.ratio_emission_ch * CLIMAT.Flag_Saison_chauffe
                        sT_EMISSION.fI_PsensREF = 0
                    End If
                Else
                    sT_EMISSION.fI_PsensREF = 0
                    sT_EMISSION.fI_PsensCHA = 0
                End If
            End If
            ' Emitter type 7 for heating gets no back loss.
            If sT_EMISSION.Type_emetteur_ch = 7 Then sT_EMISSION.Xb = 0  ' installation electique direct
            '------true need or dissipation----------

            If fI_Fsysc_f < 0 Then
                ' With no need, every emission's four power fields are cleared.
                If sT_EMISSION.ratio_emission_fr <> 0 Then
                    sT_EMISSION.fI_PsensREFreq = sT_EMISSION.fI_PsensREF + sT_EMISSION.fI_PsensREF * sT_EMISSION.Xb
                    sT_EMISSION.fI_PsensCHAreq = 0
                    fI_EnRequis_fr = fI_EnRequis_fr + sT_EMISSION.fI_PsensREFreq
                End If
            Else
                If fI_Fsysc_f > 0 Then
                    If sT_EMISSION.ratio_emission_ch <> 0 Then
                        sT_EMISSION.fI_PsensCHAreq = sT_EMISSION.fI_PsensCHA + sT_EMISSION.fI_PsensCHA * sT_EMISSION.Xb
                        sT_EMISSION.fI_PsensREFreq = 0
                        fI_EnRequis_ch = fI_EnRequis_ch + sT_EMISSION.fI_PsensCHAreq
                    End If
                Else

                    sT_EMISSION.fI_PsensREFreq = 0
                    sT_EMISSION.fI_PsensCHAreq = 0
                    sT_EMISSION.fI_PsensREF = 0
                    sT_EMISSION.fI_PsensCHA = 0
                End If
            End If

            ' Outside ThE mode all fluxes and totals are forced to 0 inside the loop, so the
            ' losses reported below are 0.
            If Not CLIMAT.FLAG_ENV_ThE Then
                fI_Fsysc_f = 0
                fI_Fsysc_b = 0
                fI_Fsysc = 0
                sT_EMISSION.fI_PsensREFreq = 0
                sT_EMISSION.fI_PsensCHAreq = 0
                sT_EMISSION.fI_PsensREF = 0
                sT_EMISSION.fI_PsensCHA = 0
                fI_EnRequis_fr = 0
                fI_EnRequis_ch = 0
            End If
            ' Only the back-loss part (power × Xb) is reported to OUT per emission.
            OUT.Add_synthese_Watt(fT_cle_bat, _
                                  OUT.synt_perte_totale_gene, _
                                  sT_EMISSION.fI_PsensREF * sT_EMISSION.Xb + sT_EMISSION.fI_PsensCHA * sT_EMISSION.Xb)

        Next I
        ' Hours are counted after the need is known for this step.
        Call m_cumul_heure_fonctionnement_chaud_froid_emetteurs()
    End Sub

    ''' <summary>
    ''' Sets each emission's coil air flow and fan power for the step from the served flux,
    ''' regulation type, fan management and season flags. The fan heat becomes a gain term for the
    ''' RC network.
    ''' </summary>
    Public Sub m_Calcule_Debit_air_Conso_ventilateur_des_Emetteurs()

        Dim sT_puis_vent As Double
        Dim sT_Gestion_vent As Double
        Dim I As Short
        Dim sT_Tsat As Double
        fI_FthRecup_ventilateur = 0
        sT_puis_vent = 0
        fI_Pventil = 0

        ' sT_Tsat holds the same density expression as Roair_int, built from start-of-step
        ' humidity, and scales the fixed coil flows below.
        sT_Tsat = (CST.Patm / CST.Rv / (CST.DeltaG + fI_wiprev) / (fI_Ti + 273.15))

        For I = 1 To c_EMISSIONS.Count
            Dim lT_EMISSION As VELLATRO_EMISSION = c_EMISSIONS(I)
            If lT_EMISSION.id_DAV = 0 Then


                If fI_Fsysc_f < 0 Then
                    If (lT_EMISSION.ratio_emission_fr <> 0 And fT_Flag_Emetteur_froid) Then

                        If CLIMAT.Flag_Saison_refroidissement <> 0 Then CLIMAT.Flag_Saison_refroidissement = CLIMAT.Flag_Saison_refroidissement
                        ' Regulation 0 sizes the coil flow from the cooling power and the
                        ' air-to-coil temperature difference. Regulation 1 fixes the flow at AGr ×
                        ' ratio × 15 × density/3600 and then derives the coil temperature.
                        ' Example: AGr 100, ratio 1, density 1.2 gives 0.5.
                        If (lT_EMISSION.TypeRegulation_fr = 0) Then lT_EMISSION.fI_QmarecircBatt = Abs(lT_EMISSION.fI_PsensREF / (CST.CpAir * (fI_Ti - lT_EMISSION.fI_Tsat_fr)))
                        If (lT_EMISSION.TypeRegulation_fr = 1) Then
                            lT_EMISSION.fI_QmarecircBatt = c_AGr * lT_EMISSION.ratio_emission_fr * 15 * sT_Tsat / 3600
                            lT_EMISSION.fI_Tsat_fr = fI_Ti - lT_EMISSION.fI_PsensREF / (lT_EMISSION.fI_QmarecircBatt * CST.CpAir)
                        End If

                    Else
                        lT_EMISSION.fI_QmarecircBatt = 0
                    End If

                Else
                    If fI_Fsysc_f > 0 Then
                        If (lT_EMISSION.ratio_emission_ch <> 0 And fT_Flag_Emetteur_chaud) Then
                            lT_EMISSION.fI_QmarecircBatt = c_AGr * lT_EMISSION.ratio_emission_ch * 15 * sT_Tsat / 3600
                        Else
                            lT_EMISSION.fI_QmarecircBatt = 0
                        End If
                    Else
                        lT_EMISSION.fI_QmarecircBatt = 0
                    End If
                End If

                ' Fan factor by management type: 0 gives 0, 1 gives 1. Types 2 and 3 switch off
                ' only with no need and no occupancy, and otherwise give 1 or 0.5.
                Select Case lT_EMISSION.Type_Gest_Ventilateur
                    Case 0 ' gestion vent continue
                        sT_Gestion_vent = 0
                    Case 1
                        sT_Gestion_vent = 1
                    Case 2
                        If fI_Fsysc_f = 0 And fI_Iocc = 0 Then
                            sT_Gestion_vent = 0
                        Else
                            sT_Gestion_vent = 1
                        End If
                    Case 3
                        If fI_Fsysc_f = 0 And fI_Iocc = 0 Then
                            sT_Gestion_vent = 0
                        Else
                            sT_Gestion_vent = 0.5
                        End If
                End Select

                ' Fan power and coil flow are scaled only when the season flag matches a mode the
                ' emitter serves. Dual emitters run in either season.
                If lT_EMISSION.Type_emetteur_fr > 0 And lT_EMISSION.Type_emetteur_ch > 0 Then
                    If CLIMAT.Flag_Saison_refroidissement = 1 Or CLIMAT.Flag_Saison_chauffe = 1 Then
                        lT_EMISSION.fI_Pventil = lT_EMISSION.fT_ventilateur_PUIS * sT_Gestion_vent
                        lT_EMISSION.fI_QmarecircBatt = lT_EMISSION.fI_QmarecircBatt * sT_Gestion_vent
                        fI_Pventil = fI_Pventil + lT_EMISSION.fI_Pventil
                    End If

                Else
                    If lT_EMISSION.Type_emetteur_ch > 0 Then
                        If CLIMAT.Flag_Saison_chauffe = 1 Then
                            lT_EMISSION.fI_Pventil = lT_EMISSION.fT_ventilateur_PUIS * sT_Gestion_vent
                            lT_EMISSION.fI_QmarecircBatt = lT_EMISSION.fI_QmarecircBatt * sT_Gestion_vent
                            fI_Pventil = fI_Pventil + lT_EMISSION.fI_Pventil
                        End If
                    Else
                        If lT_EMISSION.Type_emetteur_fr > 0 Then
                            If CLIMAT.Flag_Saison_refroidissement = 1 Then
                                lT_EMISSION.fI_Pventil = lT_EMISSION.fT_ventilateur_PUIS * sT_Gestion_vent
                                lT_EMISSION.fI_QmarecircBatt = lT_EMISSION.fI_QmarecircBatt * sT_Gestion_vent
                                fI_Pventil = fI_Pventil + lT_EMISSION.fI_Pventil
                            End If
                        End If
                    End If
                End If
                ' Outside ThE mode the fan power is cleared. Otherwise the running fan total times
                ' CST.emetteur_Ratio_ventilateur becomes the recovered heat.
                If Not CLIMAT.FLAG_ENV_ThE Then
                    lT_EMISSION.fI_Pventil = 0
                    fI_Pventil = 0
                Else
                    sT_puis_vent = fI_Pventil * CST.emetteur_Ratio_ventilateur
                End If

                If CLIMAT.FLAG_ENV_ThE Then lT_EMISSION.m_Calcul_Mensuelle_Emission_aux()
            Else
                lT_EMISSION.fI_Pventil = 0
                sT_puis_vent = 0
            End If
            ' Overwritten on each pass, so the value left is the one from the last emission
            ' processed.
            fI_FthRecup_ventilateur = sT_puis_vent

        Next
    End Sub
    ''' <summary>
    ''' Counts steps with served need, adding the season flag (0 or 1), so a step outside the season
    ''' adds nothing.
    ''' </summary>
    Public Sub m_cumul_heure_fonctionnement_chaud_froid_emetteurs()
        If fI_Fsysc_f < 0 And fT_Flag_Emetteur_froid Then
            fI_Nbh_fr = fI_Nbh_fr + CLIMAT.Flag_Saison_refroidissement
        End If

        If fI_Fsysc_f > 0 And fT_Flag_Emetteur_chaud Then
            fI_Nbh_ch = fI_Nbh_ch + CLIMAT.Flag_Saison_chauffe
        End If


    End Sub
    ''' <summary>
    ''' One-off emitter set-up. It resolves temperature offsets from classes or tables, clears modes
    ''' the emitter lacks, sets network loss coefficients and coil temperatures, derives the group's
    ''' emitter flags and checks that ratios add up to at most 1.
    ''' </summary>
    Public Sub m_INIT_Emetteur(ByRef t_H As Double)
        Dim I As Short
        Dim NB_Emetteur_FR_Nul As Short
        Dim NB_Emetteur_CH_Nul As Short


        For I = 1 To EMISSIONS.Count
            With EMISSIONS(I)
                .m_INIT_Emetteur()
            End With
        Next I

        NB_Emetteur_FR_Nul = 0
        NB_Emetteur_CH_Nul = 0

        For I = 1 To EMISSIONS.Count
            With EMISSIONS(I)
                .fT_cle_Zone = fT_cle_Zone
                .fT_cle_bat = fT_cle_bat
                ' Fan power and management are made consistent: one at zero forces the other to
                ' zero.
                If .Type_Gest_Ventilateur = 0 Then .fT_ventilateur_PUIS = 0
                If .fT_ventilateur_PUIS = 0 Then .Type_Gest_Ventilateur = 0

                ' Class 0 keeps the user offset; classes 1 to 3 look the offset up by class and
                ' room height.
                Select Case .classe_variation_spatiale_ch
                    Case 0
                        .fT_Dtvsch = .Dtvsch
                    Case 1
                        .fT_Dtvsch = CST.DT_spatiale_ch(1, .hauteur_locaux)
                    Case 2
                        .fT_Dtvsch = CST.DT_spatiale_ch(2, .hauteur_locaux)
                    Case 3
                        .fT_Dtvsch = CST.DT_spatiale_ch(3, .hauteur_locaux)
                End Select

                Select Case .classe_variation_spatiale_fr
                    Case 0
                        .fT_Dtvsfr = .Dtvsfr
                    Case 1
                        .fT_Dtvsfr = CST.DT_spatiale_fr(1, .hauteur_locaux)
                    Case 2
                        .fT_Dtvsfr = CST.DT_spatiale_fr(2, .hauteur_locaux)
                    Case 3
                        .fT_Dtvsfr = CST.DT_spatiale_fr(3, .hauteur_locaux)
                End Select

                ' Heating temporal codes 0 and 3 keep the user value. Cooling code 4 reads table
                ' column 3.
                Select Case .variation_temporelle_ch
                    Case 0
                        .fT_Dtvtch = .Dtvtch
                    Case 1
                        .fT_Dtvtch = CST.DT_temporelle_ch(1)
                    Case 2
                        .fT_Dtvtch = CST.DT_temporelle_ch(2)
                    Case 3
                        .fT_Dtvtch = .Dtvtch
                    Case 4
                        .fT_Dtvtch = CST.DT_temporelle_ch(4)
                    Case 5
                        .fT_Dtvtch = CST.DT_temporelle_ch(5)
                    Case 6
                        .fT_Dtvtch = CST.DT_temporelle_ch(6)
                End Select

                Select Case .variation_temporelle_fr
                    Case 0
                        .fT_Dtvtfr = .Dtvtfr
                    Case 1
                        .fT_Dtvtfr = CST.DT_temporelle_fr(1)
                    Case 2
                        .fT_Dtvtfr = CST.DT_temporelle_fr(2)
                    Case 3
                        .fT_Dtvtfr = .Dtvtfr
                    Case 4
                        .fT_Dtvtfr = CST.DT_temporelle_fr(3)
                End Select

                ' An emitter without a cooling type gets zero cooling offsets and ratio and counts
                ' as cooling-less; the heating test below does the same for heating.
                If .Type_emetteur_fr = 0 Then
                    .fT_Dtvtfr = 0
                    .fT_Dtvsfr = 0
                    .ratio_emission_fr = 0
                    NB_Emetteur_FR_Nul = NB_Emetteur_FR_Nul + 1
                End If
                If .Type_emetteur_ch = 0 Then
                    .fT_Dtvtch = 0
                    .fT_Dtvsch = 0
                    .ratio_emission_ch = 0
                    NB_Emetteur_CH_Nul = NB_Emetteur_CH_Nul + 1
                End If

                ' Network loss coefficient column: 1 for usages below 3, 2 for a normal volume, 3
                ' for a large volume. The heating test below follows the same rule.
                If .Type_emetteur_fr > 0 Then
                    If .RESEAU.Sans_Pertes_fr = 0 Then
                        If fT_Usage < 3 Then
                            .RESEAU.fI_Ares_fr = CST.Ares_fr(.RESEAU.Type_reseau_distribution_fr, 1)
                        Else
                            If .RESEAU.Grand_volume = 0 Then
                                .RESEAU.fI_Ares_fr = CST.Ares_fr(.RESEAU.Type_reseau_distribution_fr, 2)
                            Else
                                .RESEAU.fI_Ares_fr = CST.Ares_fr(.RESEAU.Type_reseau_distribution_fr, 3)
                            End If
                        End If
                    End If
                End If
                ' Resolved offsets are written back into the input fields, so a later run with
                ' class 0 reads the resolved value.
                .Dtvsch = .fT_Dtvsch
                .Dtvtch = .fT_Dtvtch
                .Dtvsfr = .fT_Dtvsfr
                .Dtvtfr = .fT_Dtvtfr

            End With

        Next I
        ' A flag is cleared only when every emission lacks that mode. With no emissions both flags
        ' become False.
        If NB_Emetteur_FR_Nul = EMISSIONS.Count Then
            fT_Flag_Emetteur_froid = False
            fT_Flag_Presence_Emetteur_froid = False
        Else
            fT_Flag_Emetteur_froid = True
            fT_Flag_Presence_Emetteur_froid = True
        End If
        If NB_Emetteur_CH_Nul = EMISSIONS.Count Then
            fT_Flag_Emetteur_chaud = False
            fT_Flag_Presence_Emetteur_chaud = False
        Else
            fT_Flag_Emetteur_chaud = True
            fT_Flag_Presence_Emetteur_chaud = True
        End If

        For I = 1 To EMISSIONS.Count
            With EMISSIONS(I)
                ' Emitters with cooling and regulation 0 get the distribution temperature plus 2,
                ' using table row 1 when the network has no losses. Emitters without cooling get
                ' 40. Regulation 1 leaves the value for
                ' m_Calcule_Debit_air_Conso_ventilateur_des_Emetteurs.
                If .ratio_emission_fr <> 0 And fT_Flag_Emetteur_froid Then
                    If .TypeRegulation_fr = 0 Then
                        If .RESEAU.Sans_Pertes_fr = 0 Then
                            .fI_Tsat_fr = CST.Temp_distrib_fr(.RESEAU.Temp_distribution_fr, 1) + 2
                        Else
                            .fI_Tsat_fr = CST.Temp_distrib_fr(1, 1) + 2
                        End If
                    End If
                Else
                    .fI_Tsat_fr = 40
                End If
                If .Type_emetteur_ch > 0 Then
                    If .RESEAU.Sans_Pertes_ch = 0 Then
                        If fT_Usage < 3 Then
                            .RESEAU.fI_Ares_ch = CST.Ares(.RESEAU.Type_reseau_distribution_ch, 1)
                        Else
                            If .RESEAU.Grand_volume = 0 Then
                                .RESEAU.fI_Ares_ch = CST.Ares(.RESEAU.Type_reseau_distribution_ch, 2)
                            Else
                                .RESEAU.fI_Ares_ch = CST.Ares(.RESEAU.Type_reseau_distribution_ch, 3)
                            End If
                        End If
                    End If
                End If
            End With
        Next

        Dim sT_TOTAL_RATIO_CH As Double
        Dim sT_TOTAL_RATIO_FR As Double

        sT_TOTAL_RATIO_CH = 0
        sT_TOTAL_RATIO_FR = 0
        For I = 1 To EMISSIONS.Count
            sT_TOTAL_RATIO_CH = sT_TOTAL_RATIO_CH + EMISSIONS(I).ratio_emission_ch
            sT_TOTAL_RATIO_FR = sT_TOTAL_RATIO_FR + EMISSIONS(I).ratio_emission_fr
        Next
        ' Rounding to 10 decimals absorbs floating sums such as 0.1 + 0.2 + 0.7 before the test
        ' against 1, which would otherwise raise message 27 for rounding error.
        If Round(sT_TOTAL_RATIO_CH, 10) > 1 Or Round(sT_TOTAL_RATIO_FR, 10) > 1 Then CST.MsgERR = CST.MsgERR & "27- Erreur - EMISSION la somme des Ratems est supérieure 1,  maxi somme =1" & vbCrLf

    End Sub

    ''' <summary>
    ''' Called at the first simulated step. Each emission with id_DAV 0 and a lossy network gets its
    ''' network sized from the nominal power, the ratio and AGr.
    ''' </summary>
    Private Sub m_Init_Reseau_Emetteur_ch()

        Dim I As Short
        For I = 1 To EMISSIONS.Count
            Dim sT_EMISSION As VELLATRO_EMISSION = EMISSIONS(I)
            If sT_EMISSION.id_DAV = 0 Then

                If sT_EMISSION.Type_emetteur_ch > 0 Then
                    If sT_EMISSION.RESEAU.Sans_Pertes_ch = 0 Then
                        sT_EMISSION.RESEAU.m_Calcul_UL_Pcirc_ch(sT_EMISSION.Type_emetteur_ch, _
                                                                sT_EMISSION.ratio_emission_ch, _
                                                                c_AGr, _
                                                                fT_Pnc, _
                                                                fT_Usage)
                    End If
                End If

                If sT_EMISSION.Type_emetteur_fr > 0 Then
                    If sT_EMISSION.RESEAU.Sans_Pertes_fr = 0 Then
                        sT_EMISSION.RESEAU.m_Calcul_UL_Pcirc_fr(sT_EMISSION.Type_emetteur_fr, _
                                                                sT_EMISSION.ratio_emission_fr, _
                                                                c_AGr, _
                                                                fT_Pnf, _
                                                                fT_Usage)
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Keeps a sliding 28-day record of daily heating and cooling need and sets the season flags
    ''' from it. Days 1 to 28 fill the slots in place, and after that the record shifts by one each
    ''' day.
    ''' </summary>
    Friend Sub m_periode_chaud_froid_28j()

        If CLIMAT.IHJ = 1 Then
            tmp_jour_ch = 0
            tmp_jour_fr = 0
        End If

        ' Cooling need is stored as a positive number.
        If fI_Fsysc_f > 0 Then tmp_jour_ch = tmp_jour_ch + fI_Fsysc_f
        If fI_Fsysc_f < 0 Then tmp_jour_fr = tmp_jour_fr - fI_Fsysc_f
        Dim J As Short
        If CLIMAT.IHJ = 24 Then
            ' For the first 28 days the day number addresses the slot. Afterwards slots shift left
            ' and the newest day goes to slot 28.
            If CLIMAT.IJAN <= 28 Then
                J = CLIMAT.IJAN
                fi_besointmp_ch(J) = tmp_jour_ch
                fi_besointmp_fr(J) = tmp_jour_fr
            Else
                For J = 1 To 27
                    fi_besointmp_ch(J) = fi_besointmp_ch(J + 1)
                    fi_besointmp_fr(J) = fi_besointmp_fr(J + 1)
                Next J
                fi_besointmp_ch(28) = tmp_jour_ch
                fi_besointmp_fr(28) = tmp_jour_fr
            End If

        End If

        ' The mean divides by 672 = 28 × 24, giving a per-step average over the window. Example:
        ' 28 days at 48,000 each give 2000.
        If CLIMAT.IHJ = 1 Then
            fi_Chmoy_28j = 0
            fi_Frmoy_28j = 0
            For J = 1 To 28
                fi_Chmoy_28j = fi_Chmoy_28j + fi_besointmp_ch(J) / 672
                fi_Frmoy_28j = fi_Frmoy_28j + fi_besointmp_fr(J) / 672
            Next J
        End If

        ' During the first 28 days the zone code alone sets the season. Later a flag is set when
        ' the mean need per AGr exceeds its threshold. This method only sets flags to 1 and never
        ' clears them.
        If CLIMAT.IJAN <= 28 Then
            Select Case CLIMAT.Zone_climatique
                Case "GUY"
                    CLIMAT.Flag_Saison_refroidissement_en_cours = 1
                Case "REU"
                    CLIMAT.Flag_Saison_refroidissement_en_cours = 1
                Case "GUA"
                    CLIMAT.Flag_Saison_refroidissement_en_cours = 1
                Case "MAR"
                    CLIMAT.Flag_Saison_refroidissement_en_cours = 1
                Case Else
                    CLIMAT.Flag_Saison_chauffe_en_cours = 1
            End Select
        Else
            If fi_Chmoy_28j / c_AGr > CST.Valeur_seuil_ch Then CLIMAT.Flag_Saison_chauffe_en_cours = 1
            If fi_Frmoy_28j / c_AGr > CST.Valeur_seuil_fr Then CLIMAT.Flag_Saison_refroidissement_en_cours = 1
        End If

    End Sub

    ''' <summary>
    ''' Summer comfort path. It sets opening areas and ratio, solves for the indoor temperature in
    ''' [0, 50] at which ventilation flux meets the group's line, then feeds that flux into the RC
    ''' network to get the final temperatures.
    ''' </summary>
    Private Sub m_ThE_calcul_Qv_ete()
        '------------------------------------------------------------------------
        '*.. Ventilation Vitesse Réduite dans la zone thermique étudiée  ........
        '...  (High speed ventilation (0.5 to 2 vol/h depending on the use)./..

        Dim ITER As Short, METH As Short, IER As Short
        Dim eps As Double
        Dim A As Double, B As Double
        Dim FPF As Double

        '-----------------------------------------------------------------------
        'calcul le besoin froid en debit de puis de la ventilation
        Call m_ThE_calcul_Rouvete_Aouvete()

        ' At most 100 evaluations, |f| ≤ 0.01 and 2 significant digits.
        ITER = 100 'max nombre d'iteration avant arret si non convergence
        A = 0
        B = 50
        eps = 0.01
        METH = 2 'nsig
        IER = 1
        Call ZBRENF(eps, METH, A, B, ITER, IER)
        ' b holds Brent's best estimate on return, or 50 when the ends gave no sign change.
        fI_Ti = B
        ' Evaluating at b also leaves the summer flow fields set for that temperature.
        FPF = m_ThE_FPfroid(B)
        fI_Fsysc = FPF
        fI_Fsysr = 0

        m_Calcule_Temperatures_RC_CALCTNET()

    End Sub


    ''' <summary>
    ''' Opening flow = 1800 × area × ratio × sqrt(ctnt + 0.0035 × Httf × |Tei − X|). Example: area
    ''' 2, ratio 1, ctnt 0.01, Httf 2, gap 5 gives sqrt(0.045) ≈ 0.212 and 763.7.
    ''' </summary>
    Private Sub m_ThE_calcul_Qv_ouvete(ByRef X As Double)
        '------------------------------------------------------------------------
        '.... ventilation réduite dans la zone thermique étudiée  ..............
        '.. (high speed ventilation (0.5 to 2 vol/h) according to the use)./.....

        fI_Qv_ouvete = 1800 * fI_Aouvete * fI_Rouvete * (fT_ctnt + 0.0035 * c_Httf * Abs(CLIMAT.Tei - X)) ^ 0.5

    End Sub

    Private Sub m_ThE_calcul_Qv_survete(ByRef X As Double)

        '--------------------------------------------------------------------------
        '.. supplementary ventilation rate  ( high speed ventilation on stairs bloc )

        '.. ventilation ouv_nuitete evacuation
        '------------------------------------------------------------------ 0 <-RSVN-> 1

        If X <= 20 Then fI_Rsurvete = 0
        ' Ratio ramps linearly from 0 at 20 to 1 at 24; 22 gives 0.5.
        If X >= 24 Then fI_Rsurvete = 1
        If X > 20 And X < 24 Then fI_Rsurvete = (X - 20) / 4

        ' The extra flow runs only with a nonzero Qv_survetedis and when CLIMAT.Hjlo is above 22
        ' or at most 8. Otherwise the ratio and flow are 0.
        If Not c_Qv_survetedis = 0 Then
            If CLIMAT.Hjlo > 22 Or CLIMAT.Hjlo <= 8 Then
                fi_Qv_survete = fI_Rsurvete * c_Qv_survetedis
            Else
                fI_Rsurvete = 0
                fi_Qv_survete = 0
            End If
        Else
            fI_Rsurvete = 0
            fi_Qv_survete = 0
        End If

    End Sub
    ''' <summary>
    ''' Sets the opening ratio from last step's operative temperature, and the opening area from the
    ''' bays, the usage and the time of day.
    ''' </summary>
    Private Sub m_ThE_calcul_Rouvete_Aouvete()

        Dim J As Short

        fI_Aouvete = 0
        ' Ramp from 0 at 20 to 1 at 24; exactly 20 gives 0 and 24 gives 1.
        If fI_TOP_prev < 20 Then fI_Rouvete = 0
        If fI_TOP_prev > 24 Then fI_Rouvete = 1
        If fI_TOP_prev <= 24 And fI_TOP_prev >= 20 Then fI_Rouvete = (fI_TOP_prev - 20) / 4  ' etude


        Select Case fT_Usage
            ' For the listed usages each bay's area is weighted by a coefficient looked up by its
            ' IBR and by the CLIMAT.IHJ band: up to 5, 6 to 7, 8 to 18, then after 18 back to
            ' column 1.
            Case 1, 2, 3, 5, 6, 8, 18, 19, 20, 21, 22, 23, 24, 25
                For J = 1 To fT_Nb_baie

                    If CLIMAT.IHJ <= 5 Then
                        fi_cpr = CST.Cpr(PAROIS(J).IBR, 1)
                    ElseIf (5 < CLIMAT.IHJ And CLIMAT.IHJ <= 7) Then
                        fi_cpr = CST.Cpr(PAROIS(J).IBR, 2)
                    ElseIf (7 < CLIMAT.IHJ And CLIMAT.IHJ <= 18) Then
                        fi_cpr = CST.Cpr(PAROIS(J).IBR, 3)
                    ElseIf 18 < CLIMAT.IHJ Then
                        fi_cpr = CST.Cpr(PAROIS(J).IBR, 1)
                    End If

                    fI_Aouvete = fI_Aouvete + fi_cpr * fT_Rouvmax * PAROIS(J).Aparoi  ' etude

                Next J
            Case Else

                '---cas office et industries
                If fI_Iocc = 1 Then
                    ' Other usages open every bay with weight 1 when occupied. When unoccupied
                    ' they use the Aouvete input at full ratio.
                    fi_cpr = 1
                    For J = 1 To fT_Nb_baie
                        fI_Aouvete = fI_Aouvete + fi_cpr * fT_Rouvmax * PAROIS(J).Aparoi
                    Next J
                Else
                    fi_cpr = 0
                    fI_Rouvete = 1  'Ti > 24C ' On ventile jusque a fI_TOP =20C
                    fI_Aouvete = c_Aouvete
                End If

        End Select

    End Sub
    ''' <summary>
    ''' Runs the summer path only for groups with Ind_CE1_CE2 = 1; otherwise it writes 9999. In that
    ''' case the end state is not saved, so fI_Tmini does not advance on this path.
    ''' </summary>
    Public Sub m_THE_Calcul_Tic_du_Groupe()

        fT_Hgei = fI_Hgei
        If c_Ind_CE1_CE2 = 1 Then

            m_ThE_calcul_Qv_ete()
            ' The fi_dti offset is taken off before the maximum is updated.
            fI_TOP = fI_TOP - fi_dti
            Call m_ThE_Determine_Tic_groupe()
            Call m_SAUVEGARDE_Conditions_Groupe_Pour_Pas_Suivant()

        Else
            fI_Tic_ThE = 9999
        End If
    End Sub
    ''' <summary>
    ''' Start of the summer calculation: the common set-up, the mass starting at 26, no recovered
    ''' heat, and the fi_dti offset.
    ''' </summary>
    Public Sub m_THE_Condition_initiale()


        'initialisation
        Call m_Init_commun()

        fI_Tmini = 26 'Temp moyenne dans le local 
        fI_FthRecup = 0
        ' m_THE_Dti reads fT_Rc_H and fT_RC_Hgms, so the fixed RC values must exist before this
        ' call.
        Call m_THE_Dti()


    End Sub
    Public Sub m_THE_Dti()

        Dim sT_fr As Object
        Dim sT_hd As Double

        'calcul la derive velocity ventilation reduite

        sT_fr = 0.278 * (fT_Cms / 1000) / Max(0.0001, fT_Rc_H)
        ' hd = Hgms/(Hgms + Rc_H) is the coupling between the two conductances, and sT_fr grows
        ' with fT_Cms/Rc_H.
        sT_hd = 1 / (1 + (1 / fT_RC_Hgms) * fT_Rc_H)

        ' Example: sT_fr 50, hd 0.5 gives 1 − sqrt(1.2975/2.19) ≈ 0.23, times 0.75 × Eseq. When hd
        ' is 0 or 1 the square root is 1 and the offset is 0.
        fi_dti = 0.75 * CLIMAT.Eseq * _
              (1 - ((1 + 0.000476 * (sT_fr ^ 2) * (1 - sT_hd) ^ 2) / _
              (1 + 0.000476 * (sT_fr ^ 2))) ^ 0.5)

    End Sub

    ''' <summary>
    ''' Flux the group's line requires to hold temperature X; it is zero at the free-floating
    ''' temperature.
    ''' </summary>
    Private Function m_ThE_FL(ByRef X As Double) As Single

        m_ThE_FL = fI_AGROUPE * X + fI_BGROUPE

    End Function

    ''' <summary>
    ''' Heat exchanged by the summer ventilation at indoor temperature X. It is negative when
    ''' outdoor air is cooler than X, matching the sign of a cooling need.
    ''' </summary>
    Private Function m_ThE_FPfroid(ByRef X As Double) As Single

        Call m_ThE_calcul_Qv_ouvete(X)
        Call m_ThE_calcul_Qv_survete(X)
        ' The larger of the opening and extra flows is used, not their sum.
        fI_Qv_ete = Max(fI_Qv_ouvete, fi_Qv_survete)
        ' The flow is converted to mass with outdoor density and divided by 3600.
        fI_Qma_ete = fI_Qv_ete * (CST.Patm / CST.Rv / (CST.DeltaG + CLIMAT.Wei) / (CLIMAT.Tei + 273.15)) / 3600
        m_ThE_FPfroid = fI_Qma_ete * CST.CpAir * (CLIMAT.Tei - X)

    End Function

    ''' <summary>
    ''' Returns the group's computed state to its initial values, keeping the inputs (name, AGr,
    ''' classes, surfaces). It rebuilds PAROIS empty and resets the items of lighting, emission,
    ''' ventilation and bay collections. Opaque walls and linear items are not reset.
    ''' </summary>
    Friend Sub Clear()

        ' After Clear the emitter flags read True but the presence flags read False, until
        ' m_INIT_Emetteur runs again.
        fT_Flag_Emetteur_froid = True
        fT_Flag_Emetteur_chaud = True
        fT_Flag_Presence_Emetteur_chaud = False
        fT_Flag_Presence_Emetteur_froid = False
        fT_cle_Zone = 0 '0-19
        fT_cle_bat = 0 '0-19
        fT_Nb_baie = 0
        fT_ipmax = 0
        fT_p_Agr = 0
        fT_Cm = 0
        fT_Am = 0
        fT_Cms = 0
        fT_Aeclnat = 0
        fT_Qnomtot = 0
        fT_ctnt = 0
        fT_Rouvmax = 0
        fT_Vol = 0
        fT_Em_Count = 0
        fT_Usage = 0
        ft_Hz = 0
        fT_Rc_H = 0 '#carac cep
        fT_Ind_TE = 0

        fT_Pnf = 0
        fT_Pnc = 0
        fi_QvaSouffle = 0
        fi_QvaRepris = 0
        fi_QvaSouffle_mini = 0
        fi_QvaSouffle_mini_inoc = 0
        fi_QvaSouffle_maxi = 0
        fi_QvaRepris_mini = 0
        fi_QvaRepris_mini_inoc = 0
        fi_QvaRepris_maxi = 0
        fI_AppSens = 0
        fI_Applat = 0
        fI_Iocc = 0
        fI_IEcl = 0
        fI_Ticc = 0
        fI_Ticf = 0
        fI_Tcc = 0
        fI_Tcf = 0
        fI_Tarecu = 0
        fI_Warecu = 0
        fI_Qmarecu = 0
        fI_Tasou = 0
        fI_Wasou = 0
        fI_QmaSou = 0
        fI_QmaParext = 0
        fI_Qmdefentr = 0
        fI_Qmdefextr = 0
        fI_Qmententr = 0
        fI_Qmentextr = 0
        fI_QmafenSou = 0
        fI_QmafenRep = 0
        fI_QmCondalg = 0
        fI_Qvcondalg = 0
        fI_QvcondExt = 0
        fI_QvcondEnt = 0
        fI_QvfenSou = 0

        '-----------
        fi_dti = 0
        Roair_int = 0
        Roair_ext = 0

        fI_QvdefEnt_moy_occ = 0
        fI_QvdefExt_moy_occ = 0
        fI_QventEnt_moy_occ = 0
        fI_QventExt_moy_occ = 0
        fI_QvafenSou_moy_occ = 0
        fI_QvafenRep_moy_occ = 0
        fI_QvaSou_moy_occ = 0
        fI_Qvarep_moy_occ = 0
        fI_QvCondEnt_moy_occ = 0
        fI_QvCondExt_moy_occ = 0

        fI_QvdefEnt_moy_inoc = 0
        fI_QvdefExt_moy_inoc = 0
        fI_QventEnt_moy_inoc = 0
        fI_QventExt_moy_inoc = 0
        fI_QvafenSou_moy_inoc = 0
        fI_QvafenRep_moy_inoc = 0
        fI_QvaSou_moy_inoc = 0
        fI_Qvarep_moy_inoc = 0
        fI_QvCondEnt_moy_inoc = 0
        fI_QvCondExt_moy_inoc = 0
        fI_AGROUPE = 0
        fI_BGROUPE = 0
        fi_Qw_gr = 0
        fi_CECS_gr = 0
        fI_QmaRep = 0
        fI_plat = 0
        fI_Fsysc = 0
        fI_Fsysr = 0
        fI_Fsysc_b = 0
        fI_Fsysc_f = 0
        fI_EnRequis_ch = 0
        fI_EnRequis_fr = 0
        fI_Einat_gr = 0
        fI_Fintc = 0
        fI_Fintr = 0
        fI_TMFIN = 0
        fI_TOP = 0
        fI_Ti = 0
        fI_Wi = 0
        fI_Tic_ThE = 0
        fI_Ch_ecl_Gr = 0
        fI_Nbh_ch = 0
        fI_Nbh_fr = 0
        fI_Pventil = 0
        fI_pib = 0
        fi_Chmoy_28j = 0
        fi_Frmoy_28j = 0
        fi_Flag_relance_ch = False
        tmp_jour_ch = 0
        tmp_jour_fr = 0

        fI_FthRecup = 0
        fI_FthRecup_ventilateur = 0
        fI_Aouvete = 0
        fI_Rouvete = 0
        fI_TOP_prev = 0
        fI_Qv_ouvete = 0
        fI_Rsurvete = 0
        fi_Qv_survete = 0
        fI_Qv_ete = 0
        fI_Qma_ete = 0
        '---debivariable----
        fi_cpr = 0

        fT_RC_Htl = 0 '#carac cep
        fT_RC_Hth = 0
        fT_Apinterne_groupe = 0
        fT_RC_hrs = 0
        fT_RC_his = 0
        fT_RC_Hgis = 0
        fT_RC_Hgms = 0
        fT_RC_Hgem = 0
        fT_RC_Ptop = 0
        fT_RC_Prm = 0
        fT_RC_Prmd = 0
        fT_RC_Prsd = 0
        fI_Hgei = 0
        fT_Hgei = 0
        fI_Hges = 0
        fI_Tmini = 0
        fI_wiprev = 0

        fI_Tin = 0
        fI_Tic = 0
        fI_Prs = 0
        fI_Fsl = 0
        fI_Fsh = 0
        fI_Fsd = 0
        fI_Fsvl = 0
        fI_PWint = 0.0#
        fI_FeclC = 0.0#
        fI_FeclR = 0.0#
        fI_Teieq = 0.0#
        fI_Weieq = 0.0#
        fI_Qmaeieq = 0.0#
        fI_TM = 0.0#
        fI_TS = 0.0#
        fI_TRM = 0.0#
        fI_Nb_occ_an = 0.0#
        fI_Nb_inocc_an = 0.0#
        ft_FreeFile = 0
        fT_cle_Zone = 0
        fT_Nb_baie = 0
        fT_ipmax = 0
        fT_p_Agr = 0
        fT_Cm = 0
        fT_Cms = 0
        fT_Am = 0
        fT_Vol = 0
        fT_Aeclnat = 0
        fT_RC_Htl = 0 '#carac cep
        fT_RC_Hth = 0
        fT_Apinterne_groupe = 0
        fT_RC_hrs = 0
        fT_RC_his = 0
        fT_RC_Hgis = 0
        fT_RC_Hgms = 0
        fT_RC_Hgem = 0
        fT_RC_Ptop = 0
        fT_RC_Prm = 0
        fT_RC_Prmd = 0
        fT_RC_Prsd = 0
        fT_Rc_H = 0
        c_TypeGroupe = 0
        fI_AppSens = 0
        fI_Applat = 0
        fI_Tarecu = 0
        fI_Warecu = 0
        fI_Qmarecu = 0
        fI_Tasou = 0
        fI_Wasou = 0
        fI_QmaSou = 0
        fI_QmaParext = 0
        fI_FthRecup = 0
        fI_FthRecup_ventilateur = 0
        fI_Fsysc = 0
        fI_Fsysc_f = 0
        fI_Fsysc_b = 0
        fI_Fsysr = 0
        fI_QmaRep = 0

        ' Restores the same 18 and 0.01 start values as Class_Initialize_Renamed, so a cleared
        ' group starts the next run like a new one.
        fI_Ti = 18
        fI_Wi = 0.01

        fI_Tin = 18
        fI_TMFIN = 18
        fI_TM = 18
        fI_TS = 18
        fI_TRM = 18

        'initialization ETABS
        fI_Ti = 18
        fI_Wi = 0.01
        fI_Tcc = 0
        fI_Tcf = 0

        fI_Teieq = 18
        fI_Weieq = 0.01
        fT_Hgei = 0
        fI_Tmini = 18
        fI_wiprev = 0.01
        fI_Hgei = 0
        fI_Hges = 0

        fI_Prs = 0
        fI_Fsl = 0
        fI_Fsh = 0
        fI_Fsd = 0
        fI_Fsvl = 0
        fI_Fintc = 0
        fI_Fintr = 0
        fI_AGROUPE = 0
        fI_BGROUPE = 0
        fI_PWint = 0
        fI_Qmaeieq = 0
        fI_Iocc = 0
        fI_Einat_gr = 0
        fI_IEcl = 0
        fI_Ch_ecl_Gr = 0
        fI_FeclC = 0
        fI_FeclR = 0
        fI_Nb_occ_an = 0
        fI_Nb_inocc_an = 0
        fI_Nbh_ch = 0
        fI_Nbh_fr = 0
        fI_QvdefEnt_moy_occ = 0
        fI_QvdefExt_moy_occ = 0
        fI_QventEnt_moy_occ = 0
        fI_QventExt_moy_occ = 0
        fI_QvafenSou_moy_occ = 0
        fI_QvafenRep_moy_occ = 0
        fI_QvaSou_moy_occ = 0
        fI_Qvarep_moy_occ = 0
        fI_QvCondEnt_moy_occ = 0
        fI_QvCondExt_moy_occ = 0

        fI_QvdefEnt_moy_inoc = 0
        fI_QvdefExt_moy_inoc = 0
        fI_QventEnt_moy_inoc = 0
        fI_QventExt_moy_inoc = 0
        fI_QvafenSou_moy_inoc = 0
        fI_QvafenRep_moy_inoc = 0
        fI_QvaSou_moy_inoc = 0
        fI_Qvarep_moy_inoc = 0
        fI_QvCondEnt_moy_inoc = 0
        fI_QvCondExt_moy_inoc = 0

        Dim I As Short
        ' Zeroes both 28-day histories at indices 1 to 28, the indices the simulation uses.
        For I = 1 To 28
            fi_besointmp_ch(I) = 0
            fi_besointmp_fr(I) = 0
        Next I

        ' PAROIS becomes empty, so m_Init_commun must run before any step loops over fT_ipmax
        ' walls.
        PAROIS = Nothing
        PAROIS = New VELLATRO_PAROIS

        For I = 1 To c_ECLAIRAGES.Count
            c_ECLAIRAGES(I).Clear()
        Next
        For I = 1 To c_EMISSIONS.Count
            c_EMISSIONS(I).Clear()
        Next
        For I = 1 To c_VENTILATIONS.Count
            c_VENTILATIONS(I).Clear()
        Next

        For I = 1 To c_BAIES_PROJET.Count
            c_BAIES_PROJET(I).Clear()
        Next

    End Sub

End Class
