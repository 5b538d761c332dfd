''' <summary>
''' Holds the inputs of one solar storage tank, reads and writes them as a CX_node tree, and derives
''' the values a solar calculation uses from them. Inputs come in through the properties or FromXML.
''' m_Init then computes fT_RecGenBS, fT_Faux, fT_UA, fT_Cr and fT_VS from those inputs, so it must
''' run after they are loaded. Clear sets the derived fields and the fI_ fields back to zero and
''' leaves the inputs unchanged.
''' </summary>
Public Class VELLATRO_SOLAIRE_STOCKAGE

    Private c_name As String
    Private c_Vn As Double
    ''' <summary>
    ''' A value of 2 means Cr is given and UA is derived from it. Any other value means UA is given
    ''' and Cr is derived.
    ''' </summary>
    Private c_UA_ou_Cr As Int16
    Private c_UA As Double
    Private c_Cr As Double
    Private c_Type_stockage As Int16
    ''' <summary>
    ''' A value of 3 picks a fixed fraction by storage type. A value of 2 derives it from Vap and
    ''' Vn. Any other value uses Faux as it stands. None of this applies unless Appoint_integre is
    ''' 1.
    ''' </summary>
    Private c_Calcul_Faux As Int16
    Private c_Fonctionnement_appoint As Int16
    Private c_Appoint_integre As Int16
    Private c_Faux As Double
    Private c_Vap As Double
    Private c_Ind_VC_HVC As Int16
    ''' <summary>
    ''' Stored as Int16 but exposed by the usage property as Double.
    ''' </summary>
    Public c_usage As Int16
    Private c_Lsatot As Double
    Private c_Lsahvc As Double
    Public fT_RecGenBS As Double
    Public fI_Qgw_part_appoint As Double
    Public fI_Qgw_rec As Double
    Public fI_Qdwsa As Double
    ''' <summary>
    ''' Multiplies the volume in fT_VS, so a value of 0 gives a volume of 0.
    ''' </summary>
    Private c_Nb_identique As Int16
    Public fT_VS As Double
    Public fT_Faux As Double
    Public fT_UA As Double
    Public fT_Cr As Double

    Public Property name As String
        Get
            Return c_name
        End Get
        Set(ByVal value As String)
            c_name = value
        End Set
    End Property
    Public Property Vn As Double
        Get
            Return c_Vn
        End Get
        Set(ByVal value As Double)
            c_Vn = value
        End Set
    End Property
    Public Property UA As Double
        Get
            Return c_UA
        End Get
        Set(ByVal value As Double)
            c_UA = value
        End Set
    End Property
    Public Property Cr As Double
        Get
            Return c_Cr
        End Get
        Set(ByVal value As Double)
            c_Cr = value
        End Set
    End Property
    Public Property Type_stockage As Int16
        Get
            Return c_Type_stockage
        End Get
        Set(ByVal value As Int16)
            c_Type_stockage = value
        End Set
    End Property
    Public Property UA_ou_Cr As Int16
        Get
            Return c_UA_ou_Cr
        End Get
        Set(ByVal value As Int16)
            c_UA_ou_Cr = value
        End Set
    End Property
    Public Property Appoint_integre As Int16
        Get
            Return c_Appoint_integre
        End Get
        Set(ByVal value As Int16)
            c_Appoint_integre = value
        End Set
    End Property
    Public Property Calcul_Faux As Int16
        Get
            Return c_Calcul_Faux
        End Get
        Set(ByVal value As Int16)
            c_Calcul_Faux = value
        End Set
    End Property
    Public Property Fonctionnement_appoint As Int16
        Get
            Return c_Fonctionnement_appoint
        End Get
        Set(ByVal value As Int16)
            c_Fonctionnement_appoint = value
        End Set
    End Property
    Public Property Nb_identique As Int16
        Get
            Return c_Nb_identique
        End Get
        Set(ByVal value As Int16)
            c_Nb_identique = value
        End Set
    End Property
    Public Property Faux As Double
        Get
            Return c_Faux
        End Get
        Set(ByVal value As Double)
            c_Faux = value
        End Set
    End Property
    Public Property Vap As Double
        Get
            Return c_Vap
        End Get
        Set(ByVal value As Double)
            c_Vap = value
        End Set
    End Property
    Public Property Ind_VC_HVC As Int16
        Get
            Return c_Ind_VC_HVC
        End Get
        Set(ByVal value As Int16)
            c_Ind_VC_HVC = value
        End Set
    End Property
    Public Property usage As Double
        Get
            Return c_usage
        End Get
        Set(ByVal value As Double)
            ' CShort rounds to the nearest integer, sending halves to the even value. It throws
            ' OverflowException for values outside the Int16 range.
            c_usage = CShort(value)
        End Set
    End Property
    Public Property Lsatot As Double
        Get
            Return c_Lsatot
        End Get
        Set(ByVal value As Double)
            c_Lsatot = value
        End Set
    End Property
    Public Property Lsahvc As Double
        Get
            Return c_Lsahvc
        End Get
        Set(ByVal value As Double)
            c_Lsahvc = value
        End Set
    End Property

    Private Sub Class_Initialize_Renamed()
        If c_Faux = 1 Then fT_Faux = 0.9999999
    End Sub

    Sub New()
        Class_Initialize_Renamed()
    End Sub

    Friend Function ToXml() As CX_node
        Dim node As New CX_node
        node.name = "SOLAIRE_STOCKAGE"
        node.Nodes.Add(New CX_node)
        ' Each field is added as an empty child and then filled through the index Nodes.Count. The
        ' names written here must match the ones FromXML reads, including the case of
        ' "Calcul_faux" and "Usage".
        node.Nodes(node.Nodes.Count).SetValues("name", c_name)
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Vn", CStr(c_Vn))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("UA", CStr(c_UA))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Cr", CStr(c_Cr))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Type_stockage", CStr(c_Type_stockage))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("UA_ou_Cr", CStr(c_UA_ou_Cr))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Fonctionnement_appoint", CStr(c_Fonctionnement_appoint))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Nb_identique", CStr(c_Nb_identique))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Appoint_integre", CStr(c_Appoint_integre))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Calcul_faux", CStr(c_Calcul_Faux))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Faux", CStr(c_Faux))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Vap", CStr(c_Vap))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Ind_VC_HVC", c_Ind_VC_HVC)
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Usage", CStr(c_usage))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Lsatot", CStr(c_Lsatot))
        node.Nodes.Add(New CX_node)
        node.Nodes(node.Nodes.Count).SetValues("Lsahvc", CStr(c_Lsahvc))
        Return node
    End Function

    Friend Sub FromXML(ByRef node As CX_node)
        c_name = node.Fieldnode("name").value
        ' Val reads only a period as the decimal separator and stops at any other character.
        ' Commas are therefore swapped first, so "1,5" gives 1.5 instead of 1. Missing or empty
        ' text gives 0.
        c_Vn = Val(Replace(node.Fieldnode("Vn").value, ",", "."))
        c_UA = Val(Replace(node.Fieldnode("UA").value, ",", "."))
        c_Cr = Val(Replace(node.Fieldnode("Cr").value, ",", "."))
        ' Val returns a Double, which is narrowed implicitly to Int16 here and in the other
        ' integer fields.
        c_Type_stockage = Val(node.Fieldnode("Type_stockage").value)
        c_UA_ou_Cr = Val(node.Fieldnode("UA_ou_Cr").value)
        c_Fonctionnement_appoint = Val(node.Fieldnode("Fonctionnement_appoint").value)
        c_Nb_identique = Val(node.Fieldnode("Nb_identique").value)
        c_Appoint_integre = Val(node.Fieldnode("Appoint_integre").value)
        c_Calcul_Faux = Val(node.Fieldnode("Calcul_faux").value)
        c_Faux = Val(Replace(node.Fieldnode("Faux").value, ",", "."))
        c_Vap = Val(Replace(node.Fieldnode("Vap").value, ",", "."))
        c_Ind_VC_HVC = Val(node.Fieldnode("Ind_VC_HVC").value)
        c_usage = Val(node.Fieldnode("Usage").value)
        c_Lsatot = Val(Replace(node.Fieldnode("Lsatot").value, ",", "."))
        c_Lsahvc = Val(Replace(node.Fieldnode("Lsahvc").value, ",", "."))
    End Sub

    Friend Sub m_Init()

        'Récupération de chaleur interne
        If Ind_VC_HVC = 0 Then
            ' Internal heat recovery is 0.6 only when Ind_VC_HVC is 0.
            fT_RecGenBS = 0.6
        Else
            fT_RecGenBS = 0.0
        End If

        'Fraction de temps fictif
        If c_Appoint_integre = 1 Then
            ' All branches below assign fT_Faux, so its value from the constructor or from Clear
            ' never survives this method.
            If c_Calcul_Faux = 3 Then
                If c_Type_stockage = 0 Then
                    fT_Faux = 0.5
                Else
                    fT_Faux = 2 / 3
                End If
            ElseIf c_Calcul_Faux = 2 Then
                If c_Fonctionnement_appoint = 1 Then
                    ' Example: with Fonctionnement_appoint = 1, Vap = 100 and Vn = 300, fT_Faux =
                    ' 0.6 × 100 / 300 = 0.2. If Vn is 0, the Double division gives Infinity or NaN
                    ' and does not throw.
                    fT_Faux = 0.6 * c_Vap / c_Vn
                Else
                    fT_Faux = 0.9 * c_Vap / c_Vn
                End If
            Else
                fT_Faux = c_Faux
            End If
        Else
            fT_Faux = 0.0
        End If

        ' UA and Cr convert through Cr = 24 × UA / Vn. Example: UA = 2 and Vn = 300 give Cr =
        ' 0.16, and going back, 0.16 × 300 / 24 = 2.
        If UA_ou_Cr = 2 Then
            fT_Cr = c_Cr
            fT_UA = fT_Cr * c_Vn / 24.0
        Else
            fT_UA = c_UA
            fT_Cr = 24 * fT_UA / c_Vn
        End If

        'Volume solaire associe
        If (fT_Cr <= 4.2 * c_Vn ^ (-0.45)) = True Then
            fT_VS = c_Vn * c_Nb_identique * (1 - fT_Faux)
        Else
            ' On failure, no exception is raised. The message goes into the shared
            ' VELLATRO_BIBLIO.CST.MsgERR, the volume is set to zero, and the method returns
            ' normally.
            VELLATRO_BIBLIO.CST.MsgERR = "19- Erreur - SOLAIRE stockage, la condition Cr inférieure ou égale à 4.26xVnE-0.45 n'est pas respectée"
            fT_VS = 0.0
        End If


    End Sub

    ''' <summary>
    ''' Only derived and fI_ values are reset. The inputs loaded by FromXML or the properties stay
    ''' as they are.
    ''' </summary>
    Friend Sub Clear()

        fT_RecGenBS = 0.0
        fI_Qgw_part_appoint = 0.0
        fI_Qgw_rec = 0.0
        fI_Qdwsa = 0.0
        fT_VS = 0.0
        fT_Faux = 0.0
        fT_UA = 0.0
        fT_Cr = 0.0

        ' When Faux is exactly 1, fT_Faux is left just below 1 instead of 0. A later m_Init
        ' overwrites it in every case.
        If c_Faux = 1 Then fT_Faux = 0.9999999

    End Sub

End Class
