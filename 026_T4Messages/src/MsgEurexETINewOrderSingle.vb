' Converts a new-order request between its public fields and the binary form for a range of
' message versions, and renders the fields as XML for tracing. BuildMessageBytes writes the
' request header and then the body fields in a fixed order chosen by MessageVersion, and
' ParseMessageBytes reads them back in the same order for the same version. InitMessageData sets
' every field to its start value, and BuildMessageXML writes all fields whatever the version. For
' any version, the field order, string widths and pad counts in the two Select blocks must match
' exactly, or every field after the first mismatch is read from the wrong offset.
Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' CLSCompliant(False) is needed because several public fields are unsigned (UInt64, UInt32), which
''' are not CLS-compliant types.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETINewOrderSingle : Inherits MsgEurexETIBase


        ''' <summary>
        ''' Price and StopPx are nullable so "not set" can be told apart from zero. They are always
        ''' passed through ETIWritePriceType and ETIReadPriceType, never the plain double helpers.
        ''' </summary>
        Public Price As System.Nullable(Of Double)
        Public StopPx As System.Nullable(Of Double)
        ''' <summary>
        ''' ClOrdID is written as a UInt64 in every version. FIXClOrdID is a separate string field
        ''' that only some versions carry.
        ''' </summary>
        Public ClOrdID As System.Nullable(Of UInt64)
        ''' <summary>
        ''' SecurityID is only written and read in versions 120 and later. Those versions drop
        ''' SimpleSecurityID from the layout.
        ''' </summary>
        Public SecurityID As System.Nullable(Of Int64)
        Public OrderQty As System.Nullable(Of Double)
        Public ExpireDate As System.Nullable(Of UInt32)
        Public MarketSegmentID As System.Nullable(Of Int32)
        ''' <summary>
        ''' SimpleSecurityID belongs to every layout up to version 111. Versions 120 and later omit
        ''' it, so it keeps its prior value when those versions are parsed.
        ''' </summary>
        Public SimpleSecurityID As System.Nullable(Of UInt32)
        ''' <summary>
        ''' MatchInstCrossID appears from version 30 on. In versions 30 to 111 it sits after
        ''' SimpleSecurityID, and from 120 on it follows MarketSegmentID.
        ''' </summary>
        Public MatchInstCrossID As System.Nullable(Of UInt32)
        ''' <summary>
        ''' Unlike its neighbours this is a plain Byte, so it always has a value. InitMessageData
        ''' gives it a starting number, and versions 121, 130, 131 and 140 send whatever it holds.
        ''' </summary>
        Public SelfMatchPreventionInstruction As Byte
        Public PartyIDTakeUpTradingFirm As String
        ''' <summary>
        ''' The width used for this string depends on the version: 3 in version 1 and 7 in every
        ''' later layout.
        ''' </summary>
        Public PartyIDOrderOriginationFirm As String
        Public PartyIDBeneficiary As String
        Public ApplSeqIndicator As System.Nullable(Of Byte)
        ''' <summary>
        ''' ProductComplex is only part of the layouts from version 120 on, where it follows
        ''' ApplSeqIndicator.
        ''' </summary>
        Public ProductComplex As System.Nullable(Of Byte)
        Public Side As System.Nullable(Of Byte)
        Public OrdType As System.Nullable(Of Byte)
        Public PriceValidityCheckType As System.Nullable(Of Byte)
        Public TimeInForce As System.Nullable(Of Byte)
        Public ExecInst As System.Nullable(Of Byte)
        Public TradingSessionSubID As System.Nullable(Of Byte)
        Public TradingCapacity As System.Nullable(Of Byte)
        ''' <summary>
        ''' OrderOrigination enters the layout at version 80 and sits between TradingCapacity and
        ''' the decision-maker qualifier in every later version.
        ''' </summary>
        Public OrderOrigination As System.Nullable(Of Byte)
        Public Account As String
        ''' <summary>
        ''' PositionEffect is a nullable Char handled by ETIWriteChar and ETIReadChar, and it is
        ''' placed right after Account in versions 1 and 2. From version 25 on it follows
        ''' PartyIDPositionAccount.
        ''' </summary>
        Public PositionEffect As System.Nullable(Of Char)
        ''' <summary>
        ''' RegulatoryText is only carried by versions 1 and 2. From version 25 on, the same 20-wide
        ''' slot near the end of the layout carries ComplianceText instead.
        ''' </summary>
        Public RegulatoryText As String
        Public ComplianceText As String
        Public FreeText1 As String
        Public FreeText2 As String
        Public FreeText3 As String
        ''' <summary>
        ''' RegulatoryID is only part of the version 2 layout, where it follows SimpleSecurityID.
        ''' </summary>
        Public RegulatoryID As System.Nullable(Of UInt32)
        ''' <summary>
        ''' ComplianceID is only sent by versions 25, 30, 40 and 50, right after ClOrdID. Version 60
        ''' replaces that slot with the three party and trader IDs.
        ''' </summary>
        Public ComplianceID As System.Nullable(Of UInt64)
        ''' <summary>
        ''' PartyIDLocationID (width 2) and CustOrderHandlingInst (width 1) are both present from
        ''' version 2 on, in that order, after PositionEffect.
        ''' </summary>
        Public PartyIDLocationID As String
        Public CustOrderHandlingInst As String
        ''' <summary>
        ''' The width of PartyIDPositionAccount changes with the version. It is 20 in versions 25
        ''' and 30, 32 from version 40 on, and it is absent in versions 1 and 2.
        ''' </summary>
        Public PartyIDPositionAccount As String
        ''' <summary>
        ''' These three UInt64 IDs first appear in version 60, taking ComplianceID's place after
        ''' ClOrdID. From version 120 on they follow SecurityID instead.
        ''' </summary>
        Public PartyIDClientID As System.Nullable(Of UInt64)
        Public PartyIDInvestmentDecisionMaker As System.Nullable(Of UInt64)
        Public ExecutingTrader As System.Nullable(Of UInt64)
        ''' <summary>
        ''' ValueCheckTypeValue, OrderAttributeLiquidityProvision and OrderAttributeRiskReduction
        ''' join in version 60, as consecutive bytes after PriceValidityCheckType.
        ''' </summary>
        Public ValueCheckTypeValue As System.Nullable(Of Byte)
        Public OrderAttributeLiquidityProvision As System.Nullable(Of Byte)
        Public OrderAttributeRiskReduction As System.Nullable(Of Byte)
        ''' <summary>
        ''' The two qualifier bytes are added in version 60 after TradingCapacity. From version 80
        ''' on, OrderOrigination sits between TradingCapacity and them.
        ''' </summary>
        Public PartyIDInvestmentDecisionMakerQualifier As System.Nullable(Of Byte)
        Public ExecutingTraderQualifier As System.Nullable(Of Byte)
        ''' <summary>
        ''' FIXClOrdID is a width-20 string in versions 60 to 130 and 140. Version 131 leaves it out
        ''' and uses a larger pad.
        ''' </summary>
        Public FIXClOrdID As String
        ''' <summary>
        ''' PartyEndClientIdentification has width 5 in version 111 and width 20 from version 120
        ''' on.
        ''' </summary>
        Public PartyEndClientIdentification As String
        ''' <summary>
        ''' CrossMatchInstruction is only in the version 140 layout, directly after
        ''' SelfMatchPreventionInstruction.
        ''' </summary>
        Public CrossMatchInstruction As System.Nullable(Of Byte)

    ''' <summary>
    ''' Passes the fixed message type and category to the base. Fields are filled later, either by
    ''' the caller or by parsing.
    ''' </summary>
    Public Sub New()
        MyBase.New(Messages.MessageType.EurexETINewOrderSingle, Messages.MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Passes the version and raw bytes to the base constructor, with the same type and category as
    ''' the parameterless form. MessageVersion, which both BuildMessageBytes and ParseMessageBytes
    ''' switch on, therefore comes from piMessageVersion.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(Messages.MessageType.EurexETINewOrderSingle, Messages.MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Initialize fields to default value
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' The base fields are reset first, so the header state is settled before this class clears
        ' its own fields.
        MyBase.InitMessageData()
                    ' Nullable fields set to Nothing have no value, and string fields set to
                    ' Nothing hold a null reference. Neither is the same as zero or an empty
                    ' string.
                    Price = Nothing 
                    StopPx = Nothing 
                    ClOrdID = Nothing 
                    SecurityID = Nothing 
                    OrderQty = Nothing 
                    ExpireDate = Nothing 
                    MarketSegmentID = Nothing 
                    SimpleSecurityID = Nothing 
                    MatchInstCrossID = Nothing 
                                        ' SelfMatchPreventionInstruction cannot be Nothing, so it
                                        ' gets a concrete start value. Versions 121 and later send
                                        ' this number unless the caller changes it.
                                        SelfMatchPreventionInstruction = CByte(100) 
                                        PartyIDTakeUpTradingFirm = Nothing
                                        PartyIDOrderOriginationFirm = Nothing
                                        PartyIDBeneficiary = Nothing
                    ApplSeqIndicator = Nothing 
                    ProductComplex = Nothing 
                    Side = Nothing 
                    OrdType = Nothing 
                    PriceValidityCheckType = Nothing 
                    TimeInForce = Nothing 
                    ExecInst = Nothing 
                    TradingSessionSubID = Nothing 
                    TradingCapacity = Nothing 
                    OrderOrigination = Nothing 
                                        Account = Nothing
                    PositionEffect = Nothing 
                                        RegulatoryText = Nothing
                                        ComplianceText = Nothing
                                        FreeText1 = Nothing
                                        FreeText2 = Nothing
                                        FreeText3 = Nothing
                    RegulatoryID = Nothing 
                    ComplianceID = Nothing 
                                        PartyIDLocationID = Nothing
                                        CustOrderHandlingInst = Nothing
                                        PartyIDPositionAccount = Nothing
                    PartyIDClientID = Nothing 
                    PartyIDInvestmentDecisionMaker = Nothing 
                    ExecutingTrader = Nothing 
                    ValueCheckTypeValue = Nothing 
                    OrderAttributeLiquidityProvision = Nothing 
                    OrderAttributeRiskReduction = Nothing 
                    PartyIDInvestmentDecisionMakerQualifier = Nothing 
                    ExecutingTraderQualifier = Nothing 
                                        FIXClOrdID = Nothing
                                        PartyEndClientIdentification = Nothing
                    CrossMatchInstruction = Nothing 
    End Sub

    ''' <summary>
    ''' Serialize message to bytes
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' The writer appends to an in-memory stream, and the whole stream is returned at the end.
        ' BinaryWriter uses the given encoding for any string or char it writes itself.
        Dim oMemoryStream As New MemoryStream()
        Dim oWriter As New BinaryWriter(oMemoryStream, System.Text.UTF8Encoding.UTF8)

        ' MessageVersion picks one of the fixed layouts below. A version that matches no Case
        ' writes nothing at all, not even the header, so the function then returns an empty array.
        Select case MessageVersion
            ' Version 1 layout. The header always comes first, followed by the body fields in
            ' exactly the order that the version 1 branch of ParseMessageBytes reads them.
            Case 1

                ' Header
                WriteRequestHeader(oWriter)

            ' In versions 1 to 61 StopPx follows Price directly and OrderQty comes after ClOrdID.
            ' From version 70 on, OrderQty moves up to sit between Price and StopPx.
            ETIWritePriceType(oWriter, Price)
            ETIWritePriceType(oWriter, StopPx)
            ETIWriteUInt64(oWriter, ClOrdID)
            ETIWriteQty(oWriter, OrderQty)
            ETIWriteLocalMktDate(oWriter, ExpireDate)
            ETIWriteInt32(oWriter, MarketSegmentID)
            ETIWriteUInt32(oWriter, SimpleSecurityID)
            ' The number after each string is the width passed to ETIWriteString. ETIReadString
            ' must be given the same number for the same version: 5, 3 and 9 here.
            ETIWriteString(oWriter, PartyIDTakeUpTradingFirm, 5)
            ETIWriteString(oWriter, PartyIDOrderOriginationFirm, 3)
            ETIWriteString(oWriter, PartyIDBeneficiary, 9)
            ETIWriteUInt8(oWriter, ApplSeqIndicator)
            ETIWriteUInt8(oWriter, Side)
            ETIWriteUInt8(oWriter, OrdType)
            ETIWriteUInt8(oWriter, PriceValidityCheckType)
            ETIWriteUInt8(oWriter, TimeInForce)
            ETIWriteUInt8(oWriter, ExecInst)
            ETIWriteUInt8(oWriter, TradingSessionSubID)
            ETIWriteUInt8(oWriter, TradingCapacity)
            ETIWriteString(oWriter, Account, 2)
            ETIWriteChar(oWriter, PositionEffect)
            ETIWriteString(oWriter, RegulatoryText, 20)
            ETIWriteString(oWriter, FreeText1, 12)
            ETIWriteString(oWriter, FreeText2, 12)
            ETIWriteString(oWriter, FreeText3, 12)
            ' A pad of 4 ends the version 1 body. The pad counts differ between versions as fields
            ' are added or removed before them, so they must change together with the layout.
            ETIWritePad(oWriter, 4)


            ' Version 2 adds RegulatoryID, widens PartyIDOrderOriginationFirm from 3 to 7, and
            ' adds PartyIDLocationID and CustOrderHandlingInst after PositionEffect.
            Case 2

                ' Header
                WriteRequestHeader(oWriter)

            ETIWritePriceType(oWriter, Price)
            ETIWritePriceType(oWriter, StopPx)
            ETIWriteUInt64(oWriter, ClOrdID)
            ETIWriteQty(oWriter, OrderQty)
            ETIWriteLocalMktDate(oWriter, ExpireDate)
            ETIWriteInt32(oWriter, MarketSegmentID)
            ETIWriteUInt32(oWriter, SimpleSecurityID)
            ' In version 2 only, RegulatoryID goes right after SimpleSecurityID.
            ETIWriteUInt32(oWriter, RegulatoryID)
            ETIWriteString(oWriter, PartyIDTakeUpTradingFirm, 5)
            ' The width is 7 from version 2 on. Writing 3 here would shift every later field
            ' relative to what the version 2 parse expects.
            ETIWriteString(oWriter, PartyIDOrderOriginationFirm, 7)
            ETIWriteString(oWriter, PartyIDBeneficiary, 9)
            ETIWriteUInt8(oWriter, ApplSeqIndicator)
            ETIWriteUInt8(oWriter, Side)
            ETIWriteUInt8(oWriter, OrdType)
            ETIWriteUInt8(oWriter, PriceValidityCheckType)
            ETIWriteUInt8(oWriter, TimeInForce)
            ETIWriteUInt8(oWriter, ExecInst)
            ETIWriteUInt8(oWriter, TradingSessionSubID)
            ETIWriteUInt8(oWriter, TradingCapacity)
            ETIWriteString(oWriter, Account, 2)
            ETIWriteChar(oWriter, PositionEffect)
            ' PartyIDLocationID and CustOrderHandlingInst first appear here and keep this position
            ' after PositionEffect in all later versions.
            ETIWriteString(oWriter, PartyIDLocationID, 2)
            ETIWriteString(oWriter, CustOrderHandlingInst, 1)
            ETIWriteString(oWriter, RegulatoryText, 20)
            ETIWriteString(oWriter, FreeText1, 12)
            ETIWriteString(oWriter, FreeText2, 12)
            ETIWriteString(oWriter, FreeText3, 12)
            ' Version 2 ends with a pad of 1 rather than 4.
            ETIWritePad(oWriter, 1)


            ' Version 25 drops RegulatoryID, adds ComplianceID after ClOrdID and
            ' PartyIDPositionAccount after Account, and swaps RegulatoryText for ComplianceText.
            Case 25

                ' Header
                WriteRequestHeader(oWriter)

            ETIWritePriceType(oWriter, Price)
            ETIWritePriceType(oWriter, StopPx)
            ETIWriteUInt64(oWriter, ClOrdID)
            ' ComplianceID is written between ClOrdID and OrderQty in versions 25 to 50.
            ETIWriteUInt64(oWriter, ComplianceID)
            ETIWriteQty(oWriter, OrderQty)
            ETIWriteLocalMktDate(oWriter, ExpireDate)
            ETIWriteInt32(oWriter, MarketSegmentID)
            ETIWriteUInt32(oWriter, SimpleSecurityID)
            ETIWriteString(oWriter, PartyIDTakeUpTradingFirm, 5)
            ETIWriteString(oWriter, PartyIDOrderOriginationFirm, 7)
            ETIWriteString(oWriter, PartyIDBeneficiary, 9)
            ETIWriteUInt8(oWriter, ApplSeqIndicator)
            ETIWriteUInt8(oWriter, Side)
            ETIWriteUInt8(oWriter, OrdType)
            ETIWriteUInt8(oWriter, PriceValidityCheckType)
            ETIWriteUInt8(oWriter, TimeInForce)
            ETIWriteUInt8(oWriter, ExecInst)
            ETIWriteUInt8(oWriter, TradingSessionSubID)
            ETIWriteUInt8(oWriter, TradingCapacity)
            ETIWriteString(oWriter, Account, 2)
            ' PartyIDPositionAccount has width 20 in versions 25 and 30 only.
            ETIWriteString(oWriter, PartyIDPositionAccount, 20)
            ETIWriteChar(oWriter, PositionEffect)
            ETIWriteString(oWriter, PartyIDLocationID, 2)
            ETIWriteString(oWriter, CustOrderHandlingInst, 1)
            ' ComplianceText takes the 20-wide slot that RegulatoryText used in versions 1 and 2.
            ' RegulatoryText is not written from here on.
            ETIWriteString(oWriter, ComplianceText, 20)
            ETIWriteString(oWriter, FreeText1, 12)
            ETIWriteString(oWriter, FreeText2, 12)
            ETIWriteString(oWriter, FreeText3, 12)
            ETIWritePad(oWriter, 1)


            ' Version 30 is version 25 plus MatchInstCrossID after SimpleSecurityID, with a larger
            ' closing pad.
            Case 30

                ' Header
                WriteRequestHeader(oWriter)

            ETIWritePriceType(oWriter, Price)
            ETIWritePriceType(oWriter, StopPx)
            ETIWriteUInt64(oWriter, ClOrdID)
            ETIWriteUInt64(oWriter, ComplianceID)
            ETIWriteQty(oWriter, OrderQty)
            ETIWriteLocalMktDate(oWriter, ExpireDate)
            ETIWriteInt32(oWriter, MarketSegmentID)
            ETIWriteUInt32(oWriter, SimpleSecurityID)
            ' MatchInstCrossID is added here and stays in every later layout.
            ETIWriteUInt32(oWriter, MatchInstCrossID)
            ETIWriteString(oWriter, PartyIDTakeUpTradingFirm, 5)
            ETIWriteString(oWriter, PartyIDOrderOriginationFirm, 7)
            ETIWriteString(oWriter, PartyIDBeneficiary, 9)
            ETIWriteUInt8(oWriter, ApplSeqIndicator)
            ETIWriteUInt8(oWriter, Side)
            ETIWriteUInt8(oWriter, OrdType)
            ETIWriteUInt8(oWriter, PriceValidityCheckType)
            ETIWriteUInt8(oWriter, TimeInForce)
            ETIWriteUInt8(oWriter, ExecInst)
            ETIWriteUInt8(oWriter, TradingSessionSubID)
            ETIWriteUInt8(oWriter, TradingCapacity)
            ETIWriteString(oWriter, Account, 2)
            ETIWriteString(oWriter, PartyIDPositionAccount, 20)
            ETIWriteChar(oWriter, PositionEffect)
            ETIWriteString(oWriter, PartyIDLocationID, 2)
            ETIWriteString(oWriter, CustOrderHandlingInst, 1)
            ETIWriteString(oWriter, ComplianceText, 20)
            ETIWriteString(oWriter, FreeText1, 12)
            ETIWriteString(oWriter, FreeText2, 12)
            ETIWriteString(oWriter, FreeText3, 12)
            ' The pad grows from 1 (version 25) to 5 here, after MatchInstCrossID is added.
            ETIWritePad(oWriter, 5)


            ' Versions 40 and 50 share one layout. It differs from version 30 only in the width of
            ' PartyIDPositionAccount and in the closing pad.
            Case 40, 50

                ' Header
                WriteRequestHeader(oWriter)

            ETIWritePriceType(oWriter, Price)
            ETIWritePriceType(oWriter, StopPx)
            ETIWriteUInt64(oWriter, ClOrdID)
            ETIWriteUInt64(oWriter, ComplianceID)
            ETIWriteQty(oWriter, OrderQty)
            ETIWriteLocalMktDate(oWriter, ExpireDate)
            ETIWriteInt32(oWriter, MarketSegmentID)
            ETIWriteUInt32(oWriter, SimpleSecurityID)
            ETIWriteUInt32(oWriter, MatchInstCrossID)
            ETIWriteString(oWriter, PartyIDTakeUpTradingFirm, 5)
            ETIWriteString(oWriter, PartyIDOrderOriginationFirm, 7)
            ETIWriteString(oWriter, PartyIDBeneficiary, 9)
            ETIWriteUInt8(oWriter, ApplSeqIndicator)
            ETIWriteUInt8(oWriter, Side)
            ETIWriteUInt8(oWriter, OrdType)
            ETIWriteUInt8(oWriter, PriceValidityCheckType)
            ETIWriteUInt8(oWriter, TimeInForce)
            ETIWriteUInt8(oWriter, ExecInst)
            ETIWriteUInt8(oWriter, TradingSessionSubID)
            ETIWriteUInt8(oWriter, TradingCapacity)
            ETIWriteString(oWriter, Account, 2)
            ' Width 32 is used from version 40 on. Versions 40 and 50 also end with a pad of 1
            ' instead of 5.
            ETIWriteString(oWriter, PartyIDPositionAccount, 32)
            ETIWriteChar(oWriter, PositionEffect)
            ETIWriteString(oWriter, PartyIDLocationID, 2)
            ETIWriteString(oWriter, CustOrderHandlingInst, 1)
            ETIWriteString(oWriter, ComplianceText, 20)
            ETIWriteString(oWriter, FreeText1, 12)
            ETIWriteString(oWriter, FreeText2, 12)
            ETIWriteString(oWriter, FreeText3, 12)
            ETIWritePad(oWriter, 1)


            ' Versions 60 and 61 drop ComplianceID and add client, decision-maker and trader IDs,
            ' three attribute bytes, two qualifier bytes and FIXClOrdID.
            Case 60, 61

                ' Header
                WriteRequestHeader(oWriter)

            ETIWritePriceType(oWriter, Price)
            ETIWritePriceType(oWriter, StopPx)
            ETIWriteUInt64(oWriter, ClOrdID)
            ' These three UInt64 fields take the place of ComplianceID, between ClOrdID and
            ' OrderQty.
            ETIWriteUInt64(oWriter, PartyIDClientID)
            ETIWriteUInt64(oWriter, PartyIDInvestmentDecisionMaker)
            ETIWriteUInt64(oWriter, ExecutingTrader)
            ETIWriteQty(oWriter, OrderQty)
            ETIWriteLocalMktDate(oWriter, ExpireDate)
            ETIWriteInt32(oWriter, MarketSegmentID)
            ETIWriteUInt32(oWriter, SimpleSecurityID)
            ETIWriteUInt32(oWriter, MatchInstCrossID)
            ETIWriteString(oWriter, PartyIDTakeUpTradingFirm, 5)
            ETIWriteString(oWriter, PartyIDOrderOriginationFirm, 7)
            ETIWriteString(oWriter, PartyIDBeneficiary, 9)
            ETIWriteUInt8(oWriter, ApplSeqIndicator)
            ETIWriteUInt8(oWriter, Side)
            ETIWriteUInt8(oWriter, OrdType)
            ETIWriteUInt8(oWriter, PriceValidityCheckType)
            ' The three new one-byte fields go between PriceValidityCheckType and TimeInForce.
            ETIWriteUInt8(oWriter, ValueCheckTypeValue)
            ETIWriteUInt8(oWriter, OrderAttributeLiquidityProvision)
            ETIWriteUInt8(oWriter, OrderAttributeRiskReduction)
            ETIWriteUInt8(oWriter, TimeInForce)
            ETIWriteUInt8(oWriter, ExecInst)
            ETIWriteUInt8(oWriter, TradingSessionSubID)
            ETIWriteUInt8(oWriter, TradingCapacity)
            ' The decision-maker qualifier and the trader qualifier follow TradingCapacity, in
            ' that order.
            ETIWriteUInt8(oWriter, PartyIDInvestmentDecisionMakerQualifier)
            ETIWriteUInt8(oWriter, ExecutingTraderQualifier)
            ETIWriteString(oWriter, Account, 2)
            ETIWriteString(oWriter, PartyIDPositionAccount, 32)
            ETIWriteChar(oWriter, PositionEffect)
            ETIWriteString(oWriter, PartyIDLocationID, 2)
            ETIWriteString(oWriter, CustOrderHandlingInst, 1)
            ETIWriteString(oWriter, ComplianceText, 20)
            ETIWriteString(oWriter, FreeText1, 12)
            ETIWriteString(oWriter, FreeText2, 12)
            ETIWriteString(oWriter, FreeText3, 12)
            ' FIXClOrdID closes the body for versions 60 and 61. No pad is written after it.
            ETIWriteString(oWriter, FIXClOrdID, 20)


            ' Versions 70 and 71 keep the version 60 field set but move OrderQty to right after
            ' Price, and they end with a pad of 4.
            Case 70, 71

                ' Header
                WriteRequestHeader(oWriter)

            ETIWritePriceType(oWriter, Price)
            ' OrderQty now sits between Price and StopPx. Every version from here on keeps this
            ' order in both build and parse.
            ETIWriteQty(oWriter, OrderQty)
            ETIWritePriceType(oWriter, StopPx)
            ETIWriteUInt64(oWriter, ClOrdID)
            ETIWriteUInt64(oWriter, PartyIDClientID)
            ETIWriteUInt64(oWriter, PartyIDInvestmentDecisionMaker)
            ETIWriteUInt64(oWriter, ExecutingTrader)
            ETIWriteLocalMktDate(oWriter, ExpireDate)
            ETIWriteInt32(oWriter, MarketSegmentID)
            ETIWriteUInt32(oWriter, SimpleSecurityID)
            ETIWriteUInt32(oWriter, MatchInstCrossID)
            ETIWriteString(oWriter, PartyIDTakeUpTradingFirm, 5)
            ETIWriteString(oWriter, PartyIDOrderOriginationFirm, 7)
            ETIWriteString(oWriter, PartyIDBeneficiary, 9)
            ETIWriteUInt8(oWriter, ApplSeqIndicator)
            ETIWriteUInt8(oWriter, Side)
            ETIWriteUInt8(oWriter, OrdType)
            ETIWriteUInt8(oWriter, PriceValidityCheckType)
            ETIWriteUInt8(oWriter, ValueCheckTypeValue)
            ETIWriteUInt8(oWriter, OrderAttributeLiquidityProvision)
            ETIWriteUInt8(oWriter, OrderAttributeRiskReduction)
            ETIWriteUInt8(oWriter, TimeInForce)
            ETIWriteUInt8(oWriter, ExecInst)
            ETIWriteUInt8(oWriter, TradingSessionSubID)
            ETIWriteUInt8(oWriter, TradingCapacity)
            ETIWriteUInt8(oWriter, PartyIDInvestmentDecisionMakerQualifier)
            ETIWriteUInt8(oWriter, ExecutingTraderQualifier)
            ETIWriteString(oWriter, Account, 2)
            ETIWriteString(oWriter, PartyIDPositionAccount, 32)
            ETIWriteChar(oWriter, PositionEffect)
            ETIWriteString(oWriter, PartyIDLocationID, 2)
            ETIWriteString(oWriter, CustOrderHandlingInst, 1)
            ETIWriteString(oWriter, ComplianceText, 20)
            ETIWriteString(oWriter, FreeText1, 12)
            ETIWriteString(oWriter, FreeText2, 12)
            ETIWriteString(oWriter, FreeText3, 12)
            ETIWriteString(oWriter, FIXClOrdID, 20)
            ' A pad of 4 follows FIXClOrdID in versions 70 and 71, where versions 60 and 61 had
            ' none.
            ETIWritePad(oWriter, 4)


            ' Seven versions share this layout. It is the version 70 layout with OrderOrigination
            ' added, and it ends with a pad of 3.
            Case 80, 81, 90, 91, 100, 101, 110

                ' Header
                WriteRequestHeader(oWriter)

            ETIWritePriceType(oWriter, Price)
            ETIWriteQty(oWriter, OrderQty)
            ETIWritePriceType(oWriter, StopPx)
            ETIWriteUInt64(oWriter, ClOrdID)
            ETIWriteUInt64(oWriter, PartyIDClientID)
            ETIWriteUInt64(oWriter, PartyIDInvestmentDecisionMaker)
            ETIWriteUInt64(oWriter, ExecutingTrader)
            ETIWriteLocalMktDate(oWriter, ExpireDate)
            ETIWriteInt32(oWriter, MarketSegmentID)
            ETIWriteUInt32(oWriter, SimpleSecurityID)
            ETIWriteUInt32(oWriter, MatchInstCrossID)
            ETIWriteString(oWriter, PartyIDTakeUpTradingFirm, 5)
            ETIWriteString(oWriter, PartyIDOrderOriginationFirm, 7)
            ETIWriteString(oWriter, PartyIDBeneficiary, 9)
            ETIWriteUInt8(oWriter, ApplSeqIndicator)
            ETIWriteUInt8(oWriter, Side)
            ETIWriteUInt8(oWriter, OrdType)
            ETIWriteUInt8(oWriter, PriceValidityCheckType)
            ETIWriteUInt8(oWriter, ValueCheckTypeValue)
            ETIWriteUInt8(oWriter, OrderAttributeLiquidityProvision)
            ETIWriteUInt8(oWriter, OrderAttributeRiskReduction)
            ETIWriteUInt8(oWriter, TimeInForce)
            ETIWriteUInt8(oWriter, ExecInst)
            ETIWriteUInt8(oWriter, TradingSessionSubID)
            ETIWriteUInt8(oWriter, TradingCapacity)
            ' OrderOrigination is inserted between TradingCapacity and the decision-maker
            ' qualifier.
            ETIWriteUInt8(oWriter, OrderOrigination)
            ETIWriteUInt8(oWriter, PartyIDInvestmentDecisionMakerQualifier)
            ETIWriteUInt8(oWriter, ExecutingTraderQualifier)
            ETIWriteString(oWriter, Account, 2)
            ETIWriteString(oWriter, PartyIDPositionAccount, 32)
            ETIWriteChar(oWriter, PositionEffect)
            ETIWriteString(oWriter, PartyIDLocationID, 2)
            ETIWriteString(oWriter, CustOrderHandlingInst, 1)
            ETIWriteString(oWriter, ComplianceText, 20)
            ETIWriteString(oWriter, FreeText1, 12)
            ETIWriteString(oWriter, FreeText2, 12)
            ETIWriteString(oWriter, FreeText3, 12)
            ETIWriteString(oWriter, FIXClOrdID, 20)
            ' The pad drops from 4 to 3 now that OrderOrigination is written earlier in the body.
            ETIWritePad(oWriter, 3)


            ' Version 111 appends PartyEndClientIdentification at width 5 after FIXClOrdID.
            Case 111

                ' Header
                WriteRequestHeader(oWriter)

            ETIWritePriceType(oWriter, Price)
            ETIWriteQty(oWriter, OrderQty)
            ETIWritePriceType(oWriter, StopPx)
            ETIWriteUInt64(oWriter, ClOrdID)
            ETIWriteUInt64(oWriter, PartyIDClientID)
            ETIWriteUInt64(oWriter, PartyIDInvestmentDecisionMaker)
            ETIWriteUInt64(oWriter, ExecutingTrader)
            ETIWriteLocalMktDate(oWriter, ExpireDate)
            ETIWriteInt32(oWriter, MarketSegmentID)
            ETIWriteUInt32(oWriter, SimpleSecurityID)
            ETIWriteUInt32(oWriter, MatchInstCrossID)
            ETIWriteString(oWriter, PartyIDTakeUpTradingFirm, 5)
            ETIWriteString(oWriter, PartyIDOrderOriginationFirm, 7)
            ETIWriteString(oWriter, PartyIDBeneficiary, 9)
            ETIWriteUInt8(oWriter, ApplSeqIndicator)
            ETIWriteUInt8(oWriter, Side)
            ETIWriteUInt8(oWriter, OrdType)
            ETIWriteUInt8(oWriter, PriceValidityCheckType)
            ETIWriteUInt8(oWriter, ValueCheckTypeValue)
            ETIWriteUInt8(oWriter, OrderAttributeLiquidityProvision)
            ETIWriteUInt8(oWriter, OrderAttributeRiskReduction)
            ETIWriteUInt8(oWriter, TimeInForce)
            ETIWriteUInt8(oWriter, ExecInst)
            ETIWriteUInt8(oWriter, TradingSessionSubID)
            ETIWriteUInt8(oWriter, TradingCapacity)
            ETIWriteUInt8(oWriter, OrderOrigination)
            ETIWriteUInt8(oWriter, PartyIDInvestmentDecisionMakerQualifier)
            ETIWriteUInt8(oWriter, ExecutingTraderQualifier)
            ETIWriteString(oWriter, Account, 2)
            ETIWriteString(oWriter, PartyIDPositionAccount, 32)
            ETIWriteChar(oWriter, PositionEffect)
            ETIWriteString(oWriter, PartyIDLocationID, 2)
            ETIWriteString(oWriter, CustOrderHandlingInst, 1)
            ETIWriteString(oWriter, ComplianceText, 20)
            ETIWriteString(oWriter, FreeText1, 12)
            ETIWriteString(oWriter, FreeText2, 12)
            ETIWriteString(oWriter, FreeText3, 12)
            ETIWriteString(oWriter, FIXClOrdID, 20)
            ' In version 111 the identification field has width 5 and is followed by a pad of 6,
            ' so the two together pass 11, compared with 3 for the pad alone in version 110.
            ETIWriteString(oWriter, PartyEndClientIdentification, 5)
            ETIWritePad(oWriter, 6)


            ' Version 120 adds SecurityID and ProductComplex, drops SimpleSecurityID, and widens
            ' PartyEndClientIdentification to 20.
            Case 120

                ' Header
                WriteRequestHeader(oWriter)

            ETIWritePriceType(oWriter, Price)
            ETIWriteQty(oWriter, OrderQty)
            ETIWritePriceType(oWriter, StopPx)
            ETIWriteUInt64(oWriter, ClOrdID)
            ' SecurityID is written as a signed 64-bit value after ClOrdID. SimpleSecurityID is no
            ' longer written, so MatchInstCrossID now directly follows MarketSegmentID.
            ETIWriteInt64(oWriter, SecurityID)
            ETIWriteUInt64(oWriter, PartyIDClientID)
            ETIWriteUInt64(oWriter, PartyIDInvestmentDecisionMaker)
            ETIWriteUInt64(oWriter, ExecutingTrader)
            ETIWriteLocalMktDate(oWriter, ExpireDate)
            ETIWriteInt32(oWriter, MarketSegmentID)
            ETIWriteUInt32(oWriter, MatchInstCrossID)
            ETIWriteString(oWriter, PartyIDTakeUpTradingFirm, 5)
            ETIWriteString(oWriter, PartyIDOrderOriginationFirm, 7)
            ETIWriteString(oWriter, PartyIDBeneficiary, 9)
            ETIWriteUInt8(oWriter, ApplSeqIndicator)
            ' ProductComplex sits between ApplSeqIndicator and Side from this version on.
            ETIWriteUInt8(oWriter, ProductComplex)
            ETIWriteUInt8(oWriter, Side)
            ETIWriteUInt8(oWriter, OrdType)
            ETIWriteUInt8(oWriter, PriceValidityCheckType)
            ETIWriteUInt8(oWriter, ValueCheckTypeValue)
            ETIWriteUInt8(oWriter, OrderAttributeLiquidityProvision)
            ETIWriteUInt8(oWriter, OrderAttributeRiskReduction)
            ETIWriteUInt8(oWriter, TimeInForce)
            ETIWriteUInt8(oWriter, ExecInst)
            ETIWriteUInt8(oWriter, TradingSessionSubID)
            ETIWriteUInt8(oWriter, TradingCapacity)
            ETIWriteUInt8(oWriter, OrderOrigination)
            ETIWriteUInt8(oWriter, PartyIDInvestmentDecisionMakerQualifier)
            ETIWriteUInt8(oWriter, ExecutingTraderQualifier)
            ETIWriteString(oWriter, Account, 2)
            ETIWriteString(oWriter, PartyIDPositionAccount, 32)
            ETIWriteChar(oWriter, PositionEffect)
            ETIWriteString(oWriter, PartyIDLocationID, 2)
            ETIWriteString(oWriter, CustOrderHandlingInst, 1)
            ETIWriteString(oWriter, ComplianceText, 20)
            ETIWriteString(oWriter, FreeText1, 12)
            ETIWriteString(oWriter, FreeText2, 12)
            ETIWriteString(oWriter, FreeText3, 12)
            ETIWriteString(oWriter, FIXClOrdID, 20)
            ' Width 20 plus a pad of 2 ends version 120, where version 111 had width 5 plus a pad
            ' of 6.
            ETIWriteString(oWriter, PartyEndClientIdentification, 20)
            ETIWritePad(oWriter, 2)


            ' Versions 121 and 130 are version 120 plus SelfMatchPreventionInstruction after
            ' MatchInstCrossID, with the closing pad cut from 2 to 1.
            Case 121, 130

                ' Header
                WriteRequestHeader(oWriter)

            ETIWritePriceType(oWriter, Price)
            ETIWriteQty(oWriter, OrderQty)
            ETIWritePriceType(oWriter, StopPx)
            ETIWriteUInt64(oWriter, ClOrdID)
            ETIWriteInt64(oWriter, SecurityID)
            ETIWriteUInt64(oWriter, PartyIDClientID)
            ETIWriteUInt64(oWriter, PartyIDInvestmentDecisionMaker)
            ETIWriteUInt64(oWriter, ExecutingTrader)
            ETIWriteLocalMktDate(oWriter, ExpireDate)
            ETIWriteInt32(oWriter, MarketSegmentID)
            ETIWriteUInt32(oWriter, MatchInstCrossID)
            ' SelfMatchPreventionInstruction is a plain Byte, so it always has a value. If the
            ' caller never set it, the start value from InitMessageData goes out.
            ETIWriteUInt8(oWriter, SelfMatchPreventionInstruction)
            ETIWriteString(oWriter, PartyIDTakeUpTradingFirm, 5)
            ETIWriteString(oWriter, PartyIDOrderOriginationFirm, 7)
            ETIWriteString(oWriter, PartyIDBeneficiary, 9)
            ETIWriteUInt8(oWriter, ApplSeqIndicator)
            ETIWriteUInt8(oWriter, ProductComplex)
            ETIWriteUInt8(oWriter, Side)
            ETIWriteUInt8(oWriter, OrdType)
            ETIWriteUInt8(oWriter, PriceValidityCheckType)
            ETIWriteUInt8(oWriter, ValueCheckTypeValue)
            ETIWriteUInt8(oWriter, OrderAttributeLiquidityProvision)
            ETIWriteUInt8(oWriter, OrderAttributeRiskReduction)
            ETIWriteUInt8(oWriter, TimeInForce)
            ETIWriteUInt8(oWriter, ExecInst)
            ETIWriteUInt8(oWriter, TradingSessionSubID)
            ETIWriteUInt8(oWriter, TradingCapacity)
            ETIWriteUInt8(oWriter, OrderOrigination)
            ETIWriteUInt8(oWriter, PartyIDInvestmentDecisionMakerQualifier)
            ETIWriteUInt8(oWriter, ExecutingTraderQualifier)
            ETIWriteString(oWriter, Account, 2)
            ETIWriteString(oWriter, PartyIDPositionAccount, 32)
            ETIWriteChar(oWriter, PositionEffect)
            ETIWriteString(oWriter, PartyIDLocationID, 2)
            ETIWriteString(oWriter, CustOrderHandlingInst, 1)
            ETIWriteString(oWriter, ComplianceText, 20)
            ETIWriteString(oWriter, FreeText1, 12)
            ETIWriteString(oWriter, FreeText2, 12)
            ETIWriteString(oWriter, FreeText3, 12)
            ETIWriteString(oWriter, FIXClOrdID, 20)
            ETIWriteString(oWriter, PartyEndClientIdentification, 20)
            ' After one more byte is added earlier in the body, the pad shrinks by one, from 2 in
            ' version 120 to 1 here.
            ETIWritePad(oWriter, 1)


            ' Version 131 matches version 130 except that FIXClOrdID is left out and the closing
            ' pad is 5.
            Case 131

                ' Header
                WriteRequestHeader(oWriter)

            ETIWritePriceType(oWriter, Price)
            ETIWriteQty(oWriter, OrderQty)
            ETIWritePriceType(oWriter, StopPx)
            ETIWriteUInt64(oWriter, ClOrdID)
            ETIWriteInt64(oWriter, SecurityID)
            ETIWriteUInt64(oWriter, PartyIDClientID)
            ETIWriteUInt64(oWriter, PartyIDInvestmentDecisionMaker)
            ETIWriteUInt64(oWriter, ExecutingTrader)
            ETIWriteLocalMktDate(oWriter, ExpireDate)
            ETIWriteInt32(oWriter, MarketSegmentID)
            ETIWriteUInt32(oWriter, MatchInstCrossID)
            ETIWriteUInt8(oWriter, SelfMatchPreventionInstruction)
            ETIWriteString(oWriter, PartyIDTakeUpTradingFirm, 5)
            ETIWriteString(oWriter, PartyIDOrderOriginationFirm, 7)
            ETIWriteString(oWriter, PartyIDBeneficiary, 9)
            ETIWriteUInt8(oWriter, ApplSeqIndicator)
            ETIWriteUInt8(oWriter, ProductComplex)
            ETIWriteUInt8(oWriter, Side)
            ETIWriteUInt8(oWriter, OrdType)
            ETIWriteUInt8(oWriter, PriceValidityCheckType)
            ETIWriteUInt8(oWriter, ValueCheckTypeValue)
            ETIWriteUInt8(oWriter, OrderAttributeLiquidityProvision)
            ETIWriteUInt8(oWriter, OrderAttributeRiskReduction)
            ETIWriteUInt8(oWriter, TimeInForce)
            ETIWriteUInt8(oWriter, ExecInst)
            ETIWriteUInt8(oWriter, TradingSessionSubID)
            ETIWriteUInt8(oWriter, TradingCapacity)
            ETIWriteUInt8(oWriter, OrderOrigination)
            ETIWriteUInt8(oWriter, PartyIDInvestmentDecisionMakerQualifier)
            ETIWriteUInt8(oWriter, ExecutingTraderQualifier)
            ETIWriteString(oWriter, Account, 2)
            ETIWriteString(oWriter, PartyIDPositionAccount, 32)
            ETIWriteChar(oWriter, PositionEffect)
            ETIWriteString(oWriter, PartyIDLocationID, 2)
            ETIWriteString(oWriter, CustOrderHandlingInst, 1)
            ETIWriteString(oWriter, ComplianceText, 20)
            ETIWriteString(oWriter, FreeText1, 12)
            ETIWriteString(oWriter, FreeText2, 12)
            ETIWriteString(oWriter, FreeText3, 12)
            ' With FIXClOrdID gone, PartyEndClientIdentification follows FreeText3 directly. The
            ' pad then goes from 1 to 5: 20 + 20 + 1 = 41 in version 130 becomes 20 + 5 = 25 here.
            ETIWriteString(oWriter, PartyEndClientIdentification, 20)
            ETIWritePad(oWriter, 5)


            ' Version 140 restores FIXClOrdID, adds CrossMatchInstruction, and writes no closing
            ' pad.
            Case 140

                ' Header
                WriteRequestHeader(oWriter)

            ETIWritePriceType(oWriter, Price)
            ETIWriteQty(oWriter, OrderQty)
            ETIWritePriceType(oWriter, StopPx)
            ETIWriteUInt64(oWriter, ClOrdID)
            ETIWriteInt64(oWriter, SecurityID)
            ETIWriteUInt64(oWriter, PartyIDClientID)
            ETIWriteUInt64(oWriter, PartyIDInvestmentDecisionMaker)
            ETIWriteUInt64(oWriter, ExecutingTrader)
            ETIWriteLocalMktDate(oWriter, ExpireDate)
            ETIWriteInt32(oWriter, MarketSegmentID)
            ETIWriteUInt32(oWriter, MatchInstCrossID)
            ETIWriteUInt8(oWriter, SelfMatchPreventionInstruction)
            ' CrossMatchInstruction follows SelfMatchPreventionInstruction and is written only in
            ' this version.
            ETIWriteUInt8(oWriter, CrossMatchInstruction)
            ETIWriteString(oWriter, PartyIDTakeUpTradingFirm, 5)
            ETIWriteString(oWriter, PartyIDOrderOriginationFirm, 7)
            ETIWriteString(oWriter, PartyIDBeneficiary, 9)
            ETIWriteUInt8(oWriter, ApplSeqIndicator)
            ETIWriteUInt8(oWriter, ProductComplex)
            ETIWriteUInt8(oWriter, Side)
            ETIWriteUInt8(oWriter, OrdType)
            ETIWriteUInt8(oWriter, PriceValidityCheckType)
            ETIWriteUInt8(oWriter, ValueCheckTypeValue)
            ETIWriteUInt8(oWriter, OrderAttributeLiquidityProvision)
            ETIWriteUInt8(oWriter, OrderAttributeRiskReduction)
            ETIWriteUInt8(oWriter, TimeInForce)
            ETIWriteUInt8(oWriter, ExecInst)
            ETIWriteUInt8(oWriter, TradingSessionSubID)
            ETIWriteUInt8(oWriter, TradingCapacity)
            ETIWriteUInt8(oWriter, OrderOrigination)
            ETIWriteUInt8(oWriter, PartyIDInvestmentDecisionMakerQualifier)
            ETIWriteUInt8(oWriter, ExecutingTraderQualifier)
            ETIWriteString(oWriter, Account, 2)
            ETIWriteString(oWriter, PartyIDPositionAccount, 32)
            ETIWriteChar(oWriter, PositionEffect)
            ETIWriteString(oWriter, PartyIDLocationID, 2)
            ETIWriteString(oWriter, CustOrderHandlingInst, 1)
            ETIWriteString(oWriter, ComplianceText, 20)
            ETIWriteString(oWriter, FreeText1, 12)
            ETIWriteString(oWriter, FreeText2, 12)
            ETIWriteString(oWriter, FreeText3, 12)
            ETIWriteString(oWriter, FIXClOrdID, 20)
            ' Version 140 ends with PartyEndClientIdentification and no pad, one byte field more
            ' than version 130, which ended with a pad of 1.
            ETIWriteString(oWriter, PartyEndClientIdentification, 20)

        End Select

        ' ToArray copies the whole stream contents, header and body, whatever the current stream
        ' position.
        Return oMemoryStream.ToArray()
    End Function

    ''' <summary>
    ''' Parse message from byte array
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' The reader works over the caller's array in place. Every read moves one shared position
        ' forward, so the read order below fixes which bytes each field gets.
        Dim oMemoryStream As New MemoryStream(pbData)
        Dim oReader As New BinaryReader(oMemoryStream, System.Text.UTF8Encoding.UTF8)

        ' MessageVersion must be the version the bytes were built with. A version with no matching
        ' Case reads nothing and leaves every field as it was.
        Select Case MessageVersion

            ' Version 1 parse. It must stay in step with the version 1 branch of
            ' BuildMessageBytes.
            Case 1

                ' Header
                ReadRequestHeader(oReader)

        ' Fields that a version's layout leaves out are not assigned in that branch, so they keep
        ' whatever values they held before the call.
        Price = ETIReadPriceType(oReader)
        StopPx = ETIReadPriceType(oReader)
        ClOrdID = ETIReadUInt64(oReader)
        OrderQty = ETIReadQty(oReader)
        ExpireDate = ETIReadLocalMktDate(oReader)
        MarketSegmentID = ETIReadInt32(oReader)
        SimpleSecurityID = ETIReadUInt32(oReader)
        PartyIDTakeUpTradingFirm = ETIReadString(oReader, 5)
        ' Width 3 only for version 1. Every later version reads 7 here.
        PartyIDOrderOriginationFirm = ETIReadString(oReader, 3)
        PartyIDBeneficiary = ETIReadString(oReader, 9)
        ApplSeqIndicator = ETIReadUInt8(oReader)
        Side = ETIReadUInt8(oReader)
        OrdType = ETIReadUInt8(oReader)
        PriceValidityCheckType = ETIReadUInt8(oReader)
        TimeInForce = ETIReadUInt8(oReader)
        ExecInst = ETIReadUInt8(oReader)
        TradingSessionSubID = ETIReadUInt8(oReader)
        TradingCapacity = ETIReadUInt8(oReader)
        Account = ETIReadString(oReader, 2)
        PositionEffect = ETIReadChar(oReader)
        RegulatoryText = ETIReadString(oReader, 20)
        FreeText1 = ETIReadString(oReader, 12)
        FreeText2 = ETIReadString(oReader, 12)
        FreeText3 = ETIReadString(oReader, 12)
        ' The pad is read and discarded so the reader's position ends where the writer's did. The
        ' method reads only as far as the chosen layout goes and does not look at any further
        ' bytes in pbData.
        ETIReadPad(oReader, 4)

            ' Version 2 parse. It reads RegulatoryID, the wider origination-firm field, and the
            ' location and handling fields.
            Case 2

                ' Header
                ReadRequestHeader(oReader)

        Price = ETIReadPriceType(oReader)
        StopPx = ETIReadPriceType(oReader)
        ClOrdID = ETIReadUInt64(oReader)
        OrderQty = ETIReadQty(oReader)
        ExpireDate = ETIReadLocalMktDate(oReader)
        MarketSegmentID = ETIReadInt32(oReader)
        SimpleSecurityID = ETIReadUInt32(oReader)
        ' RegulatoryID is read only in this version, so it stays as it was for every other
        ' version.
        RegulatoryID = ETIReadUInt32(oReader)
        PartyIDTakeUpTradingFirm = ETIReadString(oReader, 5)
        PartyIDOrderOriginationFirm = ETIReadString(oReader, 7)
        PartyIDBeneficiary = ETIReadString(oReader, 9)
        ApplSeqIndicator = ETIReadUInt8(oReader)
        Side = ETIReadUInt8(oReader)
        OrdType = ETIReadUInt8(oReader)
        PriceValidityCheckType = ETIReadUInt8(oReader)
        TimeInForce = ETIReadUInt8(oReader)
        ExecInst = ETIReadUInt8(oReader)
        TradingSessionSubID = ETIReadUInt8(oReader)
        TradingCapacity = ETIReadUInt8(oReader)
        Account = ETIReadString(oReader, 2)
        PositionEffect = ETIReadChar(oReader)
        PartyIDLocationID = ETIReadString(oReader, 2)
        CustOrderHandlingInst = ETIReadString(oReader, 1)
        RegulatoryText = ETIReadString(oReader, 20)
        FreeText1 = ETIReadString(oReader, 12)
        FreeText2 = ETIReadString(oReader, 12)
        FreeText3 = ETIReadString(oReader, 12)
        ETIReadPad(oReader, 1)

            ' Version 25 parse. ComplianceID comes after ClOrdID and PartyIDPositionAccount (width
            ' 20) comes after Account.
            Case 25

                ' Header
                ReadRequestHeader(oReader)

        Price = ETIReadPriceType(oReader)
        StopPx = ETIReadPriceType(oReader)
        ClOrdID = ETIReadUInt64(oReader)
        ' ComplianceID is read in versions 25 to 50 only.
        ComplianceID = ETIReadUInt64(oReader)
        OrderQty = ETIReadQty(oReader)
        ExpireDate = ETIReadLocalMktDate(oReader)
        MarketSegmentID = ETIReadInt32(oReader)
        SimpleSecurityID = ETIReadUInt32(oReader)
        PartyIDTakeUpTradingFirm = ETIReadString(oReader, 5)
        PartyIDOrderOriginationFirm = ETIReadString(oReader, 7)
        PartyIDBeneficiary = ETIReadString(oReader, 9)
        ApplSeqIndicator = ETIReadUInt8(oReader)
        Side = ETIReadUInt8(oReader)
        OrdType = ETIReadUInt8(oReader)
        PriceValidityCheckType = ETIReadUInt8(oReader)
        TimeInForce = ETIReadUInt8(oReader)
        ExecInst = ETIReadUInt8(oReader)
        TradingSessionSubID = ETIReadUInt8(oReader)
        TradingCapacity = ETIReadUInt8(oReader)
        Account = ETIReadString(oReader, 2)
        PartyIDPositionAccount = ETIReadString(oReader, 20)
        PositionEffect = ETIReadChar(oReader)
        PartyIDLocationID = ETIReadString(oReader, 2)
        CustOrderHandlingInst = ETIReadString(oReader, 1)
        ComplianceText = ETIReadString(oReader, 20)
        FreeText1 = ETIReadString(oReader, 12)
        FreeText2 = ETIReadString(oReader, 12)
        FreeText3 = ETIReadString(oReader, 12)
        ETIReadPad(oReader, 1)

            ' Version 30 parse, the same as version 25 plus MatchInstCrossID and a pad of 5.
            Case 30

                ' Header
                ReadRequestHeader(oReader)

        Price = ETIReadPriceType(oReader)
        StopPx = ETIReadPriceType(oReader)
        ClOrdID = ETIReadUInt64(oReader)
        ComplianceID = ETIReadUInt64(oReader)
        OrderQty = ETIReadQty(oReader)
        ExpireDate = ETIReadLocalMktDate(oReader)
        MarketSegmentID = ETIReadInt32(oReader)
        SimpleSecurityID = ETIReadUInt32(oReader)
        MatchInstCrossID = ETIReadUInt32(oReader)
        PartyIDTakeUpTradingFirm = ETIReadString(oReader, 5)
        PartyIDOrderOriginationFirm = ETIReadString(oReader, 7)
        PartyIDBeneficiary = ETIReadString(oReader, 9)
        ApplSeqIndicator = ETIReadUInt8(oReader)
        Side = ETIReadUInt8(oReader)
        OrdType = ETIReadUInt8(oReader)
        PriceValidityCheckType = ETIReadUInt8(oReader)
        TimeInForce = ETIReadUInt8(oReader)
        ExecInst = ETIReadUInt8(oReader)
        TradingSessionSubID = ETIReadUInt8(oReader)
        TradingCapacity = ETIReadUInt8(oReader)
        Account = ETIReadString(oReader, 2)
        PartyIDPositionAccount = ETIReadString(oReader, 20)
        PositionEffect = ETIReadChar(oReader)
        PartyIDLocationID = ETIReadString(oReader, 2)
        CustOrderHandlingInst = ETIReadString(oReader, 1)
        ComplianceText = ETIReadString(oReader, 20)
        FreeText1 = ETIReadString(oReader, 12)
        FreeText2 = ETIReadString(oReader, 12)
        FreeText3 = ETIReadString(oReader, 12)
        ETIReadPad(oReader, 5)

            ' Versions 40 and 50 parse the version 30 layout with a 32-wide position account and a
            ' pad of 1.
            Case 40, 50

                ' Header
                ReadRequestHeader(oReader)

        Price = ETIReadPriceType(oReader)
        StopPx = ETIReadPriceType(oReader)
        ClOrdID = ETIReadUInt64(oReader)
        ComplianceID = ETIReadUInt64(oReader)
        OrderQty = ETIReadQty(oReader)
        ExpireDate = ETIReadLocalMktDate(oReader)
        MarketSegmentID = ETIReadInt32(oReader)
        SimpleSecurityID = ETIReadUInt32(oReader)
        MatchInstCrossID = ETIReadUInt32(oReader)
        PartyIDTakeUpTradingFirm = ETIReadString(oReader, 5)
        PartyIDOrderOriginationFirm = ETIReadString(oReader, 7)
        PartyIDBeneficiary = ETIReadString(oReader, 9)
        ApplSeqIndicator = ETIReadUInt8(oReader)
        Side = ETIReadUInt8(oReader)
        OrdType = ETIReadUInt8(oReader)
        PriceValidityCheckType = ETIReadUInt8(oReader)
        TimeInForce = ETIReadUInt8(oReader)
        ExecInst = ETIReadUInt8(oReader)
        TradingSessionSubID = ETIReadUInt8(oReader)
        TradingCapacity = ETIReadUInt8(oReader)
        Account = ETIReadString(oReader, 2)
        ' Width 32 here, where versions 25 and 30 read 20.
        PartyIDPositionAccount = ETIReadString(oReader, 32)
        PositionEffect = ETIReadChar(oReader)
        PartyIDLocationID = ETIReadString(oReader, 2)
        CustOrderHandlingInst = ETIReadString(oReader, 1)
        ComplianceText = ETIReadString(oReader, 20)
        FreeText1 = ETIReadString(oReader, 12)
        FreeText2 = ETIReadString(oReader, 12)
        FreeText3 = ETIReadString(oReader, 12)
        ETIReadPad(oReader, 1)

            ' Versions 60 and 61 parse. ComplianceID is no longer read, so a value from an earlier
            ' parse or assignment stays in place.
            Case 60, 61

                ' Header
                ReadRequestHeader(oReader)

        Price = ETIReadPriceType(oReader)
        StopPx = ETIReadPriceType(oReader)
        ClOrdID = ETIReadUInt64(oReader)
        ' The three UInt64 IDs are read from the slot between ClOrdID and OrderQty.
        PartyIDClientID = ETIReadUInt64(oReader)
        PartyIDInvestmentDecisionMaker = ETIReadUInt64(oReader)
        ExecutingTrader = ETIReadUInt64(oReader)
        OrderQty = ETIReadQty(oReader)
        ExpireDate = ETIReadLocalMktDate(oReader)
        MarketSegmentID = ETIReadInt32(oReader)
        SimpleSecurityID = ETIReadUInt32(oReader)
        MatchInstCrossID = ETIReadUInt32(oReader)
        PartyIDTakeUpTradingFirm = ETIReadString(oReader, 5)
        PartyIDOrderOriginationFirm = ETIReadString(oReader, 7)
        PartyIDBeneficiary = ETIReadString(oReader, 9)
        ApplSeqIndicator = ETIReadUInt8(oReader)
        Side = ETIReadUInt8(oReader)
        OrdType = ETIReadUInt8(oReader)
        PriceValidityCheckType = ETIReadUInt8(oReader)
        ValueCheckTypeValue = ETIReadUInt8(oReader)
        OrderAttributeLiquidityProvision = ETIReadUInt8(oReader)
        OrderAttributeRiskReduction = ETIReadUInt8(oReader)
        TimeInForce = ETIReadUInt8(oReader)
        ExecInst = ETIReadUInt8(oReader)
        TradingSessionSubID = ETIReadUInt8(oReader)
        TradingCapacity = ETIReadUInt8(oReader)
        PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(oReader)
        ExecutingTraderQualifier = ETIReadUInt8(oReader)
        Account = ETIReadString(oReader, 2)
        PartyIDPositionAccount = ETIReadString(oReader, 32)
        PositionEffect = ETIReadChar(oReader)
        PartyIDLocationID = ETIReadString(oReader, 2)
        CustOrderHandlingInst = ETIReadString(oReader, 1)
        ComplianceText = ETIReadString(oReader, 20)
        FreeText1 = ETIReadString(oReader, 12)
        FreeText2 = ETIReadString(oReader, 12)
        FreeText3 = ETIReadString(oReader, 12)
        ' FIXClOrdID is the last field. No pad is consumed for versions 60 and 61.
        FIXClOrdID = ETIReadString(oReader, 20)

            ' Versions 70 and 71 read OrderQty before StopPx and consume a closing pad of 4.
            Case 70, 71

                ' Header
                ReadRequestHeader(oReader)

        Price = ETIReadPriceType(oReader)
        ' This is the position OrderQty takes from version 70 on, directly after Price.
        OrderQty = ETIReadQty(oReader)
        StopPx = ETIReadPriceType(oReader)
        ClOrdID = ETIReadUInt64(oReader)
        PartyIDClientID = ETIReadUInt64(oReader)
        PartyIDInvestmentDecisionMaker = ETIReadUInt64(oReader)
        ExecutingTrader = ETIReadUInt64(oReader)
        ExpireDate = ETIReadLocalMktDate(oReader)
        MarketSegmentID = ETIReadInt32(oReader)
        SimpleSecurityID = ETIReadUInt32(oReader)
        MatchInstCrossID = ETIReadUInt32(oReader)
        PartyIDTakeUpTradingFirm = ETIReadString(oReader, 5)
        PartyIDOrderOriginationFirm = ETIReadString(oReader, 7)
        PartyIDBeneficiary = ETIReadString(oReader, 9)
        ApplSeqIndicator = ETIReadUInt8(oReader)
        Side = ETIReadUInt8(oReader)
        OrdType = ETIReadUInt8(oReader)
        PriceValidityCheckType = ETIReadUInt8(oReader)
        ValueCheckTypeValue = ETIReadUInt8(oReader)
        OrderAttributeLiquidityProvision = ETIReadUInt8(oReader)
        OrderAttributeRiskReduction = ETIReadUInt8(oReader)
        TimeInForce = ETIReadUInt8(oReader)
        ExecInst = ETIReadUInt8(oReader)
        TradingSessionSubID = ETIReadUInt8(oReader)
        TradingCapacity = ETIReadUInt8(oReader)
        PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(oReader)
        ExecutingTraderQualifier = ETIReadUInt8(oReader)
        Account = ETIReadString(oReader, 2)
        PartyIDPositionAccount = ETIReadString(oReader, 32)
        PositionEffect = ETIReadChar(oReader)
        PartyIDLocationID = ETIReadString(oReader, 2)
        CustOrderHandlingInst = ETIReadString(oReader, 1)
        ComplianceText = ETIReadString(oReader, 20)
        FreeText1 = ETIReadString(oReader, 12)
        FreeText2 = ETIReadString(oReader, 12)
        FreeText3 = ETIReadString(oReader, 12)
        FIXClOrdID = ETIReadString(oReader, 20)
        ETIReadPad(oReader, 4)

            ' These seven versions share the version 70 order plus OrderOrigination, and end with
            ' a pad of 3.
            Case 80, 81, 90, 91, 100, 101, 110

                ' Header
                ReadRequestHeader(oReader)

        Price = ETIReadPriceType(oReader)
        OrderQty = ETIReadQty(oReader)
        StopPx = ETIReadPriceType(oReader)
        ClOrdID = ETIReadUInt64(oReader)
        PartyIDClientID = ETIReadUInt64(oReader)
        PartyIDInvestmentDecisionMaker = ETIReadUInt64(oReader)
        ExecutingTrader = ETIReadUInt64(oReader)
        ExpireDate = ETIReadLocalMktDate(oReader)
        MarketSegmentID = ETIReadInt32(oReader)
        SimpleSecurityID = ETIReadUInt32(oReader)
        MatchInstCrossID = ETIReadUInt32(oReader)
        PartyIDTakeUpTradingFirm = ETIReadString(oReader, 5)
        PartyIDOrderOriginationFirm = ETIReadString(oReader, 7)
        PartyIDBeneficiary = ETIReadString(oReader, 9)
        ApplSeqIndicator = ETIReadUInt8(oReader)
        Side = ETIReadUInt8(oReader)
        OrdType = ETIReadUInt8(oReader)
        PriceValidityCheckType = ETIReadUInt8(oReader)
        ValueCheckTypeValue = ETIReadUInt8(oReader)
        OrderAttributeLiquidityProvision = ETIReadUInt8(oReader)
        OrderAttributeRiskReduction = ETIReadUInt8(oReader)
        TimeInForce = ETIReadUInt8(oReader)
        ExecInst = ETIReadUInt8(oReader)
        TradingSessionSubID = ETIReadUInt8(oReader)
        TradingCapacity = ETIReadUInt8(oReader)
        ' OrderOrigination is read between TradingCapacity and the decision-maker qualifier.
        OrderOrigination = ETIReadUInt8(oReader)
        PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(oReader)
        ExecutingTraderQualifier = ETIReadUInt8(oReader)
        Account = ETIReadString(oReader, 2)
        PartyIDPositionAccount = ETIReadString(oReader, 32)
        PositionEffect = ETIReadChar(oReader)
        PartyIDLocationID = ETIReadString(oReader, 2)
        CustOrderHandlingInst = ETIReadString(oReader, 1)
        ComplianceText = ETIReadString(oReader, 20)
        FreeText1 = ETIReadString(oReader, 12)
        FreeText2 = ETIReadString(oReader, 12)
        FreeText3 = ETIReadString(oReader, 12)
        FIXClOrdID = ETIReadString(oReader, 20)
        ETIReadPad(oReader, 3)

            ' Version 111 parse. It adds a width-5 PartyEndClientIdentification and a pad of 6.
            Case 111

                ' Header
                ReadRequestHeader(oReader)

        Price = ETIReadPriceType(oReader)
        OrderQty = ETIReadQty(oReader)
        StopPx = ETIReadPriceType(oReader)
        ClOrdID = ETIReadUInt64(oReader)
        PartyIDClientID = ETIReadUInt64(oReader)
        PartyIDInvestmentDecisionMaker = ETIReadUInt64(oReader)
        ExecutingTrader = ETIReadUInt64(oReader)
        ExpireDate = ETIReadLocalMktDate(oReader)
        MarketSegmentID = ETIReadInt32(oReader)
        SimpleSecurityID = ETIReadUInt32(oReader)
        MatchInstCrossID = ETIReadUInt32(oReader)
        PartyIDTakeUpTradingFirm = ETIReadString(oReader, 5)
        PartyIDOrderOriginationFirm = ETIReadString(oReader, 7)
        PartyIDBeneficiary = ETIReadString(oReader, 9)
        ApplSeqIndicator = ETIReadUInt8(oReader)
        Side = ETIReadUInt8(oReader)
        OrdType = ETIReadUInt8(oReader)
        PriceValidityCheckType = ETIReadUInt8(oReader)
        ValueCheckTypeValue = ETIReadUInt8(oReader)
        OrderAttributeLiquidityProvision = ETIReadUInt8(oReader)
        OrderAttributeRiskReduction = ETIReadUInt8(oReader)
        TimeInForce = ETIReadUInt8(oReader)
        ExecInst = ETIReadUInt8(oReader)
        TradingSessionSubID = ETIReadUInt8(oReader)
        TradingCapacity = ETIReadUInt8(oReader)
        OrderOrigination = ETIReadUInt8(oReader)
        PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(oReader)
        ExecutingTraderQualifier = ETIReadUInt8(oReader)
        Account = ETIReadString(oReader, 2)
        PartyIDPositionAccount = ETIReadString(oReader, 32)
        PositionEffect = ETIReadChar(oReader)
        PartyIDLocationID = ETIReadString(oReader, 2)
        CustOrderHandlingInst = ETIReadString(oReader, 1)
        ComplianceText = ETIReadString(oReader, 20)
        FreeText1 = ETIReadString(oReader, 12)
        FreeText2 = ETIReadString(oReader, 12)
        FreeText3 = ETIReadString(oReader, 12)
        FIXClOrdID = ETIReadString(oReader, 20)
        ' Width 5 here. From version 120 on the same field is read with width 20.
        PartyEndClientIdentification = ETIReadString(oReader, 5)
        ETIReadPad(oReader, 6)

            ' Version 120 parse. SecurityID replaces SimpleSecurityID, ProductComplex is added,
            ' and PartyEndClientIdentification is 20 wide.
            Case 120

                ' Header
                ReadRequestHeader(oReader)

        Price = ETIReadPriceType(oReader)
        OrderQty = ETIReadQty(oReader)
        StopPx = ETIReadPriceType(oReader)
        ClOrdID = ETIReadUInt64(oReader)
        ' SimpleSecurityID is not read from this version on, so it keeps its prior value.
        SecurityID = ETIReadInt64(oReader)
        PartyIDClientID = ETIReadUInt64(oReader)
        PartyIDInvestmentDecisionMaker = ETIReadUInt64(oReader)
        ExecutingTrader = ETIReadUInt64(oReader)
        ExpireDate = ETIReadLocalMktDate(oReader)
        MarketSegmentID = ETIReadInt32(oReader)
        MatchInstCrossID = ETIReadUInt32(oReader)
        PartyIDTakeUpTradingFirm = ETIReadString(oReader, 5)
        PartyIDOrderOriginationFirm = ETIReadString(oReader, 7)
        PartyIDBeneficiary = ETIReadString(oReader, 9)
        ApplSeqIndicator = ETIReadUInt8(oReader)
        ' ProductComplex is read between ApplSeqIndicator and Side.
        ProductComplex = ETIReadUInt8(oReader)
        Side = ETIReadUInt8(oReader)
        OrdType = ETIReadUInt8(oReader)
        PriceValidityCheckType = ETIReadUInt8(oReader)
        ValueCheckTypeValue = ETIReadUInt8(oReader)
        OrderAttributeLiquidityProvision = ETIReadUInt8(oReader)
        OrderAttributeRiskReduction = ETIReadUInt8(oReader)
        TimeInForce = ETIReadUInt8(oReader)
        ExecInst = ETIReadUInt8(oReader)
        TradingSessionSubID = ETIReadUInt8(oReader)
        TradingCapacity = ETIReadUInt8(oReader)
        OrderOrigination = ETIReadUInt8(oReader)
        PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(oReader)
        ExecutingTraderQualifier = ETIReadUInt8(oReader)
        Account = ETIReadString(oReader, 2)
        PartyIDPositionAccount = ETIReadString(oReader, 32)
        PositionEffect = ETIReadChar(oReader)
        PartyIDLocationID = ETIReadString(oReader, 2)
        CustOrderHandlingInst = ETIReadString(oReader, 1)
        ComplianceText = ETIReadString(oReader, 20)
        FreeText1 = ETIReadString(oReader, 12)
        FreeText2 = ETIReadString(oReader, 12)
        FreeText3 = ETIReadString(oReader, 12)
        FIXClOrdID = ETIReadString(oReader, 20)
        PartyEndClientIdentification = ETIReadString(oReader, 20)
        ETIReadPad(oReader, 2)

            ' Versions 121 and 130 parse the version 120 layout plus
            ' SelfMatchPreventionInstruction, with a pad of 1.
            Case 121, 130

                ' Header
                ReadRequestHeader(oReader)

        Price = ETIReadPriceType(oReader)
        OrderQty = ETIReadQty(oReader)
        StopPx = ETIReadPriceType(oReader)
        ClOrdID = ETIReadUInt64(oReader)
        SecurityID = ETIReadInt64(oReader)
        PartyIDClientID = ETIReadUInt64(oReader)
        PartyIDInvestmentDecisionMaker = ETIReadUInt64(oReader)
        ExecutingTrader = ETIReadUInt64(oReader)
        ExpireDate = ETIReadLocalMktDate(oReader)
        MarketSegmentID = ETIReadInt32(oReader)
        MatchInstCrossID = ETIReadUInt32(oReader)
        ' SelfMatchPreventionInstruction is a plain Byte, so the nullable result of ETIReadUInt8
        ' is unwrapped here. If the reader returns Nothing for this byte, the field keeps its
        ' current value and every field after it is still parsed.
        SelfMatchPreventionInstruction = ETIReadUInt8(oReader).GetValueOrDefault(SelfMatchPreventionInstruction)
        PartyIDTakeUpTradingFirm = ETIReadString(oReader, 5)
        PartyIDOrderOriginationFirm = ETIReadString(oReader, 7)
        PartyIDBeneficiary = ETIReadString(oReader, 9)
        ApplSeqIndicator = ETIReadUInt8(oReader)
        ProductComplex = ETIReadUInt8(oReader)
        Side = ETIReadUInt8(oReader)
        OrdType = ETIReadUInt8(oReader)
        PriceValidityCheckType = ETIReadUInt8(oReader)
        ValueCheckTypeValue = ETIReadUInt8(oReader)
        OrderAttributeLiquidityProvision = ETIReadUInt8(oReader)
        OrderAttributeRiskReduction = ETIReadUInt8(oReader)
        TimeInForce = ETIReadUInt8(oReader)
        ExecInst = ETIReadUInt8(oReader)
        TradingSessionSubID = ETIReadUInt8(oReader)
        TradingCapacity = ETIReadUInt8(oReader)
        OrderOrigination = ETIReadUInt8(oReader)
        PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(oReader)
        ExecutingTraderQualifier = ETIReadUInt8(oReader)
        Account = ETIReadString(oReader, 2)
        PartyIDPositionAccount = ETIReadString(oReader, 32)
        PositionEffect = ETIReadChar(oReader)
        PartyIDLocationID = ETIReadString(oReader, 2)
        CustOrderHandlingInst = ETIReadString(oReader, 1)
        ComplianceText = ETIReadString(oReader, 20)
        FreeText1 = ETIReadString(oReader, 12)
        FreeText2 = ETIReadString(oReader, 12)
        FreeText3 = ETIReadString(oReader, 12)
        FIXClOrdID = ETIReadString(oReader, 20)
        PartyEndClientIdentification = ETIReadString(oReader, 20)
        ETIReadPad(oReader, 1)

            ' Version 131 parse. FIXClOrdID is not read, so it keeps its prior value, and the
            ' closing pad is 5.
            Case 131

                ' Header
                ReadRequestHeader(oReader)

        Price = ETIReadPriceType(oReader)
        OrderQty = ETIReadQty(oReader)
        StopPx = ETIReadPriceType(oReader)
        ClOrdID = ETIReadUInt64(oReader)
        SecurityID = ETIReadInt64(oReader)
        PartyIDClientID = ETIReadUInt64(oReader)
        PartyIDInvestmentDecisionMaker = ETIReadUInt64(oReader)
        ExecutingTrader = ETIReadUInt64(oReader)
        ExpireDate = ETIReadLocalMktDate(oReader)
        MarketSegmentID = ETIReadInt32(oReader)
        MatchInstCrossID = ETIReadUInt32(oReader)
        ' Same unwrap as in 121/130. A Nothing from the reader keeps the current value here
        ' instead of being stored, because the target field cannot hold Nothing.
        SelfMatchPreventionInstruction = ETIReadUInt8(oReader).GetValueOrDefault(SelfMatchPreventionInstruction)
        PartyIDTakeUpTradingFirm = ETIReadString(oReader, 5)
        PartyIDOrderOriginationFirm = ETIReadString(oReader, 7)
        PartyIDBeneficiary = ETIReadString(oReader, 9)
        ApplSeqIndicator = ETIReadUInt8(oReader)
        ProductComplex = ETIReadUInt8(oReader)
        Side = ETIReadUInt8(oReader)
        OrdType = ETIReadUInt8(oReader)
        PriceValidityCheckType = ETIReadUInt8(oReader)
        ValueCheckTypeValue = ETIReadUInt8(oReader)
        OrderAttributeLiquidityProvision = ETIReadUInt8(oReader)
        OrderAttributeRiskReduction = ETIReadUInt8(oReader)
        TimeInForce = ETIReadUInt8(oReader)
        ExecInst = ETIReadUInt8(oReader)
        TradingSessionSubID = ETIReadUInt8(oReader)
        TradingCapacity = ETIReadUInt8(oReader)
        OrderOrigination = ETIReadUInt8(oReader)
        PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(oReader)
        ExecutingTraderQualifier = ETIReadUInt8(oReader)
        Account = ETIReadString(oReader, 2)
        PartyIDPositionAccount = ETIReadString(oReader, 32)
        PositionEffect = ETIReadChar(oReader)
        PartyIDLocationID = ETIReadString(oReader, 2)
        CustOrderHandlingInst = ETIReadString(oReader, 1)
        ComplianceText = ETIReadString(oReader, 20)
        FreeText1 = ETIReadString(oReader, 12)
        FreeText2 = ETIReadString(oReader, 12)
        FreeText3 = ETIReadString(oReader, 12)
        ' PartyEndClientIdentification follows FreeText3 directly because there is no FIXClOrdID
        ' in this version.
        PartyEndClientIdentification = ETIReadString(oReader, 20)
        ETIReadPad(oReader, 5)

            ' Version 140 parse. It adds CrossMatchInstruction and reads no trailing pad.
            Case 140

                ' Header
                ReadRequestHeader(oReader)

        Price = ETIReadPriceType(oReader)
        OrderQty = ETIReadQty(oReader)
        StopPx = ETIReadPriceType(oReader)
        ClOrdID = ETIReadUInt64(oReader)
        SecurityID = ETIReadInt64(oReader)
        PartyIDClientID = ETIReadUInt64(oReader)
        PartyIDInvestmentDecisionMaker = ETIReadUInt64(oReader)
        ExecutingTrader = ETIReadUInt64(oReader)
        ExpireDate = ETIReadLocalMktDate(oReader)
        MarketSegmentID = ETIReadInt32(oReader)
        MatchInstCrossID = ETIReadUInt32(oReader)
        ' Same unwrap as the other versions that carry this byte. CrossMatchInstruction below
        ' stays nullable, so only this slot keeps its current value on a Nothing read.
        SelfMatchPreventionInstruction = ETIReadUInt8(oReader).GetValueOrDefault(SelfMatchPreventionInstruction)
        CrossMatchInstruction = ETIReadUInt8(oReader)
        PartyIDTakeUpTradingFirm = ETIReadString(oReader, 5)
        PartyIDOrderOriginationFirm = ETIReadString(oReader, 7)
        PartyIDBeneficiary = ETIReadString(oReader, 9)
        ApplSeqIndicator = ETIReadUInt8(oReader)
        ProductComplex = ETIReadUInt8(oReader)
        Side = ETIReadUInt8(oReader)
        OrdType = ETIReadUInt8(oReader)
        PriceValidityCheckType = ETIReadUInt8(oReader)
        ValueCheckTypeValue = ETIReadUInt8(oReader)
        OrderAttributeLiquidityProvision = ETIReadUInt8(oReader)
        OrderAttributeRiskReduction = ETIReadUInt8(oReader)
        TimeInForce = ETIReadUInt8(oReader)
        ExecInst = ETIReadUInt8(oReader)
        TradingSessionSubID = ETIReadUInt8(oReader)
        TradingCapacity = ETIReadUInt8(oReader)
        OrderOrigination = ETIReadUInt8(oReader)
        PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(oReader)
        ExecutingTraderQualifier = ETIReadUInt8(oReader)
        Account = ETIReadString(oReader, 2)
        PartyIDPositionAccount = ETIReadString(oReader, 32)
        PositionEffect = ETIReadChar(oReader)
        PartyIDLocationID = ETIReadString(oReader, 2)
        CustOrderHandlingInst = ETIReadString(oReader, 1)
        ComplianceText = ETIReadString(oReader, 20)
        FreeText1 = ETIReadString(oReader, 12)
        FreeText2 = ETIReadString(oReader, 12)
        FreeText3 = ETIReadString(oReader, 12)
        FIXClOrdID = ETIReadString(oReader, 20)
        ' Version 140 reads no closing pad, in step with the build side for this version.
        PartyEndClientIdentification = ETIReadString(oReader, 20)

        End Select

        Return

    End Sub


    ''' <summary>
    ''' Dump message contents to xml format - used for debugging
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        ' The XML is built in a fresh document used only to produce the returned string.
        Dim document As XmlDocument = New XmlDocument()
        ' The root element takes its name from MessageType.ToString(), and every value is added as
        ' an attribute on it.
        Dim root As XmlNode = document.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        document.AppendChild(root)

        ' Header attributes are added before the body fields, so they come first on the root
        ' element.
        TraceRequestHeader(root)

                                        ' Every body field is written whatever MessageVersion is.
                                        ' Fields outside the current layout still appear, holding
                                        ' their start values or values left from earlier use.
                                        XMLUtil.SaveAttribute(root, "Price", Price)
                                                    XMLUtil.SaveAttribute(root, "StopPx", StopPx)
                                                    XMLUtil.SaveAttribute(root, "ClOrdID", ClOrdID)
                                                    XMLUtil.SaveAttribute(root, "SecurityID", SecurityID)
                                                    XMLUtil.SaveAttribute(root, "ComplianceID", ComplianceID)
                                                    XMLUtil.SaveAttribute(root, "PartyIDClientID", PartyIDClientID)
                                                    ' The attribute name here is spelled
                                                    ' PartyIdInvestmentDecisionMaker, not the same as
                                                    ' the field name. Anything that reads this dump must
                                                    ' match the spelling used in the string.
                                                    XMLUtil.SaveAttribute(root, "PartyIdInvestmentDecisionMaker", PartyIDInvestmentDecisionMaker)
                                                    XMLUtil.SaveAttribute(root, "ExecutingTrader", ExecutingTrader)
                                                    XMLUtil.SaveAttribute(root, "OrderQty", OrderQty)
                                                    XMLUtil.SaveAttribute(root, "ExpireDate", ExpireDate)
                                                    XMLUtil.SaveAttribute(root, "MarketSegmentID", MarketSegmentID)
                                                    XMLUtil.SaveAttribute(root, "SimpleSecurityID", SimpleSecurityID)
                                                    XMLUtil.SaveAttribute(root, "RegulatoryID", RegulatoryID)
                                                    XMLUtil.SaveAttribute(root, "MatchInstCrossID", MatchInstCrossID)
                                                    ' Because this field is a plain Byte, its attribute
                                                    ' always carries a number, unlike the nullable
                                                    ' fields around it.
                                                    XMLUtil.SaveAttribute(root, "SelfMatchPreventionInstruction", SelfMatchPreventionInstruction)
                                                    XMLUtil.SaveAttribute(root, "CrossMatchInstruction", CrossMatchInstruction)
                                                    XMLUtil.SaveAttribute(root, "PartyIDTakeUpTradingFirm", PartyIDTakeUpTradingFirm)
                                                    XMLUtil.SaveAttribute(root, "PartyIDOrderOriginationFirm", PartyIDOrderOriginationFirm)
                                                    XMLUtil.SaveAttribute(root, "PartyIDBeneficiary", PartyIDBeneficiary)
                                                    XMLUtil.SaveAttribute(root, "ApplSeqIndicator", ApplSeqIndicator)
                                                    XMLUtil.SaveAttribute(root, "ProductComplex", ProductComplex)
                                                    XMLUtil.SaveAttribute(root, "Side", Side)
                                                    XMLUtil.SaveAttribute(root, "OrdType", OrdType)
                                                    XMLUtil.SaveAttribute(root, "PriceValidityCheckType", PriceValidityCheckType)
                                                    XMLUtil.SaveAttribute(root, "ValueCheckTypeValue", ValueCheckTypeValue)
                                                    XMLUtil.SaveAttribute(root, "OrderAttributeLiquidityProvision", OrderAttributeLiquidityProvision)
                                                    XMLUtil.SaveAttribute(root, "OrderAttributeRiskReduction", OrderAttributeRiskReduction)
                                                    XMLUtil.SaveAttribute(root, "TimeInForce", TimeInForce)
                                                    XMLUtil.SaveAttribute(root, "ExecInst", ExecInst)
                                                    XMLUtil.SaveAttribute(root, "TradingSessionSubID", TradingSessionSubID)
                                                    XMLUtil.SaveAttribute(root, "TradingCapacity", TradingCapacity)
                                                    XMLUtil.SaveAttribute(root, "OrderOrigination", OrderOrigination)
                                                    ' The attribute name again uses the PartyId spelling
                                                    ' rather than the field name's PartyID.
                                                    XMLUtil.SaveAttribute(root, "PartyIdInvestmentDecisionMakerQualifier", PartyIDInvestmentDecisionMakerQualifier)
                                                    XMLUtil.SaveAttribute(root, "ExecutingTraderQualifier", ExecutingTraderQualifier)
                                                    XMLUtil.SaveAttribute(root, "Account", Account)
                                                    XMLUtil.SaveAttribute(root, "PartyIDPositionAccount", PartyIDPositionAccount)
                                                    XMLUtil.SaveAttribute(root, "PositionEffect", PositionEffect)
                                                    XMLUtil.SaveAttribute(root, "PartyIDLocationID", PartyIDLocationID)
                                                    XMLUtil.SaveAttribute(root, "CustOrderHandlingInst", CustOrderHandlingInst)
                                                    XMLUtil.SaveAttribute(root, "RegulatoryText", RegulatoryText)
                                                    XMLUtil.SaveAttribute(root, "ComplianceText", ComplianceText)
                                                    XMLUtil.SaveAttribute(root, "FreeText1", FreeText1)
                                                    XMLUtil.SaveAttribute(root, "FreeText2", FreeText2)
                                                    XMLUtil.SaveAttribute(root, "FreeText3", FreeText3)
                                                    XMLUtil.SaveAttribute(root, "FIXClOrdID", FIXClOrdID)
                                                    XMLUtil.SaveAttribute(root, "PartyEndClientIdentification", PartyEndClientIdentification)
                ' OuterXml returns only the root element and its attributes as a string. The
                ' document is not saved anywhere.
                return root.OuterXml
    End Function

    ''' <summary>
    ''' True if message type uses a msg seq num.  Some ETI message do not
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            ' Always True for this message type, whatever the version.
            Return True
        End Get
    End Property
End Class
