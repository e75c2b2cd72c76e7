' Stand-in (test double) for SAP Business One's DI API (SAPbobsCOM): raw data access (Recordset with
' its Fields and Field, the SBObob bridge) and UserFields, the user-defined fields of an object.
Namespace SAPbobsCOM

    ''' <summary>
    ''' Result of a query: Fields show the current row; NULL values read as the field type's default
    ''' ("" / 0 / 0.0 / 1899-12-30), and so do all fields when there is no current row.
    ''' </summary>
    Public Class Recordset
        Friend ReadOnly Owner As Company
        Private _fields As Fields
        Private _types As BoFieldTypes()
        Private _rows As List(Of Object())
        Private _position As Integer

        Friend Sub New(owner As Company)
            Me.Owner = owner
            SetResult(New String() {}, New BoFieldTypes() {}, New List(Of Object()))
        End Sub

        ''' <summary>
        ''' Runs the statement on the company database and shows its first result set; a failure sets
        ''' the company's last error and throws, as the DI API does.
        ''' </summary>
        Public Sub DoQuery(QueryStr As String)
            Dim result As SqlServerStandIn.ResultSet
            Try
                result = Db.Rows(Owner, QueryStr)
            Catch ex As SqlServerStandIn.EngineException
                Owner.SetError(-ex.Number, ex.Message)
                Throw New Runtime.InteropServices.COMException(ex.Message, -ex.Number)
            End Try
            Owner.ClearError()
            SetResult(result.Columns, result.Types.Select(AddressOf FieldType).ToList(), result.Rows)
        End Sub

        Public ReadOnly Property BoF As Boolean
            Get
                Return _position = 0
            End Get
        End Property

        Public Sub MoveFirst()
            _position = 0
        End Sub

        Public ReadOnly Property Fields As Fields
            Get
                Return _fields
            End Get
        End Property

        Public ReadOnly Property RecordCount As Integer
            Get
                Return _rows.Count
            End Get
        End Property

        Public ReadOnly Property EoF As Boolean
            Get
                Return _position >= _rows.Count
            End Get
        End Property

        Public Sub MoveNext()
            If _position < _rows.Count Then _position += 1
        End Sub

        ''' <summary>Loads a result (column names, their types, rows) and moves to its first row.</summary>
        Friend Sub SetResult(names As IList(Of String), types As IList(Of BoFieldTypes), rows As List(Of Object()))
            _types = types.ToArray()
            _rows = rows
            _position = 0
            _fields = New Fields(False)
            For i As Integer = 0 To names.Count - 1
                _fields.Append(New Field(names(i), _types(i), Me, i) With {.Description = names(i)}) ' a column's description is its name or alias
            Next
        End Sub

        Friend Function ValueAt(index As Integer) As Object
            Dim value As Object = Nothing
            If _position < _rows.Count Then value = _rows(_position)(index)
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return TypedDefault(_types(index))
            Return value
        End Function
    End Class

    ''' <summary>The fields of a Recordset row or of an object's UserFields.</summary>
    Public Class Fields
        Private ReadOnly _list As New List(Of Field)
        Private ReadOnly _byName As New Dictionary(Of String, Field)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _addOnUse As Boolean

        ''' <param name="addOnUse">True for UserFields: a name not seen yet makes a new field.</param>
        Friend Sub New(addOnUse As Boolean)
            _addOnUse = addOnUse
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property

        ''' <summary>A field by its position (from 0) or by its name (case-insensitive).</summary>
        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                If TypeOf Index Is String Then
                    Dim name = DirectCast(Index, String)
                    Dim found As Field = Nothing
                    If _byName.TryGetValue(name, found) Then Return found
                    If Not _addOnUse Then Throw New ArgumentException(String.Format("Field '{0}' does not exist", name), "Index")
                    Return Append(New Field(name, BoFieldTypes.db_Alpha, Nothing, 0))
                End If
                Dim position = CInt(Index)
                If position < 0 OrElse position >= _list.Count Then
                    Throw New ArgumentOutOfRangeException("Index", position, String.Format("Field {0} does not exist; there are {1} field(s)", position, _list.Count))
                End If
                Return _list(position)
            End Get
        End Property

        Friend Function Append(f As Field) As Field
            _list.Add(f)
            If Not _byName.ContainsKey(f.Name) Then _byName.Add(f.Name, f)
            Return f
        End Function
    End Class

    Public Class Field
        Private ReadOnly _source As Recordset
        Private ReadOnly _index As Integer
        Private _value As Object

        ''' <param name="source">The recordset whose current row holds the value; Nothing for a user field.</param>
        Friend Sub New(name As String, type As BoFieldTypes, source As Recordset, index As Integer)
            Me.Name = name
            Me.Type = type
            _source = source
            _index = index
        End Sub

        Public ReadOnly Property Name As String

        Public Property Description As String = ""

        Public ReadOnly Property Type As BoFieldTypes

        Public Property Value As Object
            Get
                If _source IsNot Nothing Then Return _source.ValueAt(_index)
                Return If(_value, TypedDefault(Type))
            End Get
            Set(value As Object)
                If _source IsNot Nothing Then Throw New NotSupportedException("The fields of a Recordset cannot be written")
                _value = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The user-defined fields (U_...) of a business object or line. For now any name is accepted and
    ''' holds the value set; checking names against CUFD comes with the database.
    ''' </summary>
    Public Class UserFields
        Friend Sub New()
        End Sub

        Public ReadOnly Property Fields As New Fields(True)

        ''' <summary>An empty UserFields for a new line.</summary>
        Friend Function Blank() As UserFields
            Return New UserFields()
        End Function
    End Class

    ''' <summary>The bridge object: quick queries that return a Recordset.</summary>
    Public Class SBObob
        Friend ReadOnly Owner As Company

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        ''' <summary>The keys (column ItemCode) of the items whose field PropName (a column of OITM) is equal, not equal or like Value.</summary>
        Public Function GetObjectKeyBySingleValue(ObjNum As BoObjectTypes, PropName As String, Value As String, Condition As BoQueryConditions) As Recordset
            If ObjNum <> BoObjectTypes.oItems Then Throw New NotSupportedException(String.Format("stand-in: GetObjectKeyBySingleValue of object type {0} is not supported", CInt(ObjNum)))
            Dim result As New Recordset(Owner)
            result.DoQuery(String.Format("Select ItemCode From OITM Where [{0}] {1} N'{2}'", PropName, {"=", "<>", "Like"}(Condition), Value.Replace("'", "''")))
            Return result
        End Function

        ''' <summary>One field, CurrencyRate: the currency's rate on the date (ORTT), 0 when there is none, as the SDK help says.</summary>
        Public Function GetCurrencyRate(Currency As String, [Date] As Date) As Recordset
            Dim rate = Db.Rows(Owner, "Select IsNull((Select Rate From ORTT Where Currency = @c and RateDate = @d), 0) As CurrencyRate", "@c", Currency, "@d", [Date].Date)
            Dim result As New Recordset(Owner)
            result.SetResult(rate.Columns, {BoFieldTypes.db_Float}, rate.Rows)
            Return result
        End Function

        ''' <summary>Sets the currency's rate on the date (ORTT).</summary>
        Public Sub SetCurrencyRate(Currency As String, RateDate As Date, Rate As Double, Optional UserCurrency As Boolean = False)
            Db.Run(Owner, "Delete From ORTT Where Currency = @c and RateDate = @d; Insert Into ORTT (RateDate, Currency, Rate) Values (@d, @c, @r)",
                "@c", Currency, "@d", RateDate.Date, "@r", Rate)
        End Sub
    End Class

End Namespace
