Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Text
Imports EFaturaUtil
Imports Utility

''' <summary>
''' GAI jobs against the integrator's test host. Incoming invoices are placed there as a sender's
''' integrator would deliver them; the registered users are the ones the host was given.
''' </summary>
Public Class HttpGaiTests
    Inherits TestBase

    Private Shared ReadOnly Gai As HttpGai = HttpGai.GetInstance
    Private Shared ReadOnly Hesap As New GondericiInfo With {.FaturaFirmaKodu = "gai-entegrasyon", .FaturaSifre = "Gai.2024!"}

    Private Shared Function Gelen(no As String) As String
        Dim ettn = Guid.NewGuid.ToString
        Dim ubl = <Invoice xmlns="urn:oasis:names:specification:ubl:schema:xsd:Invoice-2"
                      xmlns:cac="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"
                      xmlns:cbc="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2">
                      <cbc:ID><%= no %></cbc:ID><cbc:UUID><%= ettn %></cbc:UUID><cbc:IssueDate>2024-05-06</cbc:IssueDate>
                      <cac:AccountingSupplierParty><cac:Party><cac:PartyName><cbc:Name>GAİ ALICI TİCARET A.Ş.</cbc:Name></cac:PartyName></cac:Party></cac:AccountingSupplierParty>
                      <cac:LegalMonetaryTotal><cbc:PayableAmount currencyID="TRY">118.00</cbc:PayableAmount></cac:LegalMonetaryTotal>
                  </Invoice>
        Using w As New WebClient With {.Encoding = Encoding.UTF8}
            w.UploadString("https://integration-test.gai.com.tr/stub/incoming", ubl.ToString)
        End Using
        Return ettn
    End Function

    <Fact>
    Public Async Function J30_IncomingInvoicesAreListedAnsweredAndMarkedRead() As Task
        Dim a = Gelen("GAI2024000000001"), b = Gelen("GAI2024000000002")
        Dim liste = Await Gai.GetInvoiceListAsync(Hesap)
        Dim fa = liste.data.Single(Function(x) x.ettn = a)
        Assert.Equal({"GAI2024000000001", "YENI", "GAİ ALICI TİCARET A.Ş."}, {fa.docNo, fa.docStatus, fa.accountName})
        Assert.Equal(118.0, fa.payableAmount)

        Assert.True((Await Gai.Kabul(Hesap, a)).IsSuccess)
        Assert.True((Await Gai.Red(Hesap, b)).IsSuccess)
        liste = Await Gai.GetInvoiceListAsync(Hesap)
        Assert.Equal({"KABUL", "RED"}, {a, b}.Select(Function(e) liste.data.Single(Function(x) x.ettn = e).docStatus))

        Dim okundu = Await Gai.SetInvoiceSaveDate(Hesap, New GaiRequestInvoiceSaveData With {.ettnList = New List(Of String) From {a, b}, .isRead = True})
        Assert.True(okundu.IsSuccess)
        Assert.DoesNotContain((Await Gai.GetInvoiceListAsync(Hesap)).data, Function(x) x.ettn = a OrElse x.ettn = b)

        Dim ubl = Await Gai.InvoiceGet(Hesap, a, "", True)
        Assert.Contains("<cbc:ID>GAI2024000000001</cbc:ID>", Encoding.UTF8.GetString(Convert.FromBase64String(ubl.data)))
        Dim pdf = Await Gai.InvoiceGetPdf(Hesap, a, True)
        Assert.StartsWith("%PDF", Encoding.ASCII.GetString(Convert.FromBase64String(pdf.data)))
    End Function

    <Fact>
    Public Async Function J30_RegisteredUsers() As Task
        Assert.True(Await Gai.HasCustomerInvoice(Hesap, "4445556667"))
        Assert.False(Await Gai.HasCustomerInvoice(Hesap, "1111111111"))
        Assert.True(Await Gai.HasCustomerDespatchAsync(Hesap, "4445556667"))
        Assert.False(Await Gai.HasCustomerDespatchAsync(Hesap, "12345678901"))
        Assert.Equal("GAİ ALICI TİCARET A.Ş.", Await Gai.GetCustomerInvoice(Hesap, "4445556667"))

        For i = 1 To 2
            Dim m = (Await Gai.CustomerListAsync(Hesap)).Single(Function(x) x.TaxPersonelId = "12345678901")
            Assert.Equal({"AHMET YILMAZ", "Kisi", "urn:mail:defaultpk@ahmetyilmaz.com.tr"}, {m.Name, m.Type, m.Aliass})
            Assert.Equal(New Date(2022, 1, 10, 9, 0, 0), m.FirstCreationTime)
            Assert.True(m.IsExist)
        Next
        Assert.Empty(Directory.GetFiles(Path.Combine(EBelgeConsts.GetInstance.Klasor, "Temp")))
    End Function

    <Fact>
    Public Async Function J30_WrongPasswordGivesNoResultAndALogEntry() As Task
        GetType(HttpGai).GetField("_token", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Gai, Nothing)
        Dim yanlis As New GondericiInfo With {.FaturaFirmaKodu = "gai-entegrasyon", .FaturaSifre = "yanlis"}
        Assert.Null(Await Gai.InvoiceGetStatus(yanlis, New List(Of String) From {Guid.NewGuid.ToString}))
        Dim log = File.ReadAllText(Path.Combine(Environment.CurrentDirectory, "Log", Sabitler.ErrorFileHarfi & Date.Now.ToString("yyyyMMdd") & ".txt"))
        Assert.Contains("GAI kullanici bilgilerini kontrol ediniz{", log)
    End Function
End Class
