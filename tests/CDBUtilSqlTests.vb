' Each job of CDBUtilSql against the stand-ins that stubs/run starts.
Public Class CDBUtilSqlTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so the remote string set in one test does not
    ''' carry into another.
    ''' </summary>
    Private ReadOnly db As New CDBUtilSql

    ''' <summary>
    ''' Expects the no-argument overload to reach the database named testdb.
    ''' </summary>
    <Fact> Sub ConfiguredConnectionOpensTheAppSettingsDatabase()
        Dim cnn = db.EstablishConnection()
        Assert.Equal("testdb", cnn.Database)
        db.CloseConnection(cnn)
    End Sub

    <Fact> Sub NamedServerOpensPosdbTheGivenDatabaseOrTheRemoteOne()
        ' The third call below expects this string's database, posremote, when the server name is
        ' empty.
        db.ConnectionStringRemote = "Uid=DB_USER;Pwd=DB_PASSWORD;SERVER=127.0.0.1;DATABASE=posremote"
        ' A server name alone gives posdb, and adding a database name opens that database instead.
        Assert.Equal("posdb", db.EstablishConnection("127.0.0.1").Database)
        Assert.Equal("shop", db.EstablishConnection("127.0.0.1", "shop").Database)
        Assert.Equal("posremote", db.EstablishConnection("").Database)
    End Sub

    <Fact> Sub GivenLoginOpensAndAWrongPasswordIsRefused()
        Assert.Equal("shop", db.EstablishConnection("127.0.0.1", "shop", "DB_USER", "DB_PASSWORD").Database)
        ' A wrong password comes back as a SqlException whose message carries the login-failed
        ' text with the user name.
        Dim ex = Assert.Throws(Of SqlException)(Function() db.EstablishConnection("127.0.0.1", "shop", "DB_USER", "wrong"))
        Assert.Contains("Login failed for user 'DB_USER'", ex.Message)
    End Sub

    <Fact> Sub TrustedLoginUsesKerberosAndFalseTheSqlLogin()
        Dim cnn = db.EstablishConnection("127.0.0.1", "trusted", True)
        Assert.True(New SqlConnectionStringBuilder(cnn.ConnectionString).IntegratedSecurity)
        Assert.Equal(7L, db.List("SELECT 7 AS n", cnn).Rows(0)(0))
        Assert.False(New SqlConnectionStringBuilder(db.EstablishConnection("127.0.0.1", "trusted", False).ConnectionString).IntegratedSecurity)
    End Sub

    <Fact> Sub SqlExecuteReturnsTheAffectedRowsOrZero()
        Dim cnn = db.EstablishConnection()
        db.sqlExecute("CREATE TABLE counted (n bigint)", cnn)
        ' Three inserted rows give 3, and a DELETE that matches nothing gives 0 rather than an
        ' error.
        Assert.Equal(3, db.sqlExecute("INSERT INTO counted VALUES (1), (2), (3)", cnn))
        Assert.Equal(0, db.sqlExecute("DELETE FROM counted WHERE n > 5", cnn))
    End Sub

    <Fact> Sub TransactionSeesItsRowsUntilRolledBack()
        Dim cnn = db.EstablishConnection()
        db.sqlExecute("CREATE TABLE pending (n bigint)", cnn)
        Dim tx = cnn.BeginTransaction()
        Assert.Equal(2, db.sqlExecute("INSERT INTO pending VALUES (1), (2)", cnn, tx))
        ' Passing tx lets this read see the uncommitted rows; after Rollback, a read without it
        ' finds none, while the table created outside the transaction stays.
        Assert.Equal(2, db.List("SELECT n FROM pending", cnn, tx).Rows.Count)
        tx.Rollback()
        Assert.Equal(0, db.List("SELECT n FROM pending", cnn).Rows.Count)
    End Sub

    <Fact> Sub SqlRetriveReadsRowsAndLeavesTheConnectionOpen()
        Dim cnn = db.EstablishConnection()
        ' Both statements run as one batch in a single call.
        db.sqlExecute("CREATE TABLE retrieved (name nvarchar(20)); INSERT INTO retrieved VALUES ('tea'), ('cake')", cnn)
        Dim rdr = db.sqlRetrive("SELECT name FROM retrieved ORDER BY name", cnn), names As New List(Of String)
        While rdr.Read()
            names.Add(rdr.GetString(0))
        End While
        rdr.Close()
        Assert.Equal({"cake", "tea"}, names)
        ' Closing the reader leaves the connection open.
        Assert.Equal(ConnectionState.Open, cnn.State)
    End Sub

    <Fact> Sub ListFillsATableAndBadSqlRaises()
        Dim cnn = db.EstablishConnection()
        db.sqlExecute("CREATE TABLE listed (code nvarchar(5), price float, qty bigint); INSERT INTO listed VALUES ('A', 2.5, NULL)", cnn)
        Dim t = db.List("SELECT * FROM listed", cnn)
        Assert.Equal({"code", "price", "qty"}, t.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' NULL comes back as DBNull.Value, and the float column comes back as the Double 2.5.
        Assert.Equal(New Object() {"A", 2.5, DBNull.Value}, t.Rows(0).ItemArray)
        Assert.Contains("no such table", Assert.Throws(Of SqlException)(Function() db.List("SELECT * FROM missing", cnn)).Message)
    End Sub

    <Fact> Sub CloseConnectionClosesIt()
        Dim cnn = db.EstablishConnection()
        db.CloseConnection(cnn)
        Assert.Equal(ConnectionState.Closed, cnn.State)
    End Sub
End Class
