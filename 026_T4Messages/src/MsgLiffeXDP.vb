' Models Liffe XDP messages as classes that can be built for sending, parsed from received data,
' and rendered as XML. The retransmission response uses a fixed-width binary layout. Its body is
' written after a 16-byte reserved region that WriteHeader fills afterwards, and parsing reads the
' same fields in the same order after ParseHeader. The real-time classes instead emit numbered
' tag/value pairs after BaseBuildMessage and receive them one at a time through ParseTag, where
' each repeated group is rebuilt from its group-start tag. InitMessageData gives every field an
' empty default, and the list-building ParseTag cases depend on the lists it creates.
Imports System.Text
Imports System.Xml
Imports T4.SourceTypes
Imports System.IO


#Region " LiffeXDPBase "

''' <summary>
''' A retransmission response message originates from the secondary
''' user request channel.
''' </summary>
''' <remarks></remarks>
Public Class MsgLiffeXDPRetransmissionResponse
    Inherits MsgLiffeXDPMessageBase

    ''' <summary>
    ''' Fields of the binary body in wire order: SourceSeqNum, a 20-character SourceID, a
    ''' 1-character Status, the RejectReason byte and a 2-character Filler. BuildMessageBytes and
    ''' ParseMessageBytes must both keep this order.
    ''' </summary>
    Public SourceSeqNum As Integer
    Public SourceID As String
    Public Status As String
    Public RejectReason As Byte
    Public Filler As String


    ' New Message
    Public Sub New()
        ' Used when composing a message to send; the parsing constructor below passes the version
        ' and received bytes to the base instead.
        MyBase.New(MessageType.LiffeXDPRetransmissionResponse, MessageCategory.Misc)
    End Sub

    ' Parse Message
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.LiffeXDPRetransmissionResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        ' Header defaults for a newly built response, which carries exactly one entry.
        PacketType = 21
        NumberMsgEntries = 1
        SourceID = ""
        Status = ""
        RejectReason = 0
        Filler = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim alData As New IO.MemoryStream()
        Dim binWriter As New IO.BinaryWriter(alData)
        ' Leaves the first 16 bytes for the header so the body starts at offset 16; WriteHeader is
        ' called only after the whole body is in the stream.
        binWriter.Seek(16, IO.SeekOrigin.Begin)

        EncodeIntegerValue(SourceSeqNum, binWriter)
        ' Strings are written to fixed widths of 20, 1 and 2 so every field lands at a fixed
        ' offset; ParseMessageBytes reads back the same widths.
        EncodeStringValue(SourceID, 20, binWriter)
        EncodeStringValue(Status, 1, binWriter)
        EncodeByteValue(RejectReason, binWriter)
        EncodeStringValue(Filler, 2, binWriter)

        ' Write Message Length in WriteHeader() method
        WriteHeader(binWriter)

        ' ToArray returns the whole stream from offset 0, including the header region written
        ' last, regardless of where the writer was left positioned.
        Return alData.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())

        ' Reads the received buffer from offset 0; ParseHeader has to consume exactly the header
        ' so the reader sits on the body's first field.
        Dim alData As New IO.MemoryStream(pbData, 0, pbData.Length)
        Dim binReader As New IO.BinaryReader(alData)

        ParseHeader(binReader)

        ' Decoded in the same order and widths that BuildMessageBytes writes, so a change on one
        ' side must be mirrored on the other.
        SourceSeqNum = DecodeIntegerValue(binReader)
        SourceID = DecodeStringValue(binReader, 20)
        Status = DecodeStringValue(binReader, 1)
        RejectReason = DecodeByteValue(binReader)
        Filler = DecodeStringValue(binReader, 2)

        ' Closing the reader also closes the MemoryStream over pbData.
        binReader.Close()

    End Sub

    ''' <summary>
    ''' Emits one element named after the message type, with the header values first and the body
    ''' fields as attributes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oMessage As New XmlDocument()
        Dim oNode As XmlNode = oMessage.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oMessage.AppendChild(oNode)

        HeaderToXML(oNode)

        XMLUtil.SaveAttribute(oNode, "SourceSeqNum", SourceSeqNum)
        XMLUtil.SaveAttribute(oNode, "SourceID", SourceID)
        XMLUtil.SaveAttribute(oNode, "Status", Status)
        XMLUtil.SaveAttribute(oNode, "RejectReason", RejectReason)
        XMLUtil.SaveAttribute(oNode, "Filler", Filler, False)

        Return oNode.OuterXml

    End Function


End Class

#End Region

#Region " LiffeXDPBase "

''' <summary>
''' An exchange message is made up of multiple free text strings which represent
''' a message contained within a Information Block such as a circular for example, and
''' is sent to all subscribers.
''' </summary>
''' <remarks></remarks>
Public Class MsgLiffeXDPExchangeMessage
    Inherits MsgLiffeXDPRealTimeBase

    Public SourceTime As String
    Public InfoBlockType As String
    Public InfoBlock As String
    ''' <summary>
    ''' One entry per repeated group of tags 5 to 8, kept in received order.
    ''' </summary>
    Public ExchangeMessages As List(Of ExchangeMessage)

    ''' <summary>
    ''' Holds one repeated group; its fields have no initialiser, so each stays Nothing until its
    ''' tag arrives.
    ''' </summary>
    Public Class ExchangeMessage
        Public ExchangeMsgType As String
        Public Importance As String
        Public TextFormat As String
        Public Text As String
    End Class

    Public Sub New()
        MyBase.New(MessageType.LiffeXDPExchangeMessage, MessageCategory.Depth)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.LiffeXDPExchangeMessage, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()

        MyBase.InitMessageData()
        SourceTime = ""
        InfoBlockType = ""
        InfoBlock = ""
        ' ParseTag appends to this list, so it has to exist before the first tag is parsed.
        ExchangeMessages = New List(Of ExchangeMessage)

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim strbMessage As New StringBuilder
        strbMessage.Append(BaseBuildMessage())

        AddTag(strbMessage, "1", SourceTime, False)
        AddTag(strbMessage, "2", InfoBlockType, False)
        AddTag(strbMessage, "3", InfoBlock, False)
        ' The count goes out as tag 4 ahead of the groups. For example, two entries give 4=2
        ' followed by 5,6,7,8,5,6,7,8. The parser ignores tag 4 and counts groups by tag 5
        ' instead.
        AddTag(strbMessage, "4", ExchangeMessages.Count, False)

        For Each Message As ExchangeMessage In ExchangeMessages
            AddTag(strbMessage, "5", Message.ExchangeMsgType, False)
            AddTag(strbMessage, "6", Message.Importance, False)
            AddTag(strbMessage, "7", Message.TextFormat, False)
            AddTag(strbMessage, "8", Message.Text, False)
        Next

        ' ASCII encoding turns any character outside the ASCII range, for example in Text, into
        ' '?'.
        Return System.Text.Encoding.ASCII.GetBytes(strbMessage.ToString)

    End Function

    Protected Overrides Sub ParseTag(ByVal piTag As Int32, ByVal psValue As String)

        Select Case piTag
            Case 1
                SourceTime = psValue
            Case 2
                InfoBlockType = psValue
            Case 3
                InfoBlock = psValue
            ' Tag 5 opens a new group. For example, the sequence 5,6,7,8,5,6 creates entry 0 and
            ' fills it, then creates entry 1, whose TextFormat and Text stay Nothing. Tags 6 to 8
            ' always write to the newest entry, so one arriving before any tag 5 indexes -1 and
            ' throws.
            Case 5
                ExchangeMessages.Add(New ExchangeMessage)
                ExchangeMessages(ExchangeMessages.Count - 1).ExchangeMsgType = psValue
            Case 6
                ExchangeMessages(ExchangeMessages.Count - 1).Importance = psValue
            Case 7
                ExchangeMessages(ExchangeMessages.Count - 1).TextFormat = psValue
            Case 8
                ExchangeMessages(ExchangeMessages.Count - 1).Text = psValue

            ' Tag 4 is the group count and is skipped, because the list length comes from the tag
            ' 5 occurrences.
            Case 4
            Case Else
                ' Unknown tags are only traced, never rejected, and only when they carry a value;
                ' an unknown tag with an empty value passes silently.
                If Not String.IsNullOrEmpty(psValue) Then
                    Trace.WriteLine(String.Format("MsgLiffeXDPExchangeMessage.ParseTag(), Tag={0}, Value={1} not expected for this message.", piTag, psValue), "Error")
                End If
        End Select

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument
        Dim xmlNode As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        xmlDoc.AppendChild(xmlNode)

        ' Base attributes come first, then the block fields, then one ExchangeMessage child per
        ' entry; the count is implied by the number of children.
        SaveBaseAttributes(xmlNode)

        XMLUtil.SaveAttribute(xmlNode, "SourceTime", SourceTime, False)
        XMLUtil.SaveAttribute(xmlNode, "InfoBlockType", InfoBlockType, False)
        XMLUtil.SaveAttribute(xmlNode, "InfoBlock", InfoBlock, False)

        For Each Message As ExchangeMessage In ExchangeMessages
            Dim elmlMessage As XmlNode = xmlDoc.CreateNode(System.Xml.XmlNodeType.Element, "ExchangeMessage", "")
            xmlNode.AppendChild(elmlMessage)
            XMLUtil.SaveAttribute(elmlMessage, "ExchangeMsgType", Message.ExchangeMsgType)
            XMLUtil.SaveAttribute(elmlMessage, "Importance", Message.Importance)
            XMLUtil.SaveAttribute(elmlMessage, "TextFormat", Message.TextFormat)
            XMLUtil.SaveAttribute(elmlMessage, "Text", Message.Text)
        Next

        Return xmlNode.OuterXml

    End Function

