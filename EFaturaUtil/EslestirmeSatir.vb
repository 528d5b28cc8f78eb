''' <summary>
''' Holds one matched line item's values as public fields, with Kdv defaulting to -1; only Id has
''' logic. Its setter splits an embedded barcode off the text, so setting Id fills Barkod as a side
''' effect.
''' </summary>
Public Class EslestirmeSatir

	Public SatirNo As String
	Public BirimAd As String
	Public Ad As String
	Public Miktar As Decimal
	Public Barkod As String
	Public Iskonto As Decimal
	Public Fiyat As Decimal
	Public Aciklama As String = String.Empty
	Public KotrolSatirId As String
	Public Kdv As Decimal = -1
	Public TevkifatOran As Decimal
	Public TevkifatKodu As String
	Public Otv As Decimal
	Public OtvKod As String
	Private _id As String
	Public Property Id As String
		Get
			Return _id
		End Get
		Set(value As String)
			' For "X12EAN(8690001)", Split on "(" gives "X12EAN" and "8690001)", so _id becomes
			' "X12" and Barkod becomes "8690001". Replace removes every "EAN" in the first part.
			If (Not IsNothing(value) AndAlso value.Contains("EAN(")) Then
				Dim newValues = value.Split("("c)
				_id = newValues(0).Replace("EAN", "")
				Barkod = newValues(1).Replace(")", "")
			Else
				_id = value
			End If
		End Set
	End Property
End Class
