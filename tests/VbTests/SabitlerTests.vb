Imports Utility

''' <summary>
''' Checks Sabitler's identity-number checks and XML text cleaner, and the Conv helpers, under the
''' culture TestBase sets. The theories list the rejected inputs: a changed last digit, wrong
''' length, letters, a leading sign, a trailing dot and all zeros.
''' </summary>
Public Class SabitlerTests
    Inherits TestBase

    <Fact>
    Public Sub ChecksIdsCleansTextAndConverts()
        Assert.True(Sabitler.Tcn("10000000146"))
        Assert.True(Sabitler.Vkn("1234567890"))
        ' ClearText upper-cases with Turkish rules (ş to Ş, i to İ), drops quotes and "!", and
        ' keeps the dot by default.
        Assert.Equal("ŞİŞE 1.5 LT", Sabitler.ClearText("şişe 1.5 'lt'!"))
        Assert.Equal(12.5D, Conv.CDec_("12.5"))
        Assert.Equal(#3/15/2024#, Conv.StringToDate("20240315"))
        ' The text is read as day.month.year, and the time is dropped when it is written back as
        ' yyyyMMdd.
        Assert.Equal("20240315", Conv.CDateToString_("15.03.2024 10:30:00"))
    End Sub

    <Theory>
    <InlineData("10000000147", False)>
    <InlineData("1000000014", False)>
    <InlineData("1000000014a", False)>
    <InlineData("+1000000014", False)>
    <InlineData("1000000014.", False)>
    <InlineData("00000000000", False)>
    Public Sub TcknCheckDigits(tc As String, gecerli As Boolean)
        Assert.Equal(gecerli, Sabitler.Tcn(tc))
    End Sub

    <Theory>
    <InlineData("0000000001", True)>
    <InlineData("1234567891", False)>
    <InlineData("123456789", False)>
    <InlineData("12345678A0", False)>
    <InlineData("+000000001", False)>
    Public Sub VknCheckDigit(vn As String, gecerli As Boolean)
        Assert.Equal(gecerli, Sabitler.Vkn(vn))
    End Sub

    <Theory>
    <InlineData("a&b<c>?", False, "ABC")>
    <InlineData("1.5 kg", True, "15 KG")>
    <InlineData("a" & vbCrLf & "b", False, "A B")>
    <InlineData("   ", False, "")>
    Public Sub ClearTextDropsWhatXmlCannotTake(kod As String, nokta As Boolean, beklenen As String)
        Assert.Equal(beklenen, Sabitler.ClearText(kod, nokta))
    End Sub

    <Fact>
    Public Sub ConversionRules()
        Assert.Equal(1, Conv.CInt_(True))
        Assert.Equal(2, Conv.CInt_("2.5"))
        ' The second argument is the value returned when conversion fails, as with "x" and Nothing
        ' here.
        Assert.Equal(9, Conv.CInt_("x", 9))
        Assert.Equal(9, Conv.CInt_(Nothing, 9))
        Assert.True(Conv.CBool_("1"))
        Assert.True(Conv.CBool_("TRUE"))
        Assert.True(Conv.CBool_(2, True))
        ' Unreadable date text yields Util.IlkTarih instead of throwing.
        Assert.Equal(Util.IlkTarih, Conv.CDate_("x"))
        ' CDateShort_ keeps only the date part, so 10:30 is dropped.
        Assert.Equal(#3/15/2024#, Conv.CDateShort_("15.03.2024 10:30"))
        Assert.Equal("", Conv.CDateToString_(""))
    End Sub
End Class
