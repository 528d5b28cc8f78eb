''' <summary>
''' Holds the reply to a send and judges success from its status text and document id.
''' </summary>
Public Class MustahsilSendResult

    Public Property documentId As String
    Public Property documentUuid As String
    Public Property status As String
    Public Property statusDescription As String
    Public Property statusDetails As String
    Public Property traceId As String

    ''' <summary>
    ''' Returns statusDetails, not statusDescription.
    ''' </summary>
    Public Function GetErrorMessage() As String
        Return statusDetails
    End Function
    ''' <summary>
    ''' A Nothing status gives False. Otherwise the status must start with "accepted" in any letter
    ''' case and documentId must have at least 16 characters, so "Accepted" with a 10-character id
    ''' still gives False.
    ''' </summary>
    Public Function IsSucces() As Boolean
        If IsNothing(status) Then
            Return False
        End If
        Return status.ToString.ToLower.StartsWith("accepted") AndAlso
            Not IsNothing(documentId) AndAlso documentId.Length >= 16
    End Function

End Class
