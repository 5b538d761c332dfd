' Collects the results of an energy calculation for a set of buildings and turns them into per-m²
' indicators. Callers first fix the index constants by constructing the object, then call m_Init
' to size every array for the building, zone and generator counts. During the simulation the Add_*
' methods accumulate kWh into arrays indexed by building, zone, use and energy, where index 0
' usually holds a running total. Afterwards Calcul_C_Cep, Conversion_co2, Calcul_Cep_p and
' Calcul_Cep_max fill the per-building rows of c_VELLATRO from those sums and the conversion
' tables, and the first Calcul_C_Cep also turns the solar synthesis values into coverage rates.
Imports VELLATRO.VELLATRO_BIBLIO
Imports VELLATRO.bibliio
Public Class VELLATRO_SORTIES
    Public c_Version As String

    'Indices des colonnes du tableau de sortie c_VELLATRO
    Public C As Int16
    Public CEP As Int16
    Public Co2 As Int16
    Public CEP_p As Int16
    Public CEP_MAX As Int16
    Public nb_VELLATRO As Int16

    'Variable entier pour la gestion des sorties
    Private bat, nbZone As Int16


    'FLag permettant de dire si le calcul est effectué ou pa
    Private deja_calcule As Boolean

    'Indices des postes
    Public p_chauffage As Int16
    Public p_Refroid As Int16
    Public p_ECS As Int16
    Public p_Ventilateurs As Int16
    Public p_auxiliaires As Int16
    Public p_Eclairage As Int16
    Public p_photovoltaique As Int16
    Public nbposte As Int16

    'Indices des énergies
    Public e_fioul As Int16
    Public e_gaz As Int16
    Public e_solaire As Int16
    Public e_reseau_chaleur As Int16
    Public e_bois As Int16
    Public e_Elec As Int16
    Public e_Autres_NRJ As Int16
    Public nbnrj As Int16

    'Indices des variables de synthese
    Public synt_requis_ecs As Int16
    Public synt_requis_ch As Int16
    Public synt_requis_fr As Int16
    Public synt_perte_totale_gene As Int16
    Public synt_conso_ch As Int16
    Public synt_conso_fr As Int16
    Public synt_conso_ecs As Int16
    Public synt_conso_aux_generation As Int16
    Public synt_conso_aux_dist_ecs As Int16
    Public synt_conso_aux_dist_ch As Int16
    Public synt_conso_aux_dist_fr As Int16
    Public synt_conso_aux_autres As Int16
    Public synt_conso_vent_locaux As Int16
    Public synt_conso_vent_centraux As Int16
    Public Synt_solaire_energie_ecs As Int16
    Public synt_solaire_energie_ch As Int16
    Public Synt_Taux_couverture_solaire_ecs As Int16
    Public Synt_Taux_couverture_solaire_ch As Int16
    Public Synt_Taux_couverture_solaire_ch_ecs As Int16
    Public nbsynthese As Int16

    'tableau de sortie finale affiché
    Public c_VELLATRO(,) As Double

#Region " Variables globales "

    'Facteur de conversion des énergies primaires
    'c_CEP(namNRJ) 
    Public c_CEP() As Double

    'c_CEP_MAX (nbNrj)
    Private c_CEP_MAX() As Double

#End Region

#Region " Sorties "

    'Variable  pour la gestion des sorties
    'c_Sorties(bat, Poste, energie)
    Private c_Sorties(,,) As Double
    'c_Sorties(bat, zone,Poste, Energie) 
    Private c_Sorties_Zone(,,,) As Double

    'c_SHON (bat)
    Private c_SHON() As Double

    '(c_Sorties_EP)
    Private c_Sorties_EP(,,) As Double
    'c_co2(Energie,poste)
    Private c_co2(,) As Int32

    'c_NomBatiment(bat)
    Private c_NomBatiment() As String

    'c_Synthese(bat,Synthese)
    Private c_Synthese(,) As Double
    'c_Sorties_Generation_EF_CH(bat, poste, energie), energie = 0 -> total
    Private c_Sorties_Generation_EF_CH(,,) As Double
#End Region

    Private c_Autres As Object

    Private c_msgALERTE As String
    ''' <summary>
    ''' Sized 0..14 by the constructor; m_Flag_ALERTE sets entries and m_affiche_alerte turns them
    ''' into messages.
    ''' </summary>
    Public Flag_ALERTE() As Boolean

    '"Tableau de sortie mensuelle pour la ventilation hygiénique et fonctionnement"
    Private c_EX_Pertes_Recuperees_Mensuelle(,) As Double

    ' (Besoins utiles sur emetteurs par mois)
    Private c_EX_UBAT_AI(,) As Double

    '  (Besoins utiles sur emetteurs par mois)
    Private c_EX_SURFACE_AI(,) As Double

    '""" Tableau energie requise par zone permettant de vérifier si une Zone est desservi"""
    Private c_EX_Energies_requises_Z(,,) As Double

