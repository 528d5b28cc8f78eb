Imports Extensions

Public Class GaiResponseInvoice
    Public Property status As Boolean
    Public Property message As String
    Public Property exceptionMessage As String 'hata nedeni - mesela başka bir dil dest (ingilizce gibi)
    Public Property id As String
    Public Property refNo As String
    Public ReadOnly Property IsSuccess As Boolean
        Get
            ' A False status short-circuits, so id is only checked when status is True.
            Return status AndAlso id.ExNotEmpty()
        End Get
    End Property
End Class
