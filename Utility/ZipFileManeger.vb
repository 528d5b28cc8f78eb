' A single process-wide instance wraps the ZipFile helpers, packing a folder into an archive and
' unpacking an archive into a folder.
Imports System.IO.Compression

Public Class ZipFileManeger
    Private Shared _instance As ZipFileManeger
    Private Shared ReadOnly [Lock] As New Object
    Public Shared ReadOnly Property GetInstance() As ZipFileManeger
        Get
            ' The lock ensures that concurrent first calls create only one instance.
            SyncLock [Lock]
                If IsNothing(_instance) Then _instance = New ZipFileManeger
            End SyncLock
            Return _instance
        End Get
    End Property

    Private Sub New()

    End Sub

    Public Sub CreateFromDirectory(startPath As String, zipPath As String)
        ' ZipFile throws if the archive file already exists.
        ZipFile.CreateFromDirectory(startPath, zipPath)
    End Sub

    Public Sub ExtractToDirectory(zipPath As String, extractPath As String)
        ZipFile.ExtractToDirectory(zipPath, extractPath)
    End Sub
End Class
