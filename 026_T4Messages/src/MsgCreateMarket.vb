' Carries a client request to create a market, named by exchange, contract and market IDs plus a
' market reference, under the Order category. The parameterless constructor builds an outgoing
' message at version 1. The byte-array constructor hands received bytes and their version to the
' base Message, and this class supplies the overrides that fill, serialise and render the five
' public fields. The binary form is five length-prefixed UTF-8 strings, and their write order must
' stay identical to their read order.
Option Explicit On
Option Strict On

''' <summary>
''' Client (Application) to API - Request to create a market
''' </summary>
Public Class MsgCreateMarket
    Inherits Message

#Region "constants"
    Private Const mciMessageVersion As Short = 1
#End Region

#Region " Declarations "

    Public RequestID As String
    Public ExchangeID As String
    Public ContractID As String
    Public MarketID As String
    Public MarketRef As String

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.CreateMarket, T4.Messages.MessageCategory.Order, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.CreateMarket, T4.Messages.MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
    End Sub

#End Region

#Region " Property Data Storage "

    Protected Overrides Sub InitMessageData()

        ' A fresh GUID gives each request a distinct ID. Upper-casing it matches the upper-casing
        ' ParseMessageBytes applies, so the value survives a round trip unchanged.
        RequestID = System.Guid.NewGuid().ToString().ToUpper()
        ExchangeID = ""
        ContractID = ""
        MarketID = ""
        MarketRef = ""

    End Sub

#End Region

#Region " Message Data Handling "

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oMS As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oMS, System.Text.Encoding.UTF8)

        ' BinaryWriter.Write(String) puts the string's 7-bit encoded byte length in front of it,
        ' so an empty field costs one byte.
        oWriter.Write(RequestID)
        oWriter.Write(ExchangeID)
        oWriter.Write(ContractID)
        oWriter.Write(MarketID)
        oWriter.Write(MarketRef)

        Return oMS.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        ' This function should be called from the message constructor

        Dim oMS As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oMS, System.Text.Encoding.UTF8)

        RequestID = oReader.ReadString.ToUpper
        ExchangeID = oReader.ReadString
        ContractID = oReader.ReadString
        MarketID = oReader.ReadString
        MarketRef = oReader.ReadString

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim oDoc As New System.Xml.XmlDocument
        Dim oNode As System.Xml.XmlNode

        oNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "RequestID", RequestID)
        XMLUtil.SaveAttribute(oNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(oNode, "ContractID", ContractID)
        XMLUtil.SaveAttribute(oNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oNode, "MarketRef", MarketRef)

        Return oNode.OuterXml

    End Function

#End Region

End Class
