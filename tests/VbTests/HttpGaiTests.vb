Imports System.IO
Imports System.Net
Imports System.Text
Imports EFaturaUtil
Imports Utility

''' <summary>
''' GAI jobs against the integrator's test host: an invoice built from a stored receipt is sent;
''' incoming invoices are placed there as a sender's integrator would deliver them; the registered
''' users are the ones the host was given.
''' </summary>
<Collection("Database")>
Public Class HttpGaiTests
    Inherits TestBase

    ''' <summary>
    ''' Shared singleton used by every test here, so any token it keeps carries from one test to the
    ''' next.
    ''' </summary>
    Private Shared ReadOnly Gai As HttpGai = HttpGai.GetInstance
    ''' <summary>
    ''' The account the test host knows. The wrong-password test reuses its code with another
    ''' password.
    ''' </summary>
    Private Shared ReadOnly Hesap As New GondericiInfo With {.FaturaFirmaKodu = "gai-entegrasyon", .FaturaSifre = "Gai.2024!"}

    ''' <summary>
    ''' Places a fresh UBL invoice with the given number as an incoming one for the account and
    ''' returns its new ETTN, so each test finds only its own documents.
    ''' </summary>
    Private Shared Function Gelen(no As String) As String
        Dim ettn = Guid.NewGuid.ToString
        Dim ubl = <Invoice xmlns="urn:oasis:names:specification:ubl:schema:xsd:Invoice-2"
                      xmlns:cac="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"
                      xmlns:cbc="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2">
                      <cbc:ID><%= no %></cbc:ID><cbc:UUID><%= ettn %></cbc:UUID><cbc:IssueDate>2024-05-06</cbc:IssueDate>
                      <cac:AccountingSupplierParty><cac:Party><cac:PartyName><cbc:Name>TEDARİKÇİ KAĞIT A.Ş.</cbc:Name></cac:PartyName></cac:Party></cac:AccountingSupplierParty>
                      <cac:LegalMonetaryTotal><cbc:PayableAmount currencyID="TRY">118.00</cbc:PayableAmount></cac:LegalMonetaryTotal>
                  </Invoice>
        Using w As New WebClient With {.Encoding = Encoding.UTF8}
            ' The XML literal's text is sent as UTF-8, so the Turkish supplier name reaches the
            ' host intact.
            w.UploadString("https://integration-test.gai.com.tr/stub/incoming", ubl.ToString)
        End Using
        Return ettn
    End Function

    <Fact>
    Public Async Function InvoiceSendThenStatusUblAndPdf() As Task
        TestDatabase.Connect()
        ' Points the stored sender profile at this integrator and then at the host's account
        ' before any sender is read.
        EBelgeVerisi.GondericiKur(Enumlar.Entegratorler.GAI)
        Execute("UPDATE EBELGE SET E_FATURA_FIRMA_KODU = @p0, E_FATURA_SIFRE = @p1", Hesap.FaturaFirmaKodu, Hesap.FaturaSifre)
        Dim fis = EBelgeVerisi.FisEkle(1)
        ' Clears the cached sender so WithFisId reads the profile just written rather than an
        ' earlier one.
        GondericiManege.SetNull()
        Dim gonderici = GondericiManege.WithFisId(fis).Gonderici
        Dim xml = New Xml(fis, "ABC", Enumlar.BelgeOlusturmaTipi.FATURA, gonderici).GetXmlFatura()

        Dim gonderim = Await Gai.InvoiceSend(gonderici, xml, "urn:mail:defaultpk@denizkirtasiye.test")
        Assert.True(gonderim.IsSuccess, gonderim.message)
        ' The host returns the document's own UUID both as id and as reference number.
        Assert.Equal({xml.Uid, xml.Uid}, {gonderim.id, gonderim.refNo})
        Dim durum = (Await Gai.InvoiceGetStatus(gonderici, New List(Of String) From {gonderim.id})).data.Single()
        Assert.Equal({xml.Uid, "GONDERILDI"}, {durum.ettn, durum.status})
        Dim ubl = Await Gai.InvoiceGet(gonderici, gonderim.id, "", False)
        ' The stored UBL comes back base64-encoded and must equal the sent XML once decoded as
        ' UTF-8.
        Assert.Equal(xml.Xml, Encoding.UTF8.GetString(Convert.FromBase64String(ubl.data)))
        Dim pdf = Await Gai.InvoiceGetPdf(gonderici, gonderim.id, False)
        ' The PDF is read as ASCII text and must hold the receipt's payable total.
        Assert.Contains("Odenecek Tutar: 300", Encoding.ASCII.GetString(Convert.FromBase64String(pdf.data)))
    End Function

    <Fact>
    Public Async Function IncomingInvoicesAreListedAnsweredAndMarkedRead() As Task
        ' Two incoming invoices: one to accept and one to reject.
        Dim a = Gelen("GAI2024000000001"), b = Gelen("GAI2024000000002")
        Dim liste = Await Gai.GetInvoiceListAsync(Hesap)
        Dim fa = liste.data.Single(Function(x) x.ettn = a)
        ' New incoming invoices are listed with status YENI and with the supplier name taken from
        ' the UBL.
        Assert.Equal({"GAI2024000000001", "YENI", "TEDARİKÇİ KAĞIT A.Ş."}, {fa.docNo, fa.docStatus, fa.accountName})
        Assert.Equal(118.0, fa.payableAmount)

        Assert.True((Await Gai.Kabul(Hesap, a)).IsSuccess)
        Assert.True((Await Gai.Red(Hesap, b)).IsSuccess)
        liste = Await Gai.GetInvoiceListAsync(Hesap)
        Assert.Equal({"KABUL", "RED"}, {a, b}.Select(Function(e) liste.data.Single(Function(x) x.ettn = e).docStatus))

        ' Marking both as read removes them from later lists. Their UBL and PDF can still be
        ' fetched with the incoming flag set.
        Dim okundu = Await Gai.SetInvoiceSaveDate(Hesap, New GaiRequestInvoiceSaveData With {.ettnList = New List(Of String) From {a, b}, .isRead = True})
        Assert.True(okundu.IsSuccess)
        Assert.DoesNotContain((Await Gai.GetInvoiceListAsync(Hesap)).data, Function(x) x.ettn = a OrElse x.ettn = b)

        Dim ubl = Await Gai.InvoiceGet(Hesap, a, "", True)
        Assert.Contains("<cbc:ID>GAI2024000000001</cbc:ID>", Encoding.UTF8.GetString(Convert.FromBase64String(ubl.data)))
        Dim pdf = Await Gai.InvoiceGetPdf(Hesap, a, True)
        Assert.StartsWith("%PDF", Encoding.ASCII.GetString(Convert.FromBase64String(pdf.data)))
    End Function

    <Fact>
    Public Async Function RegisteredUsers() As Task
        Assert.True(Await Gai.HasCustomerInvoice(Hesap, EBelgeVerisi.AliciVkn))
        Assert.False(Await Gai.HasCustomerInvoice(Hesap, "1111111111"))
        Assert.True(Await Gai.HasCustomerDespatchAsync(Hesap, EBelgeVerisi.AliciVkn))
        Assert.False(Await Gai.HasCustomerDespatchAsync(Hesap, "12345678901"))
        Assert.Equal("DENİZ KIRTASİYE LTD. ŞTİ.", Await Gai.GetCustomerInvoice(Hesap, EBelgeVerisi.AliciVkn))
        Assert.Null(Await Gai.GetCustomerInvoice(Hesap, "1111111111"))

        ' The list is asked twice and must give the same record each time.
        For i = 1 To 2
            Dim m = (Await Gai.CustomerListAsync(Hesap)).Single(Function(x) x.TaxPersonelId = "12345678901")
            Assert.Equal({"AHMET YILMAZ", "Kisi", "urn:mail:defaultpk@ahmetyilmaz.com.tr"}, {m.Name, m.Type, m.Aliass})
            Assert.Equal(New Date(2022, 1, 10, 9, 0, 0), m.FirstCreationTime)
            Assert.True(m.IsExist)
        Next
        ' The user list work must leave no files in the Temp folder under the e-document folder.
        Assert.Empty(Directory.GetFiles(Path.Combine(EBelgeConsts.GetInstance.Klasor, "Temp")))
    End Function

    <Fact>
    Public Async Function WrongPasswordGivesNoResultAndALogEntry() As Task
        ' The token the right password got is not lent to a sender with another one.
        Assert.True((Await Gai.GetInvoiceListAsync(Hesap)).status)
        ' Today's error log. Its length before the calls lets the check read only what they
        ' append.
        Dim dosya = Path.Combine(Environment.CurrentDirectory, "Log", Sabitler.ErrorFileHarfi & Date.Now.ToString("yyyyMMdd") & ".txt")
        Dim once = If(File.Exists(dosya), File.ReadAllText(dosya).Length, 0)
        Dim yanlis As New GondericiInfo With {.FaturaFirmaKodu = "gai-entegrasyon", .FaturaSifre = "yanlis"}
        ' A wrong password gives Nothing instead of throwing, and writes a log entry whose message
        ' is followed by a brace.
        Assert.Null(Await Gai.InvoiceGetStatus(yanlis, New List(Of String) From {Guid.NewGuid.ToString}))
        Assert.Contains("GAI kullanici bilgilerini kontrol ediniz{", File.ReadAllText(dosya).Substring(once))
        Assert.Null(Await Gai.GetCustomerInvoice(yanlis, EBelgeVerisi.AliciVkn))
        Assert.Null(Await Gai.CustomerListAsync(yanlis))
    End Function

    <Fact>
    Public Sub TokenServesUntilItsExpiration()
        ' A token counts as usable only while its expiration lies in the future.
        Assert.True(New JwtToken With {.expiration = Date.Now.AddHours(1)}.hasTokenTime)
        Assert.False(New JwtToken With {.expiration = Date.Now.AddHours(-3)}.hasTokenTime)
    End Sub
End Class
