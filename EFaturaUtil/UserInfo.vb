''' <summary>
''' Holds the user's name and surname, and the identity and title of the customer they are logged in
''' under.
''' </summary>
Public Class UserInfo
    Public Property name As String
    Public Property surname As String
    Public Property loggedCustomerIdentity As String
    Public Property loggedCustomerTitle As String
End Class
