' Holds a market's settlement, held settlement, implied settlement, open interest, previous open
' interest, cleared volume and VWAP data as a MarketSettlementD message. Each value sits in a
' private field behind a property whose setter raises that group's changed flag only when the
' value really differs. BuildMessageBytes writes each group starting with its time, and adds the
' group's other fields only when that time has positive ticks, so an unset group costs one time
' value. ParseMessageBytes reads the same sequence with the same tests, so writer and reader must
' keep identical order and conditions. BuildMessageXML emits every field regardless of those
' tests.
Imports System
Imports System.IO

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Xml.Serialization

''' <summary>
''' Published IMARS Settlement price
''' </summary>
Public Class MsgMarketSettlementD
    Inherits MsgMarketBase

#Region "Constants"
    ''' <summary>
    ''' Only one layout exists so far, so ParseMessageBytes has no version branches. A new layout
    ''' would need MessageVersion checks added there.
    ''' </summary>
    Private Const mciMessageVersion As Short = 1
#End Region

#Region "Members"
    ''' <summary>
    ''' Plain public fields with no change tracking, unlike the grouped values below.
    ''' </summary>
    Public ExchangeID As String
    Public Delayed As Boolean

    ''' <summary>
    ''' Backing fields. The constructors and ParseMessageBytes assign these directly, bypassing the
    ''' setters, so copying or decoding never raises a changed flag.
    ''' </summary>
    Private mdSettlementTradeDate As DateTime
    Private mdSettlementTime As DateTime
    ''' <summary>
    ''' Nullable prices, so a group can exist without a price. They are written and read with the
    ''' Write7BitPriceN and Read7BitPriceN helpers.
    ''' </summary>
    Private moSettlementPrice As Price?
    Private moSettlementHeldPrice As Price?
    Private mdSettlementHeldTradeDate As DateTime
    Private mdSettlementHeldTime As DateTime
    Private moImpliedPrice As Price?
    Private moImpliedHeldPrice As Price?
    Private mdImpliedTime As DateTime

    ''' <summary>
    ''' Per-group flags. In this class only the property setters set them to True, and only the
    ''' Changed setter can clear them again.
    ''' </summary>
    Public SettlementChanged As Boolean = False
    Public HeldSettlementChanged As Boolean = False
    Public ImpliedSettlementChanged As Boolean = False

    Private miOpenInterest As Integer
    Private mdOpenInterestTime As DateTime
    Private mdOpenInterestTradeDate As DateTime

    ''' <summary>
    ''' Previous open interest has no flag of its own. Its setters raise OpenInterestChanged.
    ''' </summary>
    Private miPrevOpenInterest As Integer
    Private mdPrevOpenInterestTime As DateTime
    Private mdPrevOpenInterestTradeDate As DateTime

    Public OpenInterestChanged As Boolean = False

    Private miClearedVolume As Integer
    Private mdClearedVolumeTime As DateTime
    Private mdClearedVolumeTradeDate As DateTime
    Public ClearedVolumeChanged As Boolean = False


    Private moVWAPrice As Price?
    Private mdVWAPTime As DateTime
    Private mdVWAPTradeDate As DateTime
    Public VWAPChanged As Boolean = False

#End Region

#Region "Constructor"

    Public Sub New()
        MyBase.New(MessageType.MarketSettlementD, MessageCategory.Depth, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Decoding constructor: the received version and payload go to the base class together with
    ''' the current version.
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.MarketSettlementD, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    <Obsolete("Not needed when all servers are running 4.7.15")>
    Public Sub New(poMessage As MsgMarketSettlement)
        MyBase.New(MessageType.MarketSettlementD, MessageCategory.Depth, mciMessageVersion)

        ' Base tag data is copied first. The field copies below write straight to backing fields,
        ' so the new message starts with Changed = False even if the source had changes.
        Me.TagDataCopyFrom(poMessage)

        ' MarketID and MarketIdent are both copied, because the encoder chooses between them
        ' depending on whether MarketIdent is zero.
        Me.MarketID = poMessage.MarketID
        Me.MarketIdent = poMessage.MarketIdent
        Me.ExchangeID = poMessage.ExchangeID
        Me.Delayed = poMessage.Delayed

        mdSettlementTradeDate = poMessage.SettlementTradeDate
        mdSettlementTime = poMessage.SettlementTime
        moSettlementPrice = poMessage.SettlementPrice
        moSettlementHeldPrice = poMessage.SettlementHeldPrice
        mdSettlementHeldTradeDate = poMessage.SettlementHeldTradeDate
        mdSettlementHeldTime = poMessage.SettlementHeldTime
        moImpliedPrice = poMessage.ImpliedPrice
        moImpliedHeldPrice = poMessage.ImpliedHeldPrice
        mdImpliedTime = poMessage.ImpliedTime

        miOpenInterest = poMessage.OpenInterest
        mdOpenInterestTime = poMessage.OpenInterestTime
        mdOpenInterestTradeDate = poMessage.OpenInterestTradeDate

        miPrevOpenInterest = poMessage.PrevOpenInterest
        mdPrevOpenInterestTime = poMessage.PrevOpenInterestTime
        mdPrevOpenInterestTradeDate = poMessage.PrevOpenInterestTradeDate

        miClearedVolume = poMessage.ClearedVolume
        mdClearedVolumeTime = poMessage.ClearedVolumeTime
        mdClearedVolumeTradeDate = poMessage.ClearedVolumeTradeDate
        moVWAPrice = poMessage.VWAPrice
        mdVWAPTime = poMessage.VWAPTime
        mdVWAPTradeDate = poMessage.VWAPTradeDate

    End Sub

    Public Sub New(poMessage As MsgMarketSettlementD)
        MyBase.New(MessageType.MarketSettlementD, MessageCategory.Depth, mciMessageVersion)

        ' Same copy as the MsgMarketSettlement overload. Ordinary fields come across, but the
        ' source's changed flags do not.
        Me.TagDataCopyFrom(poMessage)

        Me.MarketID = poMessage.MarketID
        Me.MarketIdent = poMessage.MarketIdent
        Me.ExchangeID = poMessage.ExchangeID
        Me.Delayed = poMessage.Delayed

        mdSettlementTradeDate = poMessage.SettlementTradeDate
        mdSettlementTime = poMessage.SettlementTime
        moSettlementPrice = poMessage.SettlementPrice
        moSettlementHeldPrice = poMessage.SettlementHeldPrice
        mdSettlementHeldTradeDate = poMessage.SettlementHeldTradeDate
        mdSettlementHeldTime = poMessage.SettlementHeldTime
        moImpliedPrice = poMessage.ImpliedPrice
        moImpliedHeldPrice = poMessage.ImpliedHeldPrice
        mdImpliedTime = poMessage.ImpliedTime

        miOpenInterest = poMessage.OpenInterest
        mdOpenInterestTime = poMessage.OpenInterestTime
        mdOpenInterestTradeDate = poMessage.OpenInterestTradeDate

        miPrevOpenInterest = poMessage.PrevOpenInterest
        mdPrevOpenInterestTime = poMessage.PrevOpenInterestTime
        mdPrevOpenInterestTradeDate = poMessage.PrevOpenInterestTradeDate

        miClearedVolume = poMessage.ClearedVolume
        mdClearedVolumeTime = poMessage.ClearedVolumeTime
        mdClearedVolumeTradeDate = poMessage.ClearedVolumeTradeDate
        moVWAPrice = poMessage.VWAPrice
        mdVWAPTime = poMessage.VWAPTime
        mdVWAPTradeDate = poMessage.VWAPTradeDate

    End Sub

