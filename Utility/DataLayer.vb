' Runs raw SQL text against the database in Sabitler.ConnectionString through one lazily built
' shared instance, with a new connection for each call that is disposed before the call returns.
' The typed methods return result wrappers with Value, IsError and ErrorMessage. The Dapper-based
' generic methods return the data itself and give Nothing on failure. Failures are caught, not
' rethrown, and logged through LogFile with the method tag and the SQL text, except in
' IsConnetDatabase. The caching overloads store results in Cache under the SQL text joined with a
' key prefix.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Runtime.Caching
Imports Dapper

Public Class DataLayer
    ''' <summary>
    ''' Lazy(Of T) in its default mode builds the instance once, on the first GetInstance read, even
    ''' when several threads race for it.
    ''' </summary>
    Private Shared ReadOnly Lazy As New Lazy(Of DataLayer)(Function() New DataLayer())

    Public Shared ReadOnly Property GetInstance() As DataLayer
        Get
            Return Lazy.Value
        End Get
    End Property
    ''' <summary>
    ''' Private, so GetInstance is the only way to obtain an instance.
    ''' </summary>
    Private Sub New()
    End Sub


    ''' <summary>
    ''' Runs the full IsConnetDatabase round trip on every read; True means that check failed, for
    ''' example by timeout or a refused login.
    ''' </summary>
    Public ReadOnly Property NotIsConnetDatabase() As Boolean
        Get
            Return Not IsConnetDatabase().Value
        End Get
    End Property

    ''' <summary>
    ''' Opens a connection and runs SELECT 1 to prove the server answers. Any failure, in Open or in
    ''' the query, gives Value False, IsError True and the exception message. Nothing is written to
    ''' the log here.
    ''' </summary>
    Public Function IsConnetDatabase() As ResultBool
        Dim resultBool As New ResultBool()

        Using conx As New SqlConnection(Sabitler.ConnectionString)
            Try
                conx.Open()
                Using cmd As New SqlCommand("SELECT 1", conx)
                    ' CommandTimeout limits only the query; Open waits for the connect timeout set
                    ' in the connection string.
                    cmd.CommandTimeout = 5
                    cmd.ExecuteScalar()
                    resultBool.Value = True
                End Using
            Catch ex As Exception
                resultBool.ErrorMessage = ex.Message
                resultBool.Value = False
                resultBool.IsError = True
            End Try
        End Using

        Return resultBool
    End Function

    ''' <summary>
    ''' Runs the text as a non-query with no time limit, since timeout 0 means wait indefinitely.
    ''' Returns True once it completes and False after logging any failure. The affected-row count
    ''' is discarded, so an UPDATE that touches no rows still returns True.
    ''' </summary>
    Public Function SaveRow(ByRef sql As String) As Boolean

        Using conx As New SqlConnection(Sabitler.ConnectionString)
            Try
                conx.Open()
                Using cmd As New SqlCommand(sql, conx)
                    cmd.CommandTimeout = 0
                    cmd.ExecuteNonQuery()
                    Return True
                End Using
            Catch ex As Exception
                LogFile.GetInstance.Log(ex, Me.GetType().Name & "/SaveRow(sql As String)/ " & sql)
                Return False
            End Try
        End Using
    End Function

    ''' <summary>
    ''' There is no Open call, because SqlDataAdapter.Fill opens a closed connection itself and
    ''' closes it again. On failure Value stays Nothing, so NullOrEmpty is True and HasData is
    ''' False.
    ''' </summary>
    Public Function GetDataTable(ByRef sql As String) As ResultDataTable
        Dim result As New ResultDataTable

        Using conx As New SqlConnection(Sabitler.ConnectionString)
            Try
                Using cmd As New SqlCommand(sql, conx)
                    cmd.CommandTimeout = 0

                    Using dataAdapter As New SqlDataAdapter(cmd)
                        Using dt As New DataTable
                            dataAdapter.Fill(dt)
                            result.Value = dt
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                LogFile.GetInstance.Log(ex, Me.GetType().Name & "/GetDataTable(sql As String)/ " & sql)
                result.ErrorMessage = ex.Message
                result.IsError = True
            End Try

        End Using

        Return result
    End Function

    ''' <summary>
    ''' Reads only the first column of the first row, because Exit While stops after one Read. With
    ''' no rows, Value stays 0 and IsError stays False, so an empty result looks the same as a
    ''' stored zero.
    ''' </summary>
    Public Function GetInt(ByRef sql As String) As ResulInteger
        Dim result As New ResulInteger()

        Using conx As New SqlConnection(Sabitler.ConnectionString)
            Try
                conx.Open()
                Using cmd As New SqlCommand(sql, conx)
                    cmd.CommandTimeout = 0
                    Using dataReader = cmd.ExecuteReader()
                        While dataReader.Read
                            result.Value = Sabitler.Conv.CInt_(dataReader(0), 0)
                            Exit While
                        End While
                    End Using
                End Using
            Catch ex As Exception
                LogFile.GetInstance.Log(ex, Me.GetType().Name & "/GetInt/ " & sql)
                result.ErrorMessage = ex.Message
                result.IsError = True
            End Try

        End Using

        Return result
    End Function

    ''' <summary>
    ''' Same shape as GetInt, converting through Sabitler.Conv.CBool_; an empty result leaves Value
    ''' False.
    ''' </summary>
    Public Function GetBoolen(ByRef sql As String) As ResulBoolen
        Dim result As New ResulBoolen()

        Using conx As New SqlConnection(Sabitler.ConnectionString)
            Try
                conx.Open()
                Using cmd As New SqlCommand(sql, conx)
                    cmd.CommandTimeout = 0
                    Using dataReader = cmd.ExecuteReader()
                        While dataReader.Read
                            result.Value = Sabitler.Conv.CBool_(dataReader(0), False)
                            Exit While
                        End While
                    End Using
                End Using
            Catch ex As Exception
                LogFile.GetInstance.Log(ex, Me.GetType().Name & "/GetInt/ " & sql)
                result.ErrorMessage = ex.Message
                result.IsError = True
            End Try

        End Using
        Return result
    End Function

    ''' <summary>
    ''' Same shape as GetInt for Long values; an empty result leaves Value 0.
    ''' </summary>
    Public Function GetLong(ByRef sql As String) As ResulLong
        Dim result As New ResulLong()

        Using conx As New SqlConnection(Sabitler.ConnectionString)
            Try
                conx.Open()
                Using cmd As New SqlCommand(sql, conx)
                    cmd.CommandTimeout = 0
                    Using dataReader = cmd.ExecuteReader()
                        While dataReader.Read
                            result.Value = Sabitler.Conv.Clng_(dataReader(0), 0L)
                            Exit While
                        End While
                    End Using
                End Using
            Catch ex As Exception
                LogFile.GetInstance.Log(ex, Me.GetType().Name & "/GetLong/ " & sql)
                result.ErrorMessage = ex.Message
                result.IsError = True
            End Try

        End Using
        Return result
    End Function

    ''' <summary>
    ''' Takes the first column of the first row as text. No rows leaves String.Empty, and a NULL
    ''' column also gives String.Empty because DBNull.ToString returns it, so the two cases look
    ''' alike.
    ''' </summary>
    Public Function GetString(ByRef sql As String) As ResultString
        Dim result As New ResultString()

        Using conx As New SqlConnection(Sabitler.ConnectionString)
            Try
                conx.Open()
                Using cmd As New SqlCommand(sql, conx)
                    cmd.CommandTimeout = 0
                    Using dataReader = cmd.ExecuteReader()
                        While dataReader.Read
                            result.Value = dataReader(0).ToString
                            Exit While
                        End While
                    End Using
                End Using
            Catch ex As Exception
                LogFile.GetInstance.Log(ex, Me.GetType().Name & "/GetString/ " & sql)
                result.ErrorMessage = ex.Message
                result.IsError = True
            End Try
        End Using
        Return result
    End Function

    ''' <summary>
    ''' There is no Exit While, so every row is read and each one overwrites Value: rows "a", "b",
    ''' "c" give "c". The query's ORDER BY decides which row counts as last.
    ''' </summary>
    Public Function GetStringLastRow(ByRef sql As String) As ResultString
        Dim result As New ResultString()

        Using conx As New SqlConnection(Sabitler.ConnectionString)
            Try
                conx.Open()
                Using cmd As New SqlCommand(sql, conx)
                    cmd.CommandTimeout = 0

                    Using dataReader = cmd.ExecuteReader()
                        While dataReader.Read
                            result.Value = dataReader(0).ToString
                        End While
                    End Using
                End Using
            Catch ex As Exception
                LogFile.GetInstance.Log(ex, Me.GetType().Name & "/GetString/ " & sql)
                result.ErrorMessage = ex.Message
                result.IsError = True
            End Try
        End Using
        Return result
    End Function

    ''' <summary>
    ''' The Dapper arguments are positional: no parameters, no transaction, buffered True (all rows
    ''' are read before the connection closes) and timeout 0. Dapper opens the closed connection
    ''' itself. An empty result gives an empty list, but a failure gives Nothing, so callers must
    ''' test for Nothing.
    ''' </summary>
    Public Function GetList(Of T)(sql As String) As List(Of T)
        Using conx As New SqlConnection(Sabitler.ConnectionString)
            Try
                Return conx.Query(Of T)(sql, Nothing, Nothing, True, 0).ToList()
            Catch ex As Exception
                LogFile.GetInstance.Log(ex, Me.GetType().Name & "/GetList/ " & sql)
                Return Nothing
            End Try
        End Using
    End Function

    ''' <summary>
    ''' SingleOrDefault gives T's default when there are no rows (Nothing, or 0 for numbers). Two or
    ''' more rows throw, and that failure is logged and also ends in the default, so the caller
    ''' cannot tell the cases apart.
    ''' </summary>
    Public Function GetValue(Of T)(sql As String) As T
        Using conx As New SqlConnection(Sabitler.ConnectionString)
            Try
                Return conx.Query(Of T)(sql).SingleOrDefault()
            Catch ex As Exception
                LogFile.GetInstance.Log(ex, Me.GetType().Name & "/GetValue/ " & sql)
                Return Nothing
            End Try
        End Using
    End Function

    ''' <summary>
    ''' The cache key is the SQL text with keyPrefix appended: "SELECT 1" with "LOCAL" gives "SELECT
    ''' 1LOCAL". Different prefixes keep separate entries for the same query.
    ''' </summary>
    Public Function GetValue(Of T)(sql As String, hasCache As Boolean, Optional durationMunite As Integer = 120, Optional keyPrefix As String = "LOCAL") As T
        Using conx As New SqlConnection(Sabitler.ConnectionString)
            Try
                If hasCache Then
                    Dim cached As CacheItem = Cache.GetCache(sql & keyPrefix)
                    If Not IsNothing(cached) AndAlso Not IsNothing(cached.Value) Then
                        ' A cached value must convert to T through Convert.ChangeType. If it
                        ' cannot, the exception is caught and the default is returned without
                        ' querying.
                        Return CType(Convert.ChangeType(cached.Value, GetType(T)), T)
                    End If

                End If


                Dim rValue As T = conx.Query(Of T)(sql).SingleOrDefault()

                ' Nothing is never stored. A numeric result is stored only when
                ' Sabitler.Conv.Clng_ gives it a nonzero value, so a result of 0 is queried again
                ' on every call, while 7 or "ABC" is cached for durationMunite.
                If hasCache AndAlso Not IsNothing(rValue) Then
                    If Not IsNumeric(rValue) OrElse Sabitler.Conv.Clng_(rValue, 0L) <> 0 Then
                        Cache.Add(sql & keyPrefix, rValue, durationMunite)
                    End If
                End If

                Return rValue
            Catch ex As Exception
                LogFile.GetInstance.Log(ex, Me.GetType().Name & "/GetValue/ " & sql)
                Return Nothing
            End Try
        End Using
    End Function


    ''' <summary>
    ''' A one-argument call binds to the uncached GetList above, because VB prefers the overload
    ''' that needs no omitted optional arguments. Here the cache is read before any connection is
    ''' created.
    ''' </summary>
    Public Function GetList(Of T)(sql As String, Optional hasCache As Boolean = False, Optional durationMunite As Integer = 120, Optional keyPrefix As String = "LOCAL") As List(Of T)
        Try
            If hasCache Then
                Dim cached As CacheItem = Cache.GetCache(sql & keyPrefix)
                If Not IsNothing(cached) AndAlso Not IsNothing(cached.Value) Then
                    ' TryCast gives Nothing if the entry under this key holds another type, for
                    ' example a value stored by GetValue with the same SQL and prefix.
                    Return TryCast(cached.Value, List(Of T))
                End If

            End If

            Using conx As New SqlConnection(Sabitler.ConnectionString)
                Dim rValue As List(Of T) = conx.Query(Of T)(sql, Nothing, Nothing, True, 0).ToList()

                ' Empty lists are not cached, so a query that returns no rows runs again on each
                ' call.
                If hasCache AndAlso Not IsNothing(rValue) AndAlso rValue.Count > 0 Then
                    Cache.Add(sql & keyPrefix, rValue, durationMunite)
                End If

                Return rValue
            End Using

        Catch ex As Exception
            LogFile.GetInstance.Log(ex, Me.GetType().Name & "/GetList/ " & sql)
            Return Nothing
        End Try
    End Function


End Class
