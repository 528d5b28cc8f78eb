''' <summary>
''' Container for the enums. Refer to them as Enumlar.EnumName.
''' </summary>
Public Class Enumlar

    Public Enum EbelgeTuru
        ''' <summary>
        ''' Enum Değeri -> 0
        ''' </summary>
        FATURA = 0
        ''' <summary>
        ''' Enum Değeri -> 1
        ''' </summary>
        ARSIV = 1
        ''' <summary>
        ''' Enum Değeri -> 2
        ''' </summary>
        IRSALIYE = 2
        ''' <summary>
        ''' Enum Değeri -> 3
        ''' </summary>
        MUSTAHSIL = 3
        ''' <summary>
        ''' Enum Değeri -> 4
        ''' </summary>
        ADISYON = 4

        ''' <summary>
        ''' GetBelgeTuru: orders and unplanned print types are taken for invoices.
        ''' </summary>
        faturam = FATURA
        ''' <summary>
        ''' Return invoices (print types 10, 11).
        ''' </summary>
        iade = 5

    End Enum
    ''' <summary>
    ''' These numbers differ from EbelgeTuru for the same names: IRSALIYE is 1 here and 2 there.
    ''' Convert between the two by name, never by casting the number.
    ''' </summary>
    Public Enum BelgeOlusturmaTipi
        ''' <summary>
        ''' Enum Değeri -> 0
        ''' </summary>
        FATURA = 0
        ''' <summary>
        ''' Enum Değeri -> 1
        ''' </summary>
        IRSALIYE = 1
        ''' <summary>
        ''' Enum Değeri -> 2
        ''' </summary>
        MUSTAHSIL = 2
        ADISYON = 3

    End Enum
    ''' <summary>
    ''' Values 0 to 5 match BelgeTipi by name, but 6 is E_ARSIV_ELEKTRONIK here and ADISYON in
    ''' BelgeTipi.
    ''' </summary>
    Public Enum BelgeBasımTipi
        ''' <summary>
        ''' Enum Değeri -> 0
        ''' </summary>
        E_FATURA = 0
        ''' <summary>
        ''' Enum Değeri -> 1
        ''' </summary>
        E_ARSIV = 1
        ''' <summary>
        ''' Enum Değeri -> 2
        ''' </summary>
        E_IHRACAT = 2
        ''' <summary>
        ''' Enum Değeri -> 3
        ''' </summary>
        E_YOLCU_BERABERINDE = 3
        ''' <summary>
        ''' Enum Değeri -> 4
        ''' </summary>
        E_IRSALIYE = 4
        ''' <summary>
        ''' Enum Değeri -> 5
        ''' </summary>
        E_MUSTAHSIL = 5
        ''' <summary>
        ''' Enum Değeri -> 6
        ''' </summary>
        E_ARSIV_ELEKTRONIK = 6
        ''' <summary>
        ''' Enum Değeri -> 7
        ''' </summary>
        E_INTERNET = 7

        E_ARSIV_IRSALIYE = 8

        ''' <summary>
        ''' Enum Değeri -> 9
        ''' </summary>
        HATA = 9

        ''' <summary>
        ''' Belge.FisBasimTipi: the stored FIS_BASIM_TIPI codes 3, 4, 5, 6, 8, 10, 11, 13 in rising
        ''' order take the members above in their order; any other code is Yok.
        ''' </summary>
        Normal = E_FATURA
        YazarkasaBon = E_ARSIV
        DeftediptenIade = E_IHRACAT
        YazarkasaFatura = E_YOLCU_BERABERINDE
        DeftardaII = E_IRSALIYE
        SerbestMeslekMakbuzu = E_MUSTAHSIL
        ZiraatOdasıKapama = E_ARSIV_ELEKTRONIK
        DeftardaI = E_INTERNET
        Yok = HATA

        ''' <summary>
        ''' The print types the XML writers ask for. XmlInternet is the paper e-archive (KAGIT).
        ''' </summary>
        XmlTaxFree = E_YOLCU_BERABERINDE
        XmlInternet = E_ARSIV
        XmlArsiv = E_ARSIV_ELEKTRONIK
        XmlArsivInternetSatisi = E_INTERNET
        EarsivIstisna = E_YOLCU_BERABERINDE
    End Enum
    ''' <summary>
    ''' Casting a BelgeTipi of 6 to BelgeBasımTipi yields E_ARSIV_ELEKTRONIK, not an ADISYON member.
    ''' </summary>
    Public Enum BelgeTipi
        E_FATURA = 0
        E_ARSIV = 1
        E_IHRACAT = 2
        E_YOLCU_BERABERINDE = 3
        E_IRSALIYE = 4
        E_MUSTAHSIL = 5
        ADISYON = 6

        ''' <summary>
        ''' XmlDonus: the folder of each kind. Export and tax-free invoices go to the invoice folder.
        ''' </summary>
        FATURA = E_FATURA
        IADE_FATURA = E_IHRACAT
        TEVKIFAT = E_YOLCU_BERABERINDE
        E_ARSIV_FATURA = E_ARSIV
        E_ADISYON = ADISYON

        ''' <summary>
        ''' The kinds the XML writers set.
        ''' </summary>
        InvoiceFatura = E_FATURA
        Efatura = E_FATURA
        CustomsTaxFree = E_YOLCU_BERABERINDE
        InvoiceArsiv = E_ARSIV
        EARSIVFATURA = E_ARSIV
        Irsaliye = E_IRSALIYE
        MustahsilMakbuzu = E_MUSTAHSIL
        AdisyonTarh = ADISYON
    End Enum
    ''' <summary>
    ''' HATA sits at 5, between the other members, so the members after it continue from 6 upward.
    ''' </summary>
    Public Enum BelgeGonderimSekli
        ''' <summary>
        ''' Enum Değeri -> 0
        ''' </summary>
        TICARIFATURA = 0
        ''' <summary>
        ''' Enum Değeri -> 1
        ''' </summary>
        TEMELFATURA = 1
        ''' <summary>
        ''' Enum Değeri -> 2
        ''' </summary>
        IHRACAT = 2
        ''' <summary>
        ''' Enum Değeri -> 3
        ''' </summary>
        YOLCU_BERABER = 3
        ''' <summary>
        ''' Enum Değeri -> 4
        ''' </summary>
        SGK = 4
        ''' <summary>
        ''' Enum Değeri -> 5
        ''' </summary>
        HATA = 5

        ''' <summary>
        ''' KAMU =6
        ''' </summary>
        KAMU = 6

        ''' <summary>
        ''' TANIMSIZ =7
        ''' </summary>
        TANIMSIZ = 7

        ADISYON = 8
        ILAC_TIBBICIHAZ = 9

        IDIS = 10
        YATIRIMTESVIK = 11

        ''' <summary>
        ''' The buyer types the XML writers ask for. An e-archive buyer has no e-invoice profile.
        ''' </summary>
        EArsivFatura = TANIMSIZ
        Efatura = TICARIFATURA
        KamuFatura = KAMU
        TaxFree = YOLCU_BERABER
        SgkEfaktura = SGK
        SgkKamuEfatura = SGK
        SgkIlac = ILAC_TIBBICIHAZ
        IdisEfatura = IDIS
        ''' <summary>
        ''' Invoice type SGK.
        ''' </summary>
        PasaportEFatura = SGK
        ''' <summary>
        ''' Invoice type ISTISNA whatever the sub-type, as a YOLCUBERABERFATURA needs.
        ''' </summary>
        OzelMatrah = YOLCU_BERABER
        ''' <summary>
        ''' Sub-types 18, 21 recompute the waived VAT: Xml's invoice lines test the same with type 11.
        ''' </summary>
        IlacTemin = YATIRIMTESVIK
        ''' <summary>
        ''' SEVKIYATNO of the buyer, beside the lines' ETIKETNO.
        ''' </summary>
        Tedarikci = IDIS
        MustahsilMakbuzu = 12

        ''' <summary>
        ''' AliciBilgileri.EFaturaTipId: the stored E_FATURA_TIP codes 0-3, 5-10 and the rest take
        ''' the buyer types in the order GetXmlFatura tests them.
        ''' </summary>
        Posta = EArsivFatura
        EPosta = Efatura
        Elden = TEMELFATURA
        Web = KamuFatura
        Yurtici = IHRACAT
        Diger = TaxFree
        EMM = SgkEfaktura
        Yok = SgkKamuEfatura
        Kagit = SgkIlac
        YurtDisi = IdisEfatura
        Belirsiz = YATIRIMTESVIK

    End Enum


    ''' <summary>
    ''' Numbering starts at 1, so an unset variable holds 0, which is not a defined member.
    ''' </summary>
    Public Enum Entegratorler
        ''' <summary>
        ''' Enum Değeri -> 1
        ''' </summary>
        UYUMSOFT = 1

        ''' <summary>
        ''' Enum Değeri -> 2
        ''' </summary>
        DIGITAL_PLANET = 2

        ''' <summary>
        ''' Enum Değeri -> 3
        ''' </summary>
        EDM = 3

        ''' <summary>
        ''' Enum Değeri -> 4
        ''' </summary>
        TURKKEP = 4
        ''' <summary>
        ''' Enum Değeri -> 5
        ''' </summary>
        KOLAYSOFT = 5
        ''' <summary>
        ''' Enum Değeri -> 6
        ''' </summary>
        BIEN = 6

        ''' <summary>
        ''' Enum Değeri -> 7
        ''' </summary>
        SUPER = 7

        ''' <summary>
        ''' Enum Değeri -> 8
        ''' </summary>
        MYSOFT = 8

        ''' <summary>
        ''' Enum Değeri -> 9
        ''' </summary>
        GAI = 9

        Gib = 10
        Logo = 11
        LogoV3 = 12
        Paraggrafix = 13
        Nilvera = 14
        Veriban = 15
        Eloar = 16
        QnbFinansBank = 17
        Invoiceport = 18
        Argela = 19
        Camlica = 20
    End Enum

    ''' <summary>
    ''' FIS_ALT_TIPI of SGK invoices, 6 to 12: the same groups as Xml's SGK labels.
    ''' </summary>
    Public Enum BelgeAltTipi
        Kira = 6
        SgkAlacak = 7
        SgkKamuGider = 8
        SgkTed610 = 9
        SgkTed791 = 10
        SgkTed793 = 11
        SgkDiger = 12
    End Enum

    ''' <summary>
    ''' ISLEMSIZ is 0, so it is what an unset variable holds.
    ''' </summary>
    Public Enum PosYazdiktanSonra
        ''' <summary>
        ''' Enum Değeri -> 0
        ''' </summary>
        ISLEMSIZ = 0

        ''' <summary>
        ''' Enum Değeri -> 1
        ''' </summary>
        PARKET = 1

        ''' <summary>
        ''' Enum Değeri -> 2
        ''' </summary>
        SATIS_EKRANINDAN_CIK = 2

    End Enum
    Public Enum ZamanAd
        ''' <summary>
        ''' Enum Değeri -> 0
        ''' </summary>
        TICK = 0


        ''' <summary>
        ''' Enum Değeri -> 1
        ''' </summary>
        MILISANIYE = 1

        ''' <summary>
        ''' Enum Değeri -> 2
        ''' </summary>
        SANIYE = 2

        ''' <summary>
        ''' Enum Değeri -> 3
        ''' </summary>
        DAKIKA = 3

        ''' <summary>
        ''' Enum Değeri -> 4
        ''' </summary>
        SAAT = 4
        ''' <summary>
        ''' Enum Değeri -> 5
        ''' </summary>
        GUN = 5
    End Enum

    ''' <summary>
    ''' Numbering starts at 2, so the default 0 and the value 1 are not defined members.
    ''' </summary>
    Public Enum BrimezoStatus
        ''' <summary>
        ''' Enum Değeri -> 2
        ''' </summary>
        ONAYLANDI = 2

        ''' <summary>
        ''' Enum Değeri -> 3
        ''' </summary>
        HAZIRLANIYOR = 3

        ''' <summary>
        ''' Enum Değeri -> 4
        ''' </summary>
        YOLDA = 4

        ''' <summary>
        ''' Enum Değeri -> 5
        ''' </summary>
        TESLIM_EDILDI = 5
        ''' <summary>
        ''' Enum Değeri -> 6
        ''' </summary>
        REDDEDILDI = 6

        ''' <summary>
        ''' Enum Değeri -> 7
        ''' </summary>
        IPTAL_ISTEGI_GONDERILDI = 7

        ''' <summary>
        ''' Enum Değeri -> 8
        ''' </summary>
        IPTAL_EDILDI = 8

        ''' <summary>
        ''' Enum Değeri -> 9
        ''' </summary>
        VAZGECILDI = 9

    End Enum

End Class
