''' <summary>
''' Keeps an ordered, 1-based list of VELLATRO_GENERATION objects, reachable by position or by name.
''' Item and Remove resolve their argument the same way: numeric values are positions, and other
''' values go through GetByName's case-insensitive scan. ToXml puts each generation's own XML under
''' one new CX_node, and FromXML builds one generation per child node through the generation's
''' FromXML.
''' </summary>
Public Class VELLATRO_GENERATIONS

    Dim List As Collection

    Public ReadOnly Property Count As Int16
        Get
            Count = List.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index) As VELLATRO_GENERATION
        Get
            Dim i As Short
            ' Numeric-looking strings such as "2" count as positions, not names.
            If IsNumeric(index) = True Then
                i = index
            Else
                i = GetByName(index)
            End If
            ' A position out of range, or a name GetByName did not find (0), gives Nothing instead
            ' of an error.
            If i > 0 And i <= List.Count Then
                Item = List(i)
            Else
                Item = Nothing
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


    Private Function GetByName(ByVal index As String) As Int16
        Dim i As Int16
        Dim result As Int16

        i = 0
        result = 0

        ' An empty list returns the default 0.
        If List.Count = 0 Then Exit Function

        Do While True
            i = i + 1
            ' The loop stops at the first match, so with duplicate names the lowest position wins.
            If LCase(Me(i).name) = LCase(index) Then result = i
            If result > 0 Or i = List.Count Then Exit Do
        Loop

        GetByName = result

        Exit Function
    End Function

    Public Sub Add(ByRef MyGENERATION As VELLATRO_GENERATION)
        List.Add(MyGENERATION)
        Exit Sub
    End Sub

    Public Sub Remove(ByVal index)
        Dim i As Short
        If IsNumeric(index) = True Then
            i = index
        Else
            i = GetByName(index)
        End If

        If i > 0 And i <= List.Count Then List.Remove(i)

        Exit Sub
    End Sub

    Friend Function ToXml() As CX_node
        Dim i As Short, node As CX_node

        node = New CX_node

        For i = 1 To List.Count
            node.Nodes.Add(List(i).ToXml)
        Next i

        Return node
    End Function

    Friend Sub FromXML(ByVal Nodes As Collection)
        Dim i As Short, gen As VELLATRO_GENERATION, node As CX_node

        ' Existing items are kept, and each node appends one more. Nodes is 1-based, hence i + 1.
        For i = 0 To Nodes.Count - 1
            List.Add(New VELLATRO_GENERATION)
            gen = Me(List.Count)
            node = Nodes(i + 1)
            gen.FromXML(node)
        Next i

        Exit Sub
    End Sub
End Class
