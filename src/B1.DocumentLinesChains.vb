' Loads the open lines of sales or purchase documents into a grid, lets the user edit price,
' discount and quantity, and turns the selected rows into new documents with one document per
' business partner. handlebtnFetch builds and runs the line query and sets up the grid columns.
' handlebtnCreate reads those columns back, groups the rows by card code, writes them as XML to a
' temporary file and passes the XML to Create_Documents inside a company transaction. The two
' linked-button handlers work as a pair: the before-event swaps two column values and freezes the
' form, and the after-event swaps them back and releases the freeze. The handlers share _form,
' _linkedButtons, _rightToLeft, _defaultCollapseLevel and com, and queryResultClass keeps result
' columns reachable by position and by name.
Imports System.Xml
Imports IXLAREN

Partial Module B1
    Partial Public Class documentLinesChainsClass

        Public Delegate Sub callBack(ByRef form As SAPbouiCOM.Form)

        ''' <summary>
        ''' Runs the query built from the form filters into the grid's data table. When rows come
        ''' back, it makes the three "new" columns editable, hides the key columns and sets the
        ''' document type column to a combo. The grid and its buttons are shown only when rows were
        ''' found.
        ''' </summary>
        Public Sub handlebtnFetch(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
            Try
                ' The Finally stops the wait message even when the query or the grid setup throws.
                Form_Start_Please_Wait_Message(form, Nothing)

                Dim gItem As SAPbouiCOM.Item = _form.Items.Item("grdData")
                Dim grid As SAPbouiCOM.Grid = _form.Items.Item("grdData").Specific
                Dim bFound As Boolean

                Dim query As String
                Dim queryRows As String
                Dim cardCode As String
                Dim cardName As String
                Dim docDateFrom As String
                Dim docDateTo As String
                Dim whereStatement As New stringList

                ' srcType holds the object code of the source document type; CInt on it later
                ' requires a numeric value.
                Dim srcType As String = form.DataSources.UserDataSources.Item("SrcType").ValueEx.Trim
                cardCode = form.DataSources.UserDataSources.Item("CCode").ValueEx.Trim
                cardName = form.DataSources.UserDataSources.Item("CName").ValueEx.Trim
                docDateFrom = form.DataSources.UserDataSources.Item("DocDateF").ValueEx.Trim
                docDateTo = form.DataSources.UserDataSources.Item("DocDateT").ValueEx.Trim

                ' These two fixed conditions keep only open lines with quantity left, and they
                ' also ensure "Where {17}" never receives an empty condition.
                whereStatement.Add("T1.LineStatus = 'O'")
                whereStatement.Add("T1.OpenQty > 0")

                ' The card filters match substrings, and single quotes are doubled to keep the
                ' value inside the SQL literal; for example O'Brien becomes N'%O''Brien%'.
                If cardCode <> "" Then whereStatement.Add(String.Format("T2.CardCode like N'%{0}%'", cardCode.Replace("'", "''")))
                If cardName <> "" Then whereStatement.Add(String.Format("T2.CardName like N'%{0}%'", cardName.Replace("'", "''")))
                ' The date filters are compared as text exactly as the user data source returns
                ' them, so the database must accept that text as a date.
                If docDateFrom <> "" Then whereStatement.Add(String.Format("T0.DocDate >= '{0}'", docDateFrom.Replace("'", "''")))
                If docDateTo <> "" Then whereStatement.Add(String.Format("T0.DocDate <= '{0}'", docDateTo.Replace("'", "''")))

                ' The template is formatted twice. The first pass fills aliases {0}-{16} and the
                ' condition {17}, and turns {{0}} and {{1}} into {0} and {1}. The second pass then
                ' fills those two with the header and line table names. Aliases 14-16 repeat
                ' price, discount and open quantity so the editable "new" columns start at the
                ' current values.
                queryRows = "Select " & _
        "[{0}]  = T0.ObjType, " & _
        "[{1}]  = T0.DocNum, " & _
        "[{2}]  = T0.DocEntry, " & _
        "[{3}]  = T1.LineNum, " & _
        "[{4}]  = T0.DocDate, " & _
        "[{5}]  = T0.DocDueDate, " & _
        "[{6}]  = T2.CardCode, " & _
        "[{7}]  = T2.CardName, " & _
        "[{8}]  = T1.ItemCode, " & _
        "[{9}]  = T1.Dscription, " & _
        "[{10}] = T1.PriceBefDi, " & _
        "[{11}] = T1.Quantity, " & _
        "[{12}] = T1.DiscPrcnt, " & _
        "[{13}] = T1.OpenQty, " & _
        "[{14}] = T1.PriceBefDi, " & _
        "[{15}] = T1.DiscPrcnt, " & _
        "[{16}] = T1.OpenQty" & _
        " From            {{0}} T0" & _
        " Inner Join {{1}} T1 on T1.DocEntry = T0.DocEntry" & _
        " Inner Join OCRD  T2 on T2.CardCode = T0.CardCode" & _
        " Where {17} "

                ' Braces in the joined conditions are doubled so that a brace typed in a filter
                ' comes out of the second String.Format as a literal character instead of being
                ' read as a placeholder.
                queryRows = String.Format(queryRows, _
                             My.Resources.ctDocumentType, _
                             My.Resources.ctDocNum, _
                             "DocEntry", _
                             "LineNum", _
                             My.Resources.ctDocDate, _
                             My.Resources.ctDocDueDate, _
                             My.Resources.ctCardCode, _
                             My.Resources.ctCardName, _
                             My.Resources.ctItemCode, _
                             My.Resources.ctDescription, _
                             My.Resources.ctPriceBeforeDiscount, _
                             My.Resources.ctQuantity, _
                             My.Resources.ctDiscountPercent, _
                             My.Resources.ctOpenQuantity, _
                             My.Resources.ctNewPriceBeforeDiscount, _
                             My.Resources.ctNewDiscount, _
                             My.Resources.ctNewQuantity, _
                             Main.Unsplit(whereStatement, " and ").Replace("{", "{{").Replace("}", "}}"))

                ' The line table name is built from the header name by taking its three characters
                ' after the first and adding "1"; for example ORDR gives RDR1. The header name
                ' must therefore have at least four characters.
                query = String.Format(queryRows, _
                                    B1.objects.item(CInt(srcType)).tableName, _
                                    B1.objects.item(CInt(srcType)).tableName.Substring(1, 3) & "1")

                grid.DataTable.ExecuteQuery(query)
                ' Whether rows were found is judged only by the document type of the first data
                ' table row being non-empty.
                bFound = grid.DataTable.GetValue(My.Resources.ctDocumentType, 0).ToString <> ""

                If bFound Then

                    Make_All_Columns_Sortable(grid, True)
                    Grid_Set_Columns_Properties(grid, True, False)

                    ' Only these three columns are editable, and they are the values
                    ' handlebtnCreate copies into the new lines.
                    grid.Columns.Item(My.Resources.ctNewPriceBeforeDiscount).Editable = True
                    grid.Columns.Item(My.Resources.ctNewQuantity).Editable = True
                    grid.Columns.Item(My.Resources.ctNewDiscount).Editable = True

                    ' DocEntry and LineNum stay in the data table but are hidden, because
                    ' handlebtnCreate reads them as the base entry and base line.
                    grid.Columns.Item("DocEntry").Visible = False
                    grid.Columns.Item("LineNum").Visible = False

                    grid.AutoResizeColumns()

                    grid.CollapseLevel = _defaultCollapseLevel
                    ' The grid item is set to the opposite of _rightToLeft because handlebtnRTL
                    ' toggles it right after. With _rightToLeft True it becomes False, the toggle
                    ' makes it True, the caption becomes "<<", and every column is
                    ' right-justified.
                    gItem.RightJustified = Not _rightToLeft

                    handlebtnRTL(_form, Nothing)
                    applyLinkedButtons(grid)

                    ' The data table still holds the ObjType code, and the combo only shows the
                    ' matching form name. Valid values are added for sales and purchase document
                    ' objects only, keyed by code.ToString so that they match ObjType.
                    grid.Columns.Item(My.Resources.ctDocumentType).Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                    Dim col As SAPbouiCOM.ComboBoxColumn
                    Dim obj As IXLAREN.B1.objects.objectClass

                    col = grid.Columns.Item(My.Resources.ctDocumentType)
                    col.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                    For Each obj In IXLAREN.B1.objects.asCollection
                        If obj.type = objects.objectClass.typeEnum.salesDocument Or obj.type = objects.objectClass.typeEnum.purchaseDocument Then
                            col.ValidValues.Add(obj.code.ToString, obj.formName)
                        End If
                    Next

                Else
                    MsgInfo(My.Resources.sNoOpenRowsFoundInDocuments)
                End If
                ' Hiding on no result also hides rows left from an earlier fetch.
                form.Items.Item("grdData").Visible = bFound
                form.Items.Item("sGridTitle").Visible = bFound
                form.Items.Item("btnRTL").Visible = bFound
                form.Items.Item("btnIncCol").Visible = bFound
                form.Items.Item("btnDecCol").Visible = bFound
            Finally
                Form_Stop_Please_Wait_Message(form, Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' One document to create. handlebtnCreate makes one per distinct card code and appends
        ''' every selected row of that partner to lines.
        ''' </summary>
        Public Class documentClass
            Public cardCode As String
            Public lines As New List(Of documentLineClass)
        End Class

        ''' <summary>
        ''' Points back to the source line through baseType, baseEntry and baseLine, and carries the
        ''' edited price, discount and quantity.
        ''' </summary>
        Public Class documentLineClass
            Public baseEntry As Integer
            Public baseLine As Integer
            Public baseType As Integer
            Public priceBeforeDiscount As Double
            Public discount As Double
            Public quantity As Double
        End Class
        '#region create documents click
        Public Sub handlebtnCreate(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
            ' These checks run before the Try, so an exception here leaves the wait message
            ' untouched and the transaction unstarted.
            Dim dstType As String = form.DataSources.UserDataSources.Item("DstType").ValueEx.Trim
            Dim draft As String = form.DataSources.UserDataSources.Item("draft").ValueEx.Trim
            If dstType = "" Then Throw New Exception(String.Format(My.Resources.exEmptyField, My.Resources.ctDocumentTypeToCreate))

            Dim gItem As SAPbouiCOM.Item = _form.Items.Item("grdData")
            Dim grid As SAPbouiCOM.Grid = gItem.Specific
            If grid.Rows.SelectedRows.Count = 0 Then Throw New Exception(My.Resources.exNoRowsSelected)

            ' Keyed by card code, so rows of one partner are merged into one document even when
            ' they come from different source documents.
            Dim documents As New Dictionary(Of String, documentClass)

            Dim xw As XmlTextWriter = Nothing
            Dim tempFilename As String = Nothing
            Try
                Form_Start_Please_Wait_Message(form, Nothing)

                Dim srcType As String = form.DataSources.UserDataSources.Item("SrcType").ValueEx.Trim
                Dim doc As documentClass
                Dim line As documentLineClass
                Dim cardCode As String
                Dim baseEntry As Integer
                Dim baseLine As Integer
                Dim baseType As Integer
                Dim priceBeforeDiscount As Double
                Dim discount As Double
                Dim quantity As Double

                ' Rows are taken in the order the user selected them, and each grid row is mapped
                ' to its data table row because sorting or collapsing changes grid positions.
                For i As Integer = 0 To grid.Rows.SelectedRows.Count - 1
                    Dim dataRow As Integer = grid.GetDataTableRowIndex(grid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))
                    cardCode = grid.DataTable.GetValue(My.Resources.ctCardCode, dataRow)
                    priceBeforeDiscount = grid.DataTable.GetValue(My.Resources.ctNewPriceBeforeDiscount, dataRow)
                    discount = grid.DataTable.GetValue(My.Resources.ctNewDiscount, dataRow)
                    quantity = grid.DataTable.GetValue(My.Resources.ctNewQuantity, dataRow)
                    ' Reads the stored object code, not the combo description shown to the user.
                    baseType = grid.DataTable.GetValue(My.Resources.ctDocumentType, dataRow)
                    baseEntry = grid.DataTable.GetValue("DocEntry", dataRow)
                    baseLine = grid.DataTable.GetValue("LineNum", dataRow)

                    line = New documentLineClass
                    line.baseEntry = baseEntry
                    line.baseLine = baseLine
                    line.baseType = baseType
                    line.priceBeforeDiscount = priceBeforeDiscount
                    line.discount = discount
                    line.quantity = quantity

                    ' Grouping example: selected rows with cards C1, C2, C1 give two documents,
                    ' and C1 receives two lines in selection order.
                    doc = Nothing
                    If documents.ContainsKey(cardCode) Then
                        doc = documents(cardCode)
                    Else
                        doc = New documentClass()
                        doc.cardCode = cardCode
                        documents.Add(cardCode, doc)
                    End If
                    doc.lines.Add(line)
                Next

                ' The prompt shows how many documents will be created; if the user declines,
                ' nothing is written or created.
                If Prompt_Yes_No(My.Resources.prCreateXDocuments, documents.Count) Then

                    ' The file name is the current date plus a four-digit counter starting at
                    ' 0001. The counter goes up until a name not present in the current directory
                    ' is found.
                    Dim c As Integer = 1
                    tempFilename = String.Format("{0:yyyy-MM-dd}-{1:0000}.xml", Now, c)
                    While IO.File.Exists(tempFilename)
                        c += 1
                        tempFilename = String.Format("{0:yyyy-MM-dd}-{1:0000}.xml", Now, c)
                    End While

                    ' Structure written: Documents, then one Document per partner holding DocType,
                    ' CardCode and Lines, and one Line per selected row.
                    xw = New XmlTextWriter(tempFilename, System.Text.Encoding.UTF8)
                    xw.WriteStartDocument()
                    xw.WriteStartElement("Documents")
                    For Each doc In documents.Values
                        xw.WriteStartElement("Document")
                        xw.WriteElementString("DocType", dstType)
                        xw.WriteElementString("CardCode", doc.cardCode)
                        xw.WriteStartElement("Lines")
                        For Each line In doc.lines
                            xw.WriteStartElement("Line")
                            xw.WriteElementString("BaseType", line.baseType.ToString)
                            xw.WriteElementString("BaseEntry", line.baseEntry.ToString)
                            xw.WriteElementString("BaseLine", line.baseLine.ToString)
                            xw.WriteElementString("UnitPrice", line.priceBeforeDiscount.ToString)
                            xw.WriteElementString("DiscountPercent", line.discount.ToString)
                            xw.WriteElementString("Quantity", line.quantity.ToString)
                            xw.WriteEndElement()
                        Next
                        ' The first end closes Lines and the second closes Document.
                        xw.WriteEndElement()
                        xw.WriteEndElement()
                    Next
                    xw.WriteEndElement()
                    xw.WriteEndDocument()
                    ' The writer is closed before the file is read back so that all output is
                    ' flushed to disk.
                    xw.Close()
                    Dim xml As String = IO.File.ReadAllText(tempFilename)

                    Dim count As Integer

                    ' All documents are created in one transaction and committed together. If
                    ' Create_Documents throws, the Finally rolls the transaction back.
                    com.StartTransaction()
                    count = Create_Documents(xml, False, Nothing, Nothing, Nothing, False, False)
                    com.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)

                    ' count is the value returned by Create_Documents.
                    MsgInfo(String.Format(My.Resources.sDocumentsCreatedSuccessfuly, count))

                End If

            Finally
                ' The rollback runs only when the commit was not reached. The temporary file is
                ' deleted whether or not creation succeeded.
                If com.InTransaction Then com.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                If Not tempFilename Is Nothing AndAlso IO.File.Exists(tempFilename) Then IO.File.Delete(tempFilename)
                Form_Stop_Please_Wait_Message(form, Nothing)
            End Try
        End Sub
        '#endregion
        '#region Onchange of the srcType - fill dstType
        Public Sub handleSrcType(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
            ' When the source type changes, the destination type combo is refilled.
            Try
                Form_Start_Please_Wait_Message(form, Nothing)
                fillDestinationTypeCombo(form)
            Finally
                Form_Stop_Please_Wait_Message(form, Nothing)
            End Try
        End Sub
        '#endregion
        '#region Linked buttons
        Public Sub handleGridLinkedButtonBefore(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent, ByRef bubbleEvent As Boolean)
            ' Keys of _linkedButtons have the form "A:B", naming two grid columns by name or
            ' index. The value under each key names the column that holds the linked object type.
            ' This before-event swaps the A and B values of the clicked row, so the link arrow on
            ' A opens the object identified by B's value.
            Dim grid As SAPbouiCOM.Grid = _form.Items.Item("grdData").Specific
            Dim key As String

            ' A click on a column whose id is itself a key is left untouched.
            If _linkedButtons.Contains(itemEvent.ColUID) Then Exit Sub
            ' The first key that starts with the clicked column id is used; Exit For stops the
            ' search after it.
            For Each key In _linkedButtons.Keys
                If key.StartsWith(itemEvent.ColUID) Then
                    Try
                        ' The freeze is released by handleGridLinkedButton after the link opens.
                        ' If this preparation fails, the Catch releases it, cancels the link and
                        ' shows the error.
                        form.Freeze(True)
                        Dim column1 As Object, column2 As Object
                        Dim value1 As String, value2 As String
                        Dim linkedObject As String
                        ' The grid row differs from the data table row when the grid is collapsed or sorted.
                        Dim dataRow As Integer = grid.GetDataTableRowIndex(itemEvent.Row)
                        column1 = key.Split(":"c)(0)
                        column2 = key.Split(":"c)(1)
                        ' Numeric parts are converted so that GetValue and SetValue address the
                        ' column by index rather than by name.
                        If IsNumeric(column1) Then column1 = CInt(column1)
                        If IsNumeric(column2) Then column2 = CInt(column2)
                        value1 = grid.DataTable.GetValue(column1, dataRow).ToString.Trim
                        value2 = grid.DataTable.GetValue(column2, dataRow).ToString.Trim
                        ' The object type is read per row, so rows of different document types
                        ' open different forms.
                        linkedObject = grid.DataTable.GetValue(_linkedButtons(key), dataRow).ToString.Trim
                        grid.DataTable.SetValue(column1, dataRow, value2)
                        grid.DataTable.SetValue(column2, dataRow, value1)

                        ' The link object type is set on the column just before the link opens, so
                        ' the arrow opens the object type of the current row.
                        Dim col As SAPbouiCOM.EditTextColumn = grid.Columns.Item(column1)
                        col.LinkedObjectType = linkedObject
                    Catch ex As Exception
                        form.Freeze(False)
                        bubbleEvent = False
                        Msg(ex.Message)
                    End Try
                    Exit For
                End If
            Next
        End Sub
        ''' <summary>
        ''' After-event partner of handleGridLinkedButtonBefore: it matches the same key, swaps the
        ''' same two values back so the grid shows its original data, and releases the freeze set
        ''' there.
        ''' </summary>
        Public Sub handleGridLinkedButton(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
            Dim grid As SAPbouiCOM.Grid = _form.Items.Item("grdData").Specific
            Dim value1 As String, value2 As String
            Dim key As String
            Dim column1 As Object, column2 As Object
            Dim dataRow As Integer

            If _linkedButtons.Contains(itemEvent.ColUID) Then Exit Sub
            For Each key In _linkedButtons.Keys
                If key.StartsWith(itemEvent.ColUID) Then
                    column1 = key.Split(":"c)(0)
                    column2 = key.Split(":"c)(1)
                    If IsNumeric(column1) Then column1 = CInt(column1)
                    If IsNumeric(column2) Then column2 = CInt(column2)
                    dataRow = grid.GetDataTableRowIndex(itemEvent.Row)
                    value1 = grid.DataTable.GetValue(column1, dataRow).ToString.Trim
                    value2 = grid.DataTable.GetValue(column2, dataRow).ToString.Trim
                    grid.DataTable.SetValue(column1, dataRow, value2)
                    grid.DataTable.SetValue(column2, dataRow, value1)

                    form.Freeze(False)
                    Exit For
                End If
            Next
        End Sub
        '#endregion


        Public Sub handlebtnIncCol(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
            ' No upper limit is checked here, unlike the decrease handler.
            Dim grid As SAPbouiCOM.Grid = form.Items.Item("grdData").Specific
            grid.CollapseLevel = grid.CollapseLevel + 1
        End Sub
        Public Sub handlebtnDecCol(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
            Dim grid As SAPbouiCOM.Grid = form.Items.Item("grdData").Specific
            ' The level never goes below zero.
            If grid.CollapseLevel > 0 Then grid.CollapseLevel = grid.CollapseLevel - 1
        End Sub
        ''' <summary>
        ''' Toggles the grid between left and right justification, shows "&lt;&lt;" when
        ''' right-justified and "&gt;&gt;" otherwise, and copies the setting to every column.
        ''' </summary>
        Public Sub handlebtnRTL(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
            Try
                Form_Start_Please_Wait_Message(form, Nothing)

                Dim lItem As SAPbouiCOM.Item
                Dim lGrid As SAPbouiCOM.Grid

                lItem = _form.Items.Item("grdData")
                lItem.RightJustified = Not lItem.RightJustified
                CType(_form.Items.Item("btnRTL").Specific, SAPbouiCOM.Button).Caption = IIf(lItem.RightJustified, "<<", ">>").ToString

                lGrid = _form.Items.Item("grdData").Specific
                For i As Integer = 0 To lGrid.Columns.Count - 1
                    lGrid.Columns.Item(i).RightJustified = lItem.RightJustified
                Next
            Finally
                Form_Stop_Please_Wait_Message(form, Nothing)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Stores result columns under their insertion index and maps each name to that index, so a
    ''' column can be found either way.
    ''' </summary>
    Public Class queryResultClass

        Private _cols As New Dictionary(Of Integer, columnClass)
        Private _colNames As New Dictionary(Of String, Integer)
        Private _columnsCount As Integer = 0

        ''' <summary>
        ''' A duplicate name makes _colNames.Add throw an ArgumentException.
        ''' </summary>
        Public Sub addColumn(name As String)
            Dim c As New columnClass(name)
            _cols.Add(_columnsCount, c)
            _colNames.Add(name, _columnsCount)
            _columnsCount += 1
        End Sub

        ''' <summary>
        ''' Rows are counted from the first column only, and the result is 0 when no column has been
        ''' added.
        ''' </summary>
        Public ReadOnly Property rowsCount() As Integer
            Get
                If Me.columnsCount = 0 Then Return 0

                Return _cols.Item(0).cellsCount
            End Get
        End Property
        Public ReadOnly Property columnsCount() As Integer
            Get
                Return _columnsCount
            End Get
        End Property
        ''' <summary>
        ''' An unknown index throws KeyNotFoundException.
        ''' </summary>
        Default Public ReadOnly Property column(columnIndex As Integer) As columnClass
            Get
                Return _cols.Item(columnIndex)
            End Get
        End Property
        ''' <summary>
        ''' The name is resolved to its index first, so an unknown name throws KeyNotFoundException.
        ''' </summary>
        Default Public ReadOnly Property column(columnName As String) As columnClass
            Get
                Return _cols.Item(_colNames.Item(columnName))
            End Get
        End Property
    End Class

End Module
