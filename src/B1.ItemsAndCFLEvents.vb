' Reads and creates inventory items through the DI API and copies Choose From List picks into form
' data sources through the UI API. The item queries each take a recordset from the shared company
' object, run escaped SQL and release the COM object in a Finally block, so the recordset is freed
' even when the query or read throws. The CFL handlers check that the target field is data-bound,
' write the first selected row into a user or DB data source, and then move the form to Update
' mode unless it is in Add mode. Edittext_Get_Value turns bound date values into text in the
' company's date template.
Imports System.Globalization
Imports SAPbobsCOM
Imports System.Reflection
Imports SAPbouiCOM
Imports IXLAREN
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop

Partial Public Module B1

#Region "Items"

    ''' <summary>
    ''' Maps the item's one-letter TreeType code to the DI enum; the value is trimmed and
    ''' upper-cased first, so a stored "p " still maps to the production tree. An unknown ItemCode
    ''' throws, using the resource message formatted with the code.
    ''' </summary>
    Public Function Item_Get_TreeType(ByVal ItemCode As String) As SAPbobsCOM.BoItemTreeTypes
        Dim Rs As SAPbobsCOM.Recordset = Nothing
        Try
            Rs = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim Query As String

            Query = String.Format("Select TreeType From OITM Where ItemCode = N'{0}' ", TSQL_Escape(ItemCode))
            RecSet_DoQuery_Extended(Rs, Query)
            If Rs.EoF Then
                Throw New Exception(String.Format(My.Resources.Resources.exNonexistentItem, ItemCode))
            Else
                Select Case Rs.Fields.Item("TreeType").Value.ToString.Trim.ToUpper
                    Case "N" : Return SAPbobsCOM.BoItemTreeTypes.iNotATree
                    Case "P" : Return SAPbobsCOM.BoItemTreeTypes.iProductionTree
                    Case "A" : Return SAPbobsCOM.BoItemTreeTypes.iAssemblyTree
                    Case "I" : Return SAPbobsCOM.BoItemTreeTypes.iIngredient
                    Case "S" : Return SAPbobsCOM.BoItemTreeTypes.iSalesTree
                    Case "T" : Return SAPbobsCOM.BoItemTreeTypes.iTemplateTree
                End Select
            End If
        Finally
            ' Runs on every path, including the throw for a missing item, so the recordset COM
            ' object is never left held.
            releaseBusinessObject(Rs)
        End Try
    End Function

    ''' <summary>
    ''' Create Item
    ''' </summary>
    ''' <param name="ItemCode">Item Code to be created</param>
    ''' <param name="ItemName">Item Name</param>
    ''' <param name="IsBuy">Is purchased</param>
    ''' <param name="IsSell">Is sold</param>
    ''' <param name="IsInv">Is inventoried</param>
    ''' <param name="IsAsset">Is asset</param>
    ''' <param name="RevenuesAccount">Account for booking the revenues</param>
    ''' <param name="ExpensesAccount">Account for booking the expenses</param>
    Public Sub Item_Create(ByVal ItemCode As String, _
                           ByVal ItemName As String, _
                            ByVal IsBuy As Boolean, _
                            ByVal IsSell As Boolean, _
                            ByVal IsInv As Boolean, _
                            ByVal IsAsset As Boolean, _
                            ByVal RevenuesAccount As String, _
                            ByVal ExpensesAccount As String,
                    Optional ByVal IsSerial As Boolean = False,
                    Optional ByVal VATLiable As Boolean = True, _
                    Optional ByVal ItemFName As String = Nothing)
        Dim Item As SAPbobsCOM.Items = Nothing
        Try
            Item = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
            Item.ItemCode = ItemCode
            Item.ItemName = ItemName
            If ItemFName IsNot Nothing Then Item.ForeignName = ItemFName
            ' Item-level G/L method makes the item post to the income and expense accounts set on
            ' the next two lines rather than to accounts taken from a higher level.
            Item.GLMethod = SAPbobsCOM.BoGLMethods.glm_ItemLevel
            Item.IncomeAccount = RevenuesAccount
            Item.ExpanseAccount = ExpensesAccount
            Item.InventoryItem = IIf(IsInv, SAPbobsCOM.BoYesNoEnum.tYES, SAPbobsCOM.BoYesNoEnum.tNO)
            Item.SalesItem = IIf(IsSell, SAPbobsCOM.BoYesNoEnum.tYES, SAPbobsCOM.BoYesNoEnum.tNO)
            Item.PurchaseItem = IIf(IsBuy, SAPbobsCOM.BoYesNoEnum.tYES, SAPbobsCOM.BoYesNoEnum.tNO)
            Item.AssetItem = IIf(IsAsset, SAPbobsCOM.BoYesNoEnum.tYES, SAPbobsCOM.BoYesNoEnum.tNO)
            Item.VatLiable = IIf(VATLiable, SAPbobsCOM.BoYesNoEnum.tYES, SAPbobsCOM.BoYesNoEnum.tNO)
            ' Serial management is only switched on here; when IsSerial is False the object's own
            ' defaults stay in place.
            If IsSerial Then
                Item.ManageSerialNumbers = SAPbobsCOM.BoYesNoEnum.tYES
                Item.SRIAndBatchManageMethod = SAPbobsCOM.BoManageMethod.bomm_OnEveryTransaction
            End If
            ' Add returns a nonzero code on failure, and the company's last error text becomes the
            ' exception message; the Finally still releases the item object.
            If Item.Add() <> 0 Then Throw New Exception(CompanyLastErrorString)
        Finally
            releaseBusinessObject(Item)
        End Try
    End Sub

    ''' <summary>
    ''' Returns stock on hand up to valueDate for one of four cases, chosen by whether a warehouse
    ''' and a batch are given, and runs the SQL as a scalar query. queryUsed is written back only
    ''' when the caller passes a non-Nothing string (an empty string is enough), which lets callers
    ''' inspect the SQL text.
    ''' </summary>
    Public Function Item_Get_OnHand_Quantity(ByVal itemCode As String, ByVal valueDate As Date _
                        , Optional ByVal wareHouseCode As String = Nothing _
                        , Optional ByVal batchNumber As String = Nothing _
                        , Optional ByRef queryUsed As String = Nothing) As Double

        ' In VB a string compared with "" is also True for Nothing, so these two lines fold both
        ' empty and missing values into Nothing before the branch below.
        If wareHouseCode = "" Then wareHouseCode = Nothing
        If batchNumber = "" Then batchNumber = Nothing

        Dim query As String

        query = Nothing

        If wareHouseCode Is Nothing Then

            If batchNumber Is Nothing Then


                ' No warehouse and no batch: net of incoming minus outgoing quantity over all rows
                ' dated up to valueDate. The yyyyMMdd pattern gives an unseparated date literal,
                ' e.g. 5 March 2024 becomes '20240305', whatever the current culture.
                query = String.Format("Select Sum(isnull(T0.InQty, 0) - isnull(T0.OutQty, 0)) " _
                                      & "From OIVL T0 " _
                                      & "Where T0.ItemCode = N'{0}' and T0.DocDate <= '{1:yyyyMMdd}' " _
                        , TSQL_Escape(itemCode), valueDate)
            Else

                ' Batch without warehouse: finds the batch by its distinct number and sums the
                ' signed quantities of every log line for that item and system number up to
                ' valueDate.
                query = String.Format("Select Sum(T2.Quantity) " _
                                    & "From            OBTN T3 " _
                                    & "inner join OITL T1 on T1.itemcode    = T3.itemcode " _
                                    & "inner join ITL1 T2 on T2.logentry    = T1.logentry and T2.itemcode    = T3.itemcode and T2.sysnumber   = T3.sysnumber " _
                                    & "Where T3.ItemCode = N'{0}' and T1.DocDate <= '{1:yyyyMMdd}' and T3.DistNumber = N'{2}' " _
                                    , TSQL_Escape(itemCode), valueDate, TSQL_Escape(batchNumber))
            End If

        Else

            If batchNumber Is Nothing Then

                ' Warehouse without batch: same in-minus-out sum, counting rows whose warehouse
                ' matches or is null.
                query = String.Format("Select Sum(isnull(T0.InQty, 0) - isnull(T0.OutQty, 0)) " _
                                      & "From OINM T0 " _
                                      & "Where T0.ItemCode = N'{0}' and T0.DocDate <= '{1:yyyyMMdd}' and (T0.Warehouse is null or T0.Warehouse = N'{2}') " _
                                        , TSQL_Escape(itemCode), valueDate, TSQL_Escape(wareHouseCode))
            Else

                ' Warehouse and batch: the batch sum again, with a left join on the originating
                ' document line, type and entry so each log line can be kept when its warehouse
                ' matches or has none.
                query = String.Format("Select Sum(T2.Quantity) " _
                                        & "From            OBTN T3 " _
                                        & "inner join OITL T1 on T1.itemcode    = T3.itemcode " _
                                        & "inner join ITL1 T2 on T2.logentry    = T1.logentry and T2.itemcode    = T3.itemcode and T2.sysnumber   = T3.sysnumber " _
                                        & "left  join OINM T4 on T4.createdBy   = T1.docentry and T4.DocLineNum  = T1.docline and T4.TransType   = T1.doctype " _
                                        & "Where T3.ItemCode = N'{0}' and T1.DocDate <= '{1:yyyyMMdd}' and T3.DistNumber = N'{2}' and (T4.Warehouse is null or T4.Warehouse = N'{3}') " _
                                      , TSQL_Escape(itemCode), valueDate, TSQL_Escape(batchNumber), TSQL_Escape(wareHouseCode))
            End If

        End If


        If queryUsed IsNot Nothing Then queryUsed = query

        ' The result is whatever Run_Scalar_Query returns for the single summed value.
        Return Run_Scalar_Query(query)
    End Function

    ''' <summary>
    ''' Returns the date of the most recent row for the item that only received stock (InQty above
    ''' zero, OutQty zero).
    ''' </summary>
    Public Function Item_Get_Arrival_Date(ByVal ItemCode As String) As Date
        Dim Rs As SAPbobsCOM.Recordset = Nothing
        Try
            Rs = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim Query As String

            Query = String.Format("Select Top 1DocDate From OINM Where ItemCode = N'{0}' and OutQty = 0 and InQty > 0 Order by DocDate Desc ", TSQL_Escape(ItemCode))
            RecSet_DoQuery_Extended(Rs, Query)
            ' With no such row the function returns Nothing, which for a Date is the type's
            ' default value, 1 January 0001, not a null.
            If Rs.EoF Then Return Nothing Else Return Rs.Fields.Item(0).Value
        Finally
            releaseBusinessObject(Rs)
        End Try
    End Function

    ''' <summary>
    ''' Net quantity of the item invoiced to the business partner between the two dates inclusive:
    ''' invoice lines minus credit memo lines. Each side is wrapped in IsNull(..., 0), so a partner
    ''' with 10 invoiced and no credit memos gives 10 - 0 = 10, and 10 invoiced with 3 credited
    ''' gives 7.
    ''' </summary>
    Public Function Item_Get_Quantity_Invoiced(ByVal ItemCode As String, ByVal CardCode As String, ByVal DateFrom As Date, ByVal Dateto As Date) As Double
        Dim Rs As SAPbobsCOM.Recordset = Nothing
        Try
            Rs = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim Query As String

            Query = String.Format("Select " &
                                "IsNull(( " &
                                  "Select Sum(Quantity) " &
                                  "From   OINV T0 inner join INV1 T1 on T1.DocEntry = T0.DocEntry " &
                                  "Where  T0.CardCode = N'{0}' and   " &
                                          "T1.ItemCode = N'{1}' and   " &
                                          "T0.DocDate >= '{2}'  and   " &
                                          "T0.DocDate <= '{3}' " &
                                "), 0) - " &
                                "IsNull(( " &
                                  "Select Sum(Quantity) " &
                                  "From   ORIN T0 inner join RIN1 T1 on T1.DocEntry = T0.DocEntry " &
                                  "Where  T0.CardCode = N'{0}' and   " &
                                          "T1.ItemCode = N'{1}' and   " &
                                          "T0.DocDate >= '{2}'  and   " &
                                          "T0.DocDate <= '{3}' " &
                                "), 0) ", _
                                TSQL_Escape(CardCode), TSQL_Escape(ItemCode), DateFrom.ToString(Main.ISODateFormat), Dateto.ToString(Main.ISODateFormat))
            RecSet_DoQuery_Extended(Rs, Query)

            ' The outer select has no FROM clause and always yields one row, so the first field is
            ' read without an EoF check.
            Return Rs.Fields.Item(0).Value
        Finally
            releaseBusinessObject(Rs)
        End Try
    End Function

    ''' <summary>
    ''' True when every component in the item's bill of materials has enough stock for Quantity
    ''' parent units. For each component the query computes OnHand minus Quantity times the
    ''' component's per-unit quantity and keeps the minimum; e.g. Quantity 5 with components needing
    ''' 2 (OnHand 12) and 1 (OnHand 4) gives min(2, -1) = -1, so the result is False.
    ''' </summary>
    Public Function Item_Has_Sufficient_Quantity_For_Production_Order(ByVal ItemCode As String, ByVal Quantity As Double) As Boolean
        Dim Rs As SAPbobsCOM.Recordset = Nothing
        Try
            Rs = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim Query As String

            Query = String.Format("Select Spare = Min(T2.OnHand - {1} * T1.Quantity)  " &
                                  "From            ITT1 T1 " &
                                  "Inner join OITM T2 on T2.ItemCode = T1.Code " &
                                  "Where T1.Father = N'{0}' ", _
                                  TSQL_Escape(ItemCode), _
                                  Quantity.ToString(CultureInfo.InvariantCulture))
            RecSet_DoQuery_Extended(Rs, Query)

            If Rs.EoF Then Throw New Exception("Cannot get tree specifications")
            Return CDbl(Rs.Fields.Item(0).Value) >= 0

        Finally
            releaseBusinessObject(Rs)
        End Try
    End Function

#End Region

#Region "Business partners"

    ''' <summary>
    ''' Each read of this property builds a new cards object for the code; nothing is cached between
    ''' reads.
    ''' </summary>
    Public ReadOnly Property card(ByVal cardCode As String) As cards
        Get
            Return New cards(cardCode)
        End Get
    End Property

    ''' <summary>
    ''' Like card, this builds a fresh priceLists object on every access.
    ''' </summary>
    Public ReadOnly Property priceList(ByVal priceListNumber As Integer) As priceLists
        Get
            Return New priceLists(priceListNumber)
        End Get
    End Property
#End Region

#Region "Banks"

    ''' <summary>
    ''' Builds a new banks object for the code on every access.
    ''' </summary>
    Public ReadOnly Property bank(ByVal bankCode As String) As banks
        Get
            Return New banks(bankCode)
        End Get
    End Property

#End Region

#Region "Edittext"

    ''' <summary>
    ''' Update Edittext's DBDataSource or UserDataSource field with value from data table returned 
    ''' by the CFL in the ChoseFromListEvent, and optionally fields from additional data table fields 
    ''' ({{DT field alias, DB field alias}...})
    ''' Has no effect if data table is 'Nothing'. Only handles events of type ChooseFromListAfter. 
    ''' Works in Modal forms, as well as with non-default CFLs. Will set form mode to Update, unless 
    ''' it is currently in Add mode.
    ''' </summary>
    Sub Edittext_Handle_Simple_CFL_Event(ByRef form As SAPbouiCOM.Form, ByRef ItemEvent As SAPbouiCOM.ItemEvent, ByVal CFL_Field_Alias As String, Optional ByVal AdditionalFieldAliases As String(,) = Nothing)

        Dim datasourceTable As String
        Dim datasourceField As String
        Dim DT_fieldAlias As String
        Dim DB_fieldAlias As String
        Dim index As Integer
        Dim CFL_Value As String

        ' Any other event type leaves the form untouched.
        If ItemEvent.EventType <> SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST Then
            Return
        Else
            Dim CFL_Event As ChooseFromListEvent = ItemEvent
            Dim DT As SAPbouiCOM.DataTable = CFL_Event.SelectedObjects

            If DT Is Nothing Then Return

            ' Only the first selected row (index 0) is used, even when the CFL allows several
            ' selections.
            CFL_Value = DT.GetValue(CFL_Field_Alias, 0).ToString

            Dim ET As EditText = form.Items.Item(ItemEvent.ItemUID).Specific
            ' An unbound edit text has nowhere to store the value, so the handler stops before
            ' writing anything or changing the form mode.
            If Not ET.DataBind.DataBound Then Exit Sub
            datasourceTable = ET.DataBind.TableName
            datasourceField = ET.DataBind.Alias


            ' An empty table name means the edit text is bound to a user data source whose UID is
            ' the bind alias; otherwise the value goes to row 0 of the bound DB data source.
            If datasourceTable Is Nothing OrElse datasourceTable.Trim = "" Then
                form.DataSources.UserDataSources.Item(datasourceField).ValueEx = CFL_Value
                ' Refreshes the item so it shows the new user data source value. This happens
                ' before the additional fields are written, and only in this branch.
                form.Items.Item(ItemEvent.ItemUID).Update()

                If AdditionalFieldAliases IsNot Nothing Then
                    ' Each row of the two-column array pairs a CFL data table column (index 0)
                    ' with a target alias (index 1), e.g. {{"CardName", "U_CardName"}} copies the
                    ' picked name into U_CardName.
                    For index = 0 To AdditionalFieldAliases.GetLength(0) - 1
                        DT_fieldAlias = AdditionalFieldAliases.GetValue(index, 0)
                        DB_fieldAlias = AdditionalFieldAliases.GetValue(index, 1)
                        CFL_Value = DT.GetValue(DT_fieldAlias, 0).ToString
                        form.DataSources.UserDataSources.Item(DB_fieldAlias).ValueEx = CFL_Value
                    Next
                End If
            Else
                form.DataSources.DBDataSources.Item(datasourceTable).SetValue(datasourceField, 0, CFL_Value)
                If AdditionalFieldAliases IsNot Nothing Then
                    For index = 0 To AdditionalFieldAliases.GetLength(0) - 1
                        DT_fieldAlias = AdditionalFieldAliases.GetValue(index, 0)
                        DB_fieldAlias = AdditionalFieldAliases.GetValue(index, 1)
                        CFL_Value = DT.GetValue(DT_fieldAlias, 0).ToString
                        ' Additional DB values go to the same table the edit text is bound to and
                        ' are also written at row 0.
                        form.DataSources.DBDataSources.Item(ET.DataBind.TableName).SetValue(DB_fieldAlias, 0, CFL_Value)
                    Next
                End If
            End If

            ' Add mode is kept so a new record is not switched into Update; any other mode becomes
            ' Update to mark the form as changed.
            If form.Mode <> BoFormMode.fm_ADD_MODE Then form.Mode = BoFormMode.fm_UPDATE_MODE

        End If

    End Sub

    ''' <summary>
    ''' Uses the edit text's own ChooseFromListAlias as the data table column to read, with no
    ''' additional fields.
    ''' </summary>
    Sub Edittext_Handle_Simple_CFL_Event(ByRef Form As SAPbouiCOM.Form, ByRef ItemEvent As SAPbouiCOM.ItemEvent)
        Dim CFL_Field_Alias As String

        Dim ET As EditText = Form.Items.Item(ItemEvent.ItemUID).Specific
        CFL_Field_Alias = ET.ChooseFromListAlias

        Edittext_Handle_Simple_CFL_Event(Form, ItemEvent, CFL_Field_Alias)
    End Sub


#End Region

#Region "Matrix"
    ''' <summary>
    ''' Writes the first CFL selection into the matrix cell at itemEvent.Row and ColUID, plus any
    ''' additional aliases paired as in the edit text version. Unlike that handler, the event type
    ''' is not checked here, so callers must pass only CFL events.
    ''' </summary>
    Sub Matrix_Handle_Simple_CFL_Event(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent, ByVal fieldAlias As String, Optional ByVal additionalFieldAliases As String(,) = Nothing)
        Dim CFL_Event As SAPbouiCOM.ChooseFromListEvent
        Dim DT As SAPbouiCOM.DataTable
        Dim Matrix As SAPbouiCOM.Matrix
        Dim Column As SAPbouiCOM.Column
        Dim DT_fieldAlias As String
        Dim DB_fieldAlias As String
        Dim index As Integer
        Dim CFL_Value As String


        CFL_Event = itemEvent
        DT = CFL_Event.SelectedObjects


        If DT Is Nothing Then
        Else


            CFL_Value = DT.GetValue(fieldAlias, 0).ToString

            Matrix = form.Items.Item(itemEvent.ItemUID).Specific
            Column = Matrix.Columns.Item(itemEvent.ColUID)
            If Not Column.DataBind.DataBound Then Exit Sub

            If Column.DataBind.TableName Is Nothing OrElse Column.DataBind.TableName.Trim = "" Then
                ' For user-data-source columns, GetLineData loads the row's cells into the form's
                ' user data sources. The values are then changed there, and SetLineData writes
                ' them back into the same row.
                Matrix.GetLineData(itemEvent.Row)

                form.DataSources.UserDataSources.Item(Column.DataBind.Alias).ValueEx = CFL_Value

                If additionalFieldAliases IsNot Nothing Then
                    For index = 0 To additionalFieldAliases.GetLength(0) - 1
                        DT_fieldAlias = additionalFieldAliases.GetValue(index, 0)
                        DB_fieldAlias = additionalFieldAliases.GetValue(index, 1)
                        CFL_Value = DT.GetValue(DT_fieldAlias, 0).ToString
                        form.DataSources.UserDataSources.Item(DB_fieldAlias).ValueEx = CFL_Value
                    Next
                End If
                Matrix.SetLineData(itemEvent.Row)
            Else
                ' Flushing first copies pending edits on all rows into the DB data source, so the
                ' reload below does not discard them.
                Matrix.FlushToDataSource()
                ' Matrix rows are 1-based and data source offsets are 0-based, so row 3 is written
                ' at offset 2.
                form.DataSources.DBDataSources.Item(Column.DataBind.TableName).SetValue(Column.DataBind.Alias, itemEvent.Row - 1, CFL_Value)
                If additionalFieldAliases IsNot Nothing Then
                    For index = 0 To additionalFieldAliases.GetLength(0) - 1
                        DT_fieldAlias = additionalFieldAliases.GetValue(index, 0)
                        DB_fieldAlias = additionalFieldAliases.GetValue(index, 1)
                        CFL_Value = DT.GetValue(DT_fieldAlias, 0).ToString
                        form.DataSources.DBDataSources.Item(Column.DataBind.TableName).SetValue(DB_fieldAlias, itemEvent.Row - 1, CFL_Value)
                    Next
                End If
                ' Reloads the matrix from the data source so the newly set cells appear.
                Matrix.LoadFromDataSourceEx(False)
            End If

            If form.Mode <> BoFormMode.fm_ADD_MODE Then form.Mode = BoFormMode.fm_UPDATE_MODE

        End If

    End Sub
    Sub Matrix_Handle_Simple_CFL_Event(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
        Dim CFL_Field_Alias As String
        Dim Matrix As SAPbouiCOM.Matrix

        Matrix = form.Items.Item(itemEvent.ItemUID).Specific

        CFL_Field_Alias = Matrix.Columns.Item(itemEvent.ColUID).ChooseFromListAlias

        Matrix_Handle_Simple_CFL_Event(form, itemEvent, CFL_Field_Alias)
    End Sub
#End Region

#Region "Utilities"


    ''' <summary>
    ''' Update a userdatasource and dbdatasource field with the value from a data table
    ''' These  datasources and fields are specified in a CFL's VendorSuggestion
    ''' </summary>
    Public Sub Edittext_Handle_Advanced_CFL_Event(ByRef Form As SAPbouiCOM.Form, ByRef ItemEvent As SAPbouiCOM.ItemEvent, ByVal CFL_Field_Alias As String, ByVal Main_DBDS As String, ByVal Main_Field_Alias As String)


        ' Other event types fall through without any change.
        If ItemEvent.EventType = SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST Then

            Dim ETM As SAPbouiCOM.EditText
            Dim CFL_DT As SAPbouiCOM.DataTable
            Dim CFL_Field_Value As String

            Dim CFL_Event As SAPbouiCOM.ChooseFromListEvent = ItemEvent
            CFL_DT = CFL_Event.SelectedObjects
            If CFL_DT Is Nothing Then Exit Sub

            CFL_Field_Value = CFL_DT.GetValue(CFL_Field_Alias, 0).ToString

            ETM = Form.Items.Item(ItemEvent.ItemUID).Specific
            ' Only an edit text bound to a DB table is handled; a user-data-source binding exits
            ' before writing anything.
            If ETM.DataBind.TableName = "" Then
                Exit Sub
            Else
                ' Passes the bound table, the CFL column alias, the picked value and the item UID
                ' to DBDataSource_Query, then stores the same picked value in row 0 of the main
                ' data source field.
                B1.DBDataSource_Query(Form, ETM.DataBind.TableName, CFL_Field_Alias, CFL_Field_Value, ItemEvent.ItemUID)
                Form.DataSources.DBDataSources.Item(Main_DBDS).SetValue(Main_Field_Alias, 0, CFL_Field_Value)
            End If

            If Form.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then Form.Mode = BoFormMode.fm_UPDATE_MODE

        End If


    End Sub

    ''' <summary>
    ''' Returns an edittext's value. If DB-bound date, returns a string with
    ''' date localized to SBO's format. Otherwise, return edittext's value property
    ''' </summary>
    Public Function Edittext_Get_Value(ByRef Form As SAPbouiCOM.Form, ByVal EditTextUID As String) As String
        ' The value starts as the edit text's raw Value and is only changed when the bound field
        ' is a date.
        Dim ETM As SAPbouiCOM.EditText = Form.Items.Item(EditTextUID).Specific
        Dim ret As String = ETM.Value
        Dim dataBoundFieldType As BoFieldsType = BoFieldsType.ft_AlphaNumeric
        Dim userDataType As SAPbouiCOM.BoDataType

        ' Finds the field type: from the DB data source field when a table is bound, or from the
        ' user data source when only an alias is bound; a user data source counts as a date only
        ' for dt_DATE. An unbound edit text keeps ft_AlphaNumeric and returns Value unchanged.
        If ETM.DataBind.TableName <> "" Then
            dataBoundFieldType = Form.DataSources.DBDataSources.Item(ETM.DataBind.TableName).Fields.Item(ETM.DataBind.Alias).Type
        ElseIf ETM.DataBind.Alias <> "" Then
            userDataType = Form.DataSources.UserDataSources.Item(ETM.DataBind.Alias).DataType
            If userDataType = SAPbouiCOM.BoDataType.dt_DATE Then
                dataBoundFieldType = BoFieldsType.ft_Date
            Else
                dataBoundFieldType = BoFieldsType.ft_AlphaNumeric
            End If
        End If

        ' Types other than date, such as numeric fields, match no case and return the raw Value.
        Select Case dataBoundFieldType
            Case BoFieldsType.ft_AlphaNumeric
                'noop
            Case BoFieldsType.ft_Date
                ' Company admin settings supply both the date separator and the ordering template
                ' used below.
                Dim adminInfo As SAPbobsCOM.AdminInfo = B1.com.GetCompanyService.GetAdminInfo
                ' In a custom .NET format, "/" is replaced by the provider's date separator, which
                ' is set here to the company's.
                Dim dateFormat As DateTimeFormatInfo = CType(CultureInfo.CurrentCulture.DateTimeFormat.Clone(), DateTimeFormatInfo)
                dateFormat.DateSeparator = adminInfo.DateSeparator
                ' The stored value goes through Main.ISODate2Date and is then formatted in the
                ' company's order; e.g. 31 December 2000 with separator "." and dt_DDMMCCYY
                ' becomes "31.12.2000". A template not listed here leaves the raw value in ret.
                Select Case adminInfo.DateTemplate
                    Case SAPbobsCOM.BoDateTemplate.dt_CCYYMMDD
                        ret = Main.ISODate2Date(ret).ToString("yyyy/MM/dd", dateFormat)
                    Case SAPbobsCOM.BoDateTemplate.dt_DDMMCCYY
                        ret = Main.ISODate2Date(ret).ToString("dd/MM/yyyy", dateFormat)
                    Case SAPbobsCOM.BoDateTemplate.dt_DDMMYY
                        ret = Main.ISODate2Date(ret).ToString("dd/MM/yy", dateFormat)
                    Case SAPbobsCOM.BoDateTemplate.dt_DDMonthYYYY
                        ' The month-name template writes the month's name, e.g. 31/December/2000.
                        ret = Main.ISODate2Date(ret).ToString("dd/MMMM/yyyy", dateFormat)
                    Case SAPbobsCOM.BoDateTemplate.dt_MMDDCCYY
                        ret = Main.ISODate2Date(ret).ToString("MM/dd/yyyy", dateFormat)
                    Case SAPbobsCOM.BoDateTemplate.dt_MMDDYY
                        ret = Main.ISODate2Date(ret).ToString("MM/dd/yy", dateFormat)
                End Select
        End Select

        Return ret
    End Function

#End Region
End Module