End Class


''' <summary>
''' The market status message indicates the occurrence of a change to the
''' status of a product.
''' </summary>
''' <remarks></remarks>
Public Class MsgLiffeXDPMarketStatus
    Inherits MsgLiffeXDPRealTimeBase

    Public SourceTime As String
    Public SymbolIndex As String
    Public SecurityIDSource As String
    Public SecurityID As String
    ''' <summary>
    ''' Holds each tag 6 value in arrival order; when sending, tag 5 carries only the count.
    ''' </summary>
    Public MarketModeUpdates As List(Of String)

    Public Sub New()
        MyBase.New(MessageType.LiffeXDPMarketStatus, MessageCategory.Depth)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.LiffeXDPMarketStatus, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()

        MyBase.InitMessageData()
        SourceTime = ""
        SymbolIndex = ""
        SecurityIDSource = ""
        SecurityID = ""
        MarketModeUpdates = New List(Of String)

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim strbMessage As New StringBuilder
        strbMessage.Append(BaseBuildMessage())

        AddTag(strbMessage, "1", SourceTime, False)
        AddTag(strbMessage, "2", SymbolIndex, False)
        AddTag(strbMessage, "3", SecurityIDSource, False)
        AddTag(strbMessage, "4", SecurityID, False)

        ' Parsing skips this count and rebuilds the list from tag 6 values, so a received count
        ' that differs from the number of entries goes unnoticed.
        AddTag(strbMessage, "5", MarketModeUpdates.Count, False) ' marketModeCount

        For Each MarketModeUpdate As String In MarketModeUpdates
            AddTag(strbMessage, "6", MarketModeUpdate, False)
        Next

        Return System.Text.Encoding.ASCII.GetBytes(strbMessage.ToString)

    End Function

    Protected Overrides Sub ParseTag(ByVal piTag As Int32, ByVal psValue As String)

        Select Case piTag
            Case 1
                SourceTime = psValue
            Case 2
                SymbolIndex = psValue
            Case 3
                SecurityIDSource = psValue
            Case 4
                SecurityID = psValue
            Case 6
                ' Each tag 6 appends rather than replaces, so duplicates are kept; two 6=X values
                ' give two entries.
                MarketModeUpdates.Add(psValue)
            Case 5
            Case Else
                If Not String.IsNullOrEmpty(psValue) Then
                    Trace.WriteLine(String.Format("MsgLiffeXDPMarketStatus.ParseTag(), Tag={0}, Value={1} not expected for this message.", piTag, psValue), "Error")
                End If
        End Select

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim xmlDoc As New XmlDocument
        Dim xmlNode As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        xmlDoc.AppendChild(xmlNode)

        SaveBaseAttributes(xmlNode)

        XMLUtil.SaveAttribute(xmlNode, "SourceTime", SourceTime, False)
        XMLUtil.SaveAttribute(xmlNode, "SymbolIndex", SymbolIndex, False)
        XMLUtil.SaveAttribute(xmlNode, "SecurityIDSource", SecurityIDSource, False)
        XMLUtil.SaveAttribute(xmlNode, "SecurityID", SecurityID, False)

        ' Adds one MarketModeUpdate child per list item, holding its value as a MarketMode
        ' attribute.
        For Each MarketModeUpdate As String In MarketModeUpdates
            Dim elmlUpdate As XmlNode = xmlDoc.CreateNode(System.Xml.XmlNodeType.Element, "MarketModeUpdate", "")
            xmlNode.AppendChild(elmlUpdate)
            XMLUtil.SaveAttribute(elmlUpdate, "MarketMode", MarketModeUpdate)
        Next

        Return xmlNode.OuterXml

    End Function

