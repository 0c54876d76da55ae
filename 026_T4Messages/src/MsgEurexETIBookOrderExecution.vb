' Converts one order-execution message between its public fields, a versioned binary byte layout
' and an XML trace. InitMessageData gives every field a blank start. BuildMessageBytes writes the
' fields and then the fill, leg and order-event groups. ParseMessageBytes reads the same layout
' back into the fields and lists. Both methods branch on MessageVersion, and for each version they
' must visit the same fields in the same order with the same padding, or a buffer written by one
' side is misread by the other. BuildMessageXML ignores the version and emits every field and list
' entry as attributes and child elements.
Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Marked as not CLS compliant because it exposes unsigned public fields (ULong?, UInteger?,
''' UShort?), which the Common Language Specification does not allow in a compliant public surface.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETIBookOrderExecution
    Inherits MsgEurexETIBase

#Region " Public fields "

    ' ETI Header
    Public OrderID As ULong?
    ''' <summary>
    ''' Every scalar field is nullable, so Nothing means "not set". InitMessageData puts all of them
    ''' back to Nothing.
    ''' </summary>
    Public ClOrdID As ULong?
    Public OrigClOrdID As ULong?
    Public SecurityID As Long?
    ''' <summary>
    ''' Holds a DateTime and travels through ETIWriteUTCTimestamp and ETIReadUTCTimestamp, not
    ''' through an integer helper.
    ''' </summary>
    Public ExecID As DateTime?
    ''' <summary>
    ''' Its place in the byte layout moves. Up to version 61 it follows ExecID; from version 70 on
    ''' it comes after the three quantity fields.
    ''' </summary>
    Public MarketSegmentID As Integer?
    ''' <summary>
    ''' Only versions 120, 121, 130, 131 and 140 write or read this field. Every other version
    ''' leaves it out of the bytes, but BuildMessageXML still emits it.
    ''' </summary>
    Public MassOrderReportID As UInteger?
    ''' <summary>
    ''' LeavesQty, CumQty and CxlQty are Doubles and go through ETIWriteQty/ETIReadQty in every
    ''' version, always as a block of three in this order.
    ''' </summary>
    Public LeavesQty As Double?
    Public CumQty As Double?
    Public CxlQty As Double?
    Public ExecRestatementReason As UShort?
    ''' <summary>
    ''' Side is written and read only from version 50 onward. For older versions ParseMessageBytes
    ''' never assigns it.
    ''' </summary>
    Public Side As Byte?
    Public ProductComplex As Byte?
    ''' <summary>
    ''' OrdStatus and ExecType are single characters handled by ETIWriteChar/ETIReadChar. Both
    ''' always sit between ProductComplex and Triggered.
    ''' </summary>
    Public OrdStatus As [Char]?
    Public ExecType As [Char]?
    Public Triggered As Byte?
    ''' <summary>
    ''' Crossed exists in the layout only from version 30 onward. Versions 1, 2 and 25 skip it in
    ''' both directions.
    ''' </summary>
    Public Crossed As Byte?

    ''' <summary>
    ''' Its count is written as an 8-bit counter via Convert.ToByte. A list of more than 255 fills
    ''' makes BuildMessageBytes throw an OverflowException.
    ''' </summary>
    Public Fills As List(Of ETIFill)
    ''' <summary>
    ''' Its count is written as a 16-bit counter via Convert.ToUInt16, so more than 65535 leg
    ''' entries makes BuildMessageBytes throw an OverflowException.
    ''' </summary>
    Public LegExecs As List(Of ETIInstrumentLegExec)

    ''' <summary>
    ''' A fixed 20-character field in versions 60 through 121, 130 and 140. Version 131 and all
    ''' versions below 60 omit it.
    ''' </summary>
    Public FIXClOrdID As [String]
    ''' <summary>
    ''' Order events appear in the byte layout only from version 100 onward. Earlier versions never
    ''' write them, and ParseMessageBytes leaves this list empty for them.
    ''' </summary>
    Public OrderEvents As List(Of ETIOrderEvent)

#End Region

    ''' <summary>
    ''' Creates an empty message of this type in the order category, ready to have its fields filled
    ''' in and serialized.
    ''' </summary>
    Sub New()
        MyBase.New(MessageType.EurexETIBookOrderExecution, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Builds the message from a received version number and raw bytes. Both are handed to the base
    ''' constructor together with this message's type and category.
    ''' </summary>
    Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.EurexETIBookOrderExecution, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Resets the message to a blank state. Scalars go to Nothing and each list is replaced by a
    ''' new empty one, so later code can enumerate the lists without null checks.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' The base reset runs first so the shared header state is cleared before this class clears
        ' its own fields.
        MyBase.InitMessageData()

        ' ETI Header
        OrderID = Nothing
        ClOrdID = Nothing
        OrigClOrdID = Nothing
        SecurityID = Nothing
        ExecID = Nothing
        MarketSegmentID = Nothing
        MassOrderReportID = Nothing
        LeavesQty = Nothing
        CumQty = Nothing
        CxlQty = Nothing
        ExecRestatementReason = Nothing
        Side = Nothing
        ProductComplex = Nothing
        OrdStatus = Nothing
        ExecType = Nothing
        Triggered = Nothing
        Crossed = Nothing

        ' Fills
        Fills = New List(Of ETIFill)

        ' Instrument Leg Execs
        LegExecs = New List(Of ETIInstrumentLegExec)

        ' The three lists created above, like this field and all scalars, are fresh objects, so no
        ' entries from an earlier message survive a reset.
        FIXClOrdID = Nothing
        OrderEvents = New List(Of ETIOrderEvent)

    End Sub

    ''' <summary>
    ''' Serializes the fields into the binary layout chosen by MessageVersion. Each branch writes
    ''' the header via WriteRBCHeaderME, then the fixed fields, then the repeating groups in the
    ''' order fills, legs, order events. Group counts are taken from the lists themselves, so a
    ''' written count always matches the number of entries that follow. A version with no matching
    ''' Case writes nothing and returns an empty array.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' To support backwards compatibility, always use the current MessageVersion
        Dim lstream As New MemoryStream
        ' All bytes accumulate in the memory stream. Nothing leaves this method until ToArray at
        ' the end.
        Dim lwriter As New BinaryWriter(lstream, Encoding.UTF8)

        ' The version is read once into a local, so every Select branch works from the same value
        ' for the whole build.
        Dim lMessageVersion As Int16 = MessageVersion
        ' Several version numbers share a layout. For example, 25 takes the same branch as 2, and
        ' 131 has its own branch apart from 130.
        Select Case lMessageVersion
            ' Oldest layout: no Side, no Crossed, no FIXClOrdID and no order events.
            ' MarketSegmentID follows ExecID.
            Case 1
                ' ProductComlexType

                ' ETI Header
                WriteRBCHeaderME(lwriter)

                ' MsgExecutionReportRevertableTrade

                ETIWriteUInt64(lwriter, OrderID)
                ETIWriteUInt64(lwriter, ClOrdID)
                ETIWriteUInt64(lwriter, OrigClOrdID)
                ETIWriteInt64(lwriter, SecurityID)
                ETIWriteUTCTimestamp(lwriter, ExecID)
                ETIWriteInt32(lwriter, MarketSegmentID)
                ETIWriteQty(lwriter, LeavesQty)
                ETIWriteQty(lwriter, CumQty)
                ETIWriteQty(lwriter, CxlQty)
                ' The leg count is written here in the fixed part, ahead of the fill count, even
                ' though the leg entries themselves are written after the fill entries. For
                ' example, 3 fills and 2 legs give counter16 = 2, then counter8 = 3, then three
                ' fill records, then two leg records.
                ETIWriteCounter16(lwriter, Convert.ToUInt16(LegExecs.Count))
                ETIWriteUInt16(lwriter, ExecRestatementReason)
                ETIWriteUInt8(lwriter, ProductComplex)
                ETIWriteChar(lwriter, OrdStatus)
                ETIWriteChar(lwriter, ExecType)
                ETIWriteUInt8(lwriter, Triggered)
                ' Convert.ToByte throws an OverflowException for 256 or more fills, which aborts
                ' the whole build.
                ETIWriteCounter8(lwriter, Convert.ToByte(Fills.Count))
                ' Seven pad bytes close the fixed part in this layout. Later versions trade pad
                ' bytes for new fields.
                ETIWritePad(lwriter, 7)

                ' Fills
                For Each lFill As ETIFill In Fills
                    ' Each fill record is price, quantity, match ID, exec ID and liquidity
                    ' indicator, followed by 3 pad bytes in this layout.
                    ETIWritePriceType(lwriter, lFill.FillPx)
                    ETIWriteQty(lwriter, lFill.FillQty)
                    ETIWriteUInt32(lwriter, lFill.FillMatchID)
                    ETIWriteInt32(lwriter, lFill.FillExecID)
                    ETIWriteUInt8(lwriter, lFill.FillLiquidityInd)

                    ETIWritePad(lwriter, 3)
                Next

                ' Instrument Leg Execs
                For Each lLegExecs As ETIInstrumentLegExec In LegExecs
                    ' Each leg record is security ID, price, quantity, exec ID, side and fill
                    ' index, followed by 6 pad bytes in this layout.
                    ETIWriteInt64(lwriter, lLegExecs.LegSecurityID)
                    ETIWritePriceType(lwriter, lLegExecs.LegLastPx)
                    ETIWriteQty(lwriter, lLegExecs.LegLastQty)
                    ETIWriteInt32(lwriter, lLegExecs.LegExecID)
                    ETIWriteUInt8(lwriter, lLegExecs.LegSide)
                    ETIWriteUInt8(lwriter, lLegExecs.NoFillsIndex)
                    ETIWritePad(lwriter, 6)
                Next

            ' Versions 2 and 25 use exactly the same byte sequence as version 1.
            Case 2, 25
                ' ProductComlexType

                ' ETI Header
                WriteRBCHeaderME(lwriter)

                ' MsgExecutionReportRevertableTrade


                ETIWriteUInt64(lwriter, OrderID)
                ETIWriteUInt64(lwriter, ClOrdID)
                ETIWriteUInt64(lwriter, OrigClOrdID)
                ETIWriteInt64(lwriter, SecurityID)
                ETIWriteUTCTimestamp(lwriter, ExecID)
                ETIWriteInt32(lwriter, MarketSegmentID)
                ETIWriteQty(lwriter, LeavesQty)
                ETIWriteQty(lwriter, CumQty)
                ETIWriteQty(lwriter, CxlQty)
                ETIWriteCounter16(lwriter, Convert.ToUInt16(LegExecs.Count))
                ETIWriteUInt16(lwriter, ExecRestatementReason)
                ETIWriteUInt8(lwriter, ProductComplex)
                ETIWriteChar(lwriter, OrdStatus)
                ETIWriteChar(lwriter, ExecType)
                ETIWriteUInt8(lwriter, Triggered)
                ETIWriteCounter8(lwriter, Convert.ToByte(Fills.Count))
                ETIWritePad(lwriter, 7)

                ' Fills
                For Each lFill As ETIFill In Fills
                    ETIWritePriceType(lwriter, lFill.FillPx)
                    ETIWriteQty(lwriter, lFill.FillQty)
                    ETIWriteUInt32(lwriter, lFill.FillMatchID)
                    ETIWriteInt32(lwriter, lFill.FillExecID)
                    ETIWriteUInt8(lwriter, lFill.FillLiquidityInd)

                    ETIWritePad(lwriter, 3)
                Next

                ' Instrument Leg Execs
                For Each lLegExecs As ETIInstrumentLegExec In LegExecs
                    ETIWriteInt64(lwriter, lLegExecs.LegSecurityID)
                    ETIWritePriceType(lwriter, lLegExecs.LegLastPx)
                    ETIWriteQty(lwriter, lLegExecs.LegLastQty)
                    ETIWriteInt32(lwriter, lLegExecs.LegExecID)
                    ETIWriteUInt8(lwriter, lLegExecs.LegSide)
                    ETIWriteUInt8(lwriter, lLegExecs.NoFillsIndex)
                    ETIWritePad(lwriter, 6)
                Next

            ' Same as version 1 except that Crossed is written after Triggered.
            Case 30, 40
                ' ProductComlexType

                ' ETI Header
                WriteRBCHeaderME(lwriter)

                ' MsgExecutionReportRevertableTrade

                ETIWriteUInt64(lwriter, OrderID)
                ETIWriteUInt64(lwriter, ClOrdID)
                ETIWriteUInt64(lwriter, OrigClOrdID)
                ETIWriteInt64(lwriter, SecurityID)
                ETIWriteUTCTimestamp(lwriter, ExecID)
                ETIWriteInt32(lwriter, MarketSegmentID)
                ETIWriteQty(lwriter, LeavesQty)
                ETIWriteQty(lwriter, CumQty)
                ETIWriteQty(lwriter, CxlQty)
                ETIWriteCounter16(lwriter, Convert.ToUInt16(LegExecs.Count))
                ETIWriteUInt16(lwriter, ExecRestatementReason)
                ETIWriteUInt8(lwriter, ProductComplex)
                ETIWriteChar(lwriter, OrdStatus)
                ETIWriteChar(lwriter, ExecType)
                ETIWriteUInt8(lwriter, Triggered)
                ' Crossed takes the place of one pad byte, which is why the trailing pad below
                ' drops from 7 to 6.
                ETIWriteUInt8(lwriter, Crossed)
                ETIWriteCounter8(lwriter, Convert.ToByte(Fills.Count))
                ' Six pad bytes here, one fewer than versions 1, 2 and 25, because Crossed was
                ' added.
                ETIWritePad(lwriter, 6)

                ' Fills
                For Each lFill As ETIFill In Fills
                    ETIWritePriceType(lwriter, lFill.FillPx)
                    ETIWriteQty(lwriter, lFill.FillQty)
                    ETIWriteUInt32(lwriter, lFill.FillMatchID)
                    ETIWriteInt32(lwriter, lFill.FillExecID)
                    ETIWriteUInt8(lwriter, lFill.FillLiquidityInd)

                    ETIWritePad(lwriter, 3)
                Next

                ' Instrument Leg Execs
                For Each lLegExecs As ETIInstrumentLegExec In LegExecs
                    ETIWriteInt64(lwriter, lLegExecs.LegSecurityID)
                    ETIWritePriceType(lwriter, lLegExecs.LegLastPx)
                    ETIWriteQty(lwriter, lLegExecs.LegLastQty)
                    ETIWriteInt32(lwriter, lLegExecs.LegExecID)
                    ETIWriteUInt8(lwriter, lLegExecs.LegSide)
                    ETIWriteUInt8(lwriter, lLegExecs.NoFillsIndex)
                    ETIWritePad(lwriter, 6)
                Next

            ' Adds Side after ExecRestatementReason. Everything else matches versions 30 and 40.
            Case 50
                ' ProductComlexType

                ' ETI Header
                WriteRBCHeaderME(lwriter)

                ' MsgExecutionReportRevertableTrade

                ETIWriteUInt64(lwriter, OrderID)
                ETIWriteUInt64(lwriter, ClOrdID)
                ETIWriteUInt64(lwriter, OrigClOrdID)
                ETIWriteInt64(lwriter, SecurityID)
                ETIWriteUTCTimestamp(lwriter, ExecID)
                ETIWriteInt32(lwriter, MarketSegmentID)
                ETIWriteQty(lwriter, LeavesQty)
                ETIWriteQty(lwriter, CumQty)
                ETIWriteQty(lwriter, CxlQty)
                ETIWriteCounter16(lwriter, Convert.ToUInt16(LegExecs.Count))
                ETIWriteUInt16(lwriter, ExecRestatementReason)
                ' Side takes another pad byte, so the trailing pad below drops from 6 to 5.
                ETIWriteUInt8(lwriter, Side)
                ETIWriteUInt8(lwriter, ProductComplex)
                ETIWriteChar(lwriter, OrdStatus)
                ETIWriteChar(lwriter, ExecType)
                ETIWriteUInt8(lwriter, Triggered)
                ETIWriteUInt8(lwriter, Crossed)
                ETIWriteCounter8(lwriter, Convert.ToByte(Fills.Count))
                ' Five pad bytes, one fewer than versions 30 and 40, because Side was added.
                ETIWritePad(lwriter, 5)

                ' Fills
                For Each lFill As ETIFill In Fills
                    ETIWritePriceType(lwriter, lFill.FillPx)
                    ETIWriteQty(lwriter, lFill.FillQty)
                    ETIWriteUInt32(lwriter, lFill.FillMatchID)
                    ETIWriteInt32(lwriter, lFill.FillExecID)
                    ETIWriteUInt8(lwriter, lFill.FillLiquidityInd)

                    ETIWritePad(lwriter, 3)
                Next

                ' Instrument Leg Execs
                For Each lLegExecs As ETIInstrumentLegExec In LegExecs
                    ETIWriteInt64(lwriter, lLegExecs.LegSecurityID)
                    ETIWritePriceType(lwriter, lLegExecs.LegLastPx)
                    ETIWriteQty(lwriter, lLegExecs.LegLastQty)
                    ETIWriteInt32(lwriter, lLegExecs.LegExecID)
                    ETIWriteUInt8(lwriter, lLegExecs.LegSide)
                    ETIWriteUInt8(lwriter, lLegExecs.NoFillsIndex)
                    ETIWritePad(lwriter, 6)
                Next

            ' Adds the 20-character FIXClOrdID between Crossed and the fill counter and cuts the
            ' trailing pad to a single byte.
            Case 60, 61
                ' ProductComlexType

                ' ETI Header
                WriteRBCHeaderME(lwriter)

                ' MsgExecutionReportRevertableTrade

                ETIWriteUInt64(lwriter, OrderID)
                ETIWriteUInt64(lwriter, ClOrdID)
                ETIWriteUInt64(lwriter, OrigClOrdID)
                ETIWriteInt64(lwriter, SecurityID)
                ETIWriteUTCTimestamp(lwriter, ExecID)
                ETIWriteInt32(lwriter, MarketSegmentID)
                ETIWriteQty(lwriter, LeavesQty)
                ETIWriteQty(lwriter, CumQty)
                ETIWriteQty(lwriter, CxlQty)
                ETIWriteCounter16(lwriter, Convert.ToUInt16(LegExecs.Count))
                ETIWriteUInt16(lwriter, ExecRestatementReason)
                ETIWriteUInt8(lwriter, Side)
                ETIWriteUInt8(lwriter, ProductComplex)
                ETIWriteChar(lwriter, OrdStatus)
                ETIWriteChar(lwriter, ExecType)
                ETIWriteUInt8(lwriter, Triggered)
                ETIWriteUInt8(lwriter, Crossed)
                ' Written as a fixed width of 20 so the fields after it keep a constant offset,
                ' whatever the string's length.
                ETIWriteString(lwriter, FIXClOrdID, 20)
                ETIWriteCounter8(lwriter, Convert.ToByte(Fills.Count))
                ' One pad byte replaces the five used in version 50.
                ETIWritePad(lwriter, 1)

                ' Fills
                For Each lFill As ETIFill In Fills
                    ETIWritePriceType(lwriter, lFill.FillPx)
                    ETIWriteQty(lwriter, lFill.FillQty)
                    ETIWriteUInt32(lwriter, lFill.FillMatchID)
                    ETIWriteInt32(lwriter, lFill.FillExecID)
                    ETIWriteUInt8(lwriter, lFill.FillLiquidityInd)

                    ETIWritePad(lwriter, 3)
                Next

                ' Instrument Leg Execs
                For Each lLegExecs As ETIInstrumentLegExec In LegExecs
                    ETIWriteInt64(lwriter, lLegExecs.LegSecurityID)
                    ETIWritePriceType(lwriter, lLegExecs.LegLastPx)
                    ETIWriteQty(lwriter, lLegExecs.LegLastQty)
                    ETIWriteInt32(lwriter, lLegExecs.LegExecID)
                    ETIWriteUInt8(lwriter, lLegExecs.LegSide)
                    ETIWriteUInt8(lwriter, lLegExecs.NoFillsIndex)
                    ETIWritePad(lwriter, 6)
                Next

            ' Two changes from versions 60 and 61. MarketSegmentID moves to after CxlQty, and the
            ' pad sizes inside the fill and leg records change.
            Case 70, 71, 80, 81, 90, 91
                ' ProductComlexType

                ' ETI Header
                WriteRBCHeaderME(lwriter)

                ' MsgExecutionReportRevertableTrade

                ETIWriteUInt64(lwriter, OrderID)
                ETIWriteUInt64(lwriter, ClOrdID)
                ETIWriteUInt64(lwriter, OrigClOrdID)
                ETIWriteInt64(lwriter, SecurityID)
                ETIWriteUTCTimestamp(lwriter, ExecID)
                ' In this layout the three quantities come straight after ExecID, with
                ' MarketSegmentID moved down to after CxlQty.
                ETIWriteQty(lwriter, LeavesQty)
                ETIWriteQty(lwriter, CumQty)
                ETIWriteQty(lwriter, CxlQty)
                ' MarketSegmentID now sits between CxlQty and the leg counter.
                ETIWriteInt32(lwriter, MarketSegmentID)
                ETIWriteCounter16(lwriter, Convert.ToUInt16(LegExecs.Count))
                ETIWriteUInt16(lwriter, ExecRestatementReason)
                ETIWriteUInt8(lwriter, Side)
                ETIWriteUInt8(lwriter, ProductComplex)
                ETIWriteChar(lwriter, OrdStatus)
                ETIWriteChar(lwriter, ExecType)
                ETIWriteUInt8(lwriter, Triggered)
                ETIWriteUInt8(lwriter, Crossed)
                ETIWriteString(lwriter, FIXClOrdID, 20)
                ETIWriteCounter8(lwriter, Convert.ToByte(Fills.Count))
                ' The trailing pad grows back to 5 bytes here, compared with 1 in versions 60 and
                ' 61.
                ETIWritePad(lwriter, 5)

                ' Fills
                For Each lFill As ETIFill In Fills
                    ETIWritePriceType(lwriter, lFill.FillPx)
                    ETIWriteQty(lwriter, lFill.FillQty)
                    ETIWriteUInt32(lwriter, lFill.FillMatchID)
                    ETIWriteInt32(lwriter, lFill.FillExecID)
                    ETIWriteUInt8(lwriter, lFill.FillLiquidityInd)

                    ' Fill records now end with 7 pad bytes instead of 3. The parser must skip the
                    ' same 7.
                    ETIWritePad(lwriter, 7)
                Next

                ' Instrument Leg Execs
                For Each lLegExecs As ETIInstrumentLegExec In LegExecs
                    ETIWriteInt64(lwriter, lLegExecs.LegSecurityID)
                    ETIWritePriceType(lwriter, lLegExecs.LegLastPx)
                    ETIWriteQty(lwriter, lLegExecs.LegLastQty)
                    ETIWriteInt32(lwriter, lLegExecs.LegExecID)
                    ETIWriteUInt8(lwriter, lLegExecs.LegSide)
                    ETIWriteUInt8(lwriter, lLegExecs.NoFillsIndex)
                    ' Leg records now end with 2 pad bytes instead of 6.
                    ETIWritePad(lwriter, 2)
                Next

            ' Adds a third repeating group, order events. Its 8-bit count follows the fill count
            ' and its entries come after the leg entries.
            Case 100, 101, 110, 111
                ' ProductComlexType

                ' ETI Header
                WriteRBCHeaderME(lwriter)

                ' MsgExecutionReportRevertableTrade

                ETIWriteUInt64(lwriter, OrderID)
                ETIWriteUInt64(lwriter, ClOrdID)
                ETIWriteUInt64(lwriter, OrigClOrdID)
                ETIWriteInt64(lwriter, SecurityID)
                ETIWriteUTCTimestamp(lwriter, ExecID)
                ETIWriteQty(lwriter, LeavesQty)
                ETIWriteQty(lwriter, CumQty)
                ETIWriteQty(lwriter, CxlQty)
                ETIWriteInt32(lwriter, MarketSegmentID)
                ETIWriteCounter16(lwriter, Convert.ToUInt16(LegExecs.Count))
                ETIWriteUInt16(lwriter, ExecRestatementReason)
                ETIWriteUInt8(lwriter, Side)
                ETIWriteUInt8(lwriter, ProductComplex)
                ETIWriteChar(lwriter, OrdStatus)
                ETIWriteChar(lwriter, ExecType)
                ETIWriteUInt8(lwriter, Triggered)
                ETIWriteUInt8(lwriter, Crossed)
                ETIWriteString(lwriter, FIXClOrdID, 20)
                ETIWriteCounter8(lwriter, Convert.ToByte(Fills.Count))
                ' The order event count is written right after the fill count. Like the fill
                ' count, it throws an OverflowException above 255 entries.
                ETIWriteCounter8(lwriter, Convert.ToByte(OrderEvents.Count))
                ' The second counter takes one pad byte, leaving 4.
                ETIWritePad(lwriter, 4)

                ' Fills
                For Each lFill As ETIFill In Fills
                    ETIWritePriceType(lwriter, lFill.FillPx)
                    ETIWriteQty(lwriter, lFill.FillQty)
                    ETIWriteUInt32(lwriter, lFill.FillMatchID)
                    ETIWriteInt32(lwriter, lFill.FillExecID)
                    ETIWriteUInt8(lwriter, lFill.FillLiquidityInd)

                    ETIWritePad(lwriter, 7)
                Next

                ' Instrument Leg Execs
                For Each lLegExecs As ETIInstrumentLegExec In LegExecs
                    ETIWriteInt64(lwriter, lLegExecs.LegSecurityID)
                    ETIWritePriceType(lwriter, lLegExecs.LegLastPx)
                    ETIWriteQty(lwriter, lLegExecs.LegLastQty)
                    ETIWriteInt32(lwriter, lLegExecs.LegExecID)
                    ETIWriteUInt8(lwriter, lLegExecs.LegSide)
                    ETIWriteUInt8(lwriter, lLegExecs.NoFillsIndex)
                    ETIWritePad(lwriter, 2)
                Next

                ' OrderEvents
                For Each lOrderEvents As ETIOrderEvent In OrderEvents
                    ' Each order event record is price, quantity, match ID and reason, followed by
                    ' 3 pad bytes.
                    ETIWritePriceType(lwriter, lOrderEvents.OrderEventPx)
                    ETIWriteQty(lwriter, lOrderEvents.OrderEventQty)
                    ETIWriteUInt32(lwriter, lOrderEvents.OrderEventMatchID)
                    ETIWriteUInt8(lwriter, lOrderEvents.OrderEventReason)
                    ETIWritePad(lwriter, 3)
                Next

            ' Adds MassOrderReportID after MarketSegmentID and drops the pad that followed the two
            ' 8-bit counters.
            Case 120, 121, 130, 140
                ' ProductComlexType

                ' ETI Header
                WriteRBCHeaderME(lwriter)

                ' MsgExecutionReportRevertableTrade
                ETIWriteUInt64(lwriter, OrderID)
                ETIWriteUInt64(lwriter, ClOrdID)
                ETIWriteUInt64(lwriter, OrigClOrdID)
                ETIWriteInt64(lwriter, SecurityID)
                ETIWriteUTCTimestamp(lwriter, ExecID)
                ETIWriteQty(lwriter, LeavesQty)
                ETIWriteQty(lwriter, CumQty)
                ETIWriteQty(lwriter, CxlQty)
                ETIWriteInt32(lwriter, MarketSegmentID)
                ' MassOrderReportID first appears in the layout here.
                ETIWriteUInt32(lwriter, MassOrderReportID)
                ETIWriteCounter16(lwriter, Convert.ToUInt16(LegExecs.Count))
                ETIWriteUInt16(lwriter, ExecRestatementReason)
                ETIWriteUInt8(lwriter, Side)
                ETIWriteUInt8(lwriter, ProductComplex)
                ETIWriteChar(lwriter, OrdStatus)
                ETIWriteChar(lwriter, ExecType)
                ETIWriteUInt8(lwriter, Triggered)
                ETIWriteUInt8(lwriter, Crossed)
                ETIWriteString(lwriter, FIXClOrdID, 20)
                ETIWriteCounter8(lwriter, Convert.ToByte(Fills.Count))
                ' No pad follows the counters in this layout. The fill entries start straight
                ' after the order event count.
                ETIWriteCounter8(lwriter, Convert.ToByte(OrderEvents.Count))

                ' Fills
                For Each lFill As ETIFill In Fills
                    ETIWritePriceType(lwriter, lFill.FillPx)
                    ETIWriteQty(lwriter, lFill.FillQty)
                    ETIWriteUInt32(lwriter, lFill.FillMatchID)
                    ETIWriteInt32(lwriter, lFill.FillExecID)
                    ETIWriteUInt8(lwriter, lFill.FillLiquidityInd)

                    ETIWritePad(lwriter, 7)
                Next

                ' Instrument Leg Execs
                For Each lLegExecs As ETIInstrumentLegExec In LegExecs
                    ETIWriteInt64(lwriter, lLegExecs.LegSecurityID)
                    ETIWritePriceType(lwriter, lLegExecs.LegLastPx)
                    ETIWriteQty(lwriter, lLegExecs.LegLastQty)
                    ETIWriteInt32(lwriter, lLegExecs.LegExecID)
                    ETIWriteUInt8(lwriter, lLegExecs.LegSide)
                    ETIWriteUInt8(lwriter, lLegExecs.NoFillsIndex)
                    ETIWritePad(lwriter, 2)
                Next

                ' OrderEvents
                For Each lOrderEvents As ETIOrderEvent In OrderEvents
                    ETIWritePriceType(lwriter, lOrderEvents.OrderEventPx)
                    ETIWriteQty(lwriter, lOrderEvents.OrderEventQty)
                    ETIWriteUInt32(lwriter, lOrderEvents.OrderEventMatchID)
                    ETIWriteUInt8(lwriter, lOrderEvents.OrderEventReason)
                    ETIWritePad(lwriter, 3)
                Next
            ' Like versions 120 through 140, but without FIXClOrdID, and with a 4-byte pad
            ' restored after the counters.
            Case 131
                ' ProductComlexType

                ' ETI Header
                WriteRBCHeaderME(lwriter)

                ' MsgExecutionReportRevertableTrade

                ETIWriteUInt64(lwriter, OrderID)
                ETIWriteUInt64(lwriter, ClOrdID)
                ETIWriteUInt64(lwriter, OrigClOrdID)
                ETIWriteInt64(lwriter, SecurityID)
                ETIWriteUTCTimestamp(lwriter, ExecID)
                ETIWriteQty(lwriter, LeavesQty)
                ETIWriteQty(lwriter, CumQty)
                ETIWriteQty(lwriter, CxlQty)
                ETIWriteInt32(lwriter, MarketSegmentID)
                ETIWriteUInt32(lwriter, MassOrderReportID)
                ETIWriteCounter16(lwriter, Convert.ToUInt16(LegExecs.Count))
                ETIWriteUInt16(lwriter, ExecRestatementReason)
                ETIWriteUInt8(lwriter, Side)
                ETIWriteUInt8(lwriter, ProductComplex)
                ETIWriteChar(lwriter, OrdStatus)
                ETIWriteChar(lwriter, ExecType)
                ETIWriteUInt8(lwriter, Triggered)
                ETIWriteUInt8(lwriter, Crossed)
                ' FIXClOrdID is not written in this version. The fill counter follows Crossed
                ' directly.
                ETIWriteCounter8(lwriter, Convert.ToByte(Fills.Count))
                ETIWriteCounter8(lwriter, Convert.ToByte(OrderEvents.Count))
                ' Four pad bytes follow the counters, as in versions 100 through 111.
                ETIWritePad(lwriter, 4)

                ' Fills
                For Each lFill As ETIFill In Fills
                    ETIWritePriceType(lwriter, lFill.FillPx)
                    ETIWriteQty(lwriter, lFill.FillQty)
                    ETIWriteUInt32(lwriter, lFill.FillMatchID)
                    ETIWriteInt32(lwriter, lFill.FillExecID)
                    ETIWriteUInt8(lwriter, lFill.FillLiquidityInd)

                    ETIWritePad(lwriter, 7)
                Next

                ' Instrument Leg Execs
                For Each lLegExecs As ETIInstrumentLegExec In LegExecs
                    ETIWriteInt64(lwriter, lLegExecs.LegSecurityID)
                    ETIWritePriceType(lwriter, lLegExecs.LegLastPx)
                    ETIWriteQty(lwriter, lLegExecs.LegLastQty)
                    ETIWriteInt32(lwriter, lLegExecs.LegExecID)
                    ETIWriteUInt8(lwriter, lLegExecs.LegSide)
                    ETIWriteUInt8(lwriter, lLegExecs.NoFillsIndex)
                    ETIWritePad(lwriter, 2)
                Next

                ' OrderEvents
                For Each lOrderEvents As ETIOrderEvent In OrderEvents
                    ETIWritePriceType(lwriter, lOrderEvents.OrderEventPx)
                    ETIWriteQty(lwriter, lOrderEvents.OrderEventQty)
                    ETIWriteUInt32(lwriter, lOrderEvents.OrderEventMatchID)
                    ETIWriteUInt8(lwriter, lOrderEvents.OrderEventReason)
                    ETIWritePad(lwriter, 3)
                Next
        End Select

        ' Returns whatever the chosen branch wrote. An unmatched version returns an empty array.
        Return lstream.ToArray()
    End Function

    ''' <summary>
    ''' Fills the fields from a byte buffer using the layout chosen by MessageVersion, mirroring
    ''' BuildMessageBytes branch by branch. Group counts are read in the fixed part and held in
    ''' locals until the fixed part ends. The groups are then read in the order fills, legs, order
    ''' events.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        ' The reader walks the buffer strictly in order, so each read depends on every earlier
        ' read and pad skip having consumed exactly the right number of bytes.
        Dim lstream As New MemoryStream(pbData)
        Dim lreader As New BinaryReader(lstream, Encoding.UTF8)

        ' The lists are replaced before the version check, so they hold only entries from this
        ' buffer. For an unmatched version they stay empty while the scalar fields keep their
        ' previous values.
        Fills = New List(Of ETIFill)
        LegExecs = New List(Of ETIInstrumentLegExec)
        OrderEvents = New List(Of ETIOrderEvent)

        ' Must be the same version the sender used to build the buffer, because the byte layouts
        ' of different versions are not interchangeable.
        Dim lMessageVersion As Int16 = MessageVersion
        Select Case lMessageVersion
            ' Mirror of the version 1 build branch. Side, Crossed, FIXClOrdID and
            ' MassOrderReportID are not assigned here, so they keep their prior values.
            Case 1
                ReadRBCHeaderME(lreader)

                ' MsgExecutionReportRevertableTrade
                OrderID = ETIReadUInt64(lreader)
                ClOrdID = ETIReadUInt64(lreader)
                OrigClOrdID = ETIReadUInt64(lreader)
                SecurityID = ETIReadInt64(lreader)
                ExecID = ETIReadUTCTimestamp(lreader)
                MarketSegmentID = ETIReadInt32(lreader)
                LeavesQty = ETIReadQty(lreader)
                CumQty = ETIReadQty(lreader)
                CxlQty = ETIReadQty(lreader)
                ' The leg count is read now but used only after all fill entries have been read,
                ' because the leg group comes second in the buffer.
                Dim lNumLegExecs As UShort? = ETIReadCounter16(lreader)
                ExecRestatementReason = ETIReadUInt16(lreader)
                ProductComplex = ETIReadUInt8(lreader)
                OrdStatus = ETIReadChar(lreader)
                ExecType = ETIReadChar(lreader)
                Triggered = ETIReadUInt8(lreader)
                ' The fill count drives the first loop below.
                Dim lNumEntries As Byte? = ETIReadCounter8(lreader)
                ETIReadPad(lreader, 7)

                ' The loop runs from 0 to count - 1. A count of 3 reads entries 0, 1 and 2; a
                ' count of 0 gives 0 To -1, which reads nothing.
                For i As Integer = 0 To Convert.ToInt32(lNumEntries) - 1
                    Dim lFill As New ETIFill
                    ' The entry is added to the list before its fields are read, and its
                    ' properties are then set on that same object.
                    Fills.Add(lFill)

                    lFill.FillPx = ETIReadPriceType(lreader)
                    lFill.FillQty = ETIReadQty(lreader)
                    lFill.FillMatchID = ETIReadUInt32(lreader)
                    lFill.FillExecID = ETIReadInt32(lreader)
                    lFill.FillLiquidityInd = ETIReadUInt8(lreader)
                    ETIReadPad(lreader, 3)
                Next

                ' Runs after the fill loop has consumed every fill record, which places the reader
                ' at the first leg record.
                For i As Integer = 0 To Convert.ToInt32(lNumLegExecs) - 1
                    Dim lLegExecs As New ETIInstrumentLegExec
                    LegExecs.Add(lLegExecs)

                    lLegExecs.LegSecurityID = ETIReadInt64(lreader)
                    lLegExecs.LegLastPx = ETIReadPriceType(lreader)
                    lLegExecs.LegLastQty = ETIReadQty(lreader)
                    lLegExecs.LegExecID = ETIReadInt32(lreader)
                    lLegExecs.LegSide = ETIReadUInt8(lreader)
                    lLegExecs.NoFillsIndex = ETIReadUInt8(lreader)
                    ETIReadPad(lreader, 6)
                Next
            ' Mirror of the version 2/25 build branch, the same byte layout as version 1.
            Case 2, 25
                ReadRBCHeaderME(lreader)

                ' MsgExecutionReportRevertableTrade
                OrderID = ETIReadUInt64(lreader)
                ClOrdID = ETIReadUInt64(lreader)
                OrigClOrdID = ETIReadUInt64(lreader)
                SecurityID = ETIReadInt64(lreader)
                ExecID = ETIReadUTCTimestamp(lreader)
                MarketSegmentID = ETIReadInt32(lreader)
                LeavesQty = ETIReadQty(lreader)
                CumQty = ETIReadQty(lreader)
                CxlQty = ETIReadQty(lreader)
                Dim lNumLegExecs As UShort? = ETIReadCounter16(lreader)
                ExecRestatementReason = ETIReadUInt16(lreader)
                ProductComplex = ETIReadUInt8(lreader)
                OrdStatus = ETIReadChar(lreader)
                ExecType = ETIReadChar(lreader)
                Triggered = ETIReadUInt8(lreader)
                Dim lNumEntries As Byte? = ETIReadCounter8(lreader)
                ETIReadPad(lreader, 7)

                For i As Integer = 0 To Convert.ToInt32(lNumEntries) - 1
                    Dim lFill As New ETIFill
                    Fills.Add(lFill)

                    lFill.FillPx = ETIReadPriceType(lreader)
                    lFill.FillQty = ETIReadQty(lreader)
                    lFill.FillMatchID = ETIReadUInt32(lreader)
                    lFill.FillExecID = ETIReadInt32(lreader)
                    lFill.FillLiquidityInd = ETIReadUInt8(lreader)
                    ETIReadPad(lreader, 3)
                Next

                For i As Integer = 0 To Convert.ToInt32(lNumLegExecs) - 1
                    Dim lLegExecs As New ETIInstrumentLegExec
                    LegExecs.Add(lLegExecs)

                    lLegExecs.LegSecurityID = ETIReadInt64(lreader)
                    lLegExecs.LegLastPx = ETIReadPriceType(lreader)
                    lLegExecs.LegLastQty = ETIReadQty(lreader)
                    lLegExecs.LegExecID = ETIReadInt32(lreader)
                    lLegExecs.LegSide = ETIReadUInt8(lreader)
                    lLegExecs.NoFillsIndex = ETIReadUInt8(lreader)
                    ETIReadPad(lreader, 6)
                Next
            ' Mirror of the version 30/40 build branch, which adds Crossed.
            Case 30, 40
                ReadRBCHeaderME(lreader)

                ' MsgExecutionReportRevertableTrade
                OrderID = ETIReadUInt64(lreader)
                ClOrdID = ETIReadUInt64(lreader)
                OrigClOrdID = ETIReadUInt64(lreader)
                SecurityID = ETIReadInt64(lreader)
                ExecID = ETIReadUTCTimestamp(lreader)
                MarketSegmentID = ETIReadInt32(lreader)
                LeavesQty = ETIReadQty(lreader)
                CumQty = ETIReadQty(lreader)
                CxlQty = ETIReadQty(lreader)
                Dim lNumLegExecs As UShort? = ETIReadCounter16(lreader)
                ExecRestatementReason = ETIReadUInt16(lreader)
                ProductComplex = ETIReadUInt8(lreader)
                OrdStatus = ETIReadChar(lreader)
                ExecType = ETIReadChar(lreader)
                Triggered = ETIReadUInt8(lreader)
                ' Crossed is read here, so only 6 pad bytes follow the fill counter.
                Crossed = ETIReadUInt8(lreader)
                Dim lNumEntries As Byte? = ETIReadCounter8(lreader)
                ETIReadPad(lreader, 6)

                For i As Integer = 0 To Convert.ToInt32(lNumEntries) - 1
                    Dim lFill As New ETIFill
                    Fills.Add(lFill)

                    lFill.FillPx = ETIReadPriceType(lreader)
                    lFill.FillQty = ETIReadQty(lreader)
                    lFill.FillMatchID = ETIReadUInt32(lreader)
                    lFill.FillExecID = ETIReadInt32(lreader)
                    lFill.FillLiquidityInd = ETIReadUInt8(lreader)
                    ETIReadPad(lreader, 3)
                Next

                For i As Integer = 0 To Convert.ToInt32(lNumLegExecs) - 1
                    Dim lLegExecs As New ETIInstrumentLegExec
                    LegExecs.Add(lLegExecs)

                    lLegExecs.LegSecurityID = ETIReadInt64(lreader)
                    lLegExecs.LegLastPx = ETIReadPriceType(lreader)
                    lLegExecs.LegLastQty = ETIReadQty(lreader)
                    lLegExecs.LegExecID = ETIReadInt32(lreader)
                    lLegExecs.LegSide = ETIReadUInt8(lreader)
                    lLegExecs.NoFillsIndex = ETIReadUInt8(lreader)
                    ETIReadPad(lreader, 6)
                Next

            ' Mirror of the version 50 build branch, which adds Side.
            Case 50
                ReadRBCHeaderME(lreader)

                ' MsgExecutionReportRevertableTrade
                OrderID = ETIReadUInt64(lreader)
                ClOrdID = ETIReadUInt64(lreader)
                OrigClOrdID = ETIReadUInt64(lreader)
                SecurityID = ETIReadInt64(lreader)
                ExecID = ETIReadUTCTimestamp(lreader)
                MarketSegmentID = ETIReadInt32(lreader)
                LeavesQty = ETIReadQty(lreader)
                CumQty = ETIReadQty(lreader)
                CxlQty = ETIReadQty(lreader)
                Dim lNumLegExecs As UShort? = ETIReadCounter16(lreader)
                ExecRestatementReason = ETIReadUInt16(lreader)
                ' Side sits between ExecRestatementReason and ProductComplex from this version
                ' onward.
                Side = ETIReadUInt8(lreader)
                ProductComplex = ETIReadUInt8(lreader)
                OrdStatus = ETIReadChar(lreader)
                ExecType = ETIReadChar(lreader)
                Triggered = ETIReadUInt8(lreader)
                Crossed = ETIReadUInt8(lreader)
                Dim lNumEntries As Byte? = ETIReadCounter8(lreader)
                ETIReadPad(lreader, 5)

                For i As Integer = 0 To Convert.ToInt32(lNumEntries) - 1
                    Dim lFill As New ETIFill
                    Fills.Add(lFill)

                    lFill.FillPx = ETIReadPriceType(lreader)
                    lFill.FillQty = ETIReadQty(lreader)
                    lFill.FillMatchID = ETIReadUInt32(lreader)
                    lFill.FillExecID = ETIReadInt32(lreader)
                    lFill.FillLiquidityInd = ETIReadUInt8(lreader)
                    ETIReadPad(lreader, 3)
                Next

                For i As Integer = 0 To Convert.ToInt32(lNumLegExecs) - 1
                    Dim lLegExecs As New ETIInstrumentLegExec
                    LegExecs.Add(lLegExecs)

                    lLegExecs.LegSecurityID = ETIReadInt64(lreader)
                    lLegExecs.LegLastPx = ETIReadPriceType(lreader)
                    lLegExecs.LegLastQty = ETIReadQty(lreader)
                    lLegExecs.LegExecID = ETIReadInt32(lreader)
                    lLegExecs.LegSide = ETIReadUInt8(lreader)
                    lLegExecs.NoFillsIndex = ETIReadUInt8(lreader)
                    ETIReadPad(lreader, 6)
                Next
            ' Mirror of the version 60/61 build branch, which adds FIXClOrdID and leaves a 1-byte
            ' pad.
            Case 60, 61
                ReadRBCHeaderME(lreader)

                ' MsgExecutionReportRevertableTrade
                OrderID = ETIReadUInt64(lreader)
                ClOrdID = ETIReadUInt64(lreader)
                OrigClOrdID = ETIReadUInt64(lreader)
                SecurityID = ETIReadInt64(lreader)
                ExecID = ETIReadUTCTimestamp(lreader)
                MarketSegmentID = ETIReadInt32(lreader)
                LeavesQty = ETIReadQty(lreader)
                CumQty = ETIReadQty(lreader)
                CxlQty = ETIReadQty(lreader)
                Dim lNumLegExecs As UShort? = ETIReadCounter16(lreader)
                ExecRestatementReason = ETIReadUInt16(lreader)
                Side = ETIReadUInt8(lreader)
                ProductComplex = ETIReadUInt8(lreader)
                OrdStatus = ETIReadChar(lreader)
                ExecType = ETIReadChar(lreader)
                Triggered = ETIReadUInt8(lreader)
                Crossed = ETIReadUInt8(lreader)
                ' Reads a fixed 20-character field to match the fixed-width write.
                FIXClOrdID = ETIReadString(lreader, 20)
                Dim lNumEntries As Byte? = ETIReadCounter8(lreader)
                ETIReadPad(lreader, 1)

                For i As Integer = 0 To Convert.ToInt32(lNumEntries) - 1
                    Dim lFill As New ETIFill
                    Fills.Add(lFill)

                    lFill.FillPx = ETIReadPriceType(lreader)
                    lFill.FillQty = ETIReadQty(lreader)
                    lFill.FillMatchID = ETIReadUInt32(lreader)
                    lFill.FillExecID = ETIReadInt32(lreader)
                    lFill.FillLiquidityInd = ETIReadUInt8(lreader)
                    ETIReadPad(lreader, 3)
                Next

                For i As Integer = 0 To Convert.ToInt32(lNumLegExecs) - 1
                    Dim lLegExecs As New ETIInstrumentLegExec
                    LegExecs.Add(lLegExecs)

                    lLegExecs.LegSecurityID = ETIReadInt64(lreader)
                    lLegExecs.LegLastPx = ETIReadPriceType(lreader)
                    lLegExecs.LegLastQty = ETIReadQty(lreader)
                    lLegExecs.LegExecID = ETIReadInt32(lreader)
                    lLegExecs.LegSide = ETIReadUInt8(lreader)
                    lLegExecs.NoFillsIndex = ETIReadUInt8(lreader)
                    ETIReadPad(lreader, 6)
                Next
            ' Mirror of the version 70–91 build branch: MarketSegmentID is moved and the record
            ' pads change.
            Case 70, 71, 80, 81, 90, 91
                ReadRBCHeaderME(lreader)

                ' MsgExecutionReportRevertableTrade
                OrderID = ETIReadUInt64(lreader)
                ClOrdID = ETIReadUInt64(lreader)
                OrigClOrdID = ETIReadUInt64(lreader)
                SecurityID = ETIReadInt64(lreader)
                ExecID = ETIReadUTCTimestamp(lreader)
                LeavesQty = ETIReadQty(lreader)
                CumQty = ETIReadQty(lreader)
                CxlQty = ETIReadQty(lreader)
                ' MarketSegmentID is read after the quantities in this layout. Reading it at the
                ' older position would shift every later field.
                MarketSegmentID = ETIReadInt32(lreader)
                Dim lNumLegExecs As UShort? = ETIReadCounter16(lreader)
                ExecRestatementReason = ETIReadUInt16(lreader)
                Side = ETIReadUInt8(lreader)
                ProductComplex = ETIReadUInt8(lreader)
                OrdStatus = ETIReadChar(lreader)
                ExecType = ETIReadChar(lreader)
                Triggered = ETIReadUInt8(lreader)
                Crossed = ETIReadUInt8(lreader)
                FIXClOrdID = ETIReadString(lreader, 20)
                Dim lNumEntries As Byte? = ETIReadCounter8(lreader)
                ETIReadPad(lreader, 5)

                For i As Integer = 0 To Convert.ToInt32(lNumEntries) - 1
                    Dim lFill As New ETIFill
                    Fills.Add(lFill)

                    lFill.FillPx = ETIReadPriceType(lreader)
                    lFill.FillQty = ETIReadQty(lreader)
                    lFill.FillMatchID = ETIReadUInt32(lreader)
                    lFill.FillExecID = ETIReadInt32(lreader)
                    lFill.FillLiquidityInd = ETIReadUInt8(lreader)
                    ' Skips 7 bytes after each fill record, matching the write side for these
                    ' versions.
                    ETIReadPad(lreader, 7)
                Next

                For i As Integer = 0 To Convert.ToInt32(lNumLegExecs) - 1
                    Dim lLegExecs As New ETIInstrumentLegExec
                    LegExecs.Add(lLegExecs)

                    lLegExecs.LegSecurityID = ETIReadInt64(lreader)
                    lLegExecs.LegLastPx = ETIReadPriceType(lreader)
                    lLegExecs.LegLastQty = ETIReadQty(lreader)
                    lLegExecs.LegExecID = ETIReadInt32(lreader)
                    lLegExecs.LegSide = ETIReadUInt8(lreader)
                    lLegExecs.NoFillsIndex = ETIReadUInt8(lreader)
                    ' Skips 2 bytes after each leg record, matching the write side for these
                    ' versions.
                    ETIReadPad(lreader, 2)
                Next
            ' Mirror of the version 100–111 build branch, which adds order events.
            Case 100, 101, 110, 111
                ReadRBCHeaderME(lreader)

                ' MsgExecutionReportRevertableTrade
                OrderID = ETIReadUInt64(lreader)
                ClOrdID = ETIReadUInt64(lreader)
                OrigClOrdID = ETIReadUInt64(lreader)
                SecurityID = ETIReadInt64(lreader)
                ExecID = ETIReadUTCTimestamp(lreader)
                LeavesQty = ETIReadQty(lreader)
                CumQty = ETIReadQty(lreader)
                CxlQty = ETIReadQty(lreader)
                MarketSegmentID = ETIReadInt32(lreader)
                Dim lNumLegExecs As UShort? = ETIReadCounter16(lreader)
                ExecRestatementReason = ETIReadUInt16(lreader)
                Side = ETIReadUInt8(lreader)
                ProductComplex = ETIReadUInt8(lreader)
                OrdStatus = ETIReadChar(lreader)
                ExecType = ETIReadChar(lreader)
                Triggered = ETIReadUInt8(lreader)
                Crossed = ETIReadUInt8(lreader)
                FIXClOrdID = ETIReadString(lreader, 20)
                Dim lNumEntries As Byte? = ETIReadCounter8(lreader)
                ' The order event count follows the fill count and drives the third loop.
                Dim lNumOrderEvents As Byte? = ETIReadCounter8(lreader)
                ETIReadPad(lreader, 4)

                For i As Integer = 0 To Convert.ToInt32(lNumEntries) - 1
                    Dim lFill As New ETIFill
                    Fills.Add(lFill)

                    lFill.FillPx = ETIReadPriceType(lreader)
                    lFill.FillQty = ETIReadQty(lreader)
                    lFill.FillMatchID = ETIReadUInt32(lreader)
                    lFill.FillExecID = ETIReadInt32(lreader)
                    lFill.FillLiquidityInd = ETIReadUInt8(lreader)
                    ETIReadPad(lreader, 7)
                Next

                For i As Integer = 0 To Convert.ToInt32(lNumLegExecs) - 1
                    Dim lLegExecs As New ETIInstrumentLegExec
                    LegExecs.Add(lLegExecs)

                    lLegExecs.LegSecurityID = ETIReadInt64(lreader)
                    lLegExecs.LegLastPx = ETIReadPriceType(lreader)
                    lLegExecs.LegLastQty = ETIReadQty(lreader)
                    lLegExecs.LegExecID = ETIReadInt32(lreader)
                    lLegExecs.LegSide = ETIReadUInt8(lreader)
                    lLegExecs.NoFillsIndex = ETIReadUInt8(lreader)
                    ETIReadPad(lreader, 2)
                Next

                ' Order event records are read last, after every fill and leg record.
                For i As Integer = 0 To Convert.ToInt32(lNumOrderEvents) - 1
                    Dim lOrderEvents As New ETIOrderEvent
                    OrderEvents.Add(lOrderEvents)

                    lOrderEvents.OrderEventPx = ETIReadPriceType(lreader)
                    lOrderEvents.OrderEventQty = ETIReadQty(lreader)
                    lOrderEvents.OrderEventMatchID = ETIReadUInt32(lreader)
                    lOrderEvents.OrderEventReason = ETIReadUInt8(lreader)
                    ETIReadPad(lreader, 3)
                Next
            ' Mirror of the version 120/121/130/140 build branch, which adds MassOrderReportID
            ' with no pad after the counters.
            Case 120, 121, 130, 140
                ReadRBCHeaderME(lreader)

                ' MsgExecutionReportRevertableTrade
                OrderID = ETIReadUInt64(lreader)
                ClOrdID = ETIReadUInt64(lreader)
                OrigClOrdID = ETIReadUInt64(lreader)
                SecurityID = ETIReadInt64(lreader)
                ExecID = ETIReadUTCTimestamp(lreader)
                LeavesQty = ETIReadQty(lreader)
                CumQty = ETIReadQty(lreader)
                CxlQty = ETIReadQty(lreader)
                MarketSegmentID = ETIReadInt32(lreader)
                ' MassOrderReportID sits between MarketSegmentID and the leg counter.
                MassOrderReportID = ETIReadUInt32(lreader)
                Dim lNumLegExecs As UShort? = ETIReadCounter16(lreader)
                ExecRestatementReason = ETIReadUInt16(lreader)
                Side = ETIReadUInt8(lreader)
                ProductComplex = ETIReadUInt8(lreader)
                OrdStatus = ETIReadChar(lreader)
                ExecType = ETIReadChar(lreader)
                Triggered = ETIReadUInt8(lreader)
                Crossed = ETIReadUInt8(lreader)
                FIXClOrdID = ETIReadString(lreader, 20)
                Dim lNumEntries As Byte? = ETIReadCounter8(lreader)
                ' No pad skip follows, matching the build branch, so the fill records begin right
                ' after this counter.
                Dim lNumOrderEvents As Byte? = ETIReadCounter8(lreader)

                For i As Integer = 0 To Convert.ToInt32(lNumEntries) - 1
                    Dim lFill As New ETIFill
                    Fills.Add(lFill)

                    lFill.FillPx = ETIReadPriceType(lreader)
                    lFill.FillQty = ETIReadQty(lreader)
                    lFill.FillMatchID = ETIReadUInt32(lreader)
                    lFill.FillExecID = ETIReadInt32(lreader)
                    lFill.FillLiquidityInd = ETIReadUInt8(lreader)
                    ETIReadPad(lreader, 7)
                Next

                For i As Integer = 0 To Convert.ToInt32(lNumLegExecs) - 1
                    Dim lLegExecs As New ETIInstrumentLegExec
                    LegExecs.Add(lLegExecs)

                    lLegExecs.LegSecurityID = ETIReadInt64(lreader)
                    lLegExecs.LegLastPx = ETIReadPriceType(lreader)
                    lLegExecs.LegLastQty = ETIReadQty(lreader)
                    lLegExecs.LegExecID = ETIReadInt32(lreader)
                    lLegExecs.LegSide = ETIReadUInt8(lreader)
                    lLegExecs.NoFillsIndex = ETIReadUInt8(lreader)
                    ETIReadPad(lreader, 2)
                Next

                For i As Integer = 0 To Convert.ToInt32(lNumOrderEvents) - 1
                    Dim lOrderEvents As New ETIOrderEvent
                    OrderEvents.Add(lOrderEvents)

                    lOrderEvents.OrderEventPx = ETIReadPriceType(lreader)
                    lOrderEvents.OrderEventQty = ETIReadQty(lreader)
                    lOrderEvents.OrderEventMatchID = ETIReadUInt32(lreader)
                    lOrderEvents.OrderEventReason = ETIReadUInt8(lreader)
                    ETIReadPad(lreader, 3)
                Next
            ' Mirror of the version 131 build branch: no FIXClOrdID, and a 4-byte pad after the
            ' counters.
            Case 131
                ReadRBCHeaderME(lreader)

                ' MsgExecutionReportRevertableTrade
                OrderID = ETIReadUInt64(lreader)
                ClOrdID = ETIReadUInt64(lreader)
                OrigClOrdID = ETIReadUInt64(lreader)
                SecurityID = ETIReadInt64(lreader)
                ExecID = ETIReadUTCTimestamp(lreader)
                LeavesQty = ETIReadQty(lreader)
                CumQty = ETIReadQty(lreader)
                CxlQty = ETIReadQty(lreader)
                MarketSegmentID = ETIReadInt32(lreader)
                MassOrderReportID = ETIReadUInt32(lreader)
                Dim lNumLegExecs As UShort? = ETIReadCounter16(lreader)
                ExecRestatementReason = ETIReadUInt16(lreader)
                Side = ETIReadUInt8(lreader)
                ProductComplex = ETIReadUInt8(lreader)
                OrdStatus = ETIReadChar(lreader)
                ExecType = ETIReadChar(lreader)
                Triggered = ETIReadUInt8(lreader)
                Crossed = ETIReadUInt8(lreader)
                ' FIXClOrdID is not read for this version, so it keeps whatever value it already
                ' held.
                Dim lNumEntries As Byte? = ETIReadCounter8(lreader)
                Dim lNumOrderEvents As Byte? = ETIReadCounter8(lreader)
                ETIReadPad(lreader, 4)

                For i As Integer = 0 To Convert.ToInt32(lNumEntries) - 1
                    Dim lFill As New ETIFill
                    Fills.Add(lFill)

                    lFill.FillPx = ETIReadPriceType(lreader)
                    lFill.FillQty = ETIReadQty(lreader)
                    lFill.FillMatchID = ETIReadUInt32(lreader)
                    lFill.FillExecID = ETIReadInt32(lreader)
                    lFill.FillLiquidityInd = ETIReadUInt8(lreader)
                    ETIReadPad(lreader, 7)
                Next

                For i As Integer = 0 To Convert.ToInt32(lNumLegExecs) - 1
                    Dim lLegExecs As New ETIInstrumentLegExec
                    LegExecs.Add(lLegExecs)

                    lLegExecs.LegSecurityID = ETIReadInt64(lreader)
                    lLegExecs.LegLastPx = ETIReadPriceType(lreader)
                    lLegExecs.LegLastQty = ETIReadQty(lreader)
                    lLegExecs.LegExecID = ETIReadInt32(lreader)
                    lLegExecs.LegSide = ETIReadUInt8(lreader)
                    lLegExecs.NoFillsIndex = ETIReadUInt8(lreader)
                    ETIReadPad(lreader, 2)
                Next

                ' The order event group again comes last.
                For i As Integer = 0 To Convert.ToInt32(lNumOrderEvents) - 1
                    Dim lOrderEvents As New ETIOrderEvent
                    OrderEvents.Add(lOrderEvents)

                    lOrderEvents.OrderEventPx = ETIReadPriceType(lreader)
                    lOrderEvents.OrderEventQty = ETIReadQty(lreader)
                    lOrderEvents.OrderEventMatchID = ETIReadUInt32(lreader)
                    lOrderEvents.OrderEventReason = ETIReadUInt8(lreader)
                    ETIReadPad(lreader, 3)
                Next
        End Select

    End Sub

    ''' <summary>
    ''' Renders the message as an XML string for tracing. The root element is named after the
    ''' message type, the header goes first, the scalar fields follow as attributes, and fills, legs
    ''' and order events become child elements in that order. The output does not depend on
    ''' MessageVersion.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim lDoc As New XmlDocument
        ' The element name comes from MessageType.ToString, so the root element is named after
        ' this message's type.
        Dim lRoot As XmlNode = lDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        lDoc.AppendChild(lRoot)
        ' The header attributes are added before any of this class's own attributes.
        TraceRBCHeaderME(lRoot)

        ' Every scalar field is emitted regardless of version, including those the current layout
        ' does not carry.
        XMLUtil.SaveAttribute(lRoot, "OrderID", OrderID)
        XMLUtil.SaveAttribute(lRoot, "ClOrdID", ClOrdID)
        XMLUtil.SaveAttribute(lRoot, "OrigClOrdID", OrigClOrdID)
        XMLUtil.SaveAttribute(lRoot, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(lRoot, "ExecID", ExecID)
        XMLUtil.SaveAttribute(lRoot, "MarketSegmentID", MarketSegmentID)
        ' Emitted even for versions whose byte layout has no MassOrderReportID.
        XMLUtil.SaveAttribute(lRoot, "MassOrderReportID", MassOrderReportID)

        XMLUtil.SaveAttribute(lRoot, "LeavesQty", LeavesQty)
        XMLUtil.SaveAttribute(lRoot, "CumQty", CumQty)
        XMLUtil.SaveAttribute(lRoot, "CxlQty", CxlQty)
        XMLUtil.SaveAttribute(lRoot, "ExecRestatementReason", ExecRestatementReason)
        XMLUtil.SaveAttribute(lRoot, "Side", Side)
        XMLUtil.SaveAttribute(lRoot, "ProductComplex", ProductComplex)
        XMLUtil.SaveAttribute(lRoot, "OrdStatus", OrdStatus)
        XMLUtil.SaveAttribute(lRoot, "ExecType", ExecType)
        XMLUtil.SaveAttribute(lRoot, "Triggered", Triggered)
        XMLUtil.SaveAttribute(lRoot, "Crossed", Crossed)
        ' Emitted for every version, including those without the 20-character field in their
        ' layout.
        XMLUtil.SaveAttribute(lRoot, "FIXClOrdID", FIXClOrdID)
        ' One variable is reused for each child element, and each element is appended to the root
        ' before its attributes are set.
        Dim lNode As XmlNode
        ' One Fill element is created per list entry, in list order.
        For Each lFill As ETIFill In Fills
            lNode = lDoc.CreateNode(XmlNodeType.Element, "Fill", "")
            lRoot.AppendChild(lNode)

            XMLUtil.SaveAttribute(lNode, "FillPx", lFill.FillPx)
            XMLUtil.SaveAttribute(lNode, "FillQty", lFill.FillQty)
            XMLUtil.SaveAttribute(lNode, "FillMatchID", lFill.FillMatchID)
            XMLUtil.SaveAttribute(lNode, "FillExecID", lFill.FillExecID)
            XMLUtil.SaveAttribute(lNode, "FillLiquidityInd", lFill.FillLiquidityInd)
        Next
        ' One InstrumentLegExec element is created per leg entry, after all Fill elements.
        For Each lLegExec As ETIInstrumentLegExec In LegExecs
            lNode = lDoc.CreateNode(XmlNodeType.Element, "InstrumentLegExec", "")
            lRoot.AppendChild(lNode)
            XMLUtil.SaveAttribute(lNode, "LegSecurityID", lLegExec.LegSecurityID)
            XMLUtil.SaveAttribute(lNode, "LegLastPx", lLegExec.LegLastPx)
            XMLUtil.SaveAttribute(lNode, "LegLastQty", lLegExec.LegLastQty)
            XMLUtil.SaveAttribute(lNode, "LegExecID", lLegExec.LegExecID)
            XMLUtil.SaveAttribute(lNode, "LegSide", lLegExec.LegSide)
            XMLUtil.SaveAttribute(lNode, "NoFillsIndex", lLegExec.NoFillsIndex)
        Next

        ' One element is created per order event, after all leg elements. For versions below 100
        ' the list is empty, so none are emitted.
        For Each lOrderEvents As ETIOrderEvent In OrderEvents
            lNode = lDoc.CreateNode(XmlNodeType.Element, "OrderEvent", "")  ' HAD to rename to singular to match DTD
            lRoot.AppendChild(lNode)
            XMLUtil.SaveAttribute(lNode, "OrderEventPx", lOrderEvents.OrderEventPx)
            XMLUtil.SaveAttribute(lNode, "OrderEventQty", lOrderEvents.OrderEventQty)
            XMLUtil.SaveAttribute(lNode, "OrderEventMatchID", lOrderEvents.OrderEventMatchID)
            XMLUtil.SaveAttribute(lNode, "OrderEventReason", lOrderEvents.OrderEventReason)
        Next
        ' Returns the root element's markup only, not a full document with an XML declaration.
        Return lRoot.OuterXml
    End Function

End Class
