Imports System.IO
Imports System.Xml
Imports EFaturaUtil
Imports Utility

''' <summary>
''' The e-document jobs from their start, on receipts put into the database stand-in: the sender's
''' profile, each document's XML in its folder, the reply to a despatch and the lookups.
''' </summary>
<Collection("Database")>
Public Class EBelgeTests
    Inherits TestBase

    ''' <summary>
    ''' The sender profile that GondericiKur rebuilds for each test; every Xml and Belge builder
    ''' receives it, and one test changes its name.
    ''' </summary>
    Private ReadOnly _gonderici As GondericiInfo

    Public Sub New()
        ' Connect must come first, because GondericiKur clears and refills the sender tables
        ' through that connection, leaving a single profile at location 0.
        TestDatabase.Connect()
        _gonderici = EBelgeVerisi.GondericiKur()
    End Sub

    ''' <summary>
    ''' Checks that the returned XML equals the file written to the given folder under the receipt
    ''' id, then parses it for the XPath checks.
    ''' </summary>
    Private Shared Function Oku(donus As XmlDonus, klasor As String) As XmlDocument
        Assert.Equal(File.ReadAllText(Path.Combine(klasor, donus.FisId & ".xml")), donus.Xml)
        Dim doc As New XmlDocument
        doc.LoadXml(donus.Xml)
        Return doc
    End Function

    ''' <summary>
    ''' Binds the UBL cbc and cac prefixes and joins the inner text of every match with "|"; no
    ''' match gives an empty string, which some tests assert.
    ''' </summary>
    Private Shared Function Deger(doc As XmlDocument, yol As String) As String
        Dim ns As New XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        ns.AddNamespace("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
        Return String.Join("|", doc.SelectNodes(yol, ns).Cast(Of XmlNode).Select(Function(n) n.InnerText))
    End Function

    ''' <summary>Profile, seller, buyer, line count, tax and payable totals of an invoice-like document.</summary>
    Private Shared Sub Fatura(doc As XmlDocument, profil As String, satir As String, vergi As String, odenecek As String, Optional alici As String = EBelgeVerisi.AliciVkn)
        Assert.Equal(profil, Deger(doc, "/*/cbc:ProfileID"))
        Assert.Equal(EBelgeVerisi.Vkn, Deger(doc, "//cac:AccountingSupplierParty//cbc:ID[@schemeID='VKN']"))
        ' Contains rather than Equal, because the party's joined text holds the number among its
        ' other fields; the union accepts either party element.
        Assert.Contains(alici, Deger(doc, "//cac:AccountingCustomerParty|//cac:BuyerCustomerParty"))
        ' Every receipt from FisEkle has two lines; satir names the line element, counted as
        ' direct children of the root by local name so that no prefix is needed.
        Assert.Equal("2", Deger(doc, "/*/cbc:LineCountNumeric"))
        Assert.Equal(2, doc.DocumentElement.SelectNodes("*[local-name()='" & satir & "']").Count)
        ' Default figures from FisEkle: KDV 50 is 20 % of 2 x 100 + 5 x 10 = 250, and the payable
        ' amount is 250 + 50 = 300.
        Assert.Equal(vergi, Deger(doc, "/*/cac:TaxTotal/cbc:TaxAmount"))
        Assert.Equal(odenecek, Deger(doc, "//cac:LegalMonetaryTotal/cbc:PayableAmount"))
    End Sub

    <Fact>
    Public Sub GondericiKonumaTakmaAdaVeFiseGoreBulunur()
        ' A second profile at location 30 with its own alias and name.
        Execute("INSERT INTO EBELGE (ID, LOKASYON, E_FATURA_FIRMA, ALIAS, AD, VERGI_NUMARASI) VALUES (2, 30, 7, @p0, @p1, @p2)", "urn:mail:subegb@ornekgida.test", "Örnek Gıda Şube", EBelgeVerisi.Vkn)
        Execute("DELETE FROM LOKASYON")
        ' Location tree: 32 sits under 31, which sits under 30; 40 is a separate root with no
        ' profile.
        Execute("INSERT INTO LOKASYON (ID, USTID) VALUES (30, 0), (31, 30), (32, 31), (40, 0)")
        Dim fis = EBelgeVerisi.FisEkle(1)
        Execute("UPDATE FIS SET LOKASYON = 32 WHERE ID = @p0", fis)
        ' SetNull drops what GondericiManege has already read, so the rows just inserted are seen.
        GondericiManege.SetNull()

        ' 32 resolves through 31 to 30, the nearest location that has a profile; 40 has no such
        ' ancestor and falls back to the default profile at 0.
        Assert.Equal(30L, GondericiManege.WithLokasyon(32).Gonderici.Lokasyon)
        Assert.Equal(0L, GondericiManege.WithLokasyon(40).Gonderici.Lokasyon)
        ' By receipt, the receipt's location 32 gives the same 30.
        Assert.Equal(30L, GondericiManege.WithFisId(fis).Gonderici.Lokasyon)
        Assert.Equal("Örnek Gıda Şube", GondericiManege.WithAlians("urn:mail:subegb@ornekgida.test").Gonderici.Ad)
        ' An unknown alias falls back to the default profile.
        Assert.Equal(0L, GondericiManege.WithAlians("urn:mail:yok@ornekgida.test").Gonderici.Lokasyon)
        Dim ilk = GondericiManege.WithCustomer().Gonderici
        ' GondericiKur inserted "ABC" once for each of five types, but the series list holds it
        ' once; integrator code 7 reads back as SUPER.
        Assert.Equal({"ABC"}, ilk.FaturaSerileri.ToArray())
        Assert.Equal({"Bağdat Cad. No:10", "İstanbul", "SUPER"}, {ilk.Adres, ilk.Il, ilk.Entegrator.ToString()})

        Execute("DELETE FROM EBELGE WHERE ID = 2")
        ' The deleted row still answers 30, because nothing is read again until SetNull clears the
        ' held profiles.
        Assert.Equal(30L, GondericiManege.WithLokasyon(32).Gonderici.Lokasyon)
        GondericiManege.SetNull()
        Assert.Equal(0L, GondericiManege.WithLokasyon(32).Gonderici.Lokasyon)
    End Sub

    ''' <summary>
    ''' Each row gives the buyer's E_FATURA_TIP, the print type, the expected profile and a text the
    ''' XML must contain (an empty text always matches); print type 6 gives a tax-free invoice even
    ''' for type 0.
    ''' </summary>
    <Theory>
    <InlineData(0, 3, "TICARIFATURA", "")>
    <InlineData(0, 6, "YOLCUBERABERFATURA", "TAXFREE")>
    <InlineData(1, 3, "TICARIFATURA", "")>
    <InlineData(2, 3, "TEMELFATURA", "")>
    <InlineData(3, 3, "KAMU", "")>
    <InlineData(5, 3, "IHRACAT", "EXPORT")>
    <InlineData(6, 3, "YOLCUBERABERFATURA", "TAXFREE")>
    <InlineData(7, 3, "TEMELFATURA", "MAL_HIZMET")>
    <InlineData(9, 3, "ILAC_TIBBICIHAZ", "")>
    <InlineData(10, 3, "IDIS", "ETIKETNO")>
    <InlineData(11, 3, "YATIRIMTESVIK", "YTBNO")>
    Public Sub EFaturaAlicininTipineGoreProfilAlir(eFaturaTip As Integer, fisBasimTipi As Integer, profil As String, icerik As String)
        Dim fis = EBelgeVerisi.FisEkle(eFaturaTip, fisBasimTipi)
        Dim doc = Oku(New Xml(fis, "ABC", Enumlar.BelgeOlusturmaTipi.FATURA, _gonderici).GetXmlFatura(), EBelgeConsts.GetInstance.KlasorFatura)
        ' Tax-free invoices identify the buyer by the passport number set in FisEkle instead of
        ' the buyer's VKN.
        Fatura(doc, profil, "InvoiceLine", "50.00", "300.00", If(profil = "YOLCUBERABERFATURA", "U12345678", EBelgeVerisi.AliciVkn))
        Assert.Contains(icerik, doc.InnerXml)
        ' The payable 300 TRY written out in words, between # marks.
        Assert.Contains("#Yalnız:üç yüz TRY#", doc.InnerXml)
    End Sub

    ''' <summary>Names and addresses holding XML's own characters come back as they were given.</summary>
    <Fact>
    Public Sub AdVeAdresXmlIsaretleriyleOlduguGibiYazilir()
        ' The values carry &, <, > and an apostrophe; Deger reads InnerText, so equality shows
        ' they were escaped once and come back unchanged.
        Const ad = "Deniz & Kırtasiye <Ltd> O'Brien", adres = "Atatürk Cad. No:5 & 7"
        _gonderici.Ad = "Örnek & Gıda"
        ' Each call adds a receipt for the given buyer type, sets that buyer's name and address,
        ' and makes the buyer the receipt's ASIL_SATICI_CARISI, which the despatch shows as
        ' seller.
        Dim belge = Function(tip As Integer)
                        Dim fis = EBelgeVerisi.FisEkle(tip)
                        Execute("UPDATE CARI SET AD = @p1, ADRES = @p2 WHERE ID = 700000 + @p0", fis, ad, adres)
                        Execute("UPDATE FIS SET ASIL_SATICI_CARISI = 700000 + ID WHERE ID = @p0", fis)
                        Return fis
                    End Function
        Dim doc = Oku(New Xml(belge(5), "ABC", Enumlar.BelgeOlusturmaTipi.FATURA, _gonderici).GetXmlFatura(), EBelgeConsts.GetInstance.KlasorFatura)
        ' Export (type 5): the BuyerCustomerParty's name, street and registration name, in
        ' document order.
        Assert.Equal(ad & "|" & adres & "|" & ad, Deger(doc, "//cac:BuyerCustomerParty//cac:PartyName/cbc:Name|//cac:BuyerCustomerParty//cbc:StreetName|//cac:BuyerCustomerParty//cbc:RegistrationName"))
        doc = Oku(New Xml(belge(6), "ABC", Enumlar.BelgeOlusturmaTipi.FATURA, _gonderici).GetXmlFatura(), EBelgeConsts.GetInstance.KlasorFatura)
        ' Tax-free (type 6): the name is split so that its last word becomes the family name and
        ' the rest the first name.
        Assert.Equal("Deniz & Kırtasiye <Ltd>|O'Brien", Deger(doc, "//cac:BuyerCustomerParty//cac:Person/cbc:FirstName|//cac:BuyerCustomerParty//cac:Person/cbc:FamilyName"))
        doc = Oku(New Xml(belge(0), "ABC", Enumlar.BelgeOlusturmaTipi.ADISYON, _gonderici).GetXmlAdisyon(), EBelgeConsts.GetInstance.KlasorAdisyon)
        ' The receipt bill carries the sender's changed name as seller.
        Assert.Equal(_gonderici.Ad, Deger(doc, "//cac:SellerSupplierParty//cac:PartyName/cbc:Name"))
        doc = Oku(New Xml(belge(1), "ABC", Enumlar.BelgeOlusturmaTipi.IRSALIYE, _gonderici).IrsaliyeGetXml(), EBelgeConsts.GetInstance.KlasorIrsaliye)
        ' In the despatch, the sender is the supplier and the buyer, as ASIL_SATICI_CARISI, is the
        ' seller.
        Assert.Equal(_gonderici.Ad & "|" & ad & "|" & adres, Deger(doc, "//cac:DespatchSupplierParty//cac:PartyName/cbc:Name|//cac:SellerSupplierParty//cac:PartyName/cbc:Name|//cac:SellerSupplierParty//cbc:StreetName"))
    End Sub

    ''' <summary>Header amounts, types and parties that follow from the receipt's totals, sub-type and buyer.</summary>
    <Fact>
    Public Sub FaturaTutarTurVeTaraflariFiseUyar()
        ' Builds the invoice for a receipt id and reads it back through Oku.
        Dim fatura = Function(id As Long) Oku(New Xml(id, "ABC", Enumlar.BelgeOlusturmaTipi.FATURA, _gonderici).GetXmlFatura(), EBelgeConsts.GetInstance.KlasorFatura)

        ' The export's charge reason is a cbc element.
        Dim fis = EBelgeVerisi.FisEkle(5)
        ' An increase of 20 raises the total from 300 to 320.
        Execute("UPDATE FIS SET ARTTIRIM = 20, GENELTOPLAM = 320 WHERE ID = @p0", fis)
        Assert.Equal("arttırım", Deger(fatura(fis), "/*/cac:AllowanceCharge/cbc:AllowanceChargeReason"))

        ' A negative rounding is written.
        fis = EBelgeVerisi.FisEkle(1)
        ' Rounding -0.3 takes 300 to 299.7; both amounts are written with two decimals.
        Execute("UPDATE FIS SET YUVARLAMA = -0.3, GENELTOPLAM = 299.7 WHERE ID = @p0", fis)
        Assert.Equal("-0.30|299.70", Deger(fatura(fis), "//cac:LegalMonetaryTotal/cbc:ChargeTotalAmount|//cac:LegalMonetaryTotal/cbc:PayableAmount"))

        ' Sub-type 17 with withholding is a TEVKIFAT invoice.
        fis = EBelgeVerisi.FisEkle(1)
        Execute("UPDATE FIS SET FIS_ALT_TIPI = 17, TEFKIFAT_TOPLAM = 25 WHERE ID = @p0", fis)
        ' Each line withholds half its KDV, which adds up to 25 of the 50, at rate 50 with code
        ' 602.
        Execute("UPDATE FIS_DETAY SET TOPLAM_TEVKIF = TOPLAM_KDV / 2, TEVKIF = 50, TEVKIFAT_KODU = '602', TEVKIFAT_LISTE_ADI = 'Etüt' WHERE FIS = @p0", fis)
        Assert.Equal("TEVKIFAT|25.00", Deger(fatura(fis), "/*/cbc:InvoiceTypeCode|/*/cac:WithholdingTaxTotal/cbc:TaxAmount"))

        ' A public payer's 10-digit number is a VKN, though the buyer's is a TCKN.
        fis = EBelgeVerisi.FisEkle(3)
        ' The buyer's number has 11 digits, which gives TCKN; the payer's number is the 10-digit
        ' sender Vkn, which gives VKN.
        Execute("UPDATE CARI SET VERGI_NUMARASI = '10000000146', ODEMEYI_YAPACAK_VKN = @p1, ODEMEYI_YAPACAK_KURUM = 'Ankara Valiliği' WHERE ID = 700000 + @p0", fis, EBelgeVerisi.Vkn)
        Assert.Equal("TCKN|VKN", Deger(fatura(fis), "//cac:AccountingCustomerParty//cac:PartyIdentification/cbc:ID/@schemeID|//cac:BuyerCustomerParty//cac:PartyIdentification/cbc:ID/@schemeID"))

        ' Medicine supply at sub-type 18: one subtotal for each waived rate, none when nothing is waived.
        fis = EBelgeVerisi.FisEkle(11)
        Execute("UPDATE FIS SET FIS_ALT_TIPI = 18, KDV_TOPLAM = 0, GENELTOPLAM = 250 WHERE ID = @p0", fis)
        ' 40 / MIKTAR_FIS gives rate 20 on the line of 2 and rate 8 on the line of 5; on line
        ' amounts 200 and 50 this makes 40.00 and 4.00.
        Execute("UPDATE FIS_DETAY SET TOPLAM_KDV = 0, KDV_TOPTAN = 0, MUHAFIYET_KODU = '339', STOK_VERGI = 40 / MIKTAR_FIS WHERE FIS = @p0", fis)
        Assert.Equal("40.00|20|4.00|8", Deger(fatura(fis), "/*/cac:TaxTotal/cac:TaxSubtotal/cbc:TaxAmount|/*/cac:TaxTotal/cac:TaxSubtotal/cbc:Percent"))
        ' With STOK_VERGI at zero no TaxSubtotal is written, so Deger returns an empty string.
        Execute("UPDATE FIS_DETAY SET STOK_VERGI = 0 WHERE FIS = @p0", fis)
        Assert.Equal("", Deger(fatura(fis), "/*/cac:TaxTotal/cac:TaxSubtotal"))
    End Sub

    ''' <summary>A medical device's serials come last in its item, after its identifications.</summary>
    <Fact>
    Public Sub TibbiCihazSeriNolariKalemSonundaYazilir()
        Dim fis = EBelgeVerisi.FisEkle(9)
        Execute("UPDATE FIS_DETAY SET EST = 'TIBBICIHAZ', UTS = 'U1' WHERE FIS = @p0", fis)
        ' Each detail line gets the serial 'S' followed by its own id; the quoted column names
        ' begin with @.
        Execute("INSERT INTO E_FATURA_SERI_NOLAR (""@FIS"", ""@FIS_DETAY"", SERI_NO) SELECT FIS, ID, 'S' || ID FROM FIS_DETAY WHERE FIS = @p0", fis)
        Dim doc = Oku(New Xml(fis, "ABC", Enumlar.BelgeOlusturmaTipi.FATURA, _gonderici).GetXmlFatura(), EBelgeConsts.GetInstance.KlasorFatura)
        ' Local names of the first Item's children, in document order.
        Dim adlar = doc.GetElementsByTagName("cac:Item")(0).ChildNodes.Cast(Of XmlNode).Select(Function(n) n.LocalName).ToList()
        ' Skip drops everything before AdditionalItemIdentification and Distinct collapses
        ' repeated siblings, so only the order of the three kinds is checked.
        Assert.Equal({"AdditionalItemIdentification", "CommodityClassification", "ItemInstance"}, adlar.Skip(adlar.IndexOf("AdditionalItemIdentification")).Distinct())
    End Sub

    ''' <summary>
    ''' Print type 4 gives a paper e-archive and 11 and 13 an electronic one; only 13 writes a
    ''' payment means code, the receipt's INTERNET_ODEME_SEKLI value "3".
    ''' </summary>
    <Theory>
    <InlineData(11, "ELEKTRONIK", "")>
    <InlineData(4, "KAGIT", "")>
    <InlineData(13, "ELEKTRONIK", "3")>
    Public Sub EArsivBasimTipineGoreYazilir(fisBasimTipi As Integer, tur As String, odemeSekli As String)
        Dim fis = EBelgeVerisi.FisEkle(0, fisBasimTipi)
        Dim donus = New Xml(fis, "ABC", Enumlar.BelgeOlusturmaTipi.FATURA, _gonderici).GetXmlArsiv()
        Dim doc = Oku(donus, EBelgeConsts.GetInstance.KlasorArsiv)
        Fatura(doc, "EARSIVFATURA", "InvoiceLine", "50.00", "300.00")
        Assert.Equal(tur, donus.DocumentType)
        Assert.Equal(odemeSekli, Deger(doc, "//cac:PaymentMeans/cbc:PaymentMeansCode"))
    End Sub

    <Fact>
    Public Sub EAdisyonYazilir()
        Dim fis = EBelgeVerisi.FisEkle(0)
        Dim doc = Oku(New Xml(fis, "ABC", Enumlar.BelgeOlusturmaTipi.ADISYON, _gonderici).GetXmlAdisyon(), EBelgeConsts.GetInstance.KlasorAdisyon)
        ' The receipt bill uses CreditNoteLine and names the buyer as 11111111111 instead of the
        ' buyer's VKN.
        Fatura(doc, "EARSIVBELGE", "CreditNoteLine", "50.00", "300.00", "11111111111")
        Assert.Equal("ADISYON", Deger(doc, "/*/cbc:CreditNoteTypeCode"))
    End Sub

    <Fact>
    Public Sub MustahsilMakbuzuKesintileriyleYazilir()
        Dim fis = EBelgeVerisi.FisEkle(1)
        ' KDV is set to 0 and a 2 % deduction of 250 is 5, which leaves 245; the tax total checked
        ' is that 5.00.
        Execute("UPDATE FIS SET KDV_TOPLAM = 0, STOPAJ_ORAN = 2, STOPAJ_TUTAR = 5, GENELTOPLAM = 245 WHERE ID = @p0", fis)
        Dim doc = Oku(New Xml(fis, "ABC", Enumlar.BelgeOlusturmaTipi.MUSTAHSIL, _gonderici).MustahsilGetXml(), EBelgeConsts.GetInstance.KlasorMustahsil)
        Fatura(doc, "EARSIVBELGE", "CreditNoteLine", "5.00", "245.00")
        Assert.Contains("#Yalnız:iki yüz kırk beş TRY#", doc.InnerXml)
    End Sub

    ''' <summary>A despatch, then both replies of its receiver to that file.</summary>
    <Fact>
    Public Sub IrsaliyeVeAlicininCevabiYazilir()
        Dim fis = EBelgeVerisi.FisEkle(1)
        ' The buyer also becomes ASIL_SATICI_CARISI, so the SellerSupplierParty carries the
        ' buyer's VKN.
        Execute("UPDATE FIS SET ASIL_SATICI_CARISI = 700000 + ID WHERE ID = @p0", fis)
        Dim donus = New Xml(fis, "ABC", Enumlar.BelgeOlusturmaTipi.IRSALIYE, _gonderici).IrsaliyeGetXml()
        Dim doc = Oku(donus, EBelgeConsts.GetInstance.KlasorIrsaliye)
        Assert.Equal("TEMELIRSALIYE", Deger(doc, "/*/cbc:ProfileID"))
        Assert.Equal(EBelgeVerisi.Vkn, Deger(doc, "//cac:DespatchSupplierParty//cac:PartyIdentification/cbc:ID"))
        Assert.Equal(EBelgeVerisi.AliciVkn, Deger(doc, "//cac:DeliveryCustomerParty//cac:PartyIdentification/cbc:ID"))
        Assert.Equal(EBelgeVerisi.AliciVkn, Deger(doc, "//cac:SellerSupplierParty//cac:PartyIdentification/cbc:ID"))
        ' Quantities keep three decimals.
        Assert.Equal("2.000|5.000", Deger(doc, "//cbc:DeliveredQuantity"))
        ' A union returns nodes in document order, so the plate is listed before the driver's
        ' first and family names.
        Assert.Equal("34ABC123|Ali Veli|Kaya", Deger(doc, "//cac:DriverPerson/cbc:FirstName|//cac:DriverPerson/cbc:FamilyName|//cbc:LicensePlateID"))

        Dim dosya = Path.Combine(EBelgeConsts.GetInstance.KlasorIrsaliye, fis & ".xml")
        ' The reply points to the despatch through its Uid.
        Dim cevap As New IrsaliyeInfo With {.InboxDespatchId = donus.Uid, .DespatchContactName = "Örnek Gıda", .ActualDeliveryDate = Date.Today}
        cevap.Lines.Add(New IrsaliyeSatir With {.LineId = "1", .KabulEdilen = 2})
        ' With one reply line against a despatch of two lines, the text returned contains the
        ' line-count message instead of the reply.
        Assert.Contains("Satır Sayısı Aynı Değil", New IrsaliyeCevap(dosya).GetXml(cevap))
        ' Second line: 4 of 5 accepted and 1 rejected, with a reason.
        cevap.Lines.Add(New IrsaliyeSatir With {.LineId = "2", .KabulEdilen = 4, .Rededilen = 1, .RedSebebi = "Kırık"})

        Dim makbuz As New XmlDocument
        makbuz.LoadXml(New IrsaliyeCevap(dosya).GetXml(cevap))
        ' Sender is the sender's VKN and receiver the buyer's; their street names come from
        ' EBELGE_FIRMA_ADRES and the buyer's CARI row.
        Assert.Equal(EBelgeVerisi.Vkn & "|" & EBelgeVerisi.AliciVkn, String.Join("|", {"SenderInfo", "ReceipentInfo"}.Select(Function(p) makbuz.SelectSingleNode("//" & p & "//Value").InnerText)))
        Assert.Equal("2|4", String.Join("|", makbuz.SelectNodes("//ReceivedQuantity/Quantity").Cast(Of XmlNode).Select(Function(n) n.InnerText)))
        Assert.Equal("Bağdat Cad. No:10|Atatürk Cad. No:5", String.Join("|", {"SenderInfo", "ReceipentInfo"}.Select(Function(p) makbuz.SelectSingleNode("//" & p & "//StreetName").InnerText)))

        ' DespacthCevap builds the UBL reply from the same file and answer, with rejected
        ' quantities 0 and 1 per line.
        makbuz.LoadXml(New DespacthCevap(dosya, cevap).GetXml())
        Assert.Equal(donus.Uid, Deger(makbuz, "//cac:DespatchDocumentReference/cbc:ID"))
        Assert.Equal(EBelgeVerisi.AliciVkn, Deger(makbuz, "//cac:DeliveryCustomerParty//cac:PartyIdentification/cbc:ID"))
        ' The supplier's name is DespatchContactName, not the profile's full trade name.
        Assert.Equal(EBelgeVerisi.Vkn & "|Örnek Gıda", Deger(makbuz, "//cac:DespatchSupplierParty//cac:PartyIdentification/cbc:ID|//cac:DespatchSupplierParty//cac:PartyName/cbc:Name"))
        Assert.Equal("0|1", Deger(makbuz, "//cbc:RejectedQuantity"))
    End Sub

    ''' <summary>Both replies read and write quantities and times in XML form under any culture of the thread.</summary>
    <Theory>
    <InlineData("tr-TR")>
    <InlineData("fi-FI")>
    Public Sub IrsaliyeCevabiKulturdenBagimsizYazilir(kultur As String)
        Dim fis = EBelgeVerisi.FisEkle(1)
        Dim donus = New Xml(fis, "ABC", Enumlar.BelgeOlusturmaTipi.IRSALIYE, _gonderici).IrsaliyeGetXml()
        Dim dosya = Path.Combine(EBelgeConsts.GetInstance.KlasorIrsaliye, fis & ".xml")
        Dim cevap As New IrsaliyeInfo With {.InboxDespatchId = donus.Uid, .ActualDeliveryDate = Date.Today}
        ' Fractional quantities show whether the decimal separator follows the thread's culture.
        cevap.Lines.Add(New IrsaliyeSatir With {.LineId = "1", .KabulEdilen = 1.5D, .Rededilen = 0.5D})
        cevap.Lines.Add(New IrsaliyeSatir With {.LineId = "2", .KabulEdilen = 5})
        Dim onceki = Globalization.CultureInfo.CurrentCulture
        ' CurrentCulture belongs to the thread; the Finally block restores it so that later tests
        ' on this thread are unaffected.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo(kultur)
        Try
            Dim makbuz As New XmlDocument
            makbuz.LoadXml(New IrsaliyeCevap(dosya).GetXml(cevap))
            ' Delivered quantities 2 and 5 come from the despatch file, with three decimals and a
            ' dot.
            Assert.Equal("2.000|5.000", String.Join("|", makbuz.SelectNodes("//DeliveredQuantity/Quantity").Cast(Of XmlNode).Select(Function(n) n.InnerText)))
            ' Received quantities are written without padding: 1.5 and 5.
            Assert.Equal("1.5|5", String.Join("|", makbuz.SelectNodes("//ReceivedQuantity/Quantity").Cast(Of XmlNode).Select(Function(n) n.InnerText)))
            Assert.Matches("^\d\d:\d\d:\d\d$", makbuz.SelectSingleNode("//IssueTime").InnerText)

            makbuz.LoadXml(New DespacthCevap(dosya, cevap).GetXml())
            ' Received and rejected pairs per line in document order: 1.5, 0.5, then 5 and 0.
            Assert.Equal("1.5|0.5|5|0", Deger(makbuz, "//cbc:ReceivedQuantity|//cbc:RejectedQuantity"))
            Assert.Matches("^\d\d:\d\d:\d\d$", Deger(makbuz, "/*/cbc:IssueTime"))
        Finally
            Globalization.CultureInfo.CurrentCulture = onceki
        End Try
    End Sub

    <Fact>
    Public Sub BelgeTuruVeAdisyonBilgisiBulunur()
        Dim fis = EBelgeVerisi.FisEkle(1, 10)
        ' The Uid comes from building the invoice, which cp then accepts in place of a receipt id.
        Dim uid = New Xml(fis, "ABC", Enumlar.BelgeOlusturmaTipi.FATURA, _gonderici).GetXmlFatura().Uid
        ' With print type 10, the receipt is classed as iade.
        Assert.Equal(Enumlar.EbelgeTuru.iade, GetBelgeTuru.cp(uid))
        ' cp also accepts the receipt id; each call first rewrites the print type, and 5, 13 and 0
        ' give fatura, irsaliye and faturam.
        Dim tur = Function(tip As Integer)
                      Execute("UPDATE FIS SET FIS_BASIM_TIPI = @p0 WHERE ID = @p1", tip, fis)
                      Return GetBelgeTuru.cp(fis)
                  End Function
        Assert.Equal({Enumlar.EbelgeTuru.fatura, Enumlar.EbelgeTuru.irsaliye, Enumlar.EbelgeTuru.faturam}, {tur(5), tur(13), tur(0)})

        ' Deleted first so that GetInfo finds only the row inserted next.
        Execute("DELETE FROM EADISYON_BELGE_BILGI WHERE [@FIS] = @p0", fis)
        Execute("INSERT INTO EADISYON_BELGE_BILGI ([@FIS], BelgeNo, ETTN, BelgeTipi) VALUES (@p0, @p1, @p2, @p3)", fis, "ABC2026000000001", uid, "EADISYON")
        Dim bilgi = EAdisyonBelgeBilgi.GetInfo(fis)
        Assert.Equal({"ABC2026000000001", uid, "EADISYON"}, {bilgi.BelgeNo, bilgi.ETTN, bilgi.BelgeTipi})
    End Sub

    <Fact>
    Public Sub FisteYazilanAliciKayitliCarininSicilBilgileriniAlmaz()
        Dim fis = EBelgeVerisi.FisEkle(1)
        ' The registered buyer's web, trade registry and MERSIS values are filled so that their
        ' absence below means something.
        Execute("UPDATE CARI SET WEB = @p1, TICARI_SICILNO = @p2, MERSIS_NO = @p3 WHERE ID = 700000 + @p0", fis, "www.denizkirtasiye.test", "123456", "0123456789012345")
        Execute("UPDATE FIS SET MUSTERI_AD = @p1 WHERE ID = @p0", fis, "Ayşe Yılmaz")
        Dim alici = New Belge(fis, "ABC", Enumlar.BelgeOlusturmaTipi.FATURA, _gonderici).Alici
        ' Once MUSTERI_AD is set, the name comes from the receipt and none of the CARI row's
        ' registry values are carried over.
        Assert.Equal({"Ayşe Yılmaz", "", "", ""}, {alici.Adi, alici.WebAddress, alici.TicariSicilNo, alici.MersisNo})
    End Sub

    <Fact>
    Public Sub SatirStopajiOtvdenAyriToplanir()
        Dim fis = EBelgeVerisi.FisEkle(1)
        Execute("UPDATE FIS SET OTV_TOPLAM = 10, SATIR_STOPAJ_TOPLAM = 4 WHERE ID = @p0", fis)
        ' Only the line with MIKTAR_FIS = 2, amount 200, gets ÖTV 10 and line withholding 4.
        Execute("UPDATE FIS_DETAY SET TOPLAM_OTV = 10, OTV_ORAN = 5, SATIR_STOPAJ_TUTAR = 4, STOK_OTV_LISTE_AD = @p1, STOK_OTV_LISTE_KOD = @p2 WHERE FIS = @p0 AND MIKTAR_FIS = 2", fis, "ÖTV", "0071")
        Dim belge As New Belge(fis, "ABC", Enumlar.BelgeOlusturmaTipi.FATURA, _gonderici)
        ' Both lists hold that one line with base 200, and the withholding 4 is not added to the
        ' ÖTV 10.
        Assert.Equal({200D, 10D}, belge.Otvler.SelectMany(Function(o) {o.Matrah, o.Tutar}).ToArray())
        Assert.Equal({200D, 4D}, belge.SatirStopajlar.SelectMany(Function(o) {o.Matrah, o.Tutar}).ToArray())
    End Sub

    ''' <summary>
    ''' Each row breaks the receipt one way; tur "I" runs the despatch builder and any other value
    ''' the e-archive builder, and hata is part of the expected message.
    ''' </summary>
    <Theory>
    <InlineData("UPDATE CARI SET VERGI_NUMARASI = NULL WHERE ID = 700000 + @p0", "F", "Vergino/Tckn boş olamaz")>
    <InlineData("UPDATE FIS SET FIS_TARIHI = @p1 WHERE ID = @p0", "F", "Belge tarihi bugün'den büyük olamaz")>
    <InlineData("UPDATE FIS SET SATIR_TOPLAM = 260 WHERE ID = @p0", "F", "Satır toplamlarında hata var")>
    <InlineData("UPDATE FIS SET FIS_BASIM_TIPI = 3 WHERE ID = @p0", "A", "Fiş basım tipi boş")>
    <InlineData("UPDATE FIS SET SEVK_PERSONEL_AD = NULL WHERE ID = @p0", "I", "SEVK_PERSONEL_ADI")>
    <InlineData("UPDATE FIS SET SEVK_PERSONEL_AD = NULL, KARGO_CARISI = 700000 + ID WHERE ID = @p0; UPDATE CARI SET IL = NULL WHERE ID = 700000 + @p0", "I", "{ IL }")>
    Public Sub EksikVeyaTutarsizFisReddedilir(sql As String, tur As String, hata As String)
        ' Print type 11 gives a receipt that passes on its own; only the row's SQL breaks it.
        Dim fis = EBelgeVerisi.FisEkle(1, 11)
        ' Every statement gets the receipt id and a time one hour ahead, which only the date row
        ' uses, making the receipt dated after now.
        Execute(sql, fis, Date.Now.AddHours(1))
        ' Call discards the built document; only the message of the thrown UtilityException is
        ' checked.
        Dim ex = Assert.Throws(Of UtilityException)(
            Sub()
                If tur = "I" Then
                    Call New Xml(fis, "ABC", Enumlar.BelgeOlusturmaTipi.IRSALIYE, _gonderici).IrsaliyeGetXml()
                Else
                    Call New Xml(fis, "ABC", Enumlar.BelgeOlusturmaTipi.FATURA, _gonderici).GetXmlArsiv()
                End If
            End Sub)
        Assert.Contains(hata, ex.Message)
    End Sub
End Class
