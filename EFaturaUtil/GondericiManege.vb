' Loads every EBELGE row and the LOKASYON id/USTID table once into shared lists, then gives each
' instance one chosen GondericiInfo. Each factory method builds an instance, whose constructor
' runs ReadData, and then picks the entry by a FIS row's location, by a location, by alias, or
' simply the first entry. A location lookup tries an exact match, then climbs the USTID chain, and
' finally falls back to the LOKASYON 0 entry. The lists stay cached until SetNull clears them, and
' the next construction then reloads them.
Imports Utility

Public Class GondericiManege
    ''' <summary>
    ''' Shared by all instances, so one load serves every later lookup.
    ''' </summary>
    Public Shared Property GondericiList As List(Of GondericiInfo)
    Public Property Gonderici As GondericiInfo
    Public Shared Property Lokasyonlar As List(Of IdParentId)

    ''' <summary>
    ''' Protected, so outside code gets instances through the factory methods, which all load the
    ''' data first.
    ''' </summary>
    Protected Sub New()
        ReadData()
    End Sub

    ''' <summary>
    ''' Clearing both lists forces the next constructor call to query the database again.
    ''' </summary>
    Public Shared Sub SetNull()
        GondericiList = Nothing
        Lokasyonlar = Nothing
    End Sub

    Public Shared Function WithFisId(fis As Long) As GondericiManege
        ' Reads the location of the given FIS row and then resolves it like WithLokasyon.
        Dim lokasyon As Long = DataLayer.GetInstance.GetLong("SELECT LOKASYON FROM FIS WHERE ID=" & fis).Value
        Dim man As New GondericiManege
        man.Gonderici = man.GetGonderici(lokasyon)
        Return man
    End Function

    Public Shared Function WithLokasyon(lokasyon As Long) As GondericiManege
        Dim man As New GondericiManege
        man.Gonderici = man.GetGonderici(lokasyon)
        Return man
    End Function

    Public Shared Function WithAlians(aliass As String) As GondericiManege
        Dim man As New GondericiManege
        man.Gonderici = man.GetInfo(aliass)
        Return man
    End Function

    ''' <summary>
    ''' Returns Nothing rather than an empty manager when no rows were loaded.
    ''' </summary>
    Public Shared Function WithCustomer() As GondericiManege
        Dim man As New GondericiManege
        If Not IsNothing(GondericiList) AndAlso GondericiList.Count > 0 Then
            man.Gonderici = GondericiList(0)
            Return man
        Else
            Return Nothing
        End If
    End Function

    Private Sub ReadData()
        ' Lokasyonlar is loaded only inside this block, so it is refreshed only when GondericiList
        ' also needs reloading.
        If IsNothing(GondericiList) OrElse GondericiList.Count = 0 Then
            GondericiList = New List(Of GondericiInfo)
            Dim gdList As List(Of GondericiDto) = DataLayer.GetInstance.GetList(Of GondericiDto)("SELECT * FROM EBELGE")
            If Not IsNothing(gdList) Then
                Dim adresList As List(Of GondericiAdresInfo) = DataLayer.GetInstance.GetList(Of GondericiAdresInfo)("SELECT * FROM EBELGE_FIRMA_ADRES")
                If Not IsNothing(adresList) Then
                    For Each gd As GondericiDto In gdList
                        If gd.LOKASYON = 0 Then
                            gd.ADRES = adresList(0).ADRES
                            gd.POSTA_KODU = adresList(0).POSTA_KODU
                            gd.TELEFON = adresList(0).TELEFON
                            gd.FAX = adresList(0).FAX
                            gd.EMAIL = adresList(0).EMAIL
                            gd.ILCE = adresList(0).ILCE
                            gd.IL = adresList(0).IL
                        End If

                        GondericiList.Add(New GondericiInfo(gd, True))
                    Next
                End If
            End If

            If IsNothing(Lokasyonlar) OrElse Lokasyonlar.Count = 0 Then
                Lokasyonlar = DataLayer.GetInstance.GetList(Of IdParentId)("SELECT ID, USTID FROM LOKASYON")
            End If
        End If


    End Sub

    Private Function GetGonderici(lokasyon As Long) As GondericiInfo
        ' With a single row, that row serves every location and the hierarchy is never consulted.
        If GondericiList.Count = 1 Then
            Return GondericiList(0)
        End If

        ' If several rows have LOKASYON 0, the last one seen wins; if none does, the result is
        ' this new GondericiInfo.
        Dim def As New GondericiInfo
        For Each gnd As GondericiInfo In GondericiList
            If gnd.Lokasyon = lokasyon Then
                Return gnd
            ElseIf gnd.Lokasyon = 0 Then
                def = gnd
            End If
        Next

        ' Example: location 7 with USTID 3 and no row for 7 returns the row for 3, or keeps
        ' climbing from 3.
        Dim parentId As Long = GetParentId(lokasyon)
        If parentId > 0 Then
            Dim newLok As GondericiInfo = UstLokasyon(parentId)
            If Not IsNothing(newLok) Then
                Return newLok
            End If
        End If

        Return def
    End Function

    Private Function GetParentId(lokasyon As Long) As Long
        If Not IsNothing(Lokasyonlar) Then
            For Each idp As IdParentId In Lokasyonlar
                If idp.ID = lokasyon Then
                    Return idp.USTID
                End If
            Next
        End If
        ' Nothing in a Long function yields 0, which callers read as having no parent.
        Return Nothing
    End Function

    ''' <summary>
    ''' Recurses up the USTID chain and returns Nothing when no ancestor has a row.
    ''' </summary>
    Private Function UstLokasyon(lokasyon As Long) As GondericiInfo
        For Each gnd As GondericiInfo In GondericiList
            If gnd.Lokasyon = lokasyon Then
                Return gnd
            End If
        Next
        Dim parentId As Long = GetParentId(lokasyon)
        If parentId > 0 Then
            Dim newLok As GondericiInfo = UstLokasyon(parentId)
            If Not IsNothing(newLok) Then
                Return newLok
            End If
        End If
        Return Nothing
    End Function

    Private Function GetInfo(aliass As String) As GondericiInfo
        Dim def As New GondericiInfo
        For Each gnd As GondericiInfo In GondericiList
            ' Alias match takes priority; otherwise falls back to the LOKASYON 0 row, as
            ' GetGonderici does.
            If gnd.FaturaAlias = aliass Then
                Return gnd
            ElseIf gnd.Lokasyon = 0 Then
                def = gnd
            End If
        Next
        Return def
    End Function

End Class
