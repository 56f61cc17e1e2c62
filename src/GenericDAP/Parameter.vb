' Holds one queued command parameter as five public fields. AddParameter fills them, and
' GenericDAP reads them when it builds provider parameters for ExecuteCommand.
Namespace GenericDAP
Public Class Parameter

    Public ParameterName As String
    Public ParameterValue As Object
    Public ParameterDataType As OLEDBDataType
    Public ParameterSize As Integer
    Public ParameterDirectionUsed As ParameterDirection

    Public Sub New(ByVal passedParameterName As String, Optional ByVal passedValue As Object = Nothing, Optional ByVal passedSQLType As OLEDBDataType = OLEDBDataType.OLEDBString, Optional ByVal passedSize As Integer = 0, Optional ByVal passedDirection As ParameterDirection = ParameterDirection.Input)
        ParameterName = passedParameterName
        ParameterValue = passedValue
        ' When built by AddParameter, this holds an OleDbType value cast to OLEDBDataType, not one
        ' of that code's named members.
        ParameterDataType = passedSQLType
        ParameterSize = passedSize
        ParameterDirectionUsed = passedDirection
    End Sub

End Class
End Namespace
