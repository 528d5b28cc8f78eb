''' <summary>
''' Carries an identifier together with an alias and its alias type.
''' </summary>
Public Class InvoiceIsCustomerResponse

    Public Property identifier() As String
    Public Property aliasType() As String
    Public Property [alias]() As String

End Class