#Region " Generation chauffage "
    'Premier indice pour batiment.

    Public fi_D_chauffe_bat() As Double
    ''' <summary>
    ''' Counters per building, incremented by Add_D_chauff_bat and Add_periode_refroidissement only
    ''' when the matching flag below is True.
    ''' </summary>
    Public fi_D_refroid() As Double

    Public fi_Flag_D_ch_bat() As Boolean
    Public fi_Flag_D_fr() As Boolean

    'Premier indice pour generateur
    'Utile pour calcul d'ombrage
    Public fi_D_chauffe_Generation() As Double

    'Utile pour calcul d'ombrage
    Public fi_Flag_D_Generation_ch() As Boolean
#End Region

    Private AUTRES2005_usage() As Boolean

    'Autre_biomasse pour les PC avec un peu d'historique de la V1 !!
    Private Autre_biomasse() As Double

    ''' <summary>
    ''' Returns Nothing for an id that matches no energy index, including 0.
    ''' </summary>
    Public Function Get_name_energie(ByRef id As Int16) As String
        Get_name_energie = Nothing
        Select Case id
            Case e_fioul : Get_name_energie = "Fioul"
            Case e_gaz : Get_name_energie = "Gaz"
            Case e_solaire : Get_name_energie = "Solaire"
            Case e_reseau_chaleur : Get_name_energie = "Reseau_de_chaleur"
            Case e_bois : Get_name_energie = "Bois"
            Case e_Elec : Get_name_energie = "Electrique"
            Case e_Autres_NRJ : Get_name_energie = "Autres_energies"
        End Select
    End Function

    ''' <summary>
    ''' Must run after the constructor, because the array sizes use nbposte, nbnrj, nbsynthese and
    ''' nb_VELLATRO. ReDim without Preserve zeroes every accumulator, so calling it again starts a
    ''' fresh calculation.
    ''' </summary>
    Public Sub m_Init(ByRef mbat As Int16, ByRef mnbZone As Int16, ByRef mgene As Int16, ByRef mcta As Int16)
        deja_calcule = False

        ReDim c_Sorties(mbat, nbposte, nbnrj)
        ReDim c_Sorties_Zone(mbat, mnbZone, nbposte, nbnrj)
        ReDim c_Sorties_EP(mbat, nbposte, nbnrj)
        ReDim c_Sorties_Generation_EF_CH(mbat, nbposte, nbnrj)
        ReDim c_VELLATRO(mbat, nb_VELLATRO)

        ReDim AUTRES2005_usage(mbat)
        ReDim Autre_biomasse(mbat)
        ReDim c_SHON(mbat)
        ReDim c_NomBatiment(mbat)

        bat = mbat
        nbZone = mnbZone

        'Dimension des tableaux
        ReDim c_Synthese(mbat, nbsynthese)


        ' Columns 1..12 take monthly values by CLIMAT.IMOIS and column 13 the yearly sum, see
        ' Add_Perte_Recupere_kw.
        ReDim c_EX_Pertes_Recuperees_Mensuelle(mbat, 13)

        ReDim c_EX_UBAT_AI(mbat, 11)
        ReDim c_EX_SURFACE_AI(mbat, 11)
        ' Last dimension is the use, 0..3 only; zone 0 and use 0 hold totals filled by
        ' Add_Energies_requises.
        ReDim c_EX_Energies_requises_Z(mbat, mnbZone, 3)

        ' Only a zone beginning with H1, H2 or H3 sets the limits; any other prefix leaves
        ' c_CEP_MAX as it was, zeros unless an earlier m_Init set it.
        Select Case Mid(CLIMAT.Zone_climatique, 1, 2)
            Case "H1"
                c_CEP_MAX(e_gaz) = 130
                c_CEP_MAX(e_fioul) = 130
                c_CEP_MAX(e_bois) = 130
                c_CEP_MAX(e_reseau_chaleur) = 195
                c_CEP_MAX(e_Elec) = 195
                c_CEP_MAX(e_solaire) = 130
                c_CEP_MAX(e_Autres_NRJ) = 130

            Case "H2"
                c_CEP_MAX(e_gaz) = 110
                c_CEP_MAX(e_fioul) = 110
                c_CEP_MAX(e_bois) = 110
                c_CEP_MAX(e_reseau_chaleur) = 175
                c_CEP_MAX(e_Elec) = 175
                c_CEP_MAX(e_solaire) = 110
                c_CEP_MAX(e_Autres_NRJ) = 110

            Case "H3"
                c_CEP_MAX(e_gaz) = 80
                c_CEP_MAX(e_fioul) = 80
                c_CEP_MAX(e_bois) = 80
                c_CEP_MAX(e_reseau_chaleur) = 145
                c_CEP_MAX(e_Elec) = 145
                c_CEP_MAX(e_solaire) = 80
                c_CEP_MAX(e_Autres_NRJ) = 80
        End Select


        'Generation
        ReDim fi_D_chauffe_bat(0 To mbat)
        ReDim fi_D_refroid(0 To mbat)

        ReDim fi_D_chauffe_Generation(0 To mgene)

        ReDim fi_Flag_D_ch_bat(0 To mbat)
        ReDim fi_Flag_D_fr(0 To mbat)
        ReDim fi_Flag_D_Generation_ch(0 To mgene)
    End Sub

    Public Property MsgALERTE() As String
        Get
            MsgALERTE = c_msgALERTE
        End Get
        Set(ByVal Value As String)
            c_msgALERTE = Value
        End Set
    End Property

    Public Sub Add_AUTRES2005_usage(ByRef mbat As Int16)
        AUTRES2005_usage(mbat) = True
    End Sub
    ''' <summary>
    ''' Converts the flag to 1 or 0 for callers that use it as a number; throws if m_Init has not
    ''' sized the array to include mbat.
    ''' </summary>
    Public Function Get_AUTRES2005_usage(ByRef mbat As Int16) As Int16
        If AUTRES2005_usage(mbat) Then
            Get_AUTRES2005_usage = 1
        Else
            Get_AUTRES2005_usage = 0
        End If
    End Function

