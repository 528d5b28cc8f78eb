''' <summary>
''' Singleton facade that forwards a message and its source to LogFile and swallows any exception
''' raised while logging. Log always returns False, so a caller can log and return failure in one
''' statement.
''' </summary>
Public Class Log
    Private Sub New()

    End Sub
    Private Shared _instance As Log
    Private Shared ReadOnly [Lock] As New Object()
    Public Shared ReadOnly Property GetInstance() As Log
        Get
            SyncLock [Lock]
                If IsNothing(_instance) Then
                    _instance = New Log()
                End If
            End SyncLock
            Return _instance
        End Get
    End Property
    Public Function Log(ByRef hatan As String, Optional nerden As String = "") As Boolean
        Try
            LogFile.GetInstance.Log(hatan, nerden)
        Catch ex As Exception
        End Try
        Return False
    End Function
End Class
