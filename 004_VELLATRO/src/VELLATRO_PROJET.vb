' Runs a building energy calculation project: it holds the project's buildings (c_BATIMENTS) and
' generation systems (c_GENERATIONS), loads and saves them as CX_node trees through CX_TRaite, and
' turns a run into a result file and a return message. RUN checks the input with CONTROLE, sets
' the climate zone codes from the department, initialises the buildings and generations and links
' them, then steps through ThC climate records until CLIMAT.Err_Renamed reads "0020 EOF". It then
' compiles annual figures, can make a second ThE pass for the Tic, and writes the result tree with
' m_Sortie_Xml. Climate settings, messages and results live in the shared CST, CLIMAT and OUT
' objects, so several properties here only forward to them, and constructing a new project
' replaces what every instance sees. Blocking problems pile up as text in CST.MsgERR, which halts
' the time-step loop and becomes RUN's return value, while warnings collect in OUT.MsgALERTE.
Imports System.IO
Imports System.Threading
Imports VELLATRO.VELLATRO_BIBLIO

Public Class VELLATRO_PROJET
''' <summary>
''' Raised only by Cancel, after CST.MsgERR already holds "stoppe", so a listener that reads
''' MessageErreur at that moment sees the stop text.
''' </summary>
Public Event CancelReport()
''' <summary>
''' Carries the Int16 computed in Progression: 0, the simulated share of the year as a percentage,
''' or 100.
''' </summary>
Public Event Progress(ByVal valeur As Int16)

''' <summary>
''' Action that ProgressMessageHandler forwards each Progress value to; it stays Nothing until
''' Register_ProgressEventAction stores one, and the handler tests for that before invoking it.
''' </summary>
Private progress_action As Action(Of Int16)
Public ReadOnly Property version() As String
    Get
        ' Returns c_Version, which Class_Initialize sets; m_INIT_PROJET copies the same text into
        ' OUT.c_Version, and ToXml and m_Sortie_Xml write it into their trees.
        Return c_Version
    End Get
End Property
''' <summary>
''' Nom du projet
''' </summary>
Public Property name() As String
    Get
        Return c_name
    End Get
    Set(ByVal value As String)
        c_name = value
    End Set
End Property
''' <summary>
''' Written as the Name node by ToXml, and as the Nom attribute of both the result root and the
''' error report; FromXML fills it from Name, or from Nomprojet when Name is empty.
''' </summary>
Private c_name As String
Private c_Version As String


''' <summary>
''' Calcul du projet:
'''-- 0 : calcul reference
'''-- 1 : calcul projet
''' </summary>
Public Property calcul_projet() As Int16
    Get
        ' The flag is stored in the shared CLIMAT object, not in this instance. RUN forces it to 1
        ' when faisabilite is 1, m_Sortie_Deperdition shows the project Ubat for values above 0
        ' and the reference pair otherwise, and m_Sortie_Xml uses it to label the run.
        Return CLIMAT.calcul_projet
    End Get
    Set(ByVal value As Int16)
        CLIMAT.calcul_projet = value
    End Set
End Property

''' <summary>
''' Calcul de la ThE:
'''-- 0 : pas de calcul
'''-- 1 : calcul
''' </summary>
Public Property calcul_ThE() As Int16
Get
    Return c_calcul_thE
End Get
Set(ByVal value As Int16)
    c_calcul_thE = value
End Set
End Property
''' <summary>
''' Only the value 1 turns on the ThE Tic pass in RUN, and even then only for a Departement below
''' 900; any other value skips that pass.
''' </summary>
Private c_calcul_thE As Int16


''' <summary>
''' Chemin de sortie du rapport
''' </summary>
Public Property outpath() As String
Get
    Return c_outpath
End Get
Set(ByVal value As String)
    c_outpath = value
End Set
End Property
''' <summary>
''' Destination of the result file written by m_Sortie_Xml. RUN fills it only while it is empty, so
''' once a run has set it, later runs given a different XMLFile still write their results to the
''' first path.
''' </summary>
Private c_outpath As String


''' <summary>
''' Calcul de faisabilite du batiment:
'''-- 1 : calcul deperdition du bâtiment
''' </summary>
Public Property faisabilite() As Int16
    Get
        ' Stored in CLIMAT. When it is 1, RUN sets calcul_projet to 1 before computing, and
        ' m_Sortie_Xml labels the run "Faisabilite" before it tests for projet or reference.
        Return CLIMAT.faisabilite
    End Get
    Set(ByVal value As Int16)
        CLIMAT.faisabilite = value
    End Set
End Property
''' <summary>
''' Sliding window of the daily sums of CLIMAT.Tei for the last 28 days, in slots 1 to 28. No code
''' here writes slot 0. m_periode_chaud_froid_CTA shifts and averages the window, and Clear and the
''' terminator zero it.
''' </summary>
Private fi_CTA_15(28) As Double

''' <summary>
''' Running sum of CLIMAT.Tei over the steps of the current day; it is reset when IHJ is 1 and
''' stored into fi_CTA_15 when IHJ is 24.
''' </summary>
Private tmp_jour_15 As Double
''' <summary>
''' True when at least one CTA has a positive prechauffage_Tcons. RUN clears it before CONTROLE,
''' which is the one place that sets it, and m_INIT_Pas_En_Cours reads it to decide whether to run
''' CTA season detection.
''' </summary>
Private fT_CTA_prechauffage As Boolean
''' <summary>
''' File number used by m_ECRITURE_SYNTHESE_FINALE_bis and passed to FileClose at the end of RUN;
''' Clear resets it to 0, and no code in this class assigns any other value.
''' </summary>
Private projet_nfbis As Int16
''' <summary>
''' Departement du projet
''' </summary>
Public Property Departement() As Int16
Get
    ' Stored in CLIMAT. m_CLIMAT_SEARCH maps it to zone codes, and RUN skips the ThE pass for
    ' values of 900 and above.
    Return CLIMAT.Departement
End Get
Set(ByVal value As Int16)
    CLIMAT.Departement = value
End Set
End Property
''' <summary>
''' Climat interieur
''' </summary>
''' <value>0 non</value>
''' <returns></returns>
''' <remarks></remarks>
Public Property Climat_interieur() As Int16
    Get
        ' In the result root, the value 1 appends " interieure" to the summer zone code and every
        ' other value appends " littorale".
        Return CLIMAT.Zone_climatique_interieur
    End Get
    Set(value As Int16)
        CLIMAT.Zone_climatique_interieur = value
    End Set
End Property
''' <summary>
''' Altitude The
''' </summary>
Public Property Altitude() As Double
Get
    ' Stored in CLIMAT; FromXML accepts either a comma or a period as the decimal mark when
    ' reading it back.
    Return CLIMAT.Altitude
End Get
Set(ByVal value As Double)
    CLIMAT.Altitude = value
End Set
End Property

''' <summary>
''' Average flows during occupation, indexed by building, post 1 to 5, and 1 for entering or 2 for
''' leaving. m_INIT_PROJET re-creates it zeroed for each run, and m_debit_sortie adds to it.
''' </summary>
Private s_o_debit(,,) As Double
''' <summary>
''' Same layout as s_o_debit, for unoccupied periods.
''' </summary>
Private s_i_debit(,,) As Double
''' <summary>
''' Before the first RUN the array is Nothing, so any read throws NullReferenceException. Afterwards
''' the valid indexes run from 0 to the building count, 0 to 5 and 0 to 2; post 0 and direction 0
''' are never written and read back as zero.
''' </summary>
Default Public ReadOnly Property Sortie_debit_occ(ByVal jb As Int16, ByVal poste As Int16, ByVal inout As Int16) As Double
    Get
        Sortie_debit_occ = s_o_debit(jb, poste, inout)
    End Get
End Property
''' <summary>
''' Read-only view of s_i_debit, with the same index ranges and the same Nothing-before-RUN
''' behaviour.
''' </summary>
Public ReadOnly Property Sortie_debit_inoc(ByVal jb As Int16, ByVal poste As Int16, ByVal inout As Int16) As Double
    Get
        Sortie_debit_inoc = s_i_debit(jb, poste, inout)
    End Get
End Property

''' <summary>
''' Message d'Erreur du projet
''' </summary>
Public ReadOnly Property MessageAlerte() As String
    Get
        ' Warning text held in OUT.MsgALERTE; RUN clears it at start and returns it when there is
        ' no error text.
        Return OUT.MsgALERTE
    End Get
End Property


''' <summary>
''' Message d'Erreur du projet
''' </summary>
Public ReadOnly Property MessageErreur() As String
    Get
        ' Returns CST.MsgERR: empty after a clean run, the numbered CONTROLE lines, "stoppe" after
        ' Cancel, or the exception text caught in RUN.
        Return CST.MsgERR
    End Get
End Property


''' <summary>
''' Collection des batiments du projet
''' </summary>
Public Property BATIMENTS() As VELLATRO_BATIMENTS
Get
    Return c_BATIMENTS
End Get
Set(ByVal value As VELLATRO_BATIMENTS)
    c_BATIMENTS = value
End Set
End Property
''' <summary>
''' Owned by this instance and walked by 1-based position everywhere. A building's position is the
''' ft_Num_BAT that m_INIT_PROJET gives it and its row in every per-building array.
''' </summary>
Private c_BATIMENTS As VELLATRO_BATIMENTS


''' <summary>
''' Collection des systemes de generation du projet
''' </summary>
Public Property GENERATIONS() As VELLATRO_GENERATIONS
Get
    Return c_GENERATIONS
End Get
Set(ByVal value As VELLATRO_GENERATIONS)
    c_GENERATIONS = value
End Set
End Property
''' <summary>
''' Owned by this instance. Networks and CTAs find their generation by matching its id property,
''' while the per-generation local arrays in this class use the 1-based position.
''' </summary>
Private c_GENERATIONS As VELLATRO_GENERATIONS

''' <summary>
''' Per-building annual sums created by m_Ratios_pertes_recuperees_b_an, sized to the building count
''' with slot 0 unused; these six arrays stay Nothing until that method runs.
''' </summary>
Private fI_Puiss_a_fournir_ch_B_an() As Double
Private fI_Puiss_a_fournir_fr_B_an() As Double
Private fI_Qg_recuperees_ch_B_an() As Double
Private fI_Qg_recuperees_fr_B_an() As Double
Private fi_R_recuperes_ch_B_an() As Double
Private fi_R_recuperes_fr_B_an() As Double

''' <summary>
''' Sorties du projet
''' </summary>
Public ReadOnly Property SORTIES() As VELLATRO_SORTIES
Get
    ' Returns the shared OUT, which belongs to the most recently constructed project and not
    ' necessarily to this one.
    Return OUT
End Get
End Property

''' <summary>
''' The OUT this instance created, kept so that Class_Terminate_Renamed can tell whether the shared
''' OUT is still its own.
''' </summary>
Private fT_OUT As VELLATRO_SORTIES
''' <summary>
''' Replaces the shared CST, CLIMAT and OUT with fresh objects. Constructing a project therefore
''' resets the messages, climate settings and results that every existing instance reads through its
''' properties.
''' </summary>
Private Sub Class_Initialize_Renamed()
CST = New CLS_CONSTANTES
CLIMAT = New VELLATRO_CLIMAT

' BATIMENTS and GENERATIONS here go through this instance's properties, unlike the three shared
' objects above.
BATIMENTS = New VELLATRO_BATIMENTS
GENERATIONS = New VELLATRO_GENERATIONS
OUT = New VELLATRO_SORTIES
fT_OUT = OUT
c_Version = "1.0.3"
End Sub

Public Sub New()
Class_Initialize_Renamed()
End Sub

Private Sub Class_Terminate_Renamed()
' Any error raised while releasing is skipped over, so finalization does not raise.
On Error Resume Next
' The shared globals are released only while they are still this project's own.
If OUT Is fT_OUT Then
CST = Nothing
CLIMAT = Nothing
BATIMENTS = Nothing
GENERATIONS = Nothing
OUT = Nothing
End If

' Zeroes the 28-day window whether or not the shared objects were released.
Array.Clear(fi_CTA_15, 0, fi_CTA_15.Length)
End Sub

''' <summary>
''' The garbage collector calls this at a time it chooses, so the shared objects may be released
''' long after the project was last used, and only if no newer project has replaced OUT by then.
''' </summary>
Protected Overrides Sub Finalize()
Class_Terminate_Renamed()
MyBase.Finalize()
End Sub

''' <summary>
''' The ThC loop tests CST.MsgERR each step, and Progression raises Progress inside that loop. A
''' Progress handler that calls Cancel therefore ends the loop after the current step, and RUN then
''' skips stage 2 and the result file and returns "stoppe".
''' </summary>
Public Sub Cancel()
    CST.MsgERR = "stoppe"
    RaiseEvent CancelReport()
