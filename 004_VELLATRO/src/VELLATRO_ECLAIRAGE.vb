''' <summary>
''' Describes one lighting entry: a name, power, area share, access and management codes, and the
''' working factors fT_C1, fT_Einatref and fT_C34ref. Only the five private c_ fields go through
''' ToXml and FromXML; the public fT_ fields are never saved. m_init_eclairage fills the fT_ factors
''' from c_Gestion_Eclairage and fT_Usage, so fT_Usage must be set before it is called. Clear resets
''' only the fT_ fields and leaves the saved values untouched.
''' </summary>
Public Class VELLATRO_ECLAIRAGE
    Private c_Pecl As Double
    Private c_Part_Surfacique_Ecl As Double
    Private c_Acces_E_N As Short
    Private c_Gestion_Eclairage As Short
    Private c_name As String
    Public fT_C1 As Double 'taux d’utilisation  (réduction du temps de fonctionnement)   lié au gestionnaire d’énergie  (C1 = 1,0  si pas de gestion)
    Public fT_Einatref As Double ' Wh (# 0,5 W/m²) énergie d'éclairage naturel annuelle de référence  (déterminée par l’analyse lumineuse). 
    Public fT_C34ref As Double 'taux d'utilisation qui prend en compte l'intégration de la lumière du jour (déterminée par l’analyse lumineuse).  (C3/4 = 1,0 si pas d’éclairage naturel)
    ''' <summary>
    ''' Starts at 0 because it is never set here, and any value below 3 triggers the override in
    ''' m_init_eclairage.
    ''' </summary>
    Public fT_Usage As Short
    Public Property name() As String
        Get
            name = c_name
        End Get
        Set(ByVal value As String)
            c_name = value
        End Set
    End Property
    Public Property Pecl As Double
        Get
            Return c_Pecl
        End Get
        Set(value As Double)
            c_Pecl = value
        End Set
    End Property
    Public Property Part_Surfacique_Ecl As Double
        Get
            Return c_Part_Surfacique_Ecl
        End Get
        Set(value As Double)
            c_Part_Surfacique_Ecl = value
        End Set
    End Property
    Public Property Acces_E_N As Short
        Get
            Return c_Acces_E_N
        End Get
        Set(value As Short)
            c_Acces_E_N = value
        End Set
    End Property

    Public Property Gestion_Eclairage As Short
        Get
            Return c_Gestion_Eclairage
        End Get
        Set(value As Short)
            c_Gestion_Eclairage = value
        End Set
    End Property
    Private Sub Class_Initialize_Renamed()
        fT_C1 = 0
        fT_Einatref = 0
        fT_C34ref = 0
    End Sub
    Sub New()
        Call Class_Initialize_Renamed()

    End Sub
    Friend Function ToXml() As CX_node
        Dim Node As New CX_node
        Node.name = "ECLAIRAGE"
        ' Indexing Nodes by its own Count relies on Nodes being 1-based, so that index always
        ' names the child added just before it.
        Node.Nodes.Add(New CX_node)
        Node.Nodes(Node.Nodes.Count).SetValues("Name", c_name)
        Node.Nodes.Add(New CX_node)
        ' Str always writes a period as the decimal mark, and it adds a leading space before a
        ' non-negative number, e.g. 3 becomes " 3".
        Node.Nodes(Node.Nodes.Count).SetValues("Pecl", Str(c_Pecl))
        Node.Nodes.Add(New CX_node)
        Node.Nodes(Node.Nodes.Count).SetValues("Part_Surfacique_Ecl", Str(c_Part_Surfacique_Ecl))
        Node.Nodes.Add(New CX_node)
        Node.Nodes(Node.Nodes.Count).SetValues("Acces_E_N", Str(c_Acces_E_N))
        Node.Nodes.Add(New CX_node)
        Node.Nodes(Node.Nodes.Count).SetValues("Gestion_Eclairage", Str(c_Gestion_Eclairage))

        Return Node
    End Function

    Friend Sub FromXML(ByRef node As CX_node)
        c_name = node.Fieldnode("Name").value
        ' Val only accepts a period as the decimal mark, so a comma written by hand or by another
        ' locale is turned into a period first; "12,5" would otherwise read as 12.
        c_Pecl = Val (Replace(node.Fieldnode("Pecl").value,",","."))
        c_Part_Surfacique_Ecl= Val (Replace(node.Fieldnode("Part_Surfacique_Ecl").value,",","."))
        ' Val skips the leading space that Str wrote, so " 3" reads back as 3.
        c_Acces_E_N = val(node.Fieldnode("Acces_E_N").value)
        c_Gestion_Eclairage = val(node.Fieldnode("Gestion_Eclairage").value)

    End Sub

    Public Sub m_init_eclairage()
        ' Codes 1–3 share fT_Einatref 700 and fT_C34ref 0.3, and codes 4–5 share 500 and 0.1; only
        ' fT_C1 differs within each group. Any other code leaves the three factors as they were,
        ' which is 0 after construction or Clear.
        Select Case c_Gestion_Eclairage
            Case Is = 1
                fT_C1 = 0.9
                fT_Einatref = 700
                fT_C34ref = 0.3
            Case Is = 2
                fT_C1 = 0.7
                fT_Einatref = 700
                fT_C34ref = 0.3
            Case Is = 3
                fT_C1 = 0.8
                fT_Einatref = 700
                fT_C34ref = 0.3
            Case Is = 4
                fT_C1 = 0.9
                fT_Einatref = 500
                fT_C34ref = 0.1
            Case Is = 5
                fT_C1 = 0.7
                fT_Einatref = 500
                fT_C34ref = 0.1
        End Select

        ' This block runs after the Select, so it overrides every code. For example, Gestion 4
        ' with fT_Usage 5 gives 0.9, 500 and 0.1, but with fT_Usage 1 it gives 0.9, 200 and 0.05.
        ' It also rewrites both saved codes to 1, and a later ToXml writes those values.
        If fT_Usage < 3 Then 'maison d'habitation
            fT_Einatref = 200
            fT_C34ref = 0.05
            fT_C1 = 0.9
            c_Gestion_Eclairage = 1
            c_Acces_E_N = 1
        End If

    End Sub

    ''' <summary>
    ''' Also sets fT_Usage back to 0, so the next m_init_eclairage applies the low-usage override
    ''' unless fT_Usage is set again.
    ''' </summary>
    Friend Sub Clear()
        fT_C1 = 0
        fT_Einatref = 0
        fT_C34ref = 0
        fT_Usage = 0
    End Sub
End Class
