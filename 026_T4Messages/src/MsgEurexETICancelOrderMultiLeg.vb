' Encodes and decodes a fixed-layout binary cancel request for a multi-leg order, and renders it
' as XML for tracing. BuildMessageBytes and ParseMessageBytes mirror each other: for a given
' MessageVersion they visit the same fields in the same order, with the same widths and padding,
' after the request header that the base class helpers write and read. The public fields are the
' state shared by the two. Each version group uses only some of the fields, and fields outside
' that group are neither written nor read. BuildMessageXML, by contrast, emits every field
' whatever the version.
Imports System.IO
Imports System.Text
Imports System.Xml

<CLSCompliant(False)>
Public Class MsgEurexETICancelOrderMultiLeg
    Inherits MsgEurexETIBase

#Region "Properties"

    ''' <summary>
    ''' OrderID, ClOrdID, OrigClOrdID, SecurityID, MarketSegmentID and TargetPartyIDSessionID appear
    ''' in every version layout below. Every other field appears in only some of them.
    ''' </summary>
    Public OrderID As Nullable(Of ULong)
    Public ClOrdID As Nullable(Of ULong)
    Public OrigClOrdID As Nullable(Of ULong)
    Public SecurityID As Nullable(Of Long)
    Public MarketSegmentID As Nullable(Of Integer)
    Public TargetPartyIDSessionID As Nullable(Of UInteger)

    ''' <summary>
    ''' Laid out only from version 80 upward, where it sits in front of the two qualifier bytes.
    ''' </summary>
    Public OrderOrigination As Nullable(Of Byte)
    ''' <summary>
    ''' Only version 2 puts this on the wire, as a 32-bit value after TargetPartyIDSessionID.
    ''' </summary>
    Public RegulatoryID As Nullable(Of UInteger)

    ''' <summary>
    ''' Carried only by versions 25, 30, 40 and 50, between SecurityID and MarketSegmentID.
    ''' </summary>
    Public ComplianceID As Nullable(Of ULong)
    ''' <summary>
    ''' From version 60 upward, these two 64-bit values follow SecurityID. Their one-byte qualifiers
    ''' come after TargetPartyIDSessionID.
    ''' </summary>
    Public PartyIDInvestmentDecisionMaker As Nullable(Of ULong)
    Public ExecutingTrader As Nullable(Of ULong)
    Public PartyIDInvestmentDecisionMakerQualifier As Nullable(Of Byte)
    Public ExecutingTraderQualifier As Nullable(Of Byte)
    ''' <summary>
    ''' Written and read at a width argument of 20 in versions 60 through 140, except 131, which has
    ''' no FIXClOrdID slot.
    ''' </summary>
    Public FIXClOrdID As String
    ''' <summary>
    ''' Present only in the 100–140 group and in 131, at a width argument of 20.
    ''' </summary>
    Public ComplianceText As String

    ''' <summary>
    ''' Returns a constant True for every version of this message.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

#Region "New"

    ''' <summary>
    ''' For building an outgoing message. Fields start as Nothing and are filled in by the caller
    ''' before the bytes are built.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETICancelOrderMultiLeg, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Hands the message type, the Order category, the version and the raw bytes to the base
    ''' constructor. Any decoding then goes through ParseMessageBytes.
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.EurexETICancelOrderMultiLeg, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

#End Region

