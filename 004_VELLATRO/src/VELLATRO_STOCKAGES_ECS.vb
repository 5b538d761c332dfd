Imports System.Math

''' <summary>
''' Keeps the tanks in a 1-based Collection, in insertion order.
''' </summary>
Public Class VELLATRO_STOCKAGES_ECS
    'General
    Private List As Collection


    'proprietes---------------------------------------------------------------------------------------------

    ReadOnly Property Count As Short
        Get
            Return List.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index) As VELLATRO_STOCKAGE_ECS
        Get
            Dim i As Short
            ' A numeric index, including a numeric string, is a 1-based position; other values are
            ' looked up by name. Anything out of range or not found returns Nothing.
            If IsNumeric(index) Then i = index Else i = GetByName(CStr(index))
            If i > 0 And i <= List.Count Then
                Item = List(i)
            Else
                Item = Nothing
            End If
        End Get
    End Property

    '-----------------------------------------------------
    ' Constructeur de la classe
    '-----------------------------------------------------
    Private Sub Class_Initialize_Renamed()
        List = New Collection
    End Sub



    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    '-----------------------------------------------------
    ' Destructeur de la classe
    '-----------------------------------------------------

    Private Sub Class_Terminate_Renamed()
        List = Nothing
    End Sub


    'methodes----------------------------------------------------------------------------------------------

    '-----------------------------------------------------
    ' renvoit la position d'un stockage par son nom
    ' renvoit 0 si le stockage est non trouvé
    '-----------------------------------------------------
    Private Function GetByName(ByVal index As String) As Short
        Dim i As Short
        Dim r As Short

        r = 0
        i = 0
        If List.Count = 0 Then Return r
        Do
            i = i + 1
            ' Case-insensitive; the first match wins when names repeat, and 0 means not found.
            If LCase(Me(i).name) = LCase(index) Then r = i
        Loop Until r > 0 Or i = List.Count
        Return r
    End Function

    Public Sub Add(ByRef MyECS As VELLATRO_STOCKAGE_ECS)

        List.Add(MyECS)

    End Sub

    Public Sub Remove(ByVal index)
        Dim i As Short
        If IsNumeric(index) Then i = index Else i = GetByName(CStr(index))
        If i > 0 And i <= List.Count Then
            List.Remove(i)
        End If


    End Sub

    '-----------------------------------------------------
    '                       XML
    '-----------------------------------------------------
    '-----------------------------------------------------
    ' retourne la collection des stockages sous forme de Node (sauvegarde XML)
    '-----------------------------------------------------
    Friend Function ToXml() As CX_node
        Dim i As Short
        Dim X As New CX_node
        For i = 1 To List.Count
            X.Nodes.Add(List(i).ToXml)
        Next
        Return X
    End Function

    '-----------------------------------------------------
    ' initialise la collection des stockages à partir de l'analyse des noeuds XML
    '-----------------------------------------------------
    Friend Sub FromXML(ByVal Nodes As Collection)
        Dim i As Short

        ' Appends to the current list without clearing it. Nodes is a 1-based Collection.
        For i = 0 To Nodes.Count - 1
            List.Add(New VELLATRO_STOCKAGE_ECS)
            Me(List.Count).FromXML(Nodes(i + 1))
        Next

    End Sub

End Class
''' <summary>
''' One tank type, possibly repeated Nb_identique times. m_Init must run before
''' m_Pertes_brutes_pertes_recuperables_an.
''' </summary>
Public Class VELLATRO_STOCKAGE_ECS

    'General
    '------------------------------------------------------------------------------------------
    Private c_name As String ' nom du stockage
    Private c_Vs As Double  ' volume stockage en m3
    Private c_Cr As Double ' coefficient de réduction de charge des stockages sans norme
    Private c_Nb_identique As Short ' nombre de stockage de type identique
    Private c_Type_stockage As Short
    Public fT_Ce As Double
    Public fT_RrecGen As Double   ' Rendement recuperation ballon generateur	
    'in
    Public fT_Pn As Double 'Puissance generateur en kw

    'out
    Public fT_Qgw_an As Double 'Pertes du stockage en kwh par an
    Public fT_Duree_Hebdo_ecs_z(,) As Integer
    Public fI_Qgw_an As Double    ' Pertes totales du stockage en kwh par an
    Public fI_Qgw_rec_an As Double  ' Pertes totales recuperables du stockage en kwh par an
    Public fi_Qgw_recupere_an As Double

    ' Intermediaire
    Private fT_Cr As Double 'coefficient de reduction de charge

#Region " PROPRIETES"

    '-----------------------------------------------------
    ' propriétés des différents champs
    '-----------------------------------------------------

    Property name() As String
        Get
            Return c_name
        End Get
        Set(ByVal Value As String)
            c_name = Value
        End Set
    End Property
    Property Type_stockage() As Short
        Get
            Return c_Type_stockage
        End Get
        Set(ByVal Value As Short)
            c_Type_stockage = Value
        End Set
    End Property

    Property Vs() As Double
        Get
            Return c_Vs
        End Get
        Set(ByVal Value As Double)
            c_Vs = Value
        End Set
    End Property

    Property Cr() As Double
        Get
            Return c_Cr
        End Get
        Set(ByVal Value As Double)
            c_Cr = Value
        End Set
    End Property

    '-----------------------------------------------------
    Property Nb_identique() As Short
        Get
            Return c_Nb_identique
        End Get
        Set(ByVal Value As Short)
            c_Nb_identique = Value
        End Set
    End Property

#End Region

    '                          XML
    '-----------------------------------------------------
    ' retourne l'élément Stockage de la collection sous forme de Node (sauvegarde XML)
    '-----------------------------------------------------
    Friend Function ToXml() As CX_node
        Dim X As CX_node

        ' creation du node champ
        X = New CX_node
        X.name = "STOCKAGE"

        X.Nodes.Add(New CX_node)
        X.Nodes(X.Nodes.Count).SetValues("Name", c_name)

        X.Nodes.Add(New CX_node)
        X.Nodes(X.Nodes.Count).SetValues("Vs", CStr(c_Vs))

        X.Nodes.Add(New CX_node)
        X.Nodes(X.Nodes.Count).SetValues("Cr", CStr(c_Cr))

        X.Nodes.Add(New CX_node)
        X.Nodes(X.Nodes.Count).SetValues("Nb_identique", CStr(c_Nb_identique))

        X.Nodes.Add(New CX_node)
        X.Nodes(X.Nodes.Count).SetValues("Type_stockage", CStr(c_Type_stockage))

        Return X
    End Function

    '-----------------------------------------------------
    ' initialise un stockage à partir de l'analyse d'un noeud XML
    '-----------------------------------------------------

    Friend Sub FromXML(ByRef node As CX_node)
        c_name = node.Fieldnode("Name").value
        ' Val reads only '.' as a decimal separator, while CStr in ToXml follows the current
        ' culture and may write ','.
        c_Vs = Val(Replace(node.Fieldnode("Vs").value, ",", "."))
        c_Cr = Val(Replace(node.Fieldnode("Cr").value, ",", "."))
        ' Val returns a Double; storing it in a Short rounds it and throws when out of range.
        c_Nb_identique = Val(node.Fieldnode("Nb_identique").value)
        c_Type_stockage = Val(node.Fieldnode("Type_stockage").value)
    End Sub

    '************************************************************************************
    ' Sous Procedure m_Pertes_brutes_pertes_recuperables_an
    ' DETERMINE LES PERTES BRUTES DU STOCKAGE ET LES PERTES RECUPERABLES AU COURS DE L'ANNEE
    '************************************************************************************
    Friend Sub m_Pertes_brutes_pertes_recuperables_an(ByRef T_duree_vac As Short)
        ' determination des pertes du stockage de l'année (0)
        Select Case c_Type_stockage
            Case 1, 2, 3 ' stockage classique
                ' Needs m_Init first for fT_Cr. Example: Vs = 0.2, Cr = 104.56, no holiday gives
                ' 0.2 * 104.56 * 45 / 24 * 8760 / 1000 = 343.5. Types outside 1 to 6 leave
                ' fT_Qgw_an at its previous value.
                fT_Qgw_an = c_Vs * fT_Cr * 45 / 24 * (8760 - T_duree_vac) / 1000
            Case 4 ' stockage vertical


                fT_Qgw_an = (c_Vs * fT_Cr * 45 / 24) * (8760 - T_duree_vac) / 1000
            Case 5, 6

                fT_Qgw_an = fT_Ce * (8760 - T_duree_vac) / 1000
        End Select
        ' A Nb_identique of 0 makes every total zero.
        fI_Qgw_an = fT_Qgw_an * c_Nb_identique
        fI_Qgw_rec_an = fI_Qgw_an * fT_RrecGen
        ' Divides by the heated hours, so this is a per-hour figure. With T_duree_vac = 8760 the
        ' Double division gives Infinity, or NaN when the numerator is also 0, instead of
        ' throwing.
        fi_Qgw_recupere_an = fI_Qgw_rec_an * 0.8 / (8760 - T_duree_vac)
    End Sub

    Friend Sub m_INITIALISE_STOCKAGE_ECS_Pas_En_Cours()
        ' Only the totals are reset; fT_Qgw_an and fi_Qgw_recupere_an keep their values.
        fI_Qgw_an = 0
        fI_Qgw_rec_an = 0
    End Sub


    Friend Sub m_Init()

        fI_Qgw_an = 0
        fI_Qgw_rec_an = 0

        ' A Cr of -1 means derive it from type and volume; any other value is used as given. For
        ' types 5 and 6 with -1, fT_Cr keeps its previous value. Vs = 0 gives an infinite fT_Cr
        ' for types 1 to 4.
        If c_Cr = -1 Then

            Select Case c_Type_stockage

                Case 1 ' stockage classique 1
                    ' Example: Vs = 0.2 gives 0.939 + 0.00208 = 0.94108, then 1000 * 0.94108 / 9 =
                    ' 104.56.
                    fT_Cr = 0.939 + 0.0104 * c_Vs
                    fT_Cr = 1000 * (fT_Cr / (45 * c_Vs)) ' Cr en Wh/(°C.h)"
                Case 2 ' stockage classique 2
                    fT_Cr = 0.224 + 0.0663 * (c_Vs ^ (2 / 3))
                    fT_Cr = 1000 * (fT_Cr / (45 * c_Vs)) ' Cr en Wh/(°C.h)"
                Case 3 ' stockage classique 3
                    fT_Cr = 0.1474 + 0.0719 * (c_Vs ^ (2 / 3))
                    fT_Cr = 1000 * (fT_Cr / (45 * c_Vs)) ' Cr en Wh/(°C.h)"
                Case 4 ' stockage vertical
                    ' Unlike types 1 to 3 there is no 1000 / (45 * Vs) step. Example: Vs = 0.2
                    ' gives 4.2 * 2.063 = 8.67.
                    fT_Cr = 4.2 * (c_Vs ^ (-0.45))


            End Select

        Else
            fT_Cr = c_Cr
        End If


        Select Case c_Type_stockage


            Case 5 ' stockage technoacs instantané


                ' -1 asks for a computed value, which then replaces the -1, so later calls keep
                ' it. Clear sets 0, not -1, so after Clear nothing is computed. fT_Pn must be set
                ' first.
                If fT_Ce = -1 Then
                    ' Example: Vs = 0.2, Pn = 2 gives 9 * 0.342 + 34 = 37.08.
                    fT_Ce = 9 * (c_Vs ^ (2 / 3)) + 0.017 * fT_Pn * 1000
                End If
            Case 6 ' stockage technoacs accumulé
                If fT_Ce = -1 Then
                    fT_Ce = 11 * (c_Vs ^ (2 / 3)) + 0.015 * fT_Pn * 1000
                End If
        End Select

    End Sub


    ''' <summary>
    ''' fi_Qgw_recupere_an and the stored properties are left untouched.
    ''' </summary>
    Friend Sub Clear()
        'in
        fT_Ce = 0 'Capacité technologique volume utile(litres)

        fT_RrecGen = 0 ' Rendement recuperation ballon generateur	


        'in/out
        fT_Pn = 0 'Puissance generateur en kw

        'Intermédiaires
        fT_Cr = 0 'coefficient de reduction de charge
        ' out
        fT_Qgw_an = 0 'Pertes du stockage en kwh par an
        fI_Qgw_an = 0 ' Pertes totales du stockage en kwh par an
        fI_Qgw_rec_an = 0 ' Pertes totales recuperables du stockage en kwh par an

    End Sub

End Class
