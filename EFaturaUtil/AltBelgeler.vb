''' <summary>
''' Collects the dispatch notes and orders linked to a document, with GondericiInfo flags able to
''' skip either query. Rows whose BELGENO is empty are ignored.
''' </summary>
Public Class AltBelgeler
  
    Public Class Irsaliye
        Public BelgeNo As String
        Public Tarih As Date
    End Class

    Public Class Siparis
        Public BelgeNo As String
        Public Tarih As Date
    End Class

    Public IrsaliyeList As New List(Of Irsaliye)
    Public SiparisList As New List(Of Siparis)


    Public Sub New(fisId As Int64, info As GondericiInfo)
        Dim fisIdleri As String = fisId.ToString()
        If Not info.IrsaliyelerBelgeIleGitmez Then
            Dim dt = Utility.DataLayer.GetInstance.GetDataTable("EXEC E_FATURA_IRSALIYE_BILGILERI @ID=" & fisId).Value
            If dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    Dim irsaliyeNO As String = dr("BELGENO").ToString()
                    If irsaliyeNO.NotEmpty() Then
                        ' Each linked note's ID is appended so the order query covers them too.
                        ' For example, document 10 with notes 11 and 12 gives "10,11,12".
                        fisIdleri &= "," & dr("ID").ToString()
                        IrsaliyeList.Add(New Irsaliye() With {.BelgeNo = irsaliyeNO, .Tarih = dr("FIS_TARIHI")})
                    End If
                Next

            End If
        End If

        If Not info.SiparislerBelgeIleGitmez Then
            ' When notes are skipped, only the document's own Id is sent.
            Dim dt = Utility.DataLayer.GetInstance.GetDataTable("EXEC E_FATURA_SIPARIS_BILGILERI @ID='" & fisIdleri & "'").Value
            If dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    Dim siparisNo As String = dr("BELGENO").ToString()
                    If siparisNo.NotEmpty() Then
                        SiparisList.Add(New Siparis() With {.BelgeNo = siparisNo, .Tarih = dr("FIS_TARIHI")})
                    End If
                Next
            End If
        End If
    End Sub

End Class
