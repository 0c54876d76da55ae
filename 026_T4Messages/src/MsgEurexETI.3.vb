Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Math

#Region "Order Operations"

''' <summary>
''' UInteger fields are not CLS-compliant, so the class opts out; each version has its own fixed
''' field order followed by one or two repeating order groups.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETIOrderMassCancellationNotification
    Inherits MsgEurexETIBase

    Public MassActionReportID As Date?
    Public SecurityID As Long?
    Public MarketSegmentID As Integer?
    Public TargetPartyIDSessionID As UInteger?
    Public TargetPartyIDExecutingTrader As UInteger?
    Public PartyIDEnteringTrader As UInteger?
    Public PartyIDEnteringFirm As Byte?
    Public MassActionReason As Byte?
    Public ExecInst As Byte?
    Public TargetPartyIDDeskID As String
    Public NotAffectedOrders As List(Of ETINotAffectedOrder)
    Public AffectedOrders As List(Of ETIAffectedOrder)
    Public Price As Double?
    Public Side As Byte?

    Sub New()
        MyBase.New(MessageType.EurexETIOrderMassCancellationNotification, MessageCategory.Order)
    End Sub

    Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.EurexETIOrderMassCancellationNotification, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        MassActionReportID = Nothing
        SecurityID = Nothing
        MarketSegmentID = Nothing
        TargetPartyIDSessionID = Nothing
        TargetPartyIDExecutingTrader = Nothing
        PartyIDEnteringTrader = Nothing
        PartyIDEnteringFirm = Nothing
        MassActionReason = Nothing
        ExecInst = Nothing
        TargetPartyIDDeskID = Nothing
        NotAffectedOrders = New List(Of ETINotAffectedOrder)
        AffectedOrders = New List(Of ETIAffectedOrder)
        Price = Nothing
        Side = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim vstream As New MemoryStream
        Dim vwriter As New BinaryWriter(vstream, Encoding.UTF8)
        ' There is no Case Else: an unlisted version writes nothing and the method returns an
        ' empty array.
        Select Case Me.MessageVersion
            Case CType(1, Short)
                Me.WriteRBCHeaderME(vwriter)

                ETIWriteUTCTimestamp(vwriter, Me.MassActionReportID)
                ETIWriteInt64(vwriter, Me.SecurityID)
                ETIWriteInt32(vwriter, Me.MarketSegmentID)
                ETIWriteUInt32(vwriter, Me.TargetPartyIDSessionID)
                ETIWriteUInt32(vwriter, Me.TargetPartyIDExecutingTrader)
                ETIWriteUInt32(vwriter, Me.PartyIDEnteringTrader)
                ETIWriteCounter16(vwriter, Me.NotAffectedOrders.Count)
                ETIWriteUInt8(vwriter, Me.PartyIDEnteringFirm)
                ETIWriteUInt8(vwriter, Me.MassActionReason)
                ETIWriteUInt8(vwriter, Me.ExecInst)
                ' Only version 1 carries the desk ID on the wire, so a TargetPartyIDDeskID set
                ' for any other version is not sent.
                ETIWriteString(vwriter, Me.TargetPartyIDDeskID, 3)
                For Each vInst In Me.NotAffectedOrders
                    ETIWriteUInt64(vwriter, vInst.NotAffectedOrderID)
                    ETIWriteUInt64(vwriter, vInst.NotAffOrigClOrdID)
                Next

            Case CType(2, Short), CType(25, Short), CType(30, Short), CType(40, Short), CType(50, Short), CType(60, Short), CType(61, Short)
                Me.WriteRBCHeaderME(vwriter)

                ETIWriteUTCTimestamp(vwriter, Me.MassActionReportID)
                ETIWriteInt64(vwriter, Me.SecurityID)
                ETIWriteInt32(vwriter, Me.MarketSegmentID)
                ETIWriteUInt32(vwriter, Me.TargetPartyIDSessionID)
                ETIWriteUInt32(vwriter, Me.TargetPartyIDExecutingTrader)
                ETIWriteUInt32(vwriter, Me.PartyIDEnteringTrader)
                ETIWriteCounter16(vwriter, Me.NotAffectedOrders.Count)
                ETIWriteUInt8(vwriter, Me.PartyIDEnteringFirm)
                ETIWriteUInt8(vwriter, Me.MassActionReason)
                ETIWriteUInt8(vwriter, Me.ExecInst)
                ' These 3 pad bytes take the slot the desk ID uses in version 1, so the
                ' repeating group starts at the same point.
                ETIWritePad(vwriter, 3)
                For Each vInst In Me.NotAffectedOrders
                    ETIWriteUInt64(vwriter, vInst.NotAffectedOrderID)
                    ETIWriteUInt64(vwriter, vInst.NotAffOrigClOrdID)
                Next

            Case CType(70, Short), CType(71, Short), CType(80, Short), CType(81, Short), CType(90, Short), CType(91, Short), CType(100, Short), CType(101, Short), CType(110, Short), CType(111, Short), CType(120, Short), CType(121, Short), CType(130, Short), CType(131, Short), CType(140, Short)
                Me.WriteRBCHeaderME(vwriter)

                ETIWriteUTCTimestamp(vwriter, Me.MassActionReportID)
                ETIWriteInt64(vwriter, Me.SecurityID)
                ' From version 70 the price sits between SecurityID and MarketSegmentID, so
                ' every later field shifts. Side and the second counter take the place of the
                ' desk ID or pad.
                ETIWritePriceType(vwriter, Me.Price)
                ETIWriteInt32(vwriter, Me.MarketSegmentID)
                ETIWriteUInt32(vwriter, Me.TargetPartyIDSessionID)
                ETIWriteUInt32(vwriter, Me.TargetPartyIDExecutingTrader)
                ETIWriteUInt32(vwriter, Me.PartyIDEnteringTrader)
                ETIWriteCounter16(vwriter, Me.NotAffectedOrders.Count)
                ' Both counters are written before any group entry, and each must equal its
                ' list's count because the reader loops exactly that many times. Each
                ' not-affected order is two 8-byte IDs and each affected order is a 4-byte ID
                ' plus 4 pad bytes. For example, 3 not-affected and 2 affected orders give 3 ×
                ' 16 + 2 × 8 = 64 bytes of group data.
                ETIWriteCounter16(vwriter, Me.AffectedOrders.Count)
                ETIWriteUInt8(vwriter, Me.PartyIDEnteringFirm)
                ETIWriteUInt8(vwriter, Me.MassActionReason)
                ETIWriteUInt8(vwriter, Me.ExecInst)
                ETIWriteUInt8(vwriter, Me.Side)
                For Each vInst In Me.NotAffectedOrders
                    ETIWriteUInt64(vwriter, vInst.NotAffectedOrderID)
                    ETIWriteUInt64(vwriter, vInst.NotAffOrigClOrdID)
                Next
                For Each vInst In Me.AffectedOrders
                    ETIWriteUInt32(vwriter, vInst.AffectedOrderRequestID)
                    ' The 4 pad bytes make each affected-order entry 8 bytes wide, and the
                    ' reader skips the same 4.
                    ETIWritePad(vwriter, 4)
                Next

        End Select

        Return vstream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim vstream As New MemoryStream(pbData)
        Dim vreader As New BinaryReader(vstream, Encoding.UTF8)
        ' Both order lists are replaced before reading, so entries from an earlier parse are
        ' not kept alongside the new ones.
        Me.NotAffectedOrders = New List(Of ETINotAffectedOrder)
        Me.AffectedOrders = New List(Of ETIAffectedOrder)

        ' An unlisted version matches no Case, so no field is read and NotAffectedOrders stays
        ' an empty list.
        Select Case Me.MessageVersion
            Case CType(1, Short)
                Me.ReadRBCHeaderME(vreader)

                Me.MassActionReportID = ETIReadUTCTimestamp(vreader)
                Me.SecurityID = ETIReadInt64(vreader)
                Me.MarketSegmentID = ETIReadInt32(vreader)
                Me.TargetPartyIDSessionID = ETIReadUInt32(vreader)
                Me.TargetPartyIDExecutingTrader = ETIReadUInt32(vreader)
                Me.PartyIDEnteringTrader = ETIReadUInt32(vreader)
                ' The count is read ahead of the single-byte fields, but the group only
                ' follows after them, so it is held until the loop.
                Dim vSize As UInt16? = ETIReadCounter16(vreader)
                Me.PartyIDEnteringFirm = ETIReadUInt8(vreader)
                Me.MassActionReason = ETIReadUInt8(vreader)
                Me.ExecInst = ETIReadUInt8(vreader)
                Me.TargetPartyIDDeskID = ETIReadString(vreader, 3)
                ' A counter of 0 makes the loop run from 0 to -1, so no entries are added.
                For vIdx = 0 To vSize - 1
                    Dim vInst As New ETINotAffectedOrder
                    Me.NotAffectedOrders.Add(vInst)
                    vInst.NotAffectedOrderID = ETIReadUInt64(vreader)
                    vInst.NotAffOrigClOrdID = ETIReadUInt64(vreader)
                Next

            Case CType(2, Short), CType(25, Short), CType(30, Short), CType(40, Short), CType(50, Short), CType(60, Short), CType(61, Short)
                Me.ReadRBCHeaderME(vreader)

                Me.MassActionReportID = ETIReadUTCTimestamp(vreader)
                Me.SecurityID = ETIReadInt64(vreader)
                Me.MarketSegmentID = ETIReadInt32(vreader)
                Me.TargetPartyIDSessionID = ETIReadUInt32(vreader)
                Me.TargetPartyIDExecutingTrader = ETIReadUInt32(vreader)
                Me.PartyIDEnteringTrader = ETIReadUInt32(vreader)
                Dim vSize As UInt16? = ETIReadCounter16(vreader)
                Me.PartyIDEnteringFirm = ETIReadUInt8(vreader)
                Me.MassActionReason = ETIReadUInt8(vreader)
                Me.ExecInst = ETIReadUInt8(vreader)
                ETIReadPad(vreader, 3)
                For vIdx = 0 To vSize - 1
                    Dim vInst As New ETINotAffectedOrder
                    Me.NotAffectedOrders.Add(vInst)
                    vInst.NotAffectedOrderID = ETIReadUInt64(vreader)
                    vInst.NotAffOrigClOrdID = ETIReadUInt64(vreader)
                Next

            Case CType(70, Short), CType(71, Short), CType(80, Short), CType(81, Short), CType(90, Short), CType(91, Short), CType(100, Short), CType(101, Short), CType(110, Short), CType(111, Short), CType(120, Short), CType(121, Short), CType(130, Short), CType(131, Short), CType(140, Short)
                Me.ReadRBCHeaderME(vreader)

                Me.MassActionReportID = ETIReadUTCTimestamp(vreader)
                Me.SecurityID = ETIReadInt64(vreader)
                Me.Price = ETIReadPriceType(vreader)
                Me.MarketSegmentID = ETIReadInt32(vreader)
                Me.TargetPartyIDSessionID = ETIReadUInt32(vreader)
                Me.TargetPartyIDExecutingTrader = ETIReadUInt32(vreader)
                Me.PartyIDEnteringTrader = ETIReadUInt32(vreader)
                Dim vSize As UInt16? = ETIReadCounter16(vreader)
                ' The affected-order count is read here but used only after the whole
                ' not-affected group has been consumed.
                Dim vSizeAffectedOrders As UInt16? = ETIReadCounter16(vreader)
                Me.PartyIDEnteringFirm = ETIReadUInt8(vreader)
                Me.MassActionReason = ETIReadUInt8(vreader)
                Me.ExecInst = ETIReadUInt8(vreader)
                Me.Side = ETIReadUInt8(vreader)
                For vIdx = 0 To vSize - 1
                    Dim vInst As New ETINotAffectedOrder
                    Me.NotAffectedOrders.Add(vInst)
                    vInst.NotAffectedOrderID = ETIReadUInt64(vreader)
                    vInst.NotAffOrigClOrdID = ETIReadUInt64(vreader)
                Next
                For vIdx = 0 To vSizeAffectedOrders - 1
                    Dim vInst As New ETIAffectedOrder
                    Me.AffectedOrders.Add(vInst)
                    vInst.AffectedOrderRequestID = ETIReadUInt32(vreader)
                    ETIReadPad(vreader, 4)
                Next

        End Select

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim vDoc As New XmlDocument
        Dim vNode As XmlNode = vDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        vDoc.AppendChild(vNode)
        TraceRBCHeaderME(vNode)
        ' Every field is traced whatever the version. Price and Side before version 70, and
        ' TargetPartyIDDeskID after version 1, appear with whatever value they hold.
        XMLUtil.SaveAttribute(vNode, "MassActionReportID", Me.MassActionReportID)
        XMLUtil.SaveAttribute(vNode, "SecurityID", Me.SecurityID)
        XMLUtil.SaveAttribute(vNode, "MarketSegmentID", Me.MarketSegmentID)
        XMLUtil.SaveAttribute(vNode, "TargetPartyIDSessionID", Me.TargetPartyIDSessionID)
        XMLUtil.SaveAttribute(vNode, "TargetPartyIDExecutingTrader", Me.TargetPartyIDExecutingTrader)
        XMLUtil.SaveAttribute(vNode, "PartyIDEnteringTrader", Me.PartyIDEnteringTrader)
        XMLUtil.SaveAttribute(vNode, "PartyIDEnteringFirm", Me.PartyIDEnteringFirm)
        XMLUtil.SaveAttribute(vNode, "MassActionReason", Me.MassActionReason)
        XMLUtil.SaveAttribute(vNode, "ExecInst", Me.ExecInst)
        XMLUtil.SaveAttribute(vNode, "TargetPartyIDDeskID", Me.TargetPartyIDDeskID)
        XMLUtil.SaveAttribute(vNode, "Price", Me.Price)
        XMLUtil.SaveAttribute(vNode, "Side", Me.Side)

        For Each vInst In Me.NotAffectedOrders
            Dim vNodeInst As XmlNode = vDoc.CreateNode(XmlNodeType.Element, "NotAffectedOrder", "")
            vNode.AppendChild(vNodeInst)
            XMLUtil.SaveAttribute(vNodeInst, "NotAffectedOrderID", vInst.NotAffectedOrderID)
            XMLUtil.SaveAttribute(vNodeInst, "NotAffOrigClOrdID", vInst.NotAffOrigClOrdID)
        Next
        For Each vInst In Me.AffectedOrders
            Dim vNodeInst As XmlNode = vDoc.CreateNode(XmlNodeType.Element, "AffectedOrder", "")
            vNode.AppendChild(vNodeInst)
            XMLUtil.SaveAttribute(vNodeInst, "AffectedOrderRequestID", vInst.AffectedOrderRequestID)
        Next

        Return vNode.OuterXml
    End Function

End Class

#End Region

#Region "Request and Response"

''' <summary>
''' In a quote request the regulatory fields exist only in versions 1 and 2, and the compliance
''' text only from version 25. ComplianceID exists only in versions 25 to 50.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETIQuoteRequest
    Inherits MsgEurexETIBase

    Public SecurityID As Long?
    Public MarketSegmentID As Integer?
    Public OrderQty As Double?
    Public Side As Byte?
    Public RegulatoryText As String
    Public ComplianceText As String
    Public RegulatoryID As UInteger?
    Public ComplianceID As ULong?

    Sub New()
        MyBase.New(MessageType.EurexETIQuoteRequest, MessageCategory.Order)
    End Sub

    Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.EurexETIQuoteRequest, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        SecurityID = Nothing
        MarketSegmentID = Nothing
        OrderQty = Nothing
        Side = Nothing
        RegulatoryText = Nothing
        ComplianceText = Nothing
        RegulatoryID = Nothing
        ComplianceID = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim vstream As New MemoryStream
        Dim vwriter As New BinaryWriter(vstream, Encoding.UTF8)
        ' There is no Case Else, so an unlisted version returns an empty array.
        Select Case Me.MessageVersion
            Case CType(1, Short)
                Me.WriteRequestHeader(vwriter)
                ETIWriteInt64(vwriter, Me.SecurityID)
                ETIWriteInt32(vwriter, Me.MarketSegmentID)
                ETIWriteQty(vwriter, Me.OrderQty)
                ETIWriteUInt8(vwriter, Me.Side)
                ETIWriteString(vwriter, Me.RegulatoryText, 20)
                ETIWritePad(vwriter, 3)

            Case CType(2, Short)
                Me.WriteRequestHeader(vwriter)
                ETIWriteInt64(vwriter, Me.SecurityID)
                ETIWriteInt32(vwriter, Me.MarketSegmentID)
                ETIWriteQty(vwriter, Me.OrderQty)
                ' Version 2 inserts RegulatoryID ahead of Side and widens the trailing pad
                ' from 3 to 7. That gives 4 + 1 + 20 + 7 = 32 bytes after the quantity,
                ' against 1 + 20 + 3 = 24 in version 1.
                ETIWriteUInt32(vwriter, Me.RegulatoryID)
                ETIWriteUInt8(vwriter, Me.Side)
                ETIWriteString(vwriter, Me.RegulatoryText, 20)
                ETIWritePad(vwriter, 7)

            Case CType(25, Short), CType(30, Short), CType(40, Short), CType(50, Short)
                Me.WriteRequestHeader(vwriter)
                ETIWriteInt64(vwriter, Me.SecurityID)
                ' Versions 25 to 50 place ComplianceID straight after SecurityID. Versions 60
                ' and 61 leave it out, so a value set for them is not sent.
                ETIWriteUInt64(vwriter, Me.ComplianceID)
                ETIWriteInt32(vwriter, Me.MarketSegmentID)
                ETIWriteQty(vwriter, Me.OrderQty)
                ETIWriteUInt8(vwriter, Me.Side)
                ETIWriteString(vwriter, Me.ComplianceText, 20)
                ETIWritePad(vwriter, 3)

            Case CType(60, Short), CType(61, Short)
                Me.WriteRequestHeader(vwriter)
                ETIWriteInt64(vwriter, Me.SecurityID)
                ETIWriteInt32(vwriter, Me.MarketSegmentID)
                ETIWriteQty(vwriter, Me.OrderQty)
                ETIWriteUInt8(vwriter, Me.Side)
                ETIWriteString(vwriter, Me.ComplianceText, 20)
                ETIWritePad(vwriter, 3)

            Case CType(70, Short), CType(71, Short), CType(80, Short), CType(81, Short), CType(90, Short), CType(91, Short), CType(100, Short), CType(101, Short), CType(110, Short), CType(111, Short), CType(120, Short), CType(121, Short), CType(130, Short), CType(131, Short), CType(140, Short)
                Me.WriteRequestHeader(vwriter)
                ETIWriteInt64(vwriter, Me.SecurityID)
                ' From version 70 OrderQty comes before MarketSegmentID, and the trailing pad
                ' is 7 bytes rather than 3.
                ETIWriteQty(vwriter, Me.OrderQty)
                ETIWriteInt32(vwriter, Me.MarketSegmentID)
                ETIWriteUInt8(vwriter, Me.Side)
                ETIWriteString(vwriter, Me.ComplianceText, 20)
                ETIWritePad(vwriter, 7)

        End Select

        Return vstream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim vstream As New MemoryStream(pbData)
        Dim vreader As New BinaryReader(vstream, Encoding.UTF8)
        ' Each Case must read the same fields, widths and pads in the same order as the
        ' matching Case in BuildMessageBytes. Otherwise every later field is read at the wrong
        ' offset.
        Select Case Me.MessageVersion
            Case CType(1, Short)
                Me.ReadRequestHeader(vreader)
                Me.SecurityID = ETIReadInt64(vreader)
                Me.MarketSegmentID = ETIReadInt32(vreader)
                Me.OrderQty = ETIReadQty(vreader)
                Me.Side = ETIReadUInt8(vreader)
                Me.RegulatoryText = ETIReadString(vreader, 20)
                ETIReadPad(vreader, 3)

            Case CType(2, Short)
                Me.ReadRequestHeader(vreader)
                Me.SecurityID = ETIReadInt64(vreader)
                Me.MarketSegmentID = ETIReadInt32(vreader)
                Me.OrderQty = ETIReadQty(vreader)
                Me.RegulatoryID = ETIReadUInt32(vreader)
                Me.Side = ETIReadUInt8(vreader)
                Me.RegulatoryText = ETIReadString(vreader, 20)
                ETIReadPad(vreader, 7)

            Case CType(25, Short), CType(30, Short), CType(40, Short), CType(50, Short)
                Me.ReadRequestHeader(vreader)
                Me.SecurityID = ETIReadInt64(vreader)
                Me.ComplianceID = ETIReadUInt64(vreader)
                Me.MarketSegmentID = ETIReadInt32(vreader)
                Me.OrderQty = ETIReadQty(vreader)
                Me.Side = ETIReadUInt8(vreader)
                Me.ComplianceText = ETIReadString(vreader, 20)
                ETIReadPad(vreader, 3)

            Case CType(60, Short), CType(61, Short)
                Me.ReadRequestHeader(vreader)
                Me.SecurityID = ETIReadInt64(vreader)
                Me.MarketSegmentID = ETIReadInt32(vreader)
                Me.OrderQty = ETIReadQty(vreader)
                Me.Side = ETIReadUInt8(vreader)
                Me.ComplianceText = ETIReadString(vreader, 20)
                ETIReadPad(vreader, 3)

            Case CType(70, Short), CType(71, Short), CType(80, Short), CType(81, Short), CType(90, Short), CType(91, Short), CType(100, Short), CType(101, Short), CType(110, Short), CType(111, Short), CType(120, Short), CType(121, Short), CType(130, Short), CType(131, Short), CType(140, Short)
                Me.ReadRequestHeader(vreader)
                Me.SecurityID = ETIReadInt64(vreader)
                Me.OrderQty = ETIReadQty(vreader)
                Me.MarketSegmentID = ETIReadInt32(vreader)
                Me.Side = ETIReadUInt8(vreader)
                Me.ComplianceText = ETIReadString(vreader, 20)
                ETIReadPad(vreader, 7)

        End Select

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim vDoc As New XmlDocument
        Dim vNode As XmlNode = vDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        vDoc.AppendChild(vNode)
        TraceRequestHeader(vNode)
        XMLUtil.SaveAttribute(vNode, "SecurityID", Me.SecurityID)
        XMLUtil.SaveAttribute(vNode, "MarketSegmentID", Me.MarketSegmentID)
        XMLUtil.SaveAttribute(vNode, "OrderQty", Me.OrderQty)
        ' Regulatory and compliance attributes are all traced for every version. Parsing sets
        ' only those the version carries.
        XMLUtil.SaveAttribute(vNode, "RegulatoryID", Me.RegulatoryID)
        XMLUtil.SaveAttribute(vNode, "ComplianceID", Me.ComplianceID)
        XMLUtil.SaveAttribute(vNode, "Side", Me.Side)
        XMLUtil.SaveAttribute(vNode, "RegulatoryText", Me.RegulatoryText)
        XMLUtil.SaveAttribute(vNode, "ComplianceText", Me.ComplianceText)
        Return vNode.OuterXml
    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class

