Public Class VELLATRO_RESEAU_EAU_EMETTEUR

#Region "voir explication des variables dans la classe VELLATRO_LOSSE"
    '******************************************************************
    '* - Description : propriétés et méthodes de la classe DISTRIBUTION
    '* - Création    : Janvier 2012
    '******************************************************************

    'propriétés
    Dim c_name As String

    '*** entrées ***
    'pour le CHAUFFAGE
    '   positions dans les variables d'entrées ch: 10,11,12,13,14,15,16,17,18,19,20,2,3,4,5,6,7,8,9
    'pour le REFROIDISSEMENT
    '   positions dans les variables d'entrées fr: 10,11,12,13,14  ,16,17,18,19,20,2,3,4,5,6,7,8,9

    Dim c_Grand_volume As Short 'Distribution 2,3,4
    Dim c_NBN As Short 'Distribution 5
    Dim c_Type_reseau_distribution_ch As Short 'Distribution 6
    Dim c_Type_reseau_distribution_fr As Short 'Distribution 6b
    Dim c_ClasseIsolant_int_ch As Short 'Distribution 7
    Dim c_ClasseIsolant_ext_ch As Short 'Distribution 7b
    Dim c_ClasseIsolant_int_fr As Short 'Distribution 7
    Dim c_ClasseIsolant_ext_fr As Short 'Distribution 7b
    Dim c_Temp_distribution_ch As Short 'Distribution 8
    Dim c_Temp_distribution_fr As Short 'Distribution 8b
    Dim c_Circulateur_presence_ch As Short 'Distribution 9
    Dim c_Circulateur_presence_fr As Short 'Distribution 9b
    Dim c_Circulateur_puissance_ch As Double 'Distribution 9
    Dim c_Circulateur_puissance_fr As Double 'Distribution 9b
    Dim c_Gestion_Dis_ch As Short 'Distribution 12
    Dim c_Circulateur_vitesse_ch As Short 'Distribution 13
    Dim c_Circulateur_vitesse_fr As Short 'Distribution 13b
    Dim c_Lvc_ch As Double 'Distribution 14,excel: D18
    Dim c_Lvc_fr As Double 'Distribution 14,excel: D18
    ''' <summary>
    ''' 0 puts the whole network inside. 1 adds 10 % outside, with its own loss coefficient and
    ''' outside losses.
    ''' </summary>
    Dim c_Ind_VC_HVC As Short 'Distribution 16,excel: D20 pour Pdis_int>0 ou Pdis_ext>0
    Dim c_Sans_Pertes_ch As Short 'Distribution11, excel:D28
    Dim c_Sans_Pertes_fr As Short 'Distribution11, excel:D28
    Dim c_ID_generation_ch As Short 'Distribution11, excel:D28
    Dim c_ID_generation_fr As Short 'Distribution11, excel:D28

    '*** sorties ***
    'donnés annexes
    Public ft_PCC100_partiel As Double 'Traitements des generateurs 16,excel pour Gmisech.bas
    ''' <summary>
    ''' Derived from Temp_distribution_ch by m_Calcul_UL_Pcirc_ch; it is not read from the saved
    ''' settings.
    ''' </summary>
    Public fT_Temp_distribution_ch As Short '1-à 30°c, 2-à 60°c, 3-à 80°c, pour calcul de Pem et repris dans le réseau inter
    'ces données ne sont pas répétitifs pour un BAT donné
    Public ft_Num_BAT As Short 'le numéro du batiment actuel
    Public ft_Num_zone As Short 'le numéro de la zone actuelle

    'données de CHAUFFAGE
    Public fI_nbgdis_ch As Double 'Distribution 1a,excel :L44
    Public fI_Agdis_ch As Double 'Distribution 1b,excel:L45
    Public fI_Ares_ch As Double 'Distribution 4,excel: D22
    Public fI_P50 As Double 'Distribution 17,excel: L65
    Public fi_Qvnom_ch As Double 'Distribution 18 ,excel: G73
    Public fi_UL_int_ch As Double 'Distribution 1a,excel :L49
    Public fi_UL_ext_ch As Double 'Distribution 1a,excel :L50
    Public fI_Pcirc_ch As Double 'Distribution 2a,excel :L54
    Public fI_Pdis_perdu_ch As Double '4,excel: D22
    Public fI_Pdis_recuperable_ch As Double 'Traitements des generateurs 14,excel :D36 ect
    Public fI_Cir_Caux_ch As Double 'Traitements des generateurs 15,excel:D37
    Public fi_TetaD_ch As Double 'Traitements des generateurs 11,excel:D33
    Public fi_TetaR_ch As Double 'Traitements des generateurs 12,excel:D34

    Public fI_nbgdis_fr As Double 'Distribution 1a,excel :L44
    Public fI_Agdis_fr As Double 'Distribution 1b,excel:L45
    Public fI_Ares_fr As Double 'Distribution 4,excel: D22
    Public fI_P15 As Double 'Distribution 17,excel: L65
    Public fi_Qvnom_fr As Double 'Distribution 18 ,excel: G73
    Public fi_UL_int_fr As Double 'Distribution 1a,excel :L49
    Public fi_UL_ext_fr As Double 'Distribution 1a,excel :L50
    Public fI_Pcirc_fr As Double 'Distribution 2a,excel :L54
    Public fI_Pdis_perdu_fr As Double '4,excel: D22
    Public fI_Pdis_recuperable_fr As Double 'Traitements des generateurs 14,excel :D36 ect
    Public fI_Cir_Caux_fr As Double 'Traitements des generateurs 15,excel:D37
    Private fi_TetaD_fr As Double 'Traitements des generateurs 11,excel:D33
    Private fi_TetaR_fr As Double 'Traitements des generateurs 12,excel:D34
    Private fi_TetaM_fr As Double 'Traitements des generateurs 12,excel:D34

    'reseau de distribution: donnes inter batiment 
    Public fi_generation_ch As VELLATRO_Generation
    Public fi_generation_fr As VELLATRO_Generation
#End Region

