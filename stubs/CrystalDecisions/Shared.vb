' Stand-in for Crystal Reports (test double): namespace CrystalDecisions.Shared with the export
' formats, the page margins and the data source connections of a report.
Namespace CrystalDecisions.Shared

    ''' <summary>Export formats of ReportDocument.ExportToDisk, with the product's values.</summary>
    Public Enum ExportFormatType
        NoFormat = 0
        CrystalReport = 1
        RichText = 2
        WordForWindows = 3
        Excel = 4
        PortableDocFormat = 5
        HTML32 = 6
        HTML40 = 7
        ExcelRecord = 8
        Text = 9
        CharacterSeparatedValues = 10
        TabSeperatedText = 11
        EditableRTF = 12
        Xml = 13
        RPTR = 14
        ExcelWorkbook = 15
    End Enum

    ''' <summary>Page margins of a report in twips. A structure: a changed copy takes effect only
    ''' through PrintOptions.ApplyPageMargins.</summary>
    Public Structure PageMargins
        Public leftMargin As Integer
        Public topMargin As Integer
        Public rightMargin As Integer
        Public bottomMargin As Integer

        Public Sub New(leftMargin As Integer, topMargin As Integer, rightMargin As Integer, bottomMargin As Integer)
            Me.leftMargin = leftMargin : Me.topMargin = topMargin
            Me.rightMargin = rightMargin : Me.bottomMargin = bottomMargin
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("{0},{1},{2},{3}", leftMargin, topMargin, rightMargin, bottomMargin)
        End Function
    End Structure

    ''' <summary>Connection of one data source of a report.</summary>
    Public Interface IConnectionInfo
        ReadOnly Property ServerName As String
        ReadOnly Property DatabaseName As String
        ReadOnly Property UserID As String
        ReadOnly Property Password As String
        Property IntegratedSecurity As Boolean
        Sub SetConnection(server As String, database As String, useIntegratedSecurity As Boolean)
        Sub SetConnection(server As String, database As String, user As String, password As String)
        Sub SetLogon(user As String, password As String)
    End Interface

    ''' <summary>The connections of a report; a loaded layout has one.</summary>
    Public Class DataSourceConnections
        Inherits CollectionBase

        ''' <summary>
        ''' This stub looks a connection up only by its zero-based position, while the Crystal
        ''' Reports class also finds one by server and database name; an index outside the list
        ''' throws ArgumentOutOfRangeException from CollectionBase.
        ''' </summary>
        Default Public ReadOnly Property Item(index As Integer) As IConnectionInfo
            Get
                Return CType(List(index), IConnectionInfo)
            End Get
        End Property

        Friend Sub Add(connection As IConnectionInfo)
            List.Add(connection)
        End Sub
    End Class

    ''' <summary>The connection kept for a data source: what SetConnection and SetLogon were given.</summary>
    Friend NotInheritable Class DataSourceConnection
        Implements IConnectionInfo

        Private _server, _database, _user, _password As String
        Private _trusted As Boolean

        Public ReadOnly Property ServerName As String Implements IConnectionInfo.ServerName
            Get
                Return _server
            End Get
        End Property

        Public ReadOnly Property DatabaseName As String Implements IConnectionInfo.DatabaseName
            Get
                Return _database
            End Get
        End Property

        Public ReadOnly Property UserID As String Implements IConnectionInfo.UserID
            Get
                Return _user
            End Get
        End Property

        Public ReadOnly Property Password As String Implements IConnectionInfo.Password
            Get
                Return _password
            End Get
        End Property

        Public Property IntegratedSecurity As Boolean Implements IConnectionInfo.IntegratedSecurity
            Get
                Return _trusted
            End Get
            Set(value As Boolean)
                _trusted = value
            End Set
        End Property

        Public Sub SetConnection(server As String, database As String, useIntegratedSecurity As Boolean) Implements IConnectionInfo.SetConnection
            _server = server : _database = database : _trusted = useIntegratedSecurity
            If useIntegratedSecurity Then _user = Nothing : _password = Nothing
        End Sub

        Public Sub SetConnection(server As String, database As String, user As String, password As String) Implements IConnectionInfo.SetConnection
            _server = server : _database = database : _user = user : _password = password : _trusted = False
        End Sub

        Public Sub SetLogon(user As String, password As String) Implements IConnectionInfo.SetLogon
            _user = user : _password = password : _trusted = False
        End Sub

        ''' <summary>"server=…", "database=…" and "user=…" (or user=trusted), never the password.</summary>
        Friend Function Fields() As String()
            Return {"server=" & _server, "database=" & _database, "user=" & If(_trusted, "trusted", _user)}
        End Function
    End Class

End Namespace
