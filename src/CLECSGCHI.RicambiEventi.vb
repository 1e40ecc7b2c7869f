' Prices activity rows from commercial conditions and handles column-change events on the
' spare-parts table, with each event raising a reported error (`NTSException`) or a remote error
' event, chosen by `GestErrorCallThrow`. Before a column changes, the code gives a row whose
' ri_codrica is "0" a new number and its defaults. It then marks unchanged values as skipped,
' validates the cell and calls any matching per-column method found by reflection. After the
' change, the code consumes that skip marker, sets the change flags, raises the GRIAGG event and
' calls the matching per-column after-method. Both flows read the first row of the shared NNCHIAM
' and ATTIVIT tables in dsShared.
Imports System.Windows.Forms
Imports System.Data.OleDb
Imports System.Data.Odbc

Imports SytaVan.CLN__STD
Imports SytaVan.CLDUTIL
Imports SytaVan.CLE__APP
Imports SytaVan.CLN_DBSTRUTTURA
Imports SytaVan.CLE_COMUN


Partial Public Class CLECSGCHI
    Inherits CLE__BASE

#Region " Dichiarazioni "

#End Region

#Region " Subroutine Pubbliche "

    ''' <summary>
    ''' Columns are addressed as strPrefisso plus a fixed name, so a prefix "ac_" reads ac_codart,
    ''' ac_quantfa and so on.
    ''' </summary>
    Public Overridable Sub AttivitdCalcolaPrezzoValore(ByVal strTipoAdde As String, ByVal dtrRow As DataRow, ByVal strPrefisso As String)

        '20130919-VALORIZZAZIONE FT1 da prezzi articolo
        Dim nCodLis As Integer
        ' Left at the Integer default 0 when no lead is found, as are the list and the
        ' destination.
        Dim nCodConto As Integer
        Dim nCodDestdiv As Integer = 0
        Dim tblArt As New DataTable
        Try
            Select Case strTipoAdde
                Case "P", "Q"
                    ' Only charge types "P" and "Q" are priced, and only when the article code is
                    ' not a single blank.
                    If Not NTSCStr(dtrRow.Item(strPrefisso & "codart")) = " " Then
                        nCodLis = 0
                        'se ho cliente presente selezionato allora provo ad ereditare i listini dal Lead
                        If NTSCInt(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codlead")) > 0 And oCldGchi.ValCodiceDb(NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codlead")), strDittaCorrente, "LEADS", "N", "", tblArt, "", "", "") Then
                            ' Values come from the lead row that ValCodiceDb loaded into tblArt.
                            nCodLis = NTSCInt(tblArt.Rows(0).Item("LE_LISTINO"))
                            nCodConto = NTSCInt(tblArt.Rows(0).Item("LE_CONTO"))
                            nCodDestdiv = NTSCInt(tblArt.Rows(0).Item("le_coddest"))
                        End If
                        Dim nCodFas As Integer = 0
                        ' tblArt is reused here, so the article lookup replaces the lead row
                        ' already read above.
                        If Not NTSCStr(dtrRow.Item(strPrefisso & "codart")) = "" And oCldGchi.ValCodiceDb(NTSCStr(dtrRow.Item(strPrefisso & "codart")), strDittaCorrente, "ARTICO", "S", "", tblArt, "", "", "") Then
                            ' The phase is 0 when the article has ar_gesfasi "N", otherwise its
                            ' ar_ultfase.
                            nCodFas = NTSCInt(IIf(NTSCStr(tblArt.Rows(0).Item("ar_gesfasi")) = "N", 0, NTSCInt(tblArt.Rows(0).Item("ar_ultfase"))))
                        End If
                        Dim dPrezzo As Decimal = 0
                        Dim oCondCom As NTSCondCommerciali = IstanziaNTSCondCommerciali()
                        oCondCom.bCalcolaPrezzo = True
                        With oCondCom
                            .Input.strDitta = strDittaCorrente
                            .Input.strCodart = NTSCStr(dtrRow.Item(strPrefisso & "CODART"))
                            .Input.lConto = nCodConto
                            .Input.lDestdiv = nCodDestdiv
                            .Input.nListino = nCodLis
                            .Input.nFase = nCodFas
                            .Input.strTipoval = "P"
                            .Input.bConspromo = True
                            ' The price is requested as type "P", with promotions considered, at
                            ' the current date.
                            .Input.dtDatdoc = Now

                        End With
                        ' oCleComm must be a CLELBMENU, otherwise the cast fails and the error
                        ' goes through the handler below.
                        CType(oCleComm, CLELBMENU).CercaCondCommerciali(oCondCom)
                        dtrRow.Item(strPrefisso & "PREZZOFA") = oCondCom.OutputPrezzo.dPrezzo
                        ' Value is quantity times the price just written, e.g. 3 × 12.50 = 37.50.
                        dtrRow.Item(strPrefisso & "VALOREFA") = NTSCDec(dtrRow.Item(strPrefisso & "QUANTFA")) * NTSCDec(dtrRow.Item(strPrefisso & "PREZZOFA"))

                    End If
                Case Else
                    ' For any other charge type, price and value are cleared only when
                    ' nnp_fattantic is "S".
                    If NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("nnp_fattantic")) = "S" Then
                        dtrRow.Item(strPrefisso & "PREZZOFA") = "0"
                        dtrRow.Item(strPrefisso & "VALOREFA") = "0"
                    End If
            End Select

        Catch Err As System.Exception

            ' GestErrorCallThrow chooses between raising to the caller and reporting through a
            ' remote event.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If

        End Try


    End Sub


