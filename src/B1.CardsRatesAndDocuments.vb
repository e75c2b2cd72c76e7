' These routines read and change business partners, exchange rates, journal entries, price lists,
' alternate catalog numbers, drafts and marketing documents through the shared company connection
' com. Each one gets a business object or recordset, loads by key or runs a query, and turns a
' missing row or a nonzero Add, Update, Remove or Close result into an exception that carries the
' error text. The COM object is released in a Finally block, so it is freed on success and on
' failure. Some lookups go through the helpers Run_Scalar_Query, SQL_Exists,
' sql.ExecuteScalarQuery or queryResults instead of a raw recordset. String arguments are passed
' through TSQL_Escape before being placed in N'' literals.
Imports IXLAREN.Library
Partial Public Module B1

    ''' <summary>
    ''' Adds an activity for the partner that is already marked closed and is dated at the current
    ''' moment. activityType is passed through as an integer code. If Add fails, the error carries
    ''' CompanyLastErrorString, and the contact object is released either way.
    ''' </summary>
    Public Sub Card_Add_Activity(ByVal cardCode As String, ByVal activity As SAPbobsCOM.BoActivities, ByVal activityType As Integer, ByVal activityNotes As String)
        Dim obj As SAPbobsCOM.Contacts = Nothing
        Try
            obj = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContacts)
            obj.CardCode = cardCode
            obj.Closed = SAPbobsCOM.BoYesNoEnum.tYES
            obj.ContactDate = Now
            obj.Notes = activityNotes
            obj.Activity = activity
            obj.ActivityType = activityType
            If (obj.Add() <> 0) Then Throw New Exception(CompanyLastErrorString)
        Finally
            releaseBusinessObject(obj)
        End Try
    End Sub


    ''' <summary>
    ''' Loads the partner by CardCode and returns its foreign name. An unknown code raises
    ''' exNonexistentCard formatted with that code. The Finally block releases the object, clears
    ''' the reference and forces a collection so the COM wrapper is let go at once.
    ''' </summary>
    Function Card_Get_ForeignName(ByVal CardCode As String) As String
        Dim obj As SAPbobsCOM.BusinessPartners = Nothing
        Try
            obj = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
            Dim positiveResult As Boolean = obj.GetByKey(CardCode)
            If Not positiveResult Then Throw New Exception(String.Format(My.Resources.exNonexistentCard, CardCode))
            Return obj.CardForeignName
        Catch ex As Exception
            Throw ex
        Finally
            If obj IsNot Nothing Then releaseBusinessObject(obj) : obj = Nothing : System.GC.Collect()
        End Try
    End Function


    ''' <summary>
    ''' Loads the partner, changes only PriceListNum and saves it. The number is not checked here,
    ''' so a bad value only shows up as an Update error with the company's last error text.
    ''' </summary>
    Sub Card_Set_PriceList(ByVal CardCode As String, ByVal priceList As Integer)
        Dim obj As SAPbobsCOM.BusinessPartners = Nothing
        Try
            obj = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
            Dim positiveResult As Boolean = obj.GetByKey(CardCode)
            If Not positiveResult Then Throw New Exception(String.Format(My.Resources.exNonexistentCard, CardCode))
            obj.PriceListNum = priceList
            Dim errorNum = obj.Update()
            If (errorNum <> 0) Then Throw New Exception(CompanyLastErrorString)
        Finally
            releaseBusinessObject(obj)
        End Try
    End Sub


    ''' <summary>
    ''' Hace un update al businessPartner seteandole un nuevo nombre
    ''' </summary>
    Sub Card_Set_Name(ByVal CardCode As String, ByVal CardName As String)
        Dim obj As SAPbobsCOM.BusinessPartners = Nothing
        Try
            obj = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
            Dim positiveResult As Boolean = obj.GetByKey(CardCode)
            If Not positiveResult Then Throw New Exception(String.Format(My.Resources.exNonexistentCard, CardCode))
            ' GetByKey filled the object first, so Update writes back every other field as it was
            ' loaded and only the name changes.
            obj.CardName = CardName
            Dim errorNum = obj.Update()
            If (errorNum <> 0) Then Throw New Exception(CompanyLastErrorString)
        Finally
            releaseBusinessObject(obj)
        End Try
    End Sub


    ''' <summary>
    ''' Uses the same load, change and Update pattern as the name setter, but for CardForeignName.
    ''' An unknown code raises before anything is written.
    ''' </summary>
    Sub Card_Set_ForeignName(ByVal CardCode As String, ByVal ForeignName As String)
        Dim obj As SAPbobsCOM.BusinessPartners = Nothing
        Try
            obj = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
            Dim positiveResult As Boolean = obj.GetByKey(CardCode)
            If Not positiveResult Then Throw New Exception(String.Format(My.Resources.exNonexistentCard, CardCode))
            obj.CardForeignName = ForeignName
            Dim errorNum = obj.Update()
            If (errorNum <> 0) Then Throw New Exception(CompanyLastErrorString)
        Finally
            releaseBusinessObject(obj)
        End Try
    End Sub


    ''' <summary>
    ''' Creates a new partner from the code, type, name and foreign name. GroupCode is optional and
    ''' defaults to -1.
    ''' </summary>
    Sub Card_Create(ByVal CardCode As String, ByVal CardType As SAPbobsCOM.BoCardTypes, ByVal Name As String, ByVal ForeignName As String, Optional ByVal GroupCode As Integer = -1)
        Dim obj As SAPbobsCOM.BusinessPartners = Nothing

        Try
            obj = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
            obj.CardCode = CardCode
            obj.CardType = CardType
            obj.CardName = Name
            obj.CardForeignName = ForeignName
            ' -1 means no group was given, so the object's default group is left alone. For
            ' example, GroupCode 100 sets group 100, while leaving the argument out keeps the
            ' default.
            If GroupCode <> -1 Then obj.GroupCode = GroupCode

            'validate
            Dim errorNum = obj.Add()
            ' Add returns 0 on success. Any other value becomes an exception with the company's
            ' last error text, and nothing is saved.
            If (errorNum <> 0) Then Throw New Exception(CompanyLastErrorString)
        Finally
            releaseBusinessObject(obj)
        End Try
    End Sub


    ''' <summary>
    ''' Returns the rate for Currency on ValueDate from the first field of the recordset that
    ''' GetCurrencyRate hands back.
    ''' </summary>
    Function Currency_Get_Rate(ByVal Currency As String, ByVal ValueDate As Date) As Double
        Dim rs As SAPbobsCOM.Recordset = Nothing
        Dim sbobob As SAPbobsCOM.SBObob = Nothing
        Try
            sbobob = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
            rs = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' GetCurrencyRate returns its own recordset whose first field holds the rate, so the
            ' one created above is released before rs takes it.
            releaseBusinessObject(rs)
            rs = Nothing
            rs = sbobob.GetCurrencyRate(Currency, ValueDate)
            Return rs.Fields.Item(0).Value

        Catch ex As Exception
            ' Every failure inside the Try is replaced by exExchangeRateNotFound with the currency
            ' and date, whether the rate is missing or a COM call failed, so the original error
            ' text is not passed on.
            Throw New Exception(String.Format(My.Resources.exExchangeRateNotFound, Currency, ValueDate))

        Finally
            releaseBusinessObject(rs)
            releaseBusinessObject(sbobob)
        End Try

    End Function


    ''' <summary>
    ''' Stores Rate for Currency on ValueDate through the bridge object. Errors from SetCurrencyRate
    ''' propagate unchanged, because there is no Catch.
    ''' </summary>
    Sub Currency_Set_Rate(ByVal Currency As String, ByVal ValueDate As Date, ByVal Rate As Double)
        Dim sbobob As SAPbobsCOM.SBObob = Nothing
        Try
            sbobob = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
            sbobob.SetCurrencyRate(Currency, ValueDate, Rate, False)

        Finally
            ' The release and forced collection run only if the bridge object was actually
            ' obtained.
            If Not (sbobob Is Nothing) Then
                releaseBusinessObject(sbobob)
                sbobob = Nothing
                GC.Collect()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Maps an internal TransId to the journal entry's Number. If no row matches, an exception
    ''' naming the ID is raised.
    ''' </summary>
    Function JournalEntry_GetNumber(ByVal TransId As Integer) As Integer
        Dim rs As SAPbobsCOM.Recordset = Nothing
        Try
            rs = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The integer is written inside N'' quotes. For example, TransId 1234 produces "Where
            ' T0.TransId = N'1234'".
            Dim sqlquery As String = String.Format("Select T0.Number From OJDT T0 Where T0.TransId = N'{0}' ", TransId)
            RecSet_DoQuery_Extended(rs, sqlquery)

            If rs.RecordCount = 0 Then Throw New Exception(String.Format("No Journal Entry has the ID {0}", TransId))
            Return rs.Fields.Item(0).Value

        Finally
            releaseBusinessObject(rs)
        End Try
    End Function

    ''' <summary>
    ''' Finds the single TransId whose Ref1 equals the given text. Ref1 is not treated as unique, so
    ''' the row count decides the outcome: exactly one row returns its TransId, none raises, and
    ''' several raise an error listing every match.
    ''' </summary>
    Function JournalEntry_Get_By_Reference1(ByVal Reference1 As String) As Integer
        Dim rs As SAPbobsCOM.Recordset = Nothing

        Try
            rs = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim sqlquery = String.Format("Select T0.TransId From OJDT T0 Where T0.Ref1 = N'{0}' ", TSQL_Escape(Reference1))
            ' This method calls DoQuery directly, unlike most lookups in this module, which go
            ' through RecSet_DoQuery_Extended.
            rs.DoQuery(sqlquery)

            If rs.RecordCount > 1 Then
                Dim columnValues As New ArrayList
                ' Walks from the first row to EoF and collects each TransId. Unsplit joins them
                ' with commas for the message, so two matches 15 and 22 appear as their IDs joined
                ' by a comma.
                While Not rs.EoF
                    columnValues.Add(rs.Fields.Item(0).Value)
                    rs.MoveNext()
                End While
                Throw New Exception(String.Format("More than one Journal Entry has the reference1 '{0}': {1}", Reference1, Unsplit(columnValues, ",", Nothing, Nothing)))

            ElseIf rs.RecordCount = 0 Then
                Throw New Exception(String.Format("No Journal Entry has the reference1 '{0}'", Reference1))

            Else
                Return rs.Fields.Item(0).Value
            End If
        Finally
            releaseBusinessObject(rs)
        End Try
    End Function

    ''' <summary>
    ''' Returns Ref1 for a journal entry Number through Run_Scalar_Query. No check for a missing row
    ''' is made here.
    ''' </summary>
    Function JournalEntry_Get_Reference1_By_Number(ByVal Number As Integer) As String
        Dim sqlquery As String = String.Format("Select T0.Ref1 From OJDT T0 Where T0.Number = {0} ", Number)
        Return Run_Scalar_Query(sqlquery)
    End Function


    ''' <summary>
    ''' Overload that also requires RefDate to match, so Ref1 values reused on different days can be
    ''' told apart. The date is written as yyyyMMdd, and the error messages mention only Ref1, not
    ''' the date.
    ''' </summary>
    Function JournalEntry_Get_By_Reference1(ByVal Reference1 As String, ByVal ReferenceDate As Date) As Integer
        Dim rs As SAPbobsCOM.Recordset = Nothing

        Try
            rs = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim sqlquery = String.Format("Select T0.TransId From OJDT T0 Where T0.Ref1 = N'{0}' and T0.RefDate = '{1:yyyyMMdd}' ", TSQL_Escape(Reference1), ReferenceDate)
            rs.DoQuery(sqlquery)

            If rs.RecordCount > 1 Then
                Dim columnValues As New ArrayList
                While Not rs.EoF
                    columnValues.Add(rs.Fields.Item(0).Value)
                    rs.MoveNext()
                End While
                Throw New Exception(String.Format("More than one Journal Entry has the reference1 '{0}': {1}", Reference1, Unsplit(columnValues, ",", Nothing, Nothing)))

            ElseIf rs.RecordCount = 0 Then
                Throw New Exception(String.Format("No Journal Entry has the reference1 '{0}'", Reference1))

            Else
                Return rs.Fields.Item(0).Value
            End If

        Finally
            releaseBusinessObject(rs)
        End Try

    End Function

    ''' <summary>
    ''' Returns TransCode for a journal entry Number as a string. It raises if no row or more than
    ''' one row matches.
    ''' </summary>
    Function JournalEntry_Get_TransCode_By_Number(ByVal Number As Integer) As String
        Dim rs As SAPbobsCOM.Recordset = Nothing
        Try
            rs = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim sqlquery As String = String.Format("Select T0.TransCode From OJDT T0 Where T0.Number = {0} ", Number)
            RecSet_DoQuery_Extended(rs, sqlquery)

            If rs.RecordCount > 1 Then Throw New Exception(String.Format("More than one Journal Entry has the number '{0}'", Number))
            If rs.RecordCount = 0 Then Throw New Exception(String.Format("No Journal Entry has the number '{0}'", Number))
            Return rs.Fields.Item(0).Value.ToString

        Finally
            releaseBusinessObject(rs)
        End Try
    End Function

    ''' <summary>
    ''' Same as the lookup by Number, but keyed on TransId. The same checks apply for zero rows and
    ''' for more than one row.
    ''' </summary>
    Function JournalEntry_Get_TransCode_By_TransId(ByVal TransId As Integer) As String
        Dim rs As SAPbobsCOM.Recordset = Nothing
        Try
            rs = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim sqlquery As String = String.Format("Select T0.TransCode From OJDT T0 Where T0.TransId = {0} ", TransId)
            RecSet_DoQuery_Extended(rs, sqlquery)

            If rs.RecordCount > 1 Then Throw New Exception(String.Format("More than one Journal Entry has the ID '{0}'", TransId))
            If rs.RecordCount = 0 Then Throw New Exception(String.Format("No Journal Entry has the ID '{0}'", TransId))
            Return rs.Fields.Item(0).Value.ToString

        Finally
            releaseBusinessObject(rs)
        End Try
    End Function

    ''' <summary>
    ''' Loads the price list by its number, given as a string, and returns its name. An unknown
    ''' number raises exNonexistentPriceList.
    ''' </summary>
    Function PriceList_Get_Name(ByVal PriceListNumber As String) As String
        Dim obj As SAPbobsCOM.PriceLists = Nothing

        Try
            obj = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPriceLists)
            If Not obj.GetByKey(PriceListNumber) Then Throw New Exception(String.Format(My.Resources.exNonexistentPriceList, PriceListNumber))
            Return obj.PriceListName

        Finally
            releaseBusinessObject(obj)
        End Try
    End Function

    ''' <summary>
    ''' Adds or updates the alternate catalog number for a partner and item pair. The current
    ''' Substitute is read from OSCN first, because the object's key includes the substitute value;
    ''' the old value is needed to load the record before it can be replaced.
    ''' </summary>
    Sub alternateCatNum_updateOrAdd(cardCode As String, itemCode As String, substitute As String)
        Dim obj As SAPbobsCOM.AlternateCatNum = Nothing
        Try
            Dim sqlquery = String.Format("Select Substitute From OSCN Where ItemCode = N'{0}' and CardCode = N'{1}' ", TSQL_Escape(itemCode), TSQL_Escape(cardCode))
            Dim rs As New queryResults(sqlquery)

            'Validate results
            Dim previousSubstitute As String
            ' More than one OSCN row for the pair is treated as an error, and no object is
            ' created.
            If rs.totalRows > 1 Then
                Throw New Exception(String.Format(My.Resources.exMoreThanOneOscnFoundForBpXitemY, cardCode, itemCode))

            Else
                obj = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oAlternateCatNum)

                ' When no row exists, a new record is added with all three values. Errors in both
                ' branches use com.GetLastErrorDescription.
                If rs.totalRows = 0 Then
                    obj.CardCode = cardCode
                    obj.ItemCode = itemCode
                    obj.Substitute = substitute
                    'validate
                    If obj.Add() <> 0 Then Throw New Exception(com.GetLastErrorDescription)

                Else
                    previousSubstitute = rs.value("Substitute", 0)
                    ' The key order is item, then card, then the old substitute. Setting
                    ' Substitute and calling Update then replaces the old value with the new one.
                    obj.GetByKey(itemCode, cardCode, previousSubstitute)
                    obj.Substitute = substitute
                    'validate
                    If obj.Update() <> 0 Then Throw New Exception(com.GetLastErrorDescription)
                End If
            End If

        Finally
            releaseBusinessObject(obj)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the first DocEntry whose DocNum matches in the given table. TableName is placed into
    ''' the statement as written, so it must be a real table name.
    ''' </summary>
    Function BusinessObject_Get_DocEntry(ByVal TableName As String, ByVal DocNum As Integer) As Integer
        Dim rs As SAPbobsCOM.Recordset = Nothing

        Try
            rs = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim sqlquery = String.Format("Select DocEntry From {0} Where DocNum = {1} ", TableName, DocNum)
            RecSet_DoQuery_Extended(rs, sqlquery)

            'Validate
            If rs.EoF Then Throw New Exception(String.Format(My.Resources.exNonexistentKey, DocNum, TableName))

            Return rs.Fields.Item(0).Value

        Catch ex As Exception
            Throw ex
        Finally
            If Not (rs Is Nothing) Then releaseBusinessObject(rs) : System.GC.Collect() : rs = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Adds Amount, which defaults to 1, to the AutoKey counter in ONNM for the given object code.
    ''' For example, an AutoKey of 50 with Amount 3 becomes 53. An UPDATE that matches no row does
    ''' not fail by itself.
    ''' </summary>
    Sub BusinessObject_Increase_AutoKey(ByVal UDO_Code As String, Optional ByVal Amount As Integer = 1)
        Dim rs As SAPbobsCOM.Recordset = Nothing
        Try
            rs = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim sqlquery = String.Format("Update ONNM Set AutoKey = AutoKey + {1} Where ObjectCode = N'{0}'", TSQL_Escape(UDO_Code), Amount)
            RecSet_DoQuery_Extended(rs, sqlquery)

        Catch ex As Exception
            Throw ex
        Finally
            If Not (rs Is Nothing) Then releaseBusinessObject(rs) : System.GC.Collect() : rs = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Reads the current AutoKey value for the object code from ONNM and returns it as the next
    ''' DocEntry. An unknown code raises exNonexistentKey.
    ''' </summary>
    Function BusinessObject_Get_Next_DocEntry(ByVal UDO_Code As String) As Integer
        Dim rs As SAPbobsCOM.Recordset = Nothing
        Try
            rs = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim sqlquery = String.Format("Select AutoKey From ONNM Where ObjectCode = N'{0}'", TSQL_Escape(UDO_Code))
            RecSet_DoQuery_Extended(rs, sqlquery)

            'Validate that there is a recordset
            If rs.EoF Then Throw New Exception(String.Format(My.Resources.exNonexistentKey, UDO_Code, "ONNM"))
            ' The field value is turned into a string and then converted to Integer, so any value
            ' the field holds must be numeric text.
            Return CType(rs.Fields.Item(0).Value.ToString, Integer)
        Finally
            releaseBusinessObject(rs)
        End Try
    End Function


    Function BusinessObject_Get_Next_DocEntry(ByVal UDO_Form As SAPbouiCOM.Form) As Integer
        ' This takes the next number from the form's business object rather than from ONNM,
        ' using the object's type.
        Return UDO_Form.BusinessObject.GetNextSerialNumber("0", UDO_Form.BusinessObject.Type)
    End Function


    ''' <summary>
    ''' Returns whether any price list has exactly this name, using SQL_Exists on a query that
    ''' selects a constant.
    ''' </summary>
    Function priceList_nameExists(ByVal priceListName As String) As Boolean
        Dim sqlquery As String = String.Format("Select 1 From OPLN Where ListName = N'{0}' ", TSQL_Escape(priceListName))
        Return SQL_Exists(sqlquery)
    End Function

    ''' <summary>
    ''' Returns ListNum for a price list name, or -1 when the scalar query yields Nothing.
    ''' </summary>
    Function priceList_getByName(ByVal priceListName As String) As Integer
        Dim sqlstr = String.Format("Select ListNum From OPLN Where ListName = N'{0}' ", TSQL_Escape(priceListName))
        Dim result = sql.ExecuteScalarQuery(sqlstr, 60)
        If result Is Nothing Then
            Return -1
        Else
            Return result
        End If
    End Function

    ''' <summary>
    ''' Closes a purchase order only while it is open. A document in any other status raises
    ''' exCannotCloseNonOpenOrder, and a DocEntry that is not found raises exNonexistentDocument.
    ''' </summary>
    Sub PurchaseOrder_Close(ByVal DocEntry As Integer)
        Dim obj As SAPbobsCOM.Documents = Nothing

        Try
            obj = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseOrders)
            If Not obj.GetByKey(DocEntry) Then Throw New Exception(String.Format(My.Resources.exNonexistentDocument, DocEntry))
            If obj.DocumentStatus = SAPbobsCOM.BoStatus.bost_Open Then
                Dim errNum = obj.Close()
                If errNum <> 0 Then Throw New Exception(CompanyLastErrorString)
            Else
                Throw New Exception(My.Resources.exCannotCloseNonOpenOrder)
            End If
        Finally
            releaseBusinessObject(obj)
        End Try
    End Sub


    ''' <param name="itemCode">El código del item</param>
    ''' <returns>Si el item no tiene ningún precio asignado retorna -1. Si existe retorna el código del precio.</returns>
    Function ProductTree_Get_PriceList(ByVal itemCode As String) As Integer
        Dim sqlQuery = String.Format("Select PriceList From OITT Where Code = N'{0}' ", TSQL_Escape(itemCode))
        ' When Run_Scalar_Query gives Nothing, for example because no OITT row has this code, the
        ' If operator returns -1 instead.
        Return If(Run_Scalar_Query(sqlQuery), -1)
    End Function


    ''' <summary>
    ''' Returns the credit card code for a card name. It raises when no OCRC row has that name.
    ''' </summary>
    Function creditCard_getCodeFromName(ByVal creditCardName As String) As Integer
        Dim sqlquery = String.Format("Select CreditCard From OCRC Where CardName = N'{0}' ", TSQL_Escape(creditCardName))
        Dim result = Run_Scalar_Query(sqlquery)
        If result Is Nothing Then Throw New Exception(String.Format("Credit card named '{0}' does not exist", creditCardName))
        Return result
    End Function

    Function creditCardMethod_getCodeFromName(ByVal creditCard As Integer, ByVal creditCardMethodName As String) As Integer
        ' Rows for the given card and rows with CreditCard 0 both qualify. Sorting descending with
        ' top 1 prefers the card's own row; for example, with card 3 and matching rows for 3 and
        ' 0, the row for 3 is picked, and the row for 0 is used only if 3 has none.
        Dim sqlquery = String.Format("Select top 1 CrTypeCode From OCRP Where CrTypeName = N'{0}' and CreditCard in ({1}, 0) Order by CreditCard Desc ", TSQL_Escape(creditCardMethodName), creditCard)
        Dim result = Run_Scalar_Query(sqlquery)
        If result Is Nothing Then Throw New Exception(String.Format("Credit payment method '{0}' for card coded {1} does not exist", creditCardMethodName, creditCard))
        Return result
    End Function

    ''' <summary>
    ''' Loads a draft by DocEntry and returns its DocNum. It raises exDocWithDocEntryNotFound when
    ''' the draft is not found.
    ''' </summary>
    Function Draft_Get_DocNum(ByVal DocEntry As Integer) As Integer
        Dim obj As SAPbobsCOM.Documents = Nothing
        Try
            obj = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDrafts)
            If Not obj.GetByKey(DocEntry) Then Throw New Exception(String.Format(My.Resources.exDocWithDocEntryNotFound, DocEntry))
            Return obj.DocNum
        Finally
            releaseBusinessObject(obj)
        End Try
    End Function

    ''' <summary>
    ''' Loads a draft and deletes it. A failed Remove raises with GetLastErrorDescription.
    ''' </summary>
    Function Draft_Remove(ByVal DocEntry As Integer) As Integer
        Dim obj As SAPbobsCOM.Documents = Nothing
        Try
            obj = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDrafts)
            If Not obj.GetByKey(DocEntry) Then Throw New Exception(String.Format(My.Resources.exDocWithDocEntryNotFound, DocEntry))
            If obj.Remove() <> 0 Then Throw New Exception(GetLastErrorDescription())

        Finally
            releaseBusinessObject(obj)
        End Try
    End Function


    ''' <summary>
    ''' Turns a draft into a real document and then deletes the draft, both inside one company
    ''' transaction, so either both steps take effect or neither does.
    ''' </summary>
    Function Draft_SaveToDocument(ByVal DocEntry As Integer) As Integer
        Dim obj As SAPbobsCOM.Documents = Nothing
        Try
            obj = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDrafts)
            ' The transaction starts before the draft is loaded, so a missing draft also passes
            ' through the rollback in the Finally block.
            com.StartTransaction()
            If Not obj.GetByKey(DocEntry) Then Throw New Exception(String.Format(My.Resources.exDocWithDocEntryNotFound, DocEntry))
            If obj.SaveDraftToDocument() <> 0 Then Throw New Exception(GetLastErrorDescription())
            If obj.Remove() <> 0 Then Throw New Exception(GetLastErrorDescription())
            com.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
        Finally
            ' After a successful commit InTransaction is false and this is skipped. If any step
            ' threw, the open transaction is rolled back, which undoes the new document and keeps
            ' the draft.
            If com.InTransaction Then com.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            releaseBusinessObject(obj)
        End Try
    End Function

    ''' <summary>
    ''' Looks up the table name for the object type in objects and then calls the overload that
    ''' takes a table name.
    ''' </summary>
    Function Document_Get_Docnum(ByVal docEntry As Integer, ByVal documentType As SAPbobsCOM.BoObjectTypes) As Integer
        Dim tableName = objects.item(documentType).tableName
        Return Document_Get_Docnum(docEntry, tableName)
    End Function


    ''' <summary>
    ''' Returns DocNum for a DocEntry in the named table. It raises exNonexistentKey with the
    ''' DocEntry and table when no row matches.
    ''' </summary>
    Function Document_Get_Docnum(ByVal docEntry As Integer, ByVal tableName As String) As Integer
        Dim rs As SAPbobsCOM.Recordset = Nothing

        Try
            Dim sqlquery As String = String.Format("Select DocNum From {0} Where DocEntry = {1} ", tableName, docEntry)

            rs = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            RecSet_DoQuery_Extended(rs, sqlquery)

            'Validate that the query returned something
            If rs.EoF Then Throw New Exception(String.Format(My.Resources.exNonexistentKey, docEntry, tableName))

            Return rs.Fields.Item(0).Value

        Finally
            releaseBusinessObject(rs)
        End Try
    End Function


    ''' <summary>
    ''' Gets the first, and supposedly only, docEntry for a docNum, imperative to be used for the specified table
    ''' </summary>
    Function Document_Get_DocEntry(ByVal DocNum As Integer, ByVal TableName As String) As Integer
        ' If several rows share the DocNum, only the first row returned by the query is used. If
        ' none match, exNonexistentKey is raised.
        Dim rs As SAPbobsCOM.Recordset = Nothing

        Try
            Dim sqlquery = String.Format("Select DocEntry From {0} Where DocNum = {1} ", TableName, DocNum)
            rs = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            RecSet_DoQuery_Extended(rs, sqlquery)

            'Validate
            If rs.EoF Then Throw New Exception(String.Format(My.Resources.exNonexistentKey, DocNum, TableName))

            Return rs.Fields.Item(0).Value

        Finally
            releaseBusinessObject(rs)
        End Try
    End Function


    ''' <summary>
    ''' Returns the document currency (DocCur) as a string for a DocEntry in the named table. It
    ''' raises exNonexistentKey when no row matches.
    ''' </summary>
    Function Document_Get_Currency(ByVal DocEntry As Integer, ByVal TableName As String) As String
        Dim rs As SAPbobsCOM.Recordset = Nothing
        Try
            Dim sqlquery = String.Format("Select DocCur From {0} Where DocEntry = {1} ", TableName, DocEntry)
            rs = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            RecSet_DoQuery_Extended(rs, sqlquery)

            'Validate
            If rs.EoF Then Throw New Exception(String.Format(My.Resources.exNonexistentKey, DocEntry, TableName))

            Return rs.Fields.Item(0).Value.ToString

        Finally
            releaseBusinessObject(rs)
        End Try
    End Function


End Module
