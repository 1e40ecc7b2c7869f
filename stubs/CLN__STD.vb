' Stand-in for the ERP host: the framework's standard module (conversions, errors, loading entities by name).
Imports System.IO
Imports System.Reflection

Public Class NTSEventArgs
    Inherits EventArgs
    Public TipoEvento As String
    Public Message As String
    ''' <summary>The host's answer to a question: "YES" or "NO".</summary>
    Public RetValue As String = ""

    Public Sub New(ByVal strTipoEvento As String, ByVal strMessage As String)
        TipoEvento = strTipoEvento
        Message = strMessage
    End Sub
End Class

Public Class NTSException
    Inherits Exception
    Public Sub New(ByVal strMessage As String)
        MyBase.New(strMessage)
    End Sub
End Class

Public Module CLN__STD
    ''' <summary>The host's choice: True throws errors, False sends them as events.</summary>
    Public bCallThrow As Boolean = False

    Public Function GestErrorCallThrow() As Boolean
        Return bCallThrow
    End Function

    Public Function GestError(ByVal ex As Exception, ByVal oSender As Object, Optional ByVal strX As String = "", Optional ByVal oInfoError As Object = Nothing, Optional ByVal strLogFile As String = "", Optional ByVal bLog As Boolean = False) As String
        Dim strMsg As String = ex.Message
        If bLog AndAlso strLogFile <> "" Then
            File.AppendAllText(strLogFile, Now.ToString & " " & If(oSender Is Nothing, "", oSender.GetType.Name) & " " & ex.ToString & vbCrLf)
        End If
        Return strMsg
    End Function

    Public Function NTSCStr(ByVal o As Object) As String
        If o Is Nothing OrElse IsDBNull(o) Then Return ""
        Return CStr(o)
    End Function

    Public Function NTSCInt(ByVal o As Object) As Integer
        Try
            If o Is Nothing OrElse IsDBNull(o) Then Return 0
            If TypeOf o Is String AndAlso Not IsNumeric(o) Then Return 0
            Return CInt(o)
        Catch
            Return 0
        End Try
    End Function

    Public Function NTSCDec(ByVal o As Object) As Decimal
        Try
            If o Is Nothing OrElse IsDBNull(o) Then Return 0
            If TypeOf o Is String AndAlso Not IsNumeric(o) Then Return 0
            Return CDec(o)
        Catch
            Return 0
        End Try
    End Function

    Public Function NTSCDate(ByVal o As Object) As Date
        Try
            If o Is Nothing OrElse IsDBNull(o) Then Return New Date(1900, 1, 1)
            If TypeOf o Is String AndAlso Not IsDate(o) Then Return New Date(1900, 1, 1)
            Return CDate(o)
        Catch
            Return New Date(1900, 1, 1)
        End Try
    End Function

    ''' <summary>Rounds to nDec decimals, halves away from zero.</summary>
    Public Function ArrDbl(ByVal dVal As Decimal, ByVal nDec As Integer) As Decimal
        Return Math.Round(dVal, nDec, MidpointRounding.AwayFromZero)
    End Function

    Public Function CStrSQL(ByVal o As Object) As String
        Return "'" & NTSCStr(o).Replace("'", "''") & "'"
    End Function

    ''' <summary>A date as SQL text, in the form that the database stores.</summary>
    Public Function CDataSQL(ByVal o As Object) As String
        Return "'" & NTSCDate(o).ToString("yyyy-MM-dd HH:mm:ss") & "'"
    End Function

    ''' <summary>hh,mm to decimal hours (14,30 gives 14,5); nDec above 0 rounds.</summary>
    Public Function ConvOra60Ora100(ByVal dOra As Decimal, ByVal nDec As Integer) As Decimal
        Dim dRet As Decimal = Fix(dOra) + (dOra - Fix(dOra)) * 100 / 60
        If nDec > 0 Then dRet = Math.Round(dRet, nDec)
        Return dRet
    End Function

    ''' <summary>Decimal hours to hh,mm (14,5 gives 14,30).</summary>
    Public Function ConvOra100Ora60(ByVal dOra As Decimal) As Decimal
        Dim dMin As Decimal = Math.Round((dOra - Fix(dOra)) * 60)
        If dMin >= 60 Then Return Fix(dOra) + 1
        Return Fix(dOra) + dMin / 100
    End Function

    ''' <summary>
    ''' Creates a class by the name the host uses: BExxx gives CLExxx, BDxxx gives CLDxxx, "BN__STD.X" gives X,
    ''' looked for in the loaded assemblies, then in the SytaVan*.dll files of strServerDir.
    ''' </summary>
    Public Function NTSIstanziaDLL(ByVal strServerDir As String, ByVal strNetDir As String, ByVal strChiamante As String, ByVal strClasse As String, ByRef oOut As Object, ByRef strErr As String, ByVal bRemoting As Boolean, ByVal strRemoteServer As String, ByVal strRemotePort As String) As Boolean
        Dim strNome As String = strClasse
        If strNome.StartsWith("BN__STD.") Then
            strNome = strNome.Substring(8)
        ElseIf strNome.StartsWith("BE") OrElse strNome.StartsWith("BD") Then
            strNome = "CL" & strNome.Substring(1)
        End If
        Dim oType As Type = TrovaTipo("SytaVan." & strNome, strServerDir)
        If oType Is Nothing Then
            strErr = "Classe '" & strClasse & "' non trovata"
            Return False
        End If
        oOut = Activator.CreateInstance(oType)
        Return True
    End Function

    Private Function TrovaTipo(ByVal strNome As String, ByVal strDir As String) As Type
        For Each oAss As Assembly In AppDomain.CurrentDomain.GetAssemblies()
            Dim oType As Type = oAss.GetType(strNome, False, True)
            If oType IsNot Nothing Then Return oType
        Next
        If strDir = "" OrElse Not Directory.Exists(strDir) Then Return Nothing
        For Each strFile As String In Directory.GetFiles(strDir, "SytaVan*.dll")
            Dim oType As Type = Assembly.LoadFrom(strFile).GetType(strNome, False, True)
            If oType IsNot Nothing Then Return oType
        Next
        Return Nothing
    End Function
End Module
