''' <summary>
''' Pairs an identifier with a document type. The constructor takes both and stores them as given,
''' with no check.
''' </summary>
Public Class GaiRequestHasCustomer
    Public Property identifier As String
    ''' <summary>
    ''' "Invoice" or "DespatchAdvice".
    ''' </summary>
    Public Property documentType As String
    Public Sub New(identifier As String, documentType As String)
        Me.identifier = identifier
        Me.documentType = documentType
    End Sub
End Class
