' Carries no data beyond its message type: the binary payload is empty and the XML is a bare
' element named after the message type.
Option Explicit On
Option Strict On
Imports T4

Public Class MsgDUMMYOrderPullAll
  Inherits Message
  Private Const mciMessageVersion As Short = 1


'==========================================================================================
'=== Constructor
'==========================================================================================
  Public Sub New()
    MyBase.New(MessageType.DUMMYOrderPullAll, MessageCategory.Order, MsgDUMMYOrderPullAll.mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.DUMMYOrderPullAll, MessageCategory.Order, piMessageVersion, MsgDUMMYOrderPullAll.mciMessageVersion, pbData, True, False)
  End Sub

'==========================================================================================
'=== Hidden Methods
'==========================================================================================

  Protected Overrides Sub InitMessageData()
  End Sub

  ''' <summary>
  ''' Nothing is written to the stream, so this returns a zero-length array.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMS As New System.IO.MemoryStream
    Dim loWriter As New System.IO.BinaryWriter(loMS, System.Text.Encoding.UTF8)


    Return loMS.ToArray
  End Function

  ''' <summary>
  ''' A reader is created but nothing is consumed, so any bytes present are ignored.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loMS As New System.IO.MemoryStream(pbData)
    Dim loReader As New System.IO.BinaryReader(loMS, System.Text.Encoding.UTF8)

  End Sub

  ''' <summary>
  ''' The root element gets no attributes or children.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim loXMLDoc As New System.Xml.XmlDocument
    Dim loNode As System.Xml.XmlNode

    loNode = loXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
    loXMLDoc.AppendChild(loNode)


    Return loNode.OuterXml
  End Function
End Class
