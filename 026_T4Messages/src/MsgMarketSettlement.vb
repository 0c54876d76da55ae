' Holds a market's settlement figures and converts them to and from bytes and XML. The figures are
' settlement and held settlement, open interest and previous open interest, cleared volume, VWAP
' and implied settlement, most with their own time and trade date. BuildMessageBytes always writes
' the version 10 layout. ParseMessageBytes reads the same sequence and uses MessageVersion to stop
' early on older payloads, filling omitted values with fallbacks such as -1, zero-tick dates or
' prices built from ticks. The public properties group the backing fields under six change flags,
' and Changed and NonImpliedChanged summarise those flags. Parsing assigns backing fields
' directly, so decoding never raises a flag.
Imports System.IO
Imports System.Text

''' <summary>
''' The False argument makes use of this class a compiler warning, not an error.
''' </summary>
<Obsolete("Not needed when all clients are running 4.7.14", False)>
Public Class MsgMarketSettlement
    Inherits MsgMarketBase
    ''' <summary>
    ''' Current layout version; every MessageVersion gate in ParseMessageBytes, from &gt; 1 up to
    ''' &gt; 9, corresponds to a group of fields in BuildMessageBytes.
    ''' </summary>
    Const mciMessageVersion As Short = 10
    Public ExchangeID As String
    Public Delayed As Boolean
    ''' <summary>
    ''' Backing fields: only the property setters below raise the matching change flag, while
    ''' InitMessageData and ParseMessageBytes write these fields directly.
    ''' </summary>
    Private mdSettlementTradeDate As Date
    Private mdSettlementTime As Date
    ''' <summary>
    ''' Each figure is kept both as integer ticks and as a Price?. Payloads before version 9 carry
    ''' only the ticks, and parsing then builds the Price? from them.
    ''' </summary>
    Private miSettlementTicks As Integer
    Private moSettlementPrice As Price?
    Private miSettlementHeldTicks As Integer
    Private moSettlementHeldPrice As Price?
    Private mdSettlementHeldTradeDate As Date
    Private mdSettlementHeldTime As Date
    Private miImpliedTicks As Integer
    Private moImpliedPrice As Price?
    Private miImpliedHeldTicks As Integer
    Private moImpliedHeldPrice As Price?
    Private mdImpliedTime As Date
    ''' <summary>
    ''' The change flags are public fields, so callers can set them directly as well as through
    ''' Changed; apart from the Changed setter, nothing in this class sets them back to False.
    ''' </summary>
    Public SettlementChanged As Boolean = False
    Public HeldSettlementChanged As Boolean = False
    Public ImpliedSettlementChanged As Boolean = False

    ''' <summary>
    ''' -1 is the value used when no open-interest figure exists: InitMessageData and pre-version-4
    ''' payloads both set it.
    ''' </summary>
    Private miOpenInterest As Integer
    Private mdOpenInterestTime As Date
    Private mdOpenInterestTradeDate As Date
    Private miPrevOpenInterest As Integer
    Private mdPrevOpenInterestTime As Date
    Private mdPrevOpenInterestTradeDate As Date
    Public OpenInterestChanged As Boolean = False

    ''' <summary>
    ''' Cleared volume follows the same -1 convention as open interest.
    ''' </summary>
    Private miClearedVolume As Integer
    Private mdClearedVolumeTime As Date
    Private mdClearedVolumeTradeDate As Date
    Public ClearedVolumeChanged As Boolean = False

    Private miVWATicks As Integer
    Private moVWAPrice As Price?
    Private mdVWAPTime As Date
    Private mdVWAPTradeDate As Date
    Public VWAPChanged As Boolean = False

    '======================================================================================
    Public Sub New()
        MyBase.New(MessageType.MarketSettlement, MessageCategory.Depth, mciMessageVersion)
    End Sub

    '======================================================================================
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.MarketSettlement, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    '======================================================================================
    Protected Overrides Sub InitMessageData()
        ' Dates and Price? fields are not touched here and keep their defaults: zero-tick Dates
        ' and Price? values with no value.
        ExchangeID = ""
        miOpenInterest = -1
        miPrevOpenInterest = -1
        miClearedVolume = -1
        miVWATicks = 0
        miImpliedTicks = 0
        miImpliedHeldTicks = 0
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loStream As New MemoryStream
        Dim loWriter As New BinaryWriter(loStream, Encoding.UTF8)
        ' BinaryWriter.Write(String) writes a length-prefixed UTF-8 string that ReadString reads
        ' back. This is a different encoding from the WriteShortString used by MsgMarketRFQ, so
        ' the two must not be mixed.
        loWriter.Write(Message.IfNull(MarketID, ""))
        loWriter.Write(miSettlementTicks)
        loWriter.Write(mdSettlementTime.Ticks)
        ' Placeholder Int64 that ParseMessageBytes reads into liTicks and discards; it keeps
        ' ExchangeID and later fields at their expected offsets.
        loWriter.Write(Convert.ToInt64(-2))
        loWriter.Write(IfNull(ExchangeID, ""))
        ' From here on, each group lines up with a MessageVersion gate in ParseMessageBytes, in
        ' order: trade date (>1), held ticks (>2), open interest and cleared volume (>3), VWAP
        ' ticks (>4), four times and previous open interest (>5), implied time and ticks (>6),
        ' Delayed (>7), the five prices (>8) and the six trailing dates (>9).
        loWriter.Write(mdSettlementTradeDate.Ticks)
        loWriter.Write(miSettlementHeldTicks)
        loWriter.Write(miOpenInterest)
        loWriter.Write(miClearedVolume)
        loWriter.Write(miVWATicks)
        loWriter.Write(mdOpenInterestTime.Ticks)
        loWriter.Write(miPrevOpenInterest)
        loWriter.Write(mdPrevOpenInterestTime.Ticks)
        loWriter.Write(mdClearedVolumeTime.Ticks)
        loWriter.Write(mdVWAPTime.Ticks)
        loWriter.Write(mdImpliedTime.Ticks)
        ' Implied ticks are written only when ImpliedTime has ticks above zero, and the parser
        ' applies the same test to the time it has just read, so both Int32s are present or both
        ' absent. For example, a default ImpliedTime (0 ticks) omits eight bytes, and Delayed
        ' follows the time directly.
        If mdImpliedTime.Ticks > 0 Then
            loWriter.Write(miImpliedTicks)
            loWriter.Write(miImpliedHeldTicks)
        End If
        WriteBoolean(loWriter, Delayed)
        ' The prices are written in this fixed order (settlement, held, VWAP, implied, implied
        ' held), matching the reads under MessageVersion > 8.
        WritePrice(loWriter, moSettlementPrice)
        WritePrice(loWriter, moSettlementHeldPrice)
        WritePrice(loWriter, moVWAPrice)
        WritePrice(loWriter, moImpliedPrice)
        WritePrice(loWriter, moImpliedHeldPrice)
        ' These six dates match the reads under MessageVersion > 9 and must keep this order.
        loWriter.Write(mdSettlementHeldTradeDate.Ticks)
        loWriter.Write(mdSettlementHeldTime.Ticks)
        loWriter.Write(mdOpenInterestTradeDate.Ticks)
        loWriter.Write(mdPrevOpenInterestTradeDate.Ticks)
        loWriter.Write(mdClearedVolumeTradeDate.Ticks)
        loWriter.Write(mdVWAPTradeDate.Ticks)
        Return loStream.ToArray
    End Function

    '======================================================================================
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim loStream As New MemoryStream(pbData)
        Dim loReader As New BinaryReader(loStream, Encoding.UTF8)
        ' Paired with BinaryWriter.Write(String) in BuildMessageBytes, so the length prefix is
        ' read first.
        MarketID = loReader.ReadString
        miSettlementTicks = loReader.ReadInt32
        mdSettlementTime = New Date(loReader.ReadInt64)
        Dim liTicks As Long = loReader.ReadInt64 ' dummy, obsolete
        ExchangeID = loReader.ReadString
        If MessageVersion > 1 Then
            mdSettlementTradeDate = New Date(loReader.ReadInt64)
        Else
            ' Version 1 payloads have no trade date, so it becomes a zero-tick Date, the same
            ' value as an unset Date field.
            mdSettlementTradeDate = New Date(0)
        End If
        If MessageVersion > 2 Then
            miSettlementHeldTicks = loReader.ReadInt32
        Else
            ' Before version 3 there is no separate held value, so held settlement copies
            ' settlement. For example, version 2 with SettlementTicks 1250 gives
            ' SettlementHeldTicks 1250.
            miSettlementHeldTicks = miSettlementTicks
        End If
        If MessageVersion > 3 Then
            miOpenInterest = loReader.ReadInt32
            miClearedVolume = loReader.ReadInt32
        Else
            miOpenInterest = -1
            miClearedVolume = -1
        End If
        If MessageVersion > 4 Then
            miVWATicks = loReader.ReadInt32
        Else
            miVWATicks = 0 ' unknown
        End If
        If MessageVersion > 5 Then
            mdOpenInterestTime = New Date(loReader.ReadInt64)
            miPrevOpenInterest = loReader.ReadInt32
            mdPrevOpenInterestTime = New Date(loReader.ReadInt64)
            mdClearedVolumeTime = New Date(loReader.ReadInt64)
            mdVWAPTime = New Date(loReader.ReadInt64)
        Else
            mdOpenInterestTime = New Date(0)
            miPrevOpenInterest = -1
            mdPrevOpenInterestTime = New Date(0)
            mdClearedVolumeTime = New Date(0)
            mdVWAPTime = New Date(0)
        End If
        If MessageVersion > 6 Then
            mdImpliedTime = New Date(loReader.ReadInt64)
            ' When the implied time read is zero ticks, no implied ticks follow in the payload,
            ' and the two fields are not assigned here, so they keep whatever values the object
            ' already held.
            If mdImpliedTime.Ticks > 0 Then
                miImpliedTicks = loReader.ReadInt32
                miImpliedHeldTicks = loReader.ReadInt32
            End If
        Else
            miImpliedTicks = 0
            miImpliedHeldTicks = 0
            mdImpliedTime = New Date(0)
        End If
        If MessageVersion > 7 Then
            Delayed = ReadBoolean(loReader)
        Else
            Delayed = False
        End If
        If MessageVersion > 8 Then
            moSettlementPrice = ReadPrice(loReader)
            moSettlementHeldPrice = ReadPrice(loReader)
            moVWAPrice = ReadPrice(loReader)
            moImpliedPrice = ReadPrice(loReader)
            moImpliedHeldPrice = ReadPrice(loReader)
        Else
            ' This fallback needs the tick fields read earlier in this method, so it must stay
            ' after them. Each Price? built this way has a value even for zero ticks: version 8
            ' with VWA ticks 0 gives VWAPrice = New Price(0), not an empty Price?.
            moSettlementPrice = New Price(miSettlementTicks)
            moSettlementHeldPrice = New Price(miSettlementHeldTicks)
            moVWAPrice = New Price(miVWATicks)
            moImpliedPrice = New Price(miImpliedTicks)
            moImpliedHeldPrice = New Price(miImpliedHeldTicks)
        End If
        If MessageVersion > 9 Then
            mdSettlementHeldTradeDate = New Date(loReader.ReadInt64)
            mdSettlementHeldTime = New Date(loReader.ReadInt64)
            mdOpenInterestTradeDate = New Date(loReader.ReadInt64)
            mdPrevOpenInterestTradeDate = New Date(loReader.ReadInt64)
            mdClearedVolumeTradeDate = New Date(loReader.ReadInt64)
            mdVWAPTradeDate = New Date(loReader.ReadInt64)
        End If
    End Sub

    '======================================================================================
    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As New System.Xml.XmlDocument()
        Dim loRoot As Xml.XmlNode
        loRoot = loDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loDoc.AppendChild(loRoot)
        ' Attribute names come from NameOf, so renaming a property also renames its XML attribute.
        XMLUtil.SaveAttribute(loRoot, NameOf(MarketID), MarketID)
        XMLUtil.SaveAttribute(loRoot, NameOf(MarketIdent), MarketIdent)
        XMLUtil.SaveAttribute(loRoot, NameOf(ExchangeID), ExchangeID)
        XMLUtil.SaveAttribute(loRoot, NameOf(Delayed), Delayed)
        XMLUtil.SaveAttribute(loRoot, NameOf(SettlementTicks), miSettlementTicks)
        XMLUtil.SaveAttribute(loRoot, NameOf(SettlementPrice), moSettlementPrice)
        XMLUtil.SaveAttribute(loRoot, NameOf(SettlementTime), mdSettlementTime)
        XMLUtil.SaveAttribute(loRoot, NameOf(SettlementTradeDate), mdSettlementTradeDate)
        XMLUtil.SaveAttribute(loRoot, NameOf(SettlementHeldTicks), miSettlementHeldTicks)
        XMLUtil.SaveAttribute(loRoot, NameOf(SettlementHeldPrice), moSettlementHeldPrice)
        XMLUtil.SaveAttribute(loRoot, NameOf(SettlementHeldTime), mdSettlementHeldTime)
        XMLUtil.SaveAttribute(loRoot, NameOf(SettlementHeldTradeDate), mdSettlementHeldTradeDate)
        XMLUtil.SaveAttribute(loRoot, NameOf(OpenInterest), miOpenInterest)
        XMLUtil.SaveAttribute(loRoot, NameOf(OpenInterestTime), mdOpenInterestTime)
        XMLUtil.SaveAttribute(loRoot, NameOf(OpenInterestTradeDate), mdOpenInterestTradeDate)
        XMLUtil.SaveAttribute(loRoot, NameOf(PrevOpenInterest), miPrevOpenInterest)
        XMLUtil.SaveAttribute(loRoot, NameOf(PrevOpenInterestTime), mdPrevOpenInterestTime)
        XMLUtil.SaveAttribute(loRoot, NameOf(PrevOpenInterestTradeDate), mdPrevOpenInterestTradeDate)
        XMLUtil.SaveAttribute(loRoot, NameOf(ClearedVolume), miClearedVolume)
        XMLUtil.SaveAttribute(loRoot, NameOf(ClearedVolumeTime), mdClearedVolumeTime)
        XMLUtil.SaveAttribute(loRoot, NameOf(ClearedVolumeTradeDate), mdClearedVolumeTradeDate)
        ' The VWA ticks are saved under the literal name "VWAP", not the property name VWATicks,
        ' so renaming the property leaves this attribute unchanged.
        XMLUtil.SaveAttribute(loRoot, "VWAP", miVWATicks)
        XMLUtil.SaveAttribute(loRoot, NameOf(VWAPrice), moVWAPrice)
        XMLUtil.SaveAttribute(loRoot, NameOf(VWAPTime), mdVWAPTime)
        XMLUtil.SaveAttribute(loRoot, NameOf(VWAPTradeDate), mdVWAPTradeDate)
        XMLUtil.SaveAttribute(loRoot, NameOf(ImpliedTicks), miImpliedTicks)
        XMLUtil.SaveAttribute(loRoot, NameOf(ImpliedPrice), moImpliedPrice)
        XMLUtil.SaveAttribute(loRoot, NameOf(ImpliedHeldTicks), miImpliedHeldTicks)
        XMLUtil.SaveAttribute(loRoot, NameOf(ImpliedHeldPrice), moImpliedHeldPrice)
        XMLUtil.SaveAttribute(loRoot, NameOf(ImpliedTime), mdImpliedTime)
        Return loRoot.OuterXml
    End Function

    '======================================================================================
    Public Property Changed() As Boolean
        Get
            ' True if any of the six group flags is set. The setter assigns the same value to all
            ' six, so assigning False resets every group at once.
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

    Public ReadOnly Property NonImpliedChanged() As Boolean
        Get
            ' Same as Changed but without ImpliedSettlementChanged. For example, if only
            ' ImpliedTicks was changed, Changed is True and NonImpliedChanged is False.
            Return SettlementChanged OrElse HeldSettlementChanged OrElse ClearedVolumeChanged OrElse OpenInterestChanged OrElse VWAPChanged
        End Get
    End Property

    ' ---
    Public Property SettlementTicks() As Integer
        Get
            Return miSettlementTicks
        End Get
        Set(value As Integer)
            ' The flag is raised only on a real change. Assigning the current value leaves the
            ' flag as it was, which may already be True. Setting ticks does not update
            ' SettlementPrice; the two are independent.
            If miSettlementTicks <> value Then
                miSettlementTicks = value
                SettlementChanged = True
            End If
        End Set
    End Property

    '======================================================================================
    Public Property SettlementPrice() As Price?
        Get
            Return moSettlementPrice
        End Get
        Set(value As Price?)
            ' Nullable Equals: two empty Price? values compare equal, an empty and a filled one
            ' compare unequal, and no exception occurs when the current value is empty. When both
            ' have values, the comparison uses Price's own Equals.
            If moSettlementPrice.Equals(value) = False Then
                moSettlementPrice = value
                SettlementChanged = True
            End If
        End Set
    End Property

    '======================================================================================
    Public Property SettlementTime() As Date
        Get
            Return mdSettlementTime
        End Get
        Set(value As Date)
            If mdSettlementTime <> value Then
                mdSettlementTime = value
                SettlementChanged = True
            End If
        End Set
    End Property

    '======================================================================================
    Public Property SettlementTradeDate() As Date
        Get
            Return mdSettlementTradeDate
        End Get
        Set(value As Date)
            If mdSettlementTradeDate <> value Then
                mdSettlementTradeDate = value
                SettlementChanged = True
            End If
        End Set
    End Property

    ' ---
    Public Property SettlementHeldTicks() As Integer
        Get
            Return miSettlementHeldTicks
        End Get
        Set(value As Integer)
            ' The four held-settlement properties (ticks, price, time, trade date) all report
            ' through HeldSettlementChanged.
            If miSettlementHeldTicks <> value Then
                miSettlementHeldTicks = value
                HeldSettlementChanged = True
            End If
        End Set
    End Property

    '======================================================================================
    Public Property SettlementHeldPrice() As Price?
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

    '======================================================================================
    Public Property SettlementHeldTime() As Date
        Get
            Return mdSettlementHeldTime
        End Get
        Set(value As Date)
            If mdSettlementHeldTime <> value Then
                mdSettlementHeldTime = value
                HeldSettlementChanged = True
            End If
        End Set
    End Property

    '======================================================================================
    Public Property SettlementHeldTradeDate() As Date
        Get
            Return mdSettlementHeldTradeDate
        End Get
        Set(value As Date)
            If mdSettlementHeldTradeDate <> value Then
                mdSettlementHeldTradeDate = value
                HeldSettlementChanged = True
            End If
        End Set
    End Property

    ' ---
    Public Property OpenInterest() As Integer
        Get
            Return miOpenInterest
        End Get
        Set(value As Integer)
            ' All six open-interest properties, including the previous figure and its time and
            ' trade date, share OpenInterestChanged, so a change to the previous value alone also
            ' raises it.
            If miOpenInterest <> value Then
                miOpenInterest = value
                OpenInterestChanged = True
            End If
        End Set
    End Property

    '======================================================================================
    Public Property OpenInterestTime() As Date
        Get
            Return mdOpenInterestTime
        End Get
        Set(value As Date)
            If mdOpenInterestTime <> value Then
                mdOpenInterestTime = value
                OpenInterestChanged = True
            End If
        End Set
    End Property

    '======================================================================================
    Public Property OpenInterestTradeDate() As Date
        Get
            Return mdOpenInterestTradeDate
        End Get
        Set(value As Date)
            If mdOpenInterestTradeDate <> value Then
                mdOpenInterestTradeDate = value
                OpenInterestChanged = True
            End If
        End Set
    End Property

    ' ---
    Public Property PrevOpenInterest() As Integer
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

    '======================================================================================
    Public Property PrevOpenInterestTime() As Date
        Get
            Return mdPrevOpenInterestTime
        End Get
        Set(value As Date)
            If mdPrevOpenInterestTime <> value Then
                mdPrevOpenInterestTime = value
                OpenInterestChanged = True
            End If
        End Set
    End Property

    '======================================================================================
    Public Property PrevOpenInterestTradeDate() As Date
        Get
            Return mdPrevOpenInterestTradeDate
        End Get
        Set(value As Date)
            If mdPrevOpenInterestTradeDate <> value Then
                mdPrevOpenInterestTradeDate = value
                OpenInterestChanged = True
            End If
        End Set
    End Property

    ' ---
    Public Property ClearedVolume() As Integer
        Get
            Return miClearedVolume
        End Get
        Set(value As Integer)
            ' Cleared volume, its time and its trade date all raise ClearedVolumeChanged.
            If miClearedVolume <> value Then
                miClearedVolume = value
                ClearedVolumeChanged = True
            End If
        End Set
    End Property

    '======================================================================================
    Public Property ClearedVolumeTime() As Date
        Get
            Return mdClearedVolumeTime
        End Get
        Set(value As Date)
            If mdClearedVolumeTime <> value Then
                mdClearedVolumeTime = value
                ClearedVolumeChanged = True
            End If
        End Set
    End Property

    '======================================================================================
    Public Property ClearedVolumeTradeDate() As Date
        Get
            Return mdClearedVolumeTradeDate
        End Get
        Set(value As Date)
            If mdClearedVolumeTradeDate <> value Then
                mdClearedVolumeTradeDate = value
                ClearedVolumeChanged = True
            End If
        End Set
    End Property

    ' ---
    Public Property VWATicks() As Integer
        Get
            Return miVWATicks
        End Get
        Set(value As Integer)
            ' VWA ticks, VWAPrice, VWAPTime and VWAPTradeDate all raise VWAPChanged.
            If miVWATicks <> value Then
                miVWATicks = value
                VWAPChanged = True
            End If
        End Set
    End Property

    '======================================================================================
    Public Property VWAPrice() As Price?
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

    '======================================================================================
    Public Property VWAPTime() As Date
        Get
            Return mdVWAPTime
        End Get
        Set(value As Date)
            If mdVWAPTime <> value Then
                mdVWAPTime = value
                VWAPChanged = True
            End If
        End Set
    End Property

    '======================================================================================
    Public Property VWAPTradeDate() As Date
        Get
            Return mdVWAPTradeDate
        End Get
        Set(value As Date)
            If mdVWAPTradeDate <> value Then
                mdVWAPTradeDate = value
                VWAPChanged = True
            End If
        End Set
    End Property

    ' ---
    Public Property ImpliedTicks() As Integer
        Get
            Return miImpliedTicks
        End Get
        Set(value As Integer)
            ' The implied ticks, price, time, held ticks and held price all share
            ' ImpliedSettlementChanged, which NonImpliedChanged ignores.
            If miImpliedTicks <> value Then
                miImpliedTicks = value
                ImpliedSettlementChanged = True
            End If
        End Set
    End Property

    '======================================================================================
    Public Property ImpliedPrice() As Price?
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

    '======================================================================================
    Public Property ImpliedTime() As Date
        Get
            Return mdImpliedTime
        End Get
        Set(value As Date)
            ' Moving ImpliedTime between zero and non-zero ticks also changes the serialized
            ' length, because the two implied tick values are written only when the time is
            ' non-zero.
            If mdImpliedTime <> value Then
                mdImpliedTime = value
                ImpliedSettlementChanged = True
            End If
        End Set
    End Property

    ' ---
    Public Property ImpliedHeldTicks() As Integer
        Get
            Return miImpliedHeldTicks
        End Get
        Set(value As Integer)
            If miImpliedHeldTicks <> value Then
                miImpliedHeldTicks = value
                ImpliedSettlementChanged = True
            End If
        End Set
    End Property

    '======================================================================================
    Public Property ImpliedHeldPrice() As Price?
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

End Class
