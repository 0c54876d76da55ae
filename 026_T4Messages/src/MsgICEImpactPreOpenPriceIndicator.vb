' Carries a market's pre-open price, a timestamp and a pre-open volume with its flag. It encodes
' them as a 25-byte payload (4 + 8 + 8 + 1 + 4) and renders them as XML. MarketID comes from the
' inherited market message base. The builder and the stream-based parser must keep the same field
' order.
Option Strict On

Imports System.IO
Imports System.Xml

'This class defines the Pre Open Price Indicator ICEImpact message
Public Class MsgICEImpactPreOpenPriceIndicator
    Inherits MsgICEImpactMarketMessage

    Sub New()
        MyBase.New(MessageType.ICEImpactPreOpenPriceIndicator, MessageCategory.Misc)
    End Sub
    Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.ICEImpactPreOpenPriceIndicator, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Runs the base reset and empties HasPreOpenVolume. ParseMessageBytes calls this before
    ''' reading.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        HasPreOpenVolume = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oOutputStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oOutputStream)

        EncodeIntegerValue(MarketID, oWriter)
        EncodeLongValue(PreOpenPrice, oWriter)
        EncodeLongValue(DateTime, oWriter)
        ' A one-character flag written before the volume. The volume is encoded whatever the flag
        ' holds.
        EncodeStringValue(HasPreOpenVolume, 1, oWriter)
        EncodeIntegerValue(PreOpenVolume, oWriter)

        Return oOutputStream.ToArray
    End Function

    ''' <summary>
    ''' Reads each field in the builder's order with the plain read helpers. Unlike the trailing
    ''' fields of the strategy definition, none has a fallback default.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

        InitMessageData()

        Using oMessageStream As New BinaryReader(New MemoryStream(pbData))
            MarketID = ReadICEIntegerValue(oMessageStream)
            PreOpenPrice = ReadICELongValue(oMessageStream)
            DateTime = ReadICELongValue(oMessageStream)
            HasPreOpenVolume = ReadICEStringValue(oMessageStream, 1)
            PreOpenVolume = ReadICEIntegerValue(oMessageStream)
        End Using
    End Sub

    ''' <summary>
    ''' Writes the five values as attributes of one element named after the message type.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        'convert the message contents to XML for human readability
        Dim oXMLDoc As New XmlDocument
        Dim oMainNode As XmlNode = oXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        oXMLDoc.AppendChild(oMainNode)

        'record attributes
        SaveAttribute(oMainNode, "MarketID", MarketID)
        SaveAttribute(oMainNode, "PreOpenPrice", PreOpenPrice)
        SaveAttribute(oMainNode, "DateTime", DateTime)
        SaveAttribute(oMainNode, "HasPreOpenVolume", HasPreOpenVolume)
        SaveAttribute(oMainNode, "PreOpenVolume", PreOpenVolume)

        Return oMainNode.OuterXml
    End Function

#Region "ICEImpact message fields"
    Public PreOpenPrice As Long
    ''' <summary>
    ''' A timestamp stored as a raw long. This field's name hides System.DateTime inside this class,
    ''' so the type needs its full name here.
    ''' </summary>
    Public DateTime As Long
    Public HasPreOpenVolume As String
    Public PreOpenVolume As Integer
#End Region

End Class
