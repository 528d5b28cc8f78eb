''' <summary>
''' Builds accept or reject replies for one invoice UUID. Each factory method sets responseType, and
''' only Reject fills responseMessage.
''' </summary>
Public Class InvoiceSendAcceptRejectResponse

    Public Shared Function Accept(ByVal uid As String) As InvoiceSendAcceptRejectResponse
        Return New InvoiceSendAcceptRejectResponse With {.invoiceUUID = uid, .responseType = "Accept"}
    End Function

    ''' <summary>
    ''' When no message is passed, the fixed Turkish default text is used.
    ''' </summary>
    Public Shared Function Reject(ByVal uid As String, Optional ByVal responseMessage As String = "Fatura kabul edilmemiştir.") As InvoiceSendAcceptRejectResponse
        Return New InvoiceSendAcceptRejectResponse With {.invoiceUUID = uid, .responseType = "Reject", .responseMessage = responseMessage}
    End Function

    ''' <summary>
    ''' Both aliases start as empty strings, while the other properties start as Nothing.
    ''' </summary>
    Public Property senderGbAlias As String = ""
    Public Property receiverPkAlias As String = ""
    Public Property invoiceUUID As String
    Public Property responseType As String
    Public Property responseMessage As String

End Class
