Option Strict Off
Option Explicit On

Public Class VELLATRO_BATIMENT
	Private c_name As String
	Private c_hbat As Double
	Private c_SHON As Double
	Public ft_Num_BAT As Short 'Iº del batiment
	Public ft_Abat, ft_ABate As Double ' Abat area total
	Public ft_Ht As Double
	Public ft_Ht_C_Cref As Double
	
	Private ft_at As Double ' superficie de las zonas certificadas
	Private ft_atbat As Double 'superficie thermique du batiment
	Private fT_Hv_hors_permea_moyen As Double ' Hv du batiment hors permeabilite a l'air
	Private ft_Hv_total_moyen As Double 'Hv du batiment y compris l'hypo dentre d'air par permeabilité moyensur l'année
	Private fT_matrice_ai As Double() 'matrice des valeurs le reference suivant les zones d'implantation

	Public fT_Ubat_Projet As Double 'Ubat_project
	Public ft_Ubat_max As Double 'Ubat_max en cas de valeur unique pour le batiment ... sinon ubat_max de la zone
	Public fT_Ubat_Cep_Ref As Double
	Public fT_Ubat_base As Double
	Public fT_Ubat As Double
	Public fT_Hv_hors_permea As Double ' Hv du batiment hors permeabilite a l'air
	Public fT_Hv_total As Double 'Hv du batiment y compris l'hypo dentre d'air par permeabilité moyensur l'année
	Public ft_H As Double

	
	Private c_ZONES As VELLATRO_ZONES
	Private c_Reseau_Inter As VELLATRO_Reseau_eau_INTER
	Private c_PVS As VELLATRO_PVS
	
	Public Property name() As String
		Get
			name = c_name
		End Get
		Set(ByVal Value As String)
			c_name = Value
		End Set
	End Property
	
	Public Property hbat() As Double
		Get
			hbat = c_hbat
		End Get
		Set(ByVal Value As Double)
			c_hbat = Value
		End Set
	End Property
	
	Public Property shon() As Double
		Get
			shon = c_SHON
		End Get
		Set(ByVal Value As Double)
			c_SHON = Value
		End Set
	End Property
	
	Public Property ZONES() As VELLATRO_ZONES
		Get
			ZONES = c_ZONES
		End Get
		Set(ByVal Value As VELLATRO_ZONES)
			c_ZONES = Value
		End Set
	End Property
	
	Public Property PVS() As VELLATRO_PVS
		Get
			PVS = c_PVS
		End Get
		Set(ByVal Value As VELLATRO_PVS)
			c_PVS = Value
		End Set
	End Property
	
	Private Sub Class_Initialize_Renamed()
		c_ZONES = New VELLATRO_ZONES
		c_PVS = New VELLATRO_PVS
		ft_Num_BAT = 0
		ft_ABate = 0
		ft_Abat = 0
	End Sub
	Public Sub New()
		MyBase.New()
		Class_Initialize_Renamed()
	End Sub
	Private Sub Class_Terminate_Renamed()
		c_ZONES = Nothing
		c_PVS = Nothing
	End Sub
	
	Friend Function ToXml() As CX_node
		Dim i As Short
		Dim node As New CX_node
		node.name = "BATIMENT"
		'-------------------------------------------------------------
		' NOM
		node.Nodes.Add(New CX_node)
		node.Nodes.Item(node.Nodes.Count).SetValues("name", c_name)
		'------------------------------------
		'SHON
		node.Nodes.Add(New CX_node)
		node.Nodes.Item(node.Nodes.Count).SetValues("SHON", Str(c_SHON))
		'------------------------------------
		' hauteur du batiment = hauteur hors tout selon l'arrêté de la RT
		' pour une maison individuelle ou un batiment collectif
		node.Nodes.Add(New CX_node)
		node.Nodes.Item(node.Nodes.Count).SetValues("hbat", Str(c_hbat))
		
		'------------------------------------
		'------------------------------------------------------------------------------------------
		'                ZONES
		For i = 1 To ZONES.Count
			node.Nodes.Add(ZONES.Item(i).ToXml)
		Next i
		
		
		'------------------------------------------------------------------------------------------
		'                ZONE PHOTOVOLTAIQUES
		For i = 1 To PVS.Count
			node.Nodes.Add(PVS.Item(i).ToXml)
		Next i
		
		ToXml = node
	End Function
	
	Friend Sub FromXML(ByRef node As CX_node)
		Me.c_name = node.Fieldnode("name").value
		' Val reads only a dot as the decimal separator, so a comma would cut "12,5" down to 12.
		Me.c_hbat = Val(Replace(node.Fieldnode("hbat").value, ",", "."))
		Me.c_SHON = Val(Replace(node.Fieldnode("SHON").value, ",", "."))
		Me.PVS.FromXML(node.Fieldsnodes("PHOTOVOLTAIQUE"))
		Me.ZONES.FromXML(node.Fieldsnodes("ZONE"))
	End Sub
	
	
	Public Sub m_Calcule_ResistanceRC_de_mes_Zones()
		Dim i As Short
		For i = 1 To c_ZONES.Count
			c_ZONES.Item(i).m_Calcule_ResistanceRC_de_mes_Groupes()
		Next i
	End Sub
	
	
	Friend Sub m_INIT_Pas_En_Cours()
		Dim iz As Short 'numero de la zone en curs
		'-----------------------------------------------------
		For iz = 1 To c_ZONES.Count
			c_ZONES.Item(iz).m_INIT_Pas_En_Cours()
			'initilisation des variables à laprésence d'un pas de temps
		Next iz
	End Sub
	
	Friend Sub m_THE_Condition_initiale()
		Dim iz As Short 'numero de la zone en curs
		Dim u As Short 'numero du groupe en curs
		Dim i As Short 'numero de la paroi de liaison
		Dim NbMax_Paroi_Liaison As Short
		'------------------------------------------------------
		m_AtBat()
		m_init_ubat()
		For iz = 1 To c_ZONES.Count
			c_ZONES.Item(iz).m_THE_Condition_initiale(c_hbat)
		Next iz
		'--------------------------------
		'------------------------------
		m_Init_BATIMENT_COMMUN()
		' Init des parois de liaison
		For iz = 1 To c_ZONES.Count
			For u = 1 To c_ZONES.Item(iz).GROUPES.Count
				NbMax_Paroi_Liaison = c_ZONES.Item(iz).GROUPES.Item(u).fT_Nb_baie + 1
				' Link walls follow the bays in PAROIS, from fT_Nb_baie + 1 up to fT_ipmax. The
				' loop is empty when fT_ipmax is not beyond the bay count.
				For i = NbMax_Paroi_Liaison To c_ZONES.Item(iz).GROUPES.Item(u).fT_ipmax
					With c_ZONES.Item(iz).GROUPES.Item(u).PAROIS.Item(i)
						'ATTENTION
						If .ori < 5 Then
							.Sw_1 = c_ZONES.Item(iz).GROUPES.Item(u).fT_S_opv_e
						Else
							.Sw_1 = c_ZONES.Item(iz).GROUPES.Item(u).fT_S_oph_e
						End If
						.fT_Sw_1 = .Sw_1
					End With
				Next i
			Next u
		Next iz
	End Sub
	
	Public Sub m_Calcule_Tic_du_batiment_ThE()
		Dim iz As Short 'numero de la zone en curs
		'-----------------------------------------------------------------------
		For iz = 1 To c_ZONES.Count
			c_ZONES.Item(iz).m_Calcule_Tic_zone_ThE()
		Next iz
	End Sub
	
	Private Sub m_init_ubat()
		Dim i As Short
		Dim ai2 As Double
		ft_Ht = 0
		For i = 1 To c_ZONES.Count
			c_ZONES.Item(i).m_init_ubat()
			ft_Ht = ft_Ht + c_ZONES.Item(i).ft_Ht
		Next i
		' Ubat is the total transmission loss divided by the thermal area, so m_AtBat must have
		' set ft_at first. A zero ft_at gives Infinity or NaN rather than an error.
		fT_Ubat = ft_Ht / ft_at
		'------------------------------
		If VELLATRO_BIBLIO.CLIMAT.fT_calcul_projet = 1 Then
			' cas des calculs projet
			fT_Ubat_Projet = fT_Ubat
			ft_Ht_C_Cref = ft_Ht
			m_Calcul_UBAT_Ai()
		Else
			If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE Then
				'CAS ou ThE a ete appele pour le calcul de l'expertise
				fT_Ubat_Cep_Ref = fT_Ubat
				ft_Ht_C_Cref = ft_Ht
				m_Calcul_UBAT_Ai()
			Else
				fT_Ubat_base = fT_Ubat
				' The maximum Ubat is 1.25 times the base value, or 1.5 times if any zone has
				' usage above 2. For example, a base of 0.8 gives 1.0 or 1.2.
				ai2 = 1.25
				For i = 1 To c_ZONES.Count
					If c_ZONES.Item(i).usage > 2 Then
						ai2 = 1.5
					End If
				Next i
				'Ubat max de la zone
				ft_Ubat_max = fT_Ubat * ai2
			End If
		End If
	End Sub
	
	''' <summary>
	''' The table is indexed 1 to 11 by reference element type, and index 0 is unused. H1 and H2 use
	''' MI_INDIV. H3 uses MI_COLL up to 800 m altitude and MI_INDIV above. Every other zone uses
	''' MI_COLL.
	''' </summary>
	Private Sub m_UBAT_Remplissage_ai()
		Dim MI_INDIV(11) As Double
		Dim MI_COLL(11) As Double
		
		ReDim fT_matrice_ai(11)
		
		MI_INDIV(1) = 0.36
		MI_INDIV(2) = 0.2
		MI_INDIV(3) = 0.27
		MI_INDIV(4) = 0.27
		MI_INDIV(5) = 1.5
		MI_INDIV(6) = 2.1
		MI_INDIV(7) = 1.8
		MI_INDIV(8) = 0.5
		MI_INDIV(9) = 0.9
		MI_INDIV(10) = 0.9
		MI_INDIV(11) = 0
		
		MI_COLL(1) = 0.4
		MI_COLL(2) = 0.25
		MI_COLL(3) = 0.27
		MI_COLL(4) = 0.36
		MI_COLL(5) = 1.5
		MI_COLL(6) = 2.3
		MI_COLL(7) = 2.1
		MI_COLL(8) = 0.5
		MI_COLL(9) = 0.9
		MI_COLL(10) = 0.9
		MI_COLL(11) = 0
		
		Select Case Mid(VELLATRO_BIBLIO.CLIMAT.Zone_climatique, 1, 2)
			Case "H1", "H2"
				fT_matrice_ai = MI_INDIV.Clone
			Case "H3"
				If VELLATRO_BIBLIO.CLIMAT.Altitude <= 800 Then
					fT_matrice_ai = MI_COLL.Clone
				Else
					fT_matrice_ai = MI_INDIV.Clone
				End If
			Case Else
				fT_matrice_ai = MI_COLL.Clone
		End Select
		' With any usage 1 zone, types 9 and 10 are lowered to 0.7 after the table is chosen.
		If Me.m_is_maison_individuelle Then
			fT_matrice_ai(9) = 0.7
			fT_matrice_ai(10) = 0.7
		End If
	End Sub
	
	Private Sub m_Calcul_UBAT_Ai()
		'ThF30
		'Attention calcul ubat_ai et ubat_ref a la fin pour UBAT max
		Dim iz As Short 'numero de la Zone en curs
		Dim u As Short 'numero du groupe en curs
		Dim i As Short 'numero de la paroi de toutes les wallues
		'-----------------------------------------------------
		Dim ll As Short
		Dim FT_S_REF() As Double ' matrice des surfaces par type de paroi reference
		Dim FT_U_REF() As Double ' matrice des U_AiXsurface
		
		'-----------------------------------------------------
		If VELLATRO_BIBLIO.CLIMAT.calcul_projet = 0 Then
			'------------------------------------------------------------------------
			'------------------------------------------------------------------------
			ReDim FT_S_REF(11)
			ReDim FT_U_REF(11)
			' ----------------- tableau ai selon zone climatique ----------------
			m_UBAT_Remplissage_ai()
			'------------------------------------------------------------------------
			'------------------------------------------------------------------------
			' Calcul Uparois
			For iz = 1 To c_ZONES.Count
				' OK pour Projet et Existant
				For u = 1 To c_ZONES.Item(iz).GROUPES.Count
					For i = 1 To c_ZONES.Item(iz).GROUPES.Item(u).PAROI_OPAQUES.Count
						With c_ZONES.Item(iz).GROUPES.Item(u).PAROI_OPAQUES.Item(i)
							' Areas are weighted by both ratios. FT_U_REF collects ai times the
							' weighted area, so dividing by FT_S_REF later gives an area-weighted
							' mean. Type_paroi_ref must lie within 0 to 11, or the array index
							' fails.
							FT_S_REF(.Type_paroi_ref) = FT_S_REF(.Type_paroi_ref) + (.Surface * .fT_Ratio_op_ver * .fT_Ratio_op_hor)
							FT_U_REF(.Type_paroi_ref) = FT_U_REF(.Type_paroi_ref) + (.Surface * fT_matrice_ai(.Type_paroi_ref) * .fT_Ratio_op_ver * .fT_Ratio_op_hor)
						End With
					Next i
				Next u
			Next iz
			'------------------------------------------------------------------------
			'------------------------------------------------------------------------
			For iz = 1 To c_ZONES.Count
				' OK pour Projet et Existant
				For u = 1 To c_ZONES.Item(iz).GROUPES.Count
					'ATTENTION LA SUITE S'APPLIQUE AUX PAROIS VITREES
					For i = 1 To c_ZONES.Item(iz).GROUPES.Item(u).BAIES_PROJET.Count
						With c_ZONES.Item(iz).GROUPES.Item(u).BAIES_PROJET.Item(i)
							' A reference type 6 bay with Type_baie 1 takes the fixed 5.8 instead
							' of the table value for type 6.
							If .Type_baie_ref = 6 And .Type_baie = 1 Then
								FT_S_REF(.Type_baie_ref) = FT_S_REF(.Type_baie_ref) + (.Aparoi * .fT_ratio_baie_ver * .fT_ratio_baie_hor)
								FT_U_REF(.Type_baie_ref) = FT_U_REF(.Type_baie_ref) + (5.8 * .Aparoi * .fT_ratio_baie_ver * .fT_ratio_baie_hor)
							Else
								FT_S_REF(.Type_baie_ref) = FT_S_REF(.Type_baie_ref) + (.Aparoi * .fT_ratio_baie_ver * .fT_ratio_baie_hor)
								FT_U_REF(.Type_baie_ref) = FT_U_REF(.Type_baie_ref) + (fT_matrice_ai(.Type_baie_ref) * .Aparoi * .fT_ratio_baie_ver * .fT_ratio_baie_hor)
							End If
						End With
					Next i
				Next u
			Next iz
			
			' Calcul laineaire References
			For iz = 1 To c_ZONES.Count
				' OK pour Projet
				' DIRECT 196 ET PAS DE RECALCUL
				' SUR L'EXISTANT
				For u = 1 To c_ZONES.Item(iz).GROUPES.Count
					For i = 1 To c_ZONES.Item(iz).GROUPES.Item(u).LINEAIRES.Count
						With c_ZONES.Item(iz).GROUPES.Item(u).LINEAIRES.Item(i)
							' Linear items add their length, not an area, so a linear reference
							' type ends up as a mean value per metre.
							FT_S_REF(.Type_Lineaire_ref) = FT_S_REF(.Type_Lineaire_ref) + (.Longueur)
							FT_U_REF(.Type_Lineaire_ref) = FT_U_REF(.Type_Lineaire_ref) + (.Longueur * fT_matrice_ai(.Type_Lineaire_ref))
						End With
					Next i
				Next u
			Next iz
		Else
			ReDim FT_S_REF(11)
			ReDim FT_U_REF(11)
			'------------------------------------------------------------------------
			'------------------------------------------------------------------------
			' Calcul Uparois
			For iz = 1 To c_ZONES.Count
				' OK pour Projet et Existant
				For u = 1 To c_ZONES.Item(iz).GROUPES.Count
					For i = 1 To c_ZONES.Item(iz).GROUPES.Item(u).PAROI_OPAQUES.Count
						With c_ZONES.Item(iz).GROUPES.Item(u).PAROI_OPAQUES.Item(i)
							FT_S_REF(.Type_paroi_ref) = FT_S_REF(.Type_paroi_ref) + (.Surface)
							FT_U_REF(.Type_paroi_ref) = FT_U_REF(.Type_paroi_ref) + (.m_AU)
						End With
					Next i
				Next u
			Next iz
			'------------------------------------------------------------------------
			'------------------------------------------------------------------------
			For iz = 1 To c_ZONES.Count
				' OK pour Projet et Existant
				For u = 1 To c_ZONES.Item(iz).GROUPES.Count
					'ATTENTION LA SUITE S'APPLIQUE AUX PAROIS VITREES
					For i = 1 To c_ZONES.Item(iz).GROUPES.Item(u).BAIES_PROJET.Count
						With c_ZONES.Item(iz).GROUPES.Item(u).BAIES_PROJET.Item(i)
							FT_S_REF(.Type_baie_ref) = FT_S_REF(.Type_baie_ref) + (.Aparoi)
							FT_U_REF(.Type_baie_ref) = FT_U_REF(.Type_baie_ref) + (.m_AU)
						End With
					Next i
				Next u
			Next iz
			
			' Calcul laineaire References
			For iz = 1 To c_ZONES.Count
				' OK pour Projet
				' DIRECT 196 ET PAS DE RECALCUL
				' SUR L'EXISTANT
				For u = 1 To c_ZONES.Item(iz).GROUPES.Count
					For i = 1 To c_ZONES.Item(iz).GROUPES.Item(u).LINEAIRES.Count
						With c_ZONES.Item(iz).GROUPES.Item(u).LINEAIRES.Item(i)
							FT_S_REF(.Type_Lineaire_ref) = FT_S_REF(.Type_Lineaire_ref) + (.Longueur)
							FT_U_REF(.Type_Lineaire_ref) = FT_U_REF(.Type_Lineaire_ref) + (.m_Lpsi)
						End With
					Next i
				Next u
			Next iz
		End If
		
		
		'------------------------------------------------------------------------------------------
		For ll = 1 To 11
			If FT_S_REF(ll) = 0 Then
				FT_U_REF(ll) = 0
			Else
				
				' calcul de Ai
				
				VELLATRO_BIBLIO.OUT.Add_EX_SURFACE_AI((ft_Num_BAT), ll, FT_S_REF(ll))
				FT_U_REF(ll) = FT_U_REF(ll) / FT_S_REF(ll)
				VELLATRO_BIBLIO.OUT.Add_EX_UBAT_AI((ft_Num_BAT), ll, FT_U_REF(ll))
			End If
		Next ll
	End Sub
	
	Private Sub m_AtBat()
		Dim i As Short
		ft_at = 0
		ft_atbat = 0
		For i = 1 To c_ZONES.Count
			c_ZONES.Item(i).m_AtBat()
			ft_at = ft_at + c_ZONES.Item(i).fT_At_z
			ft_atbat = ft_atbat + c_ZONES.Item(i).fT_AtBat_z
		Next i
	End Sub
	
	
	''' <summary>
	''' ft_ABate and each zone's fT_AZe and ft_Az are added to here, not reset, so a second call
	''' without Clear doubles them.
	''' </summary>
	Friend Sub m_INIT_BATIMENT()
		Dim i As Short 'zones
		Dim u As Short 'groupes
		Dim NB_max As Short
		Dim GRP As VELLATRO_GROUPE
		'-------------------------------------------------------------
		VELLATRO_BIBLIO.OUT.Rempli_SHON(Me.ft_Num_BAT, c_SHON)
		VELLATRO_BIBLIO.OUT.Rempli_NomBatiment(Me.ft_Num_BAT, c_name)
		'-------------------------------------------------------------
		' 1- Init systeme PVS par bat
		For i = 1 To c_PVS.Count
			c_PVS.Item(i).fT_cle_bat = Me.ft_Num_BAT
			c_PVS.Item(i).m_Init()
		Next i
		'PRIS EN CHARGE PAR LES OUTPUTS
		'-------------------------------------------------------------
		'2- Surface des zones AZe et Az et des groupes AGr
		For i = 1 To c_ZONES.Count
			NB_max = c_ZONES.Item(i).GROUPES.Count
			For u = 1 To NB_max
				c_ZONES.Item(i).fT_AZe = c_ZONES.Item(i).fT_AZe + c_ZONES.Item(i).GROUPES.Item(u).AGr
				c_ZONES.Item(i).ft_Az = c_ZONES.Item(i).ft_Az + c_ZONES.Item(i).GROUPES.Item(u).AGr
			Next u
			'-------------------------------------------------------------
			' surface batiment
			ft_ABate = ft_ABate + c_ZONES.Item(i).fT_AZe
		Next i
		'-----------------------------------------------------
		'-----------------------------------------------------
		'Surface batiment thermique
		m_AtBat()
		m_init_ubat()
		For i = 1 To c_ZONES.Count
			c_ZONES.Item(i).ft_NumeroZone = i
			c_ZONES.Item(i).fT_cle_bat = Me.ft_Num_BAT
			NB_max = c_ZONES.Item(i).GROUPES.Count

			For u = 1 To NB_max
				GRP = c_ZONES.Item(i).GROUPES.Item(u)
				' Each group's share of the building area. For example, groups of 60 and 40 m²
				' give 0.6 and 0.4. A zero ft_ABate or fT_AZe gives Infinity or NaN.
				GRP.fT_p_Agr = GRP.AGr / ft_ABate
				GRP.ft_p_Agr_permea = GRP.AGr / c_ZONES.Item(i).fT_AZe
			Next u

		Next i
		'PRIS EN CHARGE PAR LES OUTPUTS
		'-------------------------------------------------------------
		' surface batiment
		ft_Abat = 0
		For i = 1 To c_ZONES.Count
			c_ZONES.Item(i).m_INIT_ZONE(c_hbat)
			ft_Abat = ft_Abat + c_ZONES.Item(i).ft_Az
		Next i
		m_Init_BATIMENT_COMMUN()
		For i = 1 To c_ZONES.Count
			c_ZONES.Item(i).m_Init_PCC100()
		Next i
	End Sub
	
	Public Function m_is_maison_individuelle() As Boolean
		Dim iz As Short
		m_is_maison_individuelle = False
		For iz = 1 To c_ZONES.Count
			' This is true as soon as any one zone has usage 1.
			If c_ZONES.Item(iz).usage = 1 Then m_is_maison_individuelle = True
		Next iz
	End Function
	
	Private Sub m_Init_BATIMENT_COMMUN()
		'ThF13
		Dim iz As Short 'numero de la Zone en curs
		For iz = 1 To c_ZONES.Count
			'Permeabilite du batiment
			c_ZONES.Item(iz).m_init_permea_zone()
			'Entree d'air en façade
			c_ZONES.Item(iz).m_init_repartition_permea_entree_air_façade()
		Next iz
		m_AUTRES2005_usage()
	End Sub
	
	Public Sub m_AUTRES2005_usage()
		Dim iz As Short 'numero de la Zone
		Dim aH As Double
		aH = 0
		For iz = 1 To c_ZONES.Count
			If (c_ZONES.Item(iz).usage = 1 Or c_ZONES.Item(iz).usage = 2) Then
				aH = aH + c_ZONES.Item(iz).ft_Az
			End If
		Next iz
		' The building is flagged when usages 1 and 2 cover at least 90% of the area. For example,
		' 95 of 100 m² is flagged. With ft_Abat at zero, 0/0 gives NaN and the test is false.
		If aH / ft_Abat >= 0.9 Then
			VELLATRO_BIBLIO.OUT.Add_AUTRES2005_usage(ft_Num_BAT)
		End If
	End Sub
	
	Public Sub m_Calcule_Besoin_Consommation_Du_batiment()
		'ThF17
		Dim iz As Short 'numero de la zone en curs
		'---------------------------------------------
		For iz = 1 To c_ZONES.Count
			'On calcule les besoins de la zone
			c_ZONES.Item(iz).m_Calcule_Besoin_De_la_Zone()
		Next iz
		If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE Then
			m_Calcul_Hv()
		End If
	End Sub
	
	Friend Sub m_Calcul_Annuel_PVS()
		'Thf62
		
		Dim i As Short 'numero du systeme photovoltaique
		Dim iz As Short
		For i = 1 To c_PVS.Count
			c_PVS.Item(i).mEpv()
		Next i
		If VELLATRO_BIBLIO.CLIMAT.FLAG_ENV_ThE Then
			For i = 1 To c_PVS.Count
				For iz = 1 To c_ZONES.Count
					' Each PV system's output is split evenly over the zones. For example, 1200
					' over 3 zones gives 400 each. With no zones the inner loop does not run, so
					' there is no division.
					VELLATRO_BIBLIO.OUT.Add_Watt_zone((ft_Num_BAT), iz, VELLATRO_BIBLIO.OUT.p_photovoltaique, VELLATRO_BIBLIO.OUT.e_Elec, c_PVS.Item(i).I_Epv / c_ZONES.Count)
				Next iz
			Next i
		End If
	End Sub
	
	Private Sub m_Calcul_Hv()
		Dim iz As Short
		Dim ig As Short
		Dim iV As Short
		Dim ic As Short
		Dim Qinfstd As Double
		Dim Qdefstd As Double
		'Masse volumique de l'air le 1,22
		Dim roa As Double
		roa = 1.22
		'calcul de l'isolement a l'air de l'enveloppe
		Qinfstd = 0
		Qdefstd = 0
		For iz = 1 To c_ZONES.Count
			' Multiplying by 3600 and dividing by the air density of 1.22 turns each zone's flow
			' into an hourly volume flow.
			Qinfstd = Qinfstd + c_ZONES.Item(iz).fI_Qmententr * 3600 / roa
			Qdefstd = Qdefstd + c_ZONES.Item(iz).fI_Qmdefentr * 3600 / roa
		Next iz
		Dim Qvasou As Double
		Qvasou = 0
		For iz = 1 To c_ZONES.Count
			For ic = 1 To c_ZONES.Item(iz).CTAS.Count
				' The supply flow is taken as an absolute value below, so a negative sign does not
				' reduce Hv.
				Qvasou = Qvasou + c_ZONES.Item(iz).CTAS.Item(ic).fI_Qvasou
			Next ic
		Next iz
		Dim QvfenSou As Double
		QvfenSou = 0
		For iz = 1 To c_ZONES.Count
			For ig = 1 To c_ZONES.Item(iz).GROUPES.Count
				For iV = 1 To c_ZONES.Item(iz).GROUPES.Item(ig).VENTILATIONS.Count
					' Zones in occupancy use the occupied window flow, and all other zones use the
					' unoccupied one.
					If c_ZONES.Item(iz).fI_Iocc = 1 Then
						QvfenSou = QvfenSou + c_ZONES.Item(iz).GROUPES.Item(ig).VENTILATIONS.Item(iV).fT_QvfenSou_occ
					Else
						QvfenSou = QvfenSou + c_ZONES.Item(iz).GROUPES.Item(ig).VENTILATIONS.Item(iV).fT_QvfenSou_inoc
					End If
				Next iV
			Next ig
		Next iz
		'Valeur de calcul thermique moyennée sur l'année
		fT_Hv_hors_permea = 0.34 * (System.Math.Abs(Qvasou) + QvfenSou + Qinfstd)
		fT_Hv_total = 0.34 * (System.Math.Abs(Qvasou) + QvfenSou + Qdefstd + Qinfstd)
		' These running sums grow by one value on every call.
		' m_COMPILATION_Debits_moyens_Annuel_Groupe divides them by 8760.
		fT_Hv_hors_permea_moyen = fT_Hv_hors_permea_moyen + fT_Hv_hors_permea
		ft_Hv_total_moyen = ft_Hv_total_moyen + fT_Hv_total
	End Sub
	
	Public Sub m_COMPILATION_Debits_moyens_Annuel_Groupe()
		'ThF68
		fT_Hv_hors_permea = fT_Hv_hors_permea_moyen / 8760
		fT_Hv_total = ft_Hv_total_moyen / 8760
		' Overall loss coefficient equals transmission plus total ventilation. It uses the ft_Ht
		' left by the last m_init_ubat.
		ft_H = ft_Ht + fT_Hv_total
	End Sub
	
	Friend Sub Clear()
		Dim i As Short
		ft_Num_BAT = 0
		ft_Abat = 0
		ft_ABate = 0
		ft_Ht = 0
		fT_Ubat_Projet = 0
		ft_Ubat_max = 0
		fT_Ubat_Cep_Ref = 0
		fT_Ubat = 0
		fT_Hv_hors_permea_moyen = 0
		ft_Hv_total_moyen = 0
		For i = 1 To c_PVS.Count
			c_PVS.Item(i).Clear()
		Next i
		For i = 1 To c_ZONES.Count
			c_ZONES.Item(i).Clear()
		Next i
	End Sub
End Class
