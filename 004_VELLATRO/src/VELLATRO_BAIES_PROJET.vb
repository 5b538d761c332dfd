''' <summary>
''' Holds an ordered, 1-based list of VELLATRO_BAIE_PROJET items, reached by position or by name,
''' and sums their figures. Item and Remove accept either a number or a name that GetByName matches
''' without regard to case; any index outside 1 to Count gives Nothing, or is ignored by Remove.
''' FromXML appends one item per child node, ToXml gathers each item's node under a new CX_node, and
''' m_Surface_baies and m_AU add up per-item values.
''' </summary>
Public Class VELLATRO_BAIES_PROJET
    ' cette classe définie la liste des parois
    Private List As Collection

    Public ReadOnly Property Count() As Short
        Get
            Return CShort(List.Count)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Object) As VELLATRO_BAIE_PROJET
        Get
            Dim myIndex As Short
            ' A numeric string such as "2" is taken as a position, so an item whose name is all
            ' digits cannot be found by name.
            If IsNumeric(index) Then
                myIndex = CShort(index)
            Else
                myIndex = Me.GetByName(CStr(index))
            End If
            If (myIndex > 0) And (myIndex <= List.Count) Then
                Return CType(List.Item(myIndex), VELLATRO_BAIE_PROJET)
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
    ''' Stops at the first match, so with duplicate names the earliest wins; 0 means no match.
    ''' </summary>
    Private Function GetByName(ByVal index As String) As Short
        Dim i As Short = 0
        Dim j As Short = 0
        Do While ((j = 0) And (i < List.Count))
            i = CShort(i + 1)
            If LCase(Me.Item(i).name) = LCase(index) Then j = i
        Loop
        Return j
    End Function
    Public Sub Add(ByRef MyPAROI As VELLATRO_BAIE_PROJET)
        List.Add(MyPAROI)
    End Sub
    Public Sub Remove(ByVal index As Object)
        Dim myIndex As Short
        If IsNumeric(index) Then
            myIndex = CShort(index)
        Else
            myIndex = Me.GetByName(CStr(index))
        End If
        If (myIndex > 0) And (myIndex <= List.Count) Then
            List.Remove(myIndex)
        End If
    End Sub
    Friend Function ToXml() As CX_node
        Dim i As Short
        Dim node As New CX_node
        For i = 1 To CShort(List.Count)
            node.Nodes.Add(List.Item(i).ToXml)
        Next
        ToXml = node
    End Function
    Friend Sub FromXML(ByVal Nodes As Collection)
        ' lecture des fichiers xml
        Dim i As Short
        ' Item(List.Count) is the entry just appended.
        For i = 0 To CShort((Nodes.Count - 1))
            ' Items are appended after any existing ones; Nodes is 1-based, hence i + 1 below.
            List.Add(New VELLATRO_BAIE_PROJET)
            With Me.Item(List.Count)
                .FromXML(CType(Nodes.Item(i + 1), CX_node))
            End With
        Next
    End Sub

    Friend Function m_Surface_baies()
        ' surface des baies 
        Dim i As Short
        Dim T As Double = 0
        For i = 1 To CShort(List.Count)
            ' Each item adds Aparoi times both ratios, e.g. 10 × 0.5 × 0.8 = 4.
            T = T + (Item(i).Aparoi * Item(i).fT_ratio_baie_ver * Item(i).fT_ratio_baie_hor)
        Next
        m_Surface_baies = T
    End Function

    Friend Function m_AU() As Double
        ' calcul de la déperdition de toutes les parois
        Dim i As Short
        Dim T As Double = 0
        For i = 1 To CShort(List.Count)
            T = T + Item(i).m_AU
        Next
        m_AU = T
    End Function
End Class