#Region "Tableau de sortie mensuelle pour la ventilation hygiénique et fonctionnement"
    'Remplissage du Tableau de sortie mensuelle pour la ventilation hygiénique et fonctionnement

    'Remplissage des Tableaux EX_UBAT_AI EX_SURFACE_AI

    Public Sub Add_EX_UBAT_AI(ByRef mjb As Int16, ByRef mai As Int16, ByVal mvalue As Double)
        c_EX_UBAT_AI(mjb, mai) = mvalue
    End Sub

    Public Sub Add_EX_SURFACE_AI(ByRef mjb As Int16, ByRef mai As Int16, ByVal mvalue As Double)
        c_EX_SURFACE_AI(mjb, mai) = mvalue
    End Sub

    ''' <summary>
    ''' Holds a value only after m_solaire_taux_couverture has run, that is after the first
    ''' Calcul_C_Cep; before that it is 0.
    ''' </summary>
    Public Function Get_biomasse(ByRef jb As Int16) As Double
        Get_biomasse = Autre_biomasse(jb)
    End Function

    'Remplissage du Tableau "Balance objective" tableau de sortie mensuelle pour la ventilation hygiénique et fonctionnement
    'Pertes_Recuperees_kw by mois
    'PERTE_RECUPEREE_KWH (bat, IMois) 
    Public Sub Add_Perte_Recupere_kw(ByRef mjb As Int16, ByVal mvalue As Double)
        ' The month comes from CLIMAT.IMOIS at call time, so the caller must have set the current
        ' month; each value is added both to that month and to the yearly column 13.
        c_EX_Pertes_Recuperees_Mensuelle(mjb, CLIMAT.IMOIS) = c_EX_Pertes_Recuperees_Mensuelle(mjb, CLIMAT.IMOIS) + mvalue
        c_EX_Pertes_Recuperees_Mensuelle(mjb, 13) = c_EX_Pertes_Recuperees_Mensuelle(mjb, 13) + mvalue
    End Sub
#End Region

    Public Sub Rempli_SHON(ByRef jb As Int16, ByRef shon As Double)
        c_SHON(jb) = shon
    End Sub
    Public Sub Rempli_NomBatiment(ByRef jb As Int16, ByRef NomBatiment As String)
        c_NomBatiment(jb) = NomBatiment
    End Sub

#Region " Energies_requises par zone "
    'Remplissage du Tableuax c_EX_Energies_requises_Z Energies_requises By Poste By Zone 
    Public Sub Add_Energies_requises(ByRef mjb As Int16, ByRef mzone As Int16, ByRef mposte As Int16, ByVal mvalue As Double)
        ' Each value feeds three cells: the building total for the use (zone 0), the zone and use
        ' itself, and the grand total (0, 0). For example, 5 then 3 for zone 2 and use 1 leave
        ' (2,1)=8, (0,1)=8 and (0,0)=8.
        c_EX_Energies_requises_Z(mjb, 0, mposte) = c_EX_Energies_requises_Z(mjb, 0, mposte) + mvalue
        c_EX_Energies_requises_Z(mjb, mzone, mposte) = c_EX_Energies_requises_Z(mjb, mzone, mposte) + mvalue
        c_EX_Energies_requises_Z(mjb, 0, 0) = c_EX_Energies_requises_Z(mjb, 0, 0) + mvalue
    End Sub
#End Region

#Region "Variables propres au tableau des sorties par zone"

    'Remplissage by Zone By Poste By energie
    Public Sub Add_KiloWatt_zone(ByRef mjb As Int16, ByRef mzone As Int16, ByRef mposte As Int16, ByRef mnrj As Int16, ByVal mvalue As Double)
        ' Fills the per-zone array and the per-building array together, so c_Sorties is always the
        ' sum over zones of what went through these two methods.
        c_Sorties_Zone(mjb, mzone, mposte, mnrj) = c_Sorties_Zone(mjb, mzone, mposte, mnrj) + mvalue
        c_Sorties(mjb, mposte, mnrj) = c_Sorties(mjb, mposte, mnrj) + mvalue
    End Sub
    Public Sub Add_Watt_zone(ByRef mjb As Int16, ByRef mzone As Int16, ByRef mposte As Int16, ByRef mnrj As Int16, ByVal mvalue As Double)
        ' Same as Add_KiloWatt_zone but takes watt-hours: 2500 adds 2.5 to both arrays.
        c_Sorties_Zone(mjb, mzone, mposte, mnrj) = c_Sorties_Zone(mjb, mzone, mposte, mnrj) + mvalue / 1000
        c_Sorties(mjb, mposte, mnrj) = c_Sorties(mjb, mposte, mnrj) + mvalue / 1000
    End Sub

