Public Class GaiResponse(Of T)
    Public Property totalCount As Integer
    Public Property status As Boolean
    Public Property message As String
    Public Property exceptionMessage As String 'hata nedeni - mesela başka bir dil dest (ingilizce gibi)
    Public Property data As T


    Public ReadOnly Property IsSuccess As Boolean
        Get
            ' A true status with no data still counts as failure.
            Return status AndAlso Not IsNothing(data)
        End Get
    End Property
End Class
