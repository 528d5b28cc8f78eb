' Loads the original-seller party of a document. When the document's AsilSaticiCarisi id is
' positive, it runs a stored procedure and copies the first row's columns, trimmed, into the
' public fields; otherwise every field keeps its default.
Imports Utility
Imports Utility.Sabitler
Public Class IrsalyeAsilSaticiCarisi
    Public Id As Long = 0
    Public Ad As String = String.Empty
    Public VergiNumarasi As String = String.Empty
    Public Web As String = String.Empty
    Public Il As String = String.Empty
    Public Ilce As String = String.Empty
    Public Ulke As String = String.Empty
    Public PostaKodu As String = String.Empty
    Public Adres As String = String.Empty
    Public Sub New(belge As Belge)
        ' A zero or negative id skips the query, leaving Id at 0 and every string empty.
        If (belge.AsilSaticiCarisi > 0) Then
            Dim sql = "EXEC E_IRSALIYE_ASIL_SATICI_CARISI @CARI =" & belge.AsilSaticiCarisi
            Using tempTable = DataLayer.GetInstance.GetDataTable(sql).Value
                If IsNothing(tempTable) = False AndAlso tempTable.Rows.Count > 0 Then

                    Id = Conv.Clng_(tempTable.Rows(0)("ID"), 0)
                    Ad = tempTable.Rows(0)("AD").ToString().Trim()
                    VergiNumarasi = tempTable.Rows(0)("VERGI_NUMARASI").ToString().Trim()
                    ' When IsEmpty reports no tax number, the identity number column is used
                    ' instead, so VergiNumarasi holds whichever identifier the row has.
                    If VergiNumarasi.IsEmpty() Then
                        VergiNumarasi = tempTable.Rows(0)("KIMLIK_NO").ToString().Trim()
                    End If
                    Web = tempTable.Rows(0)("WEB").ToString().Trim()
                    Il = tempTable.Rows(0)("IL").ToString().Trim()
                    Ilce = tempTable.Rows(0)("ILCE").ToString().Trim()
                    Ulke = tempTable.Rows(0)("ULKE").ToString().Trim()
                    PostaKodu = tempTable.Rows(0)("POSTA_KODU").ToString().Trim()
                    Adres = tempTable.Rows(0)("Adres").ToString().Trim()
                End If
            End Using
        End If
    End Sub
End Class
