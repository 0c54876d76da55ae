''' <summary>
''' Holds one depth message whose header fields and repeating group of per-symbol updates are all
''' kept as raw strings, and converts it to and from tag text, ASCII bytes and XML. InitMessageData
''' resets the header and empties the list. BuildMessageBytes writes the base header, four header
''' tags, a count and one tag block per update. ParseTag rebuilds the list one tag at a time by
''' opening a new MarketUpdate on each updateType. For that reason, the block order it expects must
''' match what BuildMessageBytes writes.
''' </summary>
Public Class MsgOptiqMDGMarketUpdate
    Inherits MsgOptiqMDGApplicationBase

#Region " Member Variables "

    Public RebroadcastIndicator As String
    Public EMM As String
    Public EventTime As String
    ''' <summary>
    ''' Entries in the order their tags were parsed or will be written; InitMessageData replaces it
    ''' with a new empty list.
    ''' </summary>
    Public Updates As List(Of MarketUpdate)

#End Region

#Region " Constructors / Destructors "

    Public Sub New()
        MyBase.New(MessageType.OptiqMDGMarketUpdate, MessageCategory.Depth)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.OptiqMDGMarketUpdate, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Overridden Functions "

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        ' MarketDataSequenceNumber is not declared in this class but is reset here together with
        ' this message's own header fields.
        MarketDataSequenceNumber = sEmptyField
        RebroadcastIndicator = sEmptyField
        EMM = sEmptyField
        EventTime = sEmptyField
        Updates = New List(Of MarketUpdate)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sMessage As Text.StringBuilder = New Text.StringBuilder

        sMessage.Append(BaseBuildMessage)
        AddTag(sMessage, "mDSeqNum", Me.MarketDataSequenceNumber)
        AddTag(sMessage, "rebroadcastIndicator", Me.RebroadcastIndicator)
        AddTag(sMessage, "eMM", Me.EMM)
        AddTag(sMessage, "eventTime", Me.EventTime)
        ' With no updates, neither the count tag nor any block is written, so a parsed copy also
        ' ends with an empty list.
        If Me.Updates.Count > 0 Then
            AddTag(sMessage, "Updates", CStr(Me.Updates.Count))
            For Each oUpdate As MarketUpdate In Me.Updates
                ' updateType must open each block because ParseTag starts a new entry on it. For
                ' example, two updates write Updates=2 and then the five tags twice, and parsing
                ' fills entries 0 and 1 in turn.
                AddTag(sMessage, "updateType", oUpdate.MarketDataUpdateType)
                AddTag(sMessage, "symbolIndex", oUpdate.SymbolIndex)
                AddTag(sMessage, "numberOfOrders", oUpdate.NumberOfOrders, True)
                AddTag(sMessage, "price", oUpdate.Price, True)
                AddTag(sMessage, "quantity", oUpdate.Quantity, True)
            Next
        End If

        ' ASCII encoding turns any non-ASCII character in a field into a question mark.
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
            ' The count is ignored; the list length comes only from how many updateType tags
            ' arrive.
            Case "Updates"
                ' Nothing to do yet...

            Case "updateType"
                ' This would be the first "DataItem", so add a new "DataItem" to the collection...
                Me.Updates.Add(New MarketUpdate)
                ' Later tags in a block write to the newest entry, so any of them arriving before
                ' the first updateType would index -1 and throw.
                Me.Updates(Me.Updates.Count - 1).MarketDataUpdateType = psValue
            Case "symbolIndex"
                Me.Updates(Me.Updates.Count - 1).SymbolIndex = psValue
            Case "numberOfOrders"
                Me.Updates(Me.Updates.Count - 1).NumberOfOrders = psValue
            Case "price"
                Me.Updates(Me.Updates.Count - 1).Price = psValue
            Case "quantity"
                Me.Updates(Me.Updates.Count - 1).Quantity = psValue

            Case Else
                ' An unexpected tag with an empty value is dropped silently; a non-empty one is
                ' sent as an email trace keyed on tag number and name, with Per.Day as its period.
                If Not String.IsNullOrEmpty(psValue) Then
                    Tracing.EmailTraceOnce(Per.Day, $"MsgOptiqMDGMarketUpdate.ParseTag(), Tag={piTag}, TagName={psTagName}", "MsgOptiqMDGMarketUpdate.ParseTag(), Tag={0}, TagName={1}, Value={2} not expected for this message.", piTag, psTagName, psValue)
                End If
        End Select

        ' Returns True even for unexpected tags, so parsing goes on past them.
        Return True
    End Function

    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As System.Xml.XmlDocument = New Xml.XmlDocument
        Dim oXmlNode As System.Xml.XmlNode = oXmlDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXmlDoc.AppendChild(oXmlNode)

        SaveBaseAttributes(oXmlNode) ' because this message is derived from MsgOptiqMDGApplicationBase, not MsgT4MDData
        XMLUtil.SaveAttribute(oXmlNode, NameOf(MarketDataSequenceNumber), MarketDataSequenceNumber, True)
        XMLUtil.SaveAttribute(oXmlNode, NameOf(RebroadcastIndicator), RebroadcastIndicator, True)
        XMLUtil.SaveAttribute(oXmlNode, NameOf(EMM), EMM, True)
        XMLUtil.SaveAttribute(oXmlNode, NameOf(EventTime), EventTime, True)

        ' Header values go on the root element and each entry becomes one Update child, in list
        ' order.
        For Each oUpdate As MarketUpdate In Me.Updates
            Dim oSubNode As Xml.XmlNode = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, "Update", "")
            oXmlNode.AppendChild(oSubNode)
            XMLUtil.SaveAttribute(oSubNode, NameOf(MarketUpdate.MarketDataUpdateType), oUpdate.MarketDataUpdateType, True)
            XMLUtil.SaveAttribute(oSubNode, NameOf(MarketUpdate.SymbolIndex), oUpdate.SymbolIndex, True)
            XMLUtil.SaveAttribute(oSubNode, NameOf(MarketUpdate.NumberOfOrders), oUpdate.NumberOfOrders, True)
            XMLUtil.SaveAttribute(oSubNode, NameOf(MarketUpdate.Price), oUpdate.Price, True)
            XMLUtil.SaveAttribute(oSubNode, NameOf(MarketUpdate.Quantity), oUpdate.Quantity, True)
        Next

        Return oXmlNode.OuterXml
    End Function

#End Region

    Public Class MarketUpdate
        ''' <summary>
        ''' Every field starts as the literal text "nul" and keeps it unless set, so a field missing
        ''' from an input block is written back as "nul".
        ''' </summary>
        Public MarketDataUpdateType As String = "nul"
        Public SymbolIndex As String = "nul"
        Public NumberOfOrders As String = "nul"
        Public Price As String = "nul"
        Public Quantity As String = "nul"
    End Class

End Class
