''' <summary>
''' Holds one extended order information message as public nullable fields plus four repeating-group
''' lists, and converts it to and from a binary layout chosen by MessageVersion, and to an XML
''' trace. BuildMessageBytes and ParseMessageBytes mirror each other step for step: for a given
''' version each one handles the RBC header first, then the fixed fields, then the groups in the
''' order LegOrds, Fills, LegExecs and OrderEvents. Any change to one branch must be made at the
''' same place in the other. The group counts travel inside the fixed block, taken from the list
''' sizes when writing and kept in locals when reading, before the group loops run. InitMessageData
''' sets up the empty state that both directions and the XML trace rely on, and BuildMessageXML
''' emits every field whatever the version.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETIExtendedOrderInformation
    Inherits MsgEurexETIBase

    ' Common fields for all versions
    Public OrderID As UInt64?
    ''' <summary>
    ''' Written straight after OrderID as an unsigned 64-bit value in every version, and read back
    ''' from the same place. Its position never moves across the layouts, so it is a fixed point of
    ''' reference when comparing the byte images of two versions.
    ''' </summary>
    Public ClOrdID As UInt64?
    ''' <summary>
    ''' Every version handles OrderID, ClOrdID and OrigClOrdID in this order. All three have the
    ''' same type, so swapping two of them in one branch and not in its counterpart would exchange
    ''' their values without any error.
    ''' </summary>
    Public OrigClOrdID As UInt64?

    ''' <summary>
    ''' Signed Int64, unlike the three UInt64 identifiers before it, and handled by the Int64
    ''' helpers. In every layout it comes directly after OrigClOrdID and before the three
    ''' timestamps.
    ''' </summary>
    Public SecurityID As Int64?
    ''' <summary>
    ''' Typed DateTime? and passed through the UTC timestamp helpers, exactly like the two TrdRegTS
    ''' fields that follow it in every layout.
    ''' </summary>
    Public ExecID As DateTime?
    Public TrdRegTSEntryTime As DateTime?
    Public TrdRegTSTimePriority As DateTime?
    ''' <summary>
    ''' Price keeps its place right after the three timestamps in every version. From version 70 on,
    ''' StopPx no longer follows it directly, because the four quantities are placed between them.
    ''' </summary>
    Public Price As Double?  ' Name conflicts with base class
    ''' <summary>
    ''' Versions 1 to 61 place StopPx right after Price and before MarketSegmentID. Versions 70 and
    ''' later place it after OrderQty, still immediately before MarketSegmentID.
    ''' </summary>
    Public StopPx As Double?
    ''' <summary>
    ''' Signed 32-bit value. Before version 70 it sits between StopPx and LeavesQty. From version 70
    ''' it follows StopPx and precedes ExpireDate, or MassOrderReportID in versions 120 and later.
    ''' </summary>
    Public MarketSegmentID As Int32?
    ''' <summary>
    ''' Only versions 120, 121, 130, 131 and 140 carry this field, right after MarketSegmentID. For
    ''' older versions ParseMessageBytes never assigns it, so it keeps its previous value, and
    ''' BuildMessageXML still emits it.
    ''' </summary>
    Public MassOrderReportID As UInt32?
    ''' <summary>
    ''' LeavesQty, CumQty, CxlQty and OrderQty are Double? values that always travel together in
    ''' this order through the quantity helpers. Across versions, only the position of this block
    ''' relative to StopPx changes.
    ''' </summary>
    Public LeavesQty As Double?
    Public CumQty As Double?
    Public CxlQty As Double?
    Public OrderQty As Double?
    ''' <summary>
    ''' Kept as a raw UInt32 rather than a date type and passed through the local market date
    ''' helpers. Any conversion to a calendar date is left to whoever reads the field.
    ''' </summary>
    Public ExpireDate As UInt32?
    ''' <summary>
    ''' Present from version 30 on, between ExpireDate and PartyIDExecutingUnit. Versions 1, 2 and
    ''' 25 neither write nor read it, so parsing one of those leaves the value unchanged.
    ''' </summary>
    Public MatchInstCrossID As UInt32?
    ''' <summary>
    ''' PartyIDExecutingUnit, PartyIDSessionID, PartyIDExecutingTrader and PartyIDEnteringTrader are
    ''' always handled consecutively in this order. They are directly followed by the 16-bit
    ''' LegExecs counter.
    ''' </summary>
    Public PartyIDExecutingUnit As UInt32?
    Public PartyIDSessionID As UInt32?
    Public PartyIDExecutingTrader As UInt32?
    Public PartyIDEnteringTrader As UInt32?
    ''' <summary>
    ''' In every version this comes right after the 16-bit LegExecs counter. That counter therefore
    ''' sits between PartyIDEnteringTrader and this field, rather than next to the 8-bit counters
    ''' further down.
    ''' </summary>
    Public ExecRestatementReason As UInt16?
    ''' <summary>
    ''' Byte? handled by the UInt8 helpers. In versions 121, 130, 131 and 140,
    ''' SelfMatchPreventionInstruction follows it directly; in every other version ProductComplex
    ''' follows it directly.
    ''' </summary>
    Public PartyIDEnteringFirm As Byte?
    ''' <summary>
    ''' A plain Byte, so it can never hold Nothing. InitMessageData gives it its starting value,
    ''' only versions 121, 130, 131 and 140 put it on the wire, and BuildMessageXML always includes
    ''' it.
    ''' </summary>
    Public SelfMatchPreventionInstruction As Byte  ' For logic only
    Public ProductComplex As Byte?
    ''' <summary>
    ''' OrdStatus and ExecType are Char? values handled by the char helpers one after the other, in
    ''' every version directly after ProductComplex.
    ''' </summary>
    Public OrdStatus As Char?
    Public ExecType As Char?
    ''' <summary>
    ''' Side, OrdType, TradingCapacity, TimeInForce, ExecInst, TradingSessionSubID and
    ''' ApplSeqIndicator are seven consecutive Byte? fields. Every version handles them in this same
    ''' order, ending just before the Account string.
    ''' </summary>
    Public Side As Byte?
    Public OrdType As Byte?
    Public TradingCapacity As Byte?
    Public TimeInForce As Byte?
    Public ExecInst As Byte?
    Public TradingSessionSubID As Byte?
    Public ApplSeqIndicator As Byte?
    ''' <summary>
    ''' Passed to the string helpers with a length argument of 2 in every version. From version 25
    ''' PartyIDPositionAccount follows it; in versions 1 and 2 PositionEffect follows it.
    ''' </summary>
    Public Account As String
    ''' <summary>
    ''' Char? that comes right after Account in versions 1 and 2, and right after
    ''' PartyIDPositionAccount from version 25 on.
    ''' </summary>
    Public PositionEffect As Char?
    Public PartyIDTakeUpTradingFirm As String
    ''' <summary>
    ''' Uses a length argument of 3 in version 1 and 7 in every later version. Writer and reader
    ''' must agree on this length for each version, or every later field shifts.
    ''' </summary>
    Public PartyIDOrderOriginationFirm As String
    Public PartyIDBeneficiary As String
    ''' <summary>
    ''' Only versions 1 and 2 carry this, with length 20, just before FreeText1. From version 25
    ''' that slot holds ComplianceText instead, so parsing a newer version never assigns
    ''' RegulatoryText.
    ''' </summary>
    Public RegulatoryText As String
    ''' <summary>
    ''' Present from version 25 on, with length 20, in the slot RegulatoryText used in versions 1
    ''' and 2. Both fields exist on the object, but no single version's layout uses both.
    ''' </summary>
    Public ComplianceText As String
    ''' <summary>
    ''' FreeText1 to FreeText3 each use a length argument of 12 and are always handled
    ''' consecutively. They are followed by FIXClOrdID where a version carries it, and otherwise
    ''' directly by the 8-bit group counters.
    ''' </summary>
    Public FreeText1 As String
    Public FreeText2 As String
    Public FreeText3 As String
    ''' <summary>
    ''' Handled in every version directly after the 8-bit group counters.
    ''' </summary>
    Public Triggered As Byte?
    ''' <summary>
    ''' Only versions 30 and later carry this byte, right after Triggered. Versions 1, 2 and 25
    ''' neither write nor read it.
    ''' </summary>
    Public Crossed As Byte?
    ''' <summary>
    ''' Leg order group. Its size is written as an 8-bit counter through Convert.ToByte, which
    ''' throws OverflowException above 255 entries. Its blocks are always the first group after the
    ''' fixed fields.
    ''' </summary>
    Public LegOrds As List(Of ETILegOrd)
    ''' <summary>
    ''' Fill group, also counted through Convert.ToByte. Its counter is written before the LegOrds
    ''' counter, but its blocks come after the leg order blocks. Each block ends with a pad count of
    ''' 3 before version 70 and 7 from version 70.
    ''' </summary>
    Public Fills As List(Of ETIFill)
    ''' <summary>
    ''' Leg execution group. It is the only group with a 16-bit count, written early, right after
    ''' PartyIDEnteringTrader, while its blocks come third. Convert.ToUInt16 throws
    ''' OverflowException above 65535 entries.
    ''' </summary>
    Public LegExecs As List(Of ETIInstrumentLegExec)
    ''' <summary>
    ''' Present from version 2 on, with length 2, between PartyIDBeneficiary and
    ''' CustOrderHandlingInst.
    ''' </summary>
    Public PartyIDLocationID As String
    ''' <summary>
    ''' Held as a String but written with a length argument of 1, from version 2 on, just before
    ''' RegulatoryText or ComplianceText.
    ''' </summary>
    Public CustOrderHandlingInst As String
    ''' <summary>
    ''' Present from version 25 on, directly after Account. Its length argument is 20 in versions 25
    ''' and 30 and 32 from version 40, which moves every later field by 12.
    ''' </summary>
    Public PartyIDPositionAccount As String
    ''' <summary>
    ''' Written with length 20 after FreeText3 in versions 60, 61, 70, 71, 80, 81, 90, 91, 100, 101,
    ''' 110, 111, 120, 121, 130 and 140. Version 131 and every version below 60 skip it.
    ''' </summary>
    Public FIXClOrdID As String
    ''' <summary>
    ''' Order event group, used only from version 100 on. Its 8-bit counter follows the LegOrds
    ''' counter, and its blocks are the last thing on the wire.
    ''' </summary>
    Public OrderEvents As List(Of ETIOrderEvent)

    ''' <summary>
    ''' Creates an empty message with the fixed message type and the Order category, and with no
    ''' version number or raw bytes.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETIExtendedOrderInformation, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Passes the fixed message type and category, along with the caller's version number and raw
    ''' bytes, to the base constructor.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.EurexETIExtendedOrderInformation, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Resets the base state first, then every field of this class. Scalars become Nothing, the
    ''' four lists become new empty lists, and SelfMatchPreventionInstruction gets its non-null
    ''' starting value.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' Init common message data for all versions
        MyBase.InitMessageData()
        ' Clearing every scalar matters because ParseMessageBytes assigns only the fields its
        ' version carries. Any field the wire does not supply keeps the value it last had, which
        ' is Nothing once this method has run.
        OrderID = Nothing
        ClOrdID = Nothing
        OrigClOrdID = Nothing
        SecurityID = Nothing
        ExecID = Nothing
        TrdRegTSEntryTime = Nothing
        TrdRegTSTimePriority = Nothing
        Price = Nothing
        StopPx = Nothing
        MarketSegmentID = Nothing
        MassOrderReportID = Nothing
        LeavesQty = Nothing
        CumQty = Nothing
        CxlQty = Nothing
        OrderQty = Nothing
        ExpireDate = Nothing
        MatchInstCrossID = Nothing
        PartyIDExecutingUnit = Nothing
        PartyIDSessionID = Nothing
        PartyIDExecutingTrader = Nothing
        PartyIDEnteringTrader = Nothing
        ExecRestatementReason = Nothing
        PartyIDEnteringFirm = Nothing
        SelfMatchPreventionInstruction = 100  ' Default according to spec is 100.
        ProductComplex = Nothing
        OrdStatus = Nothing
        ExecType = Nothing
        Side = Nothing
        OrdType = Nothing
        TradingCapacity = Nothing
        TimeInForce = Nothing
        ExecInst = Nothing
        TradingSessionSubID = Nothing
        ApplSeqIndicator = Nothing
        Account = Nothing
        PositionEffect = Nothing
        PartyIDTakeUpTradingFirm = Nothing
        PartyIDOrderOriginationFirm = Nothing
        PartyIDBeneficiary = Nothing
        RegulatoryText = Nothing
        ComplianceText = Nothing
        FreeText1 = Nothing
        FreeText2 = Nothing
        FreeText3 = Nothing
        Triggered = Nothing
        Crossed = Nothing
        ' Empty lists are created instead of Nothing because BuildMessageBytes reads .Count and
        ' loops over all four lists with no null check. BuildMessageXML loops over them in the
        ' same way.
        LegOrds = New List(Of ETILegOrd)
        Fills = New List(Of ETIFill)
        LegExecs = New List(Of ETIInstrumentLegExec)
        PartyIDLocationID = Nothing
        CustOrderHandlingInst = Nothing
        PartyIDPositionAccount = Nothing
        FIXClOrdID = Nothing
        OrderEvents = New List(Of ETIOrderEvent)
    End Sub

    ''' <summary>
    ''' Serialises the fields for the current MessageVersion into a fresh MemoryStream and returns
    ''' its bytes. Every branch writes the RBC header, the fixed fields with the group counters, and
    ''' then the group blocks. A version that matches no Case writes nothing, so the result is an
    ''' empty array rather than an exception.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' The stream grows as the helpers write. The final length depends only on the branch taken
        ' and on the four list sizes.
        Dim memStream As New IO.MemoryStream()
        ' UTF8 is the encoding this writer applies to any character or string data routed through
        ' it. Every ETI write helper below receives this same writer.
        Dim eciBinaryWriter As New IO.BinaryWriter(memStream, System.Text.Encoding.UTF8)

        ' Write according to message version
        Select Case MessageVersion
            ' Version 1 layout: StopPx follows Price, with no MatchInstCrossID,
            ' PartyIDPositionAccount, PartyIDLocationID, CustOrderHandlingInst, Crossed or order
            ' events, and RegulatoryText instead of ComplianceText. The string length arguments
            ' total 2+5+3+9+20+12+12+12 = 75.
            Case 1
                ' Write RBC Header
                WriteRBCHeaderME(eciBinaryWriter)

                ' Write fields in order specified
                ETIWriteUInt64(eciBinaryWriter, OrderID)
                ETIWriteUInt64(eciBinaryWriter, ClOrdID)
                ETIWriteUInt64(eciBinaryWriter, OrigClOrdID)
                ETIWriteInt64(eciBinaryWriter, SecurityID)
                ETIWriteUTCTimestamp(eciBinaryWriter, ExecID)
                ETIWriteUTCTimestamp(eciBinaryWriter, TrdRegTSEntryTime)
                ETIWriteUTCTimestamp(eciBinaryWriter, TrdRegTSTimePriority)
                ETIWritePriceType(eciBinaryWriter, Price)
                ETIWritePriceType(eciBinaryWriter, StopPx)
                ETIWriteInt32(eciBinaryWriter, MarketSegmentID)
                ETIWriteQty(eciBinaryWriter, LeavesQty)
                ETIWriteQty(eciBinaryWriter, CumQty)
                ETIWriteQty(eciBinaryWriter, CxlQty)
                ETIWriteQty(eciBinaryWriter, OrderQty)
                ' ExpireDate follows OrderQty directly here, as in every version before 70,
                ' because MatchInstCrossID does not exist yet in this layout.
                ETIWriteLocalMktDate(eciBinaryWriter, ExpireDate)
                ETIWriteUInt32(eciBinaryWriter, PartyIDExecutingUnit)
                ETIWriteUInt32(eciBinaryWriter, PartyIDSessionID)
                ETIWriteUInt32(eciBinaryWriter, PartyIDExecutingTrader)
                ETIWriteUInt32(eciBinaryWriter, PartyIDEnteringTrader)
                ' The leg execution count is written here, long before the leg execution blocks at
                ' the end. Both values come from the same LegExecs list in one call, so they
                ' always agree; with no entries the counter is 0 and the final loop writes
                ' nothing.
                ETIWriteCounter16(eciBinaryWriter, Convert.ToUInt16(LegExecs.Count))
                ETIWriteUInt16(eciBinaryWriter, ExecRestatementReason)
                ETIWriteUInt8(eciBinaryWriter, PartyIDEnteringFirm)
                ETIWriteUInt8(eciBinaryWriter, ProductComplex)
                ETIWriteChar(eciBinaryWriter, OrdStatus)
                ETIWriteChar(eciBinaryWriter, ExecType)
                ETIWriteUInt8(eciBinaryWriter, Side)
                ETIWriteUInt8(eciBinaryWriter, OrdType)
                ETIWriteUInt8(eciBinaryWriter, TradingCapacity)
                ETIWriteUInt8(eciBinaryWriter, TimeInForce)
                ETIWriteUInt8(eciBinaryWriter, ExecInst)
                ETIWriteUInt8(eciBinaryWriter, TradingSessionSubID)
                ETIWriteUInt8(eciBinaryWriter, ApplSeqIndicator)
                ETIWriteString(eciBinaryWriter, Account, 2)
                ETIWriteChar(eciBinaryWriter, PositionEffect)
                ETIWriteString(eciBinaryWriter, PartyIDTakeUpTradingFirm, 5)
                ' Length 3 in this version only; version 2 and every later version widen it to 7.
                ETIWriteString(eciBinaryWriter, PartyIDOrderOriginationFirm, 3)
                ETIWriteString(eciBinaryWriter, PartyIDBeneficiary, 9)
                ' RegulatoryText comes straight after PartyIDBeneficiary here; from version 2,
                ' PartyIDLocationID and CustOrderHandlingInst are inserted between them.
                ETIWriteString(eciBinaryWriter, RegulatoryText, 20)
                ETIWriteString(eciBinaryWriter, FreeText1, 12)
                ETIWriteString(eciBinaryWriter, FreeText2, 12)
                ETIWriteString(eciBinaryWriter, FreeText3, 12)
                ' The Fills count is written before the LegOrds count. For 2 fills and 1 leg order
                ' this writes 2 and then 1, yet the blocks below come out as one leg order block
                ' followed by two fill blocks.
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(Fills.Count))
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(LegOrds.Count))
                ' Version 1 has no Crossed byte, so the closing pad follows Triggered directly.
                ETIWriteUInt8(eciBinaryWriter, Triggered)
                ' A pad count of 2 closes the fixed part in version 1. ParseMessageBytes skips the
                ' same count, so its first leg order read starts where this writer's first leg
                ' order block begins.
                ETIWritePad(eciBinaryWriter, 2)

                ' Each leg order block is LegAccount with length 2, LegPositionEffect, and a pad
                ' count of 5. This block shape is identical in every version.
                For Each legOrder In LegOrds
                    ETIWriteString(eciBinaryWriter, legOrder.LegAccount, 2)
                    ETIWriteChar(eciBinaryWriter, legOrder.LegPositionEffect)
                    ETIWritePad(eciBinaryWriter, 5)
                Next

                ' Each fill block holds FillPx, FillQty, FillMatchID, FillExecID and
                ' FillLiquidityInd. Only the trailing pad count changes across versions: 3 here, 7
                ' from version 70.
                For Each fill In Fills
                    ETIWritePriceType(eciBinaryWriter, fill.FillPx)
                    ETIWriteQty(eciBinaryWriter, fill.FillQty)
                    ETIWriteUInt32(eciBinaryWriter, fill.FillMatchID)
                    ETIWriteInt32(eciBinaryWriter, fill.FillExecID)
                    ETIWriteUInt8(eciBinaryWriter, fill.FillLiquidityInd)
                    ETIWritePad(eciBinaryWriter, 3)
                Next

                ' Each leg execution block ends with NoFillsIndex and a pad count of 6 here. From
                ' version 70 the same fields are followed by a pad count of 2.
                For Each instrumentLegExec In LegExecs
                    ETIWriteInt64(eciBinaryWriter, instrumentLegExec.LegSecurityID)
                    ETIWritePriceType(eciBinaryWriter, instrumentLegExec.LegLastPx)
                    ETIWriteQty(eciBinaryWriter, instrumentLegExec.LegLastQty)
                    ETIWriteInt32(eciBinaryWriter, instrumentLegExec.LegExecID)
                    ETIWriteUInt8(eciBinaryWriter, instrumentLegExec.LegSide)
                    ETIWriteUInt8(eciBinaryWriter, instrumentLegExec.NoFillsIndex)
                    ETIWritePad(eciBinaryWriter, 6)
                Next

            ' Version 2 is version 1 with PartyIDOrderOriginationFirm widened to 7,
            ' PartyIDLocationID (2) and CustOrderHandlingInst (1) inserted after
            ' PartyIDBeneficiary, and a closing pad count of 3. The string lengths now total 82,
            ' which is 7 more than version 1.
            Case 2
                ' Write RBC Header
                WriteRBCHeaderME(eciBinaryWriter)

                ' Write fields in order specified
                ETIWriteUInt64(eciBinaryWriter, OrderID)
                ETIWriteUInt64(eciBinaryWriter, ClOrdID)
                ETIWriteUInt64(eciBinaryWriter, OrigClOrdID)
                ETIWriteInt64(eciBinaryWriter, SecurityID)
                ETIWriteUTCTimestamp(eciBinaryWriter, ExecID)
                ETIWriteUTCTimestamp(eciBinaryWriter, TrdRegTSEntryTime)
                ETIWriteUTCTimestamp(eciBinaryWriter, TrdRegTSTimePriority)
                ETIWritePriceType(eciBinaryWriter, Price)
                ETIWritePriceType(eciBinaryWriter, StopPx)
                ETIWriteInt32(eciBinaryWriter, MarketSegmentID)
                ETIWriteQty(eciBinaryWriter, LeavesQty)
                ETIWriteQty(eciBinaryWriter, CumQty)
                ETIWriteQty(eciBinaryWriter, CxlQty)
                ETIWriteQty(eciBinaryWriter, OrderQty)
                ETIWriteLocalMktDate(eciBinaryWriter, ExpireDate)
                ETIWriteUInt32(eciBinaryWriter, PartyIDExecutingUnit)
                ETIWriteUInt32(eciBinaryWriter, PartyIDSessionID)
                ETIWriteUInt32(eciBinaryWriter, PartyIDExecutingTrader)
                ETIWriteUInt32(eciBinaryWriter, PartyIDEnteringTrader)
                ETIWriteCounter16(eciBinaryWriter, Convert.ToUInt16(LegExecs.Count))
                ETIWriteUInt16(eciBinaryWriter, ExecRestatementReason)
                ETIWriteUInt8(eciBinaryWriter, PartyIDEnteringFirm)
                ETIWriteUInt8(eciBinaryWriter, ProductComplex)
                ETIWriteChar(eciBinaryWriter, OrdStatus)
                ETIWriteChar(eciBinaryWriter, ExecType)
                ETIWriteUInt8(eciBinaryWriter, Side)
                ETIWriteUInt8(eciBinaryWriter, OrdType)
                ETIWriteUInt8(eciBinaryWriter, TradingCapacity)
                ETIWriteUInt8(eciBinaryWriter, TimeInForce)
                ETIWriteUInt8(eciBinaryWriter, ExecInst)
                ETIWriteUInt8(eciBinaryWriter, TradingSessionSubID)
                ETIWriteUInt8(eciBinaryWriter, ApplSeqIndicator)
                ETIWriteString(eciBinaryWriter, Account, 2)
                ETIWriteChar(eciBinaryWriter, PositionEffect)
                ETIWriteString(eciBinaryWriter, PartyIDTakeUpTradingFirm, 5)
                ' Length 7 from this version on, against 3 in version 1.
                ETIWriteString(eciBinaryWriter, PartyIDOrderOriginationFirm, 7)
                ETIWriteString(eciBinaryWriter, PartyIDBeneficiary, 9)
                ' PartyIDLocationID and CustOrderHandlingInst first appear here, between
                ' PartyIDBeneficiary and RegulatoryText, and keep this relative position in every
                ' later version.
                ETIWriteString(eciBinaryWriter, PartyIDLocationID, 2)
                ETIWriteString(eciBinaryWriter, CustOrderHandlingInst, 1)
                ETIWriteString(eciBinaryWriter, RegulatoryText, 20)
                ETIWriteString(eciBinaryWriter, FreeText1, 12)
                ETIWriteString(eciBinaryWriter, FreeText2, 12)
                ETIWriteString(eciBinaryWriter, FreeText3, 12)
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(Fills.Count))
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(LegOrds.Count))
                ETIWriteUInt8(eciBinaryWriter, Triggered)
                ' A pad count of 3 here, against 2 in version 1. The version 2 parse branch skips
                ' 3 as well.
                ETIWritePad(eciBinaryWriter, 3)

                For Each legOrder In LegOrds
                    ETIWriteString(eciBinaryWriter, legOrder.LegAccount, 2)
                    ETIWriteChar(eciBinaryWriter, legOrder.LegPositionEffect)
                    ETIWritePad(eciBinaryWriter, 5)
                Next

                For Each fill In Fills
                    ETIWritePriceType(eciBinaryWriter, fill.FillPx)
                    ETIWriteQty(eciBinaryWriter, fill.FillQty)
                    ETIWriteUInt32(eciBinaryWriter, fill.FillMatchID)
                    ETIWriteInt32(eciBinaryWriter, fill.FillExecID)
                    ETIWriteUInt8(eciBinaryWriter, fill.FillLiquidityInd)
                    ETIWritePad(eciBinaryWriter, 3)
                Next

                For Each instrumentLegExec In LegExecs
                    ETIWriteInt64(eciBinaryWriter, instrumentLegExec.LegSecurityID)
                    ETIWritePriceType(eciBinaryWriter, instrumentLegExec.LegLastPx)
                    ETIWriteQty(eciBinaryWriter, instrumentLegExec.LegLastQty)
                    ETIWriteInt32(eciBinaryWriter, instrumentLegExec.LegExecID)
                    ETIWriteUInt8(eciBinaryWriter, instrumentLegExec.LegSide)
                    ETIWriteUInt8(eciBinaryWriter, instrumentLegExec.NoFillsIndex)
                    ETIWritePad(eciBinaryWriter, 6)
                Next

            ' Version 25 adds PartyIDPositionAccount with length 20 after Account, and puts
            ' ComplianceText in RegulatoryText's slot. The string lengths total 102 and the
            ' closing pad count becomes 7. There is still no MatchInstCrossID, Crossed or order
            ' event data.
            Case 25
                ' Write RBC Header
                WriteRBCHeaderME(eciBinaryWriter)

                ' Write fields in order specified
                ETIWriteUInt64(eciBinaryWriter, OrderID)
                ETIWriteUInt64(eciBinaryWriter, ClOrdID)
                ETIWriteUInt64(eciBinaryWriter, OrigClOrdID)
                ETIWriteInt64(eciBinaryWriter, SecurityID)
                ETIWriteUTCTimestamp(eciBinaryWriter, ExecID)
                ETIWriteUTCTimestamp(eciBinaryWriter, TrdRegTSEntryTime)
                ETIWriteUTCTimestamp(eciBinaryWriter, TrdRegTSTimePriority)
                ETIWritePriceType(eciBinaryWriter, Price)
                ETIWritePriceType(eciBinaryWriter, StopPx)
                ETIWriteInt32(eciBinaryWriter, MarketSegmentID)
                ETIWriteQty(eciBinaryWriter, LeavesQty)
                ETIWriteQty(eciBinaryWriter, CumQty)
                ETIWriteQty(eciBinaryWriter, CxlQty)
                ETIWriteQty(eciBinaryWriter, OrderQty)
                ETIWriteLocalMktDate(eciBinaryWriter, ExpireDate)
                ETIWriteUInt32(eciBinaryWriter, PartyIDExecutingUnit)
                ETIWriteUInt32(eciBinaryWriter, PartyIDSessionID)
                ETIWriteUInt32(eciBinaryWriter, PartyIDExecutingTrader)
                ETIWriteUInt32(eciBinaryWriter, PartyIDEnteringTrader)
                ETIWriteCounter16(eciBinaryWriter, Convert.ToUInt16(LegExecs.Count))
                ETIWriteUInt16(eciBinaryWriter, ExecRestatementReason)
                ETIWriteUInt8(eciBinaryWriter, PartyIDEnteringFirm)
                ETIWriteUInt8(eciBinaryWriter, ProductComplex)
                ETIWriteChar(eciBinaryWriter, OrdStatus)
                ETIWriteChar(eciBinaryWriter, ExecType)
                ETIWriteUInt8(eciBinaryWriter, Side)
                ETIWriteUInt8(eciBinaryWriter, OrdType)
                ETIWriteUInt8(eciBinaryWriter, TradingCapacity)
                ETIWriteUInt8(eciBinaryWriter, TimeInForce)
                ETIWriteUInt8(eciBinaryWriter, ExecInst)
                ETIWriteUInt8(eciBinaryWriter, TradingSessionSubID)
                ETIWriteUInt8(eciBinaryWriter, ApplSeqIndicator)
                ETIWriteString(eciBinaryWriter, Account, 2)
                ' Length 20 in versions 25 and 30; versions 40 and later use 32.
                ETIWriteString(eciBinaryWriter, PartyIDPositionAccount, 20)
                ETIWriteChar(eciBinaryWriter, PositionEffect)
                ETIWriteString(eciBinaryWriter, PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(eciBinaryWriter, PartyIDOrderOriginationFirm, 7)
                ETIWriteString(eciBinaryWriter, PartyIDBeneficiary, 9)
                ETIWriteString(eciBinaryWriter, PartyIDLocationID, 2)
                ETIWriteString(eciBinaryWriter, CustOrderHandlingInst, 1)
                ' ComplianceText uses length 20, as RegulatoryText did in versions 1 and 2, so
                ' only the field taken from the object changes; the byte positions stay the same.
                ETIWriteString(eciBinaryWriter, ComplianceText, 20)
                ETIWriteString(eciBinaryWriter, FreeText1, 12)
                ETIWriteString(eciBinaryWriter, FreeText2, 12)
                ETIWriteString(eciBinaryWriter, FreeText3, 12)
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(Fills.Count))
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(LegOrds.Count))
                ETIWriteUInt8(eciBinaryWriter, Triggered)
                ' A closing pad count of 7 in version 25, the largest before version 120.
                ETIWritePad(eciBinaryWriter, 7)

                ' Write repeating groups
                For Each legOrder In LegOrds
                    ETIWriteString(eciBinaryWriter, legOrder.LegAccount, 2)
                    ETIWriteChar(eciBinaryWriter, legOrder.LegPositionEffect)
                    ETIWritePad(eciBinaryWriter, 5)
                Next

                For Each fill In Fills
                    ETIWritePriceType(eciBinaryWriter, fill.FillPx)
                    ETIWriteQty(eciBinaryWriter, fill.FillQty)
                    ETIWriteUInt32(eciBinaryWriter, fill.FillMatchID)
                    ETIWriteInt32(eciBinaryWriter, fill.FillExecID)
                    ETIWriteUInt8(eciBinaryWriter, fill.FillLiquidityInd)
                    ETIWritePad(eciBinaryWriter, 3)
                Next

                For Each instrumentLegExec In LegExecs
                    ETIWriteInt64(eciBinaryWriter, instrumentLegExec.LegSecurityID)
                    ETIWritePriceType(eciBinaryWriter, instrumentLegExec.LegLastPx)
                    ETIWriteQty(eciBinaryWriter, instrumentLegExec.LegLastQty)
                    ETIWriteInt32(eciBinaryWriter, instrumentLegExec.LegExecID)
                    ETIWriteUInt8(eciBinaryWriter, instrumentLegExec.LegSide)
                    ETIWriteUInt8(eciBinaryWriter, instrumentLegExec.NoFillsIndex)
                    ETIWritePad(eciBinaryWriter, 6)
                Next

            ' Version 30 is version 25 plus MatchInstCrossID after ExpireDate and a Crossed byte
            ' after Triggered, with the closing pad count down from 7 to 2.
            Case 30
                ' Write RBC Header
                WriteRBCHeaderME(eciBinaryWriter)

                ' Write fields in order specified
                ETIWriteUInt64(eciBinaryWriter, OrderID)
                ETIWriteUInt64(eciBinaryWriter, ClOrdID)
                ETIWriteUInt64(eciBinaryWriter, OrigClOrdID)
                ETIWriteInt64(eciBinaryWriter, SecurityID)
                ETIWriteUTCTimestamp(eciBinaryWriter, ExecID)
                ETIWriteUTCTimestamp(eciBinaryWriter, TrdRegTSEntryTime)
                ETIWriteUTCTimestamp(eciBinaryWriter, TrdRegTSTimePriority)
                ETIWritePriceType(eciBinaryWriter, Price)
                ETIWritePriceType(eciBinaryWriter, StopPx)
                ETIWriteInt32(eciBinaryWriter, MarketSegmentID)
                ETIWriteQty(eciBinaryWriter, LeavesQty)
                ETIWriteQty(eciBinaryWriter, CumQty)
                ETIWriteQty(eciBinaryWriter, CxlQty)
                ETIWriteQty(eciBinaryWriter, OrderQty)
                ETIWriteLocalMktDate(eciBinaryWriter, ExpireDate)
                ' MatchInstCrossID first appears here, between ExpireDate and
                ' PartyIDExecutingUnit, and keeps this place in every later layout.
                ETIWriteUInt32(eciBinaryWriter, MatchInstCrossID)
                ETIWriteUInt32(eciBinaryWriter, PartyIDExecutingUnit)
                ETIWriteUInt32(eciBinaryWriter, PartyIDSessionID)
                ETIWriteUInt32(eciBinaryWriter, PartyIDExecutingTrader)
                ETIWriteUInt32(eciBinaryWriter, PartyIDEnteringTrader)
                ETIWriteCounter16(eciBinaryWriter, Convert.ToUInt16(LegExecs.Count))
                ETIWriteUInt16(eciBinaryWriter, ExecRestatementReason)
                ETIWriteUInt8(eciBinaryWriter, PartyIDEnteringFirm)
                ETIWriteUInt8(eciBinaryWriter, ProductComplex)
                ETIWriteChar(eciBinaryWriter, OrdStatus)
                ETIWriteChar(eciBinaryWriter, ExecType)
                ETIWriteUInt8(eciBinaryWriter, Side)
                ETIWriteUInt8(eciBinaryWriter, OrdType)
                ETIWriteUInt8(eciBinaryWriter, TradingCapacity)
                ETIWriteUInt8(eciBinaryWriter, TimeInForce)
                ETIWriteUInt8(eciBinaryWriter, ExecInst)
                ETIWriteUInt8(eciBinaryWriter, TradingSessionSubID)
                ETIWriteUInt8(eciBinaryWriter, ApplSeqIndicator)
                ETIWriteString(eciBinaryWriter, Account, 2)
                ETIWriteString(eciBinaryWriter, PartyIDPositionAccount, 20)
                ETIWriteChar(eciBinaryWriter, PositionEffect)
                ETIWriteString(eciBinaryWriter, PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(eciBinaryWriter, PartyIDOrderOriginationFirm, 7)
                ETIWriteString(eciBinaryWriter, PartyIDBeneficiary, 9)
                ETIWriteString(eciBinaryWriter, PartyIDLocationID, 2)
                ETIWriteString(eciBinaryWriter, CustOrderHandlingInst, 1)
                ETIWriteString(eciBinaryWriter, ComplianceText, 20)
                ETIWriteString(eciBinaryWriter, FreeText1, 12)
                ETIWriteString(eciBinaryWriter, FreeText2, 12)
                ETIWriteString(eciBinaryWriter, FreeText3, 12)
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(Fills.Count))
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(LegOrds.Count))
                ETIWriteUInt8(eciBinaryWriter, Triggered)
                ' Crossed follows Triggered from this version on.
                ETIWriteUInt8(eciBinaryWriter, Crossed)
                ' A pad count of 2 here, down from 7 in version 25, now that Crossed is present.
                ETIWritePad(eciBinaryWriter, 2)

                ' Write repeating groups
                For Each legOrder In LegOrds
                    ETIWriteString(eciBinaryWriter, legOrder.LegAccount, 2)
                    ETIWriteChar(eciBinaryWriter, legOrder.LegPositionEffect)
                    ETIWritePad(eciBinaryWriter, 5)
                Next

                For Each fill In Fills
                    ETIWritePriceType(eciBinaryWriter, fill.FillPx)
                    ETIWriteQty(eciBinaryWriter, fill.FillQty)
                    ETIWriteUInt32(eciBinaryWriter, fill.FillMatchID)
                    ETIWriteInt32(eciBinaryWriter, fill.FillExecID)
                    ETIWriteUInt8(eciBinaryWriter, fill.FillLiquidityInd)
                    ETIWritePad(eciBinaryWriter, 3)
                Next

                For Each instrumentLegExec In LegExecs
                    ETIWriteInt64(eciBinaryWriter, instrumentLegExec.LegSecurityID)
                    ETIWritePriceType(eciBinaryWriter, instrumentLegExec.LegLastPx)
                    ETIWriteQty(eciBinaryWriter, instrumentLegExec.LegLastQty)
                    ETIWriteInt32(eciBinaryWriter, instrumentLegExec.LegExecID)
                    ETIWriteUInt8(eciBinaryWriter, instrumentLegExec.LegSide)
                    ETIWriteUInt8(eciBinaryWriter, instrumentLegExec.NoFillsIndex)
                    ETIWritePad(eciBinaryWriter, 6)
                Next

            ' Versions 40 and 50 share one layout: version 30 with PartyIDPositionAccount widened
            ' to 32 and the closing pad count raised to 6. The string lengths total 114.
            Case 40, 50
                ' Write RBC Header
                WriteRBCHeaderME(eciBinaryWriter)

                ' Write fields in order specified
                ETIWriteUInt64(eciBinaryWriter, OrderID)
                ETIWriteUInt64(eciBinaryWriter, ClOrdID)
                ETIWriteUInt64(eciBinaryWriter, OrigClOrdID)
                ETIWriteInt64(eciBinaryWriter, SecurityID)
                ETIWriteUTCTimestamp(eciBinaryWriter, ExecID)
                ETIWriteUTCTimestamp(eciBinaryWriter, TrdRegTSEntryTime)
                ETIWriteUTCTimestamp(eciBinaryWriter, TrdRegTSTimePriority)
                ETIWritePriceType(eciBinaryWriter, Price)
                ETIWritePriceType(eciBinaryWriter, StopPx)
                ETIWriteInt32(eciBinaryWriter, MarketSegmentID)
                ETIWriteQty(eciBinaryWriter, LeavesQty)
                ETIWriteQty(eciBinaryWriter, CumQty)
                ETIWriteQty(eciBinaryWriter, CxlQty)
                ETIWriteQty(eciBinaryWriter, OrderQty)
                ETIWriteLocalMktDate(eciBinaryWriter, ExpireDate)
                ETIWriteUInt32(eciBinaryWriter, MatchInstCrossID)
                ETIWriteUInt32(eciBinaryWriter, PartyIDExecutingUnit)
                ETIWriteUInt32(eciBinaryWriter, PartyIDSessionID)
                ETIWriteUInt32(eciBinaryWriter, PartyIDExecutingTrader)
                ETIWriteUInt32(eciBinaryWriter, PartyIDEnteringTrader)
                ETIWriteCounter16(eciBinaryWriter, Convert.ToUInt16(LegExecs.Count))
                ETIWriteUInt16(eciBinaryWriter, ExecRestatementReason)
                ETIWriteUInt8(eciBinaryWriter, PartyIDEnteringFirm)
                ETIWriteUInt8(eciBinaryWriter, ProductComplex)
                ETIWriteChar(eciBinaryWriter, OrdStatus)
                ETIWriteChar(eciBinaryWriter, ExecType)
                ETIWriteUInt8(eciBinaryWriter, Side)
                ETIWriteUInt8(eciBinaryWriter, OrdType)
                ETIWriteUInt8(eciBinaryWriter, TradingCapacity)
                ETIWriteUInt8(eciBinaryWriter, TimeInForce)
                ETIWriteUInt8(eciBinaryWriter, ExecInst)
                ETIWriteUInt8(eciBinaryWriter, TradingSessionSubID)
                ETIWriteUInt8(eciBinaryWriter, ApplSeqIndicator)
                ETIWriteString(eciBinaryWriter, Account, 2)
                ' Length 32 from here on. Reading this field with 20 instead would put every later
                ' field 12 positions off.
                ETIWriteString(eciBinaryWriter, PartyIDPositionAccount, 32)
                ETIWriteChar(eciBinaryWriter, PositionEffect)
                ETIWriteString(eciBinaryWriter, PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(eciBinaryWriter, PartyIDOrderOriginationFirm, 7)
                ETIWriteString(eciBinaryWriter, PartyIDBeneficiary, 9)
                ETIWriteString(eciBinaryWriter, PartyIDLocationID, 2)
                ETIWriteString(eciBinaryWriter, CustOrderHandlingInst, 1)
                ETIWriteString(eciBinaryWriter, ComplianceText, 20)
                ETIWriteString(eciBinaryWriter, FreeText1, 12)
                ETIWriteString(eciBinaryWriter, FreeText2, 12)
                ETIWriteString(eciBinaryWriter, FreeText3, 12)
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(Fills.Count))
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(LegOrds.Count))
                ETIWriteUInt8(eciBinaryWriter, Triggered)
                ETIWriteUInt8(eciBinaryWriter, Crossed)
                ' A pad count of 6 for versions 40 and 50; the matching parse branch skips 6.
                ETIWritePad(eciBinaryWriter, 6)

                ' Write repeating groups
                For Each legOrder In LegOrds
                    ETIWriteString(eciBinaryWriter, legOrder.LegAccount, 2)
                    ETIWriteChar(eciBinaryWriter, legOrder.LegPositionEffect)
                    ETIWritePad(eciBinaryWriter, 5)
                Next

                For Each fill In Fills
                    ETIWritePriceType(eciBinaryWriter, fill.FillPx)
                    ETIWriteQty(eciBinaryWriter, fill.FillQty)
                    ETIWriteUInt32(eciBinaryWriter, fill.FillMatchID)
                    ETIWriteInt32(eciBinaryWriter, fill.FillExecID)
                    ETIWriteUInt8(eciBinaryWriter, fill.FillLiquidityInd)
                    ETIWritePad(eciBinaryWriter, 3)
                Next

                For Each instrumentLegExec In LegExecs
                    ETIWriteInt64(eciBinaryWriter, instrumentLegExec.LegSecurityID)
                    ETIWritePriceType(eciBinaryWriter, instrumentLegExec.LegLastPx)
                    ETIWriteQty(eciBinaryWriter, instrumentLegExec.LegLastQty)
                    ETIWriteInt32(eciBinaryWriter, instrumentLegExec.LegExecID)
                    ETIWriteUInt8(eciBinaryWriter, instrumentLegExec.LegSide)
                    ETIWriteUInt8(eciBinaryWriter, instrumentLegExec.NoFillsIndex)
                    ETIWritePad(eciBinaryWriter, 6)
                Next

            ' Versions 60 and 61 add FIXClOrdID with length 20 after FreeText3, which raises the
            ' string total to 134, and set the closing pad count back to 2. Everything else
            ' matches versions 40 and 50.
            Case 60, 61
                ' Write RBC Header
                WriteRBCHeaderME(eciBinaryWriter)

                ' Write fields in order specified
                ETIWriteUInt64(eciBinaryWriter, OrderID)
                ETIWriteUInt64(eciBinaryWriter, ClOrdID)
                ETIWriteUInt64(eciBinaryWriter, OrigClOrdID)
                ETIWriteInt64(eciBinaryWriter, SecurityID)
                ETIWriteUTCTimestamp(eciBinaryWriter, ExecID)
                ETIWriteUTCTimestamp(eciBinaryWriter, TrdRegTSEntryTime)
                ETIWriteUTCTimestamp(eciBinaryWriter, TrdRegTSTimePriority)
                ETIWritePriceType(eciBinaryWriter, Price)
                ETIWritePriceType(eciBinaryWriter, StopPx)
                ETIWriteInt32(eciBinaryWriter, MarketSegmentID)
                ETIWriteQty(eciBinaryWriter, LeavesQty)
                ETIWriteQty(eciBinaryWriter, CumQty)
                ETIWriteQty(eciBinaryWriter, CxlQty)
                ETIWriteQty(eciBinaryWriter, OrderQty)
                ETIWriteLocalMktDate(eciBinaryWriter, ExpireDate)
                ETIWriteUInt32(eciBinaryWriter, MatchInstCrossID)
                ETIWriteUInt32(eciBinaryWriter, PartyIDExecutingUnit)
                ETIWriteUInt32(eciBinaryWriter, PartyIDSessionID)
                ETIWriteUInt32(eciBinaryWriter, PartyIDExecutingTrader)
                ETIWriteUInt32(eciBinaryWriter, PartyIDEnteringTrader)
                ETIWriteCounter16(eciBinaryWriter, Convert.ToUInt16(LegExecs.Count))
                ETIWriteUInt16(eciBinaryWriter, ExecRestatementReason)
                ETIWriteUInt8(eciBinaryWriter, PartyIDEnteringFirm)
                ETIWriteUInt8(eciBinaryWriter, ProductComplex)
                ETIWriteChar(eciBinaryWriter, OrdStatus)
                ETIWriteChar(eciBinaryWriter, ExecType)
                ETIWriteUInt8(eciBinaryWriter, Side)
                ETIWriteUInt8(eciBinaryWriter, OrdType)
                ETIWriteUInt8(eciBinaryWriter, TradingCapacity)
                ETIWriteUInt8(eciBinaryWriter, TimeInForce)
                ETIWriteUInt8(eciBinaryWriter, ExecInst)
                ETIWriteUInt8(eciBinaryWriter, TradingSessionSubID)
                ETIWriteUInt8(eciBinaryWriter, ApplSeqIndicator)
                ETIWriteString(eciBinaryWriter, Account, 2)
                ETIWriteString(eciBinaryWriter, PartyIDPositionAccount, 32)
                ETIWriteChar(eciBinaryWriter, PositionEffect)
                ETIWriteString(eciBinaryWriter, PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(eciBinaryWriter, PartyIDOrderOriginationFirm, 7)
                ETIWriteString(eciBinaryWriter, PartyIDBeneficiary, 9)
                ETIWriteString(eciBinaryWriter, PartyIDLocationID, 2)
                ETIWriteString(eciBinaryWriter, CustOrderHandlingInst, 1)
                ETIWriteString(eciBinaryWriter, ComplianceText, 20)
                ETIWriteString(eciBinaryWriter, FreeText1, 12)
                ETIWriteString(eciBinaryWriter, FreeText2, 12)
                ETIWriteString(eciBinaryWriter, FreeText3, 12)
                ' FIXClOrdID is a String with its own slot, separate from the numeric ClOrdID
                ' written near the start of the message.
                ETIWriteString(eciBinaryWriter, FIXClOrdID, 20)
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(Fills.Count))
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(LegOrds.Count))
                ETIWriteUInt8(eciBinaryWriter, Triggered)
                ETIWriteUInt8(eciBinaryWriter, Crossed)
                ' A pad count of 2 for versions 60 and 61.
                ETIWritePad(eciBinaryWriter, 2)

                ' Write repeating groups
                For Each legOrder In LegOrds
                    ETIWriteString(eciBinaryWriter, legOrder.LegAccount, 2)
                    ETIWriteChar(eciBinaryWriter, legOrder.LegPositionEffect)
                    ETIWritePad(eciBinaryWriter, 5)
                Next

                For Each fill In Fills
                    ETIWritePriceType(eciBinaryWriter, fill.FillPx)
                    ETIWriteQty(eciBinaryWriter, fill.FillQty)
                    ETIWriteUInt32(eciBinaryWriter, fill.FillMatchID)
                    ETIWriteInt32(eciBinaryWriter, fill.FillExecID)
                    ETIWriteUInt8(eciBinaryWriter, fill.FillLiquidityInd)
                    ETIWritePad(eciBinaryWriter, 3)
                Next

                For Each instrumentLegExec In LegExecs
                    ETIWriteInt64(eciBinaryWriter, instrumentLegExec.LegSecurityID)
                    ETIWritePriceType(eciBinaryWriter, instrumentLegExec.LegLastPx)
                    ETIWriteQty(eciBinaryWriter, instrumentLegExec.LegLastQty)
                    ETIWriteInt32(eciBinaryWriter, instrumentLegExec.LegExecID)
                    ETIWriteUInt8(eciBinaryWriter, instrumentLegExec.LegSide)
                    ETIWriteUInt8(eciBinaryWriter, instrumentLegExec.NoFillsIndex)
                    ETIWritePad(eciBinaryWriter, 6)
                Next

            ' Versions 70, 71, 80, 81, 90 and 91 keep the version 60 fields but reorder the price
            ' block: Price, the four quantities, StopPx, MarketSegmentID, then ExpireDate. Fill
            ' blocks now end with a pad count of 7, and leg execution blocks with a pad count of
            ' 2.
            Case 70, 71, 80, 81, 90, 91
                ' Write RBC Header
                WriteRBCHeaderME(eciBinaryWriter)

                ' Write fields in order specified
                ETIWriteUInt64(eciBinaryWriter, OrderID)
                ETIWriteUInt64(eciBinaryWriter, ClOrdID)
                ETIWriteUInt64(eciBinaryWriter, OrigClOrdID)
                ETIWriteInt64(eciBinaryWriter, SecurityID)
                ETIWriteUTCTimestamp(eciBinaryWriter, ExecID)
                ETIWriteUTCTimestamp(eciBinaryWriter, TrdRegTSEntryTime)
                ETIWriteUTCTimestamp(eciBinaryWriter, TrdRegTSTimePriority)
                ETIWritePriceType(eciBinaryWriter, Price)
                ' From this layout on, LeavesQty follows Price directly instead of coming after
                ' MarketSegmentID.
                ETIWriteQty(eciBinaryWriter, LeavesQty)
                ETIWriteQty(eciBinaryWriter, CumQty)
                ETIWriteQty(eciBinaryWriter, CxlQty)
                ETIWriteQty(eciBinaryWriter, OrderQty)
                ' StopPx now comes after OrderQty, and MarketSegmentID follows it.
                ETIWritePriceType(eciBinaryWriter, StopPx)
                ETIWriteInt32(eciBinaryWriter, MarketSegmentID)
                ' ExpireDate follows MarketSegmentID directly in versions 70 to 111. In version
                ' 120 and later, MassOrderReportID comes between them.
                ETIWriteLocalMktDate(eciBinaryWriter, ExpireDate)
                ETIWriteUInt32(eciBinaryWriter, MatchInstCrossID)
                ETIWriteUInt32(eciBinaryWriter, PartyIDExecutingUnit)
                ETIWriteUInt32(eciBinaryWriter, PartyIDSessionID)
                ETIWriteUInt32(eciBinaryWriter, PartyIDExecutingTrader)
                ETIWriteUInt32(eciBinaryWriter, PartyIDEnteringTrader)
                ETIWriteCounter16(eciBinaryWriter, Convert.ToUInt16(LegExecs.Count))
                ETIWriteUInt16(eciBinaryWriter, ExecRestatementReason)
                ETIWriteUInt8(eciBinaryWriter, PartyIDEnteringFirm)
                ETIWriteUInt8(eciBinaryWriter, ProductComplex)
                ETIWriteChar(eciBinaryWriter, OrdStatus)
                ETIWriteChar(eciBinaryWriter, ExecType)
                ETIWriteUInt8(eciBinaryWriter, Side)
                ETIWriteUInt8(eciBinaryWriter, OrdType)
                ETIWriteUInt8(eciBinaryWriter, TradingCapacity)
                ETIWriteUInt8(eciBinaryWriter, TimeInForce)
                ETIWriteUInt8(eciBinaryWriter, ExecInst)
                ETIWriteUInt8(eciBinaryWriter, TradingSessionSubID)
                ETIWriteUInt8(eciBinaryWriter, ApplSeqIndicator)
                ETIWriteString(eciBinaryWriter, Account, 2)
                ETIWriteString(eciBinaryWriter, PartyIDPositionAccount, 32)
                ETIWriteChar(eciBinaryWriter, PositionEffect)
                ETIWriteString(eciBinaryWriter, PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(eciBinaryWriter, PartyIDOrderOriginationFirm, 7)
                ETIWriteString(eciBinaryWriter, PartyIDBeneficiary, 9)
                ETIWriteString(eciBinaryWriter, PartyIDLocationID, 2)
                ETIWriteString(eciBinaryWriter, CustOrderHandlingInst, 1)
                ETIWriteString(eciBinaryWriter, ComplianceText, 20)
                ETIWriteString(eciBinaryWriter, FreeText1, 12)
                ETIWriteString(eciBinaryWriter, FreeText2, 12)
                ETIWriteString(eciBinaryWriter, FreeText3, 12)
                ETIWriteString(eciBinaryWriter, FIXClOrdID, 20)
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(Fills.Count))
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(LegOrds.Count))
                ETIWriteUInt8(eciBinaryWriter, Triggered)
                ETIWriteUInt8(eciBinaryWriter, Crossed)
                ' A pad count of 2 closes the fixed part, the same as in versions 60 and 61.
                ETIWritePad(eciBinaryWriter, 2)

                ' Write repeating groups
                For Each legOrder In LegOrds
                    ETIWriteString(eciBinaryWriter, legOrder.LegAccount, 2)
                    ETIWriteChar(eciBinaryWriter, legOrder.LegPositionEffect)
                    ETIWritePad(eciBinaryWriter, 5)
                Next

                For Each fill In Fills
                    ETIWritePriceType(eciBinaryWriter, fill.FillPx)
                    ETIWriteQty(eciBinaryWriter, fill.FillQty)
                    ETIWriteUInt32(eciBinaryWriter, fill.FillMatchID)
                    ETIWriteInt32(eciBinaryWriter, fill.FillExecID)
                    ETIWriteUInt8(eciBinaryWriter, fill.FillLiquidityInd)
                    ' A pad count of 7 instead of 3 after each fill block from this layout on.
                    ETIWritePad(eciBinaryWriter, 7)
                Next

                For Each instrumentLegExec In LegExecs
                    ETIWriteInt64(eciBinaryWriter, instrumentLegExec.LegSecurityID)
                    ETIWritePriceType(eciBinaryWriter, instrumentLegExec.LegLastPx)
                    ETIWriteQty(eciBinaryWriter, instrumentLegExec.LegLastQty)
                    ETIWriteInt32(eciBinaryWriter, instrumentLegExec.LegExecID)
                    ETIWriteUInt8(eciBinaryWriter, instrumentLegExec.LegSide)
                    ETIWriteUInt8(eciBinaryWriter, instrumentLegExec.NoFillsIndex)
                    ' A pad count of 2 instead of 6 after each leg execution block from this
                    ' layout on.
                    ETIWritePad(eciBinaryWriter, 2)
                Next

            ' Versions 100, 101, 110 and 111 equal versions 70 to 91 plus the OrderEvents group: a
            ' third 8-bit counter after the LegOrds counter, a closing pad count of 1, and event
            ' blocks after the leg execution blocks.
            Case 100, 101, 110, 111
                ' Write RBC Header
                WriteRBCHeaderME(eciBinaryWriter)

                ' Write fields in order specified
                ETIWriteUInt64(eciBinaryWriter, OrderID)
                ETIWriteUInt64(eciBinaryWriter, ClOrdID)
                ETIWriteUInt64(eciBinaryWriter, OrigClOrdID)
                ETIWriteInt64(eciBinaryWriter, SecurityID)
                ETIWriteUTCTimestamp(eciBinaryWriter, ExecID)
                ETIWriteUTCTimestamp(eciBinaryWriter, TrdRegTSEntryTime)
                ETIWriteUTCTimestamp(eciBinaryWriter, TrdRegTSTimePriority)
                ETIWritePriceType(eciBinaryWriter, Price)
                ETIWriteQty(eciBinaryWriter, LeavesQty)
                ETIWriteQty(eciBinaryWriter, CumQty)
                ETIWriteQty(eciBinaryWriter, CxlQty)
                ETIWriteQty(eciBinaryWriter, OrderQty)
                ETIWritePriceType(eciBinaryWriter, StopPx)
                ETIWriteInt32(eciBinaryWriter, MarketSegmentID)
                ETIWriteLocalMktDate(eciBinaryWriter, ExpireDate)
                ETIWriteUInt32(eciBinaryWriter, MatchInstCrossID)
                ETIWriteUInt32(eciBinaryWriter, PartyIDExecutingUnit)
                ETIWriteUInt32(eciBinaryWriter, PartyIDSessionID)
                ETIWriteUInt32(eciBinaryWriter, PartyIDExecutingTrader)
                ETIWriteUInt32(eciBinaryWriter, PartyIDEnteringTrader)
                ETIWriteCounter16(eciBinaryWriter, Convert.ToUInt16(LegExecs.Count))
                ETIWriteUInt16(eciBinaryWriter, ExecRestatementReason)
                ETIWriteUInt8(eciBinaryWriter, PartyIDEnteringFirm)
                ETIWriteUInt8(eciBinaryWriter, ProductComplex)
                ETIWriteChar(eciBinaryWriter, OrdStatus)
                ETIWriteChar(eciBinaryWriter, ExecType)
                ETIWriteUInt8(eciBinaryWriter, Side)
                ETIWriteUInt8(eciBinaryWriter, OrdType)
                ETIWriteUInt8(eciBinaryWriter, TradingCapacity)
                ETIWriteUInt8(eciBinaryWriter, TimeInForce)
                ETIWriteUInt8(eciBinaryWriter, ExecInst)
                ETIWriteUInt8(eciBinaryWriter, TradingSessionSubID)
                ETIWriteUInt8(eciBinaryWriter, ApplSeqIndicator)
                ETIWriteString(eciBinaryWriter, Account, 2)
                ETIWriteString(eciBinaryWriter, PartyIDPositionAccount, 32)
                ETIWriteChar(eciBinaryWriter, PositionEffect)
                ETIWriteString(eciBinaryWriter, PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(eciBinaryWriter, PartyIDOrderOriginationFirm, 7)
                ETIWriteString(eciBinaryWriter, PartyIDBeneficiary, 9)
                ETIWriteString(eciBinaryWriter, PartyIDLocationID, 2)
                ETIWriteString(eciBinaryWriter, CustOrderHandlingInst, 1)
                ETIWriteString(eciBinaryWriter, ComplianceText, 20)
                ETIWriteString(eciBinaryWriter, FreeText1, 12)
                ETIWriteString(eciBinaryWriter, FreeText2, 12)
                ETIWriteString(eciBinaryWriter, FreeText3, 12)
                ETIWriteString(eciBinaryWriter, FIXClOrdID, 20)
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(Fills.Count))
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(LegOrds.Count))
                ' The OrderEvents count also goes through Convert.ToByte, so more than 255 events
                ' throws OverflowException at this point, and the method returns no bytes.
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(OrderEvents.Count))
                ETIWriteUInt8(eciBinaryWriter, Triggered)
                ETIWriteUInt8(eciBinaryWriter, Crossed)
                ' A pad count of 1 here, against 2 in versions 70 to 91, which have no OrderEvents
                ' counter.
                ETIWritePad(eciBinaryWriter, 1)

                ' Write repeating groups
                For Each legOrder In LegOrds
                    ETIWriteString(eciBinaryWriter, legOrder.LegAccount, 2)
                    ETIWriteChar(eciBinaryWriter, legOrder.LegPositionEffect)
                    ETIWritePad(eciBinaryWriter, 5)
                Next

                For Each fill In Fills
                    ETIWritePriceType(eciBinaryWriter, fill.FillPx)
                    ETIWriteQty(eciBinaryWriter, fill.FillQty)
                    ETIWriteUInt32(eciBinaryWriter, fill.FillMatchID)
                    ETIWriteInt32(eciBinaryWriter, fill.FillExecID)
                    ETIWriteUInt8(eciBinaryWriter, fill.FillLiquidityInd)
                    ETIWritePad(eciBinaryWriter, 7)
                Next

                For Each instrumentLegExec In LegExecs
                    ETIWriteInt64(eciBinaryWriter, instrumentLegExec.LegSecurityID)
                    ETIWritePriceType(eciBinaryWriter, instrumentLegExec.LegLastPx)
                    ETIWriteQty(eciBinaryWriter, instrumentLegExec.LegLastQty)
                    ETIWriteInt32(eciBinaryWriter, instrumentLegExec.LegExecID)
                    ETIWriteUInt8(eciBinaryWriter, instrumentLegExec.LegSide)
                    ETIWriteUInt8(eciBinaryWriter, instrumentLegExec.NoFillsIndex)
                    ETIWritePad(eciBinaryWriter, 2)
                Next

                ' Order event blocks come after every other group. Each holds OrderEventPx,
                ' OrderEventQty, OrderEventMatchID and OrderEventReason, followed by a pad count
                ' of 3.
                For Each orderEvent In OrderEvents
                    ETIWritePriceType(eciBinaryWriter, orderEvent.OrderEventPx)
                    ETIWriteQty(eciBinaryWriter, orderEvent.OrderEventQty)
                    ETIWriteUInt32(eciBinaryWriter, orderEvent.OrderEventMatchID)
                    ETIWriteUInt8(eciBinaryWriter, orderEvent.OrderEventReason)
                    ETIWritePad(eciBinaryWriter, 3)
                Next

            ' Version 120 inserts MassOrderReportID after MarketSegmentID and raises the closing
            ' pad count to 5. All other fields and all group blocks match versions 100 to 111.
            Case 120
                ' Write RBC Header
                WriteRBCHeaderME(eciBinaryWriter)

                ' Write fields in order specified
                ETIWriteUInt64(eciBinaryWriter, OrderID)
                ETIWriteUInt64(eciBinaryWriter, ClOrdID)
                ETIWriteUInt64(eciBinaryWriter, OrigClOrdID)
                ETIWriteInt64(eciBinaryWriter, SecurityID)
                ETIWriteUTCTimestamp(eciBinaryWriter, ExecID)
                ETIWriteUTCTimestamp(eciBinaryWriter, TrdRegTSEntryTime)
                ETIWriteUTCTimestamp(eciBinaryWriter, TrdRegTSTimePriority)
                ETIWritePriceType(eciBinaryWriter, Price)
                ETIWriteQty(eciBinaryWriter, LeavesQty)
                ETIWriteQty(eciBinaryWriter, CumQty)
                ETIWriteQty(eciBinaryWriter, CxlQty)
                ETIWriteQty(eciBinaryWriter, OrderQty)
                ETIWritePriceType(eciBinaryWriter, StopPx)
                ETIWriteInt32(eciBinaryWriter, MarketSegmentID)
                ' MassOrderReportID first goes on the wire here, between MarketSegmentID and
                ' ExpireDate.
                ETIWriteUInt32(eciBinaryWriter, MassOrderReportID)
                ETIWriteLocalMktDate(eciBinaryWriter, ExpireDate)
                ETIWriteUInt32(eciBinaryWriter, MatchInstCrossID)
                ETIWriteUInt32(eciBinaryWriter, PartyIDExecutingUnit)
                ETIWriteUInt32(eciBinaryWriter, PartyIDSessionID)
                ETIWriteUInt32(eciBinaryWriter, PartyIDExecutingTrader)
                ETIWriteUInt32(eciBinaryWriter, PartyIDEnteringTrader)
                ETIWriteCounter16(eciBinaryWriter, Convert.ToUInt16(LegExecs.Count))
                ETIWriteUInt16(eciBinaryWriter, ExecRestatementReason)
                ETIWriteUInt8(eciBinaryWriter, PartyIDEnteringFirm)
                ETIWriteUInt8(eciBinaryWriter, ProductComplex)
                ETIWriteChar(eciBinaryWriter, OrdStatus)
                ETIWriteChar(eciBinaryWriter, ExecType)
                ETIWriteUInt8(eciBinaryWriter, Side)
                ETIWriteUInt8(eciBinaryWriter, OrdType)
                ETIWriteUInt8(eciBinaryWriter, TradingCapacity)
                ETIWriteUInt8(eciBinaryWriter, TimeInForce)
                ETIWriteUInt8(eciBinaryWriter, ExecInst)
                ETIWriteUInt8(eciBinaryWriter, TradingSessionSubID)
                ETIWriteUInt8(eciBinaryWriter, ApplSeqIndicator)
                ETIWriteString(eciBinaryWriter, Account, 2)
                ETIWriteString(eciBinaryWriter, PartyIDPositionAccount, 32)
                ETIWriteChar(eciBinaryWriter, PositionEffect)
                ETIWriteString(eciBinaryWriter, PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(eciBinaryWriter, PartyIDOrderOriginationFirm, 7)
                ETIWriteString(eciBinaryWriter, PartyIDBeneficiary, 9)
                ETIWriteString(eciBinaryWriter, PartyIDLocationID, 2)
                ETIWriteString(eciBinaryWriter, CustOrderHandlingInst, 1)
                ETIWriteString(eciBinaryWriter, ComplianceText, 20)
                ETIWriteString(eciBinaryWriter, FreeText1, 12)
                ETIWriteString(eciBinaryWriter, FreeText2, 12)
                ETIWriteString(eciBinaryWriter, FreeText3, 12)
                ETIWriteString(eciBinaryWriter, FIXClOrdID, 20)
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(Fills.Count))
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(LegOrds.Count))
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(OrderEvents.Count))
                ETIWriteUInt8(eciBinaryWriter, Triggered)
                ETIWriteUInt8(eciBinaryWriter, Crossed)
                ' A pad count of 5 for version 120.
                ETIWritePad(eciBinaryWriter, 5)

                ' Write repeating groups
                For Each legOrder In LegOrds
                    ETIWriteString(eciBinaryWriter, legOrder.LegAccount, 2)
                    ETIWriteChar(eciBinaryWriter, legOrder.LegPositionEffect)
                    ETIWritePad(eciBinaryWriter, 5)
                Next

                For Each fill In Fills
                    ETIWritePriceType(eciBinaryWriter, fill.FillPx)
                    ETIWriteQty(eciBinaryWriter, fill.FillQty)
                    ETIWriteUInt32(eciBinaryWriter, fill.FillMatchID)
                    ETIWriteInt32(eciBinaryWriter, fill.FillExecID)
                    ETIWriteUInt8(eciBinaryWriter, fill.FillLiquidityInd)
                    ETIWritePad(eciBinaryWriter, 7)
                Next

                For Each instrumentLegExec In LegExecs
                    ETIWriteInt64(eciBinaryWriter, instrumentLegExec.LegSecurityID)
                    ETIWritePriceType(eciBinaryWriter, instrumentLegExec.LegLastPx)
                    ETIWriteQty(eciBinaryWriter, instrumentLegExec.LegLastQty)
                    ETIWriteInt32(eciBinaryWriter, instrumentLegExec.LegExecID)
                    ETIWriteUInt8(eciBinaryWriter, instrumentLegExec.LegSide)
                    ETIWriteUInt8(eciBinaryWriter, instrumentLegExec.NoFillsIndex)
                    ETIWritePad(eciBinaryWriter, 2)
                Next

                For Each orderEvent In OrderEvents
                    ETIWritePriceType(eciBinaryWriter, orderEvent.OrderEventPx)
                    ETIWriteQty(eciBinaryWriter, orderEvent.OrderEventQty)
                    ETIWriteUInt32(eciBinaryWriter, orderEvent.OrderEventMatchID)
                    ETIWriteUInt8(eciBinaryWriter, orderEvent.OrderEventReason)
                    ETIWritePad(eciBinaryWriter, 3)
                Next

            ' Versions 121, 130 and 140 add SelfMatchPreventionInstruction after
            ' PartyIDEnteringFirm and use a closing pad count of 4. Every other field and group
            ' matches version 120.
            Case 121, 130, 140
                ' Write RBC Header
                WriteRBCHeaderME(eciBinaryWriter)

                ' Write fields in order specified
                ETIWriteUInt64(eciBinaryWriter, OrderID)
                ETIWriteUInt64(eciBinaryWriter, ClOrdID)
                ETIWriteUInt64(eciBinaryWriter, OrigClOrdID)
                ETIWriteInt64(eciBinaryWriter, SecurityID)
                ETIWriteUTCTimestamp(eciBinaryWriter, ExecID)
                ETIWriteUTCTimestamp(eciBinaryWriter, TrdRegTSEntryTime)
                ETIWriteUTCTimestamp(eciBinaryWriter, TrdRegTSTimePriority)
                ETIWritePriceType(eciBinaryWriter, Price)
                ETIWriteQty(eciBinaryWriter, LeavesQty)
                ETIWriteQty(eciBinaryWriter, CumQty)
                ETIWriteQty(eciBinaryWriter, CxlQty)
                ETIWriteQty(eciBinaryWriter, OrderQty)
                ETIWritePriceType(eciBinaryWriter, StopPx)
                ETIWriteInt32(eciBinaryWriter, MarketSegmentID)
                ETIWriteUInt32(eciBinaryWriter, MassOrderReportID)
                ETIWriteLocalMktDate(eciBinaryWriter, ExpireDate)
                ETIWriteUInt32(eciBinaryWriter, MatchInstCrossID)
                ETIWriteUInt32(eciBinaryWriter, PartyIDExecutingUnit)
                ETIWriteUInt32(eciBinaryWriter, PartyIDSessionID)
                ETIWriteUInt32(eciBinaryWriter, PartyIDExecutingTrader)
                ETIWriteUInt32(eciBinaryWriter, PartyIDEnteringTrader)
                ETIWriteCounter16(eciBinaryWriter, Convert.ToUInt16(LegExecs.Count))
                ETIWriteUInt16(eciBinaryWriter, ExecRestatementReason)
                ETIWriteUInt8(eciBinaryWriter, PartyIDEnteringFirm)
                ' The plain Byte is written as it is. Unless a caller or a parse has changed it,
                ' it holds the starting value from InitMessageData.
                ETIWriteUInt8(eciBinaryWriter, SelfMatchPreventionInstruction)
                ETIWriteUInt8(eciBinaryWriter, ProductComplex)
                ETIWriteChar(eciBinaryWriter, OrdStatus)
                ETIWriteChar(eciBinaryWriter, ExecType)
                ETIWriteUInt8(eciBinaryWriter, Side)
                ETIWriteUInt8(eciBinaryWriter, OrdType)
                ETIWriteUInt8(eciBinaryWriter, TradingCapacity)
                ETIWriteUInt8(eciBinaryWriter, TimeInForce)
                ETIWriteUInt8(eciBinaryWriter, ExecInst)
                ETIWriteUInt8(eciBinaryWriter, TradingSessionSubID)
                ETIWriteUInt8(eciBinaryWriter, ApplSeqIndicator)
                ETIWriteString(eciBinaryWriter, Account, 2)
                ETIWriteString(eciBinaryWriter, PartyIDPositionAccount, 32)
                ETIWriteChar(eciBinaryWriter, PositionEffect)
                ETIWriteString(eciBinaryWriter, PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(eciBinaryWriter, PartyIDOrderOriginationFirm, 7)
                ETIWriteString(eciBinaryWriter, PartyIDBeneficiary, 9)
                ETIWriteString(eciBinaryWriter, PartyIDLocationID, 2)
                ETIWriteString(eciBinaryWriter, CustOrderHandlingInst, 1)
                ETIWriteString(eciBinaryWriter, ComplianceText, 20)
                ETIWriteString(eciBinaryWriter, FreeText1, 12)
                ETIWriteString(eciBinaryWriter, FreeText2, 12)
                ETIWriteString(eciBinaryWriter, FreeText3, 12)
                ETIWriteString(eciBinaryWriter, FIXClOrdID, 20)
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(Fills.Count))
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(LegOrds.Count))
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(OrderEvents.Count))
                ETIWriteUInt8(eciBinaryWriter, Triggered)
                ETIWriteUInt8(eciBinaryWriter, Crossed)
                ' A pad count of 4 for versions 121, 130 and 140, one less than version 120.
                ETIWritePad(eciBinaryWriter, 4)

                ' Write repeating groups
                For Each legOrder In LegOrds
                    ETIWriteString(eciBinaryWriter, legOrder.LegAccount, 2)
                    ETIWriteChar(eciBinaryWriter, legOrder.LegPositionEffect)
                    ETIWritePad(eciBinaryWriter, 5)
                Next

                For Each fill In Fills
                    ETIWritePriceType(eciBinaryWriter, fill.FillPx)
                    ETIWriteQty(eciBinaryWriter, fill.FillQty)
                    ETIWriteUInt32(eciBinaryWriter, fill.FillMatchID)
                    ETIWriteInt32(eciBinaryWriter, fill.FillExecID)
                    ETIWriteUInt8(eciBinaryWriter, fill.FillLiquidityInd)
                    ETIWritePad(eciBinaryWriter, 7)
                Next

                For Each instrumentLegExec In LegExecs
                    ETIWriteInt64(eciBinaryWriter, instrumentLegExec.LegSecurityID)
                    ETIWritePriceType(eciBinaryWriter, instrumentLegExec.LegLastPx)
                    ETIWriteQty(eciBinaryWriter, instrumentLegExec.LegLastQty)
                    ETIWriteInt32(eciBinaryWriter, instrumentLegExec.LegExecID)
                    ETIWriteUInt8(eciBinaryWriter, instrumentLegExec.LegSide)
                    ETIWriteUInt8(eciBinaryWriter, instrumentLegExec.NoFillsIndex)
                    ETIWritePad(eciBinaryWriter, 2)
                Next

                For Each orderEvent In OrderEvents
                    ETIWritePriceType(eciBinaryWriter, orderEvent.OrderEventPx)
                    ETIWriteQty(eciBinaryWriter, orderEvent.OrderEventQty)
                    ETIWriteUInt32(eciBinaryWriter, orderEvent.OrderEventMatchID)
                    ETIWriteUInt8(eciBinaryWriter, orderEvent.OrderEventReason)
                    ETIWritePad(eciBinaryWriter, 3)
                Next

            ' Version 131 is the version 121 layout without FIXClOrdID: the counters follow
            ' FreeText3 directly, the string total drops back to 114, and the closing pad count is
            ' 0.
            Case 131
                ' Write RBC Header
                WriteRBCHeaderME(eciBinaryWriter)

                ' Write fields in order specified
                ETIWriteUInt64(eciBinaryWriter, OrderID)
                ETIWriteUInt64(eciBinaryWriter, ClOrdID)
                ETIWriteUInt64(eciBinaryWriter, OrigClOrdID)
                ETIWriteInt64(eciBinaryWriter, SecurityID)
                ETIWriteUTCTimestamp(eciBinaryWriter, ExecID)
                ETIWriteUTCTimestamp(eciBinaryWriter, TrdRegTSEntryTime)
                ETIWriteUTCTimestamp(eciBinaryWriter, TrdRegTSTimePriority)
                ETIWritePriceType(eciBinaryWriter, Price)
                ETIWriteQty(eciBinaryWriter, LeavesQty)
                ETIWriteQty(eciBinaryWriter, CumQty)
                ETIWriteQty(eciBinaryWriter, CxlQty)
                ETIWriteQty(eciBinaryWriter, OrderQty)
                ETIWritePriceType(eciBinaryWriter, StopPx)
                ETIWriteInt32(eciBinaryWriter, MarketSegmentID)
                ETIWriteUInt32(eciBinaryWriter, MassOrderReportID)
                ETIWriteLocalMktDate(eciBinaryWriter, ExpireDate)
                ETIWriteUInt32(eciBinaryWriter, MatchInstCrossID)
                ETIWriteUInt32(eciBinaryWriter, PartyIDExecutingUnit)
                ETIWriteUInt32(eciBinaryWriter, PartyIDSessionID)
                ETIWriteUInt32(eciBinaryWriter, PartyIDExecutingTrader)
                ETIWriteUInt32(eciBinaryWriter, PartyIDEnteringTrader)
                ETIWriteCounter16(eciBinaryWriter, Convert.ToUInt16(LegExecs.Count))
                ETIWriteUInt16(eciBinaryWriter, ExecRestatementReason)
                ETIWriteUInt8(eciBinaryWriter, PartyIDEnteringFirm)
                ETIWriteUInt8(eciBinaryWriter, SelfMatchPreventionInstruction)
                ETIWriteUInt8(eciBinaryWriter, ProductComplex)
                ETIWriteChar(eciBinaryWriter, OrdStatus)
                ETIWriteChar(eciBinaryWriter, ExecType)
                ETIWriteUInt8(eciBinaryWriter, Side)
                ETIWriteUInt8(eciBinaryWriter, OrdType)
                ETIWriteUInt8(eciBinaryWriter, TradingCapacity)
                ETIWriteUInt8(eciBinaryWriter, TimeInForce)
                ETIWriteUInt8(eciBinaryWriter, ExecInst)
                ETIWriteUInt8(eciBinaryWriter, TradingSessionSubID)
                ETIWriteUInt8(eciBinaryWriter, ApplSeqIndicator)
                ETIWriteString(eciBinaryWriter, Account, 2)
                ETIWriteString(eciBinaryWriter, PartyIDPositionAccount, 32)
                ETIWriteChar(eciBinaryWriter, PositionEffect)
                ETIWriteString(eciBinaryWriter, PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(eciBinaryWriter, PartyIDOrderOriginationFirm, 7)
                ETIWriteString(eciBinaryWriter, PartyIDBeneficiary, 9)
                ETIWriteString(eciBinaryWriter, PartyIDLocationID, 2)
                ETIWriteString(eciBinaryWriter, CustOrderHandlingInst, 1)
                ETIWriteString(eciBinaryWriter, ComplianceText, 20)
                ETIWriteString(eciBinaryWriter, FreeText1, 12)
                ETIWriteString(eciBinaryWriter, FreeText2, 12)
                ETIWriteString(eciBinaryWriter, FreeText3, 12)
                ' Version 131 has no FIXClOrdID before the counters, unlike versions 121, 130 and
                ' 140, so any value on the object is simply left out.
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(Fills.Count))
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(LegOrds.Count))
                ETIWriteCounter8(eciBinaryWriter, Convert.ToByte(OrderEvents.Count))
                ETIWriteUInt8(eciBinaryWriter, Triggered)
                ETIWriteUInt8(eciBinaryWriter, Crossed)
                ' A pad count of 0 is passed here, and the version 131 parse branch passes 0 as
                ' well.
                ETIWritePad(eciBinaryWriter, 0)

                ' Write repeating groups
                For Each legOrder In LegOrds
                    ETIWriteString(eciBinaryWriter, legOrder.LegAccount, 2)
                    ETIWriteChar(eciBinaryWriter, legOrder.LegPositionEffect)
                    ETIWritePad(eciBinaryWriter, 5)
                Next

                For Each fill In Fills
                    ETIWritePriceType(eciBinaryWriter, fill.FillPx)
                    ETIWriteQty(eciBinaryWriter, fill.FillQty)
                    ETIWriteUInt32(eciBinaryWriter, fill.FillMatchID)
                    ETIWriteInt32(eciBinaryWriter, fill.FillExecID)
                    ETIWriteUInt8(eciBinaryWriter, fill.FillLiquidityInd)
                    ETIWritePad(eciBinaryWriter, 7)
                Next

                For Each instrumentLegExec In LegExecs
                    ETIWriteInt64(eciBinaryWriter, instrumentLegExec.LegSecurityID)
                    ETIWritePriceType(eciBinaryWriter, instrumentLegExec.LegLastPx)
                    ETIWriteQty(eciBinaryWriter, instrumentLegExec.LegLastQty)
                    ETIWriteInt32(eciBinaryWriter, instrumentLegExec.LegExecID)
                    ETIWriteUInt8(eciBinaryWriter, instrumentLegExec.LegSide)
                    ETIWriteUInt8(eciBinaryWriter, instrumentLegExec.NoFillsIndex)
                    ETIWritePad(eciBinaryWriter, 2)
                Next

                For Each orderEvent In OrderEvents
                    ETIWritePriceType(eciBinaryWriter, orderEvent.OrderEventPx)
                    ETIWriteQty(eciBinaryWriter, orderEvent.OrderEventQty)
                    ETIWriteUInt32(eciBinaryWriter, orderEvent.OrderEventMatchID)
                    ETIWriteUInt8(eciBinaryWriter, orderEvent.OrderEventReason)
                    ETIWritePad(eciBinaryWriter, 3)
                Next
        End Select

        ' If no Case matched, the stream is still empty, so an empty array is returned rather than
        ' an exception.
        Return memStream.ToArray()
    End Function

    ''' <summary>
    ''' Reads pbData into the fields for the current MessageVersion. Each branch follows the
    ''' matching BuildMessageBytes branch read for read: header, fixed fields, counts held in
    ''' locals, then LegOrds, Fills, LegExecs and, from version 100, OrderEvents. Fields that a
    ''' version does not carry are never assigned and keep their previous values.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        ' Reading starts at offset 0 of pbData and moves forward only, so the order of the read
        ' calls below is the byte layout.
        Dim memStream As New IO.MemoryStream(pbData)
        ' The reader uses the same UTF8 encoding as the writer in BuildMessageBytes, so any
        ' character data that goes through the stream is encoded the same way in both directions.
        Dim eciBinaryReader As New IO.BinaryReader(memStream, System.Text.Encoding.UTF8)

        ' All four lists are replaced before any branch runs, so groups from an earlier parse
        ' never pile up. For a version with no Case, the lists end up empty while every scalar
        ' field keeps its old value.
        LegOrds = New List(Of ETILegOrd)
        Fills = New List(Of ETIFill)
        LegExecs = New List(Of ETIInstrumentLegExec)
        OrderEvents = New List(Of ETIOrderEvent)

        ' Read according to message version
        Select Case MessageVersion
            ' Version 1 read order, step for step the same as Case 1 of BuildMessageBytes,
            ' including the length 3 for PartyIDOrderOriginationFirm and the closing pad count of
            ' 2.
            Case 1
                ' Read RBC Header
                ReadRBCHeaderME(eciBinaryReader)

                ' Read fields in order specified
                OrderID = ETIReadUInt64(eciBinaryReader)
                ClOrdID = ETIReadUInt64(eciBinaryReader)
                OrigClOrdID = ETIReadUInt64(eciBinaryReader)
                SecurityID = ETIReadInt64(eciBinaryReader)
                ExecID = ETIReadUTCTimestamp(eciBinaryReader)
                TrdRegTSEntryTime = ETIReadUTCTimestamp(eciBinaryReader)
                TrdRegTSTimePriority = ETIReadUTCTimestamp(eciBinaryReader)
                Price = ETIReadPriceType(eciBinaryReader)
                StopPx = ETIReadPriceType(eciBinaryReader)
                MarketSegmentID = ETIReadInt32(eciBinaryReader)
                LeavesQty = ETIReadQty(eciBinaryReader)
                CumQty = ETIReadQty(eciBinaryReader)
                CxlQty = ETIReadQty(eciBinaryReader)
                OrderQty = ETIReadQty(eciBinaryReader)
                ExpireDate = ETIReadLocalMktDate(eciBinaryReader)
                PartyIDExecutingUnit = ETIReadUInt32(eciBinaryReader)
                PartyIDSessionID = ETIReadUInt32(eciBinaryReader)
                PartyIDExecutingTrader = ETIReadUInt32(eciBinaryReader)
                PartyIDEnteringTrader = ETIReadUInt32(eciBinaryReader)
                ' The leg execution count is held in this local until the leg execution loop at
                ' the very end. None of the reads in between touch it.
                Dim legExecCount As UShort? = ETIReadCounter16(eciBinaryReader)
                ExecRestatementReason = ETIReadUInt16(eciBinaryReader)
                PartyIDEnteringFirm = ETIReadUInt8(eciBinaryReader)
                ProductComplex = ETIReadUInt8(eciBinaryReader)
                OrdStatus = ETIReadChar(eciBinaryReader)
                ExecType = ETIReadChar(eciBinaryReader)
                Side = ETIReadUInt8(eciBinaryReader)
                OrdType = ETIReadUInt8(eciBinaryReader)
                TradingCapacity = ETIReadUInt8(eciBinaryReader)
                TimeInForce = ETIReadUInt8(eciBinaryReader)
                ExecInst = ETIReadUInt8(eciBinaryReader)
                TradingSessionSubID = ETIReadUInt8(eciBinaryReader)
                ApplSeqIndicator = ETIReadUInt8(eciBinaryReader)
                Account = ETIReadString(eciBinaryReader, 2)
                PositionEffect = ETIReadChar(eciBinaryReader)
                PartyIDTakeUpTradingFirm = ETIReadString(eciBinaryReader, 5)
                ' Length 3 must match the version 1 writer. Reading 7 here would shift everything
                ' from PartyIDBeneficiary onward by 4.
                PartyIDOrderOriginationFirm = ETIReadString(eciBinaryReader, 3)
                PartyIDBeneficiary = ETIReadString(eciBinaryReader, 9)
                RegulatoryText = ETIReadString(eciBinaryReader, 20)
                FreeText1 = ETIReadString(eciBinaryReader, 12)
                FreeText2 = ETIReadString(eciBinaryReader, 12)
                FreeText3 = ETIReadString(eciBinaryReader, 12)
                ' fillCount is read before legOrdCount, matching the order the writer used, even
                ' though the leg order loop runs first below.
                Dim fillCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Dim legOrdCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Triggered = ETIReadUInt8(eciBinaryReader)
                ' Skipping exactly the writer's pad count leaves the reader at the start of the
                ' first leg order block.
                ETIReadPad(eciBinaryReader, 2)

                ' Read repeating groups
                For i As Integer = 0 To Convert.ToInt32(legOrdCount) - 1
                    ' The loop runs once per counted leg order. For a count of 2, i takes 0 and 1;
                    ' for a count of 0, the range 0 To -1 is empty and nothing is read.
                    Dim legOrder As New ETILegOrd()
                    LegOrds.Add(legOrder)
                    legOrder.LegAccount = ETIReadString(eciBinaryReader, 2)
                    legOrder.LegPositionEffect = ETIReadChar(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 5)
                Next

                ' For a fillCount of 3, i runs 0, 1 and 2, and Fills ends up with three items in
                ' wire order.
                For i As Integer = 0 To Convert.ToInt32(fillCount) - 1
                    Dim fill As New ETIFill()
                    Fills.Add(fill)
                    fill.FillPx = ETIReadPriceType(eciBinaryReader)
                    fill.FillQty = ETIReadQty(eciBinaryReader)
                    fill.FillMatchID = ETIReadUInt32(eciBinaryReader)
                    fill.FillExecID = ETIReadInt32(eciBinaryReader)
                    fill.FillLiquidityInd = ETIReadUInt8(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 3)
                Next

                ' legExecCount was read much earlier, right after PartyIDEnteringTrader, and it
                ' drives this last loop.
                For i As Integer = 0 To Convert.ToInt32(legExecCount) - 1
                    Dim instrumentLegExec As New ETIInstrumentLegExec()
                    LegExecs.Add(instrumentLegExec)
                    instrumentLegExec.LegSecurityID = ETIReadInt64(eciBinaryReader)
                    instrumentLegExec.LegLastPx = ETIReadPriceType(eciBinaryReader)
                    instrumentLegExec.LegLastQty = ETIReadQty(eciBinaryReader)
                    instrumentLegExec.LegExecID = ETIReadInt32(eciBinaryReader)
                    instrumentLegExec.LegSide = ETIReadUInt8(eciBinaryReader)
                    instrumentLegExec.NoFillsIndex = ETIReadUInt8(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 6)
                Next

            ' The version 2 branch reads PartyIDOrderOriginationFirm with length 7, adds
            ' PartyIDLocationID and CustOrderHandlingInst, and skips a pad count of 3.
            Case 2
                ' Read RBC Header
                ReadRBCHeaderME(eciBinaryReader)

                ' Read fields in order specified
                OrderID = ETIReadUInt64(eciBinaryReader)
                ClOrdID = ETIReadUInt64(eciBinaryReader)
                OrigClOrdID = ETIReadUInt64(eciBinaryReader)
                SecurityID = ETIReadInt64(eciBinaryReader)
                ExecID = ETIReadUTCTimestamp(eciBinaryReader)
                TrdRegTSEntryTime = ETIReadUTCTimestamp(eciBinaryReader)
                TrdRegTSTimePriority = ETIReadUTCTimestamp(eciBinaryReader)
                Price = ETIReadPriceType(eciBinaryReader)
                StopPx = ETIReadPriceType(eciBinaryReader)
                MarketSegmentID = ETIReadInt32(eciBinaryReader)
                LeavesQty = ETIReadQty(eciBinaryReader)
                CumQty = ETIReadQty(eciBinaryReader)
                CxlQty = ETIReadQty(eciBinaryReader)
                OrderQty = ETIReadQty(eciBinaryReader)
                ExpireDate = ETIReadLocalMktDate(eciBinaryReader)
                PartyIDExecutingUnit = ETIReadUInt32(eciBinaryReader)
                PartyIDSessionID = ETIReadUInt32(eciBinaryReader)
                PartyIDExecutingTrader = ETIReadUInt32(eciBinaryReader)
                PartyIDEnteringTrader = ETIReadUInt32(eciBinaryReader)
                Dim legExecCount As UShort? = ETIReadCounter16(eciBinaryReader)
                ExecRestatementReason = ETIReadUInt16(eciBinaryReader)
                PartyIDEnteringFirm = ETIReadUInt8(eciBinaryReader)
                ProductComplex = ETIReadUInt8(eciBinaryReader)
                OrdStatus = ETIReadChar(eciBinaryReader)
                ExecType = ETIReadChar(eciBinaryReader)
                Side = ETIReadUInt8(eciBinaryReader)
                OrdType = ETIReadUInt8(eciBinaryReader)
                TradingCapacity = ETIReadUInt8(eciBinaryReader)
                TimeInForce = ETIReadUInt8(eciBinaryReader)
                ExecInst = ETIReadUInt8(eciBinaryReader)
                TradingSessionSubID = ETIReadUInt8(eciBinaryReader)
                ApplSeqIndicator = ETIReadUInt8(eciBinaryReader)
                Account = ETIReadString(eciBinaryReader, 2)
                PositionEffect = ETIReadChar(eciBinaryReader)
                PartyIDTakeUpTradingFirm = ETIReadString(eciBinaryReader, 5)
                ' Length 7 here against 3 in the version 1 branch. Each version's branch must keep
                ' the width its writer used.
                PartyIDOrderOriginationFirm = ETIReadString(eciBinaryReader, 7)
                PartyIDBeneficiary = ETIReadString(eciBinaryReader, 9)
                PartyIDLocationID = ETIReadString(eciBinaryReader, 2)
                CustOrderHandlingInst = ETIReadString(eciBinaryReader, 1)
                ' RegulatoryText follows CustOrderHandlingInst in version 2; ComplianceText is
                ' left unassigned.
                RegulatoryText = ETIReadString(eciBinaryReader, 20)
                FreeText1 = ETIReadString(eciBinaryReader, 12)
                FreeText2 = ETIReadString(eciBinaryReader, 12)
                FreeText3 = ETIReadString(eciBinaryReader, 12)
                Dim fillCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Dim legOrdCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Triggered = ETIReadUInt8(eciBinaryReader)
                ' A pad count of 3, the same as the version 2 writer.
                ETIReadPad(eciBinaryReader, 3)

                ' Read repeating groups
                For i As Integer = 0 To Convert.ToInt32(legOrdCount) - 1
                    Dim legOrder As New ETILegOrd()
                    LegOrds.Add(legOrder)
                    legOrder.LegAccount = ETIReadString(eciBinaryReader, 2)
                    legOrder.LegPositionEffect = ETIReadChar(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 5)
                Next

                For i As Integer = 0 To Convert.ToInt32(fillCount) - 1
                    Dim fill As New ETIFill()
                    Fills.Add(fill)
                    fill.FillPx = ETIReadPriceType(eciBinaryReader)
                    fill.FillQty = ETIReadQty(eciBinaryReader)
                    fill.FillMatchID = ETIReadUInt32(eciBinaryReader)
                    fill.FillExecID = ETIReadInt32(eciBinaryReader)
                    fill.FillLiquidityInd = ETIReadUInt8(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 3)
                Next

                For i As Integer = 0 To Convert.ToInt32(legExecCount) - 1
                    Dim instrumentLegExec As New ETIInstrumentLegExec()
                    LegExecs.Add(instrumentLegExec)
                    instrumentLegExec.LegSecurityID = ETIReadInt64(eciBinaryReader)
                    instrumentLegExec.LegLastPx = ETIReadPriceType(eciBinaryReader)
                    instrumentLegExec.LegLastQty = ETIReadQty(eciBinaryReader)
                    instrumentLegExec.LegExecID = ETIReadInt32(eciBinaryReader)
                    instrumentLegExec.LegSide = ETIReadUInt8(eciBinaryReader)
                    instrumentLegExec.NoFillsIndex = ETIReadUInt8(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 6)
                Next

            ' The version 25 branch reads PartyIDPositionAccount with length 20 and ComplianceText
            ' in place of RegulatoryText, then skips a pad count of 7. MatchInstCrossID and
            ' Crossed are left unassigned.
            Case 25
                ' Read RBC Header
                ReadRBCHeaderME(eciBinaryReader)

                ' Read fields in order specified
                OrderID = ETIReadUInt64(eciBinaryReader)
                ClOrdID = ETIReadUInt64(eciBinaryReader)
                OrigClOrdID = ETIReadUInt64(eciBinaryReader)
                SecurityID = ETIReadInt64(eciBinaryReader)
                ExecID = ETIReadUTCTimestamp(eciBinaryReader)
                TrdRegTSEntryTime = ETIReadUTCTimestamp(eciBinaryReader)
                TrdRegTSTimePriority = ETIReadUTCTimestamp(eciBinaryReader)
                Price = ETIReadPriceType(eciBinaryReader)
                StopPx = ETIReadPriceType(eciBinaryReader)
                MarketSegmentID = ETIReadInt32(eciBinaryReader)
                LeavesQty = ETIReadQty(eciBinaryReader)
                CumQty = ETIReadQty(eciBinaryReader)
                CxlQty = ETIReadQty(eciBinaryReader)
                OrderQty = ETIReadQty(eciBinaryReader)
                ExpireDate = ETIReadLocalMktDate(eciBinaryReader)
                PartyIDExecutingUnit = ETIReadUInt32(eciBinaryReader)
                PartyIDSessionID = ETIReadUInt32(eciBinaryReader)
                PartyIDExecutingTrader = ETIReadUInt32(eciBinaryReader)
                PartyIDEnteringTrader = ETIReadUInt32(eciBinaryReader)
                Dim legExecCount As UShort? = ETIReadCounter16(eciBinaryReader)
                ExecRestatementReason = ETIReadUInt16(eciBinaryReader)
                PartyIDEnteringFirm = ETIReadUInt8(eciBinaryReader)
                ProductComplex = ETIReadUInt8(eciBinaryReader)
                OrdStatus = ETIReadChar(eciBinaryReader)
                ExecType = ETIReadChar(eciBinaryReader)
                Side = ETIReadUInt8(eciBinaryReader)
                OrdType = ETIReadUInt8(eciBinaryReader)
                TradingCapacity = ETIReadUInt8(eciBinaryReader)
                TimeInForce = ETIReadUInt8(eciBinaryReader)
                ExecInst = ETIReadUInt8(eciBinaryReader)
                TradingSessionSubID = ETIReadUInt8(eciBinaryReader)
                ApplSeqIndicator = ETIReadUInt8(eciBinaryReader)
                Account = ETIReadString(eciBinaryReader, 2)
                ' Length 20 for versions 25 and 30.
                PartyIDPositionAccount = ETIReadString(eciBinaryReader, 20)
                PositionEffect = ETIReadChar(eciBinaryReader)
                PartyIDTakeUpTradingFirm = ETIReadString(eciBinaryReader, 5)
                PartyIDOrderOriginationFirm = ETIReadString(eciBinaryReader, 7)
                PartyIDBeneficiary = ETIReadString(eciBinaryReader, 9)
                PartyIDLocationID = ETIReadString(eciBinaryReader, 2)
                CustOrderHandlingInst = ETIReadString(eciBinaryReader, 1)
                ' ComplianceText fills the slot RegulatoryText used in versions 1 and 2, so after
                ' this branch RegulatoryText still holds whatever it had before.
                ComplianceText = ETIReadString(eciBinaryReader, 20)
                FreeText1 = ETIReadString(eciBinaryReader, 12)
                FreeText2 = ETIReadString(eciBinaryReader, 12)
                FreeText3 = ETIReadString(eciBinaryReader, 12)
                Dim fillCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Dim legOrdCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Triggered = ETIReadUInt8(eciBinaryReader)
                ' A pad count of 7, as written by the version 25 branch of BuildMessageBytes.
                ETIReadPad(eciBinaryReader, 7)

                ' Read repeating groups
                For i As Integer = 0 To Convert.ToInt32(legOrdCount) - 1
                    Dim legOrder As New ETILegOrd()
                    LegOrds.Add(legOrder)
                    legOrder.LegAccount = ETIReadString(eciBinaryReader, 2)
                    legOrder.LegPositionEffect = ETIReadChar(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 5)
                Next

                For i As Integer = 0 To Convert.ToInt32(fillCount) - 1
                    Dim fill As New ETIFill()
                    Fills.Add(fill)
                    fill.FillPx = ETIReadPriceType(eciBinaryReader)
                    fill.FillQty = ETIReadQty(eciBinaryReader)
                    fill.FillMatchID = ETIReadUInt32(eciBinaryReader)
                    fill.FillExecID = ETIReadInt32(eciBinaryReader)
                    fill.FillLiquidityInd = ETIReadUInt8(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 3)
                Next

                For i As Integer = 0 To Convert.ToInt32(legExecCount) - 1
                    Dim instrumentLegExec As New ETIInstrumentLegExec()
                    LegExecs.Add(instrumentLegExec)
                    instrumentLegExec.LegSecurityID = ETIReadInt64(eciBinaryReader)
                    instrumentLegExec.LegLastPx = ETIReadPriceType(eciBinaryReader)
                    instrumentLegExec.LegLastQty = ETIReadQty(eciBinaryReader)
                    instrumentLegExec.LegExecID = ETIReadInt32(eciBinaryReader)
                    instrumentLegExec.LegSide = ETIReadUInt8(eciBinaryReader)
                    instrumentLegExec.NoFillsIndex = ETIReadUInt8(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 6)
                Next

            ' The version 30 branch reads the version 25 fields plus MatchInstCrossID after
            ' ExpireDate and Crossed after Triggered, with a closing pad count of 2.
            Case 30
                ' Read RBC Header
                ReadRBCHeaderME(eciBinaryReader)

                ' Read fields in order specified
                OrderID = ETIReadUInt64(eciBinaryReader)
                ClOrdID = ETIReadUInt64(eciBinaryReader)
                OrigClOrdID = ETIReadUInt64(eciBinaryReader)
                SecurityID = ETIReadInt64(eciBinaryReader)
                ExecID = ETIReadUTCTimestamp(eciBinaryReader)
                TrdRegTSEntryTime = ETIReadUTCTimestamp(eciBinaryReader)
                TrdRegTSTimePriority = ETIReadUTCTimestamp(eciBinaryReader)
                Price = ETIReadPriceType(eciBinaryReader)
                StopPx = ETIReadPriceType(eciBinaryReader)
                MarketSegmentID = ETIReadInt32(eciBinaryReader)
                LeavesQty = ETIReadQty(eciBinaryReader)
                CumQty = ETIReadQty(eciBinaryReader)
                CxlQty = ETIReadQty(eciBinaryReader)
                OrderQty = ETIReadQty(eciBinaryReader)
                ExpireDate = ETIReadLocalMktDate(eciBinaryReader)
                ' MatchInstCrossID is read between ExpireDate and PartyIDExecutingUnit, the place
                ' it keeps in every later branch.
                MatchInstCrossID = ETIReadUInt32(eciBinaryReader)
                PartyIDExecutingUnit = ETIReadUInt32(eciBinaryReader)
                PartyIDSessionID = ETIReadUInt32(eciBinaryReader)
                PartyIDExecutingTrader = ETIReadUInt32(eciBinaryReader)
                PartyIDEnteringTrader = ETIReadUInt32(eciBinaryReader)
                Dim legExecCount As UShort? = ETIReadCounter16(eciBinaryReader)
                ExecRestatementReason = ETIReadUInt16(eciBinaryReader)
                PartyIDEnteringFirm = ETIReadUInt8(eciBinaryReader)
                ProductComplex = ETIReadUInt8(eciBinaryReader)
                OrdStatus = ETIReadChar(eciBinaryReader)
                ExecType = ETIReadChar(eciBinaryReader)
                Side = ETIReadUInt8(eciBinaryReader)
                OrdType = ETIReadUInt8(eciBinaryReader)
                TradingCapacity = ETIReadUInt8(eciBinaryReader)
                TimeInForce = ETIReadUInt8(eciBinaryReader)
                ExecInst = ETIReadUInt8(eciBinaryReader)
                TradingSessionSubID = ETIReadUInt8(eciBinaryReader)
                ApplSeqIndicator = ETIReadUInt8(eciBinaryReader)
                Account = ETIReadString(eciBinaryReader, 2)
                PartyIDPositionAccount = ETIReadString(eciBinaryReader, 20)
                PositionEffect = ETIReadChar(eciBinaryReader)
                PartyIDTakeUpTradingFirm = ETIReadString(eciBinaryReader, 5)
                PartyIDOrderOriginationFirm = ETIReadString(eciBinaryReader, 7)
                PartyIDBeneficiary = ETIReadString(eciBinaryReader, 9)
                PartyIDLocationID = ETIReadString(eciBinaryReader, 2)
                CustOrderHandlingInst = ETIReadString(eciBinaryReader, 1)
                ComplianceText = ETIReadString(eciBinaryReader, 20)
                FreeText1 = ETIReadString(eciBinaryReader, 12)
                FreeText2 = ETIReadString(eciBinaryReader, 12)
                FreeText3 = ETIReadString(eciBinaryReader, 12)
                Dim fillCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Dim legOrdCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Triggered = ETIReadUInt8(eciBinaryReader)
                ' Crossed is read directly after Triggered from this version on.
                Crossed = ETIReadUInt8(eciBinaryReader)
                ' A pad count of 2, down from 7 in version 25.
                ETIReadPad(eciBinaryReader, 2)

                ' Read repeating groups
                For i As Integer = 0 To Convert.ToInt32(legOrdCount) - 1
                    Dim legOrder As New ETILegOrd()
                    LegOrds.Add(legOrder)
                    legOrder.LegAccount = ETIReadString(eciBinaryReader, 2)
                    legOrder.LegPositionEffect = ETIReadChar(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 5)
                Next

                For i As Integer = 0 To Convert.ToInt32(fillCount) - 1
                    Dim fill As New ETIFill()
                    Fills.Add(fill)
                    fill.FillPx = ETIReadPriceType(eciBinaryReader)
                    fill.FillQty = ETIReadQty(eciBinaryReader)
                    fill.FillMatchID = ETIReadUInt32(eciBinaryReader)
                    fill.FillExecID = ETIReadInt32(eciBinaryReader)
                    fill.FillLiquidityInd = ETIReadUInt8(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 3)
                Next

                For i As Integer = 0 To Convert.ToInt32(legExecCount) - 1
                    Dim instrumentLegExec As New ETIInstrumentLegExec()
                    LegExecs.Add(instrumentLegExec)
                    instrumentLegExec.LegSecurityID = ETIReadInt64(eciBinaryReader)
                    instrumentLegExec.LegLastPx = ETIReadPriceType(eciBinaryReader)
                    instrumentLegExec.LegLastQty = ETIReadQty(eciBinaryReader)
                    instrumentLegExec.LegExecID = ETIReadInt32(eciBinaryReader)
                    instrumentLegExec.LegSide = ETIReadUInt8(eciBinaryReader)
                    instrumentLegExec.NoFillsIndex = ETIReadUInt8(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 6)
                Next

            ' The branch for versions 40 and 50 matches version 30 except that
            ' PartyIDPositionAccount is 32 wide and the closing pad count is 6.
            Case 40, 50
                ' Read RBC Header
                ReadRBCHeaderME(eciBinaryReader)

                ' Read fields in order specified
                OrderID = ETIReadUInt64(eciBinaryReader)
                ClOrdID = ETIReadUInt64(eciBinaryReader)
                OrigClOrdID = ETIReadUInt64(eciBinaryReader)
                SecurityID = ETIReadInt64(eciBinaryReader)
                ExecID = ETIReadUTCTimestamp(eciBinaryReader)
                TrdRegTSEntryTime = ETIReadUTCTimestamp(eciBinaryReader)
                TrdRegTSTimePriority = ETIReadUTCTimestamp(eciBinaryReader)
                Price = ETIReadPriceType(eciBinaryReader)
                StopPx = ETIReadPriceType(eciBinaryReader)
                MarketSegmentID = ETIReadInt32(eciBinaryReader)
                LeavesQty = ETIReadQty(eciBinaryReader)
                CumQty = ETIReadQty(eciBinaryReader)
                CxlQty = ETIReadQty(eciBinaryReader)
                OrderQty = ETIReadQty(eciBinaryReader)
                ExpireDate = ETIReadLocalMktDate(eciBinaryReader)
                MatchInstCrossID = ETIReadUInt32(eciBinaryReader)
                PartyIDExecutingUnit = ETIReadUInt32(eciBinaryReader)
                PartyIDSessionID = ETIReadUInt32(eciBinaryReader)
                PartyIDExecutingTrader = ETIReadUInt32(eciBinaryReader)
                PartyIDEnteringTrader = ETIReadUInt32(eciBinaryReader)
                Dim legExecCount As UShort? = ETIReadCounter16(eciBinaryReader)
                ExecRestatementReason = ETIReadUInt16(eciBinaryReader)
                PartyIDEnteringFirm = ETIReadUInt8(eciBinaryReader)
                ProductComplex = ETIReadUInt8(eciBinaryReader)
                OrdStatus = ETIReadChar(eciBinaryReader)
                ExecType = ETIReadChar(eciBinaryReader)
                Side = ETIReadUInt8(eciBinaryReader)
                OrdType = ETIReadUInt8(eciBinaryReader)
                TradingCapacity = ETIReadUInt8(eciBinaryReader)
                TimeInForce = ETIReadUInt8(eciBinaryReader)
                ExecInst = ETIReadUInt8(eciBinaryReader)
                TradingSessionSubID = ETIReadUInt8(eciBinaryReader)
                ApplSeqIndicator = ETIReadUInt8(eciBinaryReader)
                Account = ETIReadString(eciBinaryReader, 2)
                ' Length 32 here. Version 30 data read through this branch would misplace every
                ' later field by 12.
                PartyIDPositionAccount = ETIReadString(eciBinaryReader, 32)
                PositionEffect = ETIReadChar(eciBinaryReader)
                PartyIDTakeUpTradingFirm = ETIReadString(eciBinaryReader, 5)
                PartyIDOrderOriginationFirm = ETIReadString(eciBinaryReader, 7)
                PartyIDBeneficiary = ETIReadString(eciBinaryReader, 9)
                PartyIDLocationID = ETIReadString(eciBinaryReader, 2)
                CustOrderHandlingInst = ETIReadString(eciBinaryReader, 1)
                ComplianceText = ETIReadString(eciBinaryReader, 20)
                FreeText1 = ETIReadString(eciBinaryReader, 12)
                FreeText2 = ETIReadString(eciBinaryReader, 12)
                FreeText3 = ETIReadString(eciBinaryReader, 12)
                Dim fillCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Dim legOrdCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Triggered = ETIReadUInt8(eciBinaryReader)
                Crossed = ETIReadUInt8(eciBinaryReader)
                ' A pad count of 6 for versions 40 and 50.
                ETIReadPad(eciBinaryReader, 6)

                ' Read repeating groups
                For i As Integer = 0 To Convert.ToInt32(legOrdCount) - 1
                    Dim legOrder As New ETILegOrd()
                    LegOrds.Add(legOrder)
                    legOrder.LegAccount = ETIReadString(eciBinaryReader, 2)
                    legOrder.LegPositionEffect = ETIReadChar(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 5)
                Next

                For i As Integer = 0 To Convert.ToInt32(fillCount) - 1
                    Dim fill As New ETIFill()
                    Fills.Add(fill)
                    fill.FillPx = ETIReadPriceType(eciBinaryReader)
                    fill.FillQty = ETIReadQty(eciBinaryReader)
                    fill.FillMatchID = ETIReadUInt32(eciBinaryReader)
                    fill.FillExecID = ETIReadInt32(eciBinaryReader)
                    fill.FillLiquidityInd = ETIReadUInt8(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 3)
                Next

                For i As Integer = 0 To Convert.ToInt32(legExecCount) - 1
                    Dim instrumentLegExec As New ETIInstrumentLegExec()
                    LegExecs.Add(instrumentLegExec)
                    instrumentLegExec.LegSecurityID = ETIReadInt64(eciBinaryReader)
                    instrumentLegExec.LegLastPx = ETIReadPriceType(eciBinaryReader)
                    instrumentLegExec.LegLastQty = ETIReadQty(eciBinaryReader)
                    instrumentLegExec.LegExecID = ETIReadInt32(eciBinaryReader)
                    instrumentLegExec.LegSide = ETIReadUInt8(eciBinaryReader)
                    instrumentLegExec.NoFillsIndex = ETIReadUInt8(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 6)
                Next

            ' The branch for versions 60 and 61 adds FIXClOrdID with length 20 after FreeText3 and
            ' skips a closing pad count of 2.
            Case 60, 61
                ' Read RBC Header
                ReadRBCHeaderME(eciBinaryReader)

                ' Read fields in order specified
                OrderID = ETIReadUInt64(eciBinaryReader)
                ClOrdID = ETIReadUInt64(eciBinaryReader)
                OrigClOrdID = ETIReadUInt64(eciBinaryReader)
                SecurityID = ETIReadInt64(eciBinaryReader)
                ExecID = ETIReadUTCTimestamp(eciBinaryReader)
                TrdRegTSEntryTime = ETIReadUTCTimestamp(eciBinaryReader)
                TrdRegTSTimePriority = ETIReadUTCTimestamp(eciBinaryReader)
                Price = ETIReadPriceType(eciBinaryReader)
                StopPx = ETIReadPriceType(eciBinaryReader)
                MarketSegmentID = ETIReadInt32(eciBinaryReader)
                LeavesQty = ETIReadQty(eciBinaryReader)
                CumQty = ETIReadQty(eciBinaryReader)
                CxlQty = ETIReadQty(eciBinaryReader)
                OrderQty = ETIReadQty(eciBinaryReader)
                ExpireDate = ETIReadLocalMktDate(eciBinaryReader)
                MatchInstCrossID = ETIReadUInt32(eciBinaryReader)
                PartyIDExecutingUnit = ETIReadUInt32(eciBinaryReader)
                PartyIDSessionID = ETIReadUInt32(eciBinaryReader)
                PartyIDExecutingTrader = ETIReadUInt32(eciBinaryReader)
                PartyIDEnteringTrader = ETIReadUInt32(eciBinaryReader)
                Dim legExecCount As UShort? = ETIReadCounter16(eciBinaryReader)
                ExecRestatementReason = ETIReadUInt16(eciBinaryReader)
                PartyIDEnteringFirm = ETIReadUInt8(eciBinaryReader)
                ProductComplex = ETIReadUInt8(eciBinaryReader)
                OrdStatus = ETIReadChar(eciBinaryReader)
                ExecType = ETIReadChar(eciBinaryReader)
                Side = ETIReadUInt8(eciBinaryReader)
                OrdType = ETIReadUInt8(eciBinaryReader)
                TradingCapacity = ETIReadUInt8(eciBinaryReader)
                TimeInForce = ETIReadUInt8(eciBinaryReader)
                ExecInst = ETIReadUInt8(eciBinaryReader)
                TradingSessionSubID = ETIReadUInt8(eciBinaryReader)
                ApplSeqIndicator = ETIReadUInt8(eciBinaryReader)
                Account = ETIReadString(eciBinaryReader, 2)
                PartyIDPositionAccount = ETIReadString(eciBinaryReader, 32)
                PositionEffect = ETIReadChar(eciBinaryReader)
                PartyIDTakeUpTradingFirm = ETIReadString(eciBinaryReader, 5)
                PartyIDOrderOriginationFirm = ETIReadString(eciBinaryReader, 7)
                PartyIDBeneficiary = ETIReadString(eciBinaryReader, 9)
                PartyIDLocationID = ETIReadString(eciBinaryReader, 2)
                CustOrderHandlingInst = ETIReadString(eciBinaryReader, 1)
                ComplianceText = ETIReadString(eciBinaryReader, 20)
                FreeText1 = ETIReadString(eciBinaryReader, 12)
                FreeText2 = ETIReadString(eciBinaryReader, 12)
                FreeText3 = ETIReadString(eciBinaryReader, 12)
                ' FIXClOrdID is read only in branches whose writer puts it on the wire; the
                ' version 131 branch does not read it.
                FIXClOrdID = ETIReadString(eciBinaryReader, 20)
                Dim fillCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Dim legOrdCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Triggered = ETIReadUInt8(eciBinaryReader)
                Crossed = ETIReadUInt8(eciBinaryReader)
                ' A pad count of 2 for versions 60 and 61.
                ETIReadPad(eciBinaryReader, 2)

                ' Read repeating groups
                For i As Integer = 0 To Convert.ToInt32(legOrdCount) - 1
                    Dim legOrder As New ETILegOrd()
                    LegOrds.Add(legOrder)
                    legOrder.LegAccount = ETIReadString(eciBinaryReader, 2)
                    legOrder.LegPositionEffect = ETIReadChar(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 5)
                Next

                For i As Integer = 0 To Convert.ToInt32(fillCount) - 1
                    Dim fill As New ETIFill()
                    Fills.Add(fill)
                    fill.FillPx = ETIReadPriceType(eciBinaryReader)
                    fill.FillQty = ETIReadQty(eciBinaryReader)
                    fill.FillMatchID = ETIReadUInt32(eciBinaryReader)
                    fill.FillExecID = ETIReadInt32(eciBinaryReader)
                    fill.FillLiquidityInd = ETIReadUInt8(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 3)
                Next

                For i As Integer = 0 To Convert.ToInt32(legExecCount) - 1
                    Dim instrumentLegExec As New ETIInstrumentLegExec()
                    LegExecs.Add(instrumentLegExec)
                    instrumentLegExec.LegSecurityID = ETIReadInt64(eciBinaryReader)
                    instrumentLegExec.LegLastPx = ETIReadPriceType(eciBinaryReader)
                    instrumentLegExec.LegLastQty = ETIReadQty(eciBinaryReader)
                    instrumentLegExec.LegExecID = ETIReadInt32(eciBinaryReader)
                    instrumentLegExec.LegSide = ETIReadUInt8(eciBinaryReader)
                    instrumentLegExec.NoFillsIndex = ETIReadUInt8(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 6)
                Next

            ' The branch for versions 70 to 91 reads the reordered price block (Price, the four
            ' quantities, StopPx, MarketSegmentID, ExpireDate). Fill blocks here skip a pad count
            ' of 7 and leg execution blocks a pad count of 2.
            Case 70, 71, 80, 81, 90, 91
                ' Read RBC Header
                ReadRBCHeaderME(eciBinaryReader)

                ' Read fields in order specified
                OrderID = ETIReadUInt64(eciBinaryReader)
                ClOrdID = ETIReadUInt64(eciBinaryReader)
                OrigClOrdID = ETIReadUInt64(eciBinaryReader)
                SecurityID = ETIReadInt64(eciBinaryReader)
                ExecID = ETIReadUTCTimestamp(eciBinaryReader)
                TrdRegTSEntryTime = ETIReadUTCTimestamp(eciBinaryReader)
                TrdRegTSTimePriority = ETIReadUTCTimestamp(eciBinaryReader)
                Price = ETIReadPriceType(eciBinaryReader)
                ' The quantities now come straight after Price. Reading them in the pre-70 order
                ' would put the StopPx value into LeavesQty.
                LeavesQty = ETIReadQty(eciBinaryReader)
                CumQty = ETIReadQty(eciBinaryReader)
                CxlQty = ETIReadQty(eciBinaryReader)
                OrderQty = ETIReadQty(eciBinaryReader)
                ' StopPx is read after OrderQty and before MarketSegmentID from this version on.
                StopPx = ETIReadPriceType(eciBinaryReader)
                MarketSegmentID = ETIReadInt32(eciBinaryReader)
                ExpireDate = ETIReadLocalMktDate(eciBinaryReader)
                MatchInstCrossID = ETIReadUInt32(eciBinaryReader)
                PartyIDExecutingUnit = ETIReadUInt32(eciBinaryReader)
                PartyIDSessionID = ETIReadUInt32(eciBinaryReader)
                PartyIDExecutingTrader = ETIReadUInt32(eciBinaryReader)
                PartyIDEnteringTrader = ETIReadUInt32(eciBinaryReader)
                Dim legExecCount As UShort? = ETIReadCounter16(eciBinaryReader)
                ExecRestatementReason = ETIReadUInt16(eciBinaryReader)
                PartyIDEnteringFirm = ETIReadUInt8(eciBinaryReader)
                ProductComplex = ETIReadUInt8(eciBinaryReader)
                OrdStatus = ETIReadChar(eciBinaryReader)
                ExecType = ETIReadChar(eciBinaryReader)
                Side = ETIReadUInt8(eciBinaryReader)
                OrdType = ETIReadUInt8(eciBinaryReader)
                TradingCapacity = ETIReadUInt8(eciBinaryReader)
                TimeInForce = ETIReadUInt8(eciBinaryReader)
                ExecInst = ETIReadUInt8(eciBinaryReader)
                TradingSessionSubID = ETIReadUInt8(eciBinaryReader)
                ApplSeqIndicator = ETIReadUInt8(eciBinaryReader)
                Account = ETIReadString(eciBinaryReader, 2)
                PartyIDPositionAccount = ETIReadString(eciBinaryReader, 32)
                PositionEffect = ETIReadChar(eciBinaryReader)
                PartyIDTakeUpTradingFirm = ETIReadString(eciBinaryReader, 5)
                PartyIDOrderOriginationFirm = ETIReadString(eciBinaryReader, 7)
                PartyIDBeneficiary = ETIReadString(eciBinaryReader, 9)
                PartyIDLocationID = ETIReadString(eciBinaryReader, 2)
                CustOrderHandlingInst = ETIReadString(eciBinaryReader, 1)
                ComplianceText = ETIReadString(eciBinaryReader, 20)
                FreeText1 = ETIReadString(eciBinaryReader, 12)
                FreeText2 = ETIReadString(eciBinaryReader, 12)
                FreeText3 = ETIReadString(eciBinaryReader, 12)
                FIXClOrdID = ETIReadString(eciBinaryReader, 20)
                Dim fillCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Dim legOrdCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Triggered = ETIReadUInt8(eciBinaryReader)
                Crossed = ETIReadUInt8(eciBinaryReader)
                ETIReadPad(eciBinaryReader, 2)

                ' Read repeating groups
                For i As Integer = 0 To Convert.ToInt32(legOrdCount) - 1
                    Dim legOrder As New ETILegOrd()
                    LegOrds.Add(legOrder)
                    legOrder.LegAccount = ETIReadString(eciBinaryReader, 2)
                    legOrder.LegPositionEffect = ETIReadChar(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 5)
                Next

                For i As Integer = 0 To Convert.ToInt32(fillCount) - 1
                    Dim fill As New ETIFill()
                    Fills.Add(fill)
                    fill.FillPx = ETIReadPriceType(eciBinaryReader)
                    fill.FillQty = ETIReadQty(eciBinaryReader)
                    fill.FillMatchID = ETIReadUInt32(eciBinaryReader)
                    fill.FillExecID = ETIReadInt32(eciBinaryReader)
                    fill.FillLiquidityInd = ETIReadUInt8(eciBinaryReader)
                    ' A pad count of 7 per fill block, matching the version 70 writer.
                    ETIReadPad(eciBinaryReader, 7)
                Next

                For i As Integer = 0 To Convert.ToInt32(legExecCount) - 1
                    Dim instrumentLegExec As New ETIInstrumentLegExec()
                    LegExecs.Add(instrumentLegExec)
                    instrumentLegExec.LegSecurityID = ETIReadInt64(eciBinaryReader)
                    instrumentLegExec.LegLastPx = ETIReadPriceType(eciBinaryReader)
                    instrumentLegExec.LegLastQty = ETIReadQty(eciBinaryReader)
                    instrumentLegExec.LegExecID = ETIReadInt32(eciBinaryReader)
                    instrumentLegExec.LegSide = ETIReadUInt8(eciBinaryReader)
                    instrumentLegExec.NoFillsIndex = ETIReadUInt8(eciBinaryReader)
                    ' A pad count of 2 per leg execution block, matching the version 70 writer.
                    ETIReadPad(eciBinaryReader, 2)
                Next

            ' The branch for versions 100, 101, 110 and 111 adds the order event count after
            ' legOrdCount, a closing pad count of 1, and the order event loop after the leg
            ' executions.
            Case 100, 101, 110, 111
                ' Read RBC Header
                ReadRBCHeaderME(eciBinaryReader)

                ' Read fields in order specified
                OrderID = ETIReadUInt64(eciBinaryReader)
                ClOrdID = ETIReadUInt64(eciBinaryReader)
                OrigClOrdID = ETIReadUInt64(eciBinaryReader)
                SecurityID = ETIReadInt64(eciBinaryReader)
                ExecID = ETIReadUTCTimestamp(eciBinaryReader)
                TrdRegTSEntryTime = ETIReadUTCTimestamp(eciBinaryReader)
                TrdRegTSTimePriority = ETIReadUTCTimestamp(eciBinaryReader)
                Price = ETIReadPriceType(eciBinaryReader)
                LeavesQty = ETIReadQty(eciBinaryReader)
                CumQty = ETIReadQty(eciBinaryReader)
                CxlQty = ETIReadQty(eciBinaryReader)
                OrderQty = ETIReadQty(eciBinaryReader)
                StopPx = ETIReadPriceType(eciBinaryReader)
                MarketSegmentID = ETIReadInt32(eciBinaryReader)
                ExpireDate = ETIReadLocalMktDate(eciBinaryReader)
                MatchInstCrossID = ETIReadUInt32(eciBinaryReader)
                PartyIDExecutingUnit = ETIReadUInt32(eciBinaryReader)
                PartyIDSessionID = ETIReadUInt32(eciBinaryReader)
                PartyIDExecutingTrader = ETIReadUInt32(eciBinaryReader)
                PartyIDEnteringTrader = ETIReadUInt32(eciBinaryReader)
                Dim legExecCount As UShort? = ETIReadCounter16(eciBinaryReader)
                ExecRestatementReason = ETIReadUInt16(eciBinaryReader)
                PartyIDEnteringFirm = ETIReadUInt8(eciBinaryReader)
                ProductComplex = ETIReadUInt8(eciBinaryReader)
                OrdStatus = ETIReadChar(eciBinaryReader)
                ExecType = ETIReadChar(eciBinaryReader)
                Side = ETIReadUInt8(eciBinaryReader)
                OrdType = ETIReadUInt8(eciBinaryReader)
                TradingCapacity = ETIReadUInt8(eciBinaryReader)
                TimeInForce = ETIReadUInt8(eciBinaryReader)
                ExecInst = ETIReadUInt8(eciBinaryReader)
                TradingSessionSubID = ETIReadUInt8(eciBinaryReader)
                ApplSeqIndicator = ETIReadUInt8(eciBinaryReader)
                Account = ETIReadString(eciBinaryReader, 2)
                PartyIDPositionAccount = ETIReadString(eciBinaryReader, 32)
                PositionEffect = ETIReadChar(eciBinaryReader)
                PartyIDTakeUpTradingFirm = ETIReadString(eciBinaryReader, 5)
                PartyIDOrderOriginationFirm = ETIReadString(eciBinaryReader, 7)
                PartyIDBeneficiary = ETIReadString(eciBinaryReader, 9)
                PartyIDLocationID = ETIReadString(eciBinaryReader, 2)
                CustOrderHandlingInst = ETIReadString(eciBinaryReader, 1)
                ComplianceText = ETIReadString(eciBinaryReader, 20)
                FreeText1 = ETIReadString(eciBinaryReader, 12)
                FreeText2 = ETIReadString(eciBinaryReader, 12)
                FreeText3 = ETIReadString(eciBinaryReader, 12)
                FIXClOrdID = ETIReadString(eciBinaryReader, 20)
                Dim fillCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Dim legOrdCount As Byte? = ETIReadCounter8(eciBinaryReader)
                ' The third 8-bit count is read directly after legOrdCount and held until the
                ' final loop.
                Dim orderEventCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Triggered = ETIReadUInt8(eciBinaryReader)
                Crossed = ETIReadUInt8(eciBinaryReader)
                ' A pad count of 1, against 2 in the branch for versions 70 to 91.
                ETIReadPad(eciBinaryReader, 1)

                ' Read repeating groups
                For i As Integer = 0 To Convert.ToInt32(legOrdCount) - 1
                    Dim legOrder As New ETILegOrd()
                    LegOrds.Add(legOrder)
                    legOrder.LegAccount = ETIReadString(eciBinaryReader, 2)
                    legOrder.LegPositionEffect = ETIReadChar(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 5)
                Next

                For i As Integer = 0 To Convert.ToInt32(fillCount) - 1
                    Dim fill As New ETIFill()
                    Fills.Add(fill)
                    fill.FillPx = ETIReadPriceType(eciBinaryReader)
                    fill.FillQty = ETIReadQty(eciBinaryReader)
                    fill.FillMatchID = ETIReadUInt32(eciBinaryReader)
                    fill.FillExecID = ETIReadInt32(eciBinaryReader)
                    fill.FillLiquidityInd = ETIReadUInt8(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 7)
                Next

                For i As Integer = 0 To Convert.ToInt32(legExecCount) - 1
                    Dim instrumentLegExec As New ETIInstrumentLegExec()
                    LegExecs.Add(instrumentLegExec)
                    instrumentLegExec.LegSecurityID = ETIReadInt64(eciBinaryReader)
                    instrumentLegExec.LegLastPx = ETIReadPriceType(eciBinaryReader)
                    instrumentLegExec.LegLastQty = ETIReadQty(eciBinaryReader)
                    instrumentLegExec.LegExecID = ETIReadInt32(eciBinaryReader)
                    instrumentLegExec.LegSide = ETIReadUInt8(eciBinaryReader)
                    instrumentLegExec.NoFillsIndex = ETIReadUInt8(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 2)
                Next

                ' Order events are read last. With an orderEventCount of 0 the loop body never
                ' runs and OrderEvents stays empty.
                For i As Integer = 0 To Convert.ToInt32(orderEventCount) - 1
                    Dim orderEvent As New ETIOrderEvent()
                    OrderEvents.Add(orderEvent)
                    orderEvent.OrderEventPx = ETIReadPriceType(eciBinaryReader)
                    orderEvent.OrderEventQty = ETIReadQty(eciBinaryReader)
                    orderEvent.OrderEventMatchID = ETIReadUInt32(eciBinaryReader)
                    orderEvent.OrderEventReason = ETIReadUInt8(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 3)
                Next

            ' The version 120 branch reads MassOrderReportID after MarketSegmentID and skips a
            ' closing pad count of 5. Everything else matches the branch for versions 100 to 111.
            Case 120
                ' Read RBC Header
                ReadRBCHeaderME(eciBinaryReader)

                ' Read fields in order specified
                OrderID = ETIReadUInt64(eciBinaryReader)
                ClOrdID = ETIReadUInt64(eciBinaryReader)
                OrigClOrdID = ETIReadUInt64(eciBinaryReader)
                SecurityID = ETIReadInt64(eciBinaryReader)
                ExecID = ETIReadUTCTimestamp(eciBinaryReader)
                TrdRegTSEntryTime = ETIReadUTCTimestamp(eciBinaryReader)
                TrdRegTSTimePriority = ETIReadUTCTimestamp(eciBinaryReader)
                Price = ETIReadPriceType(eciBinaryReader)
                LeavesQty = ETIReadQty(eciBinaryReader)
                CumQty = ETIReadQty(eciBinaryReader)
                CxlQty = ETIReadQty(eciBinaryReader)
                OrderQty = ETIReadQty(eciBinaryReader)
                StopPx = ETIReadPriceType(eciBinaryReader)
                MarketSegmentID = ETIReadInt32(eciBinaryReader)
                ' MassOrderReportID is read only here and in the branches for 121, 130, 131 and
                ' 140.
                MassOrderReportID = ETIReadUInt32(eciBinaryReader)
                ExpireDate = ETIReadLocalMktDate(eciBinaryReader)
                MatchInstCrossID = ETIReadUInt32(eciBinaryReader)
                PartyIDExecutingUnit = ETIReadUInt32(eciBinaryReader)
                PartyIDSessionID = ETIReadUInt32(eciBinaryReader)
                PartyIDExecutingTrader = ETIReadUInt32(eciBinaryReader)
                PartyIDEnteringTrader = ETIReadUInt32(eciBinaryReader)
                Dim legExecCount As UShort? = ETIReadCounter16(eciBinaryReader)
                ExecRestatementReason = ETIReadUInt16(eciBinaryReader)
                PartyIDEnteringFirm = ETIReadUInt8(eciBinaryReader)
                ProductComplex = ETIReadUInt8(eciBinaryReader)
                OrdStatus = ETIReadChar(eciBinaryReader)
                ExecType = ETIReadChar(eciBinaryReader)
                Side = ETIReadUInt8(eciBinaryReader)
                OrdType = ETIReadUInt8(eciBinaryReader)
                TradingCapacity = ETIReadUInt8(eciBinaryReader)
                TimeInForce = ETIReadUInt8(eciBinaryReader)
                ExecInst = ETIReadUInt8(eciBinaryReader)
                TradingSessionSubID = ETIReadUInt8(eciBinaryReader)
                ApplSeqIndicator = ETIReadUInt8(eciBinaryReader)
                Account = ETIReadString(eciBinaryReader, 2)
                PartyIDPositionAccount = ETIReadString(eciBinaryReader, 32)
                PositionEffect = ETIReadChar(eciBinaryReader)
                PartyIDTakeUpTradingFirm = ETIReadString(eciBinaryReader, 5)
                PartyIDOrderOriginationFirm = ETIReadString(eciBinaryReader, 7)
                PartyIDBeneficiary = ETIReadString(eciBinaryReader, 9)
                PartyIDLocationID = ETIReadString(eciBinaryReader, 2)
                CustOrderHandlingInst = ETIReadString(eciBinaryReader, 1)
                ComplianceText = ETIReadString(eciBinaryReader, 20)
                FreeText1 = ETIReadString(eciBinaryReader, 12)
                FreeText2 = ETIReadString(eciBinaryReader, 12)
                FreeText3 = ETIReadString(eciBinaryReader, 12)
                FIXClOrdID = ETIReadString(eciBinaryReader, 20)
                Dim fillCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Dim legOrdCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Dim orderEventCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Triggered = ETIReadUInt8(eciBinaryReader)
                Crossed = ETIReadUInt8(eciBinaryReader)
                ' A pad count of 5 for version 120.
                ETIReadPad(eciBinaryReader, 5)

                ' Read repeating groups
                For i As Integer = 0 To Convert.ToInt32(legOrdCount) - 1
                    Dim legOrder As New ETILegOrd()
                    LegOrds.Add(legOrder)
                    legOrder.LegAccount = ETIReadString(eciBinaryReader, 2)
                    legOrder.LegPositionEffect = ETIReadChar(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 5)
                Next

                For i As Integer = 0 To Convert.ToInt32(fillCount) - 1
                    Dim fill As New ETIFill()
                    Fills.Add(fill)
                    fill.FillPx = ETIReadPriceType(eciBinaryReader)
                    fill.FillQty = ETIReadQty(eciBinaryReader)
                    fill.FillMatchID = ETIReadUInt32(eciBinaryReader)
                    fill.FillExecID = ETIReadInt32(eciBinaryReader)
                    fill.FillLiquidityInd = ETIReadUInt8(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 7)
                Next

                For i As Integer = 0 To Convert.ToInt32(legExecCount) - 1
                    Dim instrumentLegExec As New ETIInstrumentLegExec()
                    LegExecs.Add(instrumentLegExec)
                    instrumentLegExec.LegSecurityID = ETIReadInt64(eciBinaryReader)
                    instrumentLegExec.LegLastPx = ETIReadPriceType(eciBinaryReader)
                    instrumentLegExec.LegLastQty = ETIReadQty(eciBinaryReader)
                    instrumentLegExec.LegExecID = ETIReadInt32(eciBinaryReader)
                    instrumentLegExec.LegSide = ETIReadUInt8(eciBinaryReader)
                    instrumentLegExec.NoFillsIndex = ETIReadUInt8(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 2)
                Next

                For i As Integer = 0 To Convert.ToInt32(orderEventCount) - 1
                    Dim orderEvent As New ETIOrderEvent()
                    OrderEvents.Add(orderEvent)
                    orderEvent.OrderEventPx = ETIReadPriceType(eciBinaryReader)
                    orderEvent.OrderEventQty = ETIReadQty(eciBinaryReader)
                    orderEvent.OrderEventMatchID = ETIReadUInt32(eciBinaryReader)
                    orderEvent.OrderEventReason = ETIReadUInt8(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 3)
                Next

            ' The branch for versions 121, 130 and 140 reads SelfMatchPreventionInstruction after
            ' PartyIDEnteringFirm and skips a closing pad count of 4. Every other read matches
            ' version 120.
            Case 121, 130, 140
                ' Read RBC Header
                ReadRBCHeaderME(eciBinaryReader)

                ' Read fields in order specified
                OrderID = ETIReadUInt64(eciBinaryReader)
                ClOrdID = ETIReadUInt64(eciBinaryReader)
                OrigClOrdID = ETIReadUInt64(eciBinaryReader)
                SecurityID = ETIReadInt64(eciBinaryReader)
                ExecID = ETIReadUTCTimestamp(eciBinaryReader)
                TrdRegTSEntryTime = ETIReadUTCTimestamp(eciBinaryReader)
                TrdRegTSTimePriority = ETIReadUTCTimestamp(eciBinaryReader)
                Price = ETIReadPriceType(eciBinaryReader)
                LeavesQty = ETIReadQty(eciBinaryReader)
                CumQty = ETIReadQty(eciBinaryReader)
                CxlQty = ETIReadQty(eciBinaryReader)
                OrderQty = ETIReadQty(eciBinaryReader)
                StopPx = ETIReadPriceType(eciBinaryReader)
                MarketSegmentID = ETIReadInt32(eciBinaryReader)
                MassOrderReportID = ETIReadUInt32(eciBinaryReader)
                ExpireDate = ETIReadLocalMktDate(eciBinaryReader)
                MatchInstCrossID = ETIReadUInt32(eciBinaryReader)
                PartyIDExecutingUnit = ETIReadUInt32(eciBinaryReader)
                PartyIDSessionID = ETIReadUInt32(eciBinaryReader)
                PartyIDExecutingTrader = ETIReadUInt32(eciBinaryReader)
                PartyIDEnteringTrader = ETIReadUInt32(eciBinaryReader)
                Dim legExecCount As UShort? = ETIReadCounter16(eciBinaryReader)
                ExecRestatementReason = ETIReadUInt16(eciBinaryReader)
                PartyIDEnteringFirm = ETIReadUInt8(eciBinaryReader)
                ' SelfMatchPreventionInstruction is a plain Byte, so the nullable result of
                ' ETIReadUInt8 is unwrapped here. If the helper returns Nothing, the field
                ' keeps its current value and the rest is still read. Only versions 121, 130,
                ' 131 and 140 overwrite the field; every other version leaves the value it
                ' already had, 100 after InitMessageData.
                SelfMatchPreventionInstruction = ETIReadUInt8(eciBinaryReader).GetValueOrDefault(SelfMatchPreventionInstruction)
                ProductComplex = ETIReadUInt8(eciBinaryReader)
                OrdStatus = ETIReadChar(eciBinaryReader)
                ExecType = ETIReadChar(eciBinaryReader)
                Side = ETIReadUInt8(eciBinaryReader)
                OrdType = ETIReadUInt8(eciBinaryReader)
                TradingCapacity = ETIReadUInt8(eciBinaryReader)
                TimeInForce = ETIReadUInt8(eciBinaryReader)
                ExecInst = ETIReadUInt8(eciBinaryReader)
                TradingSessionSubID = ETIReadUInt8(eciBinaryReader)
                ApplSeqIndicator = ETIReadUInt8(eciBinaryReader)
                Account = ETIReadString(eciBinaryReader, 2)
                PartyIDPositionAccount = ETIReadString(eciBinaryReader, 32)
                PositionEffect = ETIReadChar(eciBinaryReader)
                PartyIDTakeUpTradingFirm = ETIReadString(eciBinaryReader, 5)
                PartyIDOrderOriginationFirm = ETIReadString(eciBinaryReader, 7)
                PartyIDBeneficiary = ETIReadString(eciBinaryReader, 9)
                PartyIDLocationID = ETIReadString(eciBinaryReader, 2)
                CustOrderHandlingInst = ETIReadString(eciBinaryReader, 1)
                ComplianceText = ETIReadString(eciBinaryReader, 20)
                FreeText1 = ETIReadString(eciBinaryReader, 12)
                FreeText2 = ETIReadString(eciBinaryReader, 12)
                FreeText3 = ETIReadString(eciBinaryReader, 12)
                FIXClOrdID = ETIReadString(eciBinaryReader, 20)
                Dim fillCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Dim legOrdCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Dim orderEventCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Triggered = ETIReadUInt8(eciBinaryReader)
                Crossed = ETIReadUInt8(eciBinaryReader)
                ' A pad count of 4, matching the writer for versions 121, 130 and 140.
                ETIReadPad(eciBinaryReader, 4)

                ' Read repeating groups
                For i As Integer = 0 To Convert.ToInt32(legOrdCount) - 1
                    Dim legOrder As New ETILegOrd()
                    LegOrds.Add(legOrder)
                    legOrder.LegAccount = ETIReadString(eciBinaryReader, 2)
                    legOrder.LegPositionEffect = ETIReadChar(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 5)
                Next

                For i As Integer = 0 To Convert.ToInt32(fillCount) - 1
                    Dim fill As New ETIFill()
                    Fills.Add(fill)
                    fill.FillPx = ETIReadPriceType(eciBinaryReader)
                    fill.FillQty = ETIReadQty(eciBinaryReader)
                    fill.FillMatchID = ETIReadUInt32(eciBinaryReader)
                    fill.FillExecID = ETIReadInt32(eciBinaryReader)
                    fill.FillLiquidityInd = ETIReadUInt8(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 7)
                Next

                For i As Integer = 0 To Convert.ToInt32(legExecCount) - 1
                    Dim instrumentLegExec As New ETIInstrumentLegExec()
                    LegExecs.Add(instrumentLegExec)
                    instrumentLegExec.LegSecurityID = ETIReadInt64(eciBinaryReader)
                    instrumentLegExec.LegLastPx = ETIReadPriceType(eciBinaryReader)
                    instrumentLegExec.LegLastQty = ETIReadQty(eciBinaryReader)
                    instrumentLegExec.LegExecID = ETIReadInt32(eciBinaryReader)
                    instrumentLegExec.LegSide = ETIReadUInt8(eciBinaryReader)
                    instrumentLegExec.NoFillsIndex = ETIReadUInt8(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 2)
                Next

                For i As Integer = 0 To Convert.ToInt32(orderEventCount) - 1
                    Dim orderEvent As New ETIOrderEvent()
                    OrderEvents.Add(orderEvent)
                    orderEvent.OrderEventPx = ETIReadPriceType(eciBinaryReader)
                    orderEvent.OrderEventQty = ETIReadQty(eciBinaryReader)
                    orderEvent.OrderEventMatchID = ETIReadUInt32(eciBinaryReader)
                    orderEvent.OrderEventReason = ETIReadUInt8(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 3)
                Next

            ' The version 131 branch reads the same fields as the one for 121, 130 and 140 except
            ' FIXClOrdID. FIXClOrdID is never assigned here and keeps its previous value.
            Case 131
                ' Read RBC Header
                ReadRBCHeaderME(eciBinaryReader)

                ' Read fields in order specified
                OrderID = ETIReadUInt64(eciBinaryReader)
                ClOrdID = ETIReadUInt64(eciBinaryReader)
                OrigClOrdID = ETIReadUInt64(eciBinaryReader)
                SecurityID = ETIReadInt64(eciBinaryReader)
                ExecID = ETIReadUTCTimestamp(eciBinaryReader)
                TrdRegTSEntryTime = ETIReadUTCTimestamp(eciBinaryReader)
                TrdRegTSTimePriority = ETIReadUTCTimestamp(eciBinaryReader)
                Price = ETIReadPriceType(eciBinaryReader)
                LeavesQty = ETIReadQty(eciBinaryReader)
                CumQty = ETIReadQty(eciBinaryReader)
                CxlQty = ETIReadQty(eciBinaryReader)
                OrderQty = ETIReadQty(eciBinaryReader)
                StopPx = ETIReadPriceType(eciBinaryReader)
                MarketSegmentID = ETIReadInt32(eciBinaryReader)
                MassOrderReportID = ETIReadUInt32(eciBinaryReader)
                ExpireDate = ETIReadLocalMktDate(eciBinaryReader)
                MatchInstCrossID = ETIReadUInt32(eciBinaryReader)
                PartyIDExecutingUnit = ETIReadUInt32(eciBinaryReader)
                PartyIDSessionID = ETIReadUInt32(eciBinaryReader)
                PartyIDExecutingTrader = ETIReadUInt32(eciBinaryReader)
                PartyIDEnteringTrader = ETIReadUInt32(eciBinaryReader)
                Dim legExecCount As UShort? = ETIReadCounter16(eciBinaryReader)
                ExecRestatementReason = ETIReadUInt16(eciBinaryReader)
                PartyIDEnteringFirm = ETIReadUInt8(eciBinaryReader)
                ' Version 131 takes SelfMatchPreventionInstruction from the same slot as 121, 130
                ' and 140: after PartyIDEnteringFirm and before ProductComplex. The same unwrap
                ' applies, so a Nothing result keeps the current value.
                SelfMatchPreventionInstruction = ETIReadUInt8(eciBinaryReader).GetValueOrDefault(SelfMatchPreventionInstruction)
                ProductComplex = ETIReadUInt8(eciBinaryReader)
                OrdStatus = ETIReadChar(eciBinaryReader)
                ExecType = ETIReadChar(eciBinaryReader)
                Side = ETIReadUInt8(eciBinaryReader)
                OrdType = ETIReadUInt8(eciBinaryReader)
                TradingCapacity = ETIReadUInt8(eciBinaryReader)
                TimeInForce = ETIReadUInt8(eciBinaryReader)
                ExecInst = ETIReadUInt8(eciBinaryReader)
                TradingSessionSubID = ETIReadUInt8(eciBinaryReader)
                ApplSeqIndicator = ETIReadUInt8(eciBinaryReader)
                Account = ETIReadString(eciBinaryReader, 2)
                PartyIDPositionAccount = ETIReadString(eciBinaryReader, 32)
                PositionEffect = ETIReadChar(eciBinaryReader)
                PartyIDTakeUpTradingFirm = ETIReadString(eciBinaryReader, 5)
                PartyIDOrderOriginationFirm = ETIReadString(eciBinaryReader, 7)
                PartyIDBeneficiary = ETIReadString(eciBinaryReader, 9)
                PartyIDLocationID = ETIReadString(eciBinaryReader, 2)
                CustOrderHandlingInst = ETIReadString(eciBinaryReader, 1)
                ComplianceText = ETIReadString(eciBinaryReader, 20)
                FreeText1 = ETIReadString(eciBinaryReader, 12)
                FreeText2 = ETIReadString(eciBinaryReader, 12)
                FreeText3 = ETIReadString(eciBinaryReader, 12)
                ' The counts follow FreeText3 directly in version 131, because no FIXClOrdID is
                ' read in between.
                Dim fillCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Dim legOrdCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Dim orderEventCount As Byte? = ETIReadCounter8(eciBinaryReader)
                Triggered = ETIReadUInt8(eciBinaryReader)
                Crossed = ETIReadUInt8(eciBinaryReader)
                ' A pad count of 0 for version 131, matching the writer.
                ETIReadPad(eciBinaryReader, 0)

                ' Read repeating groups
                For i As Integer = 0 To Convert.ToInt32(legOrdCount) - 1
                    Dim legOrder As New ETILegOrd()
                    LegOrds.Add(legOrder)
                    legOrder.LegAccount = ETIReadString(eciBinaryReader, 2)
                    legOrder.LegPositionEffect = ETIReadChar(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 5)
                Next

                For i As Integer = 0 To Convert.ToInt32(fillCount) - 1
                    Dim fill As New ETIFill()
                    Fills.Add(fill)
                    fill.FillPx = ETIReadPriceType(eciBinaryReader)
                    fill.FillQty = ETIReadQty(eciBinaryReader)
                    fill.FillMatchID = ETIReadUInt32(eciBinaryReader)
                    fill.FillExecID = ETIReadInt32(eciBinaryReader)
                    fill.FillLiquidityInd = ETIReadUInt8(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 7)
                Next

                For i As Integer = 0 To Convert.ToInt32(legExecCount) - 1
                    Dim instrumentLegExec As New ETIInstrumentLegExec()
                    LegExecs.Add(instrumentLegExec)
                    instrumentLegExec.LegSecurityID = ETIReadInt64(eciBinaryReader)
                    instrumentLegExec.LegLastPx = ETIReadPriceType(eciBinaryReader)
                    instrumentLegExec.LegLastQty = ETIReadQty(eciBinaryReader)
                    instrumentLegExec.LegExecID = ETIReadInt32(eciBinaryReader)
                    instrumentLegExec.LegSide = ETIReadUInt8(eciBinaryReader)
                    instrumentLegExec.NoFillsIndex = ETIReadUInt8(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 2)
                Next

                For i As Integer = 0 To Convert.ToInt32(orderEventCount) - 1
                    Dim orderEvent As New ETIOrderEvent()
                    OrderEvents.Add(orderEvent)
                    orderEvent.OrderEventPx = ETIReadPriceType(eciBinaryReader)
                    orderEvent.OrderEventQty = ETIReadQty(eciBinaryReader)
                    orderEvent.OrderEventMatchID = ETIReadUInt32(eciBinaryReader)
                    orderEvent.OrderEventReason = ETIReadUInt8(eciBinaryReader)
                    ETIReadPad(eciBinaryReader, 3)
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Builds an XML trace that does not depend on MessageVersion: a root element named after
    ''' MessageType, the RBC header from TraceRBCHeaderME, one attribute per field, then one child
    ''' element per group item in wire order. Fields the current version does not carry are still
    ''' passed, with whatever values they hold.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New System.Xml.XmlDocument()
        Dim rootNode As System.Xml.XmlNode

        ' The root element is named after the MessageType value and created with an empty
        ' namespace.
        rootNode = xmlDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        xmlDoc.AppendChild(rootNode)

        ' Trace RBC Header
        TraceRBCHeaderME(rootNode)

        ' Trace fields
        XMLUtil.SaveAttribute(rootNode, "OrderID", OrderID)
        ' Attributes are saved in roughly wire order, but every field appears whatever the
        ' version, so the set of attributes is the same for every message.
        XMLUtil.SaveAttribute(rootNode, "ClOrdID", ClOrdID)
        XMLUtil.SaveAttribute(rootNode, "OrigClOrdID", OrigClOrdID)
        XMLUtil.SaveAttribute(rootNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(rootNode, "ExecID", ExecID)
        XMLUtil.SaveAttribute(rootNode, "TrdRegTSEntryTime", TrdRegTSEntryTime)
        XMLUtil.SaveAttribute(rootNode, "TrdRegTSTimePriority", TrdRegTSTimePriority)
        XMLUtil.SaveAttribute(rootNode, "Price", Price)
        XMLUtil.SaveAttribute(rootNode, "StopPx", StopPx)
        XMLUtil.SaveAttribute(rootNode, "MarketSegmentID", MarketSegmentID)
        ' MassOrderReportID is passed even though only versions 120, 121, 130, 131 and 140 carry
        ' it.
        XMLUtil.SaveAttribute(rootNode, "MassOrderReportID", MassOrderReportID)
        XMLUtil.SaveAttribute(rootNode, "LeavesQty", LeavesQty)
        XMLUtil.SaveAttribute(rootNode, "CumQty", CumQty)
        XMLUtil.SaveAttribute(rootNode, "CxlQty", CxlQty)
        XMLUtil.SaveAttribute(rootNode, "OrderQty", OrderQty)
        XMLUtil.SaveAttribute(rootNode, "ExpireDate", ExpireDate)
        XMLUtil.SaveAttribute(rootNode, "MatchInstCrossID", MatchInstCrossID)
        XMLUtil.SaveAttribute(rootNode, "PartyIDExecutingUnit", PartyIDExecutingUnit)
        XMLUtil.SaveAttribute(rootNode, "PartyIDSessionID", PartyIDSessionID)
        XMLUtil.SaveAttribute(rootNode, "PartyIDExecutingTrader", PartyIDExecutingTrader)
        XMLUtil.SaveAttribute(rootNode, "PartyIDEnteringTrader", PartyIDEnteringTrader)
        XMLUtil.SaveAttribute(rootNode, "ExecRestatementReason", ExecRestatementReason)
        XMLUtil.SaveAttribute(rootNode, "PartyIDEnteringFirm", PartyIDEnteringFirm)
        ' Unlike the nullable fields around it, SelfMatchPreventionInstruction always has a value,
        ' so it is passed as a plain Byte.
        XMLUtil.SaveAttribute(rootNode, "SelfMatchPreventionInstruction", SelfMatchPreventionInstruction)
        XMLUtil.SaveAttribute(rootNode, "ProductComplex", ProductComplex)
        XMLUtil.SaveAttribute(rootNode, "OrdStatus", OrdStatus)
        XMLUtil.SaveAttribute(rootNode, "ExecType", ExecType)
        XMLUtil.SaveAttribute(rootNode, "Side", Side)
        XMLUtil.SaveAttribute(rootNode, "OrdType", OrdType)
        XMLUtil.SaveAttribute(rootNode, "TradingCapacity", TradingCapacity)
        XMLUtil.SaveAttribute(rootNode, "TimeInForce", TimeInForce)
        XMLUtil.SaveAttribute(rootNode, "ExecInst", ExecInst)
        XMLUtil.SaveAttribute(rootNode, "TradingSessionSubID", TradingSessionSubID)
        XMLUtil.SaveAttribute(rootNode, "ApplSeqIndicator", ApplSeqIndicator)
        XMLUtil.SaveAttribute(rootNode, "Account", Account)
        XMLUtil.SaveAttribute(rootNode, "PositionEffect", PositionEffect)
        XMLUtil.SaveAttribute(rootNode, "PartyIDTakeUpTradingFirm", PartyIDTakeUpTradingFirm)
        XMLUtil.SaveAttribute(rootNode, "PartyIDOrderOriginationFirm", PartyIDOrderOriginationFirm)
        XMLUtil.SaveAttribute(rootNode, "PartyIDBeneficiary", PartyIDBeneficiary)
        XMLUtil.SaveAttribute(rootNode, "PartyIDLocationID", PartyIDLocationID)
        XMLUtil.SaveAttribute(rootNode, "CustOrderHandlingInst", CustOrderHandlingInst)
        ' Both RegulatoryText and ComplianceText are passed; after a parse, at most one of them
        ' comes from the wire.
        XMLUtil.SaveAttribute(rootNode, "RegulatoryText", RegulatoryText)
        XMLUtil.SaveAttribute(rootNode, "ComplianceText", ComplianceText)
        XMLUtil.SaveAttribute(rootNode, "PartyIDPositionAccount", PartyIDPositionAccount)
        XMLUtil.SaveAttribute(rootNode, "FreeText1", FreeText1)
        XMLUtil.SaveAttribute(rootNode, "FreeText2", FreeText2)
        XMLUtil.SaveAttribute(rootNode, "FreeText3", FreeText3)
        XMLUtil.SaveAttribute(rootNode, "FIXClOrdID", FIXClOrdID)
        XMLUtil.SaveAttribute(rootNode, "Triggered", Triggered)
        XMLUtil.SaveAttribute(rootNode, "Crossed", Crossed)

        ' Trace repeating groups
        For Each legOrder In LegOrds
            ' Each leg order becomes its own LegOrd child of the root, added after all the root
            ' attributes.
            Dim legOrdNode As System.Xml.XmlNode = xmlDoc.CreateNode(System.Xml.XmlNodeType.Element, "LegOrd", "")
            rootNode.AppendChild(legOrdNode)
            XMLUtil.SaveAttribute(legOrdNode, "LegAccount", legOrder.LegAccount)
            XMLUtil.SaveAttribute(legOrdNode, "LegPositionEffect", legOrder.LegPositionEffect)
        Next

        ' Fill children follow the leg order children, the same order the groups have on the wire.
        For Each fill In Fills
            Dim fillNode As System.Xml.XmlNode = xmlDoc.CreateNode(System.Xml.XmlNodeType.Element, "Fill", "")
            rootNode.AppendChild(fillNode)
            XMLUtil.SaveAttribute(fillNode, "FillPx", fill.FillPx)
            XMLUtil.SaveAttribute(fillNode, "FillQty", fill.FillQty)
            XMLUtil.SaveAttribute(fillNode, "FillMatchID", fill.FillMatchID)
            XMLUtil.SaveAttribute(fillNode, "FillExecID", fill.FillExecID)
            XMLUtil.SaveAttribute(fillNode, "FillLiquidityInd", fill.FillLiquidityInd)
        Next

        ' Leg execution children come third, again following the wire order rather than the order
        ' the counters were written in.
        For Each instrumentLegExec In LegExecs
            Dim legExecNode As System.Xml.XmlNode = xmlDoc.CreateNode(System.Xml.XmlNodeType.Element, "InstrumentLegExec", "")
            rootNode.AppendChild(legExecNode)
            XMLUtil.SaveAttribute(legExecNode, "LegSecurityID", instrumentLegExec.LegSecurityID)
            XMLUtil.SaveAttribute(legExecNode, "LegLastPx", instrumentLegExec.LegLastPx)
            XMLUtil.SaveAttribute(legExecNode, "LegLastQty", instrumentLegExec.LegLastQty)
            XMLUtil.SaveAttribute(legExecNode, "LegExecID", instrumentLegExec.LegExecID)
            XMLUtil.SaveAttribute(legExecNode, "LegSide", instrumentLegExec.LegSide)
            XMLUtil.SaveAttribute(legExecNode, "NoFillsIndex", instrumentLegExec.NoFillsIndex)
        Next

        ' OrderEvent children appear only when the list has items; after a parse, that means
        ' version 100 or later.
        For Each orderEvent In OrderEvents
            Dim orderEventNode As System.Xml.XmlNode = xmlDoc.CreateNode(System.Xml.XmlNodeType.Element, "OrderEvent", "")
            rootNode.AppendChild(orderEventNode)
            XMLUtil.SaveAttribute(orderEventNode, "OrderEventPx", orderEvent.OrderEventPx)
            XMLUtil.SaveAttribute(orderEventNode, "OrderEventQty", orderEvent.OrderEventQty)
            XMLUtil.SaveAttribute(orderEventNode, "OrderEventMatchID", orderEvent.OrderEventMatchID)
            XMLUtil.SaveAttribute(orderEventNode, "OrderEventReason", orderEvent.OrderEventReason)
        Next

        ' Returns the root element's outer XML. There is no XML declaration, because only the root
        ' node is serialised.
        Return rootNode.OuterXml
    End Function

End Class
