Imports Getir
Imports Newtonsoft.Json

Public Class GetirTests
    Inherits TestBase

    <Fact>
    Public Sub ReadsOrderWithLocalWholeSecondDatesAndWritesAddress()
        Dim order = JsonConvert.DeserializeObject(Of GetirOrderInfo)(
            "{""id"":""o1"",""checkoutDate"":""2024-03-01T10:15:30.750Z"",""scheduledDate"":""2024-03-01T11:00:00.5Z""," &
            """restaurant"":{""id"":""r1"",""name"":""Köfteci""},""client"":{""deliveryAddress"":{""address"":""Atatürk Cd."",""aptNo"":""5""," &
            """floor"":""2"",""doorNo"":"""",""description"":""Mavi kapı""}}}")
        Dim checkout = order.checkoutDate
        ' The fraction of a second (750 ms here) is dropped, and the UTC time becomes local time
        ' with Local kind.
        Assert.Equal(New DateTime(2024, 3, 1, 10, 15, 30, DateTimeKind.Utc).ToLocalTime(), checkout)
        Assert.Equal(DateTimeKind.Local, checkout.Kind)
        Assert.Equal(New DateTime(2024, 3, 1, 11, 0, 0, DateTimeKind.Utc).ToLocalTime(), order.scheduledDate)
        Assert.Equal("Köfteci", order.restaurant.name)
        ' Address parts are joined behind "No :", "Kat :" and "Tarif :" labels, and the empty door
        ' number adds nothing.
        Assert.Equal("Atatürk Cd. No :5 Kat :2 Tarif :Mavi kapı", order.GetAddres())

        order.client.deliveryAddress = Nothing
        ' A missing delivery address gives an empty string, not an exception.
        Assert.Equal(String.Empty, order.GetAddres())
    End Sub
End Class
