' Stand-in for the ERP host: the order engine.
Public Class CLEORGSOR
    Inherits CLE__DOCU

    ''' <summary>An engine on TESTORD/MOVORD, keyed by type, year, series and number.</summary>
    Public Sub New()
        MyBase.New("TESTORD", "td_", "MOVORD", "mo_", "tipork", "anno", "serie", "numord")
    End Sub

    ''' <summary>Opens an order of type strTipork: a new one is empty, an existing one is read from TESTORD/MOVORD (False when missing).</summary>
    Public Overridable Function ApriOrdine(ByVal strDitta As String, ByVal bNuovo As Boolean, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByRef ds As DataSet) As Boolean
        Return Apri(bNuovo, ds, strDitta, strTipork, nAnno, strSerie, lNumord)
    End Function

    ''' <summary>Starts a new order: one header row with the key and the table's defaults, no lines.</summary>
    Public Overridable Function NuovoOrdine(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer) As Boolean
        ApriOrdine(strDitta, True, strTipork, nAnno, strSerie, lNumord, Nothing)
        Testa(strDitta, strTipork, nAnno, strSerie, lNumord)("et_datdoc") = Today
        Return True
    End Function

    ''' <summary>Appends a line for article strCodart at the end of dttEC, with the next ec_riga and the article's and header's defaults.</summary>
    Public Overridable Function AggiungiRigaCorpo(ByVal bPar1 As Boolean, ByVal strCodart As String, ByVal nFase As Integer, ByVal dQuant As Decimal, ByVal nCausale As Integer, ByVal nMagaz As Integer) As Boolean
        Dim dtrT As DataRow = dttET.Rows(0)
        Dim dtrA As DataRow = Nothing
        Dim dtrN As DataRow = NuovaRiga(strCodart, nFase, dQuant, nCausale, 1, "Articolo |{0}| inesistente", dtrA)
        If dtrN Is Nothing Then Return False
        dtrN("ec_flkit") = dtrA("ar_tipokit")
        dtrN("ec_codiva") = If(NTSCInt(dtrT("et_codese")) <> 0, NTSCInt(dtrT("et_codese")), NTSCInt(dtrA("ar_codiva")))
        dtrN("ec_controp") = If(NTSCInt(dtrA("ar_controp")) <> 0, NTSCInt(dtrA("ar_controp")), NTSCInt(dtrT("et_controp")))
        dtrN("ec_magaz") = If(nMagaz <> 0, nMagaz, NTSCInt(dtrT("et_magaz")))
        dtrN("ec_datcons") = dtrT("et_datcons")
        dtrN("ec_codcfam") = dtrT("et_codcfam")
        Return True
    End Function

    ''' <summary>Saves the order in one transaction: numbers it from its series when et_numdoc is 0, records the number unless typed by hand (bProgrCambiato), numbers new lines and rewrites TESTORD/MOVORD.</summary>
    Public Overridable Function SalvaOrdine(ByVal strPar1 As String) As Boolean
        Return Salva(2, "Ordine senza righe: non salvato", 3, "L'ordine |{4}| del |{2}| esiste già")
    End Function

    ''' <summary>As in CLE__DOCU, but td_numord is et_numdoc.</summary>
    Protected Overrides Function Nome(ByVal strCol As String, ByVal bDalDb As Boolean) As String
        If strCol = If(bDalDb, "td_numord", "et_numdoc") Then Return If(bDalDb, "et_numdoc", "td_numord")
        Return MyBase.Nome(strCol, bDalDb)
    End Function
End Class
