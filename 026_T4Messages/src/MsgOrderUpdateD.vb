' Represents an order update message that can be written to a compact binary payload, read back
' from one, or rendered as XML. The outer class holds the order's scalar fields and owns two
' collections, TradeList and TradeLegList, whose own binary and XML methods are called from the
' matching outer method at a fixed point in the sequence. Writing and reading walk the fields in
' one identical order, so a field added or moved in one method must be moved the same way in the
' other. The SyncController in SyncCtl is entered by the outer build methods and by both lists'
' Add methods, so building a message and adding trades never interleave. Fields added after
' message version 1 are always written but read only when the incoming MessageVersion is high
' enough, with defaults otherwise.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Text
Imports System.Xml
Imports T4.Common

''' <summary>
''' Adds order, user, routing and fill detail to the base message. Each of the three message
''' functions below handles the base part first, through BaseBuildMessageBytes,
''' BaseParseMessageBytes or BaseToXML.
''' </summary>
Public Class MsgOrderUpdateD
	Inherits MsgOrderUpdateBaseD

	''' <summary>
	''' Highest message version this class writes. BuildMessageBytes always emits the version 2 and
	''' version 3 trailing fields, and both constructors hand this value to the base class.
	''' </summary>
	Private Const mciMessageVersion As Int16 = 3

	''' <summary>
	''' Shared lock for this message and its two trade lists. The list Add methods and the outer
	''' BuildMessageBytes and BuildMessageXML enter it, while ParseMessageBytes, Item, Count and
	''' GetEnumerator do not. Each EnterLock is paired with ExitLock in a Finally, so an exception
	''' while writing does not leave the lock held.
	''' </summary>
	Public ReadOnly SyncCtl As SyncController = New SyncController("T4Messages.MsgOrderUpdateD")

	' Message Version 1
	Public ExchangeOrderID As String
	Public SubmitTime As Date
	Public TradeDate As Date
	Public ExchangeID As String
	Public ExchangeLoginID As String
	Public ExecutingLoginID As String      ' New in version 53461
	Public ExchangeLocation As String      ' New in version 53576
	Public UserID As String
	Public UserName As String          ' New in version 50129
	Public UserAddress As String       ' New in version 54254 replaces ParticipantMneumonic
	Public SessionID As String         ' New in version 52194
	Public AppID As String             ' New in version 54137
	Public AppName As String           ' New in version 54137
	Public BuySell As BuySell
	Public PriceType As PriceType
	Public TimeType As TimeType
	Public CurrentVolume As Int32
	''' <summary>
	''' Nullable prices are written with Write7BitPriceN and read with Read7BitPriceN near the end
	''' of the payload, after ReceiveTime, not next to the volumes they belong with.
	''' </summary>
	Public CurrentLimitPrice As Price?
	Public CurrentStopPrice As Price?      ' Renamed from CurrentAuxPrice in Version 7
	Public NewVolume As Int32
	Public NewLimitPrice As Price?
	Public NewStopPrice As Price?          ' AuxPrice split into Limit and Stop
	Public OpenClose As OpenClose
	Public AccountNumber As String
	Public CTI As CTI
	Public Origin As Origin
	Public AccountCode As AccountCode
	Public MemberAllocation As String
	Public TraderAllocation As String
	Public CustomerReference As String
	''' <summary>
	''' Message version 2 field. It is written right after ActivationDetails and read only when
	''' MessageVersion is above 1; otherwise it is set to None.
	''' </summary>
	Public CustOrderHandlingInst As CustOrderHandlingInstType
	' New in version 3
	Public AvgPriceIndicator As AvgPriceIndicatorType
	''' <summary>
	''' These three version 3 fields are the last values in the binary payload. A version 1 or 2
	''' message leaves them at None, an empty string and None.
	''' </summary>
	Public AvgPriceGroupID As String
	Public ClearingTradePriceType As ClearingTradePriceType
	' End version 3
	Public BillingFee As BillingFee
	Public OmnibusAccount As String
	Public ExecutingGroupID As String
	Public Tag As String
	Public TotalFillVolume As Int32
	Public WorkingVolume As Int32
	Public ExchangeTotalFillVolume As Int32
	Public TrailPrice As Price?
	Public TrailRevisionInterval As Int32
	Public TrailRevisionChange As Int32
	Public OrderLink As OrderLink
	Public OrdersLinked As String
	Public ActivationType As ActivationType
	''' <summary>
	''' Unlike the other strings, this one is written with BinaryWriter.Write and read with
	''' BinaryReader.ReadString, which use .NET's length-prefixed string format. BinaryWriter.Write
	''' throws ArgumentNullException on Nothing, so this field must hold at least an empty string
	''' when bytes are built.
	''' </summary>
	Public ActivationDetails As String 'new in version 53691
	Public PrimaryUser As PrimaryUserType
	Public CurrentMaxShow As Int32
	Public NewMaxShow As Int32         ' MaxShow values separated on 4-20-2007 in version 12907
	Public RoutingUserID As String
	Public RoutingUserName As String
	Public OrderSource As OrderSource
	Public OrderSourceMethod As OrderSourceMethod
	' end version 1

	' New in version 50227
	Public AppType As ApplicationType
	' new in version 53271
	Public MasterType As MasterType

	Public TagClOrdID As String
	Public TagOrigClOrdID As String
	Public TagRelationID As String ' New in version 52426
	Public SMPID As String         ' New in version 53850
	Public SequenceOrder As Int32      ' New in version 53999

	'New in version 54257 - Support MiFID ATS Regulatory ID -----
	Public ATSRegulatoryID As String
	'end new-----------------------------------------------------

	' Max Volume only comes into MsgOrderUpdates right now, not Outcode
	Public MaxVolume As Int32

	' new in version 53357
	Public AuthorizedTraderID As String

	' new in version 53778
	Public InstructionExtra As Dictionary(Of String, String)

	Public ReceiveTime As Date

	''' <summary>
	''' Owned trade collections. InitMessageData and the start of ParseMessageBytes both replace
	''' them with fresh empty lists, so the list objects returned by Trades and TradeLegs can change
	''' identity across those calls.
	''' </summary>
	Private moTrades As TradeList
	Private moTradeLegs As TradeLegList

	''' <summary>
	''' Returns the current list object itself. Trades added through it go out with the next
	''' BuildMessageBytes or BuildMessageXML.
	''' </summary>
	Public ReadOnly Property Trades() As TradeList
		Get
			Return moTrades
		End Get
	End Property

	Public ReadOnly Property TradeLegs() As TradeLegList
		Get
			Return moTradeLegs
		End Get
	End Property


