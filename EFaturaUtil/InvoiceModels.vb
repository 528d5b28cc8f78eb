''' <summary>
''' Plain data shapes for invoice-related requests and replies, with no logic apart from one
''' constructor. Three reply wrappers share the succeed, message, errorCode and afterValue fields
''' around different payloads: a list of account records with their aliases, a list of document
''' summaries, or a single status record. InvoivceGetDocumentResponse describes a document query by
''' date window, alias, offset and page size, and its constructor fills the date window.
''' </summary>
Public Class InvoiceCustomerListResultMySoft
    Public Property data As List(Of Datum)
    Public Property succeed As Boolean
    Public Property message As Object
    Public Property errorCode As Object
    Public Property afterValue As Integer
End Class
''' <summary>
''' One account record; its start dates are nullable, so a missing date stays Nothing instead of
''' becoming Date.MinValue.
''' </summary>
Public Class Datum
    Public Property id As Integer
    Public Property gibAccountName As String
    Public Property gibAccountType As Integer
    Public Property identifierNumber As String
    Public Property eInvoiceStartDate As Date?
    Public Property eWaybillStartDate As Date?
    Public Property gibAccountUsageType As Integer
    Public Property gibUserType As Integer
    Public Property isPassive As Boolean
    Public Property lastUpdateDate As Date
    Public Property gibAccountAliasList As List(Of GibAccountAliasList)

End Class

''' <summary>
''' Despite its name, each instance is a single alias entry; Datum.gibAccountAliasList holds the
''' list of them.
''' </summary>
Public Class GibAccountAliasList
    Public Property id As Integer
    Public Property gibAccountId As Integer
    ''' <summary>
    ''' Brackets escape the Visual Basic keyword Alias so the property can keep this name.
    ''' </summary>
    Public Property [alias] As String
    Public Property aliasCreateDate As Date
    Public Property gibDocumentType As Integer
    Public Property aliasDeleteDate As Date?
    Public Property aliasType As Integer
End Class

Public Class InvoiceGetDocumentMyResult
    Public Property data As List(Of DataDto)
    Public Property succeed As Boolean
    Public Property message As Object
    Public Property errorCode As Object
    Public Property afterValue As Integer
End Class
''' <summary>
''' One document summary; amounts are Double, and createDate is kept as text, unlike docDate.
''' </summary>
Public Class DataDto
    Public Property id As Integer
    Public Property profile As String
    Public Property invoiceStatusText As String
    Public Property invoiceType As String
    Public Property ettn As String
    Public Property docNo As String
    Public Property docDate As Date
    Public Property pkAlias As String
    Public Property gbAlias As String
    Public Property vknTckn As String
    Public Property accountName As String
    Public Property lineExtensionAmount As Double
    Public Property taxExclusiveAmount As Double
    Public Property taxInclusiveAmount As Double
    Public Property payableRoundingAmount As Double
    Public Property payableAmount As Double
    Public Property allowanceTotalAmount As Double
    Public Property taxTotalTra As Double
    Public Property currencyCode As String
    Public Property currencyRate As Double
    Public Property createDate As String
End Class

Public Class InvoiceGetStatusResultMySoft
    Public Property data As InvoiceGetStatusData
    Public Property succeed As Boolean
    Public Property message As String
    Public Property errorCode As String
    Public Property afterValue As Integer
End Class

Public Class InvoiceGetStatusData
    Public Property id As Integer
    Public Property invoiceETTN As String
    Public Property docNo As String
    Public Property invoiceStatusText As String
    Public Property declineReason As String
    Public Property envelopeStatusCode As Integer
    Public Property envelopeStatusText As String
    Public Property EDocumentType As Integer
    Public Property gTBRefNo As String
    Public Property gTBGCBRegistryNo As String
    Public Property gTBActualExportDate As String
    Public Property tryCount As Integer
End Class
Public Class InvoivceGetDocumentResponse

    ''' <summary>
    ''' The window runs from midnight of today minus the given number of days to midnight tomorrow,
    ''' so today's documents are included; with 7 it spans seven days back through the end of today.
    ''' </summary>
    Public Sub New(kacGunlukBelgeAlinacak As Integer)
        Me.startDate = Now.Date.AddDays(-1 * kacGunlukBelgeAlinacak)
        Me.endDate = Now.Date.AddDays(1)
    End Sub
    ''' <summary>
    ''' Typed String, so the constructor's Date values go through an implicit Date-to-String
    ''' conversion.
    ''' </summary>
    Public Property startDate As String
    Public Property endDate As String
    Public Property pkAlias As String
    Public Property isUseDocDate As Boolean = True
    ''' <summary>
    ''' Defaults request the first page, with at most 100 items.
    ''' </summary>
    Public Property afterValue As Integer = 0
    Public Property limit As Integer = 100
    Public Property tenantIdentifierNumber As String
End Class
