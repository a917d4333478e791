' Starts the SQL Server stand-in once, on the port of SqlDBCn in testhost.dll.config, with a new
' SQLite file. Every test class is in its collection, so the tests run one after another.
Public Class StandIn
    Public Sub New()
        Dim server = New SqlConnectionStringBuilder(ConfigurationManager.AppSettings("SqlDBCn")).DataSource
        SqlServerStandIn.TdsServer.Start(CInt(server.Split(","c)(1)), IO.Path.GetTempFileName())
    End Sub
End Class

''' <summary>
''' xUnit builds StandIn once for every class in this collection, and classes in one collection
''' never run in parallel, which the config edits below depend on.
''' </summary>
<CollectionDefinition("StandIn")>
Public Class StandInCollection
    Implements ICollectionFixture(Of StandIn)
End Class

<Collection("StandIn")>
Public Class SQLDBToolTests
    Public Shared Function Params(name As String, value As Object) As SQLDBTool.ParameterCollection
        Dim list As New SQLDBTool.ParameterCollection
        list.Add(New SqlParameter(name, value))
        Return list
    End Function

    ''' <summary>
    ''' All tests share one database file for the whole run, so each test passes its own table name;
    ''' creating an existing table again would fail.
    ''' </summary>
    Public Shared Sub CreateTable(name As String)
        SQLDBTool.GetDbVal("CREATE TABLE " & name & " (id INT, name NVARCHAR(50)); " &
                           "INSERT INTO " & name & " VALUES (1, 'one'), (2, 'two'), (3, 'three')")
    End Sub

    <Fact>
    Public Sub NewCnOpensAndCloseCnDisposes()
        Dim cn = SQLDBTool.NewCn()
        cn.Open()
        Assert.Equal(ConnectionState.Open, cn.State)
        Assert.True(SQLDBTool.CloseCn(cn))
        ' CloseCn takes the connection by reference and sets the caller's variable to Nothing.
        Assert.Null(cn)
    End Sub

    <Fact>
    Public Sub GetDBTableBySqlText()
        CreateTable("by_text")
        Dim table = SQLDBTool.GetDBTable("SELECT name FROM by_text WHERE id > @id ORDER BY id", Params("@id", 1))
        ' Of ids 1, 2 and 3, only 2 and 3 pass id > 1, giving two and three in id order.
        Assert.Equal({"two", "three"}, table.Rows.Cast(Of DataRow).Select(Function(row) CStr(row("name"))))
    End Sub

    <Fact>
    Public Sub GetDBTableByCommand()
        CreateTable("by_command")
        Dim table = SQLDBTool.GetDBTable(SQLDBTool.CreateSqlCommand("SELECT id FROM by_command WHERE name = @name", Params("@name", "two")))
        Assert.Equal(2, CInt(table.Rows.Cast(Of DataRow).Single()("id")))
    End Sub

    <Fact>
    Public Sub GetDbValBySqlText()
        CreateTable("val_text")
        Assert.Equal("three", CStr(SQLDBTool.GetDbVal("SELECT name FROM val_text WHERE id = @id", Params("@id", 3))))
    End Sub

    <Fact>
    Public Sub GetDbValByCommand()
        CreateTable("val_command")
        Assert.Equal(3, CInt(SQLDBTool.GetDbVal(SQLDBTool.CreateSqlCommand("SELECT COUNT(*) FROM val_command", New SQLDBTool.ParameterCollection))))
    End Sub

    <Fact>
    Public Sub CreateSqlCommandRunsOnTheGivenConnectionAndTransaction()
        CreateTable("created")
        Dim cn = SQLDBTool.NewCn()
        cn.Open()
        Dim tr = cn.BeginTransaction()
        ' DELETE with @id = 3 removes ids 1 and 2, so two rows are affected and, after the commit,
        ' one row remains.
        Dim cm = SQLDBTool.CreateSqlCommand("DELETE FROM created WHERE id < @id", Params("@id", 3), Nothing, cn, tr)
        Assert.Equal(CommandType.Text, cm.CommandType)
        Assert.Equal(2, cm.ExecuteNonQuery())
        tr.Commit()
        SQLDBTool.CloseCn(cn)
        Assert.Equal(1, CInt(SQLDBTool.GetDbVal("SELECT COUNT(*) FROM created")))
    End Sub

    <Fact>
    Public Sub CheckConnectionPreparesACommandInANewTransaction()
        CreateTable("checked")
        Dim cm As SqlCommand = Nothing, tr As SqlTransaction = Nothing, cn As SqlConnection = Nothing
        Assert.True(SQLDBTool.CheckConnection(Nothing, Nothing, Nothing, Params("@id", 4), "INSERT INTO checked (id) VALUES (@id)", cm, tr, cn))
        Assert.Equal(1, cm.ExecuteNonQuery())
        tr.Commit()
        SQLDBTool.CloseCn(cn)
        ' Three rows from CreateTable plus the inserted id 4 make a count of 4.
        Assert.Equal(4, CInt(SQLDBTool.GetDbVal("SELECT COUNT(*) FROM checked")))
        Dim own = SQLDBTool.NewCn()
        own.Open()
        ' Given a connection but no transaction, CheckConnection still begins one, so it returns
        ' True, and the command is built on that connection.
        Assert.True(SQLDBTool.CheckConnection(Nothing, Nothing, own, Params("@id", 5), "INSERT INTO checked (id) VALUES (@id)", cm, tr, cn))
        Assert.Same(own, cm.Connection)
        tr.Rollback()
        SQLDBTool.CloseCn(own)
    End Sub

    <Fact>
    Public Sub ParameterCollectionCarriesNamedValues()
        Dim list = Params("@a", 2)
        Assert.Equal(1, list.Add(New SqlParameter("@b", 3)))
        Assert.Equal(3, list("@b").Value)
        Assert.Equal(5, CInt(SQLDBTool.GetDbVal("SELECT @a + @b", list)))
    End Sub
