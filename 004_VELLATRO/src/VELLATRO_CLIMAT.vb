' Holds the outdoor climate state for an hourly simulation and loads it from tab-separated weather
' files in a "Meteo" folder next to the running assembly. m_CHOIX_SITE_ThC or m_CHOIX_SITE_ThE
' picks a file from the climate zone, opens it on ft_FreeFile and sets the latitude in radians.
' Each call to m_ENV_ThC or m_ENV_ThE then advances one line. While its flag is set, the call
' skips the header line. Otherwise it reads one hour through m_LECTURE_ENV, applies the altitude
' correction and adds to the monthly means in m_Tei_mois. Clear resets the run state so another
' simulation can start.
Imports System.Math
Imports System.IO
Imports System.Reflection
Public Class VELLATRO_CLIMAT
    Private c_sorties_simplifiees As Short
    Public Property faisabilite As Short
        Get
            faisabilite = c_faisabilite
        End Get
        Set(value As Short)
            c_faisabilite = value
        End Set
    End Property
    Private c_calcul_projet As Short
    Public Property calcul_projet() As Short
        Get
            calcul_projet = c_calcul_projet
        End Get
        Set(ByVal Value As Short)
            c_calcul_projet = Value
        End Set
    End Property
    Private c_faisabilite As Short
    Public Departement As Short
    Public Zone_Solaire As String
    Public Zone_climatique As String
    Public Zone_climatique_interieur As Short
    Public Zone_climatique_ete As String
    Public FLAG_ENV_ThC As Boolean
    Public FLAG_ENV_ThE As Boolean
    Public Eseq As Short
    Public Altitude As Double
    Public T_simul As Short
    Public JSEM As Short
    Public EHlo As Short
    Public IHJ As Short
    Public IHS As Short
    Public ISEM As Short
    Public IMOIS As Short
    Public IJAN As Short
    Public Teciel As Double
    Public Tei As Double
    ''' <summary>
    ''' Tei_mois and Theta_Cw hold running sums of Tei and Teau while a month is open, and
    ''' m_Tei_mois turns them into means when the month closes. Months are indexed 1 to 12.
    ''' </summary>
    Public Tei_mois() As Double
    ''' <summary>
    ''' Month length in days. A zero means the month has not been closed yet, and m_Tei_mois depends
    ''' on that to detect a month change.
    ''' </summary>
    Public Duree_mois() As Double
    Public Wei As Double
    Public Qer As Double
    Public idN As Double
    Public IDF As Double
    Public Ve As Double
    Public Teau As Double
    Public Teb As Double
    Public Lat As Double
    Public Hslo As Short
    Public Hjlo As Short
    Public Err_Renamed As String
    ''' <summary>
    ''' File number shared by the site-selection methods, m_LECTURE_ENV and the ENV entry points.
    ''' </summary>
    Private ft_FreeFile As Short
    ''' <summary>
    ''' Count of hourly rows added to the month currently being summed.
    ''' </summary>
    Private ft_NBHM As Short
    ''' <summary>
    ''' Drp, Dfp and Rrp use indices 1 to 5, filled from fields 18 to 32 of each row.
    ''' </summary>
    Public Drp() As Double
    Public Dfp() As Double
    Public Rrp() As Double
    Public gam As Double
    Public Psi As Double
    Public Flag_Saison_chauffe As Short
    Public Flag_Saison_refroidissement As Short
    Public Flag_Saison_chauffe_en_cours As Short
    Public Flag_Saison_refroidissement_en_cours As Short
    Public fT_calcul_projet As Short
    Public Theta_Cw() As Double
    ''' <summary>
    ''' Both ENV flags start True, so the first call to either entry point reads the header line
    ''' instead of data.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        Dim kk As Short
        FLAG_ENV_ThC = True
        FLAG_ENV_ThE = True
        T_simul = 0
        JSEM = 0
        EHlo = 0
        IHJ = 0
        IHS = 0
        ISEM = 0
        IMOIS = 0
        IJAN = 0
        Teciel = 0.0#
        Tei = 0.0#
        Wei = 0.0#
        Qer = 0.0#
        idN = 0.0#
        IDF = 0.0#
        Ve = 0.0#
        Teau = 0.0#
        Lat = 0.0#
        Err_Renamed = 0.0#
        ReDim Drp(5), Dfp(5), Rrp(5)
        Array.Clear(Drp, 0, Drp.Length)
        ft_NBHM = 0
        ' Element 0 is needed because m_Tei_mois reads Duree_mois(IMOIS - 1) even when IMOIS is 1;
        ' VB's And does not short-circuit.
        ReDim Tei_mois(12), Duree_mois(12), Theta_Cw(12)
        For kk = 1 To 12
            Tei_mois(kk) = 0.0#
            Duree_mois(kk) = 0.0#
        Next kk
        c_sorties_simplifiees = 0
    End Sub
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub
    ''' <summary>
    ''' Reads the next row into the public fields, or marks end of file. At end of file, every field
    ''' keeps the previous hour's value.
    ''' </summary>
    Private Sub m_LECTURE_ENV()
        Dim TRADUC As Object
        Dim ligEnt As String
        If Not EOF(ft_FreeFile) Then
            ligEnt = LineInput(ft_FreeFile)
            ' Fields 0 to 3 are not used. Fields 4 to 10 go into Short fields through implicit
            ' conversion, and fields 11 onward are decimals.
            TRADUC = bibliio.TraitementLigne(ligEnt, vbTab)
            JSEM = TRADUC(4)
            EHlo = TRADUC(5)
            IHJ = TRADUC(6)
            IHS = TRADUC(7)
            ISEM = TRADUC(8)
            IMOIS = TRADUC(9)
            IJAN = TRADUC(10)
            ' Val reads only a period as the decimal separator and stops at the first other
            ' character. The comma is replaced so that "12,5" gives 12.5 rather than 12.
            Tei = Val(Replace(TRADUC(11), ",", "."))
            Wei = Val(Replace(TRADUC(12), ",", "."))
            idN = Val(Replace(TRADUC(13), ",", "."))
            IDF = Val(Replace(TRADUC(14), ",", "."))
            Teciel = Val(Replace(TRADUC(15), ",", "."))
            Ve = Val(Replace(TRADUC(16), ",", "."))
            Teau = Val(Replace(TRADUC(17), ",", "."))
            Drp(1) = Val(Replace(TRADUC(18), ",", "."))
            Drp(2) = Val(Replace(TRADUC(19), ",", "."))
            Drp(3) = Val(Replace(TRADUC(20), ",", "."))
            Drp(4) = Val(Replace(TRADUC(21), ",", "."))
            Drp(5) = Val(Replace(TRADUC(22), ",", "."))
            Dfp(1) = Val(Replace(TRADUC(23), ",", "."))
            Dfp(2) = Val(Replace(TRADUC(24), ",", "."))
            Dfp(3) = Val(Replace(TRADUC(25), ",", "."))
            Dfp(4) = Val(Replace(TRADUC(26), ",", "."))
            Dfp(5) = Val(Replace(TRADUC(27), ",", "."))
            Rrp(1) = Val(Replace(TRADUC(28), ",", "."))
            Rrp(2) = Val(Replace(TRADUC(29), ",", "."))
            Rrp(3) = Val(Replace(TRADUC(30), ",", "."))
            Rrp(4) = Val(Replace(TRADUC(31), ",", "."))
            Rrp(5) = Val(Replace(TRADUC(32), ",", "."))
            gam = Val(Replace(TRADUC(33), ",", "."))
            Psi = Val(Replace(TRADUC(34), ",", "."))
            ' gam and Psi arrive in degrees and are kept in radians.
            gam = gam * CST.Pi / 180.0#
            Psi = Psi * CST.Pi / 180.0#
            ' The sum is wrapped back once into 1 to 168. For example, IHS 167 with EHlo 3 gives
            ' 170, which becomes 2.
            Hslo = IHS + EHlo
            If Hslo > 168 Then
                Hslo = Hslo - 168
            End If
            Hjlo = IHJ + EHlo
            ' Same wrap for the daily hour: IHJ 23 with EHlo 2 gives 25, which becomes 1.
            If Hjlo > 24 Then Hjlo = Hjlo - 24
            ' Counts data rows read since the last header skip.
            T_simul = T_simul + 1
        Else
            Err_Renamed = "0020 EOF"
            FileClose(ft_FreeFile)
        End If
    End Sub
    ''' <summary>
    ''' Must be called before the first m_ENV_ThC, because that method reads from ft_FreeFile
    ''' without opening it.
    ''' </summary>
    Public Sub m_CHOIX_SITE_ThC()
        Dim Info = New FileInfo(Assembly.GetExecutingAssembly().Location)
        Dim Chemin As String = Info.DirectoryName & Path.DirectorySeparatorChar & "Meteo" & Path.DirectorySeparatorChar
        ft_FreeFile = FreeFile()
        ' The zone is upper-cased before comparison, so lower-case codes still match. An unlisted
        ' zone opens no file.
        Select Case UCase$(CLIMAT.Zone_climatique)
            Case "H2C"
                FileOpen(ft_FreeFile, Chemin & "THCE2005_AGEN0401.RAY", OpenMode.Input)
                Lat = 44.18
                Teb = -6.0#
            Case "H2D"
                FileOpen(ft_FreeFile, Chemin & "THCE2005_CARP0401.RAY", OpenMode.Input)
                Lat = 44.08
                Teb = -6.0#
            Case "H2B"
                FileOpen(ft_FreeFile, Chemin & "THCE2005_LARO0401.RAY", OpenMode.Input)
                Lat = 46.15
                Teb = -6.0#
            Case "H1C"
                FileOpen(ft_FreeFile, Chemin & "THCE2005_MACO0401.RAY", OpenMode.Input)
                Lat = 46.3
                Teb = -9.0#
            Case "H1B"
                FileOpen(ft_FreeFile, Chemin & "THCE2005_NANC0401.RAY", OpenMode.Input)
                Lat = 48.58
                Teb = -9.0#
            Case "H3"
                FileOpen(ft_FreeFile, Chemin & "THCE2005_NICE0401.RAY", OpenMode.Input)
                Lat = 43.65
                Teb = -3.0#
            Case "H2A"
                FileOpen(ft_FreeFile, Chemin & "THCE2005_RENN0401.RAY", OpenMode.Input)
                Lat = 48.07
                Teb = -6.0#
            Case "H1A"
                FileOpen(ft_FreeFile, Chemin & "THCE2005_TRAP0401.RAY", OpenMode.Input)
                Lat = 48.77
                Teb = -9.0#
        End Select
        ' The latitude is set in degrees per site and converted once here to radians.
        Lat = Lat * CST.Pi / 180.0#
    End Sub

    ''' <summary>
    ''' Chooses the summer file from Zone_climatique_ete, the inland/coastal flag and the
    ''' department. Eseq is 4 for EA to EC and 3 for ED.
    ''' </summary>
    Private Sub m_CHOIX_SITE_ThE()
        Dim Info = New FileInfo(Assembly.GetExecutingAssembly().Location)
        Dim Chemin As String = Info.DirectoryName & Path.DirectorySeparatorChar & "Meteo" & Path.DirectorySeparatorChar
        ft_FreeFile = FreeFile()
        Select Case UCase$(CLIMAT.Zone_climatique_ete)
            Case "EA"
                Lat = 49.0#
                ' For EA, EB and EC, a value of 1 selects the interior file and anything else the
                ' littoral one.
                If CLIMAT.Zone_climatique_interieur = 1 Then
                    FileOpen(ft_FreeFile, Chemin & "THCE2005_Ea_interieur.RAY", OpenMode.Input)
                    CLIMAT.Eseq = 4
                Else
                    FileOpen(ft_FreeFile, Chemin & "THCE2005_Ea_littoral.RAY", OpenMode.Input)
                    CLIMAT.Eseq = 4
                End If
            Case "EB"
                Lat = 49.0#
                If CLIMAT.Zone_climatique_interieur = 1 Then
                    FileOpen(ft_FreeFile, Chemin & "THCE2005_Eb_interieur.RAY", OpenMode.Input)
                    CLIMAT.Eseq = 4
                Else
                    FileOpen(ft_FreeFile, Chemin & "THCE2005_Eb_littoral.RAY", OpenMode.Input)
                    CLIMAT.Eseq = 4
                End If
            Case "EC"
                Lat = 45.0#
                If CLIMAT.Zone_climatique_interieur = 1 Then
                    ' The listed department numbers select the "_O" interior file; all others
                    ' select "_E".
                    If (CLIMAT.Departement = 32 Or CLIMAT.Departement = 40 Or CLIMAT.Departement = 47 Or CLIMAT.Departement = 64 Or CLIMAT.Departement = 82) Then
                        FileOpen(ft_FreeFile, Chemin & "THCE2005_Ec_interieur_O.RAY", OpenMode.Input)
                        CLIMAT.Eseq = 4
                    Else
                        FileOpen(ft_FreeFile, Chemin & "THCE2005_Ec_interieur_E.RAY", OpenMode.Input)
                        CLIMAT.Eseq = 4
                    End If
                Else
                    FileOpen(ft_FreeFile, Chemin & "THCE2005_Ec_littoral.RAY", OpenMode.Input)
                    CLIMAT.Eseq = 4
                End If
            Case "ED"
                Lat = 45.0#
                ' ED reverses the test: 2 selects the littoral files, and any other value selects
                ' the interior file.
                If CLIMAT.Zone_climatique_interieur = 2 Then
                    If CLIMAT.Departement = 6 Or CLIMAT.Departement = 83 Or CLIMAT.Departement = 99 Or CLIMAT.Departement = 100 Then
                        FileOpen(ft_FreeFile, Chemin & "THCE2005_Ed_littoral_E.RAY", OpenMode.Input)
                        CLIMAT.Eseq = 3
                    Else
                        FileOpen(ft_FreeFile, Chemin & "THCE2005_Ed_littoral_O.RAY", OpenMode.Input)
                        CLIMAT.Eseq = 3
                    End If
                Else
                    FileOpen(ft_FreeFile, Chemin & "THCE2005_Ed_interieur.RAY", OpenMode.Input)
                    CLIMAT.Eseq = 3
                End If
        End Select
        Lat = Lat * CST.Pi / 180.0#
    End Sub
    ''' <summary>
    ''' Advances the heating-mode weather file by one line.
    ''' </summary>
    Public Sub m_ENV_ThC()

        If FLAG_ENV_ThC = True Then
            FLAG_ENV_ThC = False
            ' The header line is discarded and the hour count restarts.
            Dim nom As Object = LineInput(ft_FreeFile)
            T_simul = 0
        Else
            ' Re-arms the summer entry point, so the next m_ENV_ThE call reopens its site file and
            ' skips its header.
            FLAG_ENV_ThE = True
            m_LECTURE_ENV()
            ' Above 800 m, Tei drops by 4 and Wei by 1. Above 400 m up to 800 m, Tei drops by 2
            ' and Wei by 1. At 400 m or below, nothing changes.
            If Altitude > 800.0# Then
                Tei = Tei - 4.0#
                Wei = Wei - 1.0#
            ElseIf Altitude <= 800.0# And Altitude > 400.0# Then
                Tei = Tei - 2.0#
                Wei = Wei - 1.0#
            End If
            ' Qer uses the altitude-corrected Tei. Wei is divided by 1000 only after the
            ' correction, so 8 becomes 7 and then 0.007.
            Qer = CST.hre * (Teciel - Tei)
            Wei = Wei / 1000.0#
            m_Tei_mois()
        End If

    End Sub
    ''' <summary>
    ''' calcul_projet value 2 is stored as 1 in fT_calcul_projet; any other value is copied. It also
    ''' resets the season flags to heating on and cooling off.
    ''' </summary>
    Public Sub m_Init()
        If CLIMAT.calcul_projet = 2 Then
            fT_calcul_projet = 1
        Else
            fT_calcul_projet = c_calcul_projet
        End If
        c_sorties_simplifiees = 0
        Flag_Saison_chauffe = 1
        Flag_Saison_refroidissement = 0
    End Sub
    ''' <summary>
    ''' Unlike m_ENV_ThC, this method opens its own site file on the header call.
    ''' </summary>
    Public Sub m_ENV_ThE()
        If FLAG_ENV_ThE = True Then
            m_CHOIX_SITE_ThE()
            FLAG_ENV_ThE = False
            Dim nom As Object = LineInput(ft_FreeFile)
            T_simul = 0
        Else
            ' Re-arms the heating entry point, so its next call treats the current line as a
            ' header.
            FLAG_ENV_ThC = True
            m_LECTURE_ENV()
            If Altitude > 800.0# Then
                Tei = Tei - 4.0#
                Wei = Wei - 1.0#
            ElseIf Altitude <= 800.0# And Altitude > 400.0# Then
                Tei = Tei - 2.0#
                Wei = Wei - 1.0#
            End If
            Qer = CST.hre * (Teciel - Tei)
            Wei = Wei / 1000.0#
            m_Tei_mois()
        End If

    End Sub

    ''' <summary>
    ''' Drops the array references.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        Drp = Nothing
        Dfp = Nothing
        Rrp = Nothing
        Tei_mois = Nothing
        Theta_Cw = Nothing
    End Sub

    ''' <summary>
    ''' Sums hourly Tei and Teau per month. When IMOIS reaches a month whose previous month has no
    ''' length yet, that month is averaged over ft_NBHM hours. Its length in days is hours divided by 24,
    ''' e.g. 744 hours gives 31.
    ''' </summary>
    Private Sub m_Tei_mois()
        ' A month counts as new only while the previous month has no length. IMOIS 1 never closes a previous month.
        If Duree_mois(IMOIS - 1) = 0 And IMOIS > 1 Then
            Tei_mois(IMOIS - 1) = Tei_mois(IMOIS - 1) / ft_NBHM
            Theta_Cw(IMOIS - 1) = Theta_Cw(IMOIS - 1) / ft_NBHM
            Duree_mois(IMOIS - 1) = ft_NBHM / 24
            Tei_mois(IMOIS) = Tei_mois(IMOIS) + Tei
            Theta_Cw(IMOIS) = Theta_Cw(IMOIS) + Teau
            ft_NBHM = 1
        Else
            Tei_mois(IMOIS) = Tei_mois(IMOIS) + Tei
            Theta_Cw(IMOIS) = Theta_Cw(IMOIS) + Teau
            ft_NBHM = ft_NBHM + 1
        End If
        ' On the end-of-file call, Tei and Teau still hold the last row and have just been added a
        ' second time. Here that extra addition is taken out. Example: 744 rows, then end of file,
        ' gives ft_NBHM 745; the sum minus Tei, divided by 744, is the mean, and the duration is
        ' 31 days.
        If Err_Renamed = "0020 EOF" Then
            Tei_mois(IMOIS) = (Tei_mois(IMOIS) - Tei) / (ft_NBHM - 1)
            Theta_Cw(IMOIS) = (Theta_Cw(IMOIS) - Teau) / (ft_NBHM - 1)
            Duree_mois(IMOIS) = (ft_NBHM - 1) / 24
        End If
    End Sub
    ''' <summary>
    ''' Resets the climate and file state for a new run. Departement, Altitude,
    ''' Zone_climatique_interieur, calcul_projet and faisabilite are not changed.
    ''' </summary>
    Friend Sub Clear()
        Eseq = 0
        T_simul = 0
        JSEM = 0
        EHlo = 0
        IHJ = 0
        IHS = 0
        ISEM = 0
        IMOIS = 0
        IJAN = 0
        Teciel = 0.0#
        Tei = 0.0#
        ' ReDim without Preserve allocates new zeroed arrays, so the earlier monthly sums and
        ' durations are gone.
        ReDim Tei_mois(12), Duree_mois(12), Theta_Cw(12)
        Wei = 0.0#
        Qer = 0.0#
        idN = 0.0#
        IDF = 0.0#
        Ve = 0.0#
        Teau = 0.0#
        Teb = 0.0#
        Lat = 0.0#
        Hslo = 0
        Hjlo = 0
        Err_Renamed = ""
        ReDim Drp(5), Dfp(5), Rrp(5)
        gam = 0.0#
        Psi = 0.0#
        Flag_Saison_chauffe = 0
        Flag_Saison_refroidissement = 0
        Flag_Saison_chauffe_en_cours = 0
        Flag_Saison_refroidissement_en_cours = 0
        ft_FreeFile = 0
        ft_NBHM = 0
        Zone_Solaire = ""
        Zone_climatique = ""
        Zone_climatique_ete = ""
        ' Setting both flags makes the next ENV call of either kind start with a header line.
        FLAG_ENV_ThC = True
        FLAG_ENV_ThE = True
    End Sub
End Class
