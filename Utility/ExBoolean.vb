''' <summary>
''' Result object carrying a Boolean outcome, an optional message and an error flag. The
''' parameterless constructor is private, so outside code builds one through the Value constructor
''' or the shared factories. True_ and False_ set the value with or without a message. Error_ sets
''' Value to False and HasError to True, which lets callers tell a failure apart from a plain
''' negative answer.
''' </summary>
Public Class ExBoolean
    Public Value As Boolean
    Public Message As String
    Public HasError As Boolean = false
    Private Sub New()
        
    End Sub
    Public Sub New(value As Boolean)
        Me.Value = value
    End Sub

    ''' <summary>
    ''' Produces the same result as New ExBoolean(value).
    ''' </summary>
    Public Shared Function Istance(value As Boolean) As ExBoolean
        Dim item As New ExBoolean() 
        item.Value = value
        Return item
    End Function

    Public Shared Function True_() As ExBoolean
        Dim item As New ExBoolean() 
        item.[Value] = True
        Return item
    End Function

    Public Shared Function True_(message As String) As ExBoolean
        Dim item As New ExBoolean() 
        item.[Value] = True
        item.Message = message
        Return item
    End Function

    Public Shared Function False_() As ExBoolean
        Dim item As New ExBoolean() 
        item.[Value] = False
        Return item
    End Function

    Public Shared Function False_(message As String) As ExBoolean
        Dim item As New ExBoolean() 
        item.[Value] = False
        item.Message = message
        Return item
    End Function

    Public Shared Function Error_(Optional message As String = "ERROR") As ExBoolean
        Dim item As New ExBoolean() 
        item.Value = false
        item.Message = message
        item.HasError = True
        Return item
    End Function

End Class