End Sub
    'exporter la structure projet en node cxml
    Friend Function ToXml() As CX_node
    ' Builds a PROJET node with one child per scalar setting, followed by one child per building
    ' and one per generation, each produced by that object's own ToXml.
    Dim R As New CX_node
    R.name = "PROJET"

    R.Nodes.Add(New CX_node)

    ' Nodes.Item(Nodes.Count) addresses the child just added, so each Add is followed at once by
    ' SetValues on that same node.
    R.Nodes.Item(R.Nodes.Count).SetValues("Version", Me.c_Version)
    R.Nodes.Add(New CX_node)
    R.Nodes.Item(R.Nodes.Count).SetValues("Name", Me.c_name)
    R.Nodes.Add(New CX_node)
    ' Str writes numbers with a period and a leading space for non-negative values, so 1 becomes "
    ' 1"; FromXML reads them back with Val, which skips the space.
    R.Nodes.Item(R.Nodes.Count).SetValues("Calcul_projet", Str(CLIMAT.calcul_projet))
    R.Nodes.Add(New CX_node)
    R.Nodes.Item(R.Nodes.Count).SetValues("Calcul_thE", Str((Me.c_calcul_thE)))
    R.Nodes.Add(New CX_node)
    R.Nodes.Item(R.Nodes.Count).SetValues("Departement", Str(CLIMAT.Departement))
    R.Nodes.Add(New CX_node)
    R.Nodes.Item(R.Nodes.Count).SetValues("Altitude", Str(CLIMAT.Altitude))
    R.Nodes.Add(New CX_node)
    R.Nodes.Item(R.Nodes.Count).SetValues("Climat_interieur", Str(CLIMAT.Zone_climatique_interieur))
    R.Nodes.Add(New CX_node)
    R.Nodes.Item(R.Nodes.Count).SetValues("faisabilite", Str(Me.faisabilite))
    Dim i As Int16
    'batiments construction
    For i = 1 To Me.BATIMENTS.Count
        R.Nodes.Add(Me.BATIMENTS.Item(i).ToXml)
    Next

    'generations construction
    For i = 1 To Me.GENERATIONS.Count
        R.Nodes.Add(Me.GENERATIONS.Item(i).ToXml)
    Next
    Return R
    End Function
    'charger structure projet depuis node cxml
    Friend Sub FromXML(ByRef node As CX_node)
        ' A file without a Name value falls back to the Nomprojet field; when both are present,
        ' the non-empty Name wins.
        If node.Fieldnode("Name").value = "" Then
            Me.c_name = node.Fieldnode("Nomprojet").value
        Else
            Me.c_name = node.Fieldnode("Name").value
        End If
        ' Val reads the leading number and ignores spaces, and text it cannot read gives 0. A
        ' malformed field therefore becomes department 0, which m_CLIMAT_SEARCH leaves unmatched.
        CLIMAT.Departement = Val(node.Fieldnode("Departement").value)
        CLIMAT.Zone_climatique_interieur = Val(node.Fieldnode("Climat_interieur").value)
        ' Val only recognises the period, so "1234,5" would read as 1234; replacing the comma
        ' first gives 1234.5.
        CLIMAT.Altitude = Val(Replace(node.Fieldnode("Altitude").value, ",", "."))
        CLIMAT.calcul_projet = Val(node.Fieldnode("Calcul_projet").value)
        Me.c_calcul_thE = Val(node.Fieldnode("Calcul_thE").value)
        ' Goes through the property, which stores the value in CLIMAT like the fields above.
        Me.faisabilite = Val(node.Fieldnode("faisabilite").value)

        'batiment 
        Me.BATIMENTS.FromXML(node.Fieldsnodes("BATIMENT"))

        'generation
        Me.GENERATIONS.FromXML(node.Fieldsnodes("GENERATION"))

    End Sub
    '''charge le projet a partir d'un fichier xml fournit en entree
    Public Sub XMLLoad(ByVal XMLFile As String)
        ' Reads the file into a CX_TRaite tree. FromXML runs only when the root read back has
        ' children, so a root without children leaves the project as it was.
        Dim X As New CX_TRaite
        X.read(XMLFile)
        If X.node.Nodes.Count > 0 Then
            Me.FromXML((X.node))
        End If
        X = Nothing
    End Sub

    Public Sub save(ByVal XMLFile As String)
        ' Serialises the current state through ToXml; saveHtml and saveXsl below build the same
        ' tree and pass it to a different writer on CX_TRaite.
        Dim X As New CX_TRaite
        X.node = Me.ToXml
        X.save(XMLFile)
        X = Nothing
    End Sub


    Public Sub saveHtml(ByVal HTMLFile As String)
        Dim X As New CX_TRaite
        X.node = Me.ToXml
        X.Save_Html(HTMLFile)
        X = Nothing
    End Sub

    Public Sub saveXsl(ByVal XSLFile As String)
        Dim X As New CX_TRaite
        X.node = Me.ToXml
        X.Save_Xsl(XSLFile)
        X = Nothing
    End Sub

# Region "RUN"
'lancement du calcul du projet

    Public Function RUN(ByVal XMLFile As String) As String

        '-récupere le dossier d'execution du fichier vellatro
        Dim fi As New System.IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
        ' Folder of the running assembly; it is used only to place the default
        ' Sorties_VELLATRO.xml.
        Dim tmp_folder As String = fi.DirectoryName
        ' A non-empty outpath is kept as given. Otherwise it takes XMLFile. When both are empty it
        ' becomes Sorties_VELLATRO.xml beside the assembly, and that path also becomes XMLFile, the
        ' target of the error report in the Catch block.
        If Me.c_outpath = "" Then
            If XMLFile = "" Then
                Me.c_outpath = tmp_folder & System.IO.Path.DirectorySeparatorChar & "Sorties_VELLATRO.xml"
                XMLFile = Me.c_outpath
            Else
                Me.c_outpath = XMLFile
            End If
        End If
        Try

            ' Both messages are cleared so that the returned text covers this run only. CONTROLE
            ' and later steps append to MsgERR rather than replacing it.
            CST.MsgERR = ""
            OUT.MsgALERTE = ""
            'en faisabilite le calcul est realise en mode projet
            If Me.faisabilite = 1 Then
                ' In feasibility mode the run is computed as a project run, and this change stays
                ' in CLIMAT after RUN returns.
                Me.calcul_projet = 1
            End If
            'detection de la presence d'une prechauffage dans les CTA

            Me.fT_CTA_prechauffage = False

            ' Called before validation; m_INIT_PROJET calls CLIMAT.m_Init a second time after OUT
            ' has been sized.
            CLIMAT.m_Init()
            'controle des données d'entree du projet
            '-verification de la presence d'au moins un batiment
            '-verification de la presence d'au moins une generation
            '-verification de la presence des groupes dans les zones
            '-verification de la presence des emissions dans les groupes
            Me.CONTROLE()
            ' Errors found by CONTROLE do not stop these next calls. The zone lookup,
            ' CLIMAT.m_CHOIX_SITE_ThC, m_INIT_PROJET and the ThC call all still run, and only the
            ' loop's own MsgERR test and the check below hold the computation back.
            Call m_CLIMAT_SEARCH()
            CLIMAT.m_CHOIX_SITE_ThC()
            '1-Init projet et des batiments
            Me.m_INIT_PROJET()
            'Calcul des puissances à fournir
            Me.m_Calcule_BESOIN_CONSOMMATION_mes_batiments()
            ' Raised once the ThC pass has returned, before stage 2.
            Call Progression()

            ' Any error text, whether from CONTROLE, Cancel or a step, skips stage 2, the result
            ' file and the trimming, and the return below then carries that text.
            If CST.MsgERR = "" Then
                '2-calcul thermique
                If CLIMAT.FLAG_ENV_ThE Then
                    ' Annual compilation happens only when CLIMAT.FLAG_ENV_ThE is set; the OUT
                    ' calculations below run either way.
                    Me.m_COMPILATION_ANNUELLE_PROJET()
                End If
                'mise a jour de la TIC et CE1 - CE2 des zone
                OUT.Calcul_C_Cep()
                'calcul consomamtion primaire partielle
                OUT.Calcul_Cep_p(Me.calcul_projet)
                'calcul consomamtion primaire max
                OUT.Calcul_Cep_max(Me.calcul_projet)
                'calcul du Tic
                If CLIMAT.Departement < 900 Then
                    ' Departments 971 to 974 lie above this limit, so they get no ThE pass even
                    ' with calcul_ThE set to 1.
                    If Me.c_calcul_thE = 1 Then
                        Me.m_Calcule_Tic_de_mes_batiments_ThE()
                        Call Progression()
                    End If
                End If
                '3'creer sortie
                OUT.m_affiche_alerte()
                ' The result file is written before the trimming below. The trimming therefore
                ' does not touch this run's output, but it leaves fewer PAROIS and EMISSIONS in
                ' the model for anything done with it afterwards.
                Me.m_Sortie_Xml()

                'suppression des données multiple de parois et emission
                Dim jb, z, g_z As Int16
                ' Walks every group of every zone of every building.
                For jb = 1 To Me.c_BATIMENTS.Count
                    For z = 1 To Me.c_BATIMENTS.Item(jb).ZONES.Count
                        For g_z = 1 To Me.c_BATIMENTS.Item(jb).ZONES.Item(z).GROUPES.Count
                            ' Removes the last PAROIS entry until one is left; with four entries
                            ' it removes entries 4, 3 and 2 and keeps entry 1.
                            While Me.c_BATIMENTS.Item(jb).ZONES.Item(z).GROUPES.Item(g_z).PAROIS.Count > 1
                                Me.c_BATIMENTS.Item(jb).ZONES.Item(z).GROUPES.Item(g_z).PAROIS.Remove(Me.c_BATIMENTS.Item(jb).ZONES.Item(z).GROUPES.Item(g_z).PAROIS.Count)
                            End While
                            ' Removes emissions from the end of the collection until its count
                            ' equals the group's fT_Em_Count.
                            While Me.c_BATIMENTS.Item(jb).ZONES.Item(z).GROUPES.Item(g_z).EMISSIONS.Count <> Me.c_BATIMENTS.Item(jb).ZONES.Item(z).GROUPES.Item(g_z).fT_Em_Count
                                Me.c_BATIMENTS.Item(jb).ZONES.Item(z).GROUPES.Item(g_z).EMISSIONS.Remove(Me.c_BATIMENTS.Item(jb).ZONES.Item(z).GROUPES.Item(g_z).EMISSIONS.Count)
                            End While
                        Next
                    Next
                Next
            End If
            ' Raised whatever the outcome, so a listener also receives a final value after an
            ' error.
            Call Progression()
            FileClose(Me.projet_nfbis)
            ' Error text takes precedence over alerts. With neither, RUN returns an empty string,
            ' which is how a caller recognises a clean run.
            If CST.MsgERR = "" Then
                If OUT.MsgALERTE = "" Then
                    RUN = ""
                Else
                    RUN = OUT.MsgALERTE
                End If
            Else
                RUN = CST.MsgERR
            End If

        Catch ex As Exception

            ' A message that is already set, such as "stoppe" or CONTROLE text, is kept instead of
            ' the exception text.
            If CST.MsgERR = "" Then
                CST.MsgERR = ex.ToString
            End If

            RUN = (CST.MsgERR)
            ' The close is attempted and any failure ignored, so the error report below is still
            ' written.
            Try
                FileClose(Me.projet_nfbis)
            Catch
            End Try
            'resortie du message d'erreur
            Dim R As New CX_node
            R.name = "VELLATRO"
            R.value = ""

            Dim A1 As New CX_ATTRIBUT
            A1.name = "Nom"
            A1.value = Me.c_name
            R.Attributs.Add(A1)
            R.Nodes.Add(New CX_node)

            ' Holds the error text, a space, then the alert text.
            R.Nodes.Item(R.Nodes.Count).SetValues("Rapport", (CST.MsgERR & " " & OUT.MsgALERTE))

            Dim X As New CX_TRaite
            X.node = R
            ' Written to XMLFile, which equals c_outpath only when RUN filled c_outpath from it.
            ' An exception thrown by this save is not caught and leaves RUN.
            X.save(XMLFile)
            X = Nothing
            R = Nothing
        End Try

    End Function
# End Region

# Region "Cal_TIC"
    ''' <summary>
    ''' Second pass over the climate records in ThE mode. For each record it resets the step, runs
    ''' each building's needs and then its Tic, and then runs the generations.
    ''' </summary>
    Public Sub m_Calcule_Tic_de_mes_batiments_ThE()
        Dim jb As Int16
        Dim numb As Int16

        'initialisation de toute les sorties des batiments et generations
        CLIMAT.Err_Renamed = " "
        ' Err_Renamed still holds "0020 EOF" from the ThC pass, so it is reset above before this
        ' read. This first record is read before the initial conditions are set and is not itself
        ' run through the loop body.
        CLIMAT.m_ENV_ThE()
        Me.m_condition_initiale_ThE()
        ' Each pass reads the next record first, and the record that reports the end marker is not
        ' computed.
        While CLIMAT.Err_Renamed <> "0020 EOF"
            CLIMAT.m_ENV_ThE()
            If CLIMAT.Err_Renamed <> "0020 EOF" Then

                Me.m_INIT_Pas_En_Cours()
                ' Every ThE step has its heating season flag forced to 0 and its cooling season
                ' flag to 1 before the buildings run.
                CLIMAT.Flag_Saison_chauffe = 0
                CLIMAT.Flag_Saison_refroidissement = 1
                For jb = 1 To c_BATIMENTS.Count
                    ' Within each building the needs come before the Tic, and all buildings run
                    ' before any generation.
                    Me.c_BATIMENTS.Item(jb).m_Calcule_Besoin_Consommation_Du_batiment()
                    Me.c_BATIMENTS.Item(jb).m_Calcule_Tic_du_batiment_ThE()
                Next
                For numb = 1 To c_GENERATIONS.Count
                    With c_GENERATIONS.Item(numb)
                        .m_Energie_a_fournir()
                        .m_charge_perte_consommation_de_la_generation()
                    End With
                Next
            End If
        End While
        ' File number 20 is closed once the end marker has been reached, as at the end of the ThC
        ' pass.
        FileClose(20)
    End Sub

    ''' <summary>
    ''' Sets each building's ThE starting state, then recomputes the zones' RC resistances through
    ''' m_Init_commun, the same step that ends m_INIT_PROJET.
    ''' </summary>
    Private Sub m_condition_initiale_ThE()
        Dim jb As Int16
        For jb = 1 To Me.c_BATIMENTS.Count
            Me.c_BATIMENTS.Item(jb).m_THE_Condition_initiale()
        Next
        Me.m_Init_commun()
    End Sub
# End Region

    'calcul les envois ThC par pas de temps
    Public Sub m_Calcule_BESOIN_CONSOMMATION_mes_batiments()
        ' Runs the ThC year. Each iteration reads one climate record and computes every building
        ' and then every generation for it. After the loop, file 20 is closed and each building
        ' makes its annual m_Calcul_Annuel_PVS.
        Dim jb As Int16
        Dim numb As Int16
        'boucle jusqu'a la fin d'anné
        While ((CLIMAT.Err_Renamed <> "0020 EOF") And (CST.MsgERR = ""))

            ' The first record was already read at the end of m_INIT_PROJET, so each iteration
            ' starts by reading the next one; the loop also stops as soon as CST.MsgERR is
            ' non-empty.
            CLIMAT.m_ENV_ThC()
            ' Raised once per record, which is where a Progress handler that calls Cancel takes
            ' effect.
            Call Progression()

            ' The record that reports the end marker is not computed.
            If CLIMAT.Err_Renamed <> "0020 EOF" Then

                ' Resets the step flags and the recovered losses before any building calculation.
                Me.m_INIT_Pas_En_Cours()

                'Calcul des puissances à fournir par batiment
                For jb = 1 To c_BATIMENTS.Count
                    ' In each step all buildings run before any generation.
                    Me.c_BATIMENTS.Item(jb).m_Calcule_Besoin_Consommation_Du_batiment()
                Next
                'calcul de l'energie a fournir et final apres generation et sous generation

                For numb = 1 To c_GENERATIONS.Count
                    With c_GENERATIONS.Item(numb)
                        .m_Energie_a_fournir()

                        'Calcul de la consommation et des pertes de la generation
                        .m_charge_perte_consommation_de_la_generation()
                    End With
                Next

                ' The season flags for the next step take the in-progress values; these start each
                ' step at 0 in m_INIT_Pas_En_Cours and may be raised during it.
                CLIMAT.Flag_Saison_chauffe = CLIMAT.Flag_Saison_chauffe_en_cours
                CLIMAT.Flag_Saison_refroidissement = CLIMAT.Flag_Saison_refroidissement_en_cours
            End If
        End While
        ' File 20 is closed whether the loop ended on the marker or on an error.
        FileClose(20)
        For jb = 1 To c_BATIMENTS.Count
            ' Each building's annual m_Calcul_Annuel_PVS runs after the loop, including after a
            ' stop on error.
            Me.c_BATIMENTS.Item(jb).m_Calcul_Annuel_PVS()
        Next

    End Sub

    ''' <summary>
    ''' Prepares one time step. It marks the per-building and per-generation flags in OUT, resets
    ''' the season-in-progress flags, optionally updates CTA season detection, and spreads recovered
    ''' losses over the groups. It then resets each building and, last, each generation.
    ''' </summary>
    Friend Sub m_INIT_Pas_En_Cours()

        Dim jb As Int16
        Dim z As Int16
        Dim numb As Int16
        Dim m As Int16
        Dim m_gr As Int16, m_g As Int16
        Dim tmp_perte_r As Double

        'boucle sur les batiments
        Dim tmp_flg_ch_bat() As Boolean
        Dim tmp_flg_fr() As Boolean
        ' The arrays are read out of OUT, entries 1 to the building count are set to True, and the
        ' arrays are assigned back. The change thus reaches OUT whether or not its property hands
        ' out its own array, and entry 0 is left as it was.
        tmp_flg_ch_bat = OUT.fi_Flag_D_ch_bat
        tmp_flg_fr = OUT.fi_Flag_D_fr
        For jb = 1 To c_BATIMENTS.Count
            tmp_flg_ch_bat(jb) = True
            tmp_flg_fr(jb) = True
        Next
        OUT.fi_Flag_D_ch_bat = tmp_flg_ch_bat
        OUT.fi_Flag_D_fr = tmp_flg_fr

        ' The same local is reused for the generation flags, which are set from 1 to their UBound
        ' rather than to a count.
        tmp_flg_ch_bat = OUT.fi_Flag_D_Generation_ch
        For m = 1 To UBound(tmp_flg_ch_bat)
            tmp_flg_ch_bat(m) = True
        Next
        OUT.fi_Flag_D_Generation_ch = tmp_flg_ch_bat

        ' Both in-progress season flags start each step at 0.
        CLIMAT.Flag_Saison_chauffe_en_cours = 0
        CLIMAT.Flag_Saison_refroidissement_en_cours = 0
        ' CTA season detection runs only when a preheating CTA exists and the previous step was in
        ' heating season; the Else branch repeats the reset above.
        If Me.fT_CTA_prechauffage = True And CLIMAT.Flag_Saison_chauffe = 1 Then
            Me.m_periode_chaud_froid_CTA()
        Else
            CLIMAT.Flag_Saison_chauffe_en_cours = 0
        End If

        ' With tmp_perte_r at 1.0, the products below keep their full value.
        tmp_perte_r = 1.0#

        For jb = 1 To c_BATIMENTS.Count
            For z = 1 To c_BATIMENTS.Item(jb).ZONES.Count
                For m_gr = 1 To c_BATIMENTS.Item(jb).ZONES.Item(z).GROUPES.Count
                    ' The value is reset first and the fan part added after, so nothing carries
                    ' over from the previous step.
                    c_BATIMENTS.Item(jb).ZONES.Item(z).GROUPES.Item(m_gr).fI_FthRecup = 0
                    c_BATIMENTS.Item(jb).ZONES.Item(z).GROUPES.Item(m_gr).fI_FthRecup = c_BATIMENTS.Item(jb).ZONES.Item(z).GROUPES.Item(m_gr).fI_FthRecup + c_BATIMENTS.Item(jb).ZONES.Item(z).GROUPES.Item(m_gr).fI_FthRecup_ventilateur * tmp_perte_r
                    'la perte eregitree par les batiment est la somme des pertes stockees dans les generations (reseau-emetteur)
                    'un repartition au prorata de la perte a la losurface de la zone

                    'Sommation des pertes sur generation
                    For m_g = 1 To Me.c_GENERATIONS.Count

                        ' Each generation's recoverable losses for building jb are summed,
                        ' multiplied by 1000 and shared out by group area. For example, a sum of
                        ' 2.0 with AGr 50 and ft_Abat 200 adds 2.0 × 1000 × 50 / 200 = 500. The
                        ' values read are those the generations computed before this method, since
                        ' in the loop the generations run after it. A zero ft_Abat gives a
                        ' non-finite Double.
                        c_BATIMENTS.Item(jb).ZONES.Item(z).GROUPES.Item(m_gr).fI_FthRecup = c_BATIMENTS.Item(jb).ZONES.Item(z).GROUPES.Item(m_gr).fI_FthRecup + somme_matrice(c_GENERATIONS.Item(m_g).fi_Q_recuperable, jb) * tmp_perte_r * 1000 * c_BATIMENTS.Item(jb).ZONES.Item(z).GROUPES.Item(m_gr).AGr / c_BATIMENTS.Item(jb).ft_Abat
                    Next
                Next
            Next
            ' Each building is reset only after its groups have received their share.
            c_BATIMENTS.Item(jb).m_INIT_Pas_En_Cours()
        Next

        For numb = 1 To c_BATIMENTS.Count
            For z = 1 To c_BATIMENTS.Item(numb).ZONES.Count
                For m_gr = 1 To c_BATIMENTS.Item(numb).ZONES.Item(z).GROUPES.Count
                    ' Reports each group's value divided by 1000 to OUT, so the 500 in the example
                    ' above becomes 0.5.
                    OUT.Add_Perte_Recupere_kw(numb, c_BATIMENTS.Item(numb).ZONES.Item(z).GROUPES.Item(m_gr).fI_FthRecup / 1000)
                Next
            Next
        Next

        For m = 1 To c_GENERATIONS.Count
            ' Generations are reset last, after their fi_Q_recuperable has been read above.
            Me.c_GENERATIONS.Item(m).m_INIT_Pas_En_Cours()
        Next

    End Sub

    ''' <summary>
    ''' Annual compilation after the ThC pass. It computes average flows at zone, group and building
    ''' level, then recovered losses and ratios, then each generation's yearly heating output and
    ''' consumption.
    ''' </summary>
    Public Sub m_COMPILATION_ANNUELLE_PROJET()
        Dim j, z, m, m_gr As Int16

        For j = 1 To Me.c_BATIMENTS.Count
            ' For each zone, the zone average is computed before the averages of its groups.
            For z = 1 To Me.c_BATIMENTS.Item(j).ZONES.Count
                'determination du debit d'occupation
                Me.c_BATIMENTS.Item(j).ZONES.Item(z).m_COMPILATION_Debits_moyens_Annuel_Groupe()
                For m_gr = 1 To Me.c_BATIMENTS.Item(j).ZONES.Item(z).GROUPES.Count
                    Me.c_BATIMENTS.Item(j).ZONES.Item(z).GROUPES.Item(m_gr).m_COMPILATION_Debits_moyens_Annuel_Groupe()
                Next
            Next
        Next
        'determination du debit d'occupation
        For j = 1 To Me.c_BATIMENTS.Count
            ' Building averages follow once every zone and group is done.
            Me.c_BATIMENTS.Item(j).m_COMPILATION_Debits_moyens_Annuel_Groupe()
        Next
        'sorties des pertes recuperees globales
        For m = 1 To Me.GENERATIONS.Count
            Me.GENERATIONS.Item(m).m_Calcul_pertes_recuperees_an()
        Next

        ' Sits between the generations' annual loss pass and their output pass, so the generators
        ' hold their ratios before m_Sortie_EF_CHAUFFAGE_an runs.
        Call m_Ratios_pertes_recuperees_b_an()
        'calcul des rendement pour les chaudieres -- puis -- sons caracteristique
        For m = 1 To Me.GENERATIONS.Count
            Me.GENERATIONS.Item(m).m_Sortie_EF_CHAUFFAGE_an()
            ' Consumption follows the heating output within each generation.
            Me.GENERATIONS.Item(m).m_Calcul_Consommation_an()
        Next

    End Sub
    ''' <summary>
    ''' Works out, for each building, the share of annual heat or cold to supply that recovered
    ''' generation losses do not cover, then hands the same ratio arrays to every generator.
    ''' </summary>
    Private Sub m_Ratios_pertes_recuperees_b_an()
        Dim m As Int16, i As Int16, j As Int16, l As Int16
        'ESTIMATION DE LA PERTE RECUPEREE  ANNUELLE

        'SOMMATION DES BESOINS AU NIVEAU DES BATIMENTS
        ReDim Me.fI_Puiss_a_fournir_ch_B_an(Me.c_BATIMENTS.Count())
        ' ReDim sizes the arrays from 0 to the building count and zeroes them; slot 0 is unused.
        ReDim Me.fI_Puiss_a_fournir_fr_B_an(Me.c_BATIMENTS.Count())

        For j = 1 To Me.c_BATIMENTS.Count
            Me.fI_Puiss_a_fournir_ch_B_an(j) = 0.0#
            Me.fI_Puiss_a_fournir_fr_B_an(j) = 0.0#
        Next

        For m = 1 To Me.c_GENERATIONS.Count
            For i = 1 To Me.c_GENERATIONS.Item(m).GENERATEURS.Count
                For j = 1 To Me.c_BATIMENTS.Count
                    For l = 1 To Me.c_BATIMENTS.Item(j).ZONES.Count
                        ' Sums fI_puis_a_fournir_ch_z_an and fI_puis_a_fournir_fr_z_an over every
                        ' generation, generator and zone of building j.
                        Me.fI_Puiss_a_fournir_ch_B_an(j) = Me.fI_Puiss_a_fournir_ch_B_an(j) + Me.c_GENERATIONS.Item(m).GENERATEURS.Item(i).fI_puis_a_fournir_ch_z_an(j, l)
                        Me.fI_Puiss_a_fournir_fr_B_an(j) = Me.fI_Puiss_a_fournir_fr_B_an(j) + Me.c_GENERATIONS.Item(m).GENERATEURS.Item(i).fI_puis_a_fournir_fr_z_an(j, l)
                    Next
                Next
            Next
        Next
        'END SOMMATION DES BESOINS AU NIVEAU DES BATIMENTS

        'SOMMATION DES PERTES RECUPEREES AU POUR LE GENERATEUR
        ReDim Me.fI_Qg_recuperees_ch_B_an(Me.c_BATIMENTS.Count())
        ReDim Me.fI_Qg_recuperees_fr_B_an(Me.c_BATIMENTS.Count())

        For j = 1 To Me.c_BATIMENTS.Count
            Me.fI_Qg_recuperees_ch_B_an(j) = 0.0#
            Me.fI_Qg_recuperees_fr_B_an(j) = 0.0#
        Next

        For m = 1 To Me.c_GENERATIONS.Count
            For j = 1 To Me.c_BATIMENTS.Count
                ' Adds each generation's recovered losses for building j.
                Me.fI_Qg_recuperees_ch_B_an(j) = Me.fI_Qg_recuperees_ch_B_an(j) + Me.c_GENERATIONS.Item(m).fI_Qg_recuperees_B_ch_an(j)
                Me.fI_Qg_recuperees_fr_B_an(j) = Me.fI_Qg_recuperees_fr_B_an(j) + Me.c_GENERATIONS.Item(m).fI_Qg_recuperees_B_fr_an(j)
            Next
        Next
        'FIN SOMMATION DES PERTES RECUPEREES AU POUR LE GENERATEUR
        'CALCUL DU RATIO
        ReDim Me.fi_R_recuperes_ch_B_an(Me.c_BATIMENTS.Count())
        ReDim Me.fi_R_recuperes_fr_B_an(Me.c_BATIMENTS.Count())

        For j = 1 To Me.c_BATIMENTS.Count
            ' The ratio is (supply − recovered) / supply, so 1000 and 150 give 0.85. A building
            ' with no positive supply gets 0 instead of a division by zero, and recovered losses
            ' above supply give a negative ratio.
            If Me.fI_Puiss_a_fournir_ch_B_an(j) > 0.0# Then
                Me.fi_R_recuperes_ch_B_an(j) = (Me.fI_Puiss_a_fournir_ch_B_an(j) - Me.fI_Qg_recuperees_ch_B_an(j)) / Me.fI_Puiss_a_fournir_ch_B_an(j)
            Else
                Me.fi_R_recuperes_ch_B_an(j) = 0.0#
            End If
            If Me.fI_Puiss_a_fournir_fr_B_an(j) > 0.0# Then
                Me.fi_R_recuperes_fr_B_an(j) = (Me.fI_Puiss_a_fournir_fr_B_an(j) - Me.fI_Qg_recuperees_fr_B_an(j)) / Me.fI_Puiss_a_fournir_fr_B_an(j)
            Else
                Me.fi_R_recuperes_fr_B_an(j) = 0.0#
            End If
        Next
        For m = 1 To Me.c_GENERATIONS.Count
            For l = 1 To Me.c_GENERATIONS.Item(m).GENERATEURS.Count
                'affectation des ratio au generateur
                Me.c_GENERATIONS.Item(m).GENERATEURS.Item(l).fi_R_recuperes_ch_B_an = Me.fi_R_recuperes_ch_B_an
                ' Every generator receives the same two arrays, and
                ' m_Correctif_ratio_recuperation_an then works from them.
                Me.c_GENERATIONS.Item(m).GENERATEURS.Item(l).fi_R_recuperes_fr_B_an = Me.fi_R_recuperes_fr_B_an
                Me.c_GENERATIONS.Item(m).GENERATEURS.Item(l).m_Correctif_ratio_recuperation_an()
            Next
        Next

        'FIN CALCUL DU RATIO
    End Sub
# Region "Constitution du fichier de sortie"

    ''' <summary>
    ''' Writes a tab-separated text summary per building to file number projet_nfbis. It gives C and
    ''' Cep, consumption per post and energy divided by shon, then the generation synthesis figures.
    ''' It opens no file itself.
    ''' </summary>
    Public Sub m_ECRITURE_SYNTHESE_FINALE_bis()
        '---enregistrement des synthèse des sorties cumulées par batiment pour chauffessage, refroidissement,
        'consomation auxilaire et ventilateur, consommation auxilaire generaion, auxilaire et perte pompe distribution
        '
        Dim jb As Int16, posty As Int16, line_txt As String, shon As Double
        ' PrintLine fails unless projet_nfbis names an open file.
        PrintLine(projet_nfbis, "")
        PrintLine(projet_nfbis, "-------------------------------------------------------------------------------------------")
        PrintLine(projet_nfbis, "SYNTHESE - CONSOMMATIONS - POUR CONTROLE - kWh/m²/an")
        PrintLine(projet_nfbis, "-------------------------------------------------------------------------------------------")

        For jb = 1 To Me.c_BATIMENTS.Count
            ' Every figure for this building is divided by shon, and a zero shon gives non-finite
            ' Doubles in the text.
            shon = c_BATIMENTS.Item(jb).shon

            PrintLine(projet_nfbis, "Nom du bâtiment : " & Chr(9) & Trim(Me.c_BATIMENTS.Item(jb).name) & Chr(9))

            PrintLine(projet_nfbis, "C (kWh/m²/an)" & Chr(9) & Format(OUT.c_VELLATRO(jb, OUT.C), "0.000") & Chr(9))
            PrintLine(projet_nfbis, "Cep (kWh e.p./m²/an)" & Chr(9) & Format(OUT.c_VELLATRO(jb, OUT.CEP), "0.000") & Chr(9))

            ' The column order of this header matches the energy indexes passed below, from e_Elec
            ' to e_Autres_NRJ.
            PrintLine(projet_nfbis, "Poste" & Chr(9) & "Electrique" & Chr(9) & "Gaz" & Chr(9) & "Fioul" & Chr(9) & "Solaire" & Chr(9) & "reseau_de_chaleur" & Chr(9) & "bois" & Chr(9) & "Autre_energie" & Chr(9))

            ' The row label is chosen by comparing posty with OUT's post indexes, and an index
            ' that matches none of them gets an empty label.
            For posty = 1 To (OUT.nbposte)

                line_txt = ""
                With OUT
                    If posty = .p_chauffage Then
                        line_txt = "Chauffage"
                    End If
                    If posty = .p_Refroid Then
                        line_txt = "Refroidissement"
                    End If
                    If posty = .p_ECS Then
                        line_txt = "ECS"
                    End If
                    If posty = .p_Ventilateurs Then
                        line_txt = "ventilateurs"
                    End If
                    If posty = .p_auxiliaires Then
                        line_txt = "Auxiliaires"
                    End If
                    If posty = .p_Eclairage Then
                        line_txt = "Eclairage"
                    End If
                    If posty = .p_photovoltaique Then
                        line_txt = "Photovoltaique"
                    End If
                    ' Each row divides the seven energy values of the post by shon and formats
                    ' them to three decimals.
                    PrintLine(projet_nfbis, line_txt & Chr(9) & Format(OUT.Getvalue_c_Sorties(jb, posty, .e_Elec) / shon, "0.000") & Chr(9) & Format(OUT.Getvalue_c_Sorties(jb, posty, .e_gaz) / shon, "0.000") & Chr(9) & Format(OUT.Getvalue_c_Sorties(jb, posty, .e_fioul) / shon, "0.000") & Chr(9) & Format(OUT.Getvalue_c_Sorties(jb, posty, .e_solaire) / shon, "0.000") & Chr(9) & Format(OUT.Getvalue_c_Sorties(jb, posty, .e_reseau_chaleur) / shon, "0.000") & Chr(9) & Format(OUT.Getvalue_c_Sorties(jb, posty, .e_bois) / shon, "0.000") & Chr(9) & Format(OUT.Getvalue_c_Sorties(jb, posty, .e_Autres_NRJ) / shon, "0.000") & Chr(9))
                End With
            Next
            PrintLine(projet_nfbis, "")
            PrintLine(projet_nfbis, "")
            PrintLine(projet_nfbis, "--------------------------------------------------------------------------------------")
            PrintLine(projet_nfbis, "SYNTHESE - GENERATIONS - POUR CONTROLE - kWh/m²/an")
            PrintLine(projet_nfbis, "--------------------------------------------------------------------------------------")
            PrintLine(projet_nfbis, "Requis_chauffage" & Chr(9) & Format(OUT.Getvalue_synt(jb, OUT.synt_requis_ch) / shon, "0.000") & Chr(9))
            PrintLine(projet_nfbis, "Requis_refroidissement" & Chr(9) & Format(OUT.Getvalue_synt(jb, OUT.synt_requis_fr) / shon, "0.000") & Chr(9))
            PrintLine(projet_nfbis, "Requis_ecs" & Chr(9) & Format(OUT.Getvalue_synt(jb, OUT.synt_requis_ecs) / shon, "0.000") & Chr(9))
            PrintLine(projet_nfbis, "Pertes_brutes_Totales(générateurs + distributions + stockages)" & Chr(9) & Format(OUT.Getvalue_synt(jb, OUT.synt_perte_totale_gene) / shon, "0.000") & Chr(9))
            PrintLine(projet_nfbis, "Conso_chauffage" & Chr(9) & Format(OUT.Getvalue_synt(jb, OUT.synt_conso_ch) / shon, "0.000") & Chr(9))
            PrintLine(projet_nfbis, "Conso_refroidissement" & Chr(9) & Format(OUT.Getvalue_synt(jb, OUT.synt_conso_fr) / shon, "0.000") & Chr(9))
            PrintLine(projet_nfbis, "Conso_ecs" & Chr(9) & Format(OUT.Getvalue_synt(jb, OUT.synt_conso_ecs) / shon, "0.000") & Chr(9))
            PrintLine(projet_nfbis, "Conso_auxilliaires_autres(ventilateurs locaux + ventilateurs des CTA)" & Chr(9) & Format(OUT.Getvalue_synt(jb, OUT.synt_conso_aux_autres) / shon, "0.000") & Chr(9))
            PrintLine(projet_nfbis, "Conso_auxilliaires_generation(auxilliaires des générateurs + auxilliaires des CTA (hors ventilateurs))" & Chr(9) & Format(OUT.Getvalue_synt(jb, OUT.synt_conso_aux_generation) / shon, "0.000") & Chr(9))
            ' The distribution auxiliaries line adds the heating and cooling parts into one
            ' figure.
            PrintLine(projet_nfbis, "Conso_auxilliaires_distribution" & Chr(9) & Format((OUT.Getvalue_synt(jb, OUT.synt_conso_aux_dist_ch) + OUT.Getvalue_synt(jb, OUT.synt_conso_aux_dist_fr)) / shon, "0.000") & Chr(9))
            PrintLine(projet_nfbis, "Conso_auxilliaires_distribution_ecs" & Chr(9) & Format(OUT.Getvalue_synt(jb, OUT.synt_conso_aux_dist_ecs) / shon, "0.000") & Chr(9))

        Next jb
    End Sub


