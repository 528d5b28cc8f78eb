''' <summary>
''' DespatKismiKabulResponse has no constructor, so every one of its string fields starts as Nothing
''' and must be set one by one before use. These fields are an ERP reference id, a customer branch
''' code, mapping and XSLT codes, and a receipt advice data payload, and none is checked or
''' transformed on assignment. DespatKismiKabulResult has the same reply shape as the other result
''' classes: identifiers, aliases, status texts and a trace id, all held in plain backing fields.
''' Its IsSucces lowercases status and compares it for an exact "success". For example, "Success"
''' gives True, while "Accepted" or "success_partial" gives False. A Nothing status returns False
''' before any string call is made.
''' </summary>
Public Class DespatKismiKabulResponse

    Public Property erpReferenceId() As String
        Set(ByVal value As String)
            _erpReferenceId = value
        End Set
        Get
            Return _erpReferenceId
        End Get
    End Property

    Private _erpReferenceId As String

    Public Property customerBranchCode() As String
        Set(ByVal value As String)
            _customerBranchCode = value
        End Set
        Get
            Return _customerBranchCode
        End Get
    End Property

    Private _customerBranchCode As String

    Public Property mappingCode() As String
        Set(ByVal value As String)
            _mappingCode = value
        End Set
        Get
            Return _mappingCode
        End Get
    End Property

    Private _mappingCode As String

    Public Property xsltCode() As String
        Set(ByVal value As String)
            _xsltCode = value
        End Set
        Get
            Return _xsltCode
        End Get
    End Property

    Private _xsltCode As String

    Public Property receiptAdviceData() As String
        Set(ByVal value As String)
            _receiptAdviceData = value
        End Set
        Get
            Return _receiptAdviceData
        End Get
    End Property

    Private _receiptAdviceData As String
End Class


Public Class DespatKismiKabulResult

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
