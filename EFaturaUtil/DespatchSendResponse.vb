''' <summary>
''' Holds the aliases, references and advice data string for sending a despatch advice.
''' </summary>
Public Class DespatchSendResponse
    Public Property senderGbAlias As String
    Public Property receiverPkAlias As String
    Public Property erpReferenceId As String
    Public Property customerBranchCode As String
    Public Property mappingCode As String
    Public Property despatchAdviceIdPrefix As String
    Public Property despatchAdviceData As String

    ''' <summary>
    ''' This is the only constructor, so the receiver alias must be supplied; every other property
    ''' stays Nothing until it is assigned.
    ''' </summary>
    Public Sub New(receiverPkAlias As String)
        Me.receiverPkAlias = receiverPkAlias

    End Sub
End Class
