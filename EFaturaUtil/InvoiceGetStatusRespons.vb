''' <summary>
''' Wraps a caller's UUID list for status lookup, defaulting uuidType to DocumentUUID and direction
''' to Outgoing.
''' </summary>
Public Class InvoiceGetStatusRespons
    Property uuidList As List(Of String)
    Property uuidType As String = "DocumentUUID"
    Property documentDirection As String = "Outgoing"
    Public Sub New(ByVal uid As List(Of String))
        uuidList = uid
    End Sub
End Class
