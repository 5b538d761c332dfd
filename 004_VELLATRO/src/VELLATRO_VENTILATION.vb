' Stores the inputs of one ventilation system, reads them from and writes them to a CX_node tree,
' and turns them into specific air flows and a natural or hybrid duct flow. m_Init must run first,
' after the caller has set the public working fields such as fT_Usage, ft_Hz, fI_roair, fI_Ti and
' fI_pib. It picks coefficients from gestion, Composant_ventilation and usage, fills the
' specific-flow fields for residential or non-residential buildings, and for types 7 and 8
' prepares the duct geometry. m_Débit_conduit_Qmcondalg then solves the duct pressure balance
' FVNAT for the flow with the root finder ZBRENFVNAT, using the extractor curve read by m_DPext.
' Clear sets the computed state back to zero without touching the stored inputs.
Imports System.Math
''' <summary>
''' Only the c_ backing fields are written by ToXml and read by FromXML. The fT_, ft_, fI_ and fi_
''' fields in the region below are working values of the calculation and are never saved.
''' </summary>
Public Class VELLATRO_VENTILATION

    Private c_name As String
    Public Property name() As String
        Get
            name = c_name
        End Get
        Set(ByVal Value As String)
            c_name = Value
        End Set
    End Property
    ''' <summary>
    ''' m_Q4pa_v reads this value: 1, 2 and 3 select distinct leakage values for residential use,
    ''' and 5 selects the higher value for other uses.
    ''' </summary>
    Private c_Indicateur_etancheite As Short
    Public Property Indicateur_etancheite() As Short
        Get
            Indicateur_etancheite = c_Indicateur_etancheite
        End Get
        Set(ByVal Value As Short)
            c_Indicateur_etancheite = Value
        End Set
    End Property
    ''' <summary>
    ''' Chooses the branch in m_Init when systeme_ventilation is not 1: 5 to 8 for residential use,
    ''' 1 to 4 otherwise. The hygienic-flow functions also branch on it, and
    ''' m_Gestion_Ventilation_Hybride acts only on 8.
    ''' </summary>
    Private c_Type_ventilation As Short
    Public Property Type_ventilation() As Short
        Get
            Type_ventilation = c_Type_ventilation
        End Get
        Set(ByVal Value As Short)
            c_Type_ventilation = Value
        End Set
    End Property
    ''' <summary>
    ''' Chooses the conventional coefficient set. Codes 1 to 11 are handled by the residential
    ''' routine, 12 to 14 by the non-residential one, and code 13 also by m_Smea_conv. m_Q4pa_v
    ''' gives residential leakage only for codes below 12.
    ''' </summary>
    Private c_type_ventilation_initiale As Short
    Public Property type_ventilation_initiale() As Short
        Get
            type_ventilation_initiale = c_type_ventilation_initiale
        End Get
        Set(ByVal Value As Short)
            c_type_ventilation_initiale = Value
        End Set
    End Property
    ''' <summary>
    ''' A value of 1 takes the conventional path that is computed from Agr_v. Any other value uses
    ''' the entered nominal flows, Meagr_v, and the Type_ventilation branches.
    ''' </summary>
    Private c_systeme_ventilation As Short
    Public Property systeme_ventilation() As Short
        Get
            systeme_ventilation = c_systeme_ventilation
        End Get
        Set(ByVal Value As Short)
            c_systeme_ventilation = Value
        End Set
    End Property
    ''' <summary>
    ''' Multiplies every conventional flow. For non-residential initial types 13 and 14 it is also
    ''' divided back out to get the per-unit rate.
    ''' </summary>
    Private c_Agr_v As Double
    Public Property Agr_v() As Double
        Get
            Agr_v = c_Agr_v
        End Get
        Set(ByVal Value As Double)
            c_Agr_v = Value
        End Set
    End Property
    ''' <summary>
    ''' Copied into fT_Meagr_v only when systeme_ventilation is not 1. Otherwise m_Smea_conv sets
    ''' that field from a table.
    ''' </summary>
    Private c_Meagr_v As Double
    Public Property Meagr_v() As Double
        Get
            Meagr_v = c_Meagr_v
        End Get
        Set(ByVal Value As Double)
            c_Meagr_v = Value
        End Set
    End Property
    Private c_b_equiv_v As Double
    Public Property b_equiv_v() As Double
        Get
            b_equiv_v = c_b_equiv_v
        End Get
        Set(ByVal Value As Double)
            c_b_equiv_v = Value
        End Set
    End Property


    ''' <summary>
    ''' The peak and base pairs are averaged over a 168-hour week, with fT_Dugb (or fT_Dugbh for
    ''' type 8) hours at peak and the rest at base.
    ''' </summary>
    Private c_QvRep_pointe As Double
    Public Property QvRep_pointe() As Double
        Get
            QvRep_pointe = c_QvRep_pointe
        End Get
        Set(ByVal Value As Double)
            c_QvRep_pointe = Value
        End Set
    End Property
    Private c_QvRep_base As Double
    Public Property QvRep_base() As Double
        Get
            QvRep_base = c_QvRep_base
        End Get
        Set(ByVal Value As Double)
            c_QvRep_base = Value
        End Set
    End Property
    Private c_QvSou_pointe As Double
    Public Property QvSou_pointe() As Double
        Get
            QvSou_pointe = c_QvSou_pointe
        End Get
        Set(ByVal Value As Double)
            c_QvSou_pointe = Value
        End Set
    End Property

    Private c_QvSou_base As Double
    Public Property QvSou_base() As Double
        Get
            QvSou_base = c_QvSou_base
        End Get
        Set(ByVal Value As Double)
            c_QvSou_base = Value
        End Set
    End Property
    ''' <summary>
    ''' The bouche flows feed fT_QV_BOUCHEEQ for types 7 and 8. Their weekly average, plus leakage,
    ''' sets the scale of the bouche pressure loss in FVNAT.
    ''' </summary>
    Private c_QvBou_base As Double
    Public Property QvBou_base() As Double
        Get
            QvBou_base = c_QvBou_base
        End Get
        Set(ByVal Value As Double)
            c_QvBou_base = Value
        End Set
    End Property
    Private c_QvBou_pointe As Double
    Public Property QvBou_pointe() As Double
        Get
            QvBou_pointe = c_QvBou_pointe
        End Get
        Set(ByVal Value As Double)
            c_QvBou_pointe = Value
        End Set
    End Property

    ''' <summary>
    ''' Nominal occupied and unoccupied flows are used by non-residential types 1, 2 and 4 and by
    ''' the hygienic-flow functions.
    ''' </summary>
    Private c_QvaNomSou_occ As Double
    Public Property QvaNomSou_occ() As Double
        Get
            QvaNomSou_occ = c_QvaNomSou_occ
        End Get
        Set(ByVal Value As Double)
            c_QvaNomSou_occ = Value
        End Set
    End Property
    Private c_QvaNomSou_inoc As Double
    Public Property QvaNomSou_inoc() As Double
        Get
            QvaNomSou_inoc = c_QvaNomSou_inoc
        End Get
        Set(ByVal Value As Double)
            c_QvaNomSou_inoc = Value
        End Set
    End Property
    Private c_QvaNomRep_occ As Double
    Public Property QvaNomRep_occ() As Double
        Get
            QvaNomRep_occ = c_QvaNomRep_occ
        End Get
        Set(ByVal Value As Double)
            c_QvaNomRep_occ = Value
        End Set
    End Property

    Private c_QvaNomRep_inoc As Double
    Public Property QvaNomRep_inoc() As Double
        Get
            QvaNomRep_inoc = c_QvaNomRep_inoc
        End Get
        Set(ByVal Value As Double)
            c_QvaNomRep_inoc = Value
        End Set
    End Property
    ''' <summary>
    ''' The maxi, mini and mini_inoc flows are used only by non-residential type 3, where the
    ''' extraction values copy the supply values.
    ''' </summary>
    Private c_QvaNomSou_maxi As Double
    Public Property QvaNomSou_maxi() As Double
        Get
            QvaNomSou_maxi = c_QvaNomSou_maxi
        End Get
        Set(ByVal Value As Double)
            c_QvaNomSou_maxi = Value
        End Set
    End Property

    Private c_QvaNomSou_mini As Double
    Public Property QvaNomSou_mini() As Double
        Get
            QvaNomSou_mini = c_QvaNomSou_mini
        End Get
        Set(ByVal Value As Double)
            c_QvaNomSou_mini = Value
        End Set
    End Property
    Private c_QvaNomSou_mini_inoc As Double
    Public Property QvaNomSou_mini_inoc() As Double
        Get
            QvaNomSou_mini_inoc = c_QvaNomSou_mini_inoc
        End Get
        Set(ByVal Value As Double)
            c_QvaNomSou_mini_inoc = Value
        End Set
    End Property

    ''' <summary>
    ''' In m_Init, values 0 to 2 choose the weekly peak hours fT_Dugb, and values 3 to 6 choose the
    ''' reduction coefficient fT_crdbnr.
    ''' </summary>
    Private c_gestion As Short
    Public Property gestion() As Double
        Get
            gestion = c_gestion
        End Get
        Set(ByVal Value As Double)
            c_gestion = Value
        End Set
    End Property
    ''' <summary>
    ''' m_Calcul_Cdep maps 0 to 1.1, 1 to 1.25, and 2 to the entered cdep.
    ''' </summary>
    Private c_Composant_ventilation As Short
    Public Property Composant_ventilation() As Short
        Get
            Composant_ventilation = c_Composant_ventilation
        End Get
        Set(ByVal Value As Short)
            c_Composant_ventilation = Value
        End Set
    End Property

    ''' <summary>
    ''' Peak hours per week, used as fT_Dugb when gestion is 2.
    ''' </summary>
    Private c_Dugd As Double
    Public Property Dugd() As Double
        Get
            Dugd = c_Dugd
        End Get
        Set(ByVal Value As Double)
            c_Dugd = Value
        End Set
    End Property
    Private c_Id_CTA As Short

    Public Property Id_CTA() As Short
        Get
            Id_CTA = c_Id_CTA
        End Get
        Set(ByVal Value As Short)
            c_Id_CTA = Value
        End Set
    End Property
    ''' <summary>
    ''' Reduction coefficient used as fT_crdbnr when gestion is 6.
    ''' </summary>
    Private c_crdbnr As Double
    Public Property crdbnr() As Double
        Get
            crdbnr = c_crdbnr
        End Get
        Set(ByVal Value As Double)
            c_crdbnr = Value
        End Set
    End Property
    ''' <summary>
    ''' Overflow coefficient used as ft_Cdep when Composant_ventilation is 2.
    ''' </summary>
    Private c_cdep As Double
    Public Property cdep() As Double
        Get
            cdep = c_cdep
        End Get
        Set(ByVal Value As Double)
            c_cdep = Value
        End Set
    End Property
    ''' <summary>
    ''' Together with PerimetreCond it gives the equivalent diameter 4·A/P in INIT_VNAT_HYBRIDE. The
    ''' perimeter also scales the leakage term fT_MFUITES.
    ''' </summary>
    Private c_AireCond As Double
    Public Property AireCond() As Double
        Get
            AireCond = c_AireCond
        End Get
        Set(ByVal Value As Double)
            c_AireCond = Value
        End Set
    End Property

    Private c_PerimetreCond As Double
    Public Property PerimetreCond() As Double
        Get
            PerimetreCond = c_PerimetreCond
        End Get
        Set(ByVal Value As Double)
            c_PerimetreCond = Value
        End Set
    End Property
    ''' <summary>
    ''' The solved flow is for one duct. m_Débit_conduit_Qmcondalg multiplies it by this count.
    ''' </summary>
    Private c_NbConduit As Short

    Public Property NbConduit() As Short
        Get
            NbConduit = c_NbConduit
        End Get
        Set(ByVal Value As Short)
            c_NbConduit = Value
        End Set
    End Property
    ''' <summary>
    ''' Index into VELLATRO_BIBLIO.CST.Kres, shifted by one, so 0 reads element 1.
    ''' </summary>
    Private c_Type_reseau As Short
    Public Property Type_reseau() As Short
        Get
            Type_reseau = c_Type_reseau
        End Get
        Set(ByVal Value As Short)
            c_Type_reseau = Value
        End Set
    End Property
    ''' <summary>
    ''' LHE and LHP are averaged into the equivalent duct height fT_HCONDEQ.
    ''' </summary>
    Private c_LHE As Double
    Public Property LHE() As Double
        Get
            LHE = c_LHE
        End Get
        Set(ByVal Value As Double)
            c_LHE = Value
        End Set
    End Property
    Private c_LHP As Double
    Public Property LHP() As Double
        Get
            LHP = c_LHP
        End Get
        Set(ByVal Value As Double)
            c_LHP = Value
        End Set
    End Property
    ''' <summary>
    ''' The value -1 asks INIT_VNAT_HYBRIDE to derive the driving height. Any other value is used as
    ''' entered.
    ''' </summary>
    Private c_HMOT As Double
    Public Property HMOT() As Double
        Get
            HMOT = c_HMOT
        End Get
        Set(ByVal Value As Double)
            c_HMOT = Value
        End Set
    End Property

    ''' <summary>
    ''' Divides the curve speeds. Each point of VitesseConduit is scaled by CLIMAT.Ve / VeRef before
    ''' it is compared with a duct speed.
    ''' </summary>
    Private c_VeRef As Double
    Public Property VeRef() As Double
        Get
            VeRef = c_VeRef
        End Get
        Set(ByVal Value As Double)
            c_VeRef = Value
        End Set
    End Property
    ''' <summary>
    ''' Quadratic loss coefficient. It applies above the extractor curve's last point and sets where
    ''' m_VCONDMAX ends the curve.
    ''' </summary>
    Private c_DZeta As Double
    Public Property DZeta() As Double
        Get
            DZeta = c_DZeta
        End Get
        Set(ByVal Value As Double)
            c_DZeta = Value
        End Set
    End Property
    ''' <summary>
    ''' Kept as text. m_Init parses it with Chaine2matrice into the array of pressure coefficients,
    ''' which is indexed in parallel with the speed array.
    ''' </summary>
    Private c_CextRef As String
    Public Property CextRef() As String
        Get
            CextRef = c_CextRef
        End Get
        Set(ByVal Value As String)
            c_CextRef = Value
        End Set
    End Property
    ''' <summary>
    ''' Kept as text and parsed into the speed array. Its upper bound becomes ft_nb_point, the
    ''' number of curve points.
    ''' </summary>
    Private c_VitesseConduit As String
    Public Property VitesseConduit() As String
        Get
            VitesseConduit = c_VitesseConduit
        End Get
        Set(ByVal Value As String)
            c_VitesseConduit = Value
        End Set
    End Property

    ''' <summary>
    ''' Vhyb and Thyb are the wind and outdoor-temperature thresholds tested by
    ''' m_Gestion_Ventilation_Hybride.
    ''' </summary>
    Private c_vhyb As Double
    Public Property Vhyb() As Double
        Get
            Vhyb = c_vhyb
        End Get
        Set(ByVal Value As Double)
            c_vhyb = Value
        End Set
    End Property
    Private c_Thyb As Double
    Public Property Thyb() As Double
        Get
            Thyb = c_Thyb
        End Get
        Set(ByVal Value As Double)
            c_Thyb = Value
        End Set
    End Property

    ''' <summary>
    ''' Zeroes a subset of the stored inputs and counters. Fields not listed keep their .NET
    ''' defaults: 0 for numbers and Nothing for strings and Object.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        c_Id_CTA = 0

        c_Agr_v = 0
        c_Meagr_v = 0
        fI_clerep = 0
        fI_clesou = 0

        fT_Q4pa_v = 0

        c_QvRep_pointe = 0
        c_QvRep_base = 0
        c_QvSou_pointe = 0
        c_QvSou_base = 0
        c_QvaNomSou_occ = 0
        c_QvaNomSou_inoc = 0
        c_QvaNomRep_occ = 0
        c_QvaNomRep_inoc = 0
        c_Dugd = 0
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Each numeric field has its commas replaced by periods before Val, because Val reads only a
    ''' period as the decimal mark and stops at the first character it cannot read. For example,
    ''' "1,25" becomes "1.25" and then 1.25, while a bare "1,25" would give 1. An empty value gives
    ''' 0.
    ''' </summary>
    Friend Sub FromXML(ByRef node As CX_node)
        c_name = node.Fieldnode("Name").value
        c_Id_CTA = Val(Replace(node.Fieldnode("Id_CTA").value, ",", "."))
        c_Type_ventilation = Val(Replace(node.Fieldnode("type_ventilation").value, ",", "."))
        c_Meagr_v = Val(Replace(node.Fieldnode("Meagr_v").value, ",", "."))
        c_b_equiv_v = Val(Replace(node.Fieldnode("b_equiv_v").value, ",", "."))
        c_Agr_v = Val(Replace(node.Fieldnode("Agr_v").value, ",", "."))
        c_QvRep_pointe = Val(Replace(node.Fieldnode("QvRep_pointe").value, ",", "."))
        c_QvRep_base = Val(Replace(node.Fieldnode("QvRep_base").value, ",", "."))
        c_QvSou_pointe = Val(Replace(node.Fieldnode("QvSou_pointe").value, ",", "."))
        c_QvSou_base = Val(Replace(node.Fieldnode("QvSou_base").value, ",", "."))
        c_QvBou_pointe = Val(Replace(node.Fieldnode("QvBou_pointe").value, ",", "."))
        c_QvBou_base = Val(Replace(node.Fieldnode("QvBou_base").value, ",", "."))
        ' An empty Composant_ventilation falls back to the Composant_auto field, so either key can
        ' supply the component.
        If node.Fieldnode("Composant_ventilation").value = "" Then
            c_Composant_ventilation = Val(Replace(node.Fieldnode("Composant_auto").value, ",", "."))

        Else
            c_Composant_ventilation = Val(Replace(node.Fieldnode("Composant_ventilation").value, ",", "."))
        End If
        c_type_ventilation_initiale = Val(Replace(node.Fieldnode("type_ventilation_initiale").value, ",", "."))
        c_QvaNomSou_occ = Val(Replace(node.Fieldnode("QvaNomSou_occ").value, ",", "."))
        c_QvaNomSou_inoc = Val(Replace(node.Fieldnode("QvaNomSou_inoc").value, ",", "."))
        c_QvaNomRep_occ = Val(Replace(node.Fieldnode("QvaNomRep_occ").value, ",", "."))
        c_QvaNomRep_inoc = Val(Replace(node.Fieldnode("QvaNomRep_inoc").value, ",", "."))
        c_QvaNomSou_maxi = Val(Replace(node.Fieldnode("QvaNomSou_maxi").value, ",", "."))
        c_QvaNomSou_mini = Val(Replace(node.Fieldnode("QvaNomSou_mini").value, ",", "."))
        c_QvaNomSou_mini_inoc = Val(Replace(node.Fieldnode("QvaNomSou_mini_inoc").value, ",", "."))

        c_gestion = Val(Replace(node.Fieldnode("gestion").value, ",", "."))
        c_Dugd = Val(Replace(node.Fieldnode("Dugd").value, ",", "."))
        c_Thyb = Val(Replace(node.Fieldnode("Thyb").value, ",", "."))
        c_vhyb = Val(Replace(node.Fieldnode("vhyb").value, ",", "."))
        c_crdbnr = Val(Replace(node.Fieldnode("crdbnr").value, ",", "."))
        c_cdep = Val(Replace(node.Fieldnode("cdep").value, ",", "."))
        c_AireCond = Val(Replace(node.Fieldnode("AireCond").value, ",", "."))
        c_PerimetreCond = Val(Replace(node.Fieldnode("PerimetreCond").value, ",", "."))
        c_NbConduit = Val(Replace(node.Fieldnode("NbConduit").value, ",", "."))
        c_Type_reseau = Val(Replace(node.Fieldnode("Type_reseau").value, ",", "."))
        c_HMOT = Val(Replace(node.Fieldnode("HMOT").value, ",", "."))
        c_LHE = Val(Replace(node.Fieldnode("LHE").value, ",", "."))
        c_LHP = Val(Replace(node.Fieldnode("LHP").value, ",", "."))
        c_VeRef = Val(Replace(node.Fieldnode("VeRef").value, ",", "."))

        c_DZeta = Val(Replace(node.Fieldnode("Dzeta").value, ",", "."))
        ' The two curve strings are stored unparsed. Nothing is converted until m_Init calls
        ' Chaine2matrice.
        c_CextRef = node.Fieldnode("CextRef").value
        c_VitesseConduit = node.Fieldnode("VitesseConduit").value

        c_Indicateur_etancheite = Val(Replace(node.Fieldnode("Indicateur_etancheite").value, ",", "."))
        c_systeme_ventilation = Val(Replace(node.Fieldnode("systeme_ventilation").value, ",", "."))

    End Sub
    ''' <summary>
    ''' Builds a node named VENTILATION with one child per stored input. Nodes(Nodes.Count)
    ''' addresses the child just added, so the collection is indexed from 1. Str always writes a
    ''' period as the decimal mark, with a leading space for non-negative numbers, and FromXML's Val
    ''' reads that back.
    ''' </summary>
    Friend Function ToXml() As CX_node

        '--------------------------------------------------------------------------------------
        ' ecriture des noeuds dans le fichier XML pour la sauvegarde des données
        '--------------------------------------------------------------------------------------
        ToXml = New CX_node
        ToXml.name = "VENTILATION"

        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("Id_CTA", Str(c_Id_CTA))
        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("type_ventilation", Str(c_Type_ventilation))
        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("Name", (c_name))

        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("QvRep_pointe", Str(c_QvRep_pointe))
        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("QvRep_base", Str(c_QvRep_base))

        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("QvSou_pointe", Str(c_QvSou_pointe))
        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("QvSou_base", Str(c_QvSou_base))

        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("type_ventilation_initiale", Str(c_type_ventilation_initiale))

        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("QvBou_pointe", Str(c_QvBou_pointe))
        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("QvBou_base", Str(c_QvBou_base))

        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("QvaNomSou_occ", Str(c_QvaNomSou_occ))
        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("QvaNomSou_inoc", Str(c_QvaNomSou_inoc))

        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("QvaNomRep_occ", Str(c_QvaNomRep_occ))
        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("QvaNomRep_inoc", Str(c_QvaNomRep_inoc))
        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("QvaNomSou_maxi", Str(c_QvaNomSou_maxi))
        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("QvaNomSou_mini", Str(c_QvaNomSou_mini))
        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("QvaNomSou_mini_inoc", Str(c_QvaNomSou_mini_inoc))
        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("Composant_ventilation", Str(c_Composant_ventilation))

        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("cdep", Str(c_cdep))
        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("gestion", Str(c_gestion))

        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("Dugd", Str(c_Dugd))

        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("Thyb", Str(c_Thyb))
        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("vhyb", Str(c_vhyb))

        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("crdbnr", Str(c_crdbnr))
        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("Agr_v", Str(c_Agr_v))
        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("Meagr_v", Str(c_Meagr_v))

        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("b_equiv_v", Str(c_b_equiv_v))
        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("Indicateur_etancheite", Str(c_Indicateur_etancheite))

        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("AireCond", Str(c_AireCond))
        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("PerimetreCond", Str(c_PerimetreCond))

        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("NbConduit", Str(c_NbConduit))

        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("Type_reseau", Str(c_Type_reseau))
        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("HMOT ", Str(c_HMOT))

        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("LHE", Str(c_LHE))
        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("LHP", Str(c_LHP))

        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("VeRef", Str(c_VeRef))

        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("DZeta", Str(c_DZeta))


        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("CextRef", c_CextRef)

        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("VitesseConduit", c_VitesseConduit)


        ToXml.Nodes.Add(New CX_node)
        ToXml.Nodes(ToXml.Nodes.Count).SetValues("systeme_ventilation", Str(c_systeme_ventilation))

    End Function
#Region "Variables  du module de calcul"
    'Debut de periode de bureau en heure
    Private fT_Dugbh As Short

    'Debut de periode de bureau en heure
    Private fT_Dugb As Short

    'Cœfficient de reduction de débit
    Private fT_crdbnr As Double

    'Cœfficient de dépassement des débits Cdep
    Private ft_Cdep As Double
    'ajout méthode conventionnelle
    Dim fT_Cdep_conv As Double

    ''' <summary>
    ''' ft_crdb_conv and fT_Cdep_conv are the conventional reduction and overflow coefficients, set
    ''' by the two m_METHODE routines. The regulatory flows in m_Init are their product with the
    ''' conventional flow.
    ''' </summary>
    Public ft_crdb_conv As Double

    ''' <summary>
    ''' The _conv flows are already multiplied by Agr_v. The hygienic-flow functions return them
    ''' directly when systeme_ventilation is 1.
    ''' </summary>
    Public ft_QvaSouspec_conv As Double
    Public ft_QvaRepspec_conv As Double
    Public ft_QvaRepSpec As Double
    Public fT_QvaSouSpec As Double
    Public fT_QvaRepSpec_Occ As Double
    Public fT_QvaRepSpec_Occ_conv As Double
    Public fT_QvaSouSpec_Occ As Double
    Public fT_QvaSouSpec_Occ_conv As Double

    Public fT_QvaRepSpec_Inoc As Double
    Public fT_QvaSouSpec_Inoc As Double

    Public fT_QvaRepSpec_maxi As Double
    Public fT_QvaRepSpec_mini As Double
    Public fT_QvaRepSpec_mini_inoc As Double
    Public fT_QvasouSpec_maxi As Double
    Public fT_QvasouSpec_mini As Double
    Public fT_QvasouSpec_mini_inoc As Double

    Public fT_QvaRepSpecHybride As Double

    'Débit spécifique de fenêtre
    Public fT_QvfenSou_occ As Double
    Public fT_QvfenSou_inoc As Double
    Public fT_QvfenRep_occ As Double
    Public fT_QvfenRep_inoc As Double

    ''' <summary>
    ''' Usage codes 1 and 2 take the residential paths, and every other code takes the
    ''' non-residential ones. Nothing in this class sets it apart from Clear.
    ''' </summary>
    Public fT_Usage As Short

    'Hauteur du conduit de ventilation mécanique contrôlée
    Public ft_Hz As Double
    ''' <summary>
    ''' fI_Ti, fI_pib and fI_roair are read by FVNAT, m_DPext and m_VCONDMAX, so they must hold real
    ''' values before the duct flow is solved. A zero fI_roair cancels every pressure term except
    ''' fI_pib.
    ''' </summary>
    Public fI_Ti As Double 'Température intérieure de consigne
    Public fI_pib As Double 'Pression intérieure dans le bâtiment Pascal
    Public fI_roair As Double 'Densité de l'air


    ''' <summary>
    ''' Results of the duct solve. fI_Qvcondalg is the negated total flow, fI_QvcondExt keeps only
    ''' its negative part, and fI_QvcondEnt keeps only its positive part.
    ''' </summary>
    Public fI_Qvcondalg As Double
    Public fI_QmCondalg As Double
    Public fI_QvcondExt As Double
    Public fI_QvcondEnt As Double
    Public fi_vcond As Double

    ''' <summary>
    ''' These pressure terms are overwritten on each FVNAT call. After the final call in
    ''' m_Débit_conduit_Qmcondalg they describe the chosen flow.
    ''' </summary>
    Public fi_dpcond As Double 'Perte de Charge linéique
    Public fi_dpcoude As Double 'Perte de Charge singulière
    Public fi_dpbouche As Double 'Perte de Charge de la ou des bouche(s) ou prise(s) d'air
    Public fi_dpmot As Double 'pression motrice
    Public fi_dpextr As Double 'pression de l'extracteur (perte de charge)
    ''' <summary>
    ''' Speed and pressure where the tabulated curve ends, set by m_VCONDMAX. Above this speed
    ''' m_DPext switches to the DZeta law.
    ''' </summary>
    Public fi_VCOND_max As Double
    Public fi_DPCOND_max As Double

    Public fI_clerep As Double
    Public fI_clesou As Double

    Public fI_Qvasou As Double
    Public fI_QmaSou As Double
    Public fI_Tasou As Double
    Public fI_Wasou As Double

    Public fI_Qvarep As Double
    Public fI_QmaRep As Double
    Public fi_Tarep As Double
    Public fi_Warep As Double

    ''' <summary>
    ''' Weekly-averaged bouche flow for types 7 and 8. It is added to fT_MFUITES in the denominator
    ''' of the bouche loss.
    ''' </summary>
    Public fT_QV_BOUCHEEQ As Double
    ''' <summary>
    ''' Set by m_Q4pa_v on the conventional path, and forced to 0 otherwise.
    ''' </summary>
    Public fT_Q4pa_v As Double

    ''' <summary>
    ''' fT_Meagr_v comes from m_Smea_conv or from Meagr_v. fT_P_ventil_conv is a per-unit rate times
    ''' Agr_v.
    ''' </summary>
    Public fT_Meagr_v As Double
    Public fT_P_ventil_conv As Double

    Private fT_DEQ As Double
    Private fT_Kres As Double
    ''' <summary>
    ''' Holds the array returned by Chaine2matrice. m_DPext and m_VCONDMAX index it from 1. Clear
    ''' replaces it with DBNull.Value, so m_Init must parse it again before any duct calculation.
    ''' </summary>
    Private fT_CextRef As Object
    Private fT_VitesseConduit As Object
    ''' <summary>
    ''' Upper bound of the speed array, set by m_VCONDMAX. m_DPext relies on it to stop its search
    ''' at the last curve point.
    ''' </summary>
    Private ft_nb_point As Short
    Private fT_HCONDEQ As Double
    Private fT_HMOT As Double
    Private fT_MFUITES As Double
#End Region

    ''' <summary>
    ''' For usage 1 or 2 with an initial type below 12, indicators 1, 2 and 3 give 2.5, 2 and 1.7,
    ''' and any other value gives 2.5. For residential initial types 12 and above the field keeps
    ''' its previous value. For other usages indicator 5 gives 3.5, and everything else gives 3.
    ''' </summary>
    Private Sub m_Q4pa_v()

        If fT_Usage = 1 Or fT_Usage = 2 Then

            If c_type_ventilation_initiale < 12 Then
                Select Case c_Indicateur_etancheite
                    Case 1 : fT_Q4pa_v = 2.5
                    Case 2 : fT_Q4pa_v = 2
                    Case 3 : fT_Q4pa_v = 1.7
                    Case Else : fT_Q4pa_v = 2.5
                End Select
            End If
        Else
            If c_Indicateur_etancheite = 5 Then fT_Q4pa_v = 3.5 Else fT_Q4pa_v = 3
        End If
    End Sub


    ''' <summary>
    ''' Codes outside 1 to 14 leave fT_Meagr_v unchanged. The table for code 13 uses the same usage
    ''' groups and values as the non-residential conventional multipliers.
    ''' </summary>
    Private Sub m_Smea_conv()
        Select Case c_type_ventilation_initiale

            Case 1
                fT_Meagr_v = 0

            Case 2
                fT_Meagr_v = 4

            Case 3, 4, 5, 6
                fT_Meagr_v = 2

            Case 7
                fT_Meagr_v = 1.5

            Case 8
                fT_Meagr_v = 0

            Case 9
                fT_Meagr_v = 4

            Case 10
                fT_Meagr_v = 3

            Case 11
                fT_Meagr_v = 4

            Case 12, 14
                fT_Meagr_v = 0

            Case 13
                Select Case fT_Usage

                    ' Case ranges are inclusive: usage 20 falls in 18 To 26 and gets 3, and usage
                    ' 30 falls to Case Else and also gets 3.
                    Case 3, 4, 5, 6, 8, 11, 18 To 26
                        fT_Meagr_v = 3

                    Case 7
                        fT_Meagr_v = 5

                    Case 9, 10, 12, 14 To 17, 32 To 35
                        fT_Meagr_v = 8

                    Case 13, 29
                        fT_Meagr_v = 4

                    Case 27, 28
                        fT_Meagr_v = 0.1

                    Case Else
                        fT_Meagr_v = 3

                End Select


        End Select
    End Sub


    ''' <summary>
    ''' Any component code other than 0, 1 or 2 leaves ft_Cdep at its previous value. After Clear
    ''' that value is 0, which makes every non-conventional flow multiplied by it zero.
    ''' </summary>
    Friend Sub m_Calcul_Cdep()
        'Choix de la valeur de Conduit (Cdep) pour le dimensionnement du ventilateur
        'Cdep représsente le dépassement du débit hygie

        Select Case c_Composant_ventilation
            Case 0 : ft_Cdep = 1.1
            Case 1 : ft_Cdep = 1.25
            Case 2 : ft_Cdep = c_cdep

        End Select

    End Sub
    ''' <summary>
    ''' Must run after the caller has set fT_Usage. It reads the coefficients first, then fills the
    ''' flow fields for the building type, then sets leakage and Meagr.
    ''' </summary>
    Friend Sub m_Init()

        ' Each gestion value sets only one of the two fields, and the other keeps its previous
        ' value. For example, gestion 4 leaves fT_Dugb at 0 after Clear, so the weekly averages
        ' below use only the base flows.
        Select Case c_gestion
            Case 0 : fT_Dugb = 14
            Case 1 : fT_Dugb = 7
            ' The Double Dugd is stored in the Short fT_Dugb, so fractional hours are rounded to a
            ' whole number.
            Case 2 : fT_Dugb = c_Dugd


            Case 3 : fT_crdbnr = 1
            Case 4 : fT_crdbnr = 0.9
            Case 5 : fT_crdbnr = 0.8
            Case 6 : fT_crdbnr = c_crdbnr

        End Select


        ' fT_Dugbh is set only for usages 1 and 2, and only the type 8 extraction flow reads it.
        If fT_Usage = 1 Then
            'maison 14h de bureau
            fT_Dugbh = 14
        ElseIf fT_Usage = 2 Then
            '28h de vie pour les logements 
            fT_Dugbh = 28
        End If

        ' ft_Cdep must be known before the branches below, because every non-conventional flow is
        ' multiplied by it.
        m_Calcul_Cdep()
        '
        '--- Pour les bâtiments résidentiels
        '
        If fT_Usage = 1 Or fT_Usage = 2 Then

            ' The conventional routine fills the _conv fields and coefficients. The regulatory
            ' flow is their triple product.
            If c_systeme_ventilation = 1 Then
                '-----------------------------------------------------------------------------------------------------------
                '  Calcul du débit spécifique réglementaire Qva
                '-----------------------------------------------------------------------------------------------------------

                '
                '   methode conventionnelle

                m_METHODE_BATIMENT_INITIALE_RESIDENTIEL()


                '
                '   Méthode réglementaire
                '
                fT_QvaSouSpec = ft_crdb_conv * fT_Cdep_conv * ft_QvaSouspec_conv
                ' Example: initial type 2 with Agr_v 100 gives a conventional flow of 1.2·100 =
                ' 120. Multiplying by 1.3 and 1.25 then gives 195.
                ft_QvaRepSpec = ft_crdb_conv * fT_Cdep_conv * ft_QvaRepspec_conv

                ' The curve strings are parsed here as two-column data, so m_DPext can index them
                ' later.
                fT_CextRef = VELLATRO_BIBLIO.Chaine2matrice(c_CextRef, 2)

                'vitesse des courants dans le conduit-------------------------------------
                fT_VitesseConduit = VELLATRO_BIBLIO.Chaine2matrice(c_VitesseConduit, 2)

            Else
                Select Case c_Type_ventilation

                    ' Example: peak 200, base 100, fT_Dugb 14 gives (200·14 + 100·154)/168 =
                    ' 108.33. Multiplying by ft_Cdep 1.1 gives 119.17. Supply stays 0 because this
                    ' type only extracts.
                    Case 5
                        'Système d'extraction centralisée

                        'NOUVEAU CALCUL  DU Q spécif Q spécif /p =( Qbase *(168-Dugèù) + Qpointe *Dugèù)/168
                        ft_QvaRepSpec = (c_QvRep_pointe * fT_Dugb + c_QvRep_base * (168 - fT_Dugb)) / 168

                        fT_QvaSouSpec = 0
                        ft_QvaRepSpec = ft_QvaRepSpec * ft_Cdep


                    ' The same weekly weighting and ft_Cdep factor are applied separately to the
                    ' extraction and supply pairs.
                    Case 6
                        'Soufflage et l'extraction centralisée
                        '-------------------------------------------------------------------------------------------------------------------------------------
                        '
                        'NOUVEAU CALCUL  DU Q spécif Q spécif /p =( Qbase *(168-Dugèù) + Qpointe *Dugèù)/168
                        ft_QvaRepSpec = (c_QvRep_pointe * fT_Dugb + c_QvRep_base * (168 - fT_Dugb)) / 168
                        ft_QvaRepSpec = ft_QvaRepSpec * ft_Cdep


                        '-------------------------------------------------------------------------------------------------------------------------------------
                        'NOUVEAU CALCUL  DU Q spécif Q spécif /p =( Qbase *(168-Dugèù) + Qpointe *Dugèù)/168
                        fT_QvaSouSpec = (c_QvSou_pointe * fT_Dugb + c_QvSou_base * (168 - fT_Dugb)) / 168
                        fT_QvaSouSpec = fT_QvaSouSpec * ft_Cdep


                    ' No specific extraction flow is kept. Only the bouche flow and the duct data
                    ' are prepared for the natural-draught solve.
                    Case 7
                        ' extraction générale type EAV et soufflage par entrées d'air des pièces principales ***************************************************
                        ft_QvaRepSpec = 0
                        fT_QvaRepSpecHybride = 0
                        '-------------------NOUVEAU CALCUL DU DEBIT SPECIFIQUE BOURCHE POUR LE SYSTEME HYBRIDE----------------------------------------------------
                        '                      Q spécif =(c_QvBou_pointe *Dugèù+ c_QvBou_base*(168-Dugèù))/168

                        'Q par bouche
                        fT_QV_BOUCHEEQ = (c_QvBou_pointe * fT_Dugb + c_QvBou_base * (168 - fT_Dugb)) / 168


                        'Coefficient
                        fT_Kres = VELLATRO_BIBLIO.CST.Kres(c_Type_reseau + 1)

                        fT_CextRef = VELLATRO_BIBLIO.Chaine2matrice(c_CextRef, 2)

                        'vitesse des courants dans le conduit-------------------------------------
                        fT_VitesseConduit = VELLATRO_BIBLIO.Chaine2matrice(c_VitesseConduit, 2)

                        ' This call must follow the Kres lookup, because fT_MFUITES is computed
                        ' from fT_Kres.
                        INIT_VNAT_HYBRIDE()

                    Case 8 ' extraction hybride type EAV et soufflage par entrées d'air des pièces principales ************************************************
                        ft_QvaRepSpec = 0
                        ' The extraction flow is weighted by fT_Dugbh (14 or 28 for usages 1 and
                        ' 2), while the bouche flow below uses fT_Dugb. With fT_Dugbh 28, the
                        ' weights are 28/168 for peak and 140/168 for base.
                        fT_QvaRepSpecHybride = (c_QvRep_pointe * fT_Dugbh + c_QvRep_base * (168 - fT_Dugbh)) / 168 * ft_Cdep
                        '-------------------CALCUL DU DEBIT SPECIFIQUE BOURCHE POUR LE SYSTEME HYBRIDE ==> Q spécif 
                        '=(c_QvBou_pointe *Dugèù+ c_QvBou_base*(168-Dugèù))/168

                        'Q par bouche
                        fT_QV_BOUCHEEQ = (c_QvBou_pointe * fT_Dugb + c_QvBou_base * (168 - fT_Dugb)) / 168

                        'Coefficient
                        fT_Kres = VELLATRO_BIBLIO.CST.Kres(c_Type_reseau + 1)

                        fT_CextRef = VELLATRO_BIBLIO.Chaine2matrice(c_CextRef, 2)

                        'vitesse des courants dans le conduit
                        fT_VitesseConduit = VELLATRO_BIBLIO.Chaine2matrice(c_VitesseConduit, 2)
                        ' Called after fT_Kres is set, for the same reason as in type 7.
                        INIT_VNAT_HYBRIDE()

                End Select

            End If
        Else
            '
            ' Pour les bâtiments non résidentiels
            '=================================
            If c_systeme_ventilation = 1 Then
                '-----------------------------------------------------------------------------
                ' Initialisation des débits
                '-----------------------------------------------------------------------------

                '   Méthode conventionnelle
                m_METHODE_BATIMENT_INITIALE_NON_RESIDENTIEL()

                '   Méthode réglementaire

                fT_QvaSouSpec_Occ = ft_crdb_conv * fT_Cdep_conv * fT_QvaSouSpec_Occ_conv
                ' On the conventional path, both unoccupied flows are always zero.
                fT_QvaSouSpec_Inoc = 0#

                fT_QvaRepSpec_Occ = ft_crdb_conv * fT_Cdep_conv * fT_QvaRepSpec_Occ_conv
                fT_QvaRepSpec_Inoc = 0#

            Else
                ' Non-residential types 1 to 4. Any other value leaves all these flow fields
                ' untouched.
                Select Case c_Type_ventilation

                    ' Only extraction is filled. The reduction coefficient applies to the occupied
                    ' flow only, not to the unoccupied one.
                    Case 1
                        'Ventilation par insufflation
                        fT_QvaSouSpec_Occ = 0
                        fT_QvaSouSpec_Inoc = 0
                        fT_QvaRepSpec_Occ = fT_crdbnr * c_QvaNomRep_occ * ft_Cdep
                        fT_QvaRepSpec_Inoc = c_QvaNomRep_inoc * ft_Cdep


                    Case 2
                        'Système double flux
                        fT_QvaSouSpec_Occ = fT_crdbnr * c_QvaNomSou_occ * ft_Cdep
                        fT_QvaSouSpec_Inoc = c_QvaNomSou_inoc * ft_Cdep

                        fT_QvaRepSpec_Occ = fT_crdbnr * c_QvaNomRep_occ * ft_Cdep
                        fT_QvaRepSpec_Inoc = c_QvaNomRep_inoc * ft_Cdep

                    ' The extraction values copy the supply values, so entered extraction data has
                    ' no effect for this type.
                    Case 3
                        'Système double flux à débit réglable
                        fT_QvasouSpec_maxi = fT_crdbnr * c_QvaNomSou_maxi * ft_Cdep

                        fT_QvasouSpec_mini = fT_crdbnr * c_QvaNomSou_mini * ft_Cdep
                        fT_QvasouSpec_mini_inoc = fT_crdbnr * c_QvaNomSou_mini_inoc * ft_Cdep

                        fT_QvaRepSpec_maxi = fT_QvasouSpec_maxi
                        fT_QvaRepSpec_mini = fT_QvasouSpec_mini
                        fT_QvaRepSpec_mini_inoc = fT_QvasouSpec_mini_inoc

                    ' Window flows are CST.Cfenb times the sum of the supply and extraction
                    ' nominals. The extraction side equals the supply side.
                    Case 4
                        'Système par ouvrant
                        fT_QvfenSou_occ = VELLATRO_BIBLIO.CST.Cfenb * (c_QvaNomSou_occ + c_QvaNomRep_occ)
                        fT_QvfenSou_inoc = VELLATRO_BIBLIO.CST.Cfenb * (c_QvaNomSou_inoc + c_QvaNomRep_inoc)
                        fT_QvfenRep_occ = fT_QvfenSou_occ
                        fT_QvfenRep_inoc = fT_QvfenSou_inoc

                End Select
            End If
        End If

        ' The conventional path takes leakage and Meagr from the tables. Otherwise leakage is 0
        ' and Meagr is the entered value.
        If c_systeme_ventilation = 1 Then
            m_Q4pa_v()
            m_Smea_conv()
        Else
            fT_Q4pa_v = 0
            fT_Meagr_v = c_Meagr_v
        End If

    End Sub

    ''' <summary>
    ''' Picks a per-unit supply rate by usage, multiplies it by Agr_v, and makes extraction equal to
    ''' supply.
    ''' </summary>
    Private Sub m_METHODE_BATIMENT_INITIALE_NON_RESIDENTIEL()

        Select Case fT_Usage

            Case 3, 4, 5, 6, 8, 11, 18 To 26
                fT_QvaSouSpec_Occ_conv = 3 * c_Agr_v

            Case 7
                fT_QvaSouSpec_Occ_conv = 5 * c_Agr_v

            Case 9, 10, 12, 14 To 17, 32 To 35
                fT_QvaSouSpec_Occ_conv = 8 * c_Agr_v

            Case 13, 29
                fT_QvaSouSpec_Occ_conv = 4 * c_Agr_v

            Case 27, 28 '### pas sûr du 0.1 mais c'est le seul moyen de faire marcher le système
                fT_QvaSouSpec_Occ_conv = 0.1 * c_Agr_v

            Case Else
                fT_QvaSouSpec_Occ_conv = 3 * c_Agr_v

        End Select
        fT_QvaRepSpec_Occ_conv = fT_QvaSouSpec_Occ_conv

        ' Codes other than 12, 13 and 14 leave the coefficients from an earlier run.
        Select Case c_type_ventilation_initiale
            Case 12
                ft_crdb_conv = 1.3
                fT_Cdep_conv = 1
                fT_P_ventil_conv = 0
            Case 13

                ft_crdb_conv = 1.05
                fT_Cdep_conv = 1.25
                fT_P_ventil_conv = fT_QvaSouSpec_Occ_conv / c_Agr_v
                fT_QvaSouSpec_Occ_conv = 0
            Case 14
                ft_crdb_conv = 1.05
                fT_Cdep_conv = 1.25
                fT_P_ventil_conv = fT_QvaSouSpec_Occ_conv / c_Agr_v

        End Select
        ' Scaling by Agr_v happens after the Select. For code 12 it stays 0.
        fT_P_ventil_conv = fT_P_ventil_conv * c_Agr_v


    End Sub
    ''' <summary>
    ''' Table of per-unit flows and coefficients for residential initial types. Extraction is always
    ''' 1.2 per unit, and supply is 1.2 only for types 1 and 8.
    ''' </summary>
    Private Sub m_METHODE_BATIMENT_INITIALE_RESIDENTIEL()

        Select Case c_type_ventilation_initiale
            Case 1
                ft_QvaRepspec_conv = 1.2
                ft_QvaSouspec_conv = 1.2

                ' This evaluates to about 0.909, which is the only coefficient below 1 that is
                ' written as a quotient.
                ft_crdb_conv = 1 / (1.1 * 1)
                fT_Cdep_conv = 1
                fT_P_ventil_conv = 0
            Case 2
                ft_QvaRepspec_conv = 1.2
                ft_QvaSouspec_conv = 0

                ft_crdb_conv = 1.3
                fT_Cdep_conv = 1.25
                fT_P_ventil_conv = 0
            Case 3
                ft_QvaRepspec_conv = 1.2
                ft_QvaSouspec_conv = 0

                ft_crdb_conv = 1.15
                fT_Cdep_conv = 1.25
                fT_P_ventil_conv = 1
            Case 4
                ft_QvaRepspec_conv = 1.2
                ft_QvaSouspec_conv = 0

                ft_crdb_conv = 1
                fT_Cdep_conv = 1.25
                fT_P_ventil_conv = 1


            Case 5
                ft_QvaRepspec_conv = 1.2
                ft_QvaSouspec_conv = 0

                ft_crdb_conv = 0.75
                fT_Cdep_conv = 1.25
                fT_P_ventil_conv = 1
            Case 6
                ft_QvaRepspec_conv = 1.2
                ft_QvaSouspec_conv = 0

                ft_crdb_conv = 0.85
                fT_Cdep_conv = 1.25
                fT_P_ventil_conv = 1
            Case 7
                ft_QvaRepspec_conv = 1.2
                ft_QvaSouspec_conv = 0

                ft_crdb_conv = 0.65
                fT_Cdep_conv = 1.25
                fT_P_ventil_conv = 1
            Case 8
                ft_QvaRepspec_conv = 1.2
                ft_QvaSouspec_conv = 1.2

                ft_crdb_conv = 1
                fT_Cdep_conv = 1.25
                fT_P_ventil_conv = 1

            Case 9
                ft_QvaRepspec_conv = 1.2
                ft_QvaSouspec_conv = 0

                ft_crdb_conv = 1.3
                fT_Cdep_conv = 1.25
                fT_P_ventil_conv = 0
            Case 10
                ft_QvaRepspec_conv = 1.2
                ft_QvaSouspec_conv = 0

                ft_crdb_conv = 1.25
                fT_Cdep_conv = 1.25
                fT_P_ventil_conv = 0.5
            Case 11
                ft_QvaRepspec_conv = 1.2
                ft_QvaSouspec_conv = 0

                ft_crdb_conv = 1.15
                fT_Cdep_conv = 1.25
                fT_P_ventil_conv = 1


        End Select

        ' The table holds per-unit values. Example: type 10 with Agr_v 80 gives P 0.5·80 = 40 and
        ' extraction 1.2·80 = 96.
        fT_P_ventil_conv = fT_P_ventil_conv * c_Agr_v
        ft_QvaRepspec_conv = ft_QvaRepspec_conv * c_Agr_v
        ft_QvaSouspec_conv = ft_QvaSouspec_conv * c_Agr_v

    End Sub

    ''' <summary>
    ''' Derives the equivalent height, the driving height, the equivalent diameter and the leakage
    ''' term that FVNAT needs.
    ''' </summary>
    Private Sub INIT_VNAT_HYBRIDE()

        ' Example: LHE 8 and LHP 6 give fT_HCONDEQ 7. With HMOT -1 and a usage-type flag of 0,
        ' fT_HMOT becomes 9.
        fT_HCONDEQ = 0.5 * (c_LHE + c_LHP)
        If c_HMOT = -1 Then

            ' Column 12 of CST.Usage_type decides whether the driving height follows the duct
            ' height or the caller's ft_Hz, in both cases plus 2.
            If VELLATRO_BIBLIO.CST.Usage_type(12, fT_Usage) = 0 Then
                fT_HMOT = fT_HCONDEQ + 2
            Else
                fT_HMOT = ft_Hz + 2
            End If

        Else
            fT_HMOT = c_HMOT
        End If


        ' 4·area/perimeter is the hydraulic diameter. For example, a 0.2 by 0.2 section gives
        ' 4·0.04/0.8 = 0.2.
        fT_DEQ = 4 * c_AireCond / c_PerimetreCond
        ' The leakage term grows linearly with duct height, perimeter and fT_Kres. It is added to
        ' the bouche flow in the bouche-loss denominator.
        fT_MFUITES = 25233.180709899138 * fT_HCONDEQ * c_PerimetreCond * fT_Kres

    End Sub


    ''' <summary>
    ''' All arguments are ByRef: a and b carry the bracket in and the result out, and Maxfn returns
    ''' the evaluation count. Within the loops, fc holds the abscissa C, not a function value.
    ''' Old_Fc holds f(C), m is the step about to be taken, and p is the previous step.
    ''' </summary>
    Private Sub ZBRENFVNAT(ByRef EPS As Double, ByRef NSIG As Short, ByRef a As Double, ByRef b As Double, ByRef Maxfn As Short, ByRef IER As Short)

        'This subroutine searches for a root of the function FVNAT
        'between A and B. The method used is a combination of
        'bisection, the secant rule and inverse quadratic interpolation
        '(Brent's method).

        '  Input...

        '  EPS  - Tolerance on the absolute value of the function.

        ' NSIG - The number of significant digits desired in the root.

        '  A, B - Initial values which define the interval within which
        '         the root is sought.

        ' MAXFN - An upper limit on the allowable number of function
        '         evaluations.

        '  Output...

        ' B - Best approximation of the root.
        ' A - Last value of C.
        ' MAXFN - Number of function evaluations used.
        ' IER - Error parameter. ( Normal return, ierr=0 ).
        '       ierr = 129  => No convergence after MAXFN evaluations
        '       ierr = 130  => F(A) and F(B) have the same sign

        Dim fa As Double
        Dim fb As Double
        Dim EPS2 As Double
        Dim fc As Double
        Dim Itcount As Short
        Dim TOL As Double
        Dim m As Double
        Dim p As Double
        Dim Old_Fc As Double
        Dim Q As Double
        Dim R As Double
        Dim S As Double
        Dim MBIS As Double
        Dim CMB As Boolean = False
        Dim MFLAG As Boolean = False
        Dim IPANN As Boolean
        Dim ITMAX As Boolean
        Dim EQQ As Boolean
        Dim FABL As Boolean

        EQQ = False
        FABL = False
        IPANN = False
        ITMAX = False

        Dim Indic1 As Boolean

        Indic1 = False

        IER = 0

        Dim ftemp As Double
        Dim temp As Double
        Dim rtemp As Double

        'Compute the ending tolerance of order EPS2
        EPS2 = 10 ^ (-NSIG)

        'Call the function F for the end points
        Itcount = 2
        ' Itcount starts at 2 to count these two endpoint evaluations against Maxfn.
        temp = a
        fa = FVNAT(temp)
        temp = b
        fb = FVNAT(temp)

        ' check func(a)  func(b)  of opposite sign

        If (fa * fb > 0) Then
            ' When both end values give the same sign, no iteration runs. IER becomes 130, and a
            ' and b keep their starting values. The caller then reports error 31.
            Indic1 = True
        End If

        If Not (Indic1) Then
            ' Each outer pass restarts with C at A, and with both the step and the previous step
            ' equal to B − C.
            Do
                'First the initialization
                fc = a
                Old_Fc = fa
                m = b - fc
                p = m
                Do

                    'Function value at X=C should be larger in magnitude
                    'than the value at the current best approximation X=B
                    If (Math.Abs(Old_Fc) < Math.Abs(fb)) Then
                        ' The swap keeps B as the point with the smaller residual. Because it also
                        ' sets a equal to fc, the next interpolation is a secant step.
                        a = b
                        b = fc
                        fc = a
                        fa = fb
                        fb = Old_Fc
                        Old_Fc = fa
                    End If

                    'Tolerance parameter
                    If (Math.Abs(b) > 0.1) Then
                        ' TOL is relative to b. With NSIG = 2 (EPS2 = 0.01), b = 250 gives
                        ' TOL = 2.5, and |b| <= 0.1 gives TOL = 0.001.
                        TOL = EPS2 * Math.Abs(b)
                    Else
                        TOL = EPS2 * 0.1
                    End If

                    'MBIS is half the interval (B,C)
                    MBIS = (fc - b) * 0.5
                    ' IPANN means converged, by residual at most EPS or bracket width at most TOL.
                    ' ITMAX means the evaluation budget is spent. EQQ forces bisection when the
                    ' last step was smaller than TOL or when A gave no improvement over B.
                    IPANN = False
                    ITMAX = False
                    EQQ = False
                    FABL = False
                    If (Math.Abs(fb) <= EPS) Then IPANN = True
                    If (Math.Abs(fc - b) <= TOL) Then IPANN = True
                    If Not (Itcount < Maxfn) Then ITMAX = True
                    If (Math.Abs(p) < TOL) Then EQQ = True
                    If (Math.Abs(fa) <= Math.Abs(fb)) Then EQQ = True


                    If Not IPANN And Not ITMAX And Not EQQ Then

                        'Use secant rule when A=C, otherwise use inverse quadratic interpolation.

                        temp = fb / fa
                        ' When A and C coincide only two distinct points are known, so a secant
                        ' step is used. Otherwise the three points allow inverse quadratic
                        ' interpolation.
                        If (a = fc) Then
                            Q = (fc - b) * temp
                            R = 1 - temp
                        Else
                            'Inverse quadratic interpolation
                            R = fa / Old_Fc
                            rtemp = fb / Old_Fc
                            S = rtemp - 1
                            Q = temp * ((fc - b) * R * (R - rtemp) - (b - a) * S)
                            R = (R - 1) * S * (temp - 1)
                        End If

                        'Adjust the signs
                        If (Q > 0) Then R = -R
                        If (Q < 0) Then Q = -Q

                        'Is interpolation acceptable ?
                        temp = p
                        p = m
                        FABL = False
                        ' The interpolated step is rejected if it goes beyond three quarters of
                        ' the way to C, or if it is not smaller than half the step before last.
                        If (Q + Q >= 3 * MBIS * R) Then EQQ = True
                        If (Q + Q >= Math.Abs(temp * R)) Then EQQ = True
                        m = Q / R
                        ' FABL is set even when EQQ is also set. In that case the bisection branch
                        ' below overwrites m.
                        FABL = True
                    End If

                    If (EQQ) Then
                        'Bisection is needed
                        p = MBIS
                        m = p
                    End If

                    ' The old B becomes A, and B moves by the step. A step smaller than TOL/2 is
                    ' enlarged to TOL/2 toward C. For example, with TOL 2.5, a step of 0.3 becomes
                    ' ±1.25.
                    If (FABL Or EQQ) Then
                        a = b
                        fa = fb
                        ftemp = m
                        If (Math.Abs(ftemp) <= 0.5 * TOL) Then
                            If (MBIS >= 0) Then
                                ftemp = Math.Abs(0.5 * TOL)
                            Else
                                ftemp = -Math.Abs(0.5 * TOL)
                            End If
                        End If

                        b = b + ftemp
                        temp = b

                        fb = FVNAT(temp)
                        Itcount = Itcount + 1

                        MFLAG = False
                        CMB = False
                        ' If f(B) and f(C) differ in sign, C still brackets the root and the inner
                        ' loop goes on. Otherwise MFLAG ends the inner loop, and the outer loop
                        ' resets C to A, the previous B. CMB stays False on every path, so the
                        ' outer loop ends only on IPANN or ITMAX.
                        If (fb * Old_Fc <= 0) Then
                            'Function values with B and C have opposite signs
                        Else
                            CMB = False
                            MFLAG = True
                        End If
                    End If
                Loop Until (MFLAG Or IPANN Or ITMAX)
            Loop Until (CMB Or IPANN Or ITMAX)
        End If


        'successful return
        If IPANN Then
            ' On convergence b holds the root and a receives the other end of the final bracket.
            a = fc
            Maxfn = Itcount
        End If

        'No convergence after MAXFN evaluations
        If ITMAX Then
            ' On exhaustion b still holds the best estimate reached, and the caller uses it.
            IER = 129
            a = fc
            Maxfn = Itcount
        End If

        'No sign change between A and B
        If Indic1 Then
            IER = 130
            Maxfn = Itcount
        End If

    End Sub

    'This function expresses the difference between the pressure at the top of the
    'phreatic tower and the pressure given por the fans.
    Private Function FVNAT(ByRef QVCOND_X As Double) As Double

        Dim IN_VCOND As Double
        Dim Dvnat_Cond As Double
        Dim Dvnat_coude As Double
        Dim Dvnat_bouche As Double
        Dim DVNAT_moteur As Double

        ' Mean speed is the flow divided by 3600, over a circular area of π·D²/4. For example, 360
        ' with D 0.2 gives 0.1/0.0314 ≈ 3.18.
        IN_VCOND = (4 * QVCOND_X / (3600 * VELLATRO_BIBLIO.CST.Pi * (fT_DEQ ^ 2)))
        ' Writing v·|v| keeps the sign, so a reversed flow gives a negative loss and the residual
        ' stays monotonic across zero.
        Dvnat_Cond = 0.025 * (fT_HCONDEQ / fT_DEQ) * fI_roair * IN_VCOND * (Math.Abs(IN_VCOND))
        Dvnat_coude = 0.575 * fI_roair * IN_VCOND * (Math.Abs(IN_VCOND))
        ' Bouche loss is quadratic in flow, relative to the bouche flow plus leakage. A zero
        ' denominator here would make the term infinite.
        Dvnat_bouche = 20 * (QVCOND_X * (Math.Abs(QVCOND_X)) / (fT_QV_BOUCHEEQ + fT_MFUITES) ^ 2)
        ' Driving pressure grows with the driving height and with the gap between the indoor
        ' setpoint and CLIMAT.Tei, and is offset by fI_pib.
        DVNAT_moteur = fT_HMOT * fI_roair * 9.81 * ((fI_Ti - VELLATRO_BIBLIO.CLIMAT.Tei) / (287)) + fI_pib

        ' The residual is zero when extractor pressure plus the three losses equals the driving
        ' pressure. ZBRENFVNAT searches for that flow.
        FVNAT = m_DPext(IN_VCOND) + Dvnat_Cond + Dvnat_coude + Dvnat_bouche - DVNAT_moteur

        ' Storing the components of each evaluation lets the caller re-run FVNAT at the root and
        ' read the final breakdown.
        fi_vcond = IN_VCOND
        fi_dpcond = Dvnat_Cond
        fi_dpcoude = Dvnat_coude
        fi_dpbouche = Dvnat_bouche
        fi_dpmot = DVNAT_moteur
        fi_dpextr = m_DPext(IN_VCOND)

    End Function

    'Pression de l'extracteur pour une vitesse donnée dans le conduit
    Private Function m_DPext(ByVal MyVCOND As Double) As Double

        Dim i As Short
        Dim vapp As Double
        Dim dvapp As Double
        Dim dpsup As Double
        Dim dpinf As Double

        ' With no forward flow, the pressure is the first curve coefficient applied to the wind
        ' dynamic pressure 0.5·ρ·Ve².
        If MyVCOND <= 0 Then
            m_DPext = 0.5 * fI_roair * fT_CextRef(1) * (VELLATRO_BIBLIO.CLIMAT.Ve ^ 2)

        ElseIf MyVCOND <= fi_VCOND_max Then ' Il ne faut pas depasser la valeure du debit max de l'extracteur
            ' Walks the curve from index 1 until a point's scaled speed reaches the duct speed.
            ' The last segment always ends at fi_VCOND_max.
            i = 0
            Do
                i = i + 1

                If i = ft_nb_point Then
                    vapp = fi_VCOND_max
                Else
                    vapp = ((fT_VitesseConduit(i + 1) * VELLATRO_BIBLIO.CLIMAT.Ve) / c_VeRef)
                End If

            Loop Until vapp >= MyVCOND Or i = ft_nb_point

            dvapp = ((fT_VitesseConduit(i) * VELLATRO_BIBLIO.CLIMAT.Ve) / c_VeRef)
            dpinf = 0.5 * fI_roair * fT_CextRef(i) * (VELLATRO_BIBLIO.CLIMAT.Ve ^ 2)
            If i < ft_nb_point Then
                dpsup = 0.5 * fI_roair * fT_CextRef(i + 1) * (VELLATRO_BIBLIO.CLIMAT.Ve ^ 2)
            Else
                dpsup = fi_DPCOND_max
            End If
            ' Linear interpolation between the bracketing points. For example, speeds 1 and 2 with
            ' pressures 10 and 4 give 7 at speed 1.5.
            m_DPext = dpinf + (MyVCOND - dvapp) / (vapp - dvapp) * (dpsup - dpinf)

        Else
            ' Above the curve's extended end, a quadratic law in DZeta is used. At fi_VCOND_max it
            ' matches fi_DPCOND_max.
            m_DPext = 0.5 * fI_roair * c_DZeta * (MyVCOND ^ 2)

        End If

    End Function
    ''' <summary>
    ''' Extends the curve past its last point. It tries speeds i·vdp for i from 2 up to 20 until the
    ''' DZeta loss exceeds the last curve pressure. Example: ρ 1.2, DZeta 3, vdp 2, last pressure
    ''' 10. At i = 2 the loss is 1.8·16 = 28.8 &gt; 10, so the maximum speed is 4 with pressure
    ''' 28.8.
    ''' </summary>
    Private Sub m_VCONDMAX()
        Dim i As Short
        Dim vdp As Double
        Dim dvdp As Double
        Dim dpcond As Double
        ' Must run before m_DPext, which needs ft_nb_point and both maximum values.
        ft_nb_point = UBound(fT_VitesseConduit, 1)
        vdp = ((fT_VitesseConduit(ft_nb_point) * VELLATRO_BIBLIO.CLIMAT.Ve) / c_VeRef)
        dvdp = fT_CextRef(ft_nb_point) * 0.5 * fI_roair * (VELLATRO_BIBLIO.CLIMAT.Ve ^ 2)

        i = 1
        Do
            i = i + 1
            dpcond = 0.5 * fI_roair * c_DZeta * ((i * vdp) ^ 2)

        Loop Until dpcond > dvdp Or i = 20

        fi_VCOND_max = i * vdp
        fi_DPCOND_max = dpcond

    End Sub
    Private Sub m_TABUL_EXTRACTOR() '
        ' Only records a message; the calculation goes on. MsgERR keeps the first error, because
        ' it is written only when empty.
        If UBound(fT_CextRef, 1) = 0 Then
            If VELLATRO_BIBLIO.CST.MsgERR = "" Then
                VELLATRO_BIBLIO.CST.MsgERR = "11- Erreur - VENTILATION Votre Projet ne contient pas la courbe d'extracteur" & vbCrLf
            End If
        End If
    End Sub

    ''' <summary>
    ''' Call order matters: the curve limits come first, then the curve check, then the root search,
    ''' and last a re-evaluation at the root to refresh the fi_ pressure fields.
    ''' </summary>
    Public Sub m_Débit_conduit_Qmcondalg()
        '=================================================================================================
        '
        '   Algorithme de calcul du débit volumique dans un réseau de conduit de ventilation
        '   Naturelle ou hybride sur un batiment
        '
        '        Fonction    : ZBRENFVNAT
        '        Sous-Programme / fonction appelé : FVNAT
        '
        '================================================================================================

        m_VCONDMAX()
        m_TABUL_EXTRACTOR()

        '
        '   Utilisation de la méthode de Brent pour trouver le Débit dans le conduit
        '
        '   Entree : Fonction FVNAT   Valeurs Initiales  x0=-1000  et  x1=+1000
        '
        '   Sortie : x2 debit cherche  x2=y0 minimum de la fonction  f( y0) =0
        '
        Dim iIter As Short
        Dim iErr As Short
        Dim Precision As Short
        Dim precA As Double
        Dim a0 As Double
        Dim QvCond As Double
        Dim Cond_A As Double
        Dim Cond_B As Double


        'Initialisation
        Cond_A = -1000
        Cond_B = 1000
        iIter = 100
        precA = 0.01
        Precision = 2
        iErr = 1

        'resolution de l'equation par ZBRENFVNAT
        ZBRENFVNAT(precA, Precision, Cond_A, Cond_B, iIter, iErr)
        ' 129 (no convergence) or 130 (no root between -1000 and 1000) leaves no duct flow.
        If iErr <> 0 And VELLATRO_BIBLIO.CST.MsgERR = "" Then
            VELLATRO_BIBLIO.CST.MsgERR = "31- Erreur - VENTILATION Le débit du conduit n'a pas pu être calculé" & vbCrLf
        End If

        ' resultat
        a0 = Cond_B
        ' Called for its side effect: it stores the pressure breakdown at the chosen flow.
        FVNAT(a0)
        QvCond = a0 * c_NbConduit  'Pour avoir la somme des conduits
        ' Example: root 50 with 3 ducts gives QvCond 150, fI_Qvcondalg -150, Ext -150 and Ent 0.
        fI_Qvcondalg = -QvCond


        fI_QvcondExt = VELLATRO_BIBLIO.Min(0, fI_Qvcondalg)
        fI_QvcondEnt = VELLATRO_BIBLIO.Max(0, fI_Qvcondalg)

        ' With fI_roair 1.2, a flow of 150 gives a mass flow of -150·1.2/3600 = -0.05.
        fI_QmCondalg = -QvCond * fI_roair / 3600
    End Sub

    ''' <summary>
    ''' Only type 8 is tested. When outdoor air is warmer than Thyb and the wind is below vhyb, it
    ''' returns False and zeroes the duct results. Any other type returns False without changing
    ''' them.
    ''' </summary>
    Public Function m_Gestion_Ventilation_Hybride() As Boolean

        If c_Type_ventilation = 8 Then
            If VELLATRO_BIBLIO.CLIMAT.Tei > c_Thyb And VELLATRO_BIBLIO.CLIMAT.Ve < c_vhyb Then
                m_Gestion_Ventilation_Hybride = False
                fI_Qvcondalg = 0
                fI_QvcondEnt = 0
                fI_QvcondExt = 0
                fI_QmCondalg = 0
            Else

                m_Gestion_Ventilation_Hybride = True
            End If
        End If

    End Function

    ''' <summary>
    ''' On the conventional path it returns fields filled by m_Init, so m_Init must run first. On
    ''' the other path it returns the entered nominal or base value, without Cdep or reduction. An
    ''' unmatched type returns 0.
    ''' </summary>
    Public Function m_debit_Rep_hygienique() As Double

        If c_systeme_ventilation = 1 Then
            If fT_Usage = 1 Or fT_Usage = 2 Then
                m_debit_Rep_hygienique = ft_QvaRepspec_conv

            Else
                m_debit_Rep_hygienique = fT_QvaRepSpec_Occ_conv

            End If
        Else
            Select Case c_Type_ventilation

                Case 1
                    m_debit_Rep_hygienique = Me.QvaNomRep_occ

                Case 2
                    m_debit_Rep_hygienique = Me.QvaNomRep_occ

                Case 3
                    m_debit_Rep_hygienique = Me.QvaNomSou_mini

                Case 4
                    ' Type 4 returns the larger of the occupied supply and extraction nominals,
                    ' and the supply function returns the same value.
                    m_debit_Rep_hygienique = VELLATRO_BIBLIO.Max(Me.QvaNomRep_occ, Me.QvaNomSou_occ)

                Case 5
                    m_debit_Rep_hygienique = Me.QvRep_base

                Case 6
                    m_debit_Rep_hygienique = Me.QvRep_base

                Case 7
                    m_debit_Rep_hygienique = Me.QvBou_base

                Case 8
                    m_debit_Rep_hygienique = Me.QvBou_base

            End Select
        End If
    End Function
    ''' <summary>
    ''' Mirrors the extraction function. Extraction-only types 1, 5, 7 and 8 return 0, and an
    ''' unmatched type also returns 0.
    ''' </summary>
    Public Function m_debit_Sou_hygienique() As Double

        If c_systeme_ventilation = 1 Then

            If fT_Usage = 1 Or fT_Usage = 2 Then
                m_debit_Sou_hygienique = ft_QvaSouspec_conv

            Else
                m_debit_Sou_hygienique = fT_QvaSouSpec_Occ_conv
            End If

        Else
            Select Case c_Type_ventilation

                Case 1
                    m_debit_Sou_hygienique = 0

                Case 2
                    m_debit_Sou_hygienique = Me.QvaNomSou_occ

                Case 3
                    m_debit_Sou_hygienique = Me.QvaNomSou_mini

                Case 4
                    m_debit_Sou_hygienique = VELLATRO_BIBLIO.Max(Me.QvaNomRep_occ, Me.QvaNomSou_occ)

                Case 5
                    m_debit_Sou_hygienique = 0

                Case 6
                    m_debit_Sou_hygienique = Me.QvSou_base

                Case 7
                    m_debit_Sou_hygienique = 0

                Case 8
                    m_debit_Sou_hygienique = 0

            End Select
        End If

    End Function

    ''' <summary>
    ''' Resets the computed state, including caller inputs such as fT_Usage and fI_roair, and leaves
    ''' every stored c_ input untouched. The conventional fields, fT_Q4pa_v, fT_Meagr_v and
    ''' fT_P_ventil_conv are not reset here.
    ''' </summary>
    Friend Sub Clear()
        fT_Dugbh = 0
        fT_Dugb = 0
        fT_crdbnr = 0
        ft_Cdep = 0
        ft_QvaRepSpec = 0
        fT_QvaSouSpec = 0
        fT_QvaRepSpec_Occ = 0
        fT_QvaSouSpec_Occ = 0

        fT_QvaRepSpec_Inoc = 0
        fT_QvaSouSpec_Inoc = 0

        fT_QvaRepSpec_maxi = 0
        fT_QvaRepSpec_mini = 0
        fT_QvaRepSpec_mini_inoc = 0

        fT_QvasouSpec_maxi = 0
        fT_QvasouSpec_mini = 0
        fT_QvasouSpec_mini_inoc = 0

        fT_QvaRepSpecHybride = 0
        fT_QvfenSou_occ = 0
        fT_QvfenSou_inoc = 0
        fT_QvfenRep_occ = 0
        fT_QvfenRep_inoc = 0
        fT_Usage = 0
        ft_Hz = 0
        fI_Ti = 0
        fI_pib = 0
        fI_roair = 0
        fI_Qvcondalg = 0
        fI_QmCondalg = 0
        fI_QvcondExt = 0
        fI_QvcondEnt = 0
        fi_vcond = 0
        fi_dpcond = 0
        fi_dpcoude = 0
        fi_dpbouche = 0
        fi_dpmot = 0
        fi_dpextr = 0
        fi_VCOND_max = 0
        fi_DPCOND_max = 0
        fI_clerep = 0
        fI_clesou = 0
        fI_Qvasou = 0
        fI_QmaSou = 0
        fI_Tasou = 0
        fI_Wasou = 0
        fI_Qvarep = 0
        fI_QmaRep = 0
        fi_Tarep = 0
        fi_Warep = 0
        fT_QV_BOUCHEEQ = 0


        fT_DEQ = 0
        fT_Kres = 0
        ' DBNull.Value marks the curve arrays as not parsed. m_Init must parse them again before
        ' m_VCONDMAX or m_DPext index them.
        fT_CextRef = DBNull.Value
        fT_VitesseConduit = DBNull.Value

        ft_nb_point = 0
        fT_HCONDEQ = 0
        fT_HMOT = 0
        fT_MFUITES = 0

    End Sub
End Class
