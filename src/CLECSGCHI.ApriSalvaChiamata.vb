' Manages one service call held in a shared DataSet. ApriChiamata loads the call and adds the
' working tables ATTIVIT, ATTIVITD and RICAMBI. It then attaches column-change handlers that
' validate codes and fill description columns as the user edits. SalvaChiamata runs the pre-save
' checks and writes the data back. The methods share dsShared, lCodchia, strPrevCelValue and the
' change flags, and ApriChiamata must run before any handler can fire or any save is attempted.
Imports SytaVan.CLN__STD
Imports System.Data.SqlClient
Imports SytaVan.CLN_SQL
Imports System.Math

Partial Public Class CLECSGCHI
    Inherits CLE__BASE
    '************************************************************************
    'gestisce le chiamate della tabella ATTPREVC e ATTCONSC
    '************************************************************************
#Region " Bottoni Pannello "
    ''' <summary>
    ''' Before-change handler for the RICAMBI column ri_contropco. A value of zero is stored as "0"
    ''' and its description is cleared. Any other value is looked up in TABCOVE: if the lookup fails
    ''' the edit is rejected, otherwise the description goes into xx_contropco.
    ''' </summary>
    Public Overridable Sub RicambiBeforeColUpdate_ri_contropco(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim strContropco As String = ""
        Dim tb As DataTable = New DataTable
        Try
            If NTSCInt(e.ProposedValue) = 0 Then
                e.ProposedValue = "0"
                e.Row.Item("xx_contropco") = ""
            Else
                If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "TABCOVE", "N", strContropco) Then
                    ' Putting the row's current value back into ProposedValue cancels the edit
                    ' without throwing, so the row keeps the old code and only a message is
                    ' raised.
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129546103810910908, "Controp. costo-ricavo inesistente")))
                Else
                    e.Row.Item("xx_contropco") = strContropco
                    Dim strConto As String = ""
                    ' The same code is looked up a second time, now into tb, so that tb_concova
                    ' from the first returned row can be copied into RI_CONTOCA.
                    If oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "TABCOVE", "N", strConto, tb) Then
                        e.Row.Item("RI_CONTOCA") = tb.Rows(0).Item("tb_concova")
                    End If
                End If
            End If
        Catch Err As System.Exception
            ' Every method here handles errors the same way: it either rethrows them wrapped in
            ' NTSException or reports them through a remote event and carries on.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
        End Try
    End Sub
    ''' <summary>
    ''' Copies ri_mmtiporkf into xx_mmtiporkf only when a non-zero document number is being set. For
    ''' example, setting ri_mmnumdocf to 0 leaves xx_mmtiporkf unchanged.
    ''' </summary>
    Public Overridable Sub RicambiBeforeColUpdate_ri_mmnumdocf(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Try
            If NTSCInt(e.ProposedValue) <> 0 Then
                e.Row.Item("xx_mmtiporkf") = e.Row.Item("ri_mmtiporkf")
            End If
        Catch Err As System.Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
        End Try
    End Sub
    ''' <summary>
    ''' Companion to the handler above, for when the type is edited after the number. It tests the
    ''' number already stored in the row, not a proposed one.
    ''' </summary>
    Public Overridable Sub RicambiBeforeColUpdate_ri_mmtiporkf(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Try
            If NTSCInt(e.Row.Item("ri_mmnumdocf")) <> 0 Then
                e.Row.Item("xx_mmtiporkf") = e.ProposedValue
            End If
        Catch Err As System.Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
        End Try
    End Sub
    ''' <summary>
    ''' After ri_codart changes, an article whose ar_gestmatr is "S" forces ri_quant to 1. A failed
    ''' lookup or an empty result leaves the quantity as it is.
    ''' </summary>
    Public Overridable Sub RicambiAfterColUpdate_ri_codart(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Try
            Dim strDescr As String = "", dttArtico As DataTable
            dttArtico = New DataTable
            If oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "ARTICO", "S", strDescr, dttArtico) AndAlso Not dttArtico Is Nothing AndAlso dttArtico.Rows.Count > 0 Then
                If NTSCStr(dttArtico.Rows(0).Item("ar_gestmatr")) = "S" Then e.Row.Item("ri_quant") = 1
            End If
        Catch Err As System.Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
        End Try
    End Sub

    ''' <summary>
    ''' Dispatcher for NNCHIMAT edits. When the new value equals the old one, it replaces
    ''' strPrevCelValue with the column name plus ";" so the after-change dispatcher skips the
    ''' column. Otherwise it uses reflection to call the public method ChimatBeforeColUpdate_
    ''' followed by the lower-cased column name, and a missing method is simply ignored.
    ''' </summary>
    Public Overridable Sub ChimatBeforeColUpdate(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Try
            If ValoriUguali(e.ProposedValue.ToString, e.Row(e.Column.ColumnName).ToString) Then
                strPrevCelValue = e.Column.ColumnName.ToUpper & ";"
            Else
                Dim mi As Reflection.MethodInfo, strMeth As String
                strMeth = "ChimatBeforeColUpdate_" & e.Column.ColumnName.ToLower()
                mi = Me.GetType.GetMethod(strMeth)
                If Not mi Is Nothing Then mi.Invoke(Me, New Object() {sender, e})
            End If
        Catch Err As System.Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
        End Try
    End Sub
    Public Overridable Sub ChimatAfterColUpdate(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Try
            ' Example: if strPrevCelValue is "CM_CODART;" and the column is cm_codart, the marker
            ' is removed and nothing else runs. An unchanged value therefore raises no GRIAGG
            ' event and calls no column-specific handler.
            If strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";") > -1 Then
                strPrevCelValue = strPrevCelValue.Remove(strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";"), e.Column.ColumnName.ToUpper.Length + 1)
            Else
                ' GRIAGG carries "table§column" so the listener knows which cell changed. It is
                ' raised before the row edit is ended and before the column-specific after-change
                ' method runs.
                ThrowRemoteEvent(New NTSEventArgs("GRIAGG", e.Column.Table.TableName & "§" & e.Column.ColumnName))
                e.Row.EndEdit()
                e.Row.EndEdit()
                Dim mi As Reflection.MethodInfo, strMeth As String
                strMeth = "ChimatAfterColUpdate_" & e.Column.ColumnName.ToLower()
                mi = Me.GetType.GetMethod(strMeth)
                If Not mi Is Nothing Then mi.Invoke(Me, New Object() {sender, e})
            End If
        Catch Err As System.Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
        End Try
    End Sub
    ''' <summary>
    ''' An empty article code is accepted and clears xx_codart. A code that fails the ARTICO lookup
    ''' is rejected by restoring the old value. A valid code stores its description in xx_codart.
    ''' </summary>
    Public Overridable Sub ChimatBeforeColUpdate_cm_codart(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim strDescr As String = ""
        Try
            If NTSCStr(e.ProposedValue) = "" Then
                e.ProposedValue = ""
                e.Row.Item("xx_codart") = ""
            Else
                If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "ARTICO", "S", strDescr) Then
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129465786337479860, "Articolo inesistente")))
                Else
                    e.Row.Item("xx_codart") = strDescr
                End If
            End If
        Catch Err As System.Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' lCodchiaOpen = -1 means a new call: its number is read from the C3 numbering and then
    ''' advanced through AggNuma. The call is loaded into ds, table defaults are applied, and the
    ''' working tables are built. Returns False when loading fails or an error is reported without
    ''' being rethrown.
    ''' </summary>
    Public Overridable Function ApriChiamata(ByVal lCodchiaOpen As Integer, ByRef ds As DataSet) As Boolean
        Dim bOk As Boolean = False
        Dim bNuova As Boolean = False
        ApriChiamata = False
        Try
            If lCodchiaOpen = -1 Then
                bNuova = True
                lCodchiaOpen = oCldGchi.LegNuma(strDittaCorrente, "C3", " ", 0, True)
                lCodchiaOpen = oCldGchi.AggNuma(strDittaCorrente, "C3", " ", 0, lCodchiaOpen, True, True, "", Nothing)
            End If

            bOk = oCldGchi.ApriChiamata(strDittaCorrente, lCodchiaOpen, strEditMode = "I", ds)
            If Not bOk Then Exit Function

            oCldGchi.SetTableDefaultValueFromDB("NNCHIAM", ds)
            oCldGchi.SetTableDefaultValueFromDB("ATTPREVC", ds)
            oCldGchi.SetTableDefaultValueFromDB("ATTPREVCD", ds)
            oCldGchi.SetTableDefaultValueFromDB("ATTCONSC", ds)
            oCldGchi.SetTableDefaultValueFromDB("ATTCONSCD", ds)
            oCldGchi.SetTableDefaultValueFromDB("NNRICAMBI", ds)
            oCldGchi.SetTableDefaultValueFromDB("NNCHIMAT", ds)
            SetDefaultValue(ds)

            ds.Tables.Add("ATTIVIT")
            ' ATTIVIT merges the columns of ATTPREVC and ATTCONSC, keeping their types and default
            ' values but leaving out ts, and also codditt from the second table.
            For Each col As DataColumn In ds.Tables("ATTPREVC").Columns
                If col.ColumnName <> "ts" Then
                    ds.Tables("ATTIVIT").Columns.Add(col.ColumnName, col.DataType)
                    ds.Tables("ATTIVIT").Columns(col.ColumnName).DefaultValue = col.DefaultValue
                End If
            Next
            For Each col As DataColumn In ds.Tables("ATTCONSC").Columns
                If col.ColumnName <> "ts" And col.ColumnName <> "codditt" Then
                    ds.Tables("ATTIVIT").Columns.Add(col.ColumnName, col.DataType)
                    ds.Tables("ATTIVIT").Columns(col.ColumnName).DefaultValue = col.DefaultValue
                End If
            Next
            ' ATTIVIT starts with a single row that holds only the column defaults.
            ds.Tables("ATTIVIT").Rows.Add(ds.Tables("ATTIVIT").NewRow)

            'AGGIUNGIAMO LE TABELLE DI DETTAGLIO DELLE ATTIVITA'
            ds.Tables.Add("ATTIVITD")
            For Each col As DataColumn In ds.Tables("ATTPREVCD").Columns
                If col.ColumnName <> "ts" Then
                    ds.Tables("ATTIVITD").Columns.Add(col.ColumnName, col.DataType)
                    ds.Tables("ATTIVITD").Columns(col.ColumnName).DefaultValue = col.DefaultValue
                End If
            Next

            For Each col As DataColumn In ds.Tables("ATTCONSCD").Columns
                If col.ColumnName <> "ts" And col.ColumnName <> "codditt" Then
                    ' Where a column name appears in both detail tables, the definition from
                    ' ATTPREVCD is kept and the one from ATTCONSCD is skipped.
                    If Not ds.Tables("ATTIVITD").Columns.Contains(col.ColumnName) Then
                        ds.Tables("ATTIVITD").Columns.Add(col.ColumnName, col.DataType)
                        ds.Tables("ATTIVITD").Columns(col.ColumnName).DefaultValue = col.DefaultValue
                    End If
                End If
            Next

            ' RICAMBI copies the structure of NNRICAMBI but none of its rows.
            Dim dtRicambi As DataTable = ds.Tables("NNRICAMBI").Clone
            dtRicambi.TableName = "RICAMBI"
            ds.Tables.Add(dtRicambi)

            ' Changes are accepted before the handlers are attached. The loaded and built data
            ' thus becomes the unchanged baseline, and filling the tables fires none of the
            ' handlers.
            ds.AcceptChanges()
            ' dsShared refers to the same DataSet object the caller holds, so the handlers and the
            ' caller work on one set of tables.
            dsShared = ds

            AddHandler dsShared.Tables("NNCHIAM").ColumnChanging, AddressOf Me.BeforeColUpdate
            AddHandler dsShared.Tables("NNCHIAM").ColumnChanged, AddressOf Me.AfterColUpdate
            AddHandler dsShared.Tables("ATTIVIT").ColumnChanging, AddressOf Me.AttivitBeforeColUpdate
            AddHandler dsShared.Tables("ATTIVIT").ColumnChanged, AddressOf Me.AttivitAfterColUpdate
            AddHandler dsShared.Tables("RICAMBI").ColumnChanging, AddressOf Me.RicambiBeforeColUpdate
            AddHandler dsShared.Tables("RICAMBI").ColumnChanged, AddressOf Me.RicambiAfterColUpdate
            AddHandler dsShared.Tables("NNCHIMAT").ColumnChanging, AddressOf Me.ChimatBeforeColUpdate
            AddHandler dsShared.Tables("NNCHIMAT").ColumnChanged, AddressOf Me.ChimatAfterColUpdate

            lCodchia = lCodchiaOpen

            ' The last deadline's inputs belong to the call that was open before.
            lNumcontrPrev = 0
            strPriorPrev = ""
            strDatchiaPrev = ""
            dOrachiaPrev = 0

            ' A new call gets an empty NNCHIAM row and is marked as changed so that it has to be
            ' saved. A call that already exists opens with no pending changes.
            If bNuova Then
                ds.Tables("NNCHIAM").Rows.Add(New Object() {})
                InizializzaChiamata(ds)
                bHasChanges = True
            Else
                bHasChanges = False
            End If
            bAttivitHasChanges = False

            Return True
        Catch Err As System.Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
        End Try
    End Function

    ''' <summary>
    ''' The checks run in order: timestamp, pre-save test, then SalvaChiamata_CompilaCa2. The first
    ''' one that fails stops the save before anything reaches the database.
    ''' </summary>
    Public Overridable Function SalvaChiamata(ByRef ds As DataSet) As Boolean
        Dim bOk As Boolean, strMsg As String = ""
        Try
            If Not CheckTimeStamp(ds) Then Return False
            If Not TestPreSalvaChiamata(ds) Then Return False
            If Not SalvaChiamata_CompilaCa2(ds) Then Return False
            bOk = oCldGchi.SalvaChiamata(strEditMode, ds, ModuliDittaDitt(strDittaCorrente), ModuliSupDittaDitt(strDittaCorrente), strMsg)
            ' Any message from the data layer is shown whether or not the save succeeded.
            If strMsg <> "" Then ThrowRemoteEvent(New NTSEventArgs("", strMsg))

            ' SalvaRecent runs even when the save failed.
            SalvaRecent()
            ' After a successful save, op_ultagg is read back from the database, so the in-memory
            ' timestamp matches the stored one for the next CheckTimeStamp.
            If bOk Then ds.Tables("NNCHIAM").Rows(0).Item("op_ultagg") = oCldGchi.GetTimeStampNnchiam(strDittaCorrente, NTSCStr(ds.Tables("NNCHIAM").Rows(0).Item("op_codchia")))
            Return bOk
        Catch Err As System.Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
        End Try
    End Function

End Class
