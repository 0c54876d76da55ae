' Carries a request to start or stop quote delivery for one contract on one exchange, along with a
' group name and a delayed flag. InitMessageData resets the public fields to empty strings and
' False. BuildMessageBytes writes the five fields in a fixed order, and ParseMessageBytes reads
' them back in that same order, so the two methods must change together. BuildMessageXML produces
' a readable element named after the message type, with one attribute per field.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Xml

Public Class MsgContractQuoteSubscribe
	Inherits Message
	''' <summary>
	''' The parameterless constructor stamps outgoing messages with this version, and the parsing
	''' constructor passes it to the base alongside the received version.
	''' </summary>
	Private Const mciMessageVersion As Short = 1
#Region " Message Fields "
	Public ExchangeID As String
	Public ContractID As String
	Public Subscribe As Boolean
	''' <summary>
	''' The group name for the quote, messages with the same group name will be sent together
	''' </summary>
	Public Group As String
	''' <summary>
	''' Whether the response should be delayed
	''' </summary>
	Public Delayed As Boolean
#End Region
	Public Sub New()
		MyBase.New(MessageType.ContractQuoteSubscribe, MessageCategory.Depth, mciMessageVersion)
	End Sub
	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.ContractQuoteSubscribe, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub
	Protected Overrides Sub InitMessageData()
		ExchangeID = ""
		ContractID = ""
		Subscribe = False
		Group = ""
		Delayed = False
	End Sub
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim oMemoryStream As MemoryStream = New MemoryStream
		Dim oBinaryWriter As BinaryWriter = New BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)

		WriteShortString(oBinaryWriter, ExchangeID)
		WriteShortString(oBinaryWriter, ContractID)
		' Subscribe sits between ContractID and Group in the byte layout, and the read at the
		' matching position in ParseMessageBytes depends on that.
		WriteBoolean(oBinaryWriter, Subscribe)
		WriteShortString(oBinaryWriter, Group)
		WriteBoolean(oBinaryWriter, Delayed)
		Return oMemoryStream.ToArray
	End Function
	''' <summary>
	''' There is no MessageVersion branch here, so every payload must contain all five fields.
	''' </summary>
	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim oMemoryStream As MemoryStream = New MemoryStream(pbData)
		Dim oBinaryReader As BinaryReader = New BinaryReader(oMemoryStream, System.Text.Encoding.UTF8)
		ExchangeID = ReadShortString(oBinaryReader)
		ContractID = ReadShortString(oBinaryReader)
		Subscribe = ReadBoolean(oBinaryReader)
		Group = ReadShortString(oBinaryReader)
		Delayed = ReadBoolean(oBinaryReader)
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim oXMLDoc As XmlDocument = New XmlDocument
		Dim oNode As XmlNode
		oNode = oXMLDoc.AppendChild(oXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, ""))
		SaveAttribute(oNode, "ExchangeID", ExchangeID)
		SaveAttribute(oNode, "ContractID", ContractID)
		SaveAttribute(oNode, "Group", Group)
		SaveAttribute(oNode, "Delayed", Delayed)
		SaveAttribute(oNode, "Subscribe", Subscribe)
		' Finally: return the XML String
		Return oNode.OuterXml
	End Function
#Region "Message-Specific Functions"
#End Region
End Class
