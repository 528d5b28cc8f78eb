' Sends product cards and shelf stock amounts to a remote HTTPS API as JSON and reports each
' outcome as a ResultBrimezo instead of throwing. SendProduct and SendStock reject a null or empty
' list, serialize the rest compactly and hand it to Execute. On every call, Execute awaits Init on
' the shared BiLogin instance, builds the full URL from its api host and sends its token as a
' Cookie header. A ResultBrimezo from the parameterless constructor means success.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Extensions
Imports Newtonsoft.Json

Public Class BrimezoSend

    Public Shared Async Function SendProduct(body As List(Of BrimezoUrun)) As Task(Of ResultBrimezo)
        ' Execute puts the host from the login in front of the path once Init has run.
        Dim url As String = "/api/satis/urunkart"
        ' A null or empty list fails here, before login or any network call.
        If IsNothing(body) OrElse body.Count.Equals(0) Then Return New ResultBrimezo("Liste bos Send product")
        ' Ignoring nulls drops unset properties from the payload instead of sending them as null.
        Dim jsonText As String = Newtonsoft.Json.JsonConvert.SerializeObject(body, Formatting.None, New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore})
        Return Await Execute(url, jsonText)
    End Function

    Public Shared Async Function SendStock(body As List(Of BrimezoStokMiktar)) As Task(Of ResultBrimezo)
        Dim url As String = "/api/satis/rafmiktar"
        If IsNothing(body) OrElse body.Count.Equals(0) Then Return New ResultBrimezo("Liste Bos SendStock")
        Dim jsonText As String = Newtonsoft.Json.JsonConvert.SerializeObject(body, Formatting.None, New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore})
        Return Await Execute(url, jsonText)
    End Function


    ''' <summary>
    ''' Every failure, whether thrown or not, comes back as a failed ResultBrimezo rather than
    ''' an exception.
    ''' </summary>
    Private Shared Async Function Execute(url As String, jsonText As String) As Task(Of ResultBrimezo)
        Dim responseText As String = String.Empty
        Try
            ' Init runs on every send; the checks that follow fail the call if it recorded an
            ' error or left no login or token.
            Await BiLogin.GetInstance.Init()
            If Not BiLogin.GetInstance.IsError.ExEmpty Then Return New ResultBrimezo(BiLogin.GetInstance.IsError)
            If IsNothing(BiLogin.GetInstance.Login) Then Return New ResultBrimezo("IS Null BiLogin.GetInstance.Login")
            If Not BiLogin.GetInstance.Login.token.ExNotEmpty Then Return New ResultBrimezo("IS Null BiLogin.GetInstance.Login.token")
            url = $"https://{BiLogin.GetInstance.Login.api}{url}"
            Dim content As HttpContent = New StringContent(jsonText, Encoding.UTF8)
            ' Cookie handling is off on the handler, so the Cookie header added by hand below is
            ' what goes out.
            Dim handler As New HttpClientHandler() With {.UseCookies = False}
            Using client As New HttpClient(handler)
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("text/plain"))

                client.DefaultRequestHeaders.Add("User-Agent", "pcpos")
                ' String.Join over a one-element array yields the token unchanged.
                client.DefaultRequestHeaders.Add("Cookie", String.Join(";", {BiLogin.GetInstance.Login.token}))

                Dim response = Await client.PostAsync(url, content)

                ' Only 200 counts as success; any other status, including other 2xx codes, fails
                ' with the URL, the request JSON and the response body joined together.
                If Not response.StatusCode = HttpStatusCode.OK Then
                    responseText = Await response.Content.ReadAsStringAsync
                    Return New ResultBrimezo($"BrimezoSend : {url}{jsonText}{If(Not IsNothing(responseText), responseText, "")}")
                Else
                    Return New ResultBrimezo
                End If
            End Using
        Catch ex As Exception
            ' responseText is only filled for a non-OK status, so an exception raised earlier
            ' reports just the URL and the exception message.
            Return New ResultBrimezo($"BrimezoSend : {url}{If(Not IsNothing(responseText), responseText, "")}{vbNewLine} Execption Message : {ex.Message}")
        End Try
    End Function
End Class

''' <summary>
''' Status starts True with an empty message, and only the string constructor makes it False.
''' </summary>
Public Class ResultBrimezo
    Public Status As Boolean = True
    Public ErrorMessage As String = String.Empty

    Public Sub New()

    End Sub
    Public Sub New(errormessage As String)
        Me.Status = False
        Me.ErrorMessage = errormessage
    End Sub
End Class
