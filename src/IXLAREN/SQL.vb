Imports System.Data.SqlClient

Namespace IXLAREN
Public Class SQL

    Private _UseTrusted As Boolean
    Private _User As String
    Private _Password As String
    Private _Server As String
    Private _DB As String
    Private _SQLConnectionString As String

    Private _SQLConnection As SqlConnection = Nothing

    ''' <summary>
    ''' This connection is open all the time and is used to run non-queries exclusively.
    ''' Its required since insert/update/deletes and other non-return queries 
    ''' break the QueryReader() connection and it may not be read-closed
    ''' </summary>
    ''' <remarks></remarks>
    Private _SQLConnection_for_non_queries As SqlConnection = Nothing ' open all the time

    Private _SQLTransaction As SqlTransaction = Nothing

    Private _SQLCommand As SqlCommand = Nothing
    Private _InTransaction As Boolean

    Public Sub Disconnect()
        If _SQLConnection IsNot Nothing Then _SQLConnection.Close()
        If _SQLConnection_for_non_queries IsNot Nothing Then _SQLConnection_for_non_queries.Close()
    End Sub

    Public Sub New(ByVal severUNC As String, _
                   ByVal dataBaseName As String, _
                   Optional ByVal useTrustedConnection As Boolean = True, _
                   Optional ByVal SQLuser As String = "sa", _
                   Optional ByVal SQLpassword As String = Nothing)

        ' A SQL login needs an explicit password. The user defaults to "sa".
        If Not useTrustedConnection Then

            If SQLpassword Is Nothing Then
                Throw New Exception( _
                    String.Format("SQL login password must be defined for user {0}, " & _
                                   "when not using trusted connection", SQLuser))
            Else
                _SQLConnectionString = String.Format _
                    ("server={0};uid={1};pwd={2};database={3}", _
                     severUNC, SQLuser, SQLpassword, dataBaseName)
            End If

        Else

            _SQLConnectionString = String.Format _
                ("server={0};trusted_connection=true;database={1}", _
                 severUNC, dataBaseName)

        End If

        ' Both connections are opened here, so an unreachable server or a bad login throws from
        ' the constructor.
        _SQLConnection = New SqlConnection(_SQLConnectionString)
        _SQLConnection.Open()

        _SQLConnection_for_non_queries = New SqlConnection(_SQLConnectionString)
        _SQLConnection_for_non_queries.Open()
    End Sub

    ''' <summary>
    ''' Execute a non-query command (useful for updates, inserts, deletes, grants e.t.c)
    ''' If a transaction is set, the update will be contained inside the transaction till its commited
    ''' </summary>
    ''' <param name="query"></param>
    ''' <param name="timeOutInSeconds"></param>
    ''' <remarks>SQL GO statments are supported</remarks>
    Public Function ExecuteNonQuery(ByVal query As String, _
                                    Optional ByVal timeOutInSeconds As Integer = 60) As Integer
        Dim batches() As String = _
        System.Text.RegularExpressions.Regex.Split(query, "^\s*GO\s*$", System.Text.RegularExpressions.RegexOptions.Multiline Or System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Dim stmt As String
        ExecuteNonQuery = 0
        For Each stmt In batches
            ExecuteNonQuery += ExecuteNonQueryHelper(stmt, timeOutInSeconds)
        Next
    End Function
    Private Function ExecuteNonQueryHelper(ByVal query As String, _
                                      Optional ByVal timeOutInSeconds As Integer = 60) As Integer

        Try
            ' Without a transaction, commands run on the second connection, so an unread reader
            ' left open on the query connection does not block them. With a transaction, they must
            ' run on the connection that owns it.
            If _SQLTransaction Is Nothing Then 	' no transactions are set
                Dim SQLCommand As System.Data.SqlClient.SqlCommand = Nothing
                SQLCommand = New SqlClient.SqlCommand(query, _SQLConnection_for_non_queries)
                SQLCommand.CommandTimeout = timeOutInSeconds
                Return SQLCommand.ExecuteNonQuery()

            Else 	' use transactions

                _SQLCommand = New SqlClient.SqlCommand(query, _SQLConnection)
                _SQLCommand.Transaction = _SQLTransaction
                _SQLCommand.CommandTimeout = timeOutInSeconds
                Return _SQLCommand.ExecuteNonQuery()

            End If

        Catch ex As Exception
            Throw New Exception( _
                String.Format("Error running query: {0}{1}{2}", _
                              query, vbCrLf, ex.Message))
        End Try

    End Function


    ''' <summary>
    ''' Execute a query that is expected to return only ONE SINGLE VALUE  
    ''' Example:
    '''     tableExists("mytable")
    ''' </summary>
    ''' <param name="query"></param>
    ''' <param name="timeOutInSeconds"></param>
    ''' <remarks></remarks>
    Public Function ExecuteScalarQuery(ByVal query As String, _
                                       Optional ByVal timeOutInSeconds As Integer = 60) As Object
        ' Scalar queries share the query connection with ExecuteQuery. A reader that has not been
        ' read to the end or closed makes this call fail.
        _SQLCommand = New SqlClient.SqlCommand(query, _SQLConnection)
        If _SQLTransaction IsNot Nothing Then
            _SQLCommand.Transaction = _SQLTransaction
        End If
        _SQLCommand.CommandTimeout = timeOutInSeconds
        Dim value As Object = _SQLCommand.ExecuteScalar
        ' ExecuteScalar gives Nothing when no row comes back. A NULL column is mapped to Nothing
        ' here as well, so callers see the same value for both cases.
        If TypeOf value Is System.DBNull Then
            Return Nothing
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' Get the number of records a query generates
    ''' WARNING1: This may take time
    ''' WARNING2: This is designed for "select" queries only 
    '''            (it can misbehave when statements contain sub-selects, big comments before the select word etc)
    ''' </summary>
    ''' <param name="query"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetQueryRecordCount(ByVal query As String) As Integer
        ' SQL Server requires an alias on a derived table. For example, "select a from t" becomes
        ' "Select Count(1) From (select a from t) tempTempXXXtempTemp". An ORDER BY without TOP
        ' inside the query is rejected in this position.
        query = String.Format("Select Count(1) From ({0}) tempTempXXXtempTemp ", query)
        Return CType(ExecuteScalarQuery(query), Integer)
    End Function
    ''' <summary>
    ''' NOTE1: if a transaction is active, the query will be run in the transaction till its commited
    ''' NOTE2: only one query is active at a time.  Additional ExecuteQuery calls before the current 
    '''        dataset is read-closed will cause an error. can not run another query till you read-close 
    '''        the old dataset. You can not run multiple queries inside the same connection in parallel
    ''' IMPORTANT: Always read all dataset records or close the dataset before running another query
    '''            OR USE "USING" ...this line will autoclose when the query goes out of scope
    ''' </summary>
    ''' <param name="query"></param>
    ''' <param name="timeOutInSeconds"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ExecuteQuery(ByVal Query As String, _
                                 Optional ByVal timeOutInSeconds As Integer = 60) _
    As SqlClient.SqlDataReader

        _SQLCommand = New SqlClient.SqlCommand(Query, _SQLConnection)
        If _SQLTransaction IsNot Nothing Then
            _SQLCommand.Transaction = _SQLTransaction
        End If
        _SQLCommand.CommandTimeout = timeOutInSeconds
        Return _SQLCommand.ExecuteReader()

    End Function

    Public Sub BeginTransaction()
        ' The transaction belongs to the query connection only. While it is set, non-queries move
        ' onto that connection so they join it.
        _SQLTransaction = _SQLConnection.BeginTransaction()
        _InTransaction = True
    End Sub
    Public Sub CommitTransaction()
        ' Calling this without an active transaction does nothing.
        If Not _InTransaction Then Exit Sub
        _SQLTransaction.Commit()
        _SQLTransaction = Nothing
        _InTransaction = False
    End Sub
    Public Sub RollbackSTransaction()
        If Not _InTransaction Then Exit Sub
        _SQLTransaction.Rollback()
        _SQLTransaction = Nothing
        _InTransaction = False
    End Sub


    Public ReadOnly Property table(ByVal tableName As String) As tableClass
        Get
            ' A new tableClass is created on every access, and no instance is cached.
            Return New tableClass(tableName, Me)
        End Get
    End Property


    Public Class tableClass

        Private _tableName As String = Nothing
        Private _sql As SQL

        Public Sub drop()
            Dim query As String
            Dim t As String = _tableName
            ' Names starting with @ are bracketed so they parse as identifiers rather than
            ' variables. For example, "@tmp" becomes "[@tmp]".
            If t.StartsWith("@") Then
                t = String.Format("[{0}]", t)
            End If

            ' Object_id with 'U' matches only user tables. A missing table is skipped instead of
            ' raising an error.
            query = String.Format("If Object_id('{0}','U') is not null drop table {0}", t)
            _sql.ExecuteNonQuery(query)
        End Sub

        Public Sub truncate()
            Dim query As String
            Dim t As String = _tableName
            If t.StartsWith("@") Then
                t = String.Format("[{0}]", t)
            End If

            query = String.Format("If Object_id('{0}','U') is not null truncate table {0}", t)
            _sql.ExecuteNonQuery(query)
        End Sub

        Public Function exists() As Boolean
            Return _sql.TableExists(_tableName)
        End Function

        Public Sub New(ByVal tableName As String, ByRef sql As SQL)
            _tableName = tableName
            _sql = sql

        End Sub


    End Class


    Public Function TableExists(ByVal TableName As String) As Boolean
        Dim exists As Integer
        Dim query As String

        query = String.Format("Select case when Object_id('{0}','u') is null then 0 else 1 end", _
                             If(TableName Is Nothing, TableName, TableName.Replace("'", "''")))
        exists = CInt(ExecuteScalarQuery(query, 60))
        Return exists = 1
    End Function


End Class

End Namespace
