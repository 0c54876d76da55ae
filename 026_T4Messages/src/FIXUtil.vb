' Shared helpers translate between the T4 order and message enums and the string codes of FIX
' fields. They also build and read FIX text: the SOH field delimiter, tag lookup and removal, the
' mod-256 checksum and UTC timestamps. ParseFIXDataFile turns a newline-separated file of FIX
' lines into message objects through Message.GetMessageFromMessageType. Nested classes hold the
' string constants that the mapping functions return, so a mapping and its constant class must
' change together. OrderStatusInfo, SecurityTypeInfo, APICompression and ExecutionPerformance
' derive report codes, security codes, compressed byte layouts and latency figures; none of the
' shared functions keep state between calls.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Text
Imports T4.Optogate

Public Class FIXUtil

#Region "Constants"

  ''' <summary>
  ''' Field separator of FIX messages, the SOH control character with code 1. GetTagValue and
  ''' RemoveTag put one in front of the message so that the first field is matched the same way as
  ''' every later one.
  ''' </summary>
  Public Const Delim As String = ChrW(1)
  ''' <summary>
  ''' Numeric form of Delim, for code that compares character or byte codes rather than strings.
  ''' </summary>
  Public Const DelimAsc As Integer = 1

  ''' <summary>
  ''' Begin strings carry the tag prefix "8=" as well as the version, so they can be compared
  ''' directly against the first field of a message.
  ''' </summary>
  Public Const BeginString42 As String = "8=FIX.4.2"
  Public Const BeginString43 As String = "8=FIX.4.3"
  Public Const BeginString44 As String = "8=FIX.4.4"
  Public Const BeginStringT11 As String = "8=FIXT.1.1"
  ''' <summary>
  ''' Has exactly the same text as BeginString42, so a message carrying it cannot be told apart from
  ''' a FIX 4.2 message by this field alone.
  ''' </summary>
  Public Const BeginStringT4 As String = "8=FIX.4.2"

#End Region

#Region "Enums"
  ''' <summary>
  ''' Identifies the feed or dialect a message belongs to. ParseFIXDataFile passes the value to the
  ''' message factory as a Short, and FIXToMsgType picks its lookup table from it, so each member's
  ''' number matters: inserting a member in the middle shifts every later value.
  ''' </summary>
  Public Enum FixMessageVersion As Integer
    Unknown
    CME
    ICE
    CME_FIXFAST
    LME
    NADEX
    CBOE
    LiffeUTP
    T4
    EurexEDS
    EurexEMDI
    ''' <summary>
    ''' The explicit value leaves 11 unused; EurexRDI25, EurexEMDI25 and CME_MDP3 follow as 13, 14
    ''' and 15.
    ''' </summary>
    EurexRDI = 12
    EurexRDI25
    EurexEMDI25
    CME_MDP3
    ''' <summary>
    ''' The explicit value skips 16; the members after it count on from 17.
    ''' </summary>
    CFE_VSM = 17
    EurexEMDI40
    EurexRDI40
    Euronext_MDG
    EurexEMDI50
    EurexRDI50
    EurexEDS50
    EurexEMDI60
    EurexRDI60
    EurexEDS60
    CFEBats
    EurexEMDI61
    EurexRDI61
    EurexEDS61
    Fidessa
    EurexEMDI70
    EurexRDI70
    EurexEDS70
    EurexEMDI71
    EurexRDI71
    EurexEDS71
    EuronextOptiq
    EurexEMDI80
    EurexRDI80
    EurexEDS80
    EurexEMDI81
    EurexRDI81
    EurexEDS81
    EurexEMDI90
    EurexRDI90
    EurexEDS90
    EurexEMDI91
    EurexRDI91
    EurexEDS91
    EurexEMDI100
    EurexRDI100
    EurexEDS100
    EurexEMDI101
    EurexRDI101
    EurexEDS101
    QST
    EurexEMDI110
    EurexRDI110
    EurexEDS110
    EurexEMDI111
    EurexRDI111
    EurexEDS111
    EurexEMDI120
    EurexRDI120
    EurexEDS120
    EurexEMDI121
    EurexRDI121
    EurexEDS121
    EurexEMDI130
    EurexRDI130
    EurexEDS130
    MIAX
    EurexEMDI131
    EurexRDI131
    EurexEDS131
    EurexEMDI140
    EurexRDI140
    EurexEDS140
    Kalshi
  End Enum
  ''' <summary>
  ''' DECIMAL is bracketed because Decimal is a Visual Basic keyword; the members take the implicit
  ''' values 0, 1 and 2.
  ''' </summary>
  Public Enum FixMarketDataQuoteType As Integer
    NONE
    TICKS
    [DECIMAL]
  End Enum

#End Region

#Region "Shared Functions"

