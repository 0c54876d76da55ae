' Carries settlement and held settlement prices, implied prices, open interest and its previous
' value, cleared volume and VWAP for one market, each group stamped with a time. The byte form
' identifies the market by MarketIdent, adding MarketID only when the ident is 0, then gives
' ExchangeID. After that come seven groups, each led by its timestamp, and a group's other fields
' are present only when that timestamp has more than zero ticks. ParseMessageBytes must follow
' exactly the same branching. Property setters raise a flag per group only on a real change, and
' Changed and NonImpliedChanged sum up those flags, which travel in neither the bytes nor the XML.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.Text

Public Class MsgRTDMarketSettlement : Inherits MsgMarketBase

    Private Const mciMessageVersion As Short = 1

    ''' <summary>
    ''' Public field, sent as a short string right after the market identity.
    ''' </summary>
    Public ExchangeID As String

    ''' <summary>
    ''' Settlement group. SettlementTime decides whether the trade date and price are serialized.
    ''' </summary>
    Private mdSettlementTradeDate As Date
    Private mdSettlementTime As Date
    Private moSettlementPrice As Price?

    ''' <summary>
    ''' Held settlement group, written and read in the same pattern as the settlement group.
    ''' </summary>
    Private moSettlementHeldPrice As Price?
    Private mdSettlementHeldTradeDate As Date
    Private mdSettlementHeldTime As Date

    ''' <summary>
    ''' Implied group has no trade date. ImpliedTime decides whether both implied prices are
    ''' serialized.
    ''' </summary>
    Private moImpliedPrice As Price?
    Private moImpliedHeldPrice As Price?
    Private mdImpliedTime As Date

    ''' <summary>
    ''' Change flags. The property setters set them when a value actually differs, and callers can
    ''' also set or clear them directly since they are public fields.
    ''' </summary>
    Public SettlementChanged As Boolean = False
    Public HeldSettlementChanged As Boolean = False
    Public ImpliedSettlementChanged As Boolean = False

    ''' <summary>
    ''' Open interest and previous open interest are separate groups on the wire but share
    ''' OpenInterestChanged.
    ''' </summary>
    Private miOpenInterest As Integer
    Private mdOpenInterestTime As Date
    Private mdOpenInterestTradeDate As Date
    Private miPrevOpenInterest As Integer
    Private mdPrevOpenInterestTime As Date
    Private mdPrevOpenInterestTradeDate As Date
    Public OpenInterestChanged As Boolean = False

    ''' <summary>
    ''' Cleared volume group, led by ClearedVolumeTime.
    ''' </summary>
    Private miClearedVolume As Integer
    Private mdClearedVolumeTime As Date
    Private mdClearedVolumeTradeDate As Date
    Public ClearedVolumeChanged As Boolean = False

    ''' <summary>
    ''' VWAP group, led by VWAPTime.
    ''' </summary>
    Private moVWAPrice As Price?
    Private mdVWAPTime As Date
    Private mdVWAPTradeDate As Date
    Public VWAPChanged As Boolean = False

    Public Sub New()
        MyBase.New(MessageType.RTDMarketSettlement, MessageCategory.RTD, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.RTDMarketSettlement, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub

    ''' <summary>
    ''' Counts start at -1, so an unset open interest or cleared volume reads as -1 rather than 0.
    ''' Prices stay Nothing and dates stay at zero ticks, so every group stays out of the byte form
    ''' until its time is set.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ExchangeID = ""
        miOpenInterest = -1
        miPrevOpenInterest = -1
        miClearedVolume = -1
    End Sub

    ''' <summary>
    ''' Example: take MarketIdent 42 with only the settlement time, trade date and price set. The
    ''' output is the ident, ExchangeID, those three settlement values, then six more zero-tick
    ''' timestamps with nothing after them. A value whose group time is still zero, such as a
    ''' VWAPrice set without VWAPTime, is not written.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms, System.Text.Encoding.UTF8)

        Write7BitInt(bw, Me.MarketIdent)
        ' MarketID is written only when MarketIdent is 0. A nonzero ident is sent on its own.
        If Me.MarketIdent = 0 Then
            WriteShortString(bw, Me.MarketID)
        End If

        WriteShortString(bw, Me.ExchangeID)
        Write7BitDatetime(bw, mdSettlementTime)
        ' A default Date has 0 ticks, so an unset settlement time is written alone and its trade
        ' date and price are skipped.
        If mdSettlementTime.Ticks > 0 Then
            Write7BitDatetime(bw, mdSettlementTradeDate)
            Write7BitPriceN(bw, moSettlementPrice)
        End If

        Write7BitDatetime(bw, mdSettlementHeldTime)
        If mdSettlementHeldTime.Ticks > 0 Then
            Write7BitDatetime(bw, mdSettlementHeldTradeDate)
            Write7BitPriceN(bw, moSettlementHeldPrice)
        End If

        Write7BitDatetime(bw, mdImpliedTime)
        ' The implied group writes two prices and no trade date, and ParseMessageBytes must match
        ' that.
        If mdImpliedTime.Ticks > 0 Then
            Write7BitPriceN(bw, moImpliedPrice)
            Write7BitPriceN(bw, moImpliedHeldPrice)
        End If

        Write7BitDatetime(bw, mdOpenInterestTime)
        If mdOpenInterestTime.Ticks > 0 Then
            Write7BitDatetime(bw, mdOpenInterestTradeDate)
            Write7BitInt(bw, miOpenInterest)
        End If

        Write7BitDatetime(bw, mdPrevOpenInterestTime)
        If mdPrevOpenInterestTime.Ticks > 0 Then
            Write7BitDatetime(bw, mdPrevOpenInterestTradeDate)
            Write7BitInt(bw, miPrevOpenInterest)
        End If

        Write7BitDatetime(bw, mdClearedVolumeTime)
        If mdClearedVolumeTime.Ticks > 0 Then
            Write7BitDatetime(bw, mdClearedVolumeTradeDate)
            Write7BitInt(bw, miClearedVolume)
        End If

        Write7BitDatetime(bw, mdVWAPTime)
        If mdVWAPTime.Ticks > 0 Then
            Write7BitDatetime(bw, mdVWAPTradeDate)
            Write7BitPriceN(bw, moVWAPrice)
        End If

        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Matches BuildMessageBytes branch for branch. Each timestamp is read first, and its dependent
    ''' fields are read only when its ticks exceed zero. Skipped fields keep the values they already
    ''' held, and the change flags are not touched.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim ms As New MemoryStream(pbData)
        Dim brData As New BinaryReader(ms, System.Text.Encoding.UTF8)

        Me.MarketIdent = Read7BitInt(brData)
        ' For a nonzero ident, MarketID is not in the payload and keeps its current value.
        If Me.MarketIdent = 0 Then
            Me.MarketID = ReadShortString(brData)
        End If

        Me.ExchangeID = ReadShortString(brData)
        Me.mdSettlementTime = Read7BitDatetime(brData)
        If mdSettlementTime.Ticks > 0 Then
            Me.mdSettlementTradeDate = Read7BitDatetime(brData)
            Me.moSettlementPrice = Read7BitPriceN(brData)
        End If

        Me.mdSettlementHeldTime = Read7BitDatetime(brData)
        If mdSettlementHeldTime.Ticks > 0 Then
            Me.mdSettlementHeldTradeDate = Read7BitDatetime(brData)
            Me.moSettlementHeldPrice = Read7BitPriceN(brData)
        End If

        Me.mdImpliedTime = Read7BitDatetime(brData)
        If mdImpliedTime.Ticks > 0 Then
            Me.moImpliedPrice = Read7BitPriceN(brData)
            Me.moImpliedHeldPrice = Read7BitPriceN(brData)
        End If

        Me.mdOpenInterestTime = Read7BitDatetime(brData)
        If mdOpenInterestTime.Ticks > 0 Then
            Me.mdOpenInterestTradeDate = Read7BitDatetime(brData)
            Me.miOpenInterest = Read7BitInt(brData)
        End If

        Me.mdPrevOpenInterestTime = Read7BitDatetime(brData)
        If mdPrevOpenInterestTime.Ticks > 0 Then
            Me.mdPrevOpenInterestTradeDate = Read7BitDatetime(brData)
            Me.miPrevOpenInterest = Read7BitInt(brData)
        End If

        Me.mdClearedVolumeTime = Read7BitDatetime(brData)
        If mdClearedVolumeTime.Ticks > 0 Then
            Me.mdClearedVolumeTradeDate = Read7BitDatetime(brData)
            Me.miClearedVolume = Read7BitInt(brData)
        End If

        Me.mdVWAPTime = Read7BitDatetime(brData)
        If mdVWAPTime.Ticks > 0 Then
            Me.mdVWAPTradeDate = Read7BitDatetime(brData)
            Me.moVWAPrice = Read7BitPriceN(brData)
        End If

    End Sub

    ''' <summary>
    ''' Writes every field as an attribute whatever its timestamp says. Groups left out of the byte
    ''' form still appear here with their unset values, such as -1 or zero-tick dates.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As New Xml.XmlDocument
        Dim loNode As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        loDoc.AppendChild(loNode)

        XMLUtil.SaveAttribute(loNode, "MarketID", Me.MarketID)
        XMLUtil.SaveAttribute(loNode, "MarketIdent", Me.MarketIdent)
        XMLUtil.SaveAttribute(loNode, "ExchangeID", Me.ExchangeID)
        XMLUtil.SaveAttribute(loNode, "SettlementPrice", Me.moSettlementPrice)
        XMLUtil.SaveAttribute(loNode, "SettlementTime", mdSettlementTime)
        XMLUtil.SaveAttribute(loNode, "SettlementTradeDate", Me.mdSettlementTradeDate)
        XMLUtil.SaveAttribute(loNode, "SettlementHeldPrice", Me.moSettlementHeldPrice)
        XMLUtil.SaveAttribute(loNode, "SettlementHeldTime", mdSettlementHeldTime)
        XMLUtil.SaveAttribute(loNode, "SettlementHeldTradeDate", Me.mdSettlementHeldTradeDate)
        XMLUtil.SaveAttribute(loNode, "OpenInterest", Me.miOpenInterest)
        XMLUtil.SaveAttribute(loNode, "OpenInterestTime", mdOpenInterestTime)
        XMLUtil.SaveAttribute(loNode, "OpenInterestTradeDate", Me.mdOpenInterestTradeDate)
        XMLUtil.SaveAttribute(loNode, "PrevOpenInterest", Me.miPrevOpenInterest)
        XMLUtil.SaveAttribute(loNode, "PrevOpenInterestTime", mdPrevOpenInterestTime)
        XMLUtil.SaveAttribute(loNode, "PrevOpenInterestTradeDate", Me.mdPrevOpenInterestTradeDate)
        XMLUtil.SaveAttribute(loNode, "ClearedVolume", Me.miClearedVolume)
        XMLUtil.SaveAttribute(loNode, "ClearedVolumeTime", mdClearedVolumeTime)
        XMLUtil.SaveAttribute(loNode, "ClearedVolumeTradeDate", Me.mdClearedVolumeTradeDate)
        XMLUtil.SaveAttribute(loNode, "VWAPrice", Me.moVWAPrice)
        XMLUtil.SaveAttribute(loNode, "VWAPTime", mdVWAPTime)
        XMLUtil.SaveAttribute(loNode, "VWAPTradeDate", Me.mdVWAPTradeDate)
        XMLUtil.SaveAttribute(loNode, "ImpliedPrice", Me.moImpliedPrice)
        XMLUtil.SaveAttribute(loNode, "ImpliedHeldPrice", Me.moImpliedHeldPrice)
        XMLUtil.SaveAttribute(loNode, "ImpliedTime", mdImpliedTime)


        Return loNode.OuterXml
    End Function

    ''' <summary>
    ''' Get is True if any of the six group flags is set. Set writes the same value to all six, so
    ''' assigning False clears every flag at once.
    ''' </summary>
    Public Property Changed() As Boolean
        Get
            Return Me.SettlementChanged OrElse HeldSettlementChanged OrElse Me.ClearedVolumeChanged OrElse Me.OpenInterestChanged OrElse Me.VWAPChanged OrElse Me.ImpliedSettlementChanged
        End Get
        Set(value As Boolean)
            Me.SettlementChanged = value
            Me.HeldSettlementChanged = value
            Me.ClearedVolumeChanged = value
            Me.OpenInterestChanged = value
            Me.VWAPChanged = value
            Me.ImpliedSettlementChanged = value
        End Set
    End Property

    ''' <summary>
    ''' Same as Changed but ignores ImpliedSettlementChanged, so an update that touches only implied
    ''' fields reads as False here.
    ''' </summary>
    Public ReadOnly Property NonImpliedChanged() As Boolean
        Get
            Return Me.SettlementChanged OrElse HeldSettlementChanged OrElse Me.ClearedVolumeChanged OrElse Me.OpenInterestChanged OrElse Me.VWAPChanged
        End Get
    End Property


    ''' <summary>
    ''' Compares with Nullable.Equals. Nothing against Nothing counts as no change, Nothing against
    ''' a value counts as a change, and two values are compared with Price.Equals. Only a difference
    ''' sets SettlementChanged.
    ''' </summary>
    Public Property SettlementPrice() As Price?
        Get
            Return Me.moSettlementPrice
        End Get
        Set(ByVal value As Price?)
            If Not Me.moSettlementPrice.Equals(value) Then
                moSettlementPrice = value
                SettlementChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Assigning the same time leaves SettlementChanged as it was. A time above zero ticks also
    ''' makes the settlement group part of the byte form.
    ''' </summary>
    Public Property SettlementTime() As Date
        Get
            Return Me.mdSettlementTime
        End Get
        Set(ByVal value As Date)
            If Me.mdSettlementTime <> value Then
                mdSettlementTime = value
                SettlementChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shares SettlementChanged with the settlement price and time.
    ''' </summary>
    Public Property SettlementTradeDate() As Date
        Get
            Return Me.mdSettlementTradeDate
        End Get
        Set(ByVal value As Date)
            If Me.mdSettlementTradeDate <> value Then
                mdSettlementTradeDate = value
                SettlementChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Held settlement fields raise HeldSettlementChanged, which is separate from
    ''' SettlementChanged.
    ''' </summary>
    Public Property SettlementHeldPrice() As Price?
        Get
            Return Me.moSettlementHeldPrice
        End Get
        Set(ByVal value As Price?)
            If Not Me.moSettlementHeldPrice.Equals(value) Then
                moSettlementHeldPrice = value
                HeldSettlementChanged = True
            End If
        End Set
    End Property

    Public Property SettlementHeldTime() As Date
        Get
            Return Me.mdSettlementHeldTime
        End Get
        Set(ByVal value As Date)
            If Me.mdSettlementHeldTime <> value Then
                mdSettlementHeldTime = value
                HeldSettlementChanged = True
            End If
        End Set
    End Property


    ''' <summary>
    ''' Assigning the current value raises no flag. The count is serialized only once
    ''' OpenInterestTime has more than zero ticks.
    ''' </summary>
    Public Property OpenInterest() As Integer
        Get
            Return Me.miOpenInterest
        End Get
        Set(ByVal value As Integer)
            If Me.miOpenInterest <> value Then
                miOpenInterest = value
                OpenInterestChanged = True
            End If
        End Set
    End Property

    Public Property OpenInterestTime() As Date
        Get
            Return Me.mdOpenInterestTime
        End Get
        Set(ByVal value As Date)
            If Me.mdOpenInterestTime <> value Then
                mdOpenInterestTime = value
                OpenInterestChanged = True
            End If
        End Set
    End Property


    Public Property OpenInterestTradeDate() As Date
        Get
            Return Me.mdOpenInterestTradeDate
        End Get
        Set(ByVal value As Date)
            If Me.mdOpenInterestTradeDate <> value Then
                mdOpenInterestTradeDate = value
                OpenInterestChanged = True
            End If
        End Set
    End Property


    ''' <summary>
    ''' The previous open interest fields set the same OpenInterestChanged flag as the current ones.
    ''' </summary>
    Public Property PrevOpenInterest() As Integer
        Get
            Return Me.miPrevOpenInterest
        End Get
        Set(ByVal value As Integer)
            If Me.miPrevOpenInterest <> value Then
                miPrevOpenInterest = value
                OpenInterestChanged = True
            End If
        End Set
    End Property


    Public Property PrevOpenInterestTime() As Date
        Get
            Return Me.mdPrevOpenInterestTime
        End Get
        Set(ByVal value As Date)
            If Me.mdPrevOpenInterestTime <> value Then
                mdPrevOpenInterestTime = value
                OpenInterestChanged = True
            End If
        End Set
    End Property


    Public Property PrevOpenInterestTradeDate() As Date
        Get
            Return Me.mdPrevOpenInterestTradeDate
        End Get
        Set(ByVal value As Date)
            If Me.mdPrevOpenInterestTradeDate <> value Then
                mdPrevOpenInterestTradeDate = value
                OpenInterestChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only a differing value sets ClearedVolumeChanged. The volume is serialized only once
    ''' ClearedVolumeTime has more than zero ticks.
    ''' </summary>
    Public Property ClearedVolume() As Integer
        Get
            Return Me.miClearedVolume
        End Get
        Set(ByVal value As Integer)
            If Me.miClearedVolume <> value Then
                miClearedVolume = value
                ClearedVolumeChanged = True
            End If
        End Set
    End Property

    Public Property ClearedVolumeTime() As Date
        Get
            Return Me.mdClearedVolumeTime
        End Get
        Set(ByVal value As Date)
            If Me.mdClearedVolumeTime <> value Then
                mdClearedVolumeTime = value
                ClearedVolumeChanged = True
            End If
        End Set
    End Property

    Public Property ClearedVolumeTradeDate() As Date
        Get
            Return Me.mdClearedVolumeTradeDate
        End Get
        Set(ByVal value As Date)
            If Me.mdClearedVolumeTradeDate <> value Then
                mdClearedVolumeTradeDate = value
                ClearedVolumeChanged = True
            End If
        End Set
    End Property


    ''' <summary>
    ''' Uses the same Nullable.Equals comparison as SettlementPrice. The price is serialized only
    ''' when VWAPTime is set.
    ''' </summary>
    Public Property VWAPrice() As Price?
        Get
            Return Me.moVWAPrice
        End Get
        Set(ByVal value As Price?)
            If Not Me.moVWAPrice.Equals(value) Then
                moVWAPrice = value
                VWAPChanged = True
            End If
        End Set
    End Property

    Public Property VWAPTime() As Date
        Get
            Return Me.mdVWAPTime
        End Get
        Set(ByVal value As Date)
            If Me.mdVWAPTime <> value Then
                mdVWAPTime = value
                VWAPChanged = True
            End If
        End Set
    End Property


    Public Property VWAPTradeDate() As Date
        Get
            Return Me.mdVWAPTradeDate
        End Get
        Set(ByVal value As Date)
            If Me.mdVWAPTradeDate <> value Then
                mdVWAPTradeDate = value
                VWAPChanged = True
            End If
        End Set
    End Property


    ''' <summary>
    ''' Implied price, implied held price and implied time all raise ImpliedSettlementChanged, which
    ''' NonImpliedChanged leaves out.
    ''' </summary>
    Public Property ImpliedPrice() As Price?
        Get
            Return Me.moImpliedPrice
        End Get
        Set(ByVal value As Price?)
            If Not moImpliedPrice.Equals(value) Then
                moImpliedPrice = value
                ImpliedSettlementChanged = True
            End If
        End Set
    End Property

    Public Property ImpliedTime() As Date
        Get
            Return Me.mdImpliedTime
        End Get
        Set(ByVal value As Date)
            If Me.mdImpliedTime <> value Then
                mdImpliedTime = value
                ImpliedSettlementChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Written after ImpliedPrice in the implied group, and only when ImpliedTime has more than
    ''' zero ticks.
    ''' </summary>
    Public Property ImpliedHeldPrice() As Price?
        Get
            Return Me.moImpliedHeldPrice
        End Get
        Set(ByVal value As Price?)
            If Not moImpliedHeldPrice.Equals(value) Then
                moImpliedHeldPrice = value
                ImpliedSettlementChanged = True
            End If
        End Set
    End Property

End Class
