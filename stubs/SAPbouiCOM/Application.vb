' Stand-in for SAP Business One's UI API (test double): the connection (SboGuiApi), the client
' (Application) with its events and the helpers that raise them, and the client's company,
' desktop, status bar, progress bar, event filters and open-forms collection.
Imports System.Runtime.InteropServices
Imports SqlServerStandIn

Namespace SAPbouiCOM

    ''' <summary>Connects an add-on to the running client.</summary>
    Public Class SboGuiApi
        Private _connected As Boolean

        ''' <summary>
        ''' Connects to the client. The client gives an add-on its connection string as the first
        ''' command-line argument; any non-empty string is accepted here.
        ''' </summary>
        Public Sub Connect(connectionString As String)
            If String.IsNullOrEmpty(connectionString) Then
                Throw Host.Fail("Connection - Could not find SBO that match the connection string")
            End If
            _connected = True
            ' The company's SQL Server starts with the first connection of the process.
            SqlServerStandIn.Engine.EnsureStarted()
        End Sub

        ''' <summary>Returns the one client of the process.</summary>
        Public Function GetApplication(Optional Index As Integer = -1) As Application
            If Not _connected Then Throw Host.Fail("Connection - Not connected to SBO (call Connect first)")
            Return Application.Current
        End Function
    End Class

    ''' <summary>The client; the root object of the UI API.</summary>
    Public Class Application
        Private Shared _current As Application
        Private Shared ReadOnly _lock As New Object()

        Private ReadOnly _company As New Company()
        Private ReadOnly _forms As New Forms()
        Private ReadOnly _menus As Menus
        Private ReadOnly _desktop As New Desktop()
        Private ReadOnly _statusBar As New StatusBar()
        Private _filter As EventFilters
        Private _lastBatchResults As String = ""
        Private ReadOnly _answers As New Queue(Of Integer)

        Public Event ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Public Event MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Public Event FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Public Event RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)
        Public Event AppEvent(EventType As SAPbouiCOM.BoAppEventTypes)

        Friend Sub New()
            _menus = New Menus(Me, Nothing)
            ' The client's own menus the library hangs entries under: Modules, Data (the
            ' right-click entries go there) and the user-defined objects' default forms.
            _menus.AddInternal("43520", "Modules", BoMenuType.mt_POPUP)
            _menus.AddInternal("1280", "Data", BoMenuType.mt_POPUP)
            _menus.AddInternal("47616", "Default Forms", BoMenuType.mt_POPUP)
            ' The client's main menu form (type 169) is always open, so there is an active form.
            _forms.Add(New Form(Me, "169", "169", True))
        End Sub

        ''' <summary>The one client of the process.</summary>
        Friend Shared ReadOnly Property Current As Application
            Get
                SyncLock _lock
                    If _current Is Nothing Then _current = New Application()
                    Return _current
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property Company As Company
            Get
                Return _company
            End Get
        End Property

        Public ReadOnly Property Forms As Forms
            Get
                Return _forms
            End Get
        End Property

        Public ReadOnly Property Menus As Menus
            Get
                Return _menus
            End Get
        End Property

        Public ReadOnly Property Desktop As Desktop
            Get
                Return _desktop
            End Get
        End Property

        Public ReadOnly Property StatusBar As StatusBar
            Get
                Return _statusBar
            End Get
        End Property

        ''' <summary>The font size of the client's interface (stand-in default 10).</summary>
        Public Property FontHeight As Integer = 10

        Public Function CreateObject(Type As BoCreatableObjectType) As Object
            Select Case Type
                Case BoCreatableObjectType.cot_Conditions
                    Return New Conditions()
                Case BoCreatableObjectType.cot_MenuCreationParams
                    Return New MenuCreationParams()
                Case Else
                    Throw New NotSupportedException("stand-in: CreateObject(" & Type.ToString() & ") is not supported")
            End Select
        End Function

        ''' <summary>
        ''' Shows a modal message box and returns the 1-based index of the button pressed: the
        ''' answer given with AnswerNextMessageBox, else the default button.
        ''' </summary>
        Public Function MessageBox(Text As String, Optional DefaultBtn As Integer = 1, Optional Btn1Caption As String = "Ok",
                                   Optional Btn2Caption As String = "", Optional Btn3Caption As String = "") As Integer
            LastMessageBoxText = Text
            Return If(_answers.Count > 0, _answers.Dequeue(), DefaultBtn)
        End Function

        ''' <summary>Stand-in only (what a user does): the button (1-based) the user presses in the next message box.</summary>
        Public Sub AnswerNextMessageBox(Btn As Integer)
            _answers.Enqueue(Btn)
        End Sub

        ''' <summary>The text of the last message box shown.</summary>
        Friend Property LastMessageBoxText As String

        ''' <summary>The object the last link arrow pressed opened, as "type:key".</summary>
        Friend Property LinkOpened As String

        ''' <summary>
        ''' Raises MenuEvent before and, unless a handler cancels, opens the client's form of the
        ''' menu (if it has one) and raises MenuEvent after.
        ''' </summary>
        Public Sub ActivateMenuItem(MenuUID As String)
            If Not RaiseMenuEvent(MenuUID, True) Then Return
            SystemForms.Open(Me, MenuUID)
            RaiseMenuEvent(MenuUID, False)
        End Sub

        ''' <summary>The current event filter (a new, empty one when none is set).</summary>
        Public Function GetFilter() As EventFilters
            If _filter Is Nothing Then Return New EventFilters()
            Return _filter
        End Function

        ''' <summary>Sets the event filter; without one, every event is delivered.</summary>
        Public Sub SetFilter(Optional Filter As EventFilters = Nothing)
            _filter = Filter
        End Sub

        ''' <summary>Runs the actions of SAP's form XML (forms and menus); GetLastBatchResults tells the errors.</summary>
        Public Sub LoadBatchActions(ByRef XmlStr As String)
            _lastBatchResults = BatchActions.Run(Me, XmlStr)
        End Sub

        ''' <summary>"&lt;result&gt;&lt;errors&gt;" with one error (code, descr) per failed action of the last batch.</summary>
        Public Function GetLastBatchResults() As String
            Return _lastBatchResults
        End Function

