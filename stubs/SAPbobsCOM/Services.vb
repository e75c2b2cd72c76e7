' Stand-in (test double) for SAP Business One's DI API (SAPbobsCOM): the company service and its
' data (CompanyService, AdminInfo, blob access with BlobParams and Blob) and the messages service
' (MessagesService, Message, recipients).
Namespace SAPbobsCOM

    Public Class CompanyService
        Friend ReadOnly Owner As Company

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public Function GetAdminInfo() As AdminInfo
            Throw Later("CompanyService.GetAdminInfo (administration data read from OADM)")
        End Function

        Public Function GetDataInterface(enumMSDI As CompanyServiceDataInterfaces) As Object
            Select Case enumMSDI
                Case CompanyServiceDataInterfaces.csdiBlobParams : Return New BlobParams()
                Case CompanyServiceDataInterfaces.csdiBlob : Return New Blob()
                Case Else
                    Throw New NotSupportedException(String.Format("stand-in: company service data interface {0} is not supported", CInt(enumMSDI)))
            End Select
        End Function

        Public Function GetBlob(pIBlobParams As BlobParams) As Blob
            Throw Later("CompanyService.GetBlob (blob fields read from the company database)")
        End Function

        Public Sub SaveBlobToFile(pIBlobParams As BlobParams)
            Throw Later("CompanyService.SaveBlobToFile (blob fields read from the company database)")
        End Sub

        Public Function GetBusinessService(enumServiceType As ServiceTypes) As Object
            Select Case enumServiceType
                Case ServiceTypes.MessagesService : Return New MessagesService(Owner)
                Case Else
                    Throw New NotSupportedException(String.Format("stand-in: business service {0} is not supported", CInt(enumServiceType)))
            End Select
        End Function
    End Class

    ''' <summary>Administration data of the company (OADM).</summary>
    Public Class AdminInfo
        Friend Sub New()
        End Sub

        Public Property DateTemplate As BoDateTemplate = BoDateTemplate.dt_DDMMYY
        Public Property LocalCurrency As String = ""
    End Class

    ''' <summary>Which blob field to read: table, field, key of the record, and the file for SaveBlobToFile.</summary>
    Public Class BlobParams
        Friend Sub New()
        End Sub

        Public Property Table As String = ""
        Public Property Field As String = ""
        Public Property FileName As String = ""
        Public ReadOnly Property BlobTableKeySegments As New BlobTableKeySegments()
    End Class

    Public Class BlobTableKeySegments
        Private ReadOnly _items As New List(Of BlobTableKeySegment)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function Add() As BlobTableKeySegment
            Dim segment As New BlobTableKeySegment()
            _items.Add(segment)
            Return segment
        End Function

        Default Public ReadOnly Property Item(Index As Integer) As BlobTableKeySegment
            Get
                Return _items(Index)
            End Get
        End Property
    End Class

    ''' <summary>One key column of the record (name and value).</summary>
    Public Class BlobTableKeySegment
        Friend Sub New()
        End Sub

        Public Property Name As String = ""
        Public Property Value As String = ""
    End Class

    ''' <summary>Blob content, base64-encoded.</summary>
    Public Class Blob
        Friend Sub New()
        End Sub

        Public Property Content As String = ""
    End Class

    Public Class MessagesService
        Friend ReadOnly Owner As Company

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        Public Function GetDataInterface(enumMSDI As MessagesServiceDataInterfaces) As Object
            Select Case enumMSDI
                Case MessagesServiceDataInterfaces.msdiMessage : Return New Message()
                Case Else
                    Throw New NotSupportedException(String.Format("stand-in: messages service data interface {0} is not supported", CInt(enumMSDI)))
            End Select
        End Function

        Public Function SendMessage(pIMessage As Message) As MessageHeader
            Throw Later("MessagesService.SendMessage (internal messages written to the company database)")
        End Function
    End Class

    Public Class Message
        Friend Sub New()
        End Sub

        Public Property Subject As String = ""
        Public Property Text As String = ""
        Public ReadOnly Property RecipientCollection As New RecipientCollection()
    End Class

    ''' <summary>The key of a sent message.</summary>
    Public Class MessageHeader
        Friend Sub New()
        End Sub

        Public Property Code As Integer
    End Class

    Public Class RecipientCollection
        Private ReadOnly _items As New List(Of Recipient)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function Add() As Recipient
            Dim r As New Recipient()
            _items.Add(r)
            Return r
        End Function

        Default Public ReadOnly Property Item(Index As Integer) As Recipient
            Get
                Return _items(Index)
            End Get
        End Property
    End Class

    Public Class Recipient
        Friend Sub New()
        End Sub

        Public Property UserCode As String = ""
        Public Property SendInternal As BoYesNoEnum = BoYesNoEnum.tNO
    End Class

End Namespace
