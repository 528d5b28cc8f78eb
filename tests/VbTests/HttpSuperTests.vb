Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Reflection
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports EFaturaUtil
Imports Utility

''' <summary>
''' Super integrator jobs against the stand-in (SuperEntegratorTest is EVET in App.config, so the
''' client calls the test hosts). Documents from other parties are placed there as the stand-in allows.
''' </summary>
Public Class HttpSuperTests
    Inherits TestBase

    Private Shared ReadOnly Super As HttpSuper = HttpSuper.GetInstance

    Private Shared Function Gonderici(Optional sifre As String = "Super.2024") As GondericiInfo
        Return New GondericiInfo With {.Entegrator = Enumlar.Entegratorler.SUPER, .VergiNumarasi = "1234567890",
            .FaturaKullaniciAdi = "entegrasyon@ornekticaret.com.tr", .FaturaSifre = sifre, .FaturaAlias = "urn:mail:defaultpk@ornekticaret.com.tr"}
    End Function

    ''' <summary>A UBL invoice or despatch from the buyer in the stand-in's user list to this account.</summary>
    Private Shared Function Ubl(kok As String, uuid As String) As String
        Dim irsaliye = kok = "DespatchAdvice"
        Dim taraf = Function(rol As String, vkn As String, ad As String) $"<cac:{rol}><cac:Party><cac:PartyIdentification><cbc:ID schemeID='VKN'>{vkn}</cbc:ID></cac:PartyIdentification>" &
            $"<cac:PartyName><cbc:Name>{ad}</cbc:Name></cac:PartyName><cac:PostalAddress><cbc:CitySubdivisionName>Çankaya</cbc:CitySubdivisionName><cbc:CityName>Ankara</cbc:CityName>" &
            $"<cac:Country><cbc:Name>Türkiye</cbc:Name></cac:Country></cac:PostalAddress><cac:PartyTaxScheme><cac:TaxScheme><cbc:Name>Kavaklıdere</cbc:Name></cac:TaxScheme></cac:PartyTaxScheme></cac:Party></cac:{rol}>"
        Return $"<{kok} xmlns='urn:oasis:names:specification:ubl:schema:xsd:{kok}-2' xmlns:cac='urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2' " &
            "xmlns:cbc='urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2'><cbc:ProfileID>TEMELIRSALIYE</cbc:ProfileID><cbc:ID/>" &
            $"<cbc:UUID>{uuid}</cbc:UUID><cbc:IssueDate>{Date.Today:yyyy-MM-dd}</cbc:IssueDate><cbc:IssueTime>10:00:00</cbc:IssueTime><cbc:{If(irsaliye, "DespatchAdvice", "Invoice")}TypeCode>SEVK</cbc:{If(irsaliye, "DespatchAdvice", "Invoice")}TypeCode>" &
            "<cbc:LineCountNumeric>1</cbc:LineCountNumeric>" &
            taraf(If(irsaliye, "DespatchSupplierParty", "AccountingSupplierParty"), "9876543210", "ALICI GIDA LTD. ŞTİ.") &
            taraf(If(irsaliye, "DeliveryCustomerParty", "AccountingCustomerParty"), "1234567890", "ÖRNEK TİCARET A.Ş.") &
            $"<cac:{If(irsaliye, "DespatchLine", "InvoiceLine")}><cbc:ID>1</cbc:ID><cbc:DeliveredQuantity unitCode='C62'>10</cbc:DeliveredQuantity><cac:Item><cbc:Name>Un</cbc:Name></cac:Item></cac:{If(irsaliye, "DespatchLine", "InvoiceLine")}>" &
            "<cac:LegalMonetaryTotal><cbc:PayableAmount currencyID='TRY'>118.00</cbc:PayableAmount></cac:LegalMonetaryTotal>" & $"</{kok}>"
    End Function

    ''' <summary>Places an incoming document for this account in the stand-in and gives its UUID.</summary>
    Private Shared Function Yerlestir(kind As String) As String
        Dim uuid = Guid.NewGuid.ToString
        Using w As New WebClient With {.Encoding = Encoding.UTF8}
            w.Headers(HttpRequestHeader.ContentType) = "application/json"
            w.UploadString("https://einvoicerestapitest.superentegrator.com/stub/incoming",
                JsonConvert.SerializeObject(New With {kind, .xml = Ubl(If(kind = "Despatch", "DespatchAdvice", "Invoice"), uuid)}))
        End Using
        Return uuid
    End Function

    Private Shared Function Ac(zip As Byte()) As String
        Using a As New ZipArchive(New MemoryStream(zip)), r As New StreamReader(a.Entries.Single.Open)
            Return r.ReadToEnd
        End Using
    End Function

    Private Shared Sub TokenSil()
        GetType(HttpSuper).GetField("_token", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Super, Nothing)
    End Sub

    <Fact>
    Public Async Function J28_IncomingInvoicesAreListedFetchedAndAnswered() As Task
        Dim g = Gonderici()
        Dim kabul = Yerlestir("Invoice"), red = Yerlestir("Invoice")

        Dim liste = Await Super.InvoiceGetDocumentList(g, 1)
        Assert.Equal("Success", liste.status)
        Assert.Contains(kabul, liste.invoiceList.Select(Function(x) x.invoiceUUID))
        Dim belge = Await Super.InvoiceGet(g, kabul, "Xml", True)
        Assert.Contains(kabul, Ac(belge.outputDatas.Single))

        Assert.True((Await Super.InvoiceSendAcceptReject(g, kabul, True)).IsSucces)
        Assert.True((Await Super.InvoiceSendAcceptReject(g, red, False)).IsSucces)
        Assert.False((Await Super.InvoiceSendAcceptReject(g, red, True)).IsSucces)
        Dim cevaplar = (Await Super.InvoiceGetDocumentList(g, 1)).invoiceList.ToDictionary(Function(x) x.invoiceUUID, Function(x) x.appResp)
        Assert.Equal({"KABUL", "RED"}, {cevaplar(kabul), cevaplar(red)})
    End Function

    <Fact>
    Public Async Function J28_IncomingDespatchesAreAcceptedRejectedOrPartlyAccepted() As Task
        Dim g = Gonderici()
        Dim kismi = Yerlestir("Despatch"), kabul = Yerlestir("Despatch"), red = Yerlestir("Despatch")

        Dim liste = Await Super.DespatchGetDocumentList(g, 1)
        Assert.Contains(kismi, liste.despatchAdviceList.Select(Function(x) x.despatchAdviceUUID))
        Dim dosya = Path.GetTempFileName
        File.WriteAllText(dosya, Ac((Await Super.DespatchGet(g, kismi, "Xml", True)).outputDatas.Single))
        Dim cevap As New DespacthCevap(dosya, New IrsaliyeInfo With {.InboxDespatchId = kismi, .ActualDeliveryDate = Date.Today,
            .Lines = New List(Of IrsaliyeSatir) From {New IrsaliyeSatir With {.LineId = "1", .KabulEdilen = 8, .Rededilen = 2, .RedSebebi = "Kırık"}}})

        Assert.True((Await Super.DespatKismiKabul(g, cevap.GetXml)).IsSucces)
        Assert.True((Await Super.DespatKabul(g, kabul)).IsSucces)
        Assert.True((Await Super.DespatRed(g, red, "Hasarlı")).IsSucces)
        Dim durum = (Await Super.DespatchGetDocumentList(g, 1)).despatchAdviceList.ToDictionary(Function(x) x.despatchAdviceUUID, Function(x) x.status)
        Assert.Equal({"PartiallyApproved", "Approved", "Rejected"}, {durum(kismi), durum(kabul), durum(red)})
    End Function

    <Fact>
    Public Async Function J28_UserListsAndAbout() As Task
        Dim g = Gonderici()
        Assert.True((Await Super.InvoiceIsCustomer("9876543210", g)).isEInvoiceUser)
        Assert.False((Await Super.InvoiceIsCustomer("1111111111", g)).isEInvoiceUser)
        Assert.Contains("<Identifier>9876543210</Identifier>", Encoding.UTF8.GetString((Await Super.InvoiceCustomerList(g)).userListData))
        Assert.Contains("urn:mail:irsaliyepk@alicigida.com.tr", Encoding.UTF8.GetString((Await Super.DespatchCustomerList(g)).userListData))
        Assert.Equal("1.0.0", JObject.Parse(Await Super.ArchivevTest).Value(Of String)("version"))
    End Function

    <Fact>
    Public Async Function WrongPasswordGivesNoResultAndALogEntry() As Task
        Dim log = Path.Combine(Environment.CurrentDirectory, "Log", Sabitler.ErrorFileHarfi & Date.Now.ToString("yyyyMMdd") & ".txt")
        Dim kayit = Function() If(File.Exists(log), Split(File.ReadAllText(log), "SUPER ENTEGRATOR kullanici bilgilerini kontrol ediniz").Length, 1)
        Dim once = kayit()
        TokenSil()
        Try
            Assert.Null(Await Super.InvoiceIsCustomer("9876543210", Gonderici("yanlis")))
            Assert.Equal(once + 1, kayit())
        Finally
            TokenSil()
        End Try
    End Function
End Class
