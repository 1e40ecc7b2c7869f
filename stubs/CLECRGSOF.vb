' Stand-in for the ERP host: the quote engine.
Public Class CLECRGSOF
    Inherits CLE__BASE

    Public dttET As DataTable
    Public dttEC As DataTable
    Protected strTipoOff As String = ""

    Public Overridable Function InitExt() As Boolean
        Return True
    End Function

    ''' <summary>Opens a quote of type strTipork: a new one is empty.</summary>
    Public Overridable Function ApriOfferta(ByVal strDitta As String, ByVal bNuovo As Boolean, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumoff As Integer, ByVal nRevisione As Integer, ByRef ds As DataSet) As Boolean
        strTipoOff = strTipork
        ds = New DataSet
        dsShared = ds
        Return True
    End Function

    Public Overridable Sub ResetVar()
    End Sub
End Class
