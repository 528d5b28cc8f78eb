''' <summary>
''' Holds the reply to an accept or reject send. IsSucces is False when status is Nothing, otherwise
''' it is a case-insensitive match to success.
''' </summary>
Public Class InvoiceSendAcceptRejectResult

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
