' Spare parts of an activity: lines numbered from series C2, article data, price and discounts, values, checks and save.
Public Class RicambiTest
    ' The unloading account 20001 gives warehouse 2 and reason 5; lead 1 (account 10001, list 1) buys the two spare parts.
    Private Const DATI As String =
        "INSERT INTO TABCOVE (codditt, tb_codcove, tb_descove, tb_concova) VALUES ('PROVA', 4010, 'Ricavi ricambi', 0), ('PROVA', 4020, 'Ricavi pompe', 7001);" &
        "INSERT INTO ANAGCA (codditt, ac_conto, ac_descr1) VALUES ('PROVA', 7001, 'Ricambi caldaie');" &
        "INSERT INTO TABCAUM (codditt, tb_codcaum, tb_descaum) VALUES ('PROVA', 5, 'Scarico ricambi');" &
        "INSERT INTO TABMAGA (codditt, tb_codmaga, tb_desmaga) VALUES ('PROVA', 2, 'Furgone');" &
        "INSERT INTO TABTPBF (codditt, tb_codtpbf, tb_destpbf, tb_tmagazz, tb_tcaumag) VALUES ('PROVA', 3, 'Scarico furgone', 2, 5);" &
        "INSERT INTO ANAGRA (codditt, an_conto, an_descr1, an_tipo, an_codtpbf) VALUES ('PROVA', 20001, 'Scarico ricambi', 'C', 3);" &
        "UPDATE TABPECS SET tb_conscaric = 20001; UPDATE TABTCHI SET tb_tipoadderi = 'P'; UPDATE ANAGRA SET an_clascon = 4 WHERE an_conto = 10001;" &
        "INSERT INTO ARTICO (codditt, ar_codart, ar_descr, ar_desint, ar_unmis, ar_codiva, ar_controp, ar_contros, ar_clascon) VALUES" &
        " ('PROVA', 'VALV01', 'Valvola gas', 'Valvola SIT', 'nr', 22, 0, 0, 0), ('PROVA', 'POMPA', 'Pompa di circolazione', '', 'nr', 22, 4020, 4020, 3);" &
        "INSERT INTO ARTICO (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva, ar_blocco, ar_gestmatr) VALUES" &
        " ('PROVA', 'VECCHIA', 'Valvola fuori produzione', 'nr', 22, 'S', 'N'), ('PROVA', 'SCHEDA', 'Scheda elettronica', 'nr', 22, 'N', 'S');" &
        "INSERT INTO LISTINI (codditt, lc_codart, lc_listino, lc_conto, lc_prezzo) VALUES ('PROVA', 'VALV01', 1, 0, 25), ('PROVA', 'VALV01', 0, 0, 18)," &
        " ('PROVA', 'POMPA', 1, 0, 80), ('PROVA', 'POMPA', 0, 0, 60), ('PROVA', 'SCHEDA', 1, 0, 150);" &
        "INSERT INTO SCONTI (codditt, so_conto, so_codart, so_clscan, so_clscar, so_scont1, so_scont2) VALUES ('PROVA', 10001, 'VALV01', 0, 0, 10, 5), ('PROVA', 0, '', 4, 3, 20, 0);"

    ''' <summary>A new call of lead 1 with a new activity, as the host builds it.</summary>
    Private Function NuovaAttivita(ByVal a As Avvio) As DataSet
        Dim ds As New DataSet
        ' The discharge account 20001 is read before the call opens; through TABTPBF 3 it gives
        ' warehouse 2 and reason 5, which new spare-part lines expect.
        a.oCle.LeggiTabpecs()
        a.oCle.LeggiContoScarico()
        a.oCle.strEditMode = "I"
        Assert.True(a.oCle.ApriChiamata(-1, ds))
        With ds.Tables("NNCHIAM").Rows(0)
            ' Lead 1 ties the call to account 10001, whose list 1 and class 4 drive the charged
            ' price and the discounts.
            .Item("op_codlead") = 1
            .Item("op_oggetto") = "La caldaia perde gas"
            .Item("op_codtchi") = 1
        End With
        ' The new activity provides the RICAMBI table that Ricambio adds to.
        a.oCle.AttivitNuovo(ds)
        Return ds
    End Function

    ''' <summary>Adds a spare-part line and types its article and quantity.</summary>
    Private Function Ricambio(ByVal ds As DataSet, ByVal strCodart As String, ByVal dQuant As Decimal) As DataRow
        Dim dtr As DataRow = ds.Tables("RICAMBI").NewRow
        ' The row is added to the table before its fields are set; the tests then read values
        ' filled in after these assignments, such as description and prices.
        ds.Tables("RICAMBI").Rows.Add(dtr)
        dtr("ri_codart") = strCodart
        dtr("ri_quant") = dQuant
        Return dtr
    End Function

    <Fact>
    Public Sub TwoSparePartsAreNumberedPricedSavedAndOpenedAgain()
        Dim a As New Avvio(DATI)
        Dim ds As DataSet = NuovaAttivita(a)
        ' The lower-case code is accepted and stored as VALV01.
        Dim r1 As DataRow = Ricambio(ds, "valv01", 2)
        Dim r2 As DataRow = Ricambio(ds, "POMPA", 3)
        ' Spare-part codes are consecutive within the activity.
        Assert.Equal(NTSCInt(r1("ri_codrica")) + 1, NTSCInt(r2("ri_codrica")))
        ' VALV01: cost 18 from list 0, charged price 25 from list 1, discounts 10 and 5 from the
        ' account-and-article SCONTI row; value 2 × 18 = 36; charged value 2 × 25 × 0.90 × 0.95 =
        ' 42.75; warehouse 2 and reason 5 come from type 3.
        Assert.Equal(New Object() {"VALV01", "Valvola gas", "Valvola SIT", "nr", 22, 4010, 5, 2, 18D, 25D, 10D, 5D, 36D, 2D, 42.75D},
                     New Object() {r1("ri_codart"), r1("ri_descr"), r1("ri_desint"), r1("ri_unmis"), r1("ri_codiva"), r1("ri_controp"), r1("ri_causale"), r1("ri_codmaga"),
                                   r1("ri_prezzo"), r1("ri_prezzofa"), r1("ri_scontfa1"), r1("ri_scontfa2"), r1("ri_valore"), r1("ri_quantfa"), r1("ri_valorefa")})
        ' POMPA: account 4020 from the article and 7001 from that account's tb_concova; discount
        ' 20 from the class row (customer class 4, article class 3); value 3 × 60 = 180; charged
        ' value 3 × 80 × 0.8 = 192; charge type P from TABTCHI.
        Assert.Equal(New Object() {4020, 7001, 60D, 80D, 20D, 180D, 192D, "P", "Furgone", "Ricavi pompe"},
                     New Object() {r2("ri_controp"), r2("ri_contoca"), r2("ri_prezzo"), r2("ri_prezzofa"), r2("ri_scontfa1"), r2("ri_valore"), r2("ri_valorefa"), r2("ri_tipoadde"), r2("xx_codmaga"), r2("xx_controp")})
        ' Both edits recompute: the charged value becomes 3 × 80 × 0.8 × 0.5 = 96, and the value
        ' becomes 3 × 62 = 186.
        r2("ri_scontfa2") = 50
        r2("ri_prezzo") = 62
        Assert.Equal(New Decimal() {96D, 186D}, New Decimal() {NTSCDec(r2("ri_valorefa")), NTSCDec(r2("ri_valore"))})

        ' Saving goes from parts to activity to call; the call save assigns op_codchia.
        Assert.True(a.oCle.RicambiSalva(False))
        Assert.True(a.oCle.AttivitSalva(False))
        Assert.True(a.oCle.SalvaChiamata(ds))
        a.oCle.strEditMode = "N"
        Dim lCodchia As Integer = NTSCInt(ds.Tables("NNCHIAM").Rows(0)("op_codchia"))

        ds = New DataSet
        ' Reopening from the database shows the edited values were kept and the parts carry the
        ' new call code.
        Assert.True(a.oCle.ApriChiamata(lCodchia, ds))
        Assert.True(a.oCle.AttivitApri(ds, ds.Tables("ATTPREVC").Rows(0)))
        Dim dtt As DataTable = ds.Tables("RICAMBI")
        Assert.Equal(New Object() {2, "VALV01", 42.75D, "POMPA", 96D, 186D, "Furgone", lCodchia},
                     New Object() {dtt.Rows.Count, dtt.Rows(0)("ri_codart"), NTSCDec(dtt.Rows(0)("ri_valorefa")), dtt.Rows(1)("ri_codart"), NTSCDec(dtt.Rows(1)("ri_valorefa")),
                                   NTSCDec(dtt.Rows(1)("ri_valore")), dtt.Rows(1)("xx_codmaga"), dtt.Rows(1)("ri_codchia")})
    End Sub

    <Fact>
    Public Sub TheOldPriceAndDiscountSearchesFillTheSameConditions()
        Dim a As New Avvio(DATI)
        ' These two flags select the older price and discount searches; the expected figures match
        ' the first test.
        Dim oComm As CLELBMENU = CType(a.oCle.oCleComm, CLELBMENU)
        oComm.bUsaVecchiaCercaPrezzo = True
        oComm.bUsaVecchiaCercaSconti = True
        Dim ds As DataSet = NuovaAttivita(a)
        Dim r1 As DataRow = Ricambio(ds, "VALV01", 2)
        Dim r2 As DataRow = Ricambio(ds, "POMPA", 3)
        Assert.Equal(New Decimal() {18D, 25D, 10D, 5D, 42.75D, 60D, 80D, 20D, 192D},
                     New Decimal() {NTSCDec(r1("ri_prezzo")), NTSCDec(r1("ri_prezzofa")), NTSCDec(r1("ri_scontfa1")), NTSCDec(r1("ri_scontfa2")), NTSCDec(r1("ri_valorefa")),
                                    NTSCDec(r2("ri_prezzo")), NTSCDec(r2("ri_prezzofa")), NTSCDec(r2("ri_scontfa1")), NTSCDec(r2("ri_valorefa"))})
    End Sub

    <Fact>
    Public Sub ALineWithoutWarehouseIsRefusedAtSaveAndEditsAreUndone()
        Dim a As New Avvio(DATI)
        Dim ds As DataSet = NuovaAttivita(a)
        Dim dtr As DataRow = Ricambio(ds, "VALV01", 2)
        ' Warehouse 0 is refused by both RicambiSalva and NnricambiTestPreSalva2, each raising the
        ' same message once, hence a count of 2.
        dtr("ri_codmaga") = 0
        Assert.False(a.oCle.RicambiSalva(False))
        Assert.False(a.oCle.NnricambiTestPreSalva2())
        Assert.Equal(2, a.Eventi.FindAll(Function(s) s = "|Codice Magazzino sulla riga del ricambio obbligatorio.").Count)

        dtr("ri_codmaga") = 2
        ' NnricambiTestPreSalva2 copies these two codes into ri_codchia and ri_codattp and refills
        ' the warehouse description.
        a.oCle.nCodiceChiamata = 77
        a.oCle.nCodiceAttivita = 78
        Assert.True(a.oCle.NnricambiTestPreSalva2())
        Assert.Equal(New Object() {"Furgone", 77, 78}, New Object() {dtr("xx_codmaga"), dtr("ri_codchia"), dtr("ri_codattp")})
        Assert.True(a.oCle.RicambiSalva(False))
        dtr("ri_quant") = 5
        ' The line matched by the filter is restored to its saved state: quantity 2 and value 2 ×
        ' 18 = 36.
        Assert.True(a.oCle.RicambiRipristina(0, "ri_codart = 'VALV01'"))
        Assert.Equal(New Decimal() {2D, 36D}, New Decimal() {NTSCDec(dtr("ri_quant")), NTSCDec(dtr("ri_valore"))})

        ' a billing change on an invoiced line asks before the save
        dtr("ri_fatturato") = "S"
        ' Saving with ri_fatturato S makes this the stored state before the billing field changes.
        a.oCle.RicambiSalva(False)
        dtr("ri_quantfa") = 1
        a.strRisposta = "NO"
        ' Changing a billing field on an invoiced line asks MSG_NOYES naming the field; NO makes
        ' the save fail.
        Assert.False(a.oCle.RicambiSalva(False))
        Assert.Contains(a.Eventi, Function(s) s.StartsWith("MSG_NOYES|") AndAlso s.Contains("'Quantità fatturazione'"))
    End Sub

    <Fact>
    Public Sub BlockedKitAndUnknownArticlesAreRefused()
        Dim a As New Avvio(DATI & "INSERT INTO ARTICO (codditt, ar_codart, ar_descr, ar_unmis, ar_tipokit) VALUES ('PROVA', 'KIT1', 'Kit guarnizioni', 'nr', 'C');")
        Dim ds As DataSet = NuovaAttivita(a)
        Dim dtr As DataRow = Ricambio(ds, "VALV01", 1)
        ' Each refused article leaves the previous code, description and price in place.
        For Each strCodart As String In {"VECCHIA", "KIT1", "NESSUNO"}
            dtr("ri_codart") = strCodart
            Assert.Equal(New Object() {"VALV01", "Valvola gas", 25D}, New Object() {dtr("ri_codart"), dtr("ri_descr"), dtr("ri_prezzofa")})
        Next
        Assert.Contains("|Attenzione!" & vbCrLf & "Non si possono indicare articoli bloccati.", a.Eventi)
        Assert.Contains("|Attenzione!" & vbCrLf & "L'articolo indicato non può essere di tipo KIT.", a.Eventi)
        Assert.Contains("|Articolo inesistente", a.Eventi)
    End Sub

    <Fact>
    Public Sub ASerialTrackedArticleTakesQuantityOne()
        Dim a As New Avvio(DATI)
        Dim ds As DataSet = NuovaAttivita(a)
        ' SCHEDA is serial-tracked, so quantity 2 is forced to 1; the charged value is 1 × 150
        ' from list 1.
        Dim dtr As DataRow = Ricambio(ds, "SCHEDA", 2)
        Assert.Equal(New Decimal() {1D, 1D, 150D}, New Decimal() {NTSCDec(dtr("ri_quant")), NTSCDec(dtr("ri_quantfa")), NTSCDec(dtr("ri_valorefa"))})
        Assert.Contains("|Attenzione!" & vbCrLf & "L'articolo è gestito a matricole, pertanto la quantità deve essere 1.", a.Eventi)
        ' A charged quantity above 1 is also reset to 1, with its own message.
        dtr("ri_quantfa") = 2
        Assert.Equal(New Decimal() {1D, 150D}, New Decimal() {NTSCDec(dtr("ri_quantfa")), NTSCDec(dtr("ri_valorefa"))})
        Assert.Contains("|Attenzione!" & vbCrLf & "L'articolo è gestito a matricole, pertanto la quantità da addebitare deve essere 1 o 0.", a.Eventi)
    End Sub

    <Fact>
    Public Sub CodedFieldsAreCheckedAndShowTheirDescriptions()
        Dim a As New Avvio(DATI & "INSERT INTO TABCENA (codditt, tb_codcena, tb_descena) VALUES ('PROVA', 3, 'Assistenza');" &
                           "INSERT INTO TABCFAM (codditt, tb_codcfam, tb_descfam) VALUES ('PROVA', 'CALD', 'Caldaie');")
        Dim ds As DataSet = NuovaAttivita(a)
        Dim dtr As DataRow = Ricambio(ds, "VALV01", 1)
        ' Each code fills its xx_ description; account 4020 also brings accounting account 7001.
        dtr("ri_codcena") = 3
        dtr("ri_codcfam") = "CALD"
        dtr("ri_contropco") = 4020
        ' Unknown reason 9, VAT 4 and job 12 are refused: the reason reverts to 5, VAT stays 22
        ' and the job becomes 0.
        dtr("ri_causale") = 9
        dtr("ri_codiva") = 4
        dtr("ri_commeca") = 12
        Assert.Equal(New Object() {"Assistenza", "Caldaie", "Ricavi pompe", 7001, 5, "Scarico ricambi", 22, "Aliquota 22%", 0},
                     New Object() {dtr("xx_codcena"), dtr("xx_codcfam"), dtr("xx_contropco"), dtr("ri_contoca"), dtr("ri_causale"), dtr("xx_causale"), dtr("ri_codiva"), dtr("xx_codiva"), dtr("ri_commeca")})
        Assert.Contains("|Causale inesistente", a.Eventi)
        Assert.Contains("|Cod. iva inesistente", a.Eventi)
        Assert.Contains("|Commessa inesistente", a.Eventi)
    End Sub

    <Fact>
    Public Sub UnlinkingOrUnflaggingALineAsksFirst()
        Dim a As New Avvio(DATI)
        Dim ds As DataSet = NuovaAttivita(a)
        Dim dtr As DataRow = Ricambio(ds, "VALV01", 1)
        ' Each flag is tied to a document, so clearing it asks first; the messages show year and
        ' row 0 where those fields are unset.
        dtr("ri_genimp") = "S" : dtr("ri_monumord") = 12 : dtr("ri_moanno") = 2024
        dtr("ri_scamat") = "S" : dtr("ri_mmnumdoc") = 7 : dtr("ri_mmtipork") = "B"
        dtr("ri_fatturato") = "S"
        ' NO keeps every flag at S.
        a.strRisposta = "NO"
        For Each strCol As String In {"ri_genimp", "ri_scamat", "ri_fatturato"}
            dtr(strCol) = "N"
        Next
        Assert.Equal(New Object() {"S", "S", "S"}, New Object() {dtr("ri_genimp"), dtr("ri_scamat"), dtr("ri_fatturato")})
        Assert.Contains(a.Eventi, Function(s) s.StartsWith("MSG_YESNO|") AndAlso s.Contains("(Impegno di Commessa N°12 del 2024 riga 0)."))
        Assert.Contains(a.Eventi, Function(s) s.StartsWith("MSG_YESNO|") AndAlso s.Contains("(DDT emesso N°7 del 0 riga 0)."))
        ' YES lets the change through; the count of 2 includes the earlier question that got NO.
        a.strRisposta = "YES"
        dtr("ri_fatturato") = "N"
        Assert.Equal(2, a.Eventi.FindAll(Function(s) s.StartsWith("MSG_YESNO|") AndAlso s.Contains("'Fatturato'")).Count)
        Assert.Equal("N", dtr("ri_fatturato"))
    End Sub
End Class
