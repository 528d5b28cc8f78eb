''' <summary>
''' StroreStatus names a store, its group and an off-date option, while StatusRestoranData holds
''' status text, OPEN or CLOSE per its comment, with an opening time. StatusRestoran wraps that data
''' with a success flag, one structured error and a list of field-level validation errors.
''' </summary>
Public Class StroreStatus
    Public Property storeId As Long
    Public Property storeGroupId As Long
    Public Property storeOffDateOption As String
End Class
Public Class StatusRestoranData
    ''' <summary>
    ''' OPEN:Mağaza aktif
    ''' CLOSE:Mağaza Kapalı
    ''' </summary>
    Public Property status As String
    Public Property openingTime As String
End Class


Public Class StatusRestoranErrorMessage
    Public Property errorCode As String
    Public Property errorTitle As String
    Public Property errorDetail As String
    Public Property isSystemError As Boolean
End Class


Public Class StatusRestoran
    Public Property data As StatusRestoranData
    Public Property success As Boolean
    Public Property errorMessage As StatusRestoranErrorMessage
    Public Property validatonErrorMessages As List(Of StatusRestoranErrorMessageValidatonErrorMessage)
End Class

Public Class StatusRestoranErrorMessageValidatonErrorMessage
    Public Property field As String
    Public Property cause As String
    Public Property errorDetail As String
End Class
