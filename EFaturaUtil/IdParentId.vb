''' <summary>
''' Holds one row of the LOKASYON id and parent query.
''' </summary>
Public Class IdParentId
    Public Property ID As Long
    Public Property USTID As Long
End Class
