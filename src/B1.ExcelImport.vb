' Imports the rows of an Excel worksheet into a matrix on another SAP Business One form when the
' importer form's Go button is pressed. The handler reads its settings from the importer form's
' user data sources and builds an Excel-column-to-destination-column map from its own matrix. It
' then opens the workbook read-only through Excel interop and writes each row, from the chosen
' first row onward, into the destination matrix through cells, a DB data source or user data
' sources. Grid and database-table destinations throw as soon as a value must be written. An
' optional SQL transaction wraps the import and any follow-up query, and the thread culture is set
' to en-US for the duration and restored afterwards.
Imports System.Globalization
Imports System.Threading
Partial Public Module B1

    Partial Public Class excelImporter

        ''' <summary>
        ''' ei supplies the destination form and item, the destination type, the default values, the
        ''' ignoring, main and update columns, and the automated columns. form is the importer form
        ''' itself. Errors inside the Try are shown to the user with Msg and not rethrown.
        ''' </summary>
        Public Shared Sub handle_btnGo_After(ByRef ei As B1.excelImporter, ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
            ' Saved here so the outer Finally can restore it on every exit from the Try, whether
            ' the import succeeds or fails.
            Dim origInfo As CultureInfo = Thread.CurrentThread.CurrentCulture
            Dim SQLConection As SQL = Nothing
            ' Set only after the commit and the success message, and it gates the optional form
            ' close at the end.
            Dim formClosedCorrectly As Boolean = False
            ' Read outside the Try, so a failure here propagates to the caller instead of being
            ' reported through Msg.
            Dim updateColumn As Boolean = form.DataSources.UserDataSources.Item("updateCol").ValueEx.Trim = "Y"
            Try


                ' Stopped in the outer Finally, so the message is cleared even when the import
                ' fails.
                B1.Form_Start_Please_Wait_Message(form, Nothing)

                ' Makes the implicit conversions of numeric cell values to strings below use a
                ' period as the decimal separator, whatever the user's locale.
                Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")

                Dim xlsFileFullPath As String = form.DataSources.UserDataSources.Item("FileName").ValueEx.Trim

                ' Validation failures are thrown so the outer Catch reports them and nothing is
                ' written.
                If xlsFileFullPath = "" Then Throw New Exception(String.Format(My.Resources.Resources.exEmptyField, My.Resources.Resources.sFileName))
                If System.IO.File.Exists(xlsFileFullPath) = False Then Throw New Exception(String.Format(My.Resources.Resources.exFileDoentExist, xlsFileFullPath))

                ' A connection exists only when a post-import query is set or the destination is a
                ' database table; otherwise it stays Nothing and every later SQL step checks for
                ' that.
                If Not ei.QueryToRunAfterImport Is Nothing OrElse ei._defaultDestinationType = DataDestinationType.tableInTheDataBase Then SQLConection = New SQL(com.Server, com.CompanyDB, ei._SQLtrusted, ei._SQLuser, ei._SQLpassword)

                '' Initialize columns
                Dim columnMapping As New SortedList
                ' The importer's own matrix lists Column/Field pairs. GetLineData below loads each
                ' of its rows into the "Column" and "Field" user data sources.
                Dim m As SAPbouiCOM.Matrix = CType(form.Items.Item("matData").Specific, SAPbouiCOM.Matrix)

                '' Create EXCEL references
                Dim xlApp As Microsoft.Office.Interop.Excel.Application = CreateObject("Excel.Application")
                ' The third argument opens the workbook read-only, and only the first sheet is
                ' used.
                Dim xlBook As Microsoft.Office.Interop.Excel.Workbook = xlApp.Workbooks.Open(xlsFileFullPath, Reflection.Missing.Value, True)
                Dim xlSheet As Microsoft.Office.Interop.Excel.Worksheet = xlBook.Sheets(1)

                ' defaultValues has the form "col,value;col,value", for example "U_Qty,1;U_Wh,01",
                ' which gives DEF::U_Qty => "1". The "DEF::" prefix gives defaults the same
                ' "<source>::<column>" key shape as mapped cells, so the write loop splits every
                ' key the same way. A repeated column makes Add throw, and an entry without a
                ' comma throws at index 1.
                Dim defaultValuesSl As New SortedList
                If Not ei.defaultValues Is Nothing Then
                    For Each line As String In ei.defaultValues.Split(";"c)
                        Dim key As String = line.Split(","c)(0)
                        Dim value As String = line.Split(","c)(1)
                        defaultValuesSl.Add("DEF::" & key, value)
                    Next
                End If

                '' Get the branches for importing
                Dim f As SAPbouiCOM.Form = app.Forms.Item(ei.destinationFormUID)
                ' Which of these is set depends on the destination type. A database-table
                ' destination leaves all three Nothing.
                Dim mat As SAPbouiCOM.Matrix = Nothing, grid As SAPbouiCOM.Grid = Nothing, dst As SAPbouiCOM.DBDataSource = Nothing
                Dim datasourceColumnAlias As New Hashtable      '' Stores the column ID and the alias like <itm_code, oitm.U_code>
                Select Case ei._defaultDestinationType
                    Case DataDestinationType.matrixViaDBDataSource
                        mat = CType(f.Items.Item(ei.destinationUniqueID).Specific, SAPbouiCOM.Matrix)
                        ' The DB data source is the table bound to the first column of the
                        ' destination matrix.
                        dst = f.DataSources.DBDataSources.Item(mat.Columns.Item(0).DataBind.TableName)
                    Case DataDestinationType.matrixViaCells
                        mat = CType(f.Items.Item(ei.destinationUniqueID).Specific, SAPbouiCOM.Matrix)
                    Case DataDestinationType.matrixViaUserDataSources
                        mat = CType(f.Items.Item(ei.destinationUniqueID).Specific, SAPbouiCOM.Matrix)
                    Case DataDestinationType.grid
                        grid = CType(f.Items.Item(ei.destinationUniqueID).Specific, SAPbouiCOM.Grid)
                    Case DataDestinationType.tableInTheDataBase

                End Select


                Dim xlRow As Integer
                Dim columnName As String
                Dim field As String
                ' This row count is compared with absolute Excel row numbers in the import loop.
                Dim excelRows As Integer = xlSheet.UsedRange.Rows.Count
                ' The map built here has the Excel column as key, used directly as the column
                ' index in Cells, and the destination column ID as value. Rows with an empty
                ' column, an empty field or the field "x" are skipped, and a repeated Excel column
                ' keeps its last mapping.
                For l As Integer = 1 To m.RowCount
                    m.GetLineData(l)
                    columnName = form.DataSources.UserDataSources.Item("Column").ValueEx.Trim
                    If columnName = "" Then GoTo nextIteration
                    field = form.DataSources.UserDataSources.Item("Field").ValueEx.Trim
                    If field = "" Then GoTo nextIteration
                    If field = "x" Then GoTo nextIteration
                    If columnMapping.Contains(columnName) Then columnMapping.Remove(columnName)
                    columnMapping.Add(columnName, field)
nextIteration:
                Next

                Dim colName As String, udsAlias As String
                Dim updateKeyValue As String
                Dim uCols As SortedList

                '' if matrix is not nothing then find the aliases and the table names
                If Not mat Is Nothing Then
                    ' Only columns bound to a user data source (bound, with no table name) and
                    ' with a non-empty alias are recorded. Hashtable.Add throws if two Excel
                    ' columns target the same destination column, or if a default value targets an
                    ' already mapped one.
                    For Each colName In columnMapping.Values
                        If mat.Columns.Item(colName).DataBind.DataBound = False Then Continue For
                        If Not mat.Columns.Item(colName).DataBind.TableName Is Nothing Then Continue For
                        udsAlias = mat.Columns.Item(colName).DataBind.Alias
                        If Not udsAlias = "" Then
                            datasourceColumnAlias.Add(colName, udsAlias)
                        End If
                    Next
                    For Each key As String In defaultValuesSl.Keys
                        ' Removes the "DEF::" prefix to get the destination column ID.
                        Dim realColName As String = key.Split(New String() {"DEF::"}, StringSplitOptions.RemoveEmptyEntries)(0)
                        If mat.Columns.Item(realColName).DataBind.DataBound = False Then Continue For
                        If Not mat.Columns.Item(realColName).DataBind.TableName Is Nothing Then Continue For
                        udsAlias = mat.Columns.Item(realColName).DataBind.Alias
                        If Not udsAlias = "" Then
                            datasourceColumnAlias.Add(realColName, udsAlias)
                        End If

                    Next
                End If
                ' Begun before any write. The commit is reached only after the whole import and
                ' the optional query succeed.
                If Not SQLConection Is Nothing Then SQLConection.BeginTransaction()
                xlRow = Main.str2int(form.DataSources.UserDataSources.Item("FirstRow").ValueEx, "First row in Excel file", Nothing)


                '' Begin Import
                Try
                    ' Freezing avoids a redraw per cell. The inner Finally unfreezes the form even
                    ' if a write throws.
                    f.Freeze(True)

                    ' startRowToInsert is a one-based matrix row. DB data source offsets are
                    ' zero-based, hence the "- 1" wherever dst or dbs is written.
                    Dim startRowToInsert As Integer = 0     '' Excel file begins in row 1
                    Select Case ei._defaultDestinationType
                        Case DataDestinationType.matrixViaUserDataSources, DataDestinationType.matrixViaCells
                            startRowToInsert = mat.RowCount
                        Case DataDestinationType.matrixViaDBDataSource
                            ' An empty DB data source leaves startRowToInsert at 0, so the branch
                            ' below inserts its first record.
                            If dst.Size > 0 Then startRowToInsert = dst.Size
                        Case DataDestinationType.grid
                            startRowToInsert = grid.DataTable.Rows.Count
                    End Select

                    ' An empty destination gets its first row here.
                    If startRowToInsert = 0 Then

                        ' After the insert, startRowToInsert becomes the new size or count, which
                        ' is 1. A database-table destination stays at 0.
                        Select Case ei._defaultDestinationType
                            Case DataDestinationType.matrixViaDBDataSource
                                dst.InsertRecord(0)
                                startRowToInsert = dst.Size
                            Case DataDestinationType.matrixViaUserDataSources, DataDestinationType.matrixViaCells         '' If matrix has no data then import first row of data in the first row of the matrix
                                mat.AddRow(1)
                                startRowToInsert = mat.RowCount
                            Case DataDestinationType.grid
                                grid.DataTable.Rows.Add(1)
                                startRowToInsert = grid.DataTable.Rows.Count
                        End Select
                    Else
                        ' The destination already has rows. If the last row's main column holds
                        ' data, a new row is appended so existing data is not overwritten. If it
                        ' is blank, or no main column is configured and keyData stays "", writing
                        ' starts in that last row. For example, with 3 rows and row 3 blank the
                        ' import starts at row 3; with row 3 filled it adds row 4.
                        Dim keyData As String = ""
                        If Not ei.mainColumn Is Nothing Then    '' The main column, expected to contain data for all the rows, will be checked to prevent the import of empty rows.
                            Select Case ei._defaultDestinationType      '' The value of the key is stored into a variable, not much performant but will be cleaner to code
                                Case DataDestinationType.matrixViaCells    '' Matrix -> data source is bound to matrix
                                    keyData = Matrix_Get_Cell_Value(mat, startRowToInsert, ei.mainColumn).Trim
                                Case DataDestinationType.matrixViaDBDataSource                  '' Data source is a database table, to set the value you must set the value in the matrix and call the method Matrix.FlushToDataSource(), to get the data to the screen Matrix.LoadFromDataSource()
                                    ' Row N of the matrix is offset N-1 in the DB data source.
                                    keyData = dst.GetValue(ei.mainColumn, startRowToInsert - 1).Trim
                                Case DataDestinationType.matrixViaUserDataSources           '' There is no datasource for the colum on this case, only the user data source associated with datasource could be used
                                    ' Reads whatever value is currently held in the user data
                                    ' source bound to the main column.
                                    keyData = f.DataSources.UserDataSources.Item(mat.Columns.Item(ei.mainColumn).DataBind.Alias).ValueEx.Trim
                                Case DataDestinationType.grid
                                    keyData = CType(grid.DataTable.GetValue(ei.mainColumn, startRowToInsert), String).Trim
                            End Select
                        End If
                        If Not keyData = "" Then
                            Select Case ei._defaultDestinationType
                                Case DataDestinationType.matrixViaDBDataSource
                                    dst.InsertRecord(dst.Size)
                                    startRowToInsert = dst.Size
                                Case DataDestinationType.matrixViaUserDataSources, DataDestinationType.matrixViaCells
                                    mat.AddRow(1)
                                    startRowToInsert = mat.RowCount
                                Case DataDestinationType.grid
                                    grid.DataTable.Rows.Add(1)
                                    startRowToInsert = grid.DataTable.Rows.Count
                            End Select

                        End If


                    End If

                    While xlRow <= excelRows                   '' While there are rows in the excel file

                        ' Rebuilt for every Excel row and seeded with the defaults, so the default
                        ' values are written into each destination row.
                        uCols = New SortedList
                        For Each key As String In defaultValuesSl.Keys
                            uCols.Add(key, defaultValuesSl(key))
                        Next

                        updateKeyValue = Nothing
                        For Each colID As String In columnMapping.Keys
                            ' Value is Nothing for an empty cell, which leaves cellText as "".
                            Dim cellValue As Object = CType(xlSheet.Cells(xlRow, colID), Microsoft.Office.Interop.Excel.Range).Value
                            Dim cellText As String = ""
                            If Not cellValue Is Nothing Then cellText = cellValue
                            ' An empty cell whose destination column is listed in ignoringColumns
                            ' skips the whole Excel row. xlRow advances and control jumps past the
                            ' row bookkeeping, so startRowToInsert is not incremented and the next
                            ' Excel row is written into the same destination row. Values already
                            ' collected are discarded because uCols is rebuilt.
                            If cellText = "" AndAlso Not ei.ignoringColumns Is Nothing AndAlso Array.IndexOf(ei.ignoringColumns, CType(columnMapping.Item(colID), String)) > -1 Then
                                xlRow += 1
                                GoTo upperWhile
                            End If

                            ' For example, Excel column "B" mapped to U_Qty gives the key
                            ' "B::U_Qty".
                            Dim key As String = colID & "::" & CType(columnMapping.Item(colID), String)
                            Dim value As String = cellText
                            ' Date cells are written as yyyyMMdd instead of their
                            ' culture-formatted text.
                            If ((TypeOf cellValue Is DateTime)) Then
                                Dim aux As DateTime = cellValue
                                value = aux.ToString("yyyyMMdd")
                            End If

                            If uCols.Contains(key) Then Throw New Exception(String.Format("Column {0} is defined more than once", colID))
                            uCols.Add(key, value)

                            ' Compares the destination column of this mapping, not the Excel
                            ' column, with the configured update column.
                            If updateColumn AndAlso ei.columnForUpdatingInsteadOfAdding = CType(columnMapping.Item(colID), String) Then updateKeyValue = value

                        Next


                        ' updateKeyValue is set only when update mode is checked and a spreadsheet column
                        ' maps to columnForUpdatingInsteadOfAdding. An empty cell still sets it,
                        ' to "".
                        If Not updateKeyValue Is Nothing Then

                            If ei._defaultDestinationType = DataDestinationType.matrixViaCells Then
                                ' In update mode the row whose update column already holds the key
                                ' is overwritten instead of a new row being filled.
                                Dim auxRowIndex As Integer = Matrix_Search(mat, ei.columnForUpdatingInsteadOfAdding, updateKeyValue, Nothing, Nothing, Nothing, Nothing, Nothing)
                                If auxRowIndex > -1 Then            '' if the column name for updating instead of adding is fixed then search the row with the key value
                                    startRowToInsert = auxRowIndex
                                Else
                                    ' When no row matches, writing moves to the last row. While
                                    ' the row above the current row has a blank main column, the
                                    ' current row is deleted and the pointer steps back. For
                                    ' example, with 5 rows, rows 3 and 4 blank and row 2 filled:
                                    ' row 5 is deleted, then row 4, and writing lands on row 3.
                                    startRowToInsert = mat.RowCount
                                    If Not ei.mainColumn Is Nothing AndAlso startRowToInsert > 1 Then
                                        While Matrix_Get_Cell_Value(mat, startRowToInsert - 1, ei.mainColumn).Trim = ""
                                            mat.DeleteRow(startRowToInsert)
                                            startRowToInsert -= 1
                                        End While
                                    End If
                                End If
                            Else
                                ' Update mode is supported only for cell-based matrix
                                ' destinations. Throwing here stops the import before the commit.
                                Throw New Exception("feature not available, error 203010")
                            End If
                        End If

                        ' Empty values are skipped, so blank cells and empty defaults leave
                        ' existing destination contents unchanged. The key is split on "::" and
                        ' part 1 is the destination column, so both "B::U_Qty" and "DEF::U_Qty"
                        ' give U_Qty.
                        For Each columnName In uCols.Keys
                            Dim value As String = uCols(columnName)
                            If value = "" Then Continue For
                            columnName = columnName.Split(New String() {"::"}, StringSplitOptions.RemoveEmptyEntries)(1)
                            Select Case ei._defaultDestinationType
                                Case DataDestinationType.matrixViaCells
                                    ' How a value is written depends on the destination column's
                                    ' data type registered in availableColumns.
                                    Select Case ei.availableColumns(columnName).dataType
                                        Case ColumnDataType.linkedButton
                                            Throw New Exception("Excel importer error 20100")
                                        Case ColumnDataType.dataColumn
                                            Matrix_Set_Cell_Value(mat, columnName, startRowToInsert, value)
                                        Case ColumnDataType.datasource
                                            Dim dbs As SAPbouiCOM.DBDataSource = f.DataSources.DBDataSources.Item(mat.Columns.Item(columnName).DataBind.TableName)
                                            ' Flushing first keeps cell edits not yet in the data
                                            ' source from being lost when LoadFromDataSource
                                            ' refreshes the matrix.
                                            mat.FlushToDataSource()
                                            dbs.SetValue(columnName, startRowToInsert - 1, value)
                                            mat.LoadFromDataSource()
                                        Case ColumnDataType.userDataSource
                                            ' GetLineData loads the row into its bound user data
                                            ' sources, one of them is changed, and SetLineData
                                            ' writes the row back.
                                            mat.GetLineData(startRowToInsert)
                                            f.DataSources.UserDataSources.Item(datasourceColumnAlias(columnName)).ValueEx = value
                                            mat.SetLineData(startRowToInsert)
                                        Case ColumnDataType.button
                                            Throw New Exception("Excel importer error 20101")
                                    End Select
                                Case DataDestinationType.matrixViaDBDataSource
                                    Select Case ei.availableColumns(columnName).dataType
                                        Case ColumnDataType.linkedButton
                                            Throw New Exception("Excel importer error 20102")
                                        Case ColumnDataType.dataColumn
                                            ' Here the DB data source holds the data. The matrix
                                            ' is loaded from it, the cell is set, and the change
                                            ' is flushed back so later loads keep it.
                                            mat.LoadFromDataSource()
                                            Matrix_Set_Cell_Value(mat, columnName, startRowToInsert, value)
                                            mat.FlushToDataSource()
                                        Case ColumnDataType.datasource
                                            ' Written straight into the destination data source at
                                            ' the zero-based offset of the current row.
                                            dst.SetValue(columnName, startRowToInsert - 1, value)
                                        Case ColumnDataType.userDataSource
                                            mat.LoadFromDataSource()
                                            mat.GetLineData(startRowToInsert)
                                            f.DataSources.UserDataSources.Item(datasourceColumnAlias(columnName)).ValueEx = value
                                            mat.SetLineData(startRowToInsert)
                                            mat.FlushToDataSource()
                                        Case ColumnDataType.button
                                            Throw New Exception("Excel importer error 20103")
                                    End Select
                                Case DataDestinationType.matrixViaUserDataSources
                                    Select Case ei.availableColumns(columnName).dataType
                                        Case ColumnDataType.linkedButton
                                            Throw New Exception("Excel importer error 20104")
                                        Case ColumnDataType.dataColumn
                                            mat.GetLineData(startRowToInsert)
                                            Matrix_Set_Cell_Value(mat, columnName, startRowToInsert, value)
                                            mat.SetLineData(startRowToInsert)
                                        Case ColumnDataType.datasource
                                            Dim dbs As SAPbouiCOM.DBDataSource = f.DataSources.DBDataSources.Item(mat.Columns.Item(columnName).DataBind.TableName)
                                            mat.FlushToDataSource()
                                            dbs.SetValue(columnName, startRowToInsert - 1, value)
                                            mat.LoadFromDataSource()
                                        Case ColumnDataType.userDataSource
                                            ' Only the user data source is set. The row is written
                                            ' into the matrix by SetLineData before the next row
                                            ' is added.
                                            f.DataSources.UserDataSources.Item(datasourceColumnAlias(columnName)).ValueEx = value
                                        Case ColumnDataType.button
                                            Throw New Exception("Excel importer error 20105")
                                    End Select
                                Case DataDestinationType.grid
                                    ' Grid and database-table destinations fail on the first
                                    ' non-empty value, which aborts the import before the commit.
                                    Throw New Exception("Excel importer error 20106")
                                Case DataDestinationType.tableInTheDataBase
                                    Throw New Exception("Excel importer error 20107")
                            End Select

                        Next
                        Dim newValue As String
                        ' Automated columns are filled after the row's own values. The size types
                        ' take the current record count of the DB data source bound to the column,
                        ' for example 5 gives "5" or "6". currentMatrixRow takes the destination
                        ' row number. Any other type leaves newValue Nothing and is skipped.
                        For Each automatedColumn As B1.excelImporter.automatedColumnInfo In ei.automatedColumns.asSortedList.Values
                            newValue = Nothing

                            Select Case automatedColumn.automatedValue
                                Case automatedValueType.dbDataSourceCurrentSize, automatedValueType.dbDataSourceCurrentSizePlusOne
                                    Dim dtsTable As String = mat.Columns.Item(automatedColumn.identifier).DataBind.TableName
                                    Dim aux As SAPbouiCOM.DBDataSource = f.DataSources.DBDataSources.Item(dtsTable)

                                    If automatedColumn.automatedValue = automatedValueType.dbDataSourceCurrentSize Then
                                        newValue = aux.Size
                                    ElseIf automatedColumn.automatedValue = automatedValueType.dbDataSourceCurrentSizePlusOne Then
                                        newValue = aux.Size + 1
                                    End If
                                Case automatedValueType.currentMatrixRow
                                    newValue = startRowToInsert
                            End Select
                            If newValue Is Nothing Then Continue For

                            ' The write path follows the automated column's own destination type.
                            ' Types other than these two write nothing.
                            Select Case automatedColumn.destinationType
                                Case DataDestinationType.matrixViaDBDataSource
                                    mat.FlushToDataSource()
                                    Dim dtsTable As String = mat.Columns.Item(automatedColumn.identifier).DataBind.TableName
                                    Dim aux As SAPbouiCOM.DBDataSource = f.DataSources.DBDataSources.Item(dtsTable)
                                    aux.SetValue(automatedColumn.identifier, startRowToInsert - 1, newValue)
                                    mat.LoadFromDataSource()

                                Case DataDestinationType.matrixViaCells
                                    Matrix_Set_Cell_Value(mat, automatedColumn.identifier, startRowToInsert, newValue)
                            End Select
                        Next

                        ' Prepares the next destination row before the pointers advance. For
                        ' user-data-source matrices the current row is first stored with
                        ' SetLineData and the linked user data sources are cleared, so their
                        ' values do not carry into the new row.
                        If xlRow <= excelRows Then
                            Select Case ei._defaultDestinationType
                                Case DataDestinationType.grid
                                    grid.DataTable.Rows.Add(1)
                                Case DataDestinationType.matrixViaCells
                                    mat.AddRow(1)
                                Case DataDestinationType.matrixViaDBDataSource
                                    dst.InsertRecord(dst.Size)
                                Case DataDestinationType.matrixViaUserDataSources
                                    mat.SetLineData(startRowToInsert)
                                    For Each linkedUserdatasourceID As String In datasourceColumnAlias.Values
                                        f.DataSources.UserDataSources.Item(linkedUserdatasourceID).ValueEx = ""
                                    Next
                                    mat.AddRow(1)
                            End Select
                        End If
                        xlRow += 1
                        ' Both pointers advance together, so the next Excel row lands in the row
                        ' just added.
                        startRowToInsert += 1
upperWhile:
                    End While

                Finally
                    ' Runs even when a write throws, before the exception reaches the outer Catch.
                    f.Freeze(False)
                End Try

                '' Execute the query to run after the import, if specified
                If Not ei.QueryToRunAfterImport Is Nothing Then SQLConection.ExecuteNonQuery(ei.QueryToRunAfterImport, 60)

                ' Reached only when the import and the optional query finished without an
                ' exception.
                If Not SQLConection Is Nothing Then SQLConection.CommitTransaction()

                MsgInfo(My.Resources.Resources.sActionComplete)
                formClosedCorrectly = True

            Catch ex As Exception
                ' The message is shown and the exception is swallowed. formClosedCorrectly stays
                ' False, so the form stays open.
                Msg(ex.Message)
            Finally
                ' Runs on every path, including after a successful commit.
                If Not SQLConection Is Nothing Then SQLConection.RollbackSTransaction()
                ' Restores the culture saved at entry.
                Thread.CurrentThread.CurrentCulture = origInfo
                B1.Form_Stop_Please_Wait_Message(form, Nothing)
            End Try
            ' The form closes only after a successful import with the Close option set to "Y". It
            ' is removed from _forms before Close is called.
            If formClosedCorrectly AndAlso form.DataSources.UserDataSources.Item("Close").ValueEx.Trim = "Y" Then
                _forms.Remove(form.UniqueID)
                form.Close()
            End If
        End Sub


    End Class
End Module
