''' <summary>
''' Requests the market data of one contract for a trade date. The exchange ID, contract ID,
''' trade-date ticks and request ID are written in that order, with the strings length-prefixed by
''' BinaryWriter. ParseMessageBytes reads them back in the same order, with no version branch.
''' </summary>
Public Class MsgChartContractDataRequest

    Inherits MsgChartDataRequestBase

#Region " Constants "
    Const mciMessageVersion As Short = 1
#End Region

#Region " Public Message Data "
    ''' <summary>
    ''' InitMessageData does not set this, so a new message holds the Date default, which
    ''' BuildMessageBytes writes as 0 ticks.
    ''' </summary>
    Public TradeDate As Date
#End Region

#Region " Constructor "
    Public Sub New()
        MyBase.New(MessageType.ChartContractDataRequest, MessageCategory.Misc, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ChartContractDataRequest, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub
#End Region

#Region " Message Handling Methods "
    Protected Overrides Sub InitMessageData()
        ExchangeID = String.Empty
        ContractID = String.Empty
        RequestID = String.Empty
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim olMS As New IO.MemoryStream
        Dim olWriter As New IO.BinaryWriter(olMS, Text.Encoding.UTF8)
        ' Strings pass through Message.IfNull before Write, which would throw on Nothing; the
        ' request ID comes after the date, not with the other IDs.
        olWriter.Write(Message.IfNull(ExchangeID, ""))
        olWriter.Write(Message.IfNull(ContractID, ""))
        olWriter.Write(TradeDate.Ticks)
        olWriter.Write(Message.IfNull(RequestID, ""))
        Return olMS.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim olMS As New IO.MemoryStream(pbData)
        Dim olReader As New IO.BinaryReader(olMS, Text.Encoding.UTF8)
        ExchangeID = olReader.ReadString
        ContractID = olReader.ReadString
        TradeDate = New Date(olReader.ReadInt64)
        RequestID = olReader.ReadString
    End Sub
    Protected Overrides Function BuildMessageXML() As String
        Dim olDoc As New Xml.XmlDocument
        Dim olRoot As Xml.XmlNode
        'Create root node
        olRoot = olDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        olDoc.AppendChild(olRoot)
        'Write attributes
        XMLUtil.SaveAttribute(olRoot, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(olRoot, "ContractID", ContractID)
        XMLUtil.SaveAttribute(olRoot, "TradeDate", TradeDate.ToString)
        XMLUtil.SaveAttribute(olRoot, "RequestID", RequestID)
        ' MostRecentAllowedTime is inherited and appears only in the XML; the byte layout does not
        ' carry it.
        XMLUtil.SaveAttribute(olRoot, "MostRecentAllowedTime", MostRecentAllowedTime.ToString)
        'Write
        Return olRoot.OuterXml
    End Function
#End Region

End Class
