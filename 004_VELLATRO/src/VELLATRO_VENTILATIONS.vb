' Keeps an ordered, 1-based list of VELLATRO_VENTILATION entries reached by position or by
' case-insensitive name. Item and Remove share one lookup, where numeric keys are positions and
' other keys go through GetByName. ToXml and FromXML move the list to and from CX_node trees.
Option Strict Off
Option Explicit On
Public Class VELLATRO_VENTILATIONS
    Private List As Collection

    ReadOnly Property Count() As Short
        Get
            Count = List.Count
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal index As Object) As VELLATRO_VENTILATION
        Get
            Dim i As Short
            ' A numeric string such as "2" is taken as a position, never as a name.
            If IsNumeric(index) Then
                i = CShort(index)
            Else
                i = GetByName(CStr(index))
            End If

            ' A failed name lookup gives 0, so Item returns Nothing.
            If i > 0 And i <= List.Count Then
                Item = List.Item(i)
            Else
                Item = Nothing
            End If
        End Get
    End Property
    Private Sub Class_Initialize_Renamed()
        List = New Collection
    End Sub
    Public Sub New()
        MyBase.New()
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
        Dim i, id As Short
        ' Stops at the first match; 0 means no match or an empty list.
        If List.Count = 0 Then Return 0
        Do
            i = i + 1
            If LCase(Me.Item(i).name) = LCase(index) Then
                id = i
            End If
        Loop Until id > 0 Or i = List.Count
        Return id
    End Function
    Sub Add(ByRef MyVentil As VELLATRO_VENTILATION)

        List.Add(MyVentil)
    End Sub
    Sub Remove(ByVal index As Object)
        Dim i As Short
        If IsNumeric(index) Then
            i = CShort(index)
        Else
            i = GetByName(CStr(index))
        End If

        ' Unknown names and bad positions are ignored silently.
        If i > 0 And i <= List.Count Then
            List.Remove(i)
        End If
    End Sub
    Friend Function ToXml() As CX_node
        Dim i As Short
        ToXml = New CX_node
        For i = 1 To List.Count
            ToXml.Nodes.Add(List.Item(i).ToXml())
        Next i
    End Function
    Friend Sub FromXML(ByVal Nodes As Collection)
        Dim i As Short

        ' Adds after existing entries; Nodes is read from position 1.
        For i = 0 To Nodes.Count - 1
            List.Add(New VELLATRO_VENTILATION)
            ' Position List.Count is the entry just added.
            Item(List.Count).FromXML(Nodes.Item(i + 1))
        Next
    End Sub

End Class
