''' <summary>
''' Property holder for values of a login result; it contains no logic or checks.
''' </summary>
Public Class LoginResult
    Property api As String
    Property type As Int32
    Property changedAt As DateTime
    Property company As String
    Property store As String
    Property qr As String
    Property until As DateTime
    Property token As String
End Class
