''' <summary>
''' Reply of DownloadInboxInvoice: data holds the PDF as base64.
''' </summary>
Public Class GaiResoncePdf
    Inherits GaiResponse(Of String)
End Class
