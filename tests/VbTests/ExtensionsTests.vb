Imports System.IO
Imports Extensions

''' <summary>
''' Pins the Extensions string, number, date and file helpers to fixed inputs and the exact outputs
''' they must give.
''' </summary>
Public Class ExtensionsTests
    Inherits TestBase

    <Fact>
    Public Sub TextAndCodeHelpers()
        ' Letters are uppercased and spaces and dashes removed. A separate TR prefix is dropped,
        ' so "tr 34 abc-123" becomes "34ABC123".
        Assert.Equal("34ABC123", "tr 34 abc-123".ExPlaka)
        Assert.False("TR 34 ABC 123".ExIsYabanciPlaka)
        ' A 12-digit code gains an EAN-13 check digit. Weights 3 and 1 alternate from the right,
        ' the weighted sum is 89, and 10 minus its last digit 9 gives 1.
        Assert.Equal("4006381333931", "400638133393".SetCheckDigitBarkod)
        Assert.True("0532 111 22 33".ExIsTelefonMobil)
        Assert.Equal("kod1", "kod1 _ad1".ExId)
        Assert.Equal("127", "CZ".ExStrCharToNumber)
        ' Tab and CR LF are removed first. Then the leading space is trimmed and the double space
        ' becomes one.
        Assert.Equal("a b", (" a  b" & vbCrLf & vbTab).ExReplaceTabAndEnter.ExTrimTwoSpace)
        Assert.Equal("İstanbul", "iSTANBUL".FirstUppercase)
        Assert.Equal("A.V", "Ali Veli".ExIlkHarfler)
    End Sub

    ''' <summary>
    ''' Domestic plates lose a TR prefix and their separators. A leading 82, the letter Q, a non-TR
    ''' prefix or blank input all count as foreign, and blank input cleans to an empty string.
    ''' </summary>
    <Theory>
    <InlineData("34 ABC 123", "34ABC123", False)>
    <InlineData("TR-06-AB-1234", "06AB1234", False)>
    <InlineData("D-AB123", "AB123", True)>
    <InlineData("TRX 123", "TRX123", True)>
    <InlineData("82 AB 123", "82AB123", True)>
    <InlineData("34 QA 123", "34QA123", True)>
    <InlineData(" ", "", True)>
    Public Sub PlatesAreCleanedAndForeignOnesTold(plaka As String, temiz As String, yabanci As Boolean)
        Assert.Equal(temiz, plaka.ExPlaka)
        Assert.Equal(yabanci, plaka.ExIsYabanciPlaka)
    End Sub

    ''' <summary>
    ''' Non-digits are dropped first. Short codes are then padded with zeros on the right to 7 or 12
    ''' digits before the check digit is added: "12345" becomes "1234500", whose weighted sum 33
    ''' gives 7. A 13-digit input comes back unchanged.
    ''' </summary>
    <Theory>
    <InlineData("7351353", "73513537")>
    <InlineData("12345", "12345007")>
    <InlineData("123456789", "1234567890005")>
    <InlineData("ab 7351-353", "73513537")>
    <InlineData("4006381333932", "4006381333932")>
    Public Sub BarcodeGetsItsCheckDigit(barkod As String, beklenen As String)
        Assert.Equal(beklenen, barkod.SetCheckDigitBarkod)
    End Sub

    <Fact>
    Public Sub EmptyBarcodeThrows()
        ' Empty input must throw rather than return a code.
        Assert.Throws(Of Exception)(Function() "".SetCheckDigitBarkod)
    End Sub

    ''' <summary>
    ''' Ten or eleven digits, with or without brackets and spaces, count as mobile. A +90 country
    ''' code or Nothing gives False.
    ''' </summary>
    <Theory>
    <InlineData("5321112233", True)>
    <InlineData("(532) 111 22 33", True)>
    <InlineData("+905321112233", False)>
    <InlineData(Nothing, False)>
    Public Sub MobilePhonesAreToldByTheirPrefix(tel As String, mobil As Boolean)
        Assert.Equal(mobil, tel.ExIsTelefonMobil)
    End Sub

    <Fact>
    Public Sub IdsLettersAndTrimming()
        Assert.Equal(" a ", " a ".ExId)
        ' Splitting is on a single underscore, so a doubled one yields an empty item between its
        ' neighbours.
        Assert.Equal({"a", "", "b"}, "a__b".ExToArrayList.ToArray)
        Assert.Equal("0102", "B1AÇ".ExStrCharToNumber)
        ' Each double space becomes one in a single pass, so four spaces leave two.
        Assert.Equal("a  b", "a    b".ExTrimTwoSpace)
        Assert.Equal("ab", ("a" & vbTab & "b" & ChrW(0)).TrimControlChar)
        ' Tabs and CR LF pairs are removed, but a lone LF stays.
        Assert.Equal("a" & vbLf & "b", ("a" & vbLf & vbTab & "b" & vbCrLf).ExReplaceTabAndEnter)
        Assert.Null(CType(Nothing, String).TrimControlCharN)
    End Sub

    <Fact>
    Public Sub ConversionsAndEmptinessChecks()
        ' Decimal text uses a dot as separator. Unparsable integer text falls back to the given
        ' default. Day.month.year text reads as a date, and unreadable text gives IlkTarih.
        Assert.Equal(12.5D, "12.5".ToDecimal)
        Assert.Equal(42, "42".ToInteger)
        Assert.Equal(7, "abc".ToInteger(7))
        Assert.True(1.ToBoolen)
        Assert.Equal(#3/15/2024#, "15.03.2024".ToDate)
        Assert.Equal(Extensions.IlkTarih, "x".ToDate)
        Assert.True("null".ExEmpty)
        Assert.True(" x ".ExNotEmpty)
        Assert.True(New List(Of Integer)().ExEmptyList)
        Assert.True(New Date().ExEmpty)
    End Sub

    <Fact>
    Public Sub ConversionRules()
        ' The string "1" is not true while the number 1 is. 12.345 as cash becomes 1234, the
        ' amount in hundredths as an unsigned whole number, so a negative amount overflows.
        Assert.Equal(1, True.ToInteger)
        Assert.Equal(2, "2.5".ToInteger)
        Assert.False("1".ToBoolen)
        Assert.True("TRUE".ToBoolen)
        Assert.True(2.ToBoolen(True))
        Assert.Equal(CUInt(1234), 12.345D.ExToCash)
        Assert.Throws(Of OverflowException)(Function() (-1D).ExToCash)
        Assert.Equal("12.5", 12.5D.ExDecimalToString)
        ' Dates are written day, month, year, hour, minute, second with no separators.
        ' ToDateLanlemex reads year first from 8 or 14 digits and throws on 7.
        Assert.Equal("15122015110035", #12/15/2015 11:00:35 AM#.ExToString)
        Assert.Equal(#6/1/2015 11:00:35 AM#, "20150601110035".ToDateLanlemex)
        Assert.Equal(#6/1/2015#, "20150601".ToDateLanlemex)
        Assert.Throws(Of ArgumentException)(Function() "2015060".ToDateLanlemex)
        Assert.Throws(Of ArgumentException)(Function() "20150601".ExToDateFromString)
        Assert.True(Extensions.IlkTarih.ExEmpty)
        Assert.False(#1/1/2024#.ExEmpty)
        ' Comparison ignores surrounding spaces, yet two empty strings are not equal.
        Assert.True(" a ".ExEquals("a"))
        Assert.False("".ExEquals(""))
    End Sub

    <Fact>
    Public Sub SavesAndLoadsAnObjectAsJsonFile()
        ' The file helpers write Log/prefix-id.json. The second save must not replace the first,
        ' and an id with no file reads back as Nothing.
        Directory.CreateDirectory("Log")
        Dim id = Guid.NewGuid.ToString
        Dim dosya = Path.Combine("Log", "firma-" & id & ".json")
        Try
            Dim kayit As New Dictionary(Of String, String) From {{"ad", "Çay"}}
            kayit.ExToFile(id, "firma")
            Dim ikinci As New Dictionary(Of String, String) From {{"ad", "Kahve"}}
            ikinci.ExToFile(id, "firma")
            Assert.True(File.Exists(dosya))
            Assert.Equal("Çay", New Dictionary(Of String, String)().ExFileToItem(id, "firma")("ad"))
            Assert.Null(New Dictionary(Of String, String)().ExFileToItem("yok", "firma"))
        Finally
            File.Delete(dosya)
        End Try
    End Sub

    <Fact>
    Public Sub WritesADataTableAsJson()
        Dim dt As New DataTable
        dt.Columns.Add("ID", GetType(Integer))
        dt.Columns.Add("AD", GetType(String))
        dt.Rows.Add(1, "Çay")
        dt.Rows.Add(2, "Su")
        ' Each row becomes one object keyed by column name, in column order.
        Assert.Equal("[{""ID"":1,""AD"":""Çay""},{""ID"":2,""AD"":""Su""}]", ExSerializeToJSon(dt))
    End Sub
End Class
