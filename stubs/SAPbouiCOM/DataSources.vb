' Stand-in for SAP Business One's UI API (test double): a form's data sources (DataSource) - data
' tables (DataTables, DataTable, DataColumns, DataColumn, DataRows), database tables
' (DBDataSources, DBDataSource, Fields, Field) and user data sources (UserDataSources,
' UserDataSource) - held in memory; data tables and DB data sources query the company database.
Imports System.Globalization
Imports SqlServerStandIn

Namespace SAPbouiCOM

    ''' <summary>The data sources of a form.</summary>
    Public Class DataSource
        Private ReadOnly _dataTables As New DataTables()
        Private ReadOnly _dbDataSources As New DBDataSources()
        Private ReadOnly _userDataSources As New UserDataSources()

        Friend Sub New()
        End Sub

        Public ReadOnly Property DataTables As DataTables
            Get
                Return _dataTables
            End Get
        End Property

        Public ReadOnly Property DBDataSources As DBDataSources
            Get
                Return _dbDataSources
            End Get
        End Property

        Public ReadOnly Property UserDataSources As UserDataSources
            Get
                Return _userDataSources
            End Get
        End Property
    End Class

#Region "Data tables"

    ''' <summary>The data tables of a form.</summary>
    Public Class DataTables
        Implements IEnumerable

        Private ReadOnly _tables As New List(Of DataTable)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _tables.Count
            End Get
        End Property

        ''' <summary>Adds an empty data table; its unique ID must be new on the form.</summary>
        Public Function Add(UniqueID As String) As DataTable
            If _tables.Exists(Function(t) t.UniqueID = UniqueID) Then Throw Host.Fail("DataTable - Already exists (" & UniqueID & ")")
            Dim added As New DataTable(UniqueID)
            _tables.Add(added)
            Return added
        End Function

        Public Function Item(Index As Object) As DataTable
            If Host.IsName(Index) Then
                Dim found = _tables.Find(Function(t) t.UniqueID = CStr(Index))
                If found Is Nothing Then Throw Host.Fail("DataTable - Not found (" & CStr(Index) & ")")
                Return found
            End If
            Return Host.ByIndex(_tables, Index, "DataTable")
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _tables.GetEnumerator()
        End Function
    End Class

    ''' <summary>A table of typed values (0-based rows) under named, typed columns.</summary>
    Public Class DataTable
        Private ReadOnly _uniqueID As String
        Private ReadOnly _columns As DataColumns
        Private ReadOnly _rows As DataRows
        Private ReadOnly _values As New List(Of List(Of Object))

        Friend Sub New(uniqueID As String)
            _uniqueID = uniqueID
            _columns = New DataColumns(Me)
            _rows = New DataRows(Me)
        End Sub

        Public ReadOnly Property UniqueID As String
            Get
                Return _uniqueID
            End Get
        End Property

        Public ReadOnly Property Columns As DataColumns
            Get
                Return _columns
            End Get
        End Property

        Public ReadOnly Property Rows As DataRows
            Get
                Return _rows
            End Get
        End Property

        ''' <summary>Whether the table has no rows.</summary>
        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return _values.Count = 0
            End Get
        End Property

        ''' <summary>Changes when the columns are replaced as a whole (a grid then starts again).</summary>
        Friend Property SchemaVersion As Integer

        Public Function GetValue(Column As Object, rowIndex As Integer) As Object
            Dim c = ColumnIndex(Column)
            CheckRow(rowIndex)
            Return _values(rowIndex)(c)
        End Function

        ''' <summary>Sets a value, converted to the column's type.</summary>
        Public Sub SetValue(Column As Object, rowIndex As Integer, Value As Object)
            Dim c = ColumnIndex(Column)
            CheckRow(rowIndex)
            _values(rowIndex)(c) = Convert(Value, _columns.Item(c).Type)
        End Sub

        ''' <summary>Replaces columns and rows with the query's result on the company database, each column typed by its values.</summary>
        Public Sub ExecuteQuery(Query As String)
            Dim result = Host.Run(Query)
            Clear()
            For i = 0 To result.Columns.Count - 1
                _columns.Add(result.Columns(i), FieldType(result.Types(i)))
            Next
            For Each row In result.Rows
                _values.Add(row.Select(Function(v, i) Convert(v, _columns.Item(i).Type)).ToList())
            Next
        End Sub

        ''' <summary>The field type of a result column of this .NET type.</summary>
        Friend Shared Function FieldType(type As Type) As BoFieldsType
            If type Is GetType(Integer) OrElse type Is GetType(Long) Then Return BoFieldsType.ft_Integer
            If type Is GetType(Double) OrElse type Is GetType(Decimal) Then Return BoFieldsType.ft_Float
            Return If(type Is GetType(Date), BoFieldsType.ft_Date, BoFieldsType.ft_AlphaNumeric)
        End Function

        ''' <summary>Removes every column and row.</summary>
        Public Sub Clear()
            _values.Clear()
            _columns.ClearInternal()
            SchemaVersion += 1
        End Sub

        ''' <summary>Makes this table a copy of another (columns and values).</summary>
        Public Sub CopyFrom(DataTable As DataTable)
            If DataTable Is Me Then Return
            Clear()
            For Each dc As DataColumn In DataTable.Columns
                _columns.Add(dc.Name, dc.Type, dc.MaxLength)
            Next
            For Each row In DataTable._values
                _values.Add(New List(Of Object)(row))
            Next
        End Sub

        Friend ReadOnly Property RowCount As Integer
            Get
                Return _values.Count
            End Get
        End Property

        Friend Sub AddColumnValues(type As BoFieldsType)
            For Each row In _values
                row.Add(DefaultValue(type))
            Next
        End Sub

        Friend Sub AddRows(count As Integer)
            For n = 1 To count
                Dim row As New List(Of Object)
                For Each dc As DataColumn In _columns
                    row.Add(DefaultValue(dc.Type))
                Next
                _values.Add(row)
            Next
        End Sub

        Friend Sub RemoveRow(index As Integer)
            CheckRow(index)
            _values.RemoveAt(index)
        End Sub

        Friend Sub ClearRows()
            _values.Clear()
        End Sub

        Private Function ColumnIndex(column As Object) As Integer
            If Host.IsName(column) Then
                Dim i = _columns.IndexOf(CStr(column))
                If i < 0 Then Throw Host.Fail("DataTable - Column not found (" & CStr(column) & ")")
                Return i
            End If
            Dim n = CInt(column)
            If n < 0 OrElse n >= _columns.Count Then Throw Host.Fail("DataTable - Invalid column index (" & n & ")")
            Return n
        End Function

        Private Sub CheckRow(index As Integer)
            If index < 0 OrElse index >= _values.Count Then Throw Host.Fail("DataTable - Invalid row index (" & index & ")")
        End Sub

        ''' <summary>The value an empty cell of a column type holds.</summary>
        Friend Shared Function DefaultValue(type As BoFieldsType) As Object
            Select Case type
                Case BoFieldsType.ft_Integer, BoFieldsType.ft_ShortNumber, BoFieldsType.ft_AutoNumeric
                    Return 0
                Case BoFieldsType.ft_Float, BoFieldsType.ft_Quantity, BoFieldsType.ft_Price, BoFieldsType.ft_Rate,
                     BoFieldsType.ft_Measure, BoFieldsType.ft_Sum, BoFieldsType.ft_Percent
                    Return 0.0
                Case BoFieldsType.ft_Date
                    Return New Date(1899, 12, 30)
                Case Else
                    Return ""
            End Select
        End Function

        ''' <summary>A value converted to a column type (dates also from "yyyyMMdd").</summary>
        Friend Shared Function Convert(value As Object, type As BoFieldsType) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return DefaultValue(type)
            Try
                Select Case type
                    Case BoFieldsType.ft_Integer, BoFieldsType.ft_ShortNumber, BoFieldsType.ft_AutoNumeric
                        If TypeOf value Is String AndAlso CStr(value).Trim() = "" Then Return 0
                        Return System.Convert.ToInt32(value, CultureInfo.InvariantCulture)
                    Case BoFieldsType.ft_Float, BoFieldsType.ft_Quantity, BoFieldsType.ft_Price, BoFieldsType.ft_Rate,
                         BoFieldsType.ft_Measure, BoFieldsType.ft_Sum, BoFieldsType.ft_Percent
                        If TypeOf value Is String AndAlso CStr(value).Trim() = "" Then Return 0.0
                        Return System.Convert.ToDouble(value, CultureInfo.InvariantCulture)
                    Case BoFieldsType.ft_Date
                        If TypeOf value Is Date Then Return value
                        Dim text = CStr(value).Trim()
                        If text = "" Then Return DefaultValue(type)
                        Dim d As Date
                        If Date.TryParseExact(text, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
                        Return Date.Parse(text, CultureInfo.InvariantCulture)
                    Case Else
                        If TypeOf value Is Date Then Return CDate(value).ToString("yyyyMMdd", CultureInfo.InvariantCulture)
                        Return System.Convert.ToString(value, CultureInfo.InvariantCulture)
                End Select
            Catch ex As FormatException
                Throw Host.Fail("DataTable - Value '" & CStr(value) & "' does not fit a column of type " & type.ToString())
            Catch ex As InvalidCastException
                Throw Host.Fail("DataTable - Value of type " & value.GetType().Name & " does not fit a column of type " & type.ToString())
            End Try
        End Function
    End Class

    ''' <summary>The columns of a data table.</summary>
    Public Class DataColumns
        Implements IEnumerable

        Private ReadOnly _table As DataTable
        Private ReadOnly _columns As New List(Of DataColumn)

        Friend Sub New(table As DataTable)
            _table = table
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _columns.Count
            End Get
        End Property

        ''' <summary>Adds a column; existing rows get its empty value.</summary>
        Public Function Add(UID As String, ColFieldType As BoFieldsType, Optional MaxLength As Integer = 0) As DataColumn
            If IndexOf(UID) >= 0 Then Throw Host.Fail("DataTable - Column already exists (" & UID & ")")
            Dim added As New DataColumn(UID, ColFieldType, MaxLength)
            _columns.Add(added)
            _table.AddColumnValues(ColFieldType)
            Return added
        End Function

        ''' <summary>A column by its name or 0-based index.</summary>
        Public Function Item(Index As Object) As DataColumn
            If Host.IsName(Index) Then
                Dim i = IndexOf(CStr(Index))
                If i < 0 Then Throw Host.Fail("DataTable - Column not found (" & CStr(Index) & ")")
                Return _columns(i)
            End If
            Return Host.ByIndex(_columns, Index, "DataTable - Column")
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _columns.GetEnumerator()
        End Function

        Friend Function IndexOf(name As String) As Integer
            Return _columns.FindIndex(Function(c) c.Name = name)
        End Function

        Friend Sub ClearInternal()
            _columns.Clear()
        End Sub
    End Class

    Public Class DataColumn
        Private ReadOnly _name As String
        Private ReadOnly _type As BoFieldsType
        Private ReadOnly _maxLength As Integer

        Friend Sub New(name As String, type As BoFieldsType, maxLength As Integer)
            _name = name
            _type = type
            _maxLength = maxLength
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property Type As BoFieldsType
            Get
                Return _type
            End Get
        End Property

        Public ReadOnly Property MaxLength As Integer
            Get
                Return _maxLength
            End Get
        End Property
    End Class

    ''' <summary>The rows of a data table.</summary>
    Public Class DataRows
        Private ReadOnly _table As DataTable

        Friend Sub New(table As DataTable)
            _table = table
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _table.RowCount
            End Get
        End Property

        ''' <summary>Appends rows holding each column's empty value.</summary>
        Public Sub Add(Optional Count As Integer = 1)
            _table.AddRows(Count)
        End Sub

        Public Sub Remove(Index As Integer)
            _table.RemoveRow(Index)
        End Sub

        Public Sub Clear()
            _table.ClearRows()
        End Sub
    End Class

