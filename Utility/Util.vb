' Shared helpers for the rest of the program: path and file-name helpers, text-to-list and
' list-to-text conversion, digit filtering used by barcode parsing, discount text handling,
' tolerant date parsing, Turkish name helpers, and one routine that rewrites a database view
' through DataLayer. The date bounds and today's start and end are module fields computed once,
' from the clock and the current culture, when the module is first used, so they do not move past
' midnight in a long-running process. The only state methods share is the lazily built character
' list used by TrimSayi.
Imports System.Data.SqlTypes
Imports System.Text.RegularExpressions
Imports System.Linq
Imports System.Text
Imports System
Imports System.Globalization
Imports Extensions
Imports Sabitler

Public Module Util
    Public Const SIFIR As Char = "0"c
    ''' <summary>
    ''' Parsed back from the text of SqlDateTime.MinValue, the lowest date SQL Server's datetime
    ''' accepts, through the current culture.
    ''' </summary>
    Public IlkTarih As DateTime = DateTime.Parse(SqlDateTime.MinValue.ToString)
    Public SonTarih As DateTime = DateTime.MaxValue.AddMonths(-5)
    ''' <summary>
    ''' Built by joining the date with a time text and converting the result back to Date through
    ''' the current culture.
    ''' </summary>
    Public GunBaslangig As Date = Date.Now.Date & " 00:00:00"
    Public GunBitis As Date = Date.Now.Date & " 23:59:59.999"
    ''' <summary>
    ''' Day-first "dd.MM.yyyy" text, which converts as intended only under a culture that reads the
    ''' day first.
    ''' </summary>
    Public YilinIlkgunu As Date = "01.01." & Date.Now.Year
    Public YilinSongunu As Date = "31.12." & Date.Now.Year

    Public Function GetPath(dosyaAdi As String) As String
        Return IO.Path.Combine(Environment.CurrentDirectory, dosyaAdi)
    End Function

    Public Function GetPath(ParamArray paths() As String) As String
        Return IO.Path.Combine(paths)
    End Function

    Public Function GetDrive() As String
        ' First three characters of the working folder, e.g. "C:\" for a local drive.
        Return Mid(Environment.CurrentDirectory, 1, 3)
    End Function

    Public Function GetFileNameToPath(path As String) As String
        ' Splits only on backslash, so a path written with forward slashes comes back whole.
        Dim liste As String() = path.Split("\")
        If liste.Length > 0 Then
            Return liste(liste.Length - 1)
        Else
            Return liste(0)
        End If
    End Function

    Public Function StringToListf(Of T)(temp As String) As List(Of T)
        ' Empty input returns Nothing, not an empty list, so callers must check for it.
        Dim liste As List(Of T) = Nothing
        If temp.ExNotEmpty Then
            ' Splits on carriage return only, so with CR LF line ends the LF stays at the start of
            ' every item after the first. Each item goes through Convert.ChangeType, and an item
            ' that does not convert to T throws.
            Dim gelen As String() = temp.Split(Chr(13))
            For Each str As String In gelen
                If IsNothing(liste) Then
                    liste = New List(Of T)
                End If
                liste.Add(CType(Convert.ChangeType(str, GetType(T)), T))
            Next
        End If
        Return liste
    End Function

    Public Function StringToListf(Of T)(temp As String, ayrac As Char) As List(Of T)
        Dim liste As List(Of T) = Nothing
        If temp.ExNotEmpty Then
            ' Same as the overload above, but splits on the given separator.
            Dim gelen As String() = temp.Split(ayrac)
            For Each str As String In gelen
                If IsNothing(liste) Then
                    liste = New List(Of T)
                End If
                liste.Add(CType(Convert.ChangeType(str, GetType(T)), T))
            Next
        End If
        Return liste
    End Function

    Public Function IsGuid(value As String) As Boolean
        Dim x As Guid
        Return Guid.TryParse(value, x)
    End Function

    ''' <summary>
    ''' Characters TrimSayi keeps, built on first use by SetRakamlar.
    ''' </summary>
    Private _rakamlar As List(Of String)
    Public Function TrimSayi(gelen As String) As String
        If gelen.ExEmpty Then
            Return String.Empty
        End If
        SetRakamlar()
        Try
            Dim sb As New StringBuilder
            gelen = gelen.Trim
            ' Keeps digits, the point and the minus sign in order, e.g. " -12.5 TL" gives "-12.5".
            For Each t As String In gelen.ToArray
                If _rakamlar.Contains(t) Then sb.Append(t)
            Next
            Return sb.ToString
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    Public Function TrimRakam(gelen As String) As String
        On Error Resume Next
        Dim sb As New StringBuilder
        gelen = gelen.Trim
        For Each m As String In gelen.ToArray
            ' Each character is tested on its own with IsNumeric and kept if it passes.
            ' TarimBarkodu relies on this to strip a scan down to its digits.
            If IsNumeric(m) Then sb.Append(m)
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' February is clamped always to day 28 whatever the year: month 2, day 30, year 2024 gives
    ''' 28.02.2024. Other months are clamped to their last day. The text becomes a date through the
    ''' current culture.
    ''' </summary>
    Public Function GetTaksitTarihi(ay As Integer, yil As Integer, taksitGunu As Integer) As DateTime
        If ay = 2 AndAlso taksitGunu > 28 Then
            Return "28." & ay.ToString.PadLeft(2, "0") & "." & yil
        Else
            ' Month 4, day 31, year 2024: Min(31, 30) is 30, giving "30.04.2024".
            Return Math.Min(taksitGunu, Date.DaysInMonth(yil, ay)).ToString.PadLeft(2, "0") & "." & ay.ToString.PadLeft(2, "0") & "." & yil
        End If
    End Function

    Private Sub SetRakamlar()
        If IsNothing(_rakamlar) Then _rakamlar = New List(Of String) From {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", ".", "-"}
    End Sub

    Public Function IskontoDuzenle(gelen As String) As String
        If gelen.ExNotEmpty Then
            Dim sonuc As String = String.Empty
            ' Keeps only the parts whose value is above zero and rejoins them with "+", e.g.
            ' "10+0+5" gives "10+5".
            For Each istr As String In Split(gelen, "+")
                If Conv.CDec_(istr, 0D) > 0 Then
                    If sonuc.ExNotEmpty Then
                        sonuc &= "+" & istr
                    Else
                        sonuc = istr
                    End If
                End If
            Next
            Return sonuc
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Treats "+"-separated percentages as discounts applied one after another and returns the
    ''' combined percentage. Empty input returns 0, the function's default.
    ''' </summary>
    Public Function IndirimYuzdesi(gelen As String) As Decimal
        Dim toplamYuzde As Decimal
        If gelen.ExNotEmpty Then
            Dim kontrol As String = gelen.Trim
            If kontrol = 0.ToString Then Return 0
            Try
                toplamYuzde = 100
                Dim parcalar As String() = Split(gelen, "+")
                For sayac As Integer = 0 To UBound(parcalar)
                    Dim deger As Decimal = Conv.CDec_(parcalar(sayac).Replace(",", ".").Trim, 0D)
                    If parcalar(sayac).ExNotEmpty Then
                        If toplamYuzde > 0 Then
                            ' Each part takes its share of what remains: "10+20" goes from 100 to
                            ' 90 to 72, and 28 is returned. Below zero, further parts are
                            ' subtracted whole; "150" gives 100 - 150 = -50, so 150 is returned.
                            ' Once the remainder is exactly 0, later parts change nothing.
                            toplamYuzde -= ((toplamYuzde / 100) * deger)
                        ElseIf toplamYuzde < 0 Then
                            toplamYuzde -= deger
                        End If
                    End If
                Next
            Catch
                ' Any failure resets the remainder to 100, so Finally makes the result 0.
                toplamYuzde = 100
            Finally
                IndirimYuzdesi = 100 - toplamYuzde
            End Try
        End If
    End Function

    Public Function HastableToString(input As Hashtable, delimiter As String) As String
        ' Joins the values, not the keys, in the table's enumeration order, which Hashtable does
        ' not fix.
        Return String.Join(delimiter, input.Keys.Cast(Of Object).Select(Function(name) Convert.ToString(input(name))).ToArray())
    End Function

    Public Function IsNumericSqlType(gelentip As String) As Boolean
        ' SQL Server numeric type names, with bit included.
        Return gelentip.In("bigint", "decimal", "float", "int", "money", "real", "smallInt", "tinyint", "bit")
    End Function

    Public Function ListToString(Of T)(list As List(Of T), Optional ayrac As String = ",") As String
        Return String.Join(ayrac, list)
    End Function

    Public Function ArrayListToString(arrayList As ArrayList, Optional ayrac As String = ",") As String
        Return String.Join(ayrac, TryCast(arrayList.ToArray(GetType(String)), String()))
    End Function

    Public Function DateTimeParse(ByVal value As String) As DateTime
        Dim deger As DateTime
        ' Text that does not parse is replaced by the current time's text, so bad input yields the
        ' current time rather than an error.
        If DateTime.TryParse(value, deger) = False Then
            value = DateTime.Now
        End If
        Dim s As DateTime = DateTime.Parse(value)
        ' Years up to 1753 fall below SQL Server datetime's range and are also replaced by the
        ' current time.
        If s.Year <= 1753 Then s = DateTime.Now
        Return s
    End Function

    Public Function DateParse(ByVal value As String) As DateTime
        Dim deger As DateTime
        ' Same steps as DateTimeParse, and the time part is kept.
        If DateTime.TryParse(value, deger) = False Then
            value = DateTime.Now
        End If
        Dim s As DateTime = DateTime.Parse(value)
        If s.Year <= 1753 Then s = DateTime.Now
        Return s
    End Function

    ''' <summary>
    ''' Zero does nothing. If any line of the view's text from sp_helptext already leaves the id out
    ''' ("<>" and the whole id), the view is left as is. Otherwise it is rewritten to leave that
    ''' account out of both the credit and the debit side.
    ''' </summary>
    Sub CreateFinansDetayOzet(varsayilanCari As Long)
        If varsayilanCari <> 0 Then
            ' sp_helptext returns the view's definition as rows of text, which are checked one by
            ' one below.
            Dim dt As DataTable = DataLayer.GetInstance.GetDataTable("EXEC sp_helptext 'dbo.FINANS_DETAY_CARI_OZET' ;").Value
            If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    ' \b stops id 12 from matching "<>123".
                    If Regex.IsMatch(dr(0).ToString, "<>" & varsayilanCari & "\b") Then Exit Sub
                Next
            End If
            Dim script As String = "ALTER VIEW [dbo].[FINANS_DETAY_CARI_OZET]
                    AS
                    --ALACAKLAR
                    SELECT FD.KART_ALACAKLI AS KART, 
                           SUM(FD.TUTAR) AS ALACAK, 
	                       CONVERT(DECIMAL(18, 8), 0) AS BORC, 
	                       FD.DOVIZ_AD
                    FROM   FINANS_DETAY AS FD WITH (INDEX(FINANS_DETAY_KART_ALACAKLI)) INNER JOIN
	                       CARI ON CARI.ID = FD.KART_ALACAKLI
                    WHERE FD.KART_ALACAKLI<>{0}
                    GROUP BY FD.KART_ALACAKLI,FD.DOVIZ_AD

                    UNION ALL
                    --BORCLAR
                    SELECT FD.KART_BORCLU AS KART, 
                           CONVERT(DECIMAL(18, 8), 0) AS ALACAK,
	                       SUM(FD.TUTAR) AS BORC, 
	                       FD.DOVIZ_AD
                    FROM   FINANS_DETAY AS FD WITH (INDEX(FINANS_DETAY_KART_BORCLU)) INNER JOIN
	                       CARI ON CARI.ID = FD.KART_BORCLU
                    WHERE FD.KART_BORCLU<>{1}
                    GROUP BY KART_BORCLU,FD.DOVIZ_AD"

            ' Both placeholders get the same id, and the finished ALTER VIEW text is handed to
            ' DataLayer.SaveRow.
            DataLayer.GetInstance.SaveRow(String.Format(script, varsayilanCari, varsayilanCari))
        End If
    End Sub

#Region "ParseFullName"
    ''' <summary>
    ''' Treats the last word as the first name and all earlier words as the last name: "A B C" gives
    ''' last name "A B" and first name "C". Fewer than two words give two empty parts.
    ''' </summary>
    Public Function ParseFullName(ByVal fullName As String) As NameParts
        If String.IsNullOrWhiteSpace(fullName) Then Return New NameParts("", "")
        Dim cleaned = fullName.Trim
        If String.IsNullOrEmpty(cleaned) Then Return New NameParts("", "")
        ' Collapses runs of whitespace to single spaces before splitting.
        cleaned = Regex.Replace(cleaned, "\s+", " ")
        Dim parts As String() = cleaned.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length < 2 Then Return New NameParts("", "")
        Dim firstName As String = parts(parts.Length - 1)
        Dim lastName As String = String.Join(" ", parts.Take(parts.Length - 1).ToArray())
        Return New NameParts(lastName, firstName)
    End Function
    ''' <summary>
    ''' True when the text has at least two letters and all of them are the same letter once
    ''' uppercased.
    ''' </summary>
    Public Function TumHarflerAyni(ByVal name As String) As Boolean
        If String.IsNullOrWhiteSpace(name) Then Return False
        ' 1) Türkçe büyük harfe çevir
        Dim harfler As String = Regex.Replace(name.ToUpper(New CultureInfo("tr-TR")), "[^A-ZÇĞIİÖŞÜ]", "")
        harfler = harfler.Replace(" ", "")
        ' One letter or none does not count as repetition.
        If harfler.Length <= 1 Then Return False
        Dim first As Char = harfler(0)
        For i As Integer = 1 To harfler.Length - 1
            If harfler(i) <> first Then Return False
        Next
        Return True
    End Function

#End Region
End Module
