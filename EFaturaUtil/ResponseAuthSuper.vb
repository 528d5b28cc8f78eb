''' <summary>
''' Holds an authentication reply: its token, customers and user info. hasTokenTime returns True
''' while fewer than 1400 minute boundaries have passed since createTime.
''' </summary>
Public Class ResponseAuthSuper
    Public Property isSuccessed As Boolean
    Public Property accessToken As String
    Public Property resultMessageCode As String

    Public Property customers As Customer()
    Public Property userInfo As UserInfo

    Public Property createTime As Date

    Public Function hasTokenTime() As Boolean
        Return DateDiff(DateInterval.Minute, createTime, Date.Now) < 1400
    End Function
End Class
