Public Class JwtToken
    Public Property accessToken As String
    Public Property expiration As Date
    Public Function hasTokenTime() As Boolean
        ' Minutes from expiration to now. This is negative before expiration, so only a future
        ' expiration returns True.
        Return DateDiff(DateInterval.Minute, expiration, Date.Now) < 0 'süresi dolmadıysa gecerli token var
    End Function
End Class
