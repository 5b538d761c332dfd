''' <summary>
''' Holds an ordered, 1-based list of VELLATRO_ECLAIRAGE entries, with lookup and removal by
''' position or by case-insensitive name. Positions outside 1..Count make Item return Nothing and
''' make Remove do nothing. ToXml emits one child per entry in order. FromXML appends one entry per
''' given node.
''' </summary>
Public Class VELLATRO_ECLAIRAGES
    Private List As Collection
     Public ReadOnly Property Count As Short
        Get
            Return List.Count
        End Get
    End Property
    Public Sub New()
        Call Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Initialize_Renamed()
        List = New Collection
    End Sub

    Protected Overrides Sub Finalize()
        Call Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub

    Private Sub Class_Terminate_Renamed()
        List = Nothing
    End Sub

    Default Public ReadOnly Property Item(index As Object) As VELLATRO_ECLAIRAGE
        Get
            Dim i As Short
            If IsNumeric(index) Then
                i = CShort(index)
            Else
                i = GetByName(CStr(index))
            End If
            If (i > 0 And i <= List.Count) Then
                Item = List(i)
            Else
                Item = Nothing
            End If
        End Get
    End Property
    Private Function GetByName(ByVal index As String) As Short
        Dim i = 0S
        Dim j = 0S
        ' The Do…Loop Until body always runs at least once. Without this return, an empty list
        ' would reach Item(1), get Nothing, and fail on .name.
        If List.Count = 0 Then Return 0S
        Do
            i = i + 1
            If LCase$(Item(i).name) = LCase$(index) Then j = i
        Loop Until j > 0 Or i = List.Count
        GetByName = j
    End Function
    Public Sub Add(ByRef MyECLAIRAGE As VELLATRO_ECLAIRAGE)
        List.Add(MyECLAIRAGE)
    End Sub

    Public Sub Remove(ByVal index As Object)
        Dim i As Short
        If IsNumeric(index) Then
            i = CShort(index)
        Else
            i = GetByName(CStr(index))
        End If
        If (i > 0 And i <= List.Count) Then
            ' Later entries shift down one place after this removal.
            List.Remove(i)
        End If
    End Sub
    Friend Function ToXml() As CX_node
        Dim i As Short
        Dim Node As New CX_node
        For i = 1 To List.Count
            Node.Nodes.Add(List(i).ToXml)
        Next
        Return Node
    End Function

    ''' <summary>
    ''' Me(List.Count) is the entry just added. Nodes is read 1-based.
    ''' </summary>
    Friend Sub FromXML(Nodes As Collection)
        Dim i As Short
        ' Existing entries are kept, and the loaded ones are added after them in node order.
        For i = 0 To Nodes.Count - 1
            List.Add(New VELLATRO_ECLAIRAGE)
            Me(List.Count).FromXML(Nodes(i + 1))
        Next
    End Sub

End Class
