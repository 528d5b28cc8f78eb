' Plain data shapes for request and response bodies, each response wrapping a data list with a
' success flag and two error fields. Status and StatusCancel carry order state changes, ListClass
' wraps a single store id into a list, and Response joins its two error strings into one message.
Imports Utility

Public Class MigrosRoot
    Public Property data As List(Of Datum)
    Public Property success As Boolean
    Public Property errorMessage As Object
    Public Property validatonErrorMessages As Object
End Class
Public Class Status
    Public Property orderId As Long
    Public Property storeId As Long
    Public Property orderStatus As String
    Public Property cancelReason As String
End Class
''' <summary>
''' Unlike Status, which names the store, the cancel body names the user and whether that user is
''' notified.
''' </summary>
Public Class StatusCancel
    Public Property orderId As Long
    Public Property userId As Long
    Public Property notifyUser As Boolean
    Public Property cancelReason As String
End Class
Public Class Response
    Public Property success As Boolean
    Public Property errorMessage As String
    Public Property validatonErrorMessages As String
    Public ReadOnly Property Message As String
        Get
            ' A space follows each part, and a Nothing string joins as empty, so errorMessage
            ' "Bad" with "x" gives "Bad x ", and two Nothing values give two spaces.
            Return Me.errorMessage + " " + Me.validatonErrorMessages + " "
        End Get
    End Property
End Class
Public Class MigrosYemekIptalSebebi
    Public Property name As String
    Public Property description As String
End Class
Public Class ResponseCancelDatum
    ''' <summary>
    ''' Each cancel reason is a name with its description.
    ''' </summary>
    Public Property data As List(Of MigrosYemekIptalSebebi)
    Public Property success As Boolean
    Public Property errorMessage As Object
    Public Property validatonErrorMessages As Object
End Class

''' <summary>
''' Kategorilerdeki ürünler.
''' </summary>
Public Class MenuProuct
    Public Property id As Long
    Public Property menuId As Long
    Public Property productId As Long
    Public Property productName As String
    Public Property defaultPrimaryPrice As Long
    Public Property defaultPrimaryDiscountedPrice As Long
    Public Property status As String
End Class
Public Class ResponseMenuProuct
    Public Property data As List(Of MenuProuct)
    Public Property success As Boolean
    Public Property errorMessage As Object
    Public Property validatonErrorMessages As Object
End Class
Public Class ListClass
    ''' <summary>
    ''' This is a public field, not a property, and the constructor always seeds it with exactly the
    ''' one store id passed in.
    ''' </summary>
    Public storeIds As List(Of Long)
    Public Sub New(s As Long)
        storeIds = New List(Of Long)
        storeIds.Add(s)
    End Sub
End Class
Public Class StoreMenu
    Public Property id As Long
    Public Property storeId As Long
    Public Property menuId As Long
    Public Property storeGroupId As Long
End Class
Public Class ResponseStoreMenu
    Public Property data As List(Of StoreMenu)
    Public Property success As Boolean
    Public Property errorMessage As Object
    Public Property validatonErrorMessages As Object
End Class
Public Class Datum
End Class
