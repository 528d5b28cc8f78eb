Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' Settings shared by the e-document classes: the JSON reading rule for the integrators' replies
''' and the folders the documents are written to, each made when first asked for.
''' </summary>
Public Class EBelgeConsts
    ''' <summary>
    ''' A null in a reply leaves the member as it is.
    ''' </summary>
    Public Shared JsonNullSetting As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore}

    Private Shared _instance As EBelgeConsts
    Private Shared ReadOnly [Lock] As New Object

    Public Shared ReadOnly Property GetInstance() As EBelgeConsts
        Get
            SyncLock [Lock]
                If IsNothing(_instance) Then _instance = New EBelgeConsts
            End SyncLock
            Return _instance
        End Get
    End Property

    Private Sub New()

    End Sub

    Public ReadOnly Property Klasor As String
        Get
            Return Directory.CreateDirectory(Utility.Util.GetPath("EBelge")).FullName
        End Get
    End Property

    Public ReadOnly Property KlasorFatura As String
        Get
            Return Alt("Fatura")
        End Get
    End Property

    Public ReadOnly Property KlasorArsiv As String
        Get
            Return Alt("Arsiv")
        End Get
    End Property

    Public ReadOnly Property KlasorIrsaliye As String
        Get
            Return Alt("Irsaliye")
        End Get
    End Property

    Public ReadOnly Property KlasorMustahsil As String
        Get
            Return Alt("Mustahsil")
        End Get
    End Property

    Public ReadOnly Property KlasorAdisyon As String
        Get
            Return Alt("Adisyon")
        End Get
    End Property

    Private Function Alt(ad As String) As String
        Return Directory.CreateDirectory(Path.Combine(Klasor, ad)).FullName
    End Function
End Class
