''' <summary>
''' What the calling program does to send an e-invoice through Super: sets its culture, connects
''' to its database, puts in a sender profile and a receipt, builds the invoice's XML, sends it
''' and asks for its status.
''' </summary>
Module Program
    Private ReadOnly Baglanti As String = ConfigurationManager.ConnectionStrings("Program").ConnectionString

    Sub Main()
        ' Turkish culture with "." as decimal and "," as group separator, on every thread.
        Dim tr = CType(New CultureInfo("tr-TR").Clone(), CultureInfo)
        tr.NumberFormat.NumberDecimalSeparator = "."
        tr.NumberFormat.NumberGroupSeparator = ","
        tr.NumberFormat.CurrencyDecimalSeparator = "."
        tr.NumberFormat.CurrencyGroupSeparator = ","
        CultureInfo.DefaultThreadCurrentCulture = tr
        Thread.CurrentThread.CurrentCulture = tr
        Console.OutputEncoding = New Text.UTF8Encoding(False)

        Start.SetConfig(Baglanti, "ornek")
        Dim fis = FisEkle()

        Dim gonderici = GondericiManege.WithFisId(fis).Gonderici
        Dim xml = New Xml(fis, "ABC", Enumlar.BelgeOlusturmaTipi.FATURA, gonderici).GetXmlFatura()
        Dim gonderim = HttpSuper.GetInstance.InvoiceSend(gonderici, xml, "urn:mail:defaultpk@alicigida.com.tr").Result
        Console.WriteLine("Gönderildi: {0} {1} {2}", gonderim.invoiceId, gonderim.invoiceUUID, gonderim.status)
        If Not gonderim.IsSucces() Then Console.WriteLine(gonderim.GetErrorMessage()) : Environment.Exit(1)

        Dim durum = HttpSuper.GetInstance.InvoiceGetStatus(gonderici, New List(Of String) From {gonderim.invoiceUUID}).Result
        For Each d In durum.invoiceStatuses
            Console.WriteLine("Durum: {0} {1}", d.invoiceID, d.status)
        Next
    End Sub

    ''' <summary>
    ''' The sender's profile (the Super account, integrator code 7) and a receipt of two lines at
    ''' 20 % KDV for a buyer on the e-invoice user list; returns the receipt's id.
    ''' </summary>
    Private Function FisEkle() As Long
        Yaz("DELETE FROM EBELGE; DELETE FROM EBELGE_FIRMA_ADRES")
        Yaz("INSERT INTO EBELGE (LOKASYON, E_FATURA_FIRMA, E_FATURA_TIPI, ALIAS, ALIAS_G, E_FATURA_KULLANICI_ADI, E_FATURA_SIFRE, VERGI_NUMARASI, VERGI_DAIRESI, AD) " &
            "VALUES (0, 7, 1, @p0, @p1, @p2, @p3, @p4, @p5, @p6)", "urn:mail:defaultgb@ornekticaret.com.tr", "urn:mail:defaultpk@ornekticaret.com.tr",
            "entegrasyon@ornekticaret.com.tr", "Super.2024", "1234567890", "Kadıköy", "ÖRNEK TİCARET A.Ş.")
        Yaz("INSERT INTO EBELGE_FIRMA_ADRES (ADRES, POSTA_KODU, TELEFON, EMAIL, ILCE, IL) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
            "Bağdat Cad. No:10", "34710", "02165550000", "fatura@ornekticaret.com.tr", "Kadıköy", "İstanbul")

        Dim fis = DataLayer.GetInstance.GetLong("SELECT ISNULL(MAX(ID), 0) + 1 FROM FIS").Value
        Yaz("INSERT INTO CARI (ID, AD, ADRES, ILCE, IL, POSTA_KODU, ULKE, VERGI_NUMARASI, VERGI_DAIRESI, EFATURA, E_FATURA_TIP) " &
            "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, 1, 1)",
            900000 + fis, "ALICI GIDA LTD. ŞTİ.", "Atatürk Cad. No:5", "Çankaya", "Ankara", "06420", "Türkiye", "9876543210", "Maltepe")
        Yaz("INSERT INTO FIS (ID, FIS_TARIHI, VADE, FIS_TURU, CARI, SATIR_TOPLAM, KDV_TOPLAM, GENELTOPLAM, FIS_BASIM_TIPI) " &
            "VALUES (@p0, @p1, @p1, 1, @p2, 250, 50, 300, 3)", fis, Date.Now.AddMinutes(-5), 900000 + fis)
        For Each s In {New With {.Ad = "Defter A4", .Miktar = 2D, .Fiyat = 100D}, New With {.Ad = "Kurşun kalem", .Miktar = 5D, .Fiyat = 10D}}
            Yaz("INSERT INTO FIS_DETAY (FIS, AD, MIKTAR_FIS, FIYAT, TUTAR, HESAPLANAN_TUTAR, KDV_TOPTAN, TOPLAM_KDV, FK_STOK_BRIM_EFATURA) " &
                "VALUES (@p0, @p1, @p2, @p3, @p4, @p4, 20, @p5, 'C62')", fis, s.Ad, s.Miktar, s.Fiyat, s.Miktar * s.Fiyat, s.Miktar * s.Fiyat * 0.2D)
        Next
        Return fis
    End Function

    Private Sub Yaz(sql As String, ParamArray degerler() As Object)
        Using conx As New SqlConnection(Baglanti), cmd As New SqlCommand(sql, conx)
            For i = 0 To degerler.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, degerler(i))
            Next
            conx.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module
