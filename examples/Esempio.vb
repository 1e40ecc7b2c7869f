' The host's part: opens the database, loads the entity by name, starts it and prints what it loaded.
Imports System.Globalization
Imports System.IO
Imports System.Threading

Module Esempio
    Sub Main(ByVal args() As String)
        Thread.CurrentThread.CurrentCulture = New CultureInfo("it-IT")
        Dim strDir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim oApp As New CLE__APP With {.Ditta = "PROVA"}
        oApp.User.Nome = "esempio"
        oApp.ApriDatabase(If(args.Length > 0, args(0), Path.Combine(strDir, "esempio.db")), Path.Combine(strDir, "schema.sql"), Path.Combine(strDir, "dati.sql"))

        Dim oEntity As Object = Nothing
        Dim strErr As String = ""
        If Not NTSIstanziaDLL(oApp.ServerDir, oApp.NetDir, "BNCSGCHI", "BECSGCHI", oEntity, strErr, False, "", "") Then
            Console.WriteLine(strErr)
            Return
        End If
        Dim oCle As CLECSGCHI = CType(oEntity, CLECSGCHI)
        AddHandler oCle.RemoteEvent, AddressOf Messaggio
        oCle.Init(oApp, Nothing, Nothing, "", False, "", "")
        If Not oCle.InitExt() Then Return
        Console.WriteLine("Personalizzazione vendite: scorporo " & oCle.strScorpoPeve & ", tipo bolla " & oCle.nTipoBfPeve & ", contropartita " & oCle.nContropPeve & ", magazzino " & oCle.nMagazPeve & ", causale " & oCle.nCaustraPeve)
        Console.WriteLine("Pagamento predefinito offerte " & oCle.nCodpagapredefinito & ", costo manodopera da tabcope " & oCle.bCostoManDaTabcope & ", prezzo manodopera da tabcope " & oCle.bPrezzoManDaTabcope & ", manodopera in timesheet " & oCle.bRilevaManodoperaInTimesheet)
    End Sub

    Private Sub Messaggio(ByVal sender As Object, ByRef e As NTSEventArgs)
        Console.WriteLine("[" & e.TipoEvento & "] " & e.Message)
        If e.TipoEvento.StartsWith("MSG_YESNO") Then e.RetValue = "YES"
    End Sub
End Module
