Imports IXLAREN
Imports DI = SAPbobsCOM

''' <summary>
''' Business partners, their prices and catalog numbers through the DI stand-in's business objects, as an
''' add-on works with them: J17 (DI reads), J18-J21 and the DI reads of J23. Their Recordset reads are LookupTests'.
''' </summary>
Public Class PartnerTests
    <Fact>
    Public Sub J17_business_partner_reads_through_the_DI_partner()
        ' The seeded rows carry padding on purpose (FatherCard "M17P " and the UDF " gold "), so
        ' the asserts below check that the DI reads come back trimmed. M17B has no contacts and
        ' holds NULLs where M17A has values.
        TestData.Insert("Alter Table OCRD Add U_M17Tier nvarchar(20)",
            "Insert Into OCRD (CardCode, CardName, CardFName, FatherCard, ListNum, VatStatus, QryGroup5, U_M17Tier) Values " &
                "(N'M17A', N'M17 Shop', N'M17 Laden', N'M17P ', 3, 'E', 'Y', N' gold '), (N'M17B', N'M17 Kiosk', NULL, NULL, 1, 'Y', 'N', NULL)",
            "Insert Into OCPR (CntctCode, CardCode, Name, Cellolar) Values (17801, N'M17A', N'M17 Dana', N'555-17'), (17802, N'M17A', N'M17 Eli', NULL)")
        TestData.Connect(False)
        Assert.Equal("M17P", B1.Card_Get_FatherCard("M17A"))
        ' Card_Get_Property takes a property number and reads the matching QryGroup flag.
        ' QryGroup5 was seeded 'Y', while QryGroup6 keeps the table's default and reads as False.
        Assert.True(B1.Card_Get_Property("M17A", 5))
        Assert.False(B1.Card_Get_Property("M17A", 6))
        Assert.Equal(3, B1.Card_Get_PriceListNum("M17A"))
        ' VatStatus 'E' on M17A reads as liable, and 'Y' on M17B does not.
        Assert.True(B1.Card_Is_VatLiable("M17A"))
        Assert.False(B1.Card_Is_VatLiable("M17B"))
        Assert.True(B1.Card_ContactPersonsExists("M17A", "M17 Eli"))
        ' A partner without contacts and a partner that does not exist both answer False here
        ' instead of failing, unlike the name and phone reads below.
        Assert.False(B1.Card_ContactPersonsExists("M17B", "M17 Eli"))
        Assert.False(B1.Card_ContactPersonsExists("M17X", "M17 Eli"))
        ' The phone is taken from the contact's Cellolar column. A contact that is not found
        ' fails, and its name appears in the failure text.
        Assert.Equal("555-17", B1.Card_GetContactPersonsPhoneNumber("M17A", "M17 Dana"))
        Assert.Contains("M17 Gil", ItemTests.Fails(Sub() B1.Card_GetContactPersonsPhoneNumber("M17A", "M17 Gil")))
        Assert.Equal("M17 Shop", B1.Card_Get_Name("M17A"))
        Assert.Equal("M17 Laden", B1.Card_Get_ForeignName("M17A"))
        Assert.Equal("gold", B1.Card_Get_UDF("M17A", "U_M17Tier"))
        ' An unknown card code fails, and the failure text names the code.
        Assert.Contains("M17X", ItemTests.Fails(Sub() B1.Card_Get_Name("M17X")))
    End Sub

    <Fact>
    Public Sub J18_business_partners_are_created_and_changed()
        TestData.Insert("Alter Table OCRD Add U_M18Tier nvarchar(20)")
        TestData.Connect(False)
        ' Card_Create sets the type, both names and the group. The row check also shows validFor
        ' 'Y' and frozenFor 'N' as the values a new partner gets.
        B1.Card_Create("M18A", DI.BoCardTypes.cSupplier, "M18 Mill", "M18 Muehle", 102)
        Assert.Equal(New Object() {"S", "M18 Mill", "M18 Muehle", 102, "Y", "N"}, ItemTests.Row("Select CardType, CardName, CardFName, GroupCode, validFor, frozenFor From OCRD Where CardCode = N'M18A'"))
        ' Creating a code that already exists fails with -2035 in the text instead of overwriting
        ' the partner.
        Assert.Contains("-2035", ItemTests.Fails(Sub() B1.Card_Create("M18A", DI.BoCardTypes.cCustomer, "M18 Again", "")))

        B1.Card_Set_Name("M18A", "M18 Works")
        B1.Card_Set_ForeignName("M18A", "M18 Werk")
        B1.Card_Set_PriceList("M18A", 2)
        Dim works = B1.card("M18A")
        works.setUdf("U_M18Tier", "gold")
        ' setField and then setEmail write the same column, and the later call wins, so the row
        ' holds m18@works.
        works.setField("E_Mail", "m18@old")
        works.setEmail("m18@works")
        Assert.Equal(New Object() {"M18 Works", "M18 Werk", 2, "m18@works", "gold"}, ItemTests.Row("Select CardName, CardFName, ListNum, E_Mail, U_M18Tier From OCRD Where CardCode = N'M18A'"))
        Assert.Contains("M18X", ItemTests.Fails(Sub() B1.card("M18X").setEmail("m18@none")))

        ' Addresses and contacts are added in turn so the three row checks below can prove that
        ' each add keeps the earlier ones. Both addresses and both contacts end up stored, the
        ' addresses with AdresType 'S'.
        works.addShippingAddress("M18 Dock", "Haifa", "Port 1")
        works.addContactPerson("M18 Dana", "555-18")
        works.addShippingAddress("M18 Yard", "Eilat", "Port 2")
        works.addContactPerson("M18 Eli", "555-19")
        Assert.Equal(New Object() {"S", "Port 1", "Haifa"}, ItemTests.Row("Select AdresType, Street, City From CRD1 Where CardCode = N'M18A' and Address = N'M18 Dock'"))
        Assert.Equal("555-18", ItemTests.Row("Select Tel1 From OCPR Where CardCode = N'M18A' and Name = N'M18 Dana'")(0))
        Assert.Equal(New Object() {"Eilat", "555-19"}, ItemTests.Row("Select T0.City, T1.Tel1 From CRD1 T0, OCPR T1 Where T0.CardCode = N'M18A' and T0.Address = N'M18 Yard' and T1.CardCode = N'M18A' and T1.Name = N'M18 Eli'"))

        B1.Card_Add_Activity("M18A", DI.BoActivities.cn_Meeting, 3, "M18 visit")
        ' The meeting is stored with Action 'M', the given contact type 3 and Closed 'Y'.
        Assert.Equal(New Object() {"M", 3, "Y", "M18 visit"}, ItemTests.Row("Select Action, CntctType, Closed, Notes From OCLG Where CardCode = N'M18A'"))
        ' For an unknown card the activity add fails with -2028 in the text.
        Assert.Contains("-2028", ItemTests.Fails(Sub() B1.Card_Add_Activity("M18X", DI.BoActivities.cn_Note, 1, "M18 lost")))
    End Sub

    <Fact>
    Public Sub J19_business_partners_are_frozen_for_a_period()
        TestData.Connect(False)
        B1.Card_Create("M19A", DI.BoCardTypes.cCustomer, "M19 Shop", "")
        ' Before any freeze the partner is not frozen on the checked day.
        Assert.False(B1.Card_Is_Frozen("M19A", #3/15/2024#))
        B1.Card_Freeze("M19A", #3/1/2024#, #3/31/2024#, "M19 audit")
        ' The second freeze gives only a start and a new remark. The row check after it still
        ' holds the first call's period and remark, with validFor 'N' and frozenFor 'Y'.
        B1.Card_Freeze("M19A", #5/1/2024#, frozenRemarks:="M19 again")
        Assert.Equal(New Object() {"N", "Y", #3/1/2024#, #3/31/2024#, "M19 audit"}, ItemTests.Row("Select validFor, frozenFor, frozenFrom, frozenTo, FrozenComm From OCRD Where CardCode = N'M19A'"))
        Dim frozen As Boolean, from, until As Date, remarks As String = Nothing
        ' Card_Get_Freeze_Info returns the flag, the period and the remark through its ByRef
        ' arguments.
        B1.Card_Get_Freeze_Info("M19A", frozen, from, until, remarks)
        Assert.Equal(New Object() {True, #3/1/2024#, #3/31/2024#, "M19 audit"}, New Object() {frozen, from, until, remarks})
        ' Card_Is_Frozen is True for a day inside the stored period and False for the day after
        ' the period ends.
        Assert.True(B1.Card_Is_Frozen("M19A", #3/15/2024#))
        Assert.False(B1.Card_Is_Frozen("M19A", #4/1/2024#))
        B1.Card_Unfreeze("M19A")
        ' Unfreezing clears frozenFor but leaves validFor at 'N'.
        Assert.Equal(New Object() {"N", "N"}, ItemTests.Row("Select validFor, frozenFor From OCRD Where CardCode = N'M19A'"))
        Assert.Contains("M19X", ItemTests.Fails(Sub() B1.Card_Freeze("M19X")))
    End Sub

    <Fact>
    Public Sub J20_partner_prices_and_discounts()
        ' Each partner picks its discount a different way. M20A goes by item properties
        ' (DscntObjct 8) with relation 'H'. M20G goes by item group (52, key 2020, the item's
        ' ItmsGrpCod). M20F uses key 2030, matched against the item's FirmCode (43). Only M20A has
        ' a special price, stored in both OSPP and SPP1.
        TestData.Insert("Insert Into OCRD (CardCode, CardName, ListNum, DscntObjct, DscntRel) Values " &
                "(N'M20A', N'M20 Shop', 2001, 8, 'H'), (N'M20G', N'M20 Group', 2002, 52, NULL), (N'M20F', N'M20 Firm', 2001, 43, NULL)",
            "Insert Into OITM (ItemCode, ItemName, ItmsGrpCod, FirmCode, QryGroup2, QryGroup5) Values (N'M20I', N'M20 Bolt', 2020, 2030, 'Y', 'Y')",
            "Insert Into ITM1 (ItemCode, PriceList, Price, Currency) Values (N'M20I', 2001, 14, N'USD')",
            "Insert Into OSPG (CardCode, ObjType, ObjKey, Discount) Values (N'M20A', 8, 2, 10), (N'M20A', 8, 5, 20), (N'M20A', 8, 7, 40), " &
                "(N'M20G', 52, 2020, 12.5), (N'M20F', 43, 2030, 6)",
            "Insert Into OSPP (ItemCode, CardCode, Price, Currency) Values (N'M20I', N'M20A', 9.9, N'EUR')",
            "Insert Into SPP1 (ItemCode, CardCode, LINENUM, Price, Currency) Values (N'M20I', N'M20A', 0, 9, N'EUR')")
        TestData.Connect(False)
        ' By item properties (the item has 2 and 5): highest, lowest, average or sum of their discounts.
        For Each relation In {"H 20", "L 10", "A 15", "S 30"}
            ' The item sets only properties 2 and 5, so M20A's property-7 discount of 40 never
            ' counts. Of the 10 and 20 that remain, the highest is 20, the lowest 10, the average
            ' 15 and the sum 30.
            TestData.Insert("Update OCRD Set DscntRel = '" & relation(0) & "' Where CardCode = N'M20A'")
            Assert.Equal(CDbl(relation.Substring(2)), B1.Card_Get_Groups_Discount_Percent("M20A", "M20I"))
        Next
        Assert.Equal(12.5, B1.Card_Get_Groups_Discount_Percent("M20G", "M20I"))
        Assert.Equal(6.0, B1.Card_Get_Groups_Discount_Percent("M20F", "M20I"))

        Dim price As Double, currency As String = Nothing
        ' The special price comes from the OSPP row, 9.9 EUR, not from the SPP1 line's 9.
        B1.Card_Item_Get_Special_Price("M20A", "M20I", price, currency)
        Assert.Equal(New Object() {9.9, "EUR"}, New Object() {price, currency})
        Assert.Contains("M20G", ItemTests.Fails(Sub() B1.Card_Item_Get_Special_Price("M20G", "M20I", price, currency)))
        ' The card's price list 2001 gives the ITM1 price of 14 USD. M20G's list 2002 has no row
        ' for the item, so that read fails and names 2002.
        B1.Card_Item_Get_Price_From_Card_PriceList("M20A", "M20I", price, currency)
        Assert.Equal(New Object() {14.0, "USD"}, New Object() {price, currency})
        Assert.Contains("2002", ItemTests.Fails(Sub() B1.Card_Item_Get_Price_From_Card_PriceList("M20G", "M20I", price, currency)))

        Dim special = B1.specialPrices("M20I", "M20A")
        Assert.True(special.exists())
        special.updatePrice(8.8, "USD")
        Assert.Equal(New Object() {8.8D, "USD"}, ItemTests.Row("Select Price, Currency From OSPP Where ItemCode = N'M20I' and CardCode = N'M20A'"))
        ' removeAll deletes the partner's special prices from both OSPP and SPP1. The object
        ' fetched earlier then reports no row, and its update throws.
        B1.specialPricesClass.removeAll("M20A")
        Assert.False(special.exists())
        Assert.Equal(0, ItemTests.Row("Select Count(*) From SPP1 Where CardCode = N'M20A'")(0))
        Assert.ThrowsAny(Of Exception)(Sub() special.updatePrice(1, "EUR"))
    End Sub

    <Fact>
    Public Sub J21_catalog_numbers_are_added_or_updated()
        TestData.Insert("Insert Into OSCN (ItemCode, CardCode, Substitute) Values (N'M21J', N'M21C', N'M21-X'), (N'M21J', N'M21C', N'M21-Y')")
        TestData.Connect(False)
        ' The second call for the same card and item updates the existing substitute, so only
        ' M21-B is left.
        B1.alternateCatNum_updateOrAdd("M21C", "M21I", "M21-A")
        B1.alternateCatNum_updateOrAdd("M21C", "M21I", "M21-B")
        Assert.Equal({"M21-B"}, B1.alternateCatNum("M21I", "M21C").getSubstitutes())
        ' M21J already has two substitutes for M21C, and this call fails with the card code in the
        ' text. An empty card code fails with a text naming CardCode.
        Assert.Contains("M21C", ItemTests.Fails(Sub() B1.alternateCatNum_updateOrAdd("M21C", "M21J", "M21-Z")))
        Assert.Contains("CardCode", ItemTests.Fails(Sub() B1.alternateCatNum_updateOrAdd("", "M21I", "M21-C")))
    End Sub

    <Fact>
    Public Sub J23_warehouse_and_user_details_read_through_the_DI()
        TestData.Insert("Alter Table OWHS Add U_M23Zone nvarchar(10)", "Insert Into OWHS (WhsCode, WhsName, U_M23Zone) Values (N'M23W', N'M23 Store', N'north')",
            "Insert Into OUSR (USERID, USER_CODE, U_NAME, SUPERUSER, E_Mail, PortNum) Values (2323, N'm23user', N'M23 Name', 'N', N'm23@firm', N'555-23')")
        TestData.Connect(False)
        ' The warehouse UDF is read through the DI object. An unknown warehouse fails and names
        ' its code.
        Assert.Equal("north", B1.warehouse("M23W").getUdfUsingDI("U_M23Zone"))
        Assert.Contains("M23X", ItemTests.Fails(Sub() B1.warehouse("M23X").getUdfUsingDI("U_M23Zone")))
        ' By USERID, the cellular number is read from OUSR.PortNum and the email from E_Mail. An
        ' unknown id fails and names it.
        Assert.Equal("555-23", B1.User_Get_CellularNumber(2323))
        Assert.Equal("m23@firm", B1.User_Get_Email(2323))
        Assert.Contains("2399", ItemTests.Fails(Sub() B1.User_Get_Email(2399)))
    End Sub
End Class
