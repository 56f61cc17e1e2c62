Public Interface IGenericDAP
    ''' <summary>
    ''' The other members take no connection, so an implementation has to keep the one made here
    ''' between calls.
    ''' </summary>
    Function GetConnection(ByVal ConnStr As String) As IDbConnection
    'Method that returns a DataSet
    Function GetDataSet(ByVal Query As String, Optional ByVal Table As String = Nothing) As DataSet

    'Method that return Command object
    Function GetCommand(ByVal Query As String) As IDbCommand

    'Method that returns an integer value which corresponding to the number of rows affected by the query.
    Function ExecuteCommand(ByVal Query As String) As Integer

    'Method to clear the parameter list
    Function ClearParameters()

    'Method that returns a DataAdapter object
    Function GetDataAdapter(ByVal Query As String) As IDbDataAdapter

    'Method that returns a DataReader object
    Function GetDataReader(ByVal Query As String) As IDataReader

    'Add data parameter
    Sub AddParameter(ByVal ParameterName As String, Optional ByVal Value As Object = Nothing, Optional ByVal SQLType As OLEDBDataType = OLEDBDataType.OLEDBString, Optional ByVal Size As Integer = 0, Optional ByVal Direction As ParameterDirection = ParameterDirection.Input)

End Interface

''' <summary>
''' These are the interface's own codes. GenericDAP.AddParameter maps them to OleDbType values.
''' </summary>
Public Enum OLEDBDataType
    OLEDBString = 0
    OLEDBChar = 1
    OLEDBInteger = 2
    OLEDBDateTime = 3
    OLEDBDecimal = 4
    OLEDBMoney = 5
    OLEDBImage = 6
    OLEDBBoolean = 7
End Enum
