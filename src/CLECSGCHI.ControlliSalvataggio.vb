' Validates a call before it is saved, builds a balanced pair of PRIANA2 journal rows from one
' activity detail row, and hands call deletion to the data layer. The header checks always read
' row 0 of NNCHIAM. The activity and prepaid checks read the shared dsShared tables ATTCONSC and
' ATTCONSCD. TestPreSalvaChiamata runs its checks in a fixed order and stops at the first failure,
' calling ControllaPrepagato and then ControllaAttivitaEPrepagato. Questions to the user go out
' through ThrowRemoteEvent as MSG_YESNO events, and the handler's answer is read back from
' RetValue. Errors either become an NTSException or a remote error event, depending on
' GestErrorCallThrow.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD

Partial Public Class CLECSGCHI
    Inherits CLE__BASE

#Region " Metodi privati di Gestione CHIAMATA "

#Region " Metodi escusivi - da non chiamare direttamente "


    ''' <summary>
    ''' Draws one progressive number from the "PX" numerator and appends two rows to PRIANA2 that
    ''' share it. Row 1 is the debit on the Dare account and row 2 is the credit on the Avere
    ''' account, and each row's pa2_idrigacontrop points at the other's pa2_rigarg. When the error
    ''' is reported as an event instead of thrown, no Return runs, so the function yields the
    ''' default False.
    ''' </summary>
    Public Overridable Function SalvaChiamata_CompilaPriana2_ConOrigine_B(ByVal nCodcaca As Integer, ByVal nCodesco As Integer, ByVal lContocli As Integer, _
                                      ByVal dtrAttcd As DataRow, ByVal dtrAttconsc As DataRow, ByVal dtrConDare As DataRow, ByVal dtrConAvere As DataRow, ByRef ds As DataSet) As Boolean
        Dim nProgr As Integer = 0
        Try
            Dim PRIANA2 As DataRow
            Dim PRIANA2CtrPar As DataRow

            'Inserimento PRIANA2 - Record a Debito
            'Legge Prima Nota Numeratore Analitica e aggiorna Numeratori
            nProgr = oCldGchi.LegNuma(strDittaCorrente, "PX", " ", 0, True)
            ' AggNuma is called with the number just read by LegNuma and before any row exists, so
            ' the numerator is handled whether or not the rows below are filled successfully.
            oCldGchi.AggNuma(strDittaCorrente, "PX", " ", 0, nProgr, False, False, "", Nothing)
            ds.Tables("PRIANA2").Rows.Add(ds.Tables("PRIANA2").NewRow)
            ' The new row is found as the last row of the table, which relies on Rows.Add
            ' appending at the end.
            PRIANA2 = ds.Tables("PRIANA2").Rows(ds.Tables("PRIANA2").Rows.Count - 1)
            PRIANA2("codditt") = strDittaCorrente
            PRIANA2("pa2_progr") = nProgr
            PRIANA2("pa2_origine") = "B"
            PRIANA2("pa2_codcaca") = nCodcaca
            PRIANA2("pa2_escomp") = nCodesco
            PRIANA2("pa2_codattc") = dtrAttcd.Item("acd_codattc")
            PRIANA2("pa2_acdriga") = dtrAttcd.Item("acd_riga")
            PRIANA2("pa2_datreg") = NTSCDate(dtrAttconsc.Item("ac_dataesec"))
            PRIANA2("pa2_datini") = NTSCDate(dtrAttconsc.Item("ac_dataesec"))
            PRIANA2("pa2_datfin") = NTSCDate(dtrAttconsc.Item("ac_dataesec"))
            PRIANA2("pa2_integr") = "N"
            PRIANA2("pa2_coddivi") = 0
            PRIANA2("pa2_codstab") = 0
            ' Audit fields come from the call header, so NNCHIAM must hold at least one row here.
            PRIANA2("pa2_ultagg") = ds.Tables("NNCHIAM").Rows(0).Item("op_ultagg")
            PRIANA2("pa2_opnome") = ds.Tables("NNCHIAM").Rows(0).Item("op_opnome")

            PRIANA2("pa2_rigarg") = 1
            PRIANA2("pa2_idrigacontrop") = 2
            PRIANA2("pa2_conto") = dtrConDare.Item("ac_conto")
            PRIANA2("pa2_unmis") = dtrConDare.Item("ac_unmis")
            PRIANA2("pa2_darave") = "D"
            PRIANA2("pa2_quant") = dtrAttcd.Item("acd_quant")
            PRIANA2("pa2_quantda") = dtrAttcd.Item("acd_quant")
            PRIANA2("pa2_importo") = dtrAttcd.Item("acd_valore")
            PRIANA2("pa2_importoda") = dtrAttcd.Item("acd_valore")
            ' Each optional analytic dimension is copied only when the account flag is not "N", so
            ' any other value, including blank, copies it.
            If NTSCStr(dtrConDare.Item("ac_richcena")) <> "N" Then PRIANA2("pa2_codcena") = ds.Tables("NNCHIAM").Rows(0).Item("op_codcena")
            If NTSCStr(dtrConDare.Item("ac_richcfam")) <> "N" Then PRIANA2("pa2_codcfam") = ds.Tables("NNCHIAM").Rows(0).Item("op_codcfam")
            If NTSCStr(dtrConDare.Item("ac_richcomm")) <> "N" Then PRIANA2("pa2_commeca") = ds.Tables("NNCHIAM").Rows(0).Item("op_commeca")
            If NTSCStr(dtrConDare.Item("ac_richarti")) <> "N" Then PRIANA2("pa2_codart") = NTSCStr(dtrAttcd.Item("acd_codart"))
            If NTSCStr(dtrConDare.Item("ac_richcli")) <> "N" Then PRIANA2("pa2_codcli") = lContocli
            ' Only the local reference is dropped; the row stays in the table and is reused at the
            ' next step.
            PRIANA2 = Nothing


            'Inserimento PRIANA2 - Record a Credito (contropartita)
            ds.Tables("PRIANA2").ImportRow(ds.Tables("PRIANA2").Rows(ds.Tables("PRIANA2").Rows.Count - 1))
            PRIANA2CtrPar = ds.Tables("PRIANA2").Rows(ds.Tables("PRIANA2").Rows.Count - 1)
            PRIANA2CtrPar("pa2_rigarg") = 2
            PRIANA2CtrPar("pa2_idrigacontrop") = 1
            PRIANA2CtrPar("pa2_conto") = dtrConAvere.Item("ac_conto")
            ' Only the credit row carries the mastro from the Avere account.
            PRIANA2CtrPar("pa2_mastro") = dtrConAvere.Item("ac_codmaca")
            PRIANA2CtrPar("pa2_unmis") = dtrConAvere.Item("ac_unmis")
            PRIANA2CtrPar("pa2_darave") = "A"
            ' Quantity and amount are negated on the credit side while the "da" fields keep the
            ' original sign. For example, acd_quant 3 and acd_valore 150 give a debit of 3/150 and
            ' a credit of -3/-150, with quantda 3 and importoda 150 on both rows, so pa2_importo
            ' sums to zero across the pair.
            PRIANA2CtrPar("pa2_quant") = NTSCDec(dtrAttcd.Item("acd_quant")) * -1
            PRIANA2CtrPar("pa2_quantda") = dtrAttcd.Item("acd_quant")
            PRIANA2CtrPar("pa2_importo") = NTSCDec(dtrAttcd.Item("acd_valore")) * -1
            PRIANA2CtrPar("pa2_importoda") = dtrAttcd.Item("acd_valore")
            ' The dimensions cloned from the debit are reset first, so the credit row only carries
            ' those its own Avere account asks for.
            PRIANA2CtrPar("pa2_codcena") = 0
            PRIANA2CtrPar("pa2_codcfam") = " "
            PRIANA2CtrPar("pa2_commeca") = 0
            PRIANA2CtrPar("pa2_codart") = " "
            PRIANA2CtrPar("pa2_codcli") = 0
            If NTSCStr(dtrConAvere.Item("ac_richcena")) <> "N" Then PRIANA2CtrPar("pa2_codcena") = ds.Tables("NNCHIAM").Rows(0).Item("op_codcena")
            If NTSCStr(dtrConAvere.Item("ac_richcfam")) <> "N" Then PRIANA2CtrPar("pa2_codcfam") = ds.Tables("NNCHIAM").Rows(0).Item("op_codcfam")
            If NTSCStr(dtrConAvere.Item("ac_richcomm")) <> "N" Then PRIANA2CtrPar("pa2_commeca") = ds.Tables("NNCHIAM").Rows(0).Item("op_commeca")
            If NTSCStr(dtrConAvere.Item("ac_richarti")) <> "N" Then PRIANA2CtrPar("pa2_codart") = NTSCStr(dtrAttcd.Item("acd_codart"))
            If NTSCStr(dtrConAvere.Item("ac_richcli")) <> "N" Then PRIANA2CtrPar("pa2_codcli") = lContocli
            PRIANA2CtrPar = Nothing


            Return True
        Catch ex As Exception
            ' Depending on GestErrorCallThrow, the error is either thrown as an NTSException or
            ' sent as an event and swallowed.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function


    ''' <summary>
    ''' Passes the whole dataset to the data layer with mode "D" and returns True if no exception
    ''' occurs; if the error is only reported as an event, the result is the default False.
    ''' </summary>
    Public Overridable Function DeleteChiamata(ByRef ds As DataSet) As Boolean

        Try
            'DeleteChiamata CHIAMATE
            oCldGchi.DeleteChiamata("D", ds, Nothing)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Routine di test (Test) delle operazioni che vengono eseguite prima di salvare la chiamata su DB
    ''' Engine per la compilazione del dataset, uguale per Aggiunta e Modifica
    ''' </summary>
    ''' <param name="ds"></param>
    Public Overridable Function TestPreSalvaChiamata(ByRef ds As DataSet) As Boolean
        ' Holds the lowest activity number that has prepaid-charged rows other than labour hours;
        ' it stays 0 when there are none.
        Dim nOldCodattc As Integer = 0
        Dim strMsg As String = ""
        Dim evMsg As NTSEventArgs = Nothing
        ' This table is reused, first for the call type lookup and then for the counter readings.
        Dim dtbTipoAttivita As New DataTable

        ' Each check below sends a message event and returns False at the first failure, so later
        ' checks run only when earlier ones pass.
        Try

            'Controllo Numerico del Lead dove i caratteri non sono numerici
            If NTSCInt(ds.Tables("NNCHIAM").Rows(0).Item("op_codlead")) = 0 Then
                ' A lead that converts to 0 is rejected as missing.
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129503576990609278, "Lead obbligatorio")))
                Return False 'Si è verificato un errore
            End If

            'Controllo Oggetto chiamata
            If Trim(NTSCStr(ds.Tables("NNCHIAM").Rows(0).Item("op_oggetto"))) = "" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129503577008441386, "Oggetto obbligatorio")))
                Return False 'Si è verificato un errore
            End If

            'Controllo Tipologia
            If NTSCInt(ds.Tables("NNCHIAM").Rows(0).Item("op_codtchi")) = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129503577030340466, "Tipo chiamata obbligatorio")))
                Return False 'Si è verificato un errore
            End If

            'Se lo status è chiuso e non è stata indicata la data di chiusura, dà errore
            Dim strStatus As String = NTSCStr(ds.Tables("NNCHIAM").Rows(0).Item("op_status"))
            ' Both status "C" and status "Z" need a closing date, and an empty string counts as
            ' missing.
            If strStatus = "C" OrElse strStatus = "Z" _
            Then
                If NTSCStr(ds.Tables("NNCHIAM").Rows(0).Item("op_datchiu")) = "" Then
                    strMsg = "Attenzione!" & vbCrLf & "Se lo status della chiamata è '|" & DecodificaStatus(NTSCStr(ds.Tables("NNCHIAM").Rows(0).Item("op_status"))) & "|'" & vbCrLf & _
                            "La data di chiusura è obbligatoria."
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129664501733413269, strMsg))) 'Si è verificato un errore
                    Return False
                End If
            End If

            'Chiusura di una chiamata che non prevede l'adeguamento contatori
            With ds.Tables("NNCHIAM").Rows(0)
                ' The counter check applies only to status "C", not "Z", and only when both the
                ' article and the first serial number are filled.
                If NTSCStr(ds.Tables("NNCHIAM").Rows(0).Item("op_status")) = "C" And
                        NTSCStr(.Item("op_codart")).Trim <> "" And NTSCStr(.Item("op_matric1")).Trim <> "" Then
                    ' Loads the call type from TABTCHI; tb_aggcont = "S" means that closing the
                    ' call requires counter readings.
                    oCldGchi.ValCodiceDb(.Item("op_codtchi").ToString, strDittaCorrente, "TABTCHI", "N", "", dtbTipoAttivita, "", "", "")
                    If dtbTipoAttivita.Rows.Count > 0 AndAlso NTSCStr(dtbTipoAttivita.Rows(0).Item("tb_aggcont")) = "S" Then
                        'Trovato un tipo attività che prevede l'adeguamento contatori
                        'Recupera la lista dei contatori attivi e propone ogniun contatore
                        'nel rilevamento del contatore -> nnmatrcont
                        dtbTipoAttivita.Clear()
                        ' Fetches readings for the article and serial dated on the closing date.
                        ' If the data call itself fails, saving stops without a message from this
                        ' method.
                        If Not oCldGchi.GetNnmatrcont(strDittaCorrente, NTSCStr(.Item("op_codart")), NTSCStr(.Item("op_matric1")), NTSCStr(.Item("op_datchiu")), dtbTipoAttivita) Then Return False
                        ' The call type requires readings, but none exist for that date, so the
                        ' save is blocked.
                        If dtbTipoAttivita.Rows.Count = 0 Then
                            'Impossibile salvare. Il tipo attività prevede l'aggiornamento dei contatori, ma non è stato trovato nessun rilevamento contatori
                            'Per l'articolo/matricola indicato in testata chiamata e data rilevamento uguale alla data chiusura chiamata
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130566500758671821, "Impossibile salvare. Il tipo attività prevede l'aggiornamento dei contatori, ma non è stato trovato nessun rilevamento contatori" & vbCrLf & _
                                        "Per l'articolo/matricola indicato in testata chiamata e data rilevamento uguale alla data chiusura chiamata")))
                            Return False
                        End If

                    End If
                End If
            End With 'ds.Tables("NNCHIAM").Rows(0)


            'Fine della verifica dei contratori

            dtbTipoAttivita.Clear()
            ' Reads dsShared, not ds. Sorting by activity and then row makes rows(0) the lowest
            ' activity number with 'R' rows whose type is not 'O'.
            Dim rows() As DataRow = dsShared.Tables("ATTCONSCD").Select("acd_tipoadde = 'R' AND acd_tiporiga <> 'O'", "acd_codattc, acd_riga")
            If rows.Length > 0 Then
                nOldCodattc = NTSCInt(rows(0).Item("acd_codattc"))
            End If
            ' This is only a warning: an answer of "NO" stops the save, and any other answer
            ' continues.
            If nOldCodattc > 0 Then
                'ChiediConferma
                evMsg = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 130338224743610029, "Attenzione!" & vbCrLf & _
                                    "Esistono Attività eseguite nelle quali sono presenti righe con:" & vbCrLf & _
                                    " . Tipo addebito: 'A scalare dal prepagato'" & vbCrLf & _
                                    " . Tipo riga: NON di tipo 'Ore manodopera'" & vbCrLf & _
                                    "La prima attività trovata è la n. '|" & NTSCStr(nOldCodattc) & "|'." & vbCrLf & _
                                    "N.B.: Tali righe non saranno considerate nel calcolo del residuo del Prepagato." & vbCrLf & _
                                    "Proseguire, ugualmente, con il salvataggio della Chiamata?"))
                ThrowRemoteEvent(evMsg)
                ' RetValue is read right after ThrowRemoteEvent, so the handler must set the
                ' answer before the call returns.
                If evMsg.RetValue = "NO" Then
                    Return False
                End If
            End If

            'Finestra che prospetta il totale dei prepagati usati per l'articolo/matricola
            'facendo una ridistribuzione delle quantità/valore fatturato escludendo
            'gli addebiti a scalare dal prepagato eseguiti con il tipo attività standard.
            If Not ControllaPrepagato() Then Return False

            '12/05/2009 Sezione 6. Bolla che permette di inserire la riga da addebitare nell'attività di prepagato creata dalla chiamata
            If Not ControllaAttivitaEPrepagato() Then Return False


            'Scrive nella riga di aggiunta del DSMATRICOLA il codice chiamata
            For Each v As DataRow In ds.Tables("NNCHIMAT").Rows
                ' Every NNCHIMAT row is stamped with the current call code and time. AcceptChanges
                ' then marks each row Unchanged, so these values stay in memory with no pending
                ' change recorded.
                v("cm_codchia") = lCodchia
                v("cm_ultagg") = Date.Now
                v.AcceptChanges()
            Next


            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
                ' In the non-throw branch the failure is reported and the save is refused.
                Return False
            End If
        End Try
    End Function

