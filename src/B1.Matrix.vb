' Provides helpers for SAP Business One UI matrices and grids: row search by up to three column
' values, column totals, duplicate-row detection, bulk sort toggling, selection counting and
' listing, row clearing, combo valid-value filling and cell reading. Search and cell reads go
' through each cell's live Specific control, while the total and duplicate checks walk an XML
' snapshot from SerializeAsXML. The price-and-currency reader builds on the cell reader, and the
' sortable overloads funnel from form to item to grid or matrix.
Imports System.Xml

Partial Public Module B1
	''' <summary>
	''' Returns the first 1-based row where Column equals Value and, when given, Column2 equals
	''' Value2 and Column3 equals Value3, or -1 if no row qualifies. Edit and linked-button cells
	''' compare their untrimmed text exactly; combo cells compare the selected value. Only the first
	''' column must positively match: a second or third column of another control type, or a combo
	''' with nothing selected, does not reject the row.
	''' </summary>
	Public Function Matrix_Search(ByRef Matrix As SAPbouiCOM.Matrix, ByVal Column As Object, ByVal Value As String, Optional ByVal Column2 As Object = Nothing, Optional ByVal Value2 As String = Nothing, Optional ByVal Column3 As Object = Nothing, Optional ByVal Value3 As String = Nothing, Optional ByVal Line_To_Skip As String = Nothing) As Integer
		Dim i As Integer
		For i = 1 To Matrix.RowCount
			If Not Line_To_Skip Is Nothing Then
				' Line_To_Skip is converted with CInt on every row, so "3" excludes row 3 from
				' matching, and non-numeric text throws.
				If i = CInt(Line_To_Skip) Then GoTo NextRow
			End If

			Dim found As Boolean = False

			' The control type is read per row, so an edit-style column and a combo column share
			' the same loop.
			Dim Control_Type As SAPbouiCOM.BoFormItemTypes = Matrix.Columns.Item(Column).Type
			Dim Edit As SAPbouiCOM.EditText
			Dim Combo As SAPbouiCOM.ComboBox
			If Control_Type = SAPbouiCOM.BoFormItemTypes.it_EDIT Or _
			  Control_Type = SAPbouiCOM.BoFormItemTypes.it_LINKED_BUTTON Then
				Edit = Matrix.Columns.Item(Column).Cells.Item(i).Specific
				If Edit.Value = Value Then
					found = True
				End If
			ElseIf Control_Type = SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX Then
				Combo = Matrix.Columns.Item(Column).Cells.Item(i).Specific
				If Not Combo.Selected Is Nothing Then
					If Combo.Selected.Value = Value.ToString Then
						found = True
					End If
				End If
			End If

			' The second and third criteria run only after the first matched, and they can only
			' clear found, never set it.
			If found And Not Column2 Is Nothing Then
				Dim Control_Type2 As SAPbouiCOM.BoFormItemTypes = Matrix.Columns.Item(Column2).Type
				Dim Edit2 As SAPbouiCOM.EditText
				Dim Combo2 As SAPbouiCOM.ComboBox
				If Control_Type2 = SAPbouiCOM.BoFormItemTypes.it_EDIT Or _
				  Control_Type2 = SAPbouiCOM.BoFormItemTypes.it_LINKED_BUTTON Then
					Edit2 = Matrix.Columns.Item(Column2).Cells.Item(i).Specific
					If Edit2.Value <> Value2 Then
						found = False
					End If
				ElseIf Control_Type2 = SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX Then
					Combo2 = Matrix.Columns.Item(Column2).Cells.Item(i).Specific
					If Not Combo2.Selected Is Nothing Then
						If Combo2.Selected.Value <> Value2.ToString Then
							found = False
						End If
					End If
				End If
			End If

			If found And Not Column3 Is Nothing Then
				Dim Control_Type3 As SAPbouiCOM.BoFormItemTypes = Matrix.Columns.Item(Column3).Type
				Dim Edit3 As SAPbouiCOM.EditText
				Dim Combo3 As SAPbouiCOM.ComboBox
				If Control_Type3 = SAPbouiCOM.BoFormItemTypes.it_EDIT Or _
				  Control_Type3 = SAPbouiCOM.BoFormItemTypes.it_LINKED_BUTTON Then
					Edit3 = Matrix.Columns.Item(Column3).Cells.Item(i).Specific
					If Edit3.Value <> Value3 Then
						found = False
					End If
				ElseIf Control_Type3 = SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX Then
					Combo3 = Matrix.Columns.Item(Column3).Cells.Item(i).Specific
					If Not Combo3.Selected Is Nothing Then
						If Combo3.Selected.Value <> Value3.ToString Then
							found = False
						End If
					End If
				End If
			End If
			If found Then Return i
NextRow:
		Next

		Return -1
	End Function

	''' <summary>
	''' Numeric variant of the search: edit cells are converted with CDbl and compared to Value,
	''' while combo cells compare their selected value with Value.ToString, so 5.0 matches a combo
	''' value of "5". The second and third criteria remain text comparisons, exactly as in the
	''' string overload.
	''' </summary>
	Public Function Matrix_Search(ByRef Matrix As SAPbouiCOM.Matrix, ByVal Column As Object, ByVal Value As Double, Optional ByVal Column2 As Object = Nothing, Optional ByVal Value2 As String = Nothing, Optional ByVal Column3 As Object = Nothing, Optional ByVal Value3 As String = Nothing, Optional ByVal Line_To_Skip As String = Nothing) As Integer
		Dim i As Integer
		For i = 1 To Matrix.RowCount
			If Not Line_To_Skip Is Nothing Then
				If i = CInt(Line_To_Skip) Then GoTo NextRow
			End If

			Dim found As Boolean = False

			Dim Control_Type As SAPbouiCOM.BoFormItemTypes = Matrix.Columns.Item(Column).Type
			Dim Edit As SAPbouiCOM.EditText
			Dim Combo As SAPbouiCOM.ComboBox
			If Control_Type = SAPbouiCOM.BoFormItemTypes.it_EDIT Or _
			  Control_Type = SAPbouiCOM.BoFormItemTypes.it_LINKED_BUTTON Then
				Edit = Matrix.Columns.Item(Column).Cells.Item(i).Specific
				' AndAlso keeps empty cells from reaching CDbl; non-empty, non-numeric text still
				' throws here.
				If Edit.Value <> "" AndAlso CDbl(Edit.Value) = Value Then
					found = True
				End If
			ElseIf Control_Type = SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX Then
				Combo = Matrix.Columns.Item(Column).Cells.Item(i).Specific
				If Not Combo.Selected Is Nothing Then
					If Combo.Selected.Value = Value.ToString Then
						found = True
					End If
				End If
			End If

			If found And Not Column2 Is Nothing Then
				Dim Control_Type2 As SAPbouiCOM.BoFormItemTypes = Matrix.Columns.Item(Column2).Type
				Dim Edit2 As SAPbouiCOM.EditText
				Dim Combo2 As SAPbouiCOM.ComboBox
				If Control_Type2 = SAPbouiCOM.BoFormItemTypes.it_EDIT Or _
				  Control_Type2 = SAPbouiCOM.BoFormItemTypes.it_LINKED_BUTTON Then
					Edit2 = Matrix.Columns.Item(Column2).Cells.Item(i).Specific
					If Edit2.Value <> Value2 Then
						found = False
					End If
				ElseIf Control_Type2 = SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX Then
					Combo2 = Matrix.Columns.Item(Column2).Cells.Item(i).Specific
					If Not Combo2.Selected Is Nothing Then
						If Combo2.Selected.Value <> Value2.ToString Then
							found = False
						End If
					End If
				End If
			End If

			If found And Not Column3 Is Nothing Then
				Dim Control_Type3 As SAPbouiCOM.BoFormItemTypes = Matrix.Columns.Item(Column3).Type
				Dim Edit3 As SAPbouiCOM.EditText
				Dim Combo3 As SAPbouiCOM.ComboBox
				If Control_Type3 = SAPbouiCOM.BoFormItemTypes.it_EDIT Or _
				  Control_Type3 = SAPbouiCOM.BoFormItemTypes.it_LINKED_BUTTON Then
					Edit3 = Matrix.Columns.Item(Column3).Cells.Item(i).Specific
					If Edit3.Value <> Value3 Then
						found = False
					End If
				ElseIf Control_Type3 = SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX Then
					Combo3 = Matrix.Columns.Item(Column3).Cells.Item(i).Specific
					If Not Combo3.Selected Is Nothing Then
						If Combo3.Selected.Value <> Value3.ToString Then
							found = False
						End If
					End If
				End If
			End If
			If found Then Return i
NextRow:
		Next

		Return -1
	End Function

	''' <summary>
	''' Totals one column across all rows of the serialized matrix, matching each cell's ID against
	''' Column.ToString. Cells that Double.TryParse rejects are ignored, so "10", "" and "2.5" sum
	''' to 12.5 when the current culture reads a dot as the decimal separator.
	''' </summary>
	Public Function Matrix_Sum_Column(ByRef Matrix As SAPbouiCOM.Matrix, ByVal Column As Object) As Double
		Dim XmlFromMatrix As String = Matrix.SerializeAsXML(SAPbouiCOM.BoMatrixXmlSelect.mxs_All)
		Dim Document As XmlDocument = New XmlDocument
		Document.LoadXml(XmlFromMatrix)

		Dim Total As Double = 0
		For Each Row As XmlNode In Document.SelectSingleNode("Matrix/Rows").ChildNodes
			For Each Cell As XmlNode In Row.SelectSingleNode("Columns").ChildNodes
				Dim ID As String = Cell.SelectSingleNode("ID").InnerText
				Dim Value As String = Cell.SelectSingleNode("Value").InnerText
				If ID = Column.ToString Then
					Dim Number As Double
					' Skipping here leaves Total unchanged for blank or textual cells instead of
					' throwing.
					If Not Double.TryParse(Value, Number) Then GoTo NextIteration
					Total += Number
