' Asks for contract information for one exchange, and its only wire payload is ExchangeID.
' ResetExchangeID is cleared by InitMessageData but is neither serialized nor put in the XML, so
' its value stays on the local object. Unlike the sibling messages, the string uses
' BinaryWriter.Write(String) and BinaryReader.ReadString, which use a 7-bit-encoded length prefix
' followed by UTF-8 bytes.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Xml

Public Class MsgContractRequest
	Inherits Message
	Private Const mciMessageVersion As Short = 1

#Region " Message Fields "

	Public Sub New()
		MyBase.New(MessageType.ContractRequest, MessageCategory.Depth, mciMessageVersion)
	End Sub
	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.ContractRequest, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub

	Protected Overrides Sub InitMessageData()
		msExchangeID = ""
		mbResetExchangeID = False
	End Sub


	Private msExchangeID As String

	Public Property ExchangeID As String
		Get
			Return msExchangeID
		End Get
		Set(ByVal Value As String)
			msExchangeID = Value
		End Set
	End Property

	Private mbResetExchangeID As Boolean

	Public Property ResetExchangeID As Boolean
		Get
			Return mbResetExchangeID
		End Get
		Set(ByVal Value As Boolean)
			mbResetExchangeID = Value
		End Set
	End Property

#End Region
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim oMemoryStream As MemoryStream = New MemoryStream
		Dim oBinaryWriter As BinaryWriter = New BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)
		' BinaryWriter.Write throws on a Nothing string, so the field goes through IfNull with an
		' empty-string fallback.
		oBinaryWriter.Write(IfNull(msExchangeID, ""))
		Return oMemoryStream.ToArray
	End Function
	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim oMemoryStream As MemoryStream = New MemoryStream(pbData)
		Dim oBinaryReader As BinaryReader = New BinaryReader(oMemoryStream, System.Text.Encoding.UTF8)
		' This must stay ReadString rather than ReadShortString, to match the Write(String) format
		' used in BuildMessageBytes.
		msExchangeID = oBinaryReader.ReadString
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim oXMLDoc As XmlDocument = New XmlDocument
		Dim oNode As XmlNode
		oNode = oXMLDoc.AppendChild(oXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, ""))

		SaveAttribute(oNode, "ExchangeID", ExchangeID)
		' Finally: return the XML String
		Return oNode.OuterXml
	End Function
#Region "Message-Specific Functions"
#End Region
End Class
