' Extends the B1 module with helpers over the SAP Business One DI and UI APIs. It registers
' item-press handlers from a definition table, generates new items from a template item by
' substituting counter values into its code and texts, and reads or changes chart-of-accounts and
' item master records. Item generation runs in two steps. getItemsToCreate walks every combination
' of the creation rules' counters like an odometer and returns one itemInfoClass per resulting
' code. generateItems then clones the template item's XML for each entry and adds it through the
' DI API, optionally inside one transaction. The account and item classes each wrap one code
' passed to the constructor and look it up again on every call, through a DI object released in
' Finally or through a direct SQL query.
Option Strict On
Option Explicit On

Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports System.IO
Imports System.ComponentModel
Imports System.Xml
Imports IXLAREN.B1.eventListener

Partial Public Module B1
Partial Public Class eventListener

    ''' <summary>
    ''' Stores the table name in _tableForSavingFormData, which formDataSavingHandler reads, so this
    ''' must run before any registered form is used. Each distinct pair of form type and trigger
    ''' item UID in the table gets one after-event ITEM_PRESSED registration. A table with no rows
    ''' registers nothing.
    ''' </summary>
    Public Sub setFormDataSavingDefinitionTable(ByVal tableName As String)

        _tableForSavingFormData = tableName

        Dim sql As String = String.Format("Select Distinct U_FormType, U_TrigUID From [{0}] ", tableName)
        Dim rs As SAPbobsCOM.Recordset = Nothing
        Try
            ' The recordset is released in the Finally block even when the query or a registration
            ' throws partway; handlers for rows already read stay registered.
            rs = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            recordSetQuery(rs, sql)
            While Not rs.EoF()
                Dim formtype As String = rs.Fields.Item("U_FormType").Value.ToString().Trim()
                Dim trigUID As String = rs.Fields.Item("U_TrigUID").Value.ToString().Trim()
                addItemEventListenerAfter(formtype, trigUID, SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED, AddressOf formDataSavingHandler)
                rs.MoveNext()
            End While
        Finally
            releaseBusinessObject(rs)
        End Try

    End Sub

    ''' <summary>
    ''' Runs after a registered trigger item is pressed. The pressed item must be a Folder,
    ''' otherwise the CType throws InvalidCastException. The form's pane level becomes the folder's
    ''' ValOn parsed by str2int, with a context string naming the folder.
    ''' </summary>
    Public Sub formDataSavingHandler(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
        Dim sql As String
        Dim sqlQuery As String

        Dim formType As String = form.TypeEx
        Dim userCode As String = com.UserSignature.ToString

        'Delete any preexisting values for the specific form and user
        sql = String.Format("Delete From [{0}] Where U_FormType = N'{1}' and U_UserCode = N'{2}' ", _tableForSavingFormData, formType, userCode)
        sqlQuery = String.Format("Select Distinct U_FormType, U_ItemUID From [{0}] ", _tableForSavingFormData)
        Try
            ' Freezing stops repainting while the pane changes. The Finally block unfreezes the
            ' form even if the cast or the parse throws.
            form.Freeze(True)
            Dim itemsTab As SAPbouiCOM.Folder = CType(form.Items.Item(itemEvent.ItemUID).Specific, SAPbouiCOM.Folder)
            form.PaneLevel = IXLAREN.Main.str2int(itemsTab.ValOn, String.Format("IXLAREN.B1.eventListener.paneHandler(): Folder {0} ValOn property", itemEvent.ItemUID))
        Finally
            form.Freeze(False)
        End Try


    End Sub
    ''' <summary>
    ''' One right-click registration: the form type and item it applies to, the menu entry's UID and
    ''' caption, an optional delegate returning rightClickMenuDetails from a ContextMenuInfo, and
    ''' the handler to run. Both delegates default to Nothing.
    ''' </summary>
    Private Class _rightClickEventInfo
        Public itemUID As String
        Public formType As String
        Public menuUID As String
        Public menuName As String

        Public detailsPicker As rightClick_getMenuItemDetails = Nothing
        Public handler As rightClickHandler = Nothing
    End Class
    Public Delegate Sub dataEventHandlerAfter(ByRef form As SAPbouiCOM.Form, ByRef dataEvent As SAPbouiCOM.BusinessObjectInfo)
    ''' <summary>
    ''' Before-variants take bubbleEvent by reference, so a handler can set it to False, which in
    ''' the SAP Business One UI API cancels the event's default processing.
    ''' </summary>
    Public Delegate Sub dataEventHandlerBefore(ByRef form As SAPbouiCOM.Form, ByRef dataEvent As SAPbouiCOM.BusinessObjectInfo, ByRef bubbleEvent As Boolean)
    Public Delegate Sub itemEventHandlerAfter(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
    Public Delegate Sub itemEventHandlerBefore(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent, ByRef bubbleEvent As Boolean)

    Public Delegate Sub menuEventHandlerAfter(ByRef menuEvent As SAPbouiCOM.MenuEvent)
    Public Delegate Sub menuEventHandlerBefore(ByRef menuEvent As SAPbouiCOM.MenuEvent)

    Public Structure rightClickMenuDetails
        Dim UniqueID As String
        Dim name As String
    End Structure
    Public Delegate Sub rightClickHandler(ByRef menuEvent As SAPbouiCOM.MenuEvent, ByRef form As SAPbouiCOM.Form)
    ''' <summary>
    ''' Also takes bubbleEvent by reference, so the details picker can cancel the right-click event.
    ''' </summary>
    Public Delegate Function rightClick_getMenuItemDetails(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef bubbleEvent As Boolean) As rightClickMenuDetails


End Class
Public Class itemGenerator


    ''' <summary>
    ''' One item to create. itemCode, itemName, frgnName and barCode start as copies of the
    ''' template's values and have placeholders replaced by applyRules. moreFields maps extra OITM
    ''' column names to values that generateItems writes into the XML. rules maps each rule name to
    ''' the text it substituted.
    ''' </summary>
    Public Class itemInfoClass
        Public itemCode As String
        Public itemName As String
        Public frgnName As String
        Public barCode As String

        Public moreFields As New Dictionary(Of String, String)
        Public rules As New Hashtable
    End Class
    ''' <summary>
    ''' A numeric counter bound to one placeholder string. currentValue is Nothing until the first
    ''' getNextValue or getCurrentValue, which returns firstValue; each later getNextValue adds one.
    ''' Values are kept unpadded, and padding happens in applyRules.
    ''' </summary>
    Public Class creationRuleClass
        Public zeroPadding As Boolean
        Public templateText As String
        Public firstValue As String
        Public lastValue As String

        Private currentValue As String = Nothing
        Private _ruleName As Object
        ReadOnly Property ruleName() As Object
            Get
                Return _ruleName
            End Get
        End Property
        ''' <summary>
        ''' Compared as text, so lastValue must be spelled as the counter produces it: "3" does not
        ''' match "03". This is already True after the first call when firstValue equals lastValue.
        ''' </summary>
        Public Function isAtLastValue() As Boolean
            Return (currentValue = lastValue)
        End Function
        ''' <summary>
        ''' The first call returns firstValue unchanged. Later calls parse the current text with
        ''' CInt and add one, so "09" becomes "10". Going past lastValue throws instead of wrapping,
        ''' so callers reset with clearCurrentValue first.
        ''' </summary>
        Public Function getNextValue() As String
            Dim nextvalue As String = Nothing
            If currentValue Is Nothing Then
                nextvalue = firstValue
            Else
                If isAtLastValue() Then Throw New Exception(String.Format("No more values available in template text '{0}'", templateText))

                Dim nextNumber As Integer = CInt(currentValue) + 1
                nextvalue = nextNumber.ToString()
            End If

            currentValue = nextvalue
            Return currentValue
        End Function
        ''' <summary>
        ''' Starts the counter on first use, so applyRules can read a rule that getItemsToCreate has
        ''' not advanced yet and get firstValue.
        ''' </summary>
        Public Function getCurrentValue() As String
            If currentValue Is Nothing Then
                Return getNextValue()
            Else
                Return currentValue
            End If
        End Function
        ''' <summary>
        ''' Back to the not-started state, so the next getNextValue or getCurrentValue yields
        ''' firstValue again; getItemsToCreate uses this to wrap a rule around.
        ''' </summary>
        Public Sub clearCurrentValue()
            currentValue = Nothing
        End Sub
        Public Sub New(ByVal ruleName As Object)
            _ruleName = ruleName
        End Sub
    End Class

    ''' <summary>
    ''' Rules are read by key from 1 to Count, so keys must be consecutive integers starting at 1.
    ''' Rule 1 varies fastest in getItemsToCreate and is applied first in applyRules.
    ''' </summary>
    Public Class creationRulesList
        Inherits SortedDictionary(Of Integer, creationRuleClass)
    End Class
    ''' <summary>
    ''' Keyed and sorted by generated item code with the default string comparer. generateItems
    ''' therefore adds items in that order, and a duplicate code throws ArgumentException on Add.
    ''' </summary>
    Public Class itemInfoList
        Inherits SortedDictionary(Of String, itemInfoClass)
    End Class


    ''' <summary>
    ''' Substitutes each rule's current value, in key order, for every occurrence of its placeholder
    ''' in the code and, when present, in the name, foreign name and barcode. With zeroPadding the
    ''' value is left-padded to the placeholder's length: placeholder "###" and value "7" give
    ''' "007"; a longer value is not cut. A later rule sees text already changed by earlier ones.
    ''' Hashtable.Add throws if two rules share a name or itemInfo was already processed.
    ''' </summary>
    Public Shared Sub applyRules(ByRef itemInfo As itemInfoClass, ByRef creationRules As creationRulesList)
        Dim count As Integer = creationRules.Count
        For i As Integer = 1 To count
            Dim creationRule As creationRuleClass = creationRules.Item(i)
            Dim replacementText As String = creationRule.getCurrentValue()

            If creationRule.zeroPadding Then replacementText = replacementText.PadLeft(Len(creationRule.templateText), "0"c)

            ' itemCode is replaced without a Nothing check, so it must be set before this is
            ' called.
            itemInfo.itemCode = itemInfo.itemCode.Replace(creationRule.templateText, replacementText)
            If (itemInfo.itemName IsNot Nothing) Then itemInfo.itemName = itemInfo.itemName.Replace(creationRule.templateText, replacementText)
            If (itemInfo.frgnName IsNot Nothing) Then itemInfo.frgnName = itemInfo.frgnName.Replace(creationRule.templateText, replacementText)
            If (itemInfo.barCode IsNot Nothing) Then itemInfo.barCode = itemInfo.barCode.Replace(creationRule.templateText, replacementText)
            itemInfo.rules.Add(creationRule.ruleName, replacementText)
        Next
    End Sub
    ''' <summary>
    ''' Reads the template's code and texts from OITM, then builds one itemInfoClass per combination
    ''' of rule values. Counters are not reset first and are left at their last values, so a list
    ''' already run to its end throws on the first getNextValue. An empty list throws on Item(1).
    ''' With rules 1 and 2 each running from "1" to "2", items come out as (1,1), (2,1), (1,2),
    ''' (2,2). At that point every rule is at its last value and the loop stops.
    ''' </summary>
    Public Shared Function getItemsToCreate( _
    ByVal itemsCreationRules As creationRulesList, ByVal templateItemCode As String) As itemInfoList

        Dim itemInfo As New itemInfoClass
        Dim sql As String = String.Format("" _
        & "Select ItemCode, ItemName, FrgnName, CodeBars from OITM where ItemCode = N'{0}'", Main.TSQL_Escape(templateItemCode))
        Dim rs As SqlClient.SqlDataReader = Nothing
        Try
            rs = B1.sql.ExecuteQuery(sql, 60)
            ' Throws the localized not-found message when no OITM row matches. Columns 1 to 3 are
            ' copied only when not NULL; otherwise the field stays Nothing, so applyRules skips
            ' it.
            If Not rs.HasRows Then Throw New Exception(String.Format(My.Resources.Resources.exItemCodeNotFound, templateItemCode))
            rs.Read()
            itemInfo.itemCode = CStr(rs.Item("ItemCode"))
            If Not rs.IsDBNull(1) Then itemInfo.itemName = rs.GetString(1)
            If Not rs.IsDBNull(2) Then itemInfo.frgnName = rs.GetString(2)
            If Not rs.IsDBNull(3) Then itemInfo.barCode = rs.GetString(3)

            Dim codeList As New itemInfoList
            Dim rulesCount As Integer = itemsCreationRules.Count
            Dim allRulesAtLastValue As Boolean = False
            Do
                ' Rule 1 advances on every pass. Other rules move only through the carry step
                ' below, or start at firstValue inside applyRules.
                Dim creationRule As creationRuleClass = itemsCreationRules.Item(1)
                creationRule.getNextValue()

                Dim newitem As New itemInfoClass
                newitem.itemCode = itemInfo.itemCode
                newitem.itemName = itemInfo.itemName
                newitem.frgnName = itemInfo.frgnName
                newitem.barCode = itemInfo.barCode
                applyRules(newitem, itemsCreationRules)

                codeList.Add(newitem.itemCode, newitem)
                ' The stop check runs after the current combination was added, so the final
                ' combination is included.
                allRulesAtLastValue = True
                For i As Integer = 1 To rulesCount
                    creationRule = itemsCreationRules.Item(i)
                    If Not creationRule.isAtLastValue() Then
                        allRulesAtLastValue = False
                        Exit For
                    End If
                Next


                ' Carry step: each leading rule at its last value is cleared to restart at
                ' firstValue, and the next rule is advanced. If that next rule is also at its end,
                ' the loop goes on to clear it and carry further.
                If Not allRulesAtLastValue Then
                    If rulesCount > 1 Then
                        For i As Integer = 1 To (rulesCount - 1)
                            creationRule = itemsCreationRules.Item(i)
                            If Not creationRule.isAtLastValue() Then Exit For 'Can be continued
                            'Look for the next...
                            creationRule.clearCurrentValue()

                            Dim nextCreationRule As creationRuleClass = itemsCreationRules.Item(i + 1)
                            If Not nextCreationRule.isAtLastValue() Then
                                'next value is not last: increment
                                nextCreationRule.getNextValue()
                                Exit For
                            Else
                                ' just redo the loop
                            End If
                        Next
                    End If
                End If
            Loop Until allRulesAtLastValue
            ' return 
            Return codeList
        Finally
            ' Closes the reader even when the lookup throws or a duplicate code aborts the
            ' enumeration.
            If Not rs Is Nothing Then rs.Close()
        End Try


    End Function
    ''' <summary>
    ''' Adds one item per entry by cloning the template, returning how many were actually added;
    ''' entries skipped as existing are not counted. The template XML is fetched once and reloaded
    ''' into xdoc for every entry, so edits never carry over. With wrapInTransaction, all adds
    ''' commit together or roll back on the first error, which is then rethrown.
    ''' </summary>
    Public Shared Function generateItems( _
    ByRef itemsList As itemInfoList, _
    ByVal templateItemCode As String, _
    Optional ByVal skipExistingItems As Boolean = False, _
    Optional ByVal wrapInTransaction As Boolean = True) As Integer

        Dim generated As Integer = 0
        Dim fullXMLPath As String = "d:\temp.xml"
        ' GetBusinessObjectFromXML takes a file path, so every item's XML is written to this one
        ' file in the temp folder, overwriting the previous one.
        fullXMLPath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "ixlaren_temp.xml")
        Dim xdoc As New XmlDocument
        Dim ITM As SAPbobsCOM.Items = Nothing

        Try
            ITM = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems), SAPbobsCOM.Items)
            If Not ITM.GetByKey(templateItemCode) Then Throw New Exception(String.Format(My.Resources.Resources.exItemCodeNotFound, templateItemCode))
            Dim xmlString As String = ITM.GetAsXML()
            ' The template object is released before the transaction starts; only its XML text is
            ' kept.
            releaseBusinessObject(ITM)
            ITM = Nothing

            If wrapInTransaction Then com.StartTransaction()

            Try
                For Each itemInfo As itemInfoClass In itemsList.Values
                    ' When skipExistingItems is set and the code already exists, this jumps to
                    ' NextItemInfo, skipping both the add and the count.
                    If (skipExistingItems AndAlso (item(itemInfo.itemCode).exists)) Then GoTo NextItemInfo
                    ' Load blank document
                    xdoc.LoadXml(xmlString)

                    ' change item code
                    For Each childNode As XmlNode In xdoc.SelectNodes("/BOM/BO/ITM1/row/ItemCode")
                        ' ITM1 and OITW rows repeat the item code, so each copy must carry the new
                        ' code rather than the template's.
                        childNode.InnerText = itemInfo.itemCode
                    Next

                    For Each childNode As XmlNode In xdoc.SelectNodes("/BOM/BO/OITW/row/ItemCode")
                        childNode.InnerText = itemInfo.itemCode
                    Next

                    ' Change Item Code
                    If Not xdoc.SelectSingleNode("/BOM/BO/OITM/row/AtcEntry") Is Nothing Then
                        ' The template's attachment entry is removed, so the new item is created
                        ' without it.
                        xdoc.SelectSingleNode("/BOM/BO/OITM/row").RemoveChild(xdoc.SelectSingleNode("/BOM/BO/OITM/row/AtcEntry"))
                    End If

                    Dim row As XmlNode = xdoc.SelectSingleNode("/BOM/BO/OITM/row")
                    row.SelectSingleNode("ItemCode").InnerText = itemInfo.itemCode
                    ' Primary Details
                    row.SelectSingleNode("ItemName").InnerText = itemInfo.itemName
                    ' Dictionary.Add throws on an existing key, so moreFields must not already
                    ' hold FrgnName, CodeBars or U_Father. For the same reason, the same itemInfo
                    ' cannot be passed through twice. Every new item gets U_Father set to the
                    ' template's code.
                    itemInfo.moreFields.Add("FrgnName", itemInfo.frgnName)
                    itemInfo.moreFields.Add("CodeBars", itemInfo.barCode)
                    itemInfo.moreFields.Add("U_Father", templateItemCode)
                    For Each fieldname As String In itemInfo.moreFields.Keys
                        Dim xpath As String = String.Format("/BOM/BO/OITM/row/{0}", fieldname)
                        ' A field absent from the template XML is appended as a new element of the
                        ' OITM row; an existing one is overwritten.
                        If xdoc.SelectSingleNode(xpath) Is Nothing Then
                            Dim xField As XmlElement = xdoc.CreateElement(fieldname)
                            xField.InnerText = itemInfo.moreFields.Item(fieldname)
                            xdoc.SelectSingleNode("/BOM/BO/OITM/row").AppendChild(xField)
                        Else
                            xdoc.SelectSingleNode(xpath).InnerText = itemInfo.moreFields.Item(fieldname)
                        End If
                    Next

                    'Clear out fields that default to 0 but cause create to fail
                    For Each fieldname As String In {"SHght1Unit", "SHght2Unit", "SWdth1Unit", "SWdth2Unit", "SLen1Unit", "SLen2Unit", "SWght1Unit", "SWght2Unit", "BHght1Unit", "BHght2Unit", "BWdth1Unit", "BWdth2Unit", "BLen1Unit", "BLen2Unit", "BWght1Unit", "BWght2Unit", "OrdrIntrvl", "SVolUnit", "BVolUnit", "ShipType"}
                        Dim xpath As String = String.Format("/BOM/BO/OITM/row/{0}", fieldname)
                        ' Only elements whose text is exactly "0" are removed; other values stay
                        ' as cloned from the template.
                        If xdoc.SelectSingleNode(xpath) IsNot Nothing AndAlso xdoc.SelectSingleNode(xpath).InnerText = "0" Then
                            xdoc.SelectSingleNode("/BOM/BO/OITM/row").RemoveChild(xdoc.SelectSingleNode(xpath))
                        End If
                    Next


                    ' Remove Default UOMs
                    If Not xdoc.SelectSingleNode("/BOM/BO/ITM2") Is Nothing Then
                        xdoc.SelectSingleNode("/BOM/BO").RemoveChild(xdoc.SelectSingleNode("/BOM/BO/ITM2"))
                    End If

                    xdoc.Save(fullXMLPath)
                    ' Index 0 selects the first business object in the file. Add returns 0 on
                    ' success. Any other result becomes an exception with the item code and the
                    ' company's last error text, which ends the loop and, when wrapped, triggers
                    ' the rollback.
                    ITM = CType(com.GetBusinessObjectFromXML(fullXMLPath, 0), SAPbobsCOM.Items)
                    Dim retVal As Integer = ITM.Add()

                    If retVal <> 0 Then
                        Throw New Exception(String.Format(My.Resources.Resources.exErrorImportingOITM, ITM.ItemCode, com.GetLastErrorDescription()))
                    End If
                    generated = generated + 1
                    releaseBusinessObject(ITM)
                    ITM = Nothing
NextItemInfo:
                Next
                ' Commits only when this call started the transaction and it is still open.
                If wrapInTransaction AndAlso com.InTransaction Then com.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                Return generated
            Catch
                If wrapInTransaction AndAlso com.InTransaction Then com.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                Throw
            End Try
        Finally
            ' An item object left by a failure is released here.
            releaseBusinessObject(ITM)
            ' In DebugMode the last written XML file is kept; otherwise it is deleted.
            If Not DebugMode AndAlso File.Exists(fullXMLPath) Then File.Delete(fullXMLPath)
        End Try

    End Function


End Class
''' <summary>
''' Wraps one chart-of-accounts code given to the constructor. Each DI method loads the account by
''' key and throws the localized nonexistent-account message if it is missing. It then applies one
''' change and releases the object in Finally, whether or not the lookup, Update or Remove failed.
''' </summary>
Public Class accountClass
    Private _accountCode As String = Nothing


    ''' <summary>
    ''' Both freeze methods go through freezingHelper, which drives the client UI through app
    ''' instead of a DI object.
    ''' </summary>
    Public Sub unfreezeUsingUI()
        freezingHelper(_accountCode, Nothing, False)
    End Sub
    Public Sub freezeUsingUI(Optional ByVal FreezeComments As String = Nothing)
        freezingHelper(_accountCode, FreezeComments, True)
    End Sub
    ''' <summary>
    ''' VatLiable is the inverse of TaxExemptAccount: True stores tNO and False stores tYES.
    ''' </summary>
    Public Sub setVatLiable(ByVal VatLiable As Boolean)
        Dim account As ChartOfAccounts = Nothing
        Try
            account = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oChartOfAccounts), ChartOfAccounts)
            If Not account.GetByKey(_accountCode) Then Throw New Exception(String.Format(My.Resources.Resources.exNonexistentAccount, _accountCode))
            If VatLiable Then
                account.TaxExemptAccount = SAPbobsCOM.BoYesNoEnum.tNO
            Else
                account.TaxExemptAccount = SAPbobsCOM.BoYesNoEnum.tYES
            End If
            If account.Update() <> 0 Then
                Throw New Exception(CompanyLastErrorString)
            End If
        Finally
            releaseBusinessObject(account)
        End Try
    End Sub
    Public Function getName() As String
        Dim account As ChartOfAccounts = Nothing
        Try
            account = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oChartOfAccounts), ChartOfAccounts)
            If Not account.GetByKey(_accountCode) Then Throw New Exception(String.Format(My.Resources.Resources.exNonexistentAccount, _accountCode))
            Return account.Name
        Finally
            releaseBusinessObject(account)
        End Try
    End Function
    Public Sub setName(ByVal Name As String)
        Dim account As ChartOfAccounts = Nothing
        Try
            account = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oChartOfAccounts), ChartOfAccounts)
            If Not account.GetByKey(_accountCode) Then Throw New Exception(String.Format(My.Resources.Resources.exNonexistentAccount, _accountCode))
            account.Name = Name
            If account.Update() <> 0 Then Throw New Exception(CompanyLastErrorString)
        Finally
            releaseBusinessObject(account)
        End Try
    End Sub
    Public Sub remove()
        Dim account As ChartOfAccounts = Nothing
        Try
            account = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oChartOfAccounts), ChartOfAccounts)
            If Not account.GetByKey(_accountCode) Then Throw New Exception(String.Format(My.Resources.Resources.exNonexistentAccount, _accountCode))
            If (account.Remove() <> 0) Then Throw New Exception(CompanyLastErrorString)
        Finally
            releaseBusinessObject(account)
        End Try
    End Sub
    Public Sub removeUsingUI()
    End Sub

    Public Function exists() As Boolean
        ' Reads OACT directly with an escaped code through SQL_Exists, without a DI object.
        Dim sql As String = String.Format("Select 1 From OACT T0 Where T0.AcctCode = N'{0}' ", Main.TSQL_Escape(_accountCode))
        Return SQL_Exists(sql)
    End Function
    ''' <summary>
    ''' Frozen settings take precedence. If FrozenFor is 'Y', the account is inactive inside the
    ''' frozen range and active outside it; a missing bound is open-ended, and no bounds means
    ''' frozen at every date. Otherwise, if ValidFor is 'Y', it is active only inside the valid
    ''' range, with the same open-ended bounds. With neither flag set, it is active. The date goes
    ''' in as a yyyyMMdd literal, and Between includes both ends.
    ''' </summary>
    Public Function isActive(ByVal valueDate As DateTime) As Boolean
        If Not (exists()) Then Throw New Exception(String.Format(My.Resources.Resources.exNonexistentAccount, _accountCode))
        Dim sql As String = String.Format("" _
        & "Select Case " _
        & "When FrozenFor = 'Y' Then " _
        &    "Case " _
        &        "When FrozenFrom is     null and FrozenTo is      null Then 'N' " _
        &        "When FrozenFrom is     null and FrozenTo is not  null Then Case When '{1}' <= FrozenTo    Then 'N' Else 'Y' End " _
        &        "When FrozenFrom is not null and FrozenTo is      null Then Case When '{1}' >= FrozenFrom  Then 'N' Else 'Y' End " _
        &        "Else Case When '{1}' Between FrozenFrom and FrozenTo Then 'N' Else 'Y' End " _
        &    "End " _
        & "When ValidFor = 'Y' Then " _
        &    "Case " _
        &        "When ValidFrom is      null and ValidTo is     null Then 'Y' " _
        &        "When ValidFrom is      null and ValidTo is not null Then Case When '{1}' <= ValidTo   Then 'Y' Else 'N' End " _
        &        "When ValidFrom is not  null and ValidTo is     null Then Case When '{1}' >= ValidFrom Then 'Y' Else 'N' End " _
        &        "Else Case When '{1}' Between ValidFrom and ValidTo Then 'Y' Else 'N' End " _
        &    "End " _
        &    "Else 'Y' " _
        & "End " _
        & "From OACT " _
        & "Where AcctCode = N'{0}' ", Main.TSQL_Escape(_accountCode), valueDate.ToString("yyyyMMdd"))

        ' The exists check above rules out a missing row, so the scalar is 'Y' or 'N'.
        Dim value As String = CStr(B1.sql.ExecuteScalarQuery(sql, 60))
        Return (value = "Y")
    End Function
    ''' <summary>
    ''' Drives the UI step by step: menu 1537 opens the account form in find mode, the code goes
    ''' into item 13, and clicking items 1 and 43 locates the account and opens its detail form.
    ''' That detail form is then the active form, where checkbox 36 is set and, when freezing with
    ''' comments, its item 13 receives them. Each step depends on the previous one leaving the right
    ''' form active, so the order of clicks matters.
    ''' </summary>
    Private Sub freezingHelper(ByVal AccountCode As String, Optional ByVal FreezeComments As String = Nothing, Optional ByVal Freeze As Boolean = True)
        Dim currentForm As SAPbouiCOM.Form
        Dim targetForm As SAPbouiCOM.Form

        app.ActivateMenuItem("1537") 'Go to account management
        currentForm = app.Forms.ActiveForm()
        currentForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE

        CType(currentForm.Items.Item("13").Specific, EditText).Value = AccountCode
        currentForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        currentForm.Items.Item("43").Click(SAPbouiCOM.BoCellClickType.ct_Regular)  'Click the button that selects the account

        targetForm = app.Forms.ActiveForm()
        CType(targetForm.Items.Item("36").Specific, SAPbouiCOM.CheckBox).Checked = Freeze
        If Freeze AndAlso (FreezeComments IsNot Nothing) Then CType(targetForm.Items.Item("13").Specific, EditText).Value = FreezeComments
        targetForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular) 'click the OK button on the changed form

        If currentForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
            'Only click ok button again if still in update mode. 
            currentForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)  'click ok button again
        End If

        currentForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular) ' Search button
    End Sub
    Sub New(ByVal accountCode As String)
        _accountCode = accountCode
    End Sub

End Class
''' <summary>
''' Always creates an active account. Father is the parent account key. A nonzero Add result raises
''' CompanyLastErrorString, and the object is released either way.
''' </summary>
Public Class accounts
    Public Shared Sub createNew(ByVal Code As String, ByVal Name As String, ByVal Currency As String, ByVal Father As String, ByVal Type As SAPbobsCOM.BoAccountTypes, Optional ByVal TaxExempt As Boolean = False)
        Dim account As ChartOfAccounts = Nothing

        Try
            account = CType(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oChartOfAccounts), ChartOfAccounts)
            account.Code = Code
            account.Name = Name
            account.AcctCurrency = Currency
            account.ActiveAccount = SAPbobsCOM.BoYesNoEnum.tYES
            account.FatherAccountKey = Father
            account.AccountType = Type
            ' IIf returns Object, so the result is cast back to BoYesNoEnum to satisfy Option
            ' Strict.
            account.TaxExemptAccount = CType(IIf(TaxExempt, SAPbobsCOM.BoYesNoEnum.tYES, SAPbobsCOM.BoYesNoEnum.tNO), SAPbobsCOM.BoYesNoEnum)
            If account.Add() <> 0 Then
                Throw New Exception(CompanyLastErrorString)
            End If
        Finally
            releaseBusinessObject(account)
        End Try
    End Sub

End Class
<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1726")> _
Partial Public Class itemClass
    Private _itemCode As String

    ''' <summary>
    ''' Checks existence first, so a missing code gives the not-found message. Only InvntItem 'Y'
    ''' yields True.
    ''' </summary>
    Public Function isInventory() As Boolean
        If Not exists() Then Throw New Exception(String.Format(My.Resources.Resources.exItemCodeNotFound, _itemCode))


        Dim sql As String = String.Format("Select InvntItem From OITM Where ItemCode = N'{0}' ", Main.TSQL_Escape(_itemCode))
        Return CStr(Run_Scalar_Query(sql)) = "Y"
    End Function
    ''' <summary>
    ''' True when Run_Scalar_Query returns anything other than Nothing for this code.
    ''' </summary>
    Public Function exists() As Boolean
        Dim sql As String = String.Format("Select ItemCode From OITM Where ItemCode = N'{0}' ", Main.TSQL_Escape(_itemCode))
        Return (Run_Scalar_Query(sql) IsNot Nothing)
    End Function
    ''' <summary>
    ''' Same frozen-then-valid rules as accountClass.isActive, applied to the OITM row of this item.
    ''' </summary>
    Public Function isActive(ByVal valueDate As DateTime) As Boolean
        If Not (exists()) Then Throw New Exception(String.Format(My.Resources.Resources.exItemCodeNotFound, _itemCode))
        Dim sql As String = String.Format("" _
        & "Select Case " _
        & "When FrozenFor = 'Y' Then " _
        &    "Case " _
        &        "When FrozenFrom is     null and FrozenTo is      null Then 'N' " _
        &        "When FrozenFrom is     null and FrozenTo is not  null Then Case When '{1}' <= FrozenTo    Then 'N' Else 'Y' End " _
        &        "When FrozenFrom is not null and FrozenTo is      null Then Case When '{1}' >= FrozenFrom  Then 'N' Else 'Y' End " _
        &        "Else Case When '{1}' Between FrozenFrom and FrozenTo Then 'N' Else 'Y' End " _
        &    "End " _
        & "When ValidFor = 'Y' Then " _
        &    "Case " _
        &        "When ValidFrom is      null and ValidTo is     null Then 'Y' " _
        &        "When ValidFrom is      null and ValidTo is not null Then Case When '{1}' <= ValidTo   Then 'Y' Else 'N' End " _
        &        "When ValidFrom is not  null and ValidTo is     null Then Case When '{1}' >= ValidFrom Then 'Y' Else 'N' End " _
        &        "Else Case When '{1}' Between ValidFrom and ValidTo Then 'Y' Else 'N' End " _
        &    "End " _
        &    "Else 'Y' " _
        & "End " _
        & "From OITM " _
        & "Where ItemCode = N'{0}' ", Main.TSQL_Escape(_itemCode), valueDate.ToString("yyyyMMdd"))

        Dim value As String = CStr(Run_Scalar_Query(sql))
        Return (value = "Y")
    End Function
    ''' <summary>
    ''' Each getter reads one OITM column for this item code through simpleScalarQuery and returns
    ''' it as text.
    ''' </summary>
    Public Function getBarcode() As String
        Return simpleScalarQuery("CodeBars", "OITM", "ItemCode", _itemCode).ToString()
    End Function
    Public Function getSalFactor1() As String
        Return simpleScalarQuery("SalFactor1", "OITM", "ItemCode", _itemCode).ToString()
    End Function
    Public Function getSalFactor2() As String
        Return simpleScalarQuery("SalFactor2", "OITM", "ItemCode", _itemCode).ToString()
    End Function

End Class
End Module
