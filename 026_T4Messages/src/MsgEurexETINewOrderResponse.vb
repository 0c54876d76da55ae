' Holds one new-order response and converts it between its public fields, a binary body whose
' layout depends on MessageVersion, and an XML trace. BuildMessageBytes and ParseMessageBytes
' share the same version groups and, within each group, write and read the same fields in the same
' order, so any change to one layout must be made in both. InitMessageData clears every field and
' leaves an empty OrderEvents list. BuildMessageXML emits all fields whatever the version.
Imports System.IO
Imports System.Xml

<CLSCompliant(False)>
Public Class MsgEurexETINewOrderResponse
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' All fields are nullable. InitMessageData sets them to Nothing, and ParseMessageBytes fills
    ''' only those that belong to the current version's layout.
    ''' </summary>
    Public OrderID As ULong?
    Public ClOrdID As ULong?
    Public SecurityID As Long?
    ''' <summary>
    ''' ExecID is held as a DateTime and goes through the same UTC timestamp writer and reader as
    ''' the two TrdRegTS fields.
    ''' </summary>
    Public ExecID As DateTime?
    ''' <summary>
    ''' LeavesQty and CxlQty exist only in the version 100 to 140 layouts, where they sit between
    ''' ExecID and TrdRegTSEntryTime.
    ''' </summary>
    Public LeavesQty As Double?
    Public CxlQty As Double?
    Public TrdRegTSEntryTime As DateTime?
    Public TrdRegTSTimePriority As DateTime?
    Public OrdStatus As Char?
    Public ExecType As Char?
    Public ExecRestatementReason As UShort?
    ''' <summary>
    ''' Crossed and Triggered appear from version 30 on, and TransactionDelayIndicator from version
    ''' 70 on. ProductComplex is present in every version.
    ''' </summary>
    Public Crossed As Byte?
    Public ProductComplex As Byte?
    Public Triggered As Byte?
    Public TransactionDelayIndicator As Byte?

    ''' <summary>
    ''' Goes on the wire only in versions 100 to 140, preceded by a 16-bit count of its entries.
    ''' </summary>
    Public OrderEvents As List(Of ETIOrderEvent)


    ''' <summary>
    ''' Used when building a message to send. Only the type and category are passed to the base.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETINewOrderResponse,
                   MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Used for received data. The version and the raw bytes are handed to the base together with
    ''' the type and category.
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.EurexETINewOrderResponse,
                   MessageCategory.Order,
                   piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' The base state is reset first, then this message's own fields.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

        MyBase.InitMessageData()

        OrderID = Nothing
        ClOrdID = Nothing
        SecurityID = Nothing
        ExecID = Nothing
        LeavesQty = Nothing
        CxlQty = Nothing
        TrdRegTSEntryTime = Nothing
        TrdRegTSTimePriority = Nothing
        OrdStatus = Nothing
        ExecType = Nothing
        ExecRestatementReason = Nothing
        ProductComplex = Nothing
        Crossed = Nothing
        Triggered = Nothing
        TransactionDelayIndicator = Nothing

        ' An empty list rather than Nothing, so the For Each loops in BuildMessageBytes and
        ' BuildMessageXML can run without a null check.
        OrderEvents = New List(Of ETIOrderEvent)

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oStream, System.Text.Encoding.UTF8)

        ' A version not listed in any Case writes nothing, so the method returns a zero-length
        ' array.
        Select Case MessageVersion
            ' Version 1 body: the header, the IDs, three timestamps, two chars and the restatement
            ' reason, then ProductComplex followed by 3 pad bytes.
            Case 1
                WriteResponseHeaderME(oWriter)
                ETIWriteUInt64(oWriter, OrderID)
                ETIWriteUInt64(oWriter, ClOrdID)
                ETIWriteInt64(oWriter, SecurityID)
                ETIWriteUTCTimestamp(oWriter, ExecID)
                ETIWriteUTCTimestamp(oWriter, TrdRegTSEntryTime)
                ETIWriteUTCTimestamp(oWriter, TrdRegTSTimePriority)
                ETIWriteChar(oWriter, OrdStatus)
                ETIWriteChar(oWriter, ExecType)
                ETIWriteUInt16(oWriter, ExecRestatementReason)
                ETIWriteUInt8(oWriter, ProductComplex)
                ETIWritePad(oWriter, 3)

            ' Versions 2 and 25 use exactly the version 1 layout.
            Case 2, 25
                WriteResponseHeaderME(oWriter)
                ETIWriteUInt64(oWriter, OrderID)
                ETIWriteUInt64(oWriter, ClOrdID)
                ETIWriteInt64(oWriter, SecurityID)
                ETIWriteUTCTimestamp(oWriter, ExecID)
                ETIWriteUTCTimestamp(oWriter, TrdRegTSEntryTime)
                ETIWriteUTCTimestamp(oWriter, TrdRegTSTimePriority)
                ETIWriteChar(oWriter, OrdStatus)
                ETIWriteChar(oWriter, ExecType)
                ETIWriteUInt16(oWriter, ExecRestatementReason)
                ETIWriteUInt8(oWriter, ProductComplex)
                ETIWritePad(oWriter, 3)

            ' The tail after ExecRestatementReason still has four slots, but now holds three byte
            ' fields and one pad byte instead of one byte field and three pad. Crossed comes
            ' before ProductComplex and Triggered after it.
            Case 30, 40, 50, 60, 61
                WriteResponseHeaderME(oWriter)
                ETIWriteUInt64(oWriter, OrderID)
                ETIWriteUInt64(oWriter, ClOrdID)
                ETIWriteInt64(oWriter, SecurityID)
                ETIWriteUTCTimestamp(oWriter, ExecID)
                ETIWriteUTCTimestamp(oWriter, TrdRegTSEntryTime)
                ETIWriteUTCTimestamp(oWriter, TrdRegTSTimePriority)
                ETIWriteChar(oWriter, OrdStatus)
                ETIWriteChar(oWriter, ExecType)
                ETIWriteUInt16(oWriter, ExecRestatementReason)
                ETIWriteUInt8(oWriter, Crossed)
                ETIWriteUInt8(oWriter, ProductComplex)
                ETIWriteUInt8(oWriter, Triggered)
                ETIWritePad(oWriter, 1)

            ' The last pad byte of the version 30 layout becomes TransactionDelayIndicator, so no
            ' padding is written.
            Case 70, 71, 80, 81, 90, 91
                WriteResponseHeaderME(oWriter)
                ETIWriteUInt64(oWriter, OrderID)
                ETIWriteUInt64(oWriter, ClOrdID)
                ETIWriteInt64(oWriter, SecurityID)
                ETIWriteUTCTimestamp(oWriter, ExecID)
                ETIWriteUTCTimestamp(oWriter, TrdRegTSEntryTime)
                ETIWriteUTCTimestamp(oWriter, TrdRegTSTimePriority)
                ETIWriteChar(oWriter, OrdStatus)
                ETIWriteChar(oWriter, ExecType)
                ETIWriteUInt16(oWriter, ExecRestatementReason)
                ETIWriteUInt8(oWriter, Crossed)
                ETIWriteUInt8(oWriter, ProductComplex)
                ETIWriteUInt8(oWriter, Triggered)
                ETIWriteUInt8(oWriter, TransactionDelayIndicator)

            ' Same as the version 70 layout plus LeavesQty and CxlQty after ExecID, then a counted
            ' group of order events.
            Case 100, 101, 110, 111, 120, 121, 130, 131, 140
                WriteResponseHeaderME(oWriter)
                ETIWriteUInt64(oWriter, OrderID)
                ETIWriteUInt64(oWriter, ClOrdID)
                ETIWriteInt64(oWriter, SecurityID)
                ETIWriteUTCTimestamp(oWriter, ExecID)
                ETIWriteQty(oWriter, LeavesQty)
                ETIWriteQty(oWriter, CxlQty)
                ETIWriteUTCTimestamp(oWriter, TrdRegTSEntryTime)
                ETIWriteUTCTimestamp(oWriter, TrdRegTSTimePriority)
                ETIWriteChar(oWriter, OrdStatus)
                ETIWriteChar(oWriter, ExecType)
                ETIWriteUInt16(oWriter, ExecRestatementReason)
                ETIWriteUInt8(oWriter, Crossed)
                ETIWriteUInt8(oWriter, ProductComplex)
                ETIWriteUInt8(oWriter, Triggered)
                ETIWriteUInt8(oWriter, TransactionDelayIndicator)
                ' Convert.ToUInt16 throws OverflowException if the list holds more than 65535
                ' events.
                ETIWriteCounter16(oWriter, Convert.ToUInt16(OrderEvents.Count))
                ' 7 pad bytes follow the 16-bit counter, before the first event.
                ETIWritePad(oWriter, 7)
                ' Events are written in list order as price, quantity, match ID and reason, then 3
                ' pad bytes. With an empty list, only the zero counter and its padding are
                ' written.
                For Each oVal In OrderEvents
                    ETIWritePriceType(oWriter, oVal.OrderEventPx)
                    ETIWriteQty(oWriter, oVal.OrderEventQty)
                    ETIWriteUInt32(oWriter, oVal.OrderEventMatchID)
                    ETIWriteUInt8(oWriter, oVal.OrderEventReason)
                    ETIWritePad(oWriter, 3)
                Next

        End Select

        ' ToArray returns the whole stream content regardless of the current position.
        Return oStream.ToArray

    End Function

    ''' <summary>
    ''' Must read exactly the sequence that BuildMessageBytes writes for the same version. A
    ''' mismatch in order or pad size shifts every later field.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData As Byte())

        Dim oStream As New MemoryStream(pbData)
        Dim oReader As New BinaryReader(oStream, System.Text.Encoding.UTF8)

        ' Replacing the list stops events from an earlier parse from piling up. The other fields
        ' are not reset here, so a field outside this version's layout keeps its prior value.
        OrderEvents = New List(Of ETIOrderEvent)

        ' For an unlisted version nothing is read and all fields except OrderEvents stay as they
        ' were.
        Select Case MessageVersion
            Case 1
                ReadResponseHeaderME(oReader)
                OrderID = ETIReadUInt64(oReader)
                ClOrdID = ETIReadUInt64(oReader)
                SecurityID = ETIReadInt64(oReader)
                ExecID = ETIReadUTCTimestamp(oReader)
                TrdRegTSEntryTime = ETIReadUTCTimestamp(oReader)
                TrdRegTSTimePriority = ETIReadUTCTimestamp(oReader)
                OrdStatus = ETIReadChar(oReader)
                ExecType = ETIReadChar(oReader)
                ExecRestatementReason = ETIReadUInt16(oReader)
                ProductComplex = ETIReadUInt8(oReader)
                ETIReadPad(oReader, 3)

            Case 2, 25
                ReadResponseHeaderME(oReader)
                OrderID = ETIReadUInt64(oReader)
                ClOrdID = ETIReadUInt64(oReader)
                SecurityID = ETIReadInt64(oReader)
                ExecID = ETIReadUTCTimestamp(oReader)
                TrdRegTSEntryTime = ETIReadUTCTimestamp(oReader)
                TrdRegTSTimePriority = ETIReadUTCTimestamp(oReader)
                OrdStatus = ETIReadChar(oReader)
                ExecType = ETIReadChar(oReader)
                ExecRestatementReason = ETIReadUInt16(oReader)
                ProductComplex = ETIReadUInt8(oReader)
                ETIReadPad(oReader, 3)

            Case 30, 40, 50, 60, 61
                ReadResponseHeaderME(oReader)
                OrderID = ETIReadUInt64(oReader)
                ClOrdID = ETIReadUInt64(oReader)
                SecurityID = ETIReadInt64(oReader)
                ExecID = ETIReadUTCTimestamp(oReader)
                TrdRegTSEntryTime = ETIReadUTCTimestamp(oReader)
                TrdRegTSTimePriority = ETIReadUTCTimestamp(oReader)
                OrdStatus = ETIReadChar(oReader)
                ExecType = ETIReadChar(oReader)
                ExecRestatementReason = ETIReadUInt16(oReader)
                Crossed = ETIReadUInt8(oReader)
                ProductComplex = ETIReadUInt8(oReader)
                Triggered = ETIReadUInt8(oReader)
                ETIReadPad(oReader, 1)

            Case 70, 71, 80, 81, 90, 91
                ReadResponseHeaderME(oReader)
                OrderID = ETIReadUInt64(oReader)
                ClOrdID = ETIReadUInt64(oReader)
                SecurityID = ETIReadInt64(oReader)
                ExecID = ETIReadUTCTimestamp(oReader)
                TrdRegTSEntryTime = ETIReadUTCTimestamp(oReader)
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
                SecurityID = ETIReadInt64(oReader)
                ExecID = ETIReadUTCTimestamp(oReader)
                LeavesQty = ETIReadQty(oReader)
                CxlQty = ETIReadQty(oReader)
                TrdRegTSEntryTime = ETIReadUTCTimestamp(oReader)
                TrdRegTSTimePriority = ETIReadUTCTimestamp(oReader)
                OrdStatus = ETIReadChar(oReader)
                ExecType = ETIReadChar(oReader)
                ExecRestatementReason = ETIReadUInt16(oReader)
                Crossed = ETIReadUInt8(oReader)
                ProductComplex = ETIReadUInt8(oReader)
                Triggered = ETIReadUInt8(oReader)
                TransactionDelayIndicator = ETIReadUInt8(oReader)
                ' The loop below runs this many times. For example, a count of 2 reads two
                ' records, each made of price, quantity, match ID and reason followed by 3 pad
                ' bytes. A count of 0 gives the range 0 To -1, so no records are read.
                Dim piNumOfOrderEvents = ETIReadCounter16(oReader)
                ETIReadPad(oReader, 7)
                For iNdx As Integer = 0 To Convert.ToInt32(piNumOfOrderEvents) - 1
                    Dim oVal As New ETIOrderEvent
                    ' The event is added before its fields are set. Because the list holds a
                    ' reference to the object, the values assigned afterwards still show in the
                    ' list.
                    OrderEvents.Add(oVal)
                    oVal.OrderEventPx = ETIReadPriceType(oReader)
                    oVal.OrderEventQty = ETIReadQty(oReader)
                    oVal.OrderEventMatchID = ETIReadUInt32(oReader)
                    oVal.OrderEventReason = ETIReadUInt8(oReader)
                    ETIReadPad(oReader, 3)
                Next

        End Select

    End Sub

    ''' <summary>
    ''' Writes every field and every order event regardless of MessageVersion, so the trace can
    ''' include fields the binary layout for this version does not carry.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Dim oXML As New XmlDocument
        ' The root element is named after the MessageType value as text.
        Dim oMsgNode As XmlNode = oXML.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        oXML.AppendChild(oMsgNode)

        ' The header attributes go first, on the same node as the body fields.
        TraceResponseHeaderME(oMsgNode)
        XMLUtil.SaveAttribute(oMsgNode, "OrderID", OrderID)
        XMLUtil.SaveAttribute(oMsgNode, "ClOrdID", ClOrdID)
        XMLUtil.SaveAttribute(oMsgNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(oMsgNode, "ExecID", ExecID)
        XMLUtil.SaveAttribute(oMsgNode, "LeavesQty", LeavesQty)
        XMLUtil.SaveAttribute(oMsgNode, "CxlQty", CxlQty)
        XMLUtil.SaveAttribute(oMsgNode, "TrdRegTSEntryTime", TrdRegTSEntryTime)
        XMLUtil.SaveAttribute(oMsgNode, "TrdRegTSTimePriority", TrdRegTSTimePriority)
        XMLUtil.SaveAttribute(oMsgNode, "OrdStatus", OrdStatus)
        XMLUtil.SaveAttribute(oMsgNode, "ExecType", ExecType)
        XMLUtil.SaveAttribute(oMsgNode, "ExecRestatementReason", ExecRestatementReason)
        XMLUtil.SaveAttribute(oMsgNode, "Crossed", Crossed)
        XMLUtil.SaveAttribute(oMsgNode, "ProductComplex", ProductComplex)
        XMLUtil.SaveAttribute(oMsgNode, "Triggered", Triggered)
        XMLUtil.SaveAttribute(oMsgNode, "TransactionDelayIndicator", TransactionDelayIndicator)

        ' Each event becomes one OrderEvent child element, in list order. It carries the same four
        ' values that are written to the binary group.
        For Each oVal In OrderEvents
            Dim oNode As XmlNode = oXML.CreateNode(XmlNodeType.Element, "OrderEvent", "")
            oMsgNode.AppendChild(oNode)
            XMLUtil.SaveAttribute(oNode, "OrderEventPx", oVal.OrderEventPx)
            XMLUtil.SaveAttribute(oNode, "OrderEventQty", oVal.OrderEventQty)
            XMLUtil.SaveAttribute(oNode, "OrderEventMatchID", oVal.OrderEventMatchID)
            XMLUtil.SaveAttribute(oNode, "OrderEventReason", oVal.OrderEventReason)
        Next

        ' Only the message element's markup is returned, not a full document with an XML
        ' declaration.
        Return oMsgNode.OuterXml

    End Function

    ''' <summary>
    ''' Responses of this type always report that they use a message sequence number.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return True
        End Get
    End Property

End Class
