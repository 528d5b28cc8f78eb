''' <summary>
''' Payload for sending an invoice as a UBL string, with its e-document type.
''' </summary>
Public Class SendInvoiceResponse
        Public Property invoiceTypeUblString As String
        Public Property eDocumentType As String
        Public Property prefix As String
        Public Property pkAlias As String
        Public Property gbAlias As String
        Public Property xsltName As String
        Public Property tenantIdentifierNumber As String
    End Class
