' Carries one flag saying whether the sender wants status messages. It goes on the wire as the
' single byte written by BinaryWriter.Write(Boolean) and comes back through ReadBoolean. The XML
' form holds its ToString text.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgStatusSubscribe
	Inherits Message

	Private Const mciMessageVersion As Short = 1

	Public Subscribe As Boolean

	Sub New()
		MyBase.New(MessageType.StatusSubscribe, MessageCategory.Misc, mciMessageVersion)
	End Sub

	Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(MessageType.StatusSubscribe, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
	End Sub

	Protected Overrides Sub InitMessageData()
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim lo As New MemoryStream
		Dim lw As New BinaryWriter(lo, Encoding.UTF8)

		' BinaryWriter stores a Boolean as one byte, 1 for True and 0 for False.
		lw.Write(Subscribe)

		Return (lo.ToArray)
	End Function

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
		Dim lo As New MemoryStream(pbData)
		Dim lr As New BinaryReader(lo, Encoding.UTF8)

		' ReadBoolean treats any nonzero byte as True.
		Subscribe = lr.ReadBoolean
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim loDoc As New XmlDocument
		Dim loNode As XmlNode

		loNode = loDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
		loDoc.AppendChild(loNode)

		XMLUtil.SaveAttribute(loNode, "Subscribe", Subscribe.ToString)

		Return (loNode.OuterXml)
	End Function
End Class
