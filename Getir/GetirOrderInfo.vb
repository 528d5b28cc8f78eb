' Plain data classes describing a marketplace order, its restaurant, and a product tree in which
' categories hold products and option categories hold options that can hold further option
' categories. GetirOrderInfo is the central type. Each of its date setters trims the incoming
' value and converts it to local time before storing it. GetAddres flattens the client's delivery
' address into one display string.
Imports Entegrasyon.Entities.Enums
Imports Entegrasyon.Entities.Other_Marketplaces
Imports Entegrasyon.ENTITIES.Siparis
Imports Utility.Utility.Global_Variables
Imports Extensions

Public Class GetirOrderInfo

	Public Property id As String
	Public Property status As Integer
	Public Property isScheduled As Boolean
	Public Property confirmationId As String
	Public Property client As Client
	Public Property courier As Courier
	Public Property products As List(Of Product)
	Public Property clientNote As String
	Public Property totalPrice As Decimal
	Public Property totalDiscountedPrice As Decimal

	''' <summary>
	''' Public backing field, so assigning it directly skips the trimming and local-time conversion
	''' that the checkoutDate setter applies.
	''' </summary>
	Public Property _checkoutDate As DateTime

	Public Property checkoutDate As DateTime
		Get
			Return _checkoutDate
		End Get
		Set(value As DateTime)
			' Rebuilding from year through second drops milliseconds and smaller ticks but keeps
			' Kind. ToLocalTime then shifts Utc and Unspecified values by the machine's offset and
			' leaves Local values unchanged. For example, 12:30:45.678 Utc becomes 12:30:45 and
			' then 15:30:45 on a UTC+3 machine.
			_checkoutDate = New DateTime(value.Year, value.Month, value.Day, value.Hour, value.Minute, value.Second, value.Kind).ToLocalTime()
		End Set
	End Property

	''' <summary>
	''' Unlike the other date backing fields this one is Private, so scheduledDate is the only way
	''' to set it.
	''' </summary>
	Private _scheduledDate As DateTime

	Public Property scheduledDate As DateTime
		Get
			Return _scheduledDate
		End Get
		Set(value As DateTime)
			_scheduledDate = New DateTime(value.Year, value.Month, value.Day, value.Hour, value.Minute, value.Second, value.Kind).ToLocalTime()
		End Set
	End Property

	''' <summary>
	''' The same pattern applies to verifyDate and the later date properties: each public underscore
	''' field bypasses its property's conversion.
	''' </summary>
	Public Property _verifyDate As DateTime

	Public Property verifyDate As DateTime
		Get
			Return _verifyDate
		End Get
		Set(value As DateTime)
			_verifyDate = New DateTime(value.Year, value.Month, value.Day, value.Hour, value.Minute, value.Second, value.Kind).ToLocalTime()
		End Set
	End Property

	Public Property _scheduleVerifiedDate As DateTime

	Public Property scheduleVerifiedDate As DateTime
		Get
			Return _scheduleVerifiedDate
		End Get
		Set(value As DateTime)
			_scheduleVerifiedDate = New DateTime(value.Year, value.Month, value.Day, value.Hour, value.Minute, value.Second, value.Kind).ToLocalTime
		End Set
	End Property

	Public Property _prepareDate As DateTime

	Public Property prepareDate As DateTime
		Get
			Return _prepareDate
		End Get
		Set(value As DateTime)
			_prepareDate = New DateTime(value.Year, value.Month, value.Day, value.Hour, value.Minute, value.Second, value.Kind).ToLocalTime
		End Set
	End Property

	Public Property _handoverDate As DateTime

	Public Property handoverDate As DateTime
		Get
			Return _handoverDate
		End Get
		Set(value As DateTime)
			_handoverDate = New DateTime(value.Year, value.Month, value.Day, value.Hour, value.Minute, value.Second, value.Kind).ToLocalTime
		End Set
	End Property

	Public Property _reachDate As DateTime

	Public Property reachDate As DateTime
		Get
			Return _reachDate
		End Get
		Set(value As DateTime)
			_reachDate = New DateTime(value.Year, value.Month, value.Day, value.Hour, value.Minute, value.Second, value.Kind).ToLocalTime
		End Set
	End Property

	Public Property _deliverDate As DateTime

	Public Property deliverDate As DateTime
		Get
			Return _deliverDate
		End Get
		Set(value As DateTime)
			_deliverDate = New DateTime(value.Year, value.Month, value.Day, value.Hour, value.Minute, value.Second, value.Kind).ToLocalTime
		End Set
	End Property

	Public Property deliveryType As Integer
	Public Property isEcoFriendly As Boolean
	Public Property doNotKnock As Boolean
	Public Property restaurant As Restaurant
	Public Property paymentMethod As Integer
	Public Property paymentMethodText As PaymentMethodText
	Public Property cancelNote As String
	Public Property cancelReason As CancelReason

	''' <summary>
	''' Assumes client is set: only deliveryAddress is checked for Nothing, and without it the
	''' method returns an empty string.
	''' </summary>
	Public Function GetAddres() As String
		If Not IsNothing(client.deliveryAddress) Then
			' Starts from the street address and appends labelled parts in a fixed order (number,
			' floor, flat, directions). A part is added only when it passes ExNotEmpty. For
			' example, address "A Sk." with aptNo "5" and floor "2" gives "A Sk. No :5 Kat :2".
			Dim Adres = client.deliveryAddress.address

			' aptNo, floor and doorNo go through ToString before the check, while description is
			' tested directly.
			If client.deliveryAddress.aptNo.ToString.ExNotEmpty Then
				Adres += " No :" + client.deliveryAddress.aptNo
			End If


			If client.deliveryAddress.floor.ToString.ExNotEmpty Then
				Adres += " Kat :" + client.deliveryAddress.floor
			End If

			If client.deliveryAddress.doorNo.ToString.ExNotEmpty Then
				Adres += " Daire :" + client.deliveryAddress.doorNo
			End If

			If client.deliveryAddress.description.ExNotEmpty Then
				Adres += " Tarif :" + client.deliveryAddress.description
			End If


			Return Adres

		Else
			Return String.Empty
		End If
	End Function
