Option Explicit On
Imports System.Runtime.InteropServices
Imports IXLAREN.Library
Imports System.Windows.Forms

Partial Public Module B1

#Region "General Variables Declaration"
#End Region

#Region "SAP Library Modules - Shared with other code written for SAP 2005"

#Region "Grids"

    ''' <summary>
    ''' Searches the first column where values are the same in both columns (or just one, depends on parameters)
    ''' </summary>
    ''' <param name="Grid"></param>
    ''' <param name="Column1">Object - Identifier of the grid colum - can be either the column index or the column alias.</param>
    ''' <param name="Value1">String - Value to Search in the First Column, Add * at the end to apply criteria "Starts with..."</param>
    ''' <param name="Column2">Object (optional) - Identifier of the grid colum - can be either the column index or the column alias.</param>
    ''' <param name="Value2">String (optional) - Value to Search in the Second Column, Add * at the end to apply criteria "Starts with..."</param>
    ''' <param name="Case_Sensitive"></param>
    ''' <returns>The Data Table Row Number (NOT the Grid Row number) where the Values were found</returns>
    ''' <remarks>Not case sensitive also in the wild card selection '*'</remarks>
    Public Function Grid_Search(ByRef Grid As SAPbouiCOM.Grid, ByVal Column1 As Object, ByVal Value1 As String, Optional ByVal Column2 As Object = Nothing, Optional ByVal Value2 As String = Nothing, Optional ByVal Case_Sensitive As Boolean = True) As Integer
        Dim numberOfRecords As Integer
        Dim i As Integer
        Dim tempString1 As String
        Dim tempString2 As String
        Dim Wildcard_1 As Boolean = False
        Dim Wildcard_2 As Boolean = False
        Dim Values_are_the_same As Boolean
        Dim dataTableRowIndex As Integer

        numberOfRecords = Grid.Rows.Count

        If Not Case_Sensitive Then
            Value1 = Value1.ToLower
            If Value2 IsNot Nothing Then Value2 = Value2.ToLower
        End If

        ' Value1 must not be Nothing. A trailing "*" is cut off and turns on prefix matching.
        ' Lowercasing has already happened, so the prefix is also compared in lower case.
        If Value1.Length > 0 AndAlso Value1.Chars(Value1.Length - 1) = "*" Then
            Wildcard_1 = True
            Value1 = Value1.Substring(0, Value1.Length - 1)
        End If
        If Value2 IsNot Nothing AndAlso Value2.Length > 0 AndAlso Value2.Chars(Value2.Length - 1) = "*" Then
            Wildcard_2 = True
            Value2 = Value2.Substring(0, Value2.Length - 1)
        End If

        For i = 0 To numberOfRecords - 1
            ' Grid rows with no data table row (index -1) are skipped. The value returned is the
            ' data table index, not the grid row.
            dataTableRowIndex = Grid.GetDataTableRowIndex(i)
            If dataTableRowIndex <> -1 Then
                Values_are_the_same = False
                tempString1 = Grid.DataTable.GetValue(Column1, dataTableRowIndex).ToString
                ' A cell is cut to the prefix length only when it is long enough. With "AB*",
                ' "ABC" becomes "AB" and matches, while "A" stays "A" and fails.
                If Wildcard_1 AndAlso tempString1.Length >= Value1.Length Then tempString1 = tempString1.Substring(0, Value1.Length)
                If Not Case_Sensitive Then tempString1 = tempString1.ToLower

                Values_are_the_same = tempString1 = Value1
                ' The second column is read only when the first one matched and Value2 is given.
                ' When Value2 is Nothing, Column2 is ignored.
                If Values_are_the_same AndAlso Value2 IsNot Nothing Then
                    tempString2 = Grid.DataTable.GetValue(Column2, dataTableRowIndex).ToString
                    If Wildcard_2 AndAlso tempString2.Length >= Value2.Length Then tempString2 = tempString2.Substring(0, Value2.Length)
                    If Not Case_Sensitive Then tempString2 = tempString2.ToLower

                    Values_are_the_same = (tempString2 = Value2)
                End If
                If Values_are_the_same Then Return dataTableRowIndex
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Returns the collection of DataTable Index numbers of the selected lines
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>NOTE - Selection on Grid only works by rows! In other words it is not possible to select some cells</remarks>
    Public Function Grid_Get_Selected_Rows(ByRef Grid As SAPbouiCOM.Grid) As ArrayList
        Dim selectedRows As New ArrayList
        Dim i As Integer
        Dim indexInDatatable As Integer

        For i = 0 To Grid.Rows.SelectedRows.Count - 1
            'the row order in the grid has no definition (note - the cursor display row and selected rows in grid are not related). In order to get the correct order, the only way is using the data table's row number - this is what we do:
            indexInDatatable = Grid.GetDataTableRowIndex(Grid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))
            ' Only selected rows that map to a data table row are returned, as data table indexes
            ' in the order ot_RowOrder gives.
            If indexInDatatable > -1 Then selectedRows.Add(indexInDatatable)
        Next

        Return selectedRows
    End Function

    ''' <summary>
    ''' Gives the title of the grid - returns only the visible columns
    ''' </summary>
    ''' <returns>The concatenation (using the seperating charachter/s) of the visible columns</returns>
    ''' <remarks></remarks>
    Public Function Grid_Get_Title(ByVal Grid As SAPbouiCOM.Grid, Optional ByVal Seperator As String = ", ") As String
        Dim Title As String = Nothing
        Dim i As Integer
        Dim col As SAPbouiCOM.GridColumn

        For i = 0 To Grid.Columns.Count - 1
            col = Grid.Columns.Item(i)

            ' Hidden columns are skipped. With no visible column the result is Nothing, not an
            ' empty string.
            If Not col.Visible Then
            ElseIf Title Is Nothing Then
                Title = col.TitleObject.Caption
            Else
                Title &= Seperator & col.TitleObject.Caption
            End If
        Next i

        Return Title
    End Function

    ''' <summary>
    ''' Gives the row in the grid as string
    ''' </summary>
    ''' <param name="Row">The row to composite the string for returning</param>
    ''' <param name="Grid"></param>
    ''' <param name="Seperator"></param>
    ''' <returns>The grid's row data with each one of the column's content separated by the seperation charachter/s.</returns>
    ''' <remarks>Please note that the row has to be the GRID row and NOT the dataTable row!</remarks>
    Public Function Grid_Get_Row(ByVal Grid As SAPbouiCOM.Grid, ByVal Row As Integer, Optional ByVal Seperator As String = ", ") As String
        Dim RowText As String = Nothing
        Dim value As Object
        Dim Str_Value As String
        Dim i As Integer
        Dim col As SAPbouiCOM.GridColumn


        For i = 0 To Grid.Columns.Count - 1
            col = Grid.Columns.Item(i)
            If Not col.Visible Then
            Else
                ' The grid row is turned into its data table row, and grid column i is data table
                ' column i. A null cell adds an empty string, so the separators still line up.
                value = Grid.DataTable.GetValue(i, Grid.GetDataTableRowIndex(Row))
                Str_Value = ""
                If value IsNot Nothing Then Str_Value = value.ToString
                If RowText Is Nothing Then
                    RowText = Str_Value
                Else
                    RowText &= Seperator & Str_Value
                End If
            End If
        Next i

        Return RowText
    End Function

    ''' <summary>
    ''' Gets the sum of the values in a column (relevant only to numeric columns!)
    ''' </summary>
    ''' <param name="Grid"></param>
    ''' <param name="Column">Object - Identifier of the grid colum - can be either the column index or the column alias.</param>
    ''' <returns>The sum of the numbers in the column. If value is a String value, then NaN will be returned.</returns>
    ''' <remarks></remarks>
    Public Function Grid_Sum_Column(ByRef Grid As SAPbouiCOM.Grid, ByVal Column As Object) As Double
        Dim Total As Double = 0
        Dim i As Integer

        ' Only these three column types give NaN. Every other type is summed through CDbl.
        If Grid.DataTable.Columns.Item(Column).Type = SAPbouiCOM.BoFieldsType.ft_AlphaNumeric Then Return Double.NaN
        If Grid.DataTable.Columns.Item(Column).Type = SAPbouiCOM.BoFieldsType.ft_Text Then Return Double.NaN
        If Grid.DataTable.Columns.Item(Column).Type = SAPbouiCOM.BoFieldsType.ft_NotDefined Then Return Double.NaN


        ' Every data table row is summed, whether or not the grid shows it. An empty table gives
        ' 0.
        For i = 0 To Grid.DataTable.Rows.Count - 1
            Total += CDbl(Grid.DataTable.GetValue(Column, i))
        Next
        Return Total
    End Function

    ''' <summary>
    ''' Checks the existence of a Grid column
    ''' </summary>
    ''' <param name="Grid"></param>
    ''' <param name="Column">Object - Identifier of the grid colum - can be either the column index or the column alias.</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function Grid_Column_Exists(ByVal Grid As SAPbouiCOM.Grid, ByVal Column As Object) As Boolean
        Try
            ' Reading a property forces the column lookup. Any exception, not only a missing
            ' column, returns False.
            Dim temp_str As String = Grid.Columns.Item(Column).Description
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Check if all rows values, in the selected column, are empty
    ''' </summary>
    ''' <param name="Grid"></param>
    ''' <param name="Column">Object - Identifier of the grid colum - can be either the column index or the column alias.</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function Grid_IsEmpty(ByRef Grid As SAPbouiCOM.Grid, ByVal Column As Object) As Boolean
        Dim numberOfRecords As Integer
        Dim i As Integer

        numberOfRecords = Grid.Rows.Count

        For i = 0 To numberOfRecords - 1
            ' Cells holding only whitespace count as empty. With no rows the result is True.
            If Grid.DataTable.GetValue(Column, i).ToString.Trim <> "" Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Handles Column Cell's double clicking by sorting the gridtable by the click column (ascending or descending)
    ''' </summary>
    ''' <param name="Form"></param>
    ''' <param name="ItemEvent"></param>
    ''' <param name="SortFunction">optional - if not nothing, handles the grid cell double click by running the sort function!
    ''' <para>Function Syntax: [optional]mysubToSort(FormUID as String, ColUID as String)</para></param>
    ''' <remarks></remarks>
    Public Sub Grid_Handle_DoubleClick_Sorting(ByRef Form As SAPbouiCOM.Form, ByRef ItemEvent As SAPbouiCOM.ItemEvent, Optional ByRef SortFunction As Grid_Sort_Delegate = Nothing)
        ' Any other event type passes through with no change to the grid.
        If ItemEvent.EventType = SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK Then
            Try
                Form_Start_Please_Wait_Message(Form, Nothing)

                Dim grd As SAPbouiCOM.Grid = Form.Items.Item(ItemEvent.ItemUID).Specific
                Dim Col_UID As String = ItemEvent.ColUID

                If SortFunction Is Nothing Then
                    Dim temp_dt As SAPbouiCOM.DataTable
                    Try
                        ' Add throws when a table of this name already exists on the form, so a
                        ' table left by an earlier sort is reused.
                        temp_dt = Form.DataSources.DataTables.Add("IXLAREN_tempDT")
                    Catch ex As Exception
                        temp_dt = Form.DataSources.DataTables.Item("IXLAREN_tempDT")
                    End Try

                    ' The list is built before the table is copied and cleared. If SortedList.Add
                    ' throws on a repeated or null key, the grid keeps its rows, so a column
                    ' holding duplicate values cannot be sorted this way.
                    Try
                        ' Sort the Data Table in ascending order
                        Dim list As New SortedList

                        For i As Integer = 0 To grd.Rows.Count - 1
                            list.Add(grd.DataTable.GetValue(Col_UID, i), i)
                        Next

                        ' Empty the grid
                        temp_dt.CopyFrom(grd.DataTable)
                        grd.DataTable.Rows.Clear()

                        Dim j As Integer
                        Dim orgRowNumber As Integer
                        Dim value As Object

                        j = 0
                        ' SortedList gives its keys in ascending order, so this path always sorts
                        ' ascending. Each key maps back to its row in the copied table.
                        For Each Item As Object In list.Keys
                            grd.DataTable.Rows.Add(1)
                            orgRowNumber = CInt(list(Item))

                            ' Grid column i is read and written as data table column i, so both
                            ' must have the same column order and count.
                            For i As Integer = 0 To grd.Columns.Count - 1
                                value = temp_dt.GetValue(i, orgRowNumber)
                                grd.DataTable.SetValue(i, j, value)
                            Next

                            j += 1
                        Next
                    Catch ex As Exception
                        Throw ex
                    End Try
                Else
                    SortFunction(Form.UniqueID, Col_UID)
                End If
            Finally
                ' This runs even when sorting throws, so the wait message is always stopped.
                Form_Stop_Please_Wait_Message(Form, Nothing)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Validates a grid column for non-duplicated values, if there are any duplicate values then an exception is thrown
    ''' </summary>
    ''' <param name="Grid"></param>
    ''' <param name="Column">Object - Identifier of the grid colum - can be either the column index or the column alias.</param>
    ''' <remarks>If a duplicate value is found then an error message is thrown</remarks>
    Public Sub Grid_Validate_No_Duplicates(ByRef Grid As SAPbouiCOM.Grid, ByVal Column As Object)
        Dim Num_of_Rows As Integer = Grid.Rows.Count
        Dim hashTable As New Hashtable
        Dim value As String
        Dim i As Integer

        For i = 0 To Num_of_Rows - 1
            ' Hashtable compares these string keys case-sensitively, so "a" and "A" do not clash.
            value = Grid.DataTable.GetValue(Column, i).ToString.Trim()
            ' Row numbers in the message are 1-based: a value at index 0 and again at index 3
            ' reports rows 1 and 4. Values are trimmed, so "A" and " A" clash, and two blank cells
            ' also count as a duplicate.
            If hashTable.Contains(value) Then Throw New Exception(String.Format(My.Resources.exDuplicateValueExistsInRow, value.Trim, CInt(hashTable.Item(value)) + 1, i + 1))
            hashTable.Add(value, i)
        Next i
    End Sub

#End Region
#Region "DB Data Sources"

    ''' <summary>
    ''' Returns an array list of each one of the component values of the DBDataSource's Column
    ''' </summary>
    ''' <param name="DBDS">The DBDS to dump into a string</param>
    ''' <param name="Column">Object - Identifier of the grid colum - can be either the column index or the column alias.</param>
    ''' <returns>A string containing all the components in the DBDS's column</returns>
    ''' <remarks>This is the replacement for "DBDataSource_2_String"</remarks>
    Public Function DBDataSource_Convert_Column_to_List(ByRef DBDS As SAPbouiCOM.DBDataSource, ByVal Column As Object, Optional ByVal ignoreEmptyValues As Boolean = True, Optional ByVal Prefix As String = Nothing, Optional ByVal postfix As String = Nothing) As ArrayList
        Dim result As New ArrayList
        Dim size As Integer = DBDS.Size
        Dim i As Integer
        Dim tempString As String
        Dim SBO_ID As String

        For i = 0 To size - 1
            SBO_ID = DBDS.GetValue(Column, i).Trim
            ' The empty test is on the trimmed value, before the prefix and postfix are added. A
            ' Nothing prefix or postfix adds nothing.
            If ignoreEmptyValues AndAlso SBO_ID = "" Then
            Else
                tempString = Prefix & SBO_ID & postfix
                ' Numeric entries are stored as Integer and the rest as String, so the list can
                ' mix types. With no prefix, "15" becomes 15; with prefix "C" it stays "C15". CInt
                ' rounds "2.5" to 2 and throws OverflowException beyond the Integer range.
                If IsNumeric(tempString) Then
                    result.Add(CInt(tempString))
                Else
                    result.Add(tempString)
                End If
            End If
        Next i

        Return result
    End Function

    ''' <summary>
    ''' Query the DBData source (This function is used to set up the link between the form and its DB data sources.)
    ''' </summary>
    ''' <param name="Form">The B1 form</param>
    ''' <param name="DBDataSource">The DBDS to query</param>
    ''' <param name="DBDataSourceAliases">The DBDS alias to query - for more than one delinate the comparable with comas</param>
    ''' <param name="ComparedValues">The values delinating the query</param>
    ''' <param name="AffectedUIDs">optional parameter to delineate which columns to update (relevant when in the form editing process)</param>
    ''' <remarks></remarks>
    Public Sub DBDataSource_Query(ByVal Form As SAPbouiCOM.Form, ByVal DBDataSource As Object, ByVal DBDataSourceAliases As String, ByVal ComparedValues As String, Optional ByVal AffectedUIDs As String = Nothing)
        Dim Cons As SAPbouiCOM.Conditions = Nothing
        Dim Con As SAPbouiCOM.Condition
        Dim DBDS_Aliases() As String
        Dim DBDS_comparedValues() As String
        Dim i As Integer, n As Integer
        Dim col As String
        Dim affectedColumns() As String
        Try
            ' app must be assigned before this call.
            Cons = app.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_Conditions)

            ' Aliases and values are split on commas and paired by position. A value therefore
            ' cannot contain a comma, and there must be at least as many values as aliases.
            DBDS_Aliases = DBDataSourceAliases.Split(","c)
            DBDS_comparedValues = ComparedValues.Split(","c)

            For i = 0 To DBDS_Aliases.Length - 1
                Con = Cons.Add()
                Con.Alias = DBDS_Aliases(i)
                Con.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                Con.CondVal = DBDS_comparedValues(i)
                ' Every condition except the last is joined to the next one with AND.
                If (i < DBDS_Aliases.Length - 1) Then Con.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND
            Next i

            Form.DataSources.DBDataSources.Item(DBDataSource).Query(Cons)


            ' With no AffectedUIDs the whole form is redrawn. Otherwise only the listed,
            ' comma-separated item UIDs are updated.
            If AffectedUIDs Is Nothing Then
                Form.Update()
            Else
                affectedColumns = AffectedUIDs.Split(","c)

                For n = 0 To affectedColumns.Length - 1
                    col = affectedColumns(n)
                    Form.Items.Item(col).Update()
                Next
            End If
        Finally
            ' The COM Conditions object is released in Finally, so it is freed even when the query
            ' fails.
            If Cons IsNot Nothing Then
                releaseBusinessObject(Cons)
                Cons = Nothing
                GC.Collect()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Query the DBData source (This function is used to set up the link between the form and its DB data sources.)
    ''' </summary>
    ''' <param name="DBDataSource">The DBDS to print to</param>
    ''' <param name="query">The sql query.
    ''' <para>Reserved SubVariables can be entered in the SQL query and they will be replaced accordingly by the values of the relevant variables</para></param>
    ''' <remarks></remarks>
    Public Sub DBDataSource_Query(ByRef DBDataSource As SAPbouiCOM.DBDataSource, ByVal query As String, Optional ByVal lindIdColumn As String = Nothing)
        Dim rs As SAPbobsCOM.Recordset = Nothing

        Try
            rs = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            recordSetQuery(rs, query)
            Do Until rs.EoF
                ' The line id is written before InsertRecord, so the row at index Size-1 gets Size
                ' as its id. With one blank row, the first record gets "1" and the next "2".
                DBDataSource.Offset = DBDataSource.Size - 1
                If lindIdColumn IsNot Nothing Then DBDataSource.SetValue(lindIdColumn, DBDataSource.Offset, CStr(DBDataSource.Size))
                DBDataSource.InsertRecord(DBDataSource.Size)

                Dim i As Integer
                Dim columnName As String
                Dim value As String

                ' Each recordset field is written to the data source column of the same name, so
                ' the query's column names must match that data source. Values are stored as
                ' trimmed strings.
                For i = 0 To rs.Fields.Count - 1
                    columnName = rs.Fields.Item(i).Name
                    value = rs.Fields.Item(i).Value.ToString.Trim
                    DBDataSource.SetValue(columnName, DBDataSource.Offset, value)
                Next

                rs.MoveNext()
            Loop
        Finally
            releaseBusinessObject(rs)
        End Try
    End Sub


    ''' <summary>
    ''' Searches in an DBData source and returns the row number comparing 2 values in 2 columns
    ''' </summary>
    ''' <param name="DBDataSource">The DBDataSource</param>
    ''' <param name="Column1">Object - Identifier of the grid colum - can be either the column index or the column alias.</param>
    ''' <param name="Value1">String - The Value to be searched</param>
    ''' <param name="Column2">Object - Identifier of the grid colum - can be either the column index or the column alias.</param>
    ''' <param name="Value2">String - The Value to be searched</param>
    ''' <param name="Wildcard">
    ''' If True, a value in column1 is considered a match if it starts with what specified by 'value1'. If the 'value1' ends with the wildcard character '*', then only the comparison part before the star matters.<para></para>
    ''' If False, a value in column1 is considered a match if it is equal to 'value1'. 
    ''' </param>
    ''' <param name="Row_to_Skip">Number of the dbdatasource's row to skip (returns -1 if this is the only column with values that fit the requested parameters)</param>
    ''' <returns>Row number where the value was found. -1 is returned if not found</returns>
    ''' <remarks></remarks>
    Public Function DBDataSource_Search(ByRef DBDataSource As SAPbouiCOM.DBDataSource, ByVal Column1 As Object, ByVal Value1 As String, Optional ByVal Column2 As Object = Nothing, Optional ByVal Value2 As String = Nothing, Optional ByVal Case_Sensitive As Boolean = True, Optional ByVal Row_to_Skip As Integer = -1) As Integer
        Dim Wildcard_1 As Boolean = False
        Dim Wildcard_2 As Boolean = False
        Dim tempString1 As String
        Dim tempString2 As String
        Dim Values_are_the_same As Boolean
        Dim i As Integer

        If Not Case_Sensitive Then
            Value1 = Value1.ToLower
            If Value2 IsNot Nothing Then Value2 = Value2.ToLower
        End If

        If Value1.Length > 0 AndAlso Value1.Chars(Value1.Length - 1) = "*" Then
            Wildcard_1 = True
            Value1 = Value1.Substring(0, Value1.Length - 1)
        End If
        If Value2 IsNot Nothing AndAlso Value2.Length > 0 AndAlso Value2.Chars(Value2.Length - 1) = "*" Then
            Wildcard_2 = True
            Value2 = Value2.Substring(0, Value2.Length - 1)
        End If

        For i = 0 To DBDataSource.Size - 1
            ' Row_to_Skip lets a row be checked against the others without matching itself. A
            ' value of -1 skips nothing.
            If Row_to_Skip > -1 AndAlso Row_to_Skip = i Then
            Else
                Values_are_the_same = False
                ' Stored values are trimmed but Value1 is not, so a Value1 with a leading space
                ' never matches.
                tempString1 = DBDataSource.GetValue(Column1, i).Trim
                If Wildcard_1 AndAlso tempString1.Length >= Value1.Length Then tempString1 = tempString1.Substring(0, Value1.Length)
                If Not Case_Sensitive Then tempString1 = tempString1.ToLower

                Values_are_the_same = (tempString1 = Value1)
                If Values_are_the_same AndAlso Value2 IsNot Nothing Then
                    tempString2 = DBDataSource.GetValue(Column2, i).Trim
                    If Wildcard_2 AndAlso tempString2.Length >= Value2.Length Then tempString2 = tempString2.Substring(0, Value2.Length)
                    If Not Case_Sensitive Then tempString2 = tempString2.ToLower

                    Values_are_the_same = (tempString2 = Value2)
                End If
                If Values_are_the_same Then Return i
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Searches in an DBData source and returns the row number comparing 2 values in 2 columns
    ''' </summary>
    ''' <param name="DBDataSource">The DBDataSource</param>
    ''' <param name="Column1">Object - Identifier of the grid colum - can be either the column index or the column alias.</param>
    ''' <param name="Value1">Object (either string, integer or double) - The Value to be searched, if a string - compare is done as a string, if not (integer or double) then numeric comparison is conducted</param>
    ''' <param name="Column2">Object - Identifier of the grid colum - can be either the column index or the column alias.</param>
    ''' <param name="Value2">Object (either string, integer or double) - The Value to be searched, if a string - compare is done as a string, if not (integer or double) then numeric comparison is conducted</param>
    ''' <returns>Row number where the value was found. -1 is returned if not found</returns>
    ''' <remarks></remarks>
    Public Function DBDataSource_Search(ByRef DBDataSource As SAPbouiCOM.DBDataSource, ByVal Column1 As Object, ByVal Value1 As Object, Optional ByVal Column2 As Object = Nothing, Optional ByVal Value2 As Object = Nothing) As Integer
        Dim i As Integer

        For i = 0 To DBDataSource.Size - 1
            If DBDataSource_Compare_Values(DBDataSource.GetValue(Column1, i).Trim, Value1) Then
                ' When either Column2 or Value2 is missing, a first-column match is enough.
                If Column2 Is Nothing Or Value2 Is Nothing Then Return i
                If DBDataSource_Compare_Values(DBDataSource.GetValue(Column2, i).Trim, Value2) Then Return i
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Validates a grid column for non-duplicated values, if there are any duplicate values then an exception is thrown
    ''' </summary>
    ''' <param name="DBDataSource"></param>
    ''' <param name="Column">Object - Identifier of the grid colum - can be either the column index or the column alias.</param>
    ''' <remarks>If a duplicate value is found then an error message is thrown</remarks>
    Public Sub DBDataSource_Validate_No_Duplicates(ByRef DBDataSource As SAPbouiCOM.DBDataSource, ByVal Column As Object)
        Dim Num_of_Rows As Integer = DBDataSource.Size
        Dim hashTable As New Hashtable
        Dim value As String
        Dim i As Integer

        For i = 0 To Num_of_Rows - 1
            value = DBDataSource.GetValue(Column, i)
            ' Here the key is the untrimmed value and the message shows 0-based indexes, unlike
            ' the grid version.
            If hashTable.Contains(value) Then Throw New Exception(String.Format(My.Resources.exDuplicateValueExistsInRow, value.Trim, hashTable.Item(value), i))
            hashTable.Add(value, i)
        Next i
    End Sub


    ''' <summary>
    ''' Copies from one db data source into another db data source the values from all the columns specified by the parameters (children included - means Lines included...)
    ''' </summary>
    ''' <param name="sourceDBDS">Source DBDS</param>
    ''' <param name="destinationDBDS">Destination DBDs</param>
    ''' <param name="columns">The names of the columns to copy</param>
    ''' <remarks></remarks>
    Public Sub DBDataSource_Copy(ByRef sourceDBDS As SAPbouiCOM.DBDataSource, ByRef destinationDBDS As SAPbouiCOM.DBDataSource, ByVal columns() As Object)
        Dim i As Integer
        Dim col, value As String

        For i = 0 To sourceDBDS.Size - 1
            ' The destination grows by one record for each row it lacks but never shrinks. Rows
            ' beyond the source size keep their old values.
            If destinationDBDS.Size < sourceDBDS.Size Then destinationDBDS.InsertRecord(destinationDBDS.Size)
            ' Each entry of columns is converted to a String and used as a column name. Values are
            ' trimmed before copying.
            For Each col In columns
                value = sourceDBDS.GetValue(col, i).Trim
                destinationDBDS.SetValue(col, i, value)
            Next col
        Next i
    End Sub

    ''' <summary>
    ''' Compares between a value and a DBDataSource's string value.
    ''' </summary>
    ''' <param name="DBDataSourceStringValue">The value that was taken as string from the DBDataSource</param>
    ''' <param name="ValueToCompareTo">The value that the DBDataSource's string value is compared to</param>
    ''' <returns>Boolean True if both values are equal</returns>
    ''' <remarks>if the ValueToCompareTo is either integer or double, then the DBDataSourceStringValue will be forced to double and compared as double</remarks>
    Public Function DBDataSource_Compare_Values(ByVal DBDataSourceStringValue As String, ByVal ValueToCompareTo As Object) As Boolean
        ' Only Integer and Double take the numeric path, where "1.50" equals 1.5. Both sides are
        ' parsed with the current culture.
        If TypeOf (ValueToCompareTo) Is Integer OrElse TypeOf (ValueToCompareTo) Is Double Then
            If IsNumeric(DBDataSourceStringValue) Then
                Try
                    Dim tempDouble As Double = Double.Parse(DBDataSourceStringValue)
                    Dim tempDouble2 As Double = Double.Parse(ValueToCompareTo.ToString)
                    Return tempDouble = tempDouble2
                Catch ex As Exception
                    Return False
                End Try
            Else
                Return False
            End If
        ElseIf TypeOf (ValueToCompareTo) Is String Then
            ' String comparison is exact and case-sensitive. Callers here trim the stored value,
            ' but ValueToCompareTo is used as given.
            Return ValueToCompareTo.ToString = DBDataSourceStringValue
        Else
            ' Any other type, such as Long or Decimal, shows a message box, and the function
            ' returns False.
            MsgBox("DBDataSource_Compare_Values: invalid Value type (not an integer, double nor string)")
        End If
    End Function

    ''' <summary>
    ''' Returns the effective size of a DBDS, which is the ammount of field entries in it
    ''' </summary>
    ''' <param name="DBDataSource"></param>
    ''' <param name="MainColumn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DBDataSource_Effective_Size(ByRef DBDataSource As SAPbouiCOM.DBDataSource, ByVal MainColumn As Object) As Integer
        Dim size As Integer = DBDataSource.Size

        ' A size of 1 with an empty MainColumn means there are no real rows. Larger sizes are
        ' returned as they are, even if some rows are blank.
        If size = 1 Then ' and if the mincolumn is not filled - then there are no rows in it (this is how sap works...)
            If DBDataSource.GetValue(MainColumn, 0).Trim = "" Then Return 0
        End If

        Return size

    End Function
#End Region
#End Region


End Module
