' Gathers several helpers of the B1 module: a grid row remover for a simple UDO table, a fixed map
' of supported business objects, a timer that nudges the mouse and refreshes a form during long
' work, a saver that stores chosen form values per user and form type, and a reset of the shared
' event handler tables. The object map is filled once by a shared constructor. After that it is
' only read, by lookups on code, table name or form type. The value saver needs its items
' registered and tableName set before setupListeningToEvents runs. From then on, closing a
' registered form writes its values, and loadValues reads them back.
Imports System.Text
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Reflection
Imports System.Drawing
Imports System.Drawing.Design
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Threading
Imports System.Windows.Forms
Imports System.Reflection.Emit
Imports System.Resources


Partial Public Module B1

#Region "UDO"

  Partial Public Class simpleUDO

#Region "RemoveDataRows"
    ''' <summary>
    ''' Handles the remove-row button of the grdData grid. After confirmation, it deletes the
    ''' selected stored rows from _tableName inside one company transaction, renumbers DocEntry and
    ''' reloads the grid. Only ITEM_PRESSED is acted on; other event types do nothing.
    ''' </summary>
    Public Sub handlebtnRemRow(ByRef form As SAPbouiCOM.Form, _
                               ByRef itemEvent As SAPbouiCOM.ItemEvent)

      Select Case itemEvent.EventType

        Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED

          Dim grd As SAPbouiCOM.Grid = form.Items.Item("grdData").Specific



          ' Answering No leaves the grid and the table untouched. The count shown includes
          ' selected new rows, which never reach the database.
          If Not B1.Prompt_Yes_No(My.Resources.prLosingChangesRemovingXRows, grd.Rows.SelectedRows.Count) Then Exit Sub


          Dim rowsList As New ArrayList 'it will contain #s

          ' The "#" value of each selected row is used as the DocEntry to delete. For example,
          ' selecting stored rows 5 and 7 plus one row marked "A" deletes only DocEntry 5 and 7.
          For Each line As Integer In Grid_Get_Selected_Rows(grd)

            Dim userFldRowID As String = grd.DataTable.GetValue("#", line).ToString.Trim
            Dim lineStatus As String = grd.DataTable.GetValue("Action", line).ToString.Trim

            ' Rows marked "A" have no stored record yet, so they are left out of the delete list.
            If lineStatus <> "A" Then rowsList.Add(userFldRowID)


          Next

          ' The query is built even when rowsList is empty, but it is run only when rowsList is
          ' not empty.
          Dim query As String = String.Format("Delete From [{0}] Where DocEntry in ({1}) ", _tableName, Main.Unsplit(rowsList, ",", Nothing, Nothing))

          Try
            ' Freezing stops repainting during the delete and the reload; Finally unfreezes the
            ' form even on failure.
            form.Freeze(True)
            com.StartTransaction()

            ' Selected rows that are all new have nothing to delete; the reload drops them.
            If rowsList.Count > 0 Then Run_Query(query, False)
            ' Renumbering runs in the same transaction as the delete, so a failure in either one
            ' undoes both.
            table_recalculateDocEntry(_tableName)

            com.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)

            ' loadGrid runs after the commit, so an exception there leaves the deletion committed.
            Call loadGrid()


          Catch ex As Exception
            ' The exception is rethrown unchanged; Finally still rolls back and unfreezes the form
            ' first.
            Throw
          Finally
            ' InTransaction is still true only when an error struck before the commit.
            If com.InTransaction Then
              com.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            End If
            form.Freeze(False)
          End Try

      End Select

    End Sub
#End Region

#Region "Column"
    ''' <summary>
    ''' Describes one grid column of the UDO: its database field, its display description, its
    ''' editor type and the extra settings that some editor types use.
    ''' </summary>
    Private Class _column

      Public Sub New(ByVal fieldName As String, ByRef simpleUDO As simpleUDO)
        Me.fieldName = fieldName
        _simpleUDO = simpleUDO
        ' The description is looked up for this field in the owning UDO's table when the column is
        ' created, so the simpleUDO passed in must already have _tableName set.
        Me.fieldDescription = B1.userFieldGetDescription(_simpleUDO._tableName, fieldName)
      End Sub

      Public fieldName As String '-Field name as is in database
      Public fieldDescription As String '-This is description
      Public type As fieldType '-Type of field


      ''' <summary>
      ''' Only the settings that match the column's type are meaningful; the others stay Nothing.
      ''' </summary>
      Public CFLobject As String '-For chooseFromList column only - type of records to select from
      Public CFLalias As String '-For chooseFromList column only - column that was selected
      Public queryForValidValues As String '-For combobos column only - query to provide list of valid values
      Private _simpleUDO As simpleUDO

    End Class

    Enum fieldType
      editText
      checkBox
      chooseFromList
      comboBox
    End Enum

    Enum selections
      noSelection
      singleSelection
      multipleSelection
    End Enum

