' Carries per-order timing figures for one account and market, with a flag marking them as
' historical, and converts them to and from a binary payload and an XML view. Orders are appended
' with Add into the private list that Item, Count, GetEnumerator and both builders read.
' ParseMessageBytes replaces that list and refills it through Add. So the field order written by
' BuildMessageBytes and the read order in ParseMessageBytes must change together.
Imports System.IO
Imports System.Text
Public Class MsgOrderPerformance3
	Inherits Message

	''' <summary>
	''' Version this class writes; the second constructor hands it to the base together with the
	''' version the received bytes were built with.
	''' </summary>
	Private Const mciMessageVersion As Short = 1

	Public AccountID As String
	Public MarketID As String
	Public Historical As Boolean

	Public Sub New()
		MyBase.New(MessageType.OrderPerformance3, MessageCategory.Order, mciMessageVersion)
	End Sub

	Public Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(MessageType.OrderPerformance3, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub

	Protected Overrides Sub InitMessageData()
		AccountID = ""
		MarketID = ""
		Historical = False
		moCol = New ArrayList
	End Sub

	''' <summary>
	''' Wraps the values in a new Order; a repeated UniqueID is not checked, so duplicates are kept
	''' and serialized twice.
	''' </summary>
	Public Sub Add(psUniqueID As String, piAPIDuration As Integer, piUHDuration As Integer, piAHDuration As Integer, piEHDuration As Integer)
		moCol.Add(New Order(psUniqueID, piAPIDuration, piUHDuration, piAHDuration, piEHDuration))
	End Sub

	Default Public ReadOnly Property Item(index As Integer) As Order
		Get
			Return CType(moCol.Item(index), Order)
		End Get
	End Property


	Public ReadOnly Property Count() As Integer
		Get
			Return moCol.Count
		End Get
	End Property

	Public Function GetEnumerator() As IEnumerator
		Dim loEnumerator As IEnumerator

		loEnumerator = moCol.GetEnumerator
		Return loEnumerator
	End Function

	''' <summary>
	''' Layout is AccountID, MarketID, Historical, then a 32-bit order count and, per order,
	''' UniqueID followed by four 32-bit durations; for example two orders give a count of 2 and
	''' then two UniqueID strings, each trailed by 16 bytes.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loMemStream As New MemoryStream
		Dim loWriter As New BinaryWriter(loMemStream, Encoding.UTF8)

		WriteShortString(loWriter, AccountID)
		WriteShortString(loWriter, MarketID)
		WriteBoolean(loWriter, Historical)
		loWriter.Write(moCol.Count)

		For Each lo As Order In moCol
			WriteShortString(loWriter, lo.UniqueID)
			loWriter.Write(lo.APIDuration)
			loWriter.Write(lo.UHDuration)
			loWriter.Write(lo.AHDuration)
			loWriter.Write(lo.EHDuration)
		Next

		Return loMemStream.ToArray
	End Function

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
		Dim loMemStream As New MemoryStream(pbData)
		Dim loReader As New BinaryReader(loMemStream, Encoding.UTF8)
		Dim liCount As Integer

		' A fresh list means parsing into a reused message does not append to orders it already
		' held.
		moCol = New ArrayList()
		AccountID = ReadShortString(loReader)
		MarketID = ReadShortString(loReader)
		Historical = ReadBoolean(loReader)

		' A count of zero or below never enters the loop and leaves the list empty.
		liCount = loReader.ReadInt32
		For liLoop As Integer = 0 To liCount - 1
			Dim lsUniqueID As String = ReadShortString(loReader)
			Dim liAPIDuration As Integer = loReader.ReadInt32
			Dim liUHDuration As Integer = loReader.ReadInt32
			Dim liAHDuration As Integer = loReader.ReadInt32
			Dim liEHDuration As Integer = loReader.ReadInt32

			Add(lsUniqueID, liAPIDuration, liUHDuration, liAHDuration, liEHDuration)
		Next
	End Sub
	Private moCol As ArrayList

	''' <summary>
	''' Each Order becomes a child element with its durations written as decimal text.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String
		Dim loXMLDoc As New Xml.XmlDocument
		Dim loPayloadNode As Xml.XmlNode

		loPayloadNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
		loXMLDoc.AppendChild(loPayloadNode)

		SaveAttribute(loPayloadNode, "AccountID", AccountID)
		SaveAttribute(loPayloadNode, "MarketID", MarketID)
		SaveAttribute(loPayloadNode, "Historical", Historical.ToString)

		For Each lo As Order In moCol
			Dim loCatNode As Xml.XmlNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, "Order", "")
			loPayloadNode.AppendChild(loCatNode)

			SaveAttribute(loCatNode, "UniqueID", lo.UniqueID)
			SaveAttribute(loCatNode, "APIDuration", lo.APIDuration.ToString)
			SaveAttribute(loCatNode, "UHDuration", lo.UHDuration.ToString)
			SaveAttribute(loCatNode, "AHDuration", lo.AHDuration.ToString)
			SaveAttribute(loCatNode, "EHDuration", lo.EHDuration.ToString)
		Next

		Return loPayloadNode.OuterXml
	End Function

	''' <summary>
	''' Plain holder of one order's identifier and its four durations, stored exactly as given.
	''' </summary>
	Public Class Order
		Public UniqueID As String
		Public APIDuration As Integer
		Public UHDuration As Integer
		Public AHDuration As Integer
		Public EHDuration As Integer

		Public Sub New(psUniqueID As String, piAPIDuration As Integer, piUHDuration As Integer, piAHDuration As Integer, piEHDuration As Integer)
			UniqueID = psUniqueID
			APIDuration = piAPIDuration
			UHDuration = piUHDuration
			AHDuration = piAHDuration
			EHDuration = piEHDuration
		End Sub
	End Class
End Class
