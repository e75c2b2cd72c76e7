' Stand-in for Excel (test double): Workbook, its Sheets and the Worksheet that holds the cell
' values read from the file.
Namespace Microsoft.Office.Interop.Excel

    ''' <summary>A workbook opened by Workbooks.Open, held in memory.</summary>
    Public Class Workbook
        Private ReadOnly _workbooks As Workbooks
        Private ReadOnly _fullName As String
        Private ReadOnly _sheets As New Sheets

        Friend Sub New(workbooks As Workbooks, fullName As String)
            _workbooks = workbooks
            _fullName = fullName
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return IO.Path.GetFileName(_fullName)
            End Get
        End Property

        Public ReadOnly Property FullName As String
            Get
                Return _fullName
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return _sheets
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return _sheets
            End Get
        End Property

        ''' <summary>Closes the workbook; nothing is ever written back to the file.</summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing, Optional RouteWorkbook As Object = Nothing)
            ' SaveChanges, Filename and RouteWorkbook are ignored in this stub, and nothing is
            ' ever written to the file; Excel saves the workbook when SaveChanges is True, but
            ' here the workbook is only dropped from its Workbooks.
            _workbooks.Remove(Me)
        End Sub

        Friend Function AddSheet(name As String) As Worksheet
            Dim sheet As New Worksheet(If(String.IsNullOrEmpty(name), "Sheet" & (_sheets.Count + 1), name), _sheets.Count + 1)
            _sheets.Add(sheet)
            Return sheet
        End Function
    End Class

    ''' <summary>The sheets of a workbook, by 1-based index or by name.</summary>
    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly _items As New List(Of Worksheet)

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                ' In this stub an unknown sheet name raises ArgumentException and a bad number
                ' raises IndexOutOfRangeException, unlike Excel interop, which raises a
                ' COMException in either case.
                If TypeOf Index Is String Then
                    Dim found = _items.Find(Function(s) String.Equals(s.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New ArgumentException("No sheet named " & CStr(Index) & ".")
                    Return found
                End If
                Dim i = CInt(Index)
                If i < 1 OrElse i > _items.Count Then Throw New IndexOutOfRangeException("Sheet index " & i & " is out of range.")
                Return _items(i - 1)
            End Get
        End Property

        Friend Sub Add(sheet As Worksheet)
            _items.Add(sheet)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    ''' <summary>One sheet: its non-empty cell values, addressed by 1-based row and column.</summary>
    Public Class Worksheet
        Friend Const MaxRows As Integer = 1048576
        Friend Const MaxColumns As Integer = 16384

        Private ReadOnly _name As String
        Private ReadOnly _index As Integer
        Private ReadOnly _cells As New Dictionary(Of Long, Object)
        Private _firstRow As Integer = Integer.MaxValue, _firstColumn As Integer = Integer.MaxValue
        Private _lastRow As Integer, _lastColumn As Integer

        Friend Sub New(name As String, index As Integer)
            _name = name : _index = index
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return _index
            End Get
        End Property

        ''' <summary>All cells of the sheet.</summary>
        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, MaxRows, MaxColumns, RangeKind.Cells)
            End Get
        End Property

        ''' <summary>The smallest block holding every non-empty cell; A1 alone on an empty sheet.</summary>
        Public ReadOnly Property UsedRange As Range
            Get
                If _lastRow = 0 Then Return New Range(Me, 1, 1, 1, 1, RangeKind.Cells)
                Return New Range(Me, _firstRow, _firstColumn, _lastRow - _firstRow + 1, _lastColumn - _firstColumn + 1, RangeKind.Cells)
            End Get
        End Property

        Friend Function GetCell(row As Integer, column As Integer) As Object
            Dim value As Object = Nothing
            _cells.TryGetValue(CellKey(row, column), value)
            Return value
        End Function

        Friend Sub SetCell(row As Integer, column As Integer, value As Object)
            If value Is Nothing OrElse TypeOf value Is DBNull Then
                _cells.Remove(CellKey(row, column))
                Return
            End If
            _cells(CellKey(row, column)) = value
            _firstRow = Math.Min(_firstRow, row) : _lastRow = Math.Max(_lastRow, row)
            _firstColumn = Math.Min(_firstColumn, column) : _lastColumn = Math.Max(_lastColumn, column)
        End Sub

        Private Shared Function CellKey(row As Integer, column As Integer) As Long
            If row < 1 OrElse row > MaxRows OrElse column < 1 OrElse column > MaxColumns Then
                Throw New ArgumentOutOfRangeException(NameOf(row), "Cell (" & row & ", " & column & ") is outside the sheet.")
            End If
            Return CLng(row - 1) * MaxColumns + (column - 1)
        End Function
    End Class

End Namespace
