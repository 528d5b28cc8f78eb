''' <summary>
''' Holds one producer receipt record as plain auto-implemented properties, with no methods or
''' checks of its own. Values such as profile, type, store type, status, currency, send type and
''' e-mail status each appear twice: as text and as a Long in the matching EnumValue property.
''' Nothing here keeps each pair in step. Properties typed Object accept any value, including
''' Nothing, so callers must check the runtime type before using them.
''' </summary>
Public Class EProducersReceipt
    Public Property Id As Long
    Public Property ProducersReceiptUuid As Guid
    ''' <summary>
    ''' Typed Object, like the other loosely typed members here, so it carries no compile-time type
    ''' and needs a cast or type check before use.
    ''' </summary>
    Public Property ErpReferenceId As Object
    Public Property ProfileId As String
    Public Property ProfileIdEnumValue As Long
    Public Property TypeCode As String
    Public Property TypeCodeEnumValue As Long
    Public Property DocumentId As String
    ''' <summary>
    ''' CreateAt, IssueDate and IssueTime are DateTimeOffset structures, so when never set they hold
    ''' DateTimeOffset.MinValue rather than Nothing.
    ''' </summary>
    Public Property CreateAt As DateTimeOffset
    Public Property IssueDate As DateTimeOffset
    Public Property IssueTime As DateTimeOffset
    Public Property ActualDeliveryDate As Object
    Public Property ReportUuid As Object
    Public Property TotalPaymentAmount As Object
    Public Property SupplierId As String
    Public Property SupplierTitle As String
    Public Property CustomerId As String
    Public Property CustomerTitle As String
    Public Property LineCount As Long
    Public Property StoreType As String
    Public Property StoreTypeEnumValue As Long
    Public Property StoreLocation As Object
    Public Property Status As String
    Public Property StatusEnumValue As Long
    Public Property StatusDescription As String
    Public Property ProducersReceiptErpRawData As Object
    Public Property CustomerBranchId As Long
    Public Property CustomerBranchTitle As Object
    Public Property XsltDocumentId As Long
    Public Property DocumentSourceType As String
    Public Property DocumentSourceTypeEnumValue As Long
    Public Property IsDocumentSigned As Long
    Public Property Prefix As String
    Public Property DocumentCurrencyCode As String
    Public Property DocumentCurrencyCodeEnumValue As Long
    Public Property DocumentCurrencyRate As Long
    Public Property TaxTotal As Long
    Public Property LineExtensionAmount As Long
    Public Property TaxIncAmount As Long
    Public Property TaxExcAmount As Long
    Public Property AllowanceTotalAmount As Object
    Public Property PayableAmount As Long
    Public Property EMailAddress As String
    Public Property DocumentSendType As String
    Public Property DocumentSendTypeEnumValue As Long
    Public Property EMailStatus As String
    Public Property EMailStatusEnumValue As Long
    ''' <summary>
    ''' The eight text, five numeric and two date extra fields are all typed Object, so stored
    ''' values are not converted to the types their names suggest.
    ''' </summary>
    Public Property AdditionalTextField1 As Object
    Public Property AdditionalTextField2 As Object
    Public Property AdditionalTextField3 As Object
    Public Property AdditionalTextField4 As Object
    Public Property AdditionalTextField5 As Object
    Public Property AdditionalTextField6 As Object
    Public Property AdditionalTextField7 As Object
    Public Property AdditionalTextField8 As Object
    Public Property AdditionalNumericField1 As Object
    Public Property AdditionalNumericField2 As Object
    Public Property AdditionalNumericField3 As Object
    Public Property AdditionalNumericField4 As Object
    Public Property AdditionalNumericField5 As Object
    Public Property AdditionalDateTimeField1 As Object
    Public Property AdditionalDateTimeField2 As Object
End Class