#End Region


  End Class

#End Region

#Region "objectList"

  Public Class objects

#Region "Members"

    ''' <summary>
    ''' Keys are Double so that sub-objects such as 4.3 (OITW, beside 4) and 171.2 can sit next to
    ''' whole codes; -1 is a key as well.
    ''' </summary>
    Private Shared _objects As Dictionary(Of Double, objectClass) = New Dictionary(Of Double, objectClass)

#End Region

    ''' <summary>
    ''' Runs once, on first use of any shared member, and each key equals the code given to its
    ''' objectClass. The integer arrays list other codes from this same map: for example 23 lists
    ''' 13, 15 and 17, while 14 lists none.
    ''' </summary>
    Shared Sub New()
      _objects.Add(23, New objectClass(23, "149", "OQUT", New Integer() {13, 15, 17}, objectClass.typeEnum.salesDocument))
      _objects.Add(17, New objectClass(17, "139", "ORDR", New Integer() {13, 15}, objectClass.typeEnum.salesDocument))
      _objects.Add(15, New objectClass(15, "140", "ODLN", New Integer() {13, 16}, objectClass.typeEnum.salesDocument))
      _objects.Add(13, New objectClass(13, "133", "OINV", New Integer() {14}, objectClass.typeEnum.salesDocument))
      _objects.Add(16, New objectClass(16, "180", "ORDN", New Integer() {14}, objectClass.typeEnum.salesDocument))
      _objects.Add(14, New objectClass(14, "179", "ORIN", New Integer() {}, objectClass.typeEnum.salesDocument))
      _objects.Add(540000006, New objectClass(540000006, "540000988", "OPQT", New Integer() {20, 22, 18}, objectClass.typeEnum.purchaseDocument))
      _objects.Add(22, New objectClass(22, "142", "OPOR", New Integer() {18, 20}, objectClass.typeEnum.purchaseDocument))
      _objects.Add(20, New objectClass(20, "143", "OPDN", New Integer() {18, 21}, objectClass.typeEnum.purchaseDocument))
      _objects.Add(21, New objectClass(21, "182", "ORPD", New Integer() {19}, objectClass.typeEnum.purchaseDocument))
      _objects.Add(18, New objectClass(18, "141", "OPCH", New Integer() {19}, objectClass.typeEnum.purchaseDocument))
      _objects.Add(19, New objectClass(19, "181", "ORPC", New Integer() {}, objectClass.typeEnum.purchaseDocument))
      _objects.Add(30, New objectClass(30, "392", "OJDT", New Integer() {}, objectClass.typeEnum.journalEntry))
      _objects.Add(4, New objectClass(4, "150", "OITM", New Integer() {}, objectClass.typeEnum.itemMasterData))
      _objects.Add(4.3, New objectClass(4.3, "150_3", "OITW", New Integer() {}, objectClass.typeEnum.itemInventoryData))
      _objects.Add(2, New objectClass(2, "134", "OCRD", New Integer() {}, objectClass.typeEnum.businessPartner))
      _objects.Add(57, New objectClass(57, "854", "OCHO", New Integer() {}, objectClass.typeEnum.outgoingCheque))
      _objects.Add(24, New objectClass(24, "170", "ORCT", New Integer() {}, objectClass.typeEnum.receipt))
      _objects.Add(42, New objectClass(42, "385", "OBNK", New Integer() {}, objectClass.typeEnum.bankPage))
      ' Code 112 has an empty form type, so getFromFormType("") returns this entry.
      _objects.Add(112, New objectClass(112, "", "ODRF", New Integer() {}, objectClass.typeEnum.draftDocument))
      _objects.Add(46, New objectClass(46, "426", "OVPM", New Integer() {}, objectClass.typeEnum.vendorPayment))
      _objects.Add(25, New objectClass(25, "606", "ODPS", New Integer() {}, objectClass.typeEnum.deposit))
      _objects.Add(191, New objectClass(191, "60110", "OSCL", New Integer() {}, objectClass.typeEnum.serviceCall))
      _objects.Add(-1, New objectClass(-1, "320", "OOPR", New Integer() {}, objectClass.typeEnum.salesOpportinity))
      _objects.Add(59, New objectClass(59, "721", "OIGN", New Integer() {}, objectClass.typeEnum.stockEntry))
      _objects.Add(60, New objectClass(60, "720", "OIGE", New Integer() {}, objectClass.typeEnum.stockExit))
      _objects.Add(67, New objectClass(67, "940", "OWTR", New Integer() {}, objectClass.typeEnum.stockTransfer))
      _objects.Add(7, New objectClass(7, "668", "OSPP", New Integer() {}, objectClass.typeEnum.specialPrices))
      _objects.Add(73, New objectClass(73, "993", "OSCN", New Integer() {}, objectClass.typeEnum.alternateCatNum))
      _objects.Add(171, New objectClass(171, "60100", "OHEM", New Integer() {}, objectClass.typeEnum.employee))
      _objects.Add(171.2, New objectClass(171.2, "60102", "HEM2", New Integer() {}, objectClass.typeEnum.employeeEducation))
    End Sub

#Region "Properties"

    ''' <summary>
    ''' An unknown code throws NotImplementedException instead of returning Nothing.
    ''' </summary>
    Public Shared ReadOnly Property item(ByVal code As Double) As objectClass
      Get
        If Not _objects.ContainsKey(code) Then Throw New NotImplementedException(String.Format("object {0} is not supported", code))
        Return _objects.Item(code)
      End Get
    End Property

    ''' <summary>
    ''' Scans every entry and returns the first with this table name. All table names here are
    ''' distinct, so at most one matches.
    ''' </summary>
    Public Shared ReadOnly Property [object](ByVal tableName As String) As objectClass
      Get
        For Each field As objectClass In _objects.Values
          If field.tableName = tableName Then Return field
        Next

        Throw New NotImplementedException(String.Format("table name {0} is not supported", tableName))
      End Get
    End Property

    ''' <summary>
    ''' Same scan on form type. "150" and "150_3" are different strings, so codes 4 and 4.3 do not
    ''' collide.
    ''' </summary>
    Public Shared ReadOnly Property getFromFormType(ByVal formType As String) As objectClass
      Get
        For Each field As objectClass In _objects.Values
          If field.formType = formType Then Return field
        Next

        Throw New NotImplementedException(String.Format("form type {0} is not supported", formType))
      End Get
    End Property
    ''' <summary>
    ''' Returns the dictionary's live Values view, not a copy.
    ''' </summary>
    Public Shared ReadOnly Property asCollection() As ICollection
      Get
        asCollection = _objects.Values
      End Get
    End Property

    ''' <summary>
    ''' Keys come from Double.ToString under the current culture, so 4.3 gives "4.3" or "4,3". Names
    ''' are the table name minus its first letter, so "OQUT" gives "QUT".
    ''' </summary>
    Public Shared ReadOnly Property asCodeAndName() As Dictionary(Of String, String)
      Get
        asCodeAndName = New Dictionary(Of String, String)
        For Each obj As objectClass In _objects.Values
          asCodeAndName.Add(obj.code.ToString, obj.name)
        Next
      End Get
    End Property

    ''' <summary>
    ''' formName is looked up for every entry on each read, so entries without a resource string map
    ''' to Nothing.
    ''' </summary>
    Public Shared ReadOnly Property asCodeAndFormName() As Dictionary(Of String, String)
      Get
        asCodeAndFormName = New Dictionary(Of String, String)
        For Each obj As objectClass In _objects.Values
          asCodeAndFormName.Add(obj.code.ToString, obj.formName)
        Next
      End Get
    End Property

    ''' <summary>
    ''' All form types in the map are distinct, the empty one included, so Add never meets a
    ''' duplicate key.
    ''' </summary>
    Public Shared ReadOnly Property getFormTypeAndName() As Dictionary(Of String, String)
      Get
        getFormTypeAndName = New Dictionary(Of String, String)
        For Each obj As objectClass In _objects.Values
          getFormTypeAndName.Add(obj.formType.ToString, obj.formName)
        Next
      End Get
    End Property

    ''' <summary>
    ''' The Integer argument widens to Double, so fractional codes such as 4.3 cannot be tested
    ''' here.
    ''' </summary>
    Public Shared ReadOnly Property objectSupported(ByVal objectCode As Integer) As Boolean
      Get
        objectSupported = _objects.ContainsKey(objectCode)
      End Get
    End Property


#End Region

#Region "Methods"

    ''' <summary>
    ''' One supported object: its code, form type, table, the codes listed as possible destinations,
    ''' and its category.
    ''' </summary>
    Public Class objectClass

      Enum typeEnum
        salesDocument
        purchaseDocument
        journalEntry
        businessPartner
        itemMasterData
        outgoingCheque
        receipt
        bankPage
        draftDocument
        vendorPayment
        deposit
        serviceCall
        salesOpportinity
        stockTransfer
        stockEntry
        stockExit
        specialPrices
        alternateCatNum
        employee
        employeeEducation
        itemInventoryData
      End Enum

      Public type As typeEnum
      Public code As Double
      Public name As String
      Public formType As String
      Public possibleDestionationObjects As Integer()
      Private _tableName As String

      Public Sub New(ByVal code As Double, ByVal formType As String, ByVal tableName As String, ByVal possibleDestionationObjects As Integer(), ByVal type As typeEnum)
        Me.code = code
        Me.formType = formType
        _tableName = tableName
        ' The name drops the first character of the table name; an empty table name would make
        ' Substring throw.
        name = tableName.Substring(1)
        Me.possibleDestionationObjects = possibleDestionationObjects
        Me.type = type
      End Sub

#Region "Properties"

      Public ReadOnly Property formName() As String
        Get
          ' A new ResourceManager is built on each read. The key is "formName" plus the form type,
          ' for example "formName149", and GetString returns Nothing when that key is absent.
          Dim rm As New ResourceManager("IXLAREN.Resources", Me.GetType.Assembly)
          Return rm.GetString(String.Format("formName{0}", formType), My.Resources.Culture)
        End Get
      End Property

      Public ReadOnly Property tableName() As String
        Get
          Return _tableName
        End Get
      End Property

#End Region


    End Class

#End Region

  End Class

#End Region

#Region "Timeconsuming"

  '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
  '''' This class will send a mouse movement in to SAP B1 every 60 seconds. This way if there is a
  '''' long quere being run, SBO will not think that it is disconnected from SQL and it won't close.
  ''''
  ''''
  Public Class timeConsumingDisconnectionPreventerTimerClass
    Private _timeConsumingPreventerTimer As Timers.Timer = Nothing

    ''' <summary>
    ''' Calling Start twice keeps a single timer. After Stop, Start builds a new one.
    ''' </summary>
    Public Sub Start()
      If _timeConsumingPreventerTimer Is Nothing Then
        _timeConsumingPreventerTimer = New Timers.Timer
        ' Timers.Timer raises Elapsed on a thread-pool thread, not on the UI thread.
        _timeConsumingPreventerTimer.Interval = 60000
        _timeConsumingPreventerTimer.Enabled = True
        AddHandler _timeConsumingPreventerTimer.Elapsed, AddressOf monitorSAPB1
        _timeConsumingPreventerTimer.Start()
      End If
    End Sub
    Public Sub [Stop]()
      If _timeConsumingPreventerTimer IsNot Nothing Then
        _timeConsumingPreventerTimer.Stop()
        ' Clearing the field lets a later Start create a fresh timer. The stopped timer keeps its
        ' handler but no longer fires.
        _timeConsumingPreventerTimer = Nothing
      End If
    End Sub

    Private Sub monitorSAPB1(ByVal source As Object, ByVal e As Timers.ElapsedEventArgs)
      ' Ten one-pixel steps right and down, then ten back, return the cursor to its start unless
      ' the user moves it meanwhile. For example, (100,100) goes to (110,110) and back to
      ' (100,100).
      For i As Integer = 1 To 10
        Cursor.Position = New Point(Cursor.Position.X + 1, Cursor.Position.Y)
        Cursor.Position = New Point(Cursor.Position.X, Cursor.Position.Y + 1)
      Next

      For i As Integer = 1 To 10
        Cursor.Position = New Point(Cursor.Position.X - 1, Cursor.Position.Y)
        Cursor.Position = New Point(Cursor.Position.X, Cursor.Position.Y - 1)
      Next

      Dim form As SAPbouiCOM.Form = Nothing
      If form Is Nothing Then
        ' Asks the application for the form of type "167" with count 1; if one is found, Update
        ' redraws it.
        form = app.Forms.GetForm("167", 1)
      End If
      If Not form Is Nothing Then form.Update()
    End Sub

  End Class