# End Region

    ''' <summary>
    ''' Sets CLIMAT.Zone_climatique, Zone_Solaire and Zone_climatique_ete from the department
    ''' number, with one case per number.
    ''' </summary>
    Private Sub m_CLIMAT_SEARCH()

        ' Numbers without a case fall through unchanged, so the three codes keep whatever values
        ' they already held.
        Select Case (CLIMAT.Departement)
            Case 1                         'AIN
                CLIMAT.Zone_climatique = "H1C" 'hiver
                CLIMAT.Zone_Solaire = "PV2"    'solaire
                CLIMAT.Zone_climatique_ete = "EC" 'ete
            Case 2                         'AISNE
                CLIMAT.Zone_climatique = "H1A"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EA"
            Case 3                        'ALLIER
                CLIMAT.Zone_climatique = "H1C"
                CLIMAT.Zone_Solaire = "PV3"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 4                       ' ALPES DE HAUTE PROVENCE
                CLIMAT.Zone_climatique = "H2D"
                CLIMAT.Zone_Solaire = "PV1"
                CLIMAT.Zone_climatique_ete = "ED"
            Case 5                        'HAUTES ALPES
                CLIMAT.Zone_climatique = "H1C"
                CLIMAT.Zone_Solaire = "PV1"
                CLIMAT.Zone_climatique_ete = "ED"
            Case 6                        'ALPES MARITIMES
                CLIMAT.Zone_climatique = "H3"
                CLIMAT.Zone_Solaire = "PV1"
                CLIMAT.Zone_climatique_ete = "ED"
            Case 7                        'ARDECHE
                CLIMAT.Zone_climatique = "H2D"
                CLIMAT.Zone_Solaire = "PV2"
                CLIMAT.Zone_climatique_ete = "ED"
            Case 8                        'ARDENNES
                CLIMAT.Zone_climatique = "H1B"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 9                        'ARIEGE
                CLIMAT.Zone_climatique = "H2C"
                CLIMAT.Zone_Solaire = "PV2"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 10                        'AUBE
                CLIMAT.Zone_climatique = "H1B"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 11                        'AUDE
                CLIMAT.Zone_climatique = "H3"
                CLIMAT.Zone_Solaire = "PV1"
                CLIMAT.Zone_climatique_ete = "ED"
            Case 12                        'AVEYRON 
                CLIMAT.Zone_climatique = "H2C"
                CLIMAT.Zone_Solaire = "PV2"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 13                        'BOUCHES DU RHONE
                CLIMAT.Zone_climatique = "H3"
                CLIMAT.Zone_Solaire = "PV1"
                CLIMAT.Zone_climatique_ete = "ED"
            Case 14                        'CALVADOS
                CLIMAT.Zone_climatique = "H1A"
                CLIMAT.Zone_Solaire = "PV4"
                CLIMAT.Zone_climatique_ete = "EA"
            Case 15                        'CANTAL
                CLIMAT.Zone_climatique = "H1C"
                CLIMAT.Zone_Solaire = "PV3"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 16                        'CHARENTE
                CLIMAT.Zone_climatique = "H2B"
                CLIMAT.Zone_Solaire = "PV3"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 17                         'CHARENTE MARITIME
                CLIMAT.Zone_climatique = "H2B"
                CLIMAT.Zone_Solaire = "PV3"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 18                        'CHER
                CLIMAT.Zone_climatique = "H2B"
                CLIMAT.Zone_Solaire = "PV4"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 19                        'CORREZE
                CLIMAT.Zone_climatique = "H1C"
                CLIMAT.Zone_Solaire = "PV3"
                CLIMAT.Zone_climatique_ete = "EC"
            ' Both 99 and 100 receive the same three codes.
            Case 99                        'CORSE AJACCIO
                CLIMAT.Zone_climatique = "H3"
                CLIMAT.Zone_Solaire = "PV1"
                CLIMAT.Zone_climatique_ete = "ED"
            Case 100                        'CORSE BASTIA
                CLIMAT.Zone_climatique = "H3"
                CLIMAT.Zone_Solaire = "PV1"
                CLIMAT.Zone_climatique_ete = "ED"
            Case 21                        'COTE D OR
                CLIMAT.Zone_climatique = "H1C"
                CLIMAT.Zone_Solaire = "PV4"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 22                        'COTES D ARMOR
                CLIMAT.Zone_climatique = "H2A"
                CLIMAT.Zone_Solaire = "PV4"
                CLIMAT.Zone_climatique_ete = "EA"
            Case 23                       'CREUSE
                CLIMAT.Zone_climatique = "H1C"
                CLIMAT.Zone_Solaire = "PV3"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 24                       'DORDOGNE
                CLIMAT.Zone_climatique = "H2C"
                CLIMAT.Zone_Solaire = "PV3"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 25                       'DOUBS
                CLIMAT.Zone_climatique = "H1C"
                CLIMAT.Zone_Solaire = "PV4"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 26                       'DROME
                CLIMAT.Zone_climatique = "H2D"
                CLIMAT.Zone_Solaire = "PV2"
                CLIMAT.Zone_climatique_ete = "ED"
            Case 27                       'EURE
                CLIMAT.Zone_climatique = "H1A"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EA"
            Case 28                      'EURE ET LOIR
                CLIMAT.Zone_climatique = "H1A"
                CLIMAT.Zone_Solaire = "PV4"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 29                       'FINISTERE
                CLIMAT.Zone_climatique = "H2A"
                CLIMAT.Zone_Solaire = "PV4"
                CLIMAT.Zone_climatique_ete = "EA"
            Case 30                       'GARD
                CLIMAT.Zone_climatique = "H3"
                CLIMAT.Zone_Solaire = "PV1"
                CLIMAT.Zone_climatique_ete = "ED"
            Case 31                       'HAUTE GARONNE
                CLIMAT.Zone_climatique = "H2C"
                CLIMAT.Zone_Solaire = "PV2"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 32                       'GERS
                CLIMAT.Zone_climatique = "H2C"
                CLIMAT.Zone_Solaire = "PV2"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 33                       'GIRONDE
                CLIMAT.Zone_climatique = "H2C"
                CLIMAT.Zone_Solaire = "PV3"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 34                       'HERAULT
                CLIMAT.Zone_climatique = "H3"
                CLIMAT.Zone_Solaire = "PV1"
                CLIMAT.Zone_climatique_ete = "ED"
            Case 35                       'ILLE ET VILAINE
                CLIMAT.Zone_climatique = "H2A"
                CLIMAT.Zone_Solaire = "PV4"
                CLIMAT.Zone_climatique_ete = "EA"
            Case 36                       'INDRE
                CLIMAT.Zone_climatique = "H2B"
                CLIMAT.Zone_Solaire = "PV4"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 37                       'INDRE ET LOIRE 
                CLIMAT.Zone_climatique = "H2B"
                CLIMAT.Zone_Solaire = "PV4"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 38                       'ISERE 
                CLIMAT.Zone_climatique = "H1C"
                CLIMAT.Zone_Solaire = "PV2"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 39                       'JURA 
                CLIMAT.Zone_climatique = "H1C"
                CLIMAT.Zone_Solaire = "PV4"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 40                       'LANDES 
                CLIMAT.Zone_climatique = "H2C"
                CLIMAT.Zone_Solaire = "PV3"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 41                       'LOIR ET CHER 
                CLIMAT.Zone_climatique = "H2B"
                CLIMAT.Zone_Solaire = "PV4"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 42                       'LOIRE  
                CLIMAT.Zone_climatique = "H1C"
                CLIMAT.Zone_Solaire = "PV2"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 43                       'HAUTE LOIRE  
                CLIMAT.Zone_climatique = "H1C"
                CLIMAT.Zone_Solaire = "PV3"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 44                       'LOIRE ATLANTIQUE  
                CLIMAT.Zone_climatique = "H2B"
                CLIMAT.Zone_Solaire = "PV3"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 45                       'LOIRET 
                CLIMAT.Zone_climatique = "H1B"
                CLIMAT.Zone_Solaire = "PV4"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 46                       'LOT 
                CLIMAT.Zone_climatique = "H2C"
                CLIMAT.Zone_Solaire = "PV2"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 47                       'LOT ET GARONNE 
                CLIMAT.Zone_climatique = "H2C"
                CLIMAT.Zone_Solaire = "PV3"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 48                       'LOZERE 
                CLIMAT.Zone_climatique = "H2D"
                CLIMAT.Zone_Solaire = "PV1"
                CLIMAT.Zone_climatique_ete = "ED"
            Case 49                       'MAINE ET LOIRE 
                CLIMAT.Zone_climatique = "H2B"
                CLIMAT.Zone_Solaire = "PV3"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 50                       'MANCHE 
                CLIMAT.Zone_climatique = "H2A"
                CLIMAT.Zone_Solaire = "PV4"
                CLIMAT.Zone_climatique_ete = "EA"
            Case 51                       'MARNE 
                CLIMAT.Zone_climatique = "H1B"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 52                       'HAUTE MARNE 
                CLIMAT.Zone_climatique = "H1B"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 53                       'MAYENNE 
                CLIMAT.Zone_climatique = "H2B"
                CLIMAT.Zone_Solaire = "PV3"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 54                       'MEURTHE&MOSELLE  
                CLIMAT.Zone_climatique = "H1B"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 55                       'MEUSE  
                CLIMAT.Zone_climatique = "H1B"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 56                       'MORBIHAN  
                CLIMAT.Zone_climatique = "H2A"
                CLIMAT.Zone_Solaire = "PV4"
                CLIMAT.Zone_climatique_ete = "EA"
            Case 57                       'MOSELLE
                CLIMAT.Zone_climatique = "H1B"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 58                       'NIEVRE  
                CLIMAT.Zone_climatique = "H1B"
                CLIMAT.Zone_Solaire = "PV4"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 59                       'NORD 
                CLIMAT.Zone_climatique = "H1A"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EA"
            Case 60                       'OISE 
                CLIMAT.Zone_climatique = "H1A"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EA"
            Case 61                       'ORNE 
                CLIMAT.Zone_climatique = "H1A"
                CLIMAT.Zone_Solaire = "PV4"
                CLIMAT.Zone_climatique_ete = "EA"
            Case 62                       'PAS DE CALAIS 
                CLIMAT.Zone_climatique = "H1A"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EA"
            Case 63                       'PUY DE DôME 
                CLIMAT.Zone_climatique = "H1C"
                CLIMAT.Zone_Solaire = "PV3"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 64                       'PYRENEE ATLANTIQUES 
                CLIMAT.Zone_climatique = "H2C"
                CLIMAT.Zone_Solaire = "PV3"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 65                       'HAUTES PYRENNEES  
                CLIMAT.Zone_climatique = "H2C"
                CLIMAT.Zone_Solaire = "PV2"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 66                        'PYRENEE ORIENTALE  
                CLIMAT.Zone_climatique = "H3"
                CLIMAT.Zone_Solaire = "PV1"
                CLIMAT.Zone_climatique_ete = "ED"
            Case 67                        'BAS RHIN   
                CLIMAT.Zone_climatique = "H1B"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 68                        'HAUT RHIN   
                CLIMAT.Zone_climatique = "H1B"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 69                        'RHONE   
                CLIMAT.Zone_climatique = "H1C"
                CLIMAT.Zone_Solaire = "PV2"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 70                        'HAUTE SAONE   
                CLIMAT.Zone_climatique = "H1B"
                CLIMAT.Zone_Solaire = "PV4"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 71                        'SAONE ET LOIRE   
                CLIMAT.Zone_climatique = "H1C"
                CLIMAT.Zone_Solaire = "PV4"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 72                        'SARTHE   
                CLIMAT.Zone_climatique = "H2B"
                CLIMAT.Zone_Solaire = "PV3"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 73                        'SAVOIE   
                CLIMAT.Zone_climatique = "H1C"
                CLIMAT.Zone_Solaire = "PV2"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 74                        'HAUTE SAVOIE   
                CLIMAT.Zone_climatique = "H1C"
                CLIMAT.Zone_Solaire = "PV2"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 75                        'PARIS   
                CLIMAT.Zone_climatique = "H1A"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 76                        'SEINE MARITIME   
                CLIMAT.Zone_climatique = "H1A"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EA"
            Case 77                        'SEINE ET MARNE   
                CLIMAT.Zone_climatique = "H1A"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 78                        'YVELINES    
                CLIMAT.Zone_climatique = "H1A"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 79                        'DEUX SEVRES    
                CLIMAT.Zone_climatique = "H2B"
                CLIMAT.Zone_Solaire = "PV3"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 80                       'SOMME    
                CLIMAT.Zone_climatique = "H1A"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EA"
            Case 81                      'TARN 
                CLIMAT.Zone_climatique = "H2C"
                CLIMAT.Zone_Solaire = "PV2"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 82                      'TARN ET GARONNE 
                CLIMAT.Zone_climatique = "H2C"
                CLIMAT.Zone_Solaire = "PV2"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 83                      'VAR
                CLIMAT.Zone_climatique = "H3"
                CLIMAT.Zone_Solaire = "PV1"
                CLIMAT.Zone_climatique_ete = "ED"
            Case 84                      'VAUCLUSE
                CLIMAT.Zone_climatique = "H2D"
                CLIMAT.Zone_Solaire = "PV1"
                CLIMAT.Zone_climatique_ete = "ED"
            Case 85                      'VENDEE
                CLIMAT.Zone_climatique = "H2B"
                CLIMAT.Zone_Solaire = "PV3"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 86                      'VIENNE
                CLIMAT.Zone_climatique = "H2B"
                CLIMAT.Zone_Solaire = "PV3"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 87                      'HAUTE VIENNE
                CLIMAT.Zone_climatique = "H1C"
                CLIMAT.Zone_Solaire = "PV3"
                CLIMAT.Zone_climatique_ete = "EC"
            Case 88                      'VOSGES
                CLIMAT.Zone_climatique = "H1B"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 89                      'YONNE 
                CLIMAT.Zone_climatique = "H1B"
                CLIMAT.Zone_Solaire = "PV4"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 90                      'BELFORT 
                CLIMAT.Zone_climatique = "H1B"
                CLIMAT.Zone_Solaire = "PV4"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 91                      'ESSONNE  
                CLIMAT.Zone_climatique = "H1A"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 92                      'HAUTS DE SEINE
                CLIMAT.Zone_climatique = "H1A"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 93                      'SEINE SAINT DENIS
                CLIMAT.Zone_climatique = "H1A"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 94                      'VAL DE MARNE
                CLIMAT.Zone_climatique = "H1A"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EB"
            Case 95                      'VAL D'OISE 
                CLIMAT.Zone_climatique = "H1A"
                CLIMAT.Zone_Solaire = "PV5"
                CLIMAT.Zone_climatique_ete = "EB"
            ' The four overseas numbers get their own winter code, with dash placeholders for the
            ' solar and summer codes.
            Case 971                      'GUADELOUPE 
                CLIMAT.Zone_climatique = "GUA"
                CLIMAT.Zone_Solaire = "---"
                CLIMAT.Zone_climatique_ete = "--"
            Case 972                      'MARTINIQUE 
                CLIMAT.Zone_climatique = "MAR"
                CLIMAT.Zone_Solaire = "---"
                CLIMAT.Zone_climatique_ete = "--"
            Case 973                      'GUYANNE 
                CLIMAT.Zone_climatique = "GUY"
                CLIMAT.Zone_Solaire = "---"
                CLIMAT.Zone_climatique_ete = "--"
            Case 974                      'LA REUNION 
                CLIMAT.Zone_climatique = "REU"
                CLIMAT.Zone_Solaire = "---"
                CLIMAT.Zone_climatique_ete = "--"
            ' Numbers 20, 96, 97 and 98 have cases with no action, so they behave like numbers
            ' without a case.
            Case 20
            Case 96
            Case 97
            Case 98

        End Select


    End Sub
    ''' <summary>
    ''' Returns an array sized 0 to the building count, where entry m is building m's zone count;
    ''' buildings with 3 and 1 zones give {0, 3, 1}.
    ''' </summary>
    Private Function m_create_matrice_zone() As Int32()
        Dim m As Int16
        Dim mat(c_BATIMENTS.Count) As Int32
        For m = 1 To c_BATIMENTS.Count
            mat(m) = c_BATIMENTS.Item(m).ZONES.Count
        Next
        Return mat
    End Function

    ''' <summary>
    ''' Largest zone count over all buildings, or 0 when there are none.
    ''' </summary>
    Private Function m_get_nbzone() As Int16
        Dim j As Int16, nbz As Int16
        nbz = 0
        For j = 1 To c_BATIMENTS.Count
            nbz = Max(nbz, c_BATIMENTS.Item(j).ZONES.Count)
        Next
        Return nbz
    End Function

    'initialisation du projet
    Private Sub m_INIT_PROJET()
        ' Builds the run's working state in order. It sizes OUT and the flow arrays, prepares the
        ' generations, numbers and initialises the buildings, initialises the generations, links
        ' the networks, sets the cascades, and then reads the first ThC record.
        Dim j, z, m, jbis As Int16
        ' Re-created zeroed on each run, so m_debit_sortie starts from 0.
        ReDim s_o_debit(c_BATIMENTS.Count, 5, 2)
        ReDim s_i_debit(c_BATIMENTS.Count, 5, 2)
        Dim max_id_generation As Int16, max_id_cta As Int16

        max_id_generation = 0
        max_id_cta = 0

        ' Ids can exceed the number of generations, so OUT is sized from the largest id rather
        ' than the count.
        For m = 1 To c_GENERATIONS.Count
            max_id_generation = Max(c_GENERATIONS.Item(m).id, max_id_generation)
        Next

        ' Largest CTA id across all zones of all buildings, passed to OUT along with the
        ' generation maximum.
        For j = 1 To c_BATIMENTS.Count
            For z = 1 To c_BATIMENTS.Item(j).ZONES.Count
                For m = 1 To c_BATIMENTS.Item(j).ZONES.Item(z).CTAS.Count
                    max_id_cta = Max(c_BATIMENTS.Item(j).ZONES.Item(z).CTAS.Item(m).id, max_id_cta)
                Next
            Next
        Next


        ' OUT is sized before any building or generation writes to it.
        OUT.m_Init(c_BATIMENTS.Count, Me.m_get_nbzone, max_id_generation, max_id_cta)
        OUT.c_Version = Me.c_Version
        'init globale de la climatique
        CLIMAT.m_Init()

        'recuperation du max des zones
        Dim max_zone As Int16
        ' Same value that m_get_nbzone computes.
        max_zone = 0
        For j = 1 To c_BATIMENTS.Count
            max_zone = Max(max_zone, c_BATIMENTS.Item(j).ZONES.Count)
        Next
        For m = 1 To c_GENERATIONS.Count

            ' Each generation receives the building count and this maximum for its vacation tables
            ' before m_Detection_systeme runs.
            c_GENERATIONS.Item(m).m_Init_Duree_vacances(c_BATIMENTS.Count, max_zone)

            'test si cette generation detient de l'electricite et du gaz fioul liquide
            c_GENERATIONS.Item(m).m_Detection_systeme()

            ' For a generation flagged by m_Detection_systeme, each CTA of type 1 or 2 gets
            ' fT_Presence_Gaz_fioul_liquide True if its antifreeze, humidification or preheating
            ' network id matches this generation, and False otherwise. CTAs of other types get
            ' False. The flag is rewritten on each flagged generation's pass.
            If c_GENERATIONS.Item(m).ft_flag_Gaz_liquide_fioul = True Then
                For j = 1 To c_BATIMENTS.Count
                    For z = 1 To c_BATIMENTS.Item(j).ZONES.Count
                        For jbis = 1 To c_BATIMENTS.Item(j).ZONES.Item(z).CTAS.Count
                            With c_BATIMENTS.Item(j).ZONES.Item(z).CTAS.Item(jbis)
                                If .TypeCTA = 1 Or .TypeCTA = 2 Then
                                    If .Id_reseau_Antigel = c_GENERATIONS.Item(m).id Then
                                        .fT_Presence_Gaz_fioul_liquide = True
                                    ElseIf .Id_reseau_Humidification = c_GENERATIONS.Item(m).id Then
                                        .fT_Presence_Gaz_fioul_liquide = True
                                    ElseIf .Id_reseau_Prechauffage = c_GENERATIONS.Item(m).id Then
                                        .fT_Presence_Gaz_fioul_liquide = True
                                    Else
                                        .fT_Presence_Gaz_fioul_liquide = False
                                    End If
                                Else
                                    .fT_Presence_Gaz_fioul_liquide = False
                                End If
                            End With
                        Next
                    Next
                Next
            End If
        Next

        'init des batimennts
        For j = 1 To c_BATIMENTS.Count
            ' The building number is its 1-based position, the same number that
            ' m_RESEAUX_INIT_LIEN stores in the networks.
            c_BATIMENTS.Item(j).ft_Num_BAT = j
            c_BATIMENTS.Item(j).m_INIT_BATIMENT()
        Next

        'init des generations

        For m = 1 To c_GENERATIONS.Count
            ' Each generation receives the building count and the zone-count array from
            ' m_create_matrice_zone.
            c_GENERATIONS.Item(m).m_Init((c_BATIMENTS.Count), Me.m_create_matrice_zone)
        Next

        'mise en place du lien entre les batiments et les generations
        Me.m_RESEAUX_INIT_LIEN()

        'affectation a chaque generateur de sa generation en cascade
        For m = 1 To Me.c_GENERATIONS.Count
            ' Cascade set-up comes after the linking step for every generation.
            Me.c_GENERATIONS.Item(m).m_init_cascade_ch()
        Next

        'init pour detection de la classe
        CLIMAT.Err_Renamed = " "
        ' The end marker is cleared before this first read so that the ThC loop's test does not
        ' stop at once; the loop then starts from the next record.
        CLIMAT.m_ENV_ThC()
        ' Zone RC resistances are computed after buildings, generations and links are all
        ' initialised.
        Me.m_Init_commun()
    End Sub

    ''' <summary>
    ''' Shared by the ThC initialisation and the ThE initial conditions; it recomputes the zone RC
    ''' resistances of each building.
    ''' </summary>
    Private Sub m_Init_commun()
        Dim jb As Int16
        For jb = 1 To Me.c_BATIMENTS.Count
            Me.c_BATIMENTS.Item(jb).m_Calcule_ResistanceRC_de_mes_Zones()
        Next

    End Sub

    'Chaque reseau sur la zone et sur un batiment  est contenu dans une emission 
    'Chauqe reseau ECS globale  sur la zone et sur un batiment sont contenus dans un seul reseau-ECS

    Public Sub m_RESEAUX_INIT_LIEN()
        ' Links every ECS network, emission network and CTA to the generation whose id it names,
        ' storing that generation in the network and recording the zone's area in the generation's
        ' surface tables. It then derives per-generation totals, the occupation category and the
        ' vacation data, and copies the vacation data to each generator.
        Dim g As Int16, z As Int16, j As Int16
        Dim b As Int16, em As Int16

        Dim l As Int16, m As Int16
        Dim i As Int16
        Dim flag_valid_vac_ECS() As Boolean

        ' One flag per generation, set to True once an ECS network with vacation data points at
        ' it.
        ReDim flag_valid_vac_ECS(c_GENERATIONS.Count)
        Dim surf_by_zone_def(,) As Double
        ' Area per generation and use category. The category index comes from CST.Usage_type, and
        ' columns 1 to 3 are the ones compared when choosing the occupation.
        ReDim surf_by_zone_def(c_GENERATIONS.Count, 3)
        Dim surf_ch_zone(), surf_ch_fr(), surf_ch_ecs() As Double, flag_ch_fr_ch_zone2 As Boolean
        Dim surf_ech(,) As Double
        Dim vac_up(,) As Integer
        ' Per-building surfaces shared by all generations: a building's entry holds its shon as
        ' soon as any of its networks links to any generation.
        ReDim surf_ch_zone(c_BATIMENTS.Count)
        ReDim surf_ch_fr(c_BATIMENTS.Count)
        ReDim surf_ch_ecs(c_BATIMENTS.Count)


        For l = 1 To Me.c_GENERATIONS.Count
            flag_valid_vac_ECS(l) = False
        Next

        'determination des zones ECS sur l'ensemble des emissions de la zone concernee par le reseau ecs
        For b = 1 To Me.c_BATIMENTS.Count
            For g = 1 To Me.c_BATIMENTS.Item(b).ZONES.Count
                For z = 1 To Me.c_BATIMENTS.Item(b).ZONES.Item(g).RESEAUX_ECS.Count
                    'Sommation de la surface de la zone ECS sur la zone associe
                    'et au niveau de la generation
                    For l = 1 To c_GENERATIONS.Count
                        ' Inside this loop, g is the zone and z is the ECS network within it.
                        If Me.c_BATIMENTS.Item(b).ZONES.Item(g).RESEAUX_ECS.Item(z).ID_generation_ecs = c_GENERATIONS.Item(l).id Then
                            Me.c_BATIMENTS.Item(b).ZONES.Item(g).RESEAUX_ECS.Item(z).fi_generation_ecs = c_GENERATIONS.Item(l)
                            Me.c_BATIMENTS.Item(b).ZONES.Item(g).RESEAUX_ECS.Item(z).fT_cle_bat = b
                            Me.c_BATIMENTS.Item(b).ZONES.Item(g).RESEAUX_ECS.Item(z).fT_cle_Zone = g
                            ' The array is read into a local, one cell is changed, and the array
                            ' is assigned back, so the change reaches the generation whether or
                            ' not its property hands out its own array; the same pattern recurs
                            ' below.
                            surf_ech = c_GENERATIONS.Item(l).fI_ECS_Surf_z
                            ' The cell is set, not added to. For example, zone Az 200 with
                            ' ratio_ecs 0.5 gives 100, and a second ECS network of the same zone
                            ' on the same generation overwrites it.
                            surf_ech(b, g) = Me.c_BATIMENTS.Item(b).ZONES.Item(g).ft_Az * Me.c_BATIMENTS.Item(b).ZONES.Item(g).RESEAUX_ECS.Item(z).ratio_ecs
                            c_GENERATIONS.Item(l).fI_ECS_Surf_z = surf_ech

                            'somme de la surface chauffée (ECS) par batiment
                            surf_ch_ecs(b) = c_BATIMENTS.Item(b).shon
                            'position de la plage de vacances max par zone
                            vac_up = Me.c_BATIMENTS.Item(b).ZONES.Item(g).RESEAUX_ECS.Item(z).fi_generation_ecs.fT_duree_vacances_usage_z
                            ' The generation's per-zone vacation table takes this network's value
                            ' for cell (b, g).
                            vac_up(b, g) = c_BATIMENTS.Item(b).ZONES.Item(g).RESEAUX_ECS.Item(z).fT_duree_vacances_usage_ecs
                            c_BATIMENTS.Item(b).ZONES.Item(g).RESEAUX_ECS.Item(z).fi_generation_ecs.fT_duree_vacances_usage_z = vac_up
                            ' The generation-level vacation durations keep the smallest value seen
                            ' over its ECS networks.
                            c_BATIMENTS.Item(b).ZONES.Item(g).RESEAUX_ECS.Item(z).fi_generation_ecs.fT_duree_vacances_max_an = Min(c_BATIMENTS.Item(b).ZONES.Item(g).RESEAUX_ECS.Item(z).fi_generation_ecs.fT_duree_vacances_max_an, c_BATIMENTS.Item(b).ZONES.Item(g).RESEAUX_ECS.Item(z).fT_duree_vacances_max_an_ecs)

                            c_BATIMENTS.Item(b).ZONES.Item(g).RESEAUX_ECS.Item(z).fi_generation_ecs.fT_duree_vacances_usage = Min(c_BATIMENTS.Item(b).ZONES.Item(g).RESEAUX_ECS.Item(z).fi_generation_ecs.fT_duree_vacances_usage, c_BATIMENTS.Item(b).ZONES.Item(g).RESEAUX_ECS.Item(z).fT_duree_vacances_usage_ecs)

                            'flag indiquant que cette generation dispose d 'au moins un reseau ecs avec valeur de vacances valident
                            flag_valid_vac_ECS(l) = True
                        End If
                    Next
                Next


                ' Reset once per zone, and again for each CTA below.
                flag_ch_fr_ch_zone2 = False

                For em = 1 To Me.c_BATIMENTS.Item(b).ZONES.Item(g).GROUPES.Count
                    For i = 1 To Me.c_BATIMENTS.Item(b).ZONES.Item(g).GROUPES.Item(em).EMISSIONS.Count
                        ' Emissions without a network are skipped here; CONTROLE reports them as
                        ' error 16.
                        If Not (Me.c_BATIMENTS.Item(b).ZONES.Item(g).GROUPES.Item(em).EMISSIONS.Item(i).RESEAU Is Nothing) Then
                            'association generation a emission

                            'determine la generation de chauffage ou la generation lie au refroidissement
                            For l = 1 To Me.c_GENERATIONS.Count

                                ' Heating link: every matching emission adds to its use-category
                                ' area and to the PCC100 sum, so a zone with two matching
                                ' emissions counts its Az twice in surf_by_zone_def.
                                If Me.c_BATIMENTS.Item(b).ZONES.Item(g).GROUPES.Item(em).EMISSIONS.Item(i).RESEAU.Id_Generation_ch = Me.c_GENERATIONS.Item(l).id Then
                                    'la generation du chauffage possede cette emission
                                    Me.c_BATIMENTS.Item(b).ZONES.Item(g).GROUPES.Item(em).EMISSIONS.Item(i).RESEAU.fi_generation_ch = Me.c_GENERATIONS.Item(l)
                                    Me.c_BATIMENTS.Item(b).ZONES.Item(g).GROUPES.Item(em).EMISSIONS.Item(i).RESEAU.ft_Num_BAT = b
                                    Me.c_BATIMENTS.Item(b).ZONES.Item(g).GROUPES.Item(em).EMISSIONS.Item(i).RESEAU.ft_Num_zone = g
                                    'sommation de la surface de la zone chauffage sur la zone associee
                                    surf_ech = c_GENERATIONS.Item(l).fI_Surface_ch
                                    ' The surface cell is set, not added to, so it holds the zone
                                    ' area once however many emissions match.
                                    surf_ech(b, g) = Me.c_BATIMENTS.Item(b).ZONES.Item(g).ft_Az
                                    c_GENERATIONS.Item(l).fI_Surface_ch = surf_ech
                                    ' The building entry takes the whole shon, not the zone area.
                                    surf_ch_zone(b) = Me.c_BATIMENTS.Item(b).shon
                                    'somme de la surface utile chauffee par usage
                                    surf_by_zone_def(l, CST.Usage_type(2, c_BATIMENTS.Item(b).ZONES.Item(g).usage)) = surf_by_zone_def(l, CST.Usage_type(2, c_BATIMENTS.Item(b).ZONES.Item(g).usage)) + c_BATIMENTS.Item(b).ZONES.Item(g).ft_Az

                                    'sommation du porteur chaud de cette zone au niveau de la generation
                                    surf_ech = c_GENERATIONS.Item(l).fi_PCC100_partiel
                                    ' Unlike the surface, the PCC100 cell accumulates over every
                                    ' matching emission.
                                    surf_ech(b, g) = surf_ech(b, g) + c_BATIMENTS.Item(b).ZONES.Item(g).GROUPES.Item(em).EMISSIONS.Item(i).RESEAU.ft_PCC100_partiel
                                    Me.c_GENERATIONS.Item(l).fi_PCC100_partiel = surf_ech

                                End If

                                ' Cooling links are made only for emissions whose cooling emitter
                                ' type is above 0.
                                If Me.c_BATIMENTS.Item(b).ZONES.Item(g).GROUPES.Item(em).EMISSIONS.Item(i).Type_emetteur_fr > 0 Then
                                    If Me.c_BATIMENTS.Item(b).ZONES.Item(g).GROUPES.Item(em).EMISSIONS.Item(i).RESEAU.Id_Generation_fr = Me.c_GENERATIONS.Item(l).id Then
                                        'la generation possede cette emission
                                        Me.c_BATIMENTS.Item(b).ZONES.Item(g).GROUPES.Item(em).EMISSIONS.Item(i).RESEAU.fi_generation_fr = Me.c_GENERATIONS.Item(l)
                                        Me.c_BATIMENTS.Item(b).ZONES.Item(g).GROUPES.Item(em).EMISSIONS.Item(i).RESEAU.ft_Num_BAT = b
                                        Me.c_BATIMENTS.Item(b).ZONES.Item(g).GROUPES.Item(em).EMISSIONS.Item(i).RESEAU.ft_Num_zone = g
                                        surf_ech = c_GENERATIONS.Item(l).fI_Surface_fr
                                        surf_ech(b, g) = Me.c_BATIMENTS.Item(b).ZONES.Item(g).ft_Az
                                        c_GENERATIONS.Item(l).fI_Surface_fr = surf_ech
                                        ' The cooling building entry also takes the whole shon.
                                        surf_ch_fr(b) = Me.c_BATIMENTS.Item(b).shon
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next

                'determination du flux converti par generation
                For m = 1 To Me.c_BATIMENTS.Item(b).ZONES.Item(g).CTAS.Count
                    ' Cleared at the start of each CTA.
                    flag_ch_fr_ch_zone2 = False
                    For l = 1 To c_GENERATIONS.Count
                        With c_BATIMENTS.Item(b).ZONES.Item(g).CTAS.Item(m)
                            ' A CTA can name up to four networks. Each match stores the generation
                            ' in the CTA and sets the zone area either in the heating table
                            ' (antifreeze, preheating, humidification) or in the cooling table
                            ' (refroidissement).
                            If .Id_reseau_Antigel = c_GENERATIONS.Item(l).id Then
                                'ch_zone recalcule apres le calcul thermique
                                flag_ch_fr_ch_zone2 = True

                                .I_reseau_Antigel = c_GENERATIONS.Item(l)
                                'sommation de la surface de la zone chauffage sur la zone associee
                                surf_ech = c_GENERATIONS.Item(l).fI_Surface_ch
                                surf_ech(b, g) = Me.c_BATIMENTS.Item(b).ZONES.Item(g).ft_Az
                                c_GENERATIONS.Item(l).fI_Surface_ch = surf_ech

                            End If

                            If .Id_reseau_Prechauffage = c_GENERATIONS.Item(l).id Then
                                'ch_zone recalcule apres le calcul thermique
                                flag_ch_fr_ch_zone2 = True

                                .I_reseau_Prechauffage = c_GENERATIONS.Item(l)
                                'sommation de la surface de la zone chauffage sur la zone associee
                                surf_ech = c_GENERATIONS.Item(l).fI_Surface_ch
                                surf_ech(b, g) = Me.c_BATIMENTS.Item(b).ZONES.Item(g).ft_Az
                                c_GENERATIONS.Item(l).fI_Surface_ch = surf_ech


                            End If

                            If .Id_reseau_Refroidissement = c_GENERATIONS.Item(l).id Then
                                'ch_zone recalcule apres le calcul thermique
                                flag_ch_fr_ch_zone2 = True

                                .I_reseau_Refroidissement = c_GENERATIONS.Item(l)
                                'sommation de la surface de la zone frigo sur la zone associee
                                surf_ech = c_GENERATIONS.Item(l).fI_Surface_fr
                                surf_ech(b, g) = Me.c_BATIMENTS.Item(b).ZONES.Item(g).ft_Az
                                c_GENERATIONS.Item(l).fI_Surface_fr = surf_ech

                            End If
                            If .Id_reseau_Humidification = c_GENERATIONS.Item(l).id Then
                                'ch_zone recalcule apres le calcul thermique
                                flag_ch_fr_ch_zone2 = True

                                .I_reseau_Humidification = c_GENERATIONS.Item(l)
                                surf_ech = c_GENERATIONS.Item(l).fI_Surface_ch
                                surf_ech(b, g) = Me.c_BATIMENTS.Item(b).ZONES.Item(g).ft_Az
                                c_GENERATIONS.Item(l).fI_Surface_ch = surf_ech

                            End If
                            ' When the flag is set, this CTA's ft_PCC100_partiel is added to the
                            ' generation's cell for this zone.
                            If flag_ch_fr_ch_zone2 Then
                                'sommation du porteur chaud de cette zone au niveau du reseau 
                                surf_ech = c_GENERATIONS.Item(l).fi_PCC100_partiel
                                surf_ech(b, g) = surf_ech(b, g) + .ft_PCC100_partiel
                                c_GENERATIONS.Item(l).fi_PCC100_partiel = surf_ech
                            End If
                        End With
                    Next
                Next
            Next
        Next

        'affecter la duree de vacance mais continue a chaque emission pour chaque zone 
        'concernee au niveau de la zone 

        For l = 1 To c_GENERATIONS.Count
            ' A generation with no ECS network carrying vacation data has all its vacation values
            ' set to 0, including every building and zone cell.
            If flag_valid_vac_ECS(l) = False Then
                Me.c_GENERATIONS.Item(l).fT_duree_vacances_max_an = 0
                Me.c_GENERATIONS.Item(l).fT_duree_vacances_usage = 0
                vac_up = Me.c_GENERATIONS.Item(l).fT_duree_vacances_usage_z
                For j = 1 To Me.c_BATIMENTS.Count
                    For g = 1 To Me.c_BATIMENTS.Item(j).ZONES.Count
                        vac_up(j, g) = 0
                    Next
                Next
                Me.c_GENERATIONS.Item(l).fT_duree_vacances_usage_z = vac_up
            End If
            ' Every generation receives the same sums. With two buildings of shon 1000 and 500,
            ' both linked for heating, each generation's fT_Shon_ch is 1500.
            Me.c_GENERATIONS.Item(l).fT_Shon_ch = somme_matrice1D(surf_ch_zone)
            Me.c_GENERATIONS.Item(l).fT_Shon_fr = somme_matrice1D(surf_ch_fr)
            Me.c_GENERATIONS.Item(l).fT_Shon_ecs = somme_matrice1D(surf_ch_ecs)
            'determine de l'occupation de la generation
            If surf_by_zone_def(l, 1) > surf_by_zone_def(l, 2) And surf_by_zone_def(l, 1) > surf_by_zone_def(l, 3) Then
                ' The category with the strictly largest area wins. On a tie, equality of
                ' categories 1 and 2 is tested first and gives 2, and the remaining ties give 3.
                ' For example, (100, 100, 50) gives 2, (50, 100, 100) gives 3, and a generation
                ' with no heating links, (0, 0, 0), gives 2.
                Me.c_GENERATIONS.Item(l).fT_occupation = 1
            Else
                If surf_by_zone_def(l, 2) > surf_by_zone_def(l, 1) And surf_by_zone_def(l, 2) > surf_by_zone_def(l, 3) Then
                    Me.c_GENERATIONS.Item(l).fT_occupation = 2
                Else
                    If surf_by_zone_def(l, 3) > surf_by_zone_def(l, 1) And surf_by_zone_def(l, 3) > surf_by_zone_def(l, 2) Then
                        Me.c_GENERATIONS.Item(l).fT_occupation = 3
                    Else
                        If surf_by_zone_def(l, 1) = surf_by_zone_def(l, 2) Then
                            Me.c_GENERATIONS.Item(l).fT_occupation = 2
                        Else
                            If surf_by_zone_def(l, 3) = surf_by_zone_def(l, 2) Then
                                Me.c_GENERATIONS.Item(l).fT_occupation = 3
                            Else
                                If surf_by_zone_def(l, 3) = surf_by_zone_def(l, 1) Then
                                    Me.c_GENERATIONS.Item(l).fT_occupation = 3
                                Else
                                    'tous egaux choix inoccupe
                                    Me.c_GENERATIONS.Item(l).fT_occupation = 3
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            Me.c_GENERATIONS.Item(l).m_init_ch_fr_ecs()

        Next
        'affectation des absences saisies au niveau du systeme déclare dans les reseaux et +- au niveau du generateur

        For l = 1 To Me.c_GENERATIONS.Count
            ' Each generator takes the generation's vacation values, after the zeroing above for
            ' generations without ECS vacation data.
            For g = 1 To Me.c_GENERATIONS.Item(l).GENERATEURS.Count
                With c_GENERATIONS.Item(l).GENERATEURS.Item(g)

                    .fT_duree_vacances_max_an = c_GENERATIONS.Item(l).fT_duree_vacances_max_an
                    .fT_duree_vacances_usage = c_GENERATIONS.Item(l).fT_duree_vacances_usage
                    .fT_duree_vacances_usage_z = c_GENERATIONS.Item(l).fT_duree_vacances_usage_z
                End With
            Next

        Next

    End Sub


    ''' <summary>
    ''' Formats to two decimals in the thread's current culture. m_debit_sortie adds the result back
    ''' into Doubles, so each value is rounded before summing: 1.234 and 2.346 add up as 1.23 + 2.35
    ''' = 3.58.
    ''' </summary>
    Private Function f(ByVal valeur As Double) As String
        Return Format(valeur, "0.00")
    End Function


    ''' <summary>
    ''' Appends a numbered line to CST.MsgERR for each blocking input problem and raises numbered
    ''' alerts through OUT.m_Flag_ALERTE for warnings. It records problems rather than stopping, so
    ''' RUN carries on with a non-empty MsgERR. It is also where fT_CTA_prechauffage gets set.
    ''' </summary>
    Private Sub CONTROLE()

        'test si existance d'au moins un batiment,une generation, groupe ventilation , groupe emission
        Dim j, z, m, c_gr, v, c_cta, c_em As Int16
        ' An empty project gets error 04, and the building loops below then do nothing.
        If Me.c_BATIMENTS.Count = 0 Then
            CST.MsgERR = CST.MsgERR & "04- Erreur - PROJET Votre Projet ne contient pas de bâtiment" & vbCrLf
        End If
        'si aucune zone alors pas de groupe donc pas d'emission associee
        For j = 1 To Me.c_BATIMENTS.Count
            ' Each building without zones appends the same 05 line again.
            If Me.c_BATIMENTS.Item(j).ZONES.Count = 0 Then
                CST.MsgERR = CST.MsgERR & "05- Erreur - BATIMENT Un ou plusieurs bâtiments ne disposent pas de zone" & vbCrLf
            Else
                For z = 1 To Me.c_BATIMENTS.Item(j).ZONES.Count
                    'si pas de groupe alors pas d'emission ni de ventilation
                    'on admet que les CTA soit detecte par l'usage clim.
                    If Me.c_BATIMENTS.Item(j).ZONES.Item(z).CTAS.Count = 0 Then

                        ' In a zone without CTAs, every ventilation whose Type_ventilation is
                        ' neither 4 nor 7 raises alert 7.
                        For c_gr = 1 To Me.c_BATIMENTS.Item(j).ZONES.Item(z).GROUPES.Count
                            For v = 1 To Me.c_BATIMENTS.Item(j).ZONES.Item(z).GROUPES.Item(c_gr).VENTILATIONS.Count
                                If Me.c_BATIMENTS.Item(j).ZONES.Item(z).GROUPES.Item(c_gr).VENTILATIONS.Item(v).Type_ventilation <> 4 And Me.c_BATIMENTS.Item(j).ZONES.Item(z).GROUPES.Item(c_gr).VENTILATIONS.Item(v).Type_ventilation <> 7 Then
                                    OUT.m_Flag_ALERTE((7))
                                End If
                            Next
                        Next

                    Else
                        For c_cta = 1 To Me.c_BATIMENTS.Item(j).ZONES.Item(z).CTAS.Count
                            ' Any CTA with a positive prechauffage_Tcons turns on CTA season
                            ' detection for the whole project.
                            If Me.c_BATIMENTS.Item(j).ZONES.Item(z).CTAS.Item(c_cta).prechauffage_Tcons > 0.0# Then
                                Me.fT_CTA_prechauffage = True
                            End If
                        Next
                    End If
                    ' A zone without groups gets error 06, and the group checks run only when
                    ' groups exist.
                    If Me.c_BATIMENTS.Item(j).ZONES.Item(z).GROUPES.Count = 0 Then
                        CST.MsgERR = CST.MsgERR & "06- Erreur - ZONE Une ou plusieurs zones ne disposent pas de groupe" & vbCrLf
                    Else
                        For c_gr = 1 To Me.c_BATIMENTS.Item(j).ZONES.Item(z).GROUPES.Count
                            ' Error 15 arises only when the zone has exactly one group and that
                            ' group's TypeGroupe is 2.
                            If Me.c_BATIMENTS.Item(j).ZONES.Item(z).GROUPES.Count = 1 And Me.c_BATIMENTS.Item(j).ZONES.Item(z).GROUPES.Item(c_gr).TypeGroupe = 2 Then
                                CST.MsgERR = CST.MsgERR & "15- Erreur - ZONE Votre Projet comporte une zone ayant qu'un groupe d'extraction" & vbCrLf
                            End If
                            'si pas d'emission alors le groupe est vide
                            If Me.c_BATIMENTS.Item(j).ZONES.Item(z).GROUPES.Item(c_gr).EMISSIONS.Count = 0 Then
                                ' A group without emissions raises alert 8 rather than an error.
                                OUT.m_Flag_ALERTE(8)
                            Else
                                For c_em = 1 To Me.c_BATIMENTS.Item(j).ZONES.Item(z).GROUPES.Item(c_gr).EMISSIONS.Count
                                    ' An emission without a network gets error 16; the linking
                                    ' step also passes over it.
                                    If Me.c_BATIMENTS.Item(j).ZONES.Item(z).GROUPES.Item(c_gr).EMISSIONS.Item(c_em).RESEAU Is Nothing Then
                                        CST.MsgERR = CST.MsgERR & "16- Erreur - EMISSION Votre Projet ne contient pas de réseau de distribution au niveau d'une émission" & vbCrLf
                                    Else
                                        If Me.c_BATIMENTS.Item(j).ZONES.Item(z).GROUPES.Item(c_gr).EMISSIONS.Item(c_em).Type_emetteur_ch > 0 Then
                                            ' A heating emitter marked Sans_Pertes_ch = 1 must
                                            ' name a generation, so Id_Generation_ch 0 gives error
                                            ' 28; the cooling test below does the same with the
                                            ' _fr fields.
                                            If Me.c_BATIMENTS.Item(j).ZONES.Item(z).GROUPES.Item(c_gr).EMISSIONS.Item(c_em).RESEAU.Sans_Pertes_ch = 1 Then
                                                If Me.c_BATIMENTS.Item(j).ZONES.Item(z).GROUPES.Item(c_gr).EMISSIONS.Item(c_em).RESEAU.Id_Generation_ch = 0 Then
                                                    CST.MsgERR = CST.MsgERR & "28- Erreur - RESEAU DISTR Un emetteur configuré sans perte de réseau n'est pas dirigé vers une génération pour compter son energie" & vbCrLf
                                                End If
                                            End If
                                        End If
                                        If Me.c_BATIMENTS.Item(j).ZONES.Item(z).GROUPES.Item(c_gr).EMISSIONS.Item(c_em).Type_emetteur_fr > 0 Then
                                            If Me.c_BATIMENTS.Item(j).ZONES.Item(z).GROUPES.Item(c_gr).EMISSIONS.Item(c_em).RESEAU.Sans_Pertes_fr = 1 Then
                                                If Me.c_BATIMENTS.Item(j).ZONES.Item(z).GROUPES.Item(c_gr).EMISSIONS.Item(c_em).RESEAU.Id_Generation_fr = 0 Then
                                                    CST.MsgERR = CST.MsgERR & "28- Erreur -  RESEAU DISTR Un emetteur configuré sans perte de réseau n'est pas dirigé vers une génération pour compter son energie" & vbCrLf
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                            'si pas d'eclairage
                            If Me.c_BATIMENTS.Item(j).ZONES.Item(z).GROUPES.Item(c_gr).ECLAIRAGES.Count = 0 Then
                                ' Missing lighting raises alert 9, and missing ventilation raises
                                ' alert 10.
                                OUT.m_Flag_ALERTE(9)
                            End If
                            'si pas de ventilation
                            If Me.c_BATIMENTS.Item(j).ZONES.Item(z).GROUPES.Item(c_gr).VENTILATIONS.Count = 0 Then
                                OUT.m_Flag_ALERTE(10)
                            End If
                        Next
                    End If
                Next
            End If
        Next
        'si pas de generation alors pas d'ECS, de CH et de Froid donc pas de sortie
        If Me.c_GENERATIONS.Count = 0 Then
            ' No generation at all gives error 17; otherwise each generation is checked for
            ' generators, cascade mode and generator production mode.
            CST.MsgERR = CST.MsgERR & "17- Erreur - GENERATION Votre Projet ne contient pas de systeme de génération" & vbCrLf
        Else
            For m = 1 To Me.c_GENERATIONS.Count
                If Me.c_GENERATIONS.Item(m).GENERATEURS.Count = 0 Then
                    CST.MsgERR = CST.MsgERR & "18- Erreur - GENERATION Votre Projet ne contient pas de systeme de générateur" & vbCrLf
                End If
                ' Type_gestion 2 with exactly one generator gives error 22.
                If Me.c_GENERATIONS.Item(m).GENERATEURS.Count = 1 And Me.c_GENERATIONS.Item(m).Type_gestion = 2 Then
                    CST.MsgERR = CST.MsgERR & "22- Erreur - GENERATION Votre GENERATION est configuree avec des generateurs en cascade isolés hydrauliquement alors qu'elle n'en comporte qu'une" & vbCrLf
                End If

                For j = 1 To Me.c_GENERATIONS.Item(m).GENERATEURS.Count
                    'Test si un générateur thermodynamique(PAC) ne puisse pas etre utilise pour la production ecs
                    If Me.c_GENERATIONS.Item(m).GENERATEURS.Item(j).Type_generateur = 901 And Me.c_GENERATIONS.Item(m).GENERATEURS.Item(j).Mode_production > 3 Then
                        ' Generator types 901, 902 and 903 each give error 29 when their
                        ' Mode_production is above 3.
                        CST.MsgERR = CST.MsgERR & "29- Erreur - GENERATION GENERATEUR thermodynamique est configuree en mode de production ecs " & vbCrLf
                    End If
                    If Me.c_GENERATIONS.Item(m).GENERATEURS.Item(j).Type_generateur = 902 And Me.c_GENERATIONS.Item(m).GENERATEURS.Item(j).Mode_production > 3 Then
                        CST.MsgERR = CST.MsgERR & "29- Erreur - GENERATION GENERATEUR thermodynamique est configuree en mode de production ecs " & vbCrLf
                    End If
                    If Me.c_GENERATIONS.Item(m).GENERATEURS.Item(j).Type_generateur = 903 And Me.c_GENERATIONS.Item(m).GENERATEURS.Item(j).Mode_production > 3 Then
                        CST.MsgERR = CST.MsgERR & "29- Erreur - GENERATION GENERATEUR thermodynamique est configuree en mode de production ecs " & vbCrLf
                    End If
                Next
                'fin test si un générateur thermodynamique ne puisse pas etre utilise pour la production ecs

            Next
        End If
    End Sub


    'determination de la periode de chauffe des des CTA par batiments
    Private Sub m_periode_chaud_froid_CTA()

        ' Tracks a 28-day mean of CLIMAT.Tei and sets Flag_Saison_chauffe_en_cours to 1 when that
        ' mean is 15 or less. It treats IHJ 1 as the first step and IHJ 24 as the last step of a
        ' day, and IJAN as the day number.
        Dim j As Int16


        ' The first step of a day starts a new daily sum.
        If CLIMAT.IHJ = 1 Then
            Me.tmp_jour_15 = 0.0#
        End If

        Me.tmp_jour_15 = Me.tmp_jour_15 + CLIMAT.Tei
        'sommation des temperature de 28 jours consecutifs


        If CLIMAT.IHJ = 24 Then   'fin du traitement de la journée
            ' Days 1 to 28 fill their own slot; day 3, for example, stores into slot 3.
            If CLIMAT.IJAN <= 28 Then   'cas des jour 1 a 28
                j = CLIMAT.IJAN
                Me.fi_CTA_15(j) = Me.tmp_jour_15
                'enregistrement de la somme de temperature du jour
            Else
                'cas des autres jour
                'shif haut
                For j = 1 To 27
                    ' From day 29 on, the slots shift down by one, the oldest day drops out, and
                    ' the new day goes into slot 28.
                    Me.fi_CTA_15(j) = Me.fi_CTA_15(j + 1)
                Next
                Me.fi_CTA_15(28) = Me.tmp_jour_15
            End If

        End If

        ' Static keeps the mean between calls, so the later steps of a day reuse the mean computed
        ' at its first step.
        Static moyenne_processus As Double
        If CLIMAT.IHJ = 1 Then     ' calcul moyenne des sommes de temperature sur un seul passage par jour
            moyenne_processus = 0.0#
            For j = 1 To 28
                ' 672 is 28 × 24, so the result is the mean value per step over the window. For
                ' example, 672 steps all at 12 give daily sums of 288, a total of 8064 and a mean
                ' of 12.
                moyenne_processus = moyenne_processus + Me.fi_CTA_15(j) / 672.0#
            Next
        End If

        ' Before day 28 the flag stays at the 0 set by m_INIT_Pas_En_Cours. From then on a mean of
        ' 15 or less marks heating, so 12 gives 1 and 16 gives 0.
        If CLIMAT.IJAN >= 28 Then    'ok verification saison de chauffe
            If moyenne_processus <= 15.0# Then
                CLIMAT.Flag_Saison_chauffe_en_cours = 1

            Else
                CLIMAT.Flag_Saison_chauffe_en_cours = 0
            End If
        End If

    End Sub
    ''' <summary>
    ''' Builds a Pertes_recuperees node for one building, with the annual value read from month
    ''' index 13 and twelve Mois_ nodes read from indexes 1 to 12.
    ''' </summary>
    Private Function m_sortie_Perte_recupere(ByRef jb As Int16) As CX_node
        '
        'liste les pertes recuperees du batiments
        '
        Dim m As Int16
        Dim R As New CX_node
        Dim R2 As New CX_node
        Dim R3 As CX_node
        Dim R4 As New CX_node
        Dim A As CX_ATTRIBUT

        R.name = "Pertes_recuperees"
        A = New CX_ATTRIBUT
        A.name = "Definition"
        A.value = "Pertes récupérées"
        R.Attributs.Add(A)


        A = New CX_ATTRIBUT
        A.name = "Unite"
        A.value = "kWh"
        R.Attributs.Add(A)

        R2.name = "Annuel"
        R2.value = CStr(OUT.Get_EX_Pertes_Recuperees_Mensuelle(jb, 13))
        R.Nodes.Add(R2)
        '
        R4.name = "Mensuel"
        R.Nodes.Add(R4)
        '
        For m = 1 To 12
            R3 = New CX_node
            R3.name = "Mois_" & m
            R3.value = CStr(OUT.Get_EX_Pertes_Recuperees_Mensuelle(jb, m))
            R4.Nodes.Add(R3)
        Next

        Return R
    End Function


    ''' <summary>
    ''' Builds a Classification node of eleven classes. Indexes 1 to 7 become classe_A1 to
    ''' classe_A7, each with a mean U and a surface; indexes 8 to 11 become classe_L8 to classe_L11,
    ''' each with a mean psi and a length. For example, c = 9 gives classe_L9 in W/m.K and m.
    ''' </summary>
    Private Function m_sortie_UBAT(ByVal jb As Int16) As CX_node
        Dim c As Int16
        Dim R As New CX_node
        Dim R2 As CX_node
        Dim RC As New CX_node
        Dim A As CX_ATTRIBUT
        RC.name = "Classification"

        A = New CX_ATTRIBUT
        A.name = "Definition"
        A.value = "Classification des deperditions moyennes du bâtiment"
        RC.Attributs.Add(A)


        For c = 1 To 11

            R2 = New CX_node
            If c > 7 Then
                R2.name = "classe_L" & c
            Else
                R2.name = "classe_A" & c
            End If
            R = New CX_node
            If c > 7 Then
                R.name = "Psi_moyen"
            Else
                R.name = "U_moyen"
            End If

            A = New CX_ATTRIBUT
            A.name = "Definition"
            If c > 7 Then
                A.value = "Psi moyen classe L" & c & " tel que défini dans l'Article 21"
                ' Class 11 replaces the generic definition text with its own.
                If c = 11 Then
                    A.value = "Psi moyen linéaire autre ,tel que défini dans l'Article 21"
                End If
            Else
                A.value = "U moyen classe A" & c & " tel que défini dans l'Article 21"
            End If
            R.Attributs.Add(A)


            A = New CX_ATTRIBUT
            A.name = "Valeur"
            ' The value and the surface both come from OUT for the same building and class index.
            A.value = Format(OUT.Get_EX_UBAT_AI(jb, c), "0.000")
            R.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            If c > 7 Then
                A.value = "W/m.K"
            Else
                A.value = "W/m².K"
            End If
            R.Attributs.Add(A)

            R2.Nodes.Add(R)


            R = New CX_node
            If c > 7 Then
                R.name = "Longueur"
            Else
                R.name = "Surface"
            End If

            A = New CX_ATTRIBUT
            A.name = "Definition"
            If c > 7 Then
                A.value = "Longueur"
            Else
                A.value = "Surface"
            End If
            R.Attributs.Add(A)

            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(OUT.Get_EX_SURFACE_AI(jb, c), "0.000")
            R.Attributs.Add(A)


            A = New CX_ATTRIBUT
            A.name = "Unite"
            If c > 7 Then
                A.value = "m"
            Else
                A.value = "m²"
            End If
            R.Attributs.Add(A)

            R2.Nodes.Add(R)

            RC.Nodes.Add(R2)
        Next

        Return RC

    End Function
    'sortie du debit d'occupationet d'inoccupation
    Private Function m_debit_sortie(ByVal jb As Int16) As CX_node
        ' Adds the groups' average flows for building jb into s_o_debit and s_i_debit. It returns
        ' a node named "ventilation" whose value is hand-written XML text with Occupation and
        ' Inoccupation blocks.
        Dim game, apgr As Int16
        Dim game_zone As Int16
        Dim result As CX_node
        Dim A As CX_ATTRIBUT
        Dim objet As String

        'debit d'occupationet d'inoccupation par batiment
        result = New CX_node
        result.name = "Debits_moyens_occupation_Entrant"
        A = New CX_ATTRIBUT
        A.name = "Unite"
        A.value = "m3/h"
        result.Attributs.Add(A)


        For game_zone = 1 To c_BATIMENTS.Item(jb).ZONES.Count
            For game = 1 To c_BATIMENTS.Item(jb).ZONES.Item(game_zone).GROUPES.Count

                ' Each addend is rounded to two decimals by f before it is added. The sums build
                ' on what the arrays already hold, which is zero only on the first call for a
                ' building after m_INIT_PROJET.
                s_o_debit(jb, 1, 1) = s_o_debit(jb, 1, 1) + f(c_BATIMENTS.Item(jb).ZONES.Item(game_zone).GROUPES.Item(game).fI_QvdefEnt_moy_occ)
                s_o_debit(jb, 1, 2) = s_o_debit(jb, 1, 2) + f(c_BATIMENTS.Item(jb).ZONES.Item(game_zone).GROUPES.Item(game).fI_QvdefExt_moy_occ)

                s_o_debit(jb, 2, 1) = s_o_debit(jb, 2, 1) + f(c_BATIMENTS.Item(jb).ZONES.Item(game_zone).GROUPES.Item(game).fI_QventEnt_moy_occ)
                s_o_debit(jb, 2, 2) = s_o_debit(jb, 2, 2) + f(c_BATIMENTS.Item(jb).ZONES.Item(game_zone).GROUPES.Item(game).fI_QventExt_moy_occ)

                s_o_debit(jb, 3, 1) = s_o_debit(jb, 3, 1) + f(c_BATIMENTS.Item(jb).ZONES.Item(game_zone).GROUPES.Item(game).fI_QvafenSou_moy_occ)
                s_o_debit(jb, 3, 2) = s_o_debit(jb, 3, 2) + f(c_BATIMENTS.Item(jb).ZONES.Item(game_zone).GROUPES.Item(game).fI_QvafenRep_moy_occ)

                ' Post 5 takes the Cond flows and post 4 the aSou/arep flows; the XML text below
                ' names post 4 Vent_mecanique and post 5 Vent_naturelle.
                s_o_debit(jb, 5, 1) = s_o_debit(jb, 5, 1) + f(c_BATIMENTS.Item(jb).ZONES.Item(game_zone).GROUPES.Item(game).fI_QvCondEnt_moy_occ)
                s_o_debit(jb, 5, 2) = s_o_debit(jb, 5, 2) + f(c_BATIMENTS.Item(jb).ZONES.Item(game_zone).GROUPES.Item(game).fI_QvCondExt_moy_occ)

                s_o_debit(jb, 4, 1) = s_o_debit(jb, 4, 1) + f(c_BATIMENTS.Item(jb).ZONES.Item(game_zone).GROUPES.Item(game).fI_QvaSou_moy_occ)
                s_o_debit(jb, 4, 2) = s_o_debit(jb, 4, 2) + f(c_BATIMENTS.Item(jb).ZONES.Item(game_zone).GROUPES.Item(game).fI_Qvarep_moy_occ)


            Next
        Next

        ' The node returned is this second one. The earlier Debits_moyens_occupation_Entrant node
        ' is dropped, and the attribute object A is reused for this node's Unite attribute.
        result = New CX_node
        result.name = "ventilation"
        A.name = "Unite"
        A.value = "m3/h"
        result.Attributs.Add(A)
        A = New CX_ATTRIBUT
        A.name = "Commentaire"
        A.value = "Debits moyens"
        result.Attributs.Add(A)

        ' Numbers are joined into the text by string conversion in the thread's current culture.
        objet = "<Occupation>" & vbCrLf
        objet = objet & "<Etancheite>" & vbCrLf
        objet = objet & "<Entrant>" & s_o_debit(jb, 1, 1) & "</Entrant>" & vbCrLf
        objet = objet & "<Sortant>" & s_o_debit(jb, 1, 2) & "</Sortant>" & vbCrLf
        objet = objet & "</Etancheite>" & vbCrLf

        objet = objet & "<Entree_air>" & vbCrLf
        objet = objet & "<Entrant>" & s_o_debit(jb, 2, 1) & "</Entrant>" & vbCrLf
        objet = objet & "<Sortant>" & s_o_debit(jb, 2, 2) & "</Sortant>" & vbCrLf
        objet = objet & "</Entree_air>" & vbCrLf

        objet = objet & "<Fenetre>" & vbCrLf
        objet = objet & "<Entrant>" & s_o_debit(jb, 3, 1) & "</Entrant>" & vbCrLf
        objet = objet & "<Sortant>" & s_o_debit(jb, 3, 2) & "</Sortant>" & vbCrLf
        objet = objet & "</Fenetre>" & vbCrLf

        objet = objet & "<Vent_mecanique>" & vbCrLf
        objet = objet & "<Entrant>" & s_o_debit(jb, 4, 1) & "</Entrant>" & vbCrLf
        objet = objet & "<Sortant>" & s_o_debit(jb, 4, 2) & "</Sortant>" & vbCrLf
        objet = objet & "</Vent_mecanique>" & vbCrLf

        objet = objet & "<Vent_naturelle>" & vbCrLf
        objet = objet & "<Entrant>" & s_o_debit(jb, 5, 1) & "</Entrant>" & vbCrLf
        objet = objet & "<Sortant>" & s_o_debit(jb, 5, 2) & "</Sortant>" & vbCrLf
        objet = objet & "</Vent_naturelle>" & vbCrLf
        objet = objet & "</Occupation>" & vbCrLf

        ' Same accumulation for the unoccupied flows.
        For apgr = 1 To c_BATIMENTS.Item(jb).ZONES.Count
            For game = 1 To c_BATIMENTS.Item(jb).ZONES.Item(apgr).GROUPES.Count

                s_i_debit(jb, 1, 1) = s_i_debit(jb, 1, 1) + f(c_BATIMENTS.Item(jb).ZONES.Item(apgr).GROUPES.Item(game).fI_QvdefEnt_moy_inoc)
                s_i_debit(jb, 1, 2) = s_i_debit(jb, 1, 2) + f(c_BATIMENTS.Item(jb).ZONES.Item(apgr).GROUPES.Item(game).fI_QvdefExt_moy_inoc)

                s_i_debit(jb, 2, 1) = s_i_debit(jb, 2, 1) + f(c_BATIMENTS.Item(jb).ZONES.Item(apgr).GROUPES.Item(game).fI_QventEnt_moy_inoc)
                s_i_debit(jb, 2, 2) = s_i_debit(jb, 2, 2) + f(c_BATIMENTS.Item(jb).ZONES.Item(apgr).GROUPES.Item(game).fI_QventExt_moy_inoc)

                s_i_debit(jb, 3, 1) = s_i_debit(jb, 3, 1) + f(c_BATIMENTS.Item(jb).ZONES.Item(apgr).GROUPES.Item(game).fI_QvafenSou_moy_inoc)
                s_i_debit(jb, 3, 2) = s_i_debit(jb, 3, 2) + f(c_BATIMENTS.Item(jb).ZONES.Item(apgr).GROUPES.Item(game).fI_QvafenRep_moy_inoc)

                s_i_debit(jb, 5, 1) = s_i_debit(jb, 5, 1) + f(c_BATIMENTS.Item(jb).ZONES.Item(apgr).GROUPES.Item(game).fI_QvCondEnt_moy_inoc)
                s_i_debit(jb, 5, 2) = s_i_debit(jb, 5, 2) + f(c_BATIMENTS.Item(jb).ZONES.Item(apgr).GROUPES.Item(game).fI_QvCondExt_moy_inoc)

                s_i_debit(jb, 4, 1) = s_i_debit(jb, 4, 1) + f(c_BATIMENTS.Item(jb).ZONES.Item(apgr).GROUPES.Item(game).fI_QvaSou_moy_inoc)
                s_i_debit(jb, 4, 2) = s_i_debit(jb, 4, 2) + f(c_BATIMENTS.Item(jb).ZONES.Item(apgr).GROUPES.Item(game).fI_Qvarep_moy_inoc)
            Next
        Next

        objet = objet & "<Inoccupation>" & vbCrLf
        objet = objet & "<Etancheite>" & vbCrLf
        objet = objet & "<Entrant>" & s_i_debit(jb, 1, 1) & "</Entrant>" & vbCrLf
        objet = objet & "<Sortant>" & s_i_debit(jb, 1, 2) & "</Sortant>" & vbCrLf
        objet = objet & "</Etancheite>" & vbCrLf

        objet = objet & "<Entree_air>" & vbCrLf
        objet = objet & "<Entrant>" & s_i_debit(jb, 2, 1) & "</Entrant>" & vbCrLf
        objet = objet & "<Sortant>" & s_i_debit(jb, 2, 2) & "</Sortant>" & vbCrLf
        objet = objet & "</Entree_air>" & vbCrLf

        objet = objet & "<Fenetre>" & vbCrLf
        objet = objet & "<Entrant>" & s_i_debit(jb, 3, 1) & "</Entrant>" & vbCrLf
        objet = objet & "<Sortant>" & s_i_debit(jb, 3, 2) & "</Sortant>" & vbCrLf
        objet = objet & "</Fenetre>" & vbCrLf

        objet = objet & "<Vent_mecanique>" & vbCrLf
        objet = objet & "<Entrant>" & s_i_debit(jb, 4, 1) & "</Entrant>" & vbCrLf
        objet = objet & "<Sortant>" & s_i_debit(jb, 4, 2) & "</Sortant>" & vbCrLf
        objet = objet & "</Vent_mecanique>" & vbCrLf

        objet = objet & "<Vent_naturelle>" & vbCrLf
        objet = objet & "<Entrant>" & s_i_debit(jb, 5, 1) & "</Entrant>" & vbCrLf
        objet = objet & "<Sortant>" & s_i_debit(jb, 5, 2) & "</Sortant>" & vbCrLf
        objet = objet & "</Vent_naturelle>" & vbCrLf
        objet = objet & "</Inoccupation>" & vbCrLf

        result.value = objet
        Return result

    End Function

    ''' <summary>
    ''' Maps the two CLIMAT flags to a percentage and raises Progress. Both flags set gives 0; the
    ''' ThC flag clear gives the simulated share of 8760; the ThC flag set with the ThE flag clear
    ''' gives 100.
    ''' </summary>
    Public Sub Progression()
        Dim a As Int16
        a = 0
        If CLIMAT.FLAG_ENV_ThC And CLIMAT.FLAG_ENV_ThE Then
            a = 0
        Else
            If Not CLIMAT.FLAG_ENV_ThC Then
                ' T_simul 4380 gives 4380 / 8760 × 100 = 50; assignment to Int16 rounds the
                ' Double.
                a = CLIMAT.T_simul / 8760 * 100

            Else
                If Not CLIMAT.FLAG_ENV_ThE Then
                    a = 100
                End If
            End If
        End If
        RaiseEvent Progress(a)
    End Sub

    'Vider les données
    Public Sub Clear()

        ' Resets the run state of this project, its buildings and generations, and the shared OUT
        ' and CLIMAT, without removing any building or generation.
        Me.tmp_jour_15 = 0.0#
        Me.fT_CTA_prechauffage = False
        Me.projet_nfbis = 0
        Dim i As Int16
        ' Slots 1 to 28 of the window are zeroed; slot 0 is not used.
        For i = 1 To 28
            Me.fi_CTA_15(i) = 0
        Next
        'c_BATIMENTS
        For i = 1 To c_BATIMENTS.Count
            c_BATIMENTS.Item(i).Clear()
        Next
        'c_GENERATIONS
        For i = 1 To c_GENERATIONS.Count
            c_GENERATIONS.Item(i).Clear()
        Next

        'SORTIES
        Me.SORTIES.Clear()
        ' Clears the shared climate object, which affects every instance that reads CLIMAT.
        CLIMAT.Clear()
    End Sub


    ''' <summary>
    ''' Adds one child per energy index, 1 to nbnrj, under poste. Each child is named after its
    ''' energy and holds the primary-energy value for building jb and post iposte as stored, without
    ''' dividing by shon.
    ''' </summary>
    Private Sub m_Add_sortie_poste_nrj_EP(ByRef jb As Int16, ByRef poste As CX_node, ByRef iposte As Int16, ByRef p_def As String)
        'sortie d des energie primaires par le calcul projet
        Dim R As CX_node
        Dim A As CX_ATTRIBUT
        Dim pos As Int16
        Dim line_txt As String
        ' An index that matches none of OUT's energy indexes leaves the element name empty.
        For pos = 1 To OUT.nbnrj

            R = New CX_node
            line_txt = ""
            With OUT
                If pos = .e_Elec Then
                    line_txt = "Electrique"
                End If

                If pos = .e_gaz Then
                    line_txt = "Gaz"
                End If

                If pos = .e_fioul Then
                    line_txt = "Fioul"
                End If

                If pos = .e_solaire Then
                    line_txt = "Solaire"
                End If

                If pos = .e_reseau_chaleur Then
                    line_txt = "reseau_de_chaleur"
                End If

                If pos = .e_bois Then
                    line_txt = "bois"
                End If

                If pos = .e_Autres_NRJ Then
                    line_txt = "Autre_energie"
                End If
            End With

            R.name = line_txt
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = p_def
            R.Attributs.Add(A)

            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(OUT.Getvalue_c_Sorties_EP(jb, iposte, pos), "0.000")
            R.Attributs.Add(A)

            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "kWh e.p./m² de shon/an"
            R.Attributs.Add(A)
            poste.Nodes.Add(R)
        Next
    End Sub


    ''' <summary>
    ''' Builds the same children as the primary-energy variant, but divides the final-energy value
    ''' by the building's shon.
    ''' </summary>
    Private Sub m_Add_sortie_poste_nrj(ByRef jb As Int16, ByRef poste As CX_node, ByRef iposte As Int16, ByRef p_def As String)
        Dim R As CX_node
        Dim A As CX_ATTRIBUT
        Dim pos As Int16
        Dim line_txt As String
        For pos = 1 To OUT.nbnrj

            R = New CX_node
            line_txt = ""
            With OUT
                If pos = .e_Elec Then
                    line_txt = "Electrique"
                End If

                If pos = .e_gaz Then
                    line_txt = "Gaz"
                End If

                If pos = .e_fioul Then
                    line_txt = "Fioul"
                End If

                If pos = .e_solaire Then
                    line_txt = "Solaire"
                End If

                If pos = .e_reseau_chaleur Then
                    line_txt = "reseau_de_chaleur"
                End If

                If pos = .e_bois Then
                    line_txt = "bois"
                End If

                If pos = .e_Autres_NRJ Then
                    line_txt = "Autre_energie"
                End If
            End With

            R.name = line_txt
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = p_def
            R.Attributs.Add(A)

            A = New CX_ATTRIBUT
            A.name = "Valeur"
            ' A zero shon gives a non-finite Double rather than an exception.
            A.value = Format(OUT.Getvalue_c_Sorties(jb, iposte, pos) / Me.c_BATIMENTS.Item(jb).shon, "0.000")
            R.Attributs.Add(A)

            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "kWh/m² de shon/an"
            R.Attributs.Add(A)
            poste.Nodes.Add(R)
        Next
    End Sub

    ''' <summary>
    ''' Lists each zone and group of building jb with its comfort category. Ind_CE1_CE2 = 1 gives
    ''' CE1 with the ThE Tic to two decimals, and any other value gives CE2 with "-".
    ''' </summary>
    Private Function m_Sortie_confort_ete(ByRef jb As Int16) As CX_node
        'affiche confort d'ete
        Dim z, c_gr As Int16
        Dim R As New CX_node
        Dim R2 As CX_node
        Dim R3 As CX_node
        Dim A As CX_ATTRIBUT
        R.name = "Confort_ete"
        For z = 1 To c_BATIMENTS.Item(jb).ZONES.Count
            R2 = New CX_node
            R2.name = "Zone"
            A = New CX_ATTRIBUT
            A.name = "Nom"
            A.value = c_BATIMENTS.Item(jb).ZONES(z).name
            R2.Attributs.Add(A)
            For c_gr = 1 To c_BATIMENTS.Item(jb).ZONES.Item(z).GROUPES.Count

                R3 = New CX_node

                R3.name = "Groupe"
                A = New CX_ATTRIBUT
                A.name = "Nom"
                A.value = c_BATIMENTS.Item(jb).ZONES.Item(z).GROUPES.Item(c_gr).name
                R3.Attributs.Add(A)

                A = New CX_ATTRIBUT
                A.name = "Categorie"
                If c_BATIMENTS.Item(jb).ZONES.Item(z).GROUPES.Item(c_gr).Ind_CE1_CE2 = 1 Then
                    A.value = "CE1"
                    R3.Attributs.Add(A)
                    A = New CX_ATTRIBUT
                    A.name = "Tic"
                    A.value = Format(c_BATIMENTS.Item(jb).ZONES.Item(z).GROUPES.Item(c_gr).fI_Tic_ThE, "0.00")
                    R3.Attributs.Add(A)
                Else
                    A.value = "CE2"
                    R3.Attributs.Add(A)
                    A = New CX_ATTRIBUT
                    A.name = "Tic"
                    A.value = "-"
                    R3.Attributs.Add(A)
                End If

                A = New CX_ATTRIBUT
                A.name = "Unite"
                A.value = "°C"
                R3.Attributs.Add(A)
                R2.Nodes.Add(R3)

            Next
            R.Nodes.Add(R2)
        Next
        Return R
    End Function

    ''' <summary>
    ''' Builds the Deperdition node: the project Ubat when calcul_projet is above 0, otherwise the
    ''' reference Ubat and the base Ubat, followed in both cases by the class table from
    ''' m_sortie_UBAT.
    ''' </summary>
    Private Function m_Sortie_Deperdition(ByRef jb As Int16) As CX_node
        'sortie les deperditions globales et par zone du batiment cible
        Dim R As New CX_node
        Dim R2 As CX_node
        Dim A As CX_ATTRIBUT
        R.name = "Deperdition"

        If CLIMAT.calcul_projet > 0 Then
            R2 = New CX_node
            R2.name = "Ubat"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "Coefficient moyen de déperdition par les parois et les baies du bâtiment"
            R2.Attributs.Add(A)

            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(c_BATIMENTS.Item(jb).fT_Ubat_Projet, "0.000")
            R2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "W/m².K"
            R2.Attributs.Add(A)
            R.Nodes.Add(R2)
        Else
            R2 = New CX_node
            R2.name = "Ubat_ref"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "Coefficient de deperdition spécifique par transmission du bâtiment en référence "
            R2.Attributs.Add(A)

            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(c_BATIMENTS.Item(jb).fT_Ubat_Cep_Ref, "0.000")
            R2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "W/m².K"
            R2.Attributs.Add(A)
            R.Nodes.Add(R2)

            R2 = New CX_node
            R2.name = "Ubat_base"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "Coefficient de deperdition de base spécifique par transmission du bâtiment en référence"
            R2.Attributs.Add(A)

            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(c_BATIMENTS.Item(jb).fT_Ubat_base, "0.000")
            R2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "W/m².K"
            R2.Attributs.Add(A)
            R.Nodes.Add(R2)
        End If

        R.Nodes.Add(m_sortie_UBAT(jb))

        Return R
    End Function

    ''' <summary>
    ''' Reports shon, Ht, Hv and H for building jb per unit of shon, then the same four ratios for
    ''' each zone per unit of Az; jb has no declared type and so arrives as an Object.
    ''' </summary>
    Private Function m_Sortie_H(ByRef jb) As CX_node
        Dim z As Int16
        Dim R As New CX_node
        Dim R2 As CX_node
        Dim A As CX_ATTRIBUT
        R.name = "H"
        A = New CX_ATTRIBUT
        A.name = "Definition"
        A.value = "Coefficient de déperditions énérgétiques du bâtiment ramené au m² de shon"
        R.Attributs.Add(A)

        R2 = New CX_node
        R2.name = "Shon"
        A = New CX_ATTRIBUT
        A.name = "Definition"
        A.value = "Shon du bâtiment"
        R2.Attributs.Add(A)

        A = New CX_ATTRIBUT
        A.name = "Valeur"
        A.value = Format(Me.c_BATIMENTS.Item(jb).shon, "0.000")
        R2.Attributs.Add(A)
        A = New CX_ATTRIBUT
        A.name = "Unite"
        A.value = "m² de Shon"
        R2.Attributs.Add(A)
        R.Nodes.Add(R2)

        R2 = New CX_node
        R2.name = "Ht"
        A = New CX_ATTRIBUT
        A.name = "Definition"
        A.value = "Deperditions de l'enveloppe du bâtiment"
        R2.Attributs.Add(A)

        A = New CX_ATTRIBUT
        A.name = "Valeur"
        ' Ht comes from ft_Ht_C_Cref. Every ratio here divides by shon or Az, and a zero divisor
        ' gives a non-finite Double.
        A.value = Format(c_BATIMENTS.Item(jb).ft_Ht_C_Cref / c_BATIMENTS.Item(jb).shon, "0.000")
        R2.Attributs.Add(A)
        A = New CX_ATTRIBUT
        A.name = "Unite"
        A.value = "w/°k/m² de Shon"
        R2.Attributs.Add(A)
        R.Nodes.Add(R2)

        R2 = New CX_node
        R2.name = "Hv_hors_permea"
        A = New CX_ATTRIBUT
        A.name = "Definition"
        A.value = "Deperditions du à la ventilation hors permeabilité de l'enveloppe du bâtiment"
        R2.Attributs.Add(A)

        A = New CX_ATTRIBUT
        A.name = "Valeur"
        A.value = Format(c_BATIMENTS.Item(jb).fT_Hv_hors_permea / c_BATIMENTS.Item(jb).shon, "0.000")
        R2.Attributs.Add(A)
        A = New CX_ATTRIBUT
        A.name = "Unite"
        A.value = "w/°k/m² de Shon"
        R2.Attributs.Add(A)
        R.Nodes.Add(R2)


        R2 = New CX_node
        R2.name = "Hv_total"
        A = New CX_ATTRIBUT
        A.name = "Definition"
        A.value = "Déperditions totales du à la ventilation et à la perméabilité du bâtiment"
        R2.Attributs.Add(A)

        A = New CX_ATTRIBUT
        A.name = "Valeur"
        A.value = Format(c_BATIMENTS.Item(jb).fT_Hv_total / c_BATIMENTS.Item(jb).shon, "0.000")
        R2.Attributs.Add(A)
        A = New CX_ATTRIBUT
        A.name = "Unite"
        A.value = "w/°k/m² de Shon"
        R2.Attributs.Add(A)
        R.Nodes.Add(R2)

        R2 = New CX_node
        R2.name = "H"
        A = New CX_ATTRIBUT
        A.name = "Definition"
        A.value = "Déperditions totales du bâtiment (HT + Hv_total)"
        R2.Attributs.Add(A)

        A = New CX_ATTRIBUT
        A.name = "Valeur"
        A.value = Format(c_BATIMENTS.Item(jb).ft_H / c_BATIMENTS.Item(jb).shon, "0.000")
        R2.Attributs.Add(A)
        A = New CX_ATTRIBUT
        A.name = "Unite"
        A.value = "w/°k/m² de Shon"
        R2.Attributs.Add(A)
        R.Nodes.Add(R2)

        Dim R3 As CX_node

        For z = 1 To c_BATIMENTS.Item(jb).ZONES.Count
            R3 = New CX_node
            R3.name = "Zone "
            A = New CX_ATTRIBUT
            A.name = "Nom"
            A.value = c_BATIMENTS.Item(jb).ZONES.Item(z).name
            R3.Attributs.Add(A)
            R2 = New CX_node

            R2.name = "S_utile"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "Surface utile de la zone"
            R2.Attributs.Add(A)

            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(c_BATIMENTS.Item(jb).ZONES.Item(z).ft_Az, "0.000")
            R2.Attributs.Add(A)

            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "m² de Su"
            R2.Attributs.Add(A)
            R3.Nodes.Add(R2)

            R2 = New CX_node
            R2.name = "Ht"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "Deperditions de l'enveloppe de la zone"
            R2.Attributs.Add(A)
            With c_BATIMENTS.Item(jb).ZONES.Item(z)
                A = New CX_ATTRIBUT
                A.name = "Valeur"
                ' Zone figures divide by the zone's Az.
                A.value = Format(.ft_Ht_C_Cref / .ft_Az, "0.000")
                R2.Attributs.Add(A)
            End With
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "w/°k/m² de Su"
            R2.Attributs.Add(A)
            R3.Nodes.Add(R2)

            R2 = New CX_node
            R2.name = "Hv_hors_permea"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "Deperditions du à la ventilation hors permeabilité de l'enveloppe de la zone"
            R2.Attributs.Add(A)

            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(c_BATIMENTS.Item(jb).ZONES.Item(z).fT_Hv_hors_permea / c_BATIMENTS.Item(jb).ZONES.Item(z).ft_Az, "0.000")
            R2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "w/°k/m² de Su"
            R2.Attributs.Add(A)
            R3.Nodes.Add(R2)


            R2 = New CX_node
            R2.name = "Hv_total"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "Déperditions totales du à la ventilation et à la perméabilité de la zone"
            R2.Attributs.Add(A)

            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(c_BATIMENTS.Item(jb).ZONES.Item(z).fT_Hv_total / c_BATIMENTS.Item(jb).ZONES.Item(z).ft_Az, "0.000")
            R2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "w/°k/m² de Su"
            R2.Attributs.Add(A)
            R3.Nodes.Add(R2)


            R2 = New CX_node
            R2.name = "H"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "Déperditions totales de la zone (HT + Hv_total)"
            R2.Attributs.Add(A)

            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(c_BATIMENTS.Item(jb).ZONES.Item(z).ft_H / c_BATIMENTS.Item(jb).ZONES.Item(z).ft_Az, "0.000")
            R2.Attributs.Add(A)

            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "w/°k/m² de Su"
            R2.Attributs.Add(A)
            R3.Nodes.Add(R2)
            R.Nodes.Add(R3)

        Next
        Return R
    End Function


    ''' <summary>
    ''' For generation jg, writes one GENERATEUR per generator, with heating, ECS and cooling
    ''' sections chosen by the generation's production flags.
    ''' </summary>
    Private Function m_Sorties_generation(ByRef jg As Int16) As CX_node
        Dim i As Int16
        Dim A As CX_ATTRIBUT
        Dim R, R2, R1 As CX_node
        Dim RR As New CX_node
        RR.name = "GENERATION"
        A = New CX_ATTRIBUT
        A.name = "Nom"
        A.value = c_GENERATIONS.Item(jg).name
        RR.Attributs.Add(A)

        For i = 1 To c_GENERATIONS.Item(jg).GENERATEURS.Count
            R = New CX_node
            R.name = "GENERATEUR"
            A = New CX_ATTRIBUT
            A.name = "Nom"
            A.value = c_GENERATIONS.Item(jg).GENERATEURS.Item(i).name
            R.Attributs.Add(A)

            ' The heating section appears only when the generation's ft_Flag_production_ch is set;
            ' its energy type child sits directly under the generator.
            If c_GENERATIONS.Item(jg).ft_Flag_production_ch Then
                R1 = New CX_node
                R1.name = "Type_energie_ch"
                A = New CX_ATTRIBUT
                A.name = "Definition"
                A.value = "Type d'energie utilisée par le générateur"
                R1.Attributs.Add(A)
                A = New CX_ATTRIBUT
                A.name = "Valeur"
                A.value = OUT.Get_name_energie(c_GENERATIONS.Item(jg).GENERATEURS.Item(i).Energie_ch)
                R1.Attributs.Add(A)
                R.Nodes.Add(R1)
                '
                '
                R2 = New CX_node
                R2.name = "Chauffage"

                R1 = New CX_node
                R1.name = "Energie_requise"
                A = New CX_ATTRIBUT
                A.name = "Definition"
                A.value = "Energie finale à fournir"
                R1.Attributs.Add(A)
                A = New CX_ATTRIBUT
                A.name = "Valeur"
                ' The annual energy to supply, summed over all buildings and zones by
                ' somme_matrice2D, is divided by the generation's fT_Shon_ch from
                ' m_RESEAUX_INIT_LIEN.
                A.value = Format(somme_matrice2D(c_GENERATIONS.Item(jg).GENERATEURS.Item(i).fI_puis_a_fournir_ch_z_an) / Me.c_GENERATIONS.Item(jg).fT_Shon_ch, "0.000")
                R1.Attributs.Add(A)
                A = New CX_ATTRIBUT
                A.name = "Unite"
                A.value = "kWh/m2 de shon"
                R1.Attributs.Add(A)
                R2.Nodes.Add(R1)

                R1 = New CX_node
                R1.name = "Energie_consommee"
                A = New CX_ATTRIBUT
                A.name = "Definition"
                A.value = "Energie finale consommée"
                R1.Attributs.Add(A)
                A = New CX_ATTRIBUT
                A.name = "Valeur"
                A.value = Format(somme_matrice2D(c_GENERATIONS.Item(jg).GENERATEURS.Item(i).fI_consommation_ch_z_an) / Me.c_GENERATIONS.Item(jg).fT_Shon_ch, "0.000")
                R1.Attributs.Add(A)
                A = New CX_ATTRIBUT
                A.name = "Unite"
                A.value = "kWh/m2 de shon"
                R1.Attributs.Add(A)
                R2.Nodes.Add(R1)

                R1 = New CX_node
                R1.name = "Efficacite"
                A = New CX_ATTRIBUT
                A.name = "Definition"
                A.value = "Efficacité (rendement ou COP)"
                R1.Attributs.Add(A)
                A = New CX_ATTRIBUT
                A.name = "Valeur"
                A.value = Format(c_GENERATIONS.Item(jg).GENERATEURS.Item(i).fT_Rconv_CH, "0.000")
                R1.Attributs.Add(A)
                A = New CX_ATTRIBUT
                A.name = "Unite"
                A.value = "-"
                R1.Attributs.Add(A)
                R2.Nodes.Add(R1)

                R.Nodes.Add(R2)
            End If
            ' The ECS section divides by fT_Shon_ecs, which stays 0 when no building linked an ECS
            ' network, and so then gives non-finite values.
            If c_GENERATIONS.Item(jg).fT_ECS_Flag_prod_generation Then
                '
                R2 = New CX_node
                R2.name = "ECS"
                A = New CX_ATTRIBUT
                A.name = "Definition"
                A.value = "Fonctionnement pour l'eau chaude sanitaire"
                R2.Attributs.Add(A)

                R1 = New CX_node
                R1.name = "Energie_requise"
                A = New CX_ATTRIBUT
                A.name = "Definition"
                A.value = "Energie finale à fournir"
                R1.Attributs.Add(A)
                A = New CX_ATTRIBUT
                A.name = "Valeur"
                A.value = Format(somme_matrice2D(c_GENERATIONS.Item(jg).GENERATEURS.Item(i).fI_puis_a_fournir_ecs_z_an) / Me.c_GENERATIONS.Item(jg).fT_Shon_ecs, "0.000")
                R1.Attributs.Add(A)
                A = New CX_ATTRIBUT
                A.name = "Unite"
                A.value = "kWh/m2 de shon"
                R1.Attributs.Add(A)
                R2.Nodes.Add(R1)

                R1 = New CX_node
                R1.name = "Energie_consommee"
                A = New CX_ATTRIBUT
                A.name = "Definition"
                A.value = "Energie finale consommée"
                R1.Attributs.Add(A)
                A = New CX_ATTRIBUT
                A.name = "Valeur"
                A.value = Format(somme_matrice2D(c_GENERATIONS.Item(jg).GENERATEURS.Item(i).fI_consommation_ecs_z_an) / Me.c_GENERATIONS.Item(jg).fT_Shon_ecs, "0.000")
                R1.Attributs.Add(A)
                A = New CX_ATTRIBUT
                A.name = "Unite"
                A.value = "kWh/m2 de shon"
                R1.Attributs.Add(A)
                R2.Nodes.Add(R1)

                R1 = New CX_node
                R1.name = "Efficacite"
                A = New CX_ATTRIBUT
                A.name = "Definition"
                A.value = "Efficacité (rendement ou COP)"
                R1.Attributs.Add(A)
                A = New CX_ATTRIBUT
                A.name = "Valeur"
                A.value = Format(c_GENERATIONS.Item(jg).GENERATEURS.Item(i).fT_Rconv_ECS, "0.000")
                R1.Attributs.Add(A)
                A = New CX_ATTRIBUT
                A.name = "Unite"
                A.value = "-"
                R1.Attributs.Add(A)
                R2.Nodes.Add(R1)


                R.Nodes.Add(R2)

            End If
            ' The cooling section divides by fT_Shon_fr.
            If c_GENERATIONS.Item(jg).ft_Flag_production_fr Then
                '
                R1 = New CX_node
                R1.name = "Type_energie_fr"
                A = New CX_ATTRIBUT
                A.name = "Definition"
                A.value = "Type d'energie utilisée par le générateur pour le refroidissement"
                R1.Attributs.Add(A)
                A = New CX_ATTRIBUT
                A.name = "Valeur"
                A.value = OUT.Get_name_energie(c_GENERATIONS.Item(jg).GENERATEURS.Item(i).Energie_fr)
                R1.Attributs.Add(A)
                R.Nodes.Add(R1)

                R2 = New CX_node
                R2.name = "Refroidissement"
                A = New CX_ATTRIBUT
                A.name = "Definition"
                A.value = "Fonctionnement pour le refroidissement"
                R2.Attributs.Add(A)

                R1 = New CX_node
                R1.name = "Energie_requise"
                A = New CX_ATTRIBUT
                A.name = "Definition"
                A.value = "Energie finale à fournir"
                R1.Attributs.Add(A)
                A = New CX_ATTRIBUT
                A.name = "Valeur"
                A.value = Format(somme_matrice2D(c_GENERATIONS.Item(jg).GENERATEURS.Item(i).fI_puis_a_fournir_fr_z_an) / Me.c_GENERATIONS.Item(jg).fT_Shon_fr, "0.000")
                R1.Attributs.Add(A)
                A = New CX_ATTRIBUT
                A.name = "Unite"
                A.value = "kWh/m2 de shon"
                R1.Attributs.Add(A)
                R2.Nodes.Add(R1)

                R1 = New CX_node
                R1.name = "Energie_consommee"
                A = New CX_ATTRIBUT
                A.name = "Definition"
                A.value = "Energie finale consommée"
                R1.Attributs.Add(A)
                A = New CX_ATTRIBUT
                A.name = "Valeur"
                A.value = Format(somme_matrice2D(c_GENERATIONS.Item(jg).GENERATEURS.Item(i).fI_consommation_fr_z_an) / Me.c_GENERATIONS.Item(jg).fT_Shon_fr, "0.000")
                R1.Attributs.Add(A)
                A = New CX_ATTRIBUT
                A.name = "Unite"
                A.value = "kWh/m2 de shon"
                R1.Attributs.Add(A)
                R2.Nodes.Add(R1)

                R1 = New CX_node
                R1.name = "Efficacite"
                A = New CX_ATTRIBUT
                A.name = "Definition"
                A.value = "Efficacité (EER ou rendement)"
                R1.Attributs.Add(A)
                A = New CX_ATTRIBUT
                A.name = "Valeur"
                A.value = Format(c_GENERATIONS.Item(jg).GENERATEURS.Item(i).fT_Rconv_FR, "0.000")
                R1.Attributs.Add(A)
                A = New CX_ATTRIBUT
                A.name = "Unite"
                A.value = "-"
                R1.Attributs.Add(A)
                R2.Nodes.Add(R1)

                R.Nodes.Add(R2)
            End If
            RR.Nodes.Add(R)
        Next
        Return (RR)
    End Function

    ''' <summary>
    ''' Reports the energy required for the building from zone index 0, then for each zone from zone
    ''' indexes 1 to the count, each divided by shon or by Az.
    ''' </summary>
    Private Function m_Sorties_nrj_requises(ByRef jb As Int16) As CX_node
        'Sortie de l'energie requises par batiment
        Dim i As Int16
        Dim r As New CX_node
        Dim rn As CX_node
        Dim A As CX_ATTRIBUT

        r.name = "Energies_requises"

        rn = New CX_node
        rn.name = "Chauffage"

        A = New CX_ATTRIBUT
        A.name = "Definition"
        A.value = "Energie nécessaire pour le chauffage ramenée au shon du bâtiment"
        rn.Attributs.Add(A)
        A = New CX_ATTRIBUT
        A.name = "Valeur"
        ' Zone index 0 supplies the building-wide figure.
        A.value = Format(OUT.Getvalue_c_EX_Energies_requises_Z(jb, 0, OUT.p_chauffage) / Me.c_BATIMENTS.Item(jb).shon, "0.000")
        rn.Attributs.Add(A)
        A = New CX_ATTRIBUT
        A.name = "Unite"
        A.value = "kW/m²" & " de Shon"
        rn.Attributs.Add(A)
        r.Nodes.Add(rn)

        rn = New CX_node
        rn.name = "Refroidissement"

        A = New CX_ATTRIBUT
        A.name = "Definition"
        A.value = "Energie nécessaire pour le refroidissement ramenée au shon du bâtiment"
        rn.Attributs.Add(A)
        A = New CX_ATTRIBUT
        A.name = "Valeur"
        A.value = Format(OUT.Getvalue_c_EX_Energies_requises_Z(jb, 0, OUT.p_Refroid) / Me.c_BATIMENTS.Item(jb).shon, "0.000")
        rn.Attributs.Add(A)
        A = New CX_ATTRIBUT
        A.name = "Unite"
        A.value = "kW/m²" & " de Shon"
        rn.Attributs.Add(A)
        r.Nodes.Add(rn)

        rn = New CX_node
        rn.name = "ECS"

        A = New CX_ATTRIBUT
        A.name = "Definition"
        A.value = "Energie nécessaire pour l'eau chaude sanitaire ramenée au shon du bâtiment"
        rn.Attributs.Add(A)
        A = New CX_ATTRIBUT
        A.name = "Valeur"
        A.value = Format(OUT.Getvalue_c_EX_Energies_requises_Z(jb, 0, OUT.p_ECS) / Me.c_BATIMENTS.Item(jb).shon, "0.000")
        rn.Attributs.Add(A)
        A = New CX_ATTRIBUT
        A.name = "Unite"
        A.value = "kW/m²" & " de Shon"
        rn.Attributs.Add(A)
        r.Nodes.Add(rn)

        rn = New CX_node
        rn.name = "Eclairage"

        A = New CX_ATTRIBUT
        A.name = "Definition"
        A.value = "Consommation finale de l'eclairage ramenée au shon du bâtiment"
        rn.Attributs.Add(A)
        A = New CX_ATTRIBUT
        A.name = "Valeur"
        ' Lighting reads energy index 0 of the post, the same slot that m_Sortie_Xml uses for post
        ' totals.
        A.value = Format(OUT.Getvalue_c_Sorties(jb, OUT.p_Eclairage, 0) / Me.c_BATIMENTS.Item(jb).shon, "0.000")
        rn.Attributs.Add(A)
        A = New CX_ATTRIBUT
        A.name = "Unite"
        A.value = "kW/m²" & " de Shon"
        rn.Attributs.Add(A)
        r.Nodes.Add(rn)

        Dim reqz As CX_node
        ' Zone i of the collection is matched to zone index i in OUT.
        For i = 1 To Me.c_BATIMENTS.Item(jb).ZONES.Count
            reqz = New CX_node
            reqz.name = "Zone"
            '
            A = New CX_ATTRIBUT
            A.name = "Nom"
            A.value = Me.c_BATIMENTS.Item(jb).ZONES(i).name
            reqz.Attributs.Add(A)


            rn = New CX_node
            rn.name = "Chauffage"

            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "Energie nécessaire pour le chauffage ramenée au surface utile ou habitable de la zone"
            rn.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(OUT.Getvalue_c_EX_Energies_requises_Z(jb, i, OUT.p_chauffage) / Me.c_BATIMENTS.Item(jb).ZONES(i).ft_Az, "0.000")
            rn.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "kW/m²" & " de Su"
            rn.Attributs.Add(A)
            reqz.Nodes.Add(rn)

            rn = New CX_node
            rn.name = "Refroidissement"

            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "Energie nécessaire pour le refroidissement ramenée au surface utile ou habitable de la zone"
            rn.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(OUT.Getvalue_c_EX_Energies_requises_Z(jb, i, OUT.p_Refroid) / Me.c_BATIMENTS.Item(jb).ZONES(i).ft_Az, "0.000")
            rn.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "kW/m²" & " de Su"
            rn.Attributs.Add(A)
            reqz.Nodes.Add(rn)

            rn = New CX_node
            rn.name = "ECS"

            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "Energie nécessaire pour l'eau chaude sanitaire ramenée au surface utile ou habitable de la zone"
            rn.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(OUT.Getvalue_c_EX_Energies_requises_Z(jb, i, OUT.p_ECS) / Me.c_BATIMENTS.Item(jb).ZONES(i).ft_Az, "0.000")
            rn.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "kW/m²" & " de Su"
            rn.Attributs.Add(A)
            reqz.Nodes.Add(rn)

            rn = New CX_node
            rn.name = "Eclairage"

            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "Consommation finale de l'eclairage ramenée au surface utile ou habitable de la zone"
            rn.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(OUT.Getvalue_c_Sorties_zone(jb, i, OUT.p_Eclairage, 0) / Me.c_BATIMENTS.Item(jb).ZONES(i).ft_Az, "0.000")
            rn.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "kW/m²" & " de Su"
            rn.Attributs.Add(A)
            reqz.Nodes.Add(rn)
            r.Nodes.Add(reqz)
        Next
        Return (r)
    End Function
# Region "Sauvegarde données"
    ''' <summary>
    ''' Assembles the result tree and saves it to c_outpath. The root carries version, run type,
    ''' name and zones; each building gets usage, primary energy, final energy, summer comfort,
    ''' renewables, losses, H and required energy; then come one node per generation and the alert
    ''' report.
    ''' </summary>
    Public Sub m_Sortie_Xml()
        '
        'ecriture des sorties
        Dim gene As Int16
        Dim j As Int16
        Dim R As New CX_node
        ' Switches the thread's culture to invariant so that Format writes periods; the setting
        ' stays on the calling thread after RUN returns.
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.InvariantCulture
        R.name = "VELLATRO"
        R.value = ""
        '
        'version du logiciel VELLATRO
        Dim A As CX_ATTRIBUT
        A = New CX_ATTRIBUT
        A.name = "Version"
        A.value = Me.c_Version
        R.Attributs.Add(A)
        '
        'mode de calcul: faisabilite-projet-reference
        A = New CX_ATTRIBUT
        A.name = "Calcul"
        ' Feasibility is tested first, so a feasibility run is labelled Faisabilite even though
        ' calcul_projet is 1 by then.
        If Me.faisabilite = 1 Then
            A.value = "Faisabilite"
        Else
            If CLIMAT.calcul_projet = 1 Then
                A.value = "Projet"
            Else
                A.value = "Reference"
            End If
        End If
        R.Attributs.Add(A)
        '
        'Nom du projet
        A = New CX_ATTRIBUT
        A.name = "Nom"
        A.value = Me.c_name
        R.Attributs.Add(A)


        A = New CX_ATTRIBUT
        A.name = "Zone_hiver "
        A.value = CLIMAT.Zone_climatique
        R.Attributs.Add(A)

        A = New CX_ATTRIBUT
        A.name = "Zone_ete "
        ' Climat_interieur 1 appends " interieure", and anything else appends " littorale".
        If CLIMAT.Zone_climatique_interieur = 1 Then
            A.value = CLIMAT.Zone_climatique_ete & " interieure"
        Else
            A.value = CLIMAT.Zone_climatique_ete & " littorale"
        End If
        R.Attributs.Add(A)

        Dim B_2, B1, B2, B3 As CX_node
        Dim Z1, Z2, Z3 As CX_node

        For j = 1 To Me.c_BATIMENTS.Count
            B1 = New CX_node

            B1.name = "Batiment"

            R.Nodes.Add(B1)

            'nom du batiment
            A = New CX_ATTRIBUT
            A.name = "Nom"
            A.value = Me.c_BATIMENTS.Item(j).name
            B1.Attributs.Add(A)

            'shon du batiment
            A = New CX_ATTRIBUT
            A.name = "SHON"
            A.value = Me.c_BATIMENTS.Item(j).shon
            B1.Attributs.Add(A)


            'unite de la shon
            A = New CX_ATTRIBUT
            A.name = "Unite_shon"
            A.value = "m²"
            B1.Attributs.Add(A)

            Z1 = New CX_node
            Z1.name = "Usage"
            A = New CX_ATTRIBUT
            A.name = "valeur"
            ' A non-zero Get_AUTRES2005_usage marks the building as residential.
            If OUT.Get_AUTRES2005_usage(j) <> 0 Then
                A.value = "Résidentiel"
            Else
                A.value = "Non résidentiel"
            End If
            Z1.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "Usage du bâtiment (régle des 90%)"
            Z1.Attributs.Add(A)
            B1.Nodes.Add(Z1)

            Z2 = New CX_node
            Z2.name = "Energie_primaire"
            B2 = New CX_node
            B2.name = "Cep"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "Consommation conventionnelle d'énergie primaire"
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(OUT.c_VELLATRO(j, OUT.CEP), "0.000")
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "kWh e.p./m² de shon/an"
            B2.Attributs.Add(A)
            Z2.Nodes.Add(B2)

            'Generation du Cep_p pour le niveau global du batiment
            If Me.calcul_projet = 1 And OUT.Get_AUTRES2005_usage(j) Then

                ' Cep_p, and Cep_max below, appear only when calcul_projet is 1 and the building's
                ' Get_AUTRES2005_usage is non-zero.
                B2 = New CX_node
                B2.name = "Cep_p"
                A = New CX_ATTRIBUT
                A.name = "Definition"
                A.value = "Consommation conventionnelle d'énergie primaire partielle du batiment"
                B2.Attributs.Add(A)
                A = New CX_ATTRIBUT
                A.name = "Valeur"
                A.value = Format(OUT.c_VELLATRO(j, OUT.CEP_p), "0.000")
                B2.Attributs.Add(A)
                A = New CX_ATTRIBUT
                A.name = "Unite"
                A.value = "kWh e.p./m² de shon/an"
                B2.Attributs.Add(A)
                Z2.Nodes.Add(B2)

            End If


            If Me.calcul_projet = 1 And OUT.Get_AUTRES2005_usage(j) Then
                B2 = New CX_node
                B2.name = "Cep_max"
                A = New CX_ATTRIBUT
                A.name = "Definition"
                A.value = "Consommation conventionnelle d'énergie primaire maximale du batiment"
                B2.Attributs.Add(A)
                A = New CX_ATTRIBUT
                A.name = "Valeur"
                A.value = Format(OUT.c_VELLATRO(j, OUT.CEP_MAX), "0.000")
                B2.Attributs.Add(A)
                A = New CX_ATTRIBUT
                A.name = "Unite"
                A.value = "kWh e.p./m² de shon/an"
                B2.Attributs.Add(A)
                Z2.Nodes.Add(B2)

            End If

            B2 = New CX_node
            B2.name = "Chauffage"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "poste chauffage"
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            ' Energy index 0 gives the post total, and m_Add_sortie_poste_nrj_EP then adds one
            ' child per energy.
            A.value = Format(OUT.Getvalue_c_Sorties_EP(j, OUT.p_chauffage, 0), "0.000")
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "kWh e.p./m² de shon/an"
            B2.Attributs.Add(A)
            m_Add_sortie_poste_nrj_EP(j, B2, OUT.p_chauffage, "poste chauffage")

            Z2.Nodes.Add(B2)

            B2 = New CX_node
            B2.name = "Refroidissement"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "poste refroidissement"
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(OUT.Getvalue_c_Sorties_EP(j, OUT.p_Refroid, 0), "0.000")
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "kWh e.p./m² de shon/an"
            B2.Attributs.Add(A)
            m_Add_sortie_poste_nrj_EP(j, B2, OUT.p_Refroid, "poste refroidissement")
            Z2.Nodes.Add(B2)

            B2 = New CX_node
            B2.name = "ECS"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "poste ECS"
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(OUT.Getvalue_c_Sorties_EP(j, OUT.p_ECS, 0), "0.000")
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "kWh e.p./m² de shon/an"
            B2.Attributs.Add(A)
            m_Add_sortie_poste_nrj_EP(j, B2, OUT.p_ECS, "poste ECS")

            Z2.Nodes.Add(B2)

            B2 = New CX_node
            ' The photovoltaic, auxiliary, ventilation and lighting posts carry only the total,
            ' without per-energy children.
            B2.name = "Production_locale_electricite"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "poste photovoltaique"
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(OUT.Getvalue_c_Sorties_EP(j, OUT.p_photovoltaique, 0), "0.000")
            B2.Attributs.Add(A)

            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "kWh e.p./m² de shon/an"
            B2.Attributs.Add(A)
            Z2.Nodes.Add(B2)

            B2 = New CX_node
            B2.name = "Aux_generation_distribution"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "poste auxiliaires generations et distributions - electrique"
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(OUT.Getvalue_c_Sorties_EP(j, OUT.p_auxiliaires, 0), "0.000")
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "kWh e.p./m² de shon/an"
            B2.Attributs.Add(A)
            Z2.Nodes.Add(B2)

            B2 = New CX_node
            B2.name = "Aux_ventilation"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "poste auxiliaires de ventilation"
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(OUT.Getvalue_c_Sorties_EP(j, OUT.p_Ventilateurs, 0), "0.000")
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "kWh e.p./m² de shon/an"
            B2.Attributs.Add(A)
            Z2.Nodes.Add(B2)

            B2 = New CX_node
            B2.name = "Eclairage"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "poste eclairage"
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(OUT.Getvalue_c_Sorties_EP(j, OUT.p_Eclairage, 0), "0.000")
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "kWh e.p./m² de shon/an"
            B2.Attributs.Add(A)
            Z2.Nodes.Add(B2)
            '
            'ajout des EP dans sortie Z2 du batiment j
            B1.Nodes.Add(Z2)

            'ajout des sorties d'energie finale du batiment j
            B2 = New CX_node
            B2.name = "Energie_finale"

            B_2 = New CX_node
            B_2.name = "C"
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            ' C is taken as stored, while the post values below are divided by shon.
            A.value = Format(OUT.c_VELLATRO(j, OUT.C), "0.000")
            B_2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "kWh/m²de shon/an"
            B_2.Attributs.Add(A)
            B2.Nodes.Add(B_2)


            B3 = New CX_node
            B3.name = "Chauffage"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "poste chauffage"
            B3.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            ' Final energy per post is divided by the building's shon, unlike the primary-energy
            ' values above.
            A.value = Format(OUT.Getvalue_c_Sorties(j, OUT.p_chauffage, 0) / Me.c_BATIMENTS.Item(j).shon, "0.000")
            B3.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "kWh/m²" & " de shon/an"
            B3.Attributs.Add(A)
            m_Add_sortie_poste_nrj(j, B3, OUT.p_chauffage, "poste chauffage")

            B2.Nodes.Add(B3)

            B3 = New CX_node
            B3.name = "Refroidissement"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "poste refroidissement"
            B3.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(OUT.Getvalue_c_Sorties(j, OUT.p_Refroid, 0) / Me.c_BATIMENTS.Item(j).shon, "0.000")
            B3.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "kWh/m²" & " de shon/an"
            B3.Attributs.Add(A)

            m_Add_sortie_poste_nrj(j, B3, OUT.p_Refroid, "poste refroidissement")

            B2.Nodes.Add(B3)

            B3 = New CX_node
            B3.name = "ECS"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "poste ECS"
            B3.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(OUT.Getvalue_c_Sorties(j, OUT.p_ECS, 0) / Me.c_BATIMENTS.Item(j).shon, "0.000")
            B3.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "kWh/m²" & " de shon/an"
            B3.Attributs.Add(A)
            'sorties energie finale ECS du batiment j
            m_Add_sortie_poste_nrj(j, B3, OUT.p_ECS, "poste ECS")
            B2.Nodes.Add(B3)

            B3 = New CX_node
            B3.name = "Production_locale_electricite"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "poste photovoltaique"
            B3.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(OUT.Getvalue_c_Sorties(j, OUT.p_photovoltaique, 0) / Me.c_BATIMENTS.Item(j).shon, "0.000")
            B3.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "kWh/m²" & " de shon/an"
            B3.Attributs.Add(A)
            B2.Nodes.Add(B3)

            B3 = New CX_node
            B3.name = "Aux_generation_distribution"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "poste auxiliaires generations et distributions - electrique"
            B3.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(OUT.Getvalue_c_Sorties(j, OUT.p_auxiliaires, 0) / Me.c_BATIMENTS.Item(j).shon, "0.000")
            B3.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "kWh/m²" & " de shon/an"
            B3.Attributs.Add(A)
            B2.Nodes.Add(B3)

            B3 = New CX_node
            B3.name = "Aux_ventilation"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "poste auxiliaires de ventilation"
            B3.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(OUT.Getvalue_c_Sorties(j, OUT.p_Ventilateurs, 0) / Me.c_BATIMENTS.Item(j).shon, "0.000")
            B3.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "kWh/m² de shon/an"
            B3.Attributs.Add(A)
            B2.Nodes.Add(B3)

            B3 = New CX_node
            B3.name = "Eclairage"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "poste eclairage"
            B3.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = Format(OUT.Getvalue_c_Sorties(j, OUT.p_Eclairage, 0) / Me.c_BATIMENTS.Item(j).shon, "0.000")
            B3.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "kWh/m² de shon/an"
            B3.Attributs.Add(A)
            B2.Nodes.Add(B3)
            'fermeture du poste un
            B1.Nodes.Add(B2)

            '
            'ecriture des sorties confort ete par batiment
            '
            B1.Nodes.Add(Me.m_Sortie_confort_ete(j))
            '
            'calcul des ENR 1/2 Chauffage/ECS 2/refroidissement 3/aux
            Z3 = New CX_node
            ' Renewable figures: biomass and solar rates formatted to two decimals by f, and local
            ' electricity taken from the photovoltaic post's primary-energy value for e_Elec.
            Z3.name = "ENR"
            '
            'sorties biomasse
            B2 = New CX_node
            B2.name = "Biomasse"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "Taux de l'énergie biomasse"
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = f(OUT.Get_biomasse(j))
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "%"
            B2.Attributs.Add(A)
            Z3.Nodes.Add(B2)

            '
            'sorties solaire thermique ecs
            B2 = New CX_node
            B2.name = "Solaire_thermique_ecs"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "Taux de couverture solaire ecs"
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = f(OUT.Getvalue_synt(j, OUT.Synt_Taux_couverture_solaire_ecs))
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "%"
            B2.Attributs.Add(A)
            Z3.Nodes.Add(B2)

            'sorties solaire thermique chauffage
            B2 = New CX_node
            B2.name = "Solaire_thermique_ch"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "Taux de couverture solaire chauffage"
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = f(OUT.Getvalue_synt(j, OUT.Synt_Taux_couverture_solaire_ch))
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "%"
            B2.Attributs.Add(A)
            Z3.Nodes.Add(B2)

            'sorties solaire thermique chauffage et ecs
            B2 = New CX_node
            B2.name = "Solaire_thermique"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "Taux de couverture solaire chauffage et ecs"
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = f(OUT.Getvalue_synt(j, OUT.Synt_Taux_couverture_solaire_ch_ecs))
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "%"
            B2.Attributs.Add(A)
            Z3.Nodes.Add(B2)
            '
            B2 = New CX_node
            B2.name = "Production_locale_electricite"
            A = New CX_ATTRIBUT
            A.name = "Definition"
            A.value = "Photovoltaique"
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Valeur"
            A.value = f(OUT.Getvalue_c_Sorties_EP(j, OUT.p_photovoltaique, OUT.e_Elec))
            B2.Attributs.Add(A)
            A = New CX_ATTRIBUT
            A.name = "Unite"
            A.value = "kWh/m² e.p de shon/an"
            B2.Attributs.Add(A)
            Z3.Nodes.Add(B2)
            B1.Nodes.Add(Z3)

            'ecriture des deperditions du batiment et donc du ratio de classe energ

            B1.Nodes.Add(Me.m_Sortie_Deperdition(j))
            '###########################
            'sortie H
            '###########################
            B1.Nodes.Add(m_Sortie_H(j))

            '#########################
            'ecriture besoin max de chauffage, froid, ecs les classes A
            '##############################
            B1.Nodes.Add(m_Sorties_nrj_requises(j))
        Next
        '#########################
        'ecriture des sorties generation
        '##############################
        For gene = 1 To Me.c_GENERATIONS.Count
            ' Generations follow all the buildings under the root.
            R.Nodes.Add(Me.m_Sorties_generation(gene))
        Next


        Dim R2 As New CX_node

        ' The Rapport node carries the alert text only; RUN calls this method only while MsgERR is
        ' empty.
        R2.name = "Rapport"
        R2.value = OUT.MsgALERTE
        R.Nodes.Add(R2)

        Dim X As New CX_TRaite
        X.node = R
        ' Saved to c_outpath, which RUN fills when it is empty; calling this method directly
        ' before any RUN, with c_outpath unset, passes an empty path.
        X.save(Me.c_outpath)
        X = Nothing

        R = Nothing

    End Sub
# End Region


    ''' <summary>
    ''' Each call adds another handler to Progress and replaces the stored Action, so after two
    ''' calls every Progress value reaches the current Action twice.
    ''' </summary>
    Public Sub Register_ProgressEventAction(ByVal prog_action As Action(Of Int16))
        AddHandler Progress, AddressOf ProgressMessageHandler
        progress_action = prog_action
    End Sub

    ''' <summary>
    ''' Does nothing while no Action has been stored.
    ''' </summary>
    Public Sub ProgressMessageHandler(val As Int16)
        If Not IsNothing(progress_action) Then progress_action.Invoke(val)
    End Sub
End Class