#Region " Trade List "
	''' <summary>
	''' One fill as carried in the binary and XML forms. Every member except Price is ReadOnly and
	''' set only by the constructor.
	''' </summary>
	Public Class Trade
		Public ReadOnly Volume As Int32
		Public Price As Price
		Public ReadOnly ResidualVolume As Int32
		Public ReadOnly Time As DateTime
		Public ReadOnly ExchangeTradeID As String
		Public ReadOnly ExchangeTime As DateTime
		Public ReadOnly ContraTrader As String
		Public ReadOnly ContraBroker As String
		Public ReadOnly TradeDate As DateTime
		' New in version 53998
		Public ReadOnly SequenceOrder As Int32

		''' <summary>
		''' Parameter order is not the binary layout: SequenceOrder comes first here and is never
		''' written to bytes. TradeList.ParseMessageBytes must map each read value to the right
		''' position.
		''' </summary>
		Public Sub New(piSequenceOrder As Int32, piVolume As Int32, poPrice As Price, piResidualVolume As Int32, pdTime As DateTime, psExchangeTradeID As String, pdExchangeTime As DateTime, psContraTrader As String, psContraBroker As String, pdTradeDate As DateTime)
			SequenceOrder = piSequenceOrder
			Volume = piVolume
			Price = poPrice
			ResidualVolume = piResidualVolume
			Time = pdTime
			ExchangeTradeID = psExchangeTradeID
			ExchangeTime = pdExchangeTime
			ContraTrader = psContraTrader
			ContraBroker = psContraBroker
			TradeDate = pdTradeDate
		End Sub

		''' <summary>
		''' Appends one Trade child element under poNode and stores every field, SequenceOrder
		''' included, as an attribute. TradeList.BuildMessageXML calls this once per trade, in list
		''' order.
		''' </summary>
		Public Sub BuildMessageXML(poNode As XmlNode)
			Dim loNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "Trade", "")
			poNode.AppendChild(loNode)
			XMLUtil.SaveAttribute(loNode, "SequenceOrder", SequenceOrder)
			XMLUtil.SaveAttribute(loNode, "Volume", Volume)
			XMLUtil.SaveAttribute(loNode, "Price", Price)
			XMLUtil.SaveAttribute(loNode, "ResidualVolume", ResidualVolume)
			XMLUtil.SaveAttribute(loNode, "Time", Time)
			XMLUtil.SaveAttribute(loNode, "ExchangeTradeID", ExchangeTradeID)
			XMLUtil.SaveAttribute(loNode, "ExchangeTime", ExchangeTime)
			XMLUtil.SaveAttribute(loNode, "ContraTrader", ContraTrader)
			XMLUtil.SaveAttribute(loNode, "ContraBroker", ContraBroker)
			XMLUtil.SaveAttribute(loNode, "TradeDate", TradeDate)
		End Sub
	End Class

	''' <summary>
	''' Ordered collection of fills owned by one MsgOrderUpdateD. Its constructor is Friend, so only
	''' the message creates lists, and it passes itself so Add can take the parent's SyncCtl.
	''' </summary>
	Public Class TradeList
		Private moCol As List(Of Trade) = New List(Of Trade)
		Private moParent As MsgOrderUpdateD

		Friend Sub New(poParent As MsgOrderUpdateD)
			MyBase.New()
			moParent = poParent
		End Sub

		''' <summary>
		''' Builds the Trade outside the lock and holds the parent's SyncCtl only for the List
		''' insertion. The outer build methods hold that same lock while iterating moCol, so an
		''' addition cannot land in the middle of a build.
		''' </summary>
		Public Function Add(piSequenceOrder As Int32, piVolume As Int32, poPrice As Price, piResidualVolume As Int32, pdTime As DateTime, psExchangeTradeID As String, pdExchangeTime As DateTime, psContraTrader As String, psContraBroker As String, pdTradeDate As DateTime) As Trade
			Dim loNew = New Trade(piSequenceOrder, piVolume, poPrice, piResidualVolume, pdTime, psExchangeTradeID, pdExchangeTime, psContraTrader, psContraBroker, pdTradeDate)
			moParent.SyncCtl.EnterLock("MsgOrderUpdateD::TradeList::Add")
			Try
				moCol.Add(loNew)
			Finally
				moParent.SyncCtl.ExitLock("MsgOrderUpdateD::TradeList::Add")
			End Try
			Return loNew
		End Function

		''' <summary>
		''' Takes no lock. The index must be 0 to Count - 1, or List raises
		''' ArgumentOutOfRangeException.
		''' </summary>
		Default Public ReadOnly Property Item(index As Int32) As Trade
			Get
				Return moCol.Item(index)
			End Get
		End Property

		Public ReadOnly Property Count() As Integer
			Get
				Return moCol.Count
			End Get
		End Property

		''' <summary>
		''' Non-generic enumerator over the live List, which lets For Each walk the collection.
		''' Adding a trade during such a walk makes the List enumerator throw
		''' InvalidOperationException on its next step.
		''' </summary>
		Public Function GetEnumerator() As System.Collections.IEnumerator
			Dim loEnum As System.Collections.IEnumerator = moCol.GetEnumerator
			Return loEnum
		End Function

		''' <summary>
		''' Writes a count, then nine fields per trade. SequenceOrder is not written, so parsing
		''' renumbers trades by position. An empty list writes only the count 0. This runs inside
		''' the outer BuildMessageBytes lock, and its field order is the wire layout that
		''' ParseMessageBytes must match exactly.
		''' </summary>
		Friend Sub BuildMessageBytes(poWriter As BinaryWriter)
			Message.Write7BitInt(poWriter, moCol.Count)
			Dim loTrade As Trade
			For i As Int32 = 0 To moCol.Count - 1
				loTrade = Item(i)
				Message.Write7BitInt(poWriter, loTrade.Volume)
				Message.Write7BitPrice(poWriter, loTrade.Price)
				Message.Write7BitInt(poWriter, loTrade.ResidualVolume)
				Message.Write7BitDatetime(poWriter, loTrade.Time)
				Message.WriteShortString(poWriter, loTrade.ExchangeTradeID)
				Message.Write7BitDatetime(poWriter, loTrade.ExchangeTime)
				Message.WriteShortString(poWriter, loTrade.ContraTrader)
				Message.WriteShortString(poWriter, loTrade.ContraBroker)
				Message.Write7BitDatetime(poWriter, loTrade.TradeDate)
			Next
		End Sub

		''' <summary>
		''' Reads the count written by BuildMessageBytes, then that many trades in the same
		''' nine-field order, appending to moCol without taking SyncCtl. A count of zero reads
		''' nothing further.
		''' </summary>
		Friend Sub ParseMessageBytes(poReader As BinaryReader)
			Dim liVolume As Int32
			Dim loPrice As Price
			Dim liResidualVolume As Int32
			Dim ldTime As Date
			Dim lsExchangeTradeID As String
			Dim ldExchangeTime As Date
			Dim lsContraTrader As String
			Dim lsContraBroker As String
			Dim ldTradeDate As Date

			Dim liCount As Int32 = Message.Read7BitInt(poReader)
			For i As Int32 = 0 To liCount - 1
				' Read Trade Information
				liVolume = Message.Read7BitInt(poReader)
				loPrice = Message.Read7BitPrice(poReader)
				liResidualVolume = Message.Read7BitInt(poReader)
				ldTime = Message.Read7BitDatetime(poReader)
				lsExchangeTradeID = Message.ReadShortString(poReader)
				ldExchangeTime = Message.Read7BitDatetime(poReader)
				lsContraTrader = Message.ReadShortString(poReader)
				lsContraBroker = Message.ReadShortString(poReader)
				ldTradeDate = Message.Read7BitDatetime(poReader)

				' SequenceOrder comes from the loop index, not the payload. For example, three
				' trades read back get 0, 1 and 2, whatever values they held when built.
				moCol.Add(New Trade(i, liVolume, loPrice, liResidualVolume, ldTime, lsExchangeTradeID, ldExchangeTime, lsContraTrader, lsContraBroker, ldTradeDate))
			Next
		End Sub

		''' <summary>
		''' Emits Trade elements directly under poNode. The outer BuildMessageXML has already
		''' appended its InstructionExtra element there, so the trades follow it.
		''' </summary>
		Public Sub BuildMessageXML(poNode As XmlNode)
			For Each loItem As Trade In moCol
				loItem.BuildMessageXML(poNode)
			Next
		End Sub
	End Class
#End Region

#Region " Trade Leg List "
	''' <summary>
	''' One leg fill, identified by LegIndex. It carries the same fields as Trade plus LegIndex, but
	''' the binary layout puts ResidualVolume ninth rather than third.
	''' </summary>
	Public Class TradeLeg
		Public ReadOnly LegIndex As Int32
		Public ReadOnly Volume As Int32
		Public Price As Price
		Public ReadOnly Time As DateTime
		Public ReadOnly ExchangeTradeID As String
		Public ReadOnly ExchangeTime As DateTime
		Public ReadOnly ContraTrader As String
		Public ReadOnly ContraBroker As String
		Public ReadOnly ResidualVolume As Int32
		Public ReadOnly TradeDate As DateTime
		' new in version 53999
		Public ReadOnly SequenceOrder As Int32

		Public Sub New(piSequenceOrder As Int32, piLegIndex As Int32, piVolume As Int32, poPrice As Price, pdTime As DateTime, psExchangeTradeID As String, pdExchangeTime As DateTime, psContraTrader As String, psContraBroker As String, piResidualVolume As Int32, pdTradeDate As DateTime)
			SequenceOrder = piSequenceOrder
			LegIndex = piLegIndex
			Volume = piVolume
			Price = poPrice
			Time = pdTime
			ExchangeTradeID = psExchangeTradeID
			ExchangeTime = pdExchangeTime
			ContraTrader = psContraTrader
			ContraBroker = psContraBroker
			ResidualVolume = piResidualVolume
			TradeDate = pdTradeDate
		End Sub

		''' <summary>
		''' Same layout as Trade.BuildMessageXML, with an element named TradeLeg and an extra
		''' LegIndex attribute.
		''' </summary>
		Public Sub BuildMessageXML(poNode As XmlNode)
			Dim loNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "TradeLeg", "")
			poNode.AppendChild(loNode)
			XMLUtil.SaveAttribute(loNode, "SequenceOrder", SequenceOrder)
			XMLUtil.SaveAttribute(loNode, "LegIndex", LegIndex)
			XMLUtil.SaveAttribute(loNode, "Volume", Volume)
			XMLUtil.SaveAttribute(loNode, "Price", Price)
			XMLUtil.SaveAttribute(loNode, "ResidualVolume", ResidualVolume)
			XMLUtil.SaveAttribute(loNode, "Time", Time)
			XMLUtil.SaveAttribute(loNode, "ExchangeTradeID", ExchangeTradeID)
			XMLUtil.SaveAttribute(loNode, "ExchangeTime", ExchangeTime)
			XMLUtil.SaveAttribute(loNode, "ContraTrader", ContraTrader)
			XMLUtil.SaveAttribute(loNode, "ContraBroker", ContraBroker)
			XMLUtil.SaveAttribute(loNode, "TradeDate", TradeDate)
		End Sub
	End Class

	''' <summary>
	''' Mirror of TradeList for leg fills. Its Add takes the parent's SyncCtl, so leg additions are
	''' serialized against the same builds as trade additions.
	''' </summary>
	Public Class TradeLegList
		Private moCol As List(Of TradeLeg) = New List(Of TradeLeg)
		Private moParent As MsgOrderUpdateD

		Friend Sub New(poParent As MsgOrderUpdateD)
			MyBase.New()
			moParent = poParent
		End Sub

		''' <summary>
		''' Constructs the leg outside the lock and inserts it under SyncCtl, exactly as
		''' TradeList.Add does.
		''' </summary>
		Public Function Add(piSequenceOrder As Int32, piLegIndex As Int32, piVolume As Int32, poPrice As Price, pdTime As DateTime, psExchangeTradeID As String, pdExchangeTime As DateTime, psContraTrader As String, psContraBroker As String, piResidualVolume As Int32, pdTradeDate As DateTime) As TradeLeg
			Dim loNew = New TradeLeg(piSequenceOrder, piLegIndex, piVolume, poPrice, pdTime, psExchangeTradeID, pdExchangeTime, psContraTrader, psContraBroker, piResidualVolume, pdTradeDate)
			moParent.SyncCtl.EnterLock("MsgOrderUpdateD::TradeLegList::Add")
			Try
				moCol.Add(loNew)
			Finally
				moParent.SyncCtl.ExitLock("MsgOrderUpdateD::TradeLegList::Add")
			End Try
			Return loNew
		End Function

		Default Public ReadOnly Property Item(index As Int32) As TradeLeg
			Get
				Return moCol.Item(index)
			End Get
		End Property

		Public ReadOnly Property Count() As Integer
			Get
				Return moCol.Count
			End Get
		End Property

		Public Function GetEnumerator() As System.Collections.IEnumerator
			Dim loEnum As System.Collections.IEnumerator = moCol.GetEnumerator
			Return loEnum
		End Function

		''' <summary>
		''' Wire layout is a count, then per leg: LegIndex, Volume, Price, Time, ExchangeTradeID,
		''' ExchangeTime, ContraTrader, ContraBroker, ResidualVolume, TradeDate. ResidualVolume sits
		''' in a different slot than in TradeList, so code copied between the two lists must keep
		''' each list's own order.
		''' </summary>
		Friend Sub BuildMessageBytes(poWriter As BinaryWriter)
			Message.Write7BitInt(poWriter, moCol.Count)
			Dim loTradeLeg As TradeLeg
			For i As Int32 = 0 To moCol.Count - 1
				loTradeLeg = Item(i)
				Message.Write7BitInt(poWriter, loTradeLeg.LegIndex)
				Message.Write7BitInt(poWriter, loTradeLeg.Volume)
				Message.Write7BitPrice(poWriter, loTradeLeg.Price)
				Message.Write7BitDatetime(poWriter, loTradeLeg.Time)
				Message.WriteShortString(poWriter, loTradeLeg.ExchangeTradeID)
				Message.Write7BitDatetime(poWriter, loTradeLeg.ExchangeTime)
				Message.WriteShortString(poWriter, loTradeLeg.ContraTrader)
				Message.WriteShortString(poWriter, loTradeLeg.ContraBroker)
				Message.Write7BitInt(poWriter, loTradeLeg.ResidualVolume)
				Message.Write7BitDatetime(poWriter, loTradeLeg.TradeDate)
			Next
		End Sub

		''' <summary>
		''' Reads legs in the order BuildMessageBytes writes them. Like TradeList, it takes no lock
		''' and numbers SequenceOrder from the loop index, so the first leg read gets 0.
		''' </summary>
		Friend Sub ParseMessageBytes(poReader As BinaryReader)
			Dim liLegIndex As Int32
			Dim liVolume As Int32
			Dim loPrice As Price
			Dim ldTime As Date
			Dim lsExchangeTradeID As String
			Dim ldExchangeTime As Date
			Dim lsContraTrader As String
			Dim lsContraBroker As String
			Dim liResidualVolume As Int32
			Dim ldTradeDate As Date

			Dim liCount As Int32 = Message.Read7BitInt(poReader)
			For i As Int32 = 0 To liCount - 1
				liLegIndex = Message.Read7BitInt(poReader)
				liVolume = Message.Read7BitInt(poReader)
				loPrice = Message.Read7BitPrice(poReader)
				ldTime = Message.Read7BitDatetime(poReader)
				lsExchangeTradeID = Message.ReadShortString(poReader)
				ldExchangeTime = Message.Read7BitDatetime(poReader)
				lsContraTrader = Message.ReadShortString(poReader)
				lsContraBroker = Message.ReadShortString(poReader)
				liResidualVolume = Message.Read7BitInt(poReader)
				ldTradeDate = Message.Read7BitDatetime(poReader)

				moCol.Add(New TradeLeg(i, liLegIndex, liVolume, loPrice, ldTime, lsExchangeTradeID, ldExchangeTime, lsContraTrader, lsContraBroker, liResidualVolume, ldTradeDate))
			Next
		End Sub

		Public Sub BuildMessageXML(poNode As XmlNode)
			For Each loItem As TradeLeg In moCol
				loItem.BuildMessageXML(poNode)
			Next
		End Sub
	End Class
#End Region

#Region " Constructors "
	''' <summary>
	''' Creates an empty outgoing message stamped with the current version, mciMessageVersion.
	''' </summary>
	Public Sub New()
		MyBase.New(Messages.MessageType.OrderUpdateD, mciMessageVersion)
	End Sub

	''' <summary>
	''' For received bytes, this passes the sender's piMessageVersion, this class's
	''' mciMessageVersion and the payload to the base constructor. ParseMessageBytes branches on
	''' MessageVersion to decide whether the version 2 and 3 trailing fields are present.
	''' </summary>
	Public Sub New(piMessageVersion As Int16, pbData As Byte())
		MyBase.New(Messages.MessageType.OrderUpdateD, piMessageVersion, mciMessageVersion, pbData)
	End Sub

	<Obsolete("Not needed when all clients are running 4.7.14")>
	Public Sub New(poMessage As MsgOrderUpdate)
		MyBase.New(Messages.MessageType.OrderUpdateD, mciMessageVersion)
		CopyFrom(poMessage)

		ExchangeOrderID = poMessage.ExchangeOrderID
		SubmitTime = poMessage.SubmitTime
		TradeDate = poMessage.TradeDate
		ExchangeID = poMessage.ExchangeID
		ExchangeLoginID = poMessage.ExchangeLoginID
		ExecutingLoginID = poMessage.ExecutingLoginID
		ExchangeLocation = poMessage.ExchangeLocation
		UserID = poMessage.UserID
		UserName = poMessage.UserName
		UserAddress = poMessage.UserAddress
		SessionID = poMessage.SessionID
		AppID = poMessage.AppID
		AppName = poMessage.AppName
		BuySell = poMessage.BuySell
		PriceType = poMessage.PriceType
		TimeType = poMessage.TimeType
		CurrentVolume = poMessage.CurrentVolume
		CurrentLimitPrice = poMessage.CurrentLimitPrice
		CurrentStopPrice = poMessage.CurrentStopPrice
		NewVolume = poMessage.NewVolume
		NewLimitPrice = poMessage.NewLimitPrice
		NewStopPrice = poMessage.NewStopPrice
		OpenClose = poMessage.OpenClose
		AccountNumber = poMessage.AccountNumber
		CTI = poMessage.CTI
		Origin = poMessage.Origin
		AccountCode = poMessage.AccountCode
		MemberAllocation = poMessage.MemberAllocation
		TraderAllocation = poMessage.TraderAllocation
		CustomerReference = poMessage.CustomerReference
		BillingFee = poMessage.BillingFee
		OmnibusAccount = poMessage.OmnibusAccount
		ExecutingGroupID = poMessage.ExecutingGroupID
		Tag = poMessage.Tag
		TotalFillVolume = poMessage.TotalFillVolume
		WorkingVolume = poMessage.WorkingVolume
		ExchangeTotalFillVolume = poMessage.ExchangeTotalFillVolume
		TrailPrice = poMessage.TrailPrice
		TrailRevisionInterval = poMessage.TrailRevisionInterval
		TrailRevisionChange = poMessage.TrailRevisionChange
		OrderLink = poMessage.OrderLink
		OrdersLinked = poMessage.OrdersLinked
		ActivationType = poMessage.ActivationType

		PrimaryUser = poMessage.PrimaryUser
		CurrentMaxShow = poMessage.CurrentMaxShow
		NewMaxShow = poMessage.NewMaxShow
		RoutingUserID = poMessage.RoutingUserID
		RoutingUserName = poMessage.RoutingUserName
		OrderSource = poMessage.OrderSource
		OrderSourceMethod = poMessage.OrderSourceMethod
		AppType = poMessage.AppType
		MasterType = poMessage.MasterType
		TagClOrdID = poMessage.TagClOrdID
		TagOrigClOrdID = poMessage.TagOrigClOrdID
		TagRelationID = poMessage.TagRelationID
		SMPID = poMessage.SMPID
		SequenceOrder = poMessage.SequenceOrder
		ATSRegulatoryID = poMessage.ATSRegulatoryID
		MaxVolume = poMessage.MaxVolume
		AuthorizedTraderID = poMessage.AuthorizedTraderID
		' Assigns the same Dictionary object rather than a new one, so later changes made through
		' either message show in both.
		InstructionExtra = poMessage.InstructionExtra
		ReceiveTime = poMessage.ReceiveTime
		ActivationDetails = poMessage.ActivationDetails
		moTrades = New TradeList(Me)
		For Each loTrade As MsgOrderUpdate.Trade In poMessage.Trades
			' Source trade prices are nullable while Trade.Price is not. GetValueOrDefault
			' therefore turns a missing price into the default Price value.
			moTrades.Add(loTrade.SequenceOrder, loTrade.Volume, loTrade.Price.GetValueOrDefault(), loTrade.ResidualVolume, loTrade.Time, loTrade.ExchangeTradeID, loTrade.ExchangeTime, loTrade.ContraTrader, loTrade.ContraBroker, loTrade.TradeDate)
		Next
		moTradeLegs = New TradeLegList(Me)
		For Each loTradeLeg As MsgOrderUpdate.TradeLeg In poMessage.TradeLegs
			moTradeLegs.Add(loTradeLeg.SequenceOrder, loTradeLeg.LegIndex, loTradeLeg.Volume, loTradeLeg.Price.GetValueOrDefault(), loTradeLeg.Time, loTradeLeg.ExchangeTradeID, loTradeLeg.ExchangeTime, loTradeLeg.ContraTrader, loTradeLeg.ContraBroker, loTradeLeg.ResidualVolume, loTradeLeg.TradeDate)
		Next
	End Sub
#End Region

#Region " Message Functions "
	''' <summary>
	''' Runs the base reset first through BaseInitMessageData. It then sets these strings to empty,
	''' the listed enum fields to None or Undefined, and replaces both trade lists and
	''' InstructionExtra with fresh empty ones. An empty InstructionExtra lets BuildMessageXML loop
	''' over it, and an empty ActivationDetails lets BinaryWriter.Write accept it.
	''' </summary>
	Protected Overrides Sub InitMessageData()
		BaseInitMessageData()
		ExchangeOrderID = ""
		ExchangeID = ""
		ExchangeLoginID = ""
		ExecutingLoginID = ""
		ExchangeLocation = ""
		UserID = ""
		UserName = ""
		UserAddress = ""
		SessionID = ""
		AppID = ""
		AppName = ""
		AccountNumber = ""
		MemberAllocation = ""
		TraderAllocation = ""
		CustomerReference = ""
		CustOrderHandlingInst = CustOrderHandlingInstType.None
		AvgPriceIndicator = AvgPriceIndicatorType.None
		AvgPriceGroupID = ""
		ClearingTradePriceType = ClearingTradePriceType.None
		OmnibusAccount = ""
		ExecutingGroupID = ""
		Tag = ""
		OrdersLinked = ""
		RoutingUserID = ""
		RoutingUserName = ""
		OrderSource = OrderSource.Undefined
		OrderSourceMethod = OrderSourceMethod.None
		moTrades = New TradeList(Me)
		moTradeLegs = New TradeLegList(Me)
		TagClOrdID = ""
		TagOrigClOrdID = ""
		TagRelationID = ""
		SMPID = ""
		ATSRegulatoryID = ""
		AuthorizedTraderID = ""
		InstructionExtra = New Dictionary(Of String, String)
		ActivationDetails = ""
	End Sub

	''' <summary>
	''' Serializes the base part and then every field in a fixed order, under SyncCtl so trade
	''' additions cannot interleave. The order is: scalar fields, then the trade and leg lists, then
	''' later additions, the nullable prices, InstructionExtra and ActivationDetails, and last the
	''' version 2 and 3 fields. The version fields are always written, and they sit at the end,
	''' where ParseMessageBytes looks for them only when MessageVersion allows.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loMS As MemoryStream = New MemoryStream()
		' ParseMessageBytes opens its BinaryReader with the same UTF8 encoding, so the
		' length-prefixed ActivationDetails string reads back as written.
		Dim loWriter As BinaryWriter = New BinaryWriter(loMS, System.Text.Encoding.UTF8)
		SyncCtl.EnterLock("MsgOrderUpdate::BuildMessageBytes")
		Try
			BaseBuildMessageBytes(loWriter)

			Message.WriteShortString(loWriter, ExchangeOrderID)
			Message.Write7BitDatetime(loWriter, TradeDate)
			Message.WriteShortString(loWriter, ExchangeID)
			Message.WriteShortString(loWriter, ExchangeLoginID)
			Message.WriteShortString(loWriter, UserID)
			Message.WriteShortString(loWriter, UserName)
			Message.WriteShortString(loWriter, UserAddress)
			' Enums go out in the Byte size. ParseMessageBytes reads each one back with the same
			' size and casts it to its enum type, so the two lists of sizes must match.
			Message.WriteInt(loWriter, BuySell, Message.IntSize.Byte)
			Message.WriteInt(loWriter, PriceType, Message.IntSize.Byte)
			Message.WriteInt(loWriter, TimeType, Message.IntSize.Byte)
			Message.Write7BitInt(loWriter, CurrentVolume)
			Message.Write7BitInt(loWriter, NewVolume)
			Message.WriteInt(loWriter, OpenClose, Message.IntSize.Byte)
			Message.WriteShortString(loWriter, AccountNumber)
			Message.WriteInt(loWriter, CTI, Message.IntSize.Byte)
			Message.WriteInt(loWriter, Origin, Message.IntSize.Byte)
			Message.WriteInt(loWriter, AccountCode, Message.IntSize.Byte)
			Message.WriteShortString(loWriter, MemberAllocation)
			Message.WriteShortString(loWriter, TraderAllocation)
			Message.WriteShortString(loWriter, CustomerReference)
			Message.WriteShortString(loWriter, Tag)
			Message.Write7BitInt(loWriter, TotalFillVolume)
			Message.Write7BitInt(loWriter, WorkingVolume)
			Message.WriteShortString(loWriter, ExecutingLoginID)
			Message.Write7BitInt(loWriter, TrailRevisionInterval)
			Message.Write7BitInt(loWriter, TrailRevisionChange)
			Message.WriteInt(loWriter, OrderLink, Message.IntSize.Byte)
			Message.WriteShortString(loWriter, OrdersLinked)
			Message.Write7BitDatetime(loWriter, SubmitTime)
			Message.WriteInt(loWriter, BillingFee, Message.IntSize.Byte)
			Message.WriteShortString(loWriter, OmnibusAccount)
			Message.WriteShortString(loWriter, ExecutingGroupID)
			Message.WriteShortString(loWriter, SessionID)
			Message.WriteShortString(loWriter, AppID)
			Message.WriteShortString(loWriter, AppName)
			Message.WriteInt(loWriter, ActivationType, Message.IntSize.Byte)
			' Build Trade List
			moTrades.BuildMessageBytes(loWriter)
			' The two lists sit between ActivationType and PrimaryUser. Each writes its own count
			' first, so an empty list costs only one count value.
			moTradeLegs.BuildMessageBytes(loWriter)

			Message.WriteInt(loWriter, PrimaryUser, Message.IntSize.Byte)
			Message.Write7BitInt(loWriter, CurrentMaxShow)
			Message.Write7BitInt(loWriter, NewMaxShow)
			Message.WriteShortString(loWriter, RoutingUserID)
			Message.WriteShortString(loWriter, RoutingUserName)
			Message.WriteShortString(loWriter, ExchangeLocation)
			Message.WriteInt(loWriter, OrderSource, Message.IntSize.Byte)
			Message.WriteInt(loWriter, AppType, Message.IntSize.Byte)
			Message.WriteInt(loWriter, MasterType, Message.IntSize.Byte)


			Message.WriteInt(loWriter, OrderSourceMethod, Message.IntSize.Byte)
			Message.WriteShortString(loWriter, TagClOrdID)
			Message.WriteShortString(loWriter, TagOrigClOrdID)
			Message.WriteShortString(loWriter, TagRelationID)
			Message.WriteShortString(loWriter, SMPID)
			Message.Write7BitInt(loWriter, SequenceOrder)
			Message.WriteShortString(loWriter, ATSRegulatoryID)
			Message.Write7BitInt(loWriter, MaxVolume)
			Message.WriteShortString(loWriter, AuthorizedTraderID)
			Message.Write7BitDatetime(loWriter, ReceiveTime)
			' These five nullable prices are read back by ParseMessageBytes in this exact order:
			' current limit, current stop, new limit, new stop, trail.
			Message.Write7BitPriceN(loWriter, CurrentLimitPrice)
			Message.Write7BitPriceN(loWriter, CurrentStopPrice)
			Message.Write7BitPriceN(loWriter, NewLimitPrice)
			Message.Write7BitPriceN(loWriter, NewStopPrice)
			Message.Write7BitPriceN(loWriter, TrailPrice)
			Message.WriteStringDictionary(loWriter, InstructionExtra)

			' Read back with loReader.ReadString in ParseMessageBytes, for every message version
			' and before the versioned fields.
			loWriter.Write(ActivationDetails)

			' Start Message Version 2
			Message.Write7BitInt(loWriter, CustOrderHandlingInst)
			' End Message Version 2

			' Start Message Version 3
			Message.Write7BitInt(loWriter, AvgPriceIndicator)
			Message.WriteShortString(loWriter, AvgPriceGroupID)
			Message.Write7BitInt(loWriter, ClearingTradePriceType)
			' End Message Version 3

		Finally
			SyncCtl.ExitLock("MsgOrderUpdate::BuildMessageBytes")
		End Try

		' MemoryStream.ToArray copies the whole stream from its start, whatever the current
		' position. It is taken after the lock is released.
		Return loMS.ToArray()
	End Function

	''' <summary>
	''' Reads fields in exactly the order BuildMessageBytes writes them, starting with the base
	''' part, and takes no SyncCtl lock. Both trade lists are replaced by new empty ones first, so
	''' parsing does not append to trades already held.
	''' </summary>
	Protected Overrides Sub ParseMessageBytes(pbData As Byte())
		Dim loMS As MemoryStream = New MemoryStream(pbData)
		Dim loReader As BinaryReader = New BinaryReader(loMS, System.Text.Encoding.UTF8)
		moTrades = New TradeList(Me)
		moTradeLegs = New TradeLegList(Me)

		BaseParseMessageBytes(loReader)
		ExchangeOrderID = Message.ReadShortString(loReader)
		TradeDate = Message.Read7BitDatetime(loReader)
		ExchangeID = Message.ReadShortString(loReader)
		ExchangeLoginID = Message.ReadShortString(loReader)
		' UserID, ExecutingGroupID, SessionID and AppID are upper-cased on read but written as
		' given. A message built with UserID "abc" therefore parses back with "ABC".
		UserID = UCase(Message.ReadShortString(loReader))
		UserName = Message.ReadShortString(loReader)
		UserAddress = Message.ReadShortString(loReader)
		BuySell = CType(Message.ReadInt(loReader, Message.IntSize.Byte), BuySell)
		PriceType = CType(Message.ReadInt(loReader, Message.IntSize.Byte), PriceType)
		TimeType = CType(Message.ReadInt(loReader, Message.IntSize.Byte), TimeType)
		CurrentVolume = Message.Read7BitInt(loReader)
		NewVolume = Message.Read7BitInt(loReader)
		OpenClose = CType(Message.ReadInt(loReader, Message.IntSize.Byte), OpenClose)
		AccountNumber = Message.ReadShortString(loReader)
		CTI = CType(Message.ReadInt(loReader, Message.IntSize.Byte), CTI)
		Origin = CType(Message.ReadInt(loReader, Message.IntSize.Byte), Origin)
		AccountCode = CType(Message.ReadInt(loReader, Message.IntSize.Byte), AccountCode)
		MemberAllocation = Message.ReadShortString(loReader)
		TraderAllocation = Message.ReadShortString(loReader)
		CustomerReference = Message.ReadShortString(loReader)
		Tag = Message.ReadShortString(loReader)
		TotalFillVolume = Message.Read7BitInt(loReader)
		WorkingVolume = Message.Read7BitInt(loReader)
		ExecutingLoginID = Message.ReadShortString(loReader)
		TrailRevisionInterval = Message.Read7BitInt(loReader)
		TrailRevisionChange = Message.Read7BitInt(loReader)
		OrderLink = CType(Message.ReadInt(loReader, Message.IntSize.Byte), OrderLink)
		OrdersLinked = Message.ReadShortString(loReader)
		SubmitTime = Message.Read7BitDatetime(loReader)
		BillingFee = CType(Message.ReadInt(loReader, Message.IntSize.Byte), BillingFee)
		OmnibusAccount = Message.ReadShortString(loReader)
		ExecutingGroupID = UCase(Message.ReadShortString(loReader))
		SessionID = UCase(Message.ReadShortString(loReader))
		AppID = UCase(Message.ReadShortString(loReader))
		AppName = Message.ReadShortString(loReader)
		ActivationType = CType(Message.ReadInt(loReader, Message.IntSize.Byte), ActivationType)
		' Read Trade List
		moTrades.ParseMessageBytes(loReader)
		' Trades first, then legs, matching their place between ActivationType and PrimaryUser in
		' BuildMessageBytes.
		moTradeLegs.ParseMessageBytes(loReader)

		PrimaryUser = CType(Message.ReadInt(loReader, Message.IntSize.Byte), PrimaryUserType)
		CurrentMaxShow = Message.Read7BitInt(loReader)
		NewMaxShow = Message.Read7BitInt(loReader)
		RoutingUserID = Message.ReadShortString(loReader)
		RoutingUserName = Message.ReadShortString(loReader)
		ExchangeLocation = Message.ReadShortString(loReader)
		OrderSource = CType(Message.ReadInt(loReader, Message.IntSize.Byte), OrderSource)
		AppType = CType(Message.ReadInt(loReader, Message.IntSize.Byte), ApplicationType)
		MasterType = CType(Message.ReadInt(loReader, Message.IntSize.Byte), MasterType)
		OrderSourceMethod = CType(Message.ReadInt(loReader, Message.IntSize.Byte), OrderSourceMethod)
		TagClOrdID = Message.ReadShortString(loReader)
		TagOrigClOrdID = Message.ReadShortString(loReader)
		TagRelationID = Message.ReadShortString(loReader)
		SMPID = Message.ReadShortString(loReader)
		SequenceOrder = Message.Read7BitInt(loReader)
		ATSRegulatoryID = Message.ReadShortString(loReader)
		MaxVolume = Message.Read7BitInt(loReader)
		AuthorizedTraderID = Message.ReadShortString(loReader)
		ReceiveTime = Message.Read7BitDatetime(loReader)
		CurrentLimitPrice = Message.Read7BitPriceN(loReader)
		CurrentStopPrice = Message.Read7BitPriceN(loReader)
		NewLimitPrice = Message.Read7BitPriceN(loReader)
		NewStopPrice = Message.Read7BitPriceN(loReader)
		TrailPrice = Message.Read7BitPriceN(loReader)
		InstructionExtra = Message.ReadStringDictionary(loReader)

		ActivationDetails = loReader.ReadString

		' Start Message Version 2
		If MessageVersion > 1 Then
			' Only senders at version 2 or later wrote this value. For a version 1 message nothing
			' is read here, and the field is set to None.
			CustOrderHandlingInst = CType(Message.Read7BitInt(loReader), CustOrderHandlingInstType)
		Else
			CustOrderHandlingInst = CustOrderHandlingInstType.None
		End If
		' End Message Version 2

		' Start Message Version 3
		If MessageVersion > 2 Then
			' Version 3 fields are read in the order they are written: indicator, group ID, price
			' type. A version 2 message takes the Else branch, so CustOrderHandlingInst was read
			' above while these three become None, an empty string and None.
			AvgPriceIndicator = CType(Message.Read7BitInt(loReader), AvgPriceIndicatorType)
			AvgPriceGroupID = Message.ReadShortString(loReader)
			ClearingTradePriceType = CType(Message.Read7BitInt(loReader), ClearingTradePriceType)
		Else
			AvgPriceIndicator = AvgPriceIndicatorType.None
			AvgPriceGroupID = ""
			ClearingTradePriceType = ClearingTradePriceType.None

		End If
		' End Message Version 3

	End Sub

	''' <summary>
	''' Builds a new XML document whose root element is named after MessageType and fills its
	''' attributes under SyncCtl. It then adds an InstructionExtra element followed by Trade and
	''' TradeLeg elements, and returns the root's OuterXml string.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String
		Dim loXML As XmlDocument
		Dim loSaveNode As XmlNode
		Dim loExtraNode As XmlNode

		loXML = New XmlDocument()
		Dim loNode As XmlNode = loXML.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
		loXML.AppendChild(loNode)
		SyncCtl.EnterLock("MsgOrderUpdate::BuildMessageXML")
		Try
			' Save in Version 1
			BaseToXML(loNode)
			XMLUtil.SaveAttribute(loNode, "ExchangeOrderID", ExchangeOrderID)
			XMLUtil.SaveAttribute(loNode, "TradeDate", TradeDate)
			XMLUtil.SaveAttribute(loNode, "ExchangeID", ExchangeID)
			XMLUtil.SaveAttribute(loNode, "ExchangeLoginID", ExchangeLoginID)
			XMLUtil.SaveAttribute(loNode, "UserID", UserID)
			XMLUtil.SaveAttribute(loNode, "UserName", UserName)
			XMLUtil.SaveAttribute(loNode, "UserAddress", UserAddress)
			XMLUtil.SaveAttribute(loNode, "BuySell", BuySell)
			XMLUtil.SaveAttribute(loNode, "PriceType", PriceType)
			XMLUtil.SaveAttribute(loNode, "TimeType", TimeType)
			XMLUtil.SaveAttribute(loNode, "CurrentVolume", CurrentVolume)
			XMLUtil.SaveAttribute(loNode, "CurrentLimitPrice", CurrentLimitPrice)
			XMLUtil.SaveAttribute(loNode, "CurrentStopPrice", CurrentStopPrice)
			XMLUtil.SaveAttribute(loNode, "NewVolume", NewVolume)
			XMLUtil.SaveAttribute(loNode, "NewLimitPrice", NewLimitPrice)
			XMLUtil.SaveAttribute(loNode, "NewStopPrice", NewStopPrice)
			XMLUtil.SaveAttribute(loNode, "OpenClose", OpenClose)
			XMLUtil.SaveAttribute(loNode, "AccountNumber", AccountNumber)
			XMLUtil.SaveAttribute(loNode, "CTI", CTI)
			XMLUtil.SaveAttribute(loNode, "Origin", Origin)
			XMLUtil.SaveAttribute(loNode, "AccountCode", AccountCode)
			XMLUtil.SaveAttribute(loNode, "MemberAllocation", MemberAllocation)
			XMLUtil.SaveAttribute(loNode, "TraderAllocation", TraderAllocation)
			XMLUtil.SaveAttribute(loNode, "CustomerReference", CustomerReference)
			XMLUtil.SaveAttribute(loNode, "Tag", Tag)
			XMLUtil.SaveAttribute(loNode, "TotalFillVolume", TotalFillVolume)
			XMLUtil.SaveAttribute(loNode, "WorkingVolume", WorkingVolume)
			XMLUtil.SaveAttribute(loNode, "ExecutingLoginID", ExecutingLoginID)
			XMLUtil.SaveAttribute(loNode, "TrailPrice", TrailPrice)
			XMLUtil.SaveAttribute(loNode, "TrailRevisionInterval", TrailRevisionInterval)
			XMLUtil.SaveAttribute(loNode, "TrailRevisionChange", TrailRevisionChange)
			XMLUtil.SaveAttribute(loNode, "OrderLink", OrderLink)
			XMLUtil.SaveAttribute(loNode, "OrdersLinked", OrdersLinked)
			XMLUtil.SaveAttribute(loNode, "SubmitTime", SubmitTime)
			XMLUtil.SaveAttribute(loNode, "BillingFee", BillingFee)
			XMLUtil.SaveAttribute(loNode, "OmnibusAccount", OmnibusAccount)
			XMLUtil.SaveAttribute(loNode, "ExecutingGroupID", ExecutingGroupID)
			XMLUtil.SaveAttribute(loNode, "SessionID", SessionID)
			XMLUtil.SaveAttribute(loNode, "AppID", AppID)
			XMLUtil.SaveAttribute(loNode, "AppName", AppName)
			XMLUtil.SaveAttribute(loNode, "ActivationType", ActivationType)
			XMLUtil.SaveAttribute(loNode, "ActivationDetails", ActivationDetails)
			XMLUtil.SaveAttribute(loNode, "PrimaryUser", PrimaryUser)
			XMLUtil.SaveAttribute(loNode, "CurrentMaxShow", CurrentMaxShow)
			XMLUtil.SaveAttribute(loNode, "NewMaxShow", NewMaxShow)
			XMLUtil.SaveAttribute(loNode, "RoutingUserID", RoutingUserID)
			XMLUtil.SaveAttribute(loNode, "RoutingUserName", RoutingUserName)
			XMLUtil.SaveAttribute(loNode, "ExchangeLocation", ExchangeLocation)
			XMLUtil.SaveAttribute(loNode, "OrderSource", OrderSource)
			XMLUtil.SaveAttribute(loNode, "OrderSourceMethod", OrderSourceMethod)
			XMLUtil.SaveAttribute(loNode, "AppType", AppType)
			XMLUtil.SaveAttribute(loNode, "MasterType", MasterType)
			XMLUtil.SaveAttribute(loNode, "TagClOrdID", TagClOrdID)
			XMLUtil.SaveAttribute(loNode, "TagOrigClOrdID", TagOrigClOrdID)
			XMLUtil.SaveAttribute(loNode, "TagRelationID", TagRelationID)
			XMLUtil.SaveAttribute(loNode, "SMPID", SMPID)
			XMLUtil.SaveAttribute(loNode, "SequenceOrder", SequenceOrder)
			XMLUtil.SaveAttribute(loNode, "ATSRegulatoryID", ATSRegulatoryID)
			XMLUtil.SaveAttribute(loNode, "MaxVolume", MaxVolume)
			XMLUtil.SaveAttribute(loNode, "AuthorizedTraderID", AuthorizedTraderID)
			XMLUtil.SaveAttribute(loNode, "ReceiveTime", ReceiveTime)
			' CustOrderHandlingInst and the version 3 attributes are always written, whatever
			' MessageVersion the message was parsed at. Older versions carry the defaults that
			' ParseMessageBytes set.
			XMLUtil.SaveAttribute(loNode, "CustOrderHandlingInst", CustOrderHandlingInst)

			' Save Message Version 3 Fields
			XMLUtil.SaveAttribute(loNode, "AvgPriceIndicator", AvgPriceIndicator)
			XMLUtil.SaveAttribute(loNode, "AvgPriceGroupID", AvgPriceGroupID)
			XMLUtil.SaveAttribute(loNode, "ClearingTradePriceType", ClearingTradePriceType)

			' EX. <InstructionExtra><Detail Key="KeyValue" Value="ValueValue" /></InstructionExtra>
			loExtraNode = loXML.CreateNode(XmlNodeType.Element, "InstructionExtra", "")
			' The InstructionExtra element is added even when the dictionary is empty. The empty
			' dictionary from InitMessageData yields an element with no Detail children.
			loNode.AppendChild(loExtraNode)
			For Each loKVP As KeyValuePair(Of String, String) In InstructionExtra
				loSaveNode = loXML.CreateNode(XmlNodeType.Element, "Detail", "")
				loExtraNode.AppendChild(loSaveNode)
				XMLUtil.SaveAttribute(loSaveNode, "Key", loKVP.Key)
				XMLUtil.SaveAttribute(loSaveNode, "Value", loKVP.Value)
			Next
			' Trade and TradeLeg elements follow InstructionExtra as siblings under the root, each
			' group in list order.
			moTrades.BuildMessageXML(loNode)
			moTradeLegs.BuildMessageXML(loNode)


		Finally
			SyncCtl.ExitLock("MsgOrderUpdate::BuildMessageXML")
		End Try

		Return loNode.OuterXml
	End Function
#End Region

End Class
