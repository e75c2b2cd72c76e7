' Adds event handling and setup for SAP Business One grid forms: simpleQuery handlers plus the
' documentLinesChainsClass form that lists document chains between a chosen source and destination
' document type. The shared _forms table maps each open form's UniqueID to the object that owns
' it, and listenToItemEvents uses it to send item events to that object's handlers. Link clicks in
' the grid come as a pair: the before-action handler swaps the clicked cell to its DocEntry, keeps
' the shown number in the "lnkDocNum" user data source and freezes the form. The after-action
' handler puts the number back and unfreezes the form. columnClass holds per-column settings such
' as link kind, valid values, visibility and totals.
Imports Microsoft.VisualBasic
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.IO.TextWriter
Imports SAPbobsCOM.BoObjectTypes
Imports SAPbobsCOM.BoDataTypes
Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Partial Public Module B1

    Partial Public Class simpleQuery

        ''' <summary>
        ''' Handler signature for a custom button; buttonInfoClass stores one of these with the
        ''' button caption and width.
        ''' </summary>
        Public Delegate Sub callBack(ByRef form As SAPbouiCOM.Form)

        Public Enum selections
            noSelection = 0
            singleSelection = 1
            multipleSelection = 2
        End Enum

        Public Enum actionUponEmptryQuery
            doNothing
            notifyUser
            openForm
        End Enum

        Public Sub handleGridLinkedButtonBefore(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent, ByRef bubbleEvent As Boolean)

            ' The grid may show rows that map to no data-table row (GetDataTableRowIndex returns
            ' -1), so the loop steps down to the next row that does. The result is then turned
            ' into a data-table index for GetValue and SetValue.
            Dim grdData As SAPbouiCOM.Grid = _form.Items.Item("grdData").Specific
            Dim row As Integer = itemEvent.Row
            Do While grdData.GetDataTableRowIndex(row) = -1
                row += 1
            Loop
            row = grdData.GetDataTableRowIndex(row)

            Try

                ' The freeze started here is released by handleGridLinkedButton after the link
                ' action, or by the Catch below if this step fails.
                form.Freeze(True)

                If _columns.ContainsKey(itemEvent.ColUID) Then

                    Dim column As columnClass = _columns(itemEvent.ColUID)
                    ' Only dynamic links are rewritten. Predefined links already carry a fixed
                    ' object type and open without help.
                    If _columns(itemEvent.ColUID)._linkType = columnClass.linkTypes.dynamic Then

                        ' The cell shows the document number, but the link must open by DocEntry.
                        ' So the DocEntry value is written into the clicked cell, and the shown
                        ' number is saved in "lnkDocNum" so the after-action handler can restore
                        ' it.
                        Dim docNum As String = grdData.DataTable.GetValue(itemEvent.ColUID, row).ToString.Trim
                        Dim docEntry As String = grdData.DataTable.GetValue(column._linkDocEntryColumn, row).ToString.Trim
                        grdData.DataTable.SetValue(itemEvent.ColUID, row, docEntry)
                        form.DataSources.UserDataSources.Item("lnkDocNum").ValueEx = docNum

                        ' When the object-type setting is a column reference rather than a fixed
                        ' BoLinkedObject, this row's object type is read from that column. The
                        ' link column is retargeted so each row can open a different document
                        ' type.
                        If Not TypeOf column._linkObjectColumn Is SAPbouiCOM.BoLinkedObject Then
                            Dim linkedObjectType As String = grdData.DataTable.GetValue(column._linkObjectColumn, row).ToString.Trim
                            Dim col As SAPbouiCOM.EditTextColumn = grdData.Columns.Item(itemEvent.ColUID)
                            col.LinkedObjectType = linkedObjectType
                        End If

                    End If

                End If

            Catch ex As Exception

                form.Freeze(False)
                ' Cancelling the event stops the link from opening with a half-updated cell, and
                ' the form is unfrozen here because the after-action handler will not run.
                bubbleEvent = False
                Msg(ex.Message)

            End Try

        End Sub

        Public Sub handleGridLinkedButton(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)

            ' Uses the same row lookup as the before-action handler, so both handlers reach the
            ' same data-table row.
            Dim grdData As SAPbouiCOM.Grid = _form.Items.Item("grdData").Specific
            Dim row As Integer = itemEvent.Row
            Do While grdData.GetDataTableRowIndex(row) = -1
                row += 1
            Loop
            row = grdData.GetDataTableRowIndex(row)

            Try

                If _columns.ContainsKey(itemEvent.ColUID) Then

                    Dim column As columnClass = _columns(itemEvent.ColUID)
                    ' Writes the document number saved by the before-action handler back over the
                    ' DocEntry that was put in the cell for the link.
                    If _columns(itemEvent.ColUID)._linkType = columnClass.linkTypes.dynamic Then grdData.DataTable.SetValue(itemEvent.ColUID, row, form.DataSources.UserDataSources.Item("lnkDocNum").ValueEx)

                End If

            Finally

                ' Runs even when the column is not a dynamic link, which ends the freeze that the
                ' before-action handler always starts.
                form.Freeze(False)

            End Try

        End Sub

        Public Sub handle2(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)

            ' Dropping the form from _forms stops later events for this form UniqueID from
            ' reaching this object.
            If _forms.Contains(form.UniqueID) Then _forms.Remove(form.UniqueID)

        End Sub

        Public Sub handlebtnIncCol(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)

            Dim grdData As SAPbouiCOM.Grid = form.Items.Item("grdData").Specific
            ' Each press shows one more grouping level; there is no upper bound check here.
            grdData.CollapseLevel += 1

        End Sub

        Public Sub handlebtnDecCol(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)

            Dim grdData As SAPbouiCOM.Grid = form.Items.Item("grdData").Specific
            ' Keeps CollapseLevel from going below zero.
            If grdData.CollapseLevel > 0 Then grdData.CollapseLevel -= 1

        End Sub

        Public Sub handlebtnRTL(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)

            Try

                Form_Start_Please_Wait_Message(form, Nothing)

                Dim grdDataItem As SAPbouiCOM.Item = _form.Items.Item("grdData")
                With grdDataItem
                    ' Flips the grid item's justification. The button caption and every column
                    ' then follow this new value.
                    .RightJustified = Not .RightJustified
                End With

                ' The caption shows "<<" while the grid is right-justified and ">>" otherwise.
                DirectCast(_form.Items.Item("btnRTL").Specific, SAPbouiCOM.Button).Caption = IIf(grdDataItem.RightJustified, "<<", ">>").ToString

                Dim grdData As SAPbouiCOM.Grid = _form.Items.Item("grdData").Specific
                For index As Integer = 0 To grdData.Columns.Count - 1
                    grdData.Columns.Item(index).RightJustified = grdDataItem.RightJustified
                Next

            Finally

                ' The wait message ends in Finally, so it is cleared even if a column update
                ' throws.
                Form_Stop_Please_Wait_Message(form, Nothing)

            End Try

        End Sub

        ''' <summary>
        ''' Describes a custom form button: the text it shows, the callBack run when pressed, and
        ''' its width.
        ''' </summary>
        Private Class buttonInfoClass

            Public caption As String
            Public handler As callBack
            Public width As Integer

            Public Sub New(ByVal caption As String, ByVal handler As callBack, ByVal width As Integer)

                Me.caption = caption
                Me.handler = handler
                Me.width = width

            End Sub

        End Class

        ''' <summary>
        ''' Per-column settings. A column is either not linked, linked to one fixed object type
        ''' (predefined), or linked per row through an object-type column and a DocEntry column
        ''' (dynamic).
        ''' </summary>
        Public Class columnClass
            Public Enum linkTypes
                none = 0
                predefined = 1
                dynamic = 2
            End Enum

            Friend _linkType As Integer = linkTypes.none ' 0 - no link, 1 - regular link, 2 - bind to column object type and DocEntry.
            Friend _linkObject As SAPbouiCOM.BoLinkedObject
            ''' <summary>
            ''' Used only for dynamic links: the column ids holding each row's object type and
            ''' DocEntry.
            ''' </summary>
            Friend _linkObjectColumn, _linkDocEntryColumn As Object
            Friend _validValuesQuery As String = Nothing
            Friend _validValuesCollection As Dictionary(Of String, String) = Nothing
            ''' <summary>
            ''' _enabled starts False unless set in the constructor; _visible starts True.
            ''' </summary>
            Private _enabled As Boolean, _visible As Boolean = True
            Private _hasTotals As Boolean = False
            Private _type As SAPbouiCOM.BoGridColumnType = SAPbouiCOM.BoGridColumnType.gct_EditText

            Public Property enabled() As Boolean
                Get

                    Return _enabled

                End Get
                Set(ByVal value As Boolean)

                    _enabled = value

                End Set
            End Property

            Public Property visible() As Boolean
                Get

                    Return _visible

                End Get
                Set(ByVal value As Boolean)

                    _visible = value

                End Set
            End Property

            Public Property hasTotals() As Boolean
                Get

                    Return _hasTotals

                End Get
                Set(ByVal value As Boolean)

                    _hasTotals = value

                End Set
            End Property

            Public Property type() As SAPbouiCOM.BoGridColumnType
                Get

                    Return _type

                End Get
                Set(ByVal value As SAPbouiCOM.BoGridColumnType)

                    _type = value

                End Set
            End Property

            Public ReadOnly Property linkObject() As SAPbouiCOM.BoLinkedObject
                Get

                    ' The fixed linked object exists only for predefined links, so any other link
                    ' kind throws instead of returning an unset value.
                    If _linkType = linkTypes.none Then Throw New Exception("Column was not linked")
                    If _linkType = linkTypes.dynamic Then Throw New Exception("Column has special link")

                    Return _linkObject

                End Get
            End Property

            ''' <summary>
            ''' Makes the link dynamic. The arguments are column ids, not values, and are read per
            ''' row when a link is pressed.
            ''' </summary>
            Public Sub setLink(ByVal docEntryColumn As Object, ByVal objectTypecolumn As Object)

                _linkType = linkTypes.dynamic
                _linkObjectColumn = objectTypecolumn
                _linkDocEntryColumn = docEntryColumn

            End Sub

            ''' <summary>
            ''' Makes the link predefined, so every row opens the same object type.
            ''' </summary>
            Public Sub setLink(ByVal linkedObject As SAPbouiCOM.BoLinkedObject)

                _linkType = linkTypes.predefined
                _linkObject = linkedObject

            End Sub

            Public Sub New(ByVal enabled As Boolean)

                _enabled = enabled

            End Sub

            Public Sub addValidValues(ByVal query As String)

                _validValuesQuery = query

            End Sub

            ''' <summary>
            ''' Keeps a reference to the given dictionary, so later changes to it are seen through
            ''' this column.
            ''' </summary>
            Public Sub addValidValues(ByRef collection As Dictionary(Of String, String))

                _validValuesCollection = collection

            End Sub

        End Class

    End Class

    Partial Public Class documentLinesChainsClass

        ''' <summary>
        ''' Keys are either a column id mapped to a BoLinkedObject, or a
        ''' "docNumColumn:docEntryColumn" string mapped to the object-type column name.
        ''' Hashtable.Add throws on a duplicate key, so each column can be linked only once.
        ''' </summary>
        Private _linkedButtons As New Hashtable()
        Private _invisibleColumns As New ArrayList()
        Private _form As SAPbouiCOM.Form = Nothing
        ''' <summary>
        ''' Shared across all instances: form UniqueID to owning object, filled by openNewForm and
        ''' emptied when the form's item "2" is pressed.
        ''' </summary>
        Private Shared _forms As Hashtable = New Hashtable()

        Public Sub addInvisibleColumn(ByVal columnNumber As Object)

            _invisibleColumns.Add(columnNumber)

        End Sub

        Public Sub addLinkedButton(ByVal linkedObject As SAPbouiCOM.BoLinkedObject, _
                                   ByVal keyColumn As Object)

            _linkedButtons.Add(keyColumn, linkedObject)

        End Sub

        Public Sub addLinkedButton(ByVal linkedObjectColumn As String, _
                                   ByVal docNumColumn As Object, _
                                   ByVal docEntryColumn As Object)

            ' The combined key is split again on ":" by applyLinkedButtons. For example, columns
            ' "DocNum" and "DocEntry" give the key "DocNum:DocEntry".
            _linkedButtons.Add(String.Format("{0}:{1}", docNumColumn, docEntryColumn), linkedObjectColumn)

        End Sub

        Public Sub New()

            ' Every instance starts with links for the card code and item code columns, and a
            ' dynamic link from the document number column to DocEntry.
            addLinkedButton(SAPbouiCOM.BoLinkedObject.lf_BusinessPartner, My.Resources.ctCardCode)
            addLinkedButton(SAPbouiCOM.BoLinkedObject.lf_Items, My.Resources.ctItemCode)
            addLinkedButton(My.Resources.ctDocumentType, My.Resources.ctDocNum, "DocEntry")

        End Sub

        Public Function openNewForm() As SAPbouiCOM.Form

            Try

                _form = form_loadFromXML(My.Resources.form_document_lines_chains, Nothing, Nothing, Nothing, False)
                ' A failed load returns Nothing. The Finally block checks _form first, so it does
                ' not touch a missing form.
                If _form Is Nothing Then Return Nothing
                ' Registering before the rest of setup lets listenToItemEvents route events that
                ' the combo selects and the fetch click below raise.
                _forms.Add(_form.UniqueID, Me)

                Form_Start_Please_Wait_Message(_form, Nothing)

                _form.Visible = True

                Dim srcTypeCombo, dstTypeCombo As SAPbouiCOM.ComboBox
                srcTypeCombo = _form.Items.Item("SrcType").Specific
                dstTypeCombo = _form.Items.Item("DstType").Specific
                ' The source combo lists only sales and purchase document objects, keyed by object
                ' code.
                For Each item As objects.objectClass In objects.asCollection
                    If item.type = objects.objectClass.typeEnum.salesDocument _
                            Or item.type = objects.objectClass.typeEnum.purchaseDocument Then
                        srcTypeCombo.ValidValues.Add(item.code.ToString, item.formName)
                    End If
                Next
                ' -1 means no default, so the combos are left empty and nothing is fetched.
                If _defaultSourceObject <> -1 Then srcTypeCombo.Select(_defaultSourceObject.ToString, SAPbouiCOM.BoSearchKey.psk_ByValue)
                If _defaultDestinationObject <> -1 Then dstTypeCombo.Select(_defaultDestinationObject.ToString, SAPbouiCOM.BoSearchKey.psk_ByValue)

                ' With a default source set, pressing btnFetch loads the grid at once through the
                ' normal item-event path.
                If _defaultSourceObject <> -1 Then _form.Items.Item("btnFetch").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

            Finally

                If Not _form Is Nothing Then Form_Stop_Please_Wait_Message(_form, Nothing)

            End Try

            Return _form

        End Function

        Private _rightToLeft As Boolean = False
        Public Property rightToLeft() As Boolean
            Get

                Return _rightToLeft

            End Get
            Set(ByVal value As Boolean)

                _rightToLeft = value

            End Set
        End Property

        Private _canChangeLeftToRightOrientation As Boolean = True

        Public Property canChangeLeftToRightOrientation() As Boolean
            Get

                Return _canChangeLeftToRightOrientation

            End Get
            Set(ByVal value As Boolean)

                _canChangeLeftToRightOrientation = value

            End Set
        End Property

        Private _gridEnabled As Boolean = False

        Public Property gridEnabled() As Boolean
            Get

                Return _gridEnabled

            End Get
            Set(ByVal value As Boolean)

                _gridEnabled = value

            End Set
        End Property

        Private _defaultCollapseLevel As Integer = 0

        Public Property defaultCollapseLevel() As Integer
            Get

                Return _defaultCollapseLevel

            End Get
            Set(ByVal value As Integer)

                _defaultCollapseLevel = value

            End Set
        End Property

        Private _defaultSourceObject As Integer = -1

        Public Property defaultSourceObject() As Integer
            Get

                Return _defaultSourceObject

            End Get
            Set(ByVal value As Integer)

                _defaultSourceObject = value

            End Set
        End Property

        Private _defaultDestinationObject As Integer = -1

        Public Property defaultDestinationObject() As Integer
            Get

                Return _defaultDestinationObject

            End Get
            Set(ByVal value As Integer)

                _defaultDestinationObject = value

            End Set
        End Property

        Private _canChangeCollapseLevel As Boolean = True

        Public Property canChangeCollapseLevel() As Boolean
            Get

                Return _canChangeCollapseLevel

            End Get
            Set(ByVal value As Boolean)

                _canChangeCollapseLevel = value

            End Set
        End Property

        Public Shared Sub listenToItemEvents(ByVal formUID As String, ByRef itemEvent As SAPbouiCOM.ItemEvent, ByRef bubbleEvent As Boolean)

            ' Events for forms not opened through openNewForm are ignored.
            If Not _forms.Contains(formUID) Then Return

            ' Only link presses, item presses and combo selections pass; every other event type
            ' returns here.
            If itemEvent.EventType <> SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED _
                    And itemEvent.EventType <> SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED _
                    And itemEvent.EventType <> SAPbouiCOM.BoEventTypes.et_COMBO_SELECT Then Exit Sub

            Dim o As documentLinesChainsClass = _forms(formUID)
            Dim form As SAPbouiCOM.Form = app.Forms.Item(formUID)

            ' In the before phase only the grid link press is handled, because it may cancel the
            ' event through bubbleEvent. All other handlers run after the action.
            If itemEvent.BeforeAction Then

                Select Case itemEvent.ItemUID

                    Case "grdData"

                        If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED Then o.handleGridLinkedButtonBefore(form, itemEvent, bubbleEvent)

                End Select

                Exit Sub

            Else
                ' After action

                Select Case itemEvent.ItemUID
                    Case "grdData"
                        If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED Then o.handleGridLinkedButton(form, itemEvent)
                    Case "2"
                        If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then o.handle2(form, itemEvent)
                    Case "btnCreate"
                        If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then o.handlebtnCreate(form, itemEvent)
                    Case "btnFetch"
                        If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then o.handlebtnFetch(form, itemEvent)

                    Case "btnIncCol"
                        If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then o.handlebtnIncCol(form, itemEvent)
                    Case "btnDecCol"
                        If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then o.handlebtnDecCol(form, itemEvent)
                    Case "btnRTL"
                        If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then o.handlebtnRTL(form, itemEvent)

                    Case "SrcType"

                        If itemEvent.EventType = SAPbouiCOM.BoEventTypes.et_COMBO_SELECT Then o.handleSrcType(form, itemEvent)

                    Case Else

                End Select


            End If

        End Sub

        Public Sub applyLinkedButtons(ByRef grdData As SAPbouiCOM.Grid)

            For Each columnId As Object In _linkedButtons.Keys

                Dim columnIdString As String = columnId.ToString

                ' A key with no ":" is a single column id whose value is a fixed linked object
                ' type.
                If columnIdString.Split(":").Length = 1 Then

                    ' I'm linking by column id.

                    Dim columnNumber As Object = columnId
                    ' A numeric key such as "3" is converted to Integer, so Columns.Item finds the
                    ' column by index rather than by UID.
                    If IsNumeric(columnNumber) Then columnNumber = CInt(columnNumber)
                    Dim col As SAPbouiCOM.EditTextColumn = grdData.Columns.Item(columnNumber)
                    col.LinkedObjectType = _linkedButtons.Item(columnId)

                ElseIf columnIdString.Split(":").Length = 2 Then

                    ' I'm linking by docnum column
                    Dim docNumColumn As Object = columnId.ToString.Split(":")(0)
                    ' Only the document number column gets the link arrow; the DocEntry column in
                    ' the key's second part is not changed here.
                    If IsNumeric(docNumColumn) Then docNumColumn = CInt(docNumColumn)
                    Dim col As SAPbouiCOM.EditTextColumn = grdData.Columns.Item(docNumColumn)
                    col.LinkedObjectType = "2" ' Not important beacuse we'll change the object in runtime.

                Else

                    ' Keys with more than one ":" are rejected.
                    Throw New Exception("Unimplemented in runQueryAndOpenForm")

                End If


            Next

        End Sub

        Public Sub fillDestinationTypeCombo(ByRef form As SAPbouiCOM.Form)

            Dim sourceCode As String = form.DataSources.UserDataSources.Item("SrcType").ValueEx.Trim
            ' Returns with the destination combo unchanged until a source type is chosen.
            If sourceCode = "" Then Exit Sub
            Dim sourceObject As objects.objectClass = objects.item(sourceCode)

            Dim destinationCode As String = form.DataSources.UserDataSources.Item("DstType").ValueEx.Trim

            Dim combo As SAPbouiCOM.ComboBox = _form.Items.Item("DstType").Specific

            ' The combo is cleared first, so its choices always match the current source and do
            ' not pile up across selections.
            Combobox_Clear(combo)
            For Each item As objects.objectClass In objects.asCollection
                ' For example, if the source object lists codes 15 and 13 as destinations, only
                ' objects with those codes are added, in the order of objects.asCollection.
                If sourceObject.possibleDestionationObjects.Any(Function(c) c = item.code) Then
                    combo.ValidValues.Add(item.code.ToString, item.formName)
                End If
            Next

        End Sub

        Public Sub handle2(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent)

            ' Removing the entry on close lets the shared table drop this instance once its form
            ' is gone.
            If _forms.Contains(form.UniqueID) Then _forms.Remove(form.UniqueID)

        End Sub

    End Class


End Module
