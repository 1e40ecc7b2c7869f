' Detail lines of an activity (ATTIVITD): filled from the call type, edited, priced and saved.
Public Class DettaglioTest
    ' Call type 5 names two articles: labour ORA (charge type P) and kilometres KM (Q). Lead 5 buys on list 7; list 0 holds the costs.
    Private Const DATI As String =
        "INSERT INTO TABTCHI (codditt, tb_codtchi, tb_destchi, tb_apcodtaco, tb_codarto, tb_tipoaddeo, tb_codartk, tb_tipoaddek) VALUES ('PROVA', 5, 'Manutenzione', 1, 'ORA', 'P', 'KM', 'Q');" &
        "INSERT INTO ARTICO (codditt, ar_codart, ar_descr, ar_unmis, ar_contros) VALUES ('PROVA', 'ORA', 'Ora tecnico', 'h', 0), ('PROVA', 'KM', 'Chilometri', 'km', 0), ('PROVA', 'FILTRO', 'Filtro aria', 'nr', 4);" &
        "INSERT INTO TABCOVE (codditt, tb_codcove, tb_descove, tb_concova) VALUES ('PROVA', 4, 'Ricambi', 501);" &
        "INSERT INTO ANAGCA (codditt, ac_conto, ac_descr1) VALUES ('PROVA', 500, 'Manutenzioni'), ('PROVA', 501, 'Ricambi');" &
        "INSERT INTO TABLAVO (codditt, tb_codlavo, tb_deslavo) VALUES ('PROVA', 3, 'Saldatura');" &
        "INSERT INTO LEADS (codditt, le_codlead, le_descr1, le_conto, le_listino) VALUES ('PROVA', 5, 'Verdi snc', 10001, 7);" &
        "INSERT INTO LISTINI (codditt, lc_codart, lc_listino, lc_conto, lc_prezzo) VALUES ('PROVA', 'ORA', 7, 0, 45), ('PROVA', 'KM', 7, 0, 0.6), ('PROVA', 'FILTRO', 7, 0, 12)," &
        " ('PROVA', 'ORA', 0, 0, 28), ('PROVA', 'KM', 0, 0, 0.4), ('PROVA', 'FILTRO', 0, 0, 8), ('PROVA', 'KM', 3, 0, 0.3);"
    ' Call 50, on a prepaid package billed in advance, with planned activity 60 (two lines) completed as 70 (line 1 only).
    Private Const CHIAMATA As String =
        "INSERT INTO NNPREPAG (codditt, nnp_numprep, nnp_descr, nnp_conto, nnp_fattantic) VALUES ('PROVA', 9, 'Pacchetto 10 ore', 10001, 'S');" &
        "INSERT INTO NNCHIAM (codditt, op_codchia, op_datchia, op_codlead, op_codtchi, op_idprepag, op_oggetto) VALUES ('PROVA', 50, '2024-01-10', 5, 5, 9, 'Manutenzione');" &
        "INSERT INTO ATTPREVC (codditt, ap_codattp, ap_codchia, ap_codlead, ap_codtchi, ap_flevas) VALUES ('PROVA', 60, 50, 5, 5, 'S');" &
        "INSERT INTO ATTPREVCD (codditt, apd_codattp, apd_riga, apd_tiporiga, apd_tipoadde, apd_codart, apd_quant, apd_prezzo, apd_valore, apd_quantfa, apd_prezzofa, apd_valorefa)" &
        " VALUES ('PROVA', 60, 1, 'O', 'P', 'ORA', 2, 28, 56, 2, 45, 90), ('PROVA', 60, 2, 'K', 'Q', 'KM', 30, 0.4, 12, 30, 0.6, 18);" &
        "INSERT INTO ATTCONSC (codditt, ac_codattc, ac_codattp, ac_codchia, ac_codlead, ac_codtchi) VALUES ('PROVA', 70, 60, 50, 5, 5);" &
        "INSERT INTO ATTCONSCD (codditt, acd_codattc, acd_riga, acd_codattp, acd_rigap, acd_tiporiga, acd_tipoadde, acd_codart, acd_quant, acd_quantfa, acd_prezzofa, acd_valorefa)" &
        " VALUES ('PROVA', 70, 1, 60, 1, 'O', 'R', 'ORA', 2.5, 2.5, 45, 112.5);"

    ''' <summary>A new call of lead 5 and type 5 with a new activity whose detail grid is open and filled from the call type.</summary>
    Private Function NuovaAttivita(ByVal a As Avvio, Optional ByVal nOpinc As Integer = 0) As DataSet
        Dim ds As New DataSet
        ' With edit mode "I", ApriChiamata is asked for code -1 and the lines below edit row 0 of
        ' NNCHIAM, so it comes back holding one new, unsaved call row.
        a.oCle.strEditMode = "I"
        Assert.True(a.oCle.ApriChiamata(-1, ds))
        ' In DATI, lead 5 buys on price list 7 and call type 5 names ORA and KM, so every price
        ' the tests check on a new activity traces back to these two rows.
        ds.Tables("NNCHIAM").Rows(0)("op_codlead") = 5
        ds.Tables("NNCHIAM").Rows(0)("op_codtchi") = 5
        ' Zero leaves op_opinc as ApriChiamata set it; the supplier test passes 3, the og_progr of
        ' the ORGANIG row it inserts.
        If nOpinc <> 0 Then ds.Tables("NNCHIAM").Rows(0)("op_opinc") = nOpinc
        a.oCle.AttivitNuovo(ds)
        ' The grid is opened for the code that AttivitNuovo gave the new ATTIVIT row, so this step
        ' must come after AttivitNuovo.
        Assert.True(a.oCle.AttivitdApriGriglia(ds, CInt(ds.Tables("ATTIVIT").Rows(0)("ap_codattp"))))
        ' The argument is the call type set above; the first test shows it yields one ATTIVITD
        ' line for each article that TABTCHI row 5 names.
        Assert.True(a.oCle.AttivitdInserisci(5))
        Return ds
    End Function

    ''' <summary>
    ''' Opens the saved call 50, its planned activity 60 and the detail grid of 60, all written by
    ''' CHIAMATA.
    ''' </summary>
    Private Function ChiamataSalvata(ByVal a As Avvio) As DataSet
        Dim ds As New DataSet
        Assert.True(a.oCle.ApriChiamata(50, ds))
        ' CHIAMATA gives call 50 a single planned activity, so row 0 of ATTPREVC is activity 60.
        Assert.True(a.oCle.AttivitApri(ds, ds.Tables("ATTPREVC").Rows(0)))
        Assert.True(a.oCle.AttivitdApriGriglia(ds, 60))
        Return ds
    End Function

    Private Shared Function Riga(ByVal ds As DataSet, ByVal nRiga As Integer) As DataRow
        ' Select returns an empty array when no line has that number, and indexing it then throws,
        ' so a missing line fails the test at once.
        Return ds.Tables("ATTIVITD").Select("apd_riga = " & nRiga)(0)
    End Function

    ''' <summary>
    ''' ORA line: cost 28 from list 0 and price 45 from the lead's list 7; KM line: 0.4 and 0.6
    ''' found the same way.
    ''' </summary>
    <Fact>
    Public Sub TheCallTypeGivesOneLinePerArticlePricedFromTheLists()
        Dim a As New Avvio(DATI)
        Dim ds As DataSet = NuovaAttivita(a)
        Dim dtt As DataTable = ds.Tables("ATTIVITD")
        Assert.Equal(2, dtt.Rows.Count)
        Dim r1 As DataRow = Riga(ds, 1), r2 As DataRow = Riga(ds, 2)
        Assert.Equal({"O", "P", "ORA", "Ora tecnico"}, {r1("apd_tiporiga"), r1("apd_tipoadde"), r1("apd_codart"), r1("xx_apdcodart")})
        Assert.Equal({"K", "Q", "KM"}, {r2("apd_tiporiga"), r2("apd_tipoadde"), r2("apd_codart")})
        Assert.Equal({28D, 45D, 0.4D, 0.6D}, {r1("apd_prezzo"), r1("apd_prezzofa"), r2("apd_prezzo"), r2("apd_prezzofa")})
        ' After the save the activity carries the operator name, and no line is left Added or
        ' Modified; the Select on both row states counts them.
        Assert.True(a.oCle.AttivitdSalva(False))
        Assert.Equal("test", ds.Tables("ATTIVIT").Rows(0)("ap_opnome"))
        Assert.Equal(0, dtt.Select("", "", DataViewRowState.Added Or DataViewRowState.ModifiedCurrent).Length)
    End Sub

    <Fact>
    Public Sub AnOperatorWithASupplierAndWorkerRatesPricesTheLines()
        ' Both settings are set to 1. TABCAGE 2 points at supplier 20001, whose an_listino 3 holds
        ' KM at 0.3. ORGANIG row 3 puts worker 1 in group 2.
        Dim a As New Avvio(DATI & "INSERT INTO SETTINGS (se_prog, se_sezione, se_sottosez, se_chiave, se_valore) VALUES ('BSCSGCHI', 'OPZIONI', '.', 'CostoManDaTabcope', '1'), ('BSCSGCHI', 'OPZIONI', '.', 'PrezzoManDaTabcope', '1');" &
                              "INSERT INTO TABCAGE (codditt, tb_codcage, tb_descage, tb_codforn) VALUES ('PROVA', 2, 'Esterni', 20001);" &
                              "INSERT INTO ANAGRA (codditt, an_conto, an_descr1, an_tipo, an_listino) VALUES ('PROVA', 20001, 'Tecnici esterni', 'F', 3);" &
                              "INSERT INTO ORGANIG (codditt, og_progr, og_descont, og_codcope, og_codcage) VALUES ('PROVA', 3, 'Luca', 1, 2);")
        ' Operator 3 is og_progr 3, so the lines are priced through its og_codcope 1 and
        ' og_codcage 2.
        Dim ds As DataSet = NuovaAttivita(a, 3)
        ' labour: cost and price of worker 1 (TABCOPE 25 / 40); kilometres: cost from the supplier's list 3, price from the lead's
        Assert.Equal({25D, 40D, 0.3D, 0.6D}, {Riga(ds, 1)("apd_prezzo"), Riga(ds, 1)("apd_prezzofa"), Riga(ds, 2)("apd_prezzo"), Riga(ds, 2)("apd_prezzofa")})
        ' a line typed before the activity is saved takes its cost from the supplier's list too
        Dim r As DataRow = ds.Tables("ATTIVITD").NewRow
        ' The typed line belongs to the new activity and is numbered 3, after the two lines that
        ' came from the call type.
        r("apd_codattp") = ds.Tables("ATTIVIT").Rows(0)("ap_codattp")
        r("apd_riga") = 3
        ds.Tables("ATTIVITD").Rows.Add(r)
        ' The code is assigned only once the row is in ATTIVITD, as a user types it in the grid.
        ' The cost 0.3 is list 3's KM price, not list 0's 0.4.
        r("apd_codart") = "KM"
        Assert.Equal(0.3D, r("apd_prezzo"))
    End Sub

    <Fact>
    Public Sub TheGridLoadsThePlannedLinesWithTheirCompletedValuesAndUndoesAnEdit()
        Dim a As New Avvio(DATI & CHIAMATA)
        Dim ds As DataSet = ChiamataSalvata(a)
        Dim r1 As DataRow = Riga(ds, 1), r2 As DataRow = Riga(ds, 2)
        Assert.Equal(2, ds.Tables("ATTIVITD").Rows.Count)
        Assert.Equal({70, 2.5D, "R", 112.5D}, {r1("acd_codattc"), r1("acd_quant"), r1("acd_tipoadde"), r1("acd_valorefa")})
        Assert.Equal({2D, 0, ""}, {r1("xx_quant"), r2("acd_codattc"), r2("acd_tipoadde")})
        ' The cost is edited to 1 and then undone: AttivitdRipristina with the filter "apd_riga =
        ' 2" puts back the stored 0.4 and the value 30 × 0.4 = 12.
        r2("apd_prezzo") = 1D
        Assert.True(a.oCle.AttivitdRipristina(0, "apd_riga = 2"))
        Assert.Equal({0.4D, 12D}, {r2("apd_prezzo"), r2("apd_valore")})
    End Sub

    <Fact>
    Public Sub CodesTypedOnALineAreDescribedMirroredAndPriced()
        Dim a As New Avvio(DATI)
        Dim ds As DataSet = NuovaAttivita(a)
        Dim r As DataRow = ds.Tables("ATTIVITD").NewRow
        r("apd_codattp") = ds.Tables("ATTIVIT").Rows(0)("ap_codattp")
        r("apd_riga") = 3
        ' The row type C is set before the row joins the table; the codes below are set after it.
        r("apd_tiporiga") = "C"
        ds.Tables("ATTIVITD").Rows.Add(r)
        r("apd_tipoadde") = "P"
        r("apd_contoca") = 500
        r("apd_codlavo") = 3
        ' Typed in lower case, the article comes back as FILTRO.
        r("apd_codart") = "filtro"
        ' Account 500, work 3 and FILTRO all exist in DATI, so each gets its description, and work
        ' and article are mirrored into acd_codlavo and acd_codart.
        Assert.Equal({"Manutenzioni", "Saldatura", 3, "FILTRO", "Filtro aria", "FILTRO", "Filtro aria"},
                     {r("xx_apdcontoca"), r("xx_apdcodlavo"), r("acd_codlavo"), r("apd_codart"), r("xx_apdcodart"), r("acd_codart"), r("xx_acdcodart")})
        ' the article's counter-account (TABCOVE 4) gives the completed account; cost and price come from lists 0 and 7
        Assert.Equal({500, 501, 8D, 12D}, {r("apd_contoca"), r("acd_contoca"), r("apd_prezzo"), r("apd_prezzofa")})
    End Sub

    <Fact>
    Public Sub UnknownCodesArePutBackWithTheirMessage()
        Dim a As New Avvio(DATI)
        Dim ds As DataSet = NuovaAttivita(a)
        Dim r As DataRow = Riga(ds, 2)
        ' NONCE is not in ARTICO, so the line keeps KM and its description; account 999 and work
        ' 99 are missing too and end at 0.
        r("apd_codart") = "NONCE"
        r("apd_contoca") = 999
        r("apd_codlavo") = 99
        Assert.Equal({"KM", "Chilometri", 0, 0}, {r("apd_codart"), r("xx_apdcodart"), r("apd_contoca"), r("apd_codlavo")})
        ' Each refusal appears in Eventi as text with a leading "|".
        Assert.Contains("|Articolo inesistente", a.Eventi)
        Assert.Contains("|Conto CA inesistente", a.Eventi)
        Assert.Contains("|Lavorazione inesistente", a.Eventi)
    End Sub

    <Fact>
    Public Sub QuantitiesAndPricesGiveTheValues()
        Dim a As New Avvio(DATI)
        Dim ds As DataSet = NuovaAttivita(a)
        Dim r1 As DataRow = Riga(ds, 1), r2 As DataRow = Riga(ds, 2)
        ' Labour is typed as hours.minutes: 1.3 means 1 h 30 min and is stored as 1.5. Cost is 1.5
        ' × 28 = 42, the billed quantity follows at 1.5, and 1.5 × 45 = 67.5.
        r1("xx_quant") = 1.3D   ' 1 hour 30 minutes
        Assert.Equal({1.5D, 42D, 1.5D, 67.5D}, {r1("apd_quant"), r1("apd_valore"), r1("apd_quantfa"), r1("apd_valorefa")})
        ' Kilometres are taken as typed: 30 × 0.4 = 12 and 30 × 0.6 = 18.
        r2("xx_quant") = 30D
        Assert.Equal({30D, 12D, 30D, 18D}, {r2("apd_quant"), r2("apd_valore"), r2("apd_quantfa"), r2("apd_valorefa")})
        ' New prices and a billed quantity of 20 give 30 × 0.5 = 15 and 20 × 0.7 = 14.
        r2("apd_prezzo") = 0.5D
        r2("apd_prezzofa") = 0.7D
        r2("xx_quantfa") = 20D
        Assert.Equal({15D, 20D, 14D}, {r2("apd_valore"), r2("apd_quantfa"), r2("apd_valorefa")})
        ' The completed side computes the same way: 10 at cost 0.5 gives 5.
        r2("xxx_quant") = 10D
        r2("acd_prezzo") = 0.5D
        Assert.Equal({10D, 5D}, {r2("acd_quant"), r2("acd_valore")})
    End Sub

    <Fact>
    Public Sub MinutesPast59AreRefusedOnLabourLines()
        Dim a As New Avvio(DATI & CHIAMATA)
        Dim r1 As DataRow = Riga(ChiamataSalvata(a), 1)
        ' 1.75 would mean 75 minutes, so it is refused and the planned quantity stays at 2.
        r1("xx_quant") = 1.75D
        ' 2.6 would mean 60 minutes, so it is refused; the completed billed quantity stays 2.5
        ' hours, shown as 2.3.
        r1("xxx_quantfa") = 2.6D
        Assert.Equal({2D, 2D, 2.3D, 2.5D}, {r1("xx_quant"), r1("apd_quant"), r1("xxx_quantfa"), r1("acd_quantfa")})
        ' The refusal names the row type 'Ore manodopera' and gives the minutes rule after a line
        ' break.
        Assert.Contains(vbCrLf & "i minuti devono essere compresi fra 0 e 59.", a.Eventi.Find(Function(s) s.Contains("'Ore manodopera'")))
        Assert.Contains("la quantità fatturazione deve riferirsi all'ora", String.Join("", a.Eventi))
    End Sub

    <Fact>
    Public Sub ChangingTheChargeTypeRepricesWhatIsBilled()
        Dim a As New Avvio(DATI)
        Dim ds As DataSet = NuovaAttivita(a)
        Dim r2 As DataRow = Riga(ds, 2)
        r2("xx_quantfa") = 30D
        r2("apd_prezzofa") = 1D
        ' Moving from Q to P replaces the typed price 1 with KM's 0.6 from list 7, and 30 × 0.6 =
        ' 18.
        r2("apd_tipoadde") = "P"
        Assert.Equal({"P", 0.6D, 18D}, {r2("apd_tipoadde"), r2("apd_prezzofa"), r2("apd_valorefa")})
        r2("xxx_quantfa") = 10D
        ' The completed side reprices the same way: 10 × 0.6 = 6.
        r2("acd_tipoadde") = "Q"
        Assert.Equal({0.6D, 6D}, {r2("acd_prezzofa"), r2("acd_valorefa")})
    End Sub

    <Fact>
    Public Sub AChargeTypeOutsideThePriceListBillsNothingOnAPackageBilledInAdvance()
        Dim a As New Avvio(DATI & CHIAMATA)
        Dim ds As DataSet = ChiamataSalvata(a)
        Dim r2 As DataRow = Riga(ds, 2)
        ' Package 9 has nnp_fattantic 'S'. Charge type R there bills price and value 0, while the
        ' billed quantity 30 is kept.
        r2("apd_tipoadde") = "R"
        Assert.Equal({"R", 0D, 0D, 30D}, {r2("apd_tipoadde"), r2("apd_prezzofa"), r2("apd_valorefa"), r2("apd_quantfa")})
    End Sub

    <Fact>
    Public Sub HoursChargedToAPackageBilledAsUsedAreBilledAsDecimalHours()
        ' With nnp_fattantic 'T', charge type R keeps list 7's price of 45.
        Dim a As New Avvio(DATI & CHIAMATA & "UPDATE NNPREPAG SET nnp_fattantic = 'T';")
        Dim r1 As DataRow = Riga(ChiamataSalvata(a), 1)
        r1("apd_tipoadde") = "R"
        ' The billed quantity is cleared first. Typing 1.3 then gives 1.5 for both quantities, and
        ' 1.5 × 45 = 67.5.
        r1("xx_quantfa") = 0D
        r1("xx_quant") = 1.3D
        Assert.Equal({45D, 1.5D, 1.5D, 67.5D}, {r1("apd_prezzofa"), r1("apd_quant"), r1("apd_quantfa"), r1("apd_valorefa")})
    End Sub
End Class
