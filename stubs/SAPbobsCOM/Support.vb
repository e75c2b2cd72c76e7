' Stand-in (test double) for SAP Business One's DI API (SAPbobsCOM): internal helpers shared by the
' business objects (not part of the SDK): empty date, access to the company
' database through the SQL Server stand-in's engine, and the row keeping of child collections such
' as Document_Lines.
Imports System.Reflection
Imports SqlServerStandIn

Namespace SAPbobsCOM

    Friend Module StandIn
        ''' <summary>The DI API's value for an empty date.</summary>
        Friend ReadOnly EmptyDate As New Date(1899, 12, 30)

        ''' <summary>The value a field of this type shows for NULL (or when there is no current row).</summary>
        Friend Function TypedDefault(type As BoFieldTypes) As Object
            Select Case type
                Case BoFieldTypes.db_Numeric : Return 0
                Case BoFieldTypes.db_Float : Return 0.0R
                Case BoFieldTypes.db_Date : Return EmptyDate
                Case Else : Return ""
            End Select
        End Function
    End Module

    ''' <summary>
    ''' The company database as the business objects reach it: statements with @name parameters
    ''' (given as name, value pairs) run in the company's transaction.
    ''' </summary>
    Friend Module Db
        Friend Function Run(company As Company, tsql As String, ParamArray nameValues() As Object) As EngineResult
            Dim parameters As New Dictionary(Of String, Object)
            For i As Integer = 0 To nameValues.Length - 2 Step 2
                parameters(CStr(nameValues(i))) = If(nameValues(i + 1), DBNull.Value)
            Next
            Return Engine.Instance.Execute(tsql, parameters, company)
        End Function

        ''' <summary>The rows of the statement's first result set.</summary>
        Friend Function Rows(company As Company, tsql As String, ParamArray nameValues() As Object) As ResultSet
            Dim result = Run(company, tsql, nameValues)
            If result.Sets.Count = 0 Then Return New ResultSet()
            Return result.Sets(0)
        End Function

        ''' <summary>The first value of the first row; Nothing for no row or NULL.</summary>
        Friend Function Scalar(company As Company, tsql As String, ParamArray nameValues() As Object) As Object
            Dim value = Run(company, tsql, nameValues).Scalar
            If TypeOf value Is DBNull Then Return Nothing
            Return value
        End Function

        ''' <summary>The DI field type that shows values of this .NET type.</summary>
        Friend Function FieldType(type As Type) As BoFieldTypes
            If type Is GetType(Integer) OrElse type Is GetType(Long) Then Return BoFieldTypes.db_Numeric
            If type Is GetType(Double) OrElse type Is GetType(Decimal) Then Return BoFieldTypes.db_Float
            If type Is GetType(Date) Then Return BoFieldTypes.db_Date
            Return BoFieldTypes.db_Alpha
        End Function
    End Module

    ''' <summary>
    ''' Rows of a DI child collection (Document_Lines, Items_Prices, ...). As in the DI API the
    ''' collection object itself shows the current row: its writable fields (the auto-properties'
    ''' backing fields) hold that row, and this keeps a copy of every row. A new collection has one
    ''' blank row; Add appends a blank row and makes it current. A UserFields field gets a fresh,
    ''' empty UserFields in every new row.
    ''' </summary>
    Friend NotInheritable Class LineSet
        Private ReadOnly _owner As Object
        Private ReadOnly _fields As FieldInfo()
        Private ReadOnly _blank As Object()
        Private ReadOnly _rows As New List(Of Object())
        Private _current As Integer

        ''' <summary>Call at the end of the owner's constructor, when its fields hold a blank row.</summary>
        Friend Sub New(owner As Object)
            _owner = owner
            _fields = owner.GetType().GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).
                Where(Function(f) Not f.IsInitOnly).ToArray()
            _blank = Capture()
            _rows.Add(_blank)
            _current = 0
        End Sub

        Friend ReadOnly Property Count As Integer
            Get
                Return _rows.Count
            End Get
        End Property

        Friend Sub SetCurrentLine(lineNum As Integer)
            If lineNum < 0 OrElse lineNum >= _rows.Count Then
                Throw New ArgumentOutOfRangeException("LineNum", lineNum, String.Format("Line {0} does not exist; the collection has {1} line(s)", lineNum, _rows.Count))
            End If
            Save()
            _current = lineNum
            Restore(_rows(lineNum))
        End Sub

        Friend Sub Add()
            Save()
            Dim fresh = FreshBlank()
            _rows.Add(fresh)
            _current = _rows.Count - 1
            Restore(fresh)
        End Sub

        ''' <summary>Removes every row (Count 0) and leaves the owner showing a blank row.</summary>
        Friend Sub Clear()
            _rows.Clear()
            _current = 0
            Restore(FreshBlank())
        End Sub

        Private Sub Save()
            If _current < _rows.Count Then _rows(_current) = Capture()
        End Sub

        Private Function Capture() As Object()
            Return _fields.Select(Function(f) f.GetValue(_owner)).ToArray()
        End Function

        Private Sub Restore(values As Object())
            For i As Integer = 0 To _fields.Length - 1
                _fields(i).SetValue(_owner, values(i))
            Next
        End Sub

        Private Function FreshBlank() As Object()
            Return _blank.Select(Function(v) If(TypeOf v Is UserFields, DirectCast(v, UserFields).Blank(), v)).ToArray()
        End Function
    End Class

End Namespace
