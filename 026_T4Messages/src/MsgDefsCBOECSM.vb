Imports System.IO
Imports System.Text
Imports System.Xml
''' <summary>
''' Full refresh for one instrument. The body is a fixed 15-byte header followed by a count-prefixed
''' run of 11-byte price entries.
''' </summary>
Public Class MsgCBOECSMMarketRefresh
    Inherits MsgCBOECSM

    ''' <summary>
    ''' The version of this message.
    ''' </summary>
    Private Const mciMessageVersion As Short = 1

    ''' <summary>
    ''' The series these entries belong to. This corresponds to SeriesKey.
    ''' </summary>
    Public Property ClassKey As Integer

    ''' <summary>
    ''' This is a unique identifier for this financial instrument.
    ''' </summary>
    Public Property SecurityID As Integer

    ''' <summary>
    ''' Corresponds to SeriesSummary.SeriesTradingStatus.
    ''' </summary>
    Public Property SecurityTradingStatus As Integer

    ''' <summary>
    ''' The price type to use when converting values to decimals.
    ''' </summary>
    Public Property PriceType As Integer

    ''' <summary>
    ''' Application sequence number.
    ''' </summary>
    Public Property ApplSeqNum As Long

    ''' <summary>
    ''' Message entries.
    ''' </summary>
    Public MDEntries As List(Of MDEntry)

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.CBOECSMMarketRefresh, MessageCategory.Misc, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Non-default constructor.
    ''' </summary>
    Public Sub New(
           piMessageVersion As Short,
           pbData As Byte())
        MyBase.New(MessageType.CBOECSMMarketRefresh, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

    ''' <summary>
    '''  Overridden version of this function.  
    '''  Neccessary to ensure list exists during construction.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ClassKey = 0
        SecurityID = 0
        SecurityTradingStatus = 0
        PriceType = 0
        ApplSeqNum = 0
        MDEntries = New List(Of MDEntry)
    End Sub

    ''' <summary>
    '''  Overridden version of this function.  
    '''  Returns the messages bytes for this message.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        ' Body layout: ClassKey(4), SecurityID(4), SecurityTradingStatus(1), PriceType(1),
        ' ApplSeqNum(4), entry count(1), then the entries. ParseMessageBytes reads fixed offsets,
        ' so the write order here must match it exactly.
        Dim mStream As New MemoryStream
        Dim mWriter As New BinaryWriter(mStream)

        EncodeUint32(ClassKey, mWriter)
        EncodeUint32(SecurityID, mWriter)
        EncodeUint8(SecurityTradingStatus, mWriter)
        EncodeUint8(PriceType, mWriter)
        EncodeUint32(ApplSeqNum, mWriter)
        ' The count is written in a single byte and read back from a single byte. The layout can
        ' therefore only describe 0 to 255 entries.
        EncodeUint8(MDEntries.Count, mWriter)

        ' Each entry is type(1), price(5), size(4), volume type(1), which is 11 bytes. The parser
        ' steps through entries by that fixed width.
        For Each mDDEntry In MDEntries
            EncodeSBString(mDDEntry.MDEntryType, mWriter)
            EncodeDecimal(mDDEntry.MDEntryPx, mWriter)
            EncodeUint32(mDDEntry.MDEntrySize, mWriter)
            EncodeUint8(mDDEntry.MDVolumeType, mWriter)
        Next

        Return mStream.ToArray
    End Function

    ''' <summary>
    '''  Parses the message body.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData As Byte())

        ' Offsets advance by the byte width of each field as BuildMessageBytes writes it. A field
        ' added or widened there must be mirrored here. Direct indexing into pbData throws if the
        ' body is shorter than the layout.
        Dim iIndex As Integer = 0

        ClassKey = DecodeUint32(pbData, iIndex)
        iIndex += 4
        SecurityID = DecodeUint32(pbData, iIndex)
        iIndex += 4
        SecurityTradingStatus = pbData(iIndex)
        iIndex += 1
        PriceType = pbData(iIndex)
        iIndex += 1
        ApplSeqNum = CLng(DecodeUint32(pbData, iIndex))
        iIndex += 4
        ' A count of zero skips the loop and leaves an empty entry list.
        Dim iEntryCount As Integer = pbData(iIndex)
        iIndex += 1

        ' Replaces any existing list, so a parse never appends to entries already held.
        MDEntries = New List(Of MDEntry)
        For iItem As Integer = 0 To iEntryCount - 1
            ' Entry-relative offsets are type at 0, price at 1 to 5, size at 6 to 9 and volume
            ' type at 10. The type is taken as exactly one ASCII byte, so the layout assumes the
            ' written type occupies one byte.
            Dim mDEntry As New MDEntry(
                Encoding.ASCII.GetString(pbData, iIndex, 1),
                DecodeDecimal(pbData, iIndex + 1),
                DecodeUint32(pbData, iIndex + 6),
                pbData(iIndex + 10))
            MDEntries.Add(mDEntry)
            ' Example: with 2 entries, they start at offset 15 and 26, and the body is 15 + 2 × 11
            ' = 37 bytes.
            iIndex += 11
        Next
    End Sub

    ''' <summary>
    '''  Overridden version of this function.  
    '''  Builds this message in XML format and returns the resulting XML string.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim mDocument As New XmlDocument

        ' The root element is named after the message type, and each entry becomes a child MDEntry
        ' element.
        Dim mNode As XmlNode = mDocument.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        mDocument.AppendChild(mNode)
        XMLUtil.SaveAttribute(mNode, "ClassKey", ClassKey)
        XMLUtil.SaveAttribute(mNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(mNode, "SecurityTradingStatus", SecurityTradingStatus)
        XMLUtil.SaveAttribute(mNode, "PriceType", PriceType)
        XMLUtil.SaveAttribute(mNode, "ApplSeqNum", ApplSeqNum)

        For Each mDDEntry In MDEntries
            Dim mEntryNode As XmlNode = mDocument.CreateNode(XmlNodeType.Element, "MDEntry", "")
            mNode.AppendChild(mEntryNode)
            XMLUtil.SaveAttribute(mEntryNode, "MDEntryType", mDDEntry.MDEntryType)
            ' The attribute is named MDEntryPrice, not MDEntryPx. Anything reading this XML must
            ' use that name.
            XMLUtil.SaveAttribute(mEntryNode, "MDEntryPrice", mDDEntry.MDEntryPx)
            XMLUtil.SaveAttribute(mEntryNode, "MDEntrySize", mDDEntry.MDEntrySize)
            XMLUtil.SaveAttribute(mEntryNode, "MDVolumeType", mDDEntry.MDVolumeType)
        Next

        Return mNode.OuterXml
    End Function

    ''' <summary>
    ''' Contains the values of a individual MDEntry.
    ''' </summary>
    Public Class MDEntry
        Public Property MDEntryType As String
        Public Property MDEntryPx As Decimal
        Public Property MDEntrySize As Integer
        Public Property MDVolumeType As Integer
        Public Sub New(psMDEntryType As String, pdMDEntryPx As Decimal, piMDEntrySize As Integer, piMDVolumeType As Integer)
            Me.MDEntryType = psMDEntryType
            Me.MDEntryPx = pdMDEntryPx
            Me.MDEntrySize = piMDEntrySize
            Me.MDVolumeType = piMDVolumeType
        End Sub
    End Class

