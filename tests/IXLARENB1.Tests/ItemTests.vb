Imports IXLAREN

''' <summary>
''' Items through the DI stand-in's business objects, as an add-on works with them: J11 (DI reads), J12, J13,
''' J14 and J16. The Recordset reads of J11 and J15 are LookupTests'.
''' </summary>
Public Class ItemTests
    ''' <summary>
    ''' Runs job, requires it to throw an exception of any type, and returns the message so the
    ''' caller can check which code, key or error number it names. If job does not throw, the test
    ''' fails here.
    ''' </summary>
    Friend Shared Function Fails(job As Action) As String
        Return Assert.ThrowsAny(Of Exception)(job).Message
    End Function

    ''' <summary>The first row a query gives, read straight from the company database.</summary>
    Friend Shared Function Row(query As String) As Object()
        ' Sends the query straight to the single engine instance, bypassing B1, and returns the
        ' first row of the first result set. Use it only where a row must come back, such as
        ' Count(*) or Max.
        Return SqlServerStandIn.Engine.Instance.Execute(query).Sets(0).Rows(0)
    End Function

    <Fact>
    Public Sub J11_item_reads_through_the_DI_item()
        ' The item is non-inventory ('N'), serial-managed ('Y') and has properties 2 and 64 set.
        ' It also has one warehouse row carrying a revenue account. All of this is written before
        ' connecting.
        TestData.Insert("Alter Table OITM Add U_M11Color nvarchar(20)",
            "Insert Into OITM (ItemCode, ItemName, FrgnName, CodeBars, InvntItem, ManSerNum, QryGroup2, QryGroup64, U_M11Color) " &
                "Values (N'M11A', N'M11 Bolt', N'M11 Schraube', N'M11-BAR', 'N', 'Y', 'Y', 'Y', N'red')",
            "Insert Into OITW (ItemCode, WhsCode, RevenuesAc) Values (N'M11A', N'M11W', N'M11REV')")
        TestData.Connect(False)
        Assert.Equal("M11 Schraube", B1.Item_Get_ForeignName("M11A"))
        ' An unknown code makes the foreign-name read throw, and the message must carry the code
        ' that was asked for.
        Assert.Contains("M11X", Fails(Sub() B1.Item_Get_ForeignName("M11X")))
        Assert.Equal("M11A", B1.Item_Get_Code_By_CodeBars2("M11-BAR"))
        ' A barcode that matches nothing gives an empty string rather than an error. "M11 Bolt" is
        ' the item's name, not its barcode, so a name is not matched here.
        Assert.Equal("", B1.Item_Get_Code_By_CodeBars2("M11 Bolt"))
        Assert.Equal("M11REV", B1.Item_Get_WareHouse_RevenuesAc_DI("M11A", "M11W"))
        ' For an unknown warehouse the revenue account read gives Nothing, not an empty string and
        ' not an error.
        Assert.Null(B1.Item_Get_WareHouse_RevenuesAc_DI("M11A", "M11X"))
        Dim bolt = B1.item("M11A")
        ' getProperties lists the QryGroup numbers set to 'Y' in ascending order. QryGroup2 and
        ' QryGroup64 are set, so the result is {2, 64}, and the top group number is included.
        Assert.Equal({2, 64}, bolt.getProperties().Cast(Of Integer)())
        Assert.True(bolt.isManagedBySerialNumbers())
        ' InvntItem 'N' reads as not inventory-managed through the DI check, while ManSerNum 'Y'
        ' above reads as serial-managed.
        Assert.False(bolt.isInventoryManagaed_DI())
        Assert.Equal("red", bolt.getUdfUsingDI("U_M11Color"))
    End Sub

    <Fact>
    Public Sub J12_items_are_created_and_changed_through_the_DI()
        ' The only warehouse seeded is M12W, which is where the account row is checked after
        ' Item_Set_WareHouse_Accounts.
        TestData.Insert("Alter Table OITM Add U_M12Note nvarchar(20)", "Insert Into OWHS (WhsCode, WhsName) Values (N'M12W', N'M12 Store')")
        TestData.Connect(False)
        ' These positional flags and accounts are checked column by column in the row read next.
        ' Changing an argument means changing the matching entry of that expected array.
        B1.Item_Create("M12A", "M12 Bolt", True, False, True, False, "4000", "5000", True, False, "M12 Schraube")
        Assert.Equal(New Object() {"M12 Bolt", "M12 Schraube", "L", "4000", "5000", "N", "Y", "Y", "N", "Y", "A", "N"},
            Row("Select ItemName, FrgnName, GLMethod, IncomeAcct, ExpensAcct, SellItem, PrchseItem, InvntItem, VATLiable, ManSerNum, MngMethod, TreeType From OITM Where ItemCode = N'M12A'"))
        ' TreeType 'N' in OITM comes back as BoItemTreeTypes.iNotATree.
        Assert.Equal(SAPbobsCOM.BoItemTreeTypes.iNotATree, B1.Item_Get_TreeType("M12A"))
        ' Max(DocEntry) picks the newest OITM row, the item just created, and Item_Get_ItemCode
        ' maps that DocEntry back to "M12A".
        Assert.Equal("M12A", B1.Item_Get_ItemCode(Row("Select Max(DocEntry) From OITM")(0)))
        ' A duplicate code fails with -2035 and an empty code with -5002. The DI error number
        ' appears in the exception text.
        Assert.Contains("-2035", Fails(Sub() B1.Item_Create("M12A", "M12 Again", True, True, True, False, "", "")))
        Assert.Contains("-5002", Fails(Sub() B1.Item_Create("", "M12 Nameless", True, True, True, False, "", "")))

        ' Each setter writes through the DI object. In the row read back, setDesiredInventory
        ' lands in ReorderQty, and both quantities come back as decimals (3D, 9D).
        B1.Item_Set_ForeignName("M12A", "M12 Fremd")
        B1.item_setName("M12A", "M12 Nut")
        B1.Item_Set_BarCode_DI("M12A", "M12-BAR")
        B1.Item_Set_SWW_DI("M12A", "M12-SWW")
        Dim nut = B1.item("M12A")
        nut.setMinInventory(3)
        nut.setDesiredInventory(9)
        nut.setUdfUsingDI("U_M12Note", "fragile")
        Assert.Equal(New Object() {"M12 Nut", "M12 Fremd", "M12-BAR", "M12-SWW", 3D, 9D, "fragile"},
            Row("Select ItemName, FrgnName, CodeBars, SWW, MinLevel, ReorderQty, U_M12Note From OITM Where ItemCode = N'M12A'"))
        ' setField writes the raw column and overwrites the SWW set just before; a plain SQL read
        ' sees it at once.
        nut.setField("SWW", "M12-SQL")
        Assert.Equal("M12-SQL", Row("Select SWW From OITM Where ItemCode = N'M12A'")(0))

        ' Nothing leaves an account as it is; an empty string empties it.
        B1.Item_Set_WareHouse_Accounts("M12A", "4100", "4200", "5100", "5200")
        ' The four account arguments map, in order, to RevenuesAc, ARCMAct, ExpensesAc and
        ' APCMAct. So this call keeps 4100, 5100 and 5200 and clears only ARCMAct.
        B1.Item_Set_WareHouse_Accounts("M12A", Nothing, "", Nothing, Nothing)
        Assert.Equal(New Object() {"4100", "", "5100", "5200"}, Row("Select RevenuesAc, ARCMAct, ExpensesAc, APCMAct From OITW Where ItemCode = N'M12A' and WhsCode = N'M12W'"))

        ' remove deletes the OITM row together with its OITW rows. Calling remove again on the
        ' same object throws, naming the code.
        nut.remove()
        Assert.Equal(0, Row("Select Count(*) From OITM Where ItemCode = N'M12A'")(0))
        Assert.Equal(0, Row("Select Count(*) From OITW Where ItemCode = N'M12A'")(0))
        Assert.Contains("M12A", Fails(Sub() nut.remove()))
    End Sub

    <Fact>
    Public Sub J13_item_prices_are_read_and_set()
        ' List 1301 has two special-price periods: 1 Jan–30 Jun 2024 at 10 EUR, and an open-ended
        ' period from 1 Jul 2024 at 11 USD. List 1302 has an OSPP header but no SPP1 periods. The
        ' product tree M13A uses list 1302.
        TestData.Insert("Insert Into OPLN (ListNum, ListName, GroupCode) Values (1301, N'M13 Retail', 7), (1302, N'M13 Trade', 7)",
            "Insert Into OITT (Code, PriceList) Values (N'M13A', 1302)",
            "Insert Into OSPP (ItemCode, CardCode) Values (N'M13A', N'*1301'), (N'M13A', N'*1302')",
            "Insert Into SPP1 (ItemCode, CardCode, LINENUM, Price, Currency, FromDate, ToDate) Values " &
                "(N'M13A', N'*1301', 0, 10, N'EUR', '20240101', '20240630'), (N'M13A', N'*1301', 1, 11, N'USD', '20240701', NULL)")
        TestData.Connect()
        B1.Item_Create("M13A", "M13 Bolt", True, True, True, False, "", "")
        ' Price_Exists is false for a real list with no ITM1 row, but throws for a list number
        ' that does not exist (1399).
        Assert.False(B1.Item_Price_Exists("M13A", 1301))
        Assert.Contains("1399", Fails(Sub() B1.Item_Price_Exists("M13A", 1399)))
        B1.Item_Set_Price("M13A", 1301, 12.5, "EUR")
        Assert.Equal(New Object() {12.5D, "EUR"}, Row("Select Price, Currency From ITM1 Where ItemCode = N'M13A' and PriceList = 1301"))
        Assert.True(B1.Item_Price_Exists("M13A", 1301))
        Dim price As Double, currency As String = Nothing
        ' Price and currency come back through the ByRef arguments. ITM1 holds 12.5D, and the
        ' price is returned as the Double 12.5.
        B1.Item_Get_Price_DI("M13A", 1301, price, currency)
        Assert.Equal(New Object() {12.5, "EUR"}, New Object() {price, currency})

        ' Item_Set_Price2 and Item_Price_Exists2 are exercised on the second list, 1302, with a
        ' fractional price of 0.25.
        B1.Item_Set_Price2("M13A", 1302, 0.25, "USD")
        Assert.Equal(New Object() {0.25D, "USD"}, Row("Select Price, Currency From ITM1 Where ItemCode = N'M13A' and PriceList = 1302"))
        Assert.True(B1.Item_Price_Exists2("M13A", 1302))

        ' Special prices by period: the first period holding the date (its time dropped) wins; no end date is open.
        B1.Item_Pricelist_Get_Hirarchy_Special_Price("M13A", #6/30/2024 5:00:00 PM#, price, currency, 1301)
        Assert.Equal(New Object() {10.0, "EUR"}, New Object() {price, currency})
        B1.Item_Pricelist_Get_Hirarchy_Special_Price("M13A", #1/1/2030#, price, currency, 1301)
        Assert.Equal(New Object() {11.0, "USD"}, New Object() {price, currency})
        ' There are three failures. A date before every period throws naming list 1301. List 1302
        ' has a header but no periods, giving "periods". List 1303 has no header at all.
        Assert.Contains("1301", Fails(Sub() B1.Item_Pricelist_Get_Hirarchy_Special_Price("M13A", #12/31/2023#, price, currency, 1301)))
        Assert.Contains("periods", Fails(Sub() B1.Item_Pricelist_Get_Hirarchy_Special_Price("M13A", #1/1/2024#, price, currency, 1302)))
        Assert.Contains("No special price exists for 1303", Fails(Sub() B1.Item_Pricelist_Get_Hirarchy_Special_Price("M13A", #1/1/2024#, price, currency, 1303)))

        ' The tree's price list comes from OITT. An item without a tree gives -1, and
        ' priceList_getByName also gives -1 for an unknown name. PriceList_Get_Name takes the
        ' number as text and throws for 1399.
        Assert.Equal(1302, B1.ProductTree_Get_PriceList("M13A"))
        Assert.Equal(-1, B1.ProductTree_Get_PriceList("M13X"))
        Assert.True(B1.priceList(1301).exists())
        Assert.False(B1.priceList(1399).exists())
        Assert.Equal(7, B1.priceList(1302).getGroupCode())
        Assert.True(B1.priceList_nameExists("M13 Trade"))
        Assert.False(B1.priceList_nameExists("M13 None"))
        Assert.Equal(1302, B1.priceList_getByName("M13 Trade"))
        Assert.Equal(-1, B1.priceList_getByName("M13 None"))
        Assert.Equal("M13 Retail", B1.PriceList_Get_Name("1301"))
        Assert.Contains("1399", Fails(Sub() B1.PriceList_Get_Name("1399")))
    End Sub

    <Fact>
    Public Sub J14_items_are_frozen_for_a_period()
        TestData.Connect(False)
        B1.Item_Create("M14A", "M14 Bolt", True, True, True, False, "", "")
        ' A freshly created item is not frozen on any date.
        Assert.False(B1.Item_Is_Frozen("M14A", #1/15/2024#))
        B1.Item_Freeze("M14A", #1/1/2024#, #1/31/2024#, "M14 recall")
        ' This second freeze passes only a start date and remarks. The row read next still shows
        ' the first period (1–31 Jan) and "M14 recall", so this call does not change them.
        B1.Item_Freeze("M14A", #3/1/2024#, FrozenRemarks:="M14 again")
        Assert.Equal(New Object() {"Y", #1/1/2024#, #1/31/2024#, "M14 recall"}, Row("Select frozenFor, frozenFrom, frozenTo, FrozenComm From OITM Where ItemCode = N'M14A'"))
        Dim frozen As Boolean, from, until As Date, remarks As String = Nothing
        ' All four freeze details come back through ByRef arguments.
        B1.Item_Get_Freeze_Info("M14A", frozen, from, until, remarks)
        Assert.Equal(New Object() {True, #1/1/2024#, #1/31/2024#, "M14 recall"}, New Object() {frozen, from, until, remarks})
        ' 15 Jan lies within 1–31 Jan, so the item is frozen; 1 Feb is after the end date, so it
        ' is not.
        Assert.True(B1.Item_Is_Frozen("M14A", #1/15/2024#))
        Assert.False(B1.Item_Is_Frozen("M14A", #2/1/2024#))
        ' Unfreeze sets frozenFor to 'N'. After that, even a date inside the old period reads as
        ' not frozen.
        B1.Item_Unfreeze("M14A")
        Assert.Equal("N", Row("Select frozenFor From OITM Where ItemCode = N'M14A'")(0))
        Assert.False(B1.Item_Is_Frozen("M14A", #1/15/2024#))
        ' Freezing an unknown code throws naming it; here the dates and remarks are left out.
        Assert.Contains("M14X", Fails(Sub() B1.Item_Freeze("M14X")))
    End Sub

    <Fact>
    Public Sub J16_items_are_generated_from_a_template()
        ' In the template M16-XX, "XX" appears in the code, name, foreign name and barcode. The
        ' template has one price, 4.5 EUR, on list 1601, and U_Father is added to receive the
        ' template code.
        TestData.Insert("Alter Table OITM Add U_Father nvarchar(50)",
            "Insert Into OITM (ItemCode, ItemName, FrgnName, CodeBars) Values (N'M16-XX', N'M16 Bolt XX', N'M16 Schraube XX', N'M16XX')",
            "Insert Into ITM1 (ItemCode, PriceList, Price, Currency) Values (N'M16-XX', 1601, 4.5, N'EUR')")
        TestData.Connect()
        ' The rule's values 2..3, padded to two digits, replace "XX" in the template code, giving
        ' the keys M16-02 and M16-03 in that order.
        Dim list = B1.itemGenerator.getItemsToCreate(Sizes("2", "3"), "M16-XX")
        Assert.Equal({"M16-02", "M16-03"}, list.Keys)
        ' The method returns the number of items made. Each copy has "XX" replaced in its name,
        ' foreign name and barcode (M16XX becomes M1602), records the template in U_Father, and
        ' inherits the template's ITM1 price.
        Assert.Equal(2, B1.itemGenerator.generateItems(list, "M16-XX"))
        Assert.Equal(New Object() {"M16 Bolt 02", "M16 Schraube 02", "M1602", "M16-XX"}, Row("Select ItemName, FrgnName, CodeBars, U_Father From OITM Where ItemCode = N'M16-02'"))
        Assert.Equal(4.5D, Row("Select Price From ITM1 Where ItemCode = N'M16-03' and PriceList = 1601")(0))

        ' An item that exists already stops the run, and the items added before it are rolled back.
        Assert.Contains("M16-02", Fails(Sub() B1.itemGenerator.generateItems(B1.itemGenerator.getItemsToCreate(Sizes("1", "3"), "M16-XX"), "M16-XX")))
        Assert.False(B1.item("M16-01").exists())
        ' With the third argument True, the same list skips the codes that exist, creates only
        ' M16-01, and returns 1.
        Assert.Equal(1, B1.itemGenerator.generateItems(B1.itemGenerator.getItemsToCreate(Sizes("1", "3"), "M16-XX"), "M16-XX", True))
        Assert.True(B1.item("M16-01").exists())
    End Sub

    ''' <summary>One rule: "XX" becomes first … last, padded to two digits.</summary>
    Private Shared Function Sizes(first As String, last As String) As B1.itemGenerator.creationRulesList
        ' The list is keyed by 1 for this single rule. firstValue and lastValue are text, and
        ' zeroPadding turns "2" into "02".
        Return New B1.itemGenerator.creationRulesList From {
            {1, New B1.itemGenerator.creationRuleClass("size") With {.templateText = "XX", .firstValue = first, .lastValue = last, .zeroPadding = True}}}
    End Function
End Class
