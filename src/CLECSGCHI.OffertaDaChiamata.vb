' Builds a sales quote from the service call held in dsShared, either for the whole call or, when
' lCodattp is nonzero, for one planned activity. It first runs a chain of checks that can stop the
' run, each reported through ThrowRemoteEvent. Header defaults are then taken from the call's lead
' and from payment, currency and VAT-exclusion lookups. Next it picks the quote keys: a new quote,
' a new number after an open quote, or a new revision of that quote. It then writes one header row
' and the detail rows, one block per planned activity plus its billable spare parts, into
' oCleGsof's tables and saves them. Only after a successful save are the used activities and spare
' parts marked in the shared tables.
Partial Public Class CLECSGCHI
    Inherits CLE__BASE

    ''' <summary>
    ''' Returns True only when the quote has been saved. nAnno, strSerie, lNumord and lVers are
    ''' outputs holding the new quote's keys; early returns before the version step leave them as
    ''' the caller passed them. dsShared must hold NNCHIAM with the current call in row 0, plus
    ''' ATTPREVC, ATTPREVCD and NNRICAMBI. lCodattp = 0 means the whole call.
    ''' </summary>
    Public Overridable Function OffertaDaChiamata(ByVal lCodattp As Integer, ByRef nAnno As Integer, ByRef strSerie As String, ByRef lNumord As Integer, ByRef lVers As Integer) As Boolean
        Dim bArtOk As Boolean
        Dim bGenOffer As Boolean
        Dim bArtOkC As Boolean
        Dim bOkRica As Boolean
        '--------------------------------------------------------------------------
        Dim nCambio As Decimal
        Dim nPrezzo As Decimal
        Dim nQuanta1 As Decimal
        Dim nValore As Decimal
        '-----------------------------------------------------------------------
        Dim dsTestOff As DataSet
        Dim dsTmp As DataSet
        Dim aRicambi() As DataRow
        Dim lRicambiOfferta As New List(Of DataRow)
        Dim dttArtico As DataTable
        Dim dttTmp As DataTable
        Dim oEve As NTSEventArgs
        '-----------------------------------------------------------------------
        Dim nIndex As Integer
        Dim nIndex2 As Integer
        Dim nAnagCodabi As Integer
        Dim nAnagCodcab As Integer
        Dim nAnagCodDest As Integer
        Dim nAnagContoDest As Integer
        Dim nAnagCodcata As Integer
        Dim nAnagCodagen2 As Integer
        Dim nAnagCodese As Integer
        Dim nCodiva As Integer
        Dim nAnagCodpag As Integer
        Dim nAnagCodlist As Integer
        Dim nNuovaOffe As Integer
        Dim nAnagTipobf As Integer
        Dim nAnagCodvalu As Integer
        '-----------------------------------------------------------------------
        Dim cAnagBanc1 As String
        Dim cAnagBanc2 As String
        Dim strRicaSele As String
        Dim strRicaTchi As String
        Dim cNonEsisteRigheValide As String
        Dim strAnagBolli As String = ""
        Dim strAnagSpinc As String
        Dim cErrore As String
        Dim strOpInc As String
        Dim strAnagScorpo As String
        Dim strAttPrevEscl As String
        '-----------------------------------------------------------------------
        Dim aAtt() As DataRow
        Dim aAttDetta() As DataRow
        Dim aAttPreveSel() As DataRow
        Dim dtrTestOff As DataRow

        ' dttArtico and dttTmp are created once and handed to every ValCodiceDb lookup below; the
        ' code reads row 0 of the table right after each successful lookup.
        dsTestOff = Nothing
        oEve = Nothing
        dttTmp = New DataTable
        dsTmp = Nothing
        aRicambi = Nothing
        strAttPrevEscl = ""
        bGenOffer = False
        bArtOkC = False
        dttArtico = New DataTable

        Try
            ' Cerco eventualmente se esiste già un'offerta per questa chiamata/attività direttamente confrontando il codice chiamata/attività sulla testata
            cNonEsisteRigheValide = ""
            ' dsTestOff is reused by each data-layer call below, and each call site reads only the
            ' table name it expects (TESTOFF, LEADS, CLITIPB, ACCLEAD).
            oCldGchi.GetTestOff(strDittaCorrente, lCodchia, lCodattp, dsTestOff)
            ' Any row found here blocks generation outright; unlike the open-quote check further
            ' down, the user is given no choice.
            If dsTestOff.Tables("TESTOFF").Rows.Count > 0 Then
                dtrTestOff = dsTestOff.Tables("TESTOFF").Rows(0)
                cErrore = "Attenzione!" & vbCrLf
                If lCodattp = 0 Then
                    cErrore += "La Chiamata corrente N° '|" & NTSCStr(lCodchia) & "|'" & vbCrLf
                    ' A series of a single space is shown as no series. For example, number 15
                    ' with series "A" reads "15/A", while number 15 with series " " reads "15".
                    cErrore = cErrore & _
                        "è già presente nell'Offerta EVASA N° |" & NTSCStr(dtrTestOff("td_numord")) & _
                        NTSCStr(IIf(NTSCStr(dtrTestOff("td_serie")) <> " ", "/" & NTSCStr(dtrTestOff("td_serie")), "")) & "| " & _
                        "Revisione N° |" & NTSCStr(dtrTestOff("td_vers")) & "| " & _
                        "del |" & NTSCStr(dtrTestOff("td_anno")) & "|." & vbCrLf & _
                        "Generazione/apertura offerta non possibile."
                    ' The call and activity variants use different translation ids, so each
                    ' message must keep its own id.
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129706664032008853, cErrore)))
                Else
                    cErrore += "L'Attività da svolgere corrente N° '|" & NTSCStr(lCodattp) & "|'" & vbCrLf
                    cErrore = cErrore & _
                        "è già presente nell'Offerta EVASA N° |" & NTSCStr(dtrTestOff("td_numord")) & _
                        NTSCStr(IIf(NTSCStr(dtrTestOff("td_serie")) <> " ", "/" & NTSCStr(dtrTestOff("td_serie")), "")) & "| " & _
                        "Revisione N° |" & NTSCStr(dtrTestOff("td_vers")) & "| " & _
                        "del |" & NTSCStr(dtrTestOff("td_anno")) & "|." & vbCrLf & _
                        "Generazione/apertura offerta non possibile."
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129467293686963721, cErrore)))
                End If
                dtrTestOff = Nothing
                Return False
            End If
            ' Verifico lo status della chiamata corrente
            If dsShared.Tables("ATTPREVC").Rows.Count = 0 Then
                ' With no planned activities at all there is nothing to quote, so this check runs
                ' before any filter is built.
                cErrore = "Attenzione!" & vbCrLf & "Non esistono attività da svolgere dalle quali generare un'offerta relativa." & vbCrLf & "Generazione/apertura offerta annullata."
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129467294431473781, cErrore)))
                Return False
            Else
                ' Only statuses C and Z need a closing date; any other status passes this check
                ' unchanged.
                Select Case NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_status"))
                    Case "C", "Z"
                        If NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_datchiu")) = "" Then
                            cErrore = "Attenzione!" & vbCrLf & _
                                "Se lo status della chiamata è |'" & _
                                DecodificaStatus(NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_status"))) & "'|" & vbCrLf & _
                                "La data di chiusura è obbligatoria."
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129467295728737921, cErrore)))
                            Return False
                        End If
                End Select
            End If
            'Comune a Chimera e G.S.
            strAttPrevEscl = "apd_tipoadde IN ("
            ' Builds a DataTable.Select filter from the billable charge-type codes. Each code goes
            ' through CStrSQL and is followed by ", ". For two codes the text ends with ", " after
            ' the second code, and the trim below removes those two characters and closes the
            ' bracket.
            For nIndex = 0 To strElencoTipoAddeOff.Length - 1
                strAttPrevEscl += CStrSQL(strElencoTipoAddeOff(nIndex)) & ", "
            Next
            ' The trim is done only when at least one code was appended; with an empty code list
            ' the filter text stays as the bare prefix.
            If strAttPrevEscl <> "apd_tipoadde IN (" Then
                strAttPrevEscl = strAttPrevEscl.Substring(0, strAttPrevEscl.Length - 2) & ") "
            End If
            ' When one activity was requested, the filter is narrowed to its detail rows.
            If lCodattp <> 0 Then
                strAttPrevEscl += " AND apd_codattp = " & lCodattp
            End If

            ' A single pass sets two flags. bArtOkC records that some billable detail row has an
            ' article code. bGenOffer records that some such row belongs to an activity still at
            ' ap_conferm 'N'.
            For Each qTmp As DataRow In dsShared.Tables("ATTPREVCD").Select(strAttPrevEscl)
                If NTSCStr(qTmp.Item("apd_codart")).Trim <> "" Then
                    bArtOkC = True
                End If

                ' ap_conferm 'N' marks an activity not yet quoted; the success path sets it to
                ' 'S', so a second run on the same activity finds nothing here.
                aAttPreveSel = dsShared.Tables("ATTPREVC").Select("ap_conferm = 'N' AND ap_codattp = " + qTmp.Item("apd_codattp").ToString)
                For Each qTmp1 As DataRow In aAttPreveSel
                    bGenOffer = True
                Next
            Next

            ' Fails when no billable detail row belongs to an unquoted activity, even if billable
            ' spare parts exist.
            If bGenOffer = False Then
                If lCodattp = 0 Then
                    cErrore = "Attenzione!" & vbCrLf & "Non esistono attività da svolgere che possiedono un 'Tipo addebito' valido" & vbCrLf & "o dalle quali non sia è già stata generata un'Offerta." & vbCrLf & "Operazione annullata."
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129706665721698974, cErrore)))
                Else
                    cErrore = "Attenzione!" & vbCrLf & "L'Attività da svolgere corrente N° |'" & lCodattp & "'|" & vbCrLf & "non possiede righe di dettaglio con un 'Tipo addebito' valido" & vbCrLf & "o dalle quali non sia è già stata generata un'Offerta." & vbCrLf & "Operazione annullata."
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129467301002322908, cErrore)))
                End If
                Return False
            End If

            bOkRica = False

            ' A billable detail row with an article is enough to go on; otherwise the spare-parts
            ' table is checked with the same charge-type filter on its ri_ columns.
            If bArtOkC = True Then
                bOkRica = True
            End If

            If bOkRica = False Then
                strAttPrevEscl = "ri_tipoadde IN ("
                For nIndex = 0 To strElencoTipoAddeOff.Length - 1
                    strAttPrevEscl += CStrSQL(strElencoTipoAddeOff(nIndex)) & ", "
                Next
                If strAttPrevEscl <> "ri_tipoadde IN (" Then
                    strAttPrevEscl = strAttPrevEscl.Substring(0, strAttPrevEscl.Length - 2) & ") "
                End If
                If lCodattp <> 0 Then
                    strAttPrevEscl += " AND ri_codattp = " & lCodattp
                End If

                ' Only the count matters here; the sort argument has no effect on the result.
                If dsShared.Tables("NNRICAMBI").Select(strAttPrevEscl, "ri_codrica").Length > 0 Then
                    bOkRica = True
                End If
            End If

            ' Reached only when there is neither an article-bearing detail row nor a billable
            ' spare part.
            If bOkRica = False Then
                cErrore = "Attenzione!" & vbCrLf & "Non esistono Attività da svolgere e/o ricambi validi dai quali generare una nuova offerta." & vbCrLf & "Generazione/apertura offerta annullata."
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129467477247237108, cErrore)))
                Return False
            End If

            ' Only a single-activity run asks for confirmation, yet the loop scans every unquoted
            ' activity in ATTPREVC, not only lCodattp. A whole-call run goes straight on without a
            ' question.
            If lCodattp <> 0 Then
                'Comune a Chimera e G.S.
                For Each qTmp As DataRow In dsShared.Tables("ATTPREVC").Select("ap_conferm = 'N'")
                    ' Same filter construction as above, rebuilt for each activity because the
                    ' activity clause is appended to it.
                    strAttPrevEscl = "apd_tipoadde IN ("
                    For nIndex = 0 To strElencoTipoAddeOff.Length - 1
                        strAttPrevEscl += CStrSQL(strElencoTipoAddeOff(nIndex)) & ", "
                    Next
                    If strAttPrevEscl <> "apd_tipoadde IN (" Then
                        strAttPrevEscl = strAttPrevEscl.Substring(0, strAttPrevEscl.Length - 2) & ") "
                    End If

                    'Comune a Chimera e G.S.
                    strAttPrevEscl += " AND apd_codattp = " & NTSCStr(qTmp!ap_codattp)
                    If dsShared.Tables("ATTPREVCD").Select(strAttPrevEscl).Length = 0 Then
                        ' Gathers the activities that have no billable detail. For activities 4
                        ' and 7 the list reads ". N° 4", a line break, then ". N° 7".
                        cNonEsisteRigheValide = NTSCStr(IIf(cNonEsisteRigheValide <> "", cNonEsisteRigheValide & vbCrLf, "")) & ". N° " & NTSCStr(qTmp!ap_codattp)
                    End If
                Next
                ' When some activities would be left out, the user is warned and asked to go on;
                ' otherwise a plain confirmation is asked.
                If Not (cNonEsisteRigheValide = "") Then
                    cErrore = "Attenzione!" & vbCrLf & "Le seguenti attività da svolgere:" & vbCrLf & cNonEsisteRigheValide & vbCrLf & "Non possiedono righe di dettaglio o queste non hanno un tipo di addebito valido e quindi NON saranno considerate nella generazione dell'offerta relativa." & vbCrLf & "Procedere ugualmente alla generazione/apertura dell'offerta?"
                    oEve = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 129467316700093155, cErrore))
                    ThrowRemoteEvent(oEve)
                    ' Any reply other than "YES", including a dismissed dialog, ends the run
                    ' without changes.
                    If oEve.RetValue <> "YES" Then
                        Return False
                    End If
                Else
                    If lCodattp = 0 Then
                        cErrore = "Procedere con la generazione/apertura dell'offerta relativa alla Chiamata corrente?"
                    Else
                        cErrore = "Procedere con la generazione/apertura dell'offerta relativa all'Attività da svolgere corrente?"
                    End If
                    oEve = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 129467316663343620, cErrore))
                    ThrowRemoteEvent(oEve)
                    If oEve.RetValue <> "YES" Then
                        Return False
                    End If
                End If
            End If
            ' Inizializzo alcune variabili comuni
            nAnagContoDest = 0
            ' Neutral defaults used when the lead has no record or leaves a field empty. Codes
            ' stay 0, flags stay "N" and bank fields stay "".
            nAnagCodDest = 0
            nAnagCodpag = 0
            nAnagCodcata = 0
            nAnagCodagen2 = 0
            nAnagCodlist = 0
            nAnagCodese = 0
            nAnagCodvalu = 0
            nCambio = 0
            strAnagScorpo = "N"
            strAnagSpinc = "N"
            nAnagCodabi = 0
            nAnagCodcab = 0
            cAnagBanc1 = ""
            cAnagBanc2 = ""
            strAnagBolli = "N"
            ' The VAT-exclusion flag starts from the sales setup value, so the "N" assigned just
            ' above never survives. It may still be replaced by the document type's own setting
            ' further down.
            strAnagScorpo = strScorpoPeve
            ' A default document type from the sales setup is required even when the lead supplies
            ' its own, because the run stops here before the lead is read.
            If nTipoBfPeve = 0 Then
                cErrore = "Attenzione!" & vbCrLf & "Non è stato indicato un 'Tipo bolla/fattura testata bolla' valido in 'Personalizzazione vendite'." & vbCrLf & "Generazione/apertura offerta annullata."
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129467321072007701, cErrore)))
                Return False
            Else
                nAnagTipobf = nTipoBfPeve
            End If

            '1)	Leggo i dati del Lead della chiamata corrente, leggendolo all'interno delle anagrafiche
            oCldGchi.OffertaGetLeadsAnagra(strDittaCorrente, NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codlead")), dsTestOff)
            ' Without a lead row, every header field keeps the defaults set above.
            If dsTestOff.Tables("LEADS").Rows.Count > 0 Then
                dtrTestOff = dsTestOff.Tables("LEADS").Rows(0)
                nAnagContoDest = NTSCInt(dtrTestOff.Item("LE_CONTO"))
                nAnagCodDest = NTSCInt(dtrTestOff.Item("le_coddest"))
                ' Se il tipo bolla fattura della testata dell'anagrafica è indicato
                ' e non è uguale a zero, allora inizializzo le mie variabili
                If NTSCStr(dtrTestOff.Item("an_codtpbf")) <> "" Then
                    ' The lead's document type replaces the setup default only when the field is
                    ' present and nonzero; an empty field or 0 keeps nTipoBfPeve.
                    If NTSCInt(dtrTestOff.Item("an_codtpbf")) <> 0 Then
                        nAnagTipobf = NTSCInt(dtrTestOff.Item("an_codtpbf"))
                    End If
                End If
                ' Agents, price list and bank fields are copied as they are, while currency,
                ' exercise code, packing flag and stamp flag are copied only when they are not
                ' empty.
                nAnagCodcata = NTSCInt(dtrTestOff.Item("LE_AGENTE"))
                nAnagCodagen2 = NTSCInt(dtrTestOff.Item("LE_AGENTE2"))
                nAnagCodlist = NTSCInt(dtrTestOff.Item("LE_LISTINO"))
                ' an_codese is later written into ec_codiva and, when nonzero, takes precedence
                ' over the article's VAT code on every quote row.
                If NTSCStr(dtrTestOff.Item("an_valuta")) <> "" Then
                    nAnagCodvalu = NTSCInt(dtrTestOff.Item("an_valuta"))
                End If
                If NTSCStr(dtrTestOff.Item("an_codese")) <> "" Then
                    nAnagCodese = NTSCInt(dtrTestOff.Item("an_codese"))
                End If
                If NTSCStr(dtrTestOff.Item("an_spinc")) <> "" Then
                    strAnagSpinc = NTSCStr(dtrTestOff.Item("an_spinc"))
                End If
                If NTSCStr(dtrTestOff.Item("an_bolli")) <> "" Then
                    strAnagBolli = NTSCStr(dtrTestOff.Item("an_bolli"))
                End If
                nAnagCodabi = NTSCInt(dtrTestOff.Item("LE_ABI"))
                nAnagCodcab = NTSCInt(dtrTestOff.Item("LE_CAB"))
                cAnagBanc1 = NTSCStr(dtrTestOff.Item("LE_BANC1"))
                cAnagBanc2 = NTSCStr(dtrTestOff.Item("LE_BANC2"))

                dtrTestOff = Nothing
            End If
            ' The exchange rate is looked up for the quote date only when a currency is set;
            ' otherwise et_cambio is written as 0.
            If nAnagCodvalu > 0 Then
                nCambio = oCldGchi.CercaCambioDiOggi(nAnagCodvalu, strNuofData)
            End If

            'Comune a Chimera e G.S.
            'Leggo il codice pagamento in base al tipo bolla/fattura del lead
            oCldGchi.GetCodpagaFromClitpbf(strDittaCorrente, nAnagContoDest, nAnagTipobf, False, dsTestOff)
            ' The payment code is resolved in order: customer plus document type, then the
            ' customer's own record, then the company default. Each step runs only while the code
            ' is still 0.
            If dsTestOff.Tables("CLITIPB").Rows.Count > 0 Then
                nAnagCodpag = NTSCInt(dsTestOff.Tables("CLITIPB").Rows(0).Item("ctp_codpaga"))
            End If
            If nAnagCodpag = 0 Then
                ' Allora cerco il codice pagamento all'interno dell'anagrafica cliente
                If (nAnagContoDest > 0) And oCldGchi.ValCodiceDb(NTSCStr(nAnagContoDest), strDittaCorrente, "ANAGRA", "N", , dttTmp) Then
                    ' Reached only for a positive customer account whose record lookup succeeded.
                    nAnagCodpag = NTSCInt(dttTmp.Rows(0).Item("an_codpag"))
                End If
            End If
            If nAnagCodpag = 0 Then
                nAnagCodpag = nCodpagapredefinito
            End If
            ' A payment code is mandatory for the quote header, so a 0 after all three fallbacks
            ' ends the run.
            If nAnagCodpag = 0 Then
                cErrore = "Attenzione!" & vbCrLf & "Non esiste un codice pagamento valido associato al Lead della Chiamata dalla quale creare una nuova offerta." & vbCrLf & "Generazione/apertura offerta annullata."
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129467419428632208, cErrore)))
                Return False
            End If
            ' Leggo lo scorporo in base al tipo bolla/fattura
            If nAnagTipobf <> 0 Then
                ' The document type's tb_tscorpo replaces the VAT-exclusion flag only when its
                ' tb_new506 flag is "S"; a negative or unknown type keeps the setup value.
                If (nAnagTipobf > 0) And oCldGchi.ValCodiceDb(NTSCStr(nAnagTipobf), strDittaCorrente, "TABTPBF", "N", , dttTmp) Then
                    If NTSCStr(dttTmp.Rows(0).Item("tb_new506")) = "S" Then
                        strAnagScorpo = NTSCStr(dttTmp.Rows(0).Item("tb_tscorpo"))
                    End If
                End If
            End If
            ' Inizializzo il numero di versione
            lVers = 1
            'Verifico se è già esistente un'offerta collegata alla Chiamata/Attività selezionata
            oCldGchi.OffertaOggertaCollegata(strDittaCorrente, lCodchia, lCodattp, dsTestOff)
            ' The found quote's year, series and number are copied into the outputs first, because
            ' the "NO" answer reuses them as the keys of the new revision.
            If dsTestOff.Tables("TESTOFF").Rows.Count > 0 Then
                nAnno = NTSCInt(dsTestOff.Tables("TESTOFF").Rows(0).Item("td_anno"))
                strSerie = NTSCStr(dsTestOff.Tables("TESTOFF").Rows(0).Item("td_serie"))
                lNumord = NTSCInt(dsTestOff.Tables("TESTOFF").Rows(0).Item("td_numord"))
                cErrore = "Attenzione!" & vbCrLf

                If lCodattp = 0 Then
                    cErrore += "Esiste già un'offerta NON EVASA relativa a questa Chiamata." & vbCrLf
                Else
                    cErrore += "Esiste già un'offerta NON EVASA relativa a questa Attività da svolgere." & vbCrLf
                End If

                cErrore += "Procedere con la generazione di una nuova offerta?" & vbCrLf & vbCrLf & _
                    "N.B.: se si sceglie 'Sì' sarà generata una nuova offerta con nuovo numero progressivo," & vbCrLf & _
                    "se si sceglie 'No' sarà generata una nuova offerta con stesso numero progressivo ma con nuovo numero di revisione," & vbCrLf & _
                    "se si sceglie 'Annulla' sarà annullata l'intera operazione."
                oEve = New NTSEventArgs("MSG_YESNOCANC", oApp.Tr(Me, 129467477368340328, cErrore))
                ThrowRemoteEvent(oEve)
                ' Three outcomes are kept in nNuovaOffe: 1 for a new number after an open quote, 2
                ' for a revision of that quote, and 0 when no open quote exists. Cancel returns
                ' False.
                If oEve.RetValue = "YES" Then
                    nNuovaOffe = 1
                Else
                    If oEve.RetValue = "NO" Then
                        ' Leggo invece l'ultimo numero di revisione utilizzato per quell'offerta e lo incremento di un'unità
                        oCldGchi.OffertaGetMaxVers(strDittaCorrente, nAnno, strSerie, lNumord, dsTestOff)
                        ' The revision is the highest stored revision plus one; for example, a
                        ' stored maximum of 2 gives lVers = 3.
                        lVers = NTSCInt(dsTestOff.Tables("TESTOFF").Rows(0).Item("Revisione")) + 1
                        nNuovaOffe = 2
                    Else
                        Return False
                    End If
                End If
            Else
                nNuovaOffe = 0
            End If
            '------------------------------------------------------------------------------------------------------
            '  Se non esiste un'offerta per quella chiamata inserisco una nuova offerta in automatico
            '------------------------------------------------------------------------------------------------------
            If nNuovaOffe <> 2 Then
                ' For a new quote (0 or 1), nNuofTipo is set and the NUOVAOFFE: event is raised.
                ' The year and series are then taken from the fields read right after it, and
                ' bNuofAnnullato aborts the run. A new number is then drawn with LegNuma for that
                ' series and year. A revision keeps the year, series and number of the open quote.
                nNuofTipo = 1
                oEve = New NTSEventArgs("NUOVAOFFE:", "")
                ThrowRemoteEvent(oEve)
                If bNuofAnnullato Then
                    Return False
                End If

                nAnno = nNuofAnno
                strSerie = strNuofSerie
            End If

            '------------------------------------------------------------------------------------------------------
            '       CREAZIONE DELLA TESTATA DELL'OFFERTA
            '------------------------------------------------------------------------------------------------------
            If nNuovaOffe <> 2 Then lNumord = oCldGchi.LegNuma(strDittaCorrente, "!", strSerie, nAnno, True)

            ' Leggo il nome dell'utente di accettazione della chiamata
            strOpInc = oApp.User.Nome
            ' et_opnomeinc defaults to the current user and is replaced by the operator of the
            ' lead's first acceptance record when one exists.
            oCldGchi.OffertaGetFirstAcclead(strDittaCorrente, NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codlead")), dsTestOff)
            If dsTestOff.Tables("ACCLEAD").Rows.Count > 0 Then
                strOpInc = NTSCStr(dsTestOff.Tables("ACCLEAD").Rows(0).Item("opcr_opnome"))
            End If

            ' INIZIO TESTATA APERTURA OFFERTA
            If oCleGsof Is Nothing Then
                ' The quote component is created only on first use; if it cannot be set up,
                ' nothing has been written yet.
                If Not InitOrGsof() Then
                    Return False
                End If
            End If

            ' NuovoOfferta is called with the chosen keys, and row 0 of dttET is then filled as
            ' the quote header.
            oCleGsof.NuovoOfferta(strDittaCorrente, "!", nAnno, strSerie, lNumord, lVers)

            ' Document, delivery and release dates all come from strNuofData. et_opinc is copied
            ' raw from the call, whereas et_opnomeinc comes from strOpInc.
            With oCleGsof.dttET.Rows(0)
                .Item("et_datdoc") = NTSCDate(strNuofData)
                .Item("et_codlead") = NTSCInt(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codlead"))
                .Item("et_oggetto") = NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_oggetto"))
                ' Unlike the other call fields, op_opinc is assigned without conversion.
                .Item("et_opinc") = dsShared.Tables("NNCHIAM").Rows(0).Item("op_opinc")
                .Item("et_tipobf") = nAnagTipobf
                .Item("et_datcons") = NTSCDate(strNuofData)
                .Item("et_codpaga") = nAnagCodpag
                .Item("et_codagen") = nAnagCodcata
                .Item("et_listino") = nAnagCodlist
                .Item("et_valuta") = nAnagCodvalu
                .Item("et_cambio") = nCambio
                .Item("et_scorpo") = strAnagScorpo
                .Item("et_note") = NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_note"))
                .Item("et_rilasciato") = "S"
                .Item("et_oprila") = oApp.User.Nome
                .Item("et_datrila") = NTSCDate(strNuofData)
                .Item("et_conto") = nAnagContoDest
                .Item("et_coddest") = nAnagCodDest
                .Item("et_codese") = nAnagCodese
                .Item("et_codagen2") = nAnagCodagen2
                .Item("et_flspinc") = strAnagSpinc
                .Item("et_flboll") = strAnagBolli
                .Item("et_abi") = nAnagCodabi
                .Item("et_cab") = nAnagCodcab
                .Item("et_banc1") = cAnagBanc1
                .Item("et_banc2") = cAnagBanc2
                .Item("et_opnome") = oApp.User.Nome
                .Item("et_codcfam") = NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codcfam"))
                .Item("et_codchia") = lCodchia
                .Item("et_codattp") = lCodattp
                .Item("et_opnomeinc") = strOpInc
            End With
            ' FINE TESTATA APERTURA OFFERTA
            '------------------------------------------------------------------------------------------------------
            '       CREAZIONE DELLE RIGHE DI DETTAGLIO DELLE ATTIVITÀ DA SVOLGERE
            '------------------------------------------------------------------------------------------------------

            'Comune a Chimera e G.S.
            strAttPrevEscl = ""
            ' With an empty filter, DataTable.Select returns every ATTPREVC row, so a whole-call
            ' run walks all activities regardless of ap_conferm. aAtt is also the set marked 'S'
            ' after saving.
            If lCodattp <> 0 Then
                strAttPrevEscl = "ap_codattp = " & lCodattp
            End If
            aAtt = dsShared.Tables("ATTPREVC").Select(strAttPrevEscl)
            For nIndex = 0 To aAtt.Length - 1
                ' Each activity first gets a descriptive row with article "D" and zero quantity
                ' and price, referring back to the call's number and date. ec_apriga 0 tells it
                ' apart from detail rows.
                oCleGsof.dttEC.Rows.Add(oCleGsof.dttEC.NewRow)
                With oCleGsof.dttEC.Rows(oCleGsof.dttEC.Rows.Count - 1)
                    .Item("codditt") = "."
                    .Item("codditt") = strDittaCorrente
                    .Item("ec_codart") = "D"
                    .Item("ec_datcons") = NTSCDate(strNuofData)
                    ' The call date goes through NTSCDate and ToShortDateString, so it appears in
                    ' the current culture's short date format.
                    .Item("ec_descr") = oApp.Tr(Me, 129664340480947266, _
                        "'Rif. chiamata n.|" & NTSCStr(lCodchia) & "| del |" & NTSCDate(dsShared.Tables("NNCHIAM").Rows(0).Item("op_datchia")).ToShortDateString & "|")
                    .Item("ec_codiva") = nAnagCodese
                    .Item("ec_note") = NTSCStr(aAtt(nIndex).Item("ap_note"))
                    .Item("ec_quant") = 0
                    .Item("ec_prezzo") = 0
                    .Item("ec_prelist") = 0
                    .Item("ec_codattp") = aAtt(nIndex).Item("ap_codattp")
                    .Item("ec_codrica") = 0
                    .Item("ec_apriga") = 0
                End With
                ' The detail rows are re-selected per activity with the billable charge-type
                ' filter and sorted by activity and row, so quote rows follow the detail row
                ' order.
                strAttPrevEscl = "apd_tipoadde IN ("
                For nIndex2 = 0 To strElencoTipoAddeOff.Length - 1
                    strAttPrevEscl += CStrSQL(strElencoTipoAddeOff(nIndex2)) & ", "
                Next
                If strAttPrevEscl <> "apd_tipoadde IN (" Then
                    strAttPrevEscl = strAttPrevEscl.Substring(0, strAttPrevEscl.Length - 2) & ") "
                End If
                strAttPrevEscl += " AND apd_codattp = " & aAtt(nIndex).Item("ap_codattp").ToString
                aAttDetta = dsShared.Tables("ATTPREVCD").Select(strAttPrevEscl, "apd_codattp, apd_riga")

                ' aRicambi is cleared for each activity before the spare-parts selection refills
                ' it.
                aRicambi = Nothing

                For nIndex2 = 0 To aAttDetta.Length - 1
                    ' A detail row whose article is not found produces no quote row and no
                    ' message.
                    oCldGchi.ValCodiceDb(NTSCStr(aAttDetta(nIndex2).Item("apd_codart")), strDittaCorrente, "ARTICO", "S", , dttArtico)
                    If dttArtico.Rows.Count = 0 Then
                        ' L'articolo non è valido
                    Else
                        ' Only charge types P and Q carry the price and value entered on the
                        ' detail row; every other type goes into the quote at 0.
                        Select Case NTSCStr(aAttDetta(nIndex2).Item("APD_TIPOADDE"))
                            Case "P", "Q"
                                ' Gestione addebiti in percentuale e quantità indicata dall'utente
                                nPrezzo = NTSCDec(aAttDetta(nIndex2).Item("APD_PREZZOFA"))
                                nValore = NTSCDec(aAttDetta(nIndex2).Item("APD_VALOREFA"))
                            Case Else
                                ' Gestione addebiti tempo/ricambi da MagoWeb
                                nPrezzo = 0
                                nValore = 0
                        End Select
                        ' Leggo la quantita' ritornata da MagoWeb
                        nQuanta1 = 0
                        ' The unit comparison ignores case, so "pz" and "PZ" match. When the
                        ' activity's billing unit equals the article's unit, the quantity is taken
                        ' as it is.
                        If UCase(NTSCStr(aAtt(nIndex).Item("ap_unmisfa"))) = UCase(NTSCStr(dttArtico.Rows(0).Item("ar_unmis"))) Then
                            nQuanta1 = NTSCDec(aAttDetta(nIndex2).Item("APD_QUANTFA"))
                        Else
                            ' Otherwise the billed quantity is converted for the article's unit
                            ' through the shared CLELBMENU routine, and the converted figure is
                            ' written into nQuanta1. oCleComm must be a CLELBMENU or the cast
                            ' throws.
                            With CType(oCleComm, CLELBMENU)
                                .ConvQuantUMP(strDittaCorrente, _
                                              NTSCStr(aAttDetta(nIndex2).Item("APD_CODART")), NTSCStr(dttArtico.Rows(0).Item("ar_unmis")), NTSCDec(aAttDetta(nIndex2).Item("APD_QUANTFA")), , _
                                              , _
                                              , nQuanta1, bArtOk, , 3, ".", ".", -1, _
                                              ".", -1, _
                                              ".", ".")

                            End With
                        End If


                        oCleGsof.dttEC.Rows.Add(oCleGsof.dttEC.NewRow)
                        With oCleGsof.dttEC.Rows(oCleGsof.dttEC.Rows.Count - 1)
                            .Item("codditt") = "."
                            .Item("codditt") = strDittaCorrente
                            .Item("ec_codart") = NTSCStr(aAttDetta(nIndex2).Item("apd_codart"))
                            .Item("ec_datcons") = NTSCDate(strNuofData)
                            .Item("ec_unmis") = NTSCStr(dttArtico.Rows(0).Item("ar_unmis"))
                            ' ec_colli keeps the quantity as entered on the detail row, while
                            ' ec_quant holds the figure that may have been converted.
                            .Item("ec_colli") = NTSCDec(aAttDetta(nIndex2).Item("apd_quantfa"))
                            .Item("ec_quant") = nQuanta1
                            .Item("ec_prezzo") = nPrezzo
                            ' A nonzero exercise code from the lead wins over the article's own
                            ' VAT code.
                            .Item("ec_codiva") = NTSCInt(IIf(nAnagCodese <> 0, nAnagCodese, NTSCInt(dttArtico.Rows(0).Item("ar_codiva"))))
                            .Item("ec_note") = NTSCStr(aAtt(nIndex).Item("ap_note"))
                            .Item("ec_prelist") = 0
                            .Item("ec_codcfam") = NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codcfam"))
                            .Item("ec_valore") = nValore
                            .Item("ec_codattp") = aAttDetta(nIndex2).Item("apd_codattp")
                            .Item("ec_codrica") = 0
                            ' APD_RIGA links the quote row back to its source detail row; activity
                            ' description rows and spare-part rows carry 0 here.
                            .Item("ec_apriga") = aAttDetta(nIndex2).Item("APD_RIGA")
                        End With
                    End If
                Next nIndex2
                ' Leggo il ricambio associato al tipo attività da svolgere
                strAttPrevEscl = "ri_tipoadde IN ("
                ' Spare parts of the activity are selected with the same billable charge-type
                ' filter, applied to the ri_ columns.
                For nIndex2 = 0 To strElencoTipoAddeOff.Length - 1
                    strAttPrevEscl += CStrSQL(strElencoTipoAddeOff(nIndex2)) & ", "
                Next
                If strAttPrevEscl <> "ri_tipoadde IN (" Then
                    strAttPrevEscl = strAttPrevEscl.Substring(0, strAttPrevEscl.Length - 2) & ") "
                End If
                strAttPrevEscl += " AND ri_codattp = " & aAtt(nIndex).Item("ap_codattp").ToString

                aRicambi = dsShared.Tables("NNRICAMBI").Select(strAttPrevEscl)
                ' Every selected spare part is recorded, including those skipped below for a blank
                ' or unknown article, so all of them are marked "E" after saving.
                lRicambiOfferta.AddRange(aRicambi)
                For nIndex2 = 0 To aRicambi.Length - 1
                    ' Salto i vecchi ricambi senza codice articolo
                    If NTSCStr(aRicambi(nIndex2).Item("ri_codart")).Trim = "" Then
                        Continue For
                    End If

                    ' The spare part's own article is looked up only to read its unit and its
                    ' replacement article code.
                    oCldGchi.ValCodiceDb(NTSCStr(aRicambi(nIndex2).Item("ri_codart")), strDittaCorrente, "ARTICO", "S", , dttArtico)
                    ' As for the detail rows, a spare part whose article is not found gives no quote row.
                    If dttArtico.Rows.Count = 0 Then Continue For

                    '<<<<<<<<<<<< INIZIO SELEZIONE RICAMBIO DA INSERIRE IN FASE ACCETTAZIONE CHIAMATA >>>>>>>>>>>>>>>>

                    strRicaTchi = ""

                    ' The call type's spare-part article is read again for each spare part; its
                    ' result is the second choice when selecting which article to bill.
                    oCldGchi.OffertaGetArticoloRicambio(strDittaCorrente, NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codtchi")), dsTmp)
                    If dsTmp.Tables("TABTCHI").Rows.Count > 0 Then
                        strRicaTchi = Trim(NTSCStr(dsTmp.Tables("TABTCHI").Rows(0).Item("tb_codartri")))
                    End If
                    ' Se sull'articolo è indicato un articolo di ricambio uso quello, altrimenti
                    ' quello del tipo chiamata o, in mancanza, il codice articolo di ricambio generico
                    If NTSCStr(dttArtico.Rows(0).Item("ar_cartric")) <> "" Then
                        strRicaSele = NTSCStr(dttArtico.Rows(0).Item("ar_cartric"))
                    Else
                        If strRicaTchi <> "" Then
                            strRicaSele = strRicaTchi
                        Else
                            strRicaSele = strCodartFatturazioneRicambiInterventi
                        End If
                    End If

                    '<<<<<<<<<<<< FINE SELEZIONE RICAMBIO DA INSERIRE IN FASE ACCETTAZIONE CHIAMATA >>>>>>>>>>>>>>>>

                    Select Case NTSCStr(aRicambi(nIndex2).Item("RI_TIPOADDE"))
                        ' Pricing follows the same rule as detail rows: only P and Q keep the
                        ' entered price and value.
                        Case "P", "Q"
                            ' Gestione addebiti in percentuale e quantità indicata dall'utente
                            nPrezzo = NTSCDec(aRicambi(nIndex2).Item("RI_PREZZOFA"))
                            nValore = NTSCDec(aRicambi(nIndex2).Item("RI_VALOREFA"))
                        Case Else
                            ' Gestione addebiti tempo/ricambi da MagoWeb
                            nPrezzo = 0
                            nValore = 0
                    End Select
                    ' Leggo la quantita' ritornata da MagoWeb
                    nQuanta1 = 0
                    ' The spare part's billing unit is compared with its own article's unit. When
                    ' they differ, the conversion is run for the selected billing article from
                    ' RI_UNMISFA.
                    If UCase(NTSCStr(aRicambi(nIndex2).Item("RI_UNMISFA"))) = UCase(NTSCStr(dttArtico.Rows(0).Item("ar_unmis"))) Then
                        nQuanta1 = NTSCDec(aRicambi(nIndex2).Item("RI_QUANTFA"))
                    Else
                        With CType(oCleComm, CLELBMENU)
                            .ConvQuantUMP(strDittaCorrente, _
                                       strRicaSele, NTSCStr(aRicambi(nIndex2).Item("RI_UNMISFA")), _
                                         NTSCDec(aRicambi(nIndex2).Item("RI_QUANTFA")), , _
                          , _
                           , nQuanta1, bArtOk, , 3, ".", ".", -1, ".", -1, _
                          ".", ".")

                        End With
                    End If
                    ' VAT is the lead's exercise code when nonzero; otherwise it is the billing
                    ' article's VAT code, provided that article is found.
                    nCodiva = nAnagCodese
                    If Not (strRicaSele = "") And _
                      oCldGchi.ValCodiceDb(strRicaSele, strDittaCorrente, "ARTICO", "S", , dttTmp) Then
                        If nCodiva = 0 Then
                            nCodiva = NTSCInt(dttTmp.Rows(0).Item("ar_codiva"))
                        End If
                    End If

                    ' The row bills the selected article, not the spare part's own, but keeps the
                    ' spare part's descriptions, billing unit and six discounts.
                    oCleGsof.dttEC.Rows.Add(oCleGsof.dttEC.NewRow)
                    With oCleGsof.dttEC.Rows(oCleGsof.dttEC.Rows.Count - 1)
                        .Item("codditt") = "."
                        .Item("codditt") = strDittaCorrente
                        .Item("ec_codart") = strRicaSele
                        .Item("ec_descr") = NTSCStr(aRicambi(nIndex2).Item("ri_descr"))
                        .Item("ec_desint") = NTSCStr(aRicambi(nIndex2).Item("ri_desint"))
                        .Item("ec_unmis") = NTSCStr(aRicambi(nIndex2).Item("RI_UNMISFA"))
                        .Item("ec_colli") = NTSCDec(aRicambi(nIndex2).Item("RI_QUANTFA"))
                        .Item("ec_quant") = nQuanta1
                        .Item("ec_prezzo") = nPrezzo
                        .Item("ec_scont1") = NTSCDec(aRicambi(nIndex2).Item("RI_SCONTFA1"))
                        .Item("ec_scont2") = NTSCDec(aRicambi(nIndex2).Item("RI_SCONTFA2"))
                        .Item("ec_scont3") = NTSCDec(aRicambi(nIndex2).Item("RI_SCONTFA3"))
                        .Item("ec_scont4") = NTSCDec(aRicambi(nIndex2).Item("RI_SCONTFA4"))
                        .Item("ec_scont5") = NTSCDec(aRicambi(nIndex2).Item("RI_SCONTFA5"))
                        .Item("ec_scont6") = NTSCDec(aRicambi(nIndex2).Item("RI_SCONTFA6"))
                        .Item("ec_codiva") = nCodiva
                        .Item("ec_note") = NTSCStr(aRicambi(nIndex2).Item("ri_note"))
                        .Item("ec_prelist") = 0
                        .Item("ec_codcfam") = NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codcfam"))
                        .Item("ec_valore") = nValore
                        .Item("ec_codattp") = aRicambi(nIndex2).Item("RI_CODATTP")
                        ' RI_CODRICA links the quote row back to the spare part; detail and
                        ' description rows carry 0.
                        .Item("ec_codrica") = aRicambi(nIndex2).Item("RI_CODRICA")
                        .Item("ec_apriga") = 0
                    End With
                Next nIndex2
            Next nIndex
            ' Salvo l'offerta
            If Not oCleGsof.SalvaOfferta("N") Then
                ' If the save fails, the shared activities and spare parts keep their state, so
                ' the run can be repeated.
                Return False
            End If
            ' Spare parts used for the quote are set to "E" in memory only.
            For Each dtrRicambio As DataRow In lRicambiOfferta
                dtrRicambio.Item("ri_conferm") = "E"
            Next
            ' AcceptChanges commits these edits in the shared DataSet, so the rows no longer count
            ' as pending changes; the same is done for ATTPREVC below.
            dsShared.Tables("NNRICAMBI").AcceptChanges()
            ' Setting ap_conferm to 'S' removes these activities from the 'N' checks on later
            ' runs.
            If Not aAtt Is Nothing Then
                For nIndex = 0 To aAtt.Length - 1
                    aAtt(nIndex).Item("ap_conferm") = "S"
                Next
            End If
            dsShared.Tables("ATTPREVC").AcceptChanges()
            Return True
        Catch excErr As Exception
            ' GestErrorCallThrow decides whether the error is rethrown as an NTSException or sent
            ' to the caller as an event, in which case the method returns False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(excErr, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(excErr, Me, "", oApp.InfoError, "", False)))
                Return False
            End If
        End Try
    End Function

End Class
