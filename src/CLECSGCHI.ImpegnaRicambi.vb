' Builds a commitment order from the spare-part rows selected in the current call's RICAMBI table.
' The code first validates the selection and its articles, then reads the discharge account's
' registry data to fill the order header. It raises the NUOVAOFFE: remote event so the client
' supplies year, series and date, creates the order through oCleGsor, appends one body row per
' eligible spare part and saves. Each added row is linked back to its spare-part row with
' AggiornaNnRicambiRirerimImpegno. When a row cannot be added, the save fails or an exception
' occurs after rows exist, the links for the codes collected in strBuon are reversed with
' AggiornaStornaNnRicambiRirerimImpegno.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports System.Math
Imports SytaVan.CLDCSGCHI

Partial Public Class CLECSGCHI
    Inherits CLE__BASE
#Region "Metodi"

	''' <summary>
	''' Genera gli impegni per le righe indicate come ricambi della chiamata.
	''' </summary>
	''' <remarks></remarks>
	Public Overridable Function ImpegnaRicambi(ByRef nAnno As Integer, ByRef strSerie As String, ByRef lNumord As Integer) As Boolean

		Dim i As Integer
		Dim nAbi As Integer
		Dim nAgcontrop As Integer
		Dim nAgente1 As Integer
		Dim nAgente2 As Integer
		Dim nBusTcoAnno As Integer
		Dim nBusTcoStag As Integer
		Dim nCab As Integer
		Dim nCaustra As Integer
		Dim nCodbanc As Integer
		Dim nCodDest As Integer
		Dim nCodese As Integer
		Dim nCodgrup As Integer
		Dim nControp As Integer
		Dim nListino As Integer
		Dim nMagazz As Integer
		Dim nPagame As Integer
		Dim nTcontro As Integer
		Dim nTmagazz As Integer
		Dim nContoca As Integer
		Dim nVett1 As Integer
		Dim nVett2 As Integer
		Dim strBanc1 As String
		Dim strBanc2 As String
		' Collects the ri_codrica values of eligible rows as a comma-separated list. It is used
		' both in the later Select IN filter and in the reversal calls; in the Catch block, a
		' non-empty value means rows may have been linked and need unlinking.
		Dim strBuon As String = ""
		Dim strUbicaz As String
		Dim strErrore As String = ""
		Dim strPorto As String
		Dim dblScont As Decimal
		' Reused for the ARTICO, ANAGRA, TABTPBF and TABPAGA lookups. The code reads Rows(0) right
		' after each ValCodiceDb call, so every read refers to the most recent lookup.
		Dim dttTabcata As New DataTable
		Dim dttTabiva As New DataTable
		Dim dstUbicaz As DataSet = Nothing
		Dim dstUbicazDestinaz As DataSet = Nothing
		Dim strNote As String = ""
		Dim bRiportaNote1CF As Boolean
		Dim bRiportaNote2CF As Boolean
		Dim bUsaMagStockArticolo As Boolean
		Dim bBusAbilitaTCOrecent As Boolean
		Dim dttArtico As New DataTable
		Dim bAbilitaPromo As Boolean
		Dim bSetCont As Boolean

		Try
			' A zero discharge account ends the run with False and no message to the client.
			If lContoScarico = 0 Then Return False
			' An empty RICAMBI table also returns False silently, before the selection is
			' examined.
			If Me.dsShared.Tables("RICAMBI").Rows.Count = 0 Then Return False

			' Verifico se ho selezionato righe del ricambi 
			Dim aRrisu As DataRow() = Me.dsShared.Tables("RICAMBI").Select("xx_seleziona = 'S'")
			If aRrisu.Length = 0 Then
				strErrore = "Attenzione!" & vbNewLine & _
							"Non sono state selezionate righe dalle quali generare impegni." & vbNewLine & _
							"Operazione annullata."
				Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129473499009799166, strErrore)))
				Return False
			End If

			' Controllo il tipo di gestione dell'articolo
			For I = 0 To aRrisu.Length - 1
				' Every selected article must exist. The first missing one aborts the whole
				' operation before any order is created.
				If oCldGchi.ValCodiceDb(NTSCStr(aRrisu(I).Item("RI_CODART")), strDittaCorrente, "ARTICO", "S", "", dttTabcata, "", "", "") = False Then
					Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129473501820215945, "Articolo inesistente.")))
					Return False
				End If
				' A serial-managed article (ar_gestmatr = 'S') cancels the entire run, not just
				' its own row.
				If NTSCStr(dttTabcata.Rows(0).Item("ar_gestmatr")) = "S" Then
					strErrore = "Attenzione!" & vbNewLine & _
								"L'articolo indicato |" & NTSCStr(aRrisu(I).Item("RI_CODART")) & "| gestito a matricole non può essere impegnato."
					Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129478553406822549, strErrore)))
					Return False
				End If

			Next I


			' cerco i materiali non impegnati e non scaricati
			strBuon = ""
			' Rows neither committed (RI_GENIMP) nor discharged (RI_SCAMAT) join strBuon. The
			' other rows only produce a warning from CostruisciStringa1 and do not stop the loop.
			' For example, eligible codes 3 and 7 give "3, 7, ".
			For I = 0 To aRrisu.Length - 1
				If NTSCStr(aRrisu(I).Item("RI_GENIMP")) = "N" And _
					 NTSCStr(aRrisu(I).Item("RI_SCAMAT")) = "N" Then
					strBuon = strBuon & NTSCStr(aRrisu(I).Item("RI_CODRICA")) & ", "
				Else
					strErrore = CostruisciStringa1(aRrisu(I))
					If strErrore <> "" Then
						Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129473503899841236, strErrore)))
					End If
				End If
			Next I
			If strBuon = "" Then
				strErrore = "Attenzione!" & vbNewLine & _
							"Non esistono righe, tra quelle selezionate, NON impegnate e NON scaricate per la generazione degli impegni." & vbNewLine & _
							"Operazione annullata."
				Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129478430220937500, strErrore)))
				Return False
			End If

			' Drops the trailing ", ", so "3, 7, " becomes "3, 7", ready for the IN (...) filter
			' used when the body rows are built.
			strBuon = Mid(strBuon, 1, Len(strBuon) - 2)

			'se non ho materiali non impegnati ed
			'e non ho materiali non scaricati esco senza salvare
			If Me.dsShared.Tables("RICAMBI").Select("ri_genimp = 'N' AND ri_scamat = 'N'").Length = 0 Then
				strErrore = "Attenzione!" & vbNewLine & _
							"L'Attività corrente '|" & NTSCStr(Me.dsShared.Tables("ATTIVIT").Rows(0).Item("ap_codattp")) & "|'" & vbNewLine & _
							"NON possiede ricambi dai quali generare un impegno." & vbNewLine & _
							"Generazione impegno non possibile."
				Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129478430723125000, strErrore)))
				Return False

			Else
				' Status C or Z needs a non-empty op_datchiu; empty text counts as missing and
				' aborts before any order exists.
				Dim strStatus As String = NTSCStr(Me.dsShared.Tables("NNCHIAM").Rows(0).Item("op_status"))
				'se lo status della chiamata è di tipo Chiuso o Fatturata allora
				'la data chiusura è obbligatoria
				If strStatus = "C" OrElse _
					 strStatus = "Z" Then

					If NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_datchiu")) = "" Then
						strErrore = "Attenzione!" & vbNewLine & _
												"Se lo status della chiamata è '|" & DecodificaStatus(NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_status"))) & "|'" & vbNewLine & _
												"La data di chiusura è obbligatoria."

						Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129473524770392744, strErrore)))
						Return False
					End If
				End If
			End If


			strPorto = ""

			' Becomes True when an added row's article has ar_gescomm = 'S' while the call has no
			' op_commeca. It only triggers a warning, and only after a successful save.
			bSetCont = False

			'prendo delle variabili che devo sempre lasciare
			nTcontro = nContropPeve
			' These three start from the Peve defaults and are replaced only when the document
			' type has tb_new506 = 'S'.
			nTmagazz = nMagazPeve
			nCaustra = nCaustraPeve

			If aRrisu.Length = 0 Then
				strErrore = "Attenzione!" & vbNewLine & _
							"Non sono state selezionate righe per l'impegno dei materiali." & vbNewLine & _
							"Operazione annullata."
				Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129473529949340022, strErrore)))
				Return False
			End If

			'salvo i parametri globali 
			bRiportaNote1CF = NTSCInt(oCldGchi.GetSettingBus("BSORGSOR", "OPZIONI", ".", "RiportaNote1CF", "0", " ", "0")) <> 0
			bRiportaNote2CF = NTSCInt(oCldGchi.GetSettingBus("BSORGSOR", "OPZIONI", ".", "RiportaNote2CF", "0", " ", "0")) <> 0
			bUsaMagStockArticolo = NTSCInt(oCldGchi.GetSettingBus("BSORGSOR", "OPZIONI", ".", "UsaMagStockArticolo", "0", " ", "0")) <> 0
			bAbilitaPromo = NTSCInt(oCldGchi.GetSettingBus("OPZIONI", ".", ".", "Abilita_Promozioni", "0", " ", "0")) <> 0

			'Rileggo i dati del conto anagrafica scarico 
			oCldGchi.ValCodiceDb(lContoScarico.ToString, strDittaCorrente, "ANAGRA", "N", "", dttTabcata, "", "", "")
			' The return value of ValCodiceDb is ignored here, so an empty table is what signals a
			' missing account.
			If dttTabcata.Rows.Count = 0 Then
				strErrore = "Attenzione!" & vbNewLine & _
										"Il conto scarico '|" & lContoScarico & "|'" & vbNewLine & _
										"indicato in 'Personalizzazione Customer Service' è inesistente." & vbNewLine & _
										"Creazione nuovo impegno non possibile."

				Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129473531729650120, strErrore)))
				Return False
			End If

			' All an_ fields must be read before the document-type lookup below reuses dttTabcata
			' and replaces the registry row.
			nCodDest = NTSCInt(dttTabcata.Rows(0).Item("an_destin"))
			nAgcontrop = NTSCInt(dttTabcata.Rows(0).Item("an_agcontrop"))
			'carico il listino 
			nListino = DirectCast(oCleComm, CLELBMENU).RitornaListinoDaAnagraDestdiv(strDittaCorrente, _
																							NTSCInt(dttTabcata.Rows(0).Item("an_conto")), _
																							nCodDest)
			nCodese = NTSCInt(dttTabcata.Rows(0).Item("an_codese"))
			' The exemption is checked only when the code, the declaration number and the expiry
			' are all present.
			If nCodese <> 0 And Trim(NTSCStr(dttTabcata.Rows(0).Item("an_numdic"))) <> "" And NTSCStr(dttTabcata.Rows(0).Item("an_scaddic")) <> "" Then

				'Se trovo un codice di esenzione iva sulla scheda dell'anagrafica controllo se il codice è ancora valido
				oCldGchi.ValCodiceDb(nCodese.ToString, strDittaCorrente, "TABCIVA", "N", "", dttTabiva, "", "", "")
				If dttTabiva.Rows.Count > 0 Then
					' A warning is raised only for a zero-rate code whose declaration expiry
					' precedes the new document date. The run continues and nCodese is still
					' copied to et_codese.
					If NTSCInt(dttTabiva.Rows(0).Item("tb_aliq")) = 0 And NTSCDate(dttTabcata.Rows(0).Item("an_scaddic")) < NTSCDate(strNuofData) Then
						strErrore = "Attenzione!" & vbNewLine & _
												"Sul conto scarico è ancora presente un codice di esenzione (|" & _
														nCodese & "|)," & _
												"mentre la data scadenza della dichiarazione intenti (|" & NTSCStr(dttTabcata.Rows(0).Item("an_scaddic")) & "|) è antecedente alla data del nuovo impegno che si vuole creare."
						Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129478430330312500, strErrore)))
					End If
				End If

				dttTabiva.Clear()
			End If

			nCodgrup = NTSCInt(dttTabcata.Rows(0).Item("an_codtpbf"))
			nAgente1 = NTSCInt(dttTabcata.Rows(0).Item("an_agente"))
			nAgente2 = NTSCInt(dttTabcata.Rows(0).Item("an_agente2"))
			nAbi = NTSCInt(dttTabcata.Rows(0).Item("an_abi"))
			nCab = NTSCInt(dttTabcata.Rows(0).Item("an_cab"))
			strBanc1 = NTSCStr(dttTabcata.Rows(0).Item("an_banc1"))
			strBanc2 = NTSCStr(dttTabcata.Rows(0).Item("an_banc2"))
			nPagame = NTSCInt(dttTabcata.Rows(0).Item("an_codpag"))
			strPorto = NTSCStr(dttTabcata.Rows(0).Item("an_porto"))
			nCodbanc = NTSCInt(dttTabcata.Rows(0).Item("an_codbanc"))

			'Riporto le note sul cliente se lo prevede il customer service.
			If bRiportaNote1CF And Trim(NTSCStr(dttTabcata.Rows(0).Item("an_note"))) <> "" Then strNote = NTSCStr(dttTabcata.Rows(0).Item("an_note"))
			' With both options on and both notes filled, an_note2 wins because it is assigned
			' second.
			If bRiportaNote2CF And Trim(NTSCStr(dttTabcata.Rows(0).Item("an_note2"))) <> "" Then strNote = NTSCStr(dttTabcata.Rows(0).Item("an_note2"))

			'se trovo una destinazione diversa ricerco i vettori e gli agenti associati 
			If nCodDest > 0 Then
				' A found destination overrides the agents only with positive values, while the
				' carriers are copied as they are, zero included. Without a destination, nVett1
				' and nVett2 stay 0.
				oCldGchi.GetDestdiv(strDittaCorrente, lContoScarico, nCodDest, dstUbicazDestinaz)
				If dstUbicazDestinaz.Tables("DESTDIV").Rows.Count > 0 Then
					'carico gli agenti associati alla destinazione diversa se ce ne sono
					If NTSCInt(dstUbicazDestinaz.Tables("DESTDIV").Rows(0).Item("dd_agente")) > 0 Then nAgente1 = NTSCInt(dstUbicazDestinaz.Tables("DESTDIV").Rows(0).Item("dd_agente"))
					If NTSCInt(dstUbicazDestinaz.Tables("DESTDIV").Rows(0).Item("dd_agente2")) > 0 Then nAgente2 = NTSCInt(dstUbicazDestinaz.Tables("DESTDIV").Rows(0).Item("dd_agente2"))
					'carico i vettori associati alla destinazione diversa se ce ne sono
					nVett1 = NTSCInt(dstUbicazDestinaz.Tables("DESTDIV").Rows(0).Item("dd_vett"))

					nVett2 = NTSCInt(dstUbicazDestinaz.Tables("DESTDIV").Rows(0).Item("dd_vett2"))
				End If
			End If

			'faccio un controllo sul tipo bolla
			If oCldGchi.ValCodiceDb(NTSCStr(nCodgrup), strDittaCorrente, "TABTPBF", "N", "", dttTabcata, "", "", "") Then
				'se il nuovo 506 è attivo
				If NTSCStr(dttTabcata.Rows(0).Item("tb_new506")) = "S" Then
					nTcontro = NTSCInt(dttTabcata.Rows(0).Item("tb_tcontro"))
					nTmagazz = NTSCInt(dttTabcata.Rows(0).Item("tb_tmagazz"))
					nCaustra = NTSCInt(dttTabcata.Rows(0).Item("tb_tcautra"))
				End If
			End If


			'carico la percentuale di sconto 
			If oCldGchi.ValCodiceDb(NTSCStr(nPagame), strDittaCorrente, "TABPAGA", "N", "", dttTabcata, "", "", "") Then dblScont = NTSCDec(dttTabcata.Rows(0).Item("tb_scopaga"))

			' The event lets the client collect the new document data. After it returns the code
			' reads bNuofAnnullato, nNuofAnno, strNuofSerie and strNuofData, and a cancel returns
			' False before the order object is touched.
			Me.nNuofTipo = 2
			Me.ThrowRemoteEvent(New NTSEventArgs("NUOVAOFFE:", ""))
			If bNuofAnnullato Then Return False

			' The ByRef parameters hand the chosen year, series and number back to the caller.
			nAnno = nNuofAnno
			strSerie = strNuofSerie
			' The number is first read for the current year; it is read again further down if the
			' chosen year differs.
			lNumord = oCldGchi.LegNuma(strDittaCorrente, "#", strSerie, NTSCDate(Now.ToShortDateString).Year, True)

			'In caso il documento sia gestito con tco determino anno e stagionalita
			If bModTCO Then
				bBusAbilitaTCOrecent = NTSCInt(oCldGchi.GetSettingBus("BSORGSOR", "OPZIONI", ".", "AttivaRecentTCO", "0", " ", "0")) <> 0
				If bBusAbilitaTCOrecent Then
					nBusTcoAnno = NTSCInt(oCldGchi.GetSettingBus("BSORGSOR", "RECENT", ".", "AnnoTCO", "0", " ", "0"))
					nBusTcoStag = NTSCInt(oCldGchi.GetSettingBus("BSORGSOR", "RECENT", ".", "CodstagTCO", "0", " ", "0"))
				End If
				' The year falls back to the new document's year. The season falls back to the
				' first TABSTAG code and stays 0 if that table is empty.
				If nBusTcoAnno = 0 Then nBusTcoAnno = NTSCDate(strNuofData).Year
				If nBusTcoStag = 0 Then
					oCldGchi.GetFirstCodstag(strDittaCorrente, dstUbicaz)
					If dstUbicaz.Tables("TABSTAG").Rows.Count > 0 Then nBusTcoStag = NTSCInt(dstUbicaz.Tables("TABSTAG").Rows(0).Item("tb_codstag"))
				End If
			End If


			' The order object is created on first use; a failed initialisation returns False.
			If oCleGsor Is Nothing Then If Not InitOrGsor() Then Return False

			' The header row created here is dttET row 0, the one the With block fills.
			oCleGsor.NuovoOrdine(strDittaCorrente, "#", NTSCDate(Now.ToShortDateString).Year, strSerie, lNumord)
			oCleGsor.bInNuovoDocSilent = True
			With oCleGsor.dttET.Rows(0)
				' If the current year is N and the user picked N-1, the number is re-read for N-1
				' and written into et_numdoc and et_anno. lNumord is updated too, so the later
				' linking and reversal use the right number.
				If nAnno <> NTSCDate(Now.ToShortDateString).Year Then
					lNumord = oCldGchi.LegNuma(strDittaCorrente, "#", strSerie, nAnno, True)
					.Item("et_numdoc") = lNumord
					.Item("et_anno") = nAnno
				End If
				.Item("et_conto") = lContoScarico
				.Item("et_tipobf") = nCodgrup
				.Item("et_magaz") = nTmagazz
				.Item("et_codese") = nCodese
				.Item("et_datdoc") = NTSCDate(strNuofData)
				' Line breaks become spaces first, then the text is cut to 50 characters; a
				' 60-character reference keeps its first 50.
				If NTSCStr(Me.dsShared.Tables("NNCHIAM").Rows(0).Item("xx_codlead")).Replace(vbNewLine, " ").Length > 50 Then
					.Item("et_riferim") = NTSCStr(Me.dsShared.Tables("NNCHIAM").Rows(0).Item("xx_codlead")).Replace(vbNewLine, " ").Substring(0, 50)
				Else
					.Item("et_riferim") = NTSCStr(Me.dsShared.Tables("NNCHIAM").Rows(0).Item("xx_codlead")).Replace(vbNewLine, " ")
				End If

				.Item("et_codpaga") = nPagame
				.Item("et_datapag") = NTSCDate(strNuofData)
				.Item("et_datcons") = NTSCDate(strNuofData)
				.Item("et_codagen") = nAgente1
				.Item("et_listino") = nListino
				.Item("et_controp") = nTcontro
				.Item("et_scopag") = dblScont
				.Item("et_vettor") = nVett1
				.Item("et_caustra") = nCaustra
				.Item("et_porto") = strPorto
				.Item("et_coddest") = nCodDest
				.Item("et_codagen2") = nAgente2

				'Se la relativa opzione prevede il riporto delle note sul cliente allora le riporto.
				.Item("et_note") = strNote

				.Item("et_codcena") = NTSCInt(Me.dsShared.Tables("NNCHIAM").Rows(0).Item("op_codcena"))
				.Item("et_commeca") = NTSCInt(Me.dsShared.Tables("NNCHIAM").Rows(0).Item("op_commeca"))
				.Item("et_codcfam") = NTSCStr(Me.dsShared.Tables("NNCHIAM").Rows(0).Item("op_codcfam"))

				.Item("et_abi") = nAbi
				.Item("et_cab") = nCab
				.Item("et_banc1") = strBanc1
				.Item("et_banc2") = strBanc2
				.Item("et_ultagg") = NTSCDate(strNuofData)
				.Item("et_vettor2") = nVett2
				.Item("et_codbanc") = nCodbanc
				.Item("et_opnome") = oApp.User.Nome
				.Item("et_annotco") = nBusTcoAnno
				.Item("et_codstag") = nBusTcoStag

				' Ties the header to the originating call and to the activity in ATTIVIT row 0.
				.Item("et_codchia") = lCodchia
				.Item("et_codattp") = NTSCInt(Me.dsShared.Tables("ATTIVIT").Rows(0).Item("ap_codattp"))

			End With
			'ciclo le righe del ricambi 
			aRrisu = Me.dsShared.Tables("RICAMBI").Select("ri_genimp = 'N' AND ri_scamat = 'N' " & _
																								 " AND ri_codrica IN (" & strBuon & ")", "ri_codrica")
			' Rows are re-selected from the whole table, limited to the strBuon codes and sorted
			' by ri_codrica. Body rows therefore follow code order, not selection order.
			For I = 0 To aRrisu.Length - 1
				oCldGchi.ValCodiceDb(NTSCStr(aRrisu(I).Item("ri_codart")), strDittaCorrente, "ARTICO", "S", "", dttArtico, "", "", "")
				If dttArtico.Rows.Count = 0 Then
					' An article that no longer resolves is skipped without a message.
					Continue For
				End If
				If NTSCStr(dttArtico.Rows(0).Item("ar_gescomm")) = "S" And _
					 NTSCInt(dsShared.Tables("NNCHIAM").Rows(0).Item("op_commeca")) = 0 Then
					'se in tabcata trovo il campo gescomm = 'S' 
					'e in chiamata non trovo la commessa allora impostata la variabile 
					'dove c'è materiale da impegnare senza commessa 
					bSetCont = True
				End If
				' The row's warehouse is replaced by ar_magstock only when the option is on, the
				' value is nonzero and it exists in TABMAGA.
				nMagazz = NTSCInt(aRrisu(I).Item("RI_CODMAGA"))

				'Se il parametro è abilitato uso sempre il magazzino associato all'articolo da impegnare.
				If bUsaMagStockArticolo And Not NTSCInt(dttArtico.Rows(0).Item("ar_magstock")) = 0 AndAlso _
					oCldGchi.ValCodiceDb(NTSCStr(dttArtico.Rows(0).Item("ar_magstock")), strDittaCorrente, "TABMAGA", "N", "", Nothing, "", "", "") = True Then nMagazz = NTSCInt(dttArtico.Rows(0).Item("ar_magstock"))

				nContoca = NTSCInt(aRrisu(I).Item("RI_CONTOCA"))

				' Bit 128 of the company's extra modules decides the counterpart source. When it
				' is set, the row's ri_contropco is used directly; otherwise nControp comes
				' through RitornaContropartitaCentro from the document type, article, agent
				' counterpart and RI_CONTROP.
				If (ModuliSupDittaDitt(strDittaCorrente) And 128) <> 0 Then
					nControp = NTSCInt(aRrisu(I).Item("ri_contropco"))
				Else
					RitornaContropartitaCentro(nCodgrup, NTSCStr(aRrisu(I).Item("RI_CODART")), nAgcontrop, "#", NTSCInt(aRrisu(I).Item("RI_CONTROP")), nControp)
				End If
				'carico l'ubicazione dell'articolo 
				strUbicaz = " "
				' The location is looked up in ARTMAGA for the chosen warehouse first, then in
				' ar_ubicaz. It stays a single space when the article does not manage locations or
				' nothing is found.
				If NTSCStr(dttArtico.Rows(0).Item("ar_gesubic")) = "S" Then
					'Controllo l'ubicazione nel magazzino associato all'articolo.
					'Se non la trovo controllo quella presente sull'articolo.
					oCldGchi.GetUbicazFromArtmaga(strDittaCorrente, NTSCStr(aRrisu(I).Item("ri_codart")), nMagazz, dstUbicazDestinaz)

					If dstUbicazDestinaz.Tables("ARTMAGA").Rows.Count > 0 Then
						If NTSCStr(dstUbicazDestinaz.Tables("ARTMAGA").Rows(0).Item("am_ubicaz")) <> "" Then strUbicaz = NTSCStr(dstUbicazDestinaz.Tables("ARTMAGA").Rows(0).Item("am_ubicaz"))
					End If
					If Trim(strUbicaz) = "" Then
						If NTSCStr(dttArtico.Rows(0).Item("ar_ubicaz")) <> "" Then strUbicaz = NTSCStr(dttArtico.Rows(0).Item("ar_ubicaz"))
					End If
					If strUbicaz = "" Then strUbicaz = " "
				End If

				' The phase is 0 when ar_gesfasi = 'N', otherwise ar_ultfase. A failure returns
				' False without a client message.
				If Not oCleGsor.AggiungiRigaCorpo(False, NTSCStr(aRrisu(I).Item("ri_codart")), NTSCInt(IIf(NTSCStr(dttArtico.Rows(0).Item("ar_gesfasi")) = "N", 0, NTSCInt(dttArtico.Rows(0).Item("ar_ultfase")))), 0, nCausale, nMagazz) Then
					' The rows already linked to this order are unlinked, as when its save fails.
					oCldGchi.AggiornaStornaNnRicambiRirerimImpegno(strDittaCorrente, nAnno, strSerie, lNumord, strBuon, Me.dsShared)
					Return False
				End If
				' The row just added by AggiungiRigaCorpo is the last one in dttEC.
				With oCleGsor.dttEC.Rows(oCleGsor.dttEC.Rows.Count - 1)
					.Item("ec_datcons") = NTSCDate(strNuofData)
					.Item("ec_fase") = IIf(NTSCStr(dttArtico.Rows(0).Item("ar_gesfasi")) = "N", 0, NTSCStr(dttArtico.Rows(0).Item("ar_ultfase")))
					.Item("ec_unmis") = NTSCStr(aRrisu(I).Item("ri_unmis"))
					.Item("ec_descr") = NTSCStr(aRrisu(I).Item("ri_descr"))
					.Item("ec_desint") = NTSCStr(aRrisu(I).Item("ri_desint"))
					.Item("ec_quant") = NTSCDec(aRrisu(I).Item("ri_quant"))
					.Item("ec_prezzo") = NTSCDec(aRrisu(I).Item("ri_prezzo"))
					' The spare part's VAT code is used only when AggiungiRigaCorpo left ec_codiva
					' at zero.
					If NTSCInt(.Item("ec_codiva")) = 0 Then .Item("ec_codiva") = NTSCDec(aRrisu(I).Item("ri_codiva"))
					' Notes are dropped for articles whose ar_pesoca is 1.
					.Item("ec_note") = NTSCStr(IIf(NTSCInt(dttArtico.Rows(0).Item("ar_pesoca")) <> 1, NTSCStr(aRrisu(I).Item("ri_note")), ""))
					.Item("ec_controp") = nControp

					.Item("ec_contocontr") = NTSCInt(aRrisu(I).Item("ri_contoca"))

					'Gestione della famiglia commerciale che si porta dietro nella riga dell'ordine
					If NTSCStr(aRrisu(I).Item("ri_codcfam")).Trim <> "" Then
						.Item("ec_codcfam") = aRrisu(I).Item("ri_codcfam")
					ElseIf NTSCStr(Me.dsShared.Tables("NNCHIAM").Rows(0).Item("op_codcfam")).Trim <> "" Then
						.Item("ec_codcfam") = Me.dsShared.Tables("NNCHIAM").Rows(0).Item("op_codcfam")
					End If

					.Item("ec_commeca") = NTSCInt(dsShared.Tables("NNCHIAM").Rows(0).Item("op_commeca"))
					.Item("ec_valore") = NTSCDec(aRrisu(I).Item("ri_valore"))

					.Item("ec_contocontr") = nContoca

					If NTSCInt(aRrisu(I).Item("ri_codcena")) <> 0 Then
						.Item("ec_codcena") = aRrisu(I).Item("ri_codcena")
					ElseIf NTSCInt(Me.dsShared.Tables("NNCHIAM").Rows(0).Item("op_codcena")) <> 0 Then
						.Item("ec_codcena") = dsShared.Tables("NNCHIAM").Rows(0).Item("op_codcena")
					End If

					.Item("ec_flkit") = NTSCStr(dttArtico.Rows(0).Item("ar_tipokit"))
					' An empty serial is stored as a single space.
					.Item("ec_matric") = IIf(NTSCStr(aRrisu(I).Item("ri_matric")) = "", " ", NTSCStr(aRrisu(I).Item("ri_matric"))).ToString
					.Item("ec_ubicaz") = strUbicaz
					.Item("ec_ultagg") = NTSCDate(strNuofData)
				End With

				' Links the spare-part row to this order line using the ec_riga of the row just
				' filled. It runs before the save so that a failed save can be undone by the
				' reversal call.
				oCldGchi.AggiornaNnRicambiRirerimImpegno(strDittaCorrente, nAnno, strSerie, lNumord, NTSCInt(Me.oCleGsor.dttEC.Rows(Me.oCleGsor.dttEC.Rows.Count - 1).Item("ec_riga")), aRrisu(I), Me.dsShared)
			Next

			oCleGsor.bProgrCambiato = False
			' On a failed save every link for the strBuon codes is reversed before the client is
			' told.
			If Not oCleGsor.SalvaOrdine("N") Then
				oCldGchi.AggiornaStornaNnRicambiRirerimImpegno(strDittaCorrente, nAnno, strSerie, lNumord, strBuon, Me.dsShared)
				strErrore = "Attenzione!" & vbNewLine & _
										"Non sono state inserite righe valide." & vbNewLine & _
										"Creazione documento annullata."

				Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129663692965146485, strErrore)))
				Return False
			End If

			' Runs only after a successful save.
			SalvaRecent()

			' The warning does not change the result; the function still returns True. The number
			' is shown as, for example, 15/A for lNumord 15 and series "A", or just 15 with a
			' blank series.
			If bSetCont = True Then
				'se ho righe dove c'è materiale da impegnare senza
				'commessa avviso nella msgbox altrimenti vado avanti 
				strErrore = "Attenzione!" & vbNewLine & _
										"Esistono righe nel corpo dell'impegno appena creato " & _
										"n.|'" & lNumord & NTSCStr(IIf(Trim(strSerie) <> "", "/" & strSerie, "")) & "'| " & _
										"del |'" & NTSCStr(nAnno) & "'|" & vbNewLine & _
										"nelle quali non è stato indicato un numero di commessa valido." & vbNewLine

				Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129478430108906250, strErrore)))
			End If

			Return True

		Catch ex As Exception
			' Links are reversed only when the order object exists, codes were collected and at
			' least one body row was added. Errors from the reversal are swallowed so that the
			' original exception is the one reported.
			If Not oCleGsor Is Nothing And Not strBuon.Trim = "" Then
				If oCleGsor.dttEC.Rows.Count > 0 Then
					Try

						oCldGchi.AggiornaStornaNnRicambiRirerimImpegno(strDittaCorrente, nAnno, strSerie, lNumord, strBuon, Me.dsShared)
					Catch
					End Try
				End If
			End If

			' GestErrorCallThrow decides whether the error is rethrown as NTSException or sent to
			' the client as an event.
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
			End If
		Finally
			' Runs on every exit, early returns included, so bHasChanges is True even when nothing
			' was created.
			bHasChanges = True
		End Try

		' Reached only after the Catch block reports the error without rethrowing.
		Return False
	End Function
#End Region


End Class