#End Region

    'Rempli_c_Synthese by batiment 
    'Variable de Synthese
    Public Sub Add_synthese_KiloWatt(ByVal mbat As Int16, ByVal mdebug As Int16, ByVal mvalue As Double)
        ' mdebug is a c_Synthese column such as synt_conso_ch; values add up across calls.
        c_Synthese(mbat, mdebug) = c_Synthese(mbat, mdebug) + mvalue
    End Sub

    Public Sub Add_synthese_Watt(ByVal mbat As Int16, ByVal mdebug As Int16, ByVal mvalue As Double)
        c_Synthese(mbat, mdebug) = c_Synthese(mbat, mdebug) + mvalue / 1000
    End Sub
#Region " Sorties_Generation_EF_CH"
    'Variable propres à l'ensemble de la Generation
    Public Sub Add_Generation_EF_CH_KiloWatt(ByRef mjb As Int16, ByRef mposte As Int16, ByRef mnrj As Int16, ByVal mvalue As Double)

        ' Energy column 0 collects the total of all energies for the use;
        ' m_solaire_taux_couverture reads it as the denominator of the wood share.
        c_Sorties_Generation_EF_CH(mjb, mposte, mnrj) = c_Sorties_Generation_EF_CH(mjb, mposte, mnrj) + mvalue
        c_Sorties_Generation_EF_CH(mjb, mposte, 0) = c_Sorties_Generation_EF_CH(mjb, mposte, 0) + mvalue
    End Sub
    ''' <summary>
    ''' Counts one period per True-to-False change of the public flag: after the first call the flag
    ''' stays False, so further calls add nothing until the caller sets it True again.
    ''' </summary>
    Public Sub Add_D_chauff_bat(ByRef jb As Int16)
        If fi_Flag_D_ch_bat(jb) Then
            fi_Flag_D_ch_bat(jb) = False
            fi_D_chauffe_bat(jb) = fi_D_chauffe_bat(jb) + 1
        End If
    End Sub

    Public Sub Add_D_chauff_generation(ByRef id As Int16)
        If fi_Flag_D_Generation_ch(id) Then
            fi_Flag_D_Generation_ch(id) = False
            fi_D_chauffe_Generation(id) = fi_D_chauffe_Generation(id) + 1
        End If
    End Sub
    Public Sub Add_periode_refroidissement(ByRef jb As Int16)
        If fi_Flag_D_fr(jb) Then
            fi_Flag_D_fr(jb) = False
            fi_D_refroid(jb) = fi_D_refroid(jb) + 1
        End If
    End Sub
