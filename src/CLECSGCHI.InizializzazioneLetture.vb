' Prepares the data for the call-management screen: it sets column defaults and the starting
' values of a call, reads parameter tables into class fields, and builds the single working
' activity row in ATTIVIT. All database access goes through oCldGchi, always scoped to
' strDittaCorrente, and results land either in the DataSet passed in or in fields such as
' nSLADefault, lContoScarico and strDataTmp. Order matters: LeggiTabpecs must run before
' LeggiTabtsla and LeggiContoScarico, because they read the fields it fills. ATTIVIT is kept to
' one row: AttivitApri loads it from a planned activity, AttivitNuovo creates a blank one, and
' AttivitRipristina rolls it back to its last accepted values.
Imports System
Imports System.Data
Imports System.Data.Common
Imports Microsoft.VisualBasic
Imports SytaVan.CLN__STD

Partial Public Class CLECSGCHI
    Inherits CLE__BASE

    ''' <summary>
    ''' Fills the first NNCHIAM row of a new call, so that table must already hold a row. Period,
    ''' responsible operator and cost centre come from the user's recent settings, with "0" when
    ''' none is stored. The date and time are taken when the method runs.
    ''' </summary>
    Public Overridable Sub InizializzaChiamata(ByRef ds As DataSet)


        Try

            Dim MyRow As System.Data.DataRow
            MyRow = ds.Tables("NNCHIAM").Rows(0)

            MyRow("op_codchia") = lCodchia
            MyRow("op_datchia") = Now.ToShortDateString
            MyRow("op_quant") = 1
            ' The time is stored as two-digit hour, comma and two-digit minute: at 9:05 this gives
            ' Right("009",2) & "," & Right("005",2) = "09,05".
            MyRow("xx_orachia") = Right("00" & CStr(Hour(Now)), 2) & "," & Right("00" & CStr(Minute(Now)), 2)
            MyRow("op_codperv") = NTSCInt(oCldGchi.GetSettingBus("BSCSGCHI", "RECENT", ".", "Codperv", "0", " ", "0"))
            ' When bIgnoraRecentResp is set, the stored responsible operator is skipped and 0 is
            ' written instead.
            If Not bIgnoraRecentResp Then
                MyRow("op_opresp") = NTSCInt(oCldGchi.GetSettingBus("BSCSGCHI", "RECENT", ".", "Opresp", "0", " ", "0"))
            Else
                MyRow("op_opresp") = 0
            End If
            MyRow("op_codcena") = NTSCInt(oCldGchi.GetSettingBus("BSCSGCHI", "RECENT", ".", "CodCena", "0", " ", "0"))
            MyRow("op_codlead") = nDagestCodlead
            MyRow("op_opricc") = lCodorgaoperat

            MyRow = Nothing
        Catch Err As Exception
            ' In every handler here, if GestErrorCallThrow is true the error is wrapped in an
            ' NTSException and thrown. Otherwise it is passed to the remote event and execution
            ' continues after the Try, so a Boolean function then returns False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Sets up activity logging and column defaults. DefaultValue applies only to rows added
    ''' afterwards, so this must run before the call and activity rows are created.
    ''' </summary>
    Public Overrides Sub SetDefaultValue(ByRef ds As DataSet)

        Try

            strActLog = ocldBase.GetSettingBus("BSCSGCHI", "OPZIONI", ".", "ScriviActlog", "0", " ", " ")
            ' The setting's default is a single space, which means no value is stored for this
            ' program. Only then does the global oApp.ScriviActlogD decide, turning logging on
            ' with "-1". Any stored value is kept as it is.
            If strActLog = " " Then
                If oApp.ScriviActlogD Then
                    strActLog = "-1"
                End If
            End If

            strActLogProg = "BSCSGCHI"
            strActLogNomOggLog = "NNCHIAM"
            strActLogDesLog = oApp.Tr(Me, 128550728330311752, "Gestione chiamate")

            ' Every new row in the call, planned, completed and planned-detail tables gets the
            ' current company code without the caller setting it.
            ds.Tables("NNCHIAM").Columns("codditt").DefaultValue = strDittaCorrente
            ds.Tables("NNCHIAM").Columns("xx_orascad").DefaultValue = "00.00"
            ds.Tables("NNCHIAM").Columns("xx_orachiu").DefaultValue = "00.00"

            ds.Tables("ATTPREVC").Columns("codditt").DefaultValue = strDittaCorrente
            ds.Tables("ATTPREVC").Columns("ap_dataprev").DefaultValue = DateTime.Now.ToShortDateString
            ds.Tables("ATTPREVC").Columns("xx_oraprev").DefaultValue = 0.0

            ds.Tables("ATTCONSC").Columns("xx_oraesec").DefaultValue = 0.0

            ds.Tables("ATTPREVCD").Columns("codditt").DefaultValue = strDittaCorrente
            ds.Tables("ATTPREVCD").Columns("xx_quant").DefaultValue = 0.0
            ds.Tables("ATTPREVCD").Columns("xx_quantfa").DefaultValue = 0.0

            ds.Tables("ATTCONSCD").Columns("xxx_quant").DefaultValue = 0.0
            ds.Tables("ATTCONSCD").Columns("xxx_quantfa").DefaultValue = 0.0

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Passes the current company to the data layer. The text that is found comes back through
    ''' strOut.
    ''' </summary>
    Public Overridable Function LeggiOrganig(ByVal lProgr As Integer, ByVal strTipork As String, ByRef strOut As String) As Boolean
        Try
            Return oCldGchi.LeggiOrganig(strDittaCorrente, lProgr, strTipork, strOut)
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Loads the service parameters into class fields. It returns False, leaving every field
    ''' unchanged, when the data layer reports no parameters. Only the first row returned is read.
    ''' </summary>
    Public Overridable Function LeggiTabpecs() As Boolean

        Dim wtb As New DataTable
        Try
            If Not oCldGchi.LeggiTabpecs(strDittaCorrente, wtb) Then
                Return False
            End If

            Dim wRow As DataRow
            wRow = wtb.Rows(0)

            'codtsladef, conscaric
            nSLADefault = NTSCInt(wRow("tb_codtsladef"))
            lContoScarico = NTSCInt(wRow("tb_conscaric"))
            nTipoBFFatturRicambiABC = NTSCInt(wRow("tb_codtpbfabc"))
            nTipoBFArrivoMat = NTSCInt(wRow("tb_codtbpfarrm"))
            nTipoBFResoMat = NTSCInt(wRow("tb_codtbpfresm"))
            ' Splitting on ";" gives one entry per code. An empty value gives a one-element array
            ' holding an empty string, not an empty array.
            strElencoTipoAddeOff = NTSCStr(wRow("tb_constaddoff")).Split(";"c)
            ' An empty article code falls back to "D".
            strCodartFatturazioneRicambiInterventi = IIf(NTSCStr(wRow("tb_codartfric")) = "", "D", NTSCStr(wRow("tb_codartfric"))).ToString
            ' These flags are true only for exactly "S". Any other value, empty included, counts
            ' as false.
            bConsideraCoddestPerNumcontr = NTSCStr(wRow("tb_consdestcon")) = "S"
            bConsideraCoddestPerPrepag = NTSCStr(wRow("tb_consdestpre")) = "S"
            bContrFidoInsolChiam = NTSCStr(wRow("tb_contrfidochi")) = "S"
            nTipoAttivitaRicambi = NTSCInt(wRow("tb_codtacoscr"))
            strOggettoTipoAttivitaRicambi = NTSCStr(wRow("tb_oggettoscr"))

            wRow = Nothing

            Return True
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' The Finally block also runs after both Return statements, so the temporary table is
            ' released on every path.
            wtb.Clear()
            wtb.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' The result of the data-layer call is not checked. True is returned whenever that call does
    ''' not raise.
    ''' </summary>
    Public Overridable Function LeggiTabpeve() As Boolean
        Try
            oCldGchi.LeggiTabpeve(lConclpriv)
            Return True
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Relies on nSLADefault, set by LeggiTabpecs, as the fallback SLA. The chosen code comes back
    ''' through nCodSLA.
    ''' </summary>
    Public Overridable Function LeggiTabtsla(ByVal lNumcontr As Integer, ByRef nCodSLA As Integer) As Boolean
        Try
            Return oCldGchi.LeggiTabtsla(strDittaCorrente, lNumcontr, nSLADefault, nCodSLA)
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads the discharge account named by lContoScarico and caches its warehouse causal and
    ''' warehouse, with their descriptions.
    ''' </summary>
    Public Overridable Function LeggiContoScarico() As Boolean

        Dim wtb As New DataTable
        Try
            If Not oCldGchi.LeggiContoScarico(strDittaCorrente, lContoScarico, wtb) Then
                ' Resetting lContoScarico to 0 on failure means later code sees no discharge
                ' account, instead of a code that could not be read.
                lContoScarico = 0
                Return False
            End If

            Dim wRow As DataRow
            wRow = wtb.Rows(0)

            nCausale = NTSCInt(wRow("tb_tcaumag"))
            strDescausale = NTSCStr(wRow("tb_descaum"))
            nCodmaga = NTSCInt(wRow("tb_tmagazz"))
            strDescodmaga = NTSCStr(wRow("tb_desmaga"))

            wRow = Nothing

            Return True
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            wtb.Clear()
            wtb.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' The release date that is found is left in the strDataTmp field, not returned. The Boolean
    ''' reports only whether it was found.
    ''' </summary>
    Public Overridable Function RitornaDataRilascio(ByVal strCodart As String, ByVal strMatric As String) As Boolean
        Try
            Return oCldGchi.RitornaDataRilascio(strDittaCorrente, strCodart, strMatric, strDataTmp)
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' The lead code is converted to a string for the data layer, which fills ds directly. True is
    ''' returned whenever the call does not raise.
    ''' </summary>
    Public Overridable Function GetAnaext(ByRef ds As DataSet) As Boolean
        Try
            oCldGchi.GetAnaext(strDittaCorrente, NTSCStr(lVdleCodlead), ds)
            Return True
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Copies a planned-activity row into ATTIVIT, overlays the matching completed data, and then
    ''' opens its spare parts.
    ''' </summary>
    Public Overridable Function AttivitApri(ByRef ds As DataSet, ByRef dtrAttPrevc As System.Data.DataRow) As Boolean
        Try

            ds.Tables("ATTIVIT").ImportRow(dtrAttPrevc)

            ' ImportRow appends at the end, so the loop deletes every earlier row from index
            ' Count-2 down to 0. Going downward keeps the remaining indexes valid. With 3 rows it
            ' deletes rows 1 and 0, leaving the imported row.
            If ds.Tables("ATTIVIT").Rows.Count > 1 Then
                For I As Integer = ds.Tables("ATTIVIT").Rows.Count - 2 To 0 Step -1
                    ds.Tables("ATTIVIT").Rows(I).Delete()
                Next
            End If

            ' Accepting the changes drops the deleted rows, so Rows(0) below is the imported row.
            ds.Tables("ATTIVIT").AcceptChanges()

            Dim aDtr As DataRow()
            Dim dcl As DataColumn
            ' The planned activity code is put into the filter as it stands, as a numeric
            ' comparison.
            aDtr = ds.Tables("ATTCONSC").Select("ac_codattp = " & dtrAttPrevc("ap_codattp").ToString)
            ' Only ac_, xx_ and xxx_ columns that exist in both tables are copied. If several
            ' completed rows match, the last one wins. If none match, the row keeps only its
            ' planned values. The handlers are detached so the copy is not taken for an edit.
            RemoveHandler dsShared.Tables("ATTIVIT").ColumnChanging, AddressOf Me.AttivitBeforeColUpdate
            RemoveHandler dsShared.Tables("ATTIVIT").ColumnChanged, AddressOf Me.AttivitAfterColUpdate
            For Each dtrAppo As DataRow In aDtr
                For Each dcl In ds.Tables("ATTIVIT").Columns
                    If dcl.ColumnName.StartsWith("ac_") Or dcl.ColumnName.StartsWith("xx_") Or dcl.ColumnName.StartsWith("xxx_") Then
                        If ds.Tables("ATTCONSC").Columns.Contains(dcl.ColumnName) Then
                            ds.Tables("ATTIVIT").Rows(0)(dcl.ColumnName) = dtrAppo(dcl.ColumnName)
                        End If
                    End If
                Next
            Next
            AddHandler dsShared.Tables("ATTIVIT").ColumnChanging, AddressOf Me.AttivitBeforeColUpdate
            AddHandler dsShared.Tables("ATTIVIT").ColumnChanged, AddressOf Me.AttivitAfterColUpdate

            ' Accepting again makes the copied values the row's original values.
            ' AttivitRipristina's RejectChanges then returns to this state, and the load does not
            ' count as a pending edit.
            ds.Tables("ATTIVIT").AcceptChanges()
            ' RicambiApri is called only after ATTIVIT holds the opened activity.
            RicambiApri(ds)
            Return True

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Starts a blank activity: an empty row picks up the column defaults, older rows are removed,
    ''' and the detail and spare-part tables are emptied.
    ''' </summary>
    Public Overridable Sub AttivitNuovo(ByRef ds As DataSet)
        Try
            ds.Tables("ATTIVIT").Rows.Add(New Object() {})
            If ds.Tables("ATTIVIT").Rows.Count > 1 Then
                For I As Integer = ds.Tables("ATTIVIT").Rows.Count - 2 To 0 Step -1
                    ds.Tables("ATTIVIT").Rows(I).Delete()
                Next
            End If
            ' SetAdded works only on an unchanged row, so the changes are accepted first. The row
            ' is then marked as added again so it will be saved as an insert.
            ds.Tables("ATTIVIT").AcceptChanges()

            ds.Tables("ATTIVIT").Rows(0).SetAdded()

            ds.Tables("ATTIVITD").Clear()
            ds.Tables("RICAMBI").Clear()
            AttivitInizializza(ds)
            ' The new activity is flagged as changed straight away, even before the user edits it.
            bAttivitHasChanges = True
            Return
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Fills the last ATTIVIT row from the call header in NNCHIAM and from the lookup tables.
    ''' </summary>
    Public Overridable Sub AttivitInizializza(ByRef ds As DataSet)
        Dim strTabres As String = ""
        Dim nCodatt As Integer
        Dim dtbTabres As New DataTable
        Try
            ' The number read from counter "C4" is passed to AggNuma, and AggNuma's result becomes
            ' the new ap_codattp.
            nCodatt = oCldGchi.LegNuma(strDittaCorrente, "C4", " ", 0, True)
            nCodatt = oCldGchi.AggNuma(strDittaCorrente, "C4", " ", 0, nCodatt, True, True, "")
            Dim MyRow As System.Data.DataRow
            ' The last row is used, which after AttivitNuovo is the only one.
            MyRow = ds.Tables("ATTIVIT").Rows(ds.Tables("ATTIVIT").Rows.Count - 1)

            MyRow("ap_codlead") = NTSCStr(ds.Tables("NNCHIAM").Rows(0)("op_codlead"))
            MyRow("ap_codchia") = NTSCStr(ds.Tables("NNCHIAM").Rows(0)("op_codchia"))
            MyRow("ap_dataprev") = Now.ToShortDateString
            MyRow("xx_oraprev") = Right("00" & NTSCStr(Hour(Now)), 2) & "," & Right("00" & NTSCStr(Minute(Now)), 2)
            MyRow("ap_codtchi") = NTSCStr(ds.Tables("NNCHIAM").Rows(0)("op_codtchi"))

            MyRow("xx_codtchi") = ""
            ' Each xx_ description starts empty and stays empty when the code is not found.
            If oCldGchi.ValCodiceDb(NTSCStr(ds.Tables("NNCHIAM").Rows(0)("op_codtchi")), strDittaCorrente, "TABTCHI", "N", strTabres) Then
                MyRow("xx_codtchi") = strTabres
            End If

            MyRow("ap_codattp") = nCodatt
            ' Activity type priority: a preset nDaapCodtaco with its subject, then the call type's
            ' default type and subject, then type 0. When the call type gives no subject, or there
            ' is no default type, the call's own op_oggetto is used.
            If nDaapCodtaco <> 0 Then
                MyRow("ap_codtaco") = nDaapCodtaco
                MyRow("ap_oggetto") = strDaapOggetto
            Else
                If NTSCInt(ds.Tables("NNCHIAM").Rows(0)("op_codtchi")) > 0 AndAlso oCldGchi.ValCodiceDb(NTSCStr(ds.Tables("NNCHIAM").Rows(0)("op_codtchi")), strDittaCorrente, "TABTCHI", "N", "", dtbTabres) AndAlso Not dtbTabres Is Nothing AndAlso dtbTabres.Rows.Count > 0 Then
                    MyRow("ap_codtaco") = NTSCStr(dtbTabres.Rows(0)("tb_apcodtaco"))
                    If Trim(NTSCStr(dtbTabres.Rows(0)("tb_apoggetto"))) <> "" Then
                        MyRow("ap_oggetto") = NTSCStr(dtbTabres.Rows(0)("tb_apoggetto"))
                    Else
                        MyRow("ap_oggetto") = NTSCStr(ds.Tables("NNCHIAM").Rows(0)("op_oggetto"))
                    End If
                Else
                    MyRow("ap_codtaco") = 0
                    MyRow("ap_oggetto") = NTSCStr(ds.Tables("NNCHIAM").Rows(0)("op_oggetto"))
                End If
            End If
            MyRow("xx_codtaco") = ""
            ' A type description is looked up only for a type code above zero.
            If NTSCInt(MyRow("ap_codtaco")) > 0 Then
                If oCldGchi.ValCodiceDb(NTSCStr(MyRow("ap_codtaco")), strDittaCorrente, "TABTACO", "N", strTabres) Then
                    MyRow("xx_codtaco") = strTabres
                End If
            End If

            ' The operator in charge is copied from the call when it is set. Otherwise the current
            ' operator is used.
            If NTSCInt(ds.Tables("NNCHIAM").Rows(0)("op_opinc")) <> 0 Then
                MyRow("ap_opinc") = NTSCStr(ds.Tables("NNCHIAM").Rows(0)("op_opinc"))
            Else
                MyRow("ap_opinc") = lCodorgaoperat
            End If

            MyRow("xx_apopinc") = ""
            If oCldGchi.ValCodiceDb(NTSCStr(MyRow("ap_opinc")), strDittaCorrente, "ORGANIG", "N", "", dtbTabres) Then
                If dtbTabres.Rows.Count > 0 Then
                    ' The operator description is the two name fields joined by one space.
                    MyRow("xx_apopinc") = NTSCStr(dtbTabres.Rows(0)("og_descont")) & " " & NTSCStr(dtbTabres.Rows(0)("og_descont2"))
                End If
            End If

            MyRow("ap_idprepag") = NTSCStr(ds.Tables("NNCHIAM").Rows(0)("op_idprepag"))

            MyRow = Nothing
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' dtbTabres is reused by several lookups above and released here on every path.
            dtbTabres.Clear()
            dtbTabres.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Rolls back the nRow-th of the ATTIVIT rows matching strFilter to its last accepted values
    ''' and clears the change flag. If nRow is out of range, or anything else fails, the exception
    ''' is swallowed and the function returns False.
    ''' </summary>
    Public Overridable Function AttivitRipristina(ByVal nRow As Integer, ByVal strFilter As String) As Boolean
        Try

            Dim aRow() As DataRow = dsShared.Tables("ATTIVIT").Select(strFilter)
            aRow(nRow).RejectChanges()
            bAttivitHasChanges = False
            Return True

        Catch Err As Exception

        End Try
    End Function

End Class
