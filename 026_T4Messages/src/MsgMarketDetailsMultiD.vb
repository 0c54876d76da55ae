' Carries a MsgMarketDetailsMulti in a compact form. The header fields go through the
' short-string, exchange-id and boolean helpers, and the child count and each child's length are
' written as 7-bit integers. Each child is re-encoded through MsgMarketDetailsD. ParseMessageBytes
' rebuilds a new MsgMarketDetailsMulti from that stream, and BuildMessageXML delegates to the
' wrapped message.
Option Strict On
Option Explicit On
Option Infer Off

Public Class MsgMarketDetailsMultiD
  Inherits Message
  Private Const mciMessageVersion As Short = 1S
  ''' <summary>
  ''' Must be set, either by the wrapping constructor or by parsing, before bytes or XML are built;
  ''' InitMessageData leaves it unset.
  ''' </summary>
  Public Message As MsgMarketDetailsMulti

  Public Sub New()
    MyBase.New(MessageType.MarketDetailsMultiD, MessageCategory.Depth, mciMessageVersion)
  End Sub
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketDetailsMultiD, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub
  Public Sub New(ByVal poMessage As MsgMarketDetailsMulti)
    MyBase.New(MessageType.MarketDetailsMultiD, MessageCategory.Depth, mciMessageVersion)
    Message = poMessage
  End Sub

  Protected Overrides Sub InitMessageData()

  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMS As New System.IO.MemoryStream
    Dim loBW As New System.IO.BinaryWriter(loMS, System.Text.Encoding.UTF8)

    WriteShortString(loBW, Message.FilterID)
    WriteExchangeID(loBW, Message.ExchangeID)
    WriteShortString(loBW, Message.ContractID)
    WriteBoolean(loBW, Message.Expired)

    T4.Messages.Message.Write7BitInt(loBW, Me.Message.Count)

    ' Every child must be a MsgMarketDetails, because the loop variable's type forces that cast at
    ' run time.
    For Each loMsg As MsgMarketDetails In Me.Message
      Dim loMsgMarket As New MsgMarketDetailsD(loMsg)

      ' The length prefix lets the reader take exactly one child's bytes before decoding it.
      T4.Messages.Message.Write7BitInt(loBW, loMsgMarket.Bytes.Length)
      loBW.Write(loMsgMarket.Bytes)
    Next

    Return loMS.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loReadStream As New IO.MemoryStream(pbData)
    Dim loBR As New IO.BinaryReader(loReadStream, System.Text.Encoding.UTF8)

    Message = New MsgMarketDetailsMulti
    '' Read the global MsgMarketDetailsMulti values
    Message.FilterID = ReadShortString(loBR)
    Message.ExchangeID = ReadExchangeID(loBR)
    Message.ContractID = ReadShortString(loBR)
    Message.Expired = ReadBoolean(loBR)

    ' A count of zero gives -1, so the loop body never runs.
    Dim liCount As Integer = T4.Messages.Message.Read7BitInt(loBR) - 1
    '' Note that we need to read through the messages regardless
    For liIndex As Integer = 0 To liCount

      Dim liBytes As Integer = T4.Messages.Message.Read7BitInt(loBR)
      Dim loBytes() As Byte = loBR.ReadBytes(liBytes)
      ' This message's own MessageVersion is passed to each child decoder, and only the unwrapped
      ' MsgMarketDetails is kept in the rebuilt list.
      Dim loMsg As New MsgMarketDetailsD(MessageVersion, loBytes)
      Message.Add(loMsg.Message)

    Next

  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Return Message.ToXML
  End Function

End Class
