' Holds one user's ID, two Int64 update values, a Status and a DueToConnection flag, followed by
' the part managed by the MessageArray base. Init, Build and Parse each handle that base part
' through the matching Base call. Build and Parse both put the class's own fields first and the
' base part after them, so the two must keep the same sequence.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgAutomationUserSnapshot : Inherits MessageArray

  Public UserID As String
  Public LastUpdateRequested As Long
  Public LastUpdateSupplied As Long
  Public Status As AutomationUserStatus
  Public DueToConnection As Boolean

  Public Sub New()
    MyBase.New(MessageType.AutomationUserSnapshot, MessageCategory.Order)
  End Sub

	Public Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(MessageType.AutomationUserSnapshot, MessageCategory.Order, piMessageVersion, pbData)
	End Sub

  Protected Overrides Sub InitMessageData()
    ' Only UserID is reset here; the other own fields keep their .NET defaults (0 and False) on a
    ' new message.
    BaseInitMessageData()
    UserID = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()

    Dim loMemoryStream As New MemoryStream
    Dim loWriter As New BinaryWriter(loMemoryStream, Encoding.UTF8)

    WriteShortString(loWriter, UserID)
    loWriter.Write(LastUpdateRequested)
    loWriter.Write(LastUpdateSupplied)
    ' Status is written at IntSize.Byte and ParseMessageBytes reads it at the same size; the two
    ' widths must change together.
    WriteInt(loWriter, Status, IntSize.Byte)
    WriteBoolean(loWriter, DueToConnection)

    ' The base part is appended after DueToConnection, which is exactly where ParseMessageBytes
    ' calls BaseParseMessageBytes.
    BaseBuildMessageBytes(loWriter)

    Return loMemoryStream.ToArray

  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

    Dim loMemoryStream As New MemoryStream(pbData)
    Dim loBinaryReader As New BinaryReader(loMemoryStream, Encoding.UTF8)

    UserID = ReadShortString(loBinaryReader)
    LastUpdateRequested = loBinaryReader.ReadInt64
    LastUpdateSupplied = loBinaryReader.ReadInt64
    Status = ReadInt(loBinaryReader, IntSize.Byte)
    DueToConnection = ReadBoolean(loBinaryReader)

    BaseParseMessageBytes(loBinaryReader)

  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim lXMLdoc = New XmlDocument
    Dim lXMLNode As XmlNode
    lXMLNode = lXMLdoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    lXMLdoc.AppendChild(lXMLNode)

    ' The XML attribute is named AutomationUserID rather than UserID, so anything reading the XML
    ' must use that name.
    XMLUtil.SaveAttribute(lXMLNode, "AutomationUserID", UserID)
    XMLUtil.SaveAttribute(lXMLNode, "LastUpdateRequested", LastUpdateRequested.ToString)
    XMLUtil.SaveAttribute(lXMLNode, "LastUpdateSupplied", LastUpdateSupplied.ToString)
    XMLUtil.SaveAttribute(lXMLNode, "Status", Status.ToString)
    XMLUtil.SaveAttribute(lXMLNode, "DueToConnection", DueToConnection.ToString)
    ListToXML(lXMLNode)

    Return lXMLNode.OuterXml
  End Function

End Class
