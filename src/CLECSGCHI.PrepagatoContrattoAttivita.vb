' Validates and propagates edits on a call's header row and on its activity rows, using DataTable
' column-change handlers. Prepaid and contract handlers check values through oCldGchi lookups
' scoped by strDittaCorrente, then clear or refill the columns that depend on them. The activity
' handlers are generic: the Before handler routes each column to a Public method named
' AttivitBeforeColUpdate_<column>, found by reflection. It also writes the names of unchanged or
' rejected columns into strPrevCelValue, and the After handler reads and removes that marker so it
' skips those columns. Messages and yes/no questions reach the UI through ThrowRemoteEvent, and
' the answer is read back from RetValue.
Imports SytaVan.CLN__STD
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports SytaVan.CLNSTEXP
Imports SytaVan.DTO

Partial Public Class CLECSGCHI
    Inherits CLE__BASE


#Region " BeforeColUpdate FIELDS "

    ''' <summary>
    ''' Runs before the prepaid ID is stored, so assigning e.ProposedValue changes what is actually
    ''' written. Zero is accepted as "no prepaid". A non-zero ID is replaced with 0 when no lead is
    ''' set or the ID is not found. A blocked prepaid only raises a warning and keeps the typed ID.
    ''' </summary>
    Overridable Sub BeforeColUpdate_op_idprepag(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Dim strMsg As String = ""
        Dim dsTmp As DataSet = Nothing

        Try
            'Controllo che sia digitato un ID Prepagato valido
            If NTSCInt(e.ProposedValue) = 0 Then
                ' Clearing nnp_fattantic stops the row from keeping the advance-invoice value of a
                ' previously chosen prepaid.
                e.Row("nnp_fattantic") = ""
                Exit Sub
            End If

            ' Needs a lead first. Example: with op_codlead 0, typing 57 stores 0, blanks
            ' nnp_fattantic and shows the message.
            If NTSCInt(e.Row("op_codlead")) = 0 Then
                e.ProposedValue = 0
                e.Row("nnp_fattantic") = ""
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                                                              129660137622285157, _
                                                              "Indicare un Lead valido prima di passare all'inserimento di un ID prepagato.")))
                Exit Sub
            End If

            'DTNEsistenza: TRUE, Bloccata:TRUE

            If NTSCInt(e.ProposedValue) <> 0 Then

                ' GetPrepag fills dsTmp, and the next lines expect it to contain a table named
                ' NNPREPAG.
                Call oCldGchi.GetPrepag(strDittaCorrente, _
                                        NTSCStr(e.ProposedValue), _
                                        dsTmp)

                If dsTmp.Tables.Item("NNPREPAG").Rows.Count > 0 Then
                    ' The advance-invoice value is copied before the blocked check, so a blocked
                    ' prepaid still fills nnp_fattantic.
                    e.Row("nnp_fattantic") = dsTmp.Tables.Item("NNPREPAG").Rows(0).Item("nnp_fattantic")
                    ' Only the value "S" counts as blocked. The method then exits without touching
                    ' ProposedValue, so the blocked ID is still saved.
                    If NTSCStr(dsTmp.Tables.Item("NNPREPAG").Rows(0).Item("nnp_assbloc")) = "S" Then
                        strMsg = "Attenzione!" & vbNewLine & "Il prepagato selezionato risulta essere bloccato"
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                                                                      130080980139341934, _
                                                                      strMsg)))

                        Exit Sub
                    End If
                Else
                    strMsg = "Attenzione!" & vbNewLine & "Il prepagato indicato risulta essere inesistente"
                    ' An unknown ID is turned into 0 and its dependent field is blanked, so no
                    ' reference to a missing prepaid is kept.
                    e.ProposedValue = 0
                    e.Row("nnp_fattantic") = ""
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                                                                      130080979739026872, _
                                                                      strMsg)))
                    Exit Sub
                End If


            End If

        Catch ex As Exception
            ' GestErrorCallThrow decides how errors are reported. It either rethrows them as
            ' NTSException to the caller or sends the formatted error text to the UI as a remote
            ' event and lets the edit go on. Every handler below uses the same pattern.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try

    End Sub

#End Region

#Region " AfterColUpdate FIELDS "

    ''' <summary>
    ''' A new lead makes the contract, prepaid and customer-contact values obsolete, so they are
    ''' zeroed first. PropostaIDContratto then runs, so whatever it writes into these columns is
    ''' what remains. Finally the UI is told through the CAMBIOLEA: event.
    ''' </summary>
    Overridable Sub AfterColUpdate_op_codlead(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Try
            e.Row("op_numcontr") = 0
            e.Row("op_idprepag") = 0
            e.Row("op_respcl") = 0
            PropostaIDContratto(False, e)
            ThrowRemoteEvent(New NTSEventArgs("CAMBIOLEA:", ""))

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Reacts to a stored contract number. When the number really changed, the
    ''' public-administration codes (CUP, CIG, reference) are cleared. A prepaid is then proposed,
    ''' the call type and codes are taken from the contract when allowed, and the due date and hour
    ''' are recalculated.
    ''' </summary>
    Overridable Sub AfterColUpdate_op_numcontr(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Dim dNumHour As Decimal
        Dim dsTmp As System.Data.DataSet = Nothing

        Try

            ' lNumcontrPrev holds the contract number from before this edit. Example: previous 15
            ' and new 15 keeps op_cup, op_cig and op_riferimpa; new 20 clears them so that
            ' contract 20 can refill them below.
            If lNumcontrPrev <> NTSCInt(e.ProposedValue) Then
                e.Row("op_cup") = DBNull.Value
                e.Row("op_cig") = DBNull.Value
                e.Row("op_riferimpa") = DBNull.Value
            End If

            'Imposto l'Id prepagato
            Call PropostaPrepagato(e)

            'Recupero la tipologia chiamata dal contratto
            If NTSCInt(e.ProposedValue) <> 0 _
                And lNumcontrPrev <> NTSCInt(e.ProposedValue) _
                And dsShared.Tables("ATTPREVC").Rows.Count = 0 _
                And dsShared.Tables("ATTCONSC").Rows.Count = 0 Then

                ' The contract is read only when all four conditions hold. The new number is
                ' non-zero, it differs from the previous one, and neither ATTPREVC nor ATTCONSC
                ' has any row. If either activity table already holds rows, the current op_codtchi
                ' and the codes cleared above stay as they are.
                Call oCldGchi.GetNumContr(strDittaCorrente, _
                                                    NTSCStr(e.ProposedValue), _
                                                    dsTmp)
                If dsTmp.Tables.Item("NNCONTRAS").Rows.Count > 0 Then

                    ' The call type is converted with NTSCStr. The three public-administration
                    ' codes are copied raw, so a DBNull in the contract stays DBNull on the call.
                    e.Row("op_codtchi") = NTSCStr(dsTmp.Tables.Item("NNCONTRAS").Rows(0).Item("tb_codtchi"))
                    e.Row("op_cup") = dsTmp.Tables.Item("NNCONTRAS").Rows(0).Item("nnc_cup")
                    e.Row("op_cig") = dsTmp.Tables.Item("NNCONTRAS").Rows(0).Item("nnc_cig")
                    e.Row("op_riferimpa") = dsTmp.Tables.Item("NNCONTRAS").Rows(0).Item("nnc_riferimpa")

                End If

            End If

            'Attivo il calcolo automatico della data/ora scadenza
            If CalcolaGiorniOre(strDataTmp, dNumHour, e) Then
                ' The due date and hour are overwritten only when CalcolaGiorniOre returns True.
                ' Otherwise the values already on the row are kept.
                e.Row("op_datscad") = strDataTmp
                e.Row("xx_orascad") = dNumHour
            End If

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try

    End Sub

    Overridable Sub AfterColUpdate_op_codtchi(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Try
            ' A call-type change only sends CHECKCHIAM; any checking is done by whoever receives
            ' that event.
            ThrowRemoteEvent(New NTSEventArgs("CHECKCHIAM", ""))
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Generic after-change handler for the activity table. strPrevCelValue is a list of upper-case
    ''' column names, each followed by ";". A name in the list means the Before handler found the
    ''' value unchanged or rejected it. One entry is then consumed and nothing else happens: no
    ''' change flags, no grid refresh, no column handler.
    ''' </summary>
    Overridable Sub AttivitAfterColUpdate( _
    ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Dim oMi As System.Reflection.MethodInfo
        Dim strFunzioneName As String

        Try

            If strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";") > -1 Then
                ' Removes exactly one entry, the name plus its semicolon (Length + 1). Example:
                ' "AP_OGGETTO;AP_CODTACO;" after an ap_oggetto change becomes "AP_CODTACO;".
                strPrevCelValue = strPrevCelValue.Remove(strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";"), e.Column.ColumnName.ToUpper.Length + 1)
                Exit Sub
            Else
                ' Both flags are raised, so the activity part and the whole call count as modified
                ' for later saving.
                bAttivitHasChanges = True
                bHasChanges = True
            End If

            ' GRIAGG tells the UI which table and column changed, joined by "§", so it can refresh
            ' the grid.
            ThrowRemoteEvent(New NTSEventArgs("GRIAGG", e.Column.Table.TableName & "§" & e.Column.ColumnName))
            e.Row.EndEdit()
            e.Row.EndEdit()
            ' GetMethod without binding flags finds only Public methods and matches the name by
            ' case. A column-specific handler must therefore be Public and named in lower case,
            ' for example AttivitAfterColUpdate_ap_codtchi.
            strFunzioneName = "AttivitAfterColUpdate_" + e.Column.ColumnName.ToLower

            oMi = Me. _
                GetType(). _
                GetMethod(strFunzioneName)
            If Not oMi Is Nothing Then
                ' Exceptions thrown inside the invoked method come back wrapped in a
                ' TargetInvocationException, and the catch below handles them like any other
                ' error.
                oMi.Invoke(Me, New Object() {sender, e})
            End If

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try

    End Sub

#End Region

#Region " BeforeColUpdate FIELDS Attività "

    ''' <summary>
    ''' Generic before-change handler for the activity table. It runs a shared cell check and then
    ''' the column's own AttivitBeforeColUpdate_&lt;column&gt; method. It marks columns in
    ''' strPrevCelValue whose value ends up unchanged, so the After handler skips them.
    ''' </summary>
    Overridable Sub AttivitBeforeColUpdate(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Dim strFunzioneName As String
        Dim oMi As System.Reflection.MethodInfo
        Dim strErr As String = ""

        Try

            ' Values are compared as strings through ValoriUguali. If they match, the column is
            ' marked and no validation or column handler runs.
            If ValoriUguali(e.ProposedValue.ToString, e.Row(e.Column.ColumnName).ToString) Then
                strPrevCelValue &= e.Column.ColumnName.ToUpper & ";"
                Exit Sub
            End If


            If Not CheckCellaShort(e, strErr) Then
                ' A failed CheckCellaShort stops the change. The exception passes through the
                ' catch below, so whether it reaches the caller depends on GestErrorCallThrow.
                Throw New NTSException(strErr)
            End If

            strFunzioneName = "AttivitBeforeColUpdate_" + e.Column.ColumnName.ToLower

            oMi = Me. _
                GetType(). _
                GetMethod(strFunzioneName)
            If Not oMi Is Nothing Then
                oMi.Invoke(Me, New Object() {sender, e})
            End If
            ' Column handlers reject a value by copying the current cell back into ProposedValue.
            ' This second check marks such rejections. Example: an unknown ap_codtaco is set back
            ' to its old value, so "AP_CODTACO;" is added and the After handler ignores the
            ' change.
            If ValoriUguali(e.ProposedValue.ToString, e.Row(e.Column.ColumnName).ToString) Then strPrevCelValue &= e.Column.ColumnName.ToUpper & ";"

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try

    End Sub

    Overridable Sub AttivitBeforeColUpdate_ap_codtchi(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        'Questa procedura ricerca l'esistenza di un tipo chiamata
        'dal tipo di attività associato. Nel caso in cui presente lo
        'visualizza, verificando se l'utente preme Annulla, alternativamente
        'ripulisce

        Dim dTableOld As DataTable
        Dim dTableNew As DataTable
        Dim evnt As NTSEventArgs
        Dim iRow As Integer
        Dim strTchiCodArta As String = ""
        Dim bTchiSameCodArta As Boolean = False
        ' Both tables start empty. A zero old or new code therefore leaves Rows.Count at 0, which
        ' the code below reads as "no call type".
        dTableOld = New DataTable
        dTableNew = New DataTable
        Dim bRowHasQuantity As Boolean = False

        Try

            ' Without an activity code (ap_codattp = 0) the call type is accepted with no checks
            ' and no description update.
            If NTSCInt(e.Row("ap_codattp")) = 0 Then Exit Sub

            'Devo controllare anche se nella griglia delle attività c'è un articolo riga quantità
            If dsShared.Tables("ATTIVITD").Select("apd_quant <> 0 OR apd_quantfa <> 0 OR acd_quant <> 0 OR acd_quantfa <> 0").Length > 0 Then
                ' Any activity-detail row with a non-zero planned or consumed quantity counts as
                ' data the user would lose.
                bRowHasQuantity = True
            End If

            If NTSCInt(e.Row("ap_codtchi")) <> 0 Then
                ' The return value of ValCodiceDb is ignored here; only the rows placed in the
                ' table are used.
                Call oCldGchi.ValCodiceDb(NTSCInt(e.Row("ap_codtchi")).ToString, _
                                          strDittaCorrente, _
                                          "TABTCHI", _
                                          "N", _
                                          "", _
                                          dTableOld)
            End If

            If NTSCInt(e.ProposedValue) <> 0 Then
                Call oCldGchi.ValCodiceDb(NTSCInt(e.ProposedValue).ToString, _
                                          strDittaCorrente, _
                                          "TABTCHI", _
                                          "N", _
                                          "", _
                                          dTableNew)
                If dTableNew.Rows.Count = 0 Then
                    ' Rejects an unknown call type by restoring the current value. The generic
                    ' Before handler then sees equal values and marks the column.
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                                                                  129466673697790613, _
                                                                  "Tipo chiamata inesistente")))
                    Exit Sub
                End If
            End If


            If dTableNew.Rows.Count > 0 And dTableOld.Rows.Count > 0 Then
                ' The old and new types count as having "the same items" only when all twelve
                ' item-code columns match. One difference forces the grid to be rebuilt.
                If NTSCStr(dTableOld.Rows(0).Item("tb_codarta")) = NTSCStr(dTableNew.Rows(0).Item("tb_codarta")) And _
                    NTSCStr(dTableOld.Rows(0).Item("tb_codartb")) = NTSCStr(dTableNew.Rows(0).Item("tb_codartb")) And _
                    NTSCStr(dTableOld.Rows(0).Item("tb_codartc")) = NTSCStr(dTableNew.Rows(0).Item("tb_codartc")) And _
                    NTSCStr(dTableOld.Rows(0).Item("tb_codartd")) = NTSCStr(dTableNew.Rows(0).Item("tb_codartd")) And _
                    NTSCStr(dTableOld.Rows(0).Item("tb_codartf")) = NTSCStr(dTableNew.Rows(0).Item("tb_codartf")) And _
                    NTSCStr(dTableOld.Rows(0).Item("tb_codarth")) = NTSCStr(dTableNew.Rows(0).Item("tb_codarth")) And _
                    NTSCStr(dTableOld.Rows(0).Item("tb_codartk")) = NTSCStr(dTableNew.Rows(0).Item("tb_codartk")) And _
                    NTSCStr(dTableOld.Rows(0).Item("tb_codarto")) = NTSCStr(dTableNew.Rows(0).Item("tb_codarto")) And _
                    NTSCStr(dTableOld.Rows(0).Item("tb_codartp")) = NTSCStr(dTableNew.Rows(0).Item("tb_codartp")) And _
                    NTSCStr(dTableOld.Rows(0).Item("tb_codartri")) = NTSCStr(dTableNew.Rows(0).Item("tb_codartri")) And _
                    NTSCStr(dTableOld.Rows(0).Item("tb_codartt")) = NTSCStr(dTableNew.Rows(0).Item("tb_codartt")) And _
                    NTSCStr(dTableOld.Rows(0).Item("tb_codartv")) = NTSCStr(dTableNew.Rows(0).Item("tb_codartv")) Then
                    bTchiSameCodArta = True
                End If
            End If


            ' Only a change away from an existing call type needs protection. Setting a type for
            ' the first time skips the checks and the clearing of the grid. Cases are tested in
            ' order: clearing or switching to different items is blocked when ac_codattc is
            ' non-zero. Otherwise clearing asks for confirmation only when quantities exist, while
            ' switching to different items always asks.
            If dTableOld.Rows.Count > 0 Then

                'Controllo che l'attività non risulti evasa e che oltre a ciò
                'al vecchio tipo chiamata fosse collegato un articolo riga
                If dTableNew.Rows.Count = 0 And _
                    NTSCInt(e.Row("ac_codattc")) <> 0 Then
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                                                                130499877696640952, _
                                                                "Non è possibile azzerare il tipo di chiamata quando l'attività risulta essere evasa")))
                    Exit Sub
                ElseIf dTableNew.Rows.Count = 0 And bRowHasQuantity Then
                    ' RetValue is read straight after ThrowRemoteEvent returns, so the receiver
                    ' must set the user's answer during that call. Any answer other than "NO" lets
                    ' the change go on.
                    evnt = New NTSEventArgs("MSG_NOYES", _
                                    oApp.Tr(Me, _
                                            130499877675726829, _
                                            "ATTENZIONE: l'azzeramento del tipo chiamata comporterà la perdita di TUTTI i dati contenuti nella griglia delle attività." & vbNewLine & _
                                            "L'operazione potrà essere annullata solo ripristinando l'intera chiamata: proseguire?"))
                    ThrowRemoteEvent(evnt)
                    If evnt.RetValue = "NO" Then
                        e.ProposedValue = e.Row(e.Column.ColumnName)
                        Exit Sub
                    End If
                ElseIf dTableNew.Rows.Count > 0 And Not bTchiSameCodArta And _
                    NTSCInt(e.Row("ac_codattc")) <> 0 Then
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                                                                130499877643370907, _
                                                                "Non è possibile cambiare il tipo di chiamata con una che non ha le stesse voci quando l'attività risulta essere evasa")))
                    Exit Sub
                ElseIf dTableNew.Rows.Count > 0 And Not bTchiSameCodArta Then
                    evnt = New NTSEventArgs("MSG_NOYES", _
                                    oApp.Tr(Me, _
                                            130499877623964346, _
                                            "ATTENZIONE: il cambio del tipo chiamata comporterà la perdita di TUTTI i dati contenuti nella griglia delle attività." & vbNewLine & _
                                            "L'operazione potrà essere annullata solo ripristinando l'intera chiamata: proseguire?"))
                    ThrowRemoteEvent(evnt)
                    If evnt.RetValue = "NO" Then
                        e.ProposedValue = e.Row(e.Column.ColumnName)
                        Exit Sub
                    End If
                End If

                'Messaggio informativo nel caso di cambio tipo chiamata e l'utente conserva dati presenti sulla griglia
                If bTchiSameCodArta And bRowHasQuantity Then
                    ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, _
                                                                130499882488771875, _
                                                                "ATTENZIONE: il nuovo tipo di attività ha le stesse voci di quello vecchio: visto che sono presenti delle quantità compilate, il dettaglio non verrà modificato. Il 'tipo di addebito' verrà mantenuto quello del vecchio tipo chiamata")))
                Else
                    ' With the same items but no quantities, the flag is reset so the grid is
                    ' still cleared and reloaded from the new type. Example: same items and no
                    ' quantities means rows deleted and AttivitdInserisci called.
                    bTchiSameCodArta = False
                End If

                'Eliminazione dati presenti in griglia
                If Not bTchiSameCodArta Then
                    ' The loop runs backwards because each Delete followed by AcceptChanges
                    ' removes the row from the collection, which shifts later indexes. Calling
                    ' AcceptChanges makes each deletion final, so RejectChanges cannot bring the
                    ' rows back. Errors from a single Delete are ignored.
                    For iRow = dsShared.Tables("ATTIVITD").Rows.Count - 1 To 0 Step -1
                        Try
                            dsShared.Tables("ATTIVITD").Rows(iRow).Delete()
                        Catch exDel As Exception
                        End Try
                        dsShared.Tables("ATTIVITD").AcceptChanges()
                    Next iRow
                End If

            End If

            'Se oltre ad aver della roba in griglia l'utente stava cambiando
            'il tipo chiamata proveniente da un contratto allora riprendo
            'l'informazione della tipologia attività
            If NTSCInt(e.ProposedValue) <> 0 And _
                NTSCInt(e.Row("ap_codtchi")) <> 0 And _
                NTSCInt(e.ProposedValue) <> NTSCInt(e.Row("ap_codtchi")) Then
                ' Asked only when one non-zero type is replaced by a different non-zero type.
                ' dTableNew has a row here because a non-zero new code passed the existence check
                ' above.
                evnt = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, _
                                                    130831563190377123, _
                                                    "Attenzione!" & vbNewLine & _
                                                    "Ereditare il 'Tipo attivià' e 'Oggetto' dal 'Tipo chiamata' indicato?"))
                ThrowRemoteEvent(evnt)
                If evnt.RetValue = "YES" Then
                    e.Row("ap_codtaco") = NTSCInt(dTableNew.Rows(0).Item("tb_apcodtaco"))
                    e.Row("ap_oggetto") = NTSCStr(dTableNew.Rows(0).Item("tb_apoggetto"))
                End If
            End If

            'Visualizzo sulla maschera le descrizione del codice
            'tramite proprietà ereditaria del _ColUpdate
            If NTSCInt(e.ProposedValue) = 0 Then
                ' Clearing the type also blanks its description and the mirrored ac_codtchi, so
                ' both stay in step with ap_codtchi.
                e.ProposedValue = 0
                e.Row("xx_codtchi") = ""
                e.Row("ac_codtchi") = 0
            Else
                e.Row("xx_codtchi") = NTSCStr(dTableNew.Rows(0).Item("tb_destchi"))
                ' ac_codtchi mirrors the new type. When the items differ or the grid was cleared,
                ' AttivitdInserisci rebuilds the grid from the new type.
                e.Row("ac_codtchi") = e.ProposedValue
                'Carico i dati del tipo chiamata, sempre controllando che non ci siano gli stessi voci
                If Not bTchiSameCodArta Then AttivitdInserisci(NTSCInt(e.ProposedValue))
            End If


        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Validates the activity type. Zero clears it together with its description and mirror. An
    ''' unknown code is reverted. A valid code copies its description and planned/consumed setting
    ''' onto the row.
    ''' </summary>
    Overridable Sub AttivitBeforeColUpdate_ap_codtaco(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Dim strDescrizione As String = ""
        Dim dTable As DataTable = New DataTable

        Try

            If NTSCInt(e.ProposedValue) = 0 Then
                e.ProposedValue = 0
                e.Row("xx_codtaco") = ""
                e.Row("ac_codtaco") = 0
                Exit Sub
            End If

            If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, _
                                        strDittaCorrente, _
                                        "TABTACO", _
                                        "N", _
                                        strDescrizione, _
                                        dTable) Then
                ' ValCodiceDb returns False for a code not in TABTACO. Restoring the old value
                ' lets the generic Before handler mark the column as unchanged.
                e.ProposedValue = e.Row(e.Column.ColumnName)
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                                                                129467246672368494, _
                                                                "Tipo attività inesistente")))
                Exit Sub
            End If

            e.Row("xx_codtaco") = strDescrizione
            e.Row("ac_codtaco") = e.ProposedValue
            ' This reads dTable.Rows(0) and depends on ValCodiceDb having returned True with the
            ' matching TABTACO row in the table. xx_prevcons takes the type's tb_prevcons value.
            e.Row("xx_prevcons") = dTable.Rows(0).Item("tb_prevcons")

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try

    End Sub

#End Region

End Class
