' Carries a submission result for an exchange order on top of the MsgExOrderUpdateBaseD fields. It
' holds the volume, optional limit and stop prices, time and price types, the exchange order ID,
' and the working, fill and show volumes. An instance is created empty, decoded from bytes, or
' converted from the Obsolete-marked MsgExOrderUpdateSubmission2, whose tick fields are not
' carried over. The wire layout written by BuildMessageBytes differs from the declaration order,
' because Duration comes right after ExchangeOrderID. ParseMessageBytes mirrors that layout
' exactly, and BuildMessageXML uses the same order for its attributes.
Imports System.Xml
Imports T4

Public Class MsgExOrderUpdateSubmission2D
  Inherits MsgExOrderUpdateBaseD

  'Version History
  'Version Released  26-Dec-2011      T4MsgVersion 1
  Private Const mciMessageVersion As Int16 = 1

  'Message Specifics
  Public Success As Boolean
  Public Reason As String
  Public Volume As Integer
  ''' <summary>
  ''' Nullable, and serialised with the N variants of the price writer and reader rather than the
  ''' ones used for a non-nullable Price.
  ''' </summary>
  Public LimitPrice As Price?
  Public StopPrice As Price?
  Public TimeType As TimeType
  Public PriceType As PriceType
  Public ExchangeOrderID As String
  Public WorkingVolume As Integer
  Public TotalFillVolume As Integer
  Public MaxShow As Integer
  Public Duration As Integer


  Public Sub New()
    MyBase.New(MessageType.ExOrderUpdateSubmission2D, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
    MyBase.New(MessageType.ExOrderUpdateSubmission2D, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  <Obsolete("Not needed when all servers are running 4.7.15")>
  Public Sub New(ByVal poMessage As MsgExOrderUpdateSubmission2)
    MyBase.New(MessageType.ExOrderUpdateSubmission2D, mciMessageVersion)
    ' Only the nullable prices are copied from the source message; its LimitTicks and StopTicks
    ' have no counterpart in this class.
    Call CopyFrom(poMessage)
    Me.Success = poMessage.Success
    Me.Reason = poMessage.Reason
    Me.Volume = poMessage.Volume

    Me.LimitPrice = poMessage.LimitPrice
    Me.StopPrice = poMessage.StopPrice
    Me.TimeType = poMessage.TimeType
    Me.PriceType = poMessage.PriceType

    Me.ExchangeOrderID = poMessage.ExchangeOrderID

    Me.WorkingVolume = poMessage.WorkingVolume
    Me.TotalFillVolume = poMessage.TotalFillVolume
    Me.MaxShow = poMessage.MaxShow
    Me.Duration = poMessage.Duration

  End Sub


  Protected Overrides Sub InitMessageData()
    ' Defaults (as required)
    Call MyBase.BaseInitMessageData()

    Reason = String.Empty
    ' Volume, WorkingVolume, TotalFillVolume and MaxShow start at -1 rather than 0, while Duration
    ' gets no default and stays 0.
    Volume = -1
    ExchangeOrderID = String.Empty

    WorkingVolume = -1
    TotalFillVolume = -1
    MaxShow = -1

  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oMS As IO.MemoryStream = New IO.MemoryStream
    Dim oBW As IO.BinaryWriter = New IO.BinaryWriter(oMS, System.Text.Encoding.UTF8)
    Call MyBase.BaseBuildMessageBytes(oBW)

    Message.WriteBoolean(oBW, Success)
    Message.WriteShortString(oBW, Reason)
    Message.Write7BitInt(oBW, Volume)
    Message.Write7BitPriceN(oBW, LimitPrice)
    Message.Write7BitPriceN(oBW, StopPrice)
    ' Both enums are written at IntSize.Byte width, so their numeric values must lie within what
    ' one byte holds.
    Message.WriteInt(oBW, CInt(TimeType), Message.IntSize.Byte)
    Message.WriteInt(oBW, CInt(PriceType), Message.IntSize.Byte)
    Message.WriteShortString(oBW, ExchangeOrderID)

    ' Duration is declared last but goes on the wire before the three volume fields, and the
    ' reader follows this same order.
    Message.Write7BitInt(oBW, Duration)
    Message.Write7BitInt(oBW, WorkingVolume)
    Message.Write7BitInt(oBW, TotalFillVolume)
    Message.Write7BitInt(oBW, MaxShow)

    Return oMS.ToArray()

  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim oMS As IO.MemoryStream = New IO.MemoryStream(pbData)
    Dim oBR As IO.BinaryReader = New IO.BinaryReader(oMS, System.Text.Encoding.UTF8)
    Call MyBase.BaseParseMessageBytes(oBR)

    Success = Message.ReadBoolean(oBR)
    Reason = Message.ReadShortString(oBR)
    Volume = Message.Read7BitInt(oBR)
    LimitPrice = Message.Read7BitPriceN(oBR)
    StopPrice = Message.Read7BitPriceN(oBR)
    ' CType maps the byte straight back to the enum without checking that the value is a defined
    ' member.
    TimeType = CType(Message.ReadInt(oBR, Message.IntSize.Byte), T4.TimeType)
    PriceType = CType(Message.ReadInt(oBR, Message.IntSize.Byte), T4.PriceType)
    ExchangeOrderID = Message.ReadShortString(oBR)
    Duration = Message.Read7BitInt(oBR)
    WorkingVolume = Message.Read7BitInt(oBR)
    TotalFillVolume = Message.Read7BitInt(oBR)
    MaxShow = Message.Read7BitInt(oBR)

  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim oXD As XmlDocument = New XmlDocument()
    Dim oXN As XmlNode = oXD.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
    oXD.AppendChild(oXN)
    Call MyBase.BaseToXML(oXN)
    ' Success is passed as its ToString text, while the integer and price fields go to
    ' SaveAttribute unconverted.
    Call XMLUtil.SaveAttribute(oXN, "Success", Success.ToString())
    Call XMLUtil.SaveAttribute(oXN, "Reason", Reason)
    Call XMLUtil.SaveAttribute(oXN, "Volume", Volume)
    Call XMLUtil.SaveAttribute(oXN, "LimitPrice", LimitPrice)
    Call XMLUtil.SaveAttribute(oXN, "StopPrice", StopPrice)
    Call XMLUtil.SaveAttribute(oXN, "TimeType", TimeType.ToString)
    Call XMLUtil.SaveAttribute(oXN, "PriceType", PriceType.ToString)
    Call XMLUtil.SaveAttribute(oXN, "ExchangeOrderID", ExchangeOrderID)
    Call XMLUtil.SaveAttribute(oXN, "Duration", Duration)
    Call XMLUtil.SaveAttribute(oXN, "WorkingVolume", WorkingVolume)
    Call XMLUtil.SaveAttribute(oXN, "TotalFillVolume", TotalFillVolume)
    Call XMLUtil.SaveAttribute(oXN, "MaxShow", MaxShow)

    Return oXN.OuterXml
  End Function

End Class
