' Stand-in for Excel (test double): Range, a block of cells of a Worksheet (Cells, UsedRange,
' Rows, Columns, one cell) with Value, Count and 1-based Item(row, column).
Namespace Microsoft.Office.Interop.Excel

    Friend Enum RangeKind
        Cells
        Rows
        Columns
    End Enum

    ''' <summary>A block of cells; Item offsets are relative to its top-left cell, as in Excel.</summary>
    Public Class Range
        Implements IEnumerable

        Private ReadOnly _sheet As Worksheet
        Private ReadOnly _row, _column, _rowCount, _columnCount As Integer
        Private ReadOnly _kind As RangeKind

        Friend Sub New(sheet As Worksheet, row As Integer, column As Integer, rowCount As Integer, columnCount As Integer, kind As RangeKind)
            _sheet = sheet : _row = row : _column = column : _rowCount = rowCount : _columnCount = columnCount : _kind = kind
        End Sub

        Public ReadOnly Property Worksheet As Worksheet
            Get
                Return _sheet
            End Get
        End Property

        ''' <summary>First row number of the range.</summary>
        Public ReadOnly Property Row As Integer
            Get
                Return _row
            End Get
        End Property

        ''' <summary>First column number of the range.</summary>
        Public ReadOnly Property Column As Integer
            Get
                Return _column
            End Get
        End Property

        ''' <summary>Cells in the range; rows of a Rows range; columns of a Columns range.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Select Case _kind
                    Case RangeKind.Rows : Return _rowCount
                    Case RangeKind.Columns : Return _columnCount
                    Case Else : Return _rowCount * _columnCount
                End Select
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(_sheet, _row, _column, _rowCount, _columnCount, RangeKind.Cells)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(_sheet, _row, _column, _rowCount, _columnCount, RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(_sheet, _row, _column, _rowCount, _columnCount, RangeKind.Columns)
            End Get
        End Property

        ''' <summary>Item(row, column): one cell, column given as a number or letters ("A", "AA").
        ''' Item(n): the n-th cell left to right then down, or the n-th row or column of a Rows or
        ''' Columns range.</summary>
        Default Public ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                If ColumnIndex IsNot Nothing AndAlso Not TypeOf ColumnIndex Is System.Reflection.Missing Then
                    Return New Range(_sheet, _row + ToIndex(RowIndex) - 1, _column + ToIndex(ColumnIndex) - 1, 1, 1, RangeKind.Cells)
                End If
                Dim n = ToIndex(RowIndex)
                Select Case _kind
                    Case RangeKind.Rows : Return New Range(_sheet, _row + n - 1, _column, 1, _columnCount, RangeKind.Rows)
                    Case RangeKind.Columns : Return New Range(_sheet, _row, _column + n - 1, _rowCount, 1, RangeKind.Columns)
                    Case Else : Return New Range(_sheet, _row + (n - 1) \ _columnCount, _column + (n - 1) Mod _columnCount, 1, 1, RangeKind.Cells)
                End Select
            End Get
        End Property

        ''' <summary>One cell: its value (Double, String, Boolean, DateTime) or Nothing when empty.
        ''' Several cells: a 1-based two-dimensional Object array. Setting a value changes the
        ''' workbook in memory only.</summary>
        Public Property Value As Object
            Get
                If _rowCount = 1 AndAlso _columnCount = 1 Then Return _sheet.GetCell(_row, _column)
                Dim values = Array.CreateInstance(GetType(Object), New Integer() {_rowCount, _columnCount}, New Integer() {1, 1})
                For r = 1 To _rowCount
                    For c = 1 To _columnCount
                        values.SetValue(_sheet.GetCell(_row + r - 1, _column + c - 1), r, c)
                    Next
                Next
                Return values
            End Get
            Set(value As Object)
                For r = 0 To _rowCount - 1
                    For c = 0 To _columnCount - 1
                        _sheet.SetCell(_row + r, _column + c, value)
                    Next
                Next
            End Set
        End Property

        ''' <summary>The cells, rows or columns of the range, in Item order.</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Enumerable.Range(1, Count).Select(Function(n) Item(n)).GetEnumerator()
        End Function

        ''' <summary>A row or column index: a number, or column letters as in A1 notation.</summary>
        Private Shared Function ToIndex(index As Object) As Integer
            Dim text = TryCast(index, String)
            If text Is Nothing OrElse IsNumeric(text) Then Return CInt(index)
            Dim n = 0
            For Each c In text.Trim().ToUpperInvariant()
                If c < "A"c OrElse c > "Z"c Then Throw New ArgumentException("Invalid column """ & text & """.")
                n = n * 26 + (AscW(c) - AscW("A"c) + 1)
            Next
            Return n
        End Function
    End Class

End Namespace
