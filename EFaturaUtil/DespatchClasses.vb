''' <summary>
''' Plain property containers describe despatch advice records and the request used to fetch one.
''' DespatchGetDocumentListResult wraps a list of DespatchAdviceList entries with an overall status
''' text, numeric status and description, so callers read those status fields alongside the list.
''' DespatchGetResponse is built only through its constructor, which fills the UUID, direction and
''' output type and turns on binary data and compression. None of the types holds logic beyond that
''' constructor.
''' </summary>
Public Class DespatchAdviceList
#Region "Properties"
    Public Property id As Integer
    Public Property despatchAdviceUUID As String
    Public Property profileId As String
    Public Property documentId As String
    Public Property createAt As DateTime
    Public Property issueDate As DateTime
    Public Property issueTime As DateTime
    ''' <summary>
    ''' Typed Object rather than a date, so any value or Nothing fits here, and readers must check
    ''' and convert it before use.
    ''' </summary>
    Public Property actualDespatchDate As Object
    Public Property actualDespatchTime As Object
    Public Property documentType As String
    Public Property supplierId As String
    Public Property supplierTitle As String
    Public Property supplierAlias As String
    Public Property customerId As String
    Public Property customerTitle As String
    Public Property customerAlias As String
    Public Property buyerPartyId As Object
    Public Property buyerTitle As Object
    Public Property sellerPartyId As Object
    Public Property sellerPartyTitle As Object
    Public Property orginatorPartyId As Object
    Public Property orginatorPartyTitle As Object
    Public Property lineCount As Integer
    ''' <summary>
    ''' Flags such as fromArchive and isRead are plain Integers, so callers compare numbers rather
    ''' than Boolean values.
    ''' </summary>
    Public Property fromArchive As Integer
    Public Property isRead As Integer
    Public Property storeType As Integer
    Public Property storeLocation As Object
    Public Property erpStatus As String
    ''' <summary>
    ''' The numeric code sits beside the erpStatus text, but nothing here ties the two together, so
    ''' code that sets one by hand must set the other itself.
    ''' </summary>
    Public Property erpStatusEnumValue As Integer
    Public Property status As String
    Public Property envelopeUUID As String
    Public Property eMailAddress As Object
    Public Property eMailStatus As String
    Public Property eMailStatusEnumValue As Integer
    Public Property erpReferenceId As Object
    Public Property outgoingErpDraftDataId As Object
    Public Property customerBranchId As Integer
    Public Property customerBranchCode As String
    Public Property statusDescription As String
    Public Property xsltDocumentId As Object
    Public Property documentSourceType As Object
    Public Property isDocumentSigned As Object
    Public Property isErpRecieved As Object
    Public Property isPrinted As Object
    Public Property gibStatus As String
    Public Property gibStatusMessage As String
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
#End Region
End Class

Public Class DespatchGetDocumentListResult
#Region "Properties"
    ''' <summary>
    ''' An auto-property defaults to Nothing, so a result that was never given a list must be
    ''' checked before iterating.
    ''' </summary>
    Public Property despatchAdviceList As List(Of DespatchAdviceList)
    Public Property status As String
    Public Property statusEnumValue As Integer
    Public Property statusDescription As String
    Public Property traceId As Object
#End Region

End Class

Public Class DespatchGetResponse
#Region "Properties"
    Public Property outputType As String
    Public Property uuidType As String
    Public Property uuid As String
    Public Property documentDirection As String
    Public Property includeDespatchAdviceBinaryData As Boolean
    Public Property compressedBinaryData As Boolean
    ''' <summary>
    ''' The constructor does not set these three, so they stay Nothing unless assigned afterwards.
    ''' </summary>
    Public Property setErpRecievedStatus As String
    Public Property setErpStatus As String
    Public Property mappingCode As String
#End Region

#Region "New"
    ''' <summary>
    ''' As the only constructor, it makes every instance take a UUID, direction and output type;
    ''' uuidType is always set to DocumentUUID.
    ''' </summary>
    Public Sub New(uid As String, documentDirection As String, outputType As String)
        Me.outputType = "Pdf"
        Me.uuidType = "DocumentUUID"
        Me.uuid = uid
        Me.documentDirection = "Outgoing"
        Me.includeDespatchAdviceBinaryData = True
        Me.compressedBinaryData = True
        ' These assignments run after the defaults above, so the arguments always win, and passing
        ' Nothing stores Nothing rather than Outgoing or Pdf.
        Me.documentDirection = documentDirection
        Me.outputType = outputType
    End Sub
#End Region

End Class
