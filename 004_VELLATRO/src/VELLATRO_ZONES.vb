''' <summary>
''' Holds a 1-based list of VELLATRO_ZONE objects that can be read or removed by position or by
''' case-insensitive name. An unknown name or an out-of-range position gives Nothing from Item and
''' is ignored by Remove. ToXml gathers each zone's own XML node under a new root node. FromXML
''' appends one new zone per node and lets that zone fill itself, keeping any zones already held.
''' </summary>
Public Class VELLATRO_ZONES
    Dim List As Collection 'Collection de THCE_ZONE s
    '======================================================
    'Properties
    Public ReadOnly Property Count As Short
        Get
            Return List.Count
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal index) As VELLATRO_ZONE
        Get
            Dim i As Short
            ' A numeric string such as "2" counts as a position, so a zone whose name looks
            ' numeric cannot be found by name.
            If IsNumeric(index) Then i = index : Else i = GetByName(index)
            If i > 0 And i <= List.Count Then
                Return List(i)
            Else
                Return Nothing
            End If
        End Get
    End Property
    '======================================================
    'Constructor
    Private Sub Class_Initialize_Renamed()
        List = New Collection
    End Sub
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub
    'Destructor
    Private Sub Class_Terminate_Renamed()
        List = Nothing
    End Sub
    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub
    Private Function GetByName(ByVal index As String) As Short
        Dim i, n As Short : i = 0 : n = 0
        If List.Count = 0 Then Return 0
        Do
            i = i + 1
            ' Passes a number to Item, so the lookup is positional and does not recurse; the loop
            ' stops at the first match.
            If LCase(Item(i).name) = LCase(index) Then n = i
        Loop Until n > 0 Or i = List.Count
        GetByName = n
    End Function
    '===========================================================================
    'Methods
    Public Sub Add(ByRef MyZONE As VELLATRO_ZONE)
        List.Add(MyZONE)
    End Sub
    Public Sub Remove(ByVal index)
        Dim i As Short
        If IsNumeric(index) Then i = index : Else i = GetByName(index)
        ' Later zones shift down one position after removal.
        If i > 0 And i <= List.Count Then List.Remove(i)
    End Sub
    '===========================================================================
    'Interface with xml file handler
    'ToXML
    Friend Function ToXml() As CX_node
        Dim Root As CX_node = New CX_node() : Dim i As Short
        For i = 1 To List.Count
            Root.Nodes.Add(List(i).ToXml)
        Next
        Return Root
    End Function
    'FromXML
    Friend Sub FromXML(ByVal Nodes As Collection)
        Dim i As Short 'Conta los elementos
        For i = 0 To Nodes.Count - 1
            List.Add(New VELLATRO_ZONE)
            ' The nodes collection is 1-based, hence i + 1, and the zone at List.Count is the one
            ' just added.
            Item(List.Count).FromXML(Nodes(i + 1))
        Next
    End Sub
End Class
