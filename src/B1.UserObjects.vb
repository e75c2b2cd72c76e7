' Creates, updates, renames, looks up and removes SAP Business One user-defined objects, and adds
' user tables, through the DI API company object com. It also turns an XML definition into the
' property lists those routines consume. userObjects_loadFromXml produces an ArrayList of
' Hashtables, one per object, with child tables and columns packed into "name,extra;name,extra"
' strings that userObjects_Add later splits apart. The add, remove and table routines fetch a
' fresh metadata object for each entry, release the previous one first, and release the last one
' in Finally. Nonzero results from Add, Update and Remove are raised as exceptions carrying
' CompanyLastErrorString.
Imports System.Xml

Partial Public Module B1

    ''' <summary>
    ''' Each Hashtable must hold Name, TableName, Code and Type, and its table must already exist.
    ''' An object that already exists only gets its missing child tables appended; a new one is
    ''' built from all properties and added. When truncateTableWhenNonEmpty is False and the main
    ''' table holds rows, the user is asked before it is truncated. A refusal returns at once,
    ''' leaving later entries in the list unprocessed.
    ''' </summary>
    Public Sub userObjects_Add(ByRef objects As ArrayList, ByRef progressBar As SAPbouiCOM.ProgressBar, ByVal TotalProgress As Double, Optional ByVal truncateTableWhenNonEmpty As Boolean = False)
        Dim Value As Double
        Dim incrementValue As Double

        Dim obj As SAPbobsCOM.UserObjectsMD = Nothing
        Dim version As Integer = com.Version
        Try

            If progressBar IsNot Nothing Then
                ' The increment is kept as a Double and only rounded when written, so fractions
                ' accumulate. TotalProgress 10 over 3 objects moves a bar starting at 0 to 3, 7
                ' and 10 (3.33, 6.67 and 10 rounded by CInt). With no objects the loop never runs,
                ' so the bar is not touched.
                incrementValue = TotalProgress / objects.Count
                Value = progressBar.Value
            End If

            For Each properties As System.Collections.Hashtable In objects
                Dim code As String
                ' The previous iteration's metadata object is released before a new one is
                ' fetched, so only one UserObjectsMD is held at a time; Finally releases the last.
                releaseBusinessObject(obj)
                obj = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserObjectsMD)
                If properties("Name") Is Nothing Then Throw New Exception("Object name was not specified")
                If properties("TableName") Is Nothing Then Throw New Exception("Table name was not specified in object " & properties("Name").ToString)
                If properties("Code") Is Nothing Then Throw New Exception("Code was not specified in object " & properties("Name").ToString)
                If properties("Type") Is Nothing Then Throw New Exception("Object type was not specified in object " & properties("Name").ToString)

                code = properties("Code").ToString

                If progressBar IsNot Nothing Then
                    Value += incrementValue
                    progressBar.Value = CInt(Value)
                    progressBar.Text = "Adding Object " & properties("Code").ToString
                End If

                ' The main table must be created beforehand; a missing table aborts the whole run
                ' with an exception, including entries not yet reached.
                Dim tableExists As Boolean = User_Table_Exists(properties("TableName").ToString)
                If Not tableExists Then Throw New Exception("Table " & properties("TableName").ToString & " does not exist when processing object " & properties("Name").ToString)

                ' For an existing object only child tables are reconciled and every other property
                ' in the Hashtable is ignored, so a changed FindColumns or Name for a registered
                ' code has no effect here.
                If User_Object_Exists(code) Then
                    If properties("ChildTables") IsNot Nothing Then
                        ' Loaded so its current child tables can be compared by name; an entry
                        ' matches when the text before its first comma equals an existing
                        ' TableName.
                        obj.GetByKey(properties("Code").ToString)
                        Dim existingTableNames As New ArrayList
                        For i As Integer = 0 To obj.ChildTables.Count - 1
                            obj.ChildTables.SetCurrentLine(i)
                            existingTableNames.Add(obj.ChildTables.TableName)
                        Next

                        Dim tables As String() = properties("ChildTables").ToString.Split(";"c)
                        Dim addedAtLeastOne As Boolean = False
                        For Each tableI As String In tables
                            If existingTableNames.Contains(tableI.Split(","c)(0)) Then Continue For
                            addedAtLeastOne = True
                            ' RemoveEmptyEntries drops the empty log part that
                            ' userObjects_loadFromXml writes for a child without LogTableName, so
                            ' "T2," yields one part and no log table is set.
                            Dim splitted As String() = tableI.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
                            ' Lines already loaded are occupied, so a new line is appended before
                            ' it is filled; the new-object branch below fills the current line
                            ' first and calls Add afterwards.
                            obj.ChildTables.Add()
                            obj.ChildTables.TableName = splitted(0)
                            ' The child table is emptied before it is attached, with any ] in the
                            ' name doubled so it stays inside the bracketed identifier.
                            Run_Query("Delete from [@" & splitted(0).Replace("]", "]]") & "]", False)
                            If splitted.Length = 2 Then
                                obj.ChildTables.LogTableName = splitted(1)
                            End If
                        Next
                        ' Update is skipped when every listed child table was already attached, so
                        ' a rerun with an unchanged definition makes no Update call.
                        If addedAtLeastOne Then
                            If obj.Update <> 0 Then
                                Throw New Exception(CompanyLastErrorString)
                            End If
                        End If
                    End If
                Else
                    ' EnableEnhancedForm is only set when com.Version is at least 882068; below
                    ' that any EnhancedForm property is ignored. The value is uppercased, so "y"
                    ' works, and defaults to "N" when absent; anything else throws.
                    If version >= 882068 Then
                        Dim enhancedForm As String = "N"
                        If properties.ContainsKey("EnhancedForm") AndAlso properties("EnhancedForm") IsNot Nothing Then
                            enhancedForm = properties("EnhancedForm").ToString.ToUpper
                        End If
                        Select Case enhancedForm
                            Case "Y"
                                obj.EnableEnhancedForm = SAPbobsCOM.BoYesNoEnum.tYES
                            Case "N"
                                obj.EnableEnhancedForm = SAPbobsCOM.BoYesNoEnum.tNO
                            Case Else
                                Throw New Exception("Invalid value (" & enhancedForm & ") for 'EnhancedForm' property in object " & code)
                        End Select
                    End If
                    ' When loaded from XML, these flags arrive already converted to BoYesNoEnum by
                    ' User_Object_Translate_Attribute, so they are assigned as they are.
                    If properties("CanCancel") IsNot Nothing Then obj.CanCancel = properties("CanCancel")
                    If properties("CanClose") IsNot Nothing Then obj.CanClose = properties("CanClose")
                    If properties("CanCreateDefaultForm") IsNot Nothing Then obj.CanCreateDefaultForm = properties("CanCreateDefaultForm")
                    If properties("CanDelete") IsNot Nothing Then obj.CanDelete = properties("CanDelete")
                    If properties("CanFind") IsNot Nothing Then obj.CanFind = properties("CanFind")
                    If properties("CanLog") IsNot Nothing Then obj.CanLog = properties("CanLog")
                    If properties("CanYearTransfer") IsNot Nothing Then obj.CanYearTransfer = properties("CanYearTransfer")
                    If properties("ChildTables") IsNot Nothing Then
                        Dim tables() As String
                        ' Each entry is "Table" or "Table,LogTable". Splitting on the comma alone
                        ' keeps empty parts, so "T2," gives two parts and LogTableName is set to
                        ' the empty second part.
                        tables = properties("ChildTables").ToString.Split(";"c)
                        For Each tableI As String In tables
                            Dim splitted() As String
                            splitted = tableI.Split(","c)
                            obj.ChildTables.TableName = splitted(0)
                            Run_Query("Delete from [@" & splitted(0).Replace("]", "]]") & "]", False)
                            If splitted.Length = 2 Then
                                obj.ChildTables.LogTableName = splitted(1)
                            End If
                            ' The current line is filled first and Add then opens the next one,
                            ' once per child table.
                            obj.ChildTables.Add()
                        Next
                    End If
                    obj.Code = properties("Code").ToString
                    If properties("ExtensionName") IsNot Nothing Then obj.ExtensionName = properties("ExtensionName").ToString
                    If properties("FindColumns") IsNot Nothing Then
                        ' Uses the same "Alias,Description;..." format as child tables; with only
                        ' one part the description is left unset. From XML a column without Desc
                        ' arrives as "Alias," and gets an empty description.
                        Dim coloumns As String() = properties("FindColumns").ToString.Split(";"c)
                        For Each coloumn As String In coloumns
                            Dim splitted As String() = coloumn.Split(","c)
                            If splitted.Length = 2 Then
                                obj.FindColumns.ColumnAlias = splitted(0)
                                obj.FindColumns.ColumnDescription = splitted(1)
                            Else
                                obj.FindColumns.ColumnAlias = splitted(0)
                            End If
                            obj.FindColumns.Add()
                        Next
                    End If
                    If properties("FormColumns") IsNot Nothing Then
                        Dim coloumns As String() = properties("FormColumns").ToString.Split(";"c)
                        For Each coloumn As String In coloumns
                            Dim splitted As String() = coloumn.Split(","c)
                            If splitted.Length = 2 Then
                                obj.FormColumns.FormColumnAlias = splitted(0)
                                obj.FormColumns.FormColumnDescription = splitted(1)
                            Else
                                obj.FormColumns.FormColumnAlias = splitted(0)
                            End If
                            obj.FormColumns.Add()
                        Next
                    End If
                    If properties("LogTableName") IsNot Nothing Then obj.LogTableName = properties("LogTableName").ToString
                    If properties("ManageSeries") IsNot Nothing Then obj.ManageSeries = properties("ManageSeries")
                    obj.Name = properties("Name").ToString
                    obj.ObjectType = properties("Type")
                    If properties("OverwriteDllfile") IsNot Nothing Then obj.OverwriteDllfile = properties("OverwriteDllfile")
                    obj.TableName = properties("TableName").ToString

                    ' User tables are addressed with an @ prefix in SQL, so TableName "XYZ" is
                    ' checked as [@XYZ]; ] is doubled to stay inside the brackets.
                    Dim fullTableName As String = "@" & properties("TableName").ToString
                    If SQL_Exists("select * from [" & fullTableName.Replace("]", "]]") & "]") Then
                        If Not truncateTableWhenNonEmpty Then
                            ' Declining the prompt leaves the table and the object untouched and
                            ' returns from the whole method; Finally still releases obj.
                            If Not Prompt_Yes_No(My.Resources.prTableNeedsBeEmptiedToCreateObject, fullTableName) Then
                                Return
                            End If
                        End If
                        ' Rows are removed only after the check or the user's consent, immediately
                        ' before the object is added.
                        sql.get_table(fullTableName).truncate()
                    End If

                    If obj.Add <> 0 Then
                        Throw New Exception(CompanyLastErrorString)
                    End If
                End If

            Next
        Finally
            releaseBusinessObject(obj)
        End Try
    End Sub

    ''' <summary>
    ''' Entries need only Code, and codes that are not registered are skipped. The progress bar
    ''' still advances for them because it is updated before the lookup. The first failed Remove
    ''' aborts the loop with the code in the message.
    ''' </summary>
    Public Sub userObjects_remove(ByRef objects As ArrayList, Optional ByRef progressbar As SAPbouiCOM.ProgressBar = Nothing, Optional ByVal TotalProgress As Double = 0)
        Dim obj As SAPbobsCOM.UserObjectsMD = Nothing
        Dim Value As Double
        Dim incrementValue As Double
        Try

            If progressbar IsNot Nothing Then
                incrementValue = TotalProgress / objects.Count
                Value = progressbar.Value
            End If

            For Each properties As System.Collections.Hashtable In objects
                releaseBusinessObject(obj)
                obj = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserObjectsMD)
                If properties("Code") Is Nothing Then Throw New Exception("Code was not specified")

                If progressbar IsNot Nothing Then
                    Value += incrementValue
                    progressbar.Value = CInt(Value)
                    progressbar.Text = "Removing Object " & properties("Code").ToString
                End If

                If Not obj.GetByKey(properties("Code").ToString) Then Continue For

                If obj.Remove <> 0 Then Throw New Exception("Error removing object " & properties("Code") & ": " & vbNewLine & CompanyLastErrorString)

            Next
        Finally
            releaseBusinessObject(obj)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the object by code, replaces only its Name and saves with Update; an unknown code
    ''' throws instead of creating anything.
    ''' </summary>
    Public Sub User_Objects_SetName(ByVal ObjectCode As String, ByVal NewName As String)
        Dim UserObject As SAPbobsCOM.UserObjectsMD = Nothing
        Try

            UserObject = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserObjectsMD)

            If Not UserObject.GetByKey(ObjectCode) Then
                Throw New Exception("Object " & ObjectCode & " not found")
            End If

            UserObject.Name = NewName

            If UserObject.Update <> 0 Then Throw New Exception(CompanyLastErrorString)

        Finally
            releaseBusinessObject(UserObject)

        End Try
    End Sub

    ''' <summary>
    ''' Existence is the result of GetByKey on a freshly fetched metadata object, which is released
    ''' before returning.
    ''' </summary>
    Public Function User_Object_Exists(ByVal Code As String) As Boolean
        Dim UserObject As SAPbobsCOM.UserObjectsMD = Nothing
        Dim ret As Boolean

        Try

            UserObject = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserObjectsMD)

            ret = UserObject.GetByKey(Code)

        Finally
            releaseBusinessObject(UserObject)
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Expects a Root element holding an Objects element whose children each describe one object.
    ''' Every attribute becomes a Hashtable entry through User_Object_Translate_Attribute. When
    ''' featuresListToKeep is a comma-separated list other than "*", removeFeaturesFromXML is
    ''' applied to the document before objects are read; Nothing or "*" keeps everything.
    ''' </summary>
    Public Function userObjects_loadFromXml(ByVal XMLContent As String, Optional ByVal featuresListToKeep As String = Nothing) As ArrayList
        Dim XMLDoc As New Xml.XmlDocument
        XMLDoc.LoadXml(XMLContent)

        If featuresListToKeep IsNot Nothing AndAlso featuresListToKeep <> "*" Then
            Dim requested As String() = featuresListToKeep.Split(","c)
            Dim rootNode As XmlNode = XMLDoc.DocumentElement
            removeFeaturesFromXML(XMLDoc, rootNode, requested)
        End If

        userObjects_loadFromXml = New ArrayList

        Dim objects As XmlNodeList = XMLDoc.SelectNodes("/Root/Objects/*")

        Dim obj As XmlNode
        For Each obj In objects

            Dim properties As Hashtable
            properties = New Hashtable

            Dim attrib As XmlAttribute
            For Each attrib In obj.Attributes
                properties.Add(attrib.Name, User_Object_Translate_Attribute(attrib.Name, attrib.Value))
            Next

            ' Only ChildTables, FormColumns and FindColumns children are accepted; any other child
            ' node, including a comment or text placed directly under the object element, throws.
            ' A second node of the same name makes Hashtable.Add throw on the duplicate key.
            If obj.HasChildNodes Then
                Dim subNode As XmlNode
                For Each subNode In obj.ChildNodes
                    If subNode.Name = "ChildTables" Then
                        If subNode.HasChildNodes Then
                            Dim ChildTablesContent As String = Nothing
                            Dim entryNode As XmlNode
                            For Each entryNode In subNode.ChildNodes
                                ' Comments inside the list are skipped, so a ChildTables node
                                ' containing only comments stores a Nothing value, which
                                ' userObjects_Add treats as absent.
                                If entryNode.NodeType = XmlNodeType.Comment Then Continue For
                                Dim name As String = Nothing
                                Dim LogTable As String = Nothing
                                Dim entryAttrib As XmlAttribute
                                For Each entryAttrib In entryNode.Attributes
                                    If entryAttrib.Name = "Name" Then
                                        name = entryAttrib.Value
                                    ElseIf entryAttrib.Name = "LogTableName" Then
                                        LogTable = entryAttrib.Value
                                    End If
                                Next
                                If name Is Nothing Then Throw New Exception("No Name specified for child table in object definition")

                                ' Concatenating to Nothing yields just the right side, and a
                                ' missing LogTableName concatenates as empty. Entries T1 with log
                                ' L1 and T2 without therefore produce "T1,L1;T2,".
                                If ChildTablesContent Is Nothing Then
                                    ChildTablesContent &= name & "," & LogTable
                                Else
                                    ChildTablesContent &= ";" & name & "," & LogTable
                                End If
                            Next
                            properties.Add(subNode.Name, ChildTablesContent)
                        End If

                    ElseIf subNode.Name = "FormColumns" Or subNode.Name = "FindColumns" Then
                        If subNode.HasChildNodes Then
                            Dim coloumnsTxt As String = Nothing
                            Dim entryNode As XmlNode
                            For Each entryNode In subNode.ChildNodes
                                If entryNode.NodeType = XmlNodeType.Comment Then Continue For
                                Dim name As String = Nothing, description As String = Nothing
                                Dim entryAttrib As XmlAttribute
                                For Each entryAttrib In entryNode.Attributes
                                    If entryAttrib.Name = "Name" Then
                                        name = entryAttrib.Value
                                    ElseIf entryAttrib.Name = "Desc" Then
                                        description = entryAttrib.Value
                                    End If
                                Next
                                If name Is Nothing Then Throw New Exception("No Name specified for child table in object definition")

                                If coloumnsTxt Is Nothing Then
                                    ' Columns are packed the same way from Name and Desc, so
                                    ' Name="DocEntry" without Desc becomes "DocEntry,".
                                    coloumnsTxt &= name & "," & description
                                Else
                                    coloumnsTxt &= ";" & name & "," & description
                                End If
                            Next
                            properties.Add(subNode.Name, coloumnsTxt)
                        End If
                    Else
                        Throw New Exception("Field Subnode unsupported: " & subNode.Name)
                    End If
                Next
            End If

            userObjects_loadFromXml.Add(properties)

        Next
    End Function

    ''' <summary>
    ''' Matching is case sensitive. The yes/no flags accept exactly "Y" or "N" and become
    ''' BoYesNoEnum, and Type accepts "Document" or "MasterData" and becomes BoUDOObjType. Any other
    ''' value for these names throws, and every other attribute is returned as the original string.
    ''' </summary>
    Public Function User_Object_Translate_Attribute(ByVal Name As String, ByVal Value As String) As Object
        Select Case Name
            Case "CanCancel", "CanClose", "CanCreateDefaultForm", "CanDelete", "CanFind", "CanLog", "CanYearTransfer", "ManageSeries", "OverwriteDllfile"
                Select Case Value
                    Case "Y"
                        Return SAPbobsCOM.BoYesNoEnum.tYES
                    Case "N"
                        Return SAPbobsCOM.BoYesNoEnum.tNO
                    Case Else : Throw New Exception("Invalid value for attribute " & Name)
                End Select
            Case "Type"
                Select Case Value
                    Case "Document" : Return SAPbobsCOM.BoUDOObjType.boud_Document
                    Case "MasterData" : Return SAPbobsCOM.BoUDOObjType.boud_MasterData
                    Case Else : Throw New Exception("Invalid value for attribute " & Name)
                End Select
            Case Else
                Return Value
        End Select
    End Function

    ''' <summary>
    ''' Returns the TableName column of the first row as stored in OUDO, without the @ prefix. The
    ''' code is passed through TSQL_Escape inside an N'' literal, and the recordset is released in
    ''' Finally even after the return.
    ''' </summary>
    Public Function User_Object_Get_Table_Name(ByVal UDO_Code As String) As String
        Dim oRecordSet As SAPbobsCOM.Recordset = Nothing
        Try
            Dim SQLTxt As String
            SQLTxt = "Select TableName From OUDO Where Code = N'" & UDO_Code.TSQL_Escape & "' "
            oRecordSet = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            RecSet_DoQuery_Extended(oRecordSet, SQLTxt)

            Return oRecordSet.Fields.Item(0).Value.ToString

        Finally
            releaseBusinessObject(oRecordSet)
        End Try
    End Function

    ''' <summary>
    ''' Unlike User_Object_Get_Table_Name, this prefixes @ so the result can be used directly as the
    ''' table name in SQL.
    ''' </summary>
    Public Function userObjectGetTableName(ByVal objectCode As String) As String
        Dim SQLTxt As String = "Select TableName From OUDO Where Code = N'" & objectCode.TSQL_Escape & "' "
        Return "@" & CStr(Run_Scalar_Query(SQLTxt))
    End Function

    ''' <summary>
    ''' Reads the object's Name from OUDO by code, escaped the same way as the table-name lookups.
    ''' </summary>
    Public Function userObjectGetName(ByVal objectCode As String) As String
        Dim SQLTxt As String = "Select Name From OUDO Where Code = N'" & objectCode.TSQL_Escape & "' "
        Return CStr(Run_Scalar_Query(SQLTxt))
    End Function

    ''' <summary>
    ''' Overload without a progress bar; the TotalProgress of 0 is never used because the bar is
    ''' Nothing.
    ''' </summary>
    Public Sub userTables_Add(ByRef tables As ArrayList)
        Dim ProgressBar As SAPbouiCOM.ProgressBar = Nothing
        userTables_Add(tables, ProgressBar, 0)
    End Sub

    ''' <summary>
    ''' Each Hashtable needs Name, and for tables not yet present also Desc, read with ToString, and
    ''' Type, assigned as-is to TableType. Tables that already exist are skipped after the progress
    ''' bar has moved, so a rerun adds only the missing tables.
    ''' </summary>
    Public Sub userTables_Add(ByRef tables As ArrayList, ByRef ProgressBar As SAPbouiCOM.ProgressBar, ByVal TotalProgress As Double)
        Dim Value As Double
        Dim incrementValue As Double
        Dim tbl As SAPbobsCOM.UserTablesMD = Nothing
        Try
            If ProgressBar IsNot Nothing Then
                incrementValue = TotalProgress / tables.Count
                Value = ProgressBar.Value
            End If

            For Each properties As System.Collections.Hashtable In tables
                releaseBusinessObject(tbl)

                tbl = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
                If properties("Name") Is Nothing Then Throw New Exception("Cannot add table where table name was not specified")
                If ProgressBar IsNot Nothing Then
                    Value += incrementValue
                    ProgressBar.Value = CInt(Value)
                    ProgressBar.Text = "Adding Table " & properties("Name").ToString
                End If

                Dim userTableAlreadyExists As Boolean = User_Table_Exists(properties("Name").ToString)
                If userTableAlreadyExists Then Continue For
                tbl.TableName = properties("Name").ToString
                tbl.TableDescription = properties("Desc").ToString
                tbl.TableType = properties("Type")
                If tbl.Add <> 0 Then Throw New Exception(CompanyLastErrorString)

            Next
        Finally
            releaseBusinessObject(tbl)
        End Try
    End Sub

End Module
