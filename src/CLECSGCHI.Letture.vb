' Loads data for a call record and proposes its contract number. Most methods are thin wrappers
' that pass the current company code (strDittaCorrente) to the data object oCldGchi. Some also
' pass class state such as lConclpriv, lCodchia or the shared dataset dsShared, so that state must
' be set up first. Each wrapper reports success through its return value, and all of them share
' one error pattern. PropostaIDContratto drives a longer flow: it looks up contracts through four
' data-layer queries and asks the user to confirm through MSG_YESNO remote events. It then writes
' op_numcontr and op_codtchi back into the row being edited.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports System.Data.SqlClient

Partial Public Class CLECSGCHI
	Inherits CLE__BASE
	
	''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	''' Note.....: Ritorna un dataset filtrato sull'ID
	''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	Public Overridable Function GetNnprepag(ByVal lPrepagato As Integer, ByRef ds As DataSet) As Boolean
		' ds is ByRef, so the data layer can fill or replace the caller's dataset; the method
		' returns True only if that call does not throw.
		Try
			oCldGchi.GetNnprepag(strDittaCorrente, lPrepagato, ds)
			
			GetNnprepag = True
		Catch Err As Exception
			' Shared error handling: when GestErrorCallThrow says so, the error is wrapped and
			' rethrown as NTSException; otherwise it is reported through a remote event and the
			' function exits with its default result (False here).
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
				Exit Function
			End If
		End Try
		
	End Function
	
	Public Overridable Function GetConto(ByVal stredCodlead As String, ByRef ds As DataSet) As Boolean
		Try
			' Besides the company and lead code, the class field lConclpriv is passed, so its
			' current value shapes the lookup.
			oCldGchi.GetConto(strDittaCorrente, stredCodlead, lConclpriv, ds)
			
			GetConto = True
		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
				Exit Function
			End If
		End Try
		
	End Function
	
	Public Overridable Function GetTabanaz(ByRef ds As DataSet) As Boolean
		Try
			oCldGchi.GetTabanaz(strDittaCorrente, ds)
			
			GetTabanaz = True
		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
				Exit Function
			End If
		End Try
		
	End Function
	
	Public Overridable Function GetMatricole(ByRef ds As DataSet, ByVal strTmp As String) As Boolean
		Try
			' The data-layer signature takes the filter string before the dataset, in reverse
			' order to this method's parameters.
			oCldGchi.GetMatricole(strDittaCorrente, strTmp, ds)
			
			GetMatricole = True
		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
				Exit Function
			End If
		End Try
		
	End Function
	
	Public Overridable Function CercaLead(ByVal strTipoTmp As String, ByVal lContoTmp As Integer, ByVal lCoddestTmp As Integer) As Integer
		Dim sModDitt As Integer
		Dim sModDittExt As Integer
		
		Try
			
			' The company's module flags are read fresh on every call and passed through, so the
			' lead search depends on which modules the current company has enabled.
			sModDitt = ModuliDittaDitt(strDittaCorrente)
			sModDittExt = ModuliExtDittaDitt(strDittaCorrente)
			
			' Returns the lead code found by the data layer; on a handled error the result stays
			' at the Integer default of 0.
			CercaLead = oCldGchi.CercaLeadDaConto(strDittaCorrente, strTipoTmp, lContoTmp, lCoddestTmp, sModDitt, sModDittExt)
		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
				Exit Function
			End If
		End Try
		
	End Function
	
	Public Overridable Function GetOfferte(ByRef ds As DataSet) As Boolean
		Try
			oCldGchi.GetOfferte(strDittaCorrente, ds)
			
			GetOfferte = True
		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
				Exit Function
			End If
		End Try
		
	End Function
	
	Public Overridable Function GetQueryOfferteDaAgganciare(ByVal lCodlead As Integer) As String
		' Preset to an empty string so a handled error returns "" rather than a partial query;
		' unlike its siblings, this data call takes no company code.
		GetQueryOfferteDaAgganciare = ""
		Try
			GetQueryOfferteDaAgganciare = oCldGchi.GetQueryOfferteDaAgganciare(lCodlead)
		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
				Exit Function
			End If
		End Try
	End Function
	
	Public Overridable Function UpdateOfferta(ByVal lCodattpTEMP As Integer, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal lVers As Integer) As Boolean
		Try
			' Uses the class fields lCodchia and dsShared along with the given year, series,
			' number and version, so both fields must hold the current call before this runs.
			oCldGchi.UpdateOfferta(strDittaCorrente, lCodattpTEMP, lCodchia, nAnno, strSerie, lNumord, lVers, dsShared)
			UpdateOfferta = True
		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
				Exit Function
			End If
		End Try
	End Function
	
	Public Overridable Function GetLeads(ByVal stredOp_codlead As String, ByRef ds As DataSet) As Boolean
		Try
			oCldGchi.GetLeads(strDittaCorrente, stredOp_codlead, ds)
			
			GetLeads = True
		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
				Exit Function
			End If
		End Try
	End Function
	
	Public Overridable Function InsertTtnnchimat(ByVal dtrTmp As DataRow) As Boolean
		Dim dtrNew As DataRow
		
		Try
			
			' Duplicate guard: if NNCHIMAT already holds a row with the same serial and article,
			' nothing is added, yet the method still returns True; CStrSQL quotes the values for
			' the DataTable filter expression.
			If dsShared.Tables("NNCHIMAT").Select("cm_matric = " & CStrSQL(dtrTmp("rl_matric")) & " AND cm_codart = " & CStrSQL(dtrTmp("rl_codart"))).Length = 0 Then
				dsShared.Tables("NNCHIMAT").Rows.Add(dsShared.Tables("NNCHIMAT").NewRow)
				' The freshly added row is the last one in the table, so it is fetched by Count -
				' 1.
				dtrNew = dsShared.Tables("NNCHIMAT").Rows(dsShared.Tables("NNCHIMAT").Rows.Count - 1)
				dtrNew.Item("codditt") = strDittaCorrente
				dtrNew.Item("cm_codchia") = lCodchia
				dtrNew.Item("cm_matric") = NTSCStr(dtrTmp("rl_matric"))
				dtrNew.Item("cm_ultagg") = Date.Now
				dtrNew.Item("cm_opnome") = oApp.User.Nome
				dtrNew.Item("cm_codart") = NTSCStr(dtrTmp("rl_codart"))
				dtrNew.Item("cm_note") = NTSCStr(dtrTmp("rl_note"))
				dtrNew = Nothing
				
				' AcceptChanges marks every pending change in NNCHIMAT as Unchanged, including
				' this new row.
				dsShared.Tables("NNCHIMAT").AcceptChanges()
			End If
			
			InsertTtnnchimat = True
		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
				Exit Function
			End If
		End Try
		
	End Function
	
	''' <summary>
	''' bDaMatric1 tells which column is changing: True means e.ProposedValue is the new serial
	''' op_matric1, False means it is the new lead op_codlead, and the other value is read from the
	''' row. Returns True when the proposal flow completes and False when it stops early or the user
	''' declines.
	''' </summary>
	Public Overridable Function PropostaIDContratto(ByVal bDaMatric1 As Boolean, ByVal e As DataColumnChangeEventArgs) As Boolean
		Dim dsTmp As DataSet
		Dim nConto As Integer
		Dim nCoddest As Integer
		Dim strMsgTmp As String = ""
		Dim evMsgTmp As NTSEventArgs = Nothing
		Dim strMatric1 As String = ""
		Dim strOP_CODLEAD As String = ""
		Dim strStatusContratto As String
		Dim bDataDisdettaUguale As Boolean
		
		Try
			nConto = 0
			nCoddest = 0
			dsTmp = Nothing
			
			If bDaMatric1 Then
				strMatric1 = e.ProposedValue.ToString()
				strOP_CODLEAD = NTSCStr(e.Row("op_codlead"))
			Else
				strMatric1 = NTSCStr(e.Row("op_matric1"))
				strOP_CODLEAD = e.ProposedValue.ToString()
			End If
			' Outside insert mode the proposal runs only for call type 9999; any other type in
			' edit mode returns False at once.
			If strEditMode <> "I" And NTSCInt(e.Row("op_codtchi")) <> 9999 Then
				PropostaIDContratto = False
				Exit Function
			End If
			
			'INTERVENTO ASSISTENZA SPOT
			If NTSCInt(strOP_CODLEAD) = 0 Or NTSCInt(e.Row("op_numcontr")) <> 0 Then
				' Reached when no lead is set or the row already carries a contract number, so an
				' existing number is never replaced here.
				PropostaIDContratto = False
				Exit Function
			End If
			' Account and destination come from the first NNCHIAM row of dsShared, not from e.Row;
			' an empty table would raise an error, handled by the catch block.
			nConto = NTSCInt(dsShared.Tables("NNCHIAM").Rows(0).Item("op_conto"))
			nCoddest = NTSCInt(dsShared.Tables("NNCHIAM").Rows(0).Item("op_coddest"))
			If nConto = 0 Then
				PropostaIDContratto = False
				Exit Function
			End If
			
			If Trim(strMatric1) <> "" Then
				If Trim(NTSCStr(e.Row("op_codart"))) <> "" And Trim(strMatric1) <> "" Then
					'Cerco prima il contratto indicato (A PARITA' DI CODART)
					Call oCldGchi.PropostaIDContratto(strDittaCorrente, NTSCStr(e.Row("op_datchia")), NTSCStr(e.Row("op_codart")), strMatric1, dsTmp)
					' A passive contract found for this article and serial only triggers an
					' informational message; the flow carries on.
					If dsTmp.Tables("NNCONTRAS").Rows.Count > 0 Then
						strMsgTmp = oApp.Tr(Me, 129503748555559663, "Attenzione!" & vbNewLine & _
											"Su questo apparecchio è presente il contratto n.'|" & NTSCStr(dsTmp.Tables("NNCONTRAS").Rows(0).Item("nnc_numcontr")) & "|' di tipo passivo.")
						'NOTA:
						'se esiste già ON-THE-FLY in questa fase devo segnalarlo senza annullarlo,
						'l'operatore verifica in case-by-case se il passivo è comunque 
						'da prendere in considerazione oppure può essere trascurato
						'aiuta operatore a scegliere se deve cmq essere gestito DACO o Preventivo
						Me.ThrowRemoteEvent(New NTSEventArgs("", strMsgTmp))
					End If
				End If
				' dsTmp is reused, and this query replaces any earlier result; only the first
				' returned row is examined from here on.
				Call oCldGchi.PropostaIDContratto2(strDittaCorrente, NTSCStr(e.Row("op_datchia")), NTSCStr(e.Row("op_codart")), strMatric1, nConto, dsTmp)
				If dsTmp.Tables("NNCONTRAS").Rows.Count > 0 Then
					strStatusContratto = NTSCStr(dsTmp.Tables("NNCONTRAS").Rows(0).Item("nnc_status"))
					
					' A cancelled contract prompts only when its cancellation date is set and not
					' after the call date. For example, with a call on day 10, cancellation on day
					' 10 gives "uguale", day 9 gives "anteriore", and day 11 gives no prompt.
					Select Case strStatusContratto
						Case "D" 'Disdettato
							' chiesto all'utente di confermare l'inserimento del num. di contratto
							If NTSCStr(dsTmp.Tables("NNCONTRAS").Rows(0).Item("nnc_datdisd")) <> "" Then
								If NTSCDate(dsTmp.Tables("NNCONTRAS").Rows(0).Item("nnc_datdisd")) <= NTSCDate(e.Row("op_datchia")) Then
									' se data dell'actionlog uguale alla data di disdetta allora propongo un diverso messaggio
									If NTSCDate(dsTmp.Tables("NNCONTRAS").Rows(0).Item("nnc_datdisd")) = NTSCDate(e.Row("op_datchia")) Then bDataDisdettaUguale = True Else bDataDisdettaUguale = False
									strMsgTmp = "Attenzione!" & vbNewLine & _
												"Il contratto '|" & NTSCStr(dsTmp.Tables("NNCONTRAS").Rows(0).Item("nnc_numcontr")) & "|'" & vbNewLine & _
												"relativo al cliente associato a Lead corrente è stato disdettato" & vbNewLine & _
												"e la data di disdetta è " & NTSCStr(IIf(bDataDisdettaUguale, "uguale", "anteriore")) & " alla data della chiamata." & vbNewLine & _
												"Confermare ugualmente l'inserimento del numero di contratto?"
									
									evMsgTmp = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 129503758127389843, strMsgTmp))
									Call ThrowRemoteEvent(evMsgTmp)
									' Any reply other than "YES" stops the proposal and leaves
									' op_numcontr untouched.
									If evMsgTmp.RetValue <> "YES" Then
										PropostaIDContratto = False
										Exit Function
									End If
								End If
								
							End If
						Case "S" 'Sospeso
							strMsgTmp = oApp.Tr(Me, 129503758837176283, "Attenzione!" & vbNewLine & _
												"Il contratto '|" & NTSCStr(dsTmp.Tables("NNCONTRAS").Rows(0).Item("nnc_numcontr")) & "|'" & vbNewLine & _
												"relativo al cliente associato a Lead corrente è stato sospeso." & vbNewLine & _
												"Confermare ugualmente l'inserimento del numero di contratto?")
							
							evMsgTmp = New NTSEventArgs("MSG_YESNO", strMsgTmp)
							Call ThrowRemoteEvent(evMsgTmp)
							If evMsgTmp.RetValue <> "YES" Then
								PropostaIDContratto = False
								Exit Function
							End If
					End Select
					
					'METTO QUI IL CHECK  SUL BLOCCO DEL CLIENTE
					If NTSCStr(dsTmp.Tables("NNCONTRAS").Rows(0).Item("nnc_assbloc")) = "S" Then
						' The blocked-customer check runs after the status checks, whatever the
						' status was, and needs its own confirmation.
						strMsgTmp = oApp.Tr(Me, 129503759391570303, "Attenzione!" & vbNewLine & _
											"Il contratto '|" & NTSCStr(dsTmp.Tables("NNCONTRAS").Rows(0).Item("nnc_numcontr")) & "|'" & vbNewLine & _
											"relativo al cliente associato a Lead corrente risulta essere bloccato." & vbNewLine & _
											"Confermare ugualmente l'inserimento del numero di contratto?")
						evMsgTmp = New NTSEventArgs("MSG_YESNO", strMsgTmp)
						Call ThrowRemoteEvent(evMsgTmp)
						If evMsgTmp.RetValue <> "YES" Then
							PropostaIDContratto = False
							Exit Function
						End If
					End If
					
					' When the contract renewal is on a different article from the row's
					' op_codart, the user must confirm before the contract is used.
					If NTSCStr(dsTmp.Tables("NNCONTRAS").Rows(0).Item("nnr_codart")) <> NTSCStr(e.Row("op_codart")) Then
						strMsgTmp = oApp.Tr(Me, 129503759391570304, "Per la matricola |" & strMatric1 & "| è presente un rinnovo sul contratto n°|" & _
										NTSCStr(dsTmp.Tables("NNCONTRAS").Rows(0).Item("nnc_numcontr")) & _
										"| ma su articolo diverso da quello indicato nel modello (|" & NTSCStr(dsTmp.Tables("NNCONTRAS").Rows(0).Item("nnr_codart")) & _
										"|). Confermi?")
						evMsgTmp = New NTSEventArgs("MSG_YESNO", strMsgTmp)
						Call ThrowRemoteEvent(evMsgTmp)
						If evMsgTmp.RetValue <> "YES" Then
							PropostaIDContratto = False
							Exit Function
						End If
					End If
					
					' Only after every confirmation has been accepted is the first contract's
					' number written to the row.
					e.Row("op_numcontr") = NTSCStr(dsTmp.Tables("NNCONTRAS").Rows(0).Item("nnc_numcontr"))
				End If
			End If
			
			' Fallback when no serial is given: it runs only for a serial change, with an account,
			' no contract yet, and a status other than C or Z. The search uses the account, and
			' also the destination when bConsideraCoddestPerNumcontr is set.
			If Trim(strMatric1) = "" And nConto <> 0 And NTSCInt(e.Row("op_numcontr")) = 0 And bDaMatric1 And _
					NTSCStr(e.Row("op_status")) <> "C" And NTSCStr(e.Row("op_status")) <> "Z" Then
				Call oCldGchi.PropostaIDContratto3(strDittaCorrente, nConto, bConsideraCoddestPerNumcontr, nCoddest, dsTmp)
				If dsTmp.Tables("NNCONTRAS").Rows.Count > 0 Then
					' bInPropostaContratto stays True only during this assignment; the Finally
					' block resets it even if the assignment throws.
					bInPropostaContratto = True
					e.Row("op_numcontr") = NTSCStr(dsTmp.Tables("NNCONTRAS").Rows(0).Item("nnc_numcontr"))
					bInPropostaContratto = False
				End If
			End If
			
			
			'ORA il caso trattato in AfterColUpdate_op_numcontr()
			If NTSCInt(e.Row("op_numcontr")) <> 0 Then
				' The NUOVODACO event runs first; bDacoAnnullato is read right after it returns,
				' and when set the proposed number is cleared to 0.
				evMsgTmp = New NTSEventArgs("NUOVODACO:", "")
				ThrowRemoteEvent(evMsgTmp)
				If bDacoAnnullato Then
					e.Row("op_numcontr") = 0
				End If
			End If
			
			If NTSCInt(e.Row("op_numcontr")) = 0 Then 'ho DACO, controllo se è LOCAZ/ASSIST
				' With no contract number, the op_numcontr after-update logic is invoked directly,
				' with a synthesized change event proposing 0 and no sender.
				Call AfterColUpdate_op_numcontr(Nothing, New DataColumnChangeEventArgs(e.Row, e.Row.Table.Columns.Item("op_numcontr"), 0))
			End If
			
			If NTSCInt(e.Row("op_numcontr")) <> 0 Then
				' With a contract number present, its type code tb_codtchi is copied into
				' op_codtchi; if no row is found, op_codtchi keeps its value.
				Call oCldGchi.PropostaIDContratto4(strDittaCorrente, NTSCStr(e.Row("op_numcontr")), dsTmp)
				If dsTmp.Tables("NNCONTRAS").Rows.Count > 0 Then
					e.Row("op_codtchi") = NTSCStr(dsTmp.Tables("NNCONTRAS").Rows(0).Item("tb_codtchi")) ' ho trovato che si tratta di una richiesta di spot LOC/ASS
				End If
			End If
			
			PropostaIDContratto = True
			
		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
				Exit Function
			End If
		Finally
			' Resetting here keeps the flag from staying True after an exception or an early Exit
			' Function.
			bInPropostaContratto = False
		End Try
	End Function
	
	
End Class
