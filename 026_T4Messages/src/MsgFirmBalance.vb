' Carries one firm's balance in the Account category. The payload is the firm ID, written with the
' shared short-string helper, followed by the balance as an 8-byte IEEE double. ParseMessageBytes
' reads the two back in that order, and the XML form has FirmID and Balance attributes.
Option Explicit On
Option Strict On
Imports System.IO
Public Class MsgFirmBalance
  Inherits Message

  Private Const mciMessageVersion As Int16 = 1
  Public FirmID As String
  ''' <summary>
  ''' Not reset in InitMessageData, so a new message starts at 0.0.
  ''' </summary>
  Public Balance As Double
  Public Sub New()
    MyBase.New(MessageType.FirmBalance, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
    MyBase.New(MessageType.FirmBalance, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True)
  End Sub

  Protected Overrides Sub InitMessageData()
    FirmID = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim loWriter As New BinaryWriter(loStream, System.Text.Encoding.UTF8)

    WriteShortString(loWriter, FirmID)
    loWriter.Write(Balance)

    Return loStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loStream As New MemoryStream(pbData)
    Dim loReader As New BinaryReader(loStream, System.Text.Encoding.UTF8)

    FirmID = ReadShortString(loReader)
    Balance = loReader.ReadDouble
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim loXMLDoc As New Xml.XmlDocument
    Dim loRoot As Xml.XmlNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")

    loXMLDoc.AppendChild(loRoot)

    XMLUtil.SaveAttribute(loRoot, "FirmID", FirmID)
    ' Double.ToString follows the current culture, so the decimal separator can differ between
    ' machines.
    XMLUtil.SaveAttribute(loRoot, "Balance", Balance.ToString)

    Return loRoot.OuterXml
  End Function
End Class