#End Region


    ''' <summary>
    ''' Adds, per building, consumption times the c_co2 factor for that energy and use, divided by
    ''' the floor area. The column is not reset first, so each call adds onto the previous result
    ''' until m_Init zeroes it. Example: 10000 kWh of heating on gas with 1000 m² adds
    ''' 10000*180/1000 = 1800.
    ''' </summary>
    Public Sub Conversion_co2()
        Dim p, jb, pm As Int16
        For jb = 1 To bat
            For pm = 1 To UBound(c_Sorties, 3)
                For p = 1 To UBound(c_Sorties, 2)
                    c_VELLATRO(jb, Co2) = c_VELLATRO(jb, Co2) + c_Sorties(jb, p, pm) * c_co2(pm, p) / c_SHON(jb)
                Next p
            Next pm
        Next jb
    End Sub

    ''' <summary>
    ''' Builds a weighted limit from the heating generation mix: electricity and heat network use
    ''' the c_CEP_MAX value of e_Elec, every other energy the value of e_Autres_NRJ. In H2,
    ''' electricity 40, network 10 and gas 50 give (50*175 + 50*110)/100 = 142.5. Left at 0 when
    ''' Etat_projet is 0 or below, or when there is no heating generation.
    ''' </summary>
    Public Sub Calcul_Cep_max(ByRef Etat_projet As Int16)
        Dim jb, pm As Int16
        Dim monotemp, pci As Double

        For jb = 1 To bat : c_VELLATRO(jb, CEP_MAX) = 0 : Next jb
        If Etat_projet > 0 Then

            For jb = 1 To bat
                pci = 0
                For pm = 1 To nbnrj
                    ' Sums energies 1..nbnrj and skips column 0, which already holds their total.
                    pci = pci + c_Sorties_Generation_EF_CH(jb, p_chauffage, pm)
                Next pm

                monotemp = (c_Sorties_Generation_EF_CH(jb, p_chauffage, e_Elec) + c_Sorties_Generation_EF_CH(jb, p_chauffage, e_reseau_chaleur)) * c_CEP_MAX(e_Elec) + (pci - c_Sorties_Generation_EF_CH(jb, p_chauffage, e_Elec) - c_Sorties_Generation_EF_CH(jb, p_chauffage, e_reseau_chaleur)) * c_CEP_MAX(e_Autres_NRJ)
                If pci <> 0 Then
                    c_VELLATRO(jb, CEP_MAX) = monotemp / pci
                Else
                    c_VELLATRO(jb, CEP_MAX) = 0
                End If
            Next jb
        End If


    End Sub

    ''' <summary>
    ''' Only for Etat_projet = 1: primary energy per m² of hot water, heating and cooling, minus
    ''' photovoltaic production, each read as an all-energy total through Getvalue_c_Sorties_EP; any
    ''' other state leaves 0.
    ''' </summary>
    Public Sub Calcul_Cep_p(ByRef Etat_projet As Int16)
        Dim jb As Int16
        For jb = 1 To bat : c_VELLATRO(jb, CEP_p) = 0 : Next jb
        If Etat_projet = 1 Then 'Existant
            For jb = 1 To bat
                c_VELLATRO(jb, CEP_p) = c_VELLATRO(jb, CEP_p) - Getvalue_c_Sorties_EP(jb, p_photovoltaique, 0)
                c_VELLATRO(jb, CEP_p) = c_VELLATRO(jb, CEP_p) + Getvalue_c_Sorties_EP(jb, p_ECS, 0)
                c_VELLATRO(jb, CEP_p) = c_VELLATRO(jb, CEP_p) + Getvalue_c_Sorties_EP(jb, p_chauffage, 0)
                c_VELLATRO(jb, CEP_p) = c_VELLATRO(jb, CEP_p) + Getvalue_c_Sorties_EP(jb, p_Refroid, 0)
            Next jb
        End If
    End Sub


    ''' <summary>
    ''' Recomputes columns C and CEP of every building from c_Sorties. For each energy it sums all
    ''' uses but subtracts the photovoltaic one, then adds that sum per m² to C and, weighted by
    ''' c_CEP, to CEP. Example with 1000 m² on electricity: heating 20000, lighting 5000,
    ''' photovoltaic 3000 give 22000, so C gains 22 and CEP gains 22000*2.58/1000 = 56.76. Solar
    ''' energy adds nothing to either column.
    ''' </summary>
    Public Function Calcul_C_Cep() As Object
        Dim jb, postemp, pm As Int16
        Dim monotemp As Double
        'Consommation énergitique du bâtiment 
        ' Annuelle en kWh/an
        ' Par poste
        ' Par m² de SHON
        ' Par énergie
        '   Par poste
        ' Par m² de SHON 
        'Consommation énergetique primaire
        ' Annuelle en kWep/an
        ' Par poste - Par énergie - Par m² de SHON
        'Conso en co2
        ' par poste
        ' par m² de shont


        For jb = 1 To bat
            ' Both columns are cleared first, so unlike Conversion_co2 this method can be called
            ' repeatedly.
            c_VELLATRO(jb, C) = 0
            c_VELLATRO(jb, CEP) = 0
        Next jb
        '*************************************************************
        'Calcul de la consommation par France métropolitaine
        '*************************************************************
        '1 - Consommation annuelle en kWh par poste et type par m²



        For jb = 1 To bat
            For pm = 1 To UBound(c_Sorties, 3)
                monotemp = 0
                For postemp = 1 To UBound(c_Sorties, 2)
                    If postemp <> p_photovoltaique Then
                        monotemp = monotemp + c_Sorties(jb, postemp, pm)
                    Else
                        monotemp = monotemp - c_Sorties(jb, postemp, pm)
                    End If
                Next postemp

                If pm = e_solaire Then
                    c_VELLATRO(jb, C) = c_VELLATRO(jb, C)  'Ici on ne divise pas deux fois par la surface
                    c_VELLATRO(jb, CEP) = c_VELLATRO(jb, CEP)
                Else
                    c_VELLATRO(jb, C) = c_VELLATRO(jb, C) + monotemp / c_SHON(jb)
                    c_VELLATRO(jb, CEP) = c_VELLATRO(jb, CEP) + monotemp * c_CEP(pm) / c_SHON(jb)
                End If
            Next pm
        Next jb
        ' Returns the array itself boxed as Object, so the caller sees later changes to c_VELLATRO.
        Calcul_C_Cep = c_VELLATRO
        ' The solar rates run only on the first call after m_Init or Clear, because they overwrite
        ' the c_Synthese values they read.
        If deja_calcule = False Then m_solaire_taux_couverture()
    End Function


    ''' <summary>
    ''' Sets every index constant and the fixed tables; all array sizes in m_Init depend on these
    ''' values, so index changes must stay consecutive from 1.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        '***************************************************************

        e_Elec = 1
        e_gaz = 2
        e_fioul = 3
        e_solaire = 4
        e_reseau_chaleur = 5
        e_bois = 6
        e_Autres_NRJ = 7

        nbnrj = 7

        C = 1
        CEP = 2
        Co2 = 3
        CEP_p = 4
        CEP_MAX = 5
        nb_VELLATRO = 5

        p_chauffage = 1
        p_Refroid = 2
        p_ECS = 3
        p_Ventilateurs = 4
        p_auxiliaires = 5
        p_Eclairage = 6
        p_photovoltaique = 7

        nbposte = 7

        ' Primary energy factors per energy index: 2.58 for electricity and solar, 0.6 for wood, 1
        ' for the rest.
        ReDim c_CEP(nbnrj)

        c_CEP(e_gaz) = 1
        c_CEP(e_fioul) = 1
        c_CEP(e_bois) = 0.6
        c_CEP(e_reseau_chaleur) = 1
        c_CEP(e_Elec) = 2.58
        c_CEP(e_solaire) = 2.58
        c_CEP(e_Autres_NRJ) = 1

        ReDim c_CEP_MAX(nbnrj)
        ' Numbers the synthesis columns consecutively from 1; inserting a new one here shifts the
        ' ones after it and nbsynthese follows.
        Dim i As Int16 = 1

        synt_requis_ecs = i : i += 1
        synt_requis_ch = i : i += 1
        synt_requis_fr = i : i += 1
        synt_perte_totale_gene = i : i += 1

        synt_conso_ch = i : i += 1
        synt_conso_fr = i : i += 1
        synt_conso_ecs = i : i += 1
        synt_conso_aux_generation = i : i += 1
        synt_conso_aux_dist_ecs = i : i += 1
        synt_conso_aux_dist_ch = i : i += 1
        synt_conso_aux_dist_fr = i : i += 1
        synt_conso_aux_autres = i : i += 1
        synt_conso_vent_locaux = i : i += 1
        synt_conso_vent_centraux = i : i += 1

        Synt_solaire_energie_ecs = i : i += 1
        synt_solaire_energie_ch = i : i += 1
        Synt_Taux_couverture_solaire_ecs = i : i += 1
        Synt_Taux_couverture_solaire_ch = i : i += 1
        Synt_Taux_couverture_solaire_ch_ecs = i
        nbsynthese = i

        ' The factor depends only on the use, the same row for every energy: 180 for heating, 100
        ' for lighting, 40 for other uses and 0 for photovoltaic.
        ReDim c_co2(nbnrj, nbposte)

        c_co2(e_gaz, p_chauffage) = 180
        c_co2(e_gaz, p_Refroid) = 40
        c_co2(e_gaz, p_ECS) = 40
        c_co2(e_gaz, p_Ventilateurs) = 40
        c_co2(e_gaz, p_auxiliaires) = 40
        c_co2(e_gaz, p_Eclairage) = 100
        c_co2(e_gaz, p_photovoltaique) = 0

        c_co2(e_fioul, p_chauffage) = 180
        c_co2(e_fioul, p_Refroid) = 40
        c_co2(e_fioul, p_ECS) = 40
        c_co2(e_fioul, p_Ventilateurs) = 40
        c_co2(e_fioul, p_auxiliaires) = 40
        c_co2(e_fioul, p_Eclairage) = 100
        c_co2(e_fioul, p_photovoltaique) = 0

        c_co2(e_bois, p_chauffage) = 180
        c_co2(e_bois, p_Refroid) = 40
        c_co2(e_bois, p_ECS) = 40
        c_co2(e_bois, p_Ventilateurs) = 40
        c_co2(e_bois, p_auxiliaires) = 40
        c_co2(e_bois, p_Eclairage) = 100
        c_co2(e_bois, p_photovoltaique) = 0

        c_co2(e_reseau_chaleur, p_chauffage) = 180
        c_co2(e_reseau_chaleur, p_Refroid) = 40
        c_co2(e_reseau_chaleur, p_ECS) = 40
        c_co2(e_reseau_chaleur, p_Ventilateurs) = 40
        c_co2(e_reseau_chaleur, p_auxiliaires) = 40
        c_co2(e_reseau_chaleur, p_Eclairage) = 100
        c_co2(e_reseau_chaleur, p_photovoltaique) = 0

        c_co2(e_Elec, p_chauffage) = 180
        c_co2(e_Elec, p_Refroid) = 40
        c_co2(e_Elec, p_ECS) = 40
        c_co2(e_Elec, p_Ventilateurs) = 40
        c_co2(e_Elec, p_auxiliaires) = 40
        c_co2(e_Elec, p_Eclairage) = 100
        c_co2(e_Elec, p_photovoltaique) = 0

        c_co2(e_solaire, p_chauffage) = 180
        c_co2(e_solaire, p_Refroid) = 40
        c_co2(e_solaire, p_ECS) = 40
        c_co2(e_solaire, p_Ventilateurs) = 40
        c_co2(e_solaire, p_auxiliaires) = 40
        c_co2(e_solaire, p_Eclairage) = 100
        c_co2(e_solaire, p_photovoltaique) = 0

        c_co2(e_Autres_NRJ, p_chauffage) = 180
        c_co2(e_Autres_NRJ, p_Refroid) = 40
        c_co2(e_Autres_NRJ, p_ECS) = 40
        c_co2(e_Autres_NRJ, p_Ventilateurs) = 40
        c_co2(e_Autres_NRJ, p_auxiliaires) = 40
        c_co2(e_Autres_NRJ, p_Eclairage) = 100
        c_co2(e_Autres_NRJ, p_photovoltaique) = 0

        ' Indices 0..14; m_affiche_alerte reads only 1, 2, 7 to 10 and 12 to 14.
        ReDim Flag_ALERTE(14)

    End Sub
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    Public Function Getvalue_c_EX_Energies_requises_Z(ByVal mbat As Int16, ByVal mzone As Int16, ByVal poste As Int16) As Double
        Getvalue_c_EX_Energies_requises_Z = c_EX_Energies_requises_Z(mbat, mzone, poste)
    End Function

    ''' <summary>
    ''' With mnrj = e_solaire the result is 0. With another energy it is that consumption times its
    ''' c_CEP factor per m². With 0 it sums every energy the same way, skipping solar for hot water
    ''' only.
    ''' </summary>
    Public Function Getvalue_c_Sorties_EP(ByVal mbat As Int16, ByVal mposte As Int16, Optional ByVal mnrj As Int16 = 0) As Double

        If mnrj = e_solaire Then
            Getvalue_c_Sorties_EP = 0
        ElseIf mnrj > 0 Then
            Getvalue_c_Sorties_EP = c_Sorties(mbat, mposte, mnrj) * c_CEP(mnrj) / c_SHON(mbat)
        Else
            Dim p As Int16
            For p = 1 To nbnrj
                ' In VB Not binds tighter than And, and And tighter than Or, so this reads (Not
                ' (hot water And solar)) Or (heating And solar); solar heating is counted at
                ' factor 2.58, solar hot water is not.
                If Not (mposte = p_ECS And p = e_solaire) Or mposte = p_chauffage And p = e_solaire Then Getvalue_c_Sorties_EP = Getvalue_c_Sorties_EP + c_Sorties(mbat, mposte, p) * c_CEP(p) / c_SHON(mbat)
            Next
        End If
    End Function


    ''' <summary>
    ''' A positive mnrj returns one cell in kWh; 0 or a negative value returns the sum of all
    ''' energies except solar.
    ''' </summary>
    Public Function Getvalue_c_Sorties(ByVal mbat As Int16, ByVal mposte As Int16, Optional ByVal mnrj As Int16 = 0) As Double
        If mnrj > 0 Then
            Getvalue_c_Sorties = c_Sorties(mbat, mposte, mnrj)
        Else
            Dim p As Int16
            For p = 1 To nbnrj
                If p <> e_solaire Then Getvalue_c_Sorties = Getvalue_c_Sorties + c_Sorties(mbat, mposte, p)
            Next
        End If
    End Function

    ''' <summary>
    ''' Same rule as Getvalue_c_Sorties, applied to one zone of the building.
    ''' </summary>
    Public Function Getvalue_c_Sorties_zone(ByVal mbat As Int16, ByVal mzone As Int16, ByVal mposte As Int16, Optional ByVal mnrj As Int16 = 0) As Double
        If mnrj > 0 Then
            Getvalue_c_Sorties_zone = c_Sorties_Zone(mbat, mzone, mposte, mnrj)
        Else
            Dim p As Int16
            For p = 1 To nbnrj
                If p <> e_solaire Then Getvalue_c_Sorties_zone = Getvalue_c_Sorties_zone + c_Sorties_Zone(mbat, mzone, mposte, p)
            Next
        End If
    End Function

    ''' <summary>
    ''' Sum of all energies except solar for the use, divided by the building's floor area: 12000
    ''' kWh on 1000 m² gives 12.
    ''' </summary>
    Public Function Getvalue_Conso_par_Poste(ByVal mbat As Int16, ByVal mposte As Int16) As Double
        Dim p As Int16
        Getvalue_Conso_par_Poste = 0
        For p = 1 To nbnrj
            If p = e_solaire Then
                Getvalue_Conso_par_Poste = Getvalue_Conso_par_Poste + 0
            Else
                Getvalue_Conso_par_Poste = Getvalue_Conso_par_Poste + c_Sorties(mbat, mposte, p)
            End If
        Next
        Getvalue_Conso_par_Poste = Getvalue_Conso_par_Poste / c_SHON(mbat)
    End Function
    Public Function Getvalue_synt(ByVal mbat As Int16, ByVal msynt As Int16) As Double
        Getvalue_synt = c_Synthese(mbat, msynt)
    End Function

#Region " GENERATOR Get "

    Public Function Get_EX_UBAT_AI(ByVal mbat As Int16, ByVal ai As Int16) As Double
        Get_EX_UBAT_AI = c_EX_UBAT_AI(mbat, ai)
    End Function

    Public Function Get_EX_SURFACE_AI(ByVal mbat As Int16, ByVal ai As Int16) As Double
        Get_EX_SURFACE_AI = c_EX_SURFACE_AI(mbat, ai)
    End Function

    Public Function Get_EX_Pertes_Recuperees_Mensuelle(ByVal mjb As Int16, ByVal jm As Int16) As Double
        Get_EX_Pertes_Recuperees_Mensuelle = c_EX_Pertes_Recuperees_Mensuelle(mjb, jm)
    End Function

    ''' <summary>
    ''' jb = 0 asks for the total over all buildings, computed by Somme_matrice1D on the whole
    ''' array.
    ''' </summary>
    Public Function Get_D_chauff_bat(ByRef jb As Int16) As Double
        If jb = 0 Then
            Get_D_chauff_bat = Somme_matrice1D(fi_D_chauffe_bat)
        Else
            Get_D_chauff_bat = fi_D_chauffe_bat(jb)
        End If
    End Function

    Public Function Get_D_chauff_generation(ByRef jg As Int16) As Double
        If jg = 0 Then
            Get_D_chauff_generation = Somme_matrice1D(fi_D_chauffe_Generation)
        Else
            Get_D_chauff_generation = fi_D_chauffe_Generation(jg)
        End If
    End Function

    Public Function Get_periode_refroid(ByRef jb As Int16) As Double
        If jb = 0 Then
            Get_periode_refroid = Somme_matrice1D(fi_D_refroid)
        Else
            Get_periode_refroid = fi_D_refroid(jb)
        End If
    End Function


#End Region

    Private Sub Class_Terminate_Renamed()
        c_CEP = Nothing
        Flag_ALERTE = Nothing
        CST = Nothing
    End Sub

    ''' <summary>
    ''' Raises alert i; only the indices that m_affiche_alerte checks produce a message.
    ''' </summary>
    Public Sub m_Flag_ALERTE(ByRef i As Int16)
        Flag_ALERTE(i) = True

    End Sub

    ''' <summary>
    ''' The two coverage columns enter holding the reference energies that callers accumulated, and
    ''' leave holding percentages. The combined rate is computed first because it reads both columns
    ''' before they are overwritten. Example: solar hot water 300 over 1000 gives 30, and with solar
    ''' heating 200 over 1000 the combined rate is 500/2000*100 = 25. Each denominator is passed
    ''' through VELLATRO_BIBLIO.Max with 0.001.
    ''' </summary>
    Private Sub m_solaire_taux_couverture()
        deja_calcule = True
        Dim jb As Int16
        For jb = 1 To bat
            c_Synthese(jb, Synt_Taux_couverture_solaire_ch_ecs) = 100 * (c_Synthese(jb, Synt_solaire_energie_ecs) + c_Synthese(jb, synt_solaire_energie_ch)) / VELLATRO_BIBLIO.Max(0.001, c_Synthese(jb, Synt_Taux_couverture_solaire_ecs) + c_Synthese(jb, Synt_Taux_couverture_solaire_ch))
            c_Synthese(jb, Synt_Taux_couverture_solaire_ecs) = 100 * c_Synthese(jb, Synt_solaire_energie_ecs) / VELLATRO_BIBLIO.Max(0.001, c_Synthese(jb, Synt_Taux_couverture_solaire_ecs))
            c_Synthese(jb, Synt_Taux_couverture_solaire_ch) = 100 * c_Synthese(jb, synt_solaire_energie_ch) / VELLATRO_BIBLIO.Max(0.001, c_Synthese(jb, Synt_Taux_couverture_solaire_ch))
            ' Wood share in percent of heating and hot water generation, using the total column 0
            ' filled by Add_Generation_EF_CH_KiloWatt.
            Autre_biomasse(jb) = 100 * (Me.c_Sorties_Generation_EF_CH(jb, p_chauffage, e_bois) + Me.c_Sorties_Generation_EF_CH(jb, p_ECS, e_bois)) / VELLATRO_BIBLIO.Max(0.001, Me.c_Sorties_Generation_EF_CH(jb, p_chauffage, 0) + Me.c_Sorties_Generation_EF_CH(jb, p_ECS, 0))
        Next jb
    End Sub
    ''' <summary>
    ''' Appends one line per raised alert to OUT.MsgALERTE, in index order; the text builds up
    ''' across calls.
    ''' </summary>
    Public Sub m_affiche_alerte()
        If Flag_ALERTE(1) Then OUT.MsgALERTE &= "01- Alerte - Surface baie façade rideau  > Somme des baieS verticaleS" & vbCrLf
        If Flag_ALERTE(2) Then OUT.MsgALERTE &= "02- Alerte - CTA DAC : Température de préchauffage > Température de refroidissement" & vbCrLf 'october2009
        If Flag_ALERTE(7) Then OUT.MsgALERTE &= "07- Alerte - Une ou plusieurs zones ne disposent pas de Centrale de traitement d'air" & vbCrLf
        If Flag_ALERTE(8) Then OUT.MsgALERTE &= "08- Alerte - Une ou plusieurs groupes ne disposent pas d'émetteurs" & vbCrLf
        If Flag_ALERTE(9) Then OUT.MsgALERTE &= "09- Alerte - Un ou plusieurs groupes ne disposent pas d'éclairage" & vbCrLf
        If Flag_ALERTE(10) Then OUT.MsgALERTE &= "10- Alerte - Un ou plusieurs groupes ne disposent pas de systeme de ventilation" & vbCrLf
        If Flag_ALERTE(12) Then OUT.MsgALERTE &= "12- Alerte -Votre projet comporte un problème de dimensionnement de générateur" & vbCrLf
        If Flag_ALERTE(13) Then OUT.MsgALERTE &= "13- Alerte - Surface baie plancher haut renové > Somme des baies horizontales" & vbCrLf
        If Flag_ALERTE(14) Then OUT.MsgALERTE &= "14- Alerte -Votre projet comporte un generateur et un type de ballon incohérent pour le calcul" & vbCrLf
    End Sub

    ''' <summary>
    ''' Drops the main result arrays and resets the building count; m_Init must run again before any
    ''' Add or Get method that uses them.
    ''' </summary>
    Friend Sub Clear()
        deja_calcule = False
        c_VELLATRO = Nothing
        c_Sorties = Nothing
        c_SHON = Nothing
        c_co2 = Nothing
        c_NomBatiment = Nothing
        c_Synthese = Nothing
        bat = 0

    End Sub


End Class