#Region "Order Management"
  ''' <summary>
  ''' Maps a T4 price type to the FIX OrdType code from FixOrderType. AtStop and HitOnStop both
  ''' become STOP_LIMIT, so FIXOrderTypeToPriceType turns either back into AtStop. An unlisted price
  ''' type gives NONE ("0"), which the reverse function does not recognise and turns into -1.
  ''' </summary>
  Public Shared Function MsgPriceTypeToOrderType(ByVal pePriceType As PriceType) As String
    Select Case pePriceType

      Case PriceType.OnMarket
        Return FIXUtil.FixOrderType.MARKET

      ' AtMarket is the price-limited kind here, so it becomes LIMIT; OnMarket is the one written
      ' as MARKET.
      Case PriceType.AtMarket
        Return FIXUtil.FixOrderType.LIMIT

      Case PriceType.OnStop
        Return FIXUtil.FixOrderType.STOP

      Case PriceType.AtStop, PriceType.HitOnStop
        Return FIXUtil.FixOrderType.STOP_LIMIT

      Case PriceType.IfTouched
        Return FIXUtil.FixOrderType.MARKET_IF_TOUCHED

      Case PriceType.OffEnd
        Return FIXUtil.FixOrderType.OVERNIGHT

      Case PriceType.FromBooks
        Return FIXUtil.FixOrderType.IMPORT

      Case PriceType.FromBackOffice
        Return FIXUtil.FixOrderType.BACKOFFICE

      Case PriceType.FromPit
        Return FIXUtil.FixOrderType.PIT

      Case PriceType.Flatten
        Return FIXUtil.FixOrderType.FLATTEN

      Case PriceType.Join
        Return FIXUtil.FixOrderType.JOIN

      Case PriceType.Hit
        Return FIXUtil.FixOrderType.HIT

      Case PriceType.Rfq
        Return FIXUtil.FixOrderType.RFQ

      Case Else
        Return FIXUtil.FixOrderType.NONE

    End Select
  End Function

  ''' <summary>
  ''' Inverse of MsgPriceTypeToOrderType over the same codes. Any code without a case, including
  ''' NONE ("0") and an empty string, falls to the -1 value below, so callers must compare against
  ''' it before using the result as a real price type.
  ''' </summary>
  Public Shared Function FIXOrderTypeToPriceType(ByVal psType As String) As PriceType
    Select Case psType

      Case FixOrderType.MARKET
        Return PriceType.OnMarket

      Case FixOrderType.LIMIT
        Return PriceType.AtMarket

      Case FixOrderType.STOP
        Return PriceType.OnStop

      Case FixOrderType.STOP_LIMIT
        Return PriceType.AtStop

      Case FixOrderType.MARKET_IF_TOUCHED
        Return PriceType.IfTouched

      Case FixOrderType.OVERNIGHT
        Return PriceType.OffEnd

      Case FixOrderType.IMPORT
        Return PriceType.FromBooks

      Case FixOrderType.BACKOFFICE
        Return PriceType.FromBackOffice

      Case FixOrderType.PIT
        Return PriceType.FromPit

      Case FixOrderType.FLATTEN
        Return PriceType.Flatten

      Case FixOrderType.JOIN
        Return PriceType.Join

      Case FixOrderType.HIT
        Return PriceType.Hit

      Case FixOrderType.RFQ
        Return PriceType.Rfq

      Case Else
        ' Sentinel for unknown codes; for example FIXOrderTypeToPriceType("0") lands here even
        ' though MsgPriceTypeToOrderType emits "0" for unmapped price types.
        Return CType(-1, PriceType)

    End Select
  End Function

  ''' <summary>
  ''' Converts a T4 time type to the FIX TimeInForce code. Any unlisted type falls back to DAY, and
  ''' no TimeType produces GOOD_TIL_DATE ("6").
  ''' </summary>
  Public Shared Function MsgTimeTypeToTimeInForce(ByVal peTimeType As TimeType) As String
    Select Case peTimeType

      Case TimeType.Day
        Return FixTimeInForce.DAY

      Case TimeType.GoodTilCancelled
        Return FixTimeInForce.GOOD_TIL_CANCEL

      Case TimeType.AtTheOpening
        Return FixTimeInForce.AT_THE_OPENING

      Case TimeType.ImmediateOrCancel
        Return FixTimeInForce.IMMEDIATE_OR_CANCEL

      Case TimeType.FillOrKill
        Return FixTimeInForce.FILL_OR_KILL

      Case TimeType.AtTheClose
        Return FixTimeInForce.AT_THE_CLOSE

      Case Else
        Return FixTimeInForce.DAY

    End Select
  End Function

  ''' <summary>
  ''' Close maps to "C"; every other value, including Open, yields "O", so these two codes are the
  ''' only possible results.
  ''' </summary>
  Public Shared Function MsgOpenCloseToFIXOpenClose(ByVal peOpenClose As OpenClose) As String
    Select Case peOpenClose
      Case OpenClose.Close
        Return FIXUtil.FixOpenClose.CLOSE

      Case OpenClose.Open
        Return FIXUtil.FixOpenClose.OPEN

      Case Else
        Return FIXUtil.FixOpenClose.OPEN

    End Select

  End Function

  ''' <summary>
  ''' Associated, firm and sponsored origins are all reported as firm ("1"); customer and any other
  ''' origin as customer ("0").
  ''' </summary>
  Public Shared Function MsgOriginToCustomerOrFirm(ByVal peOrigin As Origin) As String

    Select Case peOrigin
      Case Origin.FromCustomer
        Return FIXUtil.FixCustomerOrFirm.CUSTOMER

      Case Origin.FromAssociated, Origin.FromFirm, Origin.FromSponsored
        Return FIXUtil.FixCustomerOrFirm.FIRM

      Case Else
        Return FIXUtil.FixCustomerOrFirm.CUSTOMER

    End Select

  End Function

  ''' <summary>
  ''' Buy gives "1" and Sell "2"; any other value gives NONE ("0").
  ''' </summary>
  Public Shared Function MsgBuySideToFIXSide(ByVal peBuySell As BuySell) As String
    Select Case peBuySell

      Case BuySell.Sell
        Return FIXUtil.FixSideType.SELL

      Case BuySell.Buy
        Return FIXUtil.FixSideType.BUY

      Case Else
        Return FIXUtil.FixSideType.NONE
    End Select
  End Function

  ''' <summary>
  ''' Overload for quote sides: a bid is written as a buy and an offer as a sell, with the same
  ''' codes as the BuySell overload.
  ''' </summary>
  Public Shared Function MsgBuySideToFIXSide(ByVal peBuySell As BidOffer) As String
    Select Case peBuySell

      Case BidOffer.Offer
        Return FIXUtil.FixSideType.SELL

      Case BidOffer.Bid
        Return FIXUtil.FixSideType.BUY

      Case Else
        Return FIXUtil.FixSideType.NONE
    End Select
  End Function

#End Region

#Region "Message Types"
  ''' <summary>
  ''' Gives the MsgType (tag 35) text for a message type. Standard FIX codes and the custom
  ''' multi-letter codes share one table; a type without an entry returns an empty string, which a
  ''' caller can test before building a header. Where FIXToMsgType accepts two spellings, such as
  ''' "UCG" and "CG", this direction writes the first one, so a round trip turns "CG" into "UCG".
  ''' </summary>
  Public Shared Function MsgTypeToFIX(ByVal penType As Messages.MessageType) As String
    Select Case penType
      Case MessageType.FIXLogin
        Return "A" '"FIX.4.2"

      Case MessageType.FIXHeartbeat
        Return "0" '"FIX.4.2"

      Case MessageType.FIXTestRequest
        Return "1" '"FIX.4.2"

      Case MessageType.FIXResendRequest
        Return "2" '"FIX.4.2"

      Case MessageType.FIXRejectSession
        Return "3" '"FIX.4.2"

      Case MessageType.FIXSequenceReset
        Return "4" '"FIX.4.2"

      Case MessageType.FIXLogout
        Return "5" '"FIX.4.2"

      Case MessageType.FIXNewOrder
        Return "D" '"FIX.4.2"

      Case MessageType.FIXCancel
        Return "F" '"FIX.4.2"

      Case MessageType.FIXCancelReplace
        Return "G" '"FIX.4.2"

      Case MessageType.FIXStatusRequest
        Return "H" '"FIX.4.2"

      Case MessageType.FIXCancelReject
        Return "9" '"FIX.4.2"

      Case MessageType.FIXExecutionReport
        Return "8" '"FIX.4.2"

      Case MessageType.FIXNewOrderList
        Return "E" '"FIX.4.2"

      Case MessageType.FIXListCancelRequest
        Return "K" '"FIX.4.2"

      Case MessageType.FIXBusinessReject
        Return "j" '"FIX.4.2"

      Case MessageType.FIXSecurityDefinitionRequest
        Return "c" '"FIX.4.2"

      Case MessageType.FIXSecurityDefinition
        Return "d" '"FIX.4.2"

      Case MessageType.FIXMarketDataRequest
        Return "V" '"FIX.4.2"

      Case MessageType.FIXMarketDataSnapshot
        Return "W" '"FIX.4.2"

      Case MessageType.FIXMarketDataIncremental
        Return "X" '"FIX.4.2"

      Case MessageType.FIXMarketDataReject
        Return "Y" '"FIX.4.2"

      Case MessageType.FIXSecurityStatus
        Return "f" '"FIX.4.2"

      Case MessageType.FIXTradingSessionStatusRequest
        Return "g" '"FIX.4.2"

      Case MessageType.FIXTradingSessionStatus
        Return "h" '"FIX.4.2"

      Case MessageType.FIXNews
        Return "B" '"FIX.4.2"

      Case MessageType.FIXQuoteRequest
        Return "R" '"FIX.4.2"

      Case MessageType.FIXQuoteAcknowledgment
        Return "b" '"FIX.4.2"

      Case MessageType.FIXTraderLogin
        Return "UCG" '-Custom Crossing Message Type-

      Case MessageType.FIXTraderLogout
        Return "UCH" '-Custom Crossing Message Type-

      Case MessageType.FIXTraderLoginResponse
        Return "UCI" '-Custom Crossing Message Type-

      Case MessageType.FIXTraderLogoutResponse
        Return "UCJ" '-Custom Crossing Message Type-

      Case MessageType.FIXSecurityListRequest
        Return "x" '-Custom Crossing Message Type-

      Case MessageType.FIXSecurityList
        Return "y" '-Custom Crossing Message Type-

      Case MessageType.FIXSecurityStatusRequest
        Return "e" '-Custom Crossing Message Type-

      Case MessageType.FixUserNotification
        Return "CB" '-Custom Crossing Message Type-

      Case MessageType.FixContractAvailability
        Return "UC" '-Custom Crossing Message Type-

      Case MessageType.FIXCollateralInquiry
        Return "BB" '-Custom Crossing Message Type-

      Case MessageType.FIXCollateralInquiryAck
        Return "BG" '-Custom Crossing Message Type-

      Case MessageType.FIXCollateralReport
        Return "BA" '-Custom Crossing Message Type-

      Case MessageType.FIXMarketDataReport
        Return "U20" '-Custom Crossing Message Type-

      Case MessageType.FIXSecurityMassStateChange
        Return "CO" '-Custom Crossing Message Type-

      Case MessageType.FIXMarketDataCrossRequest
        Return "U16" '-Custom Crossing Message Type-

      Case MessageType.FIXSecurityDefinitionUpdateReport
        Return "BP" '-Custom Crossing Message Type-

      Case MessageType.FIXUserRequest
        Return "BE" '-Custom Crossing Message Type-

      Case MessageType.FIXUserResponse
        Return "BF" '-Custom Crossing Message Type-

      Case MessageType.FIXNewOrderMultiLeg
        Return "AB" '-FIX 4.3-

      Case MessageType.FIXMultilegOrderCancelReplace
        Return "AC" '-Custom Crossing Message Type-

      Case MessageType.FIXMarketDefinition
        Return "BU" '-Market Definition-

      Case MessageType.FIXUserDefinedStrategy
        Return "UDS" '-User Defined Strategy-

      Case MessageType.FIXNewOrderCross
        Return "s" '-Custom Crossing Message Type-

      Case MessageType.FixAllocation
        Return "J" '-Custom Crossing Message Type-

      Case MessageType.FixMassQuote
        Return "i" '-Custom Crossing Message Type-

      Case MessageType.FixQuoteCancel
        Return "Z" '-Custom Crossing Message Type-

      Case MessageType.FixAllocationAck
        Return "P" '-Custom Crossing Message Type-

      Case MessageType.FIXOrderMassStatusRequest
        Return "AF" '-Custom Crossing Message Type-

      Case MessageType.FIXConfirmationAck
        Return "AU" '-Custom Crossing Message Type-

      Case MessageType.FIXOrderMassCancelRequest
        Return "q" '-Custom Crossing Message Type-

      Case MessageType.FIXOrderMassCancelReport
        Return "r" '-Custom Crossing Message Type-

      Case MessageType.FIXTradeCancel
        Return "UCC" '-Custom Crossing Message Type-

      Case MessageType.FIXDontKnowTrade
        Return "Q" '-Custom Crossing Message Type-

      Case MessageType.FIXEuronextInstrumentSynchronizationList
        Return "U50" '-Custom Euronext Message Type-

      Case MessageType.FIXEuronextSynchronizationTime
        Return "U51" '-Custom Euronext Message Type-

      Case MessageType.FIXAccountRequest
        Return "UAR" '-Custom Crossing Message Type-

      Case MessageType.FIXAccountReport
        Return "UAD" '-Custom Crossing Message Type-

      Case MessageType.FIXRequestForPositions
        Return "AN" '-Custom Crossing Message Type-

      Case MessageType.FIXRequestForPositionsAck
        Return "AO" '-Custom Crossing Message Type-

      Case MessageType.FIXPositionReport
        Return "AP" '-Custom Crossing Message Type-

      Case Else
        Return (String.Empty)

    End Select
  End Function

  ''' <summary>
  ''' Reads a MsgType (tag 35) value back into a message type. For CME_MDP3 the table in
  ''' FIXToMsgTypeCME_MDP3 applies, so "W" becomes FIXMarketDataSnapshot_CMEMDP3 rather than
  ''' FIXMarketDataSnapshot; every other version uses the shared table below. Codes that match
  ''' nothing become FIXGeneric instead of raising an error.
  ''' </summary>
  Public Shared Function FIXToMsgType(ByVal psType As String, ByVal penVersion As FIXUtil.FixMessageVersion) As MessageType

    Select Case penVersion
      Case FixMessageVersion.CME_MDP3
        Return FIXToMsgTypeCME_MDP3(psType)

      Case Else
        Select Case psType
          Case "A" '"FIX.4.2"
            Return MessageType.FIXLogin

          Case "0" '"FIX.4.2"
            Return MessageType.FIXHeartbeat

          Case "1" '"FIX.4.2"
            Return MessageType.FIXTestRequest

          Case "2" '"FIX.4.2"
            Return MessageType.FIXResendRequest

          Case "3" '"FIX.4.2"
            Return MessageType.FIXRejectSession

          Case "4" '"FIX.4.2"
            Return MessageType.FIXSequenceReset

          Case "5" '"FIX.4.2"
            Return MessageType.FIXLogout

          Case "D" '"FIX.4.2"
            Return MessageType.FIXNewOrder

          Case "F" '"FIX.4.2"
            Return MessageType.FIXCancel

          Case "G" '"FIX.4.2"
            Return MessageType.FIXCancelReplace

          Case "H" '"FIX.4.2"
            Return MessageType.FIXStatusRequest

          Case "9" '"FIX.4.2"
            Return MessageType.FIXCancelReject

          Case "8" '"FIX.4.2"
            Return MessageType.FIXExecutionReport

          Case "E" '"FIX.4.2"
            Return MessageType.FIXNewOrderList

          Case "K" '"FIX.4.2"
            Return MessageType.FIXListCancelRequest

          Case "j" '"FIX.4.2"
            Return MessageType.FIXBusinessReject

          Case "c" '"FIX.4.2"
            Return MessageType.FIXSecurityDefinitionRequest

          Case "d" '"FIX.4.2"
            Return MessageType.FIXSecurityDefinition

          Case "V" '"FIX.4.2"
            Return MessageType.FIXMarketDataRequest

          Case "W" '"FIX.4.2"
            Return MessageType.FIXMarketDataSnapshot

          Case "X" '"FIX.4.2"
            Return MessageType.FIXMarketDataIncremental

          Case "Y" '"FIX.4.2"
            Return MessageType.FIXMarketDataReject

          Case "f" '"FIX.4.2"
            Return MessageType.FIXSecurityStatus

          Case "g" '"FIX.4.2"
            Return MessageType.FIXTradingSessionStatusRequest

          Case "h" '"FIX.4.2"
            Return MessageType.FIXTradingSessionStatus

          Case "B" '"FIX.4.2"
            Return MessageType.FIXNews

          Case "R" '"FIX.4.2"
            Return MessageType.FIXQuoteRequest

          Case "b" '"FIX.4.2"
            Return MessageType.FIXQuoteAcknowledgment

          ' Each trader-session type is reached by two spellings, the U-prefixed code and the same
          ' code without the U; MsgTypeToFIX produces only the first.
          Case "UCG", "CG" '-Custom Crossing Message Type- / -Breakout Fix-
            Return MessageType.FIXTraderLogin

          Case "UCH", "CH" '-Custom Crossing Message Type- / -Breakout Fix-
            Return MessageType.FIXTraderLogout

          Case "UCI", "CI" '-Custom Crossing Message Type- / -Breakout Fix-
            Return MessageType.FIXTraderLoginResponse

          Case "UCJ", "CJ" '-Custom Crossing Message Type- / -Breakout Fix-
            Return MessageType.FIXTraderLogoutResponse

          Case "x" '-Fix 4.2-
            Return MessageType.FIXSecurityListRequest

          Case "y" '-Fix 4.2-
            Return MessageType.FIXSecurityList

          Case "e" '-Fix 4.2-
            Return MessageType.FIXSecurityStatusRequest

          Case "CB" '-Breakout Fix-
            Return MessageType.FixUserNotification

          Case "UC" '-Breakout Fix-
            Return MessageType.FixContractAvailability

          Case "BB" '-Breakout Fix-
            Return MessageType.FIXCollateralInquiry

          Case "BG" '-Breakout Fix-
            Return MessageType.FIXCollateralInquiryAck

          Case "BA" '-Breakout Fix-
            Return MessageType.FIXCollateralReport

          ' Both "U20" and "DR" map to the market data report type; MsgTypeToFIX writes "U20".
          Case "U20", "DR" '-Breakout Fix-
            Return MessageType.FIXMarketDataReport

          Case "CO" '-Breakout Fix-
            Return MessageType.FIXSecurityMassStateChange

          Case "U16" '-Breakout Fix-
            Return MessageType.FIXMarketDataCrossRequest

          Case "BP" '-Breakout Fix-
            Return MessageType.FIXSecurityDefinitionUpdateReport

          Case "BE" '-Breakout Fix-
            Return MessageType.FIXUserRequest

          Case "BF" '-Breakout Fix-
            Return MessageType.FIXUserResponse

          Case "AB" '-FIX 4.3-
            Return MessageType.FIXNewOrderMultiLeg

          Case "AC" '-Breakout Fix-
            Return MessageType.FIXMultilegOrderCancelReplace

          Case "BU" '-Market Definition
            Return MessageType.FIXMarketDefinition

          Case "UDS" '-User Defined Strategy
            Return MessageType.FIXUserDefinedStrategy

          Case "s" '-Breakout Fix-
            Return MessageType.FIXNewOrderCross

          Case "J" '-Elite Fix-
            Return MessageType.FixAllocation

          Case "i" '-Elite Fix-
            Return MessageType.FixMassQuote

          Case "Z" '-Elite Fix-
            Return MessageType.FixQuoteCancel

          Case "P" '-Elite Fix-
            Return MessageType.FixAllocationAck

          Case "AF" '-Elite Fix-
            Return MessageType.FIXOrderMassStatusRequest

          Case "AU" '-Elite Fix-
            Return MessageType.FIXConfirmationAck

          Case "q" '-Elite Fix-
            Return MessageType.FIXOrderMassCancelRequest

          Case "r" '-Elite Fix-
            Return MessageType.FIXOrderMassCancelReport

          Case "UCC" '-Custom Crossing Message Type-
            Return MessageType.FIXTradeCancel

          Case "Q" '-Elite Fix-
            Return MessageType.FIXDontKnowTrade

          Case "U50" '-Custom Euronext Message Type-
            Return MessageType.FIXEuronextInstrumentSynchronizationList

          Case "U51" '-Custom Euronext Message Type-
            Return MessageType.FIXEuronextSynchronizationTime

          Case "UAR" '-Custom Crossing Message Type-
            Return MessageType.FIXAccountRequest

          Case "UAD" '-Custom Crossing Message Type-
            Return MessageType.FIXAccountReport

          Case "AN" '-Custom Crossing Message Type-
            Return MessageType.FIXRequestForPositions

          Case "AO" '-Custom Crossing Message Type-
            Return MessageType.FIXRequestForPositionsAck

          Case "AP" '-Custom Crossing Message Type-
            Return MessageType.FIXPositionReport

          Case Else
            Return MessageType.FIXGeneric

        End Select
    End Select
  End Function

  ''' <summary>
  ''' MDP3 table: only these seven codes get MDP3-specific types, and any other code, even one the
  ''' shared table knows such as "A", becomes FIXGeneric.
  ''' </summary>
  Private Shared Function FIXToMsgTypeCME_MDP3(ByVal psType As String) As MessageType
    Select Case psType
      Case "BJ" '-CME_MDP3 - TradingSessionList-
        Return MessageType.FIXTradingSessionList_CMEMDP3

      Case "d" '-CME_MDP3 - SecurityDefinition-
        Return MessageType.FIXSecurityDefinition_CMEMDP3

      Case "W" '-CME_MDP3 - MarketDataSnapshot-
        Return MessageType.FIXMarketDataSnapshot_CMEMDP3

      Case "0" '-CME_MDP3 - Heartbeat-
        Return MessageType.FIXHeartbeat_CMEMDP3

      Case "R" '-CME_MDP3 - QuoteRequest-
        Return MessageType.FIXQuoteRequest_CMEMDP3

      Case "f" '-CME_MDP3 - SecurityStatus
        Return MessageType.FIXSecurityStatus_CMEMDP3

      Case "X" '-CME_MDP3 - MarketDataIncremental
        Return MessageType.FIXMarketDataIncremental_CMEMDP3

      Case Else
        Return MessageType.FIXGeneric

    End Select
  End Function

  ''' <summary>
  ''' Maps a template id, passed as its decimal text, to an Optiq message type. The ids listed
  ''' without a specific type become FIXGeneric quietly; any other id also becomes FIXGeneric but is
  ''' first reported through Tracing.EmailTrace with the id in the text, so an unexpected template
  ''' shows up in the traces instead of stopping processing.
  ''' </summary>
  Public Shared Function TemplateToMsgTypeEuronext_MDG(ByVal psType As String) As MessageType
    Select Case psType
      Case "1101"
        Return MessageType.OptiqMDGStartOfDay

      Case "1102"
        Return MessageType.OptiqMDGEndOfDay

      Case "1103"
        Return MessageType.OptiqMDGHealthStatus

      Case "1104"
        Return MessageType.OptiqMDGTradeRetransmissionStart

      Case "1105"
        Return MessageType.OptiqMDGTradeRetransmissionEnd

      Case "1106"
        Return MessageType.OptiqMDGTechnicalNotification

      Case "1001"
        Return MessageType.OptiqMDGMarketUpdate

      Case "1002"
        Return MessageType.OptiqMDGOrderUpdate

      Case "1003"
        Return MessageType.OptiqMDGPriceUpdate

      Case "1004"
        Return MessageType.OptiqMDGFullTradeInformation

      Case "1005"
        Return MessageType.OptiqMDGMarketStatusChange

      Case "1006"
        Return MessageType.OptiqMDGTimetable

      Case "1007"
        Return MessageType.OptiqMDGStandingData

      Case "1008"
        Return MessageType.OptiqMDGRealTimeIndex

      Case "1009"
        Return MessageType.OptiqMDGStatistics

      Case "1010"
        Return MessageType.OptiqMDGExchange

      Case "1011"
        Return MessageType.OptiqMDGIndexSummary

      Case "1012"
        Return MessageType.OptiqMDGStrategyStandingData

      Case "1013"
        Return MessageType.OptiqMDGContractStandingData

      Case "1014"
        Return MessageType.OptiqMDGOutRightStandingData

      Case "2101"
        Return MessageType.OptiqMDGStartOfSnapshot

      Case "2102"
        Return MessageType.OptiqMDGEndOfSnapshot

      ' Recognised template ids with no dedicated message type; they are returned as FIXGeneric
      ' without a trace.
      Case "1015", "1016", "1026", "1027", "1028", "1201", "1202", "1203", "1204"
        Return MessageType.FIXGeneric

      Case Else
        Tracing.EmailTrace("FixUtil.TemplateToMsgTypeEuronext_MDG(), Unknown template type '{0}' MsgFixGeneric will be used instead.", psType)
        Return MessageType.FIXGeneric
    End Select
  End Function

#End Region

#Region "Utility"
  ''' <summary>
  ''' Sums the character codes of psData and returns the remainder modulo 256 as three digits, the
  ''' form of the FIX CheckSum field. For example "AB" gives 65 + 66 = 131, so "131"; a sum of 300
  ''' gives 44, padded to "044". For a FIX CheckSum the data must cover every character before the
  ''' "10=" field, delimiters included.
  ''' </summary>
  Public Shared Function CalcChecksum(ByVal psData As String) As String
    Dim liTotal As Integer = 0
    For i As Integer = 0 To psData.Length - 1
      liTotal += Asc(psData.Substring(i, 1))
    Next

    ' Format pads to at least three digits and Right keeps three; after the modulo the value is at
    ' most 255, so no digit is ever cut off.
    Return (Microsoft.VisualBasic.Right(Format(liTotal Mod 256, "000"), 3))

  End Function
  ''' <summary>
  ''' Running form of CalcChecksum: adds the character codes of psData to piChecksum without
  ''' reducing them, so a message can be summed piece by piece and the total passed once to
  ''' FormatChecksum. For example IncChecksum(IncChecksum(0, "A"), "B") is 131, the same total
  ''' CalcChecksum("AB") reduces.
  ''' </summary>
  Public Shared Function IncChecksum(ByVal piChecksum As Integer, ByVal psData As String) As Integer
    Dim liTotal As Integer = piChecksum
    For i As Integer = 0 To psData.Length - 1
      liTotal += Asc(psData.Substring(i, 1))
    Next

    Return (liTotal)

  End Function

  ''' <summary>
  ''' Reduces a total from IncChecksum modulo 256 and pads it to three digits, as CalcChecksum does.
  ''' </summary>
  Public Shared Function FormatChecksum(ByVal piChecksum As Integer) As String
    Return (Microsoft.VisualBasic.Right(Format(piChecksum Mod 256, "000"), 3))
  End Function

  ' parses the input message looking for the requested tag
  Public Shared Function GetTagValue(ByVal psMsg As String, ByVal psTag As String) As String
    ' Prefixing the delimiter lets a tag at the very start match the same pattern as later tags,
    ' and searching for delimiter + tag + "=" keeps tag "35" from matching inside "135=". For a
    ' message with the fields 8=FIX.4.2, 35=D and 49=X, tag "35" is found after the first
    ' delimiter; the four characters of the pattern are skipped and "D" is returned up to the next
    ' delimiter.
    Dim lsMsg As String = FIXUtil.Delim & psMsg
    Dim lsTag As String = FIXUtil.Delim & psTag & "="


    ' CompareMethod.Text makes the match case-insensitive, and InStr returns the 1-based position
    ' of the first occurrence only, so a repeated tag yields its first value; 0 means the tag is
    ' absent.
    Dim liPosition As Integer = InStr(lsMsg, lsTag, CompareMethod.Text)

    If liPosition > 0 Then
      liPosition += lsTag.Length
      Dim li2ndPostion As Integer = InStr(liPosition, lsMsg, FIXUtil.Delim, CompareMethod.Text)
      If li2ndPostion > 0 Then
        Return Mid(lsMsg, liPosition, li2ndPostion - liPosition)
      Else
        ' The last field has no trailing delimiter, so the value runs to the end of the message.
        Return Mid(lsMsg, liPosition)
      End If
    Else
      ' An absent tag and a tag with an empty value both give an empty string, so callers cannot
      ' tell the two apart from the result.
      Return ("")
    End If

  End Function

  ''' <summary>
  ''' Removes the first occurrence of a tag with its value and returns the rest without a leading
  ''' delimiter. Left keeps the text up to and including the delimiter before the tag, and Mid
  ''' resumes after the delimiter that ends the value. With fields a=1, b=2, c=3 and tag "b", the
  ''' kept pieces are "a=1" with its delimiter and then "c=3", joined by one delimiter. An absent
  ''' tag returns the message unchanged.
  ''' </summary>
  Public Shared Function RemoveTag(ByVal psMsg As String, ByVal psTag As String) As String
    Dim lsMsg As String = FIXUtil.Delim & psMsg
    Dim lsTag As String = FIXUtil.Delim & psTag & "="

    Dim lsResult As String

    Dim liPosition As Integer = InStr(lsMsg, lsTag, CompareMethod.Text)

    If liPosition > 0 Then
      Dim li2ndPostion As Integer = InStr(liPosition + lsTag.Length, lsMsg, FIXUtil.Delim, CompareMethod.Text)
      If li2ndPostion > 0 Then
        lsResult = Left(lsMsg, liPosition) & Mid(lsMsg, li2ndPostion + FIXUtil.Delim.Length)
      Else
        ' The tag was the last field: the result keeps the delimiter that came before it, so the
        ' message then ends with a delimiter.
        lsResult = Left(lsMsg, liPosition)
      End If
    Else
      lsResult = lsMsg
    End If

    ' Strips the delimiter added at the start. This happens in every branch, including the one
    ' where the tag was not found; when the first field was removed, the prefix is the only
    ' delimiter left in front.
    If Left(lsResult, 1) = FIXUtil.Delim Then
      lsResult = Mid(lsResult, 2)
    End If

    Return lsResult

  End Function
#End Region

#Region "Date/Time Formatting"
  ''' <summary>
  ''' Converts to UTC and writes the FIX UTCTimestamp form yyyyMMdd-HH:mm:ss.fff; milliseconds are
  ''' formatted on their own as three digits, so 5 ms prints as "005". ToUniversalTime treats a
  ''' DateTime of Unspecified kind as local time and shifts it.
  ''' </summary>
  Public Shared Function DateTimeToFIXUTCDateTime(ByVal pdDateTime As DateTime) As String
    Dim ldDateTime As DateTime = pdDateTime.ToUniversalTime()
    Return (String.Format("{0:yyyyMMdd-HH:mm:ss}.{1:000}", ldDateTime, ldDateTime.Millisecond))
  End Function
  ''' <summary>
  ''' Parses a FIX UTC timestamp and converts it to local time; an empty string gives
  ''' HighResolutionDateTime.UtcNow converted to local time.
  ''' </summary>
  Public Shared Function FIXUTCDateTimeToDateTime(ByVal psDateTime As String) As DateTime
    Return FIXUTCDateTimeToUTCDateTime(psDateTime).ToLocalTime()
  End Function

  ''' <summary>
  ''' Reads the timestamp by fixed 1-based positions: year 1-4, month 5-6, day 7-8, hours 10-11,
  ''' minutes 13-14, seconds 16-17 and milliseconds 19-21. Separators are skipped by position and
  ''' never checked. The result has Unspecified kind, and FIXUTCDateTimeToDateTime relies on
  ''' ToLocalTime treating that kind as UTC.
  ''' </summary>
  Public Shared Function FIXUTCDateTimeToUTCDateTime(ByVal psDateTime As String) As DateTime
    If Not String.IsNullOrEmpty(psDateTime) Then
      Dim ldDate As DateTime = New DateTime(Convert.ToInt32(Microsoft.VisualBasic.Left(psDateTime, 4)), _
                                            Convert.ToInt32(Mid(psDateTime, 5, 2)), _
                                            Convert.ToInt32(Mid(psDateTime, 7, 2)))
      Dim ldTime As TimeSpan
      ' Longer than 18 characters means a fraction follows the seconds: "HH:mm:ss" ends at
      ' position 17 and the dot sits at 18. Only three digits are read, so a timestamp with
      ' microseconds keeps its milliseconds and drops the rest.
      If psDateTime.Length > 18 Then
        ldTime = New TimeSpan(0, _
                          Convert.ToInt32(Mid(psDateTime, 10, 2)), _
                          Convert.ToInt32(Mid(psDateTime, 13, 2)), _
                          Convert.ToInt32(Mid(psDateTime, 16, 2)), _
                          Convert.ToInt32(Mid(psDateTime, 19, 3)))
      Else
        ' Whole seconds only. A malformed or truncated string leaves an empty piece here, and
        ' Convert.ToInt32 throws on it instead of defaulting to zero.
        ldTime = New TimeSpan(0, _
                          Convert.ToInt32(Mid(psDateTime, 10, 2)), _
                          Convert.ToInt32(Mid(psDateTime, 13, 2)), _
                          Convert.ToInt32(Mid(psDateTime, 16, 2)))
      End If

      Return (ldDate.Add(ldTime))
    Else
      ' Empty input gives the current UTC time instead of an error, so the result alone does not
      ' show that the field was missing.
      Return (HighResolutionDateTime.UtcNow)
    End If
  End Function
  ''' <summary>
  ''' Parses a FIX time of day in HH:mm:ss.fff or HH:mm:ss form with en-US rules. TryParseExact
  ''' supplies the date part: with the default styles it is today's date, while passing
  ''' DateTimeStyles.NoCurrentDateDefault gives the date of DateTime.MinValue instead.
  ''' </summary>
  Public Shared Function FIXTimeOnlyToDateTime(ByVal psTimeOnly As String, Optional ByVal penGlobalization As System.Globalization.DateTimeStyles = DateTimeStyles.None) As DateTime
    ' This default is kept only when the input is null or empty; once TryParseExact runs and
    ' fails, it sets ldTime to DateTime.MinValue.
    Dim ldTime As DateTime = HighResolutionDateTime.Now
    If Not String.IsNullOrEmpty(psTimeOnly) Then
      Dim loEnglishCultureInfo As CultureInfo = New CultureInfo("en-US")
      ' The formats are tried in order. The escaped colons and dot are literals, so a time written
      ' with other separators does not parse.
      Dim lsTimeFormats As String() = New String() {"HH\:mm\:ss\.fff", "HH\:mm\:ss"}
      DateTime.TryParseExact(psTimeOnly.Trim, lsTimeFormats, loEnglishCultureInfo, penGlobalization, ldTime)
    End If

    Return (ldTime)

  End Function
  ''' <summary>
  ''' Parses a date in yyyyMMdd form. As in FIXTimeOnlyToDateTime, empty input returns the current
  ''' local time, while unparsable input returns DateTime.MinValue because TryParseExact overwrites
  ''' the result.
  ''' </summary>
  Public Shared Function FIXDateOnlyToDateTime(ByVal psDateOnly As String, Optional ByVal penGlobalization As System.Globalization.DateTimeStyles = DateTimeStyles.None) As DateTime
    Dim ldDate As DateTime = HighResolutionDateTime.Now
    If Not String.IsNullOrEmpty(psDateOnly) Then
      Dim loEnglishCultureInfo As CultureInfo = New CultureInfo("en-US")
      Dim lsDateFormats As String() = New String() {"yyyyMMdd"}
      DateTime.TryParseExact(psDateOnly.Trim, lsDateFormats, loEnglishCultureInfo, penGlobalization, ldDate)
    End If

    Return (ldDate)

  End Function

