' Stand-in for the ERP host: the quote engine.
Public Class CLECRGSOF
    Inherits CLE__DOCU

    ''' <summary>An engine on TESTOFF/MOVOFF, keyed by type, year, series, number and revision.</summary>
    Public Sub New()
        MyBase.New("TESTOFF", "td_", "MOVOFF", "mo_", "tipork", "anno", "serie", "numord", "vers")
    End Sub

    ''' <summary>Opens a quote revision of type strTipork: a new one is empty, an existing one is read from TESTOFF/MOVOFF (False when missing).</summary>
    Public Overridable Function ApriOfferta(ByVal strDitta As String, ByVal bNuovo As Boolean, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumoff As Integer, ByVal nRevisione As Integer, ByRef ds As DataSet) As Boolean
        Return Apri(bNuovo, ds, strDitta, strTipork, nAnno, strSerie, lNumoff, nRevisione)
    End Function

    ''' <summary>Starts a new quote revision: one header row with the key and the table's defaults, no lines.</summary>
    Public Overridable Function NuovoOfferta(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumoff As Integer, ByVal lVers As Integer) As Boolean
        ApriOfferta(strDitta, True, strTipork, nAnno, strSerie, lNumoff, lVers, Nothing)
        Testa(strDitta, strTipork, nAnno, strSerie, lNumoff, lVers)("et_datdoc") = Today
        Return True
    End Function

    ''' <summary>Saves the quote in one transaction: numbers it from its series when et_numord is 0, takes the next revision when et_vers is 0, numbers new lines and rewrites TESTOFF/MOVOFF.</summary>
    Public Overridable Function SalvaOfferta(ByVal strPar1 As String) As Boolean
        Return Salva(1, "Offerta senza righe: non salvata", 2, "L'offerta |{4}| revisione |{5}| del |{2}| esiste già")
    End Function

    ''' <summary>Takes the next revision of the quote when et_vers is 0.</summary>
    Protected Overrides Sub Numera(ByVal aKey() As Object)
        If NTSCInt(aKey(5)) = 0 Then
            dttET.Rows(0)("et_vers") = NTSCInt(ocldBase.OpenRecordset("SELECT MAX(td_vers) FROM TESTOFF WHERE codditt = @p0 AND td_tipork = @p1 AND td_anno = @p2 AND td_serie = @p3 AND td_numord = @p4", aKey(0), aKey(1), aKey(2), aKey(3), aKey(4)).Rows(0)(0)) + 1
        End If
    End Sub
End Class