End Class

<Collection("StandIn")>
Public Class SQLDBToolEdgeCaseTests
    <Fact>
    Public Sub NewCnTakesItsArgumentThenItsKeysInOrder()
        Dim appName = Function(cn As SqlConnection) New SqlConnectionStringBuilder(cn.ConnectionString).ApplicationName
        ' A non-empty argument wins, and an empty string falls back to the config. Each config
        ' source carries its own Application Name, which shows which one NewCn used.
        Assert.Equal("given", appName(SQLDBTool.NewCn(ConfigurationManager.AppSettings("SqlDBCn") & ";Application Name=given")))
        Assert.Equal("SqlDBCn", appName(SQLDBTool.NewCn("")))
        Dim config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        ' The file's text is saved first so the finally block restores it even when an assertion
        ' fails. RefreshSection makes ConfigurationManager read the restored file again.
        Dim original = IO.File.ReadAllText(config.FilePath)
        Dim drop = Sub(key As String)
                       config.AppSettings.Settings.Remove(key)
                       config.Save()
                       ConfigurationManager.RefreshSection("appSettings")
                   End Sub
        Try
            drop("SqlDBCn")
            Assert.Equal("SqlDBConnStr", appName(SQLDBTool.NewCn()))
            drop("SqlDBConnStr")
            Assert.Equal("SqlDBConnStr.ConnectionString", appName(SQLDBTool.NewCn()))
        Finally
            IO.File.WriteAllText(config.FilePath, original)
            ConfigurationManager.RefreshSection("appSettings")
        End Try
    End Sub

    <Fact>
    Public Sub OnlyAConnectionMadeInsideACallIsClosed()
        Dim cn As SqlConnection = Nothing
        ' With cn Nothing, the call makes its own connection, closes it and leaves the variable
        ' Nothing.
        SQLDBTool.GetDbVal("SELECT 1", Nothing, cn)
        Assert.Null(cn)
        SQLDBTool.GetDBTable("SELECT 1", Nothing, cn)
        Assert.Null(cn)
        Dim cm = SQLDBTool.CreateSqlCommand("SELECT 1", New SQLDBTool.ParameterCollection)
        SQLDBTool.GetDBTable(cm)
        ' The command had no connection, so GetDBTable attached one only for the call and removed
        ' it afterwards.
        Assert.Null(cm.Connection)

        cn = SQLDBTool.NewCn()
        cn.Open()
        SQLDBTool.GetDbVal("SELECT 1", Nothing, cn)
        SQLDBTool.GetDBTable("SELECT 1", Nothing, cn)
        SQLDBTool.GetDbVal(SQLDBTool.CreateSqlCommand("SELECT 1", New SQLDBTool.ParameterCollection, Nothing, cn))
        SQLDBTool.GetDBTable(SQLDBTool.CreateSqlCommand("SELECT 1", New SQLDBTool.ParameterCollection, Nothing, cn))
        ' Connections the caller opened stay open through all four calls.
        Assert.Equal(ConnectionState.Open, cn.State)
        SQLDBTool.CloseCn(cn)
    End Sub

    <Fact>
    Public Sub CheckConnectionJoinsACallersTransactionAndARollbackLeavesNoRow()
        SQLDBTool.GetDbVal("CREATE TABLE joined (id INT)")
        Dim cm As SqlCommand = Nothing, tr As SqlTransaction = Nothing, cn As SqlConnection = Nothing
        ' This overload takes no SQL; with nothing given, it only opens a connection and begins a
        ' transaction, returning True.
        Assert.True(SQLDBTool.CheckConnection(Nothing, Nothing, Nothing, cm, tr, cn))
        Dim joinedCm As SqlCommand = Nothing, joinedTr As SqlTransaction = Nothing
        ' Given only a transaction, CheckConnection joins it and returns False, taking the
        ' connection from tr. It also accepts a plain array of parameters.
        Assert.False(SQLDBTool.CheckConnection(Nothing, tr, Nothing, {New SqlParameter("@id", 1)}, "INSERT INTO joined VALUES (@id)", joinedCm, joinedTr))
        Assert.Same(tr, joinedTr)
        Assert.Same(cn, joinedCm.Connection)
        joinedCm.ExecuteNonQuery()
        ' An existing command is handed back unchanged through the last argument.
        Assert.False(SQLDBTool.CheckConnection(joinedCm, tr, Nothing, cm))
        Assert.Same(joinedCm, cm)
        ' Inside tr the inserted row counts as 1. After the rollback a new connection sees 0, but
        ' the table itself remains because its CREATE ran outside tr.
        Assert.Equal(1, CInt(SQLDBTool.GetDbVal("SELECT COUNT(*) FROM joined", Nothing, cn, tr)))
        tr.Rollback()
        SQLDBTool.CloseCn(cn)
        Assert.Equal(0, CInt(SQLDBTool.GetDbVal("SELECT COUNT(*) FROM joined")))
    End Sub

    <Fact>
    Public Sub ParameterCollectionFindsNamesIgnoringCase()
        Dim list = SQLDBToolTests.Params("@Id", 1)
        list.Add(New SqlParameter("@ID", 2))
        ' Lookup ignores case and returns the first match, @Id with value 1. RemoveAt by name
        ' removes that same first match, leaving @ID with 2.
        Assert.Equal(1, list("@id").Value)
        Assert.True(list.Contains("@iD"))
        Assert.Equal(-1, list.IndexOf("@missing"))
        list.RemoveAt("@id")
        Assert.Equal(2, list("@id").Value)
        Assert.Equal(1, list.Count)
    End Sub

    <Fact>
    Public Sub ABadQueryReachesTheCallerAsSqlException()
        ' An error reported by the server reaches the caller as SqlException from both the text
        ' form and the command form.
        Assert.Throws(Of SqlException)(Function() SQLDBTool.GetDBTable("SELECT * FROM missing"))
        Assert.Throws(Of SqlException)(Function() SQLDBTool.GetDbVal(SQLDBTool.CreateSqlCommand("SELECT * FROM missing", New SQLDBTool.ParameterCollection)))
    End Sub
End Class
