Imports System.IO
Imports IXLAREN
Imports DI = SAPbobsCOM

''' <summary>
''' Documents through the DI stand-in, as an add-on makes them: J28-J32 and J34 (the key look-ups of J27
''' are LookupTests'; its draft number is read here).
''' </summary>
Public Class DocumentTests
    ''' <summary>
    ''' Customer D-C and supplier D-S, items D-I1 and D-I2 ("D Item 2"), warehouses D-W1 and D-W2, user fields
    ''' on orders, invoices and drafts, a price of D-I2 in price list 1, order, draft and transfer
    ''' series that start far from the documents' keys (a DocNum is never taken for a DocEntry), and delivery
    ''' keys far from order keys.
    ''' </summary>
    Shared Sub New()
        ' Base data for every test in this class, inserted once before the first of them runs. It
        ' sets up the cards, items and warehouses, and the U_DNote and U_DLine user fields on the
        ' header and line tables of orders, drafts and invoices. It also sets a price of 20 for
        ' D-I2 in price list 1, which the UnitPrice query of the J28 xml reads back.
        TestData.Insert("Insert Into OCRD (CardCode, CardName) Values (N'D-C', N'D Customer'), (N'D-S', N'D Supplier')",
            "Insert Into OITM (ItemCode, ItemName) Values (N'D-I1', N'D Item 1'), (N'D-I2', N'D Item 2')",
            "Insert Into OWHS (WhsCode, WhsName) Values (N'D-W1', N'D Store 1'), (N'D-W2', N'D Store 2')",
            "Alter Table ORDR Add U_DNote nvarchar(20)", "Alter Table RDR1 Add U_DLine nvarchar(20)",
            "Alter Table ODRF Add U_DNote nvarchar(20)", "Alter Table DRF1 Add U_DLine nvarchar(20)",
            "Alter Table OINV Add U_DNote nvarchar(20)", "Alter Table INV1 Add U_DLine nvarchar(20)",
            "Insert Into ITM1 (ItemCode, PriceList, Price) Values (N'D-I2', 1, 20)")
        ' For each of the three object codes, a series row is inserted only when none exists, so a
        ' rerun does not add a second one. The NextNumber update is unconditional, so each run
        ' pushes the numbers a further 7000 ahead. This keeps DocNum far from DocEntry, which lets
        ' J31 and J32 assert that the two differ.
        For Each type In {17, 67, 112}
            TestData.Insert(String.Format("Insert Into NNM1 (ObjectCode, Series, NextNumber) Select N'{0}', 1, 1 Where Not Exists (Select 1 From NNM1 Where ObjectCode = N'{0}')", type),
                String.Format("Update NNM1 Set NextNumber = NextNumber + 7000 Where ObjectCode = N'{0}'", type))
        Next
        ' Per the summary, this moves delivery keys away from order keys. In J29, a BaseEntry that
        ' equals the order's key therefore cannot match the delivery's own key by chance. The
        ' AutoKey update is unconditional, like the NNM1 update.
        TestData.Insert("Insert Into ONNM (ObjectCode, AutoKey, DfltSeries) Select N'15', 1, 1 Where Not Exists (Select 1 From ONNM Where ObjectCode = N'15')",
            "Update ONNM Set AutoKey = AutoKey + 500 Where ObjectCode = N'15'")
    End Sub

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the connection is made before every test.
    ''' </summary>
    Public Sub New()
        TestData.Connect()
    End Sub

    ''' <summary>
    ''' Shared with ItemTests; the tests index its result by column position, in the order of the
    ''' Select list.
    ''' </summary>
    Private Shared Function Row(query As String) As Object()
        Return ItemTests.Row(query)
    End Function

    ''' <summary>
    ''' Shared with ItemTests; the tests check the text it returns with Assert.Contains, so each
    ''' failure is recognised by a fragment of its message.
    ''' </summary>
    Private Shared Function Fails(job As Action) As String
        Return ItemTests.Fails(job)
    End Function

    ''' <summary>An order of D-C through Order_Create: lines (item, quantity, unit price), returns its DocEntry.</summary>
    Private Shared Function NewOrder(ParamArray lines As Object()) As Integer
        ' The keys are the positions of each triple in the flat argument list, not line numbers. A
        ' SortedList keeps the lines in the order they were given: NewOrder("D-I1", 2, 10, "D-I2",
        ' 1, 4) gives keys 0 and 3.
        Dim rows As New SortedList
        ' The arguments are read as triples, so a count that is not a multiple of three would
        ' index past the end of the array.
        For i = 0 To lines.Length - 1 Step 3
            rows.Add(i, New Hashtable From {{"ItemCode", lines(i)}, {"Quantity", lines(i + 1)}, {"UnitPrice", lines(i + 2)}})
        Next
        ' The dates, the U_DNote value "ordered" and the comment "D order" are fixed because J29
        ' and J30 assert them back from the order's row.
        B1.Order_Create("D-C", #3/5/2024#, #3/9/2024#, rows, New Hashtable From {{"U_DNote", "ordered"}}, "D order")
        ' The key is read right after the add, before any other call could change the last created
        ' object's key.
        Return CInt(B1.com.GetNewObjectKey())
    End Function

    <Fact>
    Public Sub J28_documents_are_created_from_xml_with_queries_user_fields_and_credit_notes()
        ' created gathers the DocEntry of each document in the order the callback reports them;
        ' updated receives the xml that was not created.
        Dim created As New List(Of Integer), updated = ""
        ' The placeholders [[Document.CardCode]], [[Line.ItemCode]] and [[Line.WarehouseCode]] are
        ' filled from values read earlier in the same document. That is why ItemCode and
        ' WarehouseCode come before the UnitPrice query in the second line. The Invoice has a
        ' negative quantity, and the assertions below read it back from ORIN and RIN1.
        Dim count = B1.Create_Documents(
            <Documents>
                <Order><CardCode query="Select CardCode From OCRD Where CardName = N'D Customer'"/><DocType>17</DocType><DocDate>20240305</DocDate><DocDueDate>20240310</DocDueDate>
                    <Comments>from xml</Comments><NumAtCard>PO-7</NumAtCard><U_DNote>n1</U_DNote>
                    <Lines>
                        <Line><ItemCode>D-I1</ItemCode><Quantity>2</Quantity><UnitPrice>10</UnitPrice><DiscountPercent>50</DiscountPercent><WarehouseCode>D-W1</WarehouseCode><U_DLine>l1</U_DLine></Line>
                        <Line><ItemCode query="Select ItemCode From OITM Where ItemName = N'D Item 2' and N'[[Document.CardCode]]' = N'D-C'"/><Quantity>1</Quantity><WarehouseCode>D-W2</WarehouseCode><PriceAfterDiscount>8</PriceAfterDiscount>
                            <UnitPrice query="Select Price From ITM1 Where ItemCode = N'[[Line.ItemCode]]' and PriceList = 1 and N'[[Line.WarehouseCode]]' = N'D-W2'"/></Line>
                    </Lines></Order>
                <Invoice><CardCode>D-C</CardCode><DocType>13</DocType><NumAtCard query="Select CardCode From OCRD Where CardCode = N'[[Document.CardCode]]'"/>
                    <Lines><Line><ItemCode>D-I1</ItemCode><Quantity>-3</Quantity><UnitPrice>5</UnitPrice></Line></Lines></Invoice>
            </Documents>.ToString(), False, updated, Sub(xml, entry) created.Add(entry), Nothing, False, True)

        ' Both documents were created, so the count is 2.
        Assert.Equal(2, count)
        ' Each created document is taken out of the xml, so nothing is left once every document
        ' succeeds.
        Assert.Empty(XElement.Parse(updated).Elements())
        Assert.Equal(New Object() {"D-C", #3/5/2024#, #3/10/2024#, "from xml", "PO-7", "n1", 18D},
            Row("Select CardCode, DocDate, DocDueDate, Comments, NumAtCard, U_DNote, DocTotal From ORDR Where DocEntry = " & created(0)))
        Assert.Equal(New Object() {"D-I1", 2D, 10D, 50D, 5D, "D-W1", "l1", 2D, "O"},
            Row("Select ItemCode, Quantity, PriceBefDi, DiscPrcnt, Price, WhsCode, U_DLine, OpenQty, LineStatus From RDR1 Where LineNum = 0 and DocEntry = " & created(0)))
        ' The queried unit price of 20 with a price after discount of 8 gives a discount of (20 -
        ' 8) / 20 = 60%.
        Assert.Equal(New Object() {"D-I2", 8D, 20D, 60D}, Row("Select ItemCode, Price, PriceBefDi, DiscPrcnt From RDR1 Where LineNum = 1 and DocEntry = " & created(0)))
        ' The quantity of -3 is stored on the credit note as 3, and DocTotal is 3 × 5 = 15.
        Assert.Equal(New Object() {"D-C", 3D, 15D, ""}, Row("Select T0.CardCode, T1.Quantity, T0.DocTotal, T0.NumAtCard From ORIN T0 Inner Join RIN1 T1 on T1.DocEntry = T0.DocEntry Where T0.DocEntry = " & created(1)))
    End Sub

    <Fact>
    Public Sub J28_a_failing_document_stops_the_run_and_stays_in_the_xml()
        Dim failures As New List(Of String), updated = ""
        ' The middle order names an item that does not exist; the orders on either side of it are
        ' valid.
        Dim xml = <Documents>
                      <Order><CardCode>D-C</CardCode><DocType>17</DocType><Comments>D28 kept</Comments><Lines><Line><ItemCode>D-I1</ItemCode><Quantity>1</Quantity></Line></Lines></Order>
                      <Order><CardCode>D-C</CardCode><DocType>17</DocType><Lines><Line><ItemCode>D-NONE</ItemCode><Quantity>1</Quantity></Line></Lines></Order>
                      <Order><CardCode>D-C</CardCode><DocType>17</DocType><Comments>D28 after</Comments><Lines><Line><ItemCode>D-I1</ItemCode><Quantity>1</Quantity></Line></Lines></Order>
                  </Documents>.ToString()
        ' IgnoreErrors skips only the failing document; it stays in the xml.
        Assert.Equal(2, B1.Create_Documents(xml, True, updated, Nothing, Sub(node, message) failures.Add(message)))
        ' The failure handler is called once, with the message for the missing item only.
        Assert.Equal({"Item D-NONE does not exist"}, failures)
        ' Only the failed order is left in the updated xml.
        Assert.Equal(1, XElement.Parse(updated).Elements().Count())
        ' The first order was created, and so was the third, after the failure: with the flag set
        ' to True the run goes on.
        Assert.Equal(1, Row("Select Count(*) From ORDR Where Comments = N'D28 kept'")(0))
        Assert.Equal(1, Row("Select Count(*) From ORDR Where Comments = N'D28 after'")(0))
        ' Without the flag, the same xml fails with the item's message. The third order is given a
        ' new comment so that the next assertion can show it was never reached.
        Assert.Contains("Item D-NONE does not exist", Fails(Sub() B1.Create_Documents(xml.Replace("D28 after", "D28 stopped"))))
        Assert.Equal(0, Row("Select Count(*) From ORDR Where Comments = N'D28 stopped'")(0))

        ' An unknown card and a missing Quantity are each reported with a message naming the field
        ' that is wrong.
        Assert.Contains("Card D-NONE does not exist", Fails(Sub() B1.Create_Documents(xml.Replace("<CardCode>D-C</CardCode>", "<CardCode>D-NONE</CardCode>"))))
        Assert.Contains("Quantity", Fails(Sub() B1.Create_Documents(xml.Replace("<Quantity>1</Quantity>", ""))))
    End Sub

    <Fact>
    Public Sub J28_a_document_whose_callback_fails_is_undone_with_its_query()
        ' The element name SucessfulCreationQuery is kept as the code under test spells it. Its
        ' update of OCRD shows whether the query's change was undone along with the order.
        Dim xml = <Documents><Order><CardCode>D-C</CardCode><DocType>17</DocType><Comments>D28 undone</Comments>
                      <SucessfulCreationQuery>Update OCRD Set CardFName = N'D28 ran' Where CardCode = N'D-C'</SucessfulCreationQuery>
                      <Lines><Line><ItemCode>D-I1</ItemCode><Quantity>1</Quantity></Line></Lines></Order></Documents>
        ' The creation callback throws, and its message comes back through Fails.
        Assert.Contains("D28 refused", Fails(Sub() B1.Create_Documents(xml.ToString(), False, Nothing, Sub(node, entry) Throw New Exception("D28 refused"))))
        ' After the failure, neither the order, nor the query's change, nor an open transaction is
        ' left behind.
        Assert.False(B1.com.InTransaction)
        Assert.Equal(0, Row("Select Count(*) From ORDR Where Comments = N'D28 undone'")(0))
        Assert.Equal(0, Row("Select Count(*) From OCRD Where CardFName = N'D28 ran'")(0))
    End Sub

    <Fact>
    Public Sub J29_a_document_is_copied_on_its_base_lines_or_as_a_new_document()
        ' Two lines, 2 × 10 and 1 × 4, for a total of 24.
        Dim order = NewOrder("D-I1", 2, 10, "D-I2", 1, 4)
        Dim docNum = B1.Document_Get_Docnum(order, DI.BoObjectTypes.oOrders)
        ' True copies the document onto its base lines. The "Order {0}" format is filled with the
        ' order's DocNum and stored after a carriage return, in place of the order's own comments.
        Dim delivery = B1.Document_Copy_From_Other_Document(DI.BoObjectTypes.oOrders, order, DI.BoObjectTypes.oDeliveryNotes, #3/7/2024#, True, "Order {0}")
        Assert.Equal(New Object() {"D-C", #3/7/2024#, vbCr & "Order " & docNum, 24D}, Row("Select CardCode, DocDate, Comments, DocTotal From ODLN Where DocEntry = " & delivery))
        Assert.Equal(New Object() {"D-I2", 1D, 4D, 17, order, 1}, Row("Select ItemCode, Quantity, Price, BaseType, BaseEntry, BaseLine From DLN1 Where LineNum = 1 and DocEntry = " & delivery))
        Assert.Equal(New Object() {0D, "C", "C"}, Row("Select T1.OpenQty, T1.LineStatus, T0.DocStatus From ORDR T0 Inner Join RDR1 T1 on T1.DocEntry = T0.DocEntry Where T1.LineNum = 0 and T0.DocEntry = " & order))
        ' A second base copy of the now closed order fails, and the expected text is taken from
        ' the error it raises.
        Assert.Contains("-5002", Fails(Sub() B1.Document_Copy_From_Other_Document(DI.BoObjectTypes.oOrders, order, DI.BoObjectTypes.oDeliveryNotes, #3/8/2024#)))

        ' False builds a new document with no base links. It works even though the order is
        ' closed, and it keeps the order's comments.
        Dim invoice = B1.Document_Copy_From_Other_Document(DI.BoObjectTypes.oOrders, order, DI.BoObjectTypes.oInvoices, #3/8/2024#, False)
        Assert.Equal(New Object() {"D order", 24D}, Row("Select Comments, DocTotal From OINV Where DocEntry = " & invoice))
        ' A BaseType of -1 marks a line that has no base document.
        Assert.Equal(New Object() {"D-I1", 2D, 10D, -1}, Row("Select ItemCode, Quantity, Price, BaseType From INV1 Where LineNum = 0 and DocEntry = " & invoice))
        ' A key that was never created is named in the error.
        Assert.Contains("9999", Fails(Sub() B1.Document_Copy_From_Other_Document(DI.BoObjectTypes.oOrders, 9999, DI.BoObjectTypes.oInvoices, #3/8/2024#)))
    End Sub

    <Fact>
    Public Sub J29_a_copy_into_another_company_gives_that_companys_new_key()
        Dim order = NewOrder("D-I1", 3, 2)
        ' A second DI company from the settings' server and database; Connect returns 0 when it
        ' succeeds.
        Dim other As New DI.Company With {.Server = SqlServerStandIn.Settings.Server, .CompanyDB = SqlServerStandIn.Settings.CompanyDB, .UserName = SqlServerStandIn.Settings.UserName}
        Assert.Equal(0, other.Connect())
        Dim delivery = B1.Document_Copy_From_Other_Document(DI.BoObjectTypes.oOrders, order, DI.BoObjectTypes.oDeliveryNotes, #3/7/2024#, targetCompanyObject:=other)
        ' Delivery keys are kept far from order keys, so finding the order's key as BaseEntry
        ' under the returned key shows that key belongs to the delivery made through the other
        ' company.
        Assert.Equal(order, Row("Select BaseEntry From DLN1 Where DocEntry = " & delivery)(0))
        other.Disconnect()
    End Sub

    <Fact>
    Public Sub J30_sales_orders_are_created_changed_tagged_and_closed()
        ' DocTotal 25 = 2 × 10 + 5 × 1, over 2 lines.
        Dim order = NewOrder("D-I1", 2, 10, "D-I2", 5, 1)
        Dim docNum = B1.Document_Get_Docnum(order, DI.BoObjectTypes.oOrders)
        Assert.Equal(New Object() {"D-C", #3/5/2024#, #3/9/2024#, "D order", "ordered", 25D, 2}, Row("Select CardCode, DocDate, DocDueDate, Comments, U_DNote, DocTotal, " &
            "(Select Count(*) From RDR1 Where DocEntry = ORDR.DocEntry) From ORDR Where DocEntry = " & order))
        ' A customer that does not exist makes Order_Create fail with the error text checked here.
        Assert.Contains("-5002", Fails(Sub() B1.Order_Create("D-NONE", Now, Now, New SortedList From {{1, New Hashtable From {{"ItemCode", "D-I1"}}}})))

        Assert.Equal(5.0, B1.Order_getLineQuantity(order, 1))
        Assert.Contains("does not exist", Fails(Sub() B1.Order_getLineQuantity(order, 2)))
        B1.Order_addLineQuantity(order, 0, 3)
        Assert.Equal(New Object() {5D, 5D, 55D}, Row("Select T1.Quantity, T1.OpenQty, T0.DocTotal From ORDR T0 Inner Join RDR1 T1 on T1.DocEntry = T0.DocEntry Where T1.LineNum = 0 and T0.DocEntry = " & order))
        Assert.Contains("9999", Fails(Sub() B1.Order_addLineQuantity(9999, 0, 1)))

        ' Closing one line closes only that line: the document stays open and its comments are
        ' unchanged.
        B1.Order_Close_Line(order, 1)
        Assert.Equal(New Object() {"C", "D order", "O"}, Row("Select T1.LineStatus, T0.Comments, T0.DocStatus From ORDR T0 Inner Join RDR1 T1 on T1.DocEntry = T0.DocEntry Where T1.LineNum = 1 and T0.DocEntry = " & order))
        Assert.False(B1.Order_Is_Closed(order))

        B1.Order_Tag_Line_As_Unsuccessful_Close(order, 0)
        Assert.Equal(New Object() {docNum, order, 0, -1, -1}, Row("Select * From [@IXLAREN_TMP_ORDERS] Where source_de = " & order))

        B1.Order_Close(order)
        Assert.True(B1.Order_Is_Closed(order))
        Assert.Equal("C", Row("Select LineStatus From RDR1 Where LineNum = 0 and DocEntry = " & order)(0))
        Assert.Contains("Only open orders", Fails(Sub() B1.Order_Close(order)))
        Assert.Contains("9999", Fails(Sub() B1.Order_Close(9999)))
        Assert.Contains("9999", Fails(Sub() B1.Order_Is_Closed(9999)))
    End Sub

    <Fact>
    Public Sub J31_purchase_orders_close_drafts_become_documents_and_invoices_are_paid()
        Dim created As New List(Of Integer)
        Dim xml = <Documents><PO><CardCode>D-S</CardCode><DocType>22</DocType><Lines><Line><ItemCode>D-I1</ItemCode><Quantity>4</Quantity><UnitPrice>3</UnitPrice></Line></Lines></PO></Documents>
        ' created(0) is the purchase order, since the callback reports each new DocEntry in turn.
        B1.Create_Documents(xml.ToString(), False, Nothing, Sub(node, entry) created.Add(entry))
        B1.PurchaseOrder_Close(created(0))
        Assert.Equal("C", Row("Select DocStatus From OPOR Where DocEntry = " & created(0))(0))
        Assert.Contains("Only open orders", Fails(Sub() B1.PurchaseOrder_Close(created(0))))
        Assert.Contains("9999", Fails(Sub() B1.PurchaseOrder_Close(9999)))

        Dim drafts = <Documents>
                         <Invoice><CardCode>D-C</CardCode><DocType>13</DocType><U_DNote>drafted</U_DNote><Lines><Line><ItemCode>D-I2</ItemCode><Quantity>2</Quantity><UnitPrice>6</UnitPrice></Line></Lines></Invoice>
                         <Invoice><CardCode>D-C</CardCode><DocType>13</DocType><Lines><Line><ItemCode>D-I1</ItemCode><Quantity>1</Quantity></Line></Lines></Invoice>
                     </Documents>
        ' With drafts on, the two invoices go to ODRF and become created(1) and created(2).
        B1.Create_Documents(drafts.ToString(), False, Nothing, Sub(node, entry) created.Add(entry), createDraftDocuments:=True)
        ' ObjType holds the target type as text, "13", and the user field is kept on the draft.
        Assert.Equal(New Object() {"13", "drafted", B1.Draft_Get_DocNum(created(1))}, Row("Select ObjType, U_DNote, DocNum From ODRF Where DocEntry = " & created(1)))
        ' The series offset from the static constructor keeps a draft's DocNum different from its
        ' DocEntry.
        Assert.NotEqual(created(1), B1.Draft_Get_DocNum(created(1)))
        Assert.Contains("9999", Fails(Sub() B1.Draft_Get_DocNum(9999)))

        ' The new invoice's key is read back with GetNewObjectKey. DocTotal 12 = 2 × 6, the draft
        ' row is gone, and no transaction is left open.
        B1.Draft_SaveToDocument(created(1))
        Dim invoice = CInt(B1.com.GetNewObjectKey())
        Assert.Equal(New Object() {"D-C", 12D, "D-I2", 2D}, Row("Select T0.CardCode, T0.DocTotal, T1.ItemCode, T1.Quantity From OINV T0 Inner Join INV1 T1 on T1.DocEntry = T0.DocEntry Where T0.DocEntry = " & invoice))
        Assert.Equal(0, Row("Select Count(*) From ODRF Where DocEntry = " & created(1))(0))
        Assert.Contains("9999", Fails(Sub() B1.Draft_SaveToDocument(9999)))
        Assert.False(B1.com.InTransaction)

        ' Removing the draft deletes its lines. A second removal fails with a message that names
        ' the key.
        B1.Draft_Remove(created(2))
        Assert.Equal(0, Row("Select Count(*) From DRF1 Where DocEntry = " & created(2))(0))
        Assert.Contains(CStr(created(2)), Fails(Sub() B1.Draft_Remove(created(2))))

        Assert.False(B1.Invoice_Fully_Paid(invoice))
        ' PaidToDate is set straight to DocTotal 12 to stand for payment, and that is all it takes
        ' for the check to read as paid.
        TestData.Insert("Update OINV Set PaidToDate = 12 Where DocEntry = " & invoice)
        Assert.True(B1.Invoice_Fully_Paid(invoice))
        Assert.Contains("9999", Fails(Sub() B1.Invoice_Fully_Paid(9999)))
    End Sub

    <Fact>
    Public Sub J32_a_stock_transfer_takes_the_lines_of_an_order()
        Dim order = NewOrder("D-I1", 2, 10, "D-I2", 1, 4)
        ' The call returns the transfer's DocNum, and its DocEntry comes from GetNewObjectKey. The
        ' two differ because of the series offset.
        Dim docNum = B1.Stock_Transfer_Create_Based_On_Order("D-C", order, "D-W1", "D-W2")
        Dim transfer = CInt(B1.com.GetNewObjectKey())
        Assert.NotEqual(transfer, docNum)
        ' Filler holds the from-warehouse, and the comment names the order by its DocNum.
        Assert.Equal(New Object() {docNum, "D-C", "D-W1", "Based on Sales Order " & B1.Document_Get_Docnum(order, DI.BoObjectTypes.oOrders)},
            Row("Select DocNum, CardCode, Filler, Comments From OWTR Where DocEntry = " & transfer))
        Assert.Equal(New Object() {"D-I2", 1D, 4D, "D-W1", "D-W2"}, Row("Select ItemCode, Quantity, Price, FromWhsCod, WhsCode From WTR1 Where LineNum = 0 and DocEntry = " & transfer))
        Assert.Contains("9999", Fails(Sub() B1.Stock_Transfer_Create_Based_On_Order("D-C", 9999, "D-W1", "D-W2")))
        ' A target warehouse that does not exist fails with a message naming it, and no transfer
        ' line pointing at it is kept.
        Assert.Contains("D-NONE", Fails(Sub() B1.Stock_Transfer_Create_Based_On_Order("D-C", order, "D-W1", "D-NONE")))
        Assert.Equal(0, Row("Select Count(*) From WTR1 Where WhsCode = N'D-NONE'")(0))
    End Sub

    <Fact>
    Public Sub J34_bank_statement_lines_are_imported_in_one_transaction()
        TestData.Insert("Insert Into OACT (AcctCode, AcctName) Values (N'D34', N'D Bank')")
        Dim file = Path.Combine(Path.GetTempPath(), "d34.xml")
        Dim rows = <BOM><BO><OBNK>
                       <row><AcctCode>D34</AcctCode><Ref>R1</Ref><DueDate>20240305</DueDate><Memo>rent</Memo><DebAmount>12.5</DebAmount></row>
                       <row><AcctCode>D34</AcctCode><CredAmnt>7</CredAmnt></row>
                   </OBNK></BO></BOM>
        ' The file is saved to the temp folder because the import reads the rows from a path.
        rows.Save(file)
        B1.bankPages_importXMLfile(file)
        ' Sequence is numbered 1 and 2 in file order. DueDate is read as yyyyMMdd, and a missing
        ' DebAmount or CredAmnt is stored as 0.
        Assert.Equal(New Object() {1, "R1", #3/5/2024#, "rent", 12.5D, 0D, 2, 7D},
            Row("Select T0.Sequence, T0.Ref, T0.DueDate, T0.Memo, T0.DebAmount, T0.CredAmnt, T1.Sequence, T1.CredAmnt From OBNK T0 Inner Join OBNK T1 on T1.AcctCode = T0.AcctCode and T1.Sequence = 2 Where T0.AcctCode = N'D34' and T0.Sequence = 1"))

        ' Each loop adds one bad row: the first has no account, the second has an unknown one. The
        ' file is saved again with the two good rows still in it.
        For Each wrong In {<row><Ref>R9</Ref></row>, <row><AcctCode>D-NONE</AcctCode><Ref>R9</Ref></row>}
            rows...<OBNK>(0).Add(wrong)
            rows.Save(file)
            Assert.Contains(If(wrong.<AcctCode>.Any(), "D-NONE", "AcctCode"), Fails(Sub() B1.bankPages_importXMLfile(file)))
            ' The count stays at 2, not 4, so the good rows imported again in the failing run were
            ' rolled back with it.
            Assert.Equal(2, Row("Select Count(*) From OBNK Where AcctCode = N'D34'")(0))
            ' The bad row is removed so the next pass tests only its own fault.
            wrong.Remove()
        Next
        Assert.False(B1.com.InTransaction)
    End Sub
End Class
