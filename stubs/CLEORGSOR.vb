' Stand-in for the ERP host: the order engine.
Imports System.Collections.Generic
Public Class CLEORGSOR
    Inherits CLE__BASE

    Public dttET As DataTable
    Public dttEC As DataTable
    Public bInNuovoDocSilent As Boolean = False
    Public bProgrCambiato As Boolean = False
    Protected strTipoOrd As String = ""
    Protected bDocNuovo As Boolean = False

    Public Overridable Function InitExt() As Boolean
        Return True
    End Function

    ''' <summary>Opens an order of type strTipork: a new one is empty, an existing one is read from TESTORD/MOVORD (False when missing).</summary>
    Public Overridable Function ApriOrdine(ByVal strDitta As String, ByVal bNuovo As Boolean, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByRef ds As DataSet) As Boolean
        strTipoOrd = strTipork
        bDocNuovo = bNuovo
        Dim strWhere As String = " WHERE codditt = @p0 AND td_tipork = @p1 AND td_anno = @p2 AND td_serie = @p3 AND td_numord = @p4"
        Dim aKey() As Object = {strDitta, strTipork, nAnno, strSerie, lNumord}
        If bNuovo Then
            strWhere = " WHERE 1 = 0"
            aKey = New Object() {}
        End If
        dttET = Tabella("TESTORD", "SELECT * FROM TESTORD" & strWhere, aKey)
        dttEC = Tabella("MOVORD", "SELECT * FROM MOVORD" & strWhere.Replace("td_", "mo_") & " ORDER BY mo_riga", aKey)
        ds = New DataSet
        ds.Tables.Add(dttET)
        ds.Tables.Add(dttEC)
        dsShared = ds
        Return bNuovo OrElse dttET.Rows.Count > 0
    End Function

    ''' <summary>Starts a new order: one header row with the key and the table's defaults, no lines.</summary>
    Public Overridable Function NuovoOrdine(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer) As Boolean
        Dim ds As DataSet = Nothing
        ApriOrdine(strDitta, True, strTipork, nAnno, strSerie, lNumord, ds)
        Dim dtr As DataRow = dttET.NewRow
        dtr("codditt") = strDitta
        dtr("et_tipork") = strTipork
        dtr("et_anno") = nAnno
        dtr("et_serie") = strSerie
        dtr("et_numdoc") = lNumord
        dtr("et_datdoc") = Today
        dttET.Rows.Add(dtr)
        Return True
    End Function

    ''' <summary>Appends a line for article strCodart at the end of dttEC, with the next ec_riga and the article's and header's defaults.</summary>
    Public Overridable Function AggiungiRigaCorpo(ByVal bPar1 As Boolean, ByVal strCodart As String, ByVal nFase As Integer, ByVal dQuant As Decimal, ByVal nCausale As Integer, ByVal nMagaz As Integer) As Boolean
        Dim dtrT As DataRow = dttET.Rows(0)
        Dim dttArt As DataTable = Nothing
        If Not ocldBase.ValCodiceDb(strCodart, NTSCStr(dtrT("codditt")), "ARTICO", "S", , dttArt) Then
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 1, "Articolo |" & strCodart & "| inesistente")))
            Return False
        End If
        Dim dtrA As DataRow = dttArt.Rows(0)
        Dim nRiga As Integer = 0
        For Each dtr As DataRow In dttEC.Rows
            If dtr.RowState <> DataRowState.Deleted Then nRiga = Math.Max(nRiga, NTSCInt(dtr("ec_riga")))
        Next
        Dim dtrN As DataRow = dttEC.NewRow
        dtrN("codditt") = dtrT("codditt")
        dtrN("ec_tipork") = dtrT("et_tipork")
        dtrN("ec_anno") = dtrT("et_anno")
        dtrN("ec_serie") = dtrT("et_serie")
        dtrN("ec_numord") = dtrT("et_numdoc")
        dtrN("ec_riga") = nRiga + 1
        dtrN("ec_codart") = strCodart
        dtrN("ec_descr") = dtrA("ar_descr")
        dtrN("ec_desint") = dtrA("ar_desint")
        dtrN("ec_unmis") = dtrA("ar_unmis")
        dtrN("ec_perqta") = dtrA("ar_perqta")
        dtrN("ec_flkit") = dtrA("ar_tipokit")
        dtrN("ec_codiva") = If(NTSCInt(dtrT("et_codese")) <> 0, NTSCInt(dtrT("et_codese")), NTSCInt(dtrA("ar_codiva")))
        dtrN("ec_controp") = If(NTSCInt(dtrA("ar_controp")) <> 0, NTSCInt(dtrA("ar_controp")), NTSCInt(dtrT("et_controp")))
        dtrN("ec_fase") = nFase
        dtrN("ec_quant") = dQuant
        dtrN("ec_causale") = nCausale
        dtrN("ec_magaz") = If(nMagaz <> 0, nMagaz, NTSCInt(dtrT("et_magaz")))
        dtrN("ec_datcons") = dtrT("et_datcons")
        dtrN("ec_commeca") = dtrT("et_commeca")
        dtrN("ec_codcena") = dtrT("et_codcena")
        dtrN("ec_codcfam") = dtrT("et_codcfam")
        dtrN("ec_ultagg") = Now
        dttEC.Rows.Add(dtrN)
        Return True
    End Function

    ''' <summary>Saves the order in one transaction: numbers it from its series when et_numdoc is 0, records the number unless typed by hand (bProgrCambiato), numbers new lines and rewrites TESTORD/MOVORD.</summary>
    Public Overridable Function SalvaOrdine(ByVal strPar1 As String) As Boolean
        Dim bTrans As Boolean = False
        Try
            Dim dtrT As DataRow = dttET.Rows(0)
            Dim aRighe As New List(Of DataRow)
            For Each dtr As DataRow In dttEC.Rows
                If dtr.RowState <> DataRowState.Deleted Then aRighe.Add(dtr)
            Next
            If aRighe.Count = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 2, "Ordine senza righe: non salvato")))
                Return False
            End If
            Dim strDitta As String = NTSCStr(dtrT("codditt"))
            Dim strTipork As String = NTSCStr(dtrT("et_tipork"))
            Dim nAnno As Integer = NTSCInt(dtrT("et_anno"))
            Dim strSerie As String = NTSCStr(dtrT("et_serie"))
            ocldBase.BeginTrans()
            bTrans = True
            If NTSCInt(dtrT("et_numdoc")) = 0 Then dtrT("et_numdoc") = ocldBase.LegNuma(strDitta, strTipork, strSerie, nAnno, True)
            Dim lNumord As Integer = NTSCInt(dtrT("et_numdoc"))
            Dim aKey() As Object = {strDitta, strTipork, nAnno, strSerie, lNumord}
            If bDocNuovo AndAlso ocldBase.OpenRecordset("SELECT td_numord FROM TESTORD WHERE codditt = @p0 AND td_tipork = @p1 AND td_anno = @p2 AND td_serie = @p3 AND td_numord = @p4", aKey).Rows.Count > 0 Then
                ocldBase.RollbackTrans()
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 3, "L'ordine |" & lNumord & "| del |" & nAnno & "| esiste già")))
                Return False
            End If
            If Not bProgrCambiato Then ocldBase.AggNuma(strDitta, strTipork, strSerie, nAnno, lNumord, True, False)
            Dim nRiga As Integer = 0
            For Each dtr As DataRow In aRighe
                nRiga = Math.Max(nRiga, NTSCInt(dtr("ec_riga")))
            Next
            For Each dtr As DataRow In aRighe
                dtr("codditt") = strDitta
                dtr("ec_tipork") = strTipork
                dtr("ec_anno") = nAnno
                dtr("ec_serie") = strSerie
                dtr("ec_numord") = lNumord
                If NTSCInt(dtr("ec_riga")) = 0 Then
                    nRiga += 1
                    dtr("ec_riga") = nRiga
                End If
            Next
            ocldBase.Execute("DELETE FROM MOVORD WHERE codditt = @p0 AND mo_tipork = @p1 AND mo_anno = @p2 AND mo_serie = @p3 AND mo_numord = @p4", aKey)
            ocldBase.Execute("DELETE FROM TESTORD WHERE codditt = @p0 AND td_tipork = @p1 AND td_anno = @p2 AND td_serie = @p3 AND td_numord = @p4", aKey)
            ocldBase.InsertRighe("TESTORD", NomiDb(dttET))
            ocldBase.InsertRighe("MOVORD", NomiDb(dttEC))
            ocldBase.CommitTrans()
            bTrans = False
            bDocNuovo = False
            Return True
        Catch ex As Exception
            If bTrans Then ocldBase.RollbackTrans()
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    Public Overridable Sub ResetVar()
        bInNuovoDocSilent = False
        bProgrCambiato = False
        If dttET IsNot Nothing Then dttET.Clear()
        If dttEC IsNot Nothing Then dttEC.Clear()
    End Sub

    ''' <summary>Rows of a SELECT on strTabella with the table's defaults, td_/mo_ columns renamed et_/ec_ (td_numord is et_numdoc).</summary>
    Protected Function Tabella(ByVal strTabella As String, ByVal strSQL As String, ByVal ParamArray aParam() As Object) As DataTable
        Dim dtt As DataTable = ocldBase.OpenRecordset(strSQL, aParam)
        Dim ds As New DataSet
        dtt.TableName = strTabella
        ds.Tables.Add(dtt)
        ocldBase.SetTableDefaultValueFromDB(strTabella, ds)
        ds.Tables.Remove(dtt)
        For Each dtc As DataColumn In dtt.Columns
            If dtc.ColumnName = "td_numord" Then
                dtc.ColumnName = "et_numdoc"
            ElseIf dtc.ColumnName.StartsWith("td_") Then
                dtc.ColumnName = "et_" & dtc.ColumnName.Substring(3)
            ElseIf dtc.ColumnName.StartsWith("mo_") Then
                dtc.ColumnName = "ec_" & dtc.ColumnName.Substring(3)
            End If
        Next
        Return dtt
    End Function

    ''' <summary>A copy of dttET or dttEC with the columns named as in TESTORD/MOVORD.</summary>
    Protected Function NomiDb(ByVal dtt As DataTable) As DataTable
        Dim dttDb As DataTable = dtt.Copy
        For Each dtc As DataColumn In dttDb.Columns
            If dtc.ColumnName = "et_numdoc" Then
                dtc.ColumnName = "td_numord"
            ElseIf dtc.ColumnName.StartsWith("et_") Then
                dtc.ColumnName = "td_" & dtc.ColumnName.Substring(3)
            ElseIf dtc.ColumnName.StartsWith("ec_") Then
                dtc.ColumnName = "mo_" & dtc.ColumnName.Substring(3)
            End If
        Next
        Return dttDb
    End Function
End Class
