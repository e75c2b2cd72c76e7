' Stand-in for SAP Business One's UI API (test double): a form (Form) with its items (Items, Item),
' business object, choose-from-lists and conditions (Conditions, Condition), held in memory; its
' "1" finds a record on the company database and writes an update back.
Namespace SAPbouiCOM

    ''' <summary>A form of the client.</summary>
    Public Class Form
        ' Stand-in frame around the client area, in pixels.
        Private Const FrameWidth As Integer = 16
        Private Const FrameHeight As Integer = 38

        Private ReadOnly _app As Application
        Private ReadOnly _uniqueID As String
        Private ReadOnly _typeEx As String
        Private ReadOnly _isSystem As Boolean
        Private ReadOnly _items As Items
        Private ReadOnly _dataSources As New DataSource()
        Private ReadOnly _chooseFromLists As New ChooseFromListCollection()
        Private ReadOnly _businessObject As New BusinessObject()
        Private ReadOnly _disabledMenus As New HashSet(Of String)
        Private _freezeCount As Integer

        Friend Sub New(app As Application, uniqueID As String, typeEx As String, Optional isSystem As Boolean = False)
            _app = app
            _uniqueID = uniqueID
            _typeEx = typeEx
            _isSystem = isSystem
            _items = New Items(Me)
        End Sub

        Friend ReadOnly Property App As Application
            Get
                Return _app
            End Get
        End Property

        Public ReadOnly Property UniqueID As String
            Get
                Return _uniqueID
            End Get
        End Property

        Public ReadOnly Property TypeEx As String
            Get
                Return _typeEx
            End Get
        End Property

        ''' <summary>Which open instance of its form type this form is (1-based).</summary>
        Public Property TypeCount As Integer
            Get
                Return _typeCount
            End Get
            Friend Set(value As Integer)
                _typeCount = value
            End Set
        End Property
        Private _typeCount As Integer = 1

        Public ReadOnly Property IsSystem As Boolean
            Get
                Return _isSystem
            End Get
        End Property

        Public Property Title As String = ""
        Public Property Visible As Boolean
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer = 400
        Public Property Height As Integer = 300
        ''' <summary>The form's mode; find mode starts from empty DB data sources.</summary>
        Public Property Mode As BoFormMode
            Get
                Return _mode
            End Get
            Set(value As BoFormMode)
                If value = BoFormMode.fm_FIND_MODE Then
                    For Each ds As DBDataSource In _dataSources.DBDataSources
                        ds.Clear()
                    Next
                End If
                _mode = value
            End Set
        End Property
        Private _mode As BoFormMode = BoFormMode.fm_OK_MODE
        ''' <summary>A mask of BoAutoFormMode values.</summary>
        Public Property SupportedModes As Integer = BoAutoFormMode.afm_All
        Public Property PaneLevel As Integer

        Public Property ClientWidth As Integer
            Get
                Return Width - FrameWidth
            End Get
            Set(value As Integer)
                Width = value + FrameWidth
            End Set
        End Property

        Public Property ClientHeight As Integer
            Get
                Return Height - FrameHeight
            End Get
            Set(value As Integer)
                Height = value + FrameHeight
            End Set
        End Property

        Public ReadOnly Property Items As Items
            Get
                Return _items
            End Get
        End Property

        Public ReadOnly Property DataSources As DataSource
            Get
                Return _dataSources
            End Get
        End Property

        Public ReadOnly Property ChooseFromLists As ChooseFromListCollection
            Get
                Return _chooseFromLists
            End Get
        End Property

        Public ReadOnly Property BusinessObject As BusinessObject
            Get
                Return _businessObject
            End Get
        End Property

        ''' <summary>Stops (True) or resumes (False) drawing; calls nest.</summary>
        Public Sub Freeze(newVal As Boolean)
            If newVal Then
                _freezeCount += 1
            ElseIf _freezeCount > 0 Then
                _freezeCount -= 1
            End If
        End Sub

        Friend ReadOnly Property Frozen As Boolean
            Get
                Return _freezeCount > 0
            End Get
        End Property

        ''' <summary>Redraws the form (nothing to do in memory).</summary>
        Public Sub Update()
        End Sub

        Public Sub EnableMenu(MenuUID As String, EnableFlag As Boolean)
            If EnableFlag Then _disabledMenus.Remove(MenuUID) Else _disabledMenus.Add(MenuUID)
        End Sub

        Friend Function MenuEnabled(menuUID As String) As Boolean
            Return Not _disabledMenus.Contains(menuUID)
        End Function

        ''' <summary>
        ''' Closes the form: et_FORM_CLOSE before (a handler may cancel) and after, then
        ''' et_FORM_UNLOAD before, the form leaves Application.Forms, et_FORM_UNLOAD after.
        ''' </summary>
        Public Sub Close()
            If Not _app.PerformItemAction(Me, BoEventTypes.et_FORM_CLOSE, "", Nothing) Then Return
            _app.PerformItemAction(Me, BoEventTypes.et_FORM_UNLOAD, "", Sub() _app.Forms.Remove(Me))
        End Sub

        ''' <summary>
        ''' The unique ID of the item with the focus ("" for none). Setting it moves the focus as a
        ''' user does (Tab or a click): the item that had it gets et_LOST_FOCUS, an after event only
        ''' as in the client.
        ''' </summary>
        Public Property ActiveItem As String
            Get
                Return _activeItem
            End Get
            Set(value As String)
                Dim left = _activeItem
                _activeItem = _items.Item(value).UniqueID
                If left <> "" AndAlso left <> value Then _app.RaiseItemEvent(Me, BoEventTypes.et_LOST_FOCUS, False, left)
            End Set
        End Property
        Private _activeItem As String = ""

        ''' <summary>Gives the form the focus.</summary>
        Public Sub [Select]()
            _app.Forms.Activate(Me)
        End Sub

        ''' <summary>
        ''' What "1" does on a business object's form. In find mode: the table of the first DB data
        ''' source is searched for the values entered in it; the first record found, with the
        ''' records of the other DB data sources whose tables have its key (its first field),
        ''' shows in OK mode and in the bound matrices. In add or update mode: et_FORM_DATA_ADD or
        ''' _UPDATE before and after; an update writes the first DB data source's record back to
        ''' its table (by its key) and leaves the form in OK mode.
        ''' </summary>
        Friend Sub SaveRecord()
            Dim header = If(_dataSources.DBDataSources.Count = 0, Nothing, _dataSources.DBDataSources.Item(0))
            If Mode = BoFormMode.fm_FIND_MODE AndAlso header IsNot Nothing Then
                Dim entered = header.Fields.Cast(Of Field).Where(Function(f) header.Size > 0 AndAlso header.GetValue(f.Name, 0) <> "")
                header.Query(Conditions.Equal(entered.SelectMany(Function(f) {f.Name, header.GetValue(f.Name, 0)}).ToArray()))
                If header.Size = 0 Then
                    _app.StatusBar.SetText("No matching records found")
                    Return
                End If
                Dim key = header.Fields.Item(0).Name
                For Each ds As DBDataSource In _dataSources.DBDataSources
                    If ds IsNot header AndAlso Host.Run("Select * From [" & ds.TableName & "] Where 0 = 1").Columns.Contains(key, StringComparer.OrdinalIgnoreCase) Then
                        ds.Query(Conditions.Equal(key, header.GetValue(key, 0)))
                    End If
                Next
                For Each it As Item In _items
                    If TypeOf it.Specific Is Matrix Then DirectCast(it.Specific, Matrix).LoadFromDataSource()
                Next
                Mode = BoFormMode.fm_OK_MODE
            End If
            If _businessObject.Type = "" OrElse (Mode <> BoFormMode.fm_ADD_MODE AndAlso Mode <> BoFormMode.fm_UPDATE_MODE) Then Return
            Dim eventType = If(Mode = BoFormMode.fm_ADD_MODE, BoEventTypes.et_FORM_DATA_ADD, BoEventTypes.et_FORM_DATA_UPDATE)
            If Not _app.RaiseFormDataEvent(Me, eventType, True, "") Then Return
            If Mode = BoFormMode.fm_UPDATE_MODE AndAlso header IsNot Nothing AndAlso header.Size > 0 Then
                Dim values As New Dictionary(Of String, Object)
                For i = 0 To header.Fields.Count - 1
                    Dim value = header.GetValue(i, header.Offset)
                    values("@f" & i) = If(value = "", DBNull.Value, DataTable.Convert(value, header.Fields.Item(i).Type))
                Next
                Host.Run("Update [" & header.TableName & "] Set " & String.Join(", ", header.Fields.Cast(Of Field).Skip(1).Select(Function(f, i) "[" & f.Name & "] = @f" & (i + 1))) &
                         " Where [" & header.Fields.Item(0).Name & "] = @f0", values)
            End If
            _app.RaiseFormDataEvent(Me, eventType, False, "")
            If Mode = BoFormMode.fm_UPDATE_MODE Then Mode = BoFormMode.fm_OK_MODE
        End Sub
    End Class

    ''' <summary>The items of a form.</summary>
    Public Class Items
        Implements IEnumerable

        Private ReadOnly _form As Form
        Private ReadOnly _items As New List(Of Item)

        Friend Sub New(form As Form)
            _form = form
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        ''' <summary>Adds an item; its Specific is the control of the type asked for.</summary>
        Public Function Add(UniqueID As String, Type As BoFormItemTypes) As Item
            If String.IsNullOrEmpty(UniqueID) Then Throw Host.Fail("Item - Unique ID is missing")
            If _items.Exists(Function(i) i.UniqueID = UniqueID) Then Throw Host.Fail("Item - Already exists (" & UniqueID & ")")
            Dim added As New Item(_form, UniqueID, Type)
            _items.Add(added)
            Return added
        End Function

        ''' <summary>An item by its unique ID or 0-based index; throws when there is none.</summary>
        Public Function Item(Index As Object) As SAPbouiCOM.Item
            If Host.IsName(Index) Then
                Dim found = _items.Find(Function(i) i.UniqueID = CStr(Index))
                If found Is Nothing Then Throw Host.Fail("Item - Invalid item (" & CStr(Index) & ")")
                Return found
            End If
            Return Host.ByIndex(_items, Index, "Item")
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    ''' <summary>An item of a form; Specific is its control (EditText, Matrix, Grid, ...).</summary>
    Public Class Item
        Private ReadOnly _form As Form
        Private ReadOnly _uniqueID As String
        Private ReadOnly _type As BoFormItemTypes
        Private ReadOnly _specific As Object

        Friend Sub New(form As Form, uniqueID As String, type As BoFormItemTypes)
            _form = form
            _uniqueID = uniqueID
            _type = type
            Select Case type
                Case BoFormItemTypes.it_EDIT, BoFormItemTypes.it_EXTEDIT
                    _specific = New EditText(Me)
                Case BoFormItemTypes.it_COMBO_BOX
                    _specific = New ComboBox(Me)
                Case BoFormItemTypes.it_CHECK_BOX
                    _specific = New CheckBox(Me)
                Case BoFormItemTypes.it_BUTTON
                    _specific = New Button(Me)
                Case BoFormItemTypes.it_STATIC
                    _specific = New StaticText(Me)
                Case BoFormItemTypes.it_FOLDER
                    _specific = New Folder(Me)
                Case BoFormItemTypes.it_LINKED_BUTTON
                    _specific = New LinkedButton(Me)
                Case BoFormItemTypes.it_MATRIX
                    _specific = New Matrix(Me)
                Case BoFormItemTypes.it_GRID
                    _specific = New Grid(Me)
                Case Else
                    ' Rectangles, pictures, option buttons, ...: not modelled yet.
                    _specific = Nothing
            End Select
        End Sub

        Friend ReadOnly Property Form As Form
            Get
                Return _form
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

        Public ReadOnly Property Specific As Object
            Get
                Return _specific
            End Get
        End Property

        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer = 80
        Public Property Height As Integer = 14
        Public Property Visible As Boolean = True
        Public Property Enabled As Boolean = True
        Public Property RightJustified As Boolean
        Public Property LinkTo As String = ""
        Public Property FromPane As Integer
        Public Property ToPane As Integer

        ''' <summary>Redraws the item (nothing to do in memory).</summary>
        Public Sub Update()
        End Sub

        ''' <summary>
        ''' Clicks the item as a user would: et_CLICK before and after; then for a button, folder,
        ''' check box or option button et_ITEM_PRESSED before, the press, and after. Each after
        ''' event is raised only when no before handler set BubbleEvent to False. Pressing "2"
        ''' (Cancel) then closes the form (Close).
        ''' </summary>
        Public Sub Click(Optional ClickType As BoCellClickType = BoCellClickType.ct_Regular)
            Dim app = _form.App
            app.Forms.Activate(_form)
            Select Case ClickType
                Case BoCellClickType.ct_Double
                    app.PerformItemAction(_form, BoEventTypes.et_DOUBLE_CLICK, _uniqueID, Nothing)
                Case BoCellClickType.ct_Linked
                    app.PerformItemAction(_form, BoEventTypes.et_MATRIX_LINK_PRESSED, _uniqueID, Nothing)
                Case BoCellClickType.ct_Right, BoCellClickType.ct_RightNoBlocking
                    If app.RaiseRightClickEvent(_form, True, _uniqueID) Then app.RaiseRightClickEvent(_form, False, _uniqueID)
                Case Else
                    If Not app.PerformItemAction(_form, BoEventTypes.et_CLICK, _uniqueID, Nothing) Then Return
                    Select Case _type
                        Case BoFormItemTypes.it_BUTTON, BoFormItemTypes.it_FOLDER, BoFormItemTypes.it_CHECK_BOX, BoFormItemTypes.it_OPTION_BUTTON
                            If app.PerformItemAction(_form, BoEventTypes.et_ITEM_PRESSED, _uniqueID, AddressOf Press) AndAlso _uniqueID = "2" AndAlso
                               app.Forms.Cast(Of Form).Contains(_form) Then _form.Close()
                    End Select
            End Select
        End Sub

        ''' <summary>What the client does for a press, on system forms also the item's own action.</summary>
        Friend Property OnPress As System.Action

        ''' <summary>What pressing does to the control itself.</summary>
        Private Sub Press()
            If _uniqueID = "1" Then _form.SaveRecord()
            If OnPress IsNot Nothing Then OnPress.Invoke()
            If TypeOf _specific Is Folder Then
                DirectCast(_specific, Folder).SelectInGroup()
            ElseIf TypeOf _specific Is CheckBox Then
                Dim box = DirectCast(_specific, CheckBox)
                box.Checked = Not box.Checked
            End If
        End Sub

        ''' <summary>
        ''' Stand-in only (what a user does; the UI API has no member for it): the user presses a
        ''' key (CharPressed, e.g. 40 for Down) on the item or on a matrix cell: et_KEY_DOWN before
        ''' and, unless a handler cancels, after.
        ''' </summary>
        Public Sub PressKey(CharPressed As Integer, Optional ColUID As String = "", Optional Row As Integer = -1)
            If _form.App.RaiseItemEvent(_form, BoEventTypes.et_KEY_DOWN, True, _uniqueID, ColUID, Row, charPressed:=CharPressed) Then
                _form.App.RaiseItemEvent(_form, BoEventTypes.et_KEY_DOWN, False, _uniqueID, ColUID, Row, charPressed:=CharPressed)
            End If
        End Sub

        ''' <summary>
        ''' Stand-in only (what a user does; the UI API has no member for it): the user opens the
        ''' choose-from-list of the edit text or matrix column (ColUID, Row) and picks the records
        ''' in Chosen (Nothing: cancels): et_CHOOSE_FROM_LIST before (nothing chosen yet) and,
        ''' unless a handler cancels, after with the choice.
        ''' </summary>
        Public Sub ChooseFromList(Chosen As DataTable, Optional ColUID As String = "", Optional Row As Integer = -1)
            Dim listUID As String = ""
            If TypeOf _specific Is EditText Then listUID = DirectCast(_specific, EditText).ChooseFromListUID
            If TypeOf _specific Is Matrix Then listUID = DirectCast(_specific, Matrix).Columns.Item(ColUID).ChooseFromListUID
            If _form.App.RaiseItemEvent(_form, BoEventTypes.et_CHOOSE_FROM_LIST, True, _uniqueID, ColUID, Row, chooseFromListUID:=listUID) Then
                _form.App.RaiseItemEvent(_form, BoEventTypes.et_CHOOSE_FROM_LIST, False, _uniqueID, ColUID, Row, chooseFromListUID:=listUID, selectedObjects:=Chosen)
            End If
        End Sub
    End Class

    ''' <summary>The business object (user-defined object) a form shows.</summary>
    Public Class BusinessObject
        Friend Sub New()
        End Sub

        ''' <summary>The object type, e.g. "2" or a user-defined object's code.</summary>
        Public Property Type As String
            Get
                Return _type
            End Get
            Friend Set(value As String)
                _type = value
            End Set
        End Property
        Private _type As String = ""

        ''' <summary>The key of the record shown, in XML.</summary>
        Public Property Key As String
            Get
                Return _key
            End Get
            Friend Set(value As String)
                _key = value
            End Set
        End Property
        Private _key As String = ""

        ''' <summary>The object's next number as ONNM keeps it (AutoKey); numbering series (NNM1) are not modelled.</summary>
        Public Function GetNextSerialNumber(Series As String, Optional ObjectType As String = "") As Integer
            Dim code = If(ObjectType = "", _type, ObjectType)
            Dim rows = Host.Run("Select AutoKey From ONNM Where ObjectCode = @o", New Dictionary(Of String, Object) From {{"@o", code}}).Rows
            If rows.Count = 0 Then Throw Host.Fail("BusinessObject - No numbering for object (" & code & ")")
            Return CInt(rows(0)(0))
        End Function
    End Class

    ''' <summary>The choose-from-lists of a form.</summary>
    Public Class ChooseFromListCollection
        Implements IEnumerable

        Private ReadOnly _lists As New List(Of ChooseFromList)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _lists.Count
            End Get
        End Property

        Public Function Item(Index As Object) As ChooseFromList
            If Host.IsName(Index) Then
                Dim found = _lists.Find(Function(l) l.UniqueID = CStr(Index))
                If found Is Nothing Then Throw Host.Fail("ChooseFromList - Not found (" & CStr(Index) & ")")
                Return found
            End If
            Return Host.ByIndex(_lists, Index, "ChooseFromList")
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _lists.GetEnumerator()
        End Function

        Friend Function AddInternal(uniqueID As String, objectType As String, Optional multiSelection As Boolean = False) As ChooseFromList
            If _lists.Exists(Function(l) l.UniqueID = uniqueID) Then Throw Host.Fail("ChooseFromList - Already exists (" & uniqueID & ")")
            Dim added As New ChooseFromList(uniqueID, objectType, multiSelection)
            _lists.Add(added)
            Return added
        End Function
    End Class

    ''' <summary>A choose-from-list of a form, with the conditions that limit what it offers.</summary>
    Public Class ChooseFromList
        Private ReadOnly _uniqueID As String
        Private ReadOnly _objectType As String
        Private ReadOnly _multiSelection As Boolean
        Private _conditions As New Conditions()

        Friend Sub New(uniqueID As String, objectType As String, multiSelection As Boolean)
            _uniqueID = uniqueID
            _objectType = objectType
            _multiSelection = multiSelection
        End Sub

        Public ReadOnly Property UniqueID As String
            Get
                Return _uniqueID
            End Get
        End Property

        Public ReadOnly Property ObjectType As String
            Get
                Return _objectType
            End Get
        End Property

        Public ReadOnly Property MultiSelection As Boolean
            Get
                Return _multiSelection
            End Get
        End Property

        ''' <summary>A working copy of the conditions; SetConditions makes changes take effect.</summary>
        Public Function GetConditions() As Conditions
            Return _conditions.Copy()
        End Function

        ''' <summary>Replaces the conditions (Nothing removes them all).</summary>
        Public Sub SetConditions(Optional Conditions As Conditions = Nothing)
            _conditions = If(Conditions Is Nothing, New Conditions(), Conditions.Copy())
        End Sub
    End Class

    ''' <summary>Conditions of a query (DBDataSource.Query, choose-from-lists).</summary>
    Public Class Conditions
        Implements IEnumerable

        Private ReadOnly _conditions As New List(Of Condition)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _conditions.Count
            End Get
        End Property

        Public Function Add() As Condition
            Dim added As New Condition()
            _conditions.Add(added)
            Return added
        End Function

        ''' <summary>A condition by 0-based index.</summary>
        Public Function Item(Index As Object) As Condition
            Return Host.ByIndex(_conditions, Index, "Conditions")
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _conditions.GetEnumerator()
        End Function

        ''' <summary>The conditions as a WHERE clause (operations co_EQUAL to co_NOT_EQUAL), their values as parameters.</summary>
        Friend Function ToSql(parameters As Dictionary(Of String, Object)) As String
            Dim sql As New Text.StringBuilder()
            For i = 0 To _conditions.Count - 1
                Dim c = _conditions(i)
                parameters("@c" & i) = c.CondVal
                sql.Append(New String("("c, c.BracketOpenNum)).Append(c.Alias & " " & {"", "=", ">", "<", ">=", "<=", "<>"}(c.Operation) & " @c" & i).Append(New String(")"c, c.BracketCloseNum))
                If i < _conditions.Count - 1 Then sql.Append(If(c.Relationship = BoConditionRelationship.cr_OR, " Or ", " And "))
            Next
            Return sql.ToString()
        End Function

        ''' <summary>Conditions (joined by AND) that each field named equals the value after it.</summary>
        Friend Shared Function Equal(ParamArray aliasValues() As String) As Conditions
            Dim result As New Conditions()
            For i = 0 To aliasValues.Length - 2 Step 2
                result._conditions.Add(New Condition() With {.Alias = aliasValues(i), .Operation = BoConditionOperation.co_EQUAL, .CondVal = aliasValues(i + 1)})
            Next
            Return result
        End Function

        Friend Function Copy() As Conditions
            Dim result As New Conditions()
            For Each c In _conditions
                result._conditions.Add(c.Copy())
            Next
            Return result
        End Function
    End Class

    ''' <summary>One condition: Alias Operation CondVal, joined to the next by Relationship.</summary>
    Public Class Condition
        Friend Sub New()
        End Sub

        Public Property [Alias] As String = ""
        Public Property Operation As BoConditionOperation = BoConditionOperation.co_NONE
        Public Property CondVal As String = ""
        Public Property CondEndVal As String = ""
        Public Property Relationship As BoConditionRelationship = BoConditionRelationship.cr_NONE
        Public Property BracketOpenNum As Integer
        Public Property BracketCloseNum As Integer

        Friend Function Copy() As Condition
            Return DirectCast(MemberwiseClone(), Condition)
        End Function
    End Class

End Namespace
