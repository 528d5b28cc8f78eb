' Wraps an e-document web API for sending and querying invoices, e-archive invoices, despatch
' advices and their receipts, one sender at a time. Each request first checks the cached bearer
' token and calls Auth when it is missing, failed or expired, or when it belongs to a different
' GondericiInfo.Key, so calls that alternate between senders sign in again each time. GET calls go
' through ExecuteGet or ExecuteGetCustomerList with RestSharp, while JSON POSTs go through
' ExecuteAsync with HttpClient. Outgoing UBL XML is first zipped and Base64-encoded by Zip. The
' public methods deserialize the returned text with Newtonsoft.Json, so the empty text left by a
' failed call yields Nothing.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports Newtonsoft.Json
Imports RestSharp
Imports RestSharp.Serializers
Imports Utility

Public Class HttpMySoft
    ''' <summary>
    ''' Lazy(Of T) in its default thread-safety mode builds the instance once, on first GetInstance
    ''' access. The constructor is still Public, so other instances can exist, each with its own
    ''' token fields.
    ''' </summary>
    Private ReadOnly Shared Lazy As New Lazy(Of HttpMySoft)(Function() New HttpMySoft())
    Public Sub New()
    End Sub

    Public Shared ReadOnly Property GetInstance As HttpMySoft
        Get
            Return Lazy.Value
        End Get
    End Property

    ''' <summary>
    ''' Auth posts the user name, password and grant_type to this address as form parameters.
    ''' </summary>
    Private _autPath As String = "https://edocumentapitest.mysoft.com.tr/oauth/token?"
    ''' <summary>
    ''' AFTER_VALUE_ID is a placeholder that ExecuteGetCustomerList swaps for the paging cursor.
    ''' Each page asks for up to 500 entries from the fixed start date.
    ''' </summary>
    Private _getCustomerPath As String = "https://edocumentapitest.mysoft.com.tr/api/GeneralCard/getGIBAccountChangedList" _
                                         & "?startDate=2000-01-01" _
                                         & "&afterValue=AFTER_VALUE_ID" _
                                         & "&limit=500"
    Private _invoiceSendPath As String = "https://edocumentapitest.mysoft.com.tr/api/InvoiceOutbox/invoiceOutboxWithUblXml"
    ''' <summary>
    ''' Red fills {0} and {1} with String.Replace rather than String.Format, so the values go in
    ''' exactly as given.
    ''' </summary>
    Private _redPath As String = "https://edocumentapitest.mysoft.com.tr/api/InvoiceInbox/denyInvoice?invoiceETTN={0}&rejectReason={1}"
    ''' <summary>
    ''' This field and the other addresses ending in = are completed by appending the document's
    ''' ETTN or uid.
    ''' </summary>
    Private _kabulPath As String = "https://edocumentapitest.mysoft.com.tr/api/InvoiceInbox/acceptInvoice?invoiceETTN="
    Private _invoiceGetDocumentListPath = "https://edocumentapitest.mysoft.com.tr/api/InvoiceInbox/getNewInvoiceInboxWithHeaderInfoList"
    Private _invoiceGetPdfGelen = "https://edocumentapitest.mysoft.com.tr/api/InvoiceInbox/getInvoiceInboxPdfAsZip?invoiceETTN="
    Private _invoiceGetPdfGiden = "https://edocumentapitest.mysoft.com.tr/api/InvoiceOutbox/getInvoiceOutboxPdfAsZip?invoiceETTN="
    Private _invoiceGetUblGelen = "https://edocumentapitest.mysoft.com.tr/api/InvoiceInbox/getInvoiceInboxUBLXMLAsZip?invoiceETTN="
    Private _invoiceGetUblGiden = "https://edocumentapitest.mysoft.com.tr/api/InvoiceOutbox/getInvoiceOutboxXMLAsZip?invoiceETTN="
    Private _invoiceGetStatusPath = "https://edocumentapitest.mysoft.com.tr/api/InvoiceOutbox/getInvoiceOutboxStatus?invoiceETTN="
    Private _despatchSendPath As String = "https://edocumentapitest.mysoft.com.tr/api/DespatchOutbox/despatchOutboxWithUblXml"
    Private _despatchSendYanitPath As String = "https://edocumentapitest.mysoft.com.tr/api/ReceiptOutbox/receiptOutboxWithUblXml"
    Private _despatchGetPdfGiden As String = "https://edocumentapitest.mysoft.com.tr/api/DespatchOutbox/getDespatchOutboxPdfAsZip?despatchETTN="
    Private _despatchGetPdfGelen As String = "https://edocumentapitest.mysoft.com.tr/api/DespatchInbox/getDespatchInboxPdfAsZip?despatchETTN="
    Private _despatchGetUblGiden As String = "https://edocumentapitest.mysoft.com.tr/api/DespatchOutbox/getDespatchOutboxUBLXMLAsZip?despatchETTN="
    Private _despatchGetUblGelen As String = "https://edocumentapitest.mysoft.com.tr/api/DespatchInbox/getDespatchInboxUBLXMLAsZip?despatchETTN="
    Private _despatchGetDocumentListPath = "https://edocumentapitest.mysoft.com.tr/api/DespatchOutbox/getDespatchOutboxWithHeaderInfoList"
    Private _despatchGetStatusPath = "https://edocumentapitest.mysoft.com.tr/api/DespatchOutbox/getDespatchOutboxStatus?despatchETTN="

    ''' <summary>
    ''' Once a token with isSuccessed True is held, later calls for the same sender reuse it until
    ''' it expires. Sign-in runs again when no token exists yet, the last attempt failed, the token
    ''' has expired or it was taken for another sender (_tokenKey holds that sender's Key).
    ''' </summary>
    Private _token As ResponsAuthMySoft
    ''' <summary>
    ''' Set at the start of Auth, before the request is sent, so it names the last sender tried even
    ''' when sign-in failed.
    ''' </summary>
    Private _tokenKey As String
    ''' <summary>
    ''' Updated only after an HTTP 200 sign-in. A failed attempt leaves the old value, but
    ''' isSuccessed False already forces a new sign-in.
    ''' </summary>
    Private _tokenExpires As Date
    ''' Müşteri Listesi Al
    Public Function InvoiceCustomerList(gonderici As GondericiInfo) As InvoiceCustomerListResultMySoft
        ' Starts with cursor 0, then GetCustomerAfterValue appends any later pages onto this same
        ' result object. If the first request fails, Nothing is returned.
        Dim result As InvoiceCustomerListResultMySoft = ExecuteGetCustomerList(0, gonderici)
        GetCustomerAfterValue(result, gonderici)
        Return result
    End Function

    Private Shared Function Zip(text As String) As String
        Dim input As Byte() = Encoding.UTF8.GetBytes(text)
        Dim result = ZipManager.ZipXml(input, "file.xml")
        Return Convert.ToBase64String(result)
    End Function

    Private Sub GetCustomerAfterValue(result As InvoiceCustomerListResultMySoft, gonderici As GondericiInfo)
        ' A Nothing or unsuccessful first page is returned as it is, with no further requests.
        If Not IsNothing(result) AndAlso result.succeed Then
            ' Example: page one returns afterValue 800, so the next request uses afterValue=800.
            ' If that page returns 20 rows and afterValue 0, the rows are appended, afterValue
            ' becomes 0, and the recursive call sets it to 0 and stops.
            If result.afterValue > 0 Then
                Dim nextPage As InvoiceCustomerListResultMySoft = ExecuteGetCustomerList(result.afterValue, gonderici)
                ' An empty or failed next page ends the recursion without touching afterValue, so
                ' the result then still holds the last cursor used.
                If Not IsNothing(nextPage) AndAlso nextPage.data.Count > 0 Then
                    result.data.AddRange(nextPage.data)
                    result.afterValue = nextPage.afterValue
                    ' Each further page adds one level of recursion.
                    GetCustomerAfterValue(result, gonderici)
                End If
            Else
                result.afterValue = 0
            End If
        End If
    End Sub

    Private Function ExecuteGet(path As String, gonderici As GondericiInfo) As String
        Dim resutData As String = String.Empty
        Try
            ' If sign-in fails, _token is still set but holds no access token, and the check below
            ' returns an empty text without sending the request, which the callers read as no result.
            If IsNothing(_token) OrElse (Not (_token.isSuccessed)) OrElse Date.Now >= _tokenExpires OrElse _tokenKey <> gonderici.Key Then
                Auth(gonderici)
            End If
            If IsNothing(_token.access_token) Then
                Return String.Empty
            End If

            ' A new RestClient is built per call from the full address, query included.
            Dim client = New RestClient(path)
            Dim request As New RestRequest(method:=Method.GET)
            request.AddHeader("Content-Type", "application/x-www-form-urlencoded")
            request.AddHeader("Authorization", $"Bearer {_token.access_token}")
            Dim response As IRestResponse = client.Execute(request)
            resutData = response.Content
            ' A non-200 reply is logged with its body, or with the status code when there is no
            ' body, and an empty text is returned, as after an exception.
            If response.StatusCode <> HttpStatusCode.OK Then
                Log.GetInstance.Log("Status : " & If(Not (IsNothing(resutData)), resutData, response.StatusCode), "")
                Return String.Empty
            End If

            Return resutData
        Catch ex As Exception
            ' resutData starts as an empty text, so ex.Message is used here only when
            ' response.Content was Nothing. Otherwise the body is logged, or an empty text if the
            ' failure came before a reply.
            Log.GetInstance.Log(ex.Message, "Status : " & If(Not (IsNothing(resutData)), resutData, ex.Message))
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Same token check and GET as ExecuteGet, but the reply is parsed into
    ''' InvoiceCustomerListResultMySoft and every failure is reported as Nothing instead of an empty
    ''' text.
    ''' </summary>
    Private Function ExecuteGetCustomerList(afterValue As Integer, gonderici As GondericiInfo) As InvoiceCustomerListResultMySoft
        Dim resutData As String = String.Empty
        Try
            If IsNothing(_token) OrElse (Not (_token.isSuccessed)) OrElse Date.Now >= _tokenExpires OrElse _tokenKey <> gonderici.Key Then
                Auth(gonderici)
            End If
            If IsNothing(_token.access_token) Then
                Return Nothing
            End If

            ' The Integer afterValue is converted to text for Replace, so 1200 puts
            ' afterValue=1200 into the query.
            Dim client = New RestClient(_getCustomerPath.Replace("AFTER_VALUE_ID", afterValue))
            Dim request As New RestRequest(method:=Method.GET)
            request.AddHeader("Content-Type", "application/x-www-form-urlencoded")
            request.AddHeader("Authorization", $"Bearer {_token.access_token}")
            Dim response As IRestResponse = client.Execute(request)
            resutData = response.Content
            If response.StatusCode <> HttpStatusCode.OK Then
                Log.GetInstance.Log("Status : " & If(Not (IsNothing(resutData)), resutData, response.StatusCode), "")
                Return Nothing
            End If

            Return JsonConvert.DeserializeObject(Of InvoiceCustomerListResultMySoft)(resutData)
        Catch ex As Exception
            Log.GetInstance.Log(ex.Message, "Status : " & If(Not (IsNothing(resutData)), resutData, ex.Message))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Signs in with the sender's invoice user name and password using the OAuth password grant. It
    ''' leaves _token set either to the parsed reply on HTTP 200 or to a failed placeholder
    ''' otherwise.
    ''' </summary>
    Private Sub Auth(gonderici As GondericiInfo)
        Dim result As String = String.Empty
        _tokenKey = gonderici.Key
        Try
            Dim client = New RestClient(_autPath)
            Dim request As New RestRequest(method:=Method.POST)
            request.AddHeader("Content-Type", "application/x-www-form-urlencoded")
            request.AddParameter("username", gonderici.FaturaKullaniciAdi)
            request.AddParameter("password", gonderici.FaturaSifre)
            request.AddParameter("grant_type", "password")
            Dim response As IRestResponse = client.Execute(request)
            result = response.Content
            If response.StatusCode <> HttpStatusCode.OK Then
                Log.GetInstance.Log("Status : MYSOFT kullanici bilgilerini kontrol ediniz" & If(Not (IsNothing(result)), result, response.StatusCode), "")
                ' The placeholder has no access_token, which is what the callers test before
                ' abandoning the request.
                _token = New ResponsAuthMySoft() With {.isSuccessed = False, .resultMessageCode = response.StatusCode}
            Else
                _token = JsonConvert.DeserializeObject(Of ResponsAuthMySoft)(result)
                ' expires_in counts seconds, so 3600 makes the token due for renewal one hour from
                ' now. An empty 200 body deserializes to Nothing, so this line throws and the
                ' catch below stores a failed token.
                _tokenExpires = Date.Now.AddSeconds(_token.expires_in)
            End If
        Catch ex As Exception
            Log.GetInstance.Log(ex.Message, "Status : " & If(Not (IsNothing(result)), result, ex.Message))
            _token = New ResponsAuthMySoft() With {.isSuccessed = False, .resultMessageCode = ex.Message}
        End Try
    End Sub

    ''' <summary> Faturayı E-Fatura Mükelleflerine Gönder </summary> 
    Public Async Function InvoiceSend(gonderici As GondericiInfo, xml As XmlDonus, receiverPkAlias As String) As Task(Of SendInvoiceResult)
        ' E-invoice and e-archive sending share Send and the same outbox endpoint. Only the
        ' document type text and the receiver alias differ.
        Return Await Send(gonderici, xml, receiverPkAlias, "EFATURA")
    End Function

#Region "Arşiv"

    ''' <summary>  Arşiv mükelleflerine e-Arşiv Faturası Gönder </summary> 
    Public Async Function ArchivevSend(gonderici As GondericiInfo, xml As XmlDonus) As Task(Of SendInvoiceResult)
        ' No receiver alias is sent for e-archive.
        Return Await Send(gonderici, xml, "", "EARSIVFATURA")
    End Function
#End Region

#Region "Document"

    Public Async Function InvoiceGetDocumentList(gonderici As GondericiInfo, kacGunlukBelgeAlinacak As Integer) As Task(Of InvoiceGetDocumentMyResult)
        Dim obj As New InvoivceGetDocumentResponse(kacGunlukBelgeAlinacak)
        ' The request object is built from the caller's day count and posted as JSON.
        Dim result As String = Await ExecuteAsync(Of InvoivceGetDocumentResponse)(_invoiceGetDocumentListPath, obj, gonderici)

        ' ExecuteAsync also returns error bodies, so this may parse a non-success reply.
        Return JsonConvert.DeserializeObject(Of InvoiceGetDocumentMyResult)(result, EBelgeConsts.JsonNullSetting)
    End Function

    Public Async Function InvoiceGetPdf(gonderici As GondericiInfo, uid As String, isGelen As Boolean) As Task(Of GetZipRequest)
        Dim result As String = String.Empty
        ' isGelen selects the inbox address, otherwise the outbox one. Either way the uid is
        ' appended as invoiceETTN.
        If isGelen Then
            result = ExecuteGet(_invoiceGetPdfGelen & uid, gonderici)
        Else
            result = ExecuteGet(_invoiceGetPdfGiden & uid, gonderici)
        End If

        ' Any failure in ExecuteGet gives an empty text here, which deserializes to Nothing.
        Return JsonConvert.DeserializeObject(Of GetZipRequest)(result, EBelgeConsts.JsonNullSetting)
    End Function

    Public Async Function InvoiceGetUbl(gonderici As GondericiInfo, uid As String, isGelen As Boolean) As Task(Of GetZipRequest)
        Dim result As String = String.Empty
        If isGelen Then
            result = ExecuteGet(_invoiceGetUblGelen & uid, gonderici)
        Else
            result = ExecuteGet(_invoiceGetUblGiden & uid, gonderici)
        End If

        Return JsonConvert.DeserializeObject(Of GetZipRequest)(result, EBelgeConsts.JsonNullSetting)
    End Function

#End Region

#Region "Red-Kabul"

    Public Async Function Red(gonderici As GondericiInfo, etn As String) As Task(Of StatusResult)
        'Belge reddedildi
        Dim path As String = _redPath.Replace("{0}", etn).Replace("{1}", "Belge rddedildi")
        ' Red and Kabul go through ExecuteGet, so a non-200 reply gives Nothing here rather than a
        ' parsed error object.
        Return JsonConvert.DeserializeObject(Of StatusResult)(ExecuteGet(path, gonderici))
    End Function

    Public Async Function Kabul(gonderici As GondericiInfo, etn As String) As Task(Of StatusResult)
        Dim path As String = _kabulPath & etn
        Return JsonConvert.DeserializeObject(Of StatusResult)(ExecuteGet(path, gonderici))
    End Function

#End Region

#Region "Status"
    Public Async Function InvoiceGetStatus(gonderici As GondericiInfo, uid As String) As Task(Of InvoiceGetStatusResultMySoft)
        ' A non-200 status or exception leaves the result Nothing.
        Dim result As String = ExecuteGet(_invoiceGetStatusPath & uid, gonderici)
        Return JsonConvert.DeserializeObject(Of InvoiceGetStatusResultMySoft)(result, EBelgeConsts.JsonNullSetting)
    End Function

#End Region
#Region "Shared"

    Private Async Function Send(gonderici As GondericiInfo, xml As XmlDonus, receiverPkAlias As String, eDocumentType As String) As Task(Of SendInvoiceResult)
        ' The UBL XML is zipped and Base64-encoded into invoiceTypeUblString. The prefix comes
        ' from the XmlDonus, while the receiver alias comes from the caller.
        Dim obj As New SendInvoiceResponse With {.invoiceTypeUblString = Zip(xml.Xml), .eDocumentType = eDocumentType, .prefix = xml.Prefix, .pkAlias = receiverPkAlias}
        Dim result As String = Await ExecuteAsync(_invoiceSendPath, obj, gonderici)

        Return JsonConvert.DeserializeObject(Of SendInvoiceResult)(result, EBelgeConsts.JsonNullSetting)
    End Function
#End Region

#Region "Arşiv Sevk İralesı"
    ''' <summary>  Gönder </summary> 
    Public Async Function DespatchSend(gonderici As GondericiInfo, xml As XmlDonus, receiverPkAlias As String) As Task(Of SendDecpatchResult)
        ' Same packing as Send, but into despatchAdviceTypeUblString, with no document type field.
        Dim obj As New SendDecpatchResponse With {.despatchAdviceTypeUblString = Zip(xml.Xml), .prefix = xml.Prefix, .pkAlias = receiverPkAlias}
        Dim result As String = Await ExecuteAsync(_despatchSendPath, obj, gonderici)

        Return JsonConvert.DeserializeObject(Of SendDecpatchResult)(result, EBelgeConsts.JsonNullSetting)
    End Function

#End Region
#Region "Arşiv Sevk İralesı Yanıt"
    ''' <summary>  Gönder </summary> 
    Public Async Function DespatchSendYanit(gonderici As GondericiInfo, xml As String, receiverPkAlias As String, Optional prefix As String = "") As Task(Of SendDecpatchYanitResult)
        ' Here the receipt XML arrives as plain text, and the prefix is optional, defaulting to an
        ' empty text.
        Dim obj As New SendDecpatchYanitResponse With {.receiptAdviceTypeUblString = Zip(xml), .prefix = prefix, .pkAlias = receiverPkAlias}
        Dim result As String = Await ExecuteAsync(_despatchSendYanitPath, obj, gonderici)

        Return JsonConvert.DeserializeObject(Of SendDecpatchYanitResult)(result, EBelgeConsts.JsonNullSetting)
    End Function

#End Region
#Region "Arşiv Sevk İralesı Document"

    Public Async Function DespatchGetPdf(gonderici As GondericiInfo, uid As String, isGelen As Boolean) As Task(Of GetZipRequest)
        Dim result As String = String.Empty
        If isGelen Then
            ' Same inbox or outbox choice as InvoiceGetPdf, with the uid appended as despatchETTN.
            result = ExecuteGet(_despatchGetPdfGelen & uid, gonderici)
        Else
            result = ExecuteGet(_despatchGetPdfGiden & uid, gonderici)
        End If

        Return JsonConvert.DeserializeObject(Of GetZipRequest)(result, EBelgeConsts.JsonNullSetting)
    End Function

    Public Async Function DespatchGetUbl(gonderici As GondericiInfo, uid As String, isGelen As Boolean) As Task(Of GetZipRequest)
        Dim result As String = String.Empty
        If isGelen Then
            ' Inbox or outbox UBL is chosen by isGelen, as in DespatchGetPdf.
            result = ExecuteGet(_despatchGetUblGelen & uid, gonderici)
        Else
            result = ExecuteGet(_despatchGetUblGiden & uid, gonderici)
        End If

        Return JsonConvert.DeserializeObject(Of GetZipRequest)(result, EBelgeConsts.JsonNullSetting)
    End Function

#End Region

#Region "Arşiv Sevk İralesı Status"
    Public Async Function DespatchGetStatus(gonderici As GondericiInfo, uid As String) As Task(Of DespatcGetStatusResultMySoft)
        ' A failed GET yields Nothing rather than a status object.
        Dim result As String = ExecuteGet(_despatchGetStatusPath & uid, gonderici)
        Return JsonConvert.DeserializeObject(Of DespatcGetStatusResultMySoft)(result, EBelgeConsts.JsonNullSetting)
    End Function

#End Region

#Region "Arşiv Sevk İralesı Document"

    Public Async Function DespatchGetDocumentList(gonderici As GondericiInfo, kacGunlukBelgeAlinacak As Integer) As Task(Of DespacthGetDocumentMyResult)
        Dim obj As New DespatchGetDocumentResponse(kacGunlukBelgeAlinacak)
        ' No type argument is given, so T is inferred as DespatchGetDocumentResponse.
        Dim result As String = Await ExecuteAsync(_despatchGetDocumentListPath, obj, gonderici)

        Return JsonConvert.DeserializeObject(Of DespacthGetDocumentMyResult)(result, EBelgeConsts.JsonNullSetting)
    End Function

#End Region
    ''' <summary>
    ''' Unlike ExecuteGet, the response body is returned whatever the status code, so callers also
    ''' deserialize error bodies. An empty text is returned when there is no access token or an
    ''' exception was thrown and logged.
    ''' </summary>
    Private Async Function ExecuteAsync(Of T)(path As String, obj As T, gonderici As GondericiInfo) As Task(Of String)
        Try
            ' This check shares _token with the GET helpers, so a token fetched here is reused by
            ' later GETs for the same sender until it expires.
            If IsNothing(_token) OrElse (Not (_token.isSuccessed)) OrElse Date.Now >= _tokenExpires OrElse _tokenKey <> gonderici.Key Then
                Auth(gonderici)
            End If
            If IsNothing(_token.access_token) Then
                Return String.Empty
            End If

            ' A Nothing obj sends an empty body typed as JSON instead of serializing.
            Dim stringContent As HttpContent = New StringContent(If(Not (IsNothing(obj)), JsonConvert.SerializeObject(obj), ""), Encoding.UTF8, "application/json")
            ' A new HttpClient is created and disposed for each request, and the bearer header
            ' goes on its default headers.
            Using client As HttpClient = New HttpClient()
                client.DefaultRequestHeaders.Add("Authorization", $"Bearer {_token.access_token}")

                ' Non-success statuses don't throw here. Only transport or read errors reach the
                ' catch.
                Dim responseMessage As HttpResponseMessage = Await client.PostAsync(path, stringContent)
                Return Await responseMessage.Content.ReadAsStringAsync()
            End Using
        Catch ex As Exception
            ' Only the exception message is logged, with no response body.
            Log.GetInstance.Log(ex.Message, "")
            Return String.Empty
        End Try
    End Function

End Class
