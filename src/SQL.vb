Namespace Global.IXLAREN

    ''' <summary>
    ''' A connection to the company's SQL Server through System.Data.SqlClient. Statements between
    ''' BeginTransaction and CommitTransaction or RollbackSTransaction run in that transaction.
    ''' </summary>
    Public Class SQL
        ''' <summary>
        ''' Kept so that ExecuteQuery can open a separate connection for each reader outside a
        ''' transaction. The builder leaves MultipleActiveResultSets off, so the shared connection
        ''' can hold only one open reader at a time.
        ''' </summary>
        Private ReadOnly _connectionString As String
        Private _connection As SqlClient.SqlConnection
        ''' <summary>
        ''' Nothing outside a transaction. NewCommand attaches it to every command, because
        ''' SqlClient requires each command on a connection with an open transaction to carry it.
        ''' </summary>
        Private _transaction As SqlClient.SqlTransaction

        ''' <summary>
        ''' The connection opens at once, so a wrong server or login throws here rather than at the
        ''' first query. With trusted True, user and password are not used.
        ''' </summary>
        Public Sub New(ByVal server As String, ByVal database As String, ByVal trusted As Boolean, ByVal user As String, ByVal password As String)
            Dim builder As New SqlClient.SqlConnectionStringBuilder With {.DataSource = server, .InitialCatalog = database, .IntegratedSecurity = trusted}
            If Not trusted Then
                builder.UserID = user
                builder.Password = password
            End If
            _connectionString = builder.ConnectionString
            _connection = New SqlClient.SqlConnection(_connectionString)
            _connection.Open()
        End Sub

        ''' <summary>
        ''' Every command except a reader opened outside a transaction runs on the shared connection
        ''' and, while one is open, in its transaction.
        ''' </summary>
        Private Function NewCommand(ByVal query As String, ByVal timeoutSeconds As Integer) As SqlClient.SqlCommand
            Return New SqlClient.SqlCommand(query, _connection, _transaction) With {.CommandTimeout = timeoutSeconds}
        End Function

        ''' <summary>A reader that closes its own connection when it is closed (the transaction's, inside one).</summary>
        Public Function ExecuteQuery(ByVal query As String, ByVal timeoutSeconds As Integer) As SqlClient.SqlDataReader
            ' Inside a transaction the reader must use the transaction's connection. It is not
            ' opened with CloseConnection, so closing it leaves that connection open, but it must
            ' be closed before the next command runs on that connection.
            If _transaction IsNot Nothing Then Return NewCommand(query, timeoutSeconds).ExecuteReader()
            ' Outside a transaction each reader gets its own connection, which closes with the
            ' reader, so readers can stay open while other commands run on the shared connection.
            Dim connection As New SqlClient.SqlConnection(_connectionString)
            connection.Open()
            Return New SqlClient.SqlCommand(query, connection) With {.CommandTimeout = timeoutSeconds}.ExecuteReader(CommandBehavior.CloseConnection)
        End Function

        ''' <summary>The first column of the first row; Nothing for no row or NULL.</summary>
        Public Function ExecuteScalarQuery(ByVal query As String, ByVal timeoutSeconds As Integer) As Object
            ' ExecuteScalar gives Nothing when there is no row and DBNull for a NULL first column,
            ' and both come out as Nothing.
            Dim result As Object = NewCommand(query, timeoutSeconds).ExecuteScalar()
            If result Is DBNull.Value Then Return Nothing
            Return result
        End Function

        Public Function ExecuteNonQuery(ByVal query As String, ByVal timeoutSeconds As Integer) As Integer
            Return NewCommand(query, timeoutSeconds).ExecuteNonQuery()
        End Function

        Public Function TableExists(ByVal tableName As String) As Boolean
            ' The name is passed as a parameter, so it needs no escaping. The schema is not
            ' matched, so a table of that name in any schema counts.
            Dim command As SqlClient.SqlCommand = NewCommand("Select Count(*) From INFORMATION_SCHEMA.TABLES Where TABLE_NAME = @name", 60)
            ' Leading and trailing brackets are removed, so "[Orders]" is looked up as "Orders".
            command.Parameters.AddWithValue("@name", tableName.Trim("["c, "]"c))
            Return CInt(command.ExecuteScalar()) > 0
        End Function

        Public Function get_table(ByVal tableName As String) As table
            Return New table(Me, tableName)
        End Function

        ''' <summary>
        ''' SqlClient allows only one transaction per connection, so calling this again before a
        ''' commit or rollback throws.
        ''' </summary>
        Public Sub BeginTransaction()
            _transaction = _connection.BeginTransaction()
        End Sub

        ''' <summary>
        ''' Throws when no transaction is open, because _transaction is then Nothing.
        ''' </summary>
        Public Sub CommitTransaction()
            _transaction.Commit()
            _transaction = Nothing
        End Sub

        ''' <summary>Rolls the open transaction back; does nothing when none is open.</summary>
        Public Sub RollbackSTransaction()
            If _transaction Is Nothing Then Return
            _transaction.Rollback()
            _transaction = Nothing
        End Sub

        Public Sub Disconnect()
            ' An open transaction is rolled back, not committed, before the connection closes.
            RollbackSTransaction()
            _connection.Close()
        End Sub

        ''' <summary>One table of the database.</summary>
        Public Class table
            Private ReadOnly _sql As SQL
            Private ReadOnly _name As String

            Friend Sub New(ByVal sql As SQL, ByVal name As String)
                _sql = sql
                _name = name
            End Sub

            ''' <summary>Deletes every row of the table.</summary>
            Public Sub truncate()
                ' Brackets are trimmed and then added again, so "[Log]" and "Log" give the same
                ' statement.
                _sql.ExecuteNonQuery(String.Format("Truncate Table [{0}]", _name.Trim("["c, "]"c)), 60)
            End Sub
        End Class
    End Class

End Namespace
