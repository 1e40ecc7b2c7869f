' A quote from the call and the delivery note for goods received or returned.
Public Class OffertaDdtTest
    ' Call 1 of lead 1: model CALD01 (serial-tracked) with two serials; activity 10 with two billable lines and a billable spare part.
    Private Const CHIAMATA As String = "
UPDATE TABPECS SET tb_codtbpfarrm = 2, tb_codtbpfresm = 3;
UPDATE TABTCHI SET tb_codartri = 'RICAMBI';
UPDATE ARTICO SET ar_gestmatr = 'S' WHERE ar_codart = 'CALD01';
INSERT INTO ARTICO (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva) VALUES ('PROVA', 'VALV', 'Valvola', 'nr', 22), ('PROVA', 'RICAMBI', 'Ricambi', 'nr', 22);
INSERT INTO TABMAGA (codditt, tb_codmaga, tb_desmaga) VALUES ('PROVA', 1, 'Sede');
INSERT INTO TABCAUM (codditt, tb_codcaum, tb_descaum) VALUES ('PROVA', 5, 'Carico'), ('PROVA', 6, 'Scarico');
INSERT INTO TABTPBF (codditt, tb_codtpbf, tb_destpbf, tb_tmagazz, tb_tcaumag) VALUES ('PROVA', 2, 'Arrivo materiale', 1, 5), ('PROVA', 3, 'Reso materiale', 1, 6);
INSERT INTO NNCHIAM (codditt, op_codchia, op_datchia, op_codlead, op_codtchi, op_oggetto, op_codart) VALUES ('PROVA', 1, '2024-05-06', 1, 1, 'Caldaia ferma', 'CALD01');
INSERT INTO NNCHIMAT (codditt, cm_codchia, cm_codart, cm_matric) VALUES ('PROVA', 1, 'CALD01', 'M2'), ('PROVA', 1, 'CALD01', 'M1');
INSERT INTO ATTPREVC (codditt, ap_codattp, ap_codchia, ap_codlead, ap_codtchi, ap_codtaco, ap_oggetto, ap_unmisfa) VALUES ('PROVA', 10, 1, 1, 1, 1, 'Intervento', 'h');
INSERT INTO ATTPREVCD (codditt, apd_codattp, apd_riga, apd_tiporiga, apd_tipoadde, apd_codart, apd_quantfa, apd_prezzofa, apd_valorefa)
  VALUES ('PROVA', 10, 1, 'O', 'P', 'MANOD', 2, 40, 80), ('PROVA', 10, 2, 'V', 'P', 'VIAGGIO', 1, 30, 30);
INSERT INTO NNRICAMBI (codditt, ri_codrica, ri_codchia, ri_codattp, ri_codlead, ri_codart, ri_descr, ri_unmisfa, ri_tipoadde, ri_quantfa, ri_prezzofa, ri_valorefa)
  VALUES ('PROVA', 20, 1, 10, 1, 'VALV', 'Valvola', 'nr', 'P', 3, 15, 45);
"
    ' An open quote of lead 1, number 7 of 2024, not linked to any call.
    Private Const OFFERTA As String = "
