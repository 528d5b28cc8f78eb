''' <summary>
''' Holds succeed, message, errorCode, afterValue and a Data object with invoiceETTN and docNo.
''' invoiceId and invoiceUUID read these through ?., so they give Nothing when data is Nothing.
''' GetErrorMessage joins message and errorCode with a space, so "Bad" and "E1" give "Bad E1".
''' </summary>
Public Class SendInvoiceResult

        Public Property data As Data
        Public Property succeed As Boolean
        Public Property message As String
        Public Property errorCode As String
        Public Property afterValue As Integer

        Public ReadOnly Property invoiceId As String
            Get
                Return data?.docNo
            End Get
        End Property

        Public ReadOnly Property invoiceUUID As String
            Get
                Return data?.invoiceETTN
            End Get
        End Property

        Public Function GetErrorMessage() As String
            Return message & " " & errorCode
        End Function

        Public Function IsSucces() As Boolean
            Return succeed
        End Function

    End Class

    Public Class Data
        Public Property invoiceETTN As String
        Public Property docNo As String
    End Class
