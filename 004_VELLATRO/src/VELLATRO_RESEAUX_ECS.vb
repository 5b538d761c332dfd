' Holds an ordered collection of VELLATRO_RESEAU_ECS networks with lookup by 1-based position or
' by name, removal, and conversion to and from a CX_node tree. Its logic matches VELLATRO_PVS;
' only the item type differs.
Imports System.Collections.Generic
Imports System.Windows.Forms
Public Class VELLATRO_RESEAUX_ECS
    ' Hypothèse : avec STATION_TS 'Class réseau E.C.S Contenant les différents  'Networks 
    Private List As Collection

    Public ReadOnly Property Count() As Int16
        Get
            Return CShort(List.Count)
        End Get
    End Property

    ''' <summary>
    ''' A numeric index, even given as a string, is a position; anything else goes through
    ''' GetByName. Positions below 1 or above Count, and names not found, give Nothing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Object) As VELLATRO_RESEAU_ECS

        Get

            Dim index16 As Int16
            If IsNumeric(index) Then
                index16 = CShort(index)
            Else
                index16 = GetByName(CStr(index))
            End If

            If index16 > 0 And index16 <= List.Count Then
                Return CType(List.Item(index16), VELLATRO_RESEAU_ECS)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Private Sub Class_Initialize_Renamed()
        List = New Collection
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        List = Nothing
    End Sub

    ''' <summary>
    ''' Compares names in lower case and stops at the first hit, so with duplicate names the
    ''' earliest network wins. Returns 0 for an empty list or no match.
    ''' </summary>
    Private Function GetByName(ByVal index As String) As Int16

        Dim i As Int16 = 0
        Dim index16 As Int16 = 0
        If List.Count = 0 Then Return 0
        Do
            i = i + 1S
            If LCase$(Me.Item(i).name) = LCase$(index) Then index16 = i
        Loop Until index16 > 0 Or i = List.Count

        GetByName = index16

    End Function

    Public Sub Add(ByRef MyECS As VELLATRO_RESEAU_ECS)
        List.Add(MyECS)
    End Sub

    ''' <summary>
    ''' Indexes that resolve to 0 or beyond Count are ignored silently. After a removal, later
    ''' networks shift down one position.
    ''' </summary>
    Public Sub Remove(ByVal index As Object)

        Dim index16 As Int16
        If IsNumeric(index) Then
            index16 = CShort(index)
        Else
            index16 = GetByName(CStr(index))
        End If

        If index16 > 0 And index16 <= List.Count Then
            List.Remove(index16)
        End If

    End Sub

    ''' <summary>
    ''' Returns an unnamed container node whose children are each network's own ToXml output, in
    ''' list order.
    ''' </summary>
    Friend Function ToXml() As CX_node

        Dim noeud As New CX_node

        For i As Int16 = 1 To CShort(List.Count)
            noeud.Nodes.Add(List.Item(i).ToXml)
        Next

        Return noeud

    End Function

    Friend Sub FromXML(ByVal Nodes As Collection)

        ' Existing networks are kept. Each child node, read with the Collection's 1-based index,
        ' becomes a new network appended after them.
        For i As Int16 = 0 To CShort(Nodes.Count - 1)
            ' New networks go at the end, so Item(List.Count) is the network just added.
            List.Add(New VELLATRO_RESEAU_ECS)
            Item(List.Count).FromXML(CType(Nodes.Item(i + 1), CX_node))
        Next

    End Sub


End Class
