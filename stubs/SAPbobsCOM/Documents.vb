' Stand-in (test double) for SAP Business One's DI API (SAPbobsCOM): documents and postings on the
' company database (Documents with Document_Lines for orders, invoices, drafts, ...: header on OXXX,
' lines on XXX1; StockTransfer on OWTR/WTR1; BankPages on OBNK; ChartOfAccounts on OACT).
Imports SqlServerStandIn

Namespace SAPbobsCOM

    ''' <summary>What the document objects share: their tables, their numbering and their transactions (not part of the SDK).</summary>
    Friend Module Store
        ''' <summary>The table stem of each object type: header "O" &amp; stem, lines stem &amp; "1".</summary>
        Private ReadOnly Stems As New Dictionary(Of Integer, String) From {
            {13, "INV"}, {14, "RIN"}, {15, "DLN"}, {16, "RDN"}, {17, "RDR"}, {18, "PCH"}, {19, "RPC"}, {20, "PDN"},
            {21, "RPD"}, {22, "POR"}, {23, "QUT"}, {59, "IGN"}, {60, "IGE"}, {67, "WTR"}, {112, "DRF"}}

        Friend Function HeaderTable(type As Integer) As String
            Return "O" & Stems(type)
        End Function

        Friend Function LineTable(type As Integer) As String
            Return Stems(type) & "1"
        End Function

        ''' <summary>
        ''' The next DocEntry (ONNM.AutoKey of the object) and DocNum (NNM1.NextNumber of its default
        ''' series), both then advanced. An object numbered for the first time gets its ONNM and NNM1
        ''' rows, starting after the keys its table already holds.
        ''' </summary>
        Friend Function NextKeys(company As Company, type As Integer) As Integer()
            Dim code = CStr(type), table = "[" & HeaderTable(type) & "]"
            Db.Run(company, "Insert Into ONNM (ObjectCode, AutoKey, DfltSeries) Select @o, (Select IsNull(Max(DocEntry), 0) + 1 From " & table & "), 1 " &
                "Where Not Exists (Select 1 From ONNM Where ObjectCode = @o); Insert Into NNM1 (ObjectCode, Series, NextNumber) " &
                "Select @o, DfltSeries, (Select IsNull(Max(DocNum), 0) + 1 From " & table & ") From ONNM T0 Where ObjectCode = @o " &
                "and Not Exists (Select 1 From NNM1 Where ObjectCode = @o and Series = T0.DfltSeries)", "@o", code)
            Dim keys = Db.Rows(company, "Select T0.AutoKey, T1.NextNumber From ONNM T0 Inner Join NNM1 T1 on T1.ObjectCode = T0.ObjectCode " &
                "and T1.Series = T0.DfltSeries Where T0.ObjectCode = @o", "@o", code).Rows(0)
            Db.Run(company, "Update ONNM Set AutoKey = AutoKey + 1 Where ObjectCode = @o; Update NNM1 Set NextNumber = NextNumber + 1 " &
                "Where ObjectCode = @o and Series = (Select DfltSeries From ONNM Where ObjectCode = @o)", "@o", code)
            Return {CInt(keys(0)), CInt(keys(1))}
        End Function
    End Module

    ''' <summary>A marketing document; which one (order, invoice, draft, ...) is given by ObjectType.</summary>
    Public Class Documents
        Private Shared ReadOnly HeaderColumns As String() = {"DocEntry", "DocEntry", "DocNum", "DocNum", "DocObjectCode", "ObjType",
            "DocType", "DocType", "DocumentStatus", "DocStatus", "CardCode", "CardCode", "CardName", "CardName", "DocDate", "DocDate",
            "DocDueDate", "DocDueDate", "TaxDate", "TaxDate", "JournalMemo", "JrnlMemo", "Comments", "Comments", "NumAtCard", "NumAtCard",
            "FederalTaxID", "LicTradNum", "SalesPersonCode", "SlpCode", "VatPercent", "VatPercent", "DiscountPercent", "DiscPrcnt", "DocTotal", "DocTotal",
            "DocCurrency", "DocCur"}
        Private Shared ReadOnly LineColumns As String() = {"DocEntry", "DocEntry", "LineNum", "LineNum", "VisualOrder", "VisOrder",
            "ItemCode", "ItemCode", "ItemDescription", "Dscription", "Quantity", "Quantity", "Price", "Price", "UnitPrice", "PriceBefDi",
            "DiscountPercent", "DiscPrcnt", "WarehouseCode", "WhsCode", "FreeText", "FreeTxt", "SerialNum", "SerialNum",
            "SalesPersonCode", "SlpCode", "BaseType", "BaseType", "BaseEntry", "BaseEntry", "BaseLine", "BaseLine", "LineStatus", "LineStatus"}
        Friend ReadOnly Owner As Company
        ''' <summary>The type it was made for by Company.GetBusinessObject (oOrders, oDrafts, ...).</summary>
        Friend ReadOnly ObjectType As BoObjectTypes
        Private ReadOnly _map, _lineMap As RowMap

        Friend Sub New(owner As Company, objectType As BoObjectTypes)
            Me.Owner = owner
            Me.ObjectType = objectType
            DocObjectCode = objectType
            _map = New RowMap(HeaderTable(objectType), {"DocEntry"}, HeaderColumns).WithCodes(GetType(BoDocumentTypes), "I", "S").WithCodes(GetType(BoStatus), "O", "C")
            _lineMap = New RowMap(LineTable(objectType), {"DocEntry", "LineNum"}, LineColumns).WithCodes(GetType(BoStatus), "O", "C")
        End Sub

        Public Property DocEntry As Integer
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
        ''' <summary>Left empty, Add sets it to the partner's currency (the local one for a partner in all currencies, "##").</summary>
        Public Property DocCurrency As String = ""
        Public Property FederalTaxID As String = ""
        Public Property SalesPersonCode As Integer = -1
        Public Property VatPercent As Double
        Public Property DiscountPercent As Double
        ''' <summary>Left 0, Add sets it to the sum of the lines less the document's discount.</summary>
        Public Property DocTotal As Double
        Public Property DocumentStatus As BoStatus = BoStatus.bost_Open
        Public ReadOnly Property Lines As New Document_Lines()
        Public ReadOnly Property UserFields As New UserFields()

        Public Function GetByKey(DocEntry As Integer) As Boolean
            Return Load(ObjectType, DocEntry)
        End Function

        ''' <summary>Reads the document with this DocEntry from the tables of the given type: its own, or the drafts'.</summary>
        Private Function Load(type As Integer, entry As Integer) As Boolean
            Dim header = Db.Rows(Owner, "Select * From [" & HeaderTable(type) & "] Where DocEntry = @e", "@e", entry)
            If header.Rows.Count = 0 Then Return False
            _map.Fill(Me, header.Columns, header.Rows(0))
            Lines.Load(Db.Rows(Owner, "Select * From [" & LineTable(type) & "] Where DocEntry = @e Order By VisOrder, LineNum", "@e", entry), _lineMap)
            If Lines.Count > 0 Then Lines.SetCurrentLine(0)
            Return True
        End Function

        ''' <summary>
        ''' Writes the document with new keys and its lines, skipping empty ones. A line based on another
        ''' document's line takes what the add-on left unset from that line and reduces its open quantity.
        ''' </summary>
        Public Function Add() As Integer
            Return Answer(Owner,
                Sub()
                    If ObjectType <> BoObjectTypes.oInventoryGenEntry AndAlso ObjectType <> BoObjectTypes.oInventoryGenExit AndAlso
                        Not Has(Owner, "Select Count(*) From OCRD Where CardCode = @c", "@c", CardCode) Then Throw Invalid(String.Format("Invalid BP code '{0}'", CardCode))
                    If DocCurrency = "" Then DocCurrency = CStr(Db.Scalar(Owner, "Select Case When Currency = N'##' Then (Select MainCurncy From OADM) Else Currency End From OCRD Where CardCode = @c", "@c", CardCode))
                    Dim keys = NextKeys(Owner, ObjectType), count = 0
                    DocEntry = keys(0)
                    DocNum = keys(1)
                    DocumentStatus = BoStatus.bost_Open
                    For i = 0 To Lines.Count - 1
                        Lines.SetCurrentLine(i)
                        If Lines.ItemCode <> "" OrElse Lines.ItemDescription <> "" OrElse Lines.BaseType > 0 Then
                            WriteLine(count)
                            count += 1
                        End If
                    Next
                    If count = 0 Then Throw Invalid("A document needs at least one line")
                    ' In this stub, adding writes only the header and lines and draws down the
                    ' base lines' open quantities. No warehouse stock or journal entry changes,
                    ' unlike SAP Business One, where deliveries, invoices and goods receipts or
                    ' issues move stock and post journal entries.
                    _map.Insert(Owner, Me)
                    Settle(DocTotal = 0)
                    Owner.SetNewObjectKey(CStr(DocEntry))
                End Sub)
        End Function

        ''' <summary>Writes the current line as line lineNum: a new line of the document, open for its whole quantity.</summary>
        Private Sub WriteLine(lineNum As Integer)
            If Lines.BaseType > 0 AndAlso ObjectType <> BoObjectTypes.oDrafts Then
                Dim baseLines = "[" & LineTable(Lines.BaseType) & "]", where = " Where DocEntry = @e and LineNum = @l"
                Dim base = Db.Rows(Owner, "Select OpenQty, LineStatus, ItemCode, Dscription, Price, PriceBefDi, DiscPrcnt, WhsCode From " & baseLines & where,
                    "@e", Lines.BaseEntry, "@l", Lines.BaseLine)
                If base.Rows.Count = 0 Then Throw Invalid("The base document line does not exist")
                Dim baseLine As New Document_Lines()
                _lineMap.Fill(baseLine, base.Columns, base.Rows(0))
                If baseLine.LineStatus = BoStatus.bost_Close Then Throw Invalid("The base document line is closed")
                If Lines.ItemCode = "" Then
                    Lines.ItemCode = baseLine.ItemCode
                    Lines.ItemDescription = baseLine.ItemDescription
                    Lines.WarehouseCode = baseLine.WarehouseCode
                End If
                If Lines.Price = 0 AndAlso Lines.UnitPrice = 0 Then
                    Lines.Price = baseLine.Price
                    Lines.UnitPrice = baseLine.UnitPrice
                    Lines.DiscountPercent = baseLine.DiscountPercent
                End If
                If Lines.Quantity = 0 Then Lines.Quantity = Convert.ToDouble(base.Rows(0)(0))
                Db.Run(Owner, "Update " & baseLines & " Set OpenQty = OpenQty - @q, LineStatus = Case When OpenQty - @q > 0 Then 'O' Else 'C' End" & where &
                    "; Update [" & HeaderTable(Lines.BaseType) & "] Set DocStatus = 'C' Where DocEntry = @e and Not Exists (Select 1 From " & baseLines &
                    " Where DocEntry = @e and LineStatus = 'O')", "@q", Lines.Quantity, "@e", Lines.BaseEntry, "@l", Lines.BaseLine)
            End If
            If Lines.UnitPrice = 0 Then Lines.UnitPrice = Lines.Price Else Lines.Price = Lines.UnitPrice * (1 - Lines.DiscountPercent / 100)
            Lines.DocEntry = DocEntry
            Lines.LineNum = lineNum
            Lines.VisualOrder = lineNum
            _lineMap.Insert(Owner, Lines)
            Db.Run(Owner, "Update [" & LineTable(ObjectType) & "] Set OpenQty = Quantity, LineStatus = 'O' Where DocEntry = @e and LineNum = @l", "@e", DocEntry, "@l", lineNum)
        End Sub

        ''' <summary>Sets the line totals, the document total (if asked) and closes the document when no line is open.</summary>
        Private Sub Settle(total As Boolean)
            Dim lines = "[" & LineTable(ObjectType) & "]"
            Db.Run(Owner, "Update " & lines & " Set LineTotal = Quantity * Price Where DocEntry = @e; Update [" & HeaderTable(ObjectType) & "] Set " &
                If(total, "DocTotal = (Select Sum(LineTotal) From " & lines & " Where DocEntry = @e) * (1 - DiscPrcnt / 100.0), ", "") &
                "DocStatus = Case When Exists (Select 1 From " & lines & " Where DocEntry = @e and LineStatus = 'O') Then DocStatus Else 'C' End Where DocEntry = @e",
                "@e", DocEntry)
        End Sub

        ''' <summary>Writes the read document back: header, changed lines (a quantity change moves the open quantity), new lines.</summary>
        Public Function Update() As Integer
            Return Answer(Owner,
                Sub()
                    If Not _map.Exists(Owner, DocEntry) Then Throw NotFound(_map)
                    Dim lines = "[" & LineTable(ObjectType) & "]"
                    Dim count = CInt(Db.Scalar(Owner, "Select IsNull(Max(LineNum), -1) + 1 From " & lines & " Where DocEntry = @e", "@e", DocEntry))
                    For i = 0 To Me.Lines.Count - 1
                        Me.Lines.SetCurrentLine(i)
                        If Me.Lines.LineNum >= 0 Then
                            Db.Run(Owner, "Update " & lines & " Set OpenQty = OpenQty + @q - Quantity Where DocEntry = @e and LineNum = @l",
                                "@q", Me.Lines.Quantity, "@e", DocEntry, "@l", Me.Lines.LineNum)
                            _lineMap.Update(Owner, Me.Lines)
                        ElseIf Me.Lines.ItemCode <> "" OrElse Me.Lines.ItemDescription <> "" OrElse Me.Lines.BaseType > 0 Then
                            WriteLine(count)
                            count += 1
                        End If
                    Next
                    _map.Update(Owner, Me)
                    Settle(True)
                End Sub)
        End Function

        ''' <summary>Closes the read document and all its lines.</summary>
        Public Function Close() As Integer
            Return Attempt(Owner,
                Sub()
                    If Not _map.Exists(Owner, DocEntry) Then Throw NotFound(_map)
                    Db.Run(Owner, "Update [" & LineTable(ObjectType) & "] Set LineStatus = 'C' Where DocEntry = @e", "@e", DocEntry)
                    DocumentStatus = BoStatus.bost_Close
                    Settle(False)
                End Sub)
        End Function

        ''' <summary>Removes the read document; only drafts can be removed.</summary>
        Public Function Remove() As Integer
            Return Attempt(Owner,
                Sub()
                    If ObjectType <> BoObjectTypes.oDrafts Then Throw Invalid("Only drafts can be removed; close or cancel the document")
                    If Not _map.Exists(Owner, DocEntry) Then Throw NotFound(_map)
                    Db.Run(Owner, "Delete From DRF1 Where DocEntry = @e; Delete From ODRF Where DocEntry = @e", "@e", DocEntry)
                End Sub)
        End Function

        ''' <summary>Adds the read draft as a document of its DocObjectCode (the draft stays).</summary>
        Public Function SaveDraftToDocument() As Integer
            Dim target As New Documents(Owner, DocObjectCode)
            If ObjectType = BoObjectTypes.oDrafts AndAlso target.Load(ObjectType, DocEntry) Then Return target.Add()
            Return Attempt(Owner, Sub() Throw NotFound(_map))
        End Function
    End Class

    Public Class Document_Lines
        Inherits MetadataLines
        Private _userFields As New UserFields()

        Friend Sub New()
            Start()
        End Sub

        Public Property DocEntry As Integer
        ''' <summary>-1 for a line not written yet.</summary>
        Public Property LineNum As Integer = -1
        Public Property VisualOrder As Integer
        Public Property LineType As BoDocLineType = BoDocLineType.dlt_Regular
        Public Property ItemCode As String = ""
        Public Property ItemDescription As String = ""
        Public Property Quantity As Double
        ''' <summary>The price after the line's discount.</summary>
        Public Property Price As Double
        ''' <summary>The price before the line's discount.</summary>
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

    End Class

    ''' <summary>An inventory transfer between warehouses (OWTR); GetByKey reads its header.</summary>
    Public Class StockTransfer
        Private Shared ReadOnly Map As New RowMap("OWTR", {"DocEntry"}, "DocEntry", "DocEntry", "DocNum", "DocNum", "CardCode", "CardCode",
            "FromWarehouse", "Filler", "DocDate", "DocDate", "Comments", "Comments")
        Private Shared ReadOnly LineMap As New RowMap("WTR1", {"DocEntry", "LineNum"}, "DocEntry", "DocEntry", "LineNum", "LineNum",
            "ItemCode", "ItemCode", "FromWarehouseCode", "FromWhsCod", "WarehouseCode", "WhsCode", "Quantity", "Quantity", "Price", "Price")
        Friend ReadOnly Owner As Company

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public Property DocEntry As Integer
        Public Property DocNum As Integer
        Public Property CardCode As String = ""
        Public Property FromWarehouse As String = ""
        Public Property DocDate As Date = EmptyDate
        Public Property Comments As String = ""
        Public ReadOnly Property Lines As New StockTransfer_Lines()

        Public Function GetByKey(DocEntry As Integer) As Boolean
            ' In this stub only the OWTR header is read, and Lines keep whatever they already
            ' held, unlike SAP Business One, whose GetByKey also fills Lines with the transfer's
            ' rows.
            Return Map.Load(Owner, Me, DocEntry)
        End Function

        ''' <summary>Writes the transfer with new keys; every warehouse named must exist.</summary>
        Public Function Add() As Integer
            Return Answer(Owner,
                Sub()
                    Dim keys = NextKeys(Owner, BoObjectTypes.oStockTransfer)
                    DocEntry = keys(0)
                    DocNum = keys(1)
                    For i = 0 To Lines.Count - 1
                        Lines.SetCurrentLine(i)
                        If Lines.FromWarehouseCode = "" Then Lines.FromWarehouseCode = FromWarehouse
                        For Each whs In {Lines.FromWarehouseCode, Lines.WarehouseCode}
                            If Not Has(Owner, "Select Count(*) From OWHS Where WhsCode = @w", "@w", whs) Then Throw Invalid(String.Format("Warehouse '{0}' does not exist", whs))
                        Next
                        Lines.DocEntry = DocEntry
                        Lines.LineNum = i
                        LineMap.Insert(Owner, Lines)
                    Next
                    ' In this stub warehouse stock is left unchanged, unlike SAP Business One,
                    ' where a transfer moves each line's quantity from the source warehouse to the
                    ' target one.
                    Map.Insert(Owner, Me)
                    Owner.SetNewObjectKey(CStr(DocEntry))
                End Sub)
        End Function
    End Class

    Public Class StockTransfer_Lines
        Inherits MetadataLines

        Friend Sub New()
            Start()
        End Sub

        Public Property DocEntry As Integer
        Public Property LineNum As Integer
        Public Property ItemCode As String = ""
        ''' <summary>Left empty, the transfer's FromWarehouse.</summary>
        Public Property FromWarehouseCode As String = ""
        Public Property WarehouseCode As String = ""
        Public Property Quantity As Double
        Public Property Price As Double
    End Class

    ''' <summary>A line of an external bank statement (OBNK), numbered per account.</summary>
    Public Class BankPages
        Private Shared ReadOnly Map As New RowMap("OBNK", {"AcctCode", "Sequence"}, "AccountCode", "AcctCode", "Sequence", "Sequence",
            "Reference", "Ref", "DueDate", "DueDate", "Memo", "Memo", "DebitAmount", "DebAmount", "CreditAmount", "CredAmnt")
        Friend ReadOnly Owner As Company

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public Property AccountCode As String = ""
        Public Property Sequence As Integer
        Public Property Reference As String = ""
        Public Property DueDate As Date = EmptyDate
        Public Property Memo As String = ""
        Public Property DebitAmount As Double
        Public Property CreditAmount As Double

        Public Function Add() As Integer
            Return Attempt(Owner,
                Sub()
                    If Not ChartOfAccounts.Map.Exists(Owner, AccountCode) Then Throw Invalid(String.Format("G/L account '{0}' does not exist", AccountCode))
                    Sequence = CInt(Db.Scalar(Owner, "Select IsNull(Max(Sequence), 0) + 1 From OBNK Where AcctCode = @a", "@a", AccountCode))
                    Map.Insert(Owner, Me)
                    Owner.SetNewObjectKey(CStr(Sequence))
                End Sub)
        End Function
    End Class

    ''' <summary>A G/L account (OACT).</summary>
    Public Class ChartOfAccounts
        Friend Shared ReadOnly Map As RowMap = New RowMap("OACT", {"AcctCode"}, "Code", "AcctCode", "Name", "AcctName", "AcctCurrency", "ActCurr",
            "FatherAccountKey", "FatherNum", "ActiveAccount", "Postable", "TaxExemptAccount", "ExmIncome", "AccountType", "ActType").WithCodes(GetType(BoAccountTypes), "I", "E", "N")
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
            Return Map.Load(Owner, Me, Code)
        End Function

        Public Function Add() As Integer
            Return Attempt(Owner,
                Sub()
                    Need("Code", Code, "Name", Name)
                    If Map.Exists(Owner, Code) Then Throw Duplicate(Map)
                    If FatherAccountKey <> "" AndAlso Not Map.Exists(Owner, FatherAccountKey) Then Throw Invalid(String.Format("Parent account '{0}' does not exist", FatherAccountKey))
                    Map.Insert(Owner, Me)
                    Owner.SetNewObjectKey(Code)
                End Sub)
        End Function

        Public Function Update() As Integer
            Return Attempt(Owner,
                Sub()
                    If Not Map.Exists(Owner, Code) Then Throw NotFound(Map)
                    Map.Update(Owner, Me)
                End Sub)
        End Function

        ''' <summary>Removes the read account unless it has postings or sub-accounts.</summary>
        Public Function Remove() As Integer
            Return Attempt(Owner,
                Sub()
                    If Not Map.Exists(Owner, Code) Then Throw NotFound(Map)
                    If Has(Owner, "Select (Select Count(*) From JDT1 Where Account = @a) + (Select Count(*) From OACT Where FatherNum = @a)", "@a", Code) Then
                        Throw Invalid(String.Format("Account '{0}' has postings or sub-accounts and cannot be removed", Code))
                    End If
                    Map.Delete(Owner, Code)
                End Sub)
        End Function
    End Class

End Namespace
