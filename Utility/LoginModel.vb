' Holds data shapes for the store integration and a configuration-backed login singleton.
' LoginModel reads the "brimezo" app setting once, deserializes it into LooginInfo and exposes the
' result through a lock-guarded GetInstance, while Tanimli records whether that load threw. The
' remaining classes are data carriers whose only logic is default values and one constructor.
Imports System.Configuration
Imports Extensions
Imports Newtonsoft.Json

Public Class BrimezoStokMiktar
    Public Property Barkod() As String
    Public Property EticaretSite() As Int32
    Public Property Miktar() As Double
    Public Property DisSistemRef() As String
End Class

Public Class BrimezoUrun
    Public Barkod As String
    Public EticaretSite As Int32 = 0
    Public Silindi As Boolean
    Public Kdv As Decimal?
    Public Adi As String
    Public Birimi As String
    Public BirimCarpan As Decimal?
    Public BirimUBL As String
    Public Notlar As String
    Public AciklamaHTML As String
    Public Renk As String
    Public Beden As String
    Public Drop As String
    Public Kapasite As String
    Public Fiyati As Decimal?
    Public PiyasaFiyati As Decimal?
    Public disSistemRef As String


    Public Resimler() As String

End Class

''' <summary>
''' Filled from the JSON in the "brimezo" app setting. u keeps its initializer value when that JSON
''' has no u key.
''' </summary>
Public Class LooginInfo
    Public Property e As String
    Public Property s As Int32
    Public Property t As String
    Public Property p As String
    Public Property c As String
    Public Property u As String = "site.example:33103"
End Class

Public Class LoginModel

    Public LoginInfo As LooginInfo
    ''' <summary>
    ''' Tanimli stays True unless the constructor throws; an empty setting leaves LoginInfo Nothing
    ''' while Tanimli remains True.
    ''' </summary>
    Public Tanimli As Boolean = True

    Private Shared _instance As LoginModel

    ' Sadece cross-thread safety için ..
    Private Shared ReadOnly [Lock] = New Object

    Private Sub New()
        Try

            ' A missing key makes AppSettings return Nothing, so ToString throws and the catch
            ' sets Tanimli to False; malformed JSON also ends in the catch.
            Dim js = ConfigurationManager.AppSettings("brimezo").ToString
            If js.ExNotEmpty Then
                LoginInfo = JsonConvert.DeserializeObject(Of LooginInfo)(js)
            End If
        Catch ex As Exception
            LoginInfo = Nothing
            Tanimli = False
        End Try
    End Sub

    Public Shared ReadOnly Property GetInstance() As LoginModel
        Get
            ' The lock makes concurrent first calls create only one instance. Because the
            ' constructor catches its own errors, creation always succeeds, and a failed load is
            ' never retried.
            SyncLock [Lock]
                If IsNothing(_instance) Then
                    _instance = New LoginModel
                End If
            End SyncLock
            Return _instance
        End Get
    End Property

End Class

Public Class GetOrder
    ''' <summary>
    ''' tn defaults to 15, and the constructor sets only siparisId.
    ''' </summary>
    Public Property tn As Int32 = 15
    Public Property siparisId As Int64

    Public Sub New(ByVal id As Long)
        siparisId = id
    End Sub

End Class
