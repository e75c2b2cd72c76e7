' Helpers for SAP Business One UI forms: they read, format and write matrix cells, build text and
' HTML views of a matrix, react to arrow-key and double-click events on matrices, and manage menus
' and Choose From List conditions. Matrix_Get_Cell_as_Formatted_String is the shared formatter.
' Matrix_Get_Row and Matrix_Get_as_HTML call it for each visible column, and Matrix_Get_Title
' walks the same visible columns, so titles and values line up column for column. Menu and
' condition helpers go through the module-level app object to create SAP objects and reach the
' menu tree. Get_Label_and_Item_Data pairs a field with the static text it links to.
Imports SAPbouiCOM

Partial Public Module B1

    '**********************************************************************************
    '   Function   :    Matrix_Get_Cell_as_Formatted_String()
    '   Descriptoin:    Returns the value of the Matrix as an Formatted String
    '**********************************************************************************
    Function Matrix_Get_Cell_as_Formatted_String(ByRef Form As SAPbouiCOM.Form, ByRef Matrix As SAPbouiCOM.Matrix, ByVal Row As Integer, ByVal Column As Object) As String
        ' The same pattern is used for both user and database date sources, and Matrix_Get_as_HTML
        ' looks for exactly this pattern to recognise a date cell, so the two must be changed
        ' together.
        Dim DateFormat As String = "dd/MM/yyyy"
        Dim MatrixColumn As SAPbouiCOM.Column
        ' Column is passed to Columns.Item as an Object, so it can be a column index or a column
        ' UID; Matrix_Get_Row and Matrix_Get_as_HTML pass integer indexes.
        MatrixColumn = Matrix.Columns.Item(Column)
        ' The specific control type of the cell chooses the path: edit text is formatted by its
        ' bound data type, a combo box yields its description, and any other control falls through
        ' to the literal "Unsupported" at the end.
        If TypeOf (MatrixColumn.Cells.Item(Row).Specific) Is SAPbouiCOM.EditText Then
            '****************************************************
            '   Editbox
            '****************************************************
            Dim Value As String = CType(MatrixColumn.Cells.Item(Row).Specific, SAPbouiCOM.EditText).Value.Trim
            ' A blank cell is returned before any data source lookup, so empty dates and numbers
            ' are never handed to ISODate2Date or TryParse.
            If Value = "" Then Return Value

            ' Unbound edit cells skip both data source lookups and go to the plain numeric
            ' handling in the Else branch.
            If MatrixColumn.DataBind.DataBound Then
                Dim DataSource As String = MatrixColumn.DataBind.Alias
                ' An empty TableName means the column is bound to a user data source, and the
                ' alias is then the UserDataSource UID rather than a field name.
                If MatrixColumn.DataBind.TableName = "" Then
                    '****************************************************
                    '   Userdatasource
                    '****************************************************
                    Dim DataType As SAPbouiCOM.BoDataType = Form.DataSources.UserDataSources.Item(DataSource).DataType
                    Select Case DataType
                        Case SAPbouiCOM.BoDataType.dt_DATE
                            '****************************************************
                            '   Date
                            '****************************************************
                            Return String.Format("{0:" & DateFormat & "}", ISODate2Date(Value))
                        Case SAPbouiCOM.BoDataType.dt_LONG_NUMBER, SAPbouiCOM.BoDataType.dt_SHORT_NUMBER
                            '****************************************************
                            '   Quantities
                            '****************************************************
                            Dim IntValue As Integer = 0
                            ' Parsing as Integer means a long number outside Int32 range, or text
                            ' with separators, fails the parse and is returned as typed. For
                            ' example, 1234567 becomes "1,234,567", with the current culture's
                            ' group separator.
                            If Integer.TryParse(Value, IntValue) Then
                                Return String.Format("{0:#,###,###,###,##0}", IntValue)
                            End If
                            Return Value
                        Case SAPbouiCOM.BoDataType.dt_PERCENT, SAPbouiCOM.BoDataType.dt_MEASURE, SAPbouiCOM.BoDataType.dt_PRICE, SAPbouiCOM.BoDataType.dt_QUANTITY, SAPbouiCOM.BoDataType.dt_RATE, SAPbouiCOM.BoDataType.dt_SUM
                            '****************************************************
                            '   Amounts
                            '****************************************************
                            Dim DoubleValue As Double = 0
                            ' Every amount-like type shares two decimals. For example, 1234.5
                            ' becomes "1,234.50" with the current culture's separators, and text
                            ' that will not parse comes back unchanged.
                            If Double.TryParse(Value, DoubleValue) Then
                                Return String.Format("{0:#,###,###,###,##0.00}", DoubleValue)
                            End If
                            Return Value
                        Case Else
                            Return Value
                    End Select
                Else
                    '****************************************************
                    '   Database dataSource
                    '****************************************************
                    Dim Type As SAPbouiCOM.BoFieldsType = Form.DataSources.DBDataSources.Item(MatrixColumn.DataBind.TableName).Fields.Item(DataSource).Type
                    Select Case Type
                        Case SAPbouiCOM.BoFieldsType.ft_Date
                            '****************************************************
                            '   Date
                            '****************************************************
                            Return String.Format("{0:" & DateFormat & "}", ISODate2Date(Value))
                        ' These integer and amount cases apply the same patterns as the user data
                        ' source branch above.
                        Case SAPbouiCOM.BoFieldsType.ft_Integer, SAPbouiCOM.BoFieldsType.ft_ShortNumber
                            '****************************************************
                            '   Quantities
                            '****************************************************
                            Dim IntValue As Integer = 0
                            If Integer.TryParse(Value, IntValue) Then
                                Return String.Format("{0:#,###,###,###,##0}", IntValue)
                            End If
                            Return Value
                        Case SAPbouiCOM.BoFieldsType.ft_Float, SAPbouiCOM.BoFieldsType.ft_Quantity, SAPbouiCOM.BoFieldsType.ft_Price, SAPbouiCOM.BoFieldsType.ft_Rate, SAPbouiCOM.BoFieldsType.ft_Measure, SAPbouiCOM.BoFieldsType.ft_Sum, SAPbouiCOM.BoFieldsType.ft_Percent
                            '****************************************************
                            '   Amounts
                            '****************************************************
                            Dim DoubleValue As Double = 0
                            If Double.TryParse(Value, DoubleValue) Then
                                Return String.Format("{0:#,###,###,###,##0.00}", DoubleValue)
                            End If
                            Return Value
                        Case Else
                            Return Value
                    End Select
                End If
            Else
                '****************************************************
                '   PenCount
                '****************************************************
                Dim penCount As Double = 0
                ' With no binding there is no type to go by, so any text that parses as a number
                ' gets two decimals ("7" becomes "7.00"). Anything else, including date text, is
                ' returned raw.
                If Double.TryParse(Value, penCount) Then
                    Return String.Format("{0:#,###,###,###,##0.00}", penCount)
                Else
                    Return Value
                End If
            End If
        ElseIf TypeOf (MatrixColumn.Cells.Item(Row).Specific) Is SAPbouiCOM.ComboBox Then
            '****************************************************
            '   Combobox
            '****************************************************
            Dim ComboBox As SAPbouiCOM.ComboBox
            ComboBox = CType(MatrixColumn.Cells.Item(Row).Specific, SAPbouiCOM.ComboBox)
            If ComboBox.Selected IsNot Nothing Then
                ' The description is returned, not the key; Matrix_Get_Value returns the key
                ' instead.
                Return ComboBox.Selected.Description
            Else
                Return ""
            End If
        End If
        ' Reached only for cell controls that are neither edit text nor combo box.
        Return "Unsupported"
    End Function


