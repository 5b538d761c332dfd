''' <summary>
''' Holds the figures of one baie (name, type codes, Aparoi, orientation, the Sw/Tl pairs, the
''' masque angles, U and b) and copies them to and from a CX_node tree. FromXML fills every private
''' field from the named children of a given node. ToXml builds a new node named BAIE that has one
''' child per field, so it writes out the same set of values that FromXML reads. The public ratio
''' fields stay outside that tree. New sets both ratios to 1, and m_AU multiplies them with Aparoi,
''' U and b.
''' </summary>
Public Class VELLATRO_BAIE_PROJET

    Private c_name As String

    Private c_Aparoi As Double

    Private c_ori As Short

    Private c_Sw_1 As Double

    Private c_Tl_1 As Double

    Private c_Sw_2 As Double

    Private c_Tl_2 As Double

    Private c_Sw_3_ref As Double

    Private c_Tl_3_ref As Double


    Private c_Anglemph As Double

    Private c_Angleml As Double

    Private c_IBR As Short

    Private c_Ori_masque_oph As Short


    'baie_type

    Private c_U As Double
    Private c_b As Double
    Private c_Type_baie_ref As Short        '0=vitré simple un vitrage = sans_store;  1= vitré simple avec double vitrage = sans_store;  2= vitré double avec double vitrage = sans_store

    Private c_Type_baie As Short            '0=""; 1= avec_fenetre_a_1_vantail; 2=avec_fenetre_a_2_vantaux; 4 =avec_porte_fenetre_a_1_vantail; 8 =avec_porte_fenetre_a_2_vantaux

    Private c_Sw_1_ref As Double


    Private c_Tl_1_ref As Double


    Private c_Sw_2_ref As Double


    Private c_Tl_2_ref As Double


    ''' <summary>
    ''' Each property below reads and writes its private field directly, with no range check or
    ''' conversion, so any value set here goes unchanged into ToXml and m_AU.
    ''' </summary>
    Property name() As String
        Get
            Return c_name
        End Get
        Set(ByVal value As String)
            c_name = value
        End Set
    End Property

    Property Type_baie() As Short
        Get
            Return c_Type_baie
        End Get
        Set(ByVal value As Short)
            c_Type_baie = value
        End Set
    End Property
    Property Type_baie_ref() As Short
        Get
            Return c_Type_baie_ref
        End Get
        Set(ByVal value As Short)
            c_Type_baie_ref = value
        End Set
    End Property

    Property Aparoi() As Double
        Get
            Return c_Aparoi
        End Get
        Set(ByVal value As Double)
            c_Aparoi = value
        End Set
    End Property

    Property ori() As Short
        Get
            Return c_ori
        End Get
        Set(ByVal value As Short)
            c_ori = value

        End Set
    End Property

    Property Ori_masque_oph() As Short
        Get
            Return c_Ori_masque_oph
        End Get
        Set(ByVal value As Short)
            c_Ori_masque_oph = value

        End Set
    End Property

    Property IBR() As Short
        Get
            Return c_IBR
        End Get
        Set(ByVal value As Short)
            c_IBR = value

        End Set
    End Property


    Property Sw_1() As Double
        Get
            Return c_Sw_1
        End Get
        Set(ByVal value As Double)
            c_Sw_1 = value

        End Set
    End Property

    Property Tl_1() As Double
        Get
            Return c_Tl_1
        End Get
        Set(ByVal value As Double)
            c_Tl_1 = value

        End Set
    End Property

    Property Sw_2() As Double
        Get
            Return c_Sw_2
        End Get
        Set(ByVal value As Double)
            c_Sw_2 = value

        End Set
    End Property

    Property Tl_2() As Double
        Get
            Return c_Tl_2
        End Get
        Set(ByVal value As Double)
            c_Tl_2 = value

        End Set
    End Property

    Property Sw_3_ref() As Double
        Get
            Return c_Sw_3_ref
        End Get
        Set(ByVal value As Double)
            c_Sw_3_ref = value

        End Set
    End Property

    Property Tl_3_ref() As Double
        Get
            Return c_Tl_3_ref
        End Get
        Set(ByVal value As Double)
            c_Tl_3_ref = value

        End Set
    End Property


    Property Anglemph() As Double
        Get
            Return c_Anglemph
        End Get
        Set(ByVal value As Double)
            c_Anglemph = value

        End Set
    End Property

    Property Angleml() As Double
        Get
            Return c_Angleml
        End Get
        Set(ByVal value As Double)
            c_Angleml = value

        End Set
    End Property


    Property U() As Double
        Get
            Return c_U
        End Get
        Set(ByVal value As Double)
            c_U = value

        End Set
    End Property

    Property b() As Double
        Get
            Return c_b
        End Get
        Set(ByVal value As Double)
            c_b = value

        End Set
    End Property

    Property Sw_1_ref() As Double
        Get
            Return c_Sw_1_ref
        End Get
        Set(ByVal value As Double)
            c_Sw_1_ref = value

        End Set
    End Property


    Property Tl_1_ref() As Double
        Get
            Return c_Tl_1_ref
        End Get
        Set(ByVal value As Double)
            c_Tl_1_ref = value

        End Set
    End Property

    Property Sw_2_ref() As Double
        Get
            Return c_Sw_2_ref
        End Get
        Set(ByVal value As Double)
            c_Sw_2_ref = value

        End Set
    End Property

    Property Tl_2_ref() As Double
        Get
            Return c_Tl_2_ref
        End Get
        Set(ByVal value As Double)
            c_Tl_2_ref = value

        End Set
    End Property



    ''' <summary>
    ''' Fills each field from the child of node found under its key. Before Val runs, Double fields
    ''' have commas replaced by dots, because Val only accepts a dot as the decimal separator. For
    ''' example, "1,25" becomes "1.25" and reads as 1.25, where Val("1,25") alone would give 1. Val
    ''' returns 0 for empty or non-numeric text, so such a value is stored as 0 rather than raising
    ''' an error.
    ''' </summary>
    Friend Sub FromXML(ByRef node As CX_node)
        With node
            ' The name is stored as the raw text, with no conversion.
            c_name = .Fieldnode("Name").value
            ' Short fields skip the comma replacement, so Val stops at a comma: "2,5" gives 2. The
            ' Double from Val is then converted to Short, and any value outside -32768..32767
            ' throws OverflowException.
            c_Type_baie = Val(.Fieldnode("Type_baie").value)
            c_Type_baie_ref = Val(.Fieldnode("Type_baie_ref").value)
            c_Aparoi = Val(Replace(.Fieldnode("Aparoi").value, ",", "."))
            c_ori = Val(.Fieldnode("ori").value)

            c_Sw_1 = Val(Replace(.Fieldnode("Sw_1").value, ",", "."))
            c_Tl_1 = Val(Replace(.Fieldnode("Tl_1").value, ",", "."))
            c_Sw_2 = Val(Replace(.Fieldnode("Sw_2").value, ",", "."))
            c_Tl_2 = Val(Replace(.Fieldnode("Tl_2").value, ",", "."))

            c_Sw_3_ref = Val(Replace(.Fieldnode("Sw_3_ref").value, ",", "."))
            c_Tl_3_ref = Val(Replace(.Fieldnode("Tl_3_ref").value, ",", "."))
            'masque solaire
            c_Anglemph = Val(Replace(.Fieldnode("Anglemph").value, ",", "."))
            c_Angleml = Val(Replace(.Fieldnode("Angleml").value, ",", "."))
            c_Ori_masque_oph = Val(.Fieldnode("Ori_masque_oph").value)

            c_IBR = Val(.Fieldnode("IBR").value)
            ' U and b feed m_AU directly, so if either text is empty or not numeric, m_AU returns
            ' 0.
            c_U = Val(Replace(.Fieldnode("U").value, ",", "."))
            c_b = Val(Replace(.Fieldnode("b").value, ",", "."))
            c_Sw_1_ref = Val(Replace(.Fieldnode("Sw_1_ref").value, ",", "."))
            c_Tl_1_ref = Val(Replace(.Fieldnode("Tl_1_ref").value, ",", "."))
            c_Sw_2_ref = Val(Replace(.Fieldnode("Sw_2_ref").value, ",", "."))
            c_Tl_2_ref = Val(Replace(.Fieldnode("Tl_2_ref").value, ",", "."))

        End With

    End Sub


    ''' <summary>
    ''' Builds a fresh node named BAIE and adds one child per field, each holding its key and value
    ''' text. Numbers go through Str, which always writes a dot as the decimal separator and puts a
    ''' leading space before non-negative values, so 1.25 becomes " 1.25". Val in FromXML skips that
    ''' space and reads the dot, so the value is read back as 1.25 whatever the locale. The ratio
    ''' fields are not written, so an object loaded through FromXML keeps the ratios it already had,
    ''' which are 1 after New.
    ''' </summary>
    Friend Function ToXml() As CX_node
        Dim node As New CX_node

        With node
            .name = "BAIE"

            'c_name
            .Nodes.Add(New CX_node)
            ' Adding a child and then indexing by Count reaches the child just added. This relies
            ' on Nodes being indexed from 1, and the same pattern repeats for every child below.
            .Nodes(.Nodes.Count).SetValues("Name", c_name)
            'Type_baie
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Type_baie", Str(c_Type_baie))
            'c_Type_baie_ref
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Type_baie_ref", Str(c_Type_baie_ref))

            'Aparoi
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Aparoi", Str(c_Aparoi))
            'U
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("U", Str(c_U))
            'b
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("b", Str(c_b))
            'ori
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("ori", Str(c_ori))

            'Sw_1
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Sw_1", Str(c_Sw_1))
            'Tl_1
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Tl_1", Str(c_Tl_1))

            'Sw_2
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Sw_2", Str(c_Sw_2))
            'Tl_2
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Tl_2", Str(c_Tl_2))

            'Sw_3_ref
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Sw_3_ref", Str(c_Sw_3_ref))
            'Tl_3_ref
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Tl_3_ref", Str(c_Tl_3_ref))

            'Anglemph
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Anglemph", Str(c_Anglemph))
            'Angleml
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Angleml", Str(c_Angleml))
            'Ori_masque_oph
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Ori_masque_oph", Str(c_Ori_masque_oph))

            'IBR
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("IBR", Str(c_IBR))

            'c_Sw_1_ref
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Sw_1_Ref", Str(c_Sw_1_ref))
            'c_Tl_1_ref
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Tl_1_Ref", Str(c_Tl_1_ref))
            'c_Sw_2_ref
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Sw_2_Ref", Str(c_Sw_2_ref))
            'c_Tl_2_ref
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Tl_2_Ref", Str(c_Tl_2_ref))
        End With

        Return node
    End Function

    ''' <summary>
    ''' Returns the product of Aparoi, U, b and both ratios. With the ratios at their default of 1,
    ''' Aparoi 12, U 2.5 and b 0.8 give 12 × 2.5 × 0.8 = 24. Setting fT_ratio_baie_ver to 0.5 then
    ''' halves the result to 12. Any factor at 0 makes the result 0.
    ''' </summary>
    Friend Function m_AU() As Double
        Return Aparoi * U * fT_ratio_baie_ver * c_b * fT_ratio_baie_hor

    End Function
    Friend Sub Clear()

    End Sub
    '///facteur de type de baie avec et sans fenetre 
    Public fT_Type_paroi As Short
    ''' <summary>
    ''' Public factors of m_AU that callers set directly. Because New starts them at 1, m_AU equals
    ''' Aparoi × U × b until a caller changes them.
    ''' </summary>
    Public fT_ratio_baie_ver As Double
    Public fT_ratio_baie_hor As Double

    ''' <summary>
    ''' Without this step both ratios would keep the Double default of 0, and m_AU would return 0
    ''' for every baie.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        fT_ratio_baie_ver = 1
        fT_ratio_baie_hor = 1

    End Sub
    ''' <summary>
    ''' This is the only constructor shown, so every new instance gets both ratios set to 1 before
    ''' any call to m_AU.
    ''' </summary>
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

End Class
