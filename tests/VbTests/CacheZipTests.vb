Imports System.IO
Imports Utility

Public Class CacheZipTests
    Inherits TestBase

    <Fact>
    Public Sub CacheKeepsTheFirstValueUntilItExpires()
        ' A fresh Guid key per test keeps these entries apart from any other test using the same
        ' shared Cache.
        Dim k = Guid.NewGuid.ToString
        ' An expiry argument of 0 leaves nothing retrievable, as the next assertion checks; the
        ' later Add calls omit it.
        Cache.Add(k, "eski", 0)
        Assert.Null(Cache.GetCache(k))
        Cache.Add(k, "a")
        ' A second Add under a key that already holds a live value does not overwrite it: the read
        ' below still gives "a".
        Cache.Add(k, "b")
        Assert.Equal("a", Cache.GetCache(k).Value)
        ' Remove drops the entry before it expires, so GetCache returns Nothing afterwards.
        Cache.Remove(k)
        Assert.Null(Cache.GetCache(k))
    End Sub

    <Fact>
    Public Sub AddDataTableSkipsEmptyTablesAndReplaces()
        Dim k = Guid.NewGuid.ToString
        Dim dt As New DataTable
        dt.Columns.Add("A")
        ' A table with a column but no rows is not stored at all.
        Cache.AddDataTable(k, dt)
        Assert.Null(Cache.GetCache(k))
        dt.Rows.Add("1")
        Cache.AddDataTable(k, dt)
        Dim dt2 = dt.Copy
        ' Unlike Add, AddDataTable replaces an existing entry; Assert.Same checks that the very
        ' instance dt2 is held, not a copy.
        Cache.AddDataTable(k, dt2)
        Assert.Same(dt2, Cache.GetCache(k).Value)
    End Sub

    <Fact>
    Public Sub RemoveInAndRemoveStartsWithDropMatchingKeys()
        Dim k = Guid.NewGuid.ToString
        For Each ad In {"FIS", "CARI", "STOK", "X"}
            Cache.Add(k & ad, ad)
        Next
        ' RemoveIn drops the exact keys it is given; RemoveStartsWith drops every key with the
        ' prefix, which here matches only the X entry.
        Cache.RemoveIn(k & "FIS", k & "CARI")
        Cache.RemoveStartsWith(k & "X")
        ' Expected presence in the order FIS, CARI, STOK, X: only STOK survives.
        Assert.Equal({False, False, True, False}, {"FIS", "CARI", "STOK", "X"}.Select(Function(ad) Cache.GetCache(k & ad) IsNot Nothing).ToArray)
    End Sub

    <Fact>
    Public Sub ZipsAFolderAndBack()
        ' A unique temp folder holds the source, the archive and the output; the Finally block
        ' deletes it with everything under it.
        Dim kok = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString)
        Try
            Directory.CreateDirectory(Path.Combine(kok, "src", "alt"))
            File.WriteAllText(Path.Combine(kok, "src", "a.xml"), "<Fatura/>")
            ' A subfolder and non-ASCII text check that nested paths and the file's encoded text
            ' survive the round trip.
            File.WriteAllText(Path.Combine(kok, "src", "alt", "b.txt"), "Çay")
            Dim zip = Path.Combine(kok, "x.zip")
            ' The archive is written beside the src folder, not inside the folder it packs.
            ZipFileManeger.GetInstance.CreateFromDirectory(Path.Combine(kok, "src"), zip)
            ZipFileManeger.GetInstance.ExtractToDirectory(zip, Path.Combine(kok, "out"))
            Assert.Equal("<Fatura/>", File.ReadAllText(Path.Combine(kok, "out", "a.xml")))
            Assert.Equal("Çay", File.ReadAllText(Path.Combine(kok, "out", "alt", "b.txt")))
        Finally
            Directory.Delete(kok, True)
        End Try
    End Sub
End Class