#End Region

#Region "formValuesSaverClass"
  ''' <summary>
  ''' Stores chosen form values per user and form type in the table named by tableName, and restores
  ''' them later.
  ''' </summary>
  Public Class formValuesSaverClass
    Private Shared _tableName As String = Nothing
    ''' <summary>
    ''' Maps each form type to the items whose values are kept; it is filled by the add methods.
    ''' </summary>
    Private Shared _formTypes As Dictionary(Of String, List(Of supportedItem)) = New Dictionary(Of String, List(Of supportedItem))

    ''' <summary>
    ''' The first registration for a form type creates its list; later registrations append to it,
    ''' duplicates included.
    ''' </summary>
    Private Shared Sub addItemToFormType(ByVal formType As String, ByRef item As supportedItem)
      Dim itemCollection As List(Of supportedItem) = Nothing

      If _formTypes.ContainsKey(formType) Then
        itemCollection = _formTypes.Item(formType)
        itemCollection.Add(item)
      Else
        itemCollection = New List(Of supportedItem)
        itemCollection.Add(item)
        _formTypes.Add(formType, itemCollection)
      End If
    End Sub
    ''' <summary>
    ''' Adds a before-close handler only for form types registered so far. Form types added later
    ''' get none, so call this after all the add calls.
    ''' </summary>
    Public Shared Sub setupListeningToEvents()
      For Each formType As String In _formTypes.Keys
        eventListener.addItemEventListenerBefore(formType, "", SAPbouiCOM.BoEventTypes.et_FORM_CLOSE, AddressOf handleFormClose_before)
      Next
    End Sub
    ''' <summary>
    ''' supportedItem is a Structure, so each call builds a fresh value that is copied into the
    ''' list.
    ''' </summary>
    Public Shared Sub addItem(ByVal formType As String, ByVal itemUID As String)
      Dim item As supportedItem = Nothing
      item.type = supportedItem.itemType.item
      item.itemUID = itemUID

      addItemToFormType(formType, item)
    End Sub
    Public Shared Sub addUserDataSource(ByVal formType As String, ByVal userDataSourceUID As String)
      Dim item As supportedItem = Nothing
      item.type = supportedItem.itemType.userDataSource
      item.userDataSourceUID = userDataSourceUID

      addItemToFormType(formType, item)

    End Sub
    ''' <summary>
    ''' Matrix columns are stored, but loadValues and saveValues skip them.
    ''' </summary>
    Public Shared Sub addMatrixColumn(ByVal formType As String, ByVal matrixUID As String, ByVal userDataSourceUID As String)
      Dim item As supportedItem = Nothing
      item.type = supportedItem.itemType.matrixColumn
      item.matrixUID = matrixUID
      item.userDataSourceUID = userDataSourceUID

      addItemToFormType(formType, item)

    End Sub

    Public Shared Property tableName() As String
      Get
        Return _tableName
      End Get
      Set(ByVal value As String)
        _tableName = value
      End Set
    End Property

    ''' <summary>
    ''' For each registered item, reads the current user's saved value and sets it on the form; an
    ''' item with no saved row is left as it is. A form type with no registrations returns at once.
    ''' </summary>
    Public Shared Sub loadValues(ByRef form As formClass)
      Dim userCode As String = app.Company.UserName
      Dim formType As String = form.type
      Dim query As String

      If Not _formTypes.ContainsKey(formType) Then Exit Sub

      For Each item As supportedItem In _formTypes.Item(formType)
        Select Case item.type
          Case supportedItem.itemType.item
            ' Form type and user are escaped. Rows are matched on U_Item for form items and on
            ' U_UDS for user data sources.
            query = String.Format("Select U_Value From [{0}] Where U_FormType = N'{1}' and U_UserCode = N'{2}' " & _
                                  "and U_Item     = N'{3}' ", _
                                  _tableName, _
                                  Main.TSQL_Escape(formType), _
                                  Main.TSQL_Escape(userCode), _
                                  item.itemUID)
            Dim itemValue As String = B1.Run_Scalar_Query(query)
            If Not itemValue Is Nothing Then form.setItemValue(item.itemUID, itemValue)

          Case supportedItem.itemType.userDataSource
            query = String.Format("Select U_Value From [{0}] Where U_FormType = N'{1}' and U_UserCode = N'{2}' " & _
                                  "and U_UDS      = N'{3}' ", _
                                  _tableName, _
                                  Main.TSQL_Escape(formType), _
                                  Main.TSQL_Escape(userCode), _
                                  item.userDataSourceUID)
            Dim uds_value As String = B1.Run_Scalar_Query(query)
            If Not uds_value Is Nothing Then form.setUdsValue(item.userDataSourceUID, uds_value)

          Case supportedItem.itemType.matrixColumn
            ' For future
        End Select

      Next
    End Sub

    ''' <summary>
    ''' Replaces every saved row of this user and form type with one delete, then one insert per
    ''' registered item, all in a single transaction.
    ''' </summary>
    Public Shared Sub saveValues(ByRef form As formClass)
      Dim userCode As String = app.Company.UserName
      Dim formType As String = form.type
      If Not _formTypes.ContainsKey(formType) Then Exit Sub

      Try
        com.StartTransaction()
        Dim delete_query As String = String.Format("Delete From [{0}] Where U_FormType = N'{1}' and U_UserCode = N'{2}' ", _tableName, Main.TSQL_Escape(formType), Main.TSQL_Escape(userCode))
        ' Deleting first makes the saved set mirror the current registrations, with no leftover
        ' rows for items no longer registered.
        Run_Query(delete_query, False)

        For Each item As supportedItem In _formTypes.Item(formType)
          Select Case item.type
            Case supportedItem.itemType.item
              Dim item_Value As String = form.getItemValue(item.itemUID)
              ' DocEntry is one more than the current maximum, read inside each insert. On an
              ' empty table, successive inserts therefore get 1, 2 and 3.
              Dim insert_item_query As String = String.Format("Insert into [{0}] (DocEntry, U_FormType, U_UserCode, U_Item, U_Value) " & _
                                                           "Select DocEntry   = (Select IsNull(Max(DocEntry), 0) + 1 From [{0}]), " & _
                                                           "U_FormType = N'{1}', " & _
                                                           "U_UserCode = N'{2}', " & _
                                                           "U_Item     = N'{3}', " & _
                                                           "U_Value    = N'{4}' ", _
                                                           _tableName, _
                                                           Main.TSQL_Escape(formType), _
                                                           Main.TSQL_Escape(userCode), _
                                                           item.itemUID, _
                                                           Main.TSQL_Escape(item_Value))
              Run_Query(insert_item_query, False)

            Case supportedItem.itemType.userDataSource
              Dim uds_value As String = form.getUdsValue(item.userDataSourceUID)
              Dim insert_uds_query As String = String.Format("Insert into [{0}] (DocEntry, U_FormType, U_UserCode, U_UDS, U_Value) " & _
                                                           "Select DocEntry   = (Select IsNull(Max(DocEntry), 0) + 1 From [{0}]), " & _
                                                           "U_FormType = N'{1}', " & _
                                                           "U_UserCode = N'{2}', " & _
                                                           "U_UDS      = N'{3}', " & _
                                                           "U_Value    = N'{4}' ", _
                                                           _tableName, _
                                                           Main.TSQL_Escape(formType), _
                                                           Main.TSQL_Escape(userCode), _
                                                           item.userDataSourceUID, _
                                                           Main.TSQL_Escape(uds_value))
              Run_Query(insert_uds_query, False)

            Case supportedItem.itemType.matrixColumn
              ' For future
          End Select
        Next

        ' After the commit InTransaction is false, so Finally skips the rollback.
        If com.InTransaction() Then com.EndTransaction(BoWfTransOpt.wf_Commit)
      Catch ex As Exception
        ' Errors are shown as a message and not rethrown, so the form still closes. Finally rolls
        ' back, keeping the values saved earlier.
        B1.Msg(ex.Message)
      Finally
        If com.InTransaction() Then com.EndTransaction(BoWfTransOpt.wf_RollBack)
      End Try
    End Sub

    ''' <summary>
    ''' Records which kind of entry is stored and the UIDs that kind uses. Fields a kind does not
    ''' use stay Nothing.
    ''' </summary>
    Private Structure supportedItem
      Dim type As itemType
      Dim itemUID, userDataSourceUID, matrixUID As String
      Enum itemType
        item
        userDataSource
        matrixColumn
      End Enum


    End Structure
    ''' <summary>
    ''' Saves through a formClass wrapper while the form still exists. bubbleEvent is left as
    ''' received, so the close goes on.
    ''' </summary>
    Public Shared Sub handleFormClose_before(ByRef form As SAPbouiCOM.Form, ByRef itemEvent As SAPbouiCOM.ItemEvent, ByRef bubbleEvent As Boolean)
      saveValues(New formClass(form))
    End Sub

  End Class

