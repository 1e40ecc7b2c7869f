' The call: open, edit its header, save, delete, as the host does it.
Public Class ChiamataTest
    ' contracts 5 and 6 (blocked) of customer 10001 for 2026; the type of 5 gives call type 1 and the hourly service level 2
    Private Const CONTRATTI As String =
        "INSERT INTO TABTCON (codditt, tb_codtcon, tb_codtchi, tb_codtsla) VALUES ('PROVA', 1, 1, 2);" &
        "INSERT INTO NNCONTRAS (codditt, nnc_numcontr, nnc_conto, nnc_codtcon, nnc_status, nnc_cup, nnc_assbloc) VALUES ('PROVA', 5, 10001, 1, 'C', 'CUP5', 'N'), ('PROVA', 6, 10001, 0, 'C', '', 'S');" &
        "INSERT INTO NNRINNOVI (codditt, nnr_numcontr, nnr_progr, nnr_datadec, nnr_datascad, nnr_statusp) VALUES ('PROVA', 5, 1, '2026-01-01', '2026-12-31', 'C'), ('PROVA', 6, 1, '2026-01-01', '2026-12-31', 'C');"

    ''' <summary>Loads the parameters as the host does and opens a new call.</summary>
    Private Function Nuova(ByVal a As Avvio, ByRef ds As DataSet) As DataRow
        ' The return value is not checked here; TheHostLoadsTheServiceParameters asserts what
        ' LeggiTabpecs loads.
        a.oCle.LeggiTabpecs()
        ' Edit mode "I" with the number -1 below makes ApriChiamata build a new call instead of
        ' reading one; Salvata switches to "N" once the call is stored.
        a.oCle.strEditMode = "I"
        ds = New DataSet
        ' ApriChiamata fills ds with the call header in NNCHIAM plus its child tables, and row 0
        ' of NNCHIAM is the header every test edits.
        Assert.True(a.oCle.ApriChiamata(-1, ds))
        Return ds.Tables("NNCHIAM").Rows(0)
    End Function

    ''' <summary>A new call with lead, subject and call type, saved.</summary>
    Private Function Salvata(ByVal a As Avvio, ByRef ds As DataSet) As Integer
        ' Lead, subject and call type are the three fields the pre-save checks demand in this
        ' order (see TheChecksBeforeSavingRefuseAnIncompleteCall), so setting just these is enough
        ' for SalvaChiamata to succeed.
        Dim r As DataRow = Nuova(a, ds)
        r("op_codlead") = 1
        r("op_oggetto") = "La caldaia non si accende"
        r("op_codtchi") = 1
        Assert.True(a.oCle.SalvaChiamata(ds))
        ' Back to "N" so that a later ApriChiamata with the returned number reads the stored call
        ' instead of opening a new one.
        a.oCle.strEditMode = "N"
        ' The number was already assigned when the call was opened, so it is read from the row
        ' rather than from the database.
        Return NTSCInt(r("op_codchia"))
    End Function

    ''' <summary>
    ''' Events are stored as "CODE|text" and some texts carry a prefix such as "Attenzione!", so a
    ''' substring match checks the message whatever code or lead-in it has.
    ''' </summary>
    Private Shared Sub Detto(ByVal a As Avvio, ByVal strTesto As String)
        Assert.Contains(a.Eventi, Function(s) s.Contains(strTesto))
    End Sub

    <Fact>
    Public Sub NewCallsTakeTheNextNumbersAndTheRecentDefaults()
        ' The numbering row ends at 41, so the first new call takes 42. The two RECENT settings
        ' hold '1' for Codperv and Opresp, which the new call turns into the descriptions asserted
        ' below.
        Dim a As New Avvio("INSERT INTO TABNUMA VALUES ('PROVA', 'C3', ' ', 0, 41);" &
                           "INSERT INTO SETTINGS VALUES ('BSCSGCHI', 'RECENT', '.', 'Codperv', '1'), ('BSCSGCHI', 'RECENT', '.', 'Opresp', '1');")
        Dim ds As DataSet = Nothing
        Dim r As DataRow = Nuova(a, ds)
        Assert.Equal(42, r("op_codchia"))
        Assert.Equal(Today, r("op_datchia"))
        Assert.Equal("Telefono", r("xx_codperv"))
        Assert.Equal("Mario Verdi", r("xx_opresp"))
        ' A new call opens with one ATTIVIT row, and ATTIVITD and RICAMBI are present in the
        ' dataset.
        Assert.Equal(1, ds.Tables("ATTIVIT").Rows.Count)
        Assert.True(ds.Tables.Contains("ATTIVITD") And ds.Tables.Contains("RICAMBI"))
        ' The defaults written into the new row already count as changes, even before the user
        ' types anything.
        Assert.True(a.oCle.bHasChanges)
        ' Setting the default acquisition mode raises a GRIAGG event whose message names the table
        ' and column, joined by "§".
        Assert.Contains("GRIAGG|NNCHIAM§op_codperv", a.Eventi)
        ' Opening a second new call on the same entity gives 43, although 42 was never saved, so
        ' the number is taken when the call is opened, not when it is saved.
        Assert.Equal(43, Nuova(a, ds)("op_codchia"))
    End Sub

    <Fact>
    Public Sub ACallFilledAndSavedReadsBackTheSame()
        Dim a As New Avvio
        Dim ds As DataSet = Nothing
        Dim r As DataRow = Nuova(a, ds)
        ' In the it-IT culture set by Avvio, "9,45" means 9 hours 45 minutes; the xx_ time columns
        ' hold hours.minutes, and the op_ columns hold decimal hours (see
        ' TheDeadlineInDaysFollowsTheDefaultSlaRow).
        r("xx_orachia") = "9,45"
        r("op_codlead") = 1
        r("op_oggetto") = "La caldaia non si accende"
        r("op_codtchi") = 1
        r("op_prior") = 2
        r("op_codperv") = 1
        r("op_codprob") = 1
        r("op_opricc") = 1
        r("op_respcl") = 2
        r("op_codart") = "CALD01"
        r("op_note") = "Chiamare prima"
        Assert.True(a.oCle.SalvaChiamata(ds))
        ' Saving records the acquisition mode just used (op_codperv = 1) as the RECENT Codperv
        ' setting, which is where the next new call takes its default from.
        Assert.Equal("1", a.oDb.GetSettingBus("BSCSGCHI", "RECENT", ".", "Codperv", "0", " ", " "))
        ' Without "N", ApriChiamata would treat the number as a new call instead of reading it
        ' back.
        a.oCle.strEditMode = "N"
        Dim ds2 As New DataSet
        Assert.True(a.oCle.ApriChiamata(NTSCInt(r("op_codchia")), ds2))
        Dim r2 As DataRow = ds2.Tables("NNCHIAM").Rows(0)
        ' Every header column, including the xx_ description and time columns, must survive save
        ' and reload as text; the column name is the failure message, so a lost field names
        ' itself.
        For Each c As DataColumn In ds.Tables("NNCHIAM").Columns
            Assert.True(r(c).ToString = r2(c.ColumnName).ToString, c.ColumnName)
        Next
        ' The lead description joins name, city and address with CRLF.
        Assert.Equal("Rossi Impianti srl" & vbCrLf & "Verona" & vbCrLf & "Via Roma 1", r2("xx_codlead"))
        ' Plain messages arrive with an empty code, so no event starting with "|" means the whole
        ' fill and save raised no message.
        Assert.DoesNotContain(a.Eventi, Function(s) s.StartsWith("|"))
    End Sub

    <Fact>
    Public Sub AnExistingCallOpensWithItsPartsAndKeepsThemOnSave()
        Dim a As New Avvio
        Dim ds As DataSet = Nothing
        Dim n As Integer = Salvata(a, ds)
        ' The child rows go straight into the database with @p0 bound to the call number n, so the
        ' reopen below must load them through ApriChiamata.
        a.oDb.Execute("INSERT INTO ATTPREVC (codditt, ap_codattp, ap_codchia, ap_codtchi, ap_codtaco, ap_oggetto) VALUES ('PROVA', 7, @p0, 1, 1, 'Sopralluogo');" &
                      "INSERT INTO ATTPREVCD (codditt, apd_codattp, apd_riga) VALUES ('PROVA', 7, 1);" &
                      "INSERT INTO NNRICAMBI (codditt, ri_codrica, ri_codchia, ri_codattp) VALUES ('PROVA', 1, @p0, 7);" &
                      "INSERT INTO NNCHIMAT (codditt, cm_codchia, cm_codart, cm_matric) VALUES ('PROVA', @p0, 'CALD01', 'M1');", n)
        ds = New DataSet
        Assert.True(a.oCle.ApriChiamata(n, ds))
        ' Unlike a new call, an existing call opens with no pending changes.
        Assert.False(a.oCle.bHasChanges)
        ' The activity type and article codes come back with their descriptions already filled on
        ' opening.
        Assert.Equal("Intervento", ds.Tables("ATTPREVC").Rows(0)("xx_codtaco"))
        Assert.Equal("Caldaia murale", ds.Tables("NNCHIMAT").Rows(0)("xx_codart"))
        ds.Tables("NNCHIAM").Rows(0)("op_oggetto") = "Caldaia sostituita"
        Assert.True(a.oCle.SalvaChiamata(ds))
        ds = New DataSet
        Assert.True(a.oCle.ApriChiamata(n, ds))
        Assert.Equal("Caldaia sostituita", ds.Tables("NNCHIAM").Rows(0)("op_oggetto"))
        ' Saving a header change must neither drop nor duplicate the children: each of the four
        ' tables still has exactly one row.
        For Each t As String In {"ATTPREVC", "ATTPREVCD", "NNRICAMBI", "NNCHIMAT"}
            Assert.Equal(1, ds.Tables(t).Rows.Count)
        Next
    End Sub

    <Fact>
    Public Sub CodesGetTheirDescriptionAndUnknownOnesArePutBackWithTheirMessage()
        Dim a As New Avvio("INSERT INTO TABMSOS VALUES ('PROVA', 1, 'Sospesa');INSERT INTO COMMESS (codditt, co_comme, co_descr1) VALUES ('PROVA', 1, 'Impianto');" &
                           "INSERT INTO TABCENA VALUES ('PROVA', 1, 'Assistenza');INSERT INTO TABCFAM VALUES ('PROVA', 'CAL', 'Caldaie');")
        Dim r As DataRow = Nuova(a, Nothing)
        ' Each row holds a column, a valid code, its expected description, an unknown code and
        ' part of the message that refusing it raises.
        Dim aCasi(,) As Object = {
            {"op_opricc", 1, "Mario Verdi", 2, "organizzazione inesistente"}, {"op_respcl", 2, "Anna Neri", 1, "organizzazione inesistente"},
            {"op_opresp", 1, "Mario Verdi", 9, "organizzazione inesistente"}, {"op_opinc", 2, "Anna Neri", 9, "organizzazione inesistente"},
            {"op_codperv", 1, "Telefono", 9, "Modalità acquisizione inesistente"}, {"op_codart", "CALD01", "Caldaia murale", "NO", "Articolo inesistente"},
            {"op_codtchi", 1, "Assistenza", 9, "Tipo chiamata inesistente"}, {"op_codprob", 1, "Guasto", 9, "Problema inesistente"},
            {"op_codmsos", 1, "Sospesa", 9, "Chiusura/sospensione inesistente"}, {"op_commeca", 1, "Impianto", 9, "Commessa inesistente"},
            {"op_contofat", 10001, "Rossi Impianti srl", 9, "Conto fatturazione inesistente"}, {"op_contofatf", 10002, "Bianchi spa", 9, "Conto fornitore inesistente"},
            {"op_codcena", 1, "Assistenza", 9, "Centro inesistente"}, {"op_codcfam", "CAL", "Caldaie", "NO", "Famiglia inesistente"}}
        For i As Integer = 0 To aCasi.GetUpperBound(0)
            Dim strCol As String = CStr(aCasi(i, 0))
            r(strCol) = aCasi(i, 1)
            ' The description column is the code column with "op_" replaced by "xx_" (op_opricc
            ' gives xx_opricc). Equals needs the same type on both sides, so the value is
            ' converted to a trimmed string first.
            Assert.True(aCasi(i, 2).Equals(NTSCStr(r("xx_" & strCol.Substring(3))).Trim), strCol)
            ' Clearing here leaves only the events of the unknown code, so Detto cannot match a
            ' message left by an earlier case.
            a.Eventi.Clear()
            ' The entity is expected to refuse this value and put the valid code back.
            r(strCol) = aCasi(i, 3)
            ' Compared as strings because the codes are integers for most columns but strings for
            ' op_codart and op_codcfam.
            Assert.Equal(aCasi(i, 1).ToString, r(strCol).ToString)
            Detto(a, CStr(aCasi(i, 4)))
        Next
        ' an unchanged value runs nothing
        a.Eventi.Clear()
        ' op_codtchi already holds 1 after its case, where 9 was put back to 1, so this assignment
        ' changes nothing and must raise no event at all.
        r("op_codtchi") = 1
        Assert.Empty(a.Eventi)
    End Sub

    <Fact>
    Public Sub TheLeadSetsTheCustomerAndAnUnknownOrBlockedOneIsRefused()
        ' Redirecting invoicing of customer 10001 to account 10002 shows that the lead brings the
        ' invoice account from the customer's record, not the customer itself.
        Dim a As New Avvio("UPDATE ANAGRA SET an_contofat = 10002 WHERE an_conto = 10001;")
        Dim r As DataRow = Nuova(a, Nothing)
        r("op_codlead") = 1
        Assert.Equal(10001, r("op_conto"))
        Assert.Equal(10002, r("op_contofat"))
        Assert.Equal("Bianchi spa", r("xx_contofat"))
        ' A lead change raises CAMBIOLEA: with an empty message.
        Assert.Contains("CAMBIOLEA:|", a.Eventi)
        ' Set before the refused leads, so the checks below can show that a refusal leaves the
        ' other fields as they were.
        r("op_respcl") = 2
        ' Lead 9 does not exist, while lead 2 exists but its account is fixed-blocked; both are
        ' refused, and lead 1, customer 10001 and respcl 2 stay.
        r("op_codlead") = 9
        Detto(a, "Il codice Lead indicato è inesistente.")
        r("op_codlead") = 2
        Detto(a, "Il conto associato al Lead risulta con blocco fisso.")
        Assert.Equal(1, r("op_codlead"))
        Assert.Equal(10001, r("op_conto"))
        Assert.Equal(2, r("op_respcl"))
    End Sub

    <Fact>
    Public Sub TheContractIsCheckedAndSetsCallTypeAndDeadlineAndThePrepaidIsChecked()
        Dim a As New Avvio(CONTRATTI & "INSERT INTO NNPREPAG (codditt, nnp_numprep, nnp_conto, nnp_fattantic) VALUES ('PROVA', 3, 10001, 'T');")
        Dim r As DataRow = Nuova(a, Nothing)
        ' A date string in dd/MM/yyyy under it-IT: 2 March 2026, a Monday.
        r("op_datchia") = "02/03/2026"
        r("xx_orachia") = "9,45"
        ' Entering a contract before any lead is refused and resets the field to 0.
        r("op_numcontr") = 5
        Assert.Equal(0, r("op_numcontr"))
        Detto(a, "Indicare un Lead valido prima di passare all'inserimento di un numero contratto.")
        r("op_codlead") = 1
        r("op_numcontr") = 8
        Assert.Equal(0, r("op_numcontr"))
        Detto(a, "Il Numero contratto indicato risulta essere inesistente, non rinnovato o passivo.")
        ' The blocked contract 6 raises a yes/no question; answering NO through Avvio's handler
        ' rejects it.
        a.strRisposta = "NO"
        r("op_numcontr") = 6
        Assert.Equal(0, r("op_numcontr"))
        Detto(a, "MSG_YESNO|Attenzione!" & vbCrLf & "Il contratto indicato risulta essere bloccato.")
        a.strRisposta = "YES"
        ' Contract 5 is accepted, and its type 1 brings call type 1 and the CUP.
        r("op_numcontr") = 5
        Assert.Equal(5, r("op_numcontr"))
        Assert.Equal(1, r("op_codtchi"))
        Assert.Equal("CUP5", r("op_cup"))
        ' SLA 2, priority 1: 8 hours in the shifts 8:30-12:30 and 14-18, counted from 9:30 on Monday
        Assert.Equal(#3/3/2026#, r("op_datscad"))
        ' Worked example of the trace: 3 hours to 12:30, then 4 from 14 to 18 make 7, and the
        ' eighth runs Tuesday from 8:30 to 9:30, shown as 9,30.
        Assert.Equal(9.3D, NTSCDec(r("xx_orascad")))
        r("op_prior") = 2
        ' Priority 2 changes the deadline to the same day at 15:00, which counted the same way is
        ' 4 working hours: 3 to 12:30 and 1 from 14:00.
        Assert.Equal(#3/2/2026#, r("op_datscad"))
        Assert.Equal(15D, NTSCDec(r("xx_orascad")))
        ' An unknown prepaid id is refused and reset to 0.
        r("op_idprepag") = 4
        Assert.Equal(0, r("op_idprepag"))
        Detto(a, "Il prepagato indicato risulta essere inesistente")
        r("op_idprepag") = 3
        ' Accepting prepaid 3 copies its nnp_fattantic value into the call row.
        Assert.Equal("T", r("nnp_fattantic"))
    End Sub

    <Fact>
    Public Sub TheDeadlineInDaysFollowsTheDefaultSlaRow()
        ' Setting this count to 0 for SLA 1 gives the default SLA no count for priority 0.5, which
        ' is the case traced next.
        Dim a As New Avvio("UPDATE TABTSLA SET tb_ngioorebas = 0 WHERE tb_codtsla = 1;")
        Dim r As DataRow = Nuova(a, Nothing)
        r("op_datchia") = "27/02/2026"
        r("xx_orachia") = "9,45"
        ' SLA 1 has no count for priority 0.5: the deadline is the call itself, by the priority and then by the lead
        r("op_prior") = 0.5
        Assert.Equal(#2/27/2026#, r("op_datscad"))
        ' The deadline falls on the call's own date and time, 27 February at 9,45.
        Assert.Equal(9.45D, NTSCDec(r("xx_orascad")))
        r("op_codlead") = 1
        Assert.Equal(9.45D, NTSCDec(r("xx_orascad")))
        ' The same time in decimal hours: 9 + 45/60 = 9.75, while xx_orascad keeps 9,45.
        Assert.Equal(9.75D, NTSCDec(r("op_orascad")))
        ' The conversion of 9,45 raises no minute range message.
        Assert.DoesNotContain(a.Eventi, Function(s) s.Contains("minuti"))
        ' priority 1 = 3 days without Saturday and Sunday, at the end of the afternoon shift
        r("op_prior") = 1
        ' 27 February 2026 is a Friday, so the three days are Monday 2, Tuesday 3 and Wednesday 4
        ' March, ending at 18:00.
        Assert.Equal(#3/4/2026#, r("op_datscad"))
        Assert.Equal(18D, NTSCDec(r("xx_orascad")))
    End Sub

    <Fact>
    Public Sub TheDeadlineInHoursCountsHalfHours()
        ' Switching SLA 1 to hours with 1.5: a priority-2 call at 9:00 ends at 10:30, shown as
        ' 10,30.
        Dim a As New Avvio("UPDATE TABTSLA SET tb_ggore = 'O', tb_ngioorealt = 1.5 WHERE tb_codtsla = 1;")
        Dim r As DataRow = Nuova(a, Nothing)
        r("op_datchia") = "02/03/2026"
        r("xx_orachia") = "9,00"
        r("op_prior") = 2
        Assert.Equal(10.3D, NTSCDec(r("xx_orascad")))
        ' 1,25 hours end with the half hour they fall in
        a.oDb.Execute("UPDATE TABTSLA SET tb_ngioorealt = 1.25 WHERE tb_codtsla = 1;")
        ' A fresh call is opened so the deadline is worked out again from the changed table.
        r = Nuova(a, Nothing)
        r("op_datchia") = "02/03/2026"
        ' 9:30 plus 1.25 hours is 10:45, which falls in the 10:30-11:00 half hour, so the expected
        ' deadline is 11,00.
        r("xx_orachia") = "9,30"
        ' The assignment runs on a pool thread with a 10-second limit, so a deadline count that
        ' never ends fails instead of hanging the run. Avvio set DefaultThreadCurrentCulture, so
        ' that thread also reads "9,30" as it-IT.
        Assert.True(Threading.Tasks.Task.Run(Sub() r("op_prior") = 2).Wait(10000))
        Assert.Equal(11D, NTSCDec(r("xx_orascad")))
        ' and again when the lead sets the contract (none here: the default SLA)
        Assert.True(Threading.Tasks.Task.Run(Sub() r("op_codlead") = 1).Wait(10000))
        Assert.Equal(11D, NTSCDec(r("xx_orascad")))
    End Sub

    <Fact>
    Public Sub EachNewCallGetsItsDeadline()
        Dim a As New Avvio
        ' Two calls in a row on the same entity must both get 3 March, so nothing kept from the
        ' first call may change the second one's deadline.
        For i As Integer = 1 To 2
            Dim r As DataRow = Nuova(a, Nothing)
            r("op_datchia") = "02/03/2026"
            r("xx_orachia") = "9,45"
            r("op_prior") = 2
            Assert.Equal(#3/3/2026#, r("op_datscad"))
        Next
    End Sub

    <Fact>
    Public Sub EveryLabourLineKeepsItsTimesheetRow()
        ' Behind the licence check: the steps that SalvaChiamata_CompilaCa2 runs with module bit 128, then the data layer's save with it.
        Dim a As New Avvio("INSERT INTO SETTINGS (se_prog, se_sezione, se_sottosez, se_chiave, se_valore) VALUES ('BSCSGCHI', 'OPZIONI', '.', 'RilevaManodoperaInTimesheet', '1');" &
                           "INSERT INTO ANAGCA (codditt, ac_conto, ac_descr1) VALUES ('PROVA', 600, 'Costi'), ('PROVA', 700, 'Ricavi');" &
                           "INSERT INTO NNCHIAM (codditt, op_codchia, op_codlead, op_oggetto, op_codtchi) VALUES ('PROVA', 50, 1, 'Perdita', 1);" &
                           "INSERT INTO ATTCONSC (codditt, ac_codattc, ac_codchia, ac_opinc, ac_dataesec) VALUES ('PROVA', 70, 50, 1, '2026-03-02'), ('PROVA', 71, 50, 1, '2026-03-03');" &
                           "INSERT INTO ATTCONSCD (codditt, acd_codattc, acd_riga, acd_tiporiga, acd_codart, acd_codlavo, acd_quant, acd_valore)" &
                           " VALUES ('PROVA', 70, 1, 'O', 'MANOD', 3, 2, 50), ('PROVA', 71, 1, 'O', 'MANOD', 4, 1.5, 37.5);")
        Dim ds As New DataSet
        ' Call 50 exists only in the database, so "N" is needed for ApriChiamata to read it.
        a.oCle.strEditMode = "N"
        Assert.True(a.oCle.ApriChiamata(50, ds))
        Dim dtt As New DataTable
        Assert.True(a.oDb.GetTableStructure("PRIANA2", False, dtt))
        ' The PRIANA2 structure is added to the dataset empty, giving SalvaChiamata_CompilaPriana2
        ' a table to fill.
        ds.Tables.Add(dtt.Clone)
        Dim dttConti As DataTable = a.oDb.OpenRecordset("SELECT * FROM ANAGCA ORDER BY ac_conto")
        For Each dtr As DataRow In ds.Tables("ATTCONSCD").Rows
            ' Finds the activity header of this labour line; the insert makes exactly one match
            ' for each.
            Dim dtrAttconsc As DataRow = ds.Tables("ATTCONSC").Select("ac_codattc = " & dtr("acd_codattc").ToString)(0)
            Assert.True(a.oCle.SalvaChiamata_CompilaPriana2(1, 2026, 10001, dtr, dtrAttconsc, dttConti.Rows(0), dttConti.Rows(1), ds))
        Next
        ' The data layer's save runs directly with 128 as the module bit.
        Assert.True(a.oCle.oCldGchi.SalvaChiamata("N", ds, 0, 128, ""))
        ' Each labour line becomes one LAVMANO row, numbered 1 and 2 in line order, carrying its
        ' labour code, quantity, activity and execution date. Rows are joined as it-IT text, so
        ' 1.5 reads "1,5".
        Assert.Equal({"1|1|3|2|70|02/03/2026 00:00:00", "2|1|4|1,5|71|03/03/2026 00:00:00"}, a.Righe("SELECT lcm_progr, lcm_codcope, lcm_codlavo, lcm_quantda, lcm_codattc, lcm_datreg FROM LAVMANO ORDER BY lcm_progr"))
        ' Each activity's PRIANA2 rows point at the LAVMANO row made for its line: 70 to 1 and 71
        ' to 2.
        Assert.Equal({"70|1", "71|2"}, a.Righe("SELECT DISTINCT pa2_codattc, pa2_idlavmano FROM PRIANA2 ORDER BY 1"))
    End Sub

    <Fact>
    Public Sub TimesSetTheirHoursAndAWrongTimeIsRefused()
        Dim a As New Avvio
        Dim r As DataRow = Nuova(a, Nothing)
        r("xx_orachiu") = "17,30"
        ' 17,30 entered as hours.minutes is stored as 17.5 decimal hours.
        Assert.Equal(17.5D, NTSCDec(r("op_orachiu")))
        ' Hour 24 is out of range and refused.
        r("xx_orachiu") = "24,00"
        Detto(a, "L'ora indicata deve essere compresa fra 0 e 23.")
        ' 75 minutes is out of range and refused.
        r("xx_orascad") = "10,75"
        Detto(a, "I minuti indicati devono essere compresi fra 0 e 59.")
        ' The refusals keep the earlier values: closing time still 17,30 and deadline still 0.
        Assert.Equal(17.3D, NTSCDec(r("xx_orachiu")))
        Assert.Equal(0D, NTSCDec(r("op_orascad")))
    End Sub

    <Fact>
    Public Sub TheChecksBeforeSavingRefuseAnIncompleteCall()
        Dim a As New Avvio
        Dim ds As DataSet = Nothing
        Dim r As DataRow = Nuova(a, ds)
        ' The checks stop at the first missing field, so each save reports one message, in the
        ' order lead, subject, call type, then the closing date once the status is 'C'.
        Assert.False(a.oCle.SalvaChiamata(ds))
        Detto(a, "Lead obbligatorio")
        r("op_codlead") = 1
        Assert.False(a.oCle.SalvaChiamata(ds))
        Detto(a, "Oggetto obbligatorio")
        r("op_oggetto") = "Perdita"
        Assert.False(a.oCle.SalvaChiamata(ds))
        Detto(a, "Tipo chiamata obbligatorio")
        r("op_codtchi") = 1
        r("op_status") = "C"
        Assert.False(a.oCle.SalvaChiamata(ds))
        Detto(a, "La data di chiusura è obbligatoria.")
        ' No refused save wrote a row.
        Assert.Equal(0, a.oDb.OpenRecordset("SELECT * FROM NNCHIAM").Rows.Count)
    End Sub

    <Fact>
    Public Sub ACallChangedElsewhereIsNotSavedNorItsStatusSet()
        Dim a As New Avvio
        Dim ds As DataSet = Nothing
        Dim n As Integer = Salvata(a, ds)
        ds = New DataSet
        Assert.True(a.oCle.ApriChiamata(n, ds))
        ' A last-update stamp newer than the one loaded simulates a change made by another session
        ' after this call was opened.
        a.oDb.Execute("UPDATE NNCHIAM SET op_ultagg = '2030-01-01 10:00:00'")
        ds.Tables("NNCHIAM").Rows(0)("op_oggetto") = "Modificata qui"
        Assert.False(a.oCle.SalvaChiamata(ds))
        Detto(a, "La chiamata che si cerca di salvare è stata modificata da un altro utente o sessione. E' possibile solo ripristinare.")
        ' The status update is refused for the same reason, and the stored status stays 'A'.
        Assert.False(a.oCle.AggiornaStatusChiamata(n, "C", ds.Tables("NNCHIAM").Rows(0)))
        Assert.Equal("A", a.oDb.OpenRecordset("SELECT op_status FROM NNCHIAM").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub TheStatusIsSetFromAListAndTheCallIsDeleted()
        Dim a As New Avvio
        Dim ds As DataSet = Nothing
        Dim n As Integer = Salvata(a, ds)
        ' The status goes straight to the database without a full save of the dataset.
        Assert.True(a.oCle.AggiornaStatusChiamata(n, "S", ds.Tables("NNCHIAM").Rows(0)))
        Assert.Equal("S", a.oDb.OpenRecordset("SELECT op_status FROM NNCHIAM").Rows(0)(0))
        ' A linked ATTPREVC row checks that deleting the call removes its children too.
        a.oDb.Execute("INSERT INTO ATTPREVC (codditt, ap_codattp, ap_codchia) VALUES ('PROVA', 7, @p0)", n)
        Assert.True(a.oCle.DeleteChiamata(ds))
        Assert.Equal(0, a.oDb.OpenRecordset("SELECT * FROM NNCHIAM").Rows.Count)
        Assert.Equal(0, a.oDb.OpenRecordset("SELECT * FROM ATTPREVC").Rows.Count)
    End Sub

    <Fact>
    Public Sub TheHostLoadsTheServiceParameters()
        ' The service parameters point at account 10003 for unloading. Its type 4 gives store 2
        ' and reason 6, whose descriptions are asserted below, and contracts 5 and 6 come from
        ' CONTRATTI.
        Dim a As New Avvio("UPDATE TABPECS SET tb_conscaric = 10003, tb_constaddoff = 'P;Q;R';" &
                           "UPDATE TABPEVE SET tb_conclpriv = 10009;" & CONTRATTI &
                           "INSERT INTO ANAGRA (codditt, an_conto, an_descr1, an_codtpbf) VALUES ('PROVA', 10003, 'Scarico', 4);" &
                           "INSERT INTO TABTPBF (codditt, tb_codtpbf, tb_tmagazz, tb_tcaumag) VALUES ('PROVA', 4, 2, 6);" &
                           "INSERT INTO TABCAUM (codditt, tb_codcaum, tb_descaum) VALUES ('PROVA', 6, 'Scarico ricambi');" &
                           "INSERT INTO TABMAGA VALUES ('PROVA', 2, 'Furgone');" &
                           "INSERT INTO NNMATRICS (codditt, rl_codart, rl_matric, rl_datril) VALUES ('PROVA', 'CALD01', 'M1', '2025-05-20');" &
                           "INSERT INTO ANAEXT VALUES ('PROVA', 1, 'Cancello blu');")
        Dim o As CLECSGCHI = a.oCle
        Assert.True(o.LeggiTabpecs())
        Assert.Equal(1, o.nSLADefault)
        ' The ';'-separated list 'P;Q;R' is split into an array.
        Assert.Equal({"P", "Q", "R"}, o.strElencoTipoAddeOff)
        Assert.True(o.LeggiTabpeve())
        Assert.Equal(10009, o.lConclpriv)
        Assert.True(o.LeggiContoScarico())
        Assert.Equal("Scarico ricambi", o.strDescausale)
        Assert.Equal("Furgone", o.strDescodmaga)
        Dim nSla As Integer
        ' Contract 5 gives SLA 2 through its type, while contract 0 falls back to the default SLA
        ' 1.
        Assert.True(o.LeggiTabtsla(5, nSla))
        Assert.Equal(2, nSla)
        Assert.True(o.LeggiTabtsla(0, nSla))
        Assert.Equal(1, nSla)
        Dim strNome As String = ""
        Assert.True(o.LeggiOrganig(2, "", strNome))
        Assert.Equal("Anna Neri", strNome)
        Assert.True(o.RitornaDataRilascio("CALD01", "M1"))
        ' The release date comes back as dd/MM/yyyy text in strDataTmp.
        Assert.Equal("20/05/2025", o.strDataTmp)
        ' Set before GetAnaext, which takes no lead argument.
        o.lVdleCodlead = 1
        Dim ds As New DataSet
        Assert.True(o.GetAnaext(ds))
        Assert.Equal("Cancello blu", ds.Tables(0).Rows(0)("ae_note"))
    End Sub
End Class
