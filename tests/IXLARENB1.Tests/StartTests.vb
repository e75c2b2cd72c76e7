Imports IXLAREN

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The library's start as an add-on makes it: J01 and J02.</summary>
Public Class StartTests
    ''' <summary>
    ''' The app variable starts as Nothing and is expected to be filled by connectToSboClient. The
    ''' tests share the library's static state (B1.app, B1.com, B1.sql), which is why the assembly
    ''' turns off parallel test runs. The default connect type is multipleAddons, and J02 passes
    ''' singleSignOn instead.
    ''' </summary>
    Friend Shared Function Connect(Optional connectType As B1.sboConnectType = B1.sboConnectType.multipleAddons) As SAPbouiCOM.Application
        Dim app As SAPbouiCOM.Application = Nothing
        B1.connectToSboClient(app, "TST", Nothing, connectType)
        Return app
    End Function

    <Fact>
    Public Sub J01_client_connection_hands_menu_events_to_the_dispatcher()
        Dim app = Connect()
        ' The returned Application must be the very object the library keeps in B1.app, not merely
        ' an equal one.
        Assert.Same(app, B1.app)
        Assert.Equal(SqlServerStandIn.Settings.CompanyDB, app.Company.DatabaseName)
        Assert.Equal(SqlServerStandIn.Settings.UserName, app.Company.UserName)

        Dim seen As New List(Of String)
        ' Both a before and an after listener are registered for the same menu UID. Activating
        ' that menu must reach each of them through the library's event listener, in either order,
        ' since the checks do not test order.
        B1.eventListener.addMenuEventListenerBefore("43520", Sub(ByRef e As SAPbouiCOM.MenuEvent) seen.Add("before " & e.MenuUID))
        B1.eventListener.addMenuEventListenerAfter("43520", Sub(ByRef e As SAPbouiCOM.MenuEvent) seen.Add("after " & e.MenuUID))
        app.ActivateMenuItem("43520")
        Assert.Contains("before 43520", seen)
        Assert.Contains("after 43520", seen)
    End Sub

    <Fact>
    Public Sub J02_company_connects_through_the_client_and_by_single_sign_on()
        Connect()
        B1.Company_Disconnect()
        Assert.True(B1.com.Connected)
        Assert.Equal(SqlServerStandIn.Settings.CompanyDB, B1.com.CompanyDB)

        ' The company is disconnected first, so the single sign-on connect starts fresh and its
        ' user name is what the check reads.
        B1.Company_Disconnect()
        Connect(B1.sboConnectType.singleSignOn)
        Assert.True(B1.com.Connected)
        Assert.Equal(SqlServerStandIn.Settings.UserName, B1.com.UserName)
    End Sub

    <Fact>
    Public Sub J02_wrong_company_database_gives_the_hosts_error()
        ' The arguments are the server, a non-trusted flag, the DB user and password, the company
        ' database, the company user, an empty password and a dialect. The host's error code -111
        ' must appear in the raised exception's message.
        Dim ex = Assert.Throws(Of Exception)(Sub() B1.Company_Connect(SqlServerStandIn.Settings.Server, False, "sa", SqlServerStandIn.Settings.SaPassword,
            "NOSUCHDB", SqlServerStandIn.Settings.UserName, "", SqlServerStandIn.Settings.SaPassword, Nothing, SAPbobsCOM.BoDataServerTypes.dst_MSSQL2012))
        Assert.Contains("-111", ex.Message)
    End Sub

    <Fact>
    Public Sub J02_company_connect_opens_the_company_and_its_sql_connection()
        B1.Company_Connect(SqlServerStandIn.Settings.Server, False, "sa", SqlServerStandIn.Settings.SaPassword,
            SqlServerStandIn.Settings.CompanyDB, SqlServerStandIn.Settings.UserName, "", SqlServerStandIn.Settings.SaPassword, Nothing, SAPbobsCOM.BoDataServerTypes.dst_MSSQL2012)
        Assert.True(B1.com.Connected)
        ' UserSignature 1 matches USERID = 1 in the next query, so the OUSR row read through
        ' B1.sql must belong to the connected user.
        Assert.Equal(1, B1.com.UserSignature)
        Assert.Equal(SqlServerStandIn.Settings.UserName, B1.sql.ExecuteScalarQuery("Select USER_CODE From OUSR Where USERID = 1", 60))

        B1.Company_Disconnect()
        ' The earlier disconnect makes this a fresh connect, now with the unknown user "nobody".
        ' Its failure message must carry -8023.
        Dim wrongUser = Assert.Throws(Of Exception)(Sub() B1.Company_Connect(SqlServerStandIn.Settings.Server, False, "sa", SqlServerStandIn.Settings.SaPassword,
            SqlServerStandIn.Settings.CompanyDB, "nobody", "", SqlServerStandIn.Settings.SaPassword, Nothing, SAPbobsCOM.BoDataServerTypes.dst_MSSQL2012))
        Assert.Contains("-8023", wrongUser.Message)
    End Sub
End Class
