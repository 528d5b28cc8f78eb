Imports Utility

''' <summary>
''' Checks how TarimBarkodu splits a scanned string into product barcode, lot, dates and serial.
''' Each field is introduced by its two-digit code: 01 product, 10 lot, 11 production date, 17
''' expiry date and 21 serial. A GS character ends the lot when another field follows. IsTarim and
''' Barkod are set only when the 13 digits after the leading 010 form a valid EAN-13.
''' </summary>
Public Class TarimBarkoduTests
    Inherits TestBase

    Private Const Gs As Char = ChrW(29)

    <Fact>
    Public Sub ReadsProductLotExpiryAndSerial()
        ' The six date digits are read as day, month, year, so 311226 gives 31 December 2026. The
        ' serial runs to the end of the text.
        Using b As New TarimBarkodu("0108691234567890" & "1012345" & Gs & "17311226" & "2199887")
            Assert.True(b.IsTarim)
            Assert.Equal(("8691234567890", "12345", "99887"), (b.Barkod, b.Lot, b.Seri))
            Assert.Equal(#12/31/2026#, b.SonKullanimTarihi)
        End Using
    End Sub

    <Fact>
    Public Sub ProductionDateComesFirstWhenGiven()
        ' Here the production date (150324, giving 15 March 2024) sits between the product and the
        ' lot.
        Dim b As New TarimBarkodu("0108691234567890" & "11150324" & "10555" & Gs & "2142")
        Assert.Equal(#3/15/2024#, b.UretimTarihi)
        Assert.Equal(("555", "42"), (b.Lot, b.Seri))
    End Sub

    <Theory>
    <InlineData("0108691234567891" & "1012345" & "2199887", False, Nothing)>
    <InlineData("0118691234567890" & "1012345" & "2199887", False, Nothing)>
    <InlineData("010869" & "2199887", False, Nothing)>
    <InlineData("0104006381333931" & "1012345" & "2199887", True, "4006381333931")>
    Public Sub OnlyAValidEan13AfterTheLeading010Counts(okunan As String, tarim As Boolean, barkod As String)
        Dim b As New TarimBarkodu(okunan)
        Assert.Equal((tarim, barkod), (b.IsTarim, b.Barkod))
    End Sub

    <Fact>
    Public Sub PcPocReadsTheProductOnly()
        ' With the second argument True only the product barcode is read; Lot and Seri stay
        ' Nothing.
        Dim b As New TarimBarkodu("0108691234567890" & "1012345" & "2199887", True)
        Assert.Equal(("8691234567890", Nothing, Nothing), (b.Barkod, b.Lot, b.Seri))
    End Sub
End Class
