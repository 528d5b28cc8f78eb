' Holds the models for sending a despatch advice and for querying status. DespatchSendResult
' stores a send outcome and turns its status code into readable text through a dictionary that all
' instances share, which the first constructor call fills. DespatGetStatusResponse is built from a
' single UUID, with fixed values for the UUID type and the direction. DespatGetStatusResult wraps
' an overall status and a list of DespatchAdviceStatus entries, and each entry has its own UUID,
' id, status and the gib and ERP fields. The two results judge success differently: a send counts
' when its status begins with "accepted" and its id is long enough, while a status query needs
' exactly "success".
Imports System.Collections.Generic
Imports System.Security.Permissions

Public Class DespatchSendResult
    ''' <summary>
    ''' This table is shared by every instance and filled once by the constructor. No comparer is
    ''' given, so lookups match keys exactly and are case-sensitive, which means "accepted" would
    ''' not find the "Accepted" entry.
    ''' </summary>
    Private Shared errors As New Dictionary(Of String, String)

    Public Property despatchAdviceId() As String
        Set(ByVal value As String)
            _despatchAdviceId = value
        End Set
        Get
            Return _despatchAdviceId
        End Get
    End Property

    Private _despatchAdviceId As String

    Public Property despatchAdviceUUID() As String
        Set(ByVal value As String)
            _despatchAdviceUUID = value
        End Set
        Get
            Return _despatchAdviceUUID
        End Get
    End Property

    Private _despatchAdviceUUID As String

    Public Property envelopeUUID() As String
        Set(ByVal value As String)
            _envelopeUUID = value
        End Set
        Get
            Return _envelopeUUID
        End Get
    End Property

    Private _envelopeUUID As String

    Public Property senderGbAlias() As String
        Set(ByVal value As String)
            _senderGbAlias = value
        End Set
        Get
            Return _senderGbAlias
        End Get
    End Property

    Private _senderGbAlias As String

    Public Property receiverPkAlias() As String
        Set(ByVal value As String)
            _receiverPkAlias = value
        End Set
        Get
            Return _receiverPkAlias
        End Get
    End Property

    Private _receiverPkAlias As String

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

    Public Property documentUrl() As String
        Set(ByVal value As String)
            _documentUrl = value
        End Set
        Get
            Return _documentUrl
        End Get
    End Property

    Private _documentUrl As String

    ''' <summary>
    ''' The result is the message from the table, then a space, then statusDetails, or an empty
    ''' string when statusDetails is Nothing. For example, status "DuplicateUUID" with details "x"
    ''' gives that entry's text plus " x". A status that is not in the table gives the fixed
    ''' fallback text and drops the details. The table is always filled by now, because an instance
    ''' exists only after New has run.
    ''' </summary>
    Public Function GetErrorMessage() As String
        If errors.ContainsKey(Me.status) Then
            Return errors(Me.status) & " " & (If(Not IsNothing(Me.statusDetails), Me.statusDetails, ""))
        Else
            Return "Bilinmeye hata"
        End If
    End Function


    ''' <summary>
    ''' The status is lowercased before the prefix test, so both "Accepted" and "AcceptedAsDraft"
    ''' pass. despatchAdviceId must also be non-Nothing and at least 16 characters long, so status
    ''' "Accepted" with a 15-character id gives False. AndAlso stops before .Length when the id is
    ''' Nothing, so that case returns False without throwing.
    ''' </summary>
    Public Function IsSucces() As Boolean
        If IsNothing(status) Then Return False
        Return status.ToLower().StartsWith("accepted") AndAlso Not IsNothing(despatchAdviceId) AndAlso despatchAdviceId.Length >= 16
    End Function

    ''' <summary>
    ''' Entries are written only while the shared table is empty, so only the first instance fills
    ''' it and later instances skip this block. The keys must equal the incoming status codes
    ''' exactly for GetErrorMessage to find them. Every message after "Accepted" begins with a
    ''' space.
    ''' </summary>
    Public Sub New()
        If errors.Count = 0 Then
            errors("Accepted") = "e-İrsaliye kabul edildi"
            errors("AcceptedAsDraft") = " e-İrsaliye taslak olarak alındı"
            errors("ConfigurationError") = " Konfigürasyon hatası"
            errors("UnregisteredService") = " Aktif olmayan servis"
            errors("InputValidationFailed") = " Doğrulama başarısız oldu"
            errors("MappingFailed") = " Mapping hatası"
            errors("InvalidReceiver") = " Geçersiz alıcı"
            errors("InvalidSender") = " Geçersiz satıcı"
            errors("SchemaSchematronValidationFailed") = " Şema/ Şematron hatası"
            errors("SignatureValidationFailed") = " İmza doğrulama hatası"
            errors("IdNumberError") = " e-İrsaliye numarası hatası"
            errors("DuplicateUUID") = " Aynı UUID değeri sistemde mevcut"
            errors("DuplicateID") = " Aynı e-İrsaliye numarası sistemde mevcut"
            errors("SendingError") = " Gönderim hatasıv"
        End If
    End Sub
