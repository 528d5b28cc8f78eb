''' <summary>
''' Despatch send reply: succeed, message and errorCode around one DespatchData holding ETTN and
''' document number.
''' </summary>
Public Class SendDecpatchResult
    Public Property data As DespatchData
    Public Property succeed As Boolean
    Public Property message As String
    Public Property errorCode As String
    Public Property afterValue As Integer
End Class

Public Class DespatchData
    Public Property despatchETTN As String
    Public Property docNo As String
End Class
