''' <summary>
''' Holds despatchAdviceTypeUblString with pkAlias, gbAlias, xsltName, tenantIdentifierNumber and
''' prefix, plus the isNotControlSchemaSchematron and isSaveAsDraft flags; it has no logic.
''' </summary>
Public Class SendDecpatchResponse
        Public Property despatchAdviceTypeUblString As String
        Public Property pkAlias As String
        Public Property gbAlias As String
        Public Property xsltName As String
        Public Property tenantIdentifierNumber As String
        Public Property prefix As String
        Public Property isNotControlSchemaSchematron As Boolean
        Public Property isSaveAsDraft As Boolean
    End Class
