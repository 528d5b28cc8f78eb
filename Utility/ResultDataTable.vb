' Wraps a DataTable query result with ResultBase's error fields. Helpers test whether rows came
' back, and disposing releases the held table.
Imports System.Data
Imports System.Data.SqlClient

Public Class ResultDataTable
    Inherits ResultBase
    Implements IDisposable

    Public Value As DataTable = Nothing

#Region "Dispose"
    Private _disposed As Boolean = False

    Public Sub New()
    End Sub
    Public Sub New(ByVal data As DataTable)
        Value = data
    End Sub

    ''' <summary>
    ''' NotNothing and HasData apply the same test: no error, a table and at least one row.
    ''' NullOrEmpty is their exact negation.
    ''' </summary>
    Public Function NotNothing() As Boolean
        Return IsError = False AndAlso Not IsNothing(Value) AndAlso Value.Rows.Count > 0
    End Function
    Public Function HasData() As Boolean
        Return IsError = False AndAlso Not IsNothing(Value) AndAlso Value.Rows.Count > 0
    End Function
    Public Function NullOrEmpty() As Boolean
        Return IsError OrElse IsNothing(Value) OrElse Value.Rows.Count = 0
    End Function
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me._disposed Then
            If disposing Then
                ErrorMessage = Nothing
                ' The wrapper owns the table. After Dispose, Value is Nothing and the old table is
                ' disposed, so callers must not keep a reference to it past this point.
                If Not IsNothing(Value) Then
                    Value.Dispose()
                    Value = Nothing
                End If
            End If
            _disposed = True
        End If
    End Sub

    Protected Overrides Sub Finalize()
        ' Passing False leaves the table alone on the finalizer thread.
        Dispose(False)
    End Sub
#End Region
End Class
