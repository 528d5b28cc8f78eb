''' <summary>
''' GetAllNewInboxInvoice takes no filter: every unread incoming invoice comes back.
''' </summary>
Public Class GaiRequestInvoiceList
End Class
