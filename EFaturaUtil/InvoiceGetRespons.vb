''' <summary>
''' Describes a single-document fetch: the constructor sets uuid, documentDirection and outputType,
''' replacing their defaults, while uuidType stays DocumentUUID and binary data stays included and
''' compressed.
''' </summary>
Public Class InvoiceGetRespons
    Property outputType As String = "Pdf"
    Property uuidType As String = "DocumentUUID"
    Property uuid As String
    Property documentDirection As String = "Outgoing"
    Property includeInvoiceBinaryData As Boolean = True
    Property compressedBinaryData As Boolean = True
    Property mappingCode As String = ""
    Public Sub New(ByVal uid As String, ByVal documentDirection As String, ByVal outputType As String)
        Me.uuid = uid
        Me.documentDirection = documentDirection
        Me.outputType = outputType
    End Sub
End Class
