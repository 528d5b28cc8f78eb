''' <summary>
''' Fixes the data type of GaiResponse to a list of GaiResponseInvoiceDatum.
''' </summary>
Public Class GaiResponseInvoiceList
    Inherits GaiResponse(Of List(Of GaiResponseInvoiceDatum))
End Class
