' Stand-in (test double) for SAP Business One's DI API (SAPbobsCOM): business partner master data
' (BusinessPartners on OCRD with ContactEmployees on OCPR and BPAddresses on CRD1) and activities
' (Contacts on OCLG), read from and written to the company database.
Namespace SAPbobsCOM

    Public Class BusinessPartners
        Friend ReadOnly Owner As Company
        Private ReadOnly _properties(64) As BoYesNoEnum

        Friend Shared ReadOnly Map As RowMap = New RowMap("OCRD", {"CardCode"},
            "CardCode", "CardCode", "CardName", "CardName", "CardForeignName", "CardFName", "CardType", "CardType", "GroupCode", "GroupCode",
            "PriceListNum", "ListNum", "FatherCard", "FatherCard", "EmailAddress", "E_Mail", "VatLiable", "VatStatus", "Valid", "validFor",
            "Frozen", "frozenFor", "FrozenFrom", "frozenFrom", "FrozenTo", "frozenTo", "FrozenRemarks", "FrozenComm").
            WithCodes(GetType(BoCardTypes), "C", "S", "L").WithCodes(GetType(BoVatStatus), "N", "Y", "E")
        Private Shared ReadOnly Persons As New RowMap("OCPR", {"CardCode", "CntctCode"},
            "ParentKey", "CardCode", "InternalCode", "CntctCode", "Name", "Name", "Phone1", "Tel1", "MobilePhone", "Cellolar")
        Private Shared ReadOnly Places As RowMap = New RowMap("CRD1", {"CardCode", "Address", "AdresType"},
            "ParentKey", "CardCode", "AddressName", "Address", "AddressType", "AdresType", "Street", "Street", "City", "City").
            WithCodes(GetType(BoAddressType), "S", "B")

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public Property CardCode As String = ""
        Public Property CardName As String = ""
        Public Property CardForeignName As String = ""
        Public Property CardType As BoCardTypes = BoCardTypes.cCustomer
        Public Property GroupCode As Integer
        Public Property PriceListNum As Integer
        Public Property FatherCard As String = ""
        Public Property EmailAddress As String = ""
        Public Property VatLiable As BoVatStatus = BoVatStatus.vLiable
        Public Property Valid As BoYesNoEnum = BoYesNoEnum.tYES
        Public Property Frozen As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property FrozenFrom As Date = EmptyDate
        Public Property FrozenTo As Date = EmptyDate
        Public Property FrozenRemarks As String = ""
        Public ReadOnly Property ContactEmployees As New ContactEmployees()
        Public ReadOnly Property Addresses As New BPAddresses()
        Public ReadOnly Property UserFields As New UserFields()

        ''' <summary>Business partner properties 1 to 64 (OCRD.QryGroup1..64).</summary>
        Public Property Properties(Index As Integer) As BoYesNoEnum
            Get
                Return _properties(Items.CheckProperty(Index))
            End Get
            Set(value As BoYesNoEnum)
                _properties(Items.CheckProperty(Index)) = value
            End Set
        End Property

        ''' <summary>Reads the business partner with its contact persons and addresses; False when there is none.</summary>
        Public Function GetByKey(CardCode As String) As Boolean
            If Not ReadRow(Owner, Map, Me, _properties, CardCode) Then Return False
            ContactEmployees.Read(Owner, Persons, CardCode)
            Addresses.Read(Owner, Places, CardCode)
            Return True
        End Function

        Public Function Add() As Integer
            Return Answer(Owner, Sub()
                                     Need("CardCode", CardCode)
                                     If Map.Exists(Owner, CardCode) Then Throw Duplicate(Map)
                                     Map.Insert(Owner, Me)
                                     WriteLines()
                                     Owner.SetNewObjectKey(CardCode)
                                 End Sub)
        End Function

        Public Function Update() As Integer
            Return Answer(Owner, Sub()
                                     If Not Map.Exists(Owner, CardCode) Then Throw NotFound(Map)
                                     Map.Update(Owner, Me)
                                     WriteLines()
                                 End Sub)
        End Function

        Private Sub WriteLines()
            WriteProperties(Owner, Map, CardCode, _properties)
            ContactEmployees.Save(Owner, Persons, CardCode)
            Addresses.Save(Owner, Places, CardCode)
        End Sub
    End Class

    ''' <summary>The business partner's contact persons (OCPR); a line without a name is not saved.</summary>
    Public Class ContactEmployees
        Inherits ChildLines

        Friend Sub New()
            Begin(True)
        End Sub

        ''' <summary>The contact's key (OCPR.CntctCode), given when the contact is first saved.</summary>
        Public Property InternalCode As Integer
        Public Property Name As String = ""
        Public Property Phone1 As String = ""
        Public Property MobilePhone As String = ""

        Friend Overrides Function Ready(company As Company) As Boolean
            If Name = "" Then Return False
            If InternalCode = 0 Then InternalCode = CInt(Db.Scalar(company, "Select IsNull(Max(CntctCode), 0) + 1 From OCPR"))
            Return True
        End Function
    End Class

    ''' <summary>The business partner's addresses (CRD1); a line without a name is not saved.</summary>
    Public Class BPAddresses
        Inherits ChildLines

        Friend Sub New()
            Begin(True)
        End Sub

        Public Property AddressName As String = ""
        Public Property Street As String = ""
        Public Property City As String = ""
        Public Property AddressType As BoAddressType = BoAddressType.bo_ShipTo

        Friend Overrides Function Ready(company As Company) As Boolean
            Return AddressName <> ""
        End Function
    End Class

    ''' <summary>An activity with a business partner (OCLG).</summary>
    Public Class Contacts
        Friend ReadOnly Owner As Company

        ' OCLG.Action codes in the order of BoActivities (C phone call, M meeting, T task, N other, E note, P campaign)
        Private Shared ReadOnly Map As RowMap = New RowMap("OCLG", {"ClgCode"}, "ContactCode", "ClgCode", "CardCode", "CardCode", "Notes", "Notes",
            "Closed", "Closed", "ContactDate", "CntctDate", "Activity", "Action", "ActivityType", "CntctType").
            WithCodes(GetType(BoActivities), "C", "M", "T", "N", "E", "P")

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        ''' <summary>The activity's key (OCLG.ClgCode), given by Add.</summary>
        Public Property ContactCode As Integer
        Public Property CardCode As String = ""
        Public Property Notes As String = ""
        Public Property Closed As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property ContactDate As Date = EmptyDate
        Public Property Activity As BoActivities = BoActivities.cn_Conversation
        Public Property ActivityType As Integer

        ''' <summary>Adds the activity; its business partner must exist.</summary>
        Public Function Add() As Integer
            Return Answer(Owner, Sub()
                                     If Not Has(Owner, "Select Count(*) From OCRD Where CardCode = @card", "@card", CardCode) Then Throw NotFound(BusinessPartners.Map)
                                     ContactCode = CInt(Db.Scalar(Owner, "Select IsNull(Max(ClgCode), 0) + 1 From OCLG"))
                                     Map.Insert(Owner, Me)
                                     Owner.SetNewObjectKey(CStr(ContactCode))
                                 End Sub)
        End Function
    End Class

End Namespace