#Region "InitMessageData"

    ''' <summary>
    ''' The base reset runs first, then every field declared here is cleared. Nullable fields lose
    ''' their value and the two strings become Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        OrderID = Nothing
        ClOrdID = Nothing
        OrigClOrdID = Nothing
        SecurityID = Nothing
        MarketSegmentID = Nothing
        TargetPartyIDSessionID = Nothing
        OrderOrigination = Nothing
        RegulatoryID = Nothing
        ComplianceID = Nothing
        PartyIDInvestmentDecisionMaker = Nothing
        ExecutingTrader = Nothing
        PartyIDInvestmentDecisionMakerQualifier = Nothing
        ExecutingTraderQualifier = Nothing
        FIXClOrdID = Nothing
        ComplianceText = Nothing
    End Sub

#End Region

#Region "BuildMessageBytes / ParseMessageBytes"

    ''' <summary>
    ''' Selects one byte layout by MessageVersion and writes the fields in that order. If the
    ''' version matches no Case, nothing is written and a zero-length array is returned.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As MemoryStream = New MemoryStream()
        ' ASCIIEncoding.UTF8 is the shared Encoding.UTF8 instance reached through a derived class,
        ' so the writer's encoding is UTF-8, not ASCII.
        Dim oBinaryWriter As BinaryWriter = New BinaryWriter(oMemoryStream, ASCIIEncoding.UTF8)

        ' Each Case must keep the same field order, widths and padding as its counterpart in
        ' ParseMessageBytes. Inserting or dropping one write shifts every later field for the
        ' reader.
        Select Case MessageVersion

            Case 1
                WriteRequestHeader(oBinaryWriter)
                ETIWriteUInt64(oBinaryWriter, OrderID)
                ETIWriteUInt64(oBinaryWriter, ClOrdID)
                ETIWriteUInt64(oBinaryWriter, OrigClOrdID)
                ETIWriteInt64(oBinaryWriter, SecurityID)
                ETIWriteInt32(oBinaryWriter, MarketSegmentID)
                ETIWriteUInt32(oBinaryWriter, TargetPartyIDSessionID)
                ' After the header, version 1 holds 8+8+8+8+4+4 = 40 bytes of fields plus 4 pad
                ' bytes, 44 in all.
                ETIWritePad(oBinaryWriter, 4)

            Case 2
                WriteRequestHeader(oBinaryWriter)
                ETIWriteUInt64(oBinaryWriter, OrderID)
                ETIWriteUInt64(oBinaryWriter, ClOrdID)
                ETIWriteUInt64(oBinaryWriter, OrigClOrdID)
                ETIWriteInt64(oBinaryWriter, SecurityID)
                ETIWriteInt32(oBinaryWriter, MarketSegmentID)
                ETIWriteUInt32(oBinaryWriter, TargetPartyIDSessionID)
                ETIWriteUInt32(oBinaryWriter, RegulatoryID)
                ' Version 2 adds the 4-byte RegulatoryID but keeps the 4 pad bytes, so its body is
                ' 48 bytes.
                ETIWritePad(oBinaryWriter, 4)

            Case 25, 30, 40, 50
                WriteRequestHeader(oBinaryWriter)
                ETIWriteUInt64(oBinaryWriter, OrderID)
                ETIWriteUInt64(oBinaryWriter, ClOrdID)
                ETIWriteUInt64(oBinaryWriter, OrigClOrdID)
                ETIWriteInt64(oBinaryWriter, SecurityID)
                ' ComplianceID takes its 8 bytes here, and this group has no trailing pad: 8×5 + 4
                ' + 4 = 48 bytes.
                ETIWriteUInt64(oBinaryWriter, ComplianceID)
                ETIWriteInt32(oBinaryWriter, MarketSegmentID)
                ETIWriteUInt32(oBinaryWriter, TargetPartyIDSessionID)

            Case 60, 61, 70, 71
                WriteRequestHeader(oBinaryWriter)
                ETIWriteUInt64(oBinaryWriter, OrderID)
                ETIWriteUInt64(oBinaryWriter, ClOrdID)
                ETIWriteUInt64(oBinaryWriter, OrigClOrdID)
                ETIWriteInt64(oBinaryWriter, SecurityID)
                ' From this group on, the two 64-bit party values sit before the 32-bit fields. A
                ' reader of version 25 would take this slot as ComplianceID.
                ETIWriteUInt64(oBinaryWriter, PartyIDInvestmentDecisionMaker)
                ETIWriteUInt64(oBinaryWriter, ExecutingTrader)
                ETIWriteInt32(oBinaryWriter, MarketSegmentID)
                ETIWriteUInt32(oBinaryWriter, TargetPartyIDSessionID)
                ETIWriteUInt8(oBinaryWriter, PartyIDInvestmentDecisionMakerQualifier)
                ETIWriteUInt8(oBinaryWriter, ExecutingTraderQualifier)
                ' Counting the string at its width argument of 20, this group's body is 48 + 8 + 1
                ' + 1 + 20 + 2 pad = 80 bytes.
                ETIWriteString(oBinaryWriter, FIXClOrdID, 20)
                ETIWritePad(oBinaryWriter, 2)

            Case 80, 81, 90, 91
                WriteRequestHeader(oBinaryWriter)
                ETIWriteUInt64(oBinaryWriter, OrderID)
                ETIWriteUInt64(oBinaryWriter, ClOrdID)
                ETIWriteUInt64(oBinaryWriter, OrigClOrdID)
                ETIWriteInt64(oBinaryWriter, SecurityID)
                ETIWriteUInt64(oBinaryWriter, PartyIDInvestmentDecisionMaker)
                ETIWriteUInt64(oBinaryWriter, ExecutingTrader)
                ETIWriteInt32(oBinaryWriter, MarketSegmentID)
                ETIWriteUInt32(oBinaryWriter, TargetPartyIDSessionID)
                ' OrderOrigination takes one byte here, and the pad after FIXClOrdID shrinks from
                ' 2 to 1, so the body stays at 80 bytes.
                ETIWriteUInt8(oBinaryWriter, OrderOrigination)
                ETIWriteUInt8(oBinaryWriter, PartyIDInvestmentDecisionMakerQualifier)
                ETIWriteUInt8(oBinaryWriter, ExecutingTraderQualifier)
                ETIWriteString(oBinaryWriter, FIXClOrdID, 20)
                ETIWritePad(oBinaryWriter, 1)

            Case 100, 101, 110, 111, 120, 121, 130, 140
                WriteRequestHeader(oBinaryWriter)
                ETIWriteUInt64(oBinaryWriter, OrderID)
                ETIWriteUInt64(oBinaryWriter, ClOrdID)
                ETIWriteUInt64(oBinaryWriter, OrigClOrdID)
                ETIWriteInt64(oBinaryWriter, SecurityID)
                ETIWriteUInt64(oBinaryWriter, PartyIDInvestmentDecisionMaker)
                ETIWriteUInt64(oBinaryWriter, ExecutingTrader)
                ETIWriteInt32(oBinaryWriter, MarketSegmentID)
                ETIWriteUInt32(oBinaryWriter, TargetPartyIDSessionID)
                ETIWriteUInt8(oBinaryWriter, OrderOrigination)
                ETIWriteUInt8(oBinaryWriter, PartyIDInvestmentDecisionMakerQualifier)
                ETIWriteUInt8(oBinaryWriter, ExecutingTraderQualifier)
                ETIWriteString(oBinaryWriter, FIXClOrdID, 20)
                ' ComplianceText follows FIXClOrdID directly. Counting both strings at 20 bytes,
                ' the body is 48 + 8 + 3 + 20 + 20 + 5 pad = 104.
                ETIWriteString(oBinaryWriter, ComplianceText, 20)
                ETIWritePad(oBinaryWriter, 5)

            ' Version 131 is handled apart from the 130/140 group because it has no FIXClOrdID.
            ' ComplianceText moves into that slot, and the pad of 1 makes the body 80 bytes, not
            ' 104.
            Case 131
                WriteRequestHeader(oBinaryWriter)
                ETIWriteUInt64(oBinaryWriter, OrderID)
                ETIWriteUInt64(oBinaryWriter, ClOrdID)
                ETIWriteUInt64(oBinaryWriter, OrigClOrdID)
                ETIWriteInt64(oBinaryWriter, SecurityID)
                ETIWriteUInt64(oBinaryWriter, PartyIDInvestmentDecisionMaker)
                ETIWriteUInt64(oBinaryWriter, ExecutingTrader)
                ETIWriteInt32(oBinaryWriter, MarketSegmentID)
                ETIWriteUInt32(oBinaryWriter, TargetPartyIDSessionID)
                ETIWriteUInt8(oBinaryWriter, OrderOrigination)
                ETIWriteUInt8(oBinaryWriter, PartyIDInvestmentDecisionMakerQualifier)
                ETIWriteUInt8(oBinaryWriter, ExecutingTraderQualifier)
                ETIWriteString(oBinaryWriter, ComplianceText, 20)
                ETIWritePad(oBinaryWriter, 1)

        End Select

        ' ToArray copies only the bytes written, so its length follows the chosen layout.
        Return oMemoryStream.ToArray()
    End Function

    ''' <summary>
    ''' Sets the fields for MessageVersion's layout by reading them in the order BuildMessageBytes
    ''' writes them. For a version no Case lists, nothing is read and the fields keep their current
    ''' values.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        ' A Nothing pbData makes the MemoryStream constructor throw ArgumentNullException. Bytes
        ' left after the last pad are not read and not checked.
        Dim oMemoryStream As MemoryStream = New MemoryStream(pbData)
        Dim oBinaryReader As BinaryReader = New BinaryReader(oMemoryStream, ASCIIEncoding.UTF8)

        Select Case MessageVersion
            Case 1
                ReadRequestHeader(oBinaryReader)
                OrderID = ETIReadUInt64(oBinaryReader)
                ClOrdID = ETIReadUInt64(oBinaryReader)
                OrigClOrdID = ETIReadUInt64(oBinaryReader)
                SecurityID = ETIReadInt64(oBinaryReader)
                MarketSegmentID = ETIReadInt32(oBinaryReader)
                TargetPartyIDSessionID = ETIReadUInt32(oBinaryReader)
                ' Pad bytes are consumed so that the reader's position matches the writer's
                ' layout.
                ETIReadPad(oBinaryReader, 4)

            Case 2
                ReadRequestHeader(oBinaryReader)
                OrderID = ETIReadUInt64(oBinaryReader)
                ClOrdID = ETIReadUInt64(oBinaryReader)
                OrigClOrdID = ETIReadUInt64(oBinaryReader)
                SecurityID = ETIReadInt64(oBinaryReader)
                MarketSegmentID = ETIReadInt32(oBinaryReader)
                TargetPartyIDSessionID = ETIReadUInt32(oBinaryReader)
                ' Only version 2 reads RegulatoryID. For every other version it keeps whatever
                ' value it had before parsing.
                RegulatoryID = ETIReadUInt32(oBinaryReader)
                ETIReadPad(oBinaryReader, 4)

            Case 25, 30, 40, 50
                ReadRequestHeader(oBinaryReader)
                OrderID = ETIReadUInt64(oBinaryReader)
                ClOrdID = ETIReadUInt64(oBinaryReader)
                OrigClOrdID = ETIReadUInt64(oBinaryReader)
                SecurityID = ETIReadInt64(oBinaryReader)
                ' In this group, the 8 bytes after SecurityID are ComplianceID. In every later
                ' group they are PartyIDInvestmentDecisionMaker.
                ComplianceID = ETIReadUInt64(oBinaryReader)
                MarketSegmentID = ETIReadInt32(oBinaryReader)
                TargetPartyIDSessionID = ETIReadUInt32(oBinaryReader)

            Case 60, 61, 70, 71
                ReadRequestHeader(oBinaryReader)
                OrderID = ETIReadUInt64(oBinaryReader)
                ClOrdID = ETIReadUInt64(oBinaryReader)
                OrigClOrdID = ETIReadUInt64(oBinaryReader)
                SecurityID = ETIReadInt64(oBinaryReader)
                PartyIDInvestmentDecisionMaker = ETIReadUInt64(oBinaryReader)
                ExecutingTrader = ETIReadUInt64(oBinaryReader)
                MarketSegmentID = ETIReadInt32(oBinaryReader)
                TargetPartyIDSessionID = ETIReadUInt32(oBinaryReader)
                PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(oBinaryReader)
                ExecutingTraderQualifier = ETIReadUInt8(oBinaryReader)
                FIXClOrdID = ETIReadString(oBinaryReader, 20)
                ETIReadPad(oBinaryReader, 2)

            Case 80, 81, 90, 91
                ReadRequestHeader(oBinaryReader)
                OrderID = ETIReadUInt64(oBinaryReader)
                ClOrdID = ETIReadUInt64(oBinaryReader)
                OrigClOrdID = ETIReadUInt64(oBinaryReader)
                SecurityID = ETIReadInt64(oBinaryReader)
                PartyIDInvestmentDecisionMaker = ETIReadUInt64(oBinaryReader)
                ExecutingTrader = ETIReadUInt64(oBinaryReader)
                MarketSegmentID = ETIReadInt32(oBinaryReader)
                TargetPartyIDSessionID = ETIReadUInt32(oBinaryReader)
                ' The order of the three single bytes (OrderOrigination, then the decision-maker
                ' qualifier, then the trader qualifier) must match BuildMessageBytes exactly, or
                ' the values land in each other's fields.
                OrderOrigination = ETIReadUInt8(oBinaryReader)
                PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(oBinaryReader)
                ExecutingTraderQualifier = ETIReadUInt8(oBinaryReader)
                FIXClOrdID = ETIReadString(oBinaryReader, 20)
                ETIReadPad(oBinaryReader, 1)

            Case 100, 101, 110, 111, 120, 121, 130, 140
                ReadRequestHeader(oBinaryReader)
                OrderID = ETIReadUInt64(oBinaryReader)
                ClOrdID = ETIReadUInt64(oBinaryReader)
                OrigClOrdID = ETIReadUInt64(oBinaryReader)
                SecurityID = ETIReadInt64(oBinaryReader)
                PartyIDInvestmentDecisionMaker = ETIReadUInt64(oBinaryReader)
                ExecutingTrader = ETIReadUInt64(oBinaryReader)
                MarketSegmentID = ETIReadInt32(oBinaryReader)
                TargetPartyIDSessionID = ETIReadUInt32(oBinaryReader)
                OrderOrigination = ETIReadUInt8(oBinaryReader)
                PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(oBinaryReader)
                ExecutingTraderQualifier = ETIReadUInt8(oBinaryReader)
                FIXClOrdID = ETIReadString(oBinaryReader, 20)
                ' ComplianceText is read straight after FIXClOrdID, and 5 pad bytes follow, as in
                ' the 104-byte layout.
                ComplianceText = ETIReadString(oBinaryReader, 20)
                ETIReadPad(oBinaryReader, 5)

            Case 131
                ReadRequestHeader(oBinaryReader)
                OrderID = ETIReadUInt64(oBinaryReader)
                ClOrdID = ETIReadUInt64(oBinaryReader)
                OrigClOrdID = ETIReadUInt64(oBinaryReader)
                SecurityID = ETIReadInt64(oBinaryReader)
                PartyIDInvestmentDecisionMaker = ETIReadUInt64(oBinaryReader)
                ExecutingTrader = ETIReadUInt64(oBinaryReader)
                MarketSegmentID = ETIReadInt32(oBinaryReader)
                TargetPartyIDSessionID = ETIReadUInt32(oBinaryReader)
                OrderOrigination = ETIReadUInt8(oBinaryReader)
                PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(oBinaryReader)
                ExecutingTraderQualifier = ETIReadUInt8(oBinaryReader)
                ' Version 131 reads ComplianceText where the other groups from 60 upward read
                ' FIXClOrdID. FIXClOrdID is left as it was.
                ComplianceText = ETIReadString(oBinaryReader, 20)
                ETIReadPad(oBinaryReader, 1)

        End Select

    End Sub

