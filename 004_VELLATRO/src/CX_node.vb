' Holds a tree of named elements, each with an optional text value, a collection of attribute
' objects and ordered child nodes, and renders it as XML, as an HTML listing or as an XSL
' stylesheet that builds an editing form. Trees are built top-down with Add, which links each
' child back to its parent. Lookups compare names ignoring case and surrounding spaces; XPath
' ignores case but not spaces. The three renderers recurse over Nodes in collection order and pass
' down the slash-joined path of ancestor names; ToXsl also threads one counter through the whole
' walk to number the form fields.
Option Strict Off 
Option Explicit On 
Public Class CX_node
    ''' <summary>
    ''' Items are late-bound objects that are expected to expose name, value and ToXml. Collections
    ''' are 1-based, so every loop starts at 1.
    ''' </summary>
    Public Attributs As New Collection
    Public Nodes As New Collection
    ''' <summary>
    ''' Add sets this to the creating node. It stays Nothing for a root and for the detached node
    ''' that Fieldnode returns when nothing matches.
    ''' </summary>
    Public ParentNode As Object = Nothing

    Private c_name As String
    Private c_Ligne As String
    Private c_value As String
    Private c_Attribut As String
    Private c_chemin As String

    Private Sub Class_Terminate_Renamed()
        Nodes = Nothing
    End Sub

    Property name() As String
        Get
            Return c_name
        End Get
        Set(ByVal Value As String)
            c_name = Value
        End Set
    End Property

    Property value() As String
        Get
            Return c_value
        End Get
        Set(ByVal Value As String)
            c_value = Value
        End Set
    End Property

    Property chemin() As String
        Get
            Return c_chemin
        End Get
        Set(ByVal Value As String)
            c_chemin = Value
        End Set
    End Property


    ' on fournit un nouveau nom de noeud 
    Friend Function Add(ByRef nom As String) As CX_node
        ' The child is appended after any existing children, so duplicate names are kept in
        ' insertion order. It is returned so the caller can fill it.
        Dim Node_ As New CX_node

        Node_.name = nom
        Node_.ParentNode = Me
        Nodes.Add(Node_)
        Add = Node_
    End Function

    ''' <summary>
    ''' Splits the path with TraitementLigne and matches elements 2 to UBound against successive
    ''' child levels; element 1 is never compared. Example with UBound 4: the first call advances mi
    ''' to 2 and matches children against element 2. The recursion matches their children against
    ''' element 3. The next call, where 3 &lt; 3 fails, returns the children named like element 4.
    ''' Every matching branch is followed, so results are flattened in child order, and no match
    ''' gives an empty collection.
    ''' </summary>
    Function XPath(ByVal chemin As String, Optional ByVal mi As Short = 1) As Collection
        Dim col_ As New Collection
        Dim k As Short
        Dim j As Short
        Dim E(1) As Short
        Dim i As Short
        Dim ColRetour As New Collection
        Dim arrayTmp
        arrayTmp = TraitementLigne(chemin, "/")
        ' A single-element path selects the node itself.
        If UBound(arrayTmp) = 1 Then
            col_.Add((Me))
            XPath = col_
            col_ = Nothing
            Exit Function
        End If
        ' More segments remain after the next one, so the code descends into every matching child.
        If mi < UBound(arrayTmp) - 1 Then
            mi = mi + 1
            k = 0
            For j = 1 To Nodes.Count
                If UCase(Nodes.Item(j).name) = UCase(arrayTmp(mi)) Then
                    k = j
                    ' E starts with bounds 0 to 1, so the first match lands in E(1) and each match
                    ' grows the array by one. The indices read are 1 to UBound(E) - 1, one per
                    ' match, and E(0) is never used.
                    E(UBound(E)) = k
                    ReDim Preserve E(UBound(E) + 1)
                End If
            Next j
            For i = 1 To UBound(E) - 1
                ColRetour = Nodes.Item(E(i)).XPath(chemin, mi)
                For j = 1 To ColRetour.Count
                    col_.Add(ColRetour.Item(j))
                Next
            Next i
            XPath = col_
        Else
            ' On the last segment, the matching children themselves form the result.
            k = 0
            j = 1
            Do While j <= Nodes.Count
                If UCase(Nodes.Item(j).name) = UCase(arrayTmp(mi + 1)) Then
                    k = j
                    col_.Add(Nodes.Item(k))
                End If
                j = j + 1
            Loop
            XPath = col_
            col_ = Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds the element text recursively, appending each attribute's own ToXml output right after
    ''' the name. An element with neither value nor children is closed in place as "&lt;name/&gt;".
    ''' A name containing "?" is closed with " ?&gt;" and gets no end tag, so its children follow it
    ''' directly.
    ''' </summary>
    Function ToXml() As String
        Dim ch As String
        Dim k As Short
        ch = "<" + c_name
        For k = 1 To Attributs.Count
            ch = ch & Attributs.Item(k).ToXml
        Next k
        If c_value = "" And Nodes.Count = 0 Then
            ch = ch & "/>" & vbCrLf
        Else
            If InStr(1, c_name, "?") > 0 Then
                ch = ch & " ?>" & vbCrLf
            Else
                ch = ch & ">" & vbCrLf
            End If
            If c_value <> "" Then
                ch = ch & vbTab & vbTab & c_value & vbCrLf
            End If
            ' A child that has children gets one tab and a leaf gets two. Only the first line of
            ' each child's text gets this indent.
            For k = 1 To Nodes.Count
                If Nodes.Item(k).Nodes.Count > 0 Then
                    ch = ch & vbTab & Nodes.Item(k).ToXml
                Else
                    ch = ch & vbTab & vbTab & Nodes.Item(k).ToXml
                End If
            Next k
            If InStr(1, c_name, "?") = 0 Then
                ch = ch & vbTab & vbTab & "</" & c_name & ">" & vbCrLf
            End If
        End If
        ToXml = ch
    End Function

    ''' <summary>
    ''' The loop does not stop on a hit, so the value of the last matching attribute wins. With no
    ''' match the result is "".
    ''' </summary>
    Function FieldAttribut(ByRef nomAttrib As String) _
    As String
        Dim i As Short
        FieldAttribut = ""
        For i = 1 To Attributs.Count
            If Trim(UCase(Attributs.Item(i).name)) _
            = Trim(UCase(nomAttrib)) Then
                FieldAttribut = Attributs.Item(i).value
            End If
        Next i
    End Function

    ''' <summary>
    ''' As in FieldAttribut, the last matching child wins.
    ''' </summary>
    Function Fieldnode(ByRef Nomnode As String) As CX_node
        Dim i As Short
        Fieldnode = Nothing
        For i = 1 To Nodes.Count
            If Trim(UCase(Nodes.Item(i).name)) _
            = Trim(UCase(Nomnode)) Then
                Fieldnode = Nodes.Item(i)
            End If
        Next i
        ' With no match, a fresh node with empty name and value is returned instead of Nothing, so
        ' callers can read its members without a null check. It is not added to Nodes.
        If Fieldnode Is Nothing Then
            Fieldnode = New CX_node
        End If
    End Function

    ''' <summary>
    ''' Returns every matching child in collection order. With no match it returns an empty
    ''' collection, not Nothing.
    ''' </summary>
    Function Fieldsnodes(ByRef Nomnode As String) _
    As Collection
        Dim Col_ As New Collection
        Dim i As Short
        For i = 1 To Nodes.Count
            If Trim(UCase(Nodes.Item(i).name)) _
            = Trim(UCase(Nomnode)) Then
                Col_.Add(Nodes.Item(i))
            End If
        Next i
        Fieldsnodes = Col_
        Col_ = Nothing
    End Function

    ''' <summary>
    ''' Overwrites only name and value; children, attributes and parent are untouched.
    ''' </summary>
    Sub SetValues(ByRef Nomnode As String, _
    ByRef valeurnode As String)
        c_name = Nomnode
        c_value = valeurnode
    End Sub

    ''' <summary>
    ''' Updates every attribute with a matching name. When none matches, nothing is added.
    ''' </summary>
    Sub SetFieldAttribut(ByRef nomAttrib As String, _
    ByRef value As String)
        Dim i As Short
        For i = 1 To Attributs.Count
            If Trim(UCase(Attributs.Item(i).name)) _
            = Trim(UCase(nomAttrib)) Then
                Attributs.Item(i).value = value
            End If
        Next i
    End Sub

    ''' <summary>
    ''' A node with children writes its name, its full path and a table of the children whose
    ''' trimmed value is not empty; a leaf writes nothing itself. Every child is then visited with
    ''' the path extended by this node's name. Example: root "a" called with "" shows "/a", and its
    ''' child "b" shows "/a/b".
    ''' </summary>
    Function ToHTM(ByVal chemin As String) As String
        Dim ch As String
        Dim k As Short
        ToHTM = ""
        If Nodes.Count <= 0 Then
            ch = ""
        Else
            ch = ch & "<br>"
            ch = ch & "<li>" & c_name & vbCrLf
            ch = ch & " <br>" & chemin & "/" & c_name & "<br>" & vbCrLf
            ch = ch & "<Table border=1>" & vbCrLf
            ch = ch & "<tr>  <td>  </td> <td> <b> Variable </B>     </td> " & _
                "<td> <b>  Valeur </b> </td>  </tr>" & vbCrLf
            For k = 1 To Nodes.Count
                If Trim(Nodes.Item(k).value) <> "" Then
                    ch = ch & "<tr>  <td>            </td> <td> " & Nodes.Item(k).name & " </td> <td> " & Nodes.Item(k).value & "    </td> </tr>" & vbCrLf
                End If
            Next k
            ch = ch & "</Table>" & vbCrLf
        End If
        For k = 1 To Nodes.Count
            If Nodes.Item(k).Nodes.Count > 0 Then
                ch = ch & "<ul>" & vbCrLf
            End If
            ch = ch & Nodes.Item(k).ToHTM(chemin & "/" & c_name)
            If Nodes.Item(k).Nodes.Count > 0 Then
                ch = ch & "</ul>" & vbCrLf
            End If
        Next k
        ToHTM = ch
    End Function

    ''' <summary>
    ''' Emits one xsl:template, matched on the name, for each node with children. Each childless
    ''' child gets a row with a text input named "X" plus cpt and a checkbox valued cpt. cpt is
    ''' ByRef and rises by one per row across the whole recursion, so field numbers never repeat.
    ''' Starting at 0 with two leaves gives X0 and X1, and the caller then holds 2.
    ''' </summary>
    Function ToXsl(ByVal chemin As String, ByRef cpt As Integer) As String
        Dim ch As String
        Dim k As Short
        ' on prend que la première valeur 
        ToXsl = ""
        If Nodes.Count <= 0 Then
            ch = ""
        Else
            ch = ch & "<xsl:template match=" & Chr(34) & c_name & Chr(34) & "> " & vbCrLf
            ch = ch & "<br/>" & vbCrLf
            ' The <li> wrapper is added only for more than one child, and it is closed under the
            ' same test.
            If Nodes.Count > 1 Then
                ch = ch & "<li>" & vbCrLf
            End If
            ch = ch & " <br/>" & chemin & "/" & c_name & "<br/>" & vbCrLf
            ch = ch & "<table border=" & Chr(34) & "1" & Chr(34) & ">" & vbCrLf

            ch = ch & "<tr>  <td>  </td> <td> <b> Variable </b>     </td> <td> <b>  Valeur </b> </td> <td align=" & Chr(34) & "center" & Chr(34) & " > <b>  Modification </b> </td>  </tr>" & vbCrLf

            For k = 1 To Nodes.Count
                If Nodes.Item(k).Nodes.Count <= 0 Then
                    ch = ch & "<tr>  <td>            </td> <td>" & Nodes.Item(k).name & "</td><td>  <xsl:value-of select=" & Chr(34) & Nodes.Item(k).name & Chr(34) & _
                       "/> </td> "

                    ch = ch & "<td>        <xsl:element name=" & Chr(34) & "input" & Chr(34) & "> " & vbCrLf
                    ch = ch & "<xsl:attribute name=" & Chr(34) & "TYPE" & Chr(34) & " >TEXT</xsl:attribute>" & vbCrLf
                    ch = ch & "<xsl:attribute name=" & Chr(34) & "name" & Chr(34) & ">X" & cpt & "</xsl:attribute>" & vbCrLf
                    ch = ch & "<xsl:attribute name=" & Chr(34) & "value" & Chr(34) & "> <xsl:value-of select=" & Chr(34) & Nodes.Item(k).name & Chr(34) & "/> </xsl:attribute> " & vbCrLf
                    ch = ch & "<xsl:attribute name=" & Chr(34) & "onchange" & Chr(34) & ">Text1_onclick(" & cpt & ",this.uniqueID ,this.uniqueNumber,this.sourceIndex )</xsl:attribute> " & vbCrLf
                    ch = ch & "</xsl:element> </td>"

                    ch = ch & "<td>        <xsl:element name=" & Chr(34) & "input" & Chr(34) & "> " & vbCrLf
                    ch = ch & "<xsl:attribute name=" & Chr(34) & "TYPE" & Chr(34) & " >CHECKBOX</xsl:attribute>" & vbCrLf
                    ch = ch & "<xsl:attribute name=" & Chr(34) & "name" & Chr(34) & ">C</xsl:attribute> " & vbCrLf
                    ch = ch & "<xsl:attribute name=" & Chr(34) & "value" & Chr(34) & ">" & cpt & "</xsl:attribute> " & vbCrLf
                    ch = ch & "<xsl:attribute name=" & Chr(34) & "title" & Chr(34) & ">" & Nodes.Item(k).name & "</xsl:attribute> " & vbCrLf
                    ch = ch & "</xsl:element> </td>"
                    ch = ch & "</tr> " & vbCrLf
                    cpt = cpt + 1
                End If
            Next k
            ch = ch & "</table>" & vbCrLf
            ch = ch & "<br/>" & vbCrLf

            ch = ch & "<table border=" & Chr(34) & "0" & Chr(34) & ">" & vbCrLf
            ch = ch & "<tr> <td width=" & Chr(34) & "70%" & Chr(34) & "></td><td>"
            ch = ch & "  <xsl:element name=" & Chr(34) & "input" & Chr(34) & "> " & vbCrLf
            ch = ch & "<xsl:attribute name=" & Chr(34) & "TYPE" & Chr(34) & " >SUBMIT</xsl:attribute>" & vbCrLf
            ch = ch & "<xsl:attribute name=" & Chr(34) & "value" & Chr(34) & ">Modifier</xsl:attribute> " & vbCrLf
            ch = ch & "<xsl:attribute name=" & Chr(34) & "onclick" & Chr(34) & ">return Button1_onclick()</xsl:attribute> " & vbCrLf
            ch = ch & "</xsl:element> "
            ch = ch & "</td></tr> " & vbCrLf
            ch = ch & "</table>" & vbCrLf
            ' A child with children gets apply-templates when it is first or its name differs from
            ' the previous sibling's. A run of same-named siblings therefore gets one call, which
            ' in XSL selects all of them.
            For k = 1 To Nodes.Count
                If Nodes.Item(k).Nodes.Count > 0 Then
                    If k = 1 Then
                        ch = ch & "<xsl:apply-templates select=" & Chr(34) & Nodes.Item(k).name & Chr(34) & "/>" & vbCrLf
                    ElseIf k > 1 And Nodes.Item(k - 1).name <> Nodes.Item(k).name Then
                        ch = ch & "<ul>" & vbCrLf
                        ch = ch & "<xsl:apply-templates select=" & Chr(34) & Nodes.Item(k).name & Chr(34) & "/>" & vbCrLf
                        ch = ch & "</ul>" & vbCrLf
                    End If
                End If
            Next k
            If Nodes.Count > 1 Then
                ch = ch & "</li>" & vbCrLf
            End If
            ch = ch & "</xsl:template>" & vbCrLf
        End If
        ' The same first-of-a-run rule decides recursion, so only the first node of each run
        ' shapes its template and uses up cpt. Only the immediate predecessor is compared, so a
        ' name that recurs after a different sibling is processed again.
        For k = 1 To Nodes.Count
            If k = 1 Then

                ch = ch & Nodes.Item(k).ToXsl(chemin & "/" & c_name, cpt)
            ElseIf k > 1 And Nodes.Item(k - 1).name <> Nodes.Item(k).name Then
                ch = ch + Nodes.Item(k).ToXsl(chemin & "/" & c_name, cpt)
            End If
        Next k
        ToXsl = ch
    End Function
End Class
