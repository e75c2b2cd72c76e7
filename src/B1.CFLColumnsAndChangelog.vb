' Copies the values picked in a Choose From List into matrix and grid rows, and shows a form's
' change log in a grid. The rows picked can fill extra columns from a query whose [[Field]]
' markers are replaced with the picked values. An unbound matrix column is filled through user
' data sources on the clicked row only. A bound column, or a grid, takes one row per picked
' object, and new rows are added after the clicked one. The change-log pair needs
' Handle_Changelog_Initialize to add the "ChangeLog" data source first; without it
' Handle_Changelog_Form returns at once.
Imports System.Text.RegularExpressions

Imports SAPbobsCOM
Imports SAPbouiCOM

Partial Public Module B1

    ''' <summary>
    ''' ColumnsToCopy maps CFL result fields (keys) to target data source or column names (values).
    ''' An optional duplicate check uses VerifyBeforeAdding, DupArray, StrCFL and NewStrCFL, and it
    ''' runs only when VerifyBeforeAdding is given. The form stays frozen until the Finally block,
    ''' and the recordset is released there too.
    ''' </summary>
    Public Sub Handle_CFL_For_Matrix_Column_After(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent, ByVal ColumnsToCopy As Collections.Hashtable, ByVal MainColumn As Object, Optional ByVal Query As String = Nothing, Optional ByRef VerifyBeforeAdding As Verify_Before_Add_To_CFL_Delegate = Nothing, Optional ByRef DupArray As ArrayList = Nothing, Optional ByVal StrCFL As String = Nothing, Optional ByVal NewStrCFL As String = Nothing)
        Dim oRS As SAPbobsCOM.Recordset = Nothing
        Dim Verify As Boolean = VerifyBeforeAdding IsNot Nothing

        Try
            form.Freeze(True)

            Dim mtx As SAPbouiCOM.Matrix = form.Items.Item(itemEvent.ItemUID).Specific

            'Content of the column
            If mtx.Columns.Item(itemEvent.ColUID).DataBind.TableName = "" Then

                Dim oCFLEvento As SAPbouiCOM.ChooseFromListEvent = itemEvent

                Dim oDTResult As SAPbouiCOM.DataTable = oCFLEvento.SelectedObjects
                If oDTResult Is Nothing Then
                    Exit Sub
                End If

                Dim sQuery As String = Query
                If Query IsNot Nothing Then
                    ' Each [[Name]] marker takes the escaped value of that field from the first
                    ' picked row, so "...WHERE Code = N'[[Code]]'" becomes "...WHERE Code = N'A1'"
                    ' when the pick has Code A1.
                    For Each a As Match In System.Text.RegularExpressions.Regex.Matches(sQuery, "\[\[(\w+)\]\]")
                        Dim sKey As String, sValue As String
                        sKey = a.Groups(1).ToString
                        sValue = oDTResult.GetValue(sKey, 0).ToString
                        sQuery = sQuery.Replace("[[" & sKey & "]]", TSQL_Escape(sValue))
                    Next

                    oRS = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    oRS.DoQuery(sQuery)
                End If
                Dim ValueOldCFL As String = ""
                If Verify Then
                    ' GetLineData copies the row into the user data sources so the value shown
                    ' before this pick can be read.
                    mtx.GetLineData(itemEvent.Row)
                    ValueOldCFL = form.DataSources.UserDataSources.Item(MainColumn).Value

                    If Not ValueOldCFL = "" And Not DupArray Is Nothing Then
                        If Not ColumnsToCopy.ContainsValue(ValueOldCFL) Then DupArray.Remove(StrCFL)
                    End If
                End If
                If Not Query Is Nothing AndAlso Not oRS.EoF Then
                    For i As Integer = 0 To oRS.Fields.Count - 1
                        ' Each query field is written to the user data source of the same name, so
                        ' the query's column aliases must match existing data source UIDs.
                        form.DataSources.UserDataSources.Item(oRS.Fields.Item(i).Name).Value = oRS.Fields.Item(i).Value.ToString
                    Next
                End If

                For Each key As String In ColumnsToCopy.Keys
                    Dim pickedValue = oDTResult.GetValue(key, 0).ToString
                    Dim targetColumn = ColumnsToCopy(key).ToString

                    form.DataSources.UserDataSources.Item(targetColumn).ValueEx = pickedValue
                Next

                ' A pick is refused when NewStrCFL is already in DupArray, unless the old value
                ' equals one of the target names. Throwing here skips SetLineData, so the row
                ' stays unchanged.
                If Verify AndAlso Not DupArray Is Nothing Then
                    If (ValueOldCFL = "" Or (Not ColumnsToCopy.ContainsValue(ValueOldCFL))) And DupArray.Contains(NewStrCFL) Then
                        Throw New Exception(String.Format(My.Resources.Resources.exDupCFL))
                    End If
                End If

                If Verify Then
                    ' Nothing lets the pick go ahead; any other string cancels it with that message.
                    Dim RV As String = VerifyBeforeAdding(form.UniqueID, NewStrCFL)
                    If RV IsNot Nothing Then Throw New Exception(RV)
                End If

                ' NewStrCFL is recorded only after both checks pass, so a refused pick never lands
                ' in DupArray.
                If Verify AndAlso Not DupArray Is Nothing Then
                    If Not DupArray.Contains(NewStrCFL) Then
                        DupArray.Add(NewStrCFL)
                    End If
                End If
                ' This writes the user data sources back into the matrix row; every change above
                ' only touched the data sources.
                mtx.SetLineData(itemEvent.Row)
            Else

                ' Flushing first keeps the user's unsaved matrix edits in the data source;
                ' LoadFromDataSource further down would otherwise overwrite them.
                mtx.FlushToDataSource()
                Dim dbDs As DBDataSource
                dbDs = form.DataSources.DBDataSources.Item(mtx.Columns.Item(itemEvent.ColUID).DataBind.TableName)

                ' A matrix without a LineId column throws when asked for it, and then DocEntry
                ' numbers the rows instead.
                Dim LineIDColumn As String = "LineId"
                Try
                    mtx.Columns.Item(LineIDColumn)
                Catch ex As Exception
                    LineIDColumn = "DocEntry"
                End Try


                Dim oCFLEvento As ChooseFromListEvent = itemEvent
                Dim oDTResult As SAPbouiCOM.DataTable = oCFLEvento.SelectedObjects

                If oDTResult Is Nothing Then
                    Exit Sub
                End If

                ' The loop runs once past the last picked row. That extra pass clears Query and
                ' may add an empty trailing line, and it writes no picked values.
                For i As Integer = 0 To oDTResult.Rows.Count
                    Dim lineNumber As Integer = -1
                    If i = oDTResult.Rows.Count Then Query = Nothing

                    Dim sQuery As String = Query
                    If Query IsNot Nothing Then
                        For Each a As Match In System.Text.RegularExpressions.Regex.Matches(sQuery, "\[\[(\w+)\]\]")
                            Dim sKey As String, sValue As String
                            sKey = a.Groups(1).ToString
                            sValue = oDTResult.GetValue(sKey, i).ToString
                            sQuery = sQuery.Replace("[[" & sKey & "]]", TSQL_Escape(sValue))
                        Next
                        ' One recordset is created on first use and reused for every picked row.
                        If oRS Is Nothing Then oRS = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        oRS.DoQuery(sQuery)

                    End If

                    ' The first pick overwrites the clicked row. Matrix rows count from 1 and data
                    ' source records from 0, hence the minus one.
                    If i = 0 Then
                        lineNumber = itemEvent.Row - 1
                    Else
                        ' Each later pick gets a new record at the end, filled in place;
                        ' lineNumber stays -1, so the shared copy below is skipped.
                        If i < oDTResult.Rows.Count Then
                            Dim lastLineId As Integer = 0
                            ' If the last LineId is blank or not a number, lastLineId stays 0 and
                            ' the new size decides the number.
                            Int32.TryParse(dbDs.GetValue(LineIDColumn, dbDs.Size - 1).Trim, lastLineId)
                            dbDs.InsertRecord(dbDs.Size)
                            ' The new record is numbered above both the new size and the last used
                            ' number. With Size 5 and last LineId 7, the LineId is "8".
                            dbDs.SetValue(LineIDColumn, dbDs.Size - 1, Max(lastLineId + 1, dbDs.Size).ToString)

                            For Each key As String In ColumnsToCopy.Keys
                                Dim targetColumn As String = ColumnsToCopy(key).ToString
                                Dim pickedValue As String = oDTResult.GetValue(key, i).ToString

                                dbDs.SetValue(targetColumn, dbDs.Size - 1, pickedValue)
                            Next
                            If Not Query Is Nothing AndAlso Not oRS.EoF Then

                                For k As Integer = 0 To oRS.Fields.Count - 1
                                    dbDs.SetValue(oRS.Fields.Item(k).Name, dbDs.Size - 1, oRS.Fields.Item(k).Value.ToString)
                                Next
                            End If

                        Else
                            ' On the extra pass, an empty line is added only when the last
                            ' record's MainColumn has a value. A matrix that already ends in a
                            ' blank line gets no second one.
                            Dim mainColumnValue As String = ""
                            If Not MainColumn Is Nothing Then
                                mainColumnValue = dbDs.GetValue(MainColumn, dbDs.Size - 1).Trim
                            End If

                            If mainColumnValue <> "" Then
                                'Obtener el ultimo docEntry
                                Dim ultimoDocEntryStr As String = dbDs.GetValue(LineIDColumn, dbDs.Size - 1).Trim
                                ' With Size 3 and last LineId "9", newLineId is Max(10, 4) = 10;
                                ' with last LineId "2", it is Max(3, 4) = 4.
                                Dim newLineId As Integer = dbDs.Size + 1
                                Dim tmpUltimoDocEntry As Integer = 0
                                If Int32.TryParse(ultimoDocEntryStr, tmpUltimoDocEntry) Then
                                    newLineId = Max(tmpUltimoDocEntry + 1, newLineId)
                                End If

                                dbDs.InsertRecord(dbDs.Size)
                                dbDs.SetValue(LineIDColumn, dbDs.Size - 1, newLineId.ToString)
                            End If
                        End If
                    End If

                    ' Only the clicked row (i = 0) reaches the copy below; added rows were filled
                    ' above.
                    If lineNumber = -1 Then Continue For

                    'Columnas Adicionales
                    'Copiar Los Campos Adicionales
                    For Each key As String In ColumnsToCopy.Keys
                        Dim targetColumn As String = ColumnsToCopy(key).ToString
                        Dim pickedValue As String = oDTResult.GetValue(key, i).ToString

                        dbDs.SetValue(targetColumn, lineNumber, pickedValue)
                    Next

                    'Valores adicionales y personalizados
                    If Not Query Is Nothing AndAlso Not oRS.EoF Then

                        For k As Integer = 0 To oRS.Fields.Count - 1
                            Dim val = CStr(oRS.Fields.Item(k).Value)

                            dbDs.SetValue(oRS.Fields.Item(k).Name, lineNumber, val)
                        Next
                    End If

                Next

                ' Reloading shows the data source changes in the matrix. The click then puts focus
                ' back on the cell that opened the list.
                mtx.LoadFromDataSource()
                mtx.Columns.Item(itemEvent.ColUID).Cells.Item(itemEvent.Row).Click(BoCellClickType.ct_Regular)

                ' Update mode marks the record as changed so it can be saved; add mode is left
                ' alone, since a new record must still be added.
                If form.Mode <> BoFormMode.fm_ADD_MODE Then
                    form.Mode = BoFormMode.fm_UPDATE_MODE
                End If
            End If
        Finally
            form.Freeze(False)
            releaseBusinessObject(oRS)
        End Try

    End Sub

    ''' <summary>
    ''' Shortcut that copies the column's own CFL alias field into that same column, with no query
    ''' and no duplicate check.
    ''' </summary>
    Public Sub Handle_CFL_For_Matrix_Column_After(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
        Dim mtx As SAPbouiCOM.Matrix = form.Items.Item(itemEvent.ItemUID).Specific
        Dim pStrCFL As String = mtx.Columns.Item(itemEvent.ColUID).ChooseFromListAlias

        Dim pColumnsToCopy As New Collections.Hashtable
        pColumnsToCopy.Add(pStrCFL, itemEvent.ColUID)

        Handle_CFL_For_Matrix_Column_After(form, itemEvent, pColumnsToCopy, Nothing)
    End Sub

    ''' <summary>
    ''' The first picked row fills the clicked grid row, and each further pick appends a row.
    ''' CustomAction then runs with the form UID and the row index, once per row.
    ''' </summary>
    Public Sub Handle_CFL_For_Grid_Column_After(ByRef Form As SAPbouiCOM.Form, ByRef ItemEvent As SAPbouiCOM.ItemEvent, ByVal ColumnsToCopy As Hashtable, Optional ByVal Query As String = Nothing, Optional ByRef CustomAction As Custom_Action_Delegate = Nothing)

        Dim rs As SAPbobsCOM.Recordset = Nothing

        Try
            If Query IsNot Nothing Then rs = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            Dim oCFLEvento As SAPbouiCOM.ChooseFromListEvent = CType(ItemEvent, SAPbouiCOM.ChooseFromListEvent)
            Dim oDTResult As SAPbouiCOM.DataTable = oCFLEvento.SelectedObjects

            If oDTResult Is Nothing Then
                Exit Sub
            End If

            Dim grid As SAPbouiCOM.Grid = Form.Items.Item(ItemEvent.ItemUID).Specific
            Dim lineNumber As Integer

            For i As Integer = 0 To oDTResult.Rows.Count - 1
                lineNumber = 0

                Dim sQuery As String = Query
                If Query IsNot Nothing Then
                    For Each a As Match In System.Text.RegularExpressions.Regex.Matches(sQuery, "\[\[(\w+)\]\]")
                        Dim sKey As String, sValue As String
                        sKey = a.Groups(1).ToString
                        sValue = oDTResult.GetValue(sKey, i).ToString
                        sQuery = sQuery.Replace("[[" & sKey & "]]", TSQL_Escape(sValue))
                    Next
                    rs.DoQuery(sQuery)
                End If

                If i = 0 Then
                    lineNumber = ItemEvent.Row
                Else
                    grid.DataTable.Rows.Add()
                    Try
                        ' A "#" column is numbered from 1. After Add the grid has 5 rows, so index
                        ' 4 gets 5. Grids without that column throw, and the error is ignored.
                        grid.DataTable.SetValue("#", grid.Rows.Count - 1, grid.Rows.Count)
                    Catch ex As Exception

                    End Try

                    lineNumber = grid.DataTable.Rows.Count - 1
                End If

                'Columnas Adicionales
                'Copiar Los Campos Adicionales
                For Each key As String In ColumnsToCopy.Keys
                    Dim targetColumn As String = ColumnsToCopy(key).ToString
                    Dim pickedValue As String = oDTResult.GetValue(key, i).ToString

                    grid.DataTable.SetValue(targetColumn, lineNumber, pickedValue)
                Next

                ' Query fields go to grid columns of the same name, taking only the first result
                ' row.
                If Not Query Is Nothing AndAlso Not rs.EoF Then

                    For k As Integer = 0 To rs.Fields.Count - 1
                        grid.DataTable.SetValue(rs.Fields.Item(k).Name, lineNumber, rs.Fields.Item(k).Value.ToString)
                    Next
                End If

                If Not CustomAction Is Nothing Then
                    CustomAction.Invoke(Form.UniqueID, lineNumber)
                End If

            Next

        Finally
            releaseBusinessObject(rs)

        End Try

    End Sub

    ''' <summary>
    ''' Runs the change-log lookup for the open user-object document. Rows match on database name,
    ''' on the UDO's own tables or the header table, and on DocEntry. The results open in a separate
    ''' grid form, and BubbleEvent is always set to False so the default handling stops.
    ''' </summary>
    Public Sub Handle_Changelog_Form(ByRef OriginalForm As SAPbouiCOM.Form, ByRef BubbleEvent As Boolean, ByVal SQL_sa_Password As String)
        Dim sChangeLog As String
        Dim logTable As String

        Try
            ' Forms never set up by Handle_Changelog_Initialize have no "ChangeLog" data source,
            ' so the lookup stops here without a message.
            sChangeLog = OriginalForm.DataSources.UserDataSources.Item("ChangeLog").ValueEx()
        Catch ex As Exception
            Return
        End Try
        Dim sqlHelper As New SQL(com.Server, com.CompanyDB, False, "sa", SQL_sa_Password)

        logTable = String.Format("onClick_SBO_Changelog", Now())
        ' The log table is created from the resource script on first use, through the "sa"
        ' connection.
        If Not sqlHelper.TableExists(logTable) Then sqlHelper.ExecuteNonQuery(My.Resources.Resources.create_changelog_table, 60)


        Try
            Dim DOCENTRY As String
            Dim sObjType As String
            Dim DBName As String
            Dim strsql As String
            Dim coltablename As String
            Dim OformCUST As SAPbouiCOM.Form
            Dim SBo_Grid As SAPbouiCOM.Grid

            DBName = app.Company.DatabaseName.Trim
            sObjType = OriginalForm.BusinessObject.Type
            ' User tables carry an "@" prefix, and the header table of the object holds DocEntry.
            coltablename = "@" & User_Object_Get_Table_Name(sObjType)


            DOCENTRY = OriginalForm.DataSources.DBDataSources.Item(coltablename).GetValue("DocEntry", 0).Trim
            Dim docEntryNumber As Integer
            ' A DocEntry that is not a number becomes NULL, and "DocEntry = NULL" matches no row
            ' in SQL.
            If Not Integer.TryParse(DOCENTRY, docEntryNumber) Then DOCENTRY = "NULL"
            'Sacar DocNum segun DocEntry
            strsql = System.String.Format("Select [{10}] = T2.Descr, [{3}]  = Case T0.[LineID] When -1 then NULL Else T0.[LineId] End, [{4}]  = T0.[Date], [{5}]  = Convert(nvarchar, T0.[Date], 108), [{6}]  = T3.Descr, [{7}]  = T0.[OldVal], [{8}]  = T0.[NewVal], [{9}]  = T0.[User] From            [{12}]  T0 Left Join  OUTB    T2 on '@' + T2.TableName = T0.[Table] Left Join  CUFD    T3 on T3.TableID = T0.[Table] and T3.AliasID = Substring(T0.Field, 3, Len(T0.Field)) Where T0.DB = N'{0}' and ( T0.[Table] in ( ( Select '@' + S0.TableName From   UDO1 S0 Where  S0.Code = N'{11}' ) ) or T0.[Table] = N'{1}' ) and T0.DocEntry = {2}  ", DBName.Replace("'", "''"), coltablename.Replace("'", "''"), DOCENTRY, My.Resources.Resources.ctLine, My.Resources.Resources.ctDate, My.Resources.Resources.ctTime, My.Resources.Resources.ctField, My.Resources.Resources.ctOldValue, My.Resources.Resources.ctNewValue, My.Resources.Resources.ctUserName, My.Resources.Resources.ctTable, sObjType.Replace("'", "''"), logTable)

            ' The exception goes to the Catch below, which shows the no-changes message instead of
            ' opening an empty form. ORDER BY is added after this check.
            If Not SQL_Exists(strsql) Then Throw New System.Exception(My.Resources.Resources.sNoChanges)
            strsql += "Order by T0.[Date] "

            OformCUST = Nothing
            OformCUST = form_loadFromXML(My.Resources.Resources.form_changelog, Nothing, Nothing, Nothing, False)
            SBo_Grid = OformCUST.Items.Item("grdData").Specific

            SBo_Grid.DataTable.Clear()
            ' The query sets the grid's columns and rows; Grid_Set_Columns_Properties is then
            ' applied to those columns.
            SBo_Grid.DataTable.ExecuteQuery(strsql)
            Grid_Set_Columns_Properties(SBo_Grid, True, False)

            SBo_Grid.AutoResizeColumns()
            OformCUST.Visible = True
        Catch ex As Exception
            Msg(ex.Message)
        Finally
            ' Set in Finally, so the default handling is stopped even when the lookup fails.
            BubbleEvent = False
            sqlHelper.Disconnect()
        End Try
    End Sub

    Public Sub Handle_Changelog_Initialize(ByRef Form As SAPbouiCOM.Form)
        ' Handle_Changelog_Form looks for this data source, so this call must come before it.
        Form.DataSources.UserDataSources.Add("ChangeLog", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
        Form.EnableMenu("4876", True)
    End Sub

End Module
