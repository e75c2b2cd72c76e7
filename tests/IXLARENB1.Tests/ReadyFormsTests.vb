Imports IXLAREN
Imports UI = SAPbouiCOM

''' <summary>The ready-made forms as a user works them (J53-J58).</summary>
Public Class ReadyFormsTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from StartTests.Connect's
    ''' application and the reset in the constructor.
    ''' </summary>
    Private ReadOnly app As UI.Application = StartTests.Connect()

    Public Sub New()
        TestData.Connect()
        ' Removes listeners that earlier tests added, such as the change-log and grid-selection
        ' handlers, so they do not fire here.
        B1.eventListener.removeListeners()
    End Sub

    ''' <summary>Creates the table when missing and runs the statements (the company database's own T-SQL).</summary>
    Private Shared Sub Db(table As String, create As String, ParamArray statements As String())
        ' The table is created only when create text is given and the table is missing. The
        ' statements then run in order, so deletes placed before inserts make every run start from
        ' the same rows.
        If create IsNot Nothing AndAlso Not B1.SQL_TableExists(table) Then B1.Run_Query(String.Format("Create Table [{0}] ({1})", table, create))
        For Each s In statements
            B1.Run_Query(s)
        Next
    End Sub

    ''' <summary>A text of the library's resources.</summary>
    Private Shared Function Res(name As String) As String
        ' Looks texts up in the library's own resources, so the asserts follow the library's
        ' messages and column captions rather than fixed strings.
        Return New Resources.ResourceManager("IXLAREN.Resources", GetType(B1.simpleQuery).Assembly).GetString(name)
    End Function

    Private Shared Function Grid(f As UI.Form, uid As String) As UI.Grid
        Return f.Items.Item(uid).Specific
    End Function

    <Fact>
    Public Sub J53_simple_udo_adds_saves_and_removes_rows_of_a_user_table()
        Db("@IXLUDO", "DocEntry int NOT NULL, U_Name nvarchar(50), U_Doc nvarchar(10), U_Type nvarchar(10)", "Delete From [@IXLUDO]",
           "Insert Into [@IXLUDO] Values (1, N'Ann', N'11', N'17'), (2, N'Bob', N'22', N'13')", "Delete From CUFD Where TableID = N'@IXLUDO'",
           "Insert Into CUFD (TableID, FieldID, AliasID, Descr) Values (N'@IXLUDO', 0, N'Name', N'Name'), (N'@IXLUDO', 1, N'Doc', N'Doc'), (N'@IXLUDO', 2, N'Type', N'Type')",
           "Delete From OUTB Where TableName = N'IXLUDO'", "Insert Into OUTB (TableName, Descr) Values (N'IXLUDO', N'Names')")
        ' The rows are DocEntry 1 and 2. The OUTB description becomes the form's title, and the
        ' column ids follow the CUFD aliases Name, Doc and Type.
        Dim u As New B1.simpleUDO("@IXLUDO", B1.simpleUDO.selections.multipleSelection)
        u.addEditTextColumn("U_Name")
        u.addEditTextColumn("U_Doc")
        ' The combo takes its values and descriptions from a query, here 13 and 17.
        u.addComboBoxColumn("U_Type", "Select N'13', N'Invoice' Union All Select N'17', N'Order'")
        u.addLinkedButton(UI.BoLinkedObject.lf_BusinessPartner, "Name")
        u.addLinkedButton("Type", 3, 0)
        Dim f = u.openForm()
        Dim g = Grid(f, "grdData")
        Dim name As UI.EditTextColumn = g.Columns.Item("Name")
        Dim doc As UI.EditTextColumn = g.Columns.Item("Doc")
        Assert.Equal("Names", f.Title)
        Assert.Equal(2, g.DataTable.Rows.Count)
        ' Pressing the link on Name in row 1 reports "2:Bob" for the second data row.
        name.PressLink(1)
        Assert.Equal("2:Bob", app.LinkOpened)
        ' The pair given by column positions: the arrow on Doc opens the row's Type by its key "#".
        doc.PressLink(1)
        Assert.Equal({"13:2", "22", "False"}, {app.LinkOpened, CStr(g.DataTable.GetValue("Doc", 1)), CStr(f.Frozen)})

        ' Pressing remove with no row selected shows the no-rows message and changes nothing.
        f.Items.Item("btnRemRow").Click()
        Assert.Contains(Res("exNoRowsSelected"), app.LastMessageBoxText)
        Assert.Equal(2, g.DataTable.Rows.Count)

        name.SetText(1, "Bo")
        ' Editing a cell switches the form to update mode. Button "1" then saves the change to
        ' DocEntry 2.
        Assert.Equal(UI.BoFormMode.fm_UPDATE_MODE, f.Mode)
        f.Items.Item("1").Click()
        Assert.Equal("Bo", B1.Run_Scalar_Query("Select U_Name From [@IXLUDO] Where DocEntry = 2"))
        ' The added row is grid row 2 and is saved with the next DocEntry, 3.
        f.Items.Item("btnAddRow").Click()
        name.SetText(2, "Cid")
        f.Items.Item("1").Click()
        Assert.Equal("Cid", B1.Run_Scalar_Query("Select U_Name From [@IXLUDO] Where DocEntry = 3"))
        name.SetText(0, "An")
        f.Items.Item("1").Click()
        Assert.Equal({"An", "Bo", "Cid"}, B1.Run_StringVector_Query("Select U_Name From [@IXLUDO] Order By DocEntry"))

        ' Clicking "#" on row 0 selects that row. AnswerNextMessageBox(1) queues the answer to the
        ' confirmation that the remove button asks, so the removal goes ahead.
        g.Columns.Item("#").Click(0)
        app.AnswerNextMessageBox(1)
        f.Items.Item("btnRemRow").Click()
        Assert.Equal({"Bo", "Cid"}, B1.Run_StringVector_Query("Select U_Name From [@IXLUDO] Order By DocEntry"))
        ' After DocEntry 1 is removed from three rows, the highest DocEntry is 2, so the remaining
        ' rows are renumbered: Bo to 1 and Cid to 2.
        Assert.Equal(2, B1.Run_Scalar_Query("Select Max(DocEntry) From [@IXLUDO]"))
        Assert.Equal(2, g.DataTable.Rows.Count)

        ' Removing only a new, unsaved row drops it and leaves the table as it is.
        f.Items.Item("btnAddRow").Click()
        ' The new row is grid row 2, after the two saved rows.
        g.Columns.Item("#").Click(2)
        app.AnswerNextMessageBox(1)
        f.Items.Item("btnRemRow").Click()
        Assert.Equal({"2", "Bo,Cid"}, {CStr(g.DataTable.Rows.Count), String.Join(",", B1.Run_StringVector_Query("Select U_Name From [@IXLUDO] Order By DocEntry"))})

        ' Grouped by "#", grid rows 1 and 3 show data rows 0 and 1.
        f.Items.Item("btnIncCol").Click()
        ' After grouping, PressLink(1) on Doc opens data row 0, Bo, by its key 1 after the
        ' renumbering.
        DirectCast(g.Columns.Item("Doc"), UI.EditTextColumn).PressLink(1)
        Assert.Equal({"13:1", "22"}, {app.LinkOpened, CStr(g.DataTable.GetValue("Doc", 0))})
        Dim type As UI.ComboBoxColumn = g.Columns.Item("Type")
        ' Grid row 1 sets Bo's type to 17, and grid row 3 renames Cid. The Cy row's NULL type
        ' reads as an empty string through IsNull.
        type.SetSelectedValue(1, type.ValidValues.Item("17"))
        f.Items.Item("1").Click()
        name.SetText(3, "Cy")
        f.Items.Item("1").Click()
        Assert.Equal({"Bo,17", "Cy,"}, B1.Run_StringVector_Query("Select U_Name + N',' + IsNull(U_Type, N'') From [@IXLUDO] Order By DocEntry"))
    End Sub

    <Fact>
    Public Sub J54_simple_query_shows_rows_calls_back_on_double_click_and_runs_its_buttons()
        Db("OITM", Nothing, "Delete From OITM Where ItemCode Like N'IXQ%'",
           "Insert Into OITM (ItemCode, ItemName) Values (N'IXQ1', N'Bolt'), (N'IXQ2', N'Nut')")
        Dim seen As New List(Of String)
        ' The callback passed to the constructor runs on a double-click in the grid. The first
        ' button added with addButton gets the uid btn-0.
        Dim q As New B1.simpleQuery("Items", B1.simpleQuery.selections.singleSelection, Sub(ByRef f As UI.Form) seen.Add("double-click"))
        q.query = "Select ItemCode, ItemName, DocNum = 70, DocEntry = 7, ObjType = N'17' From OITM Where ItemCode Like N'IXQ%' Order By ItemCode"
        q("ItemCode").setLink(UI.BoLinkedObject.lf_Items)
        ' setLink with two column names makes the DocNum link open the row's ObjType and DocEntry,
        ' 17:7, while the cell keeps showing 70.
        q("DocNum").setLink("DocEntry", "ObjType")
        q.addButton("Print", Sub(ByRef f As UI.Form) seen.Add("print " & f.UniqueID))
        Dim form = q.openForm(app.Forms.ActiveForm)
        Dim g = Grid(form, "grdData")
        Assert.Equal("Items", form.Title)
        Assert.True(form.Visible)
        Assert.Equal("Nut", g.DataTable.GetValue("ItemName", 1))
        ' The item link set by enum reads back as the linked object type "4".
        Assert.Equal("4", DirectCast(g.Columns.Item("ItemCode"), UI.EditTextColumn).LinkedObjectType)
        DirectCast(g.Columns.Item("DocNum"), UI.EditTextColumn).PressLink(1)
        Assert.Equal({"17:7", "70"}, {app.LinkOpened, CStr(g.DataTable.GetValue("DocNum", 1))})

        g.Columns.Item("ItemName").Click(1, doubleClick:=True)
        form.Items.Item("btn-0").Click()
        ' The callback list shows that the double-click ran before the button, and that the
        ' button's callback received the query's form.
        Assert.Equal({"double-click", "print " & form.UniqueID}, seen)
        form.Items.Item("btnIncCol").Click()
        ' The group button collapses the grid to level 1.
        Assert.Equal(1, g.CollapseLevel)

        Dim empty As New B1.simpleQuery("None") With {.query = "Select ItemCode From OITM Where 1 = 0"}
        ' A query without rows opens no form: openForm returns Nothing and shows the no-result
        ' message.
        Assert.Null(empty.openForm(app.Forms.ActiveForm))
        Assert.Contains(Res("exNoResultForQuery"), app.LastMessageBoxText)
    End Sub

    ''' <summary>Writes a one-sheet .xlsx with inline strings.</summary>
    Private Shared Function Workbook(ParamArray rows As String()()) As String
        ' Each call uses a fresh temporary folder named by a GUID, so workbooks from different
        ' calls never share parts.
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "ixl-xlsx-" & Guid.NewGuid().ToString("N"))
        Dim part = Sub(name As String, text As String)
                       IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.Combine(dir, name)))
                       IO.File.WriteAllText(IO.Path.Combine(dir, name), text)
                   End Sub
        Const rel = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        part("[Content_Types].xml", "<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/><Override PartName=""/xl/worksheets/sheet1.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/></Types>")
        part("_rels/.rels", "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""r1"" Type=""" & rel & "/officeDocument"" Target=""xl/workbook.xml""/></Relationships>")
        part("xl/workbook.xml", "<workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""" & rel & """><sheets><sheet name=""Sheet1"" sheetId=""1"" r:id=""r1""/></sheets></workbook>")
        part("xl/_rels/workbook.xml.rels", "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""r1"" Type=""" & rel & "/worksheet"" Target=""worksheets/sheet1.xml""/></Relationships>")
        ' Cell references come from ChrW(65 + c) and the row number, so only columns A to Z can be
        ' written. Values go into the XML as they are, without escaping.
        part("xl/worksheets/sheet1.xml", "<worksheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetData>" &
             String.Concat(rows.Select(Function(r, i) "<row r=""" & (i + 1) & """>" & String.Concat(r.Select(Function(v, c) "<c r=""" & ChrW(65 + c) & (i + 1) & """ t=""inlineStr""><is><t>" & v & "</t></is></c>")) & "</row>")) &
             "</sheetData></worksheet>")
        ' The zip is written next to the folder, named after it plus .xlsx.
        ' ZipFile.CreateFromDirectory fails if that file already exists, which the GUID name
        ' prevents.
        Dim file = dir & ".xlsx"
        IO.Compression.ZipFile.CreateFromDirectory(dir, file)
        Return file
    End Function

    ''' <summary>The user maps spreadsheet columns A, B, … to fields in the importer's matrix, browses for the file, enters the first row and presses Import.</summary>
    Private Function Import(ei As B1.excelImporter, file As String, ParamArray fields As String()) As UI.Form
        Dim f = B1.excelImporter.loadForm(ei)
        Dim m As UI.Matrix = f.Items.Item("matData").Specific
        ' Row r of the Field column maps spreadsheet column r (A for row 1) to fields(r - 1).
        For r = 1 To fields.Length
            DirectCast(m.Columns.Item("Field").Cells.Item(r).Specific, UI.ComboBox).Select(fields(r - 1))
        Next
        ' The file name is typed into the Open dialog before Browse is pressed. With an empty name
        ' the dialog is skipped and the file field stays empty.
        If file <> "" Then
            DialogTests.UserTypes(file, "Open")
            f.Items.Item("btnBrowse").Click()
        End If
        ' A first row of 2 skips the workbook's header row.
        DirectCast(f.Items.Item("FirstRow").Specific, UI.EditText).Value = "2"
        f.Items.Item("btnGo").Click()
        Return f
    End Function

    <Fact>
    Public Sub J55_excel_importer_fills_a_matrix_through_each_destination_type()
        Dim file = Workbook({"Item", "Qty"}, {"A1", "3"}, {"B2", "5"})
        ' The destination form holds three matrices: mtxCells with unbound columns, mtxUDS bound
        ' to user data sources and mtxDB bound to the @IXLXLS table.
        Dim dest = B1.form_loadFromXML(<Application><forms><action type="add"><form FormType="TST55" uid="x">
                                           <datasources><dbdatasources><action type="add"><datasource tablename="@IXLXLS"/></action></dbdatasources><userdatasources><action type="add">
                                               <datasource uid="udsCode" type="9" size="20"/><datasource uid="udsQty" type="9" size="20"/>
                                           </action></userdatasources></datasources>
                                           <items><action type="add">
                                               <item uid="mtxCells" type="127"><specific><columns><action type="add">
                                                   <column uid="ItemCode" type="16"/><column uid="Qty" type="16"/>
                                               </action></columns></specific></item>
                                               <item uid="mtxUDS" type="127"><specific><columns><action type="add">
                                                   <column uid="ItemCode" type="16"><databind databound="1" table="" alias="udsCode"/></column>
                                                   <column uid="Qty" type="16"><databind databound="1" table="" alias="udsQty"/></column>
                                               </action></columns></specific></item>
                                               <item uid="mtxDB" type="127"><specific><columns><action type="add">
                                                   <column uid="U_ItemCode" type="16"><databind databound="1" table="@IXLXLS" alias="U_ItemCode"/></column>
                                                   <column uid="U_Qty" type="16"><databind databound="1" table="@IXLXLS" alias="U_Qty"/></column>
                                               </action></columns></specific></item>
                                           </action></items></form></action></forms></Application>.ToString())
        Dim importer = Function(type As B1.DataDestinationType, matrixUID As String, columnType As B1.ColumnDataType)
                           ' Each importer writes to one matrix of the destination form, reading
                           ' from the spreadsheet's second row on and offering ItemCode and Qty.
                           Dim ei As New B1.excelImporter(type) With {.destinationFormUID = dest.UniqueID, .destinationUniqueID = matrixUID, .firstRowToRead = 2}
                           ei.availableColumns.add("ItemCode", "Item", columnType)
                           ei.availableColumns.add("Qty", "Quantity", columnType)
                           Return ei
                       End Function
        ' Reads ItemCode from matrix row 1 and Qty from row 2, so "A1,5" shows that both
        ' spreadsheet rows landed in order.
        Dim cells = Function(uid As String) B1.Matrix_Get_Cell_Value(dest.Items.Item(uid).Specific, 1, "ItemCode") & "," & B1.Matrix_Get_Cell_Value(dest.Items.Item(uid).Specific, 2, "Qty")
        Try
            ' Each import runs at a different font height, and Finally resets it to 10 for later
            ' tests.
            app.FontHeight = 10
            Dim f = Import(importer(B1.DataDestinationType.matrixViaCells, "mtxCells", B1.ColumnDataType.dataColumn), "", "ItemCode")
            ' Without a file, the import stops with the empty-field message naming the file name.
            ' The importer form stays open until button "2" closes it.
            Assert.Equal(String.Format(Res("exEmptyField"), Res("sFileName")), app.LastMessageBoxText.Trim())
            Assert.Contains(f, app.Forms.Cast(Of UI.Form))
            f.Items.Item("2").Click()
            Assert.DoesNotContain(f, app.Forms.Cast(Of UI.Form))
            ' Loading the form and closing it again must leave no form open.
            B1.excelImporter.loadForm(importer(B1.DataDestinationType.matrixViaCells, "mtxCells", B1.ColumnDataType.dataColumn)).Close()

            app.FontHeight = 12
            f = Import(importer(B1.DataDestinationType.matrixViaCells, "mtxCells", B1.ColumnDataType.dataColumn), file, "ItemCode", "Qty")
            ' A successful import reports completion and closes the importer form.
            Assert.Contains(Res("sActionComplete"), app.LastMessageBoxText)
            Assert.DoesNotContain(f, app.Forms.Cast(Of UI.Form))
            Assert.Equal("A1,5", cells("mtxCells"))

            app.FontHeight = 14
            Import(importer(B1.DataDestinationType.matrixViaUserDataSources, "mtxUDS", B1.ColumnDataType.userDataSource), file, "ItemCode", "Qty")
            Assert.Equal("A1,5", cells("mtxUDS"))

            Dim lines = dest.DataSources.DBDataSources.Item("@IXLXLS")
            ' A record is placed in the data source before the import. The result shows the
            ' imported rows appended after X9 rather than replacing it, followed by an empty
            ' record.
            lines.InsertRecord(0)
            lines.SetValue("U_ItemCode", 0, "X9")
            Dim ei = importer(B1.DataDestinationType.matrixViaDBDataSource, "mtxDB", B1.ColumnDataType.datasource)
            ei.availableColumns.add("U_ItemCode", "Item", B1.ColumnDataType.datasource)
            ei.availableColumns.add("U_Qty", "Quantity", B1.ColumnDataType.datasource)
            ei.mainColumn = "U_ItemCode"
            Import(ei, file, "U_ItemCode", "U_Qty")
            Dim records = Function() String.Join(";", Enumerable.Range(0, lines.Size).Select(Function(r) lines.GetValue("U_ItemCode", r) & "," & lines.GetValue("U_Qty", r)))
            Assert.Equal("X9,;A1,3;B2,5;,", records())
            lines.Clear()
            ' After Clear, the same import gives only the imported records and the trailing empty
            ' one.
            Import(ei, file, "U_ItemCode", "U_Qty")
            Assert.Equal("A1,3;B2,5;,", records())

            Dim uds As UI.Matrix = dest.Items.Item("mtxUDS").Specific
            ' mtxUDS already holds two rows from the earlier import, so importing via cells puts
            ' the new rows at matrix rows 3 and 4.
            Import(importer(B1.DataDestinationType.matrixViaCells, "mtxUDS", B1.ColumnDataType.userDataSource), file, "ItemCode", "Qty")
            Assert.Equal("A1,3;B2,5", String.Join(";", {3, 4}.Select(Function(r) B1.Matrix_Get_Cell_Value(uds, r, "ItemCode") & "," & B1.Matrix_Get_Cell_Value(uds, r, "Qty"))))
        Finally
            app.FontHeight = 10
        End Try
    End Sub

    <Fact>
    Public Sub J56_document_lines_chains_fetch_open_order_lines_and_create_deliveries()
        ' The order belongs to card IXC1 and has a list price of 8, a discount of 12.5 and an open
        ' quantity of 4.
        Db("OCRD", Nothing, "Delete From OCRD Where CardCode = N'IXC1'", "Insert Into OCRD (CardCode, CardName) Values (N'IXC1', N'Chains Ltd')",
           "Delete From ORDR Where DocEntry = 9561", "Delete From RDR1 Where DocEntry = 9561",
           "Insert Into ORDR (DocEntry, DocNum, ObjType, DocDate, DocDueDate, CardCode) Values (9561, 61, N'17', '20240105', '20240110', N'IXC1')",
           "Insert Into RDR1 (DocEntry, LineNum, ItemCode, Dscription, Quantity, PriceBefDi, Price, DiscPrcnt, OpenQty, LineStatus) Values (9561, 0, N'A1', N'Bolt', 4, 8, 7, 12.5, 4, 'O')")
        ' The default source 17 matches the ORDR row's ObjType. A destination of -1 leaves the
        ' destination type for the user to pick.
        Dim chains As New B1.documentLinesChainsClass() With {.defaultSourceObject = 17, .defaultDestinationObject = -1}
        Dim f = chains.openNewForm()
        ' The linked button pairs the document type column with the open quantity column, so the
        ' open quantity cell also links to the order, as checked below.
        chains.addLinkedButton(Res("ctDocumentType"), Res("ctOpenQuantity"), 2)
        DirectCast(f.Items.Item("CCode").Specific, UI.EditText).Value = "IXC1"
        f.Items.Item("btnFetch").Click()
        Dim g = Grid(f, "grdData")
        Assert.True(f.Items.Item("grdData").Visible)
        Assert.Equal(1, g.DataTable.Rows.Count)
        ' The new price column starts at the line's price before discount, 8.
        Assert.Equal({8.0, 8.0}, {g.DataTable.GetValue(Res("ctPriceBeforeDiscount"), 0), g.DataTable.GetValue(Res("ctNewPriceBeforeDiscount"), 0)})
        ' On the grid grouped one level, grid row 1 is the order's line.
        g.CollapseLevel = 1
        DirectCast(g.Columns.Item(Res("ctDocNum")), UI.EditTextColumn).PressLink(1)
        Assert.Equal({"17:9561", "61"}, {app.LinkOpened, CStr(g.DataTable.GetValue(Res("ctDocNum"), 0))})
        g.CollapseLevel = 0
        ' Without grouping, the same line is grid row 0.
        DirectCast(g.Columns.Item(Res("ctDocNum")), UI.EditTextColumn).PressLink(0)
        Assert.Equal({"17:9561", "61"}, {app.LinkOpened, CStr(g.DataTable.GetValue(Res("ctDocNum"), 0))})
        DirectCast(g.Columns.Item(Res("ctOpenQuantity")), UI.EditTextColumn).PressLink(0)
        Assert.Equal({"17:9561", "4"}, {app.LinkOpened, CStr(g.DataTable.GetValue(Res("ctOpenQuantity"), 0))})
        Dim plain = New B1.documentLinesChainsClass().openNewForm()
        ' A form without defaults opens visible with no source type chosen.
        Assert.Equal({"True", ""}, {CStr(plain.Visible), DirectCast(plain.Items.Item("SrcType").Specific, UI.ComboBox).Value})
        plain.Close()
        ' The destination list offers 13 and 15.
        Assert.Equal({"13", "15"}, DirectCast(f.Items.Item("DstType").Specific, UI.ComboBox).ValidValues.Cast(Of UI.ValidValue).Select(Function(v) v.Value).OrderBy(Function(v) v))

        ' Create checks the destination type first and then that a row is selected. Each failure
        ' throws with the matching resource message.
        Dim noType = Assert.Throws(Of Exception)(Sub() f.Items.Item("btnCreate").Click())
        Assert.Equal(String.Format(Res("exEmptyField"), Res("ctDocumentTypeToCreate")), noType.Message)
        DirectCast(f.Items.Item("DstType").Specific, UI.ComboBox).Select("15")
        Assert.Equal(Res("exNoRowsSelected"), Assert.Throws(Of Exception)(Sub() f.Items.Item("btnCreate").Click()).Message)

        ' The new price of 9.5 is combined with the order line's discount of 12.5, so the delivery
        ' line's price is 9.5 × (1 − 0.125) = 8.3125.
        DirectCast(g.Columns.Item(Res("ctNewPriceBeforeDiscount")), UI.EditTextColumn).SetText(0, "9.5")
        g.Columns.Item(Res("ctCardCode")).Click(0)
        ' Queues the answer to the confirmation asked before the documents are created.
        app.AnswerNextMessageBox(1)
        f.Items.Item("btnCreate").Click()
        Assert.Contains(String.Format(Res("sDocumentsCreatedSuccessfuly"), 1), app.LastMessageBoxText)
        Assert.Equal(New Object() {"IXC1", 9.5D, 12.5D, 8.3125D}, ItemTests.Row("Select T0.CardCode, T1.PriceBefDi, T1.DiscPrcnt, T1.Price From ODLN T0 Inner Join DLN1 T1 On T1.DocEntry = T0.DocEntry Where T1.ItemCode = N'A1'"))
    End Sub

    <Fact>
    Public Sub J58_change_log_tracks_saves_and_shows_a_fields_old_and_new_value()
        ' Two header rows start with the same values. The OUTB and CUFD descriptions appear in the
        ' log form as the table and field names.
        Db("@IXLHDR", "DocEntry int NOT NULL, U_Status nvarchar(1), U_Note nvarchar(20)", "Delete From [@IXLHDR]", "Insert Into [@IXLHDR] Values (1, N'O', N'a'), (2, N'O', N'a')",
           "Delete From OUDO Where Code = N'IXLHDR'", "Insert Into OUDO (Code, Name, TableName) Values (N'IXLHDR', N'Header', N'IXLHDR')",
           "Delete From CUFD Where TableID = N'@IXLHDR'", "Insert Into CUFD (TableID, FieldID, AliasID, Descr) Values (N'@IXLHDR', 0, N'Status', N'Status')",
           "Delete From OUTB Where TableName = N'IXLHDR'", "Insert Into OUTB (TableName, Descr) Values (N'IXLHDR', N'Header')")
        ' The lines table holds two lines of DocEntry 1, LineId 1 and 2, both of kind A.
        Db("@IXLLIN", "DocEntry int NOT NULL, LineId int, U_Kind nvarchar(1)", "Delete From [@IXLLIN]", "Insert Into [@IXLLIN] Values (1, 1, N'A'), (1, 2, N'A')")
        Dim pwd = SqlServerStandIn.Settings.SaPassword
        Dim open = Function(docEntry As Integer)
                       ' The form's ObjectType ties it to IXLHDR. Header items and the matrix
                       ' column are bound to the two tables.
                       Dim f = B1.form_loadFromXML(<Application><forms><action type="add"><form FormType="TST58" uid="x" ObjectType="IXLHDR">
                                                       <datasources><dbdatasources><action type="add"><datasource tablename="@IXLHDR"/><datasource tablename="@IXLLIN"/></action></dbdatasources></datasources>
                                                       <items><action type="add"><item uid="1" type="4"/><item uid="cmbStatus" type="113"><specific>
                                                           <ValidValues><action type="add"><ValidValue value="O" description="Open"/><ValidValue value="C" description="Closed"/></action></ValidValues>
                                                           <databind databound="1" table="@IXLHDR" alias="U_Status"/>
                                                       </specific></item><item uid="txtNote" type="16"><specific><databind databound="1" table="@IXLHDR" alias="U_Note"/></specific></item>
                                                       <item uid="mtx" type="127"><specific><columns><action type="add"><column uid="U_Kind" type="113"><databind databound="1" table="@IXLLIN" alias="U_Kind"/>
                                                           <ValidValues><action type="add"><ValidValue value="A" description="Alpha"/><ValidValue value="B" description="Beta"/></action></ValidValues></column></action></columns></specific></item>
                                                       </action></items></form></action></forms></Application>.ToString())
                       Dim conditions As UI.Conditions = app.CreateObject(UI.BoCreatableObjectType.cot_Conditions)
                       Dim c = conditions.Add()
                       c.Alias = "DocEntry" : c.Operation = UI.BoConditionOperation.co_EQUAL : c.CondVal = docEntry.ToString()
                       ' The same DocEntry condition filters both the header and the lines, and
                       ' initialization runs only after the data sources and the matrix are
                       ' loaded.
                       f.DataSources.DBDataSources.Item("@IXLHDR").Query(conditions)
                       f.DataSources.DBDataSources.Item("@IXLLIN").Query(conditions)
                       DirectCast(f.Items.Item("mtx").Specific, UI.Matrix).LoadFromDataSource()
                       B1.Handle_Changelog_Initialize(f)
                       Return f
                   End Function
        ' Routes combo selections on the header and the matrix, lost focus on any item ("*"), the
        ' before-update save and the menu's before-action to the change-log handlers for form type
        ' TST58.
        B1.eventListener.addItemEventListenerAfter("TST58", "cmbStatus", UI.BoEventTypes.et_COMBO_SELECT, Sub(ByRef f As UI.Form, ByRef e As UI.ItemEvent) B1.Handle_Changelog_Tracking_Changes(f, e, True))
        B1.eventListener.addItemEventListenerAfter("TST58", "mtx", UI.BoEventTypes.et_COMBO_SELECT, Sub(ByRef f As UI.Form, ByRef e As UI.ItemEvent) B1.Handle_Changelog_Tracking_Changes(f, e, True))
        B1.eventListener.addItemEventListenerAfter("TST58", "*", UI.BoEventTypes.et_LOST_FOCUS, Sub(ByRef f As UI.Form, ByRef e As UI.ItemEvent) B1.Handle_Changelog_Tracking_Changes(f, e, True))
        B1.eventListener.addDataEventListenerBefore("TST58", UI.BoEventTypes.et_FORM_DATA_UPDATE, Sub(ByRef f As UI.Form, ByRef e As UI.BusinessObjectInfo, ByRef bubble As Boolean) B1.Handle_Changelog_Save_Changes(f, pwd))
        B1.eventListener.addMenuEventListenerBefore("4876", Sub(ByRef e As UI.MenuEvent) B1.Handle_Changelog_Form(app.Forms.ActiveForm, True, pwd))

        Dim doc = open(1)
        DirectCast(doc.Items.Item("cmbStatus").Specific, UI.ComboBox).Select("C")
        ' ChangeLog lists each changed field as table, line and field, with -1 marking a header
        ' field.
        Assert.Equal("@IXLHDR,-1,U_Status", doc.DataSources.UserDataSources.Item("ChangeLog").ValueEx)
        ' The note edit is logged only when focus leaves txtNote, hence the move back to
        ' cmbStatus. Entries are joined with ";".
        doc.ActiveItem = "txtNote"
        DirectCast(doc.Items.Item("txtNote").Specific, UI.EditText).Value = "b"
        doc.ActiveItem = "cmbStatus"
        Assert.Equal("@IXLHDR,-1,U_Status;@IXLHDR,-1,U_Note", doc.DataSources.UserDataSources.Item("ChangeLog").ValueEx)
        ' The same column changed on two lines of the matrix.
        Dim mtx As UI.Matrix = doc.Items.Item("mtx").Specific
        ' Two lines change the same column. FlushToDataSource writes the matrix into @IXLLIN
        ' before the save.
        DirectCast(mtx.Columns.Item("U_Kind").Cells.Item(1).Specific, UI.ComboBox).Select("B")
        DirectCast(mtx.Columns.Item("U_Kind").Cells.Item(2).Specific, UI.ComboBox).Select("B")
        mtx.FlushToDataSource()
        doc.ActiveItem = "txtNote"
        ' Saving clears ChangeLog and writes one row per change into onClick_SBO_Changelog: header
        ' fields with LineID -1, matrix fields with their LineId.
        doc.Items.Item("1").Click()
        Assert.Equal("", doc.DataSources.UserDataSources.Item("ChangeLog").ValueEx)
        Assert.Equal({"U_Note: a > b", "U_Status: O > C"}, B1.Run_StringVector_Query("Select Field + ': ' + OldVal + ' > ' + NewVal From onClick_SBO_Changelog Where [Table] = N'@IXLHDR' And DocEntry = 1 And LineID = -1 Order By Field"))
        Assert.Equal({"1: A > B", "2: A > B"}, B1.Run_StringVector_Query("Select Cast(LineID As nvarchar) + ': ' + OldVal + ' > ' + NewVal From onClick_SBO_Changelog Where [Table] = N'@IXLLIN' And DocEntry = 1 Order By LineID"))

        doc.Select()
        ' The menu handler opens the log form for the active document. Its first row shows the
        ' table and field descriptions, the old and new values and the user name.
        app.ActivateMenuItem("4876")
        Dim log = app.Forms.ActiveForm
        Assert.Equal("IXL_CLOG", log.TypeEx)
        Dim t = Grid(log, "grdData").DataTable
        Assert.Equal({"Header", "Status", "O", "C", SqlServerStandIn.Settings.UserName},
                     {Res("ctTable"), Res("ctField"), Res("ctOldValue"), Res("ctNewValue"), Res("ctUserName")}.Select(Function(c) CStr(t.GetValue(c, 0)).Trim()))

        ' Document 2 has no logged change, so the menu shows the no-changes message instead of a
        ' log form.
        open(2).Select()
        app.ActivateMenuItem("4876")
        Assert.Contains(Res("sNoChanges"), app.LastMessageBoxText)
    End Sub

    <Fact>
    Public Sub J57_grid_selection_picks_rows_into_the_calling_form()
        Db("OITM", Nothing, "Delete From OITM Where ItemCode Like N'IXG%'",
           "Insert Into OITM (ItemCode, ItemName) Values (N'IXG1', N'A'), (N'IXG2', N'B'), (N'IXG3', N'C')")
        Dim father = B1.form_loadFromXML(<Application><forms><action type="add"><form FormType="TST57" uid="x">
                                             <datasources><userdatasources><action type="add"><datasource uid="sel" type="9" size="50"/></action></userdatasources></datasources>
                                         </form></action></forms></Application>.ToString())
        ' The grid-selection handlers are registered here, for form type IXL_GSEL, by the test.
        B1.eventListener.addItemEventListenerAfter("IXL_GSEL", "grid", UI.BoEventTypes.et_CLICK, AddressOf B1.gridSelection_handleGridClickAfter)
        B1.eventListener.addItemEventListenerAfter("IXL_GSEL", "btnGo", UI.BoEventTypes.et_ITEM_PRESSED, AddressOf B1.gridSelection_handlebtnGoAfter)
        Const query = "Select Sel = 'N', ItemCode From OITM Where ItemCode Like N'IXG%' Order By ItemCode"

        ' The last argument "0,2" preselects rows 0 and 2, and the Sel column holds Y for the
        ' selected rows.
        Dim f = B1.gridSelection_loadForm(father, "sel", query, "Sel", "0,2")
        Dim g = Grid(f, "grid")
        Assert.Equal({"Y", "N", "Y"}, Enumerable.Range(0, 3).Select(Function(r) CStr(g.DataTable.GetValue("Sel", r))))
        ' Clicks toggle: row 1 turns Y and row 2 turns N. Go then writes "0,1" into the calling
        ' form's data source and closes the selection form.
        g.Columns.Item("Sel").Click(1)
        g.Columns.Item("Sel").Click(2)
        f.Items.Item("btnGo").Click()
        Assert.Equal("0,1", father.DataSources.UserDataSources.Item("sel").ValueEx)
        Assert.DoesNotContain(f, app.Forms.Cast(Of UI.Form))

        f = B1.gridSelection_loadForm(father, "sel", query, "Sel", "first")
        ' A preselection that is not a list of row numbers is reported with the text it was given.
        Assert.Contains("first", app.LastMessageBoxText)
        ' A click on row -1, the column header, selects all rows, so Go writes "0,1,2".
        Grid(f, "grid").Columns.Item("Sel").Click(-1)
        f.Items.Item("btnGo").Click()
        Assert.Equal("0,1,2", father.DataSources.UserDataSources.Item("sel").ValueEx)
    End Sub
End Class
