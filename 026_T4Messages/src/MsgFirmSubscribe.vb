' Carries a subscribe or unsubscribe request for one firm: its ID and a single flag. The request
' is converted to a binary payload of those two fields, read back in the same order, and also
' rendered as one XML element with matching attributes.
Imports System.IO
Imports System.Text
Imports System.Xml

'-----------------------------------------------------------------------------------------------------------------------
Public Class MsgFirmSubscribe
  Inherits Message

#Region "Member Variables"

  ''' <summary>
  ''' Passed to the base constructor as the current layout version; the payload has one layout, so
  ''' the parser never checks the version.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public FirmID As String 'Short String
  Public Subscribe As Boolean

#End Region

#Region " Infrastructure "

  Public Sub New()
    MyBase.New(MessageType.FirmSubscribe, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(MessageType.FirmSubscribe, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    FirmID = ""
    Subscribe = False
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()

    Dim loStream As New MemoryStream()
    Dim loWriter As New BinaryWriter(loStream, Encoding.UTF8)

    ' Binary layout: FirmID as a short string, then Subscribe as a boolean; ParseMessageBytes must
    ' read them in this order.
    WriteShortString(loWriter, Me.FirmID)
    WriteBoolean(loWriter, Me.Subscribe)

    Return loStream.ToArray()

  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

    Dim loStream As New MemoryStream(pbData)
    Dim loReader As New BinaryReader(loStream, Encoding.UTF8)

    ' Unlike the snapshot parser, this one keeps FirmID's case exactly as received.
    Me.FirmID = ReadShortString(loReader)
    Me.Subscribe = ReadBoolean(loReader)

  End Sub

  Protected Overrides Function BuildMessageXML() As String

    Dim loDoc As New XmlDocument
    Dim loNode As XmlNode : loNode = loDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    loDoc.AppendChild(loNode)

    XMLUtil.SaveAttribute(loNode, "FirmID", Me.FirmID)
    XMLUtil.SaveAttribute(loNode, "Subscribe", Me.Subscribe)

    Return loNode.OuterXml

  End Function

#End Region

End Class
