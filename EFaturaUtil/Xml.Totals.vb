' Writes the tax, withholding, discount, monetary-total and exchange-rate parts of a UBL invoice
' as raw XML lines appended to the shared _rowFile list, reading every amount from _belge. It also
' picks the invoice type code, builds the note elements and collects despatch references.
' AddTaxTotal closes the TaxTotal block and then calls AddWithholdingTaxTotal itself, so the
' withholding block comes right after it. GetNote returns its notes as one string instead of
' appending them, and AddDespatchDocumentReference passes its lines on to
' AddDespatchDocumentReferenceOrder. VAT checks and the line scan behind GetIncoiceCodeType throw
' UtilityException when the data breaks their rules.
Imports EFaturaUtil.AltBelgeler
Imports Utility
Imports Utility.Enumlar
Imports Extensions
Partial Public Class Xml
    Implements IDisposable

#Region "Fields"

#End Region

#Region "AddTaxTotal"

    ''' <summary>Vergi Toplamlarını Ekle</summary>
    Private Sub AddTaxTotal()
        'Toplam kdv ve otv yi hesapla
        Dim toplamKdv = Aritmetik.GetInstance.Yuvarla(_belge.KdvToplam + _belge.OtvToplam)

        ' The header TaxAmount is the VAT total plus the ÖTV total, rounded with Yuvarla, while
        ' the subtotals below use YuvarlaSatir. For example, KdvToplam 18 and OtvToplam 5 give 23.
        _rowFile.Add("<cac:TaxTotal>")
        _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>" & toplamKdv & "</cbc:TaxAmount>")

        'Her bir kdv oranı için satır oluştur
        For Each kdv As Kdv In _belge.Kdvler

            'Sağlık Bakanlığı Eczacılık Dairesi Esasları
            If _belge.Alici.EFaturaTipId = BelgeGonderimSekli.IlacTemin _
                    AndAlso _belge.FisAltTipi.In(18, 21) Then

                ' Groups lines whose computed VAT is zero but whose stock rate is positive, by
                ' rate, exemption code and description. The waived VAT is Tutar / 100 * rate, so a
                ' line with Tutar 200 at rate 10 adds 20. The taxable amount sums HesaplananTutar,
                ' not Tutar. The groups span every line, so each is written once as a whole
                ' subtotal and the loop over the VAT rows ends after them.
                Dim tespitteEklenecekOranlar = (From s In _belge.Satirlar
                    Where s.ToplamKdv = 0 AndAlso s.StokVergiOrani > 0 _
                    Group s By s.StokVergiOrani, s.MuhafiyetKodu, s.MuafiyetAciklama _
                        Into Group _
                    Select StokVergiOrani, MuhafiyetKodu, MuafiyetAciklama,
                           ToplamMatrah = Group.Sum(Function(s) s.HesaplananTutar),
                           VazgecilenKdv = Group.Sum(Function(s) s.Tutar / 100 * s.StokVergiOrani),
                           SatirSayisi = Group.Count).ToList()

                ' r is typed As Object, so ToplamMatrah, VazgecilenKdv and the other members of
                ' the anonymous group rows are resolved by late binding at run time.
                For Each r As Object In tespitteEklenecekOranlar

                    _rowFile.Add("<cac:TaxSubtotal>")
                    _rowFile.Add("<cbc:TaxableAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(r.ToplamMatrah).ToString() & "</cbc:TaxableAmount>")
                    _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(r.VazgecilenKdv).ToString() & "</cbc:TaxAmount>")
                    ' The sequence number -1 is written only in this grouped branch, never in the
                    ' normal per-rate subtotals.
                    _rowFile.Add("<cbc:CalculationSequenceNumeric>-1</cbc:CalculationSequenceNumeric>")
                    ' The stock rate is written as an integer, and 0 is used if the conversion
                    ' fails.
                    _rowFile.Add("<cbc:Percent>" & Conv.CInt_(r.StokVergiOrani, 0) & "</cbc:Percent>")
                    _rowFile.Add("<cac:TaxCategory>")
                    ' Exemption elements are added only when the code converts to a positive
                    ' integer. Otherwise the category holds only the tax scheme from
                    ' AddInvoiceLineTaxScheme.
                    If Conv.CInt_(r.MuhafiyetKodu, 0) > 0 Then
                        _rowFile.Add("<cbc:TaxExemptionReasonCode>" & XmlMetin(r.MuhafiyetKodu) & "</cbc:TaxExemptionReasonCode>")
                        _rowFile.Add("<cbc:TaxExemptionReason>" & XmlMetin(r.MuafiyetAciklama) & "</cbc:TaxExemptionReason>")
                    End If
                    AddInvoiceLineTaxScheme()
                    _rowFile.Add("</cac:TaxCategory>")
                    _rowFile.Add("</cac:TaxSubtotal>")

                Next
                ' This branch already wrote complete subtotals, closing tags included. Leaving the
                ' loop here skips the shared TaxScheme and closing lines below, which would
                ' otherwise add tags with no opening match. If Kdvler is empty, this branch never
                ' runs at all.
                Exit For

            Else
                ' Normal branch: one subtotal per VAT rate. Matrah and Tutar are converted to
                ' Decimal with 0 as the fallback, then rounded with YuvarlaSatir. The TaxCategory
                ' opened here is closed by the shared lines after the If.
                _rowFile.Add("<cac:TaxSubtotal>")
                _rowFile.Add("<cbc:TaxableAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(Conv.CDec_(kdv.Matrah, 0)) & "</cbc:TaxableAmount>")
                _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(Conv.CDec_(kdv.Tutar, 0)) & "</cbc:TaxAmount>")
                _rowFile.Add("<cbc:Percent>" & kdv.KdvOran & "</cbc:Percent>")
                _rowFile.Add("<cac:TaxCategory>")

                ' FisAltTipi 5 is the type that GetIncoiceCodeType maps to IHRACKAYITLI. Every VAT
                ' row of such a document must carry code 701, 702 or 703, whatever its rate. By
                ' the time the exception is thrown, the subtotal and category opening tags are
                ' already in _rowFile.
                If _belge.FisAltTipi = 5 Then

                    If kdv.MuafiyetKodu.In("701", "702", "703") Then
                        _rowFile.Add("<cbc:TaxExemptionReasonCode>" & XmlMetin(kdv.MuafiyetKodu) & "</cbc:TaxExemptionReasonCode>")
                        _rowFile.Add("<cbc:TaxExemptionReason>" & XmlMetin(kdv.MuafiyetAciklama) & "</cbc:TaxExemptionReason>")
                    Else
                        Throw New UtilityException("İhraç kayıtlı belge tipinde muafiyet kodu (701,702,703) ten biri seçilmiş olmalı ", "Xml.KdvKotrol")
                    End If

                ElseIf kdv.KdvOran = 0 Then

                    ' A 0% row must have an exemption code that converts to a positive integer.
                    ' Otherwise the message joins this row's base with the list from
                    ' GetMuafiyetKoduOlmayanlar and throws.
                    If Conv.CInt_(kdv.MuafiyetKodu, 0) > 0 Then
                        _rowFile.Add("<cbc:TaxExemptionReasonCode>" & XmlMetin(kdv.MuafiyetKodu) & "</cbc:TaxExemptionReasonCode>")
                        _rowFile.Add("<cbc:TaxExemptionReason>" & XmlMetin(kdv.MuafiyetAciklama) & "</cbc:TaxExemptionReason>")
                    Else
                        Dim sb As New Text.StringBuilder
                        sb.Append(kdv.Matrah & " Kdv'si 0 olan matrah için muafiyet kodu girilmemiş ")
                        sb.Append(_belge.GetMuafiyetKoduOlmayanlar())
                        Throw New UtilityException(sb.ToString(), "Xml.KdvKotrol", True)
                    End If

                ElseIf kdv.Matrah = 0 Then
                    ' Reached only for a non-export row with a non-zero rate and a zero base. A
                    ' row with a non-zero rate and a non-zero base gets no exemption elements at
                    ' all.
                    IstisnaOlmayanDigerKdv("")

                End If

            End If

            ' The TaxScheme and the closing tags of each VAT row's subtotal.
            _rowFile.Add("<cac:TaxScheme>")
            _rowFile.Add("<cbc:Name>KDV</cbc:Name>")
            _rowFile.Add("<cbc:TaxTypeCode>0015</cbc:TaxTypeCode>")
            _rowFile.Add("</cac:TaxScheme>")
            _rowFile.Add("</cac:TaxCategory>")

            _rowFile.Add("</cac:TaxSubtotal>")

        Next

        'Her bir Otv oranı için satır oluştur
        For Each otv In _belge.Otvler
            ' Each ÖTV row is written with its own name and code in the TaxScheme. Unlike the VAT
            ' rows, it is never checked for exemption codes.
            _rowFile.Add("<cac:TaxSubtotal>")
            _rowFile.Add("<cbc:TaxableAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(Conv.CDec_(otv.Matrah, 0)) &
                        "</cbc:TaxableAmount>")
            _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.YuvarlaSatir(Conv.CDec_(otv.Tutar, 0)) & "</cbc:TaxAmount>")
            _rowFile.Add("<cbc:Percent>" & otv.Oran & "</cbc:Percent>")
            _rowFile.Add("<cac:TaxCategory>")
            _rowFile.Add("<cac:TaxScheme>")
            _rowFile.Add("<cbc:Name>" & XmlMetin(otv.Ad) & "</cbc:Name>")
            _rowFile.Add("<cbc:TaxTypeCode>" & XmlMetin(otv.Kod) & "</cbc:TaxTypeCode>")
            _rowFile.Add("</cac:TaxScheme>")
            _rowFile.Add("</cac:TaxCategory>")

            _rowFile.Add("</cac:TaxSubtotal>")
        Next

        ' TaxTotal is closed before the withholding block, because WithholdingTaxTotal is a
        ' separate element at the same level, not a child of it.
        _rowFile.Add("</cac:TaxTotal>")

        AddWithholdingTaxTotal()
    End Sub

#End Region

#Region "AddWithholdingTaxTotal"

    Private Sub AddWithholdingTaxTotal()
        ' The whole block is skipped unless the withholding total is positive. Inside it, rows
        ' whose TevkifTutar is zero or less are left out.
        If _belge.TefkifatToplam > 0 Then

            _rowFile.Add("<cac:WithholdingTaxTotal>")
            ' Here the header and the subtotals both round with Yuvarla, unlike the VAT subtotals,
            ' which use YuvarlaSatir.
            _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>" & Aritmetik.GetInstance.Yuvarla(_belge.TefkifatToplam).ToString() & "</cbc:TaxAmount>")

            For Each tevkif As Tevkif In _belge.Tefkifatlar

                If tevkif.TevkifTutar > 0 Then

                    _rowFile.Add("<cac:TaxSubtotal>")

                    Dim yuvarlakKdvTutar = Aritmetik.GetInstance.Yuvarla(tevkif.KdvTutar)
                    Dim yuvarlanmisTevkifTutar = Aritmetik.GetInstance.Yuvarla(tevkif.TevkifTutar)

                    ' The taxable amount of a withholding subtotal is the VAT amount, not the
                    ' goods amount. A row with KdvTutar 180 and TevkifTutar 90 writes
                    ' TaxableAmount 180 and TaxAmount 90, and Oran is printed as stored.
                    _rowFile.Add("<cbc:TaxableAmount currencyID='" & _belge.DovizAd & "'>" & yuvarlakKdvTutar & "</cbc:TaxableAmount>")
                    _rowFile.Add("<cbc:TaxAmount currencyID='" & _belge.DovizAd & "'>" & yuvarlanmisTevkifTutar & "</cbc:TaxAmount>")
                    _rowFile.Add("<cbc:Percent>" & tevkif.Oran.ToString() & "</cbc:Percent>")
                    _rowFile.Add("<cac:TaxCategory>")
                    _rowFile.Add("<cac:TaxScheme>")
                    _rowFile.Add("<cbc:Name>" & XmlMetin(tevkif.Ad) & "</cbc:Name>")
                    _rowFile.Add("<cbc:TaxTypeCode>" & XmlMetin(tevkif.Kod) & "</cbc:TaxTypeCode>")
                    _rowFile.Add("</cac:TaxScheme>")
                    _rowFile.Add("</cac:TaxCategory>")

                    _rowFile.Add("</cac:TaxSubtotal>")
                End If
            Next

            _rowFile.Add("</cac:WithholdingTaxTotal>")
        End If
    End Sub

#End Region

#Region "AddAllowanceCharge"

    Private Sub AddAllowanceCharge()
        ' Line discounts and document discounts go into one non-charge AllowanceCharge. For
        ' example, 10 and 5 give an Amount of 15. Nothing is written when both are zero or
        ' negative.
        If _belge.SatirIskontoToplam > 0 Or _belge.FisIskontoToplam > 0 Then
            _rowFile.Add("<cac:AllowanceCharge>")
            _rowFile.Add("<cbc:ChargeIndicator>false</cbc:ChargeIndicator>")
            _rowFile.Add("<cbc:Amount currencyID='" & _belge.DovizAd & "'>" & _
                         Aritmetik.GetInstance.Yuvarla(_belge.SatirIskontoToplam + _belge.FisIskontoToplam).ToString() & "</cbc:Amount>")
            _rowFile.Add("</cac:AllowanceCharge>")
        End If
    End Sub

#End Region

#Region "AddLegalMonetaryTotal"

    ''' <summary>Belge Toplamları</summary>
    Private Sub AddLegalMonetaryTotal()
        ' All totals here are taken ready-made from _belge properties and written without any
        ' further rounding in this method.
        _rowFile.Add("<cac:LegalMonetaryTotal>")

        'Mal/Hizmet Toplam Tutarı, Fatura altı Toplamlar Dahil, İskontolar Hariç, kdv hariç
        _rowFile.Add("<cbc:LineExtensionAmount currencyID='" & _belge.DovizAd & "'>" & _
                   _belge.LineExtensionAmount & "</cbc:LineExtensionAmount>")

        'Vergi Hariç Tutar
        'Mal/Hizmet Toplam Tutarı + Vergiler Toplamı – İskontolar Toplamı +Masraflar Toplamı kdv hariç
        _rowFile.Add("<cbc:TaxExclusiveAmount currencyID='" & _belge.DovizAd & "'>" & _
                     _belge.TaxExclusiveAmount & "</cbc:TaxExclusiveAmount>")

        'Vergi Dahil Toplam Tutar
        'Mal/Hizmet Toplam Tutarı + Vergiler Toplamı – İskontolar Toplamı + Masraflar Toplamı kdv dahil 
        _rowFile.Add("<cbc:TaxInclusiveAmount currencyID='" & _belge.DovizAd & "'>" & _
            _belge.TaxInclusiveAmount & "</cbc:TaxInclusiveAmount>")

        'Toplam İskonto Tutarı, indirimlerin toplamı dip iskonto+satır iskonto
        _rowFile.Add("<cbc:AllowanceTotalAmount currencyID='" & _belge.DovizAd & "'>" & _
                      _belge.AllowanceTotalAmount & "</cbc:AllowanceTotalAmount>")

        'Toplam Masraf Tutarı
        If _belge.ChargeTotalAmount > 0 Then
            ' At most one of these three elements is written, and a positive charge total wins.
            ' With no charge and a rounding of 0.02, PayableRoundingAmount 0.02 is written. With
            ' both at zero, neither element appears.
            _rowFile.Add("<cbc:ChargeTotalAmount  currencyID='" & _belge.DovizAd & "'>" & _
           _belge.ChargeTotalAmount & "</cbc:ChargeTotalAmount>")

        ElseIf _belge.PayableRoundingAmount > 0 Then
            _rowFile.Add("<cbc:PayableRoundingAmount currencyID='" & _belge.DovizAd & "'>" & _
                    _belge.PayableRoundingAmount & "</cbc:PayableRoundingAmount>")

        ElseIf _belge.PayableRoundingAmount < 0 Then
            ' A negative rounding is written as a negative charge total.
            _rowFile.Add("<cbc:ChargeTotalAmount  currencyID='" & _belge.DovizAd & "'>" & _
                    _belge.PayableRoundingAmount & "</cbc:ChargeTotalAmount>")

        End If

        'Ödenecek Tutar
        _rowFile.Add("<cbc:PayableAmount currencyID='" & _belge.DovizAd & "'>" & _
                  _belge.PayableAmount & "</cbc:PayableAmount>")

        _rowFile.Add("</cac:LegalMonetaryTotal>")
    End Sub

