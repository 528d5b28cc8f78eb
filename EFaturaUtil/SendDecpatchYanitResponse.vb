''' <summary>
''' Same shape as SendDecpatchResponse, but it carries receiptAdviceTypeUblString and lacks the
''' isSaveAsDraft flag; it holds values only.
''' </summary>
Public Class SendDecpatchYanitResponse
        Public Property receiptAdviceTypeUblString As String
        Public Property pkAlias As String
        Public Property gbAlias As String
        Public Property xsltName As String
        Public Property tenantIdentifierNumber As String
        Public Property prefix As String
        Public Property isNotControlSchemaSchematron As Boolean
    End Class
