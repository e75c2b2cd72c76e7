' Stand-in (test double) for SAP Business One's DI API (SAPbobsCOM): the company service and its
' data (CompanyService, AdminInfo from OADM, blob fields with BlobParams and Blob) and the messages
' service (MessagesService, Message, recipients; messages written to OALR and the inboxes OAIB).
' Services report a failure by throwing, with the error also set on the company.
Imports System.Runtime.InteropServices

Namespace SAPbobsCOM

    ''' <summary>
    ''' CompanyService hands out AdminInfo, blob and message objects, reading and writing the
    ''' company database directly, and each failure sets the company's error and throws the
    ''' COMException that Failure builds.
    ''' </summary>
    Public Class CompanyService
        Private Shared ReadOnly AdminMap As New RowMap("OADM", {}, "DateTemplate", "DateFormat", "LocalCurrency", "MainCurncy", "DateSeparator", "DateSep")
        Friend ReadOnly Owner As Company

        Friend Sub New(owner As Company)
            Me.Owner = owner
        End Sub

        ''' <summary>The company's settings (OADM's one row; the defaults when it has none).</summary>
        Public Function GetAdminInfo() As AdminInfo
            ' Only the date template, local currency and date separator are read, while the DI
            ' API's AdminInfo carries many more settings.
            Dim info As New AdminInfo(), rows = Db.Rows(Owner, "Select DateFormat, MainCurncy, DateSep From OADM")
            If rows.Rows.Count > 0 Then AdminMap.Fill(info, rows.Columns, rows.Rows(0))
            Return info
        End Function

        Public Function GetDataInterface(enumMSDI As CompanyServiceDataInterfaces) As Object
            Select Case enumMSDI
                Case CompanyServiceDataInterfaces.csdiBlobParams : Return New BlobParams()
                Case CompanyServiceDataInterfaces.csdiBlob : Return New Blob()
                ' Any data interface other than the two blob ones throws here, whereas the DI API
                ' provides many more.
                Case Else
                    Throw New NotSupportedException(String.Format("stand-in: company service data interface {0} is not supported", CInt(enumMSDI)))
            End Select
        End Function

        ''' <summary>The field of the record the key segments name, base64-encoded (a text field as its UTF-8 bytes).</summary>
        Public Function GetBlob(pIBlobParams As BlobParams) As Blob
            Dim keys = Enumerable.Range(0, pIBlobParams.BlobTableKeySegments.Count).Select(Function(i) pIBlobParams.BlobTableKeySegments.Item(i)).ToList()
            Dim value = Db.Scalar(Owner, String.Format("Select [{0}] From [{1}] Where {2}", pIBlobParams.Field, pIBlobParams.Table,
                String.Join(" and ", keys.Select(Function(k, i) "[" & k.Name & "] = @k" & i))), keys.SelectMany(Function(k, i) New Object() {"@k" & i, k.Value}).ToArray())
            If value Is Nothing Then Throw Failure(Owner, New HostError(ErrNotFound, "No matching records found (" & pIBlobParams.Table & ")"))
            Return New Blob With {.Content = Convert.ToBase64String(If(TryCast(value, Byte()), Text.Encoding.UTF8.GetBytes(CStr(value))))}
        End Function

        Public Function GetBusinessService(enumServiceType As ServiceTypes) As Object
            Select Case enumServiceType
                Case ServiceTypes.MessagesService : Return New MessagesService(Owner)
                ' Only the messages service exists in this stub, while the DI API offers many
                ' other business services.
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
        Public Property DateSeparator As String = "/"
    End Class

    ''' <summary>Which blob field to read: table, field and key of the record.</summary>
    Public Class BlobParams
        Friend Sub New()
        End Sub

        Public Property Table As String = ""
        Public Property Field As String = ""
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

        ''' <summary>Writes the message (OALR, from the connected user) and puts it in the inbox (OAIB) of each internal recipient.</summary>
        Public Function SendMessage(pIMessage As Message) As MessageHeader
            Dim inboxes As New List(Of Object)
            For i = 0 To pIMessage.RecipientCollection.Count - 1
                Dim recipient = pIMessage.RecipientCollection.Item(i)
                Dim user = Db.Scalar(Owner, "Select USERID From OUSR Where USER_CODE = @u", "@u", recipient.UserCode)
                If user Is Nothing Then Throw Failure(Owner, New HostError(ErrNotFound, String.Format("User '{0}' does not exist", recipient.UserCode)))
                If recipient.SendInternal = BoYesNoEnum.tYES AndAlso Not inboxes.Contains(user) Then inboxes.Add(user)
            Next
            Dim code = CInt(Db.Scalar(Owner, "Select IsNull(Max(Code), 0) + 1 From OALR"))
            ' Priority is always '1' here, because this stub's Message has no Priority property,
            ' unlike the DI API's.
            Db.Run(Owner, "Insert Into OALR (Code, Type, Priority, Subject, UserText, UserSign) Values (@c, 'M', '1', @s, @t, @u)",
                "@c", code, "@s", pIMessage.Subject, "@t", pIMessage.Text, "@u", Owner.UserSignature)
            For Each user In inboxes
                Db.Run(Owner, "Insert Into OAIB (AlertCode, UserSign, Opened, RecDate, WasRead) Values (@c, @u, 'N', @d, 'N')", "@c", code, "@u", user, "@d", Date.Today)
            Next
            Owner.ClearError()
            Return New MessageHeader With {.Code = code}
        End Function
    End Class

    Friend Module ServiceErrors
        ''' <summary>The exception a service throws for an error, which it also sets on the company.</summary>
        Friend Function Failure(company As Company, err As HostError) As COMException
            company.SetError(err.Code, err.Message)
            Return New COMException(err.Message, err.Code)
        End Function
    End Module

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

    ''' <summary>
    ''' This Recipient has only UserCode and SendInternal, while the DI API's also has e-mail, SMS
    ''' and fax flags.
    ''' </summary>
    Public Class Recipient
        Friend Sub New()
        End Sub

        Public Property UserCode As String = ""
        Public Property SendInternal As BoYesNoEnum = BoYesNoEnum.tNO
    End Class

End Namespace
