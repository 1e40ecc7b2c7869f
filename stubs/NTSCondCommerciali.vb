' Stand-in for the ERP host: the commercial-conditions search (price and discounts of an article for a customer).
Public Class NTSCondCommerciali
End Class
