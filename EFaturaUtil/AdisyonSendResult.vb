Imports Extensions

Public Class AdisyonSendResult
        Public Property documentId As String
        Public Property documentUuid As String
        Public Property status As String
        Public Property statusEnumValue As Integer
        Public Property statusDetails As String
        Public Property documentUrl As String
        Public Property envelopeUUID As String
        Public Property isSuccess As Boolean
        Public Property resultMessage As String
        Public Property traceId As String
        Public Property description As String
        Public Property statusDescription As String
        Public Property errorMessage As String
        Public Property isAdded As Boolean
        Public Property isUpdated As Boolean
        Public Property isDeleted As Boolean
        Public Property isApproved As Boolean
        Public Property completed As Boolean

        ''' <summary>
        ''' Starts from errorMessage, or "" when it is not set. statusDescription is added after a
        ''' space only when ExNotEmpty holds, so "E" and "S" give "E S".
        ''' </summary>
        Public ReadOnly Property Message As String
            Get
                Dim _message = If(errorMessage, "")
                If statusDescription.ExNotEmpty() Then
                    _message = _message + " " + statusDescription.ToString()
                End If

                Return _message
            End Get
        End Property
    End Class