End Class

''' <summary>
''' The MarketUpdate message contains updated level 2 market data for a product i.e. bid/offer updates or trade updates.
''' </summary>
''' <remarks></remarks>
Public Class MsgLiffeXDPMarketUpdate
    Inherits MsgLiffeXDPRealTimeBase

    Public SymbolIndex As String
    Public SecurityIDSource As String
    Public SecurityID As String
    Public SourceTime As String
    Public SeriesSequenceNumber As String
    Public SnapshotFlag As String
    ''' <summary>
    ''' Groups of tags 8 to 11, with one Update per tag 8 in arrival order.
    ''' </summary>
    Public Updates As List(Of Update)

    Public Class Update
        Public UpdateType As String
        Public StrategyCode As String
        Public Price As String
        Public Volume As String
    End Class

    Public Sub New()
        MyBase.New(MessageType.LiffeXDPMarketUpdate, MessageCategory.Depth)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.LiffeXDPMarketUpdate, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()

        MyBase.InitMessageData()

        SymbolIndex = ""
        SecurityIDSource = ""
        SecurityID = ""
        SourceTime = ""
        SeriesSequenceNumber = ""
        SnapshotFlag = ""
        Updates = New List(Of Update)

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim strbMessage As New StringBuilder
        strbMessage.Append(BaseBuildMessage())

        AddTag(strbMessage, "1", SymbolIndex, False)
        AddTag(strbMessage, "2", SecurityIDSource, False)
        AddTag(strbMessage, "3", SecurityID, False)
        AddTag(strbMessage, "4", SourceTime, False)
        AddTag(strbMessage, "5", SeriesSequenceNumber, False)
        AddTag(strbMessage, "6", SnapshotFlag, False)
        ' For example, two updates give 7=2 followed by tags 8, 9, 10 and 11 twice.
        AddTag(strbMessage, "7", Updates.Count, False) ' NumUpdates

        For Each Update As Update In Updates
            AddTag(strbMessage, "8", Update.UpdateType, False)
            AddTag(strbMessage, "9", Update.StrategyCode, False)
            AddTag(strbMessage, "10", Update.Price, False)
            AddTag(strbMessage, "11", Update.Volume, False)
        Next

        Return System.Text.Encoding.ASCII.GetBytes(strbMessage.ToString)

    End Function

    Protected Overrides Sub ParseTag(ByVal piTag As Int32, ByVal psValue As String)

        Select Case piTag
            Case 1
                SymbolIndex = psValue
            Case 2
                SecurityIDSource = psValue
            Case 3
                SecurityID = psValue
            Case 4
                SourceTime = psValue
            Case 5
                SeriesSequenceNumber = psValue
            Case 6
                SnapshotFlag = psValue
            Case 8
                ' Tag 8 starts a new Update. Tags 9 to 11 fill the latest one, so they must come
                ' after at least one tag 8 or the index -1 throws.
                Updates.Add(New Update)
                Updates(Updates.Count - 1).UpdateType = psValue
            Case 9
                Updates(Updates.Count - 1).StrategyCode = psValue
            Case 10
                Updates(Updates.Count - 1).Price = psValue
            Case 11
                Updates(Updates.Count - 1).Volume = psValue
            ' NumUpdates is skipped on parse; after parsing, Updates.Count equals the number of
            ' tag 8 values received.
            Case 7
            Case Else
                If Not String.IsNullOrEmpty(psValue) Then
                    Trace.WriteLine(String.Format("MsgLiffeXDPMarketUpdate.ParseTag(), Tag={0}, Value={1} not expected for this message.", piTag, psValue), "Error")
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Price and Volume go into the XML as the text received; nothing here converts or validates
    ''' them.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument
        Dim xmlNode As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        xmlDoc.AppendChild(xmlNode)

        SaveBaseAttributes(xmlNode)

        XMLUtil.SaveAttribute(xmlNode, "SymbolIndex", SymbolIndex, False)
        XMLUtil.SaveAttribute(xmlNode, "SecurityIDSource", SecurityIDSource, False)
        XMLUtil.SaveAttribute(xmlNode, "SecurityID", SecurityID, False)
        XMLUtil.SaveAttribute(xmlNode, "SourceTime", SourceTime, False)
        XMLUtil.SaveAttribute(xmlNode, "SeriesSequenceNumber", SeriesSequenceNumber, False)
        XMLUtil.SaveAttribute(xmlNode, "SnapshotFlag", SnapshotFlag, False)

        For Each Update As Update In Updates
            Dim elmlUpdate As XmlNode = xmlDoc.CreateNode(System.Xml.XmlNodeType.Element, "Update", "")
            xmlNode.AppendChild(elmlUpdate)
            XMLUtil.SaveAttribute(elmlUpdate, "UpdateType", Update.UpdateType)
            XMLUtil.SaveAttribute(elmlUpdate, "StrategyCode", Update.StrategyCode)
            XMLUtil.SaveAttribute(elmlUpdate, "Price", Update.Price)
            XMLUtil.SaveAttribute(elmlUpdate, "Volume", Update.Volume)
        Next

        Return xmlNode.OuterXml

    End Function

