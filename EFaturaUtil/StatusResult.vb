''' <summary>
''' Holds a Boolean data and a succeed flag, with message and errorCode typed as Object.
''' </summary>
Public Class StatusResult
        Public Property data As Boolean
        Public Property succeed As Boolean
        Public Property message As Object
        Public Property errorCode As Object
        Public Property afterValue As Integer
    End Class
