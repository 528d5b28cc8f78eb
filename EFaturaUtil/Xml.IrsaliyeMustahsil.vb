' Builds UBL XML as text lines appended to the shared _rowFile list. It covers two documents:
' despatch advice (DespatchAdvice) sections and a producer receipt sent as a CreditNote. It also
' has helpers that pick SGK values by document subtype. Every method writes raw tag strings
' straight into _rowFile, so the order of calls sets the element order in the output.
' MustahsilGetXml, the one public method in this file, runs the whole CreditNote from XML
' declaration to closing tag, turns single quotes into double quotes and passes the lines to
' _xmlDonus.DosyaOlustur. All methods read the sender settings in _gonderici and the document in
' _belge.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Xml
Imports System.Net.Mail
Imports Utility
Imports Utility.Enumlar
Imports Utility.Sabitler
Imports Utility.Aritmetik
Imports EFaturaUtil.Entegrator.Vesaire
Imports Extensions
Partial Public Class Xml
    Implements IDisposable
#Region "Irsaliye Metodlar"

#Region "V3"
    ''' <summary>
    ''' Writes the despatch-advice preamble and header fields. For Uyumsoft a stylesheet instruction
    ''' comes before the root element. The sender's Xslt value is used only if it is non-empty and
    ''' contains ".xslt": "firma.xslt" is kept, while "firma" or an empty value falls back to
    ''' general.xslt.
    ''' </summary>
    Private Sub IrsaliyeAddBaslikBilgileri()
        If _gonderici.Entegrator.Equals(Entegratorler.Uyumsoft) Then
            Dim xslt As String = "general.xslt"
            If _gonderici.Xslt.ExNotEmpty AndAlso _gonderici.Xslt.Contains(".xslt") Then
                xslt = _gonderici.Xslt
            End If
            _rowFile.Add("<?xml-stylesheet type='text/xsl' href='" & xslt & "'?>")
        End If

        ' The root element is left open here, and every section appended afterwards nests inside
        ' it until a matching closing tag is added.
        _rowFile.Add("<DespatchAdvice xmlns:cbc='urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2' xmlns:cac='urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2' xmlns:xades='http://uri.etsi.org/01903/v1.3.2#' xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance' xmlns:ext='urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2' xmlns:ds='http://www.w3.org/2000/09/xmldsig#' xsi:schemaLocation='urn:oasis:names:specification:ubl:schema:xsd:DespatchAdvice-2 UBL-DespatchAdvice-2.1.xsd' xmlns='urn:oasis:names:specification:ubl:schema:xsd:DespatchAdvice-2'>")
        ' Only these three integrators get an empty UBLExtensions/ExtensionContent block; for any
        ' other integrator the header goes straight to UBLVersionID.
        If _gonderici.Entegrator.Equals(Entegratorler.Veriban) OrElse _gonderici.Entegrator.Equals(Entegratorler.Eloar) OrElse _gonderici.Entegrator.Equals(Entegratorler.QnbFinansBank) Then
            _rowFile.Add("<ext:UBLExtensions>")
            _rowFile.Add("<ext:UBLExtension>")
            _rowFile.Add("<ext:ExtensionContent/>")
            _rowFile.Add("</ext:UBLExtension>")
            _rowFile.Add("</ext:UBLExtensions>")
        End If
        _rowFile.Add("<cbc:UBLVersionID>2.1</cbc:UBLVersionID>")
        _rowFile.Add("<cbc:CustomizationID>TR1.2</cbc:CustomizationID>")
        ' The receiver's EFaturaTipId picks the profile: IDIS gives IDISIRSALIYE and every other
        ' value gives TEMELIRSALIYE. AddLineEtiketNo uses the same test to decide whether label
        ' numbers are required.
        If _belge.Alici.EFaturaTipId = (Enumlar.BelgeGonderimSekli.IDIS) Then
            _rowFile.Add("<cbc:ProfileID>IDISIRSALIYE</cbc:ProfileID>") '  IDIS IRSALIYE 
        Else
            _rowFile.Add("<cbc:ProfileID>TEMELIRSALIYE</cbc:ProfileID>")
        End If
        ' Called between ProfileID and CopyIndicator, so whatever GetBelgeNo appends lands at that
        ' point in the header.
        Me.GetBelgeNo()
        _rowFile.Add("<cbc:CopyIndicator>false</cbc:CopyIndicator>")
        _rowFile.Add("<cbc:UUID>" & _belge.Uid & "</cbc:UUID>")
        _rowFile.Add("<cbc:IssueDate>" & _belge.GetDateString() & "</cbc:IssueDate>")
        _rowFile.Add("<cbc:IssueTime>" & _belge.GetTimeString() & "</cbc:IssueTime>")
        _rowFile.Add("<cbc:DespatchAdviceTypeCode>SEVK</cbc:DespatchAdviceTypeCode>")
        ' IrsaliyeGetNote can return an empty string; in that case an empty entry is still added
        ' to _rowFile.
        _rowFile.Add(IrsaliyeGetNote())
        ' The count is Satirlar.Count, which matches the one DespatchLine per row that
        ' AddLinesIrsaliye writes.
        _rowFile.Add("<cbc:LineCountNumeric>" & _belge.Satirlar.Count.ToString() & "</cbc:LineCountNumeric>") ' line count 
    End Sub
    ''' <summary>
    ''' Joins every Note element into one string in a fixed order: the description, the seller's
    ''' customer code, the despatch reason, then each user note. Only the description goes through
    ''' ClearText; the other values are inserted as they are.
    ''' </summary>
    Private Function IrsaliyeGetNote() As String
        Dim sb = New StringBuilder()
        Dim aciklama As String = Sabitler.ClearText(_belge.Aciklama, False)

        If aciklama.NotEmpty Then
            ' Whenever there is a description, a "-" note is written just before it, so a
            ' description always yields two Note elements.
            sb.Append("<cbc:Note>-</cbc:Note>")
            sb.Append("<cbc:Note>" & aciklama & "</cbc:Note>")
        End If
        If _belge.Alici.MusteriKodumuz.NotEmpty Then
            sb.Append("<cbc:Note>Satıcı Müşteri Kodu :" & _belge.Alici.MusteriKodumuz & "</cbc:Note>")
        End If
        If _belge.SevkNedeni.NotEmpty Then
            sb.Append("<cbc:Note>Sevk Nedeni:" & _belge.SevkNedeni & "</cbc:Note>")
        End If
        ' Each user note becomes its own Note element. A missing KullaniNotlari, a missing Notlar
        ' list or an empty list adds nothing.
        If Not IsNothing(_belge) AndAlso Not IsNothing(_belge.KullaniNotlari) AndAlso Not IsNothing(_belge.KullaniNotlari.Notlar) AndAlso _belge.KullaniNotlari.Notlar.Count > 0 Then
            For Each n In _belge.KullaniNotlari.Notlar
                sb.Append("<cbc:Note>" & n & "</cbc:Note>")
            Next
        End If
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Uses the same party helpers as MustahsilAddAccountingCustomerParty, but passes True to
    ''' Adres. Here the Boolean from AddPerson is ignored, so the Party is always closed.
    ''' </summary>
    Private Sub IrsaliyeAddDeliveryCustomerParty()
        _rowFile.Add("<cac:DeliveryCustomerParty>")
        _rowFile.Add("<cac:Party>")
        Me.VergiNumarasi()
        Me.FirmaAdi()
        Me.Adres(True)
        Me.VergiDairesi()
        Me.Iletisim()
        Me.AddPerson(_belge.Alici.Adi, _belge.Alici.VergiNo)
        _rowFile.Add("</cac:Party>")
        _rowFile.Add("</cac:DeliveryCustomerParty>")
    End Sub
    ''' <summary>
    ''' Writes SellerSupplierParty only when AsilSaticiCarisi is greater than 0, using the data
    ''' loaded into IrsalyeAsilSaticiCarisi from _belge. An 11-character tax number is labelled TCKN
    ''' and any other length VKN. For example, a 10-digit number gives VKN.
    ''' </summary>
    Private Sub IrsaliyeAsilSatici()
        If _belge.AsilSaticiCarisi > 0 Then
            Dim cari As New IrsalyeAsilSaticiCarisi(_belge)
            If Not IsNothing(cari) Then
                _rowFile.Add("<cac:SellerSupplierParty>")
                _rowFile.Add("<cac:Party>")

                _rowFile.Add("<cac:PartyIdentification>")
                _rowFile.Add("<cbc:ID schemeID='" & (If(cari.VergiNumarasi.Length = 11, "TCKN", "VKN")) & "'>" & cari.VergiNumarasi & "</cbc:ID>")
                _rowFile.Add("</cac:PartyIdentification>")

                _rowFile.Add("<cac:PartyName>")
                _rowFile.Add("<cbc:Name>" & XmlMetin(cari.Ad) & "</cbc:Name>")
                _rowFile.Add("</cac:PartyName>")

                _rowFile.Add("<cac:PostalAddress>")
                _rowFile.Add("<cbc:StreetName>" & XmlMetin(cari.Adres) & "</cbc:StreetName>")
                ' BuildingNumber is always written as an empty element.
                _rowFile.Add("<cbc:BuildingNumber></cbc:BuildingNumber>")
                _rowFile.Add("<cbc:CitySubdivisionName>" & XmlMetin(cari.Ilce) & "</cbc:CitySubdivisionName>")
                _rowFile.Add("<cbc:CityName>" & XmlMetin(cari.Il) & "</cbc:CityName>")
                _rowFile.Add("<cac:Country>")

                _rowFile.Add("<cbc:Name>" & XmlMetin(cari.Ulke) & "</cbc:Name>")
                _rowFile.Add("</cac:Country>")
                _rowFile.Add("</cac:PostalAddress>")

                ' Only a TCKN (11-character) seller also gets a Person block through AddPerson.
                If cari.VergiNumarasi.Length = 11 Then
                    Me.IrsaliyeAddAsilSaticiTCKNAd(cari)
                End If
                _rowFile.Add("</cac:Party>")
                _rowFile.Add("</cac:SellerSupplierParty>")
            End If
        End If
    End Sub
    Private Sub IrsaliyeAddAsilSaticiTCKNAd(ByVal asilSatici As IrsalyeAsilSaticiCarisi)

        Me.AddPerson(asilSatici.Ad, asilSatici.VergiNumarasi)

    End Sub
    ''' <summary>
    ''' Writes the Shipment block in this order: a goods item with value 0, an optional vehicle
    ''' stage, the delivery address, an optional carrier party, the despatch date and time, and an
    ''' optional trailer. Whether the vehicle and trailer appear depends on the cargo party's name
    ''' being empty. The carrier depends only on PersonIsEmpty.
    ''' </summary>
    Private Sub IrsaliyeAddShipment()
        Dim kargoCarisi As KargoCarisi = _belge.GetKargoBilgileri()
        _rowFile.Add("<cac:Shipment>")
        _rowFile.Add("<cbc:ID/>")
        _rowFile.Add("<cac:GoodsItem>")
        _rowFile.Add("<cbc:ValueAmount currencyID='TRY'>0</cbc:ValueAmount>")
        _rowFile.Add("</cac:GoodsItem>")

        ' Runs only when no cargo party record was found (Id 0), and before any of the driver or
        ' carrier decisions below.
        If kargoCarisi.Id = 0 Then
            _belge.GetPersonelBilgileriKontrol()
        End If

        ' A vehicle stage is written only when there is no cargo party name and a vehicle plate is
        ' set. If a cargo name is present, the plate is left out even when it is filled.
        If kargoCarisi.Ad.ExEmpty AndAlso _belge.SevkAracPlaka.ExNotEmpty Then
            _rowFile.Add("<cac:ShipmentStage>")
            _rowFile.Add("<cac:TransportMeans>")
            _rowFile.Add("<cac:RoadTransport>")
            ' ExIsYabanciPlaka chooses the scheme (YABANCIPLAKA or PLAKA); the value written is
            ' the ExPlaka form of the plate, not the raw text.
            If _belge.SevkAracPlaka.ExIsYabanciPlaka() Then
                _rowFile.Add("<cbc:LicensePlateID schemeID='YABANCIPLAKA'>" & _belge.SevkAracPlaka.ExPlaka() & "</cbc:LicensePlateID>")
            Else
                _rowFile.Add("<cbc:LicensePlateID schemeID='PLAKA'>" & _belge.SevkAracPlaka.ExPlaka() & "</cbc:LicensePlateID>")
            End If
            _rowFile.Add("</cac:RoadTransport>")
            _rowFile.Add("</cac:TransportMeans>")
            ' The driver is written only inside the vehicle stage, with a fixed title and a TCKN
            ' scheme for the driver's ID.
            If Not _belge.PersonIsEmpty() Then
                _rowFile.Add("<cac:DriverPerson>")
                _rowFile.Add("<cbc:FirstName>" & _belge.SevkPersonelAdi & "</cbc:FirstName>")
                _rowFile.Add("<cbc:FamilyName>" & _belge.SevkPersonelSoyadi & "</cbc:FamilyName>")
                _rowFile.Add("<cbc:Title>Şoför</cbc:Title>")
                _rowFile.Add("<cbc:NationalityID schemeID='TCKN'>" & _belge.SevkPersonelTckn & "</cbc:NationalityID>")
                _rowFile.Add("</cac:DriverPerson>")
            End If
            _rowFile.Add("</cac:ShipmentStage>")
        End If
        _rowFile.Add("<cac:Delivery>")
        _rowFile.Add("<cac:DeliveryAddress>")
        _rowFile.Add("<cbc:StreetName>" & XmlMetin(_belge.SevkAdress) & "</cbc:StreetName>")
        _rowFile.Add("<cbc:BuildingNumber></cbc:BuildingNumber>")
        _rowFile.Add("<cbc:CitySubdivisionName>" & XmlMetin(_belge.SevkIlce) & "</cbc:CitySubdivisionName>")
        _rowFile.Add("<cbc:CityName>" & XmlMetin(_belge.SevkIl) & "</cbc:CityName>")
        _rowFile.Add("<cbc:PostalZone>" & _belge.SevkPostaKodu & "</cbc:PostalZone>")
        _rowFile.Add("<cac:Country>")
        ' The country is always written as Türkiye, whatever SevkIl holds.
        _rowFile.Add("<cbc:Name>Türkiye</cbc:Name>")
        _rowFile.Add("</cac:Country>")
        _rowFile.Add("</cac:DeliveryAddress>")

        ' CarrierParty is written whenever there is no driver, whether or not a cargo party
        ' exists. With no cargo record the name is empty, and the empty tax number (length 0, not
        ' 11) is labelled VKN.
        If _belge.PersonIsEmpty() Then
            _rowFile.Add("<cac:CarrierParty>")
            _rowFile.Add("<cac:PartyIdentification>")
            _rowFile.Add("<cbc:ID schemeID='" & (If(kargoCarisi.VergiNumarasi.Length = 11, "TCKN", "VKN")) & "'>" & kargoCarisi.VergiNumarasi & "</cbc:ID>")
            _rowFile.Add("</cac:PartyIdentification>")
            _rowFile.Add("<cac:PartyName>")
            _rowFile.Add("<cbc:Name>" & XmlMetin(kargoCarisi.Ad) & "</cbc:Name>")
            _rowFile.Add("</cac:PartyName>")
            _rowFile.Add("<cac:PostalAddress>")
            _rowFile.Add("<cbc:CitySubdivisionName>" & XmlMetin(kargoCarisi.Ilce) & "</cbc:CitySubdivisionName>")
            _rowFile.Add("<cbc:CityName>" & XmlMetin(kargoCarisi.Il) & "</cbc:CityName>")
            _rowFile.Add("<cac:Country>")
            _rowFile.Add("<cbc:Name>" & XmlMetin(kargoCarisi.Ulke) & "</cbc:Name>")
            _rowFile.Add("</cac:Country>")
            _rowFile.Add("</cac:PostalAddress>")
            _rowFile.Add("</cac:CarrierParty>")
        End If


        _rowFile.Add("<cac:Despatch>")
        ' The despatch date and time come from SevkTarihi, separate from the issue date and time
        ' in the header.
        _rowFile.Add("<cbc:ActualDespatchDate>" & GetDateString(_belge.SevkTarihi) & "</cbc:ActualDespatchDate>")
        _rowFile.Add("<cbc:ActualDespatchTime>" & GetTimeString(_belge.SevkTarihi) & "</cbc:ActualDespatchTime>")
        _rowFile.Add("</cac:Despatch>") 'Despatch
        _rowFile.Add("</cac:Delivery>") 'Delivery

        ' The trailer plate follows the same rule as the vehicle plate, using the DORSEPLAKA or
        ' YABANCIDORSEPLAKA scheme.
        If kargoCarisi.Ad.ExEmpty AndAlso _belge.SevkDorsePlaka.ExNotEmpty Then
            _rowFile.Add("<cac:TransportHandlingUnit>")
            _rowFile.Add("<cac:TransportEquipment>")
            If _belge.SevkDorsePlaka.ExIsYabanciPlaka() Then
                _rowFile.Add("<cbc:ID schemeID='YABANCIDORSEPLAKA'>" & _belge.SevkDorsePlaka.ExPlaka() & "</cbc:ID>")
            Else
                _rowFile.Add("<cbc:ID schemeID='DORSEPLAKA'>" & _belge.SevkDorsePlaka.ExPlaka() & "</cbc:ID>")
            End If
            _rowFile.Add("</cac:TransportEquipment>")
            _rowFile.Add("</cac:TransportHandlingUnit>")
        End If
        _rowFile.Add("</cac:Shipment>")
    End Sub
    ''' <summary>
    ''' Writes one DespatchLine per row with a 1-based counter, and uses the same number as
    ''' OrderLineReference LineID. When IraliyeFiyatliGitmez is True, the exchange-rate and discount
    ''' notes are skipped and the nested price is 0. Otherwise the row price is used.
    ''' </summary>
    Private Sub AddLinesIrsaliye()
        Dim sayi As Int32 = 0
        For Each s As Satir In _belge.Satirlar
            sayi += 1
            _rowFile.Add("<cac:DespatchLine>")
            _rowFile.Add("<cbc:ID>" & sayi & "</cbc:ID>")
            If Not _gonderici.IraliyeFiyatliGitmez Then SatirNotKuru(s)
            If Not _gonderici.IraliyeFiyatliGitmez Then Me.SatirNotlariIskonto(s)
            Me.SatirNot(s)
            ' The quantity is MiktarFis rounded by YuvarlaMiktar, and the unit code is taken from
            ' StokBrimListeAd.
            _rowFile.Add("<cbc:DeliveredQuantity unitCode='" & s.StokBrimListeAd & "'>" & Aritmetik.GetInstance().YuvarlaMiktar(s.MiktarFis).ToString() & "</cbc:DeliveredQuantity>")
            _rowFile.Add("<cac:OrderLineReference>")
            _rowFile.Add("<cbc:LineID>" & sayi & "</cbc:LineID>")
            _rowFile.Add("</cac:OrderLineReference>")
            _rowFile.Add("<cac:Item>")
            Me.AddInvoiceLineUrunAdi(s)
            Me.AddInvoiceLineSaticiKodu(s.SaticiKodu)
            Me.AddInvoiceLineStokKodu(s)
            Me.AddInvoiceLineBarkod(s)
            _rowFile.Add("</cac:Item>")
            _rowFile.Add("<cac:Shipment>")
            _rowFile.Add("<cbc:ID/>")
            _rowFile.Add("<cac:GoodsItem>")
            ' The nested InvoiceLine always has zero quantity and amount; it carries the label
            ' numbers and the price.
            _rowFile.Add("<cac:InvoiceLine>")
            _rowFile.Add("<cbc:ID/>")
            _rowFile.Add("<cbc:InvoicedQuantity unitCode='" & s.StokBrimListeAd & "'>0</cbc:InvoicedQuantity>")
            _rowFile.Add("<cbc:LineExtensionAmount currencyID='" & _belge.DovizAd & "'>0</cbc:LineExtensionAmount>")
            _rowFile.Add("<cac:Item>")
            ' Label identifiers must come before the empty Name inside this Item, so this call
            ' sits between the opening Item tag and Name.
            AddLineEtiketNo(s)
            _rowFile.Add("<cbc:Name/>")
            _rowFile.Add("</cac:Item>")
            If _gonderici.IraliyeFiyatliGitmez Then
                _rowFile.Add("<cac:Price>")
                _rowFile.Add("<cbc:PriceAmount currencyID='" & _belge.DovizAd & "'>0</cbc:PriceAmount>")
                _rowFile.Add("</cac:Price>")
            Else
                _rowFile.Add("<cac:Price>")
                _rowFile.Add("<cbc:PriceAmount currencyID='" & _belge.DovizAd & "'>" & Conv.CDec_(s.Fiyat, 0D) & "</cbc:PriceAmount>")
                _rowFile.Add("</cac:Price>")
            End If
            _rowFile.Add("</cac:InvoiceLine>")
            _rowFile.Add("</cac:GoodsItem>")
            _rowFile.Add("</cac:Shipment>")
            _rowFile.Add("</cac:DespatchLine>")
        Next
    End Sub
    ''' <summary>
    ''' Only for IDIS receivers. Splits EtiketNo on commas, dropping empty pieces, and cleans each
    ''' piece. Every cleaned label must be exactly 9 characters long. For example,
    ''' "123456789,987654321" gives two ETIKETNO entries, while "12345" throws a UtilityException
    ''' that stops the whole line build.
    ''' </summary>
    Private Sub AddLineEtiketNo(ByVal s As Satir)
        If _belge.Alici.EFaturaTipId = (BelgeGonderimSekli.IDIS) Then
            Dim etiketler As List(Of String) = s.EtiketNo.Split({","}, StringSplitOptions.RemoveEmptyEntries).ToList()
            For Each et As String In etiketler
                Dim etiket = Sabitler.ClearText(et, False)
                If etiket.Length = 9 Then
                    _rowFile.Add("<cac:AdditionalItemIdentification>")
                    _rowFile.Add("<cbc:ID schemeID='ETIKETNO'>" & etiket & "</cbc:ID>")
                    _rowFile.Add("</cac:AdditionalItemIdentification>")
                Else
                    Throw New UtilityException("IDIS faturası için etiket no 9 haneli olmalıdır {" & etiket & "}", "Xml.AddInvoiceLineEtiketNo", True)
                End If
            Next

        End If
    End Sub
#End Region

#End Region
#Region "Mustahsil Metodlar"
    ''' <summary>
    ''' Runs the whole producer-receipt build: document type, header, signatures, supplier party,
    ''' customer party, then an empty Delivery, deductions, totals and lines. Everything is appended
    ''' to _rowFile in this order.
    ''' </summary>
    Public Function MustahsilGetXml() As XmlDonus
        _xmlDonus.EBelgeTipi = BelgeTipi.MustahsilMakbuzu

        Me.AddMustahsilBilgileri() 'ozel 

        Me.MustahsilAddSignature()
        ' A False result from either party returns _xmlDonus without closing CreditNote and
        ' without calling DosyaOlustur.
        If Not Me.AddAccountingSupplierParty() Then Return _xmlDonus
        ' Passes False, so the email check in MustahsilAddAccountingCustomerParty is skipped and
        ' only the tax number is required.
        If Not Me.MustahsilAddAccountingCustomerParty(False) Then Return _xmlDonus
        _rowFile.Add("<cac:Delivery/>")

        MustahsilAddTaxTotal() ' özel
        Me.MustahsilAddLegalMonetaryTotal() ' ozel
        Me.MustahsilAddCreditNoteLine()


        _rowFile.Add("</CreditNote>")
        ' Runs after the closing tag and changes every apostrophe in every line into a double
        ' quote. This covers the attribute delimiters and also any apostrophes inside text values.
        For i As Int32 = 0 To _rowFile.Count - 1
            _rowFile(i) = _rowFile(i).Replace("'", ControlChars.Quote)
        Next
        ' DosyaOlustur gets the finished list, and _xmlDonus is returned to the caller.
        _xmlDonus.DosyaOlustur(_rowFile)
        Return _xmlDonus
    End Function
    ''' <summary>
    ''' Opens the CreditNote with an XML declaration and the root element, which stays open until
    ''' MustahsilGetXml closes it. Customization is TR1.2.1, the profile is EARSIVBELGE and the
    ''' currency is always TRY. The notes come from GetNote, not from IrsaliyeGetNote.
    ''' </summary>
    Private Sub AddMustahsilBilgileri()
        _rowFile.Add("<?xml version='1.0' encoding='UTF-8' standalone='no'?>")
        _rowFile.Add("<CreditNote  xmlns='urn:oasis:names:specification:ubl:schema:xsd:CreditNote-2' xmlns:cac='urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2' xmlns:cbc='urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2' xmlns:ds='http://www.w3.org/2000/09/xmldsig#' xmlns:ext='urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2' xmlns:ns10='urn:oasis:names:specification:ubl:schema:xsd:DespatchAdvice-2' xmlns:ns11='urn:oasis:names:specification:ubl:schema:xsd:ReceiptAdvice-2' xmlns:ns8='urn:oasis:names:specification:ubl:schema:xsd:Invoice-2' xmlns:ns9='urn:oasis:names:specification:ubl:schema:xsd:ApplicationResponse-2' xmlns:xades='http://uri.etsi.org/01903/v1.3.2#' xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance' xsi:schemaLocation='urn:oasis:names:specification:ubl:schema:xsd:CreditNote-2 UBL-CreditNote-2.1.xsd'>")
        If _gonderici.Entegrator.Equals(Entegratorler.Veriban) OrElse _gonderici.Entegrator.Equals(Entegratorler.Eloar) OrElse _gonderici.Entegrator.Equals(Entegratorler.QnbFinansBank) Then
            _rowFile.Add("<ext:UBLExtensions>")
            _rowFile.Add("<ext:UBLExtension>")
            _rowFile.Add("<ext:ExtensionContent/>")
            _rowFile.Add("</ext:UBLExtension>")
            _rowFile.Add("</ext:UBLExtensions>")
        End If
        _rowFile.Add("<cbc:UBLVersionID>2.1</cbc:UBLVersionID>")
        _rowFile.Add("<cbc:CustomizationID>TR1.2.1</cbc:CustomizationID>")
        _rowFile.Add("<cbc:ProfileID>EARSIVBELGE</cbc:ProfileID>")
        Me.GetBelgeNo()
        _rowFile.Add("<cbc:CopyIndicator>false</cbc:CopyIndicator>")
        _rowFile.Add("<cbc:UUID>" & _belge.Uid & "</cbc:UUID>")
        _rowFile.Add("<cbc:IssueDate>" & _belge.GetDateString() & "</cbc:IssueDate>")
        _rowFile.Add("<cbc:IssueTime>" & _belge.GetTimeString() & "</cbc:IssueTime>")
        _rowFile.Add(Me.GetNote())
        _rowFile.Add("<cbc:DocumentCurrencyCode>TRY</cbc:DocumentCurrencyCode>")
        _rowFile.Add("<cbc:LineCountNumeric>" & _belge.Satirlar.Count.ToString() & "</cbc:LineCountNumeric>")

    End Sub
    ''' <summary>
    ''' Adds the sender's stored mustahsil signature lines as they are, in list order, right after
    ''' the header. An empty list adds nothing.
    ''' </summary>
    Private Sub MustahsilAddSignature()
        If _gonderici.Signatures.SignatureMustahsil.Count > 0 Then
            For Each sgn As String In _gonderici.Signatures.SignatureMustahsil
                _rowFile.Add(sgn)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Throws if elekTronik is True and the receiver has no email, and always throws if the tax
    ''' number is empty. Returns False when AddPerson fails; in that case the Party and
    ''' AccountingCustomerParty tags are left open.
    ''' </summary>
    Private Function MustahsilAddAccountingCustomerParty(Optional elekTronik As Boolean = False) As Boolean
        If elekTronik AndAlso _belge.Alici.Email.IsEmpty() Then
            Throw New UtilityException(_belge.Alici.Adi & " Müşterisi için EMAIL bilsisi yok", "Xml.AddAccountingCustomerParty", True)
        End If
        If _belge.Alici.VergiNo.IsEmpty() Then
            Throw New UtilityException(_belge.Alici.Adi & " Müşteri vergi numarası yanlış veya boş", "Xml.AddAccountingCustomerParty", True)
        End If
        _rowFile.Add("<cac:AccountingCustomerParty>")
        _rowFile.Add("<cac:Party>")
        Me.VergiNumarasi()
        Me.FirmaAdi()
        Me.Adres(False)
        Me.VergiDairesi()
        Me.Iletisim()
        If Not Me.AddPerson(_belge.Alici.Adi, _belge.Alici.VergiNo) Then Return False
        _rowFile.Add("</cac:Party>")
        _rowFile.Add("</cac:AccountingCustomerParty>")
        Return True
    End Function
    ''' <summary>
    ''' The total TaxAmount is the sum of the four deductions: stopaj, borsa, bagkur and mera. Each
    ''' one then gets its own subtotal.
    ''' </summary>
    Private Sub MustahsilAddTaxTotal()
        Dim tax As Decimal = _belge.StopajTutar + _belge.BorsaTutar + _belge.BagkurTutar + _belge.MeraTutar
        _rowFile.Add("<cac:TaxTotal>")
        _rowFile.Add("<cbc:TaxAmount currencyID='TRY'>" & Conv.CDec_(tax, 0D) & "</cbc:TaxAmount>")
        MustahsilAddSubTotal("8001", "Borsa Tescil Ücreti", _belge.BorsaOran, _belge.BorsaTutar)
        MustahsilAddSubTotal("0003", "G. V. Stopaj", _belge.StopajOran, _belge.StopajTutar)
        MustahsilAddSubTotal("9040", "MERA FONU", _belge.MeraOran, _belge.MeraTutar)
        MustahsilAddSubTotal("SGK_PRIM", "SGK Prim Kesintisi", _belge.BagkurOran, _belge.BagkurTutar)
        _rowFile.Add("</cac:TaxTotal>")
    End Sub
    ''' <summary>
    ''' Works back to the taxable base as tutar / oran * 100. For example, rate 2 and amount 20 give
    ''' 1000. A rate of 0 or less leaves the base at 0, which also avoids dividing by zero.
    ''' </summary>
    Private Sub MustahsilAddSubTotal(kod As String, ad As String, oran As Decimal, tutar As Decimal)
        Dim taxable As Decimal = 0D
        If oran > 0 Then
            taxable = tutar / oran * 100
        End If
        _rowFile.Add("<cac:TaxSubtotal>")
        _rowFile.Add("<cbc:TaxableAmount currencyID='TRY'>" & Conv.CDec_(taxable, 0D) & "</cbc:TaxableAmount>")
        _rowFile.Add("<cbc:TaxAmount currencyID='TRY'>" & Conv.CDec_(tutar, 0D) & "</cbc:TaxAmount>")
        ' The percent is written as the rate value itself, for example 2 rather than 0.02, which
        ' matches the *100 used above.
        _rowFile.Add("<cbc:Percent>" & Conv.CDec_(oran, 0D) & "</cbc:Percent>")
        _rowFile.Add("<cac:TaxCategory>")
        _rowFile.Add("<cac:TaxScheme>")
        _rowFile.Add("<cbc:Name>" & ad & "</cbc:Name>")
        _rowFile.Add("<cbc:TaxTypeCode>" & kod & "</cbc:TaxTypeCode>")
        _rowFile.Add("</cac:TaxScheme>")
        _rowFile.Add("</cac:TaxCategory>")
        _rowFile.Add("</cac:TaxSubtotal>")
    End Sub
    ''' <summary>
    ''' LineExtensionAmount and TaxInclusiveAmount both use SatirToplam, and TaxExclusiveAmount and
    ''' PayableAmount both use Geneltoplam, each rounded with Yuvarla.
    ''' </summary>
    Private Sub MustahsilAddLegalMonetaryTotal()
        _rowFile.Add("<cac:LegalMonetaryTotal>")
        _rowFile.Add("<cbc:LineExtensionAmount currencyID='TRY'>" & Aritmetik.GetInstance.Yuvarla(_belge.SatirToplam) & "</cbc:LineExtensionAmount>")
        _rowFile.Add("<cbc:TaxExclusiveAmount currencyID='TRY'>" & Aritmetik.GetInstance.Yuvarla(_belge.Geneltoplam) & "</cbc:TaxExclusiveAmount>")
        _rowFile.Add("<cbc:TaxInclusiveAmount currencyID='TRY'>" & Aritmetik.GetInstance.Yuvarla(_belge.SatirToplam) & "</cbc:TaxInclusiveAmount>")
        _rowFile.Add("<cbc:PayableAmount currencyID='TRY'>" & Aritmetik.GetInstance.Yuvarla(_belge.Geneltoplam) & "</cbc:PayableAmount>")
        _rowFile.Add("</cac:LegalMonetaryTotal>")
    End Sub
    ''' <summary>
    ''' Each CreditNoteLine repeats the document-level deduction totals rather than per-row amounts.
    ''' The names and order of the subtotals differ from MustahsilAddTaxTotal. IDs start at 1 and go
    ''' up after each row.
    ''' </summary>
    Private Sub MustahsilAddCreditNoteLine()
        Dim sayi As Int32 = 1
        For Each s In _belge.Satirlar
            _rowFile.Add("<cac:CreditNoteLine>")
            _rowFile.Add("<cbc:ID>" & sayi & "</cbc:ID>")
            ' A space is written after the rounded quantity, before the closing tag.
            _rowFile.Add("<cbc:CreditedQuantity unitCode='" & s.StokBrimListeAd & "'>" & GetInstance().YuvarlaMiktar(Conv.CDec_(s.MiktarFis, 0D)) & " </cbc:CreditedQuantity>")
            _rowFile.Add("<cbc:LineExtensionAmount currencyID='TRY'>" & Conv.CDec_(s.Tutar, 0D) & "</cbc:LineExtensionAmount>")
            _rowFile.Add("<cac:TaxTotal>")
            _rowFile.Add("<cbc:TaxAmount currencyID='TRY'>" & Conv.CDec_(_belge.StopajTutar + _belge.BagkurTutar + _belge.BorsaTutar + _belge.MeraTutar, 0D) & "</cbc:TaxAmount>")
            MustahsilAddSubTotal("0003", "STPJ", _belge.StopajOran, _belge.StopajTutar)
            MustahsilAddSubTotal("SGK_PRIM", "SGK PRİM KESİNTİSİ", _belge.BagkurOran, _belge.BagkurTutar)
            MustahsilAddSubTotal("9040", "MERA FONU", _belge.MeraOran, _belge.MeraTutar)
            MustahsilAddSubTotal("8001", "BORSA TES.ÜC.", _belge.BorsaOran, _belge.BorsaTutar)
            _rowFile.Add("</cac:TaxTotal>")
            _rowFile.Add("<cac:Item>")
            _rowFile.Add("<cbc:Name>" & s.Ad & "</cbc:Name>")
            _rowFile.Add("</cac:Item>")
            _rowFile.Add("<cac:Price>")
            ' The price is rounded with YuvarlaSatir, while LineExtensionAmount is the row Tutar
            ' without that rounding.
            _rowFile.Add("<cbc:PriceAmount currencyID='TRY'>" & Aritmetik.GetInstance().YuvarlaSatir(s.Fiyat) & "</cbc:PriceAmount>")
            _rowFile.Add("</cac:Price>")
            _rowFile.Add("</cac:CreditNoteLine>")
            sayi += 1
        Next
    End Sub
#End Region
#Region "Sgk Fatura For OnlyOgeParty"
    ''' <summary>
    ''' Kira, SgkAlacak, SgkKamuGider and SgkTed610 return the receiver's SGK code; SgkTed791,
    ''' SgkTed793 and SgkDiger return an empty string; any other subtype throws.
    ''' </summary>
    Private Function SgkMukellefKod() As String
        Select Case _belge.FisAltTipi
            Case Enumlar.BelgeAltTipi.Kira, Enumlar.BelgeAltTipi.SgkAlacak, Enumlar.BelgeAltTipi.SgkKamuGider, Enumlar.BelgeAltTipi.SgkTed610
                Return _belge.Alici.SgkMukellefKodu
            Case Enumlar.BelgeAltTipi.SgkTed791, Enumlar.BelgeAltTipi.SgkTed793, Enumlar.BelgeAltTipi.SgkDiger
                Return ""
            Case Else
                Throw New UtilityException("SGK faturaları için belge alt tipi boş geçilemez", "Xml.KdvKotrol", True)
        End Select
    End Function
    ''' <summary>
    ''' Uses the same subtype groups as SgkMukellefKod but returns the receiver's SGK name.
    ''' </summary>
    Private Function SgkMukellefAd() As String
        Select Case _belge.FisAltTipi
            Case Enumlar.BelgeAltTipi.Kira, Enumlar.BelgeAltTipi.SgkAlacak, Enumlar.BelgeAltTipi.SgkKamuGider, Enumlar.BelgeAltTipi.SgkTed610
                Return _belge.Alici.SgkMukellefAdi
            Case Enumlar.BelgeAltTipi.SgkTed791, Enumlar.BelgeAltTipi.SgkTed793, Enumlar.BelgeAltTipi.SgkDiger
                Return ""
            Case Else
                Throw New UtilityException("SGK faturaları için belge alt tipi boş geçilemez", "Xml.KdvKotrol", True)
        End Select
    End Function
    ''' <summary>
    ''' Unlike the code and name helpers, SgkTed791 and SgkTed793 also return the document's
    ''' SgkDosyaNo here. Only SgkDiger returns an empty string, and any other subtype throws.
    ''' </summary>
    Private Function SgkMukellefDosyaNo() As String
        Select Case _belge.FisAltTipi
            Case Enumlar.BelgeAltTipi.Kira, Enumlar.BelgeAltTipi.SgkAlacak, Enumlar.BelgeAltTipi.SgkKamuGider, Enumlar.BelgeAltTipi.SgkTed610, Enumlar.BelgeAltTipi.SgkTed791, Enumlar.BelgeAltTipi.SgkTed793
                Return _belge.SgkDosyaNo
            Case Enumlar.BelgeAltTipi.SgkDiger
                Return ""
            Case Else
                Throw New UtilityException("SGK faturaları için belge alt tipi boş geçilemez", "Xml.KdvKotrol", True)
        End Select
    End Function
#End Region


End Class
