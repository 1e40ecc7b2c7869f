' The host's part: opens the database, loads the entity by name, starts it, opens a new call, fills it, saves it and prints what was saved.
Imports System.Globalization
Imports System.IO
Imports System.Threading

''' <summary>
''' Main runs its steps in a fixed order: culture, database, entity creation, event handler, Init
''' then InitExt, table loads, then a save-and-reload round trip of one new call. If creation fails,
''' its error text is printed. Any other checked step that returns False ends Main without printing
''' a reason itself. Messaggio prints each RemoteEvent and answers yes/no prompts on its own.
''' </summary>
Module Esempio
    Sub Main(ByVal args() As String)
        ' Set first, so ToShortDateString below prints Italian short dates.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("it-IT")
        Dim strDir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim oApp As New CLE__APP With {.Ditta = "PROVA"}
        oApp.User.Nome = "esempio"
        ' The first command-line argument, when given, replaces the default database path beside
        ' the executable; the schema and data scripts always come from that directory.
        oApp.ApriDatabase(If(args.Length > 0, args(0), Path.Combine(strDir, "esempio.db")), Path.Combine(strDir, "schema.sql"), Path.Combine(strDir, "dati.sql"))

        Dim oEntity As Object = Nothing
        Dim strErr As String = ""
        If Not NTSIstanziaDLL(oApp.ServerDir, oApp.NetDir, "BNCSGCHI", "BECSGCHI", oEntity, strErr, False, "", "") Then
            Console.WriteLine(strErr)
            Return
        End If
        Dim oCle As CLECSGCHI = CType(oEntity, CLECSGCHI)
        ' Attached before Init and InitExt, so messages they raise already reach the console.
        AddHandler oCle.RemoteEvent, AddressOf Messaggio
        Dim oComm As New CLELBMENU(oApp)
        oCle.Init(oApp, Nothing, oComm, "", False, "", "")
        If Not oCle.InitExt() Then Return
        Console.WriteLine("Personalizzazione vendite: scorporo " & oCle.strScorpoPeve & ", tipo bolla " & oCle.nTipoBfPeve & ", contropartita " & oCle.nContropPeve & ", magazzino " & oCle.nMagazPeve & ", causale " & oCle.nCaustraPeve)
        Console.WriteLine("Pagamento predefinito offerte " & oCle.nCodpagapredefinito & ", costo manodopera da tabcope " & oCle.bCostoManDaTabcope & ", prezzo manodopera da tabcope " & oCle.bPrezzoManDaTabcope & ", manodopera in timesheet " & oCle.bRilevaManodoperaInTimesheet)

        ' what the host loads after InitExt
        oCle.LeggiTabpecs()
        oCle.LeggiTabpeve()
        oCle.LeggiContoScarico()

        ' a new call, filled as a user would in the screen
        Dim ds As New DataSet
        ' "I" is kept only for the open and save of the new call, then set back to "N" at the
        ' reload.
        oCle.strEditMode = "I"
        If Not oCle.ApriChiamata(-1, ds) Then Return
        ' Rows(0) relies on ApriChiamata having left one NNCHIAM row for the new call.
        Dim dtrChia As DataRow = ds.Tables("NNCHIAM").Rows(0)
        dtrChia("op_codlead") = 1
        dtrChia("op_oggetto") = "La caldaia non si accende"
        dtrChia("op_codtchi") = 1
        dtrChia("op_prior") = 1
        If Not oCle.SalvaChiamata(ds) Then Return
        oCle.strEditMode = "N"
        ' The code is read only after a successful save and drives the reload below.
        Dim lCodchia As Integer = NTSCInt(dtrChia("op_codchia"))

        ' opened again from the database
        ds = New DataSet
        If Not oCle.ApriChiamata(lCodchia, ds) Then Return
        dtrChia = ds.Tables("NNCHIAM").Rows(0)
        Console.WriteLine("Chiamata " & lCodchia & " del " & NTSCDate(dtrChia("op_datchia")).ToShortDateString & ": " & NTSCStr(dtrChia("op_oggetto")))
        Console.WriteLine("Lead " & NTSCStr(dtrChia("op_codlead")) & " (conto " & NTSCStr(dtrChia("op_conto")) & "), tipo chiamata " & NTSCStr(dtrChia("op_codtchi")) & ", priorità " & NTSCStr(dtrChia("op_prior")))
        ' xx_orascad is a display column the data layer fills from op_orascad, not a stored field.
        Console.WriteLine("Scadenza " & NTSCDate(dtrChia("op_datscad")).ToShortDateString & " ore " & NTSCStr(dtrChia("xx_orascad")) & ", stato " & NTSCStr(dtrChia("op_status")))
    End Sub

    Private Sub Messaggio(ByVal sender As Object, ByRef e As NTSEventArgs)
        Console.WriteLine("[" & e.TipoEvento & "] " & e.Message)
        ' e is ByRef, so the YES set here is seen by the code that raised the event.
        If e.TipoEvento.StartsWith("MSG_YESNO") Then e.RetValue = "YES"
    End Sub
End Module
