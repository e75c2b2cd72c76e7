' Translates text attributes into SAPbobsCOM enum values, loads permission definitions from XML
' and adds or removes them through UserPermissionTree objects, answers permission queries for
' users, and turns query results into CSV text or files. Permission definitions travel as an
' ArrayList of Hashtables. userPermissions_loadFromXml builds them through
' User_Permission_Translate_Attribute, and userPermissions_Add and userPermissions_Remove read the
' same keys: ID, Name and Options, plus optional ParentID, IsItem and a semicolon-joined Forms
' list. The permission queries return id,permission pairs joined by semicolons. Each business
' object taken from com goes to releaseBusinessObject in a Finally block, and the CSV helpers
' quote every field and double any embedded quotes.
Option Explicit On

Imports System.Collections
Imports System.Xml
Imports System.Collections.Generic

Partial Public Module B1

    ''' <summary>
    ''' Maps a user-field attribute string to the typed value SAPbobsCOM expects, for example Type
    ''' "Float" to db_Float or Mandatory "Y" to tYES. Each of the four known attribute names has a
    ''' closed set of accepted values, and anything else throws with the value and name in the
    ''' message.
    ''' </summary>
    Public Function User_Field_Translate_Attribute(ByVal Name As String, ByVal Value As String) As Object
        Select Case Name
            Case "Mandatory"
                Select Case Value
                    Case "Y"
                        User_Field_Translate_Attribute = SAPbobsCOM.BoYesNoEnum.tYES
                    Case "N"
                        User_Field_Translate_Attribute = SAPbobsCOM.BoYesNoEnum.tNO
                    Case Else
                        Throw New Exception(String.Format("Invalid value '{0}' for attribute '{1}'", Value, Name))
                End Select
            Case "SystemTable"
                Select Case Value
                    Case "Y"
                        User_Field_Translate_Attribute = True
                    Case "N"
                        User_Field_Translate_Attribute = False
                    Case Else
                        Throw New Exception(String.Format("Invalid value '{0}' for attribute '{1}'", Value, Name))
                End Select
            Case "Type"
                Select Case value
                    Case "Alpha"
                        User_Field_Translate_Attribute = SAPbobsCOM.BoFieldTypes.db_Alpha
                    Case "Date"
                        User_Field_Translate_Attribute = SAPbobsCOM.BoFieldTypes.db_Date
                    Case "Float"
                        User_Field_Translate_Attribute = SAPbobsCOM.BoFieldTypes.db_Float
                    Case "Memo"
                        User_Field_Translate_Attribute = SAPbobsCOM.BoFieldTypes.db_Memo
                    Case "Numeric"
                        User_Field_Translate_Attribute = SAPbobsCOM.BoFieldTypes.db_Numeric
                    Case Else
                        Throw New Exception(String.Format("Invalid value '{0}' for attribute '{1}'", Value, Name))
                End Select
            Case "SubType"
                Select Case Value
                    Case "Address"
                        User_Field_Translate_Attribute = SAPbobsCOM.BoFldSubTypes.st_Address
                    Case "Phone"
                        User_Field_Translate_Attribute = SAPbobsCOM.BoFldSubTypes.st_Phone
                    Case "Image"
                        User_Field_Translate_Attribute = SAPbobsCOM.BoFldSubTypes.st_Image
                    Case "Link"
                        User_Field_Translate_Attribute = SAPbobsCOM.BoFldSubTypes.st_Link
                    Case "Measurement"
                        User_Field_Translate_Attribute = SAPbobsCOM.BoFldSubTypes.st_Measurement
                    Case "None"
                        User_Field_Translate_Attribute = SAPbobsCOM.BoFldSubTypes.st_None
                    Case "Percentage"
                        User_Field_Translate_Attribute = SAPbobsCOM.BoFldSubTypes.st_Percentage
                    Case "Price"
                        User_Field_Translate_Attribute = SAPbobsCOM.BoFldSubTypes.st_Price
                    Case "Quantity"
                        User_Field_Translate_Attribute = SAPbobsCOM.BoFldSubTypes.st_Quantity
                    Case "Rate"
                        User_Field_Translate_Attribute = SAPbobsCOM.BoFldSubTypes.st_Rate
                    Case "Sum"
                        User_Field_Translate_Attribute = SAPbobsCOM.BoFldSubTypes.st_Sum
                    Case "Time"
                        User_Field_Translate_Attribute = SAPbobsCOM.BoFldSubTypes.st_Time
                    Case Else
                        Throw New Exception(String.Format("Invalid value '{0}' for attribute '{1}'", Value, Name))
                End Select
            ' Attribute names not handled above are passed through unchanged as their original
            ' string.
            Case Else
                User_Field_Translate_Attribute = Value
        End Select
    End Function

    ''' <summary>
    ''' Returns a Hashtable that maps each valid value of a user field to its description. The field
    ''' ID is resolved first and then used as the key for GetByKey on the UserFieldsMD object.
    ''' </summary>
    Function User_Fields_Get_ValidValues(ByVal TableName As String, ByVal FieldName As String) As Hashtable
        Dim RetVal As New Hashtable
        Dim uFieldMD As SAPbobsCOM.UserFieldsMD = Nothing
        Dim fieldId As Integer
        Try
            ' A missing field is reported with the localized message, so setCulture affects the
            ' text of this exception.
            If (Not User_Field_Get_FieldID(TableName, FieldName, fieldId)) Then Throw New Exception(String.Format(My.Resources.exNonexistentFieldinTable, FieldName, TableName))
            uFieldMD = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ' The second check covers the case where an ID was found but the metadata object
            ' cannot be loaded for it.
            If (Not uFieldMD.GetByKey(TableName, fieldId)) Then Throw New Exception(String.Format(My.Resources.exNonexistentFieldinTable, FieldName, TableName))
            For i As Integer = 0 To uFieldMD.ValidValues.Count - 1
                uFieldMD.ValidValues.SetCurrentLine(i)
                ' Hashtable.Add throws on a duplicate key, so two valid values with the same code
                ' make the whole call fail. The Finally block still releases the metadata object.
                RetVal.Add(uFieldMD.ValidValues.Value, uFieldMD.ValidValues.Description)
            Next
            Return RetVal
        Finally
            releaseBusinessObject(uFieldMD)
        End Try
    End Function

    ''' <summary>
    ''' Reads the description of a user field from CUFD. The alias is stored without its prefix, so
    ''' "U_Color" and "u_Color" are both looked up as "Color".
    ''' </summary>
    Function userFieldGetDescription(ByVal tableName As String, ByVal fieldName As String) As String
        If fieldName.ToUpper.StartsWith("U_") Then fieldName = fieldName.Substring(2)
        Dim query As String = String.Format("Select Descr From CUFD Where TableID = N'{0}' and AliasID = N'{1}' ", TSQL_Escape(tableName), TSQL_Escape(fieldName))
        Return Run_Scalar_Query(query)
    End Function

    ''' <summary>
    ''' Parses permission XML into the Hashtable list consumed by userPermissions_Add and
    ''' userPermissions_Remove. Each element under /Root/Permissions becomes one Hashtable, whatever
    ''' its element name. For example, Options="FullNone" with Form Type values 139 and 140 gives
    ''' {Options: bou_FullNone, Forms: "139;140"}.
    ''' </summary>
    Function userPermissions_loadFromXml(ByVal XMLContent As String, Optional ByRef Translations As MyHash = Nothing) As ArrayList
        Dim RetVal As New ArrayList
        ' Process_Tags is applied only when a Translations table is supplied, and it runs before
        ' the XML is parsed.
        If (Translations IsNot Nothing) Then
            Process_Tags(XMLContent, Translations)
        End If
        Dim xmldoc As New XmlDocument
        xmldoc.InnerXml = XMLContent
        Dim permissions As XmlNodeList = xmldoc.SelectNodes("/Root/Permissions/*")
        For Each permissionNode As XmlNode In permissions
            Dim permissionDef As New Hashtable
            ' Attributes are stored under their own names after translation, so Options and IsItem
            ' become enum values and all others stay strings.
            For Each attrib As XmlAttribute In permissionNode.Attributes
                permissionDef.Add(attrib.Name, User_Permission_Translate_Attribute(attrib.Name, attrib.Value))
            Next
            ' The only child element accepted is Forms. Any other child node, an XML comment
            ' included, throws.
            If (permissionNode.HasChildNodes) Then
                For Each permissionParam As XmlNode In permissionNode.ChildNodes
                    If (permissionParam.Name = "Forms") Then
                        Dim FormList As String = Nothing
                        ' The element names inside Forms are not checked. Only a Type attribute is
                        ' accepted, and any other attribute throws.
                        For Each formItem As XmlNode In permissionParam.ChildNodes
                            Dim formType As String = Nothing
                            For Each formItemParam As XmlAttribute In formItem.Attributes
                                If (formItemParam.Name = "Type") Then
                                    formType = formItemParam.Value
                                Else
                                    Throw New Exception("Invalid attribute name for permission form: " & formItemParam.Name)
                                End If
                            Next
                            ' A form element without a Type attribute is rejected, because it
                            ' would add an empty entry to the joined list.
                            If (formType Is Nothing) Then Throw New Exception("No Type specified for form in permission definition")
                            ' The types are joined with ";", and userPermissions_Add splits on the
                            ' same separator.
                            If (FormList Is Nothing) Then
                                FormList = formType
                            Else
                                FormList &= ";" & formType
                            End If
                        Next
                        ' A second Forms child under the same permission makes this Add throw,
                        ' because the key already exists.
                        permissionDef.Add(permissionParam.Name, FormList)
                    Else
                        Throw New Exception("Permission subnode unsupported: " & permissionParam.Name)
                    End If
                Next
            End If
            RetVal.Add(permissionDef)
        Next permissionNode
        Return RetVal
    End Function

    ''' <summary>
    ''' Removes each listed permission by its ID. The progress bar, when given, is advanced in equal
    ''' steps that together add totalProgress to its starting value.
    ''' </summary>
    Sub userPermissions_Remove(ByRef permissions As ArrayList, Optional ByRef progressBar As SAPbouiCOM.ProgressBar = Nothing, Optional ByVal totalProgress As Double = 0)
        Dim permissionTree As SAPbobsCOM.UserPermissionTree = Nothing
        Dim permission As Hashtable
        Dim progressInc As Double, progressValue As Double
        ' With an empty list the division gives a non-finite step, but the loop body never runs,
        ' so the step is never used.
        If (progressBar IsNot Nothing) Then
            progressInc = totalProgress / permissions.Count
            progressValue = progressBar.Value
        End If
        ' ID, Name and Options are all required here, even though only ID and Name are used during
        ' removal.
        For Each permission In permissions
            If (Not permission.Contains("ID")) Then Throw New Exception("Permission ID was not specified")
            If (Not permission.Contains("Name")) Then Throw New Exception("Permission Name was not specified: " & permission("ID").ToString)
            If (Not permission.Contains("Options")) Then Throw New Exception("Permission Options was not specified:" & permission("ID").ToString)
            If (progressBar IsNot Nothing) Then
                progressBar.Text = "Removing Permission " & permission("Name").ToString
            End If
            Try
                permissionTree = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserPermissionTree)
                ' A permission that does not exist is skipped. Continue For still runs the Finally
                ' block, but it also skips the progress update below.
                If (Not permissionTree.GetByKey(permission("ID").ToString)) Then Continue For
                ' Remove returns zero on success. Any other result is turned into an exception
                ' carrying the company's last error text.
                If (Not permissionTree.Remove() = 0) Then Throw New Exception(CompanyLastErrorString)
            Finally
                releaseBusinessObject(permissionTree)
            End Try
            If (progressBar IsNot Nothing) Then
                progressValue += progressInc
                progressBar.Value = progressValue
                progressBar.Text = "Removed Permission " & permission("Name").ToString
            End If
        Next permission
    End Sub 'userPermissions_Remove

    ''' <summary>
    ''' Creates each listed permission that does not already exist. The outer Try guarantees the
    ''' last permission tree is released even if validation or the progress bar throws.
    ''' </summary>
    Sub userPermissions_Add(ByRef Permissions As ArrayList, Optional ByRef ProgressBar As SAPbouiCOM.ProgressBar = Nothing, Optional ByVal TotalProgress As Double = 0)
        Dim permissionTree As SAPbobsCOM.UserPermissionTree = Nothing
        Try
            Dim progressInc As Double, progressValue As Double
            If (ProgressBar IsNot Nothing) Then
                progressInc = TotalProgress / Permissions.Count
                progressValue = ProgressBar.Value
            End If
            For Each permission As Hashtable In Permissions

                If (Not permission.Contains("ID")) Then Throw New Exception("Permission ID was not specified")
                If (Not permission.Contains("Name")) Then Throw New Exception("Permission Name was not specified: " & permission("ID").ToString)
                If (Not permission.Contains("Options")) Then Throw New Exception("Permission Options was not specified:" & permission("ID").ToString)

                ' Progress here is advanced before the add, so permissions that already exist and
                ' are skipped still count toward the total.
                If (ProgressBar IsNot Nothing) Then
                    progressValue += progressInc
                    ProgressBar.Value = progressValue
                    ProgressBar.Text = "Adding Permission " & permission("Name").ToString
                End If
                Try
                    releaseBusinessObject(permissionTree)
                    permissionTree = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserPermissionTree)
                    ' An existing ID is left untouched rather than updated, which keeps repeated
                    ' installs from failing.
                    If (permissionTree.GetByKey(permission("ID").ToString)) Then Continue For
                    permissionTree.PermissionID = permission("ID").ToString
                    permissionTree.Name = permission("Name").ToString
                    ' Options is assigned as stored. When the list comes from
                    ' userPermissions_loadFromXml it already holds a BoUPTOptions value.
                    permissionTree.Options = permission("Options")
                    If (permission.Contains("ParentID")) Then permissionTree.ParentID = permission("ParentID").ToString
                    If (permission.Contains("IsItem")) Then permissionTree.IsItem = permission("IsItem")
                    If (permission.Contains("Forms")) Then
                        Dim forms As String = permission("Forms").ToString
                        ' Splits the list produced by the loader, so "139;140" adds two form
                        ' lines, each set through FormType and then Add.
                        Dim formsArray() As String = forms.Split(";")
                        For Each form As String In formsArray
                            permissionTree.UserPermissionForms.FormType = form
                            permissionTree.UserPermissionForms.Add()
                        Next
                    End If
                    ' As in removal, a non-zero result from Add is raised as an exception with the
                    ' company's last error text.
                    If (Not permissionTree.Add() = 0) Then Throw New Exception(CompanyLastErrorString)
                Finally
                    releaseBusinessObject(permissionTree)
                End Try
            Next permission
        Finally
            ' Covers an exception raised before the inner Try has taken over permissionTree.
            releaseBusinessObject(permissionTree)
        End Try
    End Sub

    ''' <summary>
    ''' Converts permission attributes to SAPbobsCOM values. Options accepts only FullNone and
    ''' FullReadNone, and IsItem accepts only Y or N.
    ''' </summary>
    Function User_Permission_Translate_Attribute(ByVal Name As String, ByVal Value As String) As Object
        Select Case Name
            Case "Options"
                Select Case Value
                    Case "FullNone"
                        User_Permission_Translate_Attribute = SAPbobsCOM.BoUPTOptions.bou_FullNone
                    Case "FullReadNone"
                        User_Permission_Translate_Attribute = SAPbobsCOM.BoUPTOptions.bou_FullReadNone
                    Case Else
                        Throw New Exception("Invalid value for attribute " & Name)
                End Select
            Case "IsItem"
                Select Case Value
                    Case "Y"
                        User_Permission_Translate_Attribute = SAPbobsCOM.BoYesNoEnum.tYES
                    Case "N"
                        User_Permission_Translate_Attribute = SAPbobsCOM.BoYesNoEnum.tNO
                    Case Else
                        Throw New Exception("Invalid value for attribute " & Name)
                End Select
            ' Other attributes, such as ID, Name and ParentID, stay as plain strings.
            Case Else
                User_Permission_Translate_Attribute = Value
        End Select
    End Function

    ''' <summary>
    ''' Returns "id,permission" pairs joined by ";" for a comma-separated list of permission IDs.
    ''' For example, "A,B" can give "A,F;B,N". Administrators short-circuit to "*" without querying
    ''' any permission.
    ''' </summary>
    Function Users_Get_Permissions(ByVal userCode As String, ByVal PermissionIDs As String) As String
        Dim RetVal As String = Nothing
        If (Users_Is_Administrator(userCode)) Then Return ("*")
        ' Each ID runs its own scalar query, so the cost grows with the number of IDs requested.
        For Each PermissionID As String In PermissionIDs.Split(",")
            Dim query As String = _
                String.Format("Select USR3.Permission From OUSR Left Join USR3 on OUSR.USERID = USR3.UserLink Where OUSR.USER_CODE = N'{0}' and USR3.PermId = '{1}'  ", TSQL_Escape(userCode), TSQL_Escape(PermissionID))
            Dim permission As Object = Run_Scalar_Query(query)
            ' An ID that has no row for this user is reported as "N".
            Dim permissionStr As String = "N"
            If (permission IsNot Nothing) Then permissionStr = permission.ToString
            If (RetVal Is Nothing) Then
                RetVal = PermissionID & "," & permissionStr
            Else
                RetVal &= ";" & PermissionID & "," & permissionStr
            End If
        Next
        Return RetVal
    End Function

    ''' <summary>
    ''' Resolves the numeric user ID to USER_CODE and delegates to the string overload, so both
    ''' overloads return the same format.
    ''' </summary>
    Function Users_Get_Permissions(ByVal userSignature As Integer, ByVal PermissionIDs As String) As String
        Return Users_Get_Permissions(Run_Scalar_Query(String.Format("Select USER_CODE from OUSR where USERID = {0}", userSignature)).ToString, PermissionIDs)
    End Function

    Function Users_Is_Administrator(ByVal UserCode As String) As Boolean
        Dim query As String
        query = String.Format("Select OUSR.SUPERUSER From OUSR Where OUSR.USER_CODE = N'{0}'  ", TSQL_Escape(UserCode))
        ' CStr turns a Nothing result into an empty string, so an unknown user code yields False.
        ' Trim removes any padding from the stored flag before the comparison.
        Return (Trim(CStr(Run_Scalar_Query(query))) = "Y")
    End Function

    ''' <summary>
    ''' Lists the permissions of the connected user whose IDs start with FormType, in the same
    ''' "id,permission;..." format. It returns Nothing when no permission matches.
    ''' </summary>
    Function Connected_User_Get_Permissions(ByVal FormType As String) As String
        Dim RetVal As String = Nothing
        Dim R As SAPbobsCOM.Recordset = Nothing
        Try
            R = com.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The cross join is narrowed to the single connected user by the USERID filter. A
            ' superuser gets 'F' for every matching permission, and other users get their USR3
            ' value or 'N' when no row exists.
            Dim query As String = _
                String.Format("Select OUPT.AbsId as PermId, Case " & _
                              " When OUSR.SUPERUSER='Y' Then 'F'" & _
                              " Else IsNull(USR3.Permission, 'N') " & _
                              "End as Permission" & _
                              " From " & _
                              "           OUPT" & _
                              " Left Join " & _
                              " USR3 on USR3.PermId = OUPT.AbsId and USR3.UserLink = {0}" & _
                              " Cross Join OUSR" & _
                              " Where OUPT.AbsId Like N'{1}%' and OUSR.USERID = {0}   ", com.UserSignature, TSQL_Escape(FormType))
            RecSet_DoQuery_Extended(R, query)
            While (Not R.EoF)
                If RetVal Is Nothing Then
                    RetVal = R.Fields.Item("PermId").Value.ToString & "," & R.Fields.Item("Permission").Value.ToString
                Else
                    RetVal &= ";" & R.Fields.Item("PermId").Value.ToString & "," & R.Fields.Item("Permission").Value.ToString
                End If
                R.MoveNext()
            End While
        Finally
            releaseBusinessObject(R)
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Builds the CSV header line from a recordset's field names, each quoted with embedded quotes
    ''' doubled, and ends it with vbNewLine. With zero fields the result is only the newline.
    ''' </summary>
    Function recordsetGetColumnNamesAsCSVstring(ByRef RecSet As SAPbobsCOM.Recordset) As String
        Dim Retval As String = Nothing
        Dim t As Integer = RecSet.Fields.Count
        Dim ii As Integer
        Dim S As String
        For ii = 0 To t - 1
            If (Retval IsNot Nothing) Then Retval &= ","
            S = RecSet.Fields.Item(ii).Name
            ' Doubling the quotes keeps a name such as a"b as one field, written as "a""b".
            Retval &= ("""" & S.Replace("""", """""") & """")
        Next
        Retval &= vbNewLine
        Return Retval
    End Function

    ''' <summary>
    ''' Builds one CSV line from the current recordset row, ending with vbNewLine. The caller moves
    ''' through the recordset, since this method does not call MoveNext.
    ''' </summary>
    Function recordsetGetRowAsCSVstring(ByRef RecSet As SAPbobsCOM.Recordset) As String
        Dim Retval As String = Nothing
        Dim t As Integer = RecSet.Fields.Count
        Dim ii As Integer
        Dim S As String
        For ii = 0 To t - 1
            If (Retval IsNot Nothing) Then Retval &= ","
            S = RecSet.Fields.Item(ii).Value.ToString
            ' Date fields are written as yyyy-MM-dd, and a value equal to SAP_Empty_Date is
            ' written as an empty quoted field instead of a placeholder date.
            If (RecSet.Fields.Item(ii).Type = SAPbobsCOM.BoFieldTypes.db_Date) Then
                If (CDate(RecSet.Fields.Item(ii).Value) = SAP_Empty_Date) Then
                    S = ""
                Else
                    S = CDate(RecSet.Fields.Item(ii).Value).ToString("yyyy-MM-dd")
                End If
            End If
            Retval &= ("""" & S.Replace("""", """""") & """")
        Next
        Retval &= vbNewLine
        Return Retval
    End Function

    ''' <summary>
    ''' Runs the query through sql and returns the header line followed by every row, each line
    ''' ending with a newline. The reader is closed in Finally on every path, including the early
    ''' return.
    ''' </summary>
    Public Function queryAsCSV(ByVal query As String, Optional ByVal timeOutInSeconds As Integer = 60) As String
        Dim Retval As String = Nothing
        Dim SR As System.Data.SqlClient.SqlDataReader = Nothing
        Try
            SR = sql.ExecuteQuery(query, timeOutInSeconds)
            ' With no rows the result is Nothing, not a header alone. queryToCsvFile behaves
            ' differently and still writes the header.
            If (Not SR.HasRows) Then Return Nothing
            ' The sqlReader helpers add no line ending, so the newline is appended here for each
            ' line.
            Retval &= (sqlReaderGetColumnNamesAsCSVstring(SR) & vbNewLine)
            While (SR.Read)
                Retval &= (sqlReaderGetRowAsCSVstring(SR) & vbNewLine)
            End While
        Finally
            If SR IsNot Nothing Then SR.Close()
        End Try
        Return Retval
    End Function

    ''' <summary>
    ''' Returns the quoted, comma-separated column names of the reader without a trailing newline.
    ''' </summary>
    Public Function sqlReaderGetColumnNamesAsCSVstring(ByRef sqlReader As System.Data.SqlClient.SqlDataReader) As String
        Dim Retval As String = Nothing
        Dim t As Integer = sqlReader.FieldCount
        Dim ii As Integer
        Dim S As String
        For ii = 0 To t - 1
            If (Retval IsNot Nothing) Then Retval &= ","
            S = sqlReader.GetName(ii)
            Retval &= ("""" & S.Replace("""", """""") & """")
        Next
        Return Retval
    End Function

    ''' <summary>
    ''' Returns the current reader row as quoted CSV fields without a trailing newline. A database
    ''' null becomes an empty quoted field.
    ''' </summary>
    Public Function sqlReaderGetRowAsCSVstring(ByRef sqlReader As System.Data.SqlClient.SqlDataReader) As String
        Dim Retval As String = Nothing
        Dim t As Integer = sqlReader.FieldCount
        Dim ii As Integer
        Dim S As String
        For ii = 0 To t - 1
            If (Retval IsNot Nothing) Then Retval &= ","
            S = ""
            If (Not sqlReader.IsDBNull(ii)) Then
                S = sqlReader.Item(ii).ToString
                ' Date columns are reformatted as yyyy-MM-dd, replacing the culture-dependent text
                ' produced by ToString.
                If sqlReader.GetFieldType(ii) Is GetType(Date) Then
                    S = sqlReader.GetDateTime(ii).ToString("yyyy-MM-dd")
                End If
            End If
            Retval &= ("""" & S.Replace("""", """""") & """")
        Next
        Return Retval
    End Function

    ''' <summary>
    ''' Writes the query result to a file and returns the resolved file name, so callers learn the
    ''' actual path when a wildcard name was passed in.
    ''' </summary>
    Public Function queryToCsvFile(ByVal query As String, ByVal filename As String, Optional ByVal encoding As System.Text.Encoding = Nothing) As String
        ' Without an explicit encoding, the platform's default encoding is used.
        If encoding Is Nothing Then encoding = System.Text.Encoding.Default
        filename = getRealFileNameFromWildCardFileName(filename)
        ' The writer is opened with append set to False, so an existing file is overwritten. It is
        ' created before the query runs, so a failing query still leaves an empty file behind.
        Dim SW As New System.IO.StreamWriter(filename, False, encoding)
        Dim SR As System.Data.SqlClient.SqlDataReader = Nothing
        Try
            SR = sql.ExecuteQuery(query, 60)
            ' The header line is written even when the query returns no rows. The timeout here is
            ' fixed at 60 seconds.
            SW.WriteLine(sqlReaderGetColumnNamesAsCSVstring(SR))
            While (SR.Read)
                SW.WriteLine(sqlReaderGetRowAsCSVstring(SR))
            End While
        Finally
            If SR IsNot Nothing Then SR.Close()
            If SW IsNot Nothing Then SW.Close()
        End Try
        Return filename
    End Function

    ''' <summary>
    ''' Sets the culture used by later My.Resources lookups, such as the messages thrown by
    ''' User_Fields_Get_ValidValues.
    ''' </summary>
    Public Sub setCulture(ByVal CultureInfo As System.Globalization.CultureInfo)
        My.Resources.Culture = CultureInfo
    End Sub

    ''' <summary>
    ''' Returns SQL text, not a number: a parenthesized subquery that sums Credit minus Debit from
    ''' JDT1 for one account, meant to be embedded in a larger statement. AccountCode is inserted
    ''' verbatim into the comparison.
    ''' </summary>
    Function SQL_Account_Balance(ByVal AccountCode As String, ByVal DateFrom As Date, ByVal DateTo As Date) As String
        Dim RetVal As String
        Dim subWheres As New ArrayList
        subWheres.Add(String.Format("S_1.Account = {0}", AccountCode))
        ' The default Date value means there is no lower bound. For example, passing Nothing and
        ' Date.MaxValue leaves only the account condition.
        If (DateFrom <> Nothing) Then subWheres.Add(String.Format("S_1.RefDate >= '{0}'", DateFrom.ToString(ISODateFormat)))
        ' Date.MaxValue means there is no upper bound. Both bounds are inclusive and formatted
        ' with ISODateFormat.
        If (DateTo <> Date.MaxValue) Then subWheres.Add(String.Format("S_1.RefDate <= '{0}'", DateTo.ToString(ISODateFormat)))
        Dim subWhere As String = Unsplit(subWheres, " and ", Nothing, Nothing)
        ' In SQL, a sum over no matching rows is NULL, not zero, so callers embedding this
        ' subquery receive NULL for an account with no lines in the range.
        RetVal = _
            String.Format( _
                "( Select Sum(S_1.Credit - S_1.Debit) From JDT1 S_1 Where {0} ) ", _
                subWhere _
            )
        Return RetVal
    End Function

End Module
