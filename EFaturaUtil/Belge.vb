' Builds one e-document in memory from a FIS record. The constructor picks one of four loaders by
' document kind, and each runs a stored procedure for the header row, fills Satirlar from
' E_FATURA_FIS_DETAY, then runs checks and builds the buyer, sub-document, note and tax objects.
' Header totals become rounded document amounts, and the amount in words comes from the database
' function RAKAMYAZIYA. BelgeDogrula and BelgeNoKotrol need the header and lines loaded first, and
' SetVergiler needs the OTV, stopaj and tevkifat totals because it branches on them. The public
' getters format stored dates as yyyy-MM-dd or check shipment data on demand, and reading Uid may
' write a new GUID back to the FIS row.
Imports Utility
Imports System.Text
Imports Extensions
''' <summary>
''' Holds one document's header, lines and grouped taxes in public fields. Only the loader the
''' constructor picks fills them, so fields that loader does not read keep their defaults.
''' </summary>
Public Class Belge

    ''' <summary>
    ''' Starts empty. The loaders set it to the number passed in, and BelgeNoKotrol replaces it with
    ''' GeciciBelgeNo when that temporary number has the expected shape.
    ''' </summary>
    Public EBelgeNo As String = String.Empty
    Public Alici As AliciBilgileri
    Public FisTuru As Long
    Public Cari As String
    Public TefkifatToplam As Decimal
    Public Aciklama As String
    Public DovizAd As String
    Public SatirIskontoToplam As Decimal
    Public KdvToplam As Decimal
    Public SatirToplam As Decimal
    Public OtvToplam As Decimal
    Public FisIskontoToplam As Decimal
    Public Yuvarlama As Decimal
    Public Geneltoplam As Decimal
    Public VergiNumarasi As String
    ''' <summary>
    ''' Raw customer name as stored. Read it through MusteriAd, which turns each &amp; into a space.
    ''' </summary>
    Private _musteriAd As String
    Public Email As String
    Public Adres As String
    Public VergiDairesi As String
    Public Ulke As String
    Public SevkiyatNo As String
    ''' <summary>
    ''' Only InitFatura fills this, from E_FATURA_TIPI; the other loaders leave it at 0.
    ''' </summary>
    Public _eFaturaTipId As Integer
    Public YatrimTesvikNo As String
    Public YatrimTesvikTarih As Date
    Public KargoCarisi As String
    Public InternetOdemeSekli As String
    Public InternetOdemeAciklamasi As String
    Public DovizAdId As Long
    Public DovizKur As Decimal
    Public IhracatGonderimSekli As String
    Public IhracatTeslimSekli As String
    Public VergiMuafiyetKodu As String
    Public Arttirim As Decimal

    Public FisIskontoOran As String
    Public SatildigiPazarYeri As String
    Private _odememninYapildigiTarih As Date
    Private _gonderimTarihi As Date
    ''' <summary>
    ''' Header stopaj total. SetVergiler builds SatirStopajlar only when this is above zero, and
    ''' only InitFatura loads it, so every other kind keeps 0 and gets no stopaj groups.
    ''' </summary>
    Public SatirStopjToplam As Decimal
    Public SevkPersonelAdi As String
    Public SevkPersonelSoyadi As String
    Public SevkPersonelTckn As String
    Public SevkAracPlaka As String
    Public SevkDorsePlaka As String
    ''' <summary>
    ''' The shipment address fields start empty. Only InitIrsaliye fills them, either from
    ''' CARI_ADRES_W or by copying from Alici.
    ''' </summary>
    Public SevkAdressAd As String = String.Empty
    Public SevkAdress As String = String.Empty
    Public SevkIlce As String = String.Empty
    Public SevkIl As String = String.Empty
    Public SevkPostaKodu As String = String.Empty
    ''' <summary>
    ''' These rates and amounts are read and rounded only by InitMustahsil; every other kind keeps
    ''' 0.
    ''' </summary>
    Public StopajOran As Decimal
    Public StopajTutar As Decimal
    Public BagkurOran As Decimal
    Public BagkurTutar As Decimal
    Public BorsaOran As Decimal
    Public BorsaTutar As Decimal
    Public MeraOran As Decimal
    Public MeraTutar As Decimal
    ''' <summary>
    ''' _fisTarihi is set before SevkTarihi in every loader, because the SevkTarihi getter,
    ''' BelgeNoKotrol, GetDateString and GetTimeString all read it.
    ''' </summary>
    Private _fisTarihi As Date
    Private _vadeTarihi As Date
    Public Yaziyla As String
    ''' <summary>
    ''' Holds one Satir per row of E_FATURA_FIS_DETAY. BelgeDogrula adds these up and compares the
    ''' sums with the header totals.
    ''' </summary>
    Public Satirlar As New List(Of Satir)
    ''' <summary>
    ''' Kdvler, Otvler, SatirStopajlar and Tefkifatlar start empty. SetVergiler fills them, and it
    ''' runs only for Fatura and Adisyon documents, so Irsaliye and MUSTAHSIL documents keep all
    ''' four empty.
    ''' </summary>
    Public Kdvler As New List(Of Kdv)
    Public Otvler As New List(Of Otv)
    Public SatirStopajlar As New List(Of Otv)
    Public Tefkifatlar As New List(Of Tevkif)
    Public IrsaliyeSiparis As AltBelgeler
    Public AracSatis As AracSatisBilgileri
    Public KullaniNotlari As KullaniciTanimliNotlar
    Public OkcBilgisi As OkcBilgileri
    Public FisAltTipi As Long
    ''' <summary>
    ''' Only InitIrsaliye reads this, from ASIL_SATICI_CARISI; every other kind keeps 0.
    ''' </summary>
    Public AsilSaticiCarisi As Long = 0
    Public SevkNedeni As String = String.Empty
    ''' <summary>
    ''' Only InitFatura loads the five AlisBelgeNo and AlisBelgeTarihi pairs. For other kinds the
    ''' numbers stay empty and the dates stay at the default Date.
    ''' </summary>
    Public AlisBelgeNo As String = String.Empty
    Public AlisBelgeTarihi As Date
    Public AlisBelgeNo2 As String = String.Empty
    Public AlisBelgeTarihi2 As Date
    Public AlisBelgeNo3 As String = String.Empty
    Public AlisBelgeTarihi3 As Date
    Public AlisBelgeNo4 As String = String.Empty
    Public AlisBelgeTarihi4 As Date
    Public AlisBelgeNo5 As String = String.Empty
    Public AlisBelgeTarihi5 As Date
    ''' <summary>
    ''' Temporary UID as stored. GetUid replaces it with a new GUID whenever Util.IsGuid rejects it.
    ''' </summary>
    Private _geciciUid As String
    Public SgkDosyaNo As String
    Private _sgkDonemBaslangic As Date
    Private _sgkDonemBitis As Date
    ''' <summary>
    ''' Raw print-type code from FIS_BASIM_TIPI. Callers see it only through the FisBasimTipi
    ''' mapping.
    ''' </summary>
    Private _fisBasimTipi As Integer
    Public GeciciBelgeNo As String
    Public PasaportNo As String
    Public PasaportTarihi As Date


#Region "Yeni eklenler"
    ''' <summary>
    ''' Key of the FIS row. The detail, tax and name queries and the GUID write in GetUid all use
    ''' it, so each loader assigns it before anything else.
    ''' </summary>
    Public Id As Long
    ''' <summary>
    ''' These amounts are computed from the header totals near the end of each loader, and each one
    ''' passes through Aritmetik.Yuvarla.
    ''' </summary>
    Public LineExtensionAmount As Decimal
    Public TaxExclusiveAmount As Decimal
    Public TaxInclusiveAmount As Decimal
    Public AllowanceTotalAmount As Decimal
    Public ChargeTotalAmount As Decimal
    Public PayableRoundingAmount As Decimal
    Public PayableAmount As Decimal
    Private _SevkTarihi As Date

    Public Property SevkTarihi As Date

        Get

            ' Falls back to the document date when the stored shipment date counts as empty for
            ' ExEmpty. For that reason _fisTarihi must be loaded before SevkTarihi is read. The
            ' setter stores the value exactly as given.
            Return If(_SevkTarihi.ExEmpty, _fisTarihi, _SevkTarihi)

        End Get

        Set
            _SevkTarihi = Value
        End Set

    End Property
#End Region

    ''' <summary>
    ''' True when the name, surname or TCKN is empty, or when both the vehicle and trailer plates
    ''' are empty. Either plate on its own counts as filled.
    ''' </summary>
    Public Function PersonIsEmpty() As Boolean

        Return SevkPersonelAdi.IsEmpty OrElse
                SevkPersonelSoyadi.IsEmpty OrElse
                SevkPersonelTckn.IsEmpty OrElse
                (SevkAracPlaka.IsEmpty AndAlso SevkDorsePlaka.IsEmpty)

    End Function


    Public Property MusteriAd As String
        Get
            ' The getter does the & replacement and the setter does not, so the stored text keeps
            ' the ampersand. For example, "A & B" reads back as "A   B" with three spaces.
            Return _musteriAd.Replace("&", " ")

        End Get
        Set(ByVal value As String)
            _musteriAd = value
        End Set
    End Property

    ''' <summary>
    ''' Lists the names of lines whose KdvToptanOran is 0 and that have no MuhafiyetKodu. Every
    ''' match is preceded by " , ", so lines A and B give " , A , B", and no match gives an empty
    ''' string, leading separator included.
    ''' </summary>
    Public Function GetMuafiyetKoduOlmayanlar() As String

        Dim sb As New StringBuilder
        For Each s In Satirlar.Where(Function(x) x.KdvToptanOran = 0 AndAlso x.MuhafiyetKodu = Nothing)
            sb.Append(" , ")
            sb.Append(s.Ad)

        Next

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Both SGK period getters format with yyyy-MM-dd. Only InitFatura and InitAdisyon load these
    ''' dates, so for other kinds they return the default Date's text.
    ''' </summary>
    Public Function SgkDonemBaslangicGet() As String

        Return Me._sgkDonemBaslangic.ToString("yyyy-MM-dd")

    End Function

    Public Function SgkDonemBitisGet() As String

        Return Me._sgkDonemBitis.ToString("yyyy-MM-dd")

    End Function

    Public Property Uid As String
        Get
            ' Every read goes through GetUid, so reading the property can trigger a database
            ' write.
            Return GetUid()

        End Get
        Set(ByVal value As String)
            ' The setter stores the value without checking or saving it. The GUID check and any
            ' write happen on the next read.
            _geciciUid = value
        End Set
    End Property
    ''' <summary>
    ''' If Util.IsGuid rejects the stored value, a new GUID is generated, written to
    ''' E_FATURA_GIDIS_KODU_GECICI of the FIS row with this Id, and returned. A value IsGuid accepts
    ''' is returned unchanged, with no database call.
    ''' </summary>
    Public Function GetUid() As String

        If Not Util.IsGuid(_geciciUid) Then
            _geciciUid = System.Guid.NewGuid.ToString
            ' Id selects the row to update, so it must already be set. Every loader assigns Id
            ' before it assigns Uid.
            DataLayer.GetInstance.SaveRow("UPDATE FIS SET E_FATURA_GIDIS_KODU_GECICI ='" & _geciciUid & "' WHERE ID = " & Id)

        End If
        Return _geciciUid

    End Function

    Public Function GetMasaName() As String

        ' Runs POS_MASA_BOLUM_ADISYON for this document's Id and returns the Value of the string
        ' result.
        Return DataLayer.GetInstance.GetString("EXEC POS_MASA_BOLUM_ADISYON @ID=" & CStr(Id)).Value

    End Function

    Public ReadOnly Property FisBasimTipi As Enumlar.BelgeBasımTipi
        Get

            ' Maps the raw code to the enum. Any code without a Case, including the 0 an unset
            ' field holds, gives Yok.
            Select Case _fisBasimTipi
                Case 3
                    Return Enumlar.BelgeBasımTipi.Normal
                Case 4
                    Return Enumlar.BelgeBasımTipi.YazarkasaBon
                Case 5
                    Return Enumlar.BelgeBasımTipi.DeftediptenIade
                Case 6
                    Return Enumlar.BelgeBasımTipi.YazarkasaFatura
                Case 8
                    Return Enumlar.BelgeBasımTipi.DeftardaII
                Case 10
                    Return Enumlar.BelgeBasımTipi.SerbestMeslekMakbuzu
                Case 11 'yazarkasa fatura yöntemb eki ziraat odası alımlarında kullanılacak felaket ki alış belgesi hazırlamayacaklar.
                    Return Enumlar.BelgeBasımTipi.ZiraatOdasıKapama
                Case 13
                    Return Enumlar.BelgeBasımTipi.DeftardaI

                Case Else
                    Return Enumlar.BelgeBasımTipi.Yok
            End Select

        End Get
    End Property

    ''' <summary>
    ''' Runs exactly one loader chosen by belgeOlusturmaTipi. For any other value no loader runs, so
    ''' every field keeps its default and the lists stay empty. The MUSTAHSIL path does not use
    ''' info.
    ''' </summary>
    Public Sub New(fis As Long, belgeNoSabiti As String, belgeOlusturmaTipi As Enumlar.BelgeOlusturmaTipi, info As GondericiInfo)

        If belgeOlusturmaTipi = Enumlar.BelgeOlusturmaTipi.Fatura Then
            InitFatura(fis, belgeNoSabiti, info)

        ElseIf belgeOlusturmaTipi = Enumlar.BelgeOlusturmaTipi.Adisyon Then
            InitAdisyon(fis, belgeNoSabiti, info)

        ElseIf belgeOlusturmaTipi = Enumlar.BelgeOlusturmaTipi.Irsaliye Then
            InitIrsaliye(fis, belgeNoSabiti, info)

        ElseIf belgeOlusturmaTipi = Enumlar.BelgeOlusturmaTipi.MUSTAHSIL Then
            InitMustahsil(fis, belgeNoSabiti)

        End If

    End Sub
    ''' <summary>
    ''' Loads an invoice. The header comes from E_FATURA_FIS and the lines from E_FATURA_FIS_DETAY,
    ''' followed by checks, related objects, tax grouping and rounded totals. It reads dt.Rows(0),
    ''' so the procedure must return at least one row.
    ''' </summary>
    Private Sub InitFatura(fis As Long, belgeNoSabiti As String, info As GondericiInfo)

        Id = fis
        EBelgeNo = belgeNoSabiti

        Using dt = DataLayer.GetInstance.GetDataTable("EXEC E_FATURA_FIS @ID=" & CStr(fis)).Value

            With dt.Rows(0)

                _fisTarihi = Sabitler.Conv.CDate_(.Item("FIS_TARIHI"))

                ' The future-date check runs right after the date is read. A document dated later
                ' than now therefore throws UtilityException before any other field or query is
                ' touched.
                If _fisTarihi > Date.Now Then
                    Throw New UtilityException("Belge tarihi bugün'den büyük olamaz !!!")
                End If
                _vadeTarihi = Sabitler.Conv.CDate_(.Item("VADE"))
                FisTuru = Sabitler.Conv.Clng_(.Item("FIS_TURU"))
                Cari = Sabitler.Conv.Clng_(.Item("CARI"))
                SatirToplam = Sabitler.Conv.CDec_(.Item("SATIR_TOPLAM"))
                FisIskontoOran = .Item("FIS_ISKONTO_ORAN").ToString
                FisIskontoToplam = Sabitler.Conv.CDec_(.Item("FIS_ISKONTO_TOPLAM"))
                SatirIskontoToplam = Sabitler.Conv.CDec_(.Item("SATIR_ISKONTO_TOPLAM"))
                TefkifatToplam = Sabitler.Conv.CDec_(.Item("TEFKIFAT_TOPLAM"))
                KdvToplam = Sabitler.Conv.CDec_(.Item("KDV_TOPLAM"))
                OtvToplam = Sabitler.Conv.CDec_(.Item("OTV_TOPLAM"))
                Yuvarlama = Sabitler.Conv.CDec_(.Item("YUVARLAMA"))
                Arttirim = Sabitler.Conv.CDec_(.Item("ARTTIRIM"))
                Geneltoplam = Sabitler.Conv.CDec_(.Item("GENELTOPLAM"))
                SatildigiPazarYeri = .Item("SATILDIGI_PAZAR_YERI").ToString.Trim
                _odememninYapildigiTarih = Sabitler.Conv.CDate_(.Item("ODEMEMNIN_YAPILDIGI_TARIH"))
                _gonderimTarihi = Sabitler.Conv.CDate_(.Item("GONDERIM_TARIHI"))
                Aciklama = .Item("ACIKLAMA").ToString
                DovizAdId = Sabitler.Conv.Clng_(.Item("DOVIZ_AD_ID"))
                DovizAd = .Item("DOVIZ_AD").ToString
                DovizKur = Sabitler.Conv.CDec_(.Item("DOVIZ_KUR"))
                MusteriAd = .Item("MUSTERI_AD").ToString
                Adres = .Item("ADRES").ToString
                Ulke = .Item("ULKE").ToString
                Email = .Item("EMAIL").ToString
                VergiNumarasi = .Item("VERGI_NUMARASI").ToString
                VergiDairesi = .Item("VERGI_DAIRESI").ToString
                PasaportNo = .Item("PASAPORT_NO").ToString
                PasaportTarihi = Sabitler.Conv.CDate_(.Item("PASAPORT_TARIHI"))
                ' Goes through the SevkTarihi setter. Reading it back falls back to the _fisTarihi
                ' already set above when this column counts as empty.
                SevkTarihi = Sabitler.Conv.CDate_(.Item("SEVK_TARIHI"))
                Me.KargoCarisi = .Item("KARGO_CARISI").ToString
                InternetOdemeSekli = .Item("INTERNET_ODEME_SEKLI").ToString
                InternetOdemeAciklamasi = .Item("INTERNET_ODEME_ACIKLAMASI").ToString
                IhracatGonderimSekli = .Item("IHRACAT_GONDERIM_SEKLI").ToString
                IhracatTeslimSekli = .Item("IHRACAT_TESLIM_SEKLI").ToString
                VergiMuafiyetKodu = CStr(.Item("VERGI_MUAFIYET_KODU"))
                ' Assigning Uid here only stores the column value. GetUid checks it later, on the
                ' first read.
                Uid = .Item("E_FATURA_GIDIS_KODU_GECICI").ToString
                GeciciBelgeNo = .Item("E_FATURA_BELGE_NO_GEICICI").ToString
                _fisBasimTipi = Sabitler.Conv.CInt_(.Item("FIS_BASIM_TIPI"))
                FisAltTipi = Sabitler.Conv.Clng_(.Item("FIS_ALT_TIPI"))
                SgkDosyaNo = .Item("SGK_DOSYA_NO").ToString
                _sgkDonemBaslangic = Sabitler.Conv.CDate_(.Item("SGK_DONEM_BASLANGIC"))
                _sgkDonemBitis = Sabitler.Conv.CDate_(.Item("SGK_DONEM_BITIS"))
                SatirStopjToplam = Sabitler.Conv.CDec_(.Item("SATIR_STOPAJ_TOPLAM"))
                AlisBelgeNo = .Item("ALIS_BELGE_NO").ToString
                AlisBelgeTarihi = Sabitler.Conv.CDate_(.Item("ALIS_BELGE_TARIHI"))
                AlisBelgeNo2 = .Item("ALIS_BELGE_NO_2").ToString
                AlisBelgeTarihi2 = Sabitler.Conv.CDate_(.Item("ALIS_BELGE_TARIHI_2"))
                AlisBelgeNo3 = .Item("ALIS_BELGE_NO_3").ToString
                AlisBelgeTarihi3 = Sabitler.Conv.CDate_(.Item("ALIS_BELGE_TARIHI_3"))
                AlisBelgeNo4 = .Item("ALIS_BELGE_NO_4").ToString
                AlisBelgeTarihi4 = Sabitler.Conv.CDate_(.Item("ALIS_BELGE_TARIHI_4"))
                AlisBelgeNo5 = .Item("ALIS_BELGE_NO_5").ToString
                AlisBelgeTarihi5 = Sabitler.Conv.CDate_(.Item("ALIS_BELGE_TARIHI_5"))
                SevkiyatNo = .Item("SEVKIYAT_NO").ToString
                YatrimTesvikNo = CStr(.Item("YTB_NO"))
                YatrimTesvikTarih = Sabitler.Conv.CDate_(.Item("YTB_TARIH"))
                _eFaturaTipId = Sabitler.Conv.CInt_(.Item("E_FATURA_TIPI"))

                ' Lines must be loaded before BelgeDogrula, which compares their sums with the
                ' totals read above. Each Satir is built with a reference to this document.
                Using dtDetay = DataLayer.GetInstance.GetDataTable("EXEC E_FATURA_FIS_DETAY @ID=" & CStr(fis)).Value
                    For Each row As DataRow In dtDetay.Rows
                        Me.Satirlar.Add(New Satir(row, Me))
                    Next

                End Using

                ' Order matters here. BelgeDogrula needs Satirlar and the header totals,
                ' BelgeNoKotrol needs GeciciBelgeNo and _fisTarihi, and SetVergiler needs Id plus
                ' the OTV, stopaj and tevkifat totals because it branches on them.
                BelgeDogrula()
                BelgeNoKotrol()
                ' AliciBilgileri is built from this object only after all header fields are
                ' filled.
                Alici = New AliciBilgileri(Me)
                SetVergiler()
                IrsaliyeSiparis = New AltBelgeler(fis, info)
                AracSatis = New AracSatisBilgileri(CStr(fis))
                ' Invoice and Adisyon notes are built with info.BakiyeGider, while InitIrsaliye
                ' passes info.IrsaliyedeBakiyeGider.
                KullaniNotlari = New KullaniciTanimliNotlar(fis, info, info.BakiyeGider)
                OkcBilgisi = New OkcBilgileri(fis)
                LineExtensionAmount = Aritmetik.GetInstance.Yuvarla(SatirToplam)
                ' Example: with SatirToplam 100, SatirIskontoToplam 10 and FisIskontoToplam 5,
                ' TaxExclusiveAmount is 85. Adding KdvToplam 15.3 and OtvToplam 0 makes
                ' TaxInclusiveAmount 100.3, and AllowanceTotalAmount is 15.
                TaxExclusiveAmount = Aritmetik.GetInstance.Yuvarla(SatirToplam - SatirIskontoToplam - FisIskontoToplam)
                TaxInclusiveAmount = Aritmetik.GetInstance.Yuvarla(SatirToplam - SatirIskontoToplam - FisIskontoToplam + KdvToplam + OtvToplam)
                AllowanceTotalAmount = Aritmetik.GetInstance.Yuvarla(SatirIskontoToplam + FisIskontoToplam)
                ChargeTotalAmount = Aritmetik.GetInstance.Yuvarla(Arttirim)
                PayableRoundingAmount = Aritmetik.GetInstance.Yuvarla(Yuvarlama)
                ' PayableAmount first takes the rounded header grand total. The subtype 5 branch
                ' below may replace it.
                PayableAmount = Aritmetik.GetInstance.Yuvarla(Geneltoplam)
                '//eger e-arsivfatura olusturuyorsa belge toplamından kdv'yi çıkartıp sıfır kdv li hale getiriyoruz
                '// aynı zamanda ötv ve tevkifatları da çıkartıyoruz
                If FisAltTipi = 5 Then
                    ' This starts from the already rounded TaxInclusiveAmount and subtracts the
                    ' unrounded header totals. With the example above and TefkifatToplam 0, the
                    ' result is 100.3 - 15.3 - 0 - 0 = 85, which is then rounded again.
                    PayableAmount = Me.TaxInclusiveAmount - Me.KdvToplam - Me.OtvToplam - Me.TefkifatToplam
                    PayableAmount = Aritmetik.GetInstance.Yuvarla(PayableAmount)
                    ' The amount is formatted with the invariant culture so the SQL text always
                    ' uses a dot as the decimal separator, whatever the machine culture. The
                    ' literal 1 and DovizAdId fill RAKAMYAZIYA's other two arguments.
                    Yaziyla = DataLayer.GetInstance.GetString("SELECT [dbo].[RAKAMYAZIYA] (" & Me.PayableAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",1," & CStr(DovizAdId) & ")").Value
                Else
                    ' Outside subtype 5, the words come from the rounded Geneltoplam, which is the
                    ' same value PayableAmount holds here.
                    Yaziyla = DataLayer.GetInstance.GetString("SELECT [dbo].[RAKAMYAZIYA] (" & Aritmetik.GetInstance.Yuvarla(Geneltoplam).ToString(System.Globalization.CultureInfo.InvariantCulture) & ",1," & CStr(DovizAdId) & ")").Value
                End If

            End With

        End Using

    End Sub
    ''' <summary>
    ''' Loads a document from E_FATURA_FIS_ADISYON using the same steps and order as InitFatura,
    ''' plus defaults for a missing name and tax number. It reads none of the stopaj, Alis document,
    ''' SEVKIYAT_NO, YTB or E_FATURA_TIPI columns. As a result SatirStopjToplam stays 0 and
    ''' SetVergiler skips the stopaj grouping.
    ''' </summary>
    Private Sub InitAdisyon(fis As Long, belgeNoSabiti As String, info As GondericiInfo)

        Id = fis
        EBelgeNo = belgeNoSabiti

        Using dt = DataLayer.GetInstance.GetDataTable("EXEC E_FATURA_FIS_ADISYON @ID=" & CStr(fis)).Value
            With dt.Rows(0)

                _fisTarihi = Sabitler.Conv.CDate_(.Item("FIS_TARIHI"))

                If _fisTarihi > Date.Now Then
                    Throw New UtilityException("Belge tarihi bugün'den büyük olamaz !!!")
                End If
                _vadeTarihi = Sabitler.Conv.CDate_(.Item("VADE"))
                FisTuru = Sabitler.Conv.Clng_(.Item("FIS_TURU"))
                Cari = Sabitler.Conv.Clng_(.Item("CARI"))
                SatirToplam = Sabitler.Conv.CDec_(.Item("SATIR_TOPLAM"))
                FisIskontoOran = .Item("FIS_ISKONTO_ORAN").ToString
                FisIskontoToplam = Sabitler.Conv.CDec_(.Item("FIS_ISKONTO_TOPLAM"))
                SatirIskontoToplam = Sabitler.Conv.CDec_(.Item("SATIR_ISKONTO_TOPLAM"))
                TefkifatToplam = Sabitler.Conv.CDec_(.Item("TEFKIFAT_TOPLAM"))
                KdvToplam = Sabitler.Conv.CDec_(.Item("KDV_TOPLAM"))
                OtvToplam = Sabitler.Conv.CDec_(.Item("OTV_TOPLAM"))
                Yuvarlama = Sabitler.Conv.CDec_(.Item("YUVARLAMA"))
                Arttirim = Sabitler.Conv.CDec_(.Item("ARTTIRIM"))
                Geneltoplam = Sabitler.Conv.CDec_(.Item("GENELTOPLAM"))
                SatildigiPazarYeri = .Item("SATILDIGI_PAZAR_YERI").ToString.Trim
                _odememninYapildigiTarih = Sabitler.Conv.CDate_(.Item("ODEMEMNIN_YAPILDIGI_TARIH"))
                _gonderimTarihi = Sabitler.Conv.CDate_(.Item("GONDERIM_TARIHI"))
                Aciklama = .Item("ACIKLAMA").ToString
                DovizAdId = Sabitler.Conv.Clng_(.Item("DOVIZ_AD_ID"))
                DovizAd = .Item("DOVIZ_AD").ToString
                DovizKur = Sabitler.Conv.CDec_(.Item("DOVIZ_KUR"))
                MusteriAd = .Item("MUSTERI_AD").ToString
                ' The check reads the name back through the MusteriAd getter. A name that ExEmpty
                ' treats as empty becomes "Muhtelif Müşteri" before AliciBilgileri is built.
                If MusteriAd.ExEmpty Then
                    MusteriAd = "Muhtelif Müşteri"
                End If
                Adres = .Item("ADRES").ToString
                Ulke = .Item("ULKE").ToString
                Email = .Item("EMAIL").ToString
                VergiNumarasi = .Item("VERGI_NUMARASI").ToString
                ' A tax number that ExEmpty treats as empty is replaced by the fixed eleven-digit
                ' value below, before AliciBilgileri reads it.
                If VergiNumarasi.ExEmpty Then
                    VergiNumarasi = "11111111111"
                End If
                VergiDairesi = .Item("VERGI_DAIRESI").ToString
                PasaportNo = .Item("PASAPORT_NO").ToString
                PasaportTarihi = Sabitler.Conv.CDate_(.Item("PASAPORT_TARIHI"))
                SevkTarihi = Sabitler.Conv.CDate_(.Item("SEVK_TARIHI"))
                Me.KargoCarisi = .Item("KARGO_CARISI").ToString
                InternetOdemeSekli = .Item("INTERNET_ODEME_SEKLI").ToString
                InternetOdemeAciklamasi = .Item("INTERNET_ODEME_ACIKLAMASI").ToString
                IhracatGonderimSekli = .Item("IHRACAT_GONDERIM_SEKLI").ToString
                IhracatTeslimSekli = .Item("IHRACAT_TESLIM_SEKLI").ToString
                VergiMuafiyetKodu = CStr(.Item("VERGI_MUAFIYET_KODU"))
                Uid = .Item("E_FATURA_GIDIS_KODU_GECICI").ToString
                GeciciBelgeNo = .Item("E_FATURA_BELGE_NO_GEICICI").ToString
                _fisBasimTipi = Sabitler.Conv.CInt_(.Item("FIS_BASIM_TIPI"))
                FisAltTipi = Sabitler.Conv.Clng_(.Item("FIS_ALT_TIPI"))
                SgkDosyaNo = .Item("SGK_DOSYA_NO").ToString
                _sgkDonemBaslangic = Sabitler.Conv.CDate_(.Item("SGK_DONEM_BASLANGIC"))
                _sgkDonemBitis = Sabitler.Conv.CDate_(.Item("SGK_DONEM_BITIS"))

                ' Uses the same detail procedure as the other loaders. BelgeDogrula below relies
                ' on these rows, exactly as in InitFatura.
                Using dtDetay = DataLayer.GetInstance.GetDataTable("EXEC E_FATURA_FIS_DETAY @ID=" & CStr(fis)).Value
                    For Each row As DataRow In dtDetay.Rows
                        Me.Satirlar.Add(New Satir(row, Me))
                    Next

                End Using

                BelgeDogrula()
                BelgeNoKotrol()
                Alici = New AliciBilgileri(Me)
                SetVergiler()
                IrsaliyeSiparis = New AltBelgeler(fis, info)
                AracSatis = New AracSatisBilgileri(CStr(fis))
                KullaniNotlari = New KullaniciTanimliNotlar(fis, info, info.BakiyeGider)
                OkcBilgisi = New OkcBilgileri(fis)
                LineExtensionAmount = Aritmetik.GetInstance.Yuvarla(SatirToplam)
                TaxExclusiveAmount = Aritmetik.GetInstance.Yuvarla(SatirToplam - SatirIskontoToplam - FisIskontoToplam)
                TaxInclusiveAmount = Aritmetik.GetInstance.Yuvarla(SatirToplam - SatirIskontoToplam - FisIskontoToplam + KdvToplam + OtvToplam)
                AllowanceTotalAmount = Aritmetik.GetInstance.Yuvarla(SatirIskontoToplam + FisIskontoToplam)
                ChargeTotalAmount = Aritmetik.GetInstance.Yuvarla(Arttirim)
                PayableRoundingAmount = Aritmetik.GetInstance.Yuvarla(Yuvarlama)
                PayableAmount = Aritmetik.GetInstance.Yuvarla(Geneltoplam)
                '//eger e-arsivfatura olusturuyorsa belge toplamından kdv'yi çıkartıp sıfır kdv li hale getiriyoruz
                '// aynı zamanda ötv ve tevkifatları da çıkartıyoruz
                If FisAltTipi = 5 Then
                    PayableAmount = Me.TaxInclusiveAmount - Me.KdvToplam - Me.OtvToplam - Me.TefkifatToplam
                    PayableAmount = Aritmetik.GetInstance.Yuvarla(PayableAmount)
                    Yaziyla = DataLayer.GetInstance.GetString("SELECT [dbo].[RAKAMYAZIYA] (" & Me.PayableAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",1," & CStr(DovizAdId) & ")").Value
                Else
                    Yaziyla = DataLayer.GetInstance.GetString("SELECT [dbo].[RAKAMYAZIYA] (" & Aritmetik.GetInstance.Yuvarla(Geneltoplam).ToString(System.Globalization.CultureInfo.InvariantCulture) & ",1," & CStr(DovizAdId) & ")").Value
                End If

            End With

        End Using

    End Sub
    ''' <summary>
    ''' Loads an Irsaliye document from E_IRSALIYE_FIS. It does not read the due date and does not
    ''' run SetVergiler or build AracSatis or OkcBilgisi, so the tax lists stay empty and those two
    ''' objects stay Nothing. In addition, it reads the seller account, shipment reason, shipping
    ''' staff, plates and shipment address.
    ''' </summary>
    Private Sub InitIrsaliye(fis As Long, belgeNoSabiti As String, info As GondericiInfo)

        'RAKAMYAZIYA(@AMOUNT money,@curid int,@d_doviz_ad_id bigint)
        Id = fis
        EBelgeNo = belgeNoSabiti

        Using dt = DataLayer.GetInstance.GetDataTable("EXEC E_IRSALIYE_FIS @ID=" & CStr(fis)).Value
            With dt.Rows(0)

                _fisTarihi = Sabitler.Conv.CDate_(.Item("FIS_TARIHI"))

                If _fisTarihi > Date.Now Then
                    Throw New UtilityException("Belge tarihi bugün'den büyük olamaz !!!")
                End If
                FisTuru = Sabitler.Conv.Clng_(.Item("FIS_TURU"))
                Cari = Sabitler.Conv.Clng_(.Item("CARI"))
                SatirToplam = Sabitler.Conv.CDec_(.Item("SATIR_TOPLAM"))
                FisIskontoOran = .Item("FIS_ISKONTO_ORAN").ToString
                FisIskontoToplam = Sabitler.Conv.CDec_(.Item("FIS_ISKONTO_TOPLAM"))
                SatirIskontoToplam = Sabitler.Conv.CDec_(.Item("SATIR_ISKONTO_TOPLAM"))
                TefkifatToplam = Sabitler.Conv.CDec_(.Item("TEFKIFAT_TOPLAM"))
                KdvToplam = Sabitler.Conv.CDec_(.Item("KDV_TOPLAM"))
                OtvToplam = Sabitler.Conv.CDec_(.Item("OTV_TOPLAM"))
                Yuvarlama = Sabitler.Conv.CDec_(.Item("YUVARLAMA"))
                Arttirim = Sabitler.Conv.CDec_(.Item("ARTTIRIM"))
                Geneltoplam = Sabitler.Conv.CDec_(.Item("GENELTOPLAM"))
                Aciklama = .Item("ACIKLAMA").ToString
                DovizAdId = Sabitler.Conv.Clng_(.Item("DOVIZ_AD_ID"))
                DovizAd = .Item("DOVIZ_AD").ToString
                DovizKur = Sabitler.Conv.CDec_(.Item("DOVIZ_KUR"))
                MusteriAd = .Item("MUSTERI_AD").ToString
                Adres = .Item("ADRES").ToString
                Ulke = .Item("ULKE").ToString
                Email = .Item("EMAIL").ToString
                VergiNumarasi = .Item("VERGI_NUMARASI").ToString
                VergiDairesi = .Item("VERGI_DAIRESI").ToString
                PasaportNo = .Item("PASAPORT_NO").ToString
                PasaportTarihi = Sabitler.Conv.CDate_(.Item("PASAPORT_TARIHI"))
                SevkTarihi = Sabitler.Conv.CDate_(.Item("SEVK_TARIHI"))
                Me.KargoCarisi = .Item("KARGO_CARISI").ToString
                InternetOdemeSekli = .Item("INTERNET_ODEME_SEKLI").ToString
                InternetOdemeAciklamasi = .Item("INTERNET_ODEME_ACIKLAMASI").ToString
                IhracatGonderimSekli = .Item("IHRACAT_GONDERIM_SEKLI").ToString
                IhracatTeslimSekli = .Item("IHRACAT_TESLIM_SEKLI").ToString
                VergiMuafiyetKodu = CStr(.Item("VERGI_MUAFIYET_KODU"))
                Uid = .Item("E_FATURA_GIDIS_KODU_GECICI").ToString
                GeciciBelgeNo = .Item("E_FATURA_BELGE_NO_GEICICI").ToString
                _fisBasimTipi = Sabitler.Conv.CInt_(.Item("FIS_BASIM_TIPI"))
                'eger irsaliye ise fis alt tipi irsaliye'nin cinsi oluyor ,irsaliye ile ilgili bilgiler ise e_infinity_irsaliye view'ında saklanıyor.
                FisAltTipi = Sabitler.Conv.Clng_(.Item("FIS_ALT_TIPI").ToString)
                ' ASIL_SATICI_CARISI and SEVK_NEDENI are read only on this path.
                AsilSaticiCarisi = Sabitler.Conv.Clng_(.Item("ASIL_SATICI_CARISI"))
                SevkNedeni = .Item("SEVK_NEDENI").ToString

                Using dtDetay = DataLayer.GetInstance.GetDataTable("EXEC E_FATURA_FIS_DETAY @ID=" & CStr(fis)).Value
                    For Each row As DataRow In dtDetay.Rows
                        Me.Satirlar.Add(New Satir(row, Me))
                    Next

                End Using

                ' Uses the same check order as InitFatura. Alici must also be built before the
                ' address step at the end, because its fallback copies from Alici.
                BelgeDogrula()
                BelgeNoKotrol()
                Alici = New AliciBilgileri(Me)
                IrsaliyeSiparis = New AltBelgeler(fis, info)
                ' On this path the notes use info.IrsaliyedeBakiyeGider rather than
                ' info.BakiyeGider.
                KullaniNotlari = New KullaniciTanimliNotlar(fis, info, info.IrsaliyedeBakiyeGider)

                'RAKAMYAZIYA(@AMOUNT money,@curid int,@d_doviz_ad_id bigint)

                LineExtensionAmount = Aritmetik.GetInstance.Yuvarla(SatirToplam)
                TaxExclusiveAmount = Aritmetik.GetInstance.Yuvarla(SatirToplam - SatirIskontoToplam - FisIskontoToplam)
                TaxInclusiveAmount = Aritmetik.GetInstance.Yuvarla(SatirToplam - SatirIskontoToplam - FisIskontoToplam + KdvToplam + OtvToplam)
                AllowanceTotalAmount = Aritmetik.GetInstance.Yuvarla(SatirIskontoToplam + FisIskontoToplam)
                ChargeTotalAmount = Aritmetik.GetInstance.Yuvarla(Arttirim)
                PayableRoundingAmount = Aritmetik.GetInstance.Yuvarla(Yuvarlama)
                PayableAmount = Aritmetik.GetInstance.Yuvarla(Geneltoplam)
                ' The subtype 5 adjustment also runs here, tested against the FisAltTipi value
                ' read above from FIS_ALT_TIPI.
                If FisAltTipi = 5 Then
                    PayableAmount = Me.TaxInclusiveAmount - Me.KdvToplam - Me.OtvToplam - Me.TefkifatToplam
                    PayableAmount = Aritmetik.GetInstance.Yuvarla(PayableAmount)
                    Yaziyla = DataLayer.GetInstance.GetString("SELECT [dbo].[RAKAMYAZIYA] (" & Me.PayableAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",1," & CStr(DovizAdId) & ")").Value
                Else
                    Yaziyla = DataLayer.GetInstance.GetString("SELECT [dbo].[RAKAMYAZIYA] (" & Aritmetik.GetInstance.Yuvarla(Geneltoplam).ToString(System.Globalization.CultureInfo.InvariantCulture) & ",1," & CStr(DovizAdId) & ")").Value
                End If


                ' The last space-separated word becomes the surname, and the rest, trimmed,
                ' becomes the first name. For example, "AA BB CC" gives surname "CC" and name "AA
                ' BB". A single word fills both fields with that word, and an empty value leaves
                ' both empty, so PersonIsEmpty then returns True.
                Dim name = .Item("SEVK_PERSONEL_AD").ToString.Trim.Split(" "c)
                Me.SevkPersonelSoyadi = name(name.Length - 1)
                ' The first name is cut from the trimmed full text by taking its length minus the
                ' surname's length. This keeps any spacing inside the first name as it was.
                Me.SevkPersonelAdi = If(name.Length > 1, .Item("SEVK_PERSONEL_AD").ToString.Trim.Substring(0, .Item("SEVK_PERSONEL_AD").ToString.Trim.Length - Me.SevkPersonelSoyadi.Length), name(0)).Trim
                Me.SevkPersonelTckn = .Item("SEVK_PERSONEL_TCKN").ToString
                Me.SevkAracPlaka = .Item("SEVK_ARAC_PLAKA").ToString
                Me.SevkDorsePlaka = .Item("SEVK_DORSE_PLAKA").ToString

                Dim cariAdres As Long = Sabitler.Conv.Clng_(.Item("CARI_ADRES"))
                Dim sevkAdres As Long = Sabitler.Conv.Clng_(.Item("GONDERIM_ADRESI"))


                ' The shipment address is looked up only when GONDERIM_ADRESI differs from
                ' CARI_ADRES. Equal ids, or an id with no row in CARI_ADRES_W, fall back to the
                ' buyer's address.
                If cariAdres <> sevkAdres Then
                    Using dtx = DataLayer.GetInstance.GetDataTable("SELECT * FROM CARI_ADRES_W WHERE ADRES_ID=" & sevkAdres).Value
                        If Not IsNothing(dtx) AndAlso dtx.Rows.Count > 0 Then
                            Me.SevkAdressAd = CStr(dtx.Rows(0).Item("ADRESADI"))
                            Me.SevkAdress = dtx.Rows(0).Item("ADRES").ToString
                            Me.SevkIl = CStr(dtx.Rows(0).Item("IL"))
                            Me.SevkIlce = CStr(dtx.Rows(0).Item("ILCE"))
                            Me.SevkPostaKodu = CStr(dtx.Rows(0).Item("POSTA_KODU"))
                        Else
                            AliciAdresiniSefkAdresineAta()
                        End If
                    End Using
                Else
                    AliciAdresiniSefkAdresineAta()
                End If

            End With

        End Using

    End Sub
    ''' <summary>
    ''' Copies Alici's Adress, Il, Ilce and PostaKodu into the shipment fields and clears
    ''' SevkAdressAd. Alici must already be set when this is called.
    ''' </summary>
    Private Sub AliciAdresiniSefkAdresineAta()
        Me.SevkAdressAd = ""
        Me.SevkAdress = Me.Alici.Adress
        Me.SevkIl = Me.Alici.Il
        Me.SevkIlce = Me.Alici.Ilce
        Me.SevkPostaKodu = Me.Alici.PostaKodu
    End Sub
    ''' <summary>
    ''' Loads a document from E_MUSTAHSIL_FIS. Unlike the other loaders, it has no future-date check
    ''' and runs neither BelgeDogrula nor SetVergiler. Line sums are therefore not compared with the
    ''' header, and the tax lists stay empty. It still runs BelgeNoKotrol and builds Alici, and at
    ''' the end it reads the stopaj, borsa, bagkur and mera values.
    ''' </summary>
    Private Sub InitMustahsil(fis As Long, belgeNoSabiti As String)

        Id = fis
        EBelgeNo = belgeNoSabiti

        Using dt = DataLayer.GetInstance.GetDataTable("EXEC E_MUSTAHSIL_FIS @ID=" & CStr(fis)).Value

            With dt.Rows(0)

                FisTuru = Sabitler.Conv.Clng_(.Item("FIS_TURU"))
                Cari = Sabitler.Conv.Clng_(.Item("CARI"))
                ' _fisTarihi is read here before SevkTarihi and BelgeNoKotrol, since both depend
                ' on it.
                _fisTarihi = Sabitler.Conv.CDate_(.Item("FIS_TARIHI"))
                SatirToplam = Sabitler.Conv.CDec_(.Item("SATIR_TOPLAM"))
                FisIskontoOran = .Item("FIS_ISKONTO_ORAN").ToString
                FisIskontoToplam = Sabitler.Conv.CDec_(.Item("FIS_ISKONTO_TOPLAM"))
                SatirIskontoToplam = Sabitler.Conv.CDec_(.Item("SATIR_ISKONTO_TOPLAM"))
                TefkifatToplam = Sabitler.Conv.CDec_(.Item("TEFKIFAT_TOPLAM"))
                KdvToplam = Sabitler.Conv.CDec_(.Item("KDV_TOPLAM"))
                OtvToplam = Sabitler.Conv.CDec_(.Item("OTV_TOPLAM"))
                Yuvarlama = Sabitler.Conv.CDec_(.Item("YUVARLAMA"))
                Arttirim = Sabitler.Conv.CDec_(.Item("ARTTIRIM"))
                Geneltoplam = Sabitler.Conv.CDec_(.Item("GENELTOPLAM"))
                Aciklama = .Item("ACIKLAMA").ToString
                DovizAdId = Sabitler.Conv.Clng_(.Item("DOVIZ_AD_ID"))
                DovizAd = .Item("DOVIZ_AD").ToString
                DovizKur = Sabitler.Conv.CDec_(.Item("DOVIZ_KUR"))
                MusteriAd = .Item("MUSTERI_AD").ToString
                Adres = .Item("ADRES").ToString
                Ulke = .Item("ULKE").ToString
                Email = .Item("EMAIL").ToString
                VergiNumarasi = .Item("VERGI_NUMARASI").ToString
                VergiDairesi = .Item("VERGI_DAIRESI").ToString
                PasaportNo = .Item("PASAPORT_NO").ToString
                PasaportTarihi = Sabitler.Conv.CDate_(.Item("PASAPORT_TARIHI"))
                SevkTarihi = Sabitler.Conv.CDate_(.Item("SEVK_TARIHI"))
                Me.KargoCarisi = .Item("KARGO_CARISI").ToString
                InternetOdemeSekli = .Item("INTERNET_ODEME_SEKLI").ToString
                InternetOdemeAciklamasi = .Item("INTERNET_ODEME_ACIKLAMASI").ToString
                IhracatGonderimSekli = .Item("IHRACAT_GONDERIM_SEKLI").ToString
                IhracatTeslimSekli = .Item("IHRACAT_TESLIM_SEKLI").ToString
                VergiMuafiyetKodu = CStr(.Item("VERGI_MUAFIYET_KODU"))
                Uid = .Item("E_FATURA_GIDIS_KODU_GECICI").ToString
                GeciciBelgeNo = .Item("E_FATURA_BELGE_NO_GEICICI").ToString
                _fisBasimTipi = Sabitler.Conv.CInt_(.Item("FIS_BASIM_TIPI"))
                FisAltTipi = Sabitler.Conv.Clng_(.Item("FIS_ALT_TIPI").ToString)

                Using dtDetay = DataLayer.GetInstance.GetDataTable("EXEC E_FATURA_FIS_DETAY @ID=" & CStr(fis)).Value
                    For Each row As DataRow In dtDetay.Rows
                        Me.Satirlar.Add(New Satir(row, Me))
                    Next

                End Using

                ' BelgeNoKotrol runs once GeciciBelgeNo and _fisTarihi are loaded. With no
                ' BelgeDogrula on this path, the lines are loaded but never checked against the
                ' header totals.
                BelgeNoKotrol()
                Alici = New AliciBilgileri(Me)

                'RAKAMYAZIYA(@AMOUNT money,@curid int,@d_doviz_ad_id bigint)
                LineExtensionAmount = Aritmetik.GetInstance.Yuvarla(SatirToplam)
                TaxExclusiveAmount = Aritmetik.GetInstance.Yuvarla(SatirToplam - SatirIskontoToplam - FisIskontoToplam)
                TaxInclusiveAmount = Aritmetik.GetInstance.Yuvarla(SatirToplam - SatirIskontoToplam - FisIskontoToplam + KdvToplam + OtvToplam)
                AllowanceTotalAmount = Aritmetik.GetInstance.Yuvarla(SatirIskontoToplam + FisIskontoToplam)
                ChargeTotalAmount = Aritmetik.GetInstance.Yuvarla(Arttirim)
                PayableRoundingAmount = Aritmetik.GetInstance.Yuvarla(Yuvarlama)
                PayableAmount = Aritmetik.GetInstance.Yuvarla(Geneltoplam)

                If FisAltTipi = 5 Then
                    PayableAmount = Me.TaxInclusiveAmount - Me.KdvToplam - Me.OtvToplam - Me.TefkifatToplam
                    PayableAmount = Aritmetik.GetInstance.Yuvarla(PayableAmount)
                    Yaziyla = DataLayer.GetInstance.GetString("SELECT [dbo].[RAKAMYAZIYA] (" & Me.PayableAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",1," & CStr(DovizAdId) & ")").Value
                Else
                    Yaziyla = DataLayer.GetInstance.GetString("SELECT [dbo].[RAKAMYAZIYA] (" & Aritmetik.GetInstance.Yuvarla(Geneltoplam).ToString(System.Globalization.CultureInfo.InvariantCulture) & ",1," & CStr(DovizAdId) & ")").Value
                End If

                ' Rates pass through Yuvarla as well as amounts, so a rate keeps only the
                ' precision Yuvarla rounds to.
                StopajOran = Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.CDec_(.Item("STOPAJ_ORAN")))
                StopajTutar = Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.CDec_(.Item("STOPAJ_TUTAR")))
                BorsaOran = Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.CDec_(.Item("BORSA_ORAN")))
                BorsaTutar = Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.CDec_(.Item("BORSA_TUTAR")))
                BagkurOran = Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.CDec_(.Item("BAGKUR_ORAN")))
                BagkurTutar = Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.CDec_(.Item("BAGKUR_TUTAR")))
                MeraOran = Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.CDec_(.Item("MERA_ORAN")))
                MeraTutar = Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.CDec_(.Item("MERA_TUTAR")))
            End With
        End Using

    End Sub

    ''' <summary>
    ''' Builds the KargoCarisi from this document. An Id of 0 is returned as is, with no checks. Any
    ''' other Id must have Il, Ilce and Ulke filled, checked in that order, and the first empty one
    ''' throws UtilityException naming that field.
    ''' </summary>
    Public Function GetKargoBilgileri() As KargoCarisi

        Dim kc As New KargoCarisi(Me)
        If kc.Id = 0 Then
            Return kc
        ElseIf kc.Il.IsEmpty Then
            Throw New UtilityException("Soför bilgileri VEYA Kargo carisinin bilgileri dolu olmalıdır { IL }", "AliciBilgileri.GerKargoBilgileri")
        ElseIf kc.Ilce.IsEmpty Then
            Throw New UtilityException("Soför bilgileri VEYA Kargo carisinin bilgileri dolu olmalıdır { ILÇE }", "AliciBilgileri.GerKargoBilgileri")
        ElseIf kc.Ulke.IsEmpty Then
            Throw New UtilityException("Soför bilgileri VEYA Kargo carisinin bilgileri dolu olmalıdır { ÜLKE }", "AliciBilgileri.GerKargoBilgileri")
        Else
            Return kc
        End If

    End Function

    ''' <summary>
    ''' Throws UtilityException for the first empty value among name, surname, TCKN and vehicle
    ''' plate, in that order. Unlike PersonIsEmpty, a trailer plate alone does not satisfy this
    ''' check.
    ''' </summary>
    Public Sub GetPersonelBilgileriKontrol()

        If SevkPersonelAdi.IsEmpty Then
            Throw New UtilityException("Soför bilgileri VEYA Kargo carisinin bilgileri dolu olmalıdır { SEVK_PERSONEL_ADI }", "AliciBilgileri.GerKargoBilgileri")
        ElseIf SevkPersonelSoyadi.IsEmpty Then
            Throw New UtilityException("Soför bilgileri VEYA Kargo carisinin bilgileri dolu olmalıdır { SEVK_PERSONEL_SOYADI }", "AliciBilgileri.GerKargoBilgileri")
        ElseIf SevkPersonelTckn.IsEmpty Then
            Throw New UtilityException("Soför bilgileri VEYA Kargo carisinin bilgileri dolu olmalıdır { SEVK_PERSONEL_TCKN }", "AliciBilgileri.GerKargoBilgileri")
        ElseIf SevkAracPlaka.IsEmpty Then
            Throw New UtilityException("Soför bilgileri VEYA Kargo carisinin bilgileri dolu olmalıdır { SEVK_ARAC_PLAKA }", "AliciBilgileri.GerKargoBilgileri")
        End If

    End Sub

    ''' <summary>
    ''' Reads per-row tax data from E_FATURA_FIS_VERGILER for this Id and groups it into the four
    ''' tax lists. Because it only adds to the lists, calling it a second time would count every row
    ''' twice.
    ''' </summary>
    Private Sub SetVergiler()
        Using dt = DataLayer.GetInstance.GetDataTable("EXEC E_FATURA_FIS_VERGILER @ID=" & CStr(Id)).Value

            For Each r As DataRow In dt.Rows

                Dim kdvToptanOran As Decimal = Sabitler.Conv.CDec_(r.Item("KDV_TOPTAN"))
                Dim kdvMuafiyetKodu As String = r.Item("MUHAFIYET_KODU").ToString.Trim
                Dim kdvMuafiyetAciklamasi As String = r.Item("MUAFIYET_ACIKLAMA").ToString.Trim

                ' Searches the existing buckets and creates a new Kdv only when none matches the
                ' rate, exemption code and exemption description together. For example, two rows
                ' at rate 20 with the same code and description, with KDV 18 and 20 and bases 90
                ' and 100, end up as one bucket with Tutar 38 and Matrah 190.
                Dim bilgi As Kdv = (From k In Kdvler
                                    Where k.KdvOran = kdvToptanOran AndAlso k.MuafiyetKodu = kdvMuafiyetKodu AndAlso k.MuafiyetAciklama = kdvMuafiyetAciklamasi).FirstOrDefault

                If IsNothing(bilgi) Then
                    bilgi = New Kdv(kdvToptanOran, kdvMuafiyetKodu, kdvMuafiyetAciklamasi)
                    Kdvler.Add(bilgi)
                End If

                bilgi.Tutar += Sabitler.Conv.CDec_(r.Item("TOPLAM_KDV"))
                bilgi.Matrah += Sabitler.Conv.CDec_(r.Item("TOPLAM_KDV_MATRAHI"))

                '// otv  --  otv  --  otv  --  otv  --  otv  --  otv 
                If Me.OtvToplam > 0 Then
                    ' OTV is grouped only when the header OTV total is positive and this row's
                    ' rounded TOPLAM_OTV is also positive. Buckets are keyed by list name, code
                    ' and rate.
                    Dim otvTutari As Decimal = Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.CDec_(r.Item("TOPLAM_OTV")))

                    If otvTutari > 0 Then
                        Dim otvAdi As String = r.Item("STOK_OTV_LISTE_AD").ToString
                        Dim otvKodu As String = r.Item("STOK_OTV_LISTE_KOD").ToString
                        Dim otvOran As Decimal = Sabitler.Conv.CDec_(r.Item("OTV_ORAN"))

                        Dim otvBilgi As Otv = (From otvs In Otvler
                                               Where otvs.Ad = otvAdi AndAlso otvs.Kod = otvKodu AndAlso otvs.Oran = otvOran).FirstOrDefault

                        If IsNothing(otvBilgi) Then
                            otvBilgi = New Otv(otvAdi, otvKodu, otvOran)
                            Otvler.Add(otvBilgi)
                        End If


                        ' The OTV base starts from the row's rounded KDV base. When
                        ' KDV_MATRAHINA_DAHILMI is true, the row's OTV is then subtracted: a KDV
                        ' base of 120 with OTV 20 adds 100 to Matrah.
                        otvBilgi.Matrah += Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.CDec_(r.Item("TOPLAM_KDV_MATRAHI")))
                        If Sabitler.Conv.CBool_(r.Item("KDV_MATRAHINA_DAHILMI")) = True Then
                            otvBilgi.Matrah -= Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.CDec_(r.Item("TOPLAM_OTV")))
                        End If
                        otvBilgi.Tutar += otvTutari
                    End If
                End If
                '// otv  --  otv  --  otv  --  otv  --  otv  --  otv 

                '// stopaj --  stopaj --  stopaj --  stopaj --  stopaj 
                If Me.SatirStopjToplam > 0 Then
                    ' Stopaj rows use the same STOK_OTV_LISTE name and code and OTV_ORAN columns
                    ' for their key. They follow the same base rule, subtracting TOPLAM_OTV when
                    ' KDV_MATRAHINA_DAHILMI is true, and they are collected in SatirStopajlar as
                    ' Otv objects.
                    Dim stopajToplam As Decimal = Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.CDec_(r.Item("TOPLAM_SATIR_STOPAJ")))

                    If stopajToplam > 0 Then
                        Dim stopajAdi As String = r.Item("STOK_OTV_LISTE_AD").ToString
                        Dim stopajKodu As String = r.Item("STOK_OTV_LISTE_KOD").ToString
                        Dim stopajOrani As Decimal = Sabitler.Conv.CDec_(r.Item("OTV_ORAN"))

                        Dim stopajBilgi As Otv = (From stp In SatirStopajlar Where stp.Ad = stopajAdi AndAlso stp.Kod = stopajKodu AndAlso stp.Oran = stopajOrani).FirstOrDefault

                        If IsNothing(stopajBilgi) Then
                            stopajBilgi = New Otv(stopajAdi, stopajKodu, stopajOrani)
                            SatirStopajlar.Add(stopajBilgi)
                        End If


                        stopajBilgi.Matrah += Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.CDec_(r.Item("TOPLAM_KDV_MATRAHI")))
                        If Sabitler.Conv.CBool_(r.Item("KDV_MATRAHINA_DAHILMI")) = True Then
                            stopajBilgi.Matrah -= Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.CDec_(r.Item("TOPLAM_OTV")))
                        End If
                        stopajBilgi.Tutar += stopajToplam

                    End If
                End If
                '// stopaj --  stopaj --  stopaj --  stopaj --  stopaj 

                '// tevkif - tevkif - tevkif - tevkif - tevkif - tevkif 
                If TefkifatToplam > 0 Then
                    ' Tevkifat rows are not merged. Each row with a positive TOPLAM_TEVKIF adds
                    ' its own Tevkif with that row's KDV, code, name and integer rate, so two rows
                    ' with the same code give two entries.
                    Dim tevkiftoplam As Decimal = Sabitler.Conv.CDec_(r.Item("TOPLAM_TEVKIF"))

                    If tevkiftoplam > 0 Then
                        Dim tevkifBilgi As New Tevkif With {
                            .TevkifTutar = tevkiftoplam,
                            .KdvTutar = Sabitler.Conv.CDec_(r.Item("TOPLAM_KDV")),
                            .Kod = r.Item("TEVKIFAT_KODU").ToString,
                            .Ad = r.Item("TEVKIFAT_LISTE_ADI").ToString,
                            .Oran = Sabitler.Conv.CInt_(r.Item("TEVKIF"))
                        }
                        Tefkifatlar.Add(tevkifBilgi)
                    End If

                End If
                '//tevkif - tevkif - tevkif - tevkif - tevkif - tevkif 

            Next

        End Using
    End Sub

    ''' <summary>
    ''' Accepts GeciciBelgeNo as the document number only if, after trimming, it is 16 characters
    ''' long, its first three characters are not numeric, characters 4 to 7 give the document's year
    ''' or the year before, and characters 8 to 16 parse to a number above zero. In every other case
    ''' EBelgeNo keeps the value passed to the constructor.
    ''' </summary>
    Private Sub BelgeNoKotrol()
        Me.GeciciBelgeNo = Me.GeciciBelgeNo.Trim
        ' Mid is 1-based and returns a shorter or empty string instead of failing when the text is
        ' short. That is why the parts can be cut before the length check.
        Dim seri = Mid(Me.GeciciBelgeNo, 1, 3)
        Dim yil = Sabitler.Conv.CInt_(Mid(Me.GeciciBelgeNo, 4, 4))
        Dim sira = Mid(Me.GeciciBelgeNo, 8, 9)

        If Me.GeciciBelgeNo.Length = 16 AndAlso Not IsNumeric(seri) Then
            ' For a document dated in year Y, only Y and Y-1 pass. A sequence part of 000000000
            ' parses to 0 and is rejected by the check below.
            If yil = Me._fisTarihi.Year OrElse yil = Me._fisTarihi.Year - 1 Then
                If IsNumeric(sira) Then
                    If Sabitler.Conv.Clng_(sira) > 0 Then
                        Me.EBelgeNo = Me.GeciciBelgeNo
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Each yyyy-MM-dd getter formats a Date field. A field its loader never filled prints as the
    ''' minimum Date rather than as an empty string.
    ''' </summary>
    Public Function GetDateString() As String

        Return _fisTarihi.ToString("yyyy-MM-dd")

    End Function

    Public Function GetVadeDateString() As String

        Return _vadeTarihi.ToString("yyyy-MM-dd")

    End Function

    ''' <summary>
    ''' The five Alis date getters read fields that only InitFatura fills.
    ''' </summary>
    Public Function GetAlisDateString() As String

        Return AlisBelgeTarihi.ToString("yyyy-MM-dd")

    End Function

    Public Function GetAlisDateString2() As String

        Return AlisBelgeTarihi2.ToString("yyyy-MM-dd")

    End Function

    Public Function GetAlisDateString3() As String

        Return AlisBelgeTarihi3.ToString("yyyy-MM-dd")

    End Function

    Public Function GetAlisDateString4() As String

        Return AlisBelgeTarihi4.ToString("yyyy-MM-dd")

    End Function

    Public Function GetAlisDateString5() As String

        Return AlisBelgeTarihi5.ToString("yyyy-MM-dd")

    End Function

    ''' <summary>
    ''' _gonderimTarihi and _odememninYapildigiTarih are loaded only by InitFatura and InitAdisyon.
    ''' </summary>
    Public Function GetDateGonderimString() As String

        Return _gonderimTarihi.ToString("yyyy-MM-dd")

    End Function

    ''' <summary>
    ''' YatrimTesvikTarih is loaded only by InitFatura, from YTB_TARIH.
    ''' </summary>
    Public Function GetDateYatirimTesvikString() As String

        Return YatrimTesvikTarih.ToString("yyyy-MM-dd")

    End Function

    Public Function GetDateOdemeString() As String

        Return _odememninYapildigiTarih.ToString("yyyy-MM-dd")

    End Function

    Public Function GetTimeString() As String

        ' Takes eight characters starting at position 12 of the date's default text. That gives
        ' HH:mm:ss when the current culture prints dates as dd.MM.yyyy HH:mm:ss; any other default
        ' layout yields different characters.
        Return Mid(_fisTarihi.ToString, 12, 8)

    End Function

    ''' <summary>
    ''' Sums Tutar, ToplamSatirIskontosu, ToplamOtv, ToplamKdv and ToplamTevkif over Satirlar and
    ''' compares each sum with the matching header total. It throws on the first one that differs by
    ''' more than one kuruş, and skips the tevkifat check when the header tevkifat total is not
    ''' positive. With no lines every sum is 0, so any header total above 0.01 fails.
    ''' </summary>
    Private Sub BelgeDogrula()

        Dim toplamSatir As Decimal, toplamSatirIskonto As Decimal, toplamOtv As Decimal, toplamKdv As Decimal, toplamTevk As Decimal

        For Each s In Satirlar
            toplamSatir += s.Tutar
            toplamSatirIskonto += s.ToplamSatirIskontosu
            toplamOtv += s.ToplamOtv
            toplamKdv += s.ToplamKdv
            toplamTevk += s.ToplamTevkif
        Next
        If Fark_1_KurustanFazka(toplamSatir, Me.SatirToplam) Then
            'satir tutarlarında bir eksikllik var ise 1 kuruştan fazla hatayı fırlat !!!
            Throw New UtilityException("Satır toplamlarında hata var fişi kotrol ediniz", "Belge.BelgeDogrula")
        ElseIf Fark_1_KurustanFazka(toplamSatirIskonto, Me.SatirIskontoToplam) Then
            'iskonto satır tutarlarında bir eksikllik var ise 1 kuruştan fazla hatayı fırlat !!!
            Throw New UtilityException("Satır iskonto topmallarında hata var fişi kotrol ediniz", "Belge.BelgeDogrula")
        ElseIf Fark_1_KurustanFazka(toplamOtv, Me.OtvToplam) Then
            'otv satır tutarlarında bir eksikllik var ise 1 kuruştan fazla hatayı fırlat !!!
            Throw New UtilityException("Ötv topmallarında hata var fişi kotrol ediniz", "Belge.BelgeDogrula")
        ElseIf Fark_1_KurustanFazka(toplamKdv, Me.KdvToplam) Then
            'kdv satır tutarlarında bir eksikllik var ise 1 kuruştan fazla hatayı fırlat !!!
            Throw New UtilityException("Kdv topmallarında hata var fişi kotrol ediniz", "Belge.BelgeDogrula")
        ElseIf Me.TefkifatToplam > 0 AndAlso Fark_1_KurustanFazka(toplamTevk, Me.TefkifatToplam) Then
            'tevkifat satır tutarlarında bir eksikllik var ise 1 kuruştan fazla hatayı fırlat !!!
            Throw New UtilityException("Tevkifat topmallarında hata var fişi kotrol ediniz", "Belge.BelgeDogrula")
        End If

    End Sub

    ''' <summary>
    ''' Rounds both values with Yuvarla, then compares the absolute difference with 0.01 as a
    ''' Double. Rounded 10.00 and 10.02 give True, while 10.00 and 10.01 give False, because a
    ''' difference of exactly 0.01 is allowed.
    ''' </summary>
    Private Function Fark_1_KurustanFazka(deger1 As Decimal, dege2 As Decimal) As Boolean

        If Convert.ToDouble(Math.Abs(Aritmetik.GetInstance.Yuvarla(deger1) - Aritmetik.GetInstance.Yuvarla(dege2))) > 0.01 Then
            Return True
        End If

        Return False

    End Function


End Class
