' Reads a UBL despatch advice XML file, collects its header, sender, receiver and lines, and
' builds a UBL ReceiptAdvice reply as a string. The constructor loads and parses the file. GetXml
' then combines the parsed parties and lines with the IrsaliyeInfo given to the constructor, and
' AddLine matches each of that object's lines to a parsed DespatchLine by ID. GetXml needs a
' constructor that found the file and parsed it without error, because otherwise _irsaliye and
' Satirlar are never set. Values that come from the inputs pass through XmlText, which escapes XML
' special characters, before they are concatenated into the reply.
Imports System.IO
Imports System.Security
Imports System.Xml
Imports Utility
Public Class DespacthCevap

    Private Ettn, BelgeNo, VergiNo As String
    ''' <summary>
    ''' Stays Nothing when the file has no DespatchLine elements, so AddLine, which calls
    ''' Satirlar.Where, needs at least one parsed line.
    ''' </summary>
    Private Satirlar As List(Of EslestirmeSatir)

    Private ErrorMessage As String
    ''' <summary>
    ''' IsParse starts True; the constructor sets it to False and fills ErrorMessage only when the
    ''' file does not exist.
    ''' </summary>
    Private IsParse As Boolean = True
    ''' <summary>
    ''' Each name gets its own instance, so both parties are non-null even when their node is
    ''' missing from the file; their fields then keep their defaults.
    ''' </summary>
    Private Alici, Gonderen As New XmlCariInfo()
    Private FisBilgi As New XmlFisInfo()

    Private ReadOnly _irsaliyeDosyasi As String

    Private ReadOnly _xml As XmlDocument
    ''' <summary>
    ''' Assigned only after XmlParse returns, so a parse exception leaves it unset.
    ''' </summary>
    Private _irsaliye As IrsaliyeInfo

    Public Sub New(ByVal fileName As String, ByVal irsaliye As IrsaliyeInfo)
        ' A missing file returns early, before _xml or _irsaliye is assigned.
        If File.Exists(fileName) = False Then
            ErrorMessage = "File not found  " & fileName
            IsParse = False
            Exit Sub
        End If

        _xml = New XmlDocument()
        _irsaliyeDosyasi = fileName
        ' XmlDocument.Load throws on malformed XML, and the exception leaves the constructor.
        _xml.Load(_irsaliyeDosyasi)
        XmlParse()
        Me._irsaliye = irsaliye
    End Sub

    Private Sub XmlParse()
        Dim nsmgr As New XmlNamespaceManager(_xml.NameTable)
        ' The XPath prefixes only have to map to the same namespace URIs as the file; the file may
        ' use any prefixes of its own.
        nsmgr.AddNamespace("q1", "urn:oasis:names:specification:ubl:schema:xsd:DespatchAdvice-2")
        nsmgr.AddNamespace("ds", "http://www.w3.org/2000/09/xmldsig#")
        nsmgr.AddNamespace("qdt", "urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")
        nsmgr.AddNamespace("cctc", "urn:un:unece:uncefact:documentation:2")
        nsmgr.AddNamespace("ubltr", "urn:oasis:names:specification:ubl:schema:xsd:TurkishCustomizationExtensionComponents")
        nsmgr.AddNamespace("xsi", "http://www.w3.org/2001/XMLSchema-instance")
        nsmgr.AddNamespace("udt", "urn:un:unece:uncefact:data:specification:UnqualifiedDataTypesSchemaModule:2")
        nsmgr.AddNamespace("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
        nsmgr.AddNamespace("ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
        nsmgr.AddNamespace("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")

        Ettn = _xml.SelectSingleNode("*/cbc:UUID", nsmgr).InnerText
        BelgeNo = _xml.SelectSingleNode("*/cbc:ID", nsmgr).InnerText
        ' Takes the first PartyIdentification ID of the supplier party, the same path that
        ' Gonderen.VergiNo reads below.
        VergiNo = _xml.SelectSingleNode("*/cac:DespatchSupplierParty/cac:Party/cac:PartyIdentification/cbc:ID", nsmgr).InnerText

        FisBilgi.Belgeno = BelgeNo
        FisBilgi.Saat = _xml.SelectSingleNode("*/cbc:IssueTime", nsmgr).InnerText
        FisBilgi.SatirSayisi = Sabitler.Conv.CInt_(_xml.SelectSingleNode("*/cbc:LineCountNumeric", nsmgr).InnerText, 0)
        FisBilgi.Senaryo = _xml.SelectSingleNode("*/cbc:ProfileID", nsmgr).InnerText
        FisBilgi.Tarih = _xml.SelectSingleNode("*/cbc:IssueDate", nsmgr).InnerText
        FisBilgi.Tipkodu = _xml.SelectSingleNode("*/cbc:DespatchAdviceTypeCode", nsmgr).InnerText
        FisBilgi.Uuid = Ettn

        ' Name, tax office, ID, country, city and subdivision are required inside the sender
        ' party; street and building are optional and become "" when absent.
        Dim GonderenNode = _xml.SelectSingleNode("*/cac:DespatchSupplierParty/cac:Party", nsmgr)
        If IsNothing(GonderenNode) = False Then
            Gonderen.Ad = GonderenNode.SelectSingleNode("cac:PartyName/cbc:Name", nsmgr).InnerText
            Gonderen.VergiDaire = GonderenNode.SelectSingleNode("cac:PartyTaxScheme/cac:TaxScheme/cbc:Name", nsmgr).InnerText
            Gonderen.VergiNo = GonderenNode.SelectSingleNode("cac:PartyIdentification/cbc:ID", nsmgr).InnerText

            Gonderen.Ulke = GonderenNode.SelectSingleNode("cac:PostalAddress/cac:Country/cbc:Name", nsmgr).InnerText
            Gonderen.Il = GonderenNode.SelectSingleNode("cac:PostalAddress/cbc:CityName", nsmgr).InnerText
            Gonderen.Ilce = GonderenNode.SelectSingleNode("cac:PostalAddress/cbc:CitySubdivisionName", nsmgr).InnerText
            Gonderen.SokakAdi = If(IsNothing(GonderenNode.SelectSingleNode("cac:PostalAddress/cbc:StreetName", nsmgr)), "", GonderenNode.SelectSingleNode("cac:PostalAddress/cbc:StreetName", nsmgr).InnerText)
            Gonderen.BinaAdi = If(IsNothing(GonderenNode.SelectSingleNode("cac:PostalAddress/cbc:BuildingName", nsmgr)), "", GonderenNode.SelectSingleNode("cac:PostalAddress/cbc:BuildingName", nsmgr).InnerText)
        End If

        ' Same rules as the sender, plus an optional WebsiteURI that defaults to "".
        Dim AliciNode = _xml.SelectSingleNode("*/cac:DeliveryCustomerParty/cac:Party", nsmgr)
        If IsNothing(AliciNode) = False Then
            Alici.Ad = AliciNode.SelectSingleNode("cac:PartyName/cbc:Name", nsmgr).InnerText
            Alici.VergiDaire = AliciNode.SelectSingleNode("cac:PartyTaxScheme/cac:TaxScheme/cbc:Name", nsmgr).InnerText
            Alici.VergiNo = AliciNode.SelectSingleNode("cac:PartyIdentification/cbc:ID", nsmgr).InnerText

            Alici.Ulke = AliciNode.SelectSingleNode("cac:PostalAddress/cac:Country/cbc:Name", nsmgr).InnerText
            Alici.Il = AliciNode.SelectSingleNode("cac:PostalAddress/cbc:CityName", nsmgr).InnerText
            Alici.Ilce = AliciNode.SelectSingleNode("cac:PostalAddress/cbc:CitySubdivisionName", nsmgr).InnerText
            Alici.SokakAdi = If(IsNothing(AliciNode.SelectSingleNode("cac:PostalAddress/cbc:StreetName", nsmgr)), "", AliciNode.SelectSingleNode("cac:PostalAddress/cbc:StreetName", nsmgr).InnerText)
            Alici.BinaAdi = If(IsNothing(AliciNode.SelectSingleNode("cac:PostalAddress/cbc:BuildingName", nsmgr)), "", AliciNode.SelectSingleNode("cac:PostalAddress/cbc:BuildingName", nsmgr).InnerText)
            Alici.WebUrl = If(IsNothing(AliciNode.SelectSingleNode("cbc:WebsiteURI", nsmgr)), "", AliciNode.SelectSingleNode("cbc:WebsiteURI", nsmgr).InnerText)
        End If
        Dim NodeList = _xml.SelectNodes("*/cac:DespatchLine", nsmgr)
        If NodeList.Count > 0 Then
            ' The list is created on the first non-empty set of lines, and every DespatchLine is
            ' appended in document order.
            If IsNothing(Satirlar) Then Satirlar = New List(Of EslestirmeSatir)()
            For Each n As XmlNode In NodeList
                ' Id and KotrolSatirId both take the line's cbc:ID, and AddLine matches on
                ' KotrolSatirId. The unit code comes from the unitCode attribute of
                ' DeliveredQuantity. The quantity is parsed with the invariant culture, so "12.5"
                ' reads as 12.5 whatever the machine's culture.
                Dim m As New EslestirmeSatir With {.Id = n.SelectSingleNode("cbc:ID", nsmgr).InnerText,
                                                .KotrolSatirId = n.SelectSingleNode("cbc:ID", nsmgr).InnerText,
                                  .BirimAd = n.SelectSingleNode("cbc:DeliveredQuantity", nsmgr).Attributes("unitCode").Value,
                                  .Miktar = Decimal.Parse(n.SelectSingleNode("cbc:DeliveredQuantity", nsmgr).InnerText, Globalization.CultureInfo.InvariantCulture)}
                ' cac:Item and its cbc:Name must exist on every line.
                Dim ItemNode = n.SelectSingleNode("cac:Item", nsmgr)
                m.Ad = ItemNode.SelectSingleNode("cbc:Name", nsmgr).InnerText
                Dim ManufacturersItemIdentification = ItemNode.SelectSingleNode("cac:ManufacturersItemIdentification", nsmgr)
                ' Barkod is set only when ManufacturersItemIdentification exists and its ID is
                ' non-empty; otherwise it keeps its default.
                If IsNothing(ManufacturersItemIdentification) = False Then
                    'Control item group id (urunkodu-barkodu)
                    Dim barkod = ManufacturersItemIdentification.SelectSingleNode("cbc:ID", nsmgr).InnerText
                    If barkod <> "" Then
                        m.Barkod = barkod
                    End If
                End If

                Satirlar.Add(m)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A buffer shared with AddLine; GetXml replaces it at the start of each call.
    ''' </summary>
    Private row As List(Of String)

    ''' <summary>
    ''' Appends the reply's parts in UBL element order, then joins them. Each call gets a new UUID
    ''' and the current date and time, so two calls never give the same document. cbc:ID is left
    ''' empty.
    ''' </summary>
    Public Function GetXml() As String
        row = New List(Of String)()
        ' The default namespace is ReceiptAdvice-2, so the unprefixed root and its closing tag
        ' belong to it.
        row.Add("<ReceiptAdvice xmlns:cac='urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2' xmlns:cbc='urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2' xmlns:ccts='urn:un:unece:uncefact:documentation:2' xmlns:ds='http://www.w3.org/2000/09/xmldsig#' xmlns:ext='urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2' xmlns:qdt='urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2' xmlns:ubltr='urn:oasis:names:specification:ubl:schema:xsd:TurkishCustomizationExtensionComponents' xmlns:udt='urn:un:unece:uncefact:data:specification:UnqualifiedDataTypesSchemaModule:2' xmlns:xades='http://uri.etsi.org/01903/v1.3.2#' xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance' xsi:schemaLocation='urn:oasis:names:specification:ubl:schema:xsd:ReceiptAdvice-2 ../xsdrt/maindoc/UBL-ReceiptAdvice-2.1.xsd' xmlns='urn:oasis:names:specification:ubl:schema:xsd:ReceiptAdvice-2'>")
        row.Add("<ext:UBLExtensions><ext:UBLExtension><ext:ExtensionContent></ext:ExtensionContent></ext:UBLExtension></ext:UBLExtensions>")
        row.Add("<cbc:UBLVersionID>2.1</cbc:UBLVersionID>")
        row.Add("<cbc:CustomizationID>TR1.2</cbc:CustomizationID>")
        row.Add("<cbc:ProfileID>TEMELIRSALIYE</cbc:ProfileID>")
        row.Add("<cbc:ID></cbc:ID>")
        row.Add("<cbc:CopyIndicator>false</cbc:CopyIndicator>")
        row.Add("<cbc:UUID>" & Guid.NewGuid.ToString & "</cbc:UUID>")
        row.Add("<cbc:IssueDate>" & Date.Now.ToString("yyyy-MM-dd") & "</cbc:IssueDate>")
        ' The invariant culture keeps ':' as the separator, because ':' in a format string stands
        ' for the culture's time separator.
        row.Add("<cbc:IssueTime>" & Date.Now.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "</cbc:IssueTime>")
        row.Add("<cbc:ReceiptAdviceTypeCode>SEVK</cbc:ReceiptAdviceTypeCode>")
        row.Add("<cbc:Note>" & Sabitler.ClearText(_irsaliye.Note, False) & "</cbc:Note>")
        row.Add("<cac:DespatchDocumentReference>")
        ' The reference uses InboxDespatchId and ActualDeliveryDate from _irsaliye, not BelgeNo or
        ' IssueDate read from the file.
        row.Add("<cbc:ID>" & XmlText(_irsaliye.InboxDespatchId) & "</cbc:ID>")
        row.Add("<cbc:IssueDate>" & _irsaliye.ActualDeliveryDate.ToString("yyyy-MM-dd") & "</cbc:IssueDate>")
        row.Add("</cac:DespatchDocumentReference>")
        ' This entry opens the party and the next one closes it, so the ID entry between them must
        ' stay in this order.
        row.Add("<cac:DeliveryCustomerParty>" & vbCrLf &
vbTab & vbTab & "<cac:Party>" & vbCrLf &
vbTab & vbTab & vbTab & "<cac:PartyIdentification>")
        ' Counts characters only: an 11-character number such as "12345678901" is written as TCKN,
        ' and a 10-character one as VKN.
        If Alici.VergiNo.Length = 11 Then
            row.Add("<cbc:ID schemeID='TCKN'>" & XmlText(Alici.VergiNo) & "</cbc:ID>")
        Else
            row.Add("<cbc:ID schemeID='VKN'>" & XmlText(Alici.VergiNo) & "</cbc:ID>")
        End If
        ' Subdivision and city are written as "." and the country as "TR"; the address parsed from
        ' the file is not used.
        row.Add("</cac:PartyIdentification>" & vbCrLf &
vbTab & vbTab & vbTab & "<cac:PartyName>" & vbCrLf &
vbTab & vbTab & vbTab & vbTab & "<cbc:Name>" & XmlText(Alici.Ad) & "</cbc:Name>" & vbCrLf &
vbTab & vbTab & vbTab & "</cac:PartyName>" & vbCrLf &
vbTab & vbTab & vbTab & "<cac:PostalAddress>" & vbCrLf &
vbTab & vbTab & vbTab & vbTab & "<cbc:CitySubdivisionName>.</cbc:CitySubdivisionName>" & vbCrLf &
vbTab & vbTab & vbTab & vbTab & "<cbc:CityName>.</cbc:CityName>" & vbCrLf &
vbTab & vbTab & vbTab & vbTab & "<cac:Country>" & vbCrLf &
vbTab & vbTab & vbTab & vbTab & vbTab & "<cbc:Name>TR</cbc:Name>" & vbCrLf &
vbTab & vbTab & vbTab & vbTab & "</cac:Country>" & vbCrLf &
vbTab & vbTab & vbTab & "</cac:PostalAddress>" & vbCrLf &
vbTab & vbTab & "</cac:Party>" & vbCrLf &
vbTab & "</cac:DeliveryCustomerParty>")
        row.Add("<cac:DespatchSupplierParty>" & vbCrLf &
vbTab & vbTab & "<cac:Party>" & vbCrLf &
vbTab & vbTab & vbTab & "<cac:PartyIdentification>")
        If Gonderen.VergiNo.Length = 11 Then
            row.Add("<cbc:ID schemeID='TCKN'>" & XmlText(Gonderen.VergiNo) & "</cbc:ID>")
        Else
            row.Add("<cbc:ID schemeID='VKN'>" & XmlText(Gonderen.VergiNo) & "</cbc:ID>")
        End If
        ' The supplier name comes from _irsaliye.DespatchContactName rather than the parsed
        ' Gonderen.Ad.
        row.Add("</cac:PartyIdentification>" & vbCrLf &
vbTab & vbTab & vbTab & "<cac:PartyName>" & vbCrLf &
vbTab & vbTab & vbTab & vbTab & "<cbc:Name>" & XmlText(_irsaliye.DespatchContactName) & "</cbc:Name>" & vbCrLf &
vbTab & vbTab & vbTab & "</cac:PartyName>" & vbCrLf &
vbTab & vbTab & vbTab & "<cac:PostalAddress>" & vbCrLf &
vbTab & vbTab & vbTab & vbTab & "<cbc:CitySubdivisionName>.</cbc:CitySubdivisionName>" & vbCrLf &
vbTab & vbTab & vbTab & vbTab & "<cbc:CityName>.</cbc:CityName>" & vbCrLf &
vbTab & vbTab & vbTab & vbTab & "<cac:Country>" & vbCrLf &
vbTab & vbTab & vbTab & vbTab & vbTab & "<cbc:Name>TR</cbc:Name>" & vbCrLf &
vbTab & vbTab & vbTab & vbTab & "</cac:Country>" & vbCrLf &
vbTab & vbTab & vbTab & "</cac:PostalAddress>" & vbCrLf &
vbTab & vbTab & "</cac:Party>" & vbCrLf &
vbTab & "</cac:DespatchSupplierParty>")
        ' Receipt lines go after both parties and before the closing tag.
        AddLine(row)


        row.Add("</ReceiptAdvice>")

        ' Joins the entries with vbNewLine as the separator and returns the text; nothing is
        ' written to disk.
        Return Util.ListToString(Of String)(row, vbNewLine)
    End Function

    ''' <summary>
    ''' Writes one ReceiptLine for each entry of _irsaliye.Lines, in that order; despatch lines with
    ''' no matching entry are left out. Accepted and rejected quantities use the invariant culture,
    ''' so 2.5 is written as "2.5". Both quantities use the matched line's unit code.
    ''' </summary>
    Private Sub AddLine(ByVal row As List(Of String))
        For Each satir As IrsaliyeSatir In _irsaliye.Lines
            ' If the IDs repeat, the first match is used. If no parsed line has this LineId,
            ' eslesenSatir is Nothing and eslesenSatir.BirimAd throws. So every LineId must appear
            ' among the file's DespatchLine IDs.
            Dim eslesenSatir = Satirlar.Where(Function(x) x.KotrolSatirId = satir.LineId).ElementAtOrDefault(0)
            ' The LineID reference is the matched line's Id, which is the same cbc:ID that was
            ' matched.
            row.Add("<cac:ReceiptLine>" & vbCrLf &
vbTab & vbTab & "<cbc:ID>" & XmlText(satir.LineId) & "</cbc:ID>" & vbCrLf &
vbTab & vbTab & "<cbc:ReceivedQuantity unitCode='" & XmlText(eslesenSatir.BirimAd) & "'>" & satir.KabulEdilen.ToString(Globalization.CultureInfo.InvariantCulture) & "</cbc:ReceivedQuantity>" & vbCrLf &
vbTab & vbTab & "<cbc:RejectedQuantity unitCode='" & XmlText(eslesenSatir.BirimAd) & "'>" & satir.Rededilen.ToString(Globalization.CultureInfo.InvariantCulture) & "</cbc:RejectedQuantity>" & vbCrLf &
vbTab & vbTab & "<cbc:RejectReason>" & XmlText(satir.RedSebebi) & "</cbc:RejectReason>" & vbCrLf &
vbTab & vbTab & "<cac:DespatchLineReference>" & vbCrLf &
vbTab & vbTab & vbTab & "<cbc:LineID>" & XmlText(eslesenSatir.Id) & "</cbc:LineID>" & vbCrLf &
vbTab & vbTab & "</cac:DespatchLineReference>" & vbCrLf &
vbTab & vbTab & "<cac:Item>" & vbCrLf &
vbTab & vbTab & vbTab & "<cbc:Name>" & XmlText(eslesenSatir.Ad) & "</cbc:Name>" & vbCrLf &
vbTab & vbTab & "</cac:Item>" & vbCrLf &
vbTab & "</cac:ReceiptLine>")
        Next
    End Sub

    ''' <summary>
    ''' Convert.ToString turns Nothing into an empty string. SecurityElement.Escape turns &lt;,
    ''' &gt;, &amp;, " and ' into entities, so "A&amp;B" becomes "A&amp;amp;B". Escaping ' matters
    ''' because unitCode is written inside single quotes.
    ''' </summary>
    Private Shared Function XmlText(ByVal value As Object) As String
        Return SecurityElement.Escape(Convert.ToString(value))
    End Function

End Class
