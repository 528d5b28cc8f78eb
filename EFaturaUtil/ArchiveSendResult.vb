' Plain property classes describe an e-archive invoice send result, a request for fetching an
' invoice, and a stored invoice record. ArchiveSendResult judges its own status text against a
' shared table of Turkish messages. Its first constructor call fills that table, and every later
' instance reuses it. The other two classes carry data only, apart from the request's constructor
' and defaults.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography.X509Certificates.X509Certificate2
Imports System.Security.Cryptography
Imports Newtonsoft.Json.Serialization

''' <summary>
''' dönüş sonuçları
''' </summary>
Public Class ArchiveSendResult
    Property invoiceId As String
    Property invoiceUUID As String
    Property envelopeUUID As String
    Property senderGbAlias As String
    Property receiverPkAlias As String
    Property status As String
    Property statusEnumValue As Integer
    Property statusDescription As String
    Property statusDetails As Object
    Property traceId As Object
    Property documentUrl As String

    ''' <summary>
    ''' Looks up the status in the shared table by exact, case-sensitive key. On a hit it returns
    ''' the Turkish text, a space, then statusDetails and statusDescription, each replaced by an
    ''' empty string when Nothing. A null or unknown status gives the fixed fallback text instead.
    ''' </summary>
    Public Function GetErrorMessage() As String


        If (Not IsNothing(status) AndAlso errors.ContainsKey(status)) Then
            Return errors(status) & " " &
            IIf(Not IsNothing(statusDetails), statusDetails, "") &
            IIf(Not IsNothing(statusDescription), statusDescription, "")
        Else
            Return "Bilinmeye hata"

        End If

    End Function
    ''' <summary>
    ''' Success needs both a status and an invoice number. The status must start with "accepted" in
    ''' any letter case, so "AcceptedAsDraft" passes too. invoiceId must be non-null and at least 16
    ''' characters long. For example, "Accepted" with a 15-character id returns False.
    ''' </summary>
    Public Function IsSucces() As Boolean


        If (IsNothing(status)) Then
            Return False
        End If
        ' Because this test ignores case while the table lookup does not, a status of "accepted"
        ' counts as success even though GetErrorMessage would return the fallback text for it.
        Return status.ToString().ToLower().StartsWith("accepted") AndAlso Not IsNothing(invoiceId) AndAlso invoiceId.Length >= 16

    End Function

    ''' <summary>
    ''' Shared by all instances and keyed by the service status name. Entries hold display text, and
    ''' "Accepted" and "AcceptedAsDraft" sit alongside the failure codes.
    ''' </summary>
    Shared errors As New Dictionary(Of String, String)
    Public Sub New()
        ' The count check fills the table only while it is empty, so later constructions leave the
        ' existing entries untouched.
        If errors.Count = 0 Then
            errors("Accepted") = "Fatura kabul edildi"
            errors("AcceptedAsDraft") = "Fatura taslak olarak kabul edildi."
            errors("ConfigurationError") = "Konfigürasyon hatası"
            errors("UnregisteredService") = "Aktif olmayan ürün"
            errors("InputValidationFailed") = "Validasyon hatası"
            errors("MappingFailed") = "Mapping hatası"
            errors("InvalidReceiver") = " Geçersiz alıcı"
            errors("InvalidSender") = "Geçersiz gönderici"
            errors("SchemaSchematronValidationFailed") = " Şematron hatası"
            errors("SignatureValidationFailed") = " İmza doğrulama hatası"
            errors("IdNumberError") = "Fatura numarası hatası"
            errors("DuplicateUUID") = "Aynı UUID ile içeride fatura var"
            errors("DuplicateID") = "Aynı fatura numarası ile fatura gönderimi "
            errors("SendingError") = "Gönderim hatası"
        End If

    End Sub

End Class

''' <summary>
''' The constructor sets the invoice UUID and output type. invoiceNumber and mappingCode stay
''' Nothing unless assigned afterwards.
''' </summary>
Public Class ArciveGetRespons

    Property invoiceNumber As String
    Property invoiceUUID As String
    Property outputType As String
    ''' <summary>
    ''' Both binary-data flags start as True for every new instance unless a caller turns them off.
    ''' </summary>
    Property includeInvoiceBinaryData As Boolean = True
    Property compressedBinaryData As Boolean = True
    Property mappingCode As String


    Public Sub New(uid As String, outputType As String)
        invoiceUUID = uid
        Me.outputType = outputType
    End Sub
End Class

''' <summary>
''' Each coded field comes as a text value plus its numeric EnumValue twin. The additional text,
''' numeric and date fields are typed Object, so they can hold any value, including Nothing.
''' </summary>
Public Class EarchiveInvoice
    Property id As Integer
    Property invoiceUUID As String
    Property profileId As String
    Property profileIdEnumValue As Integer
    Property documentId As String
    Property createAt As Date
    Property issueDate As Date
    ''' <summary>
    ''' issueTime is a Date like issueDate, so the time of issue travels as a full date-time value.
    ''' </summary>
    Property issueTime As Date
    Property documentType As String
    Property documentTypeEnumValue As Integer
    Property documentCurrencyCode As String
    Property documentCurrencyCodeEnumValue As Integer
    Property supplierId As String
    Property supplierTitle As String
    Property customerId As String
    Property customerTitle As String
    Property taxTotal As Decimal
    Property lineExtensionAmount As Decimal
    Property taxIncAmount As Decimal
    Property taxExcAmount As Decimal
    Property allowanceTotalAmount As Decimal
    Property payableAmount As Decimal
    Property lineCount As Integer
    Property fromArchive As Integer
    Property storeType As String
    Property storeTypeEnumValue As Integer
    Property storeLocation As Object
    Property eMailAddress As Object
    Property eMailStatus As String
    Property eMailStatusEnumValue As Integer
    Property customerBranchId As Integer
    Property status As String
    Property statusEnumValue As Integer
    Property statusDescription As String
    Property documentSourceType As String
    Property documentSourceTypeEnumValue As Integer
    Property isOnlineSale As Integer
    Property paymentMethod As Integer
    Property paymentMethodEnumValue As Integer
    Property sendingType As String
    Property sendingTypeEnumValue As Integer
    Property isPrinted As Object
    Property erpReferenceId As Object
    Property additionalTextField1 As Object
    Property additionalTextField2 As Object
    Property additionalTextField3 As Object
    Property additionalTextField4 As Object
    Property additionalTextField5 As Object
    Property additionalTextField6 As Object
    Property additionalTextField7 As Object
    Property additionalTextField8 As Object
    Property additionalNumericField1 As Object
    Property additionalNumericField2 As Object
    Property additionalNumericField3 As Object
    Property additionalNumericField4 As Object
    Property additionalNumericField5 As Object
    Property additionalDateTimeField1 As Object
    Property additionalDateTimeField2 As Object
End Class
