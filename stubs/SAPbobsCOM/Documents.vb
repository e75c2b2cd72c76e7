' Stand-in (test double) for SAP Business One's DI API (SAPbobsCOM): documents and postings
' (Documents with Document_Lines for orders, invoices, drafts, ...; StockTransfer with its lines;
' BankPages; ChartOfAccounts). Properties and lines hold values in memory; reading and writing the
' company database comes later.
Namespace SAPbobsCOM

    ''' <summary>A marketing document; which one (order, invoice, draft, ...) is given by ObjectType.</summary>
    Public Class Documents
        Friend ReadOnly Owner As Company
        ''' <summary>The type it was made for by Company.GetBusinessObject (oOrders, oDrafts, ...).</summary>
        Friend ReadOnly ObjectType As BoObjectTypes

        Friend Sub New(owner As Company, objectType As BoObjectTypes)
            Me.Owner = owner
            Me.ObjectType = objectType
            DocObjectCode = objectType
        End Sub

        Public Property CardCode As String = ""
        Public Property CardName As String = ""
        Public Property DocNum As Integer
        Public Property DocType As BoDocumentTypes = BoDocumentTypes.dDocument_Items
        ''' <summary>For a draft, the type of document it will become.</summary>
        Public Property DocObjectCode As BoObjectTypes
        Public Property DocDate As Date = EmptyDate
        Public Property DocDueDate As Date = EmptyDate
        Public Property TaxDate As Date = EmptyDate
        Public Property JournalMemo As String = ""
        Public Property Comments As String = ""
        Public Property NumAtCard As String = ""
        Public Property FederalTaxID As String = ""
        Public Property SalesPersonCode As Integer = -1
        Public Property VatPercent As Double
        Public Property DiscountPercent As Double
        Public Property DocTotal As Double
        Public ReadOnly Property DocumentStatus As BoStatus = BoStatus.bost_Open
        Public ReadOnly Property Lines As New Document_Lines()
        Public ReadOnly Property UserFields As New UserFields()

        Public Function GetByKey(DocEntry As Integer) As Boolean
            Throw Later("Documents.GetByKey (documents read from the company database)")
        End Function

        Public Function Add() As Integer
            Throw Later("Documents.Add (documents written to the company database)")
        End Function

        Public Function Update() As Integer
            Throw Later("Documents.Update (documents written to the company database)")
        End Function

        Public Function Close() As Integer
            Throw Later("Documents.Close (documents closed in the company database)")
        End Function

        Public Function Remove() As Integer
            Throw Later("Documents.Remove (documents removed from the company database)")
        End Function

        Public Function SaveDraftToDocument() As Integer
            Throw Later("Documents.SaveDraftToDocument (drafts turned into documents)")
        End Function
    End Class

    Public Class Document_Lines
        Private _userFields As New UserFields()
        Private ReadOnly _lines As LineSet

        Friend Sub New()
            _lines = New LineSet(Me)
        End Sub

        Public Property LineType As BoDocLineType = BoDocLineType.dlt_Regular
        Public Property ItemCode As String = ""
        Public Property ItemDescription As String = ""
        Public Property Quantity As Double
        Public Property Price As Double
        Public Property UnitPrice As Double
        Public Property DiscountPercent As Double
        Public Property WarehouseCode As String = ""
        Public Property FreeText As String = ""
        Public Property SerialNum As String = ""
        Public Property SalesPersonCode As Integer = -1
        Public Property BaseType As Integer = -1
        Public Property BaseEntry As Integer
        Public Property BaseLine As Integer
        Public Property LineStatus As BoStatus = BoStatus.bost_Open

        Public ReadOnly Property UserFields As UserFields
            Get
                Return _userFields
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _lines.Count
            End Get
        End Property

        Public Sub SetCurrentLine(LineNum As Integer)
            _lines.SetCurrentLine(LineNum)
        End Sub

        Public Sub Add()
            _lines.Add()
        End Sub
    End Class

    ''' <summary>An inventory transfer between warehouses (OWTR).</summary>
    Public Class StockTransfer
        Friend ReadOnly Owner As Company

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public Property DocNum As Integer
        Public Property CardCode As String = ""
        Public Property FromWarehouse As String = ""
        Public Property DocDate As Date = EmptyDate
        Public Property Comments As String = ""
        Public ReadOnly Property Lines As New StockTransfer_Lines()

        Public Function GetByKey(DocEntry As Integer) As Boolean
            Throw Later("StockTransfer.GetByKey (transfers read from OWTR)")
        End Function

        Public Function Add() As Integer
            Throw Later("StockTransfer.Add (transfers written to OWTR)")
        End Function
    End Class

    Public Class StockTransfer_Lines
        Private ReadOnly _lines As LineSet

        Friend Sub New()
            _lines = New LineSet(Me)
        End Sub

        Public Property ItemCode As String = ""
        Public Property WarehouseCode As String = ""
        Public Property Quantity As Double
        Public Property Price As Double

        Public ReadOnly Property Count As Integer
            Get
                Return _lines.Count
            End Get
        End Property

        Public Sub SetCurrentLine(LineNum As Integer)
            _lines.SetCurrentLine(LineNum)
        End Sub

        Public Sub Add()
            _lines.Add()
        End Sub
    End Class

    ''' <summary>A line of a bank statement (OBNK).</summary>
    Public Class BankPages
        Friend ReadOnly Owner As Company

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public Property AccountCode As String = ""
        Public Property Reference As String = ""
        Public Property DueDate As Date = EmptyDate
        Public Property Memo As String = ""
        Public Property DebitAmount As Double
        Public Property CreditAmount As Double

        Public Function Add() As Integer
            Throw Later("BankPages.Add (bank statement lines written to OBNK)")
        End Function
    End Class

    ''' <summary>A G/L account (OACT).</summary>
    Public Class ChartOfAccounts
        Friend ReadOnly Owner As Company

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public Property Code As String = ""
        Public Property Name As String = ""
        Public Property AcctCurrency As String = ""
        Public Property FatherAccountKey As String = ""
        Public Property ActiveAccount As BoYesNoEnum = BoYesNoEnum.tYES
        Public Property TaxExemptAccount As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property AccountType As BoAccountTypes = BoAccountTypes.at_Other

        Public Function GetByKey(Code As String) As Boolean
            Throw Later("ChartOfAccounts.GetByKey (accounts read from OACT)")
        End Function

        Public Function Add() As Integer
            Throw Later("ChartOfAccounts.Add (accounts written to OACT)")
        End Function

        Public Function Update() As Integer
            Throw Later("ChartOfAccounts.Update (accounts written to OACT)")
        End Function

        Public Function Remove() As Integer
            Throw Later("ChartOfAccounts.Remove (accounts removed from OACT)")
        End Function
    End Class

End Namespace
