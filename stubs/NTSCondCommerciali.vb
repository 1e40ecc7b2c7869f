' Stand-in for the ERP host: the commercial-conditions search (price and discounts of an article for a customer).
Public Class NTSCondCommerciali
    ''' <summary>What the search is for: article, customer, list, classes, date and quantities.</summary>
    Public Class DatiInput
        Public strDitta As String = ""
        Public strCodart As String = ""
        Public lConto As Integer = 0
        Public lDestdiv As Integer = 0
        Public nListino As Integer = 0
        Public nFase As Integer = 0
        Public strUnmis As String = ""
        Public strTipoval As String = ""
        Public bConspromo As Boolean = False
        Public dtDatdoc As Date = Now
        Public dQuant As Decimal = 0
        Public dPrezzo As Decimal = 0
        Public nClscar As Integer = 0
        Public nClscan As Integer = 0
        Public nClprar As Integer = 0
        Public nClpran As Integer = 0
        Public nCodage1 As Integer = 0
    End Class

    Public Class DatiPrezzo
        Public dPrezzo As Decimal = 0
    End Class

    Public Class DatiSconti
        Public dSconto1 As Decimal = 0
        Public dSconto2 As Decimal = 0
        Public dSconto3 As Decimal = 0
        Public dSconto4 As Decimal = 0
        Public dSconto5 As Decimal = 0
        Public dSconto6 As Decimal = 0
    End Class

    ''' <summary>An agent's commission: a percentage (dProvv) or an amount per unit (dVprovv).</summary>
    Public Class DatiProvvigione
        Public dProvv As Decimal = 0
        Public dVprovv As Decimal = 0
    End Class

    Public bCalcolaPrezzo As Boolean = False
    Public bCalcolaSconti As Boolean = False
    Public bCalcolaProvvigioni As Boolean = False
    Public Input As New DatiInput
    Public OutputPrezzo As New DatiPrezzo
    Public OutputSconti As New DatiSconti
    Public OutputProvvAgente1 As New DatiProvvigione

    ''' <summary>Clears the flags, the input and the outputs for a new search.</summary>
    Public Sub SvuotaDati()
        bCalcolaPrezzo = False
        bCalcolaSconti = False
        bCalcolaProvvigioni = False
        Input = New DatiInput
        OutputPrezzo = New DatiPrezzo
        OutputSconti = New DatiSconti
        OutputProvvAgente1 = New DatiProvvigione
    End Sub
End Class
