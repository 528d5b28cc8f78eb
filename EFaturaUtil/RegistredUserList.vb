' Declares the XmlSerializer mapping for a UserList XML document. Each User carries identity
' fields and one Documents wrapper holding one Document, whose repeated Alias entries record names
' with creation and deletion times.
Imports System.Xml.Serialization
<XmlRoot(ElementName:="Alias")>
Public Class [Alias]
	<XmlElement(ElementName:="Name")>
	Public Property Name As String
	<XmlElement(ElementName:="CreationTime")>
	Public Property CreationTime As Date
	''' <summary>
	''' Date is not nullable, so a missing DeletionTime element leaves the default Date value.
	''' </summary>
	<XmlElement(ElementName:="DeletionTime")>
	Public Property DeletionTime As Date
End Class

<XmlRoot(ElementName:="Document")>
Public Class Document
	''' <summary>
	''' Applied to a list, XmlElement maps repeated Alias elements sitting directly inside Document,
	''' with no wrapping element.
	''' </summary>
	<XmlElement(ElementName:="Alias")>
	Public Property [Alias] As List(Of [Alias])
	<XmlAttribute(AttributeName:="type")>
	Public Property Type As String
	''' <summary>
	''' XmlText captures Document's own text content alongside its Alias children.
	''' </summary>
	<XmlText>
	Public Property Text As String
End Class

<XmlRoot(ElementName:="Documents")>
Public Class Documents
	<XmlElement(ElementName:="Document")>
	Public Property Document As Document
End Class

<XmlRoot(ElementName:="User")>
Public Class User
	<XmlElement(ElementName:="Identifier")>
	Public Property Identifier As String
	<XmlElement(ElementName:="Title")>
	Public Property Title As String
	<XmlElement(ElementName:="Type")>
	Public Property Type As String
	<XmlElement(ElementName:="FirstCreationTime")>
	Public Property FirstCreationTime As Date
	<XmlElement(ElementName:="AccountType")>
	Public Property AccountType As String
	<XmlElement(ElementName:="Documents")>
	Public Property Documents As Documents
End Class

<XmlRoot(ElementName:="UserList")>
Public Class UserList
	<XmlElement(ElementName:="User")>
	Public Property User As List(Of User)
End Class
