' Holds a first and last name pair and tells whether both are usable.
Imports Extensions.Extensions

Public Class NameParts
    Public Property FirstName As String
    Public Property LastName As String

    Public Sub New(ByVal firstName As String, ByVal lastName As String)

        Me.FirstName = firstName
        Me.LastName = lastName

    End Sub

    ''' <summary>
    ''' Gives False when either name is ExEmpty or shorter than two characters: "Al"/"Li" passes,
    ''' "A"/"Li" fails.
    ''' </summary>
    Public Function IsValid() As Boolean

        If FirstName.ExEmpty OrElse LastName.ExEmpty OrElse FirstName.Length < 2 OrElse LastName.Length < 2 Then
            Return False
        End If
        Return True

    End Function

End Class
