''' <summary>
''' Error flag and message for the result wrappers; the defaults mean no error.
''' </summary>
Public Class ResultBase
    Public IsError As Boolean = False
    Public ErrorMessage As String = String.Empty
End Class
