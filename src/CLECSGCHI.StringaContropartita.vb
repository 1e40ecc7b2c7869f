' Two independent helpers sharing one error pattern. The first turns a data row into an Italian
' warning saying an item's row will be discarded because commitment or material-movement documents
' were already generated for it. The second resolves a numeric counter-account code in stages:
' first from the TABTPBF entry keyed by nTipobf, then from the item or a caller-supplied fallback.
' At each stage it checks that the code plus lAgControp exists in TABCOVE. Both methods route
' exceptions through GestErrorCallThrow, which either rethrows them as NTSException or raises a
' remote event and returns a default.
Imports System
Imports System.Data
Partial Public Class CLECSGCHI
	Inherits CLE__BASE

	' Costruisci stringa 1
	Public Overridable Function CostruisciStringa1(ByVal dtrTmp As DataRow) As String

		Dim stringa1 As String
		Dim oDataRow As DataRow

		Try

			stringa1 = ""
			oDataRow = dtrTmp

			' Any flag value other than "N" counts as generated; when both flags are "N" nothing
			' is appended and the method returns an empty string.
			If NTSCStr(oDataRow("RI_GENIMP")) <> "N" Or NTSCStr(oDataRow("RI_SCAMAT")) <> "N" Then

				' Both flags set selects the plural verb form because two document lines will
				' follow; one flag set uses the singular.
				If NTSCStr(oDataRow("RI_GENIMP")) <> "N" And NTSCStr(oDataRow("RI_SCAMAT")) <> "N" Then
					stringa1 = "Attenzione!" + Chr(13) + Chr(10) + "Per l'articolo '" + NTSCStr(oDataRow("RI_CODART")) + "' sono già stato generati:" + Chr(13) + Chr(10)
				Else
					stringa1 = "Attenzione!" + Chr(13) + Chr(10) + "Per l'articolo '" + NTSCStr(oDataRow("RI_CODART")) + "' è già stato generato:" + Chr(13) + Chr(10)
				End If

				If NTSCStr(oDataRow("RI_GENIMP")) <> "N" Then
					' An RI_MOTIPORK code not listed appends no label, so the number follows the
					' header line directly.
					Select Case NTSCStr(oDataRow("RI_MOTIPORK"))
						Case "#"
							stringa1 = stringa1 + " . Impegno di commessa n. "
						Case "$"
							stringa1 = stringa1 + " . Ordine fornitore aperto n. "
						Case "H"
							stringa1 = stringa1 + " . Ordine di produzione n. "
						Case "O"
							stringa1 = stringa1 + " . Ordine fornitore n. "
						Case "Q"
							stringa1 = stringa1 + " . Preventivo n. "
						Case "R"
							stringa1 = stringa1 + " . Impegno cliente n. "
						Case "V"
							stringa1 = stringa1 + " . Impegno cliente aperto n. "
						Case "X"
							stringa1 = stringa1 + " . Impegno di trasferimento n. "
						Case "Y"
							stringa1 = stringa1 + " . Impegno di produzione n. "
					End Select
					' The series is added after a slash only when it is not a single space, so
					' number 12 with series "A" reads "12/A del " followed by the year, while
					' series " " gives "12 del ".
					stringa1 = stringa1 + NTSCStr(oDataRow("RI_MONUMORD")) + NTSCStr(IIf(NTSCStr(oDataRow("RI_MOSERIE")) <> " ", "/" + NTSCStr(oDataRow("RI_MOSERIE")), "")) + " del " + NTSCStr(oDataRow("RI_MOANNO")) + Chr(13) + Chr(10)
				End If

				If NTSCStr(oDataRow("RI_SCAMAT")) <> "N" Then
					' Same layout as the commitment line, keyed by RI_MMTIPORK; unlisted codes
					' again add no label.
					Select Case NTSCStr(oDataRow("RI_MMTIPORK"))
						Case "A"
							stringa1 = stringa1 + " . Fattura emessa n. "
						Case "B"
							stringa1 = stringa1 + " . D.D.T. emesso n. "
						Case "C"
							stringa1 = stringa1 + " . Corrispettivo emesso n. "
						Case "D"
							stringa1 = stringa1 + " . Fattura differita emessa n. "
						Case "E"
							stringa1 = stringa1 + " . Nota di addebito emessa n. "
						Case "F"
							stringa1 = stringa1 + " . Ricevuta fiscale emessa n. "
						Case "I"
							stringa1 = stringa1 + " . Riemissione ricevuta fiscale n. "
						Case "J"
							stringa1 = stringa1 + " . Nota di accredito ricevuta n. "
						Case "K"
							stringa1 = stringa1 + " . Fattura differita ricevuta n. "
						Case "L"
							stringa1 = stringa1 + " . Fattura immediata ricevuta n. "
						Case "M"
							stringa1 = stringa1 + " . D.D.T. ricevuto n. "
						Case "N"
							stringa1 = stringa1 + " . Nota di accredito emessa n. "
						Case "P"
							stringa1 = stringa1 + " . Fattura/ricevuta fiscale differita n. "
						Case "S"
							stringa1 = stringa1 + " . Fattura/ricevuta fiscale emessa n. "
						Case "T"
							stringa1 = stringa1 + " . Carico da produzione n. "
						Case "U"
							stringa1 = stringa1 + " . Scarico a produzione n. "
						Case "Z"
							stringa1 = stringa1 + " . Bolla di movimentazione interna n. "
					End Select
					stringa1 = stringa1 + NTSCStr(oDataRow("RI_MMNUMDOC")) + NTSCStr(IIf(NTSCStr(oDataRow("RI_MMSERIE")) <> " ", "/" + NTSCStr(oDataRow("RI_MMSERIE")), "")) + " del " + NTSCStr(oDataRow("RI_MMANNO")) + Chr(13) + Chr(10)
				End If
				' The closing sentence is added only inside the branch, so a row with both flags
				' "N" yields no text at all.
				stringa1 = stringa1 + "Pertanto la riga sarà scartata."
			End If
			oDataRow = Nothing

			Return stringa1

		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
				' In the non-throwing path, the empty return is indistinguishable from the
				' no-warning result.
				Return ""
			End If
		End Try

	End Function

	Public Overridable Function RitornaContropartitaCentro(ByVal nTipobf As Integer, _
	                                                       ByVal strCodart As String, _
	                                                       ByVal lAgControp As Integer, _
	                                                       ByVal strTipork As String, _
	                                                       ByVal nContropRicambio As Integer, _
	                                                       ByRef lControp As Integer) As Boolean

		Dim dttGen As New DataTable
		Dim dttCove As New DataTable

		Try

			' Resets the ByRef output so every path starts from 0; the True result only means no
			' exception occurred, not that an account was found.
			lControp = 0

			If nTipobf <> 0 Then

				If oCldGchi.ValCodiceDb(NTSCStr(nTipobf), _
				                        strDittaCorrente, _
				                        "TABTPBF", _
				                        "N", "", dttGen, "", "", "") Then
					' For type "#", tb_tcontro is taken unconditionally; for other types, it is
					' taken only when tb_new506 is "S".
					If strTipork = "#" Then
						lControp = NTSCInt(dttGen.Rows(0)("tb_tcontro"))
					Else
						If NTSCStr(dttGen.Rows(0)("tb_new506")) = "S" Then
							lControp = NTSCInt(dttGen.Rows(0)("tb_tcontro"))
						End If
					End If
					' The offset is kept only if the sum exists in TABCOVE. For example, base 5
					' with lAgControp 3 becomes 8 if code 8 validates, otherwise it stays 5. With
					' base 0 and offset 3, a valid code 3 is used on its own.
					If lControp + lAgControp > 0 Then
						If oCldGchi.ValCodiceDb(NTSCStr(lControp + lAgControp), _
						                        strDittaCorrente, _
						                        "TABCOVE", _
						                        "N", "", dttGen, "", "", "") Then
							lControp = lControp + lAgControp
						End If
					End If
				End If
			End If

			' The fallback also runs when nTipobf is 0, when its TABTPBF lookup fails, or when the
			' table gave 0 and no offset applied.
			If lControp = 0 Then
				Select Case strTipork
					Case "Z", "#"
						If strCodart <> "" And _
						   oCldGchi.ValCodiceDb(strCodart, _
						                        strDittaCorrente, _
						                        "ARTICO", _
						                        "S", "", dttGen, "", "", "") Then
							' ar_contros wins when nonzero; otherwise ar_controp is used, and both
							' are then offset-checked exactly as above.
							lControp = NTSCInt(IIf(NTSCInt(dttGen.Rows(0)("ar_contros")) <> 0, _
							                       NTSCInt(dttGen.Rows(0)("ar_contros")), _
							                       NTSCInt(dttGen.Rows(0)("ar_controp"))))
							If lControp + lAgControp > 0 Then
								If oCldGchi.ValCodiceDb(NTSCStr(lControp + lAgControp), _
								                        strDittaCorrente, _
								                        "TABCOVE", _
								                        "N", "", dttCove, "", "", "") Then
									lControp = lControp + lAgControp
								End If
							End If
						End If
					Case Else
						' Other types take the caller's nContropRicambio as the base before the
						' same TABCOVE offset check.
						lControp = nContropRicambio
						If lControp + lAgControp > 0 Then
							If oCldGchi.ValCodiceDb(NTSCStr(lControp + lAgControp), _
							                        strDittaCorrente, _
							                        "TABCOVE", _
							                        "N", "", dttCove, "", "", "") Then
								lControp = lControp + lAgControp
							End If
						End If
				End Select
			End If
			Return True

		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				' This branch has no Return, so the function ends with the Boolean default False.
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
			End If
		End Try

	End Function
End Class
