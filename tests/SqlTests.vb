''' <summary>
''' Tests the SQL wrapper against a SQL Server at local port 14330, signing in through the shared
''' Connect helper with a SQL login rather than a trusted connection. Each test opens its own
''' database and drops the tables it is about to create, so a rerun starts clean, and disconnects at
''' the end. Between them the tests cover batched scripts, scalars, readers, row counts,
''' transactions, the table helpers and the error messages the wrapper raises.
''' </summary>
Public Class SqlTests
    Friend Const Server As String = "127.0.0.1,14330"
    Friend Const User As String = "sa"
    Friend Const Password As String = "Secret#1"

    Friend Shared Function Connect(ByVal database As String) As SQL
        Return New SQL(Server, database, False, User, Password)
    End Function

    <Fact>
    Public Sub RunsScriptsScalarsReadersAndCounts()
        Dim sql As SQL = Connect("scripts")
        sql.table("people").drop()
        ' GO and go on their own lines both separate batches, while 'GO Cy' inside a value stays
        ' data; the test expects 2 back from the whole three-batch script.
        Dim changed As Integer = sql.ExecuteNonQuery("create table people (id int, name nvarchar(50), salary money)" & vbCrLf & "GO" & vbCrLf &
            "insert into people values (1, 'Ann', 10.5), (2, 'Ben', 20)" & vbCrLf & "go" & vbCrLf & "insert into people values (3, 'GO Cy', null)")
        Assert.Equal(2, changed)
        Assert.Equal(3, sql.ExecuteScalarQuery("select count(*) from people"))
        ' A NULL column comes back as Nothing rather than as a database null object.
        Assert.Null(sql.ExecuteScalarQuery("select salary from people where id = 3"))
        Using reader = sql.ExecuteQuery("select id, name, salary from people order by id")
            Assert.True(reader.Read())
            Assert.Equal("Ann", reader("name"))
            Assert.Equal(10.5D, CDec(reader("salary")))
            Assert.Equal("money", reader.GetDataTypeName(2))
        End Using
        ' Ann and Ben have salaries and Cy's is NULL, so the count is 2.
        Assert.Equal(2, sql.GetQueryRecordCount("select name from people where salary is not null"))
        sql.Disconnect()
    End Sub

    <Fact>
    Public Sub CommitsAndRollsBackTransactions()
        Dim sql As SQL = Connect("transactions")
        sql.table("ledger").drop()
        sql.ExecuteNonQuery("create table ledger (amount int)")
        sql.BeginTransaction()
        sql.ExecuteNonQuery("insert into ledger values (1)")
        sql.CommitTransaction()
        sql.BeginTransaction()
        sql.ExecuteNonQuery("insert into ledger values (2)")
        ' Inside the open transaction the uncommitted 2 is already visible, so 1 + 2 = 3; the
        ' rollback then leaves only the committed 1.
        Assert.Equal(3L, CLng(sql.ExecuteScalarQuery("select sum(amount) from ledger")))
        sql.RollbackSTransaction()
        Assert.Equal(1L, CLng(sql.ExecuteScalarQuery("select sum(amount) from ledger")))
        ' With the transaction over, a non-query runs on its own connection beside an open reader.
        Using reader = sql.ExecuteQuery("select amount from ledger")
            Assert.Equal(1, sql.ExecuteNonQuery("insert into ledger values (4)"))
        End Using
        sql.Disconnect()
        ' After Disconnect the wrapper throws instead of running the statement.
        Assert.Throws(Of Exception)(Function() sql.ExecuteNonQuery("insert into ledger values (8)"))
    End Sub

    <Fact>
    Public Sub DropsTruncatesAndFindsTables()
        Dim sql As SQL = Connect("tables")
        ' Drop, and truncate on never_made at the end, do not fail for a missing table; the raw
        ' SQL below needs brackets around a name such as @tmp.
        sql.table("@tmp").drop()
        Assert.False(sql.table("@tmp").exists())
        sql.ExecuteNonQuery("create table [@tmp] (x int); insert into [@tmp] values (1)")
        Assert.True(sql.table("@tmp").exists())
        sql.table("@tmp").truncate()
        Assert.Equal(0, sql.ExecuteScalarQuery("select count(*) from [@tmp]"))
        sql.table("@tmp").drop()
        Assert.False(sql.TableExists("@tmp"))
        sql.table("never_made").truncate()
        sql.Disconnect()
    End Sub

    <Fact>
    Public Sub RefusesAWrongPassword()
        ' ThrowsAny accepts a subclass such as the server's own exception, whose text names the
        ' rejected login.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() New SQL(Server, "scripts", False, User, "wrong"))
        Assert.Contains("Login failed for user 'sa'", ex.Message)
    End Sub

    <Fact>
    Public Sub NeedsAPasswordWithoutATrustedConnection()
        ' With no password and no trusted connection, the wrapper raises this message of its own.
        Dim ex = Assert.Throws(Of Exception)(Function() New SQL(Server, "scripts", False, "bob"))
        Assert.Equal("SQL login password must be defined for user bob, when not using trusted connection", ex.Message)
    End Sub

    <Fact>
    Public Sub ReportsAFailingStatementWithTheServersMessage()
        Dim sql As SQL = Connect("scripts")
        Dim ex = Assert.Throws(Of Exception)(Function() sql.ExecuteNonQuery("insert into no_such_table values (1)"))
        ' Failures are rethrown with the query text first and the server's message after it.
        Assert.StartsWith("Error running query: insert into no_such_table values (1)", ex.Message)
        Assert.Contains("no such table: no_such_table", ex.Message)
        sql.Disconnect()
    End Sub

End Class
