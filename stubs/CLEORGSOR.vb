' Stand-in for the ERP host: the order engine.
Public Class CLEORGSOR
    Inherits CLE__BASE

    Public dttET As DataTable
    Public dttEC As DataTable
    Public bInNuovoDocSilent As Boolean = False
    Public bProgrCambiato As Boolean = False
    Protected strTipoOrd As String = ""

    Public Overridable Function InitExt() As Boolean
        Return True
    End Function

    ''' <summary>Opens an order of type strTipork: a new one is empty.</summary>
    Public Overridable Function ApriOrdine(ByVal strDitta As String, ByVal bNuovo As Boolean, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByRef ds As DataSet) As Boolean
        strTipoOrd = strTipork
        ds = New DataSet
        dsShared = ds
        Return True
    End Function

    Public Overridable Sub ResetVar()
        bInNuovoDocSilent = False
        bProgrCambiato = False
    End Sub
End Class
