Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports EFaturaUtil
Imports Newtonsoft.Json
Imports Utility

''' <summary>
''' J29: HttpMySoft against the MySoft test host, with the sender of the stand-in's account. Incoming
''' invoices come from another taxpayer and are placed on the host as its sender would.
''' </summary>
Public Class HttpMySoftTests
    Inherits TestBase

    Private Const Host As String = "https://edocumentapitest.mysoft.com.tr"

    Private Shared Function Gonderici(Optional sifre As String = "MySoft.Test.2024") As GondericiInfo
        Return New GondericiInfo With {.Entegrator = Enumlar.Entegratorler.MYSOFT, .FaturaKullaniciAdi = "mysofttest",
            .FaturaSifre = sifre, .VergiNumarasi = "1234567801", .FaturaAlias = "urn:mail:defaultpk@mysofttest.com.tr"}
    End Function

    Private Shared Function Post(yol As String, govde As String, Optional tur As String = "application/xml") As String
        Using w As New WebClient With {.Encoding = Encoding.UTF8}
            w.Headers(HttpRequestHeader.ContentType) = tur
            Return w.UploadString(Host & yol, govde)
        End Using
    End Function

    Private Shared Function Acik(zip As Byte()) As String
        Using a As New ZipArchive(New MemoryStream(zip)), r As New StreamReader(a.Entries.Single.Open())
            Return r.ReadToEnd
        End Using
    End Function

    ''' <summary> An incoming e-invoice from another taxpayer to the account; gives its ETTN. </summary>
    Private Shared Function GelenFatura() As String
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
    Public Async Function J29_IncomingInvoicesAreListedAcceptedAndDenied() As Task
        Dim kabul = GelenFatura(), red = GelenFatura()
        Dim my = HttpMySoft.GetInstance
        Dim liste = Await my.InvoiceGetDocumentList(Gonderici, 7)
        Assert.True(liste.succeed)
        Dim d = liste.data.Single(Function(x) x.ettn = kabul)
        Assert.Equal({"TICARIFATURA", "9876543210", "Gönderildi"}, {d.profile, d.vknTckn, d.invoiceStatusText})
        Assert.Equal(118.0, d.payableAmount)

        Assert.True((Await my.Kabul(Gonderici, kabul)).data)
        Assert.True((Await my.Red(Gonderici, red)).data)
        Dim sonra = (Await my.InvoiceGetDocumentList(Gonderici, 7)).data
        Assert.Equal("Kabul edildi", sonra.Single(Function(x) x.ettn = kabul).invoiceStatusText)
        Assert.Equal("Reddedildi", sonra.Single(Function(x) x.ettn = red).invoiceStatusText)
        ' An answered invoice takes no second answer; the PDF and UBL of an incoming one come back zipped.
        Assert.False((Await my.Kabul(Gonderici, red)).succeed)
        Assert.Contains(red, Acik((Await my.InvoiceGetUbl(Gonderici, red, True)).data))
    End Function

    <Fact>
    Public Sub J29_CustomerListFollowsEveryPage()
        Dim ek = Enumerable.Range(1, 501).Select(Function(i) New With {.identifierNumber = (7000000000L + i).ToString, .gibAccountName = "Mükellef " & i}).ToList()
        Post("/stub/gibaccounts", JsonConvert.SerializeObject(ek), "application/json")
        Dim liste = HttpMySoft.GetInstance.InvoiceCustomerList(Gonderici)
        Assert.True(liste.succeed)
        Assert.Equal(0, liste.afterValue)
        Assert.True(liste.data.Count > 501)
        Assert.Empty(ek.Select(Function(x) x.identifierNumber).Except(liste.data.Select(Function(x) x.identifierNumber)))
        Assert.Equal(liste.data.Count, liste.data.Select(Function(x) x.id).Distinct.Count)
    End Sub

    <Fact>
    Public Async Function J29_WrongPasswordGivesNoResultAndALogEntry() As Task
        Dim dosya = Path.Combine(Environment.CurrentDirectory, "Log", Sabitler.ErrorFileHarfi & Date.Now.ToString("yyyyMMdd") & ".txt")
        Dim once = If(File.Exists(dosya), File.ReadAllText(dosya).Length, 0)
        Dim my As New HttpMySoft()
        Assert.Null(Await my.InvoiceGetStatus(Gonderici("yanlis"), Guid.NewGuid.ToString))
        Assert.Null(my.InvoiceCustomerList(Gonderici("yanlis")))
        Assert.Contains("MYSOFT kullanici bilgilerini kontrol ediniz", File.ReadAllText(dosya).Substring(once))
    End Function
End Class
