' Builds the analytic accounting (CA2) postings for a service call while it is saved.
' SalvaChiamata_CompilaCa2 walks the call's ATTCONSCD detail rows in dsShared and filters them.
' For each row that stays, it calls the ControllaEsercizio, ControllaCausale, ControllaContiDA and
' entity-check helpers in that order, and then SalvaChiamata_CompilaPriana2, which routes the row
' by its type. Each helper reports a problem through ThrowRemoteEvent and returns False, and the
' first False ends the save. The order matters: later steps read the fiscal-year row, the cause
' row and the two account tables that earlier helpers return ByRef.
Imports SytaVan.CLN__STD

Partial Public Class CLECSGCHI
    Inherits CLE__BASE
#Region " Procedure Private "
#Region " Procedure Public "
#Region " Procedure Insert "
    ''' <summary>
    ''' Returns True without posting when the module bit is off or no cause slot is set. Returns
    ''' False on the first failed check or posting, and True otherwise. PRIANA2 in ds is emptied or
    ''' created before any row is handled.
    ''' </summary>
    Public Overridable Function SalvaChiamata_CompilaCa2(ByRef ds As DataSet) As Boolean
        Dim dttConoDPCC As New DataTable
        Dim dttPecs As New DataTable
        Dim dttconDare As New DataTable
        Dim dttconAvere As New DataTable
        Dim lContoCliente As Integer
        Dim dtrCaca As DataRow = Nothing
        Dim dtrEsco As DataRow = Nothing

        Dim dtrAttconsc As DataRow = Nothing

        Dim bRet As Boolean = True

        Try
            ' When bit 128 of the company's module mask is clear, analytic posting is skipped and
            ' the save counts as successful.
            If (Me.ModuliSupDittaDitt(strDittaCorrente) And 128) = 0 Then
                SalvaChiamata_CompilaCa2 = True
                Exit Function
            End If


            ' The parameter row read here supplies the eleven cause slots, tb_codcaca1 to
            ' tb_codcaca11. If it cannot be read, the whole save fails.
            If Not oCldGchi.ValCodiceDb("1", strDittaCorrente, "TABPECS", "N", "", dttPecs) Then
                SalvaChiamata_CompilaCa2 = False
                Exit Function
            End If

            ' Each slot n serves the call rows whose acd_riga is n. When all eleven are zero, no
            ' row could ever be posted, so the method returns at once.
            If NTSCInt(dttPecs.Rows(0).Item("tb_codcaca1")) = 0 And NTSCInt(dttPecs.Rows(0).Item("tb_codcaca2")) = 0 And NTSCInt(dttPecs.Rows(0).Item("tb_codcaca3")) = 0 And NTSCInt(dttPecs.Rows(0).Item("tb_codcaca4")) = 0 And NTSCInt(dttPecs.Rows(0).Item("tb_codcaca5")) = 0 And NTSCInt(dttPecs.Rows(0).Item("tb_codcaca6")) = 0 And NTSCInt(dttPecs.Rows(0).Item("tb_codcaca7")) = 0 And NTSCInt(dttPecs.Rows(0).Item("tb_codcaca8")) = 0 And NTSCInt(dttPecs.Rows(0).Item("tb_codcaca9")) = 0 And NTSCInt(dttPecs.Rows(0).Item("tb_codcaca10")) = 0 And NTSCInt(dttPecs.Rows(0).Item("tb_codcaca11")) = 0 Then
                SalvaChiamata_CompilaCa2 = True
                ' Nessuna causale indicata. In alcuni casi è funzionante, quindi non dichiaro errore
                Exit Function
            End If

            '------------------------------RECUPERO IL CONTO DEL CLIENTE
            Dim dttNNchiam As DataTable = dsShared.Tables("NNCHIAM")

            ' The lead code on the first NNCHIAM row picks the lead record, and its le_conto
            ' becomes the customer account passed to every posting.
            oCldGchi.ValCodiceDb(NTSCStr(dttNNchiam.Rows(0).Item("op_codlead")), strDittaCorrente, "LEADS", "N", "", dttConoDPCC)

            lContoCliente = NTSCInt(dttConoDPCC.Rows(0).Item("le_conto"))
            ' A lead with no account, for example le_conto = 0, falls back to lContoScarico.
            If lContoCliente = 0 Then
                lContoCliente = lContoScarico
            End If
            ' The same table is reused below to receive the PRIANA2 structure, so the lead row is
            ' removed first.
            dttConoDPCC.Clear()

            '---------------------------INZIALIZZO DATATABLE DELLE CAUSALI E TABELLE CA2: PRIANA2
            If ds.Tables.Contains("PRIANA2") Then
                ' Postings and timesheet rows left from a previous save are dropped, so every save
                ' rebuilds PRIANA2 and LAVMANO from the call rows.
                ds.Tables("PRIANA2").Clear()
                If ds.Tables.Contains("LAVMANO") Then ds.Tables("LAVMANO").Clear()
            Else
                ' On a first save ds has no PRIANA2 yet. Only the table structure is read from the
                ' database here.
                If Not oCldGchi.GetTableStructure("PRIANA2", False, dttConoDPCC) Then
                    SalvaChiamata_CompilaCa2 = False
                    Exit Function
                End If
                ' Clone copies the schema without rows, so ds gets an empty PRIANA2 that
                ' SetTableDefaultValueFromDB then fills with column defaults.
                ds.Tables.Add(dttConoDPCC.Clone)
                dttConoDPCC.Dispose()

                oCldGchi.SetTableDefaultValueFromDB("PRIANA2", ds)
            End If

            'scorro le righe di ATTCONSCD
            For Each dtrAttcd As DataRow In dsShared.Tables("ATTCONSCD").Rows
                'ATTCONSC è legata univocamente alle ATTCONSCD
                dtrAttconsc = dsShared.Tables("ATTCONSC").Select("ac_codattc = " & dtrAttcd("acd_codattc").ToString)(0)

                ' The cause slot is chosen by the row number. For example, a row with acd_riga = 3
                ' reads tb_codcaca3, and it is skipped when that slot is 0.
                If NTSCInt(dttPecs.Rows(0).Item("tb_codcaca" & CStr(NTSCInt(dtrAttcd.Item("acd_riga"))))) = 0 Then
                    ' La causale non è indicata in questa riga della chiamata, salto questa riga (che sarà infatti una riga di attività in dsShared
                    Continue For
                ElseIf NTSCInt(dtrAttcd("acd_contoca")) = 0 Then
                    ' La gestione "generale" non è attiva. Si è scelto di non salvare le info analitiche a contorno divise per riga della chiamata
                    Continue For
                ElseIf NTSCDec(dtrAttcd("acd_quant")) = 0 And _
                        NTSCDec(dtrAttcd("acd_valore")) = 0 Then
                    ' non valorizzato. Salto la riga
                    Continue For
                End If

                '------------------------ CONTROLLO CHE IL VALORE AC_DATAESEC RIENTRI IN UN INTERVALLO DEI CAMPI "TB_DTINESER" E "TB_DTFIESER" DELLA TABELLA TABESCO
                If Not SalvaChiamata_CompilaCa2_ControllaEsercizio(NTSCDate(dtrAttconsc.Item("ac_dataesec")), dtrEsco) Then
                    ' A missing fiscal year stops the whole save, not just this row. The helper
                    ' has already shown the message.
                    SalvaChiamata_CompilaCa2 = False
                    Exit Function
                End If

                ' dtrEsco is only valid after ControllaEsercizio succeeds, which is why this check
                ' comes after it. A year flagged "N" skips the row without any error.
                If NTSCStr(dtrEsco.Item("tb_gestcadp")) = "N" Then
                    ' gestione conti generale disattivata con causale utilizzata nella riga Attcd
                    Continue For
                End If


                '------------------------------CONTROLLO LA RIGA IN CAUSALE ATTCD, PER ACCERTARMI CHE ESISTA, E PRENDO LA RIGA PER AVERE DATI FUTURI
                If Not SalvaChiamata_CompilaCa2_ControllaCausale(dttPecs.Rows(0), NTSCInt(dtrAttcd.Item("acd_riga")), dtrCaca) Then
                    ' Causale non esistente in tabella causali (durante il refresh questo non dovrebbe essere possibile)
                    ' Se durante l'inserimento la causale non risultava accessibile, già era stoppato l'inserimento)
                    SalvaChiamata_CompilaCa2 = False
                    ' dtrCaca is filled only when this check succeeds. The quantity flags and the
                    ' credit account read below depend on it.
                    Exit Function
                End If

                'se la causale non gestisce le quantità e sulla riga non c'è il valore, salto la riga
                If NTSCStr(dtrCaca.Item("tb_dqta")) = "N" And _
                        NTSCStr(dtrCaca.Item("tb_aqta")) = "N" And _
                        NTSCDec(dtrAttcd.Item("acd_valore")) = 0 Then
                    ' A cause that handles quantities on neither side needs a value. With tb_dqta
                    ' = "N", tb_aqta = "N" and acd_valore = 0 the row is skipped, even if
                    ' acd_quant is 5.
                    Continue For
                End If

                '-------------------------------------CONTROLLO ESISTENZA DARE E AVERE SE SONO CORRETTI---> CON ANAGCA----------------
                If Not SalvaChiamata_CompilaCa2_ControllaContiDA(NTSCInt(dtrAttcd.Item("acd_contoca")), NTSCInt(dtrCaca.Item("tb_acontoca")), NTSCInt(dtrAttcd.Item("acd_riga")), dttconDare, dttconAvere) Then
                    SalvaChiamata_CompilaCa2 = False
                    Exit Function
                End If
                '-------------------------------------CONTROLLO VINCOLI IN CASO DI DARE AVERE INCORRETTI---> CON ANAGCA----------------
                If Not SalvaChiamata_CompilaCa2_ControllaEntitaCADCRichiesteDaiConti(dttconDare, dttconAvere, ds.Tables("NNCHIAM").Rows(0)) Then
                    SalvaChiamata_CompilaCa2 = False
                    Exit Function
                End If
                '---------------------------------CONTROLLO ARTICOLO SE NON VENGA DICHIARATO NULL OPPURE NESSUN ARTICOLO NELLA CAUSALE CORRELATA
                If NTSCStr(dtrAttcd.Item("acd_codart")).Trim = "" And _
                        (NTSCStr(dttconDare.Rows(0).Item("ac_richarti")) = "S" Or NTSCStr(dttconAvere.Rows(0).Item("ac_richarti")) = "S") Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129666848009443359, "ATTENZIONE: impossibile salvare la registrazione delle lavorazioni in Contabilità analitica DC:" & vbCrLf & "il conto DARE e/o il conto AVERE richiedono l'articolo che non risulta essere stato indicato sulla lavorazione.")))
                    SalvaChiamata_CompilaCa2 = False
                    Exit Function
                End If

                ' Only rows that passed every check above reach here. They carry the cause code,
                ' the fiscal-year code, the customer account and the first row of each account
                ' table.
                bRet = SalvaChiamata_CompilaPriana2(NTSCInt(dtrCaca.Item("tb_codcaca")), _
                                                             NTSCInt(dtrEsco.Item("tb_codesco")), _
                                                             lContoCliente, _
                                                             dtrAttcd, _
                                                             dtrAttconsc, _
                                                             dttconDare.Rows(0), dttconAvere.Rows(0), ds)
                ' Rows after a failed one are not processed. Postings already added to PRIANA2 for
                ' earlier rows stay in ds.
                If Not bRet Then Exit For
            Next dtrAttcd
            ' The first row whose posting fails ends the loop, and its False reaches the caller.
            SalvaChiamata_CompilaCa2 = bRet
        Catch ex As Exception
            ' GestErrorCallThrow chooses between rethrowing the error as NTSException and sending
            ' it as a remote event. In the event case the function result was never assigned, so
            ' the caller gets False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", _
                    GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' These tables are cleared on every exit, including the early Exit Function paths,
            ' because Finally always runs.
            dttConoDPCC.Clear()
            dttPecs.Clear()
            dttconDare.Clear()
            dttconAvere.Clear()
        End Try
    End Function
    ''' <summary>
    ''' Loads the whole TABCACA table, finds the cause configured in slot nAcdRiga of the parameter
    ''' row and returns it ByRef. It fails with a message when the cause is missing or has no credit
    ''' contra account. If the table cannot be read, it returns False without its own message.
    ''' </summary>
    Public Overridable Function SalvaChiamata_CompilaCa2_ControllaCausale(ByVal dtrPecs As DataRow, ByVal nAcdRiga As Integer, ByRef dtrCaca As DataRow) As Boolean
        Dim dtsCaca As New DataSet
        Dim dtrCaus() As DataRow = Nothing

        Try
            If oCldGchi.LeggiTabellaSemplice(strDittaCorrente, "TABCACA", dtsCaca) Then
                ' The filter is built from the slot's integer value. Select returns every matching
                ' row, and only the first is used.
                dtrCaus = dtsCaca.Tables("TABCACA").Select("tb_codcaca = " & CStr(NTSCInt(dtrPecs.Item("tb_codcaca" & CStr(nAcdRiga)))))
                If dtrCaus.Length <> 0 Then
                    ' This row is the one later read for tb_codcaca, tb_dqta, tb_aqta and
                    ' tb_acontoca.
                    dtrCaca = dtrCaus(0)
                Else
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129666822686904297, "ATTENZIONE: impossibile salvare la registrazione delle lavorazioni in Contabilità analitica DC: causale '|" + dtrPecs.Item("tb_codcaca" & CStr(nAcdRiga)).ToString + "|' non presente nelle causali di CA.")))
                    Return False
                End If
                ' tb_acontoca becomes the credit account in ControllaContiDA, so a zero value
                ' would leave the posting without a credit side.
                If NTSCInt(dtrCaca.Item("tb_acontoca")) = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129666824988544922, "ATTENZIONE: impossibile salvare la registrazione delle lavorazioni in Contabilità analitica DC: nella causale di CA '|" + dtrPecs.Item("tb_codcaca" & CStr(nAcdRiga)).ToString + "|' non è presente il conto di contropartita AVERE.")))
                    Return False
                End If
            Else
                Return False
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", _
                    GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns ByRef the TABESCO row whose start and end dates both enclose the execution date,
    ''' bounds included. If ranges overlap, the first row Select returns is used. When no year
    ''' covers the date, a message is sent and False returned.
    ''' </summary>
    Public Overridable Function SalvaChiamata_CompilaCa2_ControllaEsercizio(ByVal dtDataEsec As Date, ByRef dtrEsco As DataRow) As Boolean
        'PER PRENDERE LA RIGA DELL'ESERCIZIO CONTABILE, DECIDO DI NON DICHIARARE LO 0 PER IL NESSUNO,PERCHE' SONO PARAMETRI CHE DOVREBBERO ESSERE SEMPRE VALIDI.
        Dim dtsEsco As New DataSet
        Dim dtrEscos() As DataRow = Nothing

        Try
            If oCldGchi.LeggiTabellaSemplice(strDittaCorrente, "TABESCO", dtsEsco) Then
                ' CDataSQL formats the date for the DataTable filter, and <= and >= make both
                ' range ends inclusive.
                dtrEscos = dtsEsco.Tables("TABESCO").Select("tb_dtineser <= " & CDataSQL(dtDataEsec) & " AND tb_dtfieser >= " & CDataSQL(dtDataEsec))
                If dtrEscos.Length <> 0 Then
                    dtrEsco = dtrEscos(0)
                Else
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129666829112929687, "ATTENZIONE: non è stato trovato nessun esercizio contabile che contenga la data '|" + dtDataEsec.ToShortDateString + "|'")))
                    Return False
                End If
            Else
                Return False
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", _
                    GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' Validates the debit and credit accounts against the ANAGCA analytic chart and returns their
    ''' records ByRef for the later required-entity and article checks. Accounts must exist, share
    ''' the same accrual setting that is not "S", and must not require division or plant.
    ''' </summary>
    Public Overridable Function SalvaChiamata_CompilaCa2_ControllaContiDA(ByVal lContoDare As Integer, ByVal lContoAvere As Integer, ByVal nAcdriga As Integer, ByRef dttConDare As DataTable, ByRef dttConAvere As DataTable) As Boolean
        Try

            If Not oCldGchi.ValCodiceDb(NTSCStr(lContoDare), strDittaCorrente, "ANAGCA", "N", "", dttConDare) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129666841263652345, "Il conto DARE |" & lContoDare.ToString & "| non è stato trovato tra i sottoconti del PDC CADC")))
                Return False
            End If

            If Not oCldGchi.ValCodiceDb(NTSCStr(lContoAvere), strDittaCorrente, "ANAGCA", "N", "", dttConAvere) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129666841263652346, "Il conto AVERE |" & lContoAvere.ToString & "| non è stato trovato tra i sottoconti del PDC CADC")))
                Return False
            End If

            ' Only equal values other than "S" pass. For example, "N"/"N" passes, while "N"/"S"
            ' and "S"/"S" are both rejected.
            If (NTSCStr(dttConDare.Rows(0).Item("ac_accperi")) <> NTSCStr(dttConAvere.Rows(0).Item("ac_accperi"))) Or _
            NTSCStr(dttConDare.Rows(0).Item("ac_accperi")) = "S" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129666841263652344, "ATTENZIONE: impossibile salvare la registrazione della lavorazione '|" & nAcdriga.ToString & "|' in Contabilità analitica DC:" & vbCrLf & _
                                                         "Il conto DARE |" & lContoDare.ToString & "| non ha la stessa gestione date di competenza del conto AVERE |" & lContoAvere.ToString & _
                                                         "| oppure i conti sono gestiti a 'Periodo di competenza economica'")))
                Return False
            End If

            ' Division and plant are never supplied by a call, so any account that requires them
            ' blocks the posting.
            If NTSCStr(dttConDare.Rows(0).Item("ac_richdivi")) = "S" Or _
            NTSCStr(dttConAvere.Rows(0).Item("ac_richdivi")) = "S" Or _
            NTSCStr(dttConDare.Rows(0).Item("ac_richstab")) = "S" Or _
            NTSCStr(dttConAvere.Rows(0).Item("ac_richstab")) = "S" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129666848258808594, "ATTENZIONE: impossibile salvare la registrazione delle lavorazioni in Contabilità analitica DC:" & vbCrLf & _
                "il conto DARE e/o il conto AVERE richiedono la divisione e/o lo stabilimento che non possono essere gestita in questo contesto")))
                Return False
            End If

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", _
                    GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' Checks that the call header supplies each analytic entity that either account marks as
    ''' required: centre, family line and job order. Checking stops at the first missing one, and
    ''' that one is reported.
    ''' </summary>
    Public Overridable Function SalvaChiamata_CompilaCa2_ControllaEntitaCADCRichiesteDaiConti(ByVal dttConDare As DataTable, ByVal dttConAvere As DataTable, ByVal dtrNnchiam As DataRow) As Boolean

        Try
            With dtrNnchiam
                ' Centre and job order count as missing when their numeric code is 0. The family
                ' line counts as missing when its text is blank after trimming.
                If NTSCInt(.Item("op_codcena")) = 0 And (NTSCStr(dttConDare.Rows(0).Item("ac_richcena")) = "S" Or NTSCStr(dttConAvere.Rows(0).Item("ac_richcena")) = "S") Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129666848796640625, "ATTENZIONE: impossibile salvare la registrazione delle lavorazioni in Contabilità analitica DC:" & vbCrLf & _
                                                              "il conto DARE e/o il conto AVERE richiedono il centro che non risulta essere stato indicato")))
                    Return False
                End If
                If NTSCStr(.Item("op_codcfam")).Trim = "" And _
                (NTSCStr(dttConDare.Rows(0).Item("ac_richcfam")) = "S" Or NTSCStr(dttConAvere.Rows(0).Item("ac_richcfam")) = "S") Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129666848822080078, "ATTENZIONE: impossibile salvare la registrazione delle lavorazioni in Contabilità analitica DC:" & vbCrLf & _
                                                             "il conto DARE e/o il conto AVERE richiedono la linea/famiglia che non risulta essere stata indicata")))
                    Return False
                End If
                If NTSCInt(.Item("op_commeca")) = 0 And (NTSCStr(dttConDare.Rows(0).Item("ac_richcomm")) = "S" Or NTSCStr(dttConAvere.Rows(0).Item("ac_richcomm")) = "S") Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129666843832197266, "ATTENZIONE: impossibile salvare la registrazione delle lavorazioni in Contabilità analitica DC:" & vbCrLf & _
                                                               "il conto DARE e/o il conto AVERE richiedono la commessa che non risulta essere stata indicata")))
                    Return False
                End If
            End With
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", _
                    GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Routes one validated call row to the posting builder that matches its type and passes
    ''' through all the data collected by the caller. The caller stops its loop on the first False
    ''' returned here.
    ''' </summary>
    Public Overridable Function SalvaChiamata_CompilaPriana2( _
            ByVal nCodcaca As Integer, _
            ByVal nCodesco As Integer, _
            ByVal lContocli As Integer, _
            ByVal dtrAttcd As DataRow, _
            ByVal dtrAttconsc As DataRow, _
            ByVal dtrConDare As DataRow, _
            ByVal dtrConAvere As DataRow, _
            ByRef ds As DataSet _
            ) As Boolean
        Dim Ris As Boolean = True

        Try
            ' Only rows of type "O" can take the timesheet path. Every other type goes straight to
            ' ConOrigine_B.
            Select Case NTSCStr(dtrAttcd("acd_tiporiga"))
                Case "O"
                    ' With timesheet capture on, the timesheet step runs first, and ConOrigine_O
                    ' runs only if that step returned True. With it off, "O" rows are handled like
                    ' any other type.
                    If bRilevaManodoperaInTimesheet Then

                        Ris = SalvaChiamata_CompilaPriana2_CercaSalvareTimesheet( _
                            nCodcaca, _
                            nCodesco, _
                            lContocli, _
                            dtrAttcd, _
                            dtrAttconsc, _
                            dtrConDare, dtrConAvere, ds)
                        If Ris Then
                            Ris = SalvaChiamata_CompilaPriana2_ConOrigine_O(nCodcaca, nCodesco, lContocli, dtrAttcd, dtrAttconsc, dtrConDare, dtrConAvere, ds)
                        End If

                    Else
                        Ris = SalvaChiamata_CompilaPriana2_ConOrigine_B(nCodcaca, nCodesco, lContocli, dtrAttcd, dtrAttconsc, dtrConDare, dtrConAvere, ds)
                    End If
                Case Else
                    Ris = SalvaChiamata_CompilaPriana2_ConOrigine_B(nCodcaca, nCodesco, lContocli, dtrAttcd, dtrAttconsc, dtrConDare, dtrConAvere, ds)
            End Select
            ' Ris keeps the result of the last step that ran, so a failed timesheet step returns
            ' False without calling ConOrigine_O.
            SalvaChiamata_CompilaPriana2 = Ris
        Catch ex As Exception
            ' Same error routing as the other methods: either rethrow as NTSException or send a
            ' remote event and return False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", _
                GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
#End Region  ' Insert
#End Region
#End Region

End Class
