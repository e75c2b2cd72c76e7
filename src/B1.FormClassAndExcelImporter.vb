Imports System.Xml

Partial Public Module B1

    Partial Public Class formClass

        ''' <summary>
        ''' sets the value of a certain item in the form.
        ''' doesn't work on items with UserDataSources (EditText, ComboBox, Matrix, etc.)
        ''' </summary>
        ''' <param name="itemUID">UID on the item that needs to be set</param>
        ''' <param name="value">the desired value.
        ''' For CheckBox, value = "Y" means checked, anything else means unchecked </param>
        ''' <remarks></remarks>
        Public Sub setItemValue(itemUID As String, value As String)
            Dim item As SAPbouiCOM.Item

            item = _form.Items.Item(itemUID)
            Select Case item.Type
                Case SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX
                    Dim checkbox As SAPbouiCOM.CheckBox = item.Specific
                    ' Only an exact "Y" checks the box, so "y", "YES" or an empty string all
                    ' uncheck it.
                    checkbox.Checked = (value = "Y")

                Case SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX
                    Dim combo As SAPbouiCOM.ComboBox = item.Specific
                    combo.Select(value)

                Case SAPbouiCOM.BoFormItemTypes.it_EDIT, SAPbouiCOM.BoFormItemTypes.it_EXTEDIT
                    Dim editText As SAPbouiCOM.EditText = item.Specific
                    editText.Value = value

                Case Else
                    ' Any other item type, such as static text or a button, is rejected rather
                    ' than silently ignored.
                    Throw New Exception(String.Format("Unsupported item {0}, of type {1}", itemUID, item.Type.ToString))
            End Select
        End Sub

        Public Function getUdsValue(userDataSourceUID As String) As String
            Return _form.DataSources.UserDataSources.Item(userDataSourceUID).ValueEx
        End Function

        Public Sub setUdsValue(userDataSourceUID As String, value As String)
            _form.DataSources.UserDataSources.Item(userDataSourceUID).ValueEx = value
        End Sub

        Public ReadOnly Property type() As String
            Get
                Return _form.TypeEx
            End Get
        End Property

        Public Function itemExists(itemUniqueId As String) As Boolean
            Try
                Dim item As SAPbouiCOM.Item
                ' An unknown UID makes Items.Item throw, and any exception is taken to mean the
                ' item does not exist.
                item = _form.Items.Item(itemUniqueId)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

    End Class

    Public Class matrixRow
    End Class

    Public Class matrix
        Private _formObj As SAPbouiCOM.Form
        Private _matObj As SAPbouiCOM.Matrix
        Private _matItem As SAPbouiCOM.Item
        Private _matUID As String
        Private _rowCount As Integer = -1

        Private Class rowData
            Inherits Dictionary(Of String, String) 'every row is a Dictionary, which contains: Key = Column ID, Value = Value of the cell
        End Class

        Private Class matrixDataClass
            Inherits Dictionary(Of Integer, rowData)
        End Class

        Private _matrixData As matrixDataClass = Nothing

        Default Public ReadOnly Property row(ByVal index As Integer) As Dictionary(Of String, String)
            Get
                ' Cell data is loaded lazily on first access and then kept as a snapshot. Later
                ' changes on screen are not seen until reloadDataFromSBO is called.
                If _matrixData Is Nothing Then
                    loadMatrixHash()
                End If

                If index < 1 Then
                    throwException(String.Format("index {0} is invalid, must be at least 1", index))
                End If

                ' This check runs after loading, so _rowCount reflects the current screen row
                ' count even on the first call.
                If index > _rowCount Then
                    throwException(String.Format("index {0} is invalid, must be {1} or below", index, _rowCount))
                End If

                Return _matrixData.Item(index)
            End Get
        End Property

        ''' <summary>
        ''' gets a specific cell value in this matrix
        ''' </summary>
        ''' <param name="rowIndex">Row index (starting w/ 1)</param>
        ''' <param name="columnID">Column ID column, being read through XML, which is not the column alias</param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property cell(ByVal rowIndex As Integer, columnID As String) As String
            Get
                Dim row As Dictionary(Of String, String)

                ' The local variable is also named row, so Me.row is needed to reach the indexer
                ' property rather than the variable.
                row = Me.row(rowIndex)
                If Not row.ContainsKey(columnID) Then
                    throwException(String.Format("column {0} does not exist", columnID))
                End If
                Return row.Item(columnID)
            End Get
        End Property
        ''' <summary>
        ''' Number of rows in this matrix
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property rowCount() As Integer
            Get
                Return _rowCount
            End Get
        End Property

        ''' <summary>
        ''' Searches a cell whose value equals given value.  Returns -1 if not found. Returns 1 if found on first row.
        ''' </summary>
        ''' <param name="columnId">ID on the row (not alias)</param>
        ''' <param name="value"></param>
        ''' <returns>row number or -1 if not found</returns>
        ''' <remarks></remarks>
        Public Function searchRow(columnId As String, value As String, Optional startingRow As Integer = 1) As Integer
            Dim row As Integer

            ' When startingRow is above _rowCount the loop never runs and -1 is returned. The
            ' comparison is exact and case sensitive.
            For row = startingRow To _rowCount
                If cell(row, columnId) = value Then
                    Return row
                End If
            Next
            Return -1
        End Function

        Public Sub reloadDataFromSBO()
            loadMatrixHash()
        End Sub

        Private Sub loadMatrixHash()
            'Matrix XML: Matrix
            '    +-- Rows
            '           +-- Row (x)
            '                 +-- Columns
            '                        +-- Column (y)
            '                               +-- ID
            '                               +-- Value

            Dim rowIndex As Integer
            Dim matrixXML As String
            Dim xmlDoc As XmlDocument
            Dim rowData As rowData

            matrixXML = _matObj.SerializeAsXML(SAPbouiCOM.BoMatrixXmlSelect.mxs_All)
            xmlDoc = New XmlDocument()
            xmlDoc.LoadXml(matrixXML)

            _matrixData = New matrixDataClass()

            ' Rows are keyed from 1 so they match the 1-based index taken by row, cell and
            ' searchRow.
            rowIndex = 1
            'loop on ROWS
            For Each xmlRow As XmlNode In xmlDoc.SelectSingleNode("Matrix/Rows").ChildNodes
                rowData = New rowData()
                'For each ROW, loop on COLUMNS
                For Each xmlColumn As XmlNode In xmlRow.SelectSingleNode("Columns").ChildNodes
                    Dim columnID As String = xmlColumn.SelectSingleNode("ID").InnerText
                    Dim value As String = xmlColumn.SelectSingleNode("Value").InnerText
                    ' Dictionary.Add throws if a column ID appears twice in the same row.
                    rowData.Add(columnID, value)
                Next
                _matrixData.Add(rowIndex, rowData)
                rowIndex = rowIndex + 1
            Next

            ' The row count is re-read after every reload so the bounds checks in the row property
            ' match the freshly loaded snapshot.
            _rowCount = _matObj.RowCount 'for performance, save the # of rows
        End Sub

        Private Sub throwException(Messages As String)
            Throw New Exception(
                    String.Format(
                        "Problem with matrix {0} on form {1} (type {2}):{3}{4}",
                        _matUID, _formObj.UniqueID, _formObj.TypeEx, vbCrLf, Messages))
        End Sub

        Public Sub New(ByRef form As SAPbouiCOM.Form, matrixUID As String)
            _formObj = form
            _matItem = form.Items.Item(matrixUID)
            _matObj = _matItem.Specific

            _matUID = matrixUID

            ' Only the row count is read here; cell values wait until the first row or cell
            ' access.
            _rowCount = _matObj.RowCount 'for performance, save the # of rows
        End Sub
    End Class

    ''' <summary>
    ''' Data binding of a form in SAP. Allows to manage UserDataSources and DataSources
    ''' </summary>
    ''' <remarks></remarks>
    Public Class dataBinding

        ''' <summary>
        ''' indicates whether the UDS/DuS is used to display Alias or not. If false, just ignore this
        ''' </summary>
        ''' <remarks></remarks>
        Public isBound As Boolean

        ''' <summary>
        ''' if isBound = true, this indicates the name of the Alias used by the UDS/DuS
        ''' </summary>
        ''' <remarks></remarks>
        Public boundAlias As String

        ''' <summary>
        ''' Sometimes there are multiple DataSources and each needs to point to a different table. Otherwise, use "" or just skip this
        ''' </summary>
        ''' <remarks></remarks>
        Public boundTable As String

    End Class

    Partial Public Class excelImporter

        'variables to be set from OUTSIDE the class
        Public TableName As String
        Public DocEntry As String = Nothing
        Public QueryToRunAfterImport As String = Nothing
        Public columnForUpdatingInsteadOfAdding As String = Nothing
        Public mainColumn As String = Nothing 'column used to link with other sources
        'set up "available columns" hash. "Key" should be UDF name. "Value" should be the USER FRIENDLY description 
        Public availableColumns As New availableColumnsClass
        Public automatedColumns As New automatedColumnsClass
        Public destinationFormUID As String
        Public destinationUniqueID As String
        'defaults are text strings separated by semi colons (;), and each piece cut by virgules (,)
        'example: U_Campo1,Valor;U_Campo2,Valor2
        Public defaultValues As String = Nothing
        ''' <summary>
        ''' The format is "Letter,Field;Letter,Field", giving one matrix row for each pair.
        ''' </summary>
        Public defaultRows As String = Nothing
        Public firstRowToRead As Integer = 1
        'used to ignore certain columns from Excel
        Private _ignoringColumns As String()
        Public Property ignoringColumns As String()
            Get
                Return _ignoringColumns
            End Get
            Set(value As String())
                If value Is Nothing Then
                    _ignoringColumns = Nothing
                Else
                    ' A copy is stored, so later changes to the caller's array do not change the
                    ' ignored columns.
                    _ignoringColumns = value.Clone
                End If
            End Set
        End Property

        Private _SQLtrusted As Boolean
        Private _SQLuser As String
        Private _SQLpassword As String
        Private _defaultDestinationType As DataDestinationType

        Private Shared _forms As New Hashtable 'index = formNum, value = ICFLImport

        Public Shared Sub listenToItemEvents(formUID As String, ByRef itemEvent As SAPbouiCOM.ItemEvent, ByRef bubbleEvent As Boolean)
            Dim ICFLImport As excelImporter = Nothing
            Dim form As SAPbouiCOM.Form
            Dim itemUID As String

            'Find instance of ICFLImport object
            For Each trackedFormUID As String In _forms.Keys
                If trackedFormUID = formUID Then
                    ICFLImport = _forms.Item(formUID)
                    Exit For
                End If
            Next

            'if the form isn't being tracked, exit sub
            If ICFLImport Is Nothing Then Return
            If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD Then _forms.Remove(formUID) : Return
            form = app.Forms.Item(formUID)

            ' Only after-action events are handled, and bubbleEvent is never changed, so no event
            ' is ever blocked.
            If itemEvent.BeforeAction Then Return
            itemUID = itemEvent.ItemUID

            Select Case itemUID
                Case "btnGo"
                    If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                        handle_btnGo_After(ICFLImport, form, itemEvent)
                    End If
                Case "btnBrowse"
                    If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                        handle_btnBrowse_After(form, itemEvent)
                    End If
                Case "matData"
                    If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_COMBO_SELECT Then
                        handle_matData_ComboAfter(form, itemEvent)
                    End If
                Case "2"
                    If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                        handle_2_After(form, itemEvent)
                    End If
            End Select
        End Sub

        Public Sub New(defaultDestinationType As IXLAREN.B1.DataDestinationType, Optional useTrustedConnection As Boolean = True, Optional SQLuser As String = "sa", Optional SQLpassowrd As String = Nothing)
            _SQLtrusted = useTrustedConnection
            _SQLuser = SQLuser
            _SQLpassword = SQLpassowrd
            _defaultDestinationType = defaultDestinationType
        End Sub

        Public Shared Function loadForm(ByRef excelImporterInstance As excelImporter) As SAPbouiCOM.Form
            Dim form As SAPbouiCOM.Form = Nothing
            Dim valValues As SAPbouiCOM.ValidValues
            Dim matrixData As SAPbouiCOM.Matrix
            Dim colData As String
            Dim asciiValue As Integer
            Dim dataParts As String()
            Dim cellData As String()
            Dim sFromTo As String
            Dim FontHeight As Integer
            Dim HeightAddition As Integer
            Dim LeftAddition As Integer

            Try
                ' The layout is chosen by the client font height: 10 or less, 11 to 12, or
                ' anything larger.
                If app.FontHeight <= 10 Then
                    form = form_loadFromXML(My.Resources.form_excelimport_10, Nothing, Nothing, Nothing, False)
                ElseIf app.FontHeight <= 12 Then
                    form = form_loadFromXML(My.Resources.form_excelimport_12, Nothing, Nothing, Nothing, False)
                Else
                    form = form_loadFromXML(My.Resources.form_excelimport_14, Nothing, Nothing, Nothing, False)
                End If
                ' The instance is registered under the form's UniqueID before anything else, so
                ' events from this form reach it. Hashtable.Add throws if that UID is already
                ' registered.
                _forms.Add(form.UniqueID, excelImporterInstance)
                Form_Start_Please_Wait_Message(form, Nothing)

                'set the initial values of the form
                form.DataSources.UserDataSources.Item("Close").ValueEx = "Y"
                ' firstRowToRead is an Integer and is converted to text when stored in the data
                ' source.
                form.DataSources.UserDataSources.Item("FirstRow").ValueEx = excelImporterInstance.firstRowToRead

                'update combobox
                Combobox_Add(form, "matData", "Field", "x", My.Resources.sIgnoreThisColumn)

                'populate combos with data coming from the input
                If excelImporterInstance._defaultDestinationType = IXLAREN.B1.DataDestinationType.tableInTheDataBase Then
                    form.DataSources.UserDataSources.Item("Table").ValueEx = excelImporterInstance.TableName
                    If excelImporterInstance.DocEntry IsNot Nothing Then
                        form.DataSources.UserDataSources.Item("DocEntry").ValueEx = excelImporterInstance.DocEntry
                        form.Items.Item("DocEntry").Visible = True
                        form.Items.Item("sDocEntry").Visible = True
                    End If
                    'populate with ALL fields on the table
                    sFromTo = "Select " & _
                               "Value = T0.column_name, " & _
                               "Description = Coalesce(T1.Descr, T0.column_name) " & _
                               "From            information_schema.columns T0 " & _
                               "Left Join  CUFD T1 on T1.TableID = '{0}' and 'U_' + T1.AliasID = T0.column_name " & _
                               "Where table_name = '{0}' " & _
                               "Order by T1.Descr "
                    ' Single quotes in the table name are doubled so it stays inside the SQL
                    ' literal, and a Nothing table name becomes an empty string. The query
                    ' supplies Value and Description, and user fields take their description from
                    ' CUFD, otherwise the column name is used.
                    Combobox_Fill(form, "matData", "Field", String.Format(sFromTo, If(excelImporterInstance.TableName, "").Replace("'", "''")))
                Else
                    'populate with the available columns
                    Combobox_Fill(form, "matData", "Field", excelImporterInstance.availableColumns.asArray)
                End If

                'add update checkbox
                If excelImporterInstance.columnForUpdatingInsteadOfAdding IsNot Nothing Then

                    FontHeight = IXLAREN.B1.app.FontHeight
                    ' The checkbox row height follows the font, so font height 12 gives 16. The
                    ' buttons and the wait label move down by the same amount so they stay below
                    ' the new checkbox.
                    HeightAddition = FontHeight + 4
                    LeftAddition = 400

                    'resize form
                    form.Height += HeightAddition 'resize window
                    With form.Items.Item("btnGo")
                        .Top += HeightAddition
                    End With
                    With form.Items.Item("lblPlsWait")
                        .Top += HeightAddition
                    End With
                    With form.Items.Item("2")
                        .Top += HeightAddition
                    End With

                    'add checkbox
                    Form_Add_CheckBox(
             form,
             "updateCol",
             form.Items.Item("Close").Left + form.Items.Item("Close").Width - LeftAddition,
             form.Items.Item("Close").Top + form.Items.Item("Close").Height + 1,
             LeftAddition,
             String.Format(My.Resources.btnUpdateRowOnFoundColumn, excelImporterInstance.availableColumns(excelImporterInstance.columnForUpdatingInsteadOfAdding).description),
             False,
             Nothing)
                    form.Items.Item("updateCol").Height = HeightAddition
                    ' The checkbox value is kept in the user data source "updateCol" rather than
                    ' in a table field.
                    DirectCast(form.Items.Item("updateCol").Specific, SAPbouiCOM.CheckBox).DataBind.SetBound(True, "", "updateCol")

                End If

                form.Visible = True

                'populate matrix
                matrixData = form.Items.Item("matData").Specific

                'add valid values to column A:Z
                valValues = matrixData.Columns.Item("Column").ValidValues
                ' The empty entry lets a row have no spreadsheet column. Only the letters A to Z
                ' are offered, so at most 26 columns can be chosen.
                valValues.Add("", "")
                For asciiValue = Asc("A") To Asc("Z")
                    valValues.Add(Chr(asciiValue).ToString, My.Resources.sColumn & " " & Chr(asciiValue).ToString)
                Next asciiValue

                'add the default values
                If excelImporterInstance.defaultRows <> "" Then
                    ' The format is "Letter,Field;Letter,Field". A piece without a comma makes
                    ' cellData(1) fail, and the Catch below reports that as a message.
                    dataParts = excelImporterInstance.defaultRows.Split(";"c)
                    For Each colData In dataParts
                        cellData = colData.Split(","c)
                        ' The Column and Field data sources are set before each AddRow so the new
                        ' row picks up these values.
                        form.DataSources.UserDataSources.Item("Column").ValueEx = cellData(0)
                        form.DataSources.UserDataSources.Item("Field").ValueEx = cellData(1)
                        matrixData.AddRow(1)
                    Next
                    ' A blank row is added after the defaults so the user has an empty line to
                    ' fill.
                    form.DataSources.UserDataSources.Item("Column").ValueEx = ""
                    form.DataSources.UserDataSources.Item("Field").ValueEx = ""
                    matrixData.AddRow(1)
                Else
                    ' Without defaults the matrix starts with a single row pointing at column A.
                    form.DataSources.UserDataSources.Item("Column").ValueEx = "A"
                    matrixData.AddRow(1)
                End If

            Catch ex As Exception
                ' Errors are shown to the user instead of being raised. The caller may get back a
                ' partly built form, or Nothing if loading failed.
                Msg(ex.Message)
            Finally
                ' The wait message is stopped on both the success and the failure path.
                If Not form Is Nothing Then
                    Form_Stop_Please_Wait_Message(form, Nothing)
                End If
            End Try

            Return form
        End Function

    End Class

End Module
