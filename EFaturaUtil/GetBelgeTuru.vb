Imports Utility
Imports System.IO.Compression
Imports Newtonsoft.Json
Public Class GetBelgeTuru


    ''' <summary>
    ''' Finds the voucher by ID and maps its print type to an e-document kind. Types 3 and 9
    ''' give faturam, the same as an unlisted type.
    ''' </summary>
    Public Shared Function cp(id As Long) As Enumlar.EbelgeTuru
        Dim dl = DataLayer.GetInstance
        ' The ISNULL test in WHERE skips vouchers with a null or 0 print type, so only a
        ' positive type reaches the branches below.
        Dim sorgu = $"SELECT ISNULL(FIS_BASIM_TIPI,0),ID FROM FIS WHERE ISNULL(FIS_BASIM_TIPI,0) > 0 AND ID ={id}"
        Dim ftTip = dl.GetInt(sorgu).Value

        If ftTip = 3 Then
            'Sipariş
            Return Enumlar.EbelgeTuru.faturam
        ElseIf ftTip = 9 Then
            'irsaliye
            Return Enumlar.EbelgeTuru.faturam
        ElseIf ftTip.In(4, 5, 6) Then
            'faturalar 4 alış faturası 5 perakende satış faturası  6 Perakende toplu satış faturası
            Return Enumlar.EbelgeTuru.fatura
        ElseIf ftTip.In(10, 11) Then
            'iade faturalarını 11 perakende toplu iade faturası 10 perakende  iade faturası
            Return Enumlar.EbelgeTuru.iade
        ElseIf ftTip = 13 Then
            Return Enumlar.EbelgeTuru.irsaliye
        Else
            'planlanmadı tahmin sipariş
            Return Enumlar.EbelgeTuru.faturam
        End If
    End Function


    ''' <summary>
    ''' Same mapping as the overload above, but the voucher is found by
    ''' E_FATURA_GIDIS_KODU_GECICI. Quotes are doubled so the value stays inside the SQL
    ''' literal, and Nothing matches a null or empty code.
    ''' </summary>
    Public Shared Function cp(uid As String) As Enumlar.EbelgeTuru
        Dim dl = DataLayer.GetInstance
        Dim sorgu = $"SELECT ISNULL(FIS_BASIM_TIPI,0),ID FROM FIS WHERE ISNULL(FIS_BASIM_TIPI,0) > 0 AND ISNULL(E_FATURA_GIDIS_KODU_GECICI,'') ='{If(uid, "").Replace("'", "''")}'"
        Dim ftTip = dl.GetInt(sorgu).Value

        If ftTip = 3 Then
            'Sipariş
            Return Enumlar.EbelgeTuru.faturam
        ElseIf ftTip = 9 Then
            'irsaliye
            Return Enumlar.EbelgeTuru.faturam
        ElseIf ftTip.In(4, 5, 6) Then
            'faturalar 4 alış faturası 5 perakende satış faturası  6 Perakende toplu satış faturası
            Return Enumlar.EbelgeTuru.fatura
        ElseIf ftTip.In(10, 11) Then
            'iade faturalarını 11 perakende toplu iade faturası 10 perakende  iade faturası
            Return Enumlar.EbelgeTuru.iade
        ElseIf ftTip = 13 Then
            Return Enumlar.EbelgeTuru.irsaliye
        Else
            'planlanmadı tahmin sipariş
            Return Enumlar.EbelgeTuru.faturam
        End If
    End Function
End Class
