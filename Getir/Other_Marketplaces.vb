Namespace Global.Entegrasyon.Entities.Other_Marketplaces

	Public Class Client
		''' <summary>
		''' The only data a Client carries; it stays Nothing until set, so check it before reading
		''' its fields.
		''' </summary>
		Public Property deliveryAddress As DeliveryAddress
	End Class

	Public Class DeliveryAddress
		Public Property address As String
		''' <summary>
		''' All address parts, floor and door numbers included, are kept as text, so a value like
		''' "2A" is not rejected.
		''' </summary>
		Public Property aptNo As String
		Public Property floor As String
		Public Property doorNo As String
		Public Property description As String
	End Class

	Public Class Courier
	End Class

	Public Class Product
	End Class

	Public Class PaymentMethodText
	End Class

	Public Class CancelReason
	End Class

	Public Class Name
	End Class

End Namespace
