''' <summary>
''' Result wrappers for string, integer, boolean and long values, each adding a typed Value to
''' ResultBase. All of them share one dispose pattern that clears the fields once and lets the
''' finalizer only mark the object disposed.
''' </summary>
Public Class ResultString
    Inherits ResultBase
    Implements IDisposable

    ''' <summary>
    ''' Starts as String.Empty rather than Nothing, so a query with no rows yields an empty string.
    ''' </summary>
    Public Value As String = String.Empty

#Region "Dispose"
    Private _disposed As Boolean = False
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' The disposing path clears ErrorMessage and Value. The _disposed flag makes repeated calls
    ''' no-ops.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me._disposed Then
            If disposing Then
                ErrorMessage = Nothing
                ' After Dispose, a string Value is Nothing, not String.Empty.
                Value = Nothing
            End If
            _disposed = True
        End If
    End Sub

    ''' <summary>
    ''' There is nothing unmanaged to release, so the finalizer only sets the flag.
    ''' </summary>
    Protected Overrides Sub Finalize()
        Dispose(False)
    End Sub
#End Region
End Class

Public Class ResulInteger
    Inherits ResultBase
    Implements IDisposable

    ''' <summary>
    ''' Defaults to 0, so a query with no rows and a stored zero look the same unless IsError is
    ''' checked.
    ''' </summary>
    Public Value As Integer

#Region "Dispose"
    Private _disposed As Boolean = False
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me._disposed Then
            If disposing Then
                ErrorMessage = Nothing
                ' Assigning Nothing to an Integer sets it to 0.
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

Public Class ResulBoolen
    Inherits ResultBase
    Implements IDisposable

    Public Value As Boolean
#Region "Dispose"
    Private _disposed As Boolean = False
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me._disposed Then
            If disposing Then
                ErrorMessage = Nothing
                ' Assigning Nothing to a Boolean sets it to False.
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

Public Class ResulLong
    Inherits ResultBase
    Implements IDisposable

    Public Value As Long

#Region "Dispose"
    Private _disposed As Boolean = False
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me._disposed Then
            If disposing Then
                ErrorMessage = Nothing
                ' Assigning Nothing to a Long sets it to 0.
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

''' <summary>
''' Same shape as ResulBoolen. IsConnetDatabase returns this type, while GetBoolen returns
''' ResulBoolen.
''' </summary>
Public Class ResultBool
    Inherits ResultBase
    Implements IDisposable

    Public Value As Boolean
#Region "Dispose"
    Private _disposed As Boolean = False
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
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
