Imports System.Globalization
Imports System.IO
Imports IXLAREN
Imports UI = SAPbouiCOM

''' <summary>The client helpers as an add-on calls them: forms from XML, form building, menus and forms, messages (J41-J44).</summary>
Public Class ClientFormsTests
    ''' <summary>
    ''' Each test connects through StartTests.Connect. The client's desktop, menus, forms, message
    ''' boxes and status bar are read through app.
    ''' </summary>
    Private ReadOnly app As UI.Application = StartTests.Connect()

    Public Sub New()
        ' Listeners are cleared so that a handler left from another test does not react to these
        ' forms' events.
        B1.eventListener.removeListeners()
    End Sub

    <Fact>
    Public Sub J41_form_from_xml_takes_the_best_font_size_its_translations_features_and_object_type()
        Dim xml = <Application><forms><action type="add">
                      <form FormType="TST41" uid="x" title="[[title]]" width="400" height="300" ObjectType="">
                          <datasources><userdatasources><action type="add"><datasource uid="udsName" type="9" size="30"/></action></userdatasources></datasources>
                          <items><action type="add">
                              <item uid="fldA" type="99" visible="0"><specific caption="A" val_on="1"/></item>
                              <item uid="fldB" type="99"><specific caption="B" val_on="2"/></item>
                              <item uid="txtName" type="16"><specific><databind databound="1" table="" alias="udsName"/></specific></item>
                              <item uid="chkPro" type="121" feature="pro"><specific caption="Pro"/></item>
                          </action></items>
                      </form></action></forms></Application>
        ' Every "[[title]]" placeholder in the XML is replaced by "Customers" when the form loads.
        Dim translations As New MyHash From {{"[[title]]", "Customers"}}
        ' The loader picks one XML from the dictionary keyed by font size. The test expects the
        ' entry at key 10, because only that entry is a full form. The form gets business object
        ' type "XHDR", and with the features "basic", chkPro, which is marked feature="pro", is
        ' never created.
        Dim f = B1.form_loadFromXML(New Dictionary(Of Integer, String) From {{8, "<small/>"}, {10, xml.ToString()}, {16, "<large/>"}}, translations, "XHDR", "basic")

        Assert.StartsWith("TST", f.UniqueID)
        Assert.Equal("Customers", f.Title)
        Assert.Equal("XHDR", f.BusinessObject.Type)
        Assert.False(B1.form_itemExists(f, "chkPro"))
        ' fldA is invisible and the test expects pane level 2, the val_on of fldB. The form's left
        ' edge is centred, for example (desktop width - 400) \ 2.
        Assert.Equal(2, f.PaneLevel)
        Assert.Equal((app.Desktop.Width - 400) \ 2, f.Left)
        ' The form wrapper, reached through the form object or its UniqueID, writes through the
        ' item and reads back through the bound user data source.
        B1.form(f).setItemValue("txtName", "Ann")
        Assert.Equal("Ann", B1.form(f.UniqueID).getUdsValue("udsName"))

        B1.Form_Update_by_XML(<Application><forms><action type="update"><form uid="x"><items><action type="add">
                                  <item uid="lblNote" type="8"><specific caption="Note"/></item>
                              </action></items></form></action></forms></Application>.ToString(), f)
        Assert.Equal("Note", B1.StaticText_Get_Caption(f, "lblNote"))

        ' Permission IDs in capitals for the form type Tst41p: the form's own ID is no item key.
        TestData.Insert("Insert Into OUPT (AbsId) Values (N'TST41P'), (N'TST41P.fldA')")
        Dim g = B1.form_loadFromXML(xml.ToString().Replace("TST41", "Tst41p"), applyPermissonsToItems:=True)
        Assert.True(g.Items.Item("fldA").Visible)
    End Sub

    <Fact>
    Public Sub J41_an_action_the_client_refuses_fails_the_load_with_the_clients_error()
        Dim xml = <Application><forms><action type="add"><form FormType="TST41" uid="x"><items><action type="add">
                      <item uid="txt" type="16"/><item uid="txt" type="16"/>
                  </action></items></form></action></forms></Application>
        ' Two items with UID "txt" make the client refuse the add action. The load throws an
        ' exception whose message contains the client's "Already exists (txt)" error.
        Dim ex = Assert.Throws(Of Exception)(Function() B1.form_loadFromXML(xml.ToString()))
        Assert.Contains("Already exists (txt)", ex.Message)
    End Sub

    <Fact>
    Public Sub J42_form_built_in_code_shows_labels_values_waits_and_panes()
        Dim f = B1.form_loadFromXML(<Application><forms><action type="add"><form FormType="TST42" uid="x">
                                        <datasources><userdatasources><action type="add"><datasource uid="udsAll" type="9" size="1"/></action></userdatasources></datasources>
                                        <items><action type="add">
                                            <item uid="lblPlsWait" type="8" visible="0"><specific caption=""/></item>
                                            <item uid="fld1" type="99"><specific caption="One" val_on="1"/></item>
                                            <item uid="fld2" type="99"><specific caption="Two" val_on="2"/></item>
                                            <item uid="cmbKind" type="113"><specific><ValidValues><action type="add">
                                                <ValidValue value="A" description="Alpha"/><ValidValue value="B" description="Beta"/>
                                            </action></ValidValues></specific></item>
                                        </action></items></form></action></forms></Application>.ToString())
        B1.Form_Add_Label(f, "lblCode", 10, 10, "Code")
        B1.Form_Add_Edittext(f, "txtCode", 100, 10).LinkTo = "lblCode"
        B1.Form_Add_Button(f, "btnGo", 10, 40, "Go")
        B1.Form_Add_CheckBox(f, "chkAll", 0, 0, 80, "All", dataBind:=New B1.dataBinding With {.isBound = True, .boundTable = "", .boundAlias = "udsAll"})
        ' chkAll is moved 2 points below btnGo: top = 40 + btnGo's height + 2.
        B1.positionItemBelowOtherItem(f, "btnGo", "chkAll")
        Assert.Equal(40 + f.Items.Item("btnGo").Height + 2, f.Items.Item("chkAll").Top)

        DirectCast(f.Items.Item("txtCode").Specific, UI.EditText).Value = "C1"
        ' txtCode is linked to lblCode, so the text combines the label caption and the value as
        ' "Code: C1".
        Assert.Equal("Code: C1", B1.Get_Label_and_Item_Data(f, "txtCode"))
        Assert.Equal("C1", B1.Item_Get_Content(f, "txtCode"))
        ' Clicking the checkbox bound to udsAll stores "Y" in that user data source.
        f.Items.Item("chkAll").Click()
        Assert.Equal("Y", f.DataSources.UserDataSources.Item("udsAll").ValueEx)

        ' The wait message shows its text in the hidden lblPlsWait label. Stopping it hides the
        ' label again and leaves the form unfrozen.
        B1.Form_Start_Please_Wait_Message(f, "Wait")
        Assert.True(f.Items.Item("lblPlsWait").Visible)
        Assert.Equal("Wait", B1.StaticText_Get_Caption(f, "lblPlsWait"))
        B1.Form_Stop_Please_Wait_Message(f)
        Assert.False(f.Items.Item("lblPlsWait").Visible)
        Assert.False(f.Frozen)

        ' Tabs switch the pane; a value the add-on locks cannot be changed by the user.
        B1.eventListener.addItemEventListenerAfter("TST42", "*", UI.BoEventTypes.et_ITEM_PRESSED, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) B1.Form_Handle_Tabbing(form, ev))
        ' The before-handler on the combo makes Select throw. No value is taken, so the selected
        ' value stays Nothing.
        B1.eventListener.addItemEventListenerBefore("TST42", "cmbKind", UI.BoEventTypes.et_COMBO_SELECT, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent, ByRef bubble As Boolean) B1.assertItemCannotBeChanged(ev))
        f.Items.Item("fld2").Click()
        Assert.Equal(2, f.PaneLevel)
        Assert.Throws(Of Exception)(Sub() DirectCast(f.Items.Item("cmbKind").Specific, UI.ComboBox).Select("B"))
        Assert.Null(B1.Combo_Get_Selected_Value(f, "cmbKind"))
    End Sub

    <Fact>
    Public Sub J43_menus_load_take_an_image_and_go_and_a_menu_opens_the_clients_form()
        B1.setCulture(New CultureInfo("en-US"))
        B1.Menu_Add("43520", "TST_M", "Tests", type:=UI.BoMenuType.mt_POPUP)
        B1.Menu_Add("43520\TST_M", "TST_M1", "One")
        ' A menu with UID TST_M1 already exists. The add returns that menu, whose string is still
        ' "One" rather than "Again".
        Assert.Equal("One", B1.Menu_Add("43520\TST_M", "TST_M1", "Again").String)
        Dim menusXml = <Application><Menus><action type="add">
                           <Menu FatherUID="TST_M" UniqueID="TST_M2" String="Two" Type="1" Position="0"/>
                       </action></Menus></Application>.ToString()
        B1.Menus_Load(menusXml)
        Assert.Equal("TST_M2", app.Menus.Item("TST_M").SubMenus.Item(0).UID)
        ' The bitmap is saved to a file whose path becomes the menu image. The test deletes that
        ' file afterwards.
        B1.Menus_Set_Image("TST_M2", New Drawing.Bitmap(4, 4), "tst_m2")
        Assert.True(File.Exists(app.Menus.Item("TST_M2").Image))
        File.Delete(app.Menus.Item("TST_M2").Image)
        ' Removing by the same XML deletes TST_M2. Menu_Remove reports True the first time for
        ' TST_M and False once the menu is gone.
        B1.Menus_Remove(menusXml)
        Assert.Throws(Of Runtime.InteropServices.COMException)(Function() app.Menus.Item("TST_M2"))
        Assert.True(B1.Menu_Remove("TST_M"))
        Assert.False(B1.Menu_Remove("TST_M"))

        ' openForm opens form type 11009 and puts "X1" into item "18" of the form that becomes
        ' active.
        B1.openForm("11009", "X1")
        Assert.Equal("X1", DirectCast(app.Forms.ActiveForm.Items.Item("18").Specific, UI.EditText).Value)
    End Sub

    <Fact>
    Public Sub J44_messages_prompts_and_status_bar_show_their_formatted_text()
        B1.MsgInfo("Saved {0} rows", 3)
        Assert.Equal("Saved 3 rows", app.LastMessageBoxText)
        B1.Msg("Failed: {0}", "A1")
        Assert.StartsWith("Failed: A1", app.LastMessageBoxText)
        ' The queued answer 2 makes Prompt_Yes_No return False. No answer is queued for
        ' Prompt_2_Buttons, which the test expects to return True.
        app.AnswerNextMessageBox(2)
        Assert.False(B1.Prompt_Yes_No("Delete {0}?", "A1"))
        Assert.Equal("Delete A1?", app.LastMessageBoxText)
        Assert.True(B1.Prompt_2_Buttons("Keep {0}?", "Keep", "Drop", "A1"))
        ' The format arguments are applied to the status text, and the warning type is passed
        ' through unchanged.
        B1.StatusBarMessage("Row {0} is empty", UI.BoStatusBarMessageType.smt_Warning, UI.BoMessageTime.bmt_Short, 4)
        Assert.Equal("Row 4 is empty", app.StatusBar.LastText)
        Assert.Equal(UI.BoStatusBarMessageType.smt_Warning, app.StatusBar.LastType)
        ' The price is shown with two decimals, and the whole part is padded to two digits,
        ' "05.50", before the currency.
        Assert.Equal("05.50 USD", B1.Format_Price(5.5, "USD"))
    End Sub
End Class

''' <summary>The library's own texts, for comparing what the client showed.</summary>
Friend Module LibraryText
    ''' <summary>
    ''' The resources are read from the assembly that holds B1. Res therefore returns the same
    ''' localised texts the library uses in its messages, which lets the tests compare the exact
    ''' message text.
    ''' </summary>
    Private ReadOnly resources As New Resources.ResourceManager("IXLAREN.Resources", GetType(B1).Assembly)

    Friend Function Res(name As String) As String
        ' ResourceManager.GetString returns Nothing for a name the library does not define, so a
        ' misspelt name fails the comparison instead of throwing.
        Return resources.GetString(name)
    End Function
End Module
