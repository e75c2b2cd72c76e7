' WRAPS SAP BUSINESS ONE DI AND UI API CALLS: READING, CLOSING-STATUS CHECKS AND CREATION OF SALES
' ORDERS, STOCK TRANSFERS BUILT FROM AN ORDER, CURRENCY RATES, INVOICE PAYMENT STATE AND USER
' CONTACT DATA. IT ALSO HANDS OUT NEXT DOCENTRY AND LINEID VALUES FOR USER TABLES AND RENUMBERS A
' DOCUMENT'S CHILD ROWS SO THAT LINEID FOLLOWS A CHOSEN FIELD. EVERY DATA METHOD WORKS THROUGH THE
' MODULE-LEVEL COM COMPANY OBJECT (OR THE SQL HELPER) AND RELEASES ANY BUSINESS OBJECT OR
' RECORDSET IT TAKES IN A FINALLY BLOCK. THE REMAINING HELPERS PLACE FORM ITEMS RELATIVE TO ONE
' ANOTHER AND FLATTEN A RECORDSET ROW INTO TEXT.
Imports SAPbobsCOM
Imports SAPbouiCOM


Partial Public Module B1

    #Region "Communication with SBO"

    ''' <remarks>
    ''' THIS FUNCTION RAISES AN EXCEPTION IF THE ORDER DOES NOT EXIST OR THE SUBMITTED LINE WAS NOT FOUND ON THE ORDER
    ''' </remarks>
    Public Function Order_getLineQuantity(ByVal docEntry As Integer, ByVal visOrder As Integer) As Double

        'FIND LINE ITEM ON DOCUMENT
        Dim query As String = String.Format("Select Quantity From RDR1 Where DocEntry = {0} and visOrder = {1} ", docEntry, visOrder)
        ' RDR1 IS MATCHED ON VISORDER, NOT LINENUM, SO CALLERS MUST PASS THAT COLUMN'S VALUE. THE
        ' SCALAR COMES BACK AS NOTHING WHEN NO ROW MATCHES, WHICH THE CHECK BELOW TURNS INTO AN
        ' EXCEPTION.
        Dim res As Object = sql.ExecuteScalarQuery(query, 60)

        'CHECK IF LINE ITEM WAS FOUND AND RAISE AN EXCEPTION IF IT WAS NOT FOUND
        If res Is Nothing Then Throw New Exception(String.Format("Order {0} with line {1} does not exist", docEntry, visOrder))

        Return CDbl(res)

    End Function

    ''' <summary>
    ''' RECORDS ONE ORDER LINE IN THE TEMPORARY ORDERS TABLE WITH BOTH DESTINATION COLUMNS SET TO
    ''' -1. THIS MARKS THAT NO TARGET DOCUMENT WAS PRODUCED FOR IT.
    ''' </summary>
    Public Sub Order_Tag_Line_As_Unsuccessful_Close(ByVal DocEntry As Integer, ByVal LineNum As Integer)

        ' THE TABLE IS CREATED FROM THE RESOURCE SCRIPT THE FIRST TIME IT IS MISSING.
        If Not SQL_TableExists("[@ixlaren_tmp_orders]") Then Run_Query(My.Resources.create_tmp_orders_table, False)
        Dim oInsert As String = String.Format("Insert into [@ixlaren_tmp_orders] ( source_dn, source_de, source_ln, dest_dn, dest_de ) Values ( {0}, {1}, {2}, -1, -1 ) ", Document_Get_Docnum(DocEntry, SAPbobsCOM.BoObjectTypes.oOrders), DocEntry, LineNum)
        Run_Query(oInsert, False)

    End Sub

    ''' <summary>
    ''' LOADS THE ORDER BY DOCENTRY AND RETURNS TRUE ONLY WHEN ITS DOCUMENTSTATUS IS BOST_CLOSE. A
    ''' MISSING ORDER RAISES AN EXCEPTION, AND THE BUSINESS OBJECT IS RELEASED EITHER WAY.
    ''' </summary>
    Public Function Order_Is_Closed(ByVal DocEntry As Integer) As Boolean

        Dim oBusinessObject As Documents = Nothing

        Try

            oBusinessObject = com.GetBusinessObject(BoObjectTypes.oOrders)
            If Not oBusinessObject.GetByKey(DocEntry) Then Throw New Exception(String.Format(My.Resources.exNonexistentDocument, DocEntry))
            Return IIf(oBusinessObject.DocumentStatus = BoStatus.bost_Close, True, False)

        Finally
            releaseBusinessObject(oBusinessObject)
        End Try

    End Function

    ''' <summary>
    ''' BUILDS THE HEADER FIRST, THEN ONE DOCUMENT LINE PER HASHTABLE IN LINES, AND SAVES EVERYTHING
    ''' WITH A SINGLE ADD. EACH ROW MUST HOLD AN "ITEMCODE" ENTRY, BECAUSE ITS VALUE IS CONVERTED
    ''' WITH TOSTRING. ITEMDESCRIPTION, QUANTITY, UNITPRICE AND DISCOUNTPERCENT ARE SET ONLY WHEN
    ''' PRESENT, OTHERWISE THE LINE KEEPS ITS DEFAULTS.
    ''' </summary>
    Public Sub Order_Create(ByVal CardCode As String, ByVal DocDate As Date, ByVal DocDueDate As Date, ByRef Lines As SortedList, Optional ByVal UDFs As Hashtable = Nothing, Optional ByVal Comments As String = Nothing)

        Dim oDocument As Documents = Nothing
        
        Try

            oDocument = com.GetBusinessObject(BoObjectTypes.oOrders)
            oDocument.CardCode = CardCode
            oDocument.DocDate = DocDate
            oDocument.DocDueDate = DocDueDate

            ' WHEN COMMENTS IS NOTHING THE HEADER COMMENTS ARE LEFT UNTOUCHED.
            If Not Comments Is Nothing Then
                oDocument.Comments = Comments
            End If

            'ADD USER DEFINED FIELDS IF ANY
            If Not UDFs Is Nothing Then
                ' EACH KEY IS USED DIRECTLY AS A USER FIELD NAME ON THE ORDER HEADER, AND ITS
                ' VALUE IS ASSIGNED AS GIVEN.
                For Each key As String In UDFs.Keys
                    oDocument.UserFields.Fields.Item(key).Value = UDFs(key)
                Next
            End If

            ' SORTEDLIST VALUES ENUMERATE IN ASCENDING KEY ORDER, SO THE KEYS CHOSEN BY THE CALLER
            ' DECIDE THE LINE ORDER ON THE ORDER.
            For Each Row As Hashtable In Lines.Values

                oDocument.Lines.ItemCode = Row("ItemCode").ToString
                If Row.Contains("ItemDescription") Then oDocument.Lines.ItemDescription = Row("ItemDescription").ToString
                If Row.Contains("Quantity") Then oDocument.Lines.Quantity = CDbl(Row("Quantity"))
                If Row.Contains("UnitPrice") Then oDocument.Lines.UnitPrice = CDbl(Row("UnitPrice"))
                If Row.Contains("DiscountPercent") Then oDocument.Lines.DiscountPercent = CDbl(Row("DiscountPercent"))
                oDocument.Lines.Add()

            Next

            ' ADD RETURNS 0 ON SUCCESS. ANY OTHER RESULT IS REPORTED WITH THE COMPANY'S LAST ERROR
            ' TEXT.
            If Not oDocument.Add() = 0 Then Throw New Exception(B1.CompanyLastErrorString)

        Catch ex As Exception
            Throw ex

        Finally

            ' RUNS ON BOTH SUCCESS AND FAILURE, SO THE ORDER OBJECT IS RELEASED EVEN WHEN ADD OR A
            ' FIELD ASSIGNMENT THROWS.
            If Not oDocument Is Nothing Then
                releaseBusinessObject(oDocument)
                oDocument = Nothing
                GC.Collect()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' ASKS THE SBOBOB BRIDGE FOR THE RATE OF CURRENCY ON VALUEDATE AND RETURNS THE FIRST FIELD OF
    ''' THE RECORDSET IT PRODUCES. ANY FAILURE, WHETHER A MISSING RATE OR A BAD CURRENCY CODE, IS
    ''' REPLACED BY ONE EXCEPTION NAMING THE CURRENCY AND DATE.
    ''' </summary>
    Public Function getRate(ByVal currency As String, ByVal valueDate As Date) As Double

        Dim bridge As SBObob = Nothing
        Dim rs As SAPbobsCOM.Recordset = Nothing

        Try

            bridge = com.GetBusinessObject(BoObjectTypes.oBridge)
            rs = com.GetBusinessObject(BoObjectTypes.oRecordSet)
            releaseBusinessObject(rs)
            rs = bridge.GetCurrencyRate(currency, valueDate)

            Return rs.Fields.Item(0).Value

        Catch ex As Exception
            Throw New Exception(String.Format(My.Resources.exRateDoesntExist, currency, valueDate))
        Finally
            releaseBusinessObject(rs)
            releaseBusinessObject(bridge)
        End Try

    End Function

    ''' <summary>
    ''' FOR JOURNAL ENTRIES THE NUMBER ITSELF IS RETURNED AS TEXT, E.G. 42 GIVES "42". FOR EVERY
    ''' OTHER TYPE THE DOCENTRY IS READ FROM THE TABLE REGISTERED FOR THAT TYPE IN OBJECTS, USING
    ''' DOCNUM.
    ''' </summary>
    Public Function GetObjectKey(ByVal objectType As Integer, ByVal documentNumber As Integer) As String

        Select Case objectType
            Case BoObjectTypes.oJournalEntries
                Return Trim(documentNumber)
            Case Else
                Dim query As String = String.Format("Select DocEntry from {0} Where DocNum = {1}", objects.Item(objectType).tableName, documentNumber)
                Return Run_Scalar_Query(query)
        End Select

    End Function

    ''' <summary>
    ''' THE OPEN AMOUNT IS DOCTOTAL MINUS PAIDTODATE, AND THE INVOICE COUNTS AS PAID ONLY WHEN THAT
    ''' IS EXACTLY ZERO. FOR EXAMPLE, A TOTAL OF 100 WITH 100 PAID GIVES 0 AND TRUE, WHILE 60 PAID
    ''' GIVES 40 AND FALSE.
    ''' </summary>
    Public Function Invoice_Fully_Paid(ByVal DocEntry As Integer) As Boolean

        Dim rs As SAPbobsCOM.Recordset = Nothing

        Try

            rs = com.GetBusinessObject(BoObjectTypes.oRecordSet)

            Dim query As String = String.Format("Select T0.DocTotal - T0.PaidTodate  From OINV T0 Where T0.DocEntry = {0} ", DocEntry)
            RecSet_DoQuery_Extended(rs, query)

            ' A DOCENTRY WITH NO OINV ROW RAISES AN EXCEPTION INSTEAD OF RETURNING FALSE.
            If rs.RecordCount = 0 Then Throw New Exception(String.Format(My.Resources.exDocWithDocEntryNotFound, DocEntry))

            Dim Open_Amount As Double = rs.Fields.Item(0).Value
            Return Open_Amount = 0

        Finally
            releaseBusinessObject(rs)
        End Try

    End Function

    ''' <summary>
    ''' COPIES EVERY LINE OF THE ORDER INTO A NEW STOCK TRANSFER FROM FROMWAREHOUSE TO TOWAREHOUSE,
    ''' DATED NOW, WITH COMMENTS NAMING THE ORDER'S DOCNUM. IT RETURNS THE DOCNUM THE NEW TRANSFER
    ''' RECEIVES.
    ''' </summary>
    Public Function Stock_Transfer_Create_Based_On_Order(ByVal CardCode As String, ByVal OrderDocEntry As Integer, ByVal FromWarehouse As String, ByVal ToWarehouse As String) As Integer

        Dim oDocument As Documents = Nothing
        Dim oStockTransfer As StockTransfer = Nothing

        Try

            oDocument = com.GetBusinessObject(BoObjectTypes.oOrders)
            oStockTransfer = com.GetBusinessObject(BoObjectTypes.oStockTransfer)
            If Not oDocument.GetByKey(OrderDocEntry) Then Throw New Exception(String.Format(My.Resources.exDocWithDocEntryNotFound, OrderDocEntry))

            oStockTransfer.CardCode = CardCode
            oStockTransfer.FromWarehouse = FromWarehouse
            oStockTransfer.DocDate = Now
            oStockTransfer.Comments = String.Format(My.Resources.sBasedOnOrder, oDocument.DocNum.ToString)

            For i As Integer = oDocument.Lines.Count - 1 To 0 Step -1

                oDocument.Lines.SetCurrentLine(i)
                oStockTransfer.Lines.ItemCode = oDocument.Lines.ItemCode
                oStockTransfer.Lines.Quantity = oDocument.Lines.Quantity
                oStockTransfer.Lines.Price = oDocument.Lines.Price
                oStockTransfer.Lines.WarehouseCode = ToWarehouse

                If i > 0 Then oStockTransfer.Lines.Add()
            Next

            If Not oStockTransfer.Add() = 0 Then Throw New Exception(CompanyLastErrorString)

            ' GETNEWOBJECTKEY GIVES THE KEY OF THE TRANSFER JUST ADDED. IT IS RELOADED BECAUSE
            ' DOCNUM IS ONLY ASSIGNED ON ADD.
            oStockTransfer.GetByKey(com.GetNewObjectKey)
            Return oStockTransfer.DocNum

        Finally
            releaseBusinessObject(oDocument)
            releaseBusinessObject(oStockTransfer)
        End Try

    End Function

#Region "Table Operations"

    ''' <summary>
    ''' THE NEXT DOCENTRY IS MAX PLUS ONE, OR 1 FOR AN EMPTY TABLE. A MAXIMUM OF 17 GIVES 18.
    ''' NOTHING IS WRITTEN, SO THE VALUE IS ONLY A CANDIDATE UNTIL THE CALLER INSERTS A ROW WITH IT.
    ''' </summary>
    Public Function Table_Get_New_DocEntry(ByVal Table As String) As Integer

        Dim query As String = String.Format("Select IsNull(Max(DocEntry),0) + 1  From [{0}] ", Table)
        Return Run_Scalar_Query(query)

    End Function

    ''' <summary>
    ''' PARSES WITH INTEGER STYLE AND THE INVARIANT CULTURE, SO ONLY AN OPTIONALLY SIGNED WHOLE
    ''' NUMBER WITH SURROUNDING SPACES IS ACCEPTED. ANYTHING ELSE THROWS BEFORE THE VALUE IS PLACED
    ''' IN THE CALLERS' SQL TEXT.
    ''' </summary>
    Private Function Table_Parse_DocEntry(ByVal DocEntry As String) As Integer
        Return Integer.Parse(DocEntry, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function Table_Get_New_Document_Line_Id(ByVal Table As String, ByVal DocEntry As String) As Long

        Dim rs As SAPbobsCOM.Recordset = Nothing

        Try

            rs = com.GetBusinessObject(BoObjectTypes.oRecordSet)

            ' ISNULL AROUND THE SUBQUERY TURNS "NO LINES YET" INTO 0, SO THE FIRST LINE OF A
            ' DOCENTRY GETS LINEID 1.
            Dim query As String = String.Format("Select IsNull( (  Select Max(LineId)  From [{0}] Where DocEntry = {1} ), 0 ) + 1 ", Table, Table_Parse_DocEntry(DocEntry))
            RecSet_DoQuery_Extended(rs, query)

            Return rs.Fields.Item(0).Value

        Finally
            releaseBusinessObject(rs)
        End Try

    End Function

    Public Function Table_Get_New_MasterData_Line_Id(ByVal Table As String, ByVal Code As String) As Long

        Dim rs As SAPbobsCOM.Recordset = Nothing

        Try

            rs = com.GetBusinessObject(BoObjectTypes.oRecordSet)

            ' SINGLE QUOTES IN CODE ARE DOUBLED TO KEEP THE LITERAL INTACT, AND A NOTHING CODE IS
            ' SEARCHED AS ''.
            Dim query As String = String.Format("Select Max(LineId) From [{0}] Where Code = '{1}'", Table, If(Code, "").Replace("'", "''"))
            RecSet_DoQuery_Extended(rs, query)

            ' WHEN THE RECORDSET HAS NO ROW THE FIRST LINEID, 1, IS RETURNED. OTHERWISE IT IS THE
            ' STORED MAXIMUM PLUS ONE.
            If rs.EoF Then
                Return 1
            Else
                Return CInt(rs.Fields.Item(0).Value) + 1
            End If

        Finally
            releaseBusinessObject(rs)
        End Try

    End Function

    ''' <summary>
    ''' RENUMBERS LINEID FOR ONE DOCENTRY. A ROW WITH A VALUE GETS THE COUNT OF ROWS WHOSE VALUE IS
    ''' LESS THAN OR EQUAL TO ITS OWN. A ROW WITH A NULL OR EMPTY VALUE GETS ITS RANK AMONG THOSE
    ''' ROWS BY CURRENT LINEID, PLUS THE COUNT OF NON-NULL ROWS. FOR VALUES 5, 2 AND NULL, THESE
    ''' BECOME 2, 1 AND 1+2=3.
    ''' </summary>
    Public Sub Table_Sort_Child_Old(ByVal ChildTableName As String, ByVal DocEntry As String, ByVal FieldAlias As String, Optional ByVal ConvertFieldToInteger As Boolean = False)

        Dim rs As SAPbobsCOM.Recordset = Nothing

        Try

            rs = com.GetBusinessObject(BoObjectTypes.oRecordSet)

            Dim QueryIntSource As String = "S1." & FieldAlias
            Dim QueryIntTarget As String = "T1." & FieldAlias

            ' CASTING TO INT MAKES "10" SORT AFTER "9" INSTEAD OF BEFORE IT AS TEXT.
            If ConvertFieldToInteger Then
                QueryIntSource = "Cast(S1." & FieldAlias & " as int)"
                QueryIntTarget = "Cast(T1." & FieldAlias & " as int)"
            End If

            Dim query As String = "Update [{1}] Set LineId = Case When T1.{2} is null or T1.{2} = '' " & _
                                  "Then  ( Select Count(*) From  [{1}] S1 Where S1.DocEntry = T1.DocEntry and S1.LineId <= T1.LineId and (S1.{2} is Null or S1.{2} = '')) + ( Select Count(*) From  [{1}] S1 Where S1.DocEntry = T1.DocEntry and S1.{2} is not Null ) " & _
                                  "Else ( Select Count(*) From  [{1}] S1 Where S1.DocEntry = T1.DocEntry and {3} <= {4} ) End  " & _
                                  "From [{1}] T1 Where T1.DocEntry = {0} "

            ' {0} IS THE PARSED DOCENTRY, {1} THE CHILD TABLE, {2} THE FIELD ALIAS, AND {3}/{4}
            ' THE SOURCE AND TARGET COMPARISON EXPRESSIONS.
            query = String.Format(query, Table_Parse_DocEntry(DocEntry), ChildTableName, FieldAlias, QueryIntSource, QueryIntTarget)
            RecSet_DoQuery_Extended(rs, query)

        Finally
            releaseBusinessObject(rs)
        End Try

    End Sub

    ''' <summary>
    ''' SORT CHILD ROW LINE OF TABLE OBJECT
    ''' </summary>
    ''' <param name="ChildTableName">NAME OF THE CHILD LINE TABLE III IDENTIFIER</param>
    ''' <param name="DocEntry">DOCUMENT NUMBER OF PARENT </param>
    ''' <param name="FieldAlias">ORDERING FIELD ALIAS</param>
    ''' <param name="ConvertFieldToInteger">CONVERTS THE FIELD TO INTEGER TO ORDER NUMERICALLY</param>
    ''' <remarks>SHOULD BE CALLED ON FORM DATA UPDATE OR ON TRANSACTION COMPLETE EVENT</remarks>
    Public Sub Table_Sort_Child(ByVal ChildTableName As String, ByVal DocEntry As String, ByVal FieldAlias As String, Optional ByVal ConvertFieldToInteger As Boolean = False)

        ' EACH ROW GETS A TEXT KEY MADE OF THE FIELD VALUE, A DOT AND ITS CURRENT LINEID PADDED TO
        ' FOUR DIGITS. THE NEW LINEID IS ONE PLUS THE NUMBER OF ROWS WITH A SMALLER KEY, SO ROWS
        ' FOLLOW ASCENDING FIELD ORDER AND EQUAL VALUES KEEP THEIR PREVIOUS RELATIVE ORDER. FOR
        ' EXAMPLE, KEYS "B.0001" AND "A.0002" BECOME LINEIDS 2 AND 1.
        Dim rs As SAPbobsCOM.Recordset = Nothing

        Try

            rs = com.GetBusinessObject(BoObjectTypes.oRecordSet)

            ' THE DEFAULT TEXT FORM COMPARES THE VALUE AS IT STANDS, WITH NULL AS '' SO NULL ROWS
            ' COME FIRST. RIGHT('000' + LINEID, 4) TURNS 5 INTO '0005' AND 12 INTO '0012'.
            Dim PaddedStructure As String = "(IsNull(Cast({0}.{1} as nvarchar), '') + '.' + Right('000' + Cast({0}.LineId as varchar), 4))"

            ' ONLY THE COLUMN'S TYPE IS NEEDED HERE, SO ANY ONE ROW OF THE TABLE WILL DO, NOT
            ' NECESSARILY ONE OF THIS DOCENTRY.
            Dim query As String = String.Format("Select Top 1 {1} From [{0}] ", ChildTableName, FieldAlias)
            RecSet_DoQuery_Extended(rs, query)

            Dim type As BoFieldTypes = rs.Fields.Item(0).Type
            If ConvertFieldToInteger Then type = BoFieldTypes.db_Numeric

            Select Case type
                Case BoFieldTypes.db_Date
                    ' STYLE 112 WRITES DATES AS YYYYMMDD, SO TEXT ORDER MATCHES DATE ORDER. NULL
                    ' DATES BECOME '00000000' AND COME FIRST.
                    PaddedStructure = "(IsNull(Convert(nvarchar, {0}.{1}, 112), '00000000') + '.' + Right('000' + Cast({0}.LineId as varchar), 4))"
                Case BoFieldTypes.db_Float
                    ' LEFT-PADDING TO 15 CHARACTERS MAKES TEXT ORDER FOLLOW NUMERIC ORDER FOR
                    ' NON-NEGATIVE VALUES, E.G. 7 BECOMES '000000000000007', WHICH SORTS BEFORE 12
                    ' AS '000000000000012'. NULL IS TREATED AS '0'.
                    PaddedStructure = "(Right('000000000000000' + IsNull(Cast({0}.{1} as nvarchar), '0'), 15) + '.' + Right('000' + Cast({0}.LineId as varchar), 4))"
                Case BoFieldTypes.db_Numeric
                    PaddedStructure = "(Right('000000000000000' + IsNull(Cast({0}.{1} as nvarchar), '0'), 15) + '.' + Right('000' + Cast({0}.LineId as varchar), 4))"
            End Select

            Dim QueryIntTarget As String = String.Format(PaddedStructure, "T1", FieldAlias)
            Dim QueryIntSource As String = String.Format(PaddedStructure, "S1", FieldAlias)

            ' {0} IS THE TABLE, {1} THE PARSED DOCENTRY, {2} THE KEY OF THE OTHER ROW (S1) AND {3}
            ' THE KEY OF THE ROW BEING UPDATED (T1). THE COUNT THEREFORE TAKES ROWS WHOSE KEY IS
            ' SMALLER THAN T1'S.
            query = "Update [{0}] Set LineId = 1 + ( Select Count(*) From  [{0}] S1 Where S1.DocEntry = T1.DocEntry and {3} > {2}) From [{0}] T1 Where T1.DocEntry = {1} "
            query = String.Format(query, ChildTableName, Table_Parse_DocEntry(DocEntry), QueryIntSource, QueryIntTarget)
            RecSet_DoQuery_Extended(rs, query)

        Finally
            releaseBusinessObject(rs)
        End Try

    End Sub

#End Region

#End Region

#Region "Control Positioning"

    ''' <summary>
    ''' THE NEW EDIT AND LABEL TAKE THE POSITION AND SIZE OF THE SOURCE PAIR, ONE ROW LOWER. THE
    ''' OPTIONAL LINK BUTTON SITS 2 PIXELS RIGHT OF THE NEW EDIT, INSET 2 PIXELS TOP AND BOTTOM. AN
    ''' EDIT AT LEFT 100, WIDTH 80, TOP 50, HEIGHT 14 PUTS THE LINK AT LEFT 182, TOP 52, HEIGHT 10.
    ''' </summary>
    Public Sub positionLabelAndEditExactlyBelowOtherLabelAndEdit(ByRef form As SAPbouiCOM.Form, ByVal sourceEditUID As String, ByVal sourceLabelUID As String, ByVal newEditUID As String, ByVal newLabelUID As String, Optional ByVal newlinkButtonUID As String = Nothing)

        positionItemBelowOtherItem(form, sourceEditUID, newEditUID)
        positionItemBelowOtherItem(form, sourceLabelUID, newLabelUID)
        If Not newlinkButtonUID Is Nothing Then
            form.Items.Item(newlinkButtonUID).Left = form.Items.Item(newEditUID).Left + form.Items.Item(newEditUID).Width + 2
            form.Items.Item(newlinkButtonUID).Top = form.Items.Item(newEditUID).Top + 2
            form.Items.Item(newlinkButtonUID).Height = form.Items.Item(newEditUID).Height - 4
        End If

    End Sub

    ''' <summary>
    ''' ONLY LEFT AND TOP CHANGE. THE ITEM STARTS SPACE PIXELS PAST THE SOURCE'S RIGHT EDGE AND
    ''' KEEPS ITS OWN SIZE.
    ''' </summary>
    Public Sub positionItemToTheRightOfOtherItem(ByRef form As SAPbouiCOM.Form, ByVal sourceUID As String, ByVal itemUIDtoPosition As String, Optional ByVal space As Integer = 2)

        form.Items.Item(itemUIDtoPosition).Left = form.Items.Item(sourceUID).Left + form.Items.Item(sourceUID).Width + space
        form.Items.Item(itemUIDtoPosition).Top = form.Items.Item(sourceUID).Top

    End Sub

    ''' <summary>
    ''' USES THE MOVED ITEM'S OWN WIDTH, SO ITS RIGHT EDGE ENDS SPACE PIXELS BEFORE THE SOURCE'S
    ''' LEFT EDGE.
    ''' </summary>
    Public Sub positionItemToTheLeftOfOtherItem(ByRef form As SAPbouiCOM.Form, ByVal sourceUID As String, ByVal itemUIDtoPosition As String, Optional ByVal space As Integer = 2)

        form.Items.Item(itemUIDtoPosition).Left = form.Items.Item(sourceUID).Left - form.Items.Item(itemUIDtoPosition).Width - space
        form.Items.Item(itemUIDtoPosition).Top = form.Items.Item(sourceUID).Top

    End Sub

    ''' <summary>
    ''' COPIES LEFT, WIDTH AND HEIGHT FROM THE SOURCE. A SOURCE AT TOP 20 WITH HEIGHT 15 AND THE
    ''' DEFAULT SPACE OF 2 PUTS THE ITEM AT TOP 37.
    ''' </summary>
    Public Sub positionItemBelowOtherItem(ByRef form As SAPbouiCOM.Form, ByVal sourceUID As String, ByVal itemUIDtoPosition As String, Optional ByVal space As Integer = 2)

        form.Items.Item(itemUIDtoPosition).Left = form.Items.Item(sourceUID).Left
        form.Items.Item(itemUIDtoPosition).Top = form.Items.Item(sourceUID).Top + form.Items.Item(sourceUID).Height + space
        form.Items.Item(itemUIDtoPosition).Width = form.Items.Item(sourceUID).Width
        form.Items.Item(itemUIDtoPosition).Height = form.Items.Item(sourceUID).Height

    End Sub

    Public Sub positionItemAboveOtherItem(ByRef form As SAPbouiCOM.Form, ByVal sourceUID As String, ByVal itemUIDtoPosition As String, Optional ByVal space As Integer = 2)

        form.Items.Item(itemUIDtoPosition).Left = form.Items.Item(sourceUID).Left
        ' THE SOURCE'S HEIGHT IS SUBTRACTED BECAUSE THE ITEM IS GIVEN THAT SAME HEIGHT BELOW. A
        ' SOURCE AT TOP 37 WITH HEIGHT 15 PUTS THE ITEM AT TOP 20, ENDING 2 PIXELS ABOVE.
        form.Items.Item(itemUIDtoPosition).Top = form.Items.Item(sourceUID).Top - form.Items.Item(sourceUID).Height - space
        form.Items.Item(itemUIDtoPosition).Width = form.Items.Item(sourceUID).Width
        form.Items.Item(itemUIDtoPosition).Height = form.Items.Item(sourceUID).Height

    End Sub

#End Region

#Region "Utility Functions"

#Region "Recordset Conversions"

    ''' <summary>
    ''' JOINS THE FIELD DESCRIPTIONS WITH THE SEPARATOR AND NO LEADING SEPARATOR. A RECORDSET WITH
    ''' NO FIELDS RETURNS NOTHING, NOT AN EMPTY STRING.
    ''' </summary>
    Public Function Recset_Get_Title(ByRef RecSet As SAPbobsCOM.Recordset, Optional ByVal Seperator As String = ", ") As String

        Dim semiResult As String = Nothing
        For i As Integer = 0 To RecSet.Fields.Count - 1

            If semiResult Is Nothing Then
                semiResult = RecSet.Fields.Item(i).Description
            Else
                semiResult &= Seperator & RecSet.Fields.Item(i).Description
            End If

        Next
        Return semiResult

    End Function

    ''' <summary>
    ''' READS THE ROW UNDER THE RECORDSET'S CURRENT POSITION WITHOUT MOVING IT, SO CALLERS STEP
    ''' THROUGH ROWS THEMSELVES. COLUMNS COME OUT IN THE SAME ORDER AS RECSET_GET_TITLE.
    ''' </summary>
    Public Function Recset_Get_Row(ByRef RecSet As SAPbobsCOM.Recordset, Optional ByVal Seperator As String = ", ") As String

        Dim semiResult As String = Nothing
        For i As Integer = 0 To RecSet.Fields.Count - 1

            If semiResult Is Nothing Then
                semiResult = RecSet.Fields.Item(i).Value.ToString
            Else
                semiResult &= Seperator & RecSet.Fields.Item(i).Value.ToString
            End If

        Next
        Return semiResult

    End Function

#End Region

#Region "User Handling"

    ''' <summary>
    ''' LOADS THE USER BY INTERNAL KEY AND RETURNS THE MOBILE NUMBER. AN UNKNOWN KEY RAISES AN
    ''' EXCEPTION, AND THE USERS OBJECT IS RELEASED EITHER WAY.
    ''' </summary>
    Public Function User_Get_CellularNumber(ByVal userKey As Integer) As String

        Dim oUserTable As SAPbobsCOM.Users = Nothing

        Try

            oUserTable = com.GetBusinessObject(BoObjectTypes.oUsers)

            If Not oUserTable.GetByKey(userKey) Then
                Throw New Exception(String.Format(My.Resources.exNonexistentUserKey, userKey))
            Else
                Return oUserTable.MobilePhoneNumber
            End If

        Finally
            releaseBusinessObject(oUserTable)
        End Try

    End Function

    ''' <summary>
    ''' SAME LOOKUP AS USER_GET_CELLULARNUMBER, RETURNING THE USER'S E-MAIL INSTEAD.
    ''' </summary>
    Public Function User_Get_Email(ByVal userKey As Integer) As String

        Dim oUserTable As SAPbobsCOM.Users = Nothing

        Try

            oUserTable = com.GetBusinessObject(BoObjectTypes.oUsers)

            If Not oUserTable.GetByKey(userKey) Then
                Throw New Exception(String.Format(My.Resources.exNonexistentUserKey, userKey))
            Else
                Return oUserTable.eMail
            End If

        Finally
            releaseBusinessObject(oUserTable)
        End Try

    End Function

#End Region

#Region "Object Handling"

    Public Sub userObjects_Add(ByRef objects As ArrayList, Optional ByVal truncateTableWhenNonEmpty As Boolean = False)
        ' FORWARDS TO THE FOUR-ARGUMENT OVERLOAD, PASSING NOTHING AND 0 FOR THE TWO MIDDLE
        ' ARGUMENTS.
        userObjects_Add(objects, Nothing, 0, truncateTableWhenNonEmpty)
    End Sub

#End Region

#End Region

End Module
