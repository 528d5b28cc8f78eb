''' <summary>
''' Carries an invoice to send. The constructor requires the receiver alias, and every other field,
''' including the invoiceData payload, stays Nothing until set.
''' </summary>
Public Class InvoiceSendResponse

    Public Sub New(receiverPkAlias As String)
        Me.receiverPkAlias = receiverPkAlias
    End Sub

    Public Property senderGbAlias() As String
    Public Property receiverPkAlias() As String
    Public Property erpReferenceId() As String
    Public Property customerBranchCode() As String
    Public Property mappingCode() As String
    Public Property invoiceIdPrefix() As String
    Public Property xsltCode() As String
    Public Property invoiceData() As String

End Class
