' Reads label and value rows for a document and stores each row with a non-empty DEGER as one
' concatenated string in Etiketler.
Imports System.Data.SqlClient
Imports Utility

Public Class AracSatisBilgileri

    Public Etiketler As List(Of String) = New List(Of String)

    Public Sub New(fisId As String)


        ' A Nothing id becomes an empty string, and single quotes are doubled.
        Using dt = Utility.DataLayer.GetInstance.GetDataTable("EXEC E_FATURA_FIS_ARAC_SATIS_BILGI @ID = '" & If(fisId, "").Replace("'", "''") & "'")

            If (dt.NotNothing()) Then

                For Each dr As DataRow In dt.Value.Rows

                    Dim deger As String = dr("DEGER").ToString()

                    If (deger.NotEmpty()) Then
                        ' ETIKET "Renk: " with DEGER "Beyaz" gives "Renk: Beyaz".
                        Dim etiket As String = dr("ETIKET").ToString() & deger
                        If etiket.NotEmpty Then Etiketler.Add(etiket)
                    End If

                Next
            End If
        End Using

    End Sub


End Class
