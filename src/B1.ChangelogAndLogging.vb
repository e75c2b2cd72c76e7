' Records which bound fields a user edits on a SAP Business One form and, on save, writes each
' field's stored and new values to a SQL Server change-log table; it also runs a reusable
' multi-select grid dialog and writes per-user CSV event logs. The tracking handler appends
' "table,line,alias" entries to the form's "ChangeLog" user data source, and the save handler
' later reads that string, logs one row per distinct entry inside one transaction and then empties
' it. The grid dialog keeps its call parameters in its own user data sources so the click and Go
' handlers can read them back, and Go writes the checked row indexes to the parent form. Every
' logging overload funnels into one CSV writer, tagged with a one-letter category.
Imports SAPbobsCOM
Imports SAPbouiCOM

Partial Public Module B1


    ''' <summary>
    ''' do not bother, this things works only for custom FIELDS or user tables
    ''' </summary>
    Public Sub Handle_Changelog_Tracking_Changes(ByRef Form As Form, ByRef ItemEvent As ItemEvent, ByRef BubbleEvent As Boolean)
        Dim changeLog As String
        ' Forms without a "ChangeLog" user data source are not tracked; the failed lookup just
        ' ends the handler.
        Try
            changeLog = Form.DataSources.UserDataSources.Item("ChangeLog").ValueEx
        Catch ex As Exception
            Return
        End Try

        Dim alias_name As String = Nothing
        Dim table_name As String = Nothing
        Dim lineid As String = "-1"

        ' Only a field's binding is recorded, never its value; the save handler reads the value
        ' again from the data source.
        Dim oItem As SAPbouiCOM.Item = Form.Items.Item(ItemEvent.ItemUID)

        ' A lost-focus event is recorded whether or not ItemChanged is set. It matches neither
        ' branch below, so it goes straight to appending.
        If ItemEvent.EventType = BoEventTypes.et_LOST_FOCUS Then
            Select Case oItem.Type
                Case BoFormItemTypes.it_EDIT
                    alias_name = CType(oItem.Specific, EditText).DataBind.Alias
                    table_name = CType(oItem.Specific, EditText).DataBind.TableName
                Case BoFormItemTypes.it_COMBO_BOX
                    alias_name = CType(oItem.Specific, ComboBox).DataBind.Alias
                    table_name = CType(oItem.Specific, ComboBox).DataBind.TableName
                Case BoFormItemTypes.it_MATRIX
                    alias_name = CType(oItem.Specific, SAPbouiCOM.Matrix).Columns.Item(ItemEvent.ColUID).DataBind.Alias
                    table_name = CType(oItem.Specific, SAPbouiCOM.Matrix).Columns.Item(ItemEvent.ColUID).DataBind.TableName
                    ' Matrix rows are 1-based in the event but 0-based in the data source. For
                    ' example, row 3 is stored as offset 2, and "-1" marks a header field.
                    lineid = (ItemEvent.Row - 1).ToString()
            End Select
        ElseIf Not ItemEvent.ItemChanged Then
            ' Any other event that did not change the item ends here.
            Return
        End If

        If ItemEvent.EventType = BoEventTypes.et_CLICK Then
            Select Case oItem.Type
                Case BoFormItemTypes.it_CHECK_BOX
                    alias_name = CType(oItem.Specific, CheckBox).DataBind.Alias
                    table_name = CType(oItem.Specific, CheckBox).DataBind.TableName
                Case BoFormItemTypes.it_EDIT
                    alias_name = CType(oItem.Specific, EditText).DataBind.Alias
                    table_name = CType(oItem.Specific, EditText).DataBind.TableName
                Case BoFormItemTypes.it_COMBO_BOX
                    alias_name = CType(oItem.Specific, ComboBox).DataBind.Alias
                    table_name = CType(oItem.Specific, ComboBox).DataBind.TableName
                Case BoFormItemTypes.it_MATRIX
                    alias_name = CType(oItem.Specific, SAPbouiCOM.Matrix).Columns.Item(ItemEvent.ColUID).DataBind.Alias
                    table_name = CType(oItem.Specific, SAPbouiCOM.Matrix).Columns.Item(ItemEvent.ColUID).DataBind.TableName
                    lineid = (ItemEvent.Row - 1).ToString()
            End Select
        ElseIf ItemEvent.EventType = BoEventTypes.et_COMBO_SELECT Then
            Select Case oItem.Type
                Case BoFormItemTypes.it_EDIT, BoFormItemTypes.it_COMBO_BOX
                    alias_name = CType(oItem.Specific, ComboBox).DataBind.Alias
                    table_name = CType(oItem.Specific, ComboBox).DataBind.TableName
                Case BoFormItemTypes.it_MATRIX
                    alias_name = CType(oItem.Specific, SAPbouiCOM.Matrix).Columns.Item(ItemEvent.ColUID).DataBind.Alias
                    table_name = CType(oItem.Specific, SAPbouiCOM.Matrix).Columns.Item(ItemEvent.ColUID).DataBind.TableName
                    lineid = (ItemEvent.Row - 1).ToString()
            End Select
        End If

        ' An item type not handled above leaves both names Nothing, so nothing is appended.
        If Not alias_name Is Nothing AndAlso Not table_name Is Nothing Then
            ' An entry looks like "@TBL,2,U_Field". Repeats of the same entry are allowed here
            ' because the save handler skips them.
            Dim changeEntry As String = table_name.Trim() & "," & lineid & "," & alias_name.Trim()
            ' The log is read again instead of reusing the value from the start of the method, and
            ' it is trimmed so the first entry gets no leading separator.
            changeLog = Form.DataSources.UserDataSources.Item("ChangeLog").ValueEx.Trim()
            If changeLog = "" Then
                changeLog = changeEntry
            Else
                changeLog &= ";" & changeEntry
            End If

            Form.DataSources.UserDataSources.Item("ChangeLog").ValueEx = changeLog
        End If

    End Sub


    ''' <summary>
    ''' Needs to run before the document update reaches the database: the old value is whatever the
    ''' table holds when this runs, so calling it after the update would record the new value as
    ''' old.
    ''' </summary>
    Public Sub Handle_Changelog_Save_Changes(ByRef Form As SAPbouiCOM.Form, ByVal SQL_sa_Password As String)
        Dim changeLog As String

        Try
            changeLog = Form.DataSources.UserDataSources.Item("ChangeLog").ValueEx
        Catch ex As Exception
            Return
        End Try

        ' Opens a separate connection with its own credentials for the company database, so the
        ' shared sql connection is not touched.
        Dim connTemp As New SQL(com.Server, com.CompanyDB, False, "sa", SQL_sa_Password)

        ' The format string has no placeholder, so the table name is always
        ' "onClick_SBO_Changelog".
        Dim logTable As String = String.Format("onClick_SBO_Changelog", DateAndTime.Now)
        If Not connTemp.TableExists(logTable) Then
            ' Creates the log table from the embedded script only on first use in a database.
            connTemp.ExecuteNonQuery(My.Resources.create_changelog_table, 60)
        End If


        Try
            connTemp.BeginTransaction()

            Dim myCl As String = Form.DataSources.UserDataSources.Item("ChangeLog").ValueEx
            ' An empty log returns from inside the Try, so the Finally block below still
            ' disconnects.
            If myCl = "" Then
                Return
            End If

            ' The document key is read from row 0 of the first DB data source and goes into every
            ' old-value query and log row.
            Dim DocEntry As String = Form.DataSources.DBDataSources.Item(0).GetValue("DocEntry", 0).Trim()
            Dim insertSql As String = Nothing

            Dim cls() As String = myCl.Split(";")
            Dim arr As New ArrayList()

            For Each s As String In cls
                Dim parts() As String = s.Split(",")
                Dim tableName As String = String.Format(parts(0))
                ' Each entry needs three comma-separated parts; a shorter one or a non-numeric
                ' line part throws, and the whole batch is rolled back.
                Dim lineID As Integer = parts(1)
                Dim fieldName As String = parts(2)

                ' Entries are deduplicated by table, line and field, so a field changed on several
                ' lines or tables is logged once for each of them.
                If arr.Contains(s) Then
                    Continue For
                End If
                arr.Add(s)

                ' Bindings with an empty alias are skipped.
                If fieldName = "" Then
                    Continue For
                End If

                Dim newValue As String = Nothing
                Dim sql_oldValue As String = Nothing
                Dim int_lineID As Integer = -1
                ' Header fields are read from data-source row 0 and found by DocEntry only.
                If lineID = -1 Then
                    newValue = Form.DataSources.DBDataSources.Item(tableName).GetValue(fieldName, 0).Trim()
                    sql_oldValue = String.Format("Select {0} From [{1}] Where DocEntry = {2} ", fieldName, tableName, DocEntry)
                Else
                    newValue = Form.DataSources.DBDataSources.Item(tableName).GetValue(fieldName, lineID).Trim()
                    ' The stored LineID of that row is used as the key, so it can differ from the
                    ' row offset kept in the change log.
                    int_lineID = Form.DataSources.DBDataSources.Item(tableName).GetValue("LineID", lineID).Trim()
                    sql_oldValue = String.Format("Select {0} From [{1}] Where DocEntry = {2} and LineID = {3} ", fieldName, tableName, DocEntry, int_lineID)
                End If

                ' When the query returns Nothing, the old value is logged as an empty string.
                Dim obj_oldValue As Object = connTemp.ExecuteScalarQuery(sql_oldValue, 60)
                Dim oldValue As String = ""
                If Not obj_oldValue Is Nothing Then
                    oldValue = obj_oldValue.ToString
                End If

                ' Header rows are logged with LineID -1. The date is written as "yyyyMMdd
                ' HH:mm:ss" text, and text values go through TSQL_Escape inside N'' literals.
                insertSql = String.Format("Insert into {0} ([DB], [Table], [DocEntry], [LineID], [Date], [Field], [OldVal], [NewVal], [User] ) Values (N'{1}', N'{2}',   {3},   {4},  '{5}', N'{6}', N'{7}', N'{8}', N'{9}' ) ", _
                                    logTable, _
                                    TSQL_Escape(com.CompanyDB.Trim()), _
                                    TSQL_Escape(tableName), _
                                    DocEntry, _
                                    int_lineID, _
                                    DateAndTime.Now.ToString("yyyyMMdd HH:mm:ss"), _
                                    TSQL_Escape(fieldName.Trim()), _
                                    TSQL_Escape(oldValue).Trim(), _
                                    TSQL_Escape(newValue).Trim(), _
                                    TSQL_Escape(app.Company.UserName.Trim()))
                connTemp.ExecuteNonQuery(insertSql, 60)
            Next

            connTemp.CommitTransaction()
            ' The log is cleared only after a successful commit, so a failed save keeps the
            ' entries for the next attempt.
            Form.DataSources.UserDataSources.Item("ChangeLog").ValueEx = ""
        Catch ex As Exception
            ' Any failure, including the implicit conversions above, undoes every insert of this
            ' save before the exception is passed on.
            connTemp.RollbackSTransaction()
            Throw ex
        Finally
            ' Closes this save's own connection; a transaction still open (nothing to log) is
            ' rolled back by it.
            connTemp.Disconnect()
        End Try
    End Sub


    ''' <summary>
    ''' Returns the AttachPath column of OADP through the shared scalar helper.
    ''' </summary>
    Public Function getAttachedmentPath() As String
        Dim sql As String = "select AttachPath from OADP"
        Return Run_Scalar_Query(sql)
    End Function

    ''' <summary>
    ''' Returns the dialog even if setup failed part way, or Nothing if the form itself could not be
    ''' loaded.
    ''' </summary>
    Public Function gridSelection_loadForm(ByRef fatherForm As SAPbouiCOM.Form, ByVal dataSourceID As String, ByVal query As String, _
                                           ByVal checkColumnUID As String, _
                                           Optional ByVal selectedRows As String = "") As SAPbouiCOM.Form
        Dim myform As SAPbouiCOM.Form = Nothing
        Try
            Dim hash As MyHash = Nothing
            myform = form_loadFromXML(My.Resources.form_gridselection, hash, Nothing, Nothing, False)
            Form_Start_Please_Wait_Message(myform, Nothing)

            ' These values live on the dialog so the later event handlers can get them back from
            ' the form alone.
            myform.DataSources.UserDataSources.Item("query").ValueEx = query
            myform.DataSources.UserDataSources.Item("selected").ValueEx = selectedRows
            myform.DataSources.UserDataSources.Item("fatherUID").ValueEx = fatherForm.UniqueID
            myform.DataSources.UserDataSources.Item("dataSource").ValueEx = dataSourceID
            myform.DataSources.UserDataSources.Item("checkCol").ValueEx = checkColumnUID

            Dim grid1 As SAPbouiCOM.Grid = myform.Items.Item("grid").Specific
            grid1.DataTable.ExecuteQuery(query)

            Grid_Set_Columns_Properties(grid1, True, False)

            ' The first query column becomes the checkbox column. Pre-checking and "select all"
            ' write column 0 by index, while Go reads checkColumnUID, so both need to name the
            ' same column.
            grid1.Columns.Item(0).Editable = True
            grid1.Columns.Item(0).Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox

            ' selectedRows uses the format that Go writes: 0-based row indexes joined by commas.
            ' For example, "0,3" checks the first and fourth rows.
            If selectedRows <> "" Then
                For Each r As String In selectedRows.Split(",")
                    grid1.DataTable.SetValue(0, CInt(r), "Y")
                Next
            End If

            myform.Visible = True
        Catch ex As Exception
            ' Errors are only shown to the user, so the caller still gets a form that may be
            ' partly set up.
            Msg(ex.Message)
        Finally
            If Not myform Is Nothing Then
                Form_Stop_Please_Wait_Message(myform, Nothing)
            End If
        End Try
        Return myform
    End Function

    Public Sub gridSelection_handleGridClickAfter(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
        Dim checkColUID As String = form.DataSources.UserDataSources.Item("checkCol").ValueEx
        ' Row -1 is a click on the column header. Clicking the check column's header checks every
        ' row; it never unchecks any.
        If itemEvent.Row = -1 AndAlso itemEvent.ColUID = checkColUID Then
            Try
                Form_Start_Please_Wait_Message(form, Nothing)
                Dim grid1 As SAPbouiCOM.Grid = form.Items.Item("grid").Specific
                Dim r As Integer
                For r = 0 To grid1.DataTable.Rows.Count - 1
                    grid1.DataTable.SetValue(0, r, "Y")
                Next
            Finally
                Form_Stop_Please_Wait_Message(form, Nothing)
            End Try
        End If
    End Sub

    Public Sub gridSelection_handlebtnGoAfter(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
        Dim selectionString As String = ""
        Dim fatherUID As String = form.DataSources.UserDataSources.Item("fatherUID").ValueEx
        Dim userDataSource As String = form.DataSources.UserDataSources.Item("dataSource").ValueEx
        Dim checkColumnUID As String = form.DataSources.UserDataSources.Item("checkCol").ValueEx
        Dim selectionGrid As SAPbouiCOM.Grid = form.Items.Item("grid").Specific

        Dim r As Integer
        ' Builds the selection as 0-based row indexes. For example, checks on rows 1 and 4 give
        ' "1,4", and no checks give an empty string.
        For r = 0 To selectionGrid.DataTable.Rows.Count - 1
            If CStr(selectionGrid.DataTable.GetValue(checkColumnUID, r)) = "Y" Then
                If selectionString = "" Then
                    selectionString &= r.ToString
                Else
                    selectionString &= "," & r.ToString
                End If
            End If
        Next

        Dim fatherForm As SAPbouiCOM.Form = app.Forms.Item(fatherUID)

        ' A target like "DSNAME.Column" goes to row 0 of that DB data source; any other name is
        ' treated as a user data source on the parent form.
        If userDataSource.Split(".").Length = 2 Then
            Dim DSname As String = userDataSource.Split(".")(0)
            Dim columnName As String = userDataSource.Split(".")(1)
            fatherForm.DataSources.DBDataSources.Item(DSname).SetValue(columnName, 0, selectionString)
        Else
            fatherForm.DataSources.UserDataSources.Item(userDataSource).ValueEx = selectionString
        End If

        ' The dialog closes only after the parent form has received the value.
        form.Close()
    End Sub

#Region "LOGGING"

    ''' <summary>
    ''' Logged under category "F", with the parameters joined by ", ".
    ''' </summary>
    Public Sub FunctionLog(ByVal FunctionName As String, ByVal Parameters() As Object, Optional ByVal Message As String = Nothing)
        Dim para As String = Nothing
        For Each p As Object In Parameters
            If Not para Is Nothing Then
                para &= ", "
            End If
            ' An empty parameter array leaves para as Nothing, which LogHelper turns into an empty
            ' field.
            para &= Convert.ToString(p)
        Next

        LogHelper("F", FunctionName, "", "", "", "", para, Message)
    End Sub


    ''' <summary>
    ''' Item events are logged as "I". The info field holds row, column and flags, and a flag left
    ''' blank when it is false.
    ''' </summary>
    Public Sub EventLog(ByRef ItemEvent As SAPbouiCOM.ItemEvent, Optional ByVal Message As String = Nothing)
        Dim info As String = String.Format("[Row={0}] [Col={1}] [{2}] [{3}] [{4}] [{5}]", _
                                           ItemEvent.Row, _
                                           ItemEvent.ColUID, _
                                           IIf(ItemEvent.InnerEvent, "Inner", ""), _
                                           IIf(ItemEvent.ItemChanged, "Changed", ""), _
                                           IIf(ItemEvent.ActionSuccess, "Success", ""), _
                                           IIf(ItemEvent.CharPressed = 0, "", ItemEvent.CharPressed))

        ' "B" or "A" records whether the event fired before or after the action.
        LogHelper("I", ItemEvent.EventType.ToString(), _
                  IIf(ItemEvent.BeforeAction, "B", "A").ToString(), _
                  ItemEvent.FormTypeEx, _
                  ItemEvent.FormUID, _
                  ItemEvent.ItemUID, _
                  info, _
                  Message)
    End Sub

    Public Sub EventLog(ByRef MenuEvent As SAPbouiCOM.MenuEvent, Optional ByVal Message As String = Nothing)
        Dim info As String = String.Format("[{0}]", IIf(MenuEvent.InnerEvent, "Inner", "").ToString())

        ' Menu events go under "M", and the menu UID goes into the Form ID column of the CSV.
        LogHelper("M", "Menu", _
                  IIf(MenuEvent.BeforeAction, "B", "A").ToString(), _
                  "", _
                  MenuEvent.MenuUID, _
                  "", _
                  info, _
                  Message)
    End Sub

    Public Sub EventLog(ByRef BusinessObjectInfo As BusinessObjectInfo, Optional ByVal Message As String = Nothing)
        Dim objkey As String = Nothing
        If BusinessObjectInfo.ObjectKey <> "" Then
            objkey = BusinessObjectInfo.ObjectKey
        End If
        Dim info As String = String.Format("[{0}] [Key={1}]", _
                                           IIf(BusinessObjectInfo.ActionSuccess, "Success", "").ToString(), _
                                           objkey)

        ' Data events go under "D", and the business object type goes into the Item ID column.
        LogHelper("D", BusinessObjectInfo.EventType.ToString(), _
                  IIf(BusinessObjectInfo.BeforeAction, "B", "A").ToString(), _
                  BusinessObjectInfo.FormTypeEx, _
                  BusinessObjectInfo.FormUID, _
                  BusinessObjectInfo.Type, _
                  info, _
                  Message)
    End Sub

    Public Sub EventLog(ByRef EventType As BoAppEventTypes, Optional ByVal Message As String = Nothing)
        ' Application events go under "A" and carry no form, item or info values.
        LogHelper("A", EventType.ToString(), "", "", "", "", Nothing, Message)
    End Sub

    ''' <summary>
    ''' Appends one quoted CSV row to the user's log file for the current day.
    ''' </summary>
    Private Sub LogHelper(ByVal EventType As String, _
                          ByVal EventSubType As String, _
                          ByVal BeforeOrAfter As String, _
                          ByVal FormType As String, _
                          ByVal FormID As String, _
                          ByVal ItemID As String, _
                          ByVal EventInfo As String, _
                          ByVal Message As String)

        If EventInfo Is Nothing Then
            EventInfo = ""
        End If
        If Message Is Nothing Then
            Message = ""
        End If

        ' The path is relative to the process working directory, for example
        ' Logs\log-manager-2024-05-01.txt, so each user gets a new file each day.
        Dim path As String = System.IO.Path.Combine("Logs", String.Format("log-{0}-{1:yyyy-MM-dd}.txt", app.Company.UserName, DateTime.Now))

        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(path))
        ' Every field is quoted, and any quote inside it is doubled below, so commas and quotes in
        ' messages keep the column layout.
        Dim csvLineFormat As String = """{0:yyyy-MM-dd HH:mm:ss}"",""{1}"",""{2}"",""{3}"",""{4}"",""{5}"",""{6}"",""{7}"",""{8}""" & vbNewLine
        Dim line As String = String.Format(csvLineFormat, _
                                           DateTime.Now, _
                                           EventType.Replace("""", """"""), _
                                           EventSubType.Replace("""", """"""), _
                                           BeforeOrAfter.Replace("""", """"""), _
                                           FormType.Replace("""", """"""), _
                                           FormID.Replace("""", """"""), _
                                           ItemID.Replace("""", """"""), _
                                           EventInfo.Replace("""", """"""), _
                                           Message.Replace("""", """"""))

        If Not System.IO.File.Exists(path) Then
            ' The header row reuses the same format, so "Time" is passed where a date is expected;
            ' a date format applied to a string is ignored, so "Time" is printed as it is.
            Dim head As String = String.Format(csvLineFormat, _
                                               "Time", "Event Type", "Event Sub Type", "Before", "Form Type", "Form ID", "Item ID", "Info", "Message")
            System.IO.File.AppendAllText(path, head, System.Text.Encoding.UTF8)
        End If

        System.IO.File.AppendAllText(path, line, System.Text.Encoding.UTF8)


    End Sub

#End Region

    ''' <summary>
    ''' Replaces the shared sql connection, disconnecting any earlier one first, so only one shared
    ''' connection is open at a time.
    ''' </summary>
    Public Sub initSqlConnection(ByVal sqlTrusted As Boolean, Optional ByVal sqlUser As String = Nothing, Optional ByVal sqlPassword As String = Nothing)

        If Not sql Is Nothing Then
            sql.Disconnect()
            sql = Nothing
        End If

        sql = New SQL(app.Company.ServerName, app.Company.DatabaseName, sqlTrusted, sqlUser, sqlPassword)
    End Sub

End Module
