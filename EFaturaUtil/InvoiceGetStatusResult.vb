''' <summary>
''' Holds the result of a status query. It has an overall status in text, numeric and description
''' form, plus a list of per-invoice entries. Each InvoiceStatus entry carries its own status codes,
''' read flag and document id.
''' </summary>
Public Class InvoiceGetStatusResult

    Public Property status() As String
    Public Property statusEnumValue() As Integer
    Public Property statusDescription() As String
    Public Property traceId() As Object
    Public Property invoiceStatuses() As List(Of InvoiceStatus)

    Public Function IsSucces() As Boolean
        ' A missing status counts as failure, so ToString is never called on Nothing.
        If IsNothing(status) Then
            Return False
        End If
        ' Case is ignored, so "SUCCESS" passes and "failed" does not.
        Return status.ToString().ToLower()="success"
    End Function
End Class

Public Class InvoiceStatus

    Public Property invoiceUUID() As String
    Public Property invoiceID() As String
    Public Property envelopeUUID() As String
    Public Property status() As String
    Public Property statusEnumValue() As Integer
    Public Property statusDescription() As String
    Public Property gibStatus() As String
    Public Property gibStatusMessage() As String
    Public Property erpRecievedStatus() As String
    Public Property erpRecievedStatusEnumValue() As Integer
    Public Property erpStatus() As Object
    Public Property isRead() As Boolean
    Public Property documentId() As String

End Class
