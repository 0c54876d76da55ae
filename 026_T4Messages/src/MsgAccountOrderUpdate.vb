' Reports one order's new status for one account, as three strings, an Int32 status code and a
' detail string, with an XML view of the same fields.
Option Explicit On 

Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Special message for T4 in case of a single order update for an account
''' </summary>
''' <remarks>
''' </remarks>
Public Class MsgAccountOrderUpdate

	Inherits Message

	Private Const mciMessageVersion As Short = 1
	Public AccountID As String
	Public UniqueID As String
	Public MarketID As String
	Public Status As OrderStatus
	Public StatusDetail As String

	Public Sub New()
		' This message is filed under the Order category, not Account like the other account
		' messages.
		MyBase.New(MessageType.AccountOrderUpdate, MessageCategory.Order, mciMessageVersion)
	End Sub					' New

	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.AccountOrderUpdate, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub					' New

	Protected Overrides Sub InitMessageData()

		AccountID = ""
		UniqueID = ""
		MarketID = ""
		StatusDetail = ""

	End Sub					' InitMessageData

	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim oStream As New MemoryStream
		Dim oWriter As New BinaryWriter(oStream, System.Text.Encoding.UTF8)


		oWriter.Write(Message.IfNull(AccountID, ""))

		oWriter.Write(Message.IfNull(UniqueID, ""))

		oWriter.Write(Message.IfNull(MarketID, ""))

		' The status enum is written as a 4-byte Int32 and read back into the enum directly.
		oWriter.Write(Convert.ToInt32(Status))

		oWriter.Write(Message.IfNull(StatusDetail, ""))

		Return oStream.ToArray

	End Function					' BuildMessageBytes

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

		Dim oStream As New MemoryStream(pbData)
		Dim oReader As New BinaryReader(oStream, System.Text.Encoding.UTF8)
		' Both AccountID and UniqueID are upper-cased on read; MarketID and StatusDetail keep
		' their case.
		AccountID = UCase(oReader.ReadString)
		UniqueID = UCase(oReader.ReadString)

		MarketID = oReader.ReadString

		Status = oReader.ReadInt32

		StatusDetail = oReader.ReadString

	End Sub					' ParseMessageBytes

	Protected Overrides Function BuildMessageXML() As String

		Dim oDoc As New XmlDocument
		Dim oRootNode As XmlNode

		oRootNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")

		oDoc.AppendChild(oRootNode)

		XMLUtil.SaveAttribute(oRootNode, "AccountID", AccountID)
		' Attribute order here differs from the byte order, which is harmless since XML attributes
		' are unordered.
		XMLUtil.SaveAttribute(oRootNode, "MarketID", MarketID)
		XMLUtil.SaveAttribute(oRootNode, "UniqueID", UniqueID)
		XMLUtil.SaveAttribute(oRootNode, "Status", Status.ToString)
		XMLUtil.SaveAttribute(oRootNode, "StatusDetail", StatusDetail)

		Return oRootNode.OuterXml

	End Function					' BuildMessageXML

End Class					' MsgAccountOrderUpdate
