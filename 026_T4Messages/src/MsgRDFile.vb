' Returns a requested file's contents, or an error text, for a request ID. The payload is three
' length-prefixed strings followed by an Int32 byte count and the raw bytes. Parsing upper-cases
' RequestID. The XML form reports only the data length, never the bytes.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgRDFile
	Inherits Message

	Private Const mciMessageVersion As Short = 1

	Public RequestID As String
	Public File As String
	Public ErrorMsg As String
	Public FileData() As Byte

	Sub New()
		MyBase.New(MessageType.RDFile, MessageCategory.Misc, mciMessageVersion)
	End Sub

	Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(MessageType.RDFile, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
	End Sub

	Protected Overrides Sub InitMessageData()
		RequestID = ""
		File = ""
		ErrorMsg = ""
		' Decoding an empty Base64 string yields a zero-length array, so FileData.Length is 0 on a
		' fresh message.
		FileData = Convert.FromBase64String("")
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim lo As New MemoryStream
		Dim lw As New BinaryWriter(lo, Encoding.UTF8)

		' BinaryWriter.Write(String) emits a 7-bit length prefix and UTF-8 bytes, which
		' lr.ReadString reverses in the same order.
		lw.Write(IfNull(RequestID, ""))
		lw.Write(IfNull(File, ""))
		lw.Write(IfNull(ErrorMsg, ""))

		' The explicit length lets the parser know how many bytes to take. ReadBytes returns fewer
		' if the stream ends early.
		lw.Write(FileData.Length)
		lw.Write(FileData)

		Return (lo.ToArray)
	End Function

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
		Dim lo As New MemoryStream(pbData)
		Dim lr As New BinaryReader(lo, Encoding.UTF8)
		Dim lLength As Integer

		' RequestID is upper-cased on arrival whatever case the sender used.
		RequestID = UCase(lr.ReadString)
		File = lr.ReadString
		ErrorMsg = lr.ReadString
		lLength = lr.ReadInt32
		FileData = lr.ReadBytes(lLength)
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim loDoc As New XmlDocument
		Dim loNode As XmlNode

		loNode = loDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
		loDoc.AppendChild(loNode)

		XMLUtil.SaveAttribute(loNode, "RequestID", RequestID)
		XMLUtil.SaveAttribute(loNode, "File", File)
		XMLUtil.SaveAttribute(loNode, "ErrorMsg", ErrorMsg)
		XMLUtil.SaveAttribute(loNode, "Length", FileData.Length.ToString)

		Return (loNode.OuterXml)
	End Function
End Class
