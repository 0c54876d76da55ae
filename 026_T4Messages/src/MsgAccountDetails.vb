' Carries one trading account's settings and risk limits as a versioned message, serialising them
' to a fixed-order binary record, parsing that record back, and rendering them as XML attributes.
' BuildMessageBytes always writes every field at the current version. ParseMessageBytes reads the
' same sequence but reads each later field only when MessageVersion is high enough, and otherwise
' assigns a default. The two methods must therefore change together, in the same order. Assign
' merges an incoming update into an existing instance. It replaces the instance outright when the
' update's EditMargin is set, and otherwise copies a fixed list of fields across.
Imports System.IO

Public Class MsgAccountDetails
    Inherits Message

    ''' <summary>
    ''' Version written by the parameterless constructor. ParseMessageBytes reads its last block
    ''' when MessageVersion &gt; 29, so this value equals the highest gate plus one. A field
    ''' appended to both byte methods needs a new gate at &gt; 30 and this constant raised to 31.
    ''' </summary>
    Private Const mciMessageVersion As Short = 30

    Public AccountID As String          'Unique identifier for this account
    Public Account As String            'Account number assigned to this account
    Public AccountName As String        'Descriptive name of the account
    ''' <summary>
    ''' Travels twice in the binary form: first as a boolean that records only whether it equals
    ''' AccountEnabled.True, then later as a byte with the full value.
    ''' </summary>
    Public Enabled As AccountEnabled    'Account is enabled for trading
    Public Deleted As Boolean
    Public MaxClipSize As Integer       'Maximum ClipSize
    Public PreTradeDisabled As Boolean  'Pre-trade risk
    Public PositionRollover As Boolean  'Open positions roll over at end of each day
    Public OptionsSettlement As Boolean 'Options settlement enabled
    Public PLRollover As Boolean        'P+L rolls over at end of each day
    Public FirmID As String             'Firm identifier, used to associate accounts with a firm
    Public MinBalance As Double         'Minimum balance allowed (P+L + Margin used)
    Public WarningThresholdMinNetEquity As Double 'Warning threshold for minimum net equity
    Public MarginPC As Integer          'Percentage of total margin which can be used
    Public OvernightMarginPC As Integer 'Percentage of 24 hour margin which can be used overnight
    Public LossLimit As Double          'Maximum loss allowed (P+L + Margin used)
    Public LossLimitPC As Integer       '% of margin  allowed as loss limit
    Public MaxPosition As Integer       'The maximum total position
    Public OrderRouting As Boolean      'Orders can be routed to the exchange from this account
    Public ActiveTimeStart As String    'The time at which orders can be routed/trading is activated
    Public ActiveTimeStop As String     'The time after which trading is stopped
    Public StrategyMaxClipSize As Integer 'The maximum clip size for strategy trading
    Public StrategyMaxPosition As Integer 'The maximum position size for strategy trading
    Public WarningThresholdPL As Integer 'The percentage of the loss limit at which warnings are generated
    Public WarningThresholdLossLimit As Integer 'The percentage of the loss limit at which warnings are generated
    Public WarningThresholdMargin As Integer 'The percentage of the margin used at which warnings are generated
    Public Firm As String
    Public ParentFirmID As String
    Public TotalPitTrades As Integer
    Public StrategyTotalPitTrades As Integer
    Public Mode As AccountMode
    Public RiskDebug As RiskDebugType
    Public MaxContractMargin As Double
    Public BlockExpiring As Integer
    Public BlockExpiringOptions As Integer
    Public MaxAccountPosition As Integer
    Public EditMargin As Boolean
    Public UsePLForMargin As Boolean
    Public UsePremiumForMargin As Boolean
    Public DayLossLimit As Double          'Maximum loss allowed (P+L + Margin used)
    Public DayLossLimitPC As Integer       '% of margin  allowed as loss limit
    Public Fees As CommissionAndFees
    Public Commission As Double
    Public DisplayName As String
    Public RiskAlerts As Boolean
    Public EMail As String
    Public WideMarket As Integer
    Public MaxContractDayMargin As Double
    Public TradeImport As Boolean
    Public MarginType As AccountMarginType
    Public RiskDetails As String
    Public PriceBanding As Integer
    Public MaxDelta As Decimal
    Public MaxWorkingLongDelta As Decimal
    Public MaxWorkingShortDelta As Decimal
    Public Delayed As Boolean
    Public GroupName As String

    ''' <summary>
    ''' Builds an outgoing message stamped with the current version, with fields to be filled by the
    ''' caller.
    ''' </summary>
    Public Sub New()
        MyBase.New( _
         MessageType.AccountDetails, _
         MessageCategory.Account, _
         mciMessageVersion)
    End Sub
    ''' <summary>
    ''' Used for received data: the sender's version and this class's current version are passed to
    ''' the base class with the raw bytes.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New( _
         MessageType.AccountDetails, _
         MessageCategory.Account, _
         piMessageVersion, _
         mciMessageVersion, _
         pbData, _
         True, _
         False)
    End Sub

    ''' <summary>
    ''' Sets all twelve String fields to "" so that none starts as Nothing; numeric, boolean and
    ''' enum fields keep their type defaults.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        AccountID = ""
        Account = ""
        AccountName = ""
        FirmID = ""
        ActiveTimeStart = ""
        ActiveTimeStop = ""
        Firm = ""
        ParentFirmID = ""
        DisplayName = ""
        EMail = ""
        RiskDetails = ""
        GroupName = ""
    End Sub
    ''' <summary>
    ''' The write order below is the wire format. ParseMessageBytes reads in exactly this sequence,
    ''' so inserting or moving a line shifts every later field for the reader.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moMemoryStream As New MemoryStream
        ' BinaryWriter writes strings with a length prefix in the given encoding, so the reader
        ' must also use UTF8.
        Dim moBinaryWriter As New BinaryWriter(moMemoryStream, System.Text.Encoding.UTF8)

        moBinaryWriter.Write(IfNull(AccountID, ""))
        moBinaryWriter.Write(IfNull(AccountName, ""))
        moBinaryWriter.Write(IfNull(Account, ""))
        ' Collapses Enabled to a boolean so that version-1 readers get a simple flag. Any value
        ' other than AccountEnabled.True is written as False.
        If Enabled = AccountEnabled.True Then
            moBinaryWriter.Write(True)
        Else
            moBinaryWriter.Write(False)
        End If
        ' These flags, MaxClipSize and the numbers that follow use BinaryWriter's fixed sizes: 1
        ' byte for Boolean, 4 for Integer and 8 for Double.
        moBinaryWriter.Write(Deleted)
        moBinaryWriter.Write(MaxClipSize)
        moBinaryWriter.Write(PreTradeDisabled)
        moBinaryWriter.Write(PositionRollover)
        moBinaryWriter.Write(PLRollover)
        moBinaryWriter.Write(IfNull(FirmID, ""))
        moBinaryWriter.Write(MinBalance)
        moBinaryWriter.Write(MarginPC)
        moBinaryWriter.Write(LossLimit)
        moBinaryWriter.Write(LossLimitPC)
        moBinaryWriter.Write(MaxPosition)
        moBinaryWriter.Write(OvernightMarginPC)
        moBinaryWriter.Write(OrderRouting)
        moBinaryWriter.Write(IfNull(ActiveTimeStart, ""))
        moBinaryWriter.Write(IfNull(ActiveTimeStop, ""))
        moBinaryWriter.Write(StrategyMaxClipSize)
        moBinaryWriter.Write(StrategyMaxPosition)
        moBinaryWriter.Write(WarningThresholdPL)
        moBinaryWriter.Write(WarningThresholdLossLimit)
        moBinaryWriter.Write(WarningThresholdMargin)
        moBinaryWriter.Write(IfNull(Firm, ""))
        moBinaryWriter.Write(IfNull(ParentFirmID, ""))
        moBinaryWriter.Write(TotalPitTrades)
        moBinaryWriter.Write(StrategyTotalPitTrades)
        ' Mode and RiskDebug are each squeezed into one byte, matching the ReadInt calls gated at
        ' versions > 2 and > 3.
        WriteInt(moBinaryWriter, Mode, IntSize.Byte)
        WriteInt(moBinaryWriter, RiskDebug, IntSize.Byte)
        ' Placeholder byte that keeps MaxContractMargin at the position readers of version > 4
        ' expect; the reader discards it.
        WriteBoolean(moBinaryWriter, False) 'AllowNettingOut no longer used
        moBinaryWriter.Write(MaxContractMargin)
        ' Full Enabled value. Parsers at version > 5 overwrite the boolean-derived value with this
        ' byte.
        WriteInt(moBinaryWriter, Enabled, IntSize.Byte)
        WriteInt(moBinaryWriter, BlockExpiring, IntSize.Short)
        moBinaryWriter.Write(MaxAccountPosition)
        WriteBoolean(moBinaryWriter, EditMargin)
        WriteBoolean(moBinaryWriter, UsePLForMargin)
        WriteBoolean(moBinaryWriter, RiskAlerts)
        moBinaryWriter.Write(DayLossLimit)
        WriteInt(moBinaryWriter, Fees, IntSize.Byte)
        moBinaryWriter.Write(Commission)
        moBinaryWriter.Write(IfNull(DisplayName, ""))
        ' EMail goes through the short-string helper rather than BinaryWriter's own string format,
        ' so the parser must read it with ReadShortString.
        WriteShortString(moBinaryWriter, EMail)
        moBinaryWriter.Write(WideMarket)
        moBinaryWriter.Write(MaxContractDayMargin)
        WriteBoolean(moBinaryWriter, TradeImport)
        WriteInt(moBinaryWriter, MarginType, IntSize.Byte)
        WriteInt(moBinaryWriter, BlockExpiringOptions, IntSize.Short)
        moBinaryWriter.Write(RiskDetails)
        moBinaryWriter.Write(PriceBanding)
        ' Constant zero byte that keeps the slot that readers above version 22 read and discard,
        ' so MaxDelta stays aligned.
        WriteInt(moBinaryWriter, 0, IntSize.Byte) 'Was AggregationDeltaType
        ' These three decimals use the 7-bit helpers and are paired with Read7BitDecimal in the
        ' same order.
        Write7BitDecimal(moBinaryWriter, MaxDelta)
        Write7BitDecimal(moBinaryWriter, MaxWorkingLongDelta)
        Write7BitDecimal(moBinaryWriter, MaxWorkingShortDelta)
        WriteBoolean(moBinaryWriter, Delayed)
        ' DayLossLimitPC is written here, near the end, not beside DayLossLimit, because it is
        ' parsed only at version > 26.
        Write7BitInt(moBinaryWriter, DayLossLimitPC)
        moBinaryWriter.Write(OptionsSettlement)
        moBinaryWriter.Write(IfNull(GroupName, ""))
        moBinaryWriter.Write(UsePremiumForMargin)
        ' The final two fields match the version > 29 block, which is the last one the parser
        ' knows.
        moBinaryWriter.Write(WarningThresholdMinNetEquity)
        Return moMemoryStream.ToArray
    End Function
    ''' <summary>
    ''' Reads fields in the same order as BuildMessageBytes. Each If MessageVersion &gt; n block
    ''' covers data appended at version n+1, so older data simply stops earlier and the Else
    ''' branches supply defaults.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim moMemoryStream As New MemoryStream(pbData)
        ' Must use the same encoding as BuildMessageBytes, or length-prefixed strings would decode
        ' differently.
        Dim moBinaryReader As New BinaryReader(moMemoryStream, System.Text.Encoding.UTF8)

        ' AccountID and FirmID are upper-cased on arrival, so "ab12" is stored as "AB12" whatever
        ' case the sender used.
        AccountID = UCase(moBinaryReader.ReadString)
        AccountName = moBinaryReader.ReadString
        Account = moBinaryReader.ReadString
        ' For older data, Enabled can only become True or False from this boolean; the byte at
        ' version > 5 may replace it.
        If moBinaryReader.ReadBoolean Then
            Enabled = AccountEnabled.True
        Else
            Enabled = AccountEnabled.False
        End If
        Deleted = moBinaryReader.ReadBoolean
        MaxClipSize = moBinaryReader.ReadInt32
        PreTradeDisabled = moBinaryReader.ReadBoolean
        PositionRollover = moBinaryReader.ReadBoolean
        PLRollover = moBinaryReader.ReadBoolean
        FirmID = UCase(moBinaryReader.ReadString)
        MinBalance = moBinaryReader.ReadDouble
        MarginPC = moBinaryReader.ReadInt32
        LossLimit = moBinaryReader.ReadDouble
        LossLimitPC = moBinaryReader.ReadInt32
        MaxPosition = moBinaryReader.ReadInt32
        OvernightMarginPC = moBinaryReader.ReadInt32
        OrderRouting = moBinaryReader.ReadBoolean
        ActiveTimeStart = moBinaryReader.ReadString
        ActiveTimeStop = moBinaryReader.ReadString
        StrategyMaxClipSize = moBinaryReader.ReadInt32
        StrategyMaxPosition = moBinaryReader.ReadInt32
        WarningThresholdPL = moBinaryReader.ReadInt32
        WarningThresholdLossLimit = moBinaryReader.ReadInt32
        WarningThresholdMargin = moBinaryReader.ReadInt32
        Firm = moBinaryReader.ReadString
        ParentFirmID = moBinaryReader.ReadString
        ' This block has no Else, so for version-1 data TotalPitTrades and StrategyTotalPitTrades
        ' keep their current values.
        If MessageVersion > 1 Then
            TotalPitTrades = moBinaryReader.ReadInt32
            StrategyTotalPitTrades = moBinaryReader.ReadInt32
        End If
        If MessageVersion > 2 Then
            Mode = ReadInt(moBinaryReader, IntSize.Byte)
        Else
            ' Assigning False stores the zero value of the enum; the same applies to RiskDebug,
            ' Fees and MarginType below.
            Mode = False
        End If
        If MessageVersion > 3 Then
            RiskDebug = ReadInt(moBinaryReader, IntSize.Byte)
        Else
            RiskDebug = False
        End If
        If MessageVersion > 4 Then
            ' Reads and drops the placeholder boolean so that MaxContractMargin is read from the
            ' correct offset.
            ReadBoolean(moBinaryReader) 'AllowNettingOut
            MaxContractMargin = moBinaryReader.ReadDouble
        Else
            ' Data from version 4 or earlier gets -1, and not 0, for MaxContractMargin;
            ' MaxAccountPosition, WideMarket, MaxContractDayMargin and PriceBanding follow the
            ' same pattern.
            MaxContractMargin = -1
        End If
        If MessageVersion > 5 Then
            ' Replaces the boolean-derived Enabled with the full byte value. Without this block
            ' the earlier boolean value stands.
            Enabled = ReadInt(moBinaryReader, IntSize.Byte)
        End If
        If MessageVersion > 6 Then
            BlockExpiring = ReadInt(moBinaryReader, IntSize.Short)
        Else
            BlockExpiring = 0
        End If
        If MessageVersion > 7 Then
            MaxAccountPosition = moBinaryReader.ReadInt32
        Else
            MaxAccountPosition = -1
        End If
        If MessageVersion > 8 Then
            EditMargin = ReadBoolean(moBinaryReader)
        Else
            ' EditMargin defaults to True for data at version 8 or below. In Assign that means
            ' such an update replaces the existing instance rather than merging.
            EditMargin = True
        End If
        If MessageVersion > 9 Then
            UsePLForMargin = ReadBoolean(moBinaryReader)
        Else
            UsePLForMargin = True
        End If
        If MessageVersion > 10 Then
            RiskAlerts = ReadBoolean(moBinaryReader)
        Else
            RiskAlerts = True
        End If
        If MessageVersion > 11 Then
            DayLossLimit = moBinaryReader.ReadDouble
        Else
            DayLossLimit = 0
        End If
        ' For example, data at version 12 reads DayLossLimit (gate > 11) and skips this block, so
        ' Fees gets its zero value and Commission gets 0.
        If MessageVersion > 12 Then
            Fees = ReadInt(moBinaryReader, IntSize.Byte)
            Commission = moBinaryReader.ReadDouble
        Else
            Fees = False
            Commission = 0
        End If
        If MessageVersion > 13 Then
            DisplayName = moBinaryReader.ReadString
        Else
            DisplayName = ""
        End If
        If MessageVersion > 14 Then
            ' Must match the WriteShortString call in BuildMessageBytes.
            EMail = ReadShortString(moBinaryReader)
        Else
            EMail = ""
        End If
        If MessageVersion > 15 Then
            WideMarket = moBinaryReader.ReadInt32
        Else
            WideMarket = -1
        End If
        If MessageVersion > 16 Then
            MaxContractDayMargin = moBinaryReader.ReadDouble
        Else
            MaxContractDayMargin = -1
        End If
        If MessageVersion > 17 Then
            TradeImport = ReadBoolean(moBinaryReader)
        Else
            TradeImport = False
        End If
        If MessageVersion > 18 Then
            MarginType = CInt(ReadInt(moBinaryReader, IntSize.Byte))
        Else
            MarginType = False
        End If
        If MessageVersion > 19 Then
            BlockExpiringOptions = ReadInt(moBinaryReader, IntSize.Short)
        Else
            BlockExpiringOptions = 0
        End If
        If MessageVersion > 20 Then
            RiskDetails = moBinaryReader.ReadString
        Else
            RiskDetails = ""
        End If
        If MessageVersion > 21 Then
            PriceBanding = moBinaryReader.ReadInt32
        Else
            PriceBanding = -1
        End If
        If MessageVersion > 22 Then
            ' Consumes the byte that BuildMessageBytes writes as a constant zero; the value is not
            ' kept.
            ReadInt(moBinaryReader, IntSize.Byte) 'Was AggregationDeltaType
        End If
        ' The 7-bit delta fields and Delayed have no Else branch, so on older data they keep
        ' whatever value the instance already held.
        If MessageVersion > 23 Then
            MaxDelta = Read7BitDecimal(moBinaryReader)
        End If
        If MessageVersion > 24 Then
            MaxWorkingLongDelta = Read7BitDecimal(moBinaryReader)
            MaxWorkingShortDelta = Read7BitDecimal(moBinaryReader)
        End If
        If MessageVersion > 25 Then
            Delayed = ReadBoolean(moBinaryReader)
        End If
        If MessageVersion > 26 Then
            ' Data at version 26 or below gets DayLossLimitPC = 0.
            DayLossLimitPC = Read7BitInt(moBinaryReader)
        Else
            DayLossLimitPC = 0
        End If
        If MessageVersion > 27 Then
            OptionsSettlement = moBinaryReader.ReadBoolean
        Else
            OptionsSettlement = False
        End If
        If MessageVersion > 28 Then
            GroupName = moBinaryReader.ReadString
        Else
            GroupName = ""
        End If
        If MessageVersion > 29 Then
            ' Only data at version 30 or above carries these two fields; older data gets False and
            ' 0.
            UsePremiumForMargin = moBinaryReader.ReadBoolean
            WarningThresholdMinNetEquity = moBinaryReader.ReadDouble
        Else
            UsePremiumForMargin = False
            WarningThresholdMinNetEquity = 0.0R
        End If
    End Sub
    ''' <summary>
    ''' Builds a single element named after MessageType and adds one attribute per field, then
    ''' returns the element's markup.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loXMLDocument As New Xml.XmlDocument
        Dim loParentNode As Xml.XmlNode
        Dim loXMLNode As Xml.XmlNode

        loParentNode = loXMLDocument.CreateNode( _
            Xml.XmlNodeType.Element, _
            Me.MessageType.ToString, _
            "")
        loXMLDocument.AppendChild(loParentNode)

        XMLUtil.SaveAttribute(loParentNode, "AccountID", AccountID)
        XMLUtil.SaveAttribute(loParentNode, "AccountName", AccountName)
        XMLUtil.SaveAttribute(loParentNode, "DisplayName", DisplayName)
        XMLUtil.SaveAttribute(loParentNode, "GroupName", GroupName)
        XMLUtil.SaveAttribute(loParentNode, "Account", Account)
        ' Enum fields such as Enabled, Mode, RiskDebug and Fees are saved as their ToString text,
        ' whereas MarginType below is saved as an integer.
        XMLUtil.SaveAttribute(loParentNode, "Enabled", Enabled.ToString)
        XMLUtil.SaveAttribute(loParentNode, "Deleted", Deleted.ToString)
        XMLUtil.SaveAttribute(loParentNode, "MaxClipSize", MaxClipSize.ToString)
        XMLUtil.SaveAttribute(loParentNode, "PreTradeDisabled", PreTradeDisabled.ToString)
        XMLUtil.SaveAttribute(loParentNode, "PositionRollover", PositionRollover.ToString)
        XMLUtil.SaveAttribute(loParentNode, "PLRollover", PLRollover.ToString)
        XMLUtil.SaveAttribute(loParentNode, "FirmID", FirmID)
        XMLUtil.SaveAttribute(loParentNode, "MinBalance", MinBalance.ToString)
        XMLUtil.SaveAttribute(loParentNode, "MarginPC", MarginPC.ToString)
        XMLUtil.SaveAttribute(loParentNode, "LossLimit", LossLimit.ToString)
        XMLUtil.SaveAttribute(loParentNode, "LossLimitPC", LossLimitPC.ToString)
        XMLUtil.SaveAttribute(loParentNode, "DayLossLimit", DayLossLimit.ToString)
        XMLUtil.SaveAttribute(loParentNode, "DayLossLimitPC", DayLossLimitPC.ToString)
        XMLUtil.SaveAttribute(loParentNode, "MaxPosition", MaxPosition.ToString)
        XMLUtil.SaveAttribute(loParentNode, "OvernightMarginPC", OvernightMarginPC.ToString)
        XMLUtil.SaveAttribute(loParentNode, "OrderRouting", OrderRouting.ToString)
        XMLUtil.SaveAttribute(loParentNode, "ActiveTimeStart", ActiveTimeStart)
        XMLUtil.SaveAttribute(loParentNode, "ActiveTimeStop", ActiveTimeStop)
        XMLUtil.SaveAttribute(loParentNode, "StrategyMaxClipSize", StrategyMaxClipSize.ToString)
        XMLUtil.SaveAttribute(loParentNode, "StrategyMaxPosition", StrategyMaxPosition.ToString)
        XMLUtil.SaveAttribute(loParentNode, "WarningThresholdPL", WarningThresholdPL.ToString)
        XMLUtil.SaveAttribute(loParentNode, "WarningThresholdLossLimit", WarningThresholdLossLimit.ToString)
        XMLUtil.SaveAttribute(loParentNode, "WarningThresholdMargin", WarningThresholdMargin.ToString)
        XMLUtil.SaveAttribute(loParentNode, "Firm", Firm)
        XMLUtil.SaveAttribute(loParentNode, "ParentFirmID", ParentFirmID)
        XMLUtil.SaveAttribute(loParentNode, "TotalPitTrades", TotalPitTrades.ToString)
        XMLUtil.SaveAttribute(loParentNode, "StrategyTotalPitTrades", StrategyTotalPitTrades.ToString)
        XMLUtil.SaveAttribute(loParentNode, "Mode", Mode.ToString)
        XMLUtil.SaveAttribute(loParentNode, "RiskDebug", RiskDebug.ToString)
        XMLUtil.SaveAttribute(loParentNode, "MaxContractMargin", MaxContractMargin.ToString)
        XMLUtil.SaveAttribute(loParentNode, "MaxContractDayMargin", MaxContractDayMargin.ToString)
        XMLUtil.SaveAttribute(loParentNode, "BlockExpiring", BlockExpiring.ToString)
        XMLUtil.SaveAttribute(loParentNode, "BlockExpiringOptions", BlockExpiringOptions.ToString)
        XMLUtil.SaveAttribute(loParentNode, "MaxAccountPosition", MaxAccountPosition.ToString)
        XMLUtil.SaveAttribute(loParentNode, "EditMargin", EditMargin.ToString)
        XMLUtil.SaveAttribute(loParentNode, "UsePLForMargin", UsePLForMargin.ToString)
        XMLUtil.SaveAttribute(loParentNode, "RiskAlerts", RiskAlerts.ToString)
        XMLUtil.SaveAttribute(loParentNode, "Fees", Fees.ToString)
        XMLUtil.SaveAttribute(loParentNode, "Commission", Commission.ToString)
        XMLUtil.SaveAttribute(loParentNode, "EMail", EMail)
        XMLUtil.SaveAttribute(loParentNode, "WideMarket", WideMarket.ToString)
        XMLUtil.SaveAttribute(loParentNode, "PriceBanding", PriceBanding)
        XMLUtil.SaveAttribute(loParentNode, "TradeImport", TradeImport)
        ' The attribute is named AccountMarginType, not MarginType, and holds the numeric value.
        XMLUtil.SaveAttribute(loParentNode, "AccountMarginType", CInt(MarginType))
        XMLUtil.SaveAttribute(loParentNode, "RiskDetails", RiskDetails)
        XMLUtil.SaveAttribute(loParentNode, "MaxDelta", MaxDelta)
        XMLUtil.SaveAttribute(loParentNode, "MaxWorkingLongDelta", MaxWorkingLongDelta)
        XMLUtil.SaveAttribute(loParentNode, "MaxWorkingShortDelta", MaxWorkingShortDelta)
        XMLUtil.SaveAttribute(loParentNode, "Delayed", Delayed)
        XMLUtil.SaveAttribute(loParentNode, "OptionsSettlement", OptionsSettlement.ToString)
        XMLUtil.SaveAttribute(loParentNode, "UsePremiumForMargin", UsePremiumForMargin.ToString)
        ' The attribute name here is WarningThresholdNetEquity, which differs from the field name
        ' WarningThresholdMinNetEquity.
        XMLUtil.SaveAttribute(loParentNode, "WarningThresholdNetEquity", WarningThresholdMinNetEquity.ToString)

        Return loXMLDocument.OuterXml
    End Function
    ''' <summary>
    ''' Merges an incoming account update into an existing record, returning whichever object should
    ''' be kept. When poNew.EditMargin is False it mutates poExisting in place, so callers holding
    ''' poExisting see the changes.
    ''' </summary>
    Public Shared Function Assign(ByVal poNew As MsgAccountDetails, _
                                    ByVal poExisting As MsgAccountDetails) As MsgAccountDetails
        'Check if we should completely overwrite rather than assigning on a piecemeal basis.
        If poNew.EditMargin Then
            ' A full replacement: poExisting is left untouched and the caller keeps poNew.
            Return poNew
        End If
        'We are only changing some values
        poExisting.AccountName = poNew.AccountName
        poExisting.DisplayName = poNew.DisplayName
        poExisting.Account = poNew.Account
        poExisting.Enabled = poNew.Enabled
        poExisting.Deleted = poNew.Deleted
        poExisting.MaxClipSize = poNew.MaxClipSize
        poExisting.PreTradeDisabled = poNew.PreTradeDisabled
        poExisting.PositionRollover = poNew.PositionRollover
        poExisting.OptionsSettlement = poNew.OptionsSettlement
        poExisting.PLRollover = poNew.PLRollover
        poExisting.FirmID = poNew.FirmID
        poExisting.MinBalance = poNew.MinBalance
        poExisting.LossLimit = poNew.LossLimit
        poExisting.DayLossLimit = poNew.DayLossLimit
        poExisting.LossLimitPC = poNew.LossLimitPC
        poExisting.DayLossLimitPC = poNew.DayLossLimitPC
        poExisting.MaxPosition = poNew.MaxPosition
        poExisting.OrderRouting = poNew.OrderRouting
        poExisting.ActiveTimeStart = poNew.ActiveTimeStart
        poExisting.ActiveTimeStop = poNew.ActiveTimeStop
        poExisting.StrategyMaxClipSize = poNew.StrategyMaxClipSize
        poExisting.StrategyMaxPosition = poNew.StrategyMaxPosition
        poExisting.WarningThresholdPL = poNew.WarningThresholdPL
        poExisting.WarningThresholdLossLimit = poNew.WarningThresholdLossLimit
        poExisting.WarningThresholdMargin = poNew.WarningThresholdMargin
        poExisting.Firm = poNew.Firm
        poExisting.ParentFirmID = poNew.ParentFirmID
        poExisting.TotalPitTrades = poNew.TotalPitTrades
        poExisting.StrategyTotalPitTrades = poNew.StrategyTotalPitTrades
        poExisting.Mode = poNew.Mode
        poExisting.RiskDebug = poNew.RiskDebug
        poExisting.MaxContractMargin = poNew.MaxContractMargin
        poExisting.MaxContractDayMargin = poNew.MaxContractDayMargin
        poExisting.BlockExpiring = poNew.BlockExpiring
        poExisting.BlockExpiringOptions = poNew.BlockExpiringOptions
        poExisting.MaxAccountPosition = poNew.MaxAccountPosition
        poExisting.UsePLForMargin = poNew.UsePLForMargin
        poExisting.RiskAlerts = poNew.RiskAlerts
        poExisting.Fees = poNew.Fees
        poExisting.Commission = poNew.Commission
        poExisting.EMail = poNew.EMail
        poExisting.WideMarket = poNew.WideMarket
        poExisting.PriceBanding = poNew.PriceBanding
        poExisting.TradeImport = poNew.TradeImport
        poExisting.MarginType = poNew.MarginType
        poExisting.RiskDetails = poNew.RiskDetails
        poExisting.MaxDelta = poNew.MaxDelta
        poExisting.MaxWorkingLongDelta = poNew.MaxWorkingLongDelta
        poExisting.MaxWorkingShortDelta = poNew.MaxWorkingShortDelta
        poExisting.Delayed = poNew.Delayed
        poExisting.GroupName = poNew.GroupName
        poExisting.OptionsSettlement = poNew.OptionsSettlement
        poExisting.UsePremiumForMargin = poNew.UsePremiumForMargin
        poExisting.WarningThresholdMinNetEquity = poNew.WarningThresholdMinNetEquity
        Return poExisting
    End Function
End Class
