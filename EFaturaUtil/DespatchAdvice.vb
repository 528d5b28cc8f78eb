''' <summary>
''' Flat record describing one despatch advice document: identifiers, issue and despatch timing,
''' supplier, customer and other party details, status and delivery fields, plus spare text, numeric
''' and date fields. It has no behaviour of its own, and DespatchGetResult collects instances of it
''' in a list. Members declared without an As clause are typed Object, so they accept any value and
''' must be converted when read.
''' </summary>
Public Class DespatchAdvice
    Public Property id As Integer
    Public Property despatchAdviceUUID As String
    Public Property profileId As String
    Public Property documentId As String
    Public Property createAt As Date
    Public Property issueDate As Date
    ''' <summary>
    ''' Typed Date like issueDate, so a time-only value still carries a date part.
    ''' </summary>
    Public Property issueTime As Date
    ''' <summary>
    ''' Unlike issueDate and issueTime, the actual despatch date and time are untyped Object.
    ''' </summary>
    Public Property actualDespatchDate
    Public Property actualDespatchTime
    Public Property documentType As String
    Public Property supplierId As String
    Public Property supplierTitle As String
    Public Property supplierAlias As String
    Public Property customerId As String
    Public Property customerTitle As String
    Public Property customerAlias
    Public Property buyerPartyId
    Public Property buyerTitle
    Public Property sellerPartyId
    Public Property sellerPartyTitle
    Public Property orginatorPartyId
    Public Property orginatorPartyTitle
    Public Property lineCount As Integer
    ''' <summary>
    ''' Integer rather than Boolean, as is isRead below; the code sets no range for either.
    ''' </summary>
    Public Property fromArchive As Integer
    Public Property isRead As Integer
    Public Property storeType
    Public Property storeLocation
    Public Property erpStatus
    Public Property status As String
    Public Property envelopeUUID As String
    Public Property eMailAddress As String
    Public Property eMailStatus
    Public Property erpReferenceId
    Public Property outgoingErpDraftDataId
    Public Property customerBranchId As Integer
    Public Property customerBranchCode As String
    Public Property statusDescription As String
    Public Property xsltDocumentId
    Public Property documentSourceType
    Public Property isDocumentSigned
    Public Property isErpRecieved
    Public Property isPrinted
    Public Property gibStatus
    Public Property gibStatusMessage
    Public Property additionalTextField1
    Public Property additionalTextField2
    Public Property additionalTextField3
    Public Property additionalTextField4
    Public Property additionalTextField5
    Public Property additionalTextField6
    Public Property additionalTextField7
    Public Property additionalTextField8
    Public Property additionalNumericField1
    Public Property additionalNumericField2
    Public Property additionalNumericField3
    Public Property additionalNumericField4
    Public Property additionalNumericField5
    Public Property additionalDateTimeField1
    Public Property additionalDateTimeField2
End Class
