' Encodes and decodes the binary notification for a cancelled order, and renders it as XML for
' tracing. BuildMessageBytes and ParseMessageBytes both pick a layout from MessageVersion and walk
' the same fields in the same order. Both start with the base class's ME header helpers and end
' with padding. Versions share layouts in groups, and the groups differ only in the fields after
' CxlQty and in the pad length. The public fields carry the values between parsing, building and
' BuildMessageXML, which emits all of them whatever the version.
Imports System.IO
Imports System.Text
Imports System.Xml

<CLSCompliant(False)>
Public Class MsgEurexETICancelOrderNotification
    Inherits MsgEurexETIBase

#Region "Properties"

    ''' <summary>
    ''' OrderID through CxlQty occupy the same positions, right after the header, in every version
    ''' layout.
    ''' </summary>
    Public OrderID As Nullable(Of ULong)
    Public ClOrdID As Nullable(Of ULong)
    Public OrigClOrdID As Nullable(Of ULong)
    Public SecurityID As Nullable(Of Long)
    ''' <summary>
    ''' Held as a Date and moved through the UTC timestamp helpers, not as a plain integer.
    ''' </summary>
    Public ExecID As Nullable(Of Date)
    ''' <summary>
    ''' CumQty and CxlQty are Doubles converted by the quantity helpers on the way in and out.
    ''' </summary>
    Public CumQty As Nullable(Of Double)
    Public CxlQty As Nullable(Of Double)
    ''' <summary>
    ''' PartyIDEnteringTrader appears in every layout. PartyIDSessionID only appears from version 61
    ''' upward, straight after it.
    ''' </summary>
    Public PartyIDEnteringTrader As Nullable(Of UInteger)
    Public PartyIDSessionID As Nullable(Of UInteger)
    Public ExecRestatementReason As Nullable(Of UShort)
    ''' <summary>
    ''' PartyIDEnteringFirm, ProductComplex and Side are single bytes. Side is absent from version
    ''' 1.
    ''' </summary>
    Public PartyIDEnteringFirm As Nullable(Of Byte)
    ''' <summary>
    ''' OrdStatus and ExecType are single characters written and read through the ETI char helpers.
    ''' </summary>
    Public OrdStatus As Nullable(Of Char)
    Public ExecType As Nullable(Of Char)
    Public ProductComplex As Nullable(Of Byte)
    ''' <summary>
    ''' Missing from version 1. In every later layout it comes right after CxlQty.
    ''' </summary>
    Public MarketSegmentID As Nullable(Of Integer)
    Public Side As Nullable(Of Byte)
    ''' <summary>
    ''' Carried at a width argument of 20 by versions 60 through 140, except 131.
    ''' </summary>
    Public FIXClOrdID As String

#End Region

#Region "New"

    ''' <summary>
    ''' For building an outgoing notification. Every field starts as Nothing until set.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETICancelOrderNotification, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Passes the message type, the Order category, the version and the raw bytes to the base
    ''' constructor. Field decoding happens in ParseMessageBytes.
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.EurexETICancelOrderNotification, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

#End Region

