Imports System.Xml
Partial Public Module B1
    Public Function Document_Copy_From_Other_Document(ByVal SourceType As SAPbobsCOM.BoObjectTypes, ByVal SourceDocEntry As Integer, ByVal TargetType As SAPbobsCOM.BoObjectTypes, ByVal DocDate As Date, Optional ByVal TargetBasedOnSource As Boolean = True, Optional ByVal DocumentComments As String = Nothing, Optional ByRef targetCompanyObject As SAPbobsCOM.Company = Nothing) As Integer
        Dim SBO_Source_Document As SAPbobsCOM.Documents = Nothing
        Dim SBO_Target_Document As SAPbobsCOM.Documents = Nothing
        Try
            SBO_Source_Document = DirectCast(com.GetBusinessObject(SourceType), SAPbobsCOM.Documents)
            If Not SBO_Source_Document.GetByKey(SourceDocEntry) Then
                Throw New Exception(String.Format(My.Resources.Resources.exDocWithDocEntryNotFound, SourceDocEntry))
            End If
            If targetCompanyObject Is Nothing Then
                SBO_Target_Document = DirectCast(com.GetBusinessObject(TargetType), SAPbobsCOM.Documents)
            Else
                SBO_Target_Document = DirectCast(targetCompanyObject.GetBusinessObject(TargetType), SAPbobsCOM.Documents)
            End If
            SBO_Target_Document.CardCode = SBO_Source_Document.CardCode
            SBO_Target_Document.JournalMemo = SBO_Source_Document.JournalMemo
            SBO_Target_Document.DocType = SBO_Source_Document.DocType
            SBO_Target_Document.DocDate = DocDate
            If Not TargetBasedOnSource Then
                SBO_Target_Document.VatPercent = SBO_Source_Document.VatPercent
                SBO_Target_Document.Comments = SBO_Source_Document.Comments
            End If
            If Not DocumentComments Is Nothing Then
                SBO_Target_Document.Comments &= vbCr & String.Format(DocumentComments, SBO_Source_Document.DocNum)
            End If
            For SourceLine = 0 To SBO_Source_Document.Lines.Count - 1
                If TargetBasedOnSource Then
                    SBO_Target_Document.Lines.BaseEntry = SourceDocEntry
                    SBO_Target_Document.Lines.BaseType = SourceType
                    SBO_Target_Document.Lines.BaseLine = SourceLine
                Else
                    SBO_Source_Document.Lines.SetCurrentLine(SourceLine)
                    SBO_Target_Document.Lines.LineType = SBO_Source_Document.Lines.LineType
                    SBO_Target_Document.Lines.ItemCode = SBO_Source_Document.Lines.ItemCode
                    SBO_Target_Document.Lines.ItemDescription = SBO_Source_Document.Lines.ItemDescription
                    SBO_Target_Document.Lines.Quantity = SBO_Source_Document.Lines.Quantity
                    SBO_Target_Document.Lines.Price = SBO_Source_Document.Lines.Price
                    SBO_Target_Document.Lines.UnitPrice = SBO_Source_Document.Lines.UnitPrice
                    SBO_Target_Document.Lines.DiscountPercent = SBO_Source_Document.Lines.DiscountPercent
                End If
                If SourceLine < SBO_Source_Document.Lines.Count - 1 Then SBO_Target_Document.Lines.Add()
            Next
            If SBO_Target_Document.Add() <> 0 Then Throw New Exception(CompanyLastErrorString)
            Return If(targetCompanyObject, com).GetNewObjectKey
        Finally
            releaseBusinessObject(SBO_Target_Document)
            releaseBusinessObject(SBO_Source_Document)
        End Try
    End Function

    ' Doubles single quotes so a value can be placed inside a quoted SQL literal
    Private Function Create_Documents_Escape_Value(ByVal value As String) As String
        If value Is Nothing Then Return Nothing
        Return value.Replace("'", "''")
    End Function

    ' Replaces any known tags in the querystring; before the document exists (its header fields) there is nothing to fill them with
    Private Function Create_Documents_Parse_Query(ByRef document As SAPbobsCOM.Documents, ByVal query As String) As String
        If document Is Nothing Then Return query
        query = query.Replace("[[Document.CardCode]]", Create_Documents_Escape_Value(document.CardCode))
        query = query.Replace("[[Document.CardName]]", Create_Documents_Escape_Value(document.CardName))
        query = query.Replace("[[Line.ItemCode]]", Create_Documents_Escape_Value(document.Lines.ItemCode))
        query = query.Replace("[[Line.WarehouseCode]]", Create_Documents_Escape_Value(document.Lines.WarehouseCode))
        Return query
    End Function

    ' Gets a mandatory field from XML
    Private Function Create_Documents_GetMandatoryField(ByRef document As SAPbobsCOM.Documents, ByRef XMLNode As XmlNode, ByVal FieldName As String) As String
        Dim Field As XmlNode = XMLNode.SelectSingleNode(FieldName)
        If Field Is Nothing Then
            Throw New Exception(String.Format("XML node {0} not found", FieldName))
        End If

        Dim result As String = Field.InnerText.Trim

        ' If a query is set in the Xml, use it instead to get the value
        Dim query As XmlAttribute = Field.Attributes("query")
        If query IsNot Nothing Then
            Dim parsedQuery As String = Create_Documents_Parse_Query(document, query.Value)
            Dim queryResult As Object = Run_Scalar_Query(parsedQuery)
            If queryResult IsNot Nothing Then result = queryResult
        End If

        ' Return result
        Return result
    End Function

    ' Gets an Optional field from XML.
    ' Returns Nothing if the field is not found in XML, or the value is an empty string.
    Private Function Create_Documents_GetOptionalField(ByRef document As SAPbobsCOM.Documents, ByRef XMLNode As XmlNode, ByVal FieldName As String) As String
        Dim Field As XmlNode = XMLNode.SelectSingleNode(FieldName)
        If Field Is Nothing Then
            ' Optional - Don't throw exception
            Return Nothing
        End If

        Dim result As String = Field.InnerText.Trim
        If result = "" Then result = Nothing

        ' If a query is set in the Xml, use it instead to get the value
        Dim query As XmlAttribute = Field.Attributes("query")
        If query IsNot Nothing Then
            Dim parsedQuery As String = Create_Documents_Parse_Query(document, query.Value)
            Dim queryResult As Object = Run_Scalar_Query(parsedQuery)
            If queryResult IsNot Nothing Then result = queryResult
        End If

        ' Return result
        Return result
    End Function

    ''' <summary>
    ''' Creates documents from an XML structure. Please notice that the XML structure will change as documents are created. This allows partial documents two be created if the XML variable is later reused for creation.
    ''' </summary>
    ''' <param name="XMLString">The XML string to create documents from.</param>
    ''' <param name="IgnoreErrors">Optional. If true, failing documents will be skipped silently. Defaults to false.</param>
    ''' <param name="UpdatedXML">Optional. If specified, this parameter will hold the current state of the XML after processing has completed.</param>
    ''' <param name="SuccessfulCreationOperation">Optional. If a function is passed to this delegate, it will be run on all successfully created documents.</param>
    ''' <param name="FailedCreationOperation">Optional. If a function is passed to this delegate, it will be run on all failed documents.</param>
    ''' <returns>Returns number of documents successfully created.</returns>
    ''' <exception cref="System.Exception">Throws an exception if a document could not be created.</exception>
    Public Function Create_Documents(ByVal XMLString As String, Optional ByVal IgnoreErrors As Boolean = False, Optional ByRef UpdatedXML As String = Nothing, Optional ByRef SuccessfulCreationOperation As SuccessfulDocumentCreation_Delegate = Nothing, Optional ByRef FailedCreationOperation As FailedDocumentCreation_Delegate = Nothing, Optional ByVal createDraftDocuments As Boolean = False, Optional ByVal createCreditInsteadOfNegativeInvoices As Boolean = False) As Integer
        Dim document As SAPbobsCOM.Documents = Nothing
        Dim XMLDocument As New XmlDocument
        Dim returnValue As Integer = 0
        Dim currentCardCode As String
        Dim currentDocumentNode As XmlNode = Nothing
        Dim returnCode As Integer
        Dim isInTransaction As Boolean = com.InTransaction
        Dim totalPrice As Double

        Try
            XMLDocument.LoadXml(XMLString)
            If UpdatedXML IsNot Nothing Then UpdatedXML = XMLDocument.InnerXml

            ' Loop through all document nodes
            For Each currentDocumentNode In XMLDocument.SelectNodes("/Documents/*")
                Try
                    Dim currentCardName As String
                    Dim currentDueDate As String
                    Dim currentDocumentDate As String
                    Dim currentDiscountPercent As String
                    Dim currentComments As String
                    Dim currentOrderType As Integer
                    Dim currentSlpCode As String
                    Dim currentNumAtCard As String
                    Dim currentTaxId As String
                    Dim currentDocTotal As String
                    Dim successfulCreationQuery As String
                    Dim createNegative As Boolean = False
                    totalPrice = 0

                    currentCardCode = Create_Documents_GetMandatoryField(document, currentDocumentNode, "CardCode")
                    If Not card(currentCardCode).exists Then Throw New Exception(String.Format("Card {0} does not exist", currentCardCode))
                    currentOrderType = Create_Documents_GetMandatoryField(document, currentDocumentNode, "DocType")
                    Dim currentTaxDate As String = Create_Documents_GetOptionalField(document, currentDocumentNode, "TaxDate")
                    currentDocumentDate = Create_Documents_GetOptionalField(document, currentDocumentNode, "DocDate")
                    currentDueDate = Create_Documents_GetOptionalField(document, currentDocumentNode, "DocDueDate")
                    currentDiscountPercent = Create_Documents_GetOptionalField(document, currentDocumentNode, "DiscountPercent")
                    currentCardName = Create_Documents_GetOptionalField(document, currentDocumentNode, "CardName")
                    currentComments = Create_Documents_GetOptionalField(document, currentDocumentNode, "Comments")
                    currentSlpCode = Create_Documents_GetOptionalField(document, currentDocumentNode, "SalesPersonCode")
                    currentNumAtCard = Create_Documents_GetOptionalField(document, currentDocumentNode, "NumAtCard")
                    currentTaxId = Create_Documents_GetOptionalField(document, currentDocumentNode, "LicTradNum")
                    currentDocTotal = Create_Documents_GetOptionalField(document, currentDocumentNode, "DocTotal")

                    Do ' This loop determines if the document or a credit note of the document needs to be created
                        If createDraftDocuments Then
                            document = DirectCast(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDrafts), SAPbobsCOM.Documents)
                            document.DocObjectCode = currentOrderType
                        Else
                            document = DirectCast(com.GetBusinessObject(currentOrderType), SAPbobsCOM.Documents)
                        End If

                        successfulCreationQuery = Create_Documents_GetOptionalField(document, currentDocumentNode, "SucessfulCreationQuery")

                        document.CardCode = currentCardCode
                        If Not currentCardName Is Nothing Then document.CardName = currentCardName

                        If Not currentDocumentDate Is Nothing Then document.DocDate = ISODate2Date(currentDocumentDate)
                        If Not currentDueDate Is Nothing Then document.DocDueDate = ISODate2Date(currentDueDate)
                        If Not currentTaxDate Is Nothing Then document.TaxDate = ISODate2Date(currentTaxDate)
                        If Not currentDiscountPercent Is Nothing Then document.DiscountPercent = str2double(currentDiscountPercent, "No extra info")
                        If Not currentCardName Is Nothing Then document.CardName = currentCardName
                        If Not currentComments Is Nothing Then document.Comments = currentComments
                        If Not currentSlpCode Is Nothing Then document.SalesPersonCode = str2int(currentSlpCode, "SalesPersonCode")
                        If Not currentNumAtCard Is Nothing Then document.NumAtCard = currentNumAtCard
                        If Not currentTaxId Is Nothing Then document.FederalTaxID = currentTaxId

                        ' Find all UDFs.
                        ' Notice: It is expected that the UDF name itself for headers and lines start with U_.
                        ' Notice: Using this method does not guarantee that upper and lower case letters are honored, eg. name in database is u_maNY
                        '                                                                                                U_MANY will work
                        For Each childNode As XmlNode In currentDocumentNode.ChildNodes
                            If childNode.Name.StartsWith("U_") Then document.UserFields.Fields.Item(childNode.Name).Value = Create_Documents_GetOptionalField(document, currentDocumentNode, childNode.Name)
                        Next

                        ' Loop all lines
                        Dim currentRowNumber As Integer = 0
                        For Each currentLineNode As XmlNode In currentDocumentNode.SelectNodes("Lines/*")
                            currentRowNumber += 1
                            If currentRowNumber > 1 Then document.Lines.Add() ' When current line number is greater than one, start a new line in the SAP Object
                            Dim currentItemCode As String = Create_Documents_GetOptionalField(document, currentLineNode, "ItemCode")
                            If Not currentItemCode Is Nothing AndAlso currentItemCode <> "" AndAlso Not item(currentItemCode).exists Then Throw New Exception(String.Format("Item {0} does not exist", currentItemCode))
                            If Not currentItemCode Is Nothing AndAlso currentItemCode <> "" Then document.Lines.ItemCode = currentItemCode
                            Dim currentQuantity As Double = Create_Documents_GetMandatoryField(document, currentLineNode, "Quantity")
                            Dim currentWarehouseCode As String = Create_Documents_GetOptionalField(document, currentLineNode, "WarehouseCode")
                            If Not currentWarehouseCode Is Nothing AndAlso Not WareHouse_Exists(currentWarehouseCode) Then Throw New Exception(String.Format("Warehouse {0} does not exist", currentWarehouseCode))
                            If Not currentWarehouseCode Is Nothing Then document.Lines.WarehouseCode = currentWarehouseCode
                            Dim currentUnitPrice As String = Create_Documents_GetOptionalField(document, currentLineNode, "UnitPrice")
                            Dim currentPriceAfterDiscount As String = Create_Documents_GetOptionalField(document, currentLineNode, "PriceAfterDiscount")
                            Dim currentDiscount As String = Create_Documents_GetOptionalField(document, currentLineNode, "DiscountPercent")
                            Dim currentFreeText As String = Create_Documents_GetOptionalField(document, currentLineNode, "FreeText")
                            Dim currentLineSlpCode As String = Create_Documents_GetOptionalField(document, currentLineNode, "SalesPersonCode")
                            Dim currentSerialNum As String = Create_Documents_GetOptionalField(document, currentLineNode, "SerialNum")
                            Dim currentBaseEntry As String = Create_Documents_GetOptionalField(document, currentLineNode, "BaseEntry")
                            Dim currentBaseType As String = Create_Documents_GetOptionalField(document, currentLineNode, "BaseType")
                            Dim currentBaseLine As String = Create_Documents_GetOptionalField(document, currentLineNode, "BaseLine")
                            Dim currentDescription As String = Create_Documents_GetOptionalField(document, currentLineNode, "ItemDesc")

                            If Not currentBaseEntry Is Nothing Then
                                If currentBaseType Is Nothing Then Throw New Exception(My.Resources.Resources.exNoBaseTypeSpecified)
                                If currentBaseLine Is Nothing Then Throw New Exception(My.Resources.Resources.exNoBaseLineSpecified)
                                document.Lines.BaseEntry = currentBaseEntry
                                document.Lines.BaseType = currentBaseType
                                document.Lines.BaseLine = currentBaseLine
                            End If

                            document.Lines.Quantity = CDbl(IIf(createNegative, -1, 1)) * currentQuantity
                            If Not currentFreeText Is Nothing Then document.Lines.FreeText = currentFreeText
                            If Not currentLineSlpCode Is Nothing Then document.Lines.SalesPersonCode = str2int(currentLineSlpCode, "SalesPersonCode")
                            If Not currentSerialNum Is Nothing Then document.Lines.SerialNum = currentSerialNum
                            If Not currentDescription Is Nothing Then document.Lines.ItemDescription = currentDescription

                            ' Handle unit price
                            If Not currentUnitPrice Is Nothing Then document.Lines.UnitPrice = str2double(currentUnitPrice, "Price for Item")

                            ' Handle price after discount
                            If Not currentPriceAfterDiscount Is Nothing Then
                                Dim priceAfterDiscount As Double = str2double(currentPriceAfterDiscount, "Price after discount for item")
                                If Not currentDiscount Is Nothing Then
                                    Dim lineDiscount As Double = str2double(currentDiscount, "Discount for Item")
                                    Dim lineUnitPrice As Double = priceAfterDiscount / (1 - lineDiscount / 100)
                                    document.Lines.UnitPrice = lineUnitPrice
                                    document.Lines.DiscountPercent = lineDiscount
                                Else
                                    Dim originalUnitPrice As Double = document.Lines.UnitPrice
                                    If originalUnitPrice = 0 Then
                                        document.Lines.UnitPrice = priceAfterDiscount
                                    Else
                                        Dim discount As Double = (originalUnitPrice - priceAfterDiscount) / originalUnitPrice * 100
                                        document.Lines.DiscountPercent = discount
                                    End If
                                End If
                            Else
                                ' Handle discount percent
                                If Not currentDiscount Is Nothing Then document.Lines.DiscountPercent = str2double(currentDiscount, "Discount for Item")
                            End If

                            totalPrice += (document.Lines.UnitPrice * document.Lines.Quantity)

                            ' Find all UDFs.
                            ' Notice: It is expected that the UDF name starts with U_.
                            ' Notice: Using this method does not guarantee that upper and lower case letters are honored, eg. name in database is u_maNY
                            '                                                                                              U_MANY will work
                            For Each childNode As XmlNode In currentLineNode.ChildNodes
                                If childNode.Name.StartsWith("U_") Then document.Lines.UserFields.Fields.Item(childNode.Name).Value = Create_Documents_GetOptionalField(document, currentLineNode, childNode.Name)
                            Next
                        Next

                        If Not currentDocTotal Is Nothing Then
                            totalPrice = currentDocTotal
                            document.DocTotal = CDbl(IIf(createNegative, -1, 1)) * CDbl(currentDocTotal)
                        End If

                        ' Check for negative invoices
                        If createCreditInsteadOfNegativeInvoices AndAlso totalPrice < 0 Then
                            If currentOrderType = SAPbobsCOM.BoObjectTypes.oInvoices Then
                                ' Negative invoice, create credit note
                                currentOrderType = SAPbobsCOM.BoObjectTypes.oCreditNotes
                                createNegative = True
                                releaseBusinessObject(document)
                            ElseIf currentOrderType = SAPbobsCOM.BoObjectTypes.oPurchaseInvoices Then
                                ' Negative invoice, create credit note
                                currentOrderType = SAPbobsCOM.BoObjectTypes.oPurchaseCreditNotes
                                createNegative = True
                                releaseBusinessObject(document)
                            Else
                                Exit Do
                            End If
                        Else
                            Exit Do
                        End If

                    Loop

                    If Not isInTransaction Then com.StartTransaction()
                    returnCode = document.Add

                    If returnCode <> 0 Then Throw New Exception(CompanyLastErrorString)

                    returnValue += 1

                    Dim documentNumber As Integer = com.GetNewObjectKey
                    If Not successfulCreationQuery Is Nothing Then Run_Query(successfulCreationQuery, False)
                    If Not SuccessfulCreationOperation Is Nothing Then SuccessfulCreationOperation(currentDocumentNode.OuterXml, documentNumber)

                    If Not isInTransaction Then com.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)

                    releaseBusinessObject(document)
                    document = Nothing

                    XMLDocument.SelectSingleNode("/Documents").RemoveChild(currentDocumentNode)
                    If UpdatedXML IsNot Nothing Then UpdatedXML = XMLDocument.InnerXml
                Catch ex As Exception When IgnoreErrors
                    ' Only this document is skipped: its work is undone and it stays in the XML, and the run goes on with the next one
                    If Not FailedCreationOperation Is Nothing Then FailedCreationOperation(currentDocumentNode.OuterXml, ex.Message)
                    If Not isInTransaction Then If com.InTransaction Then com.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    releaseBusinessObject(document)
                    document = Nothing
                End Try
            Next
        Catch ex As Exception
            If Not FailedCreationOperation Is Nothing Then FailedCreationOperation(If(currentDocumentNode Is Nothing, XMLString, currentDocumentNode.OuterXml), ex.Message)
            If Not IgnoreErrors Then Throw ex
        Finally
            If Not isInTransaction Then If com.InTransaction Then com.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)

            releaseBusinessObject(document)
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Sends an internal message to the users specified in the collection.
    ''' </summary>
    ''' <param name="users">An array of User IDs (As a String) that should receive the message.</param>
    ''' <param name="messageSubject">The message subject. Cannot exceed 50 characters.</param>
    ''' <param name="messageContent">The message content.</param>
    Public Sub Message_Send(ByVal users() As Object, ByVal messageSubject As String, ByVal messageContent As String)
        ' Throw exception if the subject is over 50 characters
        If messageSubject.Length > 50 Then Throw New Exception(My.Resources.Resources.exMessageSubjectLengthOver50)

        Dim SBOMessageService As SAPbobsCOM.MessagesService = DirectCast(com.GetCompanyService.GetBusinessService(SAPbobsCOM.ServiceTypes.MessagesService), SAPbobsCOM.MessagesService)
        ' Create a message
        Dim SBOMessage As SAPbobsCOM.Message = DirectCast(SBOMessageService.GetDataInterface(SAPbobsCOM.MessagesServiceDataInterfaces.msdiMessage), SAPbobsCOM.Message)
        Try
            ' Add subject and content
            SBOMessage.Subject = messageSubject
            SBOMessage.Text = messageContent
            ' Add recipients
            Dim recipients As SAPbobsCOM.RecipientCollection = SBOMessage.RecipientCollection
            Dim i As Integer = 0
            For Each user As String In users
                recipients.Add()
                recipients.Item(i).UserCode = user
                recipients.Item(i).SendInternal = SAPbobsCOM.BoYesNoEnum.tYES
                i += 1
            Next
            ' Ready to send
            SBOMessageService.SendMessage(SBOMessage)
        Finally
            releaseBusinessObject(SBOMessage)
            releaseBusinessObject(SBOMessageService)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the LinkedObjectType for the specified ObjectType
    ''' </summary>
    ''' <param name="ObjectType">An SAP Business One Object Type</param>
    ''' <returns>The corresponding Linked Object Type</returns>
    Public Function ObjectType_to_LinkedObjectType(ByVal ObjectType As SAPbobsCOM.BoObjectTypes) As SAPbouiCOM.BoLinkedObject
        Select Case ObjectType
            Case SAPbobsCOM.BoObjectTypes.oInvoices ' 13
                Return SAPbouiCOM.BoLinkedObject.lf_Invoice
            Case SAPbobsCOM.BoObjectTypes.oCreditNotes ' 14
                Return SAPbouiCOM.BoLinkedObject.lf_InvoiceCreditMemo
            Case SAPbobsCOM.BoObjectTypes.oOrders ' 17
                Return SAPbouiCOM.BoLinkedObject.lf_Order
            Case SAPbobsCOM.BoObjectTypes.oPurchaseInvoices ' 18
                Return SAPbouiCOM.BoLinkedObject.lf_PurchaseInvoice
            Case SAPbobsCOM.BoObjectTypes.oPurchaseCreditNotes ' 19
                Return SAPbouiCOM.BoLinkedObject.lf_PurchaseInvoiceCreditMemo
            Case Else
                Throw New Exception("Unhandled Object Type")
        End Select
    End Function

    ''' <summary>
    ''' Closes an order in SAP Business One
    ''' </summary>
    ''' <param name="DocEntry">DocEntry for the order to close</param>
    Public Sub Order_Close(ByVal DocEntry As Integer)
        Dim salesOrder As SAPbobsCOM.Documents = Nothing
        Try
            salesOrder = DirectCast(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oOrders), SAPbobsCOM.Documents)
            If salesOrder.GetByKey(DocEntry) Then
                If salesOrder.DocumentStatus = SAPbobsCOM.BoStatus.bost_Open Then
                    If salesOrder.Close() <> 0 Then Throw New Exception(CompanyLastErrorString)
                Else
                    Throw New Exception(My.Resources.Resources.exCannotCloseNonOpenOrder)
                End If
            Else
                Throw New Exception(String.Format(My.Resources.Resources.exNonexistentDocument, DocEntry))
            End If
        Finally
            releaseBusinessObject(salesOrder)
        End Try
    End Sub

    ''' <summary>
    ''' Closes a Sales Order Line in SAP Business One
    ''' </summary>
    ''' <param name="DocEntry">DocEntry for the order in which to close a line</param>
    ''' <param name="LineNum">The line number to close</param>
    Public Sub Order_Close_Line(ByVal DocEntry As Integer, ByVal LineNum As Integer)
        Dim salesOrder As SAPbobsCOM.Documents = Nothing
        Dim addedComment As Boolean = False
        Try
            salesOrder = DirectCast(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oOrders), SAPbobsCOM.Documents)
            If salesOrder.GetByKey(DocEntry) Then
                Dim commentHolder As String = salesOrder.Comments
                If commentHolder <> "" Then addedComment = True
                addedComment = True

                ' Clear comments. If they are not empty, this can cause the document or the price to be changed, if pricelist is based on comments.
                If addedComment Then salesOrder.Comments = ""

                salesOrder.Lines.SetCurrentLine(LineNum)
                salesOrder.Lines.LineStatus = SAPbobsCOM.BoStatus.bost_Close
                ' Immediatly update using + as this will change document stock
                If salesOrder.Update() <> 0 Then Throw New Exception(CompanyLastErrorString)
                If addedComment Then
                    salesOrder.Comments = commentHolder
                    If salesOrder.Update() <> 0 Then Throw New Exception(CompanyLastErrorString)
                End If
            Else
                Throw New Exception(String.Format(My.Resources.Resources.exNonexistentDocument, DocEntry))
            End If
        Finally
            releaseBusinessObject(salesOrder)
        End Try
    End Sub

    ''' <summary>
    ''' Adds to the quantity on a Sales Order line
    ''' </summary>
    ''' <param name="docEntry">DocEntry for the order</param>
    ''' <param name="lineNum">The line number on the order</param>
    ''' <param name="quantityToAdd">The quantity to add</param>
    Public Sub Order_addLineQuantity(ByVal docEntry As Integer, ByVal lineNum As Integer, ByVal quantityToAdd As Double)
        Dim salesOrder As SAPbobsCOM.Documents = Nothing
        Dim addedComment As Boolean = False
        Try
            salesOrder = DirectCast(com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oOrders), SAPbobsCOM.Documents)
            If Not salesOrder.GetByKey(docEntry) Then Throw New Exception(String.Format(My.Resources.Resources.exNonexistentDocument, docEntry))

            salesOrder.Lines.SetCurrentLine(lineNum)
            With salesOrder.Lines
                .Quantity = .Quantity + quantityToAdd
            End With
            If salesOrder.Update() <> 0 Then Throw New Exception(CompanyLastErrorString)
        Finally
            releaseBusinessObject(salesOrder)
        End Try
    End Sub

End Module
