' Declares the public fields of three message classes whose other parts handle construction,
' binary encoding, parsing and XML tracing. Those parts reset every field here in InitMessageData,
' fill them in ParseMessageBytes and read them in BuildMessageBytes and BuildMessageXML. Nullable
' value types let a reset leave each field as Nothing.
Partial Class MsgEurexETIReplaceOrderSingleOrMultileg
    Inherits MsgEurexETIBase


    Public OrderID As UInt64?
    Public ClOrdID As UInt64?
    Public OrigClOrdID As UInt64?
    Public StopPx As Double?
    Public PartyIDClientID As UInt64?
    Public ExecutingTrader As UInt64?
    Public MatchInstCrossID As UInt32?
    Public ExpireDate As UInt32?
    Public TargetPartyIDSessionID As UInt32?
    Public TradingSessionSubID As Byte?
    Public OwnershipIndicator As Byte?
    Public ApplSeqIndicator As Byte?
    Public OrdType As Byte?
    Public PriceValidityCheckType As Byte?
    Public ValueCheckTypeValue As Byte?
    Public OrderOrigination As Byte?
    Public PartyIDTakeUpTradingFirm As String
    Public PartyIDOrderOriginationFirm As String
    Public PartyIDBeneficiary As String
    Public Account As String
    Public PartyIDPositionAccount As String
    Public PositionEffect As Char?
    Public PartyIDLocationID As String
    Public CustOrderHandlingInst As String
    Public ComplianceText As String
    Public FreeText1 As String
    Public FreeText2 As String
    Public FreeText3 As String
    Public FIXClOrdID As String
    Public PartyEndClientIdentification As String
    Public ExecutingTraderQualifier As Byte?
    Public PartyIDInvestmentDecisionMakerQualifier As Byte?
    Public PartyIDInvestmentDecisionMaker As UInt64?
    Public OrderAttributeLiquidityProvision As Byte?
    Public TradingCapacity As Byte?
    Public ProductComplex As Byte?
    Public SelfMatchPreventionInstruction As Byte?
    Public CrossMatchInstruction As Byte?
    Public MarketSegmentID As Int32?
    Public SecurityID As Int64?
    Public OrderQty As Double?
    Public Price As Double?
    Public Side As Byte?
    Public ExecInst As Byte?
    Public TimeInForce As Byte?
    Public CheckSumCorrection As UInt16?
    ''' <summary>
    ''' Holds the repeating leg group. Its Count is written as a one-byte counter in the middle of
    ''' the fixed fields, and parsing appends to this list, so the list must start empty.
    ''' </summary>
    Public LegOrds As List(Of ETILegOrd)
End Class
Partial Class MsgEurexETIRetransmit
    Inherits MsgEurexETIBase


    Public ApplBegSeqNum As UInt64?
    Public ApplEndSeqNum As UInt64?
    Public SubscriptionScope As UInt32?
    Public RefApplID As Byte?
End Class
Partial Class MsgEurexETIRetransmitOrderQuote
    Inherits MsgEurexETIBase


    Public SubscriptionScope As UInt32?
    Public RefApplID As Byte?
    ''' <summary>
    ''' An opaque 16-byte identifier that is written and read with an explicit length of 16 rather
    ''' than as a number; ApplEndMsgID follows the same rule.
    ''' </summary>
    Public ApplBegMsgID() As Byte
    Public ApplEndMsgID() As Byte
End Class
