''' <summary>
''' Describes one opaque wall: its name, area, U and b values, orientation code and two S_op
''' quantities, plus result fields filled by later calculation. FromXML and ToXml move the stored
''' inputs to and from a CX_node tree with one child per field. m_Init sends S_op_c and S_op_e to a
''' horizontal or a vertical pair according to the orientation. m_AU multiplies area, U, b and the
''' two ratio fields, which start at 1, so an untouched wall gives plain Surface*U*b.
''' </summary>
Public Class VELLATRO_Paroi_opaque

    Const HD As Int16 = 1
    Const HS As Int16 = 2
    Const HU As Int16 = 3

    Public name As String
    Public Type_paroi_ref As Int16
    Public Surface As Double
    Public U As Double
    Public b As Double
    Private c_ori As Int16
    Private c_S_op_c, c_S_op_e As Double

    ' Results
    Public fT_Ratio_op_hor, fT_Ratio_op_ver As Double
    Public fT_S_oph_c, fT_S_oph_e, fT_S_opv_c, fT_S_opv_e As Double

    Property ori() As Int16
        Get
            Return c_ori
        End Get
        Set(ByVal Value As Int16)
            c_ori = Value
        End Set
    End Property
    Property S_op_c() As Double
        Get
            Return c_S_op_c
        End Get
        Set(ByVal Value As Double)
            c_S_op_c = Value
        End Set
    End Property
    Property S_op_e() As Double
        Get
            Return c_S_op_e
        End Get
        Set(ByVal Value As Double)
            c_S_op_e = Value
        End Set
    End Property
    Friend Sub FromXML(ByRef node As VELLATRO.CX_node)
        name = node.Fieldnode("Name").value
        ' Commas become periods because Val reads only a period as the decimal separator and stops
        ' at the first other character, so "1,5" would give 1 instead of 1.5. Text with no leading
        ' number gives 0.
        Type_paroi_ref = Val(Replace(node.Fieldnode("Type_paroi_ref").value, ",", "."))
        Surface = Val(Replace(node.Fieldnode("Surface").value, ",", "."))
        b = Val(Replace(node.Fieldnode("b").value, ",", "."))
        U = Val(Replace(node.Fieldnode("U").value, ",", "."))
        c_ori = Val(node.Fieldnode("ori").value)
        c_S_op_c = Val(Replace(node.Fieldnode("S_op_c").value, ",", "."))
        c_S_op_e = Val(Replace(node.Fieldnode("S_op_e").value, ",", "."))
    End Sub

    Friend Function ToXml() As VELLATRO.CX_node
        Dim node As New CX_node
        node.name = "PAROI_OPAQUE"

        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Name", name)
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Type_paroi_ref", CStr(Type_paroi_ref))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Surface", CStr(Surface))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("U", CStr(U))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("b", CStr(b))
        node.Nodes.Add(New CX_node)
        ' Str always writes a period and puts a leading space before non-negative values, and Val
        ' skips that space when reading.
        node.Nodes(node.Nodes.Count).SetValues("ori", Str(c_ori))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("S_op_c", Str(c_S_op_c))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("S_op_e", Str(c_S_op_e))
        Return node
    End Function
    Sub m_Init()
        fT_S_oph_c = 0 : fT_S_oph_e = 0 : fT_S_opv_c = 0 : fT_S_opv_e = 0
        ' Only code 5 counts as horizontal; every other value, including 0, lands in the vertical
        ' fields.
        If c_ori = 5 Then  ' Horizontal
            fT_S_oph_c = c_S_op_c
            fT_S_oph_e = c_S_op_e
        Else
            fT_S_opv_c = c_S_op_c
            fT_S_opv_e = c_S_op_e
        End If
    End Sub
    Friend Function m_AU() As Double
        ' Example: Surface 10, U 0.5, b 1 and both ratios at their default of 1 give 5.
        m_AU = Surface * U * b * fT_Ratio_op_ver * fT_Ratio_op_hor
    End Function

    Private Sub Class_Initialize_Renamed()
        fT_Ratio_op_ver = 1 : fT_Ratio_op_hor = 1
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
End Class
