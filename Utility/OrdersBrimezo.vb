' Fetches pending orders from a remote POS API into Siparisler, returning True only when the
' response succeeds and deserializes to a list. It first awaits BiLogin's Init, then requires an
' empty IsError, a non-null Login and a non-empty token. Each failed check is logged and returns
' False. Any exception is logged together with the last response text.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Extensions
Imports Newtonsoft.Json

Public Class OrdersBrimezo
    Public Siparisler As List(Of BrimezoOrderInfo)
    Public Async Function GetOrders() As Task(Of boolean)
        Dim currentJson = ""
        try
            Await BiLogin.GetInstance.Init
            if BiLogin.GetInstance.IsError.ExEmpty()
                if IsNothing(BiLogin.GetInstance.Login)
                    LogFile.GetInstance.Log("IS Null BiLogin.GetInstance.Login")
                    Return False
                end if
                if BiLogin.GetInstance.Login.token.ExNotEmpty()
                    Using httpClient As New HttpClient(New HttpClientHandler With {.UseCookies = False})
                        httpClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("text/plain")) 
                        httpClient.DefaultRequestHeaders.Add("User-Agent", "pcpos")
                        ' The token is sent as a raw Cookie header; UseCookies is off so the
                        ' handler does not ignore this manually set header.
                        httpClient.DefaultRequestHeaders.Add("Cookie", String.Join(";", new string(){BiLogin.GetInstance.Login.token}))
                        ' The doubled braces in the interpolated string produce a literal {} as
                        ' the empty filters value.
                        Dim myUrl = $"https://{BiLogin.GetInstance.Login.api}/api/pos/bekleyen?filters={{}}"
                        Dim dataResponse As HttpResponseMessage = Await httpClient.GetAsync(myUrl)
                        currentJson = Await dataResponse.Content.ReadAsStringAsync()
                        ' Deserialization runs before the status check, so an error body that is
                        ' not a JSON list throws and reaches the Catch, which logs currentJson.
                        Siparisler = JsonConvert.DeserializeObject(Of List(Of BrimezoOrderInfo))(currentJson)
                        If Not dataResponse.IsSuccessStatusCode OrElse IsNothing(Siparisler) Then
                            LogFile.GetInstance.Log("OrdersBrimezo : " & currentJson, dataResponse.StatusCode.ToString)
                            Return False
                        End If
                    End Using
                    Return True
                Else
                    LogFile.GetInstance.Log("IS Null BiLogin.GetInstance.Login.token")
                    Return False
                end if
            Else
                LogFile.GetInstance.Log(BiLogin.GetInstance.IsError)
                Return False
            End If
        Catch ex As Exception
            LogFile.GetInstance.Log("OrdersBrimezo : " & If(Not IsNothing(currentJson), currentJson, ""), ex.Message)
            Return False
        End Try
    End Function
End Class
