' Builds in-memory rows on the shared dataset for activity detail lines, a new final-report header
' and a spare-parts view. AttivitdInserisci_Calcolo works out a unit cost and a unit price for an
' article, using up to two commercial-condition lookups and, for row 1, the assigned operator's
' rates. It then passes them to AttivitdInserisci_AddRow, which appends an ATTIVITD row tied to
' the first ATTIVIT row. InizializzaAttconsc numbers and fills the last ATTCONSC row from a
' matching ATTPREVC row, or else from NNCHIAM and TABTCHI. RicambiApri reloads RICAMBI with the
' NNRICAMBI rows of the current activity. Each method reads row 0 of tables it does not create, so
' those rows must already be loaded.
Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient

Partial Public Class CLECSGCHI
    Inherits CLE__BASE


    ''' <summary>
    ''' Does nothing when strTipo is ".". Otherwise the first lookup (lConto1, lCoddest1,
    ''' strTipoVal) yields the unit cost. The second lookup (lConto, lCoddest, value type "P",
    ''' nListinoLead, article unit) yields the unit price. When strCodArt is a single space, no
    ''' lookup runs, so cost and price stay 0 unless the operator rates below change them.
    ''' </summary>
    Public Overridable Sub AttivitdInserisci_Calcolo(ByVal strTipo As String, ByVal strCodArt As String, ByVal lRiga As Integer, ByVal lConto As Integer, ByVal lConto1 As Integer, ByVal strTipoVal As String, ByVal nListinoLead As Integer, ByVal dtrTchi As DataRow, ByVal nOpinc As Integer, ByVal lCoddest As Integer, ByVal lCoddest1 As Integer)

        Dim dsArtico As DataSet = Nothing
        Dim dCosUni As Decimal = 0
        Dim dPrez As Decimal = 0
        Dim dCostoUniOperaio As Decimal = 0

        Dim nFase As Integer = 0
        Dim lConcova As Integer = 0
        Dim strUnmis As String = ""

        Dim dsPrepag As DataSet = Nothing
        Dim bConPrepagPagato As Boolean = False


        Try


            If strTipo <> "." Then

                'determinare il costo e prezzo unitari

                If strCodArt <> " " Then

                    ' dsArtico is used straight after the call, so the ARTICO table must exist in
                    ' it even when no article row was found; the call's result is not checked.
                    oCldGchi.GetArticoFaseConcova(strDittaCorrente, strCodArt, dsArtico)
                    If dsArtico.Tables("ARTICO").Rows.Count > 0 Then
                        ' The phase is 0 when ar_gesfasi is "N", otherwise ar_ultfase. IIf
                        ' evaluates both branches, so ar_ultfase is converted even when it is not
                        ' used.
                        nFase = CLN__STD.NTSCInt(IIf(CLN__STD.NTSCStr(dsArtico.Tables("ARTICO").Rows(0).Item("ar_gesfasi")) = "N", 0, CLN__STD.NTSCInt(dsArtico.Tables("ARTICO").Rows(0).Item("ar_ultfase"))))
                        ' A blank tb_concova leaves lConcova at 0, which then becomes apd_contoca
                        ' of the new row.
                        If CLN__STD.NTSCStr(dsArtico.Tables("ARTICO").Rows(0).Item("tb_concova")) <> "" Then
                            lConcova = CLN__STD.NTSCInt(dsArtico.Tables("ARTICO").Rows(0).Item("tb_concova"))
                        End If
                        strUnmis = CLN__STD.NTSCStr(dsArtico.Tables("ARTICO").Rows(0).Item("ar_unmis"))
                    End If

                    ' The price returned by this first lookup is stored as the cost (dCosUni), not
                    ' as the selling price.
                    Dim oCondComm As NTSCondCommerciali = IstanziaNTSCondCommerciali()
                    oCondComm.bCalcolaPrezzo = True
                    With oCondComm
                        .Input.strDitta = strDittaCorrente
                        .Input.strCodart = strCodArt
                        .Input.lConto = lConto1
                        .Input.lDestdiv = lCoddest1
                        .Input.nFase = nFase
                        .Input.strTipoval = strTipoVal
                        .Input.bConspromo = True
                        .Input.dtDatdoc = Now
                    End With
                    CType(oCleComm, CLELBMENU).CercaCondCommerciali(oCondComm)
                    dCosUni = oCondComm.OutputPrezzo.dPrezzo

                    ' Verifico se è presente un contratto prepagato e se risulta già fatturato.
                    If CLN__STD.NTSCInt(dsShared.Tables("NNCHIAM").Rows(0).Item("op_idprepag")) > 0 Then
                        If oCldGchi.GetNnprepag(strDittaCorrente, CLN__STD.NTSCInt(dsShared.Tables("NNCHIAM").Rows(0).Item("op_idprepag")), dsPrepag) Then
                            If dsPrepag.Tables("NNPREPAG").Rows.Count > 0 Then
                                ' Only the first NNPREPAG row is examined; the flag is True when
                                ' nnp_fattantic is "N" or "T".
                                bConPrepagPagato = CLN__STD.NTSCStr(dsPrepag.Tables("NNPREPAG").Rows(0).Item("nnp_fattantic")) = "N" Or CLN__STD.NTSCStr(dsPrepag.Tables("NNPREPAG").Rows(0).Item("nnp_fattantic")) = "T"
                            End If
                        End If
                    End If

                    ' Aggiorno il prezzo per i tipi P e Q, e per il tipo R solo con contratto prepagato
                    ' nelle condizioni verificate sopra.
                    If strTipo = "P" OrElse strTipo = "Q" OrElse (strTipo = "R" And bConPrepagPagato) Then
                        ' The same conditions object is cleared and refilled, this time also with
                        ' list and unit of measure. Its output price becomes dPrez; for any other
                        ' strTipo, dPrez stays 0.
                        oCondComm.SvuotaDati()
                        oCondComm.bCalcolaPrezzo = True
                        With oCondComm
                            .Input.strDitta = strDittaCorrente
                            .Input.strCodart = strCodArt
                            .Input.lConto = lConto
                            .Input.lDestdiv = lCoddest
                            .Input.nFase = nFase
                            .Input.strTipoval = "P"
                            .Input.bConspromo = True
                            .Input.dtDatdoc = Now
                            .Input.nListino = nListinoLead
                            .Input.strUnmis = strUnmis
                        End With
                        CType(oCleComm, CLELBMENU).CercaCondCommerciali(oCondComm)
                        dPrez = oCondComm.OutputPrezzo.dPrezzo
                    End If
                End If

                ' gestione dei costi e prez operaio 
                If lRiga = 1 AndAlso (bCostoManDaTabcope Or bPrezzoManDaTabcope) Then
                    oCldGchi.RitornaPrezziOperaioAssociato(strDittaCorrente, nOpinc, dCosUni, dCostoUniOperaio)
                End If

                ' The operator value replaces the price only on row 1 with bPrezzoManDaTabcope set
                ' and a nonzero operator cost. Example: row 1, flag on, operator 25, dPrez 40
                ' gives 25; row 2 with the same numbers gives 40.
                AttivitdInserisci_AddRow(lRiga, dtrTchi, lConcova, dCosUni, CLN__STD.NTSCDec(IIf((lRiga = 1) And (bPrezzoManDaTabcope) And (dCostoUniOperaio <> 0), dCostoUniOperaio, dPrez)))

            End If

        Catch ex As Exception

            ' Errors are either rethrown as NTSException or raised as a remote event, depending on
            ' GestErrorCallThrow; in the second case execution continues after the method.
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Sub

    ''' <summary>
    ''' nTipo, from 1 to 11, picks which suffixed tb_codart/tb_tipoadde columns of dtrTmp are copied
    ''' and which apd_tiporiga letter is written. For any other value those three columns are left
    ''' unset. Returns True when the row was filled; when an error is raised as an event instead of
    ''' thrown, it returns the default False.
    ''' </summary>
    Public Overridable Function AttivitdInserisci_AddRow(ByVal nTipo As Integer, ByVal dtrTmp As System.Data.DataRow, ByVal lConcova As Integer, ByVal dCostoUnitario As Decimal, ByVal dPrezzo As Decimal) As Boolean

        Dim dtrAttivitd As DataRow

        Try
            ' The row is added first and then fetched back as the last row, so every field below
            ' is written on a row already in the table.
            dsShared.Tables("ATTIVITD").Rows.Add(dsShared.Tables("ATTIVITD").NewRow)

            dtrAttivitd = dsShared.Tables("ATTIVITD").Rows(dsShared.Tables("ATTIVITD").Rows.Count - 1)
            dtrAttivitd("codditt") = strDittaCorrente
            ' Every detail row is keyed to the first ATTIVIT row, so that row must be loaded
            ' before rows are added.
            dtrAttivitd("apd_codattp") = dsShared.Tables("ATTIVIT").Rows(0)("ap_codattp")
            dtrAttivitd("apd_riga") = nTipo
            dtrAttivitd("apd_codlavo") = 0
            dtrAttivitd("apd_contoca") = lConcova
            dtrAttivitd("apd_codcfam") = " "
            dtrAttivitd("apd_quant") = 0
            ' apd_prezzo receives the cost and apd_prezzofa the price, while quantities and values
            ' start at 0.
            dtrAttivitd("apd_prezzo") = dCostoUnitario
            dtrAttivitd("apd_valore") = 0
            dtrAttivitd("apd_quantfa") = 0
            dtrAttivitd("apd_prezzofa") = dPrezzo
            dtrAttivitd("apd_valorefa") = 0

            Select Case nTipo

                Case 1
                    ' Row 1 always takes the "o"-suffixed columns and tiporiga "O"; the other
                    ' cases follow the same pattern with their own suffix letters.
                    dtrAttivitd("apd_codart") = CLN__STD.NTSCStr(dtrTmp("tb_codarto"))
                    dtrAttivitd("apd_tiporiga") = "O"
                    dtrAttivitd("apd_tipoadde") = CLN__STD.NTSCStr(dtrTmp("tb_tipoaddeo"))

                    ' set del prezzo letto da tabcope
                    If bPrezzoManDaTabcope And (dPrezzo <> 0) Then
                        dtrAttivitd("apd_prezzofa") = dPrezzo
                    End If

                Case 2
                    dtrAttivitd("apd_codart") = CLN__STD.NTSCStr(dtrTmp("tb_codartk"))
                    dtrAttivitd("apd_tiporiga") = "K"
                    dtrAttivitd("apd_tipoadde") = CLN__STD.NTSCStr(dtrTmp("tb_tipoaddek"))
                Case 3
                    dtrAttivitd("apd_codart") = CLN__STD.NTSCStr(dtrTmp("tb_codartc"))
                    dtrAttivitd("apd_tiporiga") = "C"
                    dtrAttivitd("apd_tipoadde") = CLN__STD.NTSCStr(dtrTmp("tb_tipoaddec"))
                Case 4
                    dtrAttivitd("apd_codart") = CLN__STD.NTSCStr(dtrTmp("tb_codartv"))
                    dtrAttivitd("apd_tiporiga") = "V"
                    dtrAttivitd("apd_tipoadde") = CLN__STD.NTSCStr(dtrTmp("tb_tipoaddev"))
                Case 5
                    dtrAttivitd("apd_codart") = CLN__STD.NTSCStr(dtrTmp("tb_codarth"))
                    dtrAttivitd("apd_tiporiga") = "H"
                    dtrAttivitd("apd_tipoadde") = CLN__STD.NTSCStr(dtrTmp("tb_tipoaddeh"))
                Case 6
                    dtrAttivitd("apd_codart") = CLN__STD.NTSCStr(dtrTmp("tb_codartp"))
                    dtrAttivitd("apd_tiporiga") = "P"
                    dtrAttivitd("apd_tipoadde") = CLN__STD.NTSCStr(dtrTmp("tb_tipoaddep"))
                Case 7
                    dtrAttivitd("apd_codart") = CLN__STD.NTSCStr(dtrTmp("tb_codartt"))
                    dtrAttivitd("apd_tiporiga") = "T"
                    dtrAttivitd("apd_tipoadde") = CLN__STD.NTSCStr(dtrTmp("tb_tipoaddet"))
                Case 8
                    dtrAttivitd("apd_codart") = CLN__STD.NTSCStr(dtrTmp("tb_codartf"))
                    dtrAttivitd("apd_tiporiga") = "F"
                    dtrAttivitd("apd_tipoadde") = CLN__STD.NTSCStr(dtrTmp("tb_tipoaddef"))
                Case 9
                    dtrAttivitd("apd_codart") = CLN__STD.NTSCStr(dtrTmp("tb_codartb"))
                    dtrAttivitd("apd_tiporiga") = "B"
                    dtrAttivitd("apd_tipoadde") = CLN__STD.NTSCStr(dtrTmp("tb_tipoaddeb"))
                Case 10
                    dtrAttivitd("apd_codart") = CLN__STD.NTSCStr(dtrTmp("tb_codarta"))
                    dtrAttivitd("apd_tiporiga") = "A"
                    dtrAttivitd("apd_tipoadde") = CLN__STD.NTSCStr(dtrTmp("tb_tipoaddea"))
                Case 11
                    dtrAttivitd("apd_codart") = CLN__STD.NTSCStr(dtrTmp("tb_codartd"))
                    dtrAttivitd("apd_tiporiga") = "D"
                    dtrAttivitd("apd_tipoadde") = CLN__STD.NTSCStr(dtrTmp("tb_tipoadded"))
            End Select

            dtrAttivitd = Nothing

            AttivitdInserisci_AddRow = True


        Catch ex As Exception

            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Function

    ''' <summary>
    ''' Fills the last row of ATTCONSC in ds, so the caller must have added that row beforehand. The
    ''' code is taken from the "C5" numbering: it is read first, then the updated value returned by
    ''' AggNuma is used, so the order of the two calls matters.
    ''' </summary>
    Public Overridable Sub InizializzaAttconsc(ByRef ds As DataSet)

        Dim lNumDoc As Integer
        Dim dttTabtchi As New DataTable
        Dim tmpRows As DataRow() = Nothing

        Try

            lNumDoc = oCldGchi.LegNuma(strDittaCorrente, "C5", " ", 0, True)
            lNumDoc = oCldGchi.AggNuma(strDittaCorrente, "C5", " ", 0, lNumDoc, True, True, "", Nothing)

            With ds.Tables("ATTCONSC").Rows(ds.Tables("ATTCONSC").Rows.Count - 1)
                .Item("ac_codlead") = CLN__STD.NTSCStr(ds.Tables("NNCHIAM").Rows(0).Item("op_codlead"))
                .Item("ac_codchia") = CLN__STD.NTSCStr(ds.Tables("NNCHIAM").Rows(0).Item("op_codchia"))
                .Item("ac_codattc") = lNumDoc
                ' The date is stored as a short date string of the current culture. The time is
                ' two-digit hours and minutes joined by a comma, e.g. 9:05 becomes "09,05".
                .Item("ac_dataesec") = Now.ToShortDateString
                .Item("xx_oraesec") = Right("00" & CLN__STD.NTSCStr(Hour(Now)), 2) & "," & Right("00" & CLN__STD.NTSCStr(Minute(Now)), 2)

                ' The filter uses ap_codattp from dsShared while the rows are searched in
                ' ds.ATTPREVC. The same Select runs twice, once to test and once to fetch.
                If ds.Tables("ATTPREVC").Select("ap_codattp = " & CLN__STD.NTSCInt(dsShared.Tables("ATTIVIT").Rows(0)("ap_codattp"))).Length > 0 Then

                    tmpRows = ds.Tables("ATTPREVC").Select("ap_codattp = " & CLN__STD.NTSCInt(dsShared.Tables("ATTIVIT").Rows(0)("ap_codattp")))

                    .Item("ac_codattp") = CLN__STD.NTSCInt(dsShared.Tables("ATTIVIT").Rows(0)("ap_codattp"))
                    ' Only the first matching preventive row is copied; its subject goes to both
                    ' xx_accodattp and ac_oggetto.
                    .Item("xx_accodattp") = CLN__STD.NTSCStr(tmpRows(0)("ap_oggetto"))
                    .Item("ac_codtchi") = CLN__STD.NTSCStr(tmpRows(0)("ap_codtchi"))
                    .Item("ac_oggetto") = CLN__STD.NTSCStr(tmpRows(0)("ap_oggetto"))
                    .Item("ac_codtaco") = CLN__STD.NTSCStr(tmpRows(0)("ap_codtaco"))
                    ' ac_salcon is "S" when a matching preventive row exists and "C" in the Else
                    ' branch.
                    .Item("ac_salcon") = "S"
                    .Item("ac_opinc") = CLN__STD.NTSCStr(tmpRows(0)("ap_opinc"))
                    .Item("ac_opinc1") = CLN__STD.NTSCStr(tmpRows(0)("ap_opinc1"))
                    .Item("ac_opinc2") = CLN__STD.NTSCStr(tmpRows(0)("ap_opinc2"))
                    .Item("ac_opinc3") = CLN__STD.NTSCStr(tmpRows(0)("ap_opinc3"))
                    .Item("ac_opinc4") = CLN__STD.NTSCStr(tmpRows(0)("ap_opinc4"))
                    .Item("ac_opinc5") = CLN__STD.NTSCStr(tmpRows(0)("ap_opinc5"))
                    .Item("ac_opinc6") = CLN__STD.NTSCStr(tmpRows(0)("ap_opinc6"))
                    .Item("ac_opinc7") = CLN__STD.NTSCStr(tmpRows(0)("ap_opinc7"))
                    .Item("ac_opinc8") = CLN__STD.NTSCStr(tmpRows(0)("ap_opinc8"))
                    .Item("ac_persona") = CLN__STD.NTSCStr(tmpRows(0)("ap_persona"))
                    .Item("ac_luogo") = CLN__STD.NTSCStr(tmpRows(0)("ap_luogo"))
                    .Item("ac_note") = CLN__STD.NTSCStr(tmpRows(0)("ap_note"))
                    .Item("ac_idprepag") = CLN__STD.NTSCStr(tmpRows(0)("ap_idprepag"))
                Else
                    .Item("ac_codattp") = 0
                    .Item("xx_accodattp") = ""
                    .Item("ac_salcon") = "C"

                    ' The AndAlso chain needs, in order, a positive op_codtchi, a successful
                    ' ValCodiceDb lookup and at least one TABTCHI row. Otherwise the Else branch
                    ' sets ac_codtaco to 0.
                    If CLN__STD.NTSCInt(ds.Tables("NNCHIAM").Rows(0).Item("op_codtchi")) > 0 AndAlso oCldGchi.ValCodiceDb(CLN__STD.NTSCStr(ds.Tables("NNCHIAM").Rows(0).Item("op_codtchi")), strDittaCorrente, "TABTCHI", "N", "", dttTabtchi, "", "", "") AndAlso Not dttTabtchi Is Nothing AndAlso dttTabtchi.Rows.Count > 0 Then
                        .Item("ac_codtaco") = CLN__STD.NTSCStr(dttTabtchi.Rows(0).Item("tb_apcodtaco"))

                        ' A subject that is blank after trimming falls back to the call's
                        ' op_oggetto.
                        If Trim(CLN__STD.NTSCStr(dttTabtchi.Rows(0).Item("tb_apoggetto"))) <> "" Then
                            .Item("ac_oggetto") = CLN__STD.NTSCStr(dttTabtchi.Rows(0).Item("tb_apoggetto"))
                        Else
                            .Item("ac_oggetto") = CLN__STD.NTSCStr(ds.Tables("NNCHIAM").Rows(0).Item("op_oggetto"))
                        End If
                    Else
                        .Item("ac_codtaco") = 0
                        .Item("ac_oggetto") = CLN__STD.NTSCStr(ds.Tables("NNCHIAM").Rows(0).Item("op_oggetto"))
                    End If

                    'codice operaio incaricato
                    If CLN__STD.NTSCInt(ds.Tables("NNCHIAM").Rows(0).Item("op_opinc")) <> 0 Then
                        .Item("ac_opinc") = CLN__STD.NTSCStr(ds.Tables("NNCHIAM").Rows(0).Item("op_opinc"))
                    Else
                        .Item("ac_opinc") = lCodorgaoperat
                    End If

                    .Item("ac_codtchi") = CLN__STD.NTSCStr(ds.Tables("NNCHIAM").Rows(0).Item("op_codtchi"))
                    .Item("ac_idprepag") = CLN__STD.NTSCStr(ds.Tables("NNCHIAM").Rows(0).Item("op_idprepag"))
                End If

            End With
        Catch ex As Exception

            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds RICAMBI from NNRICAMBI rows whose ri_codattp equals the first ATTIVIT row's
    ''' ap_codattp. Rows from a previous call are cleared first, so repeated calls do not
    ''' accumulate.
    ''' </summary>
    Public Overridable Function RicambiApri(ByRef dsGchi As DataSet) As Boolean

        Dim i As Integer
        Try

            dsGchi.Tables("RICAMBI").Clear()

            Dim tmpRows As DataRow() = dsGchi.Tables("NNRICAMBI").Select("ri_codattp = " & dsGchi.Tables("ATTIVIT").Rows(0).Item("ap_codattp").ToString)
            For i = 0 To tmpRows.Length - 1
                ' ImportRow copies each row together with its row state into RICAMBI.
                dsGchi.Tables("RICAMBI").ImportRow(tmpRows(i))
            Next

            ' Accepting changes marks the imported rows as unchanged, so RICAMBI starts with no
            ' pending edits.
            dsGchi.Tables("RICAMBI").AcceptChanges()

            RicambiApri = True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Function


End Class
