' Holds tax and document data. Otv, Kdv and Tevkif are plain holders that take their values
' through fields or constructor arguments. OkcBilgileri and SabitNotlar fill themselves from the
' database in their constructors. SabitNotlar is created lazily as a single shared instance, so
' its notes are read from E_FATURA_NOT once and reused on later GetInstance calls.
Imports Extensions
Public Class Otv

    Public Ad As String
    Public Kod As String
    Public Oran As Decimal

    Public Matrah As Decimal
    Public Tutar As Decimal

    Public Sub New(otvAd As String, otvKod As String, otvOran As Decimal)
        Ad = otvAd
        Kod = otvKod
        Oran = otvOran
    End Sub

End Class

Public Class Kdv
    Public KdvOran As Decimal
    ''' <summary>
    ''' Start at zero; the constructor sets only the rate and exemption fields.
    ''' </summary>
    Public Matrah As Decimal = 0
    Public Tutar As Decimal = 0
    Public MuafiyetKodu As String
    Public MuafiyetAciklama As String
    Sub New(kdvOran As Decimal, muafiyetKodu As String, muafiyetAciklama As String)
        Me.KdvOran = kdvOran
        Me.MuafiyetKodu = muafiyetKodu
        Me.MuafiyetAciklama = muafiyetAciklama
    End Sub

End Class


Public Class Tevkif
    Public KdvTutar As Decimal
    Public TevkifTutar As Decimal
    Public Ad As String
    Public Kod As String
    Public Oran As Integer
End Class


Public Class OkcBilgileri


    Public KasaFisimi As Boolean
    Public FisNo As Integer
    Public ZNo As Integer
    Public SeriNo As String
    Public Sub New(fisId As Long)
        Using dt As DataTable = Utility.DataLayer.GetInstance.GetDataTable("EXEC E_FATURA_FIS_YAZARKASA_BILGILERI @FIS=" & fisId).Value
            If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
                With dt.Rows(0)
                    FisNo = Utility.Sabitler.Conv.CInt_(.Item("KASA_FIS").ToString(), 0)
                    ZNo = Utility.Sabitler.Conv.CInt_(.Item("KASA_Z").ToString(), 0)
                    SeriNo = .Item("OKC_SERI_NO").ToString()
                End With
                ' KasaFisimi becomes True only when all three values are present. For example,
                ' FisNo 12 with ZNo 0 leaves it False, and with no rows it also stays False.
                If FisNo > 0 AndAlso ZNo > 0 AndAlso SeriNo.NotEmpty() Then KasaFisimi = True
            End If
        End Using
    End Sub
End Class

Public Class InternetSatisBilgileri

    Public IsInternetSatisi As Boolean = False


    Public WebAddress As String

    Public PaymentMidierName As String

    Public PaymentDate As DateTime

    Public PaymentType As String

    Public SendDate As DateTime

    Public KargoSenderTcknVkn As String

    Public KargoSenderName As String

End Class


Public Class SabitNotlar

    Public Notlar As New List(Of String)()

    Private Shared _instance As SabitNotlar

    Private Shared ReadOnly Lock As New Object()

    Public Shared ReadOnly Property GetInstance() As SabitNotlar
        Get
            ' The lock makes the check and the creation one step, so concurrent first calls build
            ' the instance, and run its query, only once.
            SyncLock Lock

                If IsNothing(_instance) Then
                    _instance = New SabitNotlar()
                End If
            End SyncLock
            Return _instance
        End Get
    End Property

    Private Sub New()
        Using dt As DataTable = Utility.DataLayer.GetInstance.GetDataTable("SELECT ACIKLAMA FROM E_FATURA_NOT").Value
            If dt.Rows.Count > 0 Then
                For Each row As DataRow In dt.Rows
                    ' Empty texts are skipped, but duplicates are kept, unlike in
                    ' KullaniciTanimliNotlar.
                    If row("ACIKLAMA").ToString().NotEmpty Then Notlar.Add(row("ACIKLAMA").ToString())
                Next
            End If
        End Using

    End Sub
End Class
