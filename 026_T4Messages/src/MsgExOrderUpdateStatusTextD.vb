' Carries the result of an exchange order update: a success flag, a reason text and the exchange's
' order ID, on top of the shared fields handled by MsgExOrderUpdateBaseD. An instance is created
' empty, decoded from received bytes, or converted from the Obsolete-marked
' MsgExOrderUpdateStatusText. BuildMessageBytes and ParseMessageBytes must walk the same order:
' the base section first, then Success, Reason and ExchangeOrderID. BuildMessageXML emits the same
' three values as attributes after the base attributes.
Imports System.Runtime.InteropServices
Imports T4
Imports System.Xml

Public Class MsgExOrderUpdateStatusTextD
  Inherits MsgExOrderUpdateBaseD

  'Version History
  'Version  MsgVersion2  Released:14-Nov-2012      Success and Reason messages deprecated in favor of ExchangeMessage
  Private Const mciMessageVersion As Int16 = 1

  ' Message Specifics
  Public Success As Boolean
  Public Reason As String
  Public ExchangeOrderID As String

  Public Sub New()
    MyBase.New(MessageType.ExOrderUpdateStatusTextD, mciMessageVersion)
  End Sub

  ''' <summary>
  ''' Decoding constructor: the received version and this class's own version both go to the base
  ''' together with the raw bytes.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
    MyBase.New(MessageType.ExOrderUpdateStatusTextD, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  <Obsolete("Not needed when all servers are running 4.7.15")>
  Public Sub New(ByVal poMessage As MsgExOrderUpdateStatusText)
    MyBase.New(MessageType.ExOrderUpdateStatusTextD, mciMessageVersion)
    ' CopyFrom is given the source message first, and the three specific fields are then copied
    ' one at a time, so a field added to this class must also be added to this list.
    Call CopyFrom(poMessage)
    Me.Success = poMessage.Success
    Me.Reason = poMessage.Reason
    Me.ExchangeOrderID = poMessage.ExchangeOrderID
  End Sub

  Protected Overrides Sub InitMessageData()
    Call MyBase.BaseInitMessageData()

    ' Defaults (as required)
    Reason = String.Empty
    ' Success is not reset and keeps the Boolean default of False; only the strings get an
    ' explicit empty value.
    ExchangeOrderID = String.Empty
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oMS As IO.MemoryStream = New IO.MemoryStream()
    Dim oBW As IO.BinaryWriter = New IO.BinaryWriter(oMS, System.Text.Encoding.UTF8)
    Call MyBase.BaseBuildMessageBytes(oBW)

    ' Written after the base section; ParseMessageBytes reads in exactly this order, so moving one
    ' line here without moving its counterpart shifts every later field.
    Message.WriteBoolean(oBW, Success)
    Message.WriteShortString(oBW, Reason)
    Message.WriteShortString(oBW, ExchangeOrderID)

    Return oMS.ToArray()
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
    Dim oMS As IO.MemoryStream = New IO.MemoryStream(pbData)
    Dim oBR As IO.BinaryReader = New IO.BinaryReader(oMS, System.Text.Encoding.UTF8)
    Call MyBase.BaseParseMessageBytes(oBR)

    Success = Message.ReadBoolean(oBR)
    Reason = ReadShortString(oBR)
    ExchangeOrderID = Message.ReadShortString(oBR)

  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim oXD As XmlDocument = New XmlDocument()
    Dim oXN As XmlNode = oXD.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    oXD.AppendChild(oXN)
    Call MyBase.BaseToXML(oXN)
    Call XMLUtil.SaveAttribute(oXN, "Success", Success)
    Call XMLUtil.SaveAttribute(oXN, "Reason", Reason)
    Call XMLUtil.SaveAttribute(oXN, "ExchangeOrderID", ExchangeOrderID)

    Return oXN.OuterXml
  End Function

End Class
