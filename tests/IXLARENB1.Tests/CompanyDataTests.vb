Imports IXLAREN

''' <summary>Company data an add-on reads and numbers: permissions (J38), user-table rows (J39) and UDO numbering in ONNM (J40).</summary>
Public Class CompanyDataTests
    Private Shared Function Fails(job As Action) As String
        ' Runs the job, requires it to throw any exception, and returns the message for Contains
        ' checks.
        Return Assert.ThrowsAny(Of Exception)(job).Message
    End Function

    Private Shared Function Column(table As String, name As String) As Object()
        ' Only the table name is bracketed. The column text goes in as given, so expressions such
        ' as IsNull(U_Text, '') work, and the table must have DocEntry and LineId.
        Return B1.Run_Vector_Query(String.Format("Select {1} From [{0}] Order By DocEntry, LineId", table, name))
    End Function

    <Fact>
    Public Sub J38_permissions_of_users_and_of_the_connected_user()
        ' User 3801 is not a superuser. It has Q38P1 at F and Z38P3 at R, and no row for Q38P2.
        TestData.Insert("Insert Into OUSR (USERID, USER_CODE, U_NAME, SUPERUSER) Values (3801, N'q38', N'Q38 Clerk', 'N')",
            "Insert Into OUPT (AbsId) Values (N'Q38P1'), (N'Q38P2'), (N'Z38P3')", "Insert Into USR3 (UserLink, PermId, Permission) Values (3801, N'Q38P1', 'F'), (3801, N'Z38P3', 'R')")
        TestData.BothPaths(
            Sub()
                ' The result lists "id,level" pairs joined by ";" in the order asked. Q38P2, which
                ' has no USR3 row, is reported as N. The user can be given by code or by USERID.
                Assert.Equal("Q38P1,F;Q38P2,N", B1.Users_Get_Permissions("q38", "Q38P1,Q38P2"))
                Assert.Equal("Z38P3,R", B1.Users_Get_Permissions(3801, "Z38P3"))
                ' The connected user is a superuser and gets "*".
                Assert.Equal("*", B1.Users_Get_Permissions(SqlServerStandIn.Settings.UserName, "Q38P1"))
                Assert.True(B1.Users_Is_Administrator(SqlServerStandIn.Settings.UserName))
                Assert.False(B1.Users_Is_Administrator("q38"))
            End Sub)
        ' The connected superuser gets F for Q38P1 and Q38P2 but nothing for Z38P3. Text that
        ' matches no permission gives Nothing.
        Assert.Equal("Q38P1,F;Q38P2,F", B1.Connected_User_Get_Permissions("Q38"))
        Assert.Null(B1.Connected_User_Get_Permissions("Q38NONE"))
        Dim signature = B1.com.UserSignature
        ' For this check the connected user stops being a superuser and gets R on Q38P2, so Q38P1
        ' falls back to N. Finally makes the user a superuser again for later tests.
        TestData.Insert("Update OUSR Set SUPERUSER = 'N' Where USERID = " & signature, "Insert Into USR3 (UserLink, PermId, Permission) Values (" & signature & ", N'Q38P2', 'R')")
        Try
            Assert.Equal("Q38P1,N;Q38P2,R", B1.Connected_User_Get_Permissions("Q38"))
        Finally
            TestData.Insert("Update OUSR Set SUPERUSER = 'Y' Where USERID = " & signature)
        End Try
    End Sub

    <Fact>
    Public Sub J39_user_table_rows_are_numbered_and_sorted()
        TestData.Insert("Create Table [@Q39H] (DocEntry int Not Null Primary Key, U_Name nvarchar(20))", "Insert Into [@Q39H] Values (5, 'e'), (9, 'i'), (12, 'l')",
            "Create Table [@Q39L] (DocEntry int Not Null, LineId int Not Null, U_Text nvarchar(20), U_Qty numeric(19,6), U_Date datetime, Primary Key (DocEntry, LineId))",
            "Insert Into [@Q39L] Values (1, 1, 'b', 5, '20240103'), (1, 2, 'a', 12, '20240101'), (1, 3, NULL, 2, NULL), (2, 1, 'z', 1, '20240101')",
            "Create Table [@Q39E] (DocEntry int)", "Create Table [@Q39M] (Code nvarchar(20) Not Null, LineId int Not Null, Primary Key (Code, LineId))", "Insert Into [@Q39M] Values ('A', 1), ('A', 2)")
        TestData.BothPaths(
            Sub()
                Assert.Equal(13, B1.Table_Get_New_DocEntry("@Q39H"))
                Assert.Equal(1, B1.Table_Get_New_DocEntry("@Q39E"))
            End Sub)
        Assert.Equal(4, B1.Table_Get_New_Document_Line_Id("@Q39L", "1"))
        Assert.Equal(1, B1.Table_Get_New_Document_Line_Id("@Q39L", "7"))
        ' The document key must parse as a number. Text such as "1 or 1=1" throws a
        ' FormatException.
        Assert.ThrowsAny(Of FormatException)(Sub() B1.Table_Get_New_Document_Line_Id("@Q39L", "1 or 1=1"))
        Assert.Equal(3, B1.Table_Get_New_MasterData_Line_Id("@Q39M", "A"))
        Assert.Equal(1, B1.Table_Get_New_MasterData_Line_Id("@Q39M", "B"))
        ' Only document 1 is sorted, and its lines are renumbered in the new order. NULL sorts
        ' first, so the text order is "", a, b, while document 2's "z" stays after it.
        B1.Table_Sort_Child("@Q39L", "1", "U_Text")
        Assert.Equal({"", "a", "b", "z"}, Column("@Q39L", "IsNull(U_Text, '')"))
        ' Quantities 2, 5, 12 come first, then document 2's 1.
        B1.Table_Sort_Child("@Q39L", "1", "U_Qty")
        Assert.Equal({2.0, 5.0, 12.0, 1.0}, Column("@Q39L", "U_Qty").Select(Function(v) CDbl(v)))
        ' Dates NULL, 1 January and 3 January give the same order as the text sort.
        B1.Table_Sort_Child("@Q39L", "1", "U_Date")
        Assert.Equal({"", "a", "b", "z"}, Column("@Q39L", "IsNull(U_Text, '')"))
        ' The old sort puts the NULL text last: a, b, "".
        B1.Table_Sort_Child_Old("@Q39L", "1", "U_Text")
        Assert.Equal({"a", "b", "", "z"}, Column("@Q39L", "IsNull(U_Text, '')"))
        TestData.Connect()
        ' Header numbers 5, 9, 12 become 1, 2, 3, keeping the order of the names e, i, l.
        B1.table_recalculateDocEntry("@Q39H")
        Assert.Equal({1, 2, 3}, B1.Run_Vector_Query("Select DocEntry From [@Q39H] Order By U_Name").Select(Function(v) CInt(v)))
    End Sub

    <Fact>
    Public Sub J40_udo_numbers_come_from_onnm()
        TestData.Insert("Insert Into ONNM (ObjectCode, AutoKey) Values (N'Q40UDO', 41)")
        TestData.Connect(False)
        ' The next number is ONNM's AutoKey as stored.
        Assert.Equal(41, B1.BusinessObject_Get_Next_DocEntry("Q40UDO"))
        B1.BusinessObject_Increase_AutoKey("Q40UDO")
        ' One default step and one step of 5 take 41 to 47.
        B1.BusinessObject_Increase_AutoKey("Q40UDO", 5)
        Assert.Equal(47, B1.BusinessObject_Get_Next_DocEntry("Q40UDO"))
        ' An object code missing from ONNM fails with a message that names it.
        Assert.Contains("Q40NONE", Fails(Sub() B1.BusinessObject_Get_Next_DocEntry("Q40NONE")))
    End Sub
End Class
