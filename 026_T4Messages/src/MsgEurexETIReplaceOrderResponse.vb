' Holds the fields of a replace-order response and converts them between objects, a binary wire
' layout chosen by MessageVersion, and XML for logging. InitMessageData clears every field and
' gives OrderEvents an empty list. BuildMessageBytes writes the fields in the order the current
' version defines, and ParseMessageBytes reads them back in the same order. BuildMessageXML
' renders all fields whatever the version. MessageVersion must be set before building or parsing,
' and OrderEvents must not be Nothing when building or logging.
Imports System.IO
Imports System.Text
Imports System.Xml

<CLSCompliant(False)> Partial Public Class MsgEurexETIReplaceOrderResponse
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Every scalar field is nullable, so a field that the current version's layout does not carry
    ''' stays Nothing rather than taking a misleading default such as 0.
    ''' </summary>
    Public OrderID As UInt64?
    Public ClOrdID As UInt64?
    Public OrigClOrdID As UInt64?
    Public SecurityID As Int64?
    Public ExecID As DateTime?
    ''' <summary>
    ''' Its wire position depends on the version: before LeavesQty up to version 61, and after
    ''' CxlQty from version 70 on.
    ''' </summary>
    Public TrdRegTSTimePriority As DateTime?
    Public LeavesQty As Double?
    Public CumQty As Double?
    Public CxlQty As Double?
    Public OrdStatus As Char?
    Public ExecType As Char?
    Public ExecRestatementReason As UInt16?
    ''' <summary>
    ''' Crossed and Triggered are only written and read for versions 30 and above; versions 1, 2 and
    ''' 25 leave them untouched.
    ''' </summary>
    Public Crossed As Byte?
    Public ProductComplex As Byte?
    Public Triggered As Byte?
    ''' <summary>
    ''' Only carried by versions 70 and above.
    ''' </summary>
    Public TransactionDelayIndicator As Byte?
    ''' <summary>
    ''' The repeating group is serialized only for versions 100 to 140; other versions ignore it
    ''' when writing and leave it empty after parsing.
    ''' </summary>
    Public OrderEvents As List(Of ETIOrderEvent)

    ''' <summary>
    ''' Creates a new message.
    ''' </summary>
    Public Sub New()

        MyBase.New(MessageType.EurexETIReplaceOrderResponse, MessageCategory.Order)

    End Sub

    ''' <summary>
    ''' Creates a typed message around the supplied byte array (i.e. received from the socket).
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData() As Byte)

        MyBase.New(MessageType.EurexETIReplaceOrderResponse, MessageCategory.Order, piMessageVersion, pbData)

    End Sub

    ''' <summary>
    ''' See <see cref="Message.InitMessageData"/> for details.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

        ' The base state is reset before this class's own fields, so the header and body are both
        ' cleared by one call.
        MyBase.InitMessageData()

        OrderID = Nothing
        ClOrdID = Nothing
        OrigClOrdID = Nothing
        SecurityID = Nothing
        ExecID = Nothing
        TrdRegTSTimePriority = Nothing
        LeavesQty = Nothing
        CumQty = Nothing
        CxlQty = Nothing
        OrdStatus = Nothing
        ExecType = Nothing
        ExecRestatementReason = Nothing
        Crossed = Nothing
        ProductComplex = Nothing
        Triggered = Nothing
        TransactionDelayIndicator = Nothing
        ' An empty list rather than Nothing lets BuildMessageBytes and BuildMessageXML loop over
        ' it without a null check.
        OrderEvents = New List(Of ETIOrderEvent)

    End Sub

    ''' <summary>
    ''' Build the outgoing byte array.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        ' The writer appends each field to the memory stream in call order, so the order of the
        ' calls below is the wire layout itself.
        Dim oData As New MemoryStream()
        Dim oWriter As New BinaryWriter(oData, Encoding.UTF8)

        ' Each Case must match the Case with the same versions in ParseMessageBytes field for
        ' field, or the two will disagree on offsets. An unlisted version falls through to Case
        ' Else and yields an empty array.
        Select Case MessageVersion
            Case 1
                WriteResponseHeaderME(oWriter)
                ETIWriteUInt64(oWriter, OrderID)
                ETIWriteUInt64(oWriter, ClOrdID)
                ETIWriteUInt64(oWriter, OrigClOrdID)
                ETIWriteInt64(oWriter, SecurityID)
                ETIWriteUTCTimestamp(oWriter, ExecID)
                ETIWriteUTCTimestamp(oWriter, TrdRegTSTimePriority)
                ETIWriteQty(oWriter, LeavesQty)
                ETIWriteQty(oWriter, CumQty)
                ETIWriteQty(oWriter, CxlQty)
                ETIWriteChar(oWriter, OrdStatus)
                ETIWriteChar(oWriter, ExecType)
                ETIWriteUInt16(oWriter, ExecRestatementReason)
                ETIWriteUInt8(oWriter, ProductComplex)
                ETIWritePad(oWriter, 7)   'Pad to 8-byte boundary

            ' Versions 2 and 25 write exactly the same layout as version 1.
            Case 2, 25
                WriteResponseHeaderME(oWriter)
                ETIWriteUInt64(oWriter, OrderID)
                ETIWriteUInt64(oWriter, ClOrdID)
                ETIWriteUInt64(oWriter, OrigClOrdID)
                ETIWriteInt64(oWriter, SecurityID)
                ETIWriteUTCTimestamp(oWriter, ExecID)
                ETIWriteUTCTimestamp(oWriter, TrdRegTSTimePriority)
                ETIWriteQty(oWriter, LeavesQty)
                ETIWriteQty(oWriter, CumQty)
                ETIWriteQty(oWriter, CxlQty)
                ETIWriteChar(oWriter, OrdStatus)
                ETIWriteChar(oWriter, ExecType)
                ETIWriteUInt16(oWriter, ExecRestatementReason)
                ETIWriteUInt8(oWriter, ProductComplex)
                ETIWritePad(oWriter, 7)   'Pad to 8-byte boundary

            ' Compared with version 1, this adds Crossed and Triggered around ProductComplex and
            ' drops the pad from 7 to 5. The two extra bytes replace two pad bytes, so the total
            ' length is unchanged.
            Case 30, 40, 50, 60, 61
                WriteResponseHeaderME(oWriter)
                ETIWriteUInt64(oWriter, OrderID)
                ETIWriteUInt64(oWriter, ClOrdID)
                ETIWriteUInt64(oWriter, OrigClOrdID)
                ETIWriteInt64(oWriter, SecurityID)
                ETIWriteUTCTimestamp(oWriter, ExecID)
                ETIWriteUTCTimestamp(oWriter, TrdRegTSTimePriority)
                ETIWriteQty(oWriter, LeavesQty)
                ETIWriteQty(oWriter, CumQty)
                ETIWriteQty(oWriter, CxlQty)
                ETIWriteChar(oWriter, OrdStatus)
                ETIWriteChar(oWriter, ExecType)
                ETIWriteUInt16(oWriter, ExecRestatementReason)
                ETIWriteUInt8(oWriter, Crossed)
                ETIWriteUInt8(oWriter, ProductComplex)
                ETIWriteUInt8(oWriter, Triggered)
                ETIWritePad(oWriter, 5)   'Pad to 8-byte boundary

            ' Besides moving TrdRegTSTimePriority after CxlQty, this adds
            ' TransactionDelayIndicator and no padding. The tail after ExecRestatementReason is 4
            ' one-byte fields (4 bytes) instead of version 30's 3 fields plus 5 pad bytes (8
            ' bytes).
            Case 70, 71, 80, 81, 90, 91
                WriteResponseHeaderME(oWriter)
                ETIWriteUInt64(oWriter, OrderID)
                ETIWriteUInt64(oWriter, ClOrdID)
                ETIWriteUInt64(oWriter, OrigClOrdID)
                ETIWriteInt64(oWriter, SecurityID)
                ETIWriteUTCTimestamp(oWriter, ExecID)
                ETIWriteQty(oWriter, LeavesQty)
                ETIWriteQty(oWriter, CumQty)
                ETIWriteQty(oWriter, CxlQty)
                ETIWriteUTCTimestamp(oWriter, TrdRegTSTimePriority)
                ETIWriteChar(oWriter, OrdStatus)
                ETIWriteChar(oWriter, ExecType)
                ETIWriteUInt16(oWriter, ExecRestatementReason)
                ETIWriteUInt8(oWriter, Crossed)
                ETIWriteUInt8(oWriter, ProductComplex)
                ETIWriteUInt8(oWriter, Triggered)
                ETIWriteUInt8(oWriter, TransactionDelayIndicator)

            ' The same body as versions 70 to 91, followed by a 16-bit count, 7 pad bytes, and
            ' then one fixed-size record per order event.
            Case 100, 101, 110, 111, 120, 121, 130, 131, 140
                WriteResponseHeaderME(oWriter)
                ETIWriteUInt64(oWriter, OrderID)
                ETIWriteUInt64(oWriter, ClOrdID)
                ETIWriteUInt64(oWriter, OrigClOrdID)
                ETIWriteInt64(oWriter, SecurityID)
                ETIWriteUTCTimestamp(oWriter, ExecID)
                ETIWriteQty(oWriter, LeavesQty)
                ETIWriteQty(oWriter, CumQty)
                ETIWriteQty(oWriter, CxlQty)
                ETIWriteUTCTimestamp(oWriter, TrdRegTSTimePriority)
                ETIWriteChar(oWriter, OrdStatus)
                ETIWriteChar(oWriter, ExecType)
                ETIWriteUInt16(oWriter, ExecRestatementReason)
                ETIWriteUInt8(oWriter, Crossed)
                ETIWriteUInt8(oWriter, ProductComplex)
                ETIWriteUInt8(oWriter, Triggered)
                ETIWriteUInt8(oWriter, TransactionDelayIndicator)
                ' Convert.ToUInt16 throws OverflowException if the list holds more than 65535
                ' events, so no count is ever truncated.
                ETIWriteCounter16(oWriter, Convert.ToUInt16(OrderEvents.Count))
                ETIWritePad(oWriter, 7)   'Pad to 8-byte boundary
                ' The records follow in list order, and their number must equal the count written
                ' above, because the parser reads exactly that many.
                For Each oGroup As ETIOrderEvent In OrderEvents
                    ETIWritePriceType(oWriter, oGroup.OrderEventPx)  'may be null
                    ETIWriteQty(oWriter, oGroup.OrderEventQty)  'may be null
                    ETIWriteUInt32(oWriter, oGroup.OrderEventMatchID)
                    ETIWriteUInt8(oWriter, oGroup.OrderEventReason)
                    ETIWritePad(oWriter, 3)
                Next

            Case Else

        End Select

        ' For an unknown version nothing was written, so this returns a zero-length array.
        Return oData.ToArray()

    End Function

    ''' <summary>
    ''' Parse the supplied byte array.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

        Dim oData As New MemoryStream(pbData)
        Dim oReader As New BinaryReader(oData, Encoding.UTF8)
        ' The list is reset before reading, so parsing twice does not append to earlier events,
        ' and versions without the group end with an empty list.
        OrderEvents = New List(Of ETIOrderEvent)
        ' Fields that the chosen layout does not contain are not assigned here, so they keep
        ' whatever values they held before parsing.
        Select Case MessageVersion
            Case 1
                ReadResponseHeaderME(oReader)
                OrderID = ETIReadUInt64(oReader)
                ClOrdID = ETIReadUInt64(oReader)
                OrigClOrdID = ETIReadUInt64(oReader)
                SecurityID = ETIReadInt64(oReader)
                ExecID = ETIReadUTCTimestamp(oReader)
                TrdRegTSTimePriority = ETIReadUTCTimestamp(oReader)
                LeavesQty = ETIReadQty(oReader)
                CumQty = ETIReadQty(oReader)
                CxlQty = ETIReadQty(oReader)
                OrdStatus = ETIReadChar(oReader)
                ExecType = ETIReadChar(oReader)
                ExecRestatementReason = ETIReadUInt16(oReader)
                ProductComplex = ETIReadUInt8(oReader)
                ETIReadPad(oReader, 7)   'Pad to 8-byte boundary

            Case 2, 25
                ReadResponseHeaderME(oReader)
                OrderID = ETIReadUInt64(oReader)
                ClOrdID = ETIReadUInt64(oReader)
                OrigClOrdID = ETIReadUInt64(oReader)
                SecurityID = ETIReadInt64(oReader)
                ExecID = ETIReadUTCTimestamp(oReader)
                TrdRegTSTimePriority = ETIReadUTCTimestamp(oReader)
                LeavesQty = ETIReadQty(oReader)
                CumQty = ETIReadQty(oReader)
                CxlQty = ETIReadQty(oReader)
                OrdStatus = ETIReadChar(oReader)
                ExecType = ETIReadChar(oReader)
                ExecRestatementReason = ETIReadUInt16(oReader)
                ProductComplex = ETIReadUInt8(oReader)
                ETIReadPad(oReader, 7)   'Pad to 8-byte boundary

            Case 30, 40, 50, 60, 61
                ReadResponseHeaderME(oReader)
                OrderID = ETIReadUInt64(oReader)
                ClOrdID = ETIReadUInt64(oReader)
                OrigClOrdID = ETIReadUInt64(oReader)
                SecurityID = ETIReadInt64(oReader)
                ExecID = ETIReadUTCTimestamp(oReader)
                TrdRegTSTimePriority = ETIReadUTCTimestamp(oReader)
                LeavesQty = ETIReadQty(oReader)
                CumQty = ETIReadQty(oReader)
                CxlQty = ETIReadQty(oReader)
                OrdStatus = ETIReadChar(oReader)
                ExecType = ETIReadChar(oReader)
                ExecRestatementReason = ETIReadUInt16(oReader)
                Crossed = ETIReadUInt8(oReader)
                ProductComplex = ETIReadUInt8(oReader)
                Triggered = ETIReadUInt8(oReader)
                ETIReadPad(oReader, 5)   'Pad to 8-byte boundary

            Case 70, 71, 80, 81, 90, 91
                ReadResponseHeaderME(oReader)
                OrderID = ETIReadUInt64(oReader)
                ClOrdID = ETIReadUInt64(oReader)
                OrigClOrdID = ETIReadUInt64(oReader)
                SecurityID = ETIReadInt64(oReader)
                ExecID = ETIReadUTCTimestamp(oReader)
                LeavesQty = ETIReadQty(oReader)
                CumQty = ETIReadQty(oReader)
                CxlQty = ETIReadQty(oReader)
                TrdRegTSTimePriority = ETIReadUTCTimestamp(oReader)
                OrdStatus = ETIReadChar(oReader)
                ExecType = ETIReadChar(oReader)
                ExecRestatementReason = ETIReadUInt16(oReader)
                Crossed = ETIReadUInt8(oReader)
                ProductComplex = ETIReadUInt8(oReader)
                Triggered = ETIReadUInt8(oReader)
                TransactionDelayIndicator = ETIReadUInt8(oReader)

            Case 100, 101, 110, 111, 120, 121, 130, 131, 140
                ReadResponseHeaderME(oReader)
                OrderID = ETIReadUInt64(oReader)
                ClOrdID = ETIReadUInt64(oReader)
                OrigClOrdID = ETIReadUInt64(oReader)
                SecurityID = ETIReadInt64(oReader)
                ExecID = ETIReadUTCTimestamp(oReader)
                LeavesQty = ETIReadQty(oReader)
                CumQty = ETIReadQty(oReader)
                CxlQty = ETIReadQty(oReader)
                TrdRegTSTimePriority = ETIReadUTCTimestamp(oReader)
                OrdStatus = ETIReadChar(oReader)
                ExecType = ETIReadChar(oReader)
                ExecRestatementReason = ETIReadUInt16(oReader)
                Crossed = ETIReadUInt8(oReader)
                ProductComplex = ETIReadUInt8(oReader)
                Triggered = ETIReadUInt8(oReader)
                TransactionDelayIndicator = ETIReadUInt8(oReader)
                ' The count is read before the padding that follows it, and it decides how many
                ' event records are consumed.
                Dim oNoOrderEvents As UInt16? = ETIReadCounter16(oReader)
                ETIReadPad(oReader, 7)   'Pad to 8-byte boundary
                ' Convert.ToInt32 of a boxed Nothing returns 0, so a null counter reads no
                ' records. A counter of 2 runs i = 0 and 1 and reads two records.
                For i As Int32 = 0 To Convert.ToInt32(CObj(oNoOrderEvents)) - 1
                    Dim oGroup As New ETIOrderEvent
                    ' Each group is added before its fields are read, so if a read fails partway,
                    ' a partly filled group remains in the list.
                    Me.OrderEvents.Add(oGroup)
                    oGroup.OrderEventPx = ETIReadPriceType(oReader)
                    oGroup.OrderEventQty = ETIReadQty(oReader)
                    oGroup.OrderEventMatchID = ETIReadUInt32(oReader)
                    oGroup.OrderEventReason = ETIReadUInt8(oReader)
                    ETIReadPad(oReader, 3)
                Next

            ' An unknown version reads nothing and leaves every field as it was, except
            ' OrderEvents, which was emptied above.
            Case Else

        End Select

    End Sub

    ''' <summary>
    ''' Build the XML representing this message for logging.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        ' Every field is written as an attribute regardless of MessageVersion, so fields that the
        ' version does not carry appear with their Nothing value as XMLUtil renders it.
        Dim xmlDoc As New XmlDocument()
        ' The root element is named after the MessageType value, so each message type logs under
        ' its own tag.
        Dim msgNode As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        xmlDoc.AppendChild(msgNode)

        ' Header attributes come first, so they precede the body fields on the root element.
        TraceResponseHeaderME(msgNode)
        XMLUtil.SaveAttribute(msgNode, "OrderID", OrderID)
        XMLUtil.SaveAttribute(msgNode, "ClOrdID", ClOrdID)
        XMLUtil.SaveAttribute(msgNode, "OrigClOrdID", OrigClOrdID)
        XMLUtil.SaveAttribute(msgNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(msgNode, "ExecID", ExecID)
        XMLUtil.SaveAttribute(msgNode, "TrdRegTSTimePriority", TrdRegTSTimePriority)
        XMLUtil.SaveAttribute(msgNode, "LeavesQty", LeavesQty)
        XMLUtil.SaveAttribute(msgNode, "CumQty", CumQty)
        XMLUtil.SaveAttribute(msgNode, "CxlQty", CxlQty)
        XMLUtil.SaveAttribute(msgNode, "OrdStatus", OrdStatus)
        XMLUtil.SaveAttribute(msgNode, "ExecType", ExecType)
        XMLUtil.SaveAttribute(msgNode, "ExecRestatementReason", ExecRestatementReason)
        XMLUtil.SaveAttribute(msgNode, "Crossed", Crossed)
        XMLUtil.SaveAttribute(msgNode, "ProductComplex", ProductComplex)
        XMLUtil.SaveAttribute(msgNode, "Triggered", Triggered)
        XMLUtil.SaveAttribute(msgNode, "TransactionDelayIndicator", TransactionDelayIndicator)
        ' Each event becomes an OrderEvent child element of the root, in list order.
        For Each oEvent As ETIOrderEvent In OrderEvents
            Dim eNode As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "OrderEvent", "")
            msgNode.AppendChild(eNode)
            XMLUtil.SaveAttribute(eNode, "OrderEventPx", oEvent.OrderEventPx)
            XMLUtil.SaveAttribute(eNode, "OrderEventQty", oEvent.OrderEventQty)
            XMLUtil.SaveAttribute(eNode, "OrderEventMatchID", oEvent.OrderEventMatchID)
            XMLUtil.SaveAttribute(eNode, "OrderEventReason", oEvent.OrderEventReason)
        Next

        ' Only the root element's markup is returned, without an XML declaration.
        Return msgNode.OuterXml

    End Function

    ''' <summary>
    ''' This message type always reports that it uses message sequence numbers; the getter ignores
    ''' every field.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return True
        End Get
    End Property

End Class
