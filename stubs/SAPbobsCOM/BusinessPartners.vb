' Stand-in (test double) for SAP Business One's DI API (SAPbobsCOM): business partner master data
' (BusinessPartners with ContactEmployees and BPAddresses) and activities (Contacts). Properties hold
' values in memory; reading and writing the company database comes later.
Namespace SAPbobsCOM

    Public Class BusinessPartners
        Friend ReadOnly Owner As Company
        Private ReadOnly _properties(64) As BoYesNoEnum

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

        Public Function GetByKey(CardCode As String) As Boolean
            Throw Later("BusinessPartners.GetByKey (business partners read from OCRD)")
        End Function

        Public Function Add() As Integer
            Throw Later("BusinessPartners.Add (business partners written to OCRD)")
        End Function

        Public Function Update() As Integer
            Throw Later("BusinessPartners.Update (business partners written to OCRD)")
        End Function
    End Class

    ''' <summary>The business partner's contact persons (OCPR).</summary>
    Public Class ContactEmployees
        Private ReadOnly _lines As LineSet

        Friend Sub New()
            _lines = New LineSet(Me)
        End Sub

        Public Property Name As String = ""
        Public Property Phone1 As String = ""
        Public Property MobilePhone As String = ""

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

    ''' <summary>The business partner's addresses (CRD1).</summary>
    Public Class BPAddresses
        Private ReadOnly _lines As LineSet

        Friend Sub New()
            _lines = New LineSet(Me)
        End Sub

        Public Property AddressName As String = ""
        Public Property Street As String = ""
        Public Property City As String = ""
        Public Property AddressType As BoAddressType = BoAddressType.bo_ShipTo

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

    ''' <summary>An activity with a business partner (OCLG).</summary>
    Public Class Contacts
        Friend ReadOnly Owner As Company

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public Property CardCode As String = ""
        Public Property Notes As String = ""
        Public Property Closed As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property ContactDate As Date = EmptyDate
        Public Property Activity As BoActivities = BoActivities.cn_Conversation
        Public Property ActivityType As Integer

        Public Function Add() As Integer
            Throw Later("Contacts.Add (activities written to OCLG)")
        End Function
    End Class

End Namespace
