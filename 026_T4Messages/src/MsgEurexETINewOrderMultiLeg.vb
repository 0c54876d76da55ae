' Converts a multi-leg new-order request between its public fields and a versioned binary layout,
' and also renders those fields as an XML element. InitMessageData clears every field, sets
' SelfMatchPreventionInstruction to 100 and gives LegOrds an empty list. BuildMessageBytes and
' ParseMessageBytes both switch on MessageVersion and walk one fixed sequence per version: the
' request header, the scalar fields, a leg counter with padding, then one block per leg. For any
' version the write sequence and the read sequence mirror each other, so an edit to one Case must
' be repeated in the matching Case of the other. BuildMessageXML ignores the version and emits
' every field.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Collections.Generic
Imports System.Text

''' <summary>
''' The hooks below are Protected Overrides, so code outside the class reaches them through the base
''' class rather than calling them directly. Most fields are Nullable and InitMessageData sets them
''' to Nothing. The exceptions are SelfMatchPreventionInstruction, which is a plain Byte, and the
''' string fields and the leg list, which are reference types.
''' </summary>
<CLSCompliant(False)> Public Class MsgEurexETINewOrderMultiLeg
    Inherits MsgEurexETIBase
    ''' <summary>
    ''' ClOrdID is written first after the request header in every listed version. That makes it the
    ''' one position all the layouts share.
    ''' </summary>
    Public ClOrdID As Nullable(Of UInt64)
    ''' <summary>
    ''' SecurityID and then Price follow ClOrdID in every version. What comes after Price is where
    ''' the layouts start to differ.
    ''' </summary>
    Public SecurityID As Nullable(Of Int64)
    Public Price As Nullable(Of Double)
    ''' <summary>
    ''' MarketSegmentID follows Price in versions 1 and 2. It follows ComplianceID in 25 to 50, and
    ''' ExecutingTrader from 60 on. In 70 and later, OrderQty has moved ahead of the identifiers, so
    ''' MarketSegmentID comes after all three UInt64 identifiers.
    ''' </summary>
    Public MarketSegmentID As Nullable(Of Int32)
    ''' <summary>
    ''' OrderQty is written after MarketSegmentID up to version 61. From version 70 on it is written
    ''' directly after Price, and the parse cases for those versions read it at that same moved
    ''' position.
    ''' </summary>
    Public OrderQty As Nullable(Of Double)
    ''' <summary>
    ''' ExpireDate is stored as UInt32 but goes through ETIWriteLocalMktDate and ETIReadLocalMktDate
    ''' in every version, not the plain UInt32 helpers used for MatchInstCrossID and RegulatoryID.
    ''' </summary>
    Public ExpireDate As Nullable(Of UInt32)
    ''' <summary>
    ''' MatchInstCrossID is present from version 30 on, placed right after ExpireDate. Versions 1, 2
    ''' and 25 neither write nor read it.
    ''' </summary>
    Public MatchInstCrossID As Nullable(Of UInt32)
    ''' <summary>
    ''' PartyIDTakeUpTradingFirm is passed with width 5 in every version. The same width is passed
    ''' to ETIReadString at the matching position in the parser.
    ''' </summary>
    Public PartyIDTakeUpTradingFirm As String
    ''' <summary>
    ''' The width of this field changes by version: 3 in version 1 and 7 in every later version.
    ''' Example: in version 1 the three party strings use widths 5 + 3 + 9 = 17, while from version
    ''' 2 on they use 5 + 7 + 9 = 21.
    ''' </summary>
    Public PartyIDOrderOriginationFirm As String
    Public PartyIDBeneficiary As String
    ''' <summary>
    ''' ApplSeqIndicator starts the run of ETIWriteUInt8 fields in every version. In versions 121,
    ''' 130, 131 and 140, SelfMatchPreventionInstruction follows it directly; in all other versions
    ''' ProductComplex does.
    ''' </summary>
    Public ApplSeqIndicator As Nullable(Of Byte)
    ''' <summary>
    ''' Unlike its neighbours this field is a plain Byte, not Nullable, so it always holds a value.
    ''' InitMessageData sets it to 100. When the reader returns Nothing, the parse cases for 121,
    ''' 130, 131 and 140 keep the current value. Only those four versions write or read it.
    ''' </summary>
    Public SelfMatchPreventionInstruction As Byte
    Public ProductComplex As Nullable(Of Byte)
    Public Side As Nullable(Of Byte)
    Public OrdType As Nullable(Of Byte)
    Public PriceValidityCheckType As Nullable(Of Byte)
    Public ExecInst As Nullable(Of Byte)
    Public TimeInForce As Nullable(Of Byte)
    Public TradingCapacity As Nullable(Of Byte)
    ''' <summary>
    ''' OrderOrigination is written only from version 80 on, between TradingCapacity and
    ''' PartyIDInvestmentDecisionMakerQualifier. Earlier versions leave it untouched during parsing.
    ''' </summary>
    Public OrderOrigination As Nullable(Of Byte)
    ''' <summary>
    ''' RegulatoryText is carried only by versions 1 and 2, at width 20. From version 25 on, the
    ''' same slot between PartyIDLocationID and CustOrderHandlingInst carries ComplianceText
    ''' instead, also at width 20.
    ''' </summary>
    Public RegulatoryText As String
    Public ComplianceText As String
    ''' <summary>
    ''' FreeText1, FreeText2 and FreeText3 are each width 12 in every version and always appear
    ''' consecutively in that order. Only the fields that follow them vary by version.
    ''' </summary>
    Public FreeText1 As String
    Public FreeText2 As String
    Public FreeText3 As String
    ''' <summary>
    ''' The repeating group of legs. Its Count is written as the leg counter through Convert.ToByte,
    ''' so it must not exceed 255 entries. Both InitMessageData and ParseMessageBytes assign a new
    ''' list, so it is not Nothing right after either one runs.
    ''' </summary>
    Public LegOrds As List(Of ETILegOrd)
    ''' <summary>
    ''' RegulatoryID exists only in version 2, written right after ExpireDate. No other version
    ''' writes or reads it, yet BuildMessageXML always includes it.
    ''' </summary>
    Public RegulatoryID As Nullable(Of UInt32)
    ''' <summary>
    ''' ComplianceID is carried by versions 25, 30, 40 and 50, written directly after Price. From
    ''' version 60 on its place after Price is taken by the three UInt64 party and trader
    ''' identifiers.
    ''' </summary>
    Public ComplianceID As Nullable(Of UInt64)
    ''' <summary>
    ''' PartyIDLocationID (width 2) and CustOrderHandlingInst (width 1) are present from version 2
    ''' onward. They sit on either side of the regulatory or compliance text.
    ''' </summary>
    Public PartyIDLocationID As String
    Public CustOrderHandlingInst As String
    ''' <summary>
    ''' PartyIDPositionAccount starts in version 25 with width 20 and widens to 32 from version 40.
    ''' The builder and the parser pass the same width for each version. Between 30 and 40 the field
    ''' grows by 12 while the pad after the leg counter grows from 3 to 7.
    ''' </summary>
    Public PartyIDPositionAccount As String
    ''' <summary>
    ''' PartyIDClientID, PartyIDInvestmentDecisionMaker and ExecutingTrader appear from version 60
    ''' on, in that order. Each goes through the UInt64 writer and reader.
    ''' </summary>
    Public PartyIDClientID As Nullable(Of UInt64)
    Public PartyIDInvestmentDecisionMaker As Nullable(Of UInt64)
    Public ExecutingTrader As Nullable(Of UInt64)
    ''' <summary>
    ''' ValueCheckTypeValue and the two OrderAttribute bytes appear from version 60 on, between
    ''' PriceValidityCheckType and ExecInst.
    ''' </summary>
    Public ValueCheckTypeValue As Nullable(Of Byte)
    Public OrderAttributeLiquidityProvision As Nullable(Of Byte)
    Public OrderAttributeRiskReduction As Nullable(Of Byte)
    ''' <summary>
    ''' The two qualifier bytes appear from version 60 on. They close the run of ETIWriteUInt8
    ''' fields, just before PartyIDLocationID.
    ''' </summary>
    Public PartyIDInvestmentDecisionMakerQualifier As Nullable(Of Byte)
    Public ExecutingTraderQualifier As Nullable(Of Byte)
    ''' <summary>
    ''' FIXClOrdID (width 20) is written in versions 60 through 130 and again in 140. Version 131
    ''' neither writes nor reads it, so a value set on the object is not carried in that version's
    ''' bytes.
    ''' </summary>
    Public FIXClOrdID As String
    ''' <summary>
    ''' PartyEndClientIdentification is width 5 in version 111 and width 20 from version 120 on.
    ''' Versions before 111 omit it.
    ''' </summary>
    Public PartyEndClientIdentification As String
    ''' <summary>
    ''' CrossMatchInstruction is carried only by version 140, directly after
    ''' SelfMatchPreventionInstruction.
    ''' </summary>
    Public CrossMatchInstruction As Nullable(Of Byte)

    ''' <summary>
    ''' This form passes only the message type and the Order category to the base, with no version
    ''' number and no payload.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETINewOrderMultiLeg, MessageCategory.Order)
    End Sub
    ''' <summary>
    ''' This form forwards the version and the raw bytes to the base together. ParseMessageBytes
    ''' picks its layout from MessageVersion alone and never checks the data length. Bytes laid out
    ''' for one version but read under another are therefore taken from the wrong positions.
    ''' </summary>
    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.EurexETINewOrderMultiLeg, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Resets the object to an empty request. The base is reset first, then every field declared
    ''' here. LegOrds gets a fresh empty list so that BuildMessageBytes and BuildMessageXML can
    ''' iterate it without a Nothing check.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        ClOrdID = Nothing
        SecurityID = Nothing
        Price = Nothing
        MarketSegmentID = Nothing
        OrderQty = Nothing
        ExpireDate = Nothing
        MatchInstCrossID = Nothing
        PartyIDTakeUpTradingFirm = Nothing
        PartyIDOrderOriginationFirm = Nothing
        PartyIDBeneficiary = Nothing
        ApplSeqIndicator = Nothing
        ' This is the only non-Nothing default, because the field cannot hold Nothing. After a
        ' reset, 100 is also the value that parsing versions 121 to 140 keeps when the reader
        ' yields Nothing for this byte.
        SelfMatchPreventionInstruction = 100
        ProductComplex = Nothing
        Side = Nothing
        OrdType = Nothing
        PriceValidityCheckType = Nothing
        ExecInst = Nothing
        TimeInForce = Nothing
        OrderOrigination = Nothing
        TradingCapacity = Nothing
        RegulatoryText = Nothing
        ComplianceText = Nothing
        FreeText1 = Nothing
        FreeText2 = Nothing
        FreeText3 = Nothing
        ' A new list is assigned rather than clearing the old one. A list obtained earlier through
        ' this field therefore keeps its entries, while the object starts with none.
        LegOrds = New List(Of ETILegOrd)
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
    ''' Serialises the fields in the layout for MessageVersion. Each Case starts with
    ''' WriteRequestHeader and then writes the fields strictly in wire order. Every width, pad and
    ''' field position must equal the ones in the matching Case of ParseMessageBytes. A version with
    ''' no Case writes nothing, so the result is an empty array.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim bwMessage As New System.IO.MemoryStream
        ' UTF8 is set both on this writer and on the reader in ParseMessageBytes. Any char or
        ' string the BinaryWriter and BinaryReader encode themselves therefore uses the same
        ' encoding in both directions.
        Dim binWriter As New System.IO.BinaryWriter(bwMessage, System.Text.Encoding.UTF8)
        ' The version is read once into a local, and every branch below is chosen from this value.
        Dim lVersion As Int16 = MessageVersion
        ' Versions listed together in one Case (40/50, 60/61, 70/71, 80 to 110, 121/130) produce
        ' identical bytes. A new version that keeps an existing layout only needs its number added
        ' to the right list here and in ParseMessageBytes.
        Select Case lVersion
            ' Version 1 has no RegulatoryID, PartyIDLocationID, CustOrderHandlingInst or position
            ' account. RegulatoryText is its only regulatory field, and the origination firm is
            ' width 3.
            Case 1
                WriteRequestHeader(binWriter)
                ETIWriteUInt64(binWriter, ClOrdID)
                ETIWriteInt64(binWriter, SecurityID)
                ETIWritePriceType(binWriter, Price)
                ETIWriteInt32(binWriter, MarketSegmentID)
                ETIWriteQty(binWriter, OrderQty)
                ETIWriteLocalMktDate(binWriter, ExpireDate)
                ETIWriteString(binWriter, PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(binWriter, PartyIDOrderOriginationFirm, 3)
                ETIWriteString(binWriter, PartyIDBeneficiary, 9)
                ETIWriteUInt8(binWriter, ApplSeqIndicator)
                ETIWriteUInt8(binWriter, ProductComplex)
                ETIWriteUInt8(binWriter, Side)
                ETIWriteUInt8(binWriter, OrdType)
                ETIWriteUInt8(binWriter, PriceValidityCheckType)
                ETIWriteUInt8(binWriter, ExecInst)
                ETIWriteUInt8(binWriter, TimeInForce)
                ETIWriteUInt8(binWriter, TradingCapacity)
                ETIWriteString(binWriter, RegulatoryText, 20)
                ETIWriteString(binWriter, FreeText1, 12)
                ETIWriteString(binWriter, FreeText2, 12)
                ETIWriteString(binWriter, FreeText3, 12)
                ' The leg counter is the list size narrowed to a byte, so 3 legs write 3. More
                ' than 255 legs make Convert.ToByte throw OverflowException before any leg is
                ' written.
                ETIWriteCounter8(binWriter, Convert.ToByte(LegOrds.Count))
                ' The pad after the counter differs by version (2 here). It must equal the
                ' ETIReadPad count the parser skips at the same point, or every leg block is read
                ' from shifted positions.
                ETIWritePad(binWriter, 2)
                ' Legs are written in list order. Each block is LegAccount at width 2,
                ' LegPositionEffect as one char, then a pad of 5. Two legs produce two such blocks
                ' after the counter and its pad.
                For Each LegOrd As ETILegOrd In LegOrds
                    ETIWriteString(binWriter, LegOrd.LegAccount, 2)
                    ETIWriteChar(binWriter, LegOrd.LegPositionEffect)
                    ETIWritePad(binWriter, 5)
                Next
            ' Version 2 adds RegulatoryID after ExpireDate and widens the origination firm to 7.
            ' It puts PartyIDLocationID before and CustOrderHandlingInst after RegulatoryText, and
            ' raises the counter pad to 7.
            Case 2
                WriteRequestHeader(binWriter)
                ETIWriteUInt64(binWriter, ClOrdID)
                ETIWriteInt64(binWriter, SecurityID)
                ETIWritePriceType(binWriter, Price)
                ETIWriteInt32(binWriter, MarketSegmentID)
                ETIWriteQty(binWriter, OrderQty)
                ETIWriteLocalMktDate(binWriter, ExpireDate)
                ETIWriteUInt32(binWriter, RegulatoryID)
                ETIWriteString(binWriter, PartyIDTakeUpTradingFirm, 5)
                ' The width here is 7, four more than in version 1; the parser's version 2 branch
                ' reads the same 7.
                ETIWriteString(binWriter, PartyIDOrderOriginationFirm, 7)
                ETIWriteString(binWriter, PartyIDBeneficiary, 9)
                ETIWriteUInt8(binWriter, ApplSeqIndicator)
                ETIWriteUInt8(binWriter, ProductComplex)
                ETIWriteUInt8(binWriter, Side)
                ETIWriteUInt8(binWriter, OrdType)
                ETIWriteUInt8(binWriter, PriceValidityCheckType)
                ETIWriteUInt8(binWriter, ExecInst)
                ETIWriteUInt8(binWriter, TimeInForce)
                ETIWriteUInt8(binWriter, TradingCapacity)
                ETIWriteString(binWriter, PartyIDLocationID, 2)
                ETIWriteString(binWriter, RegulatoryText, 20)
                ETIWriteString(binWriter, CustOrderHandlingInst, 1)
                ETIWriteString(binWriter, FreeText1, 12)
                ETIWriteString(binWriter, FreeText2, 12)
                ETIWriteString(binWriter, FreeText3, 12)
                ETIWriteCounter8(binWriter, Convert.ToByte(LegOrds.Count))
                ETIWritePad(binWriter, 7)
                For Each LegOrd As ETILegOrd In LegOrds
                    ETIWriteString(binWriter, LegOrd.LegAccount, 2)
                    ETIWriteChar(binWriter, LegOrd.LegPositionEffect)
                    ETIWritePad(binWriter, 5)
                Next
            ' Version 25 replaces RegulatoryID with ComplianceID, written right after Price rather
            ' than after ExpireDate. It swaps RegulatoryText for ComplianceText in the same slot
            ' and inserts PartyIDPositionAccount at width 20 before the free texts.
            Case 25
                WriteRequestHeader(binWriter)
                ETIWriteUInt64(binWriter, ClOrdID)
                ETIWriteInt64(binWriter, SecurityID)
                ETIWritePriceType(binWriter, Price)
                ETIWriteUInt64(binWriter, ComplianceID)
                ETIWriteInt32(binWriter, MarketSegmentID)
                ETIWriteQty(binWriter, OrderQty)
                ETIWriteLocalMktDate(binWriter, ExpireDate)
                ETIWriteString(binWriter, PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(binWriter, PartyIDOrderOriginationFirm, 7)
                ETIWriteString(binWriter, PartyIDBeneficiary, 9)
                ETIWriteUInt8(binWriter, ApplSeqIndicator)
                ETIWriteUInt8(binWriter, ProductComplex)
                ETIWriteUInt8(binWriter, Side)
                ETIWriteUInt8(binWriter, OrdType)
                ETIWriteUInt8(binWriter, PriceValidityCheckType)
                ETIWriteUInt8(binWriter, ExecInst)
                ETIWriteUInt8(binWriter, TimeInForce)
                ETIWriteUInt8(binWriter, TradingCapacity)
                ETIWriteString(binWriter, PartyIDLocationID, 2)
                ETIWriteString(binWriter, ComplianceText, 20)
                ETIWriteString(binWriter, CustOrderHandlingInst, 1)
                ' The position account first appears here, at width 20, between
                ' CustOrderHandlingInst and FreeText1.
                ETIWriteString(binWriter, PartyIDPositionAccount, 20)
                ETIWriteString(binWriter, FreeText1, 12)
                ETIWriteString(binWriter, FreeText2, 12)
                ETIWriteString(binWriter, FreeText3, 12)
                ETIWriteCounter8(binWriter, Convert.ToByte(LegOrds.Count))
                ETIWritePad(binWriter, 7)
                For Each LegOrd As ETILegOrd In LegOrds
                    ETIWriteString(binWriter, LegOrd.LegAccount, 2)
                    ETIWriteChar(binWriter, LegOrd.LegPositionEffect)
                    ETIWritePad(binWriter, 5)
                Next
            ' Version 30 matches version 25 except that MatchInstCrossID follows ExpireDate and
            ' the counter pad drops from 7 to 3.
            Case 30
                WriteRequestHeader(binWriter)
                ETIWriteUInt64(binWriter, ClOrdID)
                ETIWriteInt64(binWriter, SecurityID)
                ETIWritePriceType(binWriter, Price)
                ETIWriteUInt64(binWriter, ComplianceID)
                ETIWriteInt32(binWriter, MarketSegmentID)
                ETIWriteQty(binWriter, OrderQty)
                ETIWriteLocalMktDate(binWriter, ExpireDate)
                ETIWriteUInt32(binWriter, MatchInstCrossID)
                ETIWriteString(binWriter, PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(binWriter, PartyIDOrderOriginationFirm, 7)
                ETIWriteString(binWriter, PartyIDBeneficiary, 9)
                ETIWriteUInt8(binWriter, ApplSeqIndicator)
                ETIWriteUInt8(binWriter, ProductComplex)
                ETIWriteUInt8(binWriter, Side)
                ETIWriteUInt8(binWriter, OrdType)
                ETIWriteUInt8(binWriter, PriceValidityCheckType)
                ETIWriteUInt8(binWriter, ExecInst)
                ETIWriteUInt8(binWriter, TimeInForce)
                ETIWriteUInt8(binWriter, TradingCapacity)
                ETIWriteString(binWriter, PartyIDLocationID, 2)
                ETIWriteString(binWriter, ComplianceText, 20)
                ETIWriteString(binWriter, CustOrderHandlingInst, 1)
                ETIWriteString(binWriter, PartyIDPositionAccount, 20)
                ETIWriteString(binWriter, FreeText1, 12)
                ETIWriteString(binWriter, FreeText2, 12)
                ETIWriteString(binWriter, FreeText3, 12)
                ETIWriteCounter8(binWriter, Convert.ToByte(LegOrds.Count))
                ' The pad is 3 here, against 7 in versions 25, 40 and 50. The parser's ETIReadPad
                ' for version 30 also uses 3.
                ETIWritePad(binWriter, 3)
                For Each LegOrd As ETILegOrd In LegOrds
                    ETIWriteString(binWriter, LegOrd.LegAccount, 2)
                    ETIWriteChar(binWriter, LegOrd.LegPositionEffect)
                    ETIWritePad(binWriter, 5)
                Next
            ' Versions 40 and 50 share one layout: the version 30 fields with
            ' PartyIDPositionAccount widened to 32 and the counter pad back at 7.
            Case 40, 50
                WriteRequestHeader(binWriter)
                ETIWriteUInt64(binWriter, ClOrdID)
                ETIWriteInt64(binWriter, SecurityID)
                ETIWritePriceType(binWriter, Price)
                ETIWriteUInt64(binWriter, ComplianceID)
                ETIWriteInt32(binWriter, MarketSegmentID)
                ETIWriteQty(binWriter, OrderQty)
                ETIWriteLocalMktDate(binWriter, ExpireDate)
                ETIWriteUInt32(binWriter, MatchInstCrossID)
                ETIWriteString(binWriter, PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(binWriter, PartyIDOrderOriginationFirm, 7)
                ETIWriteString(binWriter, PartyIDBeneficiary, 9)
                ETIWriteUInt8(binWriter, ApplSeqIndicator)
                ETIWriteUInt8(binWriter, ProductComplex)
                ETIWriteUInt8(binWriter, Side)
                ETIWriteUInt8(binWriter, OrdType)
                ETIWriteUInt8(binWriter, PriceValidityCheckType)
                ETIWriteUInt8(binWriter, ExecInst)
                ETIWriteUInt8(binWriter, TimeInForce)
                ETIWriteUInt8(binWriter, TradingCapacity)
                ETIWriteString(binWriter, PartyIDLocationID, 2)
                ETIWriteString(binWriter, ComplianceText, 20)
                ETIWriteString(binWriter, CustOrderHandlingInst, 1)
                ' Width 32 from this version on, where versions 25 and 30 use 20 for the same
                ' field.
                ETIWriteString(binWriter, PartyIDPositionAccount, 32)
                ETIWriteString(binWriter, FreeText1, 12)
                ETIWriteString(binWriter, FreeText2, 12)
                ETIWriteString(binWriter, FreeText3, 12)
                ETIWriteCounter8(binWriter, Convert.ToByte(LegOrds.Count))
                ETIWritePad(binWriter, 7)
                For Each LegOrd As ETILegOrd In LegOrds
                    ETIWriteString(binWriter, LegOrd.LegAccount, 2)
                    ETIWriteChar(binWriter, LegOrd.LegPositionEffect)
                    ETIWritePad(binWriter, 5)
                Next
            ' Versions 60 and 61 drop ComplianceID and put PartyIDClientID,
            ' PartyIDInvestmentDecisionMaker and ExecutingTrader after Price. ValueCheckTypeValue
            ' and the two OrderAttribute bytes join the byte run, and two qualifiers close it.
            ' FIXClOrdID follows the free texts, and the counter pad becomes 6.
            Case 60, 61
                WriteRequestHeader(binWriter)
                ETIWriteUInt64(binWriter, ClOrdID)
                ETIWriteInt64(binWriter, SecurityID)
                ETIWritePriceType(binWriter, Price)
                ETIWriteUInt64(binWriter, PartyIDClientID)
                ETIWriteUInt64(binWriter, PartyIDInvestmentDecisionMaker)
                ETIWriteUInt64(binWriter, ExecutingTrader)
                ETIWriteInt32(binWriter, MarketSegmentID)
                ETIWriteQty(binWriter, OrderQty)
                ETIWriteLocalMktDate(binWriter, ExpireDate)
                ETIWriteUInt32(binWriter, MatchInstCrossID)
                ETIWriteString(binWriter, PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(binWriter, PartyIDOrderOriginationFirm, 7)
                ETIWriteString(binWriter, PartyIDBeneficiary, 9)
                ETIWriteUInt8(binWriter, ApplSeqIndicator)
                ETIWriteUInt8(binWriter, ProductComplex)
                ETIWriteUInt8(binWriter, Side)
                ETIWriteUInt8(binWriter, OrdType)
                ETIWriteUInt8(binWriter, PriceValidityCheckType)
                ' These three bytes sit between PriceValidityCheckType and ExecInst, so ExecInst,
                ' TimeInForce and TradingCapacity each come three fields later than in version 50.
                ETIWriteUInt8(binWriter, ValueCheckTypeValue)
                ETIWriteUInt8(binWriter, OrderAttributeLiquidityProvision)
                ETIWriteUInt8(binWriter, OrderAttributeRiskReduction)
                ETIWriteUInt8(binWriter, ExecInst)
                ETIWriteUInt8(binWriter, TimeInForce)
                ETIWriteUInt8(binWriter, TradingCapacity)
                ETIWriteUInt8(binWriter, PartyIDInvestmentDecisionMakerQualifier)
                ETIWriteUInt8(binWriter, ExecutingTraderQualifier)
                ETIWriteString(binWriter, PartyIDLocationID, 2)
                ETIWriteString(binWriter, ComplianceText, 20)
                ETIWriteString(binWriter, CustOrderHandlingInst, 1)
                ETIWriteString(binWriter, PartyIDPositionAccount, 32)
                ETIWriteString(binWriter, FreeText1, 12)
                ETIWriteString(binWriter, FreeText2, 12)
                ETIWriteString(binWriter, FreeText3, 12)
                ' FIXClOrdID at width 20 sits after FreeText3 and immediately before the leg
                ' counter.
                ETIWriteString(binWriter, FIXClOrdID, 20)
                ETIWriteCounter8(binWriter, Convert.ToByte(LegOrds.Count))
                ETIWritePad(binWriter, 6)
                For Each LegOrd As ETILegOrd In LegOrds
                    ETIWriteString(binWriter, LegOrd.LegAccount, 2)
                    ETIWriteChar(binWriter, LegOrd.LegPositionEffect)
                    ETIWritePad(binWriter, 5)
                Next
            ' Versions 70 and 71 keep the version 60 field set but move OrderQty up to follow
            ' Price, ahead of the three UInt64 identifiers. The counter pad drops to 2.
            Case 70, 71
                WriteRequestHeader(binWriter)
                ETIWriteUInt64(binWriter, ClOrdID)
                ETIWriteInt64(binWriter, SecurityID)
                ETIWritePriceType(binWriter, Price)
                ' OrderQty is here rather than after MarketSegmentID. The parser for 70 and 71
                ' reads it at this same point; reading it at the older position would misplace
                ' every later field.
                ETIWriteQty(binWriter, OrderQty)
                ETIWriteUInt64(binWriter, PartyIDClientID)
                ETIWriteUInt64(binWriter, PartyIDInvestmentDecisionMaker)
                ETIWriteUInt64(binWriter, ExecutingTrader)
                ETIWriteInt32(binWriter, MarketSegmentID)
                ETIWriteLocalMktDate(binWriter, ExpireDate)
                ETIWriteUInt32(binWriter, MatchInstCrossID)
                ETIWriteString(binWriter, PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(binWriter, PartyIDOrderOriginationFirm, 7)
                ETIWriteString(binWriter, PartyIDBeneficiary, 9)
                ETIWriteUInt8(binWriter, ApplSeqIndicator)
                ETIWriteUInt8(binWriter, ProductComplex)
                ETIWriteUInt8(binWriter, Side)
                ETIWriteUInt8(binWriter, OrdType)
                ETIWriteUInt8(binWriter, PriceValidityCheckType)
                ETIWriteUInt8(binWriter, ValueCheckTypeValue)
                ETIWriteUInt8(binWriter, OrderAttributeLiquidityProvision)
                ETIWriteUInt8(binWriter, OrderAttributeRiskReduction)
                ETIWriteUInt8(binWriter, ExecInst)
                ETIWriteUInt8(binWriter, TimeInForce)
                ETIWriteUInt8(binWriter, TradingCapacity)
                ETIWriteUInt8(binWriter, PartyIDInvestmentDecisionMakerQualifier)
                ETIWriteUInt8(binWriter, ExecutingTraderQualifier)
                ETIWriteString(binWriter, PartyIDLocationID, 2)
                ETIWriteString(binWriter, ComplianceText, 20)
                ETIWriteString(binWriter, CustOrderHandlingInst, 1)
                ETIWriteString(binWriter, PartyIDPositionAccount, 32)
                ETIWriteString(binWriter, FreeText1, 12)
                ETIWriteString(binWriter, FreeText2, 12)
                ETIWriteString(binWriter, FreeText3, 12)
                ETIWriteString(binWriter, FIXClOrdID, 20)
                ETIWriteCounter8(binWriter, Convert.ToByte(LegOrds.Count))
                ' The pad is 2 for versions 70 and 71, matched by ETIReadPad with 2 in the parser.
                ETIWritePad(binWriter, 2)
                For Each LegOrd As ETILegOrd In LegOrds
                    ETIWriteString(binWriter, LegOrd.LegAccount, 2)
                    ETIWriteChar(binWriter, LegOrd.LegPositionEffect)
                    ETIWritePad(binWriter, 5)
                Next
            ' Versions 80, 81, 90, 91, 100, 101 and 110 all use this layout: the 70 layout plus
            ' OrderOrigination after TradingCapacity, with the counter pad reduced from 2 to 1.
            Case 80, 81, 90, 91, 100, 101, 110
                WriteRequestHeader(binWriter)
                ETIWriteUInt64(binWriter, ClOrdID)
                ETIWriteInt64(binWriter, SecurityID)
                ETIWritePriceType(binWriter, Price)
                ETIWriteQty(binWriter, OrderQty)
                ETIWriteUInt64(binWriter, PartyIDClientID)
                ETIWriteUInt64(binWriter, PartyIDInvestmentDecisionMaker)
                ETIWriteUInt64(binWriter, ExecutingTrader)
                ETIWriteInt32(binWriter, MarketSegmentID)
                ETIWriteLocalMktDate(binWriter, ExpireDate)
                ETIWriteUInt32(binWriter, MatchInstCrossID)
                ETIWriteString(binWriter, PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(binWriter, PartyIDOrderOriginationFirm, 7)
                ETIWriteString(binWriter, PartyIDBeneficiary, 9)
                ETIWriteUInt8(binWriter, ApplSeqIndicator)
                ETIWriteUInt8(binWriter, ProductComplex)
                ETIWriteUInt8(binWriter, Side)
                ETIWriteUInt8(binWriter, OrdType)
                ETIWriteUInt8(binWriter, PriceValidityCheckType)
                ETIWriteUInt8(binWriter, ValueCheckTypeValue)
                ETIWriteUInt8(binWriter, OrderAttributeLiquidityProvision)
                ETIWriteUInt8(binWriter, OrderAttributeRiskReduction)
                ETIWriteUInt8(binWriter, ExecInst)
                ETIWriteUInt8(binWriter, TimeInForce)
                ETIWriteUInt8(binWriter, TradingCapacity)
                ' OrderOrigination is the only field added over versions 70 and 71, and the pad
                ' after the counter is one less.
                ETIWriteUInt8(binWriter, OrderOrigination)
                ETIWriteUInt8(binWriter, PartyIDInvestmentDecisionMakerQualifier)
                ETIWriteUInt8(binWriter, ExecutingTraderQualifier)
                ETIWriteString(binWriter, PartyIDLocationID, 2)
                ETIWriteString(binWriter, ComplianceText, 20)
                ETIWriteString(binWriter, CustOrderHandlingInst, 1)
                ETIWriteString(binWriter, PartyIDPositionAccount, 32)
                ETIWriteString(binWriter, FreeText1, 12)
                ETIWriteString(binWriter, FreeText2, 12)
                ETIWriteString(binWriter, FreeText3, 12)
                ETIWriteString(binWriter, FIXClOrdID, 20)
                ETIWriteCounter8(binWriter, Convert.ToByte(LegOrds.Count))
                ' Pad of 1, one fewer than in 70 and 71, mirroring ETIReadPad with 1 in the
                ' parser.
                ETIWritePad(binWriter, 1)
                For Each LegOrd As ETILegOrd In LegOrds
                    ETIWriteString(binWriter, LegOrd.LegAccount, 2)
                    ETIWriteChar(binWriter, LegOrd.LegPositionEffect)
                    ETIWritePad(binWriter, 5)
                Next
            ' Version 111 adds PartyEndClientIdentification at width 5 after FIXClOrdID and uses a
            ' counter pad of 4.
            Case 111
                WriteRequestHeader(binWriter)
                ETIWriteUInt64(binWriter, ClOrdID)
                ETIWriteInt64(binWriter, SecurityID)
                ETIWritePriceType(binWriter, Price)
                ETIWriteQty(binWriter, OrderQty)
                ETIWriteUInt64(binWriter, PartyIDClientID)
                ETIWriteUInt64(binWriter, PartyIDInvestmentDecisionMaker)
                ETIWriteUInt64(binWriter, ExecutingTrader)
                ETIWriteInt32(binWriter, MarketSegmentID)
                ETIWriteLocalMktDate(binWriter, ExpireDate)
                ETIWriteUInt32(binWriter, MatchInstCrossID)
                ETIWriteString(binWriter, PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(binWriter, PartyIDOrderOriginationFirm, 7)
                ETIWriteString(binWriter, PartyIDBeneficiary, 9)
                ETIWriteUInt8(binWriter, ApplSeqIndicator)
                ETIWriteUInt8(binWriter, ProductComplex)
                ETIWriteUInt8(binWriter, Side)
                ETIWriteUInt8(binWriter, OrdType)
                ETIWriteUInt8(binWriter, PriceValidityCheckType)
                ETIWriteUInt8(binWriter, ValueCheckTypeValue)
                ETIWriteUInt8(binWriter, OrderAttributeLiquidityProvision)
                ETIWriteUInt8(binWriter, OrderAttributeRiskReduction)
                ETIWriteUInt8(binWriter, ExecInst)
                ETIWriteUInt8(binWriter, TimeInForce)
                ETIWriteUInt8(binWriter, TradingCapacity)
                ETIWriteUInt8(binWriter, OrderOrigination)
                ETIWriteUInt8(binWriter, PartyIDInvestmentDecisionMakerQualifier)
                ETIWriteUInt8(binWriter, ExecutingTraderQualifier)
                ETIWriteString(binWriter, PartyIDLocationID, 2)
                ETIWriteString(binWriter, ComplianceText, 20)
                ETIWriteString(binWriter, CustOrderHandlingInst, 1)
                ETIWriteString(binWriter, PartyIDPositionAccount, 32)
                ETIWriteString(binWriter, FreeText1, 12)
                ETIWriteString(binWriter, FreeText2, 12)
                ETIWriteString(binWriter, FreeText3, 12)
                ETIWriteString(binWriter, FIXClOrdID, 20)
                ' Width 5 only in this version. Version 120 and later write the same field at
                ' width 20.
                ETIWriteString(binWriter, PartyEndClientIdentification, 5)
                ETIWriteCounter8(binWriter, Convert.ToByte(LegOrds.Count))
                ' Pad of 4 for version 111, matched by the parser's skip of 4.
                ETIWritePad(binWriter, 4)
                For Each LegOrd As ETILegOrd In LegOrds
                    ETIWriteString(binWriter, LegOrd.LegAccount, 2)
                    ETIWriteChar(binWriter, LegOrd.LegPositionEffect)
                    ETIWritePad(binWriter, 5)
                Next
            ' Version 120 is version 111 with PartyEndClientIdentification widened from 5 to 20
            ' and the counter pad raised from 4 to 5. The field widths grow by 15 and the pad by
            ' 1, 16 units in all.
            Case 120
                WriteRequestHeader(binWriter)
                ETIWriteUInt64(binWriter, ClOrdID)
                ETIWriteInt64(binWriter, SecurityID)
                ETIWritePriceType(binWriter, Price)
                ETIWriteQty(binWriter, OrderQty)
                ETIWriteUInt64(binWriter, PartyIDClientID)
                ETIWriteUInt64(binWriter, PartyIDInvestmentDecisionMaker)
                ETIWriteUInt64(binWriter, ExecutingTrader)
                ETIWriteInt32(binWriter, MarketSegmentID)
                ETIWriteLocalMktDate(binWriter, ExpireDate)
                ETIWriteUInt32(binWriter, MatchInstCrossID)
                ETIWriteString(binWriter, PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(binWriter, PartyIDOrderOriginationFirm, 7)
                ETIWriteString(binWriter, PartyIDBeneficiary, 9)
                ETIWriteUInt8(binWriter, ApplSeqIndicator)
                ETIWriteUInt8(binWriter, ProductComplex)
                ETIWriteUInt8(binWriter, Side)
                ETIWriteUInt8(binWriter, OrdType)
                ETIWriteUInt8(binWriter, PriceValidityCheckType)
                ETIWriteUInt8(binWriter, ValueCheckTypeValue)
                ETIWriteUInt8(binWriter, OrderAttributeLiquidityProvision)
                ETIWriteUInt8(binWriter, OrderAttributeRiskReduction)
                ETIWriteUInt8(binWriter, ExecInst)
                ETIWriteUInt8(binWriter, TimeInForce)
                ETIWriteUInt8(binWriter, TradingCapacity)
                ETIWriteUInt8(binWriter, OrderOrigination)
                ETIWriteUInt8(binWriter, PartyIDInvestmentDecisionMakerQualifier)
                ETIWriteUInt8(binWriter, ExecutingTraderQualifier)
                ETIWriteString(binWriter, PartyIDLocationID, 2)
                ETIWriteString(binWriter, ComplianceText, 20)
                ETIWriteString(binWriter, CustOrderHandlingInst, 1)
                ETIWriteString(binWriter, PartyIDPositionAccount, 32)
                ETIWriteString(binWriter, FreeText1, 12)
                ETIWriteString(binWriter, FreeText2, 12)
                ETIWriteString(binWriter, FreeText3, 12)
                ETIWriteString(binWriter, FIXClOrdID, 20)
                ' Width 20 here and in every later version, against 5 in version 111.
                ETIWriteString(binWriter, PartyEndClientIdentification, 20)
                ETIWriteCounter8(binWriter, Convert.ToByte(LegOrds.Count))
                ' Pad of 5 for version 120, matched by ETIReadPad with 5 in the parser.
                ETIWritePad(binWriter, 5)
                For Each LegOrd As ETILegOrd In LegOrds
                    ETIWriteString(binWriter, LegOrd.LegAccount, 2)
                    ETIWriteChar(binWriter, LegOrd.LegPositionEffect)
                    ETIWritePad(binWriter, 5)
                Next
            ' Versions 121 and 130 add SelfMatchPreventionInstruction right after
            ' ApplSeqIndicator, and the counter pad drops from 5 to 4.
            Case 121, 130
                WriteRequestHeader(binWriter)
                ETIWriteUInt64(binWriter, ClOrdID)
                ETIWriteInt64(binWriter, SecurityID)
                ETIWritePriceType(binWriter, Price)
                ETIWriteQty(binWriter, OrderQty)
                ETIWriteUInt64(binWriter, PartyIDClientID)
                ETIWriteUInt64(binWriter, PartyIDInvestmentDecisionMaker)
                ETIWriteUInt64(binWriter, ExecutingTrader)
                ETIWriteInt32(binWriter, MarketSegmentID)
                ETIWriteLocalMktDate(binWriter, ExpireDate)
                ETIWriteUInt32(binWriter, MatchInstCrossID)
                ETIWriteString(binWriter, PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(binWriter, PartyIDOrderOriginationFirm, 7)
                ETIWriteString(binWriter, PartyIDBeneficiary, 9)
                ETIWriteUInt8(binWriter, ApplSeqIndicator)
                ' The stored Byte is passed directly. With no assignment since InitMessageData,
                ' this passes 100.
                ETIWriteUInt8(binWriter, SelfMatchPreventionInstruction)
                ETIWriteUInt8(binWriter, ProductComplex)
                ETIWriteUInt8(binWriter, Side)
                ETIWriteUInt8(binWriter, OrdType)
                ETIWriteUInt8(binWriter, PriceValidityCheckType)
                ETIWriteUInt8(binWriter, ValueCheckTypeValue)
                ETIWriteUInt8(binWriter, OrderAttributeLiquidityProvision)
                ETIWriteUInt8(binWriter, OrderAttributeRiskReduction)
                ETIWriteUInt8(binWriter, ExecInst)
                ETIWriteUInt8(binWriter, TimeInForce)
                ETIWriteUInt8(binWriter, TradingCapacity)
                ETIWriteUInt8(binWriter, OrderOrigination)
                ETIWriteUInt8(binWriter, PartyIDInvestmentDecisionMakerQualifier)
                ETIWriteUInt8(binWriter, ExecutingTraderQualifier)
                ETIWriteString(binWriter, PartyIDLocationID, 2)
                ETIWriteString(binWriter, ComplianceText, 20)
                ETIWriteString(binWriter, CustOrderHandlingInst, 1)
                ETIWriteString(binWriter, PartyIDPositionAccount, 32)
                ETIWriteString(binWriter, FreeText1, 12)
                ETIWriteString(binWriter, FreeText2, 12)
                ETIWriteString(binWriter, FreeText3, 12)
                ETIWriteString(binWriter, FIXClOrdID, 20)
                ETIWriteString(binWriter, PartyEndClientIdentification, 20)
                ETIWriteCounter8(binWriter, Convert.ToByte(LegOrds.Count))
                ' Pad of 4 for versions 121 and 130, one less than in version 120.
                ETIWritePad(binWriter, 4)
                For Each LegOrd As ETILegOrd In LegOrds
                    ETIWriteString(binWriter, LegOrd.LegAccount, 2)
                    ETIWriteChar(binWriter, LegOrd.LegPositionEffect)
                    ETIWritePad(binWriter, 5)
                Next
            ' Version 131 follows 121/130 but leaves FIXClOrdID out entirely.
            ' PartyEndClientIdentification follows FreeText3 directly, and the counter pad is 0.
            Case 131
                WriteRequestHeader(binWriter)
                ETIWriteUInt64(binWriter, ClOrdID)
                ETIWriteInt64(binWriter, SecurityID)
                ETIWritePriceType(binWriter, Price)
                ETIWriteQty(binWriter, OrderQty)
                ETIWriteUInt64(binWriter, PartyIDClientID)
                ETIWriteUInt64(binWriter, PartyIDInvestmentDecisionMaker)
                ETIWriteUInt64(binWriter, ExecutingTrader)
                ETIWriteInt32(binWriter, MarketSegmentID)
                ETIWriteLocalMktDate(binWriter, ExpireDate)
                ETIWriteUInt32(binWriter, MatchInstCrossID)
                ETIWriteString(binWriter, PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(binWriter, PartyIDOrderOriginationFirm, 7)
                ETIWriteString(binWriter, PartyIDBeneficiary, 9)
                ETIWriteUInt8(binWriter, ApplSeqIndicator)
                ETIWriteUInt8(binWriter, SelfMatchPreventionInstruction)
                ETIWriteUInt8(binWriter, ProductComplex)
                ETIWriteUInt8(binWriter, Side)
                ETIWriteUInt8(binWriter, OrdType)
                ETIWriteUInt8(binWriter, PriceValidityCheckType)
                ETIWriteUInt8(binWriter, ValueCheckTypeValue)
                ETIWriteUInt8(binWriter, OrderAttributeLiquidityProvision)
                ETIWriteUInt8(binWriter, OrderAttributeRiskReduction)
                ETIWriteUInt8(binWriter, ExecInst)
                ETIWriteUInt8(binWriter, TimeInForce)
                ETIWriteUInt8(binWriter, TradingCapacity)
                ETIWriteUInt8(binWriter, OrderOrigination)
                ETIWriteUInt8(binWriter, PartyIDInvestmentDecisionMakerQualifier)
                ETIWriteUInt8(binWriter, ExecutingTraderQualifier)
                ETIWriteString(binWriter, PartyIDLocationID, 2)
                ETIWriteString(binWriter, ComplianceText, 20)
                ETIWriteString(binWriter, CustOrderHandlingInst, 1)
                ETIWriteString(binWriter, PartyIDPositionAccount, 32)
                ETIWriteString(binWriter, FreeText1, 12)
                ETIWriteString(binWriter, FreeText2, 12)
                ETIWriteString(binWriter, FreeText3, 12)
                ' Here the end-client field comes right after FreeText3, because this version
                ' carries no FIXClOrdID.
                ETIWriteString(binWriter, PartyEndClientIdentification, 20)
                ETIWriteCounter8(binWriter, Convert.ToByte(LegOrds.Count))
                ' A pad count of 0, matched by ETIReadPad with 0 in the parser's version 131
                ' branch.
                ETIWritePad(binWriter, 0)
                For Each LegOrd As ETILegOrd In LegOrds
                    ETIWriteString(binWriter, LegOrd.LegAccount, 2)
                    ETIWriteChar(binWriter, LegOrd.LegPositionEffect)
                    ETIWritePad(binWriter, 5)
                Next
            ' Version 140 restores FIXClOrdID after the free texts and adds CrossMatchInstruction
            ' right after SelfMatchPreventionInstruction. It uses a counter pad of 3.
            Case 140
                WriteRequestHeader(binWriter)
                ETIWriteUInt64(binWriter, ClOrdID)
                ETIWriteInt64(binWriter, SecurityID)
                ETIWritePriceType(binWriter, Price)
                ETIWriteQty(binWriter, OrderQty)
                ETIWriteUInt64(binWriter, PartyIDClientID)
                ETIWriteUInt64(binWriter, PartyIDInvestmentDecisionMaker)
                ETIWriteUInt64(binWriter, ExecutingTrader)
                ETIWriteInt32(binWriter, MarketSegmentID)
                ETIWriteLocalMktDate(binWriter, ExpireDate)
                ETIWriteUInt32(binWriter, MatchInstCrossID)
                ETIWriteString(binWriter, PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(binWriter, PartyIDOrderOriginationFirm, 7)
                ETIWriteString(binWriter, PartyIDBeneficiary, 9)
                ETIWriteUInt8(binWriter, ApplSeqIndicator)
                ETIWriteUInt8(binWriter, SelfMatchPreventionInstruction)
                ' Only version 140 writes this. It is Nullable, unlike the
                ' SelfMatchPreventionInstruction byte just before it.
                ETIWriteUInt8(binWriter, CrossMatchInstruction)
                ETIWriteUInt8(binWriter, ProductComplex)
                ETIWriteUInt8(binWriter, Side)
                ETIWriteUInt8(binWriter, OrdType)
                ETIWriteUInt8(binWriter, PriceValidityCheckType)
                ETIWriteUInt8(binWriter, ValueCheckTypeValue)
                ETIWriteUInt8(binWriter, OrderAttributeLiquidityProvision)
                ETIWriteUInt8(binWriter, OrderAttributeRiskReduction)
                ETIWriteUInt8(binWriter, ExecInst)
                ETIWriteUInt8(binWriter, TimeInForce)
                ETIWriteUInt8(binWriter, TradingCapacity)
                ETIWriteUInt8(binWriter, OrderOrigination)
                ETIWriteUInt8(binWriter, PartyIDInvestmentDecisionMakerQualifier)
                ETIWriteUInt8(binWriter, ExecutingTraderQualifier)
                ETIWriteString(binWriter, PartyIDLocationID, 2)
                ETIWriteString(binWriter, ComplianceText, 20)
                ETIWriteString(binWriter, CustOrderHandlingInst, 1)
                ETIWriteString(binWriter, PartyIDPositionAccount, 32)
                ETIWriteString(binWriter, FreeText1, 12)
                ETIWriteString(binWriter, FreeText2, 12)
                ETIWriteString(binWriter, FreeText3, 12)
                ETIWriteString(binWriter, FIXClOrdID, 20)
                ETIWriteString(binWriter, PartyEndClientIdentification, 20)
                ETIWriteCounter8(binWriter, Convert.ToByte(LegOrds.Count))
                ' Pad of 3 for version 140, matched by the parser's skip of 3.
                ETIWritePad(binWriter, 3)
                For Each LegOrd As ETILegOrd In LegOrds
                    ETIWriteString(binWriter, LegOrd.LegAccount, 2)
                    ETIWriteChar(binWriter, LegOrd.LegPositionEffect)
                    ETIWritePad(binWriter, 5)
                Next
        End Select
        ' MemoryStream.ToArray copies the whole contents regardless of the current Position, so no
        ' seek is needed. For a version with no Case, the stream is empty and the array has length
        ' 0.
        Return bwMessage.ToArray()
    End Function

    ''' <summary>
    ''' Fills the fields from pbData using the layout for MessageVersion. Each Case reads the
    ''' request header and then every field in the same order and widths as the matching Case of
    ''' BuildMessageBytes. Fields the chosen version does not carry are not assigned here, so they
    ''' keep whatever value they held before parsing.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData As Byte())
        ' Read a memory stream of the byte data as a binary stream for convenience
        Dim bwMessage As New System.IO.MemoryStream(pbData)
        ' Built with UTF8 like the writer in BuildMessageBytes, so text is decoded with the same
        ' encoding it was written with.
        Dim binReader As New System.IO.BinaryReader(bwMessage, System.Text.Encoding.UTF8)
        ' The list is replaced before the Select. Legs from an earlier parse never mix with the
        ' ones read here, and a version with no Case leaves an empty list.
        LegOrds = New List(Of ETILegOrd)
        ' The same single read of MessageVersion as in the builder. The two Select blocks must
        ' list the same version numbers.
        Dim lVersion As Int16 = MessageVersion
        Select Case lVersion
            ' The version 1 reading order mirrors the version 1 build: origination firm at width
            ' 3, then RegulatoryText, the free texts, the counter and a pad of 2.
            Case 1
                ReadRequestHeader(binReader)
                ClOrdID = ETIReadUInt64(binReader)
                SecurityID = ETIReadInt64(binReader)
                Price = ETIReadPriceType(binReader)
                MarketSegmentID = ETIReadInt32(binReader)
                OrderQty = ETIReadQty(binReader)
                ExpireDate = ETIReadLocalMktDate(binReader)
                PartyIDTakeUpTradingFirm = ETIReadString(binReader, 5)
                PartyIDOrderOriginationFirm = ETIReadString(binReader, 3)
                PartyIDBeneficiary = ETIReadString(binReader, 9)
                ApplSeqIndicator = ETIReadUInt8(binReader)
                ProductComplex = ETIReadUInt8(binReader)
                Side = ETIReadUInt8(binReader)
                OrdType = ETIReadUInt8(binReader)
                PriceValidityCheckType = ETIReadUInt8(binReader)
                ExecInst = ETIReadUInt8(binReader)
                TimeInForce = ETIReadUInt8(binReader)
                TradingCapacity = ETIReadUInt8(binReader)
                RegulatoryText = ETIReadString(binReader, 20)
                FreeText1 = ETIReadString(binReader, 12)
                FreeText2 = ETIReadString(binReader, 12)
                FreeText3 = ETIReadString(binReader, 12)
                ' The counter is read as Byte?. If the reader returns Nothing, Convert.ToInt32 of
                ' Nothing gives 0 and no legs are read.
                Dim oLegOrdCount As Byte? = ETIReadCounter8(binReader)
                ' Skips the same 2 pad units the builder writes after the counter for version 1.
                ETIReadPad(binReader, 2)
                ' Runs from 0 to count minus 1. A count of 3 reads indices 0, 1 and 2, and a count
                ' of 0 gives the range 0 To -1, which runs no times.
                For lLegOrdIdx As Integer = 0 To Convert.ToInt32(oLegOrdCount) - 1
                    ' Each pass reads one leg block: the account at width 2, the position-effect
                    ' char, then a skip of 5. This is the same sequence the builder writes per
                    ' leg, and the new entry is appended to LegOrds in wire order.
                    Dim oLegOrd As New ETILegOrd
                    LegOrds.Add(oLegOrd)
                    oLegOrd.LegAccount = ETIReadString(binReader, 2)
                    oLegOrd.LegPositionEffect = ETIReadChar(binReader)
                    ETIReadPad(binReader, 5)
                Next
            ' Version 2 reads RegulatoryID after ExpireDate, the origination firm at width 7, and
            ' skips a pad of 7 after the counter.
            Case 2
                ReadRequestHeader(binReader)
                ClOrdID = ETIReadUInt64(binReader)
                SecurityID = ETIReadInt64(binReader)
                Price = ETIReadPriceType(binReader)
                MarketSegmentID = ETIReadInt32(binReader)
                OrderQty = ETIReadQty(binReader)
                ExpireDate = ETIReadLocalMktDate(binReader)
                RegulatoryID = ETIReadUInt32(binReader)
                PartyIDTakeUpTradingFirm = ETIReadString(binReader, 5)
                PartyIDOrderOriginationFirm = ETIReadString(binReader, 7)
                PartyIDBeneficiary = ETIReadString(binReader, 9)
                ApplSeqIndicator = ETIReadUInt8(binReader)
                ProductComplex = ETIReadUInt8(binReader)
                Side = ETIReadUInt8(binReader)
                OrdType = ETIReadUInt8(binReader)
                PriceValidityCheckType = ETIReadUInt8(binReader)
                ExecInst = ETIReadUInt8(binReader)
                TimeInForce = ETIReadUInt8(binReader)
                TradingCapacity = ETIReadUInt8(binReader)
                PartyIDLocationID = ETIReadString(binReader, 2)
                RegulatoryText = ETIReadString(binReader, 20)
                CustOrderHandlingInst = ETIReadString(binReader, 1)
                FreeText1 = ETIReadString(binReader, 12)
                FreeText2 = ETIReadString(binReader, 12)
                FreeText3 = ETIReadString(binReader, 12)
                Dim oLegOrdCount As Byte? = ETIReadCounter8(binReader)
                ETIReadPad(binReader, 7)
                For lLegOrdIdx As Integer = 0 To Convert.ToInt32(oLegOrdCount) - 1
                    Dim oLegOrd As New ETILegOrd
                    LegOrds.Add(oLegOrd)
                    oLegOrd.LegAccount = ETIReadString(binReader, 2)
                    oLegOrd.LegPositionEffect = ETIReadChar(binReader)
                    ETIReadPad(binReader, 5)
                Next
            ' Version 25 reads ComplianceID straight after Price, before MarketSegmentID,
            ' mirroring the write order. RegulatoryID and RegulatoryText are not assigned by this
            ' branch.
            Case 25
                ReadRequestHeader(binReader)
                ClOrdID = ETIReadUInt64(binReader)
                SecurityID = ETIReadInt64(binReader)
                Price = ETIReadPriceType(binReader)
                ComplianceID = ETIReadUInt64(binReader)
                MarketSegmentID = ETIReadInt32(binReader)
                OrderQty = ETIReadQty(binReader)
                ExpireDate = ETIReadLocalMktDate(binReader)
                PartyIDTakeUpTradingFirm = ETIReadString(binReader, 5)
                PartyIDOrderOriginationFirm = ETIReadString(binReader, 7)
                PartyIDBeneficiary = ETIReadString(binReader, 9)
                ApplSeqIndicator = ETIReadUInt8(binReader)
                ProductComplex = ETIReadUInt8(binReader)
                Side = ETIReadUInt8(binReader)
                OrdType = ETIReadUInt8(binReader)
                PriceValidityCheckType = ETIReadUInt8(binReader)
                ExecInst = ETIReadUInt8(binReader)
                TimeInForce = ETIReadUInt8(binReader)
                TradingCapacity = ETIReadUInt8(binReader)
                PartyIDLocationID = ETIReadString(binReader, 2)
                ComplianceText = ETIReadString(binReader, 20)
                CustOrderHandlingInst = ETIReadString(binReader, 1)
                ' Width 20 for versions 25 and 30; from version 40 on it is 32.
                PartyIDPositionAccount = ETIReadString(binReader, 20)
                FreeText1 = ETIReadString(binReader, 12)
                FreeText2 = ETIReadString(binReader, 12)
                FreeText3 = ETIReadString(binReader, 12)
                Dim oLegOrdCount As Byte? = ETIReadCounter8(binReader)
                ETIReadPad(binReader, 7)
                For lLegOrdIdx As Integer = 0 To Convert.ToInt32(oLegOrdCount) - 1
                    Dim oLegOrd As New ETILegOrd
                    LegOrds.Add(oLegOrd)
                    oLegOrd.LegAccount = ETIReadString(binReader, 2)
                    oLegOrd.LegPositionEffect = ETIReadChar(binReader)
                    ETIReadPad(binReader, 5)
                Next
            ' Version 30 reads MatchInstCrossID after ExpireDate and skips only 3 pad units after
            ' the counter.
            Case 30
                ReadRequestHeader(binReader)
                ClOrdID = ETIReadUInt64(binReader)
                SecurityID = ETIReadInt64(binReader)
                Price = ETIReadPriceType(binReader)
                ComplianceID = ETIReadUInt64(binReader)
                MarketSegmentID = ETIReadInt32(binReader)
                OrderQty = ETIReadQty(binReader)
                ExpireDate = ETIReadLocalMktDate(binReader)
                MatchInstCrossID = ETIReadUInt32(binReader)
                PartyIDTakeUpTradingFirm = ETIReadString(binReader, 5)
                PartyIDOrderOriginationFirm = ETIReadString(binReader, 7)
                PartyIDBeneficiary = ETIReadString(binReader, 9)
                ApplSeqIndicator = ETIReadUInt8(binReader)
                ProductComplex = ETIReadUInt8(binReader)
                Side = ETIReadUInt8(binReader)
                OrdType = ETIReadUInt8(binReader)
                PriceValidityCheckType = ETIReadUInt8(binReader)
                ExecInst = ETIReadUInt8(binReader)
                TimeInForce = ETIReadUInt8(binReader)
                TradingCapacity = ETIReadUInt8(binReader)
                PartyIDLocationID = ETIReadString(binReader, 2)
                ComplianceText = ETIReadString(binReader, 20)
                CustOrderHandlingInst = ETIReadString(binReader, 1)
                PartyIDPositionAccount = ETIReadString(binReader, 20)
                FreeText1 = ETIReadString(binReader, 12)
                FreeText2 = ETIReadString(binReader, 12)
                FreeText3 = ETIReadString(binReader, 12)
                Dim oLegOrdCount As Byte? = ETIReadCounter8(binReader)
                ETIReadPad(binReader, 3)
                For lLegOrdIdx As Integer = 0 To Convert.ToInt32(oLegOrdCount) - 1
                    Dim oLegOrd As New ETILegOrd
                    LegOrds.Add(oLegOrd)
                    oLegOrd.LegAccount = ETIReadString(binReader, 2)
                    oLegOrd.LegPositionEffect = ETIReadChar(binReader)
                    ETIReadPad(binReader, 5)
                Next
            ' Versions 40 and 50 read the position account at width 32 and skip 7 pad units after
            ' the counter.
            Case 40, 50
                ReadRequestHeader(binReader)
                ClOrdID = ETIReadUInt64(binReader)
                SecurityID = ETIReadInt64(binReader)
                Price = ETIReadPriceType(binReader)
                ComplianceID = ETIReadUInt64(binReader)
                MarketSegmentID = ETIReadInt32(binReader)
                OrderQty = ETIReadQty(binReader)
                ExpireDate = ETIReadLocalMktDate(binReader)
                MatchInstCrossID = ETIReadUInt32(binReader)
                PartyIDTakeUpTradingFirm = ETIReadString(binReader, 5)
                PartyIDOrderOriginationFirm = ETIReadString(binReader, 7)
                PartyIDBeneficiary = ETIReadString(binReader, 9)
                ApplSeqIndicator = ETIReadUInt8(binReader)
                ProductComplex = ETIReadUInt8(binReader)
                Side = ETIReadUInt8(binReader)
                OrdType = ETIReadUInt8(binReader)
                PriceValidityCheckType = ETIReadUInt8(binReader)
                ExecInst = ETIReadUInt8(binReader)
                TimeInForce = ETIReadUInt8(binReader)
                TradingCapacity = ETIReadUInt8(binReader)
                PartyIDLocationID = ETIReadString(binReader, 2)
                ComplianceText = ETIReadString(binReader, 20)
                CustOrderHandlingInst = ETIReadString(binReader, 1)
                PartyIDPositionAccount = ETIReadString(binReader, 32)
                FreeText1 = ETIReadString(binReader, 12)
                FreeText2 = ETIReadString(binReader, 12)
                FreeText3 = ETIReadString(binReader, 12)
                Dim oLegOrdCount As Byte? = ETIReadCounter8(binReader)
                ETIReadPad(binReader, 7)
                For lLegOrdIdx As Integer = 0 To Convert.ToInt32(oLegOrdCount) - 1
                    Dim oLegOrd As New ETILegOrd
                    LegOrds.Add(oLegOrd)
                    oLegOrd.LegAccount = ETIReadString(binReader, 2)
                    oLegOrd.LegPositionEffect = ETIReadChar(binReader)
                    ETIReadPad(binReader, 5)
                Next
            ' Versions 60 and 61 read the three UInt64 identifiers where ComplianceID used to be,
            ' so ComplianceID is left untouched by this branch.
            Case 60, 61
                ReadRequestHeader(binReader)
                ClOrdID = ETIReadUInt64(binReader)
                SecurityID = ETIReadInt64(binReader)
                Price = ETIReadPriceType(binReader)
                PartyIDClientID = ETIReadUInt64(binReader)
                PartyIDInvestmentDecisionMaker = ETIReadUInt64(binReader)
                ExecutingTrader = ETIReadUInt64(binReader)
                MarketSegmentID = ETIReadInt32(binReader)
                OrderQty = ETIReadQty(binReader)
                ExpireDate = ETIReadLocalMktDate(binReader)
                MatchInstCrossID = ETIReadUInt32(binReader)
                PartyIDTakeUpTradingFirm = ETIReadString(binReader, 5)
                PartyIDOrderOriginationFirm = ETIReadString(binReader, 7)
                PartyIDBeneficiary = ETIReadString(binReader, 9)
                ApplSeqIndicator = ETIReadUInt8(binReader)
                ProductComplex = ETIReadUInt8(binReader)
                Side = ETIReadUInt8(binReader)
                OrdType = ETIReadUInt8(binReader)
                PriceValidityCheckType = ETIReadUInt8(binReader)
                ValueCheckTypeValue = ETIReadUInt8(binReader)
                OrderAttributeLiquidityProvision = ETIReadUInt8(binReader)
                OrderAttributeRiskReduction = ETIReadUInt8(binReader)
                ExecInst = ETIReadUInt8(binReader)
                TimeInForce = ETIReadUInt8(binReader)
                TradingCapacity = ETIReadUInt8(binReader)
                PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(binReader)
                ExecutingTraderQualifier = ETIReadUInt8(binReader)
                PartyIDLocationID = ETIReadString(binReader, 2)
                ComplianceText = ETIReadString(binReader, 20)
                CustOrderHandlingInst = ETIReadString(binReader, 1)
                PartyIDPositionAccount = ETIReadString(binReader, 32)
                FreeText1 = ETIReadString(binReader, 12)
                FreeText2 = ETIReadString(binReader, 12)
                FreeText3 = ETIReadString(binReader, 12)
                ' FIXClOrdID at width 20, followed by the counter and a 6-unit pad.
                FIXClOrdID = ETIReadString(binReader, 20)
                Dim oLegOrdCount As Byte? = ETIReadCounter8(binReader)
                ETIReadPad(binReader, 6)
                For lLegOrdIdx As Integer = 0 To Convert.ToInt32(oLegOrdCount) - 1
                    Dim oLegOrd As New ETILegOrd
                    LegOrds.Add(oLegOrd)
                    oLegOrd.LegAccount = ETIReadString(binReader, 2)
                    oLegOrd.LegPositionEffect = ETIReadChar(binReader)
                    ETIReadPad(binReader, 5)
                Next
            ' Versions 70 and 71 read OrderQty right after Price. All later fields therefore sit
            ' after the three identifiers, exactly as the 70/71 build writes them.
            Case 70, 71
                ReadRequestHeader(binReader)
                ClOrdID = ETIReadUInt64(binReader)
                SecurityID = ETIReadInt64(binReader)
                Price = ETIReadPriceType(binReader)
                OrderQty = ETIReadQty(binReader)
                PartyIDClientID = ETIReadUInt64(binReader)
                PartyIDInvestmentDecisionMaker = ETIReadUInt64(binReader)
                ExecutingTrader = ETIReadUInt64(binReader)
                MarketSegmentID = ETIReadInt32(binReader)
                ExpireDate = ETIReadLocalMktDate(binReader)
                MatchInstCrossID = ETIReadUInt32(binReader)
                PartyIDTakeUpTradingFirm = ETIReadString(binReader, 5)
                PartyIDOrderOriginationFirm = ETIReadString(binReader, 7)
                PartyIDBeneficiary = ETIReadString(binReader, 9)
                ApplSeqIndicator = ETIReadUInt8(binReader)
                ProductComplex = ETIReadUInt8(binReader)
                Side = ETIReadUInt8(binReader)
                OrdType = ETIReadUInt8(binReader)
                PriceValidityCheckType = ETIReadUInt8(binReader)
                ValueCheckTypeValue = ETIReadUInt8(binReader)
                OrderAttributeLiquidityProvision = ETIReadUInt8(binReader)
                OrderAttributeRiskReduction = ETIReadUInt8(binReader)
                ExecInst = ETIReadUInt8(binReader)
                TimeInForce = ETIReadUInt8(binReader)
                TradingCapacity = ETIReadUInt8(binReader)
                PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(binReader)
                ExecutingTraderQualifier = ETIReadUInt8(binReader)
                PartyIDLocationID = ETIReadString(binReader, 2)
                ComplianceText = ETIReadString(binReader, 20)
                CustOrderHandlingInst = ETIReadString(binReader, 1)
                PartyIDPositionAccount = ETIReadString(binReader, 32)
                FreeText1 = ETIReadString(binReader, 12)
                FreeText2 = ETIReadString(binReader, 12)
                FreeText3 = ETIReadString(binReader, 12)
                FIXClOrdID = ETIReadString(binReader, 20)
                Dim oLegOrdCount As Byte? = ETIReadCounter8(binReader)
                ETIReadPad(binReader, 2)
                For lLegOrdIdx As Integer = 0 To Convert.ToInt32(oLegOrdCount) - 1
                    Dim oLegOrd As New ETILegOrd
                    LegOrds.Add(oLegOrd)
                    oLegOrd.LegAccount = ETIReadString(binReader, 2)
                    oLegOrd.LegPositionEffect = ETIReadChar(binReader)
                    ETIReadPad(binReader, 5)
                Next
            ' For these seven versions, OrderOrigination is read after TradingCapacity and the pad
            ' after the counter is 1.
            Case 80, 81, 90, 91, 100, 101, 110
                ReadRequestHeader(binReader)
                ClOrdID = ETIReadUInt64(binReader)
                SecurityID = ETIReadInt64(binReader)
                Price = ETIReadPriceType(binReader)
                OrderQty = ETIReadQty(binReader)
                PartyIDClientID = ETIReadUInt64(binReader)
                PartyIDInvestmentDecisionMaker = ETIReadUInt64(binReader)
                ExecutingTrader = ETIReadUInt64(binReader)
                MarketSegmentID = ETIReadInt32(binReader)
                ExpireDate = ETIReadLocalMktDate(binReader)
                MatchInstCrossID = ETIReadUInt32(binReader)
                PartyIDTakeUpTradingFirm = ETIReadString(binReader, 5)
                PartyIDOrderOriginationFirm = ETIReadString(binReader, 7)
                PartyIDBeneficiary = ETIReadString(binReader, 9)
                ApplSeqIndicator = ETIReadUInt8(binReader)
                ProductComplex = ETIReadUInt8(binReader)
                Side = ETIReadUInt8(binReader)
                OrdType = ETIReadUInt8(binReader)
                PriceValidityCheckType = ETIReadUInt8(binReader)
                ValueCheckTypeValue = ETIReadUInt8(binReader)
                OrderAttributeLiquidityProvision = ETIReadUInt8(binReader)
                OrderAttributeRiskReduction = ETIReadUInt8(binReader)
                ExecInst = ETIReadUInt8(binReader)
                TimeInForce = ETIReadUInt8(binReader)
                TradingCapacity = ETIReadUInt8(binReader)
                OrderOrigination = ETIReadUInt8(binReader)
                PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(binReader)
                ExecutingTraderQualifier = ETIReadUInt8(binReader)
                PartyIDLocationID = ETIReadString(binReader, 2)
                ComplianceText = ETIReadString(binReader, 20)
                CustOrderHandlingInst = ETIReadString(binReader, 1)
                PartyIDPositionAccount = ETIReadString(binReader, 32)
                FreeText1 = ETIReadString(binReader, 12)
                FreeText2 = ETIReadString(binReader, 12)
                FreeText3 = ETIReadString(binReader, 12)
                FIXClOrdID = ETIReadString(binReader, 20)
                Dim oLegOrdCount As Byte? = ETIReadCounter8(binReader)
                ETIReadPad(binReader, 1)
                For lLegOrdIdx As Integer = 0 To Convert.ToInt32(oLegOrdCount) - 1
                    Dim oLegOrd As New ETILegOrd
                    LegOrds.Add(oLegOrd)
                    oLegOrd.LegAccount = ETIReadString(binReader, 2)
                    oLegOrd.LegPositionEffect = ETIReadChar(binReader)
                    ETIReadPad(binReader, 5)
                Next
            ' Version 111 reads PartyEndClientIdentification at width 5 and then skips a pad of 4.
            Case 111
                ReadRequestHeader(binReader)
                ClOrdID = ETIReadUInt64(binReader)
                SecurityID = ETIReadInt64(binReader)
                Price = ETIReadPriceType(binReader)
                OrderQty = ETIReadQty(binReader)
                PartyIDClientID = ETIReadUInt64(binReader)
                PartyIDInvestmentDecisionMaker = ETIReadUInt64(binReader)
                ExecutingTrader = ETIReadUInt64(binReader)
                MarketSegmentID = ETIReadInt32(binReader)
                ExpireDate = ETIReadLocalMktDate(binReader)
                MatchInstCrossID = ETIReadUInt32(binReader)
                PartyIDTakeUpTradingFirm = ETIReadString(binReader, 5)
                PartyIDOrderOriginationFirm = ETIReadString(binReader, 7)
                PartyIDBeneficiary = ETIReadString(binReader, 9)
                ApplSeqIndicator = ETIReadUInt8(binReader)
                ProductComplex = ETIReadUInt8(binReader)
                Side = ETIReadUInt8(binReader)
                OrdType = ETIReadUInt8(binReader)
                PriceValidityCheckType = ETIReadUInt8(binReader)
                ValueCheckTypeValue = ETIReadUInt8(binReader)
                OrderAttributeLiquidityProvision = ETIReadUInt8(binReader)
                OrderAttributeRiskReduction = ETIReadUInt8(binReader)
                ExecInst = ETIReadUInt8(binReader)
                TimeInForce = ETIReadUInt8(binReader)
                TradingCapacity = ETIReadUInt8(binReader)
                OrderOrigination = ETIReadUInt8(binReader)
                PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(binReader)
                ExecutingTraderQualifier = ETIReadUInt8(binReader)
                PartyIDLocationID = ETIReadString(binReader, 2)
                ComplianceText = ETIReadString(binReader, 20)
                CustOrderHandlingInst = ETIReadString(binReader, 1)
                PartyIDPositionAccount = ETIReadString(binReader, 32)
                FreeText1 = ETIReadString(binReader, 12)
                FreeText2 = ETIReadString(binReader, 12)
                FreeText3 = ETIReadString(binReader, 12)
                FIXClOrdID = ETIReadString(binReader, 20)
                PartyEndClientIdentification = ETIReadString(binReader, 5)
                Dim oLegOrdCount As Byte? = ETIReadCounter8(binReader)
                ETIReadPad(binReader, 4)
                For lLegOrdIdx As Integer = 0 To Convert.ToInt32(oLegOrdCount) - 1
                    Dim oLegOrd As New ETILegOrd
                    LegOrds.Add(oLegOrd)
                    oLegOrd.LegAccount = ETIReadString(binReader, 2)
                    oLegOrd.LegPositionEffect = ETIReadChar(binReader)
                    ETIReadPad(binReader, 5)
                Next
            ' Version 120 reads the end-client field at width 20 and skips a pad of 5.
            Case 120
                ReadRequestHeader(binReader)
                ClOrdID = ETIReadUInt64(binReader)
                SecurityID = ETIReadInt64(binReader)
                Price = ETIReadPriceType(binReader)
                OrderQty = ETIReadQty(binReader)
                PartyIDClientID = ETIReadUInt64(binReader)
                PartyIDInvestmentDecisionMaker = ETIReadUInt64(binReader)
                ExecutingTrader = ETIReadUInt64(binReader)
                MarketSegmentID = ETIReadInt32(binReader)
                ExpireDate = ETIReadLocalMktDate(binReader)
                MatchInstCrossID = ETIReadUInt32(binReader)
                PartyIDTakeUpTradingFirm = ETIReadString(binReader, 5)
                PartyIDOrderOriginationFirm = ETIReadString(binReader, 7)
                PartyIDBeneficiary = ETIReadString(binReader, 9)
                ApplSeqIndicator = ETIReadUInt8(binReader)
                ProductComplex = ETIReadUInt8(binReader)
                Side = ETIReadUInt8(binReader)
                OrdType = ETIReadUInt8(binReader)
                PriceValidityCheckType = ETIReadUInt8(binReader)
                ValueCheckTypeValue = ETIReadUInt8(binReader)
                OrderAttributeLiquidityProvision = ETIReadUInt8(binReader)
                OrderAttributeRiskReduction = ETIReadUInt8(binReader)
                ExecInst = ETIReadUInt8(binReader)
                TimeInForce = ETIReadUInt8(binReader)
                TradingCapacity = ETIReadUInt8(binReader)
                OrderOrigination = ETIReadUInt8(binReader)
                PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(binReader)
                ExecutingTraderQualifier = ETIReadUInt8(binReader)
                PartyIDLocationID = ETIReadString(binReader, 2)
                ComplianceText = ETIReadString(binReader, 20)
                CustOrderHandlingInst = ETIReadString(binReader, 1)
                PartyIDPositionAccount = ETIReadString(binReader, 32)
                FreeText1 = ETIReadString(binReader, 12)
                FreeText2 = ETIReadString(binReader, 12)
                FreeText3 = ETIReadString(binReader, 12)
                FIXClOrdID = ETIReadString(binReader, 20)
                PartyEndClientIdentification = ETIReadString(binReader, 20)
                Dim oLegOrdCount As Byte? = ETIReadCounter8(binReader)
                ETIReadPad(binReader, 5)
                For lLegOrdIdx As Integer = 0 To Convert.ToInt32(oLegOrdCount) - 1
                    Dim oLegOrd As New ETILegOrd
                    LegOrds.Add(oLegOrd)
                    oLegOrd.LegAccount = ETIReadString(binReader, 2)
                    oLegOrd.LegPositionEffect = ETIReadChar(binReader)
                    ETIReadPad(binReader, 5)
                Next
            ' Versions 121 and 130 read the self-match-prevention byte between ApplSeqIndicator
            ' and ProductComplex, and skip a pad of 4 after the counter.
            Case 121, 130
                ReadRequestHeader(binReader)
                ClOrdID = ETIReadUInt64(binReader)
                SecurityID = ETIReadInt64(binReader)
                Price = ETIReadPriceType(binReader)
                OrderQty = ETIReadQty(binReader)
                PartyIDClientID = ETIReadUInt64(binReader)
                PartyIDInvestmentDecisionMaker = ETIReadUInt64(binReader)
                ExecutingTrader = ETIReadUInt64(binReader)
                MarketSegmentID = ETIReadInt32(binReader)
                ExpireDate = ETIReadLocalMktDate(binReader)
                MatchInstCrossID = ETIReadUInt32(binReader)
                PartyIDTakeUpTradingFirm = ETIReadString(binReader, 5)
                PartyIDOrderOriginationFirm = ETIReadString(binReader, 7)
                PartyIDBeneficiary = ETIReadString(binReader, 9)
                ApplSeqIndicator = ETIReadUInt8(binReader)
                ' GetValueOrDefault uses the current value as its fallback. A Nothing from the
                ' reader leaves the field as it was, for example 100 after InitMessageData, while
                ' a read value of 5 replaces it with 5.
                SelfMatchPreventionInstruction = ETIReadUInt8(binReader).GetValueOrDefault(SelfMatchPreventionInstruction)
                ProductComplex = ETIReadUInt8(binReader)
                Side = ETIReadUInt8(binReader)
                OrdType = ETIReadUInt8(binReader)
                PriceValidityCheckType = ETIReadUInt8(binReader)
                ValueCheckTypeValue = ETIReadUInt8(binReader)
                OrderAttributeLiquidityProvision = ETIReadUInt8(binReader)
                OrderAttributeRiskReduction = ETIReadUInt8(binReader)
                ExecInst = ETIReadUInt8(binReader)
                TimeInForce = ETIReadUInt8(binReader)
                TradingCapacity = ETIReadUInt8(binReader)
                OrderOrigination = ETIReadUInt8(binReader)
                PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(binReader)
                ExecutingTraderQualifier = ETIReadUInt8(binReader)
                PartyIDLocationID = ETIReadString(binReader, 2)
                ComplianceText = ETIReadString(binReader, 20)
                CustOrderHandlingInst = ETIReadString(binReader, 1)
                PartyIDPositionAccount = ETIReadString(binReader, 32)
                FreeText1 = ETIReadString(binReader, 12)
                FreeText2 = ETIReadString(binReader, 12)
                FreeText3 = ETIReadString(binReader, 12)
                FIXClOrdID = ETIReadString(binReader, 20)
                PartyEndClientIdentification = ETIReadString(binReader, 20)
                Dim oLegOrdCount As Byte? = ETIReadCounter8(binReader)
                ETIReadPad(binReader, 4)
                For lLegOrdIdx As Integer = 0 To Convert.ToInt32(oLegOrdCount) - 1
                    Dim oLegOrd As New ETILegOrd
                    LegOrds.Add(oLegOrd)
                    oLegOrd.LegAccount = ETIReadString(binReader, 2)
                    oLegOrd.LegPositionEffect = ETIReadChar(binReader)
                    ETIReadPad(binReader, 5)
                Next
            ' Version 131 reads no FIXClOrdID, so that field keeps its prior value. The end-client
            ' field follows FreeText3 directly.
            Case 131
                ReadRequestHeader(binReader)
                ClOrdID = ETIReadUInt64(binReader)
                SecurityID = ETIReadInt64(binReader)
                Price = ETIReadPriceType(binReader)
                OrderQty = ETIReadQty(binReader)
                PartyIDClientID = ETIReadUInt64(binReader)
                PartyIDInvestmentDecisionMaker = ETIReadUInt64(binReader)
                ExecutingTrader = ETIReadUInt64(binReader)
                MarketSegmentID = ETIReadInt32(binReader)
                ExpireDate = ETIReadLocalMktDate(binReader)
                MatchInstCrossID = ETIReadUInt32(binReader)
                PartyIDTakeUpTradingFirm = ETIReadString(binReader, 5)
                PartyIDOrderOriginationFirm = ETIReadString(binReader, 7)
                PartyIDBeneficiary = ETIReadString(binReader, 9)
                ApplSeqIndicator = ETIReadUInt8(binReader)
                ' Same fallback as in versions 121 and 130: the existing value survives a Nothing
                ' read.
                SelfMatchPreventionInstruction = ETIReadUInt8(binReader).GetValueOrDefault(SelfMatchPreventionInstruction)
                ProductComplex = ETIReadUInt8(binReader)
                Side = ETIReadUInt8(binReader)
                OrdType = ETIReadUInt8(binReader)
                PriceValidityCheckType = ETIReadUInt8(binReader)
                ValueCheckTypeValue = ETIReadUInt8(binReader)
                OrderAttributeLiquidityProvision = ETIReadUInt8(binReader)
                OrderAttributeRiskReduction = ETIReadUInt8(binReader)
                ExecInst = ETIReadUInt8(binReader)
                TimeInForce = ETIReadUInt8(binReader)
                TradingCapacity = ETIReadUInt8(binReader)
                OrderOrigination = ETIReadUInt8(binReader)
                PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(binReader)
                ExecutingTraderQualifier = ETIReadUInt8(binReader)
                PartyIDLocationID = ETIReadString(binReader, 2)
                ComplianceText = ETIReadString(binReader, 20)
                CustOrderHandlingInst = ETIReadString(binReader, 1)
                PartyIDPositionAccount = ETIReadString(binReader, 32)
                FreeText1 = ETIReadString(binReader, 12)
                FreeText2 = ETIReadString(binReader, 12)
                FreeText3 = ETIReadString(binReader, 12)
                PartyEndClientIdentification = ETIReadString(binReader, 20)
                Dim oLegOrdCount As Byte? = ETIReadCounter8(binReader)
                ' Zero pad units to skip, matching ETIWritePad with 0 in the builder for version
                ' 131.
                ETIReadPad(binReader, 0)
                For lLegOrdIdx As Integer = 0 To Convert.ToInt32(oLegOrdCount) - 1
                    Dim oLegOrd As New ETILegOrd
                    LegOrds.Add(oLegOrd)
                    oLegOrd.LegAccount = ETIReadString(binReader, 2)
                    oLegOrd.LegPositionEffect = ETIReadChar(binReader)
                    ETIReadPad(binReader, 5)
                Next
            ' Version 140 reads CrossMatchInstruction right after the self-match-prevention byte
            ' and FIXClOrdID after the free texts, then skips a pad of 3.
            Case 140
                ReadRequestHeader(binReader)
                ClOrdID = ETIReadUInt64(binReader)
                SecurityID = ETIReadInt64(binReader)
                Price = ETIReadPriceType(binReader)
                OrderQty = ETIReadQty(binReader)
                PartyIDClientID = ETIReadUInt64(binReader)
                PartyIDInvestmentDecisionMaker = ETIReadUInt64(binReader)
                ExecutingTrader = ETIReadUInt64(binReader)
                MarketSegmentID = ETIReadInt32(binReader)
                ExpireDate = ETIReadLocalMktDate(binReader)
                MatchInstCrossID = ETIReadUInt32(binReader)
                PartyIDTakeUpTradingFirm = ETIReadString(binReader, 5)
                PartyIDOrderOriginationFirm = ETIReadString(binReader, 7)
                PartyIDBeneficiary = ETIReadString(binReader, 9)
                ApplSeqIndicator = ETIReadUInt8(binReader)
                ' The same fallback to the current value applies here as in versions 121 to 131.
                SelfMatchPreventionInstruction = ETIReadUInt8(binReader).GetValueOrDefault(SelfMatchPreventionInstruction)
                ' Assigned only in this branch. Every other version leaves CrossMatchInstruction
                ' unchanged when parsing.
                CrossMatchInstruction = ETIReadUInt8(binReader)
                ProductComplex = ETIReadUInt8(binReader)
                Side = ETIReadUInt8(binReader)
                OrdType = ETIReadUInt8(binReader)
                PriceValidityCheckType = ETIReadUInt8(binReader)
                ValueCheckTypeValue = ETIReadUInt8(binReader)
                OrderAttributeLiquidityProvision = ETIReadUInt8(binReader)
                OrderAttributeRiskReduction = ETIReadUInt8(binReader)
                ExecInst = ETIReadUInt8(binReader)
                TimeInForce = ETIReadUInt8(binReader)
                TradingCapacity = ETIReadUInt8(binReader)
                OrderOrigination = ETIReadUInt8(binReader)
                PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(binReader)
                ExecutingTraderQualifier = ETIReadUInt8(binReader)
                PartyIDLocationID = ETIReadString(binReader, 2)
                ComplianceText = ETIReadString(binReader, 20)
                CustOrderHandlingInst = ETIReadString(binReader, 1)
                PartyIDPositionAccount = ETIReadString(binReader, 32)
                FreeText1 = ETIReadString(binReader, 12)
                FreeText2 = ETIReadString(binReader, 12)
                FreeText3 = ETIReadString(binReader, 12)
                FIXClOrdID = ETIReadString(binReader, 20)
                PartyEndClientIdentification = ETIReadString(binReader, 20)
                Dim oLegOrdCount As Byte? = ETIReadCounter8(binReader)
                ETIReadPad(binReader, 3)
                For lLegOrdIdx As Integer = 0 To Convert.ToInt32(oLegOrdCount) - 1
                    Dim oLegOrd As New ETILegOrd
                    LegOrds.Add(oLegOrd)
                    oLegOrd.LegAccount = ETIReadString(binReader, 2)
                    oLegOrd.LegPositionEffect = ETIReadChar(binReader)
                    ETIReadPad(binReader, 5)
                Next
        End Select
    End Sub


    ''' <summary>
    ''' Produces an XML element holding every field as an attribute, independent of MessageVersion.
    ''' Fields the current version does not carry, such as RegulatoryID outside version 2, still
    ''' appear with whatever value the object holds. Legs become child elements in list order.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        ' The XmlDocument acts only as the owner that creates nodes. The element is appended to
        ' it, but only the element's markup is returned.
        Dim xmlDoc As New Xml.XmlDocument()
        Dim xmlNode As Xml.XmlNode

        ' The element name comes from MessageType's string form, and no namespace is given.
        xmlNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        xmlDoc.AppendChild(xmlNode)

        ' TraceRequestHeader adds the header part to the element before any of this message's own
        ' fields.
        TraceRequestHeader(xmlNode)
        ' Each attribute name is written as a literal matching its field name. Renaming a field
        ' does not change its attribute name unless the string here is changed too.
        XMLUtil.SaveAttribute(xmlNode, "ClOrdID", ClOrdID)
        XMLUtil.SaveAttribute(xmlNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(xmlNode, "Price", Price)
        XMLUtil.SaveAttribute(xmlNode, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(xmlNode, "OrderQty", OrderQty)
        XMLUtil.SaveAttribute(xmlNode, "ExpireDate", ExpireDate)
        XMLUtil.SaveAttribute(xmlNode, "MatchInstCrossID", MatchInstCrossID)
        XMLUtil.SaveAttribute(xmlNode, "RegulatoryID", RegulatoryID)
        XMLUtil.SaveAttribute(xmlNode, "ComplianceID", ComplianceID)
        XMLUtil.SaveAttribute(xmlNode, "PartyIDClientID", PartyIDClientID)
        XMLUtil.SaveAttribute(xmlNode, "PartyIDInvestmentDecisionMaker", PartyIDInvestmentDecisionMaker)
        XMLUtil.SaveAttribute(xmlNode, "ExecutingTrader", ExecutingTrader)
        XMLUtil.SaveAttribute(xmlNode, "PartyIDTakeUpTradingFirm", PartyIDTakeUpTradingFirm)
        XMLUtil.SaveAttribute(xmlNode, "PartyIDOrderOriginationFirm", PartyIDOrderOriginationFirm)
        XMLUtil.SaveAttribute(xmlNode, "PartyIDBeneficiary", PartyIDBeneficiary)
        XMLUtil.SaveAttribute(xmlNode, "ApplSeqIndicator", ApplSeqIndicator)
        ' The field is a plain Byte, so it always has a value to pass here, 100 after a reset,
        ' unlike the Nullable fields around it.
        XMLUtil.SaveAttribute(xmlNode, "SelfMatchPreventionInstruction", SelfMatchPreventionInstruction)
        XMLUtil.SaveAttribute(xmlNode, "CrossMatchInstruction", CrossMatchInstruction)
        XMLUtil.SaveAttribute(xmlNode, "ProductComplex", ProductComplex)
        XMLUtil.SaveAttribute(xmlNode, "Side", Side)
        XMLUtil.SaveAttribute(xmlNode, "OrdType", OrdType)
        XMLUtil.SaveAttribute(xmlNode, "PriceValidityCheckType", PriceValidityCheckType)
        XMLUtil.SaveAttribute(xmlNode, "ValueCheckTypeValue", ValueCheckTypeValue)
        XMLUtil.SaveAttribute(xmlNode, "OrderAttributeLiquidityProvision", OrderAttributeLiquidityProvision)
        XMLUtil.SaveAttribute(xmlNode, "OrderAttributeRiskReduction", OrderAttributeRiskReduction)
        XMLUtil.SaveAttribute(xmlNode, "ExecInst", ExecInst)
        XMLUtil.SaveAttribute(xmlNode, "TimeInForce", TimeInForce)
        XMLUtil.SaveAttribute(xmlNode, "TradingCapacity", TradingCapacity)
        XMLUtil.SaveAttribute(xmlNode, "OrderOrigination", OrderOrigination)
        XMLUtil.SaveAttribute(xmlNode, "PartyIDInvestmentDecisionMakerQualifier", PartyIDInvestmentDecisionMakerQualifier)
        XMLUtil.SaveAttribute(xmlNode, "ExecutingTraderQualifier", ExecutingTraderQualifier)
        XMLUtil.SaveAttribute(xmlNode, "PartyIDLocationID", PartyIDLocationID)
        XMLUtil.SaveAttribute(xmlNode, "RegulatoryText", RegulatoryText)
        XMLUtil.SaveAttribute(xmlNode, "ComplianceText", ComplianceText)
        XMLUtil.SaveAttribute(xmlNode, "CustOrderHandlingInst", CustOrderHandlingInst)
        XMLUtil.SaveAttribute(xmlNode, "PartyIDPositionAccount", PartyIDPositionAccount)
        XMLUtil.SaveAttribute(xmlNode, "FreeText1", FreeText1)
        XMLUtil.SaveAttribute(xmlNode, "FreeText2", FreeText2)
        XMLUtil.SaveAttribute(xmlNode, "FreeText3", FreeText3)
        XMLUtil.SaveAttribute(xmlNode, "FIXClOrdID", FIXClOrdID)
        XMLUtil.SaveAttribute(xmlNode, "PartyEndClientIdentification", PartyEndClientIdentification)

        ' One LegOrd child per list entry is appended under the message element in list order,
        ' each with LegAccount and LegPositionEffect attributes. An empty list adds no children.
        For Each LegOrd As ETILegOrd In LegOrds
            Dim LegOrdChildNode As Xml.XmlNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, "LegOrd", "")
            xmlNode.AppendChild(LegOrdChildNode)
            XMLUtil.SaveAttribute(LegOrdChildNode, "LegAccount", LegOrd.LegAccount)
            XMLUtil.SaveAttribute(LegOrdChildNode, "LegPositionEffect", LegOrd.LegPositionEffect)
        Next

        ' Returns the element's OuterXml, which includes its attributes and any LegOrd children.
        Return xmlNode.OuterXml
    End Function


    ''' <summary>
    ''' Overridden to return the constant True for every instance, whatever its MessageVersion.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return True
        End Get
    End Property

End Class