#End Region

#Region "Database tables"

    ''' <summary>The database tables attached to a form.</summary>
    Public Class DBDataSources
        Implements IEnumerable

        Private ReadOnly _sources As New List(Of DBDataSource)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _sources.Count
            End Get
        End Property

        ''' <summary>Attaches a table; a table can be attached to a form once.</summary>
        Public Function Add(TableName As String) As DBDataSource
            If Find(TableName) IsNot Nothing Then Throw Host.Fail("DBDataSource - Already exists (" & TableName & ")")
            Dim added As New DBDataSource(TableName)
            _sources.Add(added)
            Return added
        End Function

        ''' <summary>A data source by its table name or 0-based index.</summary>
        Public Function Item(Index As Object) As DBDataSource
            If Host.IsName(Index) Then
                Dim found = Find(CStr(Index))
                If found Is Nothing Then Throw Host.Fail("DBDataSource - Not found (" & CStr(Index) & ")")
                Return found
            End If
            Return Host.ByIndex(_sources, Index, "DBDataSource")
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _sources.GetEnumerator()
        End Function

        Friend Function Find(tableName As String) As DBDataSource
            Return _sources.Find(Function(s) String.Equals(s.TableName, tableName, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    ''' <summary>
    ''' Records of a database table, as strings (dates yyyyMMdd). Query makes the table's columns the
    ''' fields; before it, a field becomes known when a value is set for it; an unknown field reads "".
    ''' </summary>
    Public Class DBDataSource
        Private ReadOnly _tableName As String
        Private ReadOnly _fields As New Fields()
        Private ReadOnly _records As New List(Of Dictionary(Of String, String))
        Private _offset As Integer

        Friend Sub New(tableName As String)
            _tableName = tableName
        End Sub

        Public ReadOnly Property TableName As String
            Get
                Return _tableName
            End Get
        End Property

        ''' <summary>The number of records.</summary>
        Public ReadOnly Property Size As Integer
            Get
                Return _records.Count
            End Get
        End Property

        ''' <summary>The current record (0-based).</summary>
        Public Property Offset As Integer
            Get
                Return _offset
            End Get
            Set(value As Integer)
                If value < 0 OrElse (value >= _records.Count AndAlso value <> 0) Then
                    Throw Host.Fail("DBDataSource - Invalid offset (" & value & ")")
                End If
                _offset = value
            End Set
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return _fields
            End Get
        End Property

        ''' <summary>A field's value in a record (field by name or 0-based index).</summary>
        Public Function GetValue(Index As Object, RecordNumber As Integer) As String
            CheckRecord(RecordNumber)
            ' For a field name the table does not have, SAP Business One raises an error. This
            ' stub reads "" instead, and its SetValue adds the name as a new field.
            Dim name = FieldName(Index, False)
            Dim value As String = Nothing
            If name IsNot Nothing AndAlso _records(RecordNumber).TryGetValue(name, value) Then Return value
            Return ""
        End Function

        Public Sub SetValue(Index As Object, RecordNumber As Integer, Value As String)
            CheckRecord(RecordNumber)
            _records(RecordNumber)(FieldName(Index, True)) = If(Value, "")
        End Sub

        ''' <summary>Inserts an empty record at RecordNumber (Size appends).</summary>
        Public Sub InsertRecord(RecordNumber As Integer)
            Dim at = Math.Max(0, Math.Min(RecordNumber, _records.Count))
            _records.Insert(at, New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))
        End Sub

        Public Sub RemoveRecord(RecordNumber As Integer)
            CheckRecord(RecordNumber)
            _records.RemoveAt(RecordNumber)
            If _offset >= _records.Count Then _offset = Math.Max(0, _records.Count - 1)
        End Sub

        ''' <summary>Removes every record.</summary>
        Public Sub Clear()
            _records.Clear()
            _offset = 0
        End Sub

        ''' <summary>Reads the table's records that meet the conditions (all without), in the order of its first two columns.</summary>
        Public Sub Query(Optional Conditions As Conditions = Nothing)
            Dim parameters As New Dictionary(Of String, Object)
            Dim where = If(Conditions Is Nothing OrElse Conditions.Count = 0, "", " Where " & Conditions.ToSql(parameters))
            Dim result = Host.Run("Select * From [" & _tableName & "]" & where & " Order By 1, 2", parameters)
            _fields.Clear()
            For i = 0 To result.Columns.Count - 1
                ' Field sizes stay 0 here, and field types follow the .NET types of the query
                ' result. SAP Business One takes both from the table's definition.
                _fields.AddInternal(result.Columns(i), DataTable.FieldType(result.Types(i)))
            Next
            Clear()
            For Each row In result.Rows
                InsertRecord(Size)
                For i = 0 To row.Length - 1
                    _records(Size - 1)(result.Columns(i)) = CStr(DataTable.Convert(row(i), BoFieldsType.ft_AlphaNumeric))
                Next
            Next
        End Sub

        Private Sub CheckRecord(recordNumber As Integer)
            If recordNumber < 0 OrElse recordNumber >= _records.Count Then
                Throw Host.Fail("DBDataSource - Invalid record number (" & recordNumber & ") in " & _tableName)
            End If
        End Sub

        ''' <summary>The name of a field given by name or index; a new name is added when asked to.</summary>
        Private Function FieldName(index As Object, addIfNew As Boolean) As String
            If Host.IsName(index) Then
                Dim name = CStr(index)
                Dim field = _fields.Find(name)
                If field IsNot Nothing Then Return field.Name
                If addIfNew Then Return _fields.AddInternal(name, BoFieldsType.ft_AlphaNumeric).Name
                Return Nothing
            End If
            Return _fields.Item(index).Name
        End Function
    End Class

    ''' <summary>The fields of a DBDataSource.</summary>
    Public Class Fields
        Implements IEnumerable

        Private ReadOnly _fields As New List(Of Field)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _fields.Count
            End Get
        End Property

        Public Function Item(Index As Object) As Field
            If Host.IsName(Index) Then
                Dim found = Find(CStr(Index))
                If found Is Nothing Then Throw Host.Fail("DBDataSource - Field not found (" & CStr(Index) & ")")
                Return found
            End If
            Return Host.ByIndex(_fields, Index, "DBDataSource - Field")
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _fields.GetEnumerator()
        End Function

        Friend Function Find(name As String) As Field
            Return _fields.Find(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Sub Clear()
            _fields.Clear()
        End Sub

        Friend Function AddInternal(name As String, type As BoFieldsType, Optional size As Integer = 0) As Field
            Dim added As New Field(name, type, size)
            _fields.Add(added)
            Return added
        End Function
    End Class

    ''' <summary>A field of a DBDataSource's table.</summary>
    Public Class Field
        Private ReadOnly _name As String
        Private ReadOnly _type As BoFieldsType
        Private ReadOnly _size As Integer

        Friend Sub New(name As String, type As BoFieldsType, size As Integer)
            _name = name
            _type = type
            _size = size
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property Type As BoFieldsType
            Get
                Return _type
            End Get
        End Property

        Public ReadOnly Property Size As Integer
            Get
                Return _size
            End Get
        End Property
    End Class

