''' <summary>
''' Holds one linear element: its length, Psi and b factor, an orientation code and two S_op values,
''' and converts them to and from a LINEAIRE CX_node. m_Init puts the S_op pair into the horizontal
''' fields when ori is 5 and into the vertical fields otherwise, so it must run after ori and the
''' S_op values are set. m_Lpsi and m_Lpsi_Ref give Psi times Longueur, with and without b.
''' </summary>
Public Class VELLATRO_LINEAIRE
    Public Type_Lineaire_ref As Short
    Public name As String
    Public Longueur As Double
    Public Psi As Double
    Public b As Double
    Dim c_ori As Short
    Public fT_S_oph_c As Double
    Public fT_S_oph_e As Double
    Public fT_S_opv_c As Double
    Public fT_S_opv_e As Double
    Public c_S_op_c As Double
    Public c_S_op_e As Double


    Public Property ori As Short
        Get
            ori = c_ori
        End Get
        Set(
            value As Short)
            c_ori = value
        End Set
    End Property

    Public Property S_op_c As Double
        Get
            S_op_c = c_S_op_c
        End Get
        Set(
            value As Double)
            c_S_op_c = value
        End Set
    End Property

    Public Property S_op_e As Double
        Get
            S_op_e = c_S_op_e
        End Get
        Set(
            value As Double)
            c_S_op_e = value
        End Set
    End Property


    ''' <summary>
    ''' Commas are turned into dots because Val only reads a dot as the decimal point; "0,45" would
    ''' otherwise read as 0. S_op_c and S_op_e are read back from the values ToXml writes.
    ''' </summary>
    Friend Sub FromXML(ByRef node As CX_node)
        With Me
            .name = node.Fieldnode("Name").value
            .Longueur = Val(Replace(node.Fieldnode("Longueur").value, ",", "."))
            .Psi = Val(Replace(node.Fieldnode("Psi").value, ",", "."))
            .Type_Lineaire_ref = Val(Replace(node.Fieldnode("Type_Lineaire_ref").value, ",", "."))
            .b = Val(Replace(node.Fieldnode("b").value, ",", "."))
            ' ori is an integer code written with Str, so it is read without the comma
            ' replacement.
            .c_ori = Val(node.Fieldnode("ori").value)
        End With
        c_S_op_c = Val(Replace(node.Fieldnode("S_op_c").value, ",", "."))
        c_S_op_e = Val(Replace(node.Fieldnode("S_op_e").value, ",", "."))

    End Sub

    Friend Function ToXml() As CX_node
        ToXml = New CX_node
        With ToXml
            .name = "LINEAIRE"
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Name", name)
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Longueur", CStr(Longueur))
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Psi", CStr(Psi))
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Type_Lineaire_ref", CStr(Type_Lineaire_ref))
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("b", CStr(b))
            .Nodes.Add(New CX_node)
            ' Longueur, Psi and b are written with CStr, which follows the current culture and may
            ' write a comma. ori and the S_op values are written with Str, which always writes a
            ' dot and puts a leading space before non-negative numbers; Val skips that space when
            ' reading them back.
            .Nodes(.Nodes.Count).SetValues("ori", Str(c_ori))
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("S_op_c", Str(c_S_op_c))
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("S_op_e", Str(c_S_op_e))

        End With

    End Function


    Public Function m_Init() As Object
        m_Init = Nothing
        fT_S_oph_c = 0
        fT_S_oph_e = 0
        fT_S_opv_c = 0
        fT_S_opv_e = 0

        ' All four outputs are zeroed first, so the pair not chosen stays 0; for example, ori 5
        ' with S_op_c 0.3 gives fT_S_oph_c 0.3 and fT_S_opv_c 0.
        If c_ori = 5 Then
            fT_S_oph_c = c_S_op_c
            fT_S_oph_e = c_S_op_e
        Else
            fT_S_opv_c = c_S_op_c
            fT_S_opv_e = c_S_op_e
        End If
    End Function

    ''' <summary>
    ''' Example: Psi 0.5, Longueur 4 and b 1 give 2, the same as m_Lpsi_Ref, until b is changed from
    ''' the 1.0 set in the constructor.
    ''' </summary>
    Public Function m_Lpsi() As Double
        m_Lpsi = Psi * Longueur * b
    End Function
    Public Function m_Lpsi_Ref() As Double
        m_Lpsi_Ref = Psi * Longueur
    End Function


    Private Sub Class_Initialize_Renamed()
        b = 1.0#
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub
End Class
