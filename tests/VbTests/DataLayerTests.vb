Imports System.IO
Imports Utility

''' <summary>
''' Classes in the Database collection do not run in parallel with each other, since they share one
''' test database.
''' </summary>
<Collection("Database")>
Public Class DataLayerTests
    Inherits TestBase

    Public Sub New()
        ' Each test starts connected to the test database, because SetConfig in one test repoints
        ' the shared configuration.
        TestDatabase.Connect()
    End Sub

    <Fact>
    Public Sub SetConfigConnectsAndThrowsWhereNothingListens()
        Try
            Assert.True(Start.SetConfig(TestDatabase.ConnectionString, "test"))
            ' Port 1 on the loopback address gets no connection within the two-second timeout, and
            ' SetConfig reports this by throwing UtilityException rather than returning False.
            Assert.Throws(Of UtilityException)(Function() Start.SetConfig("Data Source=127.0.0.1,1;User ID=sa;Password=x;Connect Timeout=2", "test"))
        Finally
            ' Restores the test connection even when an assertion fails, so later tests do not
            ' inherit the failed configuration.
            TestDatabase.Connect()
        End Try
    End Sub

    <Fact>
    Public Sub ReadsRowsThroughEachGetter()
        ' Fixed ids are deleted first so that reruns can insert them again.
        TestDatabase.Execute("DELETE FROM BANKA_KART WHERE ID IN (@p0, @p1)", 901L, 902L)
        TestDatabase.Execute("INSERT INTO BANKA_KART (ID, KESIM_GUNU, SON_ODEME_GUNU) VALUES (@p0, @p1, @p2)", 901L, 10, 20)
        TestDatabase.Execute("INSERT INTO BANKA_KART (ID, KESIM_GUNU, SON_ODEME_GUNU) VALUES (@p0, @p1, @p2)", 902L, 25, 5)
        TestDatabase.Execute("DELETE FROM S_TATILMI WHERE GUNAY = @p0", 20300101)
        TestDatabase.Execute("INSERT INTO S_TATILMI (GUNAY, TATILMI) VALUES (@p0, @p1)", 20300101, True)
        Dim db = DataLayer.GetInstance
        Dim sql = "SELECT ID, KESIM_GUNU FROM BANKA_KART WHERE ID IN (901, 902) ORDER BY ID"

        Dim dt = db.GetDataTable(sql).Value
        ' The ID column comes back typed as Long.
        Assert.Equal(GetType(Long), dt.Columns("ID").DataType)
        Assert.Equal(25, dt.Rows(1)("KESIM_GUNU"))
        ' The single-value getters read the first column of the first row (901), GetStringLastRow
        ' reads the last row (902), and GetList collects the whole column.
        Assert.Equal(901, db.GetInt(sql).Value)
        Assert.Equal(901L, db.GetLong(sql).Value)
        Assert.Equal("901", db.GetString(sql).Value)
        Assert.Equal("902", db.GetStringLastRow(sql).Value)
        Assert.Equal({901L, 902L}, db.GetList(Of Long)(sql))
        Assert.True(db.GetBoolen("SELECT TATILMI FROM S_TATILMI WHERE GUNAY = 20300101").Value)
    End Sub

    <Fact>
    Public Sub GetValueServesASecondReadFromTheCacheButNotAZero()
        TestDatabase.Execute("DELETE FROM BANKA_POS WHERE ID IN (@p0, @p1)", 911L, 912L)
        TestDatabase.Execute("INSERT INTO BANKA_POS (ID, GECIS_GUNU) VALUES (@p0, @p1)", 911L, 5)
        TestDatabase.Execute("INSERT INTO BANKA_POS (ID, GECIS_GUNU) VALUES (@p0, @p1)", 912L, 0)
        Dim db = DataLayer.GetInstance
        Dim five = "SELECT GECIS_GUNU FROM BANKA_POS WHERE ID = 911"
        Dim zero = "SELECT GECIS_GUNU FROM BANKA_POS WHERE ID = 912"

        Assert.Equal(5, db.GetValue(Of Integer)(five, True))
        Assert.Equal(0, db.GetValue(Of Integer)(zero, True))
        ' Both rows change to 7 without going through DataLayer.
        TestDatabase.Execute("UPDATE BANKA_POS SET GECIS_GUNU = @p0 WHERE ID IN (@p1, @p2)", 7, 911L, 912L)
        ' Still 5, served from the cache; the zero query is read again and finds 7, and without
        ' the flag the first query bypasses the cache and also sees 7.
        Assert.Equal(5, db.GetValue(Of Integer)(five, True))
        Assert.Equal(7, db.GetValue(Of Integer)(zero, True))
        Assert.Equal(7, db.GetValue(Of Integer)(five))
    End Sub

    <Fact>
    Public Sub ABadStatementGivesIsErrorAndALogEntry()
        ' Now.Ticks makes the column name, and so the whole statement, unique to this run, so the
        ' log match below points to this call.
        Dim sql = "SELECT NO_SUCH_COLUMN_" & Now.Ticks & " FROM BANKA_POS"

        Assert.True(DataLayer.GetInstance.GetDataTable(sql).IsError)
        ' The path is built from the Log folder, ErrorFileHarfi and today's date as given by
        ' Conv.CDateToString_.
        Dim logFile = Util.GetPath("Log\" & ErrorFileHarfi & Conv.CDateToString_(Now.ToString) & ".txt")
        Assert.Contains(sql, File.ReadAllText(logFile))
    End Sub
End Class