#End Region

#Region "User data sources"

    ''' <summary>The user data sources of a form.</summary>
    Public Class UserDataSources
        Implements IEnumerable

        Private ReadOnly _sources As New List(Of UserDataSource)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _sources.Count
            End Get
        End Property

        ''' <summary>Adds a user data source; its unique ID must be new on the form.</summary>
        Public Function Add(UID As String, DataType As BoDataType, Optional Length As Integer = 0) As UserDataSource
            If Find(UID) IsNot Nothing Then Throw Host.Fail("UserDataSource - Already exists (" & UID & ")")
            Dim added As New UserDataSource(UID, DataType, Length)
            _sources.Add(added)
            Return added
        End Function

        Public Function Item(Index As Object) As UserDataSource
            If Host.IsName(Index) Then
                Dim found = Find(CStr(Index))
                If found Is Nothing Then Throw Host.Fail("UserDataSource - Not found (" & CStr(Index) & ")")
                Return found
            End If
            Return Host.ByIndex(_sources, Index, "UserDataSource")
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _sources.GetEnumerator()
        End Function

        Friend Function Find(uid As String) As UserDataSource
            Return _sources.Find(Function(s) s.UID = uid)
        End Function
    End Class

    ''' <summary>A value kept on a form, not in the database (ValueEx in the raw form, e.g. yyyyMMdd).</summary>
    Public Class UserDataSource
        Private ReadOnly _uid As String
        Private ReadOnly _dataType As BoDataType
        Private ReadOnly _length As Integer
        Private _value As String = ""

        Friend Sub New(uid As String, dataType As BoDataType, length As Integer)
            _uid = uid
            _dataType = dataType
            _length = length
        End Sub

        Public ReadOnly Property UID As String
            Get
                Return _uid
            End Get
        End Property

        Public ReadOnly Property DataType As BoDataType
            Get
                Return _dataType
            End Get
        End Property

        Public ReadOnly Property Length As Integer
            Get
                Return _length
            End Get
        End Property

        ''' <summary>
        ''' This stub keeps a single string for Value and ValueEx, so both return the same raw text.
        ''' In SAP Business One, Value is formatted by the system settings, while ValueEx keeps the
        ''' standard format, such as yyyyMMdd for dates.
        ''' </summary>
        Public Property Value As String
            Get
                Return _value
            End Get
            Set(value As String)
                _value = If(value, "")
            End Set
        End Property

        Public Property ValueEx As String
            Get
                Return _value
            End Get
            Set(value As String)
                _value = If(value, "")
            End Set
        End Property
    End Class

#End Region

End Namespace
