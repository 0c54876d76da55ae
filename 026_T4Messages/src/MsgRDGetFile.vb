' Requests a set of files for a request ID. Each File entry holds a path, an Important flag, an
' SQL string and a list of Filename entries, each naming a Filename, ZipFile and
' ZipContainsFileLike. Callers fill the list with Add and read it through the default Item
' property, Count and GetEnumerator. Bytes hold the request ID, an Int32 entry count, then each
' entry with a one-byte filename count. The SQL strings of all entries follow in a second pass at
' the end, read only for version 2 or later. The n-th string goes to the n-th entry.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgRDGetFile
	Inherits Message

	Private Const mciMessageVersion As Short = 2

	Public RequestID As String
	''' <summary>
	''' The list is created by InitMessageData and replaced wholesale by ParseMessageBytes.
	''' </summary>
	Private moList As List(Of File)

	Sub New()
		MyBase.New(MessageType.RDGetFile, MessageCategory.Misc, mciMessageVersion)
	End Sub

	Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(MessageType.RDGetFile, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
	End Sub

	Protected Overrides Sub InitMessageData()
		RequestID = ""
		moList = New List(Of File)
	End Sub

	''' <summary>
	''' The caller's filename list is stored by reference, so later changes to it show up in the
	''' message.
	''' </summary>
	Public Sub Add(psPath As String, poFilenames As List(Of Filename), pbImportant As Boolean, psSQL As String)
		moList.Add(New File(psPath, poFilenames, pbImportant, psSQL))
	End Sub

	Default Public ReadOnly Property Item(index As Integer) As File
		Get
			Return (moList.Item(index))
		End Get
	End Property

	Public ReadOnly Property Count As Integer
		Get
			Return (moList.Count)
		End Get
	End Property

	Public Function GetEnumerator() As System.Collections.IEnumerator
		Dim loEnum As IEnumerator = moList.GetEnumerator
		Return (loEnum)
	End Function

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim lo As New MemoryStream
		Dim lw As New BinaryWriter(lo, Encoding.UTF8)

		WriteShortString(lw, RequestID)

		lw.Write(moList.Count)
		For Each loFile In moList
			WriteShortString(lw, loFile.Path)
			WriteBoolean(lw, loFile.Important)
			' The per-file filename count takes IntSize.Byte, so the parser reads it at that same
			' size.
			WriteInt(lw, loFile.Filenames.Count, IntSize.Byte)
			For Each loFilename In loFile.Filenames
				WriteShortString(lw, loFilename.Filename)
				WriteShortString(lw, loFilename.ZipFile)
				WriteShortString(lw, loFilename.ZipContainsFileLike)
			Next
		Next

		' This info will not be understood by deployed old clients, hence it is appended at the end.
		'  It must come at the end or older applications (4.7 before 4.7.9) will get confused
		For Each loFile In moList
			' SQL uses BinaryWriter.Write(String) rather than WriteShortString, so the parser must
			' read it with lr.ReadString.
			lw.Write(loFile.SQL)
		Next

		Return (lo.ToArray)
	End Function

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
		Dim lo As New MemoryStream(pbData)
		Dim lr As New BinaryReader(lo, Encoding.UTF8)
		Dim liIndex As Integer

		moList = New List(Of File)

		RequestID = UCase(ReadShortString(lr))
		' The count is kept so the SQL pass below can walk the same number of entries.
		Dim liCount As Integer = lr.ReadInt32
		For liIndex = 0 To liCount - 1
			Dim lsPath As String = ReadShortString(lr)
			Dim lbImportant As Boolean = ReadBoolean(lr)
			Dim loFilenames As New List(Of Filename)
			' A VB For loop evaluates its upper bound once, so ReadInt consumes exactly one count
			' per file before the inner reads.
			For liIndex2 = 0 To ReadInt(lr, IntSize.Byte) - 1
				Dim lsFilename As String = ReadShortString(lr)
				Dim lsZipFile As String = ReadShortString(lr)
				Dim lsZipContains As String = ReadShortString(lr)

				loFilenames.Add(New Filename(lsFilename, lsZipFile, lsZipContains))
			Next

			' SQL starts empty and is filled in only by the trailing pass; version 1 data leaves
			' it empty.
			moList.Add(New File(lsPath, loFilenames, lbImportant, ""))
		Next

		' For example, a version 2 message with three entries has three strings after the last
		' filename, assigned to entries 0, 1 and 2.
		If Me.MessageVersion > 1 Then
			For liIndex = 0 To liCount - 1
				moList(liIndex).SQL = lr.ReadString
			Next
		End If
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim loDoc As New XmlDocument
		Dim loNode As XmlNode
		Dim loChildNode As XmlNode
		Dim loChildChildNode As XmlNode

		loNode = loDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
		loDoc.AppendChild(loNode)

		XMLUtil.SaveAttribute(loNode, "RequestID", RequestID)
		XMLUtil.SaveAttribute(loNode, "Count", moList.Count)

		For Each loFile In moList
			loChildNode = loDoc.CreateNode(XmlNodeType.Element, "File", "")
			loNode.AppendChild(loChildNode)

			XMLUtil.SaveAttribute(loChildNode, "Path", loFile.Path)
			XMLUtil.SaveAttribute(loChildNode, "Important", loFile.Important)
			XMLUtil.SaveAttribute(loChildNode, "SQL", loFile.SQL)
			' Count repeats Filenames.Count so a reader of the XML sees the size without counting
			' child elements.
			XMLUtil.SaveAttribute(loChildNode, "Count", loFile.Filenames.Count)
			For Each loFilename In loFile.Filenames
				loChildChildNode = loDoc.CreateNode(XmlNodeType.Element, "Filename", "")
				loChildNode.AppendChild(loChildChildNode)

				XMLUtil.SaveAttribute(loChildChildNode, "Filename", loFilename.Filename)
				XMLUtil.SaveAttribute(loChildChildNode, "ZipFile", loFilename.ZipFile)
				XMLUtil.SaveAttribute(loChildChildNode, "ZipContainsFileLike", loFilename.ZipContainsFileLike)
			Next
		Next

		Return (loNode.OuterXml)
	End Function

	''' <summary>
	''' Filename fields are read-only and set once by the constructor.
	''' </summary>
	Public Class Filename
		Public ReadOnly Filename As String
		Public ReadOnly ZipFile As String
		Public ReadOnly ZipContainsFileLike As String

		Public Sub New(psFilename As String, psZipFile As String, psZipContainsFileLike As String)
			Filename = psFilename
			ZipFile = psZipFile
			ZipContainsFileLike = psZipContainsFileLike
		End Sub

		Public Overrides Function toString() As String
			Return ($"[{Filename}, {ZipFile}, {ZipContainsFileLike}]")
		End Function

	End Class

	''' <summary>
	''' Path, Filenames and Important are fixed at construction. SQL stays writable because parsing
	''' fills it in after the entry already exists.
	''' </summary>
	Public Class File
		Public ReadOnly Path As String
		Public ReadOnly Filenames As List(Of Filename)
		Public ReadOnly Important As Boolean
		Public SQL As String

		''' <summary>
		''' The constructor is Friend, so code outside the assembly adds entries only through Add.
		''' </summary>
		Friend Sub New(psPath As String, poFilenames As List(Of Filename), pbImportant As Boolean, psSQL As String)
			Path = psPath
			Filenames = poFilenames
			Important = pbImportant
			SQL = psSQL
		End Sub
	End Class

End Class
