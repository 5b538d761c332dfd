Public Class VELLATRO_EMISSION
    ''' <summary>
    ''' Fields with the c_ prefix hold the configured emitter data that FromXML reads and ToXml
    ''' writes. The public fT_ and fI_ fields are working values that the calculation sets and
    ''' resets, and they are never written to XML.
    ''' </summary>
    Private c_name As String
    Private c_Type_emetteur_ch As Short
    Private c_Type_emetteur_fr As Short
    Private c_TypeRegulation_fr As Short
    Private c_id_DAV As Short
    Private c_ratio_emission_ch As Double
    Private c_ratio_emission_fr As Double
    Private c_Dtvsch As Double
    Private c_Dtvsfr As Double
    Private c_Dtvtch As Double
    Private c_Dtvtfr As Double
    Private c_Xb As Double
    Private c_Type_Gest_Ventilateur As Short
    Private c_ventilateur_PUIS As Double
    Private c_reseau As VELLATRO_RESEAU_EAU_EMETTEUR
    Private c_vspatiale_ch As Short
    Private c_vspatiale_fr As Short
    Private c_vtemporelle_ch As Short
    Private c_vtemporelle_fr As Short
    Private c_hauteur_locaux As Short


    ''' <summary>
    ''' fT_Dtvsch to fT_Dtvtfr are working copies, separate from the configured c_Dtvs and c_Dtvt
    ''' values. The constructor and Clear set them to 0, and nothing shown copies the configured
    ''' values into them.
    ''' </summary>
    Public fT_Dtvsch As Double
    Public fT_Dtvtch As Double

    Public fT_Dtvsfr As Double
    Public fT_Dtvtfr As Double

    Public fI_PsensREF As Double
    Public fI_PsensCHA As Double

    Public fI_PsensREFreq As Double
    Public fI_PsensCHAreq As Double

    Public fI_QmarecircBatt As Double

    Public fI_Pventil As Double

    Public fI_Tsat_fr As Double
    Public fi_Wsat As Double
    Public fI_Platent As Double

    ''' <summary>
    ''' fT_cle_bat and fT_cle_Zone are the building and zone keys that
    ''' m_Calcul_Mensuelle_Emission_aux uses to file results. They must be set before it runs.
    ''' </summary>
    Public fT_cle_bat As Short

    Public fT_cle_Zone As Short
    Public fT_ventilateur_PUIS As Double
    Private fT_H_gr As Double

    Public Property name() As String
        Get
            Return c_name
        End Get
        Set(ByVal Value As String)
            c_name = Value
        End Set
    End Property

   

    Public Property Type_emetteur_ch() As Short
        Get
            Return c_Type_emetteur_ch
        End Get
        Set(ByVal Value As Short)
            c_Type_emetteur_ch = Value
        End Set
    End Property

    Public Property Type_emetteur_fr() As Short
        Get
            Return c_Type_emetteur_fr
        End Get
        Set(ByVal Value As Short)
            c_Type_emetteur_fr = Value
        End Set
    End Property

    Public Property variation_temporelle_ch() As Short
        Get
            Return c_vtemporelle_ch
        End Get
        Set(ByVal Value As Short)
            c_vtemporelle_ch = Value
        End Set
    End Property

    Public Property variation_temporelle_fr() As Short
        Get
            Return c_vtemporelle_fr
        End Get
        Set(ByVal Value As Short)
            c_vtemporelle_fr = Value
        End Set
    End Property

    Public Property classe_variation_spatiale_ch() As Short
        Get
            Return c_vspatiale_ch
        End Get
        Set(ByVal Value As Short)
            c_vspatiale_ch = Value
        End Set
    End Property

    Public Property classe_variation_spatiale_fr() As Short
        Get
            Return c_vspatiale_fr
        End Get
        Set(ByVal Value As Short)
            c_vspatiale_fr = Value
        End Set
    End Property

    Public Property hauteur_locaux() As Short
        Get
            Return c_hauteur_locaux
        End Get
        Set(ByVal Value As Short)
            c_hauteur_locaux = Value
        End Set
    End Property

    Public Property TypeRegulation_fr() As Short
        Get
            Return c_TypeRegulation_fr
        End Get
        Set(ByVal Value As Short)
            c_TypeRegulation_fr = Value
        End Set
    End Property

    Public Property Type_Gest_Ventilateur() As Short
        Get
            Return c_Type_Gest_Ventilateur
        End Get
        Set(ByVal Value As Short)
            c_Type_Gest_Ventilateur = Value
        End Set
    End Property


    Public Property ventilateur_PUIS() As Double
        Get
            Return c_ventilateur_PUIS
        End Get
        Set(ByVal Value As Double)
            c_ventilateur_PUIS = Value
        End Set
    End Property

    Public Property Xb() As Double
        Get
            Return c_Xb
        End Get
        Set(ByVal Value As Double)
            c_Xb = Value
        End Set
    End Property

    Public Property ratio_emission_ch() As Double
        Get
            Return c_ratio_emission_ch
        End Get
        Set(ByVal Value As Double)
            c_ratio_emission_ch = Value
        End Set
    End Property

    Public Property ratio_emission_fr() As Double
        Get
            Return c_ratio_emission_fr
        End Get
        Set(ByVal Value As Double)
            c_ratio_emission_fr = Value
        End Set
    End Property
    Public Property Dtvsch() As Double
        Get
            Return c_Dtvsch
        End Get
        Set(ByVal Value As Double)
            c_Dtvsch = Value
        End Set
    End Property
    Public Property Dtvtch() As Double
        Get
            Return c_Dtvtch
        End Get
        Set(ByVal Value As Double)
            c_Dtvtch = Value
        End Set
    End Property

    Public Property Dtvsfr() As Double
        Get
            Return c_Dtvsfr
        End Get
        Set(ByVal Value As Double)
            c_Dtvsfr = Value
        End Set
    End Property

    Public Property Dtvtfr() As Double
        Get
            Return c_Dtvtfr
        End Get
        Set(ByVal Value As Double)
            c_Dtvtfr = Value
        End Set
    End Property

    Public Property id_DAV() As Short
        Get
            Return c_id_DAV
        End Get
        Set(ByVal Value As Short)
            c_id_DAV = Value
        End Set
    End Property

    Public Property RESEAU() As VELLATRO_RESEAU_EAU_EMETTEUR
        Get
            Return c_reseau
        End Get
        Set(ByVal Value As VELLATRO_RESEAU_EAU_EMETTEUR)
            c_reseau = Value
        End Set
    End Property
    ''' <summary>
    ''' Fields are read by name, so their order in the node does not matter. Val returns 0 for an
    ''' empty or non-numeric value and ignores leading blanks. Val reads only "." as the decimal
    ''' mark, so commas are turned into dots first: "2,5" becomes "2.5" and reads as 2.5.
    ''' </summary>
    Friend Sub FromXML(ByRef node As CX_node)
        With node
            c_name = .Fieldnode("Name").value
            ' Val returns a Double, and storing it in a Short rounds it. A value outside the Short
            ' range raises an overflow error.
            c_Type_emetteur_fr = Val(.Fieldnode("Type_emetteur_fr").value)
            c_Type_emetteur_ch = Val(.Fieldnode("Type_emetteur_ch").value)
            c_TypeRegulation_fr = Val(.Fieldnode("TypeRegulation_fr").value)
            c_Type_Gest_Ventilateur = Val(.Fieldnode("Type_Gest_Ventilateur").value)
            c_ratio_emission_ch = Val(Replace(.Fieldnode("Ratio_emission_ch").value, ",", "."))
            c_ratio_emission_fr = Val(Replace(.Fieldnode("Ratio_emission_fr").value, ",", "."))
            c_vspatiale_ch = Val(.Fieldnode("classe_variation_spatiale_ch").value)
            c_Dtvsch = Val(Replace(.Fieldnode("Dtvsch").value, ",", "."))
            c_vspatiale_fr = Val(.Fieldnode("classe_variation_spatiale_fr").value)
            c_Dtvsfr = Val(Replace(.Fieldnode("Dtvsfr").value, ",", "."))
            c_vtemporelle_ch = Val(.Fieldnode("variation_temporelle_ch").value)
            c_Dtvtch = Val(Replace(.Fieldnode("Dtvtch").value, ",", "."))
            c_vtemporelle_fr = Val(.Fieldnode("variation_temporelle_fr").value)
            c_Dtvtfr = Val(Replace(.Fieldnode("Dtvtfr").value, ",", "."))

            ' Hauteur_locaux has no comma replacement. A text such as "2,5" reads as 2 because Val
            ' stops at the comma.
            c_hauteur_locaux = Val(.Fieldnode("Hauteur_locaux").value)
            c_Xb = Val(Replace(.Fieldnode("Xb").value, ",", "."))
            c_ventilateur_PUIS = Val(Replace(.Fieldnode("ventilateur_PUIS").value, ",", "."))
            c_id_DAV = Val(.Fieldnode("id_DAV").value)
            Dim res As New CX_node
            ' The distribution network is read only when the returned node carries that name,
            ' compared without case. Otherwise the emission has no network (error 16).
            res = .Fieldnode("RESEAU_DISTRIBUTION")
            ' The name is upper-cased before comparing, so a node named "Reseau_Distribution" is
            ' also accepted. c_reseau.FromXML fills the object that already exists, so it relies
            ' on c_reseau still holding an instance, which the constructor provides.
            If UCase(res.name) = "RESEAU_DISTRIBUTION" Then
                c_reseau.FromXML(res)
                res = Nothing
            Else
                c_reseau = Nothing
            End If
        End With
    End Sub
    ''' <summary>
    ''' Child nodes are appended in a fixed order, and each new one is filled through
    ''' res.Nodes(res.Nodes.Count) because the collection is 1-based and the last index is the node
    ''' just added.
    ''' </summary>
    Friend Function ToXml() As CX_node
        Dim res As New CX_node
        res.name = "EMISSION"
        res.Nodes.Add(New CX_node)
        res.Nodes(res.Nodes.Count).SetValues("Name", c_name)
        res.Nodes.Add(New CX_node)
        res.Nodes(res.Nodes.Count).SetValues("Type_emetteur_ch", CStr(c_Type_emetteur_ch))
        res.Nodes.Add(New CX_node)
        res.Nodes(res.Nodes.Count).SetValues("Type_emetteur_fr", CStr(c_Type_emetteur_fr))
        res.Nodes.Add(New CX_node)
        ' Str always writes "." as the decimal mark and puts a leading space before a non-negative
        ' number, so 2.5 is written as " 2.5". FromXML reads this back through Val, which skips
        ' the space. CStr is used only for Short fields, which have no decimal part.
        res.Nodes(res.Nodes.Count).SetValues("Type_Gest_Ventilateur", Str(c_Type_Gest_Ventilateur))
        res.Nodes.Add(New CX_node)
        res.Nodes(res.Nodes.Count).SetValues("TypeRegulation_fr", Str(c_TypeRegulation_fr))
        res.Nodes.Add(New CX_node)
        res.Nodes(res.Nodes.Count).SetValues("Ratio_emission_ch", Str(c_ratio_emission_ch))
        res.Nodes.Add(New CX_node)
        res.Nodes(res.Nodes.Count).SetValues("Ratio_emission_fr", Str(c_ratio_emission_fr))

        res.Nodes.Add(New CX_node)
        res.Nodes(res.Nodes.Count).SetValues("classe_variation_spatiale_ch", CStr(c_vspatiale_ch))
        res.Nodes.Add(New CX_node)
        res.Nodes(res.Nodes.Count).SetValues("Dtvsch", Str(c_Dtvsch))
        res.Nodes.Add(New CX_node)
        res.Nodes(res.Nodes.Count).SetValues("classe_variation_spatiale_fr", CStr(c_vspatiale_fr))
        res.Nodes.Add(New CX_node)
        res.Nodes(res.Nodes.Count).SetValues("Dtvtch", Str(c_Dtvtch))
        res.Nodes.Add(New CX_node)
        res.Nodes(res.Nodes.Count).SetValues("variation_temporelle_ch", CStr(c_vtemporelle_ch))
        res.Nodes.Add(New CX_node)
        res.Nodes(res.Nodes.Count).SetValues("Dtvsfr", Str(c_Dtvsfr))
        res.Nodes.Add(New CX_node)
        res.Nodes(res.Nodes.Count).SetValues("variation_temporelle_fr", CStr(c_vtemporelle_fr))
        res.Nodes.Add(New CX_node)
        res.Nodes(res.Nodes.Count).SetValues("Dtvtfr", Str(c_Dtvtfr))

        res.Nodes.Add(New CX_node)
        res.Nodes(res.Nodes.Count).SetValues("Hauteur_locaux", CStr(c_hauteur_locaux))
        res.Nodes.Add(New CX_node)
        res.Nodes(res.Nodes.Count).SetValues("Xb", Str(c_Xb))
        res.Nodes.Add(New CX_node)
        res.Nodes(res.Nodes.Count).SetValues("ventilateur_PUIS", Str(c_ventilateur_PUIS))
        res.Nodes.Add(New CX_node)
        res.Nodes(res.Nodes.Count).SetValues("id_DAV", Str(c_id_DAV))
        Dim node As New CX_node
        ' When there is no network, no RESEAU_DISTRIBUTION child is written, and FromXML then sets
        ' c_reseau to Nothing on reload.
        If Not c_reseau Is Nothing Then
            node.name = "RESEAU_DISTRIBUTION"
            ' The node is replaced by the result of c_reseau.ToXml, so the element's name comes
            ' from that method. For FromXML to find the network again, that name must read
            ' RESEAU_DISTRIBUTION when compared without case.
            node = c_reseau.ToXml
            res.Nodes.Add(node)
        End If
        Return res
    End Function
    ''' <summary>
    ''' The network object is created here so that FromXML can fill it. All numeric configuration
    ''' and working deviations start at 0.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        c_reseau = New VELLATRO_RESEAU_EAU_EMETTEUR
        c_ratio_emission_ch = 0
        c_ratio_emission_fr = 0
        fT_Dtvsch = 0
        fT_Dtvsfr = 0
        fT_Dtvtch = 0
        fT_Dtvtfr = 0
        c_Dtvsch = 0
        c_Dtvsfr = 0
        c_Dtvtch = 0
        c_Dtvtfr = 0

        c_Xb = 0
        c_ventilateur_PUIS = 0
        c_Type_emetteur_fr = 0
        c_Type_emetteur_ch = 0
        c_TypeRegulation_fr = 0
        c_id_DAV = 0
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' The same fI_Pventil value is added once to the zone's fan electricity and once to each of
    ''' two building synthesis totals. It therefore appears in both synthesis lines, and calling
    ''' this twice in a step counts it twice.
    ''' </summary>
    Friend Sub m_Calcul_Mensuelle_Emission_aux()
        With VELLATRO_BIBLIO.OUT
            .Add_Watt_zone(fT_cle_bat, fT_cle_Zone, .p_Ventilateurs, .e_Elec, fI_Pventil)
            .Add_synthese_Watt(fT_cle_bat, .synt_conso_aux_autres, fI_Pventil)
            .Add_synthese_Watt(fT_cle_bat, .synt_conso_vent_locaux, fI_Pventil)

        End With
    End Sub
    ''' <summary>
    ''' Only the latent, sensible and fan powers of the current step are reset here. The requested
    ''' powers, the recirculation flow and the saturation values keep their values until Clear. The
    ''' network, if any, is reset with them.
    ''' </summary>
    Friend Sub m_INIT_Pas_En_Cours()
        fI_Platent = 0
        fI_PsensREF = 0
        fI_PsensCHA = 0
        fI_Pventil = 0
        If Not c_reseau Is Nothing Then c_reseau.m_INIT_Pas_En_Cours()
    End Sub
    ''' <summary>
    ''' Copies the configured fan power into the working value used during calculation. The
    ''' configured value itself is left unchanged.
    ''' </summary>
    Friend Sub m_INIT_Emetteur()
        fT_ventilateur_PUIS = c_ventilateur_PUIS
    End Sub
    Private Sub Class_Terminate_Renamed()
        c_reseau = Nothing
    End Sub
    ''' <summary>
    ''' Resets the working results and the building key. fT_cle_Zone, fT_ventilateur_PUIS and every
    ''' configured c_ field keep their values, and the network is cleared too when present.
    ''' </summary>
    Friend Sub Clear()
        fT_Dtvsch = 0
        fT_Dtvtch = 0
        fT_Dtvsfr = 0
        fT_Dtvtfr = 0

        fI_PsensREF = 0
        fI_PsensCHA = 0

        fI_PsensREFreq = 0
        fI_PsensCHAreq = 0

        fI_QmarecircBatt = 0

        fI_Pventil = 0

        fI_Tsat_fr = 0
        fi_Wsat = 0
        fI_Platent = 0

        fT_cle_bat = 0
        If Not c_reseau Is Nothing Then c_reseau.Clear()
    End Sub
End Class

Public Class VELLATRO_EMISSIONS
    ''' <summary>
    ''' List is a VB Collection with 1-based positions. Removing an item shifts every later item
    ''' down by one.
    ''' </summary>
    Private List As Collection
    Public ReadOnly Property Count() As Short
        Get
            Return List.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Object) As VELLATRO_EMISSION
        Get
            Dim n As Short
            'If index is a number, then ....
            If IsNumeric(index) Then
                n = CShort(index)
                ' Otherwise return the item from the collection.
            Else
                n = GetByName(CStr(index))
            End If

            ' Bounds are checked here, so a position outside 1..Count, or a name that GetByName
            ' cannot find (it returns 0), gives Nothing instead of an error from the Collection.
            If (n > 0) And (n <= List.Count) Then
                Item = List.Item(n)
            Else
                Return Nothing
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
    ''' This is a case-insensitive linear search that stops at the first match, so with duplicate
    ''' names the earliest one wins. It returns 0 for an empty list or for no match. For names "A"
    ''' and "b" and index "B", it finds the match at i = 2 and returns 2.
    ''' </summary>
    Private Function GetByName(ByVal index As String) As Short
        Dim i As Short
        Dim pos As Short
        pos = 0
        If List.Count = 0 Then
            GetByName = pos
            Exit Function
        End If
        Do
            i = i + 1
            ' Me.Item is called with a numeric i, so it takes the position branch and does not
            ' call back into GetByName.
            If LCase(Me.Item(i).name) = LCase(index) Then
                pos = i
            End If
        Loop Until pos > 0 Or i = List.Count
        GetByName = pos
    End Function

    ''' <summary>
    ''' The object is stored as given, with no check for a duplicate name or for a reference that is
    ''' already in the list.
    ''' </summary>
    Public Sub Add(ByRef MyEMISSION As VELLATRO_EMISSION)
        List.Add(MyEMISSION)
    End Sub

    Public Sub Remove(ByVal index As Object)
        Dim n As Short 'generic collection index
        'If index is a number, then ....
        If IsNumeric(index) Then
            n = CShort(index)
        Else
            n = GetByName(CStr(index))
        End If

        ' An unknown name or a position out of range is ignored without an error.
        If (n > 0) And (n <= List.Count) Then
            List.Remove(n)
        End If

    End Sub

    ''' <summary>
    ''' Each emission's EMISSION node is added in list order. Only the child nodes are filled, and
    ''' the returned node's own name is not set here.
    ''' </summary>
    Friend Function ToXml() As CX_node
        Dim i As Short
        Dim res As New CX_node
        For i = 1 To List.Count()
            res.Nodes.Add(List.Item(i).ToXml)
        Next
        Return res
    End Function
    ''' <summary>
    ''' Appends to the list without clearing it. Item(List.Count) is the emitter just added. Nodes
    ''' is a 1-based collection.
    ''' </summary>
    Friend Sub FromXML(ByVal Nodes As Collection)
        Dim i As Short
        ' The loop counter starts at 0 while the source collection is 1-based, hence Nodes.Item(i
        ' + 1). Each emission is built with the constructor first, so its network object exists
        ' before its FromXML runs.
        For i = 0 To Nodes.Count - 1
            List.Add(New VELLATRO_EMISSION)
            Me.Item(List.Count).FromXML(Nodes.Item(i + 1))
        Next i
    End Sub
End Class
