''' <summary>
''' Carries six string values, among them documentData and documentIdPrefix, with no behaviour of
''' its own.
''' </summary>
Public Class AdisyonSendRequest
        Property erpReferenceId As String
        Property customerBranchCode As String
        Property mappingCode As String
        Property xsltCode As String
        Property documentIdPrefix As String
        Property documentData As String
    End Class
