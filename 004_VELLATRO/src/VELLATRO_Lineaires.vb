''' <summary>
''' Keeps VELLATRO_LINEAIRE entries in a 1-based Collection with the same lookup rules as the group
''' list. Numeric arguments are positions, other values are matched against names without regard to
''' case, and out-of-range positions give Nothing or no removal. FromXML appends one entry per
''' CX_node, ToXml writes them back in order, and m_Lpsi totals the entries.
''' </summary>
Public Class VELLATRO_LINEAIRES

    Private List As Collection

    Public ReadOnly Property Count() As Short
        Get
            Count = List.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Object) As VELLATRO_LINEAIRE
        Get
            Dim I As Short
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
    ''' Stops at the first name match; 0 means no match was found.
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

    Public Sub Add(ByRef MyLINEAIRE As VELLATRO_LINEAIRE)
        List.Add(MyLINEAIRE)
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
        ' Nodes is read 1-based through i + 1, and the entries already held are kept.
        For i = 0 To Nodes.Count - 1
            List.Add(New VELLATRO_LINEAIRE)
            Item(List.Count).FromXML(Nodes.Item(i + 1))
        Next
    End Sub
    ''' <summary>
    ''' Sums each entry's m_Lpsi, so each entry's own b is applied. An empty list gives 0, and
    ''' entries giving 2 and 3 total 5.
    ''' </summary>
    Friend Function m_Lpsi() As Double
        Dim S As Short
        Dim i As Short

        m_Lpsi = 0
        S = List.Count

        For i = 1 To S
            m_Lpsi = m_Lpsi + List(i).m_Lpsi
        Next i
    End Function

End Class