#Region "Gestione ricambi"

    ''' <summary>
    ''' Runs after a column change and pairs with RicambiBeforeColUpdate through the strPrevCelValue
    ''' marker string.
    ''' </summary>
    Public Overridable Sub RicambiAfterColUpdate(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim oMI As System.Reflection.MethodInfo
        Dim strMethodName As String
        Try
            ' ---> Se il valore non e' cambiato non eseguo niente
            If strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";") > -1 Then
                ' Removes one "COLUMN;" entry, so each unchanged value recorded before the update
                ' cancels exactly one after-update.
                strPrevCelValue = strPrevCelValue.Remove(strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";"), e.Column.ColumnName.ToUpper.Length + 1)
                Exit Sub
            End If

            ' Only real changes reach here and mark the activity and the form as modified.
            bAttivitHasChanges = True

            bHasChanges = True

            ' ---> Propaga all'esterno l'evento
            ThrowRemoteEvent(New NTSEventArgs("GRIAGG", e.Column.Table.TableName & "§" & e.Column.ColumnName))

            ' attivo la modifica dell'ultima riga
            e.Row.EndEdit()

            e.Row.EndEdit()

            ' ---> Eseguo il metodo che mi gestisce la valorizzazione dei campi
            strMethodName = "RicambiAfterColUpdate_" & e.Column.ColumnName.ToLower
            ' The per-column handler name uses the lower-case column name, e.g. RI_QUANT gives
            ' RicambiAfterColUpdate_ri_quant. GetMethod finds only public methods, and a column
            ' with no such method is simply skipped.
            oMI = Me.GetType.GetMethod(strMethodName)
            If Not oMI Is Nothing Then
                oMI.Invoke(Me, New Object() {sender, e})
            End If

        Catch Err As Exception

            If GestErrorCallThrow() Then

                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))

            Else

                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))

            End If

        End Try
    End Sub
    ''' <summary>
    ''' Runs before a column change; it must add the skip marker for the after-update to ignore
    ''' unchanged values.
    ''' </summary>
    Public Overridable Sub RicambiBeforeColUpdate(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim strMethodName As String, oMI As Reflection.MethodInfo
        Dim strErrore As String = ""
        Try

            ' Editing any column but the key on a row still holding code "0" first turns it into a
            ' numbered new row.
            If e.Column.ColumnName <> "ri_codrica" Then
                If e.Row.Item("ri_codrica").ToString = "0" Then
                    OnAddNewRowRicambi(sender, e)
                End If
            End If

            ' An unchanged value is recorded as "COLUMN;" and no check or handler runs.
            If ValoriUguali(e.ProposedValue.ToString, e.Row.Item(e.Column.ColumnName).ToString) Then
                strPrevCelValue += e.Column.ColumnName.ToUpper & ";"
                Exit Sub
            End If

            ' ---> Controllo gestione campi in base alla configurazione
            If Not CheckCellaShort(e, strErrore) Then
                ' CheckCellaShort supplies the message when the configuration rejects the cell.
                Throw New NTSException(strErrore)
            End If

            ' ---> Eseguo il metodo che mi gestisce le valorizzazioni del campo
            strMethodName = "RicambiBeforeColUpdate_" & e.Column.ColumnName.ToLower
            ' The same reflection dispatch as the after-update, with the RicambiBeforeColUpdate_
            ' prefix.
            oMI = Me.GetType.GetMethod(strMethodName)
            If Not oMI Is Nothing Then
                oMI.Invoke(Me, New Object() {sender, e})
            End If

        Catch Err As Exception

            If GestErrorCallThrow() Then

                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))

            Else

                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))

            End If

        End Try
    End Sub
    ''' <summary>
    ''' Initialises a new spare-parts row: its number, company, lead, call, activity keys and
    ''' default charge type.
    ''' </summary>
    Public Overridable Sub OnAddNewRowRicambi(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim dstTCHI As New DataSet, lCodrica As Integer
        Try

            ' The next number of counter "C2" is read, then AggNuma stores it, and its result
            ' becomes the row key.
            lCodrica = oCldGchi.LegNuma(strDittaCorrente, "C2", " ", 0, True)
            lCodrica = oCldGchi.AggNuma(strDittaCorrente, "C2", " ", 0, lCodrica, True, True, "", Nothing)

            e.Row.Item("ri_codrica") = lCodrica
            e.Row.Item("codditt") = strDittaCorrente
            e.Row.Item("ri_codlead") = NTSCInt(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codlead"))
            e.Row.Item("ri_codchia") = lCodchia
            e.Row.Item("ri_motipork") = "#"
            ' Requires at least one row in ATTIVIT, as NNCHIAM does above.
            e.Row.Item("ri_codattp") = NTSCInt(dsShared.Tables("ATTIVIT").Rows(0).Item("ap_codattp"))
            e.Row.Item("ri_codattc") = NTSCInt(dsShared.Tables("ATTIVIT").Rows(0).Item("ac_codattc"))

            'tipo addebito dalla tpchi
            oCldGchi.GetDefaultValueTipoAddebRicambi(strDittaCorrente, NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codtchi")), dstTCHI)
            ' The charge type is set only when the call type returns a TABTCHI row; otherwise it
            ' keeps its current value.
            If dstTCHI.Tables("TABTCHI").Rows.Count > 0 Then
                e.Row.Item("ri_tipoadde") = NTSCStr(dstTCHI.Tables("TABTCHI").Rows(0).Item("tb_tipoadderi"))
            End If

        Catch Err As System.Exception

            If GestErrorCallThrow() Then

                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))

            Else

                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))

            End If

        End Try

    End Sub


#End Region

#End Region

End Class
