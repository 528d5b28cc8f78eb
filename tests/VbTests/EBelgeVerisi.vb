Imports EFaturaUtil

''' <summary>
''' Receipts for the e-document jobs, put into the database stand-in with parameterised commands:
''' the sender's profile, and a receipt with its buyer, two lines at 20 % KDV (2 x 100 + 5 x 10,
''' KDV 50, payable 300) and the details each kind of document asks for.
''' </summary>
Public Module EBelgeVerisi
    Public Const Vkn As String = "3880123450"
    Public Const AliciVkn As String = "9876543210"

    ''' <summary>
    ''' Leaves one sender profile (location 0, the given integrator code, series "ABC" for every
    ''' kind) and returns it as GondericiManege reads it.
    ''' </summary>
    Public Function GondericiKur(Optional entegrator As Integer = 7) As GondericiInfo
        For Each tablo In {"EBELGE", "EBELGE_FIRMA_ADRES", "E_FATURA_SERILERI", "DOVIZ_AD", "INTERNET_ODEME_SEKLI"}
            Execute("DELETE FROM " & tablo)
        Next
        Execute("INSERT INTO EBELGE (ID, LOKASYON, E_FATURA_FIRMA, ALIAS, ALIAS_G, E_FATURA_FIRMA_KODU, E_FATURA_KULLANICI_ADI, E_FATURA_SIFRE, E_FATURA_TIPI, " &
                "E_FIS_FIRMA, E_FIS_KULLANICI_ADI, E_FIS_SIFRE, VERGI_NUMARASI, VERGI_DAIRESI, AD, WEB) VALUES (1, 0, @p0, @p1, @p2, @p3, @p4, @p5, 1, @p0, @p4, @p5, @p6, @p7, @p8, @p9)",
                entegrator, "urn:mail:defaultgb@ornekgida.test", "urn:mail:defaultpk@ornekgida.test", "ORNEK", "ornekgida", "Ornek.1",
                Vkn, "Kadıköy", "Örnek Gıda Ticaret A.Ş.", "www.ornekgida.test")
        Execute("INSERT INTO EBELGE_FIRMA_ADRES (ADRES, POSTA_KODU, TELEFON, EMAIL, ILCE, IL) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                "Bağdat Cad. No:10", "34710", "02165550000", "fatura@ornekgida.test", "Kadıköy", "İstanbul")
        For tip = 1 To 5
            Execute("INSERT INTO E_FATURA_SERILERI (SERI, FK_EBELGE_TIPI, LOKASYON) VALUES (@p0, @p1, 0)", "ABC", tip)
        Next
        Execute("INSERT INTO DOVIZ_AD (ID, AD) VALUES (1, @p0)", "TRY")
        Execute("INSERT INTO INTERNET_ODEME_SEKLI (ID, AD) VALUES (3, @p0)", "Kapıda ödeme")
        GondericiManege.SetNull()
        Return GondericiManege.WithCustomer().Gonderici
    End Function

    ''' <summary>
    ''' Puts in a receipt dated yesterday for a buyer of the given E_FATURA_TIP (0 e-archive, 1
    ''' commercial, 2 basic, 3 public, 5 export, 6 tax-free, 7 SGK, 9 medicine, 10 IDIS, 11
    ''' investment incentive) with the given print type, and returns its id. Tests change what they
    ''' need afterwards with UPDATE.
    ''' </summary>
    Public Function FisEkle(eFaturaTip As Integer, Optional fisBasimTipi As Integer = 3) As Long
        Dim id = Utility.DataLayer.GetInstance.GetLong("SELECT ISNULL(MAX(ID), 0) + 1 FROM FIS").Value
        Dim cari = 700000 + id
        Execute("DELETE FROM CARI WHERE ID = @p0", cari)
        Execute("INSERT INTO CARI (ID, AD, ADRES, ILCE, IL, POSTA_KODU, ULKE, VERGI_NUMARASI, VERGI_DAIRESI, TELEFON, EMAIL, EFATURA, EIRSALIYE, E_FATURA_TIP) " &
                "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, 1, 1, @p11)",
                cari, "Deniz Kırtasiye Limited Şirketi", "Atatürk Cad. No:5", "Çankaya", "Ankara", "06420", "Türkiye", AliciVkn, "Maltepe",
                "03125550000", "muhasebe@denizkirtasiye.test", eFaturaTip)
        Execute("INSERT INTO FIS (ID, FIS_TARIHI, VADE, FIS_TURU, CARI, SATIR_TOPLAM, KDV_TOPLAM, GENELTOPLAM, FIS_BASIM_TIPI, FIS_ALT_TIPI, " &
                "ODEMEMNIN_YAPILDIGI_TARIH, GONDERIM_TARIHI, SATILDIGI_PAZAR_YERI, INTERNET_ODEME_SEKLI, IHRACAT_GONDERIM_SEKLI, IHRACAT_TESLIM_SEKLI, " &
                "PASAPORT_NO, PASAPORT_TARIHI, SGK_DOSYA_NO, SGK_DONEM_BASLANGIC, SGK_DONEM_BITIS, YTB_NO, YTB_TARIH, " &
                "SEVK_PERSONEL_AD, SEVK_PERSONEL_TCKN, SEVK_ARAC_PLAKA) VALUES (@p0, @p1, @p1, 1, @p2, 250, 50, 300, @p3, @p4, " &
                "@p1, @p1, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p10, @p1, @p12, @p10, @p13, @p14, @p15)",
                id, Date.Now.AddDays(-1), cari, fisBasimTipi, If(eFaturaTip = 7, 11, 0), "www.ornekgida.test", "3", "1", "FOB",
                "U12345678", Date.Today.AddMonths(-1), "SGK-1", "123456", "Ali Veli Kaya", "10000000146", "34ABC123")
        SatirEkle(id, "Defter A4", 2, 100)
        SatirEkle(id, "Kurşun kalem", 5, 10)
        Return id
    End Function

    Private Sub SatirEkle(fis As Long, ad As String, miktar As Decimal, fiyat As Decimal)
        Execute("INSERT INTO FIS_DETAY (FIS, STOK, BARKOD, KOD, AD, MIKTAR_FIS, FIYAT, TUTAR, HESAPLANAN_TUTAR, KDV_TOPTAN, TOPLAM_KDV, " &
                "FK_STOK_BRIM_EFATURA, GTIPNO, ETIKET_NO, FK_YTB_HARCAMA) VALUES (@p0, 1, @p1, @p2, @p3, @p4, @p5, @p6, @p6, 20, @p7, @p8, @p9, @p10, 2)",
                fis, "869000000001" & miktar, "K-" & miktar, ad, miktar, fiyat, miktar * fiyat, miktar * fiyat * 0.2D, "C62", "4820", "12345678" & miktar)
    End Sub
End Module
