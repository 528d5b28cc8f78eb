''' <summary>
''' Six plain string properties with no logic, carrying reference, branch, mapping, prefix and XSLT
''' codes plus document data as text.
''' </summary>
Public Class MustahsilSendResponse

    Public Property erpReferenceId As String
    Public Property customerBranchCode As String
    Public Property mappingCode As String
    Public Property documentIdPrefix As String
    Public Property xsltCode As String
    Public Property documentData As String

End Class
