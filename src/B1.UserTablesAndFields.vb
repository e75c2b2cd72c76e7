' Creates and removes user-defined tables and fields through the SAPbobsCOM company object com,
' with definitions read from XML. The loaders turn each child of /Root/Tables or /Root/Fields into
' a Hashtable keyed by attribute name, and the batch routines walk such lists. They skip tables or
' fields that are already absent or present, so the same list can be applied again. A field is
' found by querying CUFD for its FieldID and then fetched with GetByKey(table, id) before it is
' updated or removed. Batch routines release the previous metadata object before fetching the
' next, and release the last one in Finally.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports IXLAREN.Library

Partial Public Module B1

#Region "User tables"

    ''' <summary>
    ''' Removes each table described in Tables, where each item is a Hashtable that must hold a
    ''' "Name" entry. Stops at the first failure with the company's last error text, so tables
    ''' listed earlier stay removed. When a ProgressBar is passed, TotalProgress is shared evenly
    ''' across the items. For example, 30 over 3 tables with the bar at 10 shows 20, 30 and 40.
    ''' </summary>
    Public Sub userTables_remove(ByRef Tables As ArrayList, _
                                 Optional ByRef ProgressBar As SAPbouiCOM.ProgressBar = Nothing, _
                                 Optional ByVal TotalProgress As Double = 0)

        Dim tableDef As Hashtable
        Dim tableObj As UserTablesMD = Nothing
        Dim currentProgress As Double, incrementProgress As Double

        Try
            If Not ProgressBar Is Nothing Then
                ' With an empty list this divides by zero, but the loop never runs, so the result
                ' is never used.
                incrementProgress = TotalProgress / Tables.Count
                currentProgress = ProgressBar.Value
            End If

            For Each tableDef In Tables
                ' Frees the object from the previous pass so each table gets a fresh UserTablesMD;
                ' the Finally block releases the one left from the last pass.
                releaseBusinessObject(tableObj)
                tableObj = com.GetBusinessObject(BoObjectTypes.oUserTables)
                If tableDef("Name") Is Nothing Then
                    Throw New Exception("Cannot remove table where table name was not specified")
                End If
                ' Progress advances before the existence check, so tables that are skipped still
                ' move the bar.
                If Not ProgressBar Is Nothing Then
                    currentProgress += incrementProgress
                    ProgressBar.Value = currentProgress
                    ProgressBar.Text = "Removing Table " & tableDef("Name").ToString()
                End If
                ' A table that GetByKey cannot load is treated as already removed and skipped
                ' rather than reported.
                If Not tableObj.GetByKey(tableDef("Name").ToString()) Then
                    'Table does not exists
                    Continue For
                End If
                If tableObj.Remove <> 0 Then
                    Throw New Exception(String.Format("Error removing table {0}: {1}{2}", tableDef("Name"), vbNewLine, CompanyLastErrorString))
                End If
            Next
        Finally
            releaseBusinessObject(tableObj)
        End Try
    End Sub

    ''' <summary>
    ''' Relies on UserTables.Item throwing for an unknown name; any exception at all is reported as
    ''' False.
    ''' </summary>
    Public Function User_Table_Exists(ByVal TableName As String) As Boolean
        Dim UserTables As SAPbobsCOM.UserTables
        Dim UserTable As SAPbobsCOM.UserTable
        UserTables = com.UserTables
        Try
            UserTable = UserTables.Item(TableName)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Parses the XML into one Hashtable per element under /Root/Tables, whatever the element is
    ''' called, with values passed through User_Table_Translate_Attribute. featuresListToKeep is a
    ''' comma-separated list; Nothing or "*" keeps every feature, and anything else prunes the
    ''' document with removeFeaturesFromXML before reading.
    ''' </summary>
    Public Function userTables_loadFromXml(ByVal XMLContent As String, Optional ByVal featuresListToKeep As String = Nothing) As ArrayList
        Dim liste As New ArrayList

        Dim xdoc As New System.Xml.XmlDocument
        xdoc.LoadXml(XMLContent)

        'Remove XML features for unsupported versions
        If Not featuresListToKeep Is Nothing AndAlso Not featuresListToKeep = "*" Then
            Dim extractedFeatures() As String = featuresListToKeep.Split(",")
            removeFeaturesFromXML(xdoc, xdoc.DocumentElement, extractedFeatures)
        End If

        liste = New ArrayList
        Dim XmlTables As Xml.XmlNodeList = xdoc.SelectNodes("/Root/Tables/*")

        Dim xtable As Xml.XmlNode
        For Each xtable In XmlTables
            Dim table As New Hashtable
            Dim attribute As Xml.XmlAttribute
            For Each attribute In xtable.Attributes
                table.Add(attribute.Name, User_Table_Translate_Attribute(attribute.Name, attribute.Value))
            Next attribute
            liste.Add(table)
        Next xtable
        Return liste
    End Function

    ''' <summary>
    ''' Only the "Type" attribute is converted; every other attribute is returned as its original
    ''' string. For example, Type="MasterData" gives bott_MasterData, and any unknown Type text
    ''' throws.
    ''' </summary>
    Public Function User_Table_Translate_Attribute(ByVal Name As String, ByVal Value As String) As Object
        Select Case Name
            Case "Type"
                Select Case Value
                    Case "Document"
                        Return BoUTBTableType.bott_Document
                    Case "DocumentLines"
                        Return BoUTBTableType.bott_DocumentLines
                    Case "MasterData"
                        Return BoUTBTableType.bott_MasterData
                    Case "MasterDataLines"
                        Return BoUTBTableType.bott_MasterDataLines
                    Case "NoObject"
                        Return BoUTBTableType.bott_NoObject
                    Case Else
                        Throw New Exception("Invalid value for attribute " & Name)
                End Select
            Case Else
                Return Value
        End Select
    End Function

    Public Function User_Table_Get_Description(ByVal TableName As String) As String
        Dim oRS As SAPbobsCOM.Recordset = Nothing
        Dim sSQL As String
        Try
            oRS = com.GetBusinessObject(BoObjectTypes.BoRecordset)
            If TableName.Chars(0) = "@" Then TableName = TableName.Substring(1)

            ' Single quotes are doubled so that a name containing one stays inside the N'...'
            ' literal.
            sSQL = String.Format("Select Descr From OUTB Where TableName = N'{0}' ", Replace(TableName, "'", "''"))
            RecSet_DoQuery_Extended(oRS, sSQL)
            Return oRS.Fields.Item(0).Value.ToString().Trim
        Finally
            releaseBusinessObject(oRS)
        End Try
    End Function
#End Region

#Region "User fields"
    ''' <summary>
    ''' Same as the three-argument overload, with no progress reporting.
    ''' </summary>
    Public Sub userFields_Add(ByRef fields As ArrayList)
        userFields_Add(fields, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Adds each field in fields that is not already present. Each Hashtable needs "Name" and
    ''' "TableName", and every other key is optional and applied only when present. Stops at the
    ''' first failure, leaving the fields added before it in place.
    ''' </summary>
    Public Sub userFields_Add(ByRef fields As ArrayList, _
                              ByRef ProgressBar As SAPbouiCOM.ProgressBar, _
                              ByVal TotalProgress As Double)

        Dim fieldDef As Hashtable
        Dim fieldObj As UserFieldsMD = Nothing
        Dim currentProgress As Double, incrementProgress As Double

        Dim table As String
        Dim fieldExists As Boolean
        Dim fieldId As Integer

        Try
            If Not ProgressBar Is Nothing Then
                incrementProgress = TotalProgress / fields.Count
                currentProgress = ProgressBar.Value
            End If

            For Each fieldDef In fields
                releaseBusinessObject(fieldObj)
                fieldObj = com.GetBusinessObject(BoObjectTypes.oUserFields)

                If fieldDef("Name") Is Nothing Then
                    Throw New Exception("Field name was not specified")
                End If
                If fieldDef("TableName") Is Nothing Then
                    Throw New Exception("Table name was not specified for field " & fieldDef("Name").ToString())
                End If
                If Not ProgressBar Is Nothing Then
                    currentProgress += incrementProgress
                    ProgressBar.Value = currentProgress
                    ProgressBar.Text = String.Format("Adding Field {0}.U_{1}", fieldDef("TableName"), fieldDef("Name"))
                End If

                table = fieldDef("TableName").ToString()
                ' A missing "SystemTable" entry converts to False, so such fields are treated as
                ' belonging to a user table and "@" is added for the CUFD lookup. The UserFieldsMD
                ' object below still receives TableName exactly as given.
                If CType(fieldDef("SystemTable"), Boolean) <> True Then
                    table = "@" & table
                End If

                fieldExists = User_Field_Get_FieldID(table, fieldDef("Name").ToString(), fieldId)

                If fieldExists Then
                    'Field already exists
                    Continue For
                End If

                fieldObj.Name = fieldDef("Name").ToString()
                fieldObj.TableName = fieldDef("TableName").ToString()
                If Not fieldDef("DefaultValue") Is Nothing Then _
                     fieldObj.DefaultValue = fieldDef("DefaultValue").ToString()
                If Not fieldDef("Desc") Is Nothing Then _
                     fieldObj.Description = fieldDef("Desc").ToString()
                If Not fieldDef("EditSize") Is Nothing Then _
                    fieldObj.EditSize = CType(fieldDef("EditSize"), Integer)
                If Not fieldDef("LinkedTable") Is Nothing Then _
                    fieldObj.LinkedTable = fieldDef("LinkedTable").ToString()
                ' DirectCast does no string parsing, so Mandatory, SubType and Type must already
                ' hold values of these enum types, as produced by the XML loader's translation.
                If Not fieldDef("Mandatory") Is Nothing Then _
                    fieldObj.Mandatory = DirectCast(fieldDef("Mandatory"), BoYesNoEnum)
                If Not fieldDef("SubType") Is Nothing Then _
                    fieldObj.SubType = DirectCast(fieldDef("SubType"), BoFldSubTypes)
                If Not fieldDef("Type") Is Nothing Then _
                    fieldObj.Type = DirectCast(fieldDef("Type"), BoFieldTypes)

                ' The SortedDictionary makes the valid values go in key order. Each pass fills the
                ' current line's Value and Description, then Add appends it.
                If Not fieldDef("ValidValues") Is Nothing Then
                    Dim validList As SortedDictionary(Of String, String) = fieldDef("ValidValues")
                    For Each keyVal As String In validList.Keys
                        fieldObj.ValidValues.Value = keyVal
                        fieldObj.ValidValues.Description = validList(keyVal).ToString()
                        fieldObj.ValidValues.Add()
                    Next
                End If

                If fieldObj.Add() <> 0 Then
                    Throw New Exception(String.Format("Cannot add field {0} to table {1}:{2}" & CompanyLastErrorString, _
                                                       fieldObj.Name, fieldObj.TableName, vbNewLine))
                End If

            Next
        Finally
            releaseBusinessObject(fieldObj)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a single field unless SQL_FieldExists already sees its U_ column. An editSize of -1
    ''' means the size is not set at all, while 0 or more is passed through. Throws with the
    ''' company's last error text if Add fails.
    ''' </summary>
    Public Sub User_Field_Add(ByVal tableName As String, ByVal name As String, ByVal description As String, _
                              ByVal type As BoFieldTypes, Optional ByVal subType As BoFldSubTypes = BoFldSubTypes.st_None, _
                              Optional ByVal editSize As Integer = -1)
        Dim oUserFields As SAPbobsCOM.UserFieldsMD = Nothing
        Try
            If User_Field_Exists(tableName, name) Then
                Return
            End If
            oUserFields = com.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFields.Name = name
            oUserFields.TableName = tableName
            oUserFields.Description = description
            oUserFields.Type = type
            oUserFields.SubType = subType

            If editSize > -1 Then oUserFields.EditSize = editSize

            If oUserFields.Add() <> 0 Then
                Throw New Exception(String.Format("Cannot add field {0} to table {1}:{2}", name, tableName, CompanyLastErrorString))
            End If
        Finally
            releaseBusinessObject(oUserFields)
        End Try
    End Sub

    ''' <summary>
    ''' Removes one field if it exists and does nothing otherwise. tableName goes unchanged to both
    ''' the CUFD query and GetByKey, so it must be in the form CUFD stores: "@" plus the name for
    ''' user tables, as built in userFields_remove.
    ''' </summary>
    Public Sub User_Field_Remove(ByVal tableName As String, ByVal name As String)
        Dim oUserFields As SAPbobsCOM.UserFieldsMD = Nothing
        Try
            Dim fieldId As Integer = -1
            Dim fieldExists As Boolean = User_Field_Get_FieldID(tableName, name, fieldId)

            If Not fieldExists Then
                Return
            End If

            oUserFields = com.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFields.GetByKey(tableName, fieldId)

            If oUserFields.Remove() <> 0 Then
                Throw New Exception(String.Format("Cannot remove field {0} from table {1}:{2}", name, tableName, CompanyLastErrorString))
            End If
        Finally
            releaseBusinessObject(oUserFields)
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of userFields_Add: it skips fields that are not found, removes the rest, and stops at
    ''' the first failed Remove.
    ''' </summary>
    Public Sub userFields_remove(ByRef Fields As ArrayList, _
                                Optional ByRef ProgressBar As SAPbouiCOM.ProgressBar = Nothing, _
                                Optional ByVal TotalProgress As Double = 0)

        Dim fieldDef As Hashtable
        Dim fieldObj As UserFieldsMD = Nothing
        Dim currentProgress As Double, incrementProgress As Double

        Dim table As String
        Dim fieldExists As Boolean
        Dim fieldId As Integer

        Try
            If Not ProgressBar Is Nothing Then
                incrementProgress = TotalProgress / Fields.Count
                currentProgress = ProgressBar.Value
            End If

            For Each fieldDef In Fields
                If fieldDef("Name") Is Nothing Then
                    Throw New Exception("Field name was not specified")
                End If
                If fieldDef("TableName") Is Nothing Then
                    Throw New Exception("Table name was not specified for field " & fieldDef("Name").ToString())
                End If
                ' Writes a SystemTable=False entry into the caller's Hashtable, so the list passed
                ' in is changed by this call.
                If fieldDef("SystemTable") Is Nothing Then fieldDef.Add("SystemTable", False)

                If Not ProgressBar Is Nothing Then
                    currentProgress += incrementProgress
                    ProgressBar.Value = currentProgress
                    ProgressBar.Text = String.Format("Removing Field {0}.U_{1}", fieldDef("TableName"), fieldDef("Name"))
                End If

                table = fieldDef("TableName").ToString()
                If CType(fieldDef("SystemTable"), Boolean) <> True Then
                    table = "@" & table
                End If

                fieldExists = User_Field_Get_FieldID(table, fieldDef("Name").ToString(), fieldId)

                If Not fieldExists Then
                    'Field does not exists
                    Continue For
                End If

                ' The metadata object is fetched only for fields that exist, so skipped entries
                ' cost no object.
                releaseBusinessObject(fieldObj)
                fieldObj = com.GetBusinessObject(BoObjectTypes.oUserFields)
                fieldObj.GetByKey(table, fieldId)

                If fieldObj.Remove() <> 0 Then
                    Throw New Exception(String.Format("Error removing field {0}.{1}: {2}{3}", _
                                        fieldDef("TableName"), fieldDef("Name"), vbNewLine, CompanyLastErrorString))
                End If
            Next

        Finally
            releaseBusinessObject(fieldObj)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True and sets FieldID from the first CUFD row whose TableID and AliasID match.
    ''' Otherwise it returns False and leaves FieldID untouched. FieldName is matched against
    ''' AliasID as given, so it is the name without "U_", the same Name used by userFields_Add.
    ''' </summary>
    Public Function User_Field_Get_FieldID(ByVal TableName As String, ByVal FieldName As String, ByRef FieldID As Integer) As Boolean
        Dim oRS As SAPbobsCOM.Recordset = Nothing
        Dim sSQL As String
        Try
            oRS = com.GetBusinessObject(BoObjectTypes.BoRecordset)
            sSQL = String.Format("Select FieldID from CUFD where TableID = '{0}' and AliasID = '{1}'", _
                                 Replace(TableName, "'", "''"), Replace(FieldName, "'", "''"))
            RecSet_DoQuery_Extended(oRS, sSQL)
            If oRS.RecordCount = 0 Then
                Return False
            Else
                FieldID = oRS.Fields.Item("FieldID").Value()
                Return True
            End If
        Finally
            releaseBusinessObject(oRS)
        End Try
    End Function

    ''' <summary>
    ''' Checks for the column itself, so FieldName "Ref" is looked up as column "U_Ref" on
    ''' TableName.
    ''' </summary>
    Public Function User_Field_Exists(ByVal TableName As String, ByVal FieldName As String) As Boolean
        Return SQL_FieldExists(TableName, "U_" & FieldName)
    End Function

    ''' <summary>
    ''' Throws if the field cannot be found, so it never creates a field. An Update failure is
    ''' raised using only the company's last error text.
    ''' </summary>
    Public Sub User_Field_SetDesc(ByVal TableName As String, ByVal FieldName As String, ByVal NewDescription As String)
        Dim oUserFields As SAPbobsCOM.UserFieldsMD = Nothing
        Dim fieldid As Integer
        Try
            If Not User_Field_Get_FieldID(TableName, FieldName, fieldid) Then
                Throw New Exception(String.Format("Field {0}::{1} does not exist", TableName, FieldName))
            End If
            oUserFields = com.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFields.GetByKey(TableName, fieldid)
            oUserFields.Description = NewDescription
            If oUserFields.Update() <> 0 Then Throw New Exception(CompanyLastErrorString)
        Finally
            releaseBusinessObject(oUserFields)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one Hashtable per element under /Root/Fields. Attributes are passed through
    ''' User_Field_Translate_Attribute, and a ValidValues child becomes a SortedDictionary of Value
    ''' to Desc. featuresListToKeep works as in userTables_loadFromXml.
    ''' </summary>
    Public Function userFields_loadFromXml(ByVal XMLContent As String, Optional ByVal featuresListToKeep As String = Nothing) As ArrayList
        Dim liste As New ArrayList
        Dim ligneDefinition As Hashtable
        Dim attribute As Xml.XmlAttribute
        Dim fieldName As String = Nothing, tableName As String = Nothing
        Try
            Dim xdoc As New System.Xml.XmlDocument
            xdoc.LoadXml(XMLContent)

            'Remove XML features for unsupported versions
            If Not featuresListToKeep Is Nothing AndAlso Not featuresListToKeep = "*" Then
                Dim tmpListToKeep As String() = featuresListToKeep.Split(",")
                removeFeaturesFromXML(xdoc, xdoc.DocumentElement, tmpListToKeep)
            End If

            Dim XmlFields As Xml.XmlNodeList = xdoc.SelectNodes("/Root/Fields/*")
            Dim XmlField As Xml.XmlNode
            For Each XmlField In XmlFields
                ligneDefinition = New Hashtable
                For Each attribute In XmlField.Attributes
                    ' Name and TableName are remembered only so that an error can say which field
                    ' it happened in.
                    If attribute.Name = "Name" Then fieldName = attribute.Value
                    If attribute.Name = "TableName" Then tableName = attribute.Value
                    ligneDefinition.Add(attribute.Name, User_Field_Translate_Attribute(attribute.Name, attribute.Value))
                Next attribute
                If XmlField.HasChildNodes Then
                    Dim XmlSubfield As Xml.XmlNode
                    ' Any child other than ValidValues throws, and that includes an XML comment,
                    ' whose node name is "#comment".
                    For Each XmlSubfield In XmlField.ChildNodes
                        If XmlSubfield.Name = "ValidValues" Then
                            If Not XmlSubfield.HasChildNodes Then Continue For
                            Dim validList As New SortedDictionary(Of String, String)
                            Dim XmlValue As Xml.XmlNode
                            For Each XmlValue In XmlSubfield.ChildNodes
                                Dim keyVal As String = Nothing
                                Dim descVal As String = Nothing
                                For Each attribute In XmlValue.Attributes
                                    If attribute.Name = "Value" Then
                                        keyVal = attribute.Value
                                    ElseIf attribute.Name = "Desc" Then
                                        descVal = attribute.Value
                                    End If
                                Next
                                ' A ValidValues entry without a Value attribute passes a Nothing
                                ' key, and a repeated Value is a duplicate key;
                                ' SortedDictionary.Add throws in both cases.
                                validList.Add(keyVal, descVal)
                            Next
                            ' Stored under "ValidValues", the key that userFields_Add reads back.
                            ligneDefinition.Add(XmlSubfield.Name, validList)
                        Else
                            Throw New Exception("Field Subnode unsupported: " & XmlSubfield.Name)
                        End If
                    Next
                End If
                liste.Add(ligneDefinition)
                ' Reset so that an error in the next field does not name this one.
                fieldName = Nothing : tableName = Nothing
            Next XmlField
        Catch ex As Exception
            ' Rethrows with only the message plus the field and table context. The original
            ' exception type and stack trace are not kept.
            Dim txtError As String = ex.Message
            If Not fieldName Is Nothing Then
                txtError &= String.Format(", in field {0}", fieldName)
            End If
            If Not tableName Is Nothing Then
                txtError &= String.Format(", in table {0}", tableName)
            End If
            Throw New Exception(txtError)
        End Try
        Return liste
    End Function

#End Region

End Module
