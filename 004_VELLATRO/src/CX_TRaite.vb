' Loads an XML or HTML text file into a CX_node tree and writes that tree back out in several
' forms. read gathers the whole file into c_Buffer and strips processing instructions, comments,
' declarations and tabs from it. TraiteBuffer then calls NoeudNom again and again; each call cuts
' the next tag off the front of the buffer, and the tree is built by tracking the current
' slash-separated path. Attribute text goes through QuotesSimples and Attribut, which turn quoted
' values into '?'-separated pieces read as name and value pairs. The save methods only read node,
' so they write whatever tree the last read built, or the fresh node made by the constructor if
' read was never called.
Imports System.IO


Public Class CX_TRaite
    ' fichier de gestion d'entrée sortie de fichiers des des chaines THCE-EX
    ' fichier xml ou html
    ' à noter la gestion des balises <?XXXXXXXXX?>
    Dim c_Version As String
    ''' <summary>
    ''' Holds the whole file as one string during read; the Remove steps rewrite it, NoeudNom
    ''' consumes it from the front, and TraiteBuffer empties it at the end.
    ''' </summary>
    Dim c_Buffer As String
    ''' <summary>
    ''' The tree the save methods write; read replaces it with a newly built root, so nodes from an
    ''' earlier read are not kept.
    ''' </summary>
    Public node As CX_node
    Private Sub Class_Initialize_Renamed()
        node = New CX_node
        c_Version = "? version = ""1.0"" ?" ' on affecte la version de XML utilisée
    End Sub
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        node = Nothing
    End Sub
    Public Sub read(ByRef file As String) ' lecture du fichier xml et placement dans la structure
        Dim MyFileNumber As Integer = FreeFile()
        Dim Ligne As String = ""
        c_Buffer = ""
        Dim objReader As New System.IO.StreamReader(file, System.Text.Encoding.UTF8)
        Do While Not objReader.EndOfStream
            Ligne = objReader.ReadLine
            ' Lines are joined with a space, so text split across lines stays apart in the stored
            ' values.
            c_Buffer = c_Buffer + Ligne + " "
        Loop
        objReader.Close()
        objReader.Dispose()
        ' These steps must run in this order, before TraiteBuffer, because TraiteBuffer takes
        ' every remaining '<' as the start of a tag.
        RemoveComment()
        RemoveDeclaration()
        ' Tabs are dropped everywhere, inside values as well as between tags.
        RemoveTabul()
        TraiteBuffer()
    End Sub
    Private Sub RemoveComment()
        Dim D As Integer
        Dim F As Integer
        ' Each pass cuts from the first '<?' through the two characters of the first '?>', e.g.
        ' 'a<?x?>b' becomes 'ab', and repeats while any '<?' remains.
        Do While Balise_ouverture_Comment(c_Buffer) > 0
            D = Balise_ouverture_Comment(c_Buffer)
            F = Balise_fermeture_comment(c_Buffer)
            c_Buffer = Left$(c_Buffer, D - 1) & Mid$(c_Buffer, F + 2)
        Loop
    End Sub
    Private Sub RemoveDeclaration()
        ' retire les sections <!-- --> puis les sections <! > (doctype)
        RemoveSections("<!--", "-->")
        RemoveSections("<!", ">")
    End Sub
    Private Sub RemoveSections(ByVal Ouverture As String, ByVal Fermeture As String)
        ' An opening left without its closing stays in the buffer.
        Dim D As Integer = InStr(1, c_Buffer, Ouverture, vbBinaryCompare)
        Dim F As Integer
        Do While D > 0
            ' The closing is searched for only after the opening's own characters, so in '<!-->'
            ' the '-->' cannot be matched against the opening's dashes.
            F = InStr(D + Len(Ouverture), c_Buffer, Fermeture, vbBinaryCompare)
            If F = 0 Then Exit Do
            c_Buffer = Left$(c_Buffer, D - 1) & Mid$(c_Buffer, F + Len(Fermeture))
            ' Searching again from D works because the text after the removed section has moved up
            ' to position D.
            D = InStr(D, c_Buffer, Ouverture, vbBinaryCompare)
        Loop
    End Sub
    Private Sub RemoveTabul()
        Do While InStr(1, c_Buffer, Chr(9), vbBinaryCompare) > 0
            c_Buffer = Left$(c_Buffer, InStr(1, c_Buffer, Chr(9), vbBinaryCompare) - 1) & Mid$(c_Buffer, InStr(1, c_Buffer, Chr(9), vbBinaryCompare) + 1)
        Loop
    End Sub
    ''' <summary>
    ''' Walks the buffer one tag at a time, keeping chemin as the slash-joined path of open elements
    ''' and NODE_ENCOURS as the last node touched; the Fin code from NoeudNom picks the case: 2
    ''' closes, 4 adds a leaf and closes it at once, 1 and 3 open an element.
    ''' </summary>
    Private Sub TraiteBuffer() ' traite le buffer, normalement sans <? entete ?>
        Dim Fin As Integer
        Dim NODE_MAITRE As New CX_node
        Dim NODE_ENCOURS As CX_node = Nothing
        Dim chemin As String
        Dim Name_i As String
        Dim Attr As New Collection
        NODE_MAITRE.Name = c_Version
        chemin = c_Version
        Do
            Attr = Nothing
            Attr = New Collection
            Name_i = NoeudNom(c_Buffer, Fin, Attr)
            ' A closing tag only shortens chemin; RetireNom cuts by length, so the closing name is
            ' not compared with the open one.
            If Fin = 2 Then
                chemin = RetireNom(chemin, Name_i)
            ElseIf (Fin = 3 And Not chemin = c_Version) Or Fin = 4 Then
                If chemin = c_Version Then
                    NODE_ENCOURS = NODE_MAITRE
                Else
                    ' After closings NODE_ENCOURS can sit deeper than chemin, so it climbs parents
                    ' until the paths match; if it runs past the top, the last node XPath returns
                    ' for chemin is used instead.
                    Do While Not NODE_ENCOURS.chemin = chemin
                        NODE_ENCOURS = CType(NODE_ENCOURS.ParentNode, CX_node)
                        If NODE_ENCOURS Is Nothing Then
                            With NODE_MAITRE.XPath(chemin, 1)
                                NODE_ENCOURS = CType(.Item(.Count), CX_node)
                                Exit Do
                            End With
                        End If
                    Loop
                End If
                NODE_ENCOURS = NODE_ENCOURS.Add(Name_i)
                ' The value is the text between this tag's '>' and the next '<'; for an element
                ' with children, that is only the text before its first child.
                NODE_ENCOURS.value = RechercheValeur(c_Buffer)
                NODE_ENCOURS.Attributs = Attr
                chemin = chemin & "/" & Name_i
                NODE_ENCOURS.chemin = chemin
                ' A self-closed tag is opened and closed in one step, so chemin ends as it began,
                ' e.g. 'a/b' to 'a/b/c' and back to 'a/b'.
                If Fin = 4 Then
                    chemin = RetireNom(chemin, Name_i)
                End If
            Else
                ' The first opening tag that is not self-closed renames the root itself instead of adding a child.
                ' From then on paths start with that name, not with c_Version.
                If chemin = c_Version Then
                    NODE_ENCOURS = NODE_MAITRE
                    NODE_ENCOURS.Name = Name_i
                    chemin = Name_i
                    NODE_ENCOURS.chemin = chemin
                Else
                    Do While Not NODE_ENCOURS.chemin = chemin
                        NODE_ENCOURS = CType(NODE_ENCOURS.ParentNode, CX_node)
                        If NODE_ENCOURS Is Nothing Then
                            With NODE_MAITRE.XPath(chemin, 1)
                                NODE_ENCOURS = CType(.Item(.Count), CX_node)
                                Exit Do
                            End With
                        End If
                    Loop
                    NODE_ENCOURS = NODE_ENCOURS.Add(Name_i)
                    chemin = chemin & "/" & Name_i
                    NODE_ENCOURS.chemin = chemin
                End If
                NODE_ENCOURS.value = RechercheValeur(c_Buffer)
                NODE_ENCOURS.Attributs = Attr
            End If
        Loop While Not Balise_ouverture(c_Buffer) = 0
        NODE_ENCOURS = Nothing
        Attr = Nothing
        node = NODE_MAITRE
        NODE_MAITRE = Nothing
        c_Buffer = ""
    End Sub
    ''' <summary>
    ''' Reads without consuming: the text stays in the buffer, and the next NoeudNom skips it by
    ''' searching for '&lt;'.
    ''' </summary>
    Private Function RechercheValeur(ByRef Ligne As String) As String
        Dim T As String
        ' When the buffer starts with '<', or no '<' remains, the value is an empty string.
        If Balise_ouverture(Ligne) - 1 > 0 Then
            T = Trim$(Mid$(Ligne, 1, Balise_ouverture(Ligne) - 1))
            T = bibliio.TraitementTabul(T)
            RechercheValeur = T
        Else
            RechercheValeur = ""
        End If
    End Function
    Private Function Balise_ouverture_Comment(ByRef Ligne As String) As Integer
        Balise_ouverture_Comment = InStr(1, Ligne, "<?", vbBinaryCompare)
    End Function
    Private Function Balise_fermeture_comment(ByRef Ligne As String) As Integer
        Balise_fermeture_comment = InStr(1, Ligne, "?>", vbBinaryCompare)
    End Function
    Private Function Balise_ouverture(ByRef Ligne As String) As Integer
        Balise_ouverture = InStr(1, Ligne, "<", vbBinaryCompare)
    End Function
    Private Function Balise_fermeture(ByRef Ligne As String) As Integer
        Balise_fermeture = InStr(1, Ligne, ">", vbBinaryCompare)
    End Function
    ''' <summary>
    ''' Returns 1 when the tag text starts with '/', 2 when a '/' appears later, and 0 when there is
    ''' none; a '/' inside an attribute value also gives 2.
    ''' </summary>
    Private Function Balise_slash(ByRef Ligne As String) As Integer
        ' teste si la balise est de debut 1 ou de fin 2
        If InStr(1, Ligne, "/", vbBinaryCompare) Then
            If Mid$(Ligne, 1, 1) = "/" Then
                Return 1
            Else
                Return 2
            End If
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Removes the last name and its slash by length only, e.g. chemin 'a/b/cc' with nom 'cc' keeps
    ''' the first 6-2-1 = 3 characters, 'a/b'; closing the root gives an empty path.
    ''' </summary>
    Private Function RetireNom(ByRef chemin As String, ByRef nom As String) As String
        ' si c'est le même on retire tout
        If Len(chemin) = Len(nom) Then
            RetireNom = ""
        Else
            RetireNom = Left$(chemin, Len(chemin) - Len(nom) - 1)
        End If
    End Function
    ''' <summary>
    ''' Takes the first "&lt;" and the first "&gt;" after it. L is the tag text without
    ''' brackets. On return, Ligne is consumed through that "&gt;".
    ''' </summary>
    Private Function NoeudNom(ByRef Ligne As String, ByRef DebFin As Integer, ByRef Attr As Collection) As String
        NoeudNom = ""
        Dim D As Integer = Balise_ouverture(Ligne)
        Dim F As Integer = InStr(D + 1, Ligne, ">", vbBinaryCompare)
        Dim L As String = If(D > 0, Mid$(Ligne, D + 1, (F - D) - 1), "")
        Dim i As Integer
        Dim LL As String = Mid$(Ligne, D + 1, F - D)
        i = Balise_slash(LL)
        Dim ESPACE As Object
        ' DebFin stays 0 when no '<' is left, and the buffer is then left as it is.
        DebFin = 0
        If D > 0 Then
            If i = 0 Then ' balise de ouverture "<balise" 
                DebFin = 1
                If InStr(1, L, "=", vbBinaryCompare) > 0 Then ' traitement des attributs
                    ' With attributes, the name is what comes before the first space, e.g. 'item
                    ' id="3"' gives 'item', and ' id="3"' goes to Attribut.
                    ESPACE = InStr(1, L, " ", vbBinaryCompare)
                    NoeudNom = Mid$(L, 1, ESPACE - 1)
                    Attr = Attribut(Mid$(L, ESPACE))
                Else
                    NoeudNom = Trim$(L)
                End If
            ElseIf i = 1 Then ' balise de fermeture touet courte "</balise" ou "</balise" 
                ' Blanking the slash and trimming turns '/item' into 'item'.
                Mid$(L, InStr(1, L, "/", vbBinaryCompare), 1) = " "
                NoeudNom = Trim$(L)
                DebFin = 2
            ElseIf i = 2 Then ' balise de ouvert+closed <balise  abjhqfjh ksjqhdfjkhsqjdh/"  >
                If InStr(1, L, "=", vbBinaryCompare) > 0 Then ' traitement des attributs
                    ESPACE = InStr(1, L, " ", vbBinaryCompare)
                    NoeudNom = Mid$(L, 1, ESPACE - 1)
                    Attr = Attribut(Mid$(L, ESPACE))
                    ' A tag with attributes that ends in '/' is self-closed (4); otherwise the '/'
                    ' was inside a value, and the tag opens an element (3).
                    If Right(L, 1) = "/" Then
                        DebFin = 4
                    Else
                        DebFin = 3
                    End If
                Else
                    DebFin = 4
                    ' Without attributes the first '/' is blanked, so 'br/' and 'br /' both give
                    ' 'br'.
                    Mid$(L, InStr(1, L, "/", vbBinaryCompare), 1) = " "
                    NoeudNom = Trim$(L)
                End If
            End If
            ' Consumes the tag; since Ligne is passed ByRef from c_Buffer, the buffer itself
            ' shrinks.
            Ligne = Mid$(Ligne, F + 1)
        End If
    End Function
    ''' <summary>
    ''' Rewrites each delimited value so that names and values are separated by '?', then reads the
    ''' pieces that bibliio.TraitementLigne returns in pairs from index 1.
    ''' </summary>
    Private Function Attribut(ByVal noeud As String) As Collection
        ' retourne la liste des attributs 
        Dim A As Collection
        Dim Chaine As String
        Dim i As Integer
        Dim Attr As Object
        Dim Lattr As CX_ATTRIBUT
        A = New Collection
        Chaine = QuotesSimples(noeud)
        ' neutralisation du '="' remplacement par '? ' en ne traitant que le premier rencontré'="' associé au '"'
        Do
            ' Two characters are replaced by two, '? ', because the Mid$ statement keeps the
            ' string length; e.g. ' id="3" k="v"' becomes ' id? 3" k? v"'.
            If InStr(1, Chaine, "=""", vbBinaryCompare) > 0 Then Mid$(Chaine, InStr(1, Chaine, "=""", vbBinaryCompare), 2) = "? "
        Loop While InStr(1, Chaine, "=""", vbBinaryCompare)
        ' remplacement du '"' restant 
        Do
            ' The closing quotes then become '?', giving ' id? 3? k? v?'.
            If InStr(1, Chaine, """", vbBinaryCompare) > 0 Then Mid$(Chaine, InStr(1, Chaine, """", vbBinaryCompare), 1) = "?"
        Loop While InStr(1, Chaine, """", vbBinaryCompare)
        Attr = bibliio.TraitementLigne(Chaine, "?")
        ' Name is read, then value; pieces after the last full pair are not read.
        For i = 1 To UBound(Attr) - 1 Step 2
            Lattr = New CX_ATTRIBUT
            Lattr.name = CStr(Attr(i))
            Lattr.value = CStr(Attr(i + 1))
            A.Add(Lattr)
        Next
        Attribut = A
        A = Nothing
        Lattr = Nothing
    End Function
    Private Function QuotesSimples(ByVal Chaine As String) As String
        ' remplace les délimiteurs ' des valeurs d'attributs par "? " et "?"
        Dim P As Integer = 1
        Dim F As Integer
        Do While P < Len(Chaine)
            ' Double-quoted runs are skipped whole, so an apostrophe inside them is not taken for
            ' a delimiter.
            If Mid$(Chaine, P, 1) = """" Then
                F = InStr(P + 1, Chaine, """", vbBinaryCompare)
                ' An unmatched quote ends the scan and leaves the rest of the string as it was.
                If F = 0 Then Exit Do
                P = F + 1
            ElseIf Mid$(Chaine, P, 2) = "='" Then
                F = InStr(P + 2, Chaine, "'", vbBinaryCompare)
                If F = 0 Then Exit Do
                ' e.g. " a='x'" becomes " a? x?", the same shape the double-quote passes in
                ' Attribut produce.
                Mid$(Chaine, P, 2) = "? "
                Mid$(Chaine, F, 1) = "?"
                P = F + 1
            Else
                P = P + 1
            End If
        Loop
        Return Chaine
    End Function
    Friend Sub save(ByRef file As String) ' écriture dans un fichier xml 
        Dim MyFileNumber As Integer = FreeFile()
        Dim Ligne As String = ""
        ' The target file is overwritten, and the declaration below names utf-8, matching the
        ' writer's encoding.
        Dim objWriter As New System.IO.StreamWriter(file, False, System.Text.Encoding.UTF8)
        objWriter.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
        objWriter.WriteLine(node.ToXml())
        objWriter.Close()
        objWriter.Dispose()
    End Sub
    Friend Sub SaveforXsl(ByRef file As String, ByRef FileXslnoPtah As String) ' écriture dans un fichier xml avec appel de xsl
        Dim MyFileNumber As Integer = FreeFile()
        Dim Ligne As String = ""
        Dim objWriter As New System.IO.StreamWriter(file, False, System.Text.Encoding.UTF8)
        ' The stylesheet reference is written after the XML declaration. The path is used exactly
        ' as given.
        objWriter.WriteLine("<?xml version=""1.0"" encoding=""utf-8"" ?>")
        objWriter.WriteLine("<?xml-stylesheet type=""text/xsl"" href=""" & FileXslnoPtah & """?>")
        objWriter.WriteLine(node.ToXml())
        objWriter.Close()
        objWriter.Dispose()
    End Sub
    Friend Sub Save_Html(ByRef file As String) ' écriture dans un fichier html 
        Dim MaChemin As New CX_node
        Dim MyFileNumber As Integer = FreeFile()
        Dim Ligne As String = ""
        ' Wraps the output of node.ToHTM in a page that links dddStyle.css by a relative name.
        Dim objWriter As New System.IO.StreamWriter(file, False, System.Text.Encoding.UTF8)
        objWriter.WriteLine("<HTML>")
        objWriter.WriteLine("<HEAD>")
        objWriter.WriteLine("<link rel=""stylesheet"" href=""dddStyle.css"" type=""Text/css"">")
        objWriter.WriteLine("</HEAD>")
        objWriter.WriteLine("<BODY>")
        objWriter.WriteLine(node.ToHTM(""))
        objWriter.WriteLine("</BODY>")
        objWriter.WriteLine("</HTML>")
        objWriter.Close()
        objWriter.Dispose()
    End Sub
    Friend Sub Save_Xsl(ByRef file As String) ' écriture dans un fichier xsl 
        Dim MaChemin As New CX_node
        Dim MyFileNumber As Integer = FreeFile()
        Dim Ligne As String = ""
        Dim objWriter As New System.IO.StreamWriter(file, False, System.Text.Encoding.UTF8)
        objWriter.WriteLine("<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"">")
        objWriter.WriteLine("<xsl:template match=""/""> " & vbCrLf)
        objWriter.WriteLine("<HTML>")
        objWriter.WriteLine("<HEAD>")
        objWriter.WriteLine("<link rel=""stylesheet"" href=""dddStyle.css"" type=""Text/css""/>")
        objWriter.WriteLine("<script language=""javascript"" src=""ctr.js""> ")
        objWriter.WriteLine("</script>")
        objWriter.WriteLine("</HEAD>")
        objWriter.WriteLine("<BODY>")
        objWriter.WriteLine("<form name=""form"" method=""POST"">")
        ' The root template hands processing to elements named like the tree's root; the templates
        ' from node.ToXsl follow in the same stylesheet.
        objWriter.WriteLine("<xsl:apply-templates select=""" & node.name & """/>")
        objWriter.WriteLine("</form>")
        objWriter.WriteLine("</BODY>")
        objWriter.WriteLine("</HTML>")
        objWriter.WriteLine("</xsl:template>" & vbCrLf)
        objWriter.WriteLine(node.ToXsl("", 0))
        objWriter.WriteLine("</xsl:stylesheet>")
        objWriter.Close()
        objWriter.Dispose()
    End Sub
End Class
