' Stand-in for SAP Business One's UI API (test double): the grid (Grid) over a DataTable, its
' columns (GridColumns, GridColumn and the EditTextColumn, ComboBoxColumn and CheckBoxColumn it
' turns into, ColumnSetting) and rows (GridRows, SelectedRows), held in memory.
Namespace SAPbouiCOM

    ''' <summary>
    ''' A grid showing a DataTable. With CollapseLevel n above 0 the rows are grouped by the first
    ''' n columns, each group starting with a header row that has no DataTable row.
    ''' </summary>
    Public Class Grid
        Private ReadOnly _item As Item
        Private ReadOnly _columns As GridColumns
        Private ReadOnly _rows As GridRows
        Private _dataTable As DataTable

        Friend Sub New(item As Item)
            _item = item
            _columns = New GridColumns(Me)
            _rows = New GridRows(Me)
        End Sub

        Friend ReadOnly Property Item As Item
            Get
                Return _item
            End Get
        End Property

        Public Property DataTable As DataTable
            Get
                Return _dataTable
            End Get
            Set(value As DataTable)
                _dataTable = value
                _columns.Rebuild()
                _rows.SelectedRows.Clear()
            End Set
        End Property

        Public ReadOnly Property Columns As GridColumns
            Get
                Return _columns
            End Get
        End Property

        Public ReadOnly Property Rows As GridRows
            Get
                Return _rows
            End Get
        End Property

        Public Property CollapseLevel As Integer
        Public Property SelectionMode As BoMatrixSelect = BoMatrixSelect.ms_None

        ''' <summary>Sizes the columns to their contents (nothing to do in memory).</summary>
        Public Sub AutoResizeColumns()
        End Sub

        ''' <summary>The DataTable row (0-based) a grid row shows; -1 for a group header row.</summary>
        Public Function GetDataTableRowIndex(rowIndex As Integer) As Integer
            Dim rows = VisibleRows()
            If rowIndex < 0 OrElse rowIndex >= rows.Count Then Return -1
            Return rows(rowIndex)
        End Function

        ''' <summary>The grid's rows as DataTable row indexes, -1 standing for a group header.</summary>
        Friend Function VisibleRows() As List(Of Integer)
            Dim result As New List(Of Integer)
            If _dataTable Is Nothing Then Return result
            Dim count = _dataTable.Rows.Count
            Dim levels = Math.Min(CollapseLevel, _dataTable.Columns.Count)
            If levels <= 0 Then
                For r = 0 To count - 1
                    result.Add(r)
                Next
                Return result
            End If
            Dim previous As Object() = Nothing
            For r = 0 To count - 1
                Dim key(levels - 1) As Object
                For l = 0 To levels - 1
                    key(l) = _dataTable.GetValue(l, r)
                Next
                Dim firstChanged = levels
                For l = 0 To levels - 1
                    If previous Is Nothing OrElse Not Object.Equals(previous(l), key(l)) Then
                        firstChanged = l
                        Exit For
                    End If
                Next
                For l = firstChanged To levels - 1
                    If l = 0 OrElse _rows.Expanded Then result.Add(-1)
                Next
                If _rows.Expanded Then result.Add(r)
                previous = key
            Next
            Return result
        End Function
    End Class

    ''' <summary>
    ''' The columns of a grid, one per DataTable column (same unique IDs, same order). A column
    ''' whose Type is changed is replaced by a column of the matching class.
    ''' </summary>
    Public Class GridColumns
        Implements IEnumerable

        Private ReadOnly _grid As Grid
        Private ReadOnly _columns As New List(Of GridColumn)
        Private _schemaVersion As Integer = -1

        Friend Sub New(grid As Grid)
            _grid = grid
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Sync()
                Return _columns.Count
            End Get
        End Property

        ''' <summary>A column by its unique ID or 0-based index; throws when there is none.</summary>
        Public Function Item(Index As Object) As GridColumn
            Sync()
            If Host.IsName(Index) Then
                Dim found = _columns.Find(Function(c) c.UniqueID = CStr(Index))
                If found Is Nothing Then Throw Host.Fail("Grid - Column not found (" & CStr(Index) & ")")
                Return found
            End If
            Return Host.ByIndex(_columns, Index, "Grid - Column")
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Sync()
            Return _columns.GetEnumerator()
        End Function

        ''' <summary>Starts again from the DataTable's columns, as after a new query.</summary>
        Friend Sub Rebuild()
            _columns.Clear()
            _schemaVersion = -1
            Sync()
        End Sub

        ''' <summary>Follows the DataTable: new query, new columns; added columns are appended.</summary>
        Private Sub Sync()
            Dim table = _grid.DataTable
            If table Is Nothing Then
                _columns.Clear()
                Return
            End If
            If table.SchemaVersion <> _schemaVersion Then
                _columns.Clear()
                _schemaVersion = table.SchemaVersion
            End If
            Dim current As New List(Of GridColumn)
            For Each dc As DataColumn In table.Columns
                Dim name = dc.Name
                Dim existing = _columns.Find(Function(c) c.UniqueID = name)
                current.Add(If(existing, New EditTextColumn(_grid, name)))
            Next
            _columns.Clear()
            _columns.AddRange(current)
        End Sub

        ''' <summary>Replaces a column by one of the class its new type needs.</summary>
        Friend Function ChangeType(column As GridColumn, type As BoGridColumnType) As GridColumn
            Dim replacement As GridColumn
            Select Case type
                Case BoGridColumnType.gct_ComboBox
                    replacement = New ComboBoxColumn(_grid, column.UniqueID)
                Case BoGridColumnType.gct_CheckBox
                    replacement = New CheckBoxColumn(_grid, column.UniqueID)
                Case Else
                    replacement = New EditTextColumn(_grid, column.UniqueID, type)
            End Select
            replacement.CopySettingsFrom(column)
            Dim at = _columns.IndexOf(column)
            If at >= 0 Then _columns(at) = replacement
            Return replacement
        End Function
    End Class

    ''' <summary>A grid column; Item returns the EditTextColumn, ComboBoxColumn or CheckBoxColumn it is.</summary>
    Public Class GridColumn
        Protected ReadOnly _grid As Grid
        Private ReadOnly _uniqueID As String
        Private ReadOnly _type As BoGridColumnType
        Private ReadOnly _titleObject As New ColumnTitle()

        Friend Sub New(grid As Grid, uniqueID As String, type As BoGridColumnType)
            _grid = grid
            _uniqueID = uniqueID
            _type = type
            _titleObject.Caption = uniqueID
        End Sub

        Public ReadOnly Property UniqueID As String
            Get
                Return _uniqueID
            End Get
        End Property

        ''' <summary>The column's type; setting it turns the column into a column of that type.</summary>
        Public Property Type As BoGridColumnType
            Get
                Return _type
            End Get
            Set(value As BoGridColumnType)
                If value <> _type Then _grid.Columns.ChangeType(Me, value)
            End Set
        End Property

        Public Property Description As String = ""
        Public Property Editable As Boolean = True
        Public Property Visible As Boolean = True
        Public Property RightJustified As Boolean
        Public Property Width As Integer = 60

        Public ReadOnly Property TitleObject As ColumnTitle
            Get
                Return _titleObject
            End Get
        End Property

        ''' <summary>
        ''' Clicks a cell (row -1: the title) as a user would: et_CLICK or et_DOUBLE_CLICK before and
        ''' after; a click in a column that cannot be edited selects the row when the grid allows
        ''' selection (with Ctrl adding it to the selection). A click on an editable check-box cell then
        ''' presses it (et_ITEM_PRESSED before and after), turning its value from "Y" to "N" or back.
        ''' </summary>
        Public Sub Click(rowIndex As Integer, Optional doubleClick As Boolean = False, Optional ModifiersMask As Integer = 0)
            Dim form = _grid.Item.Form
            form.App.Forms.Activate(form)
            Dim selectRow As System.Action = Sub()
                                                 If doubleClick OrElse rowIndex < 0 OrElse Editable OrElse _grid.SelectionMode = BoMatrixSelect.ms_None Then Return
                                                 If _grid.SelectionMode <> BoMatrixSelect.ms_Auto OrElse (ModifiersMask And Cell.CtrlKey) = 0 Then _grid.Rows.SelectedRows.Clear()
                                                 _grid.Rows.SelectedRows.Add(rowIndex)
                                             End Sub
            If Not form.App.PerformItemAction(form, If(doubleClick, BoEventTypes.et_DOUBLE_CLICK, BoEventTypes.et_CLICK), _grid.Item.UniqueID, selectRow, _uniqueID, rowIndex) Then Return
            Dim dataRow = _grid.GetDataTableRowIndex(rowIndex)
            If _type <> BoGridColumnType.gct_CheckBox OrElse doubleClick OrElse Not Editable OrElse dataRow < 0 Then Return
            form.App.PerformItemAction(form, BoEventTypes.et_ITEM_PRESSED, _grid.Item.UniqueID,
                                       Sub() _grid.DataTable.SetValue(_uniqueID, dataRow, If(CStr(_grid.DataTable.GetValue(_uniqueID, dataRow)) = "Y", "N", "Y")), _uniqueID, rowIndex, True)
        End Sub

        Friend Sub CopySettingsFrom(other As GridColumn)
            Description = other.Description
            Editable = other.Editable
            Visible = other.Visible
            RightJustified = other.RightJustified
            Width = other.Width
            _titleObject.Caption = other.TitleObject.Caption
            _titleObject.Sortable = other.TitleObject.Sortable
        End Sub
    End Class

    ''' <summary>A grid column of text boxes (the default), with an optional link arrow.</summary>
    Public Class EditTextColumn
        Inherits GridColumn

        Private ReadOnly _columnSetting As New ColumnSetting()

        Friend Sub New(grid As Grid, uniqueID As String, Optional type As BoGridColumnType = BoGridColumnType.gct_EditText)
            MyBase.New(grid, uniqueID, type)
        End Sub

        ''' <summary>The object type the link arrow opens ("" for none), e.g. "2" or a UDO code.</summary>
        Public Property LinkedObjectType As String = ""

        Public ReadOnly Property ColumnSetting As ColumnSetting
            Get
                Return _columnSetting
            End Get
        End Property

        ''' <summary>
        ''' Enters a cell's text (grid row rowIndex) as a user types it: et_VALIDATE before and after,
        ''' with ColUID and Row; a changed value puts a form in OK mode into update mode.
        ''' </summary>
        Public Sub SetText(rowIndex As Integer, newVal As String)
            Dim form = _grid.Item.Form, dataRow = _grid.GetDataTableRowIndex(rowIndex)
            If dataRow < 0 Then Throw Host.Fail("Grid - Invalid row (" & rowIndex & ")")
            form.App.PerformItemAction(form, BoEventTypes.et_VALIDATE, _grid.Item.UniqueID, Sub() _grid.DataTable.SetValue(UniqueID, dataRow, newVal),
                                       UniqueID, rowIndex, CStr(_grid.DataTable.GetValue(UniqueID, dataRow)) <> newVal)
        End Sub

        ''' <summary>
        ''' Presses a cell's link arrow (grid row rowIndex) as a user would: et_MATRIX_LINK_PRESSED
        ''' before and after, with ColUID and Row. In between the client opens the object of
        ''' LinkedObjectType whose key the cell then holds; the stand-in notes it in
        ''' Application.LinkOpened ("type:key") instead of opening the object's form.
        ''' </summary>
        Public Sub PressLink(rowIndex As Integer)
            Dim form = _grid.Item.Form
            form.App.Forms.Activate(form)
            form.App.PerformItemAction(form, BoEventTypes.et_MATRIX_LINK_PRESSED, _grid.Item.UniqueID,
                                       Sub() If LinkedObjectType <> "" Then form.App.LinkOpened = LinkedObjectType & ":" & CStr(_grid.DataTable.GetValue(UniqueID, _grid.GetDataTableRowIndex(rowIndex))),
                                       UniqueID, rowIndex)
        End Sub
    End Class

    ''' <summary>A grid column of combo boxes.</summary>
    Public Class ComboBoxColumn
        Inherits GridColumn

        Private ReadOnly _validValues As New ValidValues()

        Friend Sub New(grid As Grid, uniqueID As String)
            MyBase.New(grid, uniqueID, BoGridColumnType.gct_ComboBox)
        End Sub

        Public ReadOnly Property ValidValues As ValidValues
            Get
                Return _validValues
            End Get
        End Property

        Public Property DisplayType As BoComboDisplayType = BoComboDisplayType.cdt_Value

        ''' <summary>
        ''' Picks a valid value in a cell (grid row rowIndex) as a user does: et_COMBO_SELECT before
        ''' and after, with ColUID and Row; a changed value puts a form in OK mode into update mode.
        ''' </summary>
        Public Sub SetSelectedValue(rowIndex As Integer, newVal As ValidValue)
            Dim form = _grid.Item.Form, dataRow = _grid.GetDataTableRowIndex(rowIndex)
            If dataRow < 0 Then Throw Host.Fail("Grid - Invalid row (" & rowIndex & ")")
            form.App.PerformItemAction(form, BoEventTypes.et_COMBO_SELECT, _grid.Item.UniqueID, Sub() _grid.DataTable.SetValue(UniqueID, dataRow, newVal.Value),
                                       UniqueID, rowIndex, CStr(_grid.DataTable.GetValue(UniqueID, dataRow)) <> newVal.Value)
        End Sub
    End Class

    ''' <summary>A grid column of check boxes.</summary>
    Public Class CheckBoxColumn
        Inherits GridColumn

        Friend Sub New(grid As Grid, uniqueID As String)
            MyBase.New(grid, uniqueID, BoGridColumnType.gct_CheckBox)
        End Sub
    End Class

    ''' <summary>Settings of a grid or matrix column (the sum row).</summary>
    Public Class ColumnSetting
        Friend Sub New()
        End Sub

        Public Property SumType As BoColumnSumType = BoColumnSumType.bst_None
    End Class

    ''' <summary>The rows of a grid (0-based, group header rows included).</summary>
    Public Class GridRows
        Private ReadOnly _grid As Grid
        Private ReadOnly _selectedRows As SelectedRows

        Friend Sub New(grid As Grid)
            _grid = grid
            _selectedRows = New SelectedRows()
        End Sub

        Friend Property Expanded As Boolean = True

        Public ReadOnly Property Count As Integer
            Get
                Return _grid.VisibleRows().Count
            End Get
        End Property

        Public ReadOnly Property SelectedRows As SelectedRows
            Get
                Return _selectedRows
            End Get
        End Property

        Public Sub CollapseAll()
            Expanded = False
            _selectedRows.Clear()
        End Sub

        Public Sub ExpandAll()
            Expanded = True
            _selectedRows.Clear()
        End Sub
    End Class

    ''' <summary>The selected rows of a grid.</summary>
    Public Class SelectedRows
        Private ReadOnly _rows As New List(Of Integer)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _rows.Count
            End Get
        End Property

        ''' <summary>The grid row of the Index-th (0-based) selected row, in selection or row order.</summary>
        Public Function Item(Index As Object, Optional OrderType As BoOrderType = BoOrderType.ot_SelectionOrder) As Integer
            Dim ordered As New List(Of Integer)(_rows)
            If OrderType = BoOrderType.ot_RowOrder Then ordered.Sort()
            Return Host.ByIndex(ordered, Index, "Grid - Selected row")
        End Function

        Friend Sub Add(rowIndex As Integer)
            If Not _rows.Contains(rowIndex) Then _rows.Add(rowIndex)
        End Sub

        Friend Sub Remove(rowIndex As Integer)
            _rows.Remove(rowIndex)
        End Sub

        Friend Sub Clear()
            _rows.Clear()
        End Sub
    End Class

End Namespace
