' Runs a query and copies every row into memory, so callers can read or change cells by zero-based
' column and row without holding a recordset or reader open. queryResults chooses a path in its
' constructor: the SAPbobsCOM Recordset when IXLAREN.B1.sql is Nothing, otherwise a SqlDataReader
' from sql.ExecuteQuery. Both paths fill the same three dictionaries, and the value and column
' properties then read them. columnClass is a separate named list of cells keyed by row. The enums
' and delegates are shared types for the rest of the module.
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports System.Xml.XPath

Partial Public Module B1
    Public Class queryResults
        Public Class columnInfo
            Public name As String
        End Class
        ''' <summary>
        ''' Column-major storage: the outer key is the column index and the inner key is the row
        ''' index, so value(2, 5) reads _data(2)(5).
        ''' </summary>
        Private _data As Dictionary(Of Integer, Dictionary(Of Integer, Object)) = Nothing 'Stores the values
        ''' <summary>
        ''' Filled in field order. Dictionary.Add throws ArgumentException if a query returns two
        ''' columns with the same name.
        ''' </summary>
        Private _columns As Dictionary(Of String, Integer) = Nothing 'Store the column index by name
        Private _columnsByIndex As Dictionary(Of Integer, columnInfo) = Nothing
        Private _query As String = Nothing
        Private _totalRows As Integer = 0
        Private _totalColumns As Integer = 0

        Public Property value(ByVal column As Integer, ByVal row As Integer) As Object
            Get
                ' When the query returned no rows, _data stays Nothing, so this getter returns
                ' Nothing while the setter throws.
                If Me._data Is Nothing Then Return Nothing
                ' row + 1 > _totalRows is the same test as row >= _totalRows. With 3 rows, row 3
                ' gives 4 > 3 and throws, while row 2 passes.
                If row + 1 > Me._totalRows Then Throw New Exception(String.Format("There are only {0} rows in the query results, so {1} is not a valid zero-based index", Me._totalRows, row))
                If column + 1 > Me.totalColumns Then Throw New Exception(String.Format("There are only {0} columns in the query results, so {1} is not a valid zero-based index", Me._totalColumns, column))
                Return Me._data.Item(column).Item(row)
            End Get
            Set(ByVal value As Object)
                If Me._data Is Nothing Then Throw New Exception("There are no query results")
                If row + 1 > Me._totalRows Then Throw New Exception(String.Format("There are only {0} rows in the query results, so {1} is not a valid zero-based index", Me._totalRows, row))
                Me._data.Item(column).Item(row) = value
            End Set
        End Property
        Public Property value(ByVal column As String, ByVal row As Integer) As Object
            Get
                If Me._data Is Nothing Then Return Nothing
                If row + 1 > Me._totalRows Then Throw New Exception(String.Format("There are only {0} rows in the query results, so {1} is not a valid zero-based index", Me._totalRows, row))
                ' Names are matched with the default Dictionary string comparer, so the lookup is
                ' case-sensitive.
                If Not Me._columns.ContainsKey(column) Then Throw New Exception(String.Format("Column {0} does not exist", column))
                Return Me._data.Item(Me._columns.Item(column)).Item(row)
            End Get
            Set(ByVal value As Object)
                If Me._data Is Nothing Then Throw New Exception("There are no query results")
                If row + 1 > Me._totalRows Then Throw New Exception(String.Format("There are only {0} rows in the query results, so {1} is not a valid zero-based index", Me._totalRows, row))
                Me._data.Item(Me._columns.Item(column)).Item(row) = value
            End Set
        End Property
        ''' <summary>
        ''' Default property, so results(0) and results("Name") both return the columnInfo for that
        ''' column.
        ''' </summary>
        Default Public ReadOnly Property column(ByVal index As Integer) As columnInfo
            Get
                Return Me._columnsByIndex.Item(index)
            End Get
        End Property
        Default Public ReadOnly Property column(ByVal name As String) As columnInfo
            Get
                Return Me._columnsByIndex.Item(Me._columns.Item(name))
            End Get
        End Property
        Public ReadOnly Property totalRows As Integer
            Get
                Return Me._totalRows
            End Get
        End Property
        Public ReadOnly Property totalColumns As Integer
            Get
                Return Me._totalColumns
            End Get
        End Property

        ''' <summary>
        ''' The query runs as soon as the object is built; no separate execute call is needed.
        ''' </summary>
        Public Sub New(ByVal query As String)
            Me._query = query
            Dim oRecordSet As SAPbobsCOM.Recordset = Nothing
            Try
                If IXLAREN.B1.sql Is Nothing Then
                    oRecordSet = IXLAREN.B1.com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    IXLAREN.B1.RecSet_DoQuery_Extended(oRecordSet, query)
                    ' An empty result leaves every dictionary Nothing and both totals at zero. The
                    ' Finally block still runs.
                    If oRecordSet.EoF Then Exit Sub
                    Me._data = New Dictionary(Of Integer, Dictionary(Of Integer, Object))
                    Me._columns = New Dictionary(Of String, Integer)
                    Me._columnsByIndex = New Dictionary(Of Integer, columnInfo)
                    Me._totalColumns = oRecordSet.Fields.Count

                    For iField As Integer = 0 To oRecordSet.Fields.Count - 1
                        Dim column As New columnInfo
                        column.name = oRecordSet.Fields.Item(iField).Name
                        Me._columns.Add(column.name, iField)
                        Me._columnsByIndex.Add(iField, column)
                        Me._data.Add(iField, New Dictionary(Of Integer, Object)) 'A new column is added
                    Next

                    ' Local counter that is copied to _totalRows only once the loop ends. Row
                    ' indexes therefore run 0, 1, 2 and so on, in recordset order.
                    Dim totalRows As Integer = 0
                    While Not oRecordSet.EoF
                        For iField As Integer = 0 To oRecordSet.Fields.Count - 1
                            ' The Dictionary indexer adds the key when it is missing, so each new
                            ' row index appends a cell to every column dictionary.
                            Me._data.Item(iField).Item(totalRows) = oRecordSet.Fields.Item(iField).Value
                        Next
                        totalRows = totalRows + 1
                        oRecordSet.MoveNext()
                    End While
                    Me._totalRows = totalRows
                Else
                    Dim reader As SqlDataReader = Nothing
                    Try
                        reader = IXLAREN.B1.sql.ExecuteQuery(query, 60)
                        ' Same empty state as the recordset path. The inner Finally still closes
                        ' the reader.
                        If Not reader.HasRows Then Exit Sub
                        Me._data = New Dictionary(Of Integer, Dictionary(Of Integer, Object))
                        Me._columns = New Dictionary(Of String, Integer)
                        Me._columnsByIndex = New Dictionary(Of Integer, columnInfo)
                        ' VisibleFieldCount leaves out hidden fields, so only the columns the
                        ' reader exposes are stored.
                        Me._totalColumns = reader.VisibleFieldCount

                        Dim val As Object
                        For iField As Integer = 0 To Me._totalColumns - 1
                            Dim column As New columnInfo
                            column.name = reader.GetName(iField)
                            ' An unnamed column, such as an expression without an alias, is named
                            ' by its index, so the third column becomes "2". This throws only when
                            ' an earlier column already used that text as its name.
                            If column.name = "" Then
                                column.name = iField.ToString
                                If Me._columns.ContainsKey(column.name) Then Throw New Exception(String.Format("Error instanciating IXLAREN.B1.queryResults: Column {0} doesnt have a name. When running queries, all columns must have names.", iField))
                            End If
                            ' A later column whose real name equals an earlier generated name
                            ' makes this Add throw ArgumentException.
                            Me._columns.Add(column.name, iField)
                            Me._columnsByIndex.Add(iField, column)
                            Me._data.Add(iField, New Dictionary(Of Integer, Object)) 'A new column is added
                        Next

                        Me._totalRows = 0
                        While reader.Read()
                            For iField As Integer = 0 To Me._totalColumns - 1
                                val = reader.Item(iField)
                                ' DBNull is stored as Nothing, so callers on this path test for
                                ' Nothing. The recordset path stores Fields.Value as returned.
                                If reader.IsDBNull(iField) Then
                                    Me._data.Item(iField).Item(Me._totalRows) = Nothing
                                Else
                                    Me._data.Item(iField).Item(Me._totalRows) = val
                                End If
                            Next
                            Me._totalRows = Me._totalRows + 1
                        End While
                    Finally
                        ' Closes the reader on normal exit, on an empty result and on an
                        ' exception.
                        If Not reader Is Nothing Then reader.Close()
                    End Try
                End If
            Finally
                ' Runs for both paths; on the SqlClient path oRecordSet is still Nothing here.
                IXLAREN.B1.releaseBusinessObject(oRecordSet)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' A single named column whose cells are keyed by row number. cellsCount is taken from the
    ''' dictionary count, so it equals the number of cells set.
    ''' </summary>
    Public Class columnClass
        Private _rows As New Dictionary(Of Integer, Object)
        Private _name As String = Nothing
        Private _cellsCount As Integer = 0
        Public ReadOnly Property cellsCount As Integer
            Get
                Return _rows.Count
            End Get
        End Property
        Public ReadOnly Property name As String
            Get
                Return Me._name
            End Get
        End Property
        Default Public Property cell(ByVal row As Integer) As Object
            Get
                Return Me._rows.Item(row)
            End Get
            Set(ByVal value As Object)
                ' Dictionary.Add throws ArgumentException when the row already has a value, so
                ' each row can be assigned only once. Row numbers do not have to be contiguous.
                Me._rows.Add(row, value) 'If this blows up, it means we're trying to do "this.cell[this.cellsCount] = value" so we can't simply add vaues this way
            End Set
        End Property

        Public Sub New(ByVal name As String)
            Me._name = name
        End Sub
    End Class

    ''' <summary>
    ''' Explicit integer values, so each member keeps the same number if members are reordered.
    ''' </summary>
    Public Enum sboConnectType
        singleSignOn = 0
        multipleAddons = 1
    End Enum

    ''' <summary>
    ''' Each member names a kind of target for data: a database table, a matrix filled in one of
    ''' three ways, or a grid.
    ''' </summary>
    Public Enum DataDestinationType
        tableInTheDataBase = 0
        matrixViaUserDataSources = 1
        matrixViaDBDataSource = 2
        matrixViaCells = 3
        grid = 4
    End Enum

    ''' <summary>Where an imported value of an excelImporter column is written.</summary>
    Public Enum ColumnDataType
        linkedButton = 0
        dataColumn = 1
        datasource = 2
        userDataSource = 3
        button = 4
    End Enum

    Public Enum MatrixPreferenceKey
        MainColumn = 0
        ColumnToClickInNewRow = 1
    End Enum

    ''' <summary>
    ''' Grid_Sort_Delegate takes the form UID and the field to sort by, and returns a Boolean.
    ''' </summary>
    Public Delegate Function Grid_Sort_Delegate(ByVal FormUID As String, ByVal SortField As String) As Boolean
    ''' <summary>
    ''' Takes the form UID and a candidate value and returns a String.
    ''' </summary>
    Public Delegate Function Verify_Before_Add_To_CFL_Delegate(ByVal FormUID As String, ByVal Value As String) As String
    ''' <summary>
    ''' Success and failure callbacks both receive the document XML. Success also gets the resulting
    ''' DocEntry, and failure gets the error message.
    ''' </summary>
    Public Delegate Sub SuccessfulDocumentCreation_Delegate(ByVal DocumentXML As String, ByVal DocEntry As Integer)
    Public Delegate Sub FailedDocumentCreation_Delegate(ByVal DocumentXML As String, ByVal ErrorMessage As String)
End Module
