' Stand-in (test double) for SAP Business One's DI API (SAPbobsCOM): item master data and what hangs
' on it (Items with Items_Prices and ItemWarehouseInfo, Warehouses, PriceLists, SpecialPrices with
' SpecialPricesDataAreas, AlternateCatNum). Properties hold values in memory; reading and writing
' the company database (GetByKey, Add, Update, Remove, XML) comes later.
Namespace SAPbobsCOM

    Public Class Items
        Friend ReadOnly Owner As Company
        Private ReadOnly _properties(64) As BoYesNoEnum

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

        Public Function GetByKey(ItemCode As String) As Boolean
            Throw Later("Items.GetByKey (items read from OITM)")
        End Function

        Public Function Add() As Integer
            Throw Later("Items.Add (items written to OITM)")
        End Function

        Public Function Update() As Integer
            Throw Later("Items.Update (items written to OITM)")
        End Function

        Public Function Remove() As Integer
            Throw Later("Items.Remove (items removed from OITM)")
        End Function

        Public Function GetAsXML() As String
            Throw Later("Items.GetAsXML (the item as DI XML)")
        End Function

        Friend Shared Function CheckProperty(index As Integer) As Integer
            If index < 1 OrElse index > 64 Then Throw New ArgumentOutOfRangeException("Index", index, "Properties are numbered 1 to 64")
            Return index
        End Function
    End Class

    ''' <summary>The item's prices, one line per price list (ITM1).</summary>
    Public Class Items_Prices
        Private ReadOnly _lines As LineSet

        Friend Sub New()
            _lines = New LineSet(Me)
        End Sub

        Public Property PriceList As Integer
        Public Property Price As Double
        Public Property Currency As String = ""

        Public ReadOnly Property Count As Integer
            Get
                Return _lines.Count
            End Get
        End Property

        Public Sub SetCurrentLine(LineNum As Integer)
            _lines.SetCurrentLine(LineNum)
        End Sub
    End Class

    ''' <summary>The item's data per warehouse, one line per warehouse (OITW).</summary>
    Public Class ItemWarehouseInfo
        Private ReadOnly _lines As LineSet

        Friend Sub New()
            _lines = New LineSet(Me)
        End Sub

        Public Property WarehouseCode As String = ""
        Public Property RevenuesAccount As String = ""
        Public Property SalesCreditAcc As String = ""
        Public Property ExpensesAccount As String = ""
        Public Property PurchaseCreditAcc As String = ""

        Public ReadOnly Property Count As Integer
            Get
                Return _lines.Count
            End Get
        End Property

        Public Sub SetCurrentLine(LineNum As Integer)
            _lines.SetCurrentLine(LineNum)
        End Sub
    End Class

    Public Class Warehouses
        Friend ReadOnly Owner As Company

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public ReadOnly Property UserFields As New UserFields()

        Public Function GetByKey(WarehouseCode As String) As Boolean
            Throw Later("Warehouses.GetByKey (warehouses read from OWHS)")
        End Function
    End Class

    Public Class PriceLists
        Friend ReadOnly Owner As Company

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public Property PriceListName As String = ""

        Public Function GetByKey(PriceListNo As Integer) As Boolean
            Throw Later("PriceLists.GetByKey (price lists read from OPLN)")
        End Function
    End Class

    ''' <summary>A special price of an item for a business partner (OSPP), with its periods (SPP1).</summary>
    Public Class SpecialPrices
        Friend ReadOnly Owner As Company

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public Property Price As Double
        Public Property Currency As String = ""
        Public ReadOnly Property SpecialPricesDataAreas As New SpecialPricesDataAreas()

        Public Function GetByKey(ItemCode As String, CardCode As String) As Boolean
            Throw Later("SpecialPrices.GetByKey (special prices read from OSPP)")
        End Function

        Public Function Update() As Integer
            Throw Later("SpecialPrices.Update (special prices written to OSPP)")
        End Function

        Public Function Remove() As Integer
            Throw Later("SpecialPrices.Remove (special prices removed from OSPP)")
        End Function
    End Class

    Public Class SpecialPricesDataAreas
        Private ReadOnly _lines As LineSet

        Friend Sub New()
            _lines = New LineSet(Me)
        End Sub

        Public Property DateFrom As Date = EmptyDate
        Public Property Dateto As Date = EmptyDate
        Public Property SpecialPrice As Double
        Public Property PriceCurrency As String = ""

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

    ''' <summary>A business partner's catalog number for an item (OSCN).</summary>
    Public Class AlternateCatNum
        Friend ReadOnly Owner As Company

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public Property CardCode As String = ""
        Public Property ItemCode As String = ""
        Public Property Substitute As String = ""

        Public Function GetByKey(ItemCode As String, CardCode As String, Substitute As String) As Boolean
            Throw Later("AlternateCatNum.GetByKey (catalog numbers read from OSCN)")
        End Function

        Public Function Add() As Integer
            Throw Later("AlternateCatNum.Add (catalog numbers written to OSCN)")
        End Function

        Public Function Update() As Integer
            Throw Later("AlternateCatNum.Update (catalog numbers written to OSCN)")
        End Function
    End Class

End Namespace
