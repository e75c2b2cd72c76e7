' A short add-on: connects to the client (here its stand-in), prints the company and the user,
' listens to the "1" button of the sales order form, lists the users through the DI API and
' through a direct SQL connection, and opens the simple query form on them.
Module Program
    Sub Main(args As String())
        Dim app As SAPbouiCOM.Application = Nothing
        IXLAREN.B1.connectToSboClient(app, "EX", If(args.Length > 0, args(0), Nothing))
        Console.WriteLine("Company:  {0} on {1}", app.Company.DatabaseName, app.Company.ServerName)
        Console.WriteLine("User:     {0}", app.Company.UserName)
        Console.WriteLine("DI:       connected = {0}", IXLAREN.B1.com.Connected)

        IXLAREN.B1.eventListener.addItemEventListenerAfter("139", "1", SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED,
            Sub(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent) Console.WriteLine("Pressed {0} on {1}", itemEvent.ItemUID, form.UniqueID))
        Console.WriteLine("Listening to button 1 of form type 139.")

        PrintUsers("DI")
        IXLAREN.B1.initSqlConnection(False, "sa", SqlServerStandIn.Settings.SaPassword)
        PrintUsers("SQL")

        Dim query As New IXLAREN.B1.simpleQuery("Users") With {.query = "Select USER_CODE, U_NAME From OUSR Order By USER_CODE"}
        Dim usersForm = query.openForm(app.Forms.ActiveForm)
        Dim grid As SAPbouiCOM.Grid = usersForm.Items.Item("grdData").Specific
        For row As Integer = 0 To grid.DataTable.Rows.Count - 1
            Console.WriteLine("Form {0}: {1} ({2})", usersForm.Title, grid.DataTable.GetValue("USER_CODE", row), grid.DataTable.GetValue("U_NAME", row))
        Next
    End Sub

    Private Sub PrintUsers(path As String)
        Dim users As New IXLAREN.B1.queryResults("Select USERID, USER_CODE From OUSR Order By USERID")
        For row As Integer = 0 To users.totalRows - 1
            Console.WriteLine("{0,-4} user {1}: {2}", path, users.value("USERID", row), users.value("USER_CODE", row))
        Next
    End Sub
End Module
