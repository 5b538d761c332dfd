''' <summary>
''' Keeps buildings in a 1-based Collection that can be reached by position or by name, ignoring
''' case. Item and Remove resolve an index the same way and ignore any position that is out of
''' range. FromXML appends to the buildings already held.
''' </summary>
Public Class VELLATRO_BATIMENTS
	Dim List As Collection
	Public ReadOnly Property Count() As Short
		Get
			Count = List.Count
		End Get
	End Property
	Default Public ReadOnly Property Item(ByVal index As Object) As VELLATRO_BATIMENT
		Get
			Dim si As Short
			If IsNumeric(index) Then
				' A numeric string such as "2" counts as a position, so a building named "2"
				' cannot be found by name.
				si = CShort(index)
			Else
				si = GetByName(index)
			End If
			If (si > 0) And (si <= List.Count) Then
				Item = CType(List.Item(si), VELLATRO_BATIMENT)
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
	
	''' <summary>
	''' Linear scan that returns the first match's position, or 0 when the list is empty or nothing
	''' matches; for example, with names "A","B" and index "b", it returns 2.
	''' </summary>
	Private Function GetByName(ByVal index As String) As Short
		Dim i As Short
		Dim iok As Short
		i = 0
		iok = 0
		If List.Count = 0 Then
			GetByName = 0
			Exit Function
		End If
		' while on n'a pas trouvé le bon index OU totalité recherchée (egal à size)
		Do
			' Alors incrémentation du compteur
			i = i + 1
			' si on a trouve le bon PAS OK
			If LCase(Me.Item(i).name) = LCase(index) Then iok = i
		Loop Until (iok > 0) Or (i = List.Count)
		' Affectation du resultat
		GetByName = iok
	End Function
	
	Public Sub Add(ByRef MyBATIMENT As VELLATRO_BATIMENT)
		List.Add(MyBATIMENT)
	End Sub
	
	Public Sub Remove(ByVal index As Object)
		Dim si As Short
		If IsNumeric(index) Then
			si = CShort(index)
		Else
			si = GetByName(index)
		End If
		If (si > 0) And (si <= List.Count) Then List.Remove(si)
	End Sub
	
	Friend Function ToXml() As CX_node
		Dim i As Short
		Dim nodebat As New CX_node
		For i = 1 To List.Count
			nodebat.Nodes.Add(List.Item(i).ToXml)
		Next
		ToXml = nodebat
	End Function
	
	Friend Sub FromXML(ByVal Nodes As Collection)
		Dim i As Short
		' Zero nodes give iMax = -1, so the loop is skipped. The i + 1 offset maps to the
		' Collection's 1-based items.
		Dim iMax As Short = Nodes.Count - 1
		For i = 0 To iMax
			List.Add(New VELLATRO_BATIMENT)
			' Item(List.Count) is the building just added.
			Item(List.Count).FromXML(Nodes.Item(i + 1))
		Next
	End Sub
End Class
