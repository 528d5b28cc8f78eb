' Holds one order's header data and loads its product lines from the web API. GetAddres joins the
' non-empty address parts into one printable line. GetRows first runs BiLogin's Init so that a
' current session exists. It then sends orderId as a filter with the stored session cookie and
' fills Products from the reply. It reports success as a Boolean and logs each failure path
' instead of throwing.
Imports Extensions
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports System.Threading.Tasks

Public Class BrimezoOrderInfo
    Public Property orderId As Long
    Public Property tenantId As Integer
    Public Property storeId As Integer
    Public Property restaurantName As String
    Public Property paymentType As Integer
    Public Property paymentName As String
    Public Property orderTotal As Decimal
    Public Property missingTotal As Decimal
    Public Property customerName As String
    Public Property customerId As Integer
    Public Property customerPhone As String
    Public Property city As String
    Public Property region As String
    Public Property address As String
    Public Property addressId As Integer
    Public Property addressDescription As String
    Public Property addressBuildingNumberName As String
    Public Property addressFloorNumber As String
    Public Property addressDoorNumber As String
    Public Property deliveryTimeRangeBegin As Date
    Public Property deliveryTimeRangeEnd As Date
    Public Property deliveryType As Integer
    Public Property status As Integer
    Public Property statusName As String
    Public Property updatedAt As Date
    Public Property actions As List(Of Integer)
    Public Property orderNote As String
    Public Property tableCode As Long
    Public Property cargoFee As Decimal
    Public Property bagFee As Decimal
    Public Property deliveryFee As Decimal
    Public Property invoiceAddress As String
    Public Property invoiceCity As String
    Public Property invoiceDistrict As String
    Public Property invoiceTitle As String
    Public Property invoiceTaxOffice As String
    Public Property invoiceTaxNr As String
    Public Property customerEMail As String
    ''' <summary>
    ''' Filled by GetRows; it may hold a deserialized list even when GetRows returns False for a
    ''' non-success status.
    ''' </summary>
    Public Property Products As List(Of OrderRow)
    ''' <summary>
    ''' Appends each part only when ExNotEmpty holds for it, with labels before the building, floor,
    ''' door and directions. For example, address X, building 5, floor 2, region R and city C with
    ''' the rest empty give "X No :5 Kat :2 R / C".
    ''' </summary>
    Public Function GetAddres() As String
        Dim tmp As String = address
        If addressBuildingNumberName.ExNotEmpty Then tmp = tmp & " No :" & addressBuildingNumberName
        If addressFloorNumber.ExNotEmpty Then tmp = tmp & " Kat :" & addressFloorNumber
        If addressDoorNumber.ExNotEmpty Then tmp = tmp & " Daire :" & addressDoorNumber
        If addressDescription.ExNotEmpty Then tmp = tmp & " Tarif :" & addressDescription

        If region.ExNotEmpty Then tmp = tmp & " " & region
        If city.ExNotEmpty Then tmp = tmp & " / " & city
        Return tmp
    End Function

    Public Async Function GetRows() As Task(Of Boolean)

        Dim responseText As String = String.Empty
        Try
            ' Init must run first, because it refreshes or reuses the session, and the three
            ' checks below read the state it leaves on the shared instance.
            Await BiLogin.GetInstance.Init()

            If BiLogin.GetInstance.IsError.ExEmpty Then

                If IsNothing(BiLogin.GetInstance.Login) = False Then
                    If BiLogin.GetInstance.Login.token.ExNotEmpty Then


                        Dim getOrder As String = JsonConvert.SerializeObject(New GetOrder(orderId))

                        ' Cookie handling is off so the Cookie header added by hand is sent as
                        ' set, rather than managed by a cookie container.
                        Dim handler As New HttpClientHandler() With {.UseCookies = False}

                        Using client As New HttpClient(handler)
                            client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("text/plain"))
                            client.DefaultRequestHeaders.Add("User-Agent", "pcpos")
                            client.DefaultRequestHeaders.Add("Cookie", String.Join(";", BiLogin.GetInstance.Login.token))
                            ' The JSON of GetOrder(orderId) is placed directly as the filters
                            ' query value, against the api host returned by login.
                            Dim response = Await client.GetAsync("https://" & BiLogin.GetInstance.Login.api & "/api/siparis/urunler?filters=" & getOrder)
                            responseText = Await response.Content.ReadAsStringAsync()

                            Products = JsonConvert.DeserializeObject(Of List(Of OrderRow))(responseText)
                            ' Deserialization happens before the status check, so an error body
                            ' that is not a JSON array throws and is logged by the catch instead.
                            If Not response.IsSuccessStatusCode OrElse IsNothing(Products) Then
                                LogFile.GetInstance.Log("BrimezoOrderModel : " & responseText, response.StatusCode.ToString)
                                Return False
                            End If

                        End Using
                        Return True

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
            ' responseText is logged as well, so the raw reply is kept when parsing fails.
            LogFile.GetInstance.Log("BrimezoOrderModel : " & If(Not IsNothing(responseText), responseText, ""), ex.Message)
            Return False
        End Try

    End Function

End Class
