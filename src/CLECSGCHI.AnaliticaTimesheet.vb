' Turns a consumed labour activity from a customer-service call into a timesheet row (LAVMANO) and
' a debit/credit analytic pair (PRIANA2), all built in the caller's DataSet. The first method
' checks that the business operator maps to a worker code, that a labour code is given and that
' neither account is a linking account. If all checks pass, it hands off to the LAVMANO builder;
' otherwise it raises one remote event listing every reason and returns False. The pair builder
' reads the newest LAVMANO row, so that row must be built first. Every step also needs NNCHIAM row
' 0 in the same DataSet.
Imports SytaVan.CLN__STD
Imports SytaVan.CLN_SQL
Imports SytaVan.CLDCSGCHI
Imports SytaVan.CLDBABASI
Imports SytaVan.CLDMERCE
Imports SytaVan.CLDBACLOR
Imports System.Text

' <PROGETTO>-<OGGETTO> [questa porzione di codice non deve essere modificato o cancellato]
Partial Public Class CLECSGCHI
    Inherits CLE__BASE

    '*-------------------------------------------------------------
    '* Classe  : CLECSGCHI
    '* Namespace: SytaVan
    '* Tipo d'oggetto: Business Entities
    '*-------------------------------------------------------------
    '*-------------------------------------------------------------
    'Member Variables BEGIN
    '*-------------------------------------------------------------
    '*-------------------------------------------------------------
    'Member Variables END
    '*-------------------------------------------------------------

