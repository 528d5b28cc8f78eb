' Holds the result of an invoice fetch. Invoice carries one document's metadata: identifiers,
' parties, amounts, status and free-form fields. InvoiceGetResult bundles a list of those records
' with a list of raw byte arrays and overall status text and trace id. Neither class has any
' logic, so every value comes from whoever fills the properties.
Imports System.Collections.Generic
Imports Newtonsoft.Json

''' <summary>
''' Most numeric and date properties are nullable, so a missing value stays Nothing instead of
''' becoming 0 or Date.MinValue.
''' </summary>
Public Class Invoice
    Property id As Integer?
    Property invoiceUUID As String
    Property profileId As String
    Property documentId As String
    Property erpReferenceId As String
    Property createAt As Date?
    Property issueDate As Date?
    ''' <summary>
    ''' The time of issue is typed as Date, so the value also has a date part.
    ''' </summary>
    Property issueTime As Date?
    Property documentType As String
    Property documentCurrencyCode As String
    Property supplierId As String
    Property supplierTitle As String
    Property supplierAlias As String
    Property customerId As String
    Property customerTitle As String
    Property customerAlias As String
    Property taxTotal As Double?
    Property payableAmount As Double?
    ''' <summary>
    ''' Read and printed states are kept as nullable integers, not Booleans.
    ''' </summary>
    Property isRead As Integer?
    Property isPrinted As Integer?
    Property erpStatus As String
    Property status As String
    Property statusEnumValue As Integer?
    Property statusDescription As String
    Property gibStatus As String
    Property gibStatusMessage As String
    Property envelopeUUID As String
    Property eMailAddress As String
    Property eMailStatus As String
    Property isErpRecieved As Integer?
    Property buyerPartyId As String
    Property buyerTitle As String
    Property taxRepresentativeId As String
    Property taxRepresentativeTitle As String
    Property taxRepresentativeAlias As String
    Property lineExtensionAmount As Double?
    Property taxIncAmount As Double?
    Property taxExcAmount As Double?
    Property allowanceTotalAmount As Double?
    Property lineCount As Integer?
    Property customerBranchId As Integer?
    Property customerBranchCode As String
    Property appRespUUID As String
    Property appResp As String
    ''' <summary>
    ''' Unlike createAt and issueDate, this date is plain text, so it is not parsed.
    ''' </summary>
    Property appRespDate As String
    Property gtB_REFNO As String
    Property gtB_GCB_TESCILNO As String
    Property gtB_FIILI_IHRACAT_TARIHI As String
    Property gtB_REFNO_TARIHI As String
    Property additionalTextField1 As String
    Property additionalTextField2 As String
    Property additionalTextField3 As String
    Property additionalTextField4 As String
    Property additionalTextField5 As String
    Property additionalTextField6 As String
    Property additionalTextField7 As String
    Property additionalTextField8 As String
    ''' <summary>
    ''' These "numeric" fields are typed as String, so no number parsing or range check happens
    ''' here.
    ''' </summary>
    Property additionalNumericField1 As String
    Property additionalNumericField2 As String
    Property additionalNumericField3 As String
    Property additionalNumericField4 As String
    Property additionalNumericField5 As String
    ''' <summary>
    ''' The date-time extras are text too, kept as received.
    ''' </summary>
    Property additionalDateTimeField1 As String
    Property additionalDateTimeField2 As String
End Class
Public Class InvoiceGetResult
    Property invoices As List(Of Invoice)
    ''' <summary>
    ''' Each element is a separate raw byte array; nothing here links an element to an entry in
    ''' invoices.
    ''' </summary>
    Property outputDatas As List(Of Byte())
    Property status As String
    Property statusDescription As String
    ''' <summary>
    ''' Typed String here, while the document-list result types traceId as Object.
    ''' </summary>
    Property traceId As String
End Class
