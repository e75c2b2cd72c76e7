' Stand-in for SAP Business One's UI API (test double): the matrix (Matrix) with its columns
' (Columns, Column, ColumnTitle) and cells (Cells, Cell); rows and cell values are held in memory
' and move to and from the bound data sources as in the client.
Imports System.Xml

Namespace SAPbouiCOM

    ''' <summary>A matrix: rows (1-based) of cells under columns bound to data sources.</summary>
    Public Class Matrix
        Private ReadOnly _item As Item
        Private ReadOnly _columns As Columns
        Private ReadOnly _rows As New List(Of Dictionary(Of String, String))
        Private ReadOnly _selected As New List(Of Integer)

        Friend Sub New(item As Item)
            _item = item
            _columns = New Columns(Me)
        End Sub

        Friend ReadOnly Property Item As Item
            Get
                Return _item
            End Get
        End Property

        Private ReadOnly Property Form As Form
            Get
                Return _item.Form
            End Get
        End Property

        Public ReadOnly Property Columns As Columns
            Get
                Return _columns
            End Get
        End Property

        Public ReadOnly Property RowCount As Integer
            Get
                Return _rows.Count
            End Get
        End Property

        Public Property SelectionMode As BoMatrixSelect = BoMatrixSelect.ms_None

        ''' <summary>
        ''' Adds rows after row Position (-1: at the end). Each new row takes its bound columns'
        ''' values from the data sources (a user data source's value, a DBDataSource's record at
        ''' its offset).
        ''' </summary>
        Public Sub AddRow(Optional RowCount As Integer = 1, Optional Position As Integer = -1)
            Dim at = If(Position < 0 OrElse Position > _rows.Count, _rows.Count, Position)
            For n = 1 To RowCount
                _rows.Insert(at, New Dictionary(Of String, String))
                ShiftSelection(at + 1, 1)
                at += 1
                SetLineData(at)
            Next
        End Sub

        Public Sub DeleteRow(RowNum As Integer)
            CheckRow(RowNum)
            _rows.RemoveAt(RowNum - 1)
            _selected.Remove(RowNum)
            ShiftSelection(RowNum + 1, -1)
        End Sub

        ''' <summary>Removes every row.</summary>
        Public Sub Clear()
            _rows.Clear()
            _selected.Clear()
        End Sub

        ''' <summary>Copies a row's bound cells into their data sources (a DBDataSource at its offset).</summary>
        Public Sub GetLineData(RowNum As Integer)
            CheckRow(RowNum)
            For Each c As Column In _columns
                If c.DataBind.DataBound Then c.DataBind.TryWrite(Form, GetCellValue(c.UniqueID, RowNum))
            Next
        End Sub

        ''' <summary>Sets a row's bound cells from their data sources (a DBDataSource at its offset).</summary>
        Public Sub SetLineData(RowNum As Integer)
            CheckRow(RowNum)
            For Each c As Column In _columns
                Dim value As String = Nothing
                If c.DataBind.TryRead(Form, value) Then _rows(RowNum - 1)(c.UniqueID) = value
            Next
        End Sub

        ''' <summary>Writes every row into the bound DBDataSources (record n-1 for row n).</summary>
        Public Sub FlushToDataSource()
            For Each ds In BoundDBDataSources()
                While ds.Size < _rows.Count
                    ds.InsertRecord(ds.Size)
                End While
                While ds.Size > _rows.Count
                    ds.RemoveRecord(ds.Size - 1)
                End While
            Next
            For Each c As Column In _columns
                If c.DataBind.DataBound AndAlso c.DataBind.TableName IsNot Nothing Then
                    Dim ds = Form.DataSources.DBDataSources.Find(c.DataBind.TableName)
                    If ds Is Nothing Then Continue For
                    For r = 1 To _rows.Count
                        ds.SetValue(c.DataBind.Alias, r - 1, GetCellValue(c.UniqueID, r))
                    Next
                End If
            Next
        End Sub

        ''' <summary>Makes one row per record of the bound DBDataSource, with the records' values.</summary>
        Public Sub LoadFromDataSource()
            Dim sources = BoundDBDataSources()
            Dim size = If(sources.Count = 0, _rows.Count, sources(0).Size)
            _rows.Clear()
            _selected.Clear()
            For r = 1 To size
                Dim row As New Dictionary(Of String, String)
                For Each c As Column In _columns
                    If Not c.DataBind.DataBound Then Continue For
                    If c.DataBind.TableName Is Nothing Then
                        Dim value As String = Nothing
                        If c.DataBind.TryRead(Form, value) Then row(c.UniqueID) = value
                    Else
                        Dim ds = Form.DataSources.DBDataSources.Find(c.DataBind.TableName)
                        If ds IsNot Nothing AndAlso r <= ds.Size Then row(c.UniqueID) = ds.GetValue(c.DataBind.Alias, r - 1)
                    End If
                Next
                _rows.Add(row)
            Next
        End Sub

        ''' <summary>
        ''' The stub ignores KeepRowsState: it always rebuilds the rows and clears the selection,
        ''' exactly as LoadFromDataSource does. In the UI API, the flag decides whether row states
        ''' are kept when the data is reloaded.
        ''' </summary>
        Public Sub LoadFromDataSourceEx(Optional KeepRowsState As Boolean = True)
            LoadFromDataSource()
        End Sub

        ''' <summary>
        ''' The matrix in XML: Matrix/ColumnsInfo (metadata) and, with mxs_All,
        ''' Matrix/Rows/Row/Columns/Column with ID (column unique ID) and Value.
        ''' </summary>
        Public Function SerializeAsXML(matrixXmlSelect As BoMatrixXmlSelect) As String
            Dim doc As New XmlDocument()
            Dim root = doc.AppendChild(doc.CreateElement("Matrix"))
            Add(doc, root, "UniqueID", _item.UniqueID)
            Dim info = root.AppendChild(doc.CreateElement("ColumnsInfo"))
            For Each c As Column In _columns
                Dim ci = info.AppendChild(doc.CreateElement("ColumnInfo"))
                Add(doc, ci, "UniqueID", c.UniqueID)
                Add(doc, ci, "Title", c.Title)
                Add(doc, ci, "Visible", If(c.Visible, "1", "0"))
                Add(doc, ci, "Editable", If(c.Editable, "1", "0"))
            Next
            If matrixXmlSelect = BoMatrixXmlSelect.mxs_All Then
                Dim rows = root.AppendChild(doc.CreateElement("Rows"))
                For r = 1 To _rows.Count
                    Dim cells = rows.AppendChild(doc.CreateElement("Row")).AppendChild(doc.CreateElement("Columns"))
                    For Each c As Column In _columns
                        Dim cell = cells.AppendChild(doc.CreateElement("Column"))
                        Add(doc, cell, "ID", c.UniqueID)
                        Add(doc, cell, "Value", GetCellValue(c.UniqueID, r))
                    Next
                Next
            End If
            Return doc.OuterXml
        End Function

        ''' <summary>
        ''' The next selected row after FirstRow (0: the first), in row order or in the order the
        ''' rows were selected; -1 when there is none.
        ''' </summary>
        Public Function GetNextSelectedRow(Optional FirstRow As Integer = 0, Optional OrderType As BoOrderType = BoOrderType.ot_SelectionOrder) As Integer
            If OrderType = BoOrderType.ot_RowOrder Then
                Dim nextRow = -1
                For Each r In _selected
                    If r > FirstRow AndAlso (nextRow = -1 OrElse r < nextRow) Then nextRow = r
                Next
                Return nextRow
            End If
            If FirstRow <= 0 Then Return If(_selected.Count = 0, -1, _selected(0))
            Dim at = _selected.IndexOf(FirstRow)
            If at < 0 OrElse at + 1 >= _selected.Count Then Return -1
            Return _selected(at + 1)
        End Function

        Public Sub SelectRow(RowNum As Integer, [Select] As Boolean, MultiSelect As Boolean)
            CheckRow(RowNum)
            If [Select] Then
                If Not MultiSelect Then _selected.Clear()
                If Not _selected.Contains(RowNum) Then _selected.Add(RowNum)
            Else
                _selected.Remove(RowNum)
            End If
        End Sub

        Public Function IsRowSelected(RowNum As Integer) As Boolean
            Return _selected.Contains(RowNum)
        End Function

        Public Function GetCellSpecific(ColumnUID As Object, RowNumber As Integer) As Object
            Return _columns.Item(ColumnUID).Cells.Item(RowNumber).Specific
        End Function

        Friend Function GetCellValue(columnUID As String, row As Integer) As String
            CheckRow(row)
            Dim value As String = Nothing
            If _rows(row - 1).TryGetValue(columnUID, value) Then Return value
            Return ""
        End Function

        Friend Sub SetCellValue(columnUID As String, row As Integer, value As String)
            CheckRow(row)
            _rows(row - 1)(columnUID) = value
        End Sub

        Private Sub CheckRow(row As Integer)
            If row < 1 OrElse row > _rows.Count Then Throw Host.Fail("Matrix - Row " & row & " is out of range [66000-21]")
        End Sub

        Private Sub ShiftSelection(fromRow As Integer, delta As Integer)
            For i = 0 To _selected.Count - 1
                If _selected(i) >= fromRow Then _selected(i) += delta
            Next
        End Sub

        Private Function BoundDBDataSources() As List(Of DBDataSource)
            Dim result As New List(Of DBDataSource)
            For Each c As Column In _columns
                If c.DataBind.DataBound AndAlso c.DataBind.TableName IsNot Nothing Then
                    Dim ds = Form.DataSources.DBDataSources.Find(c.DataBind.TableName)
                    If ds IsNot Nothing AndAlso Not result.Contains(ds) Then result.Add(ds)
                End If
            Next
            Return result
        End Function

        Private Shared Sub Add(doc As XmlDocument, parent As XmlNode, name As String, text As String)
            parent.AppendChild(doc.CreateElement(name)).InnerText = If(text, "")
        End Sub
    End Class

    ''' <summary>The columns of a matrix.</summary>
    Public Class Columns
        Implements IEnumerable

        Private ReadOnly _matrix As Matrix
        Private ReadOnly _columns As New List(Of Column)

        Friend Sub New(matrix As Matrix)
            _matrix = matrix
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _columns.Count
            End Get
        End Property

        ''' <summary>A column by its unique ID or 0-based index; throws when there is none.</summary>
        Public Function Item(Index As Object) As Column
            If Host.IsName(Index) Then
                Dim found = _columns.Find(Function(c) c.UniqueID = CStr(Index))
                If found Is Nothing Then Throw Host.Fail("Matrix - Column not found (" & CStr(Index) & ")")
                Return found
            End If
            Return Host.ByIndex(_columns, Index, "Matrix - Column")
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _columns.GetEnumerator()
        End Function

        ''' <summary>
        ''' In the UI API, Columns has a public Add(UniqueID, Type). This stub adds columns only
        ''' through this Friend method, which throws when the unique ID already exists.
        ''' </summary>
        Friend Function AddInternal(uniqueID As String, type As BoFormItemTypes) As Column
            If _columns.Exists(Function(c) c.UniqueID = uniqueID) Then Throw Host.Fail("Matrix - Column already exists (" & uniqueID & ")")
            Dim added As New Column(_matrix, uniqueID, type)
            _columns.Add(added)
            Return added
        End Function
    End Class

    ''' <summary>A matrix column.</summary>
    Public Class Column
        Private ReadOnly _matrix As Matrix
        Private ReadOnly _uniqueID As String
        Private ReadOnly _type As BoFormItemTypes
        Private ReadOnly _dataBind As New DataBind()
        Private ReadOnly _validValues As New ValidValues()
        Private ReadOnly _titleObject As New ColumnTitle()
        Private ReadOnly _cells As Cells

        Friend Sub New(matrix As Matrix, uniqueID As String, type As BoFormItemTypes)
            _titleObject.Column = Me
            _matrix = matrix
            _uniqueID = uniqueID
            _type = type
            _cells = New Cells(Me)
        End Sub

        Friend ReadOnly Property Matrix As Matrix
            Get
                Return _matrix
            End Get
        End Property

        Public ReadOnly Property UniqueID As String
            Get
                Return _uniqueID
            End Get
        End Property

        Public ReadOnly Property Type As BoFormItemTypes
            Get
                Return _type
            End Get
        End Property

        Public Property Title As String
            Get
                Return _titleObject.Caption
            End Get
            Set(value As String)
                _titleObject.Caption = value
            End Set
        End Property

        Public Property Description As String = ""
        Public Property Visible As Boolean = True
        Public Property Editable As Boolean = True
        Public Property Width As Integer = 60
        Public Property RightJustified As Boolean
        Public Property ChooseFromListUID As String = ""
        Public Property ChooseFromListAlias As String = ""

        ''' <summary>For a check box column: the values of checked and unchecked cells.</summary>
        Friend Property ValOn As String = "Y"
        Friend Property ValOff As String = "N"

        Public ReadOnly Property DataBind As DataBind
            Get
                Return _dataBind
            End Get
        End Property

        Public ReadOnly Property ValidValues As ValidValues
            Get
                Return _validValues
            End Get
        End Property

        Public ReadOnly Property TitleObject As ColumnTitle
            Get
                Return _titleObject
            End Get
        End Property

        Public ReadOnly Property Cells As Cells
            Get
                Return _cells
            End Get
        End Property
    End Class

    ''' <summary>The title of a matrix or grid column.</summary>
    Public Class ColumnTitle
        Friend Sub New()
        End Sub

        Public Property Caption As String = ""
        Public Property Sortable As Boolean
        Friend Property Column As Column

        ''' <summary>Clicks a matrix column's title (row 0) as a user would: et_CLICK or et_DOUBLE_CLICK before and after.</summary>
        Public Sub Click(Optional ClickType As BoCellClickType = BoCellClickType.ct_Regular)
            Dim it = Column.Matrix.Item
            it.Form.App.PerformItemAction(it.Form, If(ClickType = BoCellClickType.ct_Double, BoEventTypes.et_DOUBLE_CLICK, BoEventTypes.et_CLICK), it.UniqueID, Nothing, Column.UniqueID, 0)
        End Sub
    End Class

    ''' <summary>The cells of a matrix column, one per row (1-based).</summary>
    Public Class Cells
        Private ReadOnly _column As Column

        Friend Sub New(column As Column)
            _column = column
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _column.Matrix.RowCount
            End Get
        End Property

        Public Function Item(Index As Object) As Cell
            Dim row = CInt(Index)
            If row < 1 OrElse row > _column.Matrix.RowCount Then Throw Host.Fail("Matrix - Row " & row & " is out of range [66000-21]")
            Return New Cell(_column, row)
        End Function
    End Class

    ''' <summary>A matrix cell; Specific is its control, holding the cell's value.</summary>
    Public Class Cell
        Private ReadOnly _column As Column
        Private ReadOnly _row As Integer

        Friend Sub New(column As Column, row As Integer)
            _column = column
            _row = row
        End Sub

        Public ReadOnly Property Specific As Object
            Get
                Dim slot As New ValueSlot(_column, _row)
                Select Case _column.Type
                    Case BoFormItemTypes.it_COMBO_BOX
                        Return New ComboBox(slot, _column.ValidValues)
                    Case BoFormItemTypes.it_CHECK_BOX
                        Return New CheckBox(slot) With {.ValOn = _column.ValOn, .ValOff = _column.ValOff}
                    Case Else
                        Return New EditText(slot)
                End Select
            End Get
        End Property

        ''' <summary>BoModifiersEnum.mt_CTRL: with it a click adds the row to the selection.</summary>
        Friend Const CtrlKey As Integer = 4096

        ''' <summary>
        ''' Clicks the cell: et_CLICK (et_DOUBLE_CLICK, et_MATRIX_LINK_PRESSED) before and after, with
        ''' the column and row; a check box cell is also pressed (et_ITEM_PRESSED) and toggled. A
        ''' click in a column that cannot be edited (e.g. the row number) selects the row, with Ctrl
        ''' adding it to the selection.
        ''' </summary>
        Public Sub Click(Optional ClickType As BoCellClickType = BoCellClickType.ct_Regular, Optional ModifiersMask As Integer = 0)
            Dim matrix = _column.Matrix
            Dim form = matrix.Item.Form
            Dim app = form.App
            app.Forms.Activate(form)
            Dim uid = matrix.Item.UniqueID
            Select Case ClickType
                Case BoCellClickType.ct_Double
                    app.PerformItemAction(form, BoEventTypes.et_DOUBLE_CLICK, uid, Nothing, _column.UniqueID, _row)
                Case BoCellClickType.ct_Linked
                    app.PerformItemAction(form, BoEventTypes.et_MATRIX_LINK_PRESSED, uid, Nothing, _column.UniqueID, _row)
                Case BoCellClickType.ct_Right, BoCellClickType.ct_RightNoBlocking
                    If app.RaiseRightClickEvent(form, True, uid, _column.UniqueID, _row) Then
                        app.RaiseRightClickEvent(form, False, uid, _column.UniqueID, _row)
                    End If
                Case Else
                    Dim selectRow As System.Action = Sub()
                                                         If matrix.SelectionMode <> BoMatrixSelect.ms_None AndAlso Not _column.Editable Then matrix.SelectRow(_row, True, matrix.SelectionMode = BoMatrixSelect.ms_Auto AndAlso (ModifiersMask And CtrlKey) <> 0)
                                                     End Sub
                    If Not app.PerformItemAction(form, BoEventTypes.et_CLICK, uid, selectRow, _column.UniqueID, _row) Then Return
                    If _column.Type = BoFormItemTypes.it_CHECK_BOX Then
                        Dim box = DirectCast(Specific, CheckBox)
                        app.PerformItemAction(form, BoEventTypes.et_ITEM_PRESSED, uid, Sub() box.Checked = Not box.Checked, _column.UniqueID, _row, True)
                    End If
            End Select
        End Sub
    End Class

End Namespace
