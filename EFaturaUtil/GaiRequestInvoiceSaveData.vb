''' <summary>
''' Marks the listed incoming invoices as read (isRead of GaiResponseInvoiceDatum).
''' </summary>
Public Class GaiRequestInvoiceSaveData
    Public Property ettnList As List(Of String)
    Public Property isRead As Boolean
End Class
