''' <summary>
''' Status of one document, found by ettn, docNo or refNo, with status kept as free text.
''' </summary>
Public Class GaiResponseInvoiseStatus
    Public Property ettn As String
    Public Property docNo As String
    Public Property refNo As String
    Public Property status As String
    Public Property description As String
    Public Property envelopeIdentifier As String
End Class