#Region "Late Binding Functions"
    '********************* METODO ************************
    Public Overridable Function SalvaChiamata_CompilaPriana2_CercaSalvareTimesheet(ByVal nCodcaca As Integer, ByVal nCodesco As Integer, ByVal lContocli As Integer, ByVal dtrAttcd As DataRow, ByVal dtrAttconsc As DataRow, ByVal dtrConDare As DataRow, ByVal dtrConAvere As DataRow, ByRef ds As DataSet) As Boolean
        '********************* PARAMETRI DA VALORIZZARE ************************
        Dim bRet As Boolean = True
        ' Receives the ORGANIG lookup result; only row 0 is read, and if the lookup returns no
        ' rows that read throws into the Catch block.
        Dim dtbLoc As DataTable
        Dim nCodope As Integer = 0
        Dim nCodlavo As Integer
        Dim nOpeIns As Integer = 0
        nCodlavo = 0
        dtbLoc = New DataTable
        bRet = True
        Dim sbError As New StringBuilder
        Dim sbMess As New StringBuilder


        Try

            'recupera il codice operatore dell'operatore di business dell'attività consuntivata
            nOpeIns = CLN__STD.NTSCInt(dtrAttconsc.Item("ac_opinc"))

            ' The business operator code is passed as a string to ValCodiceDb against ORGANIG, and
            ' og_codcope in the result gives the worker code.
            Me.oCldGchi.ValCodiceDb(CLN__STD.NTSCStr(nOpeIns), strDittaCorrente, "ORGANIG", "N", "", dtbLoc, "", "", "")
            nCodope = CLN__STD.NTSCInt(dtbLoc.Rows(0).Item("og_codcope"))

            'operatore di business non collegato ad un operatore
            If nCodope = 0 Then
                ' Failed checks are collected instead of returning at once, so one message can
                ' list all of them; for example, a missing worker code and a missing labour code
                ' give two lines under one heading.
                sbError.AppendLine(oApp.Tr(Me, 130930242317065807, "All'operatore di Business |" & nOpeIns & "| non è stato associato nessun codice operaio."))
                bRet = False
            End If

            nCodlavo = CLN__STD.NTSCInt(dtrAttcd.Item("acd_codlavo"))

            'lavorazione non indicata
            If nCodlavo = 0 Then
                sbError.AppendLine(oApp.Tr(Me, 130930242317065808, "Non è stata indicata nessuna lavorazione."))
                bRet = False
            End If
            Dim bChkContoColl As Integer
            ' Equals("S") matches only a value that is exactly the string "S"; DBNull or any other
            ' value counts as not a linking account, on either side.
            If dtrConDare.Item("ac_iscontocoll").Equals("S") OrElse dtrConAvere.Item("ac_iscontocoll").Equals("S") Then
                bChkContoColl = 1
            Else
                bChkContoColl = 0
            End If
            If bChkContoColl <> 0 Then
                sbError.AppendLine(oApp.Tr(Me, 129465561295457844, "Il conto DARE e/o il conto AVERE non devono essere dei conti di collegamento."))
                bRet = False
            End If

            ' The timesheet row is built only when all three checks passed, and the resolved
            ' worker code goes on as nCodcope.
            If bRet Then

                bRet = Me.SalvaChiamata_CompilaPriana2_ConOrigine_O_CompilaTimesheet(nCodcaca, nCodesco, lContocli, nCodope, dtrAttcd, dtrAttconsc, dtrConDare, dtrConAvere, ds)

            Else
                bRet = False
                ' The heading and the collected reasons go out as a remote event, not an
                ' exception, so the caller sees only the False return.
                sbMess.AppendLine(oApp.Tr(Me, 129465561295457845, "Attività di manodopera non può essere rilevata in timesheet in quanto:"))
                sbMess.Append(sbError.ToString())
                Me.ThrowRemoteEvent(New NTSEventArgs("", sbMess.ToString))


            End If

            Return bRet
        Catch ex As Exception
            ' GestErrorCallThrow chooses between rethrowing a wrapped NTSException and raising a
            ' remote event; on the event path Exit Function leaves the Boolean result at its
            ' default False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            Exit Function
        Finally

        End Try
    End Function


    ''' <summary>
    ''' Appends one LAVMANO row for the labour line and fills it from the activity rows, the debit
    ''' account and the NNCHIAM header; it does not check its inputs, since the checking method runs
    ''' before it.
    ''' </summary>
    Public Overridable Function SalvaChiamata_CompilaPriana2_ConOrigine_O_CompilaTimesheet(ByVal nCodcaca As Integer, ByVal nCodesco As Integer, ByVal lContocli As Integer, ByVal nCodcope As Integer, ByVal dtrAttcd As DataRow, ByVal dtrAttconsc As DataRow, ByVal dtrConDare As DataRow, ByVal dtrConAvere As DataRow, ByRef ds As DataSet) As Boolean
        '********************* PARAMETRI DA VALORIZZARE ************************

        Dim bRet As Boolean
        Dim rwLavMano As DataRow = Nothing
        Dim lContaProgriLavMano As Integer = 0
        Dim dtbLavMano As DataTable


        Try


            ' LAVMANO gets one row per labour line of the save; the entry builder reads the last
            ' one. Structure and database defaults are loaded only on the first call.
            If Not ds.Tables.Contains("LAVMANO") Then
                ' Clone copies only the schema into the DataSet, and the database defaults are
                ' then applied to that table, so new rows start with them.
                dtbLavMano = New DataTable
                If Not ocldBase.GetTableStructure("LAVMANO", False, dtbLavMano) Then
                    Return False
                End If
                ds.Tables.Add(dtbLavMano.Clone)
                Me.ocldBase.SetTableDefaultValueFromDB("LAVMANO", ds)
            End If

            ' The row is added and AcceptChanges is called before any field is set, so the whole
            ' table is Unchanged at that point and the assignments below leave this row in the
            ' Modified state, not Added.
            rwLavMano = ds.Tables("LAVMANO").NewRow()
            ds.Tables("LAVMANO").Rows.Add(rwLavMano)
            ds.Tables("LAVMANO").AcceptChanges()

            ' The number LegNuma returns for series "TS" is written to lcm_progr and passed back
            ' to AggNuma; the pair builder later copies it into pa2_idlavmano to link both
            ' analytic rows to this timesheet row.
            lContaProgriLavMano = ocldBase.LegNuma(strDittaCorrente, "TS", " ", 0, True)
            rwLavMano.Item("lcm_progr") = lContaProgriLavMano
            ocldBase.AggNuma(strDittaCorrente, "TS", " ", 0, lContaProgriLavMano, False, False)

            rwLavMano.Item("codditt") = strDittaCorrente
            rwLavMano.Item("lcm_escomp") = nCodesco
            rwLavMano.Item("lcm_codcaca") = nCodcaca
            rwLavMano.Item("lcm_datreg") = CLN__STD.NTSCDate(dtrAttconsc.Item("ac_dataesec"))
            rwLavMano.Item("lcm_integr") = "N"
            rwLavMano.Item("lcm_codcope") = nCodcope
            rwLavMano.Item("lcm_codlavo") = CLN__STD.NTSCInt(dtrAttcd.Item("acd_codlavo"))
            rwLavMano.Item("lcm_codcli") = lContocli
            ' Cost centre, family and job order come from the call header in NNCHIAM row 0, not
            ' from the activity rows.
            rwLavMano.Item("lcm_codcena") = CLN__STD.NTSCInt(ds.Tables("NNCHIAM").Rows(0).Item("op_codcena"))
            rwLavMano.Item("lcm_codcfam") = CLN__STD.NTSCStr(ds.Tables("NNCHIAM").Rows(0).Item("op_codcfam"))
            rwLavMano.Item("lcm_commeca") = CLN__STD.NTSCStr(ds.Tables("NNCHIAM").Rows(0).Item("op_commeca"))
            rwLavMano.Item("lcm_codart") = CLN__STD.NTSCStr(dtrAttcd.Item("acd_codart"))
            ' The unit is fixed to "HR", and the pair builder copies it from here to both entries.
            rwLavMano.Item("lcm_unmis") = "HR"
            rwLavMano.Item("lcm_conto") = CLN__STD.NTSCInt(dtrConDare.Item("ac_conto"))
            rwLavMano.Item("lcm_quantda") = CLN__STD.NTSCDec(dtrAttcd.Item("acd_quant"))
            rwLavMano.Item("lcm_importoda") = CLN__STD.NTSCDec(dtrAttcd.Item("acd_valore"))
            ' The hours-and-minutes quantity comes from column xxx_quant, while lcm_quantda above
            ' uses acd_quant.
            rwLavMano.Item("lcm_quanthhmm") = CLN__STD.NTSCDec(dtrAttcd.Item("xxx_quant"))
            rwLavMano.Item("lcm_codattc") = CLN__STD.NTSCInt(dtrAttcd.Item("acd_codattc"))
            ' The note joins call ID, planned activity and executed activity with "/", and the
            ' pair builder reuses it unchanged on both entries.
            rwLavMano.Item("lcm_note") = oApp.Tr(Me, 130930863623075487, "Rif. Customer Service (ID chiamata / cod. attività prevista / cod.attività eseguita) " & CLN__STD.NTSCStr(dtrAttconsc.Item("ac_codchia")) & "/" & CLN__STD.NTSCStr(dtrAttconsc.Item("ac_codattp")) & "/" & CLN__STD.NTSCStr(dtrAttconsc.Item("ac_codattc")))

            bRet = True


            Return bRet
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            Exit Function
        Finally

        End Try
    End Function


    ''' <summary>
    ''' Builds the debit/credit analytic pair for the labour row. It reads the last LAVMANO row, so it
    ''' needs the row built by SalvaChiamata_CompilaPriana2_ConOrigine_O_CompilaTimesheet in the
    ''' same DataSet. It also needs NNCHIAM row 0 and a PRIANA2 table.
    ''' </summary>
    Public Overridable Function SalvaChiamata_CompilaPriana2_ConOrigine_O(ByVal nCodcaca As Integer, ByVal nCodesco As Integer, ByVal lContocli As Integer, ByVal dtrAttcd As DataRow, ByVal dtrAttconsc As DataRow, ByVal dtrConDare As DataRow, ByVal dtrConAvere As DataRow, ByRef ds As DataSet) As Boolean
        Dim nProgr As Integer = 0
        Dim dtrLavMano As DataRow = Nothing
        Dim nIdLavMano As Integer = 0
        Dim strNote As String = ""
        Dim strUnmis As String = ""


        Try

            ' Only the newest LAVMANO row is used; with no LAVMANO table or an empty one, this
            ' line throws into the Catch block.
            dtrLavMano = ds.Tables("LAVMANO").Rows(ds.Tables("LAVMANO").Rows.Count - 1)
            nIdLavMano = CLN__STD.NTSCInt(dtrLavMano.Item("lcm_progr"))
            strNote = CLN__STD.NTSCStr(dtrLavMano.Item("lcm_note"))
            strUnmis = CLN__STD.NTSCStr(dtrLavMano.Item("lcm_unmis"))

            ' One "PX" number serves both rows of the pair, because ImportRow below copies
            ' pa2_progr; pa2_rigarg 1 and 2 tell the rows apart.
            nProgr = Me.oCldGchi.LegNuma(strDittaCorrente, "PX", " ", 0, True)
            Me.oCldGchi.AggNuma(strDittaCorrente, "PX", " ", 0, nProgr, False, False)

            'riga in DARE
            ds.Tables("PRIANA2").Rows.Add(ds.Tables("PRIANA2").NewRow())
            ' The row is added first and then reached as the last row, so every assignment in this
            ' block edits the row already in the table.
            With ds.Tables("PRIANA2").Rows(ds.Tables("PRIANA2").Rows.Count - 1)
                .Item("codditt") = strDittaCorrente
                .Item("pa2_progr") = nProgr
                .Item("pa2_origine") = "O"
                .Item("pa2_codcaca") = nCodcaca
                .Item("pa2_escomp") = nCodesco
                .Item("pa2_codattc") = dtrAttcd.Item("acd_codattc")
                .Item("pa2_acdriga") = dtrAttcd.Item("acd_riga")
                .Item("pa2_datreg") = CLN__STD.NTSCDate(dtrAttconsc.Item("ac_dataesec"))
                .Item("pa2_datini") = CLN__STD.NTSCDate(dtrAttconsc.Item("ac_dataesec"))
                .Item("pa2_datfin") = CLN__STD.NTSCDate(dtrAttconsc.Item("ac_dataesec"))
                .Item("pa2_integr") = "N"
                .Item("pa2_coddivi") = 0
                .Item("pa2_codstab") = 0
                .Item("pa2_ultagg") = ds.Tables("NNCHIAM").Rows(0).Item("op_ultagg")
                .Item("pa2_opnome") = ds.Tables("NNCHIAM").Rows(0).Item("op_opnome")
                .Item("pa2_rigarg") = 1
                ' Each row names the other through pa2_idrigacontrop: debit row 1 points to 2, and
                ' credit row 2 points back to 1.
                .Item("pa2_idrigacontrop") = 2
                .Item("pa2_conto") = dtrConDare.Item("ac_conto")
                .Item("pa2_darave") = "D"
                .Item("pa2_quant") = dtrAttcd.Item("acd_quant")
                .Item("pa2_quantda") = dtrAttcd.Item("acd_quant")
                .Item("pa2_importo") = dtrAttcd.Item("acd_valore")
                .Item("pa2_importoda") = dtrAttcd.Item("acd_valore")
                ' A dimension is copied only when the debit account's matching flag is not "N";
                ' otherwise the column keeps the value NewRow gave it.
                If CLN__STD.NTSCStr(dtrConDare.Item("ac_richcena")) <> "N" Then .Item("pa2_codcena") = ds.Tables("NNCHIAM").Rows(0).Item("op_codcena")
                If CLN__STD.NTSCStr(dtrConDare.Item("ac_richcfam")) <> "N" Then .Item("pa2_codcfam") = ds.Tables("NNCHIAM").Rows(0).Item("op_codcfam")
                If CLN__STD.NTSCStr(dtrConDare.Item("ac_richcomm")) <> "N" Then .Item("pa2_commeca") = ds.Tables("NNCHIAM").Rows(0).Item("op_commeca")
                If CLN__STD.NTSCStr(dtrConDare.Item("ac_richarti")) <> "N" Then .Item("pa2_codart") = CLN__STD.NTSCStr(dtrAttcd.Item("acd_codart"))
                If CLN__STD.NTSCStr(dtrConDare.Item("ac_richcli")) <> "N" Then .Item("pa2_codcli") = lContocli
                .Item("pa2_unmis") = strUnmis
                .Item("pa2_note") = strNote
                .Item("pa2_idlavmano") = nIdLavMano
            End With

            'riga in AVERE
            ds.Tables("PRIANA2").ImportRow(ds.Tables("PRIANA2").Rows(ds.Tables("PRIANA2").Rows.Count - 1))
            With ds.Tables("PRIANA2").Rows(ds.Tables("PRIANA2").Rows.Count - 1)
                .Item("pa2_rigarg") = 2
                .Item("pa2_idrigacontrop") = 1
                .Item("pa2_conto") = dtrConAvere.Item("ac_conto")
                ' Only the credit row gets a ledger value from ac_codmaca; the debit row keeps
                ' whatever NewRow gave it.
                .Item("pa2_mastro") = dtrConAvere.Item("ac_codmaca")
                .Item("pa2_darave") = "A"
                ' Signed fields are negated and the "da" fields stay positive; with acd_quant 3
                ' and acd_valore 120, debit has quant 3 / importo 120 and credit has -3 / -120,
                ' both with quantda 3 and importoda 120.
                .Item("pa2_quant") = CLN__STD.NTSCDec(dtrAttcd.Item("acd_quant")) * -1
                .Item("pa2_quantda") = dtrAttcd.Item("acd_quant")
                .Item("pa2_importo") = CLN__STD.NTSCDec(dtrAttcd.Item("acd_valore")) * -1
                .Item("pa2_importoda") = dtrAttcd.Item("acd_valore")
                ' The dimensions are blanked first because the copy carries the debit row's
                ' values; without this reset, dimensions the credit account does not ask for would
                ' leak over from the debit side.
                .Item("pa2_codcena") = 0
                .Item("pa2_codcfam") = " "
                .Item("pa2_commeca") = 0
                .Item("pa2_codart") = " "
                .Item("pa2_codcli") = 0
                ' The dimensions are then set again only where the credit account's own flags are
                ' not "N".
                If CLN__STD.NTSCStr(dtrConAvere.Item("ac_richcena")) <> "N" Then .Item("pa2_codcena") = ds.Tables("NNCHIAM").Rows(0).Item("op_codcena")
                If CLN__STD.NTSCStr(dtrConAvere.Item("ac_richcfam")) <> "N" Then .Item("pa2_codcfam") = ds.Tables("NNCHIAM").Rows(0).Item("op_codcfam")
                If CLN__STD.NTSCStr(dtrConAvere.Item("ac_richcomm")) <> "N" Then .Item("pa2_commeca") = ds.Tables("NNCHIAM").Rows(0).Item("op_commeca")
                If CLN__STD.NTSCStr(dtrConAvere.Item("ac_richarti")) <> "N" Then .Item("pa2_codart") = CLN__STD.NTSCStr(dtrAttcd.Item("acd_codart"))
                If CLN__STD.NTSCStr(dtrConAvere.Item("ac_richcli")) <> "N" Then .Item("pa2_codcli") = lContocli
                .Item("pa2_unmis") = strUnmis
                .Item("pa2_note") = strNote
                .Item("pa2_idlavmano") = nIdLavMano
            End With

            ' True is returned only after both rows are appended; an exception instead goes
            ' through the same GestErrorCallThrow choice as the other methods.
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            Exit Function
        Finally

        End Try
    End Function

#End Region

End Class
