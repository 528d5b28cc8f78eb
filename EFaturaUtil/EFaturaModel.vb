' Plain property classes mirror the service's replies and one request about despatch documents.
' The list and status results wrap their data in the same succeed, message, errorCode and
' afterValue fields. The request class fills in its own date window in its constructor.
Imports Utility
Public Class DespacthGetDocumentMyResult
    Public Property data As List(Of DespacthDatum)
    Public Property succeed As Boolean
    Public Property message As Object
    Public Property errorCode As Object
    Public Property afterValue As Integer
End Class

Public Class DespacthDatum
    Public Property id As Integer
    Public Property eDespatchType As String
    Public Property despatchStatusText As String
    Public Property ettn As String
    Public Property docNo As String
    Public Property docDate As Date
    Public Property pkAlias As String
    Public Property gbAlias As String
    Public Property vknTckn As String
    Public Property accountName As String
    Public Property lineExtensionAmount As Double
    Public Property payableAmount As Double
    Public Property createDate As Object
End Class
Public Class DespatcGetStatusResultMySoft
    Public Property data As DespatcGetStatus
    Public Property succeed As Boolean
    Public Property message As String
    Public Property errorCode As String
    Public Property afterValue As Integer
End Class

Public Class DespatcGetStatus
    Public Property id As Integer
    Public Property despatchETTN As String
    Public Property docNo As String
    Public Property despatchStatusText As String
    Public Property envelopeStatusCode As Integer
    Public Property envelopeStatusText As String
    Public Property tryCount As Integer
End Class


Public Class DespatchGetDocumentResponse
    Public Property startDate As String

    Public Property endDate As String

    Public Property afterValue As Integer

    Public Property limit As Integer

    Public Property tenantIdentifierNumber As String

    Public Sub New(kacGunlukBelgeAlinacak As Integer)
        ' CStr formats the dates with the current culture. With kacGunlukBelgeAlinacak = 3 on day
        ' 10, startDate is day 7 and endDate is day 11, so the window also covers all of today.
        ' The caller must set afterValue, limit and tenantIdentifierNumber.
        Me.startDate = CStr(Now.Date.AddDays(-1 * kacGunlukBelgeAlinacak))
        Me.endDate = CStr(Now.Date.AddDays(1))
    End Sub

End Class


Public Class GetZipRequest
    ''' <summary>
    ''' Holds raw bytes, unlike the typed data of the other results.
    ''' </summary>
    Property data As Byte()
    Property succeed As Boolean
    Property message As String
    Property errorCode As String
    Property afterValue As Integer
End Class