#End Region

#Region "eventListener"
  Partial Public Class eventListener
    Private Shared _tableForSavingFormData As String = Nothing

#Region "Delegates"

    ''' <summary>
    ''' Separate tables hold handlers for item, data and menu events, before and after, plus the
    ''' right-click menus.
    ''' </summary>
    Private Shared _handlersItemBefore As New MyHash
    Private Shared _handlersItemAfter As New MyHash
    Private Shared _handlersDataBefore As New MyHash
    Private Shared _handlersDataAfter As New MyHash
    Private Shared _handlersMenuBefore As New MyHash
    Private Shared _handlersMenuAfter As New MyHash
    Private Shared _handlersRightClickMenus As New MyHash

    Private Shared _rightClickEvents As New ArrayList

#End Region

#Region "Remove listeners"

    ''' <summary>
    ''' Clears all seven handler tables; _rightClickEvents and _tableForSavingFormData keep their
    ''' contents.
    ''' </summary>
    Public Shared Sub removeListeners()
      _handlersItemBefore.Clear()
      _handlersItemAfter.Clear()
      _handlersDataBefore.Clear()
      _handlersDataAfter.Clear()
      _handlersMenuBefore.Clear()
      _handlersMenuAfter.Clear()
      _handlersRightClickMenus.Clear()

    End Sub

#End Region

  End Class

#End Region
End Module
