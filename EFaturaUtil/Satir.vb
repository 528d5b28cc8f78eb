' Maps one invoice-line DataRow into a Satir object. Numeric columns are read through Conv helpers
' with 0 passed as the default, and text columns through ToString. The constructor then makes two
' more database calls per line: a scalar lookup of SaticiKodu by belge.Cari, Stok and Barkod, and
' GetSeriNo for belge.Id and this line's Id. Both calls use fields already read from the row, so
' they must run after those assignments. GetTotalTax and MiktarInt compute their values on each
' read, and the Ad and StokBrimListeAd getters clean or check the stored text whenever they are
' read.
Imports Utility.Sabitler
Imports Extensions

Public Class Satir
    Public Id As Long
    Public Stok As Long
    Public Barkod As String
    Public Kod As String
    Public MiktarFis As Decimal
    Public MiktarBedelsiz As Decimal
    Public DovizAd As String
    Public Tutar As Decimal
    Public ToplamKdv As Decimal

    Public HesaplananTutar As Decimal
    Public IskontoHesap As Decimal
    Public KdvToptanOran As Decimal
    Public MuhafiyetKodu As Integer
    Public MuafiyetAciklama As String

    Public ToplamOtv As Decimal
    Public ToplamStopaj As Decimal
    Public StokOtvListeKod As String
    Public StokOtvListeAd As String

    Public ToplamTevkif As Decimal
    Public Tevkif As Decimal
    Public TevkifatKodu As Integer
    Public TevkifatListeAdi As String

    Private _ad As String
    Public Property Ad() As String
        Get
            ' Cleaning happens on every read, while the setter stores the raw text. For example,
            ' "A&B" is read back as "A B" after TrimControlChar.
            Return _ad.Replace("&", " ").TrimControlChar
        End Get
        Set(ByVal value As String)
            _ad = value
        End Set
    End Property


    Public Fiyat As Decimal
    Public ToplamSatirIskontosu As Decimal
    Public ToplamFisIskontosu As Decimal

    Private _stokBirimAd As String
    Public Property StokBrimListeAd() As String
        Get
            ' The check runs on read, not on assignment. The constructor stores an empty
            ' FK_STOK_BRIM_EFATURA without error, and the exception appears only when something
            ' later reads this property; its message starts with Ad.
            If _stokBirimAd.IsEmpty Then
                Throw New Utility.UtilityException(Ad & " Bu ürün için uluslar arası birim kodu seçilmemiş", "Xml.BirimKotrol")
            End If
            Return _stokBirimAd
        End Get
        Set(ByVal value As String)
            _stokBirimAd = value
        End Set
    End Property
    Public IhracatKabKod As String
    Public IhracakKabAd As String
    Public IhracatKabNo As String
    Public IhracatKAbAdet As String

    Public OtvOran As Decimal

    Public Carpan As Decimal

    Public EtiketNo As String

    Public YatrimTesvikHarcama As Integer

    Public StokVergiOrani As Decimal

    Public YtbMakineAdi As String
    Public YtbMakinaSerialID As String
    Public YtbMakineSiraNo As String

    Public Aciklama As String

    Public Gtipno As String

    Private _Kur As Decimal
    Public Property Kur() As Decimal
        Get
            Return _Kur
        End Get
        Set(ByVal value As Decimal)
            _Kur = value
        End Set
    End Property
    Public StokBirimAd As String
    Public Iskonto As String
    Public YerelFiyat As Decimal
    Public Uts As String
    Public UtsLotKodu As String
    Public SonKullanimTarihi As String
    Public KullaniciTanimli As String
    ''' <summary>
    ''' Stays Nothing, not an empty list, when GetSeriNo finds no rows.
    ''' </summary>
    Public SeriNolar As List(Of String)
    Public SaticiKodu As String
    Public PartiNo As String
    Public UretimTarihi As String
    Public EFaturaSatirTip As String
    Public Sub New(r As DataRow, belge As Belge)
        Id = Conv.Clng_(r("ID"), 0)
        Stok = Conv.Clng_(r("STOK"), 0)
        Barkod = r("BARKOD").ToString()
        Kod = r("KOD").ToString()
        MiktarFis = Conv.CDec_(r("MIKTAR_FIS"), 0)
        MiktarBedelsiz = Conv.CDec_(r("MIKTAR_BEDELSIZ"), 0)
        DovizAd = r("DOVIZ_AD").ToString()
        Tutar = Conv.CDec_(r("TUTAR"), 0)
        ToplamKdv = Conv.CDec_(r("TOPLAM_KDV"), 0)
        HesaplananTutar = Conv.CDec_(r("HESAPLANAN_TUTAR"), 0)
        IskontoHesap = Conv.CDec_(r("ISKONTO_HESAP"), 0)
        KdvToptanOran = Conv.CDec_(r("KDV_TOPTAN"), 0)
        MuhafiyetKodu = Conv.CInt_(r("MUHAFIYET_KODU"), 0)
        MuafiyetAciklama = r("MUAFIYET_ACIKLAMA").ToString()

        ToplamOtv = Conv.CDec_(r("TOPLAM_OTV"), 0)
        ToplamStopaj = Conv.CDec_(r("SATIR_STOPAJ_TUTAR"), 0)
        StokOtvListeKod = r("STOK_OTV_LISTE_KOD").ToString()
        StokOtvListeAd = r("STOK_OTV_LISTE_AD").ToString()

        ToplamTevkif = Conv.CDec_(r("TOPLAM_TEVKIF"), 0)
        Tevkif = Conv.CDec_(r("TEVKIF"), 0)
        TevkifatKodu = Conv.CInt_(r("TEVKIFAT_KODU"), 0)
        TevkifatListeAdi = r("TEVKIFAT_LISTE_ADI").ToString()

        Ad = r("AD").ToString()
        Fiyat = Conv.CDec_(r("FIYAT"), 0)
        StokBrimListeAd = r("FK_STOK_BRIM_EFATURA").ToString()

        Aciklama = r("ACIKLAMA").ToString()
        Gtipno = r("GTIPNO").ToString()
        Kur = Conv.CDec_(r("KUR"), 0)
        StokBirimAd = r("STOK_BIRIM_AD").ToString()
        Iskonto = r("ISKONTO").ToString()
        YerelFiyat = Conv.CDec_(r("YEREL_FIYAT"), 0)
        ToplamSatirIskontosu = Conv.CDec_(r("TOPLAM_SATIR_ISKONTOSU"), 0)
        ToplamFisIskontosu = Conv.CDec_(r("TOPLAM_FIS_ISKONTOSU"), 0)


        ' These six columns are optional. When the result set lacks one, the field gets a marker
        ' such as "NOT_UTS", which differs from the empty string an existing DBNull cell would
        ' give.
        Uts = If(r.Table.Columns.Contains("UTS"), r("UTS").ToString(), "NOT_UTS")
        UtsLotKodu = If(r.Table.Columns.Contains("LOT"), r("LOT").ToString(), "NOT_LOT")
        SonKullanimTarihi = If(r.Table.Columns.Contains("SKT"), r("SKT").ToString(), "NOT_SKT")
        KullaniciTanimli = If(r.Table.Columns.Contains("DIGER"), r("DIGER").ToString(), "NOT_DIGER")
        PartiNo = If(r.Table.Columns.Contains("PARTINO"), r("PARTINO").ToString(), "NOT_PARTINO")
        UretimTarihi = If(r.Table.Columns.Contains("URT"), r("URT").ToString(), "NOT_URT")


        ' From here on, columns are read without a Contains check, so each must exist in the
        ' result set or the DataRow indexer throws.
        EFaturaSatirTip = r("EST").ToString()


        IhracakKabAd = r("IKC_AD").ToString()
        IhracatKabKod = r("IKC_KOD").ToString()
        IhracatKabNo = r("IHRACAT_KAB_NO").ToString()
        IhracatKAbAdet = r("IHRACAT_KAB_ADET").ToString()
        EtiketNo = r("ETIKET_NO").ToString()

        YatrimTesvikHarcama = Conv.CInt_(r("FK_YTB_HARCAMA"), 0)
        StokVergiOrani = Conv.CDec_(r("STOK_VERGI"), 0)
        YtbMakineAdi = r("YTB_MAKINE_ADI").ToString()
        YtbMakinaSerialID = r("YTB_MAKINE_ID").ToString()
        YtbMakineSiraNo = r("YTB_MAKINE_SIRA_NO").ToString()
        OtvOran = Conv.CDec_(r("OTV_ORAN"), 0)

        ' Optional like the columns above, but it falls back to 0D rather than a marker.
        Carpan = If(r.Table.Columns.Contains("CARPAN"), Conv.CDec_(r("CARPAN"), 0), 0D)

        ' Runs one query per line. Single quotes in Barkod are doubled to fit inside the quoted
        ' literal, so O'K is sent as 'O''K'.
        SaticiKodu = Utility.DataLayer.GetInstance.GetString("EXEC E_FATURA_GET_SATICI_KODU @CARI=" & belge.Cari & ", @STOK =" & Stok & " , @BARKOD='" & Barkod.Replace("'", "''") & "'").Value

        ' Called last, so Id has already been read from the row; belge.Id is passed as the @FIS
        ' value.
        GetSeriNo(belge.Id)
    End Sub

    Public ReadOnly Property GetTotalTax() As Decimal
        Get
            ' Net tax is KDV plus ÖTV minus withholding and stopaj. For example, 18 + 5 − 9 − 2
            ' gives 12.
            Return ToplamKdv + ToplamOtv - ToplamTevkif - ToplamStopaj
        End Get
    End Property

    Public ReadOnly Property MiktarInt As Integer
        Get
            ' Free quantity is included: with MiktarFis 10 and MiktarBedelsiz 2, the sum 12 is
            ' passed to Conv.CInt_, and any fractional handling is left to that helper.
            Return Conv.CInt_(MiktarFis + MiktarBedelsiz, 0)
        End Get
    End Property

    Private Sub GetSeriNo(fisId As Long)
        Using dt As DataTable = Utility.DataLayer.GetInstance.GetDataTable("EXEC E_FATURA_SERI_NOLAR @FIS = " & fisId & ",@FIS_DETAY=" & Id).Value
            If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
                ' The list is created only when rows exist, which is why SeriNolar can remain
                ' Nothing.
                SeriNolar = New List(Of String)
                For Each r As DataRow In dt.Rows
                    SeriNolar.Add(ClearText(r("SERI_NO").ToString(), False))
                Next
            End If
        End Using
    End Sub
End Class
