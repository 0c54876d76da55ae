' Encodes, decodes and traces one fixed-layout message: a header, a UTC timestamp, a local market
' date, two unsigned 32-bit IDs, a 16-bit ID, a character, two 9-wide strings, a status byte and
' six pad bytes. No method branches on MessageVersion, so BuildMessageBytes and ParseMessageBytes
' must walk this same sequence, and a field added to one must be added to the other at the same
' position.
Imports T4.Fields
Imports System.Xml
Imports System.IO

''' <summary>
'''   The response message to ETIMsgEntitlementUpdateResponse
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETIEntitlementNotification
    Inherits MsgEurexETIBase

    Public TransactTime As DateTime?

    ''' <summary>
    ''' Kept as an unsigned integer and encoded with the local market date helpers rather than as a
    ''' DateTime.
    ''' </summary>
    Public TradeDate As UInt32?

    Public PartyDetailIDExecutingUnit As UInt32?

    Public RequestingPartyIDExecutingSystem As UInt32?

    Public MarketID As UInt16?

    Public ListUpdateAction As Char?

    ''' <summary>
    ''' Both directions pass a width of 9 to the string helpers, as they do for
    ''' RequestingPartyClearingFirm.
    ''' </summary>
    Public RequestingPartyEnteringFirm As String

    Public RequestingPartyClearingFirm As String

    Public PartyDetailStatus As Byte?

    Public Sub New()
        MyBase.New(MessageType.EurexETIEntitlementNotification, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIEntitlementNotification, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Clears all nine fields to Nothing; unlike the create-strategy response, there is no list to
    ''' recreate.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        Me.TransactTime = Nothing
        Me.TradeDate = Nothing
        Me.PartyDetailIDExecutingUnit = Nothing
        Me.RequestingPartyIDExecutingSystem = Nothing
        Me.MarketID = Nothing
        Me.ListUpdateAction = Nothing
        Me.RequestingPartyEnteringFirm = Nothing
        Me.RequestingPartyClearingFirm = Nothing
        Me.PartyDetailStatus = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As New MemoryStream()
        Dim oWriter As New BinaryWriter(oStream, System.Text.Encoding.UTF8)
        ' Every version writes this same layout, starting with the WriteRBCHeader header.
        Me.WriteRBCHeader(oWriter)
        Me.ETIWriteUTCTimestamp(oWriter, Me.TransactTime)
        Me.ETIWriteLocalMktDate(oWriter, Me.TradeDate)
        Me.ETIWriteUInt32(oWriter, Me.PartyDetailIDExecutingUnit)
        Me.ETIWriteUInt32(oWriter, Me.RequestingPartyIDExecutingSystem)
        Me.ETIWriteUInt16(oWriter, Me.MarketID)
        Me.ETIWriteChar(oWriter, Me.ListUpdateAction)
        Me.ETIWriteString(oWriter, Me.RequestingPartyEnteringFirm, 9)
        Me.ETIWriteString(oWriter, Me.RequestingPartyClearingFirm, 9)
        Me.ETIWriteUInt8(oWriter, Me.PartyDetailStatus)
        ' Six trailing pad bytes end the message, and ParseMessageBytes skips the same six.
        Me.ETIWritePad(oWriter, 6)
        Return oStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim oStream As New MemoryStream(pbData)
        Dim oReader As New BinaryReader(oStream, System.Text.Encoding.UTF8)
        ' Reads in exactly the write order above and consumes the final pad last.
        Me.ReadRBCHeader(oReader)
        Me.TransactTime = Me.ETIReadUTCTimestamp(oReader)
        Me.TradeDate = Me.ETIReadLocalMktDate(oReader)
        Me.PartyDetailIDExecutingUnit = Me.ETIReadUInt32(oReader)
        Me.RequestingPartyIDExecutingSystem = Me.ETIReadUInt32(oReader)
        Me.MarketID = Me.ETIReadUInt16(oReader)
        Me.ListUpdateAction = Me.ETIReadChar(oReader)
        Me.RequestingPartyEnteringFirm = Me.ETIReadString(oReader, 9)
        Me.RequestingPartyClearingFirm = Me.ETIReadString(oReader, 9)
        Me.PartyDetailStatus = Me.ETIReadUInt8(oReader)
        Me.ETIReadPad(oReader, 6)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New XmlDocument()
        Dim oNode As XmlNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oNode)
        ' Traces the header first, then one attribute per field in the same order as the byte
        ' layout.
        Me.TraceRBCHeader(oNode)
        XMLUtil.SaveAttribute(oNode, "TransactTime", Me.TransactTime)
        XMLUtil.SaveAttribute(oNode, "TradeDate", Me.TradeDate)
        XMLUtil.SaveAttribute(oNode, "PartyDetailIDExecutingUnit", Me.PartyDetailIDExecutingUnit)
        XMLUtil.SaveAttribute(oNode, "RequestingPartyIDExecutingSystem", Me.RequestingPartyIDExecutingSystem)
        XMLUtil.SaveAttribute(oNode, "MarketID", Me.MarketID)
        XMLUtil.SaveAttribute(oNode, "ListUpdateAction", Me.ListUpdateAction)
        XMLUtil.SaveAttribute(oNode, "RequestingPartyEnteringFirm", Me.RequestingPartyEnteringFirm)
        XMLUtil.SaveAttribute(oNode, "RequestingPartyClearingFirm", Me.RequestingPartyClearingFirm)
        XMLUtil.SaveAttribute(oNode, "PartyDetailStatus", Me.PartyDetailStatus)
        Return oNode.OuterXml
    End Function

End Class