End Class

Public Class CancelOption
	Public Property id As String
	Public Property message As String

End Class

Public Class Restaurant
	Public Property id As String
	Public Property averagePreparationTime As Integer
	Public Property status As Integer
	Public Property isCourierAvailable As Boolean
	Public Property name As String
End Class

Public Class OptionX
	Public Property id As String
	Public Property name As Name
	Public Property type As Integer
	Public Property price As Decimal
	Public Property weight As Decimal
	Public Property status As Integer
	Public Property product As String
	Public Property optionCategories As List(Of OptionCategory)
	''' <summary>
	''' Public fields rather than properties, set alongside the option's data. TanimsizUrunAd starts
	''' as an empty string, not Nothing.
	''' </summary>
	Public TanimsizUrunAd As String = String.Empty
	Public Barkod As String
End Class

Public Class OptionCategory
	Public Property id As String
	Public Property name As Name
	Public Property minCount As Decimal
	Public Property maxCount As Decimal
	Public Property weight As Decimal
	Public Property status As Integer
	''' <summary>
	''' Each option can carry its own optionCategories, so options and categories can nest to any
	''' depth.
	''' </summary>
	Public Property options As List(Of OptionX)

End Class

Public Class Description
	Public Property tr As String
	Public Property en As String
End Class

Public Class ProductCategory
	Public Property id As String
	Public Property name As Name
	Public Property restaurant As String
	Public Property products As List(Of Product)
	Public Property isApproved As Boolean
	Public Property weight As Integer
	Public Property status As Integer
	Public Property chainProductCategory As String

End Class


''' <summary>
''' Top-level wrapper whose categories each hold their own product list.
''' </summary>
Public Class Pruducts
	Public Property productCategories As List(Of ProductCategory)

End Class
