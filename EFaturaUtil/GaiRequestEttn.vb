''' <summary>
''' Carries one ettn string, which the constructor stores as given.
''' </summary>
Public Class GaiRequestEttn
    Public Property ettn As String
    Public Sub New(ettn As String)
        Me.ettn = ettn
    End Sub
End Class
