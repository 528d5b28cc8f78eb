Imports Utility

''' <summary>
''' Checks the instalment plans Taksitci builds for current accounts, POS and credit cards,
''' comparing dates and amounts. The class sits in the "Database" collection and points
''' Start.SetConfig at the test server in its constructor. The POS and card tests write their own
''' BANKA_POS, BANKA_KART and S_TATILMI rows under fixed IDs, deleting first so a rerun starts from
''' the same data.
''' </summary>
<Collection("Database")>
Public Class TaksitciTests
    Inherits TestBase

    Public Sub New()
        TestDatabase.Connect()
    End Sub

    Private Shared Function Dates(taksitler As List(Of TaksitValue)) As String
        ' Dates joins each instalment date as dd.MM.yyyy with spaces, so a whole plan compares as
        ' one string.
        Return String.Join(" ", taksitler.Select(Function(t) t.Tarih.ToString("dd.MM.yyyy")))
    End Function

    <Theory>
    <InlineData(5, "30.01.2024 28.02.2024 30.03.2024")>
    <InlineData(25, "28.02.2024 30.03.2024 30.04.2024")>
    Public Sub TaksitCariMonthlyCapsFebruaryAndMovesTheFirstMonth(ertelemeGunu As Integer, expected As String)
        ' With Gunu 30 each instalment falls on the 30th, except February, which gets the 28th
        ' even in leap-year 2024. A deferral of 5 days keeps the first date at 30 January; with 25
        ' the first date moves to 28 February.
        Dim taksitler = Taksitci.GetInstance.TaksitCari(New TaksitCariParametre With {
            .Periyot = "AY", .Sayi = 3, .Tutar = 100D, .Gunu = 30, .ErtelemeGunu = ertelemeGunu,
            .BaslangigTarihi = #1/10/2024#, .FisTarihi = #1/10/2024#})

        Assert.Equal(expected, Dates(taksitler))
        ' 100 split three ways gives 33.33 twice, and the last instalment takes the remainder,
        ' 33.34, so the sum stays 100.
        Assert.Equal({33.33D, 33.33D, 33.34D}, taksitler.Select(Function(t) t.Tutar))
    End Sub

    <Fact>
    Public Sub TaksitCariDailyAndTaksitCariYeniden()
        ' With GUN the instalments are ArtirimSayisi days apart, the first 10 days after the
        ' start: 10 January gives 20 January, 30 January and 9 February.
        Dim gun = Taksitci.GetInstance.TaksitCari(New TaksitCariParametre With {
            .Periyot = "GUN", .Sayi = 3, .Tutar = 100D, .ArtirimSayisi = 10, .BaslangigTarihi = #1/10/2024#})
        ' Unlike TaksitCari, the rebuilt monthly plan from 31 January puts the February date on
        ' the 29th.
        Dim yeniden = Taksitci.GetInstance.TaksitCariYeniden(3, #1/31/2024#, 100D, "AY", 0, 0D)

        Assert.Equal("20.01.2024 30.01.2024 09.02.2024", Dates(gun))
        Assert.Equal(33.34D, gun(2).Tutar)
        Assert.Equal("31.01.2024 29.02.2024 31.03.2024", Dates(yeniden))
        Assert.Equal(33.34D, yeniden(2).Tutar)
    End Sub

    <Fact>
    Public Sub TaksitCariDay31AndPlansWithNoInstalments()
        Dim taksitler = Taksitci.GetInstance.TaksitCari(New TaksitCariParametre With {
            .Periyot = "AY", .Sayi = 3, .Tutar = 100D, .Gunu = 31, .BaslangigTarihi = #3/10/2024#, .FisTarihi = #3/10/2024#})
        Assert.Equal("31.03.2024 30.04.2024 31.05.2024", Dates(taksitler))

        ' An unknown period such as HAFTA, or a count of zero, yields an empty list rather than an
        ' error.
        Assert.Empty(Taksitci.GetInstance.TaksitCari(New TaksitCariParametre With {.Periyot = "HAFTA", .Sayi = 3, .Tutar = 100D}))
        Assert.Empty(Taksitci.GetInstance.TaksitCari(New TaksitCariParametre With {.Periyot = "AY", .Sayi = 0, .Tutar = 100D, .BaslangigTarihi = #3/10/2024#}))
    End Sub

    <Theory>
    <InlineData(1, "03.03.2024 05.03.2024", "03.03.2024")>
    <InlineData(2, "05.03.2024 07.03.2024", "05.03.2024")>
    Public Sub TaksitPosCountsDaysAndModeTwoSkipsHolidays(gecisSekli As Integer, expected As String, vade As String)
        ' Deleting first lets the insert succeed when the row is left from an earlier run.
        TestDatabase.Execute("DELETE FROM BANKA_POS WHERE ID = @p0", 921L)
        TestDatabase.Execute("INSERT INTO BANKA_POS (ID, GECIS_GUNU, BANKA_GECIS_SEKLI) VALUES (@p0, @p1, @p2)", 921L, 2, gecisSekli)
        TestDatabase.Execute("DELETE FROM S_TATILMI WHERE GUNAY BETWEEN @p0 AND @p1", 20240301, 20240320)
        For gun = 1 To 20
            ' Only 2 and 3 March are stored as holidays; every other day from 1 to 20 March is a
            ' working day.
            TestDatabase.Execute("INSERT INTO S_TATILMI (GUNAY, TATILMI) VALUES (@p0, @p1)", 20240300 + gun, gun = 2 OrElse gun = 3)
        Next

        ' Two instalments of 50 each, GECIS_GUNU apart, starting 1 March. Mode 1 counts calendar
        ' days, giving 3 March and then 5 March. Mode 2 counts only working days, skipping the 2nd
        ' and 3rd, giving 5 March and then 7 March.
        Dim taksitler = Taksitci.GetInstance.TaksitPos(2, 921L, #3/1/2024#, 100D)

        Assert.Equal(expected, Dates(taksitler))
        Assert.Equal({50D, 50D}, taksitler.Select(Function(t) t.Tutar))
        ' The POS due date equals the first instalment's date in both modes.
        Assert.Equal(CDate(vade), Taksitci.GetInstance.GetPosVadesi(921L, #3/1/2024#))
    End Sub

    <Theory>
    <InlineData(10, 20, "20.04.2024 20.05.2024", "20.04.2024")>
    <InlineData(25, 5, "05.04.2024 05.05.2024", "05.04.2024")>
    Public Sub KrediKartiPaysAfterTheStatementDay(kesimGunu As Integer, sonOdemeGunu As Integer, expected As String, vade As String)
        TestDatabase.Execute("DELETE FROM BANKA_KART WHERE ID = @p0", 931L)
        TestDatabase.Execute("INSERT INTO BANKA_KART (ID, KESIM_GUNU, SON_ODEME_GUNU) VALUES (@p0, @p1, @p2)", 931L, kesimGunu, sonOdemeGunu)

        ' A purchase on 15 March after a statement on the 10th waits for the April statement and
        ' is paid on 20 April. With a statement on the 25th, the March statement covers it and
        ' payment falls on 5 April.
        Assert.Equal(expected, Dates(Taksitci.GetInstance.TaksitKrediKarti(2, 931L, #3/15/2024#, 0, 100D)))
        Assert.Equal(CDate(vade), Taksitci.GetInstance.GetKrediKartiVadesi(931L, #3/15/2024#))
    End Sub

    <Fact>
    Public Sub KrediKartiVadesiAfterAFebruaryStatement()
        TestDatabase.Execute("DELETE FROM BANKA_KART WHERE ID = @p0", 932L)
        TestDatabase.Execute("INSERT INTO BANKA_KART (ID, KESIM_GUNU, SON_ODEME_GUNU) VALUES (@p0, @p1, @p2)", 932L, 10, 30)

        ' A 15 February purchase reaches the 10 March statement and is due 30 March. A 15 January
        ' purchase reaches the February statement, and its day 30 becomes 28 February.
        Assert.Equal(#3/30/2024#, Taksitci.GetInstance.GetKrediKartiVadesi(932L, #2/15/2024#))
        Assert.Equal(#2/28/2024#, Taksitci.GetInstance.GetKrediKartiVadesi(932L, #1/15/2024#))
    End Sub
End Class
