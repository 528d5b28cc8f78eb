' Holds one row of the EBELGE table as read by GondericiManege.ReadData through DataLayer's
' GetList. ReadData overwrites the address fields of rows whose LOKASYON is 0 with the first
' EBELGE_FIRMA_ADRES row, then wraps each row in a GondericiInfo. Nothing here validates or
' converts values, so every field holds whatever the query returned for the column of the same
' name.
Imports Utility

Public Class GondericiDto
    Public Property ID As Long
    ''' <summary>
    ''' Matched against location ids when a sender is chosen; 0 marks the default row that lookups
    ''' fall back to when no location matches.
    ''' </summary>
    Public Property LOKASYON As Long
    Public Property PARENT As Long
    Public Property E_FATURA_FIRMA As Long
    ''' <summary>
    ''' Brackets are needed because Alias is a reserved word in Visual Basic.
    ''' </summary>
    Public Property [ALIAS] As String
    Public Property ALIAS_G As String
    Public Property E_FATURA_FIRMA_KODU As String
    Public Property E_FATURA_KULLANICI_ADI As String
    Public Property E_FATURA_TIPI As Long
    Public Property E_FATURA_SIFRE As String
    Public Property EFATURA_ACIKLAMA_YOLLA As Boolean
    Public Property E_FATURADA_IRSALIYE_GITMEZ As Boolean
    Public Property E_FATURADA_SIPARIS_GITMEZ As Boolean
    Public Property POS_EFATURA_GONDERIR As Boolean
    Public Property AS_E_FATURA As Boolean
    Public Property VARSAYILAN_E_ARSIV_TIPI As Long
    Public Property E_FATURA_EKNOT As Boolean
    Public Property E_FATURADA_BAKIYE_GIDER As Boolean
    Public Property E_IRSALIYEDE_BAKIYE_GIDER As Boolean
    Public Property E_FATURA_KAPATMA As Boolean
    Public Property E_FATURADA_TABELA_ADINI_YOLLA As Boolean
    Public Property IRSALIYE_FIYATLI_GONDERILIR As Boolean
    Public Property E_BELGELERDE_CEP_TELEFONU As Boolean
    Public Property POS_ELEKTRONIK_ARSIV_GONDERIR As Boolean
    Public Property E_FATURA_IBAN As String
    Public Property IBAN_PARA_BIRIMI As String
    Public Property E_FATURA_HESAP_ACIKLAMA As String
    Public Property KAC_GUNLUK_EBELGE_ALINACAK As Integer
    Public Property E_FIS_FIRMA As Long
    Public Property E_FIS_ALIAS As String
    Public Property E_FIS_ALIAS_G As String
    Public Property E_FIS_FIRMA_KODU As String
    Public Property E_FIS_KULLANICI_ADI As String
    Public Property E_FIS_SIFRE As String
    Public Property WEB As String
    Public Property TICARI_SICILNO As String
    Public Property MERSIS_NO As String
    Public Property VERGI_DAIRESI As String
    Public Property VERGI_NUMARASI As String
    Public Property AD As String
    ''' <summary>
    ''' For LOKASYON 0 rows, ReadData replaces this and the POSTA_KODU, TELEFON, FAX, EMAIL, ILCE
    ''' and IL values with those of the first address row.
    ''' </summary>
    Public Property ADRES As String
    Public Property ILCE As String
    Public Property IL As String
    Public Property POSTA_KODU As String
    Public Property TELEFON As String
    Public Property FAX As String
    Public Property EMAIL As String
    Public Property KISI_ADI As String
    Public Property KISI_SOYADI As String
    Public Property TAPDK As String
    Public Property DOVIZ_TAKIP As Boolean
    Public Property VADE_TARIHI_GONDERILIR As Boolean
    Public Property XSLT As String
End Class
