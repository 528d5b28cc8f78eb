''' <summary>
''' Document-list filter defaulting to incoming documents by document date; the constructor sets the
''' date window.
''' </summary>
Public Class InvoiceGetDocumenListResponse
    Public Property filterDateType As String = "DocumentDate"
    Public Property startDate As DateTime
    Public Property endDate As DateTime
    Public Property outgoingInvoiceStatus As String
    Public Property incomingInvoiceStatus As String
    Public Property documentDirection As String = "Incoming"
    Public Property erpRecievedStatus As String
    Public Property erpStatus As String


    Public Sub New(kacGunlukBelgeAlinacak As Integer)
        startDate = Now.Date.AddDays(-1 * kacGunlukBelgeAlinacak)
        ' Tomorrow at midnight, so all of today is covered; N=3 on the 10th spans the 7th to the
        ' 11th.
        endDate = Now.Date.AddDays(+1)
    End Sub

End Class
