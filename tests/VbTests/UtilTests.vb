Imports Utility

''' <summary>
''' Checks Util's discount, name-splitting, letter-repeat and date helpers.
''' </summary>
Public Class UtilTests
    Inherits TestBase

    <Fact>
    Public Sub DiscountNameAndDateHelpers()
        ' Each discount applies to what the previous ones left: 10% off 100 leaves 90, then 5% of
        ' 90 is 4.5, total 14.5.
        Assert.Equal(14.5D, Util.IndirimYuzdesi("10+5"))
        ' Zero steps are dropped from the chain.
        Assert.Equal("10+5", Util.IskontoDuzenle("10+0+5"))
        ' Extra spaces are collapsed; the last word becomes LastName and the words before it
        ' FirstName.
        Dim ad = Util.ParseFullName(" Ali  Veli   Yılmaz ")
        Assert.Equal(("Ali Veli", "Yılmaz"), (ad.FirstName, ad.LastName))
        Assert.True(ad.IsValid)
        Assert.Equal(#2/28/2024#, Util.GetTaksitTarihi(2, 2024, 30))
    End Sub

    <Theory>
    <InlineData("10,5", 10.5)>
    <InlineData(" 0 ", 0)>
    <InlineData("", 0)>
    <InlineData("10+x", 10)>
    <InlineData("100+10", 100)>
    <InlineData("150+10", 160)>
    Public Sub IndirimYuzdesiAppliesEachDiscountToWhatRemains(iskonto As String, yuzde As Double)
        Assert.Equal(CDec(yuzde), Util.IndirimYuzdesi(iskonto))
    End Sub

    <Theory>
    <InlineData("Ali", False)>
    <InlineData("A Yılmaz", False)>
    <InlineData("Ali Y", False)>
    <InlineData("Ali Yılmaz", True)>
    Public Sub ANameNeedsTwoWordsOfTwoLetters(adSoyad As String, gecerli As Boolean)
        Assert.Equal(gecerli, Util.ParseFullName(adSoyad).IsValid)
    End Sub

    <Theory>
    <InlineData("a-a a", True)>
    <InlineData("Iii", False)>
    <InlineData("iİ", True)>
    <InlineData("a", False)>
    Public Sub TumHarflerAyni(ad As String, ayni As Boolean)
        Assert.Equal(ayni, Util.TumHarflerAyni(ad))
    End Sub

    <Fact>
    Public Sub DateRules()
        Assert.Equal(#3/31/2024#, Util.GetTaksitTarihi(3, 2024, 31))
        ' A day past the month's end drops to its last day, so 31 in April gives 30 April.
        Assert.Equal(#4/30/2024#, Util.GetTaksitTarihi(4, 2024, 31))
        Assert.Equal(#3/15/2024 10:30 AM#, Util.DateTimeParse("15.03.2024 10:30"))
        ' Both fall back to now; "yok" goes through text, so to the second.
        Dim once = Date.Now.AddSeconds(-1)
        Assert.InRange(Util.DateTimeParse("01.01.1700"), once, Date.Now)
        Assert.InRange(Util.DateParse("yok"), once, Date.Now)
    End Sub
End Class
