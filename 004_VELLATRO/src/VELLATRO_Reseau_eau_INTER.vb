' Models a water distribution network on a heating side (_ch) and a cooling side (_fr), and
' computes its distribution losses, supply and return temperatures and circulator consumption.
' User settings sit in private fields behind properties and are saved and loaded through CX_node
' by ToXml and FromXML. Working inputs and results are public fields that the caller fills and
' reads. m_Calcul_UL_* must run after those inputs are set, because it derives fi_UL_* and then
' fI_Pcirc_*, and the per-step m_Calcul_Pertes_Distribution_* routines use both. Each side is
' active only when its emitter area is above 5000, its season flag is 1 and CLIMAT.FLAG_ENV_ThE is
' true; otherwise its outputs are zero.
Option Strict Off
Option Explicit On
Imports System.Math
Public Class VELLATRO_Reseau_eau_INTER

    ''' <summary>
    ''' Only the c_ fields go through ToXml and FromXML, so they are the only persisted state; the
    ''' public fields are refilled by the caller on each run.
    ''' </summary>
    Private c_name As String
    Private c_ClasseIsolant_ch As Short
    Private c_ClasseIsolant_fr As Short
    Private c_Circulateur_presence_ch As Short
    Private c_Circulateur_presence_fr As Short
    ''' <summary>
    ''' A value of -1 makes m_Calcul_PCirc_* estimate the circulator power from fi_DeltaPnom_* and
    ''' fi_Qvnom_*; any other value is used as the power itself.
    ''' </summary>
    Private c_Circulateur_puissance_ch As Double
    Private c_Circulateur_puissance_fr As Double
    ''' <summary>
    ''' Speed 0 or 2 charges the full circulator power and any other value charges half; a value
    ''' above 1 together with zero required energy charges nothing for that step.
    ''' </summary>
    Private c_Circulateur_vitesse_ch As Short
    Private c_Circulateur_vitesse_fr As Short
    ''' <summary>
    ''' Picks the temperature model in m_Calcul_Pertes_Distribution_ch (cases 1 to 3); any other
    ''' value leaves fi_Tm at 0, so the heating loss clamps to 0 and the temperatures keep their
    ''' previous values.
    ''' </summary>
    Private c_Gestion_Dis_ch As Short
    ''' <summary>
    ''' A value of -1 makes m_Calcul_UL_* derive the network length from fi_NBN and the emitter area
    ''' instead of using this value.
    ''' </summary>
    Private c_Lt_ch As Double
    Private c_Lt_fr As Double
    '
    '
    '---------------Variables de sortie
    Public fI_Pdis_perdu_ch As Double
    ''' <summary>
    ''' Both loss routines always set this and its cooling counterpart to 0.
    ''' </summary>
    Public fI_Pdis_recuperable_ch As Double
    Public fI_Pdis_perdu_fr As Double
    Public fI_Pdis_recuperable_fr As Double
    ''' <summary>
    ''' Set only inside m_Calcul_UL_* when the area is above 5000, and cleared only by Clear, so
    ''' m_INIT_Pas_En_Cours keeps it between steps.
    ''' </summary>
    Public fI_Pcirc_ch As Double
    Public fI_Pcirc_fr As Double

 '----------------------- Variables d'entré interne------------------------------------------------------
    Public fi_NBN As Double         '----------niveau de base normalisé--------------------------

 '-------Variable pour le calcul preliminaire du NBN-------------------

    Public fi_PnXSurpXRatem_ch As Double
    ''' <summary>
    ''' Every calculation on the heating side is skipped unless this is above 5000, and it is also a
    ''' divisor in the length and Kcp formulas.
    ''' </summary>
    Public fi_A_ch As Double        '------------------déperditif Emetteur---------------------
   
    '
    '-------VARIABLES DIVERSES----------------

    '------------------------Variable d'inetface d'entree interne-------------------------------
    Public fi_UL_ch As Double       '------------------Déperdition linéique-------------------
    ''' <summary>
    ''' m_Calcul_UL_ch adds 10 to this on each call, so it must be reset by m_Init or Clear before
    ''' each call or the offset accumulates.
    ''' </summary>
    Public fi_DeltaPnom_ch As Double '------------------ Puissance nominal-------------------
    ''' <summary>
    ''' Must be above 0 for any heating loss to be computed, and it divides the required energy when
    ''' the return temperature is derived.
    ''' </summary>
    Public fi_Qvnom_ch As Double    '------------------ Débit pont nominal-------------------
    Public fI_T_dis_Max_ch As Double 'Temp max Départ distribution
   
    '-------Variable hysteresis-------------------
 
  
    Public fi_Coef_n_ch As Double  '------------------ ExposantHQE-------------------
    ''' <summary>
    ''' m_Calcul_UL_ch stores Tp50Xn divided by this in fi_Coef_n_ch, and stores 0 when this is 0.
    ''' </summary>
    Public fI_P50 As Double             '   -------------Puissance secours  pour 50°C---------------------------------
    Public Tp50Xn As Double        '   -------------Difference temp d'eau entre 50°C (DeltaTeau) pour puissance de terminal EN-442---------------------------------
    Public fI_Cir_Caux_ch As Double
   
    '___________________VARIABLE FREE COULING HIVER_______________________________________
    Public fi_PnXSurpXRatem_fr As Double
    Public fi_A_fr As Double        '------------------déperditif Emetteur-------------------
    

    Public fi_UL_fr As Double       '------------------Déperdition linéique-------------------
    Public fi_DeltaPnom_fr As Double '------------------ Puissance nominal-------------------
    Public fi_Qvnom_fr As Double    '------------------ Débit pont nominal-------------------
    
    ''' <summary>
    ''' Passed as the row of CST.Temp_distrib_fr; the constructor and Clear both set it to 2.
    ''' </summary>
    Public fI_T_dis_Min_fr As Double
    Public fI_Tdim_fr As Double

   '-------Variable hysteresis-------------------

    Public fI_P15 As Double             '   -------------Puissance secours  pour 50°C---------------------------------
    Public fI_Cir_Caux_fr As Double

    '------------------Sorties---------------------------            
    Public fi_TetaR_ch As Double
    Public fi_TetaD_ch As Double
    Public fi_TetaR_fr As Double
    Public fi_TetaD_fr As Double

    '*----------------------* Variable d'entree *-----------------------
    Public fI_En_Requis_ch As Double ' Energie calculee a fournir en chauffage
    Public fI_En_Requis_fr As Double ' Energie calculee a fournir en  FROID
    '
    Property name() As String
        Get
            name = c_name
        End Get
        Set(ByVal Value As String)
            c_name = Value
        End Set
    End Property
    '
    Property ClasseIsolant_ch() As Short
        Get
            ClasseIsolant_ch = c_ClasseIsolant_ch
        End Get
        Set(ByVal Value As Short)
            c_ClasseIsolant_ch = Value
        End Set
    End Property
    '
    Property ClasseIsolant_fr() As Short
        Get
            ClasseIsolant_fr = c_ClasseIsolant_fr
        End Get
        Set(ByVal Value As Short)
            c_ClasseIsolant_fr = Value
        End Set
    End Property
    '
    Property Circulateur_presence_ch() As Short
        Get
            Circulateur_presence_ch = c_Circulateur_presence_ch
        End Get
        Set(ByVal Value As Short)
            c_Circulateur_presence_ch = Value
        End Set
    End Property
    '
    Property Circulateur_presence_fr() As Short
        Get
            Circulateur_presence_fr = c_Circulateur_presence_fr
        End Get
        Set(ByVal Value As Short)
            c_Circulateur_presence_fr = Value
        End Set
    End Property
    '
    Property circulateur_puissance_ch() As Double
        Get
            circulateur_puissance_ch = c_Circulateur_puissance_ch
        End Get
        Set(ByVal Value As Double)
            c_Circulateur_puissance_ch = Value
        End Set
    End Property
    '
    Property circulateur_puissance_fr() As Double
        Get
            circulateur_puissance_fr = c_Circulateur_puissance_fr
        End Get
        Set(ByVal Value As Double)
            c_Circulateur_puissance_fr = Value
        End Set
    End Property
    '
    Property Circulateur_vitesse_ch() As Short
        Get
            Circulateur_vitesse_ch = c_Circulateur_vitesse_ch
        End Get
        Set(ByVal Value As Short)
            c_Circulateur_vitesse_ch = Value
        End Set
    End Property
    '
    Property Circulateur_vitesse_fr() As Short
        Get
            Circulateur_vitesse_fr = c_Circulateur_vitesse_fr
        End Get
        Set(ByVal Value As Short)
            c_Circulateur_vitesse_fr = Value
        End Set
    End Property
    '
    Property Lt_ch() As Short
        Get
            Lt_ch = c_Lt_ch
        End Get
        Set(ByVal Value As Short)
            c_Lt_ch = Value
        End Set
    End Property
    '
    Property Lt_fr() As Short
        Get
            Lt_fr = c_Lt_fr
        End Get
        Set(ByVal Value As Short)
            c_Lt_fr = Value
        End Set
    End Property
    '
    Property Gestion_Dis_ch() As Short
        Get
            Gestion_Dis_ch = c_Gestion_Dis_ch
        End Get
        Set(ByVal Value As Short)
            c_Gestion_Dis_ch = Value
        End Set
    End Property
    '
    Friend Function ToXml() As CX_node
        '
        ToXml = New CX_node
        With ToXml
            .name = "RESEAU_INTER"
            '
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Name", c_name)
            '
            .Nodes.Add(New CX_node)
            ' Str writes numbers with a period as the decimal separator and a leading space before
            ' non-negative values, and FromXML's Val reads this form back.
            .Nodes(.Nodes.Count).SetValues("ClasseIsolant_ch", Str(c_ClasseIsolant_ch))
            '
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("ClasseIsolant_fr", Str(c_ClasseIsolant_fr))
            '
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Circulateur_presence_ch", Str(c_Circulateur_presence_ch))
            '
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Circulateur_presence_fr", Str(c_Circulateur_presence_fr))
            '
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Circulateur_puissance_ch", Str(c_Circulateur_puissance_ch))
            '            
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Circulateur_puissance_fr", Str(c_Circulateur_puissance_fr))
            '
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Gestion_Dis_ch", Str(c_Gestion_Dis_ch))
            '
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Circulateur_vitesse_ch", Str(c_Circulateur_vitesse_ch))
            '
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Circulateur_vitesse_fr", Str(c_Circulateur_vitesse_fr))
            '
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Lt_ch", Str(c_Lt_ch))
            '
            .Nodes.Add(New CX_node)
            .Nodes(.Nodes.Count).SetValues("Lt_fr", Str(c_Lt_fr))
            '
        End With
    End Function
    '
    Friend Sub FromXML(ByRef node As CX_node)
        With Me
            '
            .c_name = node.Fieldnode("Name").value
            .c_ClasseIsolant_ch = Val(node.Fieldnode("ClasseIsolant_ch").value)
            .c_ClasseIsolant_fr = Val(node.Fieldnode("ClasseIsolant_fr").value)
            .c_Circulateur_presence_ch = Val(node.Fieldnode("Circulateur_presence_ch").value)
            .c_Circulateur_presence_fr = Val(node.Fieldnode("Circulateur_presence_fr").value)
            ' For example, "12,5" would give 12 through Val alone, but it gives 12.5 after the
            ' replacement.
            .c_Circulateur_puissance_ch = Val(Replace(node.Fieldnode("Circulateur_puissance_ch").value, ",", "."))
            .c_Circulateur_puissance_fr = Val(Replace(node.Fieldnode("Circulateur_puissance_fr").value, ",", "."))
            .c_Circulateur_vitesse_ch = Val(node.Fieldnode("Circulateur_vitesse_ch").value)
            .c_Circulateur_vitesse_fr = Val(node.Fieldnode("Circulateur_vitesse_fr").value)
            .c_Gestion_Dis_ch = Val(node.Fieldnode("Gestion_Dis_ch").value)
            .c_Lt_ch = Val(Replace(node.Fieldnode("Lt_ch").value, ",", "."))
            .c_Lt_fr = Val(Replace(node.Fieldnode("Lt_fr").value, ",", "."))
            '
        End With
    End Sub
    '
    Public Sub m_Init()
        fi_PnXSurpXRatem_ch = 0
        fi_DeltaPnom_ch = 0
        fi_NBN = 0
        fi_A_ch = 0
        fi_UL_ch = 0
        fi_Qvnom_ch = 0
        fI_T_dis_Max_ch = 0
        fi_PnXSurpXRatem_fr = 0
        fi_DeltaPnom_fr = 0
        fi_A_fr = 0
        fi_UL_fr = 0
        fi_Qvnom_fr = 0
        fI_En_Requis_ch = 0
        fI_En_Requis_fr = 0
    End Sub
    '
    Friend Sub m_INIT_Pas_En_Cours()
        fI_En_Requis_ch = 0
        fI_En_Requis_fr = 0
        '
        fI_Pdis_perdu_ch = 0
        fI_Pdis_recuperable_ch = 0
        fI_Pdis_perdu_fr = 0
        fI_Pdis_recuperable_fr = 0
        fI_Cir_Caux_fr = 0
        fI_Cir_Caux_ch = 0
        '
        fi_TetaD_ch = 20
        fi_TetaR_ch = 20
        fi_TetaD_fr = 20
        fi_TetaR_fr = 20
    End Sub
    '
    Public Sub m_Calcul_UL_ch()
        Dim fi_Lt As Double
        Dim fi_Coeff_Kcp As Double
        Dim fi_Coeff_Kd As Double
        '
        If fi_A_ch > 5000 Then
            '
            '
            If fI_P50 = 0 Then
                fi_Coef_n_ch = 0
            Else
                fi_Coef_n_ch = Tp50Xn / fI_P50
            End If
            '
            If c_Lt_ch = -1 Then
                fi_Lt = 5 * (fi_NBN + (fi_A_ch / fi_NBN) ^ 0.5)
            Else
                fi_Lt = c_Lt_ch
            End If
            '
            fi_Coeff_Kcp = CST.ClasseIsolant(c_ClasseIsolant_ch, 1) + (CST.ClasseIsolant(c_ClasseIsolant_ch, 2) * (((fi_PnXSurpXRatem_ch * 5000) / fi_A_ch) / (CST.Temp_distrib_ch(fI_T_dis_Max_ch, 1))) ^ 0.4)
            'correction pour le calcul le coeff Kd
            '

            fi_Coeff_Kd = fi_Lt * fi_Coeff_Kcp
            '
            fi_UL_ch = fi_Coeff_Kd

            fi_DeltaPnom_ch = 10 + fi_DeltaPnom_ch

            ' Runs last, because the circulator estimate needs the fi_DeltaPnom_ch value after the
            ' +10 offset.
            m_Calcul_PCirc_ch()
        End If


    End Sub
    '
    Friend Sub m_Calcul_UL_fr()
        Dim fi_Lt As Double
        Dim fi_Coeff_Kcp As Double
        Dim fi_Coeff_Kd As Double

        If fi_A_fr > 5000 Then
            '
            If c_Lt_fr = -1 Then
                fi_Lt = 5 * (fi_NBN + (fi_A_fr / fi_NBN) ^ 0.5)
            Else
                fi_Lt = c_Lt_fr
            End If
            '
            fi_Coeff_Kcp = CST.ClasseIsolant(c_ClasseIsolant_fr, 1) + (CST.ClasseIsolant(c_ClasseIsolant_fr, 2) * (((fi_PnXSurpXRatem_fr * 5000) / fi_A_fr) / (CST.Temp_distrib_fr(fI_T_dis_Min_fr, 2))) ^ 0.4)
            '
            fi_Coeff_Kd = fi_Lt * fi_Coeff_Kcp
            '
            fi_UL_fr = fi_Coeff_Kd
            '
            fi_DeltaPnom_fr = 10 + fi_DeltaPnom_fr
            '
            m_Calcul_PCirc_fr()
            '
        End If

    End Sub
    '
    '
    Private Sub m_Calcul_PCirc_fr()
        If c_Circulateur_presence_fr = 1 Then
            If c_Circulateur_puissance_fr = -1 Then
                fI_Pcirc_fr = Max(30, 6.44 * (fi_DeltaPnom_fr * fi_Qvnom_fr) ^ 0.676)
            Else
                fI_Pcirc_fr = c_Circulateur_puissance_fr
            End If
        Else
            fI_Pcirc_fr = 0
        End If
    End Sub
    '
    Private Sub m_Calcul_PCirc_ch()
        If c_Circulateur_presence_ch = 1 Then
            If c_Circulateur_puissance_ch = -1 Then
                ' Estimate example: fi_DeltaPnom_ch = 10 (0 plus the offset) and fi_Qvnom_ch = 1
                ' give 6.44 * 10^0.676, about 30.5 W; any product below about 10 falls back to the
                ' floor of 30.
                fI_Pcirc_ch = Max(30, 6.44 * (fi_DeltaPnom_ch * fi_Qvnom_ch) ^ 0.676)
            Else
                fI_Pcirc_ch = c_Circulateur_puissance_ch
            End If
        Else
            fI_Pcirc_ch = 0
        End If
    End Sub
    '
    '
    Friend Sub m_Calcul_Pertes_Distribution_fr()
        Dim fi_Delta_Tm As Double
        Dim fi_Delta_TD As Double
        Dim fi_Tm As Double
        If fi_A_fr > 5000 And VELLATRO_BIBLIO.CLIMAT.Flag_Saison_refroidissement = 1 Then
            If c_Circulateur_vitesse_fr > 1 And fI_En_Requis_fr = 0 Then
                fI_Cir_Caux_fr = 0
                fI_Pdis_perdu_fr = 0
                fI_Pdis_recuperable_fr = 0
            Else
                If fi_Qvnom_fr > 0 Then
                    'Temperature de depart
                    fi_TetaD_fr = CST.Temp_distrib_fr(fI_T_dis_Min_fr, 1)
                    'Delta hysteresis
                    fi_Delta_Tm = fi_TetaD_fr - 25
                    fi_Delta_TD = fi_Qvnom_fr
                    '
                    fi_TetaR_fr = fi_TetaD_fr + fI_En_Requis_fr / Max(0.00001, fi_Delta_TD)
                    '
                    fi_Tm = (fi_TetaD_fr + fi_TetaR_fr) / 2
                    '
                    If 25 > fi_Tm Then
                        fI_Pdis_perdu_fr = fi_UL_fr * (25 - fi_Tm) / 1000
                        fI_Pdis_recuperable_fr = 0
                    Else
                        fI_Pdis_perdu_fr = 0
                        fI_Pdis_recuperable_fr = 0
                    End If
                    '
                    If c_Circulateur_vitesse_fr = 0 Or c_Circulateur_vitesse_fr = 2 Then
                        fI_Cir_Caux_fr = fI_Pcirc_fr / 1000
                    Else
                        fI_Cir_Caux_fr = fI_Pcirc_fr * 0.5 / 1000
                    End If
                Else
                    fI_Cir_Caux_fr = 0
                    fI_Pdis_perdu_fr = 0
                    fI_Pdis_recuperable_fr = 0
                End If
            End If
        Else
            fI_Cir_Caux_fr = 0
            fI_Pdis_perdu_fr = 0
            fI_Pdis_recuperable_fr = 0
        End If

        ' Applied last, so it overrides every result above whatever the season and flow.
        If Not VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE Then
            fI_Cir_Caux_fr = 0
            fI_Pdis_perdu_fr = 0
            fI_Pdis_recuperable_fr = 0
        End If


    End Sub
    '
    Friend Sub m_Calcul_Pertes_Distribution_ch()
        Dim fi_Pm As Double
        Dim fi_Tm As Double
        Dim fi_Delta_Teta_D As Double
        Dim fi_Delta_T_distrib As Double
        If fi_A_ch > 5000 And VELLATRO_BIBLIO.CLIMAT.Flag_Saison_chauffe = 1 Then

            If c_Circulateur_vitesse_ch > 1 And fI_En_Requis_ch = 0 Then
                fI_Cir_Caux_ch = 0
                fI_Pdis_perdu_ch = 0
                fI_Pdis_recuperable_ch = 0
            Else
                If fi_Qvnom_ch > 0 Then
                    '-------------------version logiciel------------------------------------
                    Select Case Gestion_Dis_ch
                        Case 1
                            '--------------Chaudière---------------------
                            If fi_Coef_n_ch <> 0 Then
                            ' Mean excess over 20 at this demand, scaled from 50 at fI_P50. For
                            ' example, demand equal to fI_P50 gives 50 for any exponent.
                            fi_Pm = 50 * (fI_En_Requis_ch / fI_P50) ^ (1 / fi_Coef_n_ch)

                            fi_Delta_Teta_D = (fI_En_Requis_ch / (1.163 * fi_Qvnom_ch))
                            '
                            '
                            fi_Delta_Teta_D = fi_Delta_Teta_D * Exp(fi_Delta_Teta_D / Max(0.00001, fi_Pm)) / Max(0.00001, (Exp(fi_Delta_Teta_D / Max(0.00001, fi_Pm)) - 1))

                            fi_TetaD_ch = 20 + fi_Delta_Teta_D
                            fi_TetaR_ch = fi_TetaD_ch - (fI_En_Requis_ch / (1.163 * fi_Qvnom_ch))
                           
                           
                            '-------------------
                            fi_Delta_T_distrib = fi_Qvnom_ch
                            '
                            fi_Tm = (fi_TetaD_ch + fi_TetaR_ch) / 2
                            End If
                            '
                            '
                        Case 2
                            '-------------Floor heating----------------------------
                            '
                            fi_TetaD_ch = Max(20, CST.Temp_distrib_ch(fI_T_dis_Max_ch, 4) - (((CST.Temp_distrib_ch(fI_T_dis_Max_ch, 4) - 20) * (VELLATRO_BIBLIO.CLIMAT.Tei - VELLATRO_BIBLIO.CLIMAT.Teb)) / (15 - VELLATRO_BIBLIO.CLIMAT.Teb)))
                            '
                            '
                            Dim fi_Delta_Qv_Q_cont, fi_Delta_Tdisc As Double
                            'Delta Tdisc
                            fi_Delta_Tdisc = fi_TetaD_ch - 20
                            'Delta Qdisc
                            fi_Delta_Qv_Q_cont = fi_Qvnom_ch
                            'Difference terminal
                            fi_TetaR_ch = fi_TetaD_ch - (fI_En_Requis_ch / Max(0.00001, fi_Delta_Qv_Q_cont))
                            '
                            fi_Tm = (fi_TetaD_ch + fi_TetaR_ch) / 2
                            '
                        Case 3
                            '--------------Chaudière---------------------
                            '
                            fi_TetaD_ch = CST.Temp_distrib_ch(fI_T_dis_Max_ch, 4)
                            '
                            Dim fi_Delta_Qv_Q_cont, fi_Delta_Tdisc As Double
                            'Delta Tdisc
                            fi_Delta_Tdisc = fi_TetaD_ch - 20
                            'Delta Qdisc
                            fi_Delta_Qv_Q_cont = fi_Qvnom_ch
                            'Difference terminal
                            fi_TetaR_ch = fi_TetaD_ch - (fI_En_Requis_ch / Max(0.00001, fi_Delta_Qv_Q_cont))
                            '
                            fi_Tm = (fi_TetaD_ch + fi_TetaR_ch) / 2
                            '
                    End Select
                    '
                    fI_Pdis_recuperable_ch = 0
                    '
                    fI_Pdis_perdu_ch = Max(0, fi_UL_ch * (fi_Tm - 20) / 1000)
                    '
                    If c_Circulateur_vitesse_ch = 0 Or c_Circulateur_vitesse_ch = 2 Then
                        fI_Cir_Caux_ch = fI_Pcirc_ch / 1000
                    Else
                        fI_Cir_Caux_ch = fI_Pcirc_ch * 0.5 / 1000
                    End If
                    '
                Else
                    fI_Cir_Caux_ch = 0
                    fI_Pdis_perdu_ch = 0
                    fI_Pdis_recuperable_ch = 0
                End If
            End If
        Else
            fI_Cir_Caux_ch = 0
            fI_Pdis_perdu_ch = 0
            fI_Pdis_recuperable_ch = 0
        End If
        If Not VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE Then
            fI_Cir_Caux_ch = 0
            fI_Pdis_perdu_ch = 0
            fI_Pdis_recuperable_ch = 0
        End If
    End Sub
    '
    Private Sub Class_Initialize_Renamed()
        fI_T_dis_Min_fr = 2
    End Sub
    '
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    '

    Friend Sub Clear()

        '----------
        fI_Pdis_perdu_ch = 0
        fI_Pdis_recuperable_ch = 0
        fI_Pdis_perdu_fr = 0
        fI_Pdis_recuperable_fr = 0
        fI_Pcirc_ch = 0
        fI_Pcirc_fr = 0
        '----------
        fi_NBN = 0
        fi_PnXSurpXRatem_ch = 0
        fi_A_ch = 0
        fi_UL_ch = 0
        fi_DeltaPnom_ch = 0
        fi_Qvnom_ch = 0
        fI_T_dis_Max_ch = 0
        fi_Coef_n_ch = 0
        fI_P50 = 0
        Tp50Xn = 0
        fI_Cir_Caux_ch = 0
        '
        fi_PnXSurpXRatem_fr = 0
        fi_A_fr = 0
        fi_UL_fr = 0
        fi_DeltaPnom_fr = 0
        fi_Qvnom_fr = 0
        ' Zeroed here with the others, then set back to its default of 2 at the end of this
        ' routine.
        fI_T_dis_Min_fr = 0
        fI_Tdim_fr = 0
        fI_P15 = 0
        fI_Cir_Caux_fr = 0
        '------------
        fi_TetaR_ch = 0
        fi_TetaD_ch = 0
        fi_TetaR_fr = 0
        fi_TetaD_fr = 0
        fI_En_Requis_ch = 0
        fI_En_Requis_fr = 0
        '--------------------------------------
        fI_T_dis_Min_fr = 2
        '
    End Sub
    '
End Class
