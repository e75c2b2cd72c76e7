' Stand-in (test double) for SAP Business One's DI API (SAPbobsCOM): metadata and administration
' objects on the company database. User tables and user fields are real tables and columns, described
' in OUTB and CUFD/UFD1; user-defined objects in OUDO/UDO1-UDO3 (and their numbering in ONNM); the user
' permission tree in OUPT/UPT1; users in OUSR. Also the user table lookup and its records.
Imports SqlServerStandIn

Namespace SAPbobsCOM

    ''' <summary>An error a metadata object answers with, as the host does (not part of the SDK).</summary>
    Friend Class HostError
        Inherits Exception

        Friend ReadOnly Code As Integer

        Friend Sub New(code As Integer, message As String)
            MyBase.New(message)
            Me.Code = code
        End Sub
    End Class

    ''' <summary>Errors and checks shared by the metadata objects (not part of the SDK).</summary>
    Friend Module Meta
        ''' <summary>Columns SAP gives a user table of each BoUTBTableType (the library makes no bott_NoObjectAutoIncrement).</summary>
        Friend ReadOnly SystemColumns As String() = {
            "Code nvarchar(50) NOT NULL, Name nvarchar(100), PRIMARY KEY (Code)",
            "Code nvarchar(50) NOT NULL, Name nvarchar(100), DocEntry int, Canceled char(1), Object nvarchar(20), LogInst int, UserSign int, " &
                "Transfered char(1), CreateDate datetime, CreateTime smallint, UpdateDate datetime, UpdateTime smallint, DataSource char(1), PRIMARY KEY (Code)",
            "Code nvarchar(50) NOT NULL, LineId int NOT NULL, Object nvarchar(20), LogInst int, PRIMARY KEY (Code, LineId)",
            "DocEntry int NOT NULL, DocNum int, Period int, Instance smallint, Series int, Handwrtten char(1), Canceled char(1), Object nvarchar(20), " &
                "LogInst int, UserSign int, Transfered char(1), Status char(1), CreateDate datetime, CreateTime smallint, UpdateDate datetime, " &
                "UpdateTime smallint, DataSource char(1), RequestStatus char(1), Creator nvarchar(8), Remark ntext, PRIMARY KEY (DocEntry)",
            "DocEntry int NOT NULL, LineId int NOT NULL, VisOrder int, Object nvarchar(20), LogInst int, PRIMARY KEY (DocEntry, LineId)"}

        ''' <summary>Runs a change and answers 0, or the code of the HostError or failing statement that stopped it.</summary>
        Friend Function Attempt(company As Company, work As Action) As Integer
            Try
                work()
                Return company.ClearError()
            Catch ex As HostError
                Return company.SetError(ex.Code, ex.Message)
            Catch ex As EngineException
                Return company.SetError(-ex.Number, ex.Message)
            End Try
        End Function

        Friend Function Has(company As Company, countQuery As String, ParamArray nameValues() As Object) As Boolean
            Return CInt(Db.Scalar(company, countQuery, nameValues)) > 0
        End Function

        Friend Function IsTable(company As Company, name As String) As Boolean
            Return Has(company, "Select Count(*) From INFORMATION_SCHEMA.TABLES Where TABLE_NAME = @t", "@t", name)
        End Function

        ' The SDK help at hand gives no numbers for these errors; these are the codes the DI API is seen to
        ' return with "No matching records found", "This entry already exists in the following tables" and
        ' for a missing or invalid value.
        Friend Const ErrNotFound As Integer = -2028
        Friend Const ErrExists As Integer = -2035
        Friend Const ErrInvalid As Integer = -5002

        Friend Function NotFound(map As RowMap) As HostError
            Return New HostError(ErrNotFound, "No matching records found (" & map.Table & ")")
        End Function

        Friend Function Duplicate(map As RowMap) As HostError
            Return New HostError(ErrExists, "This entry already exists in the following tables (" & map.Table & ")")
        End Function

        Friend Function Invalid(text As String) As HostError
            Return New HostError(ErrInvalid, text)
        End Function

        ''' <summary>Throws for the first of the name, value pairs whose value is empty.</summary>
        Friend Sub Need(ParamArray nameValues() As String)
            For i = 0 To nameValues.Length - 2 Step 2
                If nameValues(i + 1) = "" Then Throw Invalid(nameValues(i) & " is missing")
            Next
        End Sub
    End Module

    ''' <summary>
    ''' A child collection of a DI object (metadata, document or transfer lines). Its rows are kept by LineSet; as with the host, the
    ''' blank row that the last Add leaves is not written.
    ''' </summary>
    Public MustInherit Class MetadataLines
        Private _lines As LineSet

        ''' <summary>Call at the end of the constructor, when the fields hold a blank row.</summary>
        Protected Sub Start()
            _lines = New LineSet(Me)
        End Sub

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

        ''' <summary>Replaces the rows with those of a result, through map.</summary>
        Friend Sub Load(rows As ResultSet, map As RowMap)
            _lines.Clear()
            For Each row In rows.Rows
                _lines.Add()
                map.Fill(Me, rows.Columns, row)
            Next
        End Sub

        ''' <summary>Makes each row current in turn and calls write with its number from 1.</summary>
        Friend Sub ForEach(write As Action(Of Integer))
            For i = 0 To Count - 1
                SetCurrentLine(i)
                write(i + 1)
            Next
        End Sub
    End Class

    ''' <summary>A user-defined object (OUDO, with UDO1 child tables, UDO2 find and UDO3 form columns; ONNM numbering).</summary>
    Public Class UserObjectsMD
        Friend ReadOnly Owner As Company
        Private Shared ReadOnly Map As New RowMap("OUDO", {"Code"}, "Code", "Code", "Name", "Name", "TableName", "TableName",
            "LogTableName", "LogTable", "ExtensionName", "ExtName", "ObjectType", "TYPE", "CanCancel", "CanCancel", "CanClose", "CanClose",
            "CanCreateDefaultForm", "CanDefForm", "CanDelete", "CanDelete", "CanFind", "CanFind", "CanLog", "CanLog", "CanYearTransfer", "CanYrTrnsf",
            "ManageSeries", "MngSeries", "OverwriteDllfile", "OvrWrtDll", "EnableEnhancedForm", "CanNewForm")
        Private Shared ReadOnly Tables As New RowMap("UDO1", {}, "TableName", "TableName", "LogTableName", "LogName")
        Private Shared ReadOnly Finds As New RowMap("UDO2", {}, "ColumnAlias", "ColAlias", "ColumnDescription", "ColumnDesc")
        Private Shared ReadOnly Forms As New RowMap("UDO3", {}, "FormColumnAlias", "ColAlias", "FormColumnDescription", "ColDesc")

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
            If Not Map.Load(Owner, Me, Code) Then Return False
            ChildTables.Load(Db.Rows(Owner, "Select * From UDO1 Where Code = @c Order By SonNum", "@c", Code), Tables)
            FindColumns.Load(Db.Rows(Owner, "Select * From UDO2 Where Code = @c Order By ColumnNum", "@c", Code), Finds)
            FormColumns.Load(Db.Rows(Owner, "Select * From UDO3 Where Code = @c Order By ColumnNum", "@c", Code), Forms)
            Return True
        End Function

        ''' <summary>The object's table must be a user table of its type (master data, document), its child tables of the matching lines type.</summary>
        Public Function Add() As Integer
            Return Save(True)
        End Function

        Public Function Update() As Integer
            Return Save(False)
        End Function

        Public Function Remove() As Integer
            Return Attempt(Owner, Sub()
                If Not Map.Exists(Owner, Code) Then Throw NotFound(Map)
                Db.Run(Owner, "Delete From OUDO Where Code = @c; Delete From ONNM Where ObjectCode = @c", "@c", Code)
                Forget()
            End Sub)
        End Function

        Private Function Save(adding As Boolean) As Integer
            Return Attempt(Owner, Sub()
                Need("Code", Code, "Name", Name, "TableName", TableName)
                If Map.Exists(Owner, Code) = adding Then Throw If(adding, Duplicate(Map), NotFound(Map))
                Dim children As New List(Of String)
                ChildTables.ForEach(Sub(n) If ChildTables.TableName <> "" Then children.Add(ChildTables.TableName))
                Dim wrong = If(IsUserTable(TableName, ObjectType), children.FirstOrDefault(Function(t) Not IsUserTable(t, ObjectType + 1)), TableName)
                If wrong IsNot Nothing Then Throw Invalid("Table " & wrong & " is not a user table of the object's type")
                If adding Then
                    Map.Insert(Owner, Me)
                    Db.Run(Owner, "Insert Into ONNM (ObjectCode, AutoKey) Values (@c, 1)", "@c", Code)
                Else
                    Map.Update(Owner, Me)
                End If
                Forget()
                ChildTables.ForEach(Sub(n) If ChildTables.TableName <> "" Then Db.Run(Owner, "Insert Into UDO1 (Code, SonNum, TableName, LogName) Values (@c, @n, @t, @l)",
                    "@c", Code, "@n", n, "@t", ChildTables.TableName, "@l", ChildTables.LogTableName))
                FindColumns.ForEach(Sub(n) If FindColumns.ColumnAlias <> "" Then Db.Run(Owner, "Insert Into UDO2 (Code, ColumnNum, ColAlias, ColumnDesc) Values (@c, @n, @a, @d)",
                    "@c", Code, "@n", n, "@a", FindColumns.ColumnAlias, "@d", FindColumns.ColumnDescription))
                FormColumns.ForEach(Sub(n) If FormColumns.FormColumnAlias <> "" Then Db.Run(Owner, "Insert Into UDO3 (Code, ColumnNum, ColAlias, ColDesc) Values (@c, @n, @a, @d)",
                    "@c", Code, "@n", n, "@a", FormColumns.FormColumnAlias, "@d", FormColumns.FormColumnDescription))
            End Sub)
        End Function

        Private Function IsUserTable(table As String, type As BoUTBTableType) As Boolean
            Return Has(Owner, "Select Count(*) From OUTB Where TableName = @t and ObjectType = @o", "@t", table, "@o", CInt(type).ToString())
        End Function

        Private Sub Forget()
            Db.Run(Owner, "Delete From UDO1 Where Code = @c; Delete From UDO2 Where Code = @c; Delete From UDO3 Where Code = @c", "@c", Code)
        End Sub
    End Class

    Public Class UserObjectMD_ChildTables
        Inherits MetadataLines

        Friend Sub New()
            Start()
        End Sub

        Public Property TableName As String = ""
        Public Property LogTableName As String = ""
    End Class

    Public Class UserObjectMD_FindColumns
        Inherits MetadataLines

        Friend Sub New()
            Start()
        End Sub

        Public Property ColumnAlias As String = ""
        Public Property ColumnDescription As String = ""
    End Class

    Public Class UserObjectMD_FormColumns
        Inherits MetadataLines

        Friend Sub New()
            Start()
        End Sub

        Public Property FormColumnAlias As String = ""
        Public Property FormColumnDescription As String = ""
    End Class

    ''' <summary>The definition of a user-defined table (OUTB) and the table "@NAME" itself.</summary>
    Public Class UserTablesMD
        Friend ReadOnly Owner As Company
        Private Shared ReadOnly Map As New RowMap("OUTB", {"TableName"}, "TableName", "TableName", "TableDescription", "Descr", "TableType", "ObjectType")

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public Property TableName As String = ""
        Public Property TableDescription As String = ""
        Public Property TableType As BoUTBTableType = BoUTBTableType.bott_NoObject

        ''' <param name="TableName">The name without or with the "@".</param>
        Public Function GetByKey(TableName As String) As Boolean
            Return Map.Load(Owner, Me, TableName.TrimStart("@"c))
        End Function

        ''' <summary>Creates "@NAME" (the name in capitals) with the system columns of its type.</summary>
        Public Function Add() As Integer
            Return Attempt(Owner, Sub()
                Need("TableName", TableName, "TableDescription", TableDescription)
                TableName = TableName.ToUpperInvariant()
                If Map.Exists(Owner, TableName) OrElse IsTable(Owner, "@" & TableName) Then Throw Duplicate(Map)
                Db.Run(Owner, String.Format("Create Table [@{0}] ({1})", TableName, SystemColumns(TableType)))
                Map.Insert(Owner, Me)
            End Sub)
        End Function

        ''' <summary>Drops the table and its user field definitions.</summary>
        Public Function Remove() As Integer
            Return Attempt(Owner, Sub()
                If Not Map.Exists(Owner, TableName) Then Throw NotFound(Map)
                Db.Run(Owner, "Drop Table [@" & TableName & "]; Delete From OUTB Where TableName = @t; Delete From CUFD Where TableID = @u; " &
                    "Delete From UFD1 Where TableID = @u", "@t", TableName, "@u", "@" & TableName)
            End Sub)
        End Function
    End Class

    ''' <summary>The user-defined tables of the company (Company.UserTables).</summary>
    Public Class UserTables
        Friend ReadOnly Owner As Company

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        ''' <summary>The user table of that name (without or with the "@"); throws when there is none.</summary>
        Default Public ReadOnly Property Item(Index As Object) As UserTable
            Get
                Dim definition As New UserTablesMD(Owner)
                If Not definition.GetByKey(CStr(Index)) Then Throw New ArgumentException(String.Format("User table '{0}' does not exist", Index), "Index")
                Return New UserTable(Owner, definition.TableName, definition.TableDescription)
            End Get
        End Property
    End Class

    ''' <summary>Records of one user-defined table: Code, Name and the U_ columns as UserFields.</summary>
    Public Class UserTable
        Friend ReadOnly Owner As Company
        Private ReadOnly _map As RowMap

        Friend Sub New(owner As Company, tableName As String, description As String)
            Me.Owner = owner
            Me.TableName = tableName
            TableDescription = description
            _map = New RowMap("@" & tableName, {"Code"}, "Code", "Code", "Name", "Name")
        End Sub

        Public ReadOnly Property TableName As String
        Public ReadOnly Property TableDescription As String
        Public Property Code As String = ""
        Public Property Name As String = ""
        Public ReadOnly Property UserFields As New UserFields()

        Public Function GetByKey(Code As String) As Boolean
            Return _map.Load(Owner, Me, Code)
        End Function

        Public Function Add() As Integer
            Return Attempt(Owner, Sub()
                Need("Code", Code, "Name", Name)
                If _map.Exists(Owner, Code) Then Throw Duplicate(_map)
                _map.Insert(Owner, Me)
            End Sub)
        End Function

        Public Function Update() As Integer
            Return Attempt(Owner, Sub()
                If Not _map.Exists(Owner, Code) Then Throw NotFound(_map)
                _map.Update(Owner, Me)
            End Sub)
        End Function

        Public Function Remove() As Integer
            Return Attempt(Owner, Sub()
                If Not _map.Exists(Owner, Code) Then Throw NotFound(_map)
                _map.Delete(Owner, Code)
            End Sub)
        End Function
    End Class

    ''' <summary>The definition of a user-defined field (CUFD, valid values in UFD1) and its column U_Name.</summary>
    Public Class UserFieldsMD
        Friend ReadOnly Owner As Company
        Private Shared ReadOnly Map As RowMap = New RowMap("CUFD", {"TableID", "FieldID"}, "TableName", "TableID", "FieldID", "FieldID", "Name", "AliasID",
            "Description", "Descr", "Type", "TypeID", "SubType", "EditType", "EditSize", "EditSize", "DefaultValue", "Dflt", "LinkedTable", "RTable",
            "Mandatory", "NotNull").WithCodes(GetType(BoFieldTypes), "A", "M", "N", "D", "B").
            WithCodes(GetType(BoFldSubTypes), Enumerable.Range(0, 85).Select(Function(c) If(c = 0, "", ChrW(c).ToString())).ToArray())
        Private Shared ReadOnly Values As New RowMap("UFD1", {}, "Value", "FldValue", "Description", "Descr")

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public Property Name As String = ""
        ''' <summary>A user table by its name without "@" (or with it), a system table by its name.</summary>
        Public Property TableName As String = ""
        Public Property FieldID As Integer
        Public Property Description As String = ""
        Public Property Type As BoFieldTypes = BoFieldTypes.db_Alpha
        Public Property SubType As BoFldSubTypes = BoFldSubTypes.st_None
        Public Property EditSize As Integer
        Public Property DefaultValue As String = ""
        Public Property LinkedTable As String = ""
        Public Property Mandatory As BoYesNoEnum = BoYesNoEnum.tNO
        Public ReadOnly Property ValidValues As New ValidValuesMD()

        ''' <param name="TableName">As in CUFD: "@NAME" for a user table.</param>
        Public Function GetByKey(TableName As String, FieldID As Integer) As Boolean
            If Not Map.Load(Owner, Me, TableName, FieldID) Then Return False
            ValidValues.Load(Db.Rows(Owner, "Select * From UFD1 Where TableID = @t and FieldID = @f Order By IndexID", "@t", TableName, "@f", FieldID), Values)
            Return True
        End Function

        ''' <summary>Adds the column U_Name to the table; a mandatory field needs a default value, as the SDK help says.</summary>
        Public Function Add() As Integer
            Return Attempt(Owner, Sub()
                Need("Name", Name, "TableName", TableName)
                If Not TableName.StartsWith("@") AndAlso Has(Owner, "Select Count(*) From OUTB Where TableName = @t", "@t", TableName) Then TableName = "@" & TableName
                If Not IsTable(Owner, TableName) Then Throw Invalid("Invalid table name " & TableName)
                If Mandatory = BoYesNoEnum.tYES AndAlso DefaultValue = "" Then Throw Invalid("Invalid object name; cannot add field")
                If Has(Owner, "Select Count(*) From CUFD Where TableID = @t and AliasID = @n", "@t", TableName, "@n", Name) Then Throw Duplicate(Map)
                FieldID = CInt(Db.Scalar(Owner, "Select IsNull(Max(FieldID) + 1, 0) From CUFD Where TableID = @t", "@t", TableName))
                Dim column = {"nvarchar(" & If(EditSize > 0, EditSize, 10) & ")", "ntext", "int", "datetime", "numeric(19,6)"}(Type)
                Db.Run(Owner, String.Format("Alter Table [{0}] Add [U_{1}] {2}", TableName, Name, column) & If(DefaultValue = "", "", " Default @d"), "@d", DefaultValue)
                Map.Insert(Owner, Me)
                WriteValues()
            End Sub)
        End Function

        Public Function Update() As Integer
            Return Attempt(Owner, Sub()
                If Not Map.Exists(Owner, TableName, FieldID) Then Throw NotFound(Map)
                Map.Update(Owner, Me)
                WriteValues()
            End Sub)
        End Function

        ''' <summary>Drops the column with its definition and valid values.</summary>
        Public Function Remove() As Integer
            Return Attempt(Owner, Sub()
                If Not Map.Exists(Owner, TableName, FieldID) Then Throw NotFound(Map)
                Db.Run(Owner, String.Format("Alter Table [{0}] Drop Column [U_{1}]; Delete From CUFD Where TableID = @t and FieldID = @f; " &
                    "Delete From UFD1 Where TableID = @t and FieldID = @f", TableName, Name), "@t", TableName, "@f", FieldID)
            End Sub)
        End Function

        Private Sub WriteValues()
            Db.Run(Owner, "Delete From UFD1 Where TableID = @t and FieldID = @f", "@t", TableName, "@f", FieldID)
            ValidValues.ForEach(Sub(n) If ValidValues.Value <> "" Then Db.Run(Owner, "Insert Into UFD1 (TableID, FieldID, IndexID, FldValue, Descr) Values (@t, @f, @i, @v, @d)",
                "@t", TableName, "@f", FieldID, "@i", n - 1, "@v", ValidValues.Value, "@d", ValidValues.Description))
        End Sub
    End Class

    ''' <summary>The valid values of a user-defined field.</summary>
    Public Class ValidValuesMD
        Inherits MetadataLines

        Friend Sub New()
            Start()
        End Sub

        Public Property Value As String = ""
        Public Property Description As String = ""
    End Class

    ''' <summary>An entry of the user authorization tree (OUPT), with its forms (UPT1).</summary>
    Public Class UserPermissionTree
        Friend ReadOnly Owner As Company
        Private Shared ReadOnly Map As New RowMap("OUPT", {"AbsId"}, "PermissionID", "AbsId", "Name", "Name", "ParentID", "FathId", "Options", "Options", "IsItem", "IsItem")
        Private Shared ReadOnly Forms As New RowMap("UPT1", {}, "FormType", "FormId")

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
            If Not Map.Load(Owner, Me, PermissionID) Then Return False
            UserPermissionForms.Load(Db.Rows(Owner, "Select * From UPT1 Where PermId = @p Order By VisOrder", "@p", PermissionID), Forms)
            Return True
        End Function

        ''' <summary>A parent, when given, must exist.</summary>
        Public Function Add() As Integer
            Return Attempt(Owner, Sub()
                Need("PermissionID", PermissionID, "Name", Name)
                If Map.Exists(Owner, PermissionID) Then Throw Duplicate(Map)
                If ParentID <> "" AndAlso Not Map.Exists(Owner, ParentID) Then Throw Invalid("Parent permission " & ParentID & " does not exist")
                Map.Insert(Owner, Me)
                UserPermissionForms.ForEach(Sub(n) If UserPermissionForms.FormType <> "" Then Db.Run(Owner, "Insert Into UPT1 (PermId, FormId, VisOrder) Values (@p, @f, @n)",
                    "@p", PermissionID, "@f", UserPermissionForms.FormType, "@n", n))
            End Sub)
        End Function

        ''' <summary>Removes the entry with its forms and the users' permissions for it (USR3).</summary>
        Public Function Remove() As Integer
            Return Attempt(Owner, Sub()
                If Not Map.Exists(Owner, PermissionID) Then Throw NotFound(Map)
                Db.Run(Owner, "Delete From OUPT Where AbsId = @p; Delete From UPT1 Where PermId = @p; Delete From USR3 Where PermId = @p", "@p", PermissionID)
            End Sub)
        End Function
    End Class

    Public Class UserPermissionForms
        Inherits MetadataLines

        Friend Sub New()
            Start()
        End Sub

        Public Property FormType As String = ""
    End Class

    ''' <summary>A user of the company (OUSR).</summary>
    Public Class Users
        Friend ReadOnly Owner As Company
        Private Shared ReadOnly Map As New RowMap("OUSR", {"USERID"}, "eMail", "E_Mail", "MobilePhoneNumber", "PortNum")

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public Property eMail As String = ""
        Public Property MobilePhoneNumber As String = ""

        Public Function GetByKey(UserKey As Integer) As Boolean
            Return Map.Load(Owner, Me, UserKey)
        End Function
    End Class

End Namespace
