' Wraps SQL Server access around one shared SqlConnection whose connection string comes from the
' "DatabaseConnection" configuration entry or from a caller-supplied string. Each query method
' builds a fresh text SqlCommand, applies the configured timeout and any parameters, and runs it
' on either a caller-supplied connection or the shared one. The Connection property opens the
' shared connection on first use. BeginTrans keeps its transaction in Trans so that CommitTrans
' and RollBack can act on it later, and callers may instead pass their own connection and
' transaction to each method. Dispose releases the stored transaction and the shared connection.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports log4net.LogManager
Imports System.Web.Configuration

<Serializable()>
Public Class SQLHelper
    Implements IDisposable
    Implements ISQLHelper

    Private ReadOnly Log As log4net.ILog = GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    Private con As SqlClient.SqlConnection
    'This will keep track of the number of active Transactions
    Private TransCount As Integer
    ''' <summary>
    ''' Set by BeginTrans; CommitTrans and RollBack use it when no transaction is passed, and
    ''' Dispose disposes it.
    ''' </summary>
    Private Trans As SqlTransaction
    ''' <summary>
    ''' The parameterless constructor replaces this with the configured "DatabaseConnection" entry.
    ''' </summary>
    Private _settings As New ConnectionStringSettings
    ''' <summary>
    ''' Seconds applied to every command this class builds; SetCommandTimeout sets it once during
    ''' construction.
    ''' </summary>
    Private CMD_TIMEOUT As Integer
    ''' <summary>
    ''' Only stored and returned by HasTransaction; no other member of this class reads or writes
    ''' it.
    ''' </summary>
    Dim mHasTransaction As Boolean

    Public Property HasTransaction() As Boolean
        Get
            Return mHasTransaction
        End Get
        Set(ByVal value As Boolean)
            mHasTransaction = value
        End Set
    End Property

    Public ReadOnly Property Transaction() As SqlTransaction
        Get
            Return Trans
        End Get
    End Property

    ''' <summary>
    ''' Each read returns a new, unconfigured adapter; GetDataSet sets its SelectCommand.
    ''' </summary>
    Public ReadOnly Property DataAdapter() As SqlDataAdapter
        Get
            Return New SqlDataAdapter
        End Get
    End Property
    Public Property Connection() As SqlConnection
        Get
            ' Opens lazily so callers never receive a closed shared connection, which means every
            ' method that falls back to Connection opens it. A Broken connection is not Closed and
            ' is returned as it is.
            If con.State = ConnectionState.Closed Then
                con.Open()
            End If

            Return con
        End Get
        Set(ByVal value As SqlConnection)
            ' An assigned connection that is closed is opened on the next read.
            con = value
        End Set
    End Property
    Public ReadOnly Property Command() As SqlCommand
        Get
            ' Returns a new command on each read. The With Command blocks below evaluate it once,
            ' so all their settings land on the same instance.
            Return New SqlCommand
        End Get
    End Property
    ''' <summary>
    ''' Runs on the shared connection and sets no Transaction on the command. The returned reader
    ''' keeps that connection busy until the caller closes it.
    ''' </summary>
    Public Function GetDataReader(ByVal sql As String, Optional ByVal parameters() As SqlParameter = Nothing) As SqlDataReader
        Try
            Log.DebugFormat("The following sql is about to be executed from GetDataReader [{0}]", sql)

            Dim cmd = New SqlCommand(sql, Connection)
            cmd.CommandType = CommandType.Text
            cmd.CommandTimeout = CMD_TIMEOUT
            If parameters IsNot Nothing Then
                cmd.Parameters.AddRange(parameters)
            End If

            Dim dReader = cmd.ExecuteReader
            Return dReader
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds a text command with optional parameters and an optional transaction, then hands it to
    ''' the command overload. Conn defaults to the shared connection, and LogSQL False suppresses
    ''' only the debug log of the statement.
    ''' </summary>
    Public Function GetDataSet(ByVal sql As String, _
                               Optional ByVal Conn As SqlConnection = Nothing, _
                               Optional ByVal Tran As SqlTransaction = Nothing, _
                               Optional ByVal Parameters() As SqlParameter = Nothing, _
                               Optional ByVal LogSQL As Boolean = True) As DataSet Implements ISQLHelper.GetDataSet
        Dim cmd As SqlCommand = Command
        With cmd
            If LogSQL Then
                Log.DebugFormat("The following sql is about to be run from GetDataSet [{0}]", sql)
            End If

            .CommandType = CommandType.Text
            .CommandText = sql
            .CommandTimeout = CMD_TIMEOUT
            If Parameters IsNot Nothing Then
                .Parameters.AddRange(Parameters)
            End If

            If Tran IsNot Nothing Then
                .Transaction = Tran
            End If

            If IsNothing(Conn) Then
                .Connection = Connection
            Else
                .Connection = Conn
            End If

            Return GetDataSet(cmd)
        End With
    End Function
    ''' <summary>
    ''' Fills a new DataSet through a fresh adapter and overwrites the command's timeout with
    ''' CMD_TIMEOUT. Fill opens a closed connection and closes it again, but leaves an open one
    ''' open. Errors are logged and rethrown.
    ''' </summary>
    Public Function GetDataSet(ByVal command As SqlCommand) As DataSet
        Dim ds As New DataSet
        Dim da As SqlDataAdapter = DataAdapter
        command.CommandTimeout = CMD_TIMEOUT

        da.SelectCommand = command
        Try
            da.Fill(ds)
        Catch ex As Exception
            Log.Error(ex)
            Throw
        End Try

        Return ds
    End Function
    ''' <summary>
    ''' Turns the dictionary into SqlParameters by name and value, then defers to the array
    ''' overload.
    ''' </summary>
    Public Function ExecScalar(ByVal sql As String, ByVal Parameters As IDictionary(Of String, Object), Optional ByVal Conn As SqlConnection = Nothing, Optional ByVal Tran As SqlTransaction = Nothing) As Object
        Return ExecScalar(sql, Conn, Tran, ConvertDictionaryToSqlParamArray(Parameters))
    End Function
    Public Function ExecScalar(ByVal sql As String, _
                               Optional ByVal Conn As SqlConnection = Nothing, _
                               Optional ByVal Tran As SqlTransaction = Nothing, _
                               Optional ByVal Parameters() As SqlParameter = Nothing) As Object
        If Not IsNothing(Parameters) Then
            ' Logs each parameter as its name and value, joined by commas; an empty array logs
            ' empty brackets.
            Log.DebugFormat("The following sql is about to be run from ExecScalar [{0}] with the parameters [{1}]", sql, String.Join(",", Parameters.Cast(Of SqlParameter).Select(Function(x) String.Format("Name = {0}, Value= {1}", x.ParameterName, x.Value))))
        Else
            Log.DebugFormat("The following sql is about to be run from ExecScalar [{0}] with no parameters.", sql)
        End If

        With Command
            .CommandType = CommandType.Text
            .CommandText = sql
            .CommandTimeout = CMD_TIMEOUT
            If Parameters IsNot Nothing Then
                .Parameters.AddRange(Parameters)
            End If

            ' Tran is applied with either connection. If the shared connection has a pending
            ' transaction, SqlClient rejects a command that does not carry it.
            If IsNothing(Conn) Then
                .Connection = Connection
            Else
                .Connection = Conn
            End If
            .Transaction = Tran

            Try
                Return .ExecuteScalar
            Catch ex As Exception
                Throw
            End Try
        End With
    End Function
    ''' <summary>
    ''' Turns the dictionary into SqlParameters, then defers to the array overload.
    ''' </summary>
    Public Function ExecNonQuery(ByVal sql As String, ByVal Parameters As Dictionary(Of String, Object), Optional ByVal Conn As SqlConnection = Nothing, Optional ByVal Tran As SqlTransaction = Nothing) As Boolean
        Return ExecNonQuery(sql, Conn, Tran, ConvertDictionaryToSqlParamArray(Parameters))
    End Function
    ''' <summary>
    ''' Returns True whenever the statement runs, and the affected row count is discarded, so
    ''' failures surface only as exceptions. Unlike ExecScalar, this method sets the transaction
    ''' only when one is given.
    ''' </summary>
    Public Function ExecNonQuery(ByVal sql As String, _
                                 Optional ByVal Conn As SqlConnection = Nothing, _
                                 Optional ByVal Tran As SqlTransaction = Nothing, _
                                 Optional ByVal Parameters() As SqlParameter = Nothing) As Boolean Implements ISQLHelper.ExecNonQuery
        With Command
            .CommandType = CommandType.Text
            .CommandText = sql
            .CommandTimeout = CMD_TIMEOUT
            If Parameters IsNot Nothing Then
                .Parameters.AddRange(Parameters)
            End If

            If IsNothing(Conn) Then
                .Connection = Connection
            Else
                .Connection = Conn
            End If
            If Tran IsNot Nothing Then
                .Transaction = Tran
            End If

            .ExecuteNonQuery()
            Return True
        End With
    End Function
    ''' <summary>
    ''' Works like GetDataReader but writes no debug log; the reader holds the shared connection
    ''' until it is closed.
    ''' </summary>
    Public Function ExecReader(ByVal sql As String, Optional ByVal parameters() As SqlParameter = Nothing) As System.Data.SqlClient.SqlDataReader
        With Command
            .CommandType = CommandType.Text
            .CommandText = sql
            .Connection = Connection
            .CommandTimeout = CMD_TIMEOUT
            If parameters IsNot Nothing Then
                .Parameters.AddRange(parameters)
            End If

            Try
                Dim dReader As System.Data.SqlClient.SqlDataReader = .ExecuteReader
                Return dReader
            Catch ex As Exception
                Throw
            End Try
        End With
    End Function
    ''' <summary>
    ''' Returns an adapter whose SelectCommand is the given text, and nothing runs until the caller
    ''' fills it.
    ''' </summary>
    Public Function Execute_Command_Adapter(ByVal CommandText As String, Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Tran As SqlTransaction = Nothing) As SqlDataAdapter
        Dim cmd As New SqlCommand
        Try
            With cmd
                If Conn Is Nothing Then
                    .Connection = Connection
                Else
                    .Connection = Conn
                End If
                If Tran IsNot Nothing Then
                    .Transaction = Tran
                End If
                .CommandText = CommandText
                .CommandType = CommandType.Text
                .CommandTimeout = CMD_TIMEOUT
            End With

            Return New SqlDataAdapter(cmd)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' SqlCommandBuilder derives the insert, update and delete statements from the adapter's
    ''' SelectCommand, whose result must include a primary key or unique column. Update then writes
    ''' each added, changed or deleted row of Tbl. The method returns True on success, and
    ''' exceptions propagate.
    ''' </summary>
    Public Function Update_Adapter(ByRef adp As SqlDataAdapter, ByRef Tbl As DataTable, Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Tran As SqlTransaction = Nothing) As Boolean
        Dim cb As SqlCommandBuilder = Nothing
        Try
            cb = New SqlCommandBuilder(adp)
            adp.InsertCommand = cb.GetInsertCommand
            adp.UpdateCommand = cb.GetUpdateCommand
            adp.DeleteCommand = cb.GetDeleteCommand
            adp.Update(Tbl)
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Reads the connection string from configuration; the connection is not opened here.
    ''' </summary>
    Public Sub New()
        StartNewConnection()
    End Sub
    Public Sub New(ByVal connectionString As String)
        ' The connection object must exist before StartNewConnection assigns its string.
        con = If(con, New SqlClient.SqlConnection)
        ' SqlConnectionStringBuilder throws on a malformed string and passes on its normalized
        ' form.
        Dim bfConString = New SqlClient.SqlConnectionStringBuilder(connectionString)
        Me.StartNewConnection(bfConString.ConnectionString)

    End Sub

    Private Sub StartNewConnection()
        con = New SqlConnection
        Dim csVersionInstanceName = "DatabaseConnection"

        ' The application configuration is tried first and the web configuration is the fallback.
        ' If neither has the entry, _settings is Nothing and reading its ConnectionString throws
        ' NullReferenceException.
        _settings = ConfigurationManager.ConnectionStrings(csVersionInstanceName)

        If _settings Is Nothing Then
            _settings = ReadConnString(csVersionInstanceName)
        End If

        StartNewConnection(_settings.ConnectionString)
    End Sub

    Private Sub StartNewConnection(ByVal connectionString As String)
        con.ConnectionString = connectionString
        SetCommandTimeout()

    End Sub

    Private Sub SetCommandTimeout()
        Dim timeout As String = ConfigurationManager.AppSettings("SQLCommandTimeOut")

        ' TryParse writes straight into CMD_TIMEOUT. For example, "45" gives 45 seconds, while a
        ' missing, blank or non-numeric value such as "abc" falls back to the default of 30. "0"
        ' parses and gives commands no time limit.
        If Not String.IsNullOrWhiteSpace(timeout) AndAlso Integer.TryParse(timeout, CMD_TIMEOUT) Then
        Else
            CMD_TIMEOUT = 30
            Log.WarnFormat("The sql command timeout was not specified in the app config file and will be set to the default of '{0}' seconds.", CMD_TIMEOUT)
        End If
    End Sub

    Private Function ReadConnString(ByVal connStrName As String) As ConnectionStringSettings

        ' The refresh forces the section to be reread instead of served from cache, and then the
        ' web.config at the application root is opened directly.
        ConfigurationManager.RefreshSection("connectionStrings")

        Dim appConfig As System.Configuration.Configuration

        appConfig = WebConfigurationManager.OpenWebConfiguration("~")

        Dim NCConfigSection1 As ConnectionStringsSection = CType(appConfig.GetSection("connectionStrings"), ConnectionStringsSection)

        Return NCConfigSection1.ConnectionStrings(connStrName)

    End Function

    ''' <summary>
    ''' With OpenCon False, con stays Nothing, so a connection must be assigned through Connection
    ''' before any other member is used.
    ''' </summary>
    Friend Sub New(ByVal OpenCon As Boolean)
        If OpenCon Then
            Me.StartNewConnection()
        End If
    End Sub

    Friend ReadOnly Property ConnectionString As String
        Get
            Return con.ConnectionString
        End Get
    End Property


#Region "Transaction Methods"

    ''' <summary>
    ''' Closes only the shared connection and leaves caller-supplied connections open. It always
    ''' returns True.
    ''' </summary>
    Public Function CloseConnection() As Boolean Implements ISQLHelper.CloseConnection

        If Not con Is Nothing Then
            If Not con.State = ConnectionState.Closed Then
                con.Close()
            End If
        End If

        Return True
    End Function

#Region "Begin Transaction"

    ''' <summary>
    ''' Starts a named transaction on conn, or on the shared connection, only when TransCount is 0,
    ''' and keeps it in Trans. The stored Trans is returned either way.
    ''' </summary>
    Public Function BeginTrans(ByVal TranName As String, Optional ByVal conn As SqlConnection = Nothing) As SqlTransaction
        'makes sure we are in a SqlTransaction
        If conn Is Nothing Then conn = Connection()

        ' Needed for a caller-supplied connection, because the shared one is already opened by
        ' Connection.
        If conn.State = ConnectionState.Closed Then conn.Open()

        If True Then

            'if there is no transaction, then start it
            If TransCount = 0 Then

                'Start the transaction
                Trans = conn.BeginTransaction(TranName)

            End If

            'Replace the last transaction
        Else

            Trans = conn.BeginTransaction(TranName)


        End If

        Return Trans

    End Function

#End Region

#Region "Commit Transaction"

    ''' <summary>
    ''' A passed transaction is committed directly and the stored Trans is left as it is. Without an
    ''' argument, BeginTrans must have run first, or Trans is Nothing.
    ''' </summary>
    Public Sub CommitTrans(Optional ByVal Tran As SqlTransaction = Nothing)

        If IsNothing(Tran) Then
            If True Then
                ' With no transaction passed, the stored Trans is committed only when TransCount
                ' is at most 1.
                If TransCount <= 1 Then
                    'end the transaction if we are about to close the last connection
                    Trans.Commit()

                End If
            Else
                Trans.Commit()

            End If
        Else
            If True Then
                Tran.Commit()
            End If

        End If

    End Sub

#End Region

#Region "Roll Back Transaction"

    ''' <summary>
    ''' The name goes to SqlTransaction.Rollback, which rolls back to the savepoint or transaction
    ''' of that name. Without a passed transaction, the stored Trans is rolled back only when
    ''' TransCount equals 1.
    ''' </summary>
    Public Sub RollBack(ByVal TranName As String, Optional ByVal Tran As SqlTransaction = Nothing)

        If IsNothing(Tran) Then
            If True Then
                If TransCount = 1 Then Trans.Rollback(TranName)
            Else
                Trans.Rollback(TranName)
            End If
        Else
            Tran.Rollback(TranName)
        End If


    End Sub

