' Carries a revision request for one or more orders that share account, exchange, market and user
' details, and converts it to and from a versioned binary layout and an XML dump. The outer
' message holds the shared fields and a private list of nested Order records, which are filled
' through Add and read through the default Item property, Count and GetEnumerator.
' BuildMessageBytes writes the shared header and the count of orders whose Send flag is set, then
' alternates shared fields with per-order blocks, each block walking the same filtered list in the
' same order. ParseMessageBytes reads that sequence back, reads each block after the first only
' when MessageVersion is high enough, and matches later blocks to orders by position.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Text

Public Class MsgOrderRevision2
	Inherits Message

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
	Public Time As DateTime
	Public UserSvr As String
	Public PrimaryUser As PrimaryUserType
	Public RoutingUserID As String
	Public RoutingUserName As String
	Public AppType As ApplicationType
	Public AutoPull As AutoPullType
	Public SMPID As String
	Public ATSRegulatoryID As String
	Public AuthorizedTraderID As String
	Public InstructionExtra As Dictionary(Of String, String)
	Public CustOrderHandlingInst As CustOrderHandlingInstType
	Public HasDecimalPrices As Boolean
	''' <summary>
	''' Order records in insertion order; that order fixes where each record appears in every
	''' per-order block of the binary layout.
	''' </summary>
	Private moOrders As List(Of Order)
	Public RoutingOrder As Boolean

	''' <summary>
	''' Version stamped on messages built here; BuildMessageBytes always emits every block up to
	''' this version, while parsing accepts lower versions and skips what they lack.
	''' </summary>
	Private Const mciMessageVersion As Short = 11

	Sub New()
		MyBase.New(T4.Messages.MessageType.OrderRevision2, T4.Messages.MessageCategory.Order, mciMessageVersion)
	End Sub

	Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(T4.Messages.MessageType.OrderRevision2, T4.Messages.MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True)
	End Sub

	''' <summary>
	''' Gives each string field an empty value and creates an empty order list and an empty
	''' InstructionExtra, so building before any field is set writes empty strings rather than
	''' Nothing. Time, PrimaryUser, AppType, AutoPull and the Boolean flags keep their type
	''' defaults.
	''' </summary>
	Protected Overrides Sub InitMessageData()

		'AccountID, ExchangeID, MarketID, ExchangeLoginID, UserID, UserName, UserAddress, UserSvr, UserRoutingID(s), UserRoles, SMPID
		Const k_lcstring As String = ""
		AccountID = k_lcstring
		ExchangeID = k_lcstring
		MarketID = k_lcstring
		ExchangeLoginID = k_lcstring
		ExecutingLoginID = k_lcstring
		ExchangeLocation = k_lcstring
		UserID = k_lcstring
		UserName = k_lcstring
		UserAddress = k_lcstring
		SessionID = k_lcstring
		AppID = k_lcstring
		AppName = k_lcstring
		UserSvr = k_lcstring
		RoutingUserID = k_lcstring
		RoutingUserName = k_lcstring
		UserRoles = k_lcstring
		SMPID = k_lcstring

		moOrders = New List(Of Order)
		ATSRegulatoryID = k_lcstring
		AuthorizedTraderID = ""
		InstructionExtra = New Dictionary(Of String, String)
		CustOrderHandlingInst = CType(0, CustOrderHandlingInstType)
	End Sub

	''' <summary>
	''' Creates an order with Send set, appends it and returns it for the caller to fill in; Order's
	''' constructor is Friend, so code outside this assembly gets orders only through this method.
	''' </summary>
	Public Function Add() As Order
		Dim loNew As New Order
		moOrders.Add(loNew)
		Add = loNew
	End Function

	''' <summary>
	''' Positional access into the order list; an index outside 0 to Count - 1 throws as List(Of T)
	''' does.
	''' </summary>
	Default Readonly Property Item(index As Integer) As Order
		Get
			Item = moOrders(index)
		End Get
	End Property

	ReadOnly Property Count() As Integer
		Get
			Count = moOrders.Count
		End Get
	End Property

	Function GetEnumerator() As IEnumerator
		GetEnumerator = moOrders.GetEnumerator
	End Function

	''' <summary>
	''' Removing an order shifts every later order down one index.
	''' </summary>
	Sub Remove(index As Integer)
		moOrders.RemoveAt(index)
	End Sub

	Sub Clear()
		moOrders.Clear()
	End Sub

	''' <summary>
	''' Always produces the version 11 layout. The Send count is computed first because it comes
	''' before the order records, and a receiver reads exactly that many records in each per-order
	''' block.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim s As New MemoryStream
		Dim oWriter As New BinaryWriter(s, Encoding.UTF8)
		Dim loOrder As Order
		Dim liCount As Integer = 0

		For Each loOrder In moOrders
			If loOrder.Send Then liCount += 1
		Next

		WriteShortString(oWriter, AccountID)
		WriteShortString(oWriter, ExchangeID)
		WriteShortString(oWriter, MarketID)
		WriteShortString(oWriter, ExchangeLoginID)
		WriteShortString(oWriter, UserID)
		WriteShortString(oWriter, UserName)
		WriteShortString(oWriter, UserAddress)
		' Time goes out as raw Int64 ticks, so DateTime.Kind is not kept and the parsed value
		' comes back as Unspecified.
		oWriter.Write(Time.Ticks)
		WriteShortString(oWriter, ExecutingLoginID)
		WriteShortString(oWriter, SessionID)
		WriteShortString(oWriter, AppID)
		WriteShortString(oWriter, AppName)
		WriteShortString(oWriter, UserSvr)
		' PrimaryUser, AppType and AutoPull each go through WriteInt with IntSize.Byte, so the
		' parser must read them with the same size.
		WriteInt(oWriter, CInt(PrimaryUser), IntSize.Byte)
		WriteShortString(oWriter, RoutingUserID)
		WriteShortString(oWriter, RoutingUserName)
		WriteShortString(oWriter, ExchangeLocation)
		WriteShortString(oWriter, UserRoles)
		WriteInt(oWriter, CInt(AppType), IntSize.Byte)
		WriteInt(oWriter, CInt(AutoPull), IntSize.Byte)
		oWriter.Write(liCount)

		Dim liPtr As Integer

		' Every per-order loop below uses the same Send filter and list order; dropping the filter
		' in one loop would misalign the receiver, which pairs block entries with orders by index.
		For liPtr = 0 To moOrders.Count - 1
			loOrder = moOrders(liPtr)
			If loOrder.Send Then
				loOrder.BuildMessageBytes(oWriter)
			End If
		Next
		' SMPID and ATSRegulatoryID sit between the first and the version 4 order blocks because
		' the parser reads them under its version 2 and 3 checks.
		WriteShortString(oWriter, SMPID)
		WriteShortString(oWriter, ATSRegulatoryID)

		For liPtr = 0 To moOrders.Count - 1
			loOrder = moOrders(liPtr)
			If loOrder.Send Then
				loOrder.BuildMessageBytes4(oWriter)
			End If
		Next

		For liPtr = 0 To moOrders.Count - 1
			loOrder = moOrders(liPtr)
			If loOrder.Send Then
				loOrder.BuildMessageBytes5(oWriter)
			End If
		Next

		WriteShortString(oWriter, AuthorizedTraderID)
		WriteBoolean(oWriter, HasDecimalPrices)

		For liPtr = 0 To moOrders.Count - 1
			loOrder = moOrders(liPtr)
			If loOrder.Send Then
				loOrder.BuildMessageBytes7(oWriter)
			End If
		Next

		WriteStringDictionary(oWriter, InstructionExtra)

		For liPtr = 0 To moOrders.Count - 1
			loOrder = moOrders(liPtr)
			If loOrder.Send Then
				loOrder.BuildMessageBytes9(oWriter)
			End If
		Next

		' Written as a 7-bit encoded integer, to match Read7BitInt in the parser's version 10
		' branch.
		Write7BitInt(oWriter, CInt(CustOrderHandlingInst))
		WriteBoolean(oWriter, RoutingOrder)

		Return s.ToArray
	End Function

	''' <summary>
	''' Reads fields in exactly the order BuildMessageBytes writes them. For example, with
	''' MessageVersion 6 it reads the header, the orders, SMPID, ATSRegulatoryID, MaxVolume per
	''' order, the exchange-tag strings per order and AuthorizedTraderID, sets InstructionExtra
	''' empty, CustOrderHandlingInst 0 and RoutingOrder False, and leaves HasDecimalPrices and the
	''' order prices untouched.
	''' </summary>
	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

		Dim loStream As New MemoryStream(pbData)
		Dim oReader As New BinaryReader(loStream, Encoding.UTF8)
		Dim lcOrders As List(Of Order) = New List(Of Order)
		' A fresh list replaces any existing orders, so the Me(liPtr) lookups in later blocks
		' reach exactly the orders read from this payload.
		moOrders = lcOrders

		' AccountID, UserID, SessionID and AppID are upper-cased on read only, so a round trip
		' does not keep their original case.
		AccountID = UCase(ReadShortString(oReader))
		ExchangeID = ReadShortString(oReader)
		MarketID = ReadShortString(oReader)
		ExchangeLoginID = ReadShortString(oReader)
		UserID = UCase(ReadShortString(oReader))
		UserName = ReadShortString(oReader)
		UserAddress = ReadShortString(oReader)
		Time = New DateTime(oReader.ReadInt64)
		ExecutingLoginID = ReadShortString(oReader)
		SessionID = UCase(ReadShortString(oReader))
		AppID = UCase(ReadShortString(oReader))
		AppName = ReadShortString(oReader)
		UserSvr = ReadShortString(oReader)
		PrimaryUser = CType(ReadInt(oReader, IntSize.Byte), PrimaryUserType)
		RoutingUserID = ReadShortString(oReader)
		RoutingUserName = ReadShortString(oReader)
		ExchangeLocation = ReadShortString(oReader)
		UserRoles = ReadShortString(oReader)
		AppType = CType(ReadInt(oReader, IntSize.Byte), ApplicationType)
		AutoPull = CType(ReadInt(oReader, IntSize.Byte), AutoPullType)

		Dim liOrderCount As Integer = oReader.ReadInt32
		For liPtr As Integer = 0 To liOrderCount - 1
			' Orders made through Add start with Send True, so a parsed message rebuilds with
			' every order included.
			Add().ParseMessageBytes(oReader)
		Next
		If MessageVersion > 1 Then
			SMPID = ReadShortString(oReader)
		Else
			SMPID = ""
		End If

		If MessageVersion > 2 Then
			ATSRegulatoryID = ReadShortString(oReader)
		Else
			ATSRegulatoryID = ""
		End If

		' The version 4, 5, 7 and 9 blocks each hold one entry per order, read in the same index
		' order the writer used.
		If MessageVersion > 3 Then
			For liPtr As Integer = 0 To liOrderCount - 1
				Me(liPtr).ParseMessageBytes4(oReader)
			Next

		End If

		' From version 5 on, the full tag strings replace the values that the first block carried
		' as Int64 numbers.
		If MessageVersion > 4 Then
			For liPtr As Integer = 0 To liOrderCount - 1
				Me(liPtr).ParseMessageBytes5(oReader)
			Next

		End If

		If MessageVersion > 5 Then
			AuthorizedTraderID = ReadShortString(oReader)
		Else
			AuthorizedTraderID = ""
		End If

		' HasDecimalPrices and the version 7 price block share one check, matching the writer,
		' which emits the flag just before that block.
		If MessageVersion > 6 Then
			HasDecimalPrices = ReadBoolean(oReader)
			For liPtr As Integer = 0 To liOrderCount - 1
				Me(liPtr).ParseMessageBytes7(oReader)
			Next
		End If

		If MessageVersion > 7 Then
			InstructionExtra = ReadStringDictionary(oReader)
		Else
			InstructionExtra = New Dictionary(Of String, String)
		End If

		If MessageVersion > 8 Then
			For liPtr As Integer = 0 To liOrderCount - 1
				Me(liPtr).ParseMessageBytes9(oReader)
			Next
		End If

		If MessageVersion > 9 Then
			CustOrderHandlingInst = CType(Read7BitInt(oReader), CustOrderHandlingInstType)
		Else
			CustOrderHandlingInst = CType(0, CustOrderHandlingInstType)
		End If

		If MessageVersion > 10 Then
			RoutingOrder = ReadBoolean(oReader)
		Else
			RoutingOrder = False
		End If
	End Sub

	''' <summary>
	''' Builds an element named after the message type with the shared fields as attributes, an
	''' InstructionExtra child holding one Detail element per key and value, and one Order child per
	''' order.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String
		Dim loDoc As New Xml.XmlDocument
		Dim loMainNode, loNode As Xml.XmlNode
		loMainNode = loDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
		loDoc.AppendChild(loMainNode)

		XMLUtil.SaveAttribute(loMainNode, "RoutingOrder", RoutingOrder)
		XMLUtil.SaveAttribute(loMainNode, "AccountID", AccountID)
		XMLUtil.SaveAttribute(loMainNode, "ExchangeID", ExchangeID)
		XMLUtil.SaveAttribute(loMainNode, "ExchangeLoginID", ExchangeLoginID)
		XMLUtil.SaveAttribute(loMainNode, "UserID", UserID)
		XMLUtil.SaveAttribute(loMainNode, "UserName", UserName)
		XMLUtil.SaveAttribute(loMainNode, "UserAddress", UserAddress)
		XMLUtil.SaveAttribute(loMainNode, "MarketID", MarketID)
		XMLUtil.SaveAttribute(loMainNode, "Time", Time.ToString)
		XMLUtil.SaveAttribute(loMainNode, "ExecutingLoginID", ExecutingLoginID)
		XMLUtil.SaveAttribute(loMainNode, "SessionID", SessionID)
		XMLUtil.SaveAttribute(loMainNode, "AppID", AppID)
		XMLUtil.SaveAttribute(loMainNode, "AppName", AppName)
		XMLUtil.SaveAttribute(loMainNode, "UserSvr", UserSvr)
		XMLUtil.SaveAttribute(loMainNode, "PrimaryUser", PrimaryUser.ToString)
		XMLUtil.SaveAttribute(loMainNode, "RoutingUserID", RoutingUserID)
		XMLUtil.SaveAttribute(loMainNode, "RoutingUserName", RoutingUserName)
		XMLUtil.SaveAttribute(loMainNode, "ExchangeLocation", ExchangeLocation)
		XMLUtil.SaveAttribute(loMainNode, "UserRoles", UserRoles)
		XMLUtil.SaveAttribute(loMainNode, "AppType", AppType.ToString)
		XMLUtil.SaveAttribute(loMainNode, "AutoPull", AutoPull.ToString)
		XMLUtil.SaveAttribute(loMainNode, "SMPID", SMPID)
		XMLUtil.SaveAttribute(loMainNode, "ATSRegulatoryID", ATSRegulatoryID)
		XMLUtil.SaveAttribute(loMainNode, "AuthorizedTraderID", AuthorizedTraderID)
		XMLUtil.SaveAttribute(loMainNode, "HasDecimalPrices", HasDecimalPrices)
		XMLUtil.SaveAttribute(loMainNode, "CustOrderHandlingInst", CInt(CustOrderHandlingInst))
		' Unlike the binary count, this Count and the Order children cover every order, including
		' those with Send False.
		XMLUtil.SaveAttribute(loMainNode, "Count", moOrders.Count.ToString)

		Dim loDetail As Xml.XmlNode
		loNode = loDoc.CreateNode(Xml.XmlNodeType.Element, "InstructionExtra", "")
		loMainNode.AppendChild(loNode)
		For Each loItem As KeyValuePair(Of String, String) In InstructionExtra
			loDetail = loDoc.CreateNode(Xml.XmlNodeType.Element, "Detail", "")
			loNode.AppendChild(loDetail)
			XMLUtil.SaveAttribute(loDetail, "Key", loItem.Key)
			XMLUtil.SaveAttribute(loDetail, "Value", loItem.Value)
		Next

		For Each loItem As Order In moOrders
			loItem.BuildMessageXML(loMainNode)
		Next

		Return loMainNode.OuterXml
	End Function

	''' <summary>
	''' One order's revision data. Its build and parse methods are split into blocks numbered by the
	''' message version that added them, and the outer message calls them in matching order.
	''' </summary>
	Public Class Order

		Public UniqueID As String
		Public ExchangeOrderID As String
		Public Volume As Integer
		Public WorkingVolume As Integer
		<Obsolete("Use Price Instead")> Public LimitTicks As Integer
		Public LimitPrice As Price?
		<Obsolete("Use Price Instead")> Public StopTicks As Integer
		Public StopPrice As Price?
		Public RevisionType As Integer
		Public MaxShow As Integer
		Public Tag As String
		<Obsolete("Use Price Instead")> Public TrailTicks As Integer = 0
		Public TrailPrice As Price?
		Public TrailRevisionInterval As Integer
		Public TrailRevisionChange As Integer
		<Obsolete("Use ActivationDetails Instead")> Public ActivationValue As String = ""
		Public FirstExchangeTag As String = ""
		Public LastExchangeTag As String = ""
		Public TagClOrdId As String = ""
		Public MaxVolume As Integer = 0
		Public ActivationDetails As String = ""

		''' <summary>
		''' Only orders with Send True go into the binary payload. The flag itself is not serialized
		''' there, so parsed orders always have it True.
		''' </summary>
		Public Send As Boolean = True

		Friend Sub New()
			UniqueID = ""
			ExchangeOrderID = ""
			Tag = ""
		End Sub

		''' <summary>
		''' First block, present at every version; ParseMessageBytes must read the same fields in
		''' this order.
		''' </summary>
		Friend Sub BuildMessageBytes(poWriter As BinaryWriter)
			WriteShortString(poWriter, UniqueID)
			WriteShortString(poWriter, ExchangeOrderID)
			poWriter.Write(Volume)
			poWriter.Write(LimitTicks)
			poWriter.Write(StopTicks)
			poWriter.Write(RevisionType)
			WriteShortString(poWriter, Tag)
			poWriter.Write(TrailTicks)
			poWriter.Write(TrailRevisionInterval)
			poWriter.Write(TrailRevisionChange)
			WriteShortString(poWriter, ActivationValue)
			' The tags are strings, but this block carries them as Int64. Int64.TryParse leaves
			' lang at 0 for a non-numeric tag, so "123" is sent as 123 and "A7" as 0, and block 5
			' later sends the exact strings.
			Dim lang As Int64 = 0
			Int64.TryParse(FirstExchangeTag, lang)
			poWriter.Write(lang)
			lang = 0
			Int64.TryParse(LastExchangeTag, lang)
			poWriter.Write(lang)
			poWriter.Write(WorkingVolume)
			poWriter.Write(MaxShow)
			WriteShortString(poWriter, TagClOrdId)
		End Sub

		Friend Sub ParseMessageBytes(poReader As BinaryReader)

			UniqueID = UCase(ReadShortString(poReader))
			ExchangeOrderID = ReadShortString(poReader)
			Volume = poReader.ReadInt32
			LimitTicks = poReader.ReadInt32
			StopTicks = poReader.ReadInt32
			RevisionType = poReader.ReadInt32
			Tag = ReadShortString(poReader)
			TrailTicks = poReader.ReadInt32
			TrailRevisionInterval = poReader.ReadInt32
			TrailRevisionChange = poReader.ReadInt32
			ActivationValue = ReadShortString(poReader)
			' For payloads older than version 5 these numeric strings remain the final tag values.
			FirstExchangeTag = poReader.ReadInt64().ToString
			LastExchangeTag = poReader.ReadInt64().ToString
			WorkingVolume = poReader.ReadInt32
			MaxShow = poReader.ReadInt32
			TagClOrdId = ReadShortString(poReader)

		End Sub

		Friend Sub BuildMessageBytes4(poWriter As BinaryWriter)
			poWriter.Write(MaxVolume)
		End Sub

		Friend Sub ParseMessageBytes4(poReader As BinaryReader)
			MaxVolume = poReader.ReadInt32
		End Sub

		Friend Sub BuildMessageBytes5(poWriter As BinaryWriter)
			WriteShortString(poWriter, FirstExchangeTag)
			WriteShortString(poWriter, LastExchangeTag)
		End Sub

		Friend Sub ParseMessageBytes5(poReader As BinaryReader)
			FirstExchangeTag = ReadShortString(poReader)
			LastExchangeTag = ReadShortString(poReader)
		End Sub

		Friend Sub BuildMessageBytes7(poWriter As BinaryWriter)
			WritePrice(poWriter, LimitPrice)
			WritePrice(poWriter, StopPrice)
			WritePrice(poWriter, TrailPrice)
		End Sub

		Friend Sub ParseMessageBytes7(poReader As BinaryReader)
			LimitPrice = ReadPrice(poReader)
			StopPrice = ReadPrice(poReader)
			TrailPrice = ReadPrice(poReader)
		End Sub
		''' <summary>
		''' Uses BinaryWriter.Write(String) directly, a 7-bit length prefix followed by UTF-8 bytes,
		''' so ParseMessageBytes9 reads it with ReadString. ActivationDetails must not be Nothing,
		''' because BinaryWriter rejects a null string.
		''' </summary>
		Friend Sub BuildMessageBytes9(poWriter As BinaryWriter)
			poWriter.Write(ActivationDetails)
		End Sub

		Friend Sub ParseMessageBytes9(poReader As BinaryReader)
			ActivationDetails = poReader.ReadString()
		End Sub

		''' <summary>
		''' Appends an Order element to the given node with every field as an attribute, including
		''' Send and the obsolete tick fields.
		''' </summary>
		Public Sub BuildMessageXML(poNode As Xml.XmlNode)
			Dim loElement As Xml.XmlNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Order", "")
			poNode.AppendChild(loElement)

			XMLUtil.SaveAttribute(loElement, "UniqueID", UniqueID)
			XMLUtil.SaveAttribute(loElement, "ExchangeOrderID", ExchangeOrderID)
			XMLUtil.SaveAttribute(loElement, "Volume", Volume.ToString)
			XMLUtil.SaveAttribute(loElement, "LimitTicks", LimitTicks.ToString)
			XMLUtil.SaveAttribute(loElement, "LimitPrice", LimitPrice)
			XMLUtil.SaveAttribute(loElement, "StopTicks", StopTicks.ToString)
			XMLUtil.SaveAttribute(loElement, "StopPrice", StopPrice)
			XMLUtil.SaveAttribute(loElement, "RevisionType", RevisionType.ToString)
			XMLUtil.SaveAttribute(loElement, "Tag", Tag)
			XMLUtil.SaveAttribute(loElement, "TrailTicks", TrailTicks.ToString)
			XMLUtil.SaveAttribute(loElement, "TrailPrice", TrailPrice)
			XMLUtil.SaveAttribute(loElement, "Send", Send.ToString)
			XMLUtil.SaveAttribute(loElement, "ActivationValue", ActivationValue)
			XMLUtil.SaveAttribute(loElement, "ActivationDetails", ActivationDetails)
			XMLUtil.SaveAttribute(loElement, "MaxShow", MaxShow.ToString)
			XMLUtil.SaveAttribute(loElement, "FirstExchangeTag", FirstExchangeTag)
			XMLUtil.SaveAttribute(loElement, "LastExchangeTag", LastExchangeTag)
			XMLUtil.SaveAttribute(loElement, "WorkingVolume", WorkingVolume.ToString)
			XMLUtil.SaveAttribute(loElement, "TagClOrdId", TagClOrdId)
			XMLUtil.SaveAttribute(loElement, "MaxVolume", MaxVolume)
		End Sub

	End Class

End Class
