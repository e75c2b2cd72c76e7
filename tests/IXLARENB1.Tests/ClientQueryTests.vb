Imports System.IO
Imports IXLAREN
Imports UI = SAPbouiCOM

''' <summary>
''' The client helpers where they meet the company database: query trace (J04), forms found by the
''' client (J43, J24), data sources and grids on queries (J45-J47), valid values and choose-from-lists
''' from queries (J48, J49), saved form data (J50, J51) and UDO numbering on a form (J40).
''' </summary>
Public Class ClientQueryTests
    ''' <summary>
    ''' The running UI application, taken when each test instance is built. Tests read the active
    ''' form, the status bar and the last message box text from it.
    ''' </summary>
    Private ReadOnly app As UI.Application = StartTests.Connect()
    ''' <summary>
    ''' The form loaded by the constructor, on which nearly every test works. J51 builds a second
    ''' instance only to get a fresh copy of this form.
    ''' </summary>
    Private ReadOnly f As UI.Form

    ''' <summary>
    ''' UDO "C5DOC": @C5H (1 C1 A / 2 C2 B / 3 C3 A) with lines @C5L of documents 1 and 3 (B 5 / A 12 / C 2); items
    ''' C5I1, C5I2; partner C5BP; valid values of @C5L.U_Kind (A Alpha / B Beta); account C5ACC.
    ''' </summary>
    Shared Sub New()
        ' A Shared constructor runs once before the first instance, so these rows exist for every
        ' test in the class. Documents 1 and 3 have the same three lines, so J46 can reorder
        ' document 3 while the grid query reads document 1. ONNM's AutoKey 4 is what J40 expects
        ' as the next number. UFD1 lists B at index 0 and A at index 1, yet J48 expects the matrix
        ' column's values as A then B.
        TestData.Insert("Create Table [@C5H] (DocEntry int Not Null Primary Key, U_Card nvarchar(15), U_Kind nvarchar(1))",
            "Insert Into [@C5H] Values (1, 'C1', 'A'), (2, 'C2', 'B'), (3, 'C3', 'A')",
            "Create Table [@C5L] (DocEntry int Not Null, LineId int Not Null, U_Item nvarchar(20), U_Name nvarchar(100), U_Qty numeric(19,6), U_Kind nvarchar(1), Primary Key (DocEntry, LineId))",
            "Insert Into [@C5L] Values (1, 1, 'B', '', 5, 'A'), (1, 2, 'A', '', 12, 'B'), (1, 3, 'C', '', 2, 'A'), (3, 1, 'B', '', 5, 'A'), (3, 2, 'A', '', 12, 'B'), (3, 3, 'C', '', 2, 'A')",
            "Insert Into ONNM (ObjectCode, AutoKey) Values (N'C5DOC', 4)",
            "Insert Into OITM (ItemCode, ItemName, OnHand) Values (N'C5I1', N'Item one', 4), (N'C5I2', N'Item two', 6)",
            "Insert Into OCRD (CardCode, CardName) Values (N'C5BP', N'Partner C5')",
            "Insert Into CUFD (TableID, FieldID, AliasID) Values (N'@C5L', 1, N'Kind')",
            "Insert Into UFD1 (TableID, FieldID, IndexID, FldValue, Descr) Values (N'@C5L', 1, 0, N'B', N'Beta'), (N'@C5L', 1, 1, N'A', N'Alpha')",
            "Insert Into OACT (AcctCode, AcctName, FrozenFor) Values (N'C5ACC', N'Test account', 'N')")
    End Sub

    ''' <summary>
    ''' Each test gets a new instance, so each test starts from a freshly loaded TSTQ form tied to
    ''' UDO C5DOC.
    ''' </summary>
    Public Sub New()
        ' Listeners from an earlier test would otherwise still react to this form's clicks,
        ' double-clicks and choose-from-list events.
        B1.eventListener.removeListeners()
        TestData.Connect()
        ' The grid is bound to DataTable dtQ, whose query reads document 1's lines in LineId
        ' order: items B, A, C with quantities 5, 12, 2. txtBP is bound to OCRD.CardCode, while
        ' txtCard is bound to user data source udsCard and uses the second partner list. The
        ' folders fld1 and fld2 carry val_on 1 and 2, which J50 reads back as PaneLevel.
        f = B1.form_loadFromXML(
            <Application><forms><action type="add"><form FormType="TSTQ" uid="x" ObjectType="C5DOC" mode="1">
                <datasources>
                    <dbdatasources><action type="add"><datasource tablename="@C5H"/><datasource tablename="@C5L"/><datasource tablename="OCRD"/></action></dbdatasources>
                    <userdatasources><action type="add"><datasource uid="udsNote" type="9" size="30"/><datasource uid="udsCard" type="9" size="15"/></action></userdatasources>
                    <DataTables><DataTable Uid="dtQ"><Query>Select U_Item, U_Qty From [@C5L] Where DocEntry = 1 Order By LineId</Query></DataTable></DataTables>
                </datasources>
                <ChooseFromListCollection><action type="add">
                    <ChooseFromList UniqueID="cflBP" ObjectType="2"/><ChooseFromList UniqueID="cflBP2" ObjectType="2"/>
                    <ChooseFromList UniqueID="cflItem" ObjectType="4" MultiSelection="1"/>
                </action></ChooseFromListCollection>
                <items><action type="add">
                    <item uid="lblPlsWait" type="8" visible="0"><specific caption=""/></item>
                    <item uid="1" type="4"><specific caption="OK"/></item>
                    <item uid="DocEntry" type="16" enabled="0"><specific><databind databound="1" table="@C5H" alias="DocEntry"/></specific></item>
                    <item uid="txtBP" type="16"><specific ChooseFromListUID="cflBP" ChooseFromListAlias="CardCode"><databind databound="1" table="OCRD" alias="CardCode"/></specific></item>
                    <item uid="txtBPName" type="16"><specific><databind databound="1" table="OCRD" alias="CardName"/></specific></item>
                    <item uid="txtCard" type="16"><specific ChooseFromListUID="cflBP2" ChooseFromListAlias="CardCode"><databind databound="1" table="" alias="udsCard"/></specific></item>
                    <item uid="txtNote" type="16"/>
                    <item uid="fld1" type="99"><specific caption="One" val_on="1"/></item>
                    <item uid="fld2" type="99"><specific caption="Two" val_on="2"/></item>
                    <item uid="btnGo" type="4"><specific caption="Go"/></item>
                    <item uid="cmb" type="113"/>
                    <item uid="cmb2" type="113"/>
                    <item uid="grd" type="128"><specific DataTable="dtQ"/></item>
                    <item uid="mtx" type="127"><specific><columns><action type="add">
                        <column uid="LineId" type="16" editable="0"><databind databound="1" table="@C5L" alias="LineId"/></column>
                        <column uid="U_Item" type="16" ChooseFromListUID="cflItem" ChooseFromListAlias="ItemCode"><databind databound="1" table="@C5L" alias="U_Item"/></column>
                        <column uid="U_Name" type="16"><databind databound="1" table="@C5L" alias="U_Name"/></column>
                        <column uid="U_Qty" type="16"><databind databound="1" table="@C5L" alias="U_Qty"/></column>
                        <column uid="U_Kind" type="113"><databind databound="1" table="@C5L" alias="U_Kind"/></column>
                    </action></columns></specific></item>
                </action></items>
            </form></action></forms></Application>.ToString())
    End Sub

    Private ReadOnly Property Matrix As UI.Matrix
        Get
            ' Fetched from the form on each use, so every access reflects the form's current item.
            Return f.Items.Item("mtx").Specific
        End Get
    End Property

    Private ReadOnly Property Grid As UI.Grid
        Get
            Return f.Items.Item("grd").Specific
        End Get
    End Property

    ''' <summary>What a user does to find a record: find mode, the key in "DocEntry", "1".</summary>
    Private Sub Find(docEntry As String)
        ' Clicking "1" in find mode runs the search and loads the header and its lines into the
        ' data sources and the matrix. J46 and J49 rely on that load.
        f.Mode = UI.BoFormMode.fm_FIND_MODE
        DirectCast(f.Items.Item("DocEntry").Specific, UI.EditText).Value = docEntry
        f.Items.Item("1").Click()
    End Sub

    Private Function Column(uid As String) As String()
        ' Matrix rows are 1-based, so rows 1 to RowCount are read. A matrix with no rows gives an
        ' empty array.
        Return Enumerable.Range(1, Matrix.RowCount).Select(Function(r) B1.Matrix_Get_Cell_Value(Matrix, r, uid)).ToArray()
    End Function

    ''' <summary>Records chosen in a choose-from-list: one column, one row per value.</summary>
    Private Function Chosen(name As String, ParamArray values() As String) As UI.DataTable
        ' Appending the current count keeps the uid unique on each call. With dtQ already present,
        ' the first call adds "chosen1" and the next adds "chosen2".
        Dim table = f.DataSources.DataTables.Add("chosen" & f.DataSources.DataTables.Count)
        table.Columns.Add(name, UI.BoFieldsType.ft_AlphaNumeric, 50)
        ' All rows are added in one call, then filled by 0-based index. A single value therefore
        ' gives one row, at index 0.
        table.Rows.Add(values.Length)
        For r = 0 To values.Length - 1
            table.SetValue(name, r, values(r))
        Next
        Return table
    End Function

    <Fact>
    Public Sub J04_the_last_five_queries_are_kept_and_debug_mode_traces_each_query()
        TestData.Connect(False)
        Dim home = Environment.CurrentDirectory
        ' Debug mode writes its trace files to the current directory. The test moves into a
        ' temporary folder so that the later read of "." finds those files, and restores the old
        ' directory in Finally.
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "c5trace")).FullName
        B1.DebugMode = True
        Try
            ' Six queries are run but only five are kept. Last5SQLQueries must drop "Select 1" and
            ' join queries 2 to 6 with ";" and a CRLF.
            For n = 1 To 6
                B1.Run_Query("Select " & n & " As C5N")
            Next
            Assert.Equal(String.Join(";" & vbCrLf, Enumerable.Range(2, 5).Select(Function(n) "Select " & n & " As C5N")), B1.Last5SQLQueries)
            ' A failing query is still recorded. Its exception message starts with "Error running
            ' query: " followed by the SQL and a line break.
            Dim ex = Assert.Throws(Of Exception)(Function() B1.Run_Query("Select C5 From C5_NONE"))
            Assert.StartsWith("Error running query: Select C5 From C5_NONE" & vbCrLf, ex.Message)
            Assert.EndsWith("Select C5 From C5_NONE", B1.Last5SQLQueries)
            Dim traced = Directory.GetFiles(".", "brameVik-DI-*.txt").SelectMany(Function(name) File.ReadAllLines(name)).ToList()
            Assert.Equal({"Select 1 As C5N", "Select 6 As C5N", "Select C5 From C5_NONE"}, {traced(0), traced(5), traced(6)})
        Finally
            ' Both settings are put back even if an assertion fails, so that later tests do not
            ' trace and do not run in the temporary folder.
            B1.DebugMode = False
            Environment.CurrentDirectory = home
        End Try
    End Sub

    <Fact>
    Public Sub J43_openForm_finds_the_document_and_the_udo_forms_are_listed_from_oudo()
        ' Order DocEntry 4301 has DocNum 43001. Its lines are inserted with LineNum 1 before
        ' LineNum 0, yet the lines matrix must show C5I1 first. The OUDO row with CanDefForm Y
        ' supplies the default form used below.
        TestData.Insert("Insert Into ORDR (DocEntry, DocNum, CardCode) Values (4301, 43001, N'C5BP')",
                        "Insert Into RDR1 (DocEntry, LineNum, ItemCode) Values (4301, 1, N'C5I2'), (4301, 0, N'C5I1')",
                        "Insert Into OUDO (Code, Name, CanDefForm) Values (N'C5UDO', N'Tests C5', 'Y')")
        Dim clicked As New List(Of Integer)
        ' The click listener records the row that openForm's third argument selects. The assertion
        ' below expects exactly one click, on row 2.
        B1.eventListener.addItemEventListenerAfter("139", "38", UI.BoEventTypes.et_CLICK, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) clicked.Add(ev.Row))
        ' The order is looked up by DocNum 43001, and the form shows DocEntry 4301 in OK mode.
        B1.openForm(UI.BoLinkedObject.lf_Order, 43001, 2)
        Dim order = app.Forms.ActiveForm
        Assert.Equal({"139", "4301"}, {order.TypeEx, order.DataSources.DBDataSources.Item("ORDR").GetValue("DocEntry", 0)})
        Assert.Equal(UI.BoFormMode.fm_OK_MODE, order.Mode)
        Dim lines As UI.Matrix = order.Items.Item("38").Specific
        Assert.Equal({"C5I1", "C5I2"}, Enumerable.Range(1, lines.RowCount).Select(Function(r) B1.Matrix_Get_Cell_Value(lines, r, "1")))
        Assert.Equal({2}, clicked)
        ' An unknown number leaves the order form in find mode with "No matching records found" on
        ' the status bar.
        B1.openForm(UI.BoLinkedObject.lf_Order, 43999)
        Assert.Equal(UI.BoFormMode.fm_FIND_MODE, app.Forms.ActiveForm.Mode)
        Assert.Equal("No matching records found", app.StatusBar.LastText)
        ' Opening item master data with no key throws.
        Assert.Throws(Of Exception)(Sub() B1.openForm(UI.BoLinkedObject.lf_Items))

        ' The form title comes from OUDO's Name and the business object type from its Code. An
        ' unknown code is reported in a message box instead of throwing.
        B1.UDO_Open_Default_Form("C5UDO")
        Assert.Equal({"Tests C5", "C5UDO"}, {app.Forms.ActiveForm.Title, app.Forms.ActiveForm.BusinessObject.Type})
        B1.UDO_Open_Default_Form("C5NOPE")
        Assert.Contains("C5NOPE", app.LastMessageBoxText)
    End Sub

    <Fact>
    Public Sub J24_accounts_are_frozen_and_unfrozen_through_the_chart_of_accounts()
        ' The freeze goes through the chart of accounts form and saves FrozenFor 'Y' with the
        ' comment. The query below joins both values into "Y Audit".
        B1.account("C5ACC").freezeUsingUI("Audit")
        Assert.Equal("Y Audit", B1.Run_Scalar_Query("Select FrozenFor + ' ' + FrozenComm From OACT Where AcctCode = N'C5ACC'"))
        Assert.False(B1.account("C5ACC").isActive(Date.Today))
        B1.account("C5ACC").unfreezeUsingUI()
        Assert.True(B1.account("C5ACC").isActive(Date.Today))
        Assert.Equal("Test account", B1.account("C5ACC").getName())
        ' For an unknown account the form's search finds nothing: the call throws and the status
        ' bar shows the not-found text.
        Assert.ThrowsAny(Of Exception)(Sub() B1.account("C5NONE").freezeUsingUI())
        Assert.Equal("No matching records found", app.StatusBar.LastText)
    End Sub

    <Fact>
    Public Sub J40_a_udo_forms_next_number_comes_from_onnm()
        ' The form's ObjectType C5DOC is looked up in ONNM, where the Shared constructor stored
        ' AutoKey 4.
        Assert.Equal(4, B1.BusinessObject_Get_Next_DocEntry(f))
        ' A form of type 169 gives a COMException instead of a number.
        Assert.Throws(Of Runtime.InteropServices.COMException)(Function() B1.BusinessObject_Get_Next_DocEntry(app.Forms.GetForm("169", 1)))
    End Sub

    <Fact>
    Public Sub J45_grid_on_the_forms_query_has_columns_typed_by_their_values()
        ' The rows follow the DataTable query's LineId order: B, A, C.
        Assert.Equal({"B", "A", "C"}, Enumerable.Range(0, 3).Select(Function(r) CStr(Grid.DataTable.GetValue("U_Item", r))))
        ' The U_Qty values 5 + 12 + 2 give 19.
        Assert.Equal(19.0, B1.Grid_Sum_Column(Grid, "U_Qty"))
        ' A text column sums to NaN rather than throwing.
        Assert.True(Double.IsNaN(B1.Grid_Sum_Column(Grid, "U_Item")))
    End Sub

    <Fact>
    Public Sub J46_double_click_on_a_column_title_sorts_the_lines_in_the_database_and_shows_them_again()
        ' The handler added here is what reacts to the title double-clicks below.
        B1.eventListener.addItemEventListenerAfter("TSTQ", "mtx", UI.BoEventTypes.et_DOUBLE_CLICK, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) B1.Matrix_Handle_DoubleClick_Sorting(form, ev))
        Find("3")
        Assert.Equal({"B", "A", "C"}, Column("U_Item"))
        ' Document 3's quantities 5, 12, 2 sort to 2, 5, 12, which puts the items in the order C,
        ' B, A. The form stays in OK mode, so sorting leaves no unsaved change.
        Matrix.Columns.Item("U_Qty").TitleObject.Click(UI.BoCellClickType.ct_Double)
        Assert.Equal({"C", "B", "A"}, Column("U_Item"))
        Assert.Equal(UI.BoFormMode.fm_OK_MODE, f.Mode)
        Matrix.Columns.Item("U_Item").TitleObject.Click(UI.BoCellClickType.ct_Double)
        ' After sorting by item, LineId reads 1, 2, 3 again, so the lines are renumbered in their
        ' new order.
        Assert.Equal({"A", "B", "C"}, Column("U_Item"))
        Assert.Equal({"1", "2", "3"}, Column("LineId"))

        f.Mode = UI.BoFormMode.fm_UPDATE_MODE
        ' In update mode the sort refuses with the resource text exFormInUpdateMode. The query
        ' after it shows the stored order A, B, C is unchanged.
        Dim ex = Assert.Throws(Of Exception)(Sub() Matrix.Columns.Item("U_Qty").TitleObject.Click(UI.BoCellClickType.ct_Double))
        Assert.Equal(Res("exFormInUpdateMode"), ex.Message)
        Assert.Equal({"A", "B", "C"}, B1.Run_Vector_Query("Select U_Item From [@C5L] Where DocEntry = 3 Order By LineId"))
    End Sub

    <Fact>
    Public Sub J47_db_data_sources_are_queried_by_conditions_and_by_a_query()
        Dim header = f.DataSources.DBDataSources.Item("@C5H")
        ' Each name in the comma list is matched with the value at the same position, so U_Card =
        ' C3 and U_Kind = A find only document 3. The field's type stays integer, and the bound
        ' DocEntry item shows "3".
        B1.DBDataSource_Query(f, "@C5H", "U_Card,U_Kind", "C3,A", "DocEntry")
        Assert.Equal(1, header.Size)
        Assert.Equal(UI.BoFieldsType.ft_Integer, header.Fields.Item("DocEntry").Type)
        Assert.Equal("3", DirectCast(f.Items.Item("DocEntry").Specific, UI.EditText).Value)
        B1.DBDataSource_Query(f, "@C5H", "U_Kind", "Z")
        ' No matching record leaves the data source with zero records.
        Assert.Equal(0, header.Size)
        ' An unknown field name fails with a COMException whose message names the field.
        Dim ex = Assert.Throws(Of Runtime.InteropServices.COMException)(Sub() B1.DBDataSource_Query(f, "@C5H", "U_None", "Z"))
        Assert.Contains("U_None", ex.Message)

        ' With one blank record the query's rows fill it and the records added, numbered from 1; a blank one stays last.
        Dim lines = f.DataSources.DBDataSources.Item("@C5L")
        lines.InsertRecord(0)
        ' Ordering by U_Item fills the records as A, B, C, and the "LineId" argument numbers them
        ' 1 to 3.
        B1.DBDataSource_Query(lines, "Select U_Item, U_Qty From [@C5L] Where DocEntry = 1 Order By U_Item", "LineId")
        Assert.Equal({"A", "B", "C", ""}, Enumerable.Range(0, lines.Size).Select(Function(r) lines.GetValue("U_Item", r)))
        Assert.Equal({"1", "2", "3", ""}, Enumerable.Range(0, lines.Size).Select(Function(r) lines.GetValue("LineId", r)))
        ' The search returns a 0-based record index. Quantity 5 belongs to B at index 1, and "c"
        ' with case ignored matches C at index 2.
        Assert.Equal(1, B1.DBDataSource_Search(lines, "U_Qty", 5.0))
        Assert.Equal(2, B1.DBDataSource_Search(lines, "U_Item", "c", Case_Sensitive:=False))
        lines.Clear()
        ' After Clear the data source has no records at all, and the same kind of query throws.
        Assert.Throws(Of Runtime.InteropServices.COMException)(Sub() B1.DBDataSource_Query(lines, "Select U_Item From [@C5L]"))
    End Sub

    <Fact>
    Public Sub J48_combo_boxes_and_valid_values_are_filled_from_queries()
        Dim combo As UI.ComboBox = f.Items.Item("cmb").Specific, combo2 As UI.ComboBox = f.Items.Item("cmb2").Specific
        ' The query's first column gives the values and its second the descriptions, and combo2
        ' receives the same values. With rows ordered C1, C2, C3, the 55-character description is
        ' cut to 50.
        B1.Combobox_Fill(combo, "Select U_Card, N'" & New String("x"c, 55) & "' From [@C5H] Order By 1", combo2)
        Assert.Equal({"C1", "C2"}, {combo2.ValidValues.Item(0).Value, combo2.ValidValues.Item(1).Value})
        Assert.Equal(50, combo.ValidValues.Item(1).Description.Length)
        ' Filling values that are already present fails with "already exists" instead of skipping
        ' them.
        Dim ex = Assert.Throws(Of Runtime.InteropServices.COMException)(Sub() B1.ValidValues_Fill(combo.ValidValues, "Select U_Card, U_Kind From [@C5H]"))
        Assert.Contains("already exists", ex.Message)

        B1.Combobox_Clear(f, "cmb")
        ' The UDF is named here without its prefix, while the grid call below passes "U_Kind".
        ' Both forms give the two values A and B.
        B1.Combobox_Fill_UDF_Values(f, "cmb", "@C5L", "Kind")
        Assert.Equal("Beta", combo.ValidValues.Item("B").Description)
        Grid.Columns.Item("U_Item").Type = UI.BoGridColumnType.gct_ComboBox
        B1.Combobox_Fill_UDF_Values(Grid, "U_Item", "@C5L", "U_Kind")
        Assert.Equal(2, DirectCast(Grid.Columns.Item("U_Item"), UI.ComboBoxColumn).ValidValues.Count)
        ' The values come from the column's own binding, @C5L.U_Kind, and are listed A then B.
        B1.MatrixColumn_Fill_ValidValues(B1.com, Matrix.Columns.Item("U_Kind"))
        Assert.Equal({"A", "B"}, Matrix.Columns.Item("U_Kind").ValidValues.Cast(Of UI.ValidValue).Select(Function(v) v.Value))
    End Sub

    <Fact>
    Public Sub J49_advanced_choose_from_list_shows_the_partner_and_the_form_saves_it()
        Find("2")
        ' The listener watches every item on TSTQ ("*"), so both edit texts below go through this
        ' handler.
        B1.eventListener.addItemEventListenerAfter("TSTQ", "*", UI.BoEventTypes.et_CHOOSE_FROM_LIST, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) B1.Edittext_Handle_Advanced_CFL_Event(form, ev, "CardCode", "@C5H", "U_Card"))
        ' Choosing through txtCard changes neither udsCard nor the header's U_Card, which keeps C2
        ' from document 2. The form stays in OK mode.
        f.Items.Item("txtCard").ChooseFromList(Chosen("CardCode", "C5BP"))
        Assert.Equal({"", "C2"}, {f.DataSources.UserDataSources.Item("udsCard").ValueEx, f.DataSources.DBDataSources.Item("@C5H").GetValue("U_Card", 0)})
        Assert.Equal(UI.BoFormMode.fm_OK_MODE, f.Mode)
        ' Choosing through txtBP fills the partner name from OCRD and puts the form in update
        ' mode. Clicking OK then stores C5BP in document 2's U_Card.
        f.Items.Item("txtBP").ChooseFromList(Chosen("CardCode", "C5BP"))
        Assert.Equal("Partner C5", DirectCast(f.Items.Item("txtBPName").Specific, UI.EditText).Value)
        Assert.Equal(UI.BoFormMode.fm_UPDATE_MODE, f.Mode)
        f.Items.Item("1").Click()
        Assert.Equal(UI.BoFormMode.fm_OK_MODE, f.Mode)
        Assert.Equal("C5BP", B1.Run_Scalar_Query("Select U_Card From [@C5H] Where DocEntry = 2"))
    End Sub

    <Fact>
    Public Sub J49_choose_from_list_handlers_fill_what_their_query_returns()
        Find("1")
        ' [[ItemCode]] is replaced by each chosen record's ItemCode. The query's U_Name column is
        ' written to the matrix column of that name.
        B1.eventListener.addItemEventListenerAfter("TSTQ", "mtx", UI.BoEventTypes.et_CHOOSE_FROM_LIST, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) B1.Handle_CFL_For_Matrix_Column_After(form, ev, New Hashtable From {{"ItemCode", "U_Item"}}, "U_Item", "Select ItemName As U_Name From OITM Where ItemCode = N'[[ItemCode]]'"))
        B1.eventListener.addItemEventListenerAfter("TSTQ", "grd", UI.BoEventTypes.et_CHOOSE_FROM_LIST, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) B1.Handle_CFL_For_Grid_Column_After(form, ev, New Hashtable From {{"ItemCode", "U_Item"}}, "Select OnHand As U_Qty From OITM Where ItemCode = N'[[ItemCode]]'"))
        ' Two items chosen on row 3: C5I1 replaces C, C5I2 goes into a new row 4, and a blank row
        ' stays last. Only rows 3 and 4 get names, so rows 1 and 2 keep their empty U_Name.
        f.Items.Item("mtx").ChooseFromList(Chosen("ItemCode", "C5I1", "C5I2"), "U_Item", 3)
        Assert.Equal({"B", "A", "C5I1", "C5I2", ""}, Column("U_Item"))
        Assert.Equal({"", "", "Item one", "Item two", ""}, Column("U_Name"))
        ' On the grid, C5I1 replaces B in row 0, but C5I2 is added after the last row instead of
        ' next to it. OnHand 4 replaces quantity 5, and 6 fills the new row, while A and C keep 12
        ' and 2.
        f.Items.Item("grd").ChooseFromList(Chosen("ItemCode", "C5I1", "C5I2"), "U_Item", 0)
        Assert.Equal({"C5I1", "A", "C", "C5I2"}, Enumerable.Range(0, 4).Select(Function(r) CStr(Grid.DataTable.GetValue("U_Item", r))))
        Assert.Equal({4.0, 12.0, 2.0, 6.0}, Enumerable.Range(0, 4).Select(Function(r) CDbl(Grid.DataTable.GetValue("U_Qty", r))))
    End Sub

    <Fact>
    Public Sub J50_form_data_saving_table_makes_its_triggers_switch_the_pane()
        ' Each row names a form type and a triggering item. One trigger is the folder fld2 and the
        ' other is the button btnGo.
        TestData.Insert("Create Table [@C5FS] (DocEntry int, U_FormType nvarchar(20), U_TrigUID nvarchar(20), U_ItemUID nvarchar(20), U_UserCode nvarchar(20))",
                        "Insert Into [@C5FS] Values (1, N'TSTQ', N'fld2', N'txtNote', N''), (2, N'TSTQ', N'btnGo', N'txtNote', N'')")
        Dim listener As New B1.eventListener()
        listener.setFormDataSavingDefinitionTable("@C5FS")
        ' The fld2 row makes its click show pane 2, matching the folder's val_on.
        f.Items.Item("fld2").Click()
        Assert.Equal(2, f.PaneLevel)
        ' The button trigger ends in an InvalidCastException, yet the form is not left frozen.
        Assert.ThrowsAny(Of InvalidCastException)(Sub() f.Items.Item("btnGo").Click())
        Assert.False(f.Frozen)
    End Sub

    <Fact>
    Public Sub J51_form_values_are_saved_on_close_and_loaded_into_the_next_form()
        TestData.Insert("Create Table [@C5FV] (DocEntry int, U_FormType nvarchar(20), U_UserCode nvarchar(20), U_Item nvarchar(20), U_UDS nvarchar(20), U_Value nvarchar(254))")
        ' These settings are kept on the class between calls, which is why the test sets tableName
        ' back at its end.
        B1.formValuesSaverClass.tableName = "@C5FV"
        B1.formValuesSaverClass.addItem("TSTQ", "txtNote")
        B1.formValuesSaverClass.addUserDataSource("TSTQ", "udsNote")
        B1.formValuesSaverClass.setupListeningToEvents()
        B1.form(f).setItemValue("txtNote", "Kept")
        B1.form(f).setUdsValue("udsNote", "Also kept")
        f.Close()
        ' Closing stores one row per registered value, the item and the user data source, giving 2
        ' rows for TSTQ.
        Assert.Equal(2, CInt(B1.Run_Scalar_Query("Select Count(*) From [@C5FV] Where U_FormType = N'TSTQ'")))

        ' Building a new instance loads a second TSTQ form. Its constructor also removes all
        ' listeners, so they are set up again before loading.
        Dim again = New ClientQueryTests().f
        B1.formValuesSaverClass.setupListeningToEvents()
        B1.formValuesSaverClass.loadValues(B1.form(again))
        Assert.Equal({"Kept", "Also kept"}, {B1.form(again).getItemValue("txtNote"), B1.form(again).getUdsValue("udsNote")})

        ' A save that fails is shown and the form closes all the same.
        B1.formValuesSaverClass.tableName = "@C5NONE"
        ' The save fails on the missing table and shows a message naming it. The form closes all
        ' the same, so Forms.Item no longer finds it.
        again.Close()
        Assert.Contains("C5NONE", app.LastMessageBoxText)
        Assert.Throws(Of Runtime.InteropServices.COMException)(Function() app.Forms.Item(again.UniqueID))
        B1.formValuesSaverClass.tableName = "@C5FV"
    End Sub
End Class
