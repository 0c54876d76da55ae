''' <summary>
''' Asks for the consolidated chart data of one contract on one trade date and names the requesting
''' application. The three inherited IDs are written as short strings, followed by the trade date's
''' ticks and the application code. ParseMessageBytes reads them back in the same order, with no
''' version branches.
''' </summary>
Public Class MsgChartConsolidatedDataRequest

    Inherits MsgChartDataRequestBase

#Region " Constants "
    Const mciMessageVersion As Short = 1
#End Region

#Region " Public Message Data "
    ''' <summary>
    ''' Sent as Int64 ticks; the default Date.MinValue travels as 0.
    ''' </summary>
    Public TradeDate As Date
    Public RequestingApplication As ChartDataRequestApplication
#End Region

#Region " Constructor "
    Public Sub New()
        MyBase.New(MessageType.ChartConsolidatedDataRequest, MessageCategory.Misc, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ChartConsolidatedDataRequest, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub
#End Region

#Region " Message Handling Methods "
    Protected Overrides Sub InitMessageData()

        RequestID = String.Empty
        ExchangeID = String.Empty
        ContractID = String.Empty
        TradeDate = Date.MinValue
        RequestingApplication = ChartDataRequestApplication.Unspecified

    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim olMS As New IO.MemoryStream
        Dim olWriter As New IO.BinaryWriter(olMS, Text.Encoding.UTF8)

        ' These IDs use WriteShortString, unlike the BinaryWriter length-prefixed strings of the
        ' aggregated request, so neither message's parser can read the other's layout.
        Message.WriteShortString(olWriter, RequestID)
        Message.WriteShortString(olWriter, ExchangeID)
        Message.WriteShortString(olWriter, ContractID)
        olWriter.Write(TradeDate.Ticks)
        ' The application code is the last field and uses IntSize.Byte, matching the read in
        ' ParseMessageBytes.
        Message.WriteInt(olWriter, RequestingApplication, IntSize.Byte)

        Return olMS.ToArray

    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim olMS As New IO.MemoryStream(pbData)
        Dim olReader As New IO.BinaryReader(olMS, Text.Encoding.UTF8)

        RequestID = Message.ReadShortString(olReader)
        ExchangeID = Message.ReadShortString(olReader)
        ContractID = Message.ReadShortString(olReader)
        TradeDate = New Date(olReader.ReadInt64)
        ' The code goes into the enum without a range check; nothing is read after it, so any
        ' trailing bytes are ignored.
        RequestingApplication = Message.ReadInt(olReader, IntSize.Byte)

    End Sub
    Protected Overrides Function BuildMessageXML() As String

        Dim olDoc As New Xml.XmlDocument
        Dim olRoot As Xml.XmlNode

        'Create root node
        olRoot = olDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        olDoc.AppendChild(olRoot)

        XMLUtil.SaveAttribute(olRoot, "RequestID", RequestID)

        XMLUtil.SaveAttribute(olRoot, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(olRoot, "ContractID", ContractID)
        ' Culture-dependent ToString, so the XML text varies with machine settings.
        XMLUtil.SaveAttribute(olRoot, "TradeDate", TradeDate.ToString)
        XMLUtil.SaveAttribute(olRoot, "RequestingApplication", RequestingApplication.ToString)

        'Return
        Return olRoot.OuterXml

    End Function
#End Region

End Class