End Class


Public Class DespatGetStatusResponse

    ''' <summary>
    ''' uuidType and documentDirection always start with the same fixed values, and only uuid comes
    ''' from the argument. All three remain settable after construction.
    ''' </summary>
    Public Sub New(ByVal uid As String)
        uuidType = "DocumentUUID"
        documentDirection = "Outgoing"
        uuid = uid
    End Sub


    Public Property uuidType() As String
        Set(ByVal value As String)
            _uuidType = value
        End Set
        Get
            Return _uuidType
        End Get
    End Property

    Private _uuidType As String

    Public Property uuid() As String
        Set(ByVal value As String)
            _uuid = value
        End Set
        Get
            Return _uuid
        End Get
    End Property

    Private _uuid As String

    Public Property documentDirection() As String
        Set(ByVal value As String)
            _documentDirection = value
        End Set
        Get
            Return _documentDirection
        End Get
    End Property

    Private _documentDirection As String
End Class


''' <summary>
''' This class holds the status of one despatch advice inside a DespatGetStatusResult list. Its
''' strings start as Nothing and isRead starts as False, until they are assigned.
''' </summary>
Public Class DespatchAdviceStatus

    Public Property despatchAdviceUUID() As String
        Set(ByVal value As String)
            _despatchAdviceUUID = value
        End Set
        Get
            Return _despatchAdviceUUID
        End Get
    End Property

    Private _despatchAdviceUUID As String

    Public Property despatchAdviceID() As String
        Set(ByVal value As String)
            _despatchAdviceID = value
        End Set
        Get
            Return _despatchAdviceID
        End Get
    End Property

    Private _despatchAdviceID As String

    Public Property envelopeUUID() As String
        Set(ByVal value As String)
            _envelopeUUID = value
        End Set
        Get
            Return _envelopeUUID
        End Get
    End Property

    Private _envelopeUUID As String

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

    Public Property gibStatus() As String
        Set(ByVal value As String)
            _gibStatus = value
        End Set
        Get
            Return _gibStatus
        End Get
    End Property

    Private _gibStatus As String

    Public Property gibStatusMessage() As String
        Set(ByVal value As String)
            _gibStatusMessage = value
        End Set
        Get
            Return _gibStatusMessage
        End Get
    End Property

    Private _gibStatusMessage As String

    Public Property erpRecievedStatus() As String
        Set(ByVal value As String)
            _erpRecievedStatus = value
        End Set
        Get
            Return _erpRecievedStatus
        End Get
    End Property

    Private _erpRecievedStatus As String

    Public Property erpStatus() As String
        Set(ByVal value As String)
            _erpStatus = value
        End Set
        Get
            Return _erpStatus
        End Get
    End Property

    Private _erpStatus As String

    Public Property isRead() As Boolean
        Set(ByVal value As Boolean)
            _isRead = value
        End Set
        Get
            Return _isRead
        End Get
    End Property

    Private _isRead As Boolean
End Class


Public Class DespatGetStatusResult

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

    Public Property traceId() As String
        Set(ByVal value As String)
            _traceId = value
        End Set
        Get
            Return _traceId
        End Get
    End Property

    Private _traceId As String

    ''' <summary>
    ''' This list is Nothing until it is assigned, because no constructor creates it, so callers
    ''' must check for Nothing before they iterate.
    ''' </summary>
    Public Property despatchAdviceStatuses() As List(Of DespatchAdviceStatus)
        Set(ByVal value As List(Of DespatchAdviceStatus))
            _despatchAdviceStatuses = value
        End Set
        Get
            Return _despatchAdviceStatuses
        End Get
    End Property

    Private _despatchAdviceStatuses As List(Of DespatchAdviceStatus)

    ''' <summary>
    ''' Success here needs an exact match after lowercasing, so "SUCCESS" passes. Unlike
    ''' DespatchSendResult, a matching prefix such as "successful" is not enough.
    ''' </summary>
    Public Function IsSucces() As Boolean
        If IsNothing(status) Then Return False
        Return status.ToLower = "success"
    End Function
End Class
