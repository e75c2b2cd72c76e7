' Stand-in (test double) for SAP Business One's DI API (SAPbobsCOM): item master data and what hangs
' on it (Items with Items_Prices on ITM1 and ItemWarehouseInfo on OITW, Warehouses, PriceLists,
' SpecialPrices with SpecialPricesDataAreas, AlternateCatNum), read from and written to the company
' database; plus the helpers the master-data objects share (not in the SDK): their transaction level,
' properties 1..64, child lines, and the DI XML of table rows.
Imports System.Globalization
Imports SqlServerStandIn

Namespace SAPbobsCOM

    Public Class Items
        Friend ReadOnly Owner As Company
        Private ReadOnly _properties(64) As BoYesNoEnum

        Private Shared ReadOnly Map As RowMap = New RowMap("OITM", {"ItemCode"},
            "ItemCode", "ItemCode", "ItemName", "ItemName", "ForeignName", "FrgnName", "BarCode", "CodeBars", "SWW", "SWW",
            "IncomeAccount", "IncomeAcct", "ExpanseAccount", "ExpensAcct", "GLMethod", "GLMethod", "InventoryItem", "InvntItem",
            "SalesItem", "SellItem", "PurchaseItem", "PrchseItem", "AssetItem", "AssetItem", "VatLiable", "VATLiable",
            "ManageSerialNumbers", "ManSerNum", "SRIAndBatchManageMethod", "MngMethod", "Frozen", "frozenFor", "FrozenFrom", "frozenFrom",
            "FrozenTo", "frozenTo", "FrozenRemarks", "FrozenComm", "MinInventory", "MinLevel", "DesiredInventory", "ReorderQty").
            WithCodes(GetType(BoGLMethods), "W", "C", "L").WithCodes(GetType(BoManageMethod), "A", "R")
        Private Shared ReadOnly Prices As New RowMap("ITM1", {"ItemCode", "PriceList"},
            "ParentKey", "ItemCode", "PriceList", "PriceList", "Price", "Price", "Currency", "Currency")
        Private Shared ReadOnly Stock As New RowMap("OITW", {"ItemCode", "WhsCode"}, "ParentKey", "ItemCode", "WarehouseCode", "WhsCode",
            "RevenuesAccount", "RevenuesAc", "ExpensesAccount", "ExpensesAc", "SalesCreditAcc", "ARCMAct", "PurchaseCreditAcc", "APCMAct")

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public Property ItemCode As String = ""
        Public Property ItemName As String = ""
        Public Property ForeignName As String = ""
        Public Property BarCode As String = ""
        Public Property SWW As String = ""
        Public Property IncomeAccount As String = ""
        Public Property ExpanseAccount As String = ""
        Public Property GLMethod As BoGLMethods = BoGLMethods.glm_WH
        Public Property InventoryItem As BoYesNoEnum = BoYesNoEnum.tYES
        Public Property SalesItem As BoYesNoEnum = BoYesNoEnum.tYES
        Public Property PurchaseItem As BoYesNoEnum = BoYesNoEnum.tYES
        Public Property AssetItem As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property VatLiable As BoYesNoEnum = BoYesNoEnum.tYES
        Public Property ManageSerialNumbers As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property SRIAndBatchManageMethod As BoManageMethod = BoManageMethod.bomm_OnEveryTransaction
        Public Property Frozen As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property FrozenFrom As Date = EmptyDate
        Public Property FrozenTo As Date = EmptyDate
        Public Property FrozenRemarks As String = ""
        Public Property MinInventory As Double
        Public Property DesiredInventory As Double
        Public ReadOnly Property PriceList As New Items_Prices()
        Public ReadOnly Property WhsInfo As New ItemWarehouseInfo()
        Public ReadOnly Property UserFields As New UserFields()

        ''' <summary>Item properties 1 to 64 (OITM.QryGroup1..64).</summary>
        Public Property Properties(Index As Integer) As BoYesNoEnum
            Get
                Return _properties(CheckProperty(Index))
            End Get
            Set(value As BoYesNoEnum)
                _properties(CheckProperty(Index)) = value
            End Set
        End Property

        ''' <summary>Reads the item with its prices and warehouse lines; False when there is none.</summary>
        Public Function GetByKey(ItemCode As String) As Boolean
            If Not ReadRow(Owner, Map, Me, _properties, ItemCode) Then Return False
            PriceList.Read(Owner, Prices, ItemCode)
            WhsInfo.Read(Owner, Stock, ItemCode)
            Return True
        End Function

        ''' <summary>
        ''' Adds the item; as in SAP Business One it gets the next DocEntry, TreeType N (not a tree), a price
        ''' line for every price list (OPLN) and a warehouse line for every warehouse (OWHS) it was not given one for.
        ''' </summary>
        Public Function Add() As Integer
            Return Answer(Owner, Sub()
                                     Need("ItemCode", ItemCode)
                                     If Map.Exists(Owner, ItemCode) Then Throw Duplicate(Map)
                                     Map.Insert(Owner, Me)
                                     Db.Run(Owner, "Update OITM Set DocEntry = (Select IsNull(Max(DocEntry), 0) + 1 From OITM), TreeType = 'N' Where ItemCode = @key", "@key", ItemCode)
                                     WriteLines()
                                     Db.Run(Owner, "Insert Into ITM1 (ItemCode, PriceList) Select @key, ListNum From OPLN " &
                                         "Where ListNum Not In (Select PriceList From ITM1 Where ItemCode = @key)", "@key", ItemCode)
                                     Db.Run(Owner, "Insert Into OITW (ItemCode, WhsCode) Select @key, WhsCode From OWHS " &
                                         "Where WhsCode Not In (Select WhsCode From OITW Where ItemCode = @key)", "@key", ItemCode)
                                     Owner.SetNewObjectKey(ItemCode)
                                 End Sub)
        End Function

        Public Function Update() As Integer
            Return Answer(Owner, Sub()
                                     If Not Map.Exists(Owner, ItemCode) Then Throw NotFound(Map)
                                     Map.Update(Owner, Me)
                                     WriteLines()
                                 End Sub)
        End Function

        Public Function Remove() As Integer
            Return Answer(Owner, Sub()
                                     If Not Map.Exists(Owner, ItemCode) Then Throw NotFound(Map)
                                     For Each table In {"OITM", "ITM1", "OITW"}
                                         Db.Run(Owner, "Delete From " & table & " Where ItemCode = @key", "@key", ItemCode)
                                     Next
                                 End Sub)
        End Function

        Private Sub WriteLines()
            WriteProperties(Owner, Map, ItemCode, _properties)
            PriceList.Save(Owner, Prices, ItemCode)
            WhsInfo.Save(Owner, Stock, ItemCode)
        End Sub

        ''' <summary>The item as the DI's XML: BOM/BO with AdmInfo/Object 4 and the rows of OITM, ITM1 and OITW.</summary>
        Public Function GetAsXML() As String
            Return ToXml(Owner, BoObjectTypes.oItems, "ItemCode", ItemCode, "OITM", "ITM1", "OITW")
        End Function

        ''' <summary>Takes the item from a BO node of the DI's XML (Company.GetBusinessObjectFromXML).</summary>
        Friend Sub ReadXml(bo As XElement)
            Dim head = XmlRows(Owner, "OITM", bo)
            FillRow(Map, Me, _properties, head.Columns, head.Rows(0))
            PriceList.Fill(Prices, XmlRows(Owner, "ITM1", bo))
            WhsInfo.Fill(Stock, XmlRows(Owner, "OITW", bo))
        End Sub

        Friend Shared Function CheckProperty(index As Integer) As Integer
            If index < 1 OrElse index > 64 Then Throw New ArgumentOutOfRangeException("Index", index, "Properties are numbered 1 to 64")
            Return index
        End Function
    End Class

    ''' <summary>The item's prices, one line per price list (ITM1).</summary>
    Public Class Items_Prices
        Inherits ChildLines

        Friend Sub New()
            Begin(False)
        End Sub

        Public Property PriceList As Integer
        Public Property Price As Double
        Public Property Currency As String = ""

        Friend Overrides Function Ready(company As Company) As Boolean
            Return PriceList <> 0
        End Function
    End Class

    ''' <summary>The item's data per warehouse, one line per warehouse (OITW).</summary>
    Public Class ItemWarehouseInfo
        Inherits ChildLines

        Friend Sub New()
            Begin(False)
        End Sub

        Public Property WarehouseCode As String = ""
        Public Property RevenuesAccount As String = ""
        Public Property SalesCreditAcc As String = ""
        Public Property ExpensesAccount As String = ""
        Public Property PurchaseCreditAcc As String = ""

        Friend Overrides Function Ready(company As Company) As Boolean
            Return WarehouseCode <> ""
        End Function
    End Class

    Public Class Warehouses
        Friend ReadOnly Owner As Company

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public ReadOnly Property UserFields As New UserFields()

        Public Function GetByKey(WarehouseCode As String) As Boolean
            Return New RowMap("OWHS", {"WhsCode"}).Load(Owner, Me, WarehouseCode)
        End Function
    End Class

    Public Class PriceLists
        Friend ReadOnly Owner As Company

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public Property PriceListName As String = ""

        Public Function GetByKey(PriceListNo As Integer) As Boolean
            Return New RowMap("OPLN", {"ListNum"}, "PriceListName", "ListName").Load(Owner, Me, PriceListNo)
        End Function
    End Class

    ''' <summary>A special price of an item for a business partner (OSPP), with its periods (SPP1).</summary>
    Public Class SpecialPrices
        Friend ReadOnly Owner As Company

        Private Shared ReadOnly Map As New RowMap("OSPP", {"ItemCode", "CardCode"},
            "ItemCode", "ItemCode", "CardCode", "CardCode", "Price", "Price", "Currency", "Currency")

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public Property ItemCode As String = ""
        Public Property CardCode As String = ""
        Public Property Price As Double
        Public Property Currency As String = ""
        Public ReadOnly Property SpecialPricesDataAreas As New SpecialPricesDataAreas()

        Public Function GetByKey(ItemCode As String, CardCode As String) As Boolean
            If Not Map.Load(Owner, Me, ItemCode, CardCode) Then Return False
            SpecialPricesDataAreas.Read(Owner, New RowMap("SPP1", {"ItemCode", "CardCode"},
                "DateFrom", "FromDate", "Dateto", "ToDate", "SpecialPrice", "Price", "PriceCurrency", "Currency"), ItemCode, CardCode)
            Return True
        End Function

        ''' <summary>Writes the price and currency of the special price (its periods stay as they are).</summary>
        Public Function Update() As Integer
            Return Answer(Owner, Sub()
                                     If Not Map.Exists(Owner, ItemCode, CardCode) Then Throw NotFound(Map)
                                     Map.Update(Owner, Me)
                                 End Sub)
        End Function

        Public Function Remove() As Integer
            Return Answer(Owner, Sub()
                                     If Not Map.Exists(Owner, ItemCode, CardCode) Then Throw NotFound(Map)
                                     For Each table In {"OSPP", "SPP1"}
                                         Db.Run(Owner, "Delete From " & table & " Where ItemCode = @item and CardCode = @card", "@item", ItemCode, "@card", CardCode)
                                     Next
                                 End Sub)
        End Function
    End Class

    Public Class SpecialPricesDataAreas
        Inherits ChildLines

        Friend Sub New()
            Begin(False)
        End Sub

        Public Property DateFrom As Date = EmptyDate
        Public Property Dateto As Date = EmptyDate
        Public Property SpecialPrice As Double
        Public Property PriceCurrency As String = ""
    End Class

    ''' <summary>A business partner's catalog number for an item (OSCN); all three columns are its key.</summary>
    Public Class AlternateCatNum
        Friend ReadOnly Owner As Company
        Private _loaded As Object()

        Private Shared ReadOnly Map As New RowMap("OSCN", {"ItemCode", "CardCode", "Substitute"},
            "ItemCode", "ItemCode", "CardCode", "CardCode", "Substitute", "Substitute")

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public Property CardCode As String = ""
        Public Property ItemCode As String = ""
        Public Property Substitute As String = ""

        Public Function GetByKey(ItemCode As String, CardCode As String, Substitute As String) As Boolean
            If Not Map.Load(Owner, Me, ItemCode, CardCode, Substitute) Then Return False
            _loaded = {ItemCode, CardCode, Substitute}
            Return True
        End Function

        Public Function Add() As Integer
            Return Answer(Owner, Sub()
                                     Need("ItemCode", ItemCode, "CardCode", CardCode)
                                     If Map.Exists(Owner, ItemCode, CardCode, Substitute) Then Throw Duplicate(Map)
                                     Map.Insert(Owner, Me)
                                 End Sub)
        End Function

        ''' <summary>Writes the catalog number GetByKey read under its new values (the key may change).</summary>
        Public Function Update() As Integer
            Return Answer(Owner, Sub()
                                     If _loaded Is Nothing OrElse Not Map.Exists(Owner, _loaded) Then Throw NotFound(Map)
                                     Map.Delete(Owner, _loaded)
                                     Map.Insert(Owner, Me)
                                     _loaded = {ItemCode, CardCode, Substitute}
                                 End Sub)
        End Function
    End Class

    ''' <summary>
    ''' Stand-in helper (not in the SDK): a child collection of a master-data object, one line per row of
    ''' its table under the parent's key (ParentKey). A collection read without rows has no line, except
    ''' where the DI API gives one blank line to fill (contact persons, addresses).
    ''' </summary>
    Public MustInherit Class ChildLines
        Inherits MetadataLines

        Private _blankWhenEmpty As Boolean
        Private _read As New List(Of Object())

        ''' <summary>The key of the object the lines belong to (the first key column of their table).</summary>
        Public Property ParentKey As String = ""

        ''' <summary>Call at the end of the derived constructor, when its fields hold a blank line.</summary>
        Protected Sub Begin(blankWhenEmpty As Boolean)
            _blankWhenEmpty = blankWhenEmpty
            Start()
        End Sub

        ''' <summary>True when the current line is to be written; a line may take its own key here.</summary>
        Friend Overridable Function Ready(company As Company) As Boolean
            Return False
        End Function

        ''' <summary>Reads the rows whose first key columns hold these values, and the key each was read with.</summary>
        Friend Sub Read(company As Company, map As RowMap, ParamArray parent() As Object)
            Dim rows = Db.Rows(company, "Select * From [" & map.Table & "] Where " & String.Join(" and ", parent.Select(Function(v, i) "[" & map.Keys(i) & "] = @p" & i)),
                parent.SelectMany(Function(v, i) New Object() {"@p" & i, v}).ToArray())
            Fill(map, rows)
            _read = rows.Rows.Select(Function(r) map.Keys.Select(Function(k) r(rows.Columns.IndexOf(k))).ToArray()).ToList()
        End Sub

        Friend Sub Fill(map As RowMap, rows As ResultSet)
            Load(rows, map)
            If Count > 0 Then SetCurrentLine(0) Else If _blankWhenEmpty Then Add()
        End Sub

        ''' <summary>Writes the lines that are ready under the parent's key: as in the DI, a line read is updated under the key it was read with; a new one is inserted (updated where its key is there).</summary>
        Friend Sub Save(company As Company, map As RowMap, key As String)
            ParentKey = key
            ForEach(Sub(n)
                        If Not Ready(company) Then Return
                        If n <= _read.Count Then
                            map.Update(company, Me, _read(n - 1))
                            Return
                        End If
                        Try
                            map.Insert(company, Me)
                        Catch ex As EngineException When ex.Number = 2627
                            map.Update(company, Me)
                        End Try
                    End Sub)
        End Sub
    End Class

    ''' <summary>Stand-in helpers (not in the SDK) the master-data objects share.</summary>
    Friend Module MasterData
        ''' <summary>Meta.Attempt as one transaction level: as in the DI, a failed call rolls back the company's open transaction.</summary>
        Friend Function Answer(company As Company, work As Action) As Integer
            Dim code = ErrInvalid
            Engine.Instance.BeginTransaction(company)
            Try
                code = Attempt(company, work)
            Finally
                If code = 0 Then Engine.Instance.Commit(company) Else Engine.Instance.Rollback(company)
            End Try
            Return code
        End Function

        ''' <summary>Reads an object's row by its first key column; False when there is none.</summary>
        Friend Function ReadRow(company As Company, map As RowMap, target As Object, properties As BoYesNoEnum(), key As String) As Boolean
            Dim rows = Db.Rows(company, "Select * From [" & map.Table & "] Where [" & map.Keys(0) & "] = @key", "@key", key)
            If rows.Rows.Count = 0 Then Return False
            FillRow(map, target, properties, rows.Columns, rows.Rows(0))
            Return True
        End Function

        ''' <summary>Sets the mapped properties, the user fields and properties 1..64 (QryGroup1..64) from a row.</summary>
        Friend Sub FillRow(map As RowMap, target As Object, properties As BoYesNoEnum(), columns As IList(Of String), row As Object())
            map.Fill(target, columns, row)
            For n = 1 To 64
                Dim i = columns.IndexOf("QryGroup" & n)
                properties(n) = If(i >= 0 AndAlso "Y".Equals(row(i)), BoYesNoEnum.tYES, BoYesNoEnum.tNO)
            Next
        End Sub

        Friend Sub WriteProperties(company As Company, map As RowMap, key As String, properties As BoYesNoEnum())
            Db.Run(company, "Update " & map.Table & " Set " & String.Join(", ", Enumerable.Range(1, 64).Select(
                Function(n) "QryGroup" & n & " = '" & If(properties(n) = BoYesNoEnum.tYES, "Y", "N") & "'")) & " Where " & map.Keys(0) & " = @key", "@key", key)
        End Sub

        ''' <summary>
        ''' The DI's XML of an object: BOM/BO with AdmInfo/Object and, per table, its rows whose key column
        ''' holds key (one element per non-NULL column; dates as yyyyMMdd).
        ''' </summary>
        Friend Function ToXml(company As Company, type As BoObjectTypes, keyColumn As String, key As String, ParamArray tables() As String) As String
            Dim bo As New XElement("BO", New XElement("AdmInfo", New XElement("Object", CInt(type))))
            For Each table In tables
                Dim rows = Db.Rows(company, "Select * From [" & table & "] Where [" & keyColumn & "] = @key", "@key", key)
                bo.Add(New XElement(table, rows.Rows.Select(Function(row) New XElement("row", rows.Columns.Select(Function(c, i) If(TypeOf row(i) Is DBNull, Nothing,
                    New XElement(c, If(TypeOf row(i) Is Date, CDate(row(i)).ToString("yyyyMMdd"), Convert.ToString(row(i), CultureInfo.InvariantCulture)))))))))
            Next
            Return "<?xml version=""1.0"" encoding=""UTF-16""?>" & New XElement("BOM", bo).ToString(SaveOptions.DisableFormatting)
        End Function

        ''' <summary>The rows of one table in a BO node of the DI's XML, typed as the table's columns.</summary>
        Friend Function XmlRows(company As Company, table As String, bo As XElement) As ResultSet
            Dim result = Db.Rows(company, "Select * From [" & table & "] Where 1 = 0")
            For Each row In bo.Elements(table).Elements("row")
                result.Rows.Add(result.Columns.Select(Function(c, i) XmlValue(row.Element(c), result.Types(i))).ToArray())
            Next
            Return result
        End Function

        Private Function XmlValue(element As XElement, type As Type) As Object
            If element Is Nothing Then Return DBNull.Value
            If type Is GetType(Date) Then Return Date.ParseExact(element.Value, "yyyyMMdd", CultureInfo.InvariantCulture)
            Return Convert.ChangeType(element.Value, type, CultureInfo.InvariantCulture)
        End Function
    End Module

End Namespace
