''' <summary>
''' Holds a lookup reply with the isEInvoiceUser flag and a status. IsSucces is True only when
''' status equals success, ignoring case.
''' </summary>
Public Class InvoiceIsCustomerResult

    Public Property isEInvoiceUser() As Boolean
    Public Property status() As String
    Public Property statusDescription() As String
    Public Property traceId() As String

    Public Function IsSucces() As Boolean
        If IsNothing(status) Then
            Return False
        End If
        Return status.ToString().ToLower()="success"
    End Function
End Class
