Imports MigrosYemek
Imports Newtonsoft.Json

''' <summary>
''' Checks how the MigrosYemek reply and request classes map to and from JSON through
''' Newtonsoft.Json. Literal replies are read into MigrosRoot, ResponseMenuProuct, StatusRestoran
''' and Response. ListClass, Status and StatusCancel are then written back out. Property names must
''' match the JSON keys exactly as spelled, including validatonErrorMessages.
''' </summary>
Public Class MigrosYemekTests
    Inherits TestBase

    <Fact>
    Public Sub ReadsReplies()
        Dim root = JsonConvert.DeserializeObject(Of MigrosRoot)("{""data"":[{""id"":1},{""id"":2}],""success"":true,""errorMessage"":null}")
        Assert.True(root.success)
        Assert.Equal(2, root.data.Count)

        Dim menu = JsonConvert.DeserializeObject(Of ResponseMenuProuct)(
            "{""data"":[{""id"":9,""menuId"":7,""productId"":42,""productName"":""Ayran"",""defaultPrimaryPrice"":15,""defaultPrimaryDiscountedPrice"":12,""status"":""ACTIVE""}],""success"":true}")
        Assert.Equal(42, menu.data(0).productId)

        ' In StatusRestoran, errorMessage is an object with errorCode and isSystemError, and
        ' validatonErrorMessages is a list of field/cause pairs. In Response both are plain
        ' strings.
        Dim store = JsonConvert.DeserializeObject(Of StatusRestoran)(
            "{""data"":{""status"":""CLOSE"",""openingTime"":""09:00""},""success"":false,""errorMessage"":{""errorCode"":""E12"",""isSystemError"":true}," &
            """validatonErrorMessages"":[{""field"":""storeId"",""cause"":""NotFound""}]}")
        Assert.Equal("CLOSE", store.data.status)
        Assert.True(store.errorMessage.isSystemError)
        Assert.Equal("storeId", store.validatonErrorMessages(0).field)

        Dim answer = JsonConvert.DeserializeObject(Of Response)("{""success"":false,""errorMessage"":""Sipariş yok"",""validatonErrorMessages"":""orderId""}")
        ' Message joins errorMessage and validatonErrorMessages, each followed by a space:
        ' "Sipariş yok" + " " + "orderId" + " ".
        Assert.Equal("Sipariş yok orderId ", answer.Message)
    End Sub

    <Fact>
    Public Sub WritesRequests()
        ' The ListClass constructor wraps the single store id in the storeIds array.
        Assert.Equal("{""storeIds"":[77]}", JsonConvert.SerializeObject(New ListClass(77)))
        ' An unset cancelReason is still written as null rather than omitted, and orderStatus
        ' carries the enum member's name as text.
        Assert.Equal("{""orderId"":1,""storeId"":77,""orderStatus"":""Approved"",""cancelReason"":null}",
                     JsonConvert.SerializeObject(New Status With {.orderId = 1, .storeId = 77, .orderStatus = StatusEnum.Approved.ToString()}))
        Assert.Equal("{""orderId"":1,""userId"":3,""notifyUser"":true,""cancelReason"":""Stok yok""}",
                     JsonConvert.SerializeObject(New StatusCancel With {.orderId = 1, .userId = 3, .notifyUser = True, .cancelReason = "Stok yok"}))
    End Sub
End Class
