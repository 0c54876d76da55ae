''' <summary>
''' Holds the fields of a replace-order request and converts them between public fields, a
''' fixed-layout binary body and an XML trace string. BuildMessageBytes and ParseMessageBytes each
''' branch on MessageVersion into matching Case layouts, so whether a field is sent, where it sits
''' and how wide its string slot is all depend on the version. InitMessageData resets every field to
''' Nothing, except the non-nullable SelfMatchPreventionInstruction. The inherited
''' WriteRequestHeader, ReadRequestHeader and TraceRequestHeader handle the header before any body
''' field. BuildMessageXML lists every field without looking at the version. The attribute marks the
''' class as not CLS-compliant, which matches its public unsigned fields.
''' </summary>
<CLSCompliant (False)> _
Public Class MsgEurexETIReplaceOrderSingle
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Sent in every version as the first body field after the request header, through
    ''' ETIWriteUInt64. A Nothing value is handed to the helper unchanged, so that helper decides
    ''' how an absent id appears on the wire, and ETIReadUInt64 decides whether a read yields
    ''' Nothing.
    ''' </summary>
    Public OrderID As ULong?
    ''' <summary>
    ''' Every layout carries ClOrdID directly after OrderID. Nothing in this class checks that it is
    ''' set before writing, although the notes beside the calls mark it as required.
    ''' </summary>
    Public ClOrdID As ULong?
    ''' <summary>
    ''' Always the third body field, after ClOrdID, in every layout. The first three 8-byte slots
    ''' never move between versions, so going by the noted sizes, body offsets 0, 8 and 16 hold
    ''' OrderID, ClOrdID and OrigClOrdID in all of them.
    ''' </summary>
    Public OrigClOrdID As ULong?
    ''' <summary>
    ''' Signed 64-bit, unlike the other 64-bit ids here. It is sent only in versions 120, 121, 130,
    ''' 131 and 140, where it sits right after OrigClOrdID. Those are exactly the versions that omit
    ''' SimpleSecurityID. A value put in SimpleSecurityID is therefore not sent for them, and a
    ''' value put here is not sent for version 111 or earlier.
    ''' </summary>
    Public SecurityID As Long?
    ''' <summary>
    ''' Kept as Double? and turned into its wire form only by ETIWritePriceType and
    ''' ETIReadPriceType, so any scaling or rounding of the price happens in those helpers. Price is
    ''' the fourth body field in versions up to 111 and the fifth from 120 on, where SecurityID
    ''' comes before it.
    ''' </summary>
    Public Price As Double?
    ''' <summary>
    ''' Follows Price directly in versions 1 through 61. From 70 on, OrderQty is placed between
    ''' Price and StopPx. By the noted sizes, StopPx therefore moves from body offset 32 in version
    ''' 61 to 36 in version 70.
    ''' </summary>
    Public StopPx As Double?
    ''' <summary>
    ''' A quantity held as Double? and written by ETIWriteQty. Its slot moves with the version:
    ''' after StopPx in 1 and 2, after ComplianceID in 25 through 50, after ExecutingTrader in 60
    ''' and 61, and straight after Price from 70 on. Parse and build place it identically for each
    ''' version, which keeps the later fields aligned.
    ''' </summary>
    Public OrderQty As Double?
    ''' <summary>
    ''' Stored as UInteger? and converted only by ETIWriteLocalMktDate and ETIReadLocalMktDate, so
    ''' the numeric form a caller must put here is whatever those helpers accept. Every layout
    ''' carries it, just before MarketSegmentID.
    ''' </summary>
    Public ExpireDate As UInteger?
    ''' <summary>
    ''' Signed 32-bit and written with ETIWriteInt32 in every layout. It is the only Integer-typed
    ''' field; the other 32-bit ids are unsigned.
    ''' </summary>
    Public MarketSegmentID As Integer?
    ''' <summary>
    ''' Sent only in versions 1 through 111, right after MarketSegmentID. BuildMessageBytes ignores
    ''' it for 120 and later, and ParseMessageBytes does not refresh it for those versions, so it
    ''' keeps whatever it held.
    ''' </summary>
    Public SimpleSecurityID As UInteger?
    ''' <summary>
    ''' Absent from versions 1, 2 and 25, and present in every layout from 30 on, always directly
    ''' before TargetPartyIDSessionID.
    ''' </summary>
    Public MatchInstCrossID As UInteger?
    ''' <summary>
    ''' Carried by every layout, always as the last of the fixed-size numeric ids. After it come the
    ''' party strings, or SelfMatchPreventionInstruction in 121, 130, 131 and 140.
    ''' </summary>
    Public TargetPartyIDSessionID As UInteger?
    ''' <summary>
    ''' A plain Byte, unlike its Byte? neighbours. InitMessageData gives it 100 rather than an empty
    ''' value, and BuildMessageBytes sends its current value in 121, 130, 131 and 140 whether or not
    ''' a caller set it.
    ''' </summary>
    Public SelfMatchPreventionInstruction As Byte
    ''' <summary>
    ''' Written and read with width 5 in every layout. The width is passed separately on each side,
    ''' so the two calls for a version must agree; a mismatch would shift every field read after it.
    ''' </summary>
    Public PartyIDTakeUpTradingFirm As String
    ''' <summary>
    ''' The slot is 3 wide in version 1 and 7 wide in every later version. Together with
    ''' RegulatoryID added earlier in version 2, this moves PartyIDBeneficiary from body offset 66
    ''' in version 1 to 74 in version 2, by the noted sizes.
    ''' </summary>
    Public PartyIDOrderOriginationFirm As String
    ''' <summary>
    ''' Width 9 in every layout. It is always the last party string before the block of one-byte
    ''' codes that starts with ApplSeqIndicator.
    ''' </summary>
    Public PartyIDBeneficiary As String
    ''' <summary>
    ''' The first one-byte code after the party strings in every version. It is a Byte?, so Nothing
    ''' can reach ETIWriteUInt8 as input.
    ''' </summary>
    Public ApplSeqIndicator As Byte?
    ''' <summary>
    ''' Only versions 120 and later carry it, directly after ApplSeqIndicator. This pushes Side and
    ''' the rest of the one-byte block back by one byte in those layouts.
    ''' </summary>
    Public ProductComplex As Byte?
    ''' <summary>
    ''' Present in every layout. Like the other one-byte codes here, it is a raw Byte? whose value
    ''' this class neither checks nor maps.
    ''' </summary>
    Public Side As Byte?
    ''' <summary>
    ''' Present in every layout right after Side; Side and OrdType keep this adjacent order in all
    ''' versions.
    ''' </summary>
    Public OrdType As Byte?
    ''' <summary>
    ''' From 60 on, ValueCheckTypeValue and OrderAttributeLiquidityProvision are inserted right
    ''' after this field. TimeInForce therefore sits two bytes later in those layouts than in 1
    ''' through 50.
    ''' </summary>
    Public PriceValidityCheckType As Byte?
    ''' <summary>
    ''' Sent in every layout. It opens the run TimeInForce, ExecInst, TradingSessionSubID,
    ''' TradingCapacity, whose internal order is the same in all versions.
    ''' </summary>
    Public TimeInForce As Byte?
    Public ExecInst As Byte?
    Public TradingSessionSubID As Byte?
    ''' <summary>
    ''' In 1 through 50, Account follows it. In 60 through 71 the two qualifier bytes follow it, and
    ''' from 80 on OrderOrigination comes between it and the qualifiers.
    ''' </summary>
    Public TradingCapacity As Byte?
    ''' <summary>
    ''' Only versions 80 and later carry it, as one byte between TradingCapacity and
    ''' PartyIDInvestmentDecisionMakerQualifier. Its arrival is what lifts the fields of the 80
    ''' layout to 235 bytes, one more than in 70 and 71.
    ''' </summary>
    Public OrderOrigination As Byte?
    ''' <summary>
    ''' Width 2 in every layout. PositionEffect follows it in 1 and 2; from 25 on,
    ''' PartyIDPositionAccount sits between them.
    ''' </summary>
    Public Account As String
    ''' <summary>
    ''' The only Char field, written with ETIWriteChar and read with ETIReadChar in every layout. As
    ''' a Char? it can be Nothing, and that case is passed to the helper unchanged.
    ''' </summary>
    Public PositionEffect As Char?
    ''' <summary>
    ''' Carried from version 2 on with width 2. It comes after PositionEffect in version 2, after
    ''' OwnershipIndicator from 25 on, and always just before CustOrderHandlingInst.
    ''' </summary>
    Public PartyIDLocationID As String
    ''' <summary>
    ''' A String even though its slot is a single character wide. Both directions use width 1 from
    ''' version 2 on, so how a longer value is handled is up to ETIWriteString.
    ''' </summary>
    Public CustOrderHandlingInst As String
    ''' <summary>
    ''' Sent only in versions 1 and 2, with width 20, just before FreeText1. From 25 on, the same
    ''' position holds ComplianceText instead, so a value left here is not sent for newer versions
    ''' but still goes to SaveAttribute.
    ''' </summary>
    Public RegulatoryText As String
    ''' <summary>
    ''' Width 20 from version 25 on, in the slot that RegulatoryText occupies in 1 and 2.
    ''' </summary>
    Public ComplianceText As String
    ''' <summary>
    ''' FreeText1, FreeText2 and FreeText3 are each 12 wide and appear in this order in every
    ''' layout, 36 bytes together. In versions up to 50 they are the last fields of the body,
    ''' followed at most by filler bytes.
    ''' </summary>
    Public FreeText1 As String
    Public FreeText2 As String
    Public FreeText3 As String
    ''' <summary>
    ''' Only version 2 carries it, as an unsigned 32-bit value right after TargetPartyIDSessionID.
    ''' Every other layout ignores it when writing and leaves it untouched when parsing.
    ''' </summary>
    Public RegulatoryID As UInteger?
    ''' <summary>
    ''' Sent only in 25, 30, 40 and 50, as 8 bytes right after StopPx. From 60 on, its place goes to
    ''' PartyIDClientID, PartyIDInvestmentDecisionMaker and ExecutingTrader.
    ''' </summary>
    Public ComplianceID As ULong?
    ''' <summary>
    ''' The width depends on the version: 20 in 25 and 30, 32 from 40 on, and absent in 1 and 2. The
    ''' 12-byte growth is why the 40/50 fields reach 194 bytes before filler, against 182 for
    ''' version 30.
    ''' </summary>
    Public PartyIDPositionAccount As String
    ''' <summary>
    ''' Carried from version 25 on, as one byte directly after PositionEffect.
    ''' </summary>
    Public OwnershipIndicator As Byte?
    ''' <summary>
    ''' These three unsigned 64-bit ids appear together from version 60 on, in the order
    ''' PartyIDClientID, PartyIDInvestmentDecisionMaker, ExecutingTrader. In 60 and 61 they follow
    ''' StopPx at body offsets 40, 48 and 56, by the noted sizes.
    ''' </summary>
    Public PartyIDClientID As ULong?
    ''' <summary>
    ''' The middle of the three 8-byte party ids. Its one-byte qualifier is sent separately, near
    ''' the end of the one-byte run.
    ''' </summary>
    Public PartyIDInvestmentDecisionMaker As ULong?
    ''' <summary>
    ''' The last of the three 8-byte party ids. In 60 and 61 OrderQty follows it directly; from 70
    ''' on, ExpireDate does.
    ''' </summary>
    Public ExecutingTrader As ULong?
    ''' <summary>
    ''' One byte, sent from version 60 on between PriceValidityCheckType and
    ''' OrderAttributeLiquidityProvision. Layouts before 60 neither send nor read it.
    ''' </summary>
    Public ValueCheckTypeValue As Byte?
    ''' <summary>
    ''' One byte, sent from version 60 on directly before TimeInForce.
    ''' </summary>
    Public OrderAttributeLiquidityProvision As Byte?
    ''' <summary>
    ''' Written and read as a pair with ExecutingTraderQualifier, in that order, from version 60 on.
    ''' In 60 through 71 the pair follows TradingCapacity; from 80 on it follows OrderOrigination.
    ''' </summary>
    Public PartyIDInvestmentDecisionMakerQualifier As Byte?
    Public ExecutingTraderQualifier As Byte?
    ''' <summary>
    ''' Width 20. It is sent at the end of the string block in 60, 61, 70, 71, 80 through 111, 120,
    ''' 121, 130 and 140. The version 131 layout leaves it out, so a value here is not sent for 131.
    ''' </summary>
    Public FIXClOrdID As String
    ''' <summary>
    ''' Width 5 in version 111 and 20 from 120 on. It follows FIXClOrdID wherever that field is
    ''' present, and follows FreeText3 directly in 131.
    ''' </summary>
    Public PartyEndClientIdentification As String
    ''' <summary>
    ''' Only version 140 carries it, as one byte right after SelfMatchPreventionInstruction.
    ''' </summary>
    Public CrossMatchInstruction As Byte?

    ''' <summary>
    ''' Creates a message tagged with this type and the Order category. No version or payload is
    ''' passed, so whatever the base constructor does without them applies.
    ''' </summary>
    Public Sub New ()
        MyBase.New (MessageType.EurexETIReplaceOrderSingle, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Passes the given version and raw bytes to the base constructor with the same type and
    ''' category. Nothing in this class calls ParseMessageBytes from here, so how pbData gets
    ''' decoded depends on what the base does with it.
    ''' </summary>
    Public Sub New (ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New (MessageType.EurexETIReplaceOrderSingle, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Runs the base reset first, then assigns each of the 49 fields declared above, so no body
    ''' value from an earlier message survives. Nullable numbers and the Char become empty, and
    ''' Strings become null references. Neither the version nor any string width plays a part here.
    ''' </summary>
    Protected Overrides Sub InitMessageData ()
        MyBase.InitMessageData()

        OrderID = Nothing
        ClOrdID = Nothing
        OrigClOrdID = Nothing
        Price = Nothing
        StopPx = Nothing
        OrderQty = Nothing
        ExpireDate = Nothing
        MarketSegmentID = Nothing
        SimpleSecurityID = Nothing
        ' SecurityID is reset here out of declaration order. The order of these assignments does
        ' not matter, because none of them reads another field.
        SecurityID = Nothing
        MatchInstCrossID = Nothing
        TargetPartyIDSessionID = Nothing
        ' Assigning Nothing to a Byte would store 0, so the starting value has to be given
        ' explicitly. The 100 set here is what BuildMessageBytes sends for this field in 121
        ' through 140 unless a caller changes it.
        SelfMatchPreventionInstruction = 100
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
        PartyIDLocationID = Nothing
        CustOrderHandlingInst = Nothing
        RegulatoryText = Nothing
        ComplianceText = Nothing
        FreeText1 = Nothing
        FreeText2 = Nothing
        FreeText3 = Nothing
        RegulatoryID = Nothing
        ComplianceID = Nothing
        PartyIDPositionAccount = Nothing
        OwnershipIndicator = Nothing
        PartyIDClientID = Nothing
        PartyIDInvestmentDecisionMaker = Nothing
        ExecutingTrader = Nothing
        ValueCheckTypeValue = Nothing
        OrderAttributeLiquidityProvision = Nothing
        PartyIDInvestmentDecisionMakerQualifier = Nothing
        ExecutingTraderQualifier = Nothing
        FIXClOrdID = Nothing
        PartyEndClientIdentification = Nothing
        CrossMatchInstruction = Nothing
    End Sub

    ''' <summary>
    ''' Serialises the header and the body for the current MessageVersion into a MemoryStream and
    ''' returns the bytes. Several Case lines share one layout: 40/50, 60/61, 70/71, 80 through 110,
    ''' and 121/130. No field is validated; a Nothing in a field the notes call required is handed
    ''' to its helper like any other. A version with no Case writes nothing, not even the header,
    ''' and yields a zero-length array. Each Case must list fields, widths and filler exactly as the
    ''' same version's Case in ParseMessageBytes does.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes () As Byte()
        Dim loMemoryStream As New IO.MemoryStream
        ' The UTF8 encoding applies to any Char or String that the helpers pass through the
        ' writer's own Write overloads. The reader in ParseMessageBytes is built with the same
        ' encoding, so both sides agree.
        Dim loBinaryWriter As New IO.BinaryWriter (loMemoryStream, Text.Encoding.UTF8)

        ' A Case such as Is = 40, 50 matches either value. Select Case takes the first match, and
        ' no version number appears in more than one Case, so each listed version reaches exactly
        ' one layout.
        Select Case MessageVersion

            ' By the sizes noted on each call, the version 1 body after the header comes to 142
            ' bytes. That is 40 for the five 8-byte fields, 18 for the quantity, date and three
            ' 4-byte ids, 17 for the 5-, 3- and 9-wide party strings, 8 single bytes, then 2 for
            ' Account, 1 for PositionEffect, 20 for RegulatoryText and 36 for the free texts. It
            ' ends without filler.
            Case Is = 1
                ' Every Case starts with the header, and ParseMessageBytes reads it first in the
                ' same way, so all body offsets mentioned here count from the end of the header.
                WriteRequestHeader (loBinaryWriter)
                ETIWriteUInt64(loBinaryWriter, OrderID)                            ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, ClOrdID)                            ' 8 bytes, Required
                ETIWriteUInt64(loBinaryWriter, OrigClOrdID)                        ' 8 bytes, Required
                ETIWritePriceType(loBinaryWriter, Price)                           ' 8 bytes, Optional
                ETIWritePriceType(loBinaryWriter, StopPx)                          ' 8 bytes, Optional
                ETIWriteQty(loBinaryWriter, OrderQty)                              ' 4 bytes, Required
                ETIWriteLocalMktDate(loBinaryWriter, ExpireDate)                   ' 2 bytes, Optional
                ETIWriteInt32(loBinaryWriter, MarketSegmentID)                     ' 4 bytes, Optional
                ETIWriteUInt32(loBinaryWriter, SimpleSecurityID)                   ' 4 bytes, Required
                ETIWriteUInt32(loBinaryWriter, TargetPartyIDSessionID)             ' 4 bytes, Required
                ETIWriteString(loBinaryWriter, PartyIDTakeUpTradingFirm, 5)        ' 5 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDOrderOriginationFirm, 3)     ' 3 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDBeneficiary, 9)              ' 9 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ApplSeqIndicator)                    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, Side)                                ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrdType)                             ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, PriceValidityCheckType)              ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, TimeInForce)                         ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, ExecInst)                            ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingSessionSubID)                 ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingCapacity)                     ' 1 bytes, Required
                ETIWriteString(loBinaryWriter, Account, 2)                         ' 2 bytes, Optional
                ETIWriteChar(loBinaryWriter, PositionEffect)                       ' 1 bytes, Required
                ETIWriteString(loBinaryWriter, RegulatoryText, 20)                 ' 20 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText1, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText2, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText3, 12)                      ' 12 bytes, Optional

            ' Version 2 adds RegulatoryID after TargetPartyIDSessionID, widens
            ' PartyIDOrderOriginationFirm to 7, and adds PartyIDLocationID and
            ' CustOrderHandlingInst after PositionEffect. By the noted sizes that is 4 + 4 + 2 + 1
            ' = 11 bytes more than version 1, giving 153. Five filler bytes at the end make 158.
            Case Is = 2
                WriteRequestHeader (loBinaryWriter)
                ETIWriteUInt64(loBinaryWriter, OrderID)                            ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, ClOrdID)                            ' 8 bytes, Required
                ETIWriteUInt64(loBinaryWriter, OrigClOrdID)                        ' 8 bytes, Required
                ETIWritePriceType(loBinaryWriter, Price)                           ' 8 bytes, Optional
                ETIWritePriceType(loBinaryWriter, StopPx)                          ' 8 bytes, Optional
                ETIWriteQty(loBinaryWriter, OrderQty)                              ' 4 bytes, Required
                ETIWriteLocalMktDate(loBinaryWriter, ExpireDate)                   ' 2 bytes, Optional
                ETIWriteInt32(loBinaryWriter, MarketSegmentID)                     ' 4 bytes, Optional
                ETIWriteUInt32(loBinaryWriter, SimpleSecurityID)                   ' 4 bytes, Required
                ETIWriteUInt32(loBinaryWriter, TargetPartyIDSessionID)             ' 4 bytes, Required
                ' Inserting RegulatoryID here places every later field 4 bytes further on than in
                ' version 1. The version 2 parse reads it at the same point.
                ETIWriteUInt32(loBinaryWriter, RegulatoryID)                       ' 4 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDTakeUpTradingFirm, 5)        ' 5 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDOrderOriginationFirm, 7)     ' 7 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDBeneficiary, 9)              ' 9 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ApplSeqIndicator)                    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, Side)                                ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrdType)                             ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, PriceValidityCheckType)              ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, TimeInForce)                         ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, ExecInst)                            ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingSessionSubID)                 ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingCapacity)                     ' 1 bytes, Required
                ETIWriteString(loBinaryWriter, Account, 2)                         ' 2 bytes, Optional
                ETIWriteChar(loBinaryWriter, PositionEffect)                       ' 1 bytes, Required
                ' These two strings, 2 and 1 wide, sit between PositionEffect and RegulatoryText.
                ' From 25 on, OwnershipIndicator comes before them.
                ETIWriteString(loBinaryWriter, PartyIDLocationID, 2)               ' 2 bytes, Optional
                ETIWriteString(loBinaryWriter, CustOrderHandlingInst, 1)           ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, RegulatoryText, 20)                 ' 20 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText1, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText2, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText3, 12)                      ' 12 bytes, Optional
                ' The filler comes after the last field, so changing its count alters only the
                ' total length, not any field's offset.
                ETIWritePad(loBinaryWriter, 5)

            ' Version 25 drops RegulatoryID and RegulatoryText. It adds ComplianceID after StopPx,
            ' a 20-wide PartyIDPositionAccount after Account, OwnershipIndicator after
            ' PositionEffect, and ComplianceText where RegulatoryText stood. By the noted sizes
            ' the fields come to 178 bytes, and 4 filler bytes make 182.
            Case Is = 25
                WriteRequestHeader (loBinaryWriter)
                ETIWriteUInt64(loBinaryWriter, OrderID)                            ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, ClOrdID)                            ' 8 bytes, Required
                ETIWriteUInt64(loBinaryWriter, OrigClOrdID)                        ' 8 bytes, Required
                ETIWritePriceType(loBinaryWriter, Price)                           ' 8 bytes, Optional
                ETIWritePriceType(loBinaryWriter, StopPx)                          ' 8 bytes, Optional
                ' ComplianceID sits between StopPx and OrderQty, so OrderQty moves from body
                ' offset 40 in versions 1 and 2 to 48 here.
                ETIWriteUInt64(loBinaryWriter, ComplianceID)                       ' 8 bytes, Optional
                ETIWriteQty(loBinaryWriter, OrderQty)                              ' 4 bytes, Required
                ETIWriteLocalMktDate(loBinaryWriter, ExpireDate)                   ' 2 bytes, Optional
                ETIWriteInt32(loBinaryWriter, MarketSegmentID)                     ' 4 bytes, Optional
                ETIWriteUInt32(loBinaryWriter, SimpleSecurityID)                   ' 4 bytes, Required
                ETIWriteUInt32(loBinaryWriter, TargetPartyIDSessionID)             ' 4 bytes, Required
                ETIWriteString(loBinaryWriter, PartyIDTakeUpTradingFirm, 5)        ' 5 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDOrderOriginationFirm, 7)     ' 7 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDBeneficiary, 9)              ' 9 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ApplSeqIndicator)                    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, Side)                                ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrdType)                             ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, PriceValidityCheckType)              ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, TimeInForce)                         ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, ExecInst)                            ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingSessionSubID)                 ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingCapacity)                     ' 1 bytes, Required
                ETIWriteString(loBinaryWriter, Account, 2)                         ' 2 bytes, Optional
                ' 20 wide in 25 and 30. The same field is 32 wide from 40 on, which is why those
                ' versions cannot share a Case with these.
                ETIWriteString(loBinaryWriter, PartyIDPositionAccount, 20)         ' 20 bytes, Optional
                ETIWriteChar(loBinaryWriter, PositionEffect)                       ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OwnershipIndicator)                  ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDLocationID, 2)               ' 2 bytes, Optional
                ETIWriteString(loBinaryWriter, CustOrderHandlingInst, 1)           ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, ComplianceText, 20)                 ' 20 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText1, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText2, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText3, 12)                      ' 12 bytes, Optional
                ' Four filler bytes bring the body from 178 to 182, by the noted sizes.
                ETIWritePad(loBinaryWriter, 4)

            ' Version 30 is version 25 plus MatchInstCrossID between SimpleSecurityID and
            ' TargetPartyIDSessionID, with no filler at the end. The 4 added bytes and the 4
            ' removed filler bytes leave the body at 182, by the noted sizes.
            Case Is = 30
                WriteRequestHeader (loBinaryWriter)
                ETIWriteUInt64(loBinaryWriter, OrderID)                            ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, ClOrdID)                            ' 8 bytes, Required
                ETIWriteUInt64(loBinaryWriter, OrigClOrdID)                        ' 8 bytes, Required
                ETIWritePriceType(loBinaryWriter, Price)                           ' 8 bytes, Optional
                ETIWritePriceType(loBinaryWriter, StopPx)                          ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, ComplianceID)                       ' 8 bytes, Optional
                ETIWriteQty(loBinaryWriter, OrderQty)                              ' 4 bytes, Required
                ETIWriteLocalMktDate(loBinaryWriter, ExpireDate)                   ' 2 bytes, Optional
                ETIWriteInt32(loBinaryWriter, MarketSegmentID)                     ' 4 bytes, Optional
                ETIWriteUInt32(loBinaryWriter, SimpleSecurityID)                   ' 4 bytes, Required
                ' Placing MatchInstCrossID here moves TargetPartyIDSessionID and everything after
                ' it 4 bytes later than in version 25.
                ETIWriteUInt32(loBinaryWriter, MatchInstCrossID)                   ' 4 bytes, Required
                ETIWriteUInt32(loBinaryWriter, TargetPartyIDSessionID)             ' 4 bytes, Required
                ETIWriteString(loBinaryWriter, PartyIDTakeUpTradingFirm, 5)        ' 5 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDOrderOriginationFirm, 7)     ' 7 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDBeneficiary, 9)              ' 9 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ApplSeqIndicator)                    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, Side)                                ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrdType)                             ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, PriceValidityCheckType)              ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, TimeInForce)                         ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, ExecInst)                            ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingSessionSubID)                 ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingCapacity)                     ' 1 bytes, Required
                ETIWriteString(loBinaryWriter, Account, 2)                         ' 2 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDPositionAccount, 20)         ' 20 bytes, Optional
                ETIWriteChar(loBinaryWriter, PositionEffect)                       ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OwnershipIndicator)                  ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDLocationID, 2)               ' 2 bytes, Optional
                ETIWriteString(loBinaryWriter, CustOrderHandlingInst, 1)           ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, ComplianceText, 20)                 ' 20 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText1, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText2, 12)                      ' 12 bytes, Optional
                ' Version 30 has no ETIWritePad, and its parse Case has no ETIReadPad either, so
                ' the body ends with FreeText3.
                ETIWriteString(loBinaryWriter, FreeText3, 12)                      ' 12 bytes, Optional

            ' Versions 40 and 50 share one layout: version 30 with PartyIDPositionAccount widened
            ' from 20 to 32 and 4 filler bytes added. By the noted sizes that is 182 + 12 = 194
            ' bytes of fields and 198 in all.
            Case Is = 40, 50
                WriteRequestHeader (loBinaryWriter)
                ETIWriteUInt64(loBinaryWriter, OrderID)                            ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, ClOrdID)                            ' 8 bytes, Required
                ETIWriteUInt64(loBinaryWriter, OrigClOrdID)                        ' 8 bytes, Required
                ETIWritePriceType(loBinaryWriter, Price)                           ' 8 bytes, Optional
                ETIWritePriceType(loBinaryWriter, StopPx)                          ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, ComplianceID)                       ' 8 bytes, Optional
                ETIWriteQty(loBinaryWriter, OrderQty)                              ' 4 bytes, Required
                ETIWriteLocalMktDate(loBinaryWriter, ExpireDate)                   ' 2 bytes, Optional
                ETIWriteInt32(loBinaryWriter, MarketSegmentID)                     ' 4 bytes, Optional
                ETIWriteUInt32(loBinaryWriter, SimpleSecurityID)                   ' 4 bytes, Required
                ETIWriteUInt32(loBinaryWriter, MatchInstCrossID)                   ' 4 bytes, Required
                ETIWriteUInt32(loBinaryWriter, TargetPartyIDSessionID)             ' 4 bytes, Required
                ETIWriteString(loBinaryWriter, PartyIDTakeUpTradingFirm, 5)        ' 5 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDOrderOriginationFirm, 7)     ' 7 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDBeneficiary, 9)              ' 9 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ApplSeqIndicator)                    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, Side)                                ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrdType)                             ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, PriceValidityCheckType)              ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, TimeInForce)                         ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, ExecInst)                            ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingSessionSubID)                 ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingCapacity)                     ' 1 bytes, Required
                ETIWriteString(loBinaryWriter, Account, 2)                         ' 2 bytes, Optional
                ' The 32 width here and in the 40/50 parse Case must change together. Reading 20
                ' where 32 were written would misplace PositionEffect and every field after it by
                ' 12 bytes.
                ETIWriteString(loBinaryWriter, PartyIDPositionAccount, 32)         ' 32 bytes, Optional
                ETIWriteChar(loBinaryWriter, PositionEffect)                       ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OwnershipIndicator)                  ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDLocationID, 2)               ' 2 bytes, Optional
                ETIWriteString(loBinaryWriter, CustOrderHandlingInst, 1)           ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, ComplianceText, 20)                 ' 20 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText1, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText2, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText3, 12)                      ' 12 bytes, Optional
                ' Filler after FreeText3, which brings the body from 194 to 198.
                ETIWritePad(loBinaryWriter, 4)

            ' Versions 60 and 61 share this layout. ComplianceID is gone, and three 8-byte party
            ' ids follow StopPx. ValueCheckTypeValue and OrderAttributeLiquidityProvision follow
            ' PriceValidityCheckType, and two qualifier bytes follow TradingCapacity. FIXClOrdID
            ' closes the strings. By the noted sizes the fields add up to 234 bytes, and 4 filler
            ' bytes make 238.
            Case Is = 60, 61
                WriteRequestHeader (loBinaryWriter)
                ETIWriteUInt64(loBinaryWriter, OrderID)                            ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, ClOrdID)                            ' 8 bytes, Required
                ETIWriteUInt64(loBinaryWriter, OrigClOrdID)                        ' 8 bytes, Required
                ETIWritePriceType(loBinaryWriter, Price)                           ' 8 bytes, Optional
                ETIWritePriceType(loBinaryWriter, StopPx)                          ' 8 bytes, Optional
                ' Three consecutive 8-byte ids replace the single ComplianceID of 25 through 50,
                ' so OrderQty starts at body offset 64 here instead of 48.
                ETIWriteUInt64(loBinaryWriter, PartyIDClientID)                    ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, PartyIDInvestmentDecisionMaker)     ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, ExecutingTrader)                    ' 8 bytes, Optional
                ETIWriteQty(loBinaryWriter, OrderQty)                              ' 4 bytes, Required
                ETIWriteLocalMktDate(loBinaryWriter, ExpireDate)                   ' 2 bytes, Optional
                ETIWriteInt32(loBinaryWriter, MarketSegmentID)                     ' 4 bytes, Optional
                ETIWriteUInt32(loBinaryWriter, SimpleSecurityID)                   ' 4 bytes, Required
                ETIWriteUInt32(loBinaryWriter, MatchInstCrossID)                   ' 4 bytes, Required
                ETIWriteUInt32(loBinaryWriter, TargetPartyIDSessionID)             ' 4 bytes, Required
                ETIWriteString(loBinaryWriter, PartyIDTakeUpTradingFirm, 5)        ' 5 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDOrderOriginationFirm, 7)     ' 7 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDBeneficiary, 9)              ' 9 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ApplSeqIndicator)                    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, Side)                                ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrdType)                             ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, PriceValidityCheckType)              ' 1 bytes, Optional
                ' Two one-byte codes new in version 60 are placed between PriceValidityCheckType
                ' and TimeInForce.
                ETIWriteUInt8(loBinaryWriter, ValueCheckTypeValue)                 ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrderAttributeLiquidityProvision)    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, TimeInForce)                         ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, ExecInst)                            ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingSessionSubID)                 ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingCapacity)                     ' 1 bytes, Required
                ' The qualifier bytes for the decision maker and the executing trader are written
                ' here, far from their 8-byte ids near the start of the body.
                ETIWriteUInt8(loBinaryWriter, PartyIDInvestmentDecisionMakerQualifier) ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ExecutingTraderQualifier)            ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, Account, 2)                         ' 2 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDPositionAccount, 32)         ' 32 bytes, Optional
                ETIWriteChar(loBinaryWriter, PositionEffect)                       ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OwnershipIndicator)                  ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDLocationID, 2)               ' 2 bytes, Optional
                ETIWriteString(loBinaryWriter, CustOrderHandlingInst, 1)           ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, ComplianceText, 20)                 ' 20 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText1, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText2, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText3, 12)                      ' 12 bytes, Optional
                ' FIXClOrdID, 20 wide, is the last field before the filler.
                ETIWriteString(loBinaryWriter, FIXClOrdID, 20)                     ' 20 bytes, Optional
                ' Four filler bytes take the body from 234 to 238.
                ETIWritePad(loBinaryWriter, 4)

            ' Versions 70 and 71 carry the same fields as 60 and 61, but write OrderQty right
            ' after Price and end without filler. By the noted sizes, OrderQty starts at body
            ' offset 32 instead of 64 and StopPx at 36 instead of 32. The body is 234 bytes
            ' instead of 238.
            Case Is = 70, 71
                WriteRequestHeader (loBinaryWriter)
                ETIWriteUInt64(loBinaryWriter, OrderID)                            ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, ClOrdID)                            ' 8 bytes, Required
                ETIWriteUInt64(loBinaryWriter, OrigClOrdID)                        ' 8 bytes, Required
                ETIWritePriceType(loBinaryWriter, Price)                           ' 8 bytes, Optional
                ' Moving OrderQty ahead of StopPx changes the offsets only of StopPx and the three
                ' 8-byte ids. From ExpireDate on, every field sits where it does in 60 and 61, at
                ' offset 68 onward.
                ETIWriteQty(loBinaryWriter, OrderQty)                              ' 4 bytes, Required
                ETIWritePriceType(loBinaryWriter, StopPx)                          ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, PartyIDClientID)                    ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, PartyIDInvestmentDecisionMaker)     ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, ExecutingTrader)                    ' 8 bytes, Optional
                ETIWriteLocalMktDate(loBinaryWriter, ExpireDate)                   ' 2 bytes, Optional
                ETIWriteInt32(loBinaryWriter, MarketSegmentID)                     ' 4 bytes, Optional
                ETIWriteUInt32(loBinaryWriter, SimpleSecurityID)                   ' 4 bytes, Required
                ETIWriteUInt32(loBinaryWriter, MatchInstCrossID)                   ' 4 bytes, Required
                ETIWriteUInt32(loBinaryWriter, TargetPartyIDSessionID)             ' 4 bytes, Required
                ETIWriteString(loBinaryWriter, PartyIDTakeUpTradingFirm, 5)        ' 5 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDOrderOriginationFirm, 7)     ' 7 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDBeneficiary, 9)              ' 9 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ApplSeqIndicator)                    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, Side)                                ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrdType)                             ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, PriceValidityCheckType)              ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ValueCheckTypeValue)                 ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrderAttributeLiquidityProvision)    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, TimeInForce)                         ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, ExecInst)                            ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingSessionSubID)                 ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingCapacity)                     ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, PartyIDInvestmentDecisionMakerQualifier) ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ExecutingTraderQualifier)            ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, Account, 2)                         ' 2 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDPositionAccount, 32)         ' 32 bytes, Optional
                ETIWriteChar(loBinaryWriter, PositionEffect)                       ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OwnershipIndicator)                  ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDLocationID, 2)               ' 2 bytes, Optional
                ETIWriteString(loBinaryWriter, CustOrderHandlingInst, 1)           ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, ComplianceText, 20)                 ' 20 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText1, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText2, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText3, 12)                      ' 12 bytes, Optional
                ' No filler follows FIXClOrdID in 70 and 71, which matches the parse Case.
                ETIWriteString(loBinaryWriter, FIXClOrdID, 20)                     ' 20 bytes, Optional

            ' Versions 80, 81, 90, 91, 100, 101 and 110 share this layout. It is 70/71 plus
            ' OrderOrigination after TradingCapacity, giving 235 bytes of fields by the noted
            ' sizes, and 7 filler bytes make 242.
            Case Is = 80, 81, 90, 91, 100, 101, 110
                WriteRequestHeader (loBinaryWriter)
                ETIWriteUInt64(loBinaryWriter, OrderID)                            ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, ClOrdID)                            ' 8 bytes, Required
                ETIWriteUInt64(loBinaryWriter, OrigClOrdID)                        ' 8 bytes, Required
                ETIWritePriceType(loBinaryWriter, Price)                           ' 8 bytes, Optional
                ETIWriteQty(loBinaryWriter, OrderQty)                              ' 4 bytes, Required
                ETIWritePriceType(loBinaryWriter, StopPx)                          ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, PartyIDClientID)                    ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, PartyIDInvestmentDecisionMaker)     ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, ExecutingTrader)                    ' 8 bytes, Optional
                ETIWriteLocalMktDate(loBinaryWriter, ExpireDate)                   ' 2 bytes, Optional
                ETIWriteInt32(loBinaryWriter, MarketSegmentID)                     ' 4 bytes, Optional
                ETIWriteUInt32(loBinaryWriter, SimpleSecurityID)                   ' 4 bytes, Required
                ETIWriteUInt32(loBinaryWriter, MatchInstCrossID)                   ' 4 bytes, Required
                ETIWriteUInt32(loBinaryWriter, TargetPartyIDSessionID)             ' 4 bytes, Required
                ETIWriteString(loBinaryWriter, PartyIDTakeUpTradingFirm, 5)        ' 5 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDOrderOriginationFirm, 7)     ' 7 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDBeneficiary, 9)              ' 9 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ApplSeqIndicator)                    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, Side)                                ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrdType)                             ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, PriceValidityCheckType)              ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ValueCheckTypeValue)                 ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrderAttributeLiquidityProvision)    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, TimeInForce)                         ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, ExecInst)                            ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingSessionSubID)                 ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingCapacity)                     ' 1 bytes, Required
                ' OrderOrigination enters the one-byte run here, so the qualifiers, Account and
                ' every later field sit one byte later than in 70 and 71.
                ETIWriteUInt8(loBinaryWriter, OrderOrigination)                    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, PartyIDInvestmentDecisionMakerQualifier) ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ExecutingTraderQualifier)            ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, Account, 2)                         ' 2 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDPositionAccount, 32)         ' 32 bytes, Optional
                ETIWriteChar(loBinaryWriter, PositionEffect)                       ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OwnershipIndicator)                  ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDLocationID, 2)               ' 2 bytes, Optional
                ETIWriteString(loBinaryWriter, CustOrderHandlingInst, 1)           ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, ComplianceText, 20)                 ' 20 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText1, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText2, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText3, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FIXClOrdID, 20)                     ' 20 bytes, Optional
                ' Seven filler bytes take the body from 235 to 242.
                ETIWritePad(loBinaryWriter, 7)

            ' Version 111 is the 80 layout plus a 5-wide PartyEndClientIdentification after
            ' FIXClOrdID. With 2 filler bytes instead of 7, the total stays at 242 by the noted
            ' sizes.
            Case Is = 111
                WriteRequestHeader (loBinaryWriter)
                ETIWriteUInt64(loBinaryWriter, OrderID)                            ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, ClOrdID)                            ' 8 bytes, Required
                ETIWriteUInt64(loBinaryWriter, OrigClOrdID)                        ' 8 bytes, Required
                ETIWritePriceType(loBinaryWriter, Price)                           ' 8 bytes, Optional
                ETIWriteQty(loBinaryWriter, OrderQty)                              ' 4 bytes, Required
                ETIWritePriceType(loBinaryWriter, StopPx)                          ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, PartyIDClientID)                    ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, PartyIDInvestmentDecisionMaker)     ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, ExecutingTrader)                    ' 8 bytes, Optional
                ETIWriteLocalMktDate(loBinaryWriter, ExpireDate)                   ' 2 bytes, Optional
                ETIWriteInt32(loBinaryWriter, MarketSegmentID)                     ' 4 bytes, Optional
                ETIWriteUInt32(loBinaryWriter, SimpleSecurityID)                   ' 4 bytes, Required
                ETIWriteUInt32(loBinaryWriter, MatchInstCrossID)                   ' 4 bytes, Required
                ETIWriteUInt32(loBinaryWriter, TargetPartyIDSessionID)             ' 4 bytes, Required
                ETIWriteString(loBinaryWriter, PartyIDTakeUpTradingFirm, 5)        ' 5 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDOrderOriginationFirm, 7)     ' 7 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDBeneficiary, 9)              ' 9 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ApplSeqIndicator)                    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, Side)                                ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrdType)                             ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, PriceValidityCheckType)              ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ValueCheckTypeValue)                 ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrderAttributeLiquidityProvision)    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, TimeInForce)                         ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, ExecInst)                            ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingSessionSubID)                 ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingCapacity)                     ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrderOrigination)                    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, PartyIDInvestmentDecisionMakerQualifier) ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ExecutingTraderQualifier)            ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, Account, 2)                         ' 2 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDPositionAccount, 32)         ' 32 bytes, Optional
                ETIWriteChar(loBinaryWriter, PositionEffect)                       ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OwnershipIndicator)                  ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDLocationID, 2)               ' 2 bytes, Optional
                ETIWriteString(loBinaryWriter, CustOrderHandlingInst, 1)           ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, ComplianceText, 20)                 ' 20 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText1, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText2, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText3, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FIXClOrdID, 20)                     ' 20 bytes, Optional
                ' Width 5 here. The 120 layout and later write this field 20 wide.
                ETIWriteString(loBinaryWriter, PartyEndClientIdentification, 5)    ' 5 bytes, Optional
                ETIWritePad(loBinaryWriter, 2)

            ' Version 120 adds SecurityID after OrigClOrdID and drops SimpleSecurityID. It also
            ' adds ProductComplex after ApplSeqIndicator and widens PartyEndClientIdentification
            ' to 20. By the noted sizes that is 235 − 4 + 8 + 1 + 20 = 260 bytes of fields, and 6
            ' filler bytes make 266.
            Case Is = 120
                WriteRequestHeader (loBinaryWriter)
                ETIWriteUInt64(loBinaryWriter, OrderID)                            ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, ClOrdID)                            ' 8 bytes, Required
                ETIWriteUInt64(loBinaryWriter, OrigClOrdID)                        ' 8 bytes, Required
                ' SecurityID goes through ETIWriteInt64, the signed writer, and pushes Price to
                ' body offset 32.
                ETIWriteInt64(loBinaryWriter, SecurityID)                          ' 8 bytes, Optional
                ETIWritePriceType(loBinaryWriter, Price)                           ' 8 bytes, Optional
                ETIWriteQty(loBinaryWriter, OrderQty)                              ' 4 bytes, Required
                ETIWritePriceType(loBinaryWriter, StopPx)                          ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, PartyIDClientID)                    ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, PartyIDInvestmentDecisionMaker)     ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, ExecutingTrader)                    ' 8 bytes, Optional
                ETIWriteLocalMktDate(loBinaryWriter, ExpireDate)                   ' 2 bytes, Optional
                ETIWriteInt32(loBinaryWriter, MarketSegmentID)                     ' 4 bytes, Optional
                ' With SimpleSecurityID gone, MatchInstCrossID follows MarketSegmentID directly.
                ETIWriteUInt32(loBinaryWriter, MatchInstCrossID)                   ' 4 bytes, Required
                ETIWriteUInt32(loBinaryWriter, TargetPartyIDSessionID)             ' 4 bytes, Required
                ETIWriteString(loBinaryWriter, PartyIDTakeUpTradingFirm, 5)        ' 5 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDOrderOriginationFirm, 7)     ' 7 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDBeneficiary, 9)              ' 9 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ApplSeqIndicator)                    ' 1 bytes, Optional
                ' ProductComplex is new in 120 and sits between ApplSeqIndicator and Side.
                ETIWriteUInt8(loBinaryWriter, ProductComplex)                      ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, Side)                                ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrdType)                             ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, PriceValidityCheckType)              ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ValueCheckTypeValue)                 ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrderAttributeLiquidityProvision)    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, TimeInForce)                         ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, ExecInst)                            ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingSessionSubID)                 ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingCapacity)                     ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrderOrigination)                    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, PartyIDInvestmentDecisionMakerQualifier) ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ExecutingTraderQualifier)            ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, Account, 2)                         ' 2 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDPositionAccount, 32)         ' 32 bytes, Optional
                ETIWriteChar(loBinaryWriter, PositionEffect)                       ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OwnershipIndicator)                  ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDLocationID, 2)               ' 2 bytes, Optional
                ETIWriteString(loBinaryWriter, CustOrderHandlingInst, 1)           ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, ComplianceText, 20)                 ' 20 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText1, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText2, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText3, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FIXClOrdID, 20)                     ' 20 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyEndClientIdentification, 20)   ' 20 bytes, Optional
                ' Six filler bytes after the 20-wide client identification take the body from 260
                ' to 266.
                ETIWritePad(loBinaryWriter, 6)

            ' Versions 121 and 130 share this layout: the 120 layout plus
            ' SelfMatchPreventionInstruction after TargetPartyIDSessionID. The extra byte brings
            ' the fields to 261 by the noted sizes, and 5 filler bytes keep the total at 266, as
            ' in 120.
            Case Is = 121, 130
                WriteRequestHeader (loBinaryWriter)
                ETIWriteUInt64(loBinaryWriter, OrderID)                            ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, ClOrdID)                            ' 8 bytes, Required
                ETIWriteUInt64(loBinaryWriter, OrigClOrdID)                        ' 8 bytes, Required
                ETIWriteInt64(loBinaryWriter, SecurityID)                          ' 8 bytes, Optional
                ETIWritePriceType(loBinaryWriter, Price)                           ' 8 bytes, Optional
                ETIWriteQty(loBinaryWriter, OrderQty)                              ' 4 bytes, Required
                ETIWritePriceType(loBinaryWriter, StopPx)                          ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, PartyIDClientID)                    ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, PartyIDInvestmentDecisionMaker)     ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, ExecutingTrader)                    ' 8 bytes, Optional
                ETIWriteLocalMktDate(loBinaryWriter, ExpireDate)                   ' 2 bytes, Optional
                ETIWriteInt32(loBinaryWriter, MarketSegmentID)                     ' 4 bytes, Optional
                ETIWriteUInt32(loBinaryWriter, MatchInstCrossID)                   ' 4 bytes, Required
                ETIWriteUInt32(loBinaryWriter, TargetPartyIDSessionID)             ' 4 bytes, Required
                ' SelfMatchPreventionInstruction lands at body offset 90, just after the first 90
                ' bytes, which this layout shares with 120 byte for byte. Being a Byte, it always
                ' hands ETIWriteUInt8 a concrete value.
                ETIWriteUInt8(loBinaryWriter, SelfMatchPreventionInstruction)  ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDTakeUpTradingFirm, 5)        ' 5 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDOrderOriginationFirm, 7)     ' 7 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDBeneficiary, 9)              ' 9 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ApplSeqIndicator)                    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ProductComplex)                      ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, Side)                                ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrdType)                             ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, PriceValidityCheckType)              ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ValueCheckTypeValue)                 ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrderAttributeLiquidityProvision)    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, TimeInForce)                         ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, ExecInst)                            ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingSessionSubID)                 ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingCapacity)                     ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrderOrigination)                    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, PartyIDInvestmentDecisionMakerQualifier) ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ExecutingTraderQualifier)            ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, Account, 2)                         ' 2 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDPositionAccount, 32)         ' 32 bytes, Optional
                ETIWriteChar(loBinaryWriter, PositionEffect)                       ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OwnershipIndicator)                  ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDLocationID, 2)               ' 2 bytes, Optional
                ETIWriteString(loBinaryWriter, CustOrderHandlingInst, 1)           ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, ComplianceText, 20)                 ' 20 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText1, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText2, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText3, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FIXClOrdID, 20)                     ' 20 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyEndClientIdentification, 20)   ' 20 bytes, Optional
                ' Five filler bytes take the body from 261 to 266.
                ETIWritePad(loBinaryWriter, 5)

            ' Version 131 is the 121/130 layout without FIXClOrdID. That gives 261 − 20 = 241
            ' bytes of fields by the noted sizes, and 1 filler byte makes 242.
            Case Is = 131
                WriteRequestHeader (loBinaryWriter)
                ETIWriteUInt64(loBinaryWriter, OrderID)                            ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, ClOrdID)                            ' 8 bytes, Required
                ETIWriteUInt64(loBinaryWriter, OrigClOrdID)                        ' 8 bytes, Required
                ETIWriteInt64(loBinaryWriter, SecurityID)                          ' 8 bytes, Optional
                ETIWritePriceType(loBinaryWriter, Price)                           ' 8 bytes, Optional
                ETIWriteQty(loBinaryWriter, OrderQty)                              ' 4 bytes, Required
                ETIWritePriceType(loBinaryWriter, StopPx)                          ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, PartyIDClientID)                    ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, PartyIDInvestmentDecisionMaker)     ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, ExecutingTrader)                    ' 8 bytes, Optional
                ETIWriteLocalMktDate(loBinaryWriter, ExpireDate)                   ' 2 bytes, Optional
                ETIWriteInt32(loBinaryWriter, MarketSegmentID)                     ' 4 bytes, Optional
                ETIWriteUInt32(loBinaryWriter, MatchInstCrossID)                   ' 4 bytes, Required
                ETIWriteUInt32(loBinaryWriter, TargetPartyIDSessionID)             ' 4 bytes, Required
                ETIWriteUInt8(loBinaryWriter, SelfMatchPreventionInstruction)  ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDTakeUpTradingFirm, 5)        ' 5 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDOrderOriginationFirm, 7)     ' 7 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDBeneficiary, 9)              ' 9 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ApplSeqIndicator)                    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ProductComplex)                      ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, Side)                                ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrdType)                             ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, PriceValidityCheckType)              ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ValueCheckTypeValue)                 ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrderAttributeLiquidityProvision)    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, TimeInForce)                         ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, ExecInst)                            ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingSessionSubID)                 ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingCapacity)                     ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrderOrigination)                    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, PartyIDInvestmentDecisionMakerQualifier) ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ExecutingTraderQualifier)            ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, Account, 2)                         ' 2 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDPositionAccount, 32)         ' 32 bytes, Optional
                ETIWriteChar(loBinaryWriter, PositionEffect)                       ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OwnershipIndicator)                  ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDLocationID, 2)               ' 2 bytes, Optional
                ETIWriteString(loBinaryWriter, CustOrderHandlingInst, 1)           ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, ComplianceText, 20)                 ' 20 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText1, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText2, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText3, 12)                      ' 12 bytes, Optional
                ' With FIXClOrdID absent, PartyEndClientIdentification follows FreeText3 directly,
                ' and a FIXClOrdID value set on the object is not sent for this version.
                ETIWriteString(loBinaryWriter, PartyEndClientIdentification, 20)   ' 20 bytes, Optional
                ETIWritePad(loBinaryWriter, 1)

            ' Version 140 is the 121/130 layout plus CrossMatchInstruction after
            ' SelfMatchPreventionInstruction. By the noted sizes that is 262 bytes of fields, and
            ' 4 filler bytes make 266 again.
            Case Is = 140
                WriteRequestHeader (loBinaryWriter)
                ETIWriteUInt64(loBinaryWriter, OrderID)                            ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, ClOrdID)                            ' 8 bytes, Required
                ETIWriteUInt64(loBinaryWriter, OrigClOrdID)                        ' 8 bytes, Required
                ETIWriteInt64(loBinaryWriter, SecurityID)                          ' 8 bytes, Optional
                ETIWritePriceType(loBinaryWriter, Price)                           ' 8 bytes, Optional
                ETIWriteQty(loBinaryWriter, OrderQty)                              ' 4 bytes, Required
                ETIWritePriceType(loBinaryWriter, StopPx)                          ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, PartyIDClientID)                    ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, PartyIDInvestmentDecisionMaker)     ' 8 bytes, Optional
                ETIWriteUInt64(loBinaryWriter, ExecutingTrader)                    ' 8 bytes, Optional
                ETIWriteLocalMktDate(loBinaryWriter, ExpireDate)                   ' 2 bytes, Optional
                ETIWriteInt32(loBinaryWriter, MarketSegmentID)                     ' 4 bytes, Optional
                ETIWriteUInt32(loBinaryWriter, MatchInstCrossID)                   ' 4 bytes, Required
                ETIWriteUInt32(loBinaryWriter, TargetPartyIDSessionID)             ' 4 bytes, Required
                ETIWriteUInt8(loBinaryWriter, SelfMatchPreventionInstruction)  ' 1 bytes, Optional
                ' CrossMatchInstruction is a Byte?, unlike the Byte written just before it, so it
                ' can reach ETIWriteUInt8 as Nothing.
                ETIWriteUInt8(loBinaryWriter, CrossMatchInstruction)               ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDTakeUpTradingFirm, 5)        ' 5 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDOrderOriginationFirm, 7)     ' 7 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDBeneficiary, 9)              ' 9 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ApplSeqIndicator)                    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ProductComplex)                      ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, Side)                                ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrdType)                             ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, PriceValidityCheckType)              ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ValueCheckTypeValue)                 ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrderAttributeLiquidityProvision)    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, TimeInForce)                         ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, ExecInst)                            ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingSessionSubID)                 ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, TradingCapacity)                     ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OrderOrigination)                    ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, PartyIDInvestmentDecisionMakerQualifier) ' 1 bytes, Optional
                ETIWriteUInt8(loBinaryWriter, ExecutingTraderQualifier)            ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, Account, 2)                         ' 2 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDPositionAccount, 32)         ' 32 bytes, Optional
                ETIWriteChar(loBinaryWriter, PositionEffect)                       ' 1 bytes, Required
                ETIWriteUInt8(loBinaryWriter, OwnershipIndicator)                  ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyIDLocationID, 2)               ' 2 bytes, Optional
                ETIWriteString(loBinaryWriter, CustOrderHandlingInst, 1)           ' 1 bytes, Optional
                ETIWriteString(loBinaryWriter, ComplianceText, 20)                 ' 20 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText1, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText2, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FreeText3, 12)                      ' 12 bytes, Optional
                ETIWriteString(loBinaryWriter, FIXClOrdID, 20)                     ' 20 bytes, Optional
                ETIWriteString(loBinaryWriter, PartyEndClientIdentification, 20)   ' 20 bytes, Optional
                ETIWritePad(loBinaryWriter, 4)

        End Select

        ' ToArray returns a fresh copy of every byte written, whatever the stream position, so
        ' later use of loMemoryStream cannot change the returned array.
        Dim lbData () As Byte = loMemoryStream.ToArray
        Return lbData

    End Function

    ''' <summary>
    ''' Fills the fields from pbData using the layout for MessageVersion as it stands when called;
    ''' nothing in pbData selects the layout here. Only the fields of the chosen Case are assigned,
    ''' so every other field keeps its previous value, including values left from an earlier message
    ''' unless InitMessageData ran in between. A version with no Case reads nothing and changes
    ''' nothing. Each Case reads fields, widths and filler in the same order as the matching Case in
    ''' BuildMessageBytes.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes (ByVal pbData() As Byte)
        ' The MemoryStream wraps pbData itself and starts at offset 0, so ReadRequestHeader
        ' expects the header at the very first byte of the array.
        Dim loMemoryStream As New IO.MemoryStream (pbData)
        ' UTF8 matches the encoding of the writer in BuildMessageBytes.
        Dim loBinaryReader As New IO.BinaryReader (loMemoryStream, Text.Encoding.UTF8)

        ' After the Select, nothing checks that the reader reached the end of pbData, so bytes
        ' beyond a layout's length are left unread without notice.
        Select Case MessageVersion

            ' Mirrors the version 1 write: 142 body bytes by the noted sizes, with no filler to
            ' skip.
            Case Is = 1
                ReadRequestHeader (loBinaryReader)
                OrderID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Optional
                ClOrdID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Required
                OrigClOrdID = ETIReadUInt64(loBinaryReader)                       ' 8 bytes, Required
                Price = ETIReadPriceType(loBinaryReader)                          ' 8 bytes, Optional
                StopPx = ETIReadPriceType(loBinaryReader)                         ' 8 bytes, Optional
                OrderQty = ETIReadQty(loBinaryReader)                             ' 4 bytes, Required
                ExpireDate = ETIReadLocalMktDate(loBinaryReader)                  ' 2 bytes, Optional
                MarketSegmentID = ETIReadInt32(loBinaryReader)                    ' 4 bytes, Optional
                SimpleSecurityID = ETIReadUInt32(loBinaryReader)                  ' 4 bytes, Required
                TargetPartyIDSessionID = ETIReadUInt32(loBinaryReader)            ' 4 bytes, Required
                PartyIDTakeUpTradingFirm = ETIReadString(loBinaryReader, 5)       ' 5 bytes, Optional
                ' The width is 3 only in this version. Reading 7 here would shift
                ' PartyIDBeneficiary and every later field by 4 bytes.
                PartyIDOrderOriginationFirm = ETIReadString(loBinaryReader, 3)    ' 3 bytes, Optional
                PartyIDBeneficiary = ETIReadString(loBinaryReader, 9)             ' 9 bytes, Optional
                ApplSeqIndicator = ETIReadUInt8(loBinaryReader)                   ' 1 bytes, Optional
                Side = ETIReadUInt8(loBinaryReader)                               ' 1 bytes, Required
                OrdType = ETIReadUInt8(loBinaryReader)                            ' 1 bytes, Required
                PriceValidityCheckType = ETIReadUInt8(loBinaryReader)             ' 1 bytes, Optional
                TimeInForce = ETIReadUInt8(loBinaryReader)                        ' 1 bytes, Required
                ExecInst = ETIReadUInt8(loBinaryReader)                           ' 1 bytes, Required
                TradingSessionSubID = ETIReadUInt8(loBinaryReader)                ' 1 bytes, Required
                TradingCapacity = ETIReadUInt8(loBinaryReader)                    ' 1 bytes, Required
                Account = ETIReadString(loBinaryReader, 2)                        ' 2 bytes, Optional
                PositionEffect = ETIReadChar(loBinaryReader)                      ' 1 bytes, Required
                RegulatoryText = ETIReadString(loBinaryReader, 20)                ' 20 bytes, Optional
                FreeText1 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText2 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                ' This is the last read of version 1; RegulatoryText and the three free texts fill
                ' the final 56 of the 142 bytes.
                FreeText3 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional

            ' Mirrors the version 2 write, including RegulatoryID after TargetPartyIDSessionID and
            ' the 7-wide PartyIDOrderOriginationFirm.
            Case Is = 2
                ReadRequestHeader (loBinaryReader)
                OrderID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Optional
                ClOrdID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Required
                OrigClOrdID = ETIReadUInt64(loBinaryReader)                       ' 8 bytes, Required
                Price = ETIReadPriceType(loBinaryReader)                          ' 8 bytes, Optional
                StopPx = ETIReadPriceType(loBinaryReader)                         ' 8 bytes, Optional
                OrderQty = ETIReadQty(loBinaryReader)                             ' 4 bytes, Required
                ExpireDate = ETIReadLocalMktDate(loBinaryReader)                  ' 2 bytes, Optional
                MarketSegmentID = ETIReadInt32(loBinaryReader)                    ' 4 bytes, Optional
                SimpleSecurityID = ETIReadUInt32(loBinaryReader)                  ' 4 bytes, Required
                TargetPartyIDSessionID = ETIReadUInt32(loBinaryReader)            ' 4 bytes, Required
                RegulatoryID = ETIReadUInt32(loBinaryReader)                      ' 4 bytes, Optional
                PartyIDTakeUpTradingFirm = ETIReadString(loBinaryReader, 5)       ' 5 bytes, Optional
                PartyIDOrderOriginationFirm = ETIReadString(loBinaryReader, 7)    ' 7 bytes, Optional
                PartyIDBeneficiary = ETIReadString(loBinaryReader, 9)             ' 9 bytes, Optional
                ApplSeqIndicator = ETIReadUInt8(loBinaryReader)                   ' 1 bytes, Optional
                Side = ETIReadUInt8(loBinaryReader)                               ' 1 bytes, Required
                OrdType = ETIReadUInt8(loBinaryReader)                            ' 1 bytes, Required
                PriceValidityCheckType = ETIReadUInt8(loBinaryReader)             ' 1 bytes, Optional
                TimeInForce = ETIReadUInt8(loBinaryReader)                        ' 1 bytes, Required
                ExecInst = ETIReadUInt8(loBinaryReader)                           ' 1 bytes, Required
                TradingSessionSubID = ETIReadUInt8(loBinaryReader)                ' 1 bytes, Required
                TradingCapacity = ETIReadUInt8(loBinaryReader)                    ' 1 bytes, Required
                Account = ETIReadString(loBinaryReader, 2)                        ' 2 bytes, Optional
                PositionEffect = ETIReadChar(loBinaryReader)                      ' 1 bytes, Required
                ' PartyIDLocationID and CustOrderHandlingInst are read only from version 2 on; a
                ' version 1 parse leaves both as they were.
                PartyIDLocationID = ETIReadString(loBinaryReader, 2)              ' 2 bytes, Optional
                CustOrderHandlingInst = ETIReadString(loBinaryReader, 1)          ' 1 bytes, Optional
                RegulatoryText = ETIReadString(loBinaryReader, 20)                ' 20 bytes, Optional
                FreeText1 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText2 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText3 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                ' Skipping the 5 filler bytes moves the reader to the end of the 158-byte body.
                ' Nothing is read after them, so leaving this call out would change no field
                ' value.
                ETIReadPad(loBinaryReader, 5)

            ' Mirrors the version 25 write. RegulatoryID and RegulatoryText are not assigned here
            ' and keep any earlier values.
            Case Is = 25
                ReadRequestHeader (loBinaryReader)
                OrderID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Optional
                ClOrdID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Required
                OrigClOrdID = ETIReadUInt64(loBinaryReader)                       ' 8 bytes, Required
                Price = ETIReadPriceType(loBinaryReader)                          ' 8 bytes, Optional
                StopPx = ETIReadPriceType(loBinaryReader)                         ' 8 bytes, Optional
                ' ComplianceID is read between StopPx and OrderQty only in 25 through 50.
                ComplianceID = ETIReadUInt64(loBinaryReader)                      ' 8 bytes, Optional
                OrderQty = ETIReadQty(loBinaryReader)                             ' 4 bytes, Required
                ExpireDate = ETIReadLocalMktDate(loBinaryReader)                  ' 2 bytes, Optional
                MarketSegmentID = ETIReadInt32(loBinaryReader)                    ' 4 bytes, Optional
                SimpleSecurityID = ETIReadUInt32(loBinaryReader)                  ' 4 bytes, Required
                TargetPartyIDSessionID = ETIReadUInt32(loBinaryReader)            ' 4 bytes, Required
                PartyIDTakeUpTradingFirm = ETIReadString(loBinaryReader, 5)       ' 5 bytes, Optional
                PartyIDOrderOriginationFirm = ETIReadString(loBinaryReader, 7)    ' 7 bytes, Optional
                PartyIDBeneficiary = ETIReadString(loBinaryReader, 9)             ' 9 bytes, Optional
                ApplSeqIndicator = ETIReadUInt8(loBinaryReader)                   ' 1 bytes, Optional
                Side = ETIReadUInt8(loBinaryReader)                               ' 1 bytes, Required
                OrdType = ETIReadUInt8(loBinaryReader)                            ' 1 bytes, Required
                PriceValidityCheckType = ETIReadUInt8(loBinaryReader)             ' 1 bytes, Optional
                TimeInForce = ETIReadUInt8(loBinaryReader)                        ' 1 bytes, Required
                ExecInst = ETIReadUInt8(loBinaryReader)                           ' 1 bytes, Required
                TradingSessionSubID = ETIReadUInt8(loBinaryReader)                ' 1 bytes, Required
                TradingCapacity = ETIReadUInt8(loBinaryReader)                    ' 1 bytes, Required
                Account = ETIReadString(loBinaryReader, 2)                        ' 2 bytes, Optional
                ' 20 wide here and in 30, against 32 from 40 on.
                PartyIDPositionAccount = ETIReadString(loBinaryReader, 20)        ' 20 bytes, Optional
                PositionEffect = ETIReadChar(loBinaryReader)                      ' 1 bytes, Required
                ' OwnershipIndicator is read from 25 on, straight after PositionEffect.
                OwnershipIndicator = ETIReadUInt8(loBinaryReader)                 ' 1 bytes, Optional
                PartyIDLocationID = ETIReadString(loBinaryReader, 2)              ' 2 bytes, Optional
                CustOrderHandlingInst = ETIReadString(loBinaryReader, 1)          ' 1 bytes, Optional
                ComplianceText = ETIReadString(loBinaryReader, 20)                ' 20 bytes, Optional
                FreeText1 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText2 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText3 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                ' Skips the 4 filler bytes that follow FreeText3 in the version 25 write.
                ETIReadPad(loBinaryReader, 4)

            ' Mirrors the version 30 write: no filler, and the body ends at FreeText3 after 182
            ' bytes, by the noted sizes.
            Case Is = 30
                ReadRequestHeader (loBinaryReader)
                OrderID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Optional
                ClOrdID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Required
                OrigClOrdID = ETIReadUInt64(loBinaryReader)                       ' 8 bytes, Required
                Price = ETIReadPriceType(loBinaryReader)                          ' 8 bytes, Optional
                StopPx = ETIReadPriceType(loBinaryReader)                         ' 8 bytes, Optional
                ComplianceID = ETIReadUInt64(loBinaryReader)                      ' 8 bytes, Optional
                OrderQty = ETIReadQty(loBinaryReader)                             ' 4 bytes, Required
                ExpireDate = ETIReadLocalMktDate(loBinaryReader)                  ' 2 bytes, Optional
                MarketSegmentID = ETIReadInt32(loBinaryReader)                    ' 4 bytes, Optional
                SimpleSecurityID = ETIReadUInt32(loBinaryReader)                  ' 4 bytes, Required
                ' MatchInstCrossID is first read in version 30; versions 1, 2 and 25 leave it
                ' untouched.
                MatchInstCrossID = ETIReadUInt32(loBinaryReader)                  ' 4 bytes, Required
                TargetPartyIDSessionID = ETIReadUInt32(loBinaryReader)            ' 4 bytes, Required
                PartyIDTakeUpTradingFirm = ETIReadString(loBinaryReader, 5)       ' 5 bytes, Optional
                PartyIDOrderOriginationFirm = ETIReadString(loBinaryReader, 7)    ' 7 bytes, Optional
                PartyIDBeneficiary = ETIReadString(loBinaryReader, 9)             ' 9 bytes, Optional
                ApplSeqIndicator = ETIReadUInt8(loBinaryReader)                   ' 1 bytes, Optional
                Side = ETIReadUInt8(loBinaryReader)                               ' 1 bytes, Required
                OrdType = ETIReadUInt8(loBinaryReader)                            ' 1 bytes, Required
                PriceValidityCheckType = ETIReadUInt8(loBinaryReader)             ' 1 bytes, Optional
                TimeInForce = ETIReadUInt8(loBinaryReader)                        ' 1 bytes, Required
                ExecInst = ETIReadUInt8(loBinaryReader)                           ' 1 bytes, Required
                TradingSessionSubID = ETIReadUInt8(loBinaryReader)                ' 1 bytes, Required
                TradingCapacity = ETIReadUInt8(loBinaryReader)                    ' 1 bytes, Required
                Account = ETIReadString(loBinaryReader, 2)                        ' 2 bytes, Optional
                PartyIDPositionAccount = ETIReadString(loBinaryReader, 20)        ' 20 bytes, Optional
                PositionEffect = ETIReadChar(loBinaryReader)                      ' 1 bytes, Required
                OwnershipIndicator = ETIReadUInt8(loBinaryReader)                 ' 1 bytes, Optional
                PartyIDLocationID = ETIReadString(loBinaryReader, 2)              ' 2 bytes, Optional
                CustOrderHandlingInst = ETIReadString(loBinaryReader, 1)          ' 1 bytes, Optional
                ComplianceText = ETIReadString(loBinaryReader, 20)                ' 20 bytes, Optional
                FreeText1 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText2 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText3 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional

            ' Mirrors the 40/50 write, with its 32-wide PartyIDPositionAccount and 4 trailing
            ' filler bytes.
            Case Is = 40, 50
                ReadRequestHeader (loBinaryReader)
                OrderID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Optional
                ClOrdID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Required
                OrigClOrdID = ETIReadUInt64(loBinaryReader)                       ' 8 bytes, Required
                Price = ETIReadPriceType(loBinaryReader)                          ' 8 bytes, Optional
                StopPx = ETIReadPriceType(loBinaryReader)                         ' 8 bytes, Optional
                ComplianceID = ETIReadUInt64(loBinaryReader)                      ' 8 bytes, Optional
                OrderQty = ETIReadQty(loBinaryReader)                             ' 4 bytes, Required
                ExpireDate = ETIReadLocalMktDate(loBinaryReader)                  ' 2 bytes, Optional
                MarketSegmentID = ETIReadInt32(loBinaryReader)                    ' 4 bytes, Optional
                SimpleSecurityID = ETIReadUInt32(loBinaryReader)                  ' 4 bytes, Required
                MatchInstCrossID = ETIReadUInt32(loBinaryReader)                  ' 4 bytes, Required
                TargetPartyIDSessionID = ETIReadUInt32(loBinaryReader)            ' 4 bytes, Required
                PartyIDTakeUpTradingFirm = ETIReadString(loBinaryReader, 5)       ' 5 bytes, Optional
                PartyIDOrderOriginationFirm = ETIReadString(loBinaryReader, 7)    ' 7 bytes, Optional
                PartyIDBeneficiary = ETIReadString(loBinaryReader, 9)             ' 9 bytes, Optional
                ApplSeqIndicator = ETIReadUInt8(loBinaryReader)                   ' 1 bytes, Optional
                Side = ETIReadUInt8(loBinaryReader)                               ' 1 bytes, Required
                OrdType = ETIReadUInt8(loBinaryReader)                            ' 1 bytes, Required
                PriceValidityCheckType = ETIReadUInt8(loBinaryReader)             ' 1 bytes, Optional
                TimeInForce = ETIReadUInt8(loBinaryReader)                        ' 1 bytes, Required
                ExecInst = ETIReadUInt8(loBinaryReader)                           ' 1 bytes, Required
                TradingSessionSubID = ETIReadUInt8(loBinaryReader)                ' 1 bytes, Required
                TradingCapacity = ETIReadUInt8(loBinaryReader)                    ' 1 bytes, Required
                Account = ETIReadString(loBinaryReader, 2)                        ' 2 bytes, Optional
                PartyIDPositionAccount = ETIReadString(loBinaryReader, 32)        ' 32 bytes, Optional
                PositionEffect = ETIReadChar(loBinaryReader)                      ' 1 bytes, Required
                OwnershipIndicator = ETIReadUInt8(loBinaryReader)                 ' 1 bytes, Optional
                PartyIDLocationID = ETIReadString(loBinaryReader, 2)              ' 2 bytes, Optional
                CustOrderHandlingInst = ETIReadString(loBinaryReader, 1)          ' 1 bytes, Optional
                ComplianceText = ETIReadString(loBinaryReader, 20)                ' 20 bytes, Optional
                FreeText1 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText2 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText3 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                ETIReadPad(loBinaryReader, 4)

            ' Mirrors the 60/61 write. ComplianceID is no longer read, so it keeps any earlier
            ' value.
            Case Is = 60, 61
                ReadRequestHeader (loBinaryReader)
                OrderID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Optional
                ClOrdID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Required
                OrigClOrdID = ETIReadUInt64(loBinaryReader)                       ' 8 bytes, Required
                Price = ETIReadPriceType(loBinaryReader)                          ' 8 bytes, Optional
                StopPx = ETIReadPriceType(loBinaryReader)                         ' 8 bytes, Optional
                ' Reads the three 8-byte party ids in the order BuildMessageBytes writes them:
                ' client, decision maker, executing trader.
                PartyIDClientID = ETIReadUInt64(loBinaryReader)                   ' 8 bytes, Optional
                PartyIDInvestmentDecisionMaker = ETIReadUInt64(loBinaryReader)    ' 8 bytes, Optional
                ExecutingTrader = ETIReadUInt64(loBinaryReader)                   ' 8 bytes, Optional
                OrderQty = ETIReadQty(loBinaryReader)                             ' 4 bytes, Required
                ExpireDate = ETIReadLocalMktDate(loBinaryReader)                  ' 2 bytes, Optional
                MarketSegmentID = ETIReadInt32(loBinaryReader)                    ' 4 bytes, Optional
                SimpleSecurityID = ETIReadUInt32(loBinaryReader)                  ' 4 bytes, Required
                MatchInstCrossID = ETIReadUInt32(loBinaryReader)                  ' 4 bytes, Required
                TargetPartyIDSessionID = ETIReadUInt32(loBinaryReader)            ' 4 bytes, Required
                PartyIDTakeUpTradingFirm = ETIReadString(loBinaryReader, 5)       ' 5 bytes, Optional
                PartyIDOrderOriginationFirm = ETIReadString(loBinaryReader, 7)    ' 7 bytes, Optional
                PartyIDBeneficiary = ETIReadString(loBinaryReader, 9)             ' 9 bytes, Optional
                ApplSeqIndicator = ETIReadUInt8(loBinaryReader)                   ' 1 bytes, Optional
                Side = ETIReadUInt8(loBinaryReader)                               ' 1 bytes, Required
                OrdType = ETIReadUInt8(loBinaryReader)                            ' 1 bytes, Required
                PriceValidityCheckType = ETIReadUInt8(loBinaryReader)             ' 1 bytes, Optional
                ' ValueCheckTypeValue and OrderAttributeLiquidityProvision are first read in 60,
                ' between PriceValidityCheckType and TimeInForce.
                ValueCheckTypeValue = ETIReadUInt8(loBinaryReader)                ' 1 bytes, Required
                OrderAttributeLiquidityProvision = ETIReadUInt8(loBinaryReader)   ' 1 bytes, Optional
                TimeInForce = ETIReadUInt8(loBinaryReader)                        ' 1 bytes, Required
                ExecInst = ETIReadUInt8(loBinaryReader)                           ' 1 bytes, Required
                TradingSessionSubID = ETIReadUInt8(loBinaryReader)                ' 1 bytes, Required
                TradingCapacity = ETIReadUInt8(loBinaryReader)                    ' 1 bytes, Required
                PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(loBinaryReader) ' 1 bytes, Optional
                ExecutingTraderQualifier = ETIReadUInt8(loBinaryReader)           ' 1 bytes, Optional
                Account = ETIReadString(loBinaryReader, 2)                        ' 2 bytes, Optional
                PartyIDPositionAccount = ETIReadString(loBinaryReader, 32)        ' 32 bytes, Optional
                PositionEffect = ETIReadChar(loBinaryReader)                      ' 1 bytes, Required
                OwnershipIndicator = ETIReadUInt8(loBinaryReader)                 ' 1 bytes, Optional
                PartyIDLocationID = ETIReadString(loBinaryReader, 2)              ' 2 bytes, Optional
                CustOrderHandlingInst = ETIReadString(loBinaryReader, 1)          ' 1 bytes, Optional
                ComplianceText = ETIReadString(loBinaryReader, 20)                ' 20 bytes, Optional
                FreeText1 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText2 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText3 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                ' FIXClOrdID is the last field read before the 4 filler bytes.
                FIXClOrdID = ETIReadString(loBinaryReader, 20)                    ' 20 bytes, Optional
                ETIReadPad(loBinaryReader, 4)

            ' Mirrors the 70/71 write: OrderQty is read right after Price, and no filler follows
            ' FIXClOrdID.
            Case Is = 70, 71
                ReadRequestHeader (loBinaryReader)
                OrderID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Optional
                ClOrdID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Required
                OrigClOrdID = ETIReadUInt64(loBinaryReader)                       ' 8 bytes, Required
                Price = ETIReadPriceType(loBinaryReader)                          ' 8 bytes, Optional
                ' Reading OrderQty here rather than after ExecutingTrader is what distinguishes
                ' this Case from 60/61. From ExpireDate on, the two Cases read the same fields at
                ' the same offsets.
                OrderQty = ETIReadQty(loBinaryReader)                             ' 4 bytes, Required
                StopPx = ETIReadPriceType(loBinaryReader)                         ' 8 bytes, Optional
                PartyIDClientID = ETIReadUInt64(loBinaryReader)                   ' 8 bytes, Optional
                PartyIDInvestmentDecisionMaker = ETIReadUInt64(loBinaryReader)    ' 8 bytes, Optional
                ExecutingTrader = ETIReadUInt64(loBinaryReader)                   ' 8 bytes, Optional
                ExpireDate = ETIReadLocalMktDate(loBinaryReader)                  ' 2 bytes, Optional
                MarketSegmentID = ETIReadInt32(loBinaryReader)                    ' 4 bytes, Optional
                SimpleSecurityID = ETIReadUInt32(loBinaryReader)                  ' 4 bytes, Required
                MatchInstCrossID = ETIReadUInt32(loBinaryReader)                  ' 4 bytes, Required
                TargetPartyIDSessionID = ETIReadUInt32(loBinaryReader)            ' 4 bytes, Required
                PartyIDTakeUpTradingFirm = ETIReadString(loBinaryReader, 5)       ' 5 bytes, Optional
                PartyIDOrderOriginationFirm = ETIReadString(loBinaryReader, 7)    ' 7 bytes, Optional
                PartyIDBeneficiary = ETIReadString(loBinaryReader, 9)             ' 9 bytes, Optional
                ApplSeqIndicator = ETIReadUInt8(loBinaryReader)                   ' 1 bytes, Optional
                Side = ETIReadUInt8(loBinaryReader)                               ' 1 bytes, Required
                OrdType = ETIReadUInt8(loBinaryReader)                            ' 1 bytes, Required
                PriceValidityCheckType = ETIReadUInt8(loBinaryReader)             ' 1 bytes, Optional
                ValueCheckTypeValue = ETIReadUInt8(loBinaryReader)                ' 1 bytes, Required
                OrderAttributeLiquidityProvision = ETIReadUInt8(loBinaryReader)   ' 1 bytes, Optional
                TimeInForce = ETIReadUInt8(loBinaryReader)                        ' 1 bytes, Required
                ExecInst = ETIReadUInt8(loBinaryReader)                           ' 1 bytes, Required
                TradingSessionSubID = ETIReadUInt8(loBinaryReader)                ' 1 bytes, Required
                TradingCapacity = ETIReadUInt8(loBinaryReader)                    ' 1 bytes, Required
                PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(loBinaryReader) ' 1 bytes, Optional
                ExecutingTraderQualifier = ETIReadUInt8(loBinaryReader)           ' 1 bytes, Optional
                Account = ETIReadString(loBinaryReader, 2)                        ' 2 bytes, Optional
                PartyIDPositionAccount = ETIReadString(loBinaryReader, 32)        ' 32 bytes, Optional
                PositionEffect = ETIReadChar(loBinaryReader)                      ' 1 bytes, Required
                OwnershipIndicator = ETIReadUInt8(loBinaryReader)                 ' 1 bytes, Optional
                PartyIDLocationID = ETIReadString(loBinaryReader, 2)              ' 2 bytes, Optional
                CustOrderHandlingInst = ETIReadString(loBinaryReader, 1)          ' 1 bytes, Optional
                ComplianceText = ETIReadString(loBinaryReader, 20)                ' 20 bytes, Optional
                FreeText1 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText2 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText3 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FIXClOrdID = ETIReadString(loBinaryReader, 20)                    ' 20 bytes, Optional

            ' Mirrors the 80 through 110 write, which adds OrderOrigination to the 70/71 layout
            ' and ends with 7 filler bytes.
            Case Is = 80, 81, 90, 91, 100, 101, 110
                ReadRequestHeader (loBinaryReader)
                OrderID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Optional
                ClOrdID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Required
                OrigClOrdID = ETIReadUInt64(loBinaryReader)                       ' 8 bytes, Required
                Price = ETIReadPriceType(loBinaryReader)                          ' 8 bytes, Optional
                OrderQty = ETIReadQty(loBinaryReader)                             ' 4 bytes, Required
                StopPx = ETIReadPriceType(loBinaryReader)                         ' 8 bytes, Optional
                PartyIDClientID = ETIReadUInt64(loBinaryReader)                   ' 8 bytes, Optional
                PartyIDInvestmentDecisionMaker = ETIReadUInt64(loBinaryReader)    ' 8 bytes, Optional
                ExecutingTrader = ETIReadUInt64(loBinaryReader)                   ' 8 bytes, Optional
                ExpireDate = ETIReadLocalMktDate(loBinaryReader)                  ' 2 bytes, Optional
                MarketSegmentID = ETIReadInt32(loBinaryReader)                    ' 4 bytes, Optional
                SimpleSecurityID = ETIReadUInt32(loBinaryReader)                  ' 4 bytes, Required
                MatchInstCrossID = ETIReadUInt32(loBinaryReader)                  ' 4 bytes, Required
                TargetPartyIDSessionID = ETIReadUInt32(loBinaryReader)            ' 4 bytes, Required
                PartyIDTakeUpTradingFirm = ETIReadString(loBinaryReader, 5)       ' 5 bytes, Optional
                PartyIDOrderOriginationFirm = ETIReadString(loBinaryReader, 7)    ' 7 bytes, Optional
                PartyIDBeneficiary = ETIReadString(loBinaryReader, 9)             ' 9 bytes, Optional
                ApplSeqIndicator = ETIReadUInt8(loBinaryReader)                   ' 1 bytes, Optional
                Side = ETIReadUInt8(loBinaryReader)                               ' 1 bytes, Required
                OrdType = ETIReadUInt8(loBinaryReader)                            ' 1 bytes, Required
                PriceValidityCheckType = ETIReadUInt8(loBinaryReader)             ' 1 bytes, Optional
                ValueCheckTypeValue = ETIReadUInt8(loBinaryReader)                ' 1 bytes, Required
                OrderAttributeLiquidityProvision = ETIReadUInt8(loBinaryReader)   ' 1 bytes, Optional
                TimeInForce = ETIReadUInt8(loBinaryReader)                        ' 1 bytes, Required
                ExecInst = ETIReadUInt8(loBinaryReader)                           ' 1 bytes, Required
                TradingSessionSubID = ETIReadUInt8(loBinaryReader)                ' 1 bytes, Required
                TradingCapacity = ETIReadUInt8(loBinaryReader)                    ' 1 bytes, Required
                ' OrderOrigination is read only from version 80 on, between TradingCapacity and
                ' the two qualifiers.
                OrderOrigination = ETIReadUInt8(loBinaryReader)                   ' 1 bytes, Optional
                PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(loBinaryReader) ' 1 bytes, Optional
                ExecutingTraderQualifier = ETIReadUInt8(loBinaryReader)           ' 1 bytes, Optional
                Account = ETIReadString(loBinaryReader, 2)                        ' 2 bytes, Optional
                PartyIDPositionAccount = ETIReadString(loBinaryReader, 32)        ' 32 bytes, Optional
                PositionEffect = ETIReadChar(loBinaryReader)                      ' 1 bytes, Required
                OwnershipIndicator = ETIReadUInt8(loBinaryReader)                 ' 1 bytes, Optional
                PartyIDLocationID = ETIReadString(loBinaryReader, 2)              ' 2 bytes, Optional
                CustOrderHandlingInst = ETIReadString(loBinaryReader, 1)          ' 1 bytes, Optional
                ComplianceText = ETIReadString(loBinaryReader, 20)                ' 20 bytes, Optional
                FreeText1 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText2 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText3 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FIXClOrdID = ETIReadString(loBinaryReader, 20)                    ' 20 bytes, Optional
                ETIReadPad(loBinaryReader, 7)

            ' Mirrors the version 111 write: a 5-wide PartyEndClientIdentification after
            ' FIXClOrdID, then 2 filler bytes.
            Case Is = 111
                ReadRequestHeader (loBinaryReader)
                OrderID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Optional
                ClOrdID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Required
                OrigClOrdID = ETIReadUInt64(loBinaryReader)                       ' 8 bytes, Required
                Price = ETIReadPriceType(loBinaryReader)                          ' 8 bytes, Optional
                OrderQty = ETIReadQty(loBinaryReader)                             ' 4 bytes, Required
                StopPx = ETIReadPriceType(loBinaryReader)                         ' 8 bytes, Optional
                PartyIDClientID = ETIReadUInt64(loBinaryReader)                   ' 8 bytes, Optional
                PartyIDInvestmentDecisionMaker = ETIReadUInt64(loBinaryReader)    ' 8 bytes, Optional
                ExecutingTrader = ETIReadUInt64(loBinaryReader)                   ' 8 bytes, Optional
                ExpireDate = ETIReadLocalMktDate(loBinaryReader)                  ' 2 bytes, Optional
                MarketSegmentID = ETIReadInt32(loBinaryReader)                    ' 4 bytes, Optional
                SimpleSecurityID = ETIReadUInt32(loBinaryReader)                  ' 4 bytes, Required
                MatchInstCrossID = ETIReadUInt32(loBinaryReader)                  ' 4 bytes, Required
                TargetPartyIDSessionID = ETIReadUInt32(loBinaryReader)            ' 4 bytes, Required
                PartyIDTakeUpTradingFirm = ETIReadString(loBinaryReader, 5)       ' 5 bytes, Optional
                PartyIDOrderOriginationFirm = ETIReadString(loBinaryReader, 7)    ' 7 bytes, Optional
                PartyIDBeneficiary = ETIReadString(loBinaryReader, 9)             ' 9 bytes, Optional
                ApplSeqIndicator = ETIReadUInt8(loBinaryReader)                   ' 1 bytes, Optional
                Side = ETIReadUInt8(loBinaryReader)                               ' 1 bytes, Required
                OrdType = ETIReadUInt8(loBinaryReader)                            ' 1 bytes, Required
                PriceValidityCheckType = ETIReadUInt8(loBinaryReader)             ' 1 bytes, Optional
                ValueCheckTypeValue = ETIReadUInt8(loBinaryReader)                ' 1 bytes, Required
                OrderAttributeLiquidityProvision = ETIReadUInt8(loBinaryReader)   ' 1 bytes, Optional
                TimeInForce = ETIReadUInt8(loBinaryReader)                        ' 1 bytes, Required
                ExecInst = ETIReadUInt8(loBinaryReader)                           ' 1 bytes, Required
                TradingSessionSubID = ETIReadUInt8(loBinaryReader)                ' 1 bytes, Required
                TradingCapacity = ETIReadUInt8(loBinaryReader)                    ' 1 bytes, Required
                OrderOrigination = ETIReadUInt8(loBinaryReader)                   ' 1 bytes, Optional
                PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(loBinaryReader) ' 1 bytes, Optional
                ExecutingTraderQualifier = ETIReadUInt8(loBinaryReader)           ' 1 bytes, Optional
                Account = ETIReadString(loBinaryReader, 2)                        ' 2 bytes, Optional
                PartyIDPositionAccount = ETIReadString(loBinaryReader, 32)        ' 32 bytes, Optional
                PositionEffect = ETIReadChar(loBinaryReader)                      ' 1 bytes, Required
                OwnershipIndicator = ETIReadUInt8(loBinaryReader)                 ' 1 bytes, Optional
                PartyIDLocationID = ETIReadString(loBinaryReader, 2)              ' 2 bytes, Optional
                CustOrderHandlingInst = ETIReadString(loBinaryReader, 1)          ' 1 bytes, Optional
                ComplianceText = ETIReadString(loBinaryReader, 20)                ' 20 bytes, Optional
                FreeText1 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText2 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText3 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FIXClOrdID = ETIReadString(loBinaryReader, 20)                    ' 20 bytes, Optional
                ' 5 wide in this version only; 120 and later read 20.
                PartyEndClientIdentification = ETIReadString(loBinaryReader, 5)   ' 5 bytes, Optional
                ETIReadPad(loBinaryReader, 2)

            ' Mirrors the version 120 write. SecurityID is read and SimpleSecurityID is not, so a
            ' SimpleSecurityID left from an earlier parse or assignment stays in place alongside
            ' the new SecurityID.
            Case Is = 120
                ReadRequestHeader (loBinaryReader)
                OrderID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Optional
                ClOrdID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Required
                OrigClOrdID = ETIReadUInt64(loBinaryReader)                       ' 8 bytes, Required
                ' Read with the signed ETIReadInt64, matching ETIWriteInt64 on the build side.
                SecurityID = ETIReadInt64(loBinaryReader)                         ' 8 bytes, Optional
                Price = ETIReadPriceType(loBinaryReader)                          ' 8 bytes, Optional
                OrderQty = ETIReadQty(loBinaryReader)                             ' 4 bytes, Required
                StopPx = ETIReadPriceType(loBinaryReader)                         ' 8 bytes, Optional
                PartyIDClientID = ETIReadUInt64(loBinaryReader)                   ' 8 bytes, Optional
                PartyIDInvestmentDecisionMaker = ETIReadUInt64(loBinaryReader)    ' 8 bytes, Optional
                ExecutingTrader = ETIReadUInt64(loBinaryReader)                   ' 8 bytes, Optional
                ExpireDate = ETIReadLocalMktDate(loBinaryReader)                  ' 2 bytes, Optional
                MarketSegmentID = ETIReadInt32(loBinaryReader)                    ' 4 bytes, Optional
                ' With no SimpleSecurityID in this layout, MatchInstCrossID is read straight after
                ' MarketSegmentID.
                MatchInstCrossID = ETIReadUInt32(loBinaryReader)                  ' 4 bytes, Required
                TargetPartyIDSessionID = ETIReadUInt32(loBinaryReader)            ' 4 bytes, Required
                PartyIDTakeUpTradingFirm = ETIReadString(loBinaryReader, 5)       ' 5 bytes, Optional
                PartyIDOrderOriginationFirm = ETIReadString(loBinaryReader, 7)    ' 7 bytes, Optional
                PartyIDBeneficiary = ETIReadString(loBinaryReader, 9)             ' 9 bytes, Optional
                ApplSeqIndicator = ETIReadUInt8(loBinaryReader)                   ' 1 bytes, Optional
                ' ProductComplex is read only from 120 on, between ApplSeqIndicator and Side.
                ProductComplex = ETIReadUInt8(loBinaryReader)                     ' 1 bytes, Optional
                Side = ETIReadUInt8(loBinaryReader)                               ' 1 bytes, Required
                OrdType = ETIReadUInt8(loBinaryReader)                            ' 1 bytes, Required
                PriceValidityCheckType = ETIReadUInt8(loBinaryReader)             ' 1 bytes, Optional
                ValueCheckTypeValue = ETIReadUInt8(loBinaryReader)                ' 1 bytes, Required
                OrderAttributeLiquidityProvision = ETIReadUInt8(loBinaryReader)   ' 1 bytes, Optional
                TimeInForce = ETIReadUInt8(loBinaryReader)                        ' 1 bytes, Required
                ExecInst = ETIReadUInt8(loBinaryReader)                           ' 1 bytes, Required
                TradingSessionSubID = ETIReadUInt8(loBinaryReader)                ' 1 bytes, Required
                TradingCapacity = ETIReadUInt8(loBinaryReader)                    ' 1 bytes, Required
                OrderOrigination = ETIReadUInt8(loBinaryReader)                   ' 1 bytes, Optional
                PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(loBinaryReader) ' 1 bytes, Optional
                ExecutingTraderQualifier = ETIReadUInt8(loBinaryReader)           ' 1 bytes, Optional
                Account = ETIReadString(loBinaryReader, 2)                        ' 2 bytes, Optional
                PartyIDPositionAccount = ETIReadString(loBinaryReader, 32)        ' 32 bytes, Optional
                PositionEffect = ETIReadChar(loBinaryReader)                      ' 1 bytes, Required
                OwnershipIndicator = ETIReadUInt8(loBinaryReader)                 ' 1 bytes, Optional
                PartyIDLocationID = ETIReadString(loBinaryReader, 2)              ' 2 bytes, Optional
                CustOrderHandlingInst = ETIReadString(loBinaryReader, 1)          ' 1 bytes, Optional
                ComplianceText = ETIReadString(loBinaryReader, 20)                ' 20 bytes, Optional
                FreeText1 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText2 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText3 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FIXClOrdID = ETIReadString(loBinaryReader, 20)                    ' 20 bytes, Optional
                PartyEndClientIdentification = ETIReadString(loBinaryReader, 20)  ' 20 bytes, Optional
                ' Six filler bytes after the 20-wide client identification close the 266-byte
                ' body.
                ETIReadPad(loBinaryReader, 6)

            ' Mirrors the 121/130 write. That layout adds SelfMatchPreventionInstruction to the
            ' 120 layout after TargetPartyIDSessionID and ends with 5 filler bytes.
            Case Is = 121, 130
                ReadRequestHeader (loBinaryReader)
                OrderID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Optional
                ClOrdID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Required
                OrigClOrdID = ETIReadUInt64(loBinaryReader)                       ' 8 bytes, Required
                SecurityID = ETIReadInt64(loBinaryReader)                         ' 8 bytes, Optional
                Price = ETIReadPriceType(loBinaryReader)                          ' 8 bytes, Optional
                OrderQty = ETIReadQty(loBinaryReader)                             ' 4 bytes, Required
                StopPx = ETIReadPriceType(loBinaryReader)                         ' 8 bytes, Optional
                PartyIDClientID = ETIReadUInt64(loBinaryReader)                   ' 8 bytes, Optional
                PartyIDInvestmentDecisionMaker = ETIReadUInt64(loBinaryReader)    ' 8 bytes, Optional
                ExecutingTrader = ETIReadUInt64(loBinaryReader)                   ' 8 bytes, Optional
                ExpireDate = ETIReadLocalMktDate(loBinaryReader)                  ' 2 bytes, Optional
                MarketSegmentID = ETIReadInt32(loBinaryReader)                    ' 4 bytes, Optional
                MatchInstCrossID = ETIReadUInt32(loBinaryReader)                  ' 4 bytes, Required
                TargetPartyIDSessionID = ETIReadUInt32(loBinaryReader)            ' 4 bytes, Required
                ' SelfMatchPreventionInstruction is a plain Byte, so the Nullable(Of Byte) that
                ' ETIReadUInt8 returns is unwrapped here. If that read yields no value, the field
                ' keeps its current value and the fields after this one are still parsed.
                ' The other optional bytes simply hold Nothing in that case.
                SelfMatchPreventionInstruction = ETIReadUInt8(loBinaryReader).GetValueOrDefault(SelfMatchPreventionInstruction) ' 1 bytes, Optional
                ' From here on, every field sits one byte later than in the 120 layout, because of
                ' the SelfMatchPreventionInstruction byte just read.
                PartyIDTakeUpTradingFirm = ETIReadString(loBinaryReader, 5)       ' 5 bytes, Optional
                PartyIDOrderOriginationFirm = ETIReadString(loBinaryReader, 7)    ' 7 bytes, Optional
                PartyIDBeneficiary = ETIReadString(loBinaryReader, 9)             ' 9 bytes, Optional
                ApplSeqIndicator = ETIReadUInt8(loBinaryReader)                   ' 1 bytes, Optional
                ProductComplex = ETIReadUInt8(loBinaryReader)                     ' 1 bytes, Optional
                Side = ETIReadUInt8(loBinaryReader)                               ' 1 bytes, Required
                OrdType = ETIReadUInt8(loBinaryReader)                            ' 1 bytes, Required
                PriceValidityCheckType = ETIReadUInt8(loBinaryReader)             ' 1 bytes, Optional
                ValueCheckTypeValue = ETIReadUInt8(loBinaryReader)                ' 1 bytes, Required
                OrderAttributeLiquidityProvision = ETIReadUInt8(loBinaryReader)   ' 1 bytes, Optional
                TimeInForce = ETIReadUInt8(loBinaryReader)                        ' 1 bytes, Required
                ExecInst = ETIReadUInt8(loBinaryReader)                           ' 1 bytes, Required
                TradingSessionSubID = ETIReadUInt8(loBinaryReader)                ' 1 bytes, Required
                TradingCapacity = ETIReadUInt8(loBinaryReader)                    ' 1 bytes, Required
                OrderOrigination = ETIReadUInt8(loBinaryReader)                   ' 1 bytes, Optional
                PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(loBinaryReader) ' 1 bytes, Optional
                ExecutingTraderQualifier = ETIReadUInt8(loBinaryReader)           ' 1 bytes, Optional
                Account = ETIReadString(loBinaryReader, 2)                        ' 2 bytes, Optional
                PartyIDPositionAccount = ETIReadString(loBinaryReader, 32)        ' 32 bytes, Optional
                PositionEffect = ETIReadChar(loBinaryReader)                      ' 1 bytes, Required
                OwnershipIndicator = ETIReadUInt8(loBinaryReader)                 ' 1 bytes, Optional
                PartyIDLocationID = ETIReadString(loBinaryReader, 2)              ' 2 bytes, Optional
                CustOrderHandlingInst = ETIReadString(loBinaryReader, 1)          ' 1 bytes, Optional
                ComplianceText = ETIReadString(loBinaryReader, 20)                ' 20 bytes, Optional
                FreeText1 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText2 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText3 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FIXClOrdID = ETIReadString(loBinaryReader, 20)                    ' 20 bytes, Optional
                PartyEndClientIdentification = ETIReadString(loBinaryReader, 20)  ' 20 bytes, Optional
                ETIReadPad(loBinaryReader, 5)

            ' Mirrors the version 131 write. No FIXClOrdID is read, so that field keeps its
            ' earlier value, and 1 filler byte follows PartyEndClientIdentification.
            Case Is = 131
                ReadRequestHeader (loBinaryReader)
                OrderID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Optional
                ClOrdID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Required
                OrigClOrdID = ETIReadUInt64(loBinaryReader)                       ' 8 bytes, Required
                SecurityID = ETIReadInt64(loBinaryReader)                         ' 8 bytes, Optional
                Price = ETIReadPriceType(loBinaryReader)                          ' 8 bytes, Optional
                OrderQty = ETIReadQty(loBinaryReader)                             ' 4 bytes, Required
                StopPx = ETIReadPriceType(loBinaryReader)                         ' 8 bytes, Optional
                PartyIDClientID = ETIReadUInt64(loBinaryReader)                   ' 8 bytes, Optional
                PartyIDInvestmentDecisionMaker = ETIReadUInt64(loBinaryReader)    ' 8 bytes, Optional
                ExecutingTrader = ETIReadUInt64(loBinaryReader)                   ' 8 bytes, Optional
                ExpireDate = ETIReadLocalMktDate(loBinaryReader)                  ' 2 bytes, Optional
                MarketSegmentID = ETIReadInt32(loBinaryReader)                    ' 4 bytes, Optional
                MatchInstCrossID = ETIReadUInt32(loBinaryReader)                  ' 4 bytes, Required
                TargetPartyIDSessionID = ETIReadUInt32(loBinaryReader)            ' 4 bytes, Required
                ' This is the same unwrap as in the 121/130 layout. A read with no value keeps the
                ' current value here instead of leaving Nothing, because the field's type cannot hold Nothing.
                SelfMatchPreventionInstruction = ETIReadUInt8(loBinaryReader).GetValueOrDefault(SelfMatchPreventionInstruction) ' 1 bytes, Optional
                PartyIDTakeUpTradingFirm = ETIReadString(loBinaryReader, 5)       ' 5 bytes, Optional
                PartyIDOrderOriginationFirm = ETIReadString(loBinaryReader, 7)    ' 7 bytes, Optional
                PartyIDBeneficiary = ETIReadString(loBinaryReader, 9)             ' 9 bytes, Optional
                ApplSeqIndicator = ETIReadUInt8(loBinaryReader)                   ' 1 bytes, Optional
                ProductComplex = ETIReadUInt8(loBinaryReader)                     ' 1 bytes, Optional
                Side = ETIReadUInt8(loBinaryReader)                               ' 1 bytes, Required
                OrdType = ETIReadUInt8(loBinaryReader)                            ' 1 bytes, Required
                PriceValidityCheckType = ETIReadUInt8(loBinaryReader)             ' 1 bytes, Optional
                ValueCheckTypeValue = ETIReadUInt8(loBinaryReader)                ' 1 bytes, Required
                OrderAttributeLiquidityProvision = ETIReadUInt8(loBinaryReader)   ' 1 bytes, Optional
                TimeInForce = ETIReadUInt8(loBinaryReader)                        ' 1 bytes, Required
                ExecInst = ETIReadUInt8(loBinaryReader)                           ' 1 bytes, Required
                TradingSessionSubID = ETIReadUInt8(loBinaryReader)                ' 1 bytes, Required
                TradingCapacity = ETIReadUInt8(loBinaryReader)                    ' 1 bytes, Required
                OrderOrigination = ETIReadUInt8(loBinaryReader)                   ' 1 bytes, Optional
                PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(loBinaryReader) ' 1 bytes, Optional
                ExecutingTraderQualifier = ETIReadUInt8(loBinaryReader)           ' 1 bytes, Optional
                Account = ETIReadString(loBinaryReader, 2)                        ' 2 bytes, Optional
                PartyIDPositionAccount = ETIReadString(loBinaryReader, 32)        ' 32 bytes, Optional
                PositionEffect = ETIReadChar(loBinaryReader)                      ' 1 bytes, Required
                OwnershipIndicator = ETIReadUInt8(loBinaryReader)                 ' 1 bytes, Optional
                PartyIDLocationID = ETIReadString(loBinaryReader, 2)              ' 2 bytes, Optional
                CustOrderHandlingInst = ETIReadString(loBinaryReader, 1)          ' 1 bytes, Optional
                ComplianceText = ETIReadString(loBinaryReader, 20)                ' 20 bytes, Optional
                FreeText1 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText2 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText3 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                PartyEndClientIdentification = ETIReadString(loBinaryReader, 20)  ' 20 bytes, Optional
                ETIReadPad(loBinaryReader, 1)

            ' Mirrors the version 140 write, the only layout that reads CrossMatchInstruction.
            Case Is = 140
                ReadRequestHeader (loBinaryReader)
                OrderID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Optional
                ClOrdID = ETIReadUInt64(loBinaryReader)                           ' 8 bytes, Required
                OrigClOrdID = ETIReadUInt64(loBinaryReader)                       ' 8 bytes, Required
                SecurityID = ETIReadInt64(loBinaryReader)                         ' 8 bytes, Optional
                Price = ETIReadPriceType(loBinaryReader)                          ' 8 bytes, Optional
                OrderQty = ETIReadQty(loBinaryReader)                             ' 4 bytes, Required
                StopPx = ETIReadPriceType(loBinaryReader)                         ' 8 bytes, Optional
                PartyIDClientID = ETIReadUInt64(loBinaryReader)                   ' 8 bytes, Optional
                PartyIDInvestmentDecisionMaker = ETIReadUInt64(loBinaryReader)    ' 8 bytes, Optional
                ExecutingTrader = ETIReadUInt64(loBinaryReader)                   ' 8 bytes, Optional
                ExpireDate = ETIReadLocalMktDate(loBinaryReader)                  ' 2 bytes, Optional
                MarketSegmentID = ETIReadInt32(loBinaryReader)                    ' 4 bytes, Optional
                MatchInstCrossID = ETIReadUInt32(loBinaryReader)                  ' 4 bytes, Required
                TargetPartyIDSessionID = ETIReadUInt32(loBinaryReader)            ' 4 bytes, Required
                ' This uses the same GetValueOrDefault unwrap as 121/130 and 131. If
                ' InitMessageData ran before this parse and the read gives no value, the field
                ' stays at 100.
                SelfMatchPreventionInstruction = ETIReadUInt8(loBinaryReader).GetValueOrDefault(SelfMatchPreventionInstruction) ' 1 bytes, Optional
                ' CrossMatchInstruction is a Byte?, so it takes the read result directly, Nothing
                ' included.
                CrossMatchInstruction = ETIReadUInt8(loBinaryReader)              ' 1 bytes, Optional
                ' With CrossMatchInstruction added, the party strings start at body offset 92
                ' here, against 91 in 121/130 and 90 in 120.
                PartyIDTakeUpTradingFirm = ETIReadString(loBinaryReader, 5)       ' 5 bytes, Optional
                PartyIDOrderOriginationFirm = ETIReadString(loBinaryReader, 7)    ' 7 bytes, Optional
                PartyIDBeneficiary = ETIReadString(loBinaryReader, 9)             ' 9 bytes, Optional
                ApplSeqIndicator = ETIReadUInt8(loBinaryReader)                   ' 1 bytes, Optional
                ProductComplex = ETIReadUInt8(loBinaryReader)                     ' 1 bytes, Optional
                Side = ETIReadUInt8(loBinaryReader)                               ' 1 bytes, Required
                OrdType = ETIReadUInt8(loBinaryReader)                            ' 1 bytes, Required
                PriceValidityCheckType = ETIReadUInt8(loBinaryReader)             ' 1 bytes, Optional
                ValueCheckTypeValue = ETIReadUInt8(loBinaryReader)                ' 1 bytes, Required
                OrderAttributeLiquidityProvision = ETIReadUInt8(loBinaryReader)   ' 1 bytes, Optional
                TimeInForce = ETIReadUInt8(loBinaryReader)                        ' 1 bytes, Required
                ExecInst = ETIReadUInt8(loBinaryReader)                           ' 1 bytes, Required
                TradingSessionSubID = ETIReadUInt8(loBinaryReader)                ' 1 bytes, Required
                TradingCapacity = ETIReadUInt8(loBinaryReader)                    ' 1 bytes, Required
                OrderOrigination = ETIReadUInt8(loBinaryReader)                   ' 1 bytes, Optional
                PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(loBinaryReader) ' 1 bytes, Optional
                ExecutingTraderQualifier = ETIReadUInt8(loBinaryReader)           ' 1 bytes, Optional
                Account = ETIReadString(loBinaryReader, 2)                        ' 2 bytes, Optional
                PartyIDPositionAccount = ETIReadString(loBinaryReader, 32)        ' 32 bytes, Optional
                PositionEffect = ETIReadChar(loBinaryReader)                      ' 1 bytes, Required
                OwnershipIndicator = ETIReadUInt8(loBinaryReader)                 ' 1 bytes, Optional
                PartyIDLocationID = ETIReadString(loBinaryReader, 2)              ' 2 bytes, Optional
                CustOrderHandlingInst = ETIReadString(loBinaryReader, 1)          ' 1 bytes, Optional
                ComplianceText = ETIReadString(loBinaryReader, 20)                ' 20 bytes, Optional
                FreeText1 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText2 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FreeText3 = ETIReadString(loBinaryReader, 12)                     ' 12 bytes, Optional
                FIXClOrdID = ETIReadString(loBinaryReader, 20)                    ' 20 bytes, Optional
                PartyEndClientIdentification = ETIReadString(loBinaryReader, 20)  ' 20 bytes, Optional
                ' Four filler bytes end the 266-byte body.
                ETIReadPad(loBinaryReader, 4)

        End Select

    End Sub
    

    ''' <summary>
    ''' Builds an XML trace of the message: one element named after MessageType, header attributes
    ''' from TraceRequestHeader, then one SaveAttribute call for each of the 49 fields.
    ''' MessageVersion is not consulted, so fields the current layout never sends, such as
    ''' RegulatoryText in version 140, are still passed to SaveAttribute. Whether a Nothing value
    ''' becomes an attribute is decided inside XMLUtil. The attribute order groups related fields
    ''' and follows no wire layout.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        ' A fresh XmlDocument is made on each call, so the returned string never includes output
        ' from an earlier call.
        Dim loXmlDoc As New Xml.XmlDocument
        ' CreateNode only makes a node owned by loXmlDoc; AppendChild then puts it into the
        ' document as its root element.
        Dim loXmlNode As Xml.XmlNode = loXmlDoc.CreateNode (Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        loXmlDoc.AppendChild (loXmlNode)

        ' Header attributes are added first, so they come before the body attributes on the
        ' element.
        TraceRequestHeader (loXmlNode)
        XMLUtil.SaveAttribute (loXmlNode, "OrderID", OrderID)
        XMLUtil.SaveAttribute (loXmlNode, "ClOrdID", ClOrdID)
        XMLUtil.SaveAttribute (loXmlNode, "OrigClOrdID", OrigClOrdID)
        ' SecurityID and SimpleSecurityID are both saved, although any one version's layout sends
        ' only one of them.
        XMLUtil.SaveAttribute (loXmlNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute (loXmlNode, "Price", Price)
        XMLUtil.SaveAttribute (loXmlNode, "StopPx", StopPx)
        XMLUtil.SaveAttribute (loXmlNode, "OrderQty", OrderQty)
        XMLUtil.SaveAttribute (loXmlNode, "ExpireDate", ExpireDate)
        XMLUtil.SaveAttribute (loXmlNode, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute (loXmlNode, "SimpleSecurityID", SimpleSecurityID)
        XMLUtil.SaveAttribute (loXmlNode, "MatchInstCrossID", MatchInstCrossID)
        XMLUtil.SaveAttribute (loXmlNode, "TargetPartyIDSessionID", TargetPartyIDSessionID)
        ' Saved for every version, not just the four whose layouts carry it. As a Byte it always
        ' has a number to hand over, which is 100 right after InitMessageData.
        XMLUtil.SaveAttribute (loXmlNode, "SelfMatchPreventionInstruction", SelfMatchPreventionInstruction)
        XMLUtil.SaveAttribute (loXmlNode, "CrossMatchInstruction", CrossMatchInstruction)
        ' RegulatoryID and ComplianceID are saved next to CrossMatchInstruction, although no
        ' single layout carries more than one of the three.
        XMLUtil.SaveAttribute (loXmlNode, "RegulatoryID", RegulatoryID)
        XMLUtil.SaveAttribute (loXmlNode, "ComplianceID", ComplianceID)
        XMLUtil.SaveAttribute (loXmlNode, "PartyIDClientID", PartyIDClientID)
        XMLUtil.SaveAttribute (loXmlNode, "PartyIDInvestmentDecisionMaker", PartyIDInvestmentDecisionMaker)
        XMLUtil.SaveAttribute (loXmlNode, "ExecutingTrader", ExecutingTrader)
        XMLUtil.SaveAttribute (loXmlNode, "PartyIDTakeUpTradingFirm", PartyIDTakeUpTradingFirm)
        XMLUtil.SaveAttribute (loXmlNode, "PartyIDOrderOriginationFirm", PartyIDOrderOriginationFirm)
        XMLUtil.SaveAttribute (loXmlNode, "PartyIDBeneficiary", PartyIDBeneficiary)
        XMLUtil.SaveAttribute (loXmlNode, "ApplSeqIndicator", ApplSeqIndicator)
        XMLUtil.SaveAttribute (loXmlNode, "ProductComplex", ProductComplex)
        XMLUtil.SaveAttribute (loXmlNode, "Side", Side)
        XMLUtil.SaveAttribute (loXmlNode, "OrdType", OrdType)
        XMLUtil.SaveAttribute (loXmlNode, "PriceValidityCheckType", PriceValidityCheckType)
        XMLUtil.SaveAttribute (loXmlNode, "ValueCheckTypeValue", ValueCheckTypeValue)
        XMLUtil.SaveAttribute (loXmlNode, "OrderAttributeLiquidityProvision", OrderAttributeLiquidityProvision)
        XMLUtil.SaveAttribute (loXmlNode, "TimeInForce", TimeInForce)
        XMLUtil.SaveAttribute (loXmlNode, "ExecInst", ExecInst)
        XMLUtil.SaveAttribute (loXmlNode, "TradingSessionSubID", TradingSessionSubID)
        XMLUtil.SaveAttribute (loXmlNode, "TradingCapacity", TradingCapacity)
        XMLUtil.SaveAttribute (loXmlNode, "OrderOrigination", OrderOrigination)
        XMLUtil.SaveAttribute (loXmlNode, "PartyIDInvestmentDecisionMakerQualifier", PartyIDInvestmentDecisionMakerQualifier)
        XMLUtil.SaveAttribute (loXmlNode, "ExecutingTraderQualifier", ExecutingTraderQualifier)
        XMLUtil.SaveAttribute (loXmlNode, "Account", Account)
        XMLUtil.SaveAttribute (loXmlNode, "PartyIDPositionAccount", PartyIDPositionAccount)
        ' PositionEffect is the only Char? passed to SaveAttribute; every other argument is a
        ' nullable number, a Byte or a String.
        XMLUtil.SaveAttribute (loXmlNode, "PositionEffect", PositionEffect)
        XMLUtil.SaveAttribute (loXmlNode, "OwnershipIndicator", OwnershipIndicator)
        XMLUtil.SaveAttribute (loXmlNode, "PartyIDLocationID", PartyIDLocationID)
        XMLUtil.SaveAttribute (loXmlNode, "CustOrderHandlingInst", CustOrderHandlingInst)
        ' RegulatoryText and ComplianceText are both saved. A parsed message fills only the one
        ' its version carries, and the other keeps whatever it held.
        XMLUtil.SaveAttribute (loXmlNode, "RegulatoryText", RegulatoryText)
        XMLUtil.SaveAttribute (loXmlNode, "ComplianceText", ComplianceText)
        XMLUtil.SaveAttribute (loXmlNode, "FreeText1", FreeText1)
        XMLUtil.SaveAttribute (loXmlNode, "FreeText2", FreeText2)
        XMLUtil.SaveAttribute (loXmlNode, "FreeText3", FreeText3)
        XMLUtil.SaveAttribute (loXmlNode, "FIXClOrdID", FIXClOrdID)
        XMLUtil.SaveAttribute (loXmlNode, "PartyEndClientIdentification", PartyEndClientIdentification)

        ' OuterXml is taken from the element alone, not from the document, so the returned string
        ' is just this element and its attributes, with no XML declaration.
        Return loXmlNode.OuterXml
    End Function

    ''' <summary>
    ''' Returns True for every version and field state; nothing in this class makes it conditional.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return True
        End Get
    End Property
End Class
