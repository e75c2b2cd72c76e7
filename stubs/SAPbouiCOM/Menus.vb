' Stand-in for SAP Business One's UI API (test double): the client's menu tree (Menus, MenuItem)
' and MenuCreationParams, held in memory.
Namespace SAPbouiCOM

    ''' <summary>
    ''' A level of the menu tree. Item by a unique ID finds the menu anywhere below this level, by
    ''' a number the n-th (0-based) entry of this level.
    ''' </summary>
    Public Class Menus
        Implements IEnumerable

        Private ReadOnly _app As Application
        Private ReadOnly _owner As MenuItem
        Private ReadOnly _items As New List(Of MenuItem)

        Friend Sub New(app As Application, owner As MenuItem)
            _app = app
            _owner = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function Item(Index As Object) As MenuItem
            If Host.IsName(Index) Then
                Dim found = Find(CStr(Index))
                If found Is Nothing Then Throw Host.Fail("Menu - Not found (" & CStr(Index) & ")")
                Return found
            End If
            Return Host.ByIndex(_items, Index, "Menu")
        End Function

        ''' <summary>Adds an entry to this level; its unique ID must be new in the whole tree.</summary>
        Public Function AddEx(CreationPackage As MenuCreationParams) As MenuItem
            If String.IsNullOrEmpty(CreationPackage.UniqueID) Then Throw Host.Fail("Menu - Unique ID is missing")
            If _app.Menus.Find(CreationPackage.UniqueID) IsNot Nothing Then
                Throw Host.Fail("Menu - Already exists (" & CreationPackage.UniqueID & ")")
            End If
            Dim added As New MenuItem(_app, CreationPackage.UniqueID, CreationPackage.String, CreationPackage.Type) With {
                .Enabled = CreationPackage.Enabled, .Checked = CreationPackage.Checked, .Image = CreationPackage.Image}
            Dim position = CreationPackage.Position
            If position >= 0 AndAlso position <= _items.Count Then _items.Insert(position, added) Else _items.Add(added)
            Return added
        End Function

        ''' <summary>Removes a menu from wherever it is in the tree; throws when there is none.</summary>
        Public Sub RemoveEx(UniqueID As String)
            If Not _app.Menus.RemoveBelow(UniqueID) Then Throw Host.Fail("Menu - Not found (" & UniqueID & ")")
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Friend Function AddInternal(uid As String, caption As String, type As BoMenuType) As MenuItem
            Dim added As New MenuItem(_app, uid, caption, type)
            _items.Add(added)
            Return added
        End Function

        Friend Function Find(uid As String) As MenuItem
            For Each m In _items
                If m.UID = uid Then Return m
            Next
            For Each m In _items
                Dim found = m.SubMenus.Find(uid)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

        Private Function RemoveBelow(uid As String) As Boolean
            Dim index = _items.FindIndex(Function(m) m.UID = uid)
            If index >= 0 Then
                _items.RemoveAt(index)
                Return True
            End If
            For Each m In _items
                If m.SubMenus.RemoveBelow(uid) Then Return True
            Next
            Return False
        End Function
    End Class

    ''' <summary>A menu entry.</summary>
    Public Class MenuItem
        Private ReadOnly _app As Application
        Private ReadOnly _uid As String
        Private ReadOnly _type As BoMenuType
        Private ReadOnly _subMenus As Menus

        Friend Sub New(app As Application, uid As String, caption As String, type As BoMenuType)
            _app = app
            _uid = uid
            _type = type
            [String] = caption
            _subMenus = New Menus(app, Me)
        End Sub

        Public ReadOnly Property UID As String
            Get
                Return _uid
            End Get
        End Property

        Public ReadOnly Property Type As BoMenuType
            Get
                Return _type
            End Get
        End Property

        ''' <summary>The caption.</summary>
        Public Property [String] As String
        Public Property Enabled As Boolean = True
        Public Property Checked As Boolean
        Public Property Image As String = ""

        Public ReadOnly Property SubMenus As Menus
            Get
                If _uid = "47616" Then SystemForms.ListUdos(_subMenus)
                Return _subMenus
            End Get
        End Property

        Public Sub Activate()
            _app.ActivateMenuItem(_uid)
        End Sub
    End Class

    ''' <summary>The properties of a new menu entry (Menus.AddEx).</summary>
    Public Class MenuCreationParams
        Friend Sub New()
        End Sub

        Public Property Type As BoMenuType = BoMenuType.mt_STRING
        Public Property UniqueID As String = ""
        Public Property [String] As String = ""
        ''' <summary>0-based position in the parent menu; -1 appends.</summary>
        Public Property Position As Integer = -1
        Public Property Image As String = ""
        Public Property Enabled As Boolean = True
        Public Property Checked As Boolean
    End Class

End Namespace
