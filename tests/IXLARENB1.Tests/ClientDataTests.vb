Imports IXLAREN
Imports UI = SAPbouiCOM

''' <summary>
''' Grids, matrices, DB data sources, combo boxes and choose-from-lists on a client form, as an add-on
''' and its user work with them (J45-J49, the parts that need no database).
''' </summary>
Public Class ClientDataTests
    ''' <summary>
    ''' Each test instance connects through StartTests.Connect; the app field is used to read what
    ''' the client showed, namely the status bar text and the last message box.
    ''' </summary>
    Private ReadOnly app As UI.Application = StartTests.Connect()
    Private ReadOnly f As UI.Form
    Private ReadOnly lines As UI.DBDataSource

    ''' <summary>
    ''' Form "TSTD": grid "grd" on data table dtGrid (#, Code, Qty: 1 A1 2 / 2 b2 3.5 / 3 A3 1),
    ''' matrix "mtx" on @LINES (LineId, U_Item, U_Qty, U_Kind: 1 I1 5 A / 2 I2 7 B / 3 I1 9 A),
    ''' matrix "mtxU" on user data sources, combo "cmb", edit "txtCard" with a choose-from-list.
    ''' </summary>
    Public Sub New()
        ' Listeners are reached through B1.eventListener rather than through this form, so they
        ' are cleared before the form is built. Handlers that another test registered for form
        ' type "TSTD" therefore do not react to this test's clicks.
        B1.eventListener.removeListeners()
        f = B1.form_loadFromXML(
            <Application><forms><action type="add"><form FormType="TSTD" uid="x" mode="1">
                <datasources>
                    <dbdatasources><action type="add"><datasource tablename="@LINES"/><datasource tablename="@COPY"/></action></dbdatasources>
                    <userdatasources><action type="add">
                        <datasource uid="udsItem" type="9" size="20"/><datasource uid="udsQty" type="6"/>
                        <datasource uid="udsCard" type="9" size="15"/><datasource uid="udsName" type="9" size="100"/>
                    </action></userdatasources>
                    <DataTables><DataTable Uid="dtGrid"><Columns>
                        <Column Uid="#" Type="2"/><Column Uid="Code" Type="1" MaxLength="20"/><Column Uid="Qty" Type="7"/>
                    </Columns></DataTable></DataTables>
                </datasources>
                <ChooseFromListCollection><action type="add">
                    <ChooseFromList UniqueID="cflCard" ObjectType="2" MultiSelection="0"/>
                    <ChooseFromList UniqueID="cflItem" ObjectType="4" MultiSelection="1"/>
                </action></ChooseFromListCollection>
                <items><action type="add">
                    <item uid="lblPlsWait" type="8" visible="0"><specific caption=""/></item>
                    <item uid="grd" type="128"><specific SelectionMode="1" DataTable="dtGrid"/></item>
                    <item uid="mtx" type="127"><specific SelectionMode="1"><columns><action type="add">
                        <column uid="LineId" type="16" title="#" editable="0"><databind databound="1" table="@LINES" alias="LineId"/></column>
                        <column uid="U_Item" type="16" title="Item" ChooseFromListUID="cflItem" ChooseFromListAlias="ItemCode"><databind databound="1" table="@LINES" alias="U_Item"/></column>
                        <column uid="U_Qty" type="16" title="Qty"><databind databound="1" table="@LINES" alias="U_Qty"/></column>
                        <column uid="U_Kind" type="113" title="Kind"><databind databound="1" table="@LINES" alias="U_Kind"/>
                            <ValidValues><action type="add"><ValidValue value="A" description="Alpha"/><ValidValue value="B" description="Beta"/></action></ValidValues></column>
                    </action></columns></specific></item>
                    <item uid="mtxU" type="127"><specific SelectionMode="1"><columns><action type="add">
                        <column uid="Item" type="16" title="Item"><databind databound="1" table="" alias="udsItem"/></column>
                        <column uid="Qty" type="16" title="Qty" editable="0"><databind databound="1" table="" alias="udsQty"/></column>
                    </action></columns></specific></item>
                    <item uid="cmb" type="113"/>
                    <item uid="txtCard" type="16"><specific ChooseFromListUID="cflCard" ChooseFromListAlias="CardCode"><databind databound="1" table="" alias="udsCard"/></specific></item>
                    <item uid="btnAdd" type="4"><specific caption="Add"/></item>
                    <item uid="btnRem" type="4"><specific caption="Remove"/></item>
                </action></items>
            </form></action></forms></Application>.ToString())
        ' The grid's data table starts with no rows. Rows.Add(3) creates them and the loop fills
        ' row indexes 0 to 2. The later tests rely on this data: Code is A1, b2, A3 and Qty is 2,
        ' 3.5, 1.
        Dim table = f.DataSources.DataTables.Item("dtGrid")
        table.Rows.Add(3)
        For r = 0 To 2
            table.SetValue("#", r, r + 1)
            table.SetValue("Code", r, {"A1", "b2", "A3"}(r))
            table.SetValue("Qty", r, {2, 3.5, 1}(r))
        Next
        ' The @LINES records are built in code through InsertRecord and SetValue. Nothing is read
        ' from the database.
        lines = f.DataSources.DBDataSources.Item("@LINES")
        For r = 0 To 2
            lines.InsertRecord(r)
            lines.SetValue("LineId", r, CStr(r + 1))
            lines.SetValue("U_Item", r, {"I1", "I2", "I1"}(r))
            lines.SetValue("U_Qty", r, {"5", "7", "9"}(r))
            lines.SetValue("U_Kind", r, {"A", "B", "A"}(r))
        Next
        ' The matrix shows DB data source records only after LoadFromDataSource. Without this
        ' call, the matrix would have no rows and every matrix assertion would read empty cells.
        Matrix.LoadFromDataSource()
    End Sub

    Private ReadOnly Property Grid As UI.Grid
        Get
            Return f.Items.Item("grd").Specific
        End Get
    End Property

    Private ReadOnly Property Matrix As UI.Matrix
        Get
            Return f.Items.Item("mtx").Specific
        End Get
    End Property

    ''' <summary>Records chosen in a choose-from-list: one column, one row per value.</summary>
    Private Function Chosen(column As String, ParamArray values() As String) As UI.DataTable
        ' Each new table gets the current table count in its name, for example "chosen1" and then
        ' "chosen2". One test can therefore build several picks on the same form without reusing a
        ' table UID.
        Dim table = f.DataSources.DataTables.Add("chosen" & f.DataSources.DataTables.Count)
        table.Columns.Add(column, UI.BoFieldsType.ft_AlphaNumeric, 50)
        table.Rows.Add(values.Length)
        For r = 0 To values.Length - 1
            table.SetValue(column, r, values(r))
        Next
        Return table
    End Function

    <Fact>
    Public Sub J45_grid_is_searched_summed_sorted_and_its_rows_added_and_removed_by_buttons()
        ' The search compares case-insensitively, so "a*" matches A1 and A3. Only A3 also has Qty
        ' 1, so the expected result is its zero-based row index, 2.
        Assert.Equal(2, B1.Grid_Search(Grid, "Code", "a*", "Qty", "1", Case_Sensitive:=False))
        ' With the default case handling, "a*" matches neither A1 nor A3. The test therefore
        ' expects the comparison to be case-sensitive when the flag is omitted, and -1 means no
        ' row matched.
        Assert.Equal(-1, B1.Grid_Search(Grid, "Code", "a*"))
        Assert.Equal("#, Code, Qty", B1.Grid_Get_Title(Grid))
        Assert.Equal("2, b2, 3.5", B1.Grid_Get_Row(Grid, 1))
        ' With collapse level 1, the test expects row 1 to read as the first data row. The level
        ' is set back to 0 afterwards so that the sums below see the plain rows.
        Grid.CollapseLevel = 1
        Assert.Equal("1, A1, 2", B1.Grid_Get_Row(Grid, 1))
        Grid.CollapseLevel = 0
        ' Qty sums to 2 + 3.5 + 1 = 6.5. A text column such as Code yields NaN instead of a
        ' number, and the "#" column sums to 1 + 2 + 3 = 6.
        Assert.Equal(6.5, B1.Grid_Sum_Column(Grid, "Qty"))
        Assert.True(Double.IsNaN(B1.Grid_Sum_Column(Grid, "Code")))
        Assert.Equal(6.0, B1.Grid_Sum_Column(Grid, "#"))
        Assert.True(B1.Grid_Column_Exists(Grid, "Qty"))
        Assert.False(B1.Grid_Column_Exists(Grid, "Price"))
        Assert.False(B1.Grid_IsEmpty(Grid, "Code"))
        ' The test checks only one effect of this call: afterwards the Code column is no longer
        ' editable.
        B1.Grid_Set_Columns_Properties(Grid, True, False, True)
        Assert.False(Grid.Columns.Item("Code").Editable)

        ' A double-click on a column sorts the rows by it.
        B1.eventListener.addItemEventListenerAfter("TSTD", "grd", UI.BoEventTypes.et_DOUBLE_CLICK, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) B1.Grid_Handle_DoubleClick_Sorting(form, ev))
        ' Row -1 is the column title, and True makes the click a double-click. The rows end up as
        ' A1, A3, b2, sorted ascending by Code.
        Grid.Columns.Item("Code").Click(-1, True)
        Assert.Equal({"A1", "A3", "b2"}, Enumerable.Range(0, 3).Select(Function(r) CStr(Grid.DataTable.GetValue("Code", r))))

        ' Add and Remove buttons; removing needs a selected row and renumbers "#".
        B1.eventListener.addItemEventListenerAfter("TSTD", "btnAdd", UI.BoEventTypes.et_ITEM_PRESSED, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) B1.Handle_Add_Grid_Row_After(form, "grd", ev))
        B1.eventListener.addItemEventListenerBefore("TSTD", "btnRem", UI.BoEventTypes.et_ITEM_PRESSED, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent, ByRef bubble As Boolean) B1.Handle_Rem_Grid_Row_Before(form, ev, bubble, "grd"))
        B1.eventListener.addItemEventListenerAfter("TSTD", "btnRem", UI.BoEventTypes.et_ITEM_PRESSED, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) B1.Handle_Rem_Grid_Row_After(form, ev, "grd"))
        ' The new row is row index 3, and its "#" is numbered 4, one past the last existing
        ' number.
        f.Items.Item("btnAdd").Click()
        Assert.Equal(4, Grid.DataTable.GetValue("#", 3))
        ' No row is selected, so the before-handler stops the removal. The grid keeps 4 rows and
        ' the status bar shows the library's exNoLinesSelectedForRemoval text.
        f.Items.Item("btnRem").Click()
        Assert.Equal(4, Grid.DataTable.Rows.Count)
        Assert.Equal(Res("exNoLinesSelectedForRemoval"), app.StatusBar.LastText)
        ' A plain click selects row 2. The click with ModifiersMask 4096 adds row 0 to the
        ' selection without dropping row 2. The grid helper returns the rows in ascending order,
        ' {0, 2}, not in click order.
        Grid.Columns.Item("Code").Click(2)
        Grid.Columns.Item("Code").Click(0, ModifiersMask:=4096)
        Assert.Equal(New ArrayList From {0, 2}, B1.Grid_Get_Selected_Rows(Grid))
        ' After the sort the rows are A1, A3, b2 and the added empty row. Removing rows 0 and 2
        ' leaves A3 and the empty row, and "#" is renumbered so the second row reads 2.
        f.Items.Item("btnRem").Click()
        Assert.Equal({"A3", ""}, {CStr(Grid.DataTable.GetValue("Code", 0)), CStr(Grid.DataTable.GetValue("Code", 1))})
        Assert.Equal(2, Grid.DataTable.GetValue("#", 1))
    End Sub

    <Fact>
    Public Sub J45_duplicate_grid_values_are_reported_with_their_rows()
        ' Rows 0 and 2 now both hold A1. The expected message names them as 1 and 3, so grid
        ' duplicates are reported with one-based row numbers.
        Grid.DataTable.SetValue("Code", 2, "A1")
        Dim ex = Assert.Throws(Of Exception)(Sub() B1.Grid_Validate_No_Duplicates(Grid, "Code"))
        Assert.Equal(String.Format(Res("exDuplicateValueExistsInRow"), "A1", 1, 3), ex.Message)
    End Sub

    <Fact>
    Public Sub J46_matrix_is_read_searched_and_written_and_its_rows_added_and_removed_by_the_user()
        ' Matrix rows are numbered from 1. Rows 1 and 3 both have I1 with kind A. Line_To_Skip "1"
        ' skips row 1, so the match is row 3.
        Assert.Equal(3, B1.Matrix_Search(Matrix, "U_Item", "I1", "U_Kind", "A", Line_To_Skip:="1"))
        ' A Double search value is compared numerically against the text "7" in U_Qty and finds
        ' row 2. The U_Qty sum is 5 + 7 + 9 = 21.
        Assert.Equal(2, B1.Matrix_Search(Matrix, "U_Qty", 7.0))
        Assert.Equal(21.0, B1.Matrix_Sum_Column(Matrix, "U_Qty"))
        Dim dup() As Integer = Nothing
        ' Rows 1 and 3 share both U_Item I1 and U_Kind A. The helper returns True and fills dup
        ' with those two row numbers.
        Assert.True(B1.Matrix_GetFirstDuplicateRows(Matrix, {"U_Item", "U_Kind"}, dup))
        Assert.Equal({1, 3}, dup)
        Assert.Equal("B", B1.Matrix_Get_Cell_Value(Matrix, 2, "U_Kind"))
        ' The formatted reads show a combo column by the description of its valid value, so "B"
        ' appears as "Beta" in the cell, the row text and the HTML. The plain cell value stays
        ' "B".
        Assert.Equal("Beta", B1.Matrix_Get_Cell_as_Formatted_String(f, Matrix, 2, "U_Kind"))
        Assert.Equal("#, Item, Qty, Kind", B1.Matrix_Get_Title(Matrix))
        Assert.Equal("2, I2, 7, Beta", B1.Matrix_Get_Row(f, Matrix, 2))
        Assert.Contains("<tr><td>1</td><td>I1</td><td>5</td><td>Alpha</td></tr>", B1.Matrix_Get_as_HTML(f, Matrix))
        Assert.False(B1.Matrix_IsEmpty(f, "mtx", "U_Qty"))
        B1.Make_All_Columns_Sortable(f, "mtx")
        Assert.True(Matrix.Columns.Item("U_Qty").TitleObject.Sortable)
        ' The B1.matrix wrapper searches from row 2 onward and finds I1 again at row 3. Asking it
        ' for row 0 throws, because matrix rows start at 1.
        Dim snapshot As New B1.matrix(f, "mtx")
        Assert.Equal(3, snapshot.searchRow("U_Item", "I1", 2))
        Assert.Throws(Of Exception)(Function() snapshot.row(0))
        ' "EUR 12" is written as one text. Reading it back with the price helper splits it into
        ' the number 12.0 and the currency "EUR".
        B1.Matrix_Set_Cell_Value(Matrix, "U_Qty", 1, "EUR 12")
        Dim price As Double, currency As String = Nothing
        B1.Matrix_Get_Cell_Price_And_Currency(Matrix, 1, "U_Qty", price, currency)
        Assert.Equal({12.0, "EUR"}, {price, currency})
        ' LineId is declared editable="0" in the form XML, and writing to it throws. Writing to
        ' the U_Kind combo column succeeds.
        Assert.Throws(Of Exception)(Sub() B1.Matrix_Set_Cell_Value(Matrix, "LineId", 1, "9"))
        B1.Matrix_Set_Cell_Value(Matrix, "U_Kind", 1, "B")
        Assert.Equal("B", B1.Matrix_Get_Value(Matrix, "U_Kind", 1, UI.BoFormItemTypes.it_COMBO_BOX))

        ' The Add button appends a line after the last filled one, the Down key on the last line too;
        ' the Remove button removes the selected lines; LineId stays 1..n.
        B1.Matrix_Preference_AddUpdate(f.TypeEx, "mtx", B1.MatrixPreferenceKey.MainColumn, "U_Item")
        B1.Matrix_Preference_AddUpdate(f.TypeEx, "mtx", B1.MatrixPreferenceKey.ColumnToClickInNewRow, "U_Qty")
        Dim clicked As String = Nothing
        ' The listener records the column UID joined with the row number, so "U_Qty4" means the
        ' add handler clicked U_Qty in row 4.
        B1.eventListener.addItemEventListenerAfter("TSTD", "mtx", UI.BoEventTypes.et_CLICK, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) clicked = ev.ColUID & ev.Row)
        B1.eventListener.addItemEventListenerAfter("TSTD", "btnAdd", UI.BoEventTypes.et_ITEM_PRESSED, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) B1.Handle_Add_Row_After(form, "mtx", "@LINES", ev))
        B1.eventListener.addItemEventListenerBefore("TSTD", "btnRem", UI.BoEventTypes.et_ITEM_PRESSED, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent, ByRef bubble As Boolean) B1.Handle_Rem_Row_Before(form, ev, bubble, "mtx"))
        B1.eventListener.addItemEventListenerAfter("TSTD", "btnRem", UI.BoEventTypes.et_ITEM_PRESSED, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) B1.Handle_Rem_Row_After(form, ev, "mtx", "@LINES"))
        B1.eventListener.addItemEventListenerAfter("TSTD", "mtx", UI.BoEventTypes.et_KEY_DOWN, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) B1.Matrix_Handle_DBDataSource_Bound_Matrix_After(form, ev))
        ' The add handler inserts record 4 into @LINES with LineId "4", reloads the matrix and
        ' clicks the preferred cell. The form moves into update mode.
        f.Items.Item("btnAdd").Click()
        Assert.Equal({4, 4}, {lines.Size, Matrix.RowCount})
        Assert.Equal("4", lines.GetValue("LineId", 3))
        Assert.Equal("U_Qty4", clicked)
        Assert.Equal(UI.BoFormMode.fm_UPDATE_MODE, f.Mode)
        B1.Matrix_Preference_AddUpdate(f.TypeEx, "mtx", B1.MatrixPreferenceKey.ColumnToClickInNewRow, Nothing)
        f.Items.Item("btnAdd").Click()
        Assert.Equal(4, lines.Size)
        Assert.Equal(Res("exLastLineAlreadyEmpty"), app.StatusBar.LastText)
        B1.Matrix_Set_Cell_Value(Matrix, "U_Item", 4, "I4")
        f.Items.Item("mtx").PressKey(40, "U_Qty", 4)
        Assert.Equal(5, Matrix.RowCount)
        ' Row 4 is clicked first and row 2 is added with the modifier. The matrix helper returns
        ' {4, 2} in click order, unlike the ascending grid helper.
        Matrix.Columns.Item("LineId").Cells.Item(4).Click()
        Matrix.Columns.Item("LineId").Cells.Item(2).Click(ModifiersMask:=4096)
        Assert.Equal(New ArrayList From {4, 2}, B1.Matrix_Get_Selected_Rows(Matrix))
        ' The records were I1, I2, I1, I4 and an empty line. Removing rows 2 and 4 leaves I1, I1
        ' and the empty line, and LineId is renumbered to 1 to 3.
        f.Items.Item("btnRem").Click()
        Assert.Equal({"I1", "I1", ""}, Enumerable.Range(0, 3).Select(Function(r) lines.GetValue("U_Item", r)))
        Assert.Equal("3", lines.GetValue("LineId", 2))
        Assert.Equal(3, Matrix.RowCount)
        ' With one line selected the new record goes there, and the custom action gets that record.
        Dim actedOn = -1
        ' Matrix row 2 is selected, so the new record is placed at zero-based record 1. The custom
        ' action receives that index.
        Matrix.Columns.Item("LineId").Cells.Item(2).Click()
        B1.Handle_Add_Row_After(f, "mtx", "@LINES", CustomAction:=Sub(uid As String, record As Integer) actedOn = record)
        Assert.Equal(1, actedOn)
        B1.Matrix_Remove_All_Rows(Matrix)
        Assert.Equal(0, Matrix.RowCount)
    End Sub

    <Fact>
    Public Sub J46_matrix_on_user_data_sources_adds_an_empty_line_at_the_selected_one()
        ' mtxU is bound only to user data sources. AddRow copies the current udsItem value "I1"
        ' into each added row, so AddRow(2) adds two I1 rows.
        Dim mtxU As UI.Matrix = f.Items.Item("mtxU").Specific
        f.DataSources.UserDataSources.Item("udsItem").ValueEx = "I1"
        mtxU.AddRow(2)
        mtxU.Columns.Item("Qty").Cells.Item(2).Click()
        ' Without a data source name, the handler inserts an empty line at selected row 2 and
        ' moves the old row 2 down. The rows become I1, empty, I1.
        B1.Handle_Add_Row_After(f, "mtxU")
        Assert.Equal({"I1", "", "I1"}, Enumerable.Range(1, 3).Select(Function(r) B1.Matrix_Get_Cell_Value(mtxU, r, "Item")))
        ' The Qty cells are all empty here, so the numeric search finds nothing and returns -1.
        Assert.Equal(-1, B1.Matrix_Search(mtxU, "Qty", 5.0))
        f.DataSources.UserDataSources.Item("udsQty").ValueEx = "EUR 12"
        mtxU.AddRow()
        Assert.Equal("EUR 12", B1.Matrix_Get_Cell_as_Formatted_String(f, mtxU, 4, "Qty"))

        ' Rows selected from the bottom up are removed, the others stay.
        B1.Matrix_Remove_All_Rows(mtxU)
        For Each v In {"A1", "B2", "C3", "D4"}
            f.DataSources.UserDataSources.Item("udsItem").ValueEx = v
            mtxU.AddRow()
        Next
        ' Only an after-handler is registered here, with no before-handler. Rows 3 and 1 are
        ' selected and removed, so B2 and D4 remain in their old order.
        B1.eventListener.addItemEventListenerAfter("TSTD", "btnRem", UI.BoEventTypes.et_ITEM_PRESSED, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) B1.Handle_Rem_Row_After(form, ev, "mtxU"))
        mtxU.Columns.Item("Qty").Cells.Item(3).Click()
        mtxU.Columns.Item("Qty").Cells.Item(1).Click(ModifiersMask:=4096)
        f.Items.Item("btnRem").Click()
        Assert.Equal({"B2", "D4"}, Enumerable.Range(1, mtxU.RowCount).Select(Function(r) B1.Matrix_Get_Cell_Value(mtxU, r, "Item")))
    End Sub

    <Fact>
    Public Sub J47_db_data_source_columns_are_listed_searched_summed_and_copied()
        ' Column values come back as an ArrayList. LineId values come back as the integers 1, 2,
        ' 3, not as text.
        Assert.Equal(New ArrayList From {"I1", "I2", "I1"}, B1.DBDataSource_Convert_Column_to_List(lines, "U_Item"))
        Assert.Equal(New ArrayList From {1, 2, 3}, B1.DBDataSource_Convert_Column_to_List(lines, "LineId"))
        ' DB data source rows are zero-based. Case-insensitively, "i*" and "a" match rows 0 and 2,
        ' and Row_to_Skip 0 leaves index 2. In the next search, 7.0 is found at index 1.
        Assert.Equal(2, B1.DBDataSource_Search(lines, "U_Item", "i*", "U_Kind", "a", False, Row_to_Skip:=0))
        Assert.Equal(1, B1.DBDataSource_Search(lines, "U_Qty", 7.0))
        ' Only rows whose U_Item is I1 are summed: 5 + 9 = 14. Without a filter, all three rows
        ' give 21.
        Assert.Equal(14.0, B1.DBDataSource_Sum_Column(lines, "U_Qty", "U_Item", "I1"))
        Assert.Equal(21.0, B1.DBDataSource_Sum_Column(lines, "U_Qty"))
        ' U_Kind is set to "C" on every record. Copying U_Item and U_Kind then gives @COPY record
        ' 1 the values I2 and C.
        B1.DBDataSource_SetValueToEntireColumns(f, "@LINES", {{"U_Kind", "C"}})
        Dim copy = f.DataSources.DBDataSources.Item("@COPY")
        B1.DBDataSource_Copy(lines, copy, {"U_Item", "U_Kind"})
        Assert.Equal({"I2", "C"}, {copy.GetValue("U_Item", 1), copy.GetValue("U_Kind", 1)})
        B1.DBDataSource_Validate_No_Duplicates(lines, "LineId")
        ' I1 appears at records 0 and 2. The message uses these zero-based indexes, unlike the
        ' one-based grid message.
        Dim ex = Assert.Throws(Of Exception)(Sub() B1.DBDataSource_Validate_No_Duplicates(lines, "U_Item"))
        Assert.Equal(String.Format(Res("exDuplicateValueExistsInRow"), "I1", 0, 2), ex.Message)
        ' @COPY is cleared and given one blank record. Its effective size by U_Item is 0, so blank
        ' records are not counted, while @LINES with three filled U_Item values gives 3.
        copy.Clear()
        copy.InsertRecord(0)
        Assert.Equal(0, B1.DBDataSource_Effective_Size(copy, "U_Item"))
        Assert.Equal(3, B1.DBDataSource_Effective_Size(lines, "U_Item"))
    End Sub

    <Fact>
    Public Sub J48_combo_boxes_are_filled_selected_and_cleared()
        Dim combo As UI.ComboBox = f.Items.Item("cmb").Specific
        ' Each fill or add appends to the existing valid values instead of replacing them. The
        ' four calls together leave five values.
        B1.Combobox_Fill(combo, {{"1", "One"}, {"2", "Two"}})
        B1.Combobox_Add(f, "cmb", "3", "Three")
        B1.Combobox_Fill(f, "cmb", New Dictionary(Of String, String) From {{"4", "Four"}})
        B1.ValidValues_Fill(combo, {"5"}, {"Five"})
        Assert.Equal(5, combo.ValidValues.Count)
        ' The value is selected by its description. The value helper returns "2", and both the
        ' description helper and Item_Get_Content return "Two".
        combo.Select("Two", UI.BoSearchKey.psk_ByDescription)
        Assert.Equal("2", B1.Combo_Get_Selected_Value(f, "cmb"))
        Assert.Equal("Two", B1.Combo_Get_Selected_Description(f, "cmb"))
        Assert.Equal("Two", B1.Item_Get_Content(f, "cmb"))
        B1.Combobox_Clear(f, "cmb")
        Assert.Equal(0, combo.ValidValues.Count)

        ' With keyIsValue False, the SortedList key "Gamma" becomes the description and its value
        ' "G" becomes the valid value.
        B1.Combobox_Fill(f, "mtx", "U_Kind", New SortedList From {{"Gamma", "G"}}, keyIsValue:=False)
        Assert.Equal("Gamma", Matrix.Columns.Item("U_Kind").ValidValues.Item("G").Description)
        B1.Combobox_Clear(f, "mtx", "U_Kind")
        Assert.Equal(0, Matrix.Columns.Item("U_Kind").ValidValues.Count)
        ' The Code grid column is switched to combo type first. The grid fill and add helpers then
        ' add one value each, two in all.
        Grid.Columns.Item("Code").Type = UI.BoGridColumnType.gct_ComboBox
        B1.Combobox_Fill(Grid, "Code", {{"A1", "First"}})
        B1.Combobox_Add(Grid, "Code", "A3", "Third")
        Assert.Equal(2, DirectCast(Grid.Columns.Item("Code"), UI.ComboBoxColumn).ValidValues.Count)
    End Sub

    <Fact>
    Public Sub J49_choose_from_list_conditions_and_the_users_picks_reach_the_form()
        ' The two conditions are chained with cr_AND between the first and the second.
        ' CFL_UnSet_Conditions then removes all of them.
        B1.CFL_Add_Conditions(f, "cflCard", "CardType", UI.BoConditionOperation.co_EQUAL, "C")
        B1.CFL_Add_Conditions(f, "cflCard", "frozenFor", UI.BoConditionOperation.co_NOT_EQUAL, "Y")
        Dim conditions = f.ChooseFromLists.Item("cflCard").GetConditions()
        Assert.Equal({"CardType", "frozenFor"}, {conditions.Item(0).Alias, conditions.Item(1).Alias})
        Assert.Equal(UI.BoConditionRelationship.cr_AND, conditions.Item(0).Relationship)
        B1.CFL_UnSet_Conditions(f, "cflCard")
        Assert.Equal(0, f.ChooseFromLists.Item("cflCard").GetConditions().Count)

        B1.eventListener.addItemEventListenerAfter("TSTD", "txtCard", UI.BoEventTypes.et_CHOOSE_FROM_LIST, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) B1.Edittext_Handle_Simple_CFL_Event(form, ev))
        B1.eventListener.addItemEventListenerAfter("TSTD", "mtx", UI.BoEventTypes.et_CHOOSE_FROM_LIST, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) B1.Handle_CFL_For_Matrix_Column_After(form, ev, New Hashtable From {{"ItemCode", "U_Item"}}, "U_Item"))
        B1.eventListener.addItemEventListenerAfter("TSTD", "grd", UI.BoEventTypes.et_CHOOSE_FROM_LIST, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) B1.Handle_CFL_For_Grid_Column_After(form, ev, New Hashtable From {{"ItemCode", "Code"}}))
        ' A pick with no chosen table leaves udsCard alone and the form stays in OK mode. A real
        ' pick writes the code and switches the form to update mode.
        f.Items.Item("txtCard").ChooseFromList(Nothing)
        Assert.Equal(UI.BoFormMode.fm_OK_MODE, f.Mode)
        f.Items.Item("txtCard").ChooseFromList(Chosen("CardCode", "C20000"))
        Assert.Equal("C20000", f.DataSources.UserDataSources.Item("udsCard").ValueEx)
        Assert.Equal(UI.BoFormMode.fm_UPDATE_MODE, f.Mode)

        ' Two items picked on the last line: it takes the first, a new line the second, and an empty line follows.
        f.Items.Item("mtx").ChooseFromList(Chosen("ItemCode", "I7", "I8"), "U_Item", 3)
        Assert.Equal({"I1", "I2", "I7", "I8", ""}, Enumerable.Range(1, 5).Select(Function(r) B1.Matrix_Get_Cell_Value(Matrix, r, "U_Item")))
        Assert.Equal("5", lines.GetValue("LineId", 4))
        ' After a line is deleted, picked lines still get line ids not yet used.
        lines.RemoveRecord(1)
        Matrix.LoadFromDataSource()
        f.Items.Item("mtx").ChooseFromList(Chosen("ItemCode", "I5", "I6"), "U_Item", 4)
        Assert.Equal({"1", "3", "4", "5", "6", "7"}, Enumerable.Range(0, 6).Select(Function(r) lines.GetValue("LineId", r)))
        ' A new instance holds the unsorted rows A1, b2, A3. Row 1 takes X1 and X2 is appended as
        ' row 3 with "#" 4.
        f.Items.Item("grd").ChooseFromList(Chosen("ItemCode", "X1", "X2"), "Code", 1)
        Assert.Equal({"A1", "X1", "A3", "X2"}, Enumerable.Range(0, 4).Select(Function(r) CStr(Grid.DataTable.GetValue("Code", r))))
        Assert.Equal(4, Grid.DataTable.GetValue("#", 3))

        ' The simple handlers copy the pick into user data sources and DB data sources alike.
        Dim pick = Chosen("ItemCode", "I9")
        pick.Columns.Add("ItemName", UI.BoFieldsType.ft_AlphaNumeric, 100)
        pick.SetValue("ItemName", 0, "Nine")
        B1.eventListener.addItemEventListenerAfter("TSTD", "mtxU", UI.BoEventTypes.et_CHOOSE_FROM_LIST, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) B1.Matrix_Handle_Simple_CFL_Event(form, ev, "ItemCode", {{"ItemName", "udsName"}}))
        Dim mtxU As UI.Matrix = f.Items.Item("mtxU").Specific
        mtxU.AddRow()
        f.Items.Item("mtxU").ChooseFromList(pick, "Item", 1)
        Assert.Equal({"I9", "Nine"}, {B1.Matrix_Get_Cell_Value(mtxU, 1, "Item"), f.DataSources.UserDataSources.Item("udsName").ValueEx})

        ' With a verify delegate and the list of chosen items, an item chosen on another line is refused.
        B1.eventListener.removeListeners()
        B1.eventListener.addItemEventListenerAfter("TSTD", "mtxU", UI.BoEventTypes.et_CHOOSE_FROM_LIST, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) B1.Handle_CFL_For_Matrix_Column_After(form, ev, New Hashtable From {{"ItemCode", "udsItem"}}, "udsItem", Nothing, Function(uid As String, value As String) CStr(Nothing), New ArrayList From {"I9"}, "", "I9"))
        f.DataSources.UserDataSources.Item("udsItem").ValueEx = ""
        mtxU.AddRow()
        Assert.Equal(Res("exDupCFL"), Assert.Throws(Of Exception)(Sub() f.Items.Item("mtxU").ChooseFromList(Chosen("ItemCode", "I9"), "Item", 2)).Message)
    End Sub
End Class
