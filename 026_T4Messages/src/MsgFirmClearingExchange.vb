' States whether a clearing exchange is enabled for a firm, in the Account category. The firm ID
' and the clearing exchange go through the shared short-string helpers, and Enabled goes through
' the shared Boolean helper. ParseMessageBytes reads all three back in that same order. The XML
' form shows the three fields as attributes.
Option Explicit On
Option Strict On
Imports System.IO

Public Class MsgFirmClearingExchange
  Inherits Message
  Private Const mciMessageVersion As Int16 = 1

  Public FirmID As String
  Public ClearingExchange As String
  Public Enabled As Boolean

  Public Sub New()
    MyBase.New(MessageType.FirmClearingExchange, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
    MyBase.New(MessageType.FirmClearingExchange, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True)
  End Sub

  Protected Overrides Sub InitMessageData()
    FirmID = ""
    ClearingExchange = ""
    Enabled = False
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim loWriter As New BinaryWriter(loStream, System.Text.Encoding.UTF8)

    WriteShortString(loWriter, FirmID)
    WriteShortString(loWriter, ClearingExchange)
    ' The payload has no field tags, so this write order must match the read order in
    ' ParseMessageBytes exactly.
    WriteBoolean(loWriter, Enabled)

    Return loStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loStream As New MemoryStream(pbData)
    Dim loReader As New BinaryReader(loStream, System.Text.Encoding.UTF8)

    ' The firm ID is upper-cased on read; the clearing exchange keeps its case.
    FirmID = UCase(ReadShortString(loReader))
    ClearingExchange = ReadShortString(loReader)
    Enabled = ReadBoolean(loReader)
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim loXMLDoc As New Xml.XmlDocument
    Dim loRoot As Xml.XmlNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")

    loXMLDoc.AppendChild(loRoot)

    XMLUtil.SaveAttribute(loRoot, "FirmID", FirmID)
    XMLUtil.SaveAttribute(loRoot, "ClearingExchange", ClearingExchange)
    XMLUtil.SaveAttribute(loRoot, "Enabled", Enabled)

    Return loRoot.OuterXml
  End Function
End Class
