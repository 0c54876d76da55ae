' Defines five Eurex ETI message classes, each converting between public nullable fields and a
' fixed binary layout. Each class also renders those fields as an XML trace string. For every
' class, InitMessageData clears the fields and BuildMessageBytes writes a header and then the body
' through base-class helpers, with the layout chosen by the inherited MessageVersion.
' ParseMessageBytes reads the same fields back in the same order, and BuildMessageXML emits the
' header trace followed by one attribute per field. The byte writer and byte reader for each class
' must stay in step field by field, because every read consumes the stream at its current
' position.
#Region "RetransmitOrderQuoteResponse"
''' <summary>
''' CLSCompliant(False) is needed because the public fields use unsigned types such as UShort, which
''' are not CLS-compliant.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETIRetransmitOrderQuoteResponse
    Inherits MsgEurexETIBase
    ''' <summary>
    ''' Nothing means the count is unset; it goes on the wire through the base UInt16 writer, which
    ''' decides how an unset value is encoded.
    ''' </summary>
    Public ApplTotalMessageCount As System.Nullable(Of UShort)
    ''' <summary>
    ''' Raw bytes with no text decoding; the builder and parser both treat this field as a fixed
    ''' block of 16 units.
    ''' </summary>
    Public ApplEndMsgID() As Byte
    Public RefApplLastMsgID() As Byte

    ''' <summary>
    ''' Used when composing a message to send; only the message type and the Order category reach
    ''' the base.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETIRetransmitOrderQuoteResponse, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Used for received messages; the version and payload go to the base constructor rather than
    ''' being decoded here.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIRetransmitOrderQuoteResponse, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' The base is reset first so its header state is cleared before this class clears its own
    ''' fields, leaving no value from earlier data after a reset.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        Me.ApplTotalMessageCount = Nothing
        Me.ApplEndMsgID = Nothing
        Me.RefApplLastMsgID = Nothing
    End Sub

    ''' <summary>
    ''' The body is written in this order: count, end message ID, reference last message ID, then
    ''' reserved padding. Version 1 and every later listed version share this identical layout. A
    ''' version that matches no Case writes nothing, so the method returns an empty array.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oStream As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)
        ' MessageVersion alone selects the layout, so it must be set before bytes are built.
        Select Case MyBase.MessageVersion
            Case 1
                ' The response header must come first; everything after it is written at the
                ' position the header leaves.
                MyBase.WriteResponseHeader(oWriter)
                MyBase.ETIWriteUInt16(oWriter, Me.ApplTotalMessageCount)
                ' The width argument 16 must match the width used by ETIReadData in
                ' ParseMessageBytes, or every later field shifts.
                MyBase.ETIWriteData(oWriter, Me.ApplEndMsgID, 16)
                MyBase.ETIWriteData(oWriter, Me.RefApplLastMsgID, 16)
                'Reserved
                MyBase.ETIWritePad(oWriter, 6)

            ' Later versions are listed explicitly. A new version number must be added here and in
            ' ParseMessageBytes, otherwise it matches no Case and nothing is produced.
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71,
                 80, 81, 90, 91, 100, 101, 110, 111,
                 120, 121, 130, 131, 140
                MyBase.WriteResponseHeader(oWriter)
                MyBase.ETIWriteUInt16(oWriter, Me.ApplTotalMessageCount)
                MyBase.ETIWriteData(oWriter, Me.ApplEndMsgID, 16)
                MyBase.ETIWriteData(oWriter, Me.RefApplLastMsgID, 16)
                'Reserved
                MyBase.ETIWritePad(oWriter, 6)

        End Select
        ' ToArray copies out exactly the bytes written, header included, regardless of the
        ' stream's internal buffer size.
        Return oStream.ToArray()

    End Function

    ''' <summary>
    ''' This method mirrors BuildMessageBytes read for write. Each read advances the stream, so
    ''' swapping two lines misaligns every field after them. For a version that matches no Case,
    ''' nothing is read and the fields keep their prior values.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim oStream As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

        Select Case MyBase.MessageVersion
            Case 1
                ' The header is consumed first so that the count read next starts at the first
                ' body byte.
                MyBase.ReadResponseHeader(oReader)
                Me.ApplTotalMessageCount = MyBase.ETIReadUInt16(oReader)
                Me.ApplEndMsgID = MyBase.ETIReadData(oReader, 16)
                Me.RefApplLastMsgID = MyBase.ETIReadData(oReader, 16)
                ' The pad read discards the reserved bytes so the stream ends where the layout
                ' ends.
                MyBase.ETIReadPad(oReader, 6)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71,
                 80, 81, 90, 91, 100, 101, 110, 111,
                 120, 121, 130, 131, 140
                MyBase.ReadResponseHeader(oReader)
                Me.ApplTotalMessageCount = MyBase.ETIReadUInt16(oReader)
                Me.ApplEndMsgID = MyBase.ETIReadData(oReader, 16)
                Me.RefApplLastMsgID = MyBase.ETIReadData(oReader, 16)
                MyBase.ETIReadPad(oReader, 6)

        End Select
    End Sub

    ''' <summary>
    ''' The root element is named after MessageType, and header attributes are added before the body
    ''' fields. OuterXml of the element is returned, so the string carries no XML declaration.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New System.Xml.XmlDocument
        Dim oXMLRoot As System.Xml.XmlNode = oXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, MyBase.MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLRoot)
        MyBase.TraceResponseHeader(oXMLRoot)
        XMLUtil.SaveAttribute(oXMLRoot, "ApplTotalMessageCount", Me.ApplTotalMessageCount)
        XMLUtil.SaveAttribute(oXMLRoot, "ApplEndMsgID", Me.ApplEndMsgID)
        XMLUtil.SaveAttribute(oXMLRoot, "RefApplLastMsgID", Me.RefApplLastMsgID)
        Return oXMLRoot.OuterXml
    End Function

    ''' <summary>
    ''' Reports that this message type takes part in message sequence numbering. RiskNotification
    ''' and ServiceAvailability below do not override this and keep whatever the base returns.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return True
        End Get
    End Property