End Class

''' <summary>
''' An open interest message contains the open interest value for a particular instrument code.
''' </summary>
''' <remarks></remarks>
Public Class MsgLiffeXDPOpenInterest
    Inherits MsgLiffeXDPRealTimeBase

    Public SourceTime As String
    Public InfoBlockType As String
    Public InfoBlock As String
    ''' <summary>
    ''' One entry per instrument, grouped by tags 5 to 9, with SymbolIndex at tag 5 opening each
    ''' group.
    ''' </summary>
    Public Updates As List(Of Update)

    Public Class Update
        Public SymbolIndex As String
        Public SecurityIDSource As String
        Public SecurityID As String
        Public OpenInterest As String
        Public OpenInterestDate As String
    End Class

    Public Sub New()
        MyBase.New(MessageType.LiffeXDPOpenInterest, MessageCategory.Depth)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.LiffeXDPOpenInterest, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()

        MyBase.InitMessageData()
        SourceTime = ""
        InfoBlockType = ""
        InfoBlock = ""
        Updates = New List(Of Update)

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim strbMessage As New StringBuilder
        strbMessage.Append(BaseBuildMessage())

        AddTag(strbMessage, "1", SourceTime, False)
        AddTag(strbMessage, "2", InfoBlockType, False)
        AddTag(strbMessage, "3", InfoBlock, False)
        ' The tag 4 count precedes the groups; the parser recomputes it from tag 5 occurrences.
        AddTag(strbMessage, "4", Updates.Count, False) ' NumUpdates

        For Each Update As Update In Updates
            AddTag(strbMessage, "5", Update.SymbolIndex, False)
            AddTag(strbMessage, "6", Update.SecurityIDSource, False)
            AddTag(strbMessage, "7", Update.SecurityID, False)
            AddTag(strbMessage, "8", Update.OpenInterest, False)
            AddTag(strbMessage, "9", Update.OpenInterestDate, False)
        Next

        Return System.Text.Encoding.ASCII.GetBytes(strbMessage.ToString)

    End Function

    Protected Overrides Sub ParseTag(ByVal piTag As Int32, ByVal psValue As String)

        Select Case piTag
            Case 1
                SourceTime = psValue
            Case 2
                InfoBlockType = psValue
            Case 3
                InfoBlock = psValue
            Case 5
                ' Each tag 5 appends an Update, so tags 5 to 9 sent twice yield two entries. Tags
                ' 6 to 9 arriving before any tag 5 throw on index -1.
                Updates.Add(New Update)
                Updates(Updates.Count - 1).SymbolIndex = psValue
            Case 6
                Updates(Updates.Count - 1).SecurityIDSource = psValue
            Case 7
                Updates(Updates.Count - 1).SecurityID = psValue
            Case 8
                Updates(Updates.Count - 1).OpenInterest = psValue
            Case 9
                Updates(Updates.Count - 1).OpenInterestDate = psValue
            ' Tag 4 is the count tag and is skipped for the same reason as in the other grouped
            ' messages.
            Case 4
            Case Else
                If Not String.IsNullOrEmpty(psValue) Then
                    Trace.WriteLine(String.Format("MsgLiffeXDPOpenInterest.ParseTag(), Tag={0}, Value={1} not expected for this message.", piTag, psValue), "Error")
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Adds one Update child per instrument, so the count is carried by the number of children.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument
        Dim xmlNode As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        xmlDoc.AppendChild(xmlNode)

        SaveBaseAttributes(xmlNode)

        XMLUtil.SaveAttribute(xmlNode, "SourceTime", SourceTime, False)
        XMLUtil.SaveAttribute(xmlNode, "InfoBlockType", InfoBlockType, False)
        XMLUtil.SaveAttribute(xmlNode, "InfoBlock", InfoBlock, False)

        For Each Update As Update In Updates
            Dim elmlUpdate As XmlNode = xmlDoc.CreateNode(System.Xml.XmlNodeType.Element, "Update", "")
            xmlNode.AppendChild(elmlUpdate)
            XMLUtil.SaveAttribute(elmlUpdate, "SymbolIndex", Update.SymbolIndex)
            XMLUtil.SaveAttribute(elmlUpdate, "SecurityIDSource", Update.SecurityIDSource)
            XMLUtil.SaveAttribute(elmlUpdate, "SecurityID", Update.SecurityID)
            XMLUtil.SaveAttribute(elmlUpdate, "OpenInterest", Update.OpenInterest)
            XMLUtil.SaveAttribute(elmlUpdate, "OpenInterestDate", Update.OpenInterestDate)
        Next

        Return xmlNode.OuterXml

    End Function