#End Region

#Region "Prepagati"

    ''' <summary>
    ''' Controllo spache su ticket utilizzati
    ''' </summary>
    Public Overridable Function ControllaPrepagato() As Boolean

        ' Filled by GetPrepagato and then by GetPrepagatoUsato, which is why both NNPREPAG and
        ' NNCHIAM are read from it.
        Dim dsPrepagato As DataSet = Nothing
        Dim a_Valore_Acquistato As Decimal
        Dim a_Prepagato_Rimanente As Decimal
        Dim a_Quantita_Usata As Decimal
        Dim rows() As DataRow
        Dim lCodattc As Integer

        Dim evMsg As NTSEventArgs = Nothing
        Dim dtbAttivita As New DataTable
        Dim dtbGroup As New CLEGROUPBY
        Dim rowsAttivita() As DataRow = Nothing
        Dim nTickAcq As Decimal = 0
        Dim nTickUsati As Decimal = 0
        Dim messaggio_prepagato As String = ""

        ' How far current plus earlier usage exceeds the purchased amount; it is used only in the
        ' message.
        Dim Differenza_Usato_Acquistato As Decimal

        Try
            ' Groups ATTCONSC by prepaid id, leaving out 0, so the loop runs once for each
            ' distinct prepaid id used by the call's activities.
            If Not dtbGroup.NTSGroupBy(dsShared.Tables("ATTCONSC"), dtbAttivita, "ac_idprepag", "ac_idprepag <> 0", "ac_idprepag") Then Return False
            For Each v As DataRow In dtbAttivita.Rows
                nTickAcq = 0
                nTickUsati = 0
                'cerca attività eseguita -> ac_codattc
                lCodattc = 0
                ' Collects every activity linked to this prepaid id; the counters and lCodattc are
                ' reset for each prepaid id.
                rowsAttivita = dsShared.Tables("ATTCONSC").Select("ac_idprepag = " & NTSCStr(v("ac_idprepag")))
                For Each d As DataRow In rowsAttivita
                    ' For each activity, sums its 'R' rows: acd_quantfa into nTickAcq (quantities)
                    ' and acd_valorefa into nTickUsati (values).
                    rows = dsShared.Tables("ATTCONSCD").Select("acd_tipoadde = 'R' AND acd_codattc = " & NTSCStr(d("ac_codattc")))
                    For Each drt As DataRow In rows
                        nTickAcq += NTSCDec(drt("acd_quantfa"))
                        nTickUsati += NTSCDec(drt("acd_valorefa"))
                        ' lCodattc keeps the first activity, in table order, whose running totals
                        ' are nonzero; the warning names that number.
                        If (nTickAcq <> 0 Or nTickUsati <> 0) And lCodattc = 0 Then
                            lCodattc = NTSCInt(d("ac_codattc"))
                        End If
                    Next
                Next

                ' No charged quantity or value means there is nothing to check for this prepaid
                ' id. The assignment to the function name does not exit, and the loop goes on.
                If nTickAcq = 0 And nTickUsati = 0 Then
                    'Qui non c'è idprepag
                    ControllaPrepagato = True
                Else
                    'Legge il prepagato
                    oCldGchi.GetPrepagato(strDittaCorrente, NTSCStr(v("ac_idprepag")), dsPrepagato)

                    'Recupero il valore di nnp_fattantic
                    Dim nnp_fattantic As String = NTSCStr(dsPrepagato.Tables("NNPREPAG").Rows(0).Item("nnp_fattantic"))
                    'Quanto è stato acquistato: Ore o ticket
                    If NTSCStr(dsPrepagato.Tables("NNPREPAG").Rows(0).Item("nnp_fattantic")) = "T" Then
                        ' The purchased amount is the ticket value when nnp_fattantic is "T", and
                        ' the hour quantity otherwise.
                        a_Valore_Acquistato = NTSCDec(dsPrepagato.Tables("NNPREPAG").Rows(0).Item("nnp_valtick"))
                    Else
                        a_Valore_Acquistato = NTSCDec(dsPrepagato.Tables("NNPREPAG").Rows(0).Item("nnp_qtaore"))
                    End If

                    ' The current usage is the value total for ticket prepaids and the quantity
                    ' total otherwise. A zero total skips this prepaid id without reading the
                    ' earlier usage.
                    If nnp_fattantic = "T" Then
                        If nTickUsati = 0 Then
                            ControllaPrepagato = True
                            Continue For
                        End If
                        a_Prepagato_Rimanente = nTickUsati
                    Else
                        If nTickAcq = 0 Then
                            ControllaPrepagato = True
                            Continue For
                        End If
                        a_Prepagato_Rimanente = nTickAcq
                    End If

                    a_Quantita_Usata = 0
                    oCldGchi.GetPrepagatoUsato(strDittaCorrente, nnp_fattantic, lCodchia, NTSCStr(v("ac_idprepag")), dsPrepagato)
                    ' The figure returned in the Somma column of NNCHIAM is added to the current
                    ' usage before the comparison.
                    a_Quantita_Usata = NTSCDec(dsPrepagato.Tables("NNCHIAM").Rows(0).Item("Somma"))
                    a_Prepagato_Rimanente += a_Quantita_Usata

                    ' Ticket example: valtick 500, current 120 and Somma 400 give 520, which is
                    ' over by 20. Hours example: qtaore 10, current 3 and Somma 8 give 11, which
                    ' is over by 1. A total equal to the purchased amount does not trigger the
                    ' question.
                    If a_Prepagato_Rimanente > a_Valore_Acquistato Then
                        'Il Prepagaro è superato
                        'ChiediConferma

                        Differenza_Usato_Acquistato = a_Prepagato_Rimanente - NTSCDec(IIf(a_Valore_Acquistato < 0, a_Valore_Acquistato * -1, a_Valore_Acquistato))
                        messaggio_prepagato = "Attenzione!" & vbCrLf & "Il prepagato n. '|" & NTSCStr(v("ac_idprepag")) & "|' di "

                        Select Case nnp_fattantic
                            Case "T"
                                messaggio_prepagato &= Format(a_Valore_Acquistato, oApp.FormatImporti) & "€ di valore ticket," & vbCrLf
                            Case Else
                                ' Hours are converted with ConvOra100Ora60 before formatting,
                                ' which is why the text labels them HH,mm.
                                messaggio_prepagato &= Format(ConvOra100Ora60(a_Valore_Acquistato), "##.00") &
                                                       " ore (HH,mm)," & vbCrLf
                        End Select

                        messaggio_prepagato &= "è superato di "
                        Select Case nnp_fattantic
                            Case "T"
                                messaggio_prepagato &= Format(Differenza_Usato_Acquistato, oApp.FormatImporti) & "€." & vbCrLf
                            Case Else
                                messaggio_prepagato &= Format(ConvOra100Ora60(Differenza_Usato_Acquistato), "##.00") &
                                                       " ore (HH,mm)." & vbCrLf
                        End Select

                        ' Names the first activity whose running totals became nonzero for this
                        ' prepaid id.
                        messaggio_prepagato = messaggio_prepagato & NTSCStr(IIf(nnp_fattantic = "T", "Sono stati indicati valori",
                                                           "Sono state indicate quantità")) &
                                        " nell'Attività eseguita n. '|" & NTSCStr(lCodattc) & "|'." & vbCrLf &
                                        "Confermare ugualmente?"

                        evMsg = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 129640075619553402,
                                                                      messaggio_prepagato))

                        ThrowRemoteEvent(evMsg)
                        ' "NO" aborts the whole save. Any other answer moves on to the next
                        ' prepaid id, so the user may be asked once for each exceeded prepaid.
                        If evMsg.RetValue = "NO" Then
                            Return False
                        End If
                    End If
                End If
            Next

            Return True

        Catch ex As Exception
            ' If the error is only reported as an event, no Return runs and the default False
            ' refuses the save.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function


#End Region 'Prepagati

End Class
