' Declares the abstract base for MIAX depth-of-market messages and the end-of-refresh message that
' closes a refresh sequence. Each subclass of the base reports one of the byte-sized type codes
' below. The end-of-refresh message serializes to exactly two bytes: its fixed request/response
' code, then the refresh type. Parsing reads them back in that same order.
Namespace MIAXOnyxAppV1

  <CLSCompliant(False)>
  Public MustInherit Class MsgMIAXDoM
    Inherits MsgMIAXOnyx

    ''' <summary>
    ''' Codes are stored as a Byte, so every value must stay within 0 to 255; EndOfMessages takes
    ''' the top value, 255.
    ''' </summary>
    Public Enum MIAXDoMMessageType As Byte
      SimpleInstrumentDefinition = 1
      ComplexInstrumentDefinition = 2
      SystemState = 3
      InstrumentTradingStatusNotification = 4
      AnticipatedOpeningPrice = 5
      SettlementPriceUpdate = 6
      OpenInterestUpdate = 7
      TotalVolumeUpdate = 8
      InstrumentClearMessage = 9
      AddOrderMessage = 10
      ModifyOrderMessage = 11
      DeleteOrderMessage = 12
      OrderExecutionMessage = 13
      TradeCancelMessage = 14
      TopOfMarketMessage = 15
      LastSaleMessage = 16
      EndOfMessages = &HFF
    End Enum

    Public Sub New(penMsgType As MessageType, penCatagory As MessageCategory)
      MyBase.New(penMsgType, penCatagory)
    End Sub

    Public Sub New(penMsgType As MessageType, penCatagory As MessageCategory, piMessageVersion As Short, pbData() As Byte)
      MyBase.New(penMsgType, penCatagory, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Each concrete subclass returns its own fixed code, so callers can switch on the DoM type
    ''' without a type check.
    ''' </summary>
    Public MustOverride ReadOnly Property DoMMessageType As MIAXDoMMessageType

  End Class


  ''' <summary>
  ''' End of Refresh Message
  ''' </summary>
  <CLSCompliant(False)>
  Public Class MsgMIAXEndOfRefresh
    Inherits MsgMIAXSesMApplicationData

    Public Sub New()
      MyBase.New(MessageType.MIAXOnyxEndOfRefresh, MessageCategory.Misc)

    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)
      MyBase.New(MessageType.MIAXOnyxEndOfRefresh, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
      Dim loMS As New IO.MemoryStream
      Dim loBW As New IO.BinaryWriter(loMS)
      ' The byte order here must match ParseMessageBytes: request/response code first, refresh
      ' type second.
      loBW.Write(CByte(RequestResponseType))
      loBW.Write(CByte(RefreshType))

      Return loMS.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
      Using loBR As New IO.BinaryReader(New IO.MemoryStream(pbData))
        ' The leading byte is the request/response code, which the property below fixes at
        ' EndOfRefresh, so it is read only to advance the stream.
        loBR.ReadByte()
        RefreshType = CType(loBR.ReadByte(), OnyxRefreshMessageType)
      End Using
    End Sub

    Protected Overrides Function BuildMessageXML() As String
      Dim loDoc As System.Xml.XmlDocument
      Dim loNode As System.Xml.XmlNode

      loDoc = New System.Xml.XmlDocument
      loNode = loDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")

      loDoc.AppendChild(loNode)

      SaveAttribute(loNode, "PacketType", PacketType.ToString)
      SaveAttribute(loNode, "RequestResponseType", RequestResponseType.ToString)
      SaveAttribute(loNode, "RefreshType", RefreshType.ToString)

      Return loNode.OuterXml
    End Function

    Public RefreshType As OnyxRefreshMessageType

    Public Overrides ReadOnly Property RequestResponseType As OnyxRequestResponseType
      Get
        Return OnyxRequestResponseType.EndOfRefresh
      End Get
    End Property

  End Class

End Namespace
