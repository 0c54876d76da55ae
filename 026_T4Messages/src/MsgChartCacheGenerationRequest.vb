''' <summary>
''' Carries one cache generation timestamp, as a single Int64 tick count in the bytes and as a
''' CurrentGeneration attribute in the XML.
''' </summary>
Public Class MsgChartCacheGenerationRequest

    Inherits Message

#Region " Constants "
    Const mciMessageVersion As Short = 1
#End Region

#Region " Public Message Data "
    ''' <summary>
    ''' Defaults to Date.MinValue, which goes on the wire as 0 ticks.
    ''' </summary>
    Public CurrentGeneration As Date
#End Region

#Region " Constructor "
    Public Sub New()
        MyBase.New(MessageType.ChartCacheGenerationRequest, MessageCategory.Misc, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        ' ParseMessageBytes makes no version test, so every version is read as the single tick
        ' value.
        MyBase.New(MessageType.ChartCacheGenerationRequest, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub
#End Region

#Region " Message Handling Methods "
    Protected Overrides Sub InitMessageData()
        CurrentGeneration = Date.MinValue
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim olMS As New IO.MemoryStream
        Dim olWriter As New IO.BinaryWriter(olMS, Text.Encoding.UTF8)
        ' The whole payload is eight bytes: the Int64 ticks of CurrentGeneration.
        olWriter.Write(CurrentGeneration.Ticks)
        Return olMS.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim olMS As New IO.MemoryStream(pbData)
        Dim olReader As New IO.BinaryReader(olMS, Text.Encoding.UTF8)
        ' A payload shorter than eight bytes raises EndOfStreamException; the Date's Kind is not
        ' restored.
        CurrentGeneration = New Date(olReader.ReadInt64)
    End Sub
    Protected Overrides Function BuildMessageXML() As String
        Dim olDoc As New Xml.XmlDocument
        Dim olRoot As Xml.XmlNode
        'Create root node
        olRoot = olDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        olDoc.AppendChild(olRoot)
        'Write attributes
        XMLUtil.SaveAttribute(olRoot, "CurrentGeneration", CurrentGeneration)
        'Return
        Return olRoot.OuterXml
    End Function
#End Region

End Class
