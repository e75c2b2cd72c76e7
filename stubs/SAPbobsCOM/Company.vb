' Stand-in (test double) for SAP Business One's DI API (SAPbobsCOM): the Company object, i.e. the
' connection to a company database (settings, Connect with its error codes, single sign-on through
' the login context, transactions) and the factory of business objects.
Imports SqlServerStandIn

Namespace SAPbobsCOM

    Public Class Company
        ' Error codes of Connect and SetSboLoginContext. -8023 is the DI API's code for a bad user
        ' name or password (AuthenticateUserResultsEnum.aturBadUserOrPassword in the SDK help); the
        ' SDK help at hand lists no codes for an unknown company database or a rejected login
        ' context, so -111 and -132 were picked here.
        Friend Const ErrBadUser As Integer = -8023
        Friend Const ErrNoCompanyDB As Integer = -111
        Friend Const ErrLoginContext As Integer = -132

        Private _connected As Boolean
        Private _cookie As String
        Private _lastErrorCode As Integer
        Private _lastErrorDescription As String = ""
        Private _newObjectKey As String = ""
        Private _userSignature As Integer
        Private _userTables As UserTables

        Public Property Server As String = ""
        Public Property CompanyDB As String = ""
        Public Property UserName As String = ""
        Public Property Password As String = ""
        Public Property DbUserName As String = ""
        Public Property DbPassword As String = ""
        Public Property UseTrusted As Boolean
        Public Property DbServerType As BoDataServerTypes = BoDataServerTypes.dst_MSSQL2019
        Public Property LicenseServer As String = ""

        Public ReadOnly Property Connected As Boolean
            Get
                Return _connected
            End Get
        End Property

        ''' <summary>The version of the DI API, as the SDK reports it (10.0 here).</summary>
        Public ReadOnly Property Version As Integer
            Get
                Return 1000190
            End Get
        End Property

        ''' <summary>
        ''' The connected user's internal key (OUSR.USERID); 0 when not connected.
        ''' </summary>
        Public ReadOnly Property UserSignature As Integer
            Get
                Return _userSignature
            End Get
        End Property

        ''' <summary>
        ''' Returns 0 and connects when CompanyDB and UserName name the stand-in's company database and
        ''' user (SBO_COMPANYDB; a user of OUSR named by SBO_USER; case-insensitive); otherwise returns the error code, which
        ''' GetLastErrorCode and GetLastErrorDescription then report.
        ''' </summary>
        Public Function Connect() As Integer
            If _connected Then Return ClearError()
            If Not String.Equals(If(CompanyDB, ""), Settings.CompanyDB, StringComparison.OrdinalIgnoreCase) Then
                Return SetError(ErrNoCompanyDB, String.Format("Connection to the company database failed: company database '{0}' does not exist on server '{1}'", CompanyDB, Server))
            End If
            Dim userId As Object = Nothing
            If String.Equals(If(UserName, ""), Settings.UserName, StringComparison.OrdinalIgnoreCase) Then
                userId = Db.Scalar(Me, "Select USERID From OUSR Where USER_CODE = @user", "@user", UserName)
            End If
            If userId Is Nothing Then
                Return SetError(ErrBadUser, "The username and the password do not match, or the username does not exist.")
            End If
            _connected = True
            _userSignature = CInt(userId)
            Return ClearError()
        End Function

        Public Sub Disconnect()
            If InTransaction Then Engine.Instance.Rollback(Me)
            _connected = False
            _userSignature = 0
        End Sub

        Public Function GetLastErrorCode() As Integer
            Return _lastErrorCode
        End Function

        Public Function GetLastErrorDescription() As String
            Return _lastErrorDescription
        End Function

        Public Sub GetLastError(ByRef errCode As Integer, ByRef errMsg As String)
            errCode = _lastErrorCode
            errMsg = _lastErrorDescription
        End Sub

        ''' <summary>A fresh random token for single sign-on; the UI's Company.GetConnectionContext takes it.</summary>
        Public Function GetContextCookie() As String
            _cookie = Guid.NewGuid().ToString("N")
            Return _cookie
        End Function

        ''' <summary>
        ''' Takes the UI's connection context "cookie;server;companyDB;userName". When the cookie is the
        ''' one this company handed out last, sets Server, CompanyDB and UserName and returns 0; Connect
        ''' then logs on as that user.
        ''' </summary>
        Public Function SetSboLoginContext(strContext As String) As Integer
            Dim parts = If(strContext, "").Split(";"c)
            If _cookie Is Nothing OrElse parts.Length <> 4 OrElse parts(0) <> _cookie Then
                Return SetError(ErrLoginContext, "Invalid login context: it was not made from this company's context cookie")
            End If
            Server = parts(1)
            CompanyDB = parts(2)
            UserName = parts(3)
            Return ClearError()
        End Function

        Public ReadOnly Property InTransaction As Boolean
            Get
                Return Engine.Instance.TransactionDepth(Me) > 0
            End Get
        End Property

        Public Sub StartTransaction()
            Engine.Instance.BeginTransaction(Me)
        End Sub

        Public Sub EndTransaction(endType As BoWfTransOpt)
            If endType = BoWfTransOpt.wf_Commit Then Engine.Instance.Commit(Me) Else Engine.Instance.Rollback(Me)
        End Sub

        ''' <summary>A new business object of the given type, as the SDK's GetBusinessObject.</summary>
        Public Function GetBusinessObject([Object] As BoObjectTypes) As Object
            Select Case [Object]
                Case BoObjectTypes.BoRecordset : Return New Recordset(Me)
                Case BoObjectTypes.BoBridge : Return New SBObob(Me)
                Case BoObjectTypes.oItems : Return New Items(Me)
                Case BoObjectTypes.oBusinessPartners : Return New BusinessPartners(Me)
                Case BoObjectTypes.oContacts : Return New Contacts(Me)
                Case BoObjectTypes.oPriceLists : Return New PriceLists(Me)
                Case BoObjectTypes.oSpecialPrices : Return New SpecialPrices(Me)
                Case BoObjectTypes.oAlternateCatNum : Return New AlternateCatNum(Me)
                Case BoObjectTypes.oWarehouses : Return New Warehouses(Me)
                Case BoObjectTypes.oChartOfAccounts : Return New ChartOfAccounts(Me)
                Case BoObjectTypes.oBankPages : Return New BankPages(Me)
                Case BoObjectTypes.oUsers : Return New Users(Me)
                Case BoObjectTypes.oStockTransfer : Return New StockTransfer(Me)
                Case BoObjectTypes.oInvoices, BoObjectTypes.oCreditNotes, BoObjectTypes.oDeliveryNotes,
                     BoObjectTypes.oReturns, BoObjectTypes.oOrders, BoObjectTypes.oPurchaseInvoices,
                     BoObjectTypes.oPurchaseCreditNotes, BoObjectTypes.oPurchaseDeliveryNotes,
                     BoObjectTypes.oPurchaseReturns, BoObjectTypes.oPurchaseOrders, BoObjectTypes.oQuotations,
                     BoObjectTypes.oInventoryGenEntry, BoObjectTypes.oInventoryGenExit, BoObjectTypes.oDrafts
                    Return New Documents(Me, [Object])
                Case BoObjectTypes.oUserObjectsMD : Return New UserObjectsMD(Me)
                Case BoObjectTypes.oUserTables : Return New UserTablesMD(Me)
                Case BoObjectTypes.oUserFields : Return New UserFieldsMD(Me)
                Case BoObjectTypes.oUserPermissionTree : Return New UserPermissionTree(Me)
                Case Else
                    Throw New NotSupportedException(String.Format("stand-in: business object type {0} is not supported", CInt([Object])))
            End Select
        End Function

        ''' <summary>
        ''' A new business object from the Index-th BOM/BO element of a DI XML file, as GetAsXML writes it:
        ''' AdmInfo/Object gives its type, then one element per table with row elements. The object takes
        ''' its values from the BO element through its Friend ReadXml.
        ''' </summary>
        Public Function GetBusinessObjectFromXML(FileName As String, Index As Integer) As Object
            Dim bo = Xml.Linq.XDocument.Load(FileName).Root.Elements("BO").ElementAt(Index)
            Dim result = GetBusinessObject(CType(CInt(bo.Element("AdmInfo").Element("Object").Value), BoObjectTypes))
            result.GetType().GetMethod("ReadXml", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(result, {bo})
            Return result
        End Function

        ''' <summary>The key of the object the last successful Add created.</summary>
        Public Function GetNewObjectKey() As String
            Return _newObjectKey
        End Function

        Public Function GetCompanyService() As CompanyService
            Return New CompanyService(Me)
        End Function

        Public ReadOnly Property UserTables As UserTables
            Get
                If _userTables Is Nothing Then _userTables = New UserTables(Me)
                Return _userTables
            End Get
        End Property

        ''' <summary>Records an error for GetLastErrorCode/GetLastErrorDescription and returns its code.</summary>
        Friend Function SetError(code As Integer, description As String) As Integer
            _lastErrorCode = code
            _lastErrorDescription = description
            Return code
        End Function

        Friend Function ClearError() As Integer
            Return SetError(0, "")
        End Function

        Friend Sub SetNewObjectKey(key As String)
            _newObjectKey = key
        End Sub
    End Class

End Namespace
