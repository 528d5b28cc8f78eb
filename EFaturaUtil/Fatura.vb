' Collects per-document note strings and one cargo party record by running stored procedures
' through DataLayer. The KullaniciTanimliNotlar constructor queries up to three sources, each
' switched on by a GondericiInfo flag or the bakiyeGider argument, and appends every row's
' ACIKLAMA value to Notlar unless it is empty or already present. KargoCarisi copies its fields
' from the first row returned for belge.KargoCarisi. If that id is not positive, or no row comes
' back, every field keeps its default of 0 or an empty string.
Imports Extensions
Imports Utility
Imports Utility.Sabitler

Public Class KullaniciTanimliNotlar
    ''' <summary>
    ''' Filled only by the constructor, in source order: E_FATURA_EK_NOT, then E_FATURA_BAKIYE, then
    ''' E_FATURA_KAPATMA_NOT. A text found in two sources therefore keeps the position of its first
    ''' occurrence.
    ''' </summary>
    Public Notlar As New List(Of String)


    Public Sub New(fisId As Long, info As GondericiInfo, bakiyeGider As Boolean)
        If info.EkNotlarGider Then
            Using dt As DataTable = DataLayer.GetInstance.GetDataTable("EXEC E_FATURA_EK_NOT @ID =" & fisId).Value
                ' A Nothing table or a table with zero rows adds no notes and raises no error.
                If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
                    For Each row As DataRow In dt.Rows
                        Dim str = row("ACIKLAMA").ToString()
                        ' List.Contains compares strings exactly, so "Not" and "not" are both
                        ' kept, while a second "Not" is skipped.
                        If str.NotEmpty AndAlso Not Notlar.Contains(str) Then
                            Notlar.Add(row("ACIKLAMA"))
                        End If
                    Next
                End If
            End Using
        End If


        ' This source is switched on by the caller's argument, while the other two are switched on
        ' by flags on info.
        If bakiyeGider Then
            Using dtBakiye As DataTable = DataLayer.GetInstance.GetDataTable("EXEC E_FATURA_BAKIYE @ID =" & fisId).Value
                If Not IsNothing(dtBakiye) AndAlso dtBakiye.Rows.Count > 0 Then
                    For Each row As DataRow In dtBakiye.Rows
                        Dim str = row("ACIKLAMA").ToString()
                        If str.NotEmpty AndAlso Not Notlar.Contains(str) Then
                            Notlar.Add(row("ACIKLAMA"))
                        End If
                    Next
                End If
            End Using
        End If

        If info.KapatmaGonderilir Then
            ' This procedure takes its id as @FIS, while the other two take it as @ID.
            Using dtKapatmaNot As DataTable = DataLayer.GetInstance.GetDataTable("EXEC E_FATURA_KAPATMA_NOT @FIS =" & fisId).Value
                If Not IsNothing(dtKapatmaNot) AndAlso dtKapatmaNot.Rows.Count > 0 Then
                    For Each row As DataRow In dtKapatmaNot.Rows
                        Dim str = row("ACIKLAMA").ToString()
                        If str.NotEmpty AndAlso Not Notlar.Contains(str) Then
                            Notlar.Add(row("ACIKLAMA"))
                        End If
                    Next
                End If
            End Using
        End If
    End Sub
End Class

Public Class KargoCarisi
    Public Id As Long = 0
    Public Ad As String = String.Empty
    Public VergiNumarasi As String = String.Empty
    Public Web As String = String.Empty
    Public Il As String = String.Empty
    Public Ilce As String = String.Empty
    Public Ulke As String = String.Empty
    Public PostaKodu As String = String.Empty
    Public Sub New(belge As Belge)
        ' A zero or negative id skips the query entirely, so the object keeps its defaults.
        If belge.KargoCarisi > 0 Then
            Using dt As DataTable = DataLayer.GetInstance.GetDataTable("EXEC E_FATURA_KARGO_CARI @CARI =" & belge.KargoCarisi).Value
                If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
                    ' Only the first row is read and any further rows are ignored. A DBNull text
                    ' cell becomes an empty string through ToString.
                    Id = Conv.Clng_(dt.Rows(0).Item("ID"), 0)
                    Ad = dt.Rows(0).Item("AD").ToString.Trim()
                    VergiNumarasi = dt.Rows(0).Item("VERGI_NUMARASI").ToString.Trim()
                    Web = dt.Rows(0).Item("WEB").ToString.Trim()
                    Il = dt.Rows(0).Item("IL").ToString.Trim()
                    Ilce = dt.Rows(0).Item("ILCE").ToString.Trim()
                    Ulke = dt.Rows(0).Item("ULKE").ToString.Trim()
                    PostaKodu = dt.Rows(0).Item("POSTA_KODU").ToString.Trim()
                End If
            End Using
        End If
    End Sub
End Class
