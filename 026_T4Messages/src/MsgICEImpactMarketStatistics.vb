' Carries summary statistics for one market: four volumes, then high, low, VWAP and a timestamp.
' It converts them to and from a big-endian binary body and an XML element. The layout is the same
' for every message version. After MarketID come four 32-bit volumes and then four 64-bit values.
' BuildMessageBytes and ParseMessageBytes use identical order, so a new field must go at the same
' position in both, and every later offset in the parser must move by its width.
Imports System.Xml
Imports System.IO

Public Class MsgICEImpactMarketStatistics
    Inherits MsgICEImpactMarketMessage

    Public Volume As Int32
    Public BlockVolume As Int32
    Public EFSVolume As Int32
    Public EFPVolume As Int32
    Public High As Int64
    Public Low As Int64
    Public VWAP As Int64
    Public DateTime As Int64


    Public Sub New()
        MyBase.New(MessageType.ICEImpactMarketStatistics, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.ICEImpactMarketStatistics, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Adds nothing beyond the base reset; all statistics fields keep their type defaults.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Me.BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loStream As New MemoryStream()
        Dim loWriter As New BinaryWriter(loStream)

        EncodeIntegerValue(Me.MarketID, loWriter)
        EncodeIntegerValue(Me.Volume, loWriter)
        EncodeIntegerValue(Me.BlockVolume, loWriter)
        EncodeIntegerValue(Me.EFSVolume, loWriter)
        EncodeIntegerValue(Me.EFPVolume, loWriter)
        EncodeLongValue(Me.High, loWriter)
        EncodeLongValue(Me.Low, loWriter)
        EncodeLongValue(Me.VWAP, loWriter)
        EncodeLongValue(Me.DateTime, loWriter)

        Return loStream.ToArray()
    End Function

    ''' <summary>
    ''' Offsets are running sums of the field widths. MarketID and the four volumes take 4 bytes
    ''' each, at 0, 4, 8, 12 and 16. High, Low, VWAP and DateTime take 8 each, at 20, 28, 36 and 44.
    ''' The body therefore needs at least 52 bytes; with fewer, BitConverter throws on the first
    ''' field that runs past the end.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Me.MarketID = MsgICEImpactMessageBase.DecodeIntegerValue(pbData, 0)
        Me.Volume = MsgICEImpactMessageBase.DecodeIntegerValue(pbData, 4)
        Me.BlockVolume = MsgICEImpactMessageBase.DecodeIntegerValue(pbData, 8)
        Me.EFSVolume = MsgICEImpactMessageBase.DecodeIntegerValue(pbData, 12)
        Me.EFPVolume = MsgICEImpactMessageBase.DecodeIntegerValue(pbData, 16)
        Me.High = MsgICEImpactMessageBase.DecodeLongValue(pbData, 20)
        Me.Low = MsgICEImpactMessageBase.DecodeLongValue(pbData, 28)
        Me.VWAP = MsgICEImpactMessageBase.DecodeLongValue(pbData, 36)
        Me.DateTime = MsgICEImpactMessageBase.DecodeLongValue(pbData, 44)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As New XmlDocument()
        Dim loNode As XmlNode

        loNode = loDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        loDoc.AppendChild(loNode)

        XMLUtil.SaveAttribute(loNode, "MarketID", Me.MarketID.ToString())
        XMLUtil.SaveAttribute(loNode, "Volume", Me.Volume.ToString())
        XMLUtil.SaveAttribute(loNode, "BlockVolume", Me.BlockVolume.ToString())
        XMLUtil.SaveAttribute(loNode, "EFSVolume", Me.EFSVolume.ToString())
        XMLUtil.SaveAttribute(loNode, "EFPVolume", Me.EFPVolume.ToString())
        XMLUtil.SaveAttribute(loNode, "High", Me.High.ToString())
        XMLUtil.SaveAttribute(loNode, "Low", Me.Low.ToString())
        XMLUtil.SaveAttribute(loNode, "VWAP", Me.VWAP.ToString())
        XMLUtil.SaveAttribute(loNode, "DateTime", Me.DateTime.ToString())


        Return loNode.OuterXml
    End Function
End Class
