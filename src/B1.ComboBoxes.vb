' Helpers for the SAP Business One UI API that write values into DB data sources, sum their
' numeric columns, fill and clear combo box valid values, read combo box selections, and open a
' user-defined object's default form. Nearly every Combobox_ overload only finds the ValidValues
' collection of a form item, matrix column, grid column or combo box and hands it to a
' ValidValues_Fill or ValidValues_Clear overload, so the actual adding and removing happens in the
' "ValidValues Fill, clear" region. Fill overloads only call Add and never remove anything, so
' callers wanting a fresh list call Combobox_Clear first. Query-based fills go through
' queryResults and read result column 0 as the value and column 1 as the description.
Partial Public Module B1

#Region "DBDataSource"

    ''' <summary>
    ''' ColumnsAndValues is an N×2 array: in each row, index 0 is a column name and index 1 is the
    ''' value to write. Every pair is written on every row, so {{"U_Status","O"},{"U_Qty","0"}} on a
    ''' 3-row source makes 6 SetValue calls. An empty data source leaves nothing changed.
    ''' </summary>
    Public Sub DBDataSource_SetValueToEntireColumns(ByVal Form As SAPbouiCOM.Form, ByVal DBDataSource As Object, ByRef ColumnsAndValues As String(,))
        With Form.DataSources.DBDataSources.Item(DBDataSource)
            For i = 0 To .Size - 1


                Dim colname As String
                Dim Value_string As String

                For j = 0 To ColumnsAndValues.GetLength(0) - 1
                    colname = ColumnsAndValues.GetValue(j, 0)
                    Value_string = ColumnsAndValues.GetValue(j, 1)
                    .SetValue(colname, i, Value_string)
                Next

            Next
        End With
    End Sub

    ''' <summary>
    ''' Only rows whose trimmed FilterColumn value equals FilterValue contribute. For example, rows
    ''' ("A","10"), ("A ","x") and ("B","5") with filter "A" give 10: the second row matches but
    ''' does not parse, and the third is filtered out.
    ''' </summary>
    Function DBDataSource_Sum_Column(ByRef DBDataSource As SAPbouiCOM.DBDataSource, ByVal Column As Object, ByVal FilterColumn As Object, ByVal FilterValue As String) As Double


        Dim Value As Double
        Dim ValueAsString As String
        Dim Result As Double = 0
        Dim Size As Integer = DBDataSource.Size

        For i = 0 To Size - 1

            ' Only the stored value is trimmed. FilterValue is compared as passed, so a
            ' FilterValue with leading or trailing spaces matches no row.
            If DBDataSource.GetValue(FilterColumn, i).Trim <> FilterValue Then
                Continue For
            End If

            ValueAsString = DBDataSource.GetValue(Column, i)
            Value = 0

            ' Double.TryParse here uses the current culture. Text that does not parse with that
            ' culture's separators is skipped silently rather than raising an error.
            If Not Double.TryParse(ValueAsString, Value) Then Continue For

            Result += Value

        Next

        Return Result

    End Function

    ''' <summary>
    ''' Unfiltered overload with the same parsing rule over every row. An empty source returns 0.
    ''' </summary>
    Function DBDataSource_Sum_Column(ByRef DBDataSource As SAPbouiCOM.DBDataSource, ByVal Column As Object) As Double

        Dim Value As Double
        Dim ValueAsString As String
        Dim Result As Double = 0
        Dim Size As Integer = DBDataSource.Size

        For i = 0 To Size - 1

            ValueAsString = DBDataSource.GetValue(Column, i)
            Value = 0

            If Not Double.TryParse(ValueAsString, Value) Then Continue For

            Result += Value

        Next

        Return Result

    End Function

#End Region

#Region "Combobox_Clear"

    ''' <summary>
    ''' The Combobox_Clear overloads differ only in how they reach the ValidValues collection before
    ''' delegating to ValidValues_Clear.
    ''' </summary>
    Public Sub Combobox_Clear(ByRef combobox As SAPbouiCOM.ComboBox)
        ValidValues_Clear(combobox.ValidValues)
    End Sub

    Public Sub Combobox_Clear(ByRef comboboxColumn As SAPbouiCOM.ComboBoxColumn)
        ValidValues_Clear(comboboxColumn.ValidValues)
    End Sub

    Public Sub Combobox_Clear(ByRef comboboxColumn As SAPbouiCOM.Column)
        ValidValues_Clear(comboboxColumn.ValidValues)
    End Sub

    Public Sub Combobox_Clear(ByRef form As SAPbouiCOM.Form, ByVal comboboxUID As String)
        ' The item's Specific object is converted implicitly to ComboBox, so comboboxUID must name
        ' a combo box item.
        Dim combo As SAPbouiCOM.ComboBox = form.Items.Item(comboboxUID).Specific
        ValidValues_Clear(combo.ValidValues)
    End Sub

    Public Sub Combobox_Clear(ByRef form As SAPbouiCOM.Form, ByVal matrixUID As String, ByVal columnUID As String)
        ' The matrix item is cast to Matrix and the column is looked up by UID. The column's valid
        ' values are shared by all of its rows.
        Dim VV As SAPbouiCOM.ValidValues = CType(form.Items.Item(matrixUID).Specific, SAPbouiCOM.Matrix).Columns.Item(columnUID).ValidValues
        ValidValues_Clear(VV)
    End Sub
#End Region

#Region "Combobox_fill, combobox_add"

    Public Sub Combobox_Fill(ByRef Combo As SAPbouiCOM.ComboBox, _
                                                   ByVal Query As String, _
                                                   Optional ByRef Combo2 As SAPbouiCOM.ComboBox = Nothing)

        ' With Combo2, the query runs once and each resulting pair is added to both combo boxes.
        If Combo2 Is Nothing Then
            ValidValues_Fill(Combo.ValidValues, Query)
        Else
            ValidValues_Fill(Combo.ValidValues, Query, Combo2.ValidValues)
        End If

    End Sub

    Public Sub Combobox_Fill(ByRef Combo As SAPbouiCOM.ComboBox, _
                                                   ByRef Values As String(,))

        ValidValues_Fill(Combo.ValidValues, Values)

    End Sub

    Public Sub Combobox_Fill(ByRef grid As SAPbouiCOM.Grid, _
                            ByVal columnUID As String, _
                            ByRef Values As String(,))
        ' The grid column is converted implicitly to ComboBoxColumn, so the column must already be
        ' of combo box type.
        Dim CB As SAPbouiCOM.ComboBoxColumn = grid.Columns.Item(columnUID)
        ValidValues_Fill(CB.ValidValues, Values)
    End Sub

    Public Sub Combobox_Fill(ByRef grid As SAPbouiCOM.Grid, _
                            ByVal columnUID As String, _
                            ByVal query As String)
        Dim CB As SAPbouiCOM.ComboBoxColumn = grid.Columns.Item(columnUID)
        ValidValues_Fill(CB.ValidValues, query)
    End Sub

    Public Sub Combobox_Fill(ByRef gridColumn As SAPbouiCOM.GridColumn, _
                                                ByRef collection As Dictionary(Of String, String))
        Dim combo As SAPbouiCOM.ComboBoxColumn = gridColumn
        ValidValues_Fill(combo.ValidValues, collection)
    End Sub

    Public Sub Combobox_Fill(ByRef comboboxColumn As SAPbouiCOM.ComboBoxColumn, _
                                                ByRef collection As Dictionary(Of String, String))
        ValidValues_Fill(comboboxColumn.ValidValues, collection)
    End Sub

    Public Sub Combobox_Fill(ByRef gridColumn As SAPbouiCOM.GridColumn, _
                                                ByVal query As String)
        Dim combo As SAPbouiCOM.ComboBoxColumn = gridColumn
        ValidValues_Fill(combo.ValidValues, query)
    End Sub

    Public Sub Combobox_Fill(ByRef Form As SAPbouiCOM.Form, _
                                               ByVal ComboboxUID As String, _
                                               ByRef Hash As System.Collections.Hashtable)
        ValidValues_Fill(CType(Form.Items.Item(ComboboxUID).Specific, SAPbouiCOM.ComboBox).ValidValues, Hash)
    End Sub

    Public Sub Combobox_Fill(ByRef Form As SAPbouiCOM.Form, _
                                          ByVal ComboboxUID As String, _
                                          ByRef dictionary As Dictionary(Of String, String))
        ValidValues_Fill(CType(Form.Items.Item(ComboboxUID).Specific, SAPbouiCOM.ComboBox).ValidValues, dictionary)
    End Sub

    Public Sub Combobox_Fill(ByRef comboBox As SAPbouiCOM.ComboBox, _
                              ByRef Hash As System.Collections.Hashtable)
        ValidValues_Fill(comboBox.ValidValues, Hash)
    End Sub

    Public Sub Combobox_Fill(ByRef comboBox As SAPbouiCOM.ComboBox, _
                                               ByRef Hash As System.Collections.SortedList)
        ValidValues_Fill(comboBox.ValidValues, Hash)
    End Sub

    Public Sub Combobox_Fill(ByRef Form As SAPbouiCOM.Form, _
                                          ByVal ComboboxUID As String, _
                                          ByRef Hash As System.Collections.SortedList)
        ValidValues_Fill(CType(Form.Items.Item(ComboboxUID).Specific, SAPbouiCOM.ComboBox).ValidValues, Hash)
    End Sub

    Public Sub Combobox_Fill(ByRef Form As SAPbouiCOM.Form, _
                                          ByVal ComboboxUID As String, _
                                          ByVal Query As String)
        ValidValues_Fill(CType(Form.Items.Item(ComboboxUID).Specific, SAPbouiCOM.ComboBox).ValidValues, Query)
    End Sub

    Public Sub Combobox_Fill(ByRef Form As SAPbouiCOM.Form, _
                      ByVal MatrixUID As String, _
                      ByVal ColumnUID As String, _
                      ByVal Query As String)
        ValidValues_Fill(CType(Form.Items.Item(MatrixUID).Specific, SAPbouiCOM.Matrix).Columns.Item(ColumnUID).ValidValues, Query)
    End Sub

    Public Sub Combobox_Fill(ByRef Form As SAPbouiCOM.Form, _
              ByVal MatrixUID As String, _
              ByVal ColumnUID As String, _
              ByVal values As String(,))
        ValidValues_Fill(CType(Form.Items.Item(MatrixUID).Specific, SAPbouiCOM.Matrix).Columns.Item(ColumnUID).ValidValues, values)
    End Sub

    Public Sub Combobox_Fill(ByRef Form As SAPbouiCOM.Form, _
                      ByVal MatrixUID As String, _
                      ByVal ColumnUID As String, _
                      ByRef Hash As System.Collections.Hashtable)
        ValidValues_Fill(CType(Form.Items.Item(MatrixUID).Specific, SAPbouiCOM.Matrix).Columns.Item(ColumnUID).ValidValues, Hash)
    End Sub

    Public Sub Combobox_Fill(ByRef Form As SAPbouiCOM.Form, _
             ByVal MatrixUID As String, _
             ByVal ColumnUID As String, _
             ByRef sortedList As SortedList, optional keyIsValue As Boolean = true)
        ' keyIsValue decides which side of each SortedList entry becomes the value; see the
        ' SortedList overload of ValidValues_Fill.
        ValidValues_Fill(CType(Form.Items.Item(MatrixUID).Specific, SAPbouiCOM.Matrix).Columns.Item(ColumnUID).ValidValues, sortedList, keyIsValue)
    End Sub

    Public Sub Combobox_Fill(ByRef ComboboxColumn As SAPbouiCOM.ComboBoxColumn, _
                                           ByRef Hash As System.Collections.Hashtable)
        ValidValues_Fill(ComboboxColumn.ValidValues, Hash)
    End Sub

    Public Sub Combobox_Fill(ByRef ComboboxColumn As SAPbouiCOM.ComboBoxColumn, _
                                           ByVal Query As String)
        ValidValues_Fill(ComboboxColumn.ValidValues, Query)
    End Sub

    Public Sub Combobox_Fill(ByRef ComboboxColumn As SAPbouiCOM.Column, _
                                           ByVal Query As String)
        ValidValues_Fill(ComboboxColumn.ValidValues, Query)
    End Sub

    Public Sub Combobox_Fill_UDF_Values(ByRef form As SAPbouiCOM.Form, _
                                        ByVal comboboxUID As String, _
                                        ByVal tableName As String, ByVal fieldName As String)
        ' Reads the defined values of a user field from the cufd and UFD1 tables, joined on
        ' FieldID and TableID, with FldValue as the value and Descr as the description. Nothing
        ' becomes an empty string, and single quotes are doubled before the names are put into the
        ' SQL text.
        Dim query As String = String.Format("select t1.FldValue, t1.Descr from cufd t0 inner join UFD1 t1 on t1.FieldID=t0.FieldID and t1.TableID = t0.TableID where t0.TableID = '{0}' and t0.AliasID = '{1}'", If(tableName, String.Empty).Replace("'", "''"), If(fieldName, String.Empty).Replace("'", "''"))
        Combobox_Fill(form, comboboxUID, query)
    End Sub

    Public Sub Combobox_Fill_UDF_Values(ByRef grid As SAPbouiCOM.Grid, _
                                        ByVal columnUID As String, _
                                        ByVal tableName As String, ByVal fieldName As String)

        ' In this grid overload, a leading "u_" in any case is removed first, so "U_Status" goes
        ' into the AliasID filter as "Status". The form overload above passes fieldName unchanged.
        If fieldName.ToLower().StartsWith("u_") Then
            fieldName = fieldName.Substring(2)
        End If

        Dim query As String = String.Format("select t1.FldValue, t1.Descr from cufd t0 inner join UFD1 t1 on t1.FieldID=t0.FieldID and t1.TableID = t0.TableID where t0.TableID = '{0}' and t0.AliasID = '{1}'", If(tableName, String.Empty).Replace("'", "''"), fieldName.Replace("'", "''"))
        Combobox_Fill(grid, columnUID, query)
    End Sub

    Public Sub Combobox_Add(ByRef grid As SAPbouiCOM.Grid, ByVal columnUID As String, ByVal value As String, ByVal description As String)
        Dim CB As SAPbouiCOM.ComboBoxColumn = grid.Columns.Item(columnUID)
        ' Adds a single pair through the array overload of ValidValues_Fill, so existing entries
        ' stay in place.
        ValidValues_Fill(CB.ValidValues, New String() {value}, New String() {description})
    End Sub

    Public Sub Combobox_Add(ByRef form As SAPbouiCOM.Form, ByVal matrixUID As String, ByVal columnUID As String, ByVal value As String, ByVal description As String)
        Dim VV As SAPbouiCOM.ValidValues = CType(form.Items.Item(matrixUID).Specific, SAPbouiCOM.Matrix).Columns.Item(columnUID).ValidValues
        ' The matrix overload calls Add directly instead of going through ValidValues_Fill. The
        ' result is the same single appended pair.
        VV.Add(value, description)
    End Sub

    Public Sub Combobox_Add(ByRef form As SAPbouiCOM.Form, _
                                              ByVal comboboxUID As String, _
                                              ByVal value As String, _
                                              ByVal description As String)

        Dim combo As SAPbouiCOM.ComboBox = form.Items.Item(comboboxUID).Specific
        ValidValues_Fill(combo.ValidValues, New String() {value}, New String() {description})
    End Sub

    Public Sub Combobox_Add(ByRef combobox As SAPbouiCOM.ComboBox, _
                                      ByVal value As String, _
                                      ByVal description As String)
        ValidValues_Fill(combobox.ValidValues, New String() {value}, New String() {description})
    End Sub

    Public Sub Combobox_Add(ByRef comboboxColumn As SAPbouiCOM.ComboBoxColumn, _
                                                            ByVal value As String, _
                                                            ByVal description As String)
        ValidValues_Fill(comboboxColumn.ValidValues, New String() {value}, New String() {description})
    End Sub

    Public Sub Combobox_Add(ByRef column As SAPbouiCOM.Column, _
                      ByVal value As String, _
                      ByVal description As String)
        ValidValues_Fill(column.ValidValues, New String() {value}, New String() {description})
    End Sub
#End Region

#Region "Combobox get selected value"

    Public Function Combo_Get_Selected_Description(ByRef Form As SAPbouiCOM.Form, _
                                                       ByVal ComboBoxUID As String) As String
        Dim Combo As SAPbouiCOM.ComboBox = Form.Items.Item(ComboBoxUID).Specific
        ' Returns Nothing when no entry is selected, instead of reading Description from an empty
        ' selection.
        If Combo.Selected Is Nothing Then Return Nothing
        Return Combo.Selected.Description
    End Function

    Public Function Combo_Get_Selected_Value(ByRef Form As SAPbouiCOM.Form, _
                                                ByVal ComboBoxUID As String) As String
        Dim Combo As SAPbouiCOM.ComboBox = Form.Items.Item(ComboBoxUID).Specific
        If Combo.Selected Is Nothing Then Return Nothing
        Return Combo.Selected.Value
    End Function

#End Region

#Region "ValidValues Fill, clear"

    ''' <summary>
    ''' Descriptions is read by the same index as Values, so when it is given it must be at least as
    ''' long as Values. When it is omitted, each value gets an empty description.
    ''' </summary>
    Public Sub ValidValues_Fill(ByRef VV As SAPbouiCOM.ValidValues, _
                                ByRef Values As String(), _
                                Optional ByRef Descriptions As String() = Nothing)

        For i = 0 To Values.Length - 1
            Dim Description As String = ""
            If Not Descriptions Is Nothing Then Description = Descriptions(i)
            VV.Add(Values(i), Description)
        Next

    End Sub

    Public Sub ValidValues_Fill(ByRef VV As SAPbouiCOM.ValidValues, _
                                ByRef Values As String(,))

        ' Values is N×2: index 0 holds the value and index 1 holds the description. For example,
        ' {{"O","Open"},{"C","Closed"}} adds two entries in array order.
        For i = 0 To Values.GetLength(0) - 1
            Dim Value As String = Values(i, 0)
            Dim Description As String = Values(i, 1)
            VV.Add(Value, Description)
        Next

    End Sub

    Public Sub ValidValues_Fill(ByRef combobox As SAPbouiCOM.ComboBox, _
                                ByRef values As String(), _
                                Optional ByRef descriptions As String() = Nothing)
        ValidValues_Fill(combobox.ValidValues, values, descriptions)
    End Sub

    Public Sub ValidValues_Fill(ByRef gridColumn As SAPbouiCOM.GridColumn, _
                                                ByRef values As String(), _
                                                Optional ByRef descriptions As String() = Nothing)
        Dim combo As SAPbouiCOM.ComboBoxColumn = gridColumn
        ValidValues_Fill(combo.ValidValues, values, descriptions)
    End Sub

    Public Sub ValidValues_Fill(ByRef VV As SAPbouiCOM.ValidValues, _
    ByRef Hash As System.Collections.Hashtable)

        ' Hashtable enumeration order is not defined, so the order of the entries can differ from
        ' the order in which they were inserted. Each description is the item's ToString.
        For Each Value As String In Hash.Keys
            Dim Description As String = Hash.Item(Value).ToString
            VV.Add(Value, Description)
        Next
    End Sub

    Public Sub ValidValues_Fill(ByRef VV As SAPbouiCOM.ValidValues, _
                                ByRef dictionary As dictionary(Of String, String))

        For Each Value As String In dictionary.Keys
            Dim Description As String = dictionary.Item(Value)
            VV.Add(Value, Description)
        Next
    End Sub

    ''' <summary>
    ''' SortedList keys are enumerated in sorted key order, so the resulting list follows that
    ''' order.
    ''' </summary>
    Public Sub ValidValues_Fill(ByRef VV As SAPbouiCOM.ValidValues, _
                                ByRef sortedList As SortedList, optional keyIsValue as Boolean = true)

        If keyIsValue

            For Each Value As String In sortedList.Keys
                Dim Description As String = sortedList.Item(Value).ToString
                VV.Add(Value, Description)
            Next
        Else

            ' When keyIsValue is false, the roles are swapped. The entry {"Open" → "O"} adds value
            ' "O" with description "Open", and the list is then ordered by description.
            For Each Key As String In sortedList.Keys
                Dim Value As String = sortedList.Item(Key).ToString
                VV.Add(Value, Key)
            Next
        End If
    End Sub

    Public Sub ValidValues_Fill(ByRef VV As SAPbouiCOM.ValidValues, _
                                ByVal Query As String, _
                                Optional ByRef VV2 As SAPbouiCOM.ValidValues = Nothing)
        ' Result column 0 supplies values and column 1 supplies descriptions. A query with fewer
        ' than two columns would fail on the second lookup.
        Dim Results As New queryResults(Query)
        For index As Integer = 0 To Results.totalRows - 1
            Dim valueObject As Object = Results.value(0, index)
            Dim descriptionObject As Object = Results.value(1, index)

            Dim Value As String = Nothing
            Dim Description As String = Nothing
            Dim SmallDescription As String

            ' Null cells stay Nothing instead of becoming empty strings, and are passed to Add
            ' unchanged.
            If valueObject IsNot Nothing Then Value = valueObject.ToString()
            If descriptionObject IsNot Nothing Then Description = descriptionObject.ToString

            SmallDescription = Description

            ' Descriptions longer than 50 characters are cut to their first 50. For example, a
            ' 60-character text keeps characters 0–49, while a 50-character text or Nothing is
            ' kept unchanged.
            If (SmallDescription Is Nothing) OrElse (SmallDescription.Length <= 50) Then
                SmallDescription = Description
            Else
                SmallDescription = SmallDescription.Substring(0, 50)
            End If
            VV.Add(Value, SmallDescription)
            ' The same truncated pair goes to VV2, so both collections end up with identical
            ' entries.
            If VV2 IsNot Nothing Then VV2.Add(Value, SmallDescription)
        Next

    End Sub

    Public Sub ValidValues_Clear(ByRef VV As SAPbouiCOM.ValidValues)
        ' The count is taken before the loop because Count drops after each removal. Removing
        ' index 0 each time means the indexes that shift down never skip an entry.
        Dim oldItemsCount As Integer = VV.Count
        For j = 1 To oldItemsCount
            ' A failing removal is ignored and the loop goes on to the next attempt, so no
            ' exception leaves this method.
            Try
                VV.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
            Catch ex As Exception
                'Do nothing
            End Try
        Next
    End Sub

    Public Sub ValidValues_Clear(ByRef comboBox As SAPbouiCOM.ComboBox)
        ValidValues_Clear(comboBox.ValidValues)
    End Sub

#End Region

#Region "UDOs"

    Public Sub UDO_Open_Default_Form(ByVal UDO_Code As String)
        Dim UDO_MenuUID As String = Nothing
        Dim UDO_MenuTitle As String = Nothing
        Dim StringSeparator As String() = New String() {" - "}
        ' Submenu captions under menu "47616" are expected in the form "Code - Title". They are
        ' split at the first " - " only, so "MYUDO - My - Object" gives the code "MYUDO" and the
        ' title "My - Object".
        With app.Menus.Item("47616").SubMenus
            For i = 0 To .Count - 1
                Dim MenuName As String() = .Item(i).String.Split(StringSeparator, 2, StringSplitOptions.None)
                If MenuName.Length = 2 Then
                    ' The comparison is exact, including case, and the first matching submenu
                    ' wins.
                    If MenuName(0) = UDO_Code Then
                        UDO_MenuUID = .Item(i).UID
                        UDO_MenuTitle = MenuName(1)
                        Exit For
                    End If
                End If
            Next
        End With
        If UDO_MenuUID Is Nothing Then
            ' When no caption matches, nothing is opened and MsgInfo shows the resource message
            ' together with the requested code.
            MsgInfo(My.Resources.exUDONotFound, UDO_Code)
        Else
            app.ActivateMenuItem(UDO_MenuUID)
            ' This relies on the form opened by ActivateMenuItem being the active form. The title
            ' is then replaced with the text after the separator.
            app.Forms.ActiveForm.Title = UDO_MenuTitle
        End If
    End Sub

#End Region

End Module
