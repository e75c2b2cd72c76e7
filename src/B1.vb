' Holds add-on-wide helpers: a daily text log, a lazily connected DI company, date-range checks, a
' per-form matrix preference store, lookup wrappers and item master reads and writes. Every DI
' helper reaches the company through the com property, so the first call of any of them opens the
' connection. The item helpers share one pattern: get an Items object, load it with GetByKey or
' throw, read or change fields, call Update and throw on a nonzero result, then release the object
' in Finally. Several operations come in two forms, one through DI objects and one through direct
' SQL through Run_Scalar_Query or the sql object.
Imports System.Globalization

Partial Public Module B1
    Public app As SAPbouiCOM.Application
    Private _com As SAPbobsCOM.Company
    Private _diConnectionType As sboConnectType
    Public DebugMode As Boolean
    Public sql As SQL
    Private formsUIDPrefix As String
    Private formCounter As Integer
    Private messageBoxHeader As String
    Private messageBoxErrorFooter As String
    Private applicationName As String
    ''' <summary>
    ''' Two-level store: the outer key is "form:matrix" and each value is a MyHash whose keys are
    ''' MatrixPreferenceKey values.
    ''' </summary>
    Private Matrices_Preferences As New MyHash
    Private Last5SQLQueries_ As New ArrayList
    ''' <summary>
    ''' Treated as "no bound" by the Date overload of Date_Is_In_Range, so a range whose ends equal
    ''' this value is open on that side.
    ''' </summary>
    Public SAP_Empty_Date As Date = #12/30/1899#

    ' Keep reference to the disconnection preventer in order not to allow to recycle
    ' during the application execution
    Public timeConsumingDisconnectionPreventerTimer As timeConsumingDisconnectionPreventerTimerClass
    Private LastOpenedDirectory As String

    ''' <summary>
    ''' Writes to a relative path, so the file lands in the process's current directory, one file
    ''' per calendar day named with the yyyy-MM-dd date, and each line starts with the hour and
    ''' minute.
    ''' </summary>
    Public Sub log(ByVal message As String)
        Dim fname As String
        fname = String.Format("log-{0:yyyy-MM-dd}.txt", Now)
        System.IO.File.AppendAllText(fname, String.Format("{0:HH:mm} {1}", Now, message) & vbCrLf)
    End Sub 'log

    ''' <summary>
    ''' Connects on first access, so callers never call connectToSboDI themselves; later accesses
    ''' reuse the stored company.
    ''' </summary>
    Public ReadOnly Property com() As SAPbobsCOM.Company
        Get
            If _com Is Nothing Then connectToSboDI()
            Return _com
        End Get
    End Property 'com

    ''' <summary>
    ''' Reading this may itself trigger the DI connection through com; the text is the resource
    ''' prefix, the numeric code, a colon and the DI description.
    ''' </summary>
    Public ReadOnly Property GetLastErrorDescription() As String
        Get
            Return My.Resources.sError & CStr(com.GetLastErrorCode()) & ": " & com.GetLastErrorDescription()
        End Get
    End Property 'GetLastErrorDescription

    ''' <summary>
    ''' An empty string leaves that end unbounded by using Date.MinValue or Date.MaxValue, and both
    ''' ends are inclusive, so a ValueDate equal to either bound returns True.
    ''' </summary>
    Public Function Date_Is_In_Range(ByVal FromDate As String, ByVal ToDate As String, ByVal ValueDate As Date) As Boolean
        Dim dFrom As Date = Date.MinValue
        Dim dTo As Date = Date.MaxValue
        If FromDate <> "" Then dFrom = Main.ISODate2Date(FromDate)
        If ToDate <> "" Then dTo = Main.ISODate2Date(ToDate)
        Return ValueDate >= dFrom And ValueDate <= dTo
    End Function 'Date_Is_In_Range

    ''' <summary>
    ''' Each end equal to SAP_Empty_Date is treated as open; with both open every date is in range,
    ''' and all comparisons are inclusive, so a ValueDate equal to DateTo with an empty DateFrom
    ''' returns True.
    ''' </summary>
    Public Function Date_Is_In_Range(ByVal DateFrom As Date, ByVal DateTo As Date, ByVal ValueDate As Date) As Boolean
        If DateFrom = SAP_Empty_Date And DateTo = SAP_Empty_Date Then
            Return True
        ElseIf DateTo = SAP_Empty_Date Then
            If ValueDate >= DateFrom Then Return True
        ElseIf DateFrom = SAP_Empty_Date Then
            If DateTo >= ValueDate Then Return True
        Else
            If DateTo >= ValueDate And ValueDate >= DateFrom Then Return True
        End If
        Return False
    End Function 'Date_Is_In_Range

    ''' <summary>
    ''' The time is read as an HHMM integer: 1430 gives 1430 \ 100 = 14 hours and 1430 Mod 100 = 30
    ''' minutes, added to the date's midnight; any time part already in sboDate is kept and added
    ''' to.
    ''' </summary>
    Public Function sboDateAndTimeAsDotNetDateAndTime(ByVal sboDate As Date, ByVal sboTime As Integer) As Date
        Dim hours As Integer
        Dim minutes As Integer = sboTime Mod 100
        hours = sboTime \ 100
        Return sboDate.AddHours(hours).AddMinutes(minutes)
    End Function 'sboDateAndTimeAsDotNetDateAndTime

    ''' <summary>
    ''' Throws when the event reports that the item's value changed, so a handler can reject edits
    ''' to a field by calling this first.
    ''' </summary>
    Public Sub assertItemCannotBeChanged(ByRef itemEvent As SAPbouiCOM.ItemEvent)
        If itemEvent.ItemChanged Then Throw New Exception(My.Resources.assItemCannotBeChanged)
    End Sub 'assertItemCannotBeChanged

    ''' <summary>
    ''' The existing MyHash for the form and matrix is reused or a new one created, the key is set
    ''' in it, and it is stored back under the same "FormUID:MatrixUID" key.
    ''' </summary>
    Public Sub Matrix_Preference_AddUpdate(ByVal FormUID As String, ByVal MatrixUID As String, ByVal Key As MatrixPreferenceKey, ByVal Value As Object)
        Dim hashKey As String = FormUID & ":" & MatrixUID
        Dim prefs As MyHash
        If Matrices_Preferences.Contains(hashKey) Then
            prefs = CType(Matrices_Preferences(hashKey), MyHash)
        Else
            prefs = New MyHash()
        End If
        prefs.Update(Key, Value)
        Matrices_Preferences.Update(hashKey, prefs)
    End Sub 'Matrix_Preference_AddUpdate

    ''' <summary>
    ''' The lookup key is built from the form's TypeEx, so it only finds entries stored with that
    ''' same string passed as FormUID to Matrix_Preference_AddUpdate; it returns Nothing when either
    ''' level has no entry.
    ''' </summary>
    Public Function Matrix_Preference_Get(ByVal Form As SAPbouiCOM.Form, ByVal MatrixUID As String, ByVal Key As MatrixPreferenceKey) As Object
        Dim hashKey As String = Form.TypeEx & ":" & MatrixUID
        Dim result As Object = Nothing
        Dim prefs As MyHash
        If Matrices_Preferences.Contains(hashKey) Then
            prefs = CType(Matrices_Preferences(hashKey), MyHash)
            If prefs.Contains(Key) Then result = prefs(Key)
        End If
        Return result
    End Function 'Matrix_Preference_Get

    ''' <summary>
    ''' Runs on its own thread: the 100 ms pause lets the caller return before the Windows Forms
    ''' message loop is told to exit.
    ''' </summary>
    Private Sub addonTerminateCorrectly_helper()
        System.Threading.Thread.Sleep(100)
        System.Windows.Forms.Application.Exit()
    End Sub 'addonTerminateCorrectly_helper

    ''' <summary>
    ''' Returns at once; the exit happens later on the background thread started here.
    ''' </summary>
    Public Sub addonTerminateCorrectly()
        Dim terminator As New System.Threading.Thread(AddressOf addonTerminateCorrectly_helper)
        terminator.Start()
    End Sub 'addonTerminateCorrectly

    ''' <summary>
    ''' The alias is compared as 'u_' plus its lowercase form against the lowercased fieldName, so
    ''' "U_Color" becomes "u_color" and matches alias "Color"; both inputs have single quotes
    ''' doubled.
    ''' </summary>
    Public Function udf_get_description(ByVal tableName As String, ByVal fieldName As String) As String
        Dim query As String = String.Format("Select Descr From CUFD Where TableID = '{0}' and 'u_' + lower(aliasId) = '{1}' ", Replace(tableName, "'", "''"), Replace(fieldName.ToLower(), "'", "''"))
        Return CStr(Run_Scalar_Query(query))
    End Function 'udf_get_description

    ''' <summary>
    ''' This and the following lookup properties build a new wrapper object on every access and keep
    ''' no cache, so repeated reads construct repeated instances.
    ''' </summary>
    Public ReadOnly Property account(ByVal accountCode As String) As accountClass
        Get
            Return New accountClass(accountCode)
        End Get
    End Property 'account

    ''' <summary>
    ''' Only the compared value passes through Main.TSQL_Escape and is wrapped as an N'' literal;
    ''' the field and table names are inserted as given, and a Nothing value throws on ToString.
    ''' </summary>
    Public Function simpleScalarQuery(ByVal fieldToSelect As String, ByVal sourceTable As String, ByVal fieldToCompare As String, ByVal valueToCompare As Object) As Object
        Dim query As String
        query = String.Format("Select {0} From {1} Where {2} = N'{3}' ", fieldToSelect, sourceTable, fieldToCompare, Main.TSQL_Escape(valueToCompare.ToString()))
        Return Run_Scalar_Query(query)
    End Function 'simpleScalarQuery

    ''' <summary>
    ''' All five parts pass through Main.TSQL_Escape, and the new value is written as an N'' string
    ''' literal whatever its type.
    ''' </summary>
    Public Sub simpleUpdateQuery(ByVal fieldToUpdate As String, ByVal valueToUpdate As Object, ByVal sourceTable As String, ByVal fieldToCompare As String, ByVal valueToCompare As Object)
        Dim query As String
        query = String.Format("Update {0} Set {1} = N'{2}' Where {3} = N'{4}' ", Main.TSQL_Escape(sourceTable), Main.TSQL_Escape(fieldToUpdate), Main.TSQL_Escape(valueToUpdate.ToString()), Main.TSQL_Escape(fieldToCompare), Main.TSQL_Escape(valueToCompare.ToString()))
        Run_Query(query, False)
    End Sub 'simpleUpdateQuery

    ''' <summary>
    ''' A missing name gives Nothing from the scalar query, which is turned into an exception rather
    ''' than a zero code.
    ''' </summary>
    Public Function educationType_getCode(ByVal educationTypeName As String) As Integer
        Dim query As String = String.Format("Select edType From OHED Where name = N'{0}' ", Replace(educationTypeName, "'", "''"))
        Dim result As Object = Run_Scalar_Query(query)
        If result Is Nothing Then Throw New Exception(String.Format("Education Type {0} does not exist", educationTypeName))
        Return CInt(result)
    End Function 'educationType_getCode

    Public ReadOnly Property item(ByVal itemCode As String) As itemClass
        Get
            Return New itemClass(itemCode)
        End Get
    End Property 'item

    Public ReadOnly Property warehouse(ByVal whsCode As String) As warehouseClass
        Get
            Return New warehouseClass(whsCode)
        End Get
    End Property 'warehouse

    Public ReadOnly Property itemProperty(ByVal propertyNumber As Integer) As itemPropertyClass
        Get
            Return New itemPropertyClass(propertyNumber)
        End Get
    End Property 'itemProperty

    Public ReadOnly Property alternateCatNum(ByVal itemCode As String, ByVal cardCode As String) As alternateCatNumClass
        Get
            Return New alternateCatNumClass(itemCode, cardCode)
        End Get
    End Property 'alternateCatNum

    Public ReadOnly Property user(ByVal key As Integer) As userClass
        Get
            Return New userClass(key)
        End Get
    End Property 'user

    Public ReadOnly Property user(ByVal userCode As String) As userClass
        Get
            Return New userClass(userCode)
        End Get
    End Property 'user

    Public ReadOnly Property specialPrices(ByVal itemCode As String, ByVal cardCode As String) As specialPricesClass
        Get
            Return New specialPricesClass(itemCode, cardCode)
        End Get
    End Property 'specialPrices

    Public ReadOnly Property bpProperty(ByVal propertyNumber As Integer) As bpPropertyClass
        Get
            Return New bpPropertyClass(propertyNumber)
        End Get
    End Property 'bpProperty

    ''' <summary>
    ''' DocEntry is an Integer and is formatted straight into the statement; the returned code is
    ''' trimmed of padding.
    ''' </summary>
    Public Function Item_Get_ItemCode(ByVal DocEntry As Integer) As String
        Dim query As String = String.Format("Select ItemCode From OITM Where DocEntry = {0} ", DocEntry)
        Dim itemCode As Object = Run_Scalar_Query(query)
        If itemCode Is Nothing Then Throw New Exception(String.Format(My.Resources.exNonexistentSQLRecord, "OITM", "DocEntry", DocEntry))
        Return CStr(itemCode).Trim()
    End Function 'Item_Get_ItemCode

    ''' <summary>
    ''' SQL_Simple_Query takes the table first, unlike simpleScalarQuery, which takes the selected
    ''' field first.
    ''' </summary>
    Public Function Item_Get_Name(ByVal ItemCode As String) As String
        Return CStr(SQL_Simple_Query("OITM", "ItemName", "ItemCode", ItemCode))
    End Function 'Item_Get_Name

    ''' <summary>
    ''' Finally releases the Items object on both the return path and the exception path.
    ''' </summary>
    Public Function Item_Get_ForeignName(ByVal ItemCode As String) As String
        Dim oItem As SAPbobsCOM.Items = Nothing
        Try
            oItem = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems), SAPbobsCOM.Items)
            If Not oItem.GetByKey(ItemCode) Then Throw New Exception(String.Format(My.Resources.exNonexistentItem, ItemCode))
            Return oItem.ForeignName
        Finally
            releaseBusinessObject(oItem)
        End Try
    End Function 'Item_Get_ForeignName

    ''' <summary>
    ''' When several items share the barcode, the first row returned is used; EoF on an empty result
    ''' becomes the "nonexistent item" exception.
    ''' </summary>
    Public Function Item_Get_Code_By_CodeBars(ByVal CodeBars As String) As String
        Dim rs As SAPbobsCOM.Recordset = Nothing
        Try
            rs = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            Dim query As String = String.Format("Select ItemCode From OITM Where CodeBars = N'{0}' ", Replace(CodeBars, "'", "''"))
            RecSet_DoQuery_Extended(rs, query)
            If rs.EoF Then Throw New Exception(String.Format(My.Resources.exNonexistentItem, CodeBars))
            Return rs.Fields.Item("ItemCode").Value.ToString().Trim()
        Finally
            releaseBusinessObject(rs)
        End Try
    End Function 'Item_Get_Code_By_CodeBars

    ''' <summary>
    ''' Finds the item through the DI bridge's single-value key lookup instead of SQL text, and
    ''' unlike Item_Get_Code_By_CodeBars it does not trim the code.
    ''' </summary>
    Public Function Item_Get_Code_By_CodeBars2(ByVal CodeBars As String) As String
        Dim bridge As SAPbobsCOM.SBObob
        Dim rs As SAPbobsCOM.Recordset = Nothing
        bridge = Nothing
        Try
            rs = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            bridge = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge), SAPbobsCOM.SBObob)
            ' The bridge returns its own recordset, so the one created above is released first.
            releaseBusinessObject(rs)
            rs = Nothing
            ' The recordset returned here replaces rs, so the Finally block releases this one
            ' together with the bridge.
            rs = bridge.GetObjectKeyBySingleValue(SAPbobsCOM.BoObjectTypes.oItems, "CodeBars", CodeBars, SAPbobsCOM.BoQueryConditions.bqc_Equal)
            Return rs.Fields.Item("ItemCode").Value.ToString()
        Finally
            releaseBusinessObject(rs)
            releaseBusinessObject(bridge)
        End Try
    End Function 'Item_Get_Code_By_CodeBars2

    Public Function Item_Get_Property_Name(ByVal PropertyCode As Integer) As String
        Dim rs As SAPbobsCOM.Recordset = Nothing
        Try
            rs = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            ' The property code is an Integer formatted into the statement, and the name is read
            ' by column index 0.
            Dim query As String = String.Format("Select ItmsGrpNam From OITG Where ItmsTypCod = {0} ", PropertyCode)
            RecSet_DoQuery_Extended(rs, query)
            If rs.EoF Then Throw New Exception(String.Format(My.Resources.exNonexistentItemProperty, PropertyCode))
            Return rs.Fields.Item(0).Value.ToString()
        Finally
            releaseBusinessObject(rs)
        End Try
    End Function 'Item_Get_Property_Name

    ''' <summary>
    ''' A price list line with price 0 gives False, while a price list number missing from the item
    ''' throws instead of returning False.
    ''' </summary>
    Public Function Item_Price_Exists(ByVal ItemCode As String, ByVal PriceList As Integer) As Boolean
        Dim oItem As SAPbobsCOM.Items = Nothing
        Try
            oItem = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems), SAPbobsCOM.Items)
            If Not oItem.GetByKey(ItemCode) Then Throw New Exception(String.Format(My.Resources.exNonexistentItem, ItemCode))
            ' The DI price list collection has no lookup by list number, so each line is made
            ' current in turn and its PriceList field compared.
            For i As Integer = 0 To oItem.PriceList.Count - 1
                oItem.PriceList.SetCurrentLine(i)
                If oItem.PriceList.PriceList = PriceList Then Return oItem.PriceList.Price <> 0
            Next
            Throw New Exception(String.Format(My.Resources.exNonexistentPriceList, PriceList))
        Finally
            releaseBusinessObject(oItem)
        End Try
    End Function 'Item_Price_Exists

    Public Function Item_Price_Exists2(ByVal ItemCode As String, ByVal PriceList As Integer) As Boolean
        Dim price As Double
        Dim query As String = String.Format("Select Price From ITM1 Where ItemCode = N'{0}' and PriceList = {1} ", Replace(ItemCode, "'", "''"), PriceList)
        ' Reads the price row directly from ITM1 through the sql object, with 60 passed as its
        ' timeout argument, instead of loading the whole item through DI.
        price = CDbl(sql.ExecuteScalarQuery(query, 60))
        Return price <> 0
    End Function 'Item_Price_Exists2

    ''' <summary>
    ''' Price and Currency are written only when the list is found; otherwise the exception leaves
    ''' the caller's variables as they were.
    ''' </summary>
    Public Sub Item_Get_Price_DI(ByVal ItemCode As String, ByVal PriceList As Integer, ByRef Price As Double, ByRef Currency As String)
        Dim oItem As SAPbobsCOM.Items = Nothing
        Try
            oItem = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems), SAPbobsCOM.Items)
            If Not oItem.GetByKey(ItemCode) Then Throw New Exception(String.Format(My.Resources.exNonexistentItem, ItemCode))
            For i As Integer = 0 To oItem.PriceList.Count - 1
                oItem.PriceList.SetCurrentLine(i)
                If oItem.PriceList.PriceList = PriceList Then
                    Price = oItem.PriceList.Price
                    Currency = oItem.PriceList.Currency
                    Return
                End If
            Next
            Throw New Exception(String.Format(My.Resources.exNonexistentPriceList, PriceList))
        Finally
            releaseBusinessObject(oItem)
        End Try
    End Sub 'Item_Get_Price_DI

    ''' <summary>
    ''' This and the next three setters load the item, change one field and save it; any nonzero
    ''' Update result throws with CompanyLastErrorString.
    ''' </summary>
    Public Sub Item_Set_ForeignName(ByVal ItemCode As String, ByVal ItemForeignName As String)
        Dim oItem As SAPbobsCOM.Items = Nothing
        Try
            oItem = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems), SAPbobsCOM.Items)
            If Not oItem.GetByKey(ItemCode) Then Throw New Exception(String.Format(My.Resources.exNonexistentItem, ItemCode))
            oItem.ForeignName = ItemForeignName
            If oItem.Update() <> 0 Then Throw New Exception(CompanyLastErrorString)
        Finally
            releaseBusinessObject(oItem)
        End Try
    End Sub 'Item_Set_ForeignName

    Public Sub item_setName(ByVal ItemCode As String, ByVal ItemName As String)
        Dim oItem As SAPbobsCOM.Items = Nothing
        Try
            oItem = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems), SAPbobsCOM.Items)
            If Not oItem.GetByKey(ItemCode) Then Throw New Exception(String.Format(My.Resources.exNonexistentItem, ItemCode))
            oItem.ItemName = ItemName
            If oItem.Update() <> 0 Then Throw New Exception(CompanyLastErrorString)
        Finally
            releaseBusinessObject(oItem)
        End Try
    End Sub 'item_setName

    Public Sub Item_Set_BarCode_DI(ByVal ItemCode As String, ByVal BarCode As String)
        Dim oItem As SAPbobsCOM.Items = Nothing
        Try
            oItem = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems), SAPbobsCOM.Items)
            If Not oItem.GetByKey(ItemCode) Then Throw New Exception(String.Format(My.Resources.exNonexistentItem, ItemCode))
            oItem.BarCode = BarCode
            If oItem.Update() <> 0 Then Throw New Exception(CompanyLastErrorString)
        Finally
            releaseBusinessObject(oItem)
        End Try
    End Sub 'Item_Set_BarCode_DI

    Public Sub Item_Set_SWW_DI(ByVal ItemCode As String, ByVal SWW As String)
        Dim oItem As SAPbobsCOM.Items = Nothing
        Try
            oItem = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems), SAPbobsCOM.Items)
            If Not oItem.GetByKey(ItemCode) Then Throw New Exception(String.Format(My.Resources.exNonexistentItem, ItemCode))
            oItem.SWW = SWW
            If oItem.Update() <> 0 Then Throw New Exception(CompanyLastErrorString)
        Finally
            releaseBusinessObject(oItem)
        End Try
    End Sub 'Item_Set_SWW_DI

    ''' <summary>
    ''' The price and currency are set on the matching list line and saved with a single Update; the
    ''' error message reads com.GetLastErrorDescription directly.
    ''' </summary>
    Public Sub Item_Set_Price(ByVal ItemCode As String, ByVal PriceList As Integer, ByVal Price As Double, ByVal Currency As String)
        Dim oItem As SAPbobsCOM.Items = Nothing
        Try
            oItem = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems), SAPbobsCOM.Items)
            If Not oItem.GetByKey(ItemCode) Then Throw New Exception(String.Format(My.Resources.exNonexistentItem, ItemCode))
            For i As Integer = 0 To oItem.PriceList.Count - 1
                oItem.PriceList.SetCurrentLine(i)
                If oItem.PriceList.PriceList = PriceList Then
                    oItem.PriceList.Price = Price
                    oItem.PriceList.Currency = Currency
                    If oItem.Update() <> 0 Then
                        Throw New Exception(String.Format("Cannot update price ({0} {1}), using DI, for item {2}: {3}", Price, Currency, ItemCode, com.GetLastErrorDescription()))
                    End If
                    Return
                End If
            Next
        Finally
            releaseBusinessObject(oItem)
        End Try
    End Sub 'Item_Set_Price

    Public Sub Item_Set_Price2(ByVal ItemCode As String, ByVal PriceList As Integer, ByVal Price As Double, ByVal Currency As String)
        Dim query As String
        ' InvariantCulture makes the decimal separator a dot: 12.5 is written as "12.5", where a
        ' comma culture would give "12,5" and SQL would read two values.
        query = String.Format("Update ITM1 Set Price = {0}, Currency = N'{1}' Where ItemCode = N'{2}' and PriceList = {3} ", Price.ToString(CultureInfo.InvariantCulture), Replace(Currency, "'", "''"), Replace(ItemCode, "'", "''"), PriceList)
        sql.ExecuteNonQuery(query, 60)
    End Sub 'Item_Set_Price2

    ''' <summary>
    ''' A Nothing account leaves that field unchanged, so callers can pass only the accounts to
    ''' change; the same values go on every warehouse line.
    ''' </summary>
    Public Sub Item_Set_WareHouse_Accounts(ByVal ItemCode As String, Optional ByVal RevenuesAccount As String = Nothing, Optional ByVal SalesCreditAcc As String = Nothing, Optional ByVal PurchaseAcct As String = Nothing, Optional ByVal PurchaseCreditAcc As String = Nothing)
        Dim oItem As SAPbobsCOM.Items = Nothing
        Try
            oItem = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems), SAPbobsCOM.Items)
            If Not oItem.GetByKey(ItemCode) Then Throw New Exception(String.Format(My.Resources.exNonexistentItem, ItemCode))
            ' An item with no warehouse lines would otherwise save without any change, so it is
            ' reported as an error.
            If oItem.WhsInfo.Count = 0 Then Throw New Exception("No warehouses defined")
            For i As Integer = 0 To oItem.WhsInfo.Count - 1
                oItem.WhsInfo.SetCurrentLine(i)
                If RevenuesAccount IsNot Nothing Then oItem.WhsInfo.RevenuesAccount = RevenuesAccount
                If SalesCreditAcc IsNot Nothing Then oItem.WhsInfo.SalesCreditAcc = SalesCreditAcc
                ' The purchase account argument is written to the DI ExpensesAccount field.
                If PurchaseAcct IsNot Nothing Then oItem.WhsInfo.ExpensesAccount = PurchaseAcct
                If PurchaseCreditAcc IsNot Nothing Then oItem.WhsInfo.PurchaseCreditAcc = PurchaseCreditAcc
            Next
            ' One Update saves the changes to all warehouse lines together.
            If oItem.Update() <> 0 Then Throw New Exception(CompanyLastErrorString)
        Finally
            releaseBusinessObject(oItem)
        End Try
    End Sub 'Item_Set_WareHouse_Accounts

    ''' <summary>
    ''' Returns Nothing when the item has no line for that warehouse code, while a missing item
    ''' still throws.
    ''' </summary>
    Public Function Item_Get_WareHouse_RevenuesAc_DI(ByVal ItemCode As String, ByVal Warehouse As String) As String
        Dim oItem As SAPbobsCOM.Items = Nothing
        Try
            oItem = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems), SAPbobsCOM.Items)
            If Not oItem.GetByKey(ItemCode) Then Throw New Exception(String.Format(My.Resources.exNonexistentItem, ItemCode))
            For i As Integer = 0 To oItem.WhsInfo.Count - 1
                oItem.WhsInfo.SetCurrentLine(i)
                If oItem.WhsInfo.WarehouseCode = Warehouse Then Return oItem.WhsInfo.RevenuesAccount
            Next
            Return Nothing
        Finally
            releaseBusinessObject(oItem)
        End Try
    End Function 'Item_Get_WareHouse_RevenuesAc_DI

    ''' <summary>
    ''' Reads OITW directly; an absent item-and-warehouse row gives Nothing, matching the DI variant
    ''' above.
    ''' </summary>
    Public Function Item_Get_WareHouse_RevenuesAc(ByVal ItemCode As String, ByVal Warehouse As String) As String
        Dim query As String = String.Format("Select T0.RevenuesAc From OITW T0 Where T0.ItemCode = N'{0}' and T0.WhsCode = N'{1}' ", Replace(ItemCode, "'", "''"), Replace(Warehouse, "'", "''"))
        Dim result As Object = Run_Scalar_Query(query)
        If result Is Nothing Then
            Return Nothing
        Else
            Return CStr(result)
        End If
    End Function 'Item_Get_WareHouse_RevenuesAc

    Public Sub Item_Get_Freeze_Info(ByVal ItemCode As String, ByRef IsFrozen As Boolean, ByRef FrozenFrom As Date, ByRef FrozenTo As Date, ByRef FrozenRemarks As String)
        Dim oItem As SAPbobsCOM.Items = Nothing
        Try
            oItem = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems), SAPbobsCOM.Items)
            If Not oItem.GetByKey(ItemCode) Then Throw New Exception(String.Format(My.Resources.exNonexistentItem, ItemCode))
            ' The DI flag is turned into a plain Boolean: tYES gives True and any other value
            ' False.
            IsFrozen = CBool(IIf(oItem.Frozen = SAPbobsCOM.BoYesNoEnum.tYES, True, False))
            FrozenFrom = oItem.FrozenFrom
            FrozenTo = oItem.FrozenTo
            FrozenRemarks = oItem.FrozenRemarks
        Finally
            releaseBusinessObject(oItem)
        End Try
    End Sub 'Item_Get_Freeze_Info

    ''' <summary>
    ''' Update runs only when the item is frozen, so unfreezing an already active item does no DI
    ''' write.
    ''' </summary>
    Public Sub Item_Unfreeze(ByVal ItemCode As String)
        Dim oItem As SAPbobsCOM.Items = Nothing
        Try
            oItem = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems), SAPbobsCOM.Items)
            If Not oItem.GetByKey(ItemCode) Then Throw New Exception(String.Format(My.Resources.exNonexistentItem, ItemCode))
            If oItem.Frozen = SAPbobsCOM.BoYesNoEnum.tYES Then
                oItem.Frozen = SAPbobsCOM.BoYesNoEnum.tNO
                If oItem.Update() <> 0 Then Throw New Exception(CompanyLastErrorString)
            End If
        Finally
            releaseBusinessObject(oItem)
        End Try
    End Sub 'Item_Unfreeze

    ''' <summary>
    ''' Omitted dates default to Date.MinValue and omitted remarks to Nothing, and those are
    ''' skipped, keeping the item's current values.
    ''' </summary>
    Public Sub Item_Freeze(ByVal ItemCode As String, Optional ByVal FrozenFrom As Date = Nothing, Optional ByVal FrozenTo As Date = Nothing, Optional ByVal FrozenRemarks As String = Nothing)
        Dim oItem As SAPbobsCOM.Items = Nothing
        Try
            oItem = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems), SAPbobsCOM.Items)
            If Not oItem.GetByKey(ItemCode) Then Throw New Exception(String.Format(My.Resources.exNonexistentItem, ItemCode))
            ' Only an item that is not frozen is changed, so calling this on an already frozen
            ' item leaves its dates and remarks as they are.
            If oItem.Frozen = SAPbobsCOM.BoYesNoEnum.tNO Then
                oItem.Frozen = SAPbobsCOM.BoYesNoEnum.tYES
                If FrozenFrom <> Date.MinValue Then oItem.FrozenFrom = FrozenFrom
                If FrozenTo <> Date.MinValue Then oItem.FrozenTo = FrozenTo
                If FrozenRemarks IsNot Nothing Then oItem.FrozenRemarks = FrozenRemarks
                If oItem.Update() <> 0 Then Throw New Exception(CompanyLastErrorString)
            End If
        Finally
            releaseBusinessObject(oItem)
        End Try
    End Sub 'Item_Freeze

    ''' <summary>
    ''' A frozen item counts as frozen on Relevant_Date only inside its FrozenFrom and FrozenTo
    ''' range, where an end equal to SAP_Empty_Date is treated as open.
    ''' </summary>
    Public Function Item_Is_Frozen(ByVal ItemCode As String, ByVal Relevant_Date As Date) As Boolean
        Dim oItem As SAPbobsCOM.Items = Nothing
        Try
            oItem = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems), SAPbobsCOM.Items)
            If Not oItem.GetByKey(ItemCode) Then Throw New Exception(String.Format(My.Resources.exNonexistentItem, ItemCode))
            If oItem.Frozen = SAPbobsCOM.BoYesNoEnum.tNO Then Return False
            Return Date_Is_In_Range(oItem.FrozenFrom, oItem.FrozenTo, Relevant_Date)
        Finally
            releaseBusinessObject(oItem)
        End Try
    End Function 'Item_Is_Frozen
End Module 'B1
