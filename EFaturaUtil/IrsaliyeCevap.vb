' Reads a UBL despatch advice XML file into flat fields and line objects, then builds a
' receipt-advice XML answer from a caller's per-line response. The constructor loads the file and
' calls XmlParse, which fills Ettn, BelgeNo, FisBilgi, the two parties and Satirlar, so GetXml
' needs an instance whose file was found and parsed. GetXml first checks the response against
' Satirlar with CevapKontrol. Only when that returns "OK" does it call the Add* builders, which
' all append to one XmlDocument under a Receipts/ReceiptAdvice root. The parsed parties, FisBilgi
' and despatch lines are the state that parsing and building share.
Imports System.Xml
Imports Utility.Sabitler
Public Class IrsaliyeCevap

    ''' <summary>
    ''' Ettn and BelgeNo come from the root's UBL UUID and ID children, and VergiNo comes from the
    ''' supplier party's identification ID.
    ''' </summary>
    Public Ettn As String
    Public BelgeNo As String
    Public VergiNo As String
    ''' <summary>
    ''' Stays Nothing until XmlParse finds at least one DespatchLine; CevapKontrol and
    ''' AddReceiptLines look despatch lines up in it by Id.
    ''' </summary>
    Public Satirlar As List(Of EslestirmeSatir)
    Public ErrorMessage As String
    ''' <summary>
    ''' True by default and set to False only when the constructor cannot find the file; XML load or
    ''' parse failures are thrown, not recorded here.
    ''' </summary>
    Public IsParse As Boolean = True
    Public Alici As New XmlCariInfo
    Public Gonderen As New XmlCariInfo
    Public FisBilgi As New XmlFisInfo


    ''' <summary>
    ''' Both remain Nothing when the file is missing, because the constructor returns before
    ''' assigning them.
    ''' </summary>
    Private ReadOnly _xml As XmlDocument
    Private ReadOnly _irsaliyeDosyasi As String

    ''' <summary>
    ''' A missing file is reported through ErrorMessage and IsParse rather than by an exception, and
    ''' no parsing happens, so IsParse must be checked before the parsed fields are used.
    ''' </summary>
    Public Sub New(fileName As String)
        If IO.File.Exists(fileName) = False Then
            ErrorMessage = "File not found  " & fileName
            IsParse = False
            Return
        End If
        _xml = New XmlDocument()
        _irsaliyeDosyasi = fileName
        ' Load throws on unreadable or malformed XML, so a bad file surfaces as an exception from
        ' New.
        _xml.Load(_irsaliyeDosyasi)
        XmlParse()
    End Sub

    Private Sub XmlParse()
        ' Every prefix used in the XPath queries below has to be registered here; cac and cbc
        ' carry all the lookups, and q1 maps the DespatchAdvice-2 document namespace.
        Dim nms As New XmlNamespaceManager(_xml.NameTable)
        nms.AddNamespace("q1", "urn:oasis:names:specification:ubl:schema:xsd:DespatchAdvice-2")
        nms.AddNamespace("ds", "http://www.w3.org/2000/09/xmldsig#")
        nms.AddNamespace("qdt", "urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")
        nms.AddNamespace("cctc", "urn:un:unece:uncefact:documentation:2")
        nms.AddNamespace("ubltr", "urn:oasis:names:specification:ubl:schema:xsd:TurkishCustomizationExtensionComponents")
        nms.AddNamespace("xsi", "http://www.w3.org/2001/XMLSchema-instance")
        nms.AddNamespace("udt", "urn:un:unece:uncefact:data:specification:UnqualifiedDataTypesSchemaModule:2")
        nms.AddNamespace("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
        nms.AddNamespace("ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
        nms.AddNamespace("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")

        Ettn = _xml.SelectSingleNode("*/cbc:UUID", nms).InnerText
        BelgeNo = _xml.SelectSingleNode("*/cbc:ID", nms).InnerText

        VergiNo = _xml.SelectSingleNode("*/cac:DespatchSupplierParty/cac:Party/cac:PartyIdentification/cbc:ID", nms).InnerText
        FisBilgi.Belgeno = BelgeNo
        FisBilgi.Saat = _xml.SelectSingleNode("*/cbc:IssueTime", nms).InnerText
        ' LineCountNumeric is the line count declared in the document, not a count of DespatchLine
        ' nodes; AddReceiptInfo writes it back unchanged.
        FisBilgi.SatirSayisi = Conv.CInt_(_xml.SelectSingleNode("*/cbc:LineCountNumeric", nms).InnerText, 0)
        FisBilgi.Senaryo = _xml.SelectSingleNode("*/cbc:ProfileID", nms).InnerText
        ' CDate parses with the current culture; AddDespatchDocumentReference later writes Tarih
        ' back as yyyy-MM-dd.
        FisBilgi.Tarih = CDate(_xml.SelectSingleNode("*/cbc:IssueDate", nms).InnerText)
        FisBilgi.Tipkodu = _xml.SelectSingleNode("*/cbc:DespatchAdviceTypeCode", nms).InnerText
        FisBilgi.Uuid = Ettn
        Dim cari = _xml.SelectSingleNode("*/cac:DespatchSupplierParty/cac:Party", nms)
        ' When the supplier party is absent, every field of Gonderen stays Nothing. Inside the
        ' party, name, tax office, ID, country, city and district are required and throw if
        ' missing, while street, building and website fall back to an empty string.
        If IsNothing(cari) = False Then
            Gonderen.Ad = cari.SelectSingleNode("cac:PartyName/cbc:Name", nms).InnerText
            Gonderen.VergiDaire = cari.SelectSingleNode("cac:PartyTaxScheme/cac:TaxScheme/cbc:Name", nms).InnerText
            Gonderen.VergiNo = cari.SelectSingleNode("cac:PartyIdentification/cbc:ID", nms).InnerText
            Gonderen.Ulke = cari.SelectSingleNode("cac:PostalAddress/cac:Country/cbc:Name", nms).InnerText
            Gonderen.Il = cari.SelectSingleNode("cac:PostalAddress/cbc:CityName", nms).InnerText
            Gonderen.Ilce = cari.SelectSingleNode("cac:PostalAddress/cbc:CitySubdivisionName", nms).InnerText
            Gonderen.SokakAdi = If(IsNothing(cari.SelectSingleNode("cac:PostalAddress/cbc:StreetName", nms)), "", cari.SelectSingleNode("cac:PostalAddress/cbc:StreetName", nms).InnerText)
            Gonderen.BinaAdi = If(IsNothing(cari.SelectSingleNode("cac:PostalAddress/cbc:BuildingName", nms)), "", cari.SelectSingleNode("cac:PostalAddress/cbc:BuildingName", nms).InnerText)
            Gonderen.WebUrl = If(IsNothing(cari.SelectSingleNode("cbc:WebsiteURI", nms)), "", cari.SelectSingleNode("cbc:WebsiteURI", nms).InnerText)
        End If


        ' Uses the same mapping as the supplier block, but fills Alici from the delivery customer
        ' party.
        Dim dcari = _xml.SelectSingleNode("*/cac:DeliveryCustomerParty/cac:Party", nms)
        If IsNothing(dcari) = False Then
            Alici.Ad = dcari.SelectSingleNode("cac:PartyName/cbc:Name", nms).InnerText
            Alici.VergiDaire = dcari.SelectSingleNode("cac:PartyTaxScheme/cac:TaxScheme/cbc:Name", nms).InnerText
            Alici.VergiNo = dcari.SelectSingleNode("cac:PartyIdentification/cbc:ID", nms).InnerText
            Alici.Ulke = dcari.SelectSingleNode("cac:PostalAddress/cac:Country/cbc:Name", nms).InnerText
            Alici.Il = dcari.SelectSingleNode("cac:PostalAddress/cbc:CityName", nms).InnerText
            Alici.Ilce = dcari.SelectSingleNode("cac:PostalAddress/cbc:CitySubdivisionName", nms).InnerText
            Alici.SokakAdi = If(IsNothing(dcari.SelectSingleNode("cac:PostalAddress/cbc:StreetName", nms)), "", dcari.SelectSingleNode("cac:PostalAddress/cbc:StreetName", nms).InnerText)
            Alici.BinaAdi = If(IsNothing(dcari.SelectSingleNode("cac:PostalAddress/cbc:BuildingName", nms)), "", dcari.SelectSingleNode("cac:PostalAddress/cbc:BuildingName", nms).InnerText)
            Alici.WebUrl = If(IsNothing(dcari.SelectSingleNode("cbc:WebsiteURI", nms)), "", dcari.SelectSingleNode("cbc:WebsiteURI", nms).InnerText)
        End If


        ' Lines are collected in document order. Each one needs an ID, a DeliveredQuantity with a
        ' unitCode attribute, and Item/Name.
        Dim satirlarL = _xml.SelectNodes("*/cac:DespatchLine", nms)
        If satirlarL.Count > 0 Then
            If IsNothing(Satirlar) Then Satirlar = New List(Of EslestirmeSatir)()
            For Each elm As XmlNode In satirlarL
                Dim nSatir = New EslestirmeSatir()
                nSatir.Id = elm.SelectSingleNode("cbc:ID", nms).InnerText
                nSatir.BirimAd = elm.SelectSingleNode("cbc:DeliveredQuantity", nms).Attributes("unitCode").Value
                ' Parsed with the invariant culture, so "12.50" gives 12.5 whatever the machine's
                ' decimal separator is.
                nSatir.Miktar = Decimal.Parse(elm.SelectSingleNode("cbc:DeliveredQuantity", nms).InnerText, Globalization.CultureInfo.InvariantCulture)
                Dim eItem = elm.SelectSingleNode("cac:Item", nms)
                nSatir.Ad = eItem.SelectSingleNode("cbc:Name", nms).InnerText
                ' The manufacturer's item ID becomes the barcode only when it is present and
                ' non-empty; otherwise Barkod keeps its default.
                Dim mfem = eItem.SelectSingleNode("cac:ManufacturersItemIdentification", nms)
                If IsNothing(mfem) = False Then
                    Dim bar = mfem.SelectSingleNode("cbc:ID", nms).InnerText
                    If bar <> "" Then
                        nSatir.Barkod = bar
                    End If
                End If
                Satirlar.Add(nSatir)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns either the CevapKontrol error text or the XML, so callers have to tell the two apart
    ''' by content. The XML is the document's InnerXml, which is the Receipts element with no XML
    ''' declaration. Sections come out in the order of the calls below: recipient, sender, receipt
    ''' info, despatch reference, lines.
    ''' </summary>
    Public Function GetXml(irsaliye As IrsaliyeInfo) As String
        Dim msg As String = CevapKontrol(irsaliye)
        If msg <> "OK" Then Return msg
        Dim xml As New XmlDocument()
        Dim Receipts As XmlElement = xml.CreateElement("Receipts")
        xml.AppendChild(Receipts)
        Dim eReceiptAdvice As XmlElement = xml.CreateElement("ReceiptAdvice")
        Receipts.AppendChild(eReceiptAdvice)

        AddReceipentInfo(xml, eReceiptAdvice)
        AddSenderInfo(xml, eReceiptAdvice)
        AddReceiptInfo(xml, eReceiptAdvice)
        AddDespatchDocumentReference(xml, eReceiptAdvice)
        AddReceiptLines(xml, eReceiptAdvice, irsaliye)
        Return xml.InnerXml
    End Function

    ''' <summary>
    ''' Writes one Line per response line, in the response's order rather than the despatch's.
    ''' DeliveredQuantity and the unit come from the matched despatch line, and the other four
    ''' quantities come from the response. For example, a 10-unit despatch line answered with 8
    ''' received and 2 rejected yields DeliveredQuantity 10, ReceivedQuantity 8 and RejectedQuantity
    ''' 2.
    ''' </summary>
    Private Sub AddReceiptLines(xml As XmlDocument, eReceiptAdvice As XmlElement, cevap As IrsaliyeInfo)
        Dim ReceiptLines As XmlElement = xml.CreateElement("ReceiptLines")
        eReceiptAdvice.AppendChild(ReceiptLines)
        For Each satir As IrsaliyeSatir In cevap.Lines
            ' Takes the first despatch line with this ID. CevapKontrol has already rejected IDs
            ' with no match, which keeps eslesenSatir from being Nothing.
            Dim eslesenSatir = (From x In Satirlar Where x.Id = satir.LineId).ElementAtOrDefault(0)
            Dim Line As XmlElement = xml.CreateElement("Line")
            ReceiptLines.AppendChild(Line)
            Dim lineId As XmlElement = xml.CreateElement("ID")
            lineId.InnerText = satir.LineId
            Line.AppendChild(lineId)
            addQuantity("DeliveredQuantity", Line, xml, eslesenSatir.BirimAd, eslesenSatir.Miktar)
            addQuantity("OversupplyQuantity", Line, xml, eslesenSatir.BirimAd, satir.FazlaGonderilen)
            addQuantity("ReceivedQuantity", Line, xml, eslesenSatir.BirimAd, satir.KabulEdilen)
            addQuantity("RejectedQuantity", Line, xml, eslesenSatir.BirimAd, satir.Rededilen)
            addQuantity("ShortQuantity", Line, xml, eslesenSatir.BirimAd, satir.EksikGonderilen)
            ' Item/Name is taken from the despatch line's name, not from the response.
            Dim Item As XmlElement = xml.CreateElement("Item")
            Line.AppendChild(Item)
            Dim name As XmlElement = xml.CreateElement("Name")
            name.InnerText = eslesenSatir.Ad
            Item.AppendChild(name)
        Next
    End Sub

    ''' <summary>
    ''' Each quantity becomes an element named by ad, holding unitCode and Quantity child elements.
    ''' </summary>
    Private Sub addQuantity(ad As String, eLine As XmlElement, xml As XmlDocument, birimAd As String, miktar As Decimal)
        Dim eQuantity As XmlElement = xml.CreateElement(ad)
        eLine.AppendChild(eQuantity)
        Dim unitCode As XmlElement = xml.CreateElement("unitCode")
        Dim Quantity As XmlElement = xml.CreateElement("Quantity")

        unitCode.InnerText = birimAd
        ' Invariant formatting keeps a point as the separator, so 2.5D is written as 2.5.
        Quantity.InnerText = miktar.ToString(Globalization.CultureInfo.InvariantCulture)

        eQuantity.AppendChild(unitCode)
        eQuantity.AppendChild(Quantity)
    End Sub

    ''' <summary>
    ''' Refers to the parsed despatch by its UUID (Ettn), not by BelgeNo, together with its issue
    ''' date.
    ''' </summary>
    Private Sub AddDespatchDocumentReference(xml As XmlDocument, eReceiptAdvice As XmlElement)
        Dim DespatchDocumentReference As XmlElement = xml.CreateElement("DespatchDocumentReference")
        eReceiptAdvice.AppendChild(DespatchDocumentReference)
        Dim id As XmlElement = xml.CreateElement("ID")
        id.InnerText = FisBilgi.Uuid
        Dim IssueDate As XmlElement = xml.CreateElement("IssueDate")
        IssueDate.InnerText = FisBilgi.Tarih.ToString("yyyy-MM-dd")
        DespatchDocumentReference.AppendChild(id)
        DespatchDocumentReference.AppendChild(IssueDate)
    End Sub

    ''' <summary>
    ''' ReceiptID is left empty, and a fresh GUID is generated on each call, so two GetXml calls on
    ''' the same instance give different UUID values. IssueDate and IssueTime are the local time
    ''' when the XML is built, while LineCount, Scenario and the type code are copied from the
    ''' despatch.
    ''' </summary>
    Private Sub AddReceiptInfo(xml As XmlDocument, eReceiptAdvice As XmlElement)
        Dim ReceiptInfo As XmlElement = xml.CreateElement("ReceiptInfo")
        eReceiptAdvice.AppendChild(ReceiptInfo)
        Dim ReceiptID As XmlElement = xml.CreateElement("ReceiptID")
        Dim LineCount As XmlElement = xml.CreateElement("LineCount")
        Dim Scenario As XmlElement = xml.CreateElement("Scenario")
        Dim IssueDate As XmlElement = xml.CreateElement("IssueDate")
        Dim IssueTime As XmlElement = xml.CreateElement("IssueTime")
        Dim ReceiptAdviceTypeCode As XmlElement = xml.CreateElement("ReceiptAdviceTypeCode")
        Dim CopyIndicator As XmlElement = xml.CreateElement("CopyIndicator")
        Dim UUID As XmlElement = xml.CreateElement("UUID")


        ReceiptID.InnerText = ""
        LineCount.InnerText = FisBilgi.SatirSayisi.ToString()
        Scenario.InnerText = FisBilgi.Senaryo
        IssueDate.InnerText = Date.Now.ToString("yyyy-MM-dd")
        IssueTime.InnerText = Date.Now.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        ReceiptAdviceTypeCode.InnerText = FisBilgi.Tipkodu
        CopyIndicator.InnerText = "false"
        UUID.InnerText = Guid.NewGuid().ToString()

        ReceiptInfo.AppendChild(ReceiptID)
        ReceiptInfo.AppendChild(LineCount)
        ReceiptInfo.AppendChild(Scenario)
        ReceiptInfo.AppendChild(IssueDate)
        ReceiptInfo.AppendChild(IssueTime)
        ReceiptInfo.AppendChild(ReceiptAdviceTypeCode)
        ReceiptInfo.AppendChild(CopyIndicator)
        ReceiptInfo.AppendChild(UUID)
    End Sub

    ''' <summary>
    ''' CommunicationChannels is always written as an empty element, and PartyTaxScheme holds the
    ''' tax office Name directly.
    ''' </summary>
    Private Sub AddSenderInfo(xml As XmlDocument, eReceiptAdvice As XmlElement)
        Dim SenderInfo As XmlElement = xml.CreateElement("SenderInfo")
        eReceiptAdvice.AppendChild(SenderInfo)
        AddIdentifications(xml, SenderInfo, Gonderen)
        Dim PartyName As XmlElement = xml.CreateElement("PartyName")
        SenderInfo.AppendChild(PartyName)
        PartyName.InnerText = Gonderen.Ad

        ' A WebUrl of Nothing also compares equal to String.Empty under VB string comparison, so a
        ' sender parsed without a party node gets no WebURL element either.
        If Gonderen.WebUrl <> String.Empty Then
            Dim WebURL As XmlElement = xml.CreateElement("WebURL")
            SenderInfo.AppendChild(WebURL)
            WebURL.InnerText = Gonderen.WebUrl
        End If

        AddAddress(xml, SenderInfo, Gonderen)

        Dim CommunicationChannels As XmlElement = xml.CreateElement("CommunicationChannels")
        SenderInfo.AppendChild(CommunicationChannels)

        Dim PartyTaxScheme As XmlElement = xml.CreateElement("PartyTaxScheme")
        SenderInfo.AppendChild(PartyTaxScheme)

        Dim PartyTaxScheme_TaxScheme_Name As XmlElement = xml.CreateElement("Name")
        PartyTaxScheme_TaxScheme_Name.InnerText = Gonderen.VergiDaire
        PartyTaxScheme.AppendChild(PartyTaxScheme_TaxScheme_Name)
    End Sub

    ''' <summary>
    ''' Uses the same layout as AddSenderInfo, except that no WebURL element is ever written for the
    ''' recipient.
    ''' </summary>
    Private Sub AddReceipentInfo(xml As XmlDocument, eReceiptAdvice As XmlElement)
        Dim ReceipentInfo As XmlElement = xml.CreateElement("ReceipentInfo")
        eReceiptAdvice.AppendChild(ReceipentInfo)
        AddIdentifications(xml, ReceipentInfo, Alici)
        Dim PartyName As XmlElement = xml.CreateElement("PartyName")
        PartyName.InnerText = Alici.Ad
        ReceipentInfo.AppendChild(PartyName)
        AddAddress(xml, ReceipentInfo, Alici)


        Dim CommunicationChannels As XmlElement = xml.CreateElement("CommunicationChannels")
        ReceipentInfo.AppendChild(CommunicationChannels)

        Dim PartyTaxScheme As XmlElement = xml.CreateElement("PartyTaxScheme")
        ReceipentInfo.AppendChild(PartyTaxScheme)

        Dim PartyTaxScheme_TaxScheme_Name As XmlElement = xml.CreateElement("Name")
        PartyTaxScheme.AppendChild(PartyTaxScheme_TaxScheme_Name)
        PartyTaxScheme_TaxScheme_Name.InnerText = Alici.VergiDaire
    End Sub

    ''' <summary>
    ''' The five address elements are always written in this fixed order, and a missing street or
    ''' building appears as an empty element. Elements are appended before their text is set, which
    ''' works because they are appended by reference.
    ''' </summary>
    Private Sub AddAddress(xml As XmlDocument, element As XmlElement, cari As XmlCariInfo)
        Dim Address As XmlElement = xml.CreateElement("Address")
        element.AppendChild(Address)
        Dim Country As XmlElement = xml.CreateElement("Country")
        Dim CityName As XmlElement = xml.CreateElement("CityName")
        Dim CitySubdivisionName As XmlElement = xml.CreateElement("CitySubdivisionName")
        Dim StreetName As XmlElement = xml.CreateElement("StreetName")
        Dim BuildingName As XmlElement = xml.CreateElement("BuildingName")
        Address.AppendChild(Country)
        Address.AppendChild(CityName)
        Address.AppendChild(CitySubdivisionName)
        Address.AppendChild(StreetName)
        Address.AppendChild(BuildingName)

        Country.InnerText = cari.Ulke
        CityName.InnerText = cari.Il
        CitySubdivisionName.InnerText = cari.Ilce
        StreetName.InnerText = cari.SokakAdi
        BuildingName.InnerText = cari.BinaAdi
    End Sub

    ''' <summary>
    ''' VergiNo must not be Nothing, because Trim is called on it; that holds only when the party
    ''' node was found during parsing.
    ''' </summary>
    Private Sub AddIdentifications(xml As XmlDocument, element As XmlElement, cari As XmlCariInfo)
        Dim Identifications As XmlElement = xml.CreateElement("Identifications")
        element.AppendChild(Identifications)
        Dim Identification As XmlElement = xml.CreateElement("Identification")
        Identifications.AppendChild(Identification)
        Dim attribute As XmlElement = xml.CreateElement("Attribute")
        Dim value As XmlElement = xml.CreateElement("Value")
        ' An 11-character trimmed number is labelled TCKN and any other length VKN, so a 10-digit
        ' number gives VKN. The Value element keeps the untrimmed text.
        attribute.InnerText = If(cari.VergiNo.Trim.Length = 11, "TCKN", "VKN")
        value.InnerText = cari.VergiNo
        Identification.AppendChild(attribute)
        Identification.AppendChild(value)
    End Sub

    ''' <summary>
    ''' Collects every problem into one newline-separated Turkish message instead of stopping at the
    ''' first, and returns the literal "OK" when none is found. For example, 3 despatch lines
    ''' against a 2-line response start the message with "Satır Sayısı Aynı Değil. Fiş : 3 / Cevap :
    ''' 2".
    ''' </summary>
    Private Function CevapKontrol(cevap As IrsaliyeInfo) As String
        Dim hata As String = String.Empty
        If cevap.Lines.Count <> Satirlar.Count Then
            hata &= "Satır Sayısı Aynı Değil. Fiş : " & Satirlar.Count.ToString() & " / Cevap : " & cevap.Lines.Count.ToString & vbNewLine
        End If

        ' sira is the 1-based position within the response and prefixes each per-line message.
        Dim sira As Integer
        For Each satir In cevap.Lines
            sira += 1
            If satir.LineId = "" Then
                hata &= sira.ToString & ".satır id boş" & vbNewLine
            End If

            If Not IsNumeric(satir.KabulEdilen) Then
                hata &= sira.ToString & ".satır DeliveredQuantity alanı numerik değil" & vbNewLine
            End If

            If Not IsNumeric(satir.FazlaGonderilen) Then
                hata &= sira.ToString & ".satır OversupplyQuantity alanı numerik değil" & vbNewLine
            End If

            If Not IsNumeric(satir.KabulEdilen) Then
                hata &= sira.ToString & ".satır ReceivedQuanty alanı numerik değil" & vbNewLine
            End If

            If Not IsNumeric(satir.Rededilen) Then
                hata &= sira.ToString & ".satır RejectedQuanty alanı numerik değil" & vbNewLine
            End If

            If Not IsNumeric(satir.EksikGonderilen) Then
                hata &= sira.ToString & ".satır ShortQuantity alanı numerik değil" & vbNewLine
            End If


            ' LineId is matched to despatch Ids by exact string equality. Because GetXml builds
            ' nothing unless this passes, AddReceiptLines always finds a match.
            If (From x In Satirlar Where x.Id = satir.LineId).Count = 0 Then
                hata &= sira.ToString & ".satır ID=" & satir.LineId & " satır irsaliyede yok" & vbNewLine
            End If
        Next

        If hata = String.Empty Then
            Return "OK"
        End If
        Return hata
    End Function
End Class

''' <summary>
''' Header values of the parsed despatch, filled by XmlParse and read back by AddReceiptInfo and
''' AddDespatchDocumentReference.
''' </summary>
Public Class XmlFisInfo

    Public Belgeno As String
    Public SatirSayisi As Integer
    Public Senaryo As String
    Public Tarih As DateTime
    Public Saat As String
    Public Tipkodu As String
    Public Uuid As String
End Class

''' <summary>
''' Party data for the sender or receiver. Street, building and website hold an empty string when
''' the source lacks them, and every field holds Nothing when the whole party node is missing.
''' </summary>
Public Class XmlCariInfo

    Public VergiNo As String
    Public Ad As String
    Public Ulke As String
    Public Il As String
    Public Ilce As String
    Public SokakAdi As String
    Public BinaAdi As String
    Public VergiDaire As String
    Public WebUrl As String
End Class

''' <summary>
''' The caller-supplied response to a despatch; GetXml reads only Lines, which starts as an empty
''' list.
''' </summary>
Public Class IrsaliyeInfo
    Public ActualDeliveryDate As DateTime
    Public DeliveryContactName As String = String.Empty
    Public DespatchContactName As String = String.Empty
    Public InboxDespatchId As String
    Public Note As String = String.Empty
    Public Lines As List(Of IrsaliyeSatir) = New List(Of IrsaliyeSatir)()
End Class

''' <summary>
''' One line of the response, matched to a despatch line through LineId. The four Decimal quantities
''' feed the Received, Rejected, Oversupply and Short elements.
''' </summary>
Public Class IrsaliyeSatir

    Public LineId As String
    Public KabulEdilen As Decimal
    Public Rededilen As Decimal
    Public FazlaGonderilen As Decimal
    Public RedSebebi As String
    Public EksikGonderilen As Decimal
End Class
