' Starts the entity as the host does, on a new database in a temporary folder.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Threading

Public Class Avvio
    Public oApp As CLE__APP
    Public oCle As CLECSGCHI
    Public oDb As New CLD__BASE
    ''' <summary>The events received, as "CODE|text".</summary>
    Public Eventi As New List(Of String)
    ''' <summary>The answer given to every question.</summary>
    Public strRisposta As String = "YES"

    Public Sub New(Optional ByVal strDati As String = Nothing, Optional ByVal bInitExt As Boolean = True)
        Thread.CurrentThread.CurrentCulture = New CultureInfo("it-IT")
        CultureInfo.DefaultThreadCurrentCulture = Thread.CurrentThread.CurrentCulture
        Dim strDir As String = AppDomain.CurrentDomain.BaseDirectory
        oApp = New CLE__APP With {.Ditta = "PROVA"}
        oApp.User.Nome = "test"
        oApp.ApriDatabase(Path.Combine(Path.GetTempPath, "sytavan_" & Guid.NewGuid.ToString("N") & ".db"), Path.Combine(strDir, "schema.sql"))
        oDb.Init(oApp)
        oDb.Execute(File.ReadAllText(Path.Combine(strDir, "dati.sql")))
        If strDati IsNot Nothing Then oDb.Execute(strDati)
        Dim oEntity As Object = Nothing
        Assert.True(NTSIstanziaDLL(oApp.ServerDir, oApp.NetDir, "BNCSGCHI", "BECSGCHI", oEntity, "", False, "", ""))
        oCle = CType(oEntity, CLECSGCHI)
        AddHandler oCle.RemoteEvent, AddressOf Messaggio
        Dim oComm As New CLELBMENU(oApp)
        oCle.Init(oApp, Nothing, oComm, "", False, "", "")
        If bInitExt Then Assert.True(oCle.InitExt())
    End Sub

    ''' <summary>The events received, one a line.</summary>
    Public Function Testo() As String
        Return String.Join(vbLf, Eventi)
    End Function

    ''' <summary>The rows of a query on the database, each as its values joined by "|".</summary>
    Public Function Righe(ByVal strSQL As String, ByVal ParamArray aParam() As Object) As String()
        Dim aRighe As New List(Of String)
        For Each dtr As DataRow In oDb.OpenRecordset(strSQL, aParam).Rows
            aRighe.Add(String.Join("|", dtr.ItemArray))
        Next
        Return aRighe.ToArray
    End Function

    Private Sub Messaggio(ByVal sender As Object, ByRef e As NTSEventArgs)
        Eventi.Add(e.TipoEvento & "|" & e.Message)
        If e.TipoEvento.StartsWith("MSG_") Then e.RetValue = strRisposta
    End Sub
End Class
