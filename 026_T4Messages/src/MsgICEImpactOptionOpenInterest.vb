' Converts an option open-interest message between a fixed binary layout and XML.
' BuildMessageBytes writes MarketID, OpenInterest, DateTime and a 10-character date text, in that
' order. ParseMessageBytes reads the same four values back from fixed byte offsets into the pbData
' array rather than from a stream. BuildMessageXML renders them as attributes of one element named
' after the message type.
Imports System.IO
Imports System.Xml
Public Class MsgICEImpactOptionOpenInterest
    Inherits MsgICEImpactMarketMessage

    Public OpenInterest As Integer
    Public DateTime As Int64
    Public OpenInterestDate As String

    Public Sub New()
        MyBase.New(MessageType.ICEImpactOptionOpenInterest, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactOptionOpenInterest, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim bufferStream As New MemoryStream
        Dim writer As New BinaryWriter(bufferStream)
        ' The offset comments follow from a 4-byte integer and an 8-byte long: 0 + 4 = 4, 4 + 4 =
        ' 8, 8 + 8 = 16. ParseMessageBytes reads at these same literal offsets, so both methods
        ' must change together.
        EncodeIntegerValue(MarketID, writer)      ' 0
        EncodeIntegerValue(OpenInterest, writer)  ' 4
        EncodeLongValue(DateTime, writer)         ' 8
        EncodeStringValue(OpenInterestDate, 10, writer) ' 16
        Return bufferStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        MarketID = DecodeIntegerValue(pbData, 0)      ' 0
        OpenInterest = DecodeIntegerValue(pbData, 4)  ' 4
        DateTime = DecodeLongValue(pbData, 8)         ' 8

        ' Any exception while decoding the date text leaves OpenInterestDate empty, so a message
        ' whose three numeric fields decoded still parses.
        Try
            OpenInterestDate = DecodeStringValue(pbData, 16, 10) ' 16
        Catch ex As Exception
            OpenInterestDate = ""
        End Try


    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument
        Dim msgNode As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        xmlDoc.AppendChild(msgNode)

        XMLUtil.SaveAttribute(msgNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(msgNode, "OpenInterest", OpenInterest)
        XMLUtil.SaveAttribute(msgNode, "DateTime", DateTime)
        XMLUtil.SaveAttribute(msgNode, "OpenInterestDate", OpenInterestDate)

        Return msgNode.OuterXml

    End Function


End Class
