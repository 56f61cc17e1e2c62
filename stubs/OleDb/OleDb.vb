' Stand-in for the System.Data.OleDb package off Windows, where OLE DB providers can't be had. It
' holds only what GenericDAP and its callers use, and hands the work to SQLite through
' Microsoft.Data.Sqlite, as a file-database OLE DB provider would: "Provider=...;Data Source=FILE"
' opens FILE.
Namespace System.Data.OleDb

    Public Class OleDbConnection
        Inherits SqliteConnection

        Public Sub New(connectionString As String)
            MyBase.New(WithoutProvider(connectionString))
        End Sub

        ' The Provider part names an OLE DB provider; SQLite needs none.
        Private Shared Function WithoutProvider(connectionString As String) As String
            Dim builder As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
            builder.Remove("Provider")
            Return builder.ConnectionString
        End Function
    End Class

    ' OLE DB binds "?" by position; SQLite binds by name, so each "?" outside quotes becomes ?1..?n
    ' and the parameters are named ?1..?n in the order they were added.
    Public Class OleDbCommand
        Inherits SqliteCommand
        Implements IDbCommand

        Public Sub New(commandText As String, connection As OleDbConnection)
            MyBase.New(Numbered(commandText), connection)
        End Sub

        Private Shared Function Numbered(commandText As String) As String
            Dim result As String = "", count As Integer = 0, quoted As Boolean = False
            For Each c In commandText
                If c = "'"c Then quoted = Not quoted
                If c = "?"c AndAlso Not quoted Then
                    count += 1
                    result &= "?" & count
                Else
                    result &= c
                End If
            Next
            Return result
        End Function

        Private Sub NameByPosition()
            For i = 0 To Parameters.Count - 1
                Parameters(i).ParameterName = "?" & (i + 1)
            Next
        End Sub

        Public Overrides Function ExecuteNonQuery() As Integer
            NameByPosition()
            Return MyBase.ExecuteNonQuery()
        End Function

        Public Overrides Function ExecuteScalar() As Object
            NameByPosition()
            Return MyBase.ExecuteScalar()
        End Function

        Private Function Read() As IDataReader Implements IDbCommand.ExecuteReader
            Return Read(CommandBehavior.Default)
        End Function

        Private Function Read(behavior As CommandBehavior) As IDataReader Implements IDbCommand.ExecuteReader
            NameByPosition()
            Return OleDbDataReader.Over(ExecuteReader(behavior))
        End Function
    End Class

    ' A proxy that passes each IDataReader call to the SQLite reader it wraps.
    Public Class OleDbDataReader
        Inherits DispatchProxy

        Private Reader As IDataReader

        Friend Shared Function Over(reader As IDataReader) As IDataReader
            Dim proxy = DispatchProxy.Create(Of IDataReader, OleDbDataReader)()
            CType(CObj(proxy), OleDbDataReader).Reader = reader
            Return proxy
        End Function

        Protected Overrides Function Invoke(method As MethodInfo, args As Object()) As Object
            Try
                Return method.Invoke(Reader, args)
            Catch ex As TargetInvocationException
                Throw ex.InnerException
            End Try
        End Function
    End Class

    Public Class OleDbDataAdapter
        Inherits DbDataAdapter

        Public Sub New(selectCommandText As String, selectConnection As OleDbConnection)
            SelectCommand = New OleDbCommand(selectCommandText, selectConnection)
        End Sub
    End Class

    ' SQLite types a value by itself: OleDbType is kept, and Size too, so as not to cut values.
    Public Class OleDbParameter
        Inherits SqliteParameter

        Public Property OleDbType As OleDbType
        Public Overrides Property Size As Integer
    End Class

    ' OLE DB's own numbers for the types that GenericDAP.AddParameter uses.
    Public Enum OleDbType
        Empty = 0
        Currency = 6
        [Boolean] = 11
        [Decimal] = 14
        [Char] = 129
        Numeric = 131
        DBTimeStamp = 135
        VarChar = 200
        LongVarBinary = 205
    End Enum
End Namespace
