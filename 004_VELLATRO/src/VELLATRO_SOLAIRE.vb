''' <summary>
''' Describes a solar collector, a solar water heater and a solar floor as sets of inputs that are
''' saved to and loaded from CX_node trees. The collector and the water heater also turn their
''' inputs into the public fT_SystemValueX and fT_SystemValueY values. Inputs are filled through the
''' properties or FromXML. m_Init must then run before the computed fields are read, and it replaces
''' input values of -1 with fixed defaults. Clear zeroes the computed fields but not the inputs.
''' ToXml and FromXML use the same keys, and numbers written by CStr have any comma turned into a
''' period before Val parses them.
''' </summary>
Public Class VELLATRO_SOLAIRE_CAPTEUR

    ''' <summary>
    ''' Efficiency factor applied by m_Init to both system values of the collector, so each one is
    ''' 0.8 times its raw product.
    ''' </summary>
    Private Const ETA_P As Double = 0.8
    '---> Champs
    Private c_name As String                '  nom unique
    Private c_Capteur_A As Double              ' Aire du capteur solaire photovoltaïque slaire (m²)
    ''' <summary>
    ''' A stored value of -1 means unknown; m_Init then uses 10 for TypeCapteur 1 and 30 for any
    ''' other type, and leaves this field as -1.
    ''' </summary>
    Private c_Capteur_a1 As Double             ' Coefficient de pertes linéaire du panneau (W/(m². K))
    ''' <summary>
    ''' A stored value of -1 means unknown; m_Init then puts 0.6 into fT_Capteur_Eta0 and leaves
    ''' this field as -1.
    ''' </summary>
    Private c_Capteur_Eta0 As Double           ' Coefficient de pertes correspondant à Tc – TA = 0°C
    ''' <summary>
    ''' Only the value 1 changes a result, through the default loss coefficient chosen in m_Init.
    ''' </summary>
    Private c_TypeCapteur As Int16             'types parabolique,sous vides,etc..( 0 - 1 -2 - ...)                          
    Private c_Orientation As Int16             ' Type d'orientation(perpendiculaire horizontale,...)
    Private fT_Capteur_Eta0 As Double           ' Coefficient de pertes corespondant à Tc – TA = 0°C (ou DELTA_T = 0) -> calculé
    Private fT_Capteur_a1 As Double             ' coefficient de pertes linéaire du panneau (W/(m². K) -> calculé
    ''' <summary>
    ''' Overall loss coefficient built by m_Init as fT_Capteur_a1 + 0.5 + 5 / Capteur_A, so small
    ''' areas raise it.
    ''' </summary>
    Private fT_UC As Double
    ''' <summary>
    ''' Stored and serialised under the lowercase key "certifie", but no calculation in this class
    ''' reads it.
    ''' </summary>
    Private c_Certifie As Int16
    ''' <summary>
    ''' Written only by m_Init and Clear. When Capteur_A is not positive, m_Init leaves both values
    ''' as they were, which is zero after Clear.
    ''' </summary>
    Public fT_SystemValueX As Double           ' valeurs calculées dans le système thermique   
    Public fT_SystemValueY As Double           ' valeurs debut'

    '---> Properties
    Public Property name() As String
        Get
            Return c_name
        End Get
        Set(ByVal value As String)
            c_name = value
        End Set
    End Property
    Public Property Capteur_A() As Double
        Get
            Return c_Capteur_A
        End Get
        Set(ByVal value As Double)
            c_Capteur_A = value
        End Set
    End Property
    Public Property Capteur_a1() As Double
        Get
            Return c_Capteur_a1
        End Get
        Set(ByVal value As Double)
            c_Capteur_a1 = value
        End Set
    End Property
    Public Property Capteur_Eta0() As Double
        Get
            Return c_Capteur_Eta0
        End Get
        Set(ByVal value As Double)
            c_Capteur_Eta0 = value
        End Set
    End Property
    Public Property TypeCapteur() As Int16
        Get
            Return c_TypeCapteur
        End Get
        Set(ByVal value As Int16)
            c_TypeCapteur = value
        End Set
    End Property
    Public Property Certifie() As Int16
        Get
            Return c_Certifie
        End Get
        Set(ByVal value As Int16)
            c_Certifie = value
        End Set
    End Property
    Public Property Orientation() As Int16
        Get
            Return c_Orientation
        End Get
        Set(ByVal value As Int16)
            c_Orientation = value
        End Set
    End Property
    '---> Fonctions
    Friend Function ToXml() As CX_node
        ' Each input becomes a child node whose key matches the one that FromXML reads. Each child
        ' is filled through the collection's current Count right after Add.
        Dim t_node As CX_node
        t_node = New CX_node
        t_node.name = "SOLAIRE_CAPTEUR"

        t_node.Nodes.Add(New CX_node)
        t_node.Nodes.Item(t_node.Nodes.Count).SetValues("name", c_name)

        t_node.Nodes.Add(New CX_node)
        t_node.Nodes.Item(t_node.Nodes.Count).SetValues("Capteur_A", CStr(c_Capteur_A))
        t_node.Nodes.Add(New CX_node)
        t_node.Nodes.Item(t_node.Nodes.Count).SetValues("Capteur_a1", CStr(c_Capteur_a1))
        t_node.Nodes.Add(New CX_node)
        t_node.Nodes.Item(t_node.Nodes.Count).SetValues("Capteur_Eta0", CStr(c_Capteur_Eta0))
        t_node.Nodes.Add(New CX_node)
        t_node.Nodes.Item(t_node.Nodes.Count).SetValues("TypeCapteur", CStr(c_TypeCapteur))

        t_node.Nodes.Add(New CX_node)
        t_node.Nodes.Item(t_node.Nodes.Count).SetValues("Orientation", CStr(c_Orientation))
        t_node.Nodes.Add(New CX_node)
        t_node.Nodes.Item(t_node.Nodes.Count).SetValues("certifie", CStr(c_Certifie))
        ToXml = t_node

    End Function
    Friend Sub FromXML(ByRef node As CX_node)

        c_name = node.Fieldnode("name").value
        ' CStr can write a comma as the decimal mark, but Val only accepts a period, so the comma
        ' is swapped first; "0,75" is read as 0.75. Empty or non-numeric text gives 0.
        c_Capteur_A = Val(Replace(node.Fieldnode("Capteur_A").value, ",", "."))
        c_Capteur_a1 = Val(Replace(node.Fieldnode("Capteur_a1").value, ",", "."))
        c_Capteur_Eta0 = Val(Replace(node.Fieldnode("Capteur_Eta0").value, ",", "."))
        ' Val returns a Double, and the implicit conversion to Int16 rounds it. A value outside
        ' the Int16 range raises an overflow error.
        c_TypeCapteur = Val(node.Fieldnode("TypeCapteur").value)
        c_Orientation = Val(node.Fieldnode("Orientation").value)
        c_Certifie = Val(node.Fieldnode("certifie").value)

    End Sub
    Friend Sub m_Init()

        ' This guard skips the whole calculation for a zero or negative area, which also keeps the
        ' division in the UC formula away from zero.
        If c_Capteur_A > 0 Then
            ' coefficient de pertes correspondant à Tc – TA = 0°C (ou delta_t = 0)
            If c_Capteur_Eta0 = -1 Then
                fT_Capteur_Eta0 = 0.6
            Else
                fT_Capteur_Eta0 = c_Capteur_Eta0
            End If

            ' pour données incomplètes - => repris de Q_DEF pour obtenir un capteur plan simple vitré A
            ' le cas I pour les autres cas
            ' coefficient de pertes linéaire du panneau (W/(m². K))
            If c_Capteur_a1 = -1 Then
                If c_TypeCapteur = 1 Then
                    fT_Capteur_a1 = 10
                Else
                    fT_Capteur_a1 = 30
                End If
            Else
                fT_Capteur_a1 = c_Capteur_a1
            End If

            ' calcul de UC
            Dim TMP As Double
            ' Example: an area of 2 m² with a1 = -1 and type 0 gives a1 = 30 and TMP = 6, so fT_UC
            ' = 30 + 6 / 2 = 33.
            TMP = 5 + 0.5 * c_Capteur_A
            fT_UC = fT_Capteur_a1 + TMP / c_Capteur_A

            ' Continuing the example: X = 2 × 33 × 0.8 = 52.8. With Eta0 = -1, Y = 2 × 0.8 × 0.6 =
            ' 0.96.
            fT_SystemValueX = c_Capteur_A * fT_UC * ETA_P
            fT_SystemValueY = c_Capteur_A * ETA_P * fT_Capteur_Eta0

        End If

    End Sub
    ''' <summary>
    ''' Resets only the derived values, so m_Init can rebuild them from the unchanged inputs.
    ''' </summary>
    Friend Sub Clear()
        fT_Capteur_Eta0 = 0
        fT_Capteur_a1 = 0
        fT_UC = 0
        fT_SystemValueX = 0
        fT_SystemValueY = 0
    End Sub

End Class

''' <summary>
''' The solar water heater follows the same life cycle: it is loaded, then m_Init runs, and then the
''' public fT_ fields are read. Unlike the collector, its m_Init writes defaults back into the
''' inputs.
''' </summary>
Public Class VELLATRO_SOLAIRE_CHAUFFE_EAU

    '---> Champs
    Private c_name As String                    '  nom unique
    Private c_AC As Double                      ' Aire du capteur solaire (m²)
    Private c_CS As Double                      ' Consommation ECS (m³/mois)
    Private c_UC As Double                      ' Coefficient de perte (W/(°K.m²))  UC = UG + US 
    ''' <summary>
    ''' Used only in the fT_Cr ratio, divided by Vn.
    ''' </summary>
    Private c_US As Double                      ' = (1- FRACTION_SOLAIRE ^(1/N) 
    Private c_Vn As Double                      ' Volume (L)  
    Private c_Faux As Double                    ' Facteur auxilaire         
    Private c_SWH_A As Double                   ' Coefficient souhaité pour la production ecs sans auxiliaire                                       
    Private c_TypeCapteur As Int16              ' (0 - 1 - 2 )
    Private c_Orientation As Int16              ' (0 - 1 - 2 - ...)
    Public fT_SystemValueX As Double            ' valeurs calculées dans le système thermique   
    Public fT_SystemValueY As Double            ' valeurs debut'
    ''' <summary>
    ''' 0 selects the 0.6 value of fT_RecGenBS in m_Init, and every other value selects 0.
    ''' </summary>
    Private c_Ind_VC_HVC As Int16               ' 0=VC 1=HVC
    Public fT_Cr As Double
    ''' <summary>
    ''' Neither m_Init nor Clear in this class sets this field.
    ''' </summary>
    Public fI_Qgw_part_appoint As Double
    Public fT_RecGenBS As Double

    '---> Properties
    Public Property name() As String
        Get
            Return c_name
        End Get
        Set(ByVal value As String)
            c_name = value
        End Set
    End Property
    Public Property Ind_VC_HVC() As Int16
        Get
            Return c_Ind_VC_HVC
        End Get
        Set(ByVal value As Int16)
            c_Ind_VC_HVC = value
        End Set
    End Property
    Public Property AC() As Double
        Get
            Return c_AC
        End Get
        Set(ByVal value As Double)
            c_AC = value
        End Set
    End Property
    Public Property CS() As Double
        Get
            Return c_CS
        End Get
        Set(ByVal value As Double)
            c_CS = value
        End Set
    End Property
    Public Property UC() As Double
        Get
            Return c_UC
        End Get
        Set(ByVal value As Double)
            c_UC = value
        End Set
    End Property
    Public Property US() As Double
        Get
            Return c_US
        End Get
        Set(ByVal value As Double)
            c_US = value
        End Set
    End Property
    Public Property Faux() As Double
        Get
            Return c_Faux
        End Get
        Set(ByVal value As Double)
            c_Faux = value
        End Set
    End Property
    Public Property SWH_A() As Double
        Get
            Return c_SWH_A
        End Get
        Set(ByVal value As Double)
            c_SWH_A = value
        End Set
    End Property
    Public Property Vn() As Double
        Get
            Return c_Vn
        End Get
        Set(ByVal value As Double)
            c_Vn = value
        End Set
    End Property
    Public Property TypeCapteur() As Int16
        Get
            Return c_TypeCapteur
        End Get
        Set(ByVal value As Int16)
            c_TypeCapteur = value
        End Set
    End Property
    Public Property Orientation() As Int16
        Get
            Return c_Orientation
        End Get
        Set(ByVal value As Int16)
            c_Orientation = value
        End Set
    End Property
    '---> Fonctions
    Friend Function ToXml() As CX_node
        Dim t_node As CX_node
        t_node = New CX_node
        t_node.name = "SOLAIRE_CHAUFFE_EAU"

        t_node.Nodes.Add(New CX_node)
        t_node.Nodes.Item(t_node.Nodes.Count).SetValues("name", c_name)

        t_node.Nodes.Add(New CX_node)
        t_node.Nodes.Item(t_node.Nodes.Count).SetValues("AC", CStr(c_AC))
        t_node.Nodes.Add(New CX_node)
        t_node.Nodes.Item(t_node.Nodes.Count).SetValues("CS", CStr(c_CS))
        t_node.Nodes.Add(New CX_node)
        t_node.Nodes.Item(t_node.Nodes.Count).SetValues("UC", CStr(c_UC))
        t_node.Nodes.Add(New CX_node)
        t_node.Nodes.Item(t_node.Nodes.Count).SetValues("Faux", CStr(c_Faux))
        t_node.Nodes.Add(New CX_node)
        t_node.Nodes.Item(t_node.Nodes.Count).SetValues("SWH_A", CStr(c_SWH_A))
        t_node.Nodes.Add(New CX_node)
        t_node.Nodes.Item(t_node.Nodes.Count).SetValues("Ind_VC_HVC", c_Ind_VC_HVC)
        t_node.Nodes.Add(New CX_node)
        t_node.Nodes.Item(t_node.Nodes.Count).SetValues("US", CStr(c_US))
        t_node.Nodes.Add(New CX_node)
        t_node.Nodes.Item(t_node.Nodes.Count).SetValues("Vn", CStr(c_Vn))
        t_node.Nodes.Add(New CX_node)
        t_node.Nodes.Item(t_node.Nodes.Count).SetValues("TypeCapteur", CStr(c_TypeCapteur))
        t_node.Nodes.Add(New CX_node)
        t_node.Nodes.Item(t_node.Nodes.Count).SetValues("Orientation", CStr(c_Orientation))

        ToXml = t_node

    End Function
    Friend Sub FromXML(ByRef node As CX_node)

        c_name = node.Fieldnode("name").value
        ' A comma is replaced by a period before Val, because CStr in ToXml may write the decimal
        ' mark as a comma.
        c_AC = Val(Replace(node.Fieldnode("AC").value, ",", "."))
        c_CS = Val(Replace(node.Fieldnode("CS").value, ",", "."))
        c_UC = Val(Replace(node.Fieldnode("UC").value, ",", "."))
        c_Faux = Val(Replace(node.Fieldnode("Faux").value, ",", "."))
        c_SWH_A = Val(Replace(node.Fieldnode("SWH_A").value, ",", "."))
        c_US = Val(Replace(node.Fieldnode("US").value, ",", "."))
        c_Vn = Val(Replace(node.Fieldnode("Vn").value, ",", "."))
        ' The Int16 fields go through Val with no comma swap, so a fractional value written with a
        ' comma would lose its decimals.
        c_Ind_VC_HVC = Val(node.Fieldnode("Ind_VC_HVC").value)
        c_TypeCapteur = Val(node.Fieldnode("TypeCapteur").value)
        c_Orientation = Val(node.Fieldnode("Orientation").value)

    End Sub
    Friend Sub m_Init()

        ' coefficient souhaité pour la production d'ecs sans auxiliaire
        If c_AC = -1 Then
            ' This overwrites the stored input. After m_Init, the -1 marker is gone, ToXml saves
            ' the derived area, and a second call keeps it. For example, SWH_A = 5 gives AC = 2.
            c_AC = 0.4 * c_SWH_A
        End If

        ' coefficient des déperditions en m. C
        If c_UC = -1 Then
            ' A zero SWH_A avoids the 8 / SWH_A division and sets UC to 0, which also makes
            ' fT_SystemValueX zero.
            If c_SWH_A = 0 Then
                c_UC = 0
            Else
                ' Example: SWH_A = 5 gives UC = 17 + 1.6 = 18.6. Like AC, the result replaces the
                ' stored -1.
                c_UC = 17 + 8 / c_SWH_A
            End If
        End If

        ' Continuing the example: X = 2 × 18.6 = 37.2 and Y = 2. Unlike the collector, no
        ' efficiency factor is applied and there is no area guard.
        fT_SystemValueX = c_AC * c_UC
        fT_SystemValueY = c_AC

        ' Example: US = 0.5 and Vn = 200 L give 24 × 0.5 / 200 = 0.06. Both are Doubles, so a Vn
        ' of 0 produces an infinite or NaN value rather than an exception.
        fT_Cr = 24 * c_US / c_Vn

        If Ind_VC_HVC = 0 Then  'VC 
            fT_RecGenBS = 0.6
        Else
            fT_RecGenBS = 0
        End If

    End Sub
    ''' <summary>
    ''' Zeroes only the derived fields. Any AC or UC already replaced by m_Init keeps its derived
    ''' value.
    ''' </summary>
    Friend Sub Clear()
        fT_RecGenBS = 0
        fT_SystemValueX = 0
        fT_SystemValueY = 0
        fT_Cr = 0
    End Sub

End Class

''' <summary>
''' The solar floor only stores, saves and loads its three inputs. It has no m_Init or Clear and
''' produces no system values.
''' </summary>
Public Class VELLATRO_SOLAIRE_PLANCHER

    '---> Champs
    Private c_name As String                '  nom unique
    Private c_PLANCHER_A As Double         ' Pertes du plancher solaire direc C (W/(°K.m²))
    ''' <summary>
    ''' This index, like PLANCHER_E, is parsed through Val with the comma swapped for a period and
    ''' then rounded into an Int16.
    ''' </summary>
    Private c_PLANCHER_D As Int16          'pas demonté ou montée (tableau A4.1-1)             
    Private c_PLANCHER_E As Int16          ' pas demonté ou montée tableau A4.1-2

    '---> Properties
    Public Property name() As String
        Get
            Return c_name
        End Get
        Set(ByVal value As String)
            c_name = value
        End Set
    End Property
    Public Property PLANCHER_A() As Double
        Get
            Return c_PLANCHER_A
        End Get
        Set(ByVal value As Double)
            c_PLANCHER_A = value
        End Set
    End Property
    Public Property PLANCHER_D() As Int16
        Get
            Return c_PLANCHER_D
        End Get
        Set(ByVal value As Int16)
            c_PLANCHER_D = value
        End Set
    End Property
    Public Property PLANCHER_E() As Int16
        Get
            Return c_PLANCHER_E
        End Get
        Set(ByVal value As Int16)
            c_PLANCHER_E = value
        End Set
    End Property

    '---> Fonctions
    Friend Function ToXml() As CX_node
        Dim t_node As CX_node
        t_node = New CX_node
        t_node.name = "SOLAIRE_PLANCHER"

        t_node.Nodes.Add(New CX_node)
        t_node.Nodes.Item(t_node.Nodes.Count).SetValues("name", c_name)

        t_node.Nodes.Add(New CX_node)
        t_node.Nodes.Item(t_node.Nodes.Count).SetValues("PLANCHER_A", CStr(c_PLANCHER_A))
        t_node.Nodes.Add(New CX_node)
        t_node.Nodes.Item(t_node.Nodes.Count).SetValues("PLANCHER_D", CStr(c_PLANCHER_D))
        t_node.Nodes.Add(New CX_node)
        t_node.Nodes.Item(t_node.Nodes.Count).SetValues("PLANCHER_E", CStr(c_PLANCHER_E))

        ToXml = t_node

    End Function
    Friend Sub FromXML(ByRef node As CX_node)

        c_name = node.Fieldnode("name").value
        c_PLANCHER_A = Val(Replace(node.Fieldnode("PLANCHER_A").value, ",", "."))
        c_PLANCHER_D = Val(Replace(node.Fieldnode("PLANCHER_D").value, ",", "."))
        c_PLANCHER_E = Val(Replace(node.Fieldnode("PLANCHER_E").value, ",", "."))

    End Sub

End Class
