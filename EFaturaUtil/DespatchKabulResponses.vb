''' <summary>
''' DespatKabulResponse carries one reference UUID, which its constructor requires, and
''' DespatKabulResult holds the status fields of a reply, from the receipt advice id and UUID to the
''' aliases, status texts and trace id. Every property is a plain get/set over a private backing
''' field with no checks, so any value, including Nothing, is stored as given. IsSucces on the
''' result returns True only when status, after lowercasing, equals "success" exactly. For example,
''' "SUCCESS" becomes "success" and gives True, while "Success " with a trailing space gives False.
''' A Nothing status returns False without throwing.
''' </summary>
Public Class DespatKabulResponse

    Public Property refDespatchAdviceUUID() As String
        Set(ByVal value As String)
            _refDespatchAdviceUUID = value
        End Set
        Get
            Return _refDespatchAdviceUUID
        End Get
    End Property

    Private _refDespatchAdviceUUID As String

    Public Sub New(ByVal refDespatchAdviceUUID As String)
        Me.refDespatchAdviceUUID = refDespatchAdviceUUID
    End Sub
End Class

Public Class DespatKabulResult

    Public Property receiptAdviceId() As String
        Set(ByVal value As String)
            _receiptAdviceId = value
        End Set
        Get
            Return _receiptAdviceId
        End Get
    End Property

    Private _receiptAdviceId As String

    Public Property receiptAdviceUUID() As String
        Set(ByVal value As String)
            _receiptAdviceUUID = value
        End Set
        Get
            Return _receiptAdviceUUID
        End Get
    End Property

    Private _receiptAdviceUUID As String

    Public Property envelopeUUID() As String
        Set(ByVal value As String)
            _envelopeUUID = value
        End Set
        Get
            Return _envelopeUUID
        End Get
    End Property

    Private _envelopeUUID As String

    Public Property supplierAlias() As String
        Set(ByVal value As String)
            _supplierAlias = value
        End Set
        Get
            Return _supplierAlias
        End Get
    End Property

    Private _supplierAlias As String

    Public Property customerAlias() As String
        Set(ByVal value As String)
            _customerAlias = value
        End Set
        Get
            Return _customerAlias
        End Get
    End Property

    Private _customerAlias As String

    Public Property status() As String
        Set(ByVal value As String)
            _status = value
        End Set
        Get
            Return _status
        End Get
    End Property

    Private _status As String

    Public Property statusDescription() As String
        Set(ByVal value As String)
            _statusDescription = value
        End Set
        Get
            Return _statusDescription
        End Get
    End Property

    Private _statusDescription As String

    Public Property statusDetails() As String
        Set(ByVal value As String)
            _statusDetails = value
        End Set
        Get
            Return _statusDetails
        End Get
    End Property

    Private _statusDetails As String

    Public Property traceId() As String
        Set(ByVal value As String)
            _traceId = value
        End Set
        Get
            Return _traceId
        End Get
    End Property

    Private _traceId As String

    Public Function IsSucces() As Boolean
        If IsNothing(status) Then Return False
        Return status.ToString().ToLower = "success"
    End Function
End Class
