' Carries the pairing of a market's string id with its integer MarketIdent. They are written as a
' length-prefixed string followed by an Int32 and read back in that order. Unlike
' MsgMarketHighLowD, both values are always sent, even when MarketIdent is zero.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Xml
Public Class MsgMarketIdent
  Inherits MsgMarketBase
  Private Const mciMessageVersion As Short = 1S
  Public Sub New()
    MyBase.New(MessageType.MarketIdent, MessageCategory.Depth, mciMessageVersion)
  End Sub
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketIdent, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  Protected Overrides Sub InitMessageData()

  End Sub
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim MS As New IO.MemoryStream
    Dim BW As New IO.BinaryWriter(MS, System.Text.Encoding.UTF8)

    ' A Nothing MarketID is written as an empty string, so the reader always finds a string before
    ' the ident.
    BW.Write(IfNull(MarketID, ""))
    BW.Write(MarketIdent)
    Return MS.ToArray

  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim MS As New IO.MemoryStream(pbData)
    Dim BR As New IO.BinaryReader(MS, System.Text.Encoding.UTF8)

    MarketID = BR.ReadString
    MarketIdent = CType(BR.ReadInt32(), Integer)
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim xmldoc As New XmlDocument()
    Dim xmlelem As XmlNode = xmldoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    xmldoc.AppendChild(xmlelem)

    XMLUtil.SaveAttribute(xmlelem, "MarketID", MarketID)
    XMLUtil.SaveAttribute(xmlelem, "MarketIdent", MarketIdent.ToString)

    Return xmlelem.OuterXml
  End Function

End Class