#Region "InitMessageData"

    ''' <summary>
    ''' The base reset runs first. Then each field of this class is cleared, including
    ''' PartyIDSessionID and FIXClOrdID, which older layouts never set.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        OrderID = Nothing
        ClOrdID = Nothing
        OrigClOrdID = Nothing
        SecurityID = Nothing
        ExecID = Nothing
        CumQty = Nothing
        CxlQty = Nothing
        PartyIDEnteringTrader = Nothing
        PartyIDSessionID = Nothing
        ExecRestatementReason = Nothing
        PartyIDEnteringFirm = Nothing
        OrdStatus = Nothing
        ExecType = Nothing
        ProductComplex = Nothing
        MarketSegmentID = Nothing
        Side = Nothing
        FIXClOrdID = Nothing
    End Sub

#End Region

#Region "BuildMessageBytes / ParseMessageBytes"

    ''' <summary>
    ''' Writes the header, then the fields of the layout that MessageVersion selects. With a version
    ''' no Case lists, the result is a zero-length array.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As MemoryStream = New MemoryStream()
        ' The encoding is the shared UTF-8 instance, even though it is reached through
        ' ASCIIEncoding.
        Dim oBinaryWriter As BinaryWriter = New BinaryWriter(oMemoryStream, ASCIIEncoding.UTF8)

        ' Every Case must keep field order, widths and padding identical to the matching Case in
        ' ParseMessageBytes, or the reader's fields shift.
        Select Case MessageVersion

            Case 1
                WriteRBCHeaderME(oBinaryWriter)
                ETIWriteUInt64(oBinaryWriter, OrderID)
                ETIWriteUInt64(oBinaryWriter, ClOrdID)
                ETIWriteUInt64(oBinaryWriter, OrigClOrdID)
                ETIWriteInt64(oBinaryWriter, SecurityID)
                ETIWriteUTCTimestamp(oBinaryWriter, ExecID)
                ETIWriteQty(oBinaryWriter, CumQty)
                ETIWriteQty(oBinaryWriter, CxlQty)
                ' From PartyIDEnteringTrader to the end, version 1 takes 4 + 2 + 1 + 1 + 1 + 1 + 6
                ' pad = 16 bytes.
                ETIWriteUInt32(oBinaryWriter, PartyIDEnteringTrader)
                ETIWriteUInt16(oBinaryWriter, ExecRestatementReason)
                ETIWriteUInt8(oBinaryWriter, PartyIDEnteringFirm)
                ETIWriteChar(oBinaryWriter, OrdStatus)
                ETIWriteChar(oBinaryWriter, ExecType)
                ETIWriteUInt8(oBinaryWriter, ProductComplex)
                ETIWritePad(oBinaryWriter, 6)

            ' Versions 2 to 50 share one layout. MarketSegmentID and Side are added, and the pad
            ' drops from 6 to 1, so the part after CxlQty is 4 + 4 + 2 + 4×1 + 1 pad + 1 Side = 16
            ' bytes, the same as version 1.
            Case 2, 25, 30, 40, 50
                WriteRBCHeaderME(oBinaryWriter)
                ETIWriteUInt64(oBinaryWriter, OrderID)
                ETIWriteUInt64(oBinaryWriter, ClOrdID)
                ETIWriteUInt64(oBinaryWriter, OrigClOrdID)
                ETIWriteInt64(oBinaryWriter, SecurityID)
                ETIWriteUTCTimestamp(oBinaryWriter, ExecID)
                ETIWriteQty(oBinaryWriter, CumQty)
                ETIWriteQty(oBinaryWriter, CxlQty)
                ETIWriteInt32(oBinaryWriter, MarketSegmentID)
                ETIWriteUInt32(oBinaryWriter, PartyIDEnteringTrader)
                ETIWriteUInt16(oBinaryWriter, ExecRestatementReason)
                ETIWriteUInt8(oBinaryWriter, PartyIDEnteringFirm)
                ETIWriteChar(oBinaryWriter, OrdStatus)
                ETIWriteChar(oBinaryWriter, ExecType)
                ETIWriteUInt8(oBinaryWriter, ProductComplex)
                ETIWriteUInt8(oBinaryWriter, Side)
                ETIWritePad(oBinaryWriter, 1)

            ' Version 60 appends FIXClOrdID. Counting it at 20 bytes, the part after CxlQty grows
            ' to 16 + 20 + 4 more pad = 40 bytes.
            Case 60
                WriteRBCHeaderME(oBinaryWriter)
                ETIWriteUInt64(oBinaryWriter, OrderID)
                ETIWriteUInt64(oBinaryWriter, ClOrdID)
                ETIWriteUInt64(oBinaryWriter, OrigClOrdID)
                ETIWriteInt64(oBinaryWriter, SecurityID)
                ETIWriteUTCTimestamp(oBinaryWriter, ExecID)
                ETIWriteQty(oBinaryWriter, CumQty)
                ETIWriteQty(oBinaryWriter, CxlQty)
                ETIWriteInt32(oBinaryWriter, MarketSegmentID)
                ETIWriteUInt32(oBinaryWriter, PartyIDEnteringTrader)
                ETIWriteUInt16(oBinaryWriter, ExecRestatementReason)
                ETIWriteUInt8(oBinaryWriter, PartyIDEnteringFirm)
                ETIWriteChar(oBinaryWriter, OrdStatus)
                ETIWriteChar(oBinaryWriter, ExecType)
                ETIWriteUInt8(oBinaryWriter, ProductComplex)
                ETIWriteUInt8(oBinaryWriter, Side)
                ETIWriteString(oBinaryWriter, FIXClOrdID, 20)
                ETIWritePad(oBinaryWriter, 5)

            ' Version 61 inserts the 4-byte PartyIDSessionID and cuts the pad from 5 to 1. The
            ' part after CxlQty stays at 40 bytes, but every field from ExecRestatementReason on
            ' moves 4 bytes later than in version 60.
            Case 61
                WriteRBCHeaderME(oBinaryWriter)
                ETIWriteUInt64(oBinaryWriter, OrderID)
                ETIWriteUInt64(oBinaryWriter, ClOrdID)
                ETIWriteUInt64(oBinaryWriter, OrigClOrdID)
                ETIWriteInt64(oBinaryWriter, SecurityID)
                ETIWriteUTCTimestamp(oBinaryWriter, ExecID)
                ETIWriteQty(oBinaryWriter, CumQty)
                ETIWriteQty(oBinaryWriter, CxlQty)
                ETIWriteInt32(oBinaryWriter, MarketSegmentID)
                ETIWriteUInt32(oBinaryWriter, PartyIDEnteringTrader)
                ' PartyIDSessionID must sit between PartyIDEnteringTrader and
                ' ExecRestatementReason, matching ParseMessageBytes for versions 61 and up.
                ETIWriteUInt32(oBinaryWriter, PartyIDSessionID)
                ETIWriteUInt16(oBinaryWriter, ExecRestatementReason)
                ETIWriteUInt8(oBinaryWriter, PartyIDEnteringFirm)
                ETIWriteChar(oBinaryWriter, OrdStatus)
                ETIWriteChar(oBinaryWriter, ExecType)
                ETIWriteUInt8(oBinaryWriter, ProductComplex)
                ETIWriteUInt8(oBinaryWriter, Side)
                ETIWriteString(oBinaryWriter, FIXClOrdID, 20)
                ETIWritePad(oBinaryWriter, 1)

            ' Versions 70 through 140 repeat the version 61 layout unchanged, except 131, which
            ' has its own Case below.
            Case 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 140
                WriteRBCHeaderME(oBinaryWriter)
                ETIWriteUInt64(oBinaryWriter, OrderID)
                ETIWriteUInt64(oBinaryWriter, ClOrdID)
                ETIWriteUInt64(oBinaryWriter, OrigClOrdID)
                ETIWriteInt64(oBinaryWriter, SecurityID)
                ETIWriteUTCTimestamp(oBinaryWriter, ExecID)
                ETIWriteQty(oBinaryWriter, CumQty)
                ETIWriteQty(oBinaryWriter, CxlQty)
                ETIWriteInt32(oBinaryWriter, MarketSegmentID)
                ETIWriteUInt32(oBinaryWriter, PartyIDEnteringTrader)
                ETIWriteUInt32(oBinaryWriter, PartyIDSessionID)
                ETIWriteUInt16(oBinaryWriter, ExecRestatementReason)
                ETIWriteUInt8(oBinaryWriter, PartyIDEnteringFirm)
                ETIWriteChar(oBinaryWriter, OrdStatus)
                ETIWriteChar(oBinaryWriter, ExecType)
                ETIWriteUInt8(oBinaryWriter, ProductComplex)
                ETIWriteUInt8(oBinaryWriter, Side)
                ETIWriteString(oBinaryWriter, FIXClOrdID, 20)
                ETIWritePad(oBinaryWriter, 1)

            ' Version 131 drops FIXClOrdID and pads with 5 bytes. The part after CxlQty is 19 + 5
            ' = 24 bytes, not 40.
            Case 131
                WriteRBCHeaderME(oBinaryWriter)
                ETIWriteUInt64(oBinaryWriter, OrderID)
                ETIWriteUInt64(oBinaryWriter, ClOrdID)
                ETIWriteUInt64(oBinaryWriter, OrigClOrdID)
                ETIWriteInt64(oBinaryWriter, SecurityID)
                ETIWriteUTCTimestamp(oBinaryWriter, ExecID)
                ETIWriteQty(oBinaryWriter, CumQty)
                ETIWriteQty(oBinaryWriter, CxlQty)
                ETIWriteInt32(oBinaryWriter, MarketSegmentID)
                ETIWriteUInt32(oBinaryWriter, PartyIDEnteringTrader)
                ETIWriteUInt32(oBinaryWriter, PartyIDSessionID)
                ETIWriteUInt16(oBinaryWriter, ExecRestatementReason)
                ETIWriteUInt8(oBinaryWriter, PartyIDEnteringFirm)
                ETIWriteChar(oBinaryWriter, OrdStatus)
                ETIWriteChar(oBinaryWriter, ExecType)
                ETIWriteUInt8(oBinaryWriter, ProductComplex)
                ETIWriteUInt8(oBinaryWriter, Side)
                ETIWritePad(oBinaryWriter, 5)

        End Select

        ' Returns exactly the bytes written for the chosen layout, copied out of the stream.
        Return oMemoryStream.ToArray()
    End Function

    ''' <summary>
    ''' Fills the fields in the order BuildMessageBytes writes them for the same MessageVersion. For
    ''' an unlisted version nothing is read, and earlier values remain.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        ' A Nothing pbData makes the MemoryStream constructor throw. Any bytes past the final pad
        ' are ignored without a length check.
        Dim oMemoryStream As MemoryStream = New MemoryStream(pbData)
        Dim oBinaryReader As BinaryReader = New BinaryReader(oMemoryStream, ASCIIEncoding.UTF8)

        Select Case MessageVersion
            Case 1
                ReadRBCHeaderME(oBinaryReader)
                OrderID = ETIReadUInt64(oBinaryReader)
                ClOrdID = ETIReadUInt64(oBinaryReader)
                OrigClOrdID = ETIReadUInt64(oBinaryReader)
                SecurityID = ETIReadInt64(oBinaryReader)
                ' The timestamp and the two quantities are decoded by their helpers rather than
                ' read as raw integers, mirroring the writes in BuildMessageBytes.
                ExecID = ETIReadUTCTimestamp(oBinaryReader)
                CumQty = ETIReadQty(oBinaryReader)
                CxlQty = ETIReadQty(oBinaryReader)
                PartyIDEnteringTrader = ETIReadUInt32(oBinaryReader)
                ExecRestatementReason = ETIReadUInt16(oBinaryReader)
                PartyIDEnteringFirm = ETIReadUInt8(oBinaryReader)
                OrdStatus = ETIReadChar(oBinaryReader)
                ExecType = ETIReadChar(oBinaryReader)
                ProductComplex = ETIReadUInt8(oBinaryReader)
                ' Version 1 reads neither MarketSegmentID, Side, PartyIDSessionID nor FIXClOrdID,
                ' so those keep their previous values.
                ETIReadPad(oBinaryReader, 6)

            Case 2, 25, 30, 40, 50
                ReadRBCHeaderME(oBinaryReader)
                OrderID = ETIReadUInt64(oBinaryReader)
                ClOrdID = ETIReadUInt64(oBinaryReader)
                OrigClOrdID = ETIReadUInt64(oBinaryReader)
                SecurityID = ETIReadInt64(oBinaryReader)
                ExecID = ETIReadUTCTimestamp(oBinaryReader)
                CumQty = ETIReadQty(oBinaryReader)
                CxlQty = ETIReadQty(oBinaryReader)
                MarketSegmentID = ETIReadInt32(oBinaryReader)
                PartyIDEnteringTrader = ETIReadUInt32(oBinaryReader)
                ExecRestatementReason = ETIReadUInt16(oBinaryReader)
                PartyIDEnteringFirm = ETIReadUInt8(oBinaryReader)
                OrdStatus = ETIReadChar(oBinaryReader)
                ExecType = ETIReadChar(oBinaryReader)
                ProductComplex = ETIReadUInt8(oBinaryReader)
                Side = ETIReadUInt8(oBinaryReader)
                ' One pad byte after Side brings the reader to the end of the 16-byte tail used by
                ' versions 2 to 50.
                ETIReadPad(oBinaryReader, 1)

            Case 60
                ReadRBCHeaderME(oBinaryReader)
                OrderID = ETIReadUInt64(oBinaryReader)
                ClOrdID = ETIReadUInt64(oBinaryReader)
                OrigClOrdID = ETIReadUInt64(oBinaryReader)
                SecurityID = ETIReadInt64(oBinaryReader)
                ExecID = ETIReadUTCTimestamp(oBinaryReader)
                CumQty = ETIReadQty(oBinaryReader)
                CxlQty = ETIReadQty(oBinaryReader)
                MarketSegmentID = ETIReadInt32(oBinaryReader)
                PartyIDEnteringTrader = ETIReadUInt32(oBinaryReader)
                ExecRestatementReason = ETIReadUInt16(oBinaryReader)
                PartyIDEnteringFirm = ETIReadUInt8(oBinaryReader)
                OrdStatus = ETIReadChar(oBinaryReader)
                ExecType = ETIReadChar(oBinaryReader)
                ProductComplex = ETIReadUInt8(oBinaryReader)
                Side = ETIReadUInt8(oBinaryReader)
                FIXClOrdID = ETIReadString(oBinaryReader, 20)
                ' Version 60 has no PartyIDSessionID, so the field is not touched here.
                ETIReadPad(oBinaryReader, 5)

            Case 61
                ReadRBCHeaderME(oBinaryReader)
                OrderID = ETIReadUInt64(oBinaryReader)
                ClOrdID = ETIReadUInt64(oBinaryReader)
                OrigClOrdID = ETIReadUInt64(oBinaryReader)
                SecurityID = ETIReadInt64(oBinaryReader)
                ExecID = ETIReadUTCTimestamp(oBinaryReader)
                CumQty = ETIReadQty(oBinaryReader)
                CxlQty = ETIReadQty(oBinaryReader)
                MarketSegmentID = ETIReadInt32(oBinaryReader)
                PartyIDEnteringTrader = ETIReadUInt32(oBinaryReader)
                ' Reading PartyIDSessionID here is what moves every later field 4 bytes further on
                ' than in version 60.
                PartyIDSessionID = ETIReadUInt32(oBinaryReader)
                ExecRestatementReason = ETIReadUInt16(oBinaryReader)
                PartyIDEnteringFirm = ETIReadUInt8(oBinaryReader)
                OrdStatus = ETIReadChar(oBinaryReader)
                ExecType = ETIReadChar(oBinaryReader)
                ProductComplex = ETIReadUInt8(oBinaryReader)
                Side = ETIReadUInt8(oBinaryReader)
                FIXClOrdID = ETIReadString(oBinaryReader, 20)
                ETIReadPad(oBinaryReader, 1)

            Case 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 140
                ReadRBCHeaderME(oBinaryReader)
                OrderID = ETIReadUInt64(oBinaryReader)
                ClOrdID = ETIReadUInt64(oBinaryReader)
                OrigClOrdID = ETIReadUInt64(oBinaryReader)
                SecurityID = ETIReadInt64(oBinaryReader)
                ExecID = ETIReadUTCTimestamp(oBinaryReader)
                CumQty = ETIReadQty(oBinaryReader)
                CxlQty = ETIReadQty(oBinaryReader)
                MarketSegmentID = ETIReadInt32(oBinaryReader)
                PartyIDEnteringTrader = ETIReadUInt32(oBinaryReader)
                PartyIDSessionID = ETIReadUInt32(oBinaryReader)
                ExecRestatementReason = ETIReadUInt16(oBinaryReader)
                PartyIDEnteringFirm = ETIReadUInt8(oBinaryReader)
                OrdStatus = ETIReadChar(oBinaryReader)
                ExecType = ETIReadChar(oBinaryReader)
                ProductComplex = ETIReadUInt8(oBinaryReader)
                Side = ETIReadUInt8(oBinaryReader)
                FIXClOrdID = ETIReadString(oBinaryReader, 20)
                ETIReadPad(oBinaryReader, 1)

            ' Version 131 skips FIXClOrdID and reads 5 pad bytes after Side, so FIXClOrdID keeps
            ' any earlier value.
            Case 131
                ReadRBCHeaderME(oBinaryReader)
                OrderID = ETIReadUInt64(oBinaryReader)
                ClOrdID = ETIReadUInt64(oBinaryReader)
                OrigClOrdID = ETIReadUInt64(oBinaryReader)
                SecurityID = ETIReadInt64(oBinaryReader)
                ExecID = ETIReadUTCTimestamp(oBinaryReader)
                CumQty = ETIReadQty(oBinaryReader)
                CxlQty = ETIReadQty(oBinaryReader)
                MarketSegmentID = ETIReadInt32(oBinaryReader)
                PartyIDEnteringTrader = ETIReadUInt32(oBinaryReader)
                PartyIDSessionID = ETIReadUInt32(oBinaryReader)
                ExecRestatementReason = ETIReadUInt16(oBinaryReader)
                PartyIDEnteringFirm = ETIReadUInt8(oBinaryReader)
                OrdStatus = ETIReadChar(oBinaryReader)
                ExecType = ETIReadChar(oBinaryReader)
                ProductComplex = ETIReadUInt8(oBinaryReader)
                Side = ETIReadUInt8(oBinaryReader)
                ETIReadPad(oBinaryReader, 5)

        End Select

    End Sub

#End Region

#Region "BuildMessageXML"

    ''' <summary>
    ''' Produces one element named after MessageType, with the ME header trace followed by one
    ''' attribute per field. The element is the same for every version.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As XmlDocument = New XmlDocument()
        Dim oNodeMsg As XmlNode

        oNodeMsg = oXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        oXMLDoc.AppendChild(oNodeMsg)

        ' The header is traced first so that its attributes come before the body fields on the
        ' element.
        TraceRBCHeaderME(oNodeMsg)
        XMLUtil.SaveAttribute(oNodeMsg, "OrderID", OrderID)
        XMLUtil.SaveAttribute(oNodeMsg, "ClOrdID", ClOrdID)
        XMLUtil.SaveAttribute(oNodeMsg, "OrigClOrdID", OrigClOrdID)
        XMLUtil.SaveAttribute(oNodeMsg, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(oNodeMsg, "ExecID", ExecID)
        XMLUtil.SaveAttribute(oNodeMsg, "CumQty", CumQty)
        XMLUtil.SaveAttribute(oNodeMsg, "CxlQty", CxlQty)
        XMLUtil.SaveAttribute(oNodeMsg, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(oNodeMsg, "PartyIDEnteringTrader", PartyIDEnteringTrader)
        XMLUtil.SaveAttribute(oNodeMsg, "ExecRestatementReason", ExecRestatementReason)
        XMLUtil.SaveAttribute(oNodeMsg, "PartyIDEnteringFirm", PartyIDEnteringFirm)
        ' PartyIDSessionID is listed after PartyIDEnteringFirm here, although on the wire it
        ' follows PartyIDEnteringTrader. Attribute order has no effect on the binary layout.
        XMLUtil.SaveAttribute(oNodeMsg, "PartyIDSessionID", PartyIDSessionID)
        XMLUtil.SaveAttribute(oNodeMsg, "OrdStatus", OrdStatus)
        XMLUtil.SaveAttribute(oNodeMsg, "ExecType", ExecType)
        XMLUtil.SaveAttribute(oNodeMsg, "ProductComplex", ProductComplex)
        XMLUtil.SaveAttribute(oNodeMsg, "Side", Side)
        ' FIXClOrdID is emitted even for versions 1 to 50 and 131, which never read or write it.
        XMLUtil.SaveAttribute(oNodeMsg, "FIXClOrdID", FIXClOrdID)

        ' Returns the element's markup only. The XmlDocument is discarded.
        Return oNodeMsg.OuterXml

    End Function

#End Region

End Class
