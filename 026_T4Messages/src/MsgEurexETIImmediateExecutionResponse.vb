' Converts an immediate-execution response between its field values, a versioned binary layout and
' an XML trace. BuildMessageBytes and ParseMessageBytes each switch on MessageVersion and walk the
' same layout in the same order. The order is the response header, the fixed scalar block, the
' group counters and padding, then the fill entries and leg execution entries, plus order event
' entries for the version group starting at 100. The public fields and the three lists are the
' shared state: building reads them, parsing overwrites them, and BuildMessageXML renders them
' without regard to version. A version that matches no case builds an empty byte array, and
' parsing it leaves the scalars untouched while the lists still end up empty.
Imports System
Imports System.IO
Imports T4.Core
Imports System.Text
Imports System.Collections.Generic
Imports System.Collections.Concurrent

'****************************************************************************************************************************************
'*** Partial Message Classes
'****************************************************************************************************************************************
''' <summary>
''' MsgEurexETIImmediateExecutionResponse
''' </summary>
<Global.System.CLSCompliant(False)> _
Partial Public Class MsgEurexETIImmediateExecutionResponse
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Every scalar is a Nullable so that a field the current version does not carry can stay
    ''' without a value. InitMessageData puts each one back into that empty state, and parsing only
    ''' assigns the fields present in the matching layout.
    ''' </summary>
    Public OrderID As Nullable(Of UInt64)
    Public ClOrdID As Nullable(Of UInt64)
    Public OrigClOrdID As Nullable(Of UInt64)
    Public SecurityID As Nullable(Of Int64)
    Public ExecID As Nullable(Of DateTime)
    Public TrdRegTSEntryTime As Nullable(Of DateTime)
    Public TrdRegTSTimePriority As Nullable(Of DateTime)
    ''' <summary>
    ''' MarketSegmentID sits right after TrdRegTSTimePriority in the layouts up to version 61, and
    ''' after CxlQty in the layouts from version 70 on, in both the writer and the reader.
    ''' </summary>
    Public MarketSegmentID As Nullable(Of Int32)
    Public LeavesQty As Nullable(Of Double)
    Public CumQty As Nullable(Of Double)
    Public CxlQty As Nullable(Of Double)
    ''' <summary>
    ''' ExecRestatementReason follows the leg counter in every layout and is the first field of the
    ''' fixed block that ends with the pad bytes before the repeating entries.
    ''' </summary>
    Public ExecRestatementReason As Nullable(Of UInt16)
    ''' <summary>
    ''' Side is only part of the binary layout from version 50 on. Earlier versions neither write
    ''' nor read it, so after parsing such a version it keeps whatever value it held before.
    ''' </summary>
    Public Side As Nullable(Of Byte)
    Public ProductComplex As Nullable(Of Byte)
    Public OrdStatus As Nullable(Of Char)
    Public ExecType As Nullable(Of Char)
    Public Triggered As Nullable(Of Byte)
    ''' <summary>
    ''' Crossed appears in the layout from version 30 on, placed directly after Triggered. Versions
    ''' 1, 2 and 25 skip it entirely.
    ''' </summary>
    Public Crossed As Nullable(Of Byte)
    ''' <summary>
    ''' TransactionDelayIndicator appears from version 70 on, directly after Crossed and before the
    ''' fill counter.
    ''' </summary>
    Public TransactionDelayIndicator As Nullable(Of Byte)
    ''' <summary>
    ''' Fills travel behind an 8-bit counter, so Convert.ToByte in BuildMessageBytes throws an
    ''' OverflowException once the list holds more than 255 entries.
    ''' </summary>
    Public Fills As List(Of ETIFill)
    ''' <summary>
    ''' LegExecs use a 16-bit counter, allowing up to 65535 entries before Convert.ToUInt16
    ''' overflows. Their entries follow the fill entries on the wire even though their counter is
    ''' written before the fill counter.
    ''' </summary>
    Public LegExecs As List(Of ETIInstrumentLegExec)
    ''' <summary>
    ''' OrderEvents are only written and read by the version group that starts at 100. Other
    ''' versions ignore the list when building and leave it empty after parsing.
    ''' </summary>
    Public OrderEvents As List(Of ETIOrderEvent)

    ''' <summary>
    ''' Creates a message tagged with the EurexETIImmediateExecutionResponse type and the Order
    ''' category. In the code here the lists are only assigned by InitMessageData and
    ''' ParseMessageBytes, not by this constructor.
    ''' </summary>
    Public Sub New()
    MyBase.New(MessageType.EurexETIImmediateExecutionResponse, MessageCategory.Order)

    End Sub

    ''' <summary>
    ''' Passes the version number and the raw bytes to the base constructor, together with the same
    ''' fixed type and category that the parameterless constructor uses.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIImmediateExecutionResponse, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Calls the base implementation first, then gives every scalar a Nullable with no value and
    ''' each list a fresh empty instance. Because new lists are created rather than cleared, any
    ''' outside reference to an old list keeps its entries.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        OrderID = New Nullable(Of UInt64)
        ClOrdID = New Nullable(Of UInt64)
        OrigClOrdID = New Nullable(Of UInt64)
        SecurityID = New Nullable(Of Int64)
        ExecID = New Nullable(Of DateTime)
        TrdRegTSEntryTime = New Nullable(Of DateTime)
        TrdRegTSTimePriority = New Nullable(Of DateTime)
        MarketSegmentID = New Nullable(Of Int32)
        LeavesQty = New Nullable(Of Double)
        CumQty = New Nullable(Of Double)
        CxlQty = New Nullable(Of Double)
        ExecRestatementReason = New Nullable(Of UInt16)
        Side = New Nullable(Of Byte)
        ProductComplex = New Nullable(Of Byte)
        OrdStatus = New Nullable(Of Char)
        ExecType = New Nullable(Of Char)
        Triggered = New Nullable(Of Byte)
        Crossed = New Nullable(Of Byte)
        TransactionDelayIndicator = New Nullable(Of Byte)
        Fills = New List(Of ETIFill)
        LegExecs = New List(Of ETIInstrumentLegExec)
        OrderEvents = New List(Of ETIOrderEvent)

    End Sub

    ''' <summary>
    ''' Serializes the fields into the layout of the current MessageVersion. Each counter is taken
    ''' from its list's Count at this moment, and the loops then write exactly that many entries, so
    ''' the counters and the written entries always agree.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moMemoryStream As MemoryStream = New MemoryStream()
        ' The UTF8 encoding only affects character and string writes made through the writer
        ' itself. Every write in this method goes through the ETIWrite helpers.
        Dim mbBinaryWriter As BinaryWriter = New BinaryWriter(moMemoryStream, Encoding.UTF8)
        ' MessageVersion is read once, so every case test runs against the same value.
        Dim iVersion As Int16 = MessageVersion

        ' Several versions share one layout. For example, 25 is written exactly like 2, and 61
        ' exactly like 50. A version listed in no case, such as 3, writes nothing, and the method
        ' returns an empty array.
        Select Case iVersion
            Case 1
                ' The response header comes first in every layout, and the body fields follow it
                ' directly in the order below.
                Me.WriteResponseHeaderME(mbBinaryWriter)
                Me.ETIWriteUInt64(mbBinaryWriter, OrderID)
                Me.ETIWriteUInt64(mbBinaryWriter, ClOrdID)
                Me.ETIWriteUInt64(mbBinaryWriter, OrigClOrdID)
                Me.ETIWriteInt64(mbBinaryWriter, SecurityID)
                ' ExecID is held as a DateTime and goes through the same UTC timestamp helper as
                ' the two TrdRegTS time fields that follow it.
                Me.ETIWriteUTCTimestamp(mbBinaryWriter, ExecID)
                Me.ETIWriteUTCTimestamp(mbBinaryWriter, TrdRegTSEntryTime)
                Me.ETIWriteUTCTimestamp(mbBinaryWriter, TrdRegTSTimePriority)
                Me.ETIWriteInt32(mbBinaryWriter, MarketSegmentID)
                Me.ETIWriteQty(mbBinaryWriter, LeavesQty)
                Me.ETIWriteQty(mbBinaryWriter, CumQty)
                Me.ETIWriteQty(mbBinaryWriter, CxlQty)
                ' The leg counter is written ahead of the fill counter, but the leg entries come
                ' after the fill entries. ParseMessageBytes keeps the counter in NoLegs until the
                ' fills are read, so the writer and the reader must keep this order.
                Me.ETIWriteCounter16(mbBinaryWriter, Convert.ToUInt16(LegExecs.Count))
                Me.ETIWriteUInt16(mbBinaryWriter, ExecRestatementReason)
                Me.ETIWriteUInt8(mbBinaryWriter, ProductComplex)
                Me.ETIWriteChar(mbBinaryWriter, OrdStatus)
                Me.ETIWriteChar(mbBinaryWriter, ExecType)
                Me.ETIWriteUInt8(mbBinaryWriter, Triggered)
                ' For three fills this writes 3, and exactly three fill entries follow after the
                ' pad.
                Me.ETIWriteCounter8(mbBinaryWriter, Convert.ToByte(Fills.Count))
                ' Seven pad bytes close the fixed block in this layout. Later layouts shrink this
                ' pad as they insert fields in front of it.
                Me.ETIWritePad(mbBinaryWriter, 7)
                ' Each fill entry holds price, quantity, match ID, exec ID and liquidity
                ' indicator, followed by 3 pad bytes in this layout.
                For Each loFill As ETIFill In Fills
                    Me.ETIWritePriceType(mbBinaryWriter, loFill.FillPx)
                    Me.ETIWriteQty(mbBinaryWriter, loFill.FillQty)
                    Me.ETIWriteUInt32(mbBinaryWriter, loFill.FillMatchID)
                    Me.ETIWriteInt32(mbBinaryWriter, loFill.FillExecID)
                    Me.ETIWriteUInt8(mbBinaryWriter, loFill.FillLiquidityInd)
                    Me.ETIWritePad(mbBinaryWriter, 3)
                Next loFill
                ' Each leg entry holds security ID, price, quantity and exec ID, then the leg
                ' side, the NoFillsIndex byte and 6 pad bytes in this layout.
                For Each loInstrumentLegExec As ETIInstrumentLegExec In LegExecs
                    Me.ETIWriteInt64(mbBinaryWriter, loInstrumentLegExec.LegSecurityID)
                    Me.ETIWritePriceType(mbBinaryWriter, loInstrumentLegExec.LegLastPx)
                    Me.ETIWriteQty(mbBinaryWriter, loInstrumentLegExec.LegLastQty)
                    Me.ETIWriteInt32(mbBinaryWriter, loInstrumentLegExec.LegExecID)
                    Me.ETIWriteUInt8(mbBinaryWriter, loInstrumentLegExec.LegSide)
                    Me.ETIWriteUInt8(mbBinaryWriter, loInstrumentLegExec.NoFillsIndex)
                    Me.ETIWritePad(mbBinaryWriter, 6)
                Next loInstrumentLegExec
            ' Versions 2 and 25 use the same layout as version 1, field for field and pad for pad.
            Case 2, 25
                Me.WriteResponseHeaderME(mbBinaryWriter)
                Me.ETIWriteUInt64(mbBinaryWriter, OrderID)
                Me.ETIWriteUInt64(mbBinaryWriter, ClOrdID)
                Me.ETIWriteUInt64(mbBinaryWriter, OrigClOrdID)
                Me.ETIWriteInt64(mbBinaryWriter, SecurityID)
                Me.ETIWriteUTCTimestamp(mbBinaryWriter, ExecID)
                Me.ETIWriteUTCTimestamp(mbBinaryWriter, TrdRegTSEntryTime)
                Me.ETIWriteUTCTimestamp(mbBinaryWriter, TrdRegTSTimePriority)
                Me.ETIWriteInt32(mbBinaryWriter, MarketSegmentID)
                Me.ETIWriteQty(mbBinaryWriter, LeavesQty)
                Me.ETIWriteQty(mbBinaryWriter, CumQty)
                Me.ETIWriteQty(mbBinaryWriter, CxlQty)
                Me.ETIWriteCounter16(mbBinaryWriter, Convert.ToUInt16(LegExecs.Count))
                Me.ETIWriteUInt16(mbBinaryWriter, ExecRestatementReason)
                Me.ETIWriteUInt8(mbBinaryWriter, ProductComplex)
                Me.ETIWriteChar(mbBinaryWriter, OrdStatus)
                Me.ETIWriteChar(mbBinaryWriter, ExecType)
                Me.ETIWriteUInt8(mbBinaryWriter, Triggered)
                Me.ETIWriteCounter8(mbBinaryWriter, Convert.ToByte(Fills.Count))
                Me.ETIWritePad(mbBinaryWriter, 7)
                For Each loFill As ETIFill In Fills
                    Me.ETIWritePriceType(mbBinaryWriter, loFill.FillPx)
                    Me.ETIWriteQty(mbBinaryWriter, loFill.FillQty)
                    Me.ETIWriteUInt32(mbBinaryWriter, loFill.FillMatchID)
                    Me.ETIWriteInt32(mbBinaryWriter, loFill.FillExecID)
                    Me.ETIWriteUInt8(mbBinaryWriter, loFill.FillLiquidityInd)
                    Me.ETIWritePad(mbBinaryWriter, 3)
                Next loFill
                For Each loInstrumentLegExec As ETIInstrumentLegExec In LegExecs
                    Me.ETIWriteInt64(mbBinaryWriter, loInstrumentLegExec.LegSecurityID)
                    Me.ETIWritePriceType(mbBinaryWriter, loInstrumentLegExec.LegLastPx)
                    Me.ETIWriteQty(mbBinaryWriter, loInstrumentLegExec.LegLastQty)
                    Me.ETIWriteInt32(mbBinaryWriter, loInstrumentLegExec.LegExecID)
                    Me.ETIWriteUInt8(mbBinaryWriter, loInstrumentLegExec.LegSide)
                    Me.ETIWriteUInt8(mbBinaryWriter, loInstrumentLegExec.NoFillsIndex)
                    Me.ETIWritePad(mbBinaryWriter, 6)
                Next loInstrumentLegExec
            ' Versions 30 and 40 match version 2, except that Crossed follows Triggered and the
            ' pad before the entries drops from 7 to 6.
            Case 30, 40
                Me.WriteResponseHeaderME(mbBinaryWriter)
                Me.ETIWriteUInt64(mbBinaryWriter, OrderID)
                Me.ETIWriteUInt64(mbBinaryWriter, ClOrdID)
                Me.ETIWriteUInt64(mbBinaryWriter, OrigClOrdID)
                Me.ETIWriteInt64(mbBinaryWriter, SecurityID)
                Me.ETIWriteUTCTimestamp(mbBinaryWriter, ExecID)
                Me.ETIWriteUTCTimestamp(mbBinaryWriter, TrdRegTSEntryTime)
                Me.ETIWriteUTCTimestamp(mbBinaryWriter, TrdRegTSTimePriority)
                Me.ETIWriteInt32(mbBinaryWriter, MarketSegmentID)
                Me.ETIWriteQty(mbBinaryWriter, LeavesQty)
                Me.ETIWriteQty(mbBinaryWriter, CumQty)
                Me.ETIWriteQty(mbBinaryWriter, CxlQty)
                Me.ETIWriteCounter16(mbBinaryWriter, Convert.ToUInt16(LegExecs.Count))
                Me.ETIWriteUInt16(mbBinaryWriter, ExecRestatementReason)
                Me.ETIWriteUInt8(mbBinaryWriter, ProductComplex)
                Me.ETIWriteChar(mbBinaryWriter, OrdStatus)
                Me.ETIWriteChar(mbBinaryWriter, ExecType)
                Me.ETIWriteUInt8(mbBinaryWriter, Triggered)
                Me.ETIWriteUInt8(mbBinaryWriter, Crossed)
                Me.ETIWriteCounter8(mbBinaryWriter, Convert.ToByte(Fills.Count))
                ' One pad byte fewer than in version 2, offsetting the inserted Crossed field.
                Me.ETIWritePad(mbBinaryWriter, 6)
                For Each loFill As ETIFill In Fills
                    Me.ETIWritePriceType(mbBinaryWriter, loFill.FillPx)
                    Me.ETIWriteQty(mbBinaryWriter, loFill.FillQty)
                    Me.ETIWriteUInt32(mbBinaryWriter, loFill.FillMatchID)
                    Me.ETIWriteInt32(mbBinaryWriter, loFill.FillExecID)
                    Me.ETIWriteUInt8(mbBinaryWriter, loFill.FillLiquidityInd)
                    Me.ETIWritePad(mbBinaryWriter, 3)
                Next loFill
                For Each loInstrumentLegExec As ETIInstrumentLegExec In LegExecs
                    Me.ETIWriteInt64(mbBinaryWriter, loInstrumentLegExec.LegSecurityID)
                    Me.ETIWritePriceType(mbBinaryWriter, loInstrumentLegExec.LegLastPx)
                    Me.ETIWriteQty(mbBinaryWriter, loInstrumentLegExec.LegLastQty)
                    Me.ETIWriteInt32(mbBinaryWriter, loInstrumentLegExec.LegExecID)
                    Me.ETIWriteUInt8(mbBinaryWriter, loInstrumentLegExec.LegSide)
                    Me.ETIWriteUInt8(mbBinaryWriter, loInstrumentLegExec.NoFillsIndex)
                    Me.ETIWritePad(mbBinaryWriter, 6)
                Next loInstrumentLegExec
            ' Versions 50, 60 and 61 take the version 30 layout and add Side between
            ' ExecRestatementReason and ProductComplex. The pad after the fill counter drops to 5.
            Case 50, 60, 61
                Me.WriteResponseHeaderME(mbBinaryWriter)
                Me.ETIWriteUInt64(mbBinaryWriter, OrderID)
                Me.ETIWriteUInt64(mbBinaryWriter, ClOrdID)
                Me.ETIWriteUInt64(mbBinaryWriter, OrigClOrdID)
                Me.ETIWriteInt64(mbBinaryWriter, SecurityID)
                Me.ETIWriteUTCTimestamp(mbBinaryWriter, ExecID)
                Me.ETIWriteUTCTimestamp(mbBinaryWriter, TrdRegTSEntryTime)
                Me.ETIWriteUTCTimestamp(mbBinaryWriter, TrdRegTSTimePriority)
                Me.ETIWriteInt32(mbBinaryWriter, MarketSegmentID)
                Me.ETIWriteQty(mbBinaryWriter, LeavesQty)
                Me.ETIWriteQty(mbBinaryWriter, CumQty)
                Me.ETIWriteQty(mbBinaryWriter, CxlQty)
                Me.ETIWriteCounter16(mbBinaryWriter, Convert.ToUInt16(LegExecs.Count))
                Me.ETIWriteUInt16(mbBinaryWriter, ExecRestatementReason)
                Me.ETIWriteUInt8(mbBinaryWriter, Side)
                Me.ETIWriteUInt8(mbBinaryWriter, ProductComplex)
                Me.ETIWriteChar(mbBinaryWriter, OrdStatus)
                Me.ETIWriteChar(mbBinaryWriter, ExecType)
                Me.ETIWriteUInt8(mbBinaryWriter, Triggered)
                Me.ETIWriteUInt8(mbBinaryWriter, Crossed)
                Me.ETIWriteCounter8(mbBinaryWriter, Convert.ToByte(Fills.Count))
                Me.ETIWritePad(mbBinaryWriter, 5)
                For Each loFill As ETIFill In Fills
                    Me.ETIWritePriceType(mbBinaryWriter, loFill.FillPx)
                    Me.ETIWriteQty(mbBinaryWriter, loFill.FillQty)
                    Me.ETIWriteUInt32(mbBinaryWriter, loFill.FillMatchID)
                    Me.ETIWriteInt32(mbBinaryWriter, loFill.FillExecID)
                    Me.ETIWriteUInt8(mbBinaryWriter, loFill.FillLiquidityInd)
                    Me.ETIWritePad(mbBinaryWriter, 3)
                Next loFill
                For Each loInstrumentLegExec As ETIInstrumentLegExec In LegExecs
                    Me.ETIWriteInt64(mbBinaryWriter, loInstrumentLegExec.LegSecurityID)
                    Me.ETIWritePriceType(mbBinaryWriter, loInstrumentLegExec.LegLastPx)
                    Me.ETIWriteQty(mbBinaryWriter, loInstrumentLegExec.LegLastQty)
                    Me.ETIWriteInt32(mbBinaryWriter, loInstrumentLegExec.LegExecID)
                    Me.ETIWriteUInt8(mbBinaryWriter, loInstrumentLegExec.LegSide)
                    Me.ETIWriteUInt8(mbBinaryWriter, loInstrumentLegExec.NoFillsIndex)
                    Me.ETIWritePad(mbBinaryWriter, 6)
                Next loInstrumentLegExec
            ' From version 70 on, MarketSegmentID moves after CxlQty, and
            ' TransactionDelayIndicator follows Crossed. Fill entries end with 7 pad bytes instead
            ' of 3, and leg entries with 2 instead of 6.
            Case 70, 71, 80, 81, 90, 91
                Me.WriteResponseHeaderME(mbBinaryWriter)
                Me.ETIWriteUInt64(mbBinaryWriter, OrderID)
                Me.ETIWriteUInt64(mbBinaryWriter, ClOrdID)
                Me.ETIWriteUInt64(mbBinaryWriter, OrigClOrdID)
                Me.ETIWriteInt64(mbBinaryWriter, SecurityID)
                Me.ETIWriteUTCTimestamp(mbBinaryWriter, ExecID)
                Me.ETIWriteUTCTimestamp(mbBinaryWriter, TrdRegTSEntryTime)
                Me.ETIWriteUTCTimestamp(mbBinaryWriter, TrdRegTSTimePriority)
                ' The three quantities now come straight after the timestamps, with no
                ' MarketSegmentID between them.
                Me.ETIWriteQty(mbBinaryWriter, LeavesQty)
                Me.ETIWriteQty(mbBinaryWriter, CumQty)
                Me.ETIWriteQty(mbBinaryWriter, CxlQty)
                Me.ETIWriteInt32(mbBinaryWriter, MarketSegmentID)
                Me.ETIWriteCounter16(mbBinaryWriter, Convert.ToUInt16(LegExecs.Count))
                Me.ETIWriteUInt16(mbBinaryWriter, ExecRestatementReason)
                Me.ETIWriteUInt8(mbBinaryWriter, Side)
                Me.ETIWriteUInt8(mbBinaryWriter, ProductComplex)
                Me.ETIWriteChar(mbBinaryWriter, OrdStatus)
                Me.ETIWriteChar(mbBinaryWriter, ExecType)
                Me.ETIWriteUInt8(mbBinaryWriter, Triggered)
                Me.ETIWriteUInt8(mbBinaryWriter, Crossed)
                Me.ETIWriteUInt8(mbBinaryWriter, TransactionDelayIndicator)
                Me.ETIWriteCounter8(mbBinaryWriter, Convert.ToByte(Fills.Count))
                ' Still 5 pad bytes even though TransactionDelayIndicator was added, so this fixed
                ' block is one field longer than in version 50.
                Me.ETIWritePad(mbBinaryWriter, 5)
                For Each loFill As ETIFill In Fills
                    Me.ETIWritePriceType(mbBinaryWriter, loFill.FillPx)
                    Me.ETIWriteQty(mbBinaryWriter, loFill.FillQty)
                    Me.ETIWriteUInt32(mbBinaryWriter, loFill.FillMatchID)
                    Me.ETIWriteInt32(mbBinaryWriter, loFill.FillExecID)
                    Me.ETIWriteUInt8(mbBinaryWriter, loFill.FillLiquidityInd)
                    ' Seven pad bytes per fill entry in this layout, matching the reader for the
                    ' same versions.
                    Me.ETIWritePad(mbBinaryWriter, 7)
                Next loFill
                For Each loInstrumentLegExec As ETIInstrumentLegExec In LegExecs
                    Me.ETIWriteInt64(mbBinaryWriter, loInstrumentLegExec.LegSecurityID)
                    Me.ETIWritePriceType(mbBinaryWriter, loInstrumentLegExec.LegLastPx)
                    Me.ETIWriteQty(mbBinaryWriter, loInstrumentLegExec.LegLastQty)
                    Me.ETIWriteInt32(mbBinaryWriter, loInstrumentLegExec.LegExecID)
                    Me.ETIWriteUInt8(mbBinaryWriter, loInstrumentLegExec.LegSide)
                    Me.ETIWriteUInt8(mbBinaryWriter, loInstrumentLegExec.NoFillsIndex)
                    ' Two pad bytes per leg entry in this layout, down from 6 in the earlier
                    ' layouts.
                    Me.ETIWritePad(mbBinaryWriter, 2)
                Next loInstrumentLegExec
            ' The group from 100 to 140 keeps the version 70 layout and adds an 8-bit order event
            ' counter directly after the fill counter. It uses a 7-byte pad and adds a third group
            ' of order event entries after the legs.
            Case 100, 101, 110, 111, 120, 121, 130, 131, 140
                Me.WriteResponseHeaderME(mbBinaryWriter)
                Me.ETIWriteUInt64(mbBinaryWriter, OrderID)
                Me.ETIWriteUInt64(mbBinaryWriter, ClOrdID)
                Me.ETIWriteUInt64(mbBinaryWriter, OrigClOrdID)
                Me.ETIWriteInt64(mbBinaryWriter, SecurityID)
                Me.ETIWriteUTCTimestamp(mbBinaryWriter, ExecID)
                Me.ETIWriteUTCTimestamp(mbBinaryWriter, TrdRegTSEntryTime)
                Me.ETIWriteUTCTimestamp(mbBinaryWriter, TrdRegTSTimePriority)
                Me.ETIWriteQty(mbBinaryWriter, LeavesQty)
                Me.ETIWriteQty(mbBinaryWriter, CumQty)
                Me.ETIWriteQty(mbBinaryWriter, CxlQty)
                Me.ETIWriteInt32(mbBinaryWriter, MarketSegmentID)
                Me.ETIWriteCounter16(mbBinaryWriter, Convert.ToUInt16(LegExecs.Count))
                Me.ETIWriteUInt16(mbBinaryWriter, ExecRestatementReason)
                Me.ETIWriteUInt8(mbBinaryWriter, Side)
                Me.ETIWriteUInt8(mbBinaryWriter, ProductComplex)
                Me.ETIWriteChar(mbBinaryWriter, OrdStatus)
                Me.ETIWriteChar(mbBinaryWriter, ExecType)
                Me.ETIWriteUInt8(mbBinaryWriter, Triggered)
                Me.ETIWriteUInt8(mbBinaryWriter, Crossed)
                Me.ETIWriteUInt8(mbBinaryWriter, TransactionDelayIndicator)
                Me.ETIWriteCounter8(mbBinaryWriter, Convert.ToByte(Fills.Count))
                ' Like the fill counter, this throws an OverflowException above 255 order events.
                Me.ETIWriteCounter8(mbBinaryWriter, Convert.ToByte(OrderEvents.Count))
                Me.ETIWritePad(mbBinaryWriter, 7)
                For Each loFill As ETIFill In Fills
                    Me.ETIWritePriceType(mbBinaryWriter, loFill.FillPx)
                    Me.ETIWriteQty(mbBinaryWriter, loFill.FillQty)
                    Me.ETIWriteUInt32(mbBinaryWriter, loFill.FillMatchID)
                    Me.ETIWriteInt32(mbBinaryWriter, loFill.FillExecID)
                    Me.ETIWriteUInt8(mbBinaryWriter, loFill.FillLiquidityInd)
                    Me.ETIWritePad(mbBinaryWriter, 7)
                Next loFill
                For Each loInstrumentLegExec As ETIInstrumentLegExec In LegExecs
                    Me.ETIWriteInt64(mbBinaryWriter, loInstrumentLegExec.LegSecurityID)
                    Me.ETIWritePriceType(mbBinaryWriter, loInstrumentLegExec.LegLastPx)
                    Me.ETIWriteQty(mbBinaryWriter, loInstrumentLegExec.LegLastQty)
                    Me.ETIWriteInt32(mbBinaryWriter, loInstrumentLegExec.LegExecID)
                    Me.ETIWriteUInt8(mbBinaryWriter, loInstrumentLegExec.LegSide)
                    Me.ETIWriteUInt8(mbBinaryWriter, loInstrumentLegExec.NoFillsIndex)
                    Me.ETIWritePad(mbBinaryWriter, 2)
                Next loInstrumentLegExec
                ' Order event entries come last, each holding price, quantity, match ID and
                ' reason, followed by 3 pad bytes.
                For Each loOrderEvent As ETIOrderEvent In OrderEvents
                    Me.ETIWritePriceType(mbBinaryWriter, loOrderEvent.OrderEventPx)
                    Me.ETIWriteQty(mbBinaryWriter, loOrderEvent.OrderEventQty)
                    Me.ETIWriteUInt32(mbBinaryWriter, loOrderEvent.OrderEventMatchID)
                    Me.ETIWriteUInt8(mbBinaryWriter, loOrderEvent.OrderEventReason)
                    Me.ETIWritePad(mbBinaryWriter, 3)
                Next loOrderEvent
        End Select

        ' ToArray returns everything written to the stream regardless of its current position. For
        ' an unmatched version that is an empty array.
        Return moMemoryStream.ToArray()

    End Function

    ''' <summary>
    ''' Decodes pbData into the fields using the layout of the current MessageVersion, in exactly
    ''' the order BuildMessageBytes writes. The counters are read into locals, and they drive the
    ''' loops that rebuild the lists.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' The stream starts at offset 0 of pbData, so the data must begin with the response
        ' header.
        Dim moMemoryStream As MemoryStream = New MemoryStream(pbData)
        Dim mbBinaryReader As BinaryReader = New BinaryReader(moMemoryStream, Encoding.UTF8)

        ' The lists are replaced before the version switch, so even an unknown version leaves them
        ' empty. Scalars are only assigned by the matching case and otherwise keep their earlier
        ' values.
        Fills = New List(Of ETIFill)
        LegExecs = New List(Of ETIInstrumentLegExec)
        OrderEvents = New List(Of ETIOrderEvent)

        Dim iVersion As Int16 = MessageVersion
        ' Each case mirrors the case with the same versions in BuildMessageBytes. A layout change
        ' has to be made in both methods, in the same order and with the same pad counts.
        Select Case iVersion
            Case 1
                Me.ReadResponseHeaderME(mbBinaryReader)
                OrderID = Me.ETIReadUInt64(mbBinaryReader)
                ClOrdID = Me.ETIReadUInt64(mbBinaryReader)
                OrigClOrdID = Me.ETIReadUInt64(mbBinaryReader)
                SecurityID = Me.ETIReadInt64(mbBinaryReader)
                ExecID = Me.ETIReadUTCTimestamp(mbBinaryReader)
                TrdRegTSEntryTime = Me.ETIReadUTCTimestamp(mbBinaryReader)
                TrdRegTSTimePriority = Me.ETIReadUTCTimestamp(mbBinaryReader)
                MarketSegmentID = Me.ETIReadInt32(mbBinaryReader)
                LeavesQty = Me.ETIReadQty(mbBinaryReader)
                CumQty = Me.ETIReadQty(mbBinaryReader)
                CxlQty = Me.ETIReadQty(mbBinaryReader)
                ' NoLegs is read here but only used after the fill entries, matching the write
                ' order.
                Dim NoLegs As Nullable(Of UInt16) = Me.ETIReadCounter16(mbBinaryReader)
                ExecRestatementReason = Me.ETIReadUInt16(mbBinaryReader)
                ProductComplex = Me.ETIReadUInt8(mbBinaryReader)
                OrdStatus = Me.ETIReadChar(mbBinaryReader)
                ExecType = Me.ETIReadChar(mbBinaryReader)
                Triggered = Me.ETIReadUInt8(mbBinaryReader)
                ' If the counter has no value, Convert.ToInt32 on the boxed Nullable yields 0, and
                ' the fill loop below does not run.
                Dim NoFills As Nullable(Of Byte) = Me.ETIReadCounter8(mbBinaryReader)
                Me.ETIReadPad(mbBinaryReader, 7)
                ' With NoFills = 3, the loop runs for X = 0, 1 and 2. With 0, the range 0 To -1
                ' runs no iterations.
                For X As Integer = 0 To Convert.ToInt32(NoFills) - 1
                    ' Each entry is added to the list before its fields are read, so if a read
                    ' fails partway, the partly filled entry is already in Fills.
                    Dim loFills As New ETIFill
                    Fills.Add(loFills)
                    loFills.FillPx = Me.ETIReadPriceType(mbBinaryReader)
                    loFills.FillQty = Me.ETIReadQty(mbBinaryReader)
                    loFills.FillMatchID = Me.ETIReadUInt32(mbBinaryReader)
                    loFills.FillExecID = Me.ETIReadInt32(mbBinaryReader)
                    loFills.FillLiquidityInd = Me.ETIReadUInt8(mbBinaryReader)
                    Me.ETIReadPad(mbBinaryReader, 3)
                Next X
                ' The leg loop runs after the fill loop, using the counter saved earlier. For
                ' NoLegs = 2, it reads two leg entries.
                For X As Integer = 0 To Convert.ToInt32(NoLegs) - 1
                    Dim loLegExecs As New ETIInstrumentLegExec
                    LegExecs.Add(loLegExecs)
                    loLegExecs.LegSecurityID = Me.ETIReadInt64(mbBinaryReader)
                    loLegExecs.LegLastPx = Me.ETIReadPriceType(mbBinaryReader)
                    loLegExecs.LegLastQty = Me.ETIReadQty(mbBinaryReader)
                    loLegExecs.LegExecID = Me.ETIReadInt32(mbBinaryReader)
                    loLegExecs.LegSide = Me.ETIReadUInt8(mbBinaryReader)
                    loLegExecs.NoFillsIndex = Me.ETIReadUInt8(mbBinaryReader)
                    Me.ETIReadPad(mbBinaryReader, 6)
                Next X
            ' Same layout as version 1, read in the same order.
            Case 2, 25
                Me.ReadResponseHeaderME(mbBinaryReader)
                OrderID = Me.ETIReadUInt64(mbBinaryReader)
                ClOrdID = Me.ETIReadUInt64(mbBinaryReader)
                OrigClOrdID = Me.ETIReadUInt64(mbBinaryReader)
                SecurityID = Me.ETIReadInt64(mbBinaryReader)
                ExecID = Me.ETIReadUTCTimestamp(mbBinaryReader)
                TrdRegTSEntryTime = Me.ETIReadUTCTimestamp(mbBinaryReader)
                TrdRegTSTimePriority = Me.ETIReadUTCTimestamp(mbBinaryReader)
                MarketSegmentID = Me.ETIReadInt32(mbBinaryReader)
                LeavesQty = Me.ETIReadQty(mbBinaryReader)
                CumQty = Me.ETIReadQty(mbBinaryReader)
                CxlQty = Me.ETIReadQty(mbBinaryReader)
                Dim NoLegs As Nullable(Of UInt16) = Me.ETIReadCounter16(mbBinaryReader)
                ExecRestatementReason = Me.ETIReadUInt16(mbBinaryReader)
                ProductComplex = Me.ETIReadUInt8(mbBinaryReader)
                OrdStatus = Me.ETIReadChar(mbBinaryReader)
                ExecType = Me.ETIReadChar(mbBinaryReader)
                Triggered = Me.ETIReadUInt8(mbBinaryReader)
                Dim NoFills As Nullable(Of Byte) = Me.ETIReadCounter8(mbBinaryReader)
                Me.ETIReadPad(mbBinaryReader, 7)
                For X As Integer = 0 To Convert.ToInt32(NoFills) - 1
                    Dim loFills As New ETIFill
                    Fills.Add(loFills)
                    loFills.FillPx = Me.ETIReadPriceType(mbBinaryReader)
                    loFills.FillQty = Me.ETIReadQty(mbBinaryReader)
                    loFills.FillMatchID = Me.ETIReadUInt32(mbBinaryReader)
                    loFills.FillExecID = Me.ETIReadInt32(mbBinaryReader)
                    loFills.FillLiquidityInd = Me.ETIReadUInt8(mbBinaryReader)
                    Me.ETIReadPad(mbBinaryReader, 3)
                Next X
                For X As Integer = 0 To Convert.ToInt32(NoLegs) - 1
                    Dim loLegExecs As New ETIInstrumentLegExec
                    LegExecs.Add(loLegExecs)
                    loLegExecs.LegSecurityID = Me.ETIReadInt64(mbBinaryReader)
                    loLegExecs.LegLastPx = Me.ETIReadPriceType(mbBinaryReader)
                    loLegExecs.LegLastQty = Me.ETIReadQty(mbBinaryReader)
                    loLegExecs.LegExecID = Me.ETIReadInt32(mbBinaryReader)
                    loLegExecs.LegSide = Me.ETIReadUInt8(mbBinaryReader)
                    loLegExecs.NoFillsIndex = Me.ETIReadUInt8(mbBinaryReader)
                    Me.ETIReadPad(mbBinaryReader, 6)
                Next X
            ' Reads Crossed after Triggered and skips 6 pad bytes instead of 7, mirroring the
            ' writer for versions 30 and 40.
            Case 30, 40
                ReadResponseHeaderME(mbBinaryReader)
                OrderID = Me.ETIReadUInt64(mbBinaryReader)
                ClOrdID = Me.ETIReadUInt64(mbBinaryReader)
                OrigClOrdID = Me.ETIReadUInt64(mbBinaryReader)
                SecurityID = Me.ETIReadInt64(mbBinaryReader)
                ExecID = Me.ETIReadUTCTimestamp(mbBinaryReader)
                TrdRegTSEntryTime = Me.ETIReadUTCTimestamp(mbBinaryReader)
                TrdRegTSTimePriority = Me.ETIReadUTCTimestamp(mbBinaryReader)
                MarketSegmentID = Me.ETIReadInt32(mbBinaryReader)
                LeavesQty = Me.ETIReadQty(mbBinaryReader)
                CumQty = Me.ETIReadQty(mbBinaryReader)
                CxlQty = Me.ETIReadQty(mbBinaryReader)
                Dim NoLegs As Nullable(Of UInt16) = Me.ETIReadCounter16(mbBinaryReader)
                ExecRestatementReason = Me.ETIReadUInt16(mbBinaryReader)
                ProductComplex = Me.ETIReadUInt8(mbBinaryReader)
                OrdStatus = Me.ETIReadChar(mbBinaryReader)
                ExecType = Me.ETIReadChar(mbBinaryReader)
                Triggered = Me.ETIReadUInt8(mbBinaryReader)
                Crossed = Me.ETIReadUInt8(mbBinaryReader)
                Dim NoFills As Nullable(Of Byte) = Me.ETIReadCounter8(mbBinaryReader)
                Me.ETIReadPad(mbBinaryReader, 6)
                For X As Integer = 0 To Convert.ToInt32(NoFills) - 1
                    Dim loFills As New ETIFill
                    Fills.Add(loFills)
                    loFills.FillPx = Me.ETIReadPriceType(mbBinaryReader)
                    loFills.FillQty = Me.ETIReadQty(mbBinaryReader)
                    loFills.FillMatchID = Me.ETIReadUInt32(mbBinaryReader)
                    loFills.FillExecID = Me.ETIReadInt32(mbBinaryReader)
                    loFills.FillLiquidityInd = Me.ETIReadUInt8(mbBinaryReader)
                    Me.ETIReadPad(mbBinaryReader, 3)
                Next X
                For X As Integer = 0 To Convert.ToInt32(NoLegs) - 1
                    Dim loLegExecs As New ETIInstrumentLegExec
                    LegExecs.Add(loLegExecs)
                    loLegExecs.LegSecurityID = Me.ETIReadInt64(mbBinaryReader)
                    loLegExecs.LegLastPx = Me.ETIReadPriceType(mbBinaryReader)
                    loLegExecs.LegLastQty = Me.ETIReadQty(mbBinaryReader)
                    loLegExecs.LegExecID = Me.ETIReadInt32(mbBinaryReader)
                    loLegExecs.LegSide = Me.ETIReadUInt8(mbBinaryReader)
                    loLegExecs.NoFillsIndex = Me.ETIReadUInt8(mbBinaryReader)
                    Me.ETIReadPad(mbBinaryReader, 6)
                Next X
            ' Adds Side before ProductComplex and skips 5 pad bytes, as the writer does for these
            ' versions.
            Case 50, 60, 61
                Me.ReadResponseHeaderME(mbBinaryReader)
                OrderID = Me.ETIReadUInt64(mbBinaryReader)
                ClOrdID = Me.ETIReadUInt64(mbBinaryReader)
                OrigClOrdID = Me.ETIReadUInt64(mbBinaryReader)
                SecurityID = Me.ETIReadInt64(mbBinaryReader)
                ExecID = Me.ETIReadUTCTimestamp(mbBinaryReader)
                TrdRegTSEntryTime = Me.ETIReadUTCTimestamp(mbBinaryReader)
                TrdRegTSTimePriority = Me.ETIReadUTCTimestamp(mbBinaryReader)
                MarketSegmentID = Me.ETIReadInt32(mbBinaryReader)
                LeavesQty = Me.ETIReadQty(mbBinaryReader)
                CumQty = Me.ETIReadQty(mbBinaryReader)
                CxlQty = Me.ETIReadQty(mbBinaryReader)
                Dim NoLegs As Nullable(Of UInt16) = Me.ETIReadCounter16(mbBinaryReader)
                ExecRestatementReason = Me.ETIReadUInt16(mbBinaryReader)
                Side = Me.ETIReadUInt8(mbBinaryReader)
                ProductComplex = Me.ETIReadUInt8(mbBinaryReader)
                OrdStatus = Me.ETIReadChar(mbBinaryReader)
                ExecType = Me.ETIReadChar(mbBinaryReader)
                Triggered = Me.ETIReadUInt8(mbBinaryReader)
                Crossed = Me.ETIReadUInt8(mbBinaryReader)
                Dim NoFills As Nullable(Of Byte) = Me.ETIReadCounter8(mbBinaryReader)
                Me.ETIReadPad(mbBinaryReader, 5)
                For X As Integer = 0 To Convert.ToInt32(NoFills) - 1
                    Dim loFills As New ETIFill
                    Fills.Add(loFills)
                    loFills.FillPx = Me.ETIReadPriceType(mbBinaryReader)
                    loFills.FillQty = Me.ETIReadQty(mbBinaryReader)
                    loFills.FillMatchID = Me.ETIReadUInt32(mbBinaryReader)
                    loFills.FillExecID = Me.ETIReadInt32(mbBinaryReader)
                    loFills.FillLiquidityInd = Me.ETIReadUInt8(mbBinaryReader)
                    Me.ETIReadPad(mbBinaryReader, 3)
                Next X
                For X As Integer = 0 To Convert.ToInt32(NoLegs) - 1
                    Dim loLegExecs As New ETIInstrumentLegExec
                    LegExecs.Add(loLegExecs)
                    loLegExecs.LegSecurityID = Me.ETIReadInt64(mbBinaryReader)
                    loLegExecs.LegLastPx = Me.ETIReadPriceType(mbBinaryReader)
                    loLegExecs.LegLastQty = Me.ETIReadQty(mbBinaryReader)
                    loLegExecs.LegExecID = Me.ETIReadInt32(mbBinaryReader)
                    loLegExecs.LegSide = Me.ETIReadUInt8(mbBinaryReader)
                    loLegExecs.NoFillsIndex = Me.ETIReadUInt8(mbBinaryReader)
                    Me.ETIReadPad(mbBinaryReader, 6)
                Next X
            ' From version 70, MarketSegmentID is read after CxlQty, and TransactionDelayIndicator
            ' after Crossed.
            Case 70, 71, 80, 81, 90, 91
                Me.ReadResponseHeaderME(mbBinaryReader)
                OrderID = Me.ETIReadUInt64(mbBinaryReader)
                ClOrdID = Me.ETIReadUInt64(mbBinaryReader)
                OrigClOrdID = Me.ETIReadUInt64(mbBinaryReader)
                SecurityID = Me.ETIReadInt64(mbBinaryReader)
                ExecID = Me.ETIReadUTCTimestamp(mbBinaryReader)
                TrdRegTSEntryTime = Me.ETIReadUTCTimestamp(mbBinaryReader)
                TrdRegTSTimePriority = Me.ETIReadUTCTimestamp(mbBinaryReader)
                LeavesQty = Me.ETIReadQty(mbBinaryReader)
                CumQty = Me.ETIReadQty(mbBinaryReader)
                CxlQty = Me.ETIReadQty(mbBinaryReader)
                MarketSegmentID = Me.ETIReadInt32(mbBinaryReader)
                Dim NoLegs As Nullable(Of UInt16) = Me.ETIReadCounter16(mbBinaryReader)
                ExecRestatementReason = Me.ETIReadUInt16(mbBinaryReader)
                Side = Me.ETIReadUInt8(mbBinaryReader)
                ProductComplex = Me.ETIReadUInt8(mbBinaryReader)
                OrdStatus = Me.ETIReadChar(mbBinaryReader)
                ExecType = Me.ETIReadChar(mbBinaryReader)
                Triggered = Me.ETIReadUInt8(mbBinaryReader)
                Crossed = Me.ETIReadUInt8(mbBinaryReader)
                TransactionDelayIndicator = Me.ETIReadUInt8(mbBinaryReader)
                Dim NoFills As Nullable(Of Byte) = Me.ETIReadCounter8(mbBinaryReader)
                Me.ETIReadPad(mbBinaryReader, 5)
                For X As Integer = 0 To Convert.ToInt32(NoFills) - 1
                    Dim loFills As New ETIFill
                    Fills.Add(loFills)
                    loFills.FillPx = Me.ETIReadPriceType(mbBinaryReader)
                    loFills.FillQty = Me.ETIReadQty(mbBinaryReader)
                    loFills.FillMatchID = Me.ETIReadUInt32(mbBinaryReader)
                    loFills.FillExecID = Me.ETIReadInt32(mbBinaryReader)
                    loFills.FillLiquidityInd = Me.ETIReadUInt8(mbBinaryReader)
                    ' Fill entries in these versions are followed by 7 pad bytes, not 3.
                    Me.ETIReadPad(mbBinaryReader, 7)
                Next X
                For X As Integer = 0 To Convert.ToInt32(NoLegs) - 1
                    Dim loLegExecs As New ETIInstrumentLegExec
                    LegExecs.Add(loLegExecs)
                    loLegExecs.LegSecurityID = Me.ETIReadInt64(mbBinaryReader)
                    loLegExecs.LegLastPx = Me.ETIReadPriceType(mbBinaryReader)
                    loLegExecs.LegLastQty = Me.ETIReadQty(mbBinaryReader)
                    loLegExecs.LegExecID = Me.ETIReadInt32(mbBinaryReader)
                    loLegExecs.LegSide = Me.ETIReadUInt8(mbBinaryReader)
                    loLegExecs.NoFillsIndex = Me.ETIReadUInt8(mbBinaryReader)
                    ' Leg entries in these versions end with 2 pad bytes.
                    Me.ETIReadPad(mbBinaryReader, 2)
                Next X
            ' Same as the version 70 layout, plus the order event counter and the order event
            ' entries.
            Case 100, 101, 110, 111, 120, 121, 130, 131, 140
                Me.ReadResponseHeaderME(mbBinaryReader)
                OrderID = Me.ETIReadUInt64(mbBinaryReader)
                ClOrdID = Me.ETIReadUInt64(mbBinaryReader)
                OrigClOrdID = Me.ETIReadUInt64(mbBinaryReader)
                SecurityID = Me.ETIReadInt64(mbBinaryReader)
                ExecID = Me.ETIReadUTCTimestamp(mbBinaryReader)
                TrdRegTSEntryTime = Me.ETIReadUTCTimestamp(mbBinaryReader)
                TrdRegTSTimePriority = Me.ETIReadUTCTimestamp(mbBinaryReader)
                LeavesQty = Me.ETIReadQty(mbBinaryReader)
                CumQty = Me.ETIReadQty(mbBinaryReader)
                CxlQty = Me.ETIReadQty(mbBinaryReader)
                MarketSegmentID = Me.ETIReadInt32(mbBinaryReader)
                Dim NoLegs As Nullable(Of UInt16) = Me.ETIReadCounter16(mbBinaryReader)
                ExecRestatementReason = Me.ETIReadUInt16(mbBinaryReader)
                Side = Me.ETIReadUInt8(mbBinaryReader)
                ProductComplex = Me.ETIReadUInt8(mbBinaryReader)
                OrdStatus = Me.ETIReadChar(mbBinaryReader)
                ExecType = Me.ETIReadChar(mbBinaryReader)
                Triggered = Me.ETIReadUInt8(mbBinaryReader)
                Crossed = Me.ETIReadUInt8(mbBinaryReader)
                TransactionDelayIndicator = Me.ETIReadUInt8(mbBinaryReader)
                Dim NoFills As Nullable(Of Byte) = Me.ETIReadCounter8(mbBinaryReader)
                ' The order event counter comes directly after the fill counter, so swapping these
                ' two reads would swap the two counts.
                Dim NoOrderEvents As Nullable(Of Byte) = Me.ETIReadCounter8(mbBinaryReader)
                Me.ETIReadPad(mbBinaryReader, 7)
                For X As Integer = 0 To Convert.ToInt32(NoFills) - 1
                    Dim loFills As New ETIFill
                    Fills.Add(loFills)
                    loFills.FillPx = Me.ETIReadPriceType(mbBinaryReader)
                    loFills.FillQty = Me.ETIReadQty(mbBinaryReader)
                    loFills.FillMatchID = Me.ETIReadUInt32(mbBinaryReader)
                    loFills.FillExecID = Me.ETIReadInt32(mbBinaryReader)
                    loFills.FillLiquidityInd = Me.ETIReadUInt8(mbBinaryReader)
                    Me.ETIReadPad(mbBinaryReader, 7)
                Next X
                For X As Integer = 0 To Convert.ToInt32(NoLegs) - 1
                    Dim loLegExecs As New ETIInstrumentLegExec
                    LegExecs.Add(loLegExecs)
                    loLegExecs.LegSecurityID = Me.ETIReadInt64(mbBinaryReader)
                    loLegExecs.LegLastPx = Me.ETIReadPriceType(mbBinaryReader)
                    loLegExecs.LegLastQty = Me.ETIReadQty(mbBinaryReader)
                    loLegExecs.LegExecID = Me.ETIReadInt32(mbBinaryReader)
                    loLegExecs.LegSide = Me.ETIReadUInt8(mbBinaryReader)
                    loLegExecs.NoFillsIndex = Me.ETIReadUInt8(mbBinaryReader)
                    Me.ETIReadPad(mbBinaryReader, 2)
                Next X
                ' Order events are read after the fills and legs, the same order the writer uses,
                ' and also with 3 pad bytes per entry.
                For X As Integer = 0 To Convert.ToInt32(NoOrderEvents) - 1
                    Dim loOrderEvents As New ETIOrderEvent
                    OrderEvents.Add(loOrderEvents)
                    loOrderEvents.OrderEventPx = Me.ETIReadPriceType(mbBinaryReader)
                    loOrderEvents.OrderEventQty = Me.ETIReadQty(mbBinaryReader)
                    loOrderEvents.OrderEventMatchID = Me.ETIReadUInt32(mbBinaryReader)
                    loOrderEvents.OrderEventReason = Me.ETIReadUInt8(mbBinaryReader)
                    Me.ETIReadPad(mbBinaryReader, 3)
                Next X
        End Select


    End Sub

    ''' <summary>
    ''' Renders the current field values as an XML element for tracing, without looking at
    ''' MessageVersion. Fields that a version does not carry are still emitted with whatever value
    ''' they hold.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
        ' The element is named after the MessageType enum value and is created with no namespace.
        Dim oMessageNode As System.Xml.XmlNode = oXMLDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        oXMLDoc.AppendChild(oMessageNode)

        ' Header attributes are added to the same element before the body attributes.
        Me.TraceResponseHeaderME(oMessageNode)

        XMLUtil.SaveAttribute(oMessageNode, "OrderID", OrderID)
        XMLUtil.SaveAttribute(oMessageNode, "ClOrdID", ClOrdID)
        XMLUtil.SaveAttribute(oMessageNode, "OrigClOrdID", OrigClOrdID)
        XMLUtil.SaveAttribute(oMessageNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(oMessageNode, "ExecID", ExecID)
        XMLUtil.SaveAttribute(oMessageNode, "TrdRegTSEntryTime", TrdRegTSEntryTime)
        XMLUtil.SaveAttribute(oMessageNode, "TrdRegTSTimePriority", TrdRegTSTimePriority)
        XMLUtil.SaveAttribute(oMessageNode, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(oMessageNode, "LeavesQty", LeavesQty)
        XMLUtil.SaveAttribute(oMessageNode, "CumQty", CumQty)
        XMLUtil.SaveAttribute(oMessageNode, "CxlQty", CxlQty)
        XMLUtil.SaveAttribute(oMessageNode, "ExecRestatementReason", ExecRestatementReason)
        XMLUtil.SaveAttribute(oMessageNode, "ProductComplex", ProductComplex)
        XMLUtil.SaveAttribute(oMessageNode, "OrdStatus", OrdStatus)
        XMLUtil.SaveAttribute(oMessageNode, "ExecType", ExecType)
        XMLUtil.SaveAttribute(oMessageNode, "Triggered", Triggered)
        XMLUtil.SaveAttribute(oMessageNode, "Crossed", Crossed)
        XMLUtil.SaveAttribute(oMessageNode, "TransactionDelayIndicator", TransactionDelayIndicator)

        ' Each fill becomes a Fill child element, in list order, carrying its five values as
        ' attributes. Pad bytes have no counterpart here.
        For Each loFill As ETIFill In Fills
            Dim loNode As System.Xml.XmlNode = oXMLDoc.CreateNode(Xml.XmlNodeType.Element, "Fill", "")
            oMessageNode.AppendChild(loNode)
            XMLUtil.SaveAttribute(loNode, "FillPx", loFill.FillPx)
            XMLUtil.SaveAttribute(loNode, "FillQty", loFill.FillQty)
            XMLUtil.SaveAttribute(loNode, "FillMatchID", loFill.FillMatchID)
            XMLUtil.SaveAttribute(loNode, "FillExecID", loFill.FillExecID)
            XMLUtil.SaveAttribute(loNode, "FillLiquidityInd", loFill.FillLiquidityInd)
        Next

        ' Each leg execution becomes an InstrumentLegExec child, placed after all the Fill
        ' children.
        For Each loInstrumentLegExec As ETIInstrumentLegExec In LegExecs
            Dim loNode As System.Xml.XmlNode = oXMLDoc.CreateNode(Xml.XmlNodeType.Element, "InstrumentLegExec", "")
            oMessageNode.AppendChild(loNode)
            XMLUtil.SaveAttribute(loNode, "LegSecurityID", loInstrumentLegExec.LegSecurityID)
            XMLUtil.SaveAttribute(loNode, "LegLastPx", loInstrumentLegExec.LegLastPx)
            XMLUtil.SaveAttribute(loNode, "LegLastQty", loInstrumentLegExec.LegLastQty)
            XMLUtil.SaveAttribute(loNode, "LegExecID", loInstrumentLegExec.LegExecID)
            XMLUtil.SaveAttribute(loNode, "LegSide", loInstrumentLegExec.LegSide)
            XMLUtil.SaveAttribute(loNode, "NoFillsIndex", loInstrumentLegExec.NoFillsIndex)
        Next
        ' OrderEvent children only appear when the list has entries, which after parsing happens
        ' only for the version group starting at 100.
        For Each loOrderEvent As ETIOrderEvent In OrderEvents
            Dim loNode As System.Xml.XmlNode = oXMLDoc.CreateNode(Xml.XmlNodeType.Element, "OrderEvent", "")
            oMessageNode.AppendChild(loNode)
            XMLUtil.SaveAttribute(loNode, "OrderEventPx", loOrderEvent.OrderEventPx)
            XMLUtil.SaveAttribute(loNode, "OrderEventQty", loOrderEvent.OrderEventQty)
            XMLUtil.SaveAttribute(loNode, "OrderEventMatchID", loOrderEvent.OrderEventMatchID)
            XMLUtil.SaveAttribute(loNode, "OrderEventReason", loOrderEvent.OrderEventReason)
        Next loOrderEvent
        ' Returns only the element's markup, which includes all its attributes and children.
        Return (oMessageNode.OuterXml)

    End Function

    ''' <summary>
    ''' Answers True for every instance, independent of version or field values.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property


End Class
