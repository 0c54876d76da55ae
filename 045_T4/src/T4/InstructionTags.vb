' Written for the build: the record tags ChartDataReader reads in T4Bin data, defined in no part.
' Values are the record codes ChartDataWriterBin writes for the same record layout.
Namespace T4
    Public Enum InstructionTags
        Start = 1               ' HDR_STR: version and trade date
        DefObsolete = 2         ' HDR_CHNG: market definition
        [End] = 7               ' MULTIREGION: consolidated data follows
        StringKeyIndex = 8      ' NEWREGION: switch to a keyed market
        StringKey = 9           ' SETMARKETKEY: key and market ID
        TradeDownRaw = 11       ' tick delta added
        TradeUpRaw = 12         ' tick delta subtracted
        TickDown = 14           ' tick-change bar, close delta added
        TickUp = 15             ' tick-change bar, close delta subtracted
        TradeDownRawVolumes = 17
        TradeUpRawVolumes = 18
        TradeBar = 21           ' bar, low delta added
        TradeBarDown = 22       ' bar, low delta subtracted
        TPOUp = 30
        TPODown = 31
        TPO = 32
        TPOO = 33
        TPOC = 34
        TPOOC = 35
        QuoteUp = 50
        QuoteDown = 51
        QuoteV = 52
        QuoteUpV = 53           ' increments, bid delta
        QuoteDownV = 54         ' increments, in full
        TradeDown = 60          ' increments, delta
        TradeUp = 61            ' increments, in full
        TradeDownVolumes = 62
        TradeUpVolumes = 63
        TradeBarF = 65          ' bar in increments, low delta
        TradeBarFV = 66         ' bar in increments, in full
        ModeChange = 100
        Settlement = 101
        HeldSettlement = 102
        Cleared = 103
        OpenInterest = 104
        VWA = 105
        RFQ = 106
        SettlementV = 107
        HeldSettlementV = 108
        VWAV = 109
        TickDownV = 140         ' tick-change bar in increments, delta
        TickUpV = 141           ' tick-change bar in increments, in full
        TPOUpV = 190
        TPODownV = 191
        TPOV = 192
        TPOVO = 193
        TPOVC = 194
        TPOVOC = 195
    End Enum
End Namespace
