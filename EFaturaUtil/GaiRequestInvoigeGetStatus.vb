''' <summary>
''' Holds ettnList and refNoList; with no constructor, both lists start as Nothing.
''' </summary>
Public Class GaiRequestInvoigeGetStatus
    Public Property ettnList As List(Of String)
    Public Property refNoList As List(Of String)
End Class