NextIteration:
				End If
			Next
		Next

		Return Total
	End Function

	''' <summary>
	''' Compares each row with every earlier row on the listed Columns only. On the first match,
	''' DuplicateRows is resized to two entries, the earlier and the current 1-based row, and True
	''' is returned; otherwise it returns False and DuplicateRows is left as passed. With an empty
	''' Columns array, rows 1 and 2 always match.
	''' </summary>
	Public Function Matrix_GetFirstDuplicateRows(ByRef Matrix As SAPbouiCOM.Matrix, ByRef Columns() As String, ByRef DuplicateRows() As Integer) As Boolean
		Dim XmlFromMatrix As String = Matrix.SerializeAsXML(SAPbouiCOM.BoMatrixXmlSelect.mxs_All)
		Dim Document As XmlDocument = New XmlDocument
		Document.LoadXml(XmlFromMatrix)

		' Cache maps row index to that row's column-to-value table. Any row that matched an
		' earlier one would already have returned, so the cached rows stay pairwise distinct on
		' Columns, and at most one of them can match a new row.
		Dim Cache As Hashtable = New Hashtable

		Dim Row_Index As Integer = 1
		For Each Table_Row As XmlNode In Document.SelectSingleNode("Matrix/Rows").ChildNodes
			Dim Row As Hashtable = New Hashtable
			For Each Cell As XmlNode In Table_Row.SelectSingleNode("Columns").ChildNodes
				Dim Column As String = Cell.SelectSingleNode("ID").InnerText
				Dim Value As String = Cell.SelectSingleNode("Value").InnerText
				' Hashtable.Add throws if one row repeats a column ID.
				Row.Add(Column, Value)
			Next

			Dim Duplicate_Row_Index As Integer = -1
			For Each Index As Integer In Cache.Keys
				Dim Duplicate As Boolean = True
				For Each ColumnName As String In Columns
					' A column missing from a row reads as Nothing, and CStr turns it into "", so
					' two rows both lacking the column compare equal.
					If CStr(Row(ColumnName)) <> CStr(CType(Cache(Index), Hashtable)(ColumnName)) Then
						Duplicate = False
						Exit For
					End If
				Next

				If Duplicate Then
					Duplicate_Row_Index = Index
					Exit For
				End If
			Next
			If Duplicate_Row_Index > -1 Then
				Array.Resize(DuplicateRows, 2)
				DuplicateRows(0) = Duplicate_Row_Index
				DuplicateRows(1) = Row_Index
				Return True
			Else
				Cache.Add(Row_Index, Row)
			End If
			Row_Index += 1
		Next

		Return False
	End Function

	''' <summary>
	''' Looks up the item by UID and delegates to the Item overload, which decides between grid and
	''' matrix.
	''' </summary>
	Public Sub Make_All_Columns_Sortable(ByRef form As SAPbouiCOM.Form, ByVal itemUID As String, Optional ByVal sortable As Boolean = True)
		Dim Item As SAPbouiCOM.Item = form.Items.Item(itemUID)
		Make_All_Columns_Sortable(Item, sortable)
	End Sub

	Public Sub Make_All_Columns_Sortable(ByRef grid As SAPbouiCOM.Grid, Optional ByVal sortable As Boolean = True)
		' Columns are addressed here by zero-based index.
		For Index As Integer = 0 To grid.Columns.Count - 1
			grid.Columns.Item(Index).TitleObject.Sortable = sortable
		Next
	End Sub

	Public Sub Make_All_Columns_Sortable(ByRef matrix As SAPbouiCOM.Matrix, Optional ByVal sortable As Boolean = True)
		For Index As Integer = 0 To matrix.Columns.Count - 1
			matrix.Columns.Item(Index).TitleObject.Sortable = sortable
		Next
	End Sub

	''' <summary>
	''' Items that are neither a grid nor a matrix are left unchanged, without an error.
	''' </summary>
	Public Sub Make_All_Columns_Sortable(ByRef item As SAPbouiCOM.Item, Optional ByVal sortable As Boolean = True)
		If TypeOf item.Specific Is SAPbouiCOM.Grid Then
			Dim grid As SAPbouiCOM.Grid = item.Specific
			Make_All_Columns_Sortable(grid, sortable)
		ElseIf TypeOf item.Specific Is SAPbouiCOM.Matrix Then
			Dim matrix As SAPbouiCOM.Matrix = item.Specific
			Make_All_Columns_Sortable(matrix, sortable)
		End If
	End Sub

	''' <summary>
	''' GetNextSelectedRow is called first without an argument, then with the previous result, until
	''' it returns -1; each step counts one selected row.
	''' </summary>
	Public Function Matrix_Get_Selected_Rows_Count(ByRef Matrix As SAPbouiCOM.Matrix) As Integer
		Dim SelectedRow As Integer = Matrix.GetNextSelectedRow
		Dim Count As Integer = 0
		While SelectedRow > -1
			Count += 1
			SelectedRow = Matrix.GetNextSelectedRow(SelectedRow)
		End While

		Return Count
	End Function

	''' <summary>
	''' Always deletes row 1; each deletion shifts the remaining rows up, so the loop ends when
	''' RowCount reaches 0. An empty matrix is a no-op.
	''' </summary>
	Public Sub Matrix_Remove_All_Rows(ByRef Matrix As SAPbouiCOM.Matrix)
		While Matrix.RowCount > 0
			Matrix.DeleteRow(1)
		End While
	End Sub

	''' <summary>
	''' Collects the row numbers in the order GetNextSelectedRow yields them, using the same
	''' -1-terminated walk as the counter above.
	''' </summary>
	Public Function Matrix_Get_Selected_Rows(ByRef Matrix As SAPbouiCOM.Matrix) As ArrayList
		Dim Rows As ArrayList = New ArrayList

		Dim SelectedRow As Integer = Matrix.GetNextSelectedRow
		While SelectedRow > -1
			Rows.Add(SelectedRow)
			SelectedRow = Matrix.GetNextSelectedRow(SelectedRow)
		End While

		Return Rows
	End Function

	''' <summary>
	''' Fills a matrix column's valid values from the user-defined field definitions (CUFD/UFD1) for
	''' the column's bound table and alias, ordered by description. The alias loses its first two
	''' characters, so "U_Color" becomes "Color". An alias shorter than two characters makes
	''' Substring throw.
	''' </summary>
	Public Sub MatrixColumn_Fill_ValidValues(ByRef Company As SAPbobsCOM.Company, ByRef Column As SAPbouiCOM.Column)
		Dim Recordset As SAPbobsCOM.Recordset = Nothing
		Try
			Recordset = Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

			Dim TableName As String = Column.DataBind.TableName
			Dim FieldName As String = Column.DataBind.Alias.Substring(2)
			Dim Query As String
			' Single quotes in both names are doubled before they are placed inside the N'...'
			' literals.
			Query = String.Format("Select T1.FldValue, T1.Descr From CUFD T0 Inner Join UFD1 T1 on T0.FieldID = T1.FieldID and T1.TableID = T0.TableID Where T0.TableID = N'{0}' and T0.AliasID = N'{1}' Order by 2 ", TableName.Replace("'", "''"), FieldName.Replace("'", "''"))
			Recordset.DoQuery(Query)

			ValidValues_Fill(Column.ValidValues, Query, Nothing)
		Finally
			' Runs even if the query or the fill throws, so the recordset is always released.
			releaseBusinessObject(Recordset)
		End Try
	End Sub

	''' <summary>
	''' Returns trimmed text for edit and linked-button cells, "Y" or "N" for check boxes, and the
	''' trimmed selected value for combos. A combo with no selection returns Nothing through the
	''' preset function result. Any other column type throws.
	''' </summary>
	Public Function Matrix_Get_Cell_Value(ByRef matrix As SAPbouiCOM.Matrix, ByVal row As Integer, ByVal column As Object) As String
		Matrix_Get_Cell_Value = Nothing

		Select Case matrix.Columns.Item(column).Type
			Case SAPbouiCOM.BoFormItemTypes.it_EDIT, SAPbouiCOM.BoFormItemTypes.it_LINKED_BUTTON
				Dim cell As SAPbouiCOM.EditText = matrix.GetCellSpecific(column, row)
				Return cell.Value.Trim
			Case SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX
				Dim cell As SAPbouiCOM.CheckBox = matrix.GetCellSpecific(column, row)
				Return IIf(cell.Checked, "Y", "N").ToString
			Case SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX
				Dim cell As SAPbouiCOM.ComboBox = matrix.GetCellSpecific(column, row)
				If Not cell.Selected Is Nothing Then Return cell.Selected.Value.Trim
			Case Else
				Throw New Exception(String.Format("Unimplemented column type {0} in Matrix_Get_Cell_Value()", matrix.Columns.Item(column).Type))
		End Select
	End Function

	''' <summary>
	''' Reads a cell holding exactly two space-separated tokens, in either order: "12.5 EUR" and
	''' "EUR 12.5" both yield 12.5 and "EUR". An empty cell, a single token or a double space (three
	''' parts) gives 0 and "".
	''' </summary>
	Public Sub Matrix_Get_Cell_Price_And_Currency(ByRef matrix As SAPbouiCOM.Matrix, ByVal row As Integer, ByVal column As Object, ByRef price As Double, ByRef currency As String)
		Dim value As String = Trim(Matrix_Get_Cell_Value(matrix, row, column))

		If value Is Nothing OrElse value = "" OrElse value.Split(" ").Length <> 2 Then
			price = 0
			currency = ""
		Else
			Dim pricetext As String = value.Split(" ")(0)
			Dim currencytext As String = value.Split(" ")(1)
			currency = value.Split(" ")(1)
			' If both tokens are numeric, the first one wins, so "1 2" gives price 1 and currency
			' "2".
			If Double.TryParse(pricetext, price) Then
				currency = currencytext
			ElseIf Double.TryParse(currencytext, price) Then
				currency = pricetext
			Else
				' When neither token parses, TryParse has already set price to 0, and currency
				' still holds the second token from the assignment above.
				Throw New Exception(String.Format(My.Resources.exInvalidPriceAtRow, value, row))
			End If
		End If
	End Sub

End Module
