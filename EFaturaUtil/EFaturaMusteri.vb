''' <summary>
''' One registered e-invoice user from the GIB user list.
''' </summary>
Public Class EFaturaMusteri
    Public Property Aliass As String
    Public Property AliasCrateDate As Date
    Public Property FirstCreationTime As Date
    Public Property IsExist As Boolean
    Public Property RegisterTime As Date
    Public Property TaxPersonelId As String
    Public Property Type As String
    Public Property Name As String
End Class
