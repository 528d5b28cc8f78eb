''' <summary>
''' DespatRedResponse is built through a constructor that sets the reference UUID and the reject
''' reason. rejectCode is not a constructor argument, so it stays Nothing unless the caller assigns
''' it afterwards. The constructor assigns through the public properties, and these store values
''' unchanged, so Nothing or empty arguments pass straight through. DespatRedResult carries the
''' reply fields: receipt advice id and UUID, envelope UUID, supplier and customer aliases, status
''' texts and trace id. Its IsSucces returns False for a Nothing status. Otherwise it lowercases
''' status and requires it to equal "success" exactly, so "SUCCESS" passes and "Rejected" fails.
''' </summary>
Public Class DespatRedResponse

    Public Property refDespatchAdviceUUID() As String
        Set(ByVal value As String)
            _refDespatchAdviceUUID = value
        End Set
        Get
            Return _refDespatchAdviceUUID
        End Get
    End Property

    Private _refDespatchAdviceUUID As String

    Public Property rejectReason() As String
        Set(ByVal value As String)
            _rejectReason = value
        End Set
        Get
            Return _rejectReason
        End Get
    End Property

    Private _rejectReason As String

    Public Property rejectCode() As String
        Set(ByVal value As String)
            _rejectCode = value
        End Set
        Get
            Return _rejectCode
        End Get
    End Property

    Private _rejectCode As String

    Public Sub New(ByVal refDespatchAdviceUUID As String, ByVal rejectReason As String)
        Me.refDespatchAdviceUUID = refDespatchAdviceUUID
        Me.rejectReason = rejectReason
    End Sub
End Class


Public Class DespatRedResult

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
