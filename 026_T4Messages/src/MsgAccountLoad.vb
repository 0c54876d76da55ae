' Asks for one account to be loaded or unloaded, with a bytes layout of AccountID, a reserved
' empty string and a one-byte Boolean, plus an XML view of the same two values.
Option Explicit On 

Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Message used to (un)load a bank
''' </summary>
''' <remarks>
''' </remarks>
Public Class MsgAccountLoad

	Inherits Message

	Private Const mciMessageVersion As Short = 1
	Public AccountID As String
	Public Load As Boolean

	Public Sub New()
		MyBase.New(MessageType.AccountLoad, MessageCategory.Account, mciMessageVersion)
	End Sub					' New

	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.AccountLoad, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub					' New

	Protected Overrides Sub InitMessageData()

		AccountID = ""
		Load = True

	End Sub					' InitMessageData

	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim oStream As New MemoryStream
		Dim oWriter As New BinaryWriter(oStream, System.Text.Encoding.UTF8)


		oWriter.Write(Message.IfNull(AccountID, ""))

		' This empty string holds a fixed slot in the layout; ParseMessageBytes reads it and
		' throws it away, so both sides must keep it.
		oWriter.Write("")

		' The Boolean is written as a single byte, read back with ReadBoolean.
		oWriter.Write(Load)

		Return oStream.ToArray

	End Function					' BuildMessageBytes

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

		Dim oStream As New MemoryStream(pbData)
		Dim oReader As New BinaryReader(oStream, System.Text.Encoding.UTF8)
		' The AccountID is upper-cased on read, though it was written as stored.
		AccountID = UCase(oReader.ReadString)

		oReader.ReadString()

		Load = oReader.ReadBoolean

	End Sub					' ParseMessageBytes

	Protected Overrides Function BuildMessageXML() As String

		Dim oDoc As New XmlDocument
		Dim oRootNode As XmlNode

		oRootNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")

		oDoc.AppendChild(oRootNode)

		XMLUtil.SaveAttribute(oRootNode, "AccountID", AccountID)
		XMLUtil.SaveAttribute(oRootNode, "Load", Load.ToString)

		Return oRootNode.OuterXml

	End Function					' BuildMessageXML

End Class					' MsgAccountLoad
