''' <summary>
''' Shares process-wide settings and input helpers. ConnectionString, KullaniciAdi and
''' ErrorFileHarfi are public fields that Start.SetConfig overwrites, so code that reads them
''' earlier sees Nothing or the default "E". ClearText strips characters from free text. Tcn and Vkn
''' accept an 11-digit or 10-digit number only when its last digits match check digits recomputed
''' from the leading ones.
''' </summary>
Public Module Sabitler
    Public Conv As CastConvert = CastConvert.GetInstance
    Public KullaniciAdi As String
    Public ConnectionString As String
    Public Const GENEL_VERGI_NO As String = "11111111111"
    Public ErrorFileHarfi As String = "E"

    ''' <summary>
    ''' Whitespace-only input returns String.Empty. Other text keeps its outer spaces, is
    ''' upper-cased and loses every apostrophe, ?, &lt;, &gt;, ! and &amp;, plus dots when nokta is
    ''' True. Only the CR+LF pair becomes a space, so a lone CR or LF is kept.
    ''' </summary>
    Public Function ClearText(kod As String, Optional nokta As Boolean = False) As String
        Dim temiz As String
        If kod.Trim().Length > 0 Then
            temiz = UCase(kod)
            temiz = Replace(temiz, "'", "")
            temiz = Replace(temiz, "?", "")
            temiz = Replace(temiz, "<", "")
            temiz = Replace(temiz, ">", "")
            temiz = Replace(temiz, "!", "")
            temiz = Replace(temiz, "'", "")
            temiz = Replace(temiz, "&", "")
            If nokta Then
                temiz = Replace(temiz, ".", "")
            End If
            temiz = Replace(temiz, " ", " ") 'zero width space
            temiz = Replace(temiz, vbCrLf, " ")
            Return temiz
        End If
        Return String.Empty
    End Function


    '################################################### 
    '#  Fonksiyon : Türk Vatandasý Kimlik No Kontrolü                       
    '#################################################### 

    Public Function Tcn(tc As String) As Boolean

        ' A non-digit, a length other than 11 or a leading 0 fails before any check digit is
        ' computed.
        If tc Like "*[!0-9]*" Or tc.Length <> 11 Then Return False
        Dim sn As Long, sd As Long, o1 As Long, o2 As Long, o3 As Long, o4 As Long, o5 As Long, o6 As Long
        Dim o7 As Long, o8 As Long, o9 As Long, do1 As Long, do2 As Long

        sn = Long.Parse(tc)
        sd = Long.Parse(Left(tc, 9))

        o1 = Long.Parse(Mid(tc, 1, 1))
        If o1 = 0 Then Return False
        o2 = Long.Parse(Mid(tc, 2, 1))
        o3 = Long.Parse(Mid(tc, 3, 1))
        o4 = Long.Parse(Mid(tc, 4, 1))
        o5 = Long.Parse(Mid(tc, 5, 1))
        o6 = Long.Parse(Mid(tc, 6, 1))
        o7 = Long.Parse(Mid(tc, 7, 1))
        o8 = Long.Parse(Mid(tc, 8, 1))
        o9 = Long.Parse(Mid(tc, 9, 1))

        ' do1 is ten minus (3 × odd-position sum + even-position sum) mod 10, and do2 repeats this
        ' with do1 added to the even side. For 123456789, 25*3+20=95 gives do1=5 and
        ' (20+5)*3+25=100 gives do2=0, so 12345678950 passes.
        do1 = (10 - ((o1 + o3 + o5 + o7 + o9) * 3 + (o2 + o4 + o6 + o8)) Mod 10) Mod 10
        do2 = (10 - ((o2 + o4 + o6 + o8 + do1) * 3 + (o1 + o3 + o5 + o7 + o9)) Mod 10) Mod 10

        If sd * 100 + do1 * 10 + do2 = sn Then Return True Else Return False

    End Function

