' Stand-in for the ERP host: the warehouse-document engine (CLEMGDOCU) and the delivery-note engine built on it (CLEVEBOLL).
Public Class CLEMGDOCU
    Inherits CLE__BASE

    Public dttET As DataTable
    Public dttEC As DataTable
    Public bInNuovoDocSilent As Boolean = False
    Public bDisabilitaCheckAnnoData As Boolean = False
    Public bInImportRigheOrd As Boolean = False
    Protected strTipoDoc As String = ""

    Public Overridable Function InitExt() As Boolean
        Return True
    End Function

    ''' <summary>Opens a document of type strTipork: a new one is empty.</summary>
    Public Overridable Function ApriDoc(ByVal strDitta As String, ByVal bNuovo As Boolean, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef ds As DataSet) As Boolean
        strTipoDoc = strTipork
        ds = New DataSet
        dsShared = ds
        Return True
    End Function

    Public Overridable Sub ResetVar()
        bInNuovoDocSilent = False
        bDisabilitaCheckAnnoData = False
        bInImportRigheOrd = False
    End Sub
End Class

Public Class CLEVEBOLL
    Inherits CLEMGDOCU
End Class
