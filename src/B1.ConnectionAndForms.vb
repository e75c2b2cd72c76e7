Option Explicit On

Imports System.Xml
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices

Imports SAPbobsCOM
Imports SAPbouiCOM

Partial Public Module B1
    'Global Variables - SAP/UI
    '--------------------------------------------------------------

    'Collections which are used to store queries - used for debugging.

#Region "SBO License"
    Private Sub connectToSboDI()
        Dim DIServerConnectionString As String
        Dim connectionResult As Long
        Dim SBOServerConnectionString As String
        Dim DIErrorDescription As String
        Dim databaseName As String

        If _diConnectionType = sboConnectType.singleSignOn Then
            'Connect the DI using SBO Login Context

            _com = New SAPbobsCOM.Company
            ' The cookie comes from this new DI company and is exchanged with the UI client for a
            ' connection context. Both calls must use the same Company object that later connects.
            DIServerConnectionString = _com.GetContextCookie()
            SBOServerConnectionString = B1.app.Company.GetConnectionContext(DIServerConnectionString)

            If _com IsNot Nothing AndAlso _com.Connected Then
                log("Disconnecting to DI")
                _com.Disconnect()
                log("Disconnected")
            End If

            ' The login context must be set before Connect. Connect without it has no session to
            ' attach to.
            connectionResult = _com.SetSboLoginContext(SBOServerConnectionString)
            If connectionResult <> 0 Then
                DIErrorDescription = _com.GetLastErrorDescription()

                'Unable to connect to the DI server.
                Throw New Exception(String.Format("Error {0} connecting using single-sign-on (com.SetSboLoginContext): {1}", connectionResult, DIErrorDescription))
            End If

            connectionResult = _com.Connect()
            If connectionResult <> 0 Then
                DIErrorDescription = _com.GetLastErrorDescription()

                Throw New Exception(String.Format("Error {0} connecting using single-sign-on (com.Connect): {1}", connectionResult, DIErrorDescription))
            End If

        ElseIf _diConnectionType = sboConnectType.multipleAddons Then
            'Connect the DI using the same credentials as SBO

            log("Connecting to DI")

            If _com IsNot Nothing AndAlso _com.Connected Then
                log("Disconnecting to DI")
                _com.Disconnect()
                log("Disconnected")
            End If

            Try
                ' Reuses the UI client's own DI company instead of opening a separate connection,
                ' so no Connect call is made here.
                _com = DirectCast(app.Company.GetDICompany(), SAPbobsCOM.Company)
            Catch ex As Exception
                databaseName = app.Company.DatabaseName

                Throw New Exception(String.Format("Error connecting using multiple-addons: {0}, {1}", databaseName, ex.Message))
            End Try

        End If

    End Sub

    Public Sub connectToSboClient(ByRef SboApp As SAPbouiCOM.Application, _
                                   ByVal addonNameSpace As String, _
                                   Optional ByVal commandLineArgument As String = Nothing, _
                                   Optional connectType As sboConnectType = sboConnectType.multipleAddons)
        Dim SboGuiApi As SAPbouiCOM.SboGuiApi
        ' Stored for connectToSboDI, which branches on it.
        _diConnectionType = connectType

        SboGuiApi = New SAPbouiCOM.SboGuiApi
        log("Got new SAPbouiCOM.SboGuiApi")

        If commandLineArgument Is Nothing Then
            commandLineArgument = "0030002C0030002C00530041005000420044005F00440061007400650076002C0050004C006F006D0056004900490056"
        End If
        log("Got Command Line Argument")

        'Connect to the hosting SBO application
        SboGuiApi.Connect(commandLineArgument)

        log("Connected to SboGuiApi")
        SboApp = SboGuiApi.GetApplication(-1)
        log("Got SboGuiApi.GetApplication()")

        app = SboApp
        log("UI Connected")

        ' The client's events reach the dispatcher and the ready-made forms.
        AddHandler app.ItemEvent, Sub(formUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef bubbleEvent As Boolean) eventListener.handleItemEvent(pVal, bubbleEvent)
        AddHandler app.ItemEvent, AddressOf simpleUDO.listenToItemEvents
        AddHandler app.ItemEvent, AddressOf simpleQuery.listenToItemEvents
        AddHandler app.ItemEvent, AddressOf excelImporter.listenToItemEvents
        AddHandler app.ItemEvent, AddressOf documentLinesChainsClass.listenToItemEvents
        AddHandler app.MenuEvent, AddressOf eventListener.handleMenuEvent
        AddHandler app.MenuEvent, AddressOf eventListener.handleMenuEventForRightClicks
        AddHandler app.FormDataEvent, AddressOf eventListener.handleDataEvent
        AddHandler app.RightClickEvent, AddressOf eventListener.handleRightClickEvent

        ' Every form loaded through form_loadFromXML gets an ID made of this prefix plus a
        ' counter.
        formsUIDPrefix = addonNameSpace
    End Sub

