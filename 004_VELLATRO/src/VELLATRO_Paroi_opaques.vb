' Keeps a model's opaque walls in a 1-based Collection and resolves position and name indexes
' exactly as the wall list does. FromXML appends one new wall per child node and lets each wall
' read itself. ToXml gathers each wall's own node under a new parent in list order.
' m_Surface_PAROIS_OPAQUES and m_AU add up over every wall and return 0 for an empty list. Both
' read the ratio fields, so their results depend on whatever has set those fields beforehand.
Imports VELLATRO.CX_node
Public Class VELLATRO_Paroi_opaques
    Private List As Collection
    ReadOnly Property Count() As Int16
        Get
            Count = List.Count
        End Get
    End Property
    Default ReadOnly Property Item(ByVal index) As VELLATRO_Paroi_opaque
        Get
            Dim i As Int16
            If IsNumeric(index) Then
                i = CShort(index)
            Else
                i = GetByName(index)
            End If  'INDEX est une chaine
            ' A name with no match resolves to 0, which fails the range check and yields Nothing.
            If (i > 0 And i <= List.Count) Then Item = List(i) Else Item = Nothing
        End Get
    End Property
    ' -------------------------------------------
    '                 Sub New
    ' -------------------------------------------
    Private Sub Class_Initialize_Renamed()
        List = New Collection
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    ' -------------------------------------------
    '                 Sub Remove
    ' -------------------------------------------
    Private Sub Class_Terminate_Renamed()
        List = Nothing
    End Sub

    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub
    ' -------------------------------------------
    '                 Privates
    ' -------------------------------------------
    Private Function GetByName(ByVal index As String) As Int16
        Dim i, j As Int16
        i = 0 : j = 0
        If List.Count = 0 Then GoTo Exit_
Loop1:
        i = i + 1
        ' The match ignores case; the first matching position is kept, and the loop stops there.
        If LCase(Me.Item(i).name) = LCase(index) Then j = i
        If j > 0 Or i = List.Count Then GoTo Exit_
        GoTo Loop1
Exit_:
        GetByName = j
    End Function

    ' -------------------------------------------
    '                 Publics
    ' -------------------------------------------
    Public Sub Add(ByRef MyPAROI As VELLATRO_Paroi_opaque)
        Call List.Add(MyPAROI)
    End Sub

    Public Sub Remove(ByVal index)
        Dim i As Int16
        If IsNumeric(index) Then
            i = CShort(index)
        Else
            i = GetByName(index)
        End If
        ' An index outside 1 to Count, including an unknown name, removes nothing and raises no
        ' error.
        If i > 0 And i <= List.Count Then List.Remove(i)
    End Sub
    ' --------------------------------------------

    Friend Function ToXml() As VELLATRO.CX_node
        Dim i As Int16
        Dim node As New VELLATRO.CX_node
        For i = 1 To List.Count
            ' Each wall builds its own PAROI_OPAQUE node, while the parent node built here is left
            ' unnamed.
            node.Nodes.Add(List.Item(i).ToXml)
        Next i
        Return node
    End Function

    Friend Sub FromXML(ByVal Nodes As Collection)
        Dim i As Int16
        ' Nodes is a 1-based Collection, hence i + 1. Walls are appended, and position List.Count
        ' is the new wall.
        For i = 0 To Nodes.Count - 1
            Me.List.Add(New VELLATRO.VELLATRO_Paroi_opaque)
            Me.Item(List.Count).FromXML(Nodes.Item(i + 1))
        Next i
    End Sub

    Friend Function m_Surface_PAROIS_OPAQUES()
        Dim i As Int16
        Dim TOT As Double
        Dim T As VELLATRO.VELLATRO_Paroi_opaque
        TOT = 0
        For i = 1 To List.Count
            T = Item(i)
            ' Surface is weighted only by the two ratios, not by U or b. Example: a wall of 10
            ' with ratios 1 and 0.5 plus a wall of 4 with ratios 1 and 1 give 5 + 4 = 9.
            TOT = TOT + T.Surface * T.fT_Ratio_op_ver * T.fT_Ratio_op_hor
            T = Nothing
        Next i
        m_Surface_PAROIS_OPAQUES = TOT
    End Function
    Friend Function m_AU()
        Dim i As Int16
        Dim TOT As Double
        TOT = 0
        For i = 1 To List.Count
            ' Each term already includes that wall's U, b and both ratios.
            TOT = TOT + Item(i).m_AU
        Next i
        m_AU = TOT
    End Function


End Class
