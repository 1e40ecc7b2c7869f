' Business-layer methods for a service call: they check and roll back edits on the serial table
' NNCHIMAT and the spare-part table RICAMBI held in dsShared, import selected serials into
' NNCHIMAT, and pass most reads and updates to oCldGchi with the current company code added.
' Several methods take their keys from class members such as strVdmgCodart, strVdmgMatric,
' lDacoNumcontr, nAsatAnno, lAsatOpinc, lCodchia and nCodiceChiamata, so these must be set before
' the call. Each method handles exceptions the same way: GestErrorCallThrow chooses between
' rethrowing the formatted error as NTSException and sending it as a remote event. In the
' remote-event case the caller gets False, 0 or an empty string.
Imports SytaVan.CLN__STD

Partial Public Class CLECSGCHI
    Inherits CLE__BASE
    '-------------------------------------------------------------------------
    'OGGETTI DI TIPO CLD
    '-------------------------------------------------------------------------
    'MEMBER VARIABLE


    Public Overridable Function DchiTestPreSalva() As Boolean
        Dim dtr() As DataRow
        Dim dtr2() As DataRow
        Dim i As Integer = 0
        Try

            ' Only rows added or edited since the last AcceptChanges are checked. Serials brought
            ' in by ImportaMatricole are already accepted and are skipped. With no such rows there
            ' is nothing to save and the check passes.
            dtr = dsShared.Tables("NNCHIMAT").Select(Nothing, Nothing, DataViewRowState.ModifiedCurrent Or DataViewRowState.Added)
            If dtr.Length = 0 Then Return True
            For i = 0 To dtr.Length - 1
                ' The first changed row with an empty article code stops the check with a message.
                If NTSCStr(dtr(i).Item("cm_codart")) = "" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128562811152841708, "Articolo obbligatorio.")))
                    Return False
                End If
            Next

            ' Counts rows in the whole table that have the same article code and serial as the
            ' first changed row. That row matches itself, so one hit is normal and two or more
            ' mean a duplicate. Both values go through CStrSQL before they are placed in the
            ' filter expression.
            dtr2 = dsShared.Tables("NNCHIMAT").Select("cm_codart = " & CStrSQL(dtr(0)!cm_codart.ToString) & _
                                                      " AND cm_matric = " & CStrSQL(NTSCStr(dtr(0)!cm_matric)))

            If dtr2.Length > 1 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128812445890722584, "Esiste gia una riga con le stesse caratteristiche")))
                Return False
            End If


            Return True
        Catch exc As Exception
            ' Whether the error is rethrown or raised as an event, the save does not go ahead.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(exc, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(exc, Me, "", oApp.InfoError, "", False)))
                Return False
            End If
        End Try
    End Function

    Public Overridable Function DchiRipristina(ByVal nRow As Integer, ByVal strFilter As String) As Boolean
        ' Any exception is swallowed, for example an nRow past the filtered rows. The function
        ' then returns its default False with no message.
        Try
            ' A negative index means there is no row to restore, which counts as success.
            If nRow < 0 Then Return True
            ' nRow indexes the rows that match strFilter, not the whole table, so the caller must
            ' pass the same filter that produced the index. RejectChanges returns the row to its
            ' last accepted values, and removes it if it was added.
            dsShared.Tables("NNCHIMAT").Select(strFilter)(nRow).RejectChanges()
            Return True
        Catch exc As Exception
        End Try
    End Function
    Public Overridable Function ImportaMatricole(ByVal dsMatr As DataSet) As Boolean
        Dim dtrMatr As DataRow
        Dim dtrSources() As DataRow
        Dim dtrTarget As DataRow
        Dim nMatr As Integer

        Try
            ' Only source rows flagged xx_seleziona = 'S' are imported. With no selection NNCHIMAT
            ' is left unchanged and the result is still True.
            dtrSources = dsMatr.Tables("NNMATRICS").Select("xx_seleziona = 'S'")
            For nMatr = 0 To dtrSources.Length - 1
                dtrMatr = dtrSources(nMatr)
                dsShared.Tables("NNCHIMAT").Rows.Add(dsShared.Tables("NNCHIMAT").NewRow)
                ' The new row was appended at the end, so the last index fetches it back for
                ' filling.
                dtrTarget = dsShared.Tables("NNCHIMAT").Rows(dsShared.Tables("NNCHIMAT").Rows.Count - 1)
                dtrTarget!codditt = strDittaCorrente
                ' Links each imported serial to the current call through the class member
                ' lCodchia.
                dtrTarget!cm_codchia = lCodchia
                dtrTarget!cm_matric = NTSCStr(dtrMatr!rl_matric)
                ' Audit fields: the time of the import and the logged-in user's name.
                dtrTarget!cm_ultagg = DateTime.Now
                dtrTarget!cm_opnome = oApp.User.Nome
                dtrTarget!cm_codart = NTSCStr(dtrMatr!rl_codart)
                dtrTarget!cm_note = NTSCStr(dtrMatr!rl_note)
                dtrTarget = Nothing
                ' Accepting after every row marks the imported rows as unchanged. Because of this,
                ' DchiTestPreSalva, which reads only added or modified rows, does not check them,
                ' and DchiRipristina cannot take them back out. Any edits already pending
                ' elsewhere in the table are accepted too.
                dsShared.Tables("NNCHIMAT").AcceptChanges()
            Next
            Return True
        Catch exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(exc, Me, "", oApp.InfoError, "", False))
            Else
                ' The function has no Return on this path, so it ends with False.
                ThrowRemoteEvent(New NTSEventArgs("", GestError(exc, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    Public Overridable Function GetQueryMatricoleFromContoCoddestcodart(ByVal lConto As Integer, ByVal lCoddest As Integer, ByVal strCodart As String) As String
        Dim strQuery As String = ""
        Try
            ' The SQL text is built in the data layer. If the error is raised as a remote event,
            ' strQuery stays empty and is returned as such.
            strQuery = oCldGchi.GetQueryMatricoleFromContoCoddestcodart(lConto, lCoddest, strCodart)
        Catch exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(exc, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(exc, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
        Return strQuery
    End Function

#Region "Gestione delle matricole da VDMG"
    Public Overridable Function VdmgGetNnmatrics(ByRef ds As DataSet) As Boolean
        Try
            ' Selection uses strVdmgCodart and strVdmgMatric. The data call's outcome is ignored,
            ' so True means only that no exception occurred.
            oCldGchi.VdmgGetNnmatrics(Me.strDittaCorrente, strVdmgCodart, strVdmgMatric, ds)
            Return True
        Catch exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(exc, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(exc, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    Public Overridable Function VdmgApri(ByVal strDitta As String, ByRef dsVdmg As DataSet) As Boolean
        Dim bOk As Boolean = False
        Try
            ' The company is switched before the read, so it stays switched even when GetDataVdmg
            ' returns False.
            Me.strDittaCorrente = strDitta
            bOk = oCldGchi.GetDataVdmg(strDitta, strVdmgCodart, strVdmgMatric, dsVdmg)
            If Not bOk Then Return False
            ' The reference to the caller's dataset is kept only after a successful read. On
            ' failure dsVdmgShared keeps its previous value.
            dsVdmgShared = dsVdmg
            Return True
        Catch exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(exc, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(exc, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
#End Region

#Region "Funzioni Dichiarazione LAVORI"
    Public Overridable Function GetAnaext2(ByRef ds As DataSet) As Boolean
        Try
            ' Uses the same article and serial members as VdmgGetNnmatrics. True again means only
            ' that no exception occurred.
            oCldGchi.GetAnaext2(strDittaCorrente, strVdmgCodart, strVdmgMatric, ds)
            Return True
        Catch exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(exc, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(exc, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    Public Overridable Function DacoGetNnconstras(ByRef ds As DataSet) As Boolean
        Try
            ' The contract number comes from the member lDacoNumcontr, not from a parameter.
            oCldGchi.DacoGetNnconstras(Me.strDittaCorrente, lDacoNumcontr, ds)
            Return True
        Catch exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(exc, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(exc, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    Public Overridable Function DacoGetNnrinnovi(ByRef ds As DataSet) As Boolean
        Try
            ' Uses the same contract key as DacoGetNnconstras.
            oCldGchi.DacoGetNnrinnovi(Me.strDittaCorrente, lDacoNumcontr, ds)
            Return True
        Catch exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(exc, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(exc, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
#End Region
    Public Overridable Function RitornaCalendario(ByVal nCodcal As Integer, ByRef dttCalop As DataTable, ByRef dttCalend As DataTable) As Boolean
        Try
            ' The year passed is the member nAsatAnno. Both DataTables are passed by reference for
            ' the data layer to fill.
            Return oCldGchi.RitornaCalendario(strDittaCorrente, nCodcal, nAsatAnno, dttCalop, dttCalend)
        Catch exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(exc, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(exc, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    Public Overridable Function RitornaCalendarioDaIncaricato(ByRef nCodcal As Integer) As Boolean
        Try
            ' nCodcal is ByRef so the data layer can return the calendar code found for the
            ' operator in lAsatOpinc and the year in nAsatAnno.
            Return oCldGchi.RitornaCalendarioDaIncaricato(Me.strDittaCorrente, lAsatOpinc, nCodcal, Me.nAsatAnno)
        Catch exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(exc, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(exc, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    Public Overridable Function AggiornaStatusChiamata(ByVal lCodchia As Integer, _
                                                       ByVal strStatus As String, ByVal dtrChia As DataRow) As Boolean
        Try
            ' The parameter lCodchia hides the class member of the same name. CheckTimeStamp
            ' receives the row's op_ultagg and op_codchia; if it rejects them, the status is not
            ' written and False is returned.
            If Not CheckTimeStamp(Nothing, NTSCStr(dtrChia("op_ultagg")), NTSCStr(dtrChia("op_codchia"))) Then
                Return False
            End If
            Return oCldGchi.AggiornaStatusChiamata(strDittaCorrente, lCodchia, strStatus)
        Catch exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(exc, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(exc, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    Public Overridable Function ApriElencoChiamate(ByRef ds As DataSet) As Boolean
        Try
            Return oCldGchi.ApriElencoChiamate(strDittaCorrente, ds)
        Catch exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(exc, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(exc, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    Public Overridable Function ApriElencoAttprevc(ByRef ds As DataSet) As Boolean
        Try
            ' The call is identified by the member nCodiceChiamata rather than by a parameter.
            Return oCldGchi.ApriElencoAttprevc(strDittaCorrente, nCodiceChiamata, ds)
        Catch exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(exc, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(exc, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    Public Overridable Function AttivitaDaSvolgere(ByVal lCodchia As Integer) As Integer
        Try
            ' The Integer comes straight from the data layer. If the error is raised as a remote
            ' event, the result is 0.
            Return oCldGchi.AttivitaDaSvolgere(strDittaCorrente, lCodchia)
        Catch exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(exc, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(exc, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    Public Overridable Function NnricambiTestPreSalva2() As Boolean
        Dim dtrGestmatr() As DataRow, i As Integer = 0
        Dim dttTmp As New DataTable

        Try
            ' Only added or modified spare-part rows are checked, one at a time. The first rule
            ' that fails shows its message and stops the loop, so later rows are neither checked
            ' nor stamped.
            dtrGestmatr = dsShared.Tables("RICAMBI").Select(Nothing, Nothing, DataViewRowState.ModifiedCurrent Or DataViewRowState.Added)
            For i = 0 To dtrGestmatr.Length - 1
                If NTSCStr(dtrGestmatr(i).Item("ri_codart")).Trim = "" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129876940700585937, "Articolo ricambio obbligatorio.")))
                    Return False
                End If
                ' A value of zero after NTSCInt counts as not filled in, for the VAT code, the
                ' counter-account and the warehouse alike.
                If NTSCInt(dtrGestmatr(i).Item("ri_codiva")) = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129876940728457031, "Codice IVA sulla riga del ricambio obbligatorio.")))
                    Return False
                End If
                If NTSCInt(dtrGestmatr(i).Item("ri_controp")) = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129876940755605469, "Codice Contropartita sulla riga del ricambio obbligatorio.")))
                    Return False
                End If
                If NTSCInt(dtrGestmatr(i).Item("ri_codmaga")) = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129876940776806640, "Codice Magazzino sulla riga del ricambio obbligatorio.")))
                    Return False
                End If

                'controllo se il ricambio è una matricola (è gestito a matricola) allora le quantità devono essere 1 o 0
                Dim strErrorMes As String = ""
                ' Reads the article record into dttTmp to find out whether the article is tracked
                ' by serial. The same table is passed for every row and is disposed in Finally. If
                ' the lookup returns no row, Rows(0) throws and the Catch block handles the error.
                oCldGchi.ValCodiceDb(NTSCStr(dtrGestmatr(i).Item("ri_codart")), strDittaCorrente, "ARTICO", "S", strErrorMes, dttTmp, "", "", "")
                ' When ar_gestmatr is 'S', only quantities 0 or 1 pass: for example 1 passes,
                ' while 2 or 0.5 fails. Articles with any other ar_gestmatr value accept any
                ' quantity.
                If NTSCStr(dttTmp.Rows(0).Item("ar_gestmatr")) = "S" And Not NTSCDec(dtrGestmatr(i).Item("ri_quant")) = 1 And Not NTSCDec(dtrGestmatr(i).Item("ri_quant")) = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129876940802246094, "Attenzione!" & ControlChars.NewLine & "L'articolo è gestito a matricole, pertanto la quantità da addebitare deve essere 1 o 0.")))
                    Return False
                End If

                ' Rows that pass every rule are stamped with the current call and activity. Rows
                ' stamped before a later row fails keep these values.
                dtrGestmatr(i).Item("ri_codchia") = nCodiceChiamata
                dtrGestmatr(i).Item("ri_codattp") = nCodiceAttivita

            Next

            Return True
        Catch exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(exc, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(exc, Me, "", oApp.InfoError, "", False)))
                Return False
            End If
        Finally
            dttTmp.Clear()
            dttTmp.Dispose()
        End Try
    End Function
    Public Overridable Function RitornaAttprevcDaChiamata(ByVal lCodchia As Integer) As Integer
        Try
            Return oCldGchi.RitornaAttprevcDaChiamata(strDittaCorrente, lCodchia)
        Catch exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(exc, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(exc, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    Public Overridable Function GetDataGriFilt(ByVal strFiltDataDa As String, _
                                        ByVal strFiltDataA As String, _
                                        ByVal nFiltTipoatt As Integer, _
                                        ByVal nFiltTipochia As Integer, _
                                        ByVal lFiltLead As Integer, _
                                        ByVal strFiltStatus As String, _
                                        ByVal nFiltZona As Integer, _
                                        ByVal lFiltOperat As Integer, _
                                        ByRef ds As DataSet) As Boolean
        Try
            ' All filter values go to the data layer unchanged, together with the current company.
            Return oCldGchi.GetDataGriFilt(strDittaCorrente, strFiltDataDa, strFiltDataA, nFiltTipoatt, nFiltTipochia, lFiltLead, strFiltStatus, nFiltZona, lFiltOperat, ds)
        Catch exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(exc, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(exc, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    Public Overridable Function GetModRich(ByVal strCodart As String, ByVal nCodtaco As Integer, ByRef dsOut As DataSet) As Boolean
        Try
            Return oCldGchi.GetModRich(strDittaCorrente, strCodart, nCodtaco, dsOut)
        Catch exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(exc, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(exc, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    Public Overridable Function CheckEsistenzaChiamataAperta(ByVal lCodlead As Integer, ByVal strCodart As String, ByVal strMatric1 As String, ByVal nCodtchi As Integer, ByRef dttTmp As DataTable) As Boolean
        Try
            ' dttTmp is passed by reference so the data layer can fill it and the caller can
            ' inspect the matching records.
            Return oCldGchi.CheckEsistenzaChiamataAperta(strDittaCorrente, lCodlead, strCodart, strMatric1, nCodtchi, dttTmp)
        Catch exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(exc, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(exc, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    Public Overridable Function AggiornaAttivitaLegataOfferta(ByVal lCodattp As Integer) As Boolean
        '30/01/2015 - Task 12649 - Assistenze, Creazione Offerta da chiamata
        Try
            ' The call comes from the class member lCodchia, and dsShared is passed along. The
            ' data layer therefore receives the same shared dataset that the rest of the class
            ' edits.
            Return oCldGchi.AggiornaAttivitaLegataOfferta(strDittaCorrente, lCodchia, lCodattp, dsShared)
        Catch exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(exc, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(exc, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

End Class
