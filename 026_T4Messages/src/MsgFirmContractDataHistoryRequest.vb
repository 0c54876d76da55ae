' Asks for contract-data history of one firm and contract, limited by expiry and a start/end date
' range, with an option to return only the last record per expiry. The fields go out in a fixed
' order with the option flag last, so version 1 data, which lacks the flag, parses as the same
' prefix.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgFirmContractDataHistoryRequest
  Inherits Message

  ''' <summary>
  ''' Version 2 is the one with the trailing flag read in ParseMessageBytes.
  ''' </summary>
  Private Const mciMessageVersion As Short = 2

  Public FirmID As String
  Public UniqueID As String
  Public ExchangeID As String
  Public ContractID As String
  Public ExpiryDate As Integer
  Public StartDate As Date
  Public EndDate As Date
  Public LastRecordForEachExpiryOnly As Boolean

  Public Sub New()
    MyBase.New(T4.Messages.MessageType.FirmContractDataHistoryRequest, T4.Messages.MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Short, pbData As Byte())
    MyBase.New(T4.Messages.MessageType.FirmContractDataHistoryRequest, T4.Messages.MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
  End Sub

  ''' <summary>
  ''' ExpiryDate, StartDate, EndDate and the flag keep their type defaults: 0, Date.MinValue and
  ''' False.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    FirmID = ""
    UniqueID = ""
    ExchangeID = ""
    ContractID = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim stm As New MemoryStream
    Dim wtr As New BinaryWriter(stm, Encoding.UTF8)

    WriteShortString(wtr, Me.FirmID)
    WriteShortString(wtr, Me.UniqueID)
    WriteShortString(wtr, Me.ExchangeID)
    WriteShortString(wtr, Me.ContractID)
    wtr.Write(Me.ExpiryDate)
    ' Dates go out as Int64 ticks, so DateTime.Kind is not carried.
    wtr.Write(Me.StartDate.Ticks)
    wtr.Write(Me.EndDate.Ticks)
    WriteBoolean(wtr, Me.LastRecordForEachExpiryOnly)

    Return stm.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData As Byte())
    Dim stm As New MemoryStream(pbData)
    Dim rdr As New BinaryReader(stm, Encoding.UTF8)

    Me.FirmID = ReadShortString(rdr)
    Me.UniqueID = ReadShortString(rdr)
    Me.ExchangeID = ReadShortString(rdr)
    Me.ContractID = ReadShortString(rdr)
    Me.ExpiryDate = rdr.ReadInt32
    Me.StartDate = New Date(rdr.ReadInt64)
    Me.EndDate = New Date(rdr.ReadInt64)
    ' Version 1 data stops after EndDate, so the flag is set to False rather than read.
    If Me.MessageVersion > 1 Then
      Me.LastRecordForEachExpiryOnly = ReadBoolean(rdr)
    Else
      Me.LastRecordForEachExpiryOnly = False
    End If
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim Doc As New XmlDocument
    Dim Node As XmlNode = Doc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    Doc.AppendChild(Node)

    XMLUtil.SaveAttribute(Node, "FirmID", Me.FirmID)
    XMLUtil.SaveAttribute(Node, "UniqueID", Me.UniqueID)
    XMLUtil.SaveAttribute(Node, "ExchangeID", Me.ExchangeID)
    XMLUtil.SaveAttribute(Node, "ContractID", Me.ContractID)
    XMLUtil.SaveAttribute(Node, "ExpiryDate", Me.ExpiryDate.ToString)
    ' Date.ToString with no format follows the current culture, unlike the tick form used in the
    ' binary layout.
    XMLUtil.SaveAttribute(Node, "StartDate", Me.StartDate.ToString)
    XMLUtil.SaveAttribute(Node, "EndDate", Me.EndDate.ToString)
    XMLUtil.SaveAttribute(Node, "LastRecordForEachExpiryOnly", Me.LastRecordForEachExpiryOnly)

    Return Node.OuterXml
  End Function
End Class
