' Holds a document number, ETTN and document type for a receipt, and loads them for one receipt
' number by running the EADISYON_BELGE_BILGI procedure through DataLayer.
Imports Utility
Public Class EAdisyonBelgeBilgi
    Private _BelgeNo As String
    Public Property BelgeNo() As String
        Get
            Return _BelgeNo
        End Get
        Set(ByVal value As String)
            _BelgeNo = value
        End Set
    End Property

    Private _ETTN As String
    Public Property ETTN() As String
        Get
            Return _ETTN
        End Get
        Set(ByVal value As String)
            _ETTN = value
        End Set
    End Property

    Private _BelgeTipi As String
    Public Property BelgeTipi() As String
        Get
            Return _BelgeTipi
        End Get
        Set(ByVal value As String)
            _BelgeTipi = value
        End Set
    End Property

    Public Shared Function GetInfo(ByVal fisNo As Long) As EAdisyonBelgeBilgi
        ' The Long receipt number is appended as plain digits, so 1234 gives "@FIS=1234"; the
        ' returned instance comes from GetValue.
        Return DataLayer.GetInstance.GetValue(Of EAdisyonBelgeBilgi)("EXEC EADISYON_BELGE_BILGI @FIS=" & fisNo)
    End Function
End Class
