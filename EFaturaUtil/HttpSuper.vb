' Wraps a set of document-service REST endpoints for sending documents, fetching them, querying
' status and accepting or rejecting them, all behind one lazily created shared instance. Each
' public method builds a request object from its arguments, base64-encodes any XML it carries, and
' hands it to ExecuteAsync. ExecuteAsync gets or reuses a bearer token through AuthAsync, posts
' the object as JSON and returns the raw response text. The calling method then deserializes that
' text into its result type, so an empty text from a failed login or request comes back as Nothing
' rather than as an exception. The constructor fixes every endpoint address from one application
' setting. The cached token and its sender key are the only state shared between calls.
Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json
Imports RestSharp
''' <summary>
''' Singleton client for the e-document service. Every address starts as the test address, and the
''' constructor swaps them all to live ones. One shared token serves the calls of the sender it
''' was taken for; a call for another GondericiInfo takes a new one.
''' </summary>
Public Class HttpSuper

    ''' <summary>
    ''' Holds the result of the most recent AuthAsync call, whether it succeeded or failed, and
    ''' _tokenKey the Key of the sender it was taken for. There is no lock around it: concurrent
    ''' calls can each authenticate, and the last one to finish replaces it.
    ''' </summary>
    Private _token As ResponseAuthSuper
    ''' <summary>
    ''' Compared with gonderici.Key in ExecuteAsync. AuthAsync sets it before it tries to log in, so
    ''' it names the sender of the latest attempt even when that attempt failed.
    ''' </summary>
    Private _tokenKey As String

    'test
    Private ReadOnly _autPath = "https://authrestapitest.superentegrator.com/Auth/AccessToken"

    'kallanıcı listesi
    Private ReadOnly _invoiceCustomerListApi = "https://gibuserlistrestapitest.superentegrator.com/v1/UserList/UserList"

    'is kullanıcı sorgulama
    Private ReadOnly _invoiceIsCustomerApi = "https://gibuserlistrestapitest.superentegrator.com/v1/UserList/IsEInvoiceUser"

    'E-FATURA
    Private ReadOnly _invoiceSendApi = "https://einvoicerestapitest.superentegrator.com/v1/Document/SendInvoice"

    'E-ARCHIVE
    Private ReadOnly _archivevSendApi = "https://earchiveinvoicerestapitest.superentegrator.com/v1/Document/SendDocument"

    'E-FIS
    Private ReadOnly _efisSendApi = "https://earchiveinvoicerestapitest.superentegrator.com/v1/Document/SendEReceipt"

    'ADISYON
    Private ReadOnly _adisyonSendApi = "https://echeckrestapitest.superentegrator.com/v1/Document/SendDocument"

    'E-FATURA OKUMA
    Private ReadOnly _invoiceGetApi = "https://einvoicerestapitest.superentegrator.com/v1/Document/GetInvoice"

    ''' <summary>
    ''' Posted to by InvoiceGetDocumentList. Like every address field, the constructor replaces it
    ''' unless the test setting is on.
    ''' </summary>
    Private ReadOnly _invoiceGetDocumentListApi = "https://einvoicerestapitest.superentegrator.com/v1/Document/GetInvoiceList"

    'GELEN e-FATURA KABUL / RED
    'isAccepted
    Private ReadOnly _invoiceSendAcceptRejectApi = "https://einvoicerestapitest.superentegrator.com/v1/Document/SendInvoiceResponse"

    ''' <summary>
    ''' Used by InvoiceGetStatus, which sends a list of ids in one request.
    ''' </summary>
    Private ReadOnly _invoiceGetStatusApi = "https://einvoicerestapitest.superentegrator.com/v1/Document/GetInvoiceListStatus"

    'E-ARSIV OKUMA
    Private ReadOnly _archiveGetApi = "https://earchiveinvoicerestapitest.superentegrator.com/v1/Document/GetDocument"

    ''' <summary>
    ''' Used by ArchiveGetStatus; its reply is parsed into the same result type as the invoice
    ''' status reply.
    ''' </summary>
    Private ReadOnly _archiveGetStatusApi = "https://earchiveinvoicerestapitest.superentegrator.com/v1/Document/GetInvoiceListStatus"

    'Archive root teste e archive ve efis icin avialable
    Private ReadOnly _archiveTestApi = "https://dealerrestapitest.superentegrator.com/v1/DealerDocument/About"

    'Irsaliye
    Private ReadOnly _despatchSendApi = "https://edespatchinvoicerestapitest.superentegrator.com/v1/Document/SendDespatchAdvice"

    ''' <summary>
    ''' Used by DespatchGetDocumentList, which builds its request from a day count in the same way
    ''' as the invoice list.
    ''' </summary>
    Private ReadOnly _despatchGetDocumentListApi = "https://edespatchinvoicerestapitest.superentegrator.com/v1/Document/GetDespatchAdviceList"

    Private ReadOnly _despatchGetApi = "https://edespatchinvoicerestapitest.superentegrator.com/v1/Document/GetDespatchAdvice"

    ''' <summary>
    ''' Used by DespatGetStatus, which sends a single id rather than a list.
    ''' </summary>
    Private ReadOnly _despatGetStatusApi = "https://edespatchinvoicerestapitest.superentegrator.com/v1/Document/GetDespatchAdviceStatus"

    Private ReadOnly _despatRedApi = "https://edespatchinvoicerestapitest.superentegrator.com/v1/Document/RejectDespatchAdvice"

    Private ReadOnly _despatKabulApi = "https://edespatchinvoicerestapitest.superentegrator.com/v1/Document/AcceptDespatchAdvice"

    ''' <summary>
    ''' Used by DespatKismiKabul, whose XML has its single quotes turned into double quotes before
    ''' encoding.
    ''' </summary>
    Private ReadOnly _despatKismiKabulApi = "https://edespatchinvoicerestapitest.superentegrator.com/v1/Document/SendReceiptAdvice"

    ''' <summary>
    ''' Used by MustahsilSend; the matching read address below is used by MustahsilGet.
    ''' </summary>
    Private ReadOnly _mustahsilSendApi = "https://eproducersreceiptrestapitest.superentegrator.com/v1/Document/SendDocument"

    Private ReadOnly _mustahsilGetApi = "https://eproducersreceiptrestapitest.superentegrator.com/v1/Document/GetDocument"


    ''' <summary>
    ''' Lazy(Of T) in its default mode runs the factory once, even when several threads reach
    ''' GetInstance together, so the configuration check in the constructor also runs once per
    ''' process. Changing the setting afterwards has no effect until the process restarts.
    ''' </summary>
    Shared ReadOnly Lazy As New Lazy(Of HttpSuper)(Function() New HttpSuper)

    Public Shared ReadOnly Property GetInstance As HttpSuper
        Get
            Return Lazy.Value
        End Get
    End Property

    ''' <summary>
    ''' Private, so the Lazy factory above is the only way to get an instance.
    ''' </summary>
    Private Sub New()
        ' The test addresses are kept only when the setting exists and reads "EVET" in any letter
        ' case. For example, "evet" keeps them, while a missing setting or any other value
        ' switches to the live addresses.
        If IsNothing(ConfigurationManager.AppSettings("SuperEntegratorTest")) OrElse ConfigurationManager.AppSettings("SuperEntegratorTest").ToString().ToUpper() <> "EVET" Then
            ' ReadOnly fields may still be assigned inside the constructor. The field initializers
            ' have already run, so each assignment here replaces a test address.
            _autPath = "https://authrestapi.superentegrator.com/Auth/AccessToken"

            'kallanıcı listesi
            _invoiceCustomerListApi = "https://gibuserlistrestapi.superentegrator.com/v1/UserList/UserList"

            'is kullanıcı sorgulama
            _invoiceIsCustomerApi = "https://gibuserlistrestapi.superentegrator.com/v1/UserList/IsEInvoiceUser"

            'E-FATURA
            _invoiceSendApi = "https://einvoicerestapi.superentegrator.com/v1/Document/SendInvoice"

            'E-ARCHIVE
            _archivevSendApi = "https://earchiveinvoicerestapi.superentegrator.com/v1/Document/SendDocument"

            'E-FIS
            _efisSendApi = "https://earchiveinvoicerestapi.superentegrator.com/v1/Document/SendEReceipt"

            'ADISYON
            _adisyonSendApi = "https://echeckrestapi.superentegrator.com/v1/Document/SendDocument"

            'E-FATURA OKUMA
            _invoiceGetApi = "https://einvoicerestapi.superentegrator.com/v1/Document/GetInvoice"

            _invoiceGetDocumentListApi = "https://einvoicerestapi.superentegrator.com/v1/Document/GetInvoiceList"

            'GELEN e-FATURA KABUL / RED
            'isAccepted
            _invoiceSendAcceptRejectApi = "https://einvoicerestapi.superentegrator.com/v1/Document/SendInvoiceResponse"

            _invoiceGetStatusApi = "https://einvoicerestapi.superentegrator.com/v1/Document/GetInvoiceListStatus"

            'E-ARSIV OKUMA
            _archiveGetApi = "https://earchiveinvoicerestapi.superentegrator.com/v1/Document/GetDocument"

            _archiveGetStatusApi = "https://earchiveinvoicerestapi.superentegrator.com/v1/Document/GetInvoiceListStatus"

            'Archive root teste e archive ve efis icin avialable
            _archiveTestApi = "https://dealerrestapi.superentegrator.com/v1/DealerDocument/About"


            'Irsaliye
            _despatchSendApi = "https://edespatchinvoicerestapi.superentegrator.com/v1/Document/SendDespatchAdvice"

            _despatchGetDocumentListApi = "https://edespatchinvoicerestapi.superentegrator.com/v1/Document/GetDespatchAdviceList"

            _despatchGetApi = "https://edespatchinvoicerestapi.superentegrator.com/v1/Document/GetDespatchAdvice"

            _despatGetStatusApi = "https://edespatchinvoicerestapi.superentegrator.com/v1/Document/GetDespatchAdviceStatus"

            _despatRedApi = "https://edespatchinvoicerestapi.superentegrator.com/v1/Document/RejectDespatchAdvice"

            _despatKabulApi = "https://edespatchinvoicerestapi.superentegrator.com/v1/Document/AcceptDespatchAdvice"

            _despatKismiKabulApi = "https://edespatchinvoicerestapi.superentegrator.com/v1/Document/SendReceiptAdvice"

            _mustahsilSendApi = "https://eproducersreceiptrestapi.superentegrator.com/v1/Document/SendDocument"

            _mustahsilGetApi = "https://eproducersreceiptrestapi.superentegrator.com/v1/Document/GetDocument"


        End If

    End Sub

#Region "FATURA"

    ''' <summary>
    ''' Encodes the text as UTF-8 before converting it, so non-ASCII characters survive. For
    ''' example, "A" becomes "QQ==".
    ''' </summary>
    Public Shared Function Base64Encode(plainText As String) As String
        Dim plainTextBytes = System.Text.Encoding.UTF8.GetBytes(plainText)
        Return System.Convert.ToBase64String(plainTextBytes)
    End Function

    ''' <summary>
    ''' Superentegoratordeki  kullanıcı listesini alınır.
    ''' </summary>
    ''' <returns></returns>
    Public Async Function InvoiceCustomerList(gonderici As GondericiInfo) As Task(Of InvoiceCustomerListResult)
        ' Asks for the "EInvoice" user type with the "PK" alias type. DespatchCustomerList posts
        ' to the same address with "EDespatch" instead.
        Dim obj = New InvoiceCustomerListResponse With
            {
                .userType = "EInvoice",
                .aliasType = "PK"
            }

        ' ExecuteAsync returns an empty text when no token is available or the request throws,
        ' which DeserializeObject reads as Nothing, here and in every method below.
        Dim text = Await ExecuteAsync(_invoiceCustomerListApi, obj, gonderici)
        ' Unlike the send and get methods, this parse uses the default JSON settings rather than
        ' EBelgeConsts.JsonNullSetting.
        Return JsonConvert.DeserializeObject(Of InvoiceCustomerListResult)(text)

    End Function

    ''' <summary>
    ''' Posts the identifier unchanged and parses the reply with the default JSON settings.
    ''' </summary>
    Public Async Function InvoiceIsCustomer(identifier As String, gonderici As GondericiInfo) As Task(Of InvoiceIsCustomerResult)
        Dim obj = New InvoiceIsCustomerResponse With
            {
                .identifier = identifier
            }

        Dim text = Await ExecuteAsync(_invoiceIsCustomerApi, obj, gonderici)
        Return JsonConvert.DeserializeObject(Of InvoiceIsCustomerResult)(text)

    End Function

    Public Async Function InvoiceSendAcceptReject(gonderici As GondericiInfo, uid As String, isAccept As Boolean) As Task(Of InvoiceSendAcceptRejectResult)
        ' Accepting needs only the uid. Rejecting always sends the fixed reason text written here,
        ' because this method takes no reason from the caller, unlike DespatRed.
        Dim obj = If(isAccept, InvoiceSendAcceptRejectResponse.Accept(uid), InvoiceSendAcceptRejectResponse.Reject(uid, "Fatura kabul edilmemiştir."))
        Dim text = Await ExecuteAsync(_invoiceSendAcceptRejectApi, obj, gonderici)
        Return JsonConvert.DeserializeObject(Of InvoiceSendAcceptRejectResult)(text)

    End Function
    ''' <summary>
    ''' Son gün
    ''' </summary>
    ''' <param name="gonderici"></param>
    ''' <param name="kacGunlukBelgeAlinacak"></param>
    ''' <returns></returns>
    Public Async Function InvoiceGetDocumentList(gonderici As GondericiInfo, kacGunlukBelgeAlinacak As Integer) As Task(Of InvoiceGetDocumentListResult)
        ' The day count goes straight to the request constructor, which decides how it becomes the
        ' requested range.
        Dim obj = New InvoiceGetDocumenListResponse(kacGunlukBelgeAlinacak)

        Dim text = Await ExecuteAsync(_invoiceGetDocumentListApi, obj, gonderici)
        Return JsonConvert.DeserializeObject(Of InvoiceGetDocumentListResult)(text)

    End Function

    ''' <summary>
    ''' Giden Fatura
    ''' </summary>
    ''' <param name="gonderici"></param>
    ''' <param name="xml"></param>
    ''' <param name="receiverPkAlias"></param>
    ''' <returns></returns>
    Public Async Function InvoiceSend(gonderici As GondericiInfo, xml As XmlDonus, receiverPkAlias As String) As Task(Of ArchiveSendResult)
        ' The alias goes to the request constructor, and the XML text travels base64-encoded in
        ' invoiceData.
        Dim obj = New InvoiceSendResponse(receiverPkAlias) With
            {
                .invoiceData = Base64Encode(xml.Xml)
            }

        ' The prefix is sent only when it has exactly three characters and BelgeNo does not have
        ' exactly sixteen. For example, "ABC" with an empty BelgeNo is sent, but "ABC" with a
        ' sixteen-character BelgeNo is not.
        If xml.Prefix.Length = 3 AndAlso xml.BelgeNo.Length <> 16 Then
            obj.invoiceIdPrefix = xml.Prefix
        End If

        Dim result = Await ExecuteAsync(_invoiceSendApi, obj, gonderici)

        ' The reply is parsed into ArchiveSendResult, the same type used by ArchivevSend and
        ' EfisSend.
        Return JsonConvert.DeserializeObject(Of ArchiveSendResult)(result, EBelgeConsts.JsonNullSetting)
    End Function

    ''' <summary>
    ''' superentegrator
    ''' tarafından sunulan servisleri ile ileti altyapısını kullanıcılarına sanal
    ''' posLarini üzerinde bir arayüz olustuturularak sunarlar.
    ''' Kullanıcılar Superentegrator temini ile alacak oldukları app
    ''' key ve secret key değerleri
    ''' ile Superentegrator üzerinden servislerini kullanir.
    ''' 1. Adimda bu key degerlere sahip token etiketi .
    ''' Giden Fatura
    ''' Gönderim için hazırlanamış dosya içinde zarf olusturularak karşı tarafa envelopeUUID
    ''' diyen bir referansla sonuclanır. Bu değer dosyanın Gİb up'ından geçmiş olduğunu gösterir
    ''' Gelen Fatura
    ''' </summary>
    ''' <param name="gonderici"></param>
    ''' <param name="uid"></param>
    ''' <returns></returns>
    Public Async Function InvoiceGet(gonderici As GondericiInfo, uid As String, type As String, isGelen As Boolean) As Task(Of InvoiceGetResult)
        ' isGelen chooses between the "Incoming" and "Outgoing" direction strings, and type is
        ' passed through unchanged.
        Dim obj = New InvoiceGetRespons(uid, If(isGelen, "Incoming", "Outgoing"), type)

        Dim text = Await ExecuteAsync(_invoiceGetApi, obj, gonderici)
        Return JsonConvert.DeserializeObject(Of InvoiceGetResult)(text, EBelgeConsts.JsonNullSetting)
    End Function


#End Region

    Public Async Function ArchiveGet(gonderici As GondericiInfo, uid As String, type As String) As Task(Of ArciveGetResult)
        ' Unlike InvoiceGet, no direction is sent, only the uid and the type.
        Dim obj = New ArciveGetRespons(uid, type)

        Dim text = Await ExecuteAsync(_archiveGetApi, obj, gonderici)
        Return JsonConvert.DeserializeObject(Of ArciveGetResult)(text, EBelgeConsts.JsonNullSetting)
    End Function

    Public Async Function ArchivevSend(gonderici As GondericiInfo, xml As XmlDonus) As Task(Of ArchiveSendResult)
        ' The online-sale flag comes from xml.InternetSatis. includeDocumentData is always False,
        ' so the reply is not asked to carry the document back.
        Dim obj = New ArchiheSendResponse With
            {
                .isOnlineSale = xml.InternetSatis.IsInternetSatisi,
                .includeDocumentData = False,
                .invoiceData = Base64Encode(xml.Xml)
            }
        ' Uses the same three-character prefix and sixteen-character BelgeNo rule as InvoiceSend.
        If xml.Prefix.Length = 3 AndAlso xml.BelgeNo.Length <> 16 Then
            obj.invoiceIdPrefix = xml.Prefix
        End If

        Dim result = Await ExecuteAsync(_archivevSendApi, obj, gonderici)

        Return JsonConvert.DeserializeObject(Of ArchiveSendResult)(result, EBelgeConsts.JsonNullSetting)
    End Function


    Public Async Function ArchivevTest() As Task(Of String)
        ' Needs no sender and no token, because it goes through ExecuteGetAsync rather than
        ' ExecuteAsync.
        Return Await ExecuteGetAsync(_archiveTestApi)
    End Function

#Region "EFIS"

    Public Async Function EfisSend(gonderici As GondericiInfo, xml As XmlDonus) As Task(Of ArchiveSendResult)
        ' Carries FisId as the ERP reference and sets no prefix, unlike InvoiceSend and
        ' ArchivevSend.
        Dim obj = New EfisSendResponse With
            {
                .isOnlineSale = xml.InternetSatis.IsInternetSatisi,
                .includeDocumentData = False,
                .erpReferenceId = xml.FisId,
                .invoiceData = Base64Encode(xml.Xml)
            }


        Dim result = Await ExecuteAsync(_efisSendApi, obj, gonderici)

        Return JsonConvert.DeserializeObject(Of ArchiveSendResult)(result, EBelgeConsts.JsonNullSetting)
    End Function


#End Region


    ''' <summary>
    ''' Giden Fatura/Arşiv
    ''' </summary>
    ''' <param name="gonderici"></param>
    ''' <returns></returns>
    Public Async Function InvoiceGetStatus(gonderici As GondericiInfo, uid As List(Of String)) As Task(Of InvoiceGetStatusResult)
        ' The whole list of ids goes in one request, so one reply covers all of them.
        Dim obj = New InvoiceGetStatusRespons(uid)

        Dim text = Await ExecuteAsync(_invoiceGetStatusApi, obj, gonderici)
        Return JsonConvert.DeserializeObject(Of InvoiceGetStatusResult)(text, EBelgeConsts.JsonNullSetting)
    End Function

    Public Async Function ArchiveGetStatus(gonderici As GondericiInfo, uid As List(Of String)) As Task(Of InvoiceGetStatusResult)
        ' The reply is parsed into InvoiceGetStatusResult, the same type that InvoiceGetStatus
        ' returns.
        Dim obj = New ArchiveGetStatusResponse(uid)

        Dim text = Await ExecuteAsync(_archiveGetStatusApi, obj, gonderici)
        Return JsonConvert.DeserializeObject(Of InvoiceGetStatusResult)(text, EBelgeConsts.JsonNullSetting)
    End Function

    Public Async Function AdisyonSend(gonderici As GondericiInfo, xml As XmlDonus) As Task(Of AdisyonSendResult)
        ' The XML goes in documentData rather than invoiceData, together with FisId as the ERP
        ' reference.
        Dim obj = New AdisyonSendRequest With
            {
                .erpReferenceId = xml.FisId,
                .documentData = Base64Encode(xml.Xml)
            }
        Dim result = Await ExecuteAsync(_adisyonSendApi, obj, gonderici)
        Return JsonConvert.DeserializeObject(Of AdisyonSendResult)(result, EBelgeConsts.JsonNullSetting)
    End Function

    ''' <summary>
    ''' Giden Irsaliye
    ''' </summary>
    ''' <param name="gonderici"></param>
    ''' <param name="xml"></param>
    ''' <param name="receiverPkAlias"></param>
    ''' <returns></returns>
    Public Async Function DespatchSend(gonderici As GondericiInfo, xml As XmlDonus, receiverPkAlias As String) As Task(Of DespatchSendResult)
        Dim obj = New DespatchSendResponse(receiverPkAlias) With
            {
                .despatchAdviceData = Base64Encode(xml.Xml)
            }

        ' Only the prefix length is checked here. BelgeNo plays no part, so "ABC" is sent even
        ' with a sixteen-character BelgeNo.
        If xml.Prefix.Length = 3 Then
            obj.despatchAdviceIdPrefix = xml.Prefix
        End If

        Dim result = Await ExecuteAsync(_despatchSendApi, obj, gonderici)

        Return JsonConvert.DeserializeObject(Of DespatchSendResult)(result, EBelgeConsts.JsonNullSetting)
    End Function


    '' Irsall
    Public Async Function DespatchCustomerList(gonderici As GondericiInfo) As Task(Of InvoiceCustomerListResult)
        Dim obj = New InvoiceCustomerListResponse With
           {
               .userType = "EDespatch",
               .aliasType = "PK"
           }

        ' The same list address as InvoiceCustomerList is used; only the userType in the request
        ' differs.
        Dim text = Await ExecuteAsync(_invoiceCustomerListApi, obj, gonderici)
        Return JsonConvert.DeserializeObject(Of InvoiceCustomerListResult)(text)
    End Function

    Public Async Function DespatchGetDocumentList(gonderici As GondericiInfo, kacGunlukBelgeAlinacak As Integer) As Task(Of DespatchGetDocumentListResult)
        ' The day count goes to the request constructor in the same way as in
        ' InvoiceGetDocumentList.
        Dim obj = New DespatchGetDocumentListResponse(kacGunlukBelgeAlinacak)

        Dim text = Await ExecuteAsync(_despatchGetDocumentListApi, obj, gonderici)
        Return JsonConvert.DeserializeObject(Of DespatchGetDocumentListResult)(text)

    End Function

    Public Async Function DespatchGet(gonderici As GondericiInfo, uid As String, type As String, isGelen As Boolean) As Task(Of DespatchGetResult)
        ' isGelen chooses the direction string in the same way as in InvoiceGet.
        Dim obj = New DespatchGetResponse(uid, If(isGelen, "Incoming", "Outgoing"), type)

        Dim text = Await ExecuteAsync(_despatchGetApi, obj, gonderici)
        Return JsonConvert.DeserializeObject(Of DespatchGetResult)(text, EBelgeConsts.JsonNullSetting)

    End Function

    Public Async Function DespatGetStatus(gonderici As GondericiInfo, uid As String) As Task(Of DespatGetStatusResult)
        Dim obj = New DespatGetStatusResponse(uid)

        Dim text = Await ExecuteAsync(_despatGetStatusApi, obj, gonderici)
        Return JsonConvert.DeserializeObject(Of DespatGetStatusResult)(text, EBelgeConsts.JsonNullSetting)
    End Function
    Public Async Function DespatRed(gonderici As GondericiInfo, uid As String, rejectReason As String) As Task(Of DespatRedResult)
        ' The reject reason comes from the caller unchanged, unlike the fixed text in
        ' InvoiceSendAcceptReject.
        Dim obj = New DespatRedResponse(uid, rejectReason)
        Dim result = Await ExecuteAsync(_despatRedApi, obj, gonderici)
        Return JsonConvert.DeserializeObject(Of DespatRedResult)(result, EBelgeConsts.JsonNullSetting)
    End Function

    'Return response(HTTP 200 OK)
    '{
    '"success":true,
    '"message":"Irsaliye kabulü başarıyla alınmıştır."
    '}
    Public Async Function DespatKabul(gonderici As GondericiInfo, uid As String) As Task(Of DespatKabulResult)
        ' Only the uid is sent; the sample reply above shows the shape DespatKabulResult is parsed
        ' from.
        Dim obj = New DespatKabulResponse(uid)
        Dim result = Await ExecuteAsync(_despatKabulApi, obj, gonderici)
        Return JsonConvert.DeserializeObject(Of DespatKabulResult)(result, EBelgeConsts.JsonNullSetting)
    End Function

    'Return response(HTTP 200 OK)
    '{
    '"message": "İrsaliye kısmi kabulü başarıyla alınmıştır.",
    '"uuid": "string"
    '}
    Public Async Function DespatKismiKabul(gonderici As GondericiInfo, xml As String) As Task(Of DespatKismiKabulResult)
        ' Every single quote becomes a double quote before encoding. For example, version='1.0' is
        ' sent as version="1.0".
        xml = xml.Replace("'", """")
        Dim obj = New DespatKismiKabulResponse With
            {
                .receiptAdviceData = Base64Encode(xml)
            }
        Dim result = Await ExecuteAsync(_despatKismiKabulApi, obj, gonderici)
        Return JsonConvert.DeserializeObject(Of DespatKismiKabulResult)(result, EBelgeConsts.JsonNullSetting)
    End Function

    ''' <summary>
    ''' Mustahsil
    ''' </summary>
    ''' <param name="gonderici"></param>
    ''' <param name="xml"></param>
    ''' <returns></returns>
    Public Async Function MustahsilSend(gonderici As GondericiInfo, xml As XmlDonus) As Task(Of MustahsilSendResult)
        ' Only the encoded XML is sent, with no prefix, alias or ERP reference.
        Dim obj = New MustahsilSendResponse With
            {
                .documentData = Base64Encode(xml.Xml)
            }
        Dim result = Await ExecuteAsync(_mustahsilSendApi, obj, gonderici)

        Return JsonConvert.DeserializeObject(Of MustahsilSendResult)(result, EBelgeConsts.JsonNullSetting)
    End Function

    Public Async Function MustahsilGet(gonderici As GondericiInfo, uid As String, type As String) As Task(Of MustahsilGetResult)
        ' Sends the uid and type with no direction, like ArchiveGet.
        Dim obj = New MustahsilGetResponse(uid, type)

        Dim text = Await ExecuteAsync(_mustahsilGetApi, obj, gonderici)
        Return JsonConvert.DeserializeObject(Of MustahsilGetResult)(text, EBelgeConsts.JsonNullSetting)
    End Function

    ''' <summary>
    ''' Never throws. On every path it leaves _token set to either the parsed reply or a failed
    ''' ResponseAuthSuper. The failed ones have no accessToken, which makes ExecuteAsync return
    ''' an empty text.
    ''' </summary>
    Private Async Function AuthAsync(gonderici As GondericiInfo) As Task
        ' Recorded before the attempt, so a failed login still marks this sender as the key. The
        ' failed token still forces another login on the next call.
        _tokenKey = gonderici.Key
        Dim requestAuthSuper As RequestAuthSuper = New RequestAuthSuper(gonderici.FaturaKullaniciAdi, gonderici.FaturaSifre, gonderici.VergiNumarasi)
        Dim path As String = _autPath
        ' The request object is built on the line above, so the body is always its JSON.
        Dim content = If(Not IsNothing(requestAuthSuper), JsonConvert.SerializeObject(requestAuthSuper), "")
        Dim stringContent As HttpContent = New StringContent(content, Encoding.UTF8, "application/json")
        Dim responseMessage As HttpResponseMessage
        Dim resultString As String = String.Empty
        Try
            ' A new HttpClient is created for each login and disposed when the block ends.
            Using client = New HttpClient()
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                responseMessage = Await client.PostAsync(path, stringContent)
                resultString = Await responseMessage.Content.ReadAsStringAsync()

                ' Any status other than 200 gives a failed token that carries the status code. The
                ' reply body is written to the log.
                If responseMessage.StatusCode <> HttpStatusCode.OK Then
                    Utility.Log.GetInstance.Log("Status : SUPER ENTEGRATOR kullanici bilgilerini kontrol ediniz" & If(Not IsNothing(resultString), resultString, responseMessage.StatusCode), "")
                    _token = New ResponseAuthSuper With
                    {
                        .isSuccessed = False,
                        .resultMessageCode = responseMessage.StatusCode
                    }
                Else
                    ' If the body parses to Nothing, the next line raises, and the catch below
                    ' records a failed token instead.
                    _token = JsonConvert.DeserializeObject(Of ResponseAuthSuper)(resultString)
                    ' The time is stamped locally when the reply arrives, not taken from the
                    ' server reply.
                    _token.createTime = Date.Now
                End If

            End Using
        Catch ex As Exception
            ' Network errors, parse errors and the case above all end here, with the exception
            ' message stored as the result code.
            Utility.Log.GetInstance.Log(ex.Message, "Status : " & If(Not IsNothing(resultString), resultString, ex.Message))
            _token = New ResponseAuthSuper With
            {
                .isSuccessed = False,
                .resultMessageCode = ex.Message
            }
        End Try

    End Function

    ''' <summary>
    ''' The type parameter only lets any request object be serialized; the method always returns raw
    ''' text.
    ''' </summary>
    Private Async Function ExecuteAsync(Of T)(path As String, obj As T, gonderici As GondericiInfo) As Task(Of String)
        ' A new token is fetched when there is none, it has no accessToken, the last login failed,
        ' hasTokenTime is False or it was taken for another sender. Otherwise the cached token is
        ' reused without contacting the auth endpoint.
        If IsNothing(_token) OrElse IsNothing(_token.accessToken) OrElse Not _token.isSuccessed OrElse Not _token.hasTokenTime OrElse _tokenKey <> gonderici.Key Then
            ' Once AuthAsync returns, _token has been set, so the accessToken check below can read
            ' it.
            Await AuthAsync(gonderici)
        End If

        ' After a failed login, no request is sent and callers get Nothing rather than an
        ' exception; the same holds when the request throws.
        If IsNothing(_token.accessToken) Then
            Return String.Empty
        End If

        ' A Nothing request object is posted as an empty body rather than as JSON.
        Dim stringContent As HttpContent = New StringContent(If(Not IsNothing(obj), JsonConvert.SerializeObject(obj), ""), Encoding.UTF8, "application/json")

        Dim resultString As String

        Try
            Using client = New HttpClient()
                ' The header is set on a new client for each call, using whichever token _token
                ' holds at this point.
                client.DefaultRequestHeaders.Add("Authorization", "Bearer " & _token.accessToken)
                Dim httpResponseMessage = Await client.PostAsync(path, stringContent)
                ' The body is read whatever the status code, so error replies still reach the
                ' caller's deserializer.
                resultString = Await httpResponseMessage.Content.ReadAsStringAsync()
            End Using
        Catch ex As Exception
            Utility.Log.GetInstance.Log(ex.Message, "")
            ' The exception is only logged; the caller receives an empty text and so a Nothing
            ' result.
            Return String.Empty
        End Try

        Return resultString
    End Function


    ''' <summary>
    ''' Like ExecuteAsync, this returns any response body regardless of status. It returns Nothing
    ''' when the request itself throws.
    ''' </summary>
    Private Async Function ExecuteGetAsync(path As String) As Task(Of String)

        Dim resultString As String
        Try
            Using client = New HttpClient()
                ' A plain GET with no Authorization header, so no token is needed.
                Dim responseMessage = Await client.GetAsync(path)

                resultString = Await responseMessage.Content.ReadAsStringAsync()
            End Using
        Catch ex As Exception
            Utility.Log.GetInstance.Log(ex.Message, "")
            ' Returns Nothing rather than an empty text, unlike ExecuteAsync.
            Return Nothing
        End Try


        Return resultString
    End Function


End Class
