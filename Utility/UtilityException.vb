' Exception type for this library whose Message adds a line naming the library and, when set, the
' place of the error.
Imports Extensions

<Serializable>
Public Class UtilityException
    Inherits Exception

    Private _dll As String = "Utility"

    Public Overrides ReadOnly Property Message As String
        Get
            ' With message "x" and HataYeri "Load", the text is "x", then a new line, then
            ' "Utility.Load".
            Return MyBase.Message & vbNewLine & _dll & If(HataYeri.ExNotEmpty, "." & HataYeri, "")
        End Get
    End Property

    Public HataYeri As String = String.Empty
    ''' <summary>
    ''' Only stored here; this class never reads it.
    ''' </summary>
    Public Beklet As Boolean

    Public Sub New()
    End Sub

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, hataYeri As String)
        MyBase.New(message)
        Me.HataYeri = hataYeri
    End Sub

    Public Sub New(message As String, hataYeri As String, beklet As Boolean)
        MyBase.New(message)
        Me.HataYeri = hataYeri
        Me.Beklet = beklet
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    <Security.SecuritySafeCritical>
    Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

End Class
