' Stand-in (test double) for SAP Business One's DI API (SAPbobsCOM): internal helper (not part of the
' SDK) that moves a business object's properties to and from one row of its SAP table.
Imports System.Reflection
Imports SqlServerStandIn

Namespace SAPbobsCOM

    ''' <summary>
    ''' Maps named properties of a business object (or of the current line of a child collection) to
    ''' the columns of one table. BoYesNoEnum is stored as 'Y'/'N'; other enums go through the map's
    ''' character codes (e.g. BoCardTypes: "C", "S", "L") or, without codes, as their number. The
    ''' object's UserFields, if it has one, map to the row's U_ columns.
    ''' </summary>
    Friend NotInheritable Class RowMap
        Friend ReadOnly Table As String
        Friend ReadOnly Keys As String()
        Private ReadOnly _columns As New List(Of KeyValuePair(Of String, String))
        Private ReadOnly _codes As New Dictionary(Of Type, String())

        ''' <param name="keys">The key columns; each must also be mapped to a property.</param>
        ''' <param name="propertyColumnPairs">"Property", "Column", "Property", "Column", ...</param>
        Friend Sub New(table As String, keys As String(), ParamArray propertyColumnPairs() As String)
            Me.Table = table
            Me.Keys = keys
            For i As Integer = 0 To propertyColumnPairs.Length - 2 Step 2
                _columns.Add(New KeyValuePair(Of String, String)(propertyColumnPairs(i), propertyColumnPairs(i + 1)))
            Next
        End Sub

        ''' <summary>Stores values of an enum as these codes, by the enum's numeric value.</summary>
        Friend Function WithCodes(enumType As Type, ParamArray codes() As String) As RowMap
            _codes(enumType) = codes
            Return Me
        End Function

        ''' <summary>Reads the row with these key values into target; False when there is none.</summary>
        Friend Function Load(company As Company, target As Object, ParamArray keyValues() As Object) As Boolean
            Dim rows = Db.Rows(company, "Select * From [" & Table & "] Where " & KeyCondition(), KeyParameters(keyValues))
            If rows.Rows.Count = 0 Then Return False
            Fill(target, rows.Columns, rows.Rows(0))
            Return True
        End Function

        ''' <summary>Sets target's mapped properties and user fields from one row of a result.</summary>
        Friend Sub Fill(target As Object, columns As IList(Of String), row As Object())
            For Each pair In _columns
                Dim index = IndexOf(columns, pair.Value)
                If index >= 0 Then SetProperty(target, pair.Key, row(index))
            Next
            Dim userFields = TryCast(GetProperty(target, "UserFields"), UserFields)
            If userFields Is Nothing Then Return
            For i As Integer = 0 To columns.Count - 1
                If columns(i).StartsWith("U_", StringComparison.OrdinalIgnoreCase) Then
                    userFields.Fields.Item(columns(i)).Value = If(TypeOf row(i) Is DBNull, Nothing, row(i))
                End If
            Next
        End Sub

        Friend Function Exists(company As Company, ParamArray keyValues() As Object) As Boolean
            Return Db.Scalar(company, "Select Count(*) From [" & Table & "] Where " & KeyCondition(), KeyParameters(keyValues)) > 0
        End Function

        ''' <summary>Inserts source as a new row (mapped columns and user fields set on it).</summary>
        Friend Sub Insert(company As Company, source As Object)
            Dim values = ColumnValues(source)
            Db.Run(company, String.Format("Insert Into [{0}] ({1}) Values ({2})", Table,
                String.Join(", ", values.Keys.Select(Function(c) "[" & c & "]")), String.Join(", ", values.Keys.Select(Function(c) "@" & c))),
                Parameters(values))
        End Sub

        ''' <summary>Writes source's mapped columns and user fields to the row with its key, or with the key values given (those it was read with).</summary>
        Friend Sub Update(company As Company, source As Object, ParamArray keyValues() As Object)
            Dim values = ColumnValues(source)
            If keyValues.Length = 0 Then keyValues = Keys.Select(Function(k) values(k)).ToArray()
            Db.Run(company, String.Format("Update [{0}] Set {1} Where {2}", Table, String.Join(", ", values.Keys.Select(Function(c) "[" & c & "] = @" & c)),
                String.Join(" and ", Keys.Select(Function(k) "[" & k & "] = @old" & k))), Parameters(values).Concat(Keys.SelectMany(Function(k, i) New Object() {"@old" & k, keyValues(i)})).ToArray())
        End Sub

        Friend Sub Delete(company As Company, ParamArray keyValues() As Object)
            Db.Run(company, "Delete From [" & Table & "] Where " & KeyCondition(), KeyParameters(keyValues))
        End Sub

        Private Function ColumnValues(source As Object) As Dictionary(Of String, Object)
            Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each pair In _columns
                values(pair.Value) = ToColumn(GetProperty(source, pair.Key))
            Next
            Dim userFields = TryCast(GetProperty(source, "UserFields"), UserFields)
            If userFields IsNot Nothing Then
                For i As Integer = 0 To userFields.Fields.Count - 1
                    Dim field = userFields.Fields.Item(i)
                    values(field.Name) = ToColumn(field.Value)
                Next
            End If
            Return values
        End Function

        Private Function KeyCondition() As String
            Return String.Join(" and ", Keys.Select(Function(k) "[" & k & "] = @" & k))
        End Function

        Private Function KeyParameters(keyValues As Object()) As Object()
            Return Keys.SelectMany(Function(k, i) New Object() {"@" & k, keyValues(i)}).ToArray()
        End Function

        Private Shared Function Parameters(values As Dictionary(Of String, Object)) As Object()
            Return values.SelectMany(Function(p) New Object() {"@" & p.Key, p.Value}).ToArray()
        End Function

        Private Shared Function IndexOf(columns As IList(Of String), name As String) As Integer
            For i As Integer = 0 To columns.Count - 1
                If String.Equals(columns(i), name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function

        Private Function ToColumn(value As Object) As Object
            If value Is Nothing Then Return DBNull.Value
            If TypeOf value Is BoYesNoEnum Then Return If(CType(value, BoYesNoEnum) = BoYesNoEnum.tYES, "Y", "N")
            If value.GetType().IsEnum Then
                Dim codes As String() = Nothing
                If _codes.TryGetValue(value.GetType(), codes) Then Return codes(CInt(value))
                Return CInt(value)
            End If
            If TypeOf value Is Date AndAlso CDate(value) = EmptyDate Then Return DBNull.Value
            Return value
        End Function

        Private Function FromColumn(value As Object, type As Type) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then
                If type Is GetType(String) Then Return ""
                If type Is GetType(Date) Then Return EmptyDate
                Return Activator.CreateInstance(type)
            End If
            If type Is GetType(BoYesNoEnum) Then Return If(CStr(value) = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO)
            If type.IsEnum Then
                Dim codes As String() = Nothing
                If _codes.TryGetValue(type, codes) Then Return [Enum].ToObject(type, Array.IndexOf(codes, CStr(value)))
                Return [Enum].ToObject(type, CInt(value))
            End If
            Return Convert.ChangeType(value, type, Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Shared Function GetProperty(target As Object, name As String) As Object
            Dim info = target.GetType().GetProperty(name)
            If info Is Nothing Then Return Nothing
            Return info.GetValue(target, Nothing)
        End Function

        Private Sub SetProperty(target As Object, name As String, value As Object)
            Dim info = target.GetType().GetProperty(name)
            info.SetValue(target, FromColumn(value, info.PropertyType), Nothing)
        End Sub
    End Class

End Namespace
