' Shared helpers that turn slash-separated text into 1-based arrays of integers, doubles or
' strings and back, accept either comma or dot as the decimal mark, give small min/max and
' inverse-trigonometry functions, and create the folders of a path. Index 0 of every array built
' or read here is left unused, so counts and loops start at 1. Matrice2Chaine writes entries
' ending in "/", which ChaineToMatrice and Chaine2matrice split again. The module also holds the
' shared CST, CLIMAT and OUT objects.
Option Explicit On


Module VELLATRO_BIBLIO

    ' PATH DES FICHIERS METEO
    Public Const METEO_PATH As String = "Meteo"

    ' debug path
    Public Const DEBUG_PATH As String = ""

    ' ---- TEXTE --> MATRICE -----

    Public CST As CLS_CONSTANTES
    Public CLIMAT As VELLATRO_CLIMAT
    Public OUT As VELLATRO_SORTIES


    ''' <summary>
    ''' Typed 1 gives Integer(), Typed 2 gives Double(), and any other value gives String(). A
    ''' trailing slash adds no empty entry: "1/2/" stops when pos reaches the last character, giving
    ''' two entries.
    ''' </summary>
    Public Function Chaine2matrice(ByVal Chaine As String, ByVal Typed%) As Object

        Dim XX() As String = {}
        Dim YY() As Double
        Dim ZZ() As Integer
        Dim i, j, pos As Short

        pos = 0
        i = 1 : j = 0
        ' Each "/" closes one trimmed field. With no slash left, the rest of the string becomes
        ' the last field.
        Do
            pos = InStr(i, Chaine, "/")
            If pos > 0 Then
                j = j + 1
                ReDim Preserve XX(j)
                XX(j) = Trim(Mid(Chaine, i, pos - i))
                i = pos + 1
            Else
                j = j + 1
                ReDim Preserve XX(j)
                XX(j) = Trim(Mid(Chaine, i, Len(Chaine) + 1 - i))
                i = pos + 1
            End If
        Loop Until pos = 0 Or pos = Len(Chaine)
        If Typed = 1 Then
            ReDim ZZ(j)
            For i = 1 To j
                ZZ(i) = Val(XX(i))
            Next
            Return ZZ.Clone()
        ElseIf Typed = 2 Then
            ReDim YY(j)
            For i = 1 To j
                ' Only the first comma is turned into a dot, and not when it is the first
                ' character, because Val reads only dots. For example "1,5" becomes 1.5.
                pos = InStr(1, XX(i), ",")
                If pos > 1 Then
                    Mid(XX(i), pos, 1) = "."
                End If
                YY(i) = Val(XX(i))
            Next
            Return YY.Clone()
        Else
            Return XX.Clone()
        End If

    End Function

    ' ------ TEXTE --> MATRICE -------
    Public Function ChaineToMatrice(ByRef Chaine As String) As Double()

        Dim i, ii, n As Short
        ' Holds at most 24 values, in indexes 1 to 24.
        Dim M() As Double = New Double(24) {}
        Dim j As String = ""

        i = 0
        n = 1
        ii = 0
        j = ""
        ' Chaine is ByRef, so the caller's string, when not empty, also gains this trailing slash.
        If Len(Chaine) > 0 Then Chaine = Chaine + "/"

        ' For "1,5/2", now "1,5/2/", this gives M(1)=1.5 and then M(2)=2. It stops once the next
        ' start is past the end. A string that already ended in "/" becomes "...//", and that
        ' doubled slash adds no extra entry.
        Do
            i = InStr(n, Chaine, "/")
            If i > 0 Then
                j = Mid(Chaine, n, i - n)
                ii = ii + 1
                M(ii) = Texte2Num(j)
                n = i + 1
            End If
        Loop Until i = 0 Or i + 1 >= Len(Chaine)
        If ii > 0 Then
            Return M.Clone
        Else
            ' An empty input gives -1 in M(1), which marks that no values were read.
            M(1) = -1
            Return M.Clone
        End If

    End Function

    ' ----------- MATRICE --> CHAINE -------------
    Public Function Matrice2Chaine(ByRef Matrice) As String

        Dim fin, i As Short
        Dim Chaine As String

        On Error Resume Next

        ' If Matrice is not an array, UBound raises an error that Resume Next hides, and the
        ' result falls back to "0/".
        fin = UBound(Matrice, 1)
        If Err.Number = 0 Then
            If fin > 0 Then
                Chaine = ""
                For i = 1 To fin
                    ' The format uses the current culture, so the decimal mark may be a comma.
                    ' Texte2Num accepts either mark when the text is read back.
                    Chaine = Chaine & (String.Format("{0:0.0000}", Matrice(i))) & "/"
                Next i
            Else
                Chaine = "0/"
            End If
        Else
            Chaine = "0/"
        End If

        Return Chaine

    End Function

    ' ---------- FONCTION TEXTE ----> NUM  -----------

    Public Function Texte2Num(ByVal TEXTE As String) As Double


        If InStr(TEXTE, ",") > 0 Then Mid(TEXTE, InStr(TEXTE, ","), 1) = "."
        Return Val(TEXTE)

    End Function


    ' ----------- BI1 renvoie le maximum -----------
    Public Function Max(ByVal mvalue1 As Double, ByVal mvalue2 As Double) As Double

        ' When the values are equal, the second one is returned. Min does the same.
        If mvalue1 > mvalue2 Then
            Max = mvalue1
        Else
            Max = mvalue2
        End If

    End Function

    ' ----------- BI1 renvoie le minimum -----------
    Public Function Min(ByVal mvalue1 As Double, ByVal mvalue2 As Double) As Double

        If mvalue1 < mvalue2 Then
            Min = mvalue1
        Else
            Min = mvalue2
        End If

    End Function

    ' ----------- Fonction BI2 renvoie le minimum parmi les trois -----------
    Public Function Min3(ByVal mvalue1 As Double, ByVal mvalue2 As Double, ByRef mvalue3 As Double) As Double

        Min3 = Min(Min(mvalue1, mvalue2), mvalue3)

    End Function

    ' ----------- Convertit les points en virgules dans un chaine -----------
    Public Function PointVirgule(ByVal TEXTE As String) As String
        Dim i As Short, Chaine As String

        i = InStr(1, TEXTE, ".")
        ' A dot in the first or last position is left as it is. For example "3.14" becomes "3,14"
        ' and ".5" is unchanged.
        If i > 1 And (i + 1) <= Len(TEXTE) Then
            Chaine = Mid(TEXTE, 1, i - 1) + "," + Mid(TEXTE, i + 1, Len(TEXTE))
            Return Chaine
        Else
            Return TEXTE
        End If
    End Function

    '--function arcsin
    Public Function ArcSin(ByRef X As Double) As Double
        ArcSin = Math.Atan(X / Math.Sqrt(-X * X + 1))
    End Function

    '--function arccos
    Public Function ArcCos(ByRef X As Double) As Double
        ' 2*Atan(1) is pi/2, so this gives pi/2 minus the arcsine of X.
        ArcCos = Math.Atan(-X / Math.Sqrt(-X * X + 1)) + 2 * Math.Atan(1)
    End Function

    ''' <summary>
    ''' Has no return type, so the result comes back as Object.
    ''' </summary>
    Public Function Atan(ByRef X As Double)
        Atan = Math.Atan(X)
    End Function

    'on va créer le chemin qui est passé entre crochet dans la chaine
    Public Sub CreeChemin(ByVal strChemin As String)

        Dim acheminRepertoire() As String
        Dim intIndice1 As Short
        Dim intIndice2 As Short
        Dim strLecteur As String
        Dim strCheminInit As String

        ' A drive prefix such as "C:" is split off and put back in front of each segment.
        If Right(Left(strChemin, 2), 1) = ":" Then
            strLecteur = Left(strChemin, 2)
            strChemin = Mid(strChemin, 3)
        Else
            strLecteur = ""
        End If

        acheminRepertoire = Split(strChemin, System.IO.Path.DirectorySeparatorChar)
        If IsArray(acheminRepertoire) = True Then
            intIndice2 = UBound(acheminRepertoire)
            strCheminInit = CurDir(strLecteur)
            On Error Resume Next
            Err.Clear()
            ' The last segment is never visited, so it is taken as a file name. For "C:\a\b\f.txt"
            ' only "a" and "b" are entered or created.
            For intIndice1 = 0 To intIndice2 - 1
                If intIndice1 = 0 And acheminRepertoire(intIndice1) = "" Then
                    ChDir(strLecteur & System.IO.Path.DirectorySeparatorChar)
                Else
                    ' Each segment is relative to the folder entered just before it, so the steps
                    ' must run in order.
                    ChDir(strLecteur & acheminRepertoire(intIndice1))
                End If

                ' Error 76 means the path was not found. The folder is then created and entered.
                ' Other errors are left hidden by Resume Next.
                If Err.Number = 76 Then
                    'Chemin d'accès introuvable
                    Err.Clear()
                    MkDir(strLecteur & acheminRepertoire(intIndice1))
                    ChDir(strLecteur & acheminRepertoire(intIndice1))
                End If
            Next
            'On resélectionne le répertoire courant
            ChDir(strCheminInit)
        End If
    End Sub

End Module
