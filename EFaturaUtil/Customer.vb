''' <summary>
''' Holds one customer's identity and title; ResponseAuthSuper carries an array of these.
''' </summary>
Public Class Customer
    Public Property identity As String
    Public Property title As String
End Class
