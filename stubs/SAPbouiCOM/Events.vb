' Stand-in for SAP Business One's UI API (test double): the event objects the client hands to
' Application's events (ItemEvent, ChooseFromListEvent, MenuEvent, BusinessObjectInfo,
' ContextMenuInfo). Read-only to the add-on as in the SDK; the stand-in fills them (Friend setters).
Namespace SAPbouiCOM

    ''' <summary>Information about an item event (Application.ItemEvent).</summary>
    Public Class ItemEvent
        Private _eventType As BoEventTypes
        ''' <summary>
        ''' The constructor sets no fields, so in this stub an event whose column and row are never
        ''' assigned gives Nothing for ColUID and 0 for Row, whereas the client gives "" and -1 for
        ''' events outside a matrix or grid cell.
        ''' </summary>
        Private _formUID, _formTypeEx, _itemUID, _colUID As String
        Private _row, _charPressed As Integer
        Private _beforeAction, _actionSuccess, _innerEvent, _itemChanged As Boolean

        Friend Sub New()
        End Sub

        Public Property EventType As BoEventTypes
            Get
                Return _eventType
            End Get
            Friend Set(value As BoEventTypes)
                _eventType = value
            End Set
        End Property

        Public Property FormUID As String
            Get
                Return _formUID
            End Get
            Friend Set(value As String)
                _formUID = value
            End Set
        End Property

        Public Property FormTypeEx As String
            Get
                Return _formTypeEx
            End Get
            Friend Set(value As String)
                _formTypeEx = value
            End Set
        End Property

        Public Property ItemUID As String
            Get
                Return _itemUID
            End Get
            Friend Set(value As String)
                _itemUID = value
            End Set
        End Property

        ''' <summary>The column of a matrix or grid cell event; "" otherwise.</summary>
        Public Property ColUID As String
            Get
                Return _colUID
            End Get
            Friend Set(value As String)
                _colUID = value
            End Set
        End Property

        ''' <summary>The row of a matrix (1-based) or grid (0-based) cell event; -1 otherwise.</summary>
        Public Property Row As Integer
            Get
                Return _row
            End Get
            Friend Set(value As Integer)
                _row = value
            End Set
        End Property

        Public Property CharPressed As Integer
            Get
                Return _charPressed
            End Get
            Friend Set(value As Integer)
                _charPressed = value
            End Set
        End Property

        Public Property BeforeAction As Boolean
            Get
                Return _beforeAction
            End Get
            Friend Set(value As Boolean)
                _beforeAction = value
            End Set
        End Property

        Public Property ActionSuccess As Boolean
            Get
                Return _actionSuccess
            End Get
            Friend Set(value As Boolean)
                _actionSuccess = value
            End Set
        End Property

        Public Property InnerEvent As Boolean
            Get
                Return _innerEvent
            End Get
            Friend Set(value As Boolean)
                _innerEvent = value
            End Set
        End Property

        Public Property ItemChanged As Boolean
            Get
                Return _itemChanged
            End Get
            Friend Set(value As Boolean)
                _itemChanged = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The item event of type et_CHOOSE_FROM_LIST. In the client one event object answers to both
    ''' interfaces, so here it derives from ItemEvent and an ItemEvent variable converts to it.
    ''' </summary>
    Public Class ChooseFromListEvent
        Inherits ItemEvent

        Private _chooseFromListUID As String
        Private _selectedObjects As DataTable

        Friend Sub New()
        End Sub

        Public Property ChooseFromListUID As String
            Get
                Return _chooseFromListUID
            End Get
            Friend Set(value As String)
                _chooseFromListUID = value
            End Set
        End Property

        ''' <summary>The chosen records; Nothing when the user cancelled the list.</summary>
        Public Property SelectedObjects As DataTable
            Get
                Return _selectedObjects
            End Get
            Friend Set(value As DataTable)
                _selectedObjects = value
            End Set
        End Property
    End Class

    ''' <summary>Information about a menu event (Application.MenuEvent).</summary>
    Public Class MenuEvent
        Private _menuUID As String
        Private _beforeAction, _innerEvent As Boolean

        Friend Sub New()
        End Sub

        Public Property MenuUID As String
            Get
                Return _menuUID
            End Get
            Friend Set(value As String)
                _menuUID = value
            End Set
        End Property

        Public Property BeforeAction As Boolean
            Get
                Return _beforeAction
            End Get
            Friend Set(value As Boolean)
                _beforeAction = value
            End Set
        End Property

        Public Property InnerEvent As Boolean
            Get
                Return _innerEvent
            End Get
            Friend Set(value As Boolean)
                _innerEvent = value
            End Set
        End Property
    End Class

    ''' <summary>Information about a form data event (Application.FormDataEvent).</summary>
    Public Class BusinessObjectInfo
        Private _eventType As BoEventTypes
        Private _formUID, _formTypeEx, _objectKey, _type As String
        Private _beforeAction, _actionSuccess As Boolean

        Friend Sub New()
        End Sub

        Public Property EventType As BoEventTypes
            Get
                Return _eventType
            End Get
            Friend Set(value As BoEventTypes)
                _eventType = value
            End Set
        End Property

        Public Property FormUID As String
            Get
                Return _formUID
            End Get
            Friend Set(value As String)
                _formUID = value
            End Set
        End Property

        Public Property FormTypeEx As String
            Get
                Return _formTypeEx
            End Get
            Friend Set(value As String)
                _formTypeEx = value
            End Set
        End Property

        ''' <summary>The key of the business object, in XML.</summary>
        Public Property ObjectKey As String
            Get
                Return _objectKey
            End Get
            Friend Set(value As String)
                _objectKey = value
            End Set
        End Property

        ''' <summary>The business object type, e.g. "2" for business partners.</summary>
        Public Property Type As String
            Get
                Return _type
            End Get
            Friend Set(value As String)
                _type = value
            End Set
        End Property

        Public Property BeforeAction As Boolean
            Get
                Return _beforeAction
            End Get
            Friend Set(value As Boolean)
                _beforeAction = value
            End Set
        End Property

        Public Property ActionSuccess As Boolean
            Get
                Return _actionSuccess
            End Get
            Friend Set(value As Boolean)
                _actionSuccess = value
            End Set
        End Property
    End Class

    ''' <summary>Information about a right-click (Application.RightClickEvent).</summary>
    Public Class ContextMenuInfo
        Private _eventType As BoEventTypes = BoEventTypes.et_RIGHT_CLICK
        Private _formUID, _itemUID, _colUID As String
        Private _row As Integer = -1
        Private _beforeAction, _actionSuccess As Boolean

        Friend Sub New()
        End Sub

        Public Property EventType As BoEventTypes
            Get
                Return _eventType
            End Get
            Friend Set(value As BoEventTypes)
                _eventType = value
            End Set
        End Property

        Public Property FormUID As String
            Get
                Return _formUID
            End Get
            Friend Set(value As String)
                _formUID = value
            End Set
        End Property

        Public Property ItemUID As String
            Get
                Return _itemUID
            End Get
            Friend Set(value As String)
                _itemUID = value
            End Set
        End Property

        Public Property ColUID As String
            Get
                Return _colUID
            End Get
            Friend Set(value As String)
                _colUID = value
            End Set
        End Property

        Public Property Row As Integer
            Get
                Return _row
            End Get
            Friend Set(value As Integer)
                _row = value
            End Set
        End Property

        Public Property BeforeAction As Boolean
            Get
                Return _beforeAction
            End Get
            Friend Set(value As Boolean)
                _beforeAction = value
            End Set
        End Property

        Public Property ActionSuccess As Boolean
            Get
                Return _actionSuccess
            End Get
            Friend Set(value As Boolean)
                _actionSuccess = value
            End Set
        End Property
    End Class

End Namespace
