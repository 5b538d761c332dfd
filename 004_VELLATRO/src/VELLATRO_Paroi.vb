''' <summary>
''' Models a wall for a solar-gain calculation: stored inputs (area, orientation code, two sets of
''' Sw and Tl values, mask angles) become working fT_ and fI_ values, then mask factors and flux
''' results. The calls depend on order. m_Init_Paroi maps ori to an azimuth and an inclination in
''' degrees, fills the working Sw, Tl and SP fields, and ends by calling m_conversion_radian.
''' m_MASQUES_baie_Degre_mp_ml and m_Calcule_Flux_solaire_paroi then read those radian values. The
''' caller must set the public fields fI_plin and fI_Isr before the flux step, and fT_Ityp selects
''' the flux branch.
''' </summary>
Public Class VELLATRO_PAROI

    Private c_name As String
    Private c_Aparoi As Double

    Dim c_ori As Short
    Private c_Sw_1 As Double
    Private c_Tl_1 As Double
    Private c_Sw_2 As Double
    Private c_Tl_2 As Double
    Private c_Anglemph As Double
    Private c_Angleml As Double
    Private c_IBR As Short
    Private c_Ori_masque_oph As Short
    Dim c_U As Double


    ''' <summary>
    ''' Working values: m_Init_Paroi fills them and the mask and flux methods read them; ToXml
    ''' writes these, not the stored Sw and Tl properties.
    ''' </summary>
    Public fT_Ityp As Short
    Public fT_Inc As Double
    Public fT_Up_1 As Double
    Public fT_Up_2 As Double
    Public fT_Sw_1 As Double
    Public fT_SPSW_1 As Double
    Public fT_SPVL_1 As Double
    Public fT_Tl_1 As Double
    Public fT_Sw_2 As Double
    Public fT_SPSW_2 As Double
    Public fT_SPVL_2 As Double
    Public fT_Tl_2 As Double
    ''' <summary>
    ''' Radian copies of the azimuth, the inclination and the two mask angles; only
    ''' m_conversion_radian sets them.
    ''' </summary>
    Private fT_Rad_ALF As Double
    Private fT_Rad_BET As Double
    Private fT_Anglemph As Double
    Private fT_Angleml As Double


    Public fI_ori_Degre As Short
    Public fI_plin As Double
    Public fI_DRP As Double
    Public fI_DFP As Double
    Public fI_RRP As Double
    Public fI_FFDir As Double
    Public fI_FFDiff As Double
    Public fI_Isr As Double
    Public fI_Fsl As Double
    Public fI_Fsh As Double
    Public fI_Fsd As Double
    Public fI_Fsvl As Double




    Public Property name As String
        Get
            name = c_name
        End Get
        Set(
            value As String)
            c_name = value
        End Set
    End Property

    Public Property Aparoi As Double
        Get
            Aparoi = c_Aparoi
        End Get
        Set(
            value As Double)
            c_Aparoi = value
        End Set
    End Property

    Public Property U As Double
        Get
            U = c_U
        End Get
        Set(
            value As Double)
            c_U = value
        End Set
    End Property

    Public Property ori As Short
        Get
            ori = c_ori

        End Get
        Set(
            value As Short)
            c_ori = value
        End Set
    End Property

    Public Property Ori_masque_oph As Short
        Get
            Ori_masque_oph = c_Ori_masque_oph
        End Get
        Set(
            value As Short)
            c_Ori_masque_oph = value
        End Set
    End Property



    Public Property IBR As Short
        Get
            IBR = c_IBR
        End Get
        Set(
            value As Short)
            c_IBR = value
        End Set
    End Property

    Public Property Sw_1 As Double
        Get
            Sw_1 = c_Sw_1
        End Get
        Set(
            value As Double)
            c_Sw_1 = value
        End Set
    End Property

    Public Property Tl_1 As Double
        Get
            Tl_1 = c_Tl_1
        End Get
        Set(
            value As Double)
            c_Tl_1 = value
        End Set
    End Property

    Public Property Sw_2 As Double
        Get
            Sw_2 = c_Sw_2
        End Get
        Set(
            value As Double)
            c_Sw_2 = value
        End Set
    End Property

    Public Property Tl_2 As Double
        Get
            Tl_2 = c_Tl_2
        End Get
        Set(
            value As Double)
            c_Tl_2 = value
        End Set
    End Property

    Public Property Anglemph As Double
        Get
            Anglemph = c_Anglemph
        End Get
        Set(
            value As Double)
            c_Anglemph = value
        End Set
    End Property

    Public Property Angleml As Double
        Get
            Angleml = c_Angleml
        End Get
        Set(
            value As Double)
            c_Angleml = value
        End Set
    End Property


    ''' <summary>
    ''' With these defaults (fT_Ityp 1, fI_Isr and fT_Up_1 both 0), a flux run before the caller
    ''' sets its inputs leaves every result at 0.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        fT_Ityp = 1
        fI_plin = 0
        fT_Inc = 0
        fT_Up_1 = 0
        fT_SPSW_1 = 0
        fT_SPVL_1 = 0
        fT_Up_2 = 0
        fT_SPSW_2 = 0
        fT_SPVL_2 = 0
        fI_DRP = 0
        fI_DFP = 0
        fI_RRP = 0
        fI_FFDir = 0
        fI_FFDiff = 0
        fI_Isr = 0
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Writes the working fT_ values under names such as U1paroi and Sw_1, so the Sw_1 written is
    ''' the value m_Init_Paroi last copied (which it does only for types 3 and 4), not the Sw_1
    ''' property. U has no entry. Numbers are written with Str, which always uses a dot as the
    ''' decimal point.
    ''' </summary>
    Friend Function ToXml() As CX_node
        ToXml = New CX_node
        With ToXml
            .name = "PAROI"
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Name", c_name)
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Aparoi", Str(c_Aparoi))
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("U1paroi", Str(fT_Up_1))
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("U2paroi", Str(fT_Up_2))
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("ori", Str(c_ori))
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Sw_1", Str(fT_Sw_1))
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("SPSW_1", Str(fT_SPSW_1))
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("SPVL_1", Str(fT_SPVL_1))
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Tl_1", Str(fT_Tl_1))
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Sw_2", Str(fT_Sw_2))
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("SPSW_2", Str(fT_SPSW_2))
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("SPVL_2", Str(fT_SPVL_2))
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Tl_2", Str(fT_Tl_2))
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Anglemph", Str(c_Anglemph))
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Angleml", Str(c_Angleml))
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("IBR", Str(c_IBR))
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Ori_masque_oph", Str(c_Ori_masque_oph))

        End With
    End Function

    ''' <summary>
    ''' Example: fI_ori_Degre 90 gives Pi/2, and fT_Inc 0 gives 0.
    ''' </summary>
    Public Sub m_conversion_radian()
        fT_Rad_ALF = fI_ori_Degre * VELLATRO_BIBLIO.CST.Pi / 180.0#
        fT_Rad_BET = (fT_Inc) * VELLATRO_BIBLIO.CST.Pi / 180
        fT_Anglemph = c_Anglemph * VELLATRO_BIBLIO.CST.Pi / 180
        fT_Angleml = c_Angleml * VELLATRO_BIBLIO.CST.Pi / 180
    End Sub

    ''' <summary>
    ''' Codes 1 to 4 are vertical walls (inclination 90) at azimuth 180, 0, 90 and 270 degrees. Code
    ''' 5 is horizontal (inclination 0) and takes its azimuth from Ori_masque_oph with the same
    ''' mapping. Any other ori code, or an Ori_masque_oph outside 1 to 4, leaves the previous
    ''' azimuth or inclination in place.
    ''' </summary>
    Public Sub m_Init_Paroi()

        ' phase d'initialisation ------------------------------------
        If c_ori = 1 Then
            fI_ori_Degre = 180
            fT_Inc = 90
        End If
        If c_ori = 2 Then
            fI_ori_Degre = 0
            fT_Inc = 90
        End If
        If c_ori = 3 Then
            fI_ori_Degre = 90
            fT_Inc = 90
        End If
        If c_ori = 4 Then
            fI_ori_Degre = 270
            fT_Inc = 90
        End If
        If c_ori = 5 Then
            Select Case c_Ori_masque_oph
                Case 1
                    fI_ori_Degre = 180
                Case 2
                    fI_ori_Degre = 0
                Case 3
                    fI_ori_Degre = 90
                Case 4
                    fI_ori_Degre = 270
            End Select
            fT_Inc = 0
        End If


        ' Only types 3 and 4 copy the stored Sw and Tl into the working fields, setting SPSW to 0
        ' and SPVL to half of Sw; Sw_1 0.6 gives SPVL_1 0.3. Other types zero the SP fields and
        ' keep whatever working Sw and Tl they already held.
        If fT_Ityp = 3 Or fT_Ityp = 4 Then
            fT_Tl_1 = c_Tl_1 ' appeler dans la proc boucle
            fT_Sw_1 = c_Sw_1
            fT_SPSW_1 = 0
            fT_SPVL_1 = c_Sw_1 * 0.5
            fT_Tl_2 = c_Tl_2
            fT_Sw_2 = c_Sw_2
            fT_SPSW_2 = 0
            fT_SPVL_2 = c_Sw_2 * 0.5
        Else
            fT_SPSW_1 = 0
            fT_SPVL_1 = 0
            fT_SPSW_2 = 0
            fT_SPVL_2 = 0
        End If
        ' Must come last so that the radians reflect the azimuth and inclination chosen above.
        m_conversion_radian()

    End Sub


    ''' <summary>
    ''' Needs m_Init_Paroi to have run first. Tmp1_w and Tmp1_h start at 0, so a wall that is not
    ''' horizontal and whose cos(Psi - ALF) is not above 0.00001 gets fI_FFDir 0.
    ''' </summary>
    Public Sub m_MASQUES_baie_Degre_mp_ml()
        Dim Pi As Double, Psi As Double, gam As Double, Ll As Double, BBb As Double, Dd As Double, Cd As Double
        Dim Max_Ltop As Double, Max_Ltg As Double
        Dim h As Double, w As Double, Tmp1_w As Double, Tmp1_h As Double

        ' methode Degre
        fI_FFDir = 0
        fI_FFDiff = 0

        Pi = VELLATRO_BIBLIO.CST.Pi
        Psi = VELLATRO_BIBLIO.CLIMAT.Psi
        gam = VELLATRO_BIBLIO.CLIMAT.gam
        Ll = 0 ' profondeur du rebord ! (=0 ici)
        h = 2 ' hauteur du rebord
        ' With h 2 and Ll 0 this equals tan(Anglemph); Anglemph 45 gives Dd 1.
        Dd = Math.Tan(fT_Anglemph) * (h / 2 + Ll)

        ' calcul FF mph
        If Math.Cos(VELLATRO_BIBLIO.CLIMAT.Psi - fT_Rad_ALF) > 0.00001 Then

            ' Only an inclination exactly equal to Pi/2 uses this rebord shading. Dd 1, tan(gam) 1
            ' and a cosine of 1 give Cd 1 and Tmp1_w = 1 - 1/2 = 0.5, clamped to the range 0..1.
            If fT_Rad_BET = Pi / 2 Then
                Cd = VELLATRO_BIBLIO.Max(0, (Dd * Math.Tan(gam)) / Math.Cos(Psi - fT_Rad_ALF))
                Tmp1_w = VELLATRO_BIBLIO.Min(VELLATRO_BIBLIO.Max(0, 1 - (Cd - Ll) / h), 1)
            Else
                Tmp1_w = 1
            End If
            Tmp1_h = 1
            w = 1
            Max_Ltg = Math.Tan(fT_Angleml) * w
            Max_Ltop = w * Math.Tan(gam) / Math.Cos(Psi - fT_Rad_ALF)
            ' Direct flux is cut to 0 when w times tan(gam) / cos(Psi - ALF) is below w times
            ' tan(Angleml).
            If Max_Ltop < Max_Ltg Then Tmp1_h = 0

        End If

        ' cas particulier VT 
        If fT_Rad_BET = 0 Then
            ' A horizontal wall discards the result above: both factors restart at 1, and only the
            ' Angleml test can set Tmp1_h to 0.
            Tmp1_w = 1
            Tmp1_h = 1
            If Math.Cos(Psi - fT_Rad_ALF) > 0.00001 Then

                w = 1
                Max_Ltg = Math.Tan(fT_Angleml) * w
                Max_Ltop = w * Math.Tan(gam) / Math.Cos(Psi - fT_Rad_ALF)

                If Max_Ltop < Max_Ltg Then Tmp1_h = 0

            End If
        End If

        fI_FFDir = Tmp1_w * Tmp1_h

        ' calcul FF mlg , F diffus et angle equiv  

        If Dd <> 0 Then
            ' The atan result is converted from radians to degrees and divided by 90; Dd 1 gives
            ' 45 degrees and fI_FFDiff 0.5. When Dd is 0, fI_FFDiff is 1. A negative Dd is raised
            ' to 0.0001, which pushes the angle close to 90 degrees.
            Cd = (h / 2 + Ll) / VELLATRO_BIBLIO.Max(0.0001, Dd)
            BBb = VELLATRO_BIBLIO.Atan(Cd)
            fI_FFDiff = BBb * 180 / Pi / 90
        Else
            BBb = fT_Rad_BET
            fI_FFDiff = 1
        End If

    End Sub

    ''' <summary>
    ''' Needs m_Init_Paroi, fI_Isr and fI_plin set first. Types 3 and 4 blend the two value sets as
    ''' (1 - fI_plin) times set 1 plus fI_plin times set 2, and they feed fI_Fsl, fI_Fsvl and
    ''' fI_Fsd. Type 2 feeds fI_Fsl and type 1 feeds fI_Fsh, both from set 1 only. Any other type
    ''' leaves all four results at 0.
    ''' </summary>
    Public Sub m_Calcule_Flux_solaire_paroi()
        Dim wTmp As Double, wTmp3 As Double, Fsn1 As Double, Fsn2 As Double, tA As Double, tB As Double
        Dim FD As Double, Fsvl As Double

        fI_Fsl = 0
        fI_Fsh = 0
        fI_Fsd = 0
        fI_Fsvl = 0

        wTmp = 0
        wTmp3 = 0
        FD = 0
        Fsn1 = 0
        Fsn2 = 0
        tA = 0
        tB = 0

        Select Case fT_Ityp
            Case 3, 4
                ' Example with fI_plin 0, Sw_1 0.6, SPVL_1 0.3, fI_Isr 100 and Aparoi 2: the net
                ' Sw is 0.3, so tB and Fsvl are both 60.
                wTmp = fT_Sw_1 - fT_SPSW_1 - fT_SPVL_1
                tB = fT_Sw_2 - fT_SPSW_2 - fT_SPVL_2
                tB = fI_Isr * c_Aparoi * ((1 - fI_plin) * wTmp + fI_plin * tB)
                ' The cosine of the inclination is 1 for a horizontal wall and about 0 for a
                ' vertical one, so this Qer term counts mainly for horizontal walls.
                Fsn1 = VELLATRO_BIBLIO.CLIMAT.Qer * Math.Cos(fT_Rad_BET) * c_Aparoi * ((1 - fI_plin) * fT_Up_1 + fI_plin * fT_Up_2) / VELLATRO_BIBLIO.CST.he
                wTmp3 = fI_Isr * c_Aparoi * ((1 - fI_plin) * fT_SPVL_1 + fI_plin * fT_SPVL_2)
                Fsvl = wTmp3
                wTmp3 = fI_Isr * c_Aparoi * ((1 - fI_plin) * fT_SPSW_1 + fI_plin * fT_SPSW_2)
                FD = wTmp3
            Case 2
                tB = fI_Isr * c_Aparoi * fT_Sw_1
                Fsn1 = VELLATRO_BIBLIO.CLIMAT.Qer * Math.Cos(fT_Rad_BET) * c_Aparoi * fT_Up_1 / VELLATRO_BIBLIO.CST.he
            Case 1
                tA = fI_Isr * c_Aparoi * fT_Sw_1
                Fsn2 = VELLATRO_BIBLIO.CLIMAT.Qer * Math.Cos(fT_Rad_BET) * c_Aparoi * fT_Up_1 / VELLATRO_BIBLIO.CST.he
        End Select

        fI_Fsl = tB + Fsn1
        fI_Fsh = tA + Fsn2
        ' FD is 0 after m_Init_Paroi, which sets both SPSW fields to 0; it becomes nonzero only if
        ' those public fields are changed before this call.
        fI_Fsd = (1 - VELLATRO_BIBLIO.CST.Flf) * FD
        fI_Fsvl = Fsvl
    End Sub

End Class