''' <summary>
''' A quote request response is a header followed by one UTC timestamp held in ExecID. Every
''' listed version, version 1 included, writes the same two items.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETIQuoteRequestResponse
    Inherits MsgEurexETIBase

    Public ExecID As Date?

    Sub New()
        MyBase.New(MessageType.EurexETIQuoteRequestResponse, MessageCategory.Order)
    End Sub

    Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.EurexETIQuoteRequestResponse, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        ExecID = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim vstream As New MemoryStream
        Dim vwriter As New BinaryWriter(vstream, Encoding.UTF8)
        ' An unlisted version matches no Case and yields an empty byte array.
        Select Case Me.MessageVersion
            Case CType(1, Short)
                Me.WriteNRResponseHeaderME(vwriter)
                ETIWriteUTCTimestamp(vwriter, Me.ExecID)

            Case CType(2, Short), CType(25, Short), CType(30, Short), CType(40, Short), CType(50, Short), CType(60, Short), CType(61, Short), CType(70, Short), CType(71, Short), CType(80, Short), CType(81, Short), CType(90, Short), CType(91, Short), CType(100, Short), CType(101, Short), CType(110, Short), CType(111, Short), CType(120, Short), CType(121, Short), CType(130, Short), CType(131, Short), CType(140, Short)
                Me.WriteNRResponseHeaderME(vwriter)
                ETIWriteUTCTimestamp(vwriter, Me.ExecID)

        End Select

        Return vstream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim vstream As New MemoryStream(pbData)
        Dim vreader As New BinaryReader(vstream, Encoding.UTF8)
        ' An unlisted version reads nothing, and ExecID keeps its current value.
        Select Case Me.MessageVersion
            Case CType(1, Short)
                Me.ReadNRResponseHeaderME(vreader)
                Me.ExecID = ETIReadUTCTimestamp(vreader)

            Case CType(2, Short), CType(25, Short), CType(30, Short), CType(40, Short), CType(50, Short), CType(60, Short), CType(61, Short), CType(70, Short), CType(71, Short), CType(80, Short), CType(81, Short), CType(90, Short), CType(91, Short), CType(100, Short), CType(101, Short), CType(110, Short), CType(111, Short), CType(120, Short), CType(121, Short), CType(130, Short), CType(131, Short), CType(140, Short)
                Me.ReadNRResponseHeaderME(vreader)
                Me.ExecID = ETIReadUTCTimestamp(vreader)

        End Select

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim vDoc As New XmlDocument
        Dim vNode As XmlNode = vDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        vDoc.AppendChild(vNode)
        TraceNRResponseHeaderME(vNode)
        XMLUtil.SaveAttribute(vNode, "ExecID", Me.ExecID)
        Return vNode.OuterXml
    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class

#End Region

#Region "Misc"

''' <summary>
''' A session reject carries a reason, a text-length counter, the status, one pad byte, and then
''' the text.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETIReject
    Inherits MsgEurexETIBase

    Public SessionRejectReason As UInteger?
    Public SessionStatus As Byte?
    Public VarText As String

    Sub New()
        MyBase.New(MessageType.EurexETIReject, MessageCategory.Misc)
    End Sub

    Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.EurexETIReject, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        SessionRejectReason = Nothing
        SessionStatus = Nothing
        VarText = Nothing
    End Sub

    ''' <summary>
    ''' The counter is computed from VarText before it is written, so counter and text always
    ''' agree in size.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim vstream As New MemoryStream
        Dim vwriter As New BinaryWriter(vstream, Encoding.UTF8)
        Select Case Me.MessageVersion
            Case CType(1, Short)
                Me.WriteResponseHeader(vwriter)
                ETIWriteUInt32(vwriter, Me.SessionRejectReason)
                ' A Nothing text leaves the counter at 0. An empty string also gives 0, so no
                ' text bytes follow the pad in either case.
                Dim vCounter As UInt16 = 0
                If Me.VarText IsNot Nothing Then
                    vCounter = Me.VarText.Length
                    ' The counter is the text length rounded up to a multiple of 8: 13
                    ' characters give 16, 16 give 16 and 5 give 8. The same value sizes both the
                    ' counter field and the string written after the pad.
                    vCounter += (8 - vCounter Mod 8) Mod 8
                    ' The counter never exceeds 2000: 1999 characters (1999 + 1 = 2000) give
                    ' 2000.
                    vCounter = Math.Min(vCounter, 2000)
                End If
                ETIWriteCounter16(vwriter, vCounter)
                ETIWriteUInt8(vwriter, Me.SessionStatus)
                ETIWritePad(vwriter, 1)
                ETIWriteString(vwriter, Me.VarText, vCounter)

            Case CType(2, Short), CType(25, Short), CType(30, Short), CType(40, Short), CType(50, Short), CType(60, Short), CType(61, Short), CType(70, Short), CType(71, Short), CType(80, Short), CType(81, Short), CType(90, Short), CType(91, Short), CType(100, Short), CType(101, Short), CType(110, Short), CType(111, Short), CType(120, Short), CType(121, Short), CType(130, Short), CType(131, Short), CType(140, Short)
                ' From version 2 the reject uses the NR response header in place of the plain
                ' response header of version 1. ParseMessageBytes and BuildMessageXML split on
                ' the same versions, so a new version must be added to all three Select
                ' blocks.
                Me.WriteNRResponseHeaderME(vwriter)
                ETIWriteUInt32(vwriter, Me.SessionRejectReason)
                Dim vCounter As UInt16 = 0
                If Me.VarText IsNot Nothing Then
                    vCounter = Me.VarText.Length
                    vCounter += (8 - vCounter Mod 8) Mod 8
                    vCounter = Math.Min(vCounter, 2000)
                End If
                ETIWriteCounter16(vwriter, vCounter)
                ETIWriteUInt8(vwriter, Me.SessionStatus)
                ETIWritePad(vwriter, 1)
                ETIWriteString(vwriter, Me.VarText, vCounter)

        End Select

        Return vstream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim vstream As New MemoryStream(pbData)
        Dim vreader As New BinaryReader(vstream, Encoding.UTF8)
        Select Case Me.MessageVersion
            Case CType(1, Short)
                Me.ReadResponseHeader(vreader)
                Me.SessionRejectReason = ETIReadUInt32(vreader)
                ' The counter comes before SessionStatus and the pad on the wire, so it is
                ' held here until the text is read.
                Dim vSize As UInt16? = ETIReadCounter16(vreader)
                Me.SessionStatus = ETIReadUInt8(vreader)
                ETIReadPad(vreader, 1)
                ' A zero counter sets VarText to Nothing, so an empty string written by
                ' BuildMessageBytes reads back as Nothing, not "".
                If vSize > 0 Then
                    Me.VarText = ETIReadString(vreader, vSize)
                Else
                    Me.VarText = Nothing
                End If

            Case CType(2, Short), CType(25, Short), CType(30, Short), CType(40, Short), CType(50, Short), CType(60, Short), CType(61, Short), CType(70, Short), CType(71, Short), CType(80, Short), CType(81, Short), CType(90, Short), CType(91, Short), CType(100, Short), CType(101, Short), CType(110, Short), CType(111, Short), CType(120, Short), CType(121, Short), CType(130, Short), CType(131, Short), CType(140, Short)
                Me.ReadNRResponseHeaderME(vreader)
                Me.SessionRejectReason = ETIReadUInt32(vreader)
                Dim vSize As UInt16? = ETIReadCounter16(vreader)
                Me.SessionStatus = ETIReadUInt8(vreader)
                ETIReadPad(vreader, 1)
                If vSize > 0 Then
                    Me.VarText = ETIReadString(vreader, vSize)
                Else
                    Me.VarText = Nothing
                End If

        End Select

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim vDoc As New XmlDocument
        Dim vNode As XmlNode = vDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        vDoc.AppendChild(vNode)
        ' The traced header must match the header the version reads and writes, so this split
        ' mirrors the one in BuildMessageBytes.
        Select Case Me.MessageVersion
            Case CType(1, Short)
                TraceResponseHeader(vNode)

            Case CType(2, Short), CType(25, Short), CType(30, Short), CType(40, Short), CType(50, Short), CType(60, Short), CType(61, Short), CType(70, Short), CType(71, Short), CType(80, Short), CType(81, Short), CType(90, Short), CType(91, Short), CType(100, Short), CType(101, Short), CType(110, Short), CType(111, Short), CType(120, Short), CType(121, Short), CType(130, Short), CType(131, Short), CType(140, Short)
                TraceNRResponseHeaderME(vNode)

        End Select
        XMLUtil.SaveAttribute(vNode, "SessionRejectReason", Me.SessionRejectReason)
        XMLUtil.SaveAttribute(vNode, "SessionStatus", Me.SessionStatus)
        XMLUtil.SaveAttribute(vNode, "VarText", Me.VarText)
        Return vNode.OuterXml
    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class

#End Region
