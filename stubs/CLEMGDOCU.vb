' Stand-in for the ERP host: the warehouse-document engine (CLEMGDOCU) and the delivery-note engine built on it (CLEVEBOLL).
Public Class CLEMGDOCU
    Inherits CLE__DOCU

    Public bDisabilitaCheckAnnoData As Boolean = False
    Public bInImportRigheOrd As Boolean = False

    ''' <summary>An engine on TESTMAG/MOVMAG (and MOVMATR), keyed by type, year, series and number.</summary>
    Public Sub New()
        MyBase.New("TESTMAG", "tm_", "MOVMAG", "mm_", "tipork", "anno", "serie", "numdoc")
    End Sub

    ''' <summary>Opens a document of type strTipork: a new one is empty, an existing one is read from TESTMAG, MOVMAG and MOVMATR.</summary>
    Public Overridable Function ApriDoc(ByVal strDitta As String, ByVal bNuovo As Boolean, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef ds As DataSet) As Boolean
        Apri(bNuovo, ds, strDitta, strTipork, nAnno, strSerie, lNumdoc)
        dttET.TableName = "TESTA"
        dttEC.TableName = "CORPO"
        dttEC.Columns.Add("xxo_geslotti", GetType(String)).DefaultValue = "N"
        dttEC.Columns.Add("xxo_gescomm", GetType(String)).DefaultValue = "N"
        ds.Tables.Add(Tabella("MOVMATR", "mma_", If(bNuovo, Nothing, New Object() {strDitta, strTipork, nAnno, strSerie, lNumdoc}), "mma_riga, mma_rigaa"))
        ds.AcceptChanges()
        AddHandler dttET.ColumnChanging, AddressOf TestataColumnChanging
        Return bNuovo OrElse dttET.Rows.Count > 0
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
            ApriDoc(strDitta, True, strTipork, nAnno, strSerie, lNumdoc, Nothing)
            Dim dtrT As DataRow = Testa(strDitta, strTipork, nAnno, strSerie, lNumdoc)
            If nAnno = Date.Today.Year Then dtrT("et_datdoc") = Date.Today
            dtrT("et_ultagg") = Now
            dtrT("et_opnome") = oApp.User.Nome
            Return True
        Catch ex As Exception
            Return Errore(ex)
        End Try
    End Function

    ''' <summary>Appends a line for the article at the end of dttEC, numbered after the last one, with the article's and the header's defaults.</summary>
    Public Overridable Function AggiungiRigaCorpo(ByVal bPar1 As Boolean, ByVal strCodart As String, ByVal nFase As Integer, ByVal dQuant As Decimal, ByVal nCausale As Integer, ByVal nMagaz As Integer) As Boolean
        Try
            Dim dtrT As DataRow = dttET.Rows(0)
            Dim dtrA As DataRow = Nothing
            Dim dtrC As DataRow = NuovaRiga(strCodart, nFase, dQuant, nCausale, 2, "Articolo |{0}| inesistente: riga non aggiunta.", dtrA)
            If dtrC Is Nothing Then Return False
            dtrC("ec_codiva") = dtrA("ar_codiva")
            dtrC("ec_ubicaz") = If(NTSCStr(dtrA("ar_ubicaz")) = "", " ", dtrA("ar_ubicaz"))
            dtrC("ec_magaz") = nMagaz
            dtrC("ec_magaz2") = dtrT("et_magaz2")
            dtrC("ec_controp") = dtrT("et_controp")
            dtrC("ec_coddivi") = dtrT("et_coddivi")
            dtrC("ec_datcons") = dtrT("et_datdoc")
            dtrC("xxo_geslotti") = dtrA("ar_geslotti")
            dtrC("xxo_gescomm") = dtrA("ar_gescomm")
            Return True
        Catch ex As Exception
            Return Errore(ex)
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
        If Not Salva(6, "Il documento non ha righe: non è stato salvato.", 7, "Il documento |{1}| N° |{4}/{3}| del |{2}| esiste già: non è stato salvato.") Then Return False
        dsShared.AcceptChanges()
        Return True
    End Function

    ''' <summary>Checks every line with RecordSalva.</summary>
    Protected Overrides Function RigheValide() As Boolean
        For i As Integer = 0 To dttEC.Rows.Count - 1
            If dttEC.Rows(i).RowState <> DataRowState.Deleted AndAlso Not RecordSalva(i, False, Nothing) Then Return False
        Next
        Return True
    End Function

    ''' <summary>Rewrites the serials (MOVMATR) with the document's key.</summary>
    Protected Overrides Sub Scrivi(ByVal aKey() As Object)
        For Each dtrM As DataRow In dsShared.Tables("MOVMATR").Select()
            Chiave(dtrM, "mma_", aKey)
        Next
        ocldBase.Execute("DELETE FROM MOVMATR" & Dove("mma_"), aKey)
        ocldBase.InsertRighe("MOVMATR", dsShared.Tables("MOVMATR"))
    End Sub

    ''' <summary>Clears the flags, this engine's too, and the open document.</summary>
    Public Overrides Sub ResetVar()
        MyBase.ResetVar()
        bDisabilitaCheckAnnoData = False
        bInImportRigheOrd = False
    End Sub
End Class

Public Class CLEVEBOLL
    Inherits CLEMGDOCU
End Class
