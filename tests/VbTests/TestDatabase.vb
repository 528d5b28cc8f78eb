Imports System.Data.SqlClient
Imports Utility

''' <summary>
''' The SQL Server stand-in that the test command starts: Connect points Start.SetConfig at it, Execute
''' runs a command on it with the values as parameters @p0, @p1, …
''' </summary>
Public Module TestDatabase
    Public ReadOnly ConnectionString As String = "Data Source=127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "14330") &
        ";Initial Catalog=PROGRAM;User ID=sa;Password=Program.1"

    Public Sub Connect()
        Start.SetConfig(ConnectionString, "test")
    End Sub

    Public Sub Execute(sql As String, ParamArray values() As Object)
        Using conx As New SqlConnection(ConnectionString), cmd As New SqlCommand(sql, conx)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            conx.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module

''' <summary>
''' Start.SetConfig sets one connection string for the whole process, so the classes that use the
''' database run one after another.
''' </summary>
<CollectionDefinition("Database")>
Public Class DatabaseCollection
End Class
