' Partial Public Module B1 keeps a grid-based editor for the rows of one user table, with one
' simpleUDO instance for each open form, held in _forms under the form's UID. The shared
' listenToItemEvents entry point finds the instance and sends each item event to its handler, some
' before the action and others after it. loadGrid fills the grid with a query and sets a hidden
' Action column to N on each row. Adding a row marks it A, and edits mark it U. The save button
' turns A and U rows into one batch of INSERT and UPDATE statements, then reloads the grid.
' Linked-button presses rely on the before and after handlers running as a pair.
Partial Public Module B1

#Region "simpleUDO Class"
    Partial Public Class simpleUDO

#Region "Attributes"
        ''' <summary>
        ''' Table name placed in square brackets in every SELECT, INSERT and UPDATE this class
        ''' builds.
        ''' </summary>
        Private _tableName As String

        ''' <summary>
        ''' Form the instance serves; most handlers read the grid through this field rather than
        ''' through their form parameter.
        ''' </summary>
        Private _form As SAPbouiCOM.Form
#End Region

#Region "Event Handlers"

        Public Shared Sub listenToItemEvents(ByVal formUID As String, ByRef itemEvent As SAPbouiCOM.ItemEvent, ByRef bubbleEvent As Boolean)
            Dim form As SAPbouiCOM.Form
            Dim thisForm As simpleUDO

            ' Events for forms that have no registered instance are ignored.
            If Not _forms.Contains(formUID) Then
                Exit Sub
            End If
            thisForm = _forms(formUID)
            form = Nothing
            ' If the form can no longer be fetched, its instance is dropped from the registry, and
            ' form stays Nothing so the sub exits below.
            Try
                form = app.Forms.Item(formUID)
            Catch ex As Exception
                _forms.Remove(formUID)
                thisForm.Finalize()
            End Try
            If (form Is Nothing) Then
                Exit Sub
            End If
            Try
                ' Linked-button presses and row removal are handled before the action so they can
                ' prepare the data or cancel the press; all other handlers run after it.
                If itemEvent.BeforeAction Then
                    Select Case itemEvent.ItemUID
                        Case "grdData"
                            If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED Then
                                thisForm.handleGridLinkedButtonBefore(form, itemEvent, bubbleEvent)
                            End If
                        Case "btnRemRow"
                            If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                                thisForm.handlebtnRemRowBefore(form, itemEvent, bubbleEvent)
                            End If
                    End Select
                Else
                    Select Case itemEvent.ItemUID
                        Case "grdData"
                            If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED Then
                                thisForm.handleGridLinkedButton(form, itemEvent)
                            ElseIf itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_VALIDATE Then
                                thisForm.handleGridValidate(form, itemEvent)
                            ElseIf itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST Then
                                thisForm.handleGridCFL(form, itemEvent)
                            ElseIf itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_COMBO_SELECT Then
                                thisForm.handleGridComboSelect(form, itemEvent)
                            End If
                        Case "1"
                            If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                                thisForm.handle1(form, itemEvent)
                            End If
                        Case "2"
                            If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                                thisForm.handle2(form, itemEvent)
                            End If
                        Case "btnIncCol"
                            If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                                thisForm.handlebtnIncCol(form, itemEvent)
                            End If
                        Case "btnAddRow"
                            If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                                thisForm.handlebtnAddRow(form, itemEvent)
                            End If
                        Case "btnRemRow"
                            If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                                thisForm.handlebtnRemRow(form, itemEvent)
                            End If
                        Case "btnDecCol"
                            If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                                thisForm.handlebtnDecCol(form, itemEvent)
                            End If
                        Case "btnRTL"
                            If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                                thisForm.handlebtnRTL(form, itemEvent)
                            End If
                    End Select
                End If
            Catch ex As Exception
                bubbleEvent = False
                Msg(ex.Message)
            End Try

        End Sub

        ''' <summary>
        ''' Runs before a link arrow is pressed, for linked buttons keyed as "first:second". It
        ''' swaps the two cells in the pressed row, so the arrow on the first column opens the
        ''' second column's value. The row's own object type is used, and handleGridLinkedButton
        ''' swaps the cells back afterwards.
        ''' </summary>
        Public Sub handleGridLinkedButtonBefore(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent, ByRef bubbleEvent As Boolean)
            Dim grd As SAPbouiCOM.Grid
            Dim col1 As String
            Dim col2 As String
            Dim linkedButtonColName As String
            Dim col1Index As Object
            Dim col2Index As Object
            Dim oEditTextCol As SAPbouiCOM.EditTextColumn
            Dim dataRow As Integer

            grd = CType(_form.Items.Item("grdData").Specific, SAPbouiCOM.Grid)
            ' A pressed column that is itself a key is a single-column linked button: loadGrid
            ' gave it a fixed object type, so no swap is needed.
            If _linkedButtons.Contains(itemEvent.ColUID) Then Exit Sub
            For Each colUID As String In _linkedButtons.Keys
                ' Key parts may be column positions or column UIDs. Numeric parts become Integers
                ' so Columns.Item and GetValue look them up by position rather than by name.
                col1Index = colUID.Split(":"c)(0)
                If IsNumeric(col1Index) Then col1Index = CInt(col1Index)
                ' Only the pair whose first column is the pressed column itself matches.
                If colUID.Contains(":") AndAlso grd.Columns.Item(col1Index).UniqueID = itemEvent.ColUID Then
                    col2Index = colUID.Split(":"c)(1)
                    If IsNumeric(col2Index) Then col2Index = CInt(col2Index)
                    ' The grid row differs from the data table row when the grid is collapsed.
                    dataRow = grd.GetDataTableRowIndex(itemEvent.Row)
                    col1 = grd.DataTable.GetValue(col1Index, dataRow).ToString.Trim
                    col2 = grd.DataTable.GetValue(col2Index, dataRow).ToString.Trim
                    ' The mapping value names a column whose cell in this row holds the object
                    ' type to open, so the type can differ from row to row.
                    linkedButtonColName = grd.DataTable.GetValue(_linkedButtons.Item(colUID), dataRow).ToString.Trim
                    ' The freeze stays on through the link press and is released only in
                    ' handleGridLinkedButton.
                    form.Freeze(True)
                    grd.DataTable.SetValue(col1Index, dataRow, col2)
                    grd.DataTable.SetValue(col2Index, dataRow, col1)
                    oEditTextCol = grd.Columns.Item(col1Index)
                    oEditTextCol.LinkedObjectType = linkedButtonColName
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Runs after the link press with the same key lookup as the before handler, so it finds
        ''' the same pair. It swaps the two cells back and releases the freeze. For key "3:5",
        ''' column 3 shows its own value again once the link has opened column 5's value.
        ''' </summary>
        Public Sub handleGridLinkedButton(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
            Dim grd As SAPbouiCOM.Grid
            Dim col1 As String
            Dim col2 As String
            Dim colUID As String
            Dim col1Index As Object
            Dim col2Index As Object
            Dim dataRow As Integer

            grd = CType(_form.Items.Item("grdData").Specific, SAPbouiCOM.Grid)
            If _linkedButtons.Contains(itemEvent.ColUID) Then Exit Sub
            For Each colUID In _linkedButtons.Keys
                col1Index = colUID.Split(":"c)(0)
                If IsNumeric(col1Index) Then col1Index = CInt(col1Index)
                If colUID.Contains(":") AndAlso grd.Columns.Item(col1Index).UniqueID = itemEvent.ColUID Then
                    col2Index = colUID.Split(":"c)(1)
                    If IsNumeric(col2Index) Then col2Index = CInt(col2Index)
                    dataRow = grd.GetDataTableRowIndex(itemEvent.Row)
                    col1 = grd.DataTable.GetValue(col1Index, dataRow).ToString.Trim
                    col2 = grd.DataTable.GetValue(col2Index, dataRow).ToString.Trim
                    grd.DataTable.SetValue(col1Index, dataRow, col2)
                    grd.DataTable.SetValue(col2Index, dataRow, col1)
                    form.Freeze(False)
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' After a combo change, the row is marked U for update, unless it is a new row still
        ''' marked A, so handle1 inserts it rather than updating it.
        ''' </summary>
        Public Sub handleGridComboSelect(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
            Dim action As String
            Dim myGrid As SAPbouiCOM.Grid

            myGrid = _form.Items.Item("grdData").Specific
            If Not itemEvent.ItemChanged Then Exit Sub
            ' The grid row is mapped to its data table row, since the two differ when rows are
            ' collapsed.
            action = myGrid.DataTable.GetValue("Action", myGrid.GetDataTableRowIndex(itemEvent.Row)).ToString.Trim
            If action <> "A" Then myGrid.DataTable.SetValue("Action", myGrid.GetDataTableRowIndex(itemEvent.Row), "U")

        End Sub

        ''' <summary>
        ''' Same marking as the combo handler, run when an edited cell passes validation with a
        ''' changed value.
        ''' </summary>
        Public Sub handleGridValidate(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
            Dim action As String
            Dim myGrid As SAPbouiCOM.Grid

            myGrid = _form.Items.Item("grdData").Specific
            If Not itemEvent.ItemChanged Then Exit Sub
            action = myGrid.DataTable.GetValue("Action", myGrid.GetDataTableRowIndex(itemEvent.Row)).ToString.Trim
            If action <> "A" Then myGrid.DataTable.SetValue("Action", myGrid.GetDataTableRowIndex(itemEvent.Row), "U")
        End Sub

        Public Sub handleGridCFL(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
            Dim myGrid As SAPbouiCOM.Grid

            myGrid = _form.Items.Item("grdData").Specific

        End Sub

        ''' <summary>
        ''' Requeries the whole table. DocEntry shows as "#", each configured field is aliased by
        ''' its description, and the hidden Action column starts at N for every row. Grid columns
        ''' are therefore addressed by description, while SQL uses field names.
        ''' </summary>
        Public Sub loadGrid()
            Dim sql As String
            Dim myGrid As SAPbouiCOM.Grid

            Try

                _form.Freeze(True)
                myGrid = _form.Items.Item("grdData").Specific
                Dim columnNames As New ArrayList
                columnNames.Add("[#] = DocEntry")
                columnNames.Add("Action = 'N'")
                For Each col As _column In _columns
                    columnNames.Add(String.Format("[{0}] = {1}", col.fieldDescription, col.fieldName))

                Next
                sql = String.Format("Select {1} From [{0}] ", _tableName, Unsplit(columnNames, ", ", Nothing, Nothing))
                myGrid.DataTable.ExecuteQuery(sql)
                ' A key without a colon gives its column a fixed object type taken from the
                ' mapping value. A "first:second" key gives the first column type "2", which the
                ' link handlers change per row at press time. Keys with more parts are rejected.
                For Each col As Object In _linkedButtons.Keys
                    If col.ToString.Split(CChar(":")).Length = 1 Then
                        Dim colNum As Object = col
                        If IsNumeric(colNum) Then colNum = CInt(colNum)
                        Dim tmpCol As SAPbouiCOM.EditTextColumn
                        tmpCol = myGrid.Columns.Item(colNum)
                        tmpCol.LinkedObjectType = CStr(_linkedButtons.Item(col))
                    ElseIf col.ToString.Split(CChar(":")).Length = 2 Then
                        Dim colNum As Object = col.ToString.Split(CChar(":"))(0)
                        If IsNumeric(colNum) Then colNum = CInt(colNum)
                        Dim tmpCol As SAPbouiCOM.EditTextColumn
                        tmpCol = myGrid.Columns.Item(colNum)
                        tmpCol.LinkedObjectType = "2"
                    Else
                        Throw New Exception("Unimplemented in simpleUDO.openForm")
                    End If
                Next
                ' Combo columns are converted after the query, because ExecuteQuery rebuilds the
                ' columns; each one shows descriptions and is filled from its own query.
                For Each col As _column In _columns
                    If col.type = fieldType.comboBox Then
                        myGrid.Columns.Item(col.fieldDescription).Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                        CType(myGrid.Columns.Item(col.fieldDescription), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                        Combobox_Fill(myGrid.Columns.Item(col.fieldDescription), col.queryForValidValues)
                    End If
                Next

                Make_All_Columns_Sortable(myGrid, True)

                myGrid.Columns.Item("#").Editable = False
                myGrid.Columns.Item("Action").Visible = False
                myGrid.AutoResizeColumns()

                ' Restores the collapse level the user set with the increase and decrease buttons,
                ' since the requery resets it.
                myGrid.CollapseLevel = _currentCollapseLevel

                ' handlebtnRTL flips _rightToLeft itself. Flipping it here first means the call
                ' reapplies the current direction: true becomes false here and true again inside.
                _rightToLeft = Not _rightToLeft
                handlebtnRTL(_form, Nothing)

            Finally
                _form.Freeze(False)
            End Try


        End Sub

        ''' <summary>
        ''' The button with UID 2 removes the instance from the registry, so later events for this
        ''' form are ignored.
        ''' </summary>
        Public Sub handle2(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
            If _forms.Contains(form.UniqueID) Then
                _forms.Remove(form.UniqueID)
            End If
        End Sub

        ''' <summary>
        ''' Saves pending rows, but only when the form is in update mode, which handlebtnAddRow
        ''' sets. Rows still marked N produce no SQL. If no row is A or U, sql stays Nothing, so no
        ''' query runs and the grid is not reloaded.
        ''' </summary>
        Public Sub handle1(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
            Dim sql As String
            Dim values As ArrayList
            Dim colNames As ArrayList
            Dim action As String
            Dim myGrid As SAPbouiCOM.Grid
            Dim cellValue As String

            myGrid = _form.Items.Item("grdData").Specific
            If form.Mode <> SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                Exit Sub
            End If
            sql = Nothing
            colNames = New ArrayList
            colNames.Add("DocEntry")
            For Each col As _column In _columns
                colNames.Add(col.fieldName)
            Next

            For rowIndex As Integer = 0 To myGrid.DataTable.Rows.Count - 1
                action = myGrid.DataTable.GetValue("Action", rowIndex).ToString.Trim
                If action = "A" Then
                    values = New ArrayList
                    ' The grid's "#" value for a new row is ignored. DocEntry is worked out in SQL
                    ' as the table's highest DocEntry plus one, and 1 for an empty table, when
                    ' each INSERT runs.
                    values.Add(String.Format("(Select isnull(max(docentry),0)+1 from [{0}])", _tableName))
                    For Each col As _column In _columns
                        cellValue = myGrid.DataTable.GetValue(col.fieldDescription, rowIndex).ToString.Trim
                        ' Every value is sent as a Unicode literal with single quotes doubled, so
                        ' O'Neil is written as N'O''Neil'.
                        values.Add(String.Format("N'{0}'", cellValue.Replace("'", "''")))
                    Next
                    sql &= String.Format("Insert into [{0}] ({1}) Values ({2}) ;", _tableName, Unsplit(colNames, ",", Nothing, Nothing), Unsplit(values, ",", Nothing, Nothing))
                ElseIf action = "U" Then
                    sql &= String.Format("Update [{0}] Set ", _tableName)
                    For Each col As _column In _columns
                        cellValue = myGrid.DataTable.GetValue(col.fieldDescription, rowIndex).ToString.Trim
                        sql &= String.Format("{0} = N'{1}',", col.fieldName, cellValue.Replace("'", "''"))
                    Next
                    ' Drops the comma left after the last SET assignment before the WHERE clause
                    ' is added.
                    sql = sql.Substring(0, Len(sql) - 1)
                    sql &= String.Format("Where DocEntry = {0};", myGrid.DataTable.GetValue("#", rowIndex).ToString.Trim)
                End If
            Next

            If Not sql Is Nothing Then
                ' All statements go to the database as one semicolon-separated batch. The reload
                ' then sets every row back to N.
                Run_Query(sql, False)
                loadGrid()
            End If

        End Sub


        ''' <summary>
        ''' _currentCollapseLevel is kept in step with the grid, so loadGrid can restore the level
        ''' after a requery.
        ''' </summary>
        Public Sub handlebtnIncCol(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
            Dim myGrid As SAPbouiCOM.Grid
            myGrid = CType(form.Items.Item("grdData").Specific, SAPbouiCOM.Grid)
            myGrid.CollapseLevel += 1
            _currentCollapseLevel += 1
        End Sub

        Public Sub handlebtnDecCol(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
            Dim myGrid As SAPbouiCOM.Grid
            myGrid = CType(form.Items.Item("grdData").Specific, SAPbouiCOM.Grid)
            ' The level never goes below zero; at zero the press does nothing.
            If myGrid.CollapseLevel > 0 Then
                myGrid.CollapseLevel -= 1
                _currentCollapseLevel -= 1
            End If
        End Sub

        ''' <summary>
        ''' Toggles the text direction of the grid and every column, and sets the button caption to
        ''' match. loadGrid calls this with Nothing as the event, and this sub never reads the
        ''' event.
        ''' </summary>
        Public Sub handlebtnRTL(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
            Dim myGrid As SAPbouiCOM.Grid
            Try
                _rightToLeft = Not _rightToLeft
                Form_Start_Please_Wait_Message(form, Nothing)
                myGrid = _form.Items.Item("grdData").Specific
                CType(_form.Items.Item("btnRTL").Specific, SAPbouiCOM.Button).Caption = IIf(_rightToLeft, "<<", ">>").ToString
                _form.Items.Item("grdData").RightJustified = _rightToLeft
                For i As Integer = 0 To myGrid.Columns.Count - 1
                    myGrid.Columns.Item(i).RightJustified = _rightToLeft
                Next
            Finally
                Form_Stop_Please_Wait_Message(form, Nothing)
            End Try

        End Sub

        ''' <summary>
        ''' Appends one empty row marked A and puts the form in update mode so handle1 will save it.
        ''' "#" is set to the new row count, for example 6 when there were 5 rows; this is only a
        ''' display number, since the INSERT computes DocEntry itself.
        ''' </summary>
        Public Sub handlebtnAddRow(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
            Dim myGrid As SAPbouiCOM.Grid
            Dim rowCount As Integer
            Try

                _form.Freeze(True)
                myGrid = _form.Items.Item("grdData").Specific

                myGrid.DataTable.Rows.Add(1)
                rowCount = myGrid.DataTable.Rows.Count
                myGrid.DataTable.SetValue("Action", rowCount - 1, "A")
                myGrid.DataTable.SetValue("#", rowCount - 1, rowCount.ToString)

                form.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
            Finally
                _form.Freeze(False)
            End Try
        End Sub

        ''' <summary>
        ''' Throws when no grid row is selected. listenToItemEvents catches the error, shows the
        ''' message and cancels the press, so the after-action removal handler never runs.
        ''' </summary>
        Public Sub handlebtnRemRowBefore(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent, ByRef bubbleEvent As Boolean)
            Dim myGrid As SAPbouiCOM.Grid

            myGrid = _form.Items.Item("grdData").Specific
            If myGrid.Rows.SelectedRows.Count = 0 Then
                Throw New Exception(My.Resources.exNoRowsSelected)
            End If

        End Sub


#End Region

    End Class
#End Region

End Module