#Region "Methodes"
    '* Description : Accesseurs
    '* Création    : Avril 2014, modif octobre 2016

    Public Property name() As String
        Get
            Return Me.c_name
        End Get
        Set(ByVal value As String)
            Me.c_name = value
        End Set
    End Property

    Public Property ClasseIsolant_int_ch() As Short
        Get
            Return Me.c_ClasseIsolant_int_ch
        End Get
        Set(ByVal Value As Short)
            Me.c_ClasseIsolant_int_ch = Value
        End Set
    End Property

    Public Property ClasseIsolant_ext_ch() As Short
        Get
            Return Me.c_ClasseIsolant_ext_ch
        End Get
        Set(ByVal Value As Short)
            Me.c_ClasseIsolant_ext_ch = Value
        End Set
    End Property

    Public Property ClasseIsolant_int_fr() As Short
        Get
            Return Me.c_ClasseIsolant_int_fr
        End Get
        Set(ByVal Value As Short)
            Me.c_ClasseIsolant_int_fr = Value
        End Set
    End Property

    Public Property ClasseIsolant_ext_fr() As Short
        Get
            Return Me.c_ClasseIsolant_ext_fr
        End Get
        Set(ByVal Value As Short)
            Me.c_ClasseIsolant_ext_fr = Value
        End Set
    End Property

    Public Property Circulateur_presence_ch() As Short
        Get
            Return Me.c_Circulateur_presence_ch
        End Get
        Set(ByVal Value As Short)
            Me.c_Circulateur_presence_ch = Value
        End Set
    End Property

    Public Property Circulateur_presence_fr() As Short
        Get
            Return Me.c_Circulateur_presence_fr
        End Get
        Set(ByVal Value As Short)
            Me.c_Circulateur_presence_fr = Value
        End Set
    End Property

    Public Property circulateur_puissance_ch() As Double
        Get
            Return Me.c_Circulateur_puissance_ch
        End Get
        Set(ByVal Value As Double)
            Me.c_Circulateur_puissance_ch = Value
        End Set
    End Property

    Public Property circulateur_puissance_fr() As Double
        Get
            Return Me.c_Circulateur_puissance_fr
        End Get
        Set(ByVal Value As Double)
            Me.c_Circulateur_puissance_fr = Value
        End Set
    End Property

    Public Property Circulateur_vitesse_ch() As Short
        Get
            Return Me.c_Circulateur_vitesse_ch
        End Get
        Set(ByVal Value As Short)
            Me.c_Circulateur_vitesse_ch = Value
        End Set
    End Property

    Public Property Circulateur_vitesse_fr() As Short
        Get
            Return Me.c_Circulateur_vitesse_fr
        End Get
        Set(ByVal Value As Short)
            Me.c_Circulateur_vitesse_fr = Value
        End Set
    End Property

    Public Property Grand_volume() As Short
        Get
            Return Me.c_Grand_volume
        End Get
        Set(ByVal Value As Short)
            Me.c_Grand_volume = Value
        End Set
    End Property

    Public Property NBN() As Short
        Get
            Return Me.c_NBN
        End Get
        Set(ByVal Value As Short)
            Me.c_NBN = Value
        End Set
    End Property

    Public Property Type_reseau_distribution_ch() As Short
        Get
            Return Me.c_Type_reseau_distribution_ch
        End Get
        Set(ByVal Value As Short)
            Me.c_Type_reseau_distribution_ch = Value
        End Set
    End Property

    Public Property Type_reseau_distribution_fr() As Short
        Get
            Return Me.c_Type_reseau_distribution_fr
        End Get
        Set(ByVal Value As Short)
            Me.c_Type_reseau_distribution_fr = Value
        End Set
    End Property

    Public Property Temp_distribution_ch() As Short
        Get
            Return Me.c_Temp_distribution_ch
        End Get
        Set(ByVal Value As Short)
            Me.c_Temp_distribution_ch = Value
        End Set
    End Property

    Public Property Temp_distribution_fr() As Short
        Get
            Return Me.c_Temp_distribution_fr
        End Get
        Set(ByVal Value As Short)
            Me.c_Temp_distribution_fr = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposed as Short over a Double field. Reading rounds to a whole number, and fractional
    ''' lengths arrive only through FromXML.
    ''' </summary>
    Public Property Lvc_ch() As Short
        Get
            Return Me.c_Lvc_ch
        End Get
        Set(ByVal Value As Short)
            Me.c_Lvc_ch = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposed as Short over a Double field. Reading rounds to a whole number, and fractional
    ''' lengths arrive only through FromXML.
    ''' </summary>
    Public Property Lvc_fr() As Short
        Get
            Return Me.c_Lvc_fr
        End Get
        Set(ByVal Value As Short)
            Me.c_Lvc_fr = Value
        End Set
    End Property

    Public Property Gestion_Dis_ch() As Short
        Get
            Return Me.c_Gestion_Dis_ch
        End Get
        Set(ByVal Value As Short)
            Me.c_Gestion_Dis_ch = Value
        End Set
    End Property

    Public Property Ind_VC_HVC() As Short
        Get
            Return Me.c_Ind_VC_HVC
        End Get
        Set(ByVal Value As Short)
            Me.c_Ind_VC_HVC = Value
        End Set
    End Property

    Public Property Sans_Pertes_ch() As Short
        Get
            Return Me.c_Sans_Pertes_ch
        End Get
        Set(ByVal Value As Short)
            Me.c_Sans_Pertes_ch = Value
        End Set
    End Property

    Public Property Sans_Pertes_fr() As Short
        Get
            Return Me.c_Sans_Pertes_fr
        End Get
        Set(ByVal Value As Short)
            Me.c_Sans_Pertes_fr = Value
        End Set
    End Property

    Public Property Id_Generation_ch() As Short
        Get
            Return Me.c_ID_generation_ch
        End Get
        Set(ByVal Value As Short)
            Me.c_ID_generation_ch = Value
        End Set
    End Property

    Public Property Id_Generation_fr() As Short
        Get
            Return Me.c_ID_generation_fr
        End Get
        Set(ByVal Value As Short)
            Me.c_ID_generation_fr = Value
        End Set
    End Property

    Friend Function ToXml() As CX_node
        Dim nodeZone As New CX_node

        nodeZone.name = "RESEAU_DISTRIBUTION"

        nodeZone.Nodes.Add(New CX_node)
        ' Each SetValues targets the entry at index Count, which is the node just added only if
        ' Nodes is indexed from 1.
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("Name", Me.c_name)
        nodeZone.Nodes.Add(New CX_node)
        ' Str always writes "." as the decimal separator and adds a leading space to non-negative
        ' numbers. Val on reading accepts both.
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("Grand_volume", Str(Me.c_Grand_volume))
        nodeZone.Nodes.Add(New CX_node)
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("NbN", Str(Me.c_NBN))
        nodeZone.Nodes.Add(New CX_node)
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("Type_reseau_distribution_ch", Str(Me.c_Type_reseau_distribution_ch))
        nodeZone.Nodes.Add(New CX_node)
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("Type_reseau_distribution_fr", Str(Me.c_Type_reseau_distribution_fr))
        nodeZone.Nodes.Add(New CX_node)
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("ClasseIsolant_ext_ch", Str(Me.c_ClasseIsolant_ext_ch))
        nodeZone.Nodes.Add(New CX_node)
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("ClasseIsolant_int_ch", Str(Me.c_ClasseIsolant_int_ch))
        nodeZone.Nodes.Add(New CX_node)
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("ClasseIsolant_ext_fr", Str(Me.c_ClasseIsolant_ext_fr))
        nodeZone.Nodes.Add(New CX_node)
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("ClasseIsolant_int_fr", Str(Me.c_ClasseIsolant_int_fr))
        nodeZone.Nodes.Add(New CX_node)
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("Temp_distribution_ch", Str(Me.c_Temp_distribution_ch))
        nodeZone.Nodes.Add(New CX_node)
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("Temp_distribution_fr", Str(Me.c_Temp_distribution_fr))
        nodeZone.Nodes.Add(New CX_node)
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("Circulateur_presence_ch", Str(Me.c_Circulateur_presence_ch))
        nodeZone.Nodes.Add(New CX_node)
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("Circulateur_presence_fr", Str(Me.c_Circulateur_presence_fr))
        nodeZone.Nodes.Add(New CX_node)
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("Circulateur_puissance_ch", Str(Me.c_Circulateur_puissance_ch))
        nodeZone.Nodes.Add(New CX_node)
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("Circulateur_puissance_fr", Str(Me.c_Circulateur_puissance_fr))
        nodeZone.Nodes.Add(New CX_node)
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("Circulateur_vitesse_ch", Str(Me.c_Circulateur_vitesse_ch))
        nodeZone.Nodes.Add(New CX_node)
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("Circulateur_vitesse_fr", Str(Me.c_Circulateur_vitesse_fr))
        nodeZone.Nodes.Add(New CX_node)
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("Gestion_Dis_ch", Str(Me.c_Gestion_Dis_ch))
        nodeZone.Nodes.Add(New CX_node)
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("Lvc_ch", Str(Me.c_Lvc_ch))
        nodeZone.Nodes.Add(New CX_node)
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("Lvc_fr", Str(Me.c_Lvc_fr))
        nodeZone.Nodes.Add(New CX_node)
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("Sans_Pertes_fr", Str(Me.c_Sans_Pertes_fr))
        nodeZone.Nodes.Add(New CX_node)
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("Sans_Pertes_ch", Str(Me.c_Sans_Pertes_ch))
        nodeZone.Nodes.Add(New CX_node)
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("ID_generation_ch", Str(Me.c_ID_generation_ch))
        nodeZone.Nodes.Add(New CX_node)
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("ID_generation_fr", Str(Me.c_ID_generation_fr))
        nodeZone.Nodes.Add(New CX_node)
        nodeZone.Nodes(nodeZone.Nodes.Count).SetValues("Ind_VC_HVC", Str(Me.c_Ind_VC_HVC))

        Return nodeZone
    End Function

    ''' <summary>
    ''' Fields are read by name, so the element order may differ from ToXml.
    ''' </summary>
    Friend Sub FromXML(ByRef node As CX_node)
        With node
            Me.c_name = .Fieldnode("Name").value
            ' Val returns a Double. Assigning it to a Short rounds it, and values outside the
            ' Short range throw.
            Me.c_Grand_volume = Val(.Fieldnode("Grand_volume").value)
            Me.c_NBN = Val(.Fieldnode("NbN").value)
            Me.c_Type_reseau_distribution_ch = Val(.Fieldnode("Type_reseau_distribution_ch").value)
            Me.c_Type_reseau_distribution_fr = Val(.Fieldnode("Type_reseau_distribution_fr").value)
            Me.c_ClasseIsolant_int_ch = Val(.Fieldnode("ClasseIsolant_int_ch").value)
            Me.c_ClasseIsolant_ext_ch = Val(.Fieldnode("ClasseIsolant_ext_ch").value)
            Me.c_ClasseIsolant_int_fr = Val(.Fieldnode("ClasseIsolant_int_fr").value)
            Me.c_ClasseIsolant_ext_fr = Val(.Fieldnode("ClasseIsolant_ext_fr").value)
            Me.c_Temp_distribution_ch = Val(.Fieldnode("Temp_distribution_ch").value)
            Me.c_Temp_distribution_fr = Val(.Fieldnode("Temp_distribution_fr").value)
            Me.c_Circulateur_presence_ch = Val(.Fieldnode("Circulateur_presence_ch").value)
            Me.c_Circulateur_presence_fr = Val(.Fieldnode("Circulateur_presence_fr").value)

            ' Val stops at a comma, so commas are turned into points first to keep the decimals of
            ' older files.
            Me.c_Circulateur_puissance_ch = Val(Replace(.Fieldnode("Circulateur_puissance_ch").value, ",", "."))
            Me.c_Circulateur_puissance_fr = Val(Replace(.Fieldnode("Circulateur_puissance_fr").value, ",", "."))

            Me.c_Circulateur_vitesse_ch = Val(.Fieldnode("Circulateur_vitesse_ch").value)
            Me.c_Circulateur_vitesse_fr = Val(.Fieldnode("Circulateur_vitesse_fr").value)
            Me.c_Gestion_Dis_ch = Val(.Fieldnode("Gestion_Dis_ch").value)

            Me.c_Lvc_ch = Val(Replace(.Fieldnode("Lvc_ch").value, ",", "."))
            Me.c_Lvc_fr = Val(Replace(.Fieldnode("Lvc_fr").value, ",", "."))

            ' Sans_Pertes is a Short, so a decimal value is rounded here.
            Me.c_Sans_Pertes_fr = Val(Replace(.Fieldnode("Sans_Pertes_fr").value, ",", "."))
            Me.c_Sans_Pertes_ch = Val(Replace(.Fieldnode("Sans_Pertes_ch").value, ",", "."))

            Me.c_ID_generation_ch = Val(.Fieldnode("ID_generation_ch").value)
            Me.c_ID_generation_fr = Val(.Fieldnode("ID_generation_fr").value)

            Me.c_Ind_VC_HVC = Val(.Fieldnode("Ind_VC_HVC").value)
        End With

    End Sub

    Friend Sub m_INIT_Pas_En_Cours()
        '* Description : INIT_Pas_En_Cours est appelée 
        '                à chaque changement de zone et de pas de temps
        '***********************************************************************************************************

        Me.fI_Pdis_perdu_ch = 0
        Me.fI_Pdis_recuperable_ch = 0
        Me.fI_Cir_Caux_ch = 0

        ' The 20 °C reset is what the heating calculation passes to the generator when no flow is
        ' computed. This method must run before each m_Calcul_Pdis_emetteurs_ch or
        ' m_Calcul_Pdis_emetteurs_fr, or the previous step's temperatures and losses carry over.
        Me.fi_TetaD_ch = 20
        Me.fi_TetaR_ch = 20
        Me.fI_Pdis_recuperable_fr = 0
        Me.fI_Pdis_perdu_fr = 0
        Me.fI_Cir_Caux_fr = 0

        Me.fi_TetaD_fr = 20
        Me.fi_TetaR_fr = 20
    End Sub

    ''' <summary>
    ''' m_Calcul_UL_Pcirc_fr and m_INIT_Pas_En_Cours must run first.
    ''' </summary>
    Friend Sub m_Calcul_Pdis_emetteurs_fr(ByRef fI_PsensREFreq As Double, ByRef fI_Platent As Double, ByRef Type_emetteur_fr As Double)
        '* Description : calcul des pertes par distribution et émission 
        '                (le circulateur est le circulateur installé dans la distribution pour les eaux glacées et non celui du générateur
        '                la centrale a plusieurs entrées, plusieurs émetteurs et plusieurs sorties.
        '                l'entrée par laquelle va passer  le fluide est une caractéristique de la gestion des émetteurs
        '
        '***********************************************************************************************************
        '* Remarque    : calcul des valeurs intermédaires avant de passer à la zone suivante
        '***********************************************************************************************************

        Dim fI_Temp_D_fr As Double 'température de départ
        Dim fI_Temp_Me_fr As Double 'température moyenne

        Dim fI_Conv As Double 'facteur de convection  (part de la puissance de ventilo qui réchauffe l'air soufflé)

        If VELLATRO_BIBLIO.CLIMAT.Flag_Saison_refroidissement = 1 And Me.c_Sans_Pertes_fr = 0 Then
            ' A demand of zero with speed code above 1 counts as a stopped pump: no auxiliary
            ' energy and no losses.
            If fI_PsensREFreq = 0 And (Me.c_Circulateur_vitesse_fr > 1) Then
                Me.fI_Cir_Caux_fr = 0
                Me.fI_Pdis_perdu_fr = 0
                Me.fI_Pdis_recuperable_fr = 0
            Else
                ' fi_Qvnom_fr comes from m_Calcul_UL_Pcirc_fr, so sizing must run before this. A
                ' zero flow means no losses and no pump.
                If Me.fi_Qvnom_fr > 0 Then
                    Me.fi_TetaD_fr = CST.Temp_distrib_fr(Me.Temp_distribution_fr, 1)

                    fI_Temp_D_fr = Me.fi_TetaD_fr - 25
                    fI_Conv = Me.fi_Qvnom_fr

                    ' Return temperature rises with demand over flow. TetaD 7, demand 34.4 and
                    ' flow 17.2 give a return of 9 and a mean of 8. The 0.00001 floor keeps the
                    ' division defined.
                    Me.fi_TetaR_fr = Me.fi_TetaD_fr + fI_PsensREFreq / VELLATRO_BIBLIO.Max(fI_Conv, 0.00001)
                    fI_Temp_Me_fr = (Me.fi_TetaD_fr + Me.fi_TetaR_fr) / 2

                    ' Ind_VC_HVC values other than 0 and 1 keep the losses at whatever
                    ' m_INIT_Pas_En_Cours left.
                    If Me.Ind_VC_HVC = 0 Then
                        'on calcule les pertes par déperdition 
                        If 25 > fI_Temp_Me_fr Then
                            ' Losses count only while the mean water temperature is below 25. UL
                            ' 50 and a mean of 10 give 50·15/1000 = 0.75.
                            Me.fI_Pdis_recuperable_fr = Me.fi_UL_int_fr * (25 - fI_Temp_Me_fr) / 1000
                            Me.fI_Pdis_perdu_fr = 0
                        Else
                            Me.fI_Pdis_recuperable_fr = 0
                            Me.fI_Pdis_perdu_fr = 0
                        End If
                    ElseIf Me.Ind_VC_HVC = 1 Then
                        If 25 > fI_Temp_Me_fr Then
                            Me.fI_Pdis_recuperable_fr = Me.fi_UL_int_fr * (25 - fI_Temp_Me_fr) / 1000
                        Else
                            Me.fI_Pdis_recuperable_fr = 0
                        End If
                        ' Not clamped. It turns negative when Tei is below the mean water
                        ' temperature, unlike the heating side, which clamps at 0.
                        Me.fI_Pdis_perdu_fr = Me.fi_UL_ext_fr * (CLIMAT.Tei - fI_Temp_Me_fr) / 1000
                    End If

                    'on calcule les pertes par circulateur 
                    If Me.Circulateur_vitesse_fr = 0 Or Me.Circulateur_vitesse_fr = 2 Then
                        ' Speed codes 0 and 2 bill full pump power; every other code bills half.
                        ' The /1000 turns W into the kW passed to Add_KiloWatt_zone. 200 W gives
                        ' 0.2 or 0.1.
                        Me.fI_Cir_Caux_fr = Me.fI_Pcirc_fr / 1000
                    Else
                        Me.fI_Cir_Caux_fr = Me.fI_Pcirc_fr * 0.5 / 1000
                    End If
                Else
                    Me.fI_Cir_Caux_fr = 0
                    Me.fI_Pdis_perdu_fr = 0
                    Me.fI_Pdis_recuperable_fr = 0
                End If
            End If
        Else
            Me.fI_Cir_Caux_fr = 0
            Me.fI_Pdis_perdu_fr = 0
            Me.fI_Pdis_recuperable_fr = 0
        End If
        ' Applied after the season logic, so it overrides every branch above.
        If Not CLIMAT.FLAG_ENV_ThE Then
            Me.fI_Cir_Caux_fr = 0
            Me.fI_Pdis_perdu_fr = 0
            Me.fI_Pdis_recuperable_fr = 0
        End If

        If (fI_PsensREFreq + fI_Platent > 0) And CLIMAT.Flag_Saison_refroidissement Then
            OUT.Add_periode_refroidissement((Me.ft_Num_BAT))
        End If
        ' mise à jour bpur le calcul de la puissance nécessaise
        fi_generation_fr.fI_En_Requis_fr(Me.ft_Num_BAT, Me.ft_Num_zone) += fI_PsensREFreq
        ' These sums, like the one just above, run in every season and even when the losses were
        ' zeroed. Several emitters of one zone add up. fi_generation_fr, ft_Num_BAT and
        ' ft_Num_zone must be set before the call.
        fi_generation_fr.fI_Platent(Me.ft_Num_BAT, Me.ft_Num_zone) += fI_Platent
        'mise à jour pour le calcul de pdis_recupérable
        fi_generation_fr.fI_Pdis_perdu_fr(Me.ft_Num_BAT, Me.ft_Num_zone) += Me.fI_Pdis_perdu_fr
        fi_generation_fr.fI_Pdis_recuperable_fr(Me.ft_Num_BAT, Me.ft_Num_zone) += Me.fI_Pdis_recuperable_fr
        fi_generation_fr.fI_Caux_Circ_fr(Me.ft_Num_BAT, Me.ft_Num_zone) += Me.fI_Cir_Caux_fr

        If fi_generation_fr.fT_Reseau_Inter_Existe Then
            With fi_generation_fr.Reseau_Inter
                .fI_En_Requis_fr += fI_PsensREFreq
            End With
        End If
        ' mise à jour des consommations des reseaux et des postes pour calcul énergie finale
        OUT.Add_KiloWatt_zone(Me.ft_Num_BAT, Me.ft_Num_zone, OUT.p_auxiliaires, OUT.e_Elec, Me.fI_Cir_Caux_fr)
        OUT.Add_synthese_KiloWatt(Me.ft_Num_BAT, OUT.synt_conso_aux_dist_fr, Me.fI_Cir_Caux_fr)

    End Sub

    ''' <summary>
    ''' m_Calcul_UL_Pcirc_ch and m_INIT_Pas_En_Cours must run first. The first sets the flow, P50
    ''' and fT_Temp_distribution_ch; the second resets the temperatures.
    ''' </summary>
    Friend Sub m_Calcul_Pdis_emetteurs_ch(ByRef fI_PsensCHAreq As Double, ByRef Type_emetteur_ch As Double)
        '* Cette fonction calcule les puissances de pertes en excès si c'est positif et en défaut si c'est négatif à la rentrée du générateur
        '* Compte tenu du régime de la saison de chauffe et des caractéristiques de la distribution.
        '* Entrees  :fI_PsensCHAreq en W Puissance de chauffage à fournir aux émetteurs à la sortie du réseau de distribution 
        '* Entrees  :fI_Pcirc_ch en W la puissance du circulateur qui circule en hors gel
        '* Sorties : fI_Pdis_perdu_ch et fI_Pdis_recuperable_ch calculés par zone en W parvenus au bout de la distribution
        '* Sorties : fi_TetaD_ch et fi_TetaR_ch : Températures de départ du réseau de distribution par zone
        '***********************************************************************************************************

        Dim fI_Temp_D_ch As Double 'température de départ
        Dim fI_Temp_Me_ch As Double 'température moyenne

        Dim fI_dTeD_rech As Double 'température de soufflage moyen
        Dim fI_Conv As Double 'facteur de convection  (part de la puissance de ventilo qui réchauffe l'air soufflé)

        ' on ne traite pas toute les saisons en dehors de la saison de chauffe et sans pertes :
        If VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe = 1 And Me.c_Sans_Pertes_ch = 0 Then
            ' A demand of zero with speed code above 1 counts as a stopped pump, so no auxiliary
            ' energy and no losses.
            If fI_PsensCHAreq = 0 And (Me.c_Circulateur_vitesse_ch > 1) Then
                Me.fI_Cir_Caux_ch = 0
                Me.fI_Pdis_perdu_ch = 0
                Me.fI_Pdis_recuperable_ch = 0
            Else
                If Me.fi_Qvnom_ch > 0 Then

                    'Calcul de température
                    Select Case Me.c_Gestion_Dis_ch
                        Case 1 'cas du radiateur
                            ' Mean excess over 20 °C from the emitter curve, scaled to P50 with
                            ' the same exponent n used when P50 was sized. At P = P50 the excess
                            ' is exactly 50. At P = P50/2 with n 1.3 it is 50·0.5^0.769 ≈ 29.3.
                            fI_Temp_Me_ch = 50 * (fI_PsensCHAreq / fI_P50) ^ (1 / CST.Coef_n(Type_emetteur_ch))
                            fI_dTeD_rech = fI_PsensCHAreq / (1.163 * Me.fi_Qvnom_ch)
                            ' Inverts the logarithmic mean temperature difference. It turns the
                            ' mean excess fI_Temp_Me_ch and the water drop fI_dTeD_rech into the
                            ' supply excess. Example: drop 10 and mean 30 give x = 1/3 and
                            ' 10·e^x/(e^x−1) ≈ 35.3, so TetaD ≈ 55.3 and TetaR ≈ 45.3. The 0.00001
                            ' floors matter at zero demand: the drop and the mean are both 0, and
                            ' the supply excess comes out as 0 instead of dividing by zero.
                            fI_Temp_D_ch = (fI_dTeD_rech * Math.Exp(fI_dTeD_rech / VELLATRO_BIBLIO.Max(0.00001, fI_Temp_Me_ch))) / VELLATRO_BIBLIO.Max(0.00001, Math.Exp(fI_dTeD_rech / VELLATRO_BIBLIO.Max(0.00001, fI_Temp_Me_ch)) - 1)

                            Me.fi_TetaD_ch = 20 + fI_Temp_D_ch

                            Me.fi_TetaR_ch = Me.fi_TetaD_ch - fI_dTeD_rech
                            fI_Conv = Me.fi_Qvnom_ch
                            ' From here on fI_Temp_Me_ch is an absolute temperature in every case,
                            ' which the loss formulas below rely on.
                            fI_Temp_Me_ch = (Me.fi_TetaD_ch + Me.fi_TetaR_ch) / 2
                        Case 2 'Tous émetteurs sauf circulation d'eau
                            ' Supply temperature falls linearly from the design value at Teb to 20
                            ' °C at 15 °C and never goes below 20. Example: design 60 and Teb −7
                            ' give 40 when Tei is 4.
                            Me.fi_TetaD_ch = VELLATRO_BIBLIO.Max(20, CST.Temp_distrib_ch(Me.fT_Temp_distribution_ch, 4) - (CST.Temp_distrib_ch(Me.fT_Temp_distribution_ch, 4) - 20) * (CLIMAT.Tei - CLIMAT.Teb) / (15 - CLIMAT.Teb))
                            fI_Temp_D_ch = Me.fi_TetaD_ch - 20
                            fI_Conv = Me.fi_Qvnom_ch
                            Me.fi_TetaR_ch = Me.fi_TetaD_ch - fI_PsensCHAreq / VELLATRO_BIBLIO.Max(fI_Conv, 0.00001)
                            fI_Temp_Me_ch = (Me.fi_TetaD_ch + Me.fi_TetaR_ch) / 2
                        Case 3 'circulateurs '
                            Me.fi_TetaD_ch = CST.Temp_distrib_ch(Me.fT_Temp_distribution_ch, 4)
                            fI_Temp_D_ch = Me.fi_TetaD_ch - 20
                            fI_Conv = Me.fi_Qvnom_ch
                            Me.fi_TetaR_ch = Me.fi_TetaD_ch - fI_PsensCHAreq / VELLATRO_BIBLIO.Max(fI_Conv, 0.00001)
                            fI_Temp_Me_ch = (Me.fi_TetaD_ch + Me.fi_TetaR_ch) / 2

                    End Select

                    'on calcule les pertes par distribution sur le poste en entrée de l'émetteur 
                    If Me.Ind_VC_HVC = 0 Then
                        ' A Gestion_Dis_ch value outside 1 to 3 leaves fI_Temp_Me_ch at 0, which
                        ' makes this recoverable loss 0.
                        Me.fI_Pdis_recuperable_ch = VELLATRO_BIBLIO.Max(0, Me.fi_UL_int_ch * (fI_Temp_Me_ch - 20) / 1000)
                        Me.fI_Pdis_perdu_ch = 0
                    ElseIf Me.Ind_VC_HVC = 1 Then
                        Me.fI_Pdis_recuperable_ch = VELLATRO_BIBLIO.Max(0, Me.fi_UL_int_ch * (fI_Temp_Me_ch - 20) / 1000)
                        ' Heating losses are clamped at 0. The outside part uses Tei as the
                        ' surrounding temperature.
                        Me.fI_Pdis_perdu_ch = VELLATRO_BIBLIO.Max(0, Me.fi_UL_ext_ch * (fI_Temp_Me_ch - CLIMAT.Tei) / 1000)
                    End If

                    'on calcule les pertes par circulateur 
                    If Me.c_Circulateur_vitesse_ch = 0 Or Me.c_Circulateur_vitesse_ch = 2 Then
                        Me.fI_Cir_Caux_ch = Me.fI_Pcirc_ch / 1000
                    Else
                        Me.fI_Cir_Caux_ch = Me.fI_Pcirc_ch * 0.5 / 1000
                    End If
                Else
                    Me.fI_Cir_Caux_ch = 0
                    Me.fI_Pdis_perdu_ch = 0
                    Me.fI_Pdis_recuperable_ch = 0
                End If
            End If
        Else
            Me.fI_Cir_Caux_ch = 0
            Me.fI_Pdis_perdu_ch = 0
            Me.fI_Pdis_recuperable_ch = 0
        End If
        'si pas d'enveloppe chauffée on a rien comme emetteurs:
        If Not CLIMAT.FLAG_ENV_ThE Then
            Me.fI_Cir_Caux_ch = 0
            Me.fI_Pdis_perdu_ch = 0
            Me.fI_Pdis_recuperable_ch = 0
        End If

        ' determiner en fonction du type de generateur 
        If (fI_PsensCHAreq > 0) And CLIMAT.Flag_Saison_chauffe Then
            ' Counted only for a positive demand within the heating season, regardless of the loss
            ' branches above.
            OUT.Add_D_chauff_bat((Me.ft_Num_BAT))
            OUT.Add_D_chauff_generation((Me.fi_generation_ch.id))
        End If
        ' ne fonctionne et n'a de sens que si generateur de type existant  cad==1
        fi_generation_ch.fI_En_Requis_ch(Me.ft_Num_BAT, Me.ft_Num_zone) += fI_PsensCHAreq
        fi_generation_ch.fI_Pdis_perdu_ch(Me.ft_Num_BAT, Me.ft_Num_zone) += Me.fI_Pdis_perdu_ch
        ' ne sera pris en compte que si recuperable 
        fi_generation_ch.fI_Pdis_recuperable_ch(Me.ft_Num_BAT, Me.ft_Num_zone) += Me.fI_Pdis_recuperable_ch

        ' les temperatures qui ne sont par la suite  comparées que si recuperable mais qui ne peuvent pas etre mises
        ' a jour avant le calcul de pertes de chaque emetteur car il sont tous traités dans la meme zone compte tenu des hypothèses 
        fi_generation_ch.fI_Tdep_max_ch = VELLATRO_BIBLIO.Max(fi_generation_ch.fI_Tdep_max_ch, Me.fi_TetaD_ch)
        ' Takes the lowest return and highest supply over all emitters of the generator. A zone
        ' that computed no flow still brings the reset value 20, so it can pull fI_Tret_min_ch
        ' down to 20.
        fi_generation_ch.fI_Tret_min_ch = VELLATRO_BIBLIO.Min(fi_generation_ch.fI_Tret_min_ch, Me.fi_TetaR_ch)

        If fi_generation_ch.fT_Reseau_Inter_Existe Then
            With fi_generation_ch.Reseau_Inter
                .fI_En_Requis_ch += fI_PsensCHAreq
            End With
        End If
        ' mise à jour des consommations des reseaux et des postes pour calcul énergie finale
        OUT.Add_KiloWatt_zone(Me.ft_Num_BAT, Me.ft_Num_zone, OUT.p_auxiliaires, OUT.e_Elec, Me.fI_Cir_Caux_ch)
        OUT.Add_synthese_KiloWatt(Me.ft_Num_BAT, OUT.synt_conso_aux_dist_ch, Me.fI_Cir_Caux_ch)
    End Sub

    ''' <summary>
    ''' Sizes one zone's cooling network. It rewrites the flow, loss coefficients and pump power
    ''' each call and adds into Reseau_Inter, so calling it twice for a zone counts that zone twice
    ''' in the totals.
    ''' </summary>
    Friend Sub m_Calcul_UL_Pcirc_fr(ByRef Type_emetteur_fr As Double, ByRef ratio_emission_fr As Double, ByRef c_AGr As Double, ByRef fT_Pnf As Double, ByRef fT_Usage As Short)
        '* Cette fonction calcule le rendement de distribution et la puissance du circulateur
        '* Entrees  : fT_Pnf en kW
        '* Sorties : fi_Qvnom_fr en kW/°K
        '* Sorties : fI_Pcirc_fr en W
        '***********************************************************************************************************

        'Sélecteur de la longueur des canalisations totales 
        Dim fI_Lvc As Double
        Dim fI_Lvc_ext_fr As Double
        Dim fi_Lvc_Total_fr As Double
        Dim fI_Pgdis_max_fr As Double 'puissance
        Dim fi_DeltaPnom_fr As Double

        'init
        fI_Pgdis_max_fr = 0
        fi_DeltaPnom_fr = 0
        fi_Qvnom_fr = 0

        Dim fi_IsolantsVolume As Double
        Dim fi_IsolantsSurface As Double
        fi_IsolantsVolume = 0
        fi_IsolantsSurface = 0

        Dim fI_Aem_fr As Double = ratio_emission_fr * c_AGr
        ' Splits the emitting area into groups of 400 m² without rounding. 1000 m² gives 2.5
        ' groups of 400 m². 250 m² gives 1 group of 250 m².
        fI_nbgdis_fr = Max(1, fI_Aem_fr / 400)       ' unité de base pour le calcul =400 m²
        fI_Agdis_fr = fI_Aem_fr / fI_nbgdis_fr 'Surface en m² par louvre

        ' Linear loss coefficient per metre: the class row's constant plus its slope times a power
        ' term raised to 0.4. The power term uses power per group, not the zone total.
        fi_IsolantsVolume = CST.ClasseIsolant(c_ClasseIsolant_int_fr, 1) + CST.ClasseIsolant(c_ClasseIsolant_int_fr, 2) * ((fT_Pnf / fI_nbgdis_fr * ratio_emission_fr) * CST.Temp_distrib_fr(c_Temp_distribution_fr, 4) / CST.Temp_distrib_fr(c_Temp_distribution_fr, 2)) ^ 0.4
        fi_IsolantsSurface = CST.ClasseIsolant(c_ClasseIsolant_ext_fr, 1) + CST.ClasseIsolant(c_ClasseIsolant_ext_fr, 2) * ((fT_Pnf / fI_nbgdis_fr * ratio_emission_fr) * CST.Temp_distrib_fr(c_Temp_distribution_fr, 4) / CST.Temp_distrib_fr(c_Temp_distribution_fr, 2)) ^ 0.4

        fi_Lvc_Total_fr = 0
        fI_Lvc = 0
        fI_Lvc_ext_fr = 0
        Select Case c_Lvc_fr
            Case -1 'exemple de tableau pour les longueurs de réseau de distribution
                ' −1 selects a length derived from the emitting area times fI_Ares_fr, which the
                ' caller must set first. Any other value is taken as the length itself.
                fI_Lvc = fI_Aem_fr * Me.fI_Ares_fr
            Case Else
                fI_Lvc = Me.c_Lvc_fr
        End Select

        'calcul des longueurs de réseau par unité de surface
        'attention, le ratio d'ugr défini la surface d'ugr par unité de surface
        If Me.c_Ind_VC_HVC = 0 Then
            fI_Lvc_ext_fr = 0
            fi_Lvc_Total_fr = fI_Lvc
        Else
            ' With part of the network outside, 10 % is added on top. A length of 200 gives 20
            ' outside and 220 in total, while UL_int still uses 200.
            fI_Lvc_ext_fr = 0.1 * fI_Lvc
            fi_Lvc_Total_fr = fI_Lvc + fI_Lvc_ext_fr
        End If

        Me.fi_UL_ext_fr = fI_Lvc_ext_fr * fi_IsolantsSurface
        Me.fi_UL_int_fr = fI_Lvc * fi_IsolantsVolume

        'Cette expression correspond à l = ratio_emission_fr fois la longueur dans les locaux situés hors zone chauffés chauffé affecté d'un coefficient 90%, pour avoir le reste situé dans les locaux chauffé.

        'Pour la distribution (ne corresponds pas au calcul du RT), il faudrait diviser la longueur par le nombre d'étage et affecter le coefficient 90% aux étages hors zones chauffés, et les 10% restant affectés au facteur 10% de réduction.

        fi_Qvnom_fr = (fT_Pnf * 1000 * ratio_emission_fr) / (1163 * CST.Temp_distrib_fr(c_Temp_distribution_fr, 3))

        'Calcul de fI_Pgdis_max_fr

        If Me.c_Circulateur_presence_fr = 1 Then
            ' −1 means no power given, so the pump is sized from the network. Presence other than
            ' 1 gives no pump at all.
            If Me.c_Circulateur_puissance_fr = -1 Then 'sans puissance définie donc avec les règles à usage RT
                ' The result is then capped by the total network length.
                fI_Pgdis_max_fr = 5 * CST.Fcot_fr(Me.c_Type_reseau_distribution_fr) * (c_NBN + (fI_Agdis_fr / c_NBN) ^ 0.5)
                'On applique 5w/m2 divisé par le facteur de charge
                fI_Pgdis_max_fr = Min(fi_Lvc_Total_fr, fI_Pgdis_max_fr)
                fi_DeltaPnom_fr = 0.15 * fI_Pgdis_max_fr + CST.DeltaPem_fr(Type_emetteur_fr)
                ' Each group gets at least 30 W. With 2 groups and a pressure·flow product of 100
                ' per group: 6.44·100^0.676 ≈ 145 W, so 290 W in total.
                fI_Pcirc_fr = Max(30, 6.44 * (fi_DeltaPnom_fr * fi_Qvnom_fr / fI_nbgdis_fr) ^ 0.676) * fI_nbgdis_fr
            Else
                'puissance fixée par l'utilisateur
                fI_Pcirc_fr = Me.c_Circulateur_puissance_fr
            End If
        Else
            fI_Pcirc_fr = 0
        End If


        ' Cooling uses a fixed exponent of 1, a plain proportion to a 15 K difference.
        fI_P15 = (fT_Pnf * ratio_emission_fr) * CST.Temp_distrib_fr(c_Temp_distribution_fr, 4) * ((CST.Temp_distrib_fr(Temp_distribution_fr, 2) / 15) ^ (-1))

        'stockage des infos pour ventilation des consommations
        If fi_generation_fr.fT_Reseau_Inter_Existe Then
            With fi_generation_fr.Reseau_Inter
                ' Over several zones the network keeps the largest NBN and pressure drop and sums
                ' flows, areas and powers.
                .fi_NBN = Max(.fi_NBN, c_NBN)
                .fi_PnXSurpXRatem_fr += (fT_Pnf * ratio_emission_fr) * CST.Temp_distrib_fr(c_Temp_distribution_fr, 4)
                .fI_T_dis_Min_fr = Min(.fI_T_dis_Min_fr, c_Temp_distribution_fr)
                .fi_A_fr += fI_Aem_fr
                .fi_DeltaPnom_fr = Max(.fi_DeltaPnom_fr, fi_DeltaPnom_fr)
                .fi_Qvnom_fr += fi_Qvnom_fr
                .fI_P15 += fI_P15
            End With

        End If
    End Sub

    ''' <summary>
    ''' Sizes one zone's heating network. It rewrites the flow, loss coefficients, pump power and
    ''' P50, and adds into Reseau_Inter, so calling it twice for a zone counts that zone twice in
    ''' the totals.
    ''' </summary>
    Friend Sub m_Calcul_UL_Pcirc_ch(ByRef Type_emetteur_ch As Double, ByRef ratio_emission_ch As Double, ByRef c_AGr As Double, ByRef fT_Pnc As Double, ByRef fT_Usage As Short)
        '* Cette fonction calcule le rendement de distribution et la puissance du circulateur
        '* Entrees  : fT_Pnc en kW
        '* Sorties : fI_Q_vnom_ch en kW/°K
        '* Sorties : fI_Pcirc_ch en W
        '***********************************************************************************************************
        If c_Temp_distribution_ch < 4 Then
            ' Groups the nine distribution codes into the three rows of CST.Temp_distrib_ch: 1 to
            ' 3 give 1, 4 to 6 give 2, and anything else gives 3, including 0 and negatives, which
            ' give 1. The heating loss calculation reads this value, so this method must run
            ' first.
            fT_Temp_distribution_ch = 1
        ElseIf c_Temp_distribution_ch > 3 And c_Temp_distribution_ch < 7 Then
            fT_Temp_distribution_ch = 2
        Else
            fT_Temp_distribution_ch = 3
        End If

        'Sélecteur de la longueur des canalisations totales 
        Dim fI_Lvc As Double
        Dim fI_Lvc_ext_ch As Double
        Dim fi_Lvc_Total_ch As Double
        Dim fI_Pgdis_max_ch As Double 'puissance maximale de l'eau glacée dans le réseau de distribution
        Dim fi_DeltaPnom_ch As Double

        'init
        fI_Pgdis_max_ch = 0
        fi_DeltaPnom_ch = 0
        ' Computed below as Pnc·1000·ratio/(1163·ΔT). 50 kW, ratio 1 and ΔT 10 give about 4.30. It
        ' stays 0 when Pnc or the ratio is 0, and that switches off every heating loss and the
        ' pump in m_Calcul_Pdis_emetteurs_ch.
        fi_Qvnom_ch = 0

        Dim fi_IsolantsVolume As Double
        Dim fi_IsolantsSurface As Double
        fi_IsolantsVolume = 0
        fi_IsolantsSurface = 0

        Dim fI_Aem_ch As Double = ratio_emission_ch * c_AGr
        ' Splits the emitting area into groups of 400 m² without rounding. 1000 m² gives 2.5
        ' groups of 400 m². 250 m² gives 1 group of 250 m².
        fI_nbgdis_ch = Max(1, fI_Aem_ch / 400)       ' unité de base pour le calcul =400 m²
        fI_Agdis_ch = fI_Aem_ch / fI_nbgdis_ch  'Surface en m² par louvre

        fi_IsolantsVolume = CST.ClasseIsolant(c_ClasseIsolant_int_ch, 1) + CST.ClasseIsolant(c_ClasseIsolant_int_ch, 2) * ((fT_Pnc / fI_nbgdis_ch * ratio_emission_ch) * CST.Temp_distrib_ch(fT_Temp_distribution_ch, 3) / CST.Temp_distrib_ch(fT_Temp_distribution_ch, 1)) ^ 0.4
        fi_IsolantsSurface = CST.ClasseIsolant(c_ClasseIsolant_ext_ch, 1) + CST.ClasseIsolant(c_ClasseIsolant_ext_ch, 2) * ((fT_Pnc / fI_nbgdis_ch * ratio_emission_ch) * CST.Temp_distrib_ch(fT_Temp_distribution_ch, 3) / CST.Temp_distrib_ch(fT_Temp_distribution_ch, 1)) ^ 0.4

        'calcul des longueurs de réseau par unité de surface
        fi_Lvc_Total_ch = 0
        fI_Lvc = 0
        fI_Lvc_ext_ch = 0
        Select Case c_Lvc_ch
            Case -1 'exemple de tableau pour les longueurs de réseau de distribution
                ' −1 selects a length derived from the emitting area times fI_Ares_ch, which the
                ' caller must set first. Any other value is taken as the length itself.
                fI_Lvc = fI_Aem_ch * Me.fI_Ares_ch
            Case Else
                fI_Lvc = Me.c_Lvc_ch
        End Select

        If Me.c_Ind_VC_HVC = 0 Then
            fI_Lvc_ext_ch = 0
            fi_Lvc_Total_ch = fI_Lvc
        Else
            ' With part of the network outside, 10 % is added on top. A length of 200 gives 20
            ' outside and 220 in total, while UL_int still uses 200.
            fI_Lvc_ext_ch = 0.1 * fI_Lvc
            fi_Lvc_Total_ch = fI_Lvc + fI_Lvc_ext_ch
        End If

        Me.fi_UL_ext_ch = fI_Lvc_ext_ch * fi_IsolantsSurface
        Me.fi_UL_int_ch = fI_Lvc * fi_IsolantsVolume

        'Cette expression correspond à l = ratio_emission_ch fois la longueur dans les locaux situés hors zone chauffés chauffé affecté d'un coefficient 90%, pour avoir le reste situé dans les locaux chauffé.
        'en chauffage
        'Pour la distribution (ne corresponds pas au calcul du RT), il faudrait diviser la longueur par le nombre d'étage et affecter le coefficient 90% aux étages hors zones chauffés, et les 10% restant affectés au facteur 10% de réduction.

        fi_Qvnom_ch = (fT_Pnc * 1000 * ratio_emission_ch) / (1163 * CST.Temp_distrib_ch(fT_Temp_distribution_ch, 2))

        'Calcul de fI_Pgdis_max_ch
        If Me.c_Circulateur_presence_ch = 1 Then
            ' −1 means no power given, so the pump is sized from the network. Presence other than
            ' 1 gives no pump at all.
            If Me.c_Circulateur_puissance_ch = -1 Then 'sans puissance définie donc avec les règles à usage RT
                fI_Pgdis_max_ch = 5 * CST.Fcot(c_Type_reseau_distribution_ch) * (c_NBN + (fI_Agdis_ch / c_NBN) ^ 0.5)
                'On applique 5w/m2 divisé par le facteur de charge
                fI_Pgdis_max_ch = Min(fi_Lvc_Total_ch, fI_Pgdis_max_ch)
                fi_DeltaPnom_ch = 0.15 * fI_Pgdis_max_ch + CST.DeltaPem(Type_emetteur_ch)
                ' Each group gets at least 30 W. With 2 groups and a pressure·flow product of 100
                ' per group: 6.44·100^0.676 ≈ 145 W, so 290 W in total.
                fI_Pcirc_ch = Max(30, 6.44 * (fi_DeltaPnom_ch * fi_Qvnom_ch / fI_nbgdis_ch) ^ 0.676) * fI_nbgdis_ch
            Else
                'puissance fixée par l'utilisateur
                fI_Pcirc_ch = Me.c_Circulateur_puissance_ch
            End If
        Else
            fI_Pcirc_ch = 0
        End If


        ' Power rescaled to a 50 K excess with the emitter exponent. A column-1 value of 40 and n
        ' 1.3 give a factor of 0.8^−1.3 ≈ 1.337.
        fI_P50 = (fT_Pnc * ratio_emission_ch) * CST.Temp_distrib_ch(fT_Temp_distribution_ch, 3) * ((CST.Temp_distrib_ch(fT_Temp_distribution_ch, 1) / 50) ^ (-CST.Coef_n(Type_emetteur_ch)))

        'stockage des infos pour ventilation des consommations
        Select Case Me.c_Temp_distribution_ch
            ' Uses the raw code 1 to 9, not the grouped row. Any other code leaves fT_Twm
            ' unchanged. Max keeps the highest value over every zone of the generator.
            Case 1, 6 'base
                Me.fi_generation_ch.fT_Twm = Max(Me.fi_generation_ch.fT_Twm, 60)
            Case 2, 3 'PAC réversible
                Me.fi_generation_ch.fT_Twm = Max(Me.fi_generation_ch.fT_Twm, 35)
            Case 5, 8, 9 'Systemes instanté sans pertes, reseau à haute température ou par appoint PAC réversibles
                Me.fi_generation_ch.fT_Twm = Max(Me.fi_generation_ch.fT_Twm, 70)
            Case 4, 7 ' chaudiere condensation
                Me.fi_generation_ch.fT_Twm = Max(Me.fi_generation_ch.fT_Twm, 80)
        End Select

        If fi_generation_ch.fT_Reseau_Inter_Existe Then
            With (fi_generation_ch.Reseau_Inter)
                .fi_NBN = Max(.fi_NBN, c_NBN)
                .fi_PnXSurpXRatem_ch += fT_Pnc * ratio_emission_ch * CST.Temp_distrib_ch(fT_Temp_distribution_ch, 3)
                ' Stores the grouped row 1 to 3. The cooling side stores the raw code as a
                ' minimum.
                .fI_T_dis_Max_ch = Max(.fI_T_dis_Max_ch, fT_Temp_distribution_ch)
                .fi_A_ch += fI_Aem_ch
                .fi_DeltaPnom_ch = Max(.fi_DeltaPnom_ch, fi_DeltaPnom_ch)
                .fi_Qvnom_ch += fi_Qvnom_ch
                .fI_P50 += fI_P50
                ' Sum of n times P50 kept beside the summed P50, so their ratio is the
                ' P50-weighted exponent.
                .Tp50Xn += CST.Coef_n(Type_emetteur_ch) * fI_P50
            End With
        End If
    End Sub

    Private Sub Class_Initialize_Renamed()
        ' valeur par defaut trouvée 
        Me.c_ID_generation_ch = 0
        Me.c_ID_generation_fr = 0
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Friend Sub Clear()
        ' Nothing sets numbers to 0, including the temperatures, which m_INIT_Pas_En_Cours resets
        ' to 20. Inputs and ft_Num_zone are kept.
        Me.ft_Num_BAT = Nothing

        Me.fI_nbgdis_ch = Nothing
        Me.fI_Agdis_ch = Nothing
        Me.fI_Ares_ch = Nothing
        Me.fI_P50 = Nothing
        Me.fi_Qvnom_ch = Nothing
        Me.fi_UL_int_ch = Nothing
        Me.fi_UL_ext_ch = Nothing
        Me.fI_Pcirc_ch = Nothing
        Me.fI_Pdis_perdu_ch = Nothing
        Me.fI_Pdis_recuperable_ch = Nothing
        Me.fI_Cir_Caux_ch = Nothing
        Me.fi_TetaD_ch = Nothing
        Me.fi_TetaR_ch = Nothing

        Me.fI_nbgdis_fr = Nothing
        Me.fI_Agdis_fr = Nothing
        Me.fI_Ares_fr = Nothing
        Me.fI_P15 = Nothing
        Me.fi_Qvnom_fr = Nothing
        Me.fi_UL_int_fr = Nothing
        Me.fi_UL_ext_fr = Nothing
        Me.fI_Pcirc_fr = Nothing
        Me.fI_Pdis_perdu_fr = Nothing
        Me.fI_Pdis_recuperable_fr = Nothing
        Me.fI_Cir_Caux_fr = Nothing
        Me.fi_TetaD_fr = Nothing
        Me.fi_TetaR_fr = Nothing
        Me.fi_TetaM_fr = Nothing

        ' The calculation methods throw on these references until new generations are assigned.
        Me.fi_generation_ch = Nothing
        Me.fi_generation_fr = Nothing
    End Sub

#End Region

End Class
