Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Utility

''' <summary>
''' Brimezo jobs against the site named by the brimezo app setting. Orders are placed there as a
''' customer would, and the customer side shows what the store side sent.
''' </summary>
Public Class BrimezoTests
    Inherits TestBase

    ''' <summary>
    ''' Shared login settings that every test reads from the same object, so a test that changes one
    ''' of its fields puts it back in Finally.
    ''' </summary>
    Private Shared ReadOnly Property Bilgi As LooginInfo = LoginModel.GetInstance.LoginInfo

    ''' <summary>
    ''' With no body the path is fetched by GET; otherwise the body goes out as a JSON POST. Either
    ''' reply is parsed as JSON, and an error status throws a WebException from WebClient.
    ''' </summary>
    Private Shared Function Site(yol As String, Optional govde As Object = Nothing) As JToken
        Using w As New WebClient With {.Encoding = Encoding.UTF8}
            If govde Is Nothing Then Return JToken.Parse(w.DownloadString("https://" & Bilgi.u & yol))
            w.Headers(HttpRequestHeader.ContentType) = "application/json"
            Return JToken.Parse(w.UploadString("https://" & Bilgi.u & yol, JsonConvert.SerializeObject(govde)))
        End Using
    End Function

    ''' <summary>
    ''' Places one order as a customer would and returns the orderId the site answers with; its
    ''' prices fix the totals checked below.
    ''' </summary>
    Private Shared Function SiparisVer() As Long
        Return Site("/api/siparis", New With {
            .storeId = Bilgi.s, .customerName = "Ayşe Yılmaz", .customerPhone = "05321234567", .paymentType = 2,
            .city = "Ankara", .region = "Çankaya", .address = "Gül Sk.", .addressBuildingNumberName = "5",
            .addressFloorNumber = "2", .addressDoorNumber = "", .addressDescription = "Eczane yanı",
            .deliveryTimeRangeBegin = New Date(2024, 5, 6, 12, 0, 0), .deliveryFee = 10D, .orderNote = "Zili çalmayın",
            .Products = {New With {.barkod = "8690000000017", .adi = "Lahmacun", .miktar = 2D, .fiyat = 15.25D,
                .musteriNotu = "Acılı", .notlar = {New With {.notId = 3, .adi = "Ekstra limon", .miktar = 1D, .fiyat = 1.5D}},
                .birlikteSatilanlar = {New With {.barkod = "8690000000024", .adi = "Ayran", .miktar = 1D, .fiyat = 7.5D}}}}
        })("orderId")
    End Function

    <Fact>
    Public Async Function PendingOrdersWithTheirLines() As Task
        Dim id = SiparisVer()
        ' Init is awaited first, as Execute does before each send.
        Await BiLogin.GetInstance.Init()
        Dim orders As New OrdersBrimezo
        Assert.True(Await orders.GetOrders())

        ' Single fails if the new order is missing from the pending list or is listed twice.
        Dim o = orders.Siparisler.Single(Function(x) x.orderId = id)
        Assert.Equal({"Ayşe Yılmaz", "Yeni", "Zili çalmayın"}, {o.customerName, o.statusName, o.orderNote})
        ' 2 × 15.25 = 30.5, plus the 1.5 note and the 7.5 side product, plus the 10 delivery fee,
        ' gives 49.5.
        Assert.Equal(49.5D, o.orderTotal)
        Assert.Equal(New Date(2024, 5, 6, 12, 0, 0), o.deliveryTimeRangeBegin)
        ' Street, building number, floor and description come before district and city; the empty
        ' door number adds no part.
        Assert.Equal("Gül Sk. No :5 Kat :2 Tarif :Eczane yanı Çankaya / Ankara", o.GetAddres())

        ' Products is read only after GetRows has fetched the lines.
        Assert.True(Await o.GetRows())
        Dim row = o.Products.Single()
        Assert.Equal({"Lahmacun", "Acılı"}, {row.adi, row.musteriNotu})
        ' The line's 32 is 2 × 15.25 = 30.5 plus its 1.5 of notes; the side product is not in it.
        Assert.Equal({32D, 1.5D}, {row.tutar, row.notlarToplam})
        Assert.Equal("Ekstra limon", row.notlar.Single().adi)
        Assert.Equal("Ayran", row.birlikteSatilanlar.Single().adi)
    End Function

    <Fact>
    Public Async Function RefusedLoginGivesNoOrders() As Task
        Dim parola = Bilgi.p
        Try
            Bilgi.p = "yanlis"
            ' Clearing Login makes the next call log in again with the wrong password.
            BiLogin.GetInstance.Login = Nothing
            Assert.False(Await New OrdersBrimezo().GetOrders())
            ' A refused login leaves no Login, so SendStock stops at Execute's checks and fails
            ' without posting.
            Assert.Null(BiLogin.GetInstance.Login)
            Assert.False((Await BrimezoSend.SendStock(New List(Of BrimezoStokMiktar) From {New BrimezoStokMiktar With {.Barkod = "8690000000031"}})).Status)
        Finally
            Bilgi.p = parola
            ' Login is cleared again so later tests log in with the restored password.
            BiLogin.GetInstance.Login = Nothing
        End Try
    End Function

    <Fact>
    Public Async Function AnExpiredLoginIsRenewedAndAnErrorAnswerIsNoList() As Task
        Dim id = SiparisVer()
        Try
            Await BiLogin.GetInstance.Init()
            ' A past expiry and a stale cookie are set here, and GetOrders still succeeds, so the
            ' login must be renewed rather than reused.
            BiLogin.GetInstance.Login.until = Date.Now.AddMinutes(-1)
            BiLogin.GetInstance.Login.token = "brimezo_oturum=eski;"
            Assert.True(Await New OrdersBrimezo().GetOrders())

            ' A 404 with an empty body is neither an order list nor an order's lines.
            BiLogin.GetInstance.Login.api = Bilgi.u & "/yok"
            Assert.False(Await New OrdersBrimezo().GetOrders())
            Assert.False(Await (New BrimezoOrderInfo With {.orderId = id}).GetRows())
        Finally
            BiLogin.GetInstance.Login = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Each status reads back as its own number, except a cancel request: it is sent as 7 and the
    ''' site shows it as 1. VAZGECILDI is not covered.
    ''' </summary>
    <Theory>
    <InlineData(Enumlar.BrimezoStatus.ONAYLANDI, 2)>
    <InlineData(Enumlar.BrimezoStatus.HAZIRLANIYOR, 3)>
    <InlineData(Enumlar.BrimezoStatus.YOLDA, 4)>
    <InlineData(Enumlar.BrimezoStatus.TESLIM_EDILDI, 5)>
    <InlineData(Enumlar.BrimezoStatus.REDDEDILDI, 6)>
    <InlineData(Enumlar.BrimezoStatus.IPTAL_EDILDI, 8)>
    <InlineData(Enumlar.BrimezoStatus.IPTAL_ISTEGI_GONDERILDI, 1)>
    Public Async Function SetStatusMovesTheOrder(durum As Enumlar.BrimezoStatus, beklenen As Integer) As Task
        Dim id = SiparisVer()
        Await BiLogin.GetInstance.Init()
        Await BrimezoStatus.GetInstance.SetStatus(id, durum, 7, "Kurye Ali", "Malzeme kalmadı")

        Dim o = Site("/api/siparis/" & id)
        Assert.Equal(beklenen, o.Value(Of Integer)("status"))
        ' Only a refusal stores the reason text; every other status leaves notes null.
        Assert.Equal(If(durum = Enumlar.BrimezoStatus.REDDEDILDI, "Malzeme kalmadı", Nothing), o.Value(Of String)("notes"))
    End Function

    <Fact>
    Public Async Function BusyLevelIsRecorded() As Task
        Await BiLogin.GetInstance.Init()
        ' The busy level 3 must read back as the store's yogunluk.
        Assert.True(Await BrimezoStatus.GetInstance.ChangeStatus(3))
        Assert.Equal(3, Site("/api/magaza/" & Bilgi.s).Value(Of Integer)("yogunluk"))
    End Function

    <Fact>
    Public Async Function ProductsAndStockAreStored() As Task
        Await BiLogin.GetInstance.Init()
        Dim urun = Await BrimezoSend.SendProduct(New List(Of BrimezoUrun) From {
            New BrimezoUrun With {.Barkod = "8690000000031", .Adi = "Künefe", .Birimi = "ADET", .Fiyati = 85.5D, .Kdv = 10D}})
        Dim stok = Await BrimezoSend.SendStock(New List(Of BrimezoStokMiktar) From {
            New BrimezoStokMiktar With {.Barkod = "8690000000031", .Miktar = 14.5}})
        ' And evaluates both results, and the joined messages explain whichever call failed.
        Assert.True(urun.Status And stok.Status, urun.ErrorMessage & stok.ErrorMessage)

        Dim u = Site("/api/magaza/" & Bilgi.s)("urunler").Single(Function(x) x.Value(Of String)("Barkod") = "8690000000031")
        Assert.Equal("Künefe", u.Value(Of String)("Adi"))
        ' The decimal price 85.5 and the stock 14.5 must round-trip unchanged.
        Assert.Equal({85.5D, 14.5D}, {u.Value(Of Decimal)("Fiyati"), u.Value(Of Decimal)("Miktar")})

        ' An empty list and Nothing both fail before any login or post.
        Assert.False((Await BrimezoSend.SendProduct(New List(Of BrimezoUrun))).Status)
        Assert.False((Await BrimezoSend.SendStock(Nothing)).Status)

        ' With no login held, each call logs in first.
        BiLogin.GetInstance.Login = Nothing
        Assert.True((Await BrimezoSend.SendProduct(New List(Of BrimezoUrun) From {New BrimezoUrun With {.Barkod = "8690000000048", .Adi = "Baklava"}})).Status)
        BiLogin.GetInstance.Login = Nothing
        Assert.True((Await BrimezoSend.SendStock(New List(Of BrimezoStokMiktar) From {New BrimezoStokMiktar With {.Barkod = "8690000000048", .Miktar = 3}})).Status)
        Dim id = SiparisVer()
        BiLogin.GetInstance.Login = Nothing
        ' SetStatus likewise logs in when Login is Nothing; 2 is ONAYLANDI's number.
        Await BrimezoStatus.GetInstance.SetStatus(id, Enumlar.BrimezoStatus.ONAYLANDI)
        Assert.Equal(2, Site("/api/siparis/" & id).Value(Of Integer)("status"))
    End Function
End Class
