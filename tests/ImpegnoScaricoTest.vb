' Spare parts of an activity committed into a job-commitment order and discharged into a warehouse document.
Public Class ImpegnoScaricoTest
    ' Unloading account 20001 (type 3: warehouse 2, reason 5; agent offset 1); call 1 of lead 1 (account 10001), activity 10 with spare parts 20 and 21 on warehouse 2.
    Private Const DATI As String = "
UPDATE TABPECS SET tb_conscaric = 20001, tb_codtpbfabc = 4;
INSERT INTO TABCOVE (codditt, tb_codcove, tb_descove) VALUES ('PROVA', 4010, 'Ricavi ricambi'), ('PROVA', 4021, 'Ricavi pompe agente');
INSERT INTO TABMAGA (codditt, tb_codmaga, tb_desmaga) VALUES ('PROVA', 2, 'Furgone');
INSERT INTO TABCAUM (codditt, tb_codcaum, tb_descaum) VALUES ('PROVA', 5, 'Scarico ricambi');
INSERT INTO TABTPBF (codditt, tb_codtpbf, tb_destpbf, tb_tmagazz, tb_tcaumag) VALUES ('PROVA', 3, 'Scarico furgone', 2, 5), ('PROVA', 4, 'Addebito ricambi', 2, 5);
INSERT INTO ANAGRA (codditt, an_conto, an_descr1, an_tipo, an_codtpbf, an_agcontrop) VALUES ('PROVA', 20001, 'Scarico ricambi', 'C', 3, 1);
INSERT INTO ARTICO (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva, ar_cartric, ar_gestmatr, ar_controp, ar_contros) VALUES ('PROVA', 'VALV01', 'Valvola gas', 'nr', 22, 'VALV01A', 'N', 4010, 0),
  ('PROVA', 'POMPA', 'Pompa', 'nr', 22, 'POMPAA', 'N', 0, 4020), ('PROVA', 'VALV01A', 'Valvola gas addebitata', 'nr', 22, '', 'N', 0, 0),
  ('PROVA', 'POMPAA', 'Pompa addebitata', 'nr', 22, '', 'N', 0, 0), ('PROVA', 'SCHEDA', 'Scheda elettronica', 'nr', 22, '', 'S', 0, 0);
INSERT INTO NNCHIAM (codditt, op_codchia, op_datchia, op_codlead, op_conto, op_codtchi, op_oggetto) VALUES ('PROVA', 1, '2024-05-06', 1, 10001, 1, 'Caldaia ferma');
INSERT INTO ATTPREVC (codditt, ap_codattp, ap_codchia, ap_codlead, ap_codtchi, ap_oggetto) VALUES ('PROVA', 10, 1, 1, 1, 'Intervento');
INSERT INTO NNRICAMBI (codditt, ri_codrica, ri_codchia, ri_codattp, ri_codlead, ri_codart, ri_descr, ri_unmis, ri_codiva, ri_causale, ri_codmaga,
  ri_quant, ri_prezzo, ri_valore, ri_quantfa, ri_prezzofa, ri_valorefa) VALUES
  ('PROVA', 20, 1, 10, 1, 'VALV01', 'Valvola gas', 'nr', 22, 5, 2, 2, 18, 36, 2, 25, 50), ('PROVA', 21, 1, 10, 1, 'POMPA', 'Pompa', 'nr', 22, 5, 2, 3, 60, 180, 3, 80, 240);
"
    ' A third spare part of activity 10, serial-tracked and without serial number.
    Private Const SCHEDA As String = "
INSERT INTO NNRICAMBI (codditt, ri_codrica, ri_codchia, ri_codattp, ri_codlead, ri_codart, ri_unmis, ri_causale, ri_codmaga, ri_quant, ri_quantfa)
  VALUES ('PROVA', 22, 1, 10, 1, 'SCHEDA', 'nr', 5, 2, 1, 1);
