' Builds the invoice-line part of a UBL-style e-invoice XML by appending one markup fragment at a
' time to _rowFile, so the order of the Add calls is the element order in the output.
' AddLinesInvoice walks _belge.Satirlar and, for each row, writes notes, quantity, discount, the
' VAT, ÖTV and stopaj subtotals, withholding, item identifiers and price, calling the helper subs
' at fixed points. A row with a free-of-charge quantity gets a second, zero-valued line that takes
' the next line number. Currency notes are gathered across all rows and appended once after the
' last line. Validation failures surface as UtilityException thrown mid-write.
Imports System.IO.Compression
Imports System.Xml.Serialization
Imports Utility
Imports Extensions

Partial Public Class Xml
    Implements IDisposable

#Region "Invoice Row"
    ''' <summary>
    ''' Line IDs start at 1 and share the counter i with AddLineInvoiceBedelsiz, which takes i
    ''' ByRef. For example, rows A (with a free quantity) and B get IDs 1 for A, 2 for A's free line
    ''' and 3 for B.
    ''' </summary>
    Private Function AddLinesInvoice() As Boolean
        Dim i As Integer = 0
        ' Holds distinct currency-rate notes from every row; they are written after the loop so
        ' each one appears once and after all InvoiceLine elements.
        Dim dovizNotlari = New List(Of String)
        For Each s As Satir In _belge.Satirlar
            i += 1
            _rowFile.Add("<cac:InvoiceLine>")
            _rowFile.Add("<cbc:ID>" & i & "</cbc:ID>")
            ' The notes come out in the order KUR, YEREL_FIYAT, ISKONTO, then the stock notes, and
            ' all of them precede InvoicedQuantity.
            SatirNotKuru(s)
            SatirNotlariIskonto(s)
            SatirNot(s)
            _rowFile.Add("<cbc:InvoicedQuantity unitCode='" & s.StokBrimListeAd & "'>" & _
                         Aritmetik.GetInstance.YuvarlaMiktar(s.MiktarFis).ToString() & "</cbc:InvoicedQuantity>")
            _rowFile.Add("<cbc:LineExtensionAmount currencyID='" & _belge.DovizAd & "'>" & _
                         Aritmetik.GetInstance.YuvarlaSatir(s.HesaplananTutar).ToString() & "</cbc:LineExtensionAmount>")
            _rowFile.Add("<cac:AllowanceCharge>")
            _rowFile.Add("<cbc:ChargeIndicator>false</cbc:ChargeIndicator>")
            ' IskontoHesap is a percentage, so dividing by 100 gives the factor. For example, 15
            ' gives 0.15, and with Tutar 1000 the Amount below is 150. The amount is based on
            ' Tutar, not HesaplananTutar.
            _rowFile.Add("<cbc:MultiplierFactorNumeric>" & _
                         Aritmetik.GetInstance.YuvarlaFaturaIskonto((s.IskontoHesap / 100)).ToString() & "</cbc:MultiplierFactorNumeric>")
            _rowFile.Add("<cbc:Amount currencyID='" & _belge.DovizAd & "'>" & _
                         Aritmetik.GetInstance.YuvarlaSatir((s.IskontoHesap / 100) * s.Tutar).ToString() & "</cbc:Amount>")
            _rowFile.Add("</cac:AllowanceCharge>")
            _rowFile.Add("<cac:TaxTotal>")
            ' The TaxTotal-level amount comes from GetTotalTax, while each subtotal below carries
            ' only its own tax kind.
            _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(s.GetTotalTax).ToString() & "</cbc:TaxAmount>")

            ' ToplamKdv is rounded with YuvarlaSatir like the other amounts.
            Dim realTax As Decimal = Aritmetik.GetInstance.YuvarlaSatir(s.ToplamKdv)

            _rowFile.Add("<cac:TaxSubtotal>")

            _rowFile.Add("<cbc:TaxableAmount currencyID='" & _belge.DovizAd & "'>" & _
                        Aritmetik.GetInstance.YuvarlaSatir(s.HesaplananTutar).ToString() & "</cbc:TaxableAmount>")

            ' An IlacTemin receiver with sub-type 18 or 21 recomputes VAT from Tutar and the stock
            ' rate, for example 1000 / 100 * 18 = 180. Its Percent comes from StokVergiOrani
            ' instead of KdvToptanOran.
            If _belge.Alici.EFaturaTipId = Enumlar.BelgeGonderimSekli.IlacTemin AndAlso _belge.FisAltTipi.In(18, 21) Then
                ' This amount is not passed through YuvarlaSatir, so it is written with default
                ' Decimal formatting.
                Dim realKdv = (s.Tutar / 100) * s.StokVergiOrani

                _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>" & realKdv.ToString() & "</cbc:TaxAmount>")
                ' Only this branch writes CalculationSequenceNumeric.
                _rowFile.Add("<cbc:CalculationSequenceNumeric>-1</cbc:CalculationSequenceNumeric>")
                _rowFile.Add("<cbc:Percent>" & Sabitler.Conv.CInt_(s.StokVergiOrani) & "</cbc:Percent>")
            Else

                _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>" & realTax.ToString() & "</cbc:TaxAmount>")

                _rowFile.Add("<cbc:Percent>" & Sabitler.Conv.CInt_(s.KdvToptanOran) & "</cbc:Percent>")
            End If

            ' KdvKotrol must run between opening TaxCategory and AddInvoiceLineTaxScheme, so any
            ' exemption code and reason land inside TaxCategory before TaxScheme.
            _rowFile.Add("<cac:TaxCategory>")

            ' KdvKotrol either returns True or throws UtilityException. A throw leaves this line's
            ' fragments already added to _rowFile.
            If Not KdvKotrol(s) Then
                Return False
            End If
            AddInvoiceLineTaxScheme()
            _rowFile.Add("</cac:TaxCategory>")
            _rowFile.Add("</cac:TaxSubtotal>")

            'Ötvler
            If s.ToplamOtv > 0 Then
                ' Written only when the row has ÖTV. Percent is omitted when OtvOran is 0, and the
                ' scheme name and code come from the stock's ÖTV list fields.
                _rowFile.Add("<cac:TaxSubtotal>")

                _rowFile.Add("<cbc:TaxableAmount currencyID='" & _belge.DovizAd & "'>" & _
                        Aritmetik.GetInstance.YuvarlaSatir(s.HesaplananTutar).ToString() & "</cbc:TaxableAmount>")

                _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(s.ToplamOtv).ToString() & "</cbc:TaxAmount>")
                If s.OtvOran > 0 Then _rowFile.Add("<cbc:Percent>" & s.OtvOran.ToString() & "</cbc:Percent>")
                _rowFile.Add("<cac:TaxCategory>")
                _rowFile.Add("<cac:TaxScheme>")
                _rowFile.Add("<cbc:Name>" & s.StokOtvListeAd & "</cbc:Name>")
                _rowFile.Add("<cbc:TaxTypeCode>" & s.StokOtvListeKod & "</cbc:TaxTypeCode>")
                _rowFile.Add("</cac:TaxScheme>")
                _rowFile.Add("</cac:TaxCategory>")
                _rowFile.Add("</cac:TaxSubtotal>")
            End If

            'Stopajlar
            If s.ToplamStopaj > 0 Then
                ' This block mirrors the ÖTV block and takes its Percent, scheme name and code
                ' from OtvOran, StokOtvListeAd and StokOtvListeKod.
                _rowFile.Add("<cac:TaxSubtotal>")

                _rowFile.Add("<cbc:TaxableAmount currencyID='" & _belge.DovizAd & "'>" & _
                        Aritmetik.GetInstance.YuvarlaSatir(s.HesaplananTutar).ToString() & "</cbc:TaxableAmount>")

                _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(s.ToplamStopaj).ToString() & "</cbc:TaxAmount>")
                If s.OtvOran > 0 Then _rowFile.Add("<cbc:Percent>" & s.OtvOran.ToString() & "</cbc:Percent>")
                _rowFile.Add("<cac:TaxCategory>")
                _rowFile.Add("<cac:TaxScheme>")
                _rowFile.Add("<cbc:Name>" & s.StokOtvListeAd & "</cbc:Name>")
                _rowFile.Add("<cbc:TaxTypeCode>" & s.StokOtvListeKod & "</cbc:TaxTypeCode>")
                _rowFile.Add("</cac:TaxScheme>")
                _rowFile.Add("</cac:TaxCategory>")
                _rowFile.Add("</cac:TaxSubtotal>")
            End If
            _rowFile.Add("</cac:TaxTotal>")

            ' Both the row's and the document's withholding totals must be positive. TaxableAmount
            ' is the row's VAT (ToplamKdv), and the same rounded withholding amount is written at
            ' both the total and subtotal levels. These values use Yuvarla rather than
            ' YuvarlaSatir.
            If s.ToplamTevkif > 0 AndAlso _belge.TefkifatToplam > 0 Then
                _rowFile.Add("<cac:WithholdingTaxTotal>")

                Dim hesaplenan = Aritmetik.GetInstance.Yuvarla(s.ToplamKdv)
                Dim tevkif = Aritmetik.GetInstance.Yuvarla(s.ToplamTevkif)

                _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>" & tevkif & "</cbc:TaxAmount>")
                _rowFile.Add("<cac:TaxSubtotal>")
                _rowFile.Add("<cbc:TaxableAmount currencyID='" & _belge.DovizAd & "'>" & hesaplenan & "</cbc:TaxableAmount>")
                _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>" & tevkif & "</cbc:TaxAmount>")
                _rowFile.Add("<cbc:Percent>" & Sabitler.Conv.CInt_(s.Tevkif) & "</cbc:Percent>")
                _rowFile.Add("<cac:TaxCategory>")
                _rowFile.Add("<cac:TaxScheme>")
                _rowFile.Add("<cbc:Name>" & s.TevkifatListeAdi & "</cbc:Name>")
                _rowFile.Add("<cbc:TaxTypeCode>" & s.TevkifatKodu & "</cbc:TaxTypeCode>")
                _rowFile.Add("</cac:TaxScheme>")
                _rowFile.Add("</cac:TaxCategory>")
                _rowFile.Add("</cac:TaxSubtotal>")
                _rowFile.Add("</cac:WithholdingTaxTotal>")
            End If

            ' The Item children are written in this fixed order: name, buyer code, seller code,
            ' barcode, tag numbers, drug or device IDs, investment data and serial numbers.
            _rowFile.Add("<cac:Item>")
            AddInvoiceLineUrunAdi(s)
            AddInvoiceLineSaticiKodu(s.SaticiKodu)
            AddInvoiceLineStokKodu(s)
            AddInvoiceLineBarkod(s)
            AddInvoiceLineEtiketNo(s)
            AddTibbiCihaz(s)
            AddYatirimTesvikSatir(s)
            AddSeriNo(s)
            _rowFile.Add("</cac:Item>")
            _rowFile.Add("<cac:Price>")
            ' PriceAmount uses the row's DovizAd, while the other amounts use the document's
            ' DovizAd.
            _rowFile.Add("<cbc:PriceAmount currencyID='" & s.DovizAd & "'>" & _
                         Aritmetik.GetInstance.YuvarlaSatir(s.Fiyat).ToString() & "</cbc:PriceAmount>")

            _rowFile.Add("</cac:Price>")
            _rowFile.Add("</cac:InvoiceLine>")
            ' The currency note is recorded after the line is closed. The free-of-charge line, if
            ' any, immediately follows its paid line.
            SatirDovizKuraliniYaz(dovizNotlari, s)
            ' AddLineInvoiceBedelsiz advances i, so the next row's ID skips the number it used.
            If (s.MiktarBedelsiz > 0) Then
                AddLineInvoiceBedelsiz(s, i)
            End If
        Next

        ' Notes are emitted in first-seen order, each distinct string once.
        If dovizNotlari.Count > 0 Then
            For Each dovizNotu In dovizNotlari
                _rowFile.Add(dovizNotu)
            Next
        End If

        Return True
    End Function

    ''' <summary>
    ''' For ILAC and TIBBICIHAZ rows, one AdditionalItemIdentification is written per unit of
    ''' MiktarInt; for example, MiktarInt 3 gives three identical entries and 0 gives none. A drug
    ''' ID concatenates Gtipno, PartiNo, Uts and SonKullanimTarihi under the GTIN/BN/SN/XD prefixes.
    ''' A device ID uses Uts, UtsLotKodu and UretimTarihi, and devices also get a
    ''' CommodityClassification carrying Uts.
    ''' </summary>
    Private Sub AddTibbiCihaz(s As Satir)
        If s.EFaturaSatirTip.In("ILAC", "TIBBICIHAZ") Then

            For i As Integer = 1 To s.MiktarInt
                _rowFile.Add("<cac:AdditionalItemIdentification>")
                If s.EFaturaSatirTip = "ILAC" Then
                    _rowFile.Add("<cbc:ID schemeID='ILAC'>(GTIN)" & s.Gtipno & "(BN)" & s.PartiNo & "(SN)" & s.Uts & "(XD)" & s.SonKullanimTarihi & "</cbc:ID>")
                Else
                    _rowFile.Add(" <cbc:ID schemeID='TIBBICIHAZ'>(UNO)" & s.Uts & "(LNO)" & s.UtsLotKodu & "(URT)" & s.UretimTarihi & "</cbc:ID>")
                End If

                _rowFile.Add("</cac:AdditionalItemIdentification>")
            Next
            If s.EFaturaSatirTip = "TIBBICIHAZ" Then
                _rowFile.Add("<cac:CommodityClassification>")
                _rowFile.Add("<cbc:ItemClassificationCode>" & s.Uts & "</cbc:ItemClassificationCode>")
                _rowFile.Add("</cac:CommodityClassification>")
            End If
        End If

    End Sub
    ''' <summary>
    ''' BIRIM is always written. The other notes are skipped when their field holds its "NOT_..."
    ''' sentinel or is empty or zero. Because Equals is called on the field itself, those fields
    ''' must not be Nothing.
    ''' </summary>
    Private Sub SatirNot(s As Satir)
        _rowFile.Add("<cbc:Note>BIRIM:" & Sabitler.ClearText(s.StokBirimAd) & "</cbc:Note>")
        ' Gtipno is right-padded with the character '0' to 12 characters; for example, "8471"
        ' becomes "847100000000". Values already 12 characters or longer are left as is.
        If s.Gtipno.NotEmpty Then _rowFile.Add("<cbc:Note>GTIPNO:" & s.Gtipno.PadRight(12, CType(0.ToString(), Char)) & "</cbc:Note>")
        If Not s.Uts.Equals("NOT_UTS") Then _rowFile.Add("<cbc:Note>UTS:" & s.Uts & "</cbc:Note>")
        If Not s.UtsLotKodu.Equals("NOT_LOT") Then _rowFile.Add("<cbc:Note>LOT:" & s.UtsLotKodu & "</cbc:Note>")
        If Not s.SonKullanimTarihi.Equals("NOT_SKT") Then _rowFile.Add("<cbc:Note>SKT:" & s.SonKullanimTarihi & "</cbc:Note>")
        If Not s.PartiNo.Equals("NOT_PARTINO") Then _rowFile.Add("<cbc:Note>PARTINO:" & s.PartiNo & "</cbc:Note>")
        If Not s.KullaniciTanimli.Equals("NOT_DIGER") Then _rowFile.Add("<cbc:Note>DIGER:" & s.KullaniciTanimli & "</cbc:Note>")
        If s.Carpan > 0 Then _rowFile.Add("<cbc:Note>CARPAN:" & s.Carpan.ExDecimalToString & "</cbc:Note>")
    End Sub

    ''' <summary>
    ''' The row discount and the document discount are joined with "+" before Util.IskontoDuzenle
    ''' formats them; for example, "10" and 5 give "10+5". The ISKONTO note is written even when the
    ''' result is empty.
    ''' </summary>
    Private Sub SatirNotlariIskonto(s As Satir)
        Dim iskontoTxt = Util.IskontoDuzenle(s.Iskonto & "+" & _belge.FisIskontoOran)
        _rowFile.Add("<cbc:Note>ISKONTO:" & iskontoTxt & "</cbc:Note>")
    End Sub

    ''' <summary>
    ''' Both notes are always written. KUR is left empty when the rounded rate equals 1, and
    ''' YEREL_FIYAT is left empty when the rounded local price is 0. The comparison is made on the
    ''' rounded value, so a rate that rounds to 1 also blanks.
    ''' </summary>
    Private Sub SatirNotKuru(s As Satir)
        Dim kurStr = Aritmetik.GetInstance.YuvarlaDoviz(s.Kur).ToString()
        If Sabitler.Conv.CDec_(kurStr) = 1 Then kurStr = String.Empty

        Dim yerelStr = Aritmetik.GetInstance.YuvarlaSatir(s.YerelFiyat).ToString()
        If Sabitler.Conv.CDec_(yerelStr) = 0 Then yerelStr = String.Empty

        _rowFile.Add("<cbc:Note>KUR:" & kurStr & "</cbc:Note>")
        _rowFile.Add("<cbc:Note>YEREL_FIYAT:" & yerelStr & "</cbc:Note>")
    End Sub

    ''' <summary>
    ''' When the sender's currency is not TL, the note holds a cross rate of the row's Kur divided
    ''' by the rate for the document date. For example, Kur 30 over 25 gives 1.2. Otherwise, with
    ''' currency tracking on, it records the row's own rate.
    ''' </summary>
    Private Sub SatirDovizKuraliniYaz(dovizNotlari As List(Of String), s As Satir)
        If _gonderici.ParaBirimiTLDegil Then
            Dim caprazKur = Aritmetik.GetInstance.YuvarlaDoviz(s.Kur / GetCaprazKur(_belge.GetDateString()))
            Dim line = "<cbc:Note>" & s.DovizAd & ":" & caprazKur & "</cbc:Note>"
            ' Deduplication compares whole note strings, so one currency with two different rates
            ' yields two notes.
            If Not dovizNotlari.Contains(line) Then
                dovizNotlari.Add(line)
            End If
        ElseIf _gonderici.DovizTakip Then
            ' This only applies when the document's DovizAdId is 1 and the row's rate differs from
            ' 1.
            If _belge.DovizAdId = 1 AndAlso s.Kur <> 1 Then
                Dim dovizKuru = Aritmetik.GetInstance.YuvarlaDoviz(s.Kur)
                Dim line = "<cbc:Note>" & s.DovizAd & ":" & dovizKuru & "</cbc:Note>"
                If Not dovizNotlari.Contains(line) Then
                    dovizNotlari.Add(line)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the fixed KDV scheme, code 0015. Both normal and free-of-charge lines use it.
    ''' </summary>
    Private Sub AddInvoiceLineTaxScheme()
        _rowFile.Add("<cac:TaxScheme>")
        _rowFile.Add("<cbc:Name>KDV</cbc:Name>")
        _rowFile.Add("<cbc:TaxTypeCode>0015</cbc:TaxTypeCode>")
        _rowFile.Add("</cac:TaxScheme>")
    End Sub
    ''' <summary>
    ''' The barcode is cleaned first, and nothing is written if it is empty after cleaning.
    ''' </summary>
    Private Sub AddInvoiceLineBarkod(s As Satir)
        Dim barkod = Sabitler.ClearText(s.Barkod)

        If barkod.NotEmpty Then
            _rowFile.Add("<cac:ManufacturersItemIdentification>")
            _rowFile.Add("<cbc:ID>" & barkod & "</cbc:ID>")
            _rowFile.Add("</cac:ManufacturersItemIdentification>")
        End If
    End Sub

    ''' <summary>
    ''' Only for IDIS receivers, EtiketNo is split on commas and empty parts are dropped. Each
    ''' cleaned tag must be exactly 9 characters, otherwise a UtilityException is thrown after the
    ''' earlier tags are already written. For example, "123456789,12345" writes the first tag and
    ''' then throws on the second.
    ''' </summary>
    Private Sub AddInvoiceLineEtiketNo(s As Satir)
        If _belge.Alici.EFaturaTipId = Enumlar.BelgeGonderimSekli.IDIS Then
            Dim lst As List(Of String) = s.EtiketNo.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries).ToList()

            For Each etiket As String In lst
                Dim val = Sabitler.ClearText(etiket)
                If val.Length = 9 Then
                    _rowFile.Add("<cac:AdditionalItemIdentification>")
                    _rowFile.Add("<cbc:ID schemeID='ETIKETNO'>" & val & "</cbc:ID>")
                    _rowFile.Add("</cac:AdditionalItemIdentification>")
                Else
                    Throw New UtilityException("IDIS faturası için etiket no 9 haneli olmalıdır {" & val & "}", "Xml.AddInvoiceLineEtiketNo", True)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The stock code is cleaned with ClearText and skipped when the cleaned code is empty.
    ''' </summary>
    Private Sub AddInvoiceLineStokKodu(s As Satir)
        Dim kod = Sabitler.ClearText(s.Kod)
        If kod.NotEmpty Then
            _rowFile.Add("<cac:SellersItemIdentification>")
            _rowFile.Add("<cbc:ID>" & kod & "</cbc:ID>")
            _rowFile.Add("</cac:SellersItemIdentification>")
        End If
    End Sub

    ''' <summary>
    ''' SaticiKodu is written raw as BuyersItemIdentification, without ClearText.
    ''' </summary>
    Private Sub AddInvoiceLineSaticiKodu(value As String)
        If value.NotEmpty Then
            _rowFile.Add("<cac:BuyersItemIdentification>")
            _rowFile.Add("<cbc:ID>" & value & "</cbc:ID>")
            _rowFile.Add("</cac:BuyersItemIdentification>")
        End If
    End Sub

    ''' <summary>
    ''' Chooses exemption output by FisAltTipi. Sub-type 5 requires exemption code 701, 702 or 703.
    ''' Sub-types 18 and 21 require any positive code. For other sub-types, a zero VAT rate requires
    ''' a positive code, while a nonzero rate with zero VAT and a zero base gets code 351 when the
    ''' discount is 100% or the price is 0. Any other case writes nothing, and the function returns
    ''' True whenever it does not throw.
    ''' </summary>
    Private Function KdvKotrol(ByVal s As Satir) As Boolean

        If _belge.FisAltTipi = 5 Then
            If s.MuhafiyetKodu.In(701, 702, 703) Then
                _rowFile.Add("<cbc:TaxExemptionReasonCode>" & s.MuhafiyetKodu & "</cbc:TaxExemptionReasonCode>")
                _rowFile.Add("<cbc:TaxExemptionReason>" & s.MuafiyetAciklama & "</cbc:TaxExemptionReason>")
            Else
                Throw New UtilityException("İhraç kayıtlı belge tipinde SATIRDA muafiyet kodu (701,702,703) ten biri seçilmiş olmalı ", "Xml.KdvKotrol", True)
            End If
        ElseIf _belge.FisAltTipi.In(18, 21) Then 'Yolcu beraberi
            ' For sub-types 18 and 21 a code is required whatever the VAT rate is.
            If Sabitler.Conv.CInt_(s.MuhafiyetKodu) > 0 Then
                _rowFile.Add("<cbc:TaxExemptionReasonCode>" & s.MuhafiyetKodu & "</cbc:TaxExemptionReasonCode>")
                _rowFile.Add("<cbc:TaxExemptionReason>" & s.MuafiyetAciklama & "</cbc:TaxExemptionReason>")
            Else
                Throw New UtilityException(s.Ad & " Kdv'si 0 olan Bu ürün için muafiyet kodu girilmemiş ", "Xml.KdvKotrol", True)
            End If
        Else
            If s.KdvToptanOran = 0 Then
                If Sabitler.Conv.CInt_(s.MuhafiyetKodu) > 0 Then
                    _rowFile.Add("<cbc:TaxExemptionReasonCode>" & s.MuhafiyetKodu & "</cbc:TaxExemptionReasonCode>")
                    _rowFile.Add("<cbc:TaxExemptionReason>" & s.MuafiyetAciklama & "</cbc:TaxExemptionReason>")
                Else
                    Throw New UtilityException(s.Ad & " Kdv'si 0 olan Bu ürün için muafiyet kodu girilmemiş ", "Xml.KdvKotrol", True)
                End If
            ElseIf s.ToplamKdv = 0 AndAlso s.HesaplananTutar = 0 AndAlso s.IskontoHesap = 100 Then
                IstisnaOlmayanDigerKdv(" - %100 iskonto uygulandı")

            ElseIf s.ToplamKdv = 0 AndAlso s.HesaplananTutar = 0 AndAlso s.Fiyat = 0 Then    'BedelSiz
                IstisnaOlmayanDigerKdv(" - Bedelsiz Fiyat 0 olarak uygulandı")
            End If

        End If

        Return True
    End Function

    ''' <summary>
    ''' Always writes code 351, and sebep is appended after the fixed reason text.
    ''' </summary>
    Private Sub IstisnaOlmayanDigerKdv(Optional sebep As String = "")
        _rowFile.Add("<cbc:TaxExemptionReasonCode>351</cbc:TaxExemptionReasonCode>")
        _rowFile.Add("<cbc:TaxExemptionReason>" & "KDV - İstisna Olmayan Diğer " & sebep & "</cbc:TaxExemptionReason>")
    End Sub

    ''' <summary>
    ''' Writes a free-of-charge line in which every amount is 0 and only the quantity is carried
    ''' over, and returns without writing when that quantity is 0. Percent still shows the row's
    ''' KdvToptanOran, and the exemption is always 351. Item holds only the name and the three code
    ''' identifiers.
    ''' </summary>
    Private Sub AddLineInvoiceBedelsiz(s As Satir, ByRef satirNo As Integer)
        If s.MiktarBedelsiz = 0 Then Exit Sub
        Dim bedelsizMiktar = Aritmetik.GetInstance.YuvarlaMiktar(s.MiktarBedelsiz)

        ' Because satirNo is ByRef, this increment also advances the caller's line counter.
        satirNo += 1
        _rowFile.Add("<cac:InvoiceLine>")
        _rowFile.Add("<cbc:ID>" & satirNo & "</cbc:ID>")
        SatirNotKuru(s)
        ' An empty ISKONTO note stands in for SatirNotlariIskonto, since no discount applies to
        ' the free quantity.
        _rowFile.Add("<cbc:Note>ISKONTO:</cbc:Note>")
        SatirNot(s)
        _rowFile.Add("<cbc:InvoicedQuantity unitCode='" & s.StokBrimListeAd & "'>" & bedelsizMiktar & "</cbc:InvoicedQuantity>")
        _rowFile.Add("<cbc:LineExtensionAmount currencyID='" & _belge.DovizAd & "'>0</cbc:LineExtensionAmount>")
        _rowFile.Add("<cac:AllowanceCharge>")
        _rowFile.Add("<cbc:ChargeIndicator>false</cbc:ChargeIndicator>")
        _rowFile.Add("<cbc:MultiplierFactorNumeric>0</cbc:MultiplierFactorNumeric>")
        _rowFile.Add("<cbc:Amount currencyID='" & _belge.DovizAd & "'>0</cbc:Amount>")
        _rowFile.Add("</cac:AllowanceCharge>")

        _rowFile.Add("<cac:TaxTotal>")
        _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>0</cbc:TaxAmount>")
        _rowFile.Add("<cac:TaxSubtotal>")
        _rowFile.Add("<cbc:TaxableAmount currencyID='" & _belge.DovizAd & "'>0</cbc:TaxableAmount>")
        _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>0</cbc:TaxAmount>")
        _rowFile.Add("<cbc:Percent>" & Sabitler.Conv.CInt_(s.KdvToptanOran) & "</cbc:Percent>")

        _rowFile.Add("<cac:TaxCategory>")
        IstisnaOlmayanDigerKdv(" - Bedelsiz Fiyat 0 olarak uygulandı")

        AddInvoiceLineTaxScheme()
        _rowFile.Add("</cac:TaxCategory>")
        _rowFile.Add("</cac:TaxSubtotal>")
        _rowFile.Add("</cac:TaxTotal>")

        _rowFile.Add("<cac:Item>")
        AddInvoiceLineUrunAdi(s)
        AddInvoiceLineSaticiKodu(s.SaticiKodu)
        AddInvoiceLineStokKodu(s)
        AddInvoiceLineBarkod(s)
        _rowFile.Add("</cac:Item>")
        _rowFile.Add("<cac:Price>")
        _rowFile.Add("<cbc:PriceAmount currencyID='" & s.DovizAd & "'>0</cbc:PriceAmount>")
        _rowFile.Add("</cac:Price>")
        _rowFile.Add("</cac:InvoiceLine>")
    End Sub

    ''' <summary>
    ''' When the sender sends descriptions and Aciklama is non-empty, Aciklama becomes the Name.
    ''' Otherwise Description (possibly empty) is written followed by Name from Ad. ModelName is
    ''' added whenever YtbMakineAdi is non-empty and is not cleaned.
    ''' </summary>
    Private Sub AddInvoiceLineUrunAdi(s As Satir)
        If _gonderici.AciklamaYolla AndAlso s.Aciklama.NotEmpty Then
            _rowFile.Add("<cbc:Name>" & Sabitler.ClearText(s.Aciklama) & "</cbc:Name>")
        Else
            _rowFile.Add("<cbc:Description>" & Sabitler.ClearText(s.Aciklama) & "</cbc:Description>")
            _rowFile.Add("<cbc:Name>" & Sabitler.ClearText(s.Ad) & "</cbc:Name>")
        End If

        If s.YtbMakineAdi.ExNotEmpty Then
            _rowFile.Add("<cbc:ModelName>" & s.YtbMakineAdi & "</cbc:ModelName> ")
        End If
    End Sub

    ''' <summary>
    ''' A SeriNolar of Nothing writes nothing. Otherwise one ItemInstance is written per non-empty
    ''' serial, and empty entries are skipped.
    ''' </summary>
    Private Sub AddSeriNo(s As Satir)
        If Not IsNothing(s.SeriNolar) Then
            For Each seriNo As String In s.SeriNolar
                If seriNo.NotEmpty Then
                    _rowFile.Add("<cac:ItemInstance>")
                    _rowFile.Add("<cbc:SerialID>" & seriNo & "</cbc:SerialID>")
                    _rowFile.Add("</cac:ItemInstance>")
                End If
            Next
        End If
    End Sub

#End Region

End Class
