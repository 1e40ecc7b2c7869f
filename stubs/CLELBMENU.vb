' Stand-in for the ERP host: the common object (oCleComm) that the host hands to every entity: prices, discounts, units, job orders.
Public Class CLELBMENU
    Public oApp As CLE__APP
    Public oDb As CLD__BASE
    ''' <summary>The host's choice: True sends price and discount searches to the entity's old SettaPrezzo/SettaSconti.</summary>
    Public bUsaVecchiaCercaPrezzo As Boolean = False
    Public bUsaVecchiaCercaSconti As Boolean = False

    Public Sub New(ByVal App As CLE__APP)
        oApp = App
        oDb = New CLD__BASE
        oDb.Init(oApp)
    End Sub

    ''' <summary>Fills the outputs that the flags ask for: price (LISTINI), discounts (SCONTI), the commission of agent 1 (PROVVIGIONI, the most specific row).</summary>
    Public Sub CercaCondCommerciali(ByVal oCond As NTSCondCommerciali)
        With oCond.Input
            If oCond.bCalcolaPrezzo Then
                oCond.OutputPrezzo = New NTSCondCommerciali.DatiPrezzo
                oCond.OutputPrezzo.dPrezzo = TrovaPrezzo(.strDitta, .strCodart, .lConto, .lDestdiv, .nListino, .strUnmis, .strTipoval, .dtDatdoc)
            End If
            If oCond.bCalcolaSconti Then
                Dim aSc() As Decimal = TrovaSconti(.strDitta, .strCodart, .lConto, .nClscar, .nClscan, .dtDatdoc)
                oCond.OutputSconti = New NTSCondCommerciali.DatiSconti
                If aSc IsNot Nothing Then
                    oCond.OutputSconti.dSconto1 = aSc(0) : oCond.OutputSconti.dSconto2 = aSc(1) : oCond.OutputSconti.dSconto3 = aSc(2)
                    oCond.OutputSconti.dSconto4 = aSc(3) : oCond.OutputSconti.dSconto5 = aSc(4) : oCond.OutputSconti.dSconto6 = aSc(5)
                End If
            End If
            If oCond.bCalcolaProvvigioni Then
                oCond.OutputProvvAgente1 = New NTSCondCommerciali.DatiProvvigione
                Dim dtt As DataTable = oDb.OpenRecordset("SELECT pv_provv, pv_vprovv FROM PROVVIGIONI WHERE codditt = @p0 AND pv_codage = @p1 AND pv_clpran IN (@p2, 0)" &
                                                         " AND pv_clprar IN (@p3, 0) ORDER BY pv_clpran DESC, pv_clprar DESC", .strDitta, .nCodage1, .nClpran, .nClprar)
                If dtt.Rows.Count > 0 Then
                    oCond.OutputProvvAgente1.dProvv = NTSCDec(dtt.Rows(0)("pv_provv"))
                    oCond.OutputProvvAgente1.dVprovv = NTSCDec(dtt.Rows(0)("pv_vprovv"))
                End If
            End If
        End With
    End Sub

    ''' <summary>The price of an article (LISTINI); True when one is found: dPrezzo, and the same in dPrezzoFase for the phase nPrzFase.</summary>
    Public Function CercaPrezzo(ByVal strDitta As String, ByVal strCodart As String, ByVal lDestdiv As Integer, ByVal lConto As Integer, ByVal nListino As Integer, ByVal strUnmis As String, ByVal nFase As Integer, ByVal strTipoval As String, ByVal bConspromo As Boolean,
                                ByVal nPar10 As Integer, ByVal nPar11 As Integer, ByVal dtDatdoc As Date, ByVal nPar13 As Integer, ByVal dPar14 As Decimal,
                                ByRef dPrezzo As Decimal, ByRef dPrezzoFase As Decimal, ByRef nLanciaCercaPrezzo As Integer, ByRef strFasi As String, ByRef nPrzFase As Integer,
                                ByVal dPar20 As Decimal, ByVal dPar21 As Decimal, ByVal dPar22 As Decimal, ByVal strPar23 As String, ByVal strPar24 As String, ByVal strPar25 As String, ByVal oPar26 As Object, ByVal dtPar27 As Date) As Boolean
        Dim bTrovato As Boolean = False
        Dim dTrovato As Decimal = TrovaPrezzo(strDitta, strCodart, lConto, lDestdiv, nListino, strUnmis, strTipoval, dtDatdoc, bTrovato)
        If Not bTrovato Then Return False
        dPrezzo = dTrovato
        dPrezzoFase = dTrovato
        nPrzFase = nFase
        Return True
    End Function

    ''' <summary>The six discounts of an article for a customer (SCONTI); True when a discount row applies.</summary>
    Public Function CercaSconti(ByVal strDitta As String, ByVal strCodart As String, ByVal lConto As Integer, ByVal nClscar As Integer, ByVal nClscan As Integer, ByVal strTipoval As String, ByVal bConspromo As Boolean,
                                ByVal lDestdiv As Integer, ByVal dtDatdoc As Date, ByVal dQuant As Decimal,
                                ByRef dSconto1 As Decimal, ByRef dSconto2 As Decimal, ByRef dSconto3 As Decimal, ByRef dSconto4 As Decimal, ByRef dSconto5 As Decimal, ByRef dSconto6 As Decimal,
                                ByRef nPar17 As Integer, ByRef strPar18 As String, ByVal dtPar19 As Date, ByVal dtPar20 As Date, ByVal nPar21 As Integer, ByVal dPar22 As Decimal, ByVal dPar23 As Decimal,
                                ByVal strPar24 As String, ByVal strPar25 As String, ByVal nListino As Integer) As Boolean
        Dim aSc() As Decimal = TrovaSconti(strDitta, strCodart, lConto, nClscar, nClscan, dtDatdoc)
        If aSc Is Nothing Then Return False
        dSconto1 = aSc(0) : dSconto2 = aSc(1) : dSconto3 = aSc(2)
        dSconto4 = aSc(3) : dSconto5 = aSc(4) : dSconto6 = aSc(5)
        Return True
    End Function

    ''' <summary>The price list of an account: its destination's (DESTDIV dd_listino) when set, else the account's (an_listino).</summary>
    Public Function RitornaListinoDaAnagraDestdiv(ByVal strDitta As String, ByVal lConto As Integer, ByVal lDestdiv As Integer) As Integer
        If lDestdiv <> 0 Then
            Dim dttDest As DataTable = oDb.OpenRecordset("SELECT dd_listino FROM DESTDIV WHERE codditt = @p0 AND dd_conto = @p1 AND dd_coddest = @p2", strDitta, lConto, lDestdiv)
            If dttDest.Rows.Count > 0 AndAlso NTSCInt(dttDest.Rows(0)(0)) <> 0 Then Return NTSCInt(dttDest.Rows(0)(0))
        End If
        Dim dtt As DataTable = oDb.OpenRecordset("SELECT an_listino FROM ANAGRA WHERE codditt = @p0 AND an_conto = @p1", strDitta, lConto)
        If dtt.Rows.Count = 0 Then Return 0
        Return NTSCInt(dtt.Rows(0)(0))
    End Function

    ''' <summary>A quantity in strUnmis converted into the article's main unit (ar_unmis), rounded to nDec; bOk False (quantity unchanged) for an unknown article or unit.</summary>
    Public Sub ConvQuantUMP(ByVal strDitta As String, ByVal strCodart As String, ByVal strUnmis As String, ByVal dQuant As Decimal, Optional ByVal dPar5 As Decimal = 0, Optional ByVal dPar6 As Decimal = 0, Optional ByVal dPar7 As Decimal = 0,
                            Optional ByRef dQuantOut As Decimal = 0, Optional ByRef bOk As Boolean = False, Optional ByVal dPar10 As Decimal = 0, Optional ByVal nDec As Integer = 3,
                            Optional ByVal strPar12 As String = "", Optional ByVal strPar13 As String = "", Optional ByVal nPar14 As Integer = 0, Optional ByVal strPar15 As String = "",
                            Optional ByVal nPar16 As Integer = 0, Optional ByVal strPar17 As String = "", Optional ByVal strPar18 As String = "")
        Dim dFatt As Decimal = FattoreUM(strDitta, strCodart, strUnmis)
        bOk = dFatt <> 0
        dQuantOut = ArrDbl(If(bOk, dQuant * dFatt, dQuant), nDec)
    End Sub

    ''' <summary>The quantity of a row in strUnmis, in the article's main (warehouse) unit, rounded to nDec; unchanged for an unknown article or unit.</summary>
    Public Sub ConvQuantUMIntra2(ByVal strDitta As String, ByVal strCodart As String, ByVal strUnmis As String, ByVal dQuant As Decimal, ByVal dPar5 As Decimal, ByVal dPar6 As Decimal, ByVal dPar7 As Decimal, ByRef dQuantOut As Decimal, ByVal nDec As Integer)
        ConvQuantUMP(strDitta, strCodart, strUnmis, dQuant, dQuantOut:=dQuantOut, nDec:=nDec)
    End Sub

    ''' <summary>The job order (COMMESS) of a call (lCodchia): its existing one, else a new one numbered by the job-order series "CM" (series strSerie, year of strData).</summary>
    Public Function GeneraNumCommeca(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lCodchia As Integer,
                                     ByVal nPar6 As Integer, ByVal nPar7 As Integer, ByVal nPar8 As Integer, ByVal strPar9 As String, ByVal strPar10 As String, ByVal strPar11 As String, ByVal strPar12 As String,
                                     ByVal strData As String, ByVal strPar14 As String, ByVal strTipoOrig As String, ByVal strPar16 As String, ByVal strPar17 As String) As Integer
        Dim dtt As DataTable = oDb.OpenRecordset("SELECT co_comme FROM COMMESS WHERE codditt = @p0 AND co_codchia = @p1", strDitta, lCodchia)
        If dtt.Rows.Count > 0 Then Return NTSCInt(dtt.Rows(0)(0))
        Dim dtData As Date = NTSCDate(strData)
        Dim dttChia As DataTable = oDb.OpenRecordset("SELECT op_codlead, op_conto FROM NNCHIAM WHERE codditt = @p0 AND op_codchia = @p1", strDitta, lCodchia)
        Dim lLead As Integer = 0, lConto As Integer = 0
        If dttChia.Rows.Count > 0 Then
            lLead = NTSCInt(dttChia.Rows(0)("op_codlead"))
            lConto = NTSCInt(dttChia.Rows(0)("op_conto"))
        End If
        Dim lComme As Integer = oDb.LegNuma(strDitta, "CM", strSerie, dtData.Year, False)
        Do While oDb.OpenRecordset("SELECT co_comme FROM COMMESS WHERE codditt = @p0 AND co_comme = @p1", strDitta, lComme).Rows.Count > 0
            lComme += 1
        Loop
        oDb.AggNuma(strDitta, "CM", strSerie, dtData.Year, lComme, False, False)
        oDb.Execute("INSERT INTO COMMESS (codditt, co_comme, co_descr1, co_codlead, co_conto, co_codchia, co_datini) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                    strDitta, lComme, oApp.Tr(Me, 1, "Chiamata " & lCodchia), lLead, lConto, lCodchia, dtData)
        Return lComme
    End Function

    ''' <summary>The latest valid price in LISTINI for the list (0 with type other than "G": the account's), the account's own before the general one, per unit strUnmis.</summary>
    Private Function TrovaPrezzo(ByVal strDitta As String, ByVal strCodart As String, ByVal lConto As Integer, ByVal lDestdiv As Integer, ByVal nListino As Integer, ByVal strUnmis As String, ByVal strTipoval As String, ByVal dtDatdoc As Date, Optional ByRef bTrovato As Boolean = False) As Decimal
        If nListino = 0 AndAlso strTipoval <> "G" AndAlso lConto <> 0 Then nListino = RitornaListinoDaAnagraDestdiv(strDitta, lConto, lDestdiv)
        Dim dtt As DataTable = oDb.OpenRecordset("SELECT lc_prezzo, lc_unmis FROM LISTINI WHERE codditt = @p0 AND lc_codart = @p1 AND lc_listino = @p2 AND lc_conto IN (@p3, 0)" &
                                                 " AND (lc_datini IS NULL OR lc_datini <= @p4) AND (lc_datfin IS NULL OR lc_datfin >= @p4) ORDER BY lc_conto DESC, lc_datini DESC",
                                                 strDitta, strCodart, nListino, lConto, dtDatdoc.Date)
        bTrovato = dtt.Rows.Count > 0
        If Not bTrovato Then Return 0
        Dim dPrezzo As Decimal = NTSCDec(dtt.Rows(0)("lc_prezzo"))
        Dim dFattRich As Decimal = FattoreUM(strDitta, strCodart, strUnmis)
        Dim dFattList As Decimal = FattoreUM(strDitta, strCodart, NTSCStr(dtt.Rows(0)("lc_unmis")))
        If dFattRich <> 0 AndAlso dFattList <> 0 Then dPrezzo = dPrezzo * dFattRich / dFattList
        Return dPrezzo
    End Function

    ''' <summary>The six discounts of the most specific valid SCONTI row (account, article, customer class, article class; 0 or '' = any); Nothing when none applies.</summary>
    Private Function TrovaSconti(ByVal strDitta As String, ByVal strCodart As String, ByVal lConto As Integer, ByVal nClscar As Integer, ByVal nClscan As Integer, ByVal dtDatdoc As Date) As Decimal()
        Dim dtt As DataTable = oDb.OpenRecordset("SELECT so_scont1, so_scont2, so_scont3, so_scont4, so_scont5, so_scont6 FROM SCONTI WHERE codditt = @p0" &
                                                 " AND so_conto IN (@p1, 0) AND so_codart IN (@p2, '') AND so_clscan IN (@p3, 0) AND so_clscar IN (@p4, 0)" &
                                                 " AND (so_datini IS NULL OR so_datini <= @p5) AND (so_datfin IS NULL OR so_datfin >= @p5)" &
                                                 " ORDER BY so_conto DESC, so_codart DESC, so_clscan DESC, so_clscar DESC, so_datini DESC",
                                                 strDitta, lConto, strCodart, nClscan, nClscar, dtDatdoc.Date)
        If dtt.Rows.Count = 0 Then Return Nothing
        Dim aSc(5) As Decimal
        For i As Integer = 0 To 5
            aSc(i) = NTSCDec(dtt.Rows(0)(i))
        Next
        Return aSc
    End Function

    ''' <summary>How many main units (ar_unmis) make one strUnmis: 1 for the main unit (or none), ar_conver for ar_unmis2; 0 for an unknown article or unit.</summary>
    Private Function FattoreUM(ByVal strDitta As String, ByVal strCodart As String, ByVal strUnmis As String) As Decimal
        Dim dtt As DataTable = oDb.OpenRecordset("SELECT ar_unmis, ar_unmis2, ar_conver FROM ARTICO WHERE codditt = @p0 AND ar_codart = @p1", strDitta, strCodart)
        If dtt.Rows.Count = 0 Then Return 0
        Dim strUm As String = strUnmis.Trim.ToUpper
        If strUm = "" OrElse strUm = NTSCStr(dtt.Rows(0)("ar_unmis")).Trim.ToUpper Then Return 1
        If strUm = NTSCStr(dtt.Rows(0)("ar_unmis2")).Trim.ToUpper Then Return NTSCDec(dtt.Rows(0)("ar_conver"))
        Return 0
    End Function
End Class
