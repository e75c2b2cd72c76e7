' Stand-in for SAP Business One's UI API (test double): the controls an item or a matrix cell holds
' (EditText, ComboBox, CheckBox, Button, StaticText, Folder, LinkedButton), their data binding
' (DataBind) and valid values (ValidValues, ValidValue), held in memory.
Namespace SAPbouiCOM

    ''' <summary>Where an item or matrix column takes its value from.</summary>
    Public Class DataBind
        Private _bound As Boolean
        Private _tableName As String
        Private _alias As String

        Friend Sub New()
        End Sub

        Public ReadOnly Property DataBound As Boolean
            Get
                Return _bound
            End Get
        End Property

        ''' <summary>The DBDataSource's table; Nothing when bound to a user data source or unbound.</summary>
        Public ReadOnly Property TableName As String
            Get
                Return _tableName
            End Get
        End Property

        ''' <summary>The field of the table, or the unique ID of the user data source.</summary>
        Public ReadOnly Property [Alias] As String
            Get
                Return _alias
            End Get
        End Property

        ''' <summary>Binds to a DBDataSource field (TableName, Alias) or a user data source ("", UID).</summary>
        Public Sub SetBound(Bound As Boolean, Optional TableName As String = "", Optional [Alias] As String = "")
            _bound = Bound
            If Bound Then
                _tableName = If(String.IsNullOrEmpty(TableName), Nothing, TableName)
                _alias = [Alias]
            Else
                _tableName = Nothing
                _alias = Nothing
            End If
        End Sub

        ''' <summary>Reads the bound value from the form's data sources; False when there is none.</summary>
        Friend Function TryRead(form As Form, ByRef value As String) As Boolean
            If Not _bound OrElse form Is Nothing Then Return False
            If _tableName Is Nothing Then
                Dim uds = form.DataSources.UserDataSources.Find(_alias)
                If uds Is Nothing Then Return False
                value = uds.ValueEx
            Else
                Dim ds = form.DataSources.DBDataSources.Find(_tableName)
                If ds Is Nothing OrElse ds.Size = 0 Then Return False
                value = ds.GetValue(_alias, ds.Offset)
            End If
            Return True
        End Function

        ''' <summary>Writes the value to the bound data source; False when there is none.</summary>
        Friend Function TryWrite(form As Form, value As String) As Boolean
            If Not _bound OrElse form Is Nothing Then Return False
            If _tableName Is Nothing Then
                Dim uds = form.DataSources.UserDataSources.Find(_alias)
                If uds Is Nothing Then Return False
                uds.ValueEx = value
            Else
                Dim ds = form.DataSources.DBDataSources.Find(_tableName)
                If ds Is Nothing Then Return False
                If ds.Size = 0 Then ds.InsertRecord(0)
                ds.SetValue(_alias, ds.Offset, value)
            End If
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Where a control keeps its value: an item's control in its bound data source (or in itself
    ''' when unbound), a matrix cell's control in the matrix row.
    ''' </summary>
    Friend Class ValueSlot
        Private ReadOnly _item As Item
        Private ReadOnly _column As Column
        Private ReadOnly _row As Integer
        Private ReadOnly _dataBind As DataBind
        Private _own As String = ""

        ''' <summary>The slot of an item's control.</summary>
        Friend Sub New(item As Item)
            _item = item
            _dataBind = New DataBind()
        End Sub

        ''' <summary>The slot of a matrix cell (row 1-based).</summary>
        Friend Sub New(column As Column, row As Integer)
            _column = column
            _row = row
            _item = column.Matrix.Item
            _dataBind = column.DataBind
        End Sub

        Friend ReadOnly Property Item As Item
            Get
                Return _item
            End Get
        End Property

        Friend ReadOnly Property Column As Column
            Get
                Return _column
            End Get
        End Property

        Friend ReadOnly Property Row As Integer
            Get
                Return _row
            End Get
        End Property

        Friend ReadOnly Property DataBind As DataBind
            Get
                Return _dataBind
            End Get
        End Property

        Private ReadOnly Property Form As Form
            Get
                Return If(_item Is Nothing, Nothing, _item.Form)
            End Get
        End Property

        Friend Property Value As String
            Get
                If _column IsNot Nothing Then Return _column.Matrix.GetCellValue(_column.UniqueID, _row)
                Dim bound As String = Nothing
                If _dataBind.TryRead(Form, bound) Then Return bound
                Return _own
            End Get
            Set(value As String)
                If value Is Nothing Then value = ""
                If _column IsNot Nothing Then
                    _column.Matrix.SetCellValue(_column.UniqueID, _row, value)
                    Return
                End If
                If Not _dataBind.TryWrite(Form, value) Then _own = value
            End Set
        End Property

        ''' <summary>Raises an item event before and after the action, for this item or cell.</summary>
        Friend Function Perform(eventType As BoEventTypes, action As System.Action, Optional itemChanged As Boolean = False) As Boolean
            If Form Is Nothing Then
                If action IsNot Nothing Then action()
                Return True
            End If
            If _column IsNot Nothing Then
                Return Form.App.PerformItemAction(Form, eventType, _item.UniqueID, action, _column.UniqueID, _row, itemChanged)
            End If
            Return Form.App.PerformItemAction(Form, eventType, _item.UniqueID, action, "", -1, itemChanged)
        End Function
    End Class

    ''' <summary>A text box.</summary>
    Public Class EditText
        Private ReadOnly _slot As ValueSlot

        Friend Sub New(item As Item)
            _slot = New ValueSlot(item)
        End Sub

        Friend Sub New(slot As ValueSlot)
            _slot = slot
        End Sub

        ''' <summary>Setting the value enters it as a user would: et_VALIDATE before and after.</summary>
        Public Property Value As String
            Get
                Return _slot.Value
            End Get
            Set(value As String)
                _slot.Perform(BoEventTypes.et_VALIDATE, Sub() _slot.Value = value, itemChanged:=If(value, "") <> _slot.Value)
            End Set
        End Property

        ''' <summary>The text shown (the same as Value here).</summary>
        Public Property [String] As String
            Get
                Return _slot.Value
            End Get
            Set(value As String)
                _slot.Value = value
            End Set
        End Property

        Public ReadOnly Property DataBind As DataBind
            Get
                Return _slot.DataBind
            End Get
        End Property

        Public Property ChooseFromListUID As String = ""
        Public Property ChooseFromListAlias As String = ""
    End Class

    ''' <summary>A drop-down list of valid values.</summary>
    Public Class ComboBox
        Private ReadOnly _slot As ValueSlot
        Private ReadOnly _validValues As ValidValues

        Friend Sub New(item As Item)
            _slot = New ValueSlot(item)
            _validValues = New ValidValues()
        End Sub

        Friend Sub New(slot As ValueSlot, validValues As ValidValues)
            _slot = slot
            _validValues = validValues
        End Sub

        Public ReadOnly Property ValidValues As ValidValues
            Get
                Return _validValues
            End Get
        End Property

        Public ReadOnly Property DataBind As DataBind
            Get
                Return _slot.DataBind
            End Get
        End Property

        ''' <summary>The selected value as a string ("" when nothing is selected).</summary>
        Public ReadOnly Property Value As String
            Get
                Return _slot.Value
            End Get
        End Property

        ''' <summary>The selected valid value; Nothing when nothing is selected.</summary>
        Public ReadOnly Property Selected As ValidValue
            Get
                Return _validValues.Find(_slot.Value)
            End Get
        End Property

        ''' <summary>
        ''' Selects a valid value by value (then by description), by description (then by value) or
        ''' by 0-based index, and raises et_COMBO_SELECT before and after.
        ''' </summary>
        Public Sub [Select](Index As Object, Optional SearchKey As BoSearchKey = BoSearchKey.psk_ByValue)
            Dim chosen = _validValues.Lookup(Index, SearchKey)
            If chosen Is Nothing Then Throw Host.Fail("ComboBox - Value not found (" & CStr(Index) & ")")
            _slot.Perform(BoEventTypes.et_COMBO_SELECT, Sub() _slot.Value = chosen.Value, itemChanged:=True)
        End Sub
    End Class

    ''' <summary>A check box; Checked stands for ValOn, unchecked for ValOff in the bound data.</summary>
    Public Class CheckBox
        Private ReadOnly _slot As ValueSlot

        Friend Sub New(item As Item)
            _slot = New ValueSlot(item)
        End Sub

        Friend Sub New(slot As ValueSlot)
            _slot = slot
        End Sub

        Public Property Caption As String = ""
        Public Property ValOn As String = "Y"
        Public Property ValOff As String = "N"

        Public Property Checked As Boolean
            Get
                Return _slot.Value = ValOn
            End Get
            Set(value As Boolean)
                _slot.Value = If(value, ValOn, ValOff)
            End Set
        End Property

        Public ReadOnly Property DataBind As DataBind
            Get
                Return _slot.DataBind
            End Get
        End Property
    End Class

    Public Class Button
        Friend Sub New(item As Item)
        End Sub

        Public Property Caption As String = ""
    End Class

    ''' <summary>A label.</summary>
    Public Class StaticText
        Friend Sub New(item As Item)
        End Sub

        Public Property Caption As String = ""
    End Class

    ''' <summary>A tab; selecting it gives its data source the value ValOn.</summary>
    Public Class Folder
        Private ReadOnly _item As Item
        Private ReadOnly _slot As ValueSlot
        Private _selected As Boolean

        Friend Sub New(item As Item)
            _item = item
            _slot = New ValueSlot(item)
        End Sub

        Public Property Caption As String = ""
        Public Property ValOn As String = ""
        Public Property ValOff As String = ""

        Public ReadOnly Property Selected As Boolean
            Get
                Return _selected
            End Get
        End Property

        Public ReadOnly Property DataBind As DataBind
            Get
                Return _slot.DataBind
            End Get
        End Property

        ''' <summary>Selects the tab as a click would (et_ITEM_PRESSED before and after).</summary>
        Public Sub [Select]()
            _slot.Perform(BoEventTypes.et_ITEM_PRESSED, AddressOf SelectInGroup)
        End Sub

        ''' <summary>Selects this tab and unselects the form's other tabs.</summary>
        Friend Sub SelectInGroup()
            For Each other As Item In _item.Form.Items
                If TypeOf other.Specific Is Folder Then DirectCast(other.Specific, Folder)._selected = False
            Next
            _selected = True
            If ValOn <> "" Then _slot.Value = ValOn
        End Sub
    End Class

    ''' <summary>The arrow that opens the object an item refers to.</summary>
    Public Class LinkedButton
        Friend Sub New(item As Item)
        End Sub

        Public Property LinkedObject As BoLinkedObject = BoLinkedObject.lf_None
        ''' <summary>The object type as a string (e.g. a user-defined object's code).</summary>
        Public Property LinkedObjectType As String = ""
    End Class

    ''' <summary>The valid values of a combo box, a matrix column or a grid combo box column.</summary>
    Public Class ValidValues
        Implements IEnumerable

        Private ReadOnly _values As New List(Of ValidValue)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _values.Count
            End Get
        End Property

        ''' <summary>Adds a value; the value must not be there yet.</summary>
        Public Function Add(Value As String, Description As String) As ValidValue
            If Value Is Nothing Then Value = ""
            If Find(Value) IsNot Nothing Then Throw Host.Fail("ValidValues - Value already exists (" & Value & ")")
            Dim added As New ValidValue(Value, If(Description, ""))
            _values.Add(added)
            Return added
        End Function

        ''' <summary>Removes a value found by 0-based index (default), value or description.</summary>
        Public Sub Remove(Index As Object, Optional SearchKey As BoSearchKey = BoSearchKey.psk_Index)
            Dim found = Lookup(Index, SearchKey)
            If found Is Nothing Then Throw Host.Fail("ValidValues - Value not found (" & CStr(Index) & ")")
            _values.Remove(found)
        End Sub

        ''' <summary>A valid value by 0-based index or by value.</summary>
        Public Function Item(Index As Object) As ValidValue
            If Host.IsName(Index) Then
                Dim found = Find(CStr(Index))
                If found Is Nothing Then Throw Host.Fail("ValidValues - Value not found (" & CStr(Index) & ")")
                Return found
            End If
            Return Host.ByIndex(_values, Index, "ValidValues")
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _values.GetEnumerator()
        End Function

        Friend Function Find(value As String) As ValidValue
            Return _values.Find(Function(v) v.Value = value)
        End Function

        ''' <summary>The value a search finds: by value falls back to description and back.</summary>
        Friend Function Lookup(index As Object, searchKey As BoSearchKey) As ValidValue
            If searchKey = BoSearchKey.psk_Index Then
                Dim i As Integer
                If Integer.TryParse(CStr(index), i) AndAlso i >= 0 AndAlso i < _values.Count Then Return _values(i)
                Return Nothing
            End If
            Dim key = CStr(index)
            Dim byValue = _values.Find(Function(v) v.Value = key)
            Dim byDescription = _values.Find(Function(v) v.Description = key)
            If searchKey = BoSearchKey.psk_ByDescription Then Return If(byDescription, byValue)
            Return If(byValue, byDescription)
        End Function

        Friend Sub Clear()
            _values.Clear()
        End Sub
    End Class

    Public Class ValidValue
        Private ReadOnly _value As String
        Private ReadOnly _description As String

        Friend Sub New(value As String, description As String)
            _value = value
            _description = description
        End Sub

        Public ReadOnly Property Value As String
            Get
                Return _value
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return _description
            End Get
        End Property
    End Class

End Namespace