End Class
#End Region

#Region "RetransmitResponse"
''' <summary>
''' Unsigned public fields again require opting out of CLS compliance.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETIRetransmitResponse
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Sequence numbers are held as ULong and go through the dedicated sequence-number helpers, not
    ''' a plain integer writer.
    ''' </summary>
    Public ApplEndSeqNum As System.Nullable(Of ULong)
    Public RefApplLastSeqNum As System.Nullable(Of ULong)
    Public ApplTotalMessageCount As System.Nullable(Of UShort)

    Public Sub New()
        ' Unlike the order/quote retransmit response, this one is filed under the Misc category.
        MyBase.New(MessageType.EurexETIRetransmitResponse, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIRetransmitResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' The base is cleared first, then the two sequence numbers and the count, so a reset leaves
    ''' all three unset.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        Me.ApplEndSeqNum = Nothing
        Me.RefApplLastSeqNum = Nothing
        Me.ApplTotalMessageCount = Nothing
    End Sub

    ''' <summary>
    ''' Here the two sequence numbers come before the count, which is the reverse of the order/quote
    ''' variant. The two classes therefore cannot share a layout. An unlisted version yields an
    ''' empty array.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oStream As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)
        Select Case MyBase.MessageVersion
            Case 1
                MyBase.WriteResponseHeader(oWriter)
                ' End sequence number first, then the reference last number; ParseMessageBytes
                ' reads them in the same order.
                MyBase.ETIWriteSeqNum(oWriter, Me.ApplEndSeqNum)
                MyBase.ETIWriteSeqNum(oWriter, Me.RefApplLastSeqNum)
                ' The count follows both sequence numbers and precedes the reserved padding.
                MyBase.ETIWriteUInt16(oWriter, Me.ApplTotalMessageCount)
                'Reserved
                MyBase.ETIWritePad(oWriter, 6)

            ' Same layout as version 1 for every listed later version; a new version must be added
            ' here and in the parser.
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71,
                 80, 81, 90, 91, 100, 101, 110, 111,
                 120, 121, 130, 131, 140
                MyBase.WriteResponseHeader(oWriter)
                MyBase.ETIWriteSeqNum(oWriter, Me.ApplEndSeqNum)
                MyBase.ETIWriteSeqNum(oWriter, Me.RefApplLastSeqNum)
                MyBase.ETIWriteUInt16(oWriter, Me.ApplTotalMessageCount)
                'Reserved
                MyBase.ETIWritePad(oWriter, 6)

        End Select
        ' Returns header plus body exactly as written.
        Return oStream.ToArray()

    End Function

    ''' <summary>
    ''' Reads the fields in the exact order BuildMessageBytes writes them. An unlisted version reads
    ''' nothing and leaves the fields unchanged.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim oStream As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

        Select Case MyBase.MessageVersion
            Case 1
                ' The response header is consumed before the first sequence number.
                MyBase.ReadResponseHeader(oReader)
                Me.ApplEndSeqNum = MyBase.ETIReadSeqNum(oReader)
                Me.RefApplLastSeqNum = MyBase.ETIReadSeqNum(oReader)
                Me.ApplTotalMessageCount = MyBase.ETIReadUInt16(oReader)
                ' The trailing reserved bytes are consumed so the reader ends at the layout's end.
                MyBase.ETIReadPad(oReader, 6)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71,
                 80, 81, 90, 91, 100, 101, 110, 111,
                 120, 121, 130, 131, 140
                MyBase.ReadResponseHeader(oReader)
                Me.ApplEndSeqNum = MyBase.ETIReadSeqNum(oReader)
                Me.RefApplLastSeqNum = MyBase.ETIReadSeqNum(oReader)
                Me.ApplTotalMessageCount = MyBase.ETIReadUInt16(oReader)
                MyBase.ETIReadPad(oReader, 6)

        End Select
    End Sub

    ''' <summary>
    ''' Attributes follow the wire order: header, both sequence numbers, then the count.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New System.Xml.XmlDocument
        Dim oXMLRoot As System.Xml.XmlNode = oXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, MyBase.MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLRoot)
        MyBase.TraceResponseHeader(oXMLRoot)
        XMLUtil.SaveAttribute(oXMLRoot, "ApplEndSeqNum", Me.ApplEndSeqNum)
        XMLUtil.SaveAttribute(oXMLRoot, "RefApplLastSeqNum", Me.RefApplLastSeqNum)
        XMLUtil.SaveAttribute(oXMLRoot, "ApplTotalMessageCount", Me.ApplTotalMessageCount)
        Return oXMLRoot.OuterXml
    End Function

    ''' <summary>
    ''' Opts this message into sequence numbering, like the other retransmit response.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return True
        End Get
    End Property
