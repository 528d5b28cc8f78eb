''' <summary>
''' One identifier and alias entry with title, type fields and three times; unset Date properties
''' read as Date.MinValue, not Nothing.
''' </summary>
Public Class GibResponseCostomerDto
    Public Property identifier As String
    Public Property [alias] As String
    Public Property aliasType As String
    Public Property title As String
    Public Property type As String
    Public Property accountType As String
    Public Property firstCreationTime As Date
    Public Property aliasCreationTime As Date
    Public Property aliasDeletionTime As Date
End Class
