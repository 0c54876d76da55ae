' A marker message with no payload. It builds an empty byte array, reads nothing from any bytes it
' is given, and renders as an empty XML element named after its message type. Only its type,
' category and version carry meaning.
Option Explicit On
Option Strict On
Imports System.IO

Public Class MsgExchangeInstrumentComplete
  Inherits Message
  Private Const mciMessageVersion As Int16 = 1

  Public Sub New()
    MyBase.New(MessageType.ExchangeInstrumentComplete, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
    MyBase.New(MessageType.ExchangeInstrumentComplete, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
  End Sub

  Protected Overrides Sub InitMessageData()

  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim loWriter As New BinaryWriter(loStream, System.Text.Encoding.UTF8)

    ' Nothing is written, so the returned array is always zero-length.
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Any bytes passed in are ignored.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loStream As New MemoryStream(pbData)
    Dim loReader As New BinaryReader(loStream, System.Text.Encoding.UTF8)

  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim loXMLDoc As New Xml.XmlDocument
    Dim loRoot As Xml.XmlNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")

    loXMLDoc.AppendChild(loRoot)

    ' The result is a single element with no attributes or children.
    Return loRoot.OuterXml
  End Function
End Class
