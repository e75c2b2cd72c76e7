' Wraps SAP Business One master data (items, warehouses, item and partner properties, OSCN
' substitutes, users, special prices, business partners, price lists, banks and UI forms) in small
' classes that each hold the key given to their constructor and query or change that record on
' demand. Most reads build SQL with String.Format against the company tables, with string keys
' passed through Main.TSQL_Escape inside N'' literals. Writes and some reads instead load a DI API
' business object with GetByKey, change it, call Update or Remove, and hand it to
' B1.releaseBusinessObject in a Finally block. The methods shown cache nothing, so each call
' reflects the database at that moment, and failures surface as exceptions with texts from
' My.Resources or the company's last error.
Imports IXLAREN.B1.picklists
Imports IXLAREN.GraphicOperations

Partial Public Module B1

#Region "Classes"

    Partial Public Class itemClass

        ''' <summary>
        ''' Each simple getter reads one OITM column for this item code through simpleScalarQuery
        ''' and relies on implicit conversion to the declared return type.
        ''' </summary>
        Public Function getOnHand() As Double
            Return B1.simpleScalarQuery("OnHand", "OITM", "ItemCode", _itemCode)
        End Function
        Public Function getName() As String
            Return B1.simpleScalarQuery("ItemName", "OITM", "ItemCode", _itemCode)
        End Function
        Public Function getForeignName() As String
            Return B1.simpleScalarQuery("FrgnName", "OITM", "ItemCode", _itemCode)
        End Function
        Public Function getGroupCode() As Integer
            Return B1.simpleScalarQuery("ItmsGrpCod", "OITM", "ItemCode", _itemCode)
        End Function

        ''' <summary>
        ''' The existence check comes first, so a wrong item code raises a clear exception instead
        ''' of an empty scalar. The number is spliced into the column name, so propertyNumber 5
        ''' reads QryGroup5. Only the stored flag "Y" gives True.
        ''' </summary>
        Public Function getProperty(ByVal propertyNumber As Integer) As Boolean
            If Not exists() Then
                Throw New Exception(String.Format(My.Resources.Resources.exItemCodeNotFound, _itemCode))
            End If
            Dim query As String = String.Format("Select QryGroup{0} from OITM Where ItemCode = N'{1}'", propertyNumber, Main.TSQL_Escape(_itemCode))
            Return CStr(B1.Run_Scalar_Query(query)) = "Y"
        End Function

        ''' <summary>
        ''' Loads the item through the DI API and collects the indexes whose Properties flag is
        ''' tYES. For an item with properties 3 and 10 set, the list holds the boxed integers 3 and
        ''' 10 in ascending order.
        ''' </summary>
        Public Function getProperties() As ArrayList
            Dim oItem As SAPbobsCOM.Items = Nothing
            Dim result As New ArrayList()

            Try
                oItem = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
                If Not oItem.GetByKey(_itemCode) Then
                    Throw New Exception(String.Format(My.Resources.Resources.exNonexistentItem, _itemCode))
                Else
                    'iterate all properties in OITM and add their number to the Arraylist
                    For i As Integer = 1 To 64
                        If oItem.Properties(i) = SAPbobsCOM.BoYesNoEnum.tYES Then
                            result.Add(i)
                        End If
                    Next
                    ' Returning from inside Try still runs the Finally, so the business object is
                    ' released on the success path as well as on the exception path.
                    Return result
                End If
            Finally
                B1.releaseBusinessObject(oItem)
            End Try

        End Function

        ''' <summary>
        ''' Sets the minimum level on the loaded DI object. Update returns nonzero on failure, and
        ''' the company's last error text becomes the exception message; nothing is saved then.
        ''' </summary>
        Public Sub setMinInventory(ByVal minimumLevel As Double)
            Dim oItem As SAPbobsCOM.Items = Nothing

            Try
                oItem = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
                If Not oItem.GetByKey(_itemCode) Then
                    Throw New Exception(String.Format(My.Resources.Resources.exNonexistentItem, _itemCode))
                End If
                oItem.MinInventory = minimumLevel
                If oItem.Update <> 0 Then Throw New Exception(com.GetLastErrorDescription)
            Finally
                B1.releaseBusinessObject(oItem)
            End Try
        End Sub
        ''' <summary>
        ''' Same load, assign, Update pattern as setMinInventory, applied to the desired inventory
        ''' level.
        ''' </summary>
        Public Sub setDesiredInventory(ByVal desiredInventory As Double)
            Dim oItem As SAPbobsCOM.Items = Nothing

            Try
                oItem = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
                If Not oItem.GetByKey(_itemCode) Then
                    Throw New Exception(String.Format(My.Resources.Resources.exNonexistentItem, _itemCode))
                End If
                oItem.DesiredInventory = desiredInventory
                If oItem.Update <> 0 Then Throw New Exception(com.GetLastErrorDescription)
            Finally
                B1.releaseBusinessObject(oItem)
            End Try
        End Sub

        ''' <summary>
        ''' FirmCode is read as an Integer, the same way as the group code above.
        ''' </summary>
        Public Function getManufacturer() As Integer
            Return B1.simpleScalarQuery("FirmCode", "OITM", "ItemCode", _itemCode)
        End Function

        ''' <summary>
        ''' Reads the serial-number flag from the DI object rather than by SQL, so an unknown item
        ''' code throws exNonexistentItem.
        ''' </summary>
        Public Function isManagedBySerialNumbers() As Boolean
            Dim oItem As SAPbobsCOM.Items = Nothing

            Try
                oItem = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
                If Not oItem.GetByKey(_itemCode) Then
                    Throw New Exception(String.Format(My.Resources.Resources.exNonexistentItem, _itemCode))
                Else
                    Return oItem.ManageSerialNumbers = SAPbobsCOM.BoYesNoEnum.tYES
                End If
            Finally
                B1.releaseBusinessObject(oItem)
            End Try
        End Function

        ''' <summary>
        ''' DI-based counterpart of getUdf: the field name is looked up in the loaded object's
        ''' UserFields collection, not used as a SQL column.
        ''' </summary>
        Public Function getUdfUsingDI(ByVal UDF As String) As Object

            Dim oItems As SAPbobsCOM.Items = Nothing

            Try
                oItems = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
                If Not oItems.GetByKey(_itemCode) Then
                    Throw New Exception(String.Format(My.Resources.Resources.exNonexistentItem, _itemCode))
                Else
                    Return oItems.UserFields.Fields.Item(UDF).Value
                End If
            Finally
                B1.releaseBusinessObject(oItems)
            End Try

        End Function

        ''' <summary>
        ''' The name is passed as the column to select, so it must be the full OITM column name.
        ''' </summary>
        Public Function getUdf(ByVal UdfFieldName As String) As Object
            Return B1.simpleScalarQuery(UdfFieldName, "OITM", "ItemCode", _itemCode)
        End Function

        ''' <summary>
        ''' The PriceList number selects the source. A normal list number reads ITM1, -1 reads the
        ''' last purchase price and its currency from OITM, and -2 reads the last evaluated price
        ''' paired with the company's local currency from GetAdminInfo.
        ''' </summary>
        Public Function getPrice(ByVal PriceList As Integer) As Price
            ' Default query: for PriceList 2 it filters ITM1 on this ItemCode and PriceList = 2,
            ' and the two branches below overwrite it for the special values.
            Dim query As String = String.Format("Select Price, Currency From ITM1 Where ItemCode = N'{0}' and PriceList = {1} ", Main.TSQL_Escape(_itemCode), PriceList)
            If PriceList = -1 Then
                ' Both special queries alias their columns to Price and Currency, so the result
                ' reading below works the same for all three sources.
                query = String.Format("Select Price    = LastPurPrc, Currency = LastPurCur From OITM Where ItemCode = N'{0}' ", Main.TSQL_Escape(_itemCode))
            ElseIf PriceList = -2 Then
                query = String.Format("Select Price    = LstEvlPric, Currency = N'{1}' From OITM Where ItemCode = N'{0}' ", Main.TSQL_Escape(_itemCode), B1.com.GetCompanyService.GetAdminInfo.LocalCurrency)
            End If
            Dim results As New queryResults(query)
            ' No row means neither this item nor the requested list matched, and it is reported as
            ' a nonexistent price list. Only row 0 is read after this.
            If results.totalRows = 0 Then Throw New Exception(String.Format(My.Resources.Resources.exNonexistentPriceList, PriceList))
            Dim result As New Price
            result.sum = CType(results.value("Price", 0), Double)
            result.currency = CType(results.value("Currency", 0), String)
            Return result
        End Function

        ''' <summary>
        ''' Writes a user field through the DI object, so the change is saved by Update, with
        ''' CompanyLastErrorString as the failure message.
        ''' </summary>
        Public Sub setUdfUsingDI(ByVal udfFieldName As String, ByVal value As Object)
            Dim oItem As SAPbobsCOM.Items = Nothing

            Try
                oItem = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
                If Not oItem.GetByKey(_itemCode) Then
                    Throw New Exception(String.Format(My.Resources.Resources.exNonexistentItem, _itemCode))
                Else
                    oItem.UserFields.Fields.Item(udfFieldName).value = value
                    If oItem.Update <> 0 Then Throw New Exception(CompanyLastErrorString)
                End If
            Finally
                B1.releaseBusinessObject(oItem)
            End Try
        End Sub

        ''' <summary>
        ''' Writes any OITM column by SQL through simpleUpdateQuery, without loading a DI object;
        ''' nothing here restricts it to user fields despite the parameter name.
        ''' </summary>
        Public Sub setField(ByVal udfFieldName As String, ByVal value As Object)
            B1.simpleUpdateQuery(udfFieldName, value, "OITM", "ItemCode", _itemCode)
        End Sub

        ''' <summary>
        ''' DI-based variant of isInventoryManagaed: it loads the whole item and throws for an
        ''' unknown code.
        ''' </summary>
        Public Function isInventoryManagaed_DI() As Boolean
            Dim oItem As SAPbobsCOM.Items = Nothing
            Try
                oItem = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
                If Not oItem.GetByKey(_itemCode) Then
                    Throw New Exception(String.Format(My.Resources.Resources.exNonexistentItem, _itemCode))
                Else
                    Return oItem.InventoryItem = SAPbobsCOM.BoYesNoEnum.tYES
                End If
            Finally
                B1.releaseBusinessObject(oItem)
            End Try
        End Function

        ''' <summary>
        ''' SQL variant: the InvntItem column is compared with "Y" after ToString.
        ''' </summary>
        Public Function isInventoryManagaed() As Boolean
            Dim result As String = simpleScalarQuery("InvntItem", "OITM", "ItemCode", _itemCode).ToString
            Return result = "Y"
        End Function

        ''' <summary>
        ''' Deletes the item through the DI object; a nonzero Remove result throws with
        ''' CompanyLastErrorString.
        ''' </summary>
        Public Sub remove()
            Dim oItem As SAPbobsCOM.Items = Nothing
            Try
                oItem = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
                If Not oItem.GetByKey(_itemCode) Then
                    Throw New Exception(String.Format(My.Resources.Resources.exNonexistentItem, _itemCode))
                Else
                    If oItem.Remove <> 0 Then Throw New Exception(CompanyLastErrorString)
                End If
            Finally
                B1.releaseBusinessObject(oItem)
            End Try
        End Sub
        ''' <summary>
        ''' Only stores the code; no method checks that the item exists until it is called.
        ''' </summary>
        Public Sub New(ByVal itemCode As String)
            _itemCode = itemCode
        End Sub
    End Class

    Public Class items
        ''' <summary>
        ''' Finds the single item whose given column equals fieldValue. fieldName becomes the column
        ''' in the WHERE clause, so CodeBars and "123" give Where CodeBars = N'123'. Zero matches
        ''' and several matches both throw, so a returned code is unique for that value.
        ''' </summary>
        Public Shared Function getItemCodeByOtherField(ByVal fieldName As String, ByVal fieldValue As String) As String
            Dim query As String = String.Format("Select ItemCode From OITM Where {0} = N'{1}' ", fieldName, Main.TSQL_Escape(fieldValue))
            Dim results() As Object = B1.Run_Vector_Query(query)
            If results Is Nothing OrElse results.Length = 0 Then
                Throw New Exception(String.Format(My.Resources.Resources.exItemWithFieldXvalueYnotFound, fieldName, fieldValue))
            End If
            If results.Length > 1 Then Throw New Exception(String.Format(My.Resources.Resources.exItemWithFieldXvalueYexistsMoreThanOne, fieldName, fieldValue))
            Return results(0).ToString
        End Function
    End Class

    ''' <summary>
    ''' Holds one OWHS warehouse code. Like the other wrappers, it checks nothing at construction.
    ''' </summary>
    Public Class warehouseClass
        Private _whsCode As String = Nothing

        ''' <summary>
        ''' A non-Nothing scalar means a row with this WhsCode was found.
        ''' </summary>
        Public Function exists() As Boolean
            Dim query As String = String.Format("Select WhsCode From OWHS Where WhsCode = N'{0}' ", Main.TSQL_Escape(_whsCode))
            Return B1.Run_Scalar_Query(query) IsNot Nothing
        End Function

        ''' <summary>
        ''' Reads a user field from the loaded Warehouses object; an unknown code throws
        ''' exNonexistentWarehouse.
        ''' </summary>
        Public Function getUdfUsingDI(ByVal UDF As String) As Object

            Dim oWhs As SAPbobsCOM.Warehouses = Nothing

            Try
                oWhs = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oWarehouses)
                If Not oWhs.GetByKey(_whsCode) Then
                    Throw New Exception(String.Format(My.Resources.Resources.exNonexistentWarehouse, _whsCode))
                Else
                    Return oWhs.UserFields.Fields.Item(UDF).Value
                End If
            Finally
                B1.releaseBusinessObject(oWhs)
            End Try

        End Function
        Public Function getUdf(ByVal UdfFieldName As String) As Object
            Return B1.simpleScalarQuery(UdfFieldName, "OWHS", "WhsCode", _whsCode)
        End Function
        ''' <summary>
        ''' Unlike the OCRD getters, which return "" for no row, a missing warehouse here throws.
        ''' </summary>
        Public Function getName() As String
            Dim result As Object = simpleScalarQuery("WhsName", "OWHS", "WhsCode", _whsCode)
            If result Is Nothing Then
                Throw New Exception(String.Format("Warehouse {0} does not exist", _whsCode))
            Else
                Return result.ToString()
            End If
        End Function

        Public Sub New(ByVal whsCode As String)
            _whsCode = whsCode
        End Sub
    End Class

    ''' <summary>
    ''' The number given to the constructor is matched against OITG.ItmsTypCod.
    ''' </summary>
    Public Class itemPropertyClass
        Private _number As Integer = -1

        Public Function getName() As String
            ' The name of item property 5 is ItmsGrpNam from the OITG row with ItmsTypCod 5.
            Dim query As String = String.Format("Select ItmsGrpNam from OITG where ItmsTypCod = {0}", _number)
            Return B1.Run_Scalar_Query(query)
        End Function

        Public Sub New(ByVal propertyNumber As Integer)
            _number = propertyNumber
        End Sub
    End Class

    ''' <summary>
    ''' Queries OSCN rows that match both the item code and the card code held by this instance.
    ''' </summary>
    Public Class alternateCatNumClass
        Private _itemCode As String = Nothing
        Private _cardCode As String = Nothing

        ''' <summary>
        ''' True when the pair has at least one Substitute row, using the count below.
        ''' </summary>
        Public Function exists() As Boolean
            Return getSubstitutesCount() > 0
        End Function
        ''' <summary>
        ''' Checks for one specific Substitute value within the item and card pair.
        ''' </summary>
        Public Function exists(ByVal substitute As String) As Boolean
            Dim query As String = String.Format("Select Top 1 Substitute From OSCN Where ItemCode = N'{0}' and CardCode = N'{1}' and Substitute = N'{2}' ", _
                                                Main.TSQL_Escape(_itemCode), Main.TSQL_Escape(_cardCode), Main.TSQL_Escape(substitute))
            Return B1.SQL_Exists(query)
        End Function
        Public Function getSubstitutesCount() As Integer
            Dim query As String = String.Format("Select Count(1) From OSCN Where ItemCode = N'{0}' and CardCode = N'{1}' ", _
                                                Main.TSQL_Escape(_itemCode), Main.TSQL_Escape(_cardCode))
            ' Count always returns one row, so a pair with no substitutes yields 0 rather than an
            ' empty result.
            Return CType(B1.Run_Scalar_Query(query), Integer)
        End Function
        ''' <summary>
        ''' Returns every Substitute for the pair as strings through Run_StringVector_Query.
        ''' </summary>
        Public Function getSubstitutes() As String()
            Dim query As String = String.Format("Select Substitute From OSCN Where ItemCode = N'{0}' and CardCode = N'{1}' ", _
                                                Main.TSQL_Escape(_itemCode), Main.TSQL_Escape(_cardCode))
            Return B1.Run_StringVector_Query(query)
        End Function
        Public Function getFirstSubstitute() As String
            Dim query As String = String.Format("Select Top 1 Substitute From OSCN Where ItemCode = N'{0}' and CardCode = N'{1}' ", _
                                               Main.TSQL_Escape(_itemCode), Main.TSQL_Escape(_cardCode))
            Dim result As Object = B1.Run_Scalar_Query(query)
            ' Returns Nothing when the pair has no substitute, and otherwise the text of the
            ' single row that Top 1 returns.
            If result Is Nothing Then Return Nothing Else Return result.ToString
        End Function

        Public Sub New(ByVal itemCode As String, ByVal cardCode As String)
            _itemCode = itemCode
            _cardCode = cardCode
        End Sub
    End Class

    ''' <summary>
    ''' Identifies one OUSR row by its numeric userid, held in _key.
    ''' </summary>
    Public Class userClass
        Private _key As Integer = -1
        ReadOnly Property key() As Integer
            Get
                Return _key
            End Get
        End Property
        Public Function getUdf(ByVal fieldName As String) As String
            ' fieldName is placed in the query as the selected column, and the result is "" when
            ' no value comes back.
            Dim query As String = String.Format("Select {1} From OUSR Where userid = {0} ", _key, fieldName)
            Dim value As Object = B1.Run_Scalar_Query(query)
            If value Is Nothing Then Return "" Else Return CType(value, String)
        End Function
        Public Sub New(ByVal key As Integer)
            _key = key
        End Sub
        ''' <summary>
        ''' Resolves a user code to its userid at construction, so an unknown code throws here
        ''' instead of in later calls.
        ''' </summary>
        Public Sub New(ByVal userCode As String)
            Dim query As String = String.Format("Select userid From OUSR Where User_Code = N'{0}' ", Main.TSQL_Escape(userCode))
            Dim result As Object = B1.Run_Scalar_Query(query)
            If result Is Nothing Then Throw New Exception(String.Format("User ID {0} does not exist", userCode))
            _key = CType(result, Integer)
        End Sub

    End Class

    ''' <summary>
    ''' Refers to the OSPP special price for one item and business partner pair.
    ''' </summary>
    Public Class specialPricesClass
        Private _itemCode As String = Nothing
        Private _cardCode As String = Nothing

        Public Function exists() As Boolean
            Dim query As String = String.Format("Select Top 1 1 From OSPP Where ItemCode = N'{0}' and CardCode = N'{1}' ", Main.TSQL_Escape(_itemCode), Main.TSQL_Escape(_cardCode))
            Return B1.SQL_Exists(query)
        End Function
        ''' <summary>
        ''' Runs an SQL existence check before loading the DI object, then sets the price and the
        ''' currency together and saves them with one update call.
        ''' </summary>
        Public Sub updatePrice(ByVal price As Double, ByVal currency As String)
            If Not exists() Then Throw New Exception()
            Dim oSpecialPrices As SAPbobsCOM.SpecialPrices = CType(B1.com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oSpecialPrices), SAPbobsCOM.SpecialPrices)
            Try
                If Not oSpecialPrices.GetByKey(_itemCode, _cardCode) Then
                    Throw New Exception(String.Format(My.Resources.Resources.exOSPPnotFoundForItemXbpY, _itemCode, _cardCode))
                End If
                oSpecialPrices.Price = price
                oSpecialPrices.Currency = currency
                If oSpecialPrices.update <> 0 Then Throw New Exception(B1.com.GetLastErrorDescription)
            Finally
                B1.releaseBusinessObject(oSpecialPrices)
            End Try
        End Sub

        ''' <summary>
        ''' Lists every item that has a special price for the partner, then loads and removes each
        ''' one with a fresh DI object.
        ''' </summary>
        Public Shared Sub removeAll(ByVal cardCode As String)
            Dim query As String = String.Format("Select ItemCode from OSPP where CardCode = N'{0}'", Main.TSQL_Escape(cardCode))
            Dim results As New B1.queryResults(query)
            Dim oSpecialPrices As SAPbobsCOM.SpecialPrices = Nothing
            Try
                For i As Integer = 0 To results.totalRows - 1
                    oSpecialPrices = CType(B1.com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oSpecialPrices), SAPbobsCOM.SpecialPrices)
                    Dim itemCode As String = results.value("ItemCode", i)
                    If Not oSpecialPrices.GetByKey(itemCode, cardCode) Then
                        Throw New Exception("OSPP not found")
                    End If
                    If oSpecialPrices.Remove <> 0 Then Throw New Exception(B1.com.GetLastErrorDescription)
                    ' Releasing the object and setting the variable to Nothing at the end of each
                    ' pass means the Finally releases only an object still held when a removal
                    ' throws.
                    B1.releaseBusinessObject(oSpecialPrices)
                    oSpecialPrices = Nothing
                Next
            Finally
                B1.releaseBusinessObject(oSpecialPrices)
            End Try

        End Sub
        Public Sub New(ByVal itemCode As String, ByVal cardCode As String)
            _itemCode = itemCode
            _cardCode = cardCode
        End Sub
    End Class


    ''' <summary>
    ''' The number given to the constructor is matched against OCQG.GroupCode.
    ''' </summary>
    Public Class bpPropertyClass
        Private _number As Integer = -1
        Public Function getName() As String
            Dim query As String = String.Format("Select GroupName from OCQG where GroupCode = {0}", _number)
            Return B1.Run_Scalar_Query(query)
        End Function
        Public Sub New(ByVal propertyNumber As Integer)
            _number = propertyNumber
        End Sub
    End Class

    ''' <summary>
    ''' Wraps one OCRD business partner code.
    ''' </summary>
    Public Class cards
        Private _cardCode As String = Nothing

        ''' <summary>
        ''' Works like items.getItemCodeByOtherField but for OCRD. When nothing matches and
        ''' defaultCardCode is given, that default is returned instead of an exception. Several
        ''' matches still throw, with or without a default.
        ''' </summary>
        Public Shared Function getCardCodeByOtherField(ByVal fieldName As String, ByVal fieldValue As String, Optional ByVal defaultCardCode As String = Nothing) As String
            Dim query As String = String.Format("Select CardCode From OCRD Where {0} = N'{1}' ", fieldName, Main.TSQL_Escape(fieldValue))
            Dim results() As Object = B1.Run_Vector_Query(query)
            If results Is Nothing OrElse results.Length = 0 Then
                If defaultCardCode IsNot Nothing Then Return defaultCardCode
                Throw New Exception(String.Format(My.Resources.Resources.exBPWithFieldXvalueYnotFound, fieldName, fieldValue))
            End If
            If results.Length > 1 Then Throw New Exception(String.Format(My.Resources.Resources.exBPWithFieldXvalueYexistsMoreThanOne, fieldName, fieldValue))
            Return results(0).ToString
        End Function

        Public Function exists() As Boolean
            Dim query As String = String.Format("Select CardCode From OCRD Where CardCode = N'{0}' ", Main.TSQL_Escape(_cardCode))
            Return B1.Run_Scalar_Query(query) IsNot Nothing
        End Function

        ''' <summary>
        ''' QryGroup{n} of this partner is compared with "Y", so property 7 reads QryGroup7.
        ''' </summary>
        Public Function [property](ByVal propertyNumber As Integer) As Boolean
            Dim query As String = String.Format("Select QryGroup{1} From OCRD Where CardCode = N'{0}' ", Main.TSQL_Escape(_cardCode), propertyNumber)
            Return (CStr(B1.Run_Scalar_Query(query)) = "Y")
        End Function
        ''' <summary>
        ''' fieldName is used as the selected column. The value is trimmed, and "" is returned when
        ''' the query gives Nothing.
        ''' </summary>
        Public Function getFieldValue(ByVal fieldName As String) As String
            Dim query As String = String.Format("Select {1} From OCRD Where CardCode = N'{0}' ", Main.TSQL_Escape(_cardCode), fieldName)
            Dim result As Object = B1.Run_Scalar_Query(query)
            If result Is Nothing Then Return "" Else Return CType(result, String).Trim
        End Function
        Public Function getUdf(ByVal fieldName As String) As String
            ' Adds the user-field prefix unless one is already there, whatever its case: "Region"
            ' becomes "U_Region", while "u_Region" is kept as it is.
            If Not fieldName.ToUpper.StartsWith("U_") Then fieldName = "U_" & fieldName
            Return getFieldValue(fieldName)
        End Function

        Public Function getCurrency() As String
            Dim query As String = String.Format("Select Currency From OCRD Where CardCode = N'{0}' ", Main.TSQL_Escape(_cardCode))
            Dim result As Object = B1.Run_Scalar_Query(query)
            If result Is Nothing Then Return "" Else Return CType(result, String)
        End Function

        ''' <summary>
        ''' Adds a ship-to address line to the loaded partner. The change only exists in the object
        ''' until Update succeeds.
        ''' </summary>
        Public Sub addShippingAddress(ByVal addressName As String, ByVal city As String, ByVal street As String)
            Dim oBp As SAPbobsCOM.BusinessPartners = Nothing
            Try
                oBp = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
                If Not oBp.GetByKey(_cardCode) Then
                    Throw New Exception(String.Format("Business Partner {0} does not exist", _cardCode))
                End If
                With oBp.Addresses
                    ' The current line is the partner's first address, if it has one: Add appends
                    ' the new line to fill. It is saved only through oBp.Update below.
                    If .AddressName <> "" Then .Add()
                    .AddressName = addressName
                    .City = city
                    .Street = street
                    .AddressType = SAPbobsCOM.BoAddressType.bo_ShipTo
                End With
                If oBp.Update <> 0 Then
                    Throw New Exception(String.Format("Failed to add shipping address: {0}", com.GetLastErrorDescription))
                End If
            Finally
                B1.releaseBusinessObject(oBp)
            End Try
        End Sub

        ''' <summary>
        ''' Adds a contact person with a name and first phone number to the loaded partner and saves
        ''' it with Update.
        ''' </summary>
        Public Sub addContactPerson(ByVal name As String, ByVal phone1 As String)
            Dim oBp As SAPbobsCOM.BusinessPartners = Nothing
            Try
                oBp = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
                If Not oBp.GetByKey(_cardCode) Then
                    Throw New Exception(String.Format("Business Partner {0} does not exist", _cardCode))
                End If
                With oBp.ContactEmployees
                    ' As with addresses, the contact gets a new line and is stored only when Update
                    ' succeeds.
                    If .Name <> "" Then .Add()
                    .Name = name
                    .Phone1 = phone1
                End With
                If oBp.Update <> 0 Then
                    Throw New Exception(String.Format("Failed to add contact person: {0}", com.GetLastErrorDescription))
                End If
            Finally
                B1.releaseBusinessObject(oBp)
            End Try
        End Sub

        ''' <summary>
        ''' Replaces the partner's email address and saves it through Update; failure wraps the
        ''' company's last error.
        ''' </summary>
        Public Sub setEmail(ByVal email As String)
            Dim oBp As SAPbobsCOM.BusinessPartners = Nothing
            Try
                oBp = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
                If Not oBp.GetByKey(_cardCode) Then
                    Throw New Exception(String.Format("Business Partner {0} does not exist", _cardCode))
                End If
                oBp.EmailAddress = email
                If oBp.Update <> 0 Then
                    Throw New Exception(String.Format("Failed to set email address: {0}", com.GetLastErrorDescription))
                End If
            Finally
                B1.releaseBusinessObject(oBp)
            End Try
        End Sub
        ''' <summary>
        ''' Writes by SQL Update. The value is escaped and quoted as N'', so it is always stored as
        ''' a string literal. useDI is passed on to Run_Query unchanged.
        ''' </summary>
        Public Sub setField(ByVal fieldName As String, ByVal value As String, Optional ByVal useDI As Boolean = False)
            Dim query As String = String.Format("Update OCRD Set {1} = N'{2}' Where CardCode = N'{0}' ", Main.TSQL_Escape(_cardCode), fieldName, Main.TSQL_Escape(value))
            B1.Run_Query(query, useDI)
        End Sub

        ''' <summary>
        ''' Builds the same statement as setField. Unlike getUdf, it adds no U_ prefix, so callers
        ''' pass the full column name.
        ''' </summary>
        Public Sub setUdf(ByVal fieldName As String, ByVal value As String, Optional ByVal useDI As Boolean = False)
            Dim query As String = String.Format("Update OCRD Set {1} = N'{2}' Where CardCode = N'{0}' ", Main.TSQL_Escape(_cardCode), fieldName, Main.TSQL_Escape(value))
            B1.Run_Query(query, useDI)
        End Sub

        ''' <summary>
        ''' Returns the FatherCard column, or "" when the query gives Nothing.
        ''' </summary>
        Public Function getFatherBpCode() As String
            Dim query As String = String.Format("Select FatherCard From OCRD Where CardCode = N'{0}' ", Main.TSQL_Escape(_cardCode))
            Dim result As Object = B1.Run_Scalar_Query(query)
            If result Is Nothing Then Return "" Else Return CType(result, String)
        End Function

        Public Function getName() As String
            Dim query As String = String.Format("Select CardName From OCRD Where CardCode = N'{0}' ", Main.TSQL_Escape(_cardCode))
            Dim result As Object = B1.Run_Scalar_Query(query)
            If result Is Nothing Then Return "" Else Return CType(result, String)
        End Function

        Public Sub New(ByVal cardCode As String)
            _cardCode = cardCode
        End Sub
    End Class

    ''' <summary>
    ''' Wraps one OPLN price list number.
    ''' </summary>
    Public Class priceLists
        Private _priceListNumber As Integer = 0
        Public Function getGroupCode() As Integer
            Dim query As String = String.Format("Select GroupCode From OPLN Where ListNum = {0} ", _priceListNumber)
            ' When the scalar comes back as Nothing, as exists treats a missing list, CType gives
            ' 0 as the group code.
            Return CType(B1.Run_Scalar_Query(query), Integer)
        End Function
        Public Function exists() As Boolean
            Dim query As String = String.Format("Select ListNum From OPLN Where ListNum = {0} ", _priceListNumber)
            Return B1.Run_Scalar_Query(query) IsNot Nothing
        End Function

        Public Sub New(ByVal priceListNumber As Integer)
            _priceListNumber = priceListNumber
        End Sub
    End Class

    Public Class banks
        Private _bankCode As String = Nothing
        ''' <summary>
        ''' SQL_Exists receives a query that selects a constant for each ODSC row with this bank
        ''' code.
        ''' </summary>
        Public Function exists() As Boolean
            Dim query As String = String.Format("Select 1 From ODSC Where Bankcode = N'{0}' ", Main.TSQL_Escape(_bankCode))
            Return B1.SQL_Exists(query)
        End Function

        Public Sub New(ByVal bankCode As String)
            _bankCode = bankCode
        End Sub
    End Class


    Partial Public Class formClass
        ''' <summary>
        ''' The UI form that getItemValue reads its items from.
        ''' </summary>
        Private _form As SAPbouiCOM.Form

        ''' <summary>
        ''' ByRef has no further effect, because the constructor only stores the reference it
        ''' receives.
        ''' </summary>
        Public Sub New(ByRef formObject As SAPbouiCOM.Form)
            _form = formObject
        End Sub

        ''' <summary>
        ''' Looks up an already open form by its unique ID in the application's Forms collection.
        ''' </summary>
        Public Sub New(ByVal formUID As String)
            _form = B1.app.Forms.Item(formUID)
        End Sub

        ''' <summary>
        ''' Returns a control's value as text: a checked box gives "Y" and an unchecked one "N", a
        ''' combo box gives its selected value or Nothing when nothing is selected, and an edit or
        ''' extended edit gives its Value. Any other item type throws with the item's UID and type.
        ''' </summary>
        Public Function getItemValue(ByVal itemUID As String) As String
            Dim oItem As SAPbouiCOM.Item = _form.Items.Item(itemUID)
            Dim result As String = Nothing
            Select Case oItem.Type
                Case SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX
                    Dim oCheckBox As SAPbouiCOM.CheckBox = CType(oItem.Specific, SAPbouiCOM.CheckBox)
                    If oCheckBox.Checked Then result = "Y" Else result = "N"
                Case SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX
                    Dim oComboBox As SAPbouiCOM.ComboBox = CType(oItem.Specific, SAPbouiCOM.ComboBox)
                    If oComboBox.Selected IsNot Nothing Then result = oComboBox.Selected.Value
                Case SAPbouiCOM.BoFormItemTypes.it_EDIT, SAPbouiCOM.BoFormItemTypes.it_EXTEDIT
                    Dim oEdit As SAPbouiCOM.EditText = CType(oItem.Specific, SAPbouiCOM.EditText)
                    result = oEdit.Value
                Case Else
                    Throw New Exception(String.Format("Unsupported item {0}, of type {1}", itemUID, oItem.Type.ToString))
            End Select
            Return result
        End Function
    End Class

#End Region

End Module