#End Region

#Region "TaxExchangeRate"

    Private Sub TaxExchangeRate()
        ' When the sender's currency is not TL, the document rate is divided by the cross rate for
        ' the document date before YuvarlaDoviz. For example, DovizKur 30 and a cross rate of 1.5
        ' give 20.
        If _gonderici.ParaBirimiTLDegil Then
            _rowFile.Add("<cac:TaxExchangeRate>")
            _rowFile.Add("<cbc:SourceCurrencyCode>" & _belge.DovizAd & "</cbc:SourceCurrencyCode>")
            _rowFile.Add("<cbc:TargetCurrencyCode>TRY</cbc:TargetCurrencyCode>")
            _rowFile.Add("<cbc:CalculationRate>" & Aritmetik.GetInstance.YuvarlaDoviz(_belge.DovizKur / GetCaprazKur(_belge.GetDateString())) & "</cbc:CalculationRate>")
            _rowFile.Add("<cbc:Date>" & _belge.GetDateString & "</cbc:Date>")
            _rowFile.Add("</cac:TaxExchangeRate>")

        ElseIf _belge.DovizAdId <> 1 Then '1 TL
            ' Any other non-TL document currency writes DovizKur directly. With DovizAdId 1 and a
            ' TL sender, no TaxExchangeRate element is written.
            _rowFile.Add("<cac:TaxExchangeRate>")
            _rowFile.Add("<cbc:SourceCurrencyCode>" & _belge.DovizAd & "</cbc:SourceCurrencyCode>")
            _rowFile.Add("<cbc:TargetCurrencyCode>TRY</cbc:TargetCurrencyCode>")
            _rowFile.Add("<cbc:CalculationRate>" & Aritmetik.GetInstance.YuvarlaDoviz(_belge.DovizKur) & "</cbc:CalculationRate>")
            _rowFile.Add("<cbc:Date>" & _belge.GetDateString & "</cbc:Date>")
            _rowFile.Add("</cac:TaxExchangeRate>")

        End If
    End Sub

    ''' <summary>
    ''' Follows the same two cases and the same rate arithmetic as TaxExchangeRate, but writes no
    ''' Date element.
    ''' </summary>
    Private Sub PricingExchangeRate()
        If _gonderici.ParaBirimiTLDegil Then

            _rowFile.Add("<cac:PricingExchangeRate>")
            _rowFile.Add("<cbc:SourceCurrencyCode>" & _belge.DovizAd & "</cbc:SourceCurrencyCode>")
            _rowFile.Add("<cbc:TargetCurrencyCode>TRY</cbc:TargetCurrencyCode>")
            _rowFile.Add("<cbc:CalculationRate>" & Aritmetik.GetInstance.YuvarlaDoviz(_belge.DovizKur / GetCaprazKur(_belge.GetDateString())) & "</cbc:CalculationRate>")
            _rowFile.Add("</cac:PricingExchangeRate>")

        ElseIf _belge.DovizAdId <> 1 Then '1 TL

            _rowFile.Add("<cac:PricingExchangeRate>")
            _rowFile.Add("<cbc:SourceCurrencyCode>" & _belge.DovizAd & "</cbc:SourceCurrencyCode>")
            _rowFile.Add("<cbc:TargetCurrencyCode>TRY</cbc:TargetCurrencyCode>")
            _rowFile.Add("<cbc:CalculationRate>" & Aritmetik.GetInstance.YuvarlaDoviz(_belge.DovizKur) & "</cbc:CalculationRate>")
            _rowFile.Add("</cac:PricingExchangeRate>")

        End If
    End Sub

