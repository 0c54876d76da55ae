''' <summary>
''' Holds one order-level depth message: header fields plus a repeating group of per-order updates,
''' all as raw strings, convertible to and from tag text, ASCII bytes and XML. InitMessageData
''' resets the header and empties the list. BuildMessageBytes writes the base header, four header
''' tags, an Orders count and then nine tags per order. ParseTag receives tags one at a time, opens
''' a new OrderUpdate on each symbolIndex and fills the newest entry with the tags that follow, so
''' symbolIndex must stay first in every block. BuildMessageXML writes the header as root attributes
''' and each order as an Update child.
''' </summary>
<Obsolete("Not needed after MDG segment change goes live near end of April, 2019", False)>
Public Class MsgOptiqMDGOrderUpdate
    Inherits MsgOptiqMDGApplicationBase

#Region " Member Variables "

    Public RebroadcastIndicator As String
    Public EMM As String
    Public EventTime As String
    ''' <summary>
    ''' Entries in parse or write order; InitMessageData replaces it with a new empty list.
    ''' </summary>
    Public OrderUpdates As List(Of OrderUpdate)

#End Region

#Region " Constructors / Destructors "

    Public Sub New()
        MyBase.New(MessageType.OptiqMDGOrderUpdate, MessageCategory.Depth)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.OptiqMDGOrderUpdate, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Overridden Functions "

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        ' MarketDataSequenceNumber is not declared in this class but is reset here along with the
        ' message's own header fields.
        MarketDataSequenceNumber = sEmptyField
        RebroadcastIndicator = sEmptyField
        EMM = sEmptyField
        EventTime = sEmptyField
        OrderUpdates = New List(Of OrderUpdate)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sMessage As Text.StringBuilder = New Text.StringBuilder

        sMessage.Append(BaseBuildMessage)
        AddTag(sMessage, "mDSeqNum", Me.MarketDataSequenceNumber)
        AddTag(sMessage, "rebroadcastIndicator", Me.RebroadcastIndicator)
        AddTag(sMessage, "eMM", Me.EMM)
        AddTag(sMessage, "eventTime", Me.EventTime)
        ' An empty list writes neither the Orders count nor any block, so a parsed copy also ends
        ' empty.
        If Me.OrderUpdates.Count > 0 Then
            AddTag(sMessage, "Orders", CStr(Me.OrderUpdates.Count))
            For Each oUpdate As OrderUpdate In Me.OrderUpdates
                ' symbolIndex must lead each block, since ParseTag opens a new entry on it. For
                ' example, three orders write Orders=3 followed by three nine-tag blocks, and
                ' parsing fills entries 0, 1 and 2.
                AddTag(sMessage, "symbolIndex", oUpdate.SymbolIndex)
                AddTag(sMessage, "actionType", oUpdate.MarketDataActionType)
                AddTag(sMessage, "orderPriority", oUpdate.OrderPriority, True)
                AddTag(sMessage, "previousPriority", oUpdate.PreviousPriority, True)
                AddTag(sMessage, "orderType", oUpdate.OrderType, True)
                AddTag(sMessage, "orderPx", oUpdate.OrderPrice, True)
                AddTag(sMessage, "orderSide", oUpdate.OrderSide, True)
                AddTag(sMessage, "quantity", oUpdate.Quantity, True)
                AddTag(sMessage, "pegOffset", oUpdate.PegOffset, True)
            Next
        End If

        ' ASCII encoding replaces any non-ASCII character in a field with a question mark.
        Return System.Text.Encoding.ASCII.GetBytes(sMessage.ToString)
    End Function

    Protected Overrides Function ParseTag(piTag As Integer, psTagName As String, psValue As String) As Boolean
        Select Case psTagName
            Case "mDSeqNum"
                Me.MarketDataSequenceNumber = psValue
            Case "rebroadcastIndicator"
                Me.RebroadcastIndicator = psValue
            Case "eMM"
                Me.EMM = psValue
            Case "eventTime"
                Me.EventTime = psValue
            ' The count is ignored; the list length is simply the number of symbolIndex tags
            ' received.
            Case "Orders"
                ' Nothing to do yet...

            Case "symbolIndex"
                ' This would be the first "DataItem", so add a new "DataItem" to the collection...
                Me.OrderUpdates.Add(New OrderUpdate)
                ' Every other block tag writes to the last entry, so one arriving before the first
                ' symbolIndex would index -1 and throw.
                Me.OrderUpdates(Me.OrderUpdates.Count - 1).SymbolIndex = psValue
            Case "actionType"
                ' If a block repeats a tag, the later value overwrites the earlier one on the same
                ' entry.
                Me.OrderUpdates(Me.OrderUpdates.Count - 1).MarketDataActionType = psValue
            Case "orderPriority"
                Me.OrderUpdates(Me.OrderUpdates.Count - 1).OrderPriority = psValue
            Case "previousPriority"
                Me.OrderUpdates(Me.OrderUpdates.Count - 1).PreviousPriority = psValue
            Case "orderType"
                Me.OrderUpdates(Me.OrderUpdates.Count - 1).OrderType = psValue
            Case "orderPx"
                Me.OrderUpdates(Me.OrderUpdates.Count - 1).OrderPrice = psValue
            Case "orderSide"
                Me.OrderUpdates(Me.OrderUpdates.Count - 1).OrderSide = psValue
            Case "quantity"
                Me.OrderUpdates(Me.OrderUpdates.Count - 1).Quantity = psValue
            Case "pegOffset"
                Me.OrderUpdates(Me.OrderUpdates.Count - 1).PegOffset = psValue

            Case Else
                ' Unexpected tags with empty values are dropped silently; non-empty ones raise an
                ' email trace keyed on tag number and name, with Per.Day as its period.
                If Not String.IsNullOrEmpty(psValue) Then
                    Tracing.EmailTraceOnce(Per.Day, $"MsgOptiqMDGOrderUpdate.ParseTag(), Tag={piTag}, TagName={psTagName}", "MsgOptiqMDGOrderUpdate.ParseTag(), Tag={0}, TagName={1}, Value={2} not expected for this message.", piTag, psTagName, psValue)
                End If
        End Select

        ' Always True, including for unexpected tags, so the caller keeps parsing.
        Return True
    End Function

    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As System.Xml.XmlDocument = New Xml.XmlDocument
        Dim oXmlNode As System.Xml.XmlNode = oXmlDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXmlDoc.AppendChild(oXmlNode)

        ' Base attributes go on the root first, followed by this message's four header values.
        SaveBaseAttributes(oXmlNode)
        XMLUtil.SaveAttribute(oXmlNode, NameOf(MarketDataSequenceNumber), MarketDataSequenceNumber)
        XMLUtil.SaveAttribute(oXmlNode, NameOf(RebroadcastIndicator), RebroadcastIndicator)
        XMLUtil.SaveAttribute(oXmlNode, NameOf(EMM), EMM)
        XMLUtil.SaveAttribute(oXmlNode, NameOf(EventTime), EventTime)

        ' One Update child per entry, in list order, carrying all nine order fields as attributes.
        For Each oUpdate As OrderUpdate In Me.OrderUpdates
            Dim oSubNode As Xml.XmlNode = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, "Update", "")
            oXmlNode.AppendChild(oSubNode)
            XMLUtil.SaveAttribute(oSubNode, NameOf(OrderUpdate.SymbolIndex), oUpdate.SymbolIndex)
            XMLUtil.SaveAttribute(oSubNode, NameOf(OrderUpdate.MarketDataActionType), oUpdate.MarketDataActionType)
            XMLUtil.SaveAttribute(oSubNode, NameOf(OrderUpdate.OrderPriority), oUpdate.OrderPriority)
            XMLUtil.SaveAttribute(oSubNode, NameOf(OrderUpdate.PreviousPriority), oUpdate.PreviousPriority)
            XMLUtil.SaveAttribute(oSubNode, NameOf(OrderUpdate.OrderType), oUpdate.OrderType)
            XMLUtil.SaveAttribute(oSubNode, NameOf(OrderUpdate.OrderPrice), oUpdate.OrderPrice)
            XMLUtil.SaveAttribute(oSubNode, NameOf(OrderUpdate.OrderSide), oUpdate.OrderSide)
            XMLUtil.SaveAttribute(oSubNode, NameOf(OrderUpdate.Quantity), oUpdate.Quantity)
            XMLUtil.SaveAttribute(oSubNode, NameOf(OrderUpdate.PegOffset), oUpdate.PegOffset)
        Next

        Return oXmlNode.OuterXml
    End Function

#End Region

    Public Class OrderUpdate
        ''' <summary>
        ''' Each field starts as the literal text "nul" and keeps it until set, so an order missing
        ''' a tag is rebuilt and saved to XML with "nul" for that field.
        ''' </summary>
        Public SymbolIndex As String = "nul"
        Public MarketDataActionType As String = "nul"
        Public OrderPriority As String = "nul"
        Public PreviousPriority As String = "nul"
        Public OrderType As String = "nul"
        Public OrderPrice As String = "nul"
        Public OrderSide As String = "nul"
        Public Quantity As String = "nul"
        Public PegOffset As String = "nul"
    End Class

End Class
