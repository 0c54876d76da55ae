' Carries a batch of per-market trade, settlement, open-interest, cleared-volume, open/high/low
' and expiry-mode items for one contract, converts them to a compact binary body and back, and
' renders them as XML. BuildMessageBytes writes the contract header and then each item in turn:
' its ItemType code, its MarketIdent, an optional market-table index, a time encoded against the
' previous item's time, and the item's own fields through its Write override. The distinct market
' names follow as a table at the end. ParseMessageBytes reads in the same order, creates the
' concrete Item subclass from each type code, and resolves the table indexes into names only after
' the table has been read.
Imports System.IO
Imports System.Xml

''' <summary>
''' The body layout is defined only by the order of writes in BuildMessageBytes and of reads in
''' ParseMessageBytes, so any change to one must be mirrored in the other.
''' </summary>
Public Class MsgContractTradeD2
    Inherits Message
    ' Make sure to increment CalculateMessageLength() with size of new 
    ' field(s) when adding new instance variables!
    Const mciMessageVersion As Short = 1

    Public ExchangeID As String

    Public ContractID As String

    ''' <summary>
    ''' Carried on the wire in a single byte (IntSize.Byte), unlike the Mode of an ExpiryMode item.
    ''' </summary>
    Public Mode As MarketMode

    Public Group As String

    Public Delayed As Boolean

    ''' <summary>
    ''' Mixed list of Item subclasses. Its order is significant, because each item's time is encoded
    ''' relative to the item before it.
    ''' </summary>
    Public Items As List(Of Item)

    ''' <summary>
    ''' Initialises a new instance of the <see cref="MsgContractTradeD2"/> class.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.ContractTradeD2, MessageCategory.Depth, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Initialises a new instance of the <see cref="MsgContractTradeD2"/> class.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        ' Used when a received body arrives; the received version and raw bytes both go to the
        ' base with this class's version.
        MyBase.New(MessageType.ContractTradeD2, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Initialise a new instance, copying exch/contract
    ''' </summary>
    ''' <param name="poMessage"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal poMessage As MsgContractSnapshotRequest)
        ' Copies only the contract identity from the snapshot request; Mode is set to
        ' MarketMode.Undefined rather than copied, and Items is not assigned here.
        MyBase.New(MessageType.ContractTradeD2, MessageCategory.Depth, mciMessageVersion)
        ExchangeID = poMessage.ExchangeID
        ContractID = poMessage.ContractID
        Mode = MarketMode.Undefined
        Group = poMessage.Group
        Delayed = poMessage.Delayed
    End Sub

    ''' <summary>
    ''' Initialise a new instance, copying data from old message
    ''' </summary>
    ''' <param name="poMessage"></param>
    ''' <remarks></remarks>
    <Obsolete("Not needed when all servers are running 4.7.15")>
    Public Sub New(ByVal poMessage As MsgContractTrade)
        MyBase.New(MessageType.ContractTradeD2, MessageCategory.Depth, mciMessageVersion)
        ' Tag data is copied from the source message first, before this class's own fields are
        ' filled in.
        TagDataCopyFrom(poMessage)
        ExchangeID = poMessage.ExchangeID
        ContractID = poMessage.ContractID
        Mode = poMessage.Mode
        Group = poMessage.Group
        Delayed = poMessage.Delayed
        Items = New List(Of Item)
        For Each loTrade In poMessage.Trades
            ' Each old trade becomes a Trade item with MarketIdent 0, which sends its MarketID
            ' through the market-name table when the message is built.
            Dim loItem As New Trade
            loItem.MarketID = loTrade.MarketID
            loItem.MarketIdent = 0 'Not really neccessary, we don't use ints when serializing from this constructor
            loItem.Time = loTrade.Time
            loItem.TotalTradedVolume = loTrade.TotalTradedVolume
            loItem.TotalTradeCount = loTrade.TotalTradeCount
            loItem.LastTradePrice = loTrade.LastTradePrice
            loItem.LastTradeVolume = loTrade.LastTradeVolume
            loItem.DueToSpread = loTrade.DueToSpread
            loItem.AtBidOrOffer = loTrade.AtBidOrOffer
            loItem.OrderVolumes = loTrade.OrderVolumes
            Items.Add(loItem)
        Next
    End Sub

    ''' <summary>
    ''' Initialise a new instance, copying data from old message
    ''' </summary>
    ''' <param name="poMessage"></param>
    ''' <remarks></remarks>
    <Obsolete("Not needed when all servers are running 4.7.24")>
    Public Sub New(ByVal poMessage As MsgContractTradeD)
        MyBase.New(MessageType.ContractTradeD2, MessageCategory.Depth, mciMessageVersion)
        TagDataCopyFrom(poMessage)
        ExchangeID = poMessage.ExchangeID
        ContractID = poMessage.ContractID
        Mode = poMessage.Mode
        Group = poMessage.Group
        Delayed = poMessage.Delayed
        ' Same conversion as the constructor above, one Trade item per source trade, starting from
        ' a fresh list.
        Items = New List(Of Item)
        For Each loTrade In poMessage.Trades
            Dim loItem As New Trade
            loItem.MarketID = loTrade.MarketID
            loItem.MarketIdent = 0 'Not really neccessary, we don't use ints when serializing from this constructor
            loItem.Time = loTrade.Time
            loItem.TotalTradedVolume = loTrade.TotalTradedVolume
            loItem.TotalTradeCount = loTrade.TotalTradeCount
            loItem.LastTradePrice = loTrade.LastTradePrice
            loItem.LastTradeVolume = loTrade.LastTradeVolume
            loItem.DueToSpread = loTrade.DueToSpread
            loItem.AtBidOrOffer = loTrade.AtBidOrOffer
            loItem.OrderVolumes = loTrade.OrderVolumes
            Items.Add(loItem)
        Next
    End Sub

    ''' <summary>
    ''' Initialise all variables belonging to this class
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' Resets to an empty message. Mode = Nothing gives the enum's zero value, and the empty
        ' Items list makes BuildMessageBytes write an item count of 0 and an empty name table.
        ExchangeID = ""
        ContractID = ""
        Mode = Nothing
        Items = New List(Of Item)
        Group = ""
        Delayed = False

        ' Remember to INCREMENT number off bytes if ADDING any variables here... 
        ' (i.e to MessageLength below) and in CalculateMessageLength() below
    End Sub


    ''' <summary>
    ''' Builds the message data bytes that will be sent over the network
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loStream As New IO.MemoryStream ' 0 bytes
        Dim loWriter As New IO.BinaryWriter(loStream, System.Text.Encoding.UTF8) ' Strings should be UTF8
        ' Write data to stream here using BinaryWriter object (loWriter)
        ' Up to 255 characters in ExchangeID (1 byte)
        Message.WriteShortString(loWriter, ExchangeID)
        ' Up to 255 characters in ContractID (1 byte)
        Message.WriteShortString(loWriter, ContractID)
        ' Header order is ExchangeID, ContractID, Mode, Group, Delayed; ParseMessageBytes reads
        ' them back in exactly this order.
        Message.WriteInt(loWriter, Mode, IntSize.Byte)
        Message.WriteShortString(loWriter, Group)
        Message.WriteBoolean(loWriter, Delayed)
        ' The dictionary gives each distinct MarketID an index in first-seen order, and the list
        ' keeps the names in that same order for the trailing table.
        Dim loMarketNamesToIdents As New Dictionary(Of String, Integer)
        Dim loMarketNames As New List(Of String)
        Dim ldPrevTime As New DateTime(0)
        ' The count comes first so the reader knows how many items to loop over before it reaches
        ' the name table.
        Message.Write7BitInt(loWriter, Items.Count)
        For Each loItem In Items
            ' The type code leads each item so the parser can create the matching subclass before
            ' reading anything else.
            Message.Write7BitInt(loWriter, loItem.Type)
            Message.Write7BitInt(loWriter, loItem.MarketIdent)
            ' Only items whose MarketIdent is 0 get a name-table index written after it; for a
            ' nonzero MarketIdent nothing else about the market is written.
            If loItem.MarketIdent = 0 Then
                Dim liMarketIdent As Integer = 0
                If Not loMarketNamesToIdents.TryGetValue(loItem.MarketID, liMarketIdent) Then
                    ' A new name takes the next free index. For MarketIDs "A", "B", "A" the
                    ' indexes written are 0, 1, 0, and the table holds "A", "B".
                    liMarketIdent = loMarketNamesToIdents.Count
                    loMarketNamesToIdents.Add(loItem.MarketID, liMarketIdent)
                    loMarketNames.Add(loItem.MarketID)
                End If
                Message.Write7BitInt(loWriter, liMarketIdent)
            End If
            ' The first item's time is encoded against DateTime(0), and every later one against
            ' the previous item's time, so reordering Items changes the bytes.
            Message.Write7BitDatetime(loWriter, loItem.Time, ldPrevTime)
            ' The base is updated before the item's Write call, so fields such as TradeDate are
            ' encoded against this item's own Time; Parse follows the same order.
            ldPrevTime = loItem.Time
            loItem.Write(loWriter, ldPrevTime)
        Next
        ' The name table comes after all the items, so the reader can only turn indexes into names
        ' once every item has been read.
        Message.Write7BitInt(loWriter, loMarketNames.Count)
        For Each lsMarket In loMarketNames
            Message.WriteShortString(loWriter, lsMarket)
        Next
        Return loStream.ToArray
    End Function

    ''' <summary>
    ''' Populates this message from the give message data read from the exchange.
    ''' </summary>
    ''' <param name="pbData"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim loStream As New IO.MemoryStream(pbData)
        Dim loReader As New IO.BinaryReader(loStream, System.Text.Encoding.UTF8)
        ' Set/read data from stream here using BinaryReader object (loReader)
        Items = New List(Of Item)
        ExchangeID = Message.ReadShortString(loReader)
        ContractID = Message.ReadShortString(loReader)
        Mode = Message.ReadInt(loReader, IntSize.Byte)
        Group = Message.ReadShortString(loReader)
        Delayed = Message.ReadBoolean(loReader)
        Dim loMarketIdentsToNames As New List(Of String)
        Dim ldPrevTime As New DateTime(0)
        ' The upper bound is read once, at the start of the loop; a count of 0 gives 0 To -1 and
        ' no iterations.
        For liIndex = 0 To Message.Read7BitInt(loReader) - 1
            Dim loItem As Item = Nothing
            ' The type code is cast to ItemType to choose the subclass, whose Read then consumes
            ' that type's own fields.
            Select Case CType(Message.Read7BitInt(loReader), ItemType)
                Case ItemType.Trade : loItem = New Trade
                Case ItemType.Settlement : loItem = New Settlement
                Case ItemType.HeldSettlement : loItem = New HeldSettlement
                Case ItemType.OpenInterest : loItem = New OpenInterest
                Case ItemType.PrevOpenInterest : loItem = New PrevOpenInterest
                Case ItemType.ClearedVolume : loItem = New ClearedVolume
                Case ItemType.Open : loItem = New Open
                Case ItemType.High : loItem = New High
                Case ItemType.Low : loItem = New Low
                Case ItemType.ExpiryMode : loItem = New ExpiryMode
            End Select
            loItem.MarketIdent = Message.Read7BitInt(loReader)
            If loItem.MarketIdent = 0 Then
                ' The table index is held in MarketID as its decimal text (index 1 becomes "1")
                ' until the name table has been read.
                loItem.MarketID = Message.Read7BitInt(loReader)
            End If
            ' Decoded against the previous item's time, the same chain the writer used, with the
            ' base then moved to this item's Time before Read.
            loItem.Time = Message.Read7BitDatetime(loReader, ldPrevTime)
            ldPrevTime = loItem.Time
            loItem.Read(loReader, ldPrevTime)
            Items.Add(loItem)
        Next
        ' The name table is read in the order it was written, so position n holds the name that
        ' was given index n.
        Dim loMarketIdentNames As New List(Of String)
        For liIndex = 0 To Message.Read7BitInt(loReader) - 1
            loMarketIdentNames.Add(Message.ReadShortString(loReader))
        Next
        ' In a second pass, every MarketID that parses as an integer is replaced by the table
        ' entry at that index, so "1" becomes the second name. A MarketID left Nothing fails
        ' TryParse and stays as it is.
        For Each loItem In Items
            Dim liMarketIdent As Integer
            If Integer.TryParse(loItem.MarketID, liMarketIdent) Then loItem.MarketID = loMarketIdentNames(liMarketIdent)
        Next
    End Sub

    ''' <summary>
    ''' Builds a string describing the message content in xml format.
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function BuildMessageXML() As String
        Dim loXmlDoc As New Xml.XmlDocument
        Dim loNode As Xml.XmlNode
        ' The root element is named after MessageType, with the header values as attributes and
        ' one child element per item.
        loNode = loXmlDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        loXmlDoc.AppendChild(loNode)
        XMLUtil.SaveAttribute(loNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(loNode, "ContractID", ContractID)
        XMLUtil.SaveAttribute(loNode, "Group", Group)
        XMLUtil.SaveAttribute(loNode, "Delayed", Delayed)
        XMLUtil.SaveAttribute(loNode, "Mode", Mode.ToString)
        For Each loItem In Items
            With loItem
                Dim loItemNode As Xml.XmlNode
                ' The child element is named after the item's ItemType, for example Trade or
                ' HighPrice-bearing High, in Items order.
                loItemNode = loXmlDoc.CreateNode(XmlNodeType.Element, loItem.Type.ToString, "")
                loNode.AppendChild(loItemNode)
                XMLUtil.SaveAttribute(loItemNode, "MarketID", loItem.MarketID)
                XMLUtil.SaveAttribute(loItemNode, "Time", loItem.Time)
                ' The subclass then adds its own attributes to the child node after the shared
                ' MarketID and Time.
                loItem.BuildMessageXML(loItemNode)
            End With
        Next
        Return loNode.OuterXml
    End Function

#Region "Item Classes"

#Region "Item Base Class"

    ''' <summary>
    ''' The numeric values are the type codes on the wire, from Trade = 0 to ExpiryMode = 9;
    ''' reordering or inserting members changes how existing bodies are read.
    ''' </summary>
    Public Enum ItemType
        Trade
        Settlement
        HeldSettlement
        OpenInterest
        PrevOpenInterest
        ClearedVolume
        Open
        High
        Low
        'FX-54232
        ExpiryMode
    End Enum

    ''' <summary>
    ''' The base for every item kind: it holds the shared market and time fields, and each subclass
    ''' supplies its own binary and XML form.
    ''' </summary>
    Public MustInherit Class Item
        ''' <summary>
        ''' Set once through the backing field _Type in the protected constructor, so each subclass
        ''' fixes its own code.
        ''' </summary>
        Public ReadOnly Property Type As ItemType

        Public MarketID As String
        ''' <summary>
        ''' A value of 0 means the market is carried by name through the message's name table; any
        ''' other value is written alone, with no name.
        ''' </summary>
        Public MarketIdent As Integer
        Public Time As Date

        Protected Sub New(penType As ItemType)
            _Type = penType
        End Sub

        ''' <summary>
        ''' Write and Read must handle the same fields in the same order. pdBaseTime is the item's
        ''' own Time, and subclasses use it to encode dates relative to that time.
        ''' </summary>
        Public MustOverride Sub Write(poWriter As System.IO.BinaryWriter, pdBaseTime As DateTime)
        Public MustOverride Sub Read(poReader As System.IO.BinaryReader, pdBaseTime As DateTime)
        Public MustOverride Sub BuildMessageXML(poNode As Xml.XmlNode)
    End Class

#End Region

#Region "Trade Class"
    ''' <summary>
    ''' A trade update: volumes, count, last price, spread and bid/offer flags, plus per-order
    ''' volumes.
    ''' </summary>
    Public Class Trade
        Inherits Item

        Sub New()
            MyBase.New(ItemType.Trade)
        End Sub

        ''' <summary>
        ''' Built from a single depth trade message; MarketIdent stays 0, so the market goes through
        ''' the name table.
        ''' </summary>
        Public Sub New(poMessage As MsgMarketDepthTradeD)
            MyBase.New(ItemType.Trade)
            MarketID = poMessage.MarketID
            Time = poMessage.Time
            TotalTradedVolume = poMessage.TotalTradedVolume
            TotalTradeCount = poMessage.TotalTradeCount
            LastTradePrice = poMessage.LastTradePrice
            LastTradeVolume = poMessage.LastTradeVolume
            DueToSpread = poMessage.DueToSpread
            AtBidOrOffer = poMessage.AtBidOrOffer
            OrderVolumes = poMessage.OrderVolumes
        End Sub

        Public TotalTradedVolume As Integer

        Public TotalTradeCount As Integer

        Public LastTradePrice As Price

        Public LastTradeVolume As Integer

        Public DueToSpread As Boolean

        Public AtBidOrOffer As BidOffer

        Public OrderVolumes As Integer()

        ''' <summary>
        ''' The write order differs from the order the fields are declared in, and Read must follow
        ''' this order exactly; pdBaseTime is not used by this type.
        ''' </summary>
        Public Overrides Sub Write(poWriter As BinaryWriter, pdBaseTime As Date)
            Message.Write7BitInt(poWriter, TotalTradedVolume)
            Message.Write7BitInt(poWriter, LastTradeVolume)
            Message.WriteBoolean(poWriter, DueToSpread)
            Message.WriteInt(poWriter, AtBidOrOffer, IntSize.Byte)
            Message.WriteIntArray(poWriter, OrderVolumes)
            Message.Write7BitInt(poWriter, TotalTradeCount)
            Message.Write7BitPrice(poWriter, LastTradePrice)
        End Sub

        Public Overrides Sub Read(poReader As BinaryReader, pdBaseTime As Date)
            TotalTradedVolume = Message.Read7BitInt(poReader)
            LastTradeVolume = Message.Read7BitInt(poReader)
            DueToSpread = Message.ReadBoolean(poReader)
            AtBidOrOffer = Message.ReadInt(poReader, IntSize.Byte)
            OrderVolumes = Message.ReadIntArray(poReader)
            TotalTradeCount = Message.Read7BitInt(poReader)
            LastTradePrice = Message.Read7BitPrice(poReader)
        End Sub

        Public Overrides Sub BuildMessageXML(poNode As XmlNode)
            XMLUtil.SaveAttribute(poNode, "TotalTradedVolume", TotalTradedVolume)
            XMLUtil.SaveAttribute(poNode, "TotalTradeCount", TotalTradeCount)
            XMLUtil.SaveAttribute(poNode, "LastTradePrice", LastTradePrice)
            XMLUtil.SaveAttribute(poNode, "LastTradeVolume", LastTradeVolume)
            XMLUtil.SaveAttribute(poNode, "DueToSpread", DueToSpread)
            XMLUtil.SaveAttribute(poNode, "AtBidOrOffer", AtBidOrOffer)
            ' Order volumes are joined with ";", so {5, 3} becomes "5;3"; a missing or empty array
            ' gives an empty attribute.
            Dim lsVolumes = ""
            If OrderVolumes IsNot Nothing AndAlso OrderVolumes.Length > 0 Then
                lsVolumes = String.Join(";", OrderVolumes)
            End If
            XMLUtil.SaveAttribute(poNode, "OrderVolumes", lsVolumes)
        End Sub

    End Class
#End Region

#Region "Settlement Classes"
    ''' <summary>
    ''' A settlement: a business date encoded relative to the item's Time, and a nullable price
    ''' written with the PriceN helpers.
    ''' </summary>
    Public Class Settlement
        Inherits Item

        Sub New()
            MyBase.New(ItemType.Settlement)
        End Sub

        ''' <summary>
        ''' Takes the settlement time, trade date and price from the settlement message.
        ''' </summary>
        Public Sub New(poMessage As MsgMarketSettlementD)
            MyBase.New(ItemType.Settlement)
            MarketID = poMessage.MarketID
            Time = poMessage.SettlementTime
            TradeDate = poMessage.SettlementTradeDate
            Price = poMessage.SettlementPrice
        End Sub

        Public TradeDate As New DateTime                  'The corresponding business date for this settlement
        Public Price As Price?    'Settlement price

        Public Overrides Sub Write(poWriter As BinaryWriter, pdBaseTime As Date)
            ' Passing pdBaseTime, the item's own Time, as the base keeps TradeDate relative to
            ' that time.
            Message.Write7BitDatetime(poWriter, TradeDate, pdBaseTime)
            Message.Write7BitPriceN(poWriter, Price)
        End Sub

        Public Overrides Sub Read(poReader As BinaryReader, pdBaseTime As Date)
            TradeDate = Message.Read7BitDatetime(poReader, pdBaseTime)
            Price = Message.Read7BitPriceN(poReader)
        End Sub

        Public Overrides Sub BuildMessageXML(poNode As XmlNode)
            XMLUtil.SaveAttribute(poNode, "TradeDate", TradeDate)
            XMLUtil.SaveAttribute(poNode, "Price", Price)
        End Sub
    End Class

    ''' <summary>
    ''' Same binary and XML layout as Settlement, but with its own type code; its constructor reads
    ''' the held-settlement fields of the settlement message.
    ''' </summary>
    Public Class HeldSettlement
        Inherits Item

        Sub New()
            MyBase.New(ItemType.HeldSettlement)
        End Sub

        Public Sub New(poMessage As MsgMarketSettlementD)
            MyBase.New(ItemType.HeldSettlement)
            MarketID = poMessage.MarketID
            Time = poMessage.SettlementHeldTime
            TradeDate = poMessage.SettlementHeldTradeDate
            Price = poMessage.SettlementHeldPrice
        End Sub
        Public TradeDate As New DateTime                  'The corresponding business date for this settlement
        Public Price As Price?    'Settlement price

        Public Overrides Sub Write(poWriter As BinaryWriter, pdBaseTime As Date)
            Message.Write7BitDatetime(poWriter, TradeDate, pdBaseTime)
            Message.Write7BitPriceN(poWriter, Price)
        End Sub

        Public Overrides Sub Read(poReader As BinaryReader, pdBaseTime As Date)
            TradeDate = Message.Read7BitDatetime(poReader, pdBaseTime)
            Price = Message.Read7BitPriceN(poReader)
        End Sub

        Public Overrides Sub BuildMessageXML(poNode As XmlNode)
            XMLUtil.SaveAttribute(poNode, "TradeDate", TradeDate)
            XMLUtil.SaveAttribute(poNode, "Price", Price)
        End Sub
    End Class

    ''' <summary>
    ''' An open-interest figure: a business date relative to the item's Time, followed by an
    ''' integer.
    ''' </summary>
    Public Class OpenInterest
        Inherits Item

        Sub New()
            MyBase.New(ItemType.OpenInterest)
        End Sub

        Public Sub New(poMessage As MsgMarketSettlementD)
            MyBase.New(ItemType.OpenInterest)
            MarketID = poMessage.MarketID
            Time = poMessage.OpenInterestTime
            TradeDate = poMessage.OpenInterestTradeDate
            OpenInterest = poMessage.OpenInterest
        End Sub
        Public TradeDate As New DateTime                'The corresponding business date for this figure
        Public OpenInterest As Integer

        Public Overrides Sub Write(poWriter As BinaryWriter, pdBaseTime As Date)
            Message.Write7BitDatetime(poWriter, TradeDate, pdBaseTime)
            Message.Write7BitInt(poWriter, OpenInterest)
        End Sub

        Public Overrides Sub Read(poReader As BinaryReader, pdBaseTime As Date)
            TradeDate = Message.Read7BitDatetime(poReader, pdBaseTime)
            OpenInterest = Message.Read7BitInt(poReader)
        End Sub

        Public Overrides Sub BuildMessageXML(poNode As XmlNode)
            XMLUtil.SaveAttribute(poNode, "TradeDate", TradeDate)
            XMLUtil.SaveAttribute(poNode, "OpenInterest", OpenInterest)
        End Sub
    End Class

    ''' <summary>
    ''' Same layout as OpenInterest under its own type code; its constructor takes the previous
    ''' open-interest fields of the settlement message.
    ''' </summary>
    Public Class PrevOpenInterest
        Inherits Item

        Sub New()
            MyBase.New(ItemType.PrevOpenInterest)
        End Sub
        Public Sub New(poMessage As MsgMarketSettlementD)
            MyBase.New(ItemType.PrevOpenInterest)
            MarketID = poMessage.MarketID
            Time = poMessage.PrevOpenInterestTime
            TradeDate = poMessage.PrevOpenInterestTradeDate
            OpenInterest = poMessage.PrevOpenInterest
        End Sub
        Public TradeDate As New DateTime                'The corresponding business date for this figure
        Public OpenInterest As Integer

        Public Overrides Sub Write(poWriter As BinaryWriter, pdBaseTime As Date)
            Message.Write7BitDatetime(poWriter, TradeDate, pdBaseTime)
            Message.Write7BitInt(poWriter, OpenInterest)
        End Sub

        Public Overrides Sub Read(poReader As BinaryReader, pdBaseTime As Date)
            TradeDate = Message.Read7BitDatetime(poReader, pdBaseTime)
            OpenInterest = Message.Read7BitInt(poReader)
        End Sub

        Public Overrides Sub BuildMessageXML(poNode As XmlNode)
            XMLUtil.SaveAttribute(poNode, "TradeDate", TradeDate)
            XMLUtil.SaveAttribute(poNode, "OpenInterest", OpenInterest)
        End Sub
    End Class

    ''' <summary>
    ''' A cleared-volume figure, laid out like OpenInterest: a relative business date, then an
    ''' integer.
    ''' </summary>
    Public Class ClearedVolume
        Inherits Item

        Sub New()
            MyBase.New(ItemType.ClearedVolume)
        End Sub
        Public Sub New(poMessage As MsgMarketSettlementD)
            MyBase.New(ItemType.ClearedVolume)
            MarketID = poMessage.MarketID
            Time = poMessage.ClearedVolumeTime
            TradeDate = poMessage.ClearedVolumeTradeDate
            ClearedVolume = poMessage.ClearedVolume
        End Sub
        Public TradeDate As New DateTime              'The corresponding business date for this figure
        Public ClearedVolume As Integer

        Public Overrides Sub Write(poWriter As BinaryWriter, pdBaseTime As Date)
            Message.Write7BitDatetime(poWriter, TradeDate, pdBaseTime)
            Message.Write7BitInt(poWriter, ClearedVolume)
        End Sub

        Public Overrides Sub Read(poReader As BinaryReader, pdBaseTime As Date)
            TradeDate = Message.Read7BitDatetime(poReader, pdBaseTime)
            ClearedVolume = Message.Read7BitInt(poReader)
        End Sub

        Public Overrides Sub BuildMessageXML(poNode As XmlNode)
            XMLUtil.SaveAttribute(poNode, "TradeDate", TradeDate)
            XMLUtil.SaveAttribute(poNode, "ClearedVolume", ClearedVolume)
        End Sub
    End Class