End Class

''' <summary>
''' A Valuation message contains theoretical valuations for options.
''' </summary>
''' <remarks></remarks>
Public Class MsgLiffeXDPOptionValuation
    Inherits MsgLiffeXDPRealTimeBase

    ''' <summary>
    ''' Single-valued fields only, carried as text in tags 1 to 10; with no repeated group there is
    ''' no count tag.
    ''' </summary>
    Public SymbolIndex As String
    Public SecurityIDSource As String
    Public SecurityID As String
    Public SourceTime As String
    Public TheoreticalBidPrice As String
    Public TheoreticalAskPrice As String
    Public Delta As String
    Public Vega As String
    Public DeltaScaleCode As String
    Public VegaScaleCode As String


    Public Sub New()
        MyBase.New(MessageType.LiffeXDPOptionValuation, MessageCategory.Depth)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.LiffeXDPOptionValuation, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()

        MyBase.InitMessageData()

        SymbolIndex = ""
        SecurityIDSource = ""
        SecurityID = ""
        SourceTime = ""
        TheoreticalBidPrice = ""
        TheoreticalAskPrice = ""
        Delta = ""
        Vega = ""
        DeltaScaleCode = ""
        VegaScaleCode = ""

    End Sub

    ''' <summary>
    ''' Writes all ten fields in tag order 1 to 10, with no loop or count.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim strbMessage As New StringBuilder
        strbMessage.Append(BaseBuildMessage())

        AddTag(strbMessage, "1", SymbolIndex, False)
        AddTag(strbMessage, "2", SecurityIDSource, False)
        AddTag(strbMessage, "3", SecurityID, False)
        AddTag(strbMessage, "4", SourceTime, False)
        AddTag(strbMessage, "5", TheoreticalBidPrice, False)
        AddTag(strbMessage, "6", TheoreticalAskPrice, False)
        AddTag(strbMessage, "7", Delta, False)
        AddTag(strbMessage, "8", Vega, False)
        AddTag(strbMessage, "9", DeltaScaleCode, False)
        AddTag(strbMessage, "10", VegaScaleCode, False)

        Return System.Text.Encoding.ASCII.GetBytes(strbMessage.ToString)

    End Function

    ''' <summary>
    ''' Each tag overwrites its field, so if a tag is repeated the last value wins.
    ''' </summary>
    Protected Overrides Sub ParseTag(ByVal piTag As Int32, ByVal psValue As String)

        Select Case piTag
            Case 1
                SymbolIndex = psValue
            Case 2
                SecurityIDSource = psValue
            Case 3
                SecurityID = psValue
            Case 4
                SourceTime = psValue
            Case 5
                TheoreticalBidPrice = psValue
            Case 6
                TheoreticalAskPrice = psValue
            Case 7
                Delta = psValue
            Case 8
                Vega = psValue
            Case 9
                DeltaScaleCode = psValue
            Case 10
                VegaScaleCode = psValue

            ' With no count tag in this message, any tag outside 1 to 10 that has a value is
            ' traced.
            Case Else
                If Not String.IsNullOrEmpty(psValue) Then
                    Trace.WriteLine(String.Format("MsgLiffeXDPOptionValuation.ParseTag(), Tag={0}, Value={1} not expected for this message.", piTag, psValue), "Error")
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Produces a flat element with all ten values as attributes, in the same order as the tags.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Dim oMessage As New XmlDocument
        Dim oNode As XmlNode = oMessage.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oMessage.AppendChild(oNode)

        SaveBaseAttributes(oNode)

        XMLUtil.SaveAttribute(oNode, "SymbolIndex", SymbolIndex, False)
        XMLUtil.SaveAttribute(oNode, "SecurityIDSource", SecurityIDSource, False)
        XMLUtil.SaveAttribute(oNode, "SecurityID", SecurityID, False)
        XMLUtil.SaveAttribute(oNode, "SourceTime", SourceTime, False)
        XMLUtil.SaveAttribute(oNode, "TheoreticalBidPrice", TheoreticalBidPrice, False)
        XMLUtil.SaveAttribute(oNode, "TheoreticalAskPrice", TheoreticalAskPrice, False)
        XMLUtil.SaveAttribute(oNode, "Delta", Delta, False)
        XMLUtil.SaveAttribute(oNode, "Vega", Vega, False)
        XMLUtil.SaveAttribute(oNode, "DeltaScaleCode", DeltaScaleCode, False)
        XMLUtil.SaveAttribute(oNode, "VegaScaleCode", VegaScaleCode, False)

        Return oNode.OuterXml
    End Function

End Class

#End Region
