' Stand-in (test double) for the company's SQL Server: the engine. One object per process owns the
' SQLite database (Settings.DbFile) through one shared connection, creates the SAP tables on first
' use, runs T-SQL through the Rewriter and keeps nesting transactions. Creating it starts the
' TDS listener that serves System.Data.SqlClient.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Mono.Data.Sqlite

Namespace SqlServerStandIn

    Public NotInheritable Class Engine

        Private Shared ReadOnly _instance As New Lazy(Of Engine)(Function() New Engine(), LazyThreadSafetyMode.ExecutionAndPublication)
        Private Shared ReadOnly StoredDate As New Regex("^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}$")

        Private ReadOnly _gate As New Object()
        Private ReadOnly _connection As SqliteConnection
        Private ReadOnly _savepoints As New List(Of Savepoint)
        ''' <summary>Open levels per owner that another owner's rollback discarded (clients share one connection).</summary>
        Private ReadOnly _lost As New Dictionary(Of Object, Integer)
        Private ReadOnly _defaultOwner As New Object()
        Private _savepointCount As Integer

        ''' <summary>A level of a transaction: a SQLite savepoint, the client that began it, and whether it committed.</summary>
        Private Class Savepoint
            Public Name As String
            Public Owner As Object
            Public Committed As Boolean
        End Class

        ''' <summary>The engine of this process; the first use creates the database and starts the listener.</summary>
        Public Shared ReadOnly Property Instance As Engine
            Get
                Return _instance.Value
            End Get
        End Property

        ''' <summary>Creates the engine and starts the TDS listener if that has not happened yet.</summary>
        Public Shared Sub EnsureStarted()
            Dim unused = Instance
        End Sub

        Private Sub New()
            Dim file = IO.Path.GetFullPath(Settings.DbFile)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(file))
            _connection = New SqliteConnection("Data Source=" & file & ";Version=3")
            _connection.Open()
            Run("PRAGMA busy_timeout = 10000")
            Run("PRAGMA synchronous = OFF") ' a test double needs no protection against power loss, and this is many times faster
            Schema.Create(Me)
            TdsListener.Start(Me)
        End Sub

        ''' <summary>
        ''' Runs a T-SQL batch (statements separated by ";"; IF … BEGIN … END; BEGIN/COMMIT/ROLLBACK TRANSACTION)
        ''' and returns what each statement gave. Parameters (@name → value) are put in as literals. The owner
        ''' is the client whose transaction BEGIN/COMMIT/ROLLBACK statements act on. Throws EngineException.
        ''' </summary>
        Public Function Execute(tsql As String, Optional parameters As IDictionary(Of String, Object) = Nothing, Optional owner As Object = Nothing) As EngineResult
            Dim result As New EngineResult
            Dim steps As List(Of SqlStep)
            Try
                steps = Rewriter.Translate(tsql, parameters)
            Catch ex As Exception When Not TypeOf ex Is EngineException
                Throw New EngineException("Incorrect syntax: " & ex.Message, 102)
            End Try
            SyncLock _gate
                Try
                    RunSteps(steps, result, If(owner, _defaultOwner))
                Catch ex As EngineException
                    ex.Completed = result
                    Throw
                Catch ex As Exception
                    Throw New EngineException(ex.Message, 50000) With {.Completed = result}
                End Try
            End SyncLock
            Return result
        End Function

        ''' <summary>Runs a batch and returns the first column of its first row; Nothing for no row or NULL.</summary>
        Public Function ExecuteScalar(tsql As String) As Object
            Return Execute(tsql).Scalar
        End Function

        Private Sub RunSteps(steps As List(Of SqlStep), result As EngineResult, owner As Object)
            For Each s In steps
                Select Case s.Kind
                    Case StepKind.Query : result.Results.Add(RunQuery(s))
                    Case StepKind.BeginTransaction : BeginTransaction(owner)
                    Case StepKind.Commit : Commit(owner)
                    Case StepKind.Rollback : Rollback(owner)
                    Case StepKind.IfThen
                        Dim holds = Convert.ToInt32(Run(s.Sql).Rows(0)(0)) = 1
                        RunSteps(If(holds, s.ThenSteps, s.ElseSteps), result, owner)
                End Select
            Next
        End Sub

        ''' <summary>Runs a statement; an UPDATE that broke a unique key midway runs again in its key-safe steps.</summary>
        Private Function RunQuery(s As SqlStep) As ResultSet
            Try
                Return Run(s.Sql)
            Catch ex As EngineException When ex.Number = 2627 AndAlso s.KeySafe IsNot Nothing
                Run("SAVEPOINT keysafe")
                Try
                    Dim results = s.KeySafe.Select(Function(sql) Run(sql)).ToList()
                    Run("RELEASE keysafe")
                    Return results(3)
                Catch
                    Run("ROLLBACK TO keysafe")
                    Run("RELEASE keysafe")
                    Throw
                End Try
            End Try
        End Function

        ''' <summary>Runs one SQLite statement and reads all it gives.</summary>
        Private Function Run(sql As String) As ResultSet
            Dim result As New ResultSet With {.Command = sql.TrimStart().Split(" "c, "("c)(0).ToUpperInvariant()}
            Try
                Using command As New SqliteCommand(sql, _connection)
                    Using reader = command.ExecuteReader()
                        Dim declared As New List(Of String)
                        For i = 0 To reader.FieldCount - 1
                            result.Columns.Add(reader.GetName(i))
                            declared.Add(reader.GetDataTypeName(i))
                        Next
                        While reader.Read()
                            Dim row(reader.FieldCount - 1) As Object
                            For i = 0 To reader.FieldCount - 1
                                Try
                                    row(i) = reader.GetValue(i)
                                Catch ex As FormatException ' text in a datetime column that is no date
                                    row(i) = reader.GetString(i)
                                End Try
                            Next
                            result.Rows.Add(row)
                        End While
                        reader.Close()
                        For i = 0 To result.Columns.Count - 1
                            Dim index = i
                            If declared(i) = "" AndAlso result.Rows.All(Function(r) r(index) Is DBNull.Value) Then declared(i) = AggregateType(result.Columns(i))
                            result.Types.Add(ColumnType(result.Rows, i, declared(i)))
                        Next
                        If {"INSERT", "UPDATE", "DELETE"}.Contains(result.Command) Then result.RowsAffected = reader.RecordsAffected
                    End Using
                End Using
            Catch ex As SqliteException
                Throw Failure(ex)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' The type SQL Server gives an aggregate that met no rows (its value is NULL): numeric for Sum, Avg and Count,
        ''' the column's own type for Max and Min of a column; "" when the name is no such aggregate.
        ''' </summary>
        Private Function AggregateType(name As String) As String
            If Regex.IsMatch(name, "^(sum|avg|count)\(", RegexOptions.IgnoreCase) Then Return "numeric"
            Dim column = Regex.Match(name, "^(?:max|min)\(\s*(?:\w+\.)?""?(\w+)""?\s*\)$", RegexOptions.IgnoreCase)
            If Not column.Success Then Return ""
            Dim found = Run("SELECT p.type FROM sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table' AND p.name = '" &
                            column.Groups(1).Value & "' COLLATE NOCASE LIMIT 1").Rows
            Return If(found.Count = 0, "", CStr(found(0)(0)))
        End Function

        ''' <summary>
        ''' Settles a column on one .NET type and converts its values to it. SQLite types values, not columns:
        ''' an expression column may mix Int64 and Double, and a datetime read through Max() is text.
        ''' </summary>
        Private Shared Function ColumnType(rows As List(Of Object()), column As Integer, declared As String) As Type
            For Each row In rows
                Dim v = row(column)
                If TypeOf v Is Boolean Then row(column) = If(CBool(v), 1, 0)
                If TypeOf v Is Int16 OrElse TypeOf v Is Byte OrElse TypeOf v Is SByte Then row(column) = Convert.ToInt32(v)
                If TypeOf v Is Single Then row(column) = Convert.ToDouble(v)
            Next
            Dim values = rows.Select(Function(r) r(column)).Where(Function(v) v IsNot DBNull.Value).ToList()
            Dim kinds = values.Select(Function(v) v.GetType()).Distinct().ToList()
            Dim type As Type
            If kinds.Count = 0 Then
                Dim lower = declared.ToLowerInvariant()
                type = If(lower.StartsWith("int"), GetType(Integer), If(lower.StartsWith("numeric") OrElse lower.StartsWith("decimal"), GetType(Decimal),
                       If(lower.StartsWith("datetime"), GetType(DateTime), If(lower = "float", GetType(Double), GetType(String)))))
            ElseIf kinds.All(Function(k) k Is GetType(Integer) OrElse k Is GetType(Long) OrElse k Is GetType(Double) OrElse k Is GetType(Decimal)) Then
                If kinds.Contains(GetType(Double)) Then
                    type = GetType(Double)
                ElseIf kinds.Contains(GetType(Decimal)) Then
                    type = GetType(Decimal)
                ElseIf declared.ToLowerInvariant() <> "bigint" AndAlso values.All(Function(v) Convert.ToInt64(v) >= Integer.MinValue AndAlso Convert.ToInt64(v) <= Integer.MaxValue) Then
                    type = GetType(Integer)
                Else
                    type = GetType(Long)
                End If
            ElseIf kinds.Count = 1 AndAlso kinds(0) Is GetType(String) AndAlso declared = "" AndAlso values.All(Function(v) StoredDate.IsMatch(CStr(v))) Then
                type = GetType(DateTime)
            ElseIf kinds.Count = 1 Then
                type = kinds(0)
            Else
                type = GetType(String)
            End If
            For Each row In rows
                Dim v = row(column)
                If v Is DBNull.Value OrElse v.GetType() Is type Then Continue For
                If type Is GetType(DateTime) Then
                    row(column) = DateTime.ParseExact(CStr(v), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                ElseIf type Is GetType(String) AndAlso TypeOf v Is DateTime Then
                    row(column) = CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                Else
                    row(column) = Convert.ChangeType(v, type, CultureInfo.InvariantCulture)
                End If
            Next
            Return type
        End Function

        ''' <summary>The EngineException for a SQLite error, numbered as SQL Server numbers the same error.</summary>
        Private Shared Function Failure(ex As SqliteException) As EngineException
            Dim message = ex.Message.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Last().Trim()
            Dim number = 50000
            If message.Contains("no such table") Then number = 208
            If message.Contains("no such column") Then number = 207
            If message.Contains("syntax error") Then number = 102
            If message.Contains("UNIQUE constraint failed") Then number = 2627
            If message.Contains("NOT NULL constraint failed") Then number = 515
            Return New EngineException(message, number)
        End Function

        ' ---------------------------------------------------------------- transactions

        ''' <summary>
        ''' Begins a transaction level for owner (a client: the DI company, a SqlClient connection; Nothing for a
        ''' shared default). Levels are SQLite savepoints on the one connection, so clients never wait for each other;
        ''' they nest, so a rollback also discards the levels other clients began after it (their Commit then fails, 1205).
        ''' </summary>
        Public Sub BeginTransaction(Optional owner As Object = Nothing)
            SyncLock _gate
                _savepointCount += 1
                Dim level As New Savepoint With {.Name = "level" & _savepointCount, .Owner = If(owner, _defaultOwner)}
                Run("SAVEPOINT " & level.Name)
                _savepoints.Add(level)
            End SyncLock
        End Sub

        ''' <summary>Commits owner's innermost level; its work becomes permanent when its outermost level commits.</summary>
        Public Sub Commit(Optional owner As Object = Nothing)
            SyncLock _gate
                owner = If(owner, _defaultOwner)
                If TakeLost(owner) Then Throw New EngineException("The transaction was rolled back: another client rolled back " &
                    "a transaction it had begun earlier, and the SQL Server stand-in runs all clients on one SQLite connection.", 1205)
                Dim index = _savepoints.FindLastIndex(Function(s) s.Owner Is owner AndAlso Not s.Committed)
                If index < 0 Then Throw New EngineException("The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.", 3902)
                _savepoints(index).Committed = True
                ReleaseCommitted()
            End SyncLock
        End Sub

        ''' <summary>Rolls back all of owner's open levels, as SQL Server's ROLLBACK does.</summary>
        Public Sub Rollback(Optional owner As Object = Nothing)
            SyncLock _gate
                owner = If(owner, _defaultOwner)
                Dim hadLost = _lost.Remove(owner)
                Dim index = _savepoints.FindIndex(Function(s) s.Owner Is owner AndAlso Not s.Committed)
                If index < 0 AndAlso hadLost Then Return
                If index < 0 Then Throw New EngineException("The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.", 3903)
                Run("ROLLBACK TO " & _savepoints(index).Name)
                Run("RELEASE " & _savepoints(index).Name)
                For Each other In _savepoints.Skip(index).Where(Function(s) s.Owner IsNot owner AndAlso Not s.Committed)
                    _lost(other.Owner) = If(_lost.ContainsKey(other.Owner), _lost(other.Owner), 0) + 1
                Next
                _savepoints.RemoveRange(index, _savepoints.Count - index)
                ReleaseCommitted()
            End SyncLock
        End Sub

        ''' <summary>How many levels owner has open (0: none).</summary>
        Public Function TransactionDepth(Optional owner As Object = Nothing) As Integer
            SyncLock _gate
                owner = If(owner, _defaultOwner)
                Return _savepoints.Where(Function(s) s.Owner Is owner AndAlso Not s.Committed).Count() + If(_lost.ContainsKey(owner), _lost(owner), 0)
            End SyncLock
        End Function

        ''' <summary>Uses up one of owner's lost levels (always its innermost); False when it has none.</summary>
        Private Function TakeLost(owner As Object) As Boolean
            If Not _lost.ContainsKey(owner) Then Return False
            _lost(owner) -= 1
            If _lost(owner) = 0 Then _lost.Remove(owner)
            Return True
        End Function

        ''' <summary>Releases committed levels from the top; a level still open above them keeps them for now.</summary>
        Private Sub ReleaseCommitted()
            While _savepoints.Count > 0 AndAlso _savepoints.Last().Committed
                Run("RELEASE " & _savepoints.Last().Name)
                _savepoints.RemoveAt(_savepoints.Count - 1)
            End While
        End Sub

    End Class

End Namespace
