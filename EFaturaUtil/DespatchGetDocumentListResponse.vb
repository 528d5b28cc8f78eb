''' <summary>
''' Holds the filters for listing despatch documents. The constructor filters incoming documents by
''' creation date, from N days before today up to tomorrow, both at midnight. For example, N=3 on
''' the 10th gives the 7th to the 11th. The status filters stay Nothing.
''' </summary>
Public Class DespatchGetDocumentListResponse
#Region "Get"
    Public Property filterDateType As String
    Public Property startDate As Date
    Public Property endDate As Date
    Public Property outgoingDespatchAdviceStatus As String
    Public Property incomingDespatchAdviceStatus As String
    Public Property documentDirection As String
    Public Property erpRecievedStatus As String
    Public Property erpStatus As String

    Public Sub New(ByVal kacGunlukBelgeAlinacak As Integer)
        filterDateType = "CreateDate"
        documentDirection = "Incoming"
        startDate = Now.Date.AddDays(-1 * kacGunlukBelgeAlinacak)
        endDate = Now.Date.AddDays(+1)
    End Sub
#End Region

End Class
