''' <summary>
''' Its constructor wraps one ettn in a one-element array and sets isDefaultXslt to True.
''' </summary>
Public Class GaiRequestPdf
    Public Property ettnList As String()
    Public Property isDefaultXslt As Boolean
    Public Sub New(ettn As String)
        Me.ettnList = {ettn}
        Me.isDefaultXslt = True
    End Sub
End Class
