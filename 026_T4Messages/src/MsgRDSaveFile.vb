' Asks for a file to be saved from bytes carried in the message. The payload has four strings
' (request ID, path, file, zip file), an Int32 length with the data bytes, a DeleteOldFile string
' and finally ArchiveKeepDays. Version 1 payloads end after DeleteOldFile, so parsing reads
' ArchiveKeepDays only for later versions and otherwise sets it to 0. RequestID is upper-cased on
' parse.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgRDSaveFile
	Inherits Message

	Private Const mciMessageVersion As Short = 2

	Public RequestID As String
	Public Path As String
	Public File As String
	Public ZipFile As String
	Public FileData() As Byte
	Public DeleteOldFile As String
	Public ArchiveKeepDays As Integer

	Sub New()
		MyBase.New(MessageType.RDSaveFile, MessageCategory.Misc, mciMessageVersion)
	End Sub

	Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(MessageType.RDSaveFile, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
	End Sub

	Protected Overrides Sub InitMessageData()
		RequestID = ""
		Path = ""
		File = ""
		ZipFile = ""
		' An empty Base64 string decodes to a zero-length array, so the length write below emits 0
		' on a fresh message.
		FileData = Convert.FromBase64String("")
		DeleteOldFile = ""
		ArchiveKeepDays = 0
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim lo As New MemoryStream
		Dim lw As New BinaryWriter(lo, Encoding.UTF8)

		lw.Write(IfNull(RequestID, ""))
		lw.Write(IfNull(Path, ""))
		lw.Write(IfNull(File, ""))
		lw.Write(IfNull(ZipFile, ""))

		lw.Write(FileData.Length)
		lw.Write(FileData)
		lw.Write(DeleteOldFile)

		' ArchiveKeepDays is the last field, so version 1 data parses with the same code up to
		' this point.
		lw.Write(ArchiveKeepDays)

		Return (lo.ToArray)
	End Function

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
		Dim lo As New MemoryStream(pbData)
		Dim lr As New BinaryReader(lo, Encoding.UTF8)
		Dim liLength As Integer

		RequestID = UCase(lr.ReadString)
		Path = lr.ReadString
		File = lr.ReadString
		ZipFile = lr.ReadString
		liLength = lr.ReadInt32
		FileData = lr.ReadBytes(liLength)
		DeleteOldFile = lr.ReadString

		' For example, a version 1 payload stops after DeleteOldFile; reading further would run
		' past the end, so 0 is used instead.
		If Me.MessageVersion > 1 Then
			ArchiveKeepDays = lr.ReadInt32
		Else
			ArchiveKeepDays = 0
		End If
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim loDoc As New XmlDocument
		Dim loNode As XmlNode

		loNode = loDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
		loDoc.AppendChild(loNode)

		XMLUtil.SaveAttribute(loNode, "RequestID", RequestID)
		XMLUtil.SaveAttribute(loNode, "Path", Path)
		XMLUtil.SaveAttribute(loNode, "File", File)
		XMLUtil.SaveAttribute(loNode, "ZipFile", ZipFile)
		' Only the data length goes into XML, keeping the file bytes out of the text form.
		XMLUtil.SaveAttribute(loNode, "Length", FileData.Length.ToString)
		XMLUtil.SaveAttribute(loNode, "DeleteOldFile", DeleteOldFile)
		XMLUtil.SaveAttribute(loNode, "ArchiveKeepDays", ArchiveKeepDays)

		Return (loNode.OuterXml)
	End Function
End Class
