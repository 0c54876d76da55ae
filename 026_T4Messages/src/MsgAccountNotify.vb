' Carries a text notice for one account with acknowledgement and importance flags. It converts to
' and from bytes and XML, and the byte layout gained its last Boolean in version 2.
Option Explicit On 

Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Short TGN notification message
''' </summary>
''' <remarks>
''' </remarks>
Public Class MsgAccountNotify

	Inherits Message

	''' <summary>
	''' Version 2 appended the Important byte, and this side always writes it.
	''' </summary>
	Private Const mciMessageVersion As Short = 2
	Public AccountID As String
	Public Text As String
	Public AckRequired As Boolean
	Public Important As Boolean

	Public Sub New()
		MyBase.New(MessageType.AccountNotify, MessageCategory.Account, mciMessageVersion)
	End Sub					' New

	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.AccountNotify, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub					' New

	Protected Overrides Sub InitMessageData()

		AccountID = ""
		Text = ""
		AckRequired = False
		Important = False

	End Sub					' InitMessageData

	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim oStream As New MemoryStream
		Dim oWriter As New BinaryWriter(oStream, System.Text.Encoding.UTF8)


		oWriter.Write(Message.IfNull(AccountID, ""))

		oWriter.Write(Message.IfNull(Text, ""))

		oWriter.Write(AckRequired)

		' Important is written last so version 1 readers, which stop after AckRequired, are
		' unaffected by the extra byte.
		oWriter.Write(Important)

		Return oStream.ToArray

	End Function					' BuildMessageBytes

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

		Dim oStream As New MemoryStream(pbData)
		Dim oReader As New BinaryReader(oStream, System.Text.Encoding.UTF8)
		' The AccountID is upper-cased on read; Text keeps its case.
		AccountID = UCase(oReader.ReadString)

		Text = oReader.ReadString

		AckRequired = oReader.ReadBoolean
		' Version 1 data ends after AckRequired, so Important defaults to False.
		If Me.MessageVersion > 1 Then
			Important = oReader.ReadBoolean
		Else
			Important = False
		End If

	End Sub					' ParseMessageBytes

	Protected Overrides Function BuildMessageXML() As String

		Dim oDoc As New XmlDocument
		Dim oRootNode As XmlNode

		oRootNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")

		oDoc.AppendChild(oRootNode)

		XMLUtil.SaveAttribute(oRootNode, "AccountID", AccountID)
		XMLUtil.SaveAttribute(oRootNode, "Text", Text)
		XMLUtil.SaveAttribute(oRootNode, "AckRequired", AckRequired.ToString)
		XMLUtil.SaveAttribute(oRootNode, "Important", Important.ToString)

		Return oRootNode.OuterXml

	End Function					' BuildMessageXML

End Class					' MsgAccountNotify
