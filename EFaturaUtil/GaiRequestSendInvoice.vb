Public Class GaiRequestSendInvoice
    Public Property ublXml As String 'UBL SALES INVOICE MESSAGE.xml dosyasini olusturup base64 formatinda string olarak buraya vermen gerekiyor.
    ''' <summary>
    ''' Brackets are needed because Alias is a Visual Basic keyword.
    ''' </summary>
    Public Property [alias] As String
    Public Property refNo As String
End Class