#End Region

    ''' <summary>
    ''' The order of checks matters. Recipient types OzelMatrah, MustahsilMakbuzu and
    ''' PasaportEFatura, and the EarsivIstisna print type, decide first. Next comes the fixed
    ''' FisAltTipi table, then FisTuru 3 as a return, and only after that the line scan.
    ''' </summary>
    Private Function GetIncoiceCodeType() As String
        If _belge.Alici.EFaturaTipId = BelgeGonderimSekli.OzelMatrah OrElse _belge.FisBasimTipi = BelgeBasımTipi.EarsivIstisna Then
            Return "ISTISNA"

        ElseIf _belge.Alici.EFaturaTipId = BelgeGonderimSekli.MustahsilMakbuzu Then
            ' For MustahsilMakbuzu, FisTuru 3 means a return. A positive withholding total adds
            ' the TEVKIFAT prefix to the return type, or gives TEVKIFAT in place of SATIS.
            If _belge.FisTuru = 3 Then
                If _belge.TefkifatToplam > 0 Then
                    Return "TEVKIFATIADE"
                Else
                    Return "IADE"
                End If
            ElseIf _belge.TefkifatToplam > 0 Then
                Return "TEVKIFAT"
            Else
                Return "SATIS"
            End If

        ElseIf _belge.Alici.EFaturaTipId = BelgeGonderimSekli.PasaportEFatura Then
            Return "SGK"
        End If

        ' The fixed sub-type codes take priority over the line scan. So, for example, a sub-type
        ' 14 document is SATIS even if its lines carry exemption codes.
        Select Case _belge.FisAltTipi
            Case 5 : Return "IHRACKAYITLI"
            Case 14 : Return "SATIS" 'Fiş Alt Tipi normal satış ise "SATIS" etiketi bas
            Case 15 : Return "KONAKLAMAVERGISI"
            Case 16 : Return "TEVKIFATIADE" 'Tevkifatlı İade Base
            Case 17 : Return "TEVKIFAT" 'Tevkifatlı Base
            Case 18 : Return "ISTISNA" 'Sağlık
            Case 19 : Return "IADE" 'iade
            Case 20 : Return "YTBSATIS" 'özel matrah
            Case 21 : Return "YTBISTISNA" 'özel matrah istisna sağlık 
            Case 22 : Return "YTBIADE" 'özel matrah iade
            Case Else
                ' Return documents get IADE without their lines being scanned, so the mixed-kind
                ' checks in SatirGetIncoiceCodeType never run for them.
                If _belge.FisTuru = 3 Then
                    'iade
                    If _belge.FisAltTipi = 22 Then
                        Return "YTBIADE"
                    Else
                        Return "IADE"
                    End If
                End If
                ' Reached only for non-return documents whose sub-type is outside the table.
                Return SatirGetIncoiceCodeType()
        End Select
    End Function

    ''' <summary>Fiş satırlarına göre Fatura tipini belirler.</summary>
    Private Function SatirGetIncoiceCodeType() As String
        ' The flags build up across all lines. The mixed-kind checks run after each line, so the
        ' first conflicting line throws straight away.
        Dim istisnaUrun As Boolean = False
        Dim ozelMatrahUrun As Boolean = False
        Dim tevkifatUrun As Boolean = False

        For Each s In _belge.Satirlar

            Dim muafiyetKodu = s.MuhafiyetKodu
            Dim tevkifatKodu = s.TevkifatKodu

            ' For each line, a code from 801 to 812 wins over a withholding code. A withholding
            ' code from 601 to 650 then blocks the exemption check, even when the document
            ' withholding total is 0. So a line with withholding code 603 and exemption code 301
            ' on a document with no withholding sets no flag.
            If muafiyetKodu >= 801 AndAlso muafiyetKodu <= 812 Then
                ozelMatrahUrun = True
            ElseIf tevkifatKodu >= 601 AndAlso tevkifatKodu <= 650 Then

                If _belge.TefkifatToplam > 0 Then
                    tevkifatUrun = True
                End If

            ElseIf muafiyetKodu > 0 AndAlso muafiyetKodu <> 351 Then
                istisnaUrun = True
            End If

            If istisnaUrun = True AndAlso ozelMatrahUrun Then _
                Throw New UtilityException("İstisna ve Özel matrah içeren ürünler aynı fişte bulunamaz", "Xml.SatirGetIncoiceCodeType")

            If istisnaUrun = True AndAlso tevkifatUrun Then _
                Throw New UtilityException("İstisna ve Tevkifat içeren ürünler aynı fişte bulunamaz", "Xml.SatirGetIncoiceCodeType")

            If ozelMatrahUrun = True AndAlso tevkifatUrun Then _
                Throw New UtilityException("Özel matrah ve Tevkifat içeren ürünler aynı fişte bulunamaz", "Xml.SatirGetIncoiceCodeType")

        Next

        ' The conflict checks let at most one flag survive. Lines with no qualifying codes, or an
        ' empty line list, give SATIS. For example, one line with code 805 gives OZELMATRAH.
        If istisnaUrun = True Then
            Return "ISTISNA"
        ElseIf ozelMatrahUrun = True Then
            Return "OZELMATRAH"
        ElseIf tevkifatUrun = True Then
            Return "TEVKIFAT"
        Else
            Return "SATIS"
        End If

    End Function

