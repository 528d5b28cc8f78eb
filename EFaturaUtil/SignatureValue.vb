' Holds prebuilt UBL cac:Signature XML blocks, each stored as a list with one tag per string,
' chosen by the integrator passed to the constructor. The parameterized constructor empties all
' three lists, then calls the private Add methods for that integrator. Each Add method clears its
' own list again and appends one complete, balanced Signature element. That element carries fixed
' party identifiers, a postal address and a DigitalSignatureAttachment reference URI. An unmatched
' integrator, or the parameterless constructor, leaves every list empty.
Imports Utility

Public Class SignatureValue
	''' <summary>
	''' Filled by either integrator branch, so its lines depend on which integrator was passed.
	''' </summary>
	Public Signature As New List(Of String)
	''' <summary>
	''' Filled only in the branch checked first in the constructor; it stays empty for the ElseIf
	''' branch.
	''' </summary>
	Public SignatureIrsaliye As New List(Of String)
	Public SignatureMustahsil As New List(Of String)
	''' <summary>
	''' A single fixed fragment rather than a list; no constructor changes it, whatever the
	''' integrator.
	''' </summary>
	Public EArsivExtensionContent As String = "<n4:auto-generated_for_wildcard/>" 'Digital Planet

    ''' <summary>
    ''' No Add method runs, so all three lists stay empty.
    ''' </summary>
    Public Sub New()

	End Sub
    ''' <summary>
    ''' The Clear calls only matter if the lists already hold lines; on a new instance the field
    ''' initializers have just created them empty.
    ''' </summary>
    Public Sub New(ByVal firma As Enumlar.Entegratorler)
        Signature.Clear()
        SignatureIrsaliye.Clear()
        SignatureMustahsil.Clear()
        ' The first branch fills all three lists, while the ElseIf branch fills only Signature.
        If firma = Enumlar.Entegratorler.DIGITAL_PLANET Then
            AddSignatureDigitalPlanet()
            AddSignatureDigitalPlanetIrsaliye()
            AddSignatureDigitalPlanetMustahsil()
        ElseIf firma = Enumlar.Entegratorler.KolaySoft Then
            AddSignatureKolaySoft()
        End If
    End Sub

    ''' <summary>
    ''' Address parts without a value are written as self-closing tags. The same identifier appears
    ''' twice: once as the signature ID with scheme VKN_TCKN and once as the party ID with scheme
    ''' VKN.
    ''' </summary>
    Private Sub AddSignatureKolaySoft()
		Signature.Clear()
		Signature.Add("<cac:Signature>")
		Signature.Add("<cbc:ID schemeID='VKN_TCKN'>4620553774</cbc:ID>")
		Signature.Add("<cac:SignatoryParty>")
		Signature.Add("<cac:PartyIdentification>")
		Signature.Add("<cbc:ID schemeID='VKN'>4620553774</cbc:ID>")
		Signature.Add("</cac:PartyIdentification>")
		Signature.Add("<cac:PostalAddress>")
		Signature.Add("<cbc:Room/>")
		Signature.Add("<cbc:StreetName/>")
		Signature.Add("<cbc:BuildingName/>")
		Signature.Add("<cbc:BuildingNumber/>")
		Signature.Add("<cbc:CitySubdivisionName>cankaya</cbc:CitySubdivisionName>")
		Signature.Add("<cbc:CityName>Ankara</cbc:CityName>")
		Signature.Add("<cbc:PostalZone/>")
		Signature.Add("<cbc:Region/>")
		Signature.Add("<cac:Country>")
		Signature.Add("<cbc:Name>Türkiye</cbc:Name>")
		Signature.Add("</cac:Country>")
		Signature.Add("</cac:PostalAddress>")
		Signature.Add("</cac:SignatoryParty>")
		Signature.Add("<cac:DigitalSignatureAttachment>")
		Signature.Add("<cac:ExternalReference>")
		' A URI starting with # points to an element id within the same XML document rather than
		' to an external resource.
		Signature.Add("<cbc:URI>#Signature_GIB2016000035829</cbc:URI>")
		Signature.Add("</cac:ExternalReference>")
		Signature.Add("</cac:DigitalSignatureAttachment>")
		Signature.Add("</cac:Signature>")
	End Sub

	''' <summary>
	''' A shorter block than the one built for Signature in this branch: it has no PartyName,
	''' PartyTaxScheme or Contact, and its BuildingNumber holds 0 instead of being empty.
	''' </summary>
	Private Sub AddSignatureDigitalPlanetIrsaliye()
		SignatureIrsaliye.Clear()
		SignatureIrsaliye.Add("<cac:Signature>")
		SignatureIrsaliye.Add("<cbc:ID schemeID='VKN_TCKN'>2650702563</cbc:ID>")
		SignatureIrsaliye.Add("<cac:SignatoryParty>")
		SignatureIrsaliye.Add("<cac:PartyIdentification>")
		SignatureIrsaliye.Add("<cbc:ID schemeID='VKN'>2650702563</cbc:ID>")
		SignatureIrsaliye.Add("</cac:PartyIdentification>")
		SignatureIrsaliye.Add("<cac:PostalAddress>")
		SignatureIrsaliye.Add("<cbc:BuildingNumber>0</cbc:BuildingNumber>")
		SignatureIrsaliye.Add("<cbc:CitySubdivisionName>ESENLER</cbc:CitySubdivisionName>")
		SignatureIrsaliye.Add("<cbc:CityName>İstanbul</cbc:CityName>")
		SignatureIrsaliye.Add("<cac:Country>")
		SignatureIrsaliye.Add("<cbc:Name>Türkiye</cbc:Name>")
		SignatureIrsaliye.Add("</cac:Country>")
		SignatureIrsaliye.Add("</cac:PostalAddress>")
		SignatureIrsaliye.Add("</cac:SignatoryParty>")
		SignatureIrsaliye.Add("<cac:DigitalSignatureAttachment>")
		SignatureIrsaliye.Add("<cac:ExternalReference>")
		SignatureIrsaliye.Add("<cbc:URI>#Sign-Id-SignatureId-EIR2020000000115</cbc:URI>")
		SignatureIrsaliye.Add("</cac:ExternalReference>")
		SignatureIrsaliye.Add("</cac:DigitalSignatureAttachment>")
		SignatureIrsaliye.Add("</cac:Signature>")
	End Sub

	''' <summary>
	''' The fullest variant adds PartyName, PartyTaxScheme and an empty Contact/Telephone. These
	''' children stay in the UBL party sequence of identification, name, address, tax scheme and
	''' contact, because schema validation checks element order.
	''' </summary>
	Private Sub AddSignatureDigitalPlanet()
		Signature.Clear()
		Signature.Add("<cac:Signature>")
		Signature.Add("<cbc:ID schemeID='VKN_TCKN'>2650167841</cbc:ID>")
		Signature.Add("<cac:SignatoryParty>")
		Signature.Add("<cac:PartyIdentification>")
		Signature.Add("<cbc:ID schemeID='VKN'>2650167841</cbc:ID>")
		Signature.Add("</cac:PartyIdentification>")
		Signature.Add("<cac:PartyName>")
		Signature.Add("<cbc:Name>Digital Planet Limited A.S</cbc:Name>")
		Signature.Add("</cac:PartyName>")
		Signature.Add("<cac:PostalAddress>")
		Signature.Add("<cbc:ID/>")
		Signature.Add("<cbc:StreetName/>")
		Signature.Add("<cbc:CitySubdivisionName>ESENLER</cbc:CitySubdivisionName>")
		Signature.Add("<cbc:CityName>İstanbul</cbc:CityName>")
		Signature.Add("<cac:Country>")
		Signature.Add("<cbc:Name>Türkiye</cbc:Name>")
		Signature.Add("</cac:Country>")
		Signature.Add("</cac:PostalAddress>")
		Signature.Add("<cac:PartyTaxScheme>")
		Signature.Add("<cac:TaxScheme>")
		Signature.Add("<cbc:Name>Esenler VD</cbc:Name>")
		Signature.Add("</cac:TaxScheme>")
		Signature.Add("</cac:PartyTaxScheme>")
		Signature.Add("<cac:Contact>")
		Signature.Add("<cbc:Telephone/>")
		Signature.Add("</cac:Contact>")
		Signature.Add("</cac:SignatoryParty>")
		Signature.Add("<cac:DigitalSignatureAttachment>")
		Signature.Add("<cac:ExternalReference>")
		Signature.Add("<cbc:URI>#Sign-Id-SignatureId-DTP2015000000019</cbc:URI>")
		Signature.Add("</cac:ExternalReference>")
		Signature.Add("</cac:DigitalSignatureAttachment>")
		Signature.Add("</cac:Signature>")
	End Sub

	''' <summary>
	''' Uses a different party identifier from the Signature block but repeats its reference URI.
	''' Here CitySubdivisionName, CityName and PostalZone hold digit strings rather than place
	''' names.
	''' </summary>
	Private Sub AddSignatureDigitalPlanetMustahsil()
		SignatureMustahsil.Clear()
		SignatureMustahsil.Add("<cac:Signature>")
		SignatureMustahsil.Add("<cbc:ID schemeID='VKN_TCKN'>3820222140</cbc:ID>")
		SignatureMustahsil.Add("<cac:SignatoryParty>")
		SignatureMustahsil.Add("<cac:PartyIdentification>")
		SignatureMustahsil.Add("<cbc:ID schemeID='VKN'>3820222140</cbc:ID>")
		SignatureMustahsil.Add("</cac:PartyIdentification>")
		SignatureMustahsil.Add("<cac:PartyName>")
		SignatureMustahsil.Add("<cbc:Name>EVE ELEKTRONIK HIZMETLER VE TICARET ANONIM SIRKETI</cbc:Name>")
		SignatureMustahsil.Add("</cac:PartyName>")
		SignatureMustahsil.Add("<cac:PostalAddress>")
		SignatureMustahsil.Add("<cbc:BuildingNumber>0</cbc:BuildingNumber>")
		SignatureMustahsil.Add("<cbc:CitySubdivisionName>2016</cbc:CitySubdivisionName>")
		SignatureMustahsil.Add("<cbc:CityName>34</cbc:CityName>")
		SignatureMustahsil.Add("<cbc:PostalZone>34200</cbc:PostalZone>")
		SignatureMustahsil.Add("<cac:Country>")
		SignatureMustahsil.Add("<cbc:Name>Türkiye</cbc:Name>")
		SignatureMustahsil.Add("</cac:Country>")
		SignatureMustahsil.Add("</cac:PostalAddress>")
		SignatureMustahsil.Add("</cac:SignatoryParty>")
		SignatureMustahsil.Add("<cac:DigitalSignatureAttachment>")
		SignatureMustahsil.Add("<cac:ExternalReference>")
		SignatureMustahsil.Add("<cbc:URI>#Sign-Id-SignatureId-DTP2015000000019</cbc:URI>")
		SignatureMustahsil.Add("</cac:ExternalReference>")
		SignatureMustahsil.Add("</cac:DigitalSignatureAttachment>")
		SignatureMustahsil.Add("</cac:Signature>")
	End Sub

End Class