#Region "Raising the events (stand-in)"

        ''' <summary>
        ''' The handlers of an event, each once: a handler attached again (an add-on connecting
        ''' again to the one client of the process) does not run twice.
        ''' </summary>
        Private Shared Function Once(handlers As [Delegate]) As IEnumerable(Of [Delegate])
            If handlers Is Nothing Then Return New [Delegate]() {}
            Return handlers.GetInvocationList().Distinct()
        End Function

        ''' <summary>Whether the event filter lets an event of this type on this form type through.</summary>
        Friend Function PassesFilter(eventType As BoEventTypes, formTypeEx As String) As Boolean
            If _filter Is Nothing Then Return True
            For Each f As EventFilter In _filter
                If f.EventType = eventType OrElse f.EventType = BoEventTypes.et_ALL_EVENTS Then
                    If f.Count = 0 OrElse (formTypeEx IsNot Nothing AndAlso f.Contains(formTypeEx)) Then Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>Raises one ItemEvent; returns BubbleEvent (always True for an after event).</summary>
        Friend Function RaiseItemEvent(form As Form, eventType As BoEventTypes, beforeAction As Boolean,
                                       Optional itemUID As String = "", Optional colUID As String = "", Optional row As Integer = -1,
                                       Optional itemChanged As Boolean = False, Optional charPressed As Integer = 0,
                                       Optional actionSuccess As Boolean = True, Optional innerEvent As Boolean = False,
                                       Optional chooseFromListUID As String = Nothing, Optional selectedObjects As DataTable = Nothing) As Boolean
            If Not PassesFilter(eventType, form.TypeEx) Then Return True
            Dim pVal As SAPbouiCOM.ItemEvent
            If eventType = BoEventTypes.et_CHOOSE_FROM_LIST Then
                pVal = New ChooseFromListEvent() With {.ChooseFromListUID = chooseFromListUID, .SelectedObjects = selectedObjects}
            Else
                pVal = New SAPbouiCOM.ItemEvent()
            End If
            pVal.EventType = eventType
            pVal.FormUID = form.UniqueID
            pVal.FormTypeEx = form.TypeEx
            pVal.ItemUID = If(itemUID, "")
            pVal.ColUID = If(colUID, "")
            pVal.Row = row
            pVal.BeforeAction = beforeAction
            pVal.ActionSuccess = Not beforeAction AndAlso actionSuccess
            pVal.ItemChanged = itemChanged
            pVal.CharPressed = charPressed
            pVal.InnerEvent = innerEvent
            Dim bubble As Boolean = True
            For Each h As ItemEventEventHandler In Once(ItemEventEvent)
                h.Invoke(form.UniqueID, pVal, bubble)
            Next
            Return bubble OrElse Not beforeAction
        End Function

        ''' <summary>
        ''' Raises an item event before, runs what the client does (if no handler set BubbleEvent
        ''' to False) and raises it after. Returns whether the action ran. A changed value
        ''' (itemChanged) puts a form in OK mode into update mode, as in the client.
        ''' </summary>
        Friend Function PerformItemAction(form As Form, eventType As BoEventTypes, itemUID As String, action As System.Action,
                                          Optional colUID As String = "", Optional row As Integer = -1,
                                          Optional itemChanged As Boolean = False) As Boolean
            If Not RaiseItemEvent(form, eventType, True, itemUID, colUID, row, itemChanged) Then Return False
            If action IsNot Nothing Then action()
            If itemChanged AndAlso form.Mode = BoFormMode.fm_OK_MODE Then form.Mode = BoFormMode.fm_UPDATE_MODE
            RaiseItemEvent(form, eventType, False, itemUID, colUID, row, itemChanged)
            Return True
        End Function

        ''' <summary>Menu events belong to the main menu form (type 169), whatever form is active.</summary>
        Friend Function RaiseMenuEvent(menuUID As String, beforeAction As Boolean) As Boolean
            If Not PassesFilter(BoEventTypes.et_MENU_CLICK, "169") Then Return True
            Dim pVal As New SAPbouiCOM.MenuEvent() With {.MenuUID = menuUID, .BeforeAction = beforeAction}
            Dim bubble As Boolean = True
            For Each h As MenuEventEventHandler In Once(MenuEventEvent)
                h.Invoke(pVal, bubble)
            Next
            Return bubble OrElse Not beforeAction
        End Function

        Friend Function RaiseFormDataEvent(form As Form, eventType As BoEventTypes, beforeAction As Boolean, objectKey As String,
                                           Optional actionSuccess As Boolean = True) As Boolean
            If Not PassesFilter(eventType, form.TypeEx) Then Return True
            Dim info As New SAPbouiCOM.BusinessObjectInfo() With {
                .EventType = eventType, .FormUID = form.UniqueID, .FormTypeEx = form.TypeEx, .ObjectKey = objectKey,
                .Type = form.BusinessObject.Type, .BeforeAction = beforeAction, .ActionSuccess = Not beforeAction AndAlso actionSuccess}
            Dim bubble As Boolean = True
            For Each h As FormDataEventEventHandler In Once(FormDataEventEvent)
                h.Invoke(info, bubble)
            Next
            Return bubble OrElse Not beforeAction
        End Function

        Friend Function RaiseRightClickEvent(form As Form, beforeAction As Boolean, Optional itemUID As String = "",
                                             Optional colUID As String = "", Optional row As Integer = -1) As Boolean
            If Not PassesFilter(BoEventTypes.et_RIGHT_CLICK, form.TypeEx) Then Return True
            Dim info As New SAPbouiCOM.ContextMenuInfo() With {
                .FormUID = form.UniqueID, .ItemUID = If(itemUID, ""), .ColUID = If(colUID, ""), .Row = row,
                .BeforeAction = beforeAction, .ActionSuccess = Not beforeAction}
            Dim bubble As Boolean = True
            For Each h As RightClickEventEventHandler In Once(RightClickEventEvent)
                h.Invoke(info, bubble)
            Next
            Return bubble OrElse Not beforeAction
        End Function

        Friend Sub RaiseAppEvent(eventType As BoAppEventTypes)
            RaiseEvent AppEvent(eventType)
        End Sub

#End Region
    End Class

    ''' <summary>The company the client is logged on to, read from the stand-in's settings.</summary>
    Public Class Company
        Friend Sub New()
        End Sub

        ''' <summary>The company's name (the stand-in has no other name for it than its database).</summary>
        Public ReadOnly Property Name As String
            Get
                Return Settings.CompanyDB
            End Get
        End Property

        Public ReadOnly Property DatabaseName As String
            Get
                Return Settings.CompanyDB
            End Get
        End Property

        Public ReadOnly Property ServerName As String
            Get
                Return Settings.Server
            End Get
        End Property

        Public ReadOnly Property UserName As String
            Get
                Return Settings.UserName
            End Get
        End Property

        ''' <summary>
        ''' Exchanges a DI company's context cookie for the login context its
        ''' SetSboLoginContext accepts: "cookie;server;company database;user".
        ''' </summary>
        Public Function GetConnectionContext(Cookie As String) As String
            Return String.Join(";", Cookie, Settings.Server, Settings.CompanyDB, Settings.UserName)
        End Function

        ''' <summary>A DI company connected to the same company, through the single-sign-on path.</summary>
        Public Function GetDICompany() As Object
            Dim c As New SAPbobsCOM.Company()
            Dim result As Integer = c.SetSboLoginContext(GetConnectionContext(c.GetContextCookie()))
            If result = 0 Then result = c.Connect()
            If result <> 0 Then
                Throw Host.Fail(String.Format("GetDICompany - DI connection failed ({0}): {1}", result, c.GetLastErrorDescription()))
            End If
            Return c
        End Function
    End Class

    ''' <summary>The client's main window area.</summary>
    Public Class Desktop
        Friend Sub New()
        End Sub

        ''' <summary>Stand-in size of the client's desktop, in pixels.</summary>
        Public Property Width As Integer = 1280
        Public Property Height As Integer = 720
        Public Property WallPaper As String = ""
    End Class

    ''' <summary>The client's status bar.</summary>
    Public Class StatusBar
        Friend Sub New()
        End Sub

        ''' <summary>The last message shown, and its type.</summary>
        Friend Property LastText As String
        Friend Property LastType As BoStatusBarMessageType = BoStatusBarMessageType.smt_None

        Public Sub SetText(Text As String, Optional Seconds As BoMessageTime = BoMessageTime.bmt_Medium,
                           Optional Type As BoStatusBarMessageType = BoStatusBarMessageType.smt_Error)
            LastText = Text
            LastType = Type
        End Sub

        Public Function CreateProgressBar(Text As String, Maximum As Integer, Stoppable As Boolean) As ProgressBar
            Return New ProgressBar() With {.Text = Text, .Maximum = Maximum}
        End Function
    End Class

    ''' <summary>A progress bar in the status bar.</summary>
    Public Class ProgressBar
        Friend Sub New()
        End Sub

        Public Property Value As Integer
        Public Property Text As String = ""
        Public Property Maximum As Integer = 100

        Friend Property Stopped As Boolean

        Public Sub [Stop]()
            Stopped = True
        End Sub
    End Class

    ''' <summary>The event types (and per type the form types) an add-on wants to receive.</summary>
    Public Class EventFilters
        Implements IEnumerable

        Private ReadOnly _filters As New List(Of EventFilter)

        Public Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _filters.Count
            End Get
        End Property

        Public Function Add(EventType As BoEventTypes) As EventFilter
            For Each f In _filters
                If f.EventType = EventType Then Return f
            Next
            Dim filter As New EventFilter(EventType)
            _filters.Add(filter)
            Return filter
        End Function

        ''' <summary>A filter by 0-based index or by its event type.</summary>
        Public Function Item(Index As Object) As EventFilter
            If TypeOf Index Is BoEventTypes Then
                For Each f In _filters
                    If f.EventType = CType(Index, BoEventTypes) Then Return f
                Next
                Throw Host.Fail("EventFilters - Filter not found")
            End If
            Return Host.ByIndex(_filters, Index, "EventFilters")
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _filters.GetEnumerator()
        End Function
    End Class

    ''' <summary>One event type to receive, on the form types added (on every form when none is).</summary>
    Public Class EventFilter
        Private ReadOnly _eventType As BoEventTypes
        Private ReadOnly _formTypes As New List(Of FormType)

        Friend Sub New(eventType As BoEventTypes)
            _eventType = eventType
        End Sub

        Public ReadOnly Property EventType As BoEventTypes
            Get
                Return _eventType
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _formTypes.Count
            End Get
        End Property

        Public Function AddEx(FormType As String) As FormType
            For Each t In _formTypes
                If t.StringValue = FormType Then Return t
            Next
            Dim added As New FormType(FormType)
            _formTypes.Add(added)
            Return added
        End Function

        Friend Function Contains(formTypeEx As String) As Boolean
            Return _formTypes.Exists(Function(t) t.StringValue = formTypeEx)
        End Function
    End Class

    ''' <summary>A form type of an event filter.</summary>
    Public Class FormType
        Private ReadOnly _value As String

        Friend Sub New(value As String)
            _value = value
        End Sub

        Public ReadOnly Property StringValue As String
            Get
                Return _value
            End Get
        End Property
    End Class

    ''' <summary>The open forms of the client.</summary>
    Public Class Forms
        Implements IEnumerable

        Private ReadOnly _forms As New List(Of Form)
        Private _active As Form

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _forms.Count
            End Get
        End Property

        ''' <summary>A form by its unique ID or 0-based index; throws when there is none.</summary>
        Public Function Item(Index As Object) As Form
            If TypeOf Index Is String Then
                Dim found = _forms.Find(Function(f) f.UniqueID = CStr(Index))
                If found Is Nothing Then Throw Host.Fail("Form - Invalid Form (" & CStr(Index) & ")")
                Return found
            End If
            Return Host.ByIndex(_forms, Index, "Form")
        End Function

        ''' <summary>The form with the focus; throws when no form is open.</summary>
        Public ReadOnly Property ActiveForm As Form
            Get
                Dim f = ActiveOrNothing
                If f Is Nothing Then Throw Host.Fail("Form - No active form")
                Return f
            End Get
        End Property

        ''' <summary>The Count-th open instance (1-based) of a form type.</summary>
        Public Function GetForm(Type As Object, Count As Integer) As Form
            Dim found = _forms.Find(Function(f) f.TypeEx = CStr(Type) AndAlso f.TypeCount = Count)
            If found Is Nothing Then Throw Host.Fail("Form - Invalid Form (type " & CStr(Type) & ", count " & Count & ")")
            Return found
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _forms.GetEnumerator()
        End Function

        Friend ReadOnly Property ActiveOrNothing As Form
            Get
                If _active IsNot Nothing AndAlso _forms.Contains(_active) Then Return _active
                If _forms.Count = 0 Then Return Nothing
                Return _forms(_forms.Count - 1)
            End Get
        End Property

        ''' <summary>Opens a form: its unique ID must be new; it becomes the active form.</summary>
        Friend Sub Add(form As Form)
            If _forms.Exists(Function(f) f.UniqueID = form.UniqueID) Then
                Throw Host.Fail("Form - Already exists [66000-11] (" & form.UniqueID & ")")
            End If
            Dim typeCount = 1
            While _forms.Exists(Function(f) f.TypeEx = form.TypeEx AndAlso f.TypeCount = typeCount)
                typeCount += 1
            End While
            form.TypeCount = typeCount
            _forms.Add(form)
            _active = form
        End Sub

        Friend Sub Remove(form As Form)
            _forms.Remove(form)
            If _active Is form Then _active = Nothing
        End Sub

        Friend Sub Activate(form As Form)
            _active = form
        End Sub
    End Class

    ''' <summary>Helpers the stand-in's classes share.</summary>
    Friend Module Host
        ''' <summary>The exception the client raises for a failed call.</summary>
        Friend Function Fail(message As String) As Exception
            Return New COMException(message)
        End Function

        ''' <summary>An element of a collection by 0-based index; throws when out of range.</summary>
        Friend Function ByIndex(Of T)(list As IList(Of T), index As Object, what As String) As T
            Dim i As Integer
            Try
                i = CInt(index)
            Catch ex As InvalidCastException
                Throw Host.Fail(what & " - Item not found (" & CStr(index) & ")")
            End Try
            If i < 0 OrElse i >= list.Count Then Throw Host.Fail(what & " - Invalid index (" & i & ")")
            Return list(i)
        End Function

        ''' <summary>The first result set of a statement on the company database (empty when it gives none); its error is the client's.</summary>
        Friend Function Run(sql As String, Optional parameters As Dictionary(Of String, Object) = Nothing) As ResultSet
            Try
                Return If(Engine.Instance.Execute(sql, parameters).Sets.FirstOrDefault(), New ResultSet())
            Catch ex As EngineException
                Throw Fail(ex.Message)
            End Try
        End Function

        ''' <summary>Whether an index argument names an element (String) rather than counting (number).</summary>
        Friend Function IsName(index As Object) As Boolean
            Return TypeOf index Is String
        End Function
    End Module

End Namespace
