' Builds the header and reference sections of a UBL 2.1 invoice as raw text lines appended to the
' shared _rowFile list, reading the document data from _belge, the return/result object _xmlDonus
' and the sender settings in _gonderici. AddFisBilgileriFatura and AddFisBilgileriArsiv are the
' two entry points: each writes the stylesheet instruction, opens the Invoice root element and
' header fields, then calls the return, investment-incentive and SGK helpers in a fixed order.
' Nothing is parsed back, so the element order in the output is exactly the order of the Add
' calls. Validation failures throw UtilityException partway through, after earlier lines have
' already been appended. Free-text values pass through XmlMetin before they are embedded.
Imports System.Xml
Imports System.Security
Imports Extensions

Partial Public Class Xml
	Implements IDisposable


	''' <summary>
	''' Emits the sending-type reference whose DocumentType comes from _xmlDonus, with the caller
	''' choosing the ID. It first calls BillingReferenceKasaFisi, passing "E-ARSIV" for e-archive
	''' documents and "FATURA" for every other type, so whatever that call appends lands just before
	''' this reference.
	''' </summary>
	Private Sub AdditionalDocumentReference(additionDocumentId As String)
		BillingReferenceKasaFisi(If(_xmlDonus.EBelgeTipi = Utility.Enumlar.BelgeTipi.EARSIVFATURA, "E-ARSIV", "FATURA"))
		_rowFile.Add("<cac:AdditionalDocumentReference>")
		_rowFile.Add("<cbc:ID>" & additionDocumentId & "</cbc:ID>")
		_rowFile.Add("<cbc:IssueDate>" & _belge.GetDateString() & "</cbc:IssueDate>")
		_rowFile.Add("<cbc:DocumentTypeCode>SendingType</cbc:DocumentTypeCode>")
		_rowFile.Add("<cbc:DocumentType>" & _xmlDonus.DocumentType & "</cbc:DocumentType>")
		_rowFile.Add("</cac:AdditionalDocumentReference>")
	End Sub

	''' <summary>
	''' Variant that emits nothing at all unless internetSatis is true. When it is true, a cargo
	''' account is required, and the sending-type reference plus seven name/value references follow,
	''' each with a fresh GUID as its ID. The value goes in DocumentDescription, except for
	''' paymentDate and shippingDate, where the date itself is the IssueDate.
	''' </summary>
	Private Sub AdditionalDocumentReferenceMySoft(internetSatis As Boolean)
		If internetSatis Then
			Dim kargoCarisi = _belge.GetKargoBilgileri()

			' A missing cargo account or one whose Id is 0 counts as absent and aborts the build
			' before any line from this method is appended.
			If IsNothing(kargoCarisi) OrElse kargoCarisi.Id = 0 Then
				Throw New Utility.UtilityException("Müşterisi için KARGO CARISI boş geçilemez", "Xml.AdditionalDocumentReference", True)
			End If

			AdditionalDocumentReference(Guid.NewGuid().ToString())
			_rowFile.Add("<cac:AdditionalDocumentReference>")
			_rowFile.Add("<cbc:ID>" & Guid.NewGuid().ToString() & "</cbc:ID>")
			_rowFile.Add("<cbc:IssueDate>" & _belge.GetDateString() & "</cbc:IssueDate>")
			_rowFile.Add("<cbc:DocumentType>IsInternetSales</cbc:DocumentType>")
			_rowFile.Add("<cbc:DocumentDescription>" & "True" & "</cbc:DocumentDescription>")
			_rowFile.Add("</cac:AdditionalDocumentReference>")
			_rowFile.Add("<cac:AdditionalDocumentReference>")
			_rowFile.Add("<cbc:ID>" & Guid.NewGuid().ToString() & "</cbc:ID>")
			_rowFile.Add("<cbc:IssueDate>" & _belge.GetDateOdemeString() & "</cbc:IssueDate>")
			_rowFile.Add("<cbc:DocumentType>paymentDate</cbc:DocumentType>")
			_rowFile.Add("</cac:AdditionalDocumentReference>")
			_rowFile.Add("<cac:AdditionalDocumentReference>")
			_rowFile.Add("<cbc:ID>" & Guid.NewGuid().ToString() & "</cbc:ID>")
			_rowFile.Add("<cbc:IssueDate>" & _belge.GetDateGonderimString() & "</cbc:IssueDate>")
			_rowFile.Add("<cbc:DocumentType>shippingDate</cbc:DocumentType>")
			_rowFile.Add("</cac:AdditionalDocumentReference>")
			_rowFile.Add("<cac:AdditionalDocumentReference>")
			_rowFile.Add("<cbc:ID>" & Guid.NewGuid().ToString() & "</cbc:ID>")
			_rowFile.Add("<cbc:IssueDate>" & _belge.GetDateGonderimString() & "</cbc:IssueDate>")
			_rowFile.Add("<cbc:DocumentType>shippingAccountName</cbc:DocumentType>")
			_rowFile.Add("<cbc:DocumentDescription>" & XmlMetin(kargoCarisi.Ad) & "</cbc:DocumentDescription>")
			_rowFile.Add("</cac:AdditionalDocumentReference>")
			_rowFile.Add("<cac:AdditionalDocumentReference>")
			_rowFile.Add("<cbc:ID>" & Guid.NewGuid().ToString() & "</cbc:ID>")
			_rowFile.Add("<cbc:IssueDate>" & _belge.GetDateGonderimString() & "</cbc:IssueDate>")
			_rowFile.Add("<cbc:DocumentType>shippingAccountVknTckn</cbc:DocumentType>")
			_rowFile.Add("<cbc:DocumentDescription>" & XmlMetin(kargoCarisi.VergiNumarasi) & "</cbc:DocumentDescription>")
			_rowFile.Add("</cac:AdditionalDocumentReference>")
			_rowFile.Add("<cac:AdditionalDocumentReference>")
			_rowFile.Add("<cbc:ID>" & Guid.NewGuid().ToString() & "</cbc:ID>")
			_rowFile.Add("<cbc:IssueDate>" & _belge.GetDateString() & "</cbc:IssueDate>")
			_rowFile.Add("<cbc:DocumentType>internetAccountName</cbc:DocumentType>")
			_rowFile.Add("<cbc:DocumentDescription>" & XmlMetin(_belge.InternetOdemeAciklamasi) & "</cbc:DocumentDescription>")
			_rowFile.Add("</cac:AdditionalDocumentReference>")
			_rowFile.Add("<cac:AdditionalDocumentReference>")
			_rowFile.Add("<cbc:ID>" & Guid.NewGuid().ToString() & "</cbc:ID>")
			_rowFile.Add("<cbc:IssueDate>" & _belge.GetDateString() & "</cbc:IssueDate>")
			_rowFile.Add("<cbc:DocumentType>webSiteUrl</cbc:DocumentType>")
			_rowFile.Add("<cbc:DocumentDescription>" & XmlMetin(_belge.SatildigiPazarYeri) & "</cbc:DocumentDescription>")
			_rowFile.Add("</cac:AdditionalDocumentReference>")
			_rowFile.Add("<cac:AdditionalDocumentReference>")
			_rowFile.Add("<cbc:ID>" & Guid.NewGuid().ToString() & "</cbc:ID>")
			_rowFile.Add("<cbc:IssueDate>" & _belge.GetDateOdemeString() & "</cbc:IssueDate>")
			_rowFile.Add("<cbc:DocumentType>paymentType</cbc:DocumentType>")

			' The payment method name is looked up by the numeric InternetOdemeSekli id. The value
			' is then escaped like the other free-text fields.
			Dim odemeSekli As String = Utility.DataLayer.GetInstance.GetString("SELECT AD FROM INTERNET_ODEME_SEKLI WHERE ID=" & _belge.InternetOdemeSekli).Value
			_rowFile.Add("<cbc:DocumentDescription>" & XmlMetin(odemeSekli) & "</cbc:DocumentDescription>")

			_rowFile.Add("</cac:AdditionalDocumentReference>")
		End If
	End Sub

	''' <summary>
	''' Writes the sending-type reference with ID "0" even when internetSatis is false. For internet
	''' sales, five more references follow, numbered from the local counter. Traced through: sending
	''' type 0, WebURL 1, SendingDate 2, IdentificationType 3, IdentificationValue 4 and PartyName
	''' 5. Unlike the variant above, the value sits in DocumentType and the kind in
	''' DocumentTypeCode.
	''' </summary>
	Private Sub AdditionalDocumentReference(internetSatis As Boolean)
		Dim documentNo As Integer = 0
		AdditionalDocumentReference(documentNo.ToString())
		documentNo += 1
		If internetSatis Then
			Dim kargoCarisi = _belge.GetKargoBilgileri()

			' Same cargo-account rule as the variant above; the throw happens after the reference
			' with ID "0" has already been appended.
			If IsNothing(kargoCarisi) OrElse kargoCarisi.Id = 0 Then
				Throw New Utility.UtilityException("Müşterisi için KARGO CARISI boş geçilemez", "Xml.AdditionalDocumentReference", True)
			End If

			_rowFile.Add("<cac:AdditionalDocumentReference>")
			_rowFile.Add("<cbc:ID>" & documentNo & "</cbc:ID>")
			documentNo += 1

			_rowFile.Add("<cbc:IssueDate>" & _belge.GetDateString() & "</cbc:IssueDate>")
			_rowFile.Add("<cbc:DocumentTypeCode>WebURL</cbc:DocumentTypeCode>")
			_rowFile.Add("<cbc:DocumentType>" & XmlMetin(_belge.SatildigiPazarYeri) & "</cbc:DocumentType>")
			_rowFile.Add("</cac:AdditionalDocumentReference>")
			_rowFile.Add("<cac:AdditionalDocumentReference>")
			_rowFile.Add("<cbc:ID>" & documentNo & "</cbc:ID>")
			documentNo += 1
			_rowFile.Add("<cbc:IssueDate>" & _belge.GetDateString() & "</cbc:IssueDate>")
			_rowFile.Add("<cbc:DocumentTypeCode>SendingDate</cbc:DocumentTypeCode>")
			_rowFile.Add("<cbc:DocumentType>" & _belge.GetDateGonderimString() & "</cbc:DocumentType>")
			_rowFile.Add("</cac:AdditionalDocumentReference>")
			_rowFile.Add("<cac:AdditionalDocumentReference>")
			_rowFile.Add("<cbc:ID>" & documentNo & "</cbc:ID>")
			documentNo += 1
			_rowFile.Add("<cbc:IssueDate>" & _belge.GetDateString() & "</cbc:IssueDate>")
			_rowFile.Add("<cbc:DocumentTypeCode>IdentificationType</cbc:DocumentTypeCode>")
			_rowFile.Add("<cbc:DocumentType>VKN</cbc:DocumentType>")
			_rowFile.Add("</cac:AdditionalDocumentReference>")
			_rowFile.Add("<cac:AdditionalDocumentReference>")
			_rowFile.Add("<cbc:ID>" & documentNo & "</cbc:ID>")
			documentNo += 1
			_rowFile.Add("<cbc:IssueDate>" & _belge.GetDateString() & "</cbc:IssueDate>")
			_rowFile.Add("<cbc:DocumentTypeCode>IdentificationValue</cbc:DocumentTypeCode>")
			_rowFile.Add("<cbc:DocumentType>" & XmlMetin(kargoCarisi.VergiNumarasi) & "</cbc:DocumentType>")
			_rowFile.Add("</cac:AdditionalDocumentReference>")
			' The last reference takes the current counter (5) without advancing it, since nothing
			' is numbered after it.
			_rowFile.Add("<cac:AdditionalDocumentReference>")
			_rowFile.Add("<cbc:ID>" & documentNo & "</cbc:ID>")
			_rowFile.Add("<cbc:IssueDate>" & _belge.GetDateString() & "</cbc:IssueDate>")
			_rowFile.Add("<cbc:DocumentTypeCode>PartyName</cbc:DocumentTypeCode>")
			_rowFile.Add("<cbc:DocumentType>" & XmlMetin(kargoCarisi.Ad) & "</cbc:DocumentType>")
			_rowFile.Add("</cac:AdditionalDocumentReference>")
		End If
	End Sub

	''' <summary>
	''' Header for the e-invoice path. The stylesheet instruction goes first because it has to sit
	''' in the prolog, before the Invoice root element that is opened here and closed elsewhere. SGK
	''' recipients also get AccountingCost, InvoicePeriod and the three SGK references.
	''' </summary>
	Private Sub AddFisBilgileriFatura(belgeTipi As String, fisDetayRowCount As Integer)
		AddXslt()

		_rowFile.Add("<Invoice xmlns='urn:oasis:names:specification:ubl:schema:xsd:Invoice-2' xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance' xmlns:cac='urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2' xmlns:ext='urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2' xmlns:ds='http://www.w3.org/2000/09/xmldsig#' xmlns:xades='http://uri.etsi.org/01903/v1.3.2#' xmlns:cbc='urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2'>")
		_rowFile.Add("<ext:UBLExtensions><ext:UBLExtension><ext:ExtensionContent/></ext:UBLExtension></ext:UBLExtensions><cbc:UBLVersionID>2.1</cbc:UBLVersionID><cbc:CustomizationID>TR1.2</cbc:CustomizationID>")
		' For fiscal type 3, an ordinary profile is replaced by TEMELFATURA, while the four listed
		' special profiles pass through unchanged. Example: belgeTipi "TICARIFATURA" with FisTuru
		' 3 gives TEMELFATURA, but "IHRACAT" with FisTuru 3 stays IHRACAT.
		If Not belgeTipi.In("YOLCUBERABERFATURA", "IHRACAT", "YATIRIMTESVIK", "IDIS") AndAlso _belge.FisTuru = 3 Then
			_rowFile.Add("<cbc:ProfileID>TEMELFATURA</cbc:ProfileID>")
		Else
			_rowFile.Add("<cbc:ProfileID>" & belgeTipi & "</cbc:ProfileID>")
		End If

		' The document number must come right after ProfileID and before CopyIndicator. Moving
		' this call moves the cbc:ID element in the output.
		GetBelgeNo()
		_rowFile.Add("<cbc:CopyIndicator>false</cbc:CopyIndicator>")
		_rowFile.Add("<cbc:UUID>" & _xmlDonus.Uid & "</cbc:UUID>")
		_rowFile.Add("<cbc:IssueDate>" & _xmlDonus.Tarih & "</cbc:IssueDate>")
		_rowFile.Add("<cbc:IssueTime>" & _belge.GetTimeString() & "</cbc:IssueTime>")
		_rowFile.Add("<cbc:InvoiceTypeCode>" & GetIncoiceCodeType() & "</cbc:InvoiceTypeCode>")

		' GetNote returns a ready-made fragment that is appended as a single line between the type
		' code and the currency.
		_rowFile.Add(GetNote())

		_rowFile.Add("<cbc:DocumentCurrencyCode>" & _belge.DovizAd & "</cbc:DocumentCurrencyCode>")

		If _belge.Alici.EFaturaTipId = Utility.Enumlar.BelgeGonderimSekli.SGK Then
			SgkAddAccountingCost()
		End If

		_rowFile.Add("<cbc:LineCountNumeric>" & fisDetayRowCount.ToString() & "</cbc:LineCountNumeric>")
		YatimTesvikBelgeNo()
		Iade()
		If _belge.Alici.EFaturaTipId = Utility.Enumlar.BelgeGonderimSekli.SGK Then
			SgkAddInvoicePeriod()
			AddSgkAdditionalDocumentReference()
		End If
	End Sub


	''' <summary>
	''' Applies only to investment-incentive recipients, and for them the certificate number is
	''' mandatory. It must be exactly six characters: "12345" throws, while "123456" yields a
	''' ContractDocumentReference with schemeID YTBNO and the certificate date.
	''' </summary>
	Private Sub YatimTesvikBelgeNo()
		If _belge.Alici.EFaturaTipId = Utility.Enumlar.BelgeGonderimSekli.YatirimTesvik Then
			If _belge.YatrimTesvikNo.ExNotEmpty() Then
				If _belge.YatrimTesvikNo.Length <> 6 Then
					Throw New Utility.UtilityException("Yatırım belge no 6 haneli olmalidir", "Xml.YatimTesvikBelgeNo", True)
				End If
				_rowFile.Add("<cac:ContractDocumentReference>")
				_rowFile.Add("<cbc:ID schemeID='YTBNO'>" & XmlMetin(_belge.YatrimTesvikNo) & "</cbc:ID>")
				_rowFile.Add("<cbc:IssueDate>" & _belge.GetDateYatirimTesvikString() & "</cbc:IssueDate>")
				_rowFile.Add("</cac:ContractDocumentReference>")
			Else
				Throw New Utility.UtilityException("Yatırım belge no ve tarihi girilmeli", "Xml.YatimTesvikBelgeNo", True)
			End If
		End If
	End Sub

	''' <summary>
	''' Line-level investment-incentive checks and output, again only for investment-incentive
	''' recipients. Spending type 1 needs a machine name. With exemption code 308 it also needs a
	''' serial ID and a sequence number.
	''' </summary>
	Private Sub AddYatirimTesvikSatir(s As Satir)
		If _belge.Alici.EFaturaTipId = Utility.Enumlar.BelgeGonderimSekli.YatirimTesvik Then
			If s.YatrimTesvikHarcama = 1 AndAlso s.YtbMakineAdi.ExEmpty() Then
				Throw New Utility.UtilityException("YTB Makine Adı boş geçilemez", "Xml.AddYatirimTesvikSatir", True)
			End If
			If s.YatrimTesvikHarcama = 1 AndAlso s.MuhafiyetKodu = 308 AndAlso s.YtbMakinaSerialID.ExEmpty() Then
				Throw New Utility.UtilityException("YTB Makine No boş geçilemez", "Xml.AddYatirimTesvikSatir", True)
			End If
			If s.YatrimTesvikHarcama = 1 AndAlso s.MuhafiyetKodu = 308 AndAlso s.YtbMakineSiraNo.ExEmpty() Then
				Throw New Utility.UtilityException("YTB Makine Sıra No boş geçilemez", "Xml.AddYatirimTesvikSatir", True)
			End If
			' For sub-types 18 and 21 the spending type fixes the exemption code: type 1 requires
			' 308 and type 2 requires 339. Other combinations pass this check unchanged.
			If _belge.FisAltTipi.In(18, 21) Then
				If s.YatrimTesvikHarcama = 1 AndAlso s.MuhafiyetKodu <> 308 Then
					Throw New Utility.UtilityException("Harcama tipi 1 iken muafiyet kodu 308 secilmeli", "Xml.AddYatirimTesvikSatir", True)
				End If
				If s.YatrimTesvikHarcama = 2 AndAlso s.MuhafiyetKodu <> 339 Then
					Throw New Utility.UtilityException("Harcama tipi 2 iken muafiyet kodu 339 secilmeli", "Xml.AddYatirimTesvikSatir", True)
				End If
			End If
			' The spending type becomes a two-digit classification code, so 1 becomes "01" and 12
			' stays "12". Zero or a negative value throws instead of writing a code.
			If s.YatrimTesvikHarcama > 0 Then
				_rowFile.Add("<cac:CommodityClassification>")
				_rowFile.Add("<cbc:ItemClassificationCode>" & s.YatrimTesvikHarcama.ToString().PadLeft(2, "0"c) & "</cbc:ItemClassificationCode>")
				_rowFile.Add("</cac:CommodityClassification>")
			Else
				Throw New Utility.UtilityException("YTB Harcama türü secilmeli", "Xml.SatirGetIncoiceCodeType", True)
			End If
			' ItemInstance is written when at least one of the trace and serial values is present,
			' and each child element appears only if its own value is non-empty.
			If s.YtbMakineSiraNo.ExNotEmpty() OrElse s.YtbMakinaSerialID.ExNotEmpty() Then
				_rowFile.Add("<cac:ItemInstance>")
				If s.YtbMakineSiraNo.ExNotEmpty() Then
					_rowFile.Add("<cbc:ProductTraceID>" & XmlMetin(s.YtbMakineSiraNo) & "</cbc:ProductTraceID>")
				End If
				If s.YtbMakinaSerialID.ExNotEmpty() Then
					_rowFile.Add("<cbc:SerialID>" & XmlMetin(s.YtbMakinaSerialID) & "</cbc:SerialID>")
				End If
				_rowFile.Add("</cac:ItemInstance>")
			End If
		End If
	End Sub


	''' <summary>
	''' Chooses the stylesheet named in the processing instruction. The sender's Xslt setting is
	''' used only if it is non-empty and contains ".xslt", so "ozel.xslt" is kept while "ozel.xsl"
	''' falls back to general.xslt.
	''' </summary>
	Private Sub AddXslt()

		Dim path As String = "general.xslt"

		If _gonderici.Xslt.ExNotEmpty() AndAlso _gonderici.Xslt.Contains(".xslt") Then
			path = _gonderici.Xslt
		End If

		_rowFile.Add("<?xml-stylesheet type='text/xsl' href='" & path & "'?>")
	End Sub

	''' <summary>
	''' Writes three SGK references: taxpayer code, taxpayer name and file number. Each gets a new
	''' GUID as its ID and the document date. Its values and descriptions come from the Sgk*
	''' helpers.
	''' </summary>
	Private Sub AddSgkAdditionalDocumentReference()
		_rowFile.Add("<cac:AdditionalDocumentReference>")
		_rowFile.Add("<cbc:ID>" & Guid.NewGuid().ToString() & "</cbc:ID>")
		_rowFile.Add("<cbc:IssueDate>" & _belge.GetDateString() & "</cbc:IssueDate>")
		_rowFile.Add("<cbc:DocumentTypeCode>MUKELLEF_KODU</cbc:DocumentTypeCode>")
		_rowFile.Add("<cbc:DocumentType>" & SgkMukellefKod() & "</cbc:DocumentType>")
		_rowFile.Add("<cbc:DocumentDescription>" & SgkMukellefKodAciklma() & "</cbc:DocumentDescription>")
		_rowFile.Add("</cac:AdditionalDocumentReference>")

		_rowFile.Add("<cac:AdditionalDocumentReference>")
		_rowFile.Add("<cbc:ID>" & Guid.NewGuid().ToString() & "</cbc:ID>")
		_rowFile.Add("<cbc:IssueDate>" & _belge.GetDateString() & "</cbc:IssueDate>")
		_rowFile.Add("<cbc:DocumentTypeCode>MUKELLEF_ADI</cbc:DocumentTypeCode>")
		_rowFile.Add("<cbc:DocumentType>" & SgkMukellefAd() & "</cbc:DocumentType>")
		_rowFile.Add("<cbc:DocumentDescription>" & SgkMukellefAdAciklma() & "</cbc:DocumentDescription>")
		_rowFile.Add("</cac:AdditionalDocumentReference>")

		_rowFile.Add("<cac:AdditionalDocumentReference>")
		_rowFile.Add("<cbc:ID>" & Guid.NewGuid().ToString() & "</cbc:ID>")
		_rowFile.Add("<cbc:IssueDate>" & _belge.GetDateString() & "</cbc:IssueDate>")
		_rowFile.Add("<cbc:DocumentTypeCode>DOSYA_NO</cbc:DocumentTypeCode>")
		_rowFile.Add("<cbc:DocumentType>" & SgkMukellefDosyaNo() & "</cbc:DocumentType>")
		_rowFile.Add("<cbc:DocumentDescription>" & SgkMukellefDosyaNoAciklma() & "</cbc:DocumentDescription>")
		_rowFile.Add("</cac:AdditionalDocumentReference>")
	End Sub

	''' <summary>
	''' "_ID" acts as a marker telling the builder to use the internal numeric Id as the invoice
	''' number. Any other value is escaped and written as given.
	''' </summary>
	Private Sub GetBelgeNo()
		If _belge.EBelgeNo.Equals("_ID") Then
			_rowFile.Add("<cbc:ID>" & _belge.Id.ToString() & "</cbc:ID>")
		Else
			_rowFile.Add("<cbc:ID>" & XmlMetin(_belge.EBelgeNo) & "</cbc:ID>")
		End If
	End Sub


	''' <summary>
	''' Header for the e-archive path. It differs from the e-invoice header in three ways: ProfileID
	''' is always written as passed, there are no SGK sections, and investment-incentive recipients
	''' must use sub-type 20, 21 or 22.
	''' </summary>
	Private Sub AddFisBilgileriArsiv(belgeTipi As String, fisDetayRowCount As Integer)
		AddXslt()

		_rowFile.Add("<Invoice xmlns='urn:oasis:names:specification:ubl:schema:xsd:Invoice-2' xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance' xmlns:cac='urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2' xmlns:ext='urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2' xmlns:ds='http://www.w3.org/2000/09/xmldsig#' xmlns:xades='http://uri.etsi.org/01903/v1.3.2#' xmlns:cbc='urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2'>")
		_rowFile.Add("<ext:UBLExtensions><ext:UBLExtension><ext:ExtensionContent/></ext:UBLExtension></ext:UBLExtensions><cbc:UBLVersionID>2.1</cbc:UBLVersionID><cbc:CustomizationID>TR1.2</cbc:CustomizationID>")
		_rowFile.Add("<cbc:ProfileID>" & belgeTipi & "</cbc:ProfileID>")
		GetBelgeNo()
		_rowFile.Add("<cbc:CopyIndicator>false</cbc:CopyIndicator>")
		_rowFile.Add("<cbc:UUID>" & _xmlDonus.Uid & "</cbc:UUID>")
		_rowFile.Add("<cbc:IssueDate>" & _xmlDonus.Tarih & "</cbc:IssueDate>")
		_rowFile.Add("<cbc:IssueTime>" & _belge.GetTimeString() & "</cbc:IssueTime>")
		' This check runs after the header lines are already in _rowFile but before
		' GetIncoiceCodeType. As a result, the type code is only computed for investment-incentive
		' documents that have an allowed sub-type.
		If _belge.Alici.EFaturaTipId = Utility.Enumlar.BelgeGonderimSekli.YatirimTesvik AndAlso Not _belge.FisAltTipi.In(20, 21, 22) Then
			Throw New Utility.UtilityException("Alt belgetipi seçılmelş", "Xml.AddFisBilgileriArsiv", True)
		End If
		_rowFile.Add("<cbc:InvoiceTypeCode>" & GetIncoiceCodeType() & "</cbc:InvoiceTypeCode>")

		_rowFile.Add(GetNote())

		_rowFile.Add("<cbc:DocumentCurrencyCode>" & _belge.DovizAd & "</cbc:DocumentCurrencyCode>")

		_rowFile.Add("<cbc:LineCountNumeric>" & fisDetayRowCount.ToString() & "</cbc:LineCountNumeric>")
		YatimTesvikBelgeNo()
		Iade()
	End Sub


	''' <summary>
	''' Return references are added for sub-type 16 or fiscal type 3, and never otherwise. The first
	''' purchase number and date are mandatory, and each missing one throws with its own message.
	''' </summary>
	Private Sub Iade()


		If _belge.FisAltTipi = 16 OrElse _belge.FisTuru = 3 Then
			If _belge.AlisBelgeNo.ExEmpty() Then
				Throw New Utility.UtilityException(" Alış belge numarası girmediniz ", "Xml.Iade", True)
			End If
			If _belge.AlisBelgeTarihi.ExEmpty Then
				Throw New Utility.UtilityException(" Alış tarihi girmediniz ", "Xml.Iade", True)
			End If
			AddBillingReference(_belge.AlisBelgeNo, _belge.GetAlisDateString())


			' References two through five are optional. Each is added only when both its number
			' and its date are filled, so a number without a date is skipped silently rather than
			' rejected.
			If Not _belge.AlisBelgeNo2.ExEmpty AndAlso Not _belge.AlisBelgeTarihi2.ExEmpty Then
				AddBillingReference(_belge.AlisBelgeNo2, _belge.GetAlisDateString2())
			End If
			If Not _belge.AlisBelgeNo3.ExEmpty AndAlso Not _belge.AlisBelgeTarihi3.ExEmpty Then
				AddBillingReference(_belge.AlisBelgeNo3, _belge.GetAlisDateString3())
			End If
			If Not _belge.AlisBelgeNo4.ExEmpty AndAlso Not _belge.AlisBelgeTarihi4.ExEmpty Then
				AddBillingReference(_belge.AlisBelgeNo4, _belge.GetAlisDateString4())
			End If
			If Not _belge.AlisBelgeNo5.ExEmpty AndAlso Not _belge.AlisBelgeTarihi5.ExEmpty Then
				AddBillingReference(_belge.AlisBelgeNo5, _belge.GetAlisDateString5())
			End If
		End If
	End Sub

	''' <summary>
	''' Emits one BillingReference marked as a return (IADE) against an invoice. The number is
	''' escaped, but the date is inserted as given, so callers pass an already formatted date
	''' string.
	''' </summary>
	Private Sub AddBillingReference(belgeNo As String, belgeTarihi As String)
		_rowFile.Add("<cac:BillingReference>")
		_rowFile.Add("<cac:InvoiceDocumentReference>")
		_rowFile.Add("<cbc:ID>" & XmlMetin(belgeNo) & "</cbc:ID>")
		_rowFile.Add("<cbc:IssueDate>" & belgeTarihi & "</cbc:IssueDate>")
		_rowFile.Add("<cbc:DocumentTypeCode>IADE</cbc:DocumentTypeCode>")
		_rowFile.Add("<cbc:DocumentType>Fatura</cbc:DocumentType>")
		_rowFile.Add("</cac:InvoiceDocumentReference>")
		_rowFile.Add("</cac:BillingReference>")
	End Sub

	''' <summary>
	''' Turns any value into text that is safe inside element content by escaping the XML special
	''' characters. Nothing becomes an empty string through Convert.ToString, so a missing value
	''' produces an empty element instead of an exception.
	''' </summary>
	Private Shared Function XmlMetin(deger As Object) As String
		Return SecurityElement.Escape(Convert.ToString(deger))
	End Function

End Class
