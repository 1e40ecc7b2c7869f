' Stand-in for the ERP host: the application object (oApp) that the host hands to every entity.
Public Class CLE__APP
    Public Class CLE__USER
        Public Nome As String = ""
    End Class

    Public Ditta As String = ""
    ''' <summary>The SQLite file that holds the company's data.</summary>
    Public DbFile As String = ""
    Public ServerDir As String = AppDomain.CurrentDomain.BaseDirectory
    Public NetDir As String = AppDomain.CurrentDomain.BaseDirectory
    Public User As New CLE__USER
    Public InfoError As Object = Nothing
    Public ErrorLogFile As String = ""
    Public NDecSuTempiDiba As Integer = 2
    Public FormatQta As String = "#,##0.000"
    Public FormatImporti As String = "#,##0.00"
    Public ScriviActlogD As Boolean = False

    ''' <summary>Opens the company's database; a new file is created from the SQL scripts given (schema, then data).</summary>
    Public Sub ApriDatabase(ByVal strFile As String, ByVal ParamArray strScript() As String)
        Dim bNuovo As Boolean = Not IO.File.Exists(strFile)
        DbFile = strFile
        If Not bNuovo Then Return
        Dim oDb As New CLD__BASE
        oDb.Init(Me)
        For Each strFileSql As String In strScript
            oDb.Execute(IO.File.ReadAllText(strFileSql))
        Next
    End Sub

    ''' <summary>No translation here: the text is returned without the "|" marks around inserted data.</summary>
    Public Function Tr(ByVal oSender As Object, ByVal lId As Long, ByVal strText As String) As String
        Return strText.Replace("|", "")
    End Function
End Class
