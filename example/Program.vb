' Runs every job of GenericDAP once: Example PROVIDER "CONNECTION STRING" NAME NAME...
Module Program
    Sub Main(args As String())
        ' Enum.Parse ignores case here, so "sql" or "OLEDB" both name a ProviderType. A name that
        ' is not a member makes Parse throw before anything runs.
        Dim dap As New GenericDAP.GenericDAP([Enum].Parse(GetType(GenericDAP.GenericDAP.ProviderType), args(0), True))
        ' SQL binds parameters by name. The other providers bind each ? by position, so for them
        ' the "@name" given to AddParameter is not what ties the value to the mark.
        Dim mark As String = If(dap.Provider = GenericDAP.GenericDAP.ProviderType.SQL, "@name", "?")
        Console.WriteLine("GetConnection: " & dap.GetConnection(args(1)).GetType().FullName)
        Console.WriteLine("create table: " & dap.ExecuteCommand("CREATE TABLE demo (name VARCHAR(50))"))
        For Each name In args.Skip(2)
            dap.AddParameter("@name", name, OLEDBDataType.OLEDBString, 50)
            Console.WriteLine("AddParameter, ExecuteCommand insert " & name & ": " & dap.ExecuteCommand("INSERT INTO demo (name) VALUES (" & mark & ")"))
            ' ClearParameters empties what AddParameter gathered, so the next insert binds only
            ' its own name to the one mark.
            dap.ClearParameters()
        Next
        Console.WriteLine("ClearParameters, ExecuteCommand update: " & dap.ExecuteCommand("UPDATE demo SET name = name"))
        ' The ?. turns a Nothing from GetDataSet into a Nothing reader, which Names prints as
        ' "Nothing" instead of failing.
        Console.WriteLine("GetDataSet: " & Names(dap.GetDataSet("SELECT name FROM demo")?.Tables(0).CreateDataReader()))
        Console.WriteLine("GetDataReader: " & Names(dap.GetDataReader("SELECT name FROM demo")))
        Dim command = dap.GetCommand("SELECT COUNT(*) FROM demo")
        Console.WriteLine("GetCommand, ExecuteScalar: " & If(command Is Nothing, "Nothing", command.ExecuteScalar()))
        Dim adapter = dap.GetDataAdapter("SELECT name FROM demo")
        Dim filled As New DataSet
        If adapter IsNot Nothing Then adapter.Fill(filled)
        Console.WriteLine("GetDataAdapter, Fill: " & If(adapter Is Nothing, "Nothing", Names(filled.Tables(0).CreateDataReader())))
    End Sub

    Function Names(reader As IDataReader) As String
        If reader Is Nothing Then Return "Nothing"
        Dim list As New List(Of String)
        While reader.Read()
            list.Add(reader(0).ToString())
        End While
        reader.Close()
        Return String.Join(", ", list)
    End Function
End Module
