' Requests the pull of a set of orders for one account and market, carrying who asked, from which
' session and application, and each order's identifiers and exchange tags. Callers obtain orders
' from Add and fill in their fields in place. Only orders with Send set are written to bytes,
' while the XML view lists every order. The binary form is a base block followed by sections added
' in later message versions, and ParseMessageBytes reads each later section only when the received
' version is high enough, defaulting the rest.
Imports System.IO
Imports System.Text
Public Class MsgOrderPull2
	Inherits Message

	''' <summary>
	''' Each step up to 5 appended one trailing section, which ParseMessageBytes tests with
	''' MessageVersion greater than 1, 2, 3 and 4.
	''' </summary>
	Private Const mciMessageVersion As Short = 5

	Public AccountID As String
	Public ExchangeID As String
	Public MarketID As String
	Public ExchangeLoginID As String
	Public ExecutingLoginID As String
	Public ExchangeLocation As String
	Public UserID As String
	Public UserName As String
	Public UserAddress As String
	Public SessionID As String
	Public AppID As String
	Public AppName As String
	Public UserRoles As String
	Public Time As Date
	Public UserSvr As String
	Public PrimaryUser As PrimaryUserType
	Public RoutingUserID As String
	Public RoutingUserName As String
	Public AppType As ApplicationType
	Public ATSRegulatoryID As String
	''' <summary>
	''' InitMessageData and the parsing of data older than version 4 both leave this as an empty
	''' dictionary rather than Nothing.
	''' </summary>
	Public InstructionExtra As Dictionary(Of String, String)

	''' <summary>
	''' Written last in the byte layout, so data from versions below 5 parses it as False.
	''' </summary>
	Public RoutingOrder As Boolean

	Public Sub New()
		MyBase.New(MessageType.OrderPull2, MessageCategory.Order, mciMessageVersion)
	End Sub

	Public Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(MessageType.OrderPull2, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub

	Protected Overrides Sub InitMessageData()
		AccountID = ""
		ExchangeID = ""
		MarketID = ""
		ExchangeLoginID = ""
		ExecutingLoginID = ""
		ExchangeLocation = ""
		UserID = ""
		UserName = ""
		UserAddress = ""
		SessionID = ""
		AppID = ""
		AppName = ""
		UserSvr = ""
		RoutingUserID = ""
		RoutingUserName = ""
		UserRoles = ""
		moOrders = New List(Of Order)
		ATSRegulatoryID = ""
		InstructionExtra = New Dictionary(Of String, String)
	End Sub

	''' <summary>
	''' Returns the new Order so the caller can set its fields; ParseMessageBytes also creates each
	''' parsed order through it.
	''' </summary>
	Public Function Add() As Order
		Dim loOrder As New Order

		moOrders.Add(loOrder)
		Return loOrder
	End Function

	Default Public ReadOnly Property Item(index As Integer) As Order
		Get
			Return moOrders.Item(index)
		End Get
	End Property

	Public ReadOnly Property Count() As Integer
		Get
			Return moOrders.Count
		End Get
	End Property

	Public Function GetEnumerator() As IEnumerator
		Dim loEnumerator = moOrders.GetEnumerator

		Return loEnumerator
	End Function

	''' <summary>
	''' Later orders shift down one index.
	''' </summary>
	Public Sub Remove(index As Integer)
		moOrders.RemoveAt(index)
	End Sub

	Public Sub Clear()
		moOrders.Clear()
	End Sub

	''' <summary>
	''' The written count covers only orders with Send True, so it is tallied before the header is
	''' written and the same filter is used in both order passes below; a mismatch would make the
	''' reader take the wrong number of entries.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loMemStream As New MemoryStream
		Dim loWriter As New BinaryWriter(loMemStream, System.Text.Encoding.UTF8)
		Dim lo As Order
		Dim liSendCount As Integer = 0

		For Each lo In moOrders
			If lo.Send = True Then
				liSendCount += 1
			End If
		Next

		WriteShortString(loWriter, AccountID)
		WriteShortString(loWriter, ExchangeID)
		WriteShortString(loWriter, MarketID)
		WriteShortString(loWriter, ExchangeLoginID)
		WriteShortString(loWriter, UserID)
		WriteShortString(loWriter, UserName)
		WriteShortString(loWriter, UserAddress)
		' Time goes out as its 64-bit tick count and is rebuilt from that count on parse.
		loWriter.Write(Time.Ticks)
		WriteShortString(loWriter, ExecutingLoginID)
		WriteShortString(loWriter, SessionID)
		WriteShortString(loWriter, AppID)
		WriteShortString(loWriter, AppName)
		WriteShortString(loWriter, UserSvr)
		WriteInt(loWriter, PrimaryUser, IntSize.Byte)
		WriteShortString(loWriter, RoutingUserID)
		WriteShortString(loWriter, RoutingUserName)
		WriteShortString(loWriter, ExchangeLocation)
		WriteShortString(loWriter, UserRoles)
		WriteInt(loWriter, AppType, IntSize.Byte)
		loWriter.Write(liSendCount)
		' First pass writes each sent order's base fields, with its exchange tags as 64-bit
		' numbers.
		For liLoop As Integer = 0 To moOrders.Count - 1
			lo = moOrders.Item(liLoop)
			If lo.Send = True Then
				lo.BuildMessageBytes(loWriter)
			End If
		Next
		WriteShortString(loWriter, ATSRegulatoryID)
		' Second pass, after ATSRegulatoryID, writes the same orders' tags again as strings in the
		' same order, so the reader can pair them by index.
		For liLoop As Integer = 0 To moOrders.Count - 1
			lo = moOrders.Item(liLoop)
			If lo.Send = True Then
				lo.BuildMessageBytes3(loWriter)
			End If
		Next
		WriteStringDictionary(loWriter, InstructionExtra)
		WriteBoolean(loWriter, RoutingOrder)
		Return loMemStream.ToArray
	End Function

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
		Dim loMemStream As New MemoryStream(pbData)
		Dim loReader As New BinaryReader(loMemStream, System.Text.Encoding.UTF8)
		Dim liCount As Integer

		moOrders = New List(Of Order)
		' AccountID, UserID, SessionID and AppID are upper-cased on read but not on write, so a
		' round trip can change their case.
		AccountID = UCase(ReadShortString(loReader))
		ExchangeID = ReadShortString(loReader)
		MarketID = ReadShortString(loReader)
		ExchangeLoginID = ReadShortString(loReader)
		UserID = UCase(ReadShortString(loReader))
		UserName = ReadShortString(loReader)
		UserAddress = ReadShortString(loReader)
		Time = New Date(loReader.ReadInt64)
		ExecutingLoginID = ReadShortString(loReader)
		SessionID = UCase(ReadShortString(loReader))
		AppID = UCase(ReadShortString(loReader))
		AppName = ReadShortString(loReader)
		UserSvr = ReadShortString(loReader)
		PrimaryUser = ReadInt(loReader, IntSize.Byte)
		RoutingUserID = ReadShortString(loReader)
		RoutingUserName = ReadShortString(loReader)
		ExchangeLocation = ReadShortString(loReader)
		UserRoles = ReadShortString(loReader)
		AppType = ReadInt(loReader, IntSize.Byte)
		liCount = loReader.ReadInt32
		For liLoop As Integer = 0 To liCount - 1
			' Each Add leaves Send at True, since Send is not part of the byte layout.
			Add.ParseMessageBytes(loReader)
		Next
		If MessageVersion > 1 Then
			ATSRegulatoryID = ReadShortString(loReader)
		Else
			ATSRegulatoryID = ""
		End If
		If MessageVersion > 2 Then
			' Reuses liCount and Item: the list was emptied above and refilled in read order, so
			' index liLoop is the order the first pass read at the same position.
			For liLoop As Integer = 0 To liCount - 1
				Item(liLoop).ParseMessageBytes3(loReader)
			Next
		End If
		If MessageVersion > 3 Then
			InstructionExtra = ReadStringDictionary(loReader)
		Else
			InstructionExtra = New Dictionary(Of String, String)
		End If
		If MessageVersion > 4 Then
			RoutingOrder = ReadBoolean(loReader)
		Else
			RoutingOrder = False
		End If
	End Sub
	Private moOrders As List(Of Order)

	Protected Overrides Function BuildMessageXML() As String
		Dim loXMLDoc As New Xml.XmlDocument
		Dim loPayloadNode As Xml.XmlNode
		Dim loInstructionExtraNode As Xml.XmlNode

		loPayloadNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
		loXMLDoc.AppendChild(loPayloadNode)

		SaveAttribute(loPayloadNode, "RoutingOrder", RoutingOrder)

		SaveAttribute(loPayloadNode, "AccountID", AccountID)
		SaveAttribute(loPayloadNode, "ExchangeID", ExchangeID)
		SaveAttribute(loPayloadNode, "ExchangeLoginID", ExchangeLoginID)
		SaveAttribute(loPayloadNode, "UserID", UserID)
		SaveAttribute(loPayloadNode, "UserName", UserName)
		SaveAttribute(loPayloadNode, "UserAddress", UserAddress)
		SaveAttribute(loPayloadNode, "MarketID", MarketID)
		SaveAttribute(loPayloadNode, "Time", Time.ToString)
		SaveAttribute(loPayloadNode, "ExecutingLoginID", ExecutingLoginID)
		SaveAttribute(loPayloadNode, "SessionID", SessionID)
		SaveAttribute(loPayloadNode, "AppID", AppID)
		SaveAttribute(loPayloadNode, "AppName", AppName)
		SaveAttribute(loPayloadNode, "UserSvr", UserSvr)
		SaveAttribute(loPayloadNode, "PrimaryUser", PrimaryUser.ToString)
		SaveAttribute(loPayloadNode, "RoutingUserID", RoutingUserID)
		SaveAttribute(loPayloadNode, "RoutingUserName", RoutingUserName)
		SaveAttribute(loPayloadNode, "ExchangeLocation", ExchangeLocation)
		SaveAttribute(loPayloadNode, "UserRoles", UserRoles)
		SaveAttribute(loPayloadNode, "AppType", AppType.ToString)
		SaveAttribute(loPayloadNode, "ATSRegulatoryID", ATSRegulatoryID)
		' Counts every held order, including those with Send False, so it can differ from the
		' count written to bytes.
		SaveAttribute(loPayloadNode, "Count", moOrders.Count.ToString)

		loInstructionExtraNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, "InstructionExtra", "")
		loPayloadNode.AppendChild(loInstructionExtraNode)
		For Each lo2 In InstructionExtra
			Dim loXML = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, "Detail", "")
			loInstructionExtraNode.AppendChild(loXML)

			SaveAttribute(loXML, "Key", lo2.Key)
			SaveAttribute(loXML, "Value", lo2.Value)
		Next

		For Each lo In moOrders
			lo.BuildMessageXML(loPayloadNode)
		Next

		Return loPayloadNode.OuterXml
	End Function

	Public Class Order
		Public UniqueID As String = ""
		Public ExchangeOrderID As String = ""
		Public Tag As String = ""
		Public FirstExchangeTag As String = ""
		Public LastExchangeTag As String = ""
		Public TagClOrdId As String = ""
		Public Send As Boolean = True

		Friend Sub New()
		End Sub

		''' <summary>
		''' Tags that do not parse as a Long are written as 0; for example FirstExchangeTag "ABC"
		''' goes out here as 0, and only BuildMessageBytes3 carries the text itself.
		''' </summary>
		Friend Sub BuildMessageBytes(poWriter As BinaryWriter)
			WriteShortString(poWriter, UniqueID)
			WriteShortString(poWriter, ExchangeOrderID)
			WriteShortString(poWriter, Tag)
			Dim llTemp As Long = 0
			Long.TryParse(FirstExchangeTag, llTemp)
			poWriter.Write(llTemp)
			llTemp = 0
			Long.TryParse(LastExchangeTag, llTemp)
			poWriter.Write(llTemp)
			WriteShortString(poWriter, TagClOrdId)
		End Sub

		Friend Sub ParseMessageBytes(poReader As BinaryReader)
			UniqueID = UCase(ReadShortString(poReader))
			ExchangeOrderID = ReadShortString(poReader)
			Tag = ReadShortString(poReader)
			' Yields numeric text, such as "0" for a tag that failed to parse; for version 3 or
			' later ParseMessageBytes3 then replaces it with the exact string.
			FirstExchangeTag = poReader.ReadInt64.ToString
			LastExchangeTag = poReader.ReadInt64.ToString
			TagClOrdId = ReadShortString(poReader)
		End Sub

		Friend Sub BuildMessageBytes3(poWriter As BinaryWriter)
			WriteShortString(poWriter, FirstExchangeTag)
			WriteShortString(poWriter, LastExchangeTag)
		End Sub

		Friend Sub ParseMessageBytes3(poReader As BinaryReader)
			FirstExchangeTag = ReadShortString(poReader)
			LastExchangeTag = ReadShortString(poReader)
		End Sub

		''' <summary>
		''' Adds one Order element under poNode using that node's owning document; unlike the byte
		''' form it includes Send.
		''' </summary>
		Public Sub BuildMessageXML(poNode As Xml.XmlNode)
			Dim loXML As Xml.XmlNode
			loXML = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Order", "")
			poNode.AppendChild(loXML)

			SaveAttribute(loXML, "UniqueID", UniqueID)
			SaveAttribute(loXML, "ExchangeOrderID", ExchangeOrderID)
			SaveAttribute(loXML, "Tag", Tag)
			SaveAttribute(loXML, "Send", Send.ToString)
			SaveAttribute(loXML, "FirstExchangeTag", FirstExchangeTag)
			SaveAttribute(loXML, "LastExchangeTag", LastExchangeTag)
			SaveAttribute(loXML, "TagClOrdId", TagClOrdId)
		End Sub
	End Class

End Class
