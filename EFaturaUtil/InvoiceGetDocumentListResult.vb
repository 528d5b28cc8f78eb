' Carries a document-list result: InvoiceList entries plus status text, numeric status,
' description and trace id.
Imports Newtonsoft.Json
Public Class InvoiceGetDocumentListResult
    Property invoiceList As List(Of InvoiceList)
    Property status As String
    Property statusEnumValue As Integer
    Property statusDescription As String
    Property traceId As Object
End Class