#End Region

#Region "File Parsing"
  ''' <summary>
  ''' Builds message objects from text holding one FIX message per line. Each line's MsgType is read
  ''' with GetTagValue and removed with RemoveTag. The remaining fields are encoded as ASCII and
  ''' passed, with the mapped message type and the version number, to
  ''' Message.GetMessageFromMessageType. Lines for which the factory returns Nothing are dropped, so
  ''' the list can be shorter than the line count; null or whitespace input gives an empty list.
  ''' </summary>
  Public Shared Function ParseFIXDataFile(ByVal psFileData As String, ByVal penFixMessageVersion As FIXUtil.FixMessageVersion, Optional ByVal pcLineFeed As Char = ChrW(10)) As List(Of MsgFIXRoot)
    Dim loMessages As New List(Of MsgFIXRoot)

    If Not String.IsNullOrWhiteSpace(psFileData) Then
      ' StringSplitOptions.None keeps empty lines, including the one after a trailing line feed;
      ' such a line has no tag 35 and goes to the factory as FIXGeneric with no data.
      Dim laLines() As String = psFileData.Split({pcLineFeed}, StringSplitOptions.None)
      For Each lsLine As String In laLines
        Dim lsType As String = GetTagValue(lsLine, "35")
        Dim lsData As String = RemoveTag(lsLine, "35")
        ' Encoding.ASCII replaces characters outside 0-127 with "?", so non-ASCII field text does
        ' not reach the message intact.
        Dim laData() As Byte = System.Text.Encoding.ASCII.GetBytes(lsData)
        Dim loMessage As Message = Message.GetMessageFromMessageType(FIXToMsgType(lsType, penFixMessageVersion), CShort(penFixMessageVersion), laData)
        If loMessage IsNot Nothing Then
          ' The cast expects the factory to return a MsgFIXRoot; any other Message type raises
          ' InvalidCastException here and ends the whole parse.
          loMessages.Add(CType(loMessage, MsgFIXRoot))
        End If
      Next
    End If

    Return loMessages

  End Function
#End Region

  ''' <summary>
  ''' Codes for the MDEntryType field (tag 269) in market data requests and updates. Standard FIX
  ''' values sit beside custom letters for chart data and packed packets, and NONE ("-1") marks an
  ''' absent entry type.
  ''' </summary>
  Class FixMarketDataEntryType

    Public Const BID As String = "0"
    Public Const OFFER As String = "1"
    Public Const IMPLIED_BID As String = "2"
    Public Const IMPLIED_OFFER As String = "3"
    Public Const LAST_TRADE As String = "4"
    Public Const SETTLEMENT As String = "6"
    Public Const SESSION_HIGH As String = "7"
    Public Const SESSION_LOW As String = "8"
    Public Const SESSION_OPEN As String = "9"
    Public Const LIMIT_HIGH As String = "K"
    Public Const LIMIT_LOW As String = "L"
    Public Const TRADE_VOLUME As String = "B"
    Public Const CHART_DATA As String = "X"
    Public Const CHART_DATA_BATCH As String = "Y"
    Public Const CHART_DATA_CONTRACT As String = "Z"
    Public Const CHART_DATA_DAY As String = "U"
    Public Const PACKET_DEPTH_ENCODED As String = "d"
    Public Const PACKET_TRADE_ENCODED As String = "t"
    Public Const NONE As String = "-1"

  End Class

  ''' <summary>
  ''' Update type codes for market data subscriptions; FULL_REFRESH and INCREMENTAL_REFRESH follow
  ''' FIX MDUpdateType (tag 265), and the trade and smart speeds after them are custom values.
  ''' </summary>
  Class FixMarketDataUpdateType

    Public Const FULL_REFRESH As String = "0"
    Public Const INCREMENTAL_REFRESH As String = "1"
    Public Const SLOW_TRADE As String = "2"
    Public Const SMART_TRADE As String = "3"
    Public Const SLOW_SMART As String = "4"
    Public Const SMART As String = "5"
    Public Const FAST_SMART As String = "6"
    Public Const ALL As String = "7"
    Public Const FAST_TRADE As String = "8"
    Public Const TRADE_ONLY As String = "9"

  End Class
  ''' <summary>
  ''' NEW, CHANGE and DELETE follow FIX MDUpdateAction (tag 279); NEW is bracketed because New is a
  ''' keyword.
  ''' </summary>
  Class FixMarketDataUpdateActionType

    Public Const [NEW] As String = "0"
    Public Const CHANGE As String = "1"
    Public Const DELETE As String = "2"
    Public Const OVERLAY As String = "3"

  End Class
  ''' <summary>
  ''' Reasons sent in a market data reject; the class defines no value for "2" or "7".
  ''' </summary>
  Class FixMarketDataRejectionType

    Public Const [UNKNOWN_SYMBOL] As String = "0"
    Public Const [DUPLICATE_MD_REQUEST_ID] As String = "1"
    Public Const [INSUFFICIENT_PERMISSIONS] As String = "3"
    Public Const [UNSUPPORTED_SUBSCRIPTION_REQUEST_TYPE] As String = "4"
    Public Const [UNSUPPORTED_MARKET_DEPTH] As String = "5"
    Public Const [UNSUPPORTED_MDUPDATE_TYPE] As String = "6"
    Public Const [UNSUPPORTED_MDENTRY_TYPE] As String = "8"
    Public Const [MAXIMUM_LIMIT_EXCEEDED] As String = "9"
    Public Const [CHART_DATA_REQUESTS_NOT_ENABLED] As String = "10"
    Public Const [TRIAL_EXPIRED] As String = "11"


  End Class
  ''' <summary>
  ''' Bar period codes for chart data requests; TPO and TICKCHANGE sit beside the time-based
  ''' periods.
  ''' </summary>
  Class FixMarketDataChartType
    Public Const TICK As String = "0"
    Public Const SECOND As String = "1"
    Public Const MINUTE As String = "2"
    Public Const HOUR As String = "3"
    Public Const DAY As String = "4"
    Public Const TPO As String = "5"
    Public Const TICKCHANGE As String = "6"
  End Class
  ''' <summary>
  ''' Payload formats for market data: STANDARD ("-1"), digit codes for the CSV and T4 layouts, and
  ''' letters for the uncompressed, compressed and zlib variants.
  ''' </summary>
  Class FixMarketDataFormat

    Public Const STANDARD As String = "-1"
    Public Const CSV As String = "0"
    Public Const T4C As String = "1"
    Public Const T4BIN As String = "2"
    Public Const UNCOMPRESSED As String = "U"
    Public Const UNCOMPRESSED_ENCODED As String = "E"
    Public Const COMPRESSED As String = "C"
    Public Const COMPRESSED_ZLIB As String = "Y"
    Public Const COMPRESSEDTAGS As String = "T"
    Public Const COMPRESSEDTAGS_ZLIB As String = "Z"

  End Class
  ''' <summary>
  ''' SubscriptionRequestType values: "0" to "2" follow FIX (tag 263); the time-and-sales requests
  ''' and SUBSCRIBE_INCREMENTAL are custom, and NONE ("-1") marks the field as unset.
  ''' </summary>
  Class FixSubscriptionRequestType
    Public Const SNAPSHOT As String = "0"
    Public Const SUBSCRIBE As String = "1"
    Public Const UNSUBSCRIBE As String = "2"
    Public Const TIMEANDSALES_DATA As String = "3"
    Public Const TIMEANDSALES_DATA_BATCH As String = "4"
    Public Const TIMEANDSALES_DATA_CONTRACT As String = "5"
    Public Const TIMEANDSALES_DATA_DAY As String = "6"
    Public Const SUBSCRIBE_INCREMENTAL As String = "7"
    Public Const NONE As String = "-1"
  End Class
  Class FixResponseTransportType
    Public Const IN_BAND As String = "0"
    Public Const OUT_OF_BAND As String = "1"
    Public Const NONE As String = "-1"
  End Class
  ''' <summary>
  ''' Request type codes for security definition requests, plus REQUEST_CREATE_UDS ("5") for
  ''' defining a user strategy.
  ''' </summary>
  Class FixSecurityRequestType
    Public Const [REQUEST_SECURITY_IDENTITY_AND_SPECIFICATIONS] As String = "0"
    Public Const [REQUEST_SECURITY_IDENTITY_FOR_SPECIFICATIONS] As String = "1"
    Public Const [REQUEST_LIST_SECURITY_TYPES] As String = "2"
    Public Const [REQUEST_LIST_SECURITIES] As String = "3"
    Public Const [REQUEST_LIST_SECURITIES_INCLUDING_EXPIRED] As String = "4"
    Public Const REQUEST_CREATE_UDS As String = "5"

  End Class
  ''' <summary>
  ''' Security response codes; FixUDSResponseType reuses "2" and "5" from this list for accepted and
  ''' rejected strategies.
  ''' </summary>
  Class FixSecurityResponseType
    Public Const [ACCEPT_AS_IS] As String = "1"
    Public Const [ACCEPT_WITH_REVISIONS] As String = "2"
    Public Const [LIST_OF_SECURITY_TYPES_RETURNED_PER_REQUEST] As String = "3"
    Public Const [LIST_OF_SECURITIES_RETURNED_PER_REQUEST] As String = "4"
    Public Const [REJECT_SECURITY_PROPOSAL] As String = "5"
    Public Const [CANNOT_MATCH_SELECTION_CRITERIA] As String = "6"

  End Class
  Class FixMarketDataBookType
    Public Const TOP_OF_BOOK As String = "1"
    Public Const PRICE_DEPTH As String = "2"
    Public Const ORDER_DEPTH As String = "3"
  End Class
  ''' <summary>
  ''' PutOrCall codes: CALL is "1" and PUT "0", with NONE ("-1") for no option side.
  ''' </summary>
  Class FixOptionType
    Public Const [CALL] As String = "1"
    Public Const [PUT] As String = "0"
    Public Const NONE As String = "-1"
  End Class
  ''' <summary>
  ''' Side codes returned by both MsgBuySideToFIXSide overloads; NONE ("0") is their result for
  ''' anything other than buy or sell.
  ''' </summary>
  Class FixSideType

    Public Const BUY As String = "1"
    Public Const SELL As String = "2"
    Public Const NONE As String = "0"

  End Class
  ''' <summary>
  ''' SecurityType codes written by SecurityTypeInfo: a three-letter code per contract kind, with
  ''' NONE for anything it does not recognise.
  ''' </summary>
  Class FixSecurityType
    Public Const [FUTURE] As String = "FUT"
    Public Const [OPTION] As String = "OPT"
    Public Const [STOCK] As String = "STK"
    Public Const [SYNTHETIC] As String = "SYN"
    Public Const [BINARY_OPTION] As String = "BIN"
    Public Const [NONE] As String = "NONE"
  End Class
  Class FixSecuritySubType
    Public Const [UDS_COVERED] As String = "COVERED"
    Public Const [UDS_COMBO] As String = "COMBO"
  End Class

  ''' <summary>
  ''' Qualifiers for custom inquiry requests that select which user, account, order or fill data is
  ''' asked for; the ACCOUNT_ORDERS values split orders by state.
  ''' </summary>
  Class FixInquiryQualifier
    Public Const [USER_ACCOUNTS] As String = "0"
    Public Const [USER_EXCHANGES] As String = "1"
    Public Const [ACCOUNT_POSITIONS] As String = "2"
    Public Const [ORDER_HISTORY] As String = "3"
    Public Const [ACCOUNT_ORDERS] As String = "4"
    Public Const [ACCOUNT_ORDERS_WORKING] As String = "5"
    Public Const [ACCOUNT_ORDERS_CANCELED] As String = "6"
    Public Const [ACCOUNT_ORDERS_FILLED] As String = "7"
    Public Const [ACCOUNT_ORDERS_REJECTED] As String = "8"
    Public Const [ACCOUNT_ORDERS_SUSPENDED] As String = "9"
    Public Const [ACCOUNT_ORDERS_UNDETERMINED] As String = "10"
    Public Const [ACCOUNT_FILLS] As String = "11"
    Public Const [ACCOUNT_OVERNIGHTS] As String = "12"
    Public Const [USER_TRADERS] As String = "13"

  End Class
  ''' <summary>
  ''' OrdType codes. MARKET to STOP_LIMIT and MARKET_IF_TOUCHED use standard FIX codes, the other
  ''' letters carry custom meanings here, and MsgPriceTypeToOrderType and FIXOrderTypeToPriceType
  ''' map between them and PriceType.
  ''' </summary>
  Class FixOrderType

    Public Const [NONE] As String = "0"
    Public Const [MARKET] As String = "1"
    Public Const [LIMIT] As String = "2"
    Public Const [STOP] As String = "3"
    Public Const [STOP_LIMIT] As String = "4"
    Public Const [MARKET_IF_TOUCHED] As String = "J"
    Public Const [OVERNIGHT] As String = "O"
    Public Const [IMPORT] As String = "I"
    Public Const [BACKOFFICE] As String = "B"
    Public Const [PIT] As String = "T"
    Public Const [FLATTEN] As String = "F"
    Public Const [JOIN] As String = "N"
    Public Const [HIT] As String = "H"
    Public Const [RFQ] As String = "R"

  End Class
  ''' <summary>
  ''' TimeInForce codes; "5" is not defined here, and GOOD_TIL_DATE has no matching TimeType in
  ''' MsgTimeTypeToTimeInForce.
  ''' </summary>
  Class FixTimeInForce

    Public Const DAY As String = "0"
    Public Const [GOOD_TIL_CANCEL] As String = "1"
    Public Const [AT_THE_OPENING] As String = "2"
    Public Const [IMMEDIATE_OR_CANCEL] As String = "3"
    Public Const [FILL_OR_KILL] As String = "4"
    Public Const [GOOD_TIL_DATE] As String = "6"
    Public Const [AT_THE_CLOSE] As String = "7"

  End Class
  Class FixOpenClose

    Public Const [CLOSE] As String = "C"
    Public Const [OPEN] As String = "O"

  End Class
  Class FixCustomerOrFirm

    Public Const [CUSTOMER] As String = "0"
    Public Const [FIRM] As String = "1"

  End Class
  Class FixHandlingInstructions

    Public Const [AUTOMATED_EXECUTION_NO_INTERVENTION] As String = "1"
    Public Const [AUTOMATED_EXECUTION_INTERVENTION_OK] As String = "2"
    Public Const [MANUAL_ORDER] As String = "3"

  End Class
  ''' <summary>
  ''' Custom ExecTransType codes labelling positions carried in from overnight, back office or pit
  ''' sources; "1" is not defined.
  ''' </summary>
  Class FixExecTransType

    Public Const [OVERNIGHT_POSITION] As String = "0"
    Public Const [BACKOFFICE_POSITION] As String = "2"
    Public Const [PIT_POSITION] As String = "3"

  End Class
  ''' <summary>
  ''' OrdStatus codes. OrderStatusInfo writes these as literal strings rather than through these
  ''' constants, so both places must match when a code changes.
  ''' </summary>
  Class FixOrderStatus

    Public Const [NEW] As String = "0"
    Public Const [PARTIALLY_FILLED] As String = "1"
    Public Const [FILLED] As String = "2"
    Public Const [DONE_FOR_THE_DAY] As String = "3"
    Public Const [CANCELED] As String = "4"
    Public Const [REPLACED] As String = "5"
    Public Const [PENDING_CANCEL] As String = "6"
    Public Const [STOPPED] As String = "7"
    Public Const [REJECTED] As String = "8"
    Public Const [SUSPENDED] As String = "9"
    Public Const [PENDING_NEW] As String = "A"
    Public Const [CALCULATED] As String = "B"
    Public Const [EXPIRED] As String = "C"
    Public Const [ACCEPTED_FOR_BIDDING] As String = "D"
    Public Const [PENDING_REPLACE] As String = "E"
    Public Const [UNDETERMINED] As String = "X"
    Public Const [UNKNOWN] As String = "U"

  End Class
  ''' <summary>
  ''' ExecType codes; TRADE, TRADE_CORRECT, TRADE_CANCEL and ORDER_STATUS use the FIX 4.4 letters F
  ''' to I, and OrderStatusInfo writes the same letters as literals.
  ''' </summary>
  Class FixExecType

    Public Const [NEW] As String = "0"
    Public Const [DONE_FOR_THE_DAY] As String = "3"
    Public Const [CANCELED] As String = "4"
    Public Const [REPLACE] As String = "5"
    Public Const [PENDING_CANCEL] As String = "6"
    Public Const [STOPPED] As String = "7"
    Public Const [REJECTED] As String = "8"
    Public Const [SUSPENDED] As String = "9"
    Public Const [PENDING_NEW] As String = "A"
    Public Const [CALCULATED] As String = "B"
    Public Const [EXPIRED] As String = "C"
    Public Const [RESTATED] As String = "D"
    Public Const [PENDING_REPLACE] As String = "E"

    Public Const [TRADE] As String = "F"
    Public Const [TRADE_CORRECT] As String = "G"
    Public Const [TRADE_CANCEL] As String = "H"

    Public Const [ORDER_STATUS] As String = "I"

  End Class
  Class FixPartyRole

    Public Const [ORDER_ID] As String = "3"
    Public Const [CUSTOMER_ACCOUNT] As String = "24"
    Public Const [USER_EXCHANGE] As String = "22"

  End Class
  Class FixQuantityType
    Public Const [ACCOUNT_LIST] As String = "1"
    Public Const [ACCOUNT_DETAILS] As String = "2"
    Public Const [ACCOUNT_UPDATE] As String = "3"
    Public Const [ACCOUNT_POSITION_UPDATE] As String = "4"
    Public Const [ACCOUNT_NOTIFICATION] As String = "5"
    Public Const [EXCHANGE_NOTIFICATION] As String = "6"
    Public Const [MARKET_RFQ] As String = "7"
    Public Const [USER_TRADER] As String = "8"


  End Class
  ''' <summary>
  ''' MultiLegReportingType (tag 442): a single security, one leg of a multi-leg security, or the
  ''' multi-leg security as a whole.
  ''' </summary>
  Class FixMultiLegReportingType
    Public Const SINGLE_SECURITY As String = "1"
    Public Const INDIVIDUAL_LEG_OF_A_MULTI_LEG_SECURITY As String = "2"
    Public Const MULTI_LEG_SECURITY As String = "3"
  End Class
  Class FixActivationType
    Public Const IMMEDIATE As String = "1"
    Public Const AT_OR_ABOVE_TRADEPRICE As String = "2"
    Public Const AT_OR_BELOW_TRADEPRICE As String = "3"
    Public Const ON_MARKET_MODE As String = "4"
    Public Const AT_OR_AFTER_TIME As String = "5"
    Public Const QUEUE As String = "6"
  End Class

  ''' <summary>
  ''' Security status codes from "0" to "16"; the class mixes trading states with outcomes such as
  ''' REJECTED, NO_PERMISSION and SUCCESS.
  ''' </summary>
  Class FixSecurityStatus
    Public Const [UNDEFINED] As String = "0"
    Public Const [PRE_OPEN] As String = "1"
    Public Const [OPEN] As String = "2"
    Public Const [RESTRICTED_OPEN] As String = "3"
    Public Const [PRE_CLOSED] As String = "4"
    Public Const [CLOSED] As String = "5"
    Public Const [SUSPENDED] As String = "6"
    Public Const [HALTED] As String = "7"
    Public Const [FAILED] As String = "8"
    Public Const [PRE_CROSS] As String = "9"
    Public Const [CROSS] As String = "10"
    Public Const [EXPIRED] As String = "11"
    Public Const [REJECTED] As String = "12"
    Public Const [UNAVAILABLE] As String = "13"
    Public Const [NO_PERMISSION] As String = "14"
    Public Const [EXCEEDS_LIMIT] As String = "15"
    Public Const [SUCCESS] As String = "16"

  End Class
  ''' <summary>
  ''' ContingencyType codes; NONE ("0") is the value for an order with no contingency.
  ''' </summary>
  Class FixContingencyType
    Public Const [NONE] As String = "0"
    Public Const [OCO] As String = "1"
    Public Const [AUTO_OCO] As String = "2"
    Public Const [SPARK] As String = "3"
    Public Const [SYNTHETIC] As String = "4"
    Public Const [SPARK2] As String = "5"
    Public Const [CHAIN] As String = "6"
    Public Const [AUTO_OCO_P] As String = "7"
    Public Const [AUTO_OCOM] As String = "8"
    Public Const [AUTO_OCOM_P] As String = "9"
  End Class

  ''' <summary>
  ''' TickDirection (tag 274) values "0" to "3", with UNDEFINED ("-1") when no direction is known.
  ''' </summary>
  Class FixTickDirection
    Public Const [UNDEFINED] As String = "-1"
    Public Const [PLUS_TICK] As String = "0"
    Public Const [ZERO_PLUS_TICK] As String = "1"
    Public Const [MINUS_TICK] As String = "2"
    Public Const [ZERO_MINUS_TICK] As String = "3"
  End Class

  Class FixUDSResponseType
    Public Const REJECTED As String = "5"
    Public Const [ACCEPTED] As String = "2"
  End Class

  Class FixEventType
    Public Const DAY_CHANGE As String = "1"
    Public Const DAY_CHANGE_EXCEPTION As String = "2"
  End Class

  Class FixSecurityIDSource
    Public Const EXCHANGE As String = "8" ' Exchange Symbol
    Public Const MARKET_ASSIGNED As String = "M"
  End Class

  Class FixManualOrderIndicator
    Public Const MANUAL As String = "Y"
    Public Const ATS As String = "N"
  End Class

  Class FixPossResend
    Public Const YES As String = "Y"
    Public Const NO As String = "N"
  End Class

  Class FixMassStatusRequestType
    Public Const Market As String = "1"        'Exchange
    Public Const Contract As String = "3"      'Contract (given an appropriate Symbol as well)
    Public Const Exchange As String = "5"      'Trader Exchange
    Public Const All As String = "7"
  End Class

  Class FixOrdStatusReqType
    Public Const User As String = "100"
    Public Const Account As String = "101"
  End Class
#End Region

  ''' <summary>
  ''' Turns a T4 order status and the change that produced it into the FIX OrdStatus, ExecType and
  ''' text of an execution report. The status chooses the branch and the change refines it. Anything
  ''' a branch does not set keeps the defaults from the start of the constructor. All three
  ''' properties stay writable, so a caller can adjust the result afterwards.
  ''' </summary>
  Public Class OrderStatusInfo
    Private msOrderStatus As String = Nothing
    Private msExecType As String = Nothing
    Private msDescription As String = Nothing

    Public Sub New(ByVal poOrderStatus As OrderStatus, ByVal poOrderChange As OrderChange)
      ' Defaults for combinations no branch handles. For example, CancelPending with Trade keeps
      ' "X", "I" and the description "CancelPending, Trade", built from the two enum names.
      msOrderStatus = "X"
      msExecType = "I"
      msDescription = String.Format("{0}, {1}", poOrderStatus.ToString(), poOrderChange.ToString())

      Select Case poOrderStatus

        ' Working order: successful changes move it through the pending new, pending replace,
        ' pending cancel or fill codes. A failed or rejected revision or pull leaves OrdStatus at
        ' "0" with ExecType "8", because only that action was refused while the order itself still
        ' works.
        Case T4.OrderStatus.Pending
          Select Case poOrderChange
            Case OrderChange.SubmissionSuccess
              msOrderStatus = "0" ' New
              msExecType = "0" ' "Ack"
              msDescription = "SubmissionSuccess. Order is working"

            Case OrderChange.SubmissionRiskSuccess
              msOrderStatus = "A" ' "Pending New"
              msExecType = "A" ' "Ack"
              msDescription = "SubmissionRiskSuccess"

            Case OrderChange.SubmissionSent
              msOrderStatus = "A" '"Pending New"
              msExecType = "A" ' "Ack"
              msDescription = "SubmissionSent"

            Case OrderChange.RevisionRiskSuccess
              msOrderStatus = "E" ' Pending Replace
              msExecType = "E" ' Pending Replace
              msDescription = "RevisionRiskSuccess. Revision passed risk management"

            Case OrderChange.RevisionSent
              msOrderStatus = "E" ' Pending Replace
              msExecType = "E" ' Pending Replace
              msDescription = "RevisionSent. Revision was submitted to the exchange"

            Case OrderChange.RevisionSuccess
              msOrderStatus = "5" ' Replace
              msExecType = "5" ' Replace
              msDescription = "RevisionSuccess. Order has been revised"

            Case OrderChange.PullRiskSuccess
              msOrderStatus = "6" ' Pending Cancel
              msExecType = "6" ' Pending Cancel
              msDescription = "PullRiskSuccess. Pull passed risk management"

            Case OrderChange.PullSent
              msOrderStatus = "6" ' Pending Cancel
              msExecType = "6" ' Pending Cancel
              msDescription = "PullSent. Pull was submitted to the exchange"

            ' A fill reported while the order is Pending is taken as partial ("1"); in this
            ' constructor the full fill code "2" is set only for TradeCompleted under
            ' CancelPending.
            Case OrderChange.Trade
              msOrderStatus = "1" ' PartiallyFilled
              msExecType = "F" ' Fill
              msDescription = "Trade. Order has received a fill"

            ' A busted fill puts the order back to OrdStatus "0" with ExecType "H".
            Case OrderChange.TradeBusted
              msOrderStatus = "0" ' New
              msExecType = "H" ' Trade Cancel
              msDescription = "TradeBusted. Order has received a busted fill notification"

            Case OrderChange.StatusRequestSuccess
              msExecType = "I" ' Order Status
              msOrderStatus = "0" ' New
              msDescription = "StatusRequestSuccess. Status Request succeeded"

              'Pending on Risk Fail
            Case OrderChange.RevisionRiskFailed
              msDescription = "RevisionRiskFailed. Revision failed risk management (cash or clip)"
              msOrderStatus = "0"
              msExecType = "8"

            Case OrderChange.RevisionFailed
              msDescription = "RevisionFailed. Revision failed to send to the exchange (not logged in etc)"
              msOrderStatus = "0"
              msExecType = "8"

            Case OrderChange.RevisionRejected
              msDescription = "RevisionRejected. Submitted revision was rejected by the exchange"
              msExecType = "8"
              msOrderStatus = "0"


            Case OrderChange.PullRiskFailed
              msDescription = "PullRiskFailed. Pull failed risk management (cash or clip)"
              msOrderStatus = "0"
              msExecType = "8"

            Case OrderChange.PullFailed
              msDescription = "PullFailed. Pull failed to send to the exchange (not logged in etc)"
              msOrderStatus = "0"
              msExecType = "8"

            Case OrderChange.PullRejected
              msDescription = "PullRejected. Pull was rejected by the exchange, order state unchanged"
              msOrderStatus = "0"
              msExecType = "8"

            ' Any other change under Pending, including the status request failures, replaces the
            ' default description with "Activation pending" and reports a new, working order.
            Case Else  ' Activation Pending
              msDescription = "Activation pending"
              msOrderStatus = "0"
              msExecType = "0"

          End Select

        ' Only PullSuccess and TradeCompleted are mapped; every other change under CancelPending
        ' keeps the defaults set at the start of the constructor.
        Case T4.OrderStatus.CancelPending
          Select Case poOrderChange

            Case OrderChange.PullSuccess
              msOrderStatus = "4" ' Cancelled
              msExecType = "4" ' Cancelled
              msDescription = "PullSuccess. Order was pulled"

            Case OrderChange.TradeCompleted
              msOrderStatus = "2" '  Filled
              msExecType = "F" ' Fill
              msDescription = "TradeCompleted. Order has received a fill and has now completed"

          End Select


        ' Every change under Cancelled reports OrdStatus "8" and ExecType "8"; the inner Select
        ' only chooses the description.
        Case T4.OrderStatus.Cancelled
          msOrderStatus = "8" ' Rejected
          msExecType = "8" ' Rejected
          Select Case poOrderChange

            ' Changes listed here keep the codes set above and the default description built from
            ' the enum names.
            Case OrderChange.PullRiskSuccess, _
            OrderChange.PullSent, _
            OrderChange.RevisionRiskSuccess, _
            OrderChange.RevisionSent, _
            OrderChange.SubmissionRiskSuccess, _
            OrderChange.SubmissionSent, _
            OrderChange.StatusRequestSuccess

            Case OrderChange.SubmissionRiskRejected
              msDescription = "SubmissionRiskRejected.Order rejected by risk management (cash or clip)"

            Case OrderChange.SubmissionFailed
              msDescription = "SubmissionFailed. Submission to the exchange failed (not logged in, invalid params etc)"

            Case OrderChange.SubmissionRejected
              msDescription = "SubmissionRejected. Submitted order was rejected by the exchange"

            Case OrderChange.RevisionRiskFailed
              msDescription = "RevisionRiskFailed. Revision failed risk management (cash or clip)"

            Case OrderChange.RevisionFailed
              msDescription = "RevisionFailed. Revision failed to send to the exchange (not logged in etc)"

            Case OrderChange.RevisionRejected
              msDescription = "RevisionRejected. Submitted revision was rejected by the exchange"

            Case OrderChange.PullRiskFailed
              msDescription = "PullRiskFailed. Pull failed risk management (cash or clip)"

            Case OrderChange.PullFailed
              msDescription = "PullFailed. Pull failed to send to the exchange (not logged in etc)"

            Case OrderChange.PullRejected
              msDescription = "PullRejected. Pull was rejected by the exchange, order state unchanged"
              ' Shouldn't really occur but would be rejected with an order already pending into the market
            Case OrderChange.Failed
              msOrderStatus = "8" ' Rejected
              msDescription = "Failed. An unexpected error occurred processing the order"

            Case OrderChange.StatusRequestFailed
              msDescription = "StatusRequestFailed. Status Request failed to send to the exchange (not logged in etc)"

            Case OrderChange.StatusRequestRejected
              msDescription = "StatusRequestRejected. Status Request was rejected by the exchange, order state unchanged"

            Case OrderChange.StatusRequestRiskFailed
              msDescription = "StatusRequestRiskFailed. Status Request failed risk management (shouldn't occur)"

          End Select

        ' Held orders report "9" for both codes. The listed changes replace the description with
        ' their own name, other changes keep the enum-name default, and ". Order Held" is appended
        ' in every case, giving for instance "SubmissionSent. Order Held".
        Case T4.OrderStatus.Held
          Select Case poOrderChange
            Case OrderChange.RevisionRiskSuccess
              msDescription = "RevisionRiskSuccess"
            Case OrderChange.RevisionSent
              msDescription = "RevisionSent"
            Case OrderChange.PullRiskSuccess
              msDescription = "PullRiskSuccess"
            Case OrderChange.PullSent
              msDescription = "PullSent"
            Case OrderChange.SubmissionRiskSuccess
              msDescription = "SubmissionRiskSuccess"
            Case OrderChange.SubmissionSent
              msDescription = "SubmissionSent"
          End Select

          msDescription = msDescription & ". Order Held"
          msOrderStatus = "9"
          msExecType = "9"

        ' Every other status starts from OrdStatus "X" with ExecType "8". Submission successes
        ' turn both codes into "A" (pending new), submission failures and Failed set OrdStatus to
        ' "8", and the remaining failures change only the description.
        Case Else
          msOrderStatus = "X"
          msExecType = "8" ' Rejected
          Select Case poOrderChange

            ' These changes keep "X", "8" and the default description.
            Case OrderChange.PullRiskSuccess, _
            OrderChange.PullSent, _
            OrderChange.RevisionRiskSuccess, _
            OrderChange.RevisionSent, _
            OrderChange.StatusRequestSuccess

            Case OrderChange.SubmissionRiskSuccess
              msOrderStatus = "A" ' Pending New
              msExecType = "A" ' Pending New
              msDescription = "SubmissionRiskSuccess. Order passed risk management"

            Case OrderChange.SubmissionSent
              msOrderStatus = "A" ' Pending New
              msExecType = "A" ' Pending New
              msDescription = "SubmissionSent. Order was submitted to the exchange"

            Case OrderChange.SubmissionFailed
              msDescription = "SubmissionFailed. Submission to the exchange failed (not logged in, invalid params etc)"
              msOrderStatus = "8" ' Rejected
            Case OrderChange.SubmissionRejected
              msDescription = "SubmissionRejected. Submitted order was rejected by the exchange"
              msOrderStatus = "8" ' Rejected

            Case OrderChange.RevisionRiskFailed
              msDescription = "RevisionRiskFailed. Revision failed risk management (cash or clip)"

            Case OrderChange.RevisionFailed
              msDescription = "RevisionFailed. Revision failed to send to the exchange (not logged in etc)"

            Case OrderChange.RevisionRejected
              msDescription = "RevisionRejected. Submitted revision was rejected by the exchange"

            Case OrderChange.PullRiskFailed
              msDescription = "PullRiskFailed. Pull failed risk management (cash or clip)"

            Case OrderChange.PullFailed
              msDescription = "PullFailed. Pull failed to send to the exchange (not logged in etc)"

            Case OrderChange.PullRejected
              msDescription = "PullRejected. Pull was rejected by the exchange, order state unchanged"
              ' Shouldn't really occur but would be rejected with an order already pending into the market
            Case OrderChange.Failed
              msOrderStatus = "8" ' Rejected
              msDescription = "Failed. An unexpected error occurred processing the order"

            Case OrderChange.StatusRequestFailed
              msDescription = "StatusRequestFailed. Status Request failed to send to the exchange (not logged in etc)"

            Case OrderChange.StatusRequestRejected
              msDescription = "StatusRequestRejected. Status Request was rejected by the exchange, order state unchanged"

            Case OrderChange.StatusRequestRiskFailed
              msDescription = "StatusRequestRiskFailed. Status Request failed risk management (shouldn't occur)"

          End Select

      End Select

    End Sub

    Public Property OrderStatus() As String
      Get
        Return (msOrderStatus)
      End Get
      Set(ByVal value As String)
        msOrderStatus = value
      End Set
    End Property

    Public Property ExecType() As String
      Get
        Return (msExecType)
      End Get
      Set(ByVal value As String)
        msExecType = value
      End Set
    End Property

    Public Property Description() As String
      Get
        Return (msDescription)
      End Get
      Set(ByVal value As String)
        msDescription = value
      End Set
    End Property


  End Class

#Region "FIXTypes "

  ''' <summary>
  ''' Derives the FIX SecurityType and PutOrCall codes for a T4 contract type and, for option kinds,
  ''' keeps the strike list passed as semicolon-separated text. SecurityType always receives a code,
  ''' while PutOrCall stays Nothing unless the contract is a single call or put. The strike list can
  ''' be read by index or joined back into one string.
  ''' </summary>
  Public Class SecurityTypeInfo
    Private msSecurityType As String
    Private msPutOrCall As String
    Private msStrikes() As String = Nothing
    Const msStrikeSeparator As String = ";"

    Public Sub New(ByVal pContractType As ContractType, Optional ByVal psDetails As String = Nothing)
      msSecurityType = Nothing
      msPutOrCall = Nothing

      Select Case pContractType

        ' Option kinds share one branch: BinaryOption gets BIN and the strike kinds OPT. Only
        ' StrikeCall and StrikePut set PutOrCall, so StrikePutCall and BinaryOption leave it
        ' Nothing.
        Case ContractType.StrikeCall, ContractType.StrikePut, ContractType.StrikePutCall, ContractType.BinaryOption
          If pContractType = ContractType.BinaryOption Then
            msSecurityType = FIXUtil.FixSecurityType.BINARY_OPTION
          Else
            msSecurityType = FIXUtil.FixSecurityType.OPTION
          End If

          Select Case pContractType
            Case ContractType.StrikeCall
              msPutOrCall = FIXUtil.FixOptionType.CALL
            Case ContractType.StrikePut
              msPutOrCall = FIXUtil.FixOptionType.PUT
          End Select

          ' Strikes are read only for option kinds; details given with any other contract type are
          ' ignored. StringSplitOptions.None keeps empty entries, so "100;;200" stores three
          ' strikes with an empty middle one.
          If Not String.IsNullOrWhiteSpace(psDetails) Then
            msStrikes = psDetails.Split({msStrikeSeparator}, StringSplitOptions.None)
          End If

        Case ContractType.Future
          msSecurityType = FIXUtil.FixSecurityType.FUTURE

        Case ContractType.Stock
          msSecurityType = FIXUtil.FixSecurityType.STOCK

        Case ContractType.Synthetic
          msSecurityType = FIXUtil.FixSecurityType.SYNTHETIC

        Case Else
          msSecurityType = FIXUtil.FixSecurityType.NONE

      End Select
    End Sub

    Public Property SecurityType() As String
      Get
        Return (msSecurityType)
      End Get
      Set(ByVal value As String)
        msSecurityType = value
      End Set
    End Property

    Public Property PutOrCall() As String
      Get
        Return (msPutOrCall)
      End Get
      Set(ByVal value As String)
        msPutOrCall = value
      End Set
    End Property

    ''' <summary>
    ''' Count of stored strikes; with no strike list the getter ends without a Return and yields the
    ''' Integer default 0.
    ''' </summary>
    Public ReadOnly Property NumberOfStrikes() As Integer
      Get
        If msStrikes IsNot Nothing Then
          Return (msStrikes.Length)
        End If
      End Get
    End Property

    Public ReadOnly Property Strikes(ByVal piIndex As Integer) As String
      Get
        ' A negative or out-of-range index, or a missing list, gives Nothing instead of an
        ' exception.
        If msStrikes IsNot Nothing AndAlso piIndex > -1 AndAlso piIndex < msStrikes.Length Then
          Return (msStrikes(piIndex))
        Else
          Return (Nothing)
        End If
      End Get
    End Property

    ''' <summary>
    ''' Rejoins the strikes with ";" in their stored order, so text split in the constructor comes
    ''' back unchanged, empty entries included; gives Nothing when no strikes were stored.
    ''' </summary>
    Public ReadOnly Property Strikes() As String
      Get
        Dim lsStrikes As String = Nothing

        If msStrikes IsNot Nothing Then
          For i As Integer = 0 To msStrikes.Length - 1
            If i > 0 Then
              lsStrikes &= msStrikeSeparator
            End If
            lsStrikes &= msStrikes(i)
          Next
        End If

        Return (lsStrikes)
      End Get
    End Property

  End Class

#End Region

  ''' <summary>
  ''' Byte-level compression helpers: raw deflate through DeflateStream; a length-prefixed format
  ''' that splits data into blocks and compresses each through ZipUtil; and zlib framing that adds
  ''' or strips the two-byte header and four-byte Adler-32 trailer around a deflate stream. Errors
  ''' are traced and answered with whatever array was built so far, not thrown.
  ''' </summary>
  Public Class APICompression

    ''' <summary>
    ''' With blocking, compression writes an Int32 total length, an Int16 block count, then each
    ''' block's Int32 compressed length and bytes. Decompression reads the same layout and places
    ''' block i at offset i * 30000, so both sides must use the same block size and bBlocking
    ''' setting. pdblCompressionRatio is filled only when the caller passes a value other than -1.
    ''' </summary>
    Public Function CompressionZlib(ByVal pbUnOperated() As Byte, ByVal peCompressionLevel As System.IO.Compression.CompressionMode, Optional ByRef pdblCompressionRatio As Double = -1, Optional ByVal bBlocking As Boolean = True) As Byte()
      ' Payload compressed is prepended with 4bytes for int32 - which
      ' stores the length of the unoperated array in bytes
      ' Payload may be blocked.
      ' If bblocking = true - each payload is prepended with its int32 length
      Dim laCompressed() As Byte = New Byte() {}
      ' Block size in uncompressed bytes. The decompress branch computes output offsets from it,
      ' so data compressed with another value cannot be read back correctly.
      Dim liMaxBlockSize As Integer = 30000
      Try
        If peCompressionLevel = CompressionMode.Compress Then
          Using loMemoryStream As New System.IO.MemoryStream()
            Dim loBinaryWriter As New System.IO.BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8)
            If bBlocking Then
              loBinaryWriter.Write(pbUnOperated.Length) ' total length of data
            End If
            Dim lsPayloads As Short = 1
            If bBlocking Then
              ' Division is floating point and Int truncates, so 70000 bytes give Int(2.33 + 1) =
              ' 3 blocks of 30000, 30000 and 10000; an exact multiple such as 60000 also gives 3
              ' blocks, the last one empty. The count is stored as a Short.
              lsPayloads = Int((pbUnOperated.Length / liMaxBlockSize) + 1) ' number or blocks
            End If

            If bBlocking Then
              loBinaryWriter.Write(lsPayloads) '  num blocks
            End If
            Dim liPayloadLen As Integer = pbUnOperated.Length
            For i As Integer = 0 To lsPayloads - 1
              If bBlocking Then
                ' Length of block i is the smaller of the block size and the bytes left; for the
                ' empty trailing block it is 0.
                liPayloadLen = Math.Min(liMaxBlockSize, pbUnOperated.Length - (i * liMaxBlockSize))
              End If
              If liPayloadLen > 0 Then
                If Not bBlocking Then
                  ' Without blocking there is one payload, so the whole input is treated as a
                  ' single block at offset 0, and its length is passed to ZipUtil as the block
                  ' size.
                  liMaxBlockSize = pbUnOperated.Length
                End If
                Dim laToCompress(liPayloadLen - 1) As Byte
                Array.Copy(pbUnOperated, (i * liMaxBlockSize), laToCompress, 0, liPayloadLen)
                Dim laCompressedPayload() As Byte = ZipUtil.CompressBytes(laToCompress, liMaxBlockSize)
                If bBlocking Then
                  loBinaryWriter.Write(laCompressedPayload.Length)
                End If
                loBinaryWriter.Write(laCompressedPayload)
              Else
                ' An empty block is written as a zero length and nothing else; this also happens
                ' without blocking when the input is empty, so that output is four zero bytes.
                loBinaryWriter.Write(CInt(0))
              End If
            Next
            laCompressed = loMemoryStream.ToArray()
          End Using
          ' Ratio is compressed size over original size, so a value below 1 means the data shrank;
          ' the length check avoids dividing by zero.
          If pdblCompressionRatio <> -1 AndAlso pbUnOperated.Length > 0 Then
            pdblCompressionRatio = laCompressed.Length / pbUnOperated.Length
          End If
        Else
          Using loMemoryStream As New System.IO.MemoryStream(pbUnOperated)
            Dim loBinaryReader As New System.IO.BinaryReader(loMemoryStream, System.Text.Encoding.UTF8)
            Dim liTotalLen As Integer = 0
            If bBlocking Then
              liTotalLen = loBinaryReader.ReadInt32
            End If
            If bBlocking Then
              ' The output is sized from the stored total length before any block is read, and
              ' each decompressed block is copied in at offset i * liMaxBlockSize.
              ReDim laCompressed(liTotalLen - 1)
            End If
            Dim lsPayloads As Short = 1
            If bBlocking Then
              lsPayloads = loBinaryReader.ReadInt16
            End If

            For i As Integer = 0 To lsPayloads - 1
              ' Without blocking the whole input is one compressed payload, and the output array
              ' is resized to whatever ZipUtil returns.
              Dim liPayloadLen As Integer = pbUnOperated.Length
              If bBlocking Then
                liPayloadLen = loBinaryReader.ReadInt32
              End If
              ' Zero-length blocks, such as the empty trailing one written for exact multiples of
              ' the block size, are skipped.
              If liPayloadLen > 0 Then
                Dim laToDecompress() As Byte = loBinaryReader.ReadBytes(liPayloadLen)
                Dim laDecompressed As Byte() = (ZipUtil.UncompressBytes(laToDecompress, liMaxBlockSize, False))
                If Not bBlocking Then
                  ReDim laCompressed(laDecompressed.Length - 1)
                End If
                Array.Copy(laDecompressed, 0, laCompressed, (i * liMaxBlockSize), laDecompressed.Length)
              End If
            Next
          End Using

          If pdblCompressionRatio <> -1 AndAlso laCompressed.Length > 0 Then
            ' On decompression the ratio is compressed input over restored output, the same kind
            ' of figure the compress branch reports.
            pdblCompressionRatio = pbUnOperated.Length / laCompressed.Length
          End If

        End If

      Catch ex As Exception
        ' Failures go to the trace and are not rethrown; the caller receives an empty or partly
        ' filled array.
        System.Diagnostics.Trace.WriteLine("Decompression/Compression - Error: " & ex.ToString)
        Return laCompressed
      End Try

      Return laCompressed
    End Function

    ''' <summary>
    ''' Computes the Adler-32 sum used by zlib. S1 starts at 1 and adds each byte, S2 adds each new
    ''' S1, both modulo 65521, and the result has S2 in the high 16 bits and S1 in the low 16. For
    ''' the single byte 1, S1 = 2 and S2 = 2, giving 0x00020002. The four bytes are returned most
    ''' significant first, as a zlib trailer stores them.
    ''' </summary>
    Public Function CalculateAddler32BitCRC(ByVal pbytes() As Byte) As Byte()
      Dim S1 As UInteger = 1
      Dim S2 As UInteger = 0
      For Each bt As Byte In pbytes
        S1 = (S1 + bt) Mod 65521
        S2 = (S2 + S1) Mod 65521
      Next

      ' The UInteger reaches HostToNetworkOrder as a 64-bit Long, so on a little-endian host the
      ' swapped value's bytes are four zeros followed by the checksum in big-endian order; copying
      ' from index 4 takes those last four.
      Dim laVal As Byte() = System.BitConverter.GetBytes(
      System.Net.IPAddress.HostToNetworkOrder(
      BitConverter.ToUInt32(BitConverter.GetBytes(CType((S2 << 16) + S1, ULong)), 0)))

      Dim laCorrectEndian(3) As Byte
      Array.Copy(laVal, 4, laCorrectEndian, 0, 4)
      Return laCorrectEndian

    End Function

    ''' <summary>
    ''' Wraps a raw deflate stream in a zlib frame: header bytes 0x78 0x9C, the stream, then four
    ''' checksum bytes, so the output is six bytes longer than the input. The checksum is the one
    ''' supplied or, when none is given, CalculateAddler32BitCRC over pbaCompressed. Empty input
    ''' returns only the two header bytes.
    ''' </summary>
    Public Function FrameDeflateStreamForZLibDecompression(ByRef pbaCompressed() As Byte, Optional ByRef pbaAddlerCRC() As Byte = Nothing) As Byte()
      Dim laCRC(-1) As Byte

      If pbaAddlerCRC IsNot Nothing Then
        laCRC = pbaAddlerCRC
      Else
        laCRC = CalculateAddler32BitCRC(pbaCompressed)
      End If

      Dim laFramed() As Byte = {&H78, &H9C}

      If pbaCompressed.Length > 0 Then

        ' ReDim takes an upper bound, so length + 5 gives length + 6 elements: two for the header,
        ' the payload, and four for the trailer.
        ReDim Preserve laFramed(pbaCompressed.Length + 5)

        Array.Copy(pbaCompressed, 0, laFramed, 2, pbaCompressed.Length)

        ' The trailer fills the last four bytes; a supplied checksum array must hold at least four
        ' bytes.
        Array.Copy(laCRC, 0, laFramed, laFramed.Length - 4, 4)

      End If

      Return laFramed

    End Function

    ''' <summary>
    ''' Returns the deflate stream inside a zlib frame by parsing it with ZLibFrame; input that is
    ''' Nothing or shorter than seven bytes gives an empty array instead of an exception.
    ''' </summary>
    Public Function StripZLibFrameForDeflateDecompression(ByRef pbaCompressed() As Byte) As Byte()
      ' strips the 0x78 0x9c header and addler 32bit checksum
      ' see RFC1950 for details of the zlib frame
      Dim laRaw(-1) As Byte

      If pbaCompressed Is Nothing OrElse pbaCompressed.Length < 7 Then     ' minimum byte array has a two byte header, two byte payload, 4 byte ChkSum
        Return laRaw
      End If

      Dim loZLibFrame As New ZLibFrame(pbaCompressed)
      laRaw = loZLibFrame.DeflateStream
      Return laRaw

    End Function

    ''' <summary>
    ''' Raw deflate in either direction through System.IO.Compression.DeflateStream, with no header,
    ''' block layout or trailer. The compression ratio is filled as in CompressionZlib, and errors
    ''' are traced and return the array built so far.
    ''' </summary>
    Public Function Compression(ByVal pbUnOperated() As Byte, ByVal peCompressionLevel As System.IO.Compression.CompressionMode, Optional ByRef pdblCompressionRatio As Double = -1) As Byte()
      Dim laCompressed() As Byte = New Byte() {}
      Try
        If peCompressionLevel = CompressionMode.Compress Then
          Using loMemoryStream As New System.IO.MemoryStream()
            ' leaveOpen True keeps loMemoryStream usable after the deflate stream closes, so
            ' ToArray can read the finished output; closing the deflate stream first writes its
            ' final block.
            Using loDeflateStream As New System.IO.Compression.DeflateStream(loMemoryStream, peCompressionLevel, True)
              loDeflateStream.Write(pbUnOperated, 0, pbUnOperated.Length)
              loDeflateStream.Flush() ' FIX! prevents truncated zlib compress stream, requires a flush before close !
              loDeflateStream.Close()
            End Using
            laCompressed = loMemoryStream.ToArray()
          End Using
          If pdblCompressionRatio <> -1 AndAlso pbUnOperated.Length > 0 Then
            pdblCompressionRatio = laCompressed.Length / pbUnOperated.Length
          End If
        Else
          Dim loTargetMemoryStream As New System.IO.MemoryStream()
          Using loSourceMemoryStream As New System.IO.MemoryStream(pbUnOperated)
            Using loDeflateStream As New System.IO.Compression.DeflateStream(loSourceMemoryStream, peCompressionLevel, True)
              ' CopyTo consumes the whole compressed input, so the target can be read before the
              ' deflate stream is closed.
              loDeflateStream.CopyTo(loTargetMemoryStream)
              laCompressed = loTargetMemoryStream.ToArray()
              loDeflateStream.Flush()
              loDeflateStream.Close()
            End Using
            If pdblCompressionRatio <> -1 AndAlso laCompressed.Length > 0 Then
              pdblCompressionRatio = pbUnOperated.Length / laCompressed.Length
            End If
          End Using

        End If
      Catch ex As Exception
        System.Diagnostics.Trace.WriteLine("Decompression/Compression - Error: " & ex.ToString)
        Return laCompressed
      End Try
      Return laCompressed

    End Function

    ''' <summary>
    ''' Splits a zlib frame into its parts: the CMF and FLG header bytes, a four-byte dictionary id
    ''' when FDICT is set, the deflate stream, and the four-byte Adler-32 trailer. Callers read each
    ''' part through the properties below after construction or after calling Frame again.
    ''' </summary>
    Public Class ZLibFrame
      'ZLib stream frame is  0x78 0x9c (compression level defaulted - could be 
      ' 0x9c - default, 0xDA - max compression, 0x5E low compression)
      ' 4 bytes - check sum - Adler-32 checksum algorithm (RFC 1950)
      'http://www.ietf.org/rfc/rfc1950.txt.pdf
      Private mbaHeader(1) As Byte    ' Header fields CMF FLG
      Private mbaDictionary(3) As Byte
      Private mbCMF As Byte
      Private mbFLG As Byte
      Private mbCM As Byte 'mbCMF ~1111
      Private mbCINFO As Byte ' mbCMF ~11110000
      Private mbCHECKBITS As Byte '111111 FLG
      Private mbFDICT As Byte '100000 FLG
      Private mbFLEVEL As Byte '11000000 FLG
      Private mbaDeflateStream() As Byte
      Private mbaAddler32(3) As Byte 'checksum

      ''' <summary>
      ''' The default constructor parses only the standard header 0x78 0x9C, leaving DeflateStream
      ''' Nothing.
      ''' </summary>
      Public Sub New()
        Me.New(New Byte() {&H78, &H9C})
      End Sub

      Public Sub New(ByVal pbaZlibFrame() As Byte)
        Frame(pbaZlibFrame)
      End Sub

      Public Sub Frame(ByVal pbaZlibFrame() As Byte)
        mbaHeader = {pbaZlibFrame(0), pbaZlibFrame(1)}
        mbCMF = pbaZlibFrame(0)
        mbFLG = pbaZlibFrame(1)

        mbCM = CByte(mbCMF And &HF)
        ' The masks keep bits in place without shifting: 0x78 gives CM 8 and CINFO 0x70, not 7,
        ' and FLG 0x9C gives CHECKBITS 0x1C, FDICT 0 and FLEVEL 0x80.
        mbCINFO = CByte(mbCMF And &HF0)
        mbCHECKBITS = CByte(mbFLG And &H1F)
        mbFDICT = CByte(mbFLG And &H20)
        mbFLEVEL = CByte(mbFLG And &HC0)

        ' Only the header is read when nothing follows it; the dictionary and checksum arrays then
        ' keep their initial zero bytes.
        If pbaZlibFrame.Length > 2 Then
          Dim liStreamStart As Integer = 2

          ' Deflate length is the total minus two header bytes and four trailer bytes, and four
          ' fewer again with a dictionary id; a 10-byte frame without one holds a 4-byte stream
          ' starting at index 2.
          Dim liDeflateStreamLen As Integer = pbaZlibFrame.Length - liStreamStart - 4
          If mbFDICT <> 0 Then
            mbaDictionary = {pbaZlibFrame(2), pbaZlibFrame(3), pbaZlibFrame(4), pbaZlibFrame(5)}
            liStreamStart += 4
            liDeflateStreamLen -= 4
          End If

          ReDim mbaDeflateStream(liDeflateStreamLen - 1)

          Array.Copy(pbaZlibFrame, liStreamStart, mbaDeflateStream, 0, liDeflateStreamLen)
          ' The trailer is always taken from the last four bytes of the frame, whatever the
          ' computed stream length.
          Array.Copy(pbaZlibFrame, pbaZlibFrame.Length - 4, mbaAddler32, 0, 4)
        End If
      End Sub

      ''' <summary>
      ''' Returns the stored array itself, so a caller that changes its bytes changes this frame.
      ''' </summary>
      Public ReadOnly Property Header() As Byte()
        Get
          If mbaHeader IsNot Nothing Then
            Return mbaHeader
          End If
          Return Nothing
        End Get
      End Property
      Public ReadOnly Property Dictionary() As Byte()
        Get
          If mbaDictionary IsNot Nothing Then
            Return mbaDictionary
          End If
          Return Nothing
        End Get
      End Property
      Public ReadOnly Property DeflateStream() As Byte()
        Get
          If mbaDeflateStream IsNot Nothing Then
            Return mbaDeflateStream
          End If
          Return Nothing
        End Get
      End Property
      Public ReadOnly Property CRC() As Byte()
        Get
          If mbaAddler32 IsNot Nothing Then
            Return mbaAddler32
          End If
          Return Nothing
        End Get
      End Property
      Public ReadOnly Property CMF As Byte
        Get
          Return mbCMF
        End Get
      End Property

      Public ReadOnly Property FLG As Byte
        Get
          Return mbFLG
        End Get
      End Property

      Public ReadOnly Property CM As Byte
        Get
          Return mbCM
        End Get
      End Property

      Public ReadOnly Property CINFO As Byte
        Get
          Return mbCINFO
        End Get
      End Property

      Public ReadOnly Property CHECKBITS As Byte
        Get
          Return mbCHECKBITS
        End Get
      End Property
      Public ReadOnly Property FDICT As Byte
        Get
          Return mbFDICT
        End Get
      End Property

      Public ReadOnly Property FLEVEL As Byte
        Get
          Return mbFLEVEL
        End Get
      End Property

    End Class

  End Class

  ''' <summary>
  ''' Holds four latency figures for an order: API round trip, risk assessment, exchange submission
  ''' and exchange execution. The value -1 means a figure is not yet known. Complete becomes true
  ''' once none of them is -1, and every setter and Update recompute it.
  ''' </summary>
  Public Class ExecutionPerformance
    Private mbComplete As Boolean
    Private miAPIExecuted As Integer
    Private miRiskAssesed As Integer
    Private miExchangeSubmitted As Integer
    Private miExchangeExecuted As Integer

    Public Sub New()
      Clear()
    End Sub

    Public Sub New(ByVal poMsg As MsgFIXExecutionReport)
      Clear()
      Update(poMsg)
    End Sub

    ''' <summary>
    ''' Resets all four figures to the -1 sentinel and Complete to False; Update calls it before
    ''' parsing, so earlier values, APIRoundTrip included, are lost.
    ''' </summary>
    Friend Sub Clear()
      miAPIExecuted = -1
      miRiskAssesed = -1
      miExchangeSubmitted = -1
      miExchangeExecuted = -1
      mbComplete = False
    End Sub

    ''' <summary>
    ''' Reads space-separated figures from ExecutionInformation: the first is the risk time, the
    ''' second the exchange submission and the third the exchange execution, so "12 340 5600" sets
    ''' 12, 340 and 5600, and missing trailing values stay -1. APIRoundTrip is not in the text and
    ''' Update leaves it at -1, so Complete turns true only when a caller assigns it afterwards; the
    ''' return value is True only when text was parsed and Complete holds.
    ''' </summary>
    Friend Function Update(ByVal poMessage As MsgFIXExecutionReport) As Boolean
      Dim lbParsedLatency As Boolean = False
      If Not String.IsNullOrWhiteSpace(poMessage.ExecutionInformation) Then
        ' Clear runs only when text is present; with empty ExecutionInformation the earlier
        ' figures stay and only Complete is recomputed.
        Clear()
        ' Splitting on a single space turns double spaces into empty pieces, and CInt throws on an
        ' empty or non-numeric piece, so the text must be plain integers separated by single
        ' spaces.
        Dim laPerformance() As String = poMessage.ExecutionInformation.Split(Chr(&H20))
        If laPerformance.Length > 0 Then
          lbParsedLatency = True
          miRiskAssesed = CInt(laPerformance(0))
          If laPerformance.Length > 1 Then
            miExchangeSubmitted = CInt(laPerformance(1))
            If laPerformance.Length > 2 Then
              miExchangeExecuted = CInt(laPerformance(2))
            End If
          End If
        End If
      End If

      mbComplete = miAPIExecuted <> -1 AndAlso miRiskAssesed <> -1 AndAlso miExchangeSubmitted <> -1 AndAlso miExchangeExecuted <> -1

      Return (lbParsedLatency AndAlso mbComplete)

    End Function

    Public Property APIRoundTrip() As Integer
      Get
        Return (miAPIExecuted)
      End Get
      Set(ByVal value As Integer)
        miAPIExecuted = value
        ' Each setter recomputes Complete, so assigning APIRoundTrip after Update can complete the
        ' set.
        mbComplete = miAPIExecuted <> -1 AndAlso miRiskAssesed <> -1 AndAlso miExchangeSubmitted <> -1 AndAlso miExchangeExecuted <> -1
      End Set
    End Property

    Public Property RiskAssesedRoundTrip() As Integer
      Get
        Return (miRiskAssesed)
      End Get
      Set(ByVal value As Integer)
        miRiskAssesed = value
        mbComplete = miAPIExecuted <> -1 AndAlso miRiskAssesed <> -1 AndAlso miExchangeSubmitted <> -1 AndAlso miExchangeExecuted <> -1
      End Set
    End Property

    Public Property ExchangeSubmittedRoundTrip() As Integer
      Get
        Return (miExchangeSubmitted)
      End Get
      Set(ByVal value As Integer)
        miExchangeSubmitted = value
        mbComplete = miAPIExecuted <> -1 AndAlso miRiskAssesed <> -1 AndAlso miExchangeSubmitted <> -1 AndAlso miExchangeExecuted <> -1
      End Set
    End Property

    Public Property ExchangeExecutedRoundTrip() As Integer
      Get
        Return (miExchangeExecuted)
      End Get
      Set(ByVal value As Integer)
        miExchangeExecuted = value
        mbComplete = miAPIExecuted <> -1 AndAlso miRiskAssesed <> -1 AndAlso miExchangeSubmitted <> -1 AndAlso miExchangeExecuted <> -1
      End Set
    End Property

    Public ReadOnly Property Complete() As Boolean
      Get
        Return (mbComplete)
      End Get
    End Property


  End Class

End Class
