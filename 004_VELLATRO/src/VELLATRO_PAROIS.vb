''' <summary>
''' Holds VELLATRO_PAROI objects in a 1-based VB Collection that callers can reach or remove by
''' position or by name. Item and Remove resolve an index the same way. A numeric argument goes
''' through CShort, and anything else goes through GetByName. An index outside 1 to Count gives
''' Nothing or is ignored. GetByName walks the list through Item with numeric positions, so a name
''' lookup never calls itself again.
''' </summary>
Public Class VELLATRO_PAROIS
    Private List As Collection
    ReadOnly Property Count() As Int16
        Get
            Count = List.Count
        End Get
    End Property
    Default ReadOnly Property Item(ByVal index) As VELLATRO_PAROI
        Get
            Dim i As Int16
            If IsNumeric(index) Then
                i = CShort(index)
            Else
                i = GetByName(index)
            End If
            ' Collection positions start at 1, so 0, which GetByName returns when no name matches,
            ' falls outside the range and yields Nothing.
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
        ' Names are compared without regard to case, and the loop exits on the first match, so
        ' among duplicate names the lowest position wins.
        If LCase(Me.Item(i).name) = LCase(index) Then j = i
        If j > 0 Or i = List.Count Then GoTo Exit_
        GoTo Loop1
Exit_:
        GetByName = j
    End Function


    ' -------------------------------------------
    '                 Publics
    ' -------------------------------------------
    Public Sub Add(ByRef MyPAROI As VELLATRO_PAROI)
        Call List.Add(MyPAROI)
    End Sub

    Public Sub Remove(ByVal index)
        Dim i As Int16
        If IsNumeric(index) Then
            i = CShort(index)
        Else
            i = GetByName(index)
        End If
        If i > 0 And i <= List.Count Then List.Remove(i)
    End Sub
    ' --------------------------------------------
End Class
