''' <summary>
''' Flat record of one invoice entry: identifiers, supplier and customer parties, amounts, status
''' fields, response data and generic extra fields. The properties are independent, so whoever fills
''' the object must keep related values consistent, such as the status text and its numeric code.
''' </summary>
Public Class InvoiceList

    Public Property id As Integer
    Public Property invoiceUUID As String
    Public Property profileId As String
    Public Property documentId As String
    ''' <summary>
    ''' Typed Object, so it can hold any value or Nothing; callers must convert it before use, as
    ''' with the other Object-typed properties below.
    ''' </summary>
    Public Property erpReferenceId As Object
    Public Property createAt As DateTime
    Public Property issueDate As DateTime
    Public Property issueTime As DateTime
    Public Property documentType As String
    Public Property documentCurrencyCode As String
    Public Property supplierId As String
    Public Property supplierTitle As String
    Public Property supplierAlias As String
    Public Property customerId As String
    Public Property customerTitle As String
    Public Property customerAlias As String
    ''' <summary>
    ''' Amounts are plain Doubles, so binary rounding may show in decimal totals, and unset values
    ''' default to 0.
    ''' </summary>
    Public Property taxTotal As Double
    Public Property payableAmount As Double
    ''' <summary>
    ''' An Integer rather than a Boolean, so any value is possible; nothing here limits it to 0 or
    ''' 1.
    ''' </summary>
    Public Property isRead As Integer
    Public Property isPrinted As Object
    Public Property erpStatus As Object
    Public Property status As String
    Public Property statusEnumValue As Integer
    Public Property statusDescription As String
    Public Property gibStatus As Object
    Public Property gibStatusMessage As Object
    Public Property envelopeUUID As String
    Public Property eMailAddress As String
    Public Property eMailStatus As Object
    Public Property isErpRecieved As Object
    Public Property buyerPartyId As Object
    Public Property buyerTitle As Object
    Public Property taxRepresentativeId As Object
    Public Property taxRepresentativeTitle As Object
    Public Property taxRepresentativeAlias As Object
    Public Property lineExtensionAmount As Double
    Public Property taxIncAmount As Double
    Public Property taxExcAmount As Double
    ''' <summary>
    ''' Unlike the other amounts, this one can be Nothing, so a missing allowance can be told apart
    ''' from a zero one.
    ''' </summary>
    Public Property allowanceTotalAmount As Nullable(Of Double)
    Public Property lineCount As Integer
    ''' <summary>
    ''' Defaults to 0 when unset, so 0 cannot be told apart from a missing branch.
    ''' </summary>
    Public Property customerBranchId As Integer
    Public Property customerBranchCode As String
    Public Property appRespUUID As Object
    Public Property appResp As Object
    Public Property appRespDate As Object
    Public Property gtB_REFNO As Object
    Public Property gtB_GCB_TESCILNO As Object
    Public Property gtB_FIILI_IHRACAT_TARIHI As Object
    Public Property gtB_REFNO_TARIHI As Object
    ''' <summary>
    ''' Generic extra slots typed Object; nothing here defines what they hold.
    ''' </summary>
    Public Property additionalTextField1 As Object
    Public Property additionalTextField2 As Object
    Public Property additionalTextField3 As Object
    Public Property additionalTextField4 As Object
    Public Property additionalTextField5 As Object
    Public Property additionalTextField6 As Object
    Public Property additionalTextField7 As Object
    Public Property additionalTextField8 As Object
    Public Property additionalNumericField1 As Object
    Public Property additionalNumericField2 As Object
    Public Property additionalNumericField3 As Object
    Public Property additionalNumericField4 As Object
    Public Property additionalNumericField5 As Object
    Public Property additionalDateTimeField1 As Object
    Public Property additionalDateTimeField2 As Object

End Class
