' Builds T-SQL text for balance subqueries over journal lines (JDT1) and runs queries by one of
' two paths: a DI API Recordset taken from com when sql is Nothing, or the sql object otherwise.
' Every Recordset query passes through RecSet_DoQuery_Extended, which logs in debug mode, records
' the query and rethrows failures with the query text. Each method that takes a Recordset from com
' releases it in a Finally block, so it is freed even when the query throws. Result shapers
' (scalar, vector, hashtable, CSV) sit on top of these runners. The module also holds a plain
' Price holder and part of simpleUDO, which collects column and link definitions before openForm
' builds the grid form and registers it in a shared table keyed by form UID.
Imports System.Text

Partial Public Module B1
    ''' <summary>
    ''' Returns a parenthesised scalar subquery, for use inside a larger SELECT, that sums Credit
    ''' minus Debit over JDT1 lines of one account. AccountCode is inserted verbatim, so it is
    ''' either a quoted literal or a column expression of the outer query. When no line matches, Sum
    ''' gives NULL.
    ''' </summary>
    Public Function SQL_Account_Balance( _
                    ByVal AccountCode As String, _
                    ByVal DateFrom As Date, _
                    ByVal DateTo As Date, _
                    ByRef JournalEntriesCodes As ArrayList, Optional ByVal Include As Boolean = True _
                    ) As String
        Dim WheresConditions As New ArrayList
        WheresConditions.Add(String.Format("S_1.Account = {0}", AccountCode))
        ' A Date compared with Nothing is compared with Date.MinValue, so an unset date leaves
        ' that end of the range open.
        If DateFrom <> Nothing Then WheresConditions.Add(String.Format("S_1.RefDate >= '{0}'", DateFrom.ToString(ISODateFormat)))
        If DateTo <> Nothing Then WheresConditions.Add(String.Format("S_1.RefDate <= '{0}'", DateTo.ToString(ISODateFormat)))
        ' Count is read, so JournalEntriesCodes cannot be Nothing; an empty list adds no TransCode
        ' filter at all, which means Include = False with an empty list excludes nothing.
        If JournalEntriesCodes.Count > 0 Then
            '-- Add filter for Journal Entries codes
            Dim JCodes As New ArrayList
            For Each JE As String In JournalEntriesCodes
                ' Each code becomes a Unicode literal with embedded quotes doubled, so O'1 turns
                ' into N'O''1'.
                JCodes.Add("N'" & Replace(JE, "'", "''") & "'")
            Next
            If Include Then
                ' For codes A and B this adds S_1.TransCode in (N'A',N'B'); the Else branch adds
                ' the same list with not in.
                WheresConditions.Add(String.Format("S_1.TransCode in ({0})", Unsplit(JCodes, ",")))
            Else
                WheresConditions.Add(String.Format("S_1.TransCode not in ({0})", Unsplit(JCodes, ",")))
            End If
        End If
        ' The account condition is always first, so the clause is never empty; with a DateFrom it
        ' reads "S_1.Account = X and S_1.RefDate >= '...'".
        Dim WheresClause As String = Unsplit(WheresConditions, " and ")
        SQL_Account_Balance = String.Format("( Select Sum(S_1.Credit - S_1.Debit) From JDT1 S_1 Where {0} ) ", WheresClause)
    End Function
    ''' <summary>
    ''' Same subquery as the account version but filters on ShortName and has no TransCode filter;
    ''' it yields NULL when nothing matches.
    ''' </summary>
    Public Function SQL_Card_Balance( _
                ByVal CardCode As String, _
                ByVal DateFrom As Date, _
                ByVal DateTo As Date _
                ) As String
        Dim WheresConditions As New ArrayList
        WheresConditions.Add(String.Format("S_1.ShortName = {0}", CardCode))
        If DateFrom <> Nothing Then WheresConditions.Add(String.Format("S_1.RefDate >= '{0}'", DateFrom.ToString(ISODateFormat)))
        If DateTo <> Nothing Then WheresConditions.Add(String.Format("S_1.RefDate <= '{0}'", DateTo.ToString(ISODateFormat)))
        Dim WheresClause As String = Unsplit(WheresConditions, " and ")
        SQL_Card_Balance = String.Format("( Select Sum(S_1.Credit - S_1.Debit) From JDT1 S_1 Where {0} ) ", WheresClause)
    End Function
    ''' <summary>
    ''' Overload that adds the TransCode filter and, unlike the other two builders, wraps the
    ''' subquery in IsNull(...,0), so a card with no matching lines gives 0 instead of NULL.
    ''' </summary>
    Public Function SQL_Card_Balance( _
            ByVal CardCode As String, _
            ByVal DateFrom As Date, _
            ByVal DateTo As Date, _
            ByRef JournalEntriesCodes As ArrayList, Optional ByVal Include As Boolean = True _
            ) As String
        Dim WheresConditions As New ArrayList
        WheresConditions.Add(String.Format("S_1.ShortName = {0}", CardCode))
        If DateFrom <> Nothing Then WheresConditions.Add(String.Format("S_1.RefDate >= '{0}'", DateFrom.ToString(ISODateFormat)))
        If DateTo <> Nothing Then WheresConditions.Add(String.Format("S_1.RefDate <= '{0}'", DateTo.ToString(ISODateFormat)))
        If JournalEntriesCodes.Count > 0 Then
            '-- Add filter for Journal Entries codes
            Dim JCodes As New ArrayList
            For Each JE As String In JournalEntriesCodes
                JCodes.Add("N'" & Replace(JE, "'", "''") & "'")
            Next
            If Include Then
                WheresConditions.Add(String.Format("S_1.TransCode in ({0})", Unsplit(JCodes, ",")))
            Else
                WheresConditions.Add(String.Format("S_1.TransCode not in ({0})", Unsplit(JCodes, ",")))
            End If
        End If
        Dim WheresClause As String = Unsplit(WheresConditions, " and ")
        SQL_Card_Balance = String.Format("( IsNull((Select Sum(S_1.Credit - S_1.Debit) From JDT1 S_1 Where {0} ) ,0) ) ", WheresClause)

    End Function
    ''' <summary>
    ''' Reports whether Query returns any row. On the DI path the wrapper Select 1,2,3 Where
    ''' Exists(...) yields exactly one row when Query has a row and none otherwise, hence the
    ''' RecordCount = 1 test; Query must be a SELECT that is valid inside Exists. The sql path runs
    ''' Query itself through queryResults and checks its row count.
    ''' </summary>
    Public Function SQL_Exists(ByVal Query As String) As Boolean
        Dim recSet As SAPbobsCOM.Recordset = Nothing
        Try
            If sql Is Nothing Then
                recSet = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                RecSet_DoQuery_Extended(recSet, "Select 1,2,3 Where Exists(" & Query & ")")
                Return recSet.RecordCount = 1
            Else
                Dim q As New queryResults(Query)
                Return q.totalRows > 0
            End If
        Finally
            ' On the sql path recSet stays Nothing, so releaseBusinessObject receives Nothing
            ' there.
            releaseBusinessObject(recSet)
        End Try
    End Function
    Public Sub SQL_Delete_Function(ByVal FunctionName As String)
        Dim recSet As SAPbobsCOM.Recordset = Nothing
        Try
            recSet = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim query As String
            ' The name is escaped twice in different ways: quotes doubled for the string literal
            ' and ] doubled for the bracketed identifier. If the function does not exist, nothing
            ' is dropped and no error is raised. This always runs through the DI path, whatever
            ' sql holds.
            query = String.Format("IF EXISTS ( SELECT 1 FROM INFORMATION_SCHEMA.ROUTINES WHERE ROUTINE_NAME = '{0}' AND ROUTINE_SCHEMA = 'dbo' AND ROUTINE_TYPE = 'FUNCTION' ) BEGIN DROP FUNCTION dbo.[{1}] END ", Replace(FunctionName, "'", "''"), Replace(FunctionName, "]", "]]"))
            RecSet_DoQuery_Extended(recSet, query)
        Finally
            releaseBusinessObject(recSet)
        End Try
    End Sub
    Public Function SQL_Simple_Query(ByVal Table As String, ByVal SelectField As String, ByVal WhereField As String, ByVal WhereValue As Object) As Object
        Dim sqlValue As Object
        ' Only Table is bracketed and only WhereValue is escaped (after CStr) and compared as a
        ' Unicode literal; SelectField and WhereField go in verbatim.
        Dim sqlstr As String = String.Format("Select  {0} From [{1}] Where {2} = N'{3}' ", SelectField, Table, WhereField, TSQL_Escape(CStr(WhereValue)))
        sqlValue = Nothing
        If sql Is Nothing Then
            sqlValue = Run_Scalar_Query(sqlstr)
        Else
            sqlValue = sql.ExecuteScalarQuery(sqlstr, 60)
        End If
        ' A Nothing result, which on the DI path means no row, becomes an exNonexistentSQLRecord
        ' exception naming the table, field and value.
        If sqlValue Is Nothing Then Throw New Exception(String.Format(My.Resources.exNonexistentSQLRecord, Table, WhereField, WhereValue))
        Return sqlValue
    End Function
    Public Sub RecSet_DoQuery_Extended(ByRef RecSet As SAPbobsCOM.Recordset, ByVal Query As String)
        If DebugMode Then
            ' The relative file name resolves against the current working directory, and it
            ' changes each minute, so all queries within one minute land in the same file.
            IO.File.AppendAllText(String.Format("brameVik-DI-{0:yyyyMMdd-HHmm}.txt", Now), Query & vbCrLf)
        End If
        ' Set before DoQuery runs, so the failing query is still recorded when DoQuery throws.
        Last5SQLQueries = Query
        Try
            RecSet.DoQuery(Query)
        Catch ex As Exception
            ' Only the original message is carried into the new exception; the original exception
            ' is not attached as the inner exception.
            Throw New Exception(String.Format("Error running query: {0}{1}{2}", Query, vbCrLf, ex.Message))
        End Try
    End Sub
    Public Function SQL_TableExists(ByVal TableName As String) As Boolean
        Dim sqlstr As String
        Dim intCount As Integer

        ' Object_id with type 'u' returns NULL unless a user table of that name exists, and the
        ' CASE turns this into 0 or 1; Run_Scalar_Query picks the sql or DI path.
        sqlstr = String.Format("Select case when Object_id('{0}','u') is null then 0 else 1 end", Replace(TableName, "'", "''"))
        intCount = CInt(Run_Scalar_Query(sqlstr))
        SQL_TableExists = intCount = 1
    End Function
    Public Function SQL_FieldExists(ByVal tableName As String, ByVal fieldName As String) As Boolean
        ' There is no schema filter, so a matching table and column in any schema count as
        ' existing.
        Dim sqlstr As String = String.Format("Select * From INFORMATION_SCHEMA.COLUMNS Where Table_Name = '{0}' and Column_Name = '{1}' ", Replace(tableName, "'", "''"), Replace(fieldName, "'", "''"))
        Return SQL_Exists(sqlstr)
    End Function
    ''' <summary>
    ''' The DI path returns RecordCount of the result set, while the sql path returns whatever
    ''' ExecuteNonQuery reports, so callers must not assume both mean the same. forceUsingDI takes
    ''' the DI path even when sql is set.
    ''' </summary>
    Public Function Run_Query(ByVal Query As String, Optional ByVal forceUsingDI As Boolean = False) As Integer
        Dim recSet As SAPbobsCOM.Recordset = Nothing
        If sql Is Nothing OrElse forceUsingDI Then
            Try
                recSet = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                RecSet_DoQuery_Extended(recSet, Query)
                Return recSet.RecordCount
            Finally
                releaseBusinessObject(recSet)
            End Try
        Else
            Return sql.ExecuteNonQuery(Query, 60)
        End If
    End Function
    Public Function Run_Scalar_Query(ByVal Query As String) As Object
        Dim recSet As SAPbobsCOM.Recordset = Nothing
        Try
            If sql Is Nothing Then
                recSet = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                RecSet_DoQuery_Extended(recSet, Query)
                ' No row gives Nothing; otherwise the first column of the first row is returned.
                If recSet.EoF Then Return Nothing
                Return recSet.Fields.Item(0).Value
            Else
                Return sql.ExecuteScalarQuery(Query, 60)
            End If
        Finally
            releaseBusinessObject(recSet)
        End Try
    End Function
    ''' <summary>
    ''' Collects the first column of every row; a result with no columns or no rows gives an empty
    ''' array, never Nothing.
    ''' </summary>
    Public Function Run_Vector_Query(ByVal Query As String) As Object()
        Dim q As New queryResults(Query)

        If q.totalColumns = 0 Then Return {}
        If q.totalRows = 0 Then Return {}
        Dim Retorno(q.totalRows - 1) As Object

        For i As Integer = 0 To q.totalRows - 1
            Retorno(i) = q.value(0, i)
        Next

        Return Retorno
    End Function
    Public Function Run_StringVector_Query(ByVal Query As String) As String()
        Dim q As New queryResults(Query)

        If q.totalColumns = 0 Then Return {}
        If q.totalRows = 0 Then Return {}
        Dim Retorno(q.totalRows - 1) As String

        For i As Integer = 0 To q.totalRows - 1
            ' Each value is converted implicitly to String on assignment.
            Retorno(i) = q.value(0, i)
        Next

        Return Retorno
    End Function
    ''' <summary>
    ''' Shapes the result by row count. No rows gives Nothing. One row maps each column name to its
    ''' value. Several rows map column 0 to column 1, and a repeated key keeps the last value. A
    ''' key/value query that happens to return one row therefore comes back in the column-name form.
    ''' </summary>
    Public Function Run_Hashable_Query(ByVal Query As String) As Hashtable
        Dim q As New queryResults(Query)

        If q.totalRows = 0 Then Return Nothing

        Run_Hashable_Query = New Hashtable
        Dim ColName As Object
        Dim Valor As Object
        If q.totalRows = 1 Then
            For i As Integer = 0 To q.totalColumns - 1
                ColName = q(i).name
                Valor = q.value(i, 0)
                Run_Hashable_Query.Item(ColName) = Valor
            Next
        Else
            Dim Chave As Object
            For i As Integer = 0 To q.totalRows - 1
                Chave = q.value(0, i)
                Valor = q.value(1, i)
                Run_Hashable_Query.Item(Chave) = Valor
            Next
        End If
    End Function
    Public Sub table_recalculateDocEntry(ByVal tableName As String)
        Dim sqlstr As String
        ' This renumbers DocEntry as 1..n in the current DocEntry order, so 5, 9, 12 become 1, 2,
        ' 3. SELECT INTO creates the work table, so a table named $$ixlaren$$ must not exist
        ' beforehand.
        sqlstr = String.Format("select new = identity(int,1,1), docentry into [$$ixlaren$$] from [{0}] order by DocEntry; " & _
                               "update T1 set DocEntry = T2.new from [{0}] T1 inner join [$$ixlaren$$] T2 on T1.DocEntry = T2.DocEntry; " & _
                               "drop table [$$ixlaren$$]; ", Replace(tableName, "]", "]]"))
        ' Run_Query sends this batch to sql when it is set, otherwise through the DI Recordset.
        Run_Query(sqlstr)
    End Sub
    Public Sub Run_Query_Into_CSV_File(ByVal Query As String)
        Dim recSet As SAPbobsCOM.Recordset = Nothing
        ' The file goes to the user's InternetCache folder with a millisecond timestamp in its
        ' name, so each call writes a new file.
        Dim FN As String = Environment.GetFolderPath(Environment.SpecialFolder.InternetCache) & String.Format("\IXLAREN_{0:yyyyMMddHHmmssfff}.csv", Now)
        Try
            recSet = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            RecSet_DoQuery_Extended(recSet, Query)
            ' An empty result throws before any file is created.
            If recSet.RecordCount = 0 Then Throw New Exception(My.Resources.exEmptyReport)
            Dim Titles As String = Nothing
            Dim cell As String
            Dim Linha As String
            For i As Integer = 0 To recSet.Fields.Count - 1
                ' Header names are written unquoted and comma-joined, while data cells below are
                ' always quoted.
                If Titles Is Nothing Then Titles = recSet.Fields.Item(i).Name Else Titles &= "," & recSet.Fields.Item(i).Name
            Next
            Titles &= vbCrLf
            IO.File.AppendAllText(FN, Titles, Encoding.UTF8)
            '-- Escrever o restante do relatório em CSV no arquivo:
            Do While Not recSet.EoF
                Linha = Nothing
                For col As Integer = 0 To recSet.Fields.Count - 1
                    ' Embedded quotes are doubled before quoting, so a"b is written as "a""b".
                    cell = recSet.Fields.Item(col).Value.ToString.Replace("""", """""")
                    If Linha Is Nothing Then Linha = """" & cell & """" Else Linha &= ",""" & cell & """"
                Next
                Linha &= vbCrLf
                ' Each row is appended with its own AppendAllText call, so the file is reopened
                ' once per row.
                IO.File.AppendAllText(FN, Linha, Encoding.UTF8)
                recSet.MoveNext()
            Loop
            ' The file is opened only after every row has been written.
            Open_File(FN)
        Finally
            releaseBusinessObject(recSet)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the same CSV layout as the file version but builds a string, and does not throw on an
    ''' empty result: it returns only the header line, or an empty string when includeColumnTitles
    ''' is False.
    ''' </summary>
    Public Function Run_Query_Into_CSV_String(ByVal query As String, Optional ByVal includeColumnTitles As Boolean = True) As String
        Dim recSet As SAPbobsCOM.Recordset = Nothing
        Dim cell As String
        Dim Linha As String
        Dim csv As String = ""
        Try
            recSet = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            RecSet_DoQuery_Extended(recSet, query)
            If includeColumnTitles Then
                Dim Titles As String = Nothing
                For i As Integer = 0 To recSet.Fields.Count - 1
                    If Titles Is Nothing Then Titles = recSet.Fields.Item(i).Name Else Titles &= "," & recSet.Fields.Item(i).Name
                Next
                Titles &= vbCrLf
                csv &= Titles
            End If
            '-- Escrever o restante do relatório em CSV no arquivo:
            Do While Not recSet.EoF
                Linha = Nothing
                For col As Integer = 0 To recSet.Fields.Count - 1
                    cell = recSet.Fields.Item(col).Value.ToString.Replace("""", """""")
                    If Linha Is Nothing Then Linha = """" & cell & """" Else Linha &= ",""" & cell & """"
                Next
                Linha &= vbCrLf
                csv &= Linha
                recSet.MoveNext()
            Loop
        Finally
            releaseBusinessObject(recSet)
        End Try
        Return csv
    End Function
    Public Function WareHouse_Get_Name(ByVal WarehouseCode As String) As String
        Dim sqlstr As String
        Dim RecSet As SAPbobsCOM.Recordset = Nothing
        Try
            RecSet = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            sqlstr = String.Format("Select WhsName From OWHS Where WhsCode = N'{0}' ", TSQL_Escape(WarehouseCode))

            RecSet_DoQuery_Extended(RecSet, sqlstr)
            ' A missing warehouse throws exNonexistentWarehouse rather than returning Nothing.
            If (RecSet.EoF) Then Throw (New Exception(String.Format(My.Resources.exNonexistentWarehouse, WarehouseCode)))
            WareHouse_Get_Name = CType(RecSet.Fields.Item("WhsName").Value, String)
        Finally
            releaseBusinessObject(RecSet)
        End Try
    End Function
    Public Function WareHouse_Exists(ByVal WarehouseCode As String) As Boolean
        Dim sqlstr As String
        sqlstr = String.Format("Select WhsName From OWHS Where WhsCode = N'{0}' ", TSQL_Escape(WarehouseCode))
        ' Existence is judged by whether the scalar lookup returns Nothing.
        Return Run_Scalar_Query(sqlstr) IsNot Nothing
    End Function
    '-- Objeto que simula um preço.
    Public Class Price
        ''' <summary>
        ''' The parameterless constructor keeps these defaults: sum 0 and currency Nothing.
        ''' </summary>
        Public Property sum As Double = 0.0
        Public Property currency As String = Nothing
        Public Sub New()

        End Sub
        Public Sub New(ByVal sum As Double, ByVal currency As String)
            Me.sum = sum
            Me.currency = currency
        End Sub
    End Class
    Partial Public Class simpleUDO
        ''' <summary>
        ''' Keys are either a key column or a "docNum:docEntry" string; Hashtable.Add throws on a
        ''' duplicate key, so the same key cannot be linked twice.
        ''' </summary>
        Private _linkedButtons As New Hashtable
        ''' <summary>
        ''' Column definitions kept in the order the add methods were called.
        ''' </summary>
        Private _columns As New ArrayList
        Private _selection As selections
        Private _rightToLeft As Boolean = False
        Property canChangeLeftToRightOrientation As Boolean = True
        Private _currentCollapseLevel As Integer = 0
        Property canChangeCollapseLevel As Boolean = True

        ''' <summary>
        ''' Reads and writes the same field as the current collapse level, so setting the default
        ''' also sets the current level.
        ''' </summary>
        Property defaultCollapseLevel As Integer
            Get
                Return _currentCollapseLevel
            End Get
            Set(value As Integer)
                _currentCollapseLevel = value
            End Set
        End Property

        Property rightToLeft As Boolean
            Get
                Return _rightToLeft
            End Get
            Set(value As Boolean)
                _rightToLeft = value
            End Set
        End Property
        ''' <summary>
        ''' Passing CFLobject changes the column from a plain edit text to a choose-from-list
        ''' column, with CFLalias stored alongside.
        ''' </summary>
        Public Sub addEditTextColumn(ByVal fieldName As String, Optional ByVal CFLobject As String = Nothing, Optional ByVal CFLalias As String = Nothing)
            Dim c As New _column(fieldName, Me)
            c.type = fieldType.editText
            If CFLobject IsNot Nothing Then
                c.type = fieldType.chooseFromList
                c.CFLobject = CFLobject
                c.CFLalias = CFLalias
            End If
            _columns.Add(c)
        End Sub
        Public Sub addComboBoxColumn(ByVal fieldName As String, ByVal queryForValidValues As String)
            Dim c As New _column(fieldName, Me)
            c.type = fieldType.comboBox
            c.queryForValidValues = queryForValidValues
            _columns.Add(c)
        End Sub
        Public Sub addCheckBoxColumn(ByVal fieldName As String)
            Dim c As New _column(fieldName, Me)
            c.type = fieldType.checkBox
            _columns.Add(c)
        End Sub
        Public Sub addLinkedButton(ByVal linkedObject As SAPbouiCOM.BoLinkedObject, ByVal keyColumn As Object)
            _linkedButtons.Add(keyColumn, linkedObject)
        End Sub
        Public Sub addLinkedButton(ByVal linkedObjectColumn As String, ByVal docNumColumn As Object, ByVal docEntryColumn As Object)
            ' Two columns give a composite key, e.g. DocNum and DocEntry give "DocNum:DocEntry",
            ' which maps to the column that holds the linked object.
            _linkedButtons.Add(String.Format("{0}:{1}", docNumColumn, docEntryColumn), linkedObjectColumn)
        End Sub
        Public Sub New(ByVal tableName As String, Optional ByVal selection As selections = selections.noSelection)
            _selection = selection
            _tableName = tableName
        End Sub
        ''' <summary>
        ''' Shared by all instances: maps each opened form's UniqueID to the simpleUDO that opened
        ''' it.
        ''' </summary>
        Private Shared _forms As New Hashtable
        Public Function openForm() As SAPbouiCOM.Form
            ' Each instance can open at most one form; a second call throws.
            If _form IsNot Nothing Then Throw New Exception("A form was already opened via simpleUDO.openForm")
            '-- Create Form
            _form = form_loadFromXML(My.Resources.form_simple_udo, Nothing, Nothing, Nothing, False)
            ' Hashtable.Add throws if this UniqueID is already registered.
            _forms.Add(_form.UniqueID, Me)
            '-- Put Grid in selection mode
            Dim grd As SAPbouiCOM.Grid = _form.Items.Item("grdData").Specific
            Select Case _selection
                Case selections.noSelection : grd.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_None
                Case selections.multipleSelection : grd.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto
                Case selections.singleSelection : grd.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single
            End Select
            ' Reads the backing fields of the auto-properties, so the values set before openForm
            ' decide which buttons show.
            _form.Items.Item("btnIncCol").Visible = _canChangeCollapseLevel
            _form.Items.Item("btnDecCol").Visible = _canChangeCollapseLevel
            _form.Items.Item("btnRTL").Visible = _canChangeLeftToRightOrientation
            '-- Write form's title
            _form.Title = userTable_GetDescription(_tableName)
            '-- Open form and load data
            _form.Visible = True
            ' The form is already visible here; the wait message is stopped in Finally, so it is
            ' cleared even when loadGrid throws.
            Try
                Form_Start_Please_Wait_Message(_form, Nothing)
                loadGrid()
            Finally
                Form_Stop_Please_Wait_Message(_form, Nothing)
            End Try
            Return _form
        End Function

    End Class
End Module
