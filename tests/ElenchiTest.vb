' Serials of a call, screen lists and lookups, SQL texts for the host, calendar, job order, labels.
Public Class ElenchiTest
    ''' <summary>
    ''' M1 and M2 sit on account 10001 and lead 1, with production serials P-1 and P-2. M9 sits on
    ''' account 10003 and lead 3, with no production serial and no note.
    ''' </summary>
    Private Const Dati As String =
        "INSERT INTO ANAGRA (codditt, an_conto, an_descr1, an_tipo) VALUES ('PROVA', 10003, 'Verdi snc', 'C');" &
        "INSERT INTO LEADS (codditt, le_codlead, le_descr1, le_citta, le_conto, le_codzona) VALUES ('PROVA', 3, 'Verdi snc', 'Padova', 10003, 5);" &
        "INSERT INTO ARTICO (codditt, ar_codart, ar_descr, ar_unmis, ar_gestmatr) VALUES ('PROVA', 'POMPA', 'Pompa di calore', 'nr', 'S');" &
        "INSERT INTO NNMATRICS (codditt, rl_codart, rl_matric, rl_matrprod, rl_conto, rl_codlead, rl_note) VALUES ('PROVA', 'CALD01', 'M1', 'P-1', 10001, 1, 'cucina');" &
        "INSERT INTO NNMATRICS (codditt, rl_codart, rl_matric, rl_matrprod, rl_conto, rl_codlead, rl_note) VALUES ('PROVA', 'POMPA', 'M2', 'P-2', 10001, 1, 'esterno');" &
        "INSERT INTO NNMATRICS (codditt, rl_codart, rl_matric, rl_conto, rl_codlead) VALUES ('PROVA', 'CALD01', 'M9', 10003, 3);"

    ''' <summary>A new call of the lead, saved as the host saves it; with a planned activity when asked. Returns its code.</summary>
    Private Shared Function NuovaChiamata(ByVal a As Avvio, ByVal lLead As Integer, Optional ByVal bAttivita As Boolean = False, Optional ByRef ds As DataSet = Nothing) As Integer
        ' The ByRef data set is replaced, so the caller receives the tables of the new call.
        ds = New DataSet
        a.oCle.strEditMode = "I"
        ' With edit mode "I", code -1 opens a new call whose single NNCHIAM row is filled below.
        Assert.True(a.oCle.ApriChiamata(-1, ds))
        Dim dtr As DataRow = ds.Tables("NNCHIAM").Rows(0)
        dtr("op_codlead") = lLead
        dtr("op_oggetto") = "Guasto"
        dtr("op_codtchi") = 1
        dtr("op_prior") = 1
        ' When asked, a planned activity is created and saved before the call itself is saved.
        If bAttivita Then
            a.oCle.AttivitNuovo(ds)
            Assert.True(a.oCle.AttivitSalva(False))
        End If
        ' The call code is read from the same row after the save; the edit mode goes back to "N"
        ' for the rest of the test.
        Assert.True(a.oCle.SalvaChiamata(ds))
        a.oCle.strEditMode = "N"
        Return NTSCInt(dtr("op_codchia"))
    End Function

    ''' <summary>The rows of dtt as "col1/col2…" joined by ",".</summary>
    Private Shared Function Righe(ByVal dtt As DataTable, ByVal ParamArray aCol() As String) As String
        ' Each row's listed columns are turned into strings with NTSCStr and joined by "/", and
        ' the rows are joined by ","; an empty table gives "".
        Return String.Join(",", dtt.Rows.Cast(Of DataRow).Select(Function(dtr) String.Join("/", aCol.Select(Function(c) NTSCStr(dtr(c))))))
    End Function

    <Fact>
    Public Sub SerialiImportatiSonoSalvatiConLaChiamata()
        Dim a As New Avvio(Dati)
        Dim ds As DataSet = Nothing
        Dim lCodchia As Integer = NuovaChiamata(a, 1, False, ds)
        Dim dsM As DataSet = Nothing
        Assert.True(a.oCle.GetMatricole(dsM, ""))
        ' The selection column is added by the test itself, and only M1 is marked "S" before
        ' ImportaMatricole.
        dsM.Tables("NNMATRICS").Columns.Add("xx_seleziona", GetType(String))
        dsM.Tables("NNMATRICS").Select("rl_matric = 'M1'")(0)("xx_seleziona") = "S"
        Assert.True(a.oCle.ImportaMatricole(dsM))
        Dim dtrM2 As DataRow = dsM.Tables("NNMATRICS").Select("rl_matric = 'M2'")(0)
        ' M2 is inserted twice, yet NNCHIMAT ends with two rows, M1 and M2, so the repeat adds
        ' nothing.
        Assert.True(a.oCle.InsertTtnnchimat(dtrM2))
        Assert.True(a.oCle.InsertTtnnchimat(dtrM2))
        Assert.Equal(2, ds.Tables("NNCHIMAT").Rows.Count)
        Assert.True(a.oCle.SalvaChiamata(ds))

        ds = New DataSet
        ' Reopened from the database, each row carries the article description, the operator name
        ' "test" and the call code.
        Assert.True(a.oCle.ApriChiamata(lCodchia, ds))
        Assert.Equal("CALD01/M1/cucina/Caldaia murale/test/" & lCodchia & ",POMPA/M2/esterno/Pompa di calore/test/" & lCodchia,
                     Righe(ds.Tables("NNCHIMAT"), "cm_codart", "cm_matric", "cm_note", "xx_codart", "cm_opnome", "cm_codchia"))
    End Sub

    <Fact>
    Public Sub SerialeDigitatoDueVolteNellaGrigliaRifiutato()
        Dim a As New Avvio(Dati)
        Dim ds As DataSet = Nothing
        Dim lCodchia As Integer = NuovaChiamata(a, 1, False, ds)
        Dim dtt As DataTable = ds.Tables("NNCHIMAT")
        ' An empty row is added, as a user starts one in the grid.
        Dim dtr As DataRow = dtt.Rows.Add(New Object() {})
        ' An unknown article is refused with its message, and the cell is cleared.
        dtr("cm_codart") = "NESSUNO"
        Assert.Contains("|Articolo inesistente", a.Eventi)
        Assert.Equal("", NTSCStr(dtr("cm_codart")))
        ' A row with no article cannot be saved and gives the mandatory-article message.
        Assert.False(a.oCle.DchiSalva(False))
        Assert.Contains("|Articolo obbligatorio.", a.Eventi)
        dtr("cm_codart") = "CALD01"
        dtr("cm_matric") = "M1"
        Assert.Equal("Caldaia murale", dtr("xx_codart"))
        ' Typing the serial raises a GRIAGG event that names the table and the column, joined by
        ' §.
        Assert.Contains("GRIAGG|NNCHIMAT§cm_matric", a.Eventi)
        Assert.True(a.oCle.DchiSalva(False))

        ' A second row with the same article and serial is refused on save as a duplicate.
        Dim dtr2 As DataRow = dtt.Rows.Add(New Object() {})
        dtr2("cm_codart") = "CALD01"
        dtr2("cm_matric") = "M1"
        Assert.False(a.oCle.DchiSalva(False))
        Assert.Contains("|Esiste gia una riga con le stesse caratteristiche", a.Eventi)
        ' DchiRipristina with 1 and an empty filter drops the unsaved duplicate, leaving one row
        ' to save and reopen.
        Assert.True(a.oCle.DchiRipristina(1, ""))
        Assert.Equal(1, dtt.Rows.Count)
        Assert.True(a.oCle.SalvaChiamata(ds))
        Assert.True(a.oCle.ApriChiamata(lCodchia, ds))
        Assert.Equal("CALD01/M1", Righe(ds.Tables("NNCHIMAT"), "cm_codart", "cm_matric"))
    End Sub

    <Fact>
    Public Sub RicercheNelRegistroMatricole()
        Dim a As New Avvio(Dati & "INSERT INTO ANAEXT2 (codditt, ae2_codart, ae2_matric, ae2_note) VALUES ('PROVA', 'POMPA', 'M2', 'dichiarata');")
        Dim dtt As DataTable = Nothing
        ' Production serial P-2 leads to the row of M2.
        Assert.True(a.oCle.RitornaNNMATRICSDaMatricola(1, "P-2", "", dtt))
        Assert.Equal("M2", dtt.Rows(0)("rl_matric"))
        ' In Dati, M2 belongs to POMPA, so looking it up with CALD01 finds nothing.
        Assert.False(a.oCle.RitornaNNMATRICSDaMatricola(0, "M2", "CALD01", dtt))
        Dim strCodart As String = "", strMatric As String = "", strMatrprod As String = ""
        ' P-1 gives back CALD01 and M1, and POMPA/M2 gives back P-2. With 3 in place of 1, P-1 is
        ' not found; Dati puts it on the row of lead 1.
        Assert.True(a.oCle.SelezionaCodartMatricDaMatrprod(1, "P-1", strCodart, strMatric))
        Assert.Equal("CALD01/M1", strCodart & "/" & strMatric)
        Assert.True(a.oCle.SelezionaMatrprodDaCodartMatric(1, "POMPA", "M2", strMatrprod))
        Assert.Equal("P-2", strMatrprod)
        Assert.False(a.oCle.SelezionaCodartMatricDaMatrprod(3, "P-1", strCodart, strMatric))

        ' Article and serial are set before VdmgApri, which hands back the same data set it keeps
        ' in dsVdmgShared.
        a.oCle.strVdmgCodart = "POMPA"
        a.oCle.strVdmgMatric = "M2"
        Dim dsV As DataSet = Nothing
        Assert.True(a.oCle.VdmgApri("PROVA", dsV))
        Assert.Same(dsV, a.oCle.dsVdmgShared)
        Assert.Equal("esterno", dsV.Tables("NNMATRICS").Rows(0)("rl_note"))
        ' Reloading gives the single POMPA/M2 row, and ANAEXT2 adds its note.
        Assert.True(a.oCle.VdmgGetNnmatrics(dsV))
        Assert.Equal(1, dsV.Tables("NNMATRICS").Rows.Count)
        Assert.True(a.oCle.GetAnaext2(dsV))
        Assert.Equal("dichiarata", dsV.Tables("ANAEXT2").Rows(0)("ae2_note"))
    End Sub

    <Fact>
    Public Sub ElencoChiamateFiltratoPerLeadEDate()
        ' Call 900 and its activity are dated 2020, on lead 1 with status A.
        Dim a As New Avvio(Dati & "INSERT INTO NNCHIAM (codditt, op_codchia, op_codlead, op_datchia, op_status) VALUES ('PROVA', 900, 1, '2020-01-10', 'A');" &
                           "INSERT INTO ATTPREVC (codditt, ap_codattp, ap_codchia, ap_codlead, ap_dataprev) VALUES ('PROVA', 900, 900, 1, '2020-01-10');")
        a.oCle.lCodorgaoperat = 1
        Dim l1 As Integer = NuovaChiamata(a, 1, True)
        Dim l2 As Integer = NuovaChiamata(a, 1, True)
        ' l1 and l2 are calls of lead 1 and l3 is a call of lead 3. The filter on today below
        ' finds the first two, so their activities carry today's date.
        Dim l3 As Integer = NuovaChiamata(a, 3, True)
        Dim strOggi As String = Date.Today.ToShortDateString
        Dim ds As DataSet = Nothing
        ' From today to today with 1 in the fifth place, call 900 (dated 2020) and l3 (lead 3) are
        ' left out.
        Assert.True(a.oCle.GetDataGriFilt(strOggi, strOggi, 0, 0, 1, "", 0, 0, ds))
        Assert.Equal(l1 & "," & l2, Righe(ds.Tables("ATTPREVC"), "ap_codchia"))
        ' With no dates, 3 in the fifth place and 5 in the seventh, only l3 remains; its lead has
        ' le_codzona 5, and the row carries the lead's description.
        Assert.True(a.oCle.GetDataGriFilt("", "", 1, 1, 3, "A", 5, 1, ds))
        Assert.Equal(l3 & "/Verdi snc", Righe(ds.Tables("ATTPREVC"), "ap_codchia", "xx_codlead"))
        ' The full list holds all four calls, 900 among them, in the order the expected string
        ' fixes.
        Assert.True(a.oCle.ApriElencoChiamate(ds))
        Assert.Equal("900/Rossi Impianti srl," & l3 & "/Verdi snc," & l2 & "/Rossi Impianti srl," & l1 & "/Rossi Impianti srl", Righe(ds.Tables("NNCHIAM"), "op_codchia", "xx_codlead"))

        ' With nCodiceChiamata set to l3, the activity list and RitornaAttprevcDaChiamata agree on
        ' its single activity, and one activity is still to be done.
        a.oCle.nCodiceChiamata = l3
        Assert.True(a.oCle.ApriElencoAttprevc(ds))
        Assert.Equal(Righe(ds.Tables("ATTPREVC"), "ap_codattp"), a.oCle.RitornaAttprevcDaChiamata(l3).ToString)
        Assert.Equal(1, a.oCle.AttivitaDaSvolgere(l3))
        Dim dtt As DataTable = Nothing
        ' Lead 3 has an open call, l3, which is returned in dtt.
        Assert.True(a.oCle.CheckEsistenzaChiamataAperta(3, "", "", 1, dtt))
        Assert.Equal(l3.ToString, Righe(dtt, "op_codchia"))
    End Sub

    <Fact>
    Public Sub FiltroSenzaCorrispondenzeDaElencoVuoto()
        Dim a As New Avvio(Dati)
        a.oCle.lCodorgaoperat = 1
        Dim l1 As Integer = NuovaChiamata(a, 1, True)
        Dim ds As DataSet = Nothing
        ' The one activity matches these values, so each pass of the loop below changes only one
        ' of them to a value it lacks.
        Assert.True(a.oCle.GetDataGriFilt("", "", 1, 1, 1, "A", 0, 1, ds))
        Assert.Equal(1, ds.Tables("ATTPREVC").Rows.Count)
        ' each filter on its own, with a value no activity has
        For Each strFiltro As String In {"01/01/2001|31/12/2001|0|0|0||0|0", "||2|0|0||0|0", "||0|2|0||0|0", "||0|0|3||0|0", "||0|0|0|C|0|0", "||0|0|0||5|0", "||0|0|0||0|2"}
            ' Each string holds the eight arguments in order, split on "|"; an empty field is
            ' passed as "" for a date or text argument.
            Dim f() As String = strFiltro.Split("|"c)
            Assert.True(a.oCle.GetDataGriFilt(f(0), f(1), CInt(f(2)), CInt(f(3)), CInt(f(4)), f(5), CInt(f(6)), CInt(f(7)), ds))
            Assert.Equal(0, ds.Tables("ATTPREVC").Rows.Count)
        Next
        ' No planned activity is found for l1 + 1, and the result is 0.
        Assert.Equal(0, a.oCle.RitornaAttprevcDaChiamata(l1 + 1))
        Dim dtt As DataTable = Nothing
        ' The check fails yet still returns a table, empty rather than Nothing, so its Rows.Count
        ' can be read.
        Assert.False(a.oCle.CheckEsistenzaChiamataAperta(1, "", "", 2, dtt))
        Assert.Equal(0, dtt.Rows.Count)
    End Sub

    <Fact>
    Public Sub RicercheDiLeadContoEContratto()
        Dim a As New Avvio(Dati & "INSERT INTO TABANAZ (codditt, tb_desanaz, tb_escomp) VALUES ('PROVA', 'Prova srl', 2024);" &
                           "INSERT INTO NNCONSTRAS (codditt, ncs_numcontr, ncs_riga, ncs_codart, ncs_matric) VALUES ('PROVA', 7, 1, 'CALD01', 'M1');" &
                           "INSERT INTO NNPREPAG (codditt, nnp_numprep, nnp_descr, nnp_conto) VALUES ('PROVA', 5, 'Pacchetto 10 ore', 10001);" &
                           "INSERT INTO NNMODRICH (codditt, mr_codart, mr_codtaco, mr_riga, mr_descr) VALUES ('PROVA', 'CALD01', 1, 1, 'Modello caldaia');")
        Dim ds As DataSet = Nothing
        ' The lead is fetched by a code passed as a string.
        Assert.True(a.oCle.GetLeads("3", ds))
        Assert.Equal("Padova", ds.Tables("LEADS").Rows(0)("le_citta"))
        ' Account 10003 gives lead 3, whose le_conto it is; an account with no lead gives 0.
        Assert.Equal(3, a.oCle.CercaLead("C", 10003, 0))
        Assert.Equal(0, a.oCle.CercaLead("C", 99999, 0))
        Dim dtt As DataTable = Nothing
        ' A template LEADS row holds the search text; "rossi" in lower case finds lead 1 only.
        Dim dtrT As DataRow = ds.Tables("LEADS").NewRow
        dtrT("le_descr1") = "rossi"
        Assert.True(a.oCle.RitornaLeads(dtrT, dtt))
        Assert.Equal("1", Righe(dtt, "le_codlead"))
        ' The string "3" gives account 10003, which is le_conto of lead 3.
        Assert.True(a.oCle.GetConto("3", ds))
        Assert.Equal(10003, NTSCInt(ds.Tables("ANAGRA").Rows(0)("an_conto")))
        Assert.True(a.oCle.GetTabanaz(ds))
        Assert.Equal(2024, NTSCInt(ds.Tables("TABANAZ").Rows(0)("tb_escomp")))
        ' Contract 7, prepaid package 5 and the request model of CALD01 with code 1 are each read
        ' back by their key.
        Assert.True(a.oCle.GetNnconstras("7", ds))
        Assert.Equal("M1", ds.Tables("NNCONSTRAS").Rows(0)("ncs_matric"))
        Assert.True(a.oCle.GetNnprepag(5, ds))
        Assert.Equal("Pacchetto 10 ore", ds.Tables("NNPREPAG").Rows(0)("nnp_descr"))
        Assert.True(a.oCle.GetModRich("CALD01", 1, ds))
        Assert.Equal("Modello caldaia", ds.Tables("NNMODRICH").Rows(0)("mr_descr"))
    End Sub

    <Fact>
    Public Sub LeQueryRestituiteGiranoSulDatabase()
        Dim a As New Avvio(Dati)
        Dim ds As DataSet = Nothing
        Dim lCodchia As Integer = NuovaChiamata(a, 1, True, ds)
        ' CALD01/M1 is put on the open call's grid without being saved.
        ds.Tables("NNCHIMAT").Rows.Add(New Object() {})("cm_codart") = "CALD01"
        ds.Tables("NNCHIMAT").Rows(0)("cm_matric") = "M1"
        ' Compared with the next query on the same account, M1 is left out while it sits on the
        ' open call's grid.
        Assert.Equal("M2/POMPA", Righe(a.oDb.OpenRecordset(a.oCle.GetQuerySelezMatricole(10001, 0, "")), "rl_matric", "rl_codart"))
        Assert.Equal("M1/CALD01,M2/POMPA", Righe(a.oDb.OpenRecordset(a.oCle.GetQueryMatricoleFromContoCoddestcodart(10001, 0, "")), "rl_matric", "rl_codart"))
        ' Account 10003 together with article CALD01 gives only M9.
        Assert.Equal("M9/CALD01", Righe(a.oDb.OpenRecordset(a.oCle.GetQueryMatricoleFromContoCoddestcodart(10003, 0, "CALD01")), "rl_matric", "rl_codart"))
        ' The first argument 0 joins the lead's name to the call; 1 joins the activity's object.
        Assert.Equal(lCodchia & "/Rossi Impianti srl", Righe(a.oDb.OpenRecordset(a.oCle.GetQueryStampaPDF(0, 0, 0)), "op_codchia", "le_descr1"))
        Assert.Equal(lCodchia & "/Intervento tecnico", Righe(a.oDb.OpenRecordset(a.oCle.GetQueryStampaPDF(1, 0, 0)), "op_codchia", "ap_oggetto"))
    End Sub

    <Fact>
    Public Sub CalendarioDellOperatore()
        Dim a As New Avvio("INSERT INTO CALOPER (codditt, cop_opinc, cop_anno, cop_codcal) VALUES ('PROVA', 1, 2024, 4);" &
                           "INSERT INTO CALEND (codditt, cal_codcal, cal_anno, cal_data, cal_festivo) VALUES ('PROVA', 4, 2024, '2024-12-25', 'S');" &
                           "INSERT INTO CALEND (codditt, cal_codcal, cal_anno, cal_data) VALUES ('PROVA', 4, 2024, '2024-12-27');")
        ' Year 2024 and operator 1 match the CALOPER row, which names calendar 4.
        a.oCle.nAsatAnno = 2024
        a.oCle.lAsatOpinc = 1
        Dim nCodcal As Integer = 0
        Assert.True(a.oCle.RitornaCalendarioDaIncaricato(nCodcal))
        Assert.Equal(4, nCodcal)
        Dim dttCalop As DataTable = Nothing, dttCalend As DataTable = Nothing
        ' Calendar 4 gives its operator row and both of its days; the day inserted without
        ' cal_festivo reads "N".
        Assert.True(a.oCle.RitornaCalendario(nCodcal, dttCalop, dttCalend))
        Assert.Equal("1", Righe(dttCalop, "cop_opinc"))
        Assert.Equal("S,N", Righe(dttCalend, "cal_festivo"))
        ' Operator 2 has no CALOPER row, so the lookup fails and sets the code back to 0.
        a.oCle.lAsatOpinc = 2
        Assert.False(a.oCle.RitornaCalendarioDaIncaricato(nCodcal))
        Assert.Equal(0, nCodcal)
    End Sub

    <Fact>
    Public Sub CommessaGenerataUnaVoltaERiusata()
        Dim a As New Avvio
        Dim ds As DataSet = Nothing
        Dim lCodchia As Integer = NuovaChiamata(a, 1, False, ds)
        Dim strData As String = NTSCDate(ds.Tables("NNCHIAM").Rows(0)("op_datchia")).ToShortDateString
        ' The job-order number is asked for the call's date and must not be 0.
        Dim lComme As Integer = a.oCle.GetNumCommeca(strData)
        Assert.NotEqual(0, lComme)
        ' Generating the job order writes exactly one COMMESS row.
        Assert.True(a.oCle.GeneraCommessa("1", lComme.ToString))
        Assert.Equal(1, NTSCInt(a.oDb.OpenRecordset("SELECT COUNT(*) FROM COMMESS").Rows(0)(0)))
        ' Setting op_commeca fills in its description in xx_commeca.
        ds.Tables("NNCHIAM").Rows(0)("op_commeca") = lComme
        Assert.NotEqual("", NTSCStr(ds.Tables("NNCHIAM").Rows(0)("xx_commeca")))
        ' Saving stores the number on the call and puts the call code into COMMESS.co_codchia.
        Assert.True(a.oCle.SalvaChiamata(ds))
        Assert.Equal(lComme, NTSCInt(a.oDb.OpenRecordset("SELECT op_commeca FROM NNCHIAM WHERE op_codchia = @p0", lCodchia).Rows(0)(0)))
        Assert.Equal(lCodchia, NTSCInt(a.oDb.OpenRecordset("SELECT co_codchia FROM COMMESS").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub EtichetteDiTipiRigaStatoEDocumento()
        Dim a As New Avvio
        ' The unknown codes X and ? give "" for both row types and statuses.
        Assert.Equal("Ore manodopera|Altro 2|", String.Join("|", a.oCle.DecodificaTipoRiga("O"), a.oCle.DecodificaTipoRiga("D"), a.oCle.DecodificaTipoRiga("X")))
        Assert.Equal("Chiuso con successo|Altro|", String.Join("|", a.oCle.DecodificaStatus("C"), a.oCle.DecodificaStatus("B"), a.oCle.DecodificaStatus("?")))
        ' DesTipork returns an unknown code as it is.
        Assert.Equal("DDT emesso|?", a.oCle.DesTipork("b") & "|" & a.oCle.DesTipork("?"))
    End Sub
End Class
