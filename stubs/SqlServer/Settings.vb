' Stand-in for the company's SQL Server (test double): the settings every stand-in reads,
' taken from the environment with these defaults.
Namespace SqlServerStandIn
    Public Module Settings
        Private Function Read(name As String, fallback As String) As String
            Dim value = Environment.GetEnvironmentVariable(name)
            If String.IsNullOrEmpty(value) Then Return fallback
            Return value
        End Function

        ''' <summary>SqlClient Data Source of the SQL Server stand-in ("host,port").</summary>
        Public ReadOnly Property Server As String
            Get
                Return Read("SBO_SERVER", "127.0.0.1,14330")
            End Get
        End Property

        Public ReadOnly Property CompanyDB As String
            Get
                Return Read("SBO_COMPANYDB", "SBODEMO")
            End Get
        End Property

        Public ReadOnly Property UserName As String
            Get
                Return Read("SBO_USER", "manager")
            End Get
        End Property

        ''' <summary>The password the SQL Server stand-in accepts for user sa.</summary>
        Public ReadOnly Property SaPassword As String
            Get
                Return Read("SBO_SA_PASSWORD", "B1Admin")
            End Get
        End Property

        Public ReadOnly Property DbFile As String
            Get
                Return Read("SBO_DB_FILE", IO.Path.Combine(IO.Path.GetTempPath(), "sbo-standin.db"))
            End Get
        End Property
    End Module
End Namespace
