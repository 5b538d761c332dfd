''' <summary>
''' Holds an ordered, 1-based list of VELLATRO_GENERATEUR objects, reachable by position or by
''' case-insensitive name, and turns it to and from CX_node trees. Item and Remove share GetByName,
''' which returns 0 when nothing matches, so an unknown name makes Item give Nothing and Remove do
''' nothing.
''' </summary>
Public Class VELLATRO_GENERATEURS
    Private List As Collection


#Region "MANAGE COLLECTION"

    Public ReadOnly Property Count() As Int16
        Get
            Count = List.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Object) As VELLATRO_GENERATEUR
        Get
            Dim i As Int16
            ' A numeric string such as "2" counts as a position, not as a name.
            If IsNumeric(index) Then i = index Else i = GetByName(index)

            If i > 0 And i <= List.Count Then Item = List.Item(CInt(i)) Else Item = Nothing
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


    Private Function GetByName(ByVal index As String) As Int16
        Dim i As Int16 = 0
        Dim result As Int16 = 0
        If List.Count = 0 Then Exit Function
        Do
            i += 1
            ' The loop stops at the first match, so a duplicate name resolves to its earliest
            ' entry.
            If LCase(Item(i).name) = LCase(index) Then result = i
        Loop Until result > 0 Or i = List.Count
        GetByName = result
    End Function

    'method
    Public Sub Add(ByRef MyGENERATEUR As VELLATRO_GENERATEUR)
        List.Add(MyGENERATEUR)
    End Sub

    Public Sub Remove(ByVal index As Object)
        Dim i As Int16
        If IsNumeric(index) Then i = index Else i = GetByName(index)

        If i > 0 And i <= List.Count Then List.Remove(CInt(i))
    End Sub
#End Region

#Region "XML"
    Friend Function ToXml() As CX_node
        Dim i As Int16

        ToXml = New CX_node
        For i = 1 To List.Count
            ToXml.Nodes.Add(List.Item(CInt(i)).ToXml)
        Next
    End Function

    Friend Sub FromXML(ByVal Nodes As Collection)
        Dim i As Int16

        For i = 0 To Nodes.Count - 1
            List.Add(New VELLATRO_GENERATEUR)
            ' The new generator was just appended, so it sits at List.Count; Nodes is read
            ' 1-based, hence i + 1.
            Item(List.Count).FromXML(Nodes.Item(i + 1))
        Next
    End Sub

#End Region
End Class
