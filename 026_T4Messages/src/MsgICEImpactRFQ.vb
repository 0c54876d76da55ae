' Defines a request-for-quote market message in the Depth category as a fixed binary record of
' identifiers, a timestamp, a quantity and a one-character side. BuildMessageBytes and
' ParseMessageBytes use exactly the same field order, so the two must change together.
' BuildMessageXML emits the same fields as attributes of one element. MarketID is not declared
' here; it comes from the MsgICEImpactMarketMessage base.
Imports System.IO
Imports System.Xml
Imports T4.Serialization

Public Class MsgICEImpactRFQ
  Inherits MsgICEImpactMarketMessage

#Region " Class Data "
  ''' <summary>
  ''' Carried as a raw 64-bit value; no conversion to a date happens here.
  ''' </summary>
  Public MessageTimestamp As Int64
  Public RFQSystemID As Int64
  Public MarketTypeID As Int16
  Public UnderlyingMarketID As Int32
  Public Quantity As Int32
  Public Side As String
#End Region

#Region " Constructors "
  Public Sub New()
    MyBase.New(MessageType.ICEImpactRFQ, MessageCategory.Depth)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
    MyBase.New(MessageType.ICEImpactRFQ, MessageCategory.Depth, piMessageVersion, pbData)
  End Sub
#End Region

#Region " Initialization "
  Protected Overrides Sub InitMessageData()
    BaseInitMessageData()
  End Sub
#End Region

#Region " Build / Parse messages "
  Protected Overrides Function BuildMessageBytes() As Byte()
    ' Must equal the width declared in ParseMessageBytes so the side is read with the width it was
    ' written.
    Const WID_MD_ICE_IMPACT_SIDE As Integer = 1

    Dim mem As New MemoryStream()
    Dim writer As New BinaryWriter(mem)


    EncodeIntegerValue(MarketID, writer)
    EncodeLongValue(MessageTimestamp, writer)
    EncodeLongValue(RFQSystemID, writer)
    EncodeShortValue(MarketTypeID, writer)
    EncodeIntegerValue(UnderlyingMarketID, writer)
    EncodeIntegerValue(Quantity, writer)
    EncodeStringValue(Side, WID_MD_ICE_IMPACT_SIDE, writer)

    Return mem.ToArray()
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    ' Resets base state before any field is read from the payload.
    InitMessageData()
    Const WID_MD_ICE_IMPACT_SIDE As Integer = 1

    Using reader As New BinaryReader(New MemoryStream(pbData))
      MarketID = ReadICEIntegerValue(reader)
      MessageTimestamp = ReadICELongValue(reader)
      RFQSystemID = ReadICELongValue(reader)
      MarketTypeID = ReadICEShortValue(reader)
      UnderlyingMarketID = ReadICEIntegerValue(reader)
      Quantity = ReadICEIntegerValue(reader)
      Side = ReadICEStringValue(reader, WID_MD_ICE_IMPACT_SIDE)

    End Using
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim objDoc As New XmlDocument()
    Dim objNode As XmlNode = objDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    objDoc.AppendChild(objNode)

    XMLUtil.SaveAttribute(objNode, NameOf(MarketID), MarketID)
    XMLUtil.SaveAttribute(objNode, NameOf(MessageTimestamp), MessageTimestamp)
    XMLUtil.SaveAttribute(objNode, NameOf(RFQSystemID), RFQSystemID)
    XMLUtil.SaveAttribute(objNode, NameOf(MarketTypeID), MarketTypeID)
    XMLUtil.SaveAttribute(objNode, NameOf(UnderlyingMarketID), UnderlyingMarketID)
    XMLUtil.SaveAttribute(objNode, NameOf(Quantity), Quantity)
    XMLUtil.SaveAttribute(objNode, NameOf(Side), Side)
    Return objNode.OuterXml
  End Function
#End Region

End Class
