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
''' client calls the test hosts), with the sender's profile read from the database as the calling
''' program does. Documents from other parties are placed in the stand-in as it allows.
''' </summary>
<Collection("Database")>
Public Class HttpSuperTests
    Inherits TestBase

    ''' <summary>
    ''' Shared singleton. TokenSil clears its token through reflection.
    ''' </summary>
    Private Shared ReadOnly Super As HttpSuper = HttpSuper.GetInstance
    ''' <summary>
    ''' Buyer aliases for invoices and despatches. The despatch one must also appear in the despatch
    ''' user list.
    ''' </summary>
    Private Const AliciFatura = "urn:mail:defaultpk@alicigida.com.tr", AliciIrsaliye = "urn:mail:irsaliyepk@alicigida.com.tr"

    Public Sub New()
        TestDatabase.Connect()
    End Sub

    ''' <summary>The sender's profile with the stand-in's Super account (appsettings.json, section Super).</summary>
    Private Shared Function Gonderici(Optional sifre As String = "Super.2024") As GondericiInfo
        ' Resets the stored profile, then writes the account with the given password and tax
        ' number. SetNull makes WithCustomer read these values rather than a cached sender.
        EBelgeVerisi.GondericiKur()
        Execute("UPDATE EBELGE SET E_FATURA_KULLANICI_ADI = @p0, E_FATURA_SIFRE = @p1, VERGI_NUMARASI = @p2", "entegrasyon@ornekticaret.com.tr", sifre, "1234567890")
        GondericiManege.SetNull()
        Return GondericiManege.WithCustomer().Gonderici
    End Function

    ''' <summary>
    ''' Adds a receipt of the given e-invoice type and print type (3 unless given). It then builds
    ''' the XML for that receipt's sender under series ABC, and the caller picks which document to
    ''' produce.
    ''' </summary>
    Private Shared Function FisXml(tip As Enumlar.BelgeOlusturmaTipi, eFaturaTip As Integer, Optional fisBasimTipi As Integer = 3) As Xml
        Dim fis = EBelgeVerisi.FisEkle(eFaturaTip, fisBasimTipi)
        Return New Xml(fis, "ABC", tip, GondericiManege.WithFisId(fis).Gonderici)
    End Function

    ''' <summary>
    ''' Places in the stand-in a UBL invoice or despatch (one line of 10) from the buyer on its user
    ''' list to this account, and gives its UUID.
    ''' </summary>
    Private Shared Function Yerlestir(kind As String) As String
        Dim uuid = Guid.NewGuid.ToString
        ' "Despatch" switches the root element, line element, profile and party roles to their
        ' despatch forms. Any other kind builds an invoice.
        Dim irsaliye = kind = "Despatch", kok = If(irsaliye, "DespatchAdvice", "Invoice"), satir = If(irsaliye, "DespatchLine", "InvoiceLine")
        ' Builds one party block with tax number, name, a fixed address and tax office, wrapped in
        ' the given role element.
        Dim taraf = Function(rol As String, vkn As String, ad As String) $"<cac:{rol}><cac:Party><cac:PartyIdentification><cbc:ID schemeID='VKN'>{vkn}</cbc:ID></cac:PartyIdentification>" &
            $"<cac:PartyName><cbc:Name>{ad}</cbc:Name></cac:PartyName><cac:PostalAddress><cbc:CitySubdivisionName>Çankaya</cbc:CitySubdivisionName><cbc:CityName>Ankara</cbc:CityName>" &
            "<cac:Country><cbc:Name>Türkiye</cbc:Name></cac:Country></cac:PostalAddress><cac:PartyTaxScheme><cac:TaxScheme><cbc:Name>Kavaklıdere</cbc:Name></cac:TaxScheme></cac:PartyTaxScheme></cac:Party>" & $"</cac:{rol}>"
        ' The supplier is the other taxpayer and the customer is 1234567890, the tax number
        ' Gonderici stores, so the document lands in this account's inbox. Its ID is left empty.
        Dim ubl = $"<{kok} xmlns='urn:oasis:names:specification:ubl:schema:xsd:{kok}-2' xmlns:cac='urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2' " &
            "xmlns:cbc='urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2'>" & $"<cbc:ProfileID>{If(irsaliye, "TEMELIRSALIYE", "TICARIFATURA")}</cbc:ProfileID><cbc:ID/>" &
            $"<cbc:UUID>{uuid}</cbc:UUID><cbc:IssueDate>{Date.Today:yyyy-MM-dd}</cbc:IssueDate><cbc:IssueTime>10:00:00</cbc:IssueTime><cbc:{kok}TypeCode>SEVK</cbc:{kok}TypeCode>" &
            "<cbc:LineCountNumeric>1</cbc:LineCountNumeric>" &
            taraf(If(irsaliye, "DespatchSupplierParty", "AccountingSupplierParty"), "9876543210", "ALICI GIDA LTD. ŞTİ.") &
            taraf(If(irsaliye, "DeliveryCustomerParty", "AccountingCustomerParty"), "1234567890", "ÖRNEK TİCARET A.Ş.") &
            $"<cac:{satir}><cbc:ID>1</cbc:ID><cbc:DeliveredQuantity unitCode='C62'>10</cbc:DeliveredQuantity><cac:Item><cbc:Name>Un</cbc:Name></cac:Item></cac:{satir}>" &
            "<cac:LegalMonetaryTotal><cbc:PayableAmount currencyID='TRY'>118.00</cbc:PayableAmount></cac:LegalMonetaryTotal>" & $"</{kok}>"
        Using w As New WebClient With {.Encoding = Encoding.UTF8}
            w.Headers(HttpRequestHeader.ContentType) = "application/json"
            ' The host takes JSON carrying the kind and the XML text.
            w.UploadString("https://einvoicerestapitest.superentegrator.com/stub/incoming", JsonConvert.SerializeObject(New With {kind, .xml = ubl}))
        End Using
        Return uuid
    End Function

    ''' <summary>
    ''' Reads the one entry of a zipped reply; more entries or none throw.
    ''' </summary>
    Private Shared Function Ac(zip As Byte()) As String
        Using a As New ZipArchive(New MemoryStream(zip)), r As New StreamReader(a.Entries.Single.Open)
            Return r.ReadToEnd
        End Using
    End Function

    ''' <summary>
    ''' Drops the shared client's token so the next call signs in afresh. The wrong-password test
    ''' runs this in Finally so nothing from it carries over.
    ''' </summary>
    Private Shared Sub TokenSil()
        GetType(HttpSuper).GetField("_token", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Super, Nothing)
    End Sub

    <Fact>
    Public Async Function EachKindIsSentAndReadBack() As Task
        Dim g = Gonderici()
        Dim fatura = FisXml(Enumlar.BelgeOlusturmaTipi.FATURA, 1).GetXmlFatura()
        Dim f = Await Super.InvoiceSend(g, fatura, AliciFatura)
        ' Print type 11 goes through ArchivevSend and 13 through EfisSend, both built by
        ' GetXmlArsiv.
        Dim a = Await Super.ArchivevSend(g, FisXml(Enumlar.BelgeOlusturmaTipi.FATURA, 0, 11).GetXmlArsiv())
        Dim e = Await Super.EfisSend(g, FisXml(Enumlar.BelgeOlusturmaTipi.FATURA, 0, 13).GetXmlArsiv())
        Dim ad = Await Super.AdisyonSend(g, FisXml(Enumlar.BelgeOlusturmaTipi.ADISYON, 0).GetXmlAdisyon())
        Dim i = Await Super.DespatchSend(g, FisXml(Enumlar.BelgeOlusturmaTipi.IRSALIYE, 1).IrsaliyeGetXml(), AliciIrsaliye)
        Dim m = Await Super.MustahsilSend(g, FisXml(Enumlar.BelgeOlusturmaTipi.MUSTAHSIL, 1).MustahsilGetXml())
        ' And evaluates every term, and the message joins all five error texts, so any failing
        ' send shows its reason.
        Assert.True(f.IsSucces And a.IsSucces And e.IsSucces And i.IsSucces And m.IsSucces, f.GetErrorMessage & a.GetErrorMessage & e.GetErrorMessage & i.GetErrorMessage & m.GetErrorMessage)
        Assert.True(ad.isSuccess, ad.Message)
        ' A successful adisyon result gives an empty message rather than Nothing.
        Assert.Equal("", New AdisyonSendResult With {.isSuccess = True}.Message)
        ' The first three characters of each number: ABC for invoice, archive and despatch, and
        ' FIS, ADS and MST for e-receipt, adisyon and producer receipt.
        Assert.Equal({"ABC", "ABC", "FIS", "ADS", "ABC", "MST"}, {f.invoiceId, a.invoiceId, e.invoiceId, ad.documentId, i.despatchAdviceId, m.documentId}.Select(Function(x) x.Substring(0, 3)))
        Assert.Equal(fatura.Uid, f.invoiceUUID)

        Assert.Equal(f.invoiceId, (Await Super.InvoiceGetStatus(g, New List(Of String) From {f.invoiceUUID})).invoiceStatuses.Single.invoiceID)
        ' One archive status call covers both the archive invoice and the e-receipt.
        Assert.Equal(2, (Await Super.ArchiveGetStatus(g, New List(Of String) From {a.invoiceUUID, e.invoiceUUID})).invoiceStatuses.Count)
        Assert.Equal("Accepted", (Await Super.DespatGetStatus(g, i.despatchAdviceUUID)).despatchAdviceStatuses.Single.status)
        ' Documents fetched as Xml come back zipped, and the invoice must match what was sent.
        Assert.Equal(fatura.Xml, Ac((Await Super.InvoiceGet(g, f.invoiceUUID, "Xml", False)).outputDatas.Single))
        ' The payable amount of the print type 11 receipt is 300.
        Assert.Equal(300D, (Await Super.ArchiveGet(g, a.invoiceUUID, "Pdf")).earchiveInvoice.payableAmount)
        Assert.Equal(m.documentId, (Await Super.MustahsilGet(g, m.documentUuid, "Pdf")).EProducersReceipt.DocumentId)
        Assert.Contains(i.despatchAdviceUUID, Ac((Await Super.DespatchGet(g, i.despatchAdviceUUID, "Xml", False)).outputDatas.Single))

        ' Sending the same XML again is refused because its UUID is already on the host.
        Dim tekrar = Await Super.InvoiceSend(g, fatura, AliciFatura)
        Assert.False(tekrar.IsSucces)
        Assert.StartsWith("Aynı UUID", tekrar.GetErrorMessage)
    End Function

    <Fact>
    Public Async Function IncomingInvoicesAreListedFetchedAndAnswered() As Task
        Dim g = Gonderici()
        Dim kabul = Yerlestir("Invoice"), red = Yerlestir("Invoice")

        Dim liste = Await Super.InvoiceGetDocumentList(g, 1)
        Assert.Equal("Success", liste.status)
        Assert.Contains(kabul, liste.invoiceList.Select(Function(x) x.invoiceUUID))
        ' True is used for a received document, and its zipped XML holds its UUID.
        Dim belge = Await Super.InvoiceGet(g, kabul, "Xml", True)
        Assert.Contains(kabul, Ac(belge.outputDatas.Single))

        Assert.True((Await Super.InvoiceSendAcceptReject(g, kabul, True)).IsSucces)
        Assert.True((Await Super.InvoiceSendAcceptReject(g, red, False)).IsSucces)
        ' A rejected invoice cannot then be accepted.
        Assert.False((Await Super.InvoiceSendAcceptReject(g, red, True)).IsSucces)
        Dim cevaplar = (Await Super.InvoiceGetDocumentList(g, 1)).invoiceList.ToDictionary(Function(x) x.invoiceUUID, Function(x) x.appResp)
        Assert.Equal({"KABUL", "RED"}, {cevaplar(kabul), cevaplar(red)})
    End Function

    <Fact>
    Public Async Function IncomingDespatchesAreAcceptedRejectedOrPartlyAccepted() As Task
        Dim g = Gonderici()
        ' Three placed despatches: one partly accepted, one accepted and one rejected.
        Dim kismi = Yerlestir("Despatch"), kabul = Yerlestir("Despatch"), red = Yerlestir("Despatch")

        Dim liste = Await Super.DespatchGetDocumentList(g, 1)
        Assert.Contains(kismi, liste.despatchAdviceList.Select(Function(x) x.despatchAdviceUUID))
        ' DespacthCevap reads the incoming despatch from a file, so its unzipped XML goes to a
        ' temp file first.
        Dim dosya = Path.GetTempFileName
        File.WriteAllText(dosya, Ac((Await Super.DespatchGet(g, kismi, "Xml", True)).outputDatas.Single))
        Dim cevap As New DespacthCevap(dosya, New IrsaliyeInfo With {.InboxDespatchId = kismi, .ActualDeliveryDate = Date.Today,
            .Lines = New List(Of IrsaliyeSatir) From {New IrsaliyeSatir With {.LineId = "1", .KabulEdilen = 8, .Rededilen = 2, .RedSebebi = "Kırık"}}})

        ' Partial acceptance sends the built receipt advice, while full acceptance and rejection
        ' take only the UUID plus, for rejection, a reason.
        Assert.True((Await Super.DespatKismiKabul(g, cevap.GetXml)).IsSucces)
        Assert.True((Await Super.DespatKabul(g, kabul)).IsSucces)
        Assert.True((Await Super.DespatRed(g, red, "Hasarlı")).IsSucces)
        Dim durum = (Await Super.DespatchGetDocumentList(g, 1)).despatchAdviceList.ToDictionary(Function(x) x.despatchAdviceUUID, Function(x) x.status)
        Assert.Equal({"PartiallyApproved", "Approved", "Rejected"}, {durum(kismi), durum(kabul), durum(red)})
    End Function

    <Fact>
    Public Async Function UserListsAndAbout() As Task
        Dim g = Gonderici()
        ' A tax number on the host's user list is an e-invoice user, and an unknown one is not.
        Assert.True((Await Super.InvoiceIsCustomer("9876543210", g)).isEInvoiceUser)
        Assert.False((Await Super.InvoiceIsCustomer("1111111111", g)).isEInvoiceUser)
        ' User lists come back as the bytes of UTF-8 XML.
        Assert.Contains("<Identifier>9876543210</Identifier>", Encoding.UTF8.GetString((Await Super.InvoiceCustomerList(g)).userListData))
        Assert.Contains("urn:mail:irsaliyepk@alicigida.com.tr", Encoding.UTF8.GetString((Await Super.DespatchCustomerList(g)).userListData))
        ' ArchivevTest returns raw JSON text, and its version field is read here.
        Assert.Equal("1.0.0", JObject.Parse(Await Super.ArchivevTest).Value(Of String)("version"))
    End Function

    <Fact>
    Public Async Function WrongPasswordGivesNoResultAndALogEntry() As Task
        Dim log = Path.Combine(Environment.CurrentDirectory, "Log", Sabitler.ErrorFileHarfi & Date.Now.ToString("yyyyMMdd") & ".txt")
        ' Counts log entries with the sign-in message. Split gives one more piece than there are
        ' matches, and a missing file counts as 1, the same as no entry.
        Dim kayit = Function() If(File.Exists(log), Split(File.ReadAllText(log), "SUPER ENTEGRATOR kullanici bilgilerini kontrol ediniz").Length, 1)
        Dim once = kayit()
        ' The token the right password got is not lent to a profile with another one.
        Assert.True((Await Super.InvoiceIsCustomer("9876543210", Gonderici())).isEInvoiceUser)
        Try
            ' The wrong password must give Nothing and exactly one new log entry.
            Assert.Null(Await Super.InvoiceIsCustomer("9876543210", Gonderici("yanlis")))
            Assert.Equal(once + 1, kayit())
        Finally
            TokenSil()
        End Try
    End Function

    ''' <summary> A host that does not answer gives callers no result, not an exception. </summary>
    <Fact>
    Public Async Function UnreachableHostGivesNoResult() As Task
        ' Builds a separate instance through its non-public constructor, so the shared client's
        ' address stays untouched.
        Dim s = CType(Activator.CreateInstance(GetType(HttpSuper), True), HttpSuper)
        ' Points the customer check at a local port where the call cannot connect.
        GetType(HttpSuper).GetField("_invoiceIsCustomerApi", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(s, "https://127.0.0.1:1/")
        Assert.Null(Await s.InvoiceIsCustomer("9876543210", Gonderici()))
    End Function
End Class
