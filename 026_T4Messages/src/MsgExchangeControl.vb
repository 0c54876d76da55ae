' Carries a control request for an exchange driver: the driver, the requesting user and address,
' and a ControlType of Restart or Snapshot. The binary form is three length-prefixed UTF-8 strings
' followed by the control value, written through Write7BitInt. On read, that value is taken only
' from payloads at version 3 or later. The XML form lists the same four fields as attributes.
Option Explicit On
Option Strict On
Imports System.IO

Public Class MsgExchangeControl
  Inherits Message
  Public Enum ControlType
    Undefined = 0
    Restart = 1
    Snapshot = 2
  End Enum

  ''' <summary>
  ''' Payloads at version 3 or later end with the Control value; earlier ones stop after
  ''' UserAddress.
  ''' </summary>
  Private Const mciMessageVersion As Int16 = 3
  Public ExchangeDriverID As String
  Public UserID As String
  Public UserAddress As String
  ''' <summary>
  ''' Not set in InitMessageData, so it starts at Undefined (0) unless it is assigned or read from a
  ''' version 3 payload.
  ''' </summary>
  Public Control As ControlType
  Public Sub New()
    MyBase.New(MessageType.ExchangeControl, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
    MyBase.New(MessageType.ExchangeControl, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
  End Sub

  Protected Overrides Sub InitMessageData()
    ExchangeDriverID = ""
    UserID = ""
    UserAddress = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim loWriter As New BinaryWriter(loStream, System.Text.Encoding.UTF8)

    loWriter.Write(IfNull(ExchangeDriverID, ""))
    loWriter.Write(IfNull(UserID, ""))
    loWriter.Write(IfNull(UserAddress, ""))
    Write7BitInt(loWriter, Control)

    Return loStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loStream As New MemoryStream(pbData)
    Dim loReader As New BinaryReader(loStream, System.Text.Encoding.UTF8)

    ' Driver and user IDs are upper-cased on read; UserAddress keeps its case.
    ExchangeDriverID = UCase(loReader.ReadString)
    UserID = UCase(loReader.ReadString)
    UserAddress = loReader.ReadString

    If MessageVersion > 2 Then Control = CType(Read7BitInt(loReader), ControlType)
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim loXMLDoc As New Xml.XmlDocument
    Dim loRoot As Xml.XmlNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")

    loXMLDoc.AppendChild(loRoot)

    XMLUtil.SaveAttribute(loRoot, "ExchangeDriverID", ExchangeDriverID)
    XMLUtil.SaveAttribute(loRoot, "UserID", UserID)
    XMLUtil.SaveAttribute(loRoot, "UserAddress", UserAddress)
    XMLUtil.SaveAttribute(loRoot, "Control", Control.ToString)

    Return loRoot.OuterXml
  End Function
End Class
