''' <summary>
''' Request for sending an invoice. xsltCode starts as "EFIS" but can be changed afterwards.
''' isOnlineSale and includeDocumentData default to False.
''' </summary>
Public Class EfisSendResponse

    ''' <summary>
    ''' The only constructor takes no arguments, so a new request always carries the default
    ''' xsltCode and every other member at its type default until a caller assigns it.
    ''' </summary>
    Public Sub New()
        xsltCode = "EFIS"
    End Sub


    ''' <summary>
    ''' Setters store values without checking them, so an empty string, Nothing or any unexpected
    ''' value for sendingType passes through unchanged.
    ''' </summary>
    Public Property sendingType() As String
        Set(ByVal value As String)
            _sendingType = value
        End Set
        Get
            Return _sendingType
        End Get
    End Property

    Private _sendingType As String

    ''' <summary>
    ''' Nothing here ties erpReferenceId to invoiceIdPrefix or invoiceData or checks that they
    ''' agree.
    ''' </summary>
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

    ''' <summary>
    ''' The prefix is stored verbatim, with no trimming, length limit or case change.
    ''' </summary>
    Public Property invoiceIdPrefix() As String
        Set(ByVal value As String)
            _invoiceIdPrefix = value
        End Set
        Get
            Return _invoiceIdPrefix
        End Get
    End Property

    Private _invoiceIdPrefix As String

    ''' <summary>
    ''' The invoice document goes as a single string. Every string field except xsltCode stays
    ''' Nothing unless set.
    ''' </summary>
    Public Property invoiceData() As String
        Set(ByVal value As String)
            ' The string is kept as it is given; nothing here parses, encodes or validates it.
            _invoiceData = value
        End Set
        Get
            Return _invoiceData
        End Get
    End Property

    Private _invoiceData As String

    Public Property isOnlineSale() As Boolean
        Set(ByVal value As Boolean)
            _isOnlineSale = value
        End Set
        Get
            Return _isOnlineSale
        End Get
    End Property

    Private _isOnlineSale As Boolean

    ''' <summary>
    ''' As a Boolean this can't be left unset, so an untouched instance reports False rather than an
    ''' absent value.
    ''' </summary>
    Public Property includeDocumentData() As Boolean
        Set(ByVal value As Boolean)
            _includeDocumentData = value
        End Set
        Get
            Return _includeDocumentData
        End Get
    End Property

    Private _includeDocumentData As Boolean

    ''' <summary>
    ''' Assigning Nothing or another code through this setter overwrites the constructor's value,
    ''' and nothing restores it afterwards.
    ''' </summary>
    Public Property xsltCode() As String
        Set(ByVal value As String)
            _xsltCode = value
        End Set
        Get
            Return _xsltCode
        End Get
    End Property

    Private _xsltCode As String
End Class
