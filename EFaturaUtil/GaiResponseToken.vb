''' <summary>
''' Token reply whose jwtToken carries an expiration, which JwtToken.hasTokenTime compares with the
''' current time.
''' </summary>
Public Class GaiResponseToken
    Public Property jwtToken As JwtToken
    Public Property refreshToken As String
    Public Property message As String
    Public Property status As Boolean
End Class
