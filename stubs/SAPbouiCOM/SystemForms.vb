' Stand-in for SAP Business One's UI API (test double): the client's own forms that its menus open
' and the library drives - the document forms (menus 2050, 2051, 2308, 2309), the form of menu
' 11009, the chart of accounts (menu 1537) with its account details, and the default forms of
' user-defined objects (the entries under menu 47616) - each a plain form with only the items the
' library touches. Finding their records on the company database comes later.
Namespace SAPbouiCOM

    Friend Module SystemForms
        Private _counter As Integer

        ''' <summary>Opens the form of a client menu; a menu of the add-on's opens nothing.</summary>
        Friend Sub Open(app As Application, menuUID As String)
            Select Case menuUID
                Case "2050" : Document(app, "139", "17")
                Case "2051" : Document(app, "140", "15")
                Case "2308" : Document(app, "141", "18")
                Case "2309" : Document(app, "181", "19")
                Case "11009" : NewForm(app, "11009", "", BoFormMode.fm_OK_MODE, "18", BoFormItemTypes.it_EDIT)
                Case "1537"
                    ' "43" (Account Details) opens the details form of the account found.
                    Dim chart = NewForm(app, "804", "", BoFormMode.fm_OK_MODE, "13", BoFormItemTypes.it_EDIT, "1", BoFormItemTypes.it_BUTTON, "43", BoFormItemTypes.it_BUTTON)
                    chart.Items.Item("43").OnPress = Sub() NewForm(app, "750", "1", BoFormMode.fm_OK_MODE, "36", BoFormItemTypes.it_CHECK_BOX,
                                                                   "13", BoFormItemTypes.it_EDIT, "1", BoFormItemTypes.it_BUTTON)
                Case Else
                    ' A user-defined object's default form: its entry under 47616 reads "<code> - <title>".
                    For Each m As MenuItem In app.Menus.Item("47616").SubMenus
                        Dim code = m.String.Split({" - "}, 2, StringSplitOptions.None)(0)
                        If m.UID = menuUID Then NewForm(app, "UDO_FT_" & code, code, BoFormMode.fm_ADD_MODE, "1", BoFormItemTypes.it_BUTTON)
                    Next
            End Select
        End Sub

        ''' <summary>A marketing document: number "8", button "1" and lines matrix "38" (column "1").</summary>
        Private Sub Document(app As Application, typeEx As String, objectType As String)
            Dim f = NewForm(app, typeEx, objectType, BoFormMode.fm_ADD_MODE, "8", BoFormItemTypes.it_EDIT, "1", BoFormItemTypes.it_BUTTON, "38", BoFormItemTypes.it_MATRIX)
            DirectCast(f.Items.Item("38").Specific, Matrix).Columns.AddInternal("1", BoFormItemTypes.it_EDIT)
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
