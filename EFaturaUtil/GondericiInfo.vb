' Holds one sender location's e-document settings: integrator credentials for invoices and
' receipts, content flags, bank account details and company identity fields. The DTO constructor
' copies each column into a property, then loads the location's document series and the company
' currency from the database, and builds a signature value from the invoice integrator. EFatura
' and EFis tell whether invoice or receipt sending is configured. Key combines credentials,
' integrator and location into one string. The other two constructors only set the series flag, so
' their series lists and Signatures stay Nothing.
Imports Utility.Enumlar
Imports Utility.Sabitler
Imports Extensions
Imports Utility
Public Class GondericiInfo
    Public Property Id As Long
    Public Property Lokasyon As Long
    Public Property Parent As Long
    Public Property Entegrator As Entegratorler
    Public Property FaturaAlias As String
    Public Property FaturaAliasGiden As String
    Public Property FaturaFirmaKodu As String
    Public Property FaturaKullaniciAdi As String
    Public Property FaturaTipId As Long
    Public Property FaturaSifre As String
    Public Property AciklamaYolla As Boolean
    Public Property IrsaliyelerBelgeIleGitmez As Boolean
    Public Property SiparislerBelgeIleGitmez As Boolean
    Public Property PosFaturaGonderir As Boolean
    Public Property AractaSatisEfatura As Boolean
    Public Property ArsivVarsayilanTipId As Long
    Public Property EkNotlarGider As Boolean
    Public Property BakiyeGider As Boolean
    Public Property IrsaliyedeBakiyeGider As Boolean
    Public Property KapatmaGonderilir As Boolean
    Public Property TabeleAdiGider As Boolean
    Public Property IraliyeFiyatliGitmez As Boolean
    Public Property CepTelefonuGider As Boolean
    Public Property PostaElektornikArsivGonderilir As Boolean
    Public Property Iban As String
    Public Property IbanParaBirimi As String
    Public Property IbanAciklama As String
    Public Property KacGunlukBelgeAlinacak As Integer
    Public Property FisEntegratorler As Entegratorler
    Public Property FisAlias As String
    Public Property FisAliasG As String
    Public Property FisFirmaKodu As String
    Public Property FisKullaniciAdi As String
    Public Property FisSifre As String
    Public Property Xslt As String
    ''' <summary>
    ''' True only when the invoice user name and password are both non-empty and the integrator
    ''' passes the IsNothing test; the firm code is not checked here, unlike IsValid.
    ''' </summary>
    Public ReadOnly Property EFatura As Boolean
        Get
            Return Not IsNothing(Entegrator) AndAlso Not (FaturaKullaniciAdi.IsEmpty) AndAlso Not (FaturaSifre.IsEmpty)
        End Get
    End Property

    ''' <summary>
    ''' Same test as EFatura, applied to the receipt integrator and receipt credentials, so a
    ''' location can have invoices configured without receipts or the reverse.
    ''' </summary>
    Public ReadOnly Property EFis As Boolean
        Get
            Return Not IsNothing(FisEntegratorler) AndAlso Not (FisKullaniciAdi.IsEmpty) AndAlso Not (FisSifre.IsEmpty)
        End Get
    End Property

    Public Property Web As String
    Public Property TicariSicilNo As String
    Public Property MersisNo As String
    Public Property VergiDairesi As String
    Public Property VergiNumarasi As String
    Public Property Ad As String
    Public Property Adres As String
    Public Property Ilce As String
    Public Property Il As String
    Public Property PostaKodu As String
    Public Property Telefon As String
    Public Property Fax As String
    Public Property Email As String
    Public Property KisiAd As String
    Public Property KisiSoyad As String
    Public Property Tapdk As String
    Public Property DovizTakip As Boolean
    Public Property ParaBirimiTLDegil As Boolean
    Public Property VadeTarihiGonderilir As Boolean
    ''' <summary>
    ''' Cache key built from password, firm code, user name, integrator number and location; for
    ''' example integrator 3 and location 12 end the key with "Firma :3:12".
    ''' </summary>
    Public ReadOnly Property Key As String
        Get
            Return "E_BELGE_" + FaturaSifre + FaturaFirmaKodu + FaturaKullaniciAdi + "Firma :" + CStr(Extensions.GetEnumInt(Entegrator)) + ":" + CStr(Lokasyon)
        End Get
    End Property
    ''' <summary>
    ''' Assigned only in the DTO constructor, from the invoice integrator, never from the receipt
    ''' integrator.
    ''' </summary>
    Public Signatures As SignatureValue
    Public FaturaSerileri As List(Of String)
    Public ArsivSerileri As List(Of String)
    Public IrsaliyeSerileri As List(Of String)
    Public MustahsilSerileri As List(Of String)
    Public AdisyonSerileri As List(Of String)

    ''' <summary>
    ''' Read only by SetSeriler; False skips every database query, including the currency lookup, so
    ''' ParaBirimiTLDegil keeps its default False.
    ''' </summary>
    Dim _serileriAlir As Boolean = True

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Stores the flag but loads nothing, since SetSeriler runs only from the DTO constructor.
    ''' </summary>
    Public Sub New(Optional serileriAlir As Boolean = True)
        Me._serileriAlir = serileriAlir
    End Sub
    Public Sub New(infoDto As GondericiDto, Optional serileriAlir As Boolean = True)
        Me._serileriAlir = serileriAlir
        Id = infoDto.ID
        Lokasyon = infoDto.LOKASYON
        Parent = infoDto.PARENT
        ' The integrator number becomes the enum value that Key and SignatureValue later use.
        Entegrator = Conv.CInt_(infoDto.E_FATURA_FIRMA, 0)
        FaturaAlias = infoDto.ALIAS
        FaturaAliasGiden = infoDto.ALIAS_G
        FaturaFirmaKodu = infoDto.E_FATURA_FIRMA_KODU
        FaturaKullaniciAdi = infoDto.E_FATURA_KULLANICI_ADI
        FaturaTipId = infoDto.E_FATURA_TIPI
        FaturaSifre = infoDto.E_FATURA_SIFRE
        AciklamaYolla = infoDto.EFATURA_ACIKLAMA_YOLLA
        IrsaliyelerBelgeIleGitmez = infoDto.E_FATURADA_IRSALIYE_GITMEZ
        SiparislerBelgeIleGitmez = infoDto.E_FATURADA_SIPARIS_GITMEZ
        PosFaturaGonderir = infoDto.POS_EFATURA_GONDERIR
        AractaSatisEfatura = infoDto.AS_E_FATURA
        ArsivVarsayilanTipId = infoDto.VARSAYILAN_E_ARSIV_TIPI
        EkNotlarGider = infoDto.E_FATURA_EKNOT
        BakiyeGider = infoDto.E_FATURADA_BAKIYE_GIDER
        IrsaliyedeBakiyeGider = infoDto.E_IRSALIYEDE_BAKIYE_GIDER
        KapatmaGonderilir = infoDto.E_FATURA_KAPATMA
        TabeleAdiGider = infoDto.E_FATURADA_TABELA_ADINI_YOLLA
        ' Takes the DTO column value unchanged, with no inversion.
        IraliyeFiyatliGitmez = infoDto.IRSALIYE_FIYATLI_GONDERILIR
        CepTelefonuGider = infoDto.E_BELGELERDE_CEP_TELEFONU
        PostaElektornikArsivGonderilir = infoDto.POS_ELEKTRONIK_ARSIV_GONDERIR
        Iban = infoDto.E_FATURA_IBAN
        IbanParaBirimi = infoDto.IBAN_PARA_BIRIMI
        IbanAciklama = infoDto.E_FATURA_HESAP_ACIKLAMA
        KacGunlukBelgeAlinacak = infoDto.KAC_GUNLUK_EBELGE_ALINACAK
        FisEntegratorler = Conv.CInt_(infoDto.E_FIS_FIRMA, 0)
        FisAlias = infoDto.E_FIS_ALIAS
        FisAliasG = infoDto.E_FIS_ALIAS_G
        FisFirmaKodu = infoDto.E_FIS_FIRMA_KODU
        FisKullaniciAdi = infoDto.E_FIS_KULLANICI_ADI
        FisSifre = infoDto.E_FIS_SIFRE
        Web = infoDto.WEB
        TicariSicilNo = infoDto.TICARI_SICILNO
        MersisNo = infoDto.MERSIS_NO
        VergiDairesi = infoDto.VERGI_DAIRESI
        VergiNumarasi = infoDto.VERGI_NUMARASI
        Ad = infoDto.AD
        Adres = infoDto.ADRES
        Ilce = infoDto.ILCE
        Il = infoDto.IL
        PostaKodu = infoDto.POSTA_KODU
        Telefon = infoDto.TELEFON
        Fax = infoDto.FAX
        Email = infoDto.EMAIL
        KisiAd = infoDto.KISI_ADI
        KisiSoyad = infoDto.KISI_SOYADI
        Tapdk = infoDto.TAPDK
        DovizTakip = infoDto.DOVIZ_TAKIP
        VadeTarihiGonderilir = infoDto.VADE_TARIHI_GONDERILIR
        Xslt = infoDto.XSLT
        ' Must follow the Lokasyon assignment because every series query filters on it, and
        ' ParaBirimiTLDegil is set in here rather than copied from the DTO.
        SetSeriler()
        Signatures = New SignatureValue(Entegrator)
    End Sub

    ''' <summary>
    ''' Unlike EFatura, requires the firm code as well as user name and password, and does not look
    ''' at the integrator; receipt credentials are not checked.
    ''' </summary>
    Function IsValid() As Boolean
        If (FaturaFirmaKodu.IsEmpty()) Then Return False
        If (FaturaKullaniciAdi.IsEmpty()) Then Return False
        If (FaturaSifre.IsEmpty()) Then Return False
        Return True
    End Function


    ''' <summary>
    ''' Fills five lists, one per FK_EBELGE_TIPI value from 1 to 5, each holding the SERI values for
    ''' this location; for location 12 every query ends with "LOKASYON=12".
    ''' </summary>
    Private Sub SetSeriler()
        If Not _serileriAlir Then
            Exit Sub
        End If

        Try

            FaturaSerileri = DataLayer.GetInstance.GetList(Of String)("SELECT SERI FROM E_FATURA_SERILERI WHERE FK_EBELGE_TIPI = 1 AND LOKASYON=" + CStr(Lokasyon))
            ArsivSerileri = DataLayer.GetInstance.GetList(Of String)("SELECT SERI FROM E_FATURA_SERILERI WHERE FK_EBELGE_TIPI = 2 AND LOKASYON=" + CStr(Lokasyon))
            IrsaliyeSerileri = DataLayer.GetInstance.GetList(Of String)("SELECT SERI FROM E_FATURA_SERILERI WHERE FK_EBELGE_TIPI = 3  AND LOKASYON=" + CStr(Lokasyon))
            MustahsilSerileri = DataLayer.GetInstance.GetList(Of String)("SELECT SERI FROM E_FATURA_SERILERI WHERE FK_EBELGE_TIPI = 4  AND LOKASYON=" + CStr(Lokasyon))
            AdisyonSerileri = DataLayer.GetInstance.GetList(Of String)("SELECT SERI FROM E_FATURA_SERILERI WHERE FK_EBELGE_TIPI = 5  AND LOKASYON=" + CStr(Lokasyon))

            ' The joined currency name is trimmed before the comparison, so padding around "TRY"
            ' still counts as TRY. Any other name sets the flag to True, and nothing here ever
            ' sets it back to False. Any exception in this block is caught and ignored: lists not
            ' yet assigned stay Nothing and the flag keeps its previous value.
            Dim paraBirimi As String = DataLayer.GetInstance.GetValue(Of String)("SELECT D.AD FROM FIRMASABITLERI AS F INNER JOIN DOVIZ_AD AS D ON F.DOVIZ_AD=D.ID").Trim()
            If paraBirimi <> "TRY" Then ParaBirimiTLDegil = True

        Catch ex As Exception

        End Try
    End Sub

End Class
