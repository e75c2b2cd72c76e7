Imports System.Collections
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Imports Microsoft.Office.Interop
Imports SAPbobsCOM
Imports SAPbouiCOM

Partial Public Module B1
#Region "B1 - Manager"
    Partial Public Class eventListener

        ''' <summary>
        ''' Filters SAP events
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Sub applyFilters()
            ' SetFilter installs only what is built here, so this must run after all listeners are
            ' registered. Registrations made later are not reflected until it runs again.
            Dim eventFilters As SAPbouiCOM.EventFilters = app.GetFilter
            eventFilters.Add(BoEventTypes.et_MENU_CLICK).AddEx("169")

            ' Maps each event type to the distinct form types taken from all four item and data
            ' registries. Before and after handlers share one list because the filter is per event
            ' type and form, not per BeforeAction.
            Dim eventTypes As New MyHash
            For Each eventType As BoEventTypes In _handlersItemAfter.Keys
                Dim formTypes As ArrayList

                If eventTypes.Contains(eventType) Then
                    formTypes = eventTypes.Item(eventType)
                Else
                    formTypes = New ArrayList
                    eventTypes.Update(eventType, formTypes)
                End If

                For Each formType As String In DirectCast(_handlersItemAfter.Item(eventType), MyHash).Keys
                    ' Several registries can list the same form type under one event type, and
                    ' Contains keeps the list free of duplicates.
                    If Not formTypes.Contains(formType) Then
                        formTypes.Add(formType)
                    End If
                Next
            Next

            For Each eventType As BoEventTypes In _handlersItemBefore.Keys
                Dim formTypes As ArrayList
                If eventTypes.Contains(eventType) Then
                    formTypes = eventTypes.Item(eventType)
                Else
                    formTypes = New ArrayList
                    eventTypes.Update(eventType, formTypes)
                End If

                For Each formType As String In DirectCast(_handlersItemBefore.Item(eventType), MyHash).Keys
                    If Not formTypes.Contains(formType) Then
                        formTypes.Add(formType)
                    End If
                Next
            Next

            For Each eventType As BoEventTypes In _handlersDataBefore.Keys
                Dim formTypes As ArrayList
                If eventTypes.Contains(eventType) Then
                    formTypes = eventTypes.Item(eventType)
                Else
                    formTypes = New ArrayList
                    eventTypes.Update(eventType, formTypes)
                End If

                For Each formType As String In DirectCast(_handlersDataBefore.Item(eventType), MyHash).Keys
                    If Not formTypes.Contains(formType) Then
                        formTypes.Add(formType)
                    End If
                Next
            Next

            For Each eventType As BoEventTypes In _handlersDataAfter.Keys
                Dim formTypes As ArrayList
                If eventTypes.Contains(eventType) Then
                    formTypes = eventTypes.Item(eventType)
                Else
                    formTypes = New ArrayList
                    eventTypes.Update(eventType, formTypes)
                End If

                For Each formType As String In DirectCast(_handlersDataAfter.Item(eventType), MyHash).Keys
                    If Not formTypes.Contains(formType) Then
                        formTypes.Add(formType)
                    End If
                Next
            Next


            ' One filter per event type, admitting only the form types collected above. Events
            ' from other forms are not delivered to this add-on.
            For Each eventType As BoEventTypes In eventTypes.Keys
                Dim filter As EventFilter = eventFilters.Add(eventType)
                For Each formType As String In DirectCast(eventTypes.Item(eventType), ArrayList)
                    filter.AddEx(formType)
                Next
            Next

            ' Right-click is added with no form restriction because listeners may use an empty
            ' form type to match any form. It is added only when at least one right-click listener
            ' exists.
            If _rightClickEvents.Count > 0 Then
                eventFilters.Add(BoEventTypes.et_RIGHT_CLICK)
            End If

            app.SetFilter(eventFilters)

        End Sub

        ''' <summary>
        ''' Handles the details of menu events.
        ''' </summary>
        ''' <param name="menuEvent"></param>
        ''' <param name="bubbleEvent"></param>
        ''' <remarks></remarks>
        Public Shared Sub handleMenuEvent(ByRef menuEvent As MenuEvent, ByRef bubbleEvent As Boolean)

            Dim menuUID As String = menuEvent.MenuUID
            ' Each menu UID holds one delegate, possibly a multicast built by repeated add calls,
            ' and its targets run in registration order. Menu handlers are not given bubbleEvent,
            ' so they cannot cancel the client's processing.
            If menuEvent.BeforeAction Then
                If Not _handlersMenuBefore.Contains(menuUID) Then
                    Return
                End If

                Dim handler As menuEventHandlerBefore = _handlersMenuBefore.Item(menuUID)
                handler.Invoke(menuEvent)
            Else
                If Not _handlersMenuAfter.Contains(menuUID) Then
                    Return
                End If

                Dim handler As menuEventHandlerAfter = _handlersMenuAfter.Item(menuUID)
                handler.Invoke(menuEvent)
            End If
        End Sub


        ''' <summary>
        ''' Handles the details of Item events.
        ''' </summary>
        ''' <param name="itemEvent"></param>
        ''' <param name="bubbleEvent"></param>
        ''' <remarks></remarks>
        Public Shared Sub handleItemEvent(ByRef itemEvent As ItemEvent, ByRef bubbleEvent As Boolean)

            Dim evtType As BoEventTypes = itemEvent.EventType

            Dim itemUID As String = itemEvent.ItemUID
            Dim formUID As String = itemEvent.FormUID
            Dim formType As String = itemEvent.FormTypeEx

            ' The handler tables are keyed by FormTypeEx, so the form type passed when registering
            ' must match that string exactly.
            If itemEvent.BeforeAction Then
                If Not _handlersItemBefore.Contains(evtType) Then Return

                Dim formHandlers As MyHash = _handlersItemBefore.Item(evtType)
                If Not formHandlers.Contains(formType) Then Return

                Dim itemHandlers As MyHash = formHandlers.Item(formType)

                If itemHandlers.Contains(itemUID) Then
                    Dim handler As itemEventHandlerBefore = itemHandlers.Item(itemUID)
                    handler.Invoke(app.Forms.Item(formUID), itemEvent, bubbleEvent)
                End If

                ' A "*" item UID registers for every item of the form type. It runs after the
                ' exact-item handler for the same event and receives the same ByRef bubbleEvent,
                ' so it sees and can overwrite what that handler set.
                If itemHandlers.Contains("*") Then
                    Dim handler As itemEventHandlerBefore = itemHandlers.Item("*")
                    handler.Invoke(app.Forms.Item(formUID), itemEvent, bubbleEvent)
                End If

            Else ' After
                If Not _handlersItemAfter.Contains(evtType) Then Return

                Dim formHandlers As MyHash = _handlersItemAfter.Item(evtType)
                If Not formHandlers.Contains(formType) Then Return

                Dim itemHandlers As MyHash = formHandlers.Item(formType)
                If itemHandlers.Contains(itemUID) Then
                    Dim handler As itemEventHandlerAfter = itemHandlers.Item(itemUID)
                    handler.Invoke(app.Forms.Item(formUID), itemEvent)
                End If

                If itemHandlers.Contains("*") Then
                    Dim handler As itemEventHandlerAfter = itemHandlers.Item("*")
                    handler.Invoke(app.Forms.Item(formUID), itemEvent)
                End If
            End If

        End Sub


        ''' <summary>
        ''' Handles the details of DataEvent events.
        ''' </summary>
        ''' <param name="dataEvent"></param>
        ''' <param name="bubbleEvent"></param>
        ''' <remarks></remarks>
        Public Shared Sub handleDataEvent(ByRef dataEvent As BusinessObjectInfo, ByRef bubbleEvent As Boolean)

            Dim evtType As BoEventTypes = dataEvent.EventType

            Dim formUID As String = dataEvent.FormUID
            Dim formType As String = dataEvent.FormTypeEx

            If dataEvent.BeforeAction Then
                If Not _handlersDataBefore.Contains(evtType) Then Return

                Dim formHandlers As MyHash = _handlersDataBefore.Item(evtType)
                If Not formHandlers.Contains(formType) Then Return

                ' Data handlers are keyed per event type and form type only. Every data event of
                ' that type on the form reaches the handler, regardless of item.
                Dim handler As dataEventHandlerBefore = formHandlers.Item(formType)
                handler.Invoke(app.Forms.Item(formUID), dataEvent, bubbleEvent)

            Else ' After
                If Not _handlersDataAfter.Contains(evtType) Then Return

                Dim formHandlers As MyHash = _handlersDataAfter.Item(evtType)
                If Not formHandlers.Contains(formType) Then Return

                Dim handler As dataEventHandlerAfter = formHandlers.Item(formType)
                handler.Invoke(app.Forms.Item(formUID), dataEvent)
            End If

        End Sub


        ''' <summary>
        ''' Handles Right Click Events
        ''' </summary>
        ''' <param name="eventInfo"></param>
        ''' <param name="bubbleEvent"></param>
        ''' <remarks></remarks>
        Public Shared Sub handleRightClickEvent(ByRef eventInfo As ContextMenuInfo, ByRef bubbleEvent As Boolean)
            Dim evtType As BoEventTypes = eventInfo.EventType
            Dim frm As SAPbouiCOM.Form = app.Forms.Item(eventInfo.FormUID)
            Dim formType As String = frm.TypeEx

            If eventInfo.BeforeAction Then
                Dim addit As Boolean
                For Each det As _rightClickEventInfo In _rightClickEvents
                    addit = False
                    ' An empty formType or itemUID on a listener matches any form or item. Both
                    ' conditions must hold for the entry to be added.
                    If (det.formType = "" OrElse det.formType = formType) AndAlso (det.itemUID = "" OrElse det.itemUID = eventInfo.ItemUID) Then
                        addit = True
                    End If

                    If addit Then
                        If Not det.detailsPicker Is Nothing Then
                            Dim menuDet As rightClickMenuDetails = det.detailsPicker.Invoke(eventInfo, bubbleEvent)
                            ' A picker that sets bubbleEvent to False ends the whole loop, so
                            ' later listeners neither add nor remove their entries for this click,
                            ' and the False value is passed back to the client.
                            If Not bubbleEvent Then Return
                            ' The picked UID and name replace the listener's values on every
                            ' click, so the after-menu lookup compares against whatever the picker
                            ' chose last. Menu_Remove clears any entry already under that UID
                            ' before it is added again.
                            det.menuUID = menuDet.UniqueID
                            det.menuName = menuDet.name
                            Menu_Remove(det.menuUID)
                        End If

                        Menu_Add("1280", det.menuUID, det.menuName, -1, BoMenuType.mt_STRING)
                    Else
                        ' Listeners that do not match this form and item remove their entry, so a
                        ' menu added for another form or item is not left in place.
                        Menu_Remove(det.menuUID)
                    End If
                Next
            Else
                ' Every listener's entry is removed on the after event, so each right-click starts
                ' with none of them present.
                For Each det As _rightClickEventInfo In _rightClickEvents
                    Menu_Remove(det.menuUID)
                Next
            End If

        End Sub


        ''' <summary>
        ''' Handles menu events for rightclicks upon the after event. 
        ''' </summary>
        ''' <param name="menuEvent"></param>
        ''' <param name="bubbleEvent"></param>
        ''' <remarks></remarks>
        Public Shared Sub handleMenuEventForRightClicks(ByRef menuEvent As MenuEvent, ByRef bubbleEvent As Boolean)
            If menuEvent.BeforeAction Then Exit Sub

            ' The handler receives the form active when the menu is chosen, read once before the
            ' loop, not the form the right-click came from.
            Dim activeForm As SAPbouiCOM.Form = app.Forms.ActiveForm
            For Each det As _rightClickEventInfo In _rightClickEvents
                If det.menuUID = menuEvent.MenuUID Then
                    ' Only det.handler is invoked here, and entries whose handler is Nothing are
                    ' skipped.
                    Dim handler As rightClickHandler = det.handler
                    If Not handler Is Nothing Then
                        handler.Invoke(menuEvent, activeForm)
                    End If
                End If
            Next
        End Sub


        ''' <summary>
        ''' Adds an item listener before the event. Only triggered for the form and particular item.
        ''' <example> To add a listener for the pressing of a system buttion for the Item Master Form:
        ''' <code>
        ''' ixlaren.app.addItemEventListenerBefore("200", "1", SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED, AddressOf mySystemButonHandler)
        ''' </code>
        ''' </example>
        ''' </summary>
        ''' <param name="formType">Specifies the FormType which the event belongs to</param>
        ''' <param name="itemUID">ItemUID of the item which generates the event</param>
        ''' <param name="eventType">Type of the event</param>
        ''' <param name="handler">Handler to process the event</param>
        ''' <remarks></remarks>
        Public Shared Sub addItemEventListenerBefore(ByVal formType As String, ByVal itemUID As String, ByVal eventType As BoEventTypes, _
         ByRef handler As itemEventHandlerBefore)
            Dim formHandlers As MyHash = Nothing
            Dim itemHandlers As MyHash = Nothing
            ' Builds the event type, form type and item UID levels on demand, so the dispatcher
            ' finds a table at each level it checks.
            If _handlersItemBefore.Contains(eventType) Then
                formHandlers = _handlersItemBefore.Item(eventType)
            Else
                formHandlers = New MyHash
                _handlersItemBefore.Add(eventType, formHandlers)
            End If

            If formHandlers.Contains(formType) Then
                itemHandlers = formHandlers.Item(formType)
            Else
                itemHandlers = New MyHash
                formHandlers.Add(formType, itemHandlers)
            End If

            ' A repeated registration for the same event, form and item is combined rather than
            ' replaced, so all handlers run in the order they were added. Adding the same method
            ' twice makes it run twice.
            If itemHandlers.Contains(itemUID) Then
                Dim handlerPrev As itemEventHandlerBefore = itemHandlers.Item(itemUID)
                Dim handlerNew As itemEventHandlerBefore = CType([Delegate].Combine(handlerPrev, handler), itemEventHandlerBefore)
                itemHandlers.Update(itemUID, handlerNew)
            Else
                itemHandlers.Add(itemUID, handler)
            End If

        End Sub

        ''' <summary>
        ''' Adds an item listener after the event. Only triggered for the form and particular item.
        ''' <example>To associate a method to an existing menu item after an particular event:
        ''' <code>
        ''' ixlaren.app.addItemEventListenerAfter("65010", "CardCode", SAPbouiCOM.BoEventTypes.et_LOST_FOCUS, AddressOf myCreditCardHandler)
        ''' </code></example>
        ''' </summary>
        ''' <param name="formType">Specifies the FormType which the event belongs to</param>
        ''' <param name="itemUID">ItemUID of the item which generates the event</param>
        ''' <param name="eventType">Type of the event</param>
        ''' <param name="handler">Handler to process the event</param>
        ''' <remarks></remarks>
        Public Shared Sub addItemEventListenerAfter(ByVal formType As String, ByVal itemUID As String, ByVal eventType As BoEventTypes, _
         ByRef handler As itemEventHandlerAfter)
            Dim formHandlers As MyHash = Nothing
            Dim itemHandlers As MyHash = Nothing
            If _handlersItemAfter.Contains(eventType) Then
                formHandlers = _handlersItemAfter.Item(eventType)
            Else
                formHandlers = New MyHash
                _handlersItemAfter.Add(eventType, formHandlers)
            End If

            If formHandlers.Contains(formType) Then
                itemHandlers = formHandlers.Item(formType)
            Else
                itemHandlers = New MyHash
                formHandlers.Add(formType, itemHandlers)
            End If

            If itemHandlers.Contains(itemUID) Then
                Dim handlerPrev As itemEventHandlerAfter = itemHandlers.Item(itemUID)
                Dim handlerNew As itemEventHandlerAfter = CType([Delegate].Combine(handlerPrev, handler), itemEventHandlerAfter)
                itemHandlers.Update(itemUID, handlerNew)
            Else
                itemHandlers.Add(itemUID, handler)
            End If

        End Sub

        ''' <summary>
        ''' Adds an data listener after the event. Only triggered for the form and particular data event.
        ''' </summary>
        ''' <param name="formType">Specifies the FormType which the event belongs to</param>
        ''' <param name="eventType">Type of the event</param>
        ''' <param name="handler">Handler to process the event</param>
        ''' <remarks></remarks>
        Public Shared Sub addDataEventListenerAfter(ByVal formType As String, ByVal eventType As BoEventTypes, _
         ByRef handler As dataEventHandlerAfter)
            Dim formHandlers As MyHash = Nothing
            If _handlersDataAfter.Contains(eventType) Then
                formHandlers = _handlersDataAfter.Item(eventType)
            Else
                formHandlers = New MyHash
                _handlersDataAfter.Add(eventType, formHandlers)
            End If

            ' Repeated registrations for one form type and event combine in order, the same way as
            ' item handlers.
            If formHandlers.Contains(formType) Then
                Dim handlerPrev As dataEventHandlerAfter = formHandlers.Item(formType)
                Dim handlerNew As dataEventHandlerAfter = CType([Delegate].Combine(handlerPrev, handler), dataEventHandlerAfter)
                formHandlers.Update(formType, handlerNew)
            Else
                formHandlers.Add(formType, handler)
            End If

        End Sub


        ''' <summary>
        ''' Adds an data listener before the event. Only triggered for the form and particular data event.
        ''' <example>
        ''' <code>
        ''' addDataEventListenerBefore("65010", SAPbouiCOM.BoEventTypes.et_VALIDATE, AddressOf myValidationHandler)
        ''' </code>
        ''' </example>
        ''' </summary>
        ''' <param name="formType">Specifies the FormType which the event belongs to</param>
        ''' <param name="eventType">Type of the event</param>
        ''' <param name="handler">Handler to process the event</param>
        ''' <remarks></remarks>
        Public Shared Sub addDataEventListenerBefore(ByVal formType As String, ByVal eventType As BoEventTypes, _
         ByRef handler As dataEventHandlerBefore)
            Dim formHandlers As MyHash = Nothing
            If _handlersDataBefore.Contains(eventType) Then
                formHandlers = _handlersDataBefore.Item(eventType)
            Else
                formHandlers = New MyHash
                _handlersDataBefore.Add(eventType, formHandlers)
            End If

            If formHandlers.Contains(formType) Then
                Dim handlerPrev As dataEventHandlerBefore = formHandlers.Item(formType)
                Dim handlerNew As dataEventHandlerBefore = CType([Delegate].Combine(handlerPrev, handler), dataEventHandlerBefore)
                formHandlers.Update(formType, handlerNew)
            Else
                formHandlers.Add(formType, handler)
            End If
        End Sub


        ''' <summary>
        ''' Adds a menu listener before the menu event. Everytime the Menu becomes selected by the user the process will be triggered before SAP executes.
        ''' <example>To listen to a selection in an existent Menu in SAP before SAP processes:
        ''' <code>myDocking.addMenuEventListenerBefore("Dockings", AddressOf handleDockings)</code>
        ''' </example>
        ''' </summary>
        ''' <param name="menuUID"></param>
        ''' <param name="handler">Handler to process the event</param>
        ''' <remarks></remarks>
        Public Shared Sub addMenuEventListenerBefore(ByVal menuUID As String, ByRef handler As menuEventHandlerBefore)
            If _handlersMenuBefore.Contains(menuUID) Then
                Dim handlerPrev As menuEventHandlerBefore = _handlersMenuBefore.Item(menuUID)
                Dim handlerNew As menuEventHandlerBefore = CType([Delegate].Combine(handlerPrev, handler), menuEventHandlerBefore)
                _handlersMenuBefore.Update(menuUID, handlerNew)
            Else
                _handlersMenuBefore.Add(menuUID, handler)
            End If
        End Sub

        ''' <summary>
        ''' Adds a menu listener after the menu event. Everytime the Menu becomes selected by the user the process will be triggered after SAP executes.
        ''' <example>To listen to a selection in an existent Menu in SAP after SAP processes:
        ''' <code>myDocking.addMenuEventListenerAfter("Dockings", AddressOf handleDockings)</code>
        ''' </example>
        ''' </summary>
        ''' <param name="menuUID"></param>
        ''' <param name="handler">Handler to process the event</param>
        ''' <remarks></remarks>
        Public Shared Sub addMenuEventListenerAfter(ByVal menuUID As String, ByRef handler As menuEventHandlerAfter)
            If _handlersMenuAfter.Contains(menuUID) Then
                Dim handlerPrev As menuEventHandlerAfter = _handlersMenuAfter.Item(menuUID)
                Dim handlerNew As menuEventHandlerAfter = CType([Delegate].Combine(handlerPrev, handler), menuEventHandlerAfter)
                _handlersMenuAfter.Update(menuUID, handlerNew)
            Else
                _handlersMenuAfter.Add(menuUID, handler)
            End If

        End Sub

        Private Shared Sub _addMenuEventListenerForRightClickAfter(ByVal menuUID As String, ByRef handler As rightClickHandler)
            If _handlersRightClickMenus.Contains(menuUID) Then
                Dim handlerPrev As rightClickHandler = _handlersRightClickMenus.Item(menuUID)
                Dim handlerNew As rightClickHandler = CType([Delegate].Combine(handlerPrev, handler), rightClickHandler)
                _handlersRightClickMenus.Update(menuUID, handlerNew)
            Else
                _handlersRightClickMenus.Add(menuUID, handler)
            End If
        End Sub

        ''' <summary>
        ''' Adds the rightclick menu 
        ''' </summary>
        ''' <param name="formType">Form Type to validate against.</param>
        ''' <param name="itemUID">Item UID to validate against.</param>
        ''' <param name="menuName">Menu name to appear in the rightclick pane.</param>
        ''' <param name="handler">handler to process the menu event.</param>
        ''' <remarks></remarks>
        Public Shared Sub addRightClickListener(ByVal formType As String, ByVal itemUID As String, ByVal menuName As String, ByRef handler As rightClickHandler)
            ' The UID depends only on the three values, so registering the same form type, item
            ' and menu name twice gives the same UID. The two handlers are then combined under it,
            ' while _rightClickEvents holds two entries. Distinct triples are not guaranteed
            ' distinct hashes. Example: "139", "38", "Copy" hash the string "139_38_Copy", and a
            ' negative hash gives a UID such as "IXLAREN_-1234".
            Dim hashString As String = String.Format("{0}_{1}_{2}", formType, itemUID, menuName)
            Dim hash As Integer = hashString.GetHashCode

            Dim uid As String = String.Format("IXLAREN_{0}", hash)

            Dim det As New _rightClickEventInfo()
            det.menuName = menuName
            det.itemUID = itemUID
            det.formType = formType
            det.menuUID = uid
            det.handler = handler
            _rightClickEvents.Add(det)

            _addMenuEventListenerForRightClickAfter(det.menuUID, handler)
        End Sub

        ''' <summary>
        ''' Add a right click listener which determines the name and display details programatically
        ''' </summary>
        ''' <param name="formType">Form Type to validate against.</param>
        ''' <param name="itemUID">Item UID to validate against.</param>
        ''' <param name="detailsPicker">Picks and sets the rightclick details based upon data</param>
        ''' <param name="handler">Handler to process the menu event.</param>
        ''' <remarks></remarks>
        Public Shared Sub addRightClickListener(ByVal formType As String, ByVal itemUID As String, ByRef detailsPicker As rightClick_getMenuItemDetails, ByRef handler As rightClickHandler)
            ' This overload leaves menuUID and menuName unset until the picker fills them during a
            ' right-click.
            Dim det As New _rightClickEventInfo()
            det.handler = handler
            det.detailsPicker = detailsPicker

            det.itemUID = itemUID
            det.formType = formType
            _rightClickEvents.Add(det)
        End Sub

        ''' <summary>
        ''' Resizes the rectangle so that it fits the Form.
        ''' </summary>
        ''' <param name="form"></param>
        ''' <param name="itemEvent"></param>
        ''' <remarks>Requirements: Form Pane set in the location left +3 and upper translation of +3; Rect is just below the pane and left aligned with the pane.</remarks>
        Public Shared Sub rectangleStandardResizeHandler(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
            ' Uses the default UIDs "rect", "pane1" and "1", so the form must contain items with
            ' those UIDs.
            rectangleResizeHandler(form, itemEvent)
        End Sub

        Public Shared Sub rectangleResizeHandler(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent, Optional ByVal rectUID As String = "rect", Optional ByVal paneUID As String = "pane1", Optional ByVal bottomMostUID As String = "1")
            With form
                Dim rect As SAPbouiCOM.Item = .Items.Item(rectUID)
                Dim pane As SAPbouiCOM.Item = .Items.Item(paneUID)
                Dim bottomMost As SAPbouiCOM.Item = .Items.Item(bottomMostUID)

                ' The 5-pixel left offset and ClientWidth minus 10 leave a 5-pixel margin on each
                ' side. Top is not set, so the rectangle must already sit just below the pane.
                rect.Left = 5
                ' The height fills the gap between the pane's bottom and the top of bottomMost,
                ' less 5. Example: pane Top 10 and Height 20 end at 30, and bottomMost Top 300
                ' gives 300 - 30 - 5 = 265.
                rect.Height = bottomMost.Top - (pane.Top + pane.Height) - 5

                rect.Height = bottomMost.Top - (pane.Top + pane.Height) - 5
                rect.Width = .ClientWidth - 10
            End With
        End Sub


        ''' <summary>
        ''' This is a standard pane handler which, based upon the valOn attribute and PaneUID Level, will set the Pane level.
        ''' </summary>
        ''' <param name="form"></param>
        ''' <param name="itemEvent"></param>
        ''' <remarks></remarks>
        Public Shared Sub paneHandler(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)
            Try
                ' The freeze suppresses redraw while the pane level changes. The Finally unfreezes
                ' even if the item lookup, cast or conversion throws.
                form.Freeze(True)
                ' The item that raised the event must be a Folder, otherwise DirectCast throws.
                With DirectCast(form.Items.Item(itemEvent.ItemUID).Specific, SAPbouiCOM.Folder)
                    Dim valon As String = .ValOn
                    ' A numeric ValOn is taken directly as the pane level.
                    If IsNumeric(valon) Then
                        form.PaneLevel = str2int(valon, String.Format("IXLAREN.B1.eventListener.paneHandler(): Folder {0} ValOn property", itemEvent.ItemUID), Nothing)
                    Else
                        ' Without a numeric ValOn, the digits after "pane" in the item UID are
                        ' used, e.g. "pane3" gives level 3. Any other UID falls back to level 1.
                        valon = itemEvent.ItemUID.Replace("pane", "")
                        If IsNumeric(valon) Then
                            form.PaneLevel = str2int(valon, String.Format("IXLAREN.B1.eventListener.paneHandler(): Folder {0} ValOn property", itemEvent.ItemUID), Nothing)
                        Else
                            form.PaneLevel = 1
                        End If
                        ' The message appears whenever ValOn is not numeric, even when the UID
                        ' fallback found a level.
                        MsgInfo("There might be a problem with the Pane handling, please contact Examplesoft.")
                    End If
                End With

            Finally
                form.Freeze(False)
            End Try
        End Sub

    End Class

#End Region


End Module
