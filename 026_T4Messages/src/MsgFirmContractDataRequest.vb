' Requests a contract's data by unique, exchange and contract IDs plus a minimum expiry date, as a
' five-field binary record and a flat XML element. Writer and reader share one fixed layout with
' no version branches.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgFirmContractDataRequest
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public UniqueID As String
  Public ExchangeID As String
  Public ContractID As String
  Public MinExpiryDate As Integer

  Public Sub New()
    MyBase.New(T4.Messages.MessageType.FirmContractDataRequest, T4.Messages.MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Short, pbData As Byte())
    MyBase.New(T4.Messages.MessageType.FirmContractDataRequest, T4.Messages.MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
  End Sub

  Protected Overrides Sub InitMessageData()
    UniqueID = ""
    ExchangeID = ""
    ContractID = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim stm As New MemoryStream
    Dim wtr As New BinaryWriter(stm, System.Text.Encoding.UTF8)

    ' The leading short string is always written empty and its value is dropped on read; it must
    ' stay so the fields after it line up between writer and reader.
    WriteShortString(wtr, "")
    WriteShortString(wtr, UniqueID)
    WriteShortString(wtr, ExchangeID)
    WriteShortString(wtr, ContractID)
    ' MinExpiryDate is a plain Int32 read back by ReadInt32; InitMessageData leaves it at 0.
    wtr.Write(MinExpiryDate)

    Return stm.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData As Byte())
    Dim stm As New MemoryStream(pbData)
    Dim rdr As New BinaryReader(stm, System.Text.Encoding.UTF8)

    ReadShortString(rdr)
    UniqueID = ReadShortString(rdr)
    ExchangeID = ReadShortString(rdr)
    ContractID = ReadShortString(rdr)
    MinExpiryDate = rdr.ReadInt32

  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim Doc As New XmlDocument
    Dim Node As XmlNode = Doc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    Doc.AppendChild(Node)

    XMLUtil.SaveAttribute(Node, "UniqueID", UniqueID)
    XMLUtil.SaveAttribute(Node, "ExchangeID", ExchangeID)
    XMLUtil.SaveAttribute(Node, "ContractID", ContractID)
    ' The leading empty field has no XML attribute.
    XMLUtil.SaveAttribute(Node, "MinExpiryDate", MinExpiryDate)

    Return Node.OuterXml
  End Function
End Class
