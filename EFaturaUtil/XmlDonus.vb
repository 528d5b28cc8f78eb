' Carries the outcome of building an e-document for one FisId. DosyaOlustur writes the given lines
' to a file named after FisId, in a folder that GetFileFullPath picks from EBelgeTipi. It then
' reads the file back as bytes and stores the UTF-8 text in Xml. EBelgeTipi and FisId must be set
' before DosyaOlustur is called.
Imports System.IO
Imports System.Text
Imports Extensions
Public Class XmlDonus
    Public Xml As String = Nothing
    Public Uid As String
    Public Tarih As String
    Public FisId As Long
    Public Email As String
    Public DocumentType As String = String.Empty

    Public EBelgeTipi As Utility.Enumlar.BelgeTipi
    Public InternetSatis As New InternetSatisBilgileri

    Public AliciVergiNo As String
    Public Prefix As String
    Public BelgeNo As String


    Private ReadOnly _dosyaUzantisi As String = ".xml"
    Private Function GetFileFullPath() As String
        ' FATURA, IADE_FATURA and TEVKIFAT share KlasorFatura. For example, FisId 1234 becomes
        ' 1234.xml in that folder, and any unmapped type returns an empty string.
        If EBelgeTipi = Utility.Enumlar.BelgeTipi.FATURA Then
            Return Path.Combine(EBelgeConsts.GetInstance.KlasorFatura, FisId & _dosyaUzantisi)
        ElseIf EBelgeTipi = Utility.Enumlar.BelgeTipi.IADE_FATURA Then
            Return Path.Combine(EBelgeConsts.GetInstance.KlasorFatura, FisId & _dosyaUzantisi)
        ElseIf EBelgeTipi = Utility.Enumlar.BelgeTipi.TEVKIFAT Then
            Return Path.Combine(EBelgeConsts.GetInstance.KlasorFatura, FisId & _dosyaUzantisi)
        ElseIf EBelgeTipi = Utility.Enumlar.BelgeTipi.E_ARSIV_FATURA Then
            Return Path.Combine(EBelgeConsts.GetInstance.KlasorArsiv, FisId & _dosyaUzantisi)
        ElseIf EBelgeTipi = Utility.Enumlar.BelgeTipi.E_IRSALIYE Then
            Return Path.Combine(EBelgeConsts.GetInstance.KlasorIrsaliye, FisId & _dosyaUzantisi)
        ElseIf EBelgeTipi = Utility.Enumlar.BelgeTipi.E_MUSTAHSIL Then
            Return Path.Combine(EBelgeConsts.GetInstance.KlasorMustahsil, FisId & _dosyaUzantisi)
        ElseIf EBelgeTipi = Utility.Enumlar.BelgeTipi.E_ADISYON Then
            Return Path.Combine(EBelgeConsts.GetInstance.KlasorAdisyon, FisId & _dosyaUzantisi)
        End If
        Return String.Empty
    End Function
    Friend Sub DosyaOlustur(satirlar As List(Of String))
        Dim filePath = GetFileFullPath()
        ' An empty path means the type has no folder, so nothing is written and Xml is set to
        ' Nothing.
        If filePath.NotEmpty Then
            ' Overwrites any existing file and ends each line with a newline, so the text read
            ' back ends with a line terminator.
            File.WriteAllLines(filePath, satirlar)
            Dim bytes = File.ReadAllBytes(filePath)
            Dim content As String = Encoding.UTF8.GetString(bytes, 0, bytes.Length)
            ' The UTF-8 preamble bytes are decoded to a string so they can be compared with the
            ' start of content.
            Dim byteOrderMarkUtf8 As String = Encoding.UTF8.GetString(Encoding.UTF8.GetPreamble())
            If content.StartsWith(byteOrderMarkUtf8) And byteOrderMarkUtf8.Length > 1 Then
                content = content.Remove(0, byteOrderMarkUtf8.Length)
            End If
            Me.Xml = content
        Else
            Me.Xml = Nothing
        End If
    End Sub

End Class