#End Region

#Region "Message Decode/Encode"

    ''' <summary>
    ''' Sets message tag data to default values
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' Counts default to -1. Prices start as Nothing and times at tick zero (the language
        ' defaults), so a fresh message encodes every group as its time alone.
        ExchangeID = ""
        miOpenInterest = -1
        miPrevOpenInterest = -1
        miClearedVolume = -1
    End Sub

    ''' <summary>
    ''' Encodes message data into message tags
    ''' </summary>
    ''' <returns>Byte array containing message data</returns>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMemStream As MemoryStream
        Dim loBinWriter As BinaryWriter
        Dim lbMessageData As Byte()

        'Create binary writer
        loMemStream = New MemoryStream
        loBinWriter = New BinaryWriter(loMemStream, System.Text.Encoding.UTF8)

        'Add tags to stream
        Message.Write7BitInt(loBinWriter, MarketIdent)
        ' The text MarketID goes on the wire only when the numeric identifier is 0, and the parser
        ' applies the same test. For example, MarketIdent 42 writes just the integer, while 0
        ' writes 0 followed by the MarketID string.
        If MarketIdent = 0 Then Message.WriteShortString(loBinWriter, MarketID)

        Message.WriteShortString(loBinWriter, ExchangeID)
        Message.WriteBoolean(loBinWriter, Delayed)

        'Settlement
        Message.Write7BitDatetime(loBinWriter, mdSettlementTime)
        ' Group pattern: the time is always written, and trade date and price follow only for a
        ' positive time. With SettlementTime at DateTime(0), only the time is written.
        If mdSettlementTime.Ticks > 0 Then
            Message.Write7BitDatetime(loBinWriter, mdSettlementTradeDate)
            Message.Write7BitPriceN(loBinWriter, moSettlementPrice)
        End If

        'HeldSettlement
        Message.Write7BitDatetime(loBinWriter, mdSettlementHeldTime)
        If mdSettlementHeldTime.Ticks > 0 Then
            Message.Write7BitDatetime(loBinWriter, mdSettlementHeldTradeDate)
            Message.Write7BitPriceN(loBinWriter, moSettlementHeldPrice)
        End If
        'Implied settlement
        Message.Write7BitDatetime(loBinWriter, mdImpliedTime)
        ' The implied group has no trade date. Its two prices follow the time directly.
        If mdImpliedTime.Ticks > 0 Then
            Message.Write7BitPriceN(loBinWriter, moImpliedPrice)
            Message.Write7BitPriceN(loBinWriter, moImpliedHeldPrice)
        End If
        'Open interest
        Message.Write7BitDatetime(loBinWriter, mdOpenInterestTime)
        ' A default OpenInterest of -1 never reaches the wire while OpenInterestTime is zero.
        If mdOpenInterestTime.Ticks > 0 Then
            Message.Write7BitDatetime(loBinWriter, mdOpenInterestTradeDate)
            Message.Write7BitInt(loBinWriter, miOpenInterest)
        End If
        'Prev Open interest
        Message.Write7BitDatetime(loBinWriter, mdPrevOpenInterestTime)
        ' Same pattern as the open interest group, for the previous-day values.
        If mdPrevOpenInterestTime.Ticks > 0 Then
            Message.Write7BitDatetime(loBinWriter, mdPrevOpenInterestTradeDate)
            Message.Write7BitInt(loBinWriter, miPrevOpenInterest)
        End If
        'Cleared Volume
        Message.Write7BitDatetime(loBinWriter, mdClearedVolumeTime)
        ' Cleared volume follows the time-gated pattern, as an integer.
        If mdClearedVolumeTime.Ticks > 0 Then
            Message.Write7BitDatetime(loBinWriter, mdClearedVolumeTradeDate)
            Message.Write7BitInt(loBinWriter, miClearedVolume)
        End If
        'VWAP
        Message.Write7BitDatetime(loBinWriter, mdVWAPTime)
        ' VWAP is the last group. The reader expects nothing after it.
        If mdVWAPTime.Ticks > 0 Then
            Message.Write7BitDatetime(loBinWriter, mdVWAPTradeDate)
            Message.Write7BitPriceN(loBinWriter, moVWAPrice)
        End If

        'Trim to actual length
        lbMessageData = loMemStream.ToArray

        Return lbMessageData
    End Function

    ''' <summary>
    ''' Decodes message data from message bytes
    ''' </summary>
    ''' <param name="pbData">The message data. Does not include message header</param>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim loMemStream As MemoryStream
        Dim loBinReader As BinaryReader

        'Create binary reader
        loMemStream = New MemoryStream(pbData)
        loBinReader = New BinaryReader(loMemStream, System.Text.Encoding.UTF8)

        'Read tags from Stream
        MarketIdent = Message.Read7BitInt(loBinReader)
        ' Mirrors the encoder. MarketID is read only when the identifier decoded as 0, otherwise
        ' the next bytes belong to ExchangeID.
        If MarketIdent = 0 Then MarketID = Message.ReadShortString(loBinReader)

        ExchangeID = Message.ReadShortString(loBinReader)
        Delayed = Message.ReadBoolean(loBinReader)

        'Settlement
        mdSettlementTime = Message.Read7BitDatetime(loBinReader)
        ' When the time is not positive, the trade date and price are not read and keep their
        ' current values on this instance.
        If mdSettlementTime.Ticks > 0 Then
            mdSettlementTradeDate = Message.Read7BitDatetime(loBinReader)
            moSettlementPrice = Message.Read7BitPriceN(loBinReader)
        End If

        'HeldSettlement
        mdSettlementHeldTime = Message.Read7BitDatetime(loBinReader)
        If mdSettlementHeldTime.Ticks > 0 Then
            mdSettlementHeldTradeDate = Message.Read7BitDatetime(loBinReader)
            moSettlementHeldPrice = Message.Read7BitPriceN(loBinReader)
        End If

        'Implied settlement
        mdImpliedTime = Message.Read7BitDatetime(loBinReader)
        ' Reads two prices with no trade date, in the order the encoder wrote them.
        If mdImpliedTime.Ticks > 0 Then
            moImpliedPrice = Message.Read7BitPriceN(loBinReader)
            moImpliedHeldPrice = Message.Read7BitPriceN(loBinReader)
        End If

        'Open interest
        mdOpenInterestTime = Message.Read7BitDatetime(loBinReader)
        ' Same gated read for open interest. With a zero time, miOpenInterest keeps its existing
        ' value, for example the -1 from InitMessageData.
        If mdOpenInterestTime.Ticks > 0 Then
            mdOpenInterestTradeDate = Message.Read7BitDatetime(loBinReader)
            miOpenInterest = Message.Read7BitInt(loBinReader)
        End If

        'Prev Open interest
        mdPrevOpenInterestTime = Message.Read7BitDatetime(loBinReader)
        ' Previous open interest uses the same gating as the encoder.
        If mdPrevOpenInterestTime.Ticks > 0 Then
            mdPrevOpenInterestTradeDate = Message.Read7BitDatetime(loBinReader)
            miPrevOpenInterest = Message.Read7BitInt(loBinReader)
        End If

        'Cleared Volume
        mdClearedVolumeTime = Message.Read7BitDatetime(loBinReader)
        ' Cleared volume is read only behind a positive time.
        If mdClearedVolumeTime.Ticks > 0 Then
            mdClearedVolumeTradeDate = Message.Read7BitDatetime(loBinReader)
            miClearedVolume = Message.Read7BitInt(loBinReader)
        End If

        'VWAP
        mdVWAPTime = Message.Read7BitDatetime(loBinReader)
        ' The final group. The payload should end after this read.
        If mdVWAPTime.Ticks > 0 Then
            mdVWAPTradeDate = Message.Read7BitDatetime(loBinReader)
            moVWAPrice = Message.Read7BitPriceN(loBinReader)
        End If
    End Sub

    ''' <summary>
    ''' Builds the message xml string
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As Xml.XmlDocument = New Xml.XmlDocument
        Dim loMsgNode As Xml.XmlNode

        ' The root element is named after MessageType's string form, with no namespace.
        loMsgNode = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        loDoc.AppendChild(loMsgNode)

        ' Every attribute is written unconditionally, including groups whose time is zero and
        ' prices that are Nothing. How those render is up to XMLUtil.SaveAttribute.
        XMLUtil.SaveAttribute(loMsgNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(loMsgNode, "MarketIdent", MarketIdent)
        XMLUtil.SaveAttribute(loMsgNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(loMsgNode, "Delayed", Delayed)

        'Settlement
        XMLUtil.SaveAttribute(loMsgNode, "SettlementPrice", moSettlementPrice)
        XMLUtil.SaveAttribute(loMsgNode, "SettlementTime", mdSettlementTime)
        XMLUtil.SaveAttribute(loMsgNode, "SettlementTradeDate", mdSettlementTradeDate)

        'Held Settlement
        XMLUtil.SaveAttribute(loMsgNode, "SettlementHeldPrice", moSettlementHeldPrice)
        XMLUtil.SaveAttribute(loMsgNode, "SettlementHeldTime", mdSettlementHeldTime)
        XMLUtil.SaveAttribute(loMsgNode, "SettlementHeldTradeDate", mdSettlementHeldTradeDate)

        'Open Interest
        XMLUtil.SaveAttribute(loMsgNode, "OpenInterest", miOpenInterest)
        XMLUtil.SaveAttribute(loMsgNode, "OpenInterestTime", mdOpenInterestTime)
        XMLUtil.SaveAttribute(loMsgNode, "OpenInterestTradeDate", mdOpenInterestTradeDate)

        'Prev Open Interest
        XMLUtil.SaveAttribute(loMsgNode, "PrevOpenInterest", miPrevOpenInterest)
        XMLUtil.SaveAttribute(loMsgNode, "PrevOpenInterestTime", mdPrevOpenInterestTime)
        XMLUtil.SaveAttribute(loMsgNode, "PrevOpenInterestTradeDate", mdPrevOpenInterestTradeDate)

        'Cleared Volume
        XMLUtil.SaveAttribute(loMsgNode, "ClearedVolume", miClearedVolume)
        XMLUtil.SaveAttribute(loMsgNode, "ClearedVolumeTime", mdClearedVolumeTime)
        XMLUtil.SaveAttribute(loMsgNode, "ClearedVolumeTradeDate", mdClearedVolumeTradeDate)

        'VWAP
        XMLUtil.SaveAttribute(loMsgNode, "VWAPrice", moVWAPrice)
        XMLUtil.SaveAttribute(loMsgNode, "VWAPTime", mdVWAPTime)
        XMLUtil.SaveAttribute(loMsgNode, "VWAPTradeDate", mdVWAPTradeDate)

        'Implied
        XMLUtil.SaveAttribute(loMsgNode, "ImpliedPrice", moImpliedPrice)
        XMLUtil.SaveAttribute(loMsgNode, "ImpliedHeldPrice", moImpliedHeldPrice)
        XMLUtil.SaveAttribute(loMsgNode, "ImpliedTime", mdImpliedTime)

        ' Returns only the element's markup. No XML declaration is added.
        Return loMsgNode.OuterXml
    End Function

#End Region

#Region "Properties"
    ''' <summary>
    ''' The getter is True if any of the six group flags is set. The setter writes the same value to
    ''' all six, so assigning False resets every group at once.
    ''' </summary>
    Public Property Changed As Boolean
        Get
            Return SettlementChanged OrElse HeldSettlementChanged OrElse ClearedVolumeChanged OrElse OpenInterestChanged OrElse VWAPChanged OrElse ImpliedSettlementChanged
        End Get
        Set(value As Boolean)
            SettlementChanged = value
            HeldSettlementChanged = value
            ClearedVolumeChanged = value
            OpenInterestChanged = value
            VWAPChanged = value
            ImpliedSettlementChanged = value
        End Set
    End Property

    ''' <summary>
    ''' Same as Changed but ignores ImpliedSettlementChanged. For example, if only ImpliedPrice
    ''' changed, Changed is True and NonImpliedChanged is False.
    ''' </summary>
    Public ReadOnly Property NonImpliedChanged As Boolean
        Get
            Return SettlementChanged OrElse HeldSettlementChanged OrElse ClearedVolumeChanged OrElse OpenInterestChanged OrElse VWAPChanged
        End Get
    End Property

    Public Property SettlementPrice As Price?
        Get
            Return moSettlementPrice
        End Get
        Set(value As Price?)
            ' Nullable Equals compares values and treats two Nothing values as equal, so
            ' re-assigning Nothing, or the same price, leaves SettlementChanged untouched.
            If moSettlementPrice.Equals(value) = False Then
                moSettlementPrice = value
                SettlementChanged = True
            End If
        End Set
    End Property

    Public Property SettlementTime As DateTime
        Get
            Return mdSettlementTime
        End Get
        Set(value As DateTime)
            ' DateTime.CompareTo compares ticks only. A value differing by one tick flags a
            ' change, while one with the same ticks but a different Kind does not.
            If mdSettlementTime.CompareTo(value) <> 0 Then
                mdSettlementTime = value
                SettlementChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The trade date counts toward SettlementChanged as well, so any of the group's three fields
    ''' raises the same flag.
    ''' </summary>
    Public Property SettlementTradeDate As DateTime
        Get
            Return mdSettlementTradeDate
        End Get
        Set(value As DateTime)
            If mdSettlementTradeDate.CompareTo(value) <> 0 Then
                mdSettlementTradeDate = value
                SettlementChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Held settlement values raise HeldSettlementChanged, kept separate from SettlementChanged.
    ''' </summary>
    Public Property SettlementHeldPrice As Price?
        Get
            Return moSettlementHeldPrice
        End Get
        Set(value As Price?)
            If moSettlementHeldPrice.Equals(value) = False Then
                moSettlementHeldPrice = value
                HeldSettlementChanged = True
            End If
        End Set
    End Property
    Public Property SettlementHeldTime As DateTime
        Get
            Return mdSettlementHeldTime
        End Get
        Set(value As DateTime)
            If mdSettlementHeldTime.CompareTo(value) <> 0 Then
                mdSettlementHeldTime = value
                HeldSettlementChanged = True
            End If
        End Set
    End Property

    Public Property SettlementHeldTradeDate As DateTime
        Get
            Return mdSettlementHeldTradeDate
        End Get
        Set(value As DateTime)
            If mdSettlementHeldTradeDate.CompareTo(value) <> 0 Then
                mdSettlementHeldTradeDate = value
                HeldSettlementChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Plain integer comparison. Setting 500 when 500 is already stored raises nothing.
    ''' </summary>
    Public Property OpenInterest As Integer
        Get
            Return miOpenInterest
        End Get
        Set(value As Integer)
            If miOpenInterest <> value Then
                miOpenInterest = value
                OpenInterestChanged = True
            End If
        End Set
    End Property

    Public Property OpenInterestTime As DateTime
        Get
            Return mdOpenInterestTime
        End Get
        Set(value As DateTime)
            If mdOpenInterestTime.CompareTo(value) <> 0 Then
                mdOpenInterestTime = value
                OpenInterestChanged = True
            End If
        End Set
    End Property

    Public Property OpenInterestTradeDate As DateTime
        Get
            Return mdOpenInterestTradeDate
        End Get
        Set(value As DateTime)
            If mdOpenInterestTradeDate.CompareTo(value) <> 0 Then
                mdOpenInterestTradeDate = value
                OpenInterestChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Raises OpenInterestChanged, sharing the flag with current open interest.
    ''' </summary>
    Public Property PrevOpenInterest As Integer
        Get
            Return miPrevOpenInterest
        End Get
        Set(value As Integer)
            If miPrevOpenInterest <> value Then
                miPrevOpenInterest = value
                OpenInterestChanged = True
            End If
        End Set
    End Property

    Public Property PrevOpenInterestTime As DateTime
        Get
            Return mdPrevOpenInterestTime
        End Get
        Set(value As DateTime)
            If mdPrevOpenInterestTime.CompareTo(value) <> 0 Then
                mdPrevOpenInterestTime = value
                OpenInterestChanged = True
            End If
        End Set
    End Property

    Public Property PrevOpenInterestTradeDate As DateTime
        Get
            Return mdPrevOpenInterestTradeDate
        End Get
        Set(value As DateTime)
            If mdPrevOpenInterestTradeDate.CompareTo(value) <> 0 Then
                mdPrevOpenInterestTradeDate = value
                OpenInterestChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Cleared volume and its two dates all raise ClearedVolumeChanged.
    ''' </summary>
    Public Property ClearedVolume As Integer
        Get
            Return miClearedVolume
        End Get
        Set(value As Integer)
            If miClearedVolume <> value Then
                miClearedVolume = value
                ClearedVolumeChanged = True
            End If
        End Set
    End Property

    Public Property ClearedVolumeTime As DateTime
        Get
            Return mdClearedVolumeTime
        End Get
        Set(value As DateTime)
            If mdClearedVolumeTime.CompareTo(value) <> 0 Then
                mdClearedVolumeTime = value
                ClearedVolumeChanged = True
            End If
        End Set
    End Property

    Public Property ClearedVolumeTradeDate As DateTime
        Get
            Return mdClearedVolumeTradeDate
        End Get
        Set(value As DateTime)
            If mdClearedVolumeTradeDate.CompareTo(value) <> 0 Then
                mdClearedVolumeTradeDate = value
                ClearedVolumeChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' VWAP price, time and trade date all raise VWAPChanged.
    ''' </summary>
    Public Property VWAPrice As Price?
        Get
            Return moVWAPrice
        End Get
        Set(value As Price?)
            If moVWAPrice.Equals(value) = False Then
                moVWAPrice = value
                VWAPChanged = True
            End If
        End Set
    End Property


    Public Property VWAPTime As DateTime
        Get
            Return mdVWAPTime
        End Get
        Set(value As DateTime)
            If mdVWAPTime.CompareTo(value) <> 0 Then
                mdVWAPTime = value
                VWAPChanged = True
            End If
        End Set
    End Property

    Public Property VWAPTradeDate As DateTime
        Get
            Return mdVWAPTradeDate
        End Get
        Set(value As DateTime)
            If mdVWAPTradeDate.CompareTo(value) <> 0 Then
                mdVWAPTradeDate = value
                VWAPChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' ImpliedPrice, ImpliedTime and ImpliedHeldPrice all raise ImpliedSettlementChanged, which
    ''' NonImpliedChanged ignores.
    ''' </summary>
    Public Property ImpliedPrice As Price?
        Get
            Return moImpliedPrice
        End Get
        Set(value As Price?)
            If moImpliedPrice.Equals(value) = False Then
                moImpliedPrice = value
                ImpliedSettlementChanged = True
            End If
        End Set
    End Property
    Public Property ImpliedTime As DateTime
        Get
            Return mdImpliedTime
        End Get
        Set(value As DateTime)
            If mdImpliedTime.CompareTo(value) <> 0 Then
                mdImpliedTime = value
                ImpliedSettlementChanged = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' The held implied price shares ImpliedTime. The encoder writes it only when that time is
    ''' positive.
    ''' </summary>
    Public Property ImpliedHeldPrice As Price?
        Get
            Return moImpliedHeldPrice
        End Get
        Set(value As Price?)
            If moImpliedHeldPrice.Equals(value) = False Then
                moImpliedHeldPrice = value
                ImpliedSettlementChanged = True
            End If
        End Set
    End Property
#End Region

End Class
