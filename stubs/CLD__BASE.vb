' Stand-in for the ERP host: the framework's data-layer base, on the SQLite file named by oApp (Mono.Data.Sqlite).
Imports System.Collections.Generic
Imports Mono.Data.Sqlite

Public Class CLD__BASE
    Public oApp As CLE__APP

    ' shared by the entities of every thread (tests run in parallel), one database file each
    Private Shared oConnessioni As New System.Collections.Concurrent.ConcurrentDictionary(Of String, SqliteConnection)
    Private Shared oTransazioni As New System.Collections.Concurrent.ConcurrentDictionary(Of String, SqliteTransaction)

    ''' <summary>Key and description columns of the tables that ValCodiceDb knows; TABxxx tables use tb_codxxx and tb_desxxx.</summary>
    Private Shared oChiavi As New Dictionary(Of String, String()) From {
        {"LEADS", {"le_codlead", "le_descr1"}}, {"ORGANIG", {"og_progr", "og_descont"}},
        {"ARTICO", {"ar_codart", "ar_descr"}}, {"COMMESS", {"co_comme", "co_descr1"}},
        {"ANAGRA", {"an_conto", "an_descr1"}}, {"ANAGCA", {"ac_conto", "ac_descr1"}},
        {"NNCHIAM", {"op_codchia", "op_oggetto"}}, {"NNCHIMAT", {"cm_matric", "cm_codart"}}}

    Public Overridable Function Init(ByRef App As CLE__APP) As Boolean
        oApp = App
        Return True
    End Function

    Private Function Connessione() As SqliteConnection
        Dim oConn As SqliteConnection = Nothing
        If Not oConnessioni.TryGetValue(oApp.DbFile, oConn) Then
            oConn = New SqliteConnection("Data Source=" & oApp.DbFile)
            oConn.Open()
            oConnessioni(oApp.DbFile) = oConn
        End If
        Return oConn
    End Function

    Private Function Comando(ByVal strSQL As String, ByVal aParam() As Object) As SqliteCommand
        Dim oCmd As SqliteCommand = Connessione().CreateCommand()
        oCmd.CommandText = strSQL
        Dim oTran As SqliteTransaction = Nothing
        If oTransazioni.TryGetValue(oApp.DbFile, oTran) Then oCmd.Transaction = oTran
        For i As Integer = 0 To aParam.Length - 1
            oCmd.Parameters.AddWithValue("@p" & i, If(aParam(i), DBNull.Value))
        Next
        Return oCmd
    End Function

    ''' <summary>Runs a SELECT; its values go in as @p0, @p1 … in the order given.</summary>
    Public Function OpenRecordset(ByVal strSQL As String, ByVal ParamArray aParam() As Object) As DataTable
        Dim dtt As New DataTable
        Using oCmd As SqliteCommand = Comando(strSQL, aParam)
            Using oDa As New SqliteDataAdapter(oCmd)
                oDa.Fill(dtt)
            End Using
        End Using
        Return dtt
    End Function

    Public Function Execute(ByVal strSQL As String, ByVal ParamArray aParam() As Object) As Integer
        Using oCmd As SqliteCommand = Comando(strSQL, aParam)
            Return oCmd.ExecuteNonQuery()
        End Using
    End Function

    Public Sub BeginTrans()
        oTransazioni(oApp.DbFile) = Connessione().BeginTransaction()
    End Sub

    Public Sub CommitTrans()
        oTransazioni(oApp.DbFile).Commit()
        oTransazioni.TryRemove(oApp.DbFile, Nothing)
    End Sub

    Public Sub RollbackTrans()
        Dim oTran As SqliteTransaction = Nothing
        If oTransazioni.TryGetValue(oApp.DbFile, oTran) Then
            oTran.Rollback()
            oTransazioni.TryRemove(oApp.DbFile, Nothing)
        End If
    End Sub

    ''' <summary>Writes the rows of dtt into strTabella (only the columns that the table has), inside the open transaction.</summary>
    Public Sub InsertRighe(ByVal strTabella As String, ByVal dtt As DataTable)
        Dim oCols As New List(Of String)
        For Each dtrCol As DataRow In OpenRecordset("PRAGMA table_info(" & strTabella & ")").Rows
            If dtt.Columns.Contains(dtrCol("name").ToString) Then oCols.Add(dtrCol("name").ToString)
        Next
        Dim strNomi As New List(Of String)
        For i As Integer = 0 To oCols.Count - 1
            strNomi.Add("@p" & i)
        Next
        Dim strSQL As String = "INSERT INTO " & strTabella & " (" & String.Join(", ", oCols) & ") VALUES (" & String.Join(", ", strNomi) & ")"
        For Each dtr As DataRow In dtt.Rows
            If dtr.RowState = DataRowState.Deleted Then Continue For
            Dim aVal As New List(Of Object)
            For Each strCol As String In oCols
                aVal.Add(dtr(strCol))
            Next
            Execute(strSQL, aVal.ToArray)
        Next
    End Sub

    ''' <summary>Finds strCodice in strTabella for the company; dtt always comes back new, empty when the code is unknown.</summary>
    Public Overridable Function ValCodiceDb(ByVal strCodice As String, ByVal strDitta As String, ByVal strTabella As String, ByVal strTipoChiave As String, Optional ByRef strDescr As String = "", Optional ByRef dtt As DataTable = Nothing, Optional ByVal strPar7 As String = "", Optional ByVal strPar8 As String = "", Optional ByVal strPar9 As String = "") As Boolean
        Dim strTab As String = strTabella.ToUpper
        Dim strChiave As String = Nothing
        Dim strDes As String = Nothing
        Dim aCols() As String = Nothing
        If oChiavi.TryGetValue(strTab, aCols) Then
            strChiave = aCols(0) : strDes = aCols(1)
        ElseIf Array.IndexOf({"TABPEVE", "TABPEAC", "TABPECA", "TABPECS", "TABANAZ"}, strTab) >= 0 Then
            ' company settings: one row for each company, whatever the code
        ElseIf strTab.StartsWith("TAB") Then
            strChiave = "tb_cod" & strTab.Substring(3).ToLower
            strDes = "tb_des" & strTab.Substring(3).ToLower
        End If
        Dim oKey As Object = strCodice
        If strTipoChiave = "N" Then oKey = NTSCInt(strCodice)
        If strChiave Is Nothing Then
            dtt = OpenRecordset("SELECT * FROM " & strTab & " WHERE codditt = @p0", strDitta)
        Else
            dtt = OpenRecordset("SELECT * FROM " & strTab & " WHERE codditt = @p0 AND " & strChiave & " = @p1", strDitta, oKey)
        End If
        strDescr = ""
        If dtt.Rows.Count = 0 Then Return False
        If strDes IsNot Nothing Then strDescr = NTSCStr(dtt.Rows(0)(strDes))
        Return True
    End Function

    ''' <summary>A setting by program, section, subsection and key; the default when it is not stored.</summary>
    Public Function GetSettingBus(ByVal strProg As String, ByVal strSezione As String, ByVal strSottoSez As String, ByVal strChiave As String, ByVal strDefault As String, ByVal strPar6 As String, ByVal strPar7 As String) As String
        Dim dtt As DataTable = OpenRecordset("SELECT se_valore FROM SETTINGS WHERE se_prog = @p0 AND se_sezione = @p1 AND se_sottosez = @p2 AND se_chiave = @p3", strProg, strSezione, strSottoSez, strChiave)
        If dtt.Rows.Count = 0 Then Return strDefault
        Return NTSCStr(dtt.Rows(0)(0))
    End Function

    Public Function SaveSettingBus(ByVal strProg As String, ByVal strSezione As String, ByVal strSottoSez As String, ByVal strChiave As String, ByVal strValore As String, ByVal strPar6 As String, ByVal strPar7 As String, ByVal strPar8 As String, ByVal strPar9 As String) As Boolean
        Execute("DELETE FROM SETTINGS WHERE se_prog = @p0 AND se_sezione = @p1 AND se_sottosez = @p2 AND se_chiave = @p3", strProg, strSezione, strSottoSez, strChiave)
        Execute("INSERT INTO SETTINGS (se_prog, se_sezione, se_sottosez, se_chiave, se_valore) VALUES (@p0, @p1, @p2, @p3, @p4)", strProg, strSezione, strSottoSez, strChiave, strValore)
        Return True
    End Function

    ''' <summary>The next number of a series (company, type, series, year).</summary>
    Public Function LegNuma(ByVal strDitta As String, ByVal strTipo As String, ByVal strSerie As String, ByVal nAnno As Integer, ByVal bBlocca As Boolean) As Integer
        Dim dtt As DataTable = OpenRecordset("SELECT nm_num FROM TABNUMA WHERE codditt = @p0 AND nm_tipo = @p1 AND nm_serie = @p2 AND nm_anno = @p3", strDitta, strTipo, strSerie, nAnno)
        If dtt.Rows.Count = 0 Then Return 1
        Return NTSCInt(dtt.Rows(0)(0)) + 1
    End Function

    ''' <summary>Records lNum as used in the series and returns it.</summary>
    Public Function AggNuma(ByVal strDitta As String, ByVal strTipo As String, ByVal strSerie As String, ByVal nAnno As Integer, ByVal lNum As Integer, ByVal bPar6 As Boolean, ByVal bPar7 As Boolean, Optional ByVal strPar8 As String = "", Optional ByVal oPar9 As Object = Nothing) As Integer
        Dim lUltimo As Integer = LegNuma(strDitta, strTipo, strSerie, nAnno, False) - 1
        If lNum <= lUltimo Then Return lNum
        Execute("DELETE FROM TABNUMA WHERE codditt = @p0 AND nm_tipo = @p1 AND nm_serie = @p2 AND nm_anno = @p3", strDitta, strTipo, strSerie, nAnno)
        Execute("INSERT INTO TABNUMA (codditt, nm_tipo, nm_serie, nm_anno, nm_num) VALUES (@p0, @p1, @p2, @p3, @p4)", strDitta, strTipo, strSerie, nAnno, lNum)
        Return lNum
    End Function

    ''' <summary>An empty table with the columns of strTabella.</summary>
    Public Function GetTableStructure(ByVal strTabella As String, ByVal bPar2 As Boolean, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT * FROM " & strTabella & " WHERE 1 = 0")
        dtt.TableName = strTabella
        Return True
    End Function

    ''' <summary>Gives the columns of ds.Tables(strTabella) the defaults of the database: its DEFAULT clause, else 0 or "" (the company for codditt).</summary>
    Public Sub SetTableDefaultValueFromDB(ByVal strTabella As String, ByRef ds As DataSet)
        Dim dtt As DataTable = ds.Tables(strTabella)
        If dtt Is Nothing Then Return
        For Each dtrCol As DataRow In OpenRecordset("PRAGMA table_info(" & strTabella & ")").Rows
            Dim strCol As String = dtrCol("name").ToString
            If Not dtt.Columns.Contains(strCol) Then Continue For
            Dim oCol As DataColumn = dtt.Columns(strCol)
            Dim strDef As String = NTSCStr(dtrCol("dflt_value")).Trim("'"c)
            If strCol = "codditt" AndAlso strDef = "" Then strDef = oApp.Ditta
            If oCol.DataType Is GetType(String) Then
                oCol.DefaultValue = strDef
            ElseIf oCol.DataType Is GetType(Date) Then
                If strDef <> "" Then oCol.DefaultValue = CDate(strDef)
            Else
                oCol.DefaultValue = Convert.ChangeType(Val(strDef), oCol.DataType)
            End If
        Next
    End Sub
End Class
