' Stand-in for the ERP host: the warehouse-document engine (CLEMGDOCU) and the delivery-note engine built on it (CLEVEBOLL).
Public Class CLEMGDOCU
    Inherits CLE__BASE

    Public dttET As DataTable
    Public dttEC As DataTable
    Public bInNuovoDocSilent As Boolean = False
    Public bDisabilitaCheckAnnoData As Boolean = False
    Public bInImportRigheOrd As Boolean = False
    Protected strTipoDoc As String = ""
    Protected bNuovoDoc As Boolean = False

    Public Overridable Function InitExt() As Boolean
        Return True
    End Function

    ''' <summary>Opens a document of type strTipork: a new one is empty, an existing one is read from TESTMAG, MOVMAG and MOVMATR.</summary>
    Public Overridable Function ApriDoc(ByVal strDitta As String, ByVal bNuovo As Boolean, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef ds As DataSet) As Boolean
        strTipoDoc = strTipork
        bNuovoDoc = bNuovo
        Dim oChiave() As Object = Nothing
        If Not bNuovo Then oChiave = New Object() {strDitta, strTipork, nAnno, strSerie, lNumdoc}
        ds = New DataSet
        dttET = LeggiTabella("TESTMAG", "tm_", "et_", "TESTA", oChiave, "")
        dttEC = LeggiTabella("MOVMAG", "mm_", "ec_", "CORPO", oChiave, "mm_riga")
        dttEC.Columns.Add("xxo_geslotti", GetType(String)).DefaultValue = "N"
        dttEC.Columns.Add("xxo_gescomm", GetType(String)).DefaultValue = "N"
        ds.Tables.Add(dttET)
        ds.Tables.Add(dttEC)
        ds.Tables.Add(LeggiTabella("MOVMATR", "mma_", "mma_", "MOVMATR", oChiave, "mma_riga, mma_rigaa"))
        ds.AcceptChanges()
        AddHandler dttET.ColumnChanging, AddressOf TestataColumnChanging
        dsShared = ds
        Return bNuovo OrElse dttET.Rows.Count > 0
    End Function

    ''' <summary>An engine table from the database table: the document's rows (or none), the database defaults, strPrefisso renamed strNuovo.</summary>
    Private Function LeggiTabella(ByVal strTabella As String, ByVal strPrefisso As String, ByVal strNuovo As String, ByVal strNome As String, ByVal oChiave() As Object, ByVal strOrdine As String) As DataTable
        Dim dtt As DataTable = Nothing
        If oChiave Is Nothing Then
            ocldBase.GetTableStructure(strTabella, False, dtt)
        Else
            dtt = ocldBase.OpenRecordset("SELECT * FROM " & strTabella & " WHERE codditt = @p0 AND " & strPrefisso & "tipork = @p1 AND " & strPrefisso & "anno = @p2 AND " &
                                         strPrefisso & "serie = @p3 AND " & strPrefisso & "numdoc = @p4" & If(strOrdine = "", "", " ORDER BY " & strOrdine), oChiave)
        End If
        Dim ds As New DataSet
        dtt.TableName = strTabella
        ds.Tables.Add(dtt)
        ocldBase.SetTableDefaultValueFromDB(strTabella, ds)
        ds.Tables.Remove(dtt)
        For Each oCol As DataColumn In dtt.Columns
            If oCol.ColumnName.StartsWith(strPrefisso) Then oCol.ColumnName = strNuovo & oCol.ColumnName.Substring(strPrefisso.Length)
        Next
        dtt.TableName = strNome
        Return dtt
    End Function

    ''' <summary>Unless bDisabilitaCheckAnnoData, refuses a document date outside the document year.</summary>
    Private Sub TestataColumnChanging(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        If bDisabilitaCheckAnnoData Then Return
        Dim nAnno As Integer
        Dim oData As Object
        Select Case e.Column.ColumnName
            Case "et_anno"
                nAnno = NTSCInt(e.ProposedValue)
                oData = e.Row("et_datdoc")
            Case "et_datdoc"
                nAnno = NTSCInt(e.Row("et_anno"))
                oData = e.ProposedValue
            Case Else
                Return
        End Select
        If nAnno = 0 OrElse oData Is Nothing OrElse IsDBNull(oData) Then Return
        If NTSCDate(oData).Year <> nAnno Then
            Throw New NTSException(oApp.Tr(Me, 1, "La data del documento |" & NTSCDate(oData).ToShortDateString & "| non appartiene all'anno |" & nAnno & "|."))
        End If
    End Sub

    ''' <summary>Starts a new document: one header row with its key and defaults, no lines, no serials.</summary>
    Public Overridable Function NuovoDocumento(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer) As Boolean
        Try
            Dim ds As DataSet = Nothing
            ApriDoc(strDitta, True, strTipork, nAnno, strSerie, lNumdoc, ds)
            Dim dtrT As DataRow = dttET.NewRow
            dtrT("codditt") = strDitta
            dtrT("et_tipork") = strTipork
            dtrT("et_anno") = nAnno
            dtrT("et_serie") = strSerie
            dtrT("et_numdoc") = lNumdoc
            If nAnno = Date.Today.Year Then dtrT("et_datdoc") = Date.Today
            dtrT("et_ultagg") = Now
            dtrT("et_opnome") = oApp.User.Nome
            dttET.Rows.Add(dtrT)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>Appends a line for the article at the end of dttEC, numbered after the last one, with the article's and the header's defaults.</summary>
    Public Overridable Function AggiungiRigaCorpo(ByVal bPar1 As Boolean, ByVal strCodart As String, ByVal nFase As Integer, ByVal dQuant As Decimal, ByVal nCausale As Integer, ByVal nMagaz As Integer) As Boolean
        Try
            Dim dtrT As DataRow = dttET.Rows(0)
            Dim dttArt As DataTable = Nothing
            If Not ocldBase.ValCodiceDb(strCodart, NTSCStr(dtrT("codditt")), "ARTICO", "S", "", dttArt) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 2, "Articolo |" & strCodart & "| inesistente: riga non aggiunta.")))
                Return False
            End If
            Dim dtrA As DataRow = dttArt.Rows(0)
            Dim nRiga As Integer = 0
            For Each dtr As DataRow In dttEC.Select()
                nRiga = Math.Max(nRiga, NTSCInt(dtr("ec_riga")))
            Next
            Dim dtrC As DataRow = dttEC.NewRow
            dtrC("codditt") = dtrT("codditt")
            dtrC("ec_tipork") = dtrT("et_tipork")
            dtrC("ec_anno") = dtrT("et_anno")
            dtrC("ec_serie") = dtrT("et_serie")
            dtrC("ec_numdoc") = dtrT("et_numdoc")
            dtrC("ec_riga") = nRiga + 1
            dtrC("ec_codart") = strCodart
            dtrC("ec_descr") = dtrA("ar_descr")
            dtrC("ec_desint") = dtrA("ar_desint")
            dtrC("ec_unmis") = dtrA("ar_unmis")
            dtrC("ec_codiva") = dtrA("ar_codiva")
            dtrC("ec_perqta") = dtrA("ar_perqta")
            dtrC("ec_ubicaz") = If(NTSCStr(dtrA("ar_ubicaz")) = "", " ", dtrA("ar_ubicaz"))
            dtrC("ec_fase") = nFase
            dtrC("ec_quant") = dQuant
            dtrC("ec_causale") = nCausale
            dtrC("ec_magaz") = nMagaz
            dtrC("ec_magaz2") = dtrT("et_magaz2")
            dtrC("ec_controp") = dtrT("et_controp")
            dtrC("ec_codcena") = dtrT("et_codcena")
            dtrC("ec_commeca") = dtrT("et_commeca")
            dtrC("ec_coddivi") = dtrT("et_coddivi")
            dtrC("ec_datcons") = dtrT("et_datdoc")
            dtrC("ec_ultagg") = Now
            dtrC("xxo_geslotti") = dtrA("ar_geslotti")
            dtrC("xxo_gescomm") = dtrA("ar_gescomm")
            dttEC.Rows.Add(dtrC)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>Checks line nRow (article, warehouse, quantity) and confirms it; with bDelete removes it and its serials.</summary>
    Public Overridable Function RecordSalva(ByVal nRow As Integer, ByVal bDelete As Boolean, ByVal oPar3 As Object) As Boolean
        Dim dtrC As DataRow = dttEC.Rows(nRow)
        If bDelete Then
            For Each dtrM As DataRow In dsShared.Tables("MOVMATR").Select("mma_riga = " & NTSCInt(dtrC("ec_riga")))
                dtrM.Delete()
            Next
            dtrC.Delete()
            Return True
        End If
        Dim strErr As String = ""
        If Not ocldBase.ValCodiceDb(NTSCStr(dtrC("ec_codart")), NTSCStr(dtrC("codditt")), "ARTICO", "S") Then
            strErr = oApp.Tr(Me, 3, "Riga |" & NTSCStr(dtrC("ec_riga")) & "|: articolo |" & NTSCStr(dtrC("ec_codart")) & "| inesistente.")
        ElseIf NTSCInt(dtrC("ec_magaz")) = 0 Then
            strErr = oApp.Tr(Me, 4, "Riga |" & NTSCStr(dtrC("ec_riga")) & "|: magazzino non indicato.")
        ElseIf NTSCDec(dtrC("ec_quant")) < 0 Then
            strErr = oApp.Tr(Me, 5, "Riga |" & NTSCStr(dtrC("ec_riga")) & "|: quantità negativa.")
        End If
        If strErr <> "" Then
            ThrowRemoteEvent(New NTSEventArgs("", strErr))
            Return False
        End If
        dtrC.EndEdit()
        Return True
    End Function

    ''' <summary>Checks the lines, numbers the document from its series when it has no number, and writes header, lines and serials in one transaction.</summary>
    Public Overridable Function SalvaDocumento(ByVal strPar1 As String) As Boolean
        Dim bTrans As Boolean = False
        Try
            Dim dtrT As DataRow = dttET.Rows(0)
            Dim aRighe() As DataRow = dttEC.Select()
            If aRighe.Length = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 6, "Il documento non ha righe: non è stato salvato.")))
                Return False
            End If
            For i As Integer = 0 To dttEC.Rows.Count - 1
                If dttEC.Rows(i).RowState <> DataRowState.Deleted AndAlso Not RecordSalva(i, False, Nothing) Then Return False
            Next

            Dim strDitta As String = NTSCStr(dtrT("codditt"))
            Dim strTipork As String = NTSCStr(dtrT("et_tipork"))
            Dim nAnno As Integer = NTSCInt(dtrT("et_anno"))
            Dim strSerie As String = NTSCStr(dtrT("et_serie"))
            Dim lNumdoc As Integer = NTSCInt(dtrT("et_numdoc"))
            If lNumdoc = 0 Then lNumdoc = ocldBase.LegNuma(strDitta, strTipork, strSerie, nAnno, True)
            If bNuovoDoc AndAlso ocldBase.OpenRecordset("SELECT tm_numdoc FROM TESTMAG WHERE codditt = @p0 AND tm_tipork = @p1 AND tm_anno = @p2 AND tm_serie = @p3 AND tm_numdoc = @p4",
                                                        strDitta, strTipork, nAnno, strSerie, lNumdoc).Rows.Count > 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 7, "Il documento |" & strTipork & "| N° |" & lNumdoc & "/" & strSerie & "| del |" & nAnno & "| esiste già: non è stato salvato.")))
                Return False
            End If

            dtrT("et_numdoc") = lNumdoc
            For Each dtrC As DataRow In aRighe
                dtrC("codditt") = strDitta
                dtrC("ec_tipork") = strTipork
                dtrC("ec_anno") = nAnno
                dtrC("ec_serie") = strSerie
                dtrC("ec_numdoc") = lNumdoc
            Next
            For Each dtrM As DataRow In dsShared.Tables("MOVMATR").Select()
                dtrM("codditt") = strDitta
                dtrM("mma_tipork") = strTipork
                dtrM("mma_anno") = nAnno
                dtrM("mma_serie") = strSerie
                dtrM("mma_numdoc") = lNumdoc
            Next

            ocldBase.BeginTrans()
            bTrans = True
            For Each strTab As String() In {New String() {"TESTMAG", "tm_"}, New String() {"MOVMAG", "mm_"}, New String() {"MOVMATR", "mma_"}}
                ocldBase.Execute("DELETE FROM " & strTab(0) & " WHERE codditt = @p0 AND " & strTab(1) & "tipork = @p1 AND " & strTab(1) & "anno = @p2 AND " &
                                 strTab(1) & "serie = @p3 AND " & strTab(1) & "numdoc = @p4", strDitta, strTipork, nAnno, strSerie, lNumdoc)
            Next
            ocldBase.InsertRighe("TESTMAG", PerDatabase(dttET, "et_", "tm_"))
            ocldBase.InsertRighe("MOVMAG", PerDatabase(dttEC, "ec_", "mm_"))
            ocldBase.InsertRighe("MOVMATR", dsShared.Tables("MOVMATR"))
            ocldBase.AggNuma(strDitta, strTipork, strSerie, nAnno, lNumdoc, False, False)
            ocldBase.CommitTrans()
            bTrans = False
            dsShared.AcceptChanges()
            bNuovoDoc = False
            Return True
        Catch ex As Exception
            If bTrans Then ocldBase.RollbackTrans()
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>A copy of an engine table with its columns named as in the database.</summary>
    Private Function PerDatabase(ByVal dtt As DataTable, ByVal strPrefisso As String, ByVal strNuovo As String) As DataTable
        Dim dttCopia As DataTable = dtt.Copy()
        For Each oCol As DataColumn In dttCopia.Columns
            If oCol.ColumnName.StartsWith(strPrefisso) Then oCol.ColumnName = strNuovo & oCol.ColumnName.Substring(strPrefisso.Length)
        Next
        Return dttCopia
    End Function

    Public Overridable Sub ResetVar()
        bInNuovoDocSilent = False
        bDisabilitaCheckAnnoData = False
        bInImportRigheOrd = False
    End Sub
End Class

Public Class CLEVEBOLL
    Inherits CLEMGDOCU
End Class
