' Parses a scanned agricultural product barcode made of GS1-style fields into public fields. The
' constructor keeps only the digits and takes the 13 digits after the leading "010" as the product
' code. The scan is accepted only when IsChecksumEan13 validates those digits. Unless pcPoc is
' set, it then takes up to four two-digit-prefixed fields (lot, production date, expiry date,
' serial) off the front of the remaining digits. Errors are swallowed, so a field that fails to
' parse keeps its default. Dispose only clears the fields.
Imports Extensions

Public Class TarimBarkodu
    Implements IDisposable

    Public Sub New(okunan As String, Optional pcPoc As Boolean = False)
        ' With On Error Resume Next, a failing statement, such as New DateTime on an impossible
        ' date, is skipped and parsing carries on with the next line.
        On Error Resume Next
        If okunan.StartsWith("010") AndAlso okunan.Contains("01") AndAlso okunan.Contains("10") AndAlso okunan.Contains("21") Then
            Dim rakamlar As String = Util.TrimRakam(okunan)
            ' Takes characters 4 to 16, the 13 digits that follow "010".
            Dim tmp As String = Mid(rakamlar, 4, 13)
            If IsChecksumEan13(tmp) Then
                IsTarim = True
                Barkod = tmp
                ' Removing "010" plus the code leaves only the application fields, e.g.
                ' "101234521999".
                rakamlar = rakamlar.Replace("010" & tmp, "")
                ' With pcPoc set, only Barkod and IsTarim are filled.
                If pcPoc = False Then
                    Dim sayac As Integer = 1
                    ' At most four passes, one per known prefix. An unknown prefix consumes
                    ' nothing, so the loop ends by count rather than spinning.
                    While sayac <= 4
                        If rakamlar.ExEmpty Then Exit While
                        tmp = Mid(rakamlar, 1, 2)
                        Select Case tmp
                            Case "10"
                                Dim s1 As Integer = InStr(rakamlar, "11")
                                Dim s2 As Integer = InStr(rakamlar, "17")
                                Dim s3 As Integer = InStr(rakamlar, "21")
                                ' A variable-length field ends where the earliest of the other
                                ' prefixes starts. Position 0 (absent) and 1 (the field's own
                                ' start) become 1500 so they lose the sort. If nothing is found,
                                ' Mid takes 1499 characters, which is the rest of the string. For
                                ' "101234521999", "21" is at 8, so Lot is "1012345" and the
                                ' remainder is "21999".
                                If s1 = 0 OrElse s1 = 1 Then s1 = 1500
                                If s2 = 0 OrElse s2 = 1 Then s2 = 1500
                                If s3 = 0 OrElse s3 = 1 Then s3 = 1500
                                Dim liste As New List(Of Integer) From {s1, s2, s3}
                                liste.Sort()
                                Lot = Mid(rakamlar, 1, liste(0) - 1)
                                rakamlar = rakamlar.Replace(Lot, "")
                                ' Drops the two-digit prefix and keeps at most 22 characters, so
                                ' the lot above becomes "12345".
                                Lot = Mid(Lot, 3, 22)
                            Case "11" 'Uretim tarihi
                                ' Read as DDMMYY after the prefix: day, then month, then a
                                ' two-digit year prefixed with "20".
                                Dim gun = rakamlar.Substring(2, 2).ToInteger(0)
                                Dim ay = rakamlar.Substring(4, 2).ToInteger(0)
                                Dim yil = ("20" & rakamlar.Substring(6, 2)).ToInteger(0)
                                UretimTarihi = New DateTime(yil, ay, gun)
                                rakamlar = Mid(rakamlar, 9, 1000)
                            Case "17" 'sonkullanim tarihi
                                Dim gun = rakamlar.Substring(2, 2).ToInteger(0)
                                Dim ay = rakamlar.Substring(4, 2).ToInteger(0)
                                Dim yil = ("20" & rakamlar.Substring(6, 2)).ToInteger(0)
                                SonKullanimTarihi = New DateTime(yil, ay, gun)
                                rakamlar = Mid(rakamlar, 9, 22)
                            Case "21" 'seri
                                Dim s1 As Integer = InStr(rakamlar, "10")
                                Dim s2 As Integer = InStr(rakamlar, "11")
                                Dim s3 As Integer = InStr(rakamlar, "17")
                                ' Same end search as for the lot. Continuing with "21999", no
                                ' other prefix is found, so Seri becomes "999" and the remainder
                                ' is empty, which ends the loop on the next pass.
                                If s1 = 0 OrElse s1 = 1 Then s1 = 1500
                                If s2 = 0 OrElse s2 = 1 Then s2 = 1500
                                If s3 = 0 OrElse s3 = 1 Then s3 = 1500
                                Dim liste As New List(Of Integer) From {s1, s2, s3}
                                liste.Sort()
                                Seri = Mid(rakamlar, 1, liste(0) - 1)
                                rakamlar = rakamlar.Replace(Seri, "")
                                Seri = Mid(Seri, 3, 22)
                        End Select
                        sayac += 1
                    End While
                End If

            End If
        End If
        Err.Clear()
    End Sub

    Private Function IsChecksumEan13(eanBarcode As String) As Boolean
        Try
            ' The 13th digit is the check digit. Walking the first 12 digits from the right,
            ' weights 3 and 1 alternate, starting with 3. For "0000000000017", the rightmost digit
            ' 1 gets weight 3, giving a sum of 3; 3 Mod 10 is 3, and the check is 10 - 3 = 7,
            ' which matches.
            Dim eanCheckSum As String = eanBarcode.Substring(12, 1)
            eanBarcode = eanBarcode.Substring(0, 12)
            If eanBarcode.Length <> 12 Then Return False
            Dim oddWeight As Long = 1
            Dim evenWeight As Long = 3
            Dim totalSum As Long
            Dim totalMod As Long
            Dim reversedDigit As Boolean = False
            Dim result As Long = 0
            If Long.TryParse(eanBarcode, result) = True Then
                For Each c As String In eanBarcode.Reverse()
                    If reversedDigit = True Then
                        totalSum += (Long.Parse(c) * oddWeight)
                    Else
                        totalSum += (Long.Parse(c) * evenWeight)
                    End If
                    reversedDigit = Not reversedDigit
                Next
                totalMod = (totalSum Mod 10)
            Else
                Return False
            End If
            Dim checkSum As String = If(totalMod = 0, "0", (10 - totalMod).ToString())
            If eanCheckSum.Trim() = checkSum.Trim() Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Input shorter than 13 characters makes Substring throw, which lands here as False.
            Return False
        End Try
    End Function

    Public Barkod As String
    Public Seri As String
    Public Lot As String
    Public UretimTarihi As DateTime
    Public SonKullanimTarihi As DateTime
    Public IsTarim As Boolean

#Region "IDisposable Support"
    Private _disposed As Boolean = False

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' _disposed makes a second Dispose call do nothing.
        If Not _disposed Then
            If disposing Then
                Barkod = Nothing
                Seri = Nothing
                Lot = Nothing
                UretimTarihi = Nothing
                SonKullanimTarihi = Nothing
                IsTarim = False
            End If
            _disposed = True
        End If
    End Sub
#End Region
End Class
