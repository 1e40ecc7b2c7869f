' Stand-in for the ERP host: the quote engine.
Imports System.Collections.Generic

Public Class CLECRGSOF
    Inherits CLE__BASE

    Public dttET As DataTable
    Public dttEC As DataTable
    Protected strTipoOff As String = ""
    Protected bDocNuovo As Boolean = False

    Public Overridable Function InitExt() As Boolean
        Return True
    End Function

    ''' <summary>Opens a quote revision of type strTipork: a new one is empty, an existing one is read from TESTOFF/MOVOFF (False when missing).</summary>
    Public Overridable Function ApriOfferta(ByVal strDitta As String, ByVal bNuovo As Boolean, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumoff As Integer, ByVal nRevisione As Integer, ByRef ds As DataSet) As Boolean
        strTipoOff = strTipork
        bDocNuovo = bNuovo
        Dim strWhere As String = " WHERE codditt = @p0 AND td_tipork = @p1 AND td_anno = @p2 AND td_serie = @p3 AND td_numord = @p4 AND td_vers = @p5"
        Dim aKey() As Object = {strDitta, strTipork, nAnno, strSerie, lNumoff, nRevisione}
        If bNuovo Then
            strWhere = " WHERE 1 = 0"
            aKey = New Object() {}
        End If
        dttET = Tabella("TESTOFF", "SELECT * FROM TESTOFF" & strWhere, aKey)
        dttEC = Tabella("MOVOFF", "SELECT * FROM MOVOFF" & strWhere.Replace("td_", "mo_") & " ORDER BY mo_riga", aKey)
        ds = New DataSet
        ds.Tables.Add(dttET)
        ds.Tables.Add(dttEC)
        dsShared = ds
        Return bNuovo OrElse dttET.Rows.Count > 0
    End Function

    ''' <summary>Starts a new quote revision: one header row with the key and the table's defaults, no lines.</summary>
    Public Overridable Function NuovoOfferta(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumoff As Integer, ByVal lVers As Integer) As Boolean
        Dim ds As DataSet = Nothing
        ApriOfferta(strDitta, True, strTipork, nAnno, strSerie, lNumoff, lVers, ds)
        Dim dtr As DataRow = dttET.NewRow
        dtr("codditt") = strDitta
        dtr("et_tipork") = strTipork
        dtr("et_anno") = nAnno
        dtr("et_serie") = strSerie
        dtr("et_numord") = lNumoff
        dtr("et_vers") = lVers
        dtr("et_datdoc") = Today
        dttET.Rows.Add(dtr)
        Return True
    End Function

    ''' <summary>Saves the quote in one transaction: numbers it from its series when et_numord is 0, takes the next revision when et_vers is 0, numbers new lines and rewrites TESTOFF/MOVOFF.</summary>
    Public Overridable Function SalvaOfferta(ByVal strPar1 As String) As Boolean
        Dim bTrans As Boolean = False
        Try
            Dim dtrT As DataRow = dttET.Rows(0)
            Dim aRighe As New List(Of DataRow)
            For Each dtr As DataRow In dttEC.Rows
                If dtr.RowState <> DataRowState.Deleted Then aRighe.Add(dtr)
            Next
            If aRighe.Count = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 1, "Offerta senza righe: non salvata")))
                Return False
            End If
            Dim strDitta As String = NTSCStr(dtrT("codditt"))
            Dim strTipork As String = NTSCStr(dtrT("et_tipork"))
            Dim nAnno As Integer = NTSCInt(dtrT("et_anno"))
            Dim strSerie As String = NTSCStr(dtrT("et_serie"))
            ocldBase.BeginTrans()
            bTrans = True
            If NTSCInt(dtrT("et_numord")) = 0 Then dtrT("et_numord") = ocldBase.LegNuma(strDitta, strTipork, strSerie, nAnno, True)
            Dim lNumoff As Integer = NTSCInt(dtrT("et_numord"))
            If NTSCInt(dtrT("et_vers")) = 0 Then
                dtrT("et_vers") = NTSCInt(ocldBase.OpenRecordset("SELECT MAX(td_vers) FROM TESTOFF WHERE codditt = @p0 AND td_tipork = @p1 AND td_anno = @p2 AND td_serie = @p3 AND td_numord = @p4", strDitta, strTipork, nAnno, strSerie, lNumoff).Rows(0)(0)) + 1
            End If
            Dim aKey() As Object = {strDitta, strTipork, nAnno, strSerie, lNumoff, NTSCInt(dtrT("et_vers"))}
            If bDocNuovo AndAlso ocldBase.OpenRecordset("SELECT td_numord FROM TESTOFF WHERE codditt = @p0 AND td_tipork = @p1 AND td_anno = @p2 AND td_serie = @p3 AND td_numord = @p4 AND td_vers = @p5", aKey).Rows.Count > 0 Then
                ocldBase.RollbackTrans()
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 2, "L'offerta |" & lNumoff & "| revisione |" & NTSCInt(dtrT("et_vers")) & "| del |" & nAnno & "| esiste già")))
                Return False
            End If
            ocldBase.AggNuma(strDitta, strTipork, strSerie, nAnno, lNumoff, True, False)
            Dim nRiga As Integer = 0
            For Each dtr As DataRow In aRighe
                nRiga = Math.Max(nRiga, NTSCInt(dtr("ec_riga")))
            Next
            For Each dtr As DataRow In aRighe
                dtr("codditt") = strDitta
                dtr("ec_tipork") = strTipork
                dtr("ec_anno") = nAnno
                dtr("ec_serie") = strSerie
                dtr("ec_numord") = lNumoff
                dtr("ec_vers") = dtrT("et_vers")
                If NTSCInt(dtr("ec_riga")) = 0 Then
                    nRiga += 1
                    dtr("ec_riga") = nRiga
                End If
            Next
            ocldBase.Execute("DELETE FROM MOVOFF WHERE codditt = @p0 AND mo_tipork = @p1 AND mo_anno = @p2 AND mo_serie = @p3 AND mo_numord = @p4 AND mo_vers = @p5", aKey)
            ocldBase.Execute("DELETE FROM TESTOFF WHERE codditt = @p0 AND td_tipork = @p1 AND td_anno = @p2 AND td_serie = @p3 AND td_numord = @p4 AND td_vers = @p5", aKey)
            ocldBase.InsertRighe("TESTOFF", NomiDb(dttET))
            ocldBase.InsertRighe("MOVOFF", NomiDb(dttEC))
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
        If dttET IsNot Nothing Then dttET.Clear()
        If dttEC IsNot Nothing Then dttEC.Clear()
    End Sub

    ''' <summary>Rows of a SELECT on strTabella with the table's defaults, td_/mo_ columns renamed et_/ec_.</summary>
    Protected Function Tabella(ByVal strTabella As String, ByVal strSQL As String, ByVal ParamArray aParam() As Object) As DataTable
        Dim dtt As DataTable = ocldBase.OpenRecordset(strSQL, aParam)
        Dim ds As New DataSet
        dtt.TableName = strTabella
        ds.Tables.Add(dtt)
        ocldBase.SetTableDefaultValueFromDB(strTabella, ds)
        ds.Tables.Remove(dtt)
        For Each dtc As DataColumn In dtt.Columns
            If dtc.ColumnName.StartsWith("td_") OrElse dtc.ColumnName.StartsWith("mo_") Then
                dtc.ColumnName = If(dtc.ColumnName.StartsWith("td_"), "et_", "ec_") & dtc.ColumnName.Substring(3)
            End If
        Next
        Return dtt
    End Function

    ''' <summary>A copy of dttET or dttEC with the columns named as in TESTOFF/MOVOFF.</summary>
    Protected Function NomiDb(ByVal dtt As DataTable) As DataTable
        Dim dttDb As DataTable = dtt.Copy
        For Each dtc As DataColumn In dttDb.Columns
            If dtc.ColumnName.StartsWith("et_") OrElse dtc.ColumnName.StartsWith("ec_") Then
                dtc.ColumnName = If(dtc.ColumnName.StartsWith("et_"), "td_", "mo_") & dtc.ColumnName.Substring(3)
            End If
        Next
        Return dttDb
    End Function
End Class