#End Region

    ''' <summary>
    ''' Returns the last error which occur while being connected to the company
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property lastCompanyErrorString() As String
        Get
            Return My.Resources.sError & " " & B1.com.GetLastErrorCode & ": " & B1.com.GetLastErrorDescription
        End Get
    End Property

#Region "Function extensions"

    ''' <summary>
    ''' Check if a batch already exists
    ''' </summary>
    ''' <param name="itemCode">Item Code</param>
    ''' <param name="batchNumber">Batch Number</param>
    ''' <returns>True if the Batch Number exists on the specified Item. False otherwise</returns>
    ''' <remarks></remarks>
    Public Function item_batchExists(ByVal itemCode As String, ByVal batchNumber As String) As Boolean
        Dim query As String
        Dim SQL_res As Object
        query = String.Format("Select ItemCode From OBTN Where ItemCode = N'{0}' and DistNumber = N'{1}' ", _
                              Main.TSQL_Escape(itemCode), _
                              Main.TSQL_Escape(batchNumber))
        SQL_res = B1.sql.ExecuteScalarQuery(query, 60)
        ' Any non-Nothing scalar counts as found, because the query only checks whether a row
        ' exists for this item and batch.
        If SQL_res Is Nothing Then Return False Else Return True
    End Function

    ''' <summary>
    ''' Returns the Item Group Code, given its name (or code)
    ''' </summary>
    ''' <param name="itemGroup_NameOrCode">Item Group Name (or Code)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function itemGroup_getCodeFromNameOrCode(ByVal itemGroup_NameOrCode As String) As Integer
        Dim query As String
        Dim SQL_result As Object

        ' The name is searched first. If a group's name is numeric and equals another group's
        ' code, the name match wins.
        query = String.Format("Select ItmsGrpCod From OITB Where ItmsGrpNam = N'{0}'", Main.TSQL_Escape(itemGroup_NameOrCode))
        SQL_result = sql.ExecuteScalarQuery(query, 60)

        If SQL_result IsNot Nothing Then
            'First searching by name
            Return CType(SQL_result, Integer)
        Else
            ' Only numeric input is retried as a code. A missing non-numeric name throws without a
            ' second query.
            If Not IsNumeric(itemGroup_NameOrCode) Then
                Throw New Exception(String.Format(My.Resources.exItemGroupXDoesntExist, itemGroup_NameOrCode))
            End If
            query = String.Format("Select ItmsGrpCod From OITB Where ItmsGrpCod = N'{0}'", Main.TSQL_Escape(itemGroup_NameOrCode))
            SQL_result = sql.ExecuteScalarQuery(query, 60)
            If SQL_result Is Nothing Then
                'Then searching by code
                Throw New Exception(String.Format(My.Resources.exItemGroupXDoesntExist, itemGroup_NameOrCode))
            Else
                Return CType(SQL_result, Integer)
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns the Business Partner Group Code, given its name (or code)
    ''' </summary>
    ''' <param name="cardGroup_NameOrCode">Business Partner Group Name (or Code)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function cardGroup_getCodeFromNameOrCode(ByVal cardGroup_NameOrCode As String) As Integer
        Dim query As String
        Dim SQL_result As Object

        ' The name is searched first. Numeric input is retried as a code only when no name
        ' matches.
        query = String.Format("Select GroupCode From OCRG Where GroupName = N'{0}'", Main.TSQL_Escape(cardGroup_NameOrCode))
        SQL_result = sql.ExecuteScalarQuery(query, 60)

        If SQL_result IsNot Nothing Then
            'First searching by name
            Return CType(SQL_result, Integer)
        Else
            If Not IsNumeric(cardGroup_NameOrCode) Then
                Throw New Exception(String.Format(My.Resources.exBPGroupXDoesntExist, cardGroup_NameOrCode))
            End If
            query = String.Format("Select GroupCode From OCRG Where GroupCode = N'{0}'", Main.TSQL_Escape(cardGroup_NameOrCode))
            SQL_result = sql.ExecuteScalarQuery(query, 60)
            If SQL_result Is Nothing Then
                'Then searching by code
                Throw New Exception(String.Format(My.Resources.exBPGroupXDoesntExist, cardGroup_NameOrCode))
            Else
                Return CType(SQL_result, Integer)
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns the Item Firm Code, given its name (or code)
    ''' </summary>
    ''' <param name="firmNameOrCode">Item Firm Name (or Code)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function firm_getCodeFromNameOrCode(ByVal firmNameOrCode As String) As Integer
        Dim query As String
        Dim SQL_result As Object

        ' The name is searched first. Numeric input is retried as a code only when no name
        ' matches.
        query = String.Format("Select FirmCode From OMRC Where FirmName = N'{0}'", Main.TSQL_Escape(firmNameOrCode))
        SQL_result = sql.ExecuteScalarQuery(query, 60)

        If SQL_result IsNot Nothing Then
            'First search by name
            Return CType(SQL_result, Integer)
        Else
            If Not IsNumeric(firmNameOrCode) Then
                Throw New Exception(String.Format(My.Resources.exManufacturerXDoesntExist, firmNameOrCode))
            End If
            query = String.Format("Select FirmCode From OMRC Where FirmCode = N'{0}'", Main.TSQL_Escape(firmNameOrCode))
            SQL_result = sql.ExecuteScalarQuery(query, 60)
            If SQL_result Is Nothing Then
                'Then search by code
                Throw New Exception(String.Format(My.Resources.exManufacturerXDoesntExist, firmNameOrCode))
            Else
                Return CType(SQL_result, Integer)
            End If
        End If

    End Function

#End Region

#Region "App Utilities"
    ''' <summary>
    '''   Given an XMLContent for a form, skips all that the most below version wouldn't support
    ''' </summary>
    ''' <param name="XMLContent"></param>
    ''' <remarks></remarks>
    Private Sub loadBatchActions(ByVal XMLContent As String, Optional ByRef translations As MyHash = Nothing, Optional ByVal featuresListToKeep As String = Nothing)
        Dim D_batchActions As XmlDocument
        Dim featuresToKeep As String()
        Dim E As Exception

        If translations IsNot Nothing Then Main.Process_Tags(XMLContent, translations)

        D_batchActions = New XmlDocument
        D_batchActions.LoadXml(XMLContent)

        ' Nothing or "*" keeps every feature. Otherwise the comma-separated names are passed to
        ' removeFeaturesFromXML.
        If featuresListToKeep IsNot Nothing AndAlso featuresListToKeep <> "*" Then
            featuresToKeep = featuresListToKeep.Split(CChar(","))
            Main.removeFeaturesFromXML(D_batchActions, D_batchActions.DocumentElement, featuresToKeep)
        End If

        Try
            app.LoadBatchActions(D_batchActions.InnerXml())
        Catch E
            Throw New Exception(My.Resources.exCannotLoadForm & vbNewLine & E.Message)
        End Try

        ' Per-action errors are reported through GetLastBatchResults rather than by
        ' LoadBatchActions. Each child of result/errors adds one "code: descr" line to the thrown
        ' message.
        D_batchActions.LoadXml(app.GetLastBatchResults())
        If D_batchActions.SelectSingleNode("result/errors").HasChildNodes = False Then Exit Sub

        Dim SError As String = Nothing
        Dim xnErros As XmlNode
        Dim sCode As String
        Dim sMessage As String
        For Each xnErros In D_batchActions.SelectSingleNode("result/errors").ChildNodes
            sCode = Nothing
            sMessage = Nothing
            For Each X_Attrib As XmlAttribute In xnErros.Attributes
                If X_Attrib.Name = "code" Then
                    sCode = X_Attrib.Value
                ElseIf X_Attrib.Name = "descr" Then
                    sMessage = X_Attrib.Value
                End If
            Next
            SError &= sCode & ": " & sMessage & vbNewLine
        Next
        Throw New Exception(SError)
    End Sub

    ''' <summary>
    ''' Given a dictionary of font heights and XMLs, return the best form xml for the current font height
    ''' </summary>
    ''' <param name="xmlList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function form_getBestXmlForFontSize(ByVal xmlList As Dictionary(Of Integer, String)) As String
        Dim bestValue As Integer = -1
        For Each key As Integer In xmlList.Keys
            ' The first key seeds the search. Because the comparison below is strict, a tie keeps
            ' the earlier key. With FontHeight 12 and keys 10 and 14, whichever key is enumerated
            ' first wins.
            If bestValue = -1 Then bestValue = key

            'lower chance of having scroll bar
            If Math.Abs(key - (app.FontHeight)) < _
               Math.Abs(bestValue - (app.FontHeight)) Then bestValue = key
        Next

        ' With an empty dictionary bestValue stays -1, and this lookup throws
        ' KeyNotFoundException.
        Return xmlList(bestValue)
    End Function

    ''' <summary>
    ''' LoadsTheForm into the application
    ''' </summary>
    ''' <param name="xmlList">A dictionary of XMLs, where the key is the list of the best font size to load.</param>
    ''' <param name="objectType"></param>
    ''' <param name="featuresListToKeep">Comma separated list of xml subnodes which WILL be loaded. Use * to include all. Any other item will not be removed.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function form_loadFromXML(ByVal xmlList As Dictionary(Of Integer, String), Optional ByRef translations As MyHash = Nothing, Optional ByVal objectType As String = Nothing, Optional ByVal featuresListToKeep As String = Nothing, Optional ByVal applyPermissonsToItems As Boolean = False) As SAPbouiCOM.Form
        Return form_loadFromXML(form_getBestXmlForFontSize(xmlList), translations, objectType, featuresListToKeep, applyPermissonsToItems)
    End Function

    ''' <summary>
    ''' LoadsTheForm into the application
    ''' </summary>
    ''' <param name="formXMLContent"></param>
    ''' <param name="objectType"></param>
    ''' <param name="featuresListToKeep">Comma separated list of xml subnodes which WILL be loaded. Use * to include all. Any other item will not be removed.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function form_loadFromXML(ByVal formXMLContent As String, Optional ByRef translations As MyHash = Nothing, Optional ByVal objectType As String = Nothing, Optional ByVal featuresListToKeep As String = Nothing, Optional ByVal applyPermissonsToItems As Boolean = False) As SAPbouiCOM.Form
        Dim formDocument As XmlDocument
        formDocument = New XmlDocument

        Dim cursorPosition As System.Drawing.Point

        Try
            formDocument.LoadXml(formXMLContent)

            Dim formId As String = formsUIDPrefix & formCounter.ToString

            ' Probes IDs upward from the current counter. Forms.Item throws for an unknown ID, so
            ' the first free ID ends the loop.
            While (True)
                Try
                    'Checking available form ID...
                    app.Forms.Item(formId)
                    'form exists increase the counter.
                    formCounter = formCounter + 1
                    formId = formsUIDPrefix & formCounter.ToString
                Catch ex As Exception
                    Exit While
                End Try
            End While

            ' The form XML must carry a uid attribute at this path, otherwise this line throws. It
            ' is overwritten so that every loaded form gets the prefix-plus-counter ID found
            ' above.
            CType(formDocument.SelectSingleNode("Application/forms/action/form/@uid"), XmlAttribute).Value = formId

            If objectType IsNot Nothing Then
                ' When objectType is given, the XML must already contain an ObjectType attribute
                ' on the form node.
                CType(formDocument.SelectSingleNode("Application/forms/action/form/@ObjectType"), XmlAttribute).Value = objectType
            End If

            'Remove the color attribute on just in case it exists (It causes errors in v8.6)
            Try
                formDocument.SelectSingleNode("Application/forms/action/form").Attributes.RemoveNamedItem("color")
            Catch ex As Exception
                'Cannot throw in GUI.
            End Try

            'now run the queries on SBO
            loadBatchActions(formDocument.InnerXml(), translations, featuresListToKeep)

            Dim tmpForm As SAPbouiCOM.Form
            tmpForm = app.Forms.Item(formId)

            If applyPermissonsToItems Then
                Dim userModulePermissions As String
                userModulePermissions = Connected_User_Get_Permissions(tmpForm.TypeEx)
                If userModulePermissions IsNot Nothing Then
                    Dim currentFormTypeEx As String
                    Dim currentPermission() As String
                    Dim itemKey As String
                    Dim itemValue As String

                    currentFormTypeEx = tmpForm.TypeEx


                    For Each subitem As String In userModulePermissions.Split(CChar(";"))
                        '<Module_Empty> => *,F;... - accessing a module without specific form permissions.
                        '<Module_Empty>,F => *
                        '<Module_Empty>.FormTypeEx => FormTypeEx,F;...
                        '<Module_Empty>.FormTypeEx.ItemName => ItemName,F;... 

                        currentPermission = subitem.Split(CChar(","))

                        If currentPermission(0) = currentFormTypeEx Then
                            ' An entry keyed by the form's own TypeEx stores its value in the
                            ' form's "UserPerm" user data source, so the form XML must define that
                            ' data source.
                            tmpForm.DataSources.UserDataSources.Item("UserPerm").ValueEx = currentPermission(1)
                        ElseIf currentPermission(0).Length > currentFormTypeEx.Length Then
                            ' Any other entry whose key is longer than TypeEx is read as TypeEx,
                            ' one separator character, then the item UID. For example,
                            ' "MYFORM.btnOk" with TypeEx "MYFORM" gives item "btnOk". Shorter keys
                            ' ("*", an empty entry, the form's ID in other capitals) name no item.
                            itemKey = currentPermission(0).Substring(currentFormTypeEx.Length + 1)
                            itemValue = currentPermission(1)
                            ' Only "F" and "R" make an item visible. Any other value leaves the
                            ' item as the XML loaded it. Unknown item UIDs are ignored.
                            Select Case itemValue
                                Case "F", "R" 'Full / Read-Only
                                    Try
                                        tmpForm.Items.Item(itemKey).Visible = True
                                    Catch ex As Exception
                                    End Try
                            End Select
                        End If
                    Next
                End If
            End If

            form_selectFirstVisibleFolder(tmpForm)
            tmpForm.Left = (app.Desktop.Width - tmpForm.Width) \ 2
            ' Centers the form, treating the desktop as 80 pixels shorter. A 1000-high desktop and
            ' a 400-high form give Top = (1000 - 80 - 400) \ 2 = 260.
            tmpForm.Top = (app.Desktop.Height - 80 - tmpForm.Height) \ 2

            cursorPosition = System.Windows.Forms.Cursor.Position
            Return tmpForm
        Finally
            ' Runs on success and on failure, so the next call never reuses the ID tried here.
            formCounter = formCounter + 1
        End Try
    End Function

    ''' <summary>
    ''' Check whether or not an itemUID exists within a form.
    ''' </summary>
    ''' <param name="form">An valid SboDesktop.Form</param>
    ''' <param name="itemUID">A string value that represents the item unique identifier.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function form_itemExists(ByRef form As SAPbouiCOM.Form, ByVal itemUID As String) As Boolean
        Dim retval As Boolean = False
        Try
            ' Reading any property forces the lookup. Items.Item throws for an unknown UID, which
            ' is reported as False.
            Dim i = form.Items.Item(itemUID).Left
            retval = True
        Catch ex As Exception
            'fail silently
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' Returns the description of a User Defined Table
    ''' </summary>
    ''' <param name="tableName">Table Name (can start with @ or not)</param>
    ''' <returns>The Table Description or Nothing if the table doesn't exists</returns>
    ''' <remarks></remarks>
    Public Function userTable_GetDescription(ByVal tableName As String) As String
        Dim query As String
        ' Only one leading "@" is removed, so "@ABC" and "ABC" look up the same row.
        If tableName.StartsWith("@") Then tableName = tableName.Substring(1)
        query = String.Format("Select Descr From OUTB Where TableName = N'{0}' ", _
                              Main.TSQL_Escape(tableName))
        Return CType(Run_Scalar_Query(query), String)
    End Function

    ''' <summary>
    ''' Selects the first visible Folder in the Form
    ''' </summary>
    ''' <param name="Form"></param>
    ''' <returns>True if at least 1 is selected.
    ''' False if the Form doesn't contains any Folder.</returns>
    ''' <remarks></remarks>
    Public Function form_selectFirstVisibleFolder(ByRef Form As SAPbouiCOM.Form) As Boolean
        Dim FormItemEnumerator As IEnumerator
        FormItemEnumerator = Form.Items.GetEnumerator
        If FormItemEnumerator Is Nothing Then Return False
        Dim FormItem As SAPbouiCOM.Item
        While FormItemEnumerator.MoveNext
            FormItem = CType(FormItemEnumerator.Current, SAPbouiCOM.Item)
            If FormItem.Type = BoFormItemTypes.it_FOLDER AndAlso _
               FormItem.Visible Then
                Dim oFolder As SAPbouiCOM.Folder = CType(FormItem.Specific, SAPbouiCOM.Folder)
                ' Selects the pane of the first visible folder, in the order the items enumerate.
                Form.PaneLevel = oFolder.ValOn
                Return True
            End If
        End While
        Return False
    End Function

    Public Sub releaseBusinessObject(ByVal businessObject As Object)
        If businessObject Is Nothing Then Exit Sub

        If Marshal.IsComObject(businessObject) Then Marshal.ReleaseComObject(businessObject)
        businessObject = Nothing

        ' Forces a full collection on every call. In loops such as the bank import, that means one
        ' collection per row.
        GC.Collect()
    End Sub

    Public Function getMandatoryXmlSubnode(ByRef xmlNode As XmlNode, ByVal nodeName As String) As String
        ' The node name is an XPath relative to xmlNode. An empty element still counts as present
        ' and returns "".
        If xmlNode.SelectSingleNode(nodeName) Is Nothing Then
            Throw New Exception(String.Format("Error: {0} does not exists", nodeName))
        End If
        Return xmlNode.SelectSingleNode(nodeName).InnerText
    End Function

    Public Function getOptionalXmlSubnode(ByRef xmlNode As XmlNode, ByVal nodeName As String) As String
        ' Returns Nothing only when the element is absent. An empty element returns "", so callers
        ' that test IsNot Nothing will still use it.
        If xmlNode.SelectSingleNode(nodeName) Is Nothing Then
            Return Nothing
        End If
        Return xmlNode.SelectSingleNode(nodeName).InnerText
    End Function

    Public Function queryAsHash(ByVal query As String) As queryResultClass
        Dim result As New queryResultClass
        Dim rsFrom As SAPbobsCOM.Recordset = Nothing
        Dim currentRow As Integer
        Dim currentCol As Integer

        Try
            rsFrom = B1.com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            recordSetQuery(rsFrom, query)

            ' Columns are added from the recordset's field names before any row is filled. Rows
            ' are numbered from 0.
            For currentCol = 0 To rsFrom.Fields.Count - 1
                result.addColumn(rsFrom.Fields.Item(currentCol).Name)
            Next

            currentRow = 0
            While rsFrom.EoF = False
                For currentCol = 0 To rsFrom.Fields.Count - 1
                    result(currentCol)(currentRow) = rsFrom.Fields.Item(currentCol).Value
                Next
                currentRow = currentRow + 1
                rsFrom.MoveNext()
            End While
        Finally
            ' Runs even when the query fails, so the recordset is always released.
            releaseBusinessObject(rsFrom)
        End Try

        Return result
    End Function

    Public Sub recordSetQuery(ByRef recordSet As SAPbobsCOM.Recordset, ByVal query As String)
        Dim errorMessage As String
        Try
            recordSet.DoQuery(query)
        Catch ex As Exception
            ' Only the message survives. The query text is included so the failing statement shows
            ' in the error.
            errorMessage = String.Format("Error running query: {0}{1}{2}", query, vbNewLine, ex.Message)
            Throw New Exception(errorMessage)
        End Try
    End Sub

    Public Function bankPages_importXMLfile(ByVal xmlFileName As String) As Integer
        Try
            ' All bank lines are added in one transaction. If any line fails, the Finally block
            ' rolls back every line added before it.
            com.StartTransaction()
            Dim doc As New XmlDocument
            ' With no resolver, the load does not fetch external DTDs or entities referenced by
            ' the file.
            doc.XmlResolver = Nothing
            doc.Load(xmlFileName)
            For Each xNode As XmlNode In doc.SelectNodes("/BOM/BO/OBNK/*")
                Dim bo_bankPages As SAPbobsCOM.BankPages = Nothing
                Try
                    bo_bankPages = B1.com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBankPages)
                    Dim accountCode, credAmount, credAmountCurrency, debAmount, _
                        debAmountCurrency, dueDate, memo, memo2, _
                        refNumber As String

                    accountCode = getMandatoryXmlSubnode(xNode, "AcctCode")
                    refNumber = getOptionalXmlSubnode(xNode, "Ref")
                    dueDate = getOptionalXmlSubnode(xNode, "DueDate")
                    memo = getOptionalXmlSubnode(xNode, "Memo")
                    memo2 = getOptionalXmlSubnode(xNode, "Memo2")

                    debAmount = getOptionalXmlSubnode(xNode, "DebAmount")
                    debAmountCurrency = getOptionalXmlSubnode(xNode, "DebAmntCur")
                    credAmount = getOptionalXmlSubnode(xNode, "CredAmnt")
                    credAmountCurrency = getOptionalXmlSubnode(xNode, "CredAmntCu")

                    bo_bankPages.AccountCode = accountCode
                    If refNumber IsNot Nothing Then bo_bankPages.Reference = refNumber
                    If dueDate IsNot Nothing Then bo_bankPages.DueDate = Main.ISODate2Date(dueDate)
                    If memo IsNot Nothing Then bo_bankPages.Memo = memo
                    ' CDbl parses with the current culture, so "1,5" and "1.5" can read
                    ' differently depending on the machine's regional settings.
                    If debAmount IsNot Nothing Then bo_bankPages.DebitAmount = CDbl(debAmount)
                    If credAmount IsNot Nothing Then bo_bankPages.CreditAmount = CDbl(credAmount)
                    ' Add returns non-zero on failure. The company's last error code and text then
                    ' become the exception message.
                    If bo_bankPages.Add() <> 0 Then Throw New Exception(lastCompanyErrorString)
                Finally
                    releaseBusinessObject(bo_bankPages)
                End Try
            Next
            ' After a commit InTransaction is False, so the rollback in Finally only runs when an
            ' exception skipped this line.
            If com.InTransaction Then com.EndTransaction(BoWfTransOpt.wf_Commit)
        Finally
            If com.InTransaction Then com.EndTransaction(BoWfTransOpt.wf_RollBack)
        End Try
    End Function

    Public ReadOnly Property CompanyLastErrorString As String
        Get
            Return My.Resources.sError & " " & B1.com.GetLastErrorCode & ": " & B1.com.GetLastErrorDescription
        End Get
    End Property

    ''' <summary>
    ''' Use only in DEBUG
    ''' used for error reports
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Last5SQLQueries As String
        Set(ByVal value As String)
            Last5SQLQueries_.Add(value)
            ' Keeps at most five entries, dropping the oldest first.
            If Last5SQLQueries_.Count > 5 Then
                Last5SQLQueries_.Remove(Last5SQLQueries_.Item(0))
            End If
        End Set
        Get
            ' Entries are joined with ";" and a line break, oldest first.
            Return Main.Unsplit(Last5SQLQueries_, ";" & vbCrLf, Nothing, Nothing)
        End Get
    End Property

#End Region

#Region "Connections"
    ''' <summary>
    '''   Connections used by the library
    ''' </summary>
    ''' <param name="company"></param>
    ''' <param name="sql"></param>
    ''' <remarks></remarks>
    Sub setConnections(ByRef company As SAPbobsCOM.Company, ByRef sql As SQL)
        _com = company
        B1.sql = sql
    End Sub
#End Region

#Region "Company Methods"

    Public Sub Company_Connect(ByVal DbServer As String, ByVal useTrustedConnection As Boolean, ByVal DbUserName As String, _
                           ByVal DbPassword As String, ByVal CompanyDB As String, ByVal CompanyDBUserName As String, _
                           ByVal CompanyDBPassword As String, ByVal SQL_SA_Password As String, _
                           ByVal LicenseServer As String, ByVal DbServerType As SAPbobsCOM.BoDataServerTypes)
        Try
            ' Any existing connection is closed first, because other methods reach the company
            ' through B1.com.
            If _com IsNot Nothing AndAlso _com.Connected Then
                'This is because some functions use B1.com
                B1.com.Disconnect()
                _com = Nothing
            End If

            _com = New SAPbobsCOM.Company
            With _com
                .Server = DbServer
                ' With a trusted connection, DbUserName and DbPassword are not set on the company.
                ' DbUserName is still passed to the SQL connection below.
                If useTrustedConnection Then
                    .UseTrusted = True
                Else
                    .DbUserName = DbUserName
                    .DbPassword = DbPassword
                End If
                .DbServerType = DbServerType

                .CompanyDB = CompanyDB
                .UserName = CompanyDBUserName
                .Password = CompanyDBPassword

                ' Nothing leaves the company's default license server unchanged.
                If LicenseServer IsNot Nothing Then
                    .LicenseServer = LicenseServer
                End If

                If Not .Connect = 0 Then
                    Throw New Exception(CompanyLastErrorString())
                End If

            End With

            'connecting to the SQL
            If Not sql Is Nothing Then
                sql.Disconnect()
                sql = Nothing
            End If

            'Now database server is independent from company database
            sql = New SQL(DbServer, CompanyDB, useTrustedConnection, DbUserName, SQL_SA_Password)

        Catch ex As Exception
            ' On any failure a company that did connect is disconnected and the reference is
            ' cleared, while sql may already have been disconnected or replaced.
            If _com IsNot Nothing AndAlso _com.Connected Then _com.Disconnect()
            _com = Nothing
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Disconnects from the company if connected.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Company_Disconnect()
        ' Does nothing when there is no company or it is not connected.
        If com IsNot Nothing AndAlso com.Connected Then
            com.Disconnect()
            _com = Nothing
            GC.Collect()
        End If
    End Sub


    Public Function Company_Get_Date_Format_String() As String
        Dim CmpSer As CompanyService

        CmpSer = com.GetCompanyService

        ' The month-name template is mapped to a numeric month. Unlisted templates fall back to
        ' day/month/year.
        Select Case CmpSer.GetAdminInfo.DateTemplate
            Case BoDateTemplate.dt_CCYYMMDD
                Return "yyyy/MM/dd"
            Case BoDateTemplate.dt_DDMMCCYY
                Return "dd/MM/yyyy"
            Case BoDateTemplate.dt_DDMMYY
                Return "dd/MM/yy"
            Case BoDateTemplate.dt_DDMonthYYYY
                Return "dd/MM/yyyy"
            Case BoDateTemplate.dt_MMDDCCYY
                Return "MM/dd/yyyy"
            Case BoDateTemplate.dt_MMDDYY
                Return "MM/dd/yy"
            Case Else
                Return "dd/MM/yyyy" ' default
        End Select
    End Function

    Public Function Company_Get_Attachment_Path(ByRef Company As SAPbobsCOM.Company) As String
        Dim RSQL As String
        Dim rs As SAPbobsCOM.Recordset = Nothing
        Try
            RSQL = "Select AttachPath From OADP "

            rs = Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            RecSet_DoQuery_Extended(rs, RSQL)

            ' Only the first row of OADP is read.
            Return rs.Fields.Item(0).Value.ToString.Trim()
        Finally
            releaseBusinessObject(rs)
        End Try
    End Function

    Public Function Card_Get_UDF(ByVal CardCode As String, ByVal UDF As String) As String
        Dim BP As BusinessPartners = Nothing
        Try
            BP = B1.com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
            ' An unknown CardCode throws, rather than returning an empty value.
            If BP.GetByKey(CardCode) = False Then Throw New Exception(String.Format(My.Resources.exNonexistentCard, CardCode))
            ' UDF must be a name that UserFields.Fields.Item accepts. The value is returned
            ' trimmed.
            Return BP.UserFields.Fields.Item(UDF).Value.ToString.Trim
        Finally
            releaseBusinessObject(BP)
        End Try
    End Function

#End Region

End Module
