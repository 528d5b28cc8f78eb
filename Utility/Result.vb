''' <summary>
''' Generic wrapper pairing a Value with ResultBase's IsError and ErrorMessage. Disposing it clears
''' both fields once.
''' </summary>
Public Class Result(Of T)
    Inherits ResultBase
    Implements IDisposable

    Public Value As T

    Public Function ValueIsNull() As Boolean
        Return IsNothing(Value)
    End Function
#Region "Dispose"
    Private _disposed As Boolean = False
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Only an explicit Dispose clears the fields; the finalizer just sets the flag, and later
    ''' calls do nothing.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me._disposed Then
            If disposing Then
                ErrorMessage = Nothing
                Value = Nothing
            End If
            _disposed = True
        End If
    End Sub

    Protected Overrides Sub Finalize()
        Dispose(False)
    End Sub
#End Region


End Class
