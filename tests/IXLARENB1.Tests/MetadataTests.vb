Imports IXLAREN
Imports SAPbobsCOM

''' <summary>Company metadata as an add-on installs and removes it: J35-J38 (and the UDO numbering of J40).</summary>
Public Class MetadataTests
    ''' <summary>
    ''' xUnit builds a new instance for each fact, so every test here starts from this
    ''' Connect(False).
    ''' </summary>
    Public Sub New()
        TestData.Connect(False)
    End Sub

    Private Shared Function Value(query As String) As Object
        ' Runs the statement straight on the engine and returns the first column of the first row.
        ' It is also used for plain inserts.
        Return SqlServerStandIn.Engine.Instance.ExecuteScalar(query)
    End Function

    Private Shared Function Fails(job As Action) As String
        Return Assert.ThrowsAny(Of Exception)(job).Message
    End Function

    Private Shared Function Tables(ParamArray nameTypes() As String) As ArrayList
        ' Builds table XML from name and type pairs, so Tables("A", "NoObject", "B", "Document")
        ' gives two Table elements, each described as "<name> table". With an odd count, the
        ' integer division drops the last name.
        Return B1.userTables_loadFromXml("<Root><Tables>" & String.Join("", Enumerable.Range(0, nameTypes.Length \ 2).Select(
            Function(i) String.Format("<Table Name='{0}' Desc='{0} table' Type='{1}'/>", nameTypes(2 * i), nameTypes(2 * i + 1)))) & "</Tables></Root>")
    End Function

    <Fact>
    Public Sub J35_user_tables_from_xml_are_created_with_their_system_columns_and_removed()
        ' With feature "v1", the table marked feature='v2' is left out, giving 2 definitions. The
        ' Type text becomes a BoUTBTableType value, and the lowercase "m35lin" is stored as
        ' "M35LIN".
        Dim defs = B1.userTables_loadFromXml("<Root><Tables><Table Name='M35DOC' Desc='M35 documents' Type='Document'/>" &
            "<Table Name='m35lin' Desc='M35 lines' Type='DocumentLines'/><Table Name='M35NEW' Desc='Later' Type='NoObject' feature='v2'/></Tables></Root>", "v1")
        Assert.Equal(2, defs.Count)
        Assert.Equal(BoUTBTableType.bott_DocumentLines, defs(1)("Type"))
        ' Adding the same definitions a second time does not throw.
        B1.userTables_Add(defs)
        B1.userTables_Add(defs)
        Assert.True(B1.User_Table_Exists("M35DOC"))
        Assert.Equal("M35 lines", B1.User_Table_Get_Description("@M35LIN"))
        ' A Document table gets DocNum, and a DocumentLines table gets LineId. OUTB records the
        ' lines table's ObjectType as "4".
        Assert.True(B1.SQL_FieldExists("@M35DOC", "DocNum"))
        Assert.True(B1.SQL_FieldExists("@M35LIN", "LineId"))
        Assert.Equal("4", Value("Select ObjectType From OUTB Where TableName = 'M35LIN'"))

        ' Removing twice does not throw. Afterwards the tables and their OUTB rows are gone.
        B1.userTables_remove(defs)
        B1.userTables_remove(defs)
        Assert.False(B1.User_Table_Exists("M35DOC"))
        Assert.False(B1.SQL_TableExists("@M35LIN"))
        Assert.Equal(0, Value("Select Count(*) From OUTB Where TableName Like 'M35%'"))
    End Sub

    <Fact>
    Public Sub J35_a_table_the_company_refuses_or_a_wrong_type_stops_the_run()
        ' A wrong Type is caught while loading. An empty Desc loads fine, but the company refuses
        ' it at Add with −5002 and "TableDescription is missing", and no table is left behind.
        Assert.Contains("Invalid value for attribute Type", Fails(Sub() Tables("M35BAD", "Lines")))
        Dim defs = B1.userTables_loadFromXml("<Root><Tables><Table Name='M35NODESC' Desc='' Type='NoObject'/></Tables></Root>")
        Dim message = Fails(Sub() B1.userTables_Add(defs))
        Assert.Contains("-5002", message)
        Assert.Contains("TableDescription is missing", message)
        Assert.False(B1.User_Table_Exists("M35NODESC"))
    End Sub

    <Fact>
    Public Sub J36_user_fields_from_xml_add_columns_with_valid_values_and_are_removed()
        ' The user fields need M36T to exist first; the table is removed at the end.
        B1.userTables_Add(Tables("M36T", "NoObject"))
        ' TableName 'M36T' is addressed as "@M36T", while SystemTable='Y' keeps OITM as is.
        ' SubType Quantity is stored as EditType 'Q', and DefaultValue 'R' fills new rows.
        Dim defs = B1.userFields_loadFromXml("<Root><Fields>" &
            "<Field TableName='M36T' Name='Color' Desc='Colour' Type='Alpha' EditSize='5' Mandatory='Y' DefaultValue='R'>" &
            "<ValidValues><V Value='R' Desc='Red'/><V Value='B' Desc='Blue'/></ValidValues></Field>" &
            "<Field TableName='OITM' SystemTable='Y' Name='M36Qty' Desc='Qty' Type='Numeric' SubType='Quantity'/></Fields></Root>")
        B1.userFields_Add(defs)
        B1.userFields_Add(defs)
        Assert.True(B1.User_Field_Exists("@M36T", "Color"))
        Assert.True(B1.User_Field_Exists("OITM", "M36Qty"))
        Dim valid = B1.User_Fields_Get_ValidValues("@M36T", "Color")
        Assert.Equal(2, valid.Count)
        Assert.Equal("Blue", valid("B"))
        ' The inserted row names no U_Color, so it takes the default "R".
        Value("Insert Into [@M36T] (Code, Name) Values ('1', 'one')")
        Assert.Equal("R", Value("Select U_Color From [@M36T] Where Code = '1'"))
        Assert.Equal("Q", Value("Select EditType From CUFD Where TableID = 'OITM' and AliasID = 'M36Qty'"))

        ' The new description is stored in CUFD. The read-back uses the "U_" alias.
        B1.User_Field_SetDesc("@M36T", "Color", "Shade")
        Assert.Equal("Shade", B1.userFieldGetDescription("@M36T", "U_Color"))
        ' A single float field is added directly. Get_FieldID returns True and passes the id out
        ' through its ByRef argument, giving 1 here.
        B1.User_Field_Add("@M36T", "Size", "Size", BoFieldTypes.db_Float)
        Dim id As Integer
        Assert.True(B1.User_Field_Get_FieldID("@M36T", "Size", id))
        Assert.Equal(1, id)
        B1.User_Field_Remove("@M36T", "Size")
        Assert.False(B1.User_Field_Exists("@M36T", "Size"))

        ' Removing the definitions clears both CUFD and the UFD1 valid-value rows for the table.
        B1.userFields_remove(defs)
        Assert.False(B1.User_Field_Exists("@M36T", "Color"))
        Assert.False(B1.User_Field_Exists("OITM", "M36Qty"))
        Assert.Equal(0, Value("Select Count(*) From CUFD Where TableID = '@M36T'"))
        Assert.Equal(0, Value("Select Count(*) From UFD1 Where TableID = '@M36T'"))
        B1.userTables_remove(Tables("M36T", "NoObject"))
    End Sub

    <Fact>
    Public Sub J36_fields_the_company_refuses_or_wrong_attributes_stop_the_run()
        ' An unknown field Type is caught at load time, naming the field. A field on a table that
        ' does not exist is refused at Add with −5002, naming that table.
        Assert.Contains("in field M36X", Fails(Sub() B1.userFields_loadFromXml("<Root><Fields><Field TableName='M36T' Name='M36X' Type='Text'/></Fields></Root>")))
        Dim noTable = Fails(Sub() B1.userFields_Add(B1.userFields_loadFromXml("<Root><Fields><Field TableName='M36NONE' Name='A' Type='Alpha'/></Fields></Root>")))
        Assert.Contains("-5002", noTable)
        Assert.Contains("M36NONE", noTable)
        B1.userTables_Add(Tables("M36M", "NoObject"))
        ' A mandatory field with no DefaultValue is refused, and nothing is created. Reading its
        ' valid values afterwards throws "does not exist".
        Assert.Contains("cannot add field", Fails(Sub() B1.userFields_Add(B1.userFields_loadFromXml(
            "<Root><Fields><Field TableName='M36M' Name='Must' Type='Alpha' Mandatory='Y'/></Fields></Root>"))))
        Assert.False(B1.User_Field_Exists("@M36M", "Must"))
        Assert.Contains("Field Must does not exist", Fails(Sub() B1.User_Fields_Get_ValidValues("@M36M", "Must")))
        B1.userTables_remove(Tables("M36M", "NoObject"))
    End Sub

    <Fact>
    Public Sub J37_user_objects_from_xml_are_registered_with_child_tables_and_columns()
        ' Creates a MasterData header and two MasterDataLines tables, then puts one row into M37L
        ' before the object is registered.
        B1.userTables_Add(Tables("M37H", "MasterData", "M37L", "MasterDataLines", "M37M", "MasterDataLines"))
        Value("Insert Into [@M37L] (Code, LineId) Values ('old', 1)")
        Dim defs = B1.userObjects_loadFromXml("<Root><Objects><Object Code='M37' Name='M37 object' TableName='M37H' Type='MasterData' CanFind='Y' CanDelete='N'>" &
            "<ChildTables><T Name='M37L'/></ChildTables><FindColumns><C Name='Code' Desc='Code'/><C Name='Name'/></FindColumns>" &
            "<FormColumns><C Name='Code' Desc='Code'/></FormColumns></Object></Objects></Root>")
        ' Registration writes the flags to OUDO ("YN"), the child table to UDO1, and the find
        ' columns to UDO2 in their listed order. It empties @M37L, and numbering starts at
        ' DocEntry 1.
        B1.userObjects_Add(defs)
        Assert.True(B1.User_Object_Exists("M37"))
        Assert.Equal("M37H", B1.User_Object_Get_Table_Name("M37"))
        ' User_Object_Get_Table_Name gives the bare name, while userObjectGetTableName adds "@".
        Assert.Equal("@M37H", B1.userObjectGetTableName("M37"))
        Assert.Equal("YN", Value("Select CanFind || CanDelete From OUDO Where Code = 'M37'"))
        Assert.Equal("M37L", Value("Select TableName From UDO1 Where Code = 'M37'"))
        Assert.Equal("Code,Name", Value("Select group_concat(ColAlias) From (Select ColAlias From UDO2 Where Code = 'M37' Order By ColumnNum)"))
        Assert.Equal(0, Value("Select Count(*) From [@M37L]"))
        Assert.Equal(1, B1.BusinessObject_Get_Next_DocEntry("M37"))

        ' ChildTables is a ';'-separated list of "table,logName" pairs, and an empty logName is
        ' allowed. Adding again updates the object, and M37M becomes SonNum 2 with "AM37M".
        defs(0)("ChildTables") = "M37L,;M37M,AM37M"
        B1.userObjects_Add(defs)
        Assert.Equal("AM37M", Value("Select LogName From UDO1 Where Code = 'M37' and SonNum = 2"))
        B1.User_Objects_SetName("M37", "M37 renamed")
        Assert.Equal("M37 renamed", B1.userObjectGetName("M37"))
        Assert.Equal(2, Value("Select Count(*) From UDO1 Where Code = 'M37'"))

        ' Removing twice does not throw and also deletes the ONNM numbering row. Renaming a
        ' removed object throws "not found".
        B1.userObjects_remove(defs)
        B1.userObjects_remove(defs)
        Assert.False(B1.User_Object_Exists("M37"))
        Assert.Equal(0, Value("Select Count(*) From ONNM Where ObjectCode = 'M37'"))
        Assert.Contains("not found", Fails(Sub() B1.User_Objects_SetName("M37", "x")))
        B1.userTables_remove(Tables("M37H", "MasterData", "M37L", "MasterDataLines", "M37M", "MasterDataLines"))
    End Sub

    <Fact>
    Public Sub J37_an_object_on_a_missing_or_wrong_table_is_refused_and_a_filled_table_is_emptied()
        ' An object on a missing table is refused with "does not exist". A MasterData object on a
        ' Document table is refused with −5002, and no object is left.
        Assert.Contains("does not exist", Fails(Sub() B1.userObjects_Add(B1.userObjects_loadFromXml(
            "<Root><Objects><Object Code='M37X' Name='X' TableName='M37NONE' Type='MasterData'/></Objects></Root>"))))
        B1.userTables_Add(Tables("M37D", "Document"))
        Dim wrongType = Fails(Sub() B1.userObjects_Add(B1.userObjects_loadFromXml(
            "<Root><Objects><Object Code='M37X' Name='X' TableName='M37D' Type='MasterData'/></Objects></Root>")))
        Assert.Contains("-5002", wrongType)
        Assert.False(B1.User_Object_Exists("M37X"))

        TestData.Connect(True)
        ' @M37D holds one row before registration. With the second argument True, registration
        ' succeeds and the table ends up empty.
        Value("Insert Into [@M37D] (DocEntry, DocNum) Values (1, 1)")
        Dim defs = B1.userObjects_loadFromXml("<Root><Objects><Object Code='M37D' Name='D' TableName='M37D' Type='Document'/></Objects></Root>")
        B1.userObjects_Add(defs, True)
        Assert.True(B1.User_Object_Exists("M37D"))
        Assert.Equal(0, Value("Select Count(*) From [@M37D]"))
        B1.userObjects_remove(defs)
        B1.userTables_remove(Tables("M37D", "Document"))
    End Sub

    <Fact>
    Public Sub J38_permissions_from_xml_are_added_with_their_forms_and_removed()
        ' Each tag key found in a Name is replaced with its value, so "[[APP]] root" becomes "M38
        ' app root".
        Dim tags As New MyHash From {{"[[APP]]", "M38 app"}}
        Dim defs = B1.userPermissions_loadFromXml("<Root><Permissions><P ID='M38' Name='[[APP]] root' Options='FullNone'/>" &
            "<P ID='M38_1' Name='Orders' Options='FullReadNone' ParentID='M38' IsItem='Y'><Forms><F Type='M38F1'/><F Type='M38F2'/></Forms></P></Permissions></Root>", tags)
        ' Adding twice does not throw. Options FullNone is stored as 1. The child keeps its
        ' ParentID and IsItem, and its forms keep their listed order in UPT1.
        B1.userPermissions_Add(defs)
        B1.userPermissions_Add(defs)
        Assert.Equal("M38 app root", Value("Select Name From OUPT Where AbsId = 'M38'"))
        Assert.Equal(1, Value("Select Options From OUPT Where AbsId = 'M38'"))
        Assert.Equal("M38Y", Value("Select FathId || IsItem From OUPT Where AbsId = 'M38_1'"))
        Assert.Equal("M38F1,M38F2", Value("Select group_concat(FormId) From (Select FormId From UPT1 Where PermId = 'M38_1' Order By VisOrder)"))

        ' A user's grant on M38_1 in USR3 is removed together with the permissions, and removing
        ' twice does not throw.
        Value("Insert Into USR3 (UserLink, PermId, Permission) Values (1, 'M38_1', 'F')")
        B1.userPermissions_Remove(defs)
        B1.userPermissions_Remove(defs)
        Assert.Equal(0, Value("Select Count(*) From OUPT Where AbsId Like 'M38%'"))
        Assert.Equal(0, Value("Select Count(*) From UPT1 Where PermId Like 'M38%'"))
        Assert.Equal(0, Value("Select Count(*) From USR3 Where PermId Like 'M38%'"))
    End Sub

    <Fact>
    Public Sub J38_wrong_definitions_and_a_missing_parent_stop_the_run()
        ' Options 'Read' is refused at load time. A missing Name and an unknown ParentID are
        ' refused at Add, the latter naming "M38NONE", and no OUPT row is left.
        Assert.Contains("Options", Fails(Sub() B1.userPermissions_loadFromXml("<Root><Permissions><P ID='M38B' Name='B' Options='Read'/></Permissions></Root>")))
        Assert.Contains("Name was not specified", Fails(Sub() B1.userPermissions_Add(B1.userPermissions_loadFromXml(
            "<Root><Permissions><P ID='M38B' Options='FullNone'/></Permissions></Root>"))))
        Dim orphan = Fails(Sub() B1.userPermissions_Add(B1.userPermissions_loadFromXml(
            "<Root><Permissions><P ID='M38C' Name='C' Options='FullNone' ParentID='M38NONE'/></Permissions></Root>")))
        Assert.Contains("M38NONE", orphan)
        Assert.Equal(0, Value("Select Count(*) From OUPT Where AbsId Like 'M38%'"))
    End Sub
End Class
