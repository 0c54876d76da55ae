' Serializes and parses a message that lists multicast channel groups, each with two pairs of
' live-update and snapshot address/port endpoints, its market type ids and a price-level count,
' followed by a message-wide table of market type id-to-name mappings. BuildMessageBytes writes
' each list as a short count followed by length-prefixed records. ParseMessageBytes reads the same
' layout back, seeking by each record's length so unread trailing bytes in a record are skipped.
' Both lists must exist before building; parsing creates fresh ones itself. BuildMessageXML
' renders the same data as elements and attributes.
#Region "Imports"

Imports System.Collections.Generic
Imports System.IO


#End Region


Public Class MsgICEImpactMulticastChannelGroups
    Inherits MsgICEImpactMessageBase
    ''' <summary>
    ''' Filled by ParseMessageBytes or by the caller before building; Nothing until InitMessageData
    ''' runs.
    ''' </summary>
    Public ChannelGroups As List(Of ChannelGroup)
    Public MarketTypeMappings As List(Of MarketType)

#Region "New"
    Public Sub New()
        MyBase.New(MessageType.ICEImpactMulticastChannelGroups, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.ICEImpactMulticastChannelGroups, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
#End Region

#Region "Initialize"

    ''' <summary>
    ''' Recreates both lists, so any earlier entries are dropped.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        ChannelGroups = New List(Of ChannelGroup)
        MarketTypeMappings = New List(Of MarketType)
    End Sub

#End Region


#Region "Building"

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loStream As New MemoryStream()
        Dim loOut As New BinaryWriter(loStream)
        ' CShort throws OverflowException if a count exceeds 32767, so each list is limited to
        ' that many entries.
        EncodeShortValue(CShort(ChannelGroups.Count), loOut)
        For Each cg As ChannelGroup In ChannelGroups
            ' Each group is written to its own buffer first so its byte length is known before the
            ' length prefix is written.
            Dim cgStream As New MemoryStream()
            Dim cgOut As New BinaryWriter(cgStream)

            EncodeShortValue(cg.ChannelGroupID, cgOut)
            EncodeStringValue(cg.ChannelGroupName, 100, cgOut)
            EncodeStringValue(cg.Type, 1, cgOut)
            EncodeStringValue(cg.FODLiveUpdateIPAddress, 15, cgOut)
            EncodeShortValue(cg.FODLiveUpdatePort, cgOut)
            EncodeStringValue(cg.FODSnapshotIPAddress, 15, cgOut)
            EncodeShortValue(cg.FODSnapshotPort, cgOut)

            EncodeStringValue(cg.PLLiveUpdateIPAddress, 15, cgOut)
            EncodeShortValue(cg.PLLiveUpdatePort, cgOut)
            EncodeStringValue(cg.PLSnapshotIPAddress, 15, cgOut)
            EncodeShortValue(cg.PLSnapshotPort, cgOut)

            ' The market type list is written as a count followed by that many shorts, matching
            ' the nested loop in ParseMessageBytes.
            EncodeShortValue(CShort(cg.MarketTypes.Count), cgOut)

            For Each mt As Short In cg.MarketTypes
                EncodeShortValue(mt, cgOut)
            Next

            EncodeByteValue(cg.NumberOfPriceLevels, cgOut)
            Dim cgData() As Byte = cgStream.ToArray()
            ' The prefix counts its own two bytes: a 40-byte body gets a prefix of 42. The parser
            ' saves the position before reading the prefix and seeks to that position plus 42,
            ' which lands exactly on the next record.
            EncodeShortValue(CShort(cgData.Length + 2), loOut)
            loOut.Write(cgData)
        Next

        EncodeShortValue(CShort(MarketTypeMappings.Count), loOut)
        For Each msg As MarketType In MarketTypeMappings
            Dim mtStream As New MemoryStream()
            Dim mtOut As New BinaryWriter(mtStream)

            EncodeShortValue(msg.MarketTypeId, mtOut)
            ' The name is sent with an explicit length, unlike the fixed-width group strings.
            ' MarketTypeName must not be Nothing here, or the Length access fails.
            EncodeShortValue(CShort(msg.MarketTypeName.Length), mtOut)
            EncodeStringValue(msg.MarketTypeName, msg.MarketTypeName.Length, mtOut)

            Dim mtData() As Byte = mtStream.ToArray()
            EncodeShortValue(CShort(mtData.Length + 2), loOut)
            loOut.Write(mtData)
        Next

        Return loStream.ToArray()

    End Function

#End Region

#Region "Parsing"

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        ' Clears both lists so parsing the same instance twice does not append to old results.
        InitMessageData()
        Using loStream As New IO.BinaryReader(New MemoryStream(pbData))
            ' The loop bound is read once, when the loop starts, so this reads the group count a
            ' single time; a count of zero or less reads no groups.
            For liCount As Integer = 1 To ReadICEShortValue(loStream)
                Dim llPos As Long = loStream.BaseStream.Position
                Dim length As Integer = ReadICEShortValue(loStream)
                Dim cg As New ChannelGroup()
                ChannelGroups.Add(cg)
                cg.ChannelGroupID = ReadICEShortValue(loStream)
                cg.ChannelGroupName = ReadICEStringValue(loStream, 100)
                cg.Type = ReadICEStringValue(loStream, 1)
                cg.FODLiveUpdateIPAddress = ReadICEStringValue(loStream, 15)
                cg.FODLiveUpdatePort = ReadICEShortValue(loStream)
                cg.FODSnapshotIPAddress = ReadICEStringValue(loStream, 15)
                cg.FODSnapshotPort = ReadICEShortValue(loStream)

                cg.PLLiveUpdateIPAddress = ReadICEStringValue(loStream, 15)
                cg.PLLiveUpdatePort = ReadICEShortValue(loStream)
                cg.PLSnapshotIPAddress = ReadICEStringValue(loStream, 15)
                cg.PLSnapshotPort = ReadICEShortValue(loStream)

                For liMarkets As Integer = 1 To ReadICEShortValue(loStream)
                    cg.MarketTypes.Add(ReadICEShortValue(loStream))
                Next
                ' TryReadICEByteValue with a default of 0 lets a record that ends before this
                ' field still parse, leaving the count at 0.
                cg.NumberOfPriceLevels = TryReadICEByteValue(loStream, 0)

                ' Seeking by the declared length, not by what was read, skips any extra bytes and
                ' realigns the stream for the next record.
                loStream.BaseStream.Seek(llPos + length, SeekOrigin.Begin)
            Next
            ' The Try readers with default 0 mean that data ending after the channel groups yields
            ' an empty mapping list instead of failing.
            For liCount As Integer = 1 To TryReadICEShortValue(loStream, 0)
                Dim llPos As Long = loStream.BaseStream.Position
                Dim fieldLength As Short = TryReadICEShortValue(loStream, 0)
                Dim mt As New MarketType()
                mt.MarketTypeId = TryReadICEShortValue(loStream, 0)
                Dim nameLength As Short = TryReadICEShortValue(loStream, 0)
                ' The name length read just before sets how many bytes are taken. An empty default
                ' covers a name cut short.
                mt.MarketTypeName = TryReadICEStringValue(loStream, nameLength, "")
                MarketTypeMappings.Add(mt)
                ' fieldLength includes its own two bytes, so llPos plus fieldLength is the start
                ' of the next mapping.
                loStream.BaseStream.Seek(llPos + fieldLength, SeekOrigin.Begin)
            Next

        End Using
    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim lonodClass As New Xml.XmlDocument()
        ' The root element is named after the message type, and each channel group becomes a child
        ' element carrying its fields as attributes.
        Dim lonodRoot As Xml.XmlNode = lonodClass.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        lonodClass.AppendChild(lonodRoot)
        For Each cg As ChannelGroup In ChannelGroups
            Dim lonodChannelGroup As Xml.XmlNode = lonodClass.CreateNode(Xml.XmlNodeType.Element, "ChannelGroup", "")
            lonodRoot.AppendChild(lonodChannelGroup)
            XMLUtil.SaveAttribute(lonodChannelGroup, "ChannelGroupID", cg.ChannelGroupID)
            XMLUtil.SaveAttribute(lonodChannelGroup, "ChannelGroupName", cg.ChannelGroupName)
            XMLUtil.SaveAttribute(lonodChannelGroup, "Type", cg.Type)
            XMLUtil.SaveAttribute(lonodChannelGroup, "FODLiveUpdateIPAddress", cg.FODLiveUpdateIPAddress)
            XMLUtil.SaveAttribute(lonodChannelGroup, "FODLiveUpdatePort", cg.FODLiveUpdatePort)
            XMLUtil.SaveAttribute(lonodChannelGroup, "FODSnapshotIPAddress", cg.FODSnapshotIPAddress)
            XMLUtil.SaveAttribute(lonodChannelGroup, "FODSnapshotPort", cg.FODSnapshotPort)

            XMLUtil.SaveAttribute(lonodChannelGroup, "PLLiveUpdateIPAddress", cg.PLLiveUpdateIPAddress)
            XMLUtil.SaveAttribute(lonodChannelGroup, "PLLiveUpdatePort", cg.PLLiveUpdatePort)
            XMLUtil.SaveAttribute(lonodChannelGroup, "PLSnapshotIPAddress", cg.PLSnapshotIPAddress)
            XMLUtil.SaveAttribute(lonodChannelGroup, "PLSnapshotPort", cg.PLSnapshotPort)

            XMLUtil.SaveAttribute(lonodChannelGroup, "NumberOfPriceLevels", cg.NumberOfPriceLevels)

            ' Market types become nested elements because a group can hold any number of them.
            For Each mkt As Short In cg.MarketTypes
                Dim lonodRow As Xml.XmlNode = lonodClass.CreateNode(Xml.XmlNodeType.Element, "MarketType", "")
                lonodChannelGroup.AppendChild(lonodRow)
                XMLUtil.SaveAttribute(lonodRow, "MarketTypeID", mkt)
            Next

        Next

        ' The mappings are message-wide, so they are written once under the root.
        For Each mt As MarketType In MarketTypeMappings
            Dim lonodRow As Xml.XmlNode = lonodClass.CreateNode(Xml.XmlNodeType.Element, "MarketTypeMapping", "")
            lonodRoot.AppendChild(lonodRow)
            XMLUtil.SaveAttribute(lonodRow, "MarketTypeID", mt.MarketTypeId)
            XMLUtil.SaveAttribute(lonodRow, "MarketTypeName", mt.MarketTypeName)
        Next

        Return lonodRoot.OuterXml
    End Function

#End Region

    ''' <summary>
    ''' Holds one channel group's endpoints, market types and price-level count, in the order
    ''' BuildMessageBytes writes them.
    ''' </summary>
    Public Class ChannelGroup
        Public ChannelGroupID As Short
        Public ChannelGroupName As String
        Public Type As String
        Public FODLiveUpdateIPAddress As String
        Public FODLiveUpdatePort As Short
        Public FODSnapshotIPAddress As String
        Public FODSnapshotPort As Short

        Public PLLiveUpdateIPAddress As String
        Public PLLiveUpdatePort As Short
        Public PLSnapshotIPAddress As String
        Public PLSnapshotPort As Short
        Public MarketTypes As List(Of Short)
        Public NumberOfPriceLevels As Byte


        ''' <summary>
        ''' The list is created here so both the parser and callers can add market types right away.
        ''' </summary>
        Sub New()
            MarketTypes = New List(Of Short)
        End Sub

    End Class

    ''' <summary>
    ''' Holds one id-to-name pair from the message-wide mapping table.
    ''' </summary>
    Public Class MarketType
        Public MarketTypeId As Short
        Public MarketTypeName As String
    End Class
End Class
