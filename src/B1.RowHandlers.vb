' Handles adding and removing rows in SAP Business One UI matrices and grids, driven by
' item-pressed events in before/after pairs. The "Before" handlers call an optional verify
' delegate and cancel the event by setting BubbleEvent to False, showing any message in the status
' bar. The "After" handlers change the data. The DBDataSource matrix variants edit records,
' renumber the LineId or DocEntry column, then reload the matrix. The user-data-source variants
' work on matrix rows directly, and the grid variants work on the grid's DataTable. Callbacks run
' only after the change, and edits switch the form into update mode.
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices

Partial Public Module B1

#Region "Header"

#Region "_Handle_Add_Rem_Before"

    ''' <summary>
    ''' The verify delegate returns Nothing to let the event through and any other string to cancel
    ''' it. An empty string cancels silently, because the catch blocks only show non-empty messages.
    ''' </summary>
    Public Delegate Function Verify_Before_Add_Delegate(ByVal FormUID As String) As String
    ''' <summary>
    ''' SelectedRows carries zero-based indexes: matrix row minus one for matrices, and DataTable
    ''' row indexes for grids.
    ''' </summary>
    Public Delegate Function Verify_Before_Rem_Delegate(ByVal FormUID As String, ByRef SelectedRows As ArrayList) As String

    ''' <summary>
    ''' Any exception thrown inside Verify is caught like a returned message, so it also cancels the
    ''' event.
    ''' </summary>
    Public Sub Handle_Add_Row_Before(ByRef Form As SAPbouiCOM.Form, ByRef ItemEvent As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean, Optional ByVal Verify As Verify_Before_Add_Delegate = Nothing)
        If ItemEvent.EventType <> SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then Return

        Try
            ' Returning from inside the Try leaves BubbleEvent untouched, so with no verifier the
            ' add always proceeds.
            If Verify Is Nothing Then Return
            Dim RV As String = Verify(Form.UniqueID)
            If RV Is Nothing = False Then
                Throw New System.Exception(RV)
            End If

        Catch ex As System.Exception
            If ex.Message <> "" Then
                StatusBarMessage(ex.Message, SAPbouiCOM.BoStatusBarMessageType.smt_Error, SAPbouiCOM.BoMessageTime.bmt_Short)
            End If
            BubbleEvent = False
        End Try

    End Sub
