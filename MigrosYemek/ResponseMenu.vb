''' <summary>
''' Carries one menu identifier, set once through the constructor.
''' </summary>
Public Class ResponseMenu
    Public Property menuId As Long
    Public Sub New(id As Long)
        Me.menuId = id
    End Sub
End Class