End Class


''' <summary>
''' Incremental update for one instrument. It has the same layout as the refresh but no ApplSeqNum,
''' so the header is 11 bytes and entries are still 11 bytes each.
''' </summary>
Public Class MsgCBOECSMMarketUpdate
    Inherits MsgCBOECSM

    ''' <summary>
    ''' The version of this message.
    ''' </summary>
    Private Const mciMessageVersion As Short = 1

    ''' <summary>
    ''' The series these entries belong to. This corresponds to SeriesKey.
    ''' </summary>
    Public Property ClassKey As Integer

    ''' <summary>
    ''' This is a unique identifier for this financial instrument.
    ''' </summary>
    Public Property SecurityID As Integer

    ''' <summary>
    ''' Corresponds to SeriesSummary.SeriesTradingStatus.
    ''' </summary>
    Public Property SecurityTradingStatus As Integer

    ''' <summary>
    ''' The price type to use when converting values to decimals.
    ''' </summary>
    Public Property PriceType As Integer


    ''' <summary>
    ''' Message entries.
    ''' </summary>
    Public MDEntries As List(Of MDEntry)

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.CBOECSMMarketUpdate, MessageCategory.Misc, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Non-default constructor.
    ''' </summary>
    Public Sub New(
           piMessageVersion As Short,
           pbData As Byte())
        MyBase.New(MessageType.CBOECSMMarketUpdate, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

    ''' <summary>
    '''  Overridden version of this function.  
    '''  Neccessary to ensure list exists during construction.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ClassKey = 0
        SecurityID = 0
        SecurityTradingStatus = 0
        PriceType = 0
        MDEntries = New List(Of MDEntry)
    End Sub

    ''' <summary>
    '''  Overridden version of this function.  
    '''  Returns the messages bytes for this message.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim mStream As New MemoryStream
        Dim mWriter As New BinaryWriter(mStream)

        ' Body layout: ClassKey(4), SecurityID(4), SecurityTradingStatus(1), PriceType(1), entry
        ' count(1), then the entries. ParseMessageBytes depends on this order.
        EncodeUint32(ClassKey, mWriter)
        EncodeUint32(SecurityID, mWriter)
        EncodeUint8(SecurityTradingStatus, mWriter)
        EncodeUint8(PriceType, mWriter)
        ' The count is stored in one byte, so only 0 to 255 entries fit in this layout.
        EncodeUint8(MDEntries.Count, mWriter)

        For Each mDDEntry In MDEntries
            EncodeSBString(mDDEntry.MDEntryType, mWriter)
            EncodeDecimal(mDDEntry.MDEntryPx, mWriter)
            EncodeUint32(mDDEntry.MDEntrySize, mWriter)
            EncodeUint8(mDDEntry.MDVolumeType, mWriter)
        Next

        Return mStream.ToArray
    End Function

    ''' <summary>
    '''  Parses the message body.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData As Byte())

        Dim iIndex As Integer = 0

        ClassKey = DecodeUint32(pbData, iIndex)
        iIndex += 4
        SecurityID = DecodeUint32(pbData, iIndex)
        iIndex += 4
        SecurityTradingStatus = pbData(iIndex)
        iIndex += 1
        PriceType = pbData(iIndex)
        iIndex += 1

        ' With no sequence number, the count sits directly after PriceType at offset 10.
        Dim iEntryCount As Integer = pbData(iIndex)
        iIndex += 1

        MDEntries = New List(Of MDEntry)
        For iItem As Integer = 0 To iEntryCount - 1
            ' Entry-relative offsets are type 0, price 1, size 6, volume type 10. Example: 3
            ' entries make a body of 11 + 3 × 11 = 44 bytes.
            Dim mDEntry As New MDEntry(
                Encoding.ASCII.GetString(pbData, iIndex, 1),
                DecodeDecimal(pbData, iIndex + 1),
                DecodeUint32(pbData, iIndex + 6),
                pbData(iIndex + 10))
            MDEntries.Add(mDEntry)
            ' This must equal the bytes written per entry in BuildMessageBytes, or every later
            ' entry is read misaligned.
            iIndex += 11
        Next
    End Sub

    ''' <summary>
    '''  Overridden version of this function.  
    '''  Builds this message in XML format and returns the resulting XML string.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim mDocument As New XmlDocument

        Dim mNode As XmlNode = mDocument.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        mDocument.AppendChild(mNode)
        XMLUtil.SaveAttribute(mNode, "ClassKey", ClassKey)
        XMLUtil.SaveAttribute(mNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(mNode, "SecurityTradingStatus", SecurityTradingStatus)
        XMLUtil.SaveAttribute(mNode, "PriceType", PriceType)

        For Each mDDEntry In MDEntries
            Dim mEntryNode As XmlNode = mDocument.CreateNode(XmlNodeType.Element, "MDEntry", "")
            mNode.AppendChild(mEntryNode)
            XMLUtil.SaveAttribute(mEntryNode, "MDEntryType", mDDEntry.MDEntryType)
            XMLUtil.SaveAttribute(mEntryNode, "MDEntryPrice", mDDEntry.MDEntryPx)
            XMLUtil.SaveAttribute(mEntryNode, "MDEntrySize", mDDEntry.MDEntrySize)
            XMLUtil.SaveAttribute(mEntryNode, "MDVolumeType", mDDEntry.MDVolumeType)
        Next

        Return mNode.OuterXml
    End Function

    ''' <summary>
    ''' Contains the values of a individual MDEntry.
    ''' </summary>
    Public Class MDEntry
        Public Property MDEntryType As String
        Public Property MDEntryPx As Decimal
        Public Property MDEntrySize As Integer
        Public Property MDVolumeType As Integer
        Public Sub New(psMDEntryType As String, pdMDEntryPx As Decimal, piMDEntrySize As Integer, piMDVolumeType As Integer)
            Me.MDEntryType = psMDEntryType
            Me.MDEntryPx = pdMDEntryPx
            Me.MDEntrySize = piMDEntrySize
            Me.MDVolumeType = piMDVolumeType
        End Sub
    End Class

End Class

''' <summary>
''' Recap for one instrument. It carries the previous close and day volume in the header, and its
''' entries have no volume type, so each is 10 bytes.
''' </summary>
Public Class MsgCBOECSMRecapUpdate
    Inherits MsgCBOECSM

    ''' <summary>
    ''' The version of this message.
    ''' </summary>
    Private Const mciMessageVersion As Short = 1

#Region " Properties "

    ''' <summary>
    ''' The series these entries belong to. This corresponds to SeriesKey.
    ''' </summary>
    Public Property ClassKey As Integer

    ''' <summary>
    ''' This is a unique identifier for this financial instrument.
    ''' </summary>
    Public Property SecurityID As Integer

    ''' <summary>
    ''' The price type to use when converting values to decimals.
    ''' </summary>
    Public Property PriceType As Integer

    ''' <summary>
    ''' Previous close price.
    ''' </summary>
    Public Property PrevClosePx As Decimal

    ''' <summary>
    ''' Trading volume for the day.
    ''' </summary>
    Public Property TradeVolume As Integer

    ''' <summary>
    ''' List of individual entries.
    ''' </summary>
    Public MDEntries As List(Of MDEntry)

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.CBOECSMRecapUpdate, MessageCategory.Misc, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Non-default constructor.
    ''' </summary>
    Public Sub New(
           piMessageVersion As Short,
           pbData As Byte())
        MyBase.New(MessageType.CBOECSMRecapUpdate, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

    ''' <summary>
    '''  Overridden version of this function.  
    '''  Neccessary to ensure list exists during construction.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ClassKey = 0
        SecurityID = 0
        PriceType = 0
        PrevClosePx = 0
        TradeVolume = 0
        MDEntries = New List(Of MDEntry)
    End Sub

    ''' <summary>
    '''  Overridden version of this function.  
    '''  Returns the messages bytes for this message.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim mStream As New MemoryStream
        Dim mWriter As New BinaryWriter(mStream)

        ' Body layout: ClassKey(4), SecurityID(4), PriceType(1), PrevClosePx(5), TradeVolume(4),
        ' entry count(1), then the entries. That is a 19-byte header.
        EncodeUint32(ClassKey, mWriter)
        EncodeUint32(SecurityID, mWriter)
        EncodeUint8(PriceType, mWriter)
        EncodeDecimal(PrevClosePx, mWriter)
        EncodeUint32(TradeVolume, mWriter)
        ' The count is stored in one byte, so only 0 to 255 entries fit in this layout.
        EncodeUint8(MDEntries.Count, mWriter)

        For Each mDDEntry In MDEntries
            EncodeSBString(mDDEntry.MDEntryType, mWriter)
            EncodeDecimal(mDDEntry.MDEntryPx, mWriter)
            EncodeUint32(mDDEntry.MDEntrySize, mWriter)
        Next

        Return mStream.ToArray
    End Function

    ''' <summary>
    '''  Parses the message body.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData As Byte())

        Dim iIndex As Integer = 0
        ClassKey = DecodeUint32(pbData, iIndex)
        iIndex += 4
        SecurityID = DecodeUint32(pbData, iIndex)
        iIndex += 4
        PriceType = pbData(iIndex)
        iIndex += 1
        PrevClosePx = DecodeDecimal(pbData, iIndex)
        ' The decimal occupies 5 bytes, the same width the entry price uses at entry offsets 1 to
        ' 5.
        iIndex += 5
        TradeVolume = DecodeUint32(pbData, iIndex)
        iIndex += 4

        ' The count is read at offset 18, the last byte of the 19-byte header.
        Dim iEntryCount As Integer = pbData(iIndex)
        iIndex += 1

        MDEntries = New List(Of MDEntry)
        For iItem As Integer = 0 To iEntryCount - 1
            ' Entry-relative offsets are type 0, price 1 to 5, size 6 to 9. No volume-type byte
            ' follows, unlike the refresh and update entries.
            Dim mDEntry As New MDEntry(
                Encoding.ASCII.GetString(pbData, iIndex, 1),
                DecodeDecimal(pbData, iIndex + 1),
                DecodeUint32(pbData, iIndex + 6))
            MDEntries.Add(mDEntry)
            ' Example: 4 entries make a body of 19 + 4 × 10 = 59 bytes.
            iIndex += 10
        Next
    End Sub

    ''' <summary>
    '''  Overridden version of this function.  
    '''  Builds this message in XML format and returns the resulting XML string.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim mDocument As New XmlDocument

        Dim mNode As XmlNode = mDocument.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        mDocument.AppendChild(mNode)
        XMLUtil.SaveAttribute(mNode, "ClassKey", ClassKey)
        XMLUtil.SaveAttribute(mNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(mNode, "PriceType", PriceType)
        XMLUtil.SaveAttribute(mNode, "PrevClosePx", PrevClosePx)
        XMLUtil.SaveAttribute(mNode, "TradeVolume", TradeVolume)

        For Each mDDEntry In MDEntries
            Dim mEntryNode As XmlNode = mDocument.CreateNode(XmlNodeType.Element, "MDEntry", "")
            mNode.AppendChild(mEntryNode)
            XMLUtil.SaveAttribute(mEntryNode, "MDEntryType", mDDEntry.MDEntryType)
            ' The attribute name is MDEntryPrice, matching the other two messages rather than the
            ' property name.
            XMLUtil.SaveAttribute(mEntryNode, "MDEntryPrice", mDDEntry.MDEntryPx)
            XMLUtil.SaveAttribute(mEntryNode, "MDEntrySize", mDDEntry.MDEntrySize)
        Next

        Return mNode.OuterXml
    End Function

#End Region

#Region " MDEntry "

    ''' <summary>
    ''' Contains the values of a individual MDEntry.
    ''' </summary>
    Public Class MDEntry
        ''' <summary>
        ''' Unlike the other two messages' entries, this one has no volume type. Its encoded form is
        ''' one byte shorter.
        ''' </summary>
        Public Property MDEntryType As String
        Public Property MDEntryPx As Decimal
        Public Property MDEntrySize As Integer
        Public Sub New(psMDEntryType As String, pdMDEntryPx As Decimal, piMDEntrySize As Integer)
            Me.MDEntryType = psMDEntryType
            Me.MDEntryPx = pdMDEntryPx
            Me.MDEntrySize = piMDEntrySize
        End Sub
    End Class

#End Region

End Class
