''' <summary>
''' Groups invoiceData as a string with two flags and an invoiceIdPrefix.
''' </summary>
Public Class ArchiheSendResponse
        Public Property invoiceData As String
        Public Property isOnlineSale As Boolean
        Public Property includeDocumentData As Boolean
        Public Property invoiceIdPrefix As String
    End Class