#End Region

#Region "High Low Classes"
    ''' <summary>
    ''' An opening price. Open, High and Low take the same Time and TradeDate from a high/low
    ''' message and differ only in which price they copy and in their XML attribute name.
    ''' </summary>
    Public Class Open
        Inherits Item

        Sub New()
            MyBase.New(ItemType.Open)
        End Sub

        Public Sub New(poMessage As MsgMarketHighLowD)
            MyBase.New(ItemType.Open)
            MarketID = poMessage.MarketID
            Time = poMessage.Time
            TradeDate = poMessage.TradeDate
            Price = poMessage.OpenPrice
        End Sub
        Public TradeDate As New DateTime                  'The corresponding business date for this settlement
        Public Price As Price?    'Open price

        Public Overrides Sub Write(poWriter As BinaryWriter, pdBaseTime As Date)
            Message.Write7BitDatetime(poWriter, TradeDate, pdBaseTime)
            Message.Write7BitPriceN(poWriter, Price)
        End Sub

        Public Overrides Sub Read(poReader As BinaryReader, pdBaseTime As Date)
            TradeDate = Message.Read7BitDatetime(poReader, pdBaseTime)
            Price = Message.Read7BitPriceN(poReader)
        End Sub

        Public Overrides Sub BuildMessageXML(poNode As XmlNode)
            XMLUtil.SaveAttribute(poNode, "TradeDate", TradeDate)
            XMLUtil.SaveAttribute(poNode, "OpenPrice", Price)
        End Sub
    End Class
    ''' <summary>
    ''' Highest price, laid out like Open and shown in XML as HighPrice.
    ''' </summary>
    Public Class High
        Inherits Item

        Sub New()
            MyBase.New(ItemType.High)
        End Sub

        Public Sub New(poMessage As MsgMarketHighLowD)
            MyBase.New(ItemType.High)
            MarketID = poMessage.MarketID
            Time = poMessage.Time
            TradeDate = poMessage.TradeDate
            Price = poMessage.HighPrice
        End Sub
        Public TradeDate As New DateTime                  'The corresponding business date for this settlement
        Public Price As Price?    'Settlement price

        Public Overrides Sub Write(poWriter As BinaryWriter, pdBaseTime As Date)
            Message.Write7BitDatetime(poWriter, TradeDate, pdBaseTime)
            Message.Write7BitPriceN(poWriter, Price)
        End Sub

        Public Overrides Sub Read(poReader As BinaryReader, pdBaseTime As Date)
            TradeDate = Message.Read7BitDatetime(poReader, pdBaseTime)
            Price = Message.Read7BitPriceN(poReader)
        End Sub

        Public Overrides Sub BuildMessageXML(poNode As XmlNode)
            XMLUtil.SaveAttribute(poNode, "TradeDate", TradeDate)
            XMLUtil.SaveAttribute(poNode, "HighPrice", Price)
        End Sub
    End Class

    ''' <summary>
    ''' Lowest price, laid out like Open and shown in XML as LowPrice.
    ''' </summary>
    Public Class Low
        Inherits Item

        Sub New()
            MyBase.New(ItemType.Low)
        End Sub

        Public Sub New(poMessage As MsgMarketHighLowD)
            MyBase.New(ItemType.Low)
            MarketID = poMessage.MarketID
            Time = poMessage.Time
            TradeDate = poMessage.TradeDate
            Price = poMessage.LowPrice
        End Sub
        Public TradeDate As New DateTime                  'The corresponding business date for this settlement
        Public Price As Price?    'Settlement price

        Public Overrides Sub Write(poWriter As BinaryWriter, pdBaseTime As Date)
            Message.Write7BitDatetime(poWriter, TradeDate, pdBaseTime)
            Message.Write7BitPriceN(poWriter, Price)
        End Sub

        Public Overrides Sub Read(poReader As BinaryReader, pdBaseTime As Date)
            TradeDate = Message.Read7BitDatetime(poReader, pdBaseTime)
            Price = Message.Read7BitPriceN(poReader)
        End Sub

        Public Overrides Sub BuildMessageXML(poNode As XmlNode)
            XMLUtil.SaveAttribute(poNode, "TradeDate", TradeDate)
            XMLUtil.SaveAttribute(poNode, "LowPrice", Price)
        End Sub
    End Class
