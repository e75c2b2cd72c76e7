Imports IXLAREN

''' <summary>The library's queries through class SQL and through the DI Recordset: J03, J06, J07, J08, J09.</summary>
Public Class QueryTests
    ''' <summary>
    ''' Casts each value to a string and sorts the result, so the asserts do not depend on the order
    ''' in which a path returns rows.
    ''' </summary>
    Private Shared Function Sorted(values As IEnumerable) As String()
        Return values.Cast(Of Object).Select(Function(v) CStr(v)).OrderBy(Function(v) v).ToArray()
    End Function

    <Fact>
    Public Sub J03_sql_connection_runs_queries_and_transactions()
        ' These steps work directly on B1.sql, the connection used by the class-SQL path.
        TestData.Connect()
        Dim s = B1.sql
        s.BeginTransaction()
        s.ExecuteNonQuery("Insert Into OWHS (WhsCode, WhsName) Values (N'Q03A', N'Rolled back')", 60)
        ' Rolling back removes the uncommitted insert, which frees the same code for the committed
        ' insert after it; that insert reports one affected row.
        s.RollbackSTransaction()
        ' ExecuteScalarQuery returns Nothing when no row matches.
        Assert.Null(s.ExecuteScalarQuery("Select WhsName From OWHS Where WhsCode = N'Q03A'", 60))
        s.BeginTransaction()
        Assert.Equal(1, s.ExecuteNonQuery("Insert Into OWHS (WhsCode, WhsName) Values (N'Q03A', N'Kept')", 60))
        s.CommitTransaction()
        Using reader = s.ExecuteQuery("Select WhsCode, WhsName From OWHS Where WhsCode = N'Q03A'", 60)
            Assert.True(reader.Read())
            Assert.Equal("Kept", reader("WhsName"))
        End Using
        Assert.True(s.TableExists("OWHS"))
        Assert.False(s.TableExists("Q03_NONE"))
        TestData.Insert("Create Table [@Q03] (Code nvarchar(8))", "Insert Into [@Q03] Values ('a')")
        ' The user table is created outside the library. get_table returns a wrapper whose
        ' truncate empties it, and the count that follows is 0.
        s.get_table("@Q03").truncate()
        Assert.Equal(0, s.ExecuteScalarQuery("Select Count(*) From [@Q03]", 60))
        ' A failing statement raises the provider's SqlException unchanged.
        Assert.Throws(Of SqlClient.SqlException)(Sub() s.ExecuteNonQuery("Update Q03_NONE Set x = 1", 60))
        ' A new connect follows the disconnect so that later tests find a live connection.
        s.Disconnect()
        TestData.Connect()
    End Sub

    <Fact>
    Public Sub J06_generic_queries_give_the_same_on_both_paths()
        TestData.Insert("Insert Into OWHS (WhsCode, WhsName) Values (N'Q06A', N'Alpha'), (N'Q06B', N'Beta')")
        ' BothPaths runs the same block once on each query path, so every assert inside must hold
        ' for both the class SQL and the DI Recordset.
        TestData.BothPaths(
            Sub()
                Assert.Equal("Alpha", B1.Run_Scalar_Query("Select WhsName From OWHS Where WhsCode = N'Q06A'"))
                Assert.Null(B1.Run_Scalar_Query("Select WhsName From OWHS Where WhsCode = N'Q06X'"))
                Assert.Equal({"Q06A", "Q06B"}, Sorted(B1.Run_Vector_Query("Select WhsCode From OWHS Where WhsCode Like N'Q06%'")))
                Assert.Empty(B1.Run_StringVector_Query("Select WhsCode From OWHS Where WhsCode = N'Q06X'"))
                ' With two columns and several rows, the result is keyed by the first column's
                ' values. With one row it is keyed by column names. A query with no rows gives
                ' Nothing.
                Dim pairs = B1.Run_Hashable_Query("Select WhsCode, WhsName From OWHS Where WhsCode Like N'Q06%'")
                Assert.Equal("Beta", pairs("Q06B"))
                Dim one = B1.Run_Hashable_Query("Select WhsCode, WhsName From OWHS Where WhsCode = N'Q06A'")
                Assert.Equal("Alpha", one("WhsName"))
                Assert.Null(B1.Run_Hashable_Query("Select WhsCode From OWHS Where WhsCode = N'Q06X'"))
                Assert.True(B1.SQL_Exists("Select * From OWHS Where WhsCode = N'Q06A'"))
                Assert.False(B1.SQL_Exists("Select * From OWHS Where WhsCode = N'Q06X'"))
                Assert.Equal("Alpha", B1.SQL_Simple_Query("OWHS", "WhsName", "WhsCode", "Q06A"))
                ' When the key is missing, SQL_Simple_Query throws with the value in the message,
                ' whereas Run_Scalar_Query returns Nothing.
                Assert.Contains("Q06X", Assert.ThrowsAny(Of Exception)(Sub() B1.SQL_Simple_Query("OWHS", "WhsName", "WhsCode", "Q06X")).Message)
                Assert.True(B1.SQL_TableExists("OWHS"))
                Assert.False(B1.SQL_TableExists("Q06_NONE"))
                Assert.True(B1.SQL_FieldExists("OWHS", "WhsName"))
                Assert.False(B1.SQL_FieldExists("OWHS", "U_None"))
                ' The apostrophe in O'Brien survives the round trip, so the simple update quotes
                ' the value it is given.
                B1.simpleUpdateQuery("WhsName", "O'Brien", "OWHS", "WhsCode", "Q06B")
                Assert.Equal("O'Brien", B1.simpleScalarQuery("WhsName", "OWHS", "WhsCode", "Q06B"))
                B1.Run_Query("Update OWHS Set WhsName = N'Beta' Where WhsCode = N'Q06B'")
                Assert.Equal("Beta", B1.simpleScalarQuery("WhsName", "OWHS", "WhsCode", "Q06B"))
            End Sub)
        ' Outside BothPaths, this part runs on the path that Connect sets by default.
        TestData.Connect()
        ' Run_Query returns the affected row count, here both Q06 rows, even though the update
        ' changes no value.
        Assert.Equal(2, B1.Run_Query("Update OWHS Set WhsName = WhsName Where WhsCode Like N'Q06%'"))
        ' Dropping a function that does not exist is expected to pass without an exception.
        B1.SQL_Delete_Function("Q06_NO_FUNCTION")
        Dim rs As SAPbobsCOM.Recordset = B1.com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        B1.recordSetQuery(rs, "Select WhsName From OWHS Where WhsCode = N'Q06A'")
        Assert.Equal("Alpha", rs.Fields.Item(0).Value)
        ' A failed DI query throws with the SQL text in the message, and the text is also kept in
        ' Last5SQLQueries.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() B1.RecSet_DoQuery_Extended(rs, "Select Nothing From Q06_NONE"))
        Assert.Contains("Select Nothing From Q06_NONE", ex.Message)
        Assert.Contains("Select Nothing From Q06_NONE", B1.Last5SQLQueries)
    End Sub

    <Fact>
    Public Sub J07_query_results_are_held_in_memory_on_both_paths()
        TestData.Insert("Insert Into OWHS (WhsCode, WhsName) Values (N'Q07A', N'Alpha'), (N'Q07B', NULL)")
        Dim query = "Select WhsCode, WhsName From OWHS Where WhsCode Like N'Q07%' Order By WhsCode"
        TestData.BothPaths(
            Sub()
                ' queryResults holds every row in memory. Columns are indexed from 0, and value
                ' takes a column (by name or index) first and then a row.
                Dim q As New B1.queryResults(query)
                Assert.Equal(2, q.totalRows)
                Assert.Equal("WhsName", q(1).name)
                Assert.Equal("Alpha", q.value("WhsName", 0))
                Assert.Equal("Q07B", q.value(0, 1))
                Dim none As New B1.queryResults("Select WhsCode From OWHS Where WhsCode = N'Q07X'")
                Assert.Equal(0, none.totalRows)
                ' An empty result has totalRows 0 and returns Nothing for any cell instead of
                ' throwing.
                Assert.Null(none.value(0, 0))
            End Sub)
        Dim h = B1.queryAsHash(query)
        Assert.Equal(2, h.columnsCount)
        Assert.Equal(2, h.rowsCount)
        ' queryAsHash takes the column first and the row second, by name or by position.
        Assert.Equal("Alpha", h("WhsName")(0))
        Assert.Equal("Q07B", h(0)(1))
        Dim rs As SAPbobsCOM.Recordset = B1.com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        B1.RecSet_DoQuery_Extended(rs, query)
        ' Recset_Get_Title joins the column names with the given separator. Recset_Get_Row reads
        ' the current row, here the first, joined with ", ".
        Assert.Equal("WhsCode; WhsName", B1.Recset_Get_Title(rs, "; "))
        Assert.Equal("Q07A, Alpha", B1.Recset_Get_Row(rs))
    End Sub

    <Fact>
    Public Sub J08_query_results_are_written_as_csv()
        ' Ref1 contains double quotes and the second entry has no RefDate, so the CSV writers are
        ' tested on both quoting and empty dates.
        TestData.Insert("Insert Into OJDT (TransId, Number, Ref1, RefDate) Values (8001, 8001, 'say ""hi""', '20240215'), (8002, 8002, 'none', NULL)")
        Dim query = "Select Ref1, RefDate From OJDT Where TransId In (8001, 8002) Order By TransId"
        TestData.Connect()
        ' Run_Query_Into_CSV_String leaves the header unquoted and quotes each value, doubling the
        ' quotes inside it. Dates are written with Date.ToString, and a NULL date as
        ' SAP_Empty_Date.
        Assert.Equal("Ref1,RefDate" & vbCrLf & """say """"hi"""""",""" & CDate("2024-02-15").ToString() & """" & vbCrLf & """none"",""" & B1.SAP_Empty_Date.ToString() & """" & vbCrLf,
                     B1.Run_Query_Into_CSV_String(query))
        ' queryAsCSV quotes the header too, writes dates as yyyy-MM-dd and writes a NULL date as
        ' an empty field. Here "|" marks the line ends.
        Dim expected = """Ref1"",""RefDate""|""say """"hi"""""",""2024-02-15""|""none"",""""|"
        Assert.Equal(expected.Replace("|", vbCrLf), B1.queryAsCSV(query))
        ' A query with no rows gives Nothing, not a text with only the header.
        Assert.Null(B1.queryAsCSV("Select Ref1 From OJDT Where TransId = 8999"))
        ' The file name pattern holds "*". The returned path is the file actually written, and its
        ' lines end with Environment.NewLine rather than vbCrLf.
        Dim file = B1.queryToCsvFile(query, IO.Path.Combine(IO.Path.GetTempPath(), "q08-*.csv"))
        Assert.Equal(expected.Replace("|", Environment.NewLine), IO.File.ReadAllText(file))
        Dim rs As SAPbobsCOM.Recordset = B1.com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        B1.RecSet_DoQuery_Extended(rs, query)
        ' The Recordset helpers build the same text as queryAsCSV: the header first, then one row
        ' per call while the loop moves the cursor.
        Dim csv = B1.recordsetGetColumnNamesAsCSVstring(rs)
        While Not rs.EoF
            csv &= B1.recordsetGetRowAsCSVstring(rs)
            rs.MoveNext()
        End While
        Assert.Equal(expected.Replace("|", vbCrLf), csv)
        ' With no rows, Run_Query_Into_CSV_File throws instead of writing an empty file.
        Assert.Equal("The report has no data.", Assert.ThrowsAny(Of Exception)(Sub() B1.Run_Query_Into_CSV_File("Select Ref1 From OJDT Where TransId = 8999")).Message)
        ' The system's opener (xdg-open) ends at BROWSER once no mailcap viewer would open a terminal on the display.
        Dim opened = IO.Path.Combine(IO.Path.GetTempPath(), "q08-opened.csv")
        ' Pointing MAILCAPS at an empty file rules out every mailcap viewer. BROWSER then copies
        ' the opened file to a known path that the test can read.
        Environment.SetEnvironmentVariable("MAILCAPS", "/dev/null")
        Environment.SetEnvironmentVariable("BROWSER", "cp %s " & opened)
        B1.Run_Query_Into_CSV_File(query)
        ' The opener runs outside the test, so the loop polls for the copy up to 100 times at 100
        ' ms, ten seconds in all.
        For wait = 1 To 100
            If IO.File.Exists(opened) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal(B1.Run_Query_Into_CSV_String(query), IO.File.ReadAllText(opened))
    End Sub

    <Fact>
    Public Sub J09_balance_builders_sum_journal_lines()
        TestData.Insert("Insert Into JDT1 (TransId, Line_ID, Account, ShortName, RefDate, TransCode, Credit, Debit) Values " &
            "(9001, 0, 'Q09ACC', 'Q09CARD', '20240105', 'A', 100, 0), (9001, 1, 'Q09ACC', 'Q09CARD', '20240110', 'B', 0, 30), " &
            "(9002, 0, 'Q09ACC', 'Q09CARD', '20240301', 'A', 5, 0)")
        ' Runs the built expression inside a Select and compares the result as a Double, or
        ' expects Nothing.
        Dim january = Sub(builder As String, expected As Object)
                          Dim result = B1.Run_Scalar_Query("Select " & builder)
                          If expected Is Nothing Then Assert.Null(result) Else Assert.Equal(CDbl(expected), CDbl(result))
                      End Sub
        TestData.BothPaths(
            Sub()
                ' Amounts are credit minus debit. The first range covers only transaction 9001, so
                ' credit 100 minus debit 30 gives 70.
                january(B1.SQL_Account_Balance("N'Q09ACC'", #1/1/2024#, #1/31/2024#, New ArrayList), 70)
                ' With no dates and the list {"A"}, only TransCode A lines count: 100 + 5 = 105.
                ' With False the list excludes instead, which leaves the B line's -30. From its
                ' start date the card takes the B line and the 9002 line, -30 + 5 = -25. With
                ' {"B"} in the first range, only -30 remains.
                january(B1.SQL_Account_Balance("N'Q09ACC'", Nothing, Nothing, New ArrayList From {"A"}), 105)
                january(B1.SQL_Account_Balance("N'Q09ACC'", #1/1/2024#, Nothing, New ArrayList From {"A"}, False), -30)
                january(B1.SQL_Card_Balance("N'Q09CARD'", #1/6/2024#, #12/31/2024#), -25)
                january(B1.SQL_Card_Balance("N'Q09CARD'", #1/1/2024#, #1/31/2024#, New ArrayList From {"B"}), -30)
            End Sub)
        TestData.Connect()
        ' For a card with no lines, a missing list gives a NULL sum, but an empty list gives 0.
        january(B1.SQL_Card_Balance("N'Q09NONE'", Nothing, Nothing), Nothing)
        january(B1.SQL_Card_Balance("N'Q09NONE'", Nothing, Nothing, New ArrayList), 0)
    End Sub
End Class
