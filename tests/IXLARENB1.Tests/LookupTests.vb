Imports IXLAREN

''' <summary>Lookups of codes, names and keys in the company database: J22, J23, J26, J27 and the SQL reads of J11, J15, J17, J21.</summary>
Public Class LookupTests
    ''' <summary>
    ''' Runs job, requires it to throw, and returns the message so the caller can check the value it
    ''' names.
    ''' </summary>
    Private Shared Function Fails(job As Action) As String
        Return Assert.ThrowsAny(Of Exception)(job).Message
    End Function

    <Fact>
    Public Sub J22_names_give_their_codes()
        ' The seeded codes are item group 2201, card group 2202, manufacturer 2203, education type
        ' 2204 and card 2205. Of the card methods, "Q22 Credit" is both code 1 on card 2205 and
        ' code 2 on card 0, and "Q22 Debit" is code 3 on card 0 only.
        TestData.Insert("Insert Into OITB (ItmsGrpCod, ItmsGrpNam) Values (2201, N'Q22 Raw')", "Insert Into OCRG (GroupCode, GroupName) Values (2202, N'Q22 Retail')", "Insert Into OMRC (FirmCode, FirmName) Values (2203, N'Q22 Acme')",
            "Insert Into OHED (edType, name) Values (2204, N'Q22 School')", "Insert Into OCRC (CreditCard, CardName) Values (2205, N'Q22 Visa')",
            "Insert Into OCRP (CreditCard, CrTypeCode, CrTypeName) Values (2205, 1, N'Q22 Credit'), (0, 2, N'Q22 Credit'), (0, 3, N'Q22 Debit')")
        TestData.Connect()
        ' The argument may be a group name or its number as text; both resolve to 2201. An unknown
        ' name or an unknown number throws naming the input.
        Assert.Equal(2201, B1.itemGroup_getCodeFromNameOrCode("Q22 Raw"))
        Assert.Equal(2201, B1.itemGroup_getCodeFromNameOrCode("2201"))
        Assert.Contains("Q22 None", Fails(Sub() B1.itemGroup_getCodeFromNameOrCode("Q22 None")))
        Assert.Contains("2299", Fails(Sub() B1.itemGroup_getCodeFromNameOrCode("2299")))
        ' Card groups accept a name or a number the same way. Manufacturers are resolved by name
        ' here, and an unknown name throws.
        Assert.Equal(2202, B1.cardGroup_getCodeFromNameOrCode("Q22 Retail"))
        Assert.Equal(2202, B1.cardGroup_getCodeFromNameOrCode("2202"))
        Assert.Equal(2203, B1.firm_getCodeFromNameOrCode("Q22 Acme"))
        Assert.Contains("Q22 None", Fails(Sub() B1.firm_getCodeFromNameOrCode("Q22 None")))
        TestData.BothPaths(
            Sub()
                ' Education types and credit cards are found by name, and an unknown name throws
                ' naming it.
                Assert.Equal(2204, B1.educationType_getCode("Q22 School"))
                Assert.Contains("Q22 None", Fails(Sub() B1.educationType_getCode("Q22 None")))
                Assert.Equal(2205, B1.creditCard_getCodeFromName("Q22 Visa"))
                Assert.Contains("Q22 None", Fails(Sub() B1.creditCard_getCodeFromName("Q22 None")))
                ' "Q22 Credit" gives 1, the row on card 2205, not the card 0 row with code 2. "Q22
                ' Debit", present only on card 0, is still found as 3.
                Assert.Equal(1, B1.creditCardMethod_getCodeFromName(2205, "Q22 Credit"))
                Assert.Equal(3, B1.creditCardMethod_getCodeFromName(2205, "Q22 Debit"))
                Assert.Contains("Q22 None", Fails(Sub() B1.creditCardMethod_getCodeFromName(2205, "Q22 None")))
            End Sub)
    End Sub

    <Fact>
    Public Sub J23_small_lookups_read_their_rows()
        ' Seeds one warehouse, one bank, one user, one user table and one user field on OITM.
        TestData.Insert("Insert Into OWHS (WhsCode, WhsName) Values (N'Q23W', N'Q23 Store')", "Insert Into ODSC (AbsEntry, BankCode) Values (2301, N'Q23B')",
            "Insert Into OUSR (USERID, USER_CODE, U_NAME, SUPERUSER) Values (2301, N'q23user', N'Q23 Name', 'N')",
            "Insert Into OUTB (TableName, Descr) Values (N'Q23T', N'Q23 Table')", "Insert Into CUFD (TableID, FieldID, AliasID, Descr) Values (N'OITM', 2301, N'Q23Color', N'Q23 Colour')")
        TestData.BothPaths(
            Sub()
                ' For an unknown warehouse, exists() is False while getName() throws naming the
                ' code.
                Assert.True(B1.warehouse("Q23W").exists())
                Assert.False(B1.warehouse("Q23X").exists())
                Assert.Equal("Q23 Store", B1.warehouse("Q23W").getName())
                Assert.Contains("Q23X", Fails(Sub() B1.warehouse("Q23X").getName()))
                ' getUdf reads any column by name, including a plain column such as WhsName.
                Assert.Equal("Q23 Store", B1.warehouse("Q23W").getUdf("WhsName"))
                Assert.Equal("Q23 Store", B1.WareHouse_Get_Name("Q23W"))
                Assert.Contains("Q23X", Fails(Sub() B1.WareHouse_Get_Name("Q23X")))
                Assert.True(B1.WareHouse_Exists("Q23W"))
                Assert.False(B1.WareHouse_Exists("Q23X"))
                ' Looking a user up by code yields key 2301, its USERID. By an unknown number,
                ' getUdf gives ""; by an unknown code, it throws naming the code.
                Assert.Equal(2301, B1.user("q23user").key)
                Assert.Equal("Q23 Name", B1.user(2301).getUdf("U_NAME"))
                Assert.Equal("", B1.user(2399).getUdf("U_NAME"))
                Assert.Contains("q23none", Fails(Sub() B1.user("q23none").getUdf("U_NAME")))
                Assert.True(B1.bank("Q23B").exists())
                Assert.False(B1.bank("Q23X").exists())
                ' Both field lookups take the alias with its "U_" prefix, while CUFD stores
                ' "Q23Color". An unknown alias gives Nothing from userFieldGetDescription.
                Assert.Equal("Q23 Colour", B1.udf_get_description("OITM", "U_Q23Color"))
                Assert.Equal("Q23 Colour", B1.userFieldGetDescription("OITM", "U_Q23Color"))
                Assert.Null(B1.userFieldGetDescription("OITM", "U_Q23None"))
                ' The table is looked up with its "@" prefix, while OUTB stores "Q23T". An unknown
                ' table gives Nothing.
                Assert.Equal("Q23 Table", B1.userTable_GetDescription("@Q23T"))
                Assert.Null(B1.userTable_GetDescription("@Q23X"))
                Assert.Equal("Q23 Table", B1.User_Table_Get_Description("@Q23T"))
                ' With no OADP row, the attachment path reads as an empty string.
                Assert.Equal("", B1.Company_Get_Attachment_Path(B1.com))
            End Sub)
        ' This call sits outside the block above and writes the one OADP row.
        TestData.Insert("Insert Into OADP (AttachPath) Values (N'/q23/att/  ')")
        ' Company_Get_Attachment_Path trims the trailing spaces, while getAttachedmentPath returns
        ' the stored text unchanged.
        Assert.Equal("/q23/att/", B1.Company_Get_Attachment_Path(B1.com))
        Assert.Equal("/q23/att/  ", B1.getAttachedmentPath())
        ' Removing the row leaves OADP empty, as this test found it.
        TestData.Insert("Delete From OADP")
    End Sub

    <Fact>
    Public Sub J26_journal_entries_are_found_by_number_and_reference()
        ' Three entries are seeded. Ref1 "Q26B" is used by 2602 on 5 Jan and by 2603 on 6 Jan, and
        ' 2603 has a NULL TransCode.
        TestData.Insert("Insert Into OJDT (TransId, Number, Ref1, RefDate, TransCode) Values (2601, 26001, N'Q26A', '20240105', 'T1'), " &
            "(2602, 26002, N'Q26B', '20240105', 'T2'), (2603, 26003, N'Q26B', '20240106', NULL)")
        TestData.BothPaths(
            Sub()
                Assert.Equal("Q26A", B1.JournalEntry_Get_Reference1_By_Number(26001))
                ' An unknown number gives Nothing rather than an error.
                Assert.Null(B1.JournalEntry_Get_Reference1_By_Number(26099))
            End Sub)
        ' TransId 2601 maps to Number 26001, and an unknown TransId throws naming it.
        Assert.Equal(26001, B1.JournalEntry_GetNumber(2601))
        Assert.Contains("2699", Fails(Sub() B1.JournalEntry_GetNumber(2699)))
        Assert.Equal(2601, B1.JournalEntry_Get_By_Reference1("Q26A"))
        ' The reference must match exactly one entry. Two matches throw listing both TransIds, and
        ' none throws "No Journal".
        Assert.Contains("2602,2603", Fails(Sub() B1.JournalEntry_Get_By_Reference1("Q26B")))
        Assert.Contains("No Journal", Fails(Sub() B1.JournalEntry_Get_By_Reference1("Q26X")))
        ' A date narrows "Q26B" to 2603, the 6 Jan entry. With 7 Jan nothing matches and the call
        ' throws.
        Assert.Equal(2603, B1.JournalEntry_Get_By_Reference1("Q26B", #1/6/2024#))
        Assert.Contains("No Journal", Fails(Sub() B1.JournalEntry_Get_By_Reference1("Q26B", #1/7/2024#)))
        Assert.Equal("T2", B1.JournalEntry_Get_TransCode_By_Number(26002))
        ' A NULL TransCode reads as "". Unknown keys throw on both the by-number and the
        ' by-TransId paths.
        Assert.Equal("", B1.JournalEntry_Get_TransCode_By_TransId(2603))
        Assert.Contains("26099", Fails(Sub() B1.JournalEntry_Get_TransCode_By_Number(26099)))
        Assert.Contains("2699", Fails(Sub() B1.JournalEntry_Get_TransCode_By_TransId(2699)))
    End Sub

    <Fact>
    Public Sub J27_document_keys_are_looked_up()
        TestData.Insert("Insert Into ORDR (DocEntry, DocNum, DocCur) Values (2701, 27001, N'EUR')",
            "Insert Into OCRD (CardCode, CardName, Currency) Values (N'Q27U', N'Q27 Dollars', N'USD')", "Insert Into OITM (ItemCode, ItemName) Values (N'Q27I', N'Q27 Item')")
        TestData.BothPaths(
            Sub()
                ' The key comes back as text. For orders, DocNum 27001 maps to DocEntry "2701",
                ' and an unknown DocNum gives Nothing. For journal entries the number given comes
                ' back unchanged as "27001".
                Assert.Equal("2701", B1.GetObjectKey(SAPbobsCOM.BoObjectTypes.oOrders, 27001))
                Assert.Null(B1.GetObjectKey(SAPbobsCOM.BoObjectTypes.oOrders, 27099))
                Assert.Equal("27001", B1.GetObjectKey(SAPbobsCOM.BoObjectTypes.oJournalEntries, 27001))
            End Sub)
        ' The object type can be given either as a BoObjectTypes value or as the table name.
        Assert.Equal(27001, B1.Document_Get_Docnum(2701, SAPbobsCOM.BoObjectTypes.oOrders))
        Assert.Equal(27001, B1.Document_Get_Docnum(2701, "ORDR"))
        Assert.Contains("2799", Fails(Sub() B1.Document_Get_Docnum(2799, "ORDR")))
        ' These two calls map DocNum to DocEntry with their arguments in opposite order, and both
        ' throw on an unknown number.
        Assert.Equal(2701, B1.Document_Get_DocEntry(27001, "ORDR"))
        Assert.Contains("27099", Fails(Sub() B1.Document_Get_DocEntry(27099, "ORDR")))
        Assert.Equal(2701, B1.BusinessObject_Get_DocEntry("ORDR", 27001))
        Assert.Contains("27099", Fails(Sub() B1.BusinessObject_Get_DocEntry("ORDR", 27099)))
        ' The currency is read from the document's DocCur, and an unknown DocEntry throws.
        Assert.Equal("EUR", B1.Document_Get_Currency(2701, "ORDR"))
        Assert.Contains("2799", Fails(Sub() B1.Document_Get_Currency(2799, "ORDR")))
        ' Lines are passed as a SortedList of line number to a Hashtable of field values. The new
        ' order's key comes from GetNewObjectKey, and its currency is the card's USD.
        B1.Order_Create("Q27U", Today, Today, New SortedList From {{1, New Hashtable From {{"ItemCode", "Q27I"}, {"Quantity", 1}}}})
        Assert.Equal("USD", B1.Document_Get_Currency(B1.com.GetNewObjectKey(), "ORDR"))
    End Sub

    <Fact>
    Public Sub J11_item_reads_through_sql()
        ' Q11A has stock, a production tree 'P', manufacturer 7, property 3, a list 1 price, a
        ' last purchase price in USD, and a batch. Q11F is frozen 1–31 Jan 2024. Q11F and Q11B
        ' share barcode "Q11-DUP".
        TestData.Insert("Insert Into OITM (ItemCode, ItemName, FrgnName, ItmsGrpCod, CodeBars, OnHand, TreeType, InvntItem, FirmCode, DocEntry, QryGroup3, " &
            "FrozenFor, ValidFor, LastPurPrc, LastPurCur) Values (N'Q11A', N'Q11 Bolt', N'Q11 Schraube', 11, N'Q11-BAR', 5, 'P', 'Y', 7, 1101, 'Y', 'N', 'N', 2.5, N'USD')",
            "Insert Into OITM (ItemCode, ItemName, CodeBars, FrozenFor, ValidFor, FrozenFrom, FrozenTo) Values (N'Q11F', N'Q11 Frozen', N'Q11-DUP', 'Y', 'N', '20240101', '20240131')",
            "Insert Into OITM (ItemCode, ItemName, CodeBars) Values (N'Q11B', N'Q11 Nut', N'Q11-DUP')",
            "Insert Into OITW (ItemCode, WhsCode, RevenuesAc) Values (N'Q11A', N'01', N'Q11REV')", "Insert Into OITG (ItmsTypCod, ItmsGrpNam) Values (3, N'Q11 Heavy')",
            "Insert Into ITM1 (ItemCode, PriceList, Price, Currency) Values (N'Q11A', 1, 12.5, N'EUR')", "Insert Into OBTN (AbsEntry, ItemCode, SysNumber, DistNumber) Values (1101, N'Q11A', 1, N'Q11LOT')")
        TestData.BothPaths(
            Sub()
                ' DocEntry 1101 maps back to its item code.
                Assert.Equal("Q11A", B1.Item_Get_ItemCode(1101))
                Assert.Equal("Q11 Bolt", B1.Item_Get_Name("Q11A"))
                Assert.Contains("Q11X", Fails(Sub() B1.Item_Get_Name("Q11X")))
                Assert.Equal("Q11REV", B1.Item_Get_WareHouse_RevenuesAc("Q11A", "01"))
                Dim bolt = B1.item("Q11A")
                Assert.True(bolt.exists())
                Assert.False(B1.item("Q11X").exists())
                ' For an unknown item, exists() is False, but isInventory throws naming the code.
                Assert.Contains("Q11X", Fails(Sub() B1.item("Q11X").isInventory()))
                Assert.True(bolt.isInventory())
                Assert.True(bolt.isInventoryManagaed())
                ' Q11A is not frozen, so it is active. Q11F is frozen 1–31 Jan, so it is inactive
                ' on 15 Jan and active again on 1 Feb.
                Assert.True(bolt.isActive(#6/1/2024#))
                Assert.False(B1.item("Q11F").isActive(#1/15/2024#))
                Assert.True(B1.item("Q11F").isActive(#2/1/2024#))
                Assert.Equal("Q11-BAR", bolt.getBarcode())
                Assert.Equal(5.0, bolt.getOnHand())
                Assert.Equal("Q11 Bolt", bolt.getName())
                Assert.Equal("Q11 Schraube", bolt.getForeignName())
                Assert.Equal(11, bolt.getGroupCode())
                Assert.Equal(7, bolt.getManufacturer())
                ' getProperty(n) reads QryGroup n, so 3 is 'Y' and 4 is not set.
                Assert.True(bolt.getProperty(3))
                Assert.False(bolt.getProperty(4))
                Assert.Equal("Q11 Schraube", bolt.getUdf("FrgnName"))
                ' getPrice(1) reads ITM1 list 1, giving 12.5. getPrice(-1) gives the last purchase
                ' price, with LastPurCur "USD". List 9 has no row and throws naming 9.
                Assert.Equal(12.5, bolt.getPrice(1).sum)
                Assert.Equal("USD", bolt.getPrice(-1).currency)
                Assert.Contains("9", Fails(Sub() bolt.getPrice(9)))
                ' The field value must match exactly one item. The shared barcode "Q11-DUP" throws
                ' naming the value, and so does a name that matches nothing.
                Assert.Equal("Q11F", B1.items.getItemCodeByOtherField("ItemName", "Q11 Frozen"))
                Assert.Contains("Q11-DUP", Fails(Sub() B1.items.getItemCodeByOtherField("CodeBars", "Q11-DUP")))
                Assert.Contains("Q11 None", Fails(Sub() B1.items.getItemCodeByOtherField("ItemName", "Q11 None")))
                ' Item property 3's name is read from OITG.
                Assert.Equal("Q11 Heavy", B1.itemProperty(3).getName())
            End Sub)
        TestData.Connect()
        ' Batch Q11LOT exists for Q11A in OBTN; an unknown batch name gives False.
        Assert.True(B1.item_batchExists("Q11A", "Q11LOT"))
        Assert.False(B1.item_batchExists("Q11A", "Q11NONE"))
        ' Unlike Item_Get_Code_By_CodeBars2, which gives "", this lookup throws on an unknown
        ' barcode.
        Assert.Equal("Q11A", B1.Item_Get_Code_By_CodeBars("Q11-BAR"))
        Assert.Contains("Q11-X", Fails(Sub() B1.Item_Get_Code_By_CodeBars("Q11-X")))
        Assert.Equal("Q11 Heavy", B1.Item_Get_Property_Name(3))
        ' No OITG row exists for property 64 here, so the call throws naming it.
        Assert.Contains("64", Fails(Sub() B1.Item_Get_Property_Name(64)))
        ' TreeType 'P' maps to iProductionTree, and an unknown code throws.
        Assert.Equal(SAPbobsCOM.BoItemTreeTypes.iProductionTree, B1.Item_Get_TreeType("Q11A"))
        Assert.Contains("Q11X", Fails(Sub() B1.Item_Get_TreeType("Q11X")))
    End Sub

    <Fact>
    Public Sub J15_item_stock_is_summed_from_movements()
        ' OIVL holds +10 on 5 Jan and −3 on 1 Feb. OINM holds +10 in 01 on 5 Jan, +4 in 02 on 10
        ' Jan, and −3 in 01 on 1 Feb. Batch Q15LOT gets 6 on log 1501 and 2 on log 1502.
        TestData.Insert("Insert Into OITM (ItemCode, ItemName, OnHand) Values (N'Q15A', N'Q15 Part', 10), (N'Q15K', N'Q15 Kit', 0), (N'Q15T', N'Q15 Tree', 0), (N'Q15B', N'Q15 Bolt', 12), (N'Q15N', N'Q15 Nut', 40)",
            "Insert Into OIVL (TransSeq, ItemCode, DocDate, InQty, OutQty) Values (1501, N'Q15A', '20240105', 10, 0), (1502, N'Q15A', '20240201', 0, 3)",
            "Insert Into OINM (TransNum, ItemCode, DocDate, InQty, OutQty, Warehouse, CreatedBy, DocLineNum, TransType) Values " &
                "(1501, N'Q15A', '20240105', 10, 0, N'01', 1501, 0, 20), (1502, N'Q15A', '20240110', 4, 0, N'02', 1502, 0, 20), (1503, N'Q15A', '20240201', 0, 3, N'01', 1503, 0, 15)",
            "Insert Into OBTN (AbsEntry, ItemCode, SysNumber, DistNumber) Values (1501, N'Q15A', 1, N'Q15LOT')",
            "Insert Into OITL (LogEntry, ItemCode, DocEntry, DocLine, DocType, DocDate) Values (1501, N'Q15A', 1501, 0, 20, '20240105'), (1502, N'Q15A', 1502, 0, 20, '20240110')",
            "Insert Into ITL1 (LogEntry, ItemCode, SysNumber, Quantity) Values (1501, N'Q15A', 1, 6), (1502, N'Q15A', 1, 2)",
            "Insert Into ITT1 (Father, ChildNum, Code, Quantity) Values (N'Q15K', 0, N'Q15A', 2), (N'Q15T', 0, N'Q15B', 2), (N'Q15T', 1, N'Q15N', 4)",
            "Insert Into OINV (DocEntry, DocNum, CardCode, DocDate) Values (1501, 1501, N'Q15C', '20240110')", "Insert Into INV1 (DocEntry, LineNum, ItemCode, Quantity) Values (1501, 0, N'Q15A', 10)",
            "Insert Into ORIN (DocEntry, DocNum, CardCode, DocDate) Values (1501, 1501, N'Q15C', '20240115')", "Insert Into RIN1 (DocEntry, LineNum, ItemCode, Quantity) Values (1501, 0, N'Q15A', 3)")
        TestData.BothPaths(
            Sub()
                ' To 31 Jan the total is 10, and from 1 Feb it is 10 − 3 = 7. The total follows
                ' OIVL, since summing OINM would give 11. Warehouse 01 gives 10 − 3 = 7. The batch
                ' across all warehouses gives 6 + 2 = 8. In 02 only log 1502 counts, through its
                ' OINM line (1502, 0, 20), giving 2.
                Assert.Equal(10.0, B1.Item_Get_OnHand_Quantity("Q15A", #1/31/2024#))
                Assert.Equal(7.0, B1.Item_Get_OnHand_Quantity("Q15A", #2/1/2024#))
                Assert.Equal(7.0, B1.Item_Get_OnHand_Quantity("Q15A", #2/1/2024#, "01"))
                Assert.Equal(8.0, B1.Item_Get_OnHand_Quantity("Q15A", #2/1/2024#, "", "Q15LOT"))
                Assert.Equal(2.0, B1.Item_Get_OnHand_Quantity("Q15A", #2/1/2024#, "02", "Q15LOT"))
                ' getOnHand reads OITM.OnHand (10), not the movements.
                Assert.Equal(10.0, B1.item("Q15A").getOnHand())
                ' An unknown item has a quantity of 0 rather than throwing.
                Assert.Equal(0.0, B1.Item_Get_OnHand_Quantity("Q15X", #2/1/2024#))
            End Sub)
        ' The result is 10 Jan, the later of the two OINM receipts. An unknown item gives
        ' Date.MinValue.
        Assert.Equal(#1/10/2024#, B1.Item_Get_Arrival_Date("Q15A"))
        Assert.Equal(Date.MinValue, B1.Item_Get_Arrival_Date("Q15X"))
        ' In January the invoice's 10 minus the credit memo's 3 (dated 15 Jan) gives 7. Up to 12
        ' Jan only the invoice counts, giving 10.
        Assert.Equal(7.0, B1.Item_Get_Quantity_Invoiced("Q15A", "Q15C", #1/1/2024#, #1/31/2024#))
        Assert.Equal(10.0, B1.Item_Get_Quantity_Invoiced("Q15A", "Q15C", #1/1/2024#, #1/12/2024#))
        ' Each kit takes 2 of Q15A, with 10 on hand, so 5 kits need 10 and pass, while 6 kits need
        ' 12 and fail. For Q15T, 6 trees need 12 of 12 bolts and 24 of 40 nuts, so they pass.
        Assert.True(B1.Item_Has_Sufficient_Quantity_For_Production_Order("Q15K", 5))
        Assert.False(B1.Item_Has_Sufficient_Quantity_For_Production_Order("Q15K", 6))
        ' 8 kits need 16 bolts of 12 on hand; the nuts' spare must not hide that.
        Assert.True(B1.Item_Has_Sufficient_Quantity_For_Production_Order("Q15T", 6))
        Assert.False(B1.Item_Has_Sufficient_Quantity_For_Production_Order("Q15T", 8))
    End Sub

    <Fact>
    Public Sub J17_business_partner_reads_through_sql()
        ' Q17A's name and foreign name have trailing spaces, and Q17A has properties 2 and 12 and
        ' DscntObjct 8. Q17B and Q17C share the e-mail "q17@twin".
        TestData.Insert("Insert Into OCRD (CardCode, CardName, CardFName, E_Mail, Currency, FatherCard, DscntObjct, QryGroup2, QryGroup12) Values " &
            "(N'Q17A', N'Q17 Shop ', N'Q17 Laden ', N'q17@shop', N'EUR', N'Q17P', 8, 'Y', 'Y'), (N'Q17B', N'Q17 Twin', NULL, N'q17@twin', NULL, NULL, NULL, 'N', 'N'), " &
            "(N'Q17C', N'Q17 Twin', NULL, N'q17@twin', NULL, NULL, NULL, 'N', 'N')",
            "Insert Into OCPR (CntctCode, CardCode, Cellolar) Values (1701, N'Q17A', N'555-17')", "Insert Into OCQG (GroupCode, GroupName) Values (2, N'Q17 Wholesale')")
        TestData.BothPaths(
            Sub()
                Assert.Equal("Q17A", B1.Card_Get_Code_By_email("q17@shop"))
                ' A shared address makes the single-code lookup throw, an unknown address throws
                ' naming it, and the plural form returns both codes.
                Assert.Contains("2", Fails(Sub() B1.Card_Get_Code_By_email("q17@twin")))
                Assert.Contains("q17@none", Fails(Sub() B1.Card_Get_Code_By_email("q17@none")))
                Assert.Equal(2, B1.Card_Get_Codes_By_email("q17@twin").Length)
                ' The contact is found by its cellular number. When no number matches, the result
                ' is −1 instead of an error.
                Assert.Equal(1701, B1.Card_Get_ContactCode_By_Cellular_Number("Q17A", "555-17"))
                Assert.Equal(-1, B1.Card_Get_ContactCode_By_Cellular_Number("Q17A", "555-00"))
                Dim shop = B1.card("Q17A")
                Assert.True(shop.exists())
                Assert.False(B1.card("Q17X").exists())
                ' property(n) reads QryGroup n, and 12 works as well as 2.
                Assert.True(shop.property(2))
                Assert.True(shop.property(12))
                Assert.False(shop.property(3))
                ' getFieldValue trims "Q17 Laden " to "Q17 Laden", while getName keeps the
                ' trailing space. For an unknown card, both give "".
                Assert.Equal("Q17 Laden", shop.getFieldValue("CardFName"))
                Assert.Equal("", B1.card("Q17X").getFieldValue("CardFName"))
                Assert.Equal("EUR", shop.getCurrency())
                Assert.Equal("Q17P", shop.getFatherBpCode())
                Assert.Equal("Q17 Shop ", shop.getName())
                Assert.Equal("", B1.card("Q17X").getName())
                Assert.Equal("Q17A", B1.cards.getCardCodeByOtherField("E_Mail", "q17@shop"))
                ' The third argument is returned when nothing matches, but a value shared by two
                ' cards still throws.
                Assert.Equal("Q17D", B1.cards.getCardCodeByOtherField("E_Mail", "q17@none", "Q17D"))
                Assert.Contains("q17@twin", Fails(Sub() B1.cards.getCardCodeByOtherField("E_Mail", "q17@twin", "Q17D")))
                ' The name of business partner property 2 is read from OCQG.
                Assert.Equal("Q17 Wholesale", B1.bpProperty(2).getName())
            End Sub)
        Assert.Equal("Q17A", B1.Card_Get_Code_By_UDF("E_Mail", "q17@shop"))
        Assert.Contains("q17@none", Fails(Sub() B1.Card_Get_Code_By_UDF("E_Mail", "q17@none")))
        ' Card_Get_Name_SQL trims to "Q17 Shop", while Card_Get_ForeignName_SQL keeps its trailing
        ' space. Both throw on an unknown code.
        Assert.Equal("Q17 Shop", B1.Card_Get_Name_SQL("Q17A"))
        Assert.Contains("Q17X", Fails(Sub() B1.Card_Get_Name_SQL("Q17X")))
        Assert.Equal("Q17 Laden ", B1.Card_Get_ForeignName_SQL("Q17A"))
        Assert.Contains("Q17X", Fails(Sub() B1.Card_Get_ForeignName_SQL("Q17X")))
        ' Any OCRD column can be read, and the value comes back as text, so 8 becomes "8". An
        ' unknown card throws.
        Assert.Equal("8", B1.Card_Get_Unexposed_Property("Q17A", "DscntObjct"))
        Assert.Contains("Q17X", Fails(Sub() B1.Card_Get_Unexposed_Property("Q17X", "DscntObjct")))
    End Sub

    <Fact>
    Public Sub J21_alternate_catalog_numbers_are_read()
        ' One item and card pair is given two substitutes.
        TestData.Insert("Insert Into OSCN (ItemCode, CardCode, Substitute) Values (N'Q21I', N'Q21C', N'Q21-A'), (N'Q21I', N'Q21C', N'Q21-B')")
        TestData.BothPaths(
            Sub()
                ' exists() with no argument checks for any substitute; exists with an argument
                ' checks for that one. The order of the substitutes is not fixed, so the list is
                ' sorted and the first one is only checked by prefix.
                Dim numbers = B1.alternateCatNum("Q21I", "Q21C")
                Assert.True(numbers.exists())
                Assert.True(numbers.exists("Q21-B"))
                Assert.False(numbers.exists("Q21-X"))
                Assert.Equal(2, numbers.getSubstitutesCount())
                Assert.Equal({"Q21-A", "Q21-B"}, numbers.getSubstitutes().OrderBy(Function(s) s))
                Assert.StartsWith("Q21-", numbers.getFirstSubstitute())
                ' An unknown card gives no substitutes, an empty list, and Nothing as the first.
                Dim none = B1.alternateCatNum("Q21I", "Q21X")
                Assert.False(none.exists())
                Assert.Empty(none.getSubstitutes())
                Assert.Null(none.getFirstSubstitute())
            End Sub)
    End Sub
End Class
