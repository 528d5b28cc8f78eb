' Plain property classes hold an order line, the notes on it and the items sold along with it,
' with no logic of their own.
Imports Dapper
Imports Extensions
Imports Newtonsoft.Json


''' <summary>
''' The two list properties have no initialiser, so they stay Nothing until assigned, and readers
''' must check for that.
''' </summary>
Public Class OrderRow
    Public Property id As Integer
    Public Property siparisId As Integer
    Public Property stokkartbirimbarkodId As Integer
    Public Property barkod As String
    Public Property adi As String
    Public Property miktar As Decimal
    Public Property fiyat As Decimal
    Public Property notlarToplam As Decimal
    Public Property tutar As Decimal
    Public Property eksikMiktar As Decimal
    Public Property eksikTutar As Decimal
    ''' <summary>
    ''' DateTime is a value type, so an unset eklemeZamani is DateTime.MinValue rather than Nothing.
    ''' </summary>
    Public Property eklemeZamani As DateTime
    Public Property musteriNotu As String
    Public Property birlikteSatilanlar As List(Of RowBirlikteSatilanlar)
    Public Property notlar As List(Of RowNotlar)
End Class

''' <summary>
''' Each note carries its own quantity, price and total; nothing here computes tutar or links it to
''' notlarToplam.
''' </summary>
Public Class RowNotlar

    Public Property id As Integer
    Public Property siparisId As Integer
    Public Property siparisurunId As Integer
    Public Property notId As Integer
    Public Property adi As String
    Public Property miktar As Decimal
    Public Property fiyat As Decimal
    Public Property tutar As Decimal
    Public Property eklemeZamani As DateTime
End Class

''' <summary>
''' Repeats OrderRow's scalar fields and adds ustId, but has no nested lists, so these items cannot
''' carry notes or further items themselves.
''' </summary>
Public Class RowBirlikteSatilanlar
    Public Property id As Integer
    Public Property siparisId As Integer
    Public Property ustId As Integer
    Public Property stokkartbirimbarkodId As Integer
    Public Property barkod As String
    Public Property adi As String
    Public Property miktar As Decimal
    Public Property fiyat As Decimal
    Public Property notlarToplam As Decimal
    Public Property tutar As Decimal
    Public Property eksikMiktar As Decimal
    Public Property eksikTutar As Decimal
    Public Property eklemeZamani As DateTime
End Class
