#Region "Réseau ECS"
''' <summary>
''' Hot-water distribution network of one zone. The c_ fields are saved by ToXml and FromXML; the f
''' fields hold calculation state that is rebuilt on each run.
''' </summary>
Public Class VELLATRO_RESEAU_ECS


#Region "Propriétés PERSISTANTES ! CB(ici c'est des DB) les autres de la classe sont INTERNES pas accessibles"

    Private c_name As String
    Private c_Id As Short
    Private c_ID_generation_ecs As Short
    Private c_Ratio_ecs As Double
    Private c_Type_distribution_ecs As Short
    Private c_Lvc As Double
    Private c_NBN As Short
    Private c_Pcirc_ecs As Double


    Property name() As String
        Get
            Return c_name
        End Get
        Set(ByVal Value As String)
            c_name = Value
        End Set
    End Property

    Public Property id() As Short
        Get
            Return c_Id
        End Get
        Set(ByVal Value As Short)
            c_Id = Value
        End Set
    End Property

    Public Property ID_generation_ecs() As Short
        Get
            Return c_ID_generation_ecs
        End Get
        Set(ByVal Value As Short)
            c_ID_generation_ecs = Value
        End Set
    End Property

    Public Property ratio_ecs() As Double
        Get
            Return c_Ratio_ecs
        End Get
        Set(ByVal Value As Double)
            c_Ratio_ecs = Value
        End Set
    End Property
    Public Property Type_distribution_ecs() As Short
        Get
            Return c_Type_distribution_ecs
        End Get
        Set(ByVal Value As Short)
            c_Type_distribution_ecs = Value
        End Set
    End Property
    Public Property NBN() As Short
        Get
            Return c_NBN
        End Get
        Set(ByVal Value As Short)
            c_NBN = Value
        End Set
    End Property
   
    Public Property Lvc() As Double
        Get
            Return c_Lvc
        End Get
        Set(ByVal Value As Double)
            c_Lvc = Value
        End Set
    End Property
    Public Property Pcirc_ecs() As Double
        Get
            Return c_Pcirc_ecs
        End Get
        Set(ByVal Value As Double)
            c_Pcirc_ecs = Value
        End Set
    End Property

#End Region

