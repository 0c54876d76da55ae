' Converts one trade notification between its public nullable fields, a binary layout chosen by
' MessageVersion, and an XML trace. BuildMessageBytes and ParseMessageBytes mirror each other: for
' a given version they handle the header first, then the same fields in the same order with the
' same widths, then trailing pad. Any change to one Case must therefore be made to the matching
' Case in the other. InitMessageData sets every field to Nothing. Each layout carries only some of
' the fields, so fields outside the active layout are never assigned by parsing. BuildMessageXML
' ignores the version and emits every field as an attribute.
Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Several public fields are UInteger or ULong, which are not CLS-compliant types, so the class is
''' marked non-compliant as a whole instead of member by member.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETITradeNotification
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Every value field is Nullable or a String, so Nothing here means "no value" rather than
    ''' zero, and a field that the active layout does not carry can stay Nothing.
    ''' </summary>
    Public SecurityID As Long?
    Public RelatedSecurityID As Long?
    ''' <summary>
    ''' Price-like Double? fields go through the PriceType helpers and quantity fields through the
    ''' Qty helpers; the bytes on the wire are decided by those helpers, not by the Double type used
    ''' to hold the value.
    ''' </summary>
    Public Price As Double?
    Public LastPx As Double?
    Public SideLastPx As Double?
    ''' <summary>
    ''' TransactTime is carried in every layout through the UTCTimestamp helpers, placed after the
    ''' price block and before OrderID.
    ''' </summary>
    Public TransactTime As DateTime?
    ''' <summary>
    ''' OrderID and ClOrdID are unsigned 64-bit values handled by the UInt64 helpers, and they sit
    ''' next to each other in every layout.
    ''' </summary>
    Public OrderID As ULong?
    Public ClOrdID As ULong?
    Public TradeID As UInteger?
    Public OrigTradeID As UInteger?
    ''' <summary>
    ''' MassOrderReportID is carried only by the 120, 121, 130, 131 and 140 layouts, between
    ''' OrigTradeID and RootPartyIDExecutingUnit; every other version leaves it unassigned when
    ''' parsing.
    ''' </summary>
    Public MassOrderReportID As UInteger?
    Public RootPartyIDExecutingUnit As UInteger?
    Public RootPartyIDSessionID As UInteger?
    ''' <summary>
    ''' RootPartyIDExecutingTrader (UInteger), ExecutingTrader (ULong) and RootPartyExecutingTrader
    ''' (String) are three separate fields with different types and wire positions; changing one
    ''' never affects the others.
    ''' </summary>
    Public RootPartyIDExecutingTrader As UInteger?
    Public RootPartyIDClearingUnit As UInteger?
    ''' <summary>
    ''' In layouts 1 through 61 CumQty comes before LeavesQty, both after the UInt32 party IDs; from
    ''' 70 onward LeavesQty is handled first, directly after ClOrdID.
    ''' </summary>
    Public CumQty As Double?
    Public LeavesQty As Double?
    Public MarketSegmentID As Integer?
    ''' <summary>
    ''' RelatedSymbol is a signed Integer handled by the Int32 helpers, always directly after
    ''' MarketSegmentID.
    ''' </summary>
    Public RelatedSymbol As Integer?
    Public LastQty As Double?
    Public SideLastQty As Double?
    Public SideTradeID As UInteger?
    ''' <summary>
    ''' MatchDate is held as an unsigned integer and passed through the LocalMktDate helpers, not
    ''' stored as a DateTime.
    ''' </summary>
    Public MatchDate As UInteger?
    Public TrdMatchID As UInteger?
    Public StrategyLinkID As UInteger?
    Public TotNumTradeReports As Integer?
    Public MultiLegReportingType As Byte?
    Public TradeReportType As Byte?
    Public TransferReason As Byte?
    ''' <summary>
    ''' String fields have a width argument at each write and read; the width used when building
    ''' must equal the width used when parsing at the same position, or every later field would be
    ''' taken from shifted bytes.
    ''' </summary>
    Public RootPartyIDBeneficiary As String
    Public RootPartyIDTakeUpTradingFirm As String
    ''' <summary>
    ''' RootPartyIDOrderOriginationFirm has width 3 in layout 1 and width 7 in every later layout.
    ''' </summary>
    Public RootPartyIDOrderOriginationFirm As String
    ''' <summary>
    ''' AggressorSide is carried only by layout 1, between RootPartyIDOrderOriginationFirm and
    ''' MatchType; later layouts drop it, although the XML trace still emits it.
    ''' </summary>
    Public AggressorSide As Byte?
    Public MatchType As Byte?
    Public MatchSubType As Byte?
    Public Side As Byte?
    ''' <summary>
    ''' AggressorIndicator fills the byte after Side in layouts 1 through 40; from layout 50 on,
    ''' SideLiquidityInd takes that same slot and AggressorIndicator is no longer carried.
    ''' </summary>
    Public AggressorIndicator As Byte?
    Public SideLiquidityInd As Byte?
    Public TradingCapacity As Byte?
    ''' <summary>
    ''' OrderOrigination is carried from layout 80 onward, directly after TradingCapacity and before
    ''' the four order attribute flags.
    ''' </summary>
    Public OrderOrigination As Byte?
    Public Account As String
    ''' <summary>
    ''' RootPartyIDPositionAccount, width 32, appears from layout 40 onward directly after Account.
    ''' </summary>
    Public RootPartyIDPositionAccount As String
    ''' <summary>
    ''' PositionEffect and OrderCategory are Char? and use the Char helpers, unlike
    ''' CustOrderHandlingInst, which is a String of width 1.
    ''' </summary>
    Public PositionEffect As Char?
    Public FreeText1 As String
    Public FreeText2 As String
    Public FreeText3 As String
    Public OrderCategory As Char?
    Public OrdType As Byte?
    Public RelatedProductComplex As Byte?
    Public OrderSide As Byte?
    ''' <summary>
    ''' These four root party strings close the common block in every layout with widths 4, 5, 6 and
    ''' 5; from layout 70 onward further strings follow them before the pad.
    ''' </summary>
    Public RootPartyClearingOrganization As String
    Public RootPartyExecutingFirm As String
    Public RootPartyExecutingTrader As String
    Public RootPartyClearingFirm As String
    ''' <summary>
    ''' ClearingTradePrice and ClearingTradeQty are absent from layout 1 and present in every layout
    ''' from 2 onward.
    ''' </summary>
    Public ClearingTradePrice As Double?
    Public ClearingTradeQty As Double?
    ''' <summary>
    ''' CustOrderHandlingInst appears from layout 2 onward, directly after PositionEffect, as a
    ''' width-1 string.
    ''' </summary>
    Public CustOrderHandlingInst As String
    ''' <summary>
    ''' These three ULong fields appear from layout 70 onward, directly after CumQty, in the order
    ''' declared here.
    ''' </summary>
    Public RootPartyIDClientID As ULong?
    Public ExecutingTrader As ULong?
    Public RootPartyIDInvestmentDecisionMaker As ULong?
    ''' <summary>
    ''' These four Byte? flags appear from layout 70 onward in the order declared here, after
    ''' TradingCapacity in layouts 70 and 71 and after OrderOrigination from 80 on.
    ''' </summary>
    Public OrderAttributeLiquidityProvision As Byte?
    Public OrderAttributeRiskReduction As Byte?
    Public ExecutingTraderQualifier As Byte?
    Public RootPartyIDInvestmentDecisionMakerQualifier As Byte?
    ''' <summary>
    ''' RegulatoryTradeID, width 52, appears from layout 70 onward, directly after
    ''' RootPartyClearingFirm.
    ''' </summary>
    Public RegulatoryTradeID As String
    ''' <summary>
    ''' RootPartyIDExecutionVenue, width 4, appears from layout 80 onward, directly after
    ''' RegulatoryTradeID.
    ''' </summary>
    Public RootPartyIDExecutionVenue As String
    ''' <summary>
    ''' UnderlyingPx appears from layout 101 onward, after RootPartyIDInvestmentDecisionMaker and
    ''' before TradeID.
    ''' </summary>
    Public UnderlyingPx As Double?
    ''' <summary>
    ''' SecuritySubType appears from layout 101 onward as an Int32 directly after
    ''' TotNumTradeReports.
    ''' </summary>
    Public SecuritySubType As Integer?
    ''' <summary>
    ''' FeeIdntCode, width 15, is carried only by the 120, 121, 130, 131 and 140 layouts, after
    ''' RootPartyIDExecutionVenue, and is the last field before their pad.
    ''' </summary>
    Public FeeIdntCode As String

    ''' <summary>
    ''' Passes only the message type and category to the base. BuildMessageBytes picks its layout
    ''' from MessageVersion, which this constructor does not supply.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETITradeNotification, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Passes the version and raw bytes to the base constructor. ParseMessageBytes picks its layout
    ''' from MessageVersion, so piMessageVersion decides which Case interprets pbData whenever it is
    ''' parsed.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETITradeNotification, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Runs the base reset first, then sets every field declared in this class to Nothing. A field
    ''' added to the class needs a line here as well as entries in the byte layouts and the XML
    ''' trace.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        ' For the Nullable fields, assigning Nothing gives a value with HasValue False, not zero.
        SecurityID = Nothing
        RelatedSecurityID = Nothing
        Price = Nothing
        LastPx = Nothing
        SideLastPx = Nothing
        TransactTime = Nothing
        OrderID = Nothing
        ClOrdID = Nothing
        TradeID = Nothing
        OrigTradeID = Nothing
        MassOrderReportID = Nothing
        RootPartyIDExecutingUnit = Nothing
        RootPartyIDSessionID = Nothing
        RootPartyIDExecutingTrader = Nothing
        RootPartyIDClearingUnit = Nothing
        CumQty = Nothing
        LeavesQty = Nothing
        MarketSegmentID = Nothing
        RelatedSymbol = Nothing
        LastQty = Nothing
        SideLastQty = Nothing
        SideTradeID = Nothing
        MatchDate = Nothing
        TrdMatchID = Nothing
        StrategyLinkID = Nothing
        TotNumTradeReports = Nothing
        MultiLegReportingType = Nothing
        TradeReportType = Nothing
        TransferReason = Nothing
        ' For the String fields, Nothing is a null reference rather than an empty string.
        RootPartyIDBeneficiary = Nothing
        RootPartyIDTakeUpTradingFirm = Nothing
        RootPartyIDOrderOriginationFirm = Nothing
        AggressorSide = Nothing
        MatchType = Nothing
        MatchSubType = Nothing
        Side = Nothing
        AggressorIndicator = Nothing
        SideLiquidityInd = Nothing
        TradingCapacity = Nothing
        OrderOrigination = Nothing
        Account = Nothing
        RootPartyIDPositionAccount = Nothing
        ' PositionEffect and OrderCategory are Char?, so Nothing leaves them without a value
        ' rather than holding a null character.
        PositionEffect = Nothing
        FreeText1 = Nothing
        FreeText2 = Nothing
        FreeText3 = Nothing
        OrderCategory = Nothing
        OrdType = Nothing
        RelatedProductComplex = Nothing
        OrderSide = Nothing
        RootPartyClearingOrganization = Nothing
        RootPartyExecutingFirm = Nothing
        RootPartyExecutingTrader = Nothing
        RootPartyClearingFirm = Nothing
        ClearingTradePrice = Nothing
        ClearingTradeQty = Nothing
        CustOrderHandlingInst = Nothing
        RootPartyIDClientID = Nothing
        ExecutingTrader = Nothing
        RootPartyIDInvestmentDecisionMaker = Nothing
        OrderAttributeLiquidityProvision = Nothing
        OrderAttributeRiskReduction = Nothing
        ExecutingTraderQualifier = Nothing
        RootPartyIDInvestmentDecisionMakerQualifier = Nothing
        RegulatoryTradeID = Nothing
        RootPartyIDExecutionVenue = Nothing
        UnderlyingPx = Nothing
        SecuritySubType = Nothing
        FeeIdntCode = Nothing
    End Sub

    ''' <summary>
    ''' Serializes the fields into the layout chosen by MessageVersion. Each Case writes the header,
    ''' then a fixed field sequence, then pad bytes. The sequence must match the same Case in
    ''' ParseMessageBytes field for field, including string widths.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' The memory stream grows as the helpers write, so no size has to be computed in advance.
        Dim resultStream As New MemoryStream
        ' The UTF8 encoding applies to any characters or strings that the writer encodes through
        ' its own Write overloads.
        Dim BW As New BinaryWriter(resultStream, Encoding.UTF8)

        ' Versions sharing a Case share one layout; version 25, for example, is written exactly
        ' like version 2. A version listed in no Case writes nothing, not even the header, and the
        ' method returns an empty array.
        Select Case MessageVersion
            ' Layout 1 has no clearing price or quantity, no CustOrderHandlingInst and no position
            ' account; its origination firm has width 3 and is followed by AggressorSide.
            Case 1
                'RBCHeader
                WriteRBCHeader(BW)

                ' The order from here to the pad is the exact order in which ParseMessageBytes
                ' Case 1 reads; swapping two lines in only one of the methods shifts everything
                ' after them.
                ETIWriteInt64(BW, SecurityID)
                ETIWriteInt64(BW, RelatedSecurityID)
                ETIWritePriceType(BW, Price)
                ETIWritePriceType(BW, LastPx)
                ETIWritePriceType(BW, SideLastPx)
                ETIWriteUTCTimestamp(BW, TransactTime)
                ETIWriteUInt64(BW, OrderID)
                ETIWriteUInt64(BW, ClOrdID)
                ETIWriteUInt32(BW, TradeID)
                ETIWriteUInt32(BW, OrigTradeID)
                ETIWriteUInt32(BW, RootPartyIDExecutingUnit)
                ETIWriteUInt32(BW, RootPartyIDSessionID)
                ETIWriteUInt32(BW, RootPartyIDExecutingTrader)
                ETIWriteUInt32(BW, RootPartyIDClearingUnit)
                ' Up to layout 61 the two order quantities sit after the UInt32 party IDs, with
                ' CumQty before LeavesQty.
                ETIWriteQty(BW, CumQty)
                ETIWriteQty(BW, LeavesQty)
                ETIWriteInt32(BW, MarketSegmentID)
                ETIWriteInt32(BW, RelatedSymbol)
                ETIWriteQty(BW, LastQty)
                ETIWriteQty(BW, SideLastQty)
                ETIWriteUInt32(BW, SideTradeID)
                ' MatchDate goes through the LocalMktDate writer even though it is stored as a
                ' UInteger.
                ETIWriteLocalMktDate(BW, MatchDate)
                ETIWriteUInt32(BW, TrdMatchID)
                ETIWriteUInt32(BW, StrategyLinkID)
                ETIWriteInt32(BW, TotNumTradeReports)
                ETIWriteUInt8(BW, MultiLegReportingType)
                ETIWriteUInt8(BW, TradeReportType)
                ETIWriteUInt8(BW, TransferReason)
                ' The string widths in this Case add up to 75: 9 + 5 + 3 here, 2 for Account, 3 ×
                ' 12 for the free texts, and 4 + 5 + 6 + 5 for the four root party strings.
                ETIWriteString(BW, RootPartyIDBeneficiary, 9)
                ETIWriteString(BW, RootPartyIDTakeUpTradingFirm, 5)
                ' Width 3 is used only in layout 1; every later layout writes this field with
                ' width 7.
                ETIWriteString(BW, RootPartyIDOrderOriginationFirm, 3)
                ' Only layout 1 writes AggressorSide, between the origination firm and MatchType.
                ETIWriteUInt8(BW, AggressorSide)
                ETIWriteUInt8(BW, MatchType)
                ETIWriteUInt8(BW, MatchSubType)
                ETIWriteUInt8(BW, Side)
                ' In layouts 1 through 40 the byte after Side is AggressorIndicator.
                ETIWriteUInt8(BW, AggressorIndicator)
                ETIWriteUInt8(BW, TradingCapacity)
                ETIWriteString(BW, Account, 2)
                ETIWriteChar(BW, PositionEffect)
                ETIWriteString(BW, FreeText1, 12)
                ETIWriteString(BW, FreeText2, 12)
                ETIWriteString(BW, FreeText3, 12)
                ETIWriteChar(BW, OrderCategory)
                ETIWriteUInt8(BW, OrdType)
                ETIWriteUInt8(BW, RelatedProductComplex)
                ETIWriteUInt8(BW, OrderSide)
                ETIWriteString(BW, RootPartyClearingOrganization, 4)
                ETIWriteString(BW, RootPartyExecutingFirm, 5)
                ETIWriteString(BW, RootPartyExecutingTrader, 6)
                ETIWriteString(BW, RootPartyClearingFirm, 5)
                ' Layout 1 ends with 3 pad units. Pad counts differ by layout: 3 here and through
                ' 61, then 7, 2, 6 and 3 for the later groups.
                ETIWritePad(BW, 3)
            ' Differs from layout 1 by adding ClearingTradePrice after SideLastPx and
            ' ClearingTradeQty after SideLastQty, widening the origination firm to 7, dropping
            ' AggressorSide and adding CustOrderHandlingInst after PositionEffect.
            Case 2, 25, 30
                'RBCHeader
                WriteRBCHeader(BW)

                ETIWriteInt64(BW, SecurityID)
                ETIWriteInt64(BW, RelatedSecurityID)
                ETIWritePriceType(BW, Price)
                ETIWritePriceType(BW, LastPx)
                ETIWritePriceType(BW, SideLastPx)
                ' ClearingTradePrice is inserted here, so TransactTime and every field after it
                ' move later than in layout 1.
                ETIWritePriceType(BW, ClearingTradePrice)
                ETIWriteUTCTimestamp(BW, TransactTime)
                ETIWriteUInt64(BW, OrderID)
                ETIWriteUInt64(BW, ClOrdID)
                ETIWriteUInt32(BW, TradeID)
                ETIWriteUInt32(BW, OrigTradeID)
                ETIWriteUInt32(BW, RootPartyIDExecutingUnit)
                ETIWriteUInt32(BW, RootPartyIDSessionID)
                ETIWriteUInt32(BW, RootPartyIDExecutingTrader)
                ETIWriteUInt32(BW, RootPartyIDClearingUnit)
                ETIWriteQty(BW, CumQty)
                ETIWriteQty(BW, LeavesQty)
                ETIWriteInt32(BW, MarketSegmentID)
                ETIWriteInt32(BW, RelatedSymbol)
                ETIWriteQty(BW, LastQty)
                ETIWriteQty(BW, SideLastQty)
                ' ClearingTradeQty follows SideLastQty here, still ahead of SideTradeID.
                ETIWriteQty(BW, ClearingTradeQty)
                ETIWriteUInt32(BW, SideTradeID)
                ETIWriteLocalMktDate(BW, MatchDate)
                ETIWriteUInt32(BW, TrdMatchID)
                ETIWriteUInt32(BW, StrategyLinkID)
                ETIWriteInt32(BW, TotNumTradeReports)
                ETIWriteUInt8(BW, MultiLegReportingType)
                ETIWriteUInt8(BW, TradeReportType)
                ETIWriteUInt8(BW, TransferReason)
                ETIWriteString(BW, RootPartyIDBeneficiary, 9)
                ETIWriteString(BW, RootPartyIDTakeUpTradingFirm, 5)
                ' With width 7 here, AggressorSide gone and the width-1 CustOrderHandlingInst
                ' added, the string widths in this Case total 80: 9 + 5 + 7 + 2 + 1 + 36 + 20.
                ETIWriteString(BW, RootPartyIDOrderOriginationFirm, 7)
                ETIWriteUInt8(BW, MatchType)
                ETIWriteUInt8(BW, MatchSubType)
                ETIWriteUInt8(BW, Side)
                ETIWriteUInt8(BW, AggressorIndicator)
                ETIWriteUInt8(BW, TradingCapacity)
                ETIWriteString(BW, Account, 2)
                ETIWriteChar(BW, PositionEffect)
                ' CustOrderHandlingInst is written as a width-1 String, not through the Char
                ' writer used for PositionEffect.
                ETIWriteString(BW, CustOrderHandlingInst, 1)
                ETIWriteString(BW, FreeText1, 12)
                ETIWriteString(BW, FreeText2, 12)
                ETIWriteString(BW, FreeText3, 12)
                ETIWriteChar(BW, OrderCategory)
                ETIWriteUInt8(BW, OrdType)
                ETIWriteUInt8(BW, RelatedProductComplex)
                ETIWriteUInt8(BW, OrderSide)
                ETIWriteString(BW, RootPartyClearingOrganization, 4)
                ETIWriteString(BW, RootPartyExecutingFirm, 5)
                ETIWriteString(BW, RootPartyExecutingTrader, 6)
                ETIWriteString(BW, RootPartyClearingFirm, 5)
                ETIWritePad(BW, 3)
            ' Layout 40 equals layouts 2, 25 and 30 plus RootPartyIDPositionAccount, width 32,
            ' inserted directly after Account.
            Case 40
                'RBCHeader
                WriteRBCHeader(BW)

                ETIWriteInt64(BW, SecurityID)
                ETIWriteInt64(BW, RelatedSecurityID)
                ETIWritePriceType(BW, Price)
                ETIWritePriceType(BW, LastPx)
                ETIWritePriceType(BW, SideLastPx)
                ETIWritePriceType(BW, ClearingTradePrice)
                ETIWriteUTCTimestamp(BW, TransactTime)
                ETIWriteUInt64(BW, OrderID)
                ETIWriteUInt64(BW, ClOrdID)
                ETIWriteUInt32(BW, TradeID)
                ETIWriteUInt32(BW, OrigTradeID)
                ETIWriteUInt32(BW, RootPartyIDExecutingUnit)
                ETIWriteUInt32(BW, RootPartyIDSessionID)
                ETIWriteUInt32(BW, RootPartyIDExecutingTrader)
                ETIWriteUInt32(BW, RootPartyIDClearingUnit)
                ETIWriteQty(BW, CumQty)
                ETIWriteQty(BW, LeavesQty)
                ETIWriteInt32(BW, MarketSegmentID)
                ETIWriteInt32(BW, RelatedSymbol)
                ETIWriteQty(BW, LastQty)
                ETIWriteQty(BW, SideLastQty)
                ETIWriteQty(BW, ClearingTradeQty)
                ETIWriteUInt32(BW, SideTradeID)
                ETIWriteLocalMktDate(BW, MatchDate)
                ETIWriteUInt32(BW, TrdMatchID)
                ETIWriteUInt32(BW, StrategyLinkID)
                ETIWriteInt32(BW, TotNumTradeReports)
                ETIWriteUInt8(BW, MultiLegReportingType)
                ETIWriteUInt8(BW, TradeReportType)
                ETIWriteUInt8(BW, TransferReason)
                ETIWriteString(BW, RootPartyIDBeneficiary, 9)
                ETIWriteString(BW, RootPartyIDTakeUpTradingFirm, 5)
                ETIWriteString(BW, RootPartyIDOrderOriginationFirm, 7)
                ETIWriteUInt8(BW, MatchType)
                ETIWriteUInt8(BW, MatchSubType)
                ETIWriteUInt8(BW, Side)
                ETIWriteUInt8(BW, AggressorIndicator)
                ETIWriteUInt8(BW, TradingCapacity)
                ETIWriteString(BW, Account, 2)
                ' RootPartyIDPositionAccount enters the layout here, which raises the string width
                ' total from 80 to 112.
                ETIWriteString(BW, RootPartyIDPositionAccount, 32)
                ETIWriteChar(BW, PositionEffect)
                ETIWriteString(BW, CustOrderHandlingInst, 1)
                ETIWriteString(BW, FreeText1, 12)
                ETIWriteString(BW, FreeText2, 12)
                ETIWriteString(BW, FreeText3, 12)
                ETIWriteChar(BW, OrderCategory)
                ETIWriteUInt8(BW, OrdType)
                ETIWriteUInt8(BW, RelatedProductComplex)
                ETIWriteUInt8(BW, OrderSide)
                ETIWriteString(BW, RootPartyClearingOrganization, 4)
                ETIWriteString(BW, RootPartyExecutingFirm, 5)
                ETIWriteString(BW, RootPartyExecutingTrader, 6)
                ETIWriteString(BW, RootPartyClearingFirm, 5)
                ETIWritePad(BW, 3)
            ' Identical to layout 40 except that the byte after Side is SideLiquidityInd instead
            ' of AggressorIndicator; a version 60 message is written here.
            Case 50, 60, 61
                'RBCHeader
                WriteRBCHeader(BW)

                ETIWriteInt64(BW, SecurityID)
                ETIWriteInt64(BW, RelatedSecurityID)
                ETIWritePriceType(BW, Price)
                ETIWritePriceType(BW, LastPx)
                ETIWritePriceType(BW, SideLastPx)
                ETIWritePriceType(BW, ClearingTradePrice)
                ETIWriteUTCTimestamp(BW, TransactTime)
                ETIWriteUInt64(BW, OrderID)
                ETIWriteUInt64(BW, ClOrdID)
                ETIWriteUInt32(BW, TradeID)
                ETIWriteUInt32(BW, OrigTradeID)
                ETIWriteUInt32(BW, RootPartyIDExecutingUnit)
                ETIWriteUInt32(BW, RootPartyIDSessionID)
                ETIWriteUInt32(BW, RootPartyIDExecutingTrader)
                ETIWriteUInt32(BW, RootPartyIDClearingUnit)
                ETIWriteQty(BW, CumQty)
                ETIWriteQty(BW, LeavesQty)
                ETIWriteInt32(BW, MarketSegmentID)
                ETIWriteInt32(BW, RelatedSymbol)
                ETIWriteQty(BW, LastQty)
                ETIWriteQty(BW, SideLastQty)
                ETIWriteQty(BW, ClearingTradeQty)
                ETIWriteUInt32(BW, SideTradeID)
                ETIWriteLocalMktDate(BW, MatchDate)
                ETIWriteUInt32(BW, TrdMatchID)
                ETIWriteUInt32(BW, StrategyLinkID)
                ETIWriteInt32(BW, TotNumTradeReports)
                ETIWriteUInt8(BW, MultiLegReportingType)
                ETIWriteUInt8(BW, TradeReportType)
                ETIWriteUInt8(BW, TransferReason)
                ETIWriteString(BW, RootPartyIDBeneficiary, 9)
                ETIWriteString(BW, RootPartyIDTakeUpTradingFirm, 5)
                ETIWriteString(BW, RootPartyIDOrderOriginationFirm, 7)
                ETIWriteUInt8(BW, MatchType)
                ETIWriteUInt8(BW, MatchSubType)
                ETIWriteUInt8(BW, Side)
                ' SideLiquidityInd takes the slot that AggressorIndicator used up to layout 40;
                ' AggressorIndicator is no longer written.
                ETIWriteUInt8(BW, SideLiquidityInd)
                ETIWriteUInt8(BW, TradingCapacity)
                ETIWriteString(BW, Account, 2)
                ETIWriteString(BW, RootPartyIDPositionAccount, 32)
                ETIWriteChar(BW, PositionEffect)
                ETIWriteString(BW, CustOrderHandlingInst, 1)
                ETIWriteString(BW, FreeText1, 12)
                ETIWriteString(BW, FreeText2, 12)
                ETIWriteString(BW, FreeText3, 12)
                ETIWriteChar(BW, OrderCategory)
                ETIWriteUInt8(BW, OrdType)
                ETIWriteUInt8(BW, RelatedProductComplex)
                ETIWriteUInt8(BW, OrderSide)
                ETIWriteString(BW, RootPartyClearingOrganization, 4)
                ETIWriteString(BW, RootPartyExecutingFirm, 5)
                ETIWriteString(BW, RootPartyExecutingTrader, 6)
                ETIWriteString(BW, RootPartyClearingFirm, 5)
                ETIWritePad(BW, 3)
            ' Layout 70 pairs each quantity with its price, moves LeavesQty and CumQty (LeavesQty
            ' first) to after ClOrdID, adds three ULong IDs and four flag bytes, appends
            ' RegulatoryTradeID, and pads with 7.
            Case 70, 71
                'RBCHeader
                WriteRBCHeader(BW)

                ETIWriteInt64(BW, SecurityID)
                ETIWriteInt64(BW, RelatedSecurityID)
                ETIWritePriceType(BW, Price)
                ETIWritePriceType(BW, LastPx)
                ' From layout 70 on, LastQty is written directly after LastPx, instead of after
                ' RelatedSymbol as in earlier layouts.
                ETIWriteQty(BW, LastQty)
                ETIWritePriceType(BW, SideLastPx)
                ETIWriteQty(BW, SideLastQty)
                ETIWritePriceType(BW, ClearingTradePrice)
                ETIWriteQty(BW, ClearingTradeQty)
                ETIWriteUTCTimestamp(BW, TransactTime)
                ETIWriteUInt64(BW, OrderID)
                ETIWriteUInt64(BW, ClOrdID)
                ' LeavesQty now precedes CumQty, the reverse of layouts 1 through 61.
                ETIWriteQty(BW, LeavesQty)
                ETIWriteQty(BW, CumQty)
                ' The three ULong IDs are new in layout 70 and follow CumQty directly.
                ETIWriteUInt64(BW, RootPartyIDClientID)
                ETIWriteUInt64(BW, ExecutingTrader)
                ETIWriteUInt64(BW, RootPartyIDInvestmentDecisionMaker)
                ETIWriteUInt32(BW, TradeID)
                ETIWriteUInt32(BW, OrigTradeID)
                ETIWriteUInt32(BW, RootPartyIDExecutingUnit)
                ETIWriteUInt32(BW, RootPartyIDSessionID)
                ETIWriteUInt32(BW, RootPartyIDExecutingTrader)
                ETIWriteUInt32(BW, RootPartyIDClearingUnit)
                ETIWriteInt32(BW, MarketSegmentID)
                ETIWriteInt32(BW, RelatedSymbol)
                ETIWriteUInt32(BW, SideTradeID)
                ETIWriteLocalMktDate(BW, MatchDate)
                ETIWriteUInt32(BW, TrdMatchID)
                ETIWriteUInt32(BW, StrategyLinkID)
                ETIWriteInt32(BW, TotNumTradeReports)
                ETIWriteUInt8(BW, MultiLegReportingType)
                ETIWriteUInt8(BW, TradeReportType)
                ETIWriteUInt8(BW, TransferReason)
                ETIWriteString(BW, RootPartyIDBeneficiary, 9)
                ETIWriteString(BW, RootPartyIDTakeUpTradingFirm, 5)
                ETIWriteString(BW, RootPartyIDOrderOriginationFirm, 7)
                ETIWriteUInt8(BW, MatchType)
                ETIWriteUInt8(BW, MatchSubType)
                ETIWriteUInt8(BW, Side)
                ETIWriteUInt8(BW, SideLiquidityInd)
                ETIWriteUInt8(BW, TradingCapacity)
                ' The four flag bytes are new in layout 70 and follow TradingCapacity in this
                ' order.
                ETIWriteUInt8(BW, OrderAttributeLiquidityProvision)
                ETIWriteUInt8(BW, OrderAttributeRiskReduction)
                ETIWriteUInt8(BW, ExecutingTraderQualifier)
                ETIWriteUInt8(BW, RootPartyIDInvestmentDecisionMakerQualifier)
                ETIWriteString(BW, Account, 2)
                ETIWriteString(BW, RootPartyIDPositionAccount, 32)
                ETIWriteChar(BW, PositionEffect)
                ETIWriteString(BW, CustOrderHandlingInst, 1)
                ETIWriteString(BW, FreeText1, 12)
                ETIWriteString(BW, FreeText2, 12)
                ETIWriteString(BW, FreeText3, 12)
                ETIWriteChar(BW, OrderCategory)
                ETIWriteUInt8(BW, OrdType)
                ETIWriteUInt8(BW, RelatedProductComplex)
                ETIWriteUInt8(BW, OrderSide)
                ETIWriteString(BW, RootPartyClearingOrganization, 4)
                ETIWriteString(BW, RootPartyExecutingFirm, 5)
                ETIWriteString(BW, RootPartyExecutingTrader, 6)
                ETIWriteString(BW, RootPartyClearingFirm, 5)
                ' RegulatoryTradeID, width 52, follows the four root party strings from layout 70
                ' onward.
                ETIWriteString(BW, RegulatoryTradeID, 52)
                ' Layout 70 and 71 end with 7 pad units.
                ETIWritePad(BW, 7)
            ' Adds OrderOrigination after TradingCapacity and RootPartyIDExecutionVenue after
            ' RegulatoryTradeID. Version 100 is written here and not with 101, so it carries no
            ' UnderlyingPx or SecuritySubType.
            Case 80, 81, 90, 91, 100
                'RBCHeader
                WriteRBCHeader(BW)

                ETIWriteInt64(BW, SecurityID)
                ETIWriteInt64(BW, RelatedSecurityID)
                ETIWritePriceType(BW, Price)
                ETIWritePriceType(BW, LastPx)
                ETIWriteQty(BW, LastQty)
                ETIWritePriceType(BW, SideLastPx)
                ETIWriteQty(BW, SideLastQty)
                ETIWritePriceType(BW, ClearingTradePrice)
                ETIWriteQty(BW, ClearingTradeQty)
                ETIWriteUTCTimestamp(BW, TransactTime)
                ETIWriteUInt64(BW, OrderID)
                ETIWriteUInt64(BW, ClOrdID)
                ETIWriteQty(BW, LeavesQty)
                ETIWriteQty(BW, CumQty)
                ETIWriteUInt64(BW, RootPartyIDClientID)
                ETIWriteUInt64(BW, ExecutingTrader)
                ETIWriteUInt64(BW, RootPartyIDInvestmentDecisionMaker)
                ETIWriteUInt32(BW, TradeID)
                ETIWriteUInt32(BW, OrigTradeID)
                ETIWriteUInt32(BW, RootPartyIDExecutingUnit)
                ETIWriteUInt32(BW, RootPartyIDSessionID)
                ETIWriteUInt32(BW, RootPartyIDExecutingTrader)
                ETIWriteUInt32(BW, RootPartyIDClearingUnit)
                ETIWriteInt32(BW, MarketSegmentID)
                ETIWriteInt32(BW, RelatedSymbol)
                ETIWriteUInt32(BW, SideTradeID)
                ETIWriteLocalMktDate(BW, MatchDate)
                ETIWriteUInt32(BW, TrdMatchID)
                ETIWriteUInt32(BW, StrategyLinkID)
                ETIWriteInt32(BW, TotNumTradeReports)
                ETIWriteUInt8(BW, MultiLegReportingType)
                ETIWriteUInt8(BW, TradeReportType)
                ETIWriteUInt8(BW, TransferReason)
                ETIWriteString(BW, RootPartyIDBeneficiary, 9)
                ETIWriteString(BW, RootPartyIDTakeUpTradingFirm, 5)
                ETIWriteString(BW, RootPartyIDOrderOriginationFirm, 7)
                ETIWriteUInt8(BW, MatchType)
                ETIWriteUInt8(BW, MatchSubType)
                ETIWriteUInt8(BW, Side)
                ETIWriteUInt8(BW, SideLiquidityInd)
                ETIWriteUInt8(BW, TradingCapacity)
                ' OrderOrigination enters from layout 80, placed before the four order attribute
                ' flags.
                ETIWriteUInt8(BW, OrderOrigination)
                ETIWriteUInt8(BW, OrderAttributeLiquidityProvision)
                ETIWriteUInt8(BW, OrderAttributeRiskReduction)
                ETIWriteUInt8(BW, ExecutingTraderQualifier)
                ETIWriteUInt8(BW, RootPartyIDInvestmentDecisionMakerQualifier)
                ETIWriteString(BW, Account, 2)
                ETIWriteString(BW, RootPartyIDPositionAccount, 32)
                ETIWriteChar(BW, PositionEffect)
                ETIWriteString(BW, CustOrderHandlingInst, 1)
                ETIWriteString(BW, FreeText1, 12)
                ETIWriteString(BW, FreeText2, 12)
                ETIWriteString(BW, FreeText3, 12)
                ETIWriteChar(BW, OrderCategory)
                ETIWriteUInt8(BW, OrdType)
                ETIWriteUInt8(BW, RelatedProductComplex)
                ETIWriteUInt8(BW, OrderSide)
                ETIWriteString(BW, RootPartyClearingOrganization, 4)
                ETIWriteString(BW, RootPartyExecutingFirm, 5)
                ETIWriteString(BW, RootPartyExecutingTrader, 6)
                ETIWriteString(BW, RootPartyClearingFirm, 5)
                ETIWriteString(BW, RegulatoryTradeID, 52)
                ' RootPartyIDExecutionVenue, width 4, enters from layout 80, after
                ' RegulatoryTradeID.
                ETIWriteString(BW, RootPartyIDExecutionVenue, 4)
                ' The pad shrinks from 7 to 2. The 5 removed units match the one OrderOrigination
                ' byte plus the 4-wide venue added in this layout.
                ETIWritePad(BW, 2)
            ' Layout 101 equals layout 80 plus UnderlyingPx after
            ' RootPartyIDInvestmentDecisionMaker and SecuritySubType after TotNumTradeReports,
            ' with the pad raised from 2 to 6.
            Case 101, 110, 111
                'RBCHeader
                WriteRBCHeader(BW)

                ETIWriteInt64(BW, SecurityID)
                ETIWriteInt64(BW, RelatedSecurityID)
                ETIWritePriceType(BW, Price)
                ETIWritePriceType(BW, LastPx)
                ETIWriteQty(BW, LastQty)
                ETIWritePriceType(BW, SideLastPx)
                ETIWriteQty(BW, SideLastQty)
                ETIWritePriceType(BW, ClearingTradePrice)
                ETIWriteQty(BW, ClearingTradeQty)
                ETIWriteUTCTimestamp(BW, TransactTime)
                ETIWriteUInt64(BW, OrderID)
                ETIWriteUInt64(BW, ClOrdID)
                ETIWriteQty(BW, LeavesQty)
                ETIWriteQty(BW, CumQty)
                ETIWriteUInt64(BW, RootPartyIDClientID)
                ETIWriteUInt64(BW, ExecutingTrader)
                ETIWriteUInt64(BW, RootPartyIDInvestmentDecisionMaker)
                ' UnderlyingPx enters from layout 101 here, before the UInt32 trade IDs.
                ETIWritePriceType(BW, UnderlyingPx)
                ETIWriteUInt32(BW, TradeID)
                ETIWriteUInt32(BW, OrigTradeID)
                ETIWriteUInt32(BW, RootPartyIDExecutingUnit)
                ETIWriteUInt32(BW, RootPartyIDSessionID)
                ETIWriteUInt32(BW, RootPartyIDExecutingTrader)
                ETIWriteUInt32(BW, RootPartyIDClearingUnit)
                ETIWriteInt32(BW, MarketSegmentID)
                ETIWriteInt32(BW, RelatedSymbol)
                ETIWriteUInt32(BW, SideTradeID)
                ETIWriteLocalMktDate(BW, MatchDate)
                ETIWriteUInt32(BW, TrdMatchID)
                ETIWriteUInt32(BW, StrategyLinkID)
                ETIWriteInt32(BW, TotNumTradeReports)
                ' SecuritySubType enters from layout 101, between TotNumTradeReports and
                ' MultiLegReportingType.
                ETIWriteInt32(BW, SecuritySubType)
                ETIWriteUInt8(BW, MultiLegReportingType)
                ETIWriteUInt8(BW, TradeReportType)
                ETIWriteUInt8(BW, TransferReason)
                ETIWriteString(BW, RootPartyIDBeneficiary, 9)
                ETIWriteString(BW, RootPartyIDTakeUpTradingFirm, 5)
                ETIWriteString(BW, RootPartyIDOrderOriginationFirm, 7)
                ETIWriteUInt8(BW, MatchType)
                ETIWriteUInt8(BW, MatchSubType)
                ETIWriteUInt8(BW, Side)
                ETIWriteUInt8(BW, SideLiquidityInd)
                ETIWriteUInt8(BW, TradingCapacity)
                ETIWriteUInt8(BW, OrderOrigination)
                ETIWriteUInt8(BW, OrderAttributeLiquidityProvision)
                ETIWriteUInt8(BW, OrderAttributeRiskReduction)
                ETIWriteUInt8(BW, ExecutingTraderQualifier)
                ETIWriteUInt8(BW, RootPartyIDInvestmentDecisionMakerQualifier)
                ETIWriteString(BW, Account, 2)
                ETIWriteString(BW, RootPartyIDPositionAccount, 32)
                ETIWriteChar(BW, PositionEffect)
                ETIWriteString(BW, CustOrderHandlingInst, 1)
                ETIWriteString(BW, FreeText1, 12)
                ETIWriteString(BW, FreeText2, 12)
                ETIWriteString(BW, FreeText3, 12)
                ETIWriteChar(BW, OrderCategory)
                ETIWriteUInt8(BW, OrdType)
                ETIWriteUInt8(BW, RelatedProductComplex)
                ETIWriteUInt8(BW, OrderSide)
                ETIWriteString(BW, RootPartyClearingOrganization, 4)
                ETIWriteString(BW, RootPartyExecutingFirm, 5)
                ETIWriteString(BW, RootPartyExecutingTrader, 6)
                ETIWriteString(BW, RootPartyClearingFirm, 5)
                ETIWriteString(BW, RegulatoryTradeID, 52)
                ETIWriteString(BW, RootPartyIDExecutionVenue, 4)
                ' Layouts 101, 110 and 111 end with 6 pad units.
                ETIWritePad(BW, 6)
            ' Layout 120 equals layout 101 plus MassOrderReportID after OrigTradeID and
            ' FeeIdntCode after RootPartyIDExecutionVenue, with the pad cut from 6 to 3.
            Case 120, 121, 130, 131, 140
                'RBCHeader
                WriteRBCHeader(BW)

                ETIWriteInt64(BW, SecurityID)
                ETIWriteInt64(BW, RelatedSecurityID)
                ETIWritePriceType(BW, Price)
                ETIWritePriceType(BW, LastPx)
                ETIWriteQty(BW, LastQty)
                ETIWritePriceType(BW, SideLastPx)
                ETIWriteQty(BW, SideLastQty)
                ETIWritePriceType(BW, ClearingTradePrice)
                ETIWriteQty(BW, ClearingTradeQty)
                ETIWriteUTCTimestamp(BW, TransactTime)
                ETIWriteUInt64(BW, OrderID)
                ETIWriteUInt64(BW, ClOrdID)
                ETIWriteQty(BW, LeavesQty)
                ETIWriteQty(BW, CumQty)
                ETIWriteUInt64(BW, RootPartyIDClientID)
                ETIWriteUInt64(BW, ExecutingTrader)
                ETIWriteUInt64(BW, RootPartyIDInvestmentDecisionMaker)
                ETIWritePriceType(BW, UnderlyingPx)
                ETIWriteUInt32(BW, TradeID)
                ETIWriteUInt32(BW, OrigTradeID)
                ' MassOrderReportID is written only in this layout group, between OrigTradeID and
                ' RootPartyIDExecutingUnit.
                ETIWriteUInt32(BW, MassOrderReportID)
                ETIWriteUInt32(BW, RootPartyIDExecutingUnit)
                ETIWriteUInt32(BW, RootPartyIDSessionID)
                ETIWriteUInt32(BW, RootPartyIDExecutingTrader)
                ETIWriteUInt32(BW, RootPartyIDClearingUnit)
                ETIWriteInt32(BW, MarketSegmentID)
                ETIWriteInt32(BW, RelatedSymbol)
                ETIWriteUInt32(BW, SideTradeID)
                ETIWriteLocalMktDate(BW, MatchDate)
                ETIWriteUInt32(BW, TrdMatchID)
                ETIWriteUInt32(BW, StrategyLinkID)
                ETIWriteInt32(BW, TotNumTradeReports)
                ETIWriteInt32(BW, SecuritySubType)
                ETIWriteUInt8(BW, MultiLegReportingType)
                ETIWriteUInt8(BW, TradeReportType)
                ETIWriteUInt8(BW, TransferReason)
                ETIWriteString(BW, RootPartyIDBeneficiary, 9)
                ETIWriteString(BW, RootPartyIDTakeUpTradingFirm, 5)
                ETIWriteString(BW, RootPartyIDOrderOriginationFirm, 7)
                ETIWriteUInt8(BW, MatchType)
                ETIWriteUInt8(BW, MatchSubType)
                ETIWriteUInt8(BW, Side)
                ETIWriteUInt8(BW, SideLiquidityInd)
                ETIWriteUInt8(BW, TradingCapacity)
                ETIWriteUInt8(BW, OrderOrigination)
                ETIWriteUInt8(BW, OrderAttributeLiquidityProvision)
                ETIWriteUInt8(BW, OrderAttributeRiskReduction)
                ETIWriteUInt8(BW, ExecutingTraderQualifier)
                ETIWriteUInt8(BW, RootPartyIDInvestmentDecisionMakerQualifier)
                ETIWriteString(BW, Account, 2)
                ETIWriteString(BW, RootPartyIDPositionAccount, 32)
                ETIWriteChar(BW, PositionEffect)
                ETIWriteString(BW, CustOrderHandlingInst, 1)
                ETIWriteString(BW, FreeText1, 12)
                ETIWriteString(BW, FreeText2, 12)
                ETIWriteString(BW, FreeText3, 12)
                ETIWriteChar(BW, OrderCategory)
                ETIWriteUInt8(BW, OrdType)
                ETIWriteUInt8(BW, RelatedProductComplex)
                ETIWriteUInt8(BW, OrderSide)
                ETIWriteString(BW, RootPartyClearingOrganization, 4)
                ETIWriteString(BW, RootPartyExecutingFirm, 5)
                ETIWriteString(BW, RootPartyExecutingTrader, 6)
                ETIWriteString(BW, RootPartyClearingFirm, 5)
                ETIWriteString(BW, RegulatoryTradeID, 52)
                ETIWriteString(BW, RootPartyIDExecutionVenue, 4)
                ' FeeIdntCode, width 15, is the last data field in this layout.
                ETIWriteString(BW, FeeIdntCode, 15)
                ' Layouts 120 through 140 end with 3 pad units.
                ETIWritePad(BW, 3)
        End Select

        ' ToArray returns every byte written, whatever the stream position; for a version with no
        ' Case it is a zero-length array.
        Return resultStream.ToArray
    End Function

    ''' <summary>
    ''' Reads pbData into the fields using the layout chosen by MessageVersion. It must mirror
    ''' BuildMessageBytes. Fields outside the chosen layout are not assigned, and nothing checks
    ''' whether bytes remain after the pad.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' The stream starts at position 0, so the header must be the first thing in pbData.
        Dim resultStream As New MemoryStream(pbData)
        ' The reader's UTF8 encoding applies to characters and strings that it decodes through its
        ' own Read overloads.
        Dim BR As New BinaryReader(resultStream, Encoding.UTF8)

        ' A version listed in no Case reads nothing, not even the header, and leaves every field
        ' as it was.
        Select Case MessageVersion
            ' Reads layout 1 in the same order BuildMessageBytes Case 1 writes it.
            Case 1
                ReadRBCHeader(BR)

                ' From here each assignment consumes the next field in sequence, so the order of
                ' these lines is the wire order.
                SecurityID = ETIReadInt64(BR)
                RelatedSecurityID = ETIReadInt64(BR)
                Price = ETIReadPriceType(BR)
                LastPx = ETIReadPriceType(BR)
                SideLastPx = ETIReadPriceType(BR)
                TransactTime = ETIReadUTCTimestamp(BR)
                OrderID = ETIReadUInt64(BR)
                ClOrdID = ETIReadUInt64(BR)
                TradeID = ETIReadUInt32(BR)
                OrigTradeID = ETIReadUInt32(BR)
                RootPartyIDExecutingUnit = ETIReadUInt32(BR)
                RootPartyIDSessionID = ETIReadUInt32(BR)
                RootPartyIDExecutingTrader = ETIReadUInt32(BR)
                RootPartyIDClearingUnit = ETIReadUInt32(BR)
                CumQty = ETIReadQty(BR)
                LeavesQty = ETIReadQty(BR)
                MarketSegmentID = ETIReadInt32(BR)
                RelatedSymbol = ETIReadInt32(BR)
                LastQty = ETIReadQty(BR)
                SideLastQty = ETIReadQty(BR)
                SideTradeID = ETIReadUInt32(BR)
                MatchDate = ETIReadLocalMktDate(BR)
                TrdMatchID = ETIReadUInt32(BR)
                StrategyLinkID = ETIReadUInt32(BR)
                TotNumTradeReports = ETIReadInt32(BR)
                MultiLegReportingType = ETIReadUInt8(BR)
                TradeReportType = ETIReadUInt8(BR)
                TransferReason = ETIReadUInt8(BR)
                RootPartyIDBeneficiary = ETIReadString(BR, 9)
                RootPartyIDTakeUpTradingFirm = ETIReadString(BR, 5)
                ' Width 3 matches the layout 1 writer; later layouts read this field with width 7.
                RootPartyIDOrderOriginationFirm = ETIReadString(BR, 3)
                ' AggressorSide is assigned only when parsing layout 1.
                AggressorSide = ETIReadUInt8(BR)
                MatchType = ETIReadUInt8(BR)
                MatchSubType = ETIReadUInt8(BR)
                Side = ETIReadUInt8(BR)
                AggressorIndicator = ETIReadUInt8(BR)
                TradingCapacity = ETIReadUInt8(BR)
                Account = ETIReadString(BR, 2)
                ' PositionEffect is read through the Char reader, directly after Account in layout
                ' 1.
                PositionEffect = ETIReadChar(BR)
                FreeText1 = ETIReadString(BR, 12)
                FreeText2 = ETIReadString(BR, 12)
                FreeText3 = ETIReadString(BR, 12)
                OrderCategory = ETIReadChar(BR)
                OrdType = ETIReadUInt8(BR)
                RelatedProductComplex = ETIReadUInt8(BR)
                OrderSide = ETIReadUInt8(BR)
                RootPartyClearingOrganization = ETIReadString(BR, 4)
                RootPartyExecutingFirm = ETIReadString(BR, 5)
                RootPartyExecutingTrader = ETIReadString(BR, 6)
                RootPartyClearingFirm = ETIReadString(BR, 5)
                ' Consumes the 3 trailing pad units; no field receives them.
                ETIReadPad(BR, 3)
            ' Mirrors the build Case for 2, 25 and 30: the clearing price and quantity are
            ' present, AggressorSide is absent, and CustOrderHandlingInst is present.
            Case 2, 25, 30
                ReadRBCHeader(BR)

                SecurityID = ETIReadInt64(BR)
                RelatedSecurityID = ETIReadInt64(BR)
                Price = ETIReadPriceType(BR)
                LastPx = ETIReadPriceType(BR)
                SideLastPx = ETIReadPriceType(BR)
                ' ClearingTradePrice is read right after SideLastPx, ahead of TransactTime.
                ClearingTradePrice = ETIReadPriceType(BR)
                TransactTime = ETIReadUTCTimestamp(BR)
                OrderID = ETIReadUInt64(BR)
                ClOrdID = ETIReadUInt64(BR)
                TradeID = ETIReadUInt32(BR)
                OrigTradeID = ETIReadUInt32(BR)
                RootPartyIDExecutingUnit = ETIReadUInt32(BR)
                RootPartyIDSessionID = ETIReadUInt32(BR)
                RootPartyIDExecutingTrader = ETIReadUInt32(BR)
                RootPartyIDClearingUnit = ETIReadUInt32(BR)
                CumQty = ETIReadQty(BR)
                LeavesQty = ETIReadQty(BR)
                MarketSegmentID = ETIReadInt32(BR)
                RelatedSymbol = ETIReadInt32(BR)
                LastQty = ETIReadQty(BR)
                SideLastQty = ETIReadQty(BR)
                ClearingTradeQty = ETIReadQty(BR)
                SideTradeID = ETIReadUInt32(BR)
                MatchDate = ETIReadLocalMktDate(BR)
                TrdMatchID = ETIReadUInt32(BR)
                StrategyLinkID = ETIReadUInt32(BR)
                TotNumTradeReports = ETIReadInt32(BR)
                MultiLegReportingType = ETIReadUInt8(BR)
                TradeReportType = ETIReadUInt8(BR)
                TransferReason = ETIReadUInt8(BR)
                RootPartyIDBeneficiary = ETIReadString(BR, 9)
                RootPartyIDTakeUpTradingFirm = ETIReadString(BR, 5)
                ' Width 7 from layout 2 onward, matching the writer.
                RootPartyIDOrderOriginationFirm = ETIReadString(BR, 7)
                MatchType = ETIReadUInt8(BR)
                MatchSubType = ETIReadUInt8(BR)
                Side = ETIReadUInt8(BR)
                AggressorIndicator = ETIReadUInt8(BR)
                TradingCapacity = ETIReadUInt8(BR)
                Account = ETIReadString(BR, 2)
                PositionEffect = ETIReadChar(BR)
                ' A width-1 String read, matching the writer, not a Char read.
                CustOrderHandlingInst = ETIReadString(BR, 1)
                FreeText1 = ETIReadString(BR, 12)
                FreeText2 = ETIReadString(BR, 12)
                FreeText3 = ETIReadString(BR, 12)
                OrderCategory = ETIReadChar(BR)
                OrdType = ETIReadUInt8(BR)
                RelatedProductComplex = ETIReadUInt8(BR)
                OrderSide = ETIReadUInt8(BR)
                RootPartyClearingOrganization = ETIReadString(BR, 4)
                RootPartyExecutingFirm = ETIReadString(BR, 5)
                RootPartyExecutingTrader = ETIReadString(BR, 6)
                RootPartyClearingFirm = ETIReadString(BR, 5)
                ETIReadPad(BR, 3)
            ' Mirrors build layout 40, which adds the 32-wide position account after Account.
            Case 40
                ReadRBCHeader(BR)

                SecurityID = ETIReadInt64(BR)
                RelatedSecurityID = ETIReadInt64(BR)
                Price = ETIReadPriceType(BR)
                LastPx = ETIReadPriceType(BR)
                SideLastPx = ETIReadPriceType(BR)
                ClearingTradePrice = ETIReadPriceType(BR)
                TransactTime = ETIReadUTCTimestamp(BR)
                OrderID = ETIReadUInt64(BR)
                ClOrdID = ETIReadUInt64(BR)
                TradeID = ETIReadUInt32(BR)
                OrigTradeID = ETIReadUInt32(BR)
                RootPartyIDExecutingUnit = ETIReadUInt32(BR)
                RootPartyIDSessionID = ETIReadUInt32(BR)
                RootPartyIDExecutingTrader = ETIReadUInt32(BR)
                RootPartyIDClearingUnit = ETIReadUInt32(BR)
                CumQty = ETIReadQty(BR)
                LeavesQty = ETIReadQty(BR)
                MarketSegmentID = ETIReadInt32(BR)
                RelatedSymbol = ETIReadInt32(BR)
                LastQty = ETIReadQty(BR)
                SideLastQty = ETIReadQty(BR)
                ClearingTradeQty = ETIReadQty(BR)
                SideTradeID = ETIReadUInt32(BR)
                MatchDate = ETIReadLocalMktDate(BR)
                TrdMatchID = ETIReadUInt32(BR)
                StrategyLinkID = ETIReadUInt32(BR)
                TotNumTradeReports = ETIReadInt32(BR)
                MultiLegReportingType = ETIReadUInt8(BR)
                TradeReportType = ETIReadUInt8(BR)
                TransferReason = ETIReadUInt8(BR)
                RootPartyIDBeneficiary = ETIReadString(BR, 9)
                RootPartyIDTakeUpTradingFirm = ETIReadString(BR, 5)
                RootPartyIDOrderOriginationFirm = ETIReadString(BR, 7)
                MatchType = ETIReadUInt8(BR)
                MatchSubType = ETIReadUInt8(BR)
                Side = ETIReadUInt8(BR)
                AggressorIndicator = ETIReadUInt8(BR)
                TradingCapacity = ETIReadUInt8(BR)
                Account = ETIReadString(BR, 2)
                ' RootPartyIDPositionAccount is read only from layout 40 onward.
                RootPartyIDPositionAccount = ETIReadString(BR, 32)
                PositionEffect = ETIReadChar(BR)
                CustOrderHandlingInst = ETIReadString(BR, 1)
                FreeText1 = ETIReadString(BR, 12)
                FreeText2 = ETIReadString(BR, 12)
                FreeText3 = ETIReadString(BR, 12)
                OrderCategory = ETIReadChar(BR)
                OrdType = ETIReadUInt8(BR)
                RelatedProductComplex = ETIReadUInt8(BR)
                OrderSide = ETIReadUInt8(BR)
                RootPartyClearingOrganization = ETIReadString(BR, 4)
                RootPartyExecutingFirm = ETIReadString(BR, 5)
                RootPartyExecutingTrader = ETIReadString(BR, 6)
                RootPartyClearingFirm = ETIReadString(BR, 5)
                ETIReadPad(BR, 3)
            ' Mirrors build layouts 50, 60 and 61; the byte after Side goes to SideLiquidityInd.
            Case 50, 60, 61
                ReadRBCHeader(BR)

                SecurityID = ETIReadInt64(BR)
                RelatedSecurityID = ETIReadInt64(BR)
                Price = ETIReadPriceType(BR)
                LastPx = ETIReadPriceType(BR)
                SideLastPx = ETIReadPriceType(BR)
                ClearingTradePrice = ETIReadPriceType(BR)
                TransactTime = ETIReadUTCTimestamp(BR)
                OrderID = ETIReadUInt64(BR)
                ClOrdID = ETIReadUInt64(BR)
                TradeID = ETIReadUInt32(BR)
                OrigTradeID = ETIReadUInt32(BR)
                RootPartyIDExecutingUnit = ETIReadUInt32(BR)
                RootPartyIDSessionID = ETIReadUInt32(BR)
                RootPartyIDExecutingTrader = ETIReadUInt32(BR)
                RootPartyIDClearingUnit = ETIReadUInt32(BR)
                CumQty = ETIReadQty(BR)
                LeavesQty = ETIReadQty(BR)
                MarketSegmentID = ETIReadInt32(BR)
                RelatedSymbol = ETIReadInt32(BR)
                LastQty = ETIReadQty(BR)
                SideLastQty = ETIReadQty(BR)
                ClearingTradeQty = ETIReadQty(BR)
                SideTradeID = ETIReadUInt32(BR)
                MatchDate = ETIReadLocalMktDate(BR)
                TrdMatchID = ETIReadUInt32(BR)
                StrategyLinkID = ETIReadUInt32(BR)
                TotNumTradeReports = ETIReadInt32(BR)
                MultiLegReportingType = ETIReadUInt8(BR)
                TradeReportType = ETIReadUInt8(BR)
                TransferReason = ETIReadUInt8(BR)
                RootPartyIDBeneficiary = ETIReadString(BR, 9)
                RootPartyIDTakeUpTradingFirm = ETIReadString(BR, 5)
                RootPartyIDOrderOriginationFirm = ETIReadString(BR, 7)
                MatchType = ETIReadUInt8(BR)
                MatchSubType = ETIReadUInt8(BR)
                Side = ETIReadUInt8(BR)
                ' From layout 50 on, this byte fills SideLiquidityInd, and AggressorIndicator is
                ' left unassigned.
                SideLiquidityInd = ETIReadUInt8(BR)
                TradingCapacity = ETIReadUInt8(BR)
                Account = ETIReadString(BR, 2)
                RootPartyIDPositionAccount = ETIReadString(BR, 32)
                PositionEffect = ETIReadChar(BR)
                CustOrderHandlingInst = ETIReadString(BR, 1)
                FreeText1 = ETIReadString(BR, 12)
                FreeText2 = ETIReadString(BR, 12)
                FreeText3 = ETIReadString(BR, 12)
                OrderCategory = ETIReadChar(BR)
                OrdType = ETIReadUInt8(BR)
                RelatedProductComplex = ETIReadUInt8(BR)
                OrderSide = ETIReadUInt8(BR)
                RootPartyClearingOrganization = ETIReadString(BR, 4)
                RootPartyExecutingFirm = ETIReadString(BR, 5)
                RootPartyExecutingTrader = ETIReadString(BR, 6)
                RootPartyClearingFirm = ETIReadString(BR, 5)
                ETIReadPad(BR, 3)
            ' Mirrors build layouts 70 and 71, with quantities paired to prices, new ULong IDs,
            ' flags and RegulatoryTradeID.
            Case 70, 71
                ReadRBCHeader(BR)

                SecurityID = ETIReadInt64(BR)
                RelatedSecurityID = ETIReadInt64(BR)
                Price = ETIReadPriceType(BR)
                LastPx = ETIReadPriceType(BR)
                ' LastQty is read straight after LastPx in this and later layouts.
                LastQty = ETIReadQty(BR)
                SideLastPx = ETIReadPriceType(BR)
                SideLastQty = ETIReadQty(BR)
                ClearingTradePrice = ETIReadPriceType(BR)
                ClearingTradeQty = ETIReadQty(BR)
                TransactTime = ETIReadUTCTimestamp(BR)
                OrderID = ETIReadUInt64(BR)
                ClOrdID = ETIReadUInt64(BR)
                ' LeavesQty is read before CumQty here, the reverse of the earlier layouts.
                LeavesQty = ETIReadQty(BR)
                CumQty = ETIReadQty(BR)
                ' These three ULong IDs are read only from layout 70 onward.
                RootPartyIDClientID = ETIReadUInt64(BR)
                ExecutingTrader = ETIReadUInt64(BR)
                RootPartyIDInvestmentDecisionMaker = ETIReadUInt64(BR)
                TradeID = ETIReadUInt32(BR)
                OrigTradeID = ETIReadUInt32(BR)
                RootPartyIDExecutingUnit = ETIReadUInt32(BR)
                RootPartyIDSessionID = ETIReadUInt32(BR)
                RootPartyIDExecutingTrader = ETIReadUInt32(BR)
                RootPartyIDClearingUnit = ETIReadUInt32(BR)
                MarketSegmentID = ETIReadInt32(BR)
                RelatedSymbol = ETIReadInt32(BR)
                SideTradeID = ETIReadUInt32(BR)
                MatchDate = ETIReadLocalMktDate(BR)
                TrdMatchID = ETIReadUInt32(BR)
                StrategyLinkID = ETIReadUInt32(BR)
                TotNumTradeReports = ETIReadInt32(BR)
                MultiLegReportingType = ETIReadUInt8(BR)
                TradeReportType = ETIReadUInt8(BR)
                TransferReason = ETIReadUInt8(BR)
                RootPartyIDBeneficiary = ETIReadString(BR, 9)
                RootPartyIDTakeUpTradingFirm = ETIReadString(BR, 5)
                RootPartyIDOrderOriginationFirm = ETIReadString(BR, 7)
                MatchType = ETIReadUInt8(BR)
                MatchSubType = ETIReadUInt8(BR)
                Side = ETIReadUInt8(BR)
                SideLiquidityInd = ETIReadUInt8(BR)
                TradingCapacity = ETIReadUInt8(BR)
                ' The four order attribute flags follow TradingCapacity in layouts 70 and 71.
                OrderAttributeLiquidityProvision = ETIReadUInt8(BR)
                OrderAttributeRiskReduction = ETIReadUInt8(BR)
                ExecutingTraderQualifier = ETIReadUInt8(BR)
                RootPartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(BR)
                Account = ETIReadString(BR, 2)
                RootPartyIDPositionAccount = ETIReadString(BR, 32)
                PositionEffect = ETIReadChar(BR)
                CustOrderHandlingInst = ETIReadString(BR, 1)
                FreeText1 = ETIReadString(BR, 12)
                FreeText2 = ETIReadString(BR, 12)
                FreeText3 = ETIReadString(BR, 12)
                OrderCategory = ETIReadChar(BR)
                OrdType = ETIReadUInt8(BR)
                RelatedProductComplex = ETIReadUInt8(BR)
                OrderSide = ETIReadUInt8(BR)
                RootPartyClearingOrganization = ETIReadString(BR, 4)
                RootPartyExecutingFirm = ETIReadString(BR, 5)
                RootPartyExecutingTrader = ETIReadString(BR, 6)
                RootPartyClearingFirm = ETIReadString(BR, 5)
                ' RegulatoryTradeID is read with width 52, matching the writer.
                RegulatoryTradeID = ETIReadString(BR, 52)
                ' Consumes 7 pad units, ending layout 70 and 71.
                ETIReadPad(BR, 7)
            ' Mirrors build layouts 80 through 100, adding OrderOrigination and the execution
            ' venue.
            Case 80, 81, 90, 91, 100
                ReadRBCHeader(BR)

                SecurityID = ETIReadInt64(BR)
                RelatedSecurityID = ETIReadInt64(BR)
                Price = ETIReadPriceType(BR)
                LastPx = ETIReadPriceType(BR)
                LastQty = ETIReadQty(BR)
                SideLastPx = ETIReadPriceType(BR)
                SideLastQty = ETIReadQty(BR)
                ClearingTradePrice = ETIReadPriceType(BR)
                ClearingTradeQty = ETIReadQty(BR)
                TransactTime = ETIReadUTCTimestamp(BR)
                OrderID = ETIReadUInt64(BR)
                ClOrdID = ETIReadUInt64(BR)
                LeavesQty = ETIReadQty(BR)
                CumQty = ETIReadQty(BR)
                RootPartyIDClientID = ETIReadUInt64(BR)
                ExecutingTrader = ETIReadUInt64(BR)
                RootPartyIDInvestmentDecisionMaker = ETIReadUInt64(BR)
                TradeID = ETIReadUInt32(BR)
                OrigTradeID = ETIReadUInt32(BR)
                RootPartyIDExecutingUnit = ETIReadUInt32(BR)
                RootPartyIDSessionID = ETIReadUInt32(BR)
                RootPartyIDExecutingTrader = ETIReadUInt32(BR)
                RootPartyIDClearingUnit = ETIReadUInt32(BR)
                MarketSegmentID = ETIReadInt32(BR)
                RelatedSymbol = ETIReadInt32(BR)
                SideTradeID = ETIReadUInt32(BR)
                MatchDate = ETIReadLocalMktDate(BR)
                TrdMatchID = ETIReadUInt32(BR)
                StrategyLinkID = ETIReadUInt32(BR)
                TotNumTradeReports = ETIReadInt32(BR)
                MultiLegReportingType = ETIReadUInt8(BR)
                TradeReportType = ETIReadUInt8(BR)
                TransferReason = ETIReadUInt8(BR)
                RootPartyIDBeneficiary = ETIReadString(BR, 9)
                RootPartyIDTakeUpTradingFirm = ETIReadString(BR, 5)
                RootPartyIDOrderOriginationFirm = ETIReadString(BR, 7)
                MatchType = ETIReadUInt8(BR)
                MatchSubType = ETIReadUInt8(BR)
                Side = ETIReadUInt8(BR)
                SideLiquidityInd = ETIReadUInt8(BR)
                TradingCapacity = ETIReadUInt8(BR)
                ' OrderOrigination sits between TradingCapacity and the four order attribute flags
                ' from layout 80.
                OrderOrigination = ETIReadUInt8(BR)
                OrderAttributeLiquidityProvision = ETIReadUInt8(BR)
                OrderAttributeRiskReduction = ETIReadUInt8(BR)
                ExecutingTraderQualifier = ETIReadUInt8(BR)
                RootPartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(BR)
                Account = ETIReadString(BR, 2)
                RootPartyIDPositionAccount = ETIReadString(BR, 32)
                PositionEffect = ETIReadChar(BR)
                CustOrderHandlingInst = ETIReadString(BR, 1)
                FreeText1 = ETIReadString(BR, 12)
                FreeText2 = ETIReadString(BR, 12)
                FreeText3 = ETIReadString(BR, 12)
                OrderCategory = ETIReadChar(BR)
                OrdType = ETIReadUInt8(BR)
                RelatedProductComplex = ETIReadUInt8(BR)
                OrderSide = ETIReadUInt8(BR)
                RootPartyClearingOrganization = ETIReadString(BR, 4)
                RootPartyExecutingFirm = ETIReadString(BR, 5)
                RootPartyExecutingTrader = ETIReadString(BR, 6)
                RootPartyClearingFirm = ETIReadString(BR, 5)
                RegulatoryTradeID = ETIReadString(BR, 52)
                ' RootPartyIDExecutionVenue is read with width 4 after RegulatoryTradeID.
                RootPartyIDExecutionVenue = ETIReadString(BR, 4)
                ' Only 2 pad units remain in this layout.
                ETIReadPad(BR, 2)
            ' Mirrors build layouts 101, 110 and 111, adding UnderlyingPx and SecuritySubType.
            Case 101, 110, 111
                ReadRBCHeader(BR)

                SecurityID = ETIReadInt64(BR)
                RelatedSecurityID = ETIReadInt64(BR)
                Price = ETIReadPriceType(BR)
                LastPx = ETIReadPriceType(BR)
                LastQty = ETIReadQty(BR)
                SideLastPx = ETIReadPriceType(BR)
                SideLastQty = ETIReadQty(BR)
                ClearingTradePrice = ETIReadPriceType(BR)
                ClearingTradeQty = ETIReadQty(BR)
                TransactTime = ETIReadUTCTimestamp(BR)
                OrderID = ETIReadUInt64(BR)
                ClOrdID = ETIReadUInt64(BR)
                LeavesQty = ETIReadQty(BR)
                CumQty = ETIReadQty(BR)
                RootPartyIDClientID = ETIReadUInt64(BR)
                ExecutingTrader = ETIReadUInt64(BR)
                RootPartyIDInvestmentDecisionMaker = ETIReadUInt64(BR)
                ' UnderlyingPx is read after the three ULong IDs and before TradeID.
                UnderlyingPx = ETIReadPriceType(BR)
                TradeID = ETIReadUInt32(BR)
                OrigTradeID = ETIReadUInt32(BR)
                RootPartyIDExecutingUnit = ETIReadUInt32(BR)
                RootPartyIDSessionID = ETIReadUInt32(BR)
                RootPartyIDExecutingTrader = ETIReadUInt32(BR)
                RootPartyIDClearingUnit = ETIReadUInt32(BR)
                MarketSegmentID = ETIReadInt32(BR)
                RelatedSymbol = ETIReadInt32(BR)
                SideTradeID = ETIReadUInt32(BR)
                MatchDate = ETIReadLocalMktDate(BR)
                TrdMatchID = ETIReadUInt32(BR)
                StrategyLinkID = ETIReadUInt32(BR)
                TotNumTradeReports = ETIReadInt32(BR)
                ' SecuritySubType is read directly after TotNumTradeReports.
                SecuritySubType = ETIReadInt32(BR)
                MultiLegReportingType = ETIReadUInt8(BR)
                TradeReportType = ETIReadUInt8(BR)
                TransferReason = ETIReadUInt8(BR)
                RootPartyIDBeneficiary = ETIReadString(BR, 9)
                RootPartyIDTakeUpTradingFirm = ETIReadString(BR, 5)
                RootPartyIDOrderOriginationFirm = ETIReadString(BR, 7)
                MatchType = ETIReadUInt8(BR)
                MatchSubType = ETIReadUInt8(BR)
                Side = ETIReadUInt8(BR)
                SideLiquidityInd = ETIReadUInt8(BR)
                TradingCapacity = ETIReadUInt8(BR)
                OrderOrigination = ETIReadUInt8(BR)
                OrderAttributeLiquidityProvision = ETIReadUInt8(BR)
                OrderAttributeRiskReduction = ETIReadUInt8(BR)
                ExecutingTraderQualifier = ETIReadUInt8(BR)
                RootPartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(BR)
                Account = ETIReadString(BR, 2)
                RootPartyIDPositionAccount = ETIReadString(BR, 32)
                PositionEffect = ETIReadChar(BR)
                CustOrderHandlingInst = ETIReadString(BR, 1)
                FreeText1 = ETIReadString(BR, 12)
                FreeText2 = ETIReadString(BR, 12)
                FreeText3 = ETIReadString(BR, 12)
                OrderCategory = ETIReadChar(BR)
                OrdType = ETIReadUInt8(BR)
                RelatedProductComplex = ETIReadUInt8(BR)
                OrderSide = ETIReadUInt8(BR)
                RootPartyClearingOrganization = ETIReadString(BR, 4)
                RootPartyExecutingFirm = ETIReadString(BR, 5)
                RootPartyExecutingTrader = ETIReadString(BR, 6)
                RootPartyClearingFirm = ETIReadString(BR, 5)
                RegulatoryTradeID = ETIReadString(BR, 52)
                RootPartyIDExecutionVenue = ETIReadString(BR, 4)
                ' Consumes 6 pad units, ending these layouts.
                ETIReadPad(BR, 6)
            ' Mirrors build layouts 120 through 140, adding MassOrderReportID and FeeIdntCode.
            Case 120, 121, 130, 131, 140
                ReadRBCHeader(BR)

                SecurityID = ETIReadInt64(BR)
                RelatedSecurityID = ETIReadInt64(BR)
                Price = ETIReadPriceType(BR)
                LastPx = ETIReadPriceType(BR)
                LastQty = ETIReadQty(BR)
                SideLastPx = ETIReadPriceType(BR)
                SideLastQty = ETIReadQty(BR)
                ClearingTradePrice = ETIReadPriceType(BR)
                ClearingTradeQty = ETIReadQty(BR)
                TransactTime = ETIReadUTCTimestamp(BR)
                OrderID = ETIReadUInt64(BR)
                ClOrdID = ETIReadUInt64(BR)
                LeavesQty = ETIReadQty(BR)
                CumQty = ETIReadQty(BR)
                RootPartyIDClientID = ETIReadUInt64(BR)
                ExecutingTrader = ETIReadUInt64(BR)
                RootPartyIDInvestmentDecisionMaker = ETIReadUInt64(BR)
                UnderlyingPx = ETIReadPriceType(BR)
                TradeID = ETIReadUInt32(BR)
                OrigTradeID = ETIReadUInt32(BR)
                ' MassOrderReportID is read only in this layout group.
                MassOrderReportID = ETIReadUInt32(BR)
                RootPartyIDExecutingUnit = ETIReadUInt32(BR)
                RootPartyIDSessionID = ETIReadUInt32(BR)
                RootPartyIDExecutingTrader = ETIReadUInt32(BR)
                RootPartyIDClearingUnit = ETIReadUInt32(BR)
                MarketSegmentID = ETIReadInt32(BR)
                RelatedSymbol = ETIReadInt32(BR)
                SideTradeID = ETIReadUInt32(BR)
                MatchDate = ETIReadLocalMktDate(BR)
                TrdMatchID = ETIReadUInt32(BR)
                StrategyLinkID = ETIReadUInt32(BR)
                TotNumTradeReports = ETIReadInt32(BR)
                SecuritySubType = ETIReadInt32(BR)
                MultiLegReportingType = ETIReadUInt8(BR)
                TradeReportType = ETIReadUInt8(BR)
                TransferReason = ETIReadUInt8(BR)
                RootPartyIDBeneficiary = ETIReadString(BR, 9)
                RootPartyIDTakeUpTradingFirm = ETIReadString(BR, 5)
                RootPartyIDOrderOriginationFirm = ETIReadString(BR, 7)
                MatchType = ETIReadUInt8(BR)
                MatchSubType = ETIReadUInt8(BR)
                Side = ETIReadUInt8(BR)
                SideLiquidityInd = ETIReadUInt8(BR)
                TradingCapacity = ETIReadUInt8(BR)
                OrderOrigination = ETIReadUInt8(BR)
                OrderAttributeLiquidityProvision = ETIReadUInt8(BR)
                OrderAttributeRiskReduction = ETIReadUInt8(BR)
                ExecutingTraderQualifier = ETIReadUInt8(BR)
                RootPartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(BR)
                Account = ETIReadString(BR, 2)
                RootPartyIDPositionAccount = ETIReadString(BR, 32)
                PositionEffect = ETIReadChar(BR)
                CustOrderHandlingInst = ETIReadString(BR, 1)
                FreeText1 = ETIReadString(BR, 12)
                FreeText2 = ETIReadString(BR, 12)
                FreeText3 = ETIReadString(BR, 12)
                OrderCategory = ETIReadChar(BR)
                OrdType = ETIReadUInt8(BR)
                RelatedProductComplex = ETIReadUInt8(BR)
                OrderSide = ETIReadUInt8(BR)
                RootPartyClearingOrganization = ETIReadString(BR, 4)
                RootPartyExecutingFirm = ETIReadString(BR, 5)
                RootPartyExecutingTrader = ETIReadString(BR, 6)
                RootPartyClearingFirm = ETIReadString(BR, 5)
                RegulatoryTradeID = ETIReadString(BR, 52)
                RootPartyIDExecutionVenue = ETIReadString(BR, 4)
                ' FeeIdntCode, width 15, is read last before the pad.
                FeeIdntCode = ETIReadString(BR, 15)
                ' Consumes the final 3 pad units.
                ETIReadPad(BR, 3)
        End Select
    End Sub

    ''' <summary>
    ''' Builds an XML trace with one attribute per field. It ignores MessageVersion, so a field that
    ''' the current layout does not carry still gets an attribute holding whatever value the field
    ''' has.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        ' A fresh document is created on each call, so each trace is independent of earlier ones.
        Dim XMLSerializer As New XmlDocument
        ' The root element is named after the MessageType value's ToString text and has no
        ' namespace.
        Dim root_node As XmlNode = XMLSerializer.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        ' The root node must be attached to the document before attributes are added to it.
        XMLSerializer.AppendChild(root_node)

        'RBCHeader
        TraceRBCHeader(root_node)

        ' Attribute order here differs from every wire layout, so the XML cannot be used to infer
        ' byte positions.
        XMLUtil.SaveAttribute(root_node, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(root_node, "RelatedSecurityID", RelatedSecurityID)
        XMLUtil.SaveAttribute(root_node, "Price", Price)
        XMLUtil.SaveAttribute(root_node, "LastPx", LastPx)
        XMLUtil.SaveAttribute(root_node, "SideLastPx", SideLastPx)
        ' ClearingTradePrice is listed with the prices even though layout 1 never carries it.
        XMLUtil.SaveAttribute(root_node, "ClearingTradePrice", ClearingTradePrice)
        XMLUtil.SaveAttribute(root_node, "TransactTime", TransactTime)
        XMLUtil.SaveAttribute(root_node, "OrderID", OrderID)
        XMLUtil.SaveAttribute(root_node, "ClOrdID", ClOrdID)
        XMLUtil.SaveAttribute(root_node, "TradeID", TradeID)
        ' UnderlyingPx is emitted right after TradeID here, unlike its wire position before
        ' TradeID.
        XMLUtil.SaveAttribute(root_node, "UnderlyingPx", UnderlyingPx)
        XMLUtil.SaveAttribute(root_node, "OrigTradeID", OrigTradeID)
        ' MassOrderReportID is emitted for every version, although only layouts 120 through 140
        ' carry it.
        XMLUtil.SaveAttribute(root_node, "MassOrderReportID", MassOrderReportID)
        XMLUtil.SaveAttribute(root_node, "RootPartyIDExecutingUnit", RootPartyIDExecutingUnit)
        XMLUtil.SaveAttribute(root_node, "RootPartyIDSessionID", RootPartyIDSessionID)
        XMLUtil.SaveAttribute(root_node, "RootPartyIDExecutingTrader", RootPartyIDExecutingTrader)
        XMLUtil.SaveAttribute(root_node, "RootPartyIDClearingUnit", RootPartyIDClearingUnit)
        XMLUtil.SaveAttribute(root_node, "CumQty", CumQty)
        XMLUtil.SaveAttribute(root_node, "LeavesQty", LeavesQty)
        XMLUtil.SaveAttribute(root_node, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(root_node, "RelatedSymbol", RelatedSymbol)
        XMLUtil.SaveAttribute(root_node, "LastQty", LastQty)
        XMLUtil.SaveAttribute(root_node, "SideLastQty", SideLastQty)
        XMLUtil.SaveAttribute(root_node, "ClearingTradeQty", ClearingTradeQty)
        XMLUtil.SaveAttribute(root_node, "SideTradeID", SideTradeID)
        XMLUtil.SaveAttribute(root_node, "MatchDate", MatchDate)
        XMLUtil.SaveAttribute(root_node, "TrdMatchID", TrdMatchID)
        XMLUtil.SaveAttribute(root_node, "StrategyLinkID", StrategyLinkID)
        XMLUtil.SaveAttribute(root_node, "TotNumTradeReports", TotNumTradeReports)
        XMLUtil.SaveAttribute(root_node, "SecuritySubType", SecuritySubType)
        XMLUtil.SaveAttribute(root_node, "MultiLegReportingType", MultiLegReportingType)
        XMLUtil.SaveAttribute(root_node, "TradeReportType", TradeReportType)
        XMLUtil.SaveAttribute(root_node, "TransferReason", TransferReason)
        XMLUtil.SaveAttribute(root_node, "RootPartyIDBeneficiary", RootPartyIDBeneficiary)
        XMLUtil.SaveAttribute(root_node, "RootPartyIDTakeUpTradingFirm", RootPartyIDTakeUpTradingFirm)
        XMLUtil.SaveAttribute(root_node, "RootPartyIDOrderOriginationFirm", RootPartyIDOrderOriginationFirm)
        ' AggressorSide, AggressorIndicator and SideLiquidityInd are all emitted, although no
        ' single layout carries more than two of them.
        XMLUtil.SaveAttribute(root_node, "AggressorSide", AggressorSide)
        XMLUtil.SaveAttribute(root_node, "MatchType", MatchType)
        XMLUtil.SaveAttribute(root_node, "MatchSubType", MatchSubType)
        XMLUtil.SaveAttribute(root_node, "Side", Side)
        XMLUtil.SaveAttribute(root_node, "AggressorIndicator", AggressorIndicator)
        XMLUtil.SaveAttribute(root_node, "SideLiquidityInd", SideLiquidityInd)
        XMLUtil.SaveAttribute(root_node, "TradingCapacity", TradingCapacity)
        XMLUtil.SaveAttribute(root_node, "OrderOrigination", OrderOrigination)
        ' String fields are passed as they are; any padding that ETIReadString leaves in them
        ' appears in the attribute values unchanged.
        XMLUtil.SaveAttribute(root_node, "Account", Account)
        XMLUtil.SaveAttribute(root_node, "RootPartyIDPositionAccount", RootPartyIDPositionAccount)
        XMLUtil.SaveAttribute(root_node, "PositionEffect", PositionEffect)
        XMLUtil.SaveAttribute(root_node, "CustOrderHandlingInst", CustOrderHandlingInst)
        XMLUtil.SaveAttribute(root_node, "FreeText1", FreeText1)
        XMLUtil.SaveAttribute(root_node, "FreeText2", FreeText2)
        XMLUtil.SaveAttribute(root_node, "FreeText3", FreeText3)
        XMLUtil.SaveAttribute(root_node, "OrderCategory", OrderCategory)
        XMLUtil.SaveAttribute(root_node, "OrdType", OrdType)
        XMLUtil.SaveAttribute(root_node, "RelatedProductComplex", RelatedProductComplex)
        XMLUtil.SaveAttribute(root_node, "OrderSide", OrderSide)
        XMLUtil.SaveAttribute(root_node, "RootPartyClearingOrganization", RootPartyClearingOrganization)
        XMLUtil.SaveAttribute(root_node, "RootPartyExecutingFirm", RootPartyExecutingFirm)
        XMLUtil.SaveAttribute(root_node, "RootPartyExecutingTrader", RootPartyExecutingTrader)
        XMLUtil.SaveAttribute(root_node, "RootPartyClearingFirm", RootPartyClearingFirm)
        ' The ULong IDs are emitted for every version, though only layouts from 70 onward fill
        ' them.
        XMLUtil.SaveAttribute(root_node, "RootPartyIDClientID", RootPartyIDClientID)
        XMLUtil.SaveAttribute(root_node, "ExecutingTrader", ExecutingTrader)
        XMLUtil.SaveAttribute(root_node, "RootPartyIDInvestmentDecisionMaker", RootPartyIDInvestmentDecisionMaker)
        XMLUtil.SaveAttribute(root_node, "OrderAttributeLiquidityProvision", OrderAttributeLiquidityProvision)
        XMLUtil.SaveAttribute(root_node, "OrderAttributeRiskReduction", OrderAttributeRiskReduction)
        XMLUtil.SaveAttribute(root_node, "ExecutingTraderQualifier", ExecutingTraderQualifier)
        XMLUtil.SaveAttribute(root_node, "RootPartyIDInvestmentDecisionMakerQualifier", RootPartyIDInvestmentDecisionMakerQualifier)
        XMLUtil.SaveAttribute(root_node, "RegulatoryTradeID", RegulatoryTradeID)
        XMLUtil.SaveAttribute(root_node, "RootPartyIDExecutionVenue", RootPartyIDExecutionVenue)
        ' FeeIdntCode is the last attribute, matching its position at the end of the newest
        ' layout.
        XMLUtil.SaveAttribute(root_node, "FeeIdntCode", FeeIdntCode)

        ' Returns the root element's OuterXml, so the output is just this element and its
        ' attributes, with no XML declaration.
        Return root_node.OuterXml
    End Function
End Class
