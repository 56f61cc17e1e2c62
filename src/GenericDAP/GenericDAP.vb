' Opens a database connection for one of three ADO.NET providers chosen at run time and builds
' provider-specific connections, commands, adapters and readers through reflection rather than
' direct construction. GetConnection must be called first, because every other data method opens
' and uses the connection it stores. Parameters queued with AddParameter are kept in a shared list
' that only ExecuteCommand reads, and the list persists across calls until ClearParameters empties
' it. Changing Provider after GetConnection makes later calls create objects of another provider
' around the stored connection.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.Odbc


Namespace GenericDAP
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class GenericDAP
    Implements IGenericDAP

    ''' <summary>
    ''' The member values 0, 1 and 2 are used directly as indexes into the four type arrays below.
    ''' </summary>
    Public Enum ProviderType
        SQL
        OLEDB
        ODBC
    End Enum

    Private _Provider As ProviderType
    ''' <summary>
    ''' Each array must list SQL, OLEDB and ODBC in the same order as ProviderType, so for example
    ''' ProviderType.ODBC (2) selects OdbcConnection, OdbcCommand, OdbcDataAdapter and
    ''' OdbcDataReader.
    ''' </summary>
    Private _ConnType As System.Type() = New System.Type() {GetType(System.Data.SqlClient.SqlConnection), GetType(System.Data.OleDb.OleDbConnection), GetType(System.Data.Odbc.OdbcConnection)}
    Private _CmdType As System.Type() = New System.Type() {GetType(System.Data.SqlClient.SqlCommand), GetType(System.Data.OleDb.OleDbCommand), GetType(System.Data.Odbc.OdbcCommand)}
    Private _AdapterType As System.Type() = New System.Type() {GetType(System.Data.SqlClient.SqlDataAdapter), GetType(System.Data.OleDb.OleDbDataAdapter), GetType(System.Data.Odbc.OdbcDataAdapter)}
    Private _ReaderType As System.Type() = New System.Type() {GetType(System.Data.SqlClient.SqlDataReader), GetType(System.Data.OleDb.OleDbDataReader), GetType(System.Data.Odbc.OdbcDataReader)}
    ''' <summary>
    ''' Stays Nothing until GetConnection runs and is shared by every later call.
    ''' </summary>
    Private IDBConn As IDbConnection = Nothing
    ''' <summary>
    ''' Holds Parameter objects in the order they were added, and that order is kept when they are
    ''' attached to the command.
    ''' </summary>
    Private PrivateParameterList As New ArrayList
    Private IDBAdapter As IDbDataAdapter = Nothing
    Private Const PrivateExceptionMessage As String = "Data Application Error. Detail Error Information can be found in the Application Log"

    Public Sub New(ByVal Provider As ProviderType)
        _Provider = Provider
    End Sub

    Public Property Provider() As ProviderType
        Get
            Return _Provider
        End Get
        Set(ByVal Value As ProviderType)
            _Provider = Value
        End Set
    End Property

    Public Function GetConnection(ByVal ConnStr As String) As System.Data.IDbConnection Implements IGenericDAP.GetConnection
        Dim Parameters() As Object = New Object() {ConnStr}
        Try
            ' Activator picks the connection constructor that takes one string, so the connection
            ' string is passed to it unchanged. The connection is stored in the field and is not
            ' opened here.
            IDBConn = CType(Activator.CreateInstance(_ConnType(_Provider), Parameters), System.Data.IDbConnection)
        Catch ex As Exception
            ' The new exception carries only the message of the innermost exception.
            Throw New Exception(ex.GetBaseException().Message)
        End Try
        Return IDBConn
    End Function


    Public Function GetDataSet(ByVal Query As String, Optional ByVal Table As String = Nothing) As DataSet Implements IGenericDAP.GetDataSet
        Try
            ' The connection is opened lazily on first use and left open afterwards, so later
            ' calls reuse it.
            If IDBConn.State = ConnectionState.Closed Then IDBConn.Open()
            Dim Parameters() As Object = New Object() {Query, IDBConn}
            Dim ds As New DataSet
            ' Uses the adapter constructor that takes the select text and the connection. The new
            ' adapter replaces the one kept in IDBAdapter.
            IDBAdapter = CType(Activator.CreateInstance(_AdapterType(_Provider), Parameters), System.Data.IDbDataAdapter)
            ' Fill adds one table to the new DataSet for each result set the query returns.
            IDBAdapter.Fill(ds)
            GetDataSet = ds
        Catch ex As Exception
            Exit Function
        End Try
    End Function

    Public Function GetCommand(ByVal Query As String) As System.Data.IDbCommand Implements IGenericDAP.GetCommand
        Try
            If IDBConn.State = ConnectionState.Closed Then IDBConn.Open()
            Dim Parameters() As Object = New Object() {Query, IDBConn}
            ' Creates the command from its text and the stored connection. Queued parameters are
            ' not attached here.
            GetCommand = CType(Activator.CreateInstance(_CmdType(_Provider), Parameters), System.Data.IDbCommand)
        Catch ex As Exception
            Exit Function
        End Try
    End Function

    Public Function GetDataReader(ByVal Query As String) As System.Data.IDataReader Implements IGenericDAP.GetDataReader
        Try
            If IDBConn.State = ConnectionState.Closed Then IDBConn.Open()
            ' ExecuteReader returns the reader through the IDbCommand interface, and each branch
            ' assigns it to the provider's concrete reader type before returning it.
            Select Case _Provider
                Case ProviderType.SQL
                    Dim DR As System.Data.SqlClient.SqlDataReader = GetCommand(Query).ExecuteReader
                    GetDataReader = DR
                Case ProviderType.OLEDB
                    Dim DR As System.Data.OleDb.OleDbDataReader = GetCommand(Query).ExecuteReader
                    GetDataReader = DR
                Case ProviderType.ODBC
                    Dim DR As System.Data.Odbc.OdbcDataReader = GetCommand(Query).ExecuteReader
                    GetDataReader = DR
            End Select

        Catch ex As Exception

        End Try
    End Function

    Public Function ExecuteCommand(ByVal Query As String) As Integer Implements IGenericDAP.ExecuteCommand
        Try
            If IDBConn.State = ConnectionState.Closed Then IDBConn.Open()
            Dim Parameters() As Object = New Object() {Query, IDBConn}
            Dim IDBCmd As System.Data.IDbCommand = CType(Activator.CreateInstance(_CmdType(_Provider), Parameters), System.Data.IDbCommand)
            'Setup parameters
            Dim QueuedParameter As Parameter
            ' Every queued parameter is attached to the command, and the list is left unchanged,
            ' so the same parameters go to the next ExecuteCommand unless ClearParameters runs
            ' first.
            For Each QueuedParameter In PrivateParameterList
                Dim PrivateParameter As IDbDataParameter
                If _Provider = ProviderType.OLEDB Then
                    ' The OLE DB path keeps the explicit type chosen in AddParameter.
                    PrivateParameter = ConvertParameters(QueuedParameter)
                Else
                    PrivateParameter = IDBCmd.CreateParameter()
                    ' SqlCommand and OdbcCommand take only their own parameters; they infer the type from the value.
                    PrivateParameter.ParameterName = QueuedParameter.ParameterName
                    PrivateParameter.Value = QueuedParameter.ParameterValue
                    PrivateParameter.Size = QueuedParameter.ParameterSize
                    PrivateParameter.Direction = QueuedParameter.ParameterDirectionUsed
                End If
                IDBCmd.Parameters.Add(PrivateParameter)
            Next
            ' Returns the number of rows affected as reported by the provider.
            ExecuteCommand = IDBCmd.ExecuteNonQuery
        Catch ex As Exception
            Exit Function
        End Try
    End Function

    Function ClearParameters() Implements IGenericDAP.ClearParameters
        Try
            PrivateParameterList.Clear()
        Catch exception As Exception
            Throw New Exception(PrivateExceptionMessage & " Parameter List did not clear", exception)
        End Try
    End Function

    Public Function GetDataAdapter(ByVal Query As String) As System.Data.IDbDataAdapter Implements IGenericDAP.GetDataAdapter
        Try
            If IDBConn.State = ConnectionState.Closed Then IDBConn.Open()
            Dim Parameters() As Object = New Object() {Query, IDBConn}
            GetDataAdapter = CType(Activator.CreateInstance(_AdapterType(_Provider), Parameters), System.Data.IDbDataAdapter)
        Catch ex As Exception
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Converts the caller's type code to an OleDbType and queues a Parameter, with no database
    ''' call; the parameter takes effect only at the next ExecuteCommand.
    ''' </summary>
    Public Sub AddParameter(ByVal ParameterName As String, Optional ByVal Value As Object = Nothing, Optional ByVal SQLType As OLEDBDataType = OLEDBDataType.OLEDBString, Optional ByVal Size As Integer = 0, Optional ByVal Direction As ParameterDirection = ParameterDirection.Input) Implements IGenericDAP.AddParameter
        'Note a problem exists with implimenting generic dataparamters in that
        'ADO .Net only has type sql or oledbtype sql types so we have to convert to an oledbtype.
        'Something to be aware of.  The list is long so I am just going to move over a few types
        Dim TempOLEDBType As OleDbType
        Dim PrivateParameter As Parameter = Nothing
        Select Case SQLType
            Case OLEDBDataType.OLEDBString
                TempOLEDBType = OleDbType.VarChar
            Case OLEDBDataType.OLEDBChar
                TempOLEDBType = OleDbType.Char
            Case OLEDBDataType.OLEDBInteger
                ' The integer code maps to Numeric, not to an integer OleDbType.
                TempOLEDBType = OleDbType.Numeric
            Case OLEDBDataType.OLEDBDateTime
                TempOLEDBType = OleDbType.DBTimeStamp
            Case OLEDBDataType.OLEDBDecimal
                TempOLEDBType = OleDbType.Decimal
            Case OLEDBDataType.OLEDBMoney
                TempOLEDBType = OleDbType.Currency
            Case OLEDBDataType.OLEDBImage
                TempOLEDBType = OleDbType.LongVarBinary
            Case OLEDBDataType.OLEDBBoolean
                TempOLEDBType = OleDbType.Boolean
        End Select
        ' The OleDbType is stored in the OLEDBDataType field by casting, so the field holds an
        ' OleDbType value rather than a member of the named code. For example, OLEDBString becomes
        ' OleDbType.VarChar here, and ConvertParameters casts it back to VarChar.
        PrivateParameter = New Parameter(ParameterName, Value, CType(TempOLEDBType, OLEDBDataType), Size, Direction)
        PrivateParameterList.Add(PrivateParameter)
    End Sub


    ''' <summary>
    ''' Used only for the OLE DB provider. It builds a fresh OleDbParameter by copying every field
    ''' of the queued parameter.
    ''' </summary>
    Private Function ConvertParameters(ByVal passedParameter As Parameter) As OleDb.OleDbParameter
        Dim OleParam As New OleDb.OleDbParameter
        OleParam.ParameterName = passedParameter.ParameterName
        OleParam.Value = passedParameter.ParameterValue
        ' This reverses the cast made in AddParameter, so the value stored there comes back as the
        ' same OleDbType.
        OleParam.OleDbType = CType(passedParameter.ParameterDataType, OleDbType)
        OleParam.Size = passedParameter.ParameterSize
        OleParam.Direction = passedParameter.ParameterDirectionUsed
        Return OleParam
    End Function

End Class
End Namespace
