''' <summary>
''' Reports that a depth subscription was refused for a market, carrying the time, the market mode
''' and the Delayed flag. Its binary form is a fixed layout with no version checks: a leading
''' integer, then the fields, then a zero-filled tail. ParseMessageBytes must consume these in
''' exactly the order BuildMessageBytes writes them.
''' </summary>
Public Class MsgMarketDepthSubscribeReject
    Inherits MsgMarketBase

    Const mciMessageVersion As Short = 1

    Public Time As DateTime
    Public Mode As MarketMode
    Public Delayed As Boolean

    Public Sub New()
        MyBase.New(MessageType.MarketDepthSubscribeReject, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.MarketDepthSubscribeReject, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub

    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As New IO.MemoryStream
        Dim oWriter As New IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)
        ' The leading Int32 is always written as 1 and skipped on read.
        oWriter.Write(Convert.ToInt32(1))
        oWriter.Write(IfNull(MarketID, ""))
        ' Time travels as raw ticks, so the rebuilt Date keeps the tick count but not its Kind.
        oWriter.Write(Time.Ticks)
        oWriter.Write(Convert.ToInt32(Mode))
        ' Delayed is sent as an Int32, 1 for True and 0 for False, and any nonzero value reads
        ' back as True.
        oWriter.Write(Convert.ToInt32(Delayed))
        ' Nine Int32 zeros and one Int64 zero follow, 44 bytes in all, and the parser reads and
        ' discards them one for one.
        oWriter.Write(0)
        oWriter.Write(0)
        oWriter.Write(0)
        oWriter.Write(0)
        oWriter.Write(0)
        oWriter.Write(0)
        oWriter.Write(0)
        oWriter.Write(0)
        oWriter.Write(0)
        oWriter.Write(0L)
        Return oStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim oStream As New IO.MemoryStream(pbData)
        Dim oReader As New IO.BinaryReader(oStream, System.Text.Encoding.UTF8)
        oReader.ReadInt32()
        MarketID = oReader.ReadString()
        Time = New Date(oReader.ReadInt64)
        Mode = oReader.ReadInt32
        Delayed = oReader.ReadInt32 <> 0
        oReader.ReadInt32()
        oReader.ReadInt32()
        oReader.ReadInt32()
        oReader.ReadInt32()
        oReader.ReadInt32()
        oReader.ReadInt32()
        oReader.ReadInt32()
        oReader.ReadInt32()
        oReader.ReadInt32()
        oReader.ReadInt64()
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDocument As New Xml.XmlDocument
        Dim oParent As Xml.XmlNode = oDocument.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oDocument.AppendChild(oParent)
        SaveAttribute(oParent, "MarketID", MarketID)
        SaveAttribute(oParent, "MarketIdent", MarketIdent)
        SaveAttribute(oParent, "Time", Time.ToString)
        SaveAttribute(oParent, "Mode", Mode.ToString)
        SaveAttribute(oParent, "Delayed", Delayed)
        Return oParent.OuterXml
    End Function

End Class
