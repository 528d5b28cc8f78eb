''' <summary>
''' Two property bags: one holds user and alias types; the other a status, description, byte payload
''' and trace id.
''' </summary>
Public Class InvoiceCustomerListResponse
    Public Property userType As String
    Public Property aliasType As String
End Class

Public Class InvoiceCustomerListResult
    Public Property [status] As String
    Public Property [statusDescription] As String
    Public Property userListData As Byte()
    Public Property traceId As String
End Class
