' Validates edits to a service call row before each column change is committed. Every
' BeforeColUpdate_ handler receives a DataColumnChangeEventArgs and may rewrite e.ProposedValue.
' Some handlers fill a companion xx_ or op_ column. Others restore the old value or zero the
' field, and report the problem through ThrowRemoteEvent. Code lookups run through
' oCldGchi.ValCodiceDb for the current company strDittaCorrente, and contract numbers run through
' the GetContratto, GetRinnovoContratto and GetRinnovoSuccessivo lookups. The handlers share the
' dsShared tables NNCHIAM and NNCHIMAT and the call number lCodchia. In every handler an exception
' is either rethrown as NTSException or sent as a remote message, depending on GestErrorCallThrow.
Imports SytaVan.CLN__STD

Partial Public Class CLECSGCHI
    Inherits CLE__BASE

#Region " Gestione Eventi Utente "

    ''' <summary>
    ''' Checks the billing account against ANAGRA and copies its lookup result into xx_contofat, so
    ''' the description column always follows the code column.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_op_contofat(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim strRis As String = ""
        Dim myReturn As System.Data.DataTable = Nothing

        Try

            ' A value that converts to 0 is stored as a literal 0 and the description is blanked,
            ' with no lookup at all.
            If NTSCInt(e.ProposedValue) = 0 Then
                e.ProposedValue = 0
                e.Row("xx_contofat") = ""
                Exit Sub
            End If

            ' On success ValCodiceDb leaves in strRis the text that is copied into xx_contofat
            ' below; on failure strRis is not used.
            If Not (oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "ANAGRA", "N", strRis, myReturn, "", "", "")) Then
                ' Putting the row's current value back as the proposal rejects the edit, so the
                ' column keeps what it held before the user typed.
                e.ProposedValue = e.Row(e.Column.ColumnName)
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129479598388426884, "Conto fatturazione inesistente")))
                Exit Sub
            End If

            e.Row("xx_contofat") = strRis

            Exit Sub

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Same flow as the billing account handler, for the supplier account and its description in
    ''' xx_contofatf.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_op_contofatf(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim strRis As String = ""
        Dim myReturn As System.Data.DataTable = Nothing

        Try

            If NTSCInt(e.ProposedValue) = 0 Then
                e.ProposedValue = 0
                e.Row("xx_contofatf") = ""
                Exit Sub
            End If

            If Not (oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "ANAGRA", "N", strRis, myReturn, "", "", "")) Then
                e.ProposedValue = e.Row(e.Column.ColumnName)
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129479602150059300, "Conto fornitore inesistente")))
                Exit Sub
            End If

            e.Row("xx_contofatf") = strRis

            Exit Sub

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Same flow as the account handlers, but the code is looked up in TABCENA and the result goes
    ''' to xx_codcena.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_op_codcena(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim strRis As String = ""
        Dim myReturn As System.Data.DataTable = Nothing

        Try

            If NTSCInt(e.ProposedValue) = 0 Then
                e.ProposedValue = 0
                e.Row("xx_codcena") = ""
                Exit Sub
            End If

            If Not (oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "TABCENA", "N", strRis, myReturn, "", "", "")) Then
                e.ProposedValue = e.Row(e.Column.ColumnName)
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129479600424955528, "Centro inesistente")))
                Exit Sub
            End If

            e.Row("xx_codcena") = strRis

            Exit Sub

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Handles a text code rather than a number, so "empty" means a blank string instead of 0, and
    ''' the lookup uses flag "S" instead of "N".
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_op_codcfam(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim strRis As String = ""
        Dim myReturn As System.Data.DataTable = Nothing

        Try

            ' Both "" and " " count as empty, and both end up stored as a single space; for
            ' example "" becomes " ", while " " is left as is.
            If NTSCStr(e.ProposedValue) = "" Or NTSCStr(e.ProposedValue) = " " Then
                If NTSCStr(e.ProposedValue) <> " " Then
                    e.ProposedValue = " "
                End If
                e.Row("xx_codcfam") = ""
                Exit Sub
            End If

            If Not (oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "TABCFAM", "S", strRis, myReturn, "", "", "")) Then
                e.ProposedValue = e.Row(e.Column.ColumnName)
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129479601288684942, "Famiglia inesistente")))
                Exit Sub
            End If

            e.Row("xx_codcfam") = strRis

            Exit Sub

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Uppercases the serial number, and offers to add it to this call's serial list in NNCHIMAT
    ''' when it is new for the row's article. Afterwards it runs the contract proposal.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_op_matric1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim myEvent As NTSEventArgs = Nothing
        Dim SingleRow As System.Data.DataRow
        Dim StrMsg As String = ""

        Try
            ' Uppercasing first means the filter and comparison below treat "ab12" and "AB12" as
            ' the same serial.
            e.ProposedValue = UCase(e.ProposedValue.ToString)

            ' The offer is made only when an article is set, the serial is not empty, and the
            ' serial differs from the one already in op_matric1.
            If Trim(NTSCStr(e.Row("op_codart"))) <> "" And e.ProposedValue.ToString <> "" And NTSCStr(e.Row("op_matric1")) <> e.ProposedValue.ToString Then
                ' CStrSQL quotes the values for the DataTable.Select filter; a match on both
                ' serial and article means the serial is already listed.
                If dsShared.Tables("NNCHIMAT").Select("cm_matric = " & CStrSQL(e.ProposedValue.ToString) & " AND cm_codart = " & CStrSQL(NTSCStr(e.Row("op_codart")))).Length = 0 Then
                    StrMsg = "Inserire la matricola '|" & e.ProposedValue.ToString & "|'" & vbCrLf & "nell'elenco delle matricole di questa chiamata ?"
                    myEvent = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 129503559182139393, StrMsg))
                    ThrowRemoteEvent(myEvent)

                    ' RetValue is filled by whoever handles the remote MSG_YESNO event; any answer
                    ' other than "YES" leaves NNCHIMAT untouched.
                    If myEvent.RetValue = "YES" Then
                        dsShared.Tables("NNCHIMAT").Rows.Add(dsShared.Tables("NNCHIMAT").NewRow)
                        ' Rows.Add appends, so the last row is the one just created.
                        SingleRow = dsShared.Tables("NNCHIMAT").Rows(dsShared.Tables("NNCHIMAT").Rows.Count - 1)
                        SingleRow("codditt") = strDittaCorrente
                        SingleRow("cm_codchia") = lCodchia
                        SingleRow("cm_matric") = e.ProposedValue.ToString

                        SingleRow("cm_ultagg") = Date.Now
                        SingleRow("cm_opnome") = oApp.User.Nome
                        SingleRow("cm_codart") = NTSCStr(e.Row("op_codart"))
                        SingleRow = Nothing
                        ' AcceptChanges applies to the whole NNCHIMAT table, leaving the new row
                        ' and any other pending rows in the Unchanged state.
                        dsShared.Tables("NNCHIMAT").AcceptChanges()
                    End If
                End If
            End If
            ' Runs on every path that does not throw, whether or not a serial was added.
            PropostaIDContratto(True, e)

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Validates a time typed into xx_orachia with ValOra, then stores the ConvOra60Ora100
    ''' conversion in op_orachia; the xx_ column keeps the value as typed.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_xx_orachia(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Try
            ' An invalid time is reverted silently, with no message, unlike the code lookups
            ' above.
            If Not (ValOra(NTSCDec(e.ProposedValue))) Then
                e.ProposedValue = e.Row(e.Column.ColumnName)
                Exit Sub
            End If

            e.Row("op_orachia") = ConvOra60Ora100(NTSCDec(e.ProposedValue), 0)

            Exit Sub

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Same validation and conversion as the call time handler, writing op_orascad.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_xx_orascad(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Try
            If Not (ValOra(NTSCDec(e.ProposedValue))) Then
                e.ProposedValue = e.Row(e.Column.ColumnName)
                Exit Sub
            End If

            e.Row("op_orascad") = ConvOra60Ora100(NTSCDec(e.ProposedValue), 0)

            Exit Sub

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Same validation and conversion as the call time handler, writing op_orachiu.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_xx_orachiu(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Try
            If Not (ValOra(NTSCDec(e.ProposedValue))) Then
                e.ProposedValue = e.Row(e.Column.ColumnName)
                Exit Sub
            End If

            e.Row("op_orachiu") = ConvOra60Ora100(NTSCDec(e.ProposedValue), 0)

            Exit Sub

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Validates a contract number against the call's account and date. It first searches current
    ''' contracts, then renewals that were not renewed, then a later renewal. It asks for
    ''' confirmation on blocked or out-of-period contracts, and zeroes the number when it is
    ''' rejected.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_op_numcontr(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim myContratti As New DataTable
        Dim lContoChia As Integer
        Dim strDateDec, strDateScad As String
        Dim myEvent As NTSEventArgs = Nothing

        lContoChia = 0
        strDateDec = ""
        strDateScad = ""
        Try
            ' ChiamataConRiferimenti is consulted only on a real change, so re-entering the same
            ' number never reverts it.
            If NTSCInt(e.ProposedValue) <> NTSCInt(e.Row(e.Column.ColumnName)) Then
                If Not ChiamataConRiferimenti(False) Then
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    Exit Sub
                End If
            End If

            ' Evito la ricerca se sono in inserimento proposta contratto, o importo doc.
            If bInPropostaContratto = True Then Exit Sub

            ' Verifico il contenuto attuale generico
            If NTSCInt(e.ProposedValue) = 0 Then
                Exit Sub
            End If

            ' Verifico che sia noto un Lead prima della verifica sul numero contratto
            If NTSCInt(e.Row("op_codlead")) = 0 Then
                ' The number is zeroed rather than restored, so a previous contract number is also
                ' dropped when no Lead is set.
                e.ProposedValue = 0
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129660137622285156, "Indicare un Lead valido prima di passare all'inserimento di un numero contratto.")))
                Exit Sub
            End If

            ' The account comes from the first NNCHIAM row, which must exist here.
            lContoChia = NTSCInt(dsShared.Tables("NNCHIAM").Rows(0).Item("op_conto"))
            ' A failed lookup leaves the proposed number in place without any message.
            If Not (oCldGchi.GetContratto(strDittaCorrente, NTSCInt(e.ProposedValue), lContoChia, NTSCDate(e.Row("op_datchia")).ToShortDateString, myContratti)) Then
                Exit Sub
            End If

            ' Verifico se non esiste, e nel caso possibile, la possibilità di inserire numero contratto non rinnovato
            If myContratti.Rows.Count = 0 Then
                myContratti.Clear()

                ' Vedo se in setting abilito la verifica dei contratti non rinnovati, veramente legato a scatti
                If Not CBool(oCldGchi.GetSettingBus("BSCSGCHI", "OPZIONI", ".", "ProponiContrattiCostoCopiaNoRinnovo", "0", ".", "0")) Then
                    ' Cerco il contratto come non rinnovato da proporre al posto della data chiamata corrente
                    If Not (oCldGchi.GetRinnovoContratto(strDittaCorrente, NTSCInt(e.ProposedValue), lContoChia, NTSCDate(e.Row("op_datchia")).ToShortDateString, myContratti)) Then
                        ' This search runs only when the ProponiContrattiCostoCopiaNoRinnovo
                        ' setting reads false; for example, the default "0" gives CBool false, so
                        ' the search runs. When the setting is true, an unknown number is accepted
                        ' silently.
                        Exit Sub
                    End If

                    ' When rows are found here, the number is accepted with no blocked-contract
                    ' check, because that check sits only in the other branch.
                    If myContratti.Rows.Count = 0 Then
                        myContratti.Clear()
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129660148638388672, "Il Numero contratto indicato risulta essere inesistente, non rinnovato o passivo." & vbCrLf & "Ripetere la selezione.")))
                        e.ProposedValue = 0
                        Exit Sub
                    End If
                End If
            Else

                'se la chiamata non è ancora stata chiusa e il contratto trovato è disdettato e quindi il rinnovo risulta chiuso devo verificare se esiste un rinnovo valido per il contratto.
                If Not (NTSCStr(e.Row("op_status")) = "C" Or NTSCStr(e.Row("op_status")) = "Z") Then
                    ' This covers a contract with status D, a cancellation date and a renewal with
                    ' status C. If the call date is on or before that cancellation date, the
                    ' number is accepted at once, skipping both the renewal search and the blocked
                    ' check.
                    If NTSCStr(myContratti.Rows(0)("nnc_status")) = "D" And NTSCStr(myContratti.Rows(0)("nnc_datdisd")) <> "" And NTSCStr(myContratti.Rows(0)("nnr_statusp")) = "C" Then
                        If NTSCDate(e.Row("op_datchia")) <= NTSCDate(myContratti.Rows(0)("nnc_datdisd")) Then
                            myContratti.Clear()
                            GoTo ValContAtt
                        End If
                    End If
                    ' The found renewal's dates are saved before myContratti is cleared, so the
                    ' later confirmation message can show the old period.
                    strDateDec = NTSCDate(myContratti.Rows(0)("nnr_datadec")).ToShortDateString
                    strDateScad = NTSCDate(myContratti.Rows(0)("nnr_datascad")).ToShortDateString

                    ' Verifico se il numero indicato rientra in coerenza con la data della chiamata
                    If NTSCStr(myContratti.Rows(0)("nnc_status")) <> "C" Or NTSCStr(myContratti.Rows(0)("nnr_statusp")) <> "C" Then
                        ' Either status other than "C" sends the search to a later renewal, which
                        ' replaces the rows in myContratti.
                        myContratti.Clear()

                        If Not (oCldGchi.GetRinnovoSuccessivo(strDittaCorrente, NTSCInt(e.ProposedValue), lContoChia, NTSCDate(e.Row("op_datchia")).ToShortDateString, myContratti)) Then
                            Exit Sub
                        End If

                        ' From here on, Rows(0) is the later renewal; answering "YES" keeps the
                        ' number and moves on to the blocked check using that row.
                        If myContratti.Rows.Count > 0 Then
                            myEvent = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 129660155433505860, "Attenzione!" & vbCrLf & "Il numero contratto indicato possiede un rinnovo" & vbCrLf & "valido dal |" & NTSCDate(myContratti.Rows(0)("nnr_datadec")).ToShortDateString & "| al |" & NTSCDate(myContratti.Rows(0)("nnr_datascad")).ToShortDateString & "|" & vbCrLf & "mentre la data ricezione della Chiamata" & vbCrLf & "rientra in un rinnovo già chiuso o disdettato (dal |" & strDateDec & "| al |" & strDateScad & "|)." & vbCrLf & "Confermare ugualmente il numero di contratto?"))
                            ThrowRemoteEvent(myEvent)
                            If myEvent.RetValue = "NO" Then
                                myContratti.Clear()
                                e.ProposedValue = 0
                                Exit Sub
                            End If
                        Else
                            ' Without a later renewal, an open call cannot take the number: it is
                            ' zeroed after the message.
                            myContratti.Clear()
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129660149846777344, "Attenzione!" & vbCrLf & "Il numero indicato si riferisce ad un contratto chiuso o non rinnovato," & vbCrLf & "mentre la chiamata corrente risulta non ancora chiusa." & vbCrLf & "Ripetere l'inserimento.")))
                            e.ProposedValue = 0
                            Exit Sub
                        End If
                    End If
                End If

                ' For a closed call (status C or Z) this is the only check on a found contract;
                ' nnc_assbloc = "S" needs explicit confirmation.
                If NTSCStr(myContratti.Rows(0)("nnc_assbloc")) = "S" Then
                    myEvent = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 129660157501552735, "Attenzione!" & vbCrLf & "Il contratto indicato risulta essere bloccato." & vbCrLf & "Confermare il numero proposto?"))
                    ThrowRemoteEvent(myEvent)
                    If myEvent.RetValue = "NO" Then
                        myContratti.Clear()
                        e.ProposedValue = 0
                        Exit Sub
                    End If

                End If
                myContratti.Clear()
            End If

' Label target for the cancellation-date shortcut, which accepts the number as proposed.
ValContAtt:
            Exit Sub

        Catch Err As Exception
            ' Exceptions are rethrown or reported by the same rule as in the other handlers.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' Finally empties myContratti on every exit, including the early Exit Sub and GoTo
            ' paths and the error path.
            myContratti.Clear()
        End Try

    End Sub

#End Region


End Class
