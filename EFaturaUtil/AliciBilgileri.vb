''' <summary>
''' Gathers one document's counterparty details: the constructor runs E_FATURA_CARI with the
''' document's Id and takes its first row as defaults. Values carried on the Belge itself then
''' override the name, address, tax office, tax number, email, country and delivery-type code. A
''' UtilityException is thrown if the final name fails the AdBilgisiYeterlimi check or if no tax or
''' identity number remains. Ulke and EFaturaTipId are read-only views over fields set during
''' construction.
''' </summary>
Public Class AliciBilgileri

    Public Adi As String = String.Empty
    Public Adress As String = String.Empty
    Public Ilce As String = String.Empty
    Public Il As String = String.Empty
    Public PostaKodu As String = String.Empty
    Public WebAddress As String = String.Empty

    Public TicariSicilNo As String = String.Empty
    Public MersisNo As String = String.Empty

    Public VergiNo As String = String.Empty
    Public VergiDairesi As String = String.Empty
    Public Telefon As String = String.Empty
    Public TelefonCep As String = String.Empty
    Public Fax As String = String.Empty
    Public Email As String = String.Empty
    ''' <summary>
    ''' Assigned only in the constructor, from the ULKE column and then from fis.Ulke when that is
    ''' non-empty.
    ''' </summary>
    Private ReadOnly _ulke As String
    Public ReadOnly Property Ulke As String
        Get
            ' An empty stored country falls back to "Türkiye".
            Return If(_ulke.IsEmpty(), "Türkiye", _ulke)
        End Get
    End Property

    Public PasaportNo As String = String.Empty
    Public PasaportTarihi As Date

    Private ReadOnly _eFaturaTipId As Int32
    Public EFaturaVar As Boolean
    Public EIrsaliyeVar As Boolean


    'Tapdk
    Public Tapdk As String
    'tediye mukellef
    Public SgkMukellefKodu As String
    Public SgkMukellefAdi As String
    'odemeyi-yapacak
    Public OdemeyiYapacakVkn As String
    Public OdemeyYapacaKurum As String
    Public OdemeyiYapacakKurumIlce As String
    Public OdemeyYapacaKurumIl As String


    Public MusteriKodumuz As String
    Public BayiNo As String
    Public SubeNo As String

    Public Sub New(fis As Belge)

        ' Only the first row is used, and an empty result makes Rows(0) throw.
        Dim dr = Utility.DataLayer.GetInstance.GetDataTable("EXEC E_FATURA_CARI @ID=" & fis.Id).Value.Rows(0)

        Adi = dr("AD").ToString().Trim()
        WebAddress = dr("WEB").ToString()
        TicariSicilNo = dr("TICARI_SICILNO").ToString()
        MersisNo = dr("MERSIS_NO").ToString()
        ' A document-level name longer than five characters replaces the stored name, and the web,
        ' trade registry and MERSIS values from the stored row are cleared with it.
        If fis.MusteriAd.NotEmpty() AndAlso fis.MusteriAd.Length > 5 Then
            Adi = fis.MusteriAd
            WebAddress = String.Empty
            TicariSicilNo = String.Empty
            MersisNo = String.Empty
        End If


        ' Runs after the override, so it checks whichever name was finally chosen.
        If (Not AdBilgisiYeterlimi.GetInstance.Dogrumu(Adi)) Then
            Throw New Utility.UtilityException(Adi & "  Müsterisi İSİM bilgisi yetersiz", "Xml.AliciBilgileri")
        End If

        Adress = dr("ADRES").ToString()
        Ilce = dr("ILCE").ToString()
        Il = dr("IL").ToString()
        PostaKodu = dr("POSTA_KODU").ToString()


        ' The raw column values are assigned straight to Boolean fields, so a DBNull here fails
        ' the conversion.
        EFaturaVar = dr("EFATURA")
        EIrsaliyeVar = dr("EIRSALIYE")

        'PasaportBilgileri
        PasaportNo = fis.PasaportNo
        PasaportTarihi = fis.PasaportTarihi

        ' Spaces are stripped, and KIMLIK_NO is used only when VERGI_NUMARASI comes back empty.
        VergiNo = dr("VERGI_NUMARASI").ToString().Replace(" ", "").Trim()
        If VergiNo.IsEmpty() Then
            VergiNo = dr("KIMLIK_NO").ToString().Replace(" ", "").Trim()
        End If

        VergiDairesi = dr("VERGI_DAIRESI").ToString()

        Telefon = dr("TELEFON").ToString()
        TelefonCep = dr("TELEFON_CEP").ToString()
        Fax = dr("FAX").ToString()
        Email = dr("EMAIL").ToString()

        _ulke = dr("ULKE").ToString()


        Tapdk = dr("TAPDK").ToString()

        OdemeyiYapacakVkn = dr("ODEMEYI_YAPACAK_VKN").ToString()
        OdemeyYapacaKurum = dr("ODEMEYI_YAPACAK_KURUM").ToString()
        OdemeyiYapacakKurumIlce = dr("ODEMEYI_YAPACAK_KURUM_ILCE").ToString()
        OdemeyYapacaKurumIl = dr("ODEMEYI_YAPACAK_KURUM_IL").ToString()

        SgkMukellefKodu = dr("MUKELLEF_KODU").ToString()
        SgkMukellefAdi = dr("MUKELLEF_ADI").ToString()


        MusteriKodumuz = dr("MUSTERI_KODUMUZ").ToString()
        BayiNo = dr("BAYI_NO").ToString()
        SubeNo = dr("SUBE_NO").ToString()

        If fis.Ulke.NotEmpty() Then
            _ulke = fis.Ulke
        End If

        ' The stored code is used unless the document carries a positive code of its own.
        _eFaturaTipId = Utility.Sabitler.Conv.CInt_(dr("E_FATURA_TIP"), 0)
        If fis._eFaturaTipId > 0 Then
            _eFaturaTipId = fis._eFaturaTipId
        End If

        If (fis.Adres.NotEmpty()) Then
            Adress = fis.Adres
            Ilce = String.Empty
            Il = String.Empty
            ' Splits on "/" and takes the last two parts as province and district. For example,
            ' "Cad. 5/Kadıköy/İstanbul" gives Il "İstanbul", Ilce "Kadıköy" and Adress "Cad. 5".
            ' With fewer than three parts, the whole text stays in Adress and both Il and Ilce
            ' stay empty.
            Dim parcalar = fis.Adres.Split("/")
            Dim parcaSayisi = parcalar.Length
            If parcaSayisi > 2 Then
                Il = parcalar(parcaSayisi - 1).Trim()
                Ilce = parcalar(parcaSayisi - 2).Trim()
                Adress = String.Join("/", parcalar, 0, parcaSayisi - 2).Trim()
            End If
        End If

        If fis.VergiDairesi.NotEmpty() Then
            VergiDairesi = fis.VergiDairesi
        End If

        ' The document's number replaces the stored one only when it passes VergiNoDogrumu;
        ' otherwise the stored value is kept.
        If VergiNoDogrumu(fis.VergiNumarasi) Then
            VergiNo = fis.VergiNumarasi
        End If

        If VergiNo.IsEmpty() Then
            VergiNo = String.Empty
        End If
        If fis.Email.NotEmpty() Then
            Email = fis.Email
        End If

        ' This check runs last, after every source of the number has been tried.
        If VergiNo.IsEmpty() Then
            Throw New Utility.UtilityException(Adi & "  Vergino/Tckn boş olamaz", "Xml.AliciBilgileri")
        End If

    End Sub

    ''' <summary>
    ''' Maps the stored numeric code to BelgeGonderimSekli; code 4 and any unlisted value map to
    ''' Belirsiz.
    ''' </summary>
    Public ReadOnly Property EFaturaTipId As Utility.Enumlar.BelgeGonderimSekli
        Get
            Select Case _eFaturaTipId
                Case 0
                    Return Utility.Enumlar.BelgeGonderimSekli.Posta
                Case 1
                    Return Utility.Enumlar.BelgeGonderimSekli.EPosta
                Case 2
                    Return Utility.Enumlar.BelgeGonderimSekli.Elden
                Case 3
                    Return Utility.Enumlar.BelgeGonderimSekli.Web
                Case 5
                    Return Utility.Enumlar.BelgeGonderimSekli.Yurtici
                Case 6
                    Return Utility.Enumlar.BelgeGonderimSekli.Diger
                Case 7
                    Return Utility.Enumlar.BelgeGonderimSekli.EMM
                Case 8
                    Return Utility.Enumlar.BelgeGonderimSekli.Yok
                Case 9
                    Return Utility.Enumlar.BelgeGonderimSekli.Kagit
                Case 10
                    Return Utility.Enumlar.BelgeGonderimSekli.YurtDisi
                Case Else
                    Return Utility.Enumlar.BelgeGonderimSekli.Belirsiz
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Trims the input, then accepts the fixed value "11111111111" or anything Utility.Sabitler.Vkn
    ''' or Tcn accepts.
    ''' </summary>
    Private Function VergiNoDogrumu(value As String) As Boolean
        value = value.Trim()
        If (value = "11111111111") Then
            Return True
        End If
        If (Utility.Sabitler.Vkn(value) OrElse Utility.Sabitler.Tcn(value)) Then
            Return True
        End If
        Return False
    End Function
End Class