#Region " Methodes"

    ''' <summary>
    ''' Each child is appended and then reached through Nodes(Nodes.Count), which assumes 1-based
    ''' indexing. Str writes a period as decimal separator and a leading space for non-negative
    ''' numbers.
    ''' </summary>
    Friend Function ToXml() As CX_node
        Dim node As New CX_node
        node.name = "RESEAU_ECS"

        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Name", Me.c_name)

        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Id", CStr(Me.c_Id))

        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("ID_generation_ecs", CStr(Me.c_ID_generation_ecs))

        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Ratio_ecs ", Str(Me.c_Ratio_ecs))

        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Type_distribution_ecs", Str(Me.c_Type_distribution_ecs))

        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Lvc ", Str(Me.c_Lvc))

        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("NBN ", Str(Me.c_NBN))

        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Pcirc_ecs ", Str(Me.c_Pcirc_ecs))

        Return node
    End Function

    ''' <summary>
    ''' Val reads only a period as decimal separator and returns 0 for unreadable text, so commas
    ''' are replaced first. A missing field therefore loads as 0.
    ''' </summary>
    Friend Sub FromXML(ByRef node As CX_node)
        Me.c_name = node.Fieldnode("Name").value
        Me.c_Id = CShort(Val(node.Fieldnode("Id").value))
        Me.c_ID_generation_ecs = CShort(Val(node.Fieldnode("ID_generation_ecs").value))
        Me.c_Ratio_ecs = Val(Replace(node.Fieldnode("Ratio_ecs").value, ",", "."))
        Me.c_Type_distribution_ecs = CShort(Val(node.Fieldnode("Type_distribution_ecs").value))
        Me.c_Lvc = Val(Replace(node.Fieldnode("Lvc").value, ",", "."))
        Me.c_NBN = Val(node.Fieldnode("NbN").value)
        Me.c_Pcirc_ecs = Val(Replace(node.Fieldnode("Pcirc_ecs").value, ",", "."))
    End Sub

#End Region

#Region " Internes pour calculs"

    Private fT_Lvc As Double 'longueur des réseaux en (m)utilisée car ici c'est mono bat et mono zone
    Public ft_Az_ecs As Double    'superficie (m²)
    Public ft_Az As Double ' (m²) en provenance de qd

    Public fI_Qdw_ind As Double
    Public fi_Qdw_col As Double
    Public fi_Qdw_rec As Double

    Public fT_Usage As Short
    Private fT_RdistEcs As Double
    Private fI_RdistEcs As Double

    Public fi_Qw As Double
    Public fi_Qdw As Double


    Public fI_Pcirc_ecs As Double 'électricité consommée pour le fonct des systèmes auxiliaires en (W)
    Public fI_Qcirc_ecs As Double

 
    Public fT_cle_bat As Short
    Public fT_cle_Zone As Short

    'interne nécessaire au calcul de Qecs des distrib bouclées (type3 et 4)
    Private fI_Debit_ecs As Double 'QV  Débit total de l’eau chaude sanitaire requis dans le bâtiment d'habitation en L/min
    Private fT_Lb_def As Double    'longueur de boucle fictive
    Private fT_DeltaP_boucle_ecs As Double
    Private fi_Phyd_boucle_ecs As Double
    Private fI_Eff_circ As Double


    Public fI_Occ As Short
    Public fT_duree_vacances_max_an_ecs As Short
    Public fT_duree_vacances_usage_ecs As Short

#End Region

#Region " Internes (pour composants)"

    Public fi_generation_ecs As VELLATRO_GENERATION 'pointeur sur objet


#End Region

#Region " Méthodes "

    ''' <summary>
    ''' Run before each time step. The recovered loss and the occupation restart from zero, because
    ''' occupation is then built up as a maximum.
    ''' </summary>
    Friend Sub m_INIT_Pas_En_Cours()
        fi_Qdw_rec = 0
        fI_Occ = 0
    End Sub

    ''' <summary>
    ''' Lvc = -1 means no length was entered, so it is estimated from ft_Az. For example, ft_Az 100
    ''' m² and ratio 1 give 20 m for the listed usages and 5 m otherwise. ft_Az must be nonzero.
    ''' </summary>
    Friend Sub m_Init()

        '-------------------
        If Me.c_Lvc = -1 Then
            Select Case Me.fT_Usage
                Case 1, 2, 3
                    fT_Lvc = 0.2 * ft_Az * Me.c_Ratio_ecs
                Case 8
                    fT_Lvc = 0.2 * ft_Az * Me.c_Ratio_ecs
                Case 18, 19, 20, 21, 22, 23, 24, 25
                    fT_Lvc = 0.2 * ft_Az * Me.c_Ratio_ecs
                Case Else
                    fT_Lvc = 0.05 * ft_Az * Me.c_Ratio_ecs
            End Select
        Else
            fT_Lvc = Me.c_Lvc
        End If
        ' This is the length per m². With an estimated length it reduces to 0.2 × ratio or 0.05 ×
        ' ratio, whatever the area.
        fI_RdistEcs = fT_Lvc / ft_Az
    End Sub


    '    -à l'entrée:qwdb (qw ou qdw)(V:24h), Qecs_dist, usage, Azc, Az, centr ou indiv ?, bouclage ?


    ''on travaille par zone ou par bâtiment ???

    Friend Sub m_pertes_reseau_ecs(ByRef occ As Short, ByRef fT_Ratio_reduction_ecs As Double, ByVal is_Heure_ECS As Double)
        Dim QECS_bou As Double
        Dim QECS_hori As Double
        Dim QECS_col_HP As Double
        Dim QECS_col_HC As Double
        Dim QL_ecs As Double

        ' Keeps the highest occupation seen since the last per-step reset.
        fI_Occ = VELLATRO_BIBLIO.Max(fI_Occ, occ)

        QECS_hori = 0
        QECS_bou = 0
        QECS_col_HP = 0
        QECS_col_HC = 0
        QL_ecs = 0

        ' Only type 3 sets the circulator power, so every other type reports 0 W.
        fI_Pcirc_ecs = 0

        ' A type outside 1 to 4 leaves every loss at 0, and fI_Qcirc_ecs keeps its earlier value.
        Select Case Me.c_Type_distribution_ecs

            Case 1 '--------------""  Installation individuelle, pas de bouclage
                ' For example, RdistEcs 0.2 and Qw 1000 give 100.
                QECS_hori = 0.5 * fI_RdistEcs * fi_Qw
                QECS_bou = 0
                QECS_col_HP = 0
                QECS_col_HC = 0

            Case 2    '--------------------------------------- Installation individuelle, bouclage

                ''----------- début mis V3.24
                Dim LVCR As Double
                ' The loop length is taken as 0.4 m per m² of ft_Az_ecs, but it is divided by
                ' ft_Az below.
                LVCR = (0.4) * ft_Az_ecs
                QECS_hori = 0.5 * fI_RdistEcs * fi_Qw
                QECS_bou = 0.5 * (LVCR / ft_Az) * fi_Qw
                QECS_col_HP = 0
                QECS_col_HC = 0
                ''----------- fin mis V3.24

            Case 3  '---------------------------------'Distribution bouclée avec retour. réseau delta T

                ' Le calcul détaillé est limité aux distributions collective avec bouclage.
                ' P circu ecs ( ou faire saisir au ... 200 CESI )

                QECS_hori = 0.5 * fI_RdistEcs * fi_Qw
                QECS_bou = 0

                ' For example, Qw 1000 gives QL 140, split 112 to full hours and 28 to off-peak
                ' hours.
                QL_ecs = 0.14 * fi_Qw 'apport annuel du système de distribution
                QECS_col_HP = 0.8 * QL_ecs   '80% aux heures pleines
                QECS_col_HC = 0.2 * QL_ecs

                If c_Pcirc_ecs = -1 Then   ''non saisie

                    'A réserver article III  certification NF AEC 
                    ' ft_Azc = superficie chauffée  (à réserver il s agit du C2 de la formule du cahier technique)

                    fi_Qdw = fI_Qdw_ind + QL_ecs
                    ' This fi_Qdw value only feeds the flow estimate and is replaced by the total
                    ' further down.
                    fI_Debit_ecs = fi_Qdw / 5.815
                    ' c_NBN must be above 0. For example, Az_ecs 400 and NBN 4 give 2 × (2 × 10 +
                    ' 3 × 3.5) = 61 m, then ΔP = 0.2 × 61 + 10 = 22.2 kPa.
                    fT_Lb_def = 2 * (2 * Math.Pow(ft_Az_ecs / c_NBN, 0.5) + 3 * (c_NBN - 0.5))
                    fT_DeltaP_boucle_ecs = 0.2 * fT_Lb_def + 10 'perte de charge totale dans la boucle pour l’intérieur du bâtiment en kPa,
                    'équation (6);
                    fi_Phyd_boucle_ecs = fI_Debit_ecs * fT_DeltaP_boucle_ecs / 3.6 'puissance hydraulique en W, équation (7);
                    fI_Eff_circ = Math.Pow(fi_Phyd_boucle_ecs, 0.324) / 15.3
                    ' Efficiency is 0 only when hydraulic power is 0. The 20 W floor then applies,
                    ' as it does below.
                    If fI_Eff_circ = 0 Then
                        fI_Pcirc_ecs = 20
                    Else
                        fI_Pcirc_ecs = VELLATRO_BIBLIO.Max(20, fi_Phyd_boucle_ecs / fI_Eff_circ) 'puissance électrique du circulateur en W
                    End If
                Else
                    fI_Pcirc_ecs = c_Pcirc_ecs
                End If
                fI_Qcirc_ecs = fI_Pcirc_ecs   '* conversion heures/pas de temps((W uniquement à la génération.)) 'électricité consommée pour le fonctionnement des systèmes auxiliaires en Wh,


            Case 4  '------------------------------------------------------------------------------ Distribution bouclée sans retour. réseau constant: l'unitee est différente pour ce type de séparation
                QECS_hori = 0.5 * fI_RdistEcs * fi_Qw
                QECS_bou = 0
                '------------------------ 7% besoin net (l'inverse fait par erreur dans le cahier technique
                QL_ecs = 0.07 * fi_Qw
                QECS_col_HP = 0.8 * QL_ecs
                QECS_col_HC = 0.2 * QL_ecs

                '--------- R2− 24 Tableau B.5e: R2− 24 Système: Kefs =  fi_efs=1

                '----------------- calcul de l'électricité consommé par les circulateur
                fI_Qcirc_ecs = QL_ecs * 1000 'électricité consommée pour le fonctionnement des systèmes auxiliaires en Wh,

        End Select

        ' The total loss replaces the provisional fi_Qdw set in type 3.
        fi_Qdw = QECS_hori + QECS_bou + QECS_col_HP + QECS_col_HC

        ' Only 48% of the horizontal and full-hour parts counts as recovered. For example, 100 +
        ' 112 gives 101.76.
        fi_Qdw_rec = (QECS_hori + QECS_col_HP) * 0.48  'seul qq chose est restituée sur le circuit hors volume (ECS16ev m2)

        ' fi_generation_ecs must be set. Clear sets it to Nothing, so this call needs it to be set
        ' again afterwards.
        Me.fi_generation_ecs.m_ECS_reseau_energie_pertes_recup(Me.fT_cle_bat, Me.fT_cle_Zone, fi_Qw, fi_Qdw, fi_Qdw_rec)
        OUT.Add_Watt_zone(fT_cle_bat, fT_cle_Zone, OUT.p_auxiliaires, OUT.e_Elec, fI_Qcirc_ecs)
        OUT.Add_synthese_KiloWatt(fT_cle_bat, OUT.synt_conso_aux_dist_ecs, fI_Qcirc_ecs / 1000)
        ' The generation receives the maximum occupation gathered over the step.
        fi_generation_ecs.fI_Occ = Me.fI_Occ
        '----- si dw pris en compte dans QL alors w sinon Q
    End Sub


    ''' <summary>
    ''' Drops the link to the generation, so m_pertes_reseau_ecs cannot run until it is set again.
    ''' </summary>
    Friend Sub Clear()
        fi_Qw = 0
        fT_cle_bat = 0
        Me.fi_generation_ecs = Nothing
    End Sub

#End Region

End Class
#End Region
