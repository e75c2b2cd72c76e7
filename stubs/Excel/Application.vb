' Stand-in for Excel (test double): Application (ProgId "Excel.Application") and its Workbooks,
' whose Open reads .xls and .xlsx files through the NuGet package ExcelDataReader.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ExcelDataReader

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>The Excel application; CreateObject("Excel.Application") returns one.</summary>
    <ProgId("Excel.Application")>
    Public Class Application
        Private ReadOnly _workbooks As Workbooks

        Public Sub New()
            _workbooks = New Workbooks()
        End Sub

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Return _workbooks
            End Get
        End Property

        ''' <summary>Closes every open workbook.</summary>
        Public Sub Quit()
            _workbooks.Close()
        End Sub
    End Class

    ''' <summary>The open workbooks of an Application.</summary>
    Public Class Workbooks
        Implements IEnumerable

        Private ReadOnly _items As New List(Of Workbook)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        ''' <summary>A workbook by 1-based index or by name.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Workbook
            Get
                If TypeOf Index Is String Then
                    Dim found = _items.Find(Function(w) String.Equals(w.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New ArgumentException("No open workbook named " & CStr(Index) & ".")
                    Return found
                End If
                Return _items(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>Opens a workbook: every sheet's cell values are read into memory, then the file is
        ''' closed. The other arguments of Excel's Open are accepted and ignored (the workbook is
        ''' never saved).</summary>
        Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing, Optional [ReadOnly] As Object = Nothing,
                             Optional Format As Object = Nothing, Optional Password As Object = Nothing, Optional WriteResPassword As Object = Nothing,
                             Optional IgnoreReadOnlyRecommended As Object = Nothing, Optional Origin As Object = Nothing, Optional Delimiter As Object = Nothing,
                             Optional Editable As Object = Nothing, Optional Notify As Object = Nothing, Optional Converter As Object = Nothing,
                             Optional AddToMru As Object = Nothing, Optional Local As Object = Nothing, Optional CorruptLoad As Object = Nothing) As Workbook
            If String.IsNullOrEmpty(Filename) OrElse Not File.Exists(Filename) Then
                Throw New FileNotFoundException("Sorry, we couldn't find " & Filename & ". Is it possible it was moved, renamed or deleted?", Filename)
            End If
            Dim book As New Workbook(Me, Path.GetFullPath(Filename))
            Using stream = File.Open(Filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite),
                  reader = ExcelReaderFactory.CreateReader(stream)
                Do
                    Dim sheet = book.AddSheet(reader.Name)
                    Dim row = 0
                    While reader.Read()
                        row += 1
                        For column = 1 To reader.FieldCount
                            Dim value = reader.GetValue(column - 1)
                            If value IsNot Nothing AndAlso Not TypeOf value Is DBNull Then sheet.SetCell(row, column, value)
                        Next
                    End While
                Loop While reader.NextResult()
            End Using
            _items.Add(book)
            Return book
        End Function

        ''' <summary>Closes every open workbook.</summary>
        Public Sub Close()
            _items.Clear()
        End Sub

        Friend Sub Remove(book As Workbook)
            _items.Remove(book)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.ToList().GetEnumerator()
        End Function
    End Class

End Namespace
