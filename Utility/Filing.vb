Imports System.IO

Public Class Filing
    Private Shared _instance As Filing
    Private Shared ReadOnly [Lock] As New Object

    Public Shared ReadOnly Property GetInstance() As Filing
        Get
            SyncLock [Lock]
                If IsNothing(_instance) Then _instance = New Filing
            End SyncLock
            Return _instance
        End Get
    End Property

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Deletes the file if it is there; a missing file is no error.
    ''' </summary>
    Public Sub DeleteFile(path As String)
        If File.Exists(path) Then File.Delete(path)
    End Sub
End Class
