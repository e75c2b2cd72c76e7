' Supports two SAP Business One screens in module B1: column bookkeeping and event handlers for an
' Excel import form, and a reusable form that shows query results. The excelImporter column
' classes keep entries in the order they were added and find them by identifier with a linear
' scan. Its handlers store a browsed file path, and they step the suggested spreadsheet column
' letter forward while adding matrix rows. A simpleQuery is set up through its properties, its
' columns indexer and addButton, then openForm loads the form, runs the query into the grid,
' applies column settings and adds the caller's buttons. A shared table maps each opened form's
' UID to its instance, so the shared listenToItemEvents can send later events back to that
' instance.
Option Explicit On
Imports System.Xml
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Drawing.Printing


Partial Public Module B1


#Region "excelImporter"
    Partial Public Class excelImporter

        ''' <summary>
        ''' Pairs a column identifier with where its data goes and which automatedValueType supplies
        ''' its value.
        ''' </summary>
        Class automatedColumnInfo
            Public identifier As String
            Public destinationType As DataDestinationType
            Public automatedValue As automatedValueType
        End Class

        ''' <summary>
        ''' Holds one selectable column as a code, a display description and a data type.
        ''' </summary>
        Public Class columnInfo
            Public identifier As String
            Public description As String
            Public dataType As ColumnDataType
        End Class
        Public Class availableColumnsClass
            ''' <summary>
            ''' Keyed by insertion count (0, 1, 2, ...), so the SortedList returns values in the
            ''' order add was called. Identifiers are not keys, and duplicates are not rejected.
            ''' </summary>
            Private _availableColumns As SortedList

            Public Sub New()
                _availableColumns = New SortedList

            End Sub
            Sub add(ByVal columnCode As String, ByVal columnDescription As String, ByVal destinationType As ColumnDataType)
                Dim colInfo As New columnInfo
                colInfo.identifier = columnCode
                colInfo.description = columnDescription
                colInfo.dataType = destinationType
                ' Count is the key: after two adds the keys are 0 and 1, so a third add stores key
                ' 2. A duplicate identifier is stored too, and item returns the earlier entry.
                _availableColumns.Add(_availableColumns.Count, colInfo)
            End Sub
            ''' <summary>
            ''' Returns an n-by-2 array in add order, with the code at index 0 and the description
            ''' at index 1. With no columns the first bound is -1, which gives zero rows.
            ''' </summary>
            Function asArray() As String(,)
                Dim result(_availableColumns.Count - 1, 1) As String
                Dim i As Integer = 0
                For Each ci As columnInfo In _availableColumns.Values
                    result(i, 0) = ci.identifier
                    result(i, 1) = ci.description
                    i = i + 1
                Next

                Return result
            End Function

            ''' <summary>
            ''' Compares each entry's identifier in add order. An unknown identifier throws a
            ''' general Exception instead of returning Nothing, so callers must pass only
            ''' identifiers they have added.
            ''' </summary>
            Default ReadOnly Property item(ByVal columnIdentifier As String) As columnInfo
                Get
                    For Each colInfo As columnInfo In _availableColumns.Values
                        If colInfo.identifier = columnIdentifier Then
                            Return colInfo
                        End If
                    Next

                    Throw New Exception(String.Format("Column {0} does not exist!", columnIdentifier))
                End Get
            End Property
        End Class
        Public Class automatedColumnsClass
            Private _columns As SortedList

            Public Sub New()
                _columns = New SortedList

            End Sub
            ''' <summary>
            ''' Uses the same count-as-key scheme as availableColumnsClass.add, so entries keep add
            ''' order and duplicates are kept.
            ''' </summary>
            Sub add(ByVal columnidentifier As String, ByVal destinationType As DataDestinationType, ByVal automatedValue As automatedValueType)
                Dim colInfo As New automatedColumnInfo
                colInfo.identifier = columnidentifier
                colInfo.automatedValue = automatedValue
                colInfo.destinationType = destinationType

                _columns.Add(_columns.Count, colInfo)
            End Sub
            ''' <summary>
            ''' Returns the internal list itself, not a copy, so changes made by the caller change
            ''' this collection.
            ''' </summary>
            Function asSortedList() As SortedList
                Return _columns

            End Function
            ''' <summary>
            ''' Linear search like availableColumnsClass.item. An unknown identifier throws rather
            ''' than returning Nothing.
            ''' </summary>
            Default ReadOnly Property item(ByVal columnIdentifier As String) As automatedColumnInfo
                Get
                    For Each colInfo As automatedColumnInfo In _columns.Values
                        If colInfo.identifier = columnIdentifier Then
                            Return colInfo
                        End If
                    Next

                    Throw New Exception(String.Format("Column {0} does not exist!", columnIdentifier))
                End Get
            End Property
        End Class


        Public Enum automatedValueType
            dbDataSourceCurrentSize
            dbDataSourceCurrentSizePlusOne
            currentMatrixRow
        End Enum


        Public Shared Sub handle_btnBrowse_After(ByRef Form As SAPbouiCOM.Form, ByRef ItemEvent As SAPbouiCOM.ItemEvent)
            ' When the dialog returns Nothing, the FileName data source keeps its previous value.
            Dim fileName As String = Dialog_Open_File("Excel Files (*.xls)|*.xls;*.xlsx|All Files|*.*", Nothing)
            If Not fileName Is Nothing Then
                Form.DataSources.UserDataSources.Item("FileName").ValueEx = fileName
            End If

        End Sub
        ''' <summary>
        ''' After a combo change in the Column or Field cell, once the last row has a field, the
        ''' handler clears Field, moves Column to the next letter and appends a row for the next
        ''' mapping.
        ''' </summary>
        Public Shared Sub handle_matData_ComboAfter(ByRef Form As SAPbouiCOM.Form, ByRef ItemEvent As SAPbouiCOM.ItemEvent)
            Dim matData As SAPbouiCOM.Matrix = Form.Items.Item(ItemEvent.ItemUID).Specific

            Select Case ItemEvent.ColUID
                Case Is = "Column", "Field"

                    If ItemEvent.ItemChanged Then
                        ' GetLineData copies the last row's cells into the bound user data
                        ' sources, so the reads below see that row's Column and Field.
                        matData.GetLineData(matData.RowCount)

                        ' Assigning the trimmed string to a Char keeps only its first character.
                        Dim currentColumn As Char = Form.DataSources.UserDataSources.Item("Column").ValueEx.Trim()
                        Dim currentField As String = Form.DataSources.UserDataSources.Item("Field").ValueEx.Trim()

                        If currentField <> "" Then
                            'next column
                            Form.DataSources.UserDataSources.Item("Field").ValueEx = ""
                            ' Without a column letter, the new row's Column is left empty.
                            If currentColumn = Nothing Then
                                Form.DataSources.UserDataSources.Item("Column").ValueEx = ""
                            Else
                                ' Moves one letter forward by character code, so "C" becomes "D".
                                ' Past "Z" the result is cleared instead of moving on to further
                                ' letters.
                                currentColumn = Chr(Asc(currentColumn) + 1)
                                If currentColumn > "Z" Then
                                    currentColumn = Nothing
                                End If
                                Form.DataSources.UserDataSources.Item("Column").ValueEx = currentColumn
                            End If
                            matData.AddRow(1)

                        End If
                    End If
            End Select
        End Sub


        ''' <summary>
        ''' handle event after pressing button 2 on excelImporter form
        ''' </summary>
        Public Shared Sub handle_2_After(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
            ' Removes this form's entry from _forms once button 2 has been handled.
            _forms.Remove(form.UniqueID)
        End Sub


    End Class

#End Region

#Region "Simple Query"
    Partial Public Class simpleQuery
        Private _query As String
        Private _formTitle As String = Nothing
        ''' <summary>
        ''' Button i is stored under key i. openForm names it "btn-" plus i, and listenToItemEvents
        ''' reads that number back to find the handler.
        ''' </summary>
        Private _buttons As New SortedDictionary(Of Integer, buttonInfoClass)
        ''' <summary>
        ''' Keyed by the object given to the columns indexer. openForm reads the keys as String grid
        ''' column names, so keys must be strings that match grid columns.
        ''' </summary>
        Private _columns As New Dictionary(Of Object, columnClass)
        Private _form As SAPbouiCOM.Form = Nothing
        ''' <summary>
        ''' Run by handleGridCFL when the grid is double-clicked. Nothing means a double-click does
        ''' nothing.
        ''' </summary>
        Private _callBack As callBack
        Private _selection As selections
        Private _gridEnabled As Boolean = False
        Private _rightToLeft As Boolean = False
        Private _canChangeLeftToRightOrientation As Boolean = True
        Private _formWidth As Int32 = 0
        Private _defaultCollapseLevel As Integer = 0
        Private _canChangeCollapseLevel As Boolean = True
        Private _checkIfResultsFromQueryIsEmpty As Boolean = True
        Private _noQueryResultsAction As actionUponEmptryQuery = actionUponEmptryQuery.notifyUser
        ''' <summary>
        ''' Decides whether openForm ends with CollapseAll or ExpandAll on the grid rows.
        ''' </summary>
        Private _collapsedAtStartup As Boolean = True
        ''' <summary>
        ''' Shared by all instances: maps a form's UniqueID to the simpleQuery that opened it.
        ''' openForm fills it, and listenToItemEvents reads and removes entries.
        ''' </summary>
        Private Shared _forms As New Hashtable

        Public Property collapsedAtStartup() As Boolean
            Get
                Return _collapsedAtStartup
            End Get
            Set(ByVal value As Boolean)
                _collapsedAtStartup = value
            End Set
        End Property
        ''' <summary>
        ''' Reading a column that has not been set up yet creates it, so a caller can configure it
        ''' on first access. The new columnClass gets gridEnabled as it is at that moment, so set
        ''' gridEnabled before touching columns.
        ''' </summary>
        Default Public ReadOnly Property columns(ByVal column As Object) As columnClass
            Get
                If Not _columns.ContainsKey(column) Then
                    Dim col As New columnClass(_gridEnabled)
                    _columns.Add(column, col)
                End If

                Return _columns.Item(column)
            End Get
        End Property
        Public Property title() As String
            Get
                Return _formTitle
            End Get
            Set(ByVal Value As String)
                _formTitle = Value
            End Set
        End Property
        Public Property formWidth() As Int32
            Get
                Return _formWidth
            End Get
            Set(ByVal Value As Int32)
                _formWidth = Value
            End Set
        End Property
        Public Property query() As String
            Get
                Return _query
            End Get
            Set(ByVal Value As String)
                _query = Value
            End Set
        End Property

        Public Property canChangeLeftToRightOrientation() As Boolean
            Get
                Return _canChangeLeftToRightOrientation
            End Get
            Set(ByVal Value As Boolean)
                _canChangeLeftToRightOrientation = Value
            End Set
        End Property
        Public Property defaultCollapseLevel() As Integer
            Get
                Return _defaultCollapseLevel
            End Get
            Set(ByVal Value As Integer)
                _defaultCollapseLevel = Value
            End Set
        End Property
        Public Property canChangeCollapseLevel() As Boolean
            Get
                Return _canChangeCollapseLevel
            End Get
            Set(ByVal Value As Boolean)
                _canChangeCollapseLevel = Value
            End Set
        End Property
        Public Property rightToLeft() As Boolean
            Get
                Return _rightToLeft
            End Get
            Set(ByVal Value As Boolean)
                _rightToLeft = Value
            End Set
        End Property
        Public Property gridEnabled() As Boolean
            Get
                Return _gridEnabled
            End Get
            Set(ByVal Value As Boolean)
                _gridEnabled = Value
            End Set
        End Property
        Public Property noQueryResultsAction() As actionUponEmptryQuery
            Get
                Return _noQueryResultsAction
            End Get
            Set(ByVal Value As actionUponEmptryQuery)
                _noQueryResultsAction = Value
            End Set
        End Property
        Public Property checkIfResultsFromQueryIsEmpty() As Boolean
            Get
                Return _checkIfResultsFromQueryIsEmpty
            End Get
            Set(ByVal Value As Boolean)
                _checkIfResultsFromQueryIsEmpty = Value
            End Set
        End Property


        ''' <summary>
        ''' Keys follow add order. openForm places buttons from right to left, so the first button
        ''' added ends up rightmost.
        ''' </summary>
        Public Sub addButton(ByVal buttonCaption As String, ByVal handler As callBack, Optional ByVal width As Int32 = 100)
            Dim info As New buttonInfoClass(buttonCaption, handler, width)
            _buttons.Add(_buttons.Count, info)
        End Sub


        ''' <summary>
        ''' selection picks the grid's selection mode in openForm. callBackFunction runs on a grid
        ''' double-click.
        ''' </summary>
        Public Sub New(ByVal formTitle As String, Optional ByVal selection As selections = selections.noSelection, Optional ByRef callBackFunction As callBack = Nothing)
            _formTitle = formTitle
            _callBack = callBackFunction
            _selection = selection

        End Sub
        ''' <summary>
        ''' Returns the shown form, or Nothing when an empty result closes it. Each instance can
        ''' open only one form, because a second call throws.
        ''' </summary>
        Public Function openForm(ByRef callingForm As SAPbouiCOM.Form) As SAPbouiCOM.Form
            If Not _form Is Nothing Then
                Throw New Exception("A form was already opened via openForm()")
            End If

            _form = Form_loadFromXML(My.Resources.form_query_result, Nothing, Nothing, Nothing, False)
            ' The instance is registered before any event can arrive, so listenToItemEvents can
            ' find it under this UID.
            _forms.Add(_form.UniqueID, Me)
            _form.Title = _formTitle
            _form.DataSources.UserDataSources.Item("calling").ValueEx = callingForm.UniqueID

            _form.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_Find

            Dim itmData As SAPbouiCOM.Item = _form.Items.Item("grdData")

            Dim grd As SAPbouiCOM.Grid = _form.Items.Item("grdData").Specific
            Select Case _selection
                Case Is = selections.noSelection
                    grd.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_None
                Case Is = selections.singleSelection
                    grd.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single
                Case Is = selections.multipleSelection
                    grd.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto
            End Select

            _form.Items.Item("btnIncCol").Visible = _canChangeCollapseLevel
            _form.Items.Item("btnDecCol").Visible = _canChangeCollapseLevel
            _form.Items.Item("btnRTL").Visible = _canChangeLeftToRightOrientation

            ' A width of 0 keeps the width from the layout. A wider width than the desktop is cut
            ' to desktop width minus 10. The form is then centred: desktop 1280 and width 800 give
            ' Left 240.
            If Not _formWidth = 0 Then
                If _formWidth > app.Desktop.Width Then _formWidth = app.Desktop.Width - 10


                _form.Width = _formWidth
                _form.Left = (app.Desktop.Width - _form.Width) \ 2

                ' The grid is 25 pixels narrower than the form. Buttons "1" and "2" and the wait
                ' label are lined up leftward from the grid's right edge, 5 pixels apart.
                itmData.Width = _formWidth - 25
                ' Example: grid Left 5, Width 775 and button "1" Width 65 give button "1" Left
                ' 715.
                _form.Items.Item("1").Left = itmData.Width + itmData.Left - _form.Items.Item("1").Width
                _form.Items.Item("2").Left = _form.Items.Item("1").Left - _form.Items.Item("2").Width - 5

                _form.Items.Item("lblPlsWait").Left = _form.Items.Item("2").Left - _form.Items.Item("lblPlsWait").Width - 5

            End If
            Try
                grd.DataTable.ExecuteQuery(_query)

                Try
                    If grd.DataTable.IsEmpty Then

                        ' An action other than doNothing or notifyUser falls through, and the form
                        ' is shown with an empty grid.
                        If _noQueryResultsAction = actionUponEmptryQuery.doNothing Then
                            ' As for notifyUser, but without the message.
                            _form.Close()
                            _form = Nothing
                            Return Nothing 'no changes to controls, etc.
                        ElseIf _noQueryResultsAction = actionUponEmptryQuery.notifyUser Then
                            _form.Close()
                            _form = Nothing
                            MsgInfo(My.Resources.exNoResultForQuery)
                            Return Nothing
                        End If
                    Else
                        _form.Visible = True
                    End If
                Catch ex As Exception
                    'fall back in case the sql is not a select. ignore errors in that case
                End Try

                ' Shown again here so the form still appears when the emptiness check above threw.
                _form.Visible = True


                ' Paired with Form_Stop_Please_Wait_Message in the Finally block. That block runs
                ' on every exit while _form is still set, including when an exception is thrown.
                Form_Start_Please_Wait_Message(_form, Nothing)

                ' Sorting errors are ignored so that they do not stop the form from opening.
                Try
                    Make_All_Columns_Sortable(grd, True)
                Catch ex As Exception
                End Try

                grd.CollapseLevel = _defaultCollapseLevel
                ' Grid_Set_Columns_Properties receives RightJustified as it stands after
                ' handlebtnRTL has run.
                itmData.RightJustified = Not _rightToLeft
                handlebtnRTL(_form, Nothing)
                Grid_Set_Columns_Properties(grd, itmData.RightJustified, _gridEnabled)
                ' A key that matches no grid column makes Columns.Item throw. There is no Catch
                ' here, so openForm exits through the Finally block with that exception.
                For Each colName As String In _columns.Keys()
                    grd.Columns.Item(colName).Visible = _columns.Item(colName).visible
                    grd.Columns.Item(colName).Type = _columns.Item(colName).type
                    ' Predefined links use the column's linkObject. Dynamic links use
                    ' _linkObjectColumn when it holds a BoLinkedObject value and "2" otherwise.
                    If _columns.Item(colName)._linkType = columnClass.linkTypes.predefined Then
                        Dim colEdit As SAPbouiCOM.EditTextColumn = grd.Columns.Item(colName)
                        colEdit.LinkedObjectType = _columns.Item(colName).linkObject
                    ElseIf _columns.Item(colName)._linkType = columnClass.linkTypes.dynamic Then
                        Dim colEdit As SAPbouiCOM.EditTextColumn = grd.Columns.Item(colName)
                        If TypeOf _columns.Item(colName)._linkObjectColumn Is SAPbouiCOM.BoLinkedObject Then
                            colEdit.LinkedObjectType = _columns.Item(colName)._linkObjectColumn
                        Else
                            colEdit.LinkedObjectType = "2"
                        End If

                    End If
                    grd.Columns.Item(colName).Editable = _columns.Item(colName).enabled
                    ' The combo is filled from the query, the collection or both, in that order,
                    ' and then shows descriptions instead of values.
                    If _columns.Item(colName)._validValuesQuery IsNot Nothing OrElse _
                       _columns.Item(colName)._validValuesCollection IsNot Nothing Then
                        Dim col As SAPbouiCOM.ComboBoxColumn = grd.Columns.Item(colName)
                        If Not _columns.Item(colName)._validValuesQuery Is Nothing Then
                            Combobox_Fill(col, _columns.Item(colName)._validValuesQuery)
                        End If
                        If Not _columns.Item(colName)._validValuesCollection Is Nothing Then
                            Combobox_Fill(col, _columns.Item(colName)._validValuesCollection)
                        End If
                        col.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                    End If


                    ' The cast to EditTextColumn can fail for other column types, so a failure
                    ' here skips totals for that column only.
                    Try
                        If _columns.Item(colName).hasTotals Then
                            CType(grd.Columns.Item(colName), SAPbouiCOM.EditTextColumn).ColumnSetting.SumType = SAPbouiCOM.BoColumnSumType.bst_Auto
                        End If
                    Catch ex As Exception

                    End Try
                Next

                grd.AutoResizeColumns()

                If _collapsedAtStartup Then
                    grd.Rows.CollapseAll()
                Else
                    grd.Rows.ExpandAll()
                End If

                'buttons
                'add buttons from right to left below the data grid

                Dim buttonSpacing As Int32 = 5
                ' posRight is a horizontal position: it starts at the right edge of the
                ' grid. Buttons are placed right to left. Example: grid Left 5 and Width 600,
                ' button widths 100 give the first button Left 505 and the second Left 400.
                Dim posRight As Integer = _form.Items.Item("grdData").Left + _form.Items.Item("grdData").Width
                Dim posBottom As Integer = _form.Items.Item("grdData").Top + _form.Items.Item("grdData").Height + 5
                ' IDs come out as "btn-0", "btn-1" and so on, because {000} is argument index 0
                ' with no format. With a grid right edge at 605 and width 100, button 0 gets Left
                ' 505, and if it keeps that Left, button 1 gets Left 400.
                For intPos As Integer = 0 To _buttons.Count - 1
                    Dim info As buttonInfoClass = _buttons.Item(intPos)
                    Dim btn As SAPbouiCOM.Item = Form_Add_Button(_form, String.Format("btn-{000}", intPos), posRight - info.width, posBottom, info.caption)
                    btn.Width = info.width
                    ' The next button ends buttonSpacing (5) pixels left of the one just placed.
                    posRight = btn.Left - buttonSpacing

                Next

            Finally
                ' _form is Nothing only after the doNothing or notifyUser path has closed the form.
                If Not _form Is Nothing Then
                    itmData.Visible = True

                    Form_Stop_Please_Wait_Message(_form, Nothing)
                End If
            End Try

            Return _form


        End Function
        ''' <summary>
        ''' Sends each event for a registered form to its simpleQuery instance. Only link presses on
        ''' the grid are handled before the action. Every other event is handled after it, chosen by
        ''' item UID.
        ''' </summary>
        Public Shared Sub listenToItemEvents(ByVal formUID As String, ByRef itemEvent As SAPbouiCOM.ItemEvent, ByRef bubbleEvent As Boolean)
            If Not _forms.Contains(formUID) Then
                Return 'we don't know this form - should not happen
            End If
            Dim theClass As simpleQuery = _forms(formUID)
            Dim theForm As SAPbouiCOM.Form = Nothing
            ' If app.Forms no longer has this UID, the entry is dropped, the instance is finalized
            ' and the handler exits.
            Try
                theForm = app.Forms.Item(formUID)
            Catch ex As Exception
                _forms.Remove(formUID)
                theClass.Finalize()

            End Try

            If theForm Is Nothing Then
                Exit Sub
            End If

            If itemEvent.BeforeAction Then
                Select Case itemEvent.ItemUID
                    Case Is = "grdData"
                        Select Case itemEvent.EventType
                            Case Is = SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                                theClass.handleGridLinkedButtonBefore(theForm, itemEvent, bubbleEvent)
                        End Select
                End Select
            Else
                Select Case itemEvent.ItemUID
                    Case Is = "grdData"
                        Select Case itemEvent.EventType
                            Case Is = SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                                theClass.handleGridLinkedButton(theForm, itemEvent)
                            Case Is = SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                                theClass.handleGridCFL(theForm, itemEvent)

                        End Select
                    Case Is = "2"
                        If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                            theClass.handle2(theForm, itemEvent)
                        End If

                    Case Is = "btnIncCol"
                        If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                            theClass.handlebtnIncCol(theForm, itemEvent)
                        End If

                    Case Is = "btnDecCol"
                        If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                            theClass.handlebtnDecCol(theForm, itemEvent)
                        End If

                    Case Is = "btnRTL"
                        If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                            theClass.handlebtnRTL(theForm, itemEvent)
                        End If

                    Case Else
                        ' Caller buttons are recognised by the "btn-<number>" IDs that openForm
                        ' gives them. For example, "btn-2" splits into "btn" and "2" and runs the
                        ' handler of the third button added, passing the form.
                        Dim buttons() As String = itemEvent.ItemUID.Split("-")
                        If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso buttons.Length = 2 AndAlso buttons(0) = "btn" AndAlso IsNumeric(buttons(1)) Then
                            Dim btnHandler As callBack = theClass._buttons(buttons(1)).handler
                            btnHandler.Invoke(theForm)
                        End If
                End Select
            End If

        End Sub




        ''' <summary>
        ''' Runs the constructor callback with the form on a grid double-click, and does nothing
        ''' when no callback was given.
        ''' </summary>
        Public Sub handleGridCFL(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
            If Not _callBack Is Nothing Then
                _callBack(form)
            End If
        End Sub


    End Class


#End Region
End Module
