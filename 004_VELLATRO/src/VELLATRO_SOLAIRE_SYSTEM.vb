''' <summary>
''' Models a solar hot-water and heating installation and computes, for one month at a time, its
''' solar fractions, distribution losses, backup storage losses and auxiliary consumption. It holds
''' four child collections (collectors, floors, storages, water heaters), whose counts, surfaces and
''' per-item values feed every calculation. The caller sets the monthly demands fI_Q_ECS and
''' fI_Q_CH, the month fI_mois and fI_NjOcc, then calls m_Init once to load the zone's monthly solar
''' tables and aggregate collector, storage and Pax values. It then calls m_Conso_perte_auxilaire,
''' which copies the climate arrays and runs the fraction, distribution-loss, storage-loss and
''' auxiliary steps in that order, because the later steps read fI_F. Results go into the public
''' month-indexed arrays, which Clear resets, while ToXml and FromXML round-trip the settings and
''' the child collections.
''' </summary>
Public Class VELLATRO_SOLAIRE_SYSTEM

    ''' <summary>
    ''' Collectors; their Count and SurfaceTotale drive the sun correction, COS, the auto Pax value
    ''' and the auxiliary consumption whenever at least one collector exists.
    ''' </summary>
    Dim c_SOLAIRES_CAPTEURS As VELLATRO_SOLAIRES_CAPTEURS
    Public Property SOLAIRES_CAPTEURS() As VELLATRO_SOLAIRES_CAPTEURS
        Get
            Return c_SOLAIRES_CAPTEURS
        End Get
        Set(value As VELLATRO_SOLAIRES_CAPTEURS)
            c_SOLAIRES_CAPTEURS = value
        End Set
    End Property
    ''' <summary>
    ''' Floors; having any switches the heating curve to the floor coefficients scaled by CW and
    ''' sets the heating mean temperature to 17.2 instead of 100.
    ''' </summary>
    Dim c_SOLAIRES_PLANCHERS As VELLATRO_SOLAIRES_PLANCHERS
    Public Property SOLAIRES_planchers() As VELLATRO_SOLAIRES_PLANCHERS
        Get
            Return c_SOLAIRES_PLANCHERS
        End Get
        Set(value As VELLATRO_SOLAIRES_PLANCHERS)
            c_SOLAIRES_PLANCHERS = value
        End Set
    End Property
    ''' <summary>
    ''' Storages; each item's usage decides which VolumeSolaire slot its volume goes to, and only
    ''' usages 0 and 2 take part in the loss calculations.
    ''' </summary>
    Dim c_SOLAIRES_STOCKAGES As VELLATRO_SOLAIRES_STOCKAGES
    Public Property SOLAIRES_stockages() As VELLATRO_SOLAIRES_STOCKAGES
        Get
            Return c_SOLAIRES_STOCKAGES
        End Get
        Set(value As VELLATRO_SOLAIRES_STOCKAGES)
            c_SOLAIRES_STOCKAGES = value
        End Set
    End Property
    ''' <summary>
    ''' Water heaters; used instead of collectors when Systeme is 1 and as the fallback source for
    ''' the sun correction when no collectors exist.
    ''' </summary>
    Dim c_SOLAIRES_CHAUFFE_EAUX As VELLATRO_SOLAIRES_CHAUFFE_EAUX
    Public Property SOLAIRES_CHAUFFE_EAUX() As VELLATRO_SOLAIRES_CHAUFFE_EAUX
        Get
            Return c_SOLAIRES_CHAUFFE_EAUX
        End Get
        Set(value As VELLATRO_SOLAIRES_CHAUFFE_EAUX)
            c_SOLAIRES_CHAUFFE_EAUX = value
        End Set
    End Property

    ''' <summary>
    ''' Monthly climate arrays indexed 1 to 12, replaced with the CLIMAT arrays at the start of each
    ''' m_Conso_perte_auxilaire call.
    ''' </summary>
    Private fT_Tei_mois() As Double
    Private fT_Duree_mois() As Double
    Private fT_Theta_Cw() As Double
    Private fI_Ti As Double
    '''''''''

    Public fI_Q_ECS() As Double
    ''' <summary>
    ''' Monthly heating demand set by the caller; with fI_Q_ECS it fixes the hot-water and heating
    ''' shares returned by PartSystem.
    ''' </summary>
    Public fI_Q_CH() As Double
    ''' <summary>
    ''' Month (1 to 12) that every calculation step reads and writes; Clear sets it to 0, so it must
    ''' be set again before calculating.
    ''' </summary>
    Public fI_mois As Short
    ''' <summary>
    ''' Per-month factor read by the storage-loss step; Clear sets it to Nothing, so it must be
    ''' assigned again before storage losses are computed.
    ''' </summary>
    Public fI_NjOcc() As Double

    '''''''''
    Dim c_name As String
    Public Property name() As String
        Get
            Return c_name
        End Get
        Set(value As String)
            c_name = value
        End Set
    End Property
    ''' <summary>
    ''' System type checked by m_TestSystem: 1 uses water heaters, 2 to 4 use collectors and
    ''' storages, and any value above 2 also computes a heating fraction.
    ''' </summary>
    Dim c_Systeme As Short
    Public Property Systeme() As Short
        Get
            Return c_Systeme
        End Get
        Set(value As Short)
            c_Systeme = value
        End Set
    End Property
    ''' <summary>
    ''' Only read by installations 3 and 4 in the distribution-loss step, where 0 means no loss.
    ''' </summary>
    Dim c_Reseau_solaire As Short
    Public Property Reseau_solaire() As Short
        Get
            Return c_Reseau_solaire
        End Get
        Set(value As Short)
            c_Reseau_solaire = value
        End Set
    End Property
    ''' <summary>
    ''' Installation type; it selects the distribution-loss rate (0 to 4) and decides whether the Ca
    ''' reduction applies to storage losses (0, 3 and 4).
    ''' </summary>
    Dim c_Installation As Short
    Public Property Installation() As Short
        Get
            Return c_Installation
        End Get
        Set(value As Short)
            c_Installation = value
        End Set
    End Property
    ''' <summary>
    ''' Auxiliary power used as-is only when PaxAuto is not 1.
    ''' </summary>
    Dim c_Pax As Double
    Public Property Pax() As Double
        Get
            Return c_Pax
        End Get
        Set(value As Double)
            c_Pax = value
        End Set
    End Property
    ''' <summary>
    ''' When 1, m_Init derives the auxiliary power from the collector or water-heater surface
    ''' instead of Pax.
    ''' </summary>
    Dim c_PaxAuto As Short
    Public Property PaxAuto() As Short
        Get
            Return c_PaxAuto
        End Get
        Set(value As Short)
            c_PaxAuto = value
        End Set
    End Property

    ''' <summary>
    ''' Solar fraction per month: column 1 is hot water, column 2 heating, each clamped to 0..1.
    ''' </summary>
    Public fI_F(,) As Double
    ''' <summary>
    ''' Distribution loss per month, summed over storages; it is added to, so each month must be
    ''' computed once after a reset.
    ''' </summary>
    Public fI_Qdwsa() As Double
    ''' <summary>
    ''' Backup storage loss per month, summed over storages or water heaters times their count.
    ''' </summary>
    Public fI_Qgw_appoint() As Double
    ''' <summary>
    ''' Same sum as fI_Qgw_appoint but with each share weighted by the item's fT_RecGenBS.
    ''' </summary>
    Public fI_Qgw_rec() As Double
    ''' <summary>
    ''' Auxiliary consumption per month; unlike the other outputs it is overwritten, not summed.
    ''' </summary>
    Public fI_Cax() As Double

    ''' <summary>
    ''' Creates the four empty collections, fills the E_TUBE table and sizes the monthly arrays;
    ''' E_TUBE must already be dimensioned, which New does first.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        c_SOLAIRES_CAPTEURS = New VELLATRO_SOLAIRES_CAPTEURS
        c_SOLAIRES_PLANCHERS = New VELLATRO_SOLAIRES_PLANCHERS
        c_SOLAIRES_STOCKAGES = New VELLATRO_SOLAIRES_STOCKAGES
        c_SOLAIRES_CHAUFFE_EAUX = New VELLATRO_SOLAIRES_CHAUFFE_EAUX

        ' Rows are indexed by the smallest floor E value and columns by the smallest D value, both
        ' 1 to 4; for example E = 2 and D = 3 give 1.01.
        E_TUBE(1, 1) = 1.0 : E_TUBE(1, 2) = 1.01 : E_TUBE(1, 3) = 1.03 : E_TUBE(1, 4) = 1.04
        E_TUBE(2, 1) = 0.98 : E_TUBE(2, 2) = 1.0 : E_TUBE(2, 3) = 1.01 : E_TUBE(2, 4) = 1.03
        E_TUBE(3, 1) = 0.96 : E_TUBE(3, 2) = 0.98 : E_TUBE(3, 3) = 1.0 : E_TUBE(3, 4) = 1.01
        E_TUBE(4, 1) = 0.94 : E_TUBE(4, 2) = 0.95 : E_TUBE(4, 3) = 0.97 : E_TUBE(4, 4) = 1.0

        ' Arrays run 0 to 12 so months index them directly; slot 0 is unused.
        ReDim fI_Qdwsa(12)
        ReDim fI_Qgw_appoint(12)
        ReDim fI_Qgw_rec(12)
        ReDim fI_Cax(12)
        ReDim fI_Q_CH(12)
        ReDim fI_Q_ECS(12)

        For I As Short = 1 To 12
            fI_Q_CH(I) = 0 : fI_Q_ECS(I) = 0
            fI_Qdwsa(I) = 0 : fI_Qgw_rec(I) = 0 : fI_Qgw_appoint(I) = 0
        Next

        ReDim fT_Tei_mois(12)

        ReDim fT_Duree_mois(12)
        ReDim fT_Theta_Cw(12)

        ReDim fI_F(12, 2)

        fI_Ti = 20

        ' m_Init adds storage volumes to this total, so it must start at zero.
        fT_Volume_totale_stockage = 0

    End Sub
    ''' <summary>
    ''' The solar tables and E_TUBE are dimensioned before Class_Initialize_Renamed because it
    ''' writes into E_TUBE straight away.
    ''' </summary>
    Sub New()
        ReDim fT_Solaire_D(12)
        ReDim fT_Solaire_V(12)
        ReDim E_TUBE(4, 4)
        Class_Initialize_Renamed()
    End Sub
    ''' <summary>
    ''' Drops the collections and clears the tables when the object is finalized.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()

        c_SOLAIRES_CAPTEURS = Nothing
        c_SOLAIRES_PLANCHERS = Nothing
        c_SOLAIRES_STOCKAGES = Nothing
        c_SOLAIRES_CHAUFFE_EAUX = Nothing

        System.Array.Clear(E_TUBE, 0, E_TUBE.Length)
        fT_Tei_mois = Nothing
        fT_Duree_mois = Nothing
        fT_Theta_Cw = Nothing
        System.Array.Clear(fT_Solaire_V, 0, fT_Solaire_V.Length)
        System.Array.Clear(fT_Solaire_D, 0, fT_Solaire_D.Length)

    End Sub
    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
    End Sub


    ''' <summary>
    ''' Builds a SOLAIRE_SYSTEME node holding the six scalar settings followed by each collector,
    ''' storage, floor and water-heater node in that order. Each new child is written through index
    ''' nodes.Count, so the nodes collection is 1-based and the last added child is at its Count.
    ''' </summary>
    Friend Function ToXml() As CX_node
        Dim Node As New CX_node
        Node.name = "SOLAIRE_SYSTEME"

        Node.nodes.add(New CX_node)
        Node.nodes(Node.nodes.Count).SetValues("name", c_name)

        Node.nodes.add(New CX_node)
        Node.nodes(Node.nodes.Count).SetValues("Systeme", CStr(c_Systeme))

        Node.nodes.add(New CX_node)
        Node.nodes(Node.nodes.Count).SetValues("Installation", CStr(c_Installation))

        Node.nodes.add(New CX_node)
        Node.nodes(Node.nodes.Count).SetValues("Reseau_solaire", CStr(c_Reseau_solaire))

        Node.nodes.add(New CX_node)
        ' CStr follows the current culture and may write a decimal comma, which FromXML turns back
        ' into a point.
        Node.nodes(Node.nodes.Count).SetValues("Pax", CStr(c_Pax))

        Node.nodes.add(New CX_node)
        Node.nodes(Node.nodes.Count).SetValues("PaxAuto", CStr(c_PaxAuto))


        For i As Short = 1 To SOLAIRES_CAPTEURS.Count
            Node.nodes.add(SOLAIRES_CAPTEURS.item(i).ToXml)
        Next

        For i As Short = 1 To SOLAIRES_stockages.Count
            Node.nodes.add(SOLAIRES_stockages.item(i).ToXml)
        Next

        For i As Short = 1 To SOLAIRES_planchers.Count
            Node.nodes.add(SOLAIRES_planchers.item(i).ToXml)
        Next

        For i As Short = 1 To SOLAIRES_CHAUFFE_EAUX.Count
            Node.nodes.add(SOLAIRES_CHAUFFE_EAUX.item(i).ToXml)
        Next

        Return Node

    End Function
    ''' <summary>
    ''' Reads each scalar by field name and hands the child nodes to each collection by tag; Val
    ''' gives 0 for text that does not start with a number.
    ''' </summary>
    Friend Sub FromXML(ByRef node As CX_node)

        c_name = node.Fieldnode("name").value
        c_Systeme = Val(node.Fieldnode("Systeme").value)
        c_Installation = Val(node.Fieldnode("Installation").value)
        c_Reseau_solaire = Val(node.Fieldnode("Reseau_solaire").value)
        ' Val only accepts a point as decimal separator, so a comma written by ToXml would
        ' otherwise cut the value at its integer part, e.g. "1,5" would read as 1.
        c_Pax = Val(Replace(node.Fieldnode("Pax").value, ",", "."))
        c_PaxAuto = Val(node.Fieldnode("PaxAuto").value)

        SOLAIRES_CAPTEURS.FromXML(node.Fieldsnodes("SOLAIRE_CAPTEUR"))

        SOLAIRES_stockages.FromXML(node.Fieldsnodes("SOLAIRE_STOCKAGE"))

        SOLAIRES_planchers.FromXML(node.Fieldsnodes("SOLAIRE_PLANCHER"))

        SOLAIRES_CHAUFFE_EAUX.FromXML(node.Fieldsnodes("SOLAIRE_CHAUFFE_EAU"))


    End Sub

    ''' <summary>
    ''' Runs the monthly calculation for fI_mois. m_Init must have run first, since it sets VX, VY,
    ''' CorrectionSolaire, CW, the solar tables, the total storage volume and fI_Pax. m_Calcul_F
    ''' must come before the three loss steps because they read fI_F(mois, 1). Calling this twice
    ''' for the same month adds the losses twice.
    ''' </summary>
    Public Sub m_Conso_perte_auxilaire()

        fT_Tei_mois = VELLATRO_BIBLIO.CLIMAT.Tei_mois
        fT_Duree_mois = VELLATRO_BIBLIO.CLIMAT.Duree_mois
        fT_Theta_Cw = VELLATRO_BIBLIO.CLIMAT.Theta_Cw

        m_Calcul_F()
        m_Calcul_perte_distrib_ecs()
        m_Calcul_perte_stockage()
        m_Calcul_conso_auxiliaires()

    End Sub

    ''' <summary>
    ''' Returns 1 when the collections do not fit the chosen system type, else 0; as a side effect a
    ''' Systeme of 0 is replaced with 1.
    ''' </summary>
    Private Function m_TestSystem() As Short
        m_TestSystem = 0

        If c_Systeme = 0 Then c_Systeme = 1

        Select Case c_Systeme
            Case 1
                If SOLAIRES_CHAUFFE_EAUX.Count = 0 Then m_TestSystem = 1
            Case 2
                If SOLAIRES_CAPTEURS.Count = 0 Then m_TestSystem = 1
                If SOLAIRES_stockages.Count = 0 Then m_TestSystem = 1
            Case 3
                If SOLAIRES_CAPTEURS.Count = 0 Then m_TestSystem = 1
                ' And binds tighter than Or, so this fails when there is no storage, or when the
                ' single storage does not have usage 2; with two or more storages it passes
                ' whatever their usage.
                If SOLAIRES_stockages.Count = 0 Or SOLAIRES_stockages.Count = 1 And SOLAIRES_stockages.Item(1).c_usage <> 2 Then m_TestSystem = 1
            Case 4
                If SOLAIRES_CAPTEURS.Count = 0 Then m_TestSystem = 1
                If SOLAIRES_stockages.Count = 0 Then m_TestSystem = 1
                If SOLAIRES_planchers.Count = 0 Then m_TestSystem = 1
        End Select

    End Function

    ''' <summary>
    ''' Multiplier applied to the monthly V table in ISC, set by m_Solaire_Capteur_Calcul.
    ''' </summary>
    Private CorrectionSolaire As Double
    ''' <summary>
    ''' Floor correction applied to the heating polynomial, set by m_SOLAIRE_PLANCHER_CALCUL_CW.
    ''' </summary>
    Private CW As Double
    Private fT_Volume_totale_stockage As Double

    ''' <summary>
    ''' Scans the collectors, or the water heaters if there are no collectors. Any item with
    ''' TypeCapteur below 2 cancels the 1/0.94 boost and any item with a nonzero Orientation applies
    ''' 0.8. Example: all items of type 2 or more with one oriented item give 1 / 0.94 * 0.8 ≈
    ''' 0.851; with no items at all the boost stays and the factor is ≈ 1.064.
    ''' </summary>
    Private Sub m_Solaire_Capteur_Calcul()

        Dim Fhzt_encastre As Short
        Dim Fhzt_Non_Optimum As Short

        Fhzt_Non_Optimum = 0
        Fhzt_encastre = 2

        Dim ls As Short

        If SOLAIRES_CAPTEURS.Count > 0 Then
            For ls = 1 To SOLAIRES_CAPTEURS.Count
                With SOLAIRES_CAPTEURS.item(ls)
                    If .TypeCapteur < 2 Then Fhzt_encastre = 1
                    If .Orientation <> 0 Then Fhzt_Non_Optimum = 1
                End With
            Next
        ElseIf SOLAIRES_CHAUFFE_EAUX.Count > 0 Then

            For ls = 1 To SOLAIRES_CHAUFFE_EAUX.Count
                With SOLAIRES_CHAUFFE_EAUX.item(ls)
                    If .TypeCapteur < 2 Then Fhzt_encastre = 1
                    If .Orientation <> 0 Then Fhzt_Non_Optimum = 1
                End With
            Next

        End If


        CorrectionSolaire = 1

        If Fhzt_encastre = 2 Then CorrectionSolaire = CorrectionSolaire / 0.94

        If Fhzt_Non_Optimum <> 0 Then CorrectionSolaire = CorrectionSolaire * 0.8

    End Sub

    ''' <summary>
    ''' Takes the smallest PLANCHER_D and PLANCHER_E over all floors and looks the pair up in
    ''' E_TUBE; a zero in either gives 0.94 and no floors gives 1. Both smallest values must stay
    ''' within 1 to 4, the bounds of E_TUBE.
    ''' </summary>
    Private Sub m_SOLAIRE_PLANCHER_CALCUL_CW()

        Dim iD As Short
        Dim iE As Short

        If SOLAIRES_planchers.Count > 0 Then

            iD = SOLAIRES_planchers.item(1).PLANCHER_D
            iE = SOLAIRES_planchers.item(1).PLANCHER_E
            For s As Short = 1 To SOLAIRES_planchers.Count
                With SOLAIRES_planchers.item(s)
                    If .PLANCHER_D < iD Then iD = .PLANCHER_D
                    If .PLANCHER_E < iE Then iE = .PLANCHER_E
                End With
            Next
            If iD = 0 Or iE = 0 Then
                CW = 0.94
            Else
                CW = E_TUBE(iE, iD)

            End If
        Else
            CW = 1
        End If

    End Sub
    Private E_TUBE(,) As Double

    ''' <summary>
    ''' Coefficients of the fraction polynomial a·Y + b·X + c·Y² + d·X² + e·Y³ + f·X³; the "eau" set
    ''' serves hot water and heating without floors, the "pla" set floor heating.
    ''' </summary>
    Private Const Aeau As Double = 1.029
    Private Const Beau As Double = -0.065
    Private Const Ceau As Double = -0.245
    Private Const Deau As Double = 0.0018
    Private Const Eeau As Double = 0.0215
    Private Const Feau As Double = 0
    Private Const Apla As Double = 0.863
    Private Const Bpla As Double = -0.147
    Private Const Cpla As Double = -0.263
    Private Const Dpla As Double = 0.008
    Private Const Epla As Double = 0.029
    Private Const Fpla As Double = 0.025


    ''' <summary>
    ''' Temperature difference between a mean system temperature and the month's outdoor
    ''' temperature, floored at 0. For hot water the mean comes from Tuw, the cold-water and outdoor
    ''' temperatures; for heating it is 17.2 with floors and 100 without. Example: heating with
    ''' floors and Tei 5 gives 12.2.
    ''' </summary>
    Private Function DeltaTheta(ByRef month_Renamed As Short, Optional ByRef chauffage As Boolean = False) As Double

        Dim Tmoyenne As Double

        If chauffage = False Then
            Tmoyenne = 11.6 + 1.18 * VELLATRO_BIBLIO.CST.Tuw + 3.86 * fT_Theta_Cw(month_Renamed) - 2.32 * fT_Tei_mois(month_Renamed)
        Else
            If SOLAIRES_planchers.Count = 0 Then
                Tmoyenne = 100
            Else
                Tmoyenne = 17.2
            End If
        End If

        DeltaTheta = Tmoyenne - fT_Tei_mois(month_Renamed)
        If DeltaTheta < 0 Then DeltaTheta = 0

    End Function
    ''' <summary>
    ''' Share of the month's total demand taken by hot water, or by heating when chauffage is True;
    ''' for example ECS 300 and CH 700 give 0.3 and 0.7. A zero total gives 0, which also protects
    ''' the divisions in m_Calcul_F.
    ''' </summary>
    Private Function PartSystem(ByRef month_Renamed As Short, Optional ByRef chauffage As Boolean = False) As Double
        If fI_Q_ECS(month_Renamed) + fI_Q_CH(month_Renamed) > 0 Then
            If chauffage = False Then
                PartSystem = fI_Q_ECS(month_Renamed) / (fI_Q_ECS(month_Renamed) + fI_Q_CH(month_Renamed))
            Else
                PartSystem = fI_Q_CH(month_Renamed) / (fI_Q_ECS(month_Renamed) + fI_Q_CH(month_Renamed))
            End If
        Else
            PartSystem = 0
        End If
    End Function

    ''' <summary>
    ''' Storage-size correction raised to a small power. Heating with floors compares collector area
    ''' to floor area with exponent 0.03; heating without floors and hot water compare 75 times the
    ''' area share to a volume with exponent 0.25. System 1 uses the water heaters' surface and Vs.
    ''' Example: area 4, share 1, volume 300 gives (300/300)^0.25 = 1. Max(0.001, …) keeps each
    ''' divisor nonzero.
    ''' </summary>
    Private Function COS(ByRef month_Renamed As Short, Optional ByRef chauffage As Boolean = False) As Double

        If chauffage = True And SOLAIRES_planchers.Count > 0 Then
            COS = ((55 * (SOLAIRES_CAPTEURS.SurfaceTotale * PartSystem(month_Renamed, True))) / Max(0.001, SOLAIRES_planchers.SurfaceTotale)) ^ 0.03
        ElseIf chauffage = True And SOLAIRES_planchers.Count = 0 Then
            COS = ((75 * SOLAIRES_CAPTEURS.SurfaceTotale * PartSystem(month_Renamed, True)) / Max(0.001, VolumeSolaire(2))) ^ 0.25
        End If


        If chauffage = False Then

            If c_Systeme <> 1 Then
                COS = ((75 * SOLAIRES_CAPTEURS.SurfaceTotale * PartSystem(month_Renamed)) / Max(0.001, VolumeSolaire(1))) ^ 0.25
            Else
                COS = (75 * SOLAIRES_CHAUFFE_EAUX.SurfaceTotale / Max(0.001, SOLAIRES_CHAUFFE_EAUX.Vs)) ^ 0.25
            End If

        End If

    End Function

    ''' <summary>
    ''' Corrected monthly solar value; depends on m_Init having filled fT_Solaire_V and
    ''' CorrectionSolaire.
    ''' </summary>
    Private Function ISC(ByRef month_Renamed As Short) As Double
        ISC = fT_Solaire_V(month_Renamed) * CorrectionSolaire
    End Function

    ''' <summary>
    ''' Per-month X and Y inputs of the polynomial, column 1 for hot water and 2 for heating.
    ''' </summary>
    Private Values_X(,) As Double
    Private Values_Y(,) As Double
    ''' <summary>
    ''' Slot 1 holds the hot-water storage volume and slot 2 the heating volume, rebuilt on each
    ''' m_Calcul_F call.
    ''' </summary>
    Private VolumeSolaire() As Double

    ''' <summary>
    ''' Rebuilds the solar volumes, then builds X from VX, DeltaTheta, hours, COS and demand, and Y
    ''' from VY, ISC, hours and demand, for hot water and heating. It then evaluates the polynomial
    ''' and clamps it. Example for hot water with Y = 0.5 and X = 2: 0.5145 − 0.13 − 0.0613 + 0.0072
    ''' + 0.0027 ≈ 0.333.
    ''' </summary>
    Private Sub m_Calcul_F()
        ReDim Values_X(12, 2)
        ReDim Values_Y(12, 2)
        ReDim VolumeSolaire(2)


        If SOLAIRES_stockages.Count > 0 Then
            For i As Short = 1 To SOLAIRES_stockages.Count
                With SOLAIRES_stockages.item(i)

                    If .usage = 2 Then

                        ' A storage with usage 2 is split between both slots by the current
                        ' month's demand shares, so the volumes change from month to month.
                        VolumeSolaire(1) = VolumeSolaire(1) + .fT_VS * PartSystem(fI_mois)
                        VolumeSolaire(2) = VolumeSolaire(2) + .fT_VS * PartSystem(fI_mois, True)

                    Else

                        ' Usage 0 goes to slot 1 (hot water) and usage 1 to slot 2 (heating).
                        VolumeSolaire(.usage + 1) = VolumeSolaire(.usage + 1) + .fT_VS

                    End If
                End With
            Next
        End If
        Dim m As Short
        m = fI_mois


        ' A positive share implies fI_Q_ECS is above 0, so the divisions below cannot be by zero.
        If PartSystem(m) > 0 Then
            Values_X(m, 1) = VX * DeltaTheta(m) * (fT_Duree_mois(m) * 24) * COS(m) / fI_Q_ECS(m) * PartSystem(m)
            Values_Y(m, 1) = VY * ISC(m) * (fT_Duree_mois(m) * 24) / fI_Q_ECS(m) * PartSystem(m)
        Else
            Values_X(m, 1) = 0
            Values_Y(m, 1) = 0
        End If


        ' The heating fraction is only computed for system types 3 and 4; otherwise both heating
        ' inputs are 0.
        If c_Systeme > 2 And PartSystem(m, True) > 0 Then
            Values_X(m, 2) = VX * DeltaTheta(m, True) * (fT_Duree_mois(m) * 24) * COS(m, True) / fI_Q_CH(m) * PartSystem(m, True)
            Values_Y(m, 2) = VY * ISC(m) * (fT_Duree_mois(m) * 24) / fI_Q_CH(m) * PartSystem(m, True)
        Else
            Values_X(m, 2) = 0
            Values_Y(m, 2) = 0
        End If


        fI_F(m, 1) = Aeau * Values_Y(m, 1) + Beau * Values_X(m, 1) + Ceau * (Values_Y(m, 1) ^ 2) _
         + Deau * (Values_X(m, 1) ^ 2) + Eeau * (Values_Y(m, 1) ^ 3) + Feau * (Values_X(m, 1) ^ 3)

        If fI_F(m, 1) > 1 Then fI_F(m, 1) = 1
        If fI_F(m, 1) < 0 Then fI_F(m, 1) = 0


        If SOLAIRES_planchers.Count > 0 Then
            ' With floors the heating polynomial uses the floor coefficients and is scaled by CW.
            fI_F(m, 2) = CW * (Apla * Values_Y(m, 2) + Bpla * Values_X(m, 2) + Cpla * (Values_Y(m, 2) ^ 2) _
            + Dpla * (Values_X(m, 2) ^ 2) + Epla * (Values_Y(m, 2) ^ 3) + Fpla * (Values_X(m, 2) ^ 3))
        Else
            fI_F(m, 2) = Aeau * Values_Y(m, 2) + Beau * Values_X(m, 2) + Ceau * (Values_Y(m, 2) ^ 2) _
            + Deau * (Values_X(m, 2) ^ 2) + Eeau * (Values_Y(m, 2) ^ 3) + Feau * (Values_X(m, 2) ^ 3)

        End If

        If fI_F(m, 2) > 1 Then fI_F(m, 2) = 1
        If fI_F(m, 2) < 0 Then fI_F(m, 2) = 0

        ' With no collector or water-heater surface both fractions are forced to 0, whatever the
        ' polynomial gave.
        If SOLAIRES_CAPTEURS.SurfaceTotale = 0 And SOLAIRES_CHAUFFE_EAUX.SurfaceTotale = 0 Then

            fI_F(m, 1) = 0
            fI_F(m, 2) = 0
        End If

    End Sub


    ''' <summary>
    ''' Distribution losses for storages of usage 0 or 2 that have no integrated backup. Each gets a
    ''' rate times the hot-water fraction and demand, scaled by its share Vn·Nb_identique of the
    ''' total volume from m_Init. Example: installation 2, F 0.5, demand 1000, a storage holding 200
    ''' of 400 gives 0.05·0.5·1000·0.5 = 12.5.
    ''' </summary>
    Private Sub m_Calcul_perte_distrib_ecs()

        Dim mois As Short
        mois = fI_mois

        For m As Short = 1 To SOLAIRES_stockages.Count
            With SOLAIRES_stockages.item(m)
                ' The per-storage value is reset each call, while the monthly total below keeps
                ' adding.
                .fI_Qdwsa = 0

                If .usage = 0 Or .usage = 2 Then

                    If .Appoint_integre = 0 Then
                        Select Case c_Installation
                            Case 0
                                If c_Systeme = 1 Or c_Systeme = 2 Then
                                    ' Lsatot of −1 selects the flat 5 % rate; otherwise the rate
                                    ' is built from the Lsatot and Lsahvc lengths.
                                    If .Lsatot = -1 Then
                                        .fI_Qdwsa = (0.05 * fI_F(mois, 1) * fI_Q_ECS(mois)) * (.Vn * .Nb_identique / fT_Volume_totale_stockage)
                                    Else
                                        .fI_Qdwsa = fI_F(mois, 1) * (0.005 * .Lsatot + 0.08 * .Lsahvc) * fI_Q_ECS(mois) * (.Vn * .Nb_identique / fT_Volume_totale_stockage)
                                    End If
                                Else
                                    .fI_Qdwsa = 0
                                End If
                            Case 1
                                .fI_Qdwsa = 0.02 * fI_F(mois, 1) * fI_Q_ECS(mois) * (.Vn * .Nb_identique / fT_Volume_totale_stockage)
                            Case 2
                                .fI_Qdwsa = 0.05 * fI_F(mois, 1) * fI_Q_ECS(mois) * (.Vn * .Nb_identique / fT_Volume_totale_stockage)
                            Case 3
                                If c_Reseau_solaire = 0 Then
                                    .fI_Qdwsa = 0
                                Else
                                    .fI_Qdwsa = 0.25 * fI_F(mois, 1) * fI_Q_ECS(mois) * (.Vn * .Nb_identique / fT_Volume_totale_stockage)
                                End If
                            Case 4
                                If c_Reseau_solaire = 0 Then
                                    .fI_Qdwsa = 0
                                Else
                                    .fI_Qdwsa = 0.4 * fI_F(mois, 1) * fI_Q_ECS(mois) * (.Vn * .Nb_identique / fT_Volume_totale_stockage)
                                End If
                        End Select
                    Else
                        .fI_Qdwsa = 0
                    End If
                    fI_Qdwsa(mois) = fI_Qdwsa(mois) + .fI_Qdwsa
                End If
            End With
        Next


    End Sub

    ''' <summary>
    ''' Reduction on backup storage losses. For installations 0, 3 and 4 it is 1 below a fraction of
    ''' 0.75 and 4·(1 − F) above it, so F 0.9 gives 0.4 and F 1 gives 0.
    ''' </summary>
    Private fI_Ca As Double

    ''' <summary>
    ''' Backup storage losses: storages of usage 0 or 2 for system types above 1, water heaters for
    ''' system type 1. Each item's share is its volume times fT_Cr, 45 and fI_NjOcc, with fT_Faux
    ''' and Ca applied depending on installation and backup type.
    ''' </summary>
    Private Sub m_Calcul_perte_stockage()

        Dim mois As Short
        mois = fI_mois

        Dim m As Short
        If c_Systeme > 1 Then


            For m = 1 To SOLAIRES_stockages.Count
                With SOLAIRES_stockages.item(m)
                    If .usage = 0 Or .usage = 2 Then

                        Select Case c_Installation
                            Case 0, 3, 4
                                If fI_F(mois, 1) < 0.75 Then
                                    fI_Ca = 1
                                Else
                                    fI_Ca = 4 * (1 - fI_F(mois, 1))
                                End If
                            Case Else
                                fI_Ca = 1
                        End Select

                        ' Reset per storage so a branch that sets nothing leaves a zero share.
                        .fI_Qgw_part_appoint = 0

                        Select Case c_Installation


                            Case 0
                                If .Appoint_integre = 0 Then ' dans le cas ou le stockage n'est pas un appoint 
                                    .fI_Qgw_part_appoint = 0
                                ElseIf .Appoint_integre = 1 Then
                                    ' Appoint_integre 1 also applies fT_Faux; 2 leaves it out.
                                    .fI_Qgw_part_appoint = .Vn * .fT_Faux * .fT_Cr * 45 * fI_NjOcc(mois) * fI_Ca
                                ElseIf .Appoint_integre = 2 Then
                                    .fI_Qgw_part_appoint = .Vn * .fT_Cr * 45 * fI_NjOcc(mois) * fI_Ca
                                End If

                            Case 1, 2 'monobloc et collectif locale

                                If .Appoint_integre = 0 Then ' dans le cas ou le stockage n'est pas un appoint 
                                    .fI_Qgw_part_appoint = 0
                                ElseIf .Appoint_integre = 1 Then
                                ElseIf .Appoint_integre = 2 Then
                                    .fI_Qgw_part_appoint = .Vn * .fT_Cr * 45 * fI_NjOcc(mois)
                                End If
                                ' For installations 1 and 2 any nonzero Appoint_integre ends with
                                ' the share without Faux or Ca, replacing whatever the branch
                                ' above set.
                                If .Appoint_integre <> 0 Then .fI_Qgw_part_appoint = .Vn * .fT_Cr * 45 * fI_NjOcc(mois)

                            Case 3, 4 'collectif par réseau
                                If .Appoint_integre = 0 Then ' dans le cas ou le stockage n'est pas un appoint 
                                    .fI_Qgw_part_appoint = 0
                                ElseIf .Appoint_integre = 1 Then
                                ' For installations 3 and 4 Appoint_integre 1 keeps the zero share
                                ' from the reset.
                                ElseIf .Appoint_integre = 2 Then
                                    .fI_Qgw_part_appoint = .Vn * .fT_Cr * 45 * fI_NjOcc(mois) * fI_Ca
                                End If

                        End Select

                        ' Both totals count every identical unit; the recovered total also weights
                        ' each share by fT_RecGenBS.
                        fI_Qgw_rec(mois) = fI_Qgw_rec(mois) + .fI_Qgw_part_appoint * .Nb_identique * .fT_RecGenBS
                        fI_Qgw_appoint(mois) = fI_Qgw_appoint(mois) + .fI_Qgw_part_appoint * .Nb_identique

                    End If


                End With
            Next

        ElseIf c_Systeme = 1 Then

            For m = 1 To SOLAIRES_CHAUFFE_EAUX.Count
                With SOLAIRES_CHAUFFE_EAUX.item(m)

                    Select Case c_Installation
                        Case 0, 3, 4
                            If fI_F(mois, 1) < 0.75 Then
                                fI_Ca = 1
                            Else
                                fI_Ca = 4 * (1 - fI_F(mois, 1))
                            End If
                        Case Else
                            fI_Ca = 1
                    End Select


                    ' For water heaters Faux always applies and no Nb_identique multiplier is
                    ' used.
                    .fI_Qgw_part_appoint = .Vn * .Faux * .fT_Cr * 45 * fI_NjOcc(mois) * fI_Ca

                    fI_Qgw_rec(mois) = fI_Qgw_rec(mois) + .fI_Qgw_part_appoint * .fT_RecGenBS
                    fI_Qgw_appoint(mois) = fI_Qgw_appoint(mois) + .fI_Qgw_part_appoint

                End With
            Next
        End If

    End Sub

    ''' <summary>
    ''' Auxiliary consumption is fI_Pax times a running value: the month's D table value times the
    ''' demand-to-capture ratio, capped at 1. Example: D 200, demand 500, ISC 150, area 4, 720 hours
    ''' give 200 · 500 / 172800 ≈ 0.58. When neither collectors nor (for system 1) water heaters
    ''' exist, the running value stays 0.
    ''' </summary>
    Private Sub m_Calcul_conso_auxiliaires()

        Dim mois As Short
        mois = fI_mois

        Dim L_Rd As Double

        If SOLAIRES_CAPTEURS.Count > 0 Then
            If SOLAIRES_CAPTEURS.SurfaceTotale > 0 Then
                ' With collectors the demand is hot water plus heating; the water-heater branch
                ' below uses hot water only.
                L_Rd = fT_Solaire_D(mois) * Min(1, (fI_Q_CH(mois) + fI_Q_ECS(mois)) / (ISC(mois) * SOLAIRES_CAPTEURS.SurfaceTotale * 0.4 * fT_Duree_mois(mois) * 24))
            Else
                L_Rd = 0
            End If
        ElseIf c_Systeme = 1 And SOLAIRES_CHAUFFE_EAUX.Count > 0 Then
            If SOLAIRES_CHAUFFE_EAUX.SurfaceTotale > 0 Then
                L_Rd = fT_Solaire_D(mois) * Min(1, fI_Q_ECS(mois) / (ISC(mois) * SOLAIRES_CHAUFFE_EAUX.SurfaceTotale * 0.4 * fT_Duree_mois(mois) * 24))
            Else
                L_Rd = 0
            End If
        End If

        fI_Cax(mois) = fI_Pax * (L_Rd)

    End Sub

    ''' <summary>
    ''' Auxiliary power chosen in m_Init from Pax or from the surface.
    ''' </summary>
    Private fI_Pax As Double

    ''' <summary>
    ''' Prepares the system before the monthly calls. An incoherent layout only records an error
    ''' text and does not stop the method. It loads the zone's D and V tables, computes the sun
    ''' correction and CW, and initializes each collector or water heater while summing their X and
    ''' Y values. It then adds up the volume of storages without integrated backup and sets fI_Pax.
    ''' The volume total is added to, not reset, so a repeat call needs Clear first.
    ''' </summary>
    Friend Sub m_Init()
        Dim zi As Short
        Dim i As Short


        If m_TestSystem() = 1 Then VELLATRO_BIBLIO.CST.MsgERR = "20- Erreur - SOLAIRE Systeme monté pas cohérent"

        ' UCase makes the zone match case-insensitive.
        Select Case UCase(VELLATRO_BIBLIO.CLIMAT.Zone_climatique)
            Case "H1A"
                fT_Solaire_D(1) = 57 : fT_Solaire_D(2) = 81 : fT_Solaire_D(3) = 202 : fT_Solaire_D(4) = 150
                fT_Solaire_D(5) = 181 : fT_Solaire_D(6) = 208 : fT_Solaire_D(7) = 246 : fT_Solaire_D(8) = 205
                fT_Solaire_D(9) = 156 : fT_Solaire_D(10) = 103 : fT_Solaire_D(11) = 59 : fT_Solaire_D(12) = 47

                fT_Solaire_V(1) = 52 : fT_Solaire_V(2) = 84 : fT_Solaire_V(3) = 119 : fT_Solaire_V(4) = 153
                fT_Solaire_V(5) = 183 : fT_Solaire_V(6) = 187 : fT_Solaire_V(7) = 184 : fT_Solaire_V(8) = 187
                fT_Solaire_V(9) = 157 : fT_Solaire_V(10) = 104 : fT_Solaire_V(11) = 61 : fT_Solaire_V(12) = 41

            Case "H1B"
                fT_Solaire_D(1) = 54 : fT_Solaire_D(2) = 71 : fT_Solaire_D(3) = 112 : fT_Solaire_D(4) = 187
                fT_Solaire_D(5) = 198 : fT_Solaire_D(6) = 214 : fT_Solaire_D(7) = 252 : fT_Solaire_D(8) = 202
                fT_Solaire_D(9) = 160 : fT_Solaire_D(10) = 89 : fT_Solaire_D(11) = 79 : fT_Solaire_D(12) = 56

                fT_Solaire_V(1) = 46 : fT_Solaire_V(2) = 80 : fT_Solaire_V(3) = 117 : fT_Solaire_V(4) = 156
                fT_Solaire_V(5) = 183 : fT_Solaire_V(6) = 193 : fT_Solaire_V(7) = 199 : fT_Solaire_V(8) = 189
                fT_Solaire_V(9) = 148 : fT_Solaire_V(10) = 98 : fT_Solaire_V(11) = 58 : fT_Solaire_V(12) = 40

            Case "H1C"
                fT_Solaire_D(1) = 68 : fT_Solaire_D(2) = 91 : fT_Solaire_D(3) = 165 : fT_Solaire_D(4) = 145
                fT_Solaire_D(5) = 167 : fT_Solaire_D(6) = 213 : fT_Solaire_D(7) = 277 : fT_Solaire_D(8) = 261
                fT_Solaire_D(9) = 186 : fT_Solaire_D(10) = 122 : fT_Solaire_D(11) = 69 : fT_Solaire_D(12) = 57

                fT_Solaire_V(1) = 65 : fT_Solaire_V(2) = 98 : fT_Solaire_V(3) = 146 : fT_Solaire_V(4) = 174
                fT_Solaire_V(5) = 190 : fT_Solaire_V(6) = 207 : fT_Solaire_V(7) = 221 : fT_Solaire_V(8) = 212
                fT_Solaire_V(9) = 178 : fT_Solaire_V(10) = 117 : fT_Solaire_V(11) = 74 : fT_Solaire_V(12) = 59

            Case "H2A"
                fT_Solaire_D(1) = 89 : fT_Solaire_D(2) = 76 : fT_Solaire_D(3) = 205 : fT_Solaire_D(4) = 162
                fT_Solaire_D(5) = 188 : fT_Solaire_D(6) = 248 : fT_Solaire_D(7) = 231 : fT_Solaire_D(8) = 217
                fT_Solaire_D(9) = 146 : fT_Solaire_D(10) = 111 : fT_Solaire_D(11) = 84 : fT_Solaire_D(12) = 81

                fT_Solaire_V(1) = 59 : fT_Solaire_V(2) = 85 : fT_Solaire_V(3) = 119 : fT_Solaire_V(4) = 153
                fT_Solaire_V(5) = 184 : fT_Solaire_V(6) = 193 : fT_Solaire_V(7) = 190 : fT_Solaire_V(8) = 185
                fT_Solaire_V(9) = 159 : fT_Solaire_V(10) = 110 : fT_Solaire_V(11) = 75 : fT_Solaire_V(12) = 52

            Case "H2B"
                fT_Solaire_D(1) = 78 : fT_Solaire_D(2) = 118 : fT_Solaire_D(3) = 188 : fT_Solaire_D(4) = 205
                fT_Solaire_D(5) = 244 : fT_Solaire_D(6) = 290 : fT_Solaire_D(7) = 340 : fT_Solaire_D(8) = 251
                fT_Solaire_D(9) = 234 : fT_Solaire_D(10) = 145 : fT_Solaire_D(11) = 119 : fT_Solaire_D(12) = 119

                fT_Solaire_V(1) = 70 : fT_Solaire_V(2) = 105 : fT_Solaire_V(3) = 154 : fT_Solaire_V(4) = 187
                fT_Solaire_V(5) = 210 : fT_Solaire_V(6) = 214 : fT_Solaire_V(7) = 203 : fT_Solaire_V(8) = 207
                fT_Solaire_V(9) = 208 : fT_Solaire_V(10) = 124 : fT_Solaire_V(11) = 77 : fT_Solaire_V(12) = 64

            Case "H2C"
                fT_Solaire_D(1) = 107 : fT_Solaire_D(2) = 124 : fT_Solaire_D(3) = 169 : fT_Solaire_D(4) = 183
                fT_Solaire_D(5) = 191 : fT_Solaire_D(6) = 255 : fT_Solaire_D(7) = 291 : fT_Solaire_D(8) = 295
                fT_Solaire_D(9) = 179 : fT_Solaire_D(10) = 113 : fT_Solaire_D(11) = 119 : fT_Solaire_D(12) = 80
                fT_Solaire_V(1) = 84 : fT_Solaire_V(2) = 121 : fT_Solaire_V(3) = 159 : fT_Solaire_V(4) = 183
                fT_Solaire_V(5) = 198 : fT_Solaire_V(6) = 206 : fT_Solaire_V(7) = 218 : fT_Solaire_V(8) = 210
                fT_Solaire_V(9) = 183 : fT_Solaire_V(10) = 123 : fT_Solaire_V(11) = 85 : fT_Solaire_V(12) = 69

            Case "H2D"
                fT_Solaire_D(1) = 142 : fT_Solaire_D(2) = 195 : fT_Solaire_D(3) = 262 : fT_Solaire_D(4) = 242
                fT_Solaire_D(5) = 236 : fT_Solaire_D(6) = 315 : fT_Solaire_D(7) = 376 : fT_Solaire_D(8) = 326
                fT_Solaire_D(9) = 248 : fT_Solaire_D(10) = 197 : fT_Solaire_D(11) = 160 : fT_Solaire_D(12) = 156

                fT_Solaire_V(1) = 110 : fT_Solaire_V(2) = 149 : fT_Solaire_V(3) = 181 : fT_Solaire_V(4) = 207
                fT_Solaire_V(5) = 227 : fT_Solaire_V(6) = 246 : fT_Solaire_V(7) = 259 : fT_Solaire_V(8) = 256
                fT_Solaire_V(9) = 219 : fT_Solaire_V(10) = 156 : fT_Solaire_V(11) = 115 : fT_Solaire_V(12) = 99

            Case "H3"
                fT_Solaire_D(1) = 138 : fT_Solaire_D(2) = 104 : fT_Solaire_D(3) = 212 : fT_Solaire_D(4) = 235
                fT_Solaire_D(5) = 288 : fT_Solaire_D(6) = 282 : fT_Solaire_D(7) = 334 : fT_Solaire_D(8) = 285
                fT_Solaire_D(9) = 245 : fT_Solaire_D(10) = 201 : fT_Solaire_D(11) = 203 : fT_Solaire_D(12) = 154

                fT_Solaire_V(1) = 124 : fT_Solaire_V(2) = 136 : fT_Solaire_V(3) = 180 : fT_Solaire_V(4) = 199
                fT_Solaire_V(5) = 215 : fT_Solaire_V(6) = 233 : fT_Solaire_V(7) = 244 : fT_Solaire_V(8) = 245
                fT_Solaire_V(9) = 216 : fT_Solaire_V(10) = 161 : fT_Solaire_V(11) = 122 : fT_Solaire_V(12) = 116

            ' An unknown zone uses the same values as H3.
            Case Else
                fT_Solaire_D(1) = 138 : fT_Solaire_D(2) = 104 : fT_Solaire_D(3) = 212 : fT_Solaire_D(4) = 235
                fT_Solaire_D(5) = 288 : fT_Solaire_D(6) = 282 : fT_Solaire_D(7) = 334 : fT_Solaire_D(8) = 285
                fT_Solaire_D(9) = 245 : fT_Solaire_D(10) = 201 : fT_Solaire_D(11) = 203 : fT_Solaire_D(12) = 154

                fT_Solaire_V(1) = 124 : fT_Solaire_V(2) = 136 : fT_Solaire_V(3) = 180 : fT_Solaire_V(4) = 199
                fT_Solaire_V(5) = 215 : fT_Solaire_V(6) = 233 : fT_Solaire_V(7) = 244 : fT_Solaire_V(8) = 245
                fT_Solaire_V(9) = 216 : fT_Solaire_V(10) = 161 : fT_Solaire_V(11) = 122 : fT_Solaire_V(12) = 116
        End Select

        ' Reset before summing so a repeat call does not add the previous totals again.
        VX = 0
        VY = 0

        Call m_Solaire_Capteur_Calcul()
        Call m_SOLAIRE_PLANCHER_CALCUL_CW()

        ' System types above 1 sum collectors; type 1 sums water heaters.
        If c_Systeme > 1 Then
            For zi = 1 To SOLAIRES_CAPTEURS.Count
                SOLAIRES_CAPTEURS.item(zi).m_Init()
                VX = VX + SOLAIRES_CAPTEURS.item(zi).fT_SystemValueX
                VY = VY + SOLAIRES_CAPTEURS.item(zi).fT_SystemValueY
            Next
        Else
            For zi = 1 To SOLAIRES_CHAUFFE_EAUX.Count
                SOLAIRES_CHAUFFE_EAUX.item(zi).m_Init()
                VX = VX + SOLAIRES_CHAUFFE_EAUX.item(zi).fT_SystemValueX
                VY = VY + SOLAIRES_CHAUFFE_EAUX.item(zi).fT_SystemValueY
            Next
        End If


        If SOLAIRES_stockages.Count > 0 Then
            For i = 1 To SOLAIRES_stockages.Count
                With SOLAIRES_stockages.item(i)
                    ' Only storages without integrated backup count toward the total, which is the
                    ' divisor in the distribution-loss step.
                    If SOLAIRES_stockages.item(i).Appoint_integre = 0 Then fT_Volume_totale_stockage = fT_Volume_totale_stockage + (SOLAIRES_stockages.item(i).Vn * SOLAIRES_stockages.item(i).Nb_identique)
                    .m_Init()
                End With
            Next
        End If


        ' Auto mode gives 50 + 5 per unit of surface, e.g. 4 gives 70; if neither branch applies,
        ' fI_Pax keeps its previous value.
        If c_PaxAuto = 1 Then
            If SOLAIRES_CAPTEURS.Count > 0 Then
                fI_Pax = 50 + 5 * SOLAIRES_CAPTEURS.SurfaceTotale
            ElseIf c_Systeme = 1 And SOLAIRES_CHAUFFE_EAUX.Count > 0 Then
                fI_Pax = 50 + 5 * SOLAIRES_CHAUFFE_EAUX.SurfaceTotale
            End If
        Else
            fI_Pax = c_Pax

        End If
        ' No collecting surface means no auxiliary power, whatever mode was chosen.
        If SOLAIRES_CAPTEURS.SurfaceTotale = 0 And SOLAIRES_CHAUFFE_EAUX.SurfaceTotale = 0 Then fI_Pax = 0
    End Sub

    Private VX As Double
    Private VY As Double
    Private ft_free As Short


    ''' <summary>
    ''' Monthly zone tables indexed 1 to 12: V feeds ISC, D feeds the auxiliary running value.
    ''' </summary>
    Dim fT_Solaire_D() As Short
    Dim fT_Solaire_V() As Short

    ''' <summary>
    ''' Resets all monthly arrays, the working scalars and the zone tables, and clears each
    ''' collector, storage and water heater. The collections, name and settings stay, so m_Init and
    ''' the monthly inputs must be set again before calculating.
    ''' </summary>
    Friend Sub Clear()
        ReDim fI_Qdwsa(12)
        ReDim fI_Qgw_appoint(12)
        ReDim fI_Qgw_rec(12)
        ReDim fI_Cax(12)
        ReDim fI_Q_CH(12)
        ReDim fI_Q_ECS(12)
        ReDim fT_Tei_mois(12)
        ReDim fT_Duree_mois(12)
        ReDim fT_Theta_Cw(12)
        fI_Ti = 20.0#
        fI_mois = 0
        fI_NjOcc = Nothing
        CorrectionSolaire = 0.0#
        CW = 0.0#
        ReDim fI_F(12, 2)
        fT_Volume_totale_stockage = 0.0#
        fI_Ca = 0.0#
        fI_Pax = 0.0#
        VX = 0.0#
        VY = 0.0#
        ft_free = 0
        For I As Short = 1 To 12
            fT_Solaire_D(I) = 0
            fT_Solaire_V(I) = 0
        Next
        For I As Short = 1 To c_SOLAIRES_CAPTEURS.Count
            c_SOLAIRES_CAPTEURS(I).Clear()
        Next
        For I As Short = 1 To c_SOLAIRES_STOCKAGES.Count
            c_SOLAIRES_STOCKAGES(I).Clear()
        Next
        For I As Short = 1 To c_SOLAIRES_CHAUFFE_EAUX.Count
            c_SOLAIRES_CHAUFFE_EAUX(I).Clear()
        Next

    End Sub

End Class
