''' <summary>
''' Holds the result of fetching an e-archive document: the document object, its raw bytes, a status
''' string with a numeric status value, a description and a trace id. Each property only reads and
''' writes its backing field, with no checks or conversion. statusDescription and traceId declare no
''' type, so they are Object and accept any value.
''' </summary>
Public Class ArciveGetResult

    Private _earchiveInvoice As EarchiveInvoice
    Public Property earchiveInvoice() As EarchiveInvoice
        Get
            Return _earchiveInvoice
        End Get
        Set(ByVal value As EarchiveInvoice)
            _earchiveInvoice = value
        End Set
    End Property

    Private _data As Byte()
    Public Property data() As Byte()
        Get
            Return _data
        End Get
        Set(ByVal value As Byte())
            _data = value
        End Set
    End Property

    Private _status As String
    Public Property status() As String
        Get
            Return _status
        End Get
        Set(ByVal value As String)
            _status = value
        End Set
    End Property

    Private _statusEnumValue As Integer
    Public Property statusEnumValue() As Integer
        Get
            Return _statusEnumValue
        End Get
        Set(ByVal value As Integer)
            _statusEnumValue = value
        End Set
    End Property

    Private _statusDescription
    Public Property statusDescription()
        Get
            Return _statusDescription
        End Get
        Set(ByVal value)
            _statusDescription = value
        End Set
    End Property

    Private _traceId
    Public Property traceId()
        Get
            Return _traceId
        End Get
        Set(ByVal value)
            _traceId = value
        End Set
    End Property

End Class
