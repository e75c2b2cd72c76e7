Imports System.IO
Imports UI = SAPbouiCOM

''' <summary>Event logging, the add-on's life and the event dispatcher as a user's actions drive them (J04, J05, J50).</summary>
Public Class EventTests
    ''' <summary>
    ''' app is shared, so its handlers and filters can outlast a test unless the test undoes them.
    ''' </summary>
    Private ReadOnly app As UI.Application = StartTests.Connect()
    Private ReadOnly f As UI.Form
    ''' <summary>
    ''' The listeners append to seen in the order they run, so the assertions check the order of
    ''' calls.
    ''' </summary>
    Private ReadOnly seen As New List(Of String)

    Public Sub New()
        ' B1.eventListener is shared across tests, and xUnit makes a new instance for each test.
        ' Clearing the listeners here means no listener from an earlier test takes part. The form
        ' has a button, a checkbox, an OK button "1" at top 250, two panes with pane1's val_on of
        ' 2, and a rectangle.
        B1.eventListener.removeListeners()
        f = B1.form_loadFromXML(<Application><forms><action type="add"><form FormType="TSTE" uid="x" ObjectType="XEVT" width="400" height="300">
                                    <items><action type="add">
                                        <item uid="btn" type="4"><specific caption="Go"/></item>
                                        <item uid="chk" type="121"><specific caption="Done"/></item>
                                        <item uid="1" type="4" top="250"><specific caption="OK"/></item>
                                        <item uid="pane1" type="99" top="10" height="20"><specific caption="One" val_on="2"/></item>
                                        <item uid="pane3" type="99" top="10" height="20"><specific caption="Three"/></item>
                                        <item uid="rect" type="100"/>
                                    </action></items></form></action></forms></Application>.ToString())
    End Sub

    Private ReadOnly Property Check As UI.CheckBox
        Get
            ' The checkbox is read from the form on each access, so its Checked state is always
            ' current.
            Return f.Items.Item("chk").Specific
        End Get
    End Property

    <Fact>
    Public Sub J04_item_menu_data_app_events_and_calls_are_logged_per_user_and_day()
        Dim home = Environment.CurrentDirectory
        ' Switching to the temp folder sends the relative Logs path, and the plain log file,
        ' there. Finally switches back even when an assertion fails.
        Environment.CurrentDirectory = Path.GetTempPath()
        Try
            ' One file per user and per day, named from the company's user name and today's date.
            Dim logFile = Path.Combine("Logs", String.Format("log-{0}-{1:yyyy-MM-dd}.txt", app.Company.UserName, Date.Now))
            ' Lines already in today's file are counted, so only this test's lines are compared.
            Dim earlier = If(File.Exists(logFile), File.ReadAllLines(logFile).Length, 0)
            B1.eventListener.addItemEventListenerAfter("TSTE", "btn", UI.BoEventTypes.et_ITEM_PRESSED, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) B1.EventLog(ev, "pressed"))
            B1.eventListener.addMenuEventListenerBefore("TST_LOG", Sub(ByRef menuEvent As UI.MenuEvent) B1.EventLog(menuEvent))
            B1.eventListener.addDataEventListenerAfter("TSTE", UI.BoEventTypes.et_FORM_DATA_ADD, Sub(ByRef form As UI.Form, ByRef info As UI.BusinessObjectInfo) B1.EventLog(info))
            f.Items.Item("btn").Click()
            app.ActivateMenuItem("TST_LOG")
            ' Add mode plus a click on "1" raises et_FORM_DATA_ADD for the data listener.
            f.Mode = UI.BoFormMode.fm_ADD_MODE
            f.Items.Item("1").Click()
            B1.EventLog(UI.BoAppEventTypes.aet_ShutDown)
            B1.FunctionLog("Order_Create", {"C1", 3})
            B1.log("J04 done")

            ' Each line is cut after its first field: IndexOf finds the first "," between fields,
            ' and + 2 keeps the text from the next opening quote. This leaves the kind letter, I,
            ' M, D, A or F, at the start.
            Dim logged = File.ReadAllLines(logFile).Skip(earlier).Select(Function(l) l.Substring(l.IndexOf(""",""") + 2)).ToList()
            ' Only the last five lines are compared, in logging order. The form's UniqueID differs
            ' from run to run, so it is built into the expected lines.
            Assert.Equal({"""I"",""et_ITEM_PRESSED"",""A"",""TSTE"",""" & f.UniqueID & """,""btn"",""[Row=-1] [Col=] [] [] [Success] []"",""pressed""",
                          """M"",""Menu"",""B"","""",""TST_LOG"","""",""[]"",""""",
                          """D"",""et_FORM_DATA_ADD"",""A"",""TSTE"",""" & f.UniqueID & """,""XEVT"",""[Success] [Key=]"",""""",
                          """A"",""aet_ShutDown"","""","""","""","""","""",""""",
                          """F"",""Order_Create"","""","""","""","""",""C1, 3"","""""}, logged.Skip(logged.Count - 5))
            ' A call with an argument left out (Nothing) is logged too.
            B1.FunctionLog("Order_Create", New Object() {Nothing, 3})
            ' A Nothing argument is written as empty text, so the argument list reads ", 3".
            Assert.EndsWith("""F"",""Order_Create"","""","""","""","""","", 3"",""""", File.ReadAllLines(logFile).Last())
            ' B1.log writes to a file named by date alone, in the current folder rather than Logs.
            Assert.EndsWith(" J04 done", File.ReadAllLines(String.Format("log-{0:yyyy-MM-dd}.txt", Date.Now)).Last())
        Finally
            Environment.CurrentDirectory = home
        End Try
    End Sub

    <Fact>
    Public Sub J05_add_on_ends_its_message_loop_after_its_call_returns()
        ' As an add-on's menu handler would, from within the message loop of the add-on's thread.
        Dim returned = False, gaveUp = False
        ' quit runs on the message loop that Application.Run starts, as an add-on's menu handler
        ' would.
        Dim quit As New Windows.Forms.Timer With {.Interval = 100}
        ' The watchdog ends the loop after 10 seconds if addonTerminateCorrectly never makes Run
        ' return, so the test fails instead of hanging.
        Dim watchdog As New Windows.Forms.Timer With {.Interval = 10000}
        AddHandler quit.Tick, Sub()
                                  quit.Stop()
                                  B1.addonTerminateCorrectly()
                                  ' This is set only if addonTerminateCorrectly returns to its
                                  ' caller rather than ending the thread.
                                  returned = True
                              End Sub
        AddHandler watchdog.Tick, Sub()
                                      gaveUp = True
                                      Windows.Forms.Application.ExitThread()
                                  End Sub
        quit.Start()
        watchdog.Start()
        Windows.Forms.Application.Run()
        ' The watchdog is stopped so it cannot fire in a later message loop on this thread.
        watchdog.Stop()
        Assert.True(returned)
        Assert.False(gaveUp)

        ' Only starting and stopping are checked: neither call may throw.
        Dim keeper As New B1.timeConsumingDisconnectionPreventerTimerClass()
        keeper.Start()
        keeper.Stop()
    End Sub

    <Fact>
    Public Sub J50_item_events_reach_the_listeners_of_their_item_and_of_every_item_before_and_after()
        B1.eventListener.addItemEventListenerBefore("TSTE", "btn", UI.BoEventTypes.et_ITEM_PRESSED, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent, ByRef bubble As Boolean) seen.Add("before btn on " & form.UniqueID))
        B1.eventListener.addItemEventListenerBefore("TSTE", "*", UI.BoEventTypes.et_ITEM_PRESSED, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent, ByRef bubble As Boolean) seen.Add("before * " & ev.ItemUID))
        B1.eventListener.addItemEventListenerAfter("TSTE", "btn", UI.BoEventTypes.et_ITEM_PRESSED, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) seen.Add("after btn"))
        B1.eventListener.addItemEventListenerAfter("TSTE", "*", UI.BoEventTypes.et_ITEM_PRESSED, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) seen.Add("after * " & ev.ItemUID))
        f.Items.Item("btn").Click()
        f.Items.Item("chk").Click()
        ' Before listeners run before after listeners; within each, the item's own listener comes
        ' before "*". chk has only the "*" listeners.
        Assert.Equal({"before btn on " & f.UniqueID, "before * btn", "after btn", "after * btn", "before * chk", "after * chk"}, seen)
        ' The listeners did not block the press, so the checkbox was ticked.
        Assert.True(Check.Checked)
    End Sub

    <Fact>
    Public Sub J50_a_before_listener_that_sets_bubbleEvent_to_False_stops_the_users_action()
        B1.eventListener.addItemEventListenerBefore("TSTE", "chk", UI.BoEventTypes.et_ITEM_PRESSED, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent, ByRef bubble As Boolean) bubble = False)
        ' Registered after the chk listener, "*" runs second and sees the False set before it.
        B1.eventListener.addItemEventListenerBefore("TSTE", "*", UI.BoEventTypes.et_ITEM_PRESSED, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent, ByRef bubble As Boolean) seen.Add("* sees " & bubble))
        B1.eventListener.addItemEventListenerAfter("TSTE", "chk", UI.BoEventTypes.et_ITEM_PRESSED, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) seen.Add("after"))
        f.Items.Item("chk").Click()
        ' Once bubble is False, the after listener never runs and the checkbox stays unticked.
        Assert.Equal({"* sees False"}, seen)
        Assert.False(Check.Checked)

        ' The data listener captures veto, so changing it between clicks changes the listener's
        ' answer.
        Dim veto = True
        B1.eventListener.addDataEventListenerBefore("TSTE", UI.BoEventTypes.et_FORM_DATA_UPDATE, Sub(ByRef form As UI.Form, ByRef info As UI.BusinessObjectInfo, ByRef bubble As Boolean)
                                                                                                        seen.Add("update " & info.Type)
                                                                                                        bubble = Not veto
                                                                                                    End Sub)
        B1.eventListener.addDataEventListenerAfter("TSTE", UI.BoEventTypes.et_FORM_DATA_UPDATE, Sub(ByRef form As UI.Form, ByRef info As UI.BusinessObjectInfo) seen.Add("updated"))
        f.Mode = UI.BoFormMode.fm_UPDATE_MODE
        ' Pressing OK in update mode raises the data update, which the vetoing listener stops, so
        ' the form stays in update mode.
        f.Items.Item("1").Click()
        Assert.Equal(UI.BoFormMode.fm_UPDATE_MODE, f.Mode)
        veto = False
        f.Items.Item("1").Click()
        ' Each OK press is first seen as a press by "*". "updated" appears only after the second,
        ' unvetoed update.
        Assert.Equal({"* sees False", "* sees True", "update XEVT", "* sees True", "update XEVT", "updated"}, seen)
        Assert.Equal(UI.BoFormMode.fm_OK_MODE, f.Mode)
    End Sub

    <Fact>
    Public Sub J50_right_click_offers_the_listeners_menu_entry_on_its_item_and_runs_its_handler()
        Dim offered As String = Nothing
        Dim watch As UI.Application.RightClickEventEventHandler =
            Sub(ByRef info As UI.ContextMenuInfo, ByRef bubble As Boolean)
                ' The entry is looked for only in the before phase, under menu "1280", by its
                ' caption "Copy row".
                If info.BeforeAction Then offered = app.Menus.Item("1280").SubMenus.Cast(Of UI.MenuItem).Where(Function(m) m.String = "Copy row").Select(Function(m) m.UID).FirstOrDefault()
            End Sub
        AddHandler app.RightClickEvent, watch
        Try
            B1.eventListener.addRightClickListener("TSTE", "btn", "Copy row", Sub(ByRef menuEvent As UI.MenuEvent, ByRef form As UI.Form) seen.Add(menuEvent.MenuUID & " on " & form.UniqueID))
            f.Items.Item("chk").Click(UI.BoCellClickType.ct_Right)
            ' The entry belongs to btn only, so right-clicking chk offers nothing.
            Assert.Null(offered)
            f.Items.Item("btn").Click(UI.BoCellClickType.ct_Right)
            Assert.NotNull(offered)
            app.ActivateMenuItem(offered)
            Assert.Equal({offered & " on " & f.UniqueID}, seen)
        Finally
            ' The handler is taken off the shared application so it does not fire in later tests.
            RemoveHandler app.RightClickEvent, watch
        End Try
    End Sub

    <Fact>
    Public Sub J50_filters_let_through_only_what_was_listened_for_when_they_were_applied()
        B1.eventListener.addItemEventListenerAfter("TSTE", "btn", UI.BoEventTypes.et_ITEM_PRESSED, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) seen.Add("pressed"))
        B1.eventListener.addMenuEventListenerAfter("TST_FILTER", Sub(ByRef menuEvent As UI.MenuEvent) seen.Add("menu"))
        Try
            ' The filter is built from the listeners registered at this point. The et_CLICK
            ' listener added after it never receives events, so "clicked" is missing from the
            ' result.
            B1.eventListener.applyFilters()
            B1.eventListener.addItemEventListenerAfter("TSTE", "btn", UI.BoEventTypes.et_CLICK, Sub(ByRef form As UI.Form, ByRef ev As UI.ItemEvent) seen.Add("clicked"))
            f.Items.Item("btn").Click()
            app.ActivateMenuItem("TST_FILTER")
            Assert.Equal({"pressed", "menu"}, seen)
        Finally
            ' SetFilter is called in Finally so the filter set here does not stay on the shared
            ' application.
            app.SetFilter()
        End Try
    End Sub

    <Fact>
    Public Sub J50_ready_made_handlers_size_the_rectangle_and_switch_panes()
        f.ClientWidth = 600
        B1.eventListener.rectangleStandardResizeHandler(f, Nothing)
        Dim rect = f.Items.Item("rect")
        ' With ClientWidth 600 the rectangle is inset by 5: width 600 - 5 - 5 = 590. Its height
        ' runs down to 30 + 5 above the OK button's top of 250, giving 215.
        Assert.Equal({5, 590, 250 - 30 - 5}, {rect.Left, rect.Width, rect.Height})

        B1.eventListener.addItemEventListenerAfter("TSTE", "pane1", UI.BoEventTypes.et_ITEM_PRESSED, AddressOf B1.eventListener.paneHandler)
        B1.eventListener.addItemEventListenerAfter("TSTE", "pane3", UI.BoEventTypes.et_ITEM_PRESSED, AddressOf B1.eventListener.paneHandler)
        f.Items.Item("pane1").Click()
        ' pane1's val_on of 2 sets PaneLevel 2, and pane3, which has no val_on, gives 3.
        Assert.Equal(2, f.PaneLevel)
        f.Items.Item("pane3").Click()
        Assert.Equal(3, f.PaneLevel)
        Assert.Contains("Pane", app.LastMessageBoxText)
    End Sub
End Class
