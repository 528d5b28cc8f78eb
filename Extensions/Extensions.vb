' Shared extension helpers for the rest of the program: empty checks, conversions with fallback
' defaults, string cleanup, Turkish plate normalisation, EAN check-digit completion, fixed-width
' date parsing and JSON persistence. Most string and generic checks go through ExEmpty and
' ExNotEmpty, where Nothing, whitespace and the literal text "null" all count as empty; ExId,
' ExToArrayList, ExIsTelefonMobil, SetCheckDigitBarkod and ExFileToItem rely on that rule. Two
' module fields act as shared state: IlkTarih is the fallback date for ToDate and ToDateShort, and
' harfler is the lookup table for ExStrCharToNumber. ExToFile and ExFileToItem work as a pair over
' the same "Log" file name built from firma and id.
Imports System.Data.SqlTypes
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json

Public Module Extensions

    ''' <summary>
    ''' Built by printing SqlDateTime.MinValue and parsing the text back under the current culture,
    ''' so it falls in 1753, a year ExEmpty(Date) counts as empty; ToDate results for bad input can
    ''' therefore be tested with ExEmpty.
    ''' </summary>
    Public IlkTarih As Date = Date.Parse(SqlDateTime.MinValue.ToString)
    ''' <summary>
    ''' A letter's position in this array becomes the digits ExStrCharToNumber emits, so inserting
    ''' or reordering entries changes every encoded result.
    ''' </summary>
    Private harfler As String() = {"B", "C", "Ç", "D", "E", "F", "G", "Ğ", "H", "I", "İ", "J", "K", "L", "M", "N", "O", "Ö", "P", "R", "S", "Ş", "T", "U", "Ü", "V", "Y", "Z"}

    ''' <summary>
    ''' Not marked as an extension, so it must be called as Add(builder, x); it returns the same
    ''' builder so calls can be nested.
    ''' </summary>
    Public Function Add(value As StringBuilder, v As Object) As StringBuilder
        value.Append(v)
        Return value
    End Function


    <Extension()> Public Function Add(value As String, otherValue As String) As String
        Return value & otherValue
    End Function

    ''' <summary>
    ''' The test is a plain prefix check on the raw text with no digit cleanup: "05321234567" and
    ''' "(532) 123" give True, while "+90532..." or a leading space gives False; empty input gives
    ''' False.
    ''' </summary>
    <Extension()>
    Public Function ExIsTelefonMobil(Of T)(value As T) As Boolean
        If ExEmpty(value) Then
            Return False
        End If

        If value.ToString.StartsWith("5") OrElse value.ToString.StartsWith("05") OrElse value.ToString.StartsWith("(5") Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns the text before the first underscore, trimmed: "kod1_ad1" gives "kod1", text without
    ''' an underscore comes back unchanged, and empty input gives "".
    ''' </summary>
    <Extension()>
    Public Function ExId(value As String) As String
        If ExEmpty(value) Then Return ""
        If Not value.Contains("_") Then
            Return value
        End If

        ' kod1_ad1

        Return Split(value, "_")(0).Trim
    End Function
    ''' <summary>
    ''' Unlike ExId, this keeps every part untrimmed, including empty ones: "a__b" gives "a", "",
    ''' "b"; empty input gives an empty list and text without an underscore gives a one-item list.
    ''' </summary>
    <Extension()>
    Public Function ExToArrayList(value As String) As List(Of String)
        Dim list As New List(Of String)

        If ExEmpty(value) Then Return list
        If Not value.Contains("_") Then
            list.Add(value)
            Return list
        End If

        ' kod1_ad1
        Dim arr() As String = Split(value, "_")

        list.AddRange(arr)
        Return list
    End Function
    ''' <summary>
    ''' Removes every character for which Char.IsControl holds, wherever it appears (tabs and line
    ''' breaks included), not just at the ends; Nothing becomes "".
    ''' </summary>
    <Extension()>
    Public Function TrimControlChar(Of T)(value As T) As String
        If IsNothing(value) Then Return ""
        Dim temp As String = value.ToString
        Return New String((From c As Char In temp Where Not Char.IsControl(c)).ToArray())
    End Function
    ''' <summary>
    ''' Same filter as TrimControlChar, but Nothing stays Nothing so callers can tell missing input
    ''' from empty text.
    ''' </summary>
    <Extension()>
    Public Function TrimControlCharN(Of T)(value As T) As String
        If IsNothing(value) Then Return Nothing
        Dim temp As String = value.ToString
        Return New String((From c As Char In temp Where Not Char.IsControl(c)).ToArray())
    End Function
    ''' <summary>
    ''' Example: "tr 34 abc 123" becomes "TR34ABC123", has no letter-dash prefix, starts with TR,
    ''' and "34ABC123" matches the Turkish pattern, so the result is "34ABC123".
    ''' </summary>
    <Extension()>
    Public Function ExPlaka(plaka As String) As String
        If String.IsNullOrWhiteSpace(plaka) Then Return ""

        ' 1. Temizlik
        Dim temizPlaka As String = plaka.Replace(" ", "").ToUpperInvariant()

        ' 2. Plaka başındaki harf önekini (1-3 harf ve tire) kaldır
        Dim ilKoduPattern As String = "^([A-Z]{1,3})-"
        ' The prefix test has to run before dashes are removed, because it needs the dash to find
        ' the prefix: "D-AB123" becomes "AB123", and "TR-34ABC123" loses "TR-" here.
        Dim ilKoduMatch As Match = Regex.Match(temizPlaka, ilKoduPattern)
        If ilKoduMatch.Success Then
            temizPlaka = temizPlaka.Substring(ilKoduMatch.Length)
        End If
        ' 3. Tire varsa kaldır (ör: ABC-123)
        temizPlaka = temizPlaka.Replace("-", "")

        ' 4. TR ile başlıyorsa sil
        If temizPlaka.StartsWith("TR") Then
            ' TR is stripped only when the rest is a valid Turkish plate (province 01–81, one to
            ' three letters from A–P, R–V, Y, Z, then two to four digits), so a foreign plate that
            ' starts with TR keeps it.
            Dim trsizPlaka As String = temizPlaka.Substring(2)
            Dim trPlateRegex As String = "^(0[1-9]|[1-7][0-9]|8[01])[A-PR-VYZ]{1,3}\d{2,4}$"

            If Regex.IsMatch(trsizPlaka, trPlateRegex) Then
                temizPlaka = trsizPlaka
            End If
        End If

        Return temizPlaka
    End Function
    ''' <summary>
    ''' True means the text does not fit the Turkish pattern; blank input also counts as foreign.
    ''' Unlike ExPlaka, dashes go before the test and TR is stripped unconditionally, so
    ''' "34-ABC-123" gives False.
    ''' </summary>
    <Extension()>
    Public Function ExIsYabanciPlaka(plaka As String) As Boolean
        ' Null veya boş
        If String.IsNullOrWhiteSpace(plaka) Then Return True

        ' 1. Temizle
        Dim temizPlaka As String = plaka.Replace(" ", "").Replace("-", "").ToUpperInvariant()

        ' 2. TR ile başlıyorsa sıyır
        If temizPlaka.StartsWith("TR") Then
            temizPlaka = temizPlaka.Substring(2)
        End If

        ' 3. Regex: 01-81 arası il kodu + geçerli harf alanı + 2-4 rakam
        Dim trPlateRegex As String = "^(0[1-9]|[1-7][0-9]|8[01])[A-PR-VYZ]{1,3}\d{2,4}$"

        'true dönerse yabanci plaka demektir. tersine durumdada turkiye sinirları icindeki  plakayı belirtir
        Return Not Regex.IsMatch(temizPlaka, trPlateRegex)
    End Function
    ''' <summary>
    ''' Completes an EAN-8 or EAN-13 code by adding a check digit to a cleaned digit body; 8- or
    ''' 13-digit input is treated as already complete.
    ''' </summary>
    <Extension()>
    Public Function SetCheckDigitBarkod(value As String) As String
        If ExEmpty(value) Then Throw New Exception("Bos olamaz")

        Dim str As String = value

        ' Step 1: Remove control characters and keep only digits
        Dim cleaned As String = New String((From c As Char In str Where Not Char.IsControl(c)).ToArray)
        str = cleaned
        ' Anything that is not a digit is dropped here, so "869-12 34" is handled as "8691234".
        cleaned = New String((From c As Char In str Where Char.IsDigit(c)).ToArray)
        ' Step 2: Determine the barcode format
        Dim resultBarkod As String


        ' Eight or thirteen digits are returned as they are; no check digit is computed or
        ' compared for them.
        If [In](cleaned.Length, {8, 13}) Then
            Return cleaned
        End If
        Dim targetLength As Integer
        ' Up to 7 digits are right-padded with zeros to a 7-digit EAN-8 body, and 9 to 12 digits
        ' to a 12-digit EAN-13 body; longer input is cut to its first 12 digits. Input with no digits at all becomes "0000000" and ends as
        ' "00000000".
        If cleaned.Length <= 8 Then
            targetLength = 8
            ' If length is less than 7, pad the codes to 7 digits
            If cleaned.Length < 7 Then cleaned = cleaned.PadRight(7, "0")

        Else
            targetLength = 13
            ' If length is less than 12, pad the codes to 12 digits
            If cleaned.Length < 12 Then cleaned = cleaned.PadRight(12, "0")

        End If

        ' Truncate if length is greater than 12
        If cleaned.Length > 12 Then cleaned = Mid(cleaned, 1, 12)

        ' Step 3: Compute the check digit
        Dim sum As Long = 0
        Dim oddWeight As Long
        Dim evenWeight As Long
        Dim useOddWeight As Boolean

        ' Digits are weighted from the rightmost one, and in both formats that digit gets 3, then
        ' 1, 3, and so on. EAN-8 reaches this by starting on oddWeight 3, EAN-13 by starting on
        ' evenWeight 3.
        If targetLength = 8 Then
            ' Digit weights and count check for EAN-8
            If cleaned.Length <> 7 Then Throw New Exception("Bos olamaz")
            oddWeight = 3
            evenWeight = 1
            useOddWeight = True
        ElseIf targetLength = 13 Then
            ' Digit weights and count check for EAN-13
            If cleaned.Length <> 12 Then Throw New Exception("Bos olamaz")
            oddWeight = 1
            evenWeight = 3
            useOddWeight = False
        Else
            Throw New Exception
        End If

        Dim remainder As Long

        ' At this point cleaned holds only Char.IsDigit characters, at most 12 of them; TryParse
        ' is the last check before each character goes through Long.Parse.
        If Long.TryParse(cleaned, 0) Then

            For Each digit In cleaned.Reverse
                Dim digitAsNumber As Long = 0

                If useOddWeight Then
                    digitAsNumber = Long.Parse(digit)
                    sum += digitAsNumber * oddWeight
                Else
                    digitAsNumber = Long.Parse(digit)
                    sum += digitAsNumber * evenWeight
                End If
                useOddWeight = Not useOddWeight
            Next
            remainder = sum Mod 10
        Else
            Throw New Exception
        End If


        ' A remainder of 0 gives check digit 0, not 10. EAN-13 example: "400638133393" sums to 89,
        ' remainder 9, result "4006381333931". EAN-8 example: "1234567" sums to 60, result
        ' "12345670".
        If remainder = 0 Then
            resultBarkod = cleaned & "0"
        Else
            resultBarkod = cleaned & CStr(10 - remainder)
        End If

        Return resultBarkod
    End Function
    <Extension()>
    Public Function ExTrimTwoSpace(Of T)(value As T) As String
        If IsNothing(value) Then Return ""
        Return value.ToString.Replace("  ", " ").Trim
    End Function

    ''' <summary>
    ''' Removes tabs and CR-LF pairs anywhere in the text, then Trim removes any other whitespace
    ''' left at the ends.
    ''' </summary>
    <Extension()> Public Function ExReplaceTabAndEnter(Of T)(value As T) As String
        If IsNothing(value) Then Return ""
        Return value.ToString.Replace(vbTab, "").Replace(vbCrLf, "").Trim
    End Function

    ''' <summary>
    ''' Uses current-culture ToUpper and ToLower, so under Turkish culture "istanbul" becomes
    ''' "İstanbul"; compare ExCapitalize, which lowercases with the invariant culture and returns
    ''' Nothing for Nothing.
    ''' </summary>
    <Extension()>
    Public Function FirstUppercase(Of T)(value As T) As String
        If IsNothing(value) OrElse value.ToString.Length = 0 Then Return ""
        Return value.ToString.Substring(0, 1).ToUpper & value.ToString.Substring(1).ToLower
    End Function
    <Extension()>
    Public Function NotNulOrEmpty(value As Hashtable) As Boolean
        Return Not IsNothing(value) AndAlso value.Count > 0
    End Function
    ''' <summary>
    ''' Compares the two as multisets by sorting both with the default comparer: {1,2,2} equals
    ''' {2,1,2}, but {1,2,2} does not equal {1,1,2}. T must be orderable by that comparer.
    ''' </summary>
    <Extension()>
    Public Function EqualList(Of T)(ByVal col1 As IEnumerable(Of T), col2 As IEnumerable(Of T)) As Boolean

        If col1 Is col2 Then Return True
        If col1 Is Nothing OrElse col2 Is Nothing Then Return False

        If col1 Is Nothing AndAlso col2 Is Nothing Then Return True

        If col1.Count <> col2.Count Then Return False
        If col1.Count = 0 AndAlso col2.Count = 0 Then Return True

        Return col1.OrderBy(Function(i) i).SequenceEqual(col2.OrderBy(Function(i) i))
    End Function

    ''' <summary>
    ''' Uses the current culture for both the date parse and the day name; non-dates give "".
    ''' ToDateDayName does the same.
    ''' </summary>
    <Extension()>
    Public Function ExToDateDayName(Of T)(value As T) As String
        If IsDate(value) Then
            Return System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.GetDayName(CDate(value.ToString).DayOfWeek)
        Else
            Return String.Empty
        End If
    End Function
    ''' <summary>
    ''' Despite the three Ys, the year has two digits: 1 June 2015 gives "150601".
    ''' </summary>
    <Extension()>
    Public Function ExToDateYYYMMDD(Of T)(value As T) As String
        If IsDate(value) Then
            Return CDate(value.ToString).ToString("yyMMdd")
        Else
            Return String.Empty
        End If
    End Function
    ''' <summary>
    ''' Membership test through Contains with the default equality, usable as x.In(8, 13); an empty
    ''' list gives False.
    ''' </summary>
    <Extension()> Public Function [In](Of T)(ByVal value As T, ByVal ParamArray collectionValues As T()) As Boolean
        Return collectionValues.Contains(value)
    End Function
    <Extension()> Public Function NotIn(Of T)(ByVal value As T, ByVal ParamArray collectionValues() As T) As Boolean
        If collectionValues.Contains(value) Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Returns the same result as [In].
    ''' </summary>
    <Extension()> Public Function [And](Of T)(ByVal value As T, ByVal ParamArray collectionValues() As T) As Boolean
        If collectionValues.Contains(value) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' True when the text of value contains the text of any listed item: "ABC123".InLike("C1", "X")
    ''' is True; an empty list gives False.
    ''' </summary>
    <Extension()> Public Function InLike(Of T)(ByVal value As T, ByVal ParamArray collectionValues As T()) As Boolean
        Return collectionValues.Any(Function(collectionValue) value.ToString.Contains(collectionValue.ToString))
    End Function
    ''' <summary>
    ''' A Boolean passes IsNumeric and prints as "True" or "False", which these cases map to 1 and
    ''' 0. Other numbers go through CInt, which rounds halves to even ("2.5" gives 2, "3.5" gives
    ''' 4).
    ''' </summary>
    <Extension()> Public Function ToInteger(Of T)(ByVal value As T, Optional ByVal defaultValue As Integer = 0) As Integer
        If IsNumeric(value) Then
            Select Case UCase(value.ToString)
                Case UCase("False")
                    Return 0
                Case UCase("True")
                    Return 1
            End Select
            Return CInt(value.ToString)
        Else
            Return defaultValue
        End If
    End Function
    <Extension()> Public Function ExEnumInt(Of T)(enumVal As T) As Int32
        Return Convert.ToInt32(enumVal)
    End Function
    ''' <summary>
    ''' defaultValue is returned only for null or empty text. Enum.Parse is case-sensitive and also
    ''' accepts numeric strings, and it throws on names it does not know.
    ''' </summary>
    <Extension()> Public Function ExStringToEnum(Of T)(ByVal value As String, defaultValue As T) As T

        If String.IsNullOrEmpty(value) Then Return defaultValue

        Dim result As T
        result = CType([Enum].Parse(GetType(T), value), T)
        If Not IsNothing(result) Then Return result

        Return defaultValue
    End Function
    ''' <summary>
    ''' Enum.GetName returns Nothing for values with no named member, such as combined flag values.
    ''' </summary>
    <Extension()> Public Function ExEnumString(enumVal As [Enum]) As String
        Return [Enum].GetName(enumVal.GetType(), enumVal)
    End Function

    ''' <summary>
    ''' The literal "null" counts as empty so that text from JSON or SQL dumps is treated like
    ''' Nothing; the match is case-sensitive, so "NULL" is not empty.
    ''' </summary>
    <Extension()>
    Public Function ExNotEmpty(Of T)(value As T) As Boolean
        If IsNothing(value) Then Return False
        If value.ToString = "null" Then Return False
        Return Not String.IsNullOrWhiteSpace(value.ToString)
    End Function

    <Extension()>
    Public Function ExEmpty(value As DataTable) As Boolean
        If IsNothing(value) Then Return True
        Return value.Rows.Count <= 0
    End Function

    ''' <summary>
    ''' Two empty values are never equal here; otherwise the comparison is ordinal and
    ''' case-sensitive after trimming both sides, so " a " equals "a".
    ''' </summary>
    <Extension()>
    Public Function ExEquals(value As String, other As String) As Boolean
        If ExNotEmpty(value) AndAlso ExNotEmpty(other) Then Return value.Trim = other.Trim
        Return False

    End Function
    ''' <summary>
    ''' Generic counterpart of ExNotEmpty. The DataTable and Date overloads take priority for those
    ''' types, so a Date never reaches this text-based check.
    ''' </summary>
    <Extension()>
    Public Function ExEmpty(Of T)(value As T) As Boolean
        If IsNothing(value) Then Return True
        If value.ToString = "null" Then Return True
        Return String.IsNullOrWhiteSpace(value.ToString)
    End Function

    ''' <summary>
    ''' Digits are copied through; any other character is replaced by its index in harfler, and
    ''' characters not in the table give 0. "B12" gives "012", and "Ş5" gives "215" because Ş sits
    ''' at index 21, so output can be longer than input.
    ''' </summary>
    <Extension()>
    Public Function ExStrCharToNumber(value As String) As String
        Dim result As String = ""
        For Each harf As Char In value
            If Char.IsDigit(harf) Then
                result = result & harf
                Continue For
            End If
            Dim index = harfler.ToList().IndexOf(harf.ToString())
            If index = -1 Then
                index = 0
            End If
            result = result & index.ToString()
        Next

        Return result
    End Function

    ''' <summary>
    ''' Nothing and "" both map to the same key, "=S".
    ''' </summary>
    <Extension>
    Public Function ExCacheKeyString(Of T)(value As T) As String
        If IsNothing(value) Then Return "=S"
        Return value.ToString & "=S"
    End Function

    <Extension>
    Public Function ExIsZero(value As Integer) As Boolean
        If IsNothing(value) Then Return True
        Return value = 0
    End Function

    <Extension>
    Public Function ExIsZero(value As Long) As Boolean
        If IsNothing(value) Then Return True
        Return value = 0
    End Function

    ''' <summary>
    ''' The path is relative to the working directory: firma "A" and id "7" write Log\A-7.json. An
    ''' existing file is never overwritten, so the first snapshot wins. Exceptions from serialising
    ''' or writing are caught and discarded, and the call returns normally either way.
    ''' </summary>
    <Extension>
    Public Sub ExToFile(Of T)(value As T, id As String, firma As String)
        Try
            Dim json As String = JsonConvert.SerializeObject(value)
            Dim filename = IO.Path.Combine("Log", firma & "-" & id & ".json")
            If Not System.IO.File.Exists(filename) Then
                System.IO.File.WriteAllText(filename, json)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same first-write-wins behaviour as the overload above, but at a path the caller gives.
    ''' </summary>
    <Extension>
    Public Sub ExToFile(Of T)(value As T, fileNme As String)
        Try
            Dim json As String = JsonConvert.SerializeObject(value)

            If Not System.IO.File.Exists(fileNme) Then
                System.IO.File.WriteAllText(fileNme, json)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reads back what ExToFile(id, firma) wrote; value only fixes T. Returns Nothing (the default
    ''' of T) when the file is missing or blank, when it holds the text "null" (ExNotEmpty rejects
    ''' that), or when reading or deserialising throws.
    ''' </summary>
    <Extension>
    Public Function ExFileToItem(Of T)(value As T, id As String, firma As String) As T
        Try
            Dim content As String = String.Empty
            Dim filename = IO.Path.Combine("Log", firma & "-" & id & ".json")
            If System.IO.File.Exists(filename) Then
                content = System.IO.File.ReadAllText(filename)
            End If

            If ExNotEmpty(content) Then
                Return JsonConvert.DeserializeObject(Of T)(content)
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' A default Date (year 1) and IlkTarih (year 1753) both count as empty, as does year 1601. Any
    ''' date in those years matches, not only the exact minimum.
    ''' </summary>
    <Extension>
    Public Function ExEmpty(value As Date) As Boolean
        If IsNothing(value) Then Return True
        If value.Year = 1 Then Return True
        If value.Year = 1753 Then Return True
        If value.Year = 1601 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' This and the following list, dictionary and array helpers treat Nothing and a zero count
    ''' alike; the Not… variants are their exact negation.
    ''' </summary>
    <Extension>
    Public Function ExEmptyList(Of T)(list As List(Of T)) As Boolean
        If IsNothing(list) Then Return True
        Return list.Count = 0
    End Function

    <Extension>
    Public Function ExNotEmptyList(Of T)(list As List(Of T)) As Boolean
        Return Not ExEmptyList(list)
    End Function

    <Extension>
    Public Function ExEmptyDictionary(Of T, X)(list As Dictionary(Of T, X)) As Boolean
        If IsNothing(list) Then Return True
        Return list.Count = 0
    End Function

    <Extension>
    Public Function ExNotEmptyDictionary(Of T, X)(list As Dictionary(Of T, X)) As Boolean
        Return Not ExEmptyDictionary(list)
    End Function

    ''' <summary>
    ''' Only the first table is inspected, so a DataSet whose first table is empty counts as empty
    ''' even when a later table has rows.
    ''' </summary>
    <Extension>
    Public Function ExEmptyDataSet(value As DataSet) As Boolean
        If IsNothing(value) Then Return True
        Return value.Tables.Count = 0 OrElse IsNothing(value.Tables(0)) OrElse value.Tables(0).Rows.Count = 0
    End Function

    <Extension>
    Public Function ExNotEmptyDataSet(value As DataSet) As Boolean
        Return Not ExEmptyDataSet(value)
    End Function

    ''' <summary>
    ''' Returns a new list, with each item copied through its own ICloneable.Clone; how deep that
    ''' copy goes depends on T.
    ''' </summary>
    <Extension>
    Public Function Clone(Of T As ICloneable)(listToClone As IList(Of T)) As IList(Of T)
        Return listToClone.Select(Function(item) CType(item.Clone(), T)).ToList()
    End Function

    <Extension>
    Public Function ExEmptyArray(Of T)(array As T()) As Boolean
        If IsNothing(array) Then Return True
        Return array.Count = 0
    End Function

    <Extension>
    Public Function ExNotEmptyArray(Of T)(array As T()) As Boolean
        Return Not ExEmptyArray(array)
    End Function

    ''' <summary>
    ''' Unlike the one-argument ExNotEmpty, the text "null" is returned as it is; only Nothing and
    ''' whitespace fall back to defaultValue.
    ''' </summary>
    <Extension>
    Public Function ExNotEmpty(Of T)(value As T, defaultValue As T) As T
        If IsNothing(value) Then Return defaultValue
        If Not String.IsNullOrWhiteSpace(value.ToString) Then Return value
        Return defaultValue
    End Function

    <Extension>
    Public Function ExToString(value As Object) As String
        If IsNothing(value) Then Return ""
        Return value.ToString
    End Function

    ''' <summary>
    ''' Prints in the current culture and strips separators and spaces, so the field order follows
    ''' the culture: "01.06.2015 11:00:35" gives "01062015110035".
    ''' </summary>
    <Extension>
    Public Function ExToString(value As Date) As String
        If IsNothing(value) Then Return ""
        Return value.ToString.ExTrimControlChar.Replace(".", "").Replace("/", "").Replace("-", "").Replace(":", "").Replace(" ", "")
    End Function

    <Extension>
    Public Function ExTrue(value As Boolean) As Boolean
        If IsNothing(value) Then Return False
        Return value
    End Function

    ''' <summary>
    ''' Nothing and "" come back unchanged; the first letter is uppercased with the current culture
    ''' and the rest with the invariant culture.
    ''' </summary>
    <Extension>
    Public Function ExCapitalize(value As String) As String
        If String.IsNullOrEmpty(value) Then Return value
        Return value.Substring(0, 1).ToUpper + If(value.Length > 1, value.Substring(1).ToLowerInvariant, "")
    End Function

    ''' <summary>
    ''' Mid is 1-based and returns what is available past the end: "ABCDE".ExMid(2, 3) gives "BCD",
    ''' and a start below 1 throws.
    ''' </summary>
    <Extension>
    Public Function ExMid(value As String, start As Integer, lenght As Integer) As String
        Return Mid(value, start, lenght)
    End Function

    ''' <summary>
    ''' Only these named entities are decoded after trimming; any other entity text stays as
    ''' written.
    ''' </summary>
    <Extension>
    Public Function ExDevexTurkce(value As String) As String
        Return value.Trim.Replace("&Ouml;", "Ö").Replace("&Uuml;", "Ü").Replace("&Ccedil;", "Ç").Replace("&Ouml;", "Ö").
            Replace("&uuml;", "ü").Replace("&ouml;", "ö").Replace("&ccedil;", "ç")

    End Function

    ''' <summary>
    ''' Takes the first character of each space-separated word and joins them with dots, then drops
    ''' the trailing dot: "Ali Veli" gives "A.V".
    ''' </summary>
    <Extension>
    Public Function ExIlkHarfler(value As String) As String
        If ExNotEmpty(value) Then
            Dim newContent As String = ""
            For Each txt As String In Split(value, " ")
                newContent &= Mid(txt, 1, 1) & "."
            Next
            Return newContent.Trim.TrimEnd(New Char() {"."c})
        End If
        Return ""
    End Function

    <Extension>
    Public Function IsEmpty(value As DataTable) As Boolean
        If IsNothing(value) Then Return True
        If value.Rows.Count = 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Equals compares against boxed Integer 0 and 1, so only Integer arguments take the numeric
    ''' path; a string such as "1" falls through to the text checks and gets defaultValue, while
    ''' "true" in any case gives True.
    ''' </summary>
    <Extension>
    Public Function ToBoolen(Of T)(value As T, Optional defaultValue As Boolean = False) As Boolean
        If IsNothing(value) Then Return defaultValue
        If IsNumeric(value) AndAlso (value.Equals(0) Or value.Equals(1)) Then Return CBool(value.ToString)

        If value.ToString.ToUpper.Equals("FALSE".ToUpper) Then Return False
        If value.ToString.ToUpper.Equals("TRUE".ToUpper) Then Return True
        Return defaultValue
    End Function

    ''' <summary>
    ''' IsNumeric and CDec both parse with the current culture, so under Turkish culture "1,5" gives
    ''' 1.5.
    ''' </summary>
    <Extension>
    Public Function ToDecimal(Of T)(value As T, Optional defaultValue As Decimal = 0) As Decimal
        If IsNumeric(value) Then
            Return CDec(value.ToString)
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' The two rounding helpers differ only at exact midpoints: 2.345 rounds to 2.34 here and to
    ''' 2.35 with ToRound, while 2.355 gives 2.36 with both.
    ''' </summary>
    <Extension>
    Public Function ToRoundBanker(value As Decimal, Optional digitCount As Integer = 2) As Decimal
        If IsNothing(value) OrElse IsNumeric(value) = False Then Return 0
        Return Math.Round(value, digitCount, MidpointRounding.ToEven)
    End Function

    <Extension>
    Public Function ToRound(value As Decimal, Optional digitCount As Integer = 2) As Decimal
        If IsNothing(value) OrElse IsNumeric(value) = False Then Return 0
        Return Math.Round(value, digitCount, MidpointRounding.AwayFromZero)
    End Function

    <Extension>
    Public Function ToDouble(Of T)(value As T, Optional defaultValue As Double = 0) As Double
        If IsNumeric(value) Then
            Return CDbl(value.ToString)
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Converts to hundredths: 12.34 gives 1234. Convert.ToUInt32 rounds halves to even (0.125
    ''' gives 12) and throws OverflowException for negative amounts or results above
    ''' UInt32.MaxValue.
    ''' </summary>
    <Extension>
    Public Function ExToCash(value As Decimal, Optional defaultValue As Long = 0) As UInt32
        If IsNumeric(value) Then
            Return Convert.ToUInt32(value * 100)
        End If
        Return CUInt(defaultValue)
    End Function

    ''' <summary>
    ''' Like ToInteger, CLng rounds halves to even, so "2.5" gives 2.
    ''' </summary>
    <Extension>
    Public Function ToLong(Of T)(value As T, Optional defaulValue As Long = 0) As Long
        If IsNumeric(value) Then
            Return CLng(value.ToString)
        End If
        Return defaulValue
    End Function

    ''' <summary>
    ''' Text that does not parse gives IlkTarih rather than an exception, so callers check the
    ''' result with ExEmpty.
    ''' </summary>
    <Extension> Public Function ToDate(Of T)(value As T) As Date
        If IsDate(value) Then
            Return CDate(value.ToString)
        Else
            Return IlkTarih
        End If

    End Function

    ''' <summary>
    ''' Drops the time by printing the short date and parsing it back under the current culture.
    ''' </summary>
    <Extension> Public Function ToDateShort(Of T)(value As T) As Date
        If IsDate(value) Then
            Return CDate(CDate(value.ToString).ToShortDateString)
        Else
            Return CDate(IlkTarih.ToShortDateString)
        End If

    End Function

    ''' <summary>
    ''' Apostrophes become spaces, not nothing, so the length stays the same: "O'Neil" gives "O
    ''' Neil".
    ''' </summary>
    <Extension>
    Public Function ReplaceTirnak(Of T)(ByVal value As T) As String
        If IsNothing(value) Then
            Return ""
        Else
            Return value.ToString.Replace("'", " ")
        End If
    End Function
    ' 20150601110035   
    <Extension>
    Public Function ToDateLanlemex(Of T)(ByVal value As T) As Date

        ' Reads fixed positions yyyyMMddHHmmss, and the trimmed length decides which time parts
        ' are read: 8 gives midnight, 10 adds the hour, 12 the minutes, 14 the seconds.
        ' "20150601110035" gives 1 June 2015 11:00:35, and invalid month or day values make the
        ' Date constructor throw.
        Dim uzunluk As Integer = value.ToString.Trim.Length
        If uzunluk < 8 Then Throw New ArgumentException("value uzunluğu ENAZ 8 karekter olmalı")

        Dim year As Integer = Integer.Parse(value.ToString.Substring(0, 4))
        Dim month As Integer = Integer.Parse(value.ToString.Substring(4, 2))
        Dim day As Integer = Integer.Parse(value.ToString.Substring(6, 2))

        Dim hour As Integer = If(uzunluk >= 10, Integer.Parse(value.ToString.Substring(8, 2)), 0)
        Dim minute As Integer = If(uzunluk >= 12, Integer.Parse(value.ToString.Substring(10, 2)), 0)
        Dim second As Integer = If(uzunluk >= 14, Integer.Parse(value.ToString.Substring(12, 2)), 0)
        Return New Date(year, month, day, hour, minute, second)

    End Function
    ' 20150601110035   
    <Extension>
    Public Function ExToDateFromString(value As String) As Date

        Dim uzunluk As Integer = value.ToString.Trim.Length
        ' All six fields are required here, unlike ToDateLanlemex, which accepts just the date.
        If uzunluk < 14 Then Throw New ArgumentException("value uzunluğu ENAZ 14 karekter olmalı")

        ' Characters after the fourteenth are ignored: "20150601110035999" gives the same value as
        ' "20150601110035".
        Dim year As Integer = Integer.Parse(value.ToString.Substring(0, 4))
        Dim month As Integer = Integer.Parse(value.ToString.Substring(4, 2))
        Dim day As Integer = Integer.Parse(value.ToString.Substring(6, 2))

        Dim hour As Integer = If(uzunluk >= 10, Integer.Parse(value.ToString.Substring(8, 2)), 0)
        Dim minute As Integer = If(uzunluk >= 12, Integer.Parse(value.ToString.Substring(10, 2)), 0)
        Dim second As Integer = If(uzunluk >= 14, Integer.Parse(value.ToString.Substring(12, 2)), 0)
        Return New Date(year, month, day, hour, minute, second)

    End Function

    ''' <summary>
    ''' Same result as ExToDateDayName.
    ''' </summary>
    <Extension>
    Public Function ToDateDayName(Of T)(value As T) As String
        If IsDate(value) Then
            Return System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.GetDayName(CDate(value.ToString).DayOfWeek)
        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' Same filter as TrimControlChar but with no Nothing check, so value must not be Nothing;
    ''' ExToString(Date) calls it.
    ''' </summary>
    <Extension>
    Public Function ExTrimControlChar(Of T)(ByVal value As T) As String
        Dim str As String = value.ToString

        Return New String((From c As Char In str Where Not Char.IsControl(c)).ToArray())
    End Function

    <Extension>
    Public Function ExTrim(ByVal value As String) As String
        If IsNothing(value) Then Return ""
        Return value.Trim
    End Function

    ''' <summary>
    ''' Removes only these lowercase vowels, so capitals stay: "Ankara" gives "Ankr". value must not
    ''' be Nothing.
    ''' </summary>
    <Extension()>
    Public Function ExTrimSesliKarekter(Of T)(value As T) As String

        Return value.ToString.Replace("a", "").Replace("e", "").Replace("i", "").Replace("ı", "").Replace("u", "").Replace("o", "").Replace("ü", "").Replace("ö", "")
    End Function

    ''' <summary>
    ''' Despite its name, this overload is a membership test identical to [In] and returns a
    ''' Boolean.
    ''' </summary>
    <Extension> Public Function ToInteger(Of T)(ByVal value As T, ByVal ParamArray collectionValues() As T) As Boolean
        Return collectionValues.Contains(value)
    End Function
    ''' <summary>
    ''' The result always starts with a space, so it can be appended directly to a message; Nothing
    ''' gives a single space.
    ''' </summary>
    <Extension>
    Public Function ExHastableToString(value As Hashtable) As String
        If IsNothing(value) Then Return " "
        Return " " & JsonConvert.SerializeObject(value)
    End Function

    ''' <summary>
    ''' G29 removes trailing zeros, so 1.500 gives "1.5" (with the current culture's decimal
    ''' separator).
    ''' </summary>
    <Extension> Public Function ExDecimalToString(ByVal value As Decimal) As String
        If IsNothing(value) Then Return ""
        Return value.ToString("G29")

    End Function
    ''' <summary>
    ''' DataTable nesnesini JavaScriptSerializer ile stringe donusturur
    ''' </summary>
    Public Function ExSerializeToJSon(dt As DataTable) As String

        ' Each row becomes a dictionary keyed by column name, and the list serialises as a JSON
        ' array of objects: a table with columns Id and Ad and one row gives [{"Id":1,"Ad":"x"}].
        ' JavaScriptSerializer enforces its MaxJsonLength, so very large tables throw.
        Dim serializer As New JavaScriptSerializer()
        Dim rows As New List(Of Dictionary(Of String, Object))()
        dt.Rows.Cast(Of DataRow)().ToList().ForEach(Function(dataRow)
                                                        Dim colValues As New Dictionary(Of String, Object)()
                                                        dt.Columns.Cast(Of DataColumn).ToList().ForEach(Function(column)
                                                                                                            colValues.Add(column.ColumnName, dataRow(column))
                                                                                                        End Function)
                                                        rows.Add(colValues)
                                                    End Function)
        Return serializer.Serialize(rows)
    End Function

End Module
