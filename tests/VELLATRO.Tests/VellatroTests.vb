Imports System.IO
Imports System.Xml.Linq
Imports Xunit
Imports VELLATRO

' The engine keeps its state in shared globals and VB file numbers: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test builds a project from the sample projet.xml, edits its text with regular expressions,
''' and runs it against engine state that all tests share, so the tests rely on running one after
''' another.
''' </summary>
Public Class VellatroTests

    ''' <summary>
    ''' Folder of the test binaries; projet.xml, the weather files and VELLATRO.exe are all read
    ''' from here.
    ''' </summary>
    Private Shared ReadOnly Dossier As String = AppDomain.CurrentDomain.BaseDirectory

    ' Pairs of (pattern, replacement); a lone last pattern is replaced by "".
    Private Shared Function Projet(ParamArray remplacements() As String) As VELLATRO_PROJET
        ' Every call starts again from the unmodified sample, so one test's edits never carry into
        ' another.
        Dim texte = File.ReadAllText(Path.Combine(Dossier, "projet.xml"))
        ' Step 2 visits pattern indices 0, 2, 4 and so on; with three arguments the third pattern
        ' sits at index 2, i + 1 = 3 is past the end, and the pattern is replaced by an empty
        ' string.
        For i = 0 To remplacements.Length - 1 Step 2
            ' Singleline lets . match newlines, so a greedy .* can remove a whole multi-line block
            ' up to the last closing tag, while .*? stops at the first one.
            texte = Text.RegularExpressions.Regex.Replace(texte, remplacements(i), If(i + 1 < remplacements.Length, remplacements(i + 1), ""), Text.RegularExpressions.RegexOptions.Singleline)
        Next
        ' Loading takes a path, so the edited text goes through a temporary file that is deleted
        ' as soon as XMLLoad returns.
        Dim entree = Path.GetTempFileName()
        File.WriteAllText(entree, texte)
        Dim P As New VELLATRO_PROJET
        P.XMLLoad(entree)
        File.Delete(entree)
        Return P
    End Function

    ''' <summary>
    ''' Removing the lighting block must raise alert 09 as well as 07, in both the returned text and
    ''' the Rapport element of the written file.
    ''' </summary>
    <Fact>
    Public Sub Run_DeliversProgressAndPutsEveryAlertInTheReport()
        ' Without lighting the sample raises alert 09 besides 07 (extraction without CTA).
        Dim P = Projet("<ECLAIRAGE>.*</ECLAIRAGE>")
        Dim valeurs As New List(Of Short)
        P.Register_ProgressEventAction(Sub(v) valeurs.Add(v))
        Dim sortie = Path.GetTempFileName()
        Dim resultat = P.RUN(sortie)

        ' Assert.Equal compares sequences in order, and Distinct keeps first occurrences, so
        ' progress must reach each whole value from 0 to 100 in ascending order and no other
        ' value.
        Assert.Equal(Enumerable.Range(0, 101).Select(Function(i) CShort(i)), valeurs.Distinct())
        Assert.Contains("07- Alerte", resultat)
        Assert.Contains("09- Alerte", resultat)
        Dim rapport = XDocument.Load(sortie).Root.Element("Rapport").Value
        Assert.Contains("07- Alerte", rapport)
        Assert.Contains("09- Alerte", rapport)
        File.Delete(sortie)
    End Sub

    <Fact>
    Public Sub Run_DrvKeepsTheZoneDemandWhateverBranchAnHourTakes()
        ' A DRV heat pump (17/13) heats and cools the dwelling and a copy of it as an office with
        ' 60 W/m² of gains: hours alternate between reject covering the heating and not.
        ' Delivered energy is the full zone demand, summed hour by hour as the required energies.
        Dim P = Projet("<Type_Generateur>203.*?<Mode_production>4", "<Type_Generateur>901</Type_Generateur><Compression_Chaud>17</Compression_Chaud><Compression_Froid>13</Compression_Froid><COP_nom>3</COP_nom><EER_nom>3</EER_nom><COP_m7_degiv>-1</COP_m7_degiv><Pnom_fr>40</Pnom_fr><Regulation_fr>1</Regulation_fr><Energie_ch>1</Energie_ch><Mode_production>3",
                       ">0(</Type_emetteur_fr>.*?)>0(</Ratio_emission_fr>.*?)>0</ID_generation_fr>", ">1$1>1$2>1</ID_generation_fr>",
                       "(<ZONE>.*?)<Usage>1(.*?)-1(</Apports_internes>.*</ZONE>)", "$1<Usage>1$2-1$3$1<Usage>3${2}60$3",
                       ">0</faisabilite>", ">1</faisabilite>")
        Dim sortie = Path.GetTempFileName()
        P.RUN(sortie)
        File.Delete(sortie)
        ' O is read after the run, so it holds the values this run computed, and they are compared
        ' with G's annual figures.
        Dim G = P.GENERATIONS(1).GENERATEURS(1), O = VELLATRO_BIBLIO.OUT
        ' And evaluates both sides; both annual figures must be positive, so the equalities below
        ' cannot pass with two zeros.
        Assert.True(G.fi_COP_EF_an > 0 And G.fi_EER_EF_an > 0)
        Assert.Equal(O.Getvalue_c_EX_Energies_requises_Z(1, 0, O.p_chauffage), G.fi_COP_EF_an, 6)
        Assert.Equal(O.Getvalue_c_EX_Energies_requises_Z(1, 0, O.p_Refroid), G.fi_EER_EF_an, 6)
    End Sub

    <Fact>
    Public Sub Run_AfterClearFollowsTheGeneratorAsNowEntered()
        ' The sample's boiler, heating and hot water, turned to heating only between two runs.
        Dim P = Projet(), Q = Projet("<Mode_production>4", "<Mode_production>1"), sortie = Path.GetTempFileName()
        ' G and H are taken before any run, and the same objects are read after the runs.
        Dim G = P.GENERATIONS(1).GENERATEURS(1), H = Q.GENERATIONS(1).GENERATEURS(1)
        P.RUN(sortie)
        ' Clear lets P run again with the changed Mode_production; Q, loaded in mode 1 from the
        ' start, gives the reference heating figure.
        P.Clear()
        G.Mode_production = 1
        P.RUN(sortie)
        Q.RUN(sortie)
        File.Delete(sortie)
        ' Heating only must leave no hot-water primary energy, and heating primary energy must
        ' match Q's to six decimals.
        Assert.Equal(0.0, G.fI_Energie_Primaire_ecs_an)
        Assert.Equal(H.fI_Energie_Primaire_ch_an, G.fI_Energie_Primaire_ch_an, 6)
    End Sub

    <Fact>
    Public Sub Run_ReportsADuctFlowThatTheSearchCannotFind()
        ' A 0.2 m² natural duct 19 m high with air inlets draws more than the 1000 m³/h where the
        ' search stops.
        Dim P = Projet(">5</type_ventilation>", ">7</type_ventilation><CextRef>-0.3/-0.2/0</CextRef><VitesseConduit>0/2/4</VitesseConduit><AireCond>0.2</AireCond><PerimetreCond>1.6</PerimetreCond><NbConduit>1</NbConduit><HMOT>-1</HMOT><LHE>20</LHE><LHP>18</LHP><VeRef>4</VeRef>",
                       "<Meagr_v>0", "<Meagr_v>45")
        Dim sortie = Path.GetTempFileName()
        ' The run must return error 31 instead of a result.
        Assert.StartsWith("31- Erreur", P.RUN(sortie))
        File.Delete(sortie)
    End Sub

    <Fact>
    Public Sub Cancel_StopsTheRunWithoutReport()
        Dim P = Projet()
        Dim plusHaut As Short = 0
        ' Cancelling at progress 5 should stop the run early; plusHaut records the highest value
        ' seen, to show that 10 was never reached.
        P.Register_ProgressEventAction(Sub(v)
                                           plusHaut = Math.Max(plusHaut, v)
                                           If v = 5 Then P.Cancel()
                                       End Sub)
        ' Unlike GetTempFileName, this name does not yet exist as a file, so File.Exists can show
        ' that no report was written.
        Dim sortie = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
        Assert.Equal("stoppe", P.RUN(sortie))
        Assert.True(plusHaut < 10)
        Assert.False(File.Exists(sortie))
    End Sub

    <Fact>
    Public Sub Save_WritesTheLoadedModelInXmlHtmlAndXsl()
        ' Adds S_op_c to the linear element, so the saved XML can be checked for the value 0.03.
        Dim P = Projet("</LINEAIRE>", "<S_op_c>0.03</S_op_c></LINEAIRE>")
        Dim xml = Path.GetTempFileName(), html = Path.GetTempFileName(), xsl = Path.GetTempFileName()
        P.save(xml)
        P.saveHtml(html)
        P.saveXsl(xsl)

        Dim relu = XDocument.Load(xml).Root
        Assert.Equal("PROJET", relu.Name.LocalName)
        Assert.Equal("Chaudiere gaz BT", relu.Element("GENERATION").Element("GENERATEUR").Element("Name").Value.Trim())
        Assert.Equal("6", relu.Descendants("BAIE").First().Element("Aparoi").Value.Trim())
        ' Val reads a dot as the decimal separator whatever the culture, matching the saved text.
        Assert.Equal(0.03, Val(relu.Descendants("LINEAIRE").First().Element("S_op_c").Value), 9)
        Assert.Contains("Fenetre sud", File.ReadAllText(html))
        Assert.Contains("dddStyle.css", File.ReadAllText(html))
        Assert.Contains("<xsl:apply-templates select=""BAIE""/>", File.ReadAllText(xsl))
        For Each f In {xml, html, xsl}
            File.Delete(f)
        Next
    End Sub

    <Fact>
    Public Sub XMLLoad_SkipsCommentsAndKeepsWrappedWordsApart()
        ' A comment before the root, and the project name wrapped onto a tab-indented line.
        Dim P = Projet("<PROJET>\s*<Name>Maison test", "<!-- saisie -->" & vbLf & "<PROJET><Name>Maison" & vbLf & vbTab & "test")
        ' The line break and tab inside the name must become one space, and the comment must not
        ' change the generation count.
        Assert.Equal("Maison test", P.name)
        Assert.Equal(1, P.GENERATIONS.Count)
    End Sub

    <Fact>
    Public Sub Module1Main_WritesReportAndModelBesideTheProgram()
        ' A unique folder for each run holds a copy of the program, the sample project and the two
        ' weather files.
        Dim ici = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(Path.Combine(ici, "Meteo"))
        For Each f In {"VELLATRO.exe", "projet.xml", "Meteo/THCE2005_TRAP0401.RAY", "Meteo/THCE2005_Eb_interieur.RAY"}
            File.Copy(Path.Combine(Dossier, f), Path.Combine(ici, f))
        Next
        ' Started from another folder: the program finds projet.xml beside itself.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(ici, "VELLATRO.exe") & """") With {.WorkingDirectory = Path.GetTempPath(), .UseShellExecute = False}
        Using p = Process.Start(info)
            ' Waits at most two minutes; the checks below then read the files the program wrote in
            ' its own folder.
            p.WaitForExit(120000)
        End Using

        Assert.NotNull(XDocument.Load(Path.Combine(ici, "Sorties_VELLATRO.xml")).Root.Element("Batiment"))
        Assert.Equal("Maison test", XDocument.Load(Path.Combine(ici, "tmp.xml")).Root.Element("Name").Value.Trim())
        Directory.Delete(ici, True)
    End Sub

    ''' <summary>
    ''' Each case removes or alters one input, so the check must return that numbered error;
    ''' GetTempFileName has already created the output file, so it exists but must hold no Batiment
    ''' element.
    ''' </summary>
    <Theory>
    <InlineData("<BATIMENT>.*</BATIMENT>", "", "04- Erreur")>
    <InlineData("<GROUPE>.*</GROUPE>", "", "06- Erreur")>
    <InlineData("<RESEAU_DISTRIBUTION>.*</RESEAU_DISTRIBUTION>", "", "16- Erreur")>
    <InlineData("<GENERATION>.*</GENERATION>", "", "17- Erreur")>
    <InlineData("<GENERATEUR>.*</GENERATEUR>", "", "18- Erreur")>
    <InlineData("<Type_gestion>0", "<Type_gestion>2", "22- Erreur")>
    <InlineData("<Type_Generateur>203", "<Type_Generateur>902", "29- Erreur")>
    Public Sub Controle_ReturnsTheInputErrorAndWritesNoResult(ancien As String, nouveau As String, attendu As String)
        Dim P = Projet(ancien, nouveau)
        Dim sortie = Path.GetTempFileName()
        Dim resultat = P.RUN(sortie)
        Assert.StartsWith(attendu, resultat)
        Assert.DoesNotContain("<Batiment", File.ReadAllText(sortie))
        File.Delete(sortie)
    End Sub

    <Fact>
    Public Sub WeatherReader_ReadsTheYearAndOneHourWallBalanceChecksByHand()
        ' P is otherwise unused; KeepAlive at the end keeps it reachable until the weather checks
        ' finish.
        Dim P As New VELLATRO_PROJET
        Dim C = VELLATRO_BIBLIO.CLIMAT
        C.Zone_climatique = "H1A"
        C.Altitude = 500
        ' Zone and altitude are set before this call, and the site is chosen before any weather
        ' line is read.
        C.m_CHOIX_SITE_ThC()
        C.m_ENV_ThC()   ' en-tête
        C.m_ENV_ThC()   ' première heure : Tei 4,8 ; Wei 4,2 g/kg ; Teciel -2,6
        Assert.Equal(48.77 * Math.PI / 180, C.Lat, 9)
        Assert.Equal(2.8, C.Tei, 9)            ' 4,8 - 2 au-dessus de 400 m
        Assert.Equal(0.0032, C.Wei, 9)         ' (4,2 - 1) / 1000
        ' 4.5 × (−2.6 − 2.8) = −24.3, the value used in the wall check below.
        Assert.Equal(4.5 * (-2.6 - 2.8), C.Qer, 9)
        Assert.Equal(2S, C.Hslo)               ' IHS 1 + EHlo 1

        ' One hour of a horizontal glazed wall: Isr·A·Sw + Qer·A·U/he = 300·2·0,5 - 24,3·2·2/25
        Dim paroi As New VELLATRO_PAROI With {.Aparoi = 2, .fT_Ityp = 2, .fT_Sw_1 = 0.5, .fT_Up_1 = 2, .fT_Inc = 0, .fI_Isr = 300}
        ' The conversion is called before the flux calculation.
        paroi.m_conversion_radian()
        paroi.m_Calcule_Flux_solaire_paroi()
        ' 300·2·0.5 = 300 and 24.3·2·2/25 = 3.888, so 300 − 3.888 = 296.112.
        Assert.Equal(296.112, paroi.fI_Fsl, 9)

        ' Reads the remaining hours until the reader sets the end-of-file code.
        While C.Err_Renamed <> "0020 EOF"
            C.m_ENV_ThC()
        End While
        ' A full year must give 8760 hourly steps, and January 31 days.
        Assert.Equal(8760S, C.T_simul)
        Assert.Equal(31.0, C.Duree_mois(1), 9)
        GC.KeepAlive(P)
    End Sub

End Class