#End Region

#Region "Expiry Mode"
    ''' <summary>
    ''' A market's mode, flags, expiry date and security group. It has no business date and ignores
    ''' pdBaseTime.
    ''' </summary>
    Public Class ExpiryMode
        Inherits Item

        Sub New()
            MyBase.New(ItemType.ExpiryMode)
        End Sub
        'Alternative constructor
        Public Sub New(psMarketID As String, pdTime As Date, penMode As MarketMode, penFlags As MarketFlags2, piExpiryDate As Integer, psSecurityGroup As String)
            MyBase.New(ItemType.ExpiryMode)
            MarketID = psMarketID
            Time = pdTime
            Mode = penMode
            Flags = penFlags
            ExpiryDate = piExpiryDate
            SecurityGroup = psSecurityGroup
        End Sub

        Public Mode As MarketMode
        Public Flags As MarketFlags2
        Public ExpiryDate As Integer
        Public SecurityGroup As String

        'Write 
        Public Overrides Sub Write(poWriter As BinaryWriter, pdBaseTime As Date)
            ' Mode and Flags are written as 7-bit integers here, unlike the message header, which
            ' stores Mode in a single byte.
            Message.Write7BitInt(poWriter, Mode)
            Message.Write7BitInt(poWriter, Flags)
            Message.Write7BitInt(poWriter, ExpiryDate)
            Message.WriteShortString(poWriter, SecurityGroup)
        End Sub

        'Read 
        Public Overrides Sub Read(poReader As BinaryReader, pdBaseTime As Date)
            Mode = Message.Read7BitInt(poReader)
            Flags = Message.Read7BitInt(poReader)
            ExpiryDate = Message.Read7BitInt(poReader)
            SecurityGroup = Message.ReadShortString(poReader)
        End Sub

        Public Overrides Sub BuildMessageXML(poNode As XmlNode)
            ' Enum values are rendered in XML by name through ToString, while ExpiryDate is saved
            ' as a plain integer.
            XMLUtil.SaveAttribute(poNode, "Mode", Mode.ToString)
            XMLUtil.SaveAttribute(poNode, "Flags", Flags.ToString)
            XMLUtil.SaveAttribute(poNode, "ExpiryDate", ExpiryDate)
            XMLUtil.SaveAttribute(poNode, "SecurityGroup", SecurityGroup)
        End Sub
    End Class
#End Region

#End Region

End Class
