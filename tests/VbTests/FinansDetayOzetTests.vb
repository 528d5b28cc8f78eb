Imports Utility

<Collection("Database")>
Public Class FinansDetayOzetTests
    Inherits TestBase

    <Fact>
    Public Sub CreateFinansDetayOzetLeavesTheAccountOutOfBothSides()
        TestDatabase.Connect()
        TestDatabase.Execute("DELETE FROM CARI WHERE ID IN (@p0, @p1)", 941L, 942L)
        TestDatabase.Execute("DELETE FROM FINANS_DETAY WHERE KART_ALACAKLI IN (@p0, @p1)", 941L, 942L)
        TestDatabase.Execute("INSERT INTO CARI (ID) VALUES (@p0), (@p1)", 941L, 942L)
        TestDatabase.Execute("INSERT INTO FINANS_DETAY (KART_ALACAKLI, KART_BORCLU, TUTAR) VALUES (@p0, @p1, @p2)", 941L, 942L, 100D)
        TestDatabase.Execute("INSERT INTO FINANS_DETAY (KART_ALACAKLI, KART_BORCLU, TUTAR) VALUES (@p0, @p1, @p2)", 942L, 941L, 30D)
        ' Lists the cards the summary view returns for the two test accounts, in order, as one
        ' space-separated string.
        Dim kartlar = Function() String.Join(" ", DataLayer.GetInstance.GetList(Of Long)("SELECT KART FROM FINANS_DETAY_CARI_OZET WHERE KART IN (941, 942) ORDER BY KART"))

        ' A view that already leaves the id out is left as it is; one that only holds its digits is not.
        DataLayer.GetInstance.SaveRow("ALTER VIEW [dbo].[FINANS_DETAY_CARI_OZET] AS SELECT FD.KART_ALACAKLI AS KART FROM FINANS_DETAY AS FD WHERE FD.KART_ALACAKLI<>942")
        ' The view text already excludes 942, so the call keeps the view and only 941 shows.
        Util.CreateFinansDetayOzet(942)
        Assert.Equal("941", kartlar())
        ' 94 appears only as digits inside 942, so the view is rebuilt. It then lists each card
        ' once per row it is on, on either side.
        Util.CreateFinansDetayOzet(94)
        Assert.Equal("941 941 942 942", kartlar())

        ' Excluding 941 drops it from both the creditor and debtor sides, leaving 942 twice.
        Util.CreateFinansDetayOzet(941)
        Assert.Equal("942 942", kartlar())
    End Sub
End Class
