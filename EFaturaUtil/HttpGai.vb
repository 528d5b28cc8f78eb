' Wraps the JSON-over-HTTP e-invoice integration service for senders described by GondericiInfo:
' sending UBL invoices, reading inbox and outbox documents and statuses, accepting or rejecting
' incoming invoices, and checking or downloading the registered-user list. Every public call
' builds a request object and passes it to ExecuteAsync. ExecuteAsync first makes sure a bearer
' token exists for the current sender, logging in through _loginAsync if needed, then posts the
' serialized request and deserializes the reply. The token and the sender key it belongs to are
' shared state on the single instance, so calls for different senders in turn cause a fresh login
' each time the sender changes.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Configuration
Imports Extensions.Extensions
Imports Newtonsoft.Json
Imports System.Linq
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports Utility

Public Class HttpGai

    ''' <summary>
    ''' Result of the last login attempt; a failed attempt also lands here, with status False, so
    ''' the next call logs in again.
    ''' </summary>
    Private _token As GaiResponseToken
    ''' <summary>
    ''' Key of the sender the token in _token was requested for; compared with each caller's Key to
    ''' detect a sender switch.
    ''' </summary>
    Private _tokenKey As String
    ''' <summary>
    ''' Scratch folder used only by CustomerListAsync to unpack the downloaded user-list archive.
    ''' </summary>
    Private _tempPath As String

#Region "Path"
    ''' <summary>
    ''' Every endpoint starts on the test host; the constructor strips "-test" from each one to
    ''' target the live host.
    ''' </summary>
    Private _loginPath As String = "https://integration-test.gai.com.tr/api/IntegrationKullanici/Login"
    Private _customerPath As String = "https://integration-test.gai.com.tr/api/IntegrationGibKullaniciListe/CheckUser"
    Private _gibInvoiceCustomerListPath As String = "https://integration-test.gai.com.tr/api/IntegrationGibKullaniciListe/GetGibUserListFile"
    Private _getCustomerPath = "https://integration-test.gai.com.tr/api/IntegrationGibKullaniciListe/CheckUserDetail"

    Private _sendInvoicePath = "https://integration-test.gai.com.tr/api/IntegrationGidenFatura/CreateUbl"
    Private _getInvoiceListPath = "https://integration-test.gai.com.tr/api/IntegrationGelenFatura/GetAllNewInboxInvoice"
    Private _invoiceGetStatusPath = "https://integration-test.gai.com.tr/api/IntegrationGidenFatura/GetOutboxInvoiceStatus"


    Private _gtGidenUblPath = "https://integration-test.gai.com.tr/api/IntegrationGidenFatura/GetUblXmlOutboxInvoice"
    Private _gtGelenUblPath = "https://integration-test.gai.com.tr/api/IntegrationGelenFatura/GetUblXmlInboxInvoice"

    Private _gtGidenPdfPath = "https://integration-test.gai.com.tr/api/IntegrationGidenFatura/DownloadOutboxInvoice"
    Private _gtGelenPdfPath = "https://integration-test.gai.com.tr/api/IntegrationGelenFatura/DownloadInboxInvoice"

    Private _invoiceRedKabulPath = "https://integration-test.gai.com.tr/api/IntegrationGelenFatura/SendInvoiceResponse"

    Private _invoiceSaveDataPath = "https://integration-test.gai.com.tr/api/IntegrationGelenFatura/IsMarkReadInvoice"

#End Region

#Region "Singleton"
    ''' <summary>
    ''' Lazy defers construction, and with it the configuration read and path rewriting, until
    ''' GetInstance is first used, and builds only one instance.
    ''' </summary>
    Private Shared ReadOnly Lazy As Lazy(Of HttpGai) = New Lazy(Of HttpGai)(Function() New HttpGai)

    Public Shared ReadOnly Property GetInstance As HttpGai
        Get
            Return Lazy.Value
        End Get
    End Property
#End Region

    Private Sub New()
        ' The switch to live endpoints needs the GaiTest setting to be present and, upper-cased,
        ' not equal to EVET. A missing setting therefore keeps the test host, and "evet" also
        ' stays on test because ToUpper turns it into EVET.
        If Not IsNothing(ConfigurationManager.AppSettings("GaiTest")) AndAlso ConfigurationManager.AppSettings("GaiTest").ToString.ToUpper <> "EVET" Then
            _loginPath = _loginPath.Replace("-test", "")
            _customerPath = _customerPath.Replace("-test", "")
            _gibInvoiceCustomerListPath = _gibInvoiceCustomerListPath.Replace("-test", "")

            _getCustomerPath = _getCustomerPath.Replace("-test", "")
            _sendInvoicePath = _sendInvoicePath.Replace("-test", "")
            _getInvoiceListPath = _getInvoiceListPath.Replace("-test", "")
            _invoiceGetStatusPath = _invoiceGetStatusPath.Replace("-test", "")

            _gtGidenUblPath = _gtGidenUblPath.Replace("-test", "")
            _gtGelenUblPath = _gtGelenUblPath.Replace("-test", "")

            _gtGidenPdfPath = _gtGidenPdfPath.Replace("-test", "")
            _gtGelenPdfPath = _gtGelenPdfPath.Replace("-test", "")

            _invoiceRedKabulPath = _invoiceRedKabulPath.Replace("-test", "")

            _invoiceSaveDataPath = _invoiceSaveDataPath.Replace("-test", "")

        End If
        ' _tempPath has no other assignment, so this always sets it to the Temp folder under
        ' EBelgeConsts.Klasor.
        If _tempPath.ExEmpty Then
            _tempPath = System.IO.Path.Combine(EBelgeConsts.GetInstance.Klasor, "Temp")
        End If
    End Sub

    ''' <summary>
    ''' UTF-8 bytes then Base64, so non-ASCII characters survive; for example "ab" becomes "YWI=".
    ''' </summary>
    Private Function _base64Encode(ByVal plainText As String) As String
        Dim plainTextBytes = Encoding.UTF8.GetBytes(plainText)
        Return Convert.ToBase64String(plainTextBytes)
    End Function

    ''' <summary>
    ''' isGelen picks the inbox UBL endpoint when True and the outbox one when False; the same uid
    ''' is sent as the ETTN in either case.
    ''' </summary>
    Public Async Function InvoiceGet(ByVal gonderici As GondericiInfo, ByVal uid As String, ByVal type As String, ByVal isGelen As Boolean) As Task(Of GaiResponse(Of String))
        Dim request = New GaiRequestEttn(uid)
        Return Await ExecuteAsync(Of GaiRequestEttn, GaiResponse(Of String))(gonderici, If(isGelen, _gtGelenUblPath, _gtGidenUblPath), request)

    End Function

    Public Async Function InvoiceGetPdf(ByVal gonderici As GondericiInfo, ByVal uid As String, ByVal isGelen As Boolean) As Task(Of GaiResoncePdf)
        Dim request = New GaiRequestPdf(uid)
        Return Await ExecuteAsync(Of GaiRequestPdf, GaiResoncePdf)(gonderici, If(isGelen, _gtGelenPdfPath, _gtGidenPdfPath), request)
    End Function

    ''' <summary>
    ''' The same list of identifiers is sent both as reference numbers and as ETTNs, so the caller
    ''' can pass either kind.
    ''' </summary>
    Public Async Function InvoiceGetStatus(ByVal gonderici As GondericiInfo, ByVal uid As List(Of String)) As Task(Of GaiResponse(Of List(Of GaiResponseInvoiseStatus)))
        Dim request = New GaiRequestInvoigeGetStatus With {.refNoList = uid, .ettnList = uid}
        Return Await ExecuteAsync(Of GaiRequestInvoigeGetStatus, GaiResponse(Of List(Of GaiResponseInvoiseStatus)))(gonderici, _invoiceGetStatusPath, request)
    End Function

    ''' <summary>
    ''' Red and Kabul post to the same response endpoint; only the request built by the matching
    ''' GaiRequestSetStatus factory differs.
    ''' </summary>
    Public Async Function Red(ByVal gonderici As GondericiInfo, ByVal uid As String) As Task(Of GaiResponse(Of String))
        Dim request = GaiRequestSetStatus.Red(uid)
        Return Await ExecuteAsync(Of GaiRequestSetStatus, GaiResponse(Of String))(gonderici, _invoiceRedKabulPath, request)
    End Function

    Public Async Function Kabul(ByVal gonderici As GondericiInfo, ByVal uid As String) As Task(Of GaiResponse(Of String))
        Dim request = GaiRequestSetStatus.Kabul(uid)
        Return Await ExecuteAsync(Of GaiRequestSetStatus, GaiResponse(Of String))(gonderici, _invoiceRedKabulPath, request)
    End Function

    Public Async Function GetInvoiceListAsync(ByVal gonderici As GondericiInfo) As Task(Of GaiResponseInvoiceList)
        Dim request = New GaiRequestInvoiceList
        Return Await ExecuteAsync(Of GaiRequestInvoiceList, GaiResponseInvoiceList)(gonderici, _getInvoiceListPath, request)
    End Function


    Public Async Function SetInvoiceSaveDate(ByVal gonderici As GondericiInfo, gaiRequestInvoiceSaveData As GaiRequestInvoiceSaveData) As Task(Of GaiResponse(Of Object))
        Return Await ExecuteAsync(Of GaiRequestInvoiceSaveData, GaiResponse(Of Object))(gonderici, _invoiceSaveDataPath, gaiRequestInvoiceSaveData)
    End Function

    ''' <summary>
    ''' The UBL text is Base64-encoded before sending, the document's Uid travels as refNo, and
    ''' receiverPkAlias picks the receiver's mailbox.
    ''' </summary>
    Public Async Function InvoiceSend(ByVal gonderici As GondericiInfo, xml As XmlDonus, receiverPkAlias As String) As Task(Of GaiResponseInvoice)
        Dim request As GaiRequestSendInvoice = New GaiRequestSendInvoice With {
            .ublXml = _base64Encode(xml.Xml),
            .refNo = xml.Uid,
            .alias = receiverPkAlias
        }

        Return Await ExecuteAsync(Of GaiRequestSendInvoice, GaiResponseInvoice)(gonderici, _sendInvoicePath, request)
    End Function

    ''' <summary>
    ''' Both customer checks send the tax number with a document type ("Invoice" here,
    ''' "DespatchAdvice" in HasCustomerDespatchAsync) to the same check endpoint and return the
    ''' Boolean in data.
    ''' </summary>
    Public Async Function HasCustomerInvoice(ByVal gonderici As GondericiInfo, ByVal vkn As String) As Task(Of Boolean)
        Dim request = New GaiRequestHasCustomer(vkn, "Invoice")
        Dim retval = Await ExecuteAsync(Of GaiRequestHasCustomer, GaiResponse(Of Boolean))(gonderici, _customerPath, request)
        Return retval.data
    End Function

    Public Async Function GetCustomerInvoice(ByVal gonderici As GondericiInfo, ByVal vkn As String) As Task(Of String)
        Dim request = New GaiRequestHasCustomer(vkn, "Invoice")
        Dim retval = Await ExecuteAsync(Of GaiRequestHasCustomer, GaiResponse(Of GibResponseCostomerDto))(gonderici, _getCustomerPath, request)

        ' If the call failed or the number is not registered, there is no title and Nothing is
        ' returned.
        Return retval?.data?.title
    End Function

    Public Async Function HasCustomerDespatchAsync(gonderici As GondericiInfo, vkn As String) As Task(Of Boolean)
        Dim request = New GaiRequestHasCustomer(vkn, "DespatchAdvice")
        Dim retval = Await ExecuteAsync(Of GaiRequestHasCustomer, GaiResponse(Of Boolean))(gonderici, _customerPath, request)
        Return retval.data
    End Function

    Public Async Function CustomerListAsync(gonderici As GondericiInfo) As Task(Of List(Of EFaturaMusteri))
        ' The list comes back as a Base64 string in data holding a zip archive, which is expected
        ' to contain newUserPkList.xml.
        Dim response = Await ExecuteAsync(Of GaiRequestEmpty, GaiResponse(Of String))(gonderici, _gibInvoiceCustomerListPath, New GaiRequestEmpty)
        ' A failed call gives no list, as the other calls give no result.
        If IsNothing(response?.data) Then Return Nothing

        Dim xmlPath = IO.Path.Combine(_tempPath, "newUserPkList.xml")
        Dim zipFilePath = IO.Path.Combine(_tempPath, "userlist.zip")
        ' Leftover files from an earlier run are removed first, so a stale XML cannot be read if
        ' extraction produces no new one.
        Utility.Filing.GetInstance.DeleteFile(zipFilePath)
        Utility.Filing.GetInstance.DeleteFile(xmlPath)
        IO.Directory.CreateDirectory(_tempPath)
        IO.File.WriteAllBytes(zipFilePath, System.Convert.FromBase64String(response.data))
        Utility.ZipFileManeger.GetInstance.ExtractToDirectory(zipFilePath, _tempPath)
        Dim list As List(Of EFaturaMusteri) = New List(Of EFaturaMusteri)
        ' If the archive held no newUserPkList.xml, the method returns an empty list rather than
        ' Nothing.
        If File.Exists(xmlPath) Then
            Dim ser = New XmlSerializer(GetType(UserList))
            Dim users As UserList
            Using sr As IO.TextReader = New IO.StreamReader(xmlPath, Encoding.UTF8, True)
                users = ser.Deserialize(sr)
            End Using
            If Not IsNothing(users) Then
                ' Only the first alias of each user is read, and both FirstCreationTime and
                ' RegisterTime come from the user's first creation time. IsExist is True when the
                ' alias's DeletionTime has year 1, that is the default DateTime value, meaning no
                ' deletion was recorded.
                For Each item In users.User
                    Dim musteri = New EFaturaMusteri With {
                            .Aliass = item.Documents.Document.Alias(0).Name,
                            .AliasCrateDate = item.Documents.Document.Alias(0).CreationTime,
                            .FirstCreationTime = item.FirstCreationTime,
                            .IsExist = item.Documents.Document.Alias(0).DeletionTime.Year = 1,
                            .RegisterTime = item.FirstCreationTime,
                            .TaxPersonelId = item.Identifier.ToString,
                            .Type = item.Type,
                            .Name = item.Title
                        }
                    list.Add(musteri)
                Next
            End If
        End If
        ' The archive and XML are deleted again after reading, so the temp folder keeps no copy of
        ' the list.
        Utility.Filing.GetInstance.DeleteFile(zipFilePath)
        Utility.Filing.GetInstance.DeleteFile(xmlPath)
        Return list
    End Function


    ''' <summary>
    ''' Generic over the request type T and the expected reply type M. Any exception, including one
    ''' from a failed login that left no access token, is logged and the caller receives the default
    ''' of M, Nothing for the reference reply types used here.
    ''' </summary>
    Private Async Function ExecuteAsync(Of T, M)(gonderici As GondericiInfo, path As String, obj As T) As Task(Of M)
        Dim retval As M
        Try

            ' The token lives on the shared singleton, with the Key of the sender it was taken for.
            ' It logs in again when there is no token, the last login failed (status False),
            ' hasTokenTime reports it unusable, or the call is for another sender.
            If IsNothing(_token) OrElse IsNothing(_token.jwtToken) OrElse IsNothing(_token.jwtToken.accessToken) OrElse Not _token.status OrElse Not _token.jwtToken.hasTokenTime OrElse _tokenKey <> gonderici.Key Then
                Await _loginAsync(gonderici)
            End If

            Dim responseMessage As Http.HttpResponseMessage = Nothing
            ' A Nothing request is sent as an empty body. The content type stays application/json
            ' either way.
            Dim json As HttpContent = New StringContent(If(Not IsNothing(obj), JsonConvert.SerializeObject(obj), ""), Encoding.UTF8, "application/json")
            Using httpClient As New HttpClient
                ' A new HttpClient is created for each call and carries the token only on that
                ' instance's default headers.
                httpClient.DefaultRequestHeaders.Add("Authorization", "Bearer " & _token.jwtToken.accessToken)
                responseMessage = Await httpClient.PostAsync(path, json)
                Dim contentString = Await responseMessage.Content.ReadAsStringAsync
                ' The body is deserialized whatever the HTTP status code is, so an error reply
                ' becomes an M with only the fields the error JSON happens to share.
                retval = JsonConvert.DeserializeObject(Of M)(contentString)
            End Using
        Catch ex As Exception
            Log.GetInstance.Log(ex.Message)
        End Try
        Return retval
    End Function

    Private Async Function _loginAsync(ByVal gonderici As GondericiInfo) As Task
        Dim contentString As String = String.Empty
        ' The key is stored before the login is tried, so after a failure the sender still
        ' matches, and only the False status on the stored token forces the next retry.
        _tokenKey = gonderici.Key
        Try
            Dim request = New GaiLoginRequest(gonderici.FaturaFirmaKodu, gonderici.FaturaSifre)
            Dim responseMessage As Http.HttpResponseMessage = Nothing
            Dim json As HttpContent = New StringContent(If(Not IsNothing(request), JsonConvert.SerializeObject(request), ""), Encoding.UTF8, "application/json")
            Using httpClient As New HttpClient
                httpClient.DefaultRequestHeaders.Accept.Add(New Net.Http.Headers.MediaTypeWithQualityHeaderValue("application/json"))
                responseMessage = Await httpClient.PostAsync(_loginPath, json)
                contentString = Await responseMessage.Content.ReadAsStringAsync
                ' Any non-200 reply is treated as bad credentials: the body is logged and a token
                ' with status False and the status code as message is stored instead of
                ' deserializing.
                If responseMessage.StatusCode <> HttpStatusCode.OK Then
                    Log.GetInstance.Log("Status : GAI kullanici bilgilerini kontrol ediniz" & If(Not IsNothing(contentString), contentString, responseMessage.StatusCode))
                    _token = New GaiResponseToken With {.status = False, .message = responseMessage.StatusCode}
                Else
                    ' On 200 the body is trusted as a token; its own status and jwtToken fields
                    ' decide whether ExecuteAsync accepts it on the next check.
                    _token = JsonConvert.DeserializeObject(Of GaiResponseToken)(contentString)
                End If
            End Using
        Catch ex As Exception
            Log.GetInstance.Log(ex.Message, "Status : " & If(Not IsNothing(contentString), contentString, ex.Message))
            ' Network or parsing failures also leave a False-status token behind, so the next
            ' ExecuteAsync tries a new login rather than reusing the old token.
            _token = New GaiResponseToken With {.status = False, .message = ex.Message}
        End Try
    End Function
End Class
