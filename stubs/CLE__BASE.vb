' Stand-in for the ERP host: the framework's entity base class.
Public Class CLE__BASE
    Public oApp As CLE__APP
    Public oScript As INT__SCRIPT
    Public oCleComm As Object
    Public ocldBase As CLD__BASE
    Public strDittaCorrente As String = ""
    ''' <summary>The data layer that Init creates, by the host's name (BDxxx gives CLDxxx).</summary>
    Public strNomeDal As String = "BD__BASE"
    Public dsShared As DataSet
    Public bHasChanges As Boolean = False
    Public strPrevCelValue As String = ""
    Public bModuloCRM As Boolean = False
    Public bIsCRMUser As Boolean = False
    Public strProgChiamante As String = ""
    ' the entity's activity log: "-1" asks for it
    Public strActLog As String = "0"
    Public strActLogProg As String = ""
    Public strActLogNomOggLog As String = ""
    Public strActLogDesLog As String = ""

    Public Event RemoteEvent(ByVal sender As Object, ByRef e As NTSEventArgs)

    Public Overridable Function Init(ByRef App As CLE__APP, ByRef oScriptEngine As INT__SCRIPT, ByRef oCleLbmenu As Object, ByVal strTabella As String, ByVal bRemoting As Boolean, ByVal strRemoteServer As String, ByVal strRemotePort As String) As Boolean
        oApp = App
        oScript = oScriptEngine
        oCleComm = oCleLbmenu
        strDittaCorrente = App.Ditta
        Dim oDal As Object = Nothing
        Dim strErr As String = ""
        If Not NTSIstanziaDLL(App.ServerDir, App.NetDir, Me.GetType.Name, strNomeDal, oDal, strErr, bRemoting, strRemoteServer, strRemotePort) Then
            Throw New NTSException(strErr)
        End If
        ocldBase = CType(oDal, CLD__BASE)
        ocldBase.Init(oApp)
        Return True
    End Function

    ''' <summary>The database here is built from schema.sql, so there is no version to check.</summary>
    Public Sub SetDbVersionNeeded(ByVal nMaj As Integer, ByVal nMin As Integer)
    End Sub

    ''' <summary>The modules licensed to the company: there is no licence server here, so none is.</summary>
    Public Function ModuliDittaDitt(ByVal strDitta As String) As Integer
        Return 0
    End Function

    Public Function ModuliExtDittaDitt(ByVal strDitta As String) As Integer
        Return 0
    End Function

    Public Function ModuliSupDittaDitt(ByVal strDitta As String) As Integer
        Return 0
    End Function

    ''' <summary>Raises RemoteEvent at once, so the host can answer through e.RetValue before it returns.</summary>
    Public Sub ThrowRemoteEvent(ByRef e As NTSEventArgs)
        RaiseEvent RemoteEvent(Me, e)
    End Sub

    Public Overridable Sub BeforeColUpdate(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
    End Sub

    Public Overridable Sub AfterColUpdate(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
    End Sub

    Public Overridable Sub SetDefaultValue(ByRef ds As DataSet)
    End Sub

    ''' <summary>Checks the typed value against its column: length of text, number or date for the other types.</summary>
    Public Function CheckCellaShort(ByVal e As DataColumnChangeEventArgs, ByRef strErr As String) As Boolean
        Dim oVal As Object = e.ProposedValue
        strErr = ""
        If oVal Is Nothing OrElse IsDBNull(oVal) Then Return True
        Dim oCol As DataColumn = e.Column
        If oCol.DataType Is GetType(String) Then
            If oCol.MaxLength > 0 AndAlso oVal.ToString.Length > oCol.MaxLength Then
                strErr = oApp.Tr(Me, 1, "Il valore indicato supera la lunghezza del campo '" & oCol.ColumnName & "'")
                Return False
            End If
        ElseIf oCol.DataType Is GetType(Date) Then
            If oVal.ToString <> "" AndAlso Not IsDate(oVal) Then
                strErr = oApp.Tr(Me, 2, "Data non valida")
                Return False
            End If
        ElseIf oVal.ToString <> "" AndAlso Not IsNumeric(oVal) Then
            strErr = oApp.Tr(Me, 3, "Valore numerico non valido")
            Return False
        End If
        Return True
    End Function

    ''' <summary>Two cell values are the same value: as numbers when both are numbers, else as trimmed text.</summary>
    Public Function ValoriUguali(ByVal strVal1 As String, ByVal strVal2 As String) As Boolean
        If IsNumeric(strVal1) AndAlso IsNumeric(strVal2) Then Return CDec(strVal1) = CDec(strVal2)
        Return strVal1.Trim = strVal2.Trim
    End Function
End Class
