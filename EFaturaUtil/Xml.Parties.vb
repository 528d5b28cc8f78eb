' Builds the party-related parts of a UBL-style XML document as text lines appended to the shared
' _rowFile list. The supplier party comes from _gonderici, the customer and optional payer party
' from _belge.Alici, and order, cash-register receipt and payment elements from _belge. Each
' helper writes its elements in a fixed sequence, so the order in which callers invoke the helpers
' sets the element order in the output. Validation failures raise UtilityException, sometimes
' after opening tags have already been appended. A separate singleton, AdBilgisiYeterlimi, decides
' whether a name string holds at least two usable words.
Imports EFaturaUtil.AltBelgeler
Imports EFaturaUtil.Sheet
Imports Utility
Imports Extensions

Partial Public Class Xml
    Implements IDisposable
#Region "Private Method"

    Private Sub AddDespatchDocumentReferenceOrder(Optional irsaliyeReferanslari As List(Of String) = Nothing)
        ' The first order with a document number becomes the OrderReference. Every later one
        ' is written as an AdditionalDocumentReference. If orders exist but none has a
        ' BelgeNo, nothing is written, including irsaliyeReferanslari.
        If _belge.IrsaliyeSiparis.SiparisList.Count > 0 Then
            ' Only moves from 0 to 1, so it acts as a "first order seen" flag. Example: orders
            ' with BelgeNo "", "A", "B" give an OrderReference for "A" and an
            ' AdditionalDocumentReference for "B", and the empty one is skipped.
            Dim elemanSayisi As Integer = 0
            For Each order As Siparis In _belge.IrsaliyeSiparis.SiparisList
                If order.BelgeNo.NotEmpty Then
                    If elemanSayisi = 0 Then
                        _rowFile.Add("<cac:OrderReference>")
                        _rowFile.Add("<cbc:ID>" & XmlMetin(order.BelgeNo) & "</cbc:ID>")
                        _rowFile.Add("<cbc:IssueDate>" & GetDateString(order.Tarih) & "</cbc:IssueDate>")
                        _rowFile.Add("</cac:OrderReference>")
                        elemanSayisi = elemanSayisi + 1
                        ' irsaliyeReferanslari go straight after the first OrderReference, so
                        ' their lines sit between the order reference and the additional references.
                        If Not IsNothing(irsaliyeReferanslari) Then
                            _rowFile.AddRange(irsaliyeReferanslari)
                        End If
                    Else
                        _rowFile.Add("<cac:AdditionalDocumentReference>")
                        _rowFile.Add("<cbc:ID>" & XmlMetin(order.BelgeNo) & "</cbc:ID>")
                        _rowFile.Add("<cbc:IssueDate>" & GetDateString(order.Tarih) & "</cbc:IssueDate>")
                        _rowFile.Add("</cac:AdditionalDocumentReference>")
                    End If
                End If
            Next
        Else
            ' With no orders at all, irsaliyeReferanslari are written on their own, at the point
            ' where the order reference would have gone.
            If Not IsNothing(irsaliyeReferanslari) AndAlso irsaliyeReferanslari.Count > 0 Then
                _rowFile.AddRange(irsaliyeReferanslari)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the sender's prepared signature lines into _rowFile verbatim, in list order and
    ''' without passing them through XmlMetin.
    ''' </summary>
    Private Sub AddSignature()

        If _gonderici.Signatures.Signature.Count > 0 Then

            For Each s In _gonderici.Signatures.Signature
                _rowFile.Add(s)
            Next


        End If
    End Sub

    ''' <summary>
    ''' Writes the seller party from _gonderici, plus a few identifications taken from the buyer
    ''' record and the document. It either throws or returns True.
    ''' </summary>
    Private Function AddAccountingSupplierParty() As Boolean

        _rowFile.Add("<cac:AccountingSupplierParty>")
        _rowFile.Add("<cac:Party>")
        _rowFile.Add("<cbc:WebsiteURI>" & XmlMetin(_gonderici.Web) & "</cbc:WebsiteURI>")
        _rowFile.Add("<cac:PartyIdentification>")
        _rowFile.Add("<cbc:ID schemeID='TICARETSICILNO'>" & XmlMetin(_gonderici.TicariSicilNo) & "</cbc:ID>")
        _rowFile.Add("</cac:PartyIdentification>")
        ' Placed here so that any SEVKIYATNO identification falls between TICARETSICILNO and
        ' MERSISNO inside the supplier party, even though its condition reads the buyer's
        ' EFaturaTipId.
        SevkiyatNo()

        _rowFile.Add("<cac:PartyIdentification>")
        _rowFile.Add("<cbc:ID schemeID='MERSISNO'>" & XmlMetin(_gonderici.MersisNo) & "</cbc:ID>")
        _rowFile.Add("</cac:PartyIdentification>")

        _rowFile.Add("<cac:PartyIdentification>")
        ' An 11-character number is written as TCKN and any other length as VKN. For example,
        ' "12345678901" gives TCKN and "1234567890" gives VKN.
        If _gonderici.VergiNumarasi.Length = 11 Then
            _rowFile.Add("<cbc:ID schemeID='TCKN'>" & XmlMetin(_gonderici.VergiNumarasi) & "</cbc:ID>")
        Else
            _rowFile.Add("<cbc:ID schemeID='VKN'>" & XmlMetin(_gonderici.VergiNumarasi) & "</cbc:ID>")
        End If

        _rowFile.Add("</cac:PartyIdentification>")

        ' The customer code comes from the buyer record but is written as an identification of the
        ' supplier party.
        If _belge.Alici.MusteriKodumuz.NotEmpty Then
            _rowFile.Add("<cac:PartyIdentification>")
            _rowFile.Add("<cbc:ID schemeID='MUSTERINO'>" & XmlMetin(_belge.Alici.MusteriKodumuz) & "</cbc:ID>")
            _rowFile.Add("</cac:PartyIdentification>")
        End If

        If _gonderici.Tapdk.NotEmpty Then

            _rowFile.Add("<cac:PartyIdentification>")
            _rowFile.Add("<cbc:ID schemeID='TAPDKNO'>" & XmlMetin(_gonderici.Tapdk) & "</cbc:ID>")
            _rowFile.Add("</cac:PartyIdentification>")

        End If
        _rowFile.Add("<cac:PartyName>")
        _rowFile.Add("<cbc:Name>" & XmlMetin(_gonderici.Ad) & "</cbc:Name>")
        _rowFile.Add("</cac:PartyName>")
        _rowFile.Add("<cac:PostalAddress>")
        _rowFile.Add("<cbc:ID/>")
        _rowFile.Add("<cbc:StreetName>" & XmlMetin(_gonderici.Adres) & "</cbc:StreetName>")
        _rowFile.Add("<cbc:BuildingNumber></cbc:BuildingNumber>")
        _rowFile.Add("<cbc:CitySubdivisionName>" & XmlMetin(_gonderici.Ilce) & "</cbc:CitySubdivisionName>")
        _rowFile.Add("<cbc:CityName>" & XmlMetin(_gonderici.Il) & "</cbc:CityName>")
        _rowFile.Add("<cbc:PostalZone>" & XmlMetin(_gonderici.PostaKodu) & "</cbc:PostalZone>")
        ' The supplier's country is a fixed literal, while the customer address in Adres takes the
        ' country from Alici.Ulke.
        _rowFile.Add("<cac:Country><cbc:Name>Türkiye</cbc:Name></cac:Country>")
        _rowFile.Add("</cac:PostalAddress>")
        _rowFile.Add("<cac:PartyTaxScheme>")
        _rowFile.Add("<cac:TaxScheme>")
        _rowFile.Add("<cbc:Name>" & XmlMetin(_gonderici.VergiDairesi) & "</cbc:Name>")
        _rowFile.Add("</cac:TaxScheme>")
        _rowFile.Add("</cac:PartyTaxScheme>")
        _rowFile.Add("<cac:Contact>")

        ' Telephone and fax are left out when IsEmptyPhone reports them empty. ElectronicMail
        ' below is always written, even when empty.
        If Not _gonderici.Telefon.IsEmptyPhone Then
            _rowFile.Add("<cbc:Telephone>" & XmlMetin(_gonderici.Telefon) & "</cbc:Telephone>")

        End If
        If Not _gonderici.Fax.IsEmptyPhone Then
            _rowFile.Add("<cbc:Telefax>" & XmlMetin(_gonderici.Fax) & "</cbc:Telefax>")
        End If
        _rowFile.Add("<cbc:ElectronicMail>" & XmlMetin(_gonderici.Email) & "</cbc:ElectronicMail>")
        _rowFile.Add("</cac:Contact>")
        ' A supplier with an 11-character number must carry a Person element. Missing first or
        ' last name throws after Contact has been closed, leaving Party and
        ' AccountingSupplierParty open in _rowFile.
        If _gonderici.VergiNumarasi.Length = 11 Then
            If _gonderici.KisiAd.NotEmpty AndAlso _gonderici.KisiSoyad.NotEmpty Then
                AddAccoutingPerson(_gonderici.KisiAd, _gonderici.KisiSoyad)
            Else
                Throw New UtilityException("Firmabilgilerinde  Ad soyad alanı dolu olmalıdır", "Xml.AddAccountingSupplierParty", True)
            End If

        End If

        _rowFile.Add("</cac:Party>")
        _rowFile.Add("</cac:AccountingSupplierParty>")

        Return True
    End Function

    ''' <summary>
    ''' Shared by the supplier path and AddPerson. The caller must already have opened a Party
    ''' element.
    ''' </summary>
    Private Sub AddAccoutingPerson(kisiAdi As String, kisiSoyaAdi As String)
        _rowFile.Add("<cac:Person>")
        _rowFile.Add("<cbc:FirstName>" & XmlMetin(kisiAdi) & "</cbc:FirstName>")
        _rowFile.Add("<cbc:FamilyName>" & XmlMetin(kisiSoyaAdi) & "</cbc:FamilyName>")
        _rowFile.Add("</cac:Person>")

    End Sub

    ''' <summary>
    ''' SecurityElement.Escape replaces &lt;, &gt;, &amp;, " and ' with entity references. For
    ''' example, "A&amp;B" becomes "A&amp;amp;B".
    ''' </summary>
    Private Shared Function XmlMetin(value As String) As String
        Return System.Security.SecurityElement.Escape(value)
    End Function

    ''' <summary>
    ''' Both checks run before anything is appended. Email is required only when elekTronik is set,
    ''' and a tax number is always required. When internetSatis is set, the result of
    ''' GetArsivInternetOdeme becomes the return value.
    ''' </summary>
    Private Function AddAccountingCustomerParty(Optional elekTronik As Boolean = False, Optional internetSatis As Boolean = False) As Boolean

        If elekTronik AndAlso _belge.Alici.Email.IsEmpty Then
            Throw New UtilityException(_belge.Alici.Adi + " Müşterisi için EMAIL bilsisi yok", "Xml.AddAccountingCustomerParty", True)
        End If


        If _belge.Alici.VergiNo.IsEmpty Then
            Throw New UtilityException(_belge.Alici.Adi + " Müşteri vergi numarası yanlış veya boş", "Xml.AddAccountingCustomerParty", True)
        End If

        _rowFile.Add("<cac:AccountingCustomerParty>")
        _rowFile.Add("<cac:Party>")

        ' The call order fixes the element order: WebsiteURI, tax identification, TAPDK, trade
        ' registry, MERSIS, dealer and branch numbers, name, address, tax scheme, contact, then
        ' person.
        WebSiteUri()
        VergiNumarasi()
        Tapdk()
        TicaretSicil()
        MersisNo()
        ' Also calls subeNo, so any SUBENO identification follows BAYINO.
        bayiNo()
        FirmaAdi()
        Adres()
        VergiDairesi()
        Iletisim()
        If Not AddPerson(_belge.Alici.Adi, _belge.Alici.VergiNo) Then
            Return False
        End If

        _rowFile.Add("</cac:Party>")
        _rowFile.Add("</cac:AccountingCustomerParty>")
        ' Written after AccountingCustomerParty closes, so BuyerCustomerParty is a sibling of it
        ' rather than nested inside it.
        KamuBuyerCustomerPartyMaliye()
        If internetSatis Then
            Return GetArsivInternetOdeme(internetSatis)
        End If
        Return True
    End Function

    Private Sub MersisNo()
        If Not _belge.Alici.MersisNo.ExEmpty Then

            _rowFile.Add("<cac:PartyIdentification>")
            _rowFile.Add("<cbc:ID schemeID='MERSISNO'>" & XmlMetin(_belge.Alici.MersisNo) & "</cbc:ID>")
            _rowFile.Add("</cac:PartyIdentification>")
        End If
    End Sub

    Private Sub bayiNo()
        If Not _belge.Alici.BayiNo.ExEmpty Then

            _rowFile.Add("<cac:PartyIdentification>")
            _rowFile.Add("<cbc:ID schemeID='BAYINO'>" & XmlMetin(_belge.Alici.BayiNo) & "</cbc:ID>")
            _rowFile.Add("</cac:PartyIdentification>")
        End If
        subeNo()
    End Sub

    Private Sub subeNo()
        If Not _belge.Alici.SubeNo.ExEmpty Then

            _rowFile.Add("<cac:PartyIdentification>")
            _rowFile.Add("<cbc:ID schemeID='SUBENO'>" & XmlMetin(_belge.Alici.SubeNo) & "</cbc:ID>")
            _rowFile.Add("</cac:PartyIdentification>")
        End If
    End Sub
    ''' <summary>
    ''' Throws when the payment code is empty or the text "0". Codes "1" and "97" also require an
    ''' explanation, which is then written as InstructionNote. For example, "97" with a note gives
    ''' code, due date and note, while "48" gives only code and due date.
    ''' </summary>
    Private Function GetArsivInternetOdeme(internetSatis As Boolean) As Boolean
        If internetSatis Then
            If _belge.InternetOdemeSekli.IsEmpty OrElse _belge.InternetOdemeSekli = 0.ToString Then

                Throw New UtilityException(_belge.Alici.Adi + " Müşterisi için INTERNET ÖDEME ŞEKLİ  boş geçilemez", "Xml.GetArsivInternetOdeme", True)
            End If

            If _belge.InternetOdemeSekli = "1" OrElse _belge.InternetOdemeSekli = "97" Then
                If _belge.InternetOdemeAciklamasi.IsEmpty Then
                    Throw New UtilityException(_belge.Alici.Adi + " Müşterisi için INTERNET ÖDEME ŞEKLİ  " + _belge.InternetOdemeSekli + " ise AÇIKLMA boş geçilemez", "Xml.GetArsivInternetOdeme", True)

                End If
            End If

            _rowFile.Add("<cac:PaymentMeans>")
            _rowFile.Add("<cbc:PaymentMeansCode>" + XmlMetin(_belge.InternetOdemeSekli) + "</cbc:PaymentMeansCode>")
            _rowFile.Add("<cbc:PaymentDueDate>" + _belge.GetDateOdemeString + "</cbc:PaymentDueDate>")
            If _belge.InternetOdemeSekli = "1" Or _belge.InternetOdemeSekli = "97" Then
                _rowFile.Add("<cbc:InstructionNote>" + XmlMetin(_belge.InternetOdemeAciklamasi) + "</cbc:InstructionNote>")
            End If
            _rowFile.Add("</cac:PaymentMeans>")
        End If
        Return True
    End Function

    ''' <summary>
    ''' Applies only to non-internet sales, since GetArsivInternetOdeme covers internet sales. It is
    ''' written when IBAN and IBAN note are both set, or when the due-date flag is on. For example,
    ''' an IBAN without a note and the flag off writes nothing.
    ''' </summary>
    Private Sub AddPaymentMeans(internetSatis As Boolean)
        If Not internetSatis Then
            If (_gonderici.Iban.NotEmpty AndAlso _gonderici.IbanAciklama.NotEmpty) OrElse _gonderici.VadeTarihiGonderilir Then
                _rowFile.Add("<cac:PaymentMeans>")

                ' The means code is always the literal 1 here, unlike the internet path, which
                ' writes the document's own code.
                _rowFile.Add("<cbc:PaymentMeansCode>1</cbc:PaymentMeansCode>")
                If _gonderici.VadeTarihiGonderilir Then
                    _rowFile.Add(("<cbc:PaymentDueDate>" & _belge.GetVadeDateString) + "</cbc:PaymentDueDate>")
                End If

                ' The account block can appear without PaymentDueDate, and the due date can appear
                ' without an account, depending on which half of the outer condition held.
                If _gonderici.Iban.NotEmpty Then
                    _rowFile.Add("<cac:PayeeFinancialAccount>")
                    _rowFile.Add("<cbc:ID>" & XmlMetin(_gonderici.Iban) & "</cbc:ID>")
                    If _gonderici.IbanParaBirimi.NotEmpty Then
                        _rowFile.Add(("<cbc:CurrencyCode>" & XmlMetin(_gonderici.IbanParaBirimi)) + "</cbc:CurrencyCode>")

                    Else
                        ' When no account currency is set, TRY is written.
                        _rowFile.Add("<cbc:CurrencyCode>TRY</cbc:CurrencyCode>")
                    End If

                    ' Can be false here only when the block was opened by the due-date flag.
                    If _gonderici.IbanAciklama.NotEmpty Then
                        _rowFile.Add(("<cbc:PaymentNote>" & XmlMetin(_gonderici.IbanAciklama)) + "</cbc:PaymentNote>")
                    End If
                    _rowFile.Add("</cac:PayeeFinancialAccount>")

                End If
                _rowFile.Add("</cac:PaymentMeans>")
            End If
        End If
    End Sub

    Private Sub TicaretSicil()
        If Not _belge.Alici.TicariSicilNo.ExEmpty Then

            _rowFile.Add("<cac:PartyIdentification>")
            _rowFile.Add("<cbc:ID schemeID='TICARETSICILNO'>" & XmlMetin(_belge.Alici.TicariSicilNo) & "</cbc:ID>")
            _rowFile.Add("</cac:PartyIdentification>")
        End If
    End Sub

    Private Sub Tapdk()
        If _belge.Alici.Tapdk.NotEmpty Then
            _rowFile.Add("<cac:PartyIdentification>")
            _rowFile.Add("<cbc:ID schemeID='TAPDKNO'>" & XmlMetin(_belge.Alici.Tapdk) & "</cbc:ID>")
            _rowFile.Add("</cac:PartyIdentification>")
        End If

    End Sub

    ''' <summary>
    ''' Writes at most one Telephone. The landline wins, and the mobile is used only when the
    ''' landline is empty and the sender's CepTelefonuGider flag is set.
    ''' </summary>
    Private Sub Iletisim()
        _rowFile.Add("<cac:Contact>")
        If Not _belge.Alici.Telefon.IsEmptyPhone Then
            _rowFile.Add("<cbc:Telephone>" & XmlMetin(_belge.Alici.Telefon) & "</cbc:Telephone>")

        ElseIf _gonderici.CepTelefonuGider AndAlso Not _belge.Alici.TelefonCep.IsEmptyPhone Then
            _rowFile.Add("<cbc:Telephone>" & XmlMetin(_belge.Alici.TelefonCep) & "</cbc:Telephone>")
        End If

        If Not _belge.Alici.Fax.IsEmptyPhone Then
            _rowFile.Add("<cbc:Telefax>" & XmlMetin(_belge.Alici.Fax) & "</cbc:Telefax>")
        End If
        _rowFile.Add("<cbc:ElectronicMail>" & XmlMetin(_belge.Alici.Email) & "</cbc:ElectronicMail>")
        _rowFile.Add("</cac:Contact>")

    End Sub

    ''' <summary>
    ''' Applies only to buyers whose EFaturaTipId is Tedarikci and only when a shipment number
    ''' exists. Any length other than exactly 10 throws.
    ''' </summary>
    Private Sub SevkiyatNo()
        If _belge.Alici.EFaturaTipId = Enumlar.BelgeGonderimSekli.Tedarikci AndAlso Not _belge.SevkiyatNo.ExEmpty Then

            If _belge.SevkiyatNo.Length = 10 Then
                _rowFile.Add("<cac:PartyIdentification>")
                _rowFile.Add("<cbc:ID schemeID='SEVKIYATNO'>" & XmlMetin(_belge.SevkiyatNo) & "</cbc:ID>")
                _rowFile.Add("</cac:PartyIdentification>")

            Else
                Throw New UtilityException("Sevkiyat numarası 10 karakter olmalıdır", "Xml.SevkiyatNo", True)
            End If
        End If
    End Sub

    Private Sub VergiDairesi()
        _rowFile.Add("<cac:PartyTaxScheme>")
        _rowFile.Add("<cac:TaxScheme>")
        _rowFile.Add("<cbc:Name>" & XmlMetin(_belge.Alici.VergiDairesi) & "</cbc:Name>")
        _rowFile.Add("</cac:TaxScheme>")
        _rowFile.Add("</cac:PartyTaxScheme>")
    End Sub

    ''' <summary>
    ''' Only the isIrsaliye path rejects an empty postal code. It throws after PostalAddress and the
    ''' street and city lines are already in _rowFile. AddAccountingCustomerParty calls it without
    ''' the flag.
    ''' </summary>
    Private Sub Adres(Optional isIrsaliye As Boolean = False)
        _rowFile.Add("<cac:PostalAddress>")
        _rowFile.Add("<cbc:ID/>")
        _rowFile.Add("<cbc:StreetName>" & XmlMetin(_belge.Alici.Adress) & "</cbc:StreetName>")
        _rowFile.Add("<cbc:BuildingNumber></cbc:BuildingNumber>")
        _rowFile.Add("<cbc:CitySubdivisionName>" & XmlMetin(_belge.Alici.Ilce) & "</cbc:CitySubdivisionName>")
        _rowFile.Add("<cbc:CityName>" & XmlMetin(_belge.Alici.Il) & "</cbc:CityName>")
        If isIrsaliye AndAlso _belge.Alici.PostaKodu.IsEmpty Then
            Throw New UtilityException("Posta kodu alani bos olamaz", "Xml.Adres", True)
        End If
        _rowFile.Add("<cbc:PostalZone>" & XmlMetin(_belge.Alici.PostaKodu) & "</cbc:PostalZone>")
        _rowFile.Add("<cac:Country>")
        _rowFile.Add("<cbc:Name>" & XmlMetin(_belge.Alici.Ulke) & "</cbc:Name>")
        _rowFile.Add("</cac:Country>")
        _rowFile.Add("</cac:PostalAddress>")
    End Sub

    Private Sub FirmaAdi()
        ' PartyName is written only for 10-character numbers. 11-character numbers get a Person
        ' element from AddPerson instead, and other lengths get neither.
        If _belge.Alici.VergiNo.Length = 10 Then

            _rowFile.Add("<cac:PartyName>")
            _rowFile.Add("<cbc:Name>" & XmlMetin(_belge.Alici.Adi) & "</cbc:Name>")
            _rowFile.Add("</cac:PartyName>")
        End If
    End Sub

    ''' <summary>
    ''' Uses the same length rule as the supplier: 11 characters give TCKN, anything else gives VKN.
    ''' </summary>
    Private Sub VergiNumarasi()
        _rowFile.Add("<cac:PartyIdentification>")
        If _belge.Alici.VergiNo.Length = 11 Then
            _rowFile.Add("<cbc:ID schemeID='TCKN'>" & XmlMetin(_belge.Alici.VergiNo) & "</cbc:ID>")
        Else
            _rowFile.Add("<cbc:ID schemeID='VKN'>" & XmlMetin(_belge.Alici.VergiNo) & "</cbc:ID>")
        End If

        _rowFile.Add("</cac:PartyIdentification>")
    End Sub

    Private Sub WebSiteUri()
        If Not _belge.Alici.WebAddress.ExEmpty Then
            _rowFile.Add("<cbc:WebsiteURI>" & XmlMetin(_belge.Alici.WebAddress) & "</cbc:WebsiteURI>")
        End If
    End Sub

    Private Sub AddPaymentTerms()

    End Sub

    ''' <summary>
    ''' Only 11-character numbers get a Person element. The full name is split by
    ''' Util.ParseFullName, and the call throws when that result is invalid or when
    ''' Util.TumHarflerAyni holds for either part. Other lengths write nothing and return True.
    ''' </summary>
    Private Function AddPerson(adi As String, vergiNo As String) As Boolean

        If vergiNo.Length = 11 Then
            Dim nameInfo = Util.ParseFullName(adi)
            If Not nameInfo.IsValid Then
                Throw New UtilityException(adi + " Müşterisi İSİM bilgisi yetersiz", "Xml.AddPerson", True)
            End If

            If Util.TumHarflerAyni(nameInfo.FirstName) OrElse Util.TumHarflerAyni(nameInfo.LastName) Then
                Throw New UtilityException(adi + " Müşterisi İSİM bilgisi geçersiz (Tüm harfler aynı)", "Xml.AddPerson", True)
            End If

            AddAccoutingPerson(nameInfo.FirstName, nameInfo.LastName)


        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs only when the document is marked as a cash-register receipt. FisNo becomes the ID, ZNo
    ''' the attachment URI and SeriNo the issuer EndpointID, while the document's date and time give
    ''' the validity start. The issuer's identification and address elements are written empty.
    ''' </summary>
    Private Sub BillingReferenceKasaFisi(belgeTipi As String)
        If _belge.OkcBilgisi.KasaFisimi Then
            _rowFile.Add("<cac:BillingReference>")
            _rowFile.Add("<cac:AdditionalDocumentReference>")
            _rowFile.Add("<cbc:ID>" & _belge.OkcBilgisi.FisNo & "</cbc:ID>")
            _rowFile.Add("<cbc:IssueDate>" & _belge.GetDateString & "</cbc:IssueDate>")
            _rowFile.Add("<cbc:DocumentTypeCode>OKCBF</cbc:DocumentTypeCode>")
            _rowFile.Add("<cbc:DocumentType>OKCBilgiFisi</cbc:DocumentType>")
            _rowFile.Add("<cbc:DocumentDescription>" & XmlMetin(belgeTipi) & "</cbc:DocumentDescription>")
            _rowFile.Add("<cac:Attachment>")
            _rowFile.Add("<cac:ExternalReference>")
            _rowFile.Add("<cbc:URI>" & _belge.OkcBilgisi.ZNo & "</cbc:URI>")
            _rowFile.Add("</cac:ExternalReference>")
            _rowFile.Add("</cac:Attachment>")
            _rowFile.Add("<cac:ValidityPeriod>")
            _rowFile.Add("<cbc:StartDate>" & _belge.GetDateString & "</cbc:StartDate>")
            _rowFile.Add("<cbc:StartTime>" & _belge.GetTimeString & "</cbc:StartTime>")
            _rowFile.Add("</cac:ValidityPeriod>")
            _rowFile.Add("<cac:IssuerParty>")
            _rowFile.Add("<cbc:EndpointID>" & _belge.OkcBilgisi.SeriNo & "</cbc:EndpointID>")
            _rowFile.Add("<cac:PartyIdentification>")
            _rowFile.Add("<cbc:ID/>")
            _rowFile.Add("</cac:PartyIdentification>")
            _rowFile.Add("<cac:PostalAddress>")
            _rowFile.Add("<cbc:CitySubdivisionName/>")
            _rowFile.Add("<cbc:CityName/>")
            _rowFile.Add("<cac:Country>")
            _rowFile.Add("<cbc:Name/>")
            _rowFile.Add("</cac:Country>")
            _rowFile.Add("</cac:PostalAddress>")
            _rowFile.Add("</cac:IssuerParty>")
            _rowFile.Add("</cac:AdditionalDocumentReference>")
            _rowFile.Add("</cac:BillingReference>")
        End If
    End Sub

    ''' <summary>
    ''' Written only when both the payer's number and the institution name are present. The address
    ''' uses the payer's district and city but the buyer's country, and the tax scheme name and
    ''' telephone are left empty.
    ''' </summary>
    Public Sub KamuBuyerCustomerPartyMaliye()
        If _belge.Alici.OdemeyiYapacakVkn.NotEmpty AndAlso _belge.Alici.OdemeyYapacaKurum.NotEmpty Then
            _rowFile.Add("<cac:BuyerCustomerParty>")
            _rowFile.Add("<cac:Party>")
            _rowFile.Add("<cac:PartyIdentification>")
            ' The scheme is chosen from the length of the payer's number, the ID written here.
            If _belge.Alici.OdemeyiYapacakVkn.Length = 11 Then
                _rowFile.Add("<cbc:ID schemeID='TCKN'>" + XmlMetin(_belge.Alici.OdemeyiYapacakVkn) + "</cbc:ID>")
            Else
                _rowFile.Add("<cbc:ID schemeID='VKN'>" + XmlMetin(_belge.Alici.OdemeyiYapacakVkn) + "</cbc:ID>")
            End If
            _rowFile.Add("</cac:PartyIdentification>")

            _rowFile.Add("<cac:PartyName>")
            _rowFile.Add("<cbc:Name>" + XmlMetin(_belge.Alici.OdemeyYapacaKurum) + "</cbc:Name>")
            _rowFile.Add("</cac:PartyName>")
            _rowFile.Add("<cac:PostalAddress>")
            _rowFile.Add("<cbc:ID/>")
            _rowFile.Add("<cbc:CitySubdivisionName>" & XmlMetin(_belge.Alici.OdemeyiYapacakKurumIlce) + "</cbc:CitySubdivisionName>")
            _rowFile.Add("<cbc:CityName>" + XmlMetin(_belge.Alici.OdemeyYapacaKurumIl) + "</cbc:CityName>")
            _rowFile.Add("<cac:Country>")
            _rowFile.Add("<cbc:Name>" + XmlMetin(_belge.Alici.Ulke) + "</cbc:Name>")
            _rowFile.Add("</cac:Country>")
            _rowFile.Add("</cac:PostalAddress>")
            _rowFile.Add("<cac:PartyTaxScheme>")
            _rowFile.Add("<cac:TaxScheme>")
            _rowFile.Add("<cbc:Name></cbc:Name>")
            _rowFile.Add("</cac:TaxScheme>")
            _rowFile.Add("</cac:PartyTaxScheme>")
            _rowFile.Add("<cac:Contact>")
            _rowFile.Add("<cbc:Telephone/>")
            _rowFile.Add("</cac:Contact>")
            _rowFile.Add("</cac:Party>")
            _rowFile.Add("</cac:BuyerCustomerParty>")
        End If
    End Sub

    ''' <summary>
    ''' Follows the standard dispose pattern, which is why finalization is suppressed after
    ''' Dispose(True).
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)


    End Sub
    ''' <summary>
    ''' Only sets _disposed, so a second call finds the flag set and does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _disposed Then

            _disposed = True
        End If
    End Sub

#End Region
End Class

''' <summary>
''' Lazily created singleton that judges whether a name string has at least two words that are not
''' made of a single repeated character.
''' </summary>
Public Class AdBilgisiYeterlimi

    Private Shared _instance As AdBilgisiYeterlimi
    Private Shared ReadOnly [Lock] As New Object

    Public Shared ReadOnly Property GetInstance() As AdBilgisiYeterlimi
        Get
            ' The lock is taken on every access, so concurrent first calls create only one
            ' instance.
            SyncLock [Lock]
                If IsNothing(_instance) Then _instance = New AdBilgisiYeterlimi()
            End SyncLock
            Return _instance
        End Get
    End Property

    ''' <summary>
    ''' The private constructor means GetInstance is the only way to obtain an instance.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Punctuation becomes spaces, the text is split on single spaces, and words that are not all
    ''' one repeated character are counted; two or more are needed. Examples: "Ali Veli" gives 2 and
    ''' True, while "A Veli" gives 1 and False.
    ''' </summary>
    Public Function Dogrumu(value As String) As Boolean
        value = AdTemizele(value)
        If value.IsEmpty Then
            Return False
        End If
        ' Double spaces produce empty entries. These count as all-equal because of the length
        ' check, so they never raise the count. For example, "Ali  Veli" still gives 2.
        Dim kelimeler = Split(value, " ")
        If kelimeler.Length <= 1 Then
            Return False
        End If
        Dim sayisi As Integer
        sayisi += kelimeler.Count(Function(s) Not AdTumHarflerEsit(s))
        If sayisi <= 1 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Words shorter than two characters count as all-equal. deger keeps the first character, and
    ''' any later different character returns False. Examples: "aaa" gives True, "aab" gives False,
    ''' and "Aa" gives False because the comparison is case-sensitive.
    ''' </summary>
    Private Function AdTumHarflerEsit(value As String) As Boolean
        value = value.Trim()
        If value.Length < 2 Then
            Return True
        End If

        Dim deger As String = String.Empty

        For Each c As String In value.ToArray
            If deger.NotEmpty And Not c.Equals(deger) Then
                Return False
            Else : deger = c
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Each listed symbol and CRLF becomes a space, so it acts as a word separator in Dogrumu. For
    ''' example, "Ali-Veli" becomes "Ali Veli", which is two words.
    ''' </summary>
    Private Function AdTemizele(ad As String) As String

        ad = Replace(ad, "'", " ")
        ad = Replace(ad, "<", " ")
        ad = Replace(ad, "é", " ")
        ad = Replace(ad, "!", " ")
        ad = Replace(ad, ">", " ")
        ad = Replace(ad, "£", " ")
        ad = Replace(ad, "^", " ")
        ad = Replace(ad, "#", " ")
        ad = Replace(ad, "+", " ")
        ad = Replace(ad, "$", " ")

        ad = Replace(ad, "%", " ")
        ad = Replace(ad, "½", " ")
        ad = Replace(ad, "&", " ")
        ad = Replace(ad, "/", " ")
        ad = Replace(ad, "{", " ")
        ad = Replace(ad, "(", " ")
        ad = Replace(ad, "[", " ")
        ad = Replace(ad, ")", " ")
        ad = Replace(ad, ")", " ")
        ad = Replace(ad, "=", " ")
        ad = Replace(ad, "}", " ")
        ad = Replace(ad, "?", " ")
        ad = Replace(ad, "\", " ")
        ad = Replace(ad, "|", " ")
        ad = Replace(ad, "-", " ")
        ad = Replace(ad, "&", " ")
        ad = Replace(ad, vbCrLf, " ")

        Return ad

    End Function

End Class
