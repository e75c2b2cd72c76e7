' Wraps the SAP Business One UI API, reached through B1.app, with helpers for add-on code: opening
' document forms and jumping to a record, adding and updating form items, loading and removing
' menus from XML batches, message boxes and status bar text, Windows file and folder dialogs, and
' grid edits. XML-driven changes go through loadBatchActions, sometimes after the XML is rewritten
' first. The file and folder dialogs share LastOpenedDirectory: each one reads it when no start
' folder is given and updates it after a successful pick. Form_Start_Please_Wait_Message freezes
' the form and Form_Stop_Please_Wait_Message unfreezes it, so they must be called in pairs.
Imports System.Xml
Imports IXLAREN

Partial Public Module B1

    '********************************************************************************
    '   openForm
    '
    '********************************************************************************
    Public Sub openForm(ByVal formType As SAPbouiCOM.BoLinkedObject, ByVal ParamArray parameters() As Object)
        ' Each supported formType picks a menu item to activate and reads an optional document
        ' number and row number from the parameters. An unsupported type throws before any menu is
        ' touched. The parameters are converted implicitly to Integer, so a value that is not
        ' numeric throws. For example, openForm(lf_Order, 123, 2) activates menu "2050", searches
        ' for 123 and clicks row 2.
        Dim strMenuID As String = Nothing
        Dim intDocNum As Integer = 0
        Dim intRowNum As Integer = 0
        Select Case formType
            Case SAPbouiCOM.BoLinkedObject.lf_Order
                strMenuID = "2050"
                If parameters.Length > 0 Then intDocNum = parameters(0)
                If parameters.Length > 1 Then intRowNum = parameters(1)
            Case SAPbouiCOM.BoLinkedObject.lf_PurchaseInvoice
                strMenuID = "2308"
                If parameters.Length > 0 Then intDocNum = parameters(0)
                If parameters.Length > 1 Then intRowNum = parameters(1)
            Case SAPbouiCOM.BoLinkedObject.lf_PurchaseInvoiceCreditMemo
                strMenuID = "2309"
                If parameters.Length > 0 Then intDocNum = parameters(0)
                If parameters.Length > 1 Then intRowNum = parameters(1)
            Case SAPbouiCOM.BoLinkedObject.lf_DeliveryNotes
                strMenuID = "2051"
                If parameters.Length > 0 Then intDocNum = parameters(0)
                If parameters.Length > 1 Then intRowNum = parameters(1)
            Case Else
                Throw New Exception("IXLAREN.B1.openForm(): formType not supported")
        End Select
        ' The code assumes the form opened by the menu is the active form when ActiveForm is read
        ' just below.
        B1.app.ActivateMenuItem(strMenuID)
        ' With no document number, or a number of 0, the form stays as the menu opened it and
        ' intRowNum is ignored.
        If intDocNum <> 0 Then
            Dim objForm As SAPbouiCOM.Form = B1.app.Forms.ActiveForm

            ' The form is frozen while it is switched to find mode, filled and searched. The
            ' Finally unfreezes it even when a lookup or cast fails, so the form is never left
            ' frozen.
            Try
                objForm.Freeze(True)
                objForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                ' The target form must have item "8" as an edit text and item "1" as a clickable
                ' item. If either is missing, the Items lookup throws.
                CType(objForm.Items.Item("8").Specific, SAPbouiCOM.EditText).Value = intDocNum.ToString
                objForm.Items.Item("1").Click()

                ' The row index goes straight to the cells of the first column of matrix "38", so
                ' it must be a valid row of that matrix after the search.
                If intRowNum > 0 Then
                    Dim objMatrix As SAPbouiCOM.Matrix = objForm.Items.Item("38").Specific
                    objMatrix.Columns.Item(0).Cells.Item(intRowNum).Click()
                End If
            Finally
                objForm.Freeze(False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Opens any menu by UID. Only menu "11009" uses the parameters: its first parameter goes into
    ''' item "18" of the newly active form. For any other menu the parameters are ignored.
    ''' </summary>
    Public Sub openForm(ByVal menuUID As String, ByVal ParamArray parameters() As Object)
        app.ActivateMenuItem(menuUID)
        Dim objForm As SAPbouiCOM.Form = app.Forms.ActiveForm
        Select Case (menuUID)
            Case "11009"
                If parameters.Length > 0 Then
                    CType(objForm.Items.Item("18").Specific, SAPbouiCOM.EditText).Value = parameters(0)
                End If
        End Select
    End Sub

    '********************************************************************************
    '   formClass
    '
    '********************************************************************************
#Region "formClass"
    ''' <summary>
    ''' Each read creates a new formClass wrapper around the open form with this UID. Wrappers are
    ''' not cached, so two reads give two different instances.
    ''' </summary>
    ReadOnly Property form(ByVal formUID As String) As B1.formClass
        Get
            Return New B1.formClass(B1.app.Forms.Item(formUID))
        End Get
    End Property
    ''' <summary>
    ''' Looks the form up again by its UniqueID rather than wrapping the given object directly, so
    ''' the form must still be open in app.Forms.
    ''' </summary>
    ReadOnly Property form(ByVal formObject As SAPbouiCOM.Form) As B1.formClass
        Get
            Return New B1.formClass(B1.app.Forms.Item(formObject.UniqueID))
        End Get
    End Property
#End Region

    '********************************************************************************
    '   Form Design
    '
    '********************************************************************************

    '********************************************************************************
    '   Form_Add_Label
    '
    '********************************************************************************
    Public Function Form_Add_Label(ByRef form As SAPbouiCOM.Form, ByVal itemUID As String, ByVal left As Integer, ByVal top As Integer, ByVal caption As String) As SAPbouiCOM.Item
        ' If an item with this UID already exists, it is returned unchanged: its position and
        ' caption are not updated. This makes repeated calls harmless, for example when the same
        ' form is set up twice.
        If form_itemExists(form, itemUID) Then Return form.Items.Item(itemUID)
        Dim Item As SAPbouiCOM.Item
        Dim objLabel As SAPbouiCOM.StaticText

        ' Only Left and Top are set. Width and height keep whatever the UI API gives a new static
        ' item.
        Item = form.Items.Add(itemUID, SAPbouiCOM.BoFormItemTypes.it_STATIC)
        objLabel = Item.Specific

        Item.Left = left
        Item.Top = top

        objLabel.Caption = caption

        Return Item
    End Function

    '********************************************************************************
    '   Form_Add_Edittext
    '
    '********************************************************************************
    Public Function Form_Add_Edittext(ByRef form As SAPbouiCOM.Form, ByVal itemUID As String, ByVal left As Integer, ByVal top As Integer) As SAPbouiCOM.Item
        ' Same rule as the other Add helpers: an existing item is returned as is, and only new
        ' items get a position.
        If form_itemExists(form, itemUID) Then Return form.Items.Item(itemUID)
        Dim Item As SAPbouiCOM.Item

        Item = form.Items.Add(itemUID, SAPbouiCOM.BoFormItemTypes.it_EDIT)

        Item.Left = left
        Item.Top = top

        Return Item
    End Function

    '********************************************************************************
    '   Form_Add_Button
    '
    '********************************************************************************
    Public Function Form_Add_Button(ByRef form As SAPbouiCOM.Form, ByVal itemUID As String, ByVal left As Integer, ByVal top As Integer, ByVal caption As String) As SAPbouiCOM.Item
        ' An existing item is returned without changing its caption or position.
        If form_itemExists(form, itemUID) Then Return form.Items.Item(itemUID)
        Dim Item As SAPbouiCOM.Item
        Dim btntemp As SAPbouiCOM.Button

        Item = form.Items.Add(itemUID, SAPbouiCOM.BoFormItemTypes.it_BUTTON)
        btntemp = Item.Specific

        Item.Left = left
        Item.Top = top

        btntemp.Caption = caption

        Return Item
    End Function

    '********************************************************************************
    '   Form_Add_CheckBox
    '
    '********************************************************************************
    Public Function Form_Add_CheckBox(ByRef form As SAPbouiCOM.Form, ByVal itemUID As String, ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal caption As String, Optional ByVal rightJusttified As Boolean = False, Optional ByVal dataBind As dataBinding = Nothing) As SAPbouiCOM.Item
        ' An existing item is returned as is, so the width, justification and data binding below
        ' apply only to newly created check boxes.
        If form_itemExists(form, itemUID) Then Return form.Items.Item(itemUID)

        Dim Item As SAPbouiCOM.Item
        Dim oCheckBox As SAPbouiCOM.CheckBox
        Item = form.Items.Add(itemUID, SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
        oCheckBox = Item.Specific

        Item.Left = left
        Item.Top = top
        Item.Width = width

        Item.RightJustified = rightJusttified

        oCheckBox.Caption = caption

        ' Binding happens only when a dataBinding is passed and its isBound flag is set. The
        ' boundTable and boundAlias values are passed through unchanged.
        If (Not dataBind Is Nothing) AndAlso dataBind.isBound Then oCheckBox.DataBind.SetBound(True, dataBind.boundTable, dataBind.boundAlias)

        Return Item
    End Function

    '********************************************************************************
    '   Form_Handle_Tabbing
    '
    '********************************************************************************
    Public Sub Form_Handle_Tabbing(ByRef Form As SAPbouiCOM.Form, ByRef ItemEvent As SAPbouiCOM.ItemEvent)
        ' Only user forms are handled, and only for events that name an item that is a folder.
        ' Anything else returns without changes.
        If Form.IsSystem Then Exit Sub
        If ItemEvent.ItemUID = "" Then Exit Sub
        If Form.Items.Item(ItemEvent.ItemUID).Type <> SAPbouiCOM.BoFormItemTypes.it_FOLDER Then Exit Sub
        Try
            Form.Freeze(True)
            ' The folder's ValOn is converted to the pane number, so it must hold an integer
            ' string. For example, ValOn "2" shows pane level 2.
            Form.PaneLevel = CType(CType(Form.Items.Item(ItemEvent.ItemUID).Specific, SAPbouiCOM.Folder).ValOn, Integer)
        Finally
            Form.Freeze(False)
        End Try
    End Sub

    '********************************************************************************
    '   Form_Update_by_XML
    '
    '********************************************************************************

    '********************************************************************************
    '   End Form Design
    '
    '********************************************************************************

    '********************************************************************************
    '   Statictext
    '
    '********************************************************************************
    Public Function StaticText_Get_Caption(ByRef Form As SAPbouiCOM.Form, ByVal StatictextUID As String) As String
        Dim objStatictext As SAPbouiCOM.StaticText
        ' The item must be a static text, or the assignment from Specific fails.
        objStatictext = Form.Items.Item(StatictextUID).Specific
        Return objStatictext.Caption
    End Function

#Region "Form Updating"
    ''' <summary>
    ''' Loads the XML template, points its form uid at the given form, and hands the result to
    ''' loadBatchActions. This lets one template update any open instance of a form.
    ''' </summary>
    Public Sub Form_Update_by_XML(ByVal XMLContent As String, ByVal Form As SAPbouiCOM.Form, Optional ByRef translations As MyHash = Nothing, Optional ByVal featuresListToKeep As String = Nothing)
        Dim XMLDoc As New XmlDocument
        XMLDoc.LoadXml(XMLContent)
        ' Only the first form node under Application/forms/action is retargeted. If that path is
        ' missing from the XML, SelectSingleNode returns Nothing and setting Value throws.
        XMLDoc.SelectSingleNode("Application/forms/action/form/@uid").Value = Form.UniqueID
        loadBatchActions(XMLDoc.InnerXml, translations, featuresListToKeep)
    End Sub
#End Region

    '********************************************************************************
    '   Form_Start_Please_Wait_Message
    '
    '********************************************************************************
    Public Sub Form_Start_Please_Wait_Message(ByRef Form As SAPbouiCOM.Form, Optional ByVal Message As String = Nothing)
        Dim objItem As SAPbouiCOM.Item
        Try
            ' The form must contain an item named "lblPlsWait". If the message is Nothing, the
            ' label keeps its current caption.
            objItem = Form.Items.Item("lblPlsWait")
            If Message IsNot Nothing Then
                CType(objItem.Specific, SAPbouiCOM.StaticText).Caption = Message
            End If
            objItem.Visible = True
        Finally
            ' The freeze sits in Finally, so the form is frozen even when the label lookup throws.
            ' The matching Stop call is therefore needed in every case.
            Form.Freeze(True)
        End Try
    End Sub

    '********************************************************************************
    '   Form_Stop_Please_Wait_Message
    '
    '********************************************************************************
    Public Sub Form_Stop_Please_Wait_Message(ByRef Form As SAPbouiCOM.Form, Optional ByVal Message As String = Nothing)
        Dim objItem As SAPbouiCOM.Item
        Try
            ' Mirrors the Start call: it hides the same label and optionally sets its final
            ' caption.
            objItem = Form.Items.Item("lblPlsWait")
            If Message IsNot Nothing Then
                CType(objItem.Specific, SAPbouiCOM.StaticText).Caption = Message
            End If
            objItem.Visible = False
        Finally
            ' The unfreeze sits in Finally, so it runs even when "lblPlsWait" is missing, which
            ' balances the freeze made by the Start call.
            Form.Freeze(False)
        End Try
    End Sub

    '********************************************************************************
    '
    '   Menus
    '
    '********************************************************************************

    '********************************************************************************
    '   Menus_Set_Image
    '
    '********************************************************************************
    Public Sub Menus_Set_Image(ByVal menuUID As String, ByVal bitMap As Drawing.Bitmap, ByVal imageFileName As String)
        ' The bitmap is written to StartupPath\<culture name>\images\<imageFileName>.bmp. The
        ' menu's Image is then set to that path, so the file must stay on disk.
        Dim dir As String = System.Windows.Forms.Application.StartupPath
        dir = System.IO.Path.Combine(dir, My.Resources.Culture.Name)
        dir = System.IO.Path.Combine(dir, "images")
        ' Creates folders action when does not exists. יוצר באופן אוטומטי את התיקיה או התיקיות, במידה והם לא קיימות
        System.IO.Directory.CreateDirectory(dir)
        Dim bmpPath As String = System.IO.Path.Combine(dir, imageFileName & ".bmp")

        bitMap.Save(bmpPath)

        ' The menu must already exist, or Menus.Item throws after the file has been written.
        app.Menus.Item(menuUID).Image = bmpPath
    End Sub

    '********************************************************************************
    '   Menus_Xxx
    '
    '********************************************************************************
#Region "Menus Loading & Removing"
    ''' <summary>
    ''' Menus use the same batch loader as forms, with the same translation table and feature
    ''' filter.
    ''' </summary>
    Public Sub Menus_Load(ByVal XMLContent As String, Optional ByRef translations As MyHash = Nothing, Optional ByVal featuresListToKeep As String = Nothing)
        loadBatchActions(XMLContent, translations, featuresListToKeep)
    End Sub

    Public Sub Menus_Remove(ByVal XMLContent As String, Optional ByVal featuresListToKeep As String = Nothing)
        Dim batchXMLDoc As New XmlDocument
        Dim batchXMLDocRoot As XmlNode
        Dim menuNode As XmlNode
        Dim menuUID As String
        batchXMLDoc.LoadXml(XMLContent)
        Dim featuresList() As String = Nothing

        ' A null or "*" list leaves featuresList as Nothing, which is what removeFeaturesFromXML
        ' receives in that case. Any other value is split on commas without trimming: "A,B" gives
        ' {"A","B"}, while "A, B" gives {"A"," B"}.
        If featuresListToKeep IsNot Nothing AndAlso featuresListToKeep <> "*" Then featuresList = featuresListToKeep.Split(","c)
        batchXMLDocRoot = batchXMLDoc.DocumentElement
        ' The XML is filtered before removal, so only the menus that are still in the filtered
        ' document are removed.
        Main.removeFeaturesFromXML(batchXMLDoc, batchXMLDocRoot, featuresList)

        ' Every child of action must carry a UniqueID attribute. A missing one throws outside the
        ' Try and stops the loop.
        For Each menuNode In batchXMLDoc.SelectNodes("/Application/Menus/action/*")
            menuUID = menuNode.Attributes("UniqueID").Value
            Try
                ' Removal errors are swallowed, so a menu that is already gone does not stop the
                ' rest of the list from being removed.
                B1.app.Menus.RemoveEx(menuUID)
            Catch
            End Try
        Next
    End Sub
#End Region

    '********************************************************************************
    '   MsgInfo
    '
    '********************************************************************************
    Public Sub MsgInfo(ByVal Message As String, ByVal ParamArray Arguments() As Object)
        Dim Header As String = Nothing
        ' When messageBoxHeader is set, it appears above the text with a separator line.
        If messageBoxHeader IsNot Nothing Then Header = messageBoxHeader & vbCrLf & "~~~~~~~~~~~~~~~~" & vbCrLf
        ' String.Format always runs here, even with no arguments, so any literal braces in Message
        ' must be doubled.
        Message = Header & String.Format(Message, Arguments)
        B1.app.MessageBox(Message, 1, My.Resources.sContinue)
    End Sub

    '********************************************************************************
    '   Msg
    '
    '********************************************************************************
    Public Sub Msg(ByVal Message As String, ByVal ParamArray Arguments() As Object)
        Dim bReportError As Boolean = False

        Dim Header As String = Nothing
        If messageBoxHeader IsNot Nothing Then Header = messageBoxHeader & vbCrLf & "~~~~~~~~~~~~~~~~" & vbCrLf
        ' Unlike MsgInfo, formatting happens only when arguments are given, so a message with
        ' braces and no arguments is shown as written.
        Dim strMsg As String = Message
        If Arguments.Length > 0 Then
            strMsg = String.Format(strMsg, Arguments)
        End If
        Message = Header & strMsg
        ' messageBoxErrorFooter is always appended after the message, whether or not it is set.
        Message = Message & vbCrLf & messageBoxErrorFooter
        Dim iHandleError As Integer = 0
        If bReportError Then
            Message = Message & vbCrLf & My.Resources.sPleaseReportIfSoftwareError
            iHandleError = B1.app.MessageBox(Message, 1, My.Resources.sContinue, My.Resources.sReportErrorAndContinue)
        Else
            iHandleError = B1.app.MessageBox(Message, 1, My.Resources.sContinue)
        End If
        If iHandleError = 2 Then
            Dim sPostData As String = String.Format("message={0}&comp_name={1}&comp_user={2}&comp_db={3}&date={4:yyyyMMddhhmmss}&" & _
                       "server={5}&computer={6}&user={7}&app={8}&last5sql={9}&blank=blank", _
                       strMsg, _
                       B1.app.Company.Name, _
                       B1.app.Company.UserName, _
                       B1.app.Company.DatabaseName, _
                       Now, _
                       B1.app.Company.ServerName, _
                       System.Windows.Forms.SystemInformation.ComputerName, _
                       System.Windows.Forms.SystemInformation.UserName, _
                       applicationName, _
                       Last5SQLQueries)
            Dim Response As String = Main.HTTP_POST("http://www.errorreports.example/sap-error-report/", sPostData)
        End If
    End Sub

    '********************************************************************************
    '   Messages
    '
    '********************************************************************************
#Region "Messages"
    Public Function Prompt_Yes_No(ByVal Prompt As String, ByVal ParamArray Arguments() As Object) As Boolean
        ' The Arguments array is passed on as the ParamArray of Prompt_2_Buttons, so the
        ' placeholders are filled just as they would be by a direct call.
        Return Prompt_2_Buttons(Prompt, My.Resources.sYes, My.Resources.sNo, Arguments)
    End Function

    Public Function Prompt_2_Buttons(ByVal Prompt As String, ByVal button1Text As String, ByVal button2Text As String, ByVal ParamArray Arguments() As Object) As Boolean
        Dim Header As String = Nothing
        If messageBoxHeader IsNot Nothing Then Header = messageBoxHeader & vbCrLf & "~~~~~~~~~~~~~~~~" & vbCrLf
        ' String.Format always runs, so literal braces in Prompt must be doubled.
        Prompt = Header & String.Format(Prompt, Arguments)
        Dim button As Integer = B1.app.MessageBox(Prompt, 1, button1Text, button2Text)
        ' Only the first button counts as True. The second button, or any other return value,
        ' gives False.
        If button = 1 Then Return True
        Return False
    End Function
#End Region

    '********************************************************************************
    '   StatusBarMessage
    '
    '********************************************************************************
    Public Sub StatusBarMessage(ByVal Message As String, ByVal Type As SAPbouiCOM.BoStatusBarMessageType, ByVal TimeToShow As SAPbouiCOM.BoMessageTime, ByVal ParamArray Arguments() As Object)
        ' Always formatted, so braces in Message must be doubled even when no arguments are
        ' passed.
        Message = String.Format(Message, Arguments)
        B1.app.StatusBar.SetText(Message, TimeToShow, Type)
    End Sub

    '********************************************************************************
    '   Format_Price
    '
    '********************************************************************************
    Public Function Format_Price(ByVal Price As Double, ByVal Currency As String) As String
        ' The price comes before the currency, with at least two integer digits and exactly two
        ' decimals, using the current culture's decimal separator. For example, (5.5, "USD") gives
        ' "05.50 USD" and (1234.567, "USD") gives "1234.57 USD".
        Return String.Format("{1:00.00} {0}", Currency, Price)
    End Function

    '********************************************************************************
    '   Dialog_Save_File
    '
    '********************************************************************************
    Public Function Dialog_Save_File(Optional ByVal InitialDirectory As String = Nothing) As String
        Dim FileName As String = Nothing
        ' A minimized, topmost helper form is shown while the dialog is open and closed
        ' afterwards.
        Dim frm As New System.Windows.Forms.Form
        Dim sfd As System.Windows.Forms.SaveFileDialog
        frm.WindowState = Windows.Forms.FormWindowState.Minimized
        frm.TopMost = True
        frm.Show()
        sfd = New System.Windows.Forms.SaveFileDialog
        Try
            ' AutoUpgradeEnabled is set through reflection, so the code also runs where the
            ' property does not exist. Any failure to set it is ignored.
            Dim pi As System.Reflection.PropertyInfo = sfd.GetType.GetProperty("AutoUpgradeEnabled")
            If pi IsNot Nothing Then
                pi.SetValue(sfd, False, Nothing)
            End If
        Catch ex As Exception
        End Try
        ' With no start folder given, the dialog opens in the folder last used by any of these
        ' dialogs.
        If InitialDirectory IsNot Nothing Then
            sfd.InitialDirectory = InitialDirectory
        Else
            sfd.InitialDirectory = LastOpenedDirectory
        End If

        Try
            ' Cancel leaves FileName as Nothing. Any exception is shown in a message box, and
            ' Nothing is returned as well.
            If sfd.ShowDialog = Windows.Forms.DialogResult.OK Then
                FileName = sfd.FileName
                ' Only a confirmed choice updates the shared folder, which is the directory of the
                ' chosen file.
                LastOpenedDirectory = System.IO.Path.GetDirectoryName(FileName)
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        frm.Close()
        Return FileName
    End Function

    '********************************************************************************
    '   Dialog_Open_File
    '
    '********************************************************************************
    Public Function Dialog_Open_File(Optional ByVal Filter As String = "כל הקבצים|*.*", Optional ByVal InitialDirectory As String = Nothing) As String
        Dim FileName As String = Nothing
        Dim frm As New System.Windows.Forms.Form
        Dim ofd As System.Windows.Forms.OpenFileDialog
        frm.Text = "Select a file"
        frm.WindowState = Windows.Forms.FormWindowState.Minimized
        frm.TopMost = True
        frm.Show()
        ofd = New System.Windows.Forms.OpenFileDialog

        Try
            Dim pi As System.Reflection.PropertyInfo = ofd.GetType.GetProperty("AutoUpgradeEnabled")
            If pi IsNot Nothing Then
                pi.SetValue(ofd, False, Nothing)
            End If
        Catch ex As Exception
        End Try

        If InitialDirectory IsNot Nothing Then
            ofd.InitialDirectory = InitialDirectory
        Else
            ofd.InitialDirectory = LastOpenedDirectory
        End If

        ofd.Filter = Filter
        ' Only files that already exist can be confirmed. On cancel or on error, Nothing is
        ' returned.
        ofd.CheckFileExists = True
        Try
            If ofd.ShowDialog = Windows.Forms.DialogResult.OK Then
                FileName = ofd.FileName
                LastOpenedDirectory = System.IO.Path.GetDirectoryName(FileName)
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        frm.Close()
        Return FileName
    End Function

    Public Function Dialog_Open_Files(Optional ByVal Filter As String = "ëì ñåâé ä÷áöéí|*.*", Optional ByVal InitialDirectory As String = Nothing) As String()
        Dim FileName As String = Nothing
        Dim frm As New System.Windows.Forms.Form
        Dim ofd As System.Windows.Forms.OpenFileDialog
        frm.Text = "Select some files"
        frm.WindowState = Windows.Forms.FormWindowState.Minimized
        frm.TopMost = True
        frm.Show()
        ofd = New System.Windows.Forms.OpenFileDialog

        Try
            Dim pi As System.Reflection.PropertyInfo = ofd.GetType.GetProperty("AutoUpgradeEnabled")
            If pi IsNot Nothing Then
                pi.SetValue(ofd, False, Nothing)
            End If
        Catch ex As Exception
        End Try

        If InitialDirectory IsNot Nothing Then
            ofd.InitialDirectory = InitialDirectory
        Else
            ofd.InitialDirectory = LastOpenedDirectory
        End If

        ' Several files can be chosen, and the shared folder is taken from FileName, which is the
        ' first selected file.
        ofd.Multiselect = True
        ofd.Filter = Filter
        ofd.CheckFileExists = True
        Try
            If ofd.ShowDialog = Windows.Forms.DialogResult.OK Then
                FileName = ofd.FileName
                LastOpenedDirectory = System.IO.Path.GetDirectoryName(FileName)
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        frm.Close()
        ' FileNames is returned rather than FileName, so a cancel gives an empty array instead of
        ' Nothing.
        Return ofd.FileNames
    End Function

    '********************************************************************************
    '   Dialog_Open_Directory
    '
    '********************************************************************************
    Public Function Dialog_Open_Directory() As String
        Dim DirectoryName As String = Nothing
        Dim frm As New System.Windows.Forms.Form
        Dim ofd As System.Windows.Forms.FolderBrowserDialog
        frm.Text = "Select a Folder"
        frm.WindowState = Windows.Forms.FormWindowState.Minimized
        frm.TopMost = True
        frm.Show()
        ofd = New System.Windows.Forms.FolderBrowserDialog
        ofd.ShowNewFolderButton = False
        ' Browsing starts at the Desktop with no "new folder" button.
        ofd.RootFolder = Environment.SpecialFolder.Desktop

        Try
            If ofd.ShowDialog = Windows.Forms.DialogResult.OK Then
                DirectoryName = ofd.SelectedPath
                ' The parent of the chosen folder is stored as the shared last directory, not the
                ' chosen folder itself.
                LastOpenedDirectory = System.IO.Path.GetDirectoryName(DirectoryName)
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        frm.Close()
        Return DirectoryName
    End Function

#Region "Desktop"

    ''' <summary>
    ''' With a bitmap, the image is saved as &lt;StartupPath&gt;/&lt;culture
    ''' name&gt;/images/&lt;Identifier&gt;.bmp and that path becomes the wallpaper. Without a
    ''' bitmap, Path stays "" and is assigned as it is.
    ''' </summary>
    Public Sub Wallpaper_Set(Optional ByVal BitMap As Drawing.Bitmap = Nothing, Optional ByVal Identifier As String = Nothing)
        Dim Path As String = ""
        If BitMap IsNot Nothing Then
            Dim Dir As String = System.Windows.Forms.Application.StartupPath & "/" & My.Resources.Culture.Name & "/images"
            ' Creates folders action when does not exists. יוצר באופן אוטומטי את התיקיה או התיקיות, במידה והם לא קיימות
            System.IO.Directory.CreateDirectory(Dir)
            Path = String.Format(Dir + "/{0}.bmp", Identifier)
            BitMap.Save(Path)
        End If
        B1.app.Desktop.WallPaper = Path
    End Sub

#End Region

    '********************************************************************************
    '   Item_Get_Content
    '
    '********************************************************************************
    Public Function Item_Get_Content(ByVal Form As SAPbouiCOM.Form, ByVal ItemUID As String) As String
        ' The item's Specific type decides how the text is read: an edit text gives its value, a
        ' combo box gives the selected value's description, and a static text gives its caption.
        ' Any other item type throws.
        If TypeOf Form.Items.Item(ItemUID).Specific Is SAPbouiCOM.EditText Then
            Return Edittext_Get_Value(Form, ItemUID)
        ElseIf TypeOf Form.Items.Item(ItemUID).Specific Is SAPbouiCOM.ComboBox Then
            Return Combo_Get_Selected_Description(Form, ItemUID)
        ElseIf TypeOf Form.Items.Item(ItemUID).Specific Is SAPbouiCOM.StaticText Then
            Return StaticText_Get_Caption(Form, ItemUID)
        End If
        Throw New Exception("Item type not supported")
    End Function

    '********************************************************************************
    '   Item_Get_Mirror_Left
    '
    '********************************************************************************
    Public Function Item_Get_Mirror_Left(ByVal FormWidth As Integer, ByVal ItemLeft As Integer, ByVal ItemWidth As Integer) As Integer
        ' Returns the left position that places the item at the same distance from the right edge
        ' as it now is from the left edge. For example, a form 500 wide with an item at left 20
        ' and width 100 gives 500 - 20 - 100 = 380.
        Return FormWidth - ItemLeft - ItemWidth
    End Function

    '********************************************************************************
    '   Grid_Set_Columns_Properties
    '
    '********************************************************************************
    Public Sub Grid_Set_Columns_Properties(ByRef Grid As SAPbouiCOM.Grid, ByVal RightJustified As Boolean, ByVal Editable As Boolean)
        Dim ColumnsCount As Integer
        ColumnsCount = Grid.Columns.Count
        ' The same settings are applied to every column. An empty grid leaves the loop with no
        ' work.
        For i As Integer = 0 To ColumnsCount - 1
            Grid.Columns.Item(i).RightJustified = RightJustified
            Grid.Columns.Item(i).Editable = Editable
        Next
    End Sub

    '********************************************************************************
    '   Grid_Set_Columns_Properties
    '
    '********************************************************************************
    Public Sub Grid_Set_Columns_Properties(ByRef Grid As SAPbouiCOM.Grid, ByVal RightJustified As Boolean, ByVal Editable As Boolean, ByVal Sortable As Boolean)
        Dim ColumnsCount As Integer
        ColumnsCount = Grid.Columns.Count
        ' As in the overload above, with title sorting also switched on or off for each column.
        For i As Integer = 0 To ColumnsCount - 1
            Grid.Columns.Item(i).RightJustified = RightJustified
            Grid.Columns.Item(i).Editable = Editable
            Grid.Columns.Item(i).TitleObject.Sortable = Sortable
        Next
    End Sub

    Public Sub Grid_Set_Columns_Properties(ByRef Grid As SAPbouiCOM.Grid, ByVal RightJustified As Boolean)
        Dim ColumnsCount As Integer
        ColumnsCount = Grid.Columns.Count
        ' Only the justification is changed. Editability and sorting are left as they are.
        For i As Integer = 0 To ColumnsCount - 1
            Grid.Columns.Item(i).RightJustified = RightJustified
        Next
    End Sub

    ''' <summary>
    ''' Rows must hold data table indexes in ascending order with no duplicates. Each removal shifts
    ''' later rows up by one, and the counter c corrects for this.
    ''' </summary>
    Public Sub Grid_RemoveRows(ByRef Grid As SAPbouiCOM.Grid, ByRef Rows As ArrayList)
        Dim c As Integer = 0
        For Each i As Integer In Rows
            ' For example, Rows {2,5,7} removes index 2, then 5-1=4 (the row that was 5), then
            ' 7-2=5 (the row that was 7). Unsorted or repeated indexes would remove the wrong
            ' rows.
            Grid.DataTable.Rows.Remove(i - c)
            c += 1
        Next
        Try
            ' Renumbers the "#" column from 1 after the removals. If the data table has no such
            ' column, the error is swallowed and the rows stay removed.
            For i As Integer = 0 To Grid.Rows.Count - 1
                Grid.DataTable.SetValue("#", i, i + 1)
            Next
        Catch ex As Exception
        End Try
    End Sub

End Module
