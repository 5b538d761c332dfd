''' <summary>
''' Holds an ordered, 1-based list of VELLATRO_CTA entries in a Collection and converts it to and
''' from CX_node trees. Item and Remove resolve an index the same way: numbers go straight through
''' CShort, and anything else goes through GetByName. A position outside 1..Count makes Item return
''' Nothing and makes Remove do nothing. ToXml emits one child node per entry in list order. FromXML
''' appends one new entry per given node and has each entry read its own node.
''' </summary>
Public Class VELLATRO_CTAS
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
    Default Public ReadOnly Property Item(ByVal index As Object) As VELLATRO_CTA
        Get
            Dim i As Short
            ' A numeric string such as "2" is taken as a position, so an entry whose name is all
            ' digits cannot be reached by name.
            If IsNumeric(index) Then
                i = CShort(index)
            Else
                ' GetByName returns 0 when nothing matches, which falls into the Nothing branch
                ' below.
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
        ' Scans from position 1 and stops at the first case-insensitive match, so with duplicate
        ' names the earliest one wins; on an empty list the loop never runs and 0 is returned.
        Do While j = 0 And i < List.Count
            i = i + 1
            If LCase$(Item(i).name) = LCase$(index) Then j = i
        Loop
        GetByName = j
    End Function
    Public Sub Add(ByRef MyCTA As VELLATRO_CTA)
        List.Add(MyCTA)
    End Sub

    Public Sub Remove(ByVal index As Object)
        Dim i As Short
        If IsNumeric(index) Then
            i = CShort(index)
        Else
            i = GetByName(CStr(index))
        End If
        If (i > 0 And i <= List.Count) Then
            ' Collection removal shifts every later entry down one place, so positions remembered
            ' elsewhere beyond i no longer point at the same entries.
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
    ''' Me(List.Count) is the entry just added. Nodes is 1-based, hence Nodes(i + 1).
    ''' </summary>
    Friend Sub FromXML(Nodes As Collection)
        Dim i As Short
        ' Nothing is cleared first, so loading into a filled list keeps the old entries ahead of
        ' the new ones.
        For i = 0 To Nodes.Count - 1
            List.Add(New VELLATRO_CTA)
            Me(List.Count).FromXML(Nodes(i + 1))
        Next
    End Sub

End Class