#End Region

#Region "BuildMessageXML"

    ''' <summary>
    ''' Builds a single element named after MessageType. The header trace comes first, then one
    ''' SaveAttribute call per field of this class, with no check of MessageVersion.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As XmlDocument = New XmlDocument()
        Dim oNodeMsg As XmlNode

        ' The element is appended as the document root. Only its OuterXml is returned, so the
        ' XmlDocument itself is discarded.
        oNodeMsg = oXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        oXMLDoc.AppendChild(oNodeMsg)

        TraceRequestHeader(oNodeMsg)
        XMLUtil.SaveAttribute(oNodeMsg, "OrderID", OrderID)
        XMLUtil.SaveAttribute(oNodeMsg, "ClOrdID", ClOrdID)
        XMLUtil.SaveAttribute(oNodeMsg, "OrigClOrdID", OrigClOrdID)
        XMLUtil.SaveAttribute(oNodeMsg, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(oNodeMsg, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(oNodeMsg, "TargetPartyIDSessionID", TargetPartyIDSessionID)
        ' RegulatoryID, ComplianceID and the later-version fields are passed even when the current
        ' version never carries them, so the trace shows whatever they hold at that moment.
        XMLUtil.SaveAttribute(oNodeMsg, "OrderOrigination", OrderOrigination)
        XMLUtil.SaveAttribute(oNodeMsg, "RegulatoryID", RegulatoryID)
        XMLUtil.SaveAttribute(oNodeMsg, "ComplianceID", ComplianceID)
        XMLUtil.SaveAttribute(oNodeMsg, "PartyIDInvestmentDecisionMaker", PartyIDInvestmentDecisionMaker)
        XMLUtil.SaveAttribute(oNodeMsg, "ExecutingTrader", ExecutingTrader)
        XMLUtil.SaveAttribute(oNodeMsg, "PartyIDInvestmentDecisionMakerQualifier", PartyIDInvestmentDecisionMakerQualifier)
        XMLUtil.SaveAttribute(oNodeMsg, "ExecutingTraderQualifier", ExecutingTraderQualifier)
        XMLUtil.SaveAttribute(oNodeMsg, "FIXClOrdID", FIXClOrdID)
        XMLUtil.SaveAttribute(oNodeMsg, "ComplianceText", ComplianceText)

        ' OuterXml includes the element itself and every attribute added above.
        Return oNodeMsg.OuterXml

    End Function

#End Region

End Class
