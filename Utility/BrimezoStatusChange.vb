' Sends order status changes and a busyness level to a remote POS API over HTTPS. SetStatus maps
' each status value to an endpoint path and a request body, choosing a derived body type where the
' endpoint needs extra fields, then hands both to Execute. Execute and ChangeStatus follow the
' same sequence: await BiLogin's Init, check its error text, login object and token, then POST
' JSON with the token as the Cookie header. Failures are logged through LogFile rather than
' thrown, so callers of SetStatus cannot tell whether the request succeeded, while ChangeStatus
' reports the outcome as a Boolean.
Imports System.Dynamic
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports Extensions
Imports Newtonsoft.Json

Public Class BrimezoStatus
    ''' <summary>
    ''' Lazy(Of T) in its default thread-safe mode builds the single instance on the first
    ''' GetInstance call, and the private constructor stops other code from creating more.
    ''' </summary>
    Private Shared ReadOnly Lazy As New Lazy(Of BrimezoStatus)(Function() New BrimezoStatus())

    Public Shared ReadOnly Property GetInstance() As BrimezoStatus
        Get
            Return Lazy.Value
        End Get
    End Property

    Private Sub New()
    End Sub


    ''' <summary>
    ''' No request is sent when status matches none of the branches, because url stays empty. The
    ''' carrier arguments are read only by the YOLDA branch, and the reason only by the REDDEDILDI
    ''' branch.
    ''' </summary>
    Public Async Function SetStatus(byVal id As Long,
                                    byVal status As Enumlar.BrimezoStatus,
                                        Optional paketciId As Long = 0,
                                        Optional paketciAd As String = "",
                                        optional redSebebi as string="") As Task

        Dim body As StatusModel
        ' Every branch starts from id plus the store number taken from LoginInfo.s; branches that
        ' need extra fields copy these two values into a derived body.
        body = New StatusModel() With {.id = id, .storeId = LoginModel.GetInstance.LoginInfo.s}
        Dim url As String = String.Empty

        If status = Enumlar.BrimezoStatus.ONAYLANDI Then
            url = "/api/pos/kabul"
            body = New StatusModel() With {.id = id, .storeId = LoginModel.GetInstance.LoginInfo.s}

        ElseIf status = Enumlar.BrimezoStatus.HAZIRLANIYOR Then
            url = "/api/pos/basla"
        ElseIf status = Enumlar.BrimezoStatus.YOLDA Then
            url = "/api/pos/teslimatbasla"
            ' Example: YOLDA with id 42, paketciId 7 and paketciAd "X" posts a body with id 42,
            ' carrierId 7, carrierName "X" and the same storeId.
            body = New StatusModelYolda() With {.carrierName = paketciAd, .id = body.id,
                                                .storeId = body.storeId, .carrierId = paketciId}
        ElseIf status = Enumlar.BrimezoStatus.TESLIM_EDILDI Then
            url = "/api/pos/teslimedildi"
        ElseIf status = Enumlar.BrimezoStatus.REDDEDILDI Then
            url = "/api/siparis/reddet"
            ' Only the reject body carries a note; in every other branch notes stays Nothing and
            ' is serialized as null.
            body.notes = redSebebi
        ElseIf status = Enumlar.BrimezoStatus.IPTAL_EDILDI Then
            url = "/api/pos/teslimatsorun"
            body = New StatusModelIptal() With {.id = body.id, .storeId = body.storeId}
        End If
        If url.ExNotEmpty Then
            Await Execute(url, body)
        End If
    End Function

    ''' <summary>
    ''' The body is taken as Object, and JsonConvert serializes its runtime type, so the fields of
    ''' StatusModelYolda or StatusModelIptal appear in the JSON.
    ''' </summary>
    Private Async Function Execute(ByVal url As String,
                                   ByVal body As Object) As Task

        Dim cevap As String = String.Empty
        Try
            ' Init must finish before IsError and Login are read; each guard below logs a message
            ' and returns without sending when it fails.
            Await BiLogin.GetInstance.Init

            If BiLogin.GetInstance.IsError.ExEmpty Then
                If Not IsNothing(BiLogin.GetInstance.Login) Then
                    If BiLogin.GetInstance.Login.token.ExNotEmpty Then

                        url = "https://" & BiLogin.GetInstance.Login.api & url
                        Dim sJSON As String = JsonConvert.SerializeObject(body)
                        ' StringContent given only an encoding sends a text/plain; charset=utf-8
                        ' content type, which matches the Accept header.
                        Dim content As HttpContent = New StringContent(sJSON, Encoding.UTF8)
                        ' UseCookies is False so the handler sends the Cookie header added by hand
                        ' instead of using its own cookie container; a new client is created and
                        ' disposed on each call.
                        Using client = New Http.HttpClient(New Http.HttpClientHandler() With {.UseCookies = False})
                            client.DefaultRequestHeaders.Accept.Add(
                                New Headers.MediaTypeWithQualityHeaderValue("text/plain"))
                            client.DefaultRequestHeaders.Add("User-Agent", "pcpos")
                            ' Joining a one-element array yields that element, so the header value
                            ' is exactly the token.
                            client.DefaultRequestHeaders.Add("Cookie", String.Join(";", {BiLogin.GetInstance.Login.token}))

                            Dim response As HttpResponseMessage = Await client.PostAsync(url, content)
                            ' Only 200 counts as success; any other status, including other 2xx
                            ' codes, is logged with the URL, the JSON sent and the response text.
                            If response.StatusCode = HttpStatusCode.OK Then
                                ' tamamdır
                            Else
                                cevap = Await response.Content.ReadAsStringAsync
                                LogFile.GetInstance.Log("BrimezoStatus : " & url & sJSON & If(
                                    Not IsNothing(cevap), cevap, ""), "")

                            End If
                        End Using
                    Else
                        LogFile.GetInstance.Log("IS Null BiLogin.GetInstance.Login.token", "")
                    End If
                Else
                    LogFile.GetInstance.Log("IS Null BiLogin.GetInstance.Login", "")
                End If
            Else
                LogFile.GetInstance.Log(BiLogin.GetInstance.IsError, "")
            End If
        Catch ex As Exception
            LogFile.GetInstance.Log("BrimezoStatus : " & If(Not IsNothing(cevap), cevap, ""), ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Posts stt wrapped as {"status": stt} to the fixed /api/pos/yogunluk path, using the same
    ''' login checks and headers as Execute. It returns True only for a 200 response; each guard
    ''' failure, non-200 response or exception gives False.
    ''' </summary>
    Public Async Function ChangeStatus(ByVal stt As Integer) As Task(Of Boolean)

        Dim cevap As String = String.Empty
        Try
            Await BiLogin.GetInstance.Init

            If BiLogin.GetInstance.IsError.ExEmpty Then
                If Not IsNothing(BiLogin.GetInstance.Login) Then
                    If BiLogin.GetInstance.Login.token.ExNotEmpty Then

                        Dim content As HttpContent = New StringContent(JsonConvert.SerializeObject(New Statu(stt)), Encoding.UTF8)
                        Using client = New Http.HttpClient(New Http.HttpClientHandler() With {.UseCookies = False})

                            client.DefaultRequestHeaders.Accept.Add(
                                    New Headers.MediaTypeWithQualityHeaderValue("text/plain"))
                            client.DefaultRequestHeaders.Add("User-Agent", "pcpos")
                            client.DefaultRequestHeaders.Add("Cookie", String.Join(";", {BiLogin.GetInstance.Login.token}))


                            Dim response As HttpResponseMessage =
                                    Await client.PostAsync("https://" & BiLogin.GetInstance.Login.api & "/api/pos/yogunluk",
                                                               content)
                            If response.StatusCode = HttpStatusCode.OK Then
                                Return True
                            Else
                                ' The non-200 response text is read into cevap, but this path
                                ' returns False without logging it.
                                cevap = Await response.Content.ReadAsStringAsync
                                Return False
                            End If
                        End Using
                    Else
                        LogFile.GetInstance.Log("IS Null BiLogin.GetInstance.Login.token", "")
                        Return False
                    End If
                Else
                    LogFile.GetInstance.Log("IS Null BiLogin.GetInstance.Login", "")
                    Return False
                End If
            Else
                LogFile.GetInstance.Log(BiLogin.GetInstance.IsError, "")
                Return False
            End If
        Catch ex As Exception
            LogFile.GetInstance.Log("BrimezoStatus : " & If(Not IsNothing(cevap), cevap, ""), ex.Message)
            Return False
        End Try
    End Function
End Class

''' <summary>
''' JSON body for status requests; Newtonsoft serializes these public fields under exactly these
''' names.
''' </summary>
Friend Class StatusModel

    Public storeId As Integer

    Public id As Long

    Public notes As String

End Class

Friend Class StatusModelYolda
    Inherits StatusModel
    Public carrierId As Long
    Public carrierName As String
End Class

Friend Class StatusModelIptal
    Inherits StatusModel
    ''' <summary>
    ''' SetStatus never assigns this field, so every cancellation request carries its initializer
    ''' value.
    ''' </summary>
    Public problem As Integer = 5
End Class

Friend Class Statu

    Sub New(ByVal status As Integer)
        Me.status = status
    End Sub

    Public status As Integer

End Class
