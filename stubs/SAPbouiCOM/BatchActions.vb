' Stand-in for SAP Business One's UI API (test double): Application.LoadBatchActions on SAP's form
' XML ("Adding Forms with XML"): Application/forms/action (add, update)/form with its data sources
' (a data table's Query runs on the company database), items (specific, databind, ValidValues,
' matrix columns) and choose-from-lists, and Application/Menus/action/Menu. Each action that
' fails leaves one error for GetLastBatchResults.
Imports System.Xml

Namespace SAPbouiCOM

    Friend Module BatchActions

        ''' <summary>Runs the batch and returns its result XML: result/errors/error (code, descr).</summary>
        Friend Function Run(app As Application, xml As String) As String
            Dim doc As New XmlDocument()
            Try
                doc.LoadXml(xml)
            Catch ex As XmlException
                Throw Host.Fail("LoadBatchActions - Invalid XML: " & ex.Message)
            End Try
            Dim result As New XmlDocument()
            Dim errors = result.AppendChild(result.CreateElement("result")).AppendChild(result.CreateElement("errors"))
            For Each action In Nodes(doc.DocumentElement, "forms/action").Concat(Nodes(doc.DocumentElement, "Menus/action"))
                Try
                    If action.ParentNode.Name = "forms" Then
                        For Each f In Nodes(action, "form")
                            If action.GetAttribute("type") = "update" Then Apply(app.Forms.Item(f.GetAttribute("uid")), f) Else AddForm(app, f)
                        Next
                    Else
                        AddMenus(app, app.Menus, action)
                    End If
                Catch ex As Exception
                    Dim e = DirectCast(errors.AppendChild(result.CreateElement("error")), XmlElement)
                    e.SetAttribute("code", CStr(ex.HResult))
                    e.SetAttribute("descr", ex.Message)
                End Try
            Next
            Return result.OuterXml
        End Function

        ''' <summary>The elements along a path of child names (names compared regardless of case).</summary>
        Private Function Nodes(parent As XmlElement, path As String) As List(Of XmlElement)
            Dim level As New List(Of XmlElement) From {parent}
            For Each name In path.Split("/"c)
                level = level.SelectMany(Function(p) p.ChildNodes.OfType(Of XmlElement)()).
                    Where(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase)).ToList()
            Next
            Return level
        End Function

        Private Function Int(x As XmlElement, name As String, defaultValue As Integer) As Integer
            Return If(x.HasAttribute(name), CInt(x.GetAttribute(name)), defaultValue)
        End Function

        Private Function Flag(x As XmlElement, name As String, defaultValue As Boolean) As Boolean
            Return If(x.HasAttribute(name), x.GetAttribute(name) = "1", defaultValue)
        End Function

        ''' <summary>Builds the form completely before it opens, so a failed action leaves no form.</summary>
        Private Sub AddForm(app As Application, x As XmlElement)
            If x.GetAttribute("uid") = "" Then Throw Host.Fail("Form - Unique ID is missing")
            Dim f As New Form(app, x.GetAttribute("uid"), If(x.HasAttribute("FormType"), x.GetAttribute("FormType"), x.GetAttribute("type")))
            f.BusinessObject.Type = x.GetAttribute("ObjectType")
            Apply(f, x)
            app.Forms.Add(f)
        End Sub

        ''' <summary>Applies a form element's attributes, data sources, choose-from-lists and item actions.</summary>
        Private Sub Apply(f As Form, x As XmlElement)
            ' Only these form attributes are read here. SAP's form XML also has attributes such as
            ' default_button, BorderStyle and AutoManaged, which SAP Business One applies to the
            ' form but which this stub ignores.
            If x.HasAttribute("title") Then f.Title = x.GetAttribute("title")
            f.Left = Int(x, "left", f.Left)
            f.Top = Int(x, "top", f.Top)
            f.Width = Int(x, "width", f.Width)
            f.Height = Int(x, "height", f.Height)
            If x.HasAttribute("client_width") Then f.ClientWidth = Int(x, "client_width", 0)
            If x.HasAttribute("client_height") Then f.ClientHeight = Int(x, "client_height", 0)
            f.Visible = Flag(x, "visible", f.Visible)
            f.Mode = CType(Int(x, "mode", f.Mode), BoFormMode)
            f.PaneLevel = Int(x, "pane", f.PaneLevel)
            f.SupportedModes = Int(x, "SupportedModes", f.SupportedModes)
            For Each d In Nodes(x, "datasources/dbdatasources/action/datasource")
                f.DataSources.DBDataSources.Add(d.GetAttribute("tablename"))
            Next
            For Each d In Nodes(x, "datasources/userdatasources/action/datasource")
                f.DataSources.UserDataSources.Add(d.GetAttribute("uid"), CType(Int(d, "type", BoDataType.dt_SHORT_TEXT), BoDataType), Int(d, "size", 0))
            Next
            For Each d In Nodes(x, "datasources/DataTables/DataTable")
                Dim table = f.DataSources.DataTables.Add(d.GetAttribute("Uid"))
                For Each c In Nodes(d, "Columns/Column")
                    table.Columns.Add(c.GetAttribute("Uid"), CType(Int(c, "Type", BoFieldsType.ft_AlphaNumeric), BoFieldsType), Int(c, "MaxLength", 0))
                Next
                If Nodes(d, "Query").Count > 0 Then table.ExecuteQuery(Nodes(d, "Query")(0).InnerText)
            Next
            For Each c In Nodes(x, "ChooseFromListCollection/action/ChooseFromList")
                f.ChooseFromLists.AddInternal(c.GetAttribute("UniqueID"), c.GetAttribute("ObjectType"), Flag(c, "MultiSelection", False))
            Next
            For Each action In Nodes(x, "items/action")
                For Each i In Nodes(action, "item")
                    Select Case action.GetAttribute("type")
                        Case "add" : SetItem(f.Items.Add(i.GetAttribute("uid"), CType(Int(i, "type", 0), BoFormItemTypes)), i)
                        Case "update" : SetItem(f.Items.Item(i.GetAttribute("uid")), i)
                    End Select
                Next
            Next
        End Sub

        Private Sub SetItem(it As Item, x As XmlElement)
            ' Only these item attributes and the specific element are read here. SAP's form XML
            ' also has item attributes such as description, tab_order and AffectsFormMode, which
            ' SAP Business One applies to the item but which this stub ignores.
            it.Left = Int(x, "left", it.Left)
            it.Top = Int(x, "top", it.Top)
            it.Width = Int(x, "width", it.Width)
            it.Height = Int(x, "height", it.Height)
            it.Visible = Flag(x, "visible", it.Visible)
            it.Enabled = Flag(x, "enabled", it.Enabled)
            it.RightJustified = Flag(x, "right_just", it.RightJustified)
            it.FromPane = Int(x, "from_pane", it.FromPane)
            it.ToPane = Int(x, "to_pane", it.ToPane)
            If x.HasAttribute("linkto") Then it.LinkTo = x.GetAttribute("linkto")
            Dim s = Nodes(x, "specific").FirstOrDefault()
            If s Is Nothing Then Return
            ' The control's own properties, by the attribute names of the XML (late bound).
            Dim spec As Object = it.Specific
            If s.HasAttribute("caption") Then spec.Caption = s.GetAttribute("caption")
            If s.HasAttribute("val_on") Then spec.ValOn = s.GetAttribute("val_on")
            If s.HasAttribute("val_off") Then spec.ValOff = s.GetAttribute("val_off")
            If s.HasAttribute("ChooseFromListUID") Then spec.ChooseFromListUID = s.GetAttribute("ChooseFromListUID")
            If s.HasAttribute("ChooseFromListAlias") Then spec.ChooseFromListAlias = s.GetAttribute("ChooseFromListAlias")
            If s.HasAttribute("SelectionMode") Then spec.SelectionMode = CType(Int(s, "SelectionMode", 0), BoMatrixSelect)
            If s.HasAttribute("CollapseLevel") Then spec.CollapseLevel = Int(s, "CollapseLevel", 0)
            If s.HasAttribute("DataTable") Then spec.DataTable = it.Form.DataSources.DataTables.Item(s.GetAttribute("DataTable"))
            Bind(Nodes(s, "databind").FirstOrDefault(), spec)
            For Each v In Nodes(s, "ValidValues/action/ValidValue")
                spec.ValidValues.Add(v.GetAttribute("value"), v.GetAttribute("description"))
            Next
            For Each c In Nodes(s, "columns/action/column")
                Dim col = DirectCast(spec, Matrix).Columns.AddInternal(c.GetAttribute("uid"), CType(Int(c, "type", BoFormItemTypes.it_EDIT), BoFormItemTypes))
                If c.HasAttribute("title") Then col.Title = c.GetAttribute("title")
                If c.HasAttribute("description") Then col.Description = c.GetAttribute("description")
                col.Visible = Flag(c, "visible", col.Visible)
                col.Editable = Flag(c, "editable", col.Editable)
                col.RightJustified = Flag(c, "right_just", col.RightJustified)
                col.Width = Int(c, "width", col.Width)
                If c.HasAttribute("val_on") Then col.ValOn = c.GetAttribute("val_on")
                If c.HasAttribute("val_off") Then col.ValOff = c.GetAttribute("val_off")
                col.ChooseFromListUID = c.GetAttribute("ChooseFromListUID")
                col.ChooseFromListAlias = c.GetAttribute("ChooseFromListAlias")
                Bind(Nodes(c, "databind").FirstOrDefault(), col)
                For Each v In Nodes(c, "ValidValues/action/ValidValue")
                    col.ValidValues.Add(v.GetAttribute("value"), v.GetAttribute("description"))
                Next
            Next
        End Sub

        ''' <summary>databind databound="1" table alias: a DBDataSource field, or with table "" a user data source.</summary>
        Private Sub Bind(b As XmlElement, target As Object)
            If b IsNot Nothing AndAlso Flag(b, "databound", False) Then target.DataBind.SetBound(True, b.GetAttribute("table"), b.GetAttribute("alias"))
        End Sub

        ''' <summary>Menu elements under an action; FatherUID names the parent, else the enclosing menu.</summary>
        Private Sub AddMenus(app As Application, parent As Menus, action As XmlElement)
            For Each m In Nodes(action, "Menu")
                Dim p As New MenuCreationParams() With {
                    .UniqueID = m.GetAttribute("UniqueID"), .String = m.GetAttribute("String"), .Image = m.GetAttribute("Image"),
                    .Type = CType(Int(m, "Type", BoMenuType.mt_STRING), BoMenuType), .Position = Int(m, "Position", -1),
                    .Enabled = Flag(m, "Enabled", True), .Checked = Flag(m, "Checked", False)}
                Dim father = If(m.HasAttribute("FatherUID"), app.Menus.Item(m.GetAttribute("FatherUID")).SubMenus, parent)
                Dim added = father.AddEx(p)
                For Each subAction In Nodes(m, "Menus/action")
                    AddMenus(app, added.SubMenus, subAction)
                Next
            Next
        End Sub

    End Module

End Namespace
