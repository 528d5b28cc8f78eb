''' <summary>
''' Copies the connection string, user name and error-file letter into the Sabitler fields, then
''' tests the database link. It throws UtilityException on error and otherwise returns the test's
''' value.
''' </summary>
Public Module Start
    Public Function SetConfig(constr As String, kullaniciAd As String, Optional errorFileName As String = "E") As Boolean
        ConnectionString = constr
        KullaniciAdi = kullaniciAd
        ErrorFileHarfi = errorFileName
        Using dbc = DataLayer.GetInstance.IsConnetDatabase
            If dbc.IsError Then
                Throw New UtilityException("Data ile bağlantı sağlanamadı " & vbCrLf & dbc.ErrorMessage)
            End If
            Return dbc.Value
        End Using
    End Function
End Module