#End Region

#End Region

    ''' <summary>
    ''' When Conn is given, the command's Transaction is always replaced by Tran, even if Tran is
    ''' Nothing. On the shared connection, a Transaction already on cmd is kept unless Tran is
    ''' given.
    ''' </summary>
    Public Function ExecReader(ByVal cmd As SqlCommand, Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Tran As SqlTransaction = Nothing) As SqlDataReader
        Log.DebugFormat("The following sql is about to be run from ExecScalar [{0}] with the parameters [{1}]", cmd.CommandText, String.Join(",", cmd.Parameters.Cast(Of SqlParameter).Select(Function(x) String.Format("Name = {0}, Value= {1}", x.ParameterName, x.Value))))

        If IsNothing(Conn) Then
            cmd.Connection = Connection
            If Tran IsNot Nothing Then
                cmd.Transaction = Tran
            End If
        Else
            cmd.Connection = Conn
            cmd.Transaction = Tran
        End If


        Dim dr As SqlDataReader = cmd.ExecuteReader
        Return dr
    End Function

    Public Function PopulateObjectFromDataReader(ByVal obj As Object, ByVal dr As SqlDataReader) As Object
        Return modSharedDBFunctions.PopulateObjectFromDataReader(obj, dr)
    End Function

    ''' <summary>
    ''' Disposing an uncommitted SqlTransaction rolls it back, and disposing con closes it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        If Trans IsNot Nothing Then
            Trans.Dispose()
        End If

        If con IsNot Nothing Then
            con.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Each key becomes a parameter name and each value its value, with the SQL type inferred from
    ''' the value. A Nothing dictionary throws in the loop, and an empty one yields an empty array.
    ''' </summary>
    Private Function ConvertDictionaryToSqlParamArray(ByVal parameters As IDictionary(Of String, Object)) As SqlParameter()
        Dim sqlParams As New List(Of SqlParameter)
        For Each param As KeyValuePair(Of String, Object) In parameters
            sqlParams.Add(New SqlParameter(param.Key, param.Value))
        Next

        Return sqlParams.ToArray()
    End Function
End Class
