Option Explicit On

''' <summary>
''' Table des constantes lue par le moteur au travers de VELLATRO_BIBLIO.CST : message d'erreur,
''' constantes physiques (unités des formules : J, kg, s, K, Pa ; ECS en litres et Wh), table des
''' usages, profils horaires et hebdomadaires, consignes et coefficients des émetteurs, réseaux,
''' isolants et relances.
''' Les valeurs réglementaires marquées "valeur par défaut" ne sont pas les valeurs officielles :
''' ce sont les valeurs les plus simples que l'usage du code admet (voir README).
''' </summary>
Public Class CLS_CONSTANTES

    '   message d'erreur du calcul ("" = pas d'erreur, "stoppe" = calcul arrêté)
    Public MsgERR As String = ""

    '   ---- constantes physiques ----
    Public Pi As Double = Math.PI
    Public CpAir As Double = 1006.0#           ' J/(kg.K) air sec
    Public CpVap As Double = 1830.0#           ' J/(kg.K) vapeur d'eau
    Public Hfg As Double = 2501000.0#          ' J/kg chaleur latente de vaporisation à 0 °C
    Public Rv As Double = 461.5                ' J/(kg.K) constante de la vapeur d'eau
    Public DeltaG As Double = 0.622            ' Ra/Rv
    Public Patm As Double = 101325.0#          ' Pa
    Public g As Double = 9.81                  ' m/s²
    Public Ro_ref As Double = 1.2              ' kg/m³ air de référence
    Public Ro_Pe As Double = 1.2               ' kg/m³ air pour les pressions extérieures
    Public T_pe As Double = 293.15             ' K température de référence du tirage
    Public Row As Double = 1.0#                ' kg/l eau (volumes ECS en litres)
    Public CW As Double = 1.163                ' Wh/(kg.K) eau
    Public he As Double = 25.0#                ' W/(m².K) échange superficiel extérieur
    Public hre As Double = 4.5                 ' W/(m².K) rayonnement extérieur (5 x émissivité 0,9)
    Public hci As Double = 2.5                 ' W/(m².K) convection intérieure
    Public hri As Double = 5.5                 ' W/(m².K) rayonnement intérieur

    '   ---- valeurs conventionnelles (valeurs par défaut) ----
    Public Tuw As Double = 40.0#               ' °C eau chaude puisée
    Public Tenc As Double = 10.0#              ' °C humidification en dessous
    Public Tenc_dac As Double = 10.0#          ' °C début du mélange d'air neuf (débit constant)
    Public Tenf_dac As Double = 20.0#          ' °C fin du mélange d'air neuf (débit constant)
    Public Tenc_DAV As Double = 10.0#          ' °C débit variable : limite basse
    Public TextTan_DAV As Double = 18.0#       ' °C débit variable : limite intermédiaire
    Public Textref_DAV As Double = 26.0#       ' °C débit variable : limite haute
    Public Tcprechaud_DAV As Double = 18.0#    ' °C consigne de préchauffage
    Public Tcprerefroid_DAV As Double = 14.0#  ' °C consigne de prérefroidissement
    Public prerefroidissement_Tbatt As Double = 7.0#   ' °C batterie froide
    Public Tsat_ch As Double = 40.0#           ' °C pas de condensation en chauffage
    Public RatioConv As Double = 0.5           ' part des apports internes
    Public Fsa As Double = 0.1                 ' part des apports solaires directement à l'air
    Public Flf As Double = 0.0#                ' part perdue des apports directs
    Public Cfenb As Double = 1.0#              ' ouverture des fenêtres / débits nominaux
    Public CEP_ELEC As Double = 2.58           ' énergie primaire / finale électricité
    Public Pecl_res As Double = 1.4            ' W/m² éclairage résidentiel
    Public cta_Ratio_ventilateur As Double = 1.0#
    Public emetteur_Ratio_ventilateur As Double = 1.0#
    Public Valeur_seuil_ch As Double = 0.0#    ' W/m² moyenne 28 j
    Public Valeur_seuil_fr As Double = 0.0#    ' W/m² moyenne 28 j

    '   ---- table des usages : Usage_type(ligne, usage) ----
    '   2 profil horaire 1..3 (court, moyen, long), 3 profil hebdo 0/1, 4 éclairage 0/1, 5 ECS a,
    '   6 classe de consigne 1..3, 8 apports sensibles, 9 apports latents x1000, 10 Q4Pa x10,
    '   11 inertie 0/1, 12 enveloppe 0/1, 13 profil ECS 1..6, 14 ctnt 0/1, 15 ouverture maxi %
    Public Usage_type(15, 40) As Double

    '   ---- consignes (indice = valeur du profil de consigne : 1 inoccupé, 2 occupé, 3 réduit) ----
    Public Consigne_conventionnelle_chauffage_Eleve() As Double = {0, 18, 21, 18}
    Public Consigne_conventionnelle_chauffage_Moyen() As Double = {0, 16, 19, 16}
    Public Consigne_conventionnelle_chauffage_Reduit() As Double = {0, 14, 16, 14}
    Public Consigne_conventionnelle_refroidissement() As Double = {0, 30, 28, 30}
    Public Consigne_conventionnelle_refroidissement_Autre() As Double = {0, 30, 26, 30}

    '   ---- profils horaires (heure de la semaine 1..168, lundi 0h = 1) ----
    Public Fhocc_occupation_long(168) As Short
    Public Fhocc_occupation_moyen(168) As Short
    Public Fhocc_occupation_court(168) As Short
    Public Fhocc_ventilation_long(168) As Short
    Public Fhocc_ventilation_moyen(168) As Short
    Public Fhocc_ventilation_court(168) As Short
    Public Fhocc_ventilation_moyen_cuisine(168) As Short
    Public Fhocc_ventilation_court_cuisine(168) As Short
    Public Fhocc_eclairage_long(168) As Short
    Public Fhocc_eclairage_moyen(168) As Short
    Public Fhocc_eclairage_court(168) As Short
    Public Fhocc_profil_consigne_long(168) As Short
    Public Fhocc_profil_consigne_moyen(168) As Short
    Public Fhocc_profil_consigne_court(168) As Short
    '   part horaire du puisage hebdomadaire (somme = 1)
    Public Fhocc_ecs_Logement(168) As Double
    Public Fhocc_ecs_Etab_Sanit(168) As Double
    Public Fhocc_ecs_self_1_repas(168) As Double
    Public Fhocc_ecs_self_2_repas(168) As Double
    Public Fhocc_ecs_hotellerie(168) As Double
    Public Fhocc_ecs_sportif(168) As Double
    '   ---- profils hebdomadaires (semaine 1..53) ----
    Public Fwocc_occupation_hors_enseignement(53) As Short
    Public Fwocc_occupation_enseignement(53) As Short

    '   ---- émetteurs (indice = type d'émetteur 0..20) ----
    Public Coef_n(20) As Double
    Public DeltaPem(20) As Double              ' kPa
    Public DeltaPem_fr(20) As Double           ' kPa
    '   variation spatiale (classe 1..3, hauteur des locaux 0..5) et temporelle (K)
    Public DT_spatiale_ch(3, 5) As Double
    Public DT_spatiale_fr(3, 5) As Double
    Public DT_temporelle_ch() As Double = {0, 0.9, 1.2, 1.2, 0.5, 1.5, 1.8}
    Public DT_temporelle_fr() As Double = {0, 0.9, 1.2, 1.5}

    '   ---- réseaux de distribution ----
    '   chaud, ligne 1..3 (basse, moyenne, haute température) :
    '   1 surtempérature moyenne, 2 chute de température, 3 surpuissance, 4 départ (°C)
    Public Temp_distrib_ch(,) As Double = {{0, 12.5, 5, 1, 35}, {0, 12.5, 5, 1, 35}, {0, 32.5, 15, 1, 60}, {0, 50, 20, 1, 80}}
    '   froid, code 0..9 : 1 départ (°C), 2 écart moyen au local, 3 écart d'eau, 4 surpuissance
    Public Temp_distrib_fr(9, 4) As Double
    '   classe d'isolant 0..6 : coefficient linéique = (1) + (2) x (P/DT)^0.4
    Public ClasseIsolant(,) As Double = {{0, 0.5, 0.5}, {0, 0.5, 0.5}, {0, 0.3, 0.3}, {0, 0.2, 0.2}, {0, 0.15, 0.15}, {0, 0.1, 0.1}, {0, 0.05, 0.05}}
    '   longueur de réseau par m² émis, type de réseau 0..9 : 1 résidentiel, 2 tertiaire, 3 grand volume
    Public Ares(9, 3) As Double
    Public Ares_fr(9, 3) As Double
    Public Fcot(9) As Double
    Public Fcot_fr(9) As Double
    '   ventilation naturelle : coefficient de réseau (Type_reseau + 1)
    Public Kres(10) As Double

    '   ---- protections des baies : Cpr(IBR 0..9, période 1 nuit, 2 matin, 3 jour) ----
    Public Cpr(9, 3) As Double
    '   ---- coefficients de pression au vent (classe de hauteur 1..3) ----
    Public Cplt(,) As Double = {{0, 0, 0, 0}, {0, 0.5, -0.7, -0.6}, {0, 0.65, -0.7, -0.7}, {0, 0.8, -0.7, -0.8}}
    Public Cplnt(,) As Double = {{0, 0, 0}, {0, 0.05, -0.6}, {0, 0.05, -0.7}, {0, 0.05, -0.8}}

    '   ---- durées de relance (h) : (classe 1..3, 1 semaine / 2 lundi) ----
    Public duree_relance_ch(,) As Double = {{0, 0, 0}, {0, 1, 2}, {0, 2, 3}, {0, 3, 3}}
    Public duree_relance_fr(,) As Double = {{0, 0, 0}, {0, 1, 2}, {0, 2, 3}, {0, 3, 3}}

    Public Sub New()
        Dim u, h, j, d, hj As Short
        Dim ouvre, nuit As Boolean

        '   usages : 1 maison, 2 logement collectif, 3.. tertiaire
        For u = 1 To 40
            Usage_type(2, u) = 1
            Usage_type(3, u) = 0
            Usage_type(4, u) = 1
            Usage_type(5, u) = 1
            Usage_type(6, u) = 2
            Usage_type(8, u) = 7
            Usage_type(9, u) = 1
            Usage_type(10, u) = 17
            Usage_type(11, u) = 0
            Usage_type(12, u) = 1
            Usage_type(13, u) = 2
            Usage_type(14, u) = 0
            Usage_type(15, u) = 40
        Next
        For u = 1 To 2
            Usage_type(2, u) = 3
            Usage_type(5, u) = 0
            Usage_type(8, u) = 5.7
            Usage_type(10, u) = 13
            Usage_type(12, u) = 0
            Usage_type(13, u) = 1
            Usage_type(15, u) = 100
        Next

        For h = 1 To 168
            d = (h - 1) \ 24 + 1            ' jour 1 = lundi
            hj = (h - 1) Mod 24             ' heure du jour 0..23
            ouvre = d <= 5
            nuit = hj < 6 Or hj >= 22
            '   long : logement, occupé de 18 h à 10 h en semaine et tout le week-end
            Fhocc_occupation_long(h) = If(Not ouvre Or hj < 10 Or hj >= 18, 1S, 0S)
            '   moyen : 7 h - 21 h du lundi au samedi ; court : 8 h - 18 h du lundi au vendredi
            Fhocc_occupation_moyen(h) = If(d <= 6 And hj >= 7 And hj < 21, 1S, 0S)
            Fhocc_occupation_court(h) = If(ouvre And hj >= 8 And hj < 18, 1S, 0S)
            Fhocc_ventilation_long(h) = Fhocc_occupation_long(h)
            Fhocc_ventilation_moyen(h) = Fhocc_occupation_moyen(h)
            Fhocc_ventilation_court(h) = Fhocc_occupation_court(h)
            Fhocc_ventilation_moyen_cuisine(h) = If(d <= 6 And hj >= 6 And hj < 21, 1S, 0S)
            Fhocc_ventilation_court_cuisine(h) = If(ouvre And hj >= 7 And hj < 18, 1S, 0S)
            Fhocc_eclairage_long(h) = If(Fhocc_occupation_long(h) = 1 And Not nuit, 1S, 0S)
            Fhocc_eclairage_moyen(h) = Fhocc_occupation_moyen(h)
            Fhocc_eclairage_court(h) = Fhocc_occupation_court(h)
            Fhocc_profil_consigne_long(h) = If(Fhocc_occupation_long(h) = 0, 1S, If(nuit, 3S, 2S))
            Fhocc_profil_consigne_moyen(h) = If(Fhocc_occupation_moyen(h) = 1, 2S, 3S)
            Fhocc_profil_consigne_court(h) = If(Fhocc_occupation_court(h) = 1, 2S, 3S)
            '   puisages : matin et soir pour le logement, heures d'ouverture pour le reste
            Fhocc_ecs_Logement(h) = If(hj = 7 Or hj = 8 Or (hj >= 19 And hj < 22), 1, 0)
            Fhocc_ecs_Etab_Sanit(h) = If(hj >= 7 And hj < 21, 1, 0)
            Fhocc_ecs_self_1_repas(h) = If(ouvre And hj >= 11 And hj < 14, 1, 0)
            Fhocc_ecs_self_2_repas(h) = If(ouvre And ((hj >= 11 And hj < 14) Or (hj >= 18 And hj < 21)), 1, 0)
            Fhocc_ecs_hotellerie(h) = If(hj >= 6 And hj < 10 Or hj >= 18 And hj < 23, 1, 0)
            Fhocc_ecs_sportif(h) = If(d <= 6 And hj >= 17 And hj < 21, 1, 0)
        Next
        Normer(Fhocc_ecs_Logement)
        Normer(Fhocc_ecs_Etab_Sanit)
        Normer(Fhocc_ecs_self_1_repas)
        Normer(Fhocc_ecs_self_2_repas)
        Normer(Fhocc_ecs_hotellerie)
        Normer(Fhocc_ecs_sportif)

        '   semaines : vacances scolaires (1, 8, 16, 28 à 35, 44, 52, 53) hors de l'enseignement
        For j = 1 To 53
            Fwocc_occupation_hors_enseignement(j) = 1
            Select Case j
                Case 1, 8, 16, 28 To 35, 44, 52, 53
                    Fwocc_occupation_enseignement(j) = 0
                Case Else
                    Fwocc_occupation_enseignement(j) = 1
            End Select
        Next

        For j = 0 To 20
            Coef_n(j) = 1.3
            DeltaPem(j) = 10
            DeltaPem_fr(j) = 20
        Next
        For j = 0 To 3
            For h = 0 To 5
                DT_spatiale_ch(j, h) = Choose(Math.Max(1, j), 0.2, 0.5, 0.9) + 0.1 * Math.Max(0, h - 1)
                DT_spatiale_fr(j, h) = Choose(Math.Max(1, j), 0.2, 0.5, 0.9)
            Next
        Next
        For j = 0 To 9
            '   code 1 : eau glacée 7/12 °C, autres codes : eau froide 15/18 °C
            Temp_distrib_fr(j, 1) = If(j <= 1, 7, 15)
            Temp_distrib_fr(j, 2) = If(j <= 1, 16.5, 9.5)
            Temp_distrib_fr(j, 3) = If(j <= 1, 5, 3)
            Temp_distrib_fr(j, 4) = 1
            Ares(j, 1) = 0.4 : Ares(j, 2) = 0.3 : Ares(j, 3) = 0.2
            Ares_fr(j, 1) = 0.4 : Ares_fr(j, 2) = 0.3 : Ares_fr(j, 3) = 0.2
            Fcot(j) = 1
            Fcot_fr(j) = 1
            '   nuit : protections fermées ; matin et jour : ouvertes
            Cpr(j, 1) = 1 : Cpr(j, 2) = 0 : Cpr(j, 3) = 0
        Next
        For j = 0 To 10
            Kres(j) = 1
        Next
    End Sub

    Private Shared Sub Normer(ByVal profil() As Double)
        Dim s As Double = 0
        Dim h As Short
        For h = 1 To 168
            s = s + profil(h)
        Next
        If s > 0 Then
            For h = 1 To 168
                profil(h) = profil(h) / s
            Next
        End If
    End Sub

End Class
