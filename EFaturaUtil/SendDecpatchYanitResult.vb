''' <summary>
''' Holds succeed, message, errorCode and afterValue. Its data points to a DataDecpatchYanit that
''' carries receiptETTN and docNo strings.
''' </summary>
Public Class SendDecpatchYanitResult
        Public Property data As DataDecpatchYanit
        Public Property succeed As Boolean
        Public Property message As String
        Public Property errorCode As String
        Public Property afterValue As Integer
    End Class

    Public Class DataDecpatchYanit
        Public Property receiptETTN As String
        Public Property docNo As String
    End Class
