' Holds the settings of one CTA unit, reads and writes them as CX_node trees, and simulates one
' time step of its air path: flows and outside-air fraction, extraction fan, antifreeze,
' exchanger, mixing box, supply fan, heating, cooling and humidification stages. Each stage reads
' the temperature, moisture and flow fields written by the stage before it, so m_CTA_DFH_ou_DAC
' and m_DAV_Calcul_Mode2 must keep their call order. m_init_cta and m_Calcul_Cfres must run before
' any step, because they set the fan powers, exchanger efficiency and leakage factor the stages
' use. Results go to the attached VELLATRO_GENERATION networks and to OUT.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Public Class VELLATRO_CTA

    ''' <summary>
    ''' Configuration fields: FromXML fills them and ToXml writes them back. m_init_cta,
    ''' m_CTA_Extraction, m_CTA_SOUFFLAGE_Ventilateur and m_DAV_Temp_Soufflage overwrite some of
    ''' them during a run, so a later ToXml writes the overwritten values.
    ''' </summary>
    Private c_name As String
    Private c_Id As Short
    Private c_TypeCta As Short
    Private c_systeme_ventilation As Short
    Private c_Echangeur_initial As Short
    Private c_TypeRegul As Short
    Private c_Gestion_DAC_DAV As Short
    Private c_Echangeur_EffEch As Double
    Private c_Echangeur_PEchNom As Double
    Private c_Bypassage_Echangeur As Short
    Private c_B_melange_TauxAN As Double
    Private c_B_melange_P_aux As Double
    Private c_ventilateur_PUIS_occ As Double
    Private c_ventilateur_PUIS_inoc As Double
    Private c_prechauffage_Tcons As Double
    Private c_prerefroidissement_Tcons As Double
    Private c_humidificateur_wcons As Double
    Private c_Type_reseau As Short
    Private c_vent_dav As Double
    Private c_id_reseau_Antigel As Short
    Private c_id_reseau_Prechauffage As Short
    Private c_id_reseau_Refroidissement As Short
    Private c_id_reseau_Humidification As Short
    ''' <summary>
    ''' Fan powers split by side (supply or extraction) and by period (occupied or not). Only
    ''' m_init_cta sets them; each step, the two fan stages pick one of them from the schedule
    ''' profiles and fi_Fcvrl_dac_dav.
    ''' </summary>
    Private ft_Pventilateur_sou_occ  As Double
    Private ft_Pventilateur_sou_inoc  As Double
    Private ft_Pventilateur_rep_occ  As Double
    Private ft_Pventilateur_rep_inoc  As Double
    ''' <summary>
    ''' Leakage multiplier set by m_Calcul_Cfres. It stays 0 until that call, and while it is 0,
    ''' m_Fuites_Reseau produces zero volume flows.
    ''' </summary>
    Private ft_cfres As Double
    ''' <summary>
    ''' Specified volume flows. In this class only fi_QvaSouSpec and fi_QvaRepSpec are read, by
    ''' m_Fuites_Reseau; the others are only reset by Clear.
    ''' </summary>
    Public fi_QvaRepSpec As Double
    Public ft_QvaRepSpec As Double
    Public fi_QvaSouSpec As Double
    Public fi_QvaRepSpec_occ As Double
    Public fi_QvaSouSpec_occ As Double
    Public fi_QvaRepSpec_inoc As Double
    Public fi_QvaSouSpec_inoc As Double
    Public fi_QvaRepSpec_mini As Double
    Public fi_QvaSouSpec_mini As Double
    Public fi_QvaRepSpec_mini_inoc As Double
    Public fi_QvaSouSpec_mini_inoc As Double
    Public fi_QvaRepSpec_maxi As Double
    Public fi_QvaSouSpec_maxi As Double
    ''' <summary>
    ''' Building and zone keys copied by m_init_cta. m_Calcul_Mensuelle_CTA uses them to index the
    ''' network arrays and the OUT totals.
    ''' </summary>
    Public fT_cle_bat As Short
    Public fT_cle_Zone As Short
    Public fT_TypeCta As Short
    ''' <summary>
    ''' Fan power used instead of the configured ventilateur_PUIS values when systeme_ventilation is
    ''' 1. It must be set before m_init_cta reads it.
    ''' </summary>
    Public ft_Pventilateur_conv As Double
    Public fT_Presence_Gaz_fioul_liquide As Boolean
    Public ft_PCC100_partiel As Double

    ''' <summary>
    ''' Read by both fan stages only when the schedule gives no supply. A value of 0 selects the
    ''' unoccupied fan power and 2 the occupied one; any other value leaves the fan power from the
    ''' previous step.
    ''' </summary>
    Public fi_Fcvrl_dac_dav As Double
    ''' <summary>
    ''' Temperature and moisture content of the air arriving on the extraction side. The temperature
    ''' is in °C, since 273.15 is added before it is used as an absolute temperature. They default
    ''' to 18 and 0.01 and feed the extract density, the extraction temperature rise and the
    ''' recirculated part of the mix.
    ''' </summary>
    Public fi_TaamontRep As Double
    Public fi_WaamontRep As Double
    ''' <summary>
    ''' Mass flows derived from fI_Qvarep and fI_Qvasou. fI_QmaRep is stored negative, which is why
    ''' m_CTA_Extraction takes its absolute value.
    ''' </summary>
    Public fI_QmaRep As Double
    Public fI_QmaSou As Double
    ''' <summary>
    ''' Outside-air mass flow, equal to fi_Taux times fI_QmaSou after m_CTA_debits. It is read by
    ''' the antifreeze and mixing stages and rescaled by m_DAV_Calcul_Debit_reel_Air_Neuf.
    ''' </summary>
    Public fi_QmaAN As Double
    ''' <summary>
    ''' Supply conditions written at the end of each step by m_CTA_SOUFFLAGE_Humidification or
    ''' m_DAV_Temp_Soufflage. The next step's density calculation reads them, so the constructor
    ''' defaults matter on the first step.
    ''' </summary>
    Public fI_Tasou As Double
    Public fI_Wasou As Double
    ''' <summary>
    ''' Outside-air fraction chosen in m_CTA_debits. Branches that do not assign it keep the value
    ''' from the previous step.
    ''' </summary>
    Public fi_Taux As Double
    Public fI_Platent As Double
    Public fI_Qvarep As Double
    Public fI_Qvasou As Double
    Public fi_besoin_groupe_DAC_DAV  As Double
    Public fi_profil_ventil_prev As Short

    ''' <summary>
    ''' Schedule profiles read at CLIMAT.ISEM and CLIMAT.Hslo, which must stay within the bounds set
    ''' by m_InitTableau. Wherever the product of the two entries is 0, the step is handled as a
    ''' no-supply period.
    ''' </summary>
    Private fT_PROFIL_FhsouCTA() As Short
    Private fT_PROFIL_FwsouCTA() As Short


    ''' <summary>
    ''' Networks that receive this unit's demand. Any network left as Nothing is skipped by
    ''' m_Calcul_Mensuelle_CTA.
    ''' </summary>
    Private fi_reseau_Antigel As VELLATRO_GENERATION
    Private fi_reseau_Prechauffage As VELLATRO_GENERATION
    Private fi_reseau_Refroidissement As VELLATRO_GENERATION
    Private fi_reseau_Humidification As VELLATRO_GENERATION

    ''' <summary>
    ''' Per-step stage powers. m_Calcul_Mensuelle_CTA divides the heating and cooling ones by 1000
    ''' before adding them to the networks, and m_INIT_Pas_En_Cours sets all eight to 0.
    ''' </summary>
    Private fi_PchauAg As Double
    Private fi_PEch As Double
    Private fi_Pmel As Double
    Private fi_PventRep As Double
    Private fi_PVentSou As Double
    Private fi_Pprechaud As Double
    Private fi_PpreRefroid As Double
    Private fi_PchaudHR As Double

    ''' <summary>
    ''' Air temperatures along the path. Each is written by one stage and read by the next: fi_TsRep
    ''' after extraction, fi_TsAg after antifreeze, fi_TsEch after the exchanger, fi_Tsmel and
    ''' fi_wsmel after mixing, fi_TsSou after the supply fan, then the heating and cooling outlets.
    ''' </summary>
    Private fi_TsRep As Double
    Private fi_TsEch As Double
    Private fi_TsAg As Double
    Private fi_Tsmel As Double
    Private fi_wsmel As Double
    Private fi_TsSou As Double
    Private fi_Tsprechaud As Double
    Private fi_TspreRefroid As Double
    Private fi_WspreRefroid As Double
    ''' <summary>
    ''' Exchanger efficiency actually applied, set by m_init_cta. It can differ from
    ''' Echangeur_EffEch: it is 0.6 or 0 when systeme_ventilation is 1, and 0 for TypeCta 0 and 3
    ''' when systeme_ventilation is 2.
    ''' </summary>
    Private fT_Echangeur_EffEch As Double
    Private fT_nf_file As Short

    Public Property name() As String
        Get
            name = c_name
        End Get
        Set(ByVal Value As String)
            c_name = Value
        End Set
    End Property
    Public Property id() As Short
        Get
            id = c_Id
        End Get
        Set(ByVal Value As Short)
            c_Id = Value
        End Set
    End Property
    Public Property Id_reseau_Antigel() As Short
        Get
            Id_reseau_Antigel = c_id_reseau_Antigel
        End Get
        Set(ByVal Value As Short)
            c_id_reseau_Antigel = Value
        End Set
    End Property
    Public Property Id_reseau_Prechauffage() As Short
        Get
            Id_reseau_Prechauffage = c_id_reseau_Prechauffage
        End Get
        Set(ByVal Value As Short)
            c_id_reseau_Prechauffage = Value
        End Set
    End Property
    Public Property Id_reseau_Refroidissement() As Short
        Get
            Id_reseau_Refroidissement = c_id_reseau_Refroidissement
        End Get
        Set(ByVal Value As Short)
            c_id_reseau_Refroidissement = Value
        End Set
    End Property
    Public Property Id_reseau_Humidification() As Short
        Get
            Id_reseau_Humidification = c_id_reseau_Humidification
        End Get
        Set(ByVal Value As Short)
            c_id_reseau_Humidification = Value
        End Set
    End Property
    Public Property systeme_ventilation() As Short
        Get
            systeme_ventilation = c_systeme_ventilation
        End Get
        Set(ByVal Value As Short)
            c_systeme_ventilation = Value
        End Set
    End Property
    Public Property TypeCTA() As Short
        Get
            TypeCTA = c_TypeCta
        End Get
        Set(ByVal Value As Short)
            c_TypeCta = Value
        End Set
    End Property
    Public Property TypeRegul() As Short
        Get
            TypeRegul = c_TypeRegul
        End Get
        Set(ByVal Value As Short)
            c_TypeRegul = Value
        End Set
    End Property

    Public Property Gestion_DAC_DAV() As Short
        Get
            Gestion_DAC_DAV = c_Gestion_DAC_DAV
        End Get
        Set(ByVal Value As Short)
            c_Gestion_DAC_DAV = Value
        End Set
    End Property

    Public Property Echangeur_EffEch() As Double
        Get
            Echangeur_EffEch = c_Echangeur_EffEch
        End Get
        Set(ByVal Value As Double)
            c_Echangeur_EffEch = Value
        End Set
    End Property

    Public Property Echangeur_initial() As Short
        Get
            Echangeur_initial = c_Echangeur_initial
        End Get
        Set(ByVal Value As Short)
            c_Echangeur_initial = Value
        End Set
    End Property
    Public Property Echangeur_PEchNom() As Double
        Get
            Echangeur_PEchNom = c_Echangeur_PEchNom
        End Get
        Set(ByVal Value As Double)
            c_Echangeur_PEchNom = Value
        End Set
    End Property
    Public Property Bypassage_Echangeur() As Short
        Get
            Bypassage_Echangeur = c_Bypassage_Echangeur
        End Get
        Set(ByVal Value As Short)
            c_Bypassage_Echangeur = Value
        End Set
    End Property
    Public Property B_melange_TauxAN() As Double
        Get
            B_melange_TauxAN = c_B_melange_TauxAN
        End Get
        Set(ByVal Value As Double)
            c_B_melange_TauxAN = Value
        End Set
    End Property
    Public Property B_melange_P_aux() As Double
        Get
            B_melange_P_aux = c_B_melange_P_aux
        End Get
        Set(ByVal Value As Double)
            c_B_melange_P_aux = Value
        End Set
    End Property
    Public Property ventilateur_PUIS_occ() As Double
        Get
            ventilateur_PUIS_occ = c_ventilateur_PUIS_occ
        End Get
        Set(ByVal Value As Double)
            c_ventilateur_PUIS_occ = Value
        End Set
    End Property
    Public Property ventilateur_PUIS_inoc() As Double
        Get
            ventilateur_PUIS_inoc = c_ventilateur_PUIS_inoc
        End Get
        Set(ByVal Value As Double)
            c_ventilateur_PUIS_inoc = Value
        End Set
    End Property
    Public Property prechauffage_Tcons() As Double
        Get
            prechauffage_Tcons = c_prechauffage_Tcons
        End Get
        Set(ByVal Value As Double)
            c_prechauffage_Tcons = Value
        End Set
    End Property
    Public Property prerefroidissement_Tcons() As Double
        Get
            prerefroidissement_Tcons = c_prerefroidissement_Tcons
        End Get
        Set(ByVal Value As Double)
            c_prerefroidissement_Tcons = Value
        End Set
    End Property
    Public Property humidificateur_wcons() As Double
        Get
            humidificateur_wcons = c_humidificateur_wcons
        End Get
        Set(ByVal Value As Double)
            c_humidificateur_wcons = Value
        End Set

    End Property
    ''' <summary>
    ''' The Double value is converted to the Short field on assignment, so fractions are rounded and
    ''' values outside the Short range raise an overflow.
    ''' </summary>
    Public Property Type_reseau() As Double
        Get
            Type_reseau = c_Type_reseau
        End Get
        Set(ByVal Value As Double)
            c_Type_reseau = Value
        End Set
    End Property
    Public Property vent_dav() As Double
        Get
            vent_dav = c_vent_dav
        End Get
        Set(ByVal Value As Double)
            c_vent_dav = Value
        End Set
    End Property


    ''' <summary>
    ''' The getter returns a copy, so editing the returned array does not change the profile. The
    ''' setter stores the given array itself, so later changes made through the caller's reference
    ''' do reach this object.
    ''' </summary>
    Friend Property T_PROFIL_FhsouCTA() As Object
        Get
            T_PROFIL_FhsouCTA = CType(fT_PROFIL_FhsouCTA.Clone(), Object)
        End Get
        Set(ByVal Value As Object)
            fT_PROFIL_FhsouCTA = Value
        End Set
    End Property
    Friend Property T_PROFIL_FwsouCTA() As Object
        Get
            T_PROFIL_FwsouCTA = CType(fT_PROFIL_FwsouCTA.Clone(), Object)
        End Get
        Set(ByVal Value As Object)
            fT_PROFIL_FwsouCTA = Value
        End Set
    End Property

    Friend Property I_reseau_Antigel() As VELLATRO_GENERATION
        Get
            I_reseau_Antigel = fi_reseau_Antigel
        End Get
        Set(ByVal Value As VELLATRO_GENERATION)
            fi_reseau_Antigel = Value
        End Set
    End Property
    Friend Property I_reseau_Prechauffage() As VELLATRO_GENERATION
        Get
            I_reseau_Prechauffage = fi_reseau_Prechauffage
        End Get
        Set(ByVal Value As VELLATRO_GENERATION)

            fi_reseau_Prechauffage = Value
        End Set
    End Property
    Friend Property I_reseau_Refroidissement() As VELLATRO_GENERATION
        Get
            I_reseau_Refroidissement = fi_reseau_Refroidissement
        End Get
        Set(ByVal Value As VELLATRO_GENERATION)
            fi_reseau_Refroidissement = Value
        End Set
    End Property
    Friend Property I_reseau_Humidification() As VELLATRO_GENERATION
        Get
            I_reseau_Humidification = fi_reseau_Humidification
        End Get
        Set(ByVal Value As VELLATRO_GENERATION)

            fi_reseau_Humidification = Value

        End Set
    End Property

    Friend Property I_TaamontRep() As Double
        Get

            I_TaamontRep = fi_TaamontRep

        End Get
        Set(ByVal Value As Double)
            fi_TaamontRep = Value


        End Set
    End Property
    Friend Property I_WaamontRep() As Double
        Get

            I_WaamontRep = fi_WaamontRep

        End Get
        Set(ByVal Value As Double)
            fi_WaamontRep = Value


        End Set
    End Property
    ''' <summary>
    ''' Sets starting air conditions so the first step's density formulas have a temperature and
    ''' moisture value, then allocates the schedule arrays.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        fi_TaamontRep = 18
        fi_TsRep = 18
        fi_WaamontRep = 1 / 100
        fI_Tasou = 18
        fI_Wasou = 1 / 100
        m_InitTableau()
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    ''' <summary>
    ''' ReDim discards any previous profile. Every entry becomes 0, so every hour counts as a
    ''' no-supply period until T_PROFIL_FhsouCTA and T_PROFIL_FwsouCTA are assigned.
    ''' </summary>
    Public Sub m_InitTableau()
        Dim B_tmp As Double
        Dim T_tmp(3) As Double
        Dim T_tmp2(3) As Double


        ' An upper bound of 24 * 7 = 168 gives 169 entries for Hslo; the second array has entries
        ' 0 to 53 for ISEM.
        ReDim fT_PROFIL_FhsouCTA(24 * 7)
        ReDim fT_PROFIL_FwsouCTA(53)

    End Sub

    Private Sub Class_Terminate_Renamed()

        fT_PROFIL_FhsouCTA = Nothing
        fT_PROFIL_FwsouCTA = Nothing


        fi_reseau_Antigel = Nothing
        fi_reseau_Prechauffage = Nothing
        fi_reseau_Refroidissement = Nothing
        fi_reseau_Humidification = Nothing


    End Sub
    ''' <summary>
    ''' Loads the configuration fields from the child nodes of node. Val returns 0 for empty or
    ''' non-numeric text, so a missing value loads as 0. Results assigned to Short fields are
    ''' narrowed, which rounds fractions.
    ''' </summary>
    Friend Sub FromXML(ByRef node As CX_node)
        c_name = node.Fieldnode("Name").value
        c_Id = Val(node.Fieldnode("Id").value)
        c_TypeCta = Val(node.Fieldnode("typecta").value)
        ' Commas become points because Val accepts only '.' as the decimal separator and stops at
        ' the first other character: "0,75" would read as 0, while "0.75" reads as 0.75.
        c_TypeRegul = Val(Replace(node.Fieldnode("TypeRegul").value, ",", "."))
        c_Gestion_DAC_DAV = Val(Replace(node.Fieldnode("Gestion_DAC_DAV").value, ",", "."))
        c_Echangeur_EffEch = Val(Replace(node.Fieldnode("Echangeur_EffEch").value, ",", "."))
        c_Echangeur_PEchNom = Val(Replace(node.Fieldnode("Echangeur_PEchNom").value, ",", "."))
        c_Bypassage_Echangeur = Val(node.Fieldnode("Bypassage_Echangeur").value)

        c_B_melange_TauxAN = Val(Replace(node.Fieldnode("B_melange_TauxAN").value, ",", "."))
        c_B_melange_P_aux = Val(Replace(node.Fieldnode("B_melange_P_aux").value, ",", "."))
        c_Echangeur_initial = Val(node.Fieldnode("Echangeur_initial").value)
        c_ventilateur_PUIS_occ = Val(Replace(node.Fieldnode("ventilateur_PUIS_occ").value, ",", "."))
        c_ventilateur_PUIS_inoc = Val(Replace(node.Fieldnode("ventilateur_PUIS_inoc").value, ",", "."))

        c_prechauffage_Tcons = Val(Replace(node.Fieldnode("prechauffage_Tcons").value, ",", "."))
        c_prerefroidissement_Tcons = Val(Replace(node.Fieldnode("prerefroidissement_Tcons").value, ",", "."))
        c_humidificateur_wcons = Val(Replace(node.Fieldnode("humidificateur_wcons").value, ",", "."))
        c_Type_reseau = Val(Replace(node.Fieldnode("Type_reseau").value, ",", "."))
        c_id_reseau_Antigel = Val(node.Fieldnode("Id_reseau_Antigel").value)
        c_id_reseau_Prechauffage = Val(node.Fieldnode("Id_reseau_Prechauffage").value)
        c_id_reseau_Refroidissement = Val(node.Fieldnode("Id_reseau_Refroidissement").value)
        c_id_reseau_Humidification = Val(node.Fieldnode("Id_reseau_Humidification").value)
        c_vent_dav = Val(Replace(node.Fieldnode("vent_dav").value, ",", "."))
        c_systeme_ventilation = Val(Replace(node.Fieldnode("systeme_ventilation").value, ",", "."))


    End Sub

    ''' <summary>
    ''' Builds a "CTA" node with one child per configuration field, under the same names FromXML
    ''' reads. Each child is added empty and then filled through the last index of the collection.
    ''' </summary>
    Friend Function ToXml() As CX_node
        Dim n As New CX_node
        n.name = "CTA"

        n.Nodes.Add(New CX_node)
        ' Str writes non-negative numbers with a leading space and '.' as the decimal separator.
        ' Val in FromXML skips the space, so these values can be read back.
        n.Nodes(n.Nodes.Count).SetValues("Id", Str(c_Id))

        n.Nodes.Add(New CX_node)
        n.Nodes(n.Nodes.Count).SetValues("Name", c_name)

        n.Nodes.Add(New CX_node)
        n.Nodes(n.Nodes.Count).SetValues("typecta", Str(c_TypeCta))

        n.Nodes.Add(New CX_node)
        n.Nodes(n.Nodes.Count).SetValues("TypeRegul", Str(c_TypeRegul))

        n.Nodes.Add(New CX_node)
        n.Nodes(n.Nodes.Count).SetValues("Gestion_DAC_DAV", Str(c_Gestion_DAC_DAV))

        n.Nodes.Add(New CX_node)
        n.Nodes(n.Nodes.Count).SetValues("Echangeur_EffEch", Str(c_Echangeur_EffEch))

        n.Nodes.Add(New CX_node)
        n.Nodes(n.Nodes.Count).SetValues("Echangeur_PEchNom", Str(c_Echangeur_PEchNom))

        n.Nodes.Add(New CX_node)
        n.Nodes(n.Nodes.Count).SetValues("Bypassage_Echangeur", Str(c_Bypassage_Echangeur))

        n.Nodes.Add(New CX_node)
        n.Nodes(n.Nodes.Count).SetValues("Echangeur_initial", Str(Echangeur_initial))


        n.Nodes.Add(New CX_node)
        n.Nodes(n.Nodes.Count).SetValues("B_melange_TauxAN", Str(c_B_melange_TauxAN))
        n.Nodes.Add(New CX_node)
        n.Nodes(n.Nodes.Count).SetValues("B_melange_P_aux", Str(c_B_melange_P_aux))


        n.Nodes.Add(New CX_node)
        n.Nodes(n.Nodes.Count).SetValues("ventilateur_PUIS_occ", Str(c_ventilateur_PUIS_occ))

        n.Nodes.Add(New CX_node)
        n.Nodes(n.Nodes.Count).SetValues("ventilateur_PUIS_inoc", Str(c_ventilateur_PUIS_inoc))

        n.Nodes.Add(New CX_node)
        n.Nodes(n.Nodes.Count).SetValues("prechauffage_Tcons", Str(c_prechauffage_Tcons))
        n.Nodes.Add(New CX_node)

        n.Nodes(n.Nodes.Count).SetValues("prerefroidissement_Tcons", Str(c_prerefroidissement_Tcons))
        n.Nodes.Add(New CX_node)
        n.Nodes(n.Nodes.Count).SetValues("humidificateur_wcons", Str(c_humidificateur_wcons))

        n.Nodes.Add(New CX_node)
        n.Nodes(n.Nodes.Count).SetValues("Type_reseau", Str(c_Type_reseau))

        n.Nodes.Add(New CX_node)
        n.Nodes(n.Nodes.Count).SetValues("Id_reseau_Antigel", Str(c_id_reseau_Antigel))

        n.Nodes.Add(New CX_node)
        n.Nodes(n.Nodes.Count).SetValues("Id_reseau_Prechauffage", Str(c_id_reseau_Prechauffage))

        n.Nodes.Add(New CX_node)
        n.Nodes(n.Nodes.Count).SetValues("Id_reseau_Refroidissement", Str(c_id_reseau_Refroidissement))

        n.Nodes.Add(New CX_node)
        n.Nodes(n.Nodes.Count).SetValues("Id_reseau_Humidification", Str(c_id_reseau_Humidification))

        n.Nodes.Add(New CX_node)
        n.Nodes(n.Nodes.Count).SetValues("vent_dav", Str(c_vent_dav))

        n.Nodes.Add(New CX_node)
        n.Nodes(n.Nodes.Count).SetValues("systeme_ventilation", Str(c_systeme_ventilation))
        Return n
    End Function

    ''' <summary>
    ''' Prepares fan powers and exchanger settings from the configuration before any time step, and
    ''' stores the building and zone keys for reporting. Only the systeme_ventilation values 1 and 2
    ''' change the fan powers; any other value leaves them as they were.
    ''' </summary>
    Public Sub m_init_cta(ByRef T_cle_bat As Short, ByRef T_cle_zone As Short, ByVal t_Az As Double, ByVal T_usage As Short)

        fT_cle_bat = T_cle_bat
        fT_cle_Zone = T_cle_zone
        fT_TypeCta = c_TypeCta

        ' With TypeCta 0 all configured fan power goes to extraction. Otherwise it is split
        ' evenly: a ventilateur_PUIS_occ of 400 gives 200 to the supply fan and 200 to the
        ' extraction fan.
        If c_systeme_ventilation = 2 Then

            If fT_TypeCta = 0 Then

                ft_Pventilateur_rep_occ = c_ventilateur_PUIS_occ
                ft_Pventilateur_rep_inoc = c_ventilateur_PUIS_inoc
                ft_Pventilateur_sou_occ = 0
                ft_Pventilateur_sou_inoc = 0
                fi_Taux = 0
            Else
                ft_Pventilateur_sou_occ = c_ventilateur_PUIS_occ / 2
                ft_Pventilateur_sou_inoc = c_ventilateur_PUIS_inoc / 2
                ft_Pventilateur_rep_occ = c_ventilateur_PUIS_occ / 2
                ft_Pventilateur_rep_inoc = c_ventilateur_PUIS_inoc / 2

            End If

            ' The configured efficiency is taken as is here, but it may be zeroed again by the
            ' TypeCta check at the end of this method.
            fT_Echangeur_EffEch = c_Echangeur_EffEch


        End If

        If c_systeme_ventilation = 1 Then
            ' For this system the configured exchanger values are overwritten in the c_ fields. A
            ' unit that declares an initial exchanger gets efficiency 0.6 and bypass mode 1;
            ' otherwise the exchanger has efficiency 0. Nominal exchanger power is 0 in both
            ' cases.
            If fT_TypeCta > 0 And c_Echangeur_initial = 1 Then
                fT_Echangeur_EffEch = 0.6
                c_Echangeur_PEchNom = 0
                c_Bypassage_Echangeur = 1
            Else
                fT_Echangeur_EffEch = 0
                c_Echangeur_PEchNom = 0
            End If

            If fT_TypeCta = 0 Then
                ' Same split as above, but based on ft_Pventilateur_conv instead of the configured
                ' powers.
                ft_Pventilateur_rep_occ = ft_Pventilateur_conv
                ft_Pventilateur_rep_inoc = ft_Pventilateur_conv
                ft_Pventilateur_sou_occ = 0
                ft_Pventilateur_sou_inoc = 0
                fi_Taux = 0
            Else
                ft_Pventilateur_sou_occ = ft_Pventilateur_conv / 2
                ft_Pventilateur_sou_inoc = ft_Pventilateur_conv / 2
                ft_Pventilateur_rep_occ = ft_Pventilateur_conv / 2
                ft_Pventilateur_rep_inoc = ft_Pventilateur_conv / 2


            End If

        End If


        ' Applied last, so for TypeCta 0 and 3 the exchanger stays off even if an efficiency was
        ' just copied from the configuration.
        If c_systeme_ventilation = 2 Then 'simple flux
            ' cta sans echangeur
            ' cta sauf melange 100 % ext sans echangeur
            Select Case fT_TypeCta
                Case 0, 3
                    fT_Echangeur_EffEch = 0
                    c_Echangeur_PEchNom = 0
            End Select
        End If

    End Sub
    ''' <summary>
    ''' Runs one full step. Flows and the outside-air fraction come first; extraction gives
    ''' fi_TsRep, which antifreeze and exchanger need; mixing needs fi_TsEch and fi_TsRep; each
    ''' later stage heats, cools or humidifies the previous outlet. The network and OUT totals come
    ''' last, so they see the final powers.
    ''' </summary>
    Public Sub m_CTA_DFH_ou_DAC()
        m_CTA_debits()
        m_CTA_Extraction()
        m_CTA_SOUFFLAGE_Antigel()
        m_CTA_SOUFFLAGE_Echangeur()
        m_CTA_SOUFFLAGE_Boite_melange()
        m_CTA_SOUFFLAGE_Ventilateur()
        m_CTA_SOUFFLAGE_Prechauffage()
        m_CTA_SOUFFLAGE_Prerefroidissement()
        m_CTA_SOUFFLAGE_Humidification()
        m_Calcul_Mensuelle_CTA()

    End Sub
    ''' <summary>
    ''' Computes this step's volume flows, mass flows and outside-air fraction from the outdoor
    ''' temperature, TypeCta, TypeRegul and the schedule.
    ''' </summary>
    Private Sub m_CTA_debits()

        Dim Tei As Double
        Dim rho As Double

        '.....ENTREES
        Tei = CLIMAT.Tei
        '....debits de fuite
        Call m_Fuites_Reseau()
        '....debits air neuf

        '.....masse volumique ai au soufflage aval
        rho = CST.Patm / CST.Rv / (CST.DeltaG + fI_Wasou) / (fI_Tasou + 273.15)

        ' Density comes from Patm / Rv / (DeltaG + moisture) / absolute temperature, evaluated at
        ' the supply conditions left by the previous step. Dividing the volume flow by 3600 turns
        ' an hourly volume into a per-second mass flow.
        fI_QmaSou = fI_Qvasou / 3600 * rho   '.....calcul du debit au soufflage
        '-debit extrait connu dans batiment
        rho = CST.Patm / CST.Rv / (CST.DeltaG + fi_WaamontRep) / (fi_TaamontRep + 273.15)

        ' The minus sign makes the extract mass flow negative, so m_CTA_Extraction uses its
        ' absolute value.
        fI_QmaRep = -fI_Qvarep / 3600 * rho   '.....calcul du debit au soufflage

        '....TAUX D'OUVERTURE AIR NEUF
        Select Case fT_TypeCta
            Case 0 'extraction sans soufflage

                fi_Taux = 0

            Case 1 'CTA sans soufflage
                fi_Taux = 1
            Case 2 'CTA avec soufflage
                'pilotage dvna effectué au niveau de GESTION
                If c_TypeRegul = 1 Then
                    ' TypeRegul 1: outside the Tenc_dac to Tenf_dac band, the fraction is the
                    ' minimum B_melange_TauxAN, or 0 when the schedule gives no supply. Inside the
                    ' band it rises linearly. Other TypeRegul values leave fi_Taux unchanged.
                    If Tei < CST.Tenc_dac Or Tei > CST.Tenf_dac Then
                        If fT_PROFIL_FwsouCTA(CLIMAT.ISEM) * fT_PROFIL_FhsouCTA(CLIMAT.Hslo) = 0 Then
                            fi_Taux = 0

                        Else
                            fi_Taux = c_B_melange_TauxAN
                        End If

                    Else
                        If fT_PROFIL_FwsouCTA(CLIMAT.ISEM) * fT_PROFIL_FhsouCTA(CLIMAT.Hslo) = 0 Then
                            ' With no supply scheduled, the ramp starts from 0 instead of the
                            ' minimum fraction.
                            fi_Taux = (Tei - CST.Tenc_dac) / (CST.Tenf_dac - CST.Tenc_dac)
                        Else
                            ' Worked example with band limits 10 and 20, TauxAN 0.3 and Tei 15:
                            ' 0.3 + 0.7 × 0.5 = 0.65.
                            fi_Taux = c_B_melange_TauxAN + (1 - c_B_melange_TauxAN) * (Tei - CST.Tenc_dac) / (CST.Tenf_dac - CST.Tenc_dac)
                        End If

                    End If
                ElseIf c_TypeRegul = 2 Then
                    ' TypeRegul 2: below the band, the minimum fraction applies; inside the band,
                    ' the same ramp; above the band but cooler than the extracted air, full
                    ' outside air (1); otherwise the minimum again. Tei exactly at Tenf_dac falls
                    ' in the ramp branch, since that test comes first.
                    If Tei < CST.Tenc_dac Then
                        If fT_PROFIL_FwsouCTA(CLIMAT.ISEM) * fT_PROFIL_FhsouCTA(CLIMAT.Hslo) = 0 Then
                            fi_Taux = 0

                        Else
                            fi_Taux = c_B_melange_TauxAN
                        End If
                    ElseIf Tei >= CST.Tenc_dac And Tei <= CST.Tenf_dac Then
                        If fT_PROFIL_FwsouCTA(CLIMAT.ISEM) * fT_PROFIL_FhsouCTA(CLIMAT.Hslo) = 0 Then
                            fi_Taux = (Tei - CST.Tenc_dac) / (CST.Tenf_dac - CST.Tenc_dac)
                        Else
                            fi_Taux = c_B_melange_TauxAN + (1 - c_B_melange_TauxAN) * (Tei - CST.Tenc_dac) / (CST.Tenf_dac - CST.Tenc_dac)
                        End If
                    ElseIf Tei > CST.Tenf_dac And Tei < fi_TaamontRep Then
                        If fT_PROFIL_FwsouCTA(CLIMAT.ISEM) * fT_PROFIL_FhsouCTA(CLIMAT.Hslo) = 0 Then
                            fi_Taux = 0
                        Else
                            fi_Taux = 1
                        End If
                    ElseIf Tei >= CST.Tenf_dac And Tei >= fi_TaamontRep Then
                        If fT_PROFIL_FwsouCTA(CLIMAT.ISEM) * fT_PROFIL_FhsouCTA(CLIMAT.Hslo) = 0 Then
                            fi_Taux = 0
                        Else
                            fi_Taux = c_B_melange_TauxAN

                        End If

                    End If

                End If
            ' Outside air only: the fraction is 1 in scheduled hours and 0 otherwise.
            Case 3 '100 % air neuf ventile sans recup énergie
                ' soufflage seulement en periode occupee
                If fT_PROFIL_FwsouCTA(CLIMAT.ISEM) * fT_PROFIL_FhsouCTA(CLIMAT.Hslo) = 0 Then
                    fi_Taux = 0
                Else
                    fi_Taux = 1
                End If
        End Select

        ' Any TypeCta outside 0 to 3 keeps the previous fi_Taux here.
        fi_QmaAN = fi_Taux * fI_QmaSou
    End Sub
    ''' <summary>
    ''' Sets a target temperature after the exchanger (0 °C, or -100 which never exceeds Tei and so
    ''' disables the stage). It then derives the air temperature after antifreeze and the heating
    ''' power needed to bring outside air up to the target.
    ''' </summary>
    Private Sub m_CTA_SOUFFLAGE_Antigel()
        Dim T_sou_aval, Tsouantigel As Double
        'debit d'air neuf reellement souffle
        'Temperature air neuf avant antigel
        Select Case fT_TypeCta
            Case 0, 1

                T_sou_aval = 0   ' sans antigel
                ' With no outside air there is nothing to protect, so the target becomes -100 as
                ' for the other types.
                If fi_QmaAN = 0 Then T_sou_aval = -100
            Case 2
                T_sou_aval = -100
            Case 3
                T_sou_aval = -100
        End Select
        ' MAX keeps the divisor at least 1e-7 when efficiency is 0. Example: fi_TsRep 20, target
        ' 0, efficiency 0.6 gives 20 - 20 / 0.6 = -13.3.
        Tsouantigel = fi_TsRep + (T_sou_aval - fi_TsRep) / MAX(0.0000001, fT_Echangeur_EffEch)

        ' The stage never cools: with Tei -5 and -13.3 from above, fi_TsAg is -5.
        fi_TsAg = MAX(CLIMAT.Tei, Tsouantigel)
        ' Power uses the target, not the derived temperature. With Tei -5 and target 0 it is
        ' fi_QmaAN × 5 × CpAir; any target at or below Tei gives 0.
        fi_PchauAg = fi_QmaAN * MAX(0, T_sou_aval - CLIMAT.Tei) * CST.CpAir


    End Sub


    ''' <summary>
    ''' Applies the exchanger to the air leaving antifreeze. Bypass mode 1 skips the exchanger
    ''' outside the heating season, and mode 2 skips it above 15 °C outdoors. A bypassed exchanger
    ''' passes fi_TsAg through and draws no auxiliary power.
    ''' </summary>
    Private Sub m_CTA_SOUFFLAGE_Echangeur()
        'calcul des temperatures + puissances de rejet PAC+ puissances de chauffe
        'puissances de rejet PAC
        If c_Bypassage_Echangeur = 1 And CLIMAT.Flag_Saison_chauffe = 0 Then
            fi_PEch = 0 ' bypassage
            fi_TsEch = fi_TsAg
        Else
            If c_Bypassage_Echangeur = 2 And CLIMAT.Tei > 15 Then
                fi_PEch = 0 ' bypassage
                fi_TsEch = fi_TsAg
            Else
                fi_PEch = c_Echangeur_PEchNom

                ' Recovers the given fraction of the gap to the extracted air. Example: fi_TsAg
                ' -5, fi_TsRep 21, efficiency 0.6 gives -5 + 0.6 × 26 = 10.6.
                fi_TsEch = fi_TsAg + fT_Echangeur_EffEch * (fi_TsRep - fi_TsAg)
            End If

        End If

    End Sub
    Private Sub m_CTA_SOUFFLAGE_Boite_melange()
        '    'calcul de T_Sou_Melange  soufflage Plecum fort: mélange air ext / air repris par cta
        If TypeCTA = 3 Then
            ' For TypeCTA 3 the outdoor temperature replaces the exchanger outlet.
            fi_TsEch = CLIMAT.Tei
        End If


        ' At 0.1 or less, no mixing is computed: temperature passes through, moisture is set to
        ' outdoor moisture and auxiliary power is 0.
        If fI_QmaSou <= 0.1 Then
            fi_Tsmel = fi_TsEch
            fi_wsmel = CLIMAT.Wei
            fi_Pmel = 0
        Else
            ' Mass-weighted mix of the outside-air share and the recirculated share. Example:
            ' supply 2, outside 0.5, fi_TsEch 10, fi_TsRep 22 gives (5 + 33) / 2 = 19.
            fi_Tsmel = (fi_TsEch * fi_QmaAN + fi_TsRep * (fI_QmaSou - fi_QmaAN)) / MAX(0.01, fI_QmaSou)
            fi_wsmel = (CLIMAT.Wei * fi_QmaAN + fi_WaamontRep * (fI_QmaSou - fi_QmaAN)) / MAX(0.01, fI_QmaSou)
            fi_Pmel = c_B_melange_P_aux
        End If
    End Sub
    ''' <summary>
    ''' Chooses the extraction fan power and adds its heat to the extracted air to give fi_TsRep.
    ''' That value is read by the antifreeze, exchanger and mixing stages, so this must run before
    ''' them.
    ''' </summary>
    Private Sub m_CTA_Extraction()


        '    'calcul de T_Rep_Plénum fort: mélange air ext / air repris
        'pow repris
        If fT_TypeCta <> 3 Then
            ' Overwrites the configured vent_dav with 1 for every type except 3, so the fan power
            ' is used unscaled.
            c_vent_dav = 1
        End If

        ' No extract volume flow means no fan power, and then fi_TsRep equals fi_TaamontRep.
        If fI_Qvarep <> 0 Then
            If fT_PROFIL_FwsouCTA(CLIMAT.ISEM) * fT_PROFIL_FhsouCTA(CLIMAT.Hslo) = 0 Then

                If fi_Fcvrl_dac_dav = 0 Then
                    fi_PventRep = ft_Pventilateur_rep_inoc * c_vent_dav

                End If

                If fi_Fcvrl_dac_dav = 2 Then
                    fi_PventRep = ft_Pventilateur_rep_occ * c_vent_dav
                End If
            Else
                fi_PventRep = ft_Pventilateur_rep_occ * c_vent_dav
            End If
        Else
            fi_PventRep = 0
        End If

        ' The temperature rise is power divided by the absolute heat-capacity flow, because
        ' fI_QmaRep is negative. The 1e-6 floor avoids division by zero.
        fi_TsRep = fi_TaamontRep + CST.cta_Ratio_ventilateur * fi_PventRep / MAX(0.000001, Math.Abs(fI_QmaRep * CST.CpAir))
    End Sub
    ''' <summary>
    ''' Picks the supply fan power by the same rules as extraction and adds its heat to the mixed
    ''' air.
    ''' </summary>
    Private Sub m_CTA_SOUFFLAGE_Ventilateur()
        'calcul de Pow_aval_CTA = Pow_Repris_melange
        If fI_Qvasou <> 0 Then
            If fT_TypeCta <> 3 Then
                c_vent_dav = 1
            End If
            If fT_PROFIL_FwsouCTA(CLIMAT.ISEM) * fT_PROFIL_FhsouCTA(CLIMAT.Hslo) = 0 Then
                If fi_Fcvrl_dac_dav = 0 Then
                    fi_PVentSou = ft_Pventilateur_sou_inoc * c_vent_dav
                End If
                If fi_Fcvrl_dac_dav = 2 Then
                    fi_PVentSou = ft_Pventilateur_sou_occ * c_vent_dav

                End If
            Else
                fi_PVentSou = ft_Pventilateur_sou_occ * c_vent_dav

            End If
        Else
            fi_PVentSou = 0
        End If

        If fI_QmaSou <= 0.1 Then
            fi_TsSou = fi_Tsmel
        Else
            ' Example: if cta_Ratio_ventilateur × power is 500 and fI_QmaSou × CpAir is 1000, the
            ' air warms by 0.5.
            fi_TsSou = fi_Tsmel + CST.cta_Ratio_ventilateur * fi_PVentSou / MAX(0.00001, (fI_QmaSou * CST.CpAir))
        End If

    End Sub
    ''' <summary>
    ''' Heats the supply air toward prechauffage_Tcons, only in the heating season and when outdoor
    ''' temperature is 12 or below. In the heating season above 12, fi_Pprechaud is not assigned and
    ''' keeps the value it had before this call.
    ''' </summary>
    Private Sub m_CTA_SOUFFLAGE_Prechauffage()
        'calcul de Ppréchauff_CTA
        If CLIMAT.Flag_Saison_chauffe = 1 Then
            If CLIMAT.Tei <= 12 Then
                ' The outlet temperature never drops below fi_TsSou, and the setpoint used for it
                ' is capped at 20.
                fi_Tsprechaud = MAX(MIN(20, c_prechauffage_Tcons), fi_TsSou)
                ' Example: Tcons 16 and fi_TsSou 12 give fI_QmaSou × CpAir × 4; if fi_TsSou is
                ' already at or above Tcons, the power is 0.
                fi_Pprechaud = fI_QmaSou * CST.CpAir * (MAX(c_prechauffage_Tcons, fi_TsSou) - fi_TsSou)

            Else
                fi_Tsprechaud = fi_TsSou
            End If
        Else
            fi_Tsprechaud = fi_TsSou
            fi_Pprechaud = 0
        End If

    End Sub
    ''' <summary>
    ''' In the cooling season, lowers the heated air to prerefroidissement_Tcons and removes
    ''' moisture according to a coil temperature. It produces sensible and latent powers; outside
    ''' the season, everything passes through unchanged with zero power.
    ''' </summary>
    Private Sub m_CTA_SOUFFLAGE_Prerefroidissement()
        'calcul de Peva_CTA

        Dim p_satb, wsat, Delta_w, T_sou_prerefroid, Tsou_evap As Double
        If CLIMAT.Flag_Saison_refroidissement = 1 Then


            ' Saturation term at the coil temperature CST.prerefroidissement_Tbatt, compared below
            ' with the mixed moisture content.
            p_satb = Math.Exp(18.8161 - 4110.34 / (CST.prerefroidissement_Tbatt + 235)) / 1000
            ' Share of air treated as bypassing the coil, capped at 1. Example with coil 8: Tcons
            ' 18 and inlet 28 give (18 - 8) / (28 - 8) = 0.5.
            Tsou_evap = MIN(1, (c_prerefroidissement_Tcons - CST.prerefroidissement_Tbatt) / MAX(0.000001, fi_Tsprechaud - CST.prerefroidissement_Tbatt))

            ' The MIN with 0 makes this change zero or negative, so the stage can only dry the
            ' air, scaled by the part that passes through the coil.
            Delta_w = MIN(p_satb - fi_wsmel, 0) * (1 - Tsou_evap)
            T_sou_prerefroid = MAX(0, fi_Tsprechaud - c_prerefroidissement_Tcons)
            ' Equals the lower of the inlet and setpoint temperatures. Example: inlet 28 and Tcons
            ' 18 give 18.
            fi_TspreRefroid = fi_Tsprechaud - MAX(0, fi_Tsprechaud - c_prerefroidissement_Tcons)
            fi_WspreRefroid = fi_wsmel + Delta_w
            ' Sensible power as a positive value: fI_QmaSou × CpAir × 10 for the example above.
            fi_PpreRefroid = Math.Abs(fI_QmaSou * (CST.CpAir * (fi_TspreRefroid - fi_Tsprechaud)))
            ' Latent power from the removed moisture times Hfg.
            fI_Platent = fI_QmaSou * (CST.Hfg * Math.Abs(Delta_w))
            If fi_PpreRefroid > 0 Then
                fi_PpreRefroid = fi_PpreRefroid

            End If
            ' For TypeCta 3, no cooling is applied while the outdoor temperature is at or below
            ' the heating setpoint.
            If c_TypeCta = 3 Then
                If CLIMAT.Tei <= c_prechauffage_Tcons Then
                    fi_TspreRefroid = fi_Tsprechaud
                    fi_WspreRefroid = fi_wsmel
                    fi_PpreRefroid = 0
                    fI_Platent = 0
                End If
            End If
        Else
            fi_TspreRefroid = fi_Tsprechaud
            fi_WspreRefroid = fi_wsmel
            fi_PpreRefroid = 0
            fI_Platent = 0

        End If
    End Sub
    ''' <summary>
    ''' Sets the final supply temperature and raises supply moisture to humidificateur_wcons if it
    ''' is below. These values become fI_Tasou and fI_Wasou, which the next step's density
    ''' calculation reads.
    ''' </summary>
    Private Sub m_CTA_SOUFFLAGE_Humidification()

        fI_Tasou = fi_TspreRefroid

        Select Case fT_TypeCta
            Case 0, 1, 2 ' cta sans melange et sans bouch. free

                ' Moisture becomes the larger of the inlet moisture and the setpoint. Example:
                ' setpoint 0.006 and inlet 0.004 add 0.002, costing fI_QmaSou × Hfg × 0.002.
                fI_Wasou = fi_WspreRefroid + MAX(0, c_humidificateur_wcons - fi_WspreRefroid)
                fi_PchaudHR = fI_QmaSou * CST.Hfg * MAX(0, c_humidificateur_wcons - fi_WspreRefroid)
            Case 3 '100 % air neuf ventile sans recup énergie
                ' Outside-air-only units humidify only below CST.Tenc. Other TypeCta values leave
                ' fI_Wasou and fi_PchaudHR unchanged.
                If CLIMAT.Tei < CST.Tenc Then
                    fI_Wasou = fi_WspreRefroid + MAX(0, c_humidificateur_wcons - fi_WspreRefroid)
                    fi_PchaudHR = fI_QmaSou * CST.Hfg * MAX(0, c_humidificateur_wcons - fi_WspreRefroid)
                Else
                    fI_Wasou = fi_WspreRefroid
                    fi_PchaudHR = 0
                End If


        End Select


    End Sub
    ''' <summary>
    ''' Adds this step's stage powers to the attached networks at the stored building and zone keys,
    ''' and adds electrical consumption to OUT. The season flags act as 0/1 multipliers, so heating
    ''' and cooling demands count only in their season; antifreeze and humidification demands are
    ''' not scaled by a season flag.
    ''' </summary>
    Public Sub m_Calcul_Mensuelle_CTA()

        Dim p_brutes As Double
        Dim p_brutes_froid As Double
        p_brutes = 0
        p_brutes_froid = 0
        '' bilan mensuel en puissance    tableaux de sortie indicés [mois , categorie,zones]

        'initialise la puissance mensuelle  du seul cta

        '...Puissance de chauffe necessaire du réseau antigel des CTA
        If Not fi_reseau_Antigel Is Nothing Then
            ' Raises the network's maximum flow temperature to at least 35 and lowers its minimum
            ' return temperature to at most 20. The heating-side networks below do the same.
            fi_reseau_Antigel.fI_En_Requis_CTA_ch(fT_cle_bat, fT_cle_Zone) += fi_PchauAg / 1000
            fi_reseau_Antigel.fI_Tdep_max_ch = MAX(fi_reseau_Antigel.fI_Tdep_max_ch, 35)
            fi_reseau_Antigel.fI_Tret_min_ch = MIN(fi_reseau_Antigel.fI_Tret_min_ch, 20)

            p_brutes += fi_PchauAg
        End If

        '...Puissance de chauffe necessaire du reseau prechauffage des CTA_ = fi_Pprechaud
        If Not fi_reseau_Prechauffage Is Nothing Then
            fi_reseau_Prechauffage.fI_En_Requis_CTA_ch(fT_cle_bat, fT_cle_Zone) += CLIMAT.Flag_Saison_chauffe * fi_Pprechaud / 1000
            fi_reseau_Prechauffage.fI_Tdep_max_ch = MAX(fi_reseau_Prechauffage.fI_Tdep_max_ch, 35)
            fi_reseau_Prechauffage.fI_Tret_min_ch = MIN(fi_reseau_Prechauffage.fI_Tret_min_ch, 20)

            p_brutes += fi_Pprechaud * CLIMAT.Flag_Saison_chauffe
        End If

        '...Puissance de froide necessaire du réseau refroidissement des CTA
        If Not fi_reseau_Refroidissement Is Nothing Then
            fi_reseau_Refroidissement.fI_En_Requis_CTA_fr(fT_cle_bat, fT_cle_Zone) += CLIMAT.Flag_Saison_refroidissement * fi_PpreRefroid / 1000


            fi_reseau_Refroidissement.fI_En_Requis_fr_CTA_latent(fT_cle_bat, fT_cle_Zone) += CLIMAT.Flag_Saison_refroidissement * fI_Platent / 1000


            p_brutes_froid += (fi_PpreRefroid + fI_Platent) * CLIMAT.Flag_Saison_refroidissement
            If p_brutes_froid > 0 Then p_brutes_froid = p_brutes_froid
        End If
        '...Puissance de chauffe necessaire du réseau humidification des CTA_ = fi_PhumidChaud
        If Not fi_reseau_Humidification Is Nothing Then
            fi_reseau_Humidification.fI_En_Requis_CTA_ch(fT_cle_bat, fT_cle_Zone) += fi_PchaudHR / 1000

            p_brutes += fi_PchaudHR

            fi_reseau_Humidification.fI_Tdep_max_ch = MAX(fi_reseau_Humidification.fI_Tdep_max_ch, 35)
            fi_reseau_Humidification.fI_Tret_min_ch = MIN(fi_reseau_Humidification.fI_Tret_min_ch, 20)
        End If

        '... BILAN Mensuel   Par zone2
        If CLIMAT.FLAG_ENV_ThE = True Then
            ' Mixing-box and exchanger powers count as auxiliaries. Both fan powers count as
            ' ventilators and are added to two synthesis categories.
            OUT.Add_Watt_zone(fT_cle_bat, fT_cle_Zone, OUT.p_auxiliaires, OUT.e_Elec, fi_Pmel)
            OUT.Add_synthese_Watt(fT_cle_bat, OUT.synt_conso_aux_generation, fi_Pmel)
            OUT.Add_Watt_zone(fT_cle_bat, fT_cle_Zone, OUT.p_auxiliaires, OUT.e_Elec, fi_PEch)
            OUT.Add_synthese_Watt(fT_cle_bat, OUT.synt_conso_aux_generation, fi_PEch)

            OUT.Add_Watt_zone(fT_cle_bat, fT_cle_Zone, OUT.p_Ventilateurs, OUT.e_Elec, fi_PVentSou + fi_PventRep)
            OUT.Add_synthese_Watt(fT_cle_bat, OUT.synt_conso_aux_autres, fi_PVentSou + fi_PventRep)
            OUT.Add_synthese_Watt(fT_cle_bat, OUT.synt_conso_vent_centraux, fi_PVentSou + fi_PventRep)
        End If


    End Sub
    ''' <summary>
    ''' Zeroes the eight stage powers. A stage that skips assigning its power then reports 0 instead
    ''' of the previous step's value.
    ''' </summary>
    Friend Sub m_INIT_Pas_En_Cours()
        fi_PchauAg = 0
        fi_PEch = 0
        fi_Pmel = 0
        fi_PventRep = 0
        fi_PVentSou = 0
        fi_Pprechaud = 0
        fi_PpreRefroid = 0
        fi_PchaudHR = 0

    End Sub

    ''' <summary>
    ''' Turns specified volume flows into actual ones using the leakage factor. Example: a spec of
    ''' 1000 and ft_cfres 1.05 give 1050.
    ''' </summary>
    Friend Sub m_Fuites_Reseau()

        ' -calcul des fuites par rapport au debit

        '-debit souffle connu dans batiment 
        fI_Qvasou = ft_cfres * fi_QvaSouSpec
        ' These results are the volume flows that m_CTA_debits and
        ' m_DAV_Calcul_Debit_reel_Air_Neuf convert to mass flows.
        fI_Qvarep = ft_cfres * fi_QvaRepSpec

    End Sub
    ''' <summary>
    ''' Sets ft_cfres from the ventilation system and the network type. A Type_reseau outside 0 to 8
    ''' matches no case and leaves ft_cfres unchanged, which is 0 after Clear.
    ''' </summary>
    Friend Sub m_Calcul_Cfres()

        'coef cfres est entre 1 et 2  =1.1 mais 2 si tres mauvais canaux pour les rendements de distribution
        '1 rend =0.95;  2 rend = 0.9
        If c_systeme_ventilation = 1 Then
            ft_cfres = 1.1 'simple flux 
        Else

            Select Case c_Type_reseau
                Case 0, 1, 2, 5, 6  'gaines aero, tole acier, tole inox
                    ft_cfres = 1
                Case 3, 4 'gaines pvc, tout ext
                    ft_cfres = 1.05
                Case 7  'gaines isolee apres 1997
                    ft_cfres = 1.1
                Case 8  'gaines existantes
                    ft_cfres = 1.3
            End Select
        End If
    End Sub
    ''' <summary>
    ''' First pass of the alternative calculation: computes flows and the fraction, then fixes the
    ''' supply temperature and moisture from outdoor temperature. m_DAV_Calcul_Mode2 then uses these
    ''' supply conditions.
    ''' </summary>
    Public Sub m_DAV_Calcul_Mode1()
        'CTA SIMPLE FLUX'
        ' Actions : detemine les debits puis calcule les temperatures au soufflage
        ' ENTREES: voir sousroutines
        ' SORTIES: voir sousroutines
        ' -------  
        ' RQ :calcul des autres items lors du calcul reel suivant
        m_CTA_debits()
        m_DAV_Temp_Soufflage()

    End Sub
    ''' <summary>
    ''' Sets the supply conditions directly from outdoor temperature bands (Tenc_DAV, TextTan_DAV,
    ''' Textref_DAV) and the schedule, instead of from the stage chain.
    ''' </summary>
    Private Sub m_DAV_Temp_Soufflage()
        'Attention: 
        'c_prechauffage_Tcons  est une temp de souflage, il est positionner a -100 dans le programme principal
        ' si il depasse cette temperature on positionne a -100  
        'c_prerefroidissement_Tcons  est une temp de souflage c_prerefroidissement_Tcons, il est positionner a 100 dans le programme principal
        ' si il est infereieur a cette temperature on le passe a 100  
        Dim Tei As Double

        Tei = CLIMAT.Tei
        ' The check reads the setpoints left by the configuration or by the previous call, since
        ' both are overwritten just after it.
        If c_prechauffage_Tcons >= c_prerefroidissement_Tcons Then
            OUT.m_Flag_ALERTE((2))

        End If

        ' Both setpoints are reset every call and written back into the configuration fields. The
        ' heating setpoint applies only at or below Tenc_DAV and the cooling one only at or above
        ' TextTan_DAV; elsewhere the -100 and 100 keep the later stages from acting.
        c_prechauffage_Tcons = -100
        c_prerefroidissement_Tcons = 100

        If Tei <= CST.Tenc_DAV Then c_prechauffage_Tcons = CST.Tcprechaud_DAV
        If Tei >= CST.TextTan_DAV Then c_prerefroidissement_Tcons = CST.Tcprerefroid_DAV


        ' No supply scheduled: cold weather keeps the supply at return-air conditions, and the
        ' middle band uses the interpolation below.
        If fT_PROFIL_FwsouCTA(CLIMAT.ISEM) * fT_PROFIL_FhsouCTA(CLIMAT.Hslo) = 0 Then

            If Tei <= CST.Tenc_DAV Then
                fI_Tasou = fi_TaamontRep
                fI_Wasou = fi_WaamontRep
            End If
            If Tei > CST.Tenc_DAV And Tei <= CST.TextTan_DAV Then
                ' At Tei = Tenc_DAV this gives TextTan_DAV + (fi_TaamontRep - Tcprechaud_DAV). At
                ' Tei = TextTan_DAV it gives TextTan_DAV, so the value slides linearly between the
                ' two.
                fI_Tasou = CST.TextTan_DAV + (fi_TaamontRep - CST.Tcprechaud_DAV) * (CST.TextTan_DAV - CLIMAT.Tei) / (CST.TextTan_DAV - CST.Tenc_DAV)
                fI_Wasou = fi_WaamontRep
            End If
            If Tei > CST.TextTan_DAV And Tei <= CST.Textref_DAV Then
                fI_Tasou = CST.Tcprerefroid_DAV
                fI_Wasou = CLIMAT.Wei
            End If
            If Tei > CST.Textref_DAV Then
                fI_Tasou = CST.Tcprerefroid_DAV
                fI_Wasou = fi_WaamontRep
            End If
        Else
            ' Scheduled supply: heating setpoint in cold weather, TextTan_DAV in the middle band,
            ' cooling setpoint above it. Outdoor moisture is used only between TextTan_DAV and
            ' Textref_DAV.
            If Tei <= CST.Tenc_DAV Then
                fI_Tasou = CST.Tcprechaud_DAV
                fI_Wasou = fi_WaamontRep
            End If
            If Tei > CST.Tenc_DAV And Tei <= CST.TextTan_DAV Then
                fI_Tasou = CST.TextTan_DAV
                fI_Wasou = fi_WaamontRep
            End If
            If Tei > CST.TextTan_DAV And Tei <= CST.Textref_DAV Then
                fI_Tasou = CST.Tcprerefroid_DAV
                fI_Wasou = CLIMAT.Wei
            End If
            If Tei > CST.Textref_DAV Then
                fI_Tasou = CST.Tcprerefroid_DAV
                fI_Wasou = fi_WaamontRep
            End If
        End If


    End Sub
    ''' <summary>
    ''' Recomputes the mass flows with the supply conditions just set by m_DAV_Temp_Soufflage. For
    ''' TypeCta 3 it also rescales the outside-air flow left by m_CTA_debits.
    ''' </summary>
    Public Sub m_DAV_Calcul_Debit_reel_Air_Neuf()
        Dim Tei As Double
        Dim rho As Double
        Dim Q_AN_reel As Double
        Tei = CLIMAT.Tei
        '....debits de fuite
        Call m_Fuites_Reseau()
        '....debits air neuf

        '.....masse volumique ai au soufflage aval
        rho = CST.Patm / CST.Rv / (CST.DeltaG + fI_Wasou) / (fI_Tasou + 273.15)

        ' Same density formula as m_CTA_debits, now at the supply conditions from
        ' m_DAV_Temp_Soufflage.
        fI_QmaSou = fI_Qvasou / 3600 * rho   '.....calcul du debit au soufflage

        '-debit extrait connu dans batiment
        rho = CST.Patm / CST.Rv / (CST.DeltaG + fi_WaamontRep) / (fi_TaamontRep + 273.15)

        fI_QmaRep = -fI_Qvarep / 3600 * rho   '.....calcul du debit au soufflage


        Q_AN_reel = 0
        ' Only TypeCta 3 changes fi_QmaAN; other types keep the value from m_CTA_debits.
        If fT_TypeCta = 3 Then '.....Cas du taux d'ouverture
            ' Calcul du debit reel d'air neuf similaire au taux d'ouverture pour qu'il puisse etre traite au niveau des puissances

            If Tei < CST.Tenc_DAV Then
                Q_AN_reel = fi_QmaAN
            ElseIf Tei > CST.Tenc_DAV And Tei <= CST.TextTan_DAV Then
                ' Linear ramp from fi_QmaAN at Tenc_DAV to the full supply flow at TextTan_DAV.
                ' Example: halfway between, with outside 0.4 and supply 2, the result is 1.2.
                Q_AN_reel = fi_QmaAN + (fI_QmaSou - fi_QmaAN) * (CLIMAT.Tei - CST.Tenc_DAV) / (CST.TextTan_DAV - CST.Tenc_DAV)
            ElseIf Tei > CST.TextTan_DAV And Tei <= CST.Textref_DAV Then
                Q_AN_reel = fI_QmaSou
            Else
                ' Used above Textref_DAV, and also when Tei equals Tenc_DAV exactly, since that
                ' value matches none of the tests above.
                Q_AN_reel = fi_QmaAN
            End If

            fi_QmaAN = Q_AN_reel
        End If
    End Sub


    ''' <summary>
    ''' Second pass: runs the stages from extraction to humidification and then reports.
    ''' m_CTA_SOUFFLAGE_Antigel and m_CTA_SOUFFLAGE_Echangeur are not called, so the mixing box uses
    ''' fi_TsEch as last set (outdoor temperature for TypeCTA 3), and fi_PchauAg and fi_PEch are
    ''' reported with whatever value they hold.
    ''' </summary>
    Public Sub m_DAV_Calcul_Mode2()

        m_DAV_Calcul_Debit_reel_Air_Neuf()

        m_CTA_Extraction()
        m_CTA_SOUFFLAGE_Boite_melange()
        m_CTA_SOUFFLAGE_Ventilateur()

        m_CTA_SOUFFLAGE_Prechauffage()
        m_CTA_SOUFFLAGE_Prerefroidissement()
        m_CTA_SOUFFLAGE_Humidification()
        m_Calcul_Mensuelle_CTA()

    End Sub
    ''' <summary>
    ''' Resets run state, specified flows, fan powers and the leakage factor while keeping the c_
    ''' configuration fields. Afterwards m_init_cta, m_Calcul_Cfres, the profiles and the networks
    ''' must be set again before a step.
    ''' </summary>
    Friend Sub Clear()
        ' Ne pas toucher
        ft_Pventilateur_sou_occ = 0
        ft_Pventilateur_sou_inoc = 0
        ft_Pventilateur_rep_occ = 0
        ft_Pventilateur_rep_inoc = 0


        ft_cfres = 0

        fi_QvaRepSpec = 0
        ft_QvaRepSpec = 0
        fi_QvaSouSpec = 0
        fi_QvaRepSpec_occ = 0
        fi_QvaSouSpec_occ = 0
        fi_QvaRepSpec_inoc = 0
        fi_QvaSouSpec_inoc = 0
        fi_QvaRepSpec_mini = 0
        fi_QvaSouSpec_mini = 0
        fi_QvaRepSpec_mini_inoc = 0
        fi_QvaSouSpec_mini_inoc = 0
        fi_QvaRepSpec_maxi = 0
        fi_QvaSouSpec_maxi = 0
        fT_cle_bat = 0

        fi_Fcvrl_dac_dav = 0
        fi_TaamontRep = 0
        fi_WaamontRep = 0
        fI_QmaRep = 0
        fI_QmaSou = 0
        fi_QmaAN = 0
        fI_Tasou = 0
        fI_Wasou = 0


        fi_PchauAg = 0
        fi_PEch = 0
        fi_Pmel = 0
        fi_PventRep = 0
        fi_PVentSou = 0
        fi_Pprechaud = 0
        fi_PpreRefroid = 0
        fi_PchaudHR = 0

        fi_TsRep = 0
        fi_TsEch = 0
        fi_TsAg = 0
        fi_Tsmel = 0
        fi_wsmel = 0
        fi_TsSou = 0
        fi_Tsprechaud = 0
        fi_TspreRefroid = 0
        fi_WspreRefroid = 0
        fi_Taux = 0
        fI_Platent = 0
        fI_Qvarep = 0
        fI_Qvasou = 0
        fi_besoin_groupe_DAC_DAV = 0
        fi_profil_ventil_prev = 0
        fT_nf_file = 0
        ' Restores the same starting air conditions as the constructor after the zeroing above.
        fi_TaamontRep = 18
        fi_TsRep = 18
        fi_WaamontRep = 1 / 100
        fI_Tasou = 18
        fI_Wasou = 1 / 100

        fi_reseau_Antigel = Nothing
        fi_reseau_Prechauffage = Nothing
        fi_reseau_Refroidissement = Nothing
        fi_reseau_Humidification = Nothing


        ' Reallocates the profiles with all entries 0, so every hour counts as a no-supply period
        ' until new profiles are assigned.
        m_InitTableau()
    End Sub

End Class
