' Models one photovoltaic panel. It holds the panel's efficiency, performance factor, area,
' optional peak power, orientation and tilt, and computes an output figure, fi_Epv. Callers must
' run m_Init first so that fi_P0 holds the peak power. They then run mEpv, which asks m_Search_PV
' for the zone's HHOR value and for a tilt and orientation factor based on
' VELLATRO_BIBLIO.CLIMAT.Zone_Solaire, and multiplies them out. ToXml and FromXML move the input
' fields to and from a PHOTOVOLTAIQUE CX_node, while Clear resets the computed fields.
Imports System.Windows.Forms
Imports System.Math
Public Class VELLATRO_PV
    Private c_name As String                     ' Nom  du pv
    Private c_RS As Double                      ' Rendement Stc, -
    Private c_RP As Double                      ' Permanent perfomance factor Ks:0.6 (0.8 systeme amarres) ,
    Private c_S As Double                       ' Superficie module , m²
    Private c_P0 As Double                      ' Pour information indique Watt pic
    ''' <summary>
    ''' Stored as Int16 but exposed as Double through Orientation. m_Search_PV uses it minus one as
    ''' a column index, so it must be 1 to 5.
    ''' </summary>
    Private c_Orientation As Int16               ' Orientation du panneau Pv, poue theta=90
    Private c_inclinaison As Int16                ' Inclinaison du panenn 90 pour une paroi verticale
    Public fT_cle_bat As Int16
    ''' <summary>
    ''' Peak power used by mEpv. Only m_Init sets it, from P0 or derived from RS and S, and Clear
    ''' zeroes it.
    ''' </summary>
    Private fi_P0 As Double
    'Modif 2011/04/20
    Private fi_Epv As Double
    Public Property name() As String
        Get
            Return c_name
        End Get
        Set(ByVal value As String)
            c_name = value
        End Set
    End Property

    Public Property RS() As Double
        Get
            Return c_RS
        End Get
        Set(ByVal value As Double)
            c_RS = value
        End Set
    End Property

    Public Property RP() As Double
        Get
            Return c_RP
        End Get
        Set(ByVal value As Double)
            c_RP = value
        End Set
    End Property

    Public Property S() As Double
        Get
            Return c_S
        End Get
        Set(ByVal value As Double)
            c_S = value
        End Set
    End Property

    Public Property P0() As Double
        Get
            Return c_P0
        End Get
        Set(ByVal value As Double)
            c_P0 = value
        End Set
    End Property
    'Modif 2011/04/20
    Public Property I_Epv() As Double
        Get
            Return fi_Epv
        End Get
        Set(ByVal value As Double)
            fi_Epv = value
        End Set
    End Property

    Public Property Orientation() As Double
        Get
            Return c_Orientation
        End Get
        Set(ByVal value As Double)
            ' CShort rounds to the nearest value with ties to even, so 2.5 is stored as 2 and
            ' fractional orientations are lost.
            c_Orientation = CShort(value)
        End Set
    End Property

    Public Property inclinaison() As Int16
        Get
            Return c_inclinaison
        End Get
        Set(ByVal value As Int16)
            c_inclinaison = value
        End Set
    End Property
    Private Sub Class_Initialize_Renamed()

        fi_Epv = 0
    End Sub
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub


    ''' <summary>
    ''' Each Add appends, so Nodes.Item(Nodes.Count) in this 1-based collection is the child just
    ''' added. Str writes numbers with a dot separator and a leading space for non-negative values.
    ''' fi_P0, fi_Epv and fT_cle_bat are not written.
    ''' </summary>
    Friend Function ToXml() As CX_node

        Dim noeud As New CX_node

        noeud.name = "PHOTOVOLTAIQUE"

        noeud.Nodes.Add(New CX_node)
        noeud.Nodes.Item(noeud.Nodes.Count).SetValues("Name", c_name)
        noeud.Nodes.Add(New CX_node)
        noeud.Nodes.Item(noeud.Nodes.Count).SetValues("Rs", Str(c_RS))
        noeud.Nodes.Add(New CX_node)
        noeud.Nodes.Item(noeud.Nodes.Count).SetValues("Rp", Str(c_RP))
        noeud.Nodes.Add(New CX_node)
        noeud.Nodes.Item(noeud.Nodes.Count).SetValues("S", Str(c_S))
        noeud.Nodes.Add(New CX_node)
        noeud.Nodes.Item(noeud.Nodes.Count).SetValues("P0", Str(c_P0))

        noeud.Nodes.Add(New CX_node)
        noeud.Nodes.Item(noeud.Nodes.Count).SetValues("orientation", Str(c_Orientation))

        noeud.Nodes.Add(New CX_node)
        noeud.Nodes.Item(noeud.Nodes.Count).SetValues("inclinaison", Str(c_inclinaison))

        Return noeud

    End Function

    Friend Sub FromXML(ByRef node As CX_node)

        c_name = node.Fieldnode("Name").value
        ' Commas become dots because Val only accepts a dot as the decimal separator, so "0,15"
        ' gives 0.15 rather than 0. Orientation and tilt skip this step and are rounded by CShort.
        ' Computed fields are left unchanged, so m_Init and mEpv must run again.
        c_RS = Val(Replace(node.Fieldnode("Rs").value, ",", "."))
        c_RP = Val(Replace(node.Fieldnode("Rp").value, ",", "."))
        c_S = Val(Replace(node.Fieldnode("S").value, ",", "."))
        c_P0 = Val(Replace(node.Fieldnode("P0").value, ",", "."))
        c_Orientation = CShort(Val(node.Fieldnode("orientation").value))
        c_inclinaison = CShort(Val(node.Fieldnode("inclinaison").value))

    End Sub

    Friend Sub m_Init()
        ' A non-zero P0 wins; otherwise the peak power is RS/1000 times S, so RS 150 and S 10 give
        ' 1.5. This must run before mEpv, since fi_P0 is set nowhere else.
        If c_P0 = 0 Then
            fi_P0 = (c_RS / 1000) * c_S
        Else
            fi_P0 = c_P0
        End If

    End Sub
    'Modif 2011/04/20
    ''' <summary>
    ''' Nouveau(2011/04/20)
    ''' </summary>
    Friend Sub mEpv()
        Dim FT As Double
        Dim HHOR As Double

        ' Both locals start at 0. If the climate zone matches no case, m_Search_PV leaves them
        ' untouched and fi_Epv ends up 0.
        m_Search_PV(HHOR, FT)
        Dim FT_HHOR As Double

        FT_HHOR = FT * HHOR
        ' Example: zone PV1, tilt 45 and orientation 3 give FT 1.13 and HHOR 1500, so FT_HHOR is
        ' 1695. With fi_P0 1.5 and RP 0.8 the result is 1695 × 1.5 × 0.8 × 1000 = 2,034,000.
        fi_Epv = FT_HHOR * fi_P0 * c_RP * 1000

    End Sub
    ''' <summary>
    ''' Returns through its ByRef arguments the zone's HHOR value and a factor FT taken from a 5×5
    ''' table F, with the row chosen by tilt and the column by orientation. Horr(0) is unused, so
    ''' zone PVn maps to Horr(n).
    ''' </summary>
    Private Sub m_Search_PV(ByRef HHOR As Double, ByRef FT As Double)

        Dim F(4, 4) As Double
        Dim Horr(5) As Double
        'Modif 2011/04/20
        '-------------------------------------------
        Horr(1) = 1500    'H PV1
        Horr(2) = 1350    'H PV2
        Horr(3) = 1250    'H PV3
        Horr(4) = 1150    'H PV4
        Horr(5) = 1050    'H PV5

        Dim iii As Int16
        iii = 0


        ' Tilt picks the row: 30, 45, 60 and 90 give rows 1 to 4. Any other value keeps row 0,
        ' whose factors are 1 in every zone.
        If c_inclinaison = 30 Then iii = 1
        If c_inclinaison = 45 Then iii = 2
        If c_inclinaison = 60 Then iii = 3
        If c_inclinaison = 90 Then iii = 4


        ' Only the codes PV1 to PV5 are handled. Each case fills the whole table before indexing
        ' it with c_Orientation - 1, so an orientation outside 1 to 5 raises
        ' IndexOutOfRangeException. In every zone the values are symmetric around column 2.
        Select Case VELLATRO_BIBLIO.CLIMAT.Zone_Solaire
            Case "PV1"
                HHOR = Horr(1) 'Modif 2011/04/20
                F(0, 0) = 1 : F(1, 0) = 0.93
                F(0, 1) = 1 : F(1, 1) = 1.09
                F(0, 2) = 1 : F(1, 2) = 1.15
                F(0, 3) = 1 : F(1, 3) = 1.09
                F(0, 4) = 1 : F(1, 4) = 0.93
                '
                F(2, 0) = 0.87 : F(3, 0) = 0.79
                F(2, 1) = 1.06 : F(3, 1) = 0.99
                F(2, 2) = 1.13 : F(3, 2) = 1.06
                F(2, 3) = 1.06 : F(3, 3) = 0.99
                F(2, 4) = 0.87 : F(3, 4) = 0.79
                '
                F(4, 0) = 0.59
                F(4, 1) = 0.74
                F(4, 2) = 0.77
                F(4, 3) = 0.74
                F(4, 4) = 0.59
                FT = F(iii, c_Orientation - 1)
            Case "PV2"
                F(0, 0) = 1 : F(0, 1) = 1 : F(0, 2) = 1 : F(0, 3) = 1 : F(0, 4) = 1
                F(1, 0) = 0.93 : F(1, 1) = 1.06 : F(1, 2) = 1.1 : F(1, 3) = 1.06 : F(1, 4) = 0.93
                F(2, 0) = 0.87 : F(2, 1) = 1.02 : F(2, 2) = 1.08 : F(2, 3) = 1.02 : F(2, 4) = 0.87
                F(3, 0) = 0.79 : F(3, 1) = 0.95 : F(3, 2) = 1 : F(3, 3) = 0.95 : F(3, 4) = 0.79
                F(4, 0) = 0.6 : F(4, 1) = 0.7 : F(4, 2) = 0.71 : F(4, 3) = 0.7 : F(4, 4) = 0.6
                FT = F(iii, c_Orientation - 1)
                HHOR = Horr(2) 'Modif 2011/04/20
            Case "PV3"
                F(0, 0) = 1 : F(0, 1) = 1 : F(0, 2) = 1 : F(0, 3) = 1 : F(0, 4) = 1
                F(1, 0) = 0.93 : F(1, 1) = 1.07 : F(1, 2) = 1.13 : F(1, 3) = 1.07 : F(1, 4) = 0.93
                F(2, 0) = 0.87 : F(2, 1) = 1.05 : F(2, 2) = 1.11 : F(2, 3) = 1.05 : F(2, 4) = 0.87
                F(3, 0) = 0.79 : F(3, 1) = 0.98 : F(3, 2) = 1.04 : F(3, 3) = 0.98 : F(3, 4) = 0.79
                F(4, 0) = 0.6 : F(4, 1) = 0.73 : F(4, 2) = 0.76 : F(4, 3) = 0.73 : F(4, 4) = 0.6
                FT = F(iii, c_Orientation - 1)
                HHOR = Horr(3) 'Modif 2011/04/20
            Case "PV4"
                F(0, 0) = 1 : F(0, 1) = 1 : F(0, 2) = 1 : F(0, 3) = 1 : F(0, 4) = 1
                F(1, 0) = 0.93 : F(1, 1) = 1.06 : F(1, 2) = 1.11 : F(1, 3) = 1.06 : F(1, 4) = 0.93
                F(2, 0) = 0.87 : F(2, 1) = 1.03 : F(2, 2) = 1.09 : F(2, 3) = 1.03 : F(2, 4) = 0.87
                F(3, 0) = 0.79 : F(3, 1) = 0.96 : F(3, 2) = 1.02 : F(3, 3) = 0.96 : F(3, 4) = 0.79
                F(4, 0) = 0.6 : F(4, 1) = 0.72 : F(4, 2) = 0.74 : F(4, 3) = 0.72 : F(4, 4) = 0.6
                FT = F(iii, c_Orientation - 1)
                HHOR = Horr(4) 'Modif 2011/04/20
            Case "PV5"
                F(0, 0) = 1 : F(0, 1) = 1 : F(0, 2) = 1 : F(0, 3) = 1 : F(0, 4) = 1
                F(1, 0) = 0.94 : F(1, 1) = 1.06 : F(1, 2) = 1.11 : F(1, 3) = 1.06 : F(1, 4) = 0.94
                F(2, 0) = 0.88 : F(2, 1) = 1.03 : F(2, 2) = 1.08 : F(2, 3) = 1.03 : F(2, 4) = 0.88
                F(3, 0) = 0.8 : F(3, 1) = 0.96 : F(3, 2) = 1.01 : F(3, 3) = 0.96 : F(3, 4) = 0.8
                F(4, 0) = 0.61 : F(4, 1) = 0.72 : F(4, 2) = 0.74 : F(4, 3) = 0.72 : F(4, 4) = 0.61
                FT = F(iii, c_Orientation - 1)
                HHOR = Horr(5) 'Modif 2011/04/20
        End Select
    End Sub

    ''' <summary>
    ''' Resets only the computed fields and fT_cle_bat; the input fields written by ToXml stay as
    ''' they are.
    ''' </summary>
    Friend Sub Clear()

        Me.fT_cle_bat = 0
        Me.fi_P0 = 0
        Me.fi_Epv = 0
    End Sub
End Class
