''' <summary>
''' Requests a document by UUID in a given output type. Binary data inclusion and compression both
''' default to True, and documentId stays Nothing.
''' </summary>
Public Class MustahsilGetResponse

    Public Property documentId() As String
    Public Property documentUuid() As String
    Public Property outputType() As String
    Public Property includeDocumentBinaryData() As Boolean = True
    Public Property compressedBinaryData() As Boolean = True

    Public Sub New(uid As String, outputType As String)
        Me.documentUuid = uid
        Me.outputType = outputType
    End Sub

End Class
