' Stand-in for the ERP host: the common part of its plain document engines (header dttET, lines dttEC).
Imports System.Collections.Generic
Public Class CLE__DOCU
    Inherits CLE__BASE

    Public dttET As DataTable
    Public dttEC As DataTable
    Public bInNuovoDocSilent As Boolean = False
    Public bProgrCambiato As Boolean = False
    Protected bDocNuovo As Boolean = False
    Protected strTabT, strPreT, strTabC, strPreC As String
    ''' <summary>The key columns after codditt, without their database prefix (tipork, anno, serie, the number …).</summary>
    Protected aChiave() As String

    ''' <summary>An engine on header table strTabella (columns strPrefisso) and lines table strTabRighe (strPreRighe), keyed by codditt and aColonne.</summary>
    Protected Sub New(ByVal strTabella As String, ByVal strPrefisso As String, ByVal strTabRighe As String, ByVal strPreRighe As String, ByVal ParamArray aColonne() As String)
        strTabT = strTabella : strPreT = strPrefisso : strTabC = strTabRighe : strPreC = strPreRighe : aChiave = aColonne
    End Sub

    ''' <summary>Nothing to load here.</summary>
    Public Overridable Function InitExt() As Boolean
        Return True
    End Function

    ''' <summary>Clears the flags and the open document.</summary>
    Public Overridable Sub ResetVar()
        bInNuovoDocSilent = False
        bProgrCambiato = False
        If dttET IsNot Nothing Then dttET.Clear()
        If dttEC IsNot Nothing Then dttEC.Clear()
    End Sub

    ''' <summary>Opens the document with key aValori (company first): a new one is empty, an existing one is read from its tables (False when missing).</summary>
    Protected Function Apri(ByVal bNuovo As Boolean, ByRef ds As DataSet, ByVal ParamArray aValori() As Object) As Boolean
        bDocNuovo = bNuovo
        If bNuovo Then aValori = Nothing
        dttET = Tabella(strTabT, strPreT, aValori, "")
        dttEC = Tabella(strTabC, strPreC, aValori, strPreC & "riga")
        ds = New DataSet
        ds.Tables.Add(dttET)
        ds.Tables.Add(dttEC)
        dsShared = ds
        Return bNuovo OrElse dttET.Rows.Count > 0
    End Function

    ''' <summary>Rows of strTabella for the key aValori (none when Nothing) with the table's defaults, the columns renamed by Nome.</summary>
    Protected Function Tabella(ByVal strTabella As String, ByVal strPrefisso As String, ByVal aValori() As Object, ByVal strOrdine As String) As DataTable
        Dim dtt As DataTable = ocldBase.OpenRecordset("SELECT * FROM " & strTabella & If(aValori Is Nothing, " WHERE 1 = 0", Dove(strPrefisso)) &
                                                      If(strOrdine = "", "", " ORDER BY " & strOrdine), If(aValori, New Object() {}))
        Dim ds As New DataSet
        dtt.TableName = strTabella
        ds.Tables.Add(dtt)
        ocldBase.SetTableDefaultValueFromDB(strTabella, ds)
        ds.Tables.Remove(dtt)
        For Each dtc As DataColumn In dtt.Columns
            dtc.ColumnName = Nome(dtc.ColumnName, True)
        Next
        Return dtt
    End Function

    ''' <summary>A column renamed from the database to the engine (bDalDb: header prefix to et_, lines prefix to ec_) or back.</summary>
    Protected Overridable Function Nome(ByVal strCol As String, ByVal bDalDb As Boolean) As String
        Dim aPre() As String = If(bDalDb, {strPreT, "et_", strPreC, "ec_"}, {"et_", strPreT, "ec_", strPreC})
        For i As Integer = 0 To 2 Step 2
            If strCol.StartsWith(aPre(i)) Then Return aPre(i + 1) & strCol.Substring(aPre(i).Length)
        Next
        Return strCol
    End Function

    ''' <summary>A copy of dttET or dttEC with the columns named as in the database.</summary>
    Protected Function NomiDb(ByVal dtt As DataTable) As DataTable
        Dim dttDb As DataTable = dtt.Copy
        For Each dtc As DataColumn In dttDb.Columns
            dtc.ColumnName = Nome(dtc.ColumnName, False)
        Next
        Return dttDb
    End Function

    ''' <summary>" WHERE" on codditt (@p0) and the key columns prefixed strPrefisso (@p1 …).</summary>
    Protected Function Dove(ByVal strPrefisso As String) As String
        Dim strWhere As String = " WHERE codditt = @p0"
        For i As Integer = 0 To aChiave.Length - 1
            strWhere &= " AND " & strPrefisso & aChiave(i) & " = @p" & (i + 1)
        Next
        Return strWhere
    End Function

    ''' <summary>The document's key as its header holds it: codditt, then the key columns.</summary>
    Protected Function Valori() As Object()
        Dim aKey As New List(Of Object) From {dttET.Rows(0)("codditt")}
        For Each strCol As String In aChiave
            aKey.Add(dttET.Rows(0)(Nome(strPreT & strCol, True)))
        Next
        Return aKey.ToArray
    End Function

    ''' <summary>Writes the key aValori on row dtr, whose key columns are prefixed strPrefisso in the database.</summary>
    Protected Sub Chiave(ByVal dtr As DataRow, ByVal strPrefisso As String, ByVal aValori() As Object)
        dtr("codditt") = aValori(0)
        For i As Integer = 0 To aChiave.Length - 1
            dtr(Nome(strPrefisso & aChiave(i), True)) = aValori(i + 1)
        Next
    End Sub

    ''' <summary>Adds the header row of a new document with key aValori and the table's defaults, and returns it.</summary>
    Protected Function Testa(ByVal ParamArray aValori() As Object) As DataRow
        Dim dtr As DataRow = dttET.NewRow
        Chiave(dtr, strPreT, aValori)
        dttET.Rows.Add(dtr)
        Return dtr
    End Function

    ''' <summary>The highest ec_riga of the lines (0 without lines).</summary>
    Protected Function UltimaRiga() As Integer
        Dim nRiga As Integer = 0
        For Each dtr As DataRow In dttEC.Select()
            nRiga = Math.Max(nRiga, NTSCInt(dtr("ec_riga")))
        Next
        Return nRiga
    End Function

    ''' <summary>Adds and returns a line for article strCodart after the last one, with the header's key and job and the article's texts and units (in dtrA); Nothing after message strMsg ({0} the article) when it is unknown.</summary>
    Protected Function NuovaRiga(ByVal strCodart As String, ByVal nFase As Integer, ByVal dQuant As Decimal, ByVal nCausale As Integer, ByVal nMsg As Integer, ByVal strMsg As String, ByRef dtrA As DataRow) As DataRow
        Dim dtrT As DataRow = dttET.Rows(0)
        Dim dttArt As DataTable = Nothing
        If Not ocldBase.ValCodiceDb(strCodart, NTSCStr(dtrT("codditt")), "ARTICO", "S", , dttArt) Then
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, nMsg, String.Format(strMsg, strCodart))))
            Return Nothing
        End If
        dtrA = dttArt.Rows(0)
        Dim dtrN As DataRow = dttEC.NewRow
        Chiave(dtrN, strPreC, Valori())
        dtrN("ec_riga") = UltimaRiga() + 1
        dtrN("ec_codart") = strCodart
        For Each strCol As String In {"descr", "desint", "unmis", "perqta"}
            dtrN("ec_" & strCol) = dtrA("ar_" & strCol)
        Next
        dtrN("ec_fase") = nFase
        dtrN("ec_quant") = dQuant
        dtrN("ec_causale") = nCausale
        dtrN("ec_commeca") = dtrT("et_commeca")
        dtrN("ec_codcena") = dtrT("et_codcena")
        dtrN("ec_ultagg") = Now
        dttEC.Rows.Add(dtrN)
        Return dtrN
    End Function

    ''' <summary>Saves in one transaction: numbers the document from its series when it has none, refuses an existing key (strEsiste, {n} the key), records the number unless typed by hand (bProgrCambiato), numbers new lines and rewrites header and lines; strVuoto without lines.</summary>
    Protected Function Salva(ByVal nVuoto As Integer, ByVal strVuoto As String, ByVal nEsiste As Integer, ByVal strEsiste As String) As Boolean
        Dim bTrans As Boolean = False
        Try
            Dim aKey() As Object = Valori()
            Dim aRighe() As DataRow = dttEC.Select()
            If aRighe.Length = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, nVuoto, strVuoto)))
                Return False
            End If
            If Not RigheValide() Then Return False
            ocldBase.BeginTrans()
            bTrans = True
            If NTSCInt(aKey(4)) = 0 Then dttET.Rows(0)(Nome(strPreT & aChiave(3), True)) = ocldBase.LegNuma(aKey(0), aKey(1), aKey(3), aKey(2), True)
            Numera(Valori())
            aKey = Valori()
            If bDocNuovo AndAlso ocldBase.OpenRecordset("SELECT codditt FROM " & strTabT & Dove(strPreT), aKey).Rows.Count > 0 Then
                ocldBase.RollbackTrans()
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, nEsiste, String.Format(strEsiste, aKey))))
                Return False
            End If
            If Not bProgrCambiato Then ocldBase.AggNuma(aKey(0), aKey(1), aKey(3), aKey(2), aKey(4), True, False)
            Dim nRiga As Integer = UltimaRiga()
            For Each dtr As DataRow In aRighe
                Chiave(dtr, strPreC, aKey)
                If NTSCInt(dtr("ec_riga")) = 0 Then
                    nRiga += 1
                    dtr("ec_riga") = nRiga
                End If
            Next
            ocldBase.Execute("DELETE FROM " & strTabC & Dove(strPreC), aKey)
            ocldBase.Execute("DELETE FROM " & strTabT & Dove(strPreT), aKey)
            ocldBase.InsertRighe(strTabT, NomiDb(dttET))
            ocldBase.InsertRighe(strTabC, NomiDb(dttEC))
            Scrivi(aKey)
            ocldBase.CommitTrans()
            bTrans = False
            bDocNuovo = False
            Return True
        Catch ex As Exception
            If bTrans Then ocldBase.RollbackTrans()
            Return Errore(ex)
        End Try
    End Function

    ''' <summary>Checks the lines before saving: all pass here.</summary>
    Protected Overridable Function RigheValide() As Boolean
        Return True
    End Function

    ''' <summary>Completes the key aKey of a document being saved, once it is numbered: nothing here.</summary>
    Protected Overridable Sub Numera(ByVal aKey() As Object)
    End Sub

    ''' <summary>Writes, inside the save's transaction, what the document has besides header and lines: nothing here.</summary>
    Protected Overridable Sub Scrivi(ByVal aKey() As Object)
    End Sub

    ''' <summary>Sends error ex to the host as an event, or throws it when the host wants errors thrown; False.</summary>
    Protected Function Errore(ByVal ex As Exception) As Boolean
        If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        Return False
    End Function
End Class
