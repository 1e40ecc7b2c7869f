' Stand-in for the ERP host: the framework's group-by helper on DataTables.
Public Class CLEGROUPBY
    ''' <summary>One row for each distinct value of the fields (comma-separated) among the rows that pass the filter, in the order given.</summary>
    Public Function NTSGroupBy(ByVal dttIn As DataTable, ByRef dttOut As DataTable, ByVal strCampi As String, ByVal strFiltro As String, ByVal strOrdine As String) As Boolean
        Dim dv As New DataView(dttIn, strFiltro, strOrdine, DataViewRowState.CurrentRows)
        dttOut = dv.ToTable(True, strCampi.Replace(" ", "").Split(","c))
        Return True
    End Function
End Class