#Region "B1_Matrix_Get_Title()"
    '**********************************************************************************
    '   Function   :    Matrix_Get_Title()
    '   Descriptoin:    Returns the titles of the visible columns
    '   Parameter  :    Matrix - SBO Matrix object
    '                   Seperator - Defaults to ", ".  Value seperates the titles returned.
    '**********************************************************************************
    Function Matrix_Get_Title(ByRef Matrix As SAPbouiCOM.Matrix, Optional ByVal Seperator As String = ", ") As String
        ' Title stays Nothing until the first visible column, so no separator is placed before it.
        ' A matrix with no visible columns returns Nothing. Two visible columns titled Code and
        ' Name give "Code, Name".
        Dim Title As String = Nothing
        For ColumnIndex As Integer = 0 To Matrix.Columns.Count - 1
            Dim Column As SAPbouiCOM.Column = Matrix.Columns.Item(ColumnIndex)
            If Not Column.Visible Then Continue For
            If Title Is Nothing Then
                Title = Column.Title
            Else
                Title = Title & Seperator & Column.Title
            End If
        Next
        Return Title
    End Function
#End Region


#Region "B1_Matrix_Get_Row()"
    '**********************************************************************************
    '   Function   :    Matrix_Get_Row()
    '   Descriptoin:    Returns the formatted values of the visible columns of a row
    '   Parameter  :    Matrix - SBO Matrix object
    '                   Row - Row Number of interest.
    '                   Seperator - Defaults to ", ".  Value seperates the data returned.
    '**********************************************************************************
    Function Matrix_Get_Row(ByRef Form As SAPbouiCOM.Form, ByRef Matrix As SAPbouiCOM.Matrix, ByVal Row As Integer, Optional ByVal Seperator As String = ", ") As String
        Dim RowText As String = Nothing
        For ColumnIndex As Integer = 0 To Matrix.Columns.Count - 1
            Dim Column As SAPbouiCOM.Column = Matrix.Columns.Item(ColumnIndex)
            If Not Column.Visible Then Continue For
            ' Passing the integer index keeps the formatter on the same column this loop found
            ' visible, so the result lines up with Matrix_Get_Title for the same matrix.
            Dim CellValue As String = Matrix_Get_Cell_as_Formatted_String(Form, Matrix, Row, ColumnIndex)
            If RowText Is Nothing Then
                RowText = CellValue
            Else
                RowText = RowText & Seperator & CellValue
            End If
        Next
        Return RowText
    End Function

    '**********************************************************************************
    '   Function   :    Matrix_IsEmpty()
    '   Descriptoin:    Returns True if the column has no value in any row
    '**********************************************************************************
    Function Matrix_IsEmpty(ByRef Form As SAPbouiCOM.Form, ByVal MatrixUID As String, ByVal Column As Object) As Boolean
        ' Only the matrix UID is passed in, and the matrix is resolved from the form's items.
        Dim Matrix As SAPbouiCOM.Matrix = CType(Form.Items.Item(MatrixUID).Specific, SAPbouiCOM.Matrix)
        ' Emptiness is judged from the bound DBDataSource rows, not from the matrix cells, so
        ' values typed but not yet flushed to the data source are not seen.
        If Matrix.Columns.Item(Column).DataBind.TableName <> "" Then
            Dim DBDataSource As SAPbouiCOM.DBDataSource = Form.DataSources.DBDataSources.Item(Matrix.Columns.Item(Column).DataBind.TableName)
            Dim DataSource As String = Matrix.Columns.Item(Column).DataBind.Alias
            Dim Size As Integer = DBDataSource.Size
            ' DBDataSource rows are 0-based. A Size of 0 skips the loop and reports the column as
            ' empty.
            For Row As Integer = 0 To Size - 1
                Dim Value As String = DBDataSource.GetValue(DataSource, Row).Trim
                If Value <> "" Then Return False
            Next
        Else
            ' Columns with no table binding, whether user-bound or unbound, are rejected rather
            ' than checked.
            Throw New Exception("Cannot handle this kind of matrix")
        End If
        Return True
    End Function

    '**********************************************************************************
    '   Name:    Matrix_Handle_DBDataSource_Bound_Matrix_After()
    '   Descriptoin:    
    '   Returns    :
    '   Parameter  : 
    '**********************************************************************************
