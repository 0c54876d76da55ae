' Requests a snapshot of one contract, choosing what to include and narrowing the request by
' expiry and strategy type. InitMessageData gives each new instance a fresh upper-case GUID string
' as its RequestID. BuildMessageBytes always writes every field at version 3. ParseMessageBytes
' reads Group and Delayed only when the received MessageVersion is high enough, so older, shorter
' payloads still parse.
Option Explicit On

Imports System.IO
Imports System.Xml

Public Class MsgContractSnapshotRequest
	Inherits Message
	''' <summary>
	''' The parser reads Group only above version 1 and Delayed only above 2, so version 3 is the
	''' first version whose payload carries both.
	''' </summary>
	Private Const mciMessageVersion As Short = 3
#Region " Message Fields "
	Public RequestID As String
	Public ExchangeID As String
	Public ContractID As String
	Public ExpiryDate As Integer
	Public StrategyType As StrategyType
	Public Include As SnapshotInclude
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
		MyBase.New(MessageType.ContractSnapshotRequest, MessageCategory.Depth, mciMessageVersion)
	End Sub
	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.ContractSnapshotRequest, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub
	Protected Overrides Sub InitMessageData()
		RequestID = UCase(System.Guid.NewGuid.ToString)
		ExchangeID = ""
		ContractID = ""
		ExpiryDate = 0
		' StrategyType defaults to -1 rather than 0, and its value is written with IntSize.Byte
		' width.
		StrategyType = -1
		Include = 0
		Group = ""
		Delayed = False
	End Sub
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim oMemoryStream As MemoryStream = New MemoryStream
		Dim oBinaryWriter As BinaryWriter = New BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)

		WriteShortString(oBinaryWriter, RequestID)
		WriteShortString(oBinaryWriter, ExchangeID)
		WriteShortString(oBinaryWriter, ContractID)
		' ExpiryDate and Include are fixed four-byte Int32 values, unlike the length-prefixed
		' strings, and they must be read back with ReadInt32.
		oBinaryWriter.Write(ExpiryDate)
		WriteInt(oBinaryWriter, System.Convert.ToInt32(StrategyType), IntSize.Byte)
		oBinaryWriter.Write(System.Convert.ToInt32(Include))
		WriteShortString(oBinaryWriter, Group)
		WriteBoolean(oBinaryWriter, Delayed)

		Return oMemoryStream.ToArray
	End Function
	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim oMemoryStream As MemoryStream = New MemoryStream(pbData)
		Dim oBinaryReader As BinaryReader = New BinaryReader(oMemoryStream, System.Text.Encoding.UTF8)

		RequestID = ReadShortString(oBinaryReader)
		ExchangeID = ReadShortString(oBinaryReader)
		ContractID = ReadShortString(oBinaryReader)
		ExpiryDate = oBinaryReader.ReadInt32
		StrategyType = ReadInt(oBinaryReader, IntSize.Byte)
		Include = oBinaryReader.ReadInt32
		' For example, a version-1 payload ends after Include, so Group becomes "" and Delayed
		' becomes False without reading further. A version-2 payload reads Group but not Delayed.
		If MessageVersion > 1 Then
			Group = ReadShortString(oBinaryReader)
		Else
			Group = ""
		End If
		If MessageVersion > 2 Then
			Delayed = ReadBoolean(oBinaryReader)
		Else
			Delayed = False
		End If
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim oXMLDoc As XmlDocument = New XmlDocument
		Dim oNode As XmlNode
		oNode = oXMLDoc.AppendChild(oXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, ""))
		SaveAttribute(oNode, "RequestID", RequestID)
		SaveAttribute(oNode, "ExchangeID", ExchangeID)
		SaveAttribute(oNode, "ContractID", ContractID)
		SaveAttribute(oNode, "Group", Group)
		SaveAttribute(oNode, "ExpiryDate", ExpiryDate)
		SaveAttribute(oNode, "StrategyType", StrategyType)
		' Include is stored by its enum name text, while StrategyType is passed to SaveAttribute
		' as the enum itself.
		SaveAttribute(oNode, "Include", Include.ToString)
		SaveAttribute(oNode, "Delayed", Delayed)
		Return oNode.OuterXml
	End Function
#Region "Message-Specific Functions"
#End Region
End Class
