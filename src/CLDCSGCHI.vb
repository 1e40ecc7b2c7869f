' The entity's own data layer: created by CLE__BASE.Init from the name "BDCSGCHI".
Public Class CLDCSGCHI
    Inherits CLD__BASE

    Public Overridable Function GetTabpeca(ByVal strDitta As String, ByRef dttPeca As DataTable) As Boolean
        dttPeca = OpenRecordset("SELECT * FROM TABPECA WHERE codditt = @p0", strDitta)
        Return True
    End Function
End Class
