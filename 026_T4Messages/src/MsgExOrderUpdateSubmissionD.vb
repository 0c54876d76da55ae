' Carries the result of an exchange order submission after the shared MsgExOrderUpdateBaseD
' fields: a success flag, a reason, the exchange order ID and a duration. An instance is created
' empty, decoded from received bytes with the sender's version, or converted from the
' Obsolete-marked MsgExOrderUpdateSubmission. The byte writer, the byte reader and the XML builder
' all handle the four specific fields in one fixed order after the base section.
Imports System.Xml
Imports T4

Public Class MsgExOrderUpdateSubmissionD
  Inherits MsgExOrderUpdateBaseD

  'Version History
  'Version  Released   3-Feb-2012         MsgVersion 1
  Private Const mciMessageVersion As Int16 = 1

  'Message Specifics
  Public Success As Boolean
  Public Reason As String
  Public ExchangeOrderID As String
  Public Duration As Integer

  Public Sub New()
    MyBase.New(MessageType.ExOrderUpdateSubmissionD, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
    MyBase.New(MessageType.ExOrderUpdateSubmissionD, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  <Obsolete("Not needed when all servers are running 4.7.15")>
  Public Sub New(ByVal poMessage As MsgExOrderUpdateSubmission)
    MyBase.New(MessageType.ExOrderUpdateSubmissionD, mciMessageVersion)
    ' The source message differs only in its wire format: its four specific fields map one to one
    ' onto the fields here.
    Call CopyFrom(poMessage)
    Me.Success = poMessage.Success
    Me.Reason = poMessage.Reason
    Me.ExchangeOrderID = poMessage.ExchangeOrderID
    Me.Duration = poMessage.Duration
  End Sub


  Protected Overrides Sub InitMessageData()
    ' Defaults (as required)
    Call MyBase.BaseInitMessageData()

    ' Duration is not reset and keeps the Integer default of 0, and Success keeps False.
    Reason = String.Empty
    ExchangeOrderID = String.Empty

  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oMS As New IO.MemoryStream
    Dim oBW As New IO.BinaryWriter(oMS, System.Text.Encoding.UTF8)

    Call MyBase.BaseBuildMessageBytes(oBW)

    Message.WriteBoolean(oBW, Success)
    Message.WriteShortString(oBW, Reason)
    Message.WriteShortString(oBW, ExchangeOrderID)
    ' Duration is last on the wire, so its encoding could change without moving any earlier field.
    Message.Write7BitInt(oBW, Duration)

    Return oMS.ToArray()

  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim oMS As New IO.MemoryStream(pbData)
    Dim oBR As New IO.BinaryReader(oMS, System.Text.Encoding.UTF8)

    Call MyBase.BaseParseMessageBytes(oBR)
    ' Must stay in lockstep with BuildMessageBytes: the base section, then Success, Reason,
    ' ExchangeOrderID and Duration.
    Success = Message.ReadBoolean(oBR)
    Reason = Message.ReadShortString(oBR)
    ExchangeOrderID = Message.ReadShortString(oBR)
    Duration = Message.Read7BitInt(oBR)

  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim oXD As New XmlDocument()
    Dim oXN As XmlNode = oXD.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")

    oXD.AppendChild(oXN)
    Call MyBase.BaseToXML(oXN)
    Call XMLUtil.SaveAttribute(oXN, "Success", Success)
    Call XMLUtil.SaveAttribute(oXN, "Reason", Reason)
    Call XMLUtil.SaveAttribute(oXN, "ExchangeOrderID", ExchangeOrderID)
    Call XMLUtil.SaveAttribute(oXN, "Duration", Duration)

    Return oXN.OuterXml
  End Function

End Class