#Region "B1_Matrix_Handle_After()"
    Sub Matrix_Handle_DBDataSource_Bound_Matrix_After(ByRef Form As SAPbouiCOM.Form, ByRef ItemEvent As SAPbouiCOM.ItemEvent)
        ' Only the after-action phase of a key-down is handled, so navigation happens once the key
        ' has been processed.
        If ItemEvent.BeforeAction = True Then Exit Sub
        If ItemEvent.EventType <> SAPbouiCOM.BoEventTypes.et_KEY_DOWN Then Exit Sub


        Dim Matrix As SAPbouiCOM.Matrix = CType(Form.Items.Item(ItemEvent.ItemUID).Specific, SAPbouiCOM.Matrix)
        ' Key codes 40, 38, 37 and 39 are the standard down, up, left and right arrow codes. Only
        ' down and up move the focus; the left and right branches do nothing.
        If ItemEvent.CharPressed = 40 Then
            '*******************************************************************************************************
            '   Moving down 
            '*******************************************************************************************************
            If Matrix.RowCount = ItemEvent.Row Then
                '*******************************************************************************************************
                '   Add Row
                '*******************************************************************************************************
                Dim DBDataSourceTableName As String
                ' Down on the last row adds a row. The table for the new row is taken from column
                ' 0's binding, so the matrix is expected to be bound to a single DBDataSource
                ' table.
                DBDataSourceTableName = Matrix.Columns.Item(0).DataBind.TableName

                ' Handle_Add_Row_After receives the matrix UID and table name. Afterwards RowCount
                ' is read again, so the click lands on the newly added last row.
                Handle_Add_Row_After(Form, ItemEvent.ItemUID, DBDataSourceTableName, Nothing, Nothing)
                ' The focus goes to column 1 of the new row, not the column the user was in.
                Matrix.Columns.Item(1).Cells.Item(Matrix.RowCount).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            Else
                '*******************************************************************************************************
                '   Goto next row
                '*******************************************************************************************************
                Matrix.Columns.Item(ItemEvent.ColUID).Cells.Item(ItemEvent.Row + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            End If
        ElseIf ItemEvent.CharPressed = 38 Then
            ' Matrix rows are 1-based, so up on row 1 leaves the focus where it is.
            If ItemEvent.Row > 1 Then
                Matrix.Columns.Item(ItemEvent.ColUID).Cells.Item(ItemEvent.Row - 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            End If
        ElseIf ItemEvent.CharPressed = 37 Then
            '*******************************************************************************************************
            '   Left
            '*******************************************************************************************************
            Try
            Catch ex As Exception
            End Try
        ElseIf ItemEvent.CharPressed = 39 Then
            '*******************************************************************************************************
            '   Right
            '*******************************************************************************************************
        End If
    End Sub
#End Region


#Region "B1_Matrix_Get_as_HTML()"
    '**********************************************************************************
    '   Name:    Matrix_Get_as_HTML()
    '   Descriptoin:    
    '   Returns    :
    '   Parameter  : 
    '                   Table_Attributes - Appended Table Attributes  <table {Table_Attributes}>
    '**********************************************************************************
    Function Matrix_Get_as_HTML(ByRef Form As SAPbouiCOM.Form, ByRef Matrix As SAPbouiCOM.Matrix, Optional ByVal Table_Attributes As String = Nothing) As String
        ' Table_Attributes is placed straight inside the opening tag; with Nothing the tag becomes
        ' "<table  >".
        Dim HTML As String = "<table " & Table_Attributes & " >"
        '****************************************************************
        '   Heading
        '****************************************************************
        HTML = HTML & "<thead>"
        HTML = HTML & "<tr>"
        ' Hidden columns are skipped in both the heading and each body row, so every row has as
        ' many cells as the heading.
        For C_COL As Integer = 0 To Matrix.Columns.Count - 1
            Dim Column As SAPbouiCOM.Column = Matrix.Columns.Item(C_COL)
            If Column.Visible = False Then Continue For
            HTML = HTML & "<th>" & Column.Title & "</th>"
        Next
        HTML = HTML & "</tr>"
        HTML = HTML & "</thead>"
        '****************************************************************
        '   Body
        '****************************************************************
        HTML = HTML & "<tbody>"
        ' The loop runs from 1 to RowCount because matrix rows are 1-based; an empty matrix yields
        ' a table with a heading and an empty body.
        For C_ROW As Integer = 1 To Matrix.RowCount
            HTML = HTML & "<tr>"
            For CCOL As Integer = 0 To Matrix.Columns.Count - 1
                If Matrix.Columns.Item(CCOL).Visible = False Then Continue For

                ' Cell text comes from the shared formatter, so numbers carry group separators and
                ' combo boxes show descriptions.
                Dim Cell As String = Matrix_Get_Cell_as_Formatted_String(Form, Matrix, C_ROW, CCOL)
                ' A date cell, already formatted as dd/MM/yyyy, is reformatted to the company date
                ' format.
                Dim Dt As Date
                ' Any cell text that exactly matches dd/MM/yyyy is converted, whatever column type
                ' produced it. For example, "05/03/2024" is parsed as 5 March and rewritten in the
                ' format returned by Company_Get_Date_Format_String.
                If Date.TryParseExact(Cell, "dd/MM/yyyy", Nothing, Globalization.DateTimeStyles.None, Dt) Then
                    Cell = Dt.ToString(Company_Get_Date_Format_String())
                End If

                ' "&nbsp;" keeps empty cells from collapsing in the rendered table.
                If Cell = "" Or Cell Is Nothing Then
                    Cell = "&nbsp;"
                End If

                ' Cell text, including the combo descriptions and titles above, is inserted as it
                ' is.
                HTML = HTML & "<td>" & Cell & "</td>"
            Next
            HTML = HTML & "</tr>"
        Next
        HTML = HTML & "</tbody>"
        HTML = HTML & "</table>"


        Return HTML
    End Function
#End Region


#Region "B1_Matrix_Handle_DoubleClick_Sorting()"
    '**********************************************************************************
    '   Name:    Matrix_Handle_DoubleClick_Sorting()
    '   Descriptoin:    Sorts the child table by the double clicked column
    '**********************************************************************************
    Sub Matrix_Handle_DoubleClick_Sorting(ByRef Form As SAPbouiCOM.Form, ByRef ItemEvent As SAPbouiCOM.ItemEvent)

        ' Other event types leave before the wait message is shown.
        If ItemEvent.EventType <> SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK Then Exit Sub

        Try
            ' The wait message starts before the row check. The Finally block therefore stops it
            ' on every exit, including the early Exit Sub and any thrown exception.
            Form_Start_Please_Wait_Message(Form, Nothing)
            ' Only a double click on the column header, which the event reports as row 0, triggers
            ' sorting; a double click on a data row does nothing.
            If ItemEvent.Row <> 0 Then
                Exit Sub
            End If

            ' Sorting ends by reloading the document in find mode, so a form in update mode is
            ' refused and its edits are not discarded.
            If Form.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                Throw New Exception(My.Resources.Resources.exFormInUpdateMode)
            End If

            Dim Matrix As SAPbouiCOM.Matrix = CType(Form.Items.Item(ItemEvent.ItemUID).Specific, SAPbouiCOM.Matrix)
            Dim DataSource As String = Matrix.Columns.Item(ItemEvent.ColUID).DataBind.Alias
            Dim TableName As String = Matrix.Columns.Item(ItemEvent.ColUID).DataBind.TableName


            Dim IsNumeric As Boolean = False
            With Form.DataSources.DBDataSources.Item(TableName).Fields
                ' Only ft_Integer and ft_Float count as numeric here. Other numeric field types,
                ' such as sums or prices, are passed to Table_Sort_Child with IsNumeric False.
                If .Item(DataSource).Type = SAPbouiCOM.BoFieldsType.ft_Integer _
                    OrElse .Item(DataSource).Type = SAPbouiCOM.BoFieldsType.ft_Float _
                    Then
                    IsNumeric = True
                End If
            End With
            ' The document key is read from row 0 of the form's first DBDataSource, which is taken
            ' as the header table of the document.
            Dim DocEntry As String = Form.DataSources.DBDataSources.Item(0).GetValue("DocEntry", 0)
            ' Table_Sort_Child gets the child table, the document key, the bound field alias and
            ' the numeric flag; the matrix itself is not reordered here.
            Table_Sort_Child(TableName, DocEntry, DataSource, IsNumeric)
            ' Switching to find mode and searching by DocEntry reloads the same document, so the
            ' matrix shows the rows in their new order.
            Form.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
            Form.Items.Item("DocEntry").Enabled = True
            CType(Form.Items.Item("DocEntry").Specific, SAPbouiCOM.EditText).Value = DocEntry
            ' Clicking item "1", the form's standard OK/Find button, runs the search with the
            ' DocEntry set just above.
            Form.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        Finally
            Form_Stop_Please_Wait_Message(Form, Nothing)
        End Try
    End Sub
#End Region


#End Region
#Region "Row"
    '**********************************************************************************
    '   Function   :    Matrix_Set_Cell_Value()
    '   Descriptoin:    Sets the Matrix cell value
    '**********************************************************************************
    Sub Matrix_Set_Cell_Value(ByRef Matrix As SAPbouiCOM.Matrix, ByVal Column As Object, ByVal Row As Integer, ByVal Value As String)
        Dim MatrixColumn As SAPbouiCOM.Column

        ' Column is passed as an Object, so it may be an index or a UID. It is used both to fetch
        ' the column and in each GetCellSpecific call.
        MatrixColumn = Matrix.Columns.Item(Column)
        ' Read-only columns are refused before any write is tried.
        If MatrixColumn.Editable Then
            Try
                Select Case MatrixColumn.Type
                    Case SAPbouiCOM.BoFormItemTypes.it_EDIT, SAPbouiCOM.BoFormItemTypes.it_LINKED_BUTTON
                        CType(Matrix.GetCellSpecific(Column, Row), SAPbouiCOM.EditText).Value = Value
                    Case SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX
                        ' Only the exact text "Y" checks the box; any other value, including "y"
                        ' or empty, clears it.
                        CType(Matrix.GetCellSpecific(Column, Row), SAPbouiCOM.CheckBox).Checked = (Value = "Y")
                    Case SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX
                        ' The value is passed to ComboBox.Select with its default search mode, and
                        ' a value that matches no entry raises an exception.
                        CType(Matrix.GetCellSpecific(Column, Row), SAPbouiCOM.ComboBox).Select(Value)
                    Case Else
                        Throw New Exception("Column type not supported")
                End Select
            Catch ex As Exception
                ' Every failure in the Try, including the unsupported-type exception thrown just
                ' above, is rewrapped with the column title, row, value and inner message.
                Throw New Exception(String.Format(My.Resources.Resources.exMatrixCellCannotBeModified, MatrixColumn.Title, Row, Value, ex.Message))
            End Try
        Else
            Throw New Exception(String.Format(My.Resources.Resources.exMatrixCellCannotBeEdited, MatrixColumn.Title))
        End If
    End Sub

    '**********************************************************************************
    '   Function   :    Matrix_Get_Value()
    '   Descriptoin:    Returns the value of the Matrix
    '**********************************************************************************
    Function Matrix_Get_Value(ByRef Matrix As SAPbouiCOM.Matrix, ByVal Column As Object, ByVal Row As Integer, ByVal Type As SAPbouiCOM.BoFormItemTypes) As String
        ' The result starts as Nothing, which is what a combo box with no selection returns.
        Matrix_Get_Value = Nothing
        ' The control type is supplied by the caller rather than read from the column, so it must
        ' match the column's actual control.
        Select Case Type
            Case SAPbouiCOM.BoFormItemTypes.it_EDIT, SAPbouiCOM.BoFormItemTypes.it_LINKED_BUTTON
                ' Edit text values are trimmed, unlike the raw value Matrix_Set_Cell_Value writes.
                Matrix_Get_Value = CType(Matrix.GetCellSpecific(Column, Row), SAPbouiCOM.EditText).Value.Trim
            Case SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX
                Dim ComboBox As SAPbouiCOM.ComboBox
                ComboBox = CType(Matrix.GetCellSpecific(Column, Row), SAPbouiCOM.ComboBox)
                If ComboBox.Selected IsNot Nothing Then
                    ' The key (Value) of the selected entry is returned, not the description shown
                    ' by Matrix_Get_Cell_as_Formatted_String.
                    Matrix_Get_Value = ComboBox.Selected.Value.Trim
                End If
            Case Else
                ' Check boxes and all other control types are not readable here.
                Throw New Exception("Column type not supported")
        End Select
    End Function
#End Region

#Region "SAP Menu"
#Region "B1_Menu_Add()"
    Function Menu_Add(ByVal fatherMenuUID As String, ByVal menuUID As String, ByVal caption As String, Optional ByVal position As Integer = -1, Optional ByVal type As BoMenuType = BoMenuType.mt_STRING) As SAPbouiCOM.MenuItem
        Dim Menus As SAPbouiCOM.Menus
        Dim Menu As SAPbouiCOM.MenuItem
        Menus = app.Menus

        ' fatherMenuUID is a backslash-separated path of menu UIDs. Each segment is looked up
        ' inside the submenus of the one before, so "A\B" places the new menu under B, which sits
        ' under A. An empty path adds the menu at the top level.
        If fatherMenuUID <> "" Then
            '********************************************************************************
            '   Moving down the menu's
            '********************************************************************************
            For Each MenuItem As String In fatherMenuUID.Split("\"c)
                ' Menus.Item on a UID that is not present may throw before the Nothing check is
                ' reached.
                Menus = Menus.Item(MenuItem).SubMenus
                If Menus Is Nothing Then
                    Throw New Exception(String.Format("Menu UID {0} does not exist", MenuItem))
                End If
            Next
        End If

        '********************************************************************************
        '   Create Menus
        '********************************************************************************
        Dim oCreationPackage As MenuCreationParams
        ' The creation parameters come from the application object and carry caption, UID and menu
        ' type, all fixed before AddEx.
        oCreationPackage = app.CreateObject(BoCreatableObjectType.cot_MenuCreationParams)

        oCreationPackage.String() = caption
        oCreationPackage.UniqueID = menuUID
        oCreationPackage.Type() = type

        ' The default of -1 leaves Position unset, and the application places the menu itself.
        If position > -1 Then oCreationPackage.Position() = position

        Try
            ' If AddEx fails, the menu is assumed to exist already and is fetched by UID from the
            ' same parent. Repeated calls with the same UID therefore return the existing item
            ' rather than failing.
            Menu = Menus.AddEx(oCreationPackage)
        Catch ex As Exception
            '********************************************************************************
            '   Menu Already Exists
            '********************************************************************************
            Menu = Menus.Item(menuUID)
        End Try
        Return Menu

    End Function
#End Region
#Region "B1_Menu_Remove()"
    '**********************************************************************************
    '   Function   :    Menu_Remove()
    '   Descriptoin:    Removes a menu
    '**********************************************************************************
    Function Menu_Remove(ByVal menuUID As String) As Boolean
        ' Every exception from RemoveEx, including a menu that is not present, becomes a False
        ' result instead of propagating.
        Try
            app.Menus.RemoveEx(menuUID)
            Menu_Remove = True
        Catch ex As Exception
            Menu_Remove = False
        End Try
    End Function
#End Region
#End Region

#Region "Choose From List"
    '**********************************************************************************
    '   Function   :    CFL_Set_Conditions()
    '   Descriptoin:    Set's the CFL Condition
    '**********************************************************************************
    Sub CFL_Set_Conditions(ByRef Form As SAPbouiCOM.Form, ByVal CFLUID As String, ByVal FieldAlias As String, ByVal Operation As BoConditionOperation, Optional ByVal Value As String = Nothing)
        Dim CFL As SAPbouiCOM.ChooseFromList
        Dim BrowseBPSCond As SAPbouiCOM.Conditions
        Dim loBPCond As SAPbouiCOM.Condition

        ' Form.ChooseFromLists.Item looks the CFL up by its UID on the given form.
        CFL = Form.ChooseFromLists.Item(CFLUID)
        ' A fresh Conditions collection is built, so any conditions already on the CFL are
        ' replaced by this single one.
        BrowseBPSCond = app.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_Conditions)
        loBPCond = BrowseBPSCond.Add
        loBPCond.Alias = FieldAlias
        loBPCond.Operation = Operation
        ' When no value is given, CondVal is left unset and only the alias and operation are
        ' stored.
        If Value IsNot Nothing Then
            loBPCond.CondVal = Value
        End If
        ' The conditions only take effect once they are passed back through SetConditions.
        CFL.SetConditions(BrowseBPSCond)
    End Sub

    '**********************************************************************************
    '   Function   :    CFL_Add_Conditions()
    '   Descriptoin:    Adds to the CFL Condition
    '**********************************************************************************
    Sub CFL_Add_Conditions(ByRef Form As SAPbouiCOM.Form, ByVal CFLUID As String, ByVal FieldAlias As String, ByVal Operation As BoConditionOperation, Optional ByVal Value As String = Nothing, Optional ByVal Relationship As BoConditionRelationship = BoConditionRelationship.cr_AND)
        Dim CFL As SAPbouiCOM.ChooseFromList
        Dim BrowseBPSCond As SAPbouiCOM.Conditions
        Dim loBPCond As SAPbouiCOM.Condition

        CFL = Form.ChooseFromLists.Item(CFLUID)
        ' The CFL's current conditions are read first, so the new condition is added to them
        ' rather than replacing them.
        BrowseBPSCond = CFL.GetConditions
        ' With no conditions yet, this falls back to CFL_Set_Conditions, and the Relationship
        ' argument has no effect.
        If BrowseBPSCond.Count = 0 Then
            CFL_Set_Conditions(Form, CFLUID, FieldAlias, Operation, Value)
        Else
            loBPCond = BrowseBPSCond.Item(BrowseBPSCond.Count - 1)
            ' A condition's Relationship links it to the condition after it, so it is set on the
            ' current last entry. With existing condition A and a new condition B added with
            ' cr_OR, the list reads A OR B.
            loBPCond.Relationship = Relationship
            loBPCond = BrowseBPSCond.Add
            loBPCond.Alias = FieldAlias
            loBPCond.Operation = Operation
            If Value IsNot Nothing Then loBPCond.CondVal = Value
            ' The extended collection is written back with SetConditions so the CFL applies it.
            CFL.SetConditions(BrowseBPSCond)
        End If
    End Sub

    '**********************************************************************************
    '   Function   :    CFL_UnSet_Conditions()
    '   Descriptoin:    UnSet's the CFL Condition
    '**********************************************************************************
    Sub CFL_UnSet_Conditions(ByRef Form As SAPbouiCOM.Form, ByVal CFLUID As String)
        Dim CFL As SAPbouiCOM.ChooseFromList
        CFL = Form.ChooseFromLists.Item(CFLUID)
        ' Passing Nothing to SetConditions removes the filter set by CFL_Set_Conditions and
        ' CFL_Add_Conditions.
        CFL.SetConditions(Nothing)
    End Sub
#End Region

#Region "Labels"
    '**********************************************************************************
    '   Function   :    Get_Label_and_Item_Data()
    '   Descriptoin:    Returns the related label caption and item value.
    '               Format "Label: Value"
    '**********************************************************************************
    Function Get_Label_and_Item_Data(ByVal FormUID As String, ByVal ItemUID As String, Optional ByVal Seperator As String = ": ") As String
        Dim Form As SAPbouiCOM.Form = app.Forms.Item(FormUID)
        ' The form is resolved by UID through app.Forms, and the work is done in the Form overload
        ' below.
        Return Get_Label_and_Item_Data(Form, ItemUID, Seperator)
    End Function

    Function Get_Label_and_Item_Data(ByVal Form As SAPbouiCOM.Form, ByVal ItemUID As String, Optional ByVal Seperator As String = ": ") As String
        Dim LabelCaption As String = Nothing
        ' The label is found through the item's LinkTo property. It is used only when that linked
        ' item is a static text; otherwise no label is added.
        Dim RelatedLabelItemUID As String = Form.Items.Item(ItemUID).LinkTo.Trim
        If RelatedLabelItemUID <> "" AndAlso TypeOf (Form.Items.Item(RelatedLabelItemUID).Specific) Is SAPbouiCOM.StaticText Then
            LabelCaption = CType(Form.Items.Item(RelatedLabelItemUID).Specific, SAPbouiCOM.StaticText).Caption
        End If

        Dim ItemValue As String = Nothing
        ' Edit text gives its trimmed value and a combo box gives its description; any other item
        ' type, or a combo box with no selection, leaves the value Nothing.
        If TypeOf (Form.Items.Item(ItemUID).Specific) Is SAPbouiCOM.EditText Then
            ItemValue = CType(Form.Items.Item(ItemUID).Specific, SAPbouiCOM.EditText).Value.Trim
        ElseIf TypeOf (Form.Items.Item(ItemUID).Specific) Is SAPbouiCOM.ComboBox Then
            Dim ComboBox As SAPbouiCOM.ComboBox
            ComboBox = CType(Form.Items.Item(ItemUID).Specific, SAPbouiCOM.ComboBox)
            If ComboBox.Selected IsNot Nothing Then
                ItemValue = ComboBox.Selected.Description
            End If
        End If

        Dim Value As String = ItemValue
        ' With a label, the result is "label + separator + value", for example "Customer: C001".
        ' Without one, only the value is returned, which may be Nothing.
        If LabelCaption IsNot Nothing Then Value = LabelCaption & Seperator & ItemValue

        Return Value
    End Function
#End Region

End Module
