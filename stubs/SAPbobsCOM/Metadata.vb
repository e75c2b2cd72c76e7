' Stand-in (test double) for SAP Business One's DI API (SAPbobsCOM): metadata and administration
' objects (user-defined objects, tables and fields with their child collections, the user table
' lookup, the user permission tree, users). Properties and lines hold values in memory; reading and
' writing the company database comes later.
Namespace SAPbobsCOM

    ''' <summary>A user-defined object (OUDO, with UDO1 child tables, UDO2 find and UDO4 form columns).</summary>
    Public Class UserObjectsMD
        Friend ReadOnly Owner As Company

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public Property Code As String = ""
        Public Property Name As String = ""
        Public Property TableName As String = ""
        Public Property LogTableName As String = ""
        Public Property ExtensionName As String = ""
        Public Property ObjectType As BoUDOObjType = BoUDOObjType.boud_MasterData
        Public Property CanCancel As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property CanClose As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property CanCreateDefaultForm As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property CanDelete As BoYesNoEnum = BoYesNoEnum.tYES
        Public Property CanFind As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property CanLog As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property CanYearTransfer As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property ManageSeries As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property OverwriteDllfile As BoYesNoEnum = BoYesNoEnum.tYES
        Public Property EnableEnhancedForm As BoYesNoEnum = BoYesNoEnum.tNO
        Public ReadOnly Property ChildTables As New UserObjectMD_ChildTables()
        Public ReadOnly Property FindColumns As New UserObjectMD_FindColumns()
        Public ReadOnly Property FormColumns As New UserObjectMD_FormColumns()

        Public Function GetByKey(Code As String) As Boolean
            Throw Later("UserObjectsMD.GetByKey (user-defined objects read from OUDO)")
        End Function

        Public Function Add() As Integer
            Throw Later("UserObjectsMD.Add (user-defined objects written to OUDO)")
        End Function

        Public Function Update() As Integer
            Throw Later("UserObjectsMD.Update (user-defined objects written to OUDO)")
        End Function

        Public Function Remove() As Integer
            Throw Later("UserObjectsMD.Remove (user-defined objects removed from OUDO)")
        End Function
    End Class

    Public Class UserObjectMD_ChildTables
        Private ReadOnly _lines As LineSet

        Friend Sub New()
            _lines = New LineSet(Me)
        End Sub

        Public Property TableName As String = ""
        Public Property LogTableName As String = ""

        Public ReadOnly Property Count As Integer
            Get
                Return _lines.Count
            End Get
        End Property

        Public Sub SetCurrentLine(LineNum As Integer)
            _lines.SetCurrentLine(LineNum)
        End Sub

        Public Sub Add()
            _lines.Add()
        End Sub
    End Class

    Public Class UserObjectMD_FindColumns
        Private ReadOnly _lines As LineSet

        Friend Sub New()
            _lines = New LineSet(Me)
        End Sub

        Public Property ColumnAlias As String = ""
        Public Property ColumnDescription As String = ""

        Public ReadOnly Property Count As Integer
            Get
                Return _lines.Count
            End Get
        End Property

        Public Sub SetCurrentLine(LineNum As Integer)
            _lines.SetCurrentLine(LineNum)
        End Sub

        Public Sub Add()
            _lines.Add()
        End Sub
    End Class

    Public Class UserObjectMD_FormColumns
        Private ReadOnly _lines As LineSet

        Friend Sub New()
            _lines = New LineSet(Me)
        End Sub

        Public Property FormColumnAlias As String = ""
        Public Property FormColumnDescription As String = ""

        Public ReadOnly Property Count As Integer
            Get
                Return _lines.Count
            End Get
        End Property

        Public Sub SetCurrentLine(LineNum As Integer)
            _lines.SetCurrentLine(LineNum)
        End Sub

        Public Sub Add()
            _lines.Add()
        End Sub
    End Class

    ''' <summary>The definition of a user-defined table (OUTB).</summary>
    Public Class UserTablesMD
        Friend ReadOnly Owner As Company

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public Property TableName As String = ""
        Public Property TableDescription As String = ""
        Public Property TableType As BoUTBTableType = BoUTBTableType.bott_NoObject

        Public Function GetByKey(TableName As String) As Boolean
            Throw Later("UserTablesMD.GetByKey (user tables read from OUTB)")
        End Function

        Public Function Add() As Integer
            Throw Later("UserTablesMD.Add (user tables created in the company database)")
        End Function

        Public Function Remove() As Integer
            Throw Later("UserTablesMD.Remove (user tables dropped from the company database)")
        End Function
    End Class

    ''' <summary>The user-defined tables of the company (Company.UserTables).</summary>
    Public Class UserTables
        Friend ReadOnly Owner As Company

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        ''' <summary>The user table of that name; throws when there is none.</summary>
        Default Public ReadOnly Property Item(Index As Object) As UserTable
            Get
                Throw Later("UserTables.Item (user tables looked up in OUTB)")
            End Get
        End Property
    End Class

    ''' <summary>Records of one user-defined table.</summary>
    Public Class UserTable
        Friend Sub New(tableName As String)
            Me.TableName = tableName
        End Sub

        Public ReadOnly Property TableName As String
    End Class

    ''' <summary>The definition of a user-defined field (CUFD, valid values in UFD1).</summary>
    Public Class UserFieldsMD
        Friend ReadOnly Owner As Company

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public Property Name As String = ""
        Public Property TableName As String = ""
        Public Property Description As String = ""
        Public Property Type As BoFieldTypes = BoFieldTypes.db_Alpha
        Public Property SubType As BoFldSubTypes = BoFldSubTypes.st_None
        Public Property EditSize As Integer
        Public Property DefaultValue As String = ""
        Public Property LinkedTable As String = ""
        Public Property Mandatory As BoYesNoEnum = BoYesNoEnum.tNO
        Public ReadOnly Property ValidValues As New ValidValuesMD()

        Public Function GetByKey(TableName As String, FieldID As Integer) As Boolean
            Throw Later("UserFieldsMD.GetByKey (user fields read from CUFD)")
        End Function

        Public Function Add() As Integer
            Throw Later("UserFieldsMD.Add (user fields added to the company database)")
        End Function

        Public Function Update() As Integer
            Throw Later("UserFieldsMD.Update (user fields written to CUFD)")
        End Function

        Public Function Remove() As Integer
            Throw Later("UserFieldsMD.Remove (user fields removed from the company database)")
        End Function

        Public Sub SaveXML(ByRef FileName As String)
            Throw Later("UserFieldsMD.SaveXML (the field definition as DI XML)")
        End Sub
    End Class

    ''' <summary>The valid values of a user-defined field.</summary>
    Public Class ValidValuesMD
        Private ReadOnly _lines As LineSet

        Friend Sub New()
            _lines = New LineSet(Me)
        End Sub

        Public Property Value As String = ""
        Public Property Description As String = ""

        Public ReadOnly Property Count As Integer
            Get
                Return _lines.Count
            End Get
        End Property

        Public Sub SetCurrentLine(LineNum As Integer)
            _lines.SetCurrentLine(LineNum)
        End Sub

        Public Sub Add()
            _lines.Add()
        End Sub
    End Class

    ''' <summary>An entry of the user authorization tree (OUPT), with its forms (UPT1).</summary>
    Public Class UserPermissionTree
        Friend ReadOnly Owner As Company

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public Property PermissionID As String = ""
        Public Property Name As String = ""
        Public Property ParentID As String = ""
        Public Property Options As BoUPTOptions = BoUPTOptions.bou_FullReadNone
        Public Property IsItem As BoYesNoEnum = BoYesNoEnum.tNO
        Public ReadOnly Property UserPermissionForms As New UserPermissionForms()

        Public Function GetByKey(PermissionID As String) As Boolean
            Throw Later("UserPermissionTree.GetByKey (permissions read from OUPT)")
        End Function

        Public Function Add() As Integer
            Throw Later("UserPermissionTree.Add (permissions written to OUPT)")
        End Function

        Public Function Remove() As Integer
            Throw Later("UserPermissionTree.Remove (permissions removed from OUPT)")
        End Function
    End Class

    Public Class UserPermissionForms
        Private ReadOnly _lines As LineSet

        Friend Sub New()
            _lines = New LineSet(Me)
        End Sub

        Public Property FormType As String = ""

        Public ReadOnly Property Count As Integer
            Get
                Return _lines.Count
            End Get
        End Property

        Public Sub SetCurrentLine(LineNum As Integer)
            _lines.SetCurrentLine(LineNum)
        End Sub

        Public Sub Add()
            _lines.Add()
        End Sub
    End Class

    ''' <summary>A user of the company (OUSR).</summary>
    Public Class Users
        Friend ReadOnly Owner As Company

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public Property eMail As String = ""
        Public Property MobilePhoneNumber As String = ""

        Public Function GetByKey(UserKey As Integer) As Boolean
            Throw Later("Users.GetByKey (users read from OUSR)")
        End Function
    End Class

End Namespace