#Region "Notlar"

    ''' <summary>
    ''' Builds every Note element into one string and returns it, so the caller decides where it
    ''' goes. The amount-in-words note is always written first.
    ''' </summary>
    Private Function GetNote() As String
        Dim sb As New Text.StringBuilder

        ' Notes go out in this order: amount in words, description, vehicle labels, fixed legal
        ' notes, then user notes.
        'Fiş altı tutarın yazıya çevirilmiş hali satır notu olarak eklenir
        sb.Append("<cbc:Note> #Yalnız:" & XmlMetin(_belge.Yaziyla) & "#</cbc:Note>")

        ' A multi-line description is split on CRLF, and each piece goes through ClearText and
        ' becomes its own note. Pieces that are empty after cleaning are dropped.
        If _belge.Aciklama.Contains(vbCrLf) Then
            Dim arr() As String = Split(_belge.Aciklama, vbCrLf)

            For i As Integer = 0 To arr.Length - 1

                Dim value = Sabitler.ClearText(arr(i), False)

                If value.NotEmpty Then
                    sb.Append("<cbc:Note>" & value & "</cbc:Note>")
                End If

            Next

        Else
            ' Text without CRLF, including text broken only by bare LF, becomes at most one note.
            Dim value = Sabitler.ClearText(_belge.Aciklama, False)
            If value.NotEmpty Then
                sb.Append("<cbc:Note>" & value & "</cbc:Note>")
            End If
        End If

        'Araç Satış Etiketleri
        If Not IsNothing(_belge.AracSatis) Then
            ' A "-" note separates the vehicle labels from the description. It is written only
            ' when there is at least one label.
            If _belge.AracSatis.Etiketler.Count > 0 Then
                sb.Append("<cbc:Note>-</cbc:Note>")
                For Each etiket In _belge.AracSatis.Etiketler
                    sb.Append("<cbc:Note>" & XmlMetin(etiket) & "</cbc:Note>")
                Next
            End If
        End If

        'Yasal Notlar
        If SabitNotlar.GetInstance.Notlar.Count > 0 Then
            ' The fixed legal notes come from the SabitNotlar singleton, so every document gets
            ' the same ones after its own content.
            For Each n In SabitNotlar.GetInstance.Notlar
                sb.Append("<cbc:Note>" & XmlMetin(n) & "</cbc:Note>")
            Next
        End If

        ' User notes come last and are skipped when KullaniNotlari is Nothing.
        If Not IsNothing(_belge.KullaniNotlari) Then
            If _belge.KullaniNotlari.Notlar.Count > 0 Then
                For Each n In _belge.KullaniNotlari.Notlar
                    sb.Append("<cbc:Note>" & XmlMetin(n) & "</cbc:Note>")
                Next
            End If
        End If

        Return sb.ToString()
    End Function

