''' <summary>
''' Carries a list of DespatchAdvice records, a list of raw byte payloads, and status and trace
''' fields.
''' </summary>
Public Class DespatchGetResult
    Public Property despatchAdvices As List(Of DespatchAdvice)
    Public Property outputDatas As List(Of Byte())
    Public Property status As String
    Public Property statusEnumValue As Integer
    Public Property statusDescription
    Public Property traceId

End Class
