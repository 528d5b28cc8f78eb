' Generic extension helpers that turn any value into an integer, decimal, double, long, boolean,
' date or string. Most test with IsNumeric or IsDate first and return a default instead of
' throwing. ToDateTurpak instead parses a fixed digit layout and throws on short input. The empty
' checks treat Nothing and whitespace alike, and In and LikeIn test a value against a ParamArray.
Imports System.Runtime.CompilerServices
Imports Utility

Module Extensions

	<Extension()>
	Public Function [In](Of T)(ByVal value As T, ByVal ParamArray collectionValues() As T) As Boolean
		Return collectionValues.Contains(value)
	End Function

	<Extension()>
	Public Function LikeIn(Of T)(ByVal value As T, ByVal ParamArray collectionValues() As T) As Boolean
		' Matches by substring, not equality: "ABC123".LikeIn("123") is True because the text of a
		' listed value only has to occur inside the text of value.
		Return collectionValues.Any(Function(collectionValue) value.ToString.Contains(collectionValue.ToString))
	End Function

	<Extension()>
	Public Function ToInteger(Of T)(ByVal value As T, Optional ByVal defaultValue As Integer = 0) As Integer
		' IsNumeric accepts Boolean values, whose text is True or False, so those map to 1 and 0
		' before CInt. CInt rounds halves to even, so 2.5 becomes 2 and 3.5 becomes 4.
		Return If(IsNumeric(value), If(UCase(value.ToString) = UCase("False"), 0, If(UCase(value.ToString) = UCase("True"), 1, CInt(value.ToString))), defaultValue)
	End Function

	<Extension()>
	Public Function GetEnumInt(Of T)(ByVal enumVal As T) As Integer
		Return Convert.ToInt32(enumVal)
	End Function

	<Extension()>
	Public Function NotEmpty(Of T)(ByVal value As T) As Boolean
		Return If(IsNothing(value), False, Not String.IsNullOrWhiteSpace(value.ToString))
	End Function

	<Extension()>
	Public Function IsEmpty(Of T)(ByVal value As T) As Boolean
		Return If(IsNothing(value), True, String.IsNullOrWhiteSpace(value.ToString))
	End Function

	<Extension()>
	Public Function IsEmptyPhone(Of T)(ByVal value As T) As Boolean
		If (IsNothing(value)) Then Return True
		If (String.IsNullOrWhiteSpace(value.ToString)) Then Return True
		' A phone mask with no digits typed counts as empty.
		Return value.ToString.Trim.Equals("(___) ___-____")
	End Function

	<Extension()>
	Public Function ToBoolen(Of T)(ByVal value As T, Optional ByVal defaultValue As Boolean = Nothing) As Boolean
		If Not (IsNothing(value)) Then
			Return If(If(IsNumeric(value), value.Equals(0), False) Or value.Equals(1), value.ToString, If(value.ToString.ToUpper.Equals("FALSE".ToUpper), False, If(value.ToString.ToUpper.Equals("TRUE".ToUpper), True, defaultValue)))
		Else
			Return defaultValue
		End If
	End Function

	<Extension()>
	Public Function ToDecimal(Of T)(ByVal value As T, Optional ByVal defaultValue As Decimal = 0) As Decimal
		Return If(IsNumeric(value), CDec(value.ToString), defaultValue)
	End Function

	<Extension()>
	Public Function ToDouble(Of T)(ByVal value As T, Optional ByVal defaultValue As Double = 0) As Double
		Return If(IsNumeric(value), CDbl(value.ToString), defaultValue)
	End Function

	<Extension()>
	Public Function ToLong(Of T)(ByVal value As T, Optional ByVal defaulValue As Long = 0) As Long
		Return If(IsNumeric(value), CLng(value.ToString), defaulValue)
	End Function

	<Extension()>
	Public Function ToDate(Of T)(ByVal value As T) As Date
		Return If(IsDate(value), CDate(value.ToString), Util.IlkTarih)
	End Function

	<Extension()>
	Public Function ToDateShort(Of T)(ByVal value As T) As Date
		' Drops the time part by round-tripping through the current culture's short date string.
		Return If(IsDate(value), CDate(CType(value.ToString, Date).ToShortDateString), CType(Util.IlkTarih.ToShortDateString, Date))
	End Function

	<Extension()>
	Public Function ToDateTurpak(Of T)(ByVal value As T) As Date
		' Expects yyyyMMdd, optionally followed by HH, mm and ss. A 12-character value fills hour
		' and minute from positions 8 to 11 while seconds stay 0. Non-digit text makes
		' Integer.Parse throw.
		Dim len = value.ToString.Trim.Length
		If (len < 8) Then Throw New ArgumentException("value uzunluğu ENAZ 8 karekter olmalı")
		Dim yyyy = Integer.Parse(value.ToString.Substring(0, 4))
		Dim mm = Integer.Parse(value.ToString.Substring(4, 2))
		Dim dd = Integer.Parse(value.ToString.Substring(6, 2))
		Dim HH = If(len >= 10, Integer.Parse(value.ToString.Substring(8, 2)), 0)
		Dim nn = If(len >= 12, Integer.Parse(value.ToString.Substring(10, 2)), 0)
		Dim ss = If(len >= 14, Integer.Parse(value.ToString.Substring(12, 2)), 0)
		Return New Date(yyyy, mm, dd, HH, nn, ss)
	End Function

	<Extension()>
	Public Function ToDateDayName(Of T)(ByVal value As T) As String
		Return If(IsDate(value), System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.GetDayName(CType(value.ToString, Date).DayOfWeek), String.Empty)
	End Function

	<Extension()>
	Public Function TrimControlChar(Of T)(ByVal value As T) As String
		Dim newStr = value.ToString
		' Removes control characters anywhere in the string, not only at the ends.
		Return New String(newStr.Where(Function(c) Not Char.IsControl(c)).ToArray())
	End Function

End Module
