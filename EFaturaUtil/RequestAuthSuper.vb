''' <summary>
''' Carries an e-mail address, a password and a customer identity for an authentication request;
''' clientType starts as "WebService".
''' </summary>
Public Class RequestAuthSuper
    Public Property clientType As String = "WebService"
    Public Property eMail As String
    Public Property password As String
    Public Property customerIdentity As String

    Public Sub New(ByVal mail As String, ByVal pasword As String, ByVal vkn As String)
        eMail = mail
        password = pasword
        customerIdentity = vkn
    End Sub
End Class