#End Region

#Region "DespatchDocumentReference"

    ''Irsaliye sipariş lerden aldığı irsaliye ye aynı zamanda sipariş ler de ekleniyor 
    Private Sub AddDespatchDocumentReference()

        ' The references are collected in a local list instead of _rowFile, so that
        ' AddDespatchDocumentReferenceOrder gets them together.
        Dim ls As New List(Of String)

        If _belge.IrsaliyeSiparis.IrsaliyeList.Count > 0 Then
            For Each irsaliye In _belge.IrsaliyeSiparis.IrsaliyeList
                ' Despatch entries with an empty BelgeNo are skipped. The issue date is formatted
                ' from each entry's own Tarih, not from the document date.
                If irsaliye.BelgeNo.NotEmpty Then
                    ls.Add("<cac:DespatchDocumentReference>")
                    ls.Add("<cbc:ID>" & XmlMetin(irsaliye.BelgeNo) & "</cbc:ID>")
                    ls.Add("<cbc:IssueDate>" & GetDateString(irsaliye.Tarih) & "</cbc:IssueDate>")
                    ls.Add("</cac:DespatchDocumentReference>")
                End If
            Next
        End If

        ' Called even when no despatch reference was collected, in which case ls is passed empty.
        AddDespatchDocumentReferenceOrder(ls)
    End Sub

#End Region

End Class
