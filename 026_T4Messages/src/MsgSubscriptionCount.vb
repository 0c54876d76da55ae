''' <summary>
''' Message to distribute subscription counts to clients.
''' </summary>
Public Class MsgSubscriptionCount
  Inherits Message

#Region "Version History"
  'Version        Date         Reason
  '1              7/28/15      Initial
#End Region

  ''' <summary>
  ''' The payload has no version branches, so a layout change needs a new version number and
  ''' matching reads in ParseMessageBytes.
  ''' </summary>
  Const mciMessageVersion As Short = 1

#Region "Public Message Fields"
  Public Depth As Integer
  Public Trade As Integer
  Public MaxDepth As Integer
  Public MaxTrade As Integer
#End Region

  Public Sub New()
    MyBase.New(MessageType.SubscriptionCount, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.SubscriptionCount, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  ''' <summary>
  ''' Resets all fields to their default values.
  ''' </summary>
  ''' <Date>7/28/15 </Date>
  Protected Overrides Sub InitMessageData()

  End Sub

  ''' <summary>
  ''' Builds message byte array
  ''' </summary>
  ''' <returns>byte array</returns>
  ''' <Date>7/28/2016</Date>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMS As IO.MemoryStream = Nothing
    Dim loBW As IO.BinaryWriter = Nothing

    loMS = New IO.MemoryStream
    loBW = New IO.BinaryWriter(loMS, System.Text.Encoding.UTF8)

    ' Layout is four Int32 values in this fixed order, 16 bytes in all, little-endian; e.g.
    ' Depth = 3 starts the payload with 03 00 00 00.
    loBW.Write(Depth)
    loBW.Write(Trade)
    loBW.Write(MaxDepth)
    loBW.Write(MaxTrade)

    Return loMS.ToArray
  End Function

  ''' <summary>
  ''' Parses byte array and populate message fields
  ''' </summary>
  ''' <Date>7/28/15 </Date>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loMS As IO.MemoryStream = Nothing
    Dim loBR As IO.BinaryReader = Nothing

    loMS = New IO.MemoryStream(pbData)
    loBR = New IO.BinaryReader(loMS, System.Text.Encoding.UTF8)

    ' Read in the same order as BuildMessageBytes; a payload shorter than 16 bytes makes
    ' ReadInt32 throw EndOfStreamException.
    Depth = loBR.ReadInt32()
    Trade = loBR.ReadInt32()
    MaxDepth = loBR.ReadInt32()
    MaxTrade = loBR.ReadInt32()
  End Sub

  ''' <summary>
  ''' Return the XML representation of this messages
  ''' </summary>
  ''' <Date>7/28/15 </Date>
  Protected Overrides Function BuildMessageXML() As String
    Dim loXMLDoc As New System.Xml.XmlDocument
    Dim loXMLParent As Xml.XmlNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
    loXMLDoc.AppendChild(loXMLParent)

    SaveAttribute(loXMLParent, "Depth", Depth)
    SaveAttribute(loXMLParent, "Trade", Trade)
    SaveAttribute(loXMLParent, "MaxDepth", MaxDepth)
    SaveAttribute(loXMLParent, "MaxTrade", MaxTrade)

    Return loXMLParent.OuterXml
  End Function

End Class