INSERT INTO TESTOFF (codditt, td_tipork, td_anno, td_serie, td_numord, td_vers, td_codlead, td_conto, td_datdoc) VALUES ('PROVA', '!', 2024, ' ', 7, 1, 1, 10001, '2024-04-02');
INSERT INTO MOVOFF (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_vers, mo_riga, mo_codart, mo_quant, mo_prezzo, mo_valore) VALUES ('PROVA', '!', 2024, ' ', 7, 1, 1, 'CALD01', 1, 900, 900);
"
    ''' <summary>
    ''' Holds the Avvio built by Avvia; the event handler and every test read it, so Avvia must run
    ''' before anything else touches it.
    ''' </summary>
    Private a As Avvio
    ''' <summary>
    ''' The handler copies this into bNuofAnnullato when the new-quote event arrives, so a test can
    ''' set it after Avvia and before the quote call and still cancel the dialog.
    ''' </summary>
    Private bAnnulla As Boolean = False

    ''' <summary>Starts the entity as the host does, loads the service settings and opens call lCodchia.</summary>
    Private Function Avvia(Optional ByVal strDati As String = "", Optional ByVal lCodchia As Integer = 1) As DataSet
        ' The call data is always loaded and strDati is appended after it, so a test's extra
        ' statements run on the base rows; for example, UPDATE TESTOFF SET td_codchia = 1 acts on
        ' the quote that OFFERTA inserts just before it.
        a = New Avvio(CHIAMATA & strDati)
        ' The handler is attached before any call that can raise the event; without it, nobody
        ' would answer the new-quote dialog with the year, series and date.
        AddHandler a.oCle.RemoteEvent, AddressOf NuovoDocumento
        ' The service settings are read before the call is opened; CHIAMATA sets them to 2 for
        ' arrival and 3 for return, and the delivery-note test later expects those values as
        ' tm_tipobf.
        Assert.True(a.oCle.LeggiTabpecs())
        Dim ds As New DataSet
        ' The call's tables go into this DataSet, and the tests later read ATTPREVC and NNRICAMBI
        ' from the same object to see the in-memory changes made by later oCle calls.
        Assert.True(a.oCle.ApriChiamata(lCodchia, ds))
        Return ds
    End Function

    ''' <summary>The host's dialog for a new document: this year, blank series, today.</summary>
    Private Sub NuovoDocumento(ByVal sender As Object, ByRef e As NTSEventArgs)
        ' Only the new-quote prompt is answered; any other event leaves the entity's fields
        ' untouched.
        If e.TipoEvento <> "NUOVAOFFE:" Then Return
        a.oCle.nNuofAnno = Today.Year
        a.oCle.strNuofSerie = " "
        ' The date string follows the current culture's short date format.
        a.oCle.strNuofData = Today.ToShortDateString
        a.oCle.bNuofAnnullato = bAnnulla
    End Sub

    <Fact>
    Public Sub OffertaDaChiamataSavesTheBillableLinesAndMarksTheActivityQuoted()
        Dim ds As DataSet = Avvia()
        Dim nAnno, lNumord, lVers As Integer, strSerie As String = ""
        ' Code 0 asks for a quote of the whole call, and it is stored as td_codattp 0; year,
        ' series, number and revision come back through the ByRef arguments.
        Assert.True(a.oCle.OffertaDaChiamata(0, nAnno, strSerie, lNumord, lVers), a.Testo())
        ' The header links call 1 and lead 1, and it takes account 10001 from the lead; 1 is the
        ' first revision.
        Assert.Equal({"1|0|1|10001|1"}, a.Righe("SELECT td_codchia, td_codattp, td_codlead, td_conto, td_vers FROM TESTOFF WHERE td_tipork = '!' AND td_anno = @p0 AND td_numord = @p1", nAnno, lNumord))
        ' The lines follow activity order: labour 2 × 40, travel 1 × 30, then the spare part under
        ' article RICAMBI (set in TABTCHI) with quantity 3, price 15 and mo_codrica 20 pointing
        ' back to the part; rows with mo_codart 'D' are filtered out.
        Assert.Equal({"MANOD|2|40|0", "VIAGGIO|1|30|0", "RICAMBI|3|15|20"},
                     a.Righe("SELECT mo_codart, CAST(mo_quant AS INT), CAST(mo_prezzo AS INT), mo_codrica FROM MOVOFF WHERE mo_anno = @p0 AND mo_numord = @p1 AND mo_codart <> 'D' ORDER BY mo_riga", nAnno, lNumord))
        ' The in-memory activity is now marked quoted (S), and its spare part carries E.
        Assert.Equal("S", ds.Tables("ATTPREVC").Rows(0)("ap_conferm"))
        Assert.Equal("E", ds.Tables("NNRICAMBI").Rows(0)("ri_conferm"))
        ' Writing the link to the database is a separate step; the joined query below reads the
        ' stored flags.
        Assert.True(a.oCle.AggiornaAttivitaLegataOfferta(0))
        Assert.Equal({"S|E"}, a.Righe("SELECT ap_conferm, ri_conferm FROM ATTPREVC, NNRICAMBI WHERE ap_codattp = 10 AND ri_codrica = 20"))
        ' the user opens the activity, removes its spare part and tries to delete it
        Assert.True(a.oCle.AttivitApri(ds, ds.Tables("ATTPREVC").Rows(0)))
        ' The part is removed only in the activity's RICAMBI table, so the pre-delete check sees
        ' an activity that is tied to a quote.
        ds.Tables("RICAMBI").Rows(0).Delete()
        ' The refusal names the quote by number, revision 1 and year, which ties the message to
        ' the values returned by OffertaDaChiamata.
        Assert.False(a.oCle.AttivitTestPreCancella())
        Assert.Contains("nell'Offerta N° " & lNumord & " Revisione N° 1 del " & nAnno & ".", a.Testo())
    End Sub

    <Fact>
    Public Sub AWholeCallQuoteMarksTheSparePartsOfEveryActivity()
        ' This adds activity 11 with part 21 (VALV) and part 22, whose article TOLTO is not in
        ' ARTICO.
        Dim ds As DataSet = Avvia("INSERT INTO ATTPREVC (codditt, ap_codattp, ap_codchia, ap_codlead, ap_codtchi, ap_codtaco, ap_oggetto) VALUES ('PROVA', 11, 1, 1, 1, 1, 'Verifica');
INSERT INTO NNRICAMBI (codditt, ri_codrica, ri_codchia, ri_codattp, ri_codlead, ri_codart, ri_descr, ri_unmisfa, ri_tipoadde, ri_quantfa, ri_prezzofa, ri_valorefa)
  VALUES ('PROVA', 21, 1, 11, 1, 'VALV', 'Valvola', 'nr', 'P', 1, 15, 15), ('PROVA', 22, 1, 11, 1, 'TOLTO', 'Articolo tolto', 'nr', 'P', 1, 5, 5);")
        Dim nAnno, lNumord, lVers As Integer, strSerie As String = ""
        ' the part whose article is no longer in the master gives no quote line
        Assert.True(a.oCle.OffertaDaChiamata(0, nAnno, strSerie, lNumord, lVers), a.Testo())
        ' Only parts 20 and 21 become quote lines, in activity order; part 22 has no article and
        ' yields none.
        Assert.Equal({"20", "21"}, a.Righe("SELECT mo_codrica FROM MOVOFF WHERE mo_codrica <> 0 ORDER BY mo_riga"))
        ' All three parts are still marked E in memory, including the one that gave no line.
        Assert.Equal({"E", "E", "E"}, (From r As DataRow In ds.Tables("NNRICAMBI").Rows Select NTSCStr(r("ri_conferm"))).ToArray)
    End Sub

    <Fact>
    Public Sub QuotesOfTheLeadAreListedAndLinkedToTheCall()
        Dim ds As DataSet = Avvia(OFFERTA)
        ' The query lists lead 1's quotes that are not yet linked; xx_totale 900 is the single
        ' MOVOFF line of 1 × 900.
        Dim dtt As DataTable = a.oDb.OpenRecordset(a.oCle.GetQueryOfferteDaAgganciare(1))
        Assert.Equal({7, 900}, {NTSCInt(dtt.Rows(0)("td_numord")), NTSCInt(dtt.Rows(0)("xx_totale"))})
        ' The open-quote check keeps quote 7, so one row remains.
        Assert.True(a.oCle.CheckOfferteAperte(1, dtt))
        Assert.Equal(1, dtt.Rows.Count)
        ' This links activity 10 to quote 2024, blank series, number 7, revision 1.
        Assert.True(a.oCle.UpdateOfferta(10, 2024, " ", 7, 1))
        Dim dsOff As DataSet = Nothing
        Assert.True(a.oCle.GetOfferta(10, dsOff))
        Assert.Equal(7, dsOff.Tables("TESTOFF").Rows(0)("td_numord"))
        ' Activity code 0 has no linked quote, so the table comes back empty rather than the call
        ' failing.
        Assert.True(a.oCle.GetOfferta(0, dsOff))
        Assert.Equal(0, dsOff.Tables("TESTOFF").Rows.Count)
        ' The call's quotes now include the one just linked.
        Assert.True(a.oCle.GetOfferte(dsOff))
        Assert.Equal(1, dsOff.Tables("TESTOFF").Rows.Count)
        ' Once linked, quote 7 drops out of the attachable list.
        Assert.Empty(a.Righe(a.oCle.GetQueryOfferteDaAgganciare(1)))
        ' The link marks the activity quoted both in the open DataSet and in the database.
        Assert.Equal("S", ds.Tables("ATTPREVC").Rows(0)("ap_conferm"))
        Assert.Equal({"S"}, a.Righe("SELECT ap_conferm FROM ATTPREVC WHERE ap_codattp = 10"))
    End Sub

    <Fact>
    Public Sub AnOpenQuoteOfTheCallGetsANewRevisionWhenTheHostAnswersNo()
        Avvia(OFFERTA & "UPDATE TESTOFF SET td_codchia = 1;")
        ' NO answers the yes/no/cancel prompt about the call's open quote; the expected result is
        ' a new revision, not a new number.
        a.strRisposta = "NO"
        Dim nAnno, lNumord, lVers As Integer, strSerie As String = ""
        Assert.True(a.oCle.OffertaDaChiamata(0, nAnno, strSerie, lNumord, lVers), a.Testo())
        ' Year and number are reused and the revision goes from 1 to 2.
        Assert.Equal({2024, 7, 2}, {nAnno, lNumord, lVers})
        Assert.Contains("MSG_YESNOCANC|", a.Testo())
        ' The new-quote dialog is not raised, because no new number is needed.
        Assert.DoesNotContain("NUOVAOFFE:", a.Testo())
        ' Revision 1 keeps its single line; the count for revision 2 covers every MOVOFF row,
        ' including any that the first test filters out with mo_codart 'D'.
        Assert.Equal({"1|1", "2|4"}, a.Righe("SELECT td_vers, (SELECT COUNT(*) FROM MOVOFF WHERE mo_numord = td_numord AND mo_vers = td_vers) FROM TESTOFF WHERE td_numord = 7 ORDER BY td_vers"))
    End Sub

    <Fact>
    Public Sub ACallWithNothingBillableGetsNoQuote()
        ' Setting every line and part to charge type R leaves nothing with a billable type.
        Avvia("UPDATE ATTPREVCD SET apd_tipoadde = 'R'; UPDATE NNRICAMBI SET ri_tipoadde = 'R';")
        Dim nAnno, lNumord, lVers As Integer, strSerie As String = ""
        ' The call fails and writes no TESTOFF header at all.
        Assert.False(a.oCle.OffertaDaChiamata(0, nAnno, strSerie, lNumord, lVers))
        Assert.Contains("Non esistono attività da svolgere che possiedono un 'Tipo addebito' valido", a.Testo())
        Assert.Empty(a.Righe("SELECT * FROM TESTOFF"))
    End Sub

    <Fact>
    Public Sub AQuoteCancelledInTheHostsAnswerIsNotSaved()
        Dim ds As DataSet = Avvia()
        ' The flag is read when the event fires, so setting it here still cancels the dialog.
        bAnnulla = True
        Dim nAnno, lNumord, lVers As Integer, strSerie As String = ""
        Assert.False(a.oCle.OffertaDaChiamata(0, nAnno, strSerie, lNumord, lVers))
        ' The dialog was raised; the cancel leaves no header, and the activity keeps N in memory.
        Assert.Contains("NUOVAOFFE:|", a.Eventi)
        Assert.Empty(a.Righe("SELECT * FROM TESTOFF"))
        Assert.Equal("N", ds.Tables("ATTPREVC").Rows(0)("ap_conferm"))
    End Sub

    <Fact>
    Public Sub DeliveryNotesForGoodsReceivedAndReturnedCarryTheModelAndItsSerials()
        ' the account's notes are copied and its destination 2 has price list 5
        Dim ds As DataSet = Avvia("INSERT INTO CLITIPB (codditt, ctp_conto, ctp_tipobf, ctp_codpaga) VALUES ('PROVA', 10001, 2, 8), ('PROVA', 10001, 3, 9);" &
            "INSERT INTO SETTINGS (se_prog, se_sezione, se_sottosez, se_chiave, se_valore) VALUES ('BSVEBOLL', 'OPZIONI', '.', 'RiportaNote1CF', '1');" &
            "UPDATE ANAGRA SET an_note = 'Citofono 3', an_destin = 2 WHERE an_conto = 10001; INSERT INTO DESTDIV (codditt, dd_conto, dd_coddest, dd_listino) VALUES ('PROVA', 10001, 2, 5);")
        ' CLITIPB gives the account payment 8 for type 2 and 9 for type 3; RiportaNote1CF copies
        ' an_note; destination 2 gives price list 5.
        Dim nAnno, lNumdoc As Integer, strSerie As String = ""
        ' False builds the goods-received note (tm_tipork M), and True builds the return note (B).
        For Each bReso As Boolean In {False, True}
            Dim strTipo As String = If(bReso, "B", "M")
            Assert.True(a.oCle.CreaDDTPerArrivoResoMat(nAnno, strSerie, lNumdoc, bReso), a.Testo())
            ' The header takes the type from the service settings (2 or 3), the matching CLITIPB
            ' payment, call 1, the account's note and the destination's list 5.
            Assert.Equal({"10001|" & If(bReso, "3|9", "2|8") & "|1|Citofono 3|5"}, a.Righe("SELECT tm_conto, tm_tipobf, tm_codpaga, tm_codchia, tm_note, tm_listino FROM TESTMAG WHERE tm_tipork = @p0 AND tm_anno = @p1 AND tm_numdoc = @p2", strTipo, nAnno, lNumdoc))
            ' A single line carries model CALD01 with quantity 2, one per serial, in warehouse 1,
            ' with reason 5 for arrival and 6 for return, taken from TABTPBF.
            Assert.Equal({"1|CALD01|2|1|" & If(bReso, 6, 5)}, a.Righe("SELECT mm_riga, mm_codart, CAST(mm_quant AS INT), mm_magaz, mm_causale FROM MOVMAG WHERE mm_tipork = @p0 AND mm_numdoc = @p1", strTipo, lNumdoc))
            Assert.Equal({"1|1|M1", "1|2|M2"}, a.Righe("SELECT mma_riga, mma_rigaa, mma_matric FROM MOVMATR WHERE mma_tipork = @p0 AND mma_numdoc = @p1 ORDER BY mma_rigaa", strTipo, lNumdoc))
            ' The call is saved on each pass so that its flags persist.
            Assert.True(a.oCle.SalvaChiamata(ds), a.Testo())
        Next
        ' After both notes, op_rma, op_arrmat and op_restmat are all set to S.
        Assert.Equal({"S|S|S"}, a.Righe("SELECT op_rma, op_arrmat, op_restmat FROM NNCHIAM WHERE op_codchia = 1"))
    End Sub

    <Fact>
    Public Sub NoDeliveryNoteForAClosedCallOrASerialTrackedModelWithoutSerials()
        ' Call 2 is closed (status C with a closing date); call 3 is open but has no serials;
        ' Avvia opens call 2.
        Avvia("INSERT INTO NNCHIAM (codditt, op_codchia, op_datchia, op_datchiu, op_status, op_codlead, op_codart) VALUES ('PROVA', 2, '2024-05-06', '2024-05-07', 'C', 1, 'CALD01')," &
              " ('PROVA', 3, '2024-05-06', NULL, 'A', 1, 'CALD01');", 2)
        Dim nAnno, lNumdoc As Integer, strSerie As String = ""
        Assert.False(a.oCle.CreaDDTPerArrivoResoMat(nAnno, strSerie, lNumdoc, False))
        ' The double space is part of the expected message.
        Assert.Contains("Generazione documento di  carico  non possibile.", a.Testo())
        ' A fresh DataSet is enough to switch to call 3.
        Assert.True(a.oCle.ApriChiamata(3, New DataSet))
        Assert.False(a.oCle.CreaDDTPerArrivoResoMat(nAnno, strSerie, lNumdoc, False))
        Assert.Contains("Il modello indicato è gestito a matricole", a.Testo())
        ' Neither refusal writes a TESTMAG header.
        Assert.Empty(a.Righe("SELECT * FROM TESTMAG"))
    End Sub
End Class
