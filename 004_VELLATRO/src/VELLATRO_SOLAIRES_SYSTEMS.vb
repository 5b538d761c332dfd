''' <summary>
''' Keeps an ordered, 1-based list of solar system objects, addressed by position or by name.
''' Lookups never raise for a bad key, and XML goes to and from the elements one node each.
''' </summary>
Public Class VELLATRO_SOLAIRES_SYSTEMS

    Private List As Collection

    Public ReadOnly Property Count() As Short
        Get
            Return List.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index) As VELLATRO_SOLAIRE_SYSTEM
        Get
            Dim index_c As Short

            ' Digit-only text is treated as a position, never as a name.
            If IsNumeric(index) Then
                index_c = CType(index, Short)
            Else
                index_c = GetByName(CStr(index))
            End If

            ' Any key outside 1..Count, or a name that was not found, gives Nothing.
            If index_c > 0 And index_c <= List.Count Then
                Return CType(List.Item(index_c), VELLATRO_SOLAIRE_SYSTEM) 'en rang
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
    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub
    Private Function GetByName(ByVal index As String) As Short
        Dim i As Short
        Dim tmem As Short

        i = 0
        tmem = 0
        ' Returns 0 at once when the list is empty, and Item then turns that 0 into Nothing.
        If List.Count = 0 Then Return 0
        Do
            i = i + 1
            ' The match ignores case and stops at the first hit.
            If LCase(Me.Item(i).name) = LCase(index) Then tmem = i
        Loop Until tmem > 0 Or i = List.Count
        GetByName = tmem
    End Function

    Public Sub Add(ByRef MyCAPTEUR_SOLAIRE As VELLATRO_SOLAIRE_SYSTEM)
        List.Add(MyCAPTEUR_SOLAIRE)
    End Sub

    Public Sub Remove(ByVal index)
        Dim index_c As Short

        If IsNumeric(index) Then
            index_c = CType(index, Short)
        Else
            index_c = GetByName(CStr(index))
        End If

        ' An unknown key does nothing; a valid one shifts the later entries down one position.
        If index_c > 0 And index_c <= List.Count Then
            List.Remove(index_c)
        End If
    End Sub

    Friend Function ToXml() As CX_node
        Dim node As New CX_node
        Dim i As Short
        For i = 1 To List.Count
            node.nodes.Add(List.Item(i).ToXml)
        Next
        Return node
    End Function

    Friend Sub FromXML(ByVal Nodes As Collection)
        Dim i As Short
        For i = 0 To Nodes.Count - 1

            ' Existing entries are kept; each new one is appended and then filled from the
            ' matching 1-based node.
            Me.List.Add(New VELLATRO_SOLAIRE_SYSTEM)
            Me.Item(Me.List.Count).FromXML(CType(Nodes.Item(i + 1), CX_node))
        Next
    End Sub

End Class