#End Region
#Region "_Handle_Add_Rem_After"
    ''' <summary>
    ''' DBDataSourceRow is a zero-based record index in the DBDataSource.
    ''' </summary>
    Public Delegate Sub Custom_Action_Delegate(ByVal FormUID As String, ByVal DBDataSourceRow As Integer)
    Public Delegate Sub Simple_Custom_Action_Delegate(ByVal FormUID As String)
    ''' <summary>Adds a row in a DBDatasource-Matrix-Set</summary>
    ''' <param name="MatrixUID">UID of the Matrix</param>
    ''' <param name="DBDataSourceUID">ID of The linked DBDataSource</param>
    ''' <param name="ItemEvent">The Itemevent Object to check if the event is an item pressed event; for other events nothing is done.</param>
    ''' <param name="CustomAction">Delegates Routine that can be called when a row is created. If no row is selected, the custom Action is fired with the LAST element in the database This makes this method useful for populatin Cboxes etc.</param>
    Public Sub Handle_Add_Row_After(ByRef Form As SAPbouiCOM.Form, _
            ByVal MatrixUID As String, ByVal DBDataSourceUID As String, _
            Optional ByRef ItemEvent As SAPbouiCOM.ItemEvent = Nothing, _
            Optional ByVal CustomAction As Custom_Action_Delegate = Nothing)

        ' Passing no ItemEvent lets code add a row directly; in that case the "last line already
        ' empty" warning further down is suppressed.
        If ItemEvent Is Nothing OrElse ItemEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then

            Dim Mtx As SAPbouiCOM.Matrix = Form.Items.Item(MatrixUID).Specific
            Dim DBD As SAPbouiCOM.DBDataSource = Form.DataSources.DBDataSources.Item(DBDataSourceUID)

            Dim SelectedRow As Integer = -1

            ' GetNextSelectedRow is one-based, so subtracting one gives the record index. With
            ' zero or several rows selected, the row is appended at the end instead.
            If Matrix_Get_Selected_Rows_Count(Mtx) = 1 Then
                SelectedRow = Mtx.GetNextSelectedRow - 1
            End If

            Dim LineIDColumnVariable As String = "LineId"
            ' Fetching a missing column throws, so this probe picks DocEntry as the numbering
            ' column whenever the matrix has no LineId column.
            Try
                Dim T1 As SAPbouiCOM.Column = Mtx.Columns.Item(LineIDColumnVariable)
            Catch ex As System.Exception
                LineIDColumnVariable = "DocEntry"
            End Try

            Dim AdededRowNumber As Integer = -1


            ' Unsaved cell edits are pushed into the data source first, so the last-row check sees
            ' them and the later LoadFromDataSource does not discard them.
            Mtx.FlushToDataSource()

            ' Without a MainColumn preference this stays non-empty, so an append is never refused
            ' as an empty last line.
            Dim MatrixRowValue As String = "not empty"

            Dim mainColumn As Object = Matrix_Preference_Get(Form, MatrixUID, MatrixPreferenceKey.MainColumn)
            If mainColumn IsNot Nothing Then
                MatrixRowValue = DBD.GetValue(mainColumn, (DBD.Size - 1)).Trim
            End If

            If SelectedRow = -1 Then


                Dim CurrentRowValue As String = ""
                Dim TempRowValueConverted As Integer = 0
                ' Falls back to the record count as the number to write when the last record has
                ' no numeric line number.
                Dim CurrentRowValueConverted As Integer = DBD.Size

                'Check if there is a valid Row that I can convert into Integer 
                If DBD.Size > 0 Then
                    CurrentRowValue = DBD.GetValue(LineIDColumnVariable, DBD.Size - 1).Trim
                End If

                ' Example: if the last LineId is "3", a new record goes at the end with LineId
                ' "4". If the value is blank or not a number, no record is inserted; record 0 gets
                ' the count instead, so a single blank record is numbered "1" and reported as
                ' added row 0.
                If Integer.TryParse(CurrentRowValue, TempRowValueConverted) Then

                    CurrentRowValueConverted = TempRowValueConverted

                    ' A blank main column in the last record means an empty line already exists,
                    ' so nothing is added and AdededRowNumber stays -1. That skips the callback,
                    ' the reload and the cell click.
                    If MatrixRowValue <> "" Then
                        DBD.InsertRecord(DBD.Size)
                        DBD.SetValue(LineIDColumnVariable, DBD.Size - 1, (CurrentRowValueConverted + 1).ToString)
                        AdededRowNumber = DBD.Size - 1
                    Else
                        If ItemEvent IsNot Nothing Then
                            StatusBarMessage(My.Resources.Resources.exLastLineAlreadyEmpty, SAPbouiCOM.BoStatusBarMessageType.smt_Warning, SAPbouiCOM.BoMessageTime.bmt_Short)
                        End If
                    End If


                Else
                    DBD.SetValue(LineIDColumnVariable, 0, CurrentRowValueConverted.ToString)
                    AdededRowNumber = 0
                End If


            Else

                ' The new record takes the selected record's index, so for selected matrix row 3
                ' it goes in at index 2 and the old record moves down. Every field is then
                ' blanked.
                DBD.InsertRecord(SelectedRow)
                AdededRowNumber = SelectedRow
                For Counter As Integer = 0 To DBD.Fields.Count - 1
                    DBD.SetValue(DBD.Fields.Item(Counter).Name, SelectedRow, "")
                Next

                ' Inserting in the middle breaks the numbering sequence, so all records are
                ' renumbered 1..Size in order.
                For Counter As Integer = 0 To DBD.Size - 1
                    DBD.SetValue(LineIDColumnVariable, Counter, (Counter + 1).ToString)
                Next

            End If

            ' -1 means no record was prepared, so the matrix is not reloaded.
            If AdededRowNumber > -1 Then

                If Not CustomAction Is Nothing Then
                    ' The callback gets the index of the last record when no row was selected,
                    ' and the index of the inserted record when it went in at a selected row.
                    CustomAction(Form.UniqueID, If(SelectedRow = -1, DBD.Size - 1, AdededRowNumber))
                End If

                ' Reloading after the callback makes any values the callback wrote into the record
                ' appear in the matrix.
                Mtx.LoadFromDataSource()

            End If

            ' With no click preference, the main column's cell is clicked; a preference names a
            ' different column. AdededRowNumber + 1 turns the record index back into the one-based
            ' matrix row.
            Dim columnToClick As Object = Matrix_Preference_Get(Form, MatrixUID, MatrixPreferenceKey.ColumnToClickInNewRow)
            If columnToClick Is Nothing Then
                If mainColumn IsNot Nothing AndAlso AdededRowNumber + 1 > 0 Then
                    Mtx.Columns.Item(mainColumn).Cells.Item(AdededRowNumber + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                End If
            ElseIf columnToClick IsNot "" Then
                If AdededRowNumber + 1 > 0 Then
                    Mtx.Columns.Item(columnToClick).Cells.Item(AdededRowNumber + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                End If
            End If

            ' Any mode other than add mode becomes update mode, so the change can be saved.
            If Form.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                Form.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
            End If

        End If

    End Sub

    ''' <summary>
    ''' Overload for matrices bound to user data sources. Each bound source is reset, then AddRow
    ''' builds the new row from those values. No Try is used here, so errors reach the caller.
    ''' </summary>
    Public Sub Handle_Add_Row_After(ByRef Form As SAPbouiCOM.Form, _
                                     ByVal MatrixUID As String, _
                                    Optional ByRef ItemEvent As SAPbouiCOM.ItemEvent = Nothing, _
                                    Optional ByVal CustomAction As Custom_Action_Delegate = Nothing)

        If ItemEvent Is Nothing OrElse ItemEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then

            Dim Mtx As SAPbouiCOM.Matrix = Form.Items.Item(MatrixUID).Specific

            Dim SelectedRow As Integer = -1

            If Matrix_Get_Selected_Rows_Count(Mtx) = 1 Then
                SelectedRow = Mtx.GetNextSelectedRow - 1
            End If


            For Counter As Integer = 0 To Mtx.Columns.Count - 1
                ' Unbound columns have no alias to look up and are skipped.
                If Not Mtx.Columns.Item(Counter).DataBind.DataBound Then Continue For
                Dim ColumnSBO_ID As String = Mtx.Columns.Item(Counter).DataBind.Alias
                ' Each bound alias must name a user data source; fetching one that doesn't exist
                ' throws.
                Select Case Form.DataSources.UserDataSources.Item(ColumnSBO_ID).DataType

                    ' Dates and every numeric type are reset to "0", so the new row starts with
                    ' zero values instead of carrying over old ones.
                    Case SAPbouiCOM.BoDataType.dt_DATE
                        Form.DataSources.UserDataSources.Item(ColumnSBO_ID).ValueEx = "0"

                    Case SAPbouiCOM.BoDataType.dt_LONG_NUMBER
                        Form.DataSources.UserDataSources.Item(ColumnSBO_ID).ValueEx = "0"

                    Case SAPbouiCOM.BoDataType.dt_SUM
                        Form.DataSources.UserDataSources.Item(ColumnSBO_ID).ValueEx = "0"

                    Case SAPbouiCOM.BoDataType.dt_SHORT_NUMBER
                        Form.DataSources.UserDataSources.Item(ColumnSBO_ID).ValueEx = "0"

                    Case SAPbouiCOM.BoDataType.dt_MEASURE
                        Form.DataSources.UserDataSources.Item(ColumnSBO_ID).ValueEx = "0"

                    Case SAPbouiCOM.BoDataType.dt_PERCENT
                        Form.DataSources.UserDataSources.Item(ColumnSBO_ID).ValueEx = "0"

                    Case SAPbouiCOM.BoDataType.dt_PRICE
                        Form.DataSources.UserDataSources.Item(ColumnSBO_ID).ValueEx = "0"

                    Case SAPbouiCOM.BoDataType.dt_QUANTITY
                        Form.DataSources.UserDataSources.Item(ColumnSBO_ID).ValueEx = "0"

                    Case SAPbouiCOM.BoDataType.dt_RATE
                        Form.DataSources.UserDataSources.Item(ColumnSBO_ID).ValueEx = "0"

                    ' Text and any other types are cleared to an empty string.
                    Case Else

                        Form.DataSources.UserDataSources.Item(ColumnSBO_ID).ValueEx = ""

                End Select
            Next

            ' Adds one row at the zero-based selected position, or at -1 when no single row is
            ' selected.
            Mtx.AddRow(1, SelectedRow)

        End If

    End Sub

    ''' <summary>
    ''' Cancels the removal with a message when nothing is selected, before any verifier runs.
    ''' </summary>
    Public Sub Handle_Rem_Row_Before(ByRef Form As SAPbouiCOM.Form, ByRef ItemEvent As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean, _
                    ByVal MatrixUID As String, Optional ByVal Verify As Verify_Before_Rem_Delegate = Nothing)

        If ItemEvent.EventType <> SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then Return

        Try

            Dim Mtx As SAPbouiCOM.Matrix = Form.Items.Item(MatrixUID).Specific

            Dim SelectedRow As Integer = Mtx.GetNextSelectedRow

            If SelectedRow = -1 Then
                Throw New System.Exception(My.Resources.Resources.exNoLinesSelectedForRemoval)
            End If

            If Verify Is Nothing = False Then
                Dim SelectedRows As New ArrayList
                ' Selection is read again from the start so the walk below collects every selected
                ' row, each converted to zero-based.
                SelectedRow = Mtx.GetNextSelectedRow
                While SelectedRow > -1
                    SelectedRows.Add(SelectedRow - 1)
                    SelectedRow = Mtx.GetNextSelectedRow(SelectedRow)
                End While

                Dim RV As String = Verify(Form.UniqueID, SelectedRows)
                If RV Is Nothing = False Then
                    Throw New System.Exception(RV)
                End If

            End If

        Catch ex As System.Exception
            If ex.Message <> "" Then
                StatusBarMessage(ex.Message, SAPbouiCOM.BoStatusBarMessageType.smt_Error, SAPbouiCOM.BoMessageTime.bmt_Short)
            End If
            BubbleEvent = False
        End Try

    End Sub

    ''' <summary>
    ''' DBDataSource overload: removes the selected records, renumbers the rest, then reloads the
    ''' matrix. Errors are only reported with Msg, since an after-event cannot be cancelled.
    ''' </summary>
    Public Sub Handle_Rem_Row_After(ByRef Form As SAPbouiCOM.Form, ByRef ItemEvent As SAPbouiCOM.ItemEvent, ByVal MatrixUID As String, ByVal DBDataSourceUID As String, _
                    Optional ByVal SimpleCustomAction As Simple_Custom_Action_Delegate = Nothing)

        If ItemEvent.EventType <> SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then Return

        Try
            Dim Mtx As SAPbouiCOM.Matrix = Form.Items.Item(MatrixUID).Specific
            Dim DBD As SAPbouiCOM.DBDataSource = Form.DataSources.DBDataSources.Item(DBDataSourceUID)

            Dim LineID As String = "LineId"
            Try
                Dim T1 As SAPbouiCOM.Column = Mtx.Columns.Item(LineID)
            Catch ex As System.Exception
                LineID = "DocEntry"
            End Try

            ' Rows are visited in row order, starting after row 0.
            Dim SelectedRow As Integer = Mtx.GetNextSelectedRow(0, SAPbouiCOM.BoOrderType.ot_RowOrder)

            If SelectedRow = -1 Then
                Exit Sub
            End If

            ' Flushing first keeps unsaved edits in the rows that stay, because the matrix is
            ' reloaded from the data source afterwards.
            Mtx.FlushToDataSource()
            Dim RemoveCounter As Integer = 0
            While SelectedRow > -1
                ' Each removal shifts later records up by one, so the offset grows with every
                ' pass. Example: selected rows 2 and 5 remove index 1, then index 5-1-1=3, which
                ' was originally index 4. This only works because rows are visited in ascending
                ' row order.
                DBD.RemoveRecord(SelectedRow - 1 - RemoveCounter)
                SelectedRow = Mtx.GetNextSelectedRow(SelectedRow, SAPbouiCOM.BoOrderType.ot_RowOrder)
                RemoveCounter += 1
            End While

            If RemoveCounter > 0 Then
                ' Remaining records are renumbered 1..Size in the LineId or DocEntry column, so
                ' removal leaves no gaps.
                For i As Integer = 0 To DBD.Size - 1
                    DBD.SetValue(LineID, i, (i + 1).ToString())
                Next

                ' Unlike the add handler, only OK mode is switched here; add mode and update mode
                ' stay as they are.
                If Form.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                    Form.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                End If

                Mtx.LoadFromDataSource()

                ' The callback runs after the reload, so it sees the matrix with the rows already
                ' gone.
                If SimpleCustomAction IsNot Nothing Then
                    SimpleCustomAction(Form.UniqueID)
                End If

            End If

        Catch ex As System.Exception
            If ex.Message <> "" Then
                Msg(ex.Message)
            End If
        End Try

    End Sub


    ''' <summary>
    ''' User-data-source overload: deletes the selected matrix rows directly, with no data source
    ''' flush or renumbering.
    ''' </summary>
    Public Sub Handle_Rem_Row_After(ByRef Form As SAPbouiCOM.Form, ByRef ItemEvent As SAPbouiCOM.ItemEvent, ByVal MatrixUID As String, _
                    Optional ByVal SimpleCustomAction As Simple_Custom_Action_Delegate = Nothing)

        If ItemEvent.EventType <> SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then Return

        Try
            Dim Mtx As SAPbouiCOM.Matrix = Form.Items.Item(MatrixUID).Specific

            Dim SelectedRows As ArrayList = Matrix_Get_Selected_Rows(Mtx)
            ' Sorting ascending is what makes the offset below valid.
            SelectedRows.Sort()

            Dim TotalRemoveRows As Integer = 0

            While SelectedRows.Count > 0

                ' Each deletion shifts later rows up. Example: sorted rows [2, 5] delete row 2,
                ' then row 5-1=4.
                Dim RemoveRow As Integer = CInt(SelectedRows(0)) - TotalRemoveRows

                Mtx.DeleteRow(RemoveRow)
                TotalRemoveRows += 1
                SelectedRows.RemoveAt(0)

            End While

            If TotalRemoveRows > 0 Then

                If SimpleCustomAction IsNot Nothing Then
                    SimpleCustomAction(Form.UniqueID)
                End If

            End If

        Catch ex As System.Exception
            If ex.Message <> "" Then
                Msg(ex.Message)
            End If
        End Try

    End Sub
#End Region

#End Region

#Region "Grid"

    ''' <summary>
    ''' Grid counterpart of the matrix add check, with the same Nothing-passes and string-cancels
    ''' rule.
    ''' </summary>
    Public Sub Handle_Add_Grid_Row_Before(ByRef Form As SAPbouiCOM.Form, ByRef ItemEvent As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean, Optional ByVal Verify As Verify_Before_Add_Delegate = Nothing)
        If ItemEvent.EventType <> SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then Return

        Try
            If Verify Is Nothing Then Return
            Dim RV As String = Verify(Form.UniqueID)
            If RV Is Nothing = False Then
                Throw New System.Exception(RV)
            End If

        Catch ex As System.Exception
            If ex.Message <> "" Then
                StatusBarMessage(ex.Message, SAPbouiCOM.BoStatusBarMessageType.smt_Error, SAPbouiCOM.BoMessageTime.bmt_Short)
            End If
            BubbleEvent = False
        End Try
    End Sub

    Public Sub Handle_Add_Grid_Row_After(ByRef Form As SAPbouiCOM.Form, ByVal GridUID As String, _
                    Optional ByRef ItemEvent As SAPbouiCOM.ItemEvent = Nothing, Optional ByVal Column As Object = Nothing, _
                    Optional ByVal CustomAction As Custom_Action_Delegate = Nothing, Optional ByVal ColumnToClick As Object = Nothing)

        ' A missing ItemEvent lets code add a grid row directly.
        If Not ItemEvent Is Nothing AndAlso ItemEvent.EventType <> SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then Return

        Dim Grd As SAPbouiCOM.Grid = Form.Items.Item(GridUID).Specific

        ' The new row is always appended at the end of the DataTable.
        Grd.DataTable.Rows.Add()
        Try
            ' Writes the one-based row number into a "#" column. Example: after the add, Count is
            ' 4, so row index 3 gets 4. Grids without that column throw, and the error is
            ' swallowed.
            Grd.DataTable.SetValue("#", Grd.DataTable.Rows.Count - 1, Grd.DataTable.Rows.Count)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Handle_Rem_Grid_Row_Before(ByRef Form As SAPbouiCOM.Form, ByRef ItemEvent As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean, _
                    ByVal GridUID As String, Optional ByVal Verify As Verify_Before_Rem_Delegate = Nothing)

        If ItemEvent.EventType <> SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then Return

        Try

            Dim Grd As SAPbouiCOM.Grid = Form.Items.Item(GridUID).Specific

            ' Cancels the removal with a message when no grid row is selected.
            If Grd.Rows.SelectedRows.Count = 0 Then
                Throw New System.Exception(My.Resources.Resources.exNoLinesSelectedForRemoval)
            End If

            If Verify Is Nothing = False Then


                Dim SelectedGridRows As ArrayList = New ArrayList

                For i As Integer = 0 To Grd.Rows.SelectedRows.Count - 1
                    ' Selected grid rows are mapped to DataTable rows in selection order. Rows
                    ' that map to -1 are left out.
                    Dim RowIdx As Integer = Grd.GetDataTableRowIndex(Grd.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))
                    If RowIdx = -1 Then Continue For

                    SelectedGridRows.Add(RowIdx)
                Next

                ' If no selected row maps to a DataTable row, the verifier is skipped and the
                ' removal proceeds.
                If SelectedGridRows.Count > 0 Then
                    Dim RV As String = Verify(Form.UniqueID, SelectedGridRows)
                    If RV Is Nothing = False Then
                        Throw New System.Exception(RV)
                    End If
                End If

            End If

        Catch ex As System.Exception
            If ex.Message <> "" Then
                StatusBarMessage(ex.Message, SAPbouiCOM.BoStatusBarMessageType.smt_Error, SAPbouiCOM.BoMessageTime.bmt_Short)
            End If
            BubbleEvent = False
        End Try

    End Sub

    Public Sub Handle_Rem_Grid_Row_After(ByRef Form As SAPbouiCOM.Form, ByRef ItemEvent As SAPbouiCOM.ItemEvent, ByVal GridUID As String, _
                    Optional ByVal SimpleCustomAction As Simple_Custom_Action_Delegate = Nothing)

        If ItemEvent.EventType <> SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then Return

        Try
            ' The wait message is stopped in Finally, so it ends even when the removal fails.
            Form_Start_Please_Wait_Message(Form, Nothing)
            Dim Grd As SAPbouiCOM.Grid = Form.Items.Item(GridUID).Specific

            ' This case is reported through Msg; as an after-event it is not cancelled.
            If Grd.Rows.SelectedRows.Count = 0 Then
                Throw New System.Exception(My.Resources.Resources.exNoLinesSelectedForRemoval)
            Else

                Dim SelectedGridRows As ArrayList = New ArrayList

                For i As Integer = 0 To Grd.Rows.SelectedRows.Count - 1

                    ' Rows are collected in row order and mapped to DataTable indexes.
                    ' Grid_RemoveRows receives only the rows that map to a real index.
                    Dim RowIdx As Integer = Grd.GetDataTableRowIndex(Grd.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))

                    If RowIdx > -1 Then
                        SelectedGridRows.Add(RowIdx)
                        Continue For
                    End If

                Next

                Grid_RemoveRows(Grd, SelectedGridRows)

            End If

        Catch ex As System.Exception
            If ex.Message <> "" Then
                Msg(ex.Message)
            End If
        Finally
            Form_Stop_Please_Wait_Message(Form, Nothing)
        End Try

    End Sub

#End Region

End Module
