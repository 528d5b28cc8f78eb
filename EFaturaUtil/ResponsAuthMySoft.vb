''' <summary>
''' Token reply fields plus a success flag defaulting to True and a result code.
''' </summary>
Public Class ResponsAuthMySoft
    Public Property access_token As String
    Public Property token_type As String
    Public Property expires_in As Integer
    Public Property refresh_token As String

    Public Property isSuccessed As Boolean = True
    Public Property resultMessageCode As String

End Class
