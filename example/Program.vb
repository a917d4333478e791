' Runs each call of SQLDBTool against the database that SqlDBCn in App.config names.
Module Program
    Sub Main()
        Dim cm As SqlCommand = Nothing, tr As SqlTransaction = Nothing, cn As SqlConnection = Nothing
        ' With no command, transaction or connection given, CheckConnection opens a connection,
        ' begins a transaction on it and returns True. It hands all three back through cm, tr and
        ' cn. It only prepares the DROP and CREATE, and the ExecuteNonQuery below runs them.
        Dim began = SQLDBTool.CheckConnection(Nothing, Nothing, Nothing, New SQLDBTool.ParameterCollection,
            "DROP TABLE IF EXISTS fruit; CREATE TABLE fruit (id INT, name NVARCHAR(50), price FLOAT)", cm, tr, cn)
        cm.ExecuteNonQuery()
        Console.WriteLine("CheckConnection began a transaction: " & began)
        For Each fruit In {(1, "apple", 1.25), (2, "pear", 0.8), (3, "plum", 2.5)}
            Dim params As New SQLDBTool.ParameterCollection
            params.Add(New SqlParameter("@id", fruit.Item1))
            params.Add(New SqlParameter("@name", fruit.Item2))
            params.Add(New SqlParameter("@price", fruit.Item3))
            ' The insert goes through the same cm and tr, so the table and its three rows are
            ' committed together at tr.Commit or lost together.
            SQLDBTool.CheckConnection(cm, tr, cn, params, "INSERT INTO fruit (id, name, price) VALUES (@id, @name, @price)")
            Console.WriteLine("inserted " & fruit.Item2 & ": " & cm.ExecuteNonQuery() & " row")
        Next
        ' Commit before the calls below, because each of them opens its own connection and would
        ' not see uncommitted rows.
        tr.Commit()
        ' CloseCn returns True and, as the tests show, leaves cn set to Nothing.
        Console.WriteLine("committed; CloseCn: " & SQLDBTool.CloseCn(cn))

        Dim minimum As New SQLDBTool.ParameterCollection
        minimum.Add(New SqlParameter("@min", 1.0))
        ' With @min = 1.0, apple (1.25) and plum (2.5) qualify, so rows 1 and 3 are printed, while
        ' pear (0.8) is left out.
        For Each row As DataRow In SQLDBTool.GetDBTable("SELECT id, name, price FROM fruit WHERE price >= @min ORDER BY id", minimum).Rows
            Console.WriteLine("GetDBTable: " & String.Join(", ", row.ItemArray))
        Next
        Console.WriteLine("GetDbVal: " & SQLDBTool.GetDbVal("SELECT COUNT(*) FROM fruit") & " rows")

        Dim name As New SQLDBTool.ParameterCollection
        name.Add(New SqlParameter("@name", "pear"))
        Dim command = SQLDBTool.CreateSqlCommand("SELECT id, price FROM fruit WHERE name = @name", name)
        Console.WriteLine("GetDBTable(command): " & String.Join(", ", SQLDBTool.GetDBTable(command).Rows(0).ItemArray))
        Console.WriteLine("GetDbVal(command): " & SQLDBTool.GetDbVal(command))

        Dim own = SQLDBTool.NewCn()
        own.Open()
        Dim ownTr = own.BeginTransaction()
        ' Passing own and ownTr runs the update inside that transaction, doubling plum's price
        ' from 2.5 to 5. A connection the caller passes in is left open.
        SQLDBTool.GetDbVal("UPDATE fruit SET price = price * 2 WHERE name = 'plum'", Nothing, own, ownTr)
        Console.WriteLine("own transaction, before rollback: plum costs " & SQLDBTool.GetDbVal("SELECT price FROM fruit WHERE name = 'plum'", Nothing, own, ownTr))
        ownTr.Rollback()
        ' After the rollback the price reads 2.5 again, and ownTr is no longer passed because it
        ' has ended.
        Console.WriteLine("after rollback: plum costs " & SQLDBTool.GetDbVal("SELECT price FROM fruit WHERE name = 'plum'", Nothing, own))
        SQLDBTool.CloseCn(own)
    End Sub
End Module
