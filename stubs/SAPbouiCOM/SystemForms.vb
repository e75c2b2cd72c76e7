' Stand-in for SAP Business One's UI API (test double): the client's own forms that its menus open
' and the library drives - the document forms (menus 2050, 2051, 2308, 2309), the form of menu
' 11009, the chart of accounts (menu 1537) with its account details, and the default forms of
' user-defined objects (the entries under menu 47616) - each a plain form with only the items the
' library touches, finding its record on the company database (Form.SaveRecord) and, for the
' accounts, writing it back.
Namespace SAPbouiCOM

    Friend Module SystemForms
        Private _counter As Integer

        ''' <summary>Opens the form of a client menu; a menu of the add-on's opens nothing.</summary>
        Friend Sub Open(app As Application, menuUID As String)
            Select Case menuUID
                Case "2050" : Document(app, "139", "17", "ORDR", "RDR1")
                Case "2051" : Document(app, "140", "15", "ODLN", "DLN1")
                Case "2308" : Document(app, "141", "18", "OPCH", "PCH1")
                Case "2309" : Document(app, "181", "19", "ORPC", "RPC1")
                Case "11009" : NewForm(app, "11009", "", BoFormMode.fm_OK_MODE, "18", BoFormItemTypes.it_EDIT)
                Case "1537"
                    ' The account code "13" finds the account (OACT); "43" (Account Details) opens its details.
                    Dim chart = NewForm(app, "804", "1", BoFormMode.fm_OK_MODE, "13", BoFormItemTypes.it_EDIT, "1", BoFormItemTypes.it_BUTTON, "43", BoFormItemTypes.it_BUTTON)
                    Dim account = chart.DataSources.DBDataSources.Add("OACT")
                    DirectCast(chart.Items.Item("13").Specific, EditText).DataBind.SetBound(True, "OACT", "AcctCode")
                    chart.Items.Item("43").OnPress = Sub() Details(app, chart, account)
                Case Else
                    ' A user-defined object's default form: its entry under 47616 reads "<code> - <title>".
                    For Each m As MenuItem In app.Menus.Item("47616").SubMenus
                        Dim code = m.String.Split({" - "}, 2, StringSplitOptions.None)(0)
                        If m.UID = menuUID Then NewForm(app, "UDO_FT_" & code, code, BoFormMode.fm_ADD_MODE, "1", BoFormItemTypes.it_BUTTON)
                    Next
            End Select
        End Sub

        ''' <summary>A marketing document: number "8" (DocNum), button "1" and lines matrix "38" (column "1": ItemCode).</summary>
        Private Sub Document(app As Application, typeEx As String, objectType As String, header As String, lines As String)
            Dim f = NewForm(app, typeEx, objectType, BoFormMode.fm_ADD_MODE, "8", BoFormItemTypes.it_EDIT, "1", BoFormItemTypes.it_BUTTON, "38", BoFormItemTypes.it_MATRIX)
            f.DataSources.DBDataSources.Add(header)
            f.DataSources.DBDataSources.Add(lines)
            DirectCast(f.Items.Item("8").Specific, EditText).DataBind.SetBound(True, header, "DocNum")
            DirectCast(f.Items.Item("38").Specific, Matrix).Columns.AddInternal("1", BoFormItemTypes.it_EDIT).DataBind.SetBound(True, lines, "ItemCode")
        End Sub

        ''' <summary>
        ''' Account Details (750) of the account the chart shows: "36" frozen and "13" remarks. Its
        ''' "1" hands them to the chart's record, closes and leaves the chart in update mode.
        ''' </summary>
        Private Sub Details(app As Application, chart As Form, account As DBDataSource)
            Dim wasFrozen = account.GetValue("FrozenFor", 0) = "Y", comments = account.GetValue("FrozenComm", 0)
            Dim f = NewForm(app, "750", "", BoFormMode.fm_OK_MODE, "36", BoFormItemTypes.it_CHECK_BOX, "13", BoFormItemTypes.it_EDIT, "1", BoFormItemTypes.it_BUTTON)
            Dim frozen As CheckBox = f.Items.Item("36").Specific, remarks As EditText = f.Items.Item("13").Specific
            frozen.Checked = wasFrozen
            remarks.Value = comments
            f.Items.Item("1").OnPress = Sub()
                                            account.SetValue("FrozenFor", 0, If(frozen.Checked, "Y", "N"))
                                            account.SetValue("FrozenComm", 0, remarks.Value)
                                            chart.Mode = BoFormMode.fm_UPDATE_MODE
                                            f.Close()
                                        End Sub
        End Sub

        ''' <summary>Lists under 47616 the default form of each user-defined object that has one (OUDO) as "code - name".</summary>
        Friend Sub ListUdos(menus As Menus)
            For Each row In Host.Run("Select Code, Name From OUDO Where CanDefForm = 'Y'").Rows
                If menus.Find("47616_" & CStr(row(0))) Is Nothing Then menus.AddInternal("47616_" & CStr(row(0)), row(0) & " - " & row(1), BoMenuType.mt_STRING)
            Next
        End Sub

        ''' <summary>Opens a visible system form with the items given as pairs of unique ID and type.</summary>
        Private Function NewForm(app As Application, typeEx As String, objectType As String, mode As BoFormMode, ParamArray items() As Object) As Form
            _counter += 1
            Dim f As New Form(app, "F_" & _counter, typeEx, True) With {.Mode = mode, .Visible = True}
            f.BusinessObject.Type = objectType
            For i = 0 To items.Length - 1 Step 2
                f.Items.Add(CStr(items(i)), CType(items(i + 1), BoFormItemTypes))
            Next
            app.Forms.Add(f)
            Return f
        End Function

    End Module

End Namespace
