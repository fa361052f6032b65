' Declares a disposable contract for SQL Server access: run a query that returns a DataSet, run a
' command that returns a success flag, and close the connection.
Imports System.Data.Odbc
Imports System.Data.SqlClient


Public Interface ISQLHelper
    Inherits IDisposable

    ''' <summary>
    ''' The connection, transaction and parameters are all optional and default to Nothing.
    ''' </summary>
    Function GetDataSet(ByVal sql As String, Optional ByVal Conn As SqlConnection = Nothing, Optional ByVal Tran As SqlTransaction = Nothing, Optional ByVal Parameters() As SqlParameter = Nothing, Optional ByVal LogSQL As Boolean = True) As DataSet

    Function CloseConnection() As Boolean

    Function ExecNonQuery(ByVal sql As String, Optional ByVal Conn As SqlConnection = Nothing, Optional ByVal Tran As SqlTransaction = Nothing, Optional ByVal Parameters() As SqlParameter = Nothing) As Boolean
End Interface
