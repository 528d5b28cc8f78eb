''' <summary>
''' One invoice record with document identifiers, dates, per-rate tax fields and totals, plus
''' waybill entries, each pairing a waybillNo with its waybillDate.
''' </summary>
Public Class GaiResponseInvoiceDatum
    Public Property docNo As String
    Public Property ettn As String
    Public Property accountName As String
    Public Property identifier As String
    Public Property docStatus As String
    Public Property docDate As Date
    Public Property createDate As Date
    Public Property taxTotal As Double
    Public Property tax20 As Double
    Public Property tax18 As Double
    Public Property tax10 As Double
    Public Property tax9 As Double
    Public Property tax8 As Double
    Public Property tax1 As Double
    Public Property taxOther As Double
    Public Property totalDiscount As Double
    Public Property totalCharge As Double
    Public Property payableAmount As Double
    Public Property taxExclusiveAmount As Double
    Public Property currencyRate As Double
    Public Property profile As String
    Public Property invoiceType As String
    Public Property currencyCode As String
    ''' <summary>
    ''' ublXml and refNo are typed Object, so their runtime type must be checked before casting.
    ''' </summary>
    Public Property ublXml As Object
    Public Property isRead As Boolean
    Public Property refNo As Object
    ''' <summary>
    ''' There is no initializer, so despatchList stays Nothing until it is assigned.
    ''' </summary>
    Public Property despatchList As List(Of FaturaIrsaliyeBilgiItemDto)
End Class
Public Class FaturaIrsaliyeBilgiItemDto
    Public Property waybillNo As String
    Public Property waybillDate As Date
End Class
