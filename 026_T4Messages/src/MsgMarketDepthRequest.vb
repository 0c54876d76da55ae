''' <summary>
''' Carries a request for one market's depth. BuildMessageBytes writes MarketID and the Delayed
''' flag, ParseMessageBytes reads them back in the same order, and BuildMessageXML renders both as
''' attributes of a single element named after the message type.
''' </summary>
Public Class MsgMarketDepthRequest
    Inherits MsgMarketBase

    Const mciMessageVersion As Short = 2

    Public Delayed As Boolean

    Public Sub New()
        MyBase.New(MessageType.MarketDepthRequest, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.MarketDepthRequest, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub

    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As New IO.MemoryStream
        Dim oWriter As New IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)
        ' A Nothing MarketID is written as an empty string, so the length-prefixed string the
        ' reader expects is always present.
        oWriter.Write(IfNull(MarketID, ""))
        WriteBoolean(oWriter, Delayed)
        Return oStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim oStream As New IO.MemoryStream(pbData)
        Dim oReader As New IO.BinaryReader(oStream, System.Text.Encoding.UTF8)
        MarketID = oReader.ReadString
        ' Delayed was added in version 2, so a version 1 payload ends after MarketID and is read
        ' as not delayed.
        If MessageVersion > 1 Then
            Delayed = ReadBoolean(oReader)
        Else
            Delayed = False
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDocument As New Xml.XmlDocument
        Dim oParent As Xml.XmlNode = oDocument.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oDocument.AppendChild(oParent)
        SaveAttribute(oParent, "MarketID", MarketID)
        SaveAttribute(oParent, "Delayed", Delayed)
        Return oParent.OuterXml
    End Function

End Class
