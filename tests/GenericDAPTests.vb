' One test for each job of GenericDAP, over each provider that runs here, then the error paths.
Public Class GenericDAPTests
    Implements IClassFixture(Of SqlServerFixture)

    Public Shared ReadOnly Providers As New TheoryData(Of GenericDAP.ProviderType) From {GenericDAP.ProviderType.SQL, GenericDAP.ProviderType.OLEDB, GenericDAP.ProviderType.ODBC}
    ''' <summary>
    ''' Port is Shared so the Shared helpers can build the SQL connection string. Each test's
    ''' constructor sets it again from the one fixture the class shares.
    ''' </summary>
    Private Shared Port As Integer

    Public Sub New(server As SqlServerFixture)
        Port = server.Port
    End Sub

    ' A connection string for a fresh database (for SQL, the stand-in's one database), indexed by ProviderType.
    Shared Function ConnStr(provider As GenericDAP.ProviderType) As String
        Dim file = IO.Path.GetTempFileName()
        ' This array and the one in AssertOwn are indexed by the ProviderType value, so both rely
        ' on SQL, OLEDB and ODBC being 0, 1 and 2.
        Return {$"Server=127.0.0.1,{Port};User Id=sa;Password=x", "Provider=SQLite;Data Source=" & file, "Driver=SQLite3;Database=" & file}(provider)
    End Function

    ' Connects, then makes table t with two rows: (1, Ann) and (2, Bob).
    Shared Function Connect(provider As GenericDAP.ProviderType) As GenericDAP
        Dim dap As New GenericDAP(provider)
        dap.GetConnection(ConnStr(provider))
        ' All SQL tests reach the same database. Without the drop, an earlier test's table and
        ' rows would remain, and the counts and names asserted later would not match.
        dap.ExecuteCommand("DROP TABLE IF EXISTS t")
        dap.ExecuteCommand("CREATE TABLE t (id INTEGER, name VARCHAR(50), born DATETIME, paid DECIMAL(10,2), ok BIT, photo BLOB)")
        Assert.Equal(2, dap.ExecuteCommand("INSERT INTO t (id, name) VALUES (1, 'Ann'), (2, 'Bob')"))
        Return dap
    End Function

    ' Asserts that value is of the provider's own type for kind, e.g. OdbcDataReader.
    Shared Sub AssertOwn(provider As GenericDAP.ProviderType, kind As String, value As Object)
        Dim ns = {"SqlClient", "OleDb", "Odbc"}(provider)
        ' For OLEDB and "DataReader" this loads System.Data.OleDb.OleDbDataReader from the
        ' System.Data.OleDb assembly. Removing "Client" turns SqlClient into the Sql prefix, and
        ' True makes a type that cannot be found throw rather than give Nothing.
        Assert.IsAssignableFrom(Type.GetType($"System.Data.{ns}.{ns.Replace("Client", "")}{kind}, System.Data.{ns}", True), value)
    End Sub

    Shared Function Names(table As DataTable) As String()
        Return table.Rows.Cast(Of DataRow).Select(Function(row) row("name").ToString()).ToArray()
    End Function

    <Theory, MemberData(NameOf(Providers))>
    Sub GetConnectionGivesAClosedConnectionThatQueriesOpen(provider As GenericDAP.ProviderType)
        Dim dap As New GenericDAP(provider)
        Dim conn = dap.GetConnection(ConnStr(provider))
        AssertOwn(provider, "Connection", conn)
        Assert.Equal(ConnectionState.Closed, conn.State)
        ' Any query call would do here. The assertion after it requires GetDataAdapter to open the
        ' connection and leave it open.
        dap.GetDataAdapter("SELECT 1")
        Assert.Equal(ConnectionState.Open, conn.State)
    End Sub

    <Theory, MemberData(NameOf(Providers))>
    Sub GetDataSetHoldsTheRows(provider As GenericDAP.ProviderType)
        Assert.Equal({"Ann", "Bob"}, Names(Connect(provider).GetDataSet("SELECT name FROM t ORDER BY id").Tables(0)))
    End Sub

    <Theory, MemberData(NameOf(Providers))>
    Sub GetDataReaderReadsTheRows(provider As GenericDAP.ProviderType)
        Dim reader = Connect(provider).GetDataReader("SELECT name FROM t ORDER BY id")
        AssertOwn(provider, "DataReader", reader)
        Dim table As New DataTable
        table.Load(reader)
        Assert.Equal({"Ann", "Bob"}, Names(table))
    End Sub

    <Theory, MemberData(NameOf(Providers))>
    Sub GetCommandRunsOnTheConnection(provider As GenericDAP.ProviderType)
        Dim dap = Connect(provider)
        Dim command = dap.GetCommand("SELECT COUNT(*) FROM t")
        AssertOwn(provider, "Command", command)
        Assert.Equal(2, Convert.ToInt32(command.ExecuteScalar()))
    End Sub

    <Theory, MemberData(NameOf(Providers))>
    Sub GetDataAdapterFillsTheRows(provider As GenericDAP.ProviderType)
        Dim adapter = Connect(provider).GetDataAdapter("SELECT name FROM t ORDER BY id")
        AssertOwn(provider, "DataAdapter", adapter)
        Dim filled As New DataSet
        adapter.Fill(filled)
        Assert.Equal({"Ann", "Bob"}, Names(filled.Tables(0)))
    End Sub

    <Theory, MemberData(NameOf(Providers))>
    Sub ExecuteCommandBindsTypedParametersInOrder(provider As GenericDAP.ProviderType)
        Dim dap = Connect(provider)
        ' CObj on the first value makes every tuple's Item2 an Object, so values of six types fit
        ' in one array.
        Dim values = {("id", CObj(7), OLEDBDataType.OLEDBInteger), ("name", "Eve", OLEDBDataType.OLEDBString),
            ("born", #2/29/2024 10:30:00 AM#, OLEDBDataType.OLEDBDateTime), ("paid", 12.5D, OLEDBDataType.OLEDBDecimal),
            ("ok", True, OLEDBDataType.OLEDBBoolean), ("photo", New Byte() {1, 2, 3}, OLEDBDataType.OLEDBImage)}.
            Where(Function(v) provider <> GenericDAP.ProviderType.ODBC OrElse v.Item1 <> "paid").ToArray()  ' the SQLite ODBC driver refuses Decimal
        For Each v In values
            ' Parameters are added in column order, which is the order the positional ? marks of
            ' OLEDB and ODBC bind by.
            dap.AddParameter("@" & v.Item1, v.Item2, v.Item3)
        Next
        Dim marks = values.Select(Function(v) If(provider = GenericDAP.ProviderType.SQL, "@" & v.Item1, "?"))
        Assert.Equal(1, dap.ExecuteCommand($"INSERT INTO t ({String.Join(", ", values.Select(Function(v) v.Item1))}) VALUES ({String.Join(", ", marks)})"))
        Dim row = dap.GetDataSet("SELECT * FROM t WHERE id = 7").Tables(0).Rows(0)
        For Each v In values
            ' The SQLite ODBC driver reads a blob back as its SQL literal.
            Dim expected = If(provider = GenericDAP.ProviderType.ODBC AndAlso v.Item1 = "photo", "X'010203'", v.Item2)
            ' Each value read back is converted to the type of the value written, since providers
            ' return stored values in their own types. For example, id 7 can come back as a 64-bit
            ' 7 and becomes Integer 7 before Assert.Equal.
            Assert.Equal(expected, Convert.ChangeType(row(v.Item1), expected.GetType()))
        Next
    End Sub

    <Theory, MemberData(NameOf(Providers))>
    Sub ClearParametersLeavesNoneForTheNextCommand(provider As GenericDAP.ProviderType)
        Dim dap = Connect(provider)
        dap.AddParameter("@name", "Old")
        dap.ClearParameters()
        dap.AddParameter("@name", "New")
        ' Had "Old" stayed, it would be the first parameter and so, for OLEDB and ODBC, the one
        ' bound to the single ?. Reading "New" back below shows it was cleared.
        Assert.Equal(1, dap.ExecuteCommand("UPDATE t SET name = " & If(provider = GenericDAP.ProviderType.SQL, "@name", "?") & " WHERE id = 1"))
        Assert.Equal({"New", "Bob"}, Names(dap.GetDataSet("SELECT name FROM t ORDER BY id").Tables(0)))
    End Sub

    <Theory, MemberData(NameOf(Providers))>
    Sub QueriesBeforeGetConnectionGiveNothingOrZero(provider As GenericDAP.ProviderType)
        Dim dap As New GenericDAP(provider)
        ' With no connection yet, each query method returns Nothing and ExecuteCommand returns 0,
        ' rather than throwing.
        Assert.Null(dap.GetDataSet("SELECT 1"))
        Assert.Null(dap.GetCommand("SELECT 1"))
        Assert.Null(dap.GetDataReader("SELECT 1"))
        Assert.Null(dap.GetDataAdapter("SELECT 1"))
        Assert.Equal(0, dap.ExecuteCommand("SELECT 1"))
    End Sub

    <Theory, MemberData(NameOf(Providers))>
    Sub GetConnectionThrowsTheProvidersMessageForARejectedString(provider As GenericDAP.ProviderType)
        ' Assert.Throws matches the exact type, so GetConnection must throw a plain Exception
        ' rather than a provider's own exception type, while keeping the provider's message about
        ' the initialization string.
        Dim ex = Assert.Throws(Of Exception)(Function() New GenericDAP(provider).GetConnection("not a connection string"))
        Assert.Contains("initialization string", ex.Message)
    End Sub

    <Theory, MemberData(NameOf(Providers))>
    Sub BadSqlGivesNothingOrZero(provider As GenericDAP.ProviderType)
        Dim dap = Connect(provider)
        ' Unlike a bad connection string, bad SQL does not throw: the query methods give Nothing
        ' and ExecuteCommand gives 0.
        Assert.Null(dap.GetDataSet("SELECT nothing FROM nowhere"))
        Assert.Null(dap.GetDataReader("SELECT nothing FROM nowhere"))
        Assert.Equal(0, dap.ExecuteCommand("INSERT INTO nowhere VALUES (1)"))
    End Sub
End Class
