' Builds three kinds of UBL XML document as lists of text rows in the shared _rowFile list: an
' ADISYON credit note, an export e-invoice and a despatch advice. Each of the three builders
' writes elements strictly in output order by calling helpers that append to _rowFile and read the
' same _belge, _gonderici and _xmlDonus state. Rows are written with single-quoted attributes.
' After the root element is closed, every row has its single quotes turned into double quotes and
' the list is handed to _xmlDonus.DosyaOlustur. In the credit note and export builders, a helper
' returning False makes the builder return _xmlDonus at once, without closing the root or calling
' DosyaOlustur.
Imports System.Xml
Imports EFaturaUtil.Ettn
Imports Utility
Imports Utility.Enumlar
Imports EFaturaUtil.Gibport

Partial Public Class Xml
    Implements IDisposable

    ''' <summary>
    ''' The document being converted; it supplies the currency name, the totals, the lines and the
    ''' buyer data read by every builder.
    ''' </summary>
    Private ReadOnly _belge As Belge
    ''' <summary>
    ''' Object each builder returns. It supplies Prefix, Uid and Tarih for the header, receives
    ''' EBelgeTipi, and gets the finished rows through DosyaOlustur.
    ''' </summary>
    Private ReadOnly _xmlDonus As XmlDonus
    ''' <summary>
    ''' Sender settings: identity and address for the supplier party, the Entegrator value that
    ''' chooses branches, the AciklamaYolla switch and the stored signature rows.
    ''' </summary>
    Private ReadOnly _gonderici As GondericiInfo

    ''' <summary>
    ''' Builds a CreditNote with type code ADISYON in this order: header, parties, seller party with
    ''' the table name, document tax total, monetary totals, then one CreditNoteLine per entry in
    ''' _belge.Satirlar. The line count and the table name come from the belge argument; everything
    ''' else comes from _belge.
    ''' </summary>
    Private Function GetAdisyon(belge As Belge) As XmlDonus
        ' The declaration uses single quotes like every other row; the loop at the end turns them
        ' into double quotes.
        _rowFile.Add("<?xml version='1.0' encoding='utf-8'?>")
        _rowFile.Add("<CreditNote xmlns:cbc='urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2'" _
                     & " xmlns:cac='urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2'" _
                     & " xmlns:ds='http://www.w3.org/2000/09/xmldsig#'" _
                     & " xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'" _
                     & " xmlns:ext='urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2'" _
                     & " xmlns:xades='http://uri.etsi.org/01903/v1.3.2#'" _
                     & " xmlns='urn:oasis:names:specification:ubl:schema:xsd:CreditNote-2'>")

        'GIB -- sisteminde ext:UBLExtension oluyor...
        If _gonderici.Entegrator <> Entegratorler.Gib Then _
            _rowFile.Add("<ext:UBLExtensions><ext:UBLExtension><ext:ExtensionContent/></ext:UBLExtension></ext:UBLExtensions>")


        ' Version, customization and profile are fixed literals that no branch changes.
        _rowFile.Add("<cbc:UBLVersionID>2.1</cbc:UBLVersionID>")
        _rowFile.Add("<cbc:CustomizationID>TR1.2</cbc:CustomizationID>")
        _rowFile.Add("<cbc:ProfileID>EARSIVBELGE</cbc:ProfileID>")

        'logo...e fatura v3 işlemi ID 3 karekterli olacak
        If _gonderici.Entegrator.In(Entegratorler.Logo, Entegratorler.LogoV3) Then
            ' Mid is 1-based and keeps at most the first three characters of the prefix, so "ABCX"
            ' gives "ABC", while a two-character prefix is kept whole.
            _rowFile.Add("<cbc:ID>" & Mid(_xmlDonus.Prefix, 1, 3) & "</cbc:ID>")
        ElseIf _gonderici.Entegrator.In(Entegratorler.Paraggrafix) Then
            ' For the entegrator matched in this branch the ID element is written empty.
            _rowFile.Add("<cbc:ID/>")
        Else
            _rowFile.Add("<cbc:ID>" & _xmlDonus.Prefix & "</cbc:ID>")
        End If

        _rowFile.Add("<cbc:CopyIndicator>false</cbc:CopyIndicator>")
        ' UUID and IssueDate come from _xmlDonus, while IssueTime comes from the document itself.
        _rowFile.Add("<cbc:UUID>" & _xmlDonus.Uid & "</cbc:UUID>")
        _rowFile.Add("<cbc:IssueDate>" & _xmlDonus.Tarih & "</cbc:IssueDate>")
        _rowFile.Add("<cbc:IssueTime>" & _belge.GetTimeString() & "</cbc:IssueTime>")
        _rowFile.Add("<cbc:CreditNoteTypeCode>ADISYON</cbc:CreditNoteTypeCode>")
        _rowFile.Add("<cbc:DocumentCurrencyCode>" & _belge.DovizAd & "</cbc:DocumentCurrencyCode>")
        ' Counts belge.Satirlar, while the loop below writes one CreditNoteLine per entry of
        ' _belge.Satirlar.
        _rowFile.Add("<cbc:LineCountNumeric>" & belge.Satirlar.Count.ToString() & "</cbc:LineCountNumeric>")

        ' A False from either party helper ends the build here: the rows already added stay in
        ' _rowFile, the root stays open and DosyaOlustur is not called.
        If Not AddAccountingSupplierParty() Then Return _xmlDonus
        If Not AddAccountingCustomerParty(False, False) Then Return _xmlDonus
        _rowFile.Add("<cac:SellerSupplierParty>")
        _rowFile.Add("<cac:Party>")
        _rowFile.Add("<cac:PartyIdentification>")
        ' Table name from GetMasaName followed by a literal period, under scheme MASA_NO; a table
        ' named "5" gives "5.".
        _rowFile.Add("<cbc:ID schemeID='MASA_NO'>" & belge.GetMasaName() & ".</cbc:ID>")
        _rowFile.Add("</cac:PartyIdentification>")
        _rowFile.Add("<cac:PartyName>")
        ' Seller name and address parts go through XmlMetin; the country name is a fixed literal.
        _rowFile.Add("<cbc:Name>" & XmlMetin(_gonderici.Ad) & "</cbc:Name>")
        _rowFile.Add("</cac:PartyName>")
        _rowFile.Add("<cac:PostalAddress>")
        _rowFile.Add("<cbc:ID/>")
        _rowFile.Add("<cbc:StreetName>" & XmlMetin(_gonderici.Adres) & "</cbc:StreetName>")
        _rowFile.Add("<cbc:CitySubdivisionName>" & XmlMetin(_gonderici.Ilce) & "</cbc:CitySubdivisionName>")
        _rowFile.Add("<cbc:CityName>" & XmlMetin(_gonderici.Il) & "</cbc:CityName>")
        _rowFile.Add("<cac:Country><cbc:Name>Türkiye</cbc:Name></cac:Country>")
        _rowFile.Add("</cac:PostalAddress>")
        _rowFile.Add("</cac:Party>")
        _rowFile.Add("</cac:SellerSupplierParty>")

        ' Written after the parties and before LegalMonetaryTotal, because rows are output in
        ' exactly the order they are added.
        AddTaxTotalAdisyon()

        _rowFile.Add("<cac:LegalMonetaryTotal>")
        ' The five totals are printed as they stand on _belge, with no rounding call here, unlike
        ' the line amounts below.
        _rowFile.Add("<cbc:LineExtensionAmount currencyID='" & _belge.DovizAd & "'>" & _belge.LineExtensionAmount & "</cbc:LineExtensionAmount>")
        _rowFile.Add("<cbc:TaxExclusiveAmount currencyID='" & _belge.DovizAd & "'>" & _belge.TaxExclusiveAmount & "</cbc:TaxExclusiveAmount>")
        _rowFile.Add("<cbc:TaxInclusiveAmount currencyID='" & _belge.DovizAd & "'>" & _belge.TaxInclusiveAmount & "</cbc:TaxInclusiveAmount>")
        _rowFile.Add("<cbc:AllowanceTotalAmount currencyID='" & _belge.DovizAd & "'>" & _belge.AllowanceTotalAmount & "</cbc:AllowanceTotalAmount>")
        _rowFile.Add("<cbc:PayableAmount currencyID='" & _belge.DovizAd & "'>" & _belge.PayableAmount & "</cbc:PayableAmount>")
        _rowFile.Add("</cac:LegalMonetaryTotal>")
        ' Running line number starting at 0, so the first line gets ID 1.
        Dim counterAdisyon = 0

        For Each item In _belge.Satirlar
            counterAdisyon += 1
            _rowFile.Add("<cac:CreditNoteLine>")
            ' The same counter value is reused as CalculationSequenceNumeric, so the third line
            ' has ID 3 and sequence 3.
            _rowFile.Add("<cbc:ID>" & counterAdisyon & "</cbc:ID>")
            ' The quantity is rounded with YuvarlaMiktar; the line amounts are rounded with
            ' YuvarlaSatir.
            _rowFile.Add("<cbc:CreditedQuantity unitCode='" & item.StokBrimListeAd & "'>" & Aritmetik.GetInstance.YuvarlaMiktar(item.MiktarFis).ToString() & "</cbc:CreditedQuantity>")
            _rowFile.Add("<cbc:LineExtensionAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(item.HesaplananTutar).ToString() & "</cbc:LineExtensionAmount>")

            _rowFile.Add("<cac:TaxTotal>")
            _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(item.ToplamKdv).ToString() & "</cbc:TaxAmount>")

            _rowFile.Add("<cac:TaxSubtotal>")
            ' The taxable amount is the same HesaplananTutar as the line extension amount, so each
            ' line carries one subtotal at its own rate.
            _rowFile.Add("<cbc:TaxableAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(item.HesaplananTutar).ToString() & "</cbc:TaxableAmount>")
            _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(item.ToplamKdv).ToString() & "</cbc:TaxAmount>")
            _rowFile.Add("<cbc:CalculationSequenceNumeric>" & counterAdisyon & "</cbc:CalculationSequenceNumeric>")
            ' The rate is passed through Conv.CInt_ with 0 as its second argument before printing.
            _rowFile.Add("<cbc:Percent>" & Sabitler.Conv.CInt_(item.KdvToptanOran, 0) & "</cbc:Percent>")

            _rowFile.Add("<cac:TaxCategory>")
            ' AddInvoiceLineTaxScheme and AddInvoiceLineUrunAdi append their rows between the tags
            ' opened and closed around them here.
            AddInvoiceLineTaxScheme()
            _rowFile.Add("</cac:TaxCategory>")
            _rowFile.Add("</cac:TaxSubtotal>")
            _rowFile.Add("</cac:TaxTotal>")
            _rowFile.Add("<cac:Item>")
            AddInvoiceLineUrunAdi(item)
            _rowFile.Add("</cac:Item>")
            _rowFile.Add("<cac:Price>")
            ' The price currency comes from the line's own DovizAd, while every other amount uses
            ' the document currency.
            _rowFile.Add("<cbc:PriceAmount currencyID='" & item.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(item.Fiyat).ToString() & "</cbc:PriceAmount>")
            _rowFile.Add("</cac:Price>")
            _rowFile.Add("</cac:CreditNoteLine>")
        Next

        _rowFile.Add("</CreditNote>")
        ' Every line is written with single-quoted attributes and turned to double quotes here, so
        ' this must run after the closing tag and before DosyaOlustur. A single quote inside a
        ' data value that XmlMetin does not escape, such as the table name, becomes a double
        ' quote as well.
        For i As Integer = 0 To _rowFile.Count - 1
            _rowFile.Item(i) = _rowFile.Item(i).Replace("'", ControlChars.Quote)
        Next

        ' Reached only when both party helpers succeeded.
        _xmlDonus.DosyaOlustur(_rowFile)

        Return _xmlDonus
    End Function

    ''' <summary>
    ''' Writes the document-level TaxTotal: the overall VAT from KdvToplam rounded with Yuvarla,
    ''' then one TaxSubtotal per entry in _belge.Kdvler. When Kdvler is empty, only the total
    ''' TaxAmount is written.
    ''' </summary>
    Private Sub AddTaxTotalAdisyon()
        Dim toplamKdv As Decimal = Aritmetik.GetInstance.Yuvarla(_belge.KdvToplam)
        _rowFile.Add("<cac:TaxTotal>")
        _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>" & toplamKdv & "</cbc:TaxAmount>")

        For Each kdvItem In _belge.Kdvler
            _rowFile.Add("<cac:TaxSubtotal>")
            ' Matrah and Tutar go through Conv.CDec_ with 0D as the second argument, then through
            ' YuvarlaSatir.
            _rowFile.Add("<cbc:TaxableAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(Sabitler.Conv.CDec_(kdvItem.Matrah, 0D)) & "</cbc:TaxableAmount>")
            _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(Sabitler.Conv.CDec_(kdvItem.Tutar, 0D)) & "</cbc:TaxAmount>")
            ' The percent is printed as stored in KdvOran, without the CInt_ conversion used on
            ' the lines.
            _rowFile.Add("<cbc:Percent>" & kdvItem.KdvOran & "</cbc:Percent>")
            _rowFile.Add("<cac:TaxCategory>")
            _rowFile.Add("<cac:TaxScheme>")
            _rowFile.Add("<cbc:Name>KDV</cbc:Name>")
            ' The same fixed scheme name and type code are written on the export lines below.
            _rowFile.Add("<cbc:TaxTypeCode>0015</cbc:TaxTypeCode>")
            _rowFile.Add("</cac:TaxScheme>")
            _rowFile.Add("</cac:TaxCategory>")
            _rowFile.Add("</cac:TaxSubtotal>")
        Next
        _rowFile.Add("</cac:TaxTotal>")
    End Sub

    ''' <summary>
    ''' Builds the export e-invoice. It sets EBelgeTipi before writing anything, then calls the
    ''' writers in the order their elements must appear: header and notes, references, signature,
    ''' the two parties, payment, charges, exchange rate, totals and lines.
    ''' </summary>
    Private Function GetXmlIhracat(belgeTip As String) As XmlDonus
        _xmlDonus.EBelgeTipi = BelgeTipi.Efatura
        ' The line count passed here is the size of Satirlar, the same list AddLinesIhracat
        ' iterates.
        AddFisBilgileriFatura(belgeTip, _belge.Satirlar.Count)
        IhracatAddNote()
        AddDespatchDocumentReference()
        AddSignature()
        ' A False from the supplier helper, the customer helper or the line writer stops the build
        ' without closing Invoice or calling DosyaOlustur. IhracatAddAccountingCustomerParty
        ' always returns True, so only the other two can stop it.
        If Not AddAccountingSupplierParty() Then Return _xmlDonus
        If Not IhracatAddAccountingCustomerParty() Then Return _xmlDonus
        AddPaymentMeans(False)
        AddPaymentTerms()
        ' The document-level charge for Arttirim is written before the output of
        ' AddAllowanceCharge.
        IhracatAddAllowanceCharge()
        AddAllowanceCharge()
        PricingExchangeRate()
        AddTaxTotal()
        AddLegalMonetaryTotal()
        If Not AddLinesIhracat() Then Return _xmlDonus

        ' Closes the Invoice root. Its start tag is not written in this method, so it must already
        ' be in _rowFile from the earlier steps.
        _rowFile.Add("</Invoice>")
        ' Same quote conversion as in the credit note; it must follow the closing tag and come
        ' before DosyaOlustur.
        For i As Integer = 0 To _rowFile.Count - 1
            _rowFile.Item(i) = _rowFile.Item(i).Replace("'", ControlChars.Quote)
        Next

        _xmlDonus.DosyaOlustur(_rowFile)
        Return _xmlDonus
    End Function

    ''' <summary>
    ''' Adds two notes only when Arttirim is positive; zero or a negative value adds nothing. For
    ''' example, Arttirim 50 and Geneltoplam 1050 give "Masraflar  : 50" and "Maliyetler : 1000",
    ''' each after Yuvarla.
    ''' </summary>
    Private Sub IhracatAddNote()
        If _belge.Arttirim > 0 Then
            _rowFile.Add("<cbc:Note>" & "Masraflar  : " & Aritmetik.GetInstance.Yuvarla(_belge.Arttirim).ToString() & "</cbc:Note>")
            _rowFile.Add("<cbc:Note>" & "Maliyetler : " & Aritmetik.GetInstance.Yuvarla(_belge.Geneltoplam - _belge.Arttirim).ToString() & "</cbc:Note>")
        End If
    End Sub

    ''' <summary>
    ''' Writes one InvoiceLine per item, numbered from 1. It returns False as soon as KdvKotrol
    ''' rejects an item, leaving that line's TaxCategory open. It returns True after all lines,
    ''' including when there are none.
    ''' </summary>
    Private Function AddLinesIhracat() As Boolean
        Dim counter As Integer = 0

        For Each item In _belge.Satirlar
            counter += 1

            _rowFile.Add("<cac:InvoiceLine>")
            _rowFile.Add("<cbc:ID>" & counter & "</cbc:ID>")
            ' The barcode is the first note, followed by the notes from the three Satir helpers in
            ' the order they are called.
            _rowFile.Add("<cbc:Note>" & item.Barkod & "</cbc:Note>")
            'NotKuru
            SatirNotKuru(item)
            'NotIskonto
            SatirNotlariIskonto(item)
            'Pasif kullanımda...Gib te aktif edildi...
            SatirNot(item)
            _rowFile.Add("<cbc:InvoicedQuantity unitCode='" & item.StokBrimListeAd & "'>" & Aritmetik.GetInstance.YuvarlaMiktar(item.MiktarFis).ToString() & "</cbc:InvoicedQuantity>")
            ' The line extension amount uses Tutar, while the taxable amount below uses
            ' HesaplananTutar.
            _rowFile.Add("<cbc:LineExtensionAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(item.Tutar).ToString() & "</cbc:LineExtensionAmount>")

            _rowFile.Add("<cac:Delivery>")
            _rowFile.Add("<cac:DeliveryAddress>")
            _rowFile.Add("<cbc:ID/>")
            ' Every line repeats the buyer's district, city and country as its delivery address,
            ' and the document's delivery term and transport mode.
            _rowFile.Add("<cbc:CitySubdivisionName>" & XmlMetin(_belge.Alici.Ilce) & "</cbc:CitySubdivisionName>")
            _rowFile.Add("<cbc:CityName>" & XmlMetin(_belge.Alici.Il) & "</cbc:CityName>")
            _rowFile.Add("<cac:Country>")
            _rowFile.Add("<cbc:Name>" & XmlMetin(_belge.Alici.Ulke) & "</cbc:Name>")
            _rowFile.Add("</cac:Country>")
            _rowFile.Add("</cac:DeliveryAddress>")
            _rowFile.Add("<cac:DeliveryTerms>")
            _rowFile.Add("<cbc:ID schemeID='INCOTERMS'>" & _belge.IhracatTeslimSekli & "</cbc:ID>")
            _rowFile.Add("</cac:DeliveryTerms>")
            _rowFile.Add("<cac:Shipment>")
            ' The shipment ID is the literal 1 on every line.
            _rowFile.Add("<cbc:ID>1</cbc:ID>")
            _rowFile.Add("<cac:GoodsItem>")
            ' The customs code is padded on the right with zeros to 12 characters, so "8471"
            ' becomes "847100000000"; a code of 12 or more characters is left as it is.
            _rowFile.Add("<cbc:RequiredCustomsID>" & item.Gtipno.PadRight(12, 0.ToString()) & "</cbc:RequiredCustomsID>")
            _rowFile.Add("</cac:GoodsItem>")
            _rowFile.Add("<cac:ShipmentStage>")
            _rowFile.Add("<cbc:TransportModeCode>" & _belge.IhracatGonderimSekli & "</cbc:TransportModeCode>")
            _rowFile.Add("</cac:ShipmentStage>")
            ' Package details are written only when a package code is set; otherwise an empty
            ' TransportHandlingUnit element is still written.
            If item.IhracatKabKod.NotEmpty Then
                _rowFile.Add("<cac:TransportHandlingUnit>")
                _rowFile.Add("<cac:ActualPackage>")
                _rowFile.Add("<cbc:ID>" & item.IhracatKabNo & "</cbc:ID>")
                _rowFile.Add("<cbc:Quantity>" & item.IhracatKAbAdet & "</cbc:Quantity>")
                _rowFile.Add("<cbc:PackagingTypeCode>" & item.IhracatKabKod & "</cbc:PackagingTypeCode>")
                _rowFile.Add("</cac:ActualPackage>")
                _rowFile.Add("</cac:TransportHandlingUnit>")
            Else
                _rowFile.Add("<cac:TransportHandlingUnit/>")
            End If

            _rowFile.Add("</cac:Shipment>")
            _rowFile.Add("</cac:Delivery>")
            _rowFile.Add("<cac:AllowanceCharge>")
            _rowFile.Add("<cbc:ChargeIndicator>false</cbc:ChargeIndicator>")
            ' IskontoHesap is a percentage: 15 gives the factor 0.15, and with Tutar 200 the
            ' amount is 30. Every line gets an allowance block, with zeros when there is no
            ' discount.
            _rowFile.Add("<cbc:MultiplierFactorNumeric>" & Aritmetik.GetInstance.YuvarlaFaturaIskonto(item.IskontoHesap / 100).ToString() & "</cbc:MultiplierFactorNumeric>")
            _rowFile.Add("<cbc:Amount currencyID='" & _belge.DovizAd & "'>" & (Aritmetik.GetInstance.YuvarlaSatir((item.IskontoHesap / 100) * item.Tutar)).ToString() & "</cbc:Amount>")
            _rowFile.Add("</cac:AllowanceCharge>")

            _rowFile.Add("<cac:TaxTotal>")
            _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(item.ToplamKdv).ToString() & "</cbc:TaxAmount>")

            _rowFile.Add("<cac:TaxSubtotal>")
            _rowFile.Add("<cbc:TaxableAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(item.HesaplananTutar).ToString() & "</cbc:TaxableAmount>")
            _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(item.ToplamKdv).ToString() & "</cbc:TaxAmount>")
            _rowFile.Add("<cbc:Percent>" & Sabitler.Conv.CInt_(item.KdvToptanOran, 0) & "</cbc:Percent>")

            _rowFile.Add("<cac:TaxCategory>")
            ' A False from KdvKotrol aborts all remaining lines here, before the tax scheme and
            ' the closing tags.
            If Not KdvKotrol(item) Then Return False

            _rowFile.Add("<cac:TaxScheme>")
            _rowFile.Add("<cbc:Name>KDV</cbc:Name>")
            _rowFile.Add("<cbc:TaxTypeCode>0015</cbc:TaxTypeCode>")
            _rowFile.Add("</cac:TaxScheme>")

            _rowFile.Add("</cac:TaxCategory>")
            _rowFile.Add("</cac:TaxSubtotal>")
            _rowFile.Add("</cac:TaxTotal>")

            _rowFile.Add("<cac:Item>")
            ' The description becomes the item name only when the sender enables AciklamaYolla and
            ' the line has a description; either text goes through ClearText with False.
            If _gonderici.AciklamaYolla AndAlso item.Aciklama.NotEmpty Then
                _rowFile.Add("<cbc:Name>" & Utility.Sabitler.ClearText(item.Aciklama, False) & "</cbc:Name>")
            Else
                _rowFile.Add("<cbc:Name>" & Sabitler.ClearText(item.Ad, False) & "</cbc:Name>")
            End If

            _rowFile.Add("<cac:SellersItemIdentification>")
            ' The seller's item ID is the line's stock code.
            _rowFile.Add("<cbc:ID>" & item.Kod & "</cbc:ID>")
            _rowFile.Add("</cac:SellersItemIdentification>")

            _rowFile.Add("</cac:Item>")
            _rowFile.Add("<cac:Price>")
            ' As in the credit note, the price currency is the line's own DovizAd.
            _rowFile.Add("<cbc:PriceAmount currencyID='" & item.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(item.Fiyat).ToString() & "</cbc:PriceAmount>")
            _rowFile.Add("</cac:Price>")


            _rowFile.Add("</cac:InvoiceLine>")


        Next

        Return True
    End Function

    ''' <summary>
    ''' Adds one document-level charge with ChargeIndicator true for a positive Arttirim, rounded
    ''' with Yuvarla; line discounts use ChargeIndicator false instead.
    ''' </summary>
    Private Sub IhracatAddAllowanceCharge()
        If _belge.Arttirim > 0 Then
            _rowFile.Add("<cac:AllowanceCharge>")
            _rowFile.Add("<cbc:ChargeIndicator>true</cbc:ChargeIndicator>")
            _rowFile.Add("<cbc:AllowanceChargeReason>arttırım</cbc:AllowanceChargeReason>")
            _rowFile.Add("<cbc:Amount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.Yuvarla(_belge.Arttirim).ToString() & "</cbc:Amount>")
            _rowFile.Add("</cac:AllowanceCharge>")
        End If
    End Sub

    ''' <summary>
    ''' Writes the fixed accounting customer block and then the real buyer as BuyerCustomerParty.
    ''' Neither step reports failure, so the result is always True.
    ''' </summary>
    Private Function IhracatAddAccountingCustomerParty() As Boolean
        AddMaliyeBakanligi()
        IhracatAddExportCari()
        Return True
    End Function

    Private Sub IhracatAddExportCari()
        _rowFile.Add("<cac:BuyerCustomerParty>")
        _rowFile.Add("<cac:Party>")
        _rowFile.Add("<cac:PartyIdentification>")
        ' The buyer is marked with PARTYTYPE EXPORT, and VergiNumarasi appends its rows right
        ' after this identification.
        _rowFile.Add("<cbc:ID schemeID='PARTYTYPE'>EXPORT</cbc:ID>")
        _rowFile.Add("</cac:PartyIdentification>")
        VergiNumarasi()

        _rowFile.Add("<cac:PartyName>")
        _rowFile.Add("<cbc:Name>" & XmlMetin(_belge.Alici.Adi) & "</cbc:Name>")
        _rowFile.Add("</cac:PartyName>")
        _rowFile.Add("<cac:PostalAddress>")
        _rowFile.Add("<cbc:ID/>")
        _rowFile.Add("<cbc:StreetName>" & XmlMetin(_belge.Alici.Adress) & "</cbc:StreetName>")
        _rowFile.Add("<cbc:BuildingNumber></cbc:BuildingNumber>")
        _rowFile.Add("<cbc:CitySubdivisionName>" & XmlMetin(_belge.Alici.Ilce) & "</cbc:CitySubdivisionName>")
        _rowFile.Add("<cbc:CityName>" & XmlMetin(_belge.Alici.Il) & "</cbc:CityName>")
        _rowFile.Add("<cac:Country>")
        _rowFile.Add("<cbc:Name>" & XmlMetin(_belge.Alici.Ulke) & "</cbc:Name>")
        _rowFile.Add("</cac:Country>")
        _rowFile.Add("</cac:PostalAddress>")
        _rowFile.Add("<cac:PartyTaxScheme>")
        _rowFile.Add("<cac:TaxScheme>")
        ' The tax scheme is fixed to VAT; the buyer's tax number goes into CompanyID below.
        _rowFile.Add("<cbc:ID>VAT</cbc:ID>")
        _rowFile.Add("<cbc:TaxTypeCode>VAT</cbc:TaxTypeCode>")
        _rowFile.Add("</cac:TaxScheme>")
        _rowFile.Add("</cac:PartyTaxScheme>")


        _rowFile.Add("<cac:PartyLegalEntity>")
        _rowFile.Add("<cbc:RegistrationName>" & XmlMetin(_belge.Alici.Adi) & "</cbc:RegistrationName>")
        _rowFile.Add("<cbc:CompanyID>" & _belge.Alici.VergiNo & "</cbc:CompanyID>")

        _rowFile.Add("<cac:CorporateRegistrationScheme>")
        _rowFile.Add("<cbc:ID/>")
        _rowFile.Add("<cbc:Name/>")
        _rowFile.Add("</cac:CorporateRegistrationScheme>")
        _rowFile.Add("</cac:PartyLegalEntity>")
        _rowFile.Add("<cac:Contact>")
        _rowFile.Add("<cbc:Telephone/>")
        _rowFile.Add("</cac:Contact>")
        ' TaxFreeAddPerson appends inside Party, after Contact and before the closing tags.
        TaxFreeAddPerson()
        _rowFile.Add("</cac:Party>")
        _rowFile.Add("</cac:BuyerCustomerParty>")
    End Sub

    ''' <summary>
    ''' Writes a constant AccountingCustomerParty: every value is a literal, and no document or
    ''' sender data is read.
    ''' </summary>
    Private Sub AddMaliyeBakanligi()
        _rowFile.Add("<cac:AccountingCustomerParty>")
        _rowFile.Add("<cac:Party>")
        _rowFile.Add("<cac:PartyIdentification>")
        _rowFile.Add("<cbc:ID schemeID='VKN'>1460415308</cbc:ID>")
        _rowFile.Add("</cac:PartyIdentification>")
        _rowFile.Add("<cac:PartyName>")
        _rowFile.Add("<cbc:Name>Gümrük ve Ticaret Bakanlığı</cbc:Name>")
        _rowFile.Add("</cac:PartyName>")
        _rowFile.Add("<cac:PostalAddress>")
        _rowFile.Add("<cbc:ID/>")
        _rowFile.Add("<cbc:StreetName>Üniversiteler Mahallesi Dumlupınar Bulvarı</cbc:StreetName>")
        _rowFile.Add("<cbc:BuildingNumber>151</cbc:BuildingNumber>")
        _rowFile.Add("<cbc:CitySubdivisionName>Çankaya</cbc:CitySubdivisionName>")
        _rowFile.Add("<cbc:CityName>Ankara</cbc:CityName>")
        _rowFile.Add("<cac:Country>")
        _rowFile.Add("<cbc:Name>Türkiye</cbc:Name>")
        _rowFile.Add("</cac:Country>")
        _rowFile.Add("</cac:PostalAddress>")
        _rowFile.Add("<cac:PartyTaxScheme>")
        _rowFile.Add("<cac:TaxScheme>")
        _rowFile.Add("<cbc:Name>Ulus</cbc:Name>")
        _rowFile.Add("</cac:TaxScheme>")
        _rowFile.Add("</cac:PartyTaxScheme>")
        _rowFile.Add("<cac:Contact>")
        _rowFile.Add("<cbc:Telephone/>")
        _rowFile.Add("</cac:Contact>")
        _rowFile.Add("</cac:Party>")
        _rowFile.Add("</cac:AccountingCustomerParty>")
    End Sub


    ''' <summary>
    ''' Builds a despatch advice: it sets the type to Irsaliye, writes the header, the signature and
    ''' order reference, the parties, the shipment and the lines, then closes DespatchAdvice,
    ''' converts quotes and calls DosyaOlustur. Unlike the other two builders, it has no early exit
    ''' on a helper result.
    ''' </summary>
    Public Function IrsaliyeGetXml() As XmlDonus
        _xmlDonus.EBelgeTipi = BelgeTipi.Irsaliye
        IrsaliyeAddBaslikBilgileri()
        'Imza olan kısıma ayrica signature eklenecek
        'Once despatchdocumntreference eklenirse imza gidiyor gib...
        If _gonderici.Entegrator.Equals(Entegratorler.Nilvera) Then
            ' For the entegrator matched here the reference comes before the signature rows; for
            ' every other entegrator the signature comes first.
            AddDespatchDocumentReferenceOrder(Nothing)
            IrsaliyeAddSignature()
        Else
            IrsaliyeAddSignature()
            AddDespatchDocumentReferenceOrder(Nothing)
        End If

        IrsaliyeAddDespatchSupplierParty()
        IrsaliyeAddDeliveryCustomerParty()
        IrsaliyeAsilSatici()
        IrsaliyeAddShipment()
        AddLinesIrsaliye()

        ' Closes the root; its start tag is not written in this function.
        _rowFile.Add("</DespatchAdvice>")
        For i As Integer = 0 To _rowFile.Count - 1
            _rowFile.Item(i) = _rowFile.Item(i).Replace("'", ControlChars.Quote)
        Next

        _xmlDonus.DosyaOlustur(_rowFile)
        Return _xmlDonus
    End Function

    ''' <summary>
    ''' Copies the stored signature rows verbatim, so they also go through the later quote
    ''' conversion. An empty list adds nothing.
    ''' </summary>
    Private Sub IrsaliyeAddSignature()
        If _gonderici.Signatures.SignatureIrsaliye.Count > 0 Then
            For Each item In _gonderici.Signatures.SignatureIrsaliye
                _rowFile.Add(item)
            Next
        End If
    End Sub


    ''' <summary>
    ''' Writes the sender as DespatchSupplierParty. An 11-character tax number also requires both
    ''' person names; without them a UtilityException is thrown after this party's rows were added,
    ''' leaving Party unclosed in _rowFile.
    ''' </summary>
    Private Sub IrsaliyeAddDespatchSupplierParty()
        _rowFile.Add("<cac:DespatchSupplierParty>")
        _rowFile.Add("<cac:Party>")
        _rowFile.Add("<cac:PartyIdentification>")
        ' A 10-character number gets VKN, and any other length gets TCKN: "1234567890" gives VKN,
        ' "12345678901" gives TCKN.
        _rowFile.Add("<cbc:ID schemeID='" & If(_gonderici.VergiNumarasi.Length = 10, "VKN", "TCKN") & "'>" & _gonderici.VergiNumarasi & "</cbc:ID>")
        _rowFile.Add("</cac:PartyIdentification>")
        _rowFile.Add("<cac:PartyName>")
        _rowFile.Add("<cbc:Name>" & XmlMetin(_gonderici.Ad) & "</cbc:Name>")
        _rowFile.Add("</cac:PartyName>")
        _rowFile.Add("<cac:PostalAddress>")
        _rowFile.Add("<cbc:StreetName>" & XmlMetin(_gonderici.Adres) & "</cbc:StreetName>")
        _rowFile.Add("<cbc:BuildingNumber></cbc:BuildingNumber>")
        _rowFile.Add("<cbc:CitySubdivisionName>" & XmlMetin(_gonderici.Ilce) & "</cbc:CitySubdivisionName>")
        _rowFile.Add("<cbc:CityName>" & XmlMetin(_gonderici.Il) & "</cbc:CityName>")
        _rowFile.Add("<cac:Country>")
        _rowFile.Add("<cbc:IdentificationCode>TR</cbc:IdentificationCode>")
        _rowFile.Add("<cbc:Name>Türkiye</cbc:Name>")
        _rowFile.Add("</cac:Country>")
        _rowFile.Add("</cac:PostalAddress>")
        _rowFile.Add("<cac:PartyTaxScheme>")
        _rowFile.Add("<cac:TaxScheme>")
        _rowFile.Add("<cbc:Name>" & _gonderici.VergiDairesi & "</cbc:Name>")
        _rowFile.Add("</cac:TaxScheme>")
        _rowFile.Add("</cac:PartyTaxScheme>")

        If _gonderici.VergiNumarasi.Length = 11 Then
            If _gonderici.KisiAd.NotEmpty AndAlso _gonderici.KisiSoyad.NotEmpty Then
                AddAccoutingPerson(_gonderici.KisiAd, _gonderici.KisiSoyad)
            Else
                Throw New UtilityException("Firmabilgilerinde  Ad soyad alanı dolu olmalıdır", "Xml.AddDespatchSupplierParty", True)
            End If
        End If

        ' SevkiyatNo appends inside Party, after the optional person block.
        SevkiyatNo()

        _rowFile.Add("</cac:Party>")
        _rowFile.Add("</cac:DespatchSupplierParty>")
    End Sub


End Class