End Class
#End Region

#Region "RiskNotification"
''' <summary>
''' Opting out of CLS compliance is required by the unsigned public fields.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETIRiskNotification
    Inherits MsgEurexETIBase
    ''' <summary>
    ''' Held as a Date, but written and read through the UTC timestamp helpers.
    ''' </summary>
    Public TransactTime As System.Nullable(Of Date)
    ''' <summary>
    ''' Trade date kept as a UInteger rather than a Date, converted by the local market date
    ''' helpers.
    ''' </summary>
    Public TradeDate As System.Nullable(Of UInteger)
    Public PartyDetailIDExecutingUnit As System.Nullable(Of UInteger)
    Public RequestingPartyIDExecutingSystem As System.Nullable(Of UInteger)
    Public MarketID As System.Nullable(Of UShort)
    ''' <summary>
    ''' Single character code; an unset value is handed to the base char writer as Nothing.
    ''' </summary>
    Public ListUpdateAction As System.Nullable(Of Char)
    Public RiskLimitAction As System.Nullable(Of Byte)
    ''' <summary>
    ''' Both firm fields are fixed-width strings of 9, written with ETIWriteString, not the
    ''' terminable variant used in SessionLogon.
    ''' </summary>
    Public RequestingPartyEnteringFirm As String
    Public RequestingPartyClearingFirm As String

    Public Sub New()
        MyBase.New(MessageType.EurexETIRiskNotification, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIRiskNotification, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' The base header state is cleared first, then all nine body fields are set to Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        Me.TransactTime = Nothing
        Me.TradeDate = Nothing
        Me.PartyDetailIDExecutingUnit = Nothing
        Me.RequestingPartyIDExecutingSystem = Nothing
        Me.MarketID = Nothing
        Me.ListUpdateAction = Nothing
        Me.RiskLimitAction = Nothing
        Me.RequestingPartyEnteringFirm = Nothing
        Me.RequestingPartyClearingFirm = Nothing
    End Sub

    ''' <summary>
    ''' This class uses the RBC header rather than the response header. Version 1 and all listed
    ''' later versions share one layout. An unlisted version returns an empty array.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oStream As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)
        Select Case MyBase.MessageVersion
            Case 1
                ' The RBC header must precede the timestamp; the parser reads it with
                ' ReadRBCHeader to stay aligned.
                MyBase.WriteRBCHeader(oWriter)
                MyBase.ETIWriteUTCTimestamp(oWriter, Me.TransactTime)
                MyBase.ETIWriteLocalMktDate(oWriter, Me.TradeDate)
                MyBase.ETIWriteUInt32(oWriter, Me.PartyDetailIDExecutingUnit)
                MyBase.ETIWriteUInt32(oWriter, Me.RequestingPartyIDExecutingSystem)
                MyBase.ETIWriteUInt16(oWriter, Me.MarketID)
                MyBase.ETIWriteChar(oWriter, Me.ListUpdateAction)
                MyBase.ETIWriteUInt8(oWriter, Me.RiskLimitAction)
                ' The width argument 9 must match ETIReadString in the parser for both firm
                ' fields.
                MyBase.ETIWriteString(oWriter, Me.RequestingPartyEnteringFirm, 9)
                MyBase.ETIWriteString(oWriter, Me.RequestingPartyClearingFirm, 9)
                'Reserved
                MyBase.ETIWritePad(oWriter, 6)

            ' Identical to version 1; every new version has to be listed here and in
            ' ParseMessageBytes.
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71,
                 80, 81, 90, 91, 100, 101, 110, 111,
                 120, 121, 130, 131, 140
                MyBase.WriteRBCHeader(oWriter)
                MyBase.ETIWriteUTCTimestamp(oWriter, Me.TransactTime)
                MyBase.ETIWriteLocalMktDate(oWriter, Me.TradeDate)
                MyBase.ETIWriteUInt32(oWriter, Me.PartyDetailIDExecutingUnit)
                MyBase.ETIWriteUInt32(oWriter, Me.RequestingPartyIDExecutingSystem)
                MyBase.ETIWriteUInt16(oWriter, Me.MarketID)
                MyBase.ETIWriteChar(oWriter, Me.ListUpdateAction)
                MyBase.ETIWriteUInt8(oWriter, Me.RiskLimitAction)
                MyBase.ETIWriteString(oWriter, Me.RequestingPartyEnteringFirm, 9)
                MyBase.ETIWriteString(oWriter, Me.RequestingPartyClearingFirm, 9)
                'Reserved
                MyBase.ETIWritePad(oWriter, 6)

        End Select
        ' Returns the RBC header and body bytes as written.
        Return oStream.ToArray()
    End Function

    ''' <summary>
    ''' Mirrors BuildMessageBytes in both branches. Each read moves the stream forward, so field
    ''' order is the contract. An unlisted version leaves the fields untouched.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oStream As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

        Select Case MyBase.MessageVersion
            Case 1
                ' The RBC header is consumed before the transaction time.
                MyBase.ReadRBCHeader(oReader)
                Me.TransactTime = MyBase.ETIReadUTCTimestamp(oReader)
                Me.TradeDate = MyBase.ETIReadLocalMktDate(oReader)
                Me.PartyDetailIDExecutingUnit = MyBase.ETIReadUInt32(oReader)
                Me.RequestingPartyIDExecutingSystem = MyBase.ETIReadUInt32(oReader)
                Me.MarketID = MyBase.ETIReadUInt16(oReader)
                Me.ListUpdateAction = MyBase.ETIReadChar(oReader)
                Me.RiskLimitAction = MyBase.ETIReadUInt8(oReader)
                Me.RequestingPartyEnteringFirm = MyBase.ETIReadString(oReader, 9)
                Me.RequestingPartyClearingFirm = MyBase.ETIReadString(oReader, 9)
                ' The six reserved bytes are skipped so the reader ends at the end of the layout.
                MyBase.ETIReadPad(oReader, 6)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71,
                 80, 81, 90, 91, 100, 101, 110, 111,
                 120, 121, 130, 131, 140
                ' Same sequence as the version 1 branch, starting with the RBC header.
                MyBase.ReadRBCHeader(oReader)
                Me.TransactTime = MyBase.ETIReadUTCTimestamp(oReader)
                Me.TradeDate = MyBase.ETIReadLocalMktDate(oReader)
                Me.PartyDetailIDExecutingUnit = MyBase.ETIReadUInt32(oReader)
                Me.RequestingPartyIDExecutingSystem = MyBase.ETIReadUInt32(oReader)
                Me.MarketID = MyBase.ETIReadUInt16(oReader)
                Me.ListUpdateAction = MyBase.ETIReadChar(oReader)
                Me.RiskLimitAction = MyBase.ETIReadUInt8(oReader)
                Me.RequestingPartyEnteringFirm = MyBase.ETIReadString(oReader, 9)
                Me.RequestingPartyClearingFirm = MyBase.ETIReadString(oReader, 9)
                'Reserved
                MyBase.ETIReadPad(oReader, 6)

        End Select
    End Sub

    ''' <summary>
    ''' Header attributes come from TraceRBCHeader, matching the header this message uses on the
    ''' wire.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New System.Xml.XmlDocument
        Dim oXMLRoot As System.Xml.XmlNode = oXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, MyBase.MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLRoot)
        MyBase.TraceRBCHeader(oXMLRoot)
        XMLUtil.SaveAttribute(oXMLRoot, "TransactTime", Me.TransactTime)
        XMLUtil.SaveAttribute(oXMLRoot, "TradeDate", Me.TradeDate)
        XMLUtil.SaveAttribute(oXMLRoot, "PartyDetailIDExecutingUnit", Me.PartyDetailIDExecutingUnit)
        XMLUtil.SaveAttribute(oXMLRoot, "RequestingPartyIDExecutingSystem", Me.RequestingPartyIDExecutingSystem)
        XMLUtil.SaveAttribute(oXMLRoot, "MarketID", Me.MarketID)
        XMLUtil.SaveAttribute(oXMLRoot, "ListUpdateAction", Me.ListUpdateAction)
        XMLUtil.SaveAttribute(oXMLRoot, "RiskLimitAction", Me.RiskLimitAction)
        XMLUtil.SaveAttribute(oXMLRoot, "RequestingPartyEnteringFirm", Me.RequestingPartyEnteringFirm)
        XMLUtil.SaveAttribute(oXMLRoot, "RequestingPartyClearingFirm", Me.RequestingPartyClearingFirm)

        Return oXMLRoot.OuterXml
    End Function
End Class
#End Region


#Region "ServiceAvailability"
''' <summary>
''' Opting out of CLS compliance is required by the unsigned trade-date fields.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETIServiceAvailability
    Inherits MsgEurexETIBase
    ''' <summary>
    ''' The status fields are single unsigned bytes written with the UInt8 helpers; their codes are
    ''' not interpreted here.
    ''' </summary>
    Public MatchingEngineStatus As System.Nullable(Of Byte)
    Public TradeManagerStatus As System.Nullable(Of Byte)
    Public ApplSeqStatus As System.Nullable(Of Byte)
    ''' <summary>
    ''' Trade dates are kept as UInteger and converted by the local market date helpers, not stored
    ''' as Date.
    ''' </summary>
    Public MatchingEngineTradeDate As System.Nullable(Of UInteger)
    Public TradeManagerTradeDate As System.Nullable(Of UInteger)
    Public ApplSeqTradeDate As System.Nullable(Of UInteger)
    Public TradeEntryServiceTradeDate As System.Nullable(Of UInteger)
    ''' <summary>
    ''' The two TradeEntryService fields exist only in the layout for version 40 and later.
    ''' </summary>
    Public TradeEntryServiceRtmTradeDate As System.Nullable(Of UInteger)
    Public TradeEntryServiceStatus As System.Nullable(Of Byte)
    Public TradeEntryServiceRtmStatus As System.Nullable(Of Byte)

    ''' <summary>
    ''' Used to compose this message; the category is Misc.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETIServiceAvailability, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIServiceAvailability, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' All ten fields declared here are reset. PartitionID is not declared in this class and is
    ''' left to the base reset.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        Me.MatchingEngineStatus = Nothing
        Me.TradeManagerStatus = Nothing
        Me.ApplSeqStatus = Nothing
        Me.MatchingEngineTradeDate = Nothing
        Me.TradeManagerTradeDate = Nothing
        Me.ApplSeqTradeDate = Nothing
        Me.TradeEntryServiceTradeDate = Nothing
        Me.TradeEntryServiceRtmTradeDate = Nothing
        Me.TradeEntryServiceStatus = Nothing
        Me.TradeEntryServiceRtmStatus = Nothing
    End Sub

    ''' <summary>
    ''' This class has three distinct layouts. In version 1 there are no dates and three statuses.
    ''' Versions 2, 25 and 30 add three trade dates. Version 40 and later add two more dates and two
    ''' more statuses. Any other version writes nothing.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oStream As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)
        Select Case MyBase.MessageVersion
            Case 1
                ' This class uses the NRBC header, unlike the retransmit and risk messages.
                MyBase.WriteNRBCHeader(oWriter)
                ' PartitionID is inherited from the base but is written here in the body, after
                ' the header.
                MyBase.ETIWriteUInt16(oWriter, Me.PartitionID)
                MyBase.ETIWriteUInt8(oWriter, Me.MatchingEngineStatus)
                MyBase.ETIWriteUInt8(oWriter, Me.TradeManagerStatus)
                MyBase.ETIWriteUInt8(oWriter, Me.ApplSeqStatus)
                ' Version 1 ends with 3 reserved pad units.
                MyBase.ETIWritePad(oWriter, 3)

            ' The three trade dates are placed before PartitionID, and the pad grows from 3 to 7.
            Case 2, 25, 30
                MyBase.WriteNRBCHeader(oWriter)
                MyBase.ETIWriteLocalMktDate(oWriter, Me.MatchingEngineTradeDate)
                MyBase.ETIWriteLocalMktDate(oWriter, Me.TradeManagerTradeDate)
                MyBase.ETIWriteLocalMktDate(oWriter, Me.ApplSeqTradeDate)
                MyBase.ETIWriteUInt16(oWriter, Me.PartitionID)
                MyBase.ETIWriteUInt8(oWriter, Me.MatchingEngineStatus)
                MyBase.ETIWriteUInt8(oWriter, Me.TradeManagerStatus)
                MyBase.ETIWriteUInt8(oWriter, Me.ApplSeqStatus)
                MyBase.ETIWritePad(oWriter, 7)

            ' Compared with version 30, two more dates and two more statuses are added: dates go
            ' from 3 to 5, statuses from 3 to 5, and the pad drops from 7 to 5.
            Case 40, 50, 60, 61, 70, 71, 80, 81, 90, 91,
                 100, 101, 110, 111, 120, 121, 130, 131, 140
                MyBase.WriteNRBCHeader(oWriter)
                MyBase.ETIWriteLocalMktDate(oWriter, Me.MatchingEngineTradeDate)
                MyBase.ETIWriteLocalMktDate(oWriter, Me.TradeManagerTradeDate)
                MyBase.ETIWriteLocalMktDate(oWriter, Me.ApplSeqTradeDate)
                ' The TradeEntryService dates follow the three older dates and precede
                ' PartitionID.
                MyBase.ETIWriteLocalMktDate(oWriter, Me.TradeEntryServiceTradeDate)
                MyBase.ETIWriteLocalMktDate(oWriter, Me.TradeEntryServiceRtmTradeDate)
                MyBase.ETIWriteUInt16(oWriter, Me.PartitionID)
                MyBase.ETIWriteUInt8(oWriter, Me.MatchingEngineStatus)
                MyBase.ETIWriteUInt8(oWriter, Me.TradeManagerStatus)
                MyBase.ETIWriteUInt8(oWriter, Me.ApplSeqStatus)
                ' The two extra statuses are appended after the three older ones.
                MyBase.ETIWriteUInt8(oWriter, Me.TradeEntryServiceStatus)
                MyBase.ETIWriteUInt8(oWriter, Me.TradeEntryServiceRtmStatus)
                MyBase.ETIWritePad(oWriter, 5)

        End Select
        ' Returns the NRBC header plus the body for whichever layout was chosen.
        Return oStream.ToArray()
    End Function

    ''' <summary>
    ''' Each branch must read exactly what the matching build branch wrote. Fields absent from a
    ''' version's layout are not assigned, so they keep their earlier values.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oStream As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

        Select Case MyBase.MessageVersion
            Case 1
                MyBase.ReadNRBCHeader(oReader)
                ' In version 1, PartitionID follows the header directly because there are no trade
                ' dates.
                Me.PartitionID = MyBase.ETIReadUInt16(oReader)
                Me.MatchingEngineStatus = MyBase.ETIReadUInt8(oReader)
                Me.TradeManagerStatus = MyBase.ETIReadUInt8(oReader)
                Me.ApplSeqStatus = MyBase.ETIReadUInt8(oReader)
                MyBase.ETIReadPad(oReader, 3)

            Case 2, 25, 30
                ' The dates must be read before PartitionID to match the layout used by versions 2
                ' to 30.
                MyBase.ReadNRBCHeader(oReader)
                Me.MatchingEngineTradeDate = MyBase.ETIReadLocalMktDate(oReader)
                Me.TradeManagerTradeDate = MyBase.ETIReadLocalMktDate(oReader)
                Me.ApplSeqTradeDate = MyBase.ETIReadLocalMktDate(oReader)
                Me.PartitionID = MyBase.ETIReadUInt16(oReader)
                Me.MatchingEngineStatus = MyBase.ETIReadUInt8(oReader)
                Me.TradeManagerStatus = MyBase.ETIReadUInt8(oReader)
                Me.ApplSeqStatus = MyBase.ETIReadUInt8(oReader)
                MyBase.ETIReadPad(oReader, 7)

            ' The newest layout, used by version 40 and later, with five dates and five statuses.
            Case 40, 50, 60, 61, 70, 71, 80, 81, 90, 91,
                 100, 101, 110, 111, 120, 121, 130, 131, 140
                MyBase.ReadNRBCHeader(oReader)
                Me.MatchingEngineTradeDate = MyBase.ETIReadLocalMktDate(oReader)
                Me.TradeManagerTradeDate = MyBase.ETIReadLocalMktDate(oReader)
                Me.ApplSeqTradeDate = MyBase.ETIReadLocalMktDate(oReader)
                Me.TradeEntryServiceTradeDate = MyBase.ETIReadLocalMktDate(oReader)
                Me.TradeEntryServiceRtmTradeDate = MyBase.ETIReadLocalMktDate(oReader)
                Me.PartitionID = MyBase.ETIReadUInt16(oReader)
                Me.MatchingEngineStatus = MyBase.ETIReadUInt8(oReader)
                Me.TradeManagerStatus = MyBase.ETIReadUInt8(oReader)
                Me.ApplSeqStatus = MyBase.ETIReadUInt8(oReader)
                Me.TradeEntryServiceStatus = MyBase.ETIReadUInt8(oReader)
                Me.TradeEntryServiceRtmStatus = MyBase.ETIReadUInt8(oReader)
                ' Five pad units end this layout, mirroring the build side.
                MyBase.ETIReadPad(oReader, 5)

        End Select
    End Sub

    ''' <summary>
    ''' Every field, PartitionID included, is emitted for every version. A field that the version's
    ''' layout does not carry shows whatever value it held, which is Nothing after InitMessageData.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New System.Xml.XmlDocument
        Dim oXMLRoot As System.Xml.XmlNode = oXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, MyBase.MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLRoot)
        MyBase.TraceNRBCHeader(oXMLRoot)
        XMLUtil.SaveAttribute(oXMLRoot, "MatchingEngineTradeDate", Me.MatchingEngineTradeDate)
        XMLUtil.SaveAttribute(oXMLRoot, "TradeManagerTradeDate", Me.TradeManagerTradeDate)
        XMLUtil.SaveAttribute(oXMLRoot, "ApplSeqTradeDate", Me.ApplSeqTradeDate)
        XMLUtil.SaveAttribute(oXMLRoot, "TradeEntryServiceTradeDate", Me.TradeEntryServiceTradeDate)
        XMLUtil.SaveAttribute(oXMLRoot, "TradeEntryServiceRtmTradeDate", Me.TradeEntryServiceRtmTradeDate)
        XMLUtil.SaveAttribute(oXMLRoot, "PartitionID", Me.PartitionID)
        XMLUtil.SaveAttribute(oXMLRoot, "MatchingEngineStatus", Me.MatchingEngineStatus)
        XMLUtil.SaveAttribute(oXMLRoot, "TradeManagerStatus", Me.TradeManagerStatus)
        XMLUtil.SaveAttribute(oXMLRoot, "ApplSeqStatus", Me.ApplSeqStatus)
        XMLUtil.SaveAttribute(oXMLRoot, "TradeEntryServiceStatus", Me.TradeEntryServiceStatus)
        XMLUtil.SaveAttribute(oXMLRoot, "TradeEntryServiceRtmStatus", Me.TradeEntryServiceRtmStatus)
        Return oXMLRoot.OuterXml
    End Function
End Class
#End Region


#Region "SessionLogon"
''' <summary>
''' Opting out of CLS compliance is required by the unsigned public fields.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETISessionLogon
    Inherits MsgEurexETIBase
    ''' <summary>
    ''' Heartbeat interval as a UInteger, written with the UInt32 helper.
    ''' </summary>
    Public HeartBtInt As System.Nullable(Of UInteger)
    Public PartyIDSessionID As System.Nullable(Of UInteger)
    ''' <summary>
    ''' Text fields use the terminable string helpers with a fixed width: 30 for most fields and 32
    ''' for Password.
    ''' </summary>
    Public DefaultCstmApplVerID As String
    ''' <summary>
    ''' Plain text in memory and on the wire; only the XML trace masks it.
    ''' </summary>
    Public Password As String
    Public ApplUsageOrders As System.Nullable(Of Char)
    Public ApplUsageQuotes As System.Nullable(Of Char)
    ''' <summary>
    ''' This is one of three single-character flags written back to back between the password and
    ''' the engine strings.
    ''' </summary>
    Public OrderRoutingIndicator As System.Nullable(Of Char)
    Public FIXEngineName As String
    Public FIXEngineVersion As String
    Public FIXEngineVendor As String
    Public ApplicationSystemName As String
    Public ApplicationSystemVersion As String
    Public ApplicationSystemVendor As String

    Public Sub New()
        MyBase.New(MessageType.EurexETISessionLogon, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETISessionLogon, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' The base is reset first, then all thirteen logon fields are set to Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        Me.HeartBtInt = Nothing
        Me.PartyIDSessionID = Nothing
        Me.DefaultCstmApplVerID = Nothing
        Me.Password = Nothing
        Me.ApplUsageOrders = Nothing
        Me.ApplUsageQuotes = Nothing
        Me.OrderRoutingIndicator = Nothing
        Me.FIXEngineName = Nothing
        Me.FIXEngineVersion = Nothing
        Me.FIXEngineVendor = Nothing
        Me.ApplicationSystemName = Nothing
        Me.ApplicationSystemVersion = Nothing
        Me.ApplicationSystemVendor = Nothing
    End Sub

    ''' <summary>
    ''' This message goes out with a request header, unlike the response, RBC and NRBC headers of
    ''' the other classes. Version 1 and all listed later versions share one layout. An unlisted
    ''' version returns an empty array.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oStream As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)
        Select Case MyBase.MessageVersion
            Case 1
                ' The request header precedes the heartbeat interval; the parser reads it with
                ' ReadRequestHeader.
                MyBase.WriteRequestHeader(oWriter)
                MyBase.ETIWriteUInt32(oWriter, Me.HeartBtInt)
                MyBase.ETIWriteUInt32(oWriter, Me.PartyIDSessionID)
                ' Width 30 must match ETIReadTerminableString in the parser.
                MyBase.ETIWriteTerminableString(oWriter, Me.DefaultCstmApplVerID, 30)
                ' Password uses width 32, not 30; changing one side alone misaligns every field
                ' after it.
                MyBase.ETIWriteTerminableString(oWriter, Me.Password, 32)
                ' The three character flags sit between the password and the engine identification
                ' strings.
                MyBase.ETIWriteChar(oWriter, Me.ApplUsageOrders)
                MyBase.ETIWriteChar(oWriter, Me.ApplUsageQuotes)
                MyBase.ETIWriteChar(oWriter, Me.OrderRoutingIndicator)
                MyBase.ETIWriteTerminableString(oWriter, Me.FIXEngineName, 30)
                MyBase.ETIWriteTerminableString(oWriter, Me.FIXEngineVersion, 30)
                MyBase.ETIWriteTerminableString(oWriter, Me.FIXEngineVendor, 30)
                MyBase.ETIWriteTerminableString(oWriter, Me.ApplicationSystemName, 30)
                MyBase.ETIWriteTerminableString(oWriter, Me.ApplicationSystemVersion, 30)
                ' The last text field before 3 reserved pad units.
                MyBase.ETIWriteTerminableString(oWriter, Me.ApplicationSystemVendor, 30)
                'Reserved
                MyBase.ETIWritePad(oWriter, 3)

            ' Layout identical to version 1; new versions must be listed here and in
            ' ParseMessageBytes.
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71,
                 80, 81, 90, 91, 100, 101, 110, 111,
                 120, 121, 130, 131, 140
                MyBase.WriteRequestHeader(oWriter)
                MyBase.ETIWriteUInt32(oWriter, Me.HeartBtInt)
                MyBase.ETIWriteUInt32(oWriter, Me.PartyIDSessionID)
                MyBase.ETIWriteTerminableString(oWriter, Me.DefaultCstmApplVerID, 30)
                MyBase.ETIWriteTerminableString(oWriter, Me.Password, 32)
                MyBase.ETIWriteChar(oWriter, Me.ApplUsageOrders)
                MyBase.ETIWriteChar(oWriter, Me.ApplUsageQuotes)
                MyBase.ETIWriteChar(oWriter, Me.OrderRoutingIndicator)
                MyBase.ETIWriteTerminableString(oWriter, Me.FIXEngineName, 30)
                MyBase.ETIWriteTerminableString(oWriter, Me.FIXEngineVersion, 30)
                MyBase.ETIWriteTerminableString(oWriter, Me.FIXEngineVendor, 30)
                MyBase.ETIWriteTerminableString(oWriter, Me.ApplicationSystemName, 30)
                MyBase.ETIWriteTerminableString(oWriter, Me.ApplicationSystemVersion, 30)
                MyBase.ETIWriteTerminableString(oWriter, Me.ApplicationSystemVendor, 30)
                'Reserved
                MyBase.ETIWritePad(oWriter, 3)

        End Select
        ' Returns the request header plus the logon body.
        Return oStream.ToArray()

    End Function

    ''' <summary>
    ''' Reads in the same order and with the same widths as BuildMessageBytes. An unlisted version
    ''' leaves every field unchanged.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oStream As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

        Select Case MyBase.MessageVersion
            Case 1
                ' The request header is consumed before the heartbeat interval.
                MyBase.ReadRequestHeader(oReader)
                Me.HeartBtInt = MyBase.ETIReadUInt32(oReader)
                Me.PartyIDSessionID = MyBase.ETIReadUInt32(oReader)
                Me.DefaultCstmApplVerID = MyBase.ETIReadTerminableString(oReader, 30)
                ' Reads the 32-wide password block, matching the builder.
                Me.Password = MyBase.ETIReadTerminableString(oReader, 32)
                Me.ApplUsageOrders = MyBase.ETIReadChar(oReader)
                Me.ApplUsageQuotes = MyBase.ETIReadChar(oReader)
                Me.OrderRoutingIndicator = MyBase.ETIReadChar(oReader)
                Me.FIXEngineName = MyBase.ETIReadTerminableString(oReader, 30)
                Me.FIXEngineVersion = MyBase.ETIReadTerminableString(oReader, 30)
                Me.FIXEngineVendor = MyBase.ETIReadTerminableString(oReader, 30)
                Me.ApplicationSystemName = MyBase.ETIReadTerminableString(oReader, 30)
                Me.ApplicationSystemVersion = MyBase.ETIReadTerminableString(oReader, 30)
                Me.ApplicationSystemVendor = MyBase.ETIReadTerminableString(oReader, 30)
                'Reserved
                MyBase.ETIReadPad(oReader, 3)


            ' Same reading sequence as the version 1 branch.
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71,
                 80, 81, 90, 91, 100, 101, 110, 111,
                 120, 121, 130, 131, 140
                MyBase.ReadRequestHeader(oReader)
                Me.HeartBtInt = MyBase.ETIReadUInt32(oReader)
                Me.PartyIDSessionID = MyBase.ETIReadUInt32(oReader)
                Me.DefaultCstmApplVerID = MyBase.ETIReadTerminableString(oReader, 30)
                Me.Password = MyBase.ETIReadTerminableString(oReader, 32)
                Me.ApplUsageOrders = MyBase.ETIReadChar(oReader)
                Me.ApplUsageQuotes = MyBase.ETIReadChar(oReader)
                Me.OrderRoutingIndicator = MyBase.ETIReadChar(oReader)
                Me.FIXEngineName = MyBase.ETIReadTerminableString(oReader, 30)
                Me.FIXEngineVersion = MyBase.ETIReadTerminableString(oReader, 30)
                Me.FIXEngineVendor = MyBase.ETIReadTerminableString(oReader, 30)
                Me.ApplicationSystemName = MyBase.ETIReadTerminableString(oReader, 30)
                Me.ApplicationSystemVersion = MyBase.ETIReadTerminableString(oReader, 30)
                ' Last text field; the 3 reserved pad units follow.
                Me.ApplicationSystemVendor = MyBase.ETIReadTerminableString(oReader, 30)
                'Reserved
                MyBase.ETIReadPad(oReader, 3)

        End Select
    End Sub

    ''' <summary>
    ''' Attributes follow the wire order after the request header trace.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New System.Xml.XmlDocument
        Dim oXMLRoot As System.Xml.XmlNode = oXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, MyBase.MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLRoot)

        MyBase.TraceRequestHeader(oXMLRoot)
        XMLUtil.SaveAttribute(oXMLRoot, "HeartBtInt", Me.HeartBtInt)
        XMLUtil.SaveAttribute(oXMLRoot, "PartyIDSessionID", Me.PartyIDSessionID)
        XMLUtil.SaveAttribute(oXMLRoot, "DefaultCstmApplVerID", Me.DefaultCstmApplVerID)
        ' A null or empty password passes through unchanged. Any other value is replaced by eight
        ' asterisks whatever its length, so "abc" and a 32-character password trace identically.
        XMLUtil.SaveAttribute(oXMLRoot, "Password", If(String.IsNullOrEmpty(Me.Password), Me.Password, "********"))
        XMLUtil.SaveAttribute(oXMLRoot, "ApplUsageOrders", Me.ApplUsageOrders)
        XMLUtil.SaveAttribute(oXMLRoot, "ApplUsageQuotes", Me.ApplUsageQuotes)
        XMLUtil.SaveAttribute(oXMLRoot, "OrderRoutingIndicator", Me.OrderRoutingIndicator)
        XMLUtil.SaveAttribute(oXMLRoot, "FIXEngineName", Me.FIXEngineName)
        XMLUtil.SaveAttribute(oXMLRoot, "FIXEngineVersion", Me.FIXEngineVersion)
        XMLUtil.SaveAttribute(oXMLRoot, "FIXEngineVendor", Me.FIXEngineVendor)
        XMLUtil.SaveAttribute(oXMLRoot, "ApplicationSystemName", Me.ApplicationSystemName)
        XMLUtil.SaveAttribute(oXMLRoot, "ApplicationSystemVersion", Me.ApplicationSystemVersion)
        XMLUtil.SaveAttribute(oXMLRoot, "ApplicationSystemVendor", Me.ApplicationSystemVendor)

        Return oXMLRoot.OuterXml
    End Function

    ''' <summary>
    ''' The logon message opts into sequence numbering, like the two retransmit responses.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return True
        End Get
    End Property
End Class
#End Region
