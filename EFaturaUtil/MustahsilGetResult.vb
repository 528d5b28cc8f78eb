''' <summary>
''' Pairs a fetched receipt with its status, trace id and a raw byte payload, as plain properties
''' with no logic.
''' </summary>
Public Class MustahsilGetResult
    Public Property EProducersReceipt As EProducersReceipt
    Public Property Status As String
    Public Property StatusEnumValue As Long
    Public Property StatusDescription As Object
    Public Property TraceId As Object
    Public Property data As Byte()
End Class
