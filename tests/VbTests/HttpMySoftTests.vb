Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports EFaturaUtil
Imports Newtonsoft.Json
Imports Utility

''' <summary>
''' HttpMySoft against the MySoft test host, for a sender profile that holds the host's
''' account (integrator code 8) and documents built by the XML jobs from receipts in the database.
''' Incoming documents are placed on the host as their sender would.
''' </summary>
<Collection("Database")>
Public Class HttpMySoftTests
    Inherits TestBase

    ''' <summary>
    ''' Base address of the test host. Post appends the stub paths to it.
    ''' </summary>
    Private Const Host As String = "https://edocumentapitest.mysoft.com.tr"
    Private Const PkAlias As String = "urn:mail:defaultpk@alicigida.com.tr"
    ''' <summary>
    ''' Sender profile built by the constructor, which xUnit runs anew for each test.
    ''' </summary>
    Private ReadOnly _g As GondericiInfo
    ''' <summary>
    ''' The shared client. Tests that need their own token or their own paths build a separate
    ''' HttpMySoft instead.
    ''' </summary>
    Private ReadOnly _my As HttpMySoft = HttpMySoft.GetInstance

    ''' <summary>
    ''' Connects and stores the host's account on the sender profile. It then clears the cached
    ''' sender so WithCustomer reads the new values.
    ''' </summary>
    Public Sub New()
        TestDatabase.Connect()
        EBelgeVerisi.GondericiKur(8)
        Execute("UPDATE EBELGE SET E_FATURA_KULLANICI_ADI = @p0, E_FATURA_SIFRE = @p1, VERGI_NUMARASI = @p2", "mysofttest", "MySoft.Test.2024", "1234567801")
        GondericiManege.SetNull()
        _g = GondericiManege.WithCustomer().Gonderici
    End Sub

    ''' <summary>
    ''' Posts a body to a stub path of the test host as UTF-8, with XML as the content type unless
    ''' told otherwise, and returns the reply text.
    ''' </summary>
    Private Shared Function Post(yol As String, govde As String, Optional tur As String = "application/xml") As String
        Using w As New WebClient With {.Encoding = Encoding.UTF8}
            w.Headers(HttpRequestHeader.ContentType) = tur
            Return w.UploadString(Host & yol, govde)
        End Using
    End Function

    ''' <summary>
    ''' The host returns documents zipped. This reads the archive's one entry as text, and Single
    ''' throws if there are more entries or none.
    ''' </summary>
    Private Shared Function Acik(zip As Byte()) As String
        Using a As New ZipArchive(New MemoryStream(zip)), r As New StreamReader(a.Entries.Single.Open())
            Return r.ReadToEnd
        End Using
    End Function

    ''' <summary> An incoming e-invoice from another taxpayer to the account; gives its ETTN. </summary>
    Private Shared Function GelenFatura() As String
        ' A fresh ETTN for each call, so this invoice can be told apart from others the inbox
        ' already holds.
        Dim ettn = Guid.NewGuid.ToString
        Post("/stub/incoming?to=mysofttest",
            "<Invoice xmlns=""urn:oasis:names:specification:ubl:schema:xsd:Invoice-2"" xmlns:cbc=""urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"" xmlns:cac=""urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"">" &
            "<cbc:ProfileID>TICARIFATURA</cbc:ProfileID><cbc:ID>GLN2024000000001</cbc:ID><cbc:UUID>" & ettn & "</cbc:UUID>" &
            "<cbc:IssueDate>" & Date.Today.ToString("yyyy-MM-dd") & "</cbc:IssueDate><cbc:InvoiceTypeCode>SATIS</cbc:InvoiceTypeCode>" &
            "<cac:AccountingSupplierParty><cac:Party><cac:PartyIdentification><cbc:ID schemeID=""VKN"">9876543210</cbc:ID></cac:PartyIdentification>" &
            "<cac:PartyName><cbc:Name>ALICI GIDA LTD. ŞTİ.</cbc:Name></cac:PartyName></cac:Party></cac:AccountingSupplierParty>" &
            "<cac:LegalMonetaryTotal><cbc:PayableAmount currencyID=""TRY"">118.00</cbc:PayableAmount></cac:LegalMonetaryTotal></Invoice>")
        Return ettn
    End Function

    <Fact>
    Public Async Function InvoiceAndArchiveAreSentThenStatusUblAndPdfComeBack() As Task
        ' Builds an invoice from receipt 1 for this sender under series ABC.
        Dim xml = New Xml(EBelgeVerisi.FisEkle(1), "ABC", Enumlar.BelgeOlusturmaTipi.FATURA, _g).GetXmlFatura()
        Dim gonderim = Await _my.InvoiceSend(_g, xml, PkAlias)
        Assert.True(gonderim.IsSucces(), gonderim.GetErrorMessage())
        Assert.Equal(xml.Uid, gonderim.invoiceUUID)
        ' The issued number is the series followed by 13 digits.
        Assert.Matches("^ABC\d{13}$", gonderim.invoiceId)

        Dim durum = Await _my.InvoiceGetStatus(_g, gonderim.invoiceUUID)
        Assert.Equal({gonderim.invoiceId, "Gönderildi"}, {durum.data.docNo, durum.data.invoiceStatusText})
        ' UBL and PDF come back zipped, and the UBL entry must equal the sent XML.
        Assert.Equal(xml.Xml, Acik((Await _my.InvoiceGetUbl(_g, gonderim.invoiceUUID, False)).data))
        Assert.StartsWith("%PDF", Acik((Await _my.InvoiceGetPdf(_g, gonderim.invoiceUUID, False)).data))

        ' A receipt added with 0 and 11 feeds an archive invoice under series ARS. It is numbered
        ' the same way and is readable through the invoice status call.
        Dim arsiv = New Xml(EBelgeVerisi.FisEkle(0, 11), "ARS", Enumlar.BelgeOlusturmaTipi.FATURA, _g).GetXmlArsiv()
        Dim a = Await _my.ArchivevSend(_g, arsiv)
        Assert.True(a.IsSucces(), a.GetErrorMessage())
        Assert.Matches("^ARS\d{13}$", a.invoiceId)
        Assert.Equal(a.invoiceId, (Await _my.InvoiceGetStatus(_g, a.invoiceUUID)).data.docNo)
    End Function

    <Fact>
    Public Async Function IncomingInvoicesAreListedAcceptedAndDenied() As Task
        ' Two incoming invoices, so accepting and rejecting can be checked apart.
        Dim kabul = GelenFatura(), red = GelenFatura()
        Dim liste = Await _my.InvoiceGetDocumentList(_g, 7)
        Assert.True(liste.succeed)
        Dim d = liste.data.Single(Function(x) x.ettn = kabul)
        ' Incoming invoices are listed with their profile, the sender's tax number and the status
        ' text they arrive with.
        Assert.Equal({"TICARIFATURA", "9876543210", "Gönderildi"}, {d.profile, d.vknTckn, d.invoiceStatusText})
        Assert.Equal(118.0, d.payableAmount)

        ' Both answers report true in data, and the list then shows the matching status text for
        ' each.
        Assert.True((Await _my.Kabul(_g, kabul)).data)
        Assert.True((Await _my.Red(_g, red)).data)
        Dim sonra = (Await _my.InvoiceGetDocumentList(_g, 7)).data
        Assert.Equal("Kabul edildi", sonra.Single(Function(x) x.ettn = kabul).invoiceStatusText)
        Assert.Equal("Reddedildi", sonra.Single(Function(x) x.ettn = red).invoiceStatusText)
        ' An answered invoice takes no second answer; the UBL of an incoming one comes back zipped.
        Assert.False((Await _my.Kabul(_g, red)).succeed)
        Assert.Contains(red, Acik((Await _my.InvoiceGetUbl(_g, red, True)).data))
    End Function

    <Fact>
    Public Async Function DespatchIsSentListedAndItsStatusAndUblComeBack() As Task
        ' A despatch from receipt 1 under series IRS, sent to the buyer's alias.
        Dim xml = New Xml(EBelgeVerisi.FisEkle(1), "IRS", Enumlar.BelgeOlusturmaTipi.IRSALIYE, _g).IrsaliyeGetXml()
        Dim gonderim = Await _my.DespatchSend(_g, xml, PkAlias)
        Assert.True(gonderim.succeed, gonderim.message)
        Assert.Equal(xml.Uid, gonderim.data.despatchETTN)
        Assert.Matches("^IRS\d{13}$", gonderim.data.docNo)

        Dim durum = Await _my.DespatchGetStatus(_g, xml.Uid)
        Assert.Equal({gonderim.data.docNo, "Gönderildi"}, {durum.data.docNo, durum.data.despatchStatusText})
        Dim liste = Await _my.DespatchGetDocumentList(_g, 7)
        ' The listed despatch carries the buyer's tax number from the test data.
        Assert.Equal(EBelgeVerisi.AliciVkn, liste.data.Single(Function(x) x.ettn = xml.Uid).vknTckn)
        Assert.Equal(xml.Xml, Acik((Await _my.DespatchGetUbl(_g, xml.Uid, False)).data))
    End Function

    ''' <summary> An incoming despatch is fetched, answered with a receipt advice, and the answer sent. </summary>
    <Fact>
    Public Async Function DespatchReceiptAdviceIsSent() As Task
        Dim irsaliye = New Xml(EBelgeVerisi.FisEkle(1), "IRS", Enumlar.BelgeOlusturmaTipi.IRSALIYE, _g).IrsaliyeGetXml()
        ' The test's own despatch is posted as an incoming one, so its UUID is known in advance.
        Post("/stub/incoming?to=mysofttest", irsaliye.Xml)
        Dim dosya = Path.Combine(EBelgeConsts.GetInstance.Klasor, irsaliye.Uid & ".xml")
        ' DespacthCevap reads the incoming despatch from a file, so its zipped UBL is unpacked
        ' into the e-document folder under its UUID.
        File.WriteAllText(dosya, Acik((Await _my.DespatchGetUbl(_g, irsaliye.Uid, True)).data))
        ' The answer names the despatch, a contact and the delivery date, and gives accepted
        ' quantities by line id.
        Dim cevap As New IrsaliyeInfo With {.InboxDespatchId = irsaliye.Uid, .DespatchContactName = "Örnek Gıda", .ActualDeliveryDate = Date.Today}
        cevap.Lines.Add(New IrsaliyeSatir With {.LineId = "1", .KabulEdilen = 2})
        cevap.Lines.Add(New IrsaliyeSatir With {.LineId = "2", .KabulEdilen = 5})
        Dim makbuz = New DespacthCevap(dosya, cevap).GetXml()

        Dim yanit = Await _my.DespatchSendYanit(_g, makbuz, PkAlias)
        Assert.True(yanit.succeed, yanit.message)
        ' The receipt ETTN the host reports is the UUID written into the generated receipt advice.
        Assert.Contains("<cbc:UUID>" & yanit.data.receiptETTN & "</cbc:UUID>", makbuz)
        Assert.Matches("^[A-Z0-9]{3}\d{13}$", yanit.data.docNo)
    End Function

    <Fact>
    Public Sub CustomerListFollowsEveryPage()
        ' 501 extra taxpayers with distinct numbers, added to those the host already lists.
        Dim ek = Enumerable.Range(1, 501).Select(Function(i) New With {.identifierNumber = (7000000000L + i).ToString, .gibAccountName = "Mükellef " & i}).ToList()
        Post("/stub/gibaccounts", JsonConvert.SerializeObject(ek), "application/json")
        Dim liste = _my.InvoiceCustomerList(_g)
        Assert.True(liste.succeed)
        ' The list ends with afterValue 0. It must also hold every added number and no id twice,
        ' which a skipped or repeated page would break.
        Assert.Equal(0, liste.afterValue)
        Assert.True(liste.data.Count > 501)
        Assert.Empty(ek.Select(Function(x) x.identifierNumber).Except(liste.data.Select(Function(x) x.identifierNumber)))
        Assert.Equal(liste.data.Count, liste.data.Select(Function(x) x.id).Distinct.Count)
    End Sub

    ''' <summary>
    ''' A second account (the host gives it two-second tokens) sees its own inbox, not the first
    ''' account's, and goes on after its token has lapsed.
    ''' </summary>
    <Fact>
    Public Async Function EachAccountSignsInForItselfAndALapsedTokenIsRenewed() As Task
        ' Placed in the first account's inbox, then looked for in the second account's.
        Dim ettn = GelenFatura()
        Assert.Contains((Await _my.InvoiceGetDocumentList(_g, 7)).data, Function(x) x.ettn = ettn)
        ' A second account with its own credentials. Its calls must sign in for it rather than use
        ' the first account's token.
        Dim sube As New GondericiInfo With {.Entegrator = Enumlar.Entegratorler.MYSOFT, .FaturaKullaniciAdi = "mysoftsube", .FaturaSifre = "MySoft.Sube.2024"}
        Dim liste = Await _my.InvoiceGetDocumentList(sube, 7)
        Assert.True(liste.succeed)
        Assert.DoesNotContain(liste.data, Function(x) x.ettn = ettn)
        ' Waits past the two-second token life, so the next call must sign in again and still
        ' succeed.
        Await Task.Delay(2500)
        Assert.True((Await _my.InvoiceGetDocumentList(sube, 7)).succeed)
    End Function

    ''' <summary> A host that does not answer gives callers no result, not an exception. </summary>
    <Fact>
    Public Async Function UnreachableHostGivesNoResult() As Task
        ' A separate instance, so the shared client's paths stay untouched.
        Dim my As New HttpMySoft()
        For Each alan In {"_kabulPath", "_invoiceGetDocumentListPath"}
            ' Points two private paths at a local port where the calls cannot connect.
            GetType(HttpMySoft).GetField(alan, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(my, "https://127.0.0.1:1/")
        Next
        Assert.Null(Await my.Kabul(_g, Guid.NewGuid.ToString))
        Assert.Null(Await my.InvoiceGetDocumentList(_g, 7))
    End Function

    <Fact>
    Public Async Function WrongPasswordGivesNoResultAndALogEntry() As Task
        ' Today's error log, measured before the calls so only what they append is checked.
        Dim dosya = Path.Combine(Environment.CurrentDirectory, "Log", Sabitler.ErrorFileHarfi & Date.Now.ToString("yyyyMMdd") & ".txt")
        Dim once = If(File.Exists(dosya), File.ReadAllText(dosya).Length, 0)
        Dim yanlis As New GondericiInfo With {.Entegrator = Enumlar.Entegratorler.MYSOFT, .FaturaKullaniciAdi = "mysofttest", .FaturaSifre = "yanlis"}
        ' A new instance holds no token won with the right password, so the wrong one is really
        ' tried.
        Dim my As New HttpMySoft()
        Assert.Null(Await my.InvoiceGetStatus(yanlis, Guid.NewGuid.ToString))
        ' The synchronous customer list also gives Nothing when sign-in fails.
        Assert.Null(my.InvoiceCustomerList(yanlis))
        Assert.Contains("MYSOFT kullanici bilgilerini kontrol ediniz", File.ReadAllText(dosya).Substring(once))
    End Function
End Class
