''' <summary>
''' Three-state boolean stored as an integer: -1 means unset, 1 true and 0 false. Value reads True
''' only for 1, so unset and false both read False. IsNotting, IsTrue and IsFalse tell the three
''' states apart, and SetNothing returns to unset.
''' </summary>
Public Class ExBool
    Private _value As Integer = - 1
    Public Property Value As Boolean
    Get
        If _value = 1 Then Return True
        Return False
    End Get
    Set(deger As Boolean)
        _value = Sabitler.Conv.CInt_(deger)
    End Set
    End Property
    Public ReadOnly Property IsNotting As Boolean
        Get
            Return _value = - 1
        End Get
    End Property
    Public Sub SetNothing()
        _value = - 1
    End Sub
    Public ReadOnly Property IsTrue As Boolean
        Get
            Return _value = 1
        End Get
    End Property
    Public ReadOnly Property IsFalse As Boolean
        Get
            Return _value = 0
        End Get
    End Property
End Class
