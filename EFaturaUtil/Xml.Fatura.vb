' Builds UBL invoice XML as a list of text lines and hands that list to a result object. The
' constructor loads the document for a receipt id, deletes earlier output files for it and fills
' the XmlDonus result. GetXmlFatura then picks a profile from the recipient's sending mode and
' runs GetFatura or TaxFreeGetXml, while GetXmlArsiv builds the e-archive variant. Each builder
' appends header, parties, payment, totals and lines to the shared _rowFile in a fixed order,
' closes the Invoice element, turns apostrophes into double quotes and passes the buffer to
' DosyaOlustur. The buffer is not cleared here, so a second Get call on the same instance appends
' to the first document's lines.
Imports System.Text
Imports System.Xml
Imports Utility
Imports Utility.Enumlar
Imports Utility.Sabitler

Partial Public Class Xml
    Implements IDisposable
    Private _disposed As Boolean = False


#Region "Fields"
    ''' <summary>
    ''' Line buffer for the whole XML document. Each Add appends one line in output order, and
    ''' correct element nesting depends on every builder adding its lines in sequence. ReadOnly only
    ''' fixes the reference, so the list keeps growing across calls.
    ''' </summary>
    Private ReadOnly _rowFile As List(Of String) = New List(Of String)()
#End Region

#Region "Sgk"
    ''' <summary>
    ''' Returns the label for the taxpayer code for the current SGK subtype. Values 6 to 9 each have
    ''' their own text and 10 to 12 give an empty string. Any other value throws, including 0.
    ''' </summary>
    Private Function SgkMukellefKodAciklma() As String
        Select Case _belge.FisAltTipi
            Case 6
                Return "Eczane Sicil Numarası"
            Case 7
                Return "Sağlık Tesisi Kodu"
            Case 8
                Return "Optisyenlik Müessesesi Tesis Kodu"
            Case 9
                Return "Satış Merkezi Kodu"
            Case 10, 11, 12
                Return ""
            Case Else
                Throw New UtilityException("SGK faturaları için belge alt tipi boş geçilemez", "Xml.KdvKotrol", True)
        End Select
    End Function

    ''' <summary>
    ''' Uses the same subtype ranges and the same exception as SgkMukellefKodAciklma, but returns
    ''' the taxpayer name label.
    ''' </summary>
    Private Function SgkMukellefAdAciklma() As String
        Select Case _belge.FisAltTipi
            Case 6
                Return "Eczane Adı"
            Case 7
                Return "Sağlık Tesisi Adı"
            Case 8
                Return "Optisyenlik Müessesesi Adı"
            Case 9
                Return "Satış Merkezi Adı "
            Case 10, 11, 12
                Return ""
            Case Else
                Throw New UtilityException("SGK faturaları için belge alt tipi boş geçilemez", "Xml.KdvKotrol", True)
        End Select
    End Function

    ''' <summary>
    ''' Unlike the two label functions above, subtypes 10 and 11 have labels here and only 12 is
    ''' empty. Subtypes 8 and 9 share one label.
    ''' </summary>
    Private Function SgkMukellefDosyaNoAciklma() As String
        Select Case _belge.FisAltTipi
            Case 6
                Return "Evrak No"
            Case 7
                Return "Evrak Referans No"
            Case 8
                Return "Evrak No (evrakId)"
            Case 9
                Return "Evrak No (evrakId)"
            Case 10
                Return "Abone No"
            Case 11
                Return "Harcama Referans No (harcamaId)"
            Case 12
                Return ""
            Case Else
                Throw New UtilityException("SGK faturaları için belge alt tipi boş geçilemez", "Xml.KdvKotrol", True)
        End Select
    End Function

    ''' <summary>
    ''' Writes the billing period from the document's SGK start and end values. They are inserted as
    ''' returned, without XmlMetin escaping.
    ''' </summary>
    Private Sub SgkAddInvoicePeriod()
        _rowFile.Add("<cac:InvoicePeriod>")
        _rowFile.Add("<cbc:StartDate>" & _belge.SgkDonemBaslangicGet & "</cbc:StartDate>")
        _rowFile.Add("<cbc:EndDate>" & _belge.SgkDonemBitisGet & "</cbc:EndDate>")
        _rowFile.Add("</cac:InvoicePeriod>")
    End Sub

    ''' <summary>
    ''' Maps each subtype from 6 to 12 to one fixed AccountingCost code. Subtype 12 still writes a
    ''' code even though its label functions return empty. Other values throw, so the document must
    ''' have an SGK subtype set before this runs.
    ''' </summary>
    Private Sub SgkAddAccountingCost()
        Select Case _belge.FisAltTipi
            Case 6
                _rowFile.Add("<cbc:AccountingCost>SAGLIK_ECZ</cbc:AccountingCost>")
            Case 7
                _rowFile.Add("<cbc:AccountingCost>SAGLIK_HAS</cbc:AccountingCost>")
            Case 8
                _rowFile.Add("<cbc:AccountingCost>SAGLIK_OPT</cbc:AccountingCost>")
            Case 9
                _rowFile.Add("<cbc:AccountingCost>SAGLIK_MED</cbc:AccountingCost>")
            Case 10
                _rowFile.Add("<cbc:AccountingCost>ABONELIK</cbc:AccountingCost>")
            Case 11
                _rowFile.Add("<cbc:AccountingCost>MAL_HIZMET</cbc:AccountingCost>")
            Case 12
                _rowFile.Add("<cbc:AccountingCost>DIGER</cbc:AccountingCost>")
            Case Else
                Throw New UtilityException("SGK faturaları için belge alt tipi boş geçilemez", "Xml.KdvKotrol", True)
        End Select
    End Sub

