' Keeps one shared login session for a web API. Init reads credentials from LoginModel, reuses the
' stored LoginResult while its until time is in the future, and otherwise posts the credentials as
' JSON and stores the parsed result with a session cookie from the response. Callers run Init,
' then check IsError and Login before using Login.api and Login.token.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json
Imports System.Threading.Tasks

Public Class BiLogin
    Public Login As LoginResult
    ''' <summary>
    ''' Cleared at the start of each Init; set on undefined credentials, a missing api or an
    ''' exception, but not on a non-OK status.
    ''' </summary>
    Public IsError As String

    ''' <summary>
    ''' Lazy defers construction to the first GetInstance access and creates a single instance
    ''' shared by all callers.
    ''' </summary>
    Private Shared ReadOnly Lazy As New Lazy(Of BiLogin)(Function() New BiLogin())

    Public Shared ReadOnly Property GetInstance As BiLogin
        Get
            Return Lazy.Value
        End Get
    End Property
    Private Sub New()

    End Sub
    Public Async Function Init() As Task

        Dim loginResponse As String = String.Empty
        Try
            IsError = String.Empty
            If LoginModel.GetInstance.Tanimli = False Then
                IsError = "App.config ten brimezo bilgileritanimsiz"
                LogFile.GetInstance.Log(IsError, "")
                Login = Nothing
                Exit Function
            End If

            If IsNothing(Login) = False Then

                ' A session whose until time is still ahead is reused without sending a request.
                If Login.until > Date.Now Then Exit Function

            End If

            Dim loginInfo As LooginInfo = LoginModel.GetInstance.LoginInfo
            Dim loginJson As New StringContent(JsonConvert.SerializeObject(loginInfo), Encoding.UTF8)

            Using loginHttpClient As New HttpClient
                loginHttpClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("text/plain"))
                loginHttpClient.DefaultRequestHeaders.Add("User-Agent", "pcpos")
                Dim LoginHttpResponseMessage = Await loginHttpClient.PostAsync("https://" & loginInfo.u & "/api/pos/login?c=" & loginInfo.c, loginJson)
                loginResponse = Await LoginHttpResponseMessage.Content().ReadAsStringAsync()
                If LoginHttpResponseMessage.StatusCode = HttpStatusCode.OK Then

                    Login = JsonConvert.DeserializeObject(Of LoginResult)(loginResponse)

                    If Not IsNothing(Login.api) Then
                        ' Keeps only the name=value part of the first Set-Cookie header, plus a
                        ' trailing semicolon; if the header is absent, GetValues throws and the
                        ' catch clears Login.
                        Login.token = LoginHttpResponseMessage.Headers.GetValues("set-cookie")(0).Split(";")(0) & ";"
                    Else
                        IsError = "App.config ten brimezo bilgilerini kotrol ediniz"
                        LogFile.GetInstance.Log(IsError, "")

                    End If

                Else
                    LogFile.GetInstance.Log("Bi Login : " & If(Not IsNothing(loginResponse), loginResponse, LoginHttpResponseMessage.StatusCode))
                End If
            End Using
        Catch ex As Exception
            Dim innerError As String = ex.Message & "  " & If(IsNothing(ex.InnerException), "", ex.InnerException.ToString)
            IsError = innerError
            Login = Nothing
            LogFile.GetInstance.Log("Bi Login : " & If(Not IsNothing(loginResponse), loginResponse, ""), innerError)
        End Try

    End Function

End Class
