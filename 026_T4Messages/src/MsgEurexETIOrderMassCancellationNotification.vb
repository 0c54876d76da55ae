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
