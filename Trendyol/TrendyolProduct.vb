''' <summary>
''' Groups four lists of item types into one object; each item class declares no members.
''' </summary>
Public Class TrendYolProduct
    ''' <summary>
    ''' Each list property starts as Nothing until assigned, since no constructor creates the lists.
    ''' </summary>
    Public Property sections As List(Of Section)
    Public Property products As List(Of Product)
    Public Property ingredients As List(Of Ingredient)
    Public Property modifierGroups As List(Of ModifierGroup)
End Class
Public Class Section
End Class
Public Class Product
End Class
Public Class Ingredient
End Class
Public Class ModifierGroup
End Class
