''' <summary>
''' Keeps VELLATRO_GROUPE entries in a 1-based Collection and looks them up by position or by name.
''' Item and Remove follow the same rule: a numeric argument is used as a position, and anything
''' else goes through GetByName. A position outside 1..Count makes Item return Nothing and makes
''' Remove do nothing. ToXml and FromXML convert the whole list to and from CX_node children, in
''' list order.
''' </summary>
Public Class VELLATRO_GROUPES

    Private List As Collection

    Public ReadOnly Property Count() As Short
        Get
            Count = List.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Object) As VELLATRO_GROUPE
        Get
            Dim I As Short
            ' A numeric string such as "3" is taken as a position, not as a name.
            If IsNumeric(index) Then
                I = CShort(index)
            Else
                I = GetByName(CStr(index))
            End If

            If I > 0 And I <= List.Count Then
                Item = List(I)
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

    ''' <summary>
    ''' Returns the position of the first entry whose name matches without regard to case, or 0 when
    ''' none matches or the list is empty; Item turns that 0 into Nothing.
    ''' </summary>
    Private Function GetByName(ByVal index As String) As Short
        Dim i As Short
        Dim IsExist As Short

        i = 0
        IsExist = 0
        If List.Count = 0 Then Return IsExist
        Do
            i = i + 1
            If LCase(Item(i).name) = LCase(index) Then IsExist = i
        Loop Until IsExist > 0 Or i = List.Count

        Return IsExist
    End Function

    Public Sub Add(ByRef MyGROUPE As VELLATRO_GROUPE)
        List.Add(MyGROUPE)
    End Sub


    Public Sub Remove(ByVal index As Object)
        Dim I As Short
        If IsNumeric(index) Then
            I = CShort(index)
        Else
            I = GetByName(CStr(index))
        End If

        If I > 0 And I <= List.Count Then
            List.Remove(I)
        End If
    End Sub

    Friend Function ToXml() As CX_node
        ToXml = New CX_node

        Dim i As Short
        For i = 1 To List.Count
            ToXml.Nodes.Add(List.Item(i).ToXml)
        Next
    End Function

    ''' <summary>
    ''' Item(List.Count) is the entry just added.
    ''' </summary>
    Friend Sub FromXML(ByVal Nodes As Collection)
        Dim i As Short
        ' Appends to the entries already held without clearing them.
        For i = 0 To Nodes.Count - 1
            List.Add(New VELLATRO_GROUPE)
            Item(List.Count).FromXML(Nodes.Item(i + 1))
        Next
    End Sub

End Class