"
    ''' <summary>
    ''' xUnit builds a new class instance for each test, so these fields hold one test's state only;
    ''' Avvia must run before anything uses them.
    ''' </summary>
    Private a As Avvio
    Private ds As DataSet

    ''' <summary>Starts the entity, loads the service settings, opens call 1 and its activity 10, and selects every spare part.</summary>
    Private Sub Avvia(Optional ByVal strDati As String = "")
        ' The handler is attached before any other call, so every NUOVAOFFE: and NUOVONUOS: event
        ' the entity raises is answered by NuovoDocumento.
        a = New Avvio(DATI & strDati)
        AddHandler a.oCle.RemoteEvent, AddressOf NuovoDocumento
        ' Settings and the unloading account are read before the call is opened; DATI sets
        ' tb_conscaric to 20001 and tb_codtpbfabc to 4.
        Assert.True(a.oCle.LeggiTabpecs())
        Assert.True(a.oCle.LeggiContoScarico())
        ds = New DataSet
        Assert.True(a.oCle.ApriChiamata(1, ds))
        Assert.True(a.oCle.AttivitApri(ds, ds.Tables("ATTPREVC").Rows(0)))
        ' Every spare part of activity 10 starts selected, and nStato is set to 1 after that.
        Seleziona("S")
        a.oCle.nStato = 1
    End Sub

    Private Sub Seleziona(ByVal strSel As String)
        For Each dtr As DataRow In ds.Tables("RICAMBI").Rows
            ' Every RICAMBI row gets the same value in xx_seleziona.
            dtr("xx_seleziona") = strSel
        Next
    End Sub

    ''' <summary>The host's dialogs for a new order (this year, no series, today) and a new document (Z to discharge, B to charge).</summary>
    Private Sub NuovoDocumento(ByVal sender As Object, ByRef e As NTSEventArgs)
        ' The answers are written onto the entity's fields; other event types are left unanswered.
        Select Case e.TipoEvento
            Case "NUOVAOFFE:"
                a.oCle.nNuofAnno = Today.Year
                ' The series is a single space, the same one the tests use when they insert a
                ' blocking TESTORD or TESTMAG row.
                a.oCle.strNuofSerie = " "
                a.oCle.strNuofData = Today.ToShortDateString
                a.oCle.bNuofAnnullato = False
            Case "NUOVONUOS:"
                ' A message of "*" asks for the charge document, type B; any other message gets
                ' type Z.
                a.oCle.strNuosTipork = If(e.Message = "*", "B", "Z")
                a.oCle.nNuosAnno = Today.Year
                a.oCle.strNuosSerie = " "
                a.oCle.strNuosData = Today.ToShortDateString
                a.oCle.bNuosAnnullato = False
        End Select
    End Sub

    Private Function Ricambi(ByVal ParamArray aCol() As String) As String()
        Dim aRighe As New List(Of String)
        ' Rows are sorted by ri_codrica, so parts 20, 21 and 22 always compare in that order; each
        ' becomes its listed columns joined by "|".
        For Each dtr As DataRow In ds.Tables("RICAMBI").Select("", "ri_codrica")
            Dim aVal As New List(Of String)
            For Each strCol As String In aCol
                aVal.Add(NTSCStr(dtr(strCol)))
            Next
            aRighe.Add(String.Join("|", aVal))
        Next
        Return aRighe.ToArray
    End Function

    <Fact>
    Public Sub ImpegnaRicambiMakesOneCommitmentOrderAndSkipsThePartsOnTheSecondRun()
        Avvia()
        Dim nAnno, lNumord As Integer, strSerie As String = ""
        ' The entity's messages serve as the failure text, so a refusal shows its reason.
        Assert.True(a.oCle.ImpegnaRicambi(nAnno, strSerie, lNumord), a.Testo())
        Assert.Equal(Today.Year, nAnno)
        ' The order has type '#', the unloading account 20001 with its an_codtpbf 3, call 1 and
        ' activity 10.
        Assert.Equal({"20001|3|1|10"}, a.Righe("SELECT td_conto, td_tipobf, td_codchia, td_codattp FROM TESTORD WHERE td_tipork = '#' AND td_anno = @p0 AND td_numord = @p1", nAnno, lNumord))
        ' counter-entries from the articles, with the account's agent offset when that one exists (4020 + 1)
        Assert.Equal({"1|VALV01|2|2|4010", "2|POMPA|3|2|4021"}, a.Righe("SELECT mo_riga, mo_codart, CAST(mo_quant AS INT), mo_magaz, mo_controp FROM MOVORD WHERE mo_tipork = '#' AND mo_numord = @p0 ORDER BY mo_riga", lNumord))
        ' The commitment key is flag S, type '#', year and number; order rows 1 and 2 follow parts
        ' 20 and 21.
        Dim strKey As String = "S|#|" & nAnno & "|" & lNumord
        Assert.Equal({strKey & "|1", strKey & "|2"}, Ricambi("ri_genimp", "ri_motipork", "ri_moanno", "ri_monumord", "ri_moriga"))
        ' The same links are in the grid rows and in NNRICAMBI.
        Assert.Equal({strKey & "|1", strKey & "|2"}, a.Righe("SELECT ri_genimp, ri_motipork, ri_moanno, ri_monumord, ri_moriga FROM NNRICAMBI ORDER BY ri_codrica"))

        ' Messages are cleared so that the checks below see only the second run.
        a.Eventi.Clear()
        ' Both parts already carry a commitment, so the second run is refused, names the existing
        ' order and adds no TESTORD.
        Assert.False(a.oCle.ImpegnaRicambi(nAnno, strSerie, lNumord))
        Assert.Contains("Per l'articolo 'POMPA' è già stato generato:" & vbCrLf & " . Impegno di commessa n. " & lNumord & " del " & nAnno, a.Testo())
        Assert.Contains("NON impegnate e NON scaricate per la generazione degli impegni", a.Testo())
        Assert.Equal(1, a.Righe("SELECT td_numord FROM TESTORD").Length)
    End Sub

    <Fact>
    Public Sub ImpegnaRicambiRefusesNoSelectionAndSerialTrackedParts()
        Avvia(SCHEDA)
        Dim nAnno, lNumord As Integer, strSerie As String = ""
        Seleziona("N")
        ' With nothing selected, the run stops before any order is made.
        Assert.False(a.oCle.ImpegnaRicambi(nAnno, strSerie, lNumord))
        Assert.Contains("Non sono state selezionate righe dalle quali generare impegni.", a.Testo())
        Seleziona("S")
        ' SCHEDA has ar_gestmatr 'S', so it is refused.
        Assert.False(a.oCle.ImpegnaRicambi(nAnno, strSerie, lNumord))
        Assert.Contains("L'articolo indicato SCHEDA gestito a matricole non può essere impegnato.", a.Testo())
        ' an order with the number the series gives already exists: the save fails and the links are undone
        a.oDb.Execute("INSERT INTO TESTORD (codditt, td_tipork, td_anno, td_serie, td_numord) VALUES ('PROVA', '#', @p0, ' ', 1)", Today.Year)
        ' With SCHEDA deselected, the two other parts are valid, but the order number is already
        ' taken.
        ds.Tables("RICAMBI").Select("ri_codart = 'SCHEDA'")(0)("xx_seleziona") = "N"
        ' The failed save leaves no MOVORD row, ri_genimp back at N and the links at 0, both in
        ' the grid and in the table.
        Assert.False(a.oCle.ImpegnaRicambi(nAnno, strSerie, lNumord))
        Assert.Contains("Non sono state inserite righe valide.", a.Testo())
        Assert.Equal(1, a.Righe("SELECT td_numord FROM TESTORD").Length)
        Assert.Empty(a.Righe("SELECT mo_numord FROM MOVORD"))
        Assert.Equal({"N|0|0", "N|0|0", "N|0|0"}, Ricambi("ri_genimp", "ri_monumord", "ri_moriga"))
        Assert.Equal({"N|0", "N|0", "N|0"}, a.Righe("SELECT ri_genimp, ri_monumord FROM NNRICAMBI ORDER BY ri_codrica"))
        ' No yes/no question was raised along the way.
        Assert.DoesNotContain("MSG_YESNO", a.Testo())
    End Sub

    <Fact>
    Public Sub ScaricaRicambiDischargesThePartsThenChargesTheirReplacements()
        ' Customer 10001 gets destination 2 with list 5, agent 3 and class 1, and POMPAA gets
        ' class 7. Agent 3 earns 5% for classes 0/0 and 2.50 per unit for classes 1/7.
        Avvia("UPDATE ANAGRA SET an_destin = 2, an_agente = 3, an_claprov = 1 WHERE an_conto = 10001; INSERT INTO DESTDIV (codditt, dd_conto, dd_coddest, dd_listino) VALUES ('PROVA', 10001, 2, 5);" &
              "UPDATE ARTICO SET ar_claprov = 7 WHERE ar_codart = 'POMPAA';" &
              "INSERT INTO PROVVIGIONI (codditt, pv_codage, pv_clpran, pv_clprar, pv_provv, pv_vprovv) VALUES ('PROVA', 3, 0, 0, 5, 0), ('PROVA', 3, 1, 7, 0, 2.5);")
        Dim strTipork As String = "", nAnno, lNumdoc As Integer, strSerie As String = ""
        ' False asks for the discharge, which NuovoDocumento answers with type Z.
        Assert.True(a.oCle.ScaricaRicambi(strTipork, nAnno, strSerie, lNumdoc, False), a.Testo())
        Assert.Equal("Z", strTipork)
        ' The document is on the unloading account 20001, its type 3 and call 1.
        Assert.Equal({"20001|3|1"}, a.Righe("SELECT tm_conto, tm_tipobf, tm_codchia FROM TESTMAG WHERE tm_tipork = 'Z' AND tm_anno = @p0 AND tm_numdoc = @p1", nAnno, lNumdoc))
        Assert.Equal({"1|VALV01|2|2", "2|POMPA|3|2"}, a.Righe("SELECT mm_riga, mm_codart, CAST(mm_quant AS INT), mm_magaz FROM MOVMAG WHERE mm_tipork = 'Z' AND mm_numdoc = @p0 ORDER BY mm_riga", lNumdoc))
        ' The discharge key is ri_scamat S, type Z, year, number and row.
        Dim strKey As String = "S|Z|" & nAnno & "|" & lNumdoc
        Assert.Equal({strKey & "|1", strKey & "|2"}, Ricambi("ri_scamat", "ri_mmtipork", "ri_mmanno", "ri_mmnumdoc", "ri_mmriga"))
        Assert.Equal({strKey & "|1", strKey & "|2"}, a.Righe("SELECT ri_scamat, ri_mmtipork, ri_mmanno, ri_mmnumdoc, ri_mmriga FROM NNRICAMBI ORDER BY ri_codrica"))

        Dim strTipoA As String = "", nAnnoA, lNumdocA As Integer, strSerieA As String = ""
        ' True asks for the charge, type B, to the call's customer, with tm_tipobf 4 from
        ' tb_codtpbfabc.
        Assert.True(a.oCle.ScaricaRicambi(strTipoA, nAnnoA, strSerieA, lNumdocA, True), a.Testo())
        ' the customer's destination 2 gives its price list 5
        Assert.Equal({"B|10001|4|2|5"}, a.Righe("SELECT tm_tipork, tm_conto, tm_tipobf, tm_coddest, tm_listino FROM TESTMAG WHERE tm_tipork = @p0 AND tm_numdoc = @p1", strTipoA, lNumdocA))
        ' The replacement articles VALV01A and POMPAA take the parts' quantities and their billed
        ' prices 25 and 80.
        Assert.Equal({"VALV01A|2|25", "POMPAA|3|80"}, a.Righe("SELECT mm_codart, CAST(mm_quant AS INT), CAST(mm_prezzo AS INT) FROM MOVMAG WHERE mm_tipork = 'B' AND mm_numdoc = @p0 ORDER BY mm_riga", lNumdocA))
        ' the agent's commission: a percentage of 5 for the first part; 2,50 for each of the 3 of the second, 7,50
        Assert.Equal({"N|5|0", "S|2,5|7,5"}, a.Righe("SELECT mm_ricimp, mm_provv, mm_vprovv FROM MOVMAG WHERE mm_tipork = 'B' ORDER BY mm_riga"))
        ' The charge links go to the columns ending in f, apart from the discharge links.
        Dim strKeyA As String = "S|B|" & nAnnoA & "|" & lNumdocA
        Assert.Equal({strKeyA & "|1", strKeyA & "|2"}, Ricambi("ri_fatturato", "ri_mmtiporkf", "ri_mmannof", "ri_mmnumdocf", "ri_mmrigaf"))
    End Sub

    <Fact>
    Public Sub AChargeStoppedByAReplacementInAnotherUnitLeavesNoPartCharged()
        ' POMPAA moves to kg while POMPA stays in nr.
        Avvia("UPDATE ARTICO SET ar_unmis = 'kg' WHERE ar_codart = 'POMPAA';")
        Dim strTipork As String = "", nAnno, lNumdoc As Integer, strSerie As String = ""
        Assert.True(a.oCle.ScaricaRicambi(strTipork, nAnno, strSerie, lNumdoc, False), a.Testo())
        ' The charge is refused on the unit mismatch, and VALV01 is not charged either: no flag
        ' and no B document.
        Assert.False(a.oCle.ScaricaRicambi(strTipork, nAnno, strSerie, lNumdoc, True))
        Assert.Contains("possiede i seguenti campi con valore diverso rispetto all'articolo scaricato 'POMPA'", a.Testo())
        Assert.Equal({"N|0", "N|0"}, Ricambi("ri_fatturato", "ri_mmnumdocf"))
        Assert.Equal({"N|0", "N|0"}, a.Righe("SELECT ri_fatturato, ri_mmnumdocf FROM NNRICAMBI ORDER BY ri_codrica"))
        Assert.Empty(a.Righe("SELECT tm_numdoc FROM TESTMAG WHERE tm_tipork = 'B'"))
    End Sub

    <Fact>
    Public Sub ScaricaRicambiRefusesSerialPartsWithoutSerialAlreadyDischargedPartsAndPartsWithoutReplacement()
        Avvia(SCHEDA & "UPDATE ARTICO SET ar_cartric = '' WHERE ar_codart = 'POMPA';")
        Dim strTipork As String = "", nAnno, lNumdoc As Integer, strSerie As String = ""
        ' SCHEDA has no serial, so nothing is written.
        Assert.False(a.oCle.ScaricaRicambi(strTipork, nAnno, strSerie, lNumdoc, False))
        Assert.Contains("L'articolo indicato 'SCHEDA' gestito a matricole deve essere specificata una matricola valida.", a.Testo())
        Assert.Empty(a.Righe("SELECT tm_numdoc FROM TESTMAG"))

        ' the user types the serial number; a document with the series' next number already exists: the save fails and the marks are undone
        ds.Tables("RICAMBI").Select("ri_codart = 'SCHEDA'")(0)("ri_matric") = "S123"
        ' A Z document of this year, series " " and number 1 makes the save fail.
        a.oDb.Execute("INSERT INTO TESTMAG (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc) VALUES ('PROVA', 'Z', @p0, ' ', 1)", Today.Year)
        Assert.False(a.oCle.ScaricaRicambi(strTipork, nAnno, strSerie, lNumdoc, False))
        Assert.Contains("Non sono state inserite righe valide.", a.Testo())
        ' All three parts stay unmarked, in the grid and in the table.
        Assert.Equal({"N|0", "N|0", "N|0"}, Ricambi("ri_scamat", "ri_mmnumdoc"))
        Assert.Equal({"N|0", "N|0", "N|0"}, a.Righe("SELECT ri_scamat, ri_mmnumdoc FROM NNRICAMBI ORDER BY ri_codrica"))
        Assert.DoesNotContain("MSG_YESNO", a.Testo())
        ' The blocking document is removed so that the next run succeeds.
        a.oDb.Execute("DELETE FROM TESTMAG")

        Assert.True(a.oCle.ScaricaRicambi(strTipork, nAnno, strSerie, lNumdoc, False), a.Testo())
        ' Serial S123 goes into MOVMATR on row 3, the row of SCHEDA.
        Assert.Equal({"3|S123|1"}, a.Righe("SELECT mma_riga, mma_matric, CAST(mma_quant AS INT) FROM MOVMATR WHERE mma_tipork = 'Z' AND mma_numdoc = @p0", lNumdoc))
        a.Eventi.Clear()
        ' The parts are already discharged, so a second discharge is refused and names the
        ' document.
        Assert.False(a.oCle.ScaricaRicambi(strTipork, nAnno, strSerie, lNumdoc, False))
        Assert.Contains("Per l'articolo 'VALV01' è già stato generato:" & vbCrLf & " . Bolla di movimentazione interna n. " & lNumdoc & " del " & nAnno, a.Testo())
        Assert.Contains("NON scaricate per la generazione degli scarichi.", a.Testo())

        Assert.False(a.oCle.ScaricaRicambi(strTipork, nAnno, strSerie, lNumdoc, True))
        ' the second part has no replacement article: the run stops and the first part is not left charged
        Assert.Contains("nell'anagrafica articolo 'POMPA' non è stato specificato il cod articolo per 'Ricambio'", a.Testo())
        ' Only the Z document exists, because no B document was kept.
        Assert.Equal(1, a.Righe("SELECT tm_numdoc FROM TESTMAG").Length)
        Assert.Equal({"N|0", "N|0", "N|0"}, Ricambi("ri_fatturato", "ri_mmnumdocf"))
        Assert.Equal({"N|0", "N|0", "N|0"}, a.Righe("SELECT ri_fatturato, ri_mmnumdocf FROM NNRICAMBI ORDER BY ri_codrica"))
    End Sub
End Class
