' Asks for a strategy market to be created, carrying an identifier, the executing logins, the
' strategy's own market details and a list of leg market details. Each embedded MsgMarketDetails
' travels as a framed sub-message: its type as Int16, its version, an Int32 byte length and its
' own serialized bytes. ParseMessageBytes reads these frames back and rebuilds each detail through
' GetMessageFromMessageType. The XML form nests the details' own XML under the root in the same
' order, strategy first and then the legs.
Option Explicit On
Option Strict On
Imports System.IO
Imports System.Text

Public Class MsgExchangeCreateStrategyMarket
  Inherits Message
  Private Const mciMessageVersion As Int16 = 1

  Public SecurityCreationIdentifier As String
  Public ExecutingLogins As String
  ''' <summary>
  ''' Not set in InitMessageData; BuildMessageBytes and BuildMessageXML dereference it, so it must
  ''' be assigned before either runs.
  ''' </summary>
  Public StrategyMarketDetails As MsgMarketDetails
  Public LegMarketDetails As List(Of MsgMarketDetails)

  Public Sub New()
    MyBase.New(MessageType.ExchangeCreateStrategyMarket, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
    MyBase.New(MessageType.ExchangeCreateStrategyMarket, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
  End Sub

  Protected Overrides Sub InitMessageData()
    SecurityCreationIdentifier = ""
    ExecutingLogins = ""
    LegMarketDetails = New List(Of MsgMarketDetails)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim loWriter As New BinaryWriter(loStream, System.Text.Encoding.UTF8)

    WriteShortString(loWriter, SecurityCreationIdentifier)
    WriteShortString(loWriter, ExecutingLogins)

    ' Frame for one embedded message. ParseMessageBytes reads the type and version as two Int16
    ' values, then the length, then exactly that many bytes.
    loWriter.Write(CShort(StrategyMarketDetails.MessageType))
    loWriter.Write(StrategyMarketDetails.MessageVersion)
    loWriter.Write(StrategyMarketDetails.Bytes.Length)
    loWriter.Write(StrategyMarketDetails.Bytes)

    ' The leg count is written at IntSize.Byte width and read back at the same width in
    ' ParseMessageBytes.
    WriteInt(loWriter, LegMarketDetails.Count, IntSize.Byte)

    For Each loLegDetail As MsgMarketDetails In LegMarketDetails
      loWriter.Write(CShort(loLegDetail.MessageType))
      loWriter.Write(loLegDetail.MessageVersion)
      loWriter.Write(loLegDetail.Bytes.Length)
      loWriter.Write(loLegDetail.Bytes)
    Next

    Return loStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    LegMarketDetails = New List(Of MsgMarketDetails)
    Dim loStream As New IO.MemoryStream(pbData)
    Dim loReader As New IO.BinaryReader(loStream, System.Text.Encoding.UTF8)

    SecurityCreationIdentifier = ReadShortString(loReader)
    ExecutingLogins = ReadShortString(loReader)

    Dim lType As Short = loReader.ReadInt16
    Dim lVersion As Short = loReader.ReadInt16
    Dim llLength As Integer = loReader.ReadInt32
    Dim lbBytes() As Byte = loReader.ReadBytes(llLength)
    ' DirectCast throws InvalidCastException if the type code yields a message that is not a
    ' MsgMarketDetails.
    StrategyMarketDetails = DirectCast(GetMessageFromMessageType(lType, lVersion, lbBytes), MsgMarketDetails)

    ' The loop bound is read from the stream once, before the first leg frame, matching where
    ' BuildMessageBytes wrote the count.
    For liLoop As Int32 = 0 To ReadInt(loReader, IntSize.Byte) - 1
      lType = loReader.ReadInt16
      lVersion = loReader.ReadInt16
      llLength = loReader.ReadInt32
      lbBytes = loReader.ReadBytes(llLength)
      Dim lLegDetails As MsgMarketDetails = DirectCast(GetMessageFromMessageType(lType, lVersion, lbBytes), MsgMarketDetails)
      LegMarketDetails.Add(lLegDetails)
    Next

  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim loXMLDoc As New Xml.XmlDocument
    Dim loRoot As Xml.XmlNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")

    loXMLDoc.AppendChild(loRoot)

    XMLUtil.SaveAttribute(loRoot, "SecurityCreationIdentifier", SecurityCreationIdentifier)
    XMLUtil.SaveAttribute(loRoot, "ExecutingLogins", ExecutingLogins)

    ' Each detail's XML goes on its own line, and the whole text is assigned as InnerXml, so it is
    ' parsed into child nodes of the root.
    Dim lsDetailXML As New StringBuilder
    lsDetailXML.AppendLine(StrategyMarketDetails.ToXML)
    For Each loLegDetail As MsgMarketDetails In LegMarketDetails
      lsDetailXML.AppendLine(loLegDetail.ToXML)
    Next
    loRoot.InnerXml = lsDetailXML.ToString
    Return loRoot.OuterXml
  End Function
End Class
