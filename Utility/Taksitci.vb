''' <summary>
''' Builds instalment schedules as lists of TaksitValue date/amount pairs for current-account, POS
''' and credit-card payments, and single due dates for POS and card payments. Each schedule splits
''' the total with Aritmetik.YuvarlaSatir and then moves the rounding remainder onto the last
''' instalment. POS dates come from counting rows of the S_TATILMI day table after the start date.
''' Card dates come from the cut and last-payment days stored in BANKA_KART.
''' </summary>
Public Class Taksitci

#Region "Singletone Nesne"
    Private Shared _instance As Taksitci
    Private Shared ReadOnly [Lock] As New Object()

    Public Shared ReadOnly Property GetInstance() As Taksitci
        Get
            SyncLock [Lock]
                If IsNothing(_instance) Then
                    _instance = New Taksitci
                End If
            End SyncLock
            Return _instance

        End Get
    End Property

#End Region
    Private ReadOnly _dbl As DataLayer
    Private ReadOnly _art As Aritmetik
    Private ReadOnly _kalanTaksidiSonaEkle As Boolean

    Public Sub New()
        _dbl = DataLayer.GetInstance
        _art = Aritmetik.GetInstance
        ' The firm setting is read only here, so the shared instance never sees a later change in
        ' FIRMASABITLERI. Any nonzero value means True.
        _kalanTaksidiSonaEkle = _dbl.GetInt("SELECT KALANI_SON_TAKSITE_EKLE FROM FIRMASABITLERI").Value <> 0
    End Sub

    ''' <summary>
    ''' For AY and TUTAR the first instalment falls on baslangigTarihi itself, with the rest a month
    ''' apart. For GUN the first falls gun days after it. Any other period, or a count of 0 or less,
    ''' yields an empty list.
    ''' </summary>
    Public Function TaksitCariYeniden(taksitSayisi As Integer, baslangigTarihi As Date, tutar As Decimal, taksitPeriyodu As String, gun As Integer, taksitTutarim As Decimal) As List(Of TaksitValue)
        Dim sonuc As New List(Of TaksitValue)
        Dim tarih As Date
        Dim t As TaksitValue

        Select Case taksitPeriyodu
            Case "AY", "TUTAR"
                For i As Integer = 0 To taksitSayisi - 1
                    ' AddMonths clamps to the month's end, so a 31 January start gives 28 or 29
                    ' February, then 31 March.
                    tarih = baslangigTarihi.AddMonths(i)
                    t = New TaksitValue With {
                        .Tarih = tarih,
                        .Tutar = _art.YuvarlaSatir(tutar / taksitSayisi)
                    }
                    sonuc.Add(t)
                Next

            Case "GUN"
                Dim toplamgun As Integer
                For i As Integer = 0 To taksitSayisi - 1
                    toplamgun = gun * (i + 1)
                    tarih = baslangigTarihi.AddDays(toplamgun)
                    t = New TaksitValue With {
                        .Tarih = tarih,
                        .Tutar = _art.YuvarlaSatir(tutar / taksitSayisi)
                    }
                    sonuc.Add(t)
                Next
        End Select

        TaksitArtaniniEke(tutar, sonuc)

        Return sonuc
    End Function
    ''' <summary>
    ''' Builds a day.month.year string that is converted to Date with the current culture, so
    ''' day-first parsing is assumed. February is capped at 28 even in leap years, and other months
    ''' at their last day, so a taksitGunu of 31 gives the 30th in a 30-day month.
    ''' </summary>
    Private Function TaksitTarihiCheck(taksitTarihi As Date, taksitGunu As Integer) As Date
        If taksitTarihi.Month = 2 AndAlso taksitGunu > 28 Then
            Return "28." & taksitTarihi.Month.ToString.PadLeft(2, "0"c) & "." & taksitTarihi.Year
        End If
        Return Math.Min(taksitGunu, Date.DaysInMonth(taksitTarihi.Year, taksitTarihi.Month)).ToString.PadLeft(2, "0"c) & "." & taksitTarihi.Month.ToString.PadLeft(2, "0"c) & "." & taksitTarihi.Year
    End Function
    ''' <summary>
    ''' Writes back to the caller's parametre object: Gunu 0 becomes 15 and ErtelemeGunu 31 becomes
    ''' 30. Monthly dates are set to day Gunu through TaksitTarihiCheck. GUN dates step
    ''' ArtirimSayisi days from BaslangigTarihi with no day adjustment.
    ''' </summary>
    Public Function TaksitCari(parametre As TaksitCariParametre) As List(Of TaksitValue)
        Dim sonuc As New List(Of TaksitValue)
        Dim tarih As Date
        Dim t As TaksitValue

        If parametre.Gunu = 0 Then
            parametre.Gunu = 15
        End If

        ' iki Şubat gibi durumlar için
        If parametre.ErtelemeGunu = 31 Then
            parametre.ErtelemeGunu = 30
        End If
        Select Case parametre.Periyot
            Case "AY", "TUTAR"

                Dim baslangic As Date = parametre.BaslangigTarihi

                ' When the slip day plus the deferral does not pass the payment day, the start is
                ' pulled back a month so that step i=1 lands in the start month. Example:
                ' FisTarihi day 5, deferral 0, Gunu 15 and start 10 March give 15 March, then 15
                ' April. With FisTarihi day 20 the first date is 15 April.
                If (parametre.FisTarihi.Day + parametre.ErtelemeGunu) <= parametre.Gunu Then
                    baslangic = baslangic.AddMonths(-1)
                End If

                ' Sayi 0 skips the loop, so the result is an empty list and no division happens.
                For i As Integer = 1 To parametre.Sayi
                    tarih = baslangic.AddMonths(i)
                    t = New TaksitValue With {
                        .Tarih = TaksitTarihiCheck(tarih, parametre.Gunu),
                        .Tutar = _art.YuvarlaSatir(parametre.Tutar / parametre.Sayi)
                    }
                    sonuc.Add(t)
                Next

            Case "GUN"
                Dim toplamgun As Integer
                For i As Integer = 0 To parametre.Sayi - 1
                    toplamgun = parametre.ArtirimSayisi * (i + 1)
                    tarih = parametre.BaslangigTarihi.AddDays(toplamgun)
                    t = New TaksitValue With {
                        .Tarih = tarih,
                        .Tutar = _art.YuvarlaSatir(parametre.Tutar / parametre.Sayi)
                    }
                    sonuc.Add(t)
                Next
        End Select
        TaksitArtaniniEke(parametre.Tutar, sonuc)
        Return sonuc
    End Function


    ''' <summary>
    ''' The gap between tutar and the rounded shares goes to the last instalment, whether it is
    ''' positive or negative. Example: if 100 over 3 rounds to 33.33, the last becomes 33.34. An
    ''' empty list stays empty.
    ''' </summary>
    Private Sub TaksitArtaniniEke(tutar As Decimal, taksitler As List(Of TaksitValue))
        For Each taksit In taksitler
            tutar -= taksit.Tutar
        Next
        If tutar = 0 OrElse taksitler.Count = 0 Then Exit Sub
        If _kalanTaksidiSonaEkle Then
            taksitler(taksitler.Count - 1).Tutar += tutar
        Else
            taksitler(taksitler.Count - 1).Tutar += tutar
        End If
    End Sub

    Public Function TaksitPos(taksitSayisi As Integer, kartId As Long, baslangigTarihi As Date, tutar As Decimal) As List(Of TaksitValue)
        Dim sonuc As New List(Of TaksitValue)
        ' Without a BANKA_POS row the step is 30 days and every listed day counts. A stored step
        ' of 0 also becomes 30, and gecisSekli 2 counts only rows with TATILMI=0.
        Dim dt = _dbl.GetDataTable("SELECT GECIS_GUNU, BANKA_GECIS_SEKLI FROM BANKA_POS  WHERE ID =" & kartId).Value
        Dim tarih As Date
        Dim gecisGunu As Integer = 30
        Dim gecisSekli As Integer = 1

        Dim t As TaksitValue
        If dt.Rows.Count > 0 Then
            gecisGunu = Conv.CInt_(dt.Rows(0)("GECIS_GUNU"), 0)
            If gecisGunu = 0 Then gecisGunu = 30
            gecisSekli = Conv.CInt_(dt.Rows(0)("BANKA_GECIS_SEKLI"), 0)
        End If

        If taksitSayisi = 0 Then taksitSayisi = 1
        For i As Integer = 0 To taksitSayisi - 1
            Dim sql As String
            If gecisSekli = 2 Then
                ' Instalment i asks for the first gecisGunu*(i+1) rows after the start date in
                ' GUNAY order, so a step of 30 uses TOP 30, TOP 60 and TOP 90. The value
                ' GetStringLastRow returns becomes the due date.
                sql = "SELECT TOP " & (gecisGunu * (i + 1)) & " GUNAY From S_TATILMI  WHERE (GUNAY >" & Conv.CDateToString_(baslangigTarihi.ToString()) & ") And TATILMI=0 ORDER BY GUNAY"
            Else
                sql = "SELECT TOP " & (gecisGunu * (i + 1)) & " GUNAY From S_TATILMI  WHERE (GUNAY >" & Conv.CDateToString_(baslangigTarihi.ToString()) & ") ORDER BY GUNAY"
            End If

            tarih = Conv.StringToDate(_dbl.GetStringLastRow(sql).Value)
            t = New TaksitValue With {
                .Tarih = tarih,
                .Tutar = _art.YuvarlaSatir(tutar / taksitSayisi)
            }
            sonuc.Add(t)
        Next

        ' The remainder always goes to the last instalment here, whatever _kalanTaksidiSonaEkle
        ' holds.
        tutar = sonuc.Aggregate(tutar, Function(current, value) current - value.Tutar)
        If tutar = 0 Then Return sonuc
        sonuc(sonuc.Count - 1).Tutar += tutar
        Return sonuc
    End Function


    Public Function TaksitKrediKarti(taksitSayisi As Integer, kartId As Long, baslangigTarihi As Date, erteleme As Integer, tutar As Decimal) As List(Of TaksitValue)

        Dim sonuc As New List(Of TaksitValue)
        Dim tarih As Date
        Dim KesimGunu As Integer = 0
        Dim SonOdemeGunu As Integer = 0
        Dim sonOdemeSonGun As Boolean

        ' Without a BANKA_KART row the cut day is 0 and the payment day 28. A stored 31 sets
        ' sonOdemeSonGun and is lowered to 30, and each date then gets one day added back.
        Dim dt = _dbl.GetDataTable("SELECT KESIM_GUNU, SON_ODEME_GUNU FROM BANKA_KART  WHERE ID =" & kartId).Value

        If dt.Rows.Count > 0 Then
            KesimGunu = Conv.CInt_(dt.Rows(0)("KESIM_GUNU"), 0)
            SonOdemeGunu = Conv.CInt_(dt.Rows(0)("SON_ODEME_GUNU"), 0)
            sonOdemeSonGun = Conv.CInt_(dt.Rows(0)("SON_ODEME_GUNU"), 0) = 31
        End If

        If SonOdemeGunu = 0 Then SonOdemeGunu = 28
        If SonOdemeGunu = 31 Then SonOdemeGunu = 30

        Dim tarihAy As Integer = baslangigTarihi.Month
        Dim tarihYil As Integer = baslangigTarihi.Year

        ' If the cut day is not after the payment day, a start after the cut moves one month on.
        ' Otherwise payment falls in the month after the cut, plus one more month for a start
        ' after the cut. Example: cut 20, payment 10 and start 25 March give 10 May, while start
        ' 15 March gives 10 April.
        If KesimGunu <= SonOdemeGunu Then

            If baslangigTarihi.Day > KesimGunu Then tarihAy += 1

        Else
            tarihAy += 1
            If baslangigTarihi.Day > KesimGunu Then tarihAy += 1
        End If

        If taksitSayisi = 0 Then taksitSayisi = 1
        For i As Integer = 0 To taksitSayisi - 1
            ' tarihAy is at most 14 here and never changes in the loop, so the rollover and the
            ' February cap act on the first pass and hold for every instalment.
            If tarihAy > 12 Then
                tarihYil += 1
                tarihAy -= 12
            End If
            If tarihAy = 2 And SonOdemeGunu > 28 Then SonOdemeGunu = 28
            ' Each date is the first due date plus i months. With a stored 31 and a first month of
            ' April, i=0 gives 30 April plus a day (1 May) and i=1 gives 31 May.
            tarih = GetDate(SonOdemeGunu, tarihAy, tarihYil).AddMonths(i)
            If sonOdemeSonGun Then
                tarih = tarih.AddDays(1)
            End If

            ' Erteleme varsa ayrice eklenir
            If erteleme > 0 Then tarih = tarih.AddMonths(erteleme)

            Dim t As New TaksitValue With {
                .Tarih = tarih,
                .Tutar = _art.YuvarlaSatir(tutar / taksitSayisi)
            }
            sonuc.Add(t)
        Next


        tutar = sonuc.Aggregate(tutar, Function(current, value) current - value.Tutar)
        If tutar = 0 Then Return sonuc
        sonuc(sonuc.Count - 1).Tutar += tutar
        Return sonuc
    End Function

    ''' <summary>
    ''' Uses the same day-first string-to-Date conversion as TaksitTarihiCheck, without zero
    ''' padding.
    ''' </summary>
    Private Function GetDate(sonOdeme As Integer, ay As Integer, yil As Integer) As Date
        Return sonOdeme & "." & ay & "." & yil
    End Function

    ''' <summary>
    ''' Returns one POS due date the same way TaksitPos finds its first instalment, but a stored
    ''' step of 0 becomes 1 here. Without a row the step is 30. The ByRef arguments are only read.
    ''' </summary>
    Public Function GetPosVadesi(ByRef kartId As Long, ByRef baslangigTarihi As Date) As Date
        Using dt = _dbl.GetDataTable("SELECT GECIS_GUNU, BANKA_GECIS_SEKLI FROM BANKA_POS  WHERE ID =" & kartId).Value
            Dim gecisGunu As Integer = 30
            Dim gecisSekli As Integer = 1
            If dt.Rows.Count > 0 Then
                gecisGunu = Conv.CInt_(dt.Rows(0)("GECIS_GUNU"), 0)
                If gecisGunu = 0 Then gecisGunu = 1
                gecisSekli = Conv.CInt_(dt.Rows(0)("BANKA_GECIS_SEKLI"), 0)
            End If

            Dim sql As String
            If gecisSekli = 2 Then
                sql = "SELECT TOP " & (gecisGunu) & " GUNAY From S_TATILMI  WHERE (GUNAY >" & Conv.CDateToString_(baslangigTarihi.ToString()) & ") And TATILMI=0 ORDER BY GUNAY"
            Else
                sql = "SELECT TOP " & (gecisGunu) & " GUNAY From S_TATILMI  WHERE (GUNAY >" & Conv.CDateToString_(baslangigTarihi.ToString()) & ") ORDER BY GUNAY"
            End If
            Return Conv.StringToDate(_dbl.GetStringLastRow(sql).Value)
        End Using
    End Function

    ''' <summary>
    ''' The month moves on when the payment day is before the cut day, and a start on or after the
    ''' cut day moves the date one month further.
    ''' </summary>
    Public Function GetKrediKartiVadesi(ByRef kartId As Long, ByRef baslangigTarihi As Date) As Date
        Using dt = _dbl.GetDataTable("SELECT KESIM_GUNU, SON_ODEME_GUNU FROM BANKA_KART  WHERE ID =" & kartId).Value
            Dim KesimGunu As Integer = 0
            Dim SonOdemeGunu As Integer = 0
            Dim sonOdemeSonGun As Integer = 0

            If dt.Rows.Count > 0 Then
                KesimGunu = Conv.CInt_(dt.Rows(0)("KESIM_GUNU"), 0)
                SonOdemeGunu = Conv.CInt_(dt.Rows(0)("SON_ODEME_GUNU"), 0)
                sonOdemeSonGun = Conv.CInt_(dt.Rows(0)("SON_ODEME_GUNU"), 0)
            End If

            If SonOdemeGunu = 0 Then SonOdemeGunu = 28
            If SonOdemeGunu = 31 Then SonOdemeGunu = 30

            Dim ay As Integer = baslangigTarihi.Month
            If SonOdemeGunu < KesimGunu Then
                ay += 1
            End If
            Dim yil As Integer = baslangigTarihi.Year
            If ay > 12 Then
                ay -= 12
                yil += 1
            End If

            If baslangigTarihi.Day >= KesimGunu Then
                If ay = 1 And SonOdemeGunu > 28 Then SonOdemeGunu = 28
                ' Counts from the 1st of the month after ay, so payment day 10 with ay April gives
                ' 10 May. When that next month is February (ay=1), the day is capped at 28 first.
                Dim tarih As Date = CDate("1." & ay & "." & yil).AddMonths(1).AddDays(SonOdemeGunu - 1)
                If sonOdemeSonGun = 31 Then
                    tarih = tarih.AddDays(1)
                End If
                Return tarih
            Else
                If ay = 2 And SonOdemeGunu > 28 Then SonOdemeGunu = 28
                Dim tarih As Date = (CStr(SonOdemeGunu) & "." & CStr(ay) & "." & CStr(yil))
                If sonOdemeSonGun = 31 Then
                    tarih = tarih.AddDays(1)
                End If
                Return tarih
            End If
        End Using
    End Function

End Class

Public Class TaksitValue
    Public Tarih As Date
    Public Tutar As Decimal
End Class

''' <summary>
''' Input for TaksitCari. ArtirimSayisi starts at 1, so GUN steps are daily unless it is set, and
''' TaksitCari may rewrite Gunu and ErtelemeGunu.
''' </summary>
Public Class TaksitCariParametre

    Public Sub New()
        ArtirimSayisi = 1
    End Sub

    Public ArtirimSayisi As Integer
    Public BaslangigTarihi As Date
    Public ErtelemeGunu As Integer
    Public Gunu As Integer
    Public Periyot As String
    Public Sayi As Integer
    Public Tutar As Decimal
    Public FisTarihi As Date
End Class
