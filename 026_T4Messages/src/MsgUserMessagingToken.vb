' Carries one user's messaging registration: a Success flag, user, device and token strings, a key
' byte array, two ThreeState delivery settings and a ConfigJSON string. BuildMessageBytes writes
' them in declaration order. Strings use BinaryWriter's length-prefixed UTF-8 form, and the key is
' an Int32 length followed by its bytes. ParseMessageBytes reads the same order with no version
' branches, so every field must be present, and Using blocks dispose each stream, writer and
' reader.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgUserMessagingToken : Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public Success As Boolean
  Public UserID As String
  Public DeviceID As String
  Public MessagingToken As String
  Public MessagingPKey As Byte()
  Public DeliverPositionUpdates As ThreeState
  Public DeliverUserAlerts As ThreeState
  ''' <summary>
  ''' May be used to pass config data from server. Currently used for passing tLogix_Pull_First and tAutomation_Pull_First config info to tClient.
  ''' </summary>
  Public ConfigJSON As String

  Public Sub New()
    MyBase.New(MessageType.UserMessagingToken, MessageCategory.Automation, mciMessageVersion)
  End Sub
  Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(MessageType.UserMessagingToken, MessageCategory.Automation, piMessageVersion, mciMessageVersion, pbData)
  End Sub


  ''' <summary>
  ''' Every string starts empty and the key starts as an empty array. BinaryWriter.Write(String)
  ''' throws ArgumentNullException on Nothing, so these fields must not be set to Nothing before
  ''' building.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    Success = False
    UserID = ""
    DeviceID = ""
    MessagingToken = ""
    MessagingPKey = New Byte() {}
    ' Both delivery settings start as ThreeState.yes.
    DeliverPositionUpdates = ThreeState.yes
    DeliverUserAlerts = ThreeState.yes
    ConfigJSON = ""
  End Sub


  Protected Overrides Function BuildMessageBytes() As Byte()

    Dim laValues As Byte()
    Using loMemoryStream As New MemoryStream
      Using loWriter As New BinaryWriter(loMemoryStream, Encoding.UTF8)

        WriteBoolean(loWriter, Success)
        loWriter.Write(UserID)
        loWriter.Write(DeviceID)
        loWriter.Write(MessagingToken)
        ' An empty key is written as the four bytes 00 00 00 00 with nothing after it.
        loWriter.Write(MessagingPKey.Length)
        loWriter.Write(MessagingPKey, 0, MessagingPKey.Length)
        WriteInt(loWriter, DeliverPositionUpdates, IntSize.Byte)
        WriteInt(loWriter, DeliverUserAlerts, IntSize.Byte)
        loWriter.Write(ConfigJSON)

        laValues = loMemoryStream.ToArray
      End Using
    End Using

    BuildMessageBytes = laValues
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Using loMemoryStream As New MemoryStream(pbData)
      Using loBinaryReader As New BinaryReader(loMemoryStream, Encoding.UTF8)
        Success = ReadBoolean(loBinaryReader)
        ' ReadString consumes the 7-bit length prefix that Write(String) put before each string.
        UserID = loBinaryReader.ReadString
        DeviceID = loBinaryReader.ReadString
        MessagingToken = loBinaryReader.ReadString
        Dim lnCount As Integer = loBinaryReader.ReadInt32
        ' If fewer bytes remain than lnCount, ReadBytes returns a shorter array, and the reads
        ' that follow then throw EndOfStreamException.
        MessagingPKey = loBinaryReader.ReadBytes(lnCount)

        ' CType does not check that the byte is a defined ThreeState member.
        DeliverPositionUpdates = CType(ReadInt(loBinaryReader, IntSize.Byte), ThreeState)
        DeliverUserAlerts = CType(ReadInt(loBinaryReader, IntSize.Byte), ThreeState)
        ' ConfigJSON is read last, so a payload that ends before it throws EndOfStreamException.
        ConfigJSON = loBinaryReader.ReadString
      End Using
    End Using
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim lXMLdoc = New XmlDocument
    Dim lXMLNode As XmlNode
    lXMLNode = lXMLdoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    lXMLdoc.AppendChild(lXMLNode)
    XMLUtil.SaveAttribute(lXMLNode, "Success", Success)
    XMLUtil.SaveAttribute(lXMLNode, "UserID", UserID)
    XMLUtil.SaveAttribute(lXMLNode, "DeviceID", DeviceID)
    XMLUtil.SaveAttribute(lXMLNode, "MessagingToken", MessagingToken)
    XMLUtil.SaveAttribute(lXMLNode, "MessagingPKey", MessagingPKey)
    XMLUtil.SaveAttribute(lXMLNode, "DeliverPositionUpdates", DeliverPositionUpdates)
    XMLUtil.SaveAttribute(lXMLNode, "DeliverUserAlerts", DeliverUserAlerts)
    XMLUtil.SaveAttribute(lXMLNode, "ConfigJSON", ConfigJSON)

    Return lXMLNode.OuterXml
  End Function
End Class
