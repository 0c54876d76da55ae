' Defines the product-definition request and the base that request messages share. The wire layout
' depends on MessageVersion: the TCP form carries only the request sequence ID and market type,
' while the multicast form adds a one-character security type. Build and parse switch on the same
' enumeration so both sides agree on the layout. A version matching neither case gives an empty
' byte array on build and leaves fields untouched on parse.
Imports System.IO
Imports System.Xml
Imports T4.Serialization

Public Class MsgICEImpactProductDefintion
  Inherits MsgICEImpactRequestMessageBase

#Region " Class Data "
  Public MarketType As Int16
  Public SecurityType As String
#End Region

#Region " Constructors "
  Public Sub New()
    MyBase.New(MessageType.ICEImpactProductDefintion, MessageCategory.Misc)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
    MyBase.New(MessageType.ICEImpactProductDefintion, MessageCategory.Misc, piMessageVersion, pbData)
  End Sub
#End Region

#Region " Initialization "
  ''' <summary>
  ''' MyBase.InitMessageData also resets RequestSeqID to -1. SecurityType starts empty because the
  ''' TCP layout never fills it.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()
    MarketType = -1
    SecurityType = ""
  End Sub
#End Region

#Region " Build / Parse messages "
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim mem As New MemoryStream()
    Dim writer As New BinaryWriter(mem)

    Select Case CType(MessageVersion, ICEImpact.MessageVersion)
      Case ICEImpact.MessageVersion.TCP
        EncodeIntegerValue(RequestSeqID, writer)
        EncodeShortValue(MarketType, writer)

      Case ICEImpact.MessageVersion.MULTICAST
        EncodeIntegerValue(RequestSeqID, writer)
        EncodeShortValue(MarketType, writer)
        EncodeStringValue(SecurityType, 1, writer)

    End Select
    Return mem.ToArray()
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim rmsgVer As ICEImpact.MessageVersion

    'Convert to Enumeration
    rmsgVer = CType(MessageVersion, ICEImpact.MessageVersion)
    Select Case rmsgVer
      Case ICEImpact.MessageVersion.TCP
        ' TCP parsing decodes at fixed offsets instead of using a reader: the 32-bit sequence ID
        ' takes bytes 0 to 3, so the market type starts at offset 4.
        RequestSeqID = DecodeIntegerValue(pbData, 0)
        MarketType = DecodeShortValue(pbData, 4)
      Case ICEImpact.MessageVersion.MULTICAST
        Using reader As New BinaryReader(New MemoryStream(pbData))
          RequestSeqID = ReadICEIntegerValue(reader)
          MarketType = ReadICEShortValue(reader)
          SecurityType = ReadICEStringValue(reader, 1)
        End Using
    End Select
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim objDoc As New XmlDocument()
    Dim objNode As XmlNode = objDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    objDoc.AppendChild(objNode)

    ' MessageVersion is included because it decides which layout produced the other values.
    XMLUtil.SaveAttribute(objNode, NameOf(MessageVersion), MessageVersion.ToString())
    XMLUtil.SaveAttribute(objNode, NameOf(RequestSeqID), RequestSeqID.ToString())
    XMLUtil.SaveAttribute(objNode, NameOf(MarketType), MarketType.ToString())
    XMLUtil.SaveAttribute(objNode, NameOf(SecurityType), SecurityType)
    Return objNode.OuterXml
  End Function
#End Region

End Class

Public Class MsgICEImpactRequestMessageBase
  Inherits MsgICEImpactMessageBase

#Region " Class Data "
  Public RequestSeqID As Int32
#End Region


#Region " Constructors "
  Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory)
    MyBase.New(penMsgType, penCatagory)
  End Sub
  Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory, ByVal piMessageVersion As Int16, ByVal pbData() As Byte)

    MyBase.New(penMsgType, penCatagory, piMessageVersion, pbData)

  End Sub
#End Region


#Region " Initialization "
  ''' <summary>
  ''' Sets RequestSeqID to -1 after the base reset, so derived requests that call
  ''' MyBase.InitMessageData get this default.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    BaseInitMessageData()
    RequestSeqID = -1
  End Sub

#End Region

End Class