#Region "Vergi No Hesaplama"
    Public Function Vkn(vn As String) As Boolean

        Dim t As Integer

        If vn Like "*[!0-9]*" Or vn.Length <> 10 Then Return False
        If vn.Length = 10 Then
            ' The first nine digits are shifted by 9 down to 1, mod 10. In 1234567890 every
            ' shifted digit becomes 0, so the sum is 0 and the required tenth digit is 0.
            Dim v_1 As Integer = ((Conv.CInt_(Mid(vn, 1, 1), 0) + 9) Mod 10)
            Dim v_2 As Integer = ((Conv.CInt_(Mid(vn, 2, 1), 0) + 8) Mod 10)
            Dim v_3 As Integer = ((Conv.CInt_(Mid(vn, 3, 1), 0) + 7) Mod 10)
            Dim v_4 As Integer = ((Conv.CInt_(Mid(vn, 4, 1), 0) + 6) Mod 10)
            Dim v_5 As Integer = ((Conv.CInt_(Mid(vn, 5, 1), 0) + 5) Mod 10)
            Dim v_6 As Integer = ((Conv.CInt_(Mid(vn, 6, 1), 0) + 4) Mod 10)
            Dim v_7 As Integer = ((Conv.CInt_(Mid(vn, 7, 1), 0) + 3) Mod 10)
            Dim v_8 As Integer = ((Conv.CInt_(Mid(vn, 8, 1), 0) + 2) Mod 10)
            Dim v_9 As Integer = ((Conv.CInt_(Mid(vn, 9, 1), 0) + 1) Mod 10)
            Dim v_10 As Integer = Conv.CInt_(Mid(vn, 10, 1), 0)

            ' Each shifted digit is multiplied by a falling power of two, 512 for the first down
            ' to 2 for the ninth, and reduced mod 9. t holds the second term.
            Dim v_sum_1 As Integer = ((v_1 * 512) Mod 9)
            t = ((v_2 * 256) Mod 9)
            Dim v_sum_2 As Integer = ((v_3 * 128) Mod 9)
            Dim v_sum_3 As Integer = ((v_4 * 64) Mod 9)
            Dim v_sum_4 As Integer = ((v_5 * 32) Mod 9)
            Dim v_sum_5 As Integer = ((v_6 * 16) Mod 9)
            Dim v_sum_6 As Integer = ((v_7 * 8) Mod 9)
            Dim v_sum_7 As Integer = ((v_8 * 4) Mod 9)
            Dim v_sum_8 As Integer = ((v_9 * 2) Mod 9)

            ' A nonzero shifted digit whose product is a multiple of 9 counts as 9, not 0.
            If v_1 <> 0 AndAlso v_sum_1 = 0 Then v_sum_1 = 9
            If v_2 <> 0 AndAlso t = 0 Then t = 9
            If v_3 <> 0 AndAlso v_sum_2 = 0 Then v_sum_2 = 9
            If v_4 <> 0 AndAlso v_sum_3 = 0 Then v_sum_3 = 9
            If v_5 <> 0 AndAlso v_sum_4 = 0 Then v_sum_4 = 9
            If v_6 <> 0 AndAlso v_sum_5 = 0 Then v_sum_5 = 9
            If v_7 <> 0 AndAlso v_sum_6 = 0 Then v_sum_6 = 9
            If v_8 <> 0 AndAlso v_sum_7 = 0 Then v_sum_7 = 9
            If v_9 <> 0 AndAlso v_sum_8 = 0 Then v_sum_8 = 9

            Dim v_sum As Integer = v_sum_1 + t + v_sum_2 + v_sum_3 + v_sum_4 + v_sum_5 + v_sum_6 + v_sum_7 + v_sum_8

            ' The tenth digit must lift the sum to the next multiple of ten, so a sum of 49 needs
            ' 1.
            If v_sum Mod 10 = 0 Then
                v_sum = 0
            Else
                v_sum = 10 - (v_sum Mod 10)
            End If

            If v_sum = v_10 Then Return True Else Return False

        Else
            Return False
        End If

    End Function

#End Region

End Module
