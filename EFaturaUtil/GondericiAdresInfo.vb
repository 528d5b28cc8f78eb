''' <summary>
''' One EBELGE_FIRMA_ADRES row: the firm address that profiles with LOKASYON 0 take.
''' </summary>
Public Class GondericiAdresInfo
    Public Property ADRES As String
    Public Property ILCE As String
    Public Property IL As String
    Public Property POSTA_KODU As String
    Public Property TELEFON As String
    Public Property FAX As String
    Public Property EMAIL As String
End Class
