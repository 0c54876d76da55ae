' Carries one user ID and a Boolean Load flag. BuildMessageBytes writes the ID with
' WriteShortString and then the flag as one byte. ParseMessageBytes reads them back in that same
' order, and BuildMessageXML renders both as attributes. The byte form has no field tags, so any
' change to the field order must be made in both methods.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgAutomationUserLoad : Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public UserID As String
  Public Load As Boolean

  Public Sub New()
    MyBase.New(MessageType.AutomationUserLoad, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(MessageType.AutomationUserLoad, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    UserID = ""
    ' Load starts as True, so a message sent without setting it carries True.
    Load = True
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()

    Dim loMemoryStream As New MemoryStream
    Dim loWriter As New BinaryWriter(loMemoryStream, Encoding.UTF8)

    WriteShortString(loWriter, UserID)
    loWriter.Write(Load)

    Return loMemoryStream.ToArray

  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

    Dim loMemoryStream As New MemoryStream(pbData)
    Dim loBinaryReader As New BinaryReader(loMemoryStream, Encoding.UTF8)

    ' Only the parsed side is upper-cased: "abc" sent arrives as "ABC", while BuildMessageBytes
    ' sends UserID unchanged.
    UserID = UCase(ReadShortString(loBinaryReader))
    Load = loBinaryReader.ReadBoolean

  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim lXMLdoc = New XmlDocument
    Dim lXMLNode As XmlNode
    lXMLNode = lXMLdoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    lXMLdoc.AppendChild(lXMLNode)

    XMLUtil.SaveAttribute(lXMLNode, "UserID", UserID)
    XMLUtil.SaveAttribute(lXMLNode, "Load", Load)

    Return lXMLNode.OuterXml
  End Function
End Class
