Imports IXLAREN

''' <summary>Shared setup of the query tests: the two query paths and rows put straight into the company database.</summary>
Friend Module TestData
    ''' <summary>Connects as an add-on; with sql the library's SQL connection is opened (B1.sql set), else B1.sql is Nothing (DI Recordset).</summary>
    Sub Connect(Optional useSql As Boolean = True)
        StartTests.Connect()
        If useSql Then
            B1.initSqlConnection(False, "sa", SqlServerStandIn.Settings.SaPassword)
        ElseIf B1.sql IsNot Nothing Then
            B1.sql.Disconnect()
            B1.sql = Nothing
        End If
    End Sub

    ''' <summary>Runs a job once through class SQL and once through the DI Recordset.</summary>
    Sub BothPaths(job As Action)
        For Each useSql In {True, False}
            Connect(useSql)
            job()
        Next
    End Sub

    ''' <summary>Runs T-SQL statements on the company database as they are.</summary>
    Sub Insert(ParamArray statements As String())
        For Each statement In statements
            SqlServerStandIn.Engine.Instance.Execute(statement)
        Next
    End Sub
End Module
