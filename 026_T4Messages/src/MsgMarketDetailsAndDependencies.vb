' Sends a collection of market-details messages as a single message.
' MsgMarketDetailsAndDependencies holds the markets, and MsgMarketDetailsAndDependenciesD turns
' that collection into bytes and back. Each market is encoded by MsgMarketDetailsD and framed by
' its version and byte length. The parser uses that frame to cut out each market's bytes and
' rebuild the market with the version it was written with.
Imports System.IO
Imports System.Text

Partial Public Class MsgMarketDetailsAndDependencies
  Inherits MessageArray

  Public Sub New()
    MyBase.New(MessageType.MarketDetailsAndDependencies, MessageCategory.Depth)
  End Sub
  Public Sub New(piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.MarketDetailsAndDependencies, MessageCategory.Depth, piMessageVersion, pbData)
  End Sub
  Protected Overrides Sub InitMessageData()
    BaseInitMessageData()
  End Sub

End Class

''' <summary>
''' Contains the dependant markets of a xSPR, like market maker markets,
''' or the legs of a spread with market IDs, but no ratios.
''' </summary>
''' <remarks>
''' Version 1: 2010-08, T4 6.9.0
''' </remarks>
Partial Public Class MsgMarketDetailsAndDependenciesD
  Inherits Message

  Private Const mciMessageVersion As Short = 1 ' current version
  Public Message As MsgMarketDetailsAndDependencies

  Public Sub New()
    MyBase.New(MessageType.MarketDetailsAndDependenciesD, MessageCategory.Depth, mciMessageVersion)
  End Sub
  Public Sub New(piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.MarketDetailsAndDependenciesD, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub
  Public Sub New(poMessage As MsgMarketDetailsAndDependencies)
    MyBase.New(MessageType.MarketDetailsAndDependenciesD, MessageCategory.Depth, mciMessageVersion)
    Message = poMessage
  End Sub

  Protected Overrides Sub InitMessageData()
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMemory As New MemoryStream()
    Dim loWriter As New BinaryWriter(loMemory, Encoding.UTF8)

    ' The layout is a count, then for each market a version, a length and that many bytes;
    ' ParseMessageBytes reads the same fields in the same order.
    Message.Write7BitInt(loWriter, Me.Message.Count)
    For Each loMarket As MsgMarketDetails In Message
      Dim loMarketMessage As New MsgMarketDetailsD(loMarket)
      Message.Write7BitInt(loWriter, loMarketMessage.MessageVersion)
      Message.Write7BitInt(loWriter, loMarketMessage.Bytes.Length)
      loWriter.Write(loMarketMessage.Bytes)
    Next
    Return loMemory.ToArray()
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim loMemory As New MemoryStream(pbData)
    Dim loReader As New BinaryReader(loMemory, Encoding.UTF8)
    Dim lnCount, lnIndex, lnMarketBytes As Integer
    Dim lnVersion As Short

    Message = New MsgMarketDetailsAndDependencies()
    ' One is subtracted because the loop bound is inclusive; a count of 0 gives 0 To -1, so no
    ' markets are read and the collection stays empty.
    lnCount = Message.Read7BitInt(loReader) - 1
    For lnIndex = 0 To lnCount
      lnVersion = Convert.ToInt16(Message.Read7BitInt(loReader))
      lnMarketBytes = Message.Read7BitInt(loReader)
      ' The length prefix limits the read to this market's bytes, which leaves the stream on the
      ' next market's version field.
      Dim lyMarketBytes As Byte() = loReader.ReadBytes(lnMarketBytes)
      Dim loMarket As New MsgMarketDetailsD(lnVersion, lyMarketBytes)
      Message.Add(loMarket.Message)
    Next
  End Sub
  Protected Overrides Function BuildMessageXML() As String
    Return Message.ToXML()
  End Function
End Class
