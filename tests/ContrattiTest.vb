' Contracts, prepaid packages, credit check, invoicing check and totals of a call.
Public Class ContrattiTest
    ' Contract 100 in force ('C') of customer 10001 on serial M1 of CALD01, whose type gives call type 2.
    Private Const DATI As String =
        "INSERT INTO TABTCHI (codditt, tb_codtchi, tb_destchi, tb_apoggetto) VALUES ('PROVA', 2, 'Contratto', 'Manutenzione');" &
        "INSERT INTO TABTCON (codditt, tb_codtcon, tb_destcon, tb_codtchi) VALUES ('PROVA', 1, 'Full service', 2);" &
        "INSERT INTO NNCONTRAS (codditt, nnc_numcontr, nnc_conto, nnc_codtcon, nnc_status) VALUES ('PROVA', 100, 10001, 1, 'C');" &
        "INSERT INTO NNCONSTRAS (codditt, ncs_numcontr, ncs_riga, ncs_codart, ncs_matric) VALUES ('PROVA', 100, 1, 'CALD01', 'M1');" &
        "INSERT INTO NNRINNOVI (codditt, nnr_numcontr, nnr_progr, nnr_codart, nnr_matric, nnr_datadec, nnr_datascad, nnr_statusp)" &
        " VALUES ('PROVA', 100, 1, 'CALD01', 'M1', '2000-01-01', '2099-12-31', 'C');"
    ' Package 7 of customer 10001: 10 hours.
    Private Const PACCHETTO As String = "INSERT INTO NNPREPAG (codditt, nnp_numprep, nnp_conto, nnp_fattantic, nnp_qtaore) VALUES ('PROVA', 7, 10001, 'S', 10);"
    ' Activity 1 of call 1 on package 7 with 12 labour hours charged to it.
    Private Const DODICI_ORE As String =
        "INSERT INTO ATTCONSC (codditt, ac_codattc, ac_codchia, ac_codlead, ac_idprepag) VALUES ('PROVA', 1, 1, 1, 7);" &
        "INSERT INTO ATTCONSCD (codditt, acd_codattc, acd_riga, acd_tiporiga, acd_tipoadde, acd_codart, acd_quantfa, acd_valorefa) VALUES ('PROVA', 1, 1, 'O', 'R', 'MANOD', 12, 0);"

    ''' <summary>A new call of lead 1, as the host opens it after the example's start.</summary>
    Private Function Nuova(ByVal a As Avvio, ByRef ds As DataSet) As DataRow
        ' Unlike ChiamataTest, the sales parameters are loaded too before opening.
        a.oCle.LeggiTabpecs()
        a.oCle.LeggiTabpeve()
        a.oCle.strEditMode = "I"
        ds = New DataSet
        Assert.True(a.oCle.ApriChiamata(-1, ds))
        Dim r As DataRow = ds.Tables("NNCHIAM").Rows(0)
        ' Lead 1 is set at once, so the proposals and checks for customer 10001 (prepaid package,
        ' credit) already run while Nuova executes.
        r("op_codlead") = 1
        Return r
    End Function

    ''' <summary>Saves a new call of lead 1 (number 1), then the rows of strSql go in and the call is opened again.</summary>
    Private Function Riaperta(ByVal a As Avvio, ByVal strSql As String) As DataSet
        ' The first call saved on a fresh database gets number 1, which is why the reopen below
        ' uses 1 and the inserted rows refer to call 1.
        Dim ds As DataSet = Nothing
        Dim r As DataRow = Nuova(a, ds)
        r("op_oggetto") = "Verifica"
        r("op_codtchi") = 1
        Assert.True(a.oCle.SalvaChiamata(ds))
        a.oCle.strEditMode = "N"
        ' The extra rows go in after the save, so they reference the stored call and reach the
        ' dataset only through the reopen.
        a.oDb.Execute(strSql)
        ds = New DataSet
        Assert.True(a.oCle.ApriChiamata(1, ds))
        Return ds
    End Function

    <Fact>
    Public Sub SerialUnderContractProposesContractAndCallType()
        Dim a As New Avvio(DATI)
        Dim ds As DataSet = Nothing
        Dim r As DataRow = Nuova(a, ds)
        r("op_codart") = "CALD01"
        ' Article CALD01 with serial M1 is covered by contract 100, in force from 2000 to 2099, so
        ' the call takes contract 100 and, through its type, call type 2.
        r("op_matric1") = "M1"
        Assert.Equal(100, r("op_numcontr"))
        Assert.Equal(2, r("op_codtchi"))
        Assert.Contains("NUOVODACO:|", a.Eventi)
        ' the host's contract form reads its lines and renewals
        a.oCle.lDacoNumcontr = 100
        Dim dsDaco As DataSet = Nothing
        Assert.True(a.oCle.DacoGetNnconstras(dsDaco))
        Assert.Equal("M1", dsDaco.Tables("NNCONSTRAS").Rows(0)("ncs_matric"))
        Assert.True(a.oCle.DacoGetNnrinnovi(dsDaco))
        Assert.Equal("CALD01", dsDaco.Tables("NNRINNOVI").Rows(0)("nnr_codart"))
    End Sub

    <Fact>
    Public Sub BlockedContractAnsweredNoIsNotProposed()
        Dim a As New Avvio(DATI & "UPDATE NNCONTRAS SET nnc_assbloc = 'S';")
        ' With the contract blocked and the question answered NO, neither contract nor call type
        ' is set and no NUOVODACO event follows.
        a.strRisposta = "NO"
        Dim ds As DataSet = Nothing
        Dim r As DataRow = Nuova(a, ds)
        r("op_codart") = "CALD01"
        r("op_matric1") = "M1"
        Assert.Equal(0, r("op_numcontr"))
        Assert.Equal(0, r("op_codtchi"))
        Assert.Contains(a.Eventi, Function(s) s.StartsWith("MSG_YESNO|") AndAlso s.Contains("Il contratto '100'") AndAlso s.Contains("risulta essere bloccato"))
        Assert.DoesNotContain("NUOVODACO:|", a.Eventi)
    End Sub

    <Fact>
    Public Sub PackageOfTenHoursIsProposed()
        Dim a As New Avvio(PACCHETTO)
        Dim ds As DataSet = Nothing
        Dim r As DataRow = Nuova(a, ds)
        ' The package is proposed while the lead is set, and the confirmation question gets YES by
        ' default.
        Assert.Equal(7, r("op_idprepag"))
        Assert.Equal("S", r("nnp_fattantic"))
        Assert.Contains("NUOVOPREP:7|", a.Eventi)
        Assert.Contains("MSG_YESNO|Confermare l'ID prepagato proposto?", a.Eventi)
        ' once its hours are used it is not proposed, whatever ticket value it holds
        a = New Avvio(PACCHETTO & DODICI_ORE & "UPDATE NNPREPAG SET nnp_valtick = 100;")
        ' 12 hours used against 10 leave nothing, so package 7 is not proposed despite its ticket
        ' value.
        Assert.Equal(0, Nuova(a, ds)("op_idprepag"))
    End Sub

    <Fact>
    Public Sub SavingTwelveHoursOnTheTenHourPackageAsksFirst()
        Dim a As New Avvio(PACCHETTO)
        Dim ds As DataSet = Riaperta(a, DODICI_ORE)
        Assert.Equal(7, ds.Tables("NNCHIAM").Rows(0)("op_idprepag"))
        a.strRisposta = "NO"
        ' 12 hours against 10 exceed the package by 2,00; answering NO stops the save.
        Assert.False(a.oCle.SalvaChiamata(ds))
        Assert.Contains(a.Eventi, Function(s) s.StartsWith("MSG_YESNO|") AndAlso s.Contains("Il prepagato n. '7' di 10,00 ore (HH,mm)") AndAlso s.Contains("è superato di 2,00 ore") AndAlso s.Contains("Attività eseguita n. '1'"))
        a.strRisposta = "YES"
        ' The same dataset saves once the question is answered YES.
        Assert.True(a.oCle.SalvaChiamata(ds))
    End Sub

    <Fact>
    Public Sub LabourChargedToPrepaidWithoutPackageIsRefused()
        Dim a As New Avvio()
        ' The replacement sets ac_idprepag to 0, leaving labour to be charged to a prepaid package
        ' with no package given.
        Dim ds As DataSet = Riaperta(a, DODICI_ORE.Replace("1, 1, 1, 7)", "1, 1, 1, 0)"))
        Assert.False(a.oCle.SalvaChiamata(ds))
        Assert.Contains("|Attenzione!" & vbCrLf & "L'attività eseguita nr. 1 ha ore di manodopera a scalare dal prepagato, ma non è stato indicato l'ID del prepagato da cui scalare le ore.", a.Eventi)
    End Sub

    <Fact>
    Public Sub CustomerOverItsLimitGetsTheCreditMessage()
        ' Credit checking is on, the limit is 1000, and an unpaid instalment of 1500 gives an
        ' exposure over it.
        Dim a As New Avvio("UPDATE TABPECS SET tb_contrfidochi = 'S'; UPDATE ANAGRA SET an_fido = 1000 WHERE an_conto = 10001;" &
                           "INSERT INTO SCADENZE (codditt, sc_conto, sc_progr, sc_datsca, sc_importo, sc_insoluto) VALUES ('PROVA', 10001, 1, '2020-01-31', 1500, 'S');")
        Dim ds As DataSet = Nothing
        Dim r As DataRow = Nuova(a, ds)
        Assert.Contains("|Conto 10001 Rossi Impianti srl: fido superato (esposizione 1.500,00, fido 1.000,00)", a.Eventi)
        ' a warning only: the lead stays
        Assert.Equal(10001, r("op_conto"))
    End Sub

    <Fact>
    Public Sub InvoicingCheckAndLeadChangeOnACallWithActivities()
        Dim a As New Avvio()
        ' A completed activity without lines on call 1.
        Dim ds As DataSet = Riaperta(a, "INSERT INTO ATTCONSC (codditt, ac_codattc, ac_codchia, ac_codlead) VALUES ('PROVA', 1, 1, 1);")
        Dim bReso, bAttivit, bRicambi As Boolean
        ' The three flags come back by reference: only the activity flag is set here.
        Assert.True(a.oCle.TestPreGeneraFattura(bReso, bAttivit, bRicambi))
        Assert.True(bAttivit)
        Assert.False(bReso Or bRicambi)
        ' the lead of a call with completed activities cannot change
        ds.Tables("NNCHIAM").Rows(0)("op_codlead") = 2
        Assert.Equal(1, ds.Tables("NNCHIAM").Rows(0)("op_codlead"))
        Assert.Contains("|Attenzione!" & vbCrLf & "Esistono delle attività eseguite relative alla Chiamata corrente." & vbCrLf & "Cambio del codice Lead non possibile.", a.Eventi)
        ' a spare part neither invoiced nor unloaded stops the invoicing
        a.oDb.Execute("INSERT INTO NNRICAMBI (codditt, ri_codrica, ri_codchia, ri_codart) VALUES ('PROVA', 1, 1, 'CALD01')")
        Assert.True(a.oCle.ApriChiamata(1, ds))
        ' The spare part inserted above is neither invoiced nor unloaded, so the check fails.
        Assert.False(a.oCle.TestPreGeneraFattura(bReso, bAttivit, bRicambi))
        Assert.Contains("|ATTENZIONE: la chiamata contiene dei ricambi NON fatturati e NON scaricati. Elaborazione interrotta", a.Eventi)
    End Sub

    <Fact>
    Public Sub TotalsOfACallWithTwoRatesAddUpByRate()
        Dim a As New Avvio("INSERT INTO TABCIVA (codditt, tb_codciva, tb_desciva, tb_aliq) VALUES ('PROVA', 10, 'Aliquota 10%', 10);" &
                           "INSERT INTO ARTICO (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva) VALUES ('PROVA', 'RIC10', 'Ricambio al 10%', 'nr', 10);" &
                           "INSERT INTO TABUMIS (codditt, tb_codumis, tb_desumis) VALUES ('PROVA', 'h', 'Ore'), ('PROVA', 'nr', 'Numero');")
        Dim ds As DataSet = Riaperta(a, "INSERT INTO ATTCONSC (codditt, ac_codattc, ac_codchia, ac_codlead) VALUES ('PROVA', 1, 1, 1);" &
            "INSERT INTO ATTCONSCD (codditt, acd_codattc, acd_riga, acd_tiporiga, acd_codart, acd_quantfa, acd_valorefa) VALUES ('PROVA', 1, 1, 'O', 'MANOD', 2.5, 100), ('PROVA', 1, 2, 'V', 'VIAGGIO', 1, 30);" &
            "INSERT INTO NNRICAMBI (codditt, ri_codrica, ri_codchia, ri_codart, ri_quantfa, ri_valorefa) VALUES ('PROVA', 1, 1, 'RIC10', 2, 50);")
        Dim dTotale, dTotIva, dTotConIva As Decimal
        Assert.True(a.oCle.CalcolaTotaleConsAtt(dTotale, dTotIva, dTotConIva))
        ' The total adds the lines' invoiced values, 100 labour + 30 travel + 50 part; the
        ' quantities do not enter it.
        Assert.Equal(180D, dTotale)
        Assert.Equal(33.6D, dTotIva)     ' 130 at 22% + 50 at 10%
        ' 180 + 33.6.
        Assert.Equal(213.6D, dTotConIva)
        Dim dttUm As DataTable = a.oCle.CaricaUnMis()
        ' Only the two units inserted above are returned, with "Ore" first.
        Assert.Equal(2, dttUm.Rows.Count)
        Assert.Equal("Ore", dttUm.Rows(0)("tb_desumis"))
    End Sub
End Class
