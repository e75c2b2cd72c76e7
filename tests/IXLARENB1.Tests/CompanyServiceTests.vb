Imports System.IO
Imports IXLAREN
Imports DI = SAPbobsCOM

''' <summary>
''' The company's settings, G/L accounts, exchange rates and messages through the DI stand-in, as an add-on
''' works with them: J10, J24 (the DI parts), J25 and J33.
''' </summary>
Public Class CompanyServiceTests
    Public Sub New()
        ' Every test starts with a new connection.
        TestData.Connect()
    End Sub

    Private Shared Function Row(query As String) As Object()
        ' Both helpers are shared with ItemTests, so rows and failure messages are read the same
        ' way there.
        Return ItemTests.Row(query)
    End Function

    Private Shared Function Fails(job As Action) As String
        Return ItemTests.Fails(job)
    End Function

    <Fact>
    Public Sub J10_dates_are_compared_joined_and_formatted_by_the_company_template()
        ' An empty bound, given as "" or as SAP_Empty_Date, leaves that side open. The end date
        ' 3/5 itself counts as inside the range.
        Assert.True(B1.Date_Is_In_Range("", "20240305", #3/5/2024#))
        Assert.False(B1.Date_Is_In_Range("20240306", "", #3/5/2024#))
        Assert.True(B1.Date_Is_In_Range(B1.SAP_Empty_Date, #3/5/2024#, #3/5/2024#))
        Assert.False(B1.Date_Is_In_Range(#3/6/2024#, B1.SAP_Empty_Date, #3/5/2024#))
        Assert.False(B1.Date_Is_In_Range(#3/1/2024#, #3/4/2024#, #3/5/2024#))
        ' The time 1435 is read as HHMM and becomes 14:35.
        Assert.Equal(#3/5/2024 2:35:00 PM#, B1.sboDateAndTimeAsDotNetDateAndTime(#3/5/2024#, 1435))

        Dim f = B1.form_loadFromXML(
            <Application><forms><action type="add"><form FormType="K10" uid="x">
                <datasources><userdatasources><action type="add"><datasource uid="udsDate" type="10"/></action></userdatasources></datasources>
                <items><action type="add"><item uid="txtDate" type="16"><specific><databind databound="1" table="" alias="udsDate"/></specific></item></action></items>
            </form></action></forms></Application>.ToString())
        ' The value is given as YYYYMMDD. How it reads back depends on OADM's date format.
        B1.form(f).setItemValue("txtDate", "20240305")
        Try
            TestData.Insert("Delete From OADM")
            ' With OADM empty the format falls back to dd/MM/yy.
            Assert.Equal("dd/MM/yy", B1.Company_Get_Date_Format_String())
            ' Codes 2 and 4 give MM/dd/yy and yyyy/MM/dd. The same date then reads as 03/05/24 and
            ' 2024/03/05.
            For Each template In {New With {.Code = 2, .Format = "MM/dd/yy", .Text = "03/05/24"}, New With {.Code = 4, .Format = "yyyy/MM/dd", .Text = "2024/03/05"}}
                TestData.Insert("Delete From OADM", "Insert Into OADM (DateFormat, MainCurncy) Values ('" & template.Code & "', N'EUR')")
                Assert.Equal(template.Format, B1.Company_Get_Date_Format_String())
                Assert.Equal(template.Text, B1.Edittext_Get_Value(f, "txtDate"))
            Next
        Finally
            ' OADM is emptied whichever template the loop reached, so its rows do not last beyond
            ' this test.
            TestData.Insert("Delete From OADM")
        End Try
    End Sub

    <Fact>
    Public Sub J24_accounts_are_created_renamed_and_removed()
        B1.accounts.createNew("K24A", "K24 Bank", "EUR", "", DI.BoAccountTypes.at_Other)
        ' K24B is a revenue account under K24A with no currency. With the last argument True it is
        ' stored with ExmIncome 'Y', and its ActType is 'I'.
        B1.accounts.createNew("K24B", "K24 Sales", "", "K24A", DI.BoAccountTypes.at_Revenues, True)
        Assert.Equal(New Object() {"K24 Sales", "", "K24A", "Y", "Y", "I"}, Row("Select AcctName, ActCurr, FatherNum, Postable, ExmIncome, ActType From OACT Where AcctCode = N'K24B'"))
        ' Reusing an existing code fails with -2035, and an unknown parent fails with a message
        ' naming K24X.
        Assert.Contains("-2035", Fails(Sub() B1.accounts.createNew("K24A", "K24 Again", "EUR", "", DI.BoAccountTypes.at_Other)))
        Assert.Contains("K24X", Fails(Sub() B1.accounts.createNew("K24C", "K24 Orphan", "EUR", "K24X", DI.BoAccountTypes.at_Expenses)))

        Dim sales = B1.account("K24B")
        Assert.True(sales.exists())
        sales.setName("K24 Revenue")
        ' Setting VAT liable turns ExmIncome to 'N' and leaves the parent as it was.
        sales.setVatLiable(True)
        Assert.Equal("K24 Revenue", sales.getName())
        Assert.Equal(New Object() {"K24 Revenue", "N", "K24A"}, Row("Select AcctName, ExmIncome, FatherNum From OACT Where AcctCode = N'K24B'"))

        ' While frozen from 1 to 31 March, the account is inactive on 5 March and active again on
        ' 1 April.
        TestData.Insert("Update OACT Set FrozenFor = 'Y', FrozenFrom = '20240301', FrozenTo = '20240331' Where AcctCode = N'K24B'")
        Assert.False(sales.isActive(#3/5/2024#))
        Assert.True(sales.isActive(#4/1/2024#))

        ' K24A, which is still the parent of K24B, cannot be removed; the error contains -5002.
        Assert.Contains("-5002", Fails(Sub() B1.account("K24A").remove()))
        sales.remove()
        Assert.False(sales.exists())
        ' After removal each of these calls fails with the same message.
        For Each job As Action In {Sub() sales.getName(), Sub() sales.setName("K24 Gone"), Sub() sales.setVatLiable(False), Sub() sales.remove(), Sub() sales.isActive(Now)}
            Assert.Equal("Account K24B does not exist.", Fails(job))
        Next
    End Sub

    <Fact>
    Public Sub J25_exchange_rates_are_set_and_read()
        B1.Currency_Set_Rate("K25", #3/5/2024#, 1.25)
        Assert.Equal(1.25, B1.Currency_Get_Rate("K25", #3/5/2024#))
        ' A second rate on the same day, given with a time, replaces the first. ORTT keeps one
        ' row, and getRate reads 1.5.
        B1.Currency_Set_Rate("K25", #3/5/2024 10:30:00 AM#, 1.5)
        Assert.Equal(1.5, B1.getRate("K25", #3/5/2024#))
        Assert.Equal(1, Row("Select Count(*) From ORTT Where Currency = N'K25'")(0))
        ' A day with no rate gives 0.
        Assert.Equal(0.0, B1.Currency_Get_Rate("K25", #3/6/2024#))
    End Sub

    <Fact>
    Public Sub J33_an_internal_message_reaches_the_inboxes_of_its_users()
        TestData.Insert("Insert Into OUSR (USERID, USER_CODE, U_NAME) Values (3301, N'k33', N'K33 Clerk')")
        ' One alert is stored, of type M, from the connected user, with an OAIB inbox row for each
        ' of the two recipients.
        B1.Message_Send({SqlServerStandIn.Settings.UserName, "k33"}, "K33 stock", "Count the shelves")
        Dim code = Row("Select Code From OALR Where Subject = N'K33 stock'")(0)
        Assert.Equal(New Object() {"M", "Count the shelves", B1.com.UserSignature, 2}, Row("Select Type, UserText, UserSign, " &
            "(Select Count(*) From OAIB Where AlertCode = OALR.Code and UserSign in (" & B1.com.UserSignature & ", 3301)) From OALR Where Code = " & code))

        ' A 51-character subject fails with a message containing the limit 50, and an unknown
        ' recipient fails with a message naming k34. Neither attempt leaves an OALR row, not even
        ' for the valid recipient k33.
        Assert.Contains("50", Fails(Sub() B1.Message_Send({"k33"}, New String("K"c, 51), "too long")))
        Assert.Contains("k34", Fails(Sub() B1.Message_Send({"k33", "k34"}, "K33 lost", "nobody")))
        Assert.Equal(0, Row("Select Count(*) From OALR Where Subject = N'K33 lost' or UserText = N'too long'")(0))
    End Sub
End Class
