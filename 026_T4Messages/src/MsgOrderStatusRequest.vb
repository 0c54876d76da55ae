' Carries a request for the status of one or more orders that share account, exchange and user
' details, and converts it to and from a versioned binary layout and XML. The shared fields sit on
' the message, and order identifiers sit in nested Order objects kept in a private ArrayList,
' added through Add and read through Item, Count and GetEnumerator. BuildMessageBytes writes the
' strings with BinaryWriter.Write(String), then the count and records of orders whose Send flag is
' set, then the fields added in later versions. ParseMessageBytes reads them in the same order and
' supplies defaults for fields that an older MessageVersion lacks.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Text

Public Class MsgOrderStatusRequest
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
	''' <summary>
	''' Private, so only parsing changes it within this class; it travels right after AppID in the
	''' binary layout.
	''' </summary>
	Private RiskManager As Boolean
	Public AppName As String
	Public UserRoles As String
	Public Time As DateTime
	Public UserSvr As String
	Public PrimaryUser As PrimaryUserType
	Public RoutingUserID As String
	Public RoutingUserName As String
	Public AppType As ApplicationType
	''' <summary>
	''' Holds Order objects as Object; Item and the build loop cast each entry back with CType.
	''' </summary>
	Private moCol As ArrayList

	''' <summary>
	''' Version stamped on messages built here; BuildMessageBytes always writes every field up to
	''' version 5.
	''' </summary>
	Private Const mciMessageVersion As Short = 5

	Sub New()
		MyBase.New(T4.Messages.MessageType.OrderStatusRequest, T4.Messages.MessageCategory.Order, mciMessageVersion)
	End Sub

	Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(T4.Messages.MessageType.OrderStatusRequest, T4.Messages.MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True)
	End Sub

	''' <summary>
	''' Sets each string field to empty and starts an empty order list; PrimaryUser, AppType, Time
	''' and RiskManager keep their type defaults.
	''' </summary>
	Protected Overrides Sub InitMessageData()

		'AccountID, ExchangeID, MarketID, ExchangeLoginID, UserID, UserName, UserAddress, UserSvr, UserRoutingID(s)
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

		moCol = New ArrayList
	End Sub

	Public Function Add() As Order
		Dim loNew As New Order
		moCol.Add(loNew)
		Add = loNew
	End Function

	Default Readonly Property Item(index As Integer) As Order
		Get
			Item = CType(moCol(index), Order)
		End Get
	End Property

	ReadOnly Property Count() As Integer
		Get
			Count = moCol.Count
		End Get
	End Property

	Function GetEnumerator() As IEnumerator
		GetEnumerator = moCol.GetEnumerator
	End Function

	''' <summary>
	''' Each string passes through IfNull with an empty-string fallback before
	''' BinaryWriter.Write(String), which writes a 7-bit length prefix and UTF-8 bytes. The Send
	''' count is computed first because the parser reads exactly that many order records.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim s As New MemoryStream
		Dim oWriter As New BinaryWriter(s, Encoding.UTF8)
		Dim loOrder As Order
		Dim liCount As Integer = 0

		For Each loOrder In moCol
			If loOrder.Send Then liCount += 1
		Next

		oWriter.Write(IfNull(AccountID, ""))
		oWriter.Write(IfNull(ExchangeID, ""))
		oWriter.Write(IfNull(MarketID, ""))
		oWriter.Write(IfNull(ExchangeLoginID, ""))
		oWriter.Write(IfNull(UserID, ""))
		oWriter.Write(IfNull(UserName, ""))
		oWriter.Write(IfNull(UserAddress, ""))
		oWriter.Write(Time.Ticks)
		oWriter.Write(IfNull(ExecutingLoginID, ""))
		oWriter.Write(IfNull(SessionID, ""))
		oWriter.Write(IfNull(AppID, ""))
		oWriter.Write(RiskManager)
		oWriter.Write(IfNull(AppName, ""))
		oWriter.Write(IfNull(UserSvr, ""))
		oWriter.Write(liCount)

		For liPtr As Integer = 0 To moCol.Count - 1
			loOrder = CType(moCol.Item(liPtr), Order)
			If loOrder.Send Then
				loOrder.BuildMessageBytes(oWriter)
			End If
		Next


		' PrimaryUser is written as a full 4-byte Int32 after the orders, while AppType goes
		' through WriteInt with IntSize.Byte; the parser reads both with the same sizes.
		oWriter.Write(CInt(PrimaryUser))
		oWriter.Write(IfNull(RoutingUserID, ""))
		oWriter.Write(IfNull(RoutingUserName, ""))
		oWriter.Write(IfNull(ExchangeLocation, ""))
		oWriter.Write(IfNull(UserRoles, ""))
		WriteInt(oWriter, CInt(AppType), IntSize.Byte)

		Return s.ToArray
	End Function

	''' <summary>
	''' Replaces the order list, then reads fields in write order. For example, a version 3 payload
	''' fills RoutingUserID, RoutingUserName and ExchangeLocation from the stream but sets UserRoles
	''' to empty and AppType to 0.
	''' </summary>
	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

		Dim loStream As New MemoryStream(pbData)
		Dim oReader As New BinaryReader(loStream, Encoding.UTF8)
		moCol = New ArrayList

		' AccountID, UserID, SessionID and AppID, and each order's UniqueID, are upper-cased on
		' read only.
		AccountID = UCase(oReader.ReadString)
		ExchangeID = oReader.ReadString
		MarketID = oReader.ReadString
		ExchangeLoginID = oReader.ReadString
		UserID = UCase(oReader.ReadString)
		UserName = oReader.ReadString
		UserAddress = oReader.ReadString
		' Ticks carry no DateTime.Kind, so the result is Unspecified.
		Time = New DateTime(oReader.ReadInt64)
		ExecutingLoginID = oReader.ReadString
		SessionID = UCase(oReader.ReadString)
		AppID = UCase(oReader.ReadString)
		RiskManager = oReader.ReadBoolean
		AppName = oReader.ReadString
		UserSvr = oReader.ReadString
		Dim liOrderCount As Integer = oReader.ReadInt32
		Dim loOrder As Order
		For liPtr As Integer = 0 To liOrderCount - 1
			loOrder = New Order
			moCol.Add(loOrder)
			loOrder.ParseMessageBytes(oReader)
		Next

		PrimaryUser = CType(oReader.ReadInt32, PrimaryUserType)
		If MessageVersion > 1 Then
			RoutingUserID = oReader.ReadString
			RoutingUserName = oReader.ReadString
		Else
			' Version 1 payloads have no routing user, so the routing fields copy UserID, already
			' upper-cased above, and UserName.
			RoutingUserID = UserID
			RoutingUserName = UserName
		End If

		If MessageVersion > 2 Then
			ExchangeLocation = oReader.ReadString
		Else
			ExchangeLocation = ""
		End If

		If MessageVersion > 3 Then
			UserRoles = oReader.ReadString
		Else
			UserRoles = ""
		End If

		If MessageVersion > 4 Then
			AppType = CType(ReadInt(oReader, IntSize.Byte), ApplicationType)
		Else
			AppType = CType(0, ApplicationType)
		End If

	End Sub

	''' <summary>
	''' Lists every order, including those with Send False, and Count is the full list size rather
	''' than the number sent.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String
		Dim loDoc As New Xml.XmlDocument
		Dim loMainNode As Xml.XmlNode
		loMainNode = loDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
		loDoc.AppendChild(loMainNode)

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
		XMLUtil.SaveAttribute(loMainNode, "RiskManager", RiskManager.ToString)
		XMLUtil.SaveAttribute(loMainNode, "AppName", AppName)
		XMLUtil.SaveAttribute(loMainNode, "UserSvr", UserSvr)
		XMLUtil.SaveAttribute(loMainNode, "PrimaryUser", PrimaryUser.ToString)
		XMLUtil.SaveAttribute(loMainNode, "RoutingUserID", RoutingUserID)
		XMLUtil.SaveAttribute(loMainNode, "RoutingUserName", RoutingUserName)
		XMLUtil.SaveAttribute(loMainNode, "ExchangeLocation", ExchangeLocation)
		XMLUtil.SaveAttribute(loMainNode, "UserRoles", UserRoles)
		XMLUtil.SaveAttribute(loMainNode, "AppType", AppType.ToString)
		XMLUtil.SaveAttribute(loMainNode, "Count", moCol.Count.ToString)

		For Each loItem As Order In moCol
			loItem.BuildMessageXML(loMainNode)
		Next

		Return loMainNode.OuterXml
	End Function

	''' <summary>
	''' Identifies one order by UniqueID, ExchangeOrderID and Tag; Send only decides whether the
	''' outer message writes the order and is not part of its binary record.
	''' </summary>
	Public Class Order

		Private msUniqueID As String
		Private msExchangeOrderID As String
		Private msTag As String
		Private mbSend As Boolean

		Public Property Send() As Boolean
			Get
				Send = mbSend
			End Get
			Set(Value As Boolean)
				mbSend = Value
			End Set
		End Property

		Public Property UniqueID() As String
			Get
				UniqueID = msUniqueID
			End Get
			Set(Value As String)
				msUniqueID = Value
			End Set
		End Property

		Public Property ExchangeOrderID() As String
			Get
				ExchangeOrderID = msExchangeOrderID
			End Get
			Set(Value As String)
				msExchangeOrderID = Value
			End Set
		End Property

		Public Property Tag() As String
			Get
				Tag = msTag
			End Get
			Set(Value As String)
				msTag = Value
			End Set
		End Property

		Friend Sub New()
			msUniqueID = ""
			msExchangeOrderID = ""
			msTag = ""
			mbSend = True
		End Sub


		''' <summary>
		''' Writes three length-prefixed strings in the order ParseMessageBytes reads them.
		''' </summary>
		Friend Sub BuildMessageBytes(poWriter As BinaryWriter)
			poWriter.Write(IfNull(msUniqueID, ""))
			poWriter.Write(IfNull(msExchangeOrderID, ""))
			poWriter.Write(IfNull(msTag, ""))
		End Sub

		Friend Sub ParseMessageBytes(poReader As BinaryReader)

			msUniqueID = UCase(poReader.ReadString)
			msExchangeOrderID = poReader.ReadString
			msTag = poReader.ReadString


		End Sub

		Public Sub BuildMessageXML(poNode As Xml.XmlNode)
			Dim loElement As Xml.XmlNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Order", "")
			poNode.AppendChild(loElement)

			XMLUtil.SaveAttribute(loElement, "UniqueID", UniqueID)
			XMLUtil.SaveAttribute(loElement, "ExchangeOrderID", ExchangeOrderID)
			XMLUtil.SaveAttribute(loElement, "Tag", Tag)
			XMLUtil.SaveAttribute(loElement, "Send", Send.ToString)

		End Sub
	End Class

End Class