#End Region

#Region "TaxFree"
    ''' <summary>
    ''' Builds the tax-free invoice in schema order: header with the line count, note, despatch
    ''' reference, signature, supplier, customer parties, payment, allowances, exchange rates, tax
    ''' total, monetary total, then lines. If the supplier or line step reports False, the result
    ''' object comes back at once, with no closing tag and no file.
    ''' </summary>
    Private Function TaxFreeGetXml(faturaTipi As String) As XmlDonus
        ' Overrides the InvoiceFatura type that GetXmlFatura sets before it dispatches here.
        _xmlDonus.EBelgeTipi = BelgeTipi.CustomsTaxFree
        AddFisBilgileriFatura(faturaTipi, _belge.Satirlar.Count)
        IhracatAddNote()
        AddDespatchDocumentReference()
        AddSignature()
        If Not AddAccountingSupplierParty() Then
            Return _xmlDonus
        End If
        If Not AddAccountingCustomerPartyTaxfree() Then
            Return _xmlDonus
        End If
        AddPaymentMeans(False)
        AddPaymentTerms()
        AddAllowanceCharge()
        ' Unlike GetFatura, this path writes the tax and payment exchange rates as well as the
        ' pricing rate.
        TaxExchangeRate()
        PricingExchangeRate()
        TaxFreePaymentExchangeRate()
        TaxFreeAddTaxTotal()
        AddLegalMonetaryTotal()
        If Not AddLinesTaxFree() Then
            Return _xmlDonus
        End If
        _rowFile.Add("</Invoice>")
        ' Every apostrophe in the buffer becomes a double quote, including ones inside text
        ' values such as the 501 exemption reason; the customer's name, passed through XmlMetin,
        ' holds &apos; instead and keeps it. This is what turns the single-quoted attribute
        ' literals into valid attribute quoting, so it must run after the last line is added and
        ' before DosyaOlustur.
        For i = 0 To (_rowFile.Count) - 1
            _rowFile.Item(i) = _rowFile (i).Replace("'", """")
        Next
        _xmlDonus.DosyaOlustur(_rowFile)
        Return _xmlDonus
    End Function

    ''' <summary>
    ''' Writes the buyer party for a tax-free sale. It has a fixed TAXFREE identifier, an address
    ''' whose city fields are empty and whose only filled value is the country name, an empty phone
    ''' and the traveller's Person block.
    ''' </summary>
    Private Sub TaxFreeAddExportCari()
        _rowFile.Add("<cac:BuyerCustomerParty>")
        _rowFile.Add("<cac:Party>")
        _rowFile.Add("<cac:PartyIdentification>")
        _rowFile.Add("<cbc:ID schemeID='PARTYTYPE'>TAXFREE</cbc:ID>")
        _rowFile.Add("</cac:PartyIdentification>")

        _rowFile.Add("<cac:PostalAddress>")
        _rowFile.Add("<cbc:ID/>")
        _rowFile.Add("<cbc:CitySubdivisionName></cbc:CitySubdivisionName>")
        _rowFile.Add("<cbc:CityName></cbc:CityName>")
        _rowFile.Add("<cac:Country>")
        _rowFile.Add("<cbc:Name>" & XmlMetin(_belge.Alici.Ulke) & "</cbc:Name>")
        _rowFile.Add("</cac:Country>")
        _rowFile.Add("</cac:PostalAddress>")
        _rowFile.Add("<cac:Contact>")
        _rowFile.Add("<cbc:Telephone/>")
        _rowFile.Add("</cac:Contact>")

        TaxFreeAddPerson()

        _rowFile.Add("</cac:Party>")
        _rowFile.Add("</cac:BuyerCustomerParty>")
    End Sub

    ''' <summary>
    ''' Splits the buyer's name on single spaces. The last non-empty token becomes the family name,
    ''' and the tokens before it, joined with spaces, become the first name. Example: "AAA BBB CCC"
    ''' gives FirstName "AAA BBB" and FamilyName "CCC".
    ''' </summary>
    Private Sub TaxFreeAddPerson()
        ' A one-word name gets a ". " prefix so that it splits into two tokens. For example, "CCC"
        ' becomes ". CCC", which gives FirstName "." and FamilyName "CCC". This writes back to the
        ' buyer record, so later code that reads Alici.Adi sees the prefix.
        If Not _belge.Alici.Adi.Contains(" ") Then
            _belge.Alici.Adi = ". " & _belge.Alici.Adi
        End If

        Dim adParcalari As String()
        adParcalari = _belge.Alici.Adi.Split(" "c)
        Dim soyadi As String
        Dim sayac = adParcalari.Length - 1
        soyadi = adParcalari(sayac).Trim()
        ' A trailing space leaves an empty last token, so the code falls back one token. Example:
        ' "AAA BBB " splits into "AAA", "BBB" and "", giving FamilyName "BBB" and FirstName "AAA".
        ' Only one empty token is skipped; with two trailing spaces the fallback is empty too.
        If soyadi.IsEmpty Then
            sayac -= 1
            soyadi = adParcalari(sayac)
        End If

        ' Every token is prefixed with a space, so the joined text starts with one and is trimmed
        ' when written.
        Dim isim = String.Empty
        For i = 0 To sayac - 1
            isim = isim & " " & adParcalari(i)
        Next i
        ' An empty family name gets this far only when the fallback token is empty as well, for
        ' example with two trailing spaces or a name made only of spaces.
        If soyadi.IsEmpty Then Throw New UtilityException((_belge.Alici.Adi & "  Müsterisi İSİM bilgisi yetersiz"), "Xml.AddPerson", True)
        _rowFile.Add("<cac:Person>")
        _rowFile.Add("<cbc:FirstName>" + XmlMetin(isim.Trim()) + "</cbc:FirstName>")
        _rowFile.Add("<cbc:FamilyName>" + XmlMetin(soyadi.Trim()) + "</cbc:FamilyName>")
        ' The country is written here without XmlMetin, unlike in the address block above.
        _rowFile.Add("<cbc:NationalityID>" & _belge.Alici.Ulke & "</cbc:NationalityID>")
        ' The identity document reference is written only when there is a passport number and
        ' IsDate accepts the passport date. Otherwise the Person element has no document
        ' reference.
        If _belge.Alici.PasaportNo.NotEmpty AndAlso IsDate(_belge.Alici.PasaportTarihi) Then
            _rowFile.Add("<cac:IdentityDocumentReference>")
            _rowFile.Add("<cbc:ID>" & _belge.Alici.PasaportNo & "</cbc:ID>")
            _rowFile.Add("<cbc:IssueDate>" & TaxFreeGetPasaportDateString() & "</cbc:IssueDate>")
            _rowFile.Add("</cac:IdentityDocumentReference>")
        End If
        _rowFile.Add("</cac:Person>")
    End Sub

    ''' <summary>
    ''' Writes the customer side of a tax-free invoice in a fixed order: the party from
    ''' AddMaliyeBakanligi, the buyer with the traveller, then the tax representative. It returns
    ''' True in every case.
    ''' </summary>
    Private Function AddAccountingCustomerPartyTaxfree() As Boolean
        AddMaliyeBakanligi()
        TaxFreeAddExportCari()
        TaxFreeAddGlobalBlue()
        Return True
    End Function

    ''' <summary>
    ''' Writes a tax representative party whose identifiers, name, address and contact are all
    ''' hard-coded. Nothing comes from the document, so every tax-free invoice names the same
    ''' intermediary.
    ''' </summary>
    Private Sub TaxFreeAddGlobalBlue()
        _rowFile.Add("<cac:TaxRepresentativeParty> ")
        _rowFile.Add("<cbc:WebsiteURI>https://www.globalblue.com/business/turkey/</cbc:WebsiteURI>")

        _rowFile.Add("<cac:PartyIdentification>")
        _rowFile.Add("<cbc:ID schemeID='ARACIKURUMVKN'>3810044287</cbc:ID>")
        _rowFile.Add("</cac:PartyIdentification>")

        _rowFile.Add("<cac:PartyIdentification>")
        _rowFile.Add("<cbc:ID schemeID='ARACIKURUMETIKET'>urn:mail:yolcuberaberpk@globalblue.com</cbc:ID>")
        _rowFile.Add("</cac:PartyIdentification>")

        _rowFile.Add("<cac:PartyName>")
        _rowFile.Add("<cbc:Name>GLOBAL BLUE TURİSTİK HİZMETLER A.Ş.</cbc:Name>")
        _rowFile.Add("</cac:PartyName>")

        _rowFile.Add("<cac:PostalAddress>")
        _rowFile.Add("<cbc:Room>29</cbc:Room>")
        _rowFile.Add("<cbc:StreetName></cbc:StreetName>")
        _rowFile.Add("<cbc:BuildingName></cbc:BuildingName>")
        _rowFile.Add("<cbc:BuildingNumber>29</cbc:BuildingNumber>")
        _rowFile.Add("<cbc:CitySubdivisionName>Şişli</cbc:CitySubdivisionName>")
        _rowFile.Add("<cbc:CityName>İstanbul</cbc:CityName>")
        _rowFile.Add("<cbc:PostalZone>34364</cbc:PostalZone>")
        _rowFile.Add("<cbc:Region></cbc:Region>")
        _rowFile.Add("<cac:Country>")
        _rowFile.Add("<cbc:Name>Türkiye</cbc:Name>")
        _rowFile.Add("</cac:Country>")
        _rowFile.Add("</cac:PostalAddress>")

        _rowFile.Add("<cac:Contact>")
        _rowFile.Add("<cbc:Telephone>02122321121</cbc:Telephone>")
        _rowFile.Add("<cbc:Telefax>02122321121</cbc:Telefax>")
        _rowFile.Add("<cbc:ElectronicMail>corpcommunications@globalblue.com</cbc:ElectronicMail>")
        _rowFile.Add("</cac:Contact>")
        _rowFile.Add("</cac:TaxRepresentativeParty>")
    End Sub

    ''' <summary>
    ''' Writes one InvoiceLine per document row, with IDs counting up from 1. Each line has a
    ''' discount AllowanceCharge, a tax subtotal tied to exemption code 501, the item identifiers
    ''' and the unit price. Rows with a free quantity are followed by a line from
    ''' AddLineInvoiceBedelsiz, which receives the current line number. Returns True in every case.
    ''' </summary>
    Private Function AddLinesTaxFree() As Boolean
        Dim satirNo = 0
        For Each stok As Satir In _belge.Satirlar
            satirNo += 1
            _rowFile.Add("<cac:InvoiceLine>")
            _rowFile.Add("<cbc:ID>" & satirNo & "</cbc:ID>")
            _rowFile.Add("<cbc:InvoicedQuantity unitCode='" & stok.StokBrimListeAd & "'>" & Aritmetik.GetInstance.YuvarlaMiktar(stok.MiktarFis).ToString() & "</cbc:InvoicedQuantity>")
            ' LineExtensionAmount is the row's Tutar, the base that the discount percentage below
            ' is applied to.
            _rowFile.Add("<cbc:LineExtensionAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(stok.Tutar).ToString() & "</cbc:LineExtensionAmount>")
            _rowFile.Add("<cac:AllowanceCharge>")
            _rowFile.Add("<cbc:ChargeIndicator>false</cbc:ChargeIndicator>")
            ' IskontoHesap is a percentage. For example, 10 gives a factor of 0.1, and with a
            ' Tutar of 200 the allowance Amount is 0.1 × 200 = 20 before rounding. Factor and
            ' amount are rounded by different functions.
            _rowFile.Add("<cbc:MultiplierFactorNumeric>" & Aritmetik.GetInstance.YuvarlaFaturaIskonto(stok.IskontoHesap / 100).ToString() & "</cbc:MultiplierFactorNumeric>")
            _rowFile.Add("<cbc:Amount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir((stok.IskontoHesap / 100) * stok.Tutar).ToString() & "</cbc:Amount>")
            _rowFile.Add("</cac:AllowanceCharge>")
            _rowFile.Add("<cac:TaxTotal>")
            _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(stok.ToplamKdv).ToString() & "</cbc:TaxAmount>")
            _rowFile.Add("<cac:TaxSubtotal>")
            ' The taxable amount comes from HesaplananTutar, a separate row value from the Tutar
            ' used for LineExtensionAmount.
            _rowFile.Add("<cbc:TaxableAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(stok.HesaplananTutar).ToString() & "</cbc:TaxableAmount>")
            _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(stok.ToplamKdv) & "</cbc:TaxAmount>")
            _rowFile.Add("<cbc:Percent>" & Conv.CInt_(stok.KdvToptanOran, 0) & "</cbc:Percent>")
            _rowFile.Add("<cac:TaxCategory>")
            _rowFile.Add("<cbc:TaxExemptionReasonCode>501</cbc:TaxExemptionReasonCode>")
            _rowFile.Add("<cbc:TaxExemptionReason>501 Türkiye'de İkamet Etmeyenlere KDV Hesaplanarak Yapılan Satışlar(Yolcu Beraberi Eşya)</cbc:TaxExemptionReason>")
            AddInvoiceLineTaxScheme()
            _rowFile.Add("</cac:TaxCategory>")
            _rowFile.Add("</cac:TaxSubtotal>")
            _rowFile.Add("</cac:TaxTotal>")
            _rowFile.Add("<cac:Item>")
            AddInvoiceLineUrunAdi(stok)
            AddInvoiceLineSaticiKodu(stok.SaticiKodu)
            AddInvoiceLineStokKodu(stok)
            AddInvoiceLineBarkod(stok)
            AddSeriNo(stok)
            _rowFile.Add("</cac:Item>")
            _rowFile.Add("<cac:Price>")
            ' The price currency comes from the row's DovizAd, while the amounts above use the
            ' document's currency.
            _rowFile.Add("<cbc:PriceAmount currencyID='" & stok.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(stok.Fiyat).ToString() & "</cbc:PriceAmount>")
            _rowFile.Add("</cac:Price>")
            _rowFile.Add("</cac:InvoiceLine>")

            ' Only rows with a positive free quantity get the extra line; zero or negative
            ' quantities skip it.
            If Not stok.MiktarBedelsiz > 0 Then Continue For
            AddLineInvoiceBedelsiz(stok, satirNo)
        Next
        Return True
    End Function

    ''' <summary>
    ''' The header TaxAmount is the rounded sum of KdvToplam and OtvToplam. One subtotal follows for
    ''' each entry in Kdvler, and each carries exemption code 501 and tax type code 0015 whatever
    ''' its rate.
    ''' </summary>
    Private Sub TaxFreeAddTaxTotal()
        Dim kdvVergisiTutari = Aritmetik.GetInstance.Yuvarla(_belge.KdvToplam + _belge.OtvToplam)
        _rowFile.Add("<cac:TaxTotal>")
        _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>" & kdvVergisiTutari & "</cbc:TaxAmount>")
        For Each kdv As Kdv In _belge.Kdvler
            _rowFile.Add("<cac:TaxSubtotal>")
            _rowFile.Add("<cbc:TaxableAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(Conv.CDec_(kdv.Matrah, 0D)) & "</cbc:TaxableAmount>")
            _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(Conv.CDec_(kdv.Tutar, 0D)) & "</cbc:TaxAmount>")
            _rowFile.Add("<cbc:Percent>" & kdv.KdvOran & "</cbc:Percent>")
            _rowFile.Add("<cac:TaxCategory>")
            _rowFile.Add("<cbc:TaxExemptionReasonCode>501</cbc:TaxExemptionReasonCode>")
            _rowFile.Add("<cbc:TaxExemptionReason>501 Türkiye'de İkamet Etmeyenlere KDV Hesaplanarak Yapılan Satışlar(Yolcu Beraberi Eşya)</cbc:TaxExemptionReason>")
            _rowFile.Add("<cac:TaxScheme>")
            _rowFile.Add("<cbc:Name>KDV</cbc:Name>")
            _rowFile.Add("<cbc:TaxTypeCode>0015</cbc:TaxTypeCode>")
            _rowFile.Add("</cac:TaxScheme>")
            _rowFile.Add("</cac:TaxCategory>")
            _rowFile.Add("</cac:TaxSubtotal>")
        Next
        _rowFile.Add("</cac:TaxTotal>")
    End Sub

    ''' <summary>
    ''' Writes a payment exchange rate into TRY. If the sender's currency is not TL, the rate is
    ''' DovizKur divided by the cross rate for the document date. For example, 30 / 1.5 = 20 before
    ''' YuvarlaDoviz. Otherwise the element is written only when DovizAdId is not 1, using DovizKur
    ''' directly.
    ''' </summary>
    Private Sub TaxFreePaymentExchangeRate()
        If _gonderici.ParaBirimiTLDegil Then
            _rowFile.Add("<cac:PaymentExchangeRate>")
            _rowFile.Add("<cbc:SourceCurrencyCode>" & _belge.DovizAd & "</cbc:SourceCurrencyCode>")
            _rowFile.Add("<cbc:TargetCurrencyCode>TRY</cbc:TargetCurrencyCode>")
            _rowFile.Add("<cbc:CalculationRate>" & Aritmetik.GetInstance.YuvarlaDoviz(_belge.DovizKur / GetCaprazKur(_belge.GetDateString())) & "</cbc:CalculationRate>")
            _rowFile.Add("<cbc:Date>" & _belge.GetDateString() & "</cbc:Date>")
            _rowFile.Add("</cac:PaymentExchangeRate>")
        Else
            If Not _belge.DovizAdId = 1 Then
                _rowFile.Add("<cac:PaymentExchangeRate>")
                _rowFile.Add("<cbc:SourceCurrencyCode>" & _belge.DovizAd & "</cbc:SourceCurrencyCode>")
                _rowFile.Add("<cbc:TargetCurrencyCode>TRY</cbc:TargetCurrencyCode>")
                _rowFile.Add("<cbc:CalculationRate>" & Aritmetik.GetInstance.YuvarlaDoviz(_belge.DovizKur) & "</cbc:CalculationRate>")
                _rowFile.Add("<cbc:Date>" & _belge.GetDateString() & "</cbc:Date>")
                _rowFile.Add("</cac:PaymentExchangeRate>")
            End If
        End If
    End Sub

    Private Function TaxFreeGetPasaportDateString() As String
        Return _belge.PasaportTarihi.ToString("yyyy-MM-dd")
    End Function
#End Region

#Region "Tarih Saat Kur"
    ''' <summary>
    ''' Year-month-day text, the same format as TaxFreeGetPasaportDateString.
    ''' </summary>
    Private Function GetDateString(tarih As DateTime) As String
        Return tarih.ToString("yyyy-MM-dd")
    End Function

    ''' <summary>
    ''' Mid is 1-based, so this takes characters 12 to 19 of the current-culture DateTime text. That
    ''' slice is hh:mm:ss only when the date part is ten characters followed by a space.
    ''' </summary>
    Public Function GetTimeString(tarih As DateTime) As String
        Return Mid(tarih.ToString(), 12, 8)
    End Function

    ''' <summary>
    ''' Reads a single Decimal from the FARKLI_DOVIZ_KURU procedure for the given date text.
    ''' Apostrophes in the date are doubled so the value stays inside its SQL string literal.
    ''' </summary>
    Public Function GetCaprazKur(tarih As String) As Decimal
        Return DataLayer.GetInstance.GetValue(Of Decimal)("EXEC FARKLI_DOVIZ_KURU @TARIH = '" & Replace(tarih, "'", "''") & "'")
    End Function

    ''' <summary>
    ''' Deletes earlier output files named after this document's Id in the KlasorFatura,
    ''' KlasorArsiv, KlasorIrsaliye and KlasorMustahsil folders, so a rebuild starts with no stale
    ''' file. Only the archive folder is created if missing; the other folders are only checked for
    ''' files.
    ''' </summary>
    Private Sub XmlFileCreateControl()
        If My.Computer.FileSystem.FileExists(EBelgeConsts.GetInstance.KlasorFatura & "\" + _belge.Id.ToString() + "-Fatura.xml") Then My.Computer.FileSystem.DeleteFile(EBelgeConsts.GetInstance.KlasorFatura & "\" + _belge.Id.ToString() + "-Fatura.xml")
        If Not My.Computer.FileSystem.DirectoryExists(EBelgeConsts.GetInstance.KlasorArsiv) Then My.Computer.FileSystem.CreateDirectory(EBelgeConsts.GetInstance.KlasorArsiv)
        If My.Computer.FileSystem.FileExists(EBelgeConsts.GetInstance.KlasorArsiv & "\" + _belge.Id.ToString() + "-e_arsiv.xml") Then My.Computer.FileSystem.DeleteFile(EBelgeConsts.GetInstance.KlasorArsiv & "\" + _belge.Id.ToString() + "-e_arsiv.xml")
        If My.Computer.FileSystem.FileExists(EBelgeConsts.GetInstance.KlasorIrsaliye & "\" + _belge.Id.ToString() + "-e_irsaliye.xml") Then My.Computer.FileSystem.DeleteFile(EBelgeConsts.GetInstance.KlasorIrsaliye & "\" + _belge.Id.ToString() + "-e_irsaliye.xml")
        If My.Computer.FileSystem.FileExists(EBelgeConsts.GetInstance.KlasorMustahsil & "\" + _belge.Id.ToString() + "-e_mustahsil.xml") Then My.Computer.FileSystem.DeleteFile(EBelgeConsts.GetInstance.KlasorMustahsil & "\" + _belge.Id.ToString() + "-e_mustahsil.xml")
    End Sub
#End Region

    ''' <summary>
    ''' Loads the document for the receipt id and prepares the result. The caller's prefix is kept
    ''' in sabitOnEk for the result's Prefix. The value passed to Belge may change by integrator:
    ''' two integrators blank a three-character prefix, and one always gets a fixed
    ''' sixteen-character value.
    ''' </summary>
    Public Sub New(fis As Long, belgeNoSabiti As String, belgeOlusturmaTipi As BelgeOlusturmaTipi, gonderici As GondericiInfo)
        _gonderici = gonderici
        Dim sabitOnEk = belgeNoSabiti
        If (_gonderici.Entegrator.Equals(Entegratorler.Invoiceport) AndAlso (belgeNoSabiti.Length = 3)) Then
            belgeNoSabiti = ""
        ElseIf (_gonderici.Entegrator.Equals(Entegratorler.Logo) AndAlso (belgeNoSabiti.Length = 3)) Then
            belgeNoSabiti = ""
        ElseIf _gonderici.Entegrator.Equals(Entegratorler.Mysoft) Then
            belgeNoSabiti = "ABC2009123456789"
        End If
        _belge = New Belge(fis, belgeNoSabiti, belgeOlusturmaTipi, _gonderici)
        ' This must come after Belge is built, because the file names depend on _belge.Id.
        XmlFileCreateControl()
        ' The result is filled from the loaded document's Uid, date, email and tax number; the
        ' document number is trimmed when copied.
        _xmlDonus = New XmlDonus() With {.FisId = fis, .Uid = _belge.Uid, .Tarih = _belge.GetDateString, .Email = _belge.Alici.Email, .AliciVergiNo = _belge.Alici.VergiNo, .Prefix = sabitOnEk}
        _xmlDonus.BelgeNo = _belge.EBelgeNo.Trim
    End Sub

    ''' <summary>
    ''' Chooses the profile from the recipient's EFaturaTipId. For e-archive recipients a tax-free
    ''' print type comes first, then a sender FaturaTipId of 1 selects TICARIFATURA and any other
    ''' value TEMELFATURA. Both SGK e-invoice modes use TEMELFATURA. Unmatched modes fall back to
    ''' tax-free or TICARIFATURA in the same way.
    ''' </summary>
    Public Function GetXmlFatura() As XmlDonus
        _xmlDonus.EBelgeTipi = BelgeTipi.InvoiceFatura
        Select Case _belge.Alici.EFaturaTipId
            Case BelgeGonderimSekli.EArsivFatura
                If _belge.FisBasimTipi = BelgeBasımTipi.XmlTaxFree Then
                    Return TaxFreeGetXml("YOLCUBERABERFATURA")
                End If
                If _gonderici .FaturaTipId =1 Then Return GetFatura("TICARIFATURA")
                Return GetFatura("TEMELFATURA")
            Case BelgeGonderimSekli.Efatura
                Return GetFatura("TICARIFATURA")
            Case BelgeGonderimSekli.TemelFatura
                Return GetFatura("TEMELFATURA")
            Case BelgeGonderimSekli.KamuFatura
                Return GetFatura("KAMU")
            Case BelgeGonderimSekli.Ihracat
                Return GetXmlIhracat("IHRACAT")
            Case BelgeGonderimSekli.TaxFree
                Return TaxFreeGetXml("YOLCUBERABERFATURA")
            Case BelgeGonderimSekli.SgkEfaktura
                Return GetFatura("TEMELFATURA")
            Case BelgeGonderimSekli.SgkKamuEfatura
                Return GetFatura("TEMELFATURA")
            Case BelgeGonderimSekli.SgkIlac
                Return GetFatura("ILAC_TIBBICIHAZ")
            Case BelgeGonderimSekli.IdisEfatura
                Return GetFatura("IDIS")
            Case BelgeGonderimSekli.YatirimTesvik
                Return GetFatura("YATIRIMTESVIK")
            Case Else
                If _belge.FisBasimTipi = BelgeBasımTipi.XmlTaxFree Then
                    Return TaxFreeGetXml("YOLCUBERABERFATURA")
                End If
                Return GetFatura("TICARIFATURA")
        End Select
    End Function

    ''' <summary>
    ''' Follows the same order as TaxFreeGetXml, but with no export note and no tax or payment
    ''' exchange rates, and with the general customer, tax total and line writers. belgeTipi goes to
    ''' AddFisBilgileriFatura together with the row count.
    ''' </summary>
    Private Function GetFatura(belgeTipi As String) As XmlDonus
        AddFisBilgileriFatura(belgeTipi, _belge.Satirlar.Count)
        AddDespatchDocumentReference()
        AddSignature()
        If Not AddAccountingSupplierParty() Then
            Return _xmlDonus
        End If
        ' These are the same two flags that GetXmlArsiv passes as elektronik and internetsatisi;
        ' both are off for this path.
        If Not AddAccountingCustomerParty(False, False) Then
            Return _xmlDonus
        End If
        AddPaymentMeans(False)
        AddPaymentTerms()
        AddAllowanceCharge()
        PricingExchangeRate()
        AddTaxTotal()
        AddLegalMonetaryTotal()
        If Not AddLinesInvoice() Then
            Return _xmlDonus
        End If
        _rowFile.Add("</Invoice>")
        For i = 0 To (_rowFile.Count) - 1
            ' Same apostrophe-to-double-quote pass as in TaxFreeGetXml; it runs after the closing
            ' tag is added.
            _rowFile.Item(i) = _rowFile (i).Replace("'", """")
        Next
        _xmlDonus.DosyaOlustur(_rowFile)
        Return _xmlDonus
    End Function

    ''' <summary>
    ''' Tags the result as AdisyonTarh and hands the whole build to GetAdisyon with the loaded
    ''' document.
    ''' </summary>
    Public Function GetXmlAdisyon() As XmlDonus
        _xmlDonus.EBelgeTipi = BelgeTipi.AdisyonTarh
        Return GetAdisyon(_belge)
    End Function

    ''' <summary>
    ''' Builds the e-archive invoice. XmlInternet clears elektronik, which gives DocumentType KAGIT,
    ''' and XmlArsivInternetSatisi sets internetsatisi. Any print type other than XmlInternet,
    ''' XmlArsiv or XmlArsivInternetSatisi throws before anything is added to the buffer.
    ''' </summary>
    Public Function GetXmlArsiv() As XmlDonus
        _xmlDonus.EBelgeTipi = BelgeTipi.InvoiceArsiv
        Dim elektronik = True
        Dim internetsatisi As Boolean
        If _belge.FisBasimTipi = BelgeBasımTipi.XmlInternet Then
            elektronik = False
        ElseIf _belge.FisBasimTipi = BelgeBasımTipi.XmlArsiv Then
        ElseIf _belge.FisBasimTipi = BelgeBasımTipi.XmlArsivInternetSatisi Then
            internetsatisi = True
        Else
            Throw New UtilityException("Fiş basım tipi boş ", "Xml.GetXmlArsiv", True)
        End If

        AddFisBilgileriArsiv("EARSIVFATURA", _belge.Satirlar.Count)
        If elektronik Then
            _xmlDonus.DocumentType = "ELEKTRONIK"
        Else
            _xmlDonus.DocumentType = "KAGIT"
        End If
        AddDespatchDocumentReference()
        ' Three integrator branches pass a fresh GUID string. Two others pass the internet-sale
        ' flag, one of them through AdditionalDocumentReferenceMySoft. An integrator that matches
        ' none of these gets no additional reference here.
        If _gonderici.Entegrator.Equals(Entegratorler.Argela) Then
            AdditionalDocumentReference(Guid.NewGuid.ToString)
        ElseIf _gonderici.Entegrator.Equals(Entegratorler.Camlica) Then
            AdditionalDocumentReference(internetsatisi)
        ElseIf  _gonderici.Entegrator.Equals(entegratorler.Logo) Then
            AdditionalDocumentReference(Guid.NewGuid.ToString)
        ElseIf _gonderici.Entegrator.Equals(Entegratorler.Mysoft) Then
            AdditionalDocumentReferenceMySoft(internetsatisi)
        ElseIf _gonderici.Entegrator.In(Entegratorler.Uyumsoft) Then
            AdditionalDocumentReference(Guid.NewGuid.ToString)
            ' In this branch the internet-sale details are stored on the result object, not
            ' written as XML lines. They cover the marketplace, payment and shipment dates, the
            ' payment type name read from INTERNET_ODEME_SEKLI, and the cargo sender.
            If internetsatisi Then
                _xmlDonus.InternetSatis.IsInternetSatisi = True
                _xmlDonus.InternetSatis.WebAddress = _belge.SatildigiPazarYeri
                _xmlDonus.InternetSatis.PaymentDate = _belge.GetDateOdemeString
                _xmlDonus.InternetSatis.SendDate = _belge.GetDateGonderimString
                _xmlDonus.InternetSatis.PaymentType = DataLayer.GetInstance.GetString("SELECT AD FROM INTERNET_ODEME_SEKLI WHERE ID='" & Replace(_belge.InternetOdemeSekli, "'", "''") & "'").Value
                ' The payment intermediary name is filled only for payment codes "1" and "97".
                If _belge.InternetOdemeSekli = "1" OrElse _belge.InternetOdemeSekli = "97" Then
                    _xmlDonus.InternetSatis.PaymentMidierName = _belge.InternetOdemeAciklamasi
                End If
                Dim kargo = _belge.GetKargoBilgileri
                _xmlDonus.InternetSatis.KargoSenderName = kargo.Ad
                _xmlDonus.InternetSatis.KargoSenderTcknVkn = kargo.VergiNumarasi
            End If
        End If
        ' From the signature onward the order matches GetFatura, except that the customer party
        ' and payment means receive the flags set above.
        AddSignature()
        If Not AddAccountingSupplierParty() Then
            Return _xmlDonus
        End If
        If Not AddAccountingCustomerParty(elektronik, internetsatisi) Then
            Return _xmlDonus
        End If
        AddPaymentMeans(internetsatisi)
        AddPaymentTerms()
        AddAllowanceCharge()
        PricingExchangeRate()
        AddTaxTotal()
        AddLegalMonetaryTotal()
        If Not AddLinesInvoice() Then
            Return _xmlDonus
        End If
        _rowFile.Add("</Invoice>")
        For i = 0 To (_rowFile.Count) - 1
            _rowFile.Item(i) = _rowFile (i).Replace("'", """")
        Next
        _xmlDonus.DosyaOlustur(_rowFile)
        Return _xmlDonus
    End Function

End Class
