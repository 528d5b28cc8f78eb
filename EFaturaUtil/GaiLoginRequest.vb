''' <summary>
''' Holds the user name and password passed to its constructor, unchecked.
''' </summary>
Public Class GaiLoginRequest
    Public Property userName As String
    Public Property password As String
    Public Sub New(userName As String, password As String)
        Me.userName = userName
        Me.password = password
    End Sub
End Class
