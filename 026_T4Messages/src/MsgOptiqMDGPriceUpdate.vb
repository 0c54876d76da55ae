''' <summary>
''' Holds one price update message: three single fields plus a list of PriceUpdate entries, each
''' built from a group of repeated tags. ParseTag receives tags one at a time; a priceType tag
''' starts a new entry and the group tags after it fill the newest entry, so each entry's tags must
''' follow its priceType. BuildMessageBytes writes the header, the single fields, a Prices count and
''' then each entry's tags with priceType first. BuildMessageXML writes the single fields as root
''' attributes and one State child element per entry.
''' </summary>
Public Class MsgOptiqMDGPriceUpdate
    Inherits T4.Messages.MsgOptiqMDGApplicationBase

    Public RebroadcastIndicator As String
    Public EMM As String
    Public EventTime As String

    ''' <summary>
    ''' Fields start as sEmptyField. A tag missing from a received group therefore
    ''' leaves sEmptyField in that field.
    ''' </summary>
    Public Class PriceUpdate
        ''' <summary>
        ''' Tag names differ from field names: priceType fills this field, and imbalanceQty and
        ''' imbalanceQtySide fill the two Inbalance fields.
        ''' </summary>
        Public MaketDataPriceType As String = sEmptyField
        Public SymbolIndex As String = sEmptyField
        Public Price As String = sEmptyField
        Public Quantity As String = sEmptyField
        Public InbalanceQuantity As String = sEmptyField
        Public InbalanceQuantitySide As String = sEmptyField
    End Class
    ''' <summary>
    ''' Entries are kept in arrival order, and the last one receives every group tag parsed after
    ''' its priceType.
    ''' </summary>
    Public Updates As List(Of PriceUpdate)

    Public Sub New()
        MyBase.New(MessageType.OptiqMDGPriceUpdate, MessageCategory.Depth)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.OptiqMDGPriceUpdate, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' The Updates list is recreated here, and ParseTag indexes into it, so it must exist before
    ''' any group tag arrives.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        MarketDataSequenceNumber = sEmptyField
        RebroadcastIndicator = sEmptyField
        EMM = sEmptyField
        EventTime = sEmptyField
        Updates = New List(Of PriceUpdate)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim msg As New Text.StringBuilder
        msg.Append(Me.BaseBuildMessage())
        Me.AddTag(msg, "mDSeqNum", MarketDataSequenceNumber, False)
        Me.AddTag(msg, "rebroadcastIndicator", RebroadcastIndicator, False)
        Me.AddTag(msg, "eMM", EMM, False)
        Me.AddTag(msg, "eventTime", EventTime, False)
        ' With no entries neither the Prices count nor any group tag is written; with two entries
        ' the count is 2 and each entry's six tags follow in turn.
        If Me.Updates.Count > 0 Then
            AddTag(msg, "Prices", CStr(Me.Updates.Count), False)
            For Each update In Me.Updates
                AddTag(msg, "priceType", update.MaketDataPriceType, False)
                AddTag(msg, "symbolIndex", update.SymbolIndex, False)
                ' The last four group tags pass True to AddTag, while priceType and symbolIndex
                ' pass False.
                AddTag(msg, "price", update.Price, True)
                AddTag(msg, "quantity", update.Quantity, True)
                AddTag(msg, "imbalanceQty", update.InbalanceQuantity, True)
                AddTag(msg, "imbalanceQtySide", update.InbalanceQuantitySide, True)
            Next
        End If
        Return Text.Encoding.ASCII.GetBytes(msg.ToString())
    End Function

    Protected Overrides Function ParseTag(piTag As Integer, psTagName As String, psValue As String) As Boolean
        Select Case psTagName
            Case "mDSeqNum"
                MarketDataSequenceNumber = psValue
            Case "rebroadcastIndicator"
                RebroadcastIndicator = psValue
            Case "eMM"
                EMM = psValue
            Case "eventTime"
                EventTime = psValue
            ' The count value is ignored; the entry count comes only from the number of priceType
            ' tags.
            Case "Prices"
                ' Nothing to do
            Case "priceType"
                ' Every priceType opens a new entry, so two consecutive priceType tags make two
                ' entries. The second fields of the first entry keep sEmptyField.
                Me.Updates.Add(New PriceUpdate)
                Me.Updates(Me.Updates.Count - 1).MaketDataPriceType = psValue
            ' These tags write into the newest entry; arriving before any priceType, the index is
            ' -1 and the list throws ArgumentOutOfRangeException.
            Case "symbolIndex"
                Me.Updates(Me.Updates.Count - 1).SymbolIndex = psValue
            Case "price"
                Me.Updates(Me.Updates.Count - 1).Price = psValue
            Case "quantity"
                Me.Updates(Me.Updates.Count - 1).Quantity = psValue
            Case "imbalanceQty"
                Me.Updates(Me.Updates.Count - 1).InbalanceQuantity = psValue
            Case "imbalanceQtySide"
                Me.Updates(Me.Updates.Count - 1).InbalanceQuantitySide = psValue
            ' Unknown tags with values raise a trace keyed by tag number and name and throttled
            ' with Per.Day; unknown tags with empty values are ignored. Every path returns True.
            Case Else
                If Not String.IsNullOrEmpty(psValue) Then
                    Tracing.EmailTraceOnce(Per.Day, $"MsgOptiqMDGPriceUpdate.ParseTag(), Tag={piTag}, TagName={psTagName}", "MsgOptiqMDGPriceUpdate.ParseTag(), Tag={0}, TagName={1}, Value={2} not expected for this message.", piTag, psTagName, psValue)
                End If
        End Select
        Return True
    End Function

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc = New Xml.XmlDocument()
        Dim root As Xml.XmlNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        xmlDoc.AppendChild(root)
        SaveBaseAttributes(root)
        XMLUtil.SaveAttribute(root, NameOf(MarketDataSequenceNumber), MarketDataSequenceNumber)
        XMLUtil.SaveAttribute(root, NameOf(RebroadcastIndicator), RebroadcastIndicator)
        XMLUtil.SaveAttribute(root, NameOf(EMM), EMM)
        XMLUtil.SaveAttribute(root, NameOf(EventTime), EventTime)

        For Each update In Updates
            ' Each entry becomes a State element; its type goes into a PriceDataUpdateType
            ' attribute, while the other values take their field names through NameOf.
            Dim stateNode As Xml.XmlNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, "State", "")
            root.AppendChild(stateNode)
            XMLUtil.SaveAttribute(stateNode, "PriceDataUpdateType", update.MaketDataPriceType)
            XMLUtil.SaveAttribute(stateNode, NameOf(update.SymbolIndex), update.SymbolIndex)
            XMLUtil.SaveAttribute(stateNode, NameOf(update.Price), update.Price)
            XMLUtil.SaveAttribute(stateNode, NameOf(update.Quantity), update.Quantity)
            XMLUtil.SaveAttribute(stateNode, NameOf(update.InbalanceQuantity), update.InbalanceQuantity)
            XMLUtil.SaveAttribute(stateNode, NameOf(update.InbalanceQuantitySide), update.InbalanceQuantitySide)
        Next
        ' The returned string is the root element's markup only.
        Return root.OuterXml
    End Function
End Class
