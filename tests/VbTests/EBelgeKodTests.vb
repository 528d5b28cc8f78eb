Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports EFaturaUtil
Imports Utility

''' <summary>
''' The codes stored in the database reach the branch and the folder of their document kind.
''' </summary>
Public Class EBelgeKodTests
    Inherits TestBase

    Private Shared Sub SetField(obj As Object, name As String, value As Object)
        obj.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(obj, value)
    End Sub

    <Theory>
    <InlineData(4, Enumlar.BelgeBasımTipi.XmlInternet)>
    <InlineData(11, Enumlar.BelgeBasımTipi.XmlArsiv)>
    <InlineData(13, Enumlar.BelgeBasımTipi.XmlArsivInternetSatisi)>
    <InlineData(6, Enumlar.BelgeBasımTipi.XmlTaxFree)>
    Public Sub StoredPrintTypeReachesItsKind(fisBasimTipi As Integer, beklenen As Enumlar.BelgeBasımTipi)
        Dim belge As New Belge(0, "", CType(-1, Enumlar.BelgeOlusturmaTipi), Nothing)
        SetField(belge, "_fisBasimTipi", fisBasimTipi)
        Assert.Equal(beklenen, belge.FisBasimTipi)
    End Sub

    <Theory>
    <InlineData(0, Enumlar.BelgeGonderimSekli.EArsivFatura)>
    <InlineData(1, Enumlar.BelgeGonderimSekli.Efatura)>
    <InlineData(2, Enumlar.BelgeGonderimSekli.TemelFatura)>
    <InlineData(3, Enumlar.BelgeGonderimSekli.KamuFatura)>
    <InlineData(5, Enumlar.BelgeGonderimSekli.Ihracat)>
    <InlineData(6, Enumlar.BelgeGonderimSekli.TaxFree)>
    <InlineData(7, Enumlar.BelgeGonderimSekli.SGK)>
    <InlineData(9, Enumlar.BelgeGonderimSekli.SgkIlac)>
    <InlineData(10, Enumlar.BelgeGonderimSekli.IDIS)>
    <InlineData(11, Enumlar.BelgeGonderimSekli.YatirimTesvik)>
    Public Sub StoredBuyerTypeReachesItsProfile(eFaturaTip As Integer, beklenen As Enumlar.BelgeGonderimSekli)
        Dim alici = CType(FormatterServices.GetUninitializedObject(GetType(AliciBilgileri)), AliciBilgileri)
        SetField(alici, "_eFaturaTipId", eFaturaTip)
        Assert.Equal(beklenen, alici.EFaturaTipId)
    End Sub

    <Theory>
    <InlineData(Enumlar.BelgeTipi.InvoiceFatura, "KlasorFatura")>
    <InlineData(Enumlar.BelgeTipi.CustomsTaxFree, "KlasorFatura")>
    <InlineData(Enumlar.BelgeTipi.InvoiceArsiv, "KlasorArsiv")>
    <InlineData(Enumlar.BelgeTipi.Irsaliye, "KlasorIrsaliye")>
    <InlineData(Enumlar.BelgeTipi.MustahsilMakbuzu, "KlasorMustahsil")>
    <InlineData(Enumlar.BelgeTipi.AdisyonTarh, "KlasorAdisyon")>
    Public Sub WrittenKindReachesItsFolder(tip As Enumlar.BelgeTipi, klasor As String)
        Dim donus As New XmlDonus With {.FisId = 5, .EBelgeTipi = tip}
        Dim yol = CStr(GetType(XmlDonus).GetMethod("GetFileFullPath", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(donus, Nothing))
        Dim beklenen = CStr(CallByName(EBelgeConsts.GetInstance, klasor, CallType.Get))
        Assert.Equal(Path.Combine(beklenen, "5.xml"), yol)
        Assert.True(Directory.Exists(beklenen))
    End Sub
End Class
