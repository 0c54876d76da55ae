' Converts one set of option market statistics between a fixed 96-byte binary record and an XML
' element. BuildMessageBytes writes the fields in a set order through a BinaryWriter.
' ParseMessageBytes does not use a stream; it decodes each field at a hard-coded byte offset, so
' those offsets must match the write order and widths exactly. BuildMessageXML renders every field
' as an attribute.
Imports System.IO
Imports System.Xml

''' <summary>
''' Derives from MsgICEImpactMessageBase directly, so it declares its own MarketID and
''' ContractSymbol instead of inheriting them.
''' </summary>
Public Class MsgICEImpactOptionMarketStatistics
    Inherits MsgICEImpactMessageBase

    Public MarketID As Integer
    Public Volume As Integer
    Public BlockVolume As Integer
    Public EFSVolume As Integer
    Public EFPVolume As Integer
    Public High As Long
    Public Low As Long
    Public VWAP As Long
    Public [DateTime] As Long
    Public OptionType As String
    Public StrikePrice As Long
    Public ContractSymbol As String

    Public Sub New()
        MyBase.New(MessageType.ICEImpactOptionMarketStatistics, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactOptionMarketStatistics, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Only calls BaseInitMessageData.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' The fields are written as five integers, then four longs, then a 1-character OptionType, a
    ''' long StrikePrice and a 35-character ContractSymbol. Any change here shifts the offsets in
    ''' ParseMessageBytes.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim datastream As MemoryStream = New MemoryStream
        Dim binarywriter As BinaryWriter = New BinaryWriter(datastream)

        MsgICEImpactMessageBase.EncodeIntegerValue(Me.MarketID, binarywriter)
        MsgICEImpactMessageBase.EncodeIntegerValue(Me.Volume, binarywriter)
        MsgICEImpactMessageBase.EncodeIntegerValue(Me.BlockVolume, binarywriter)
        MsgICEImpactMessageBase.EncodeIntegerValue(Me.EFSVolume, binarywriter)
        MsgICEImpactMessageBase.EncodeIntegerValue(Me.EFPVolume, binarywriter)
        MsgICEImpactMessageBase.EncodeLongValue(Me.High, binarywriter)
        MsgICEImpactMessageBase.EncodeLongValue(Me.Low, binarywriter)
        MsgICEImpactMessageBase.EncodeLongValue(Me.VWAP, binarywriter)
        MsgICEImpactMessageBase.EncodeLongValue(Me.DateTime, binarywriter)
        ' This single byte is why StrikePrice sits at offset 53 rather than at a multiple of
        ' eight.
        MsgICEImpactMessageBase.EncodeStringValue(Me.OptionType, 1, binarywriter)
        MsgICEImpactMessageBase.EncodeLongValue(Me.StrikePrice, binarywriter)
        MsgICEImpactMessageBase.EncodeStringValue(Me.ContractSymbol, 35, binarywriter)

        Return datastream.ToArray()
    End Function

    ''' <summary>
    ''' Each field is decoded at an absolute offset in pbData, not read from a stream. Widening any
    ''' field means adding the difference to every offset after it.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Five integers at 0, 4, 8, 12 and 16 end at byte 20, where the first long starts.
        Me.MarketID = MsgICEImpactMessageBase.DecodeIntegerValue(pbData, 0)
        Me.Volume = MsgICEImpactMessageBase.DecodeIntegerValue(pbData, 4)
        Me.BlockVolume = MsgICEImpactMessageBase.DecodeIntegerValue(pbData, 8)
        Me.EFSVolume = MsgICEImpactMessageBase.DecodeIntegerValue(pbData, 12)
        Me.EFPVolume = MsgICEImpactMessageBase.DecodeIntegerValue(pbData, 16)
        ' Four longs at 20, 28, 36 and 44 end at 52, where OptionType starts.
        Me.High = MsgICEImpactMessageBase.DecodeLongValue(pbData, 20)
        Me.Low = MsgICEImpactMessageBase.DecodeLongValue(pbData, 28)
        Me.VWAP = MsgICEImpactMessageBase.DecodeLongValue(pbData, 36)
        Me.DateTime = MsgICEImpactMessageBase.DecodeLongValue(pbData, 44)
        Me.OptionType = MsgICEImpactMessageBase.DecodeStringValue(pbData, 52, 1)
        ' The 1-byte OptionType at 52 puts StrikePrice at 53, which runs to 61.
        Me.StrikePrice = MsgICEImpactMessageBase.DecodeLongValue(pbData, 53)
        ' ContractSymbol fills bytes 61 to 95, so a full record is 61 + 35 = 96 bytes long.
        Me.ContractSymbol = MsgICEImpactMessageBase.DecodeStringValue(pbData, 61, 35)
    End Sub

    ''' <summary>
    ''' Renders every field as an attribute in write order, using ToString for the numbers and
    ''' passing OptionType and ContractSymbol as they stand.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDocument As New XmlDocument
        Dim objXMLNode As XmlNode

        objXMLNode = objXMLDocument.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        objXMLDocument.AppendChild(objXMLNode)
        XMLUtil.SaveAttribute(objXMLNode, "MarketID", Me.MarketID.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "Volume", Me.Volume.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "BlockVolume", Me.BlockVolume.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "EFSVolume", Me.EFSVolume.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "EFPVolume", Me.EFPVolume.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "High", Me.High.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "Low", Me.Low.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "VWAP", Me.VWAP.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "DateTime", Me.DateTime.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "OptionType", Me.OptionType)
        XMLUtil.SaveAttribute(objXMLNode, "StrikePrice", Me.StrikePrice.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "ContractSymbol", Me.ContractSymbol)

        Return objXMLNode.OuterXml
    End Function
End Class
