Option Explicit On

''' <summary>
''' Fonctions de traitement de lignes et de sommes de matrices utilisées par le lecteur xml, le
''' lecteur météo et les générations. Les tableaux rendus commencent à l'indice 1 (indice 0 inutilisé).
''' </summary>
Public Module bibliio

    '   découpe une ligne : (1) = premier champ ... (n) = dernier champ, UBound = nombre de champs
    Public Function TraitementLigne(ByVal Ligne As String, ByVal Separateur As String) As String()
        Dim champs() As String = Split(Ligne, Separateur)
        Dim R(champs.Length) As String
        R(0) = ""
        Array.Copy(champs, 0, R, 1, champs.Length)
        Return R
    End Function

    '   même découpe, champs convertis en entiers (plannings saisis "1/1/0/...")
    Public Function TraitementLigne_Int(ByVal Ligne As String, ByVal Separateur As String) As Short()
        Dim champs() As String = TraitementLigne(Ligne, Separateur)
        Dim R(UBound(champs)) As Short
        Dim i As Integer
        For i = 1 To UBound(champs)
            R(i) = CShort(Val(Replace(champs(i), ",", ".")))
        Next
        Return R
    End Function

    '   valeur d'un élément sans tabulation
    Public Function TraitementTabul(ByVal Ligne As String) As String
        Return Replace(Ligne, vbTab, "")
    End Function

    Public Function Somme_matrice2D(ByVal M As Double(,)) As Double
        Dim S As Double = 0
        For Each x As Double In M
            S = S + x
        Next
        Return S
    End Function

    Public Function Somme_matrice1D(ByVal M As Double()) As Double
        Dim S As Double = 0
        For Each x As Double In M
            S = S + x
        Next
        Return S
    End Function

    '   somme de la ligne i (premier indice) d'une matrice
    Public Function somme_matrice(ByVal M As Double(,), ByVal i As Integer) As Double
        Dim S As Double = 0
        Dim j As Integer
        For j = 0 To UBound(M, 2)
            S = S + M(i, j)
        Next
        Return S
    End Function

End Module
