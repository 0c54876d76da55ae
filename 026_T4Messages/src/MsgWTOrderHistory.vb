' Defines outgoing message types that each turn a set of public string fields into two forms:
' UTF-16 text bytes with fields joined by "©" and closed by the inherited m_sTerminator, and an
' XML element whose attributes mirror those fields. Every class passes its MessageType and its own
' version constant (2) to the WTMessage base and overrides InitMessageData, BuildMessageBytes and
' BuildMessageXML. The parameterless constructor calls InitMessageData to set defaults, the field
' constructors assign values directly, and the byte-array constructor hands received data and both
' versions to the base. MsgWTLookups gathers MsgWTLookup entries and concatenates their bytes and
' XML into one message.
Imports System.Text
Imports System.Xml

''' <summary>
''' Carries one order-history row of 28 string fields. Values are stored and sent exactly as given,
''' with no parsing or validation of dates, prices or volumes.
''' </summary>
Public Class MsgWTOrderHistory
    Inherits WTMessage

    ''' <summary>
    ''' Version this class writes; the byte-array constructor passes it to the base next to the
    ''' version the data arrived with.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 2

    Public OrderDate As String
    Public OrderTime As String
    Public ExchangeTime As String
    Public Description As String
    Public BuySell As String
    Public TotalFillVolume As String
    Public OrderType As String
    Public Status As String
    Public Activation As String
    Public TimeType As String
    Public TradeDate As String
    Public Account As String
    Public AccountDescription As String
    Public Username As String
    Public Change As String
    Public ExchangeOrderID As String
    Public WorkingVolume As String
    Public ResponsePending As String
    Public NewValue As String
    Public NewLimitPrice As String
    Public NewStopPrice As String
    Public ExecutingLoginID As String
    Public ExchangeLoginID As String
    Public UserAddress As String
    Public Tag As String
    Public AppName As String
    Public AccountSvr As String
    Public UserSvr As String

    ''' <summary>
    ''' Starts with all 28 fields set to "" by InitMessageData, so building bytes from a fresh
    ''' instance gives 27 bare "©" separators followed by the terminator.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.WTOrderHistory, mciMessageVersion)
        InitMessageData()
    End Sub

    ''' <summary>
    ''' Copies each argument into its field unchanged and does not call InitMessageData, so a
    ''' Nothing argument stays Nothing; StringBuilder.Append writes nothing for it, giving the same
    ''' bytes as "". The sNewLimitTicks and sNewStopTicks arguments go into NewLimitPrice and
    ''' NewStopPrice as-is, with no conversion.
    ''' </summary>
    Public Sub New(ByVal sOrderDate As String, ByVal sOrderTime As String, ByVal sExchangeTime As String, ByVal sDescription As String, ByVal sBuySell As String, ByVal sTotalFillVolume As String, ByVal sOrderType As String, ByVal sStatus As String, ByVal sActivation As String, ByVal sTimeType As String, ByVal sTradeDate As String, ByVal sAccount As String, ByVal sAccountDescription As String, ByVal sUsername As String, ByVal sChange As String, ByVal sExchangeOrderID As String, ByVal sWorkingVolume As String, ByVal sResponsePending As String, ByVal sNewValue As String, ByVal sNewLimitTicks As String, ByVal sNewStopTicks As String, ByVal sExecutingLoginID As String, ByVal sExchangeLoginID As String, ByVal sUserAddress As String, ByVal sTag As String, ByVal sAppName As String, ByVal sAccountSvr As String, ByVal sUserSvr As String)
        MyBase.New(MessageType.WTOrderHistory, mciMessageVersion)
        OrderDate = sOrderDate
        OrderTime = sOrderTime
        ExchangeTime = sExchangeTime
        Description = sDescription
        BuySell = sBuySell
        TotalFillVolume = sTotalFillVolume
        OrderType = sOrderType
        Status = sStatus
        Activation = sActivation
        TimeType = sTimeType
        TradeDate = sTradeDate
        Account = sAccount
        AccountDescription = sAccountDescription
        Username = sUsername
        Change = sChange
        ExchangeOrderID = sExchangeOrderID
        WorkingVolume = sWorkingVolume
        ResponsePending = sResponsePending
        NewValue = sNewValue
        NewLimitPrice = sNewLimitTicks
        NewStopPrice = sNewStopTicks
        ExecutingLoginID = sExecutingLoginID
        ExchangeLoginID = sExchangeLoginID
        UserAddress = sUserAddress
        Tag = sTag
        AppName = sAppName
        AccountSvr = sAccountSvr
        UserSvr = sUserSvr
    End Sub

    ''' <summary>
    ''' Passes the received version, this class's version and the raw bytes to the base constructor,
    ''' which decides what happens with them.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.WTOrderHistory, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Resets every field to the empty string, so no field is Nothing and each keeps its position
    ''' in the "©"-separated output.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        OrderDate = ""
        OrderTime = ""
        ExchangeTime = ""
        Description = ""
        BuySell = ""
        TotalFillVolume = ""
        OrderType = ""
        Status = ""
        Activation = ""
        TimeType = ""
        TradeDate = ""
        Account = ""
        AccountDescription = ""
        Username = ""
        Change = ""
        ExchangeOrderID = ""
        WorkingVolume = ""
        ResponsePending = ""
        NewValue = ""
        NewLimitPrice = ""
        NewStopPrice = ""
        ExecutingLoginID = ""
        ExchangeLoginID = ""
        UserAddress = ""
        Tag = ""
        AppName = ""
        AccountSvr = ""
        UserSvr = ""
    End Sub

    ''' <summary>
    ''' Joins the fields in declaration order with "©" between neighbours and no separator after the
    ''' last one: 28 fields give 27 separators. The receiver reads fields by position, so
    ''' reordering, adding or removing an Append shifts every later field. Nothing escapes a "©"
    ''' inside a value, and such a value would read as two fields.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sData As New StringBuilder
        sData.Append(OrderDate)
        sData.Append("©")
        sData.Append(OrderTime)
        sData.Append("©")
        sData.Append(ExchangeTime)
        sData.Append("©")
        sData.Append(Description)
        sData.Append("©")
        sData.Append(BuySell)
        sData.Append("©")
        sData.Append(TotalFillVolume)
        sData.Append("©")
        sData.Append(OrderType)
        sData.Append("©")
        sData.Append(Status)
        sData.Append("©")
        sData.Append(Activation)
        sData.Append("©")
        sData.Append(TimeType)
        sData.Append("©")
        sData.Append(TradeDate)
        sData.Append("©")
        sData.Append(Account)
        sData.Append("©")
        sData.Append(AccountDescription)
        sData.Append("©")
        sData.Append(Username)
        sData.Append("©")
        sData.Append(Change)
        sData.Append("©")
        sData.Append(ExchangeOrderID)
        sData.Append("©")
        sData.Append(WorkingVolume)
        sData.Append("©")
        sData.Append(ResponsePending)
        sData.Append("©")
        sData.Append(NewValue)
        sData.Append("©")
        sData.Append(NewLimitPrice)
        sData.Append("©")
        sData.Append(NewStopPrice)
        sData.Append("©")
        sData.Append(ExecutingLoginID)
        sData.Append("©")
        sData.Append(ExchangeLoginID)
        sData.Append("©")
        sData.Append(UserAddress)
        sData.Append("©")
        sData.Append(Tag)
        sData.Append("©")
        sData.Append(AppName)
        sData.Append("©")
        sData.Append(AccountSvr)
        sData.Append("©")
        sData.Append(UserSvr)

        ' The inherited terminator closes the record once, after the final field, instead of
        ' another "©".
        sData.Append(m_sTerminator)

        ' Encoding.Unicode is UTF-16 little-endian with no byte-order mark, so each character
        ' takes two bytes; "A©B" becomes 6 bytes.
        Return System.Text.Encoding.Unicode.GetBytes(sData.ToString)
    End Function

    ''' <summary>
    ''' Builds a single element named from MessageType.ToString and writes one attribute per field
    ''' through XMLUtil.SaveAttribute, using the field name as the attribute name.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New XmlDocument
        Dim oXMLMsgNode As XmlNode

        ' The element is created in a new XmlDocument and appended to it as the document element.
        oXMLMsgNode = oXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLMsgNode)

        XMLUtil.SaveAttribute(oXMLMsgNode, "OrderDate", OrderDate)
        XMLUtil.SaveAttribute(oXMLMsgNode, "OrderTime", OrderTime)
        XMLUtil.SaveAttribute(oXMLMsgNode, "ExchangeTime", ExchangeTime)
        XMLUtil.SaveAttribute(oXMLMsgNode, "Description", Description)
        XMLUtil.SaveAttribute(oXMLMsgNode, "BuySell", BuySell)
        XMLUtil.SaveAttribute(oXMLMsgNode, "TotalFillVolume", TotalFillVolume)
        XMLUtil.SaveAttribute(oXMLMsgNode, "OrderType", OrderType)
        XMLUtil.SaveAttribute(oXMLMsgNode, "Status", Status)
        XMLUtil.SaveAttribute(oXMLMsgNode, "Activation", Activation)
        XMLUtil.SaveAttribute(oXMLMsgNode, "TimeType", TimeType)
        XMLUtil.SaveAttribute(oXMLMsgNode, "TradeDate", TradeDate)
        XMLUtil.SaveAttribute(oXMLMsgNode, "Account", Account)
        XMLUtil.SaveAttribute(oXMLMsgNode, "AccountDescription", AccountDescription)
        XMLUtil.SaveAttribute(oXMLMsgNode, "Username", Username)
        XMLUtil.SaveAttribute(oXMLMsgNode, "Change", Change)
        XMLUtil.SaveAttribute(oXMLMsgNode, "ExchangeOrderID", ExchangeOrderID)
        XMLUtil.SaveAttribute(oXMLMsgNode, "WorkingVolume", WorkingVolume)
        XMLUtil.SaveAttribute(oXMLMsgNode, "ResponsePending", ResponsePending)
        XMLUtil.SaveAttribute(oXMLMsgNode, "NewValue", NewValue)
        XMLUtil.SaveAttribute(oXMLMsgNode, "NewLimitPrice", NewLimitPrice)
        XMLUtil.SaveAttribute(oXMLMsgNode, "NewStopPrice", NewStopPrice)
        XMLUtil.SaveAttribute(oXMLMsgNode, "ExecutingLoginID", ExecutingLoginID)
        XMLUtil.SaveAttribute(oXMLMsgNode, "ExchangeLoginID", ExchangeLoginID)
        XMLUtil.SaveAttribute(oXMLMsgNode, "UserAddress", UserAddress)
        XMLUtil.SaveAttribute(oXMLMsgNode, "Tag", Tag)
        XMLUtil.SaveAttribute(oXMLMsgNode, "AppName", AppName)
        XMLUtil.SaveAttribute(oXMLMsgNode, "AccountSvr", AccountSvr)
        XMLUtil.SaveAttribute(oXMLMsgNode, "UserSvr", UserSvr)
        ' OuterXml returns only this element's markup with its attributes, not a document
        ' declaration.
        Return oXMLMsgNode.OuterXml
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Throw New Exception("Not implemented")
    End Sub
End Class

''' <summary>
''' Sends a subscription ID followed by a variable-length list of trade strings kept in a VB
''' Collection.
''' </summary>
Public Class MsgWTTradeHistory
    Inherits WTMessage

    Private Const mciMessageVersion As Int16 = 2

    Public SubscriptionID As String

    ''' <summary>
    ''' Initialised at declaration, so the collection exists even after the SubscriptionID
    ''' constructor, which skips InitMessageData.
    ''' </summary>
    Private Trades As New Collection

    Public Sub New()
        MyBase.New(MessageType.WTTradeHistory, mciMessageVersion)
        InitMessageData()
    End Sub

    ''' <summary>
    ''' Sets only SubscriptionID; Trades keeps the empty collection from its field initialiser until
    ''' AddTrade is called.
    ''' </summary>
    Public Sub New(ByVal sSubscriptionID As String)
        MyBase.New(MessageType.WTTradeHistory, mciMessageVersion)
        SubscriptionID = sSubscriptionID
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.WTTradeHistory, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Appends to the end of the collection, so trades are written in the order they were added;
    ''' duplicates are kept.
    ''' </summary>
    Public Sub AddTrade(ByVal sTradeVal As String)
        Trades.Add(sTradeVal)
    End Sub

    ''' <summary>
    ''' Replaces the collection rather than removing items one by one, leaving an empty list for the
    ''' next build.
    ''' </summary>
    Public Sub ClearTrades()
        Trades = New Collection
    End Sub

    ''' <summary>
    ''' Resets the ID to "" and swaps in a new empty collection, the same state ClearTrades leaves
    ''' behind.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        SubscriptionID = ""
        Trades = New Collection
    End Sub

    ''' <summary>
    ''' Writes the ID, one "©", then the trades separated by ":" with ";" after the last one, then
    ''' the terminator. For trades "A", "B", "C" the text is ID©A:B:C; followed by the terminator.
    ''' With no trades the loop does not run, so only "ID©" precedes the terminator.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sData As New StringBuilder

        sData.Append(SubscriptionID)
        sData.Append("©")
        ' Checks for Nothing before reading Count, so the loop is skipped when Trades is not set.
        If Not Trades Is Nothing Then
            Dim i As Integer
            ' VB Collection indexes start at 1, so the loop runs from 1 through Count inclusive.
            For i = 1 To Trades.Count
                sData.Append(CStr(Trades.Item(i)))
                ' IIf chooses ":" between items and ";" after the final one: with Count = 2 the
                ' separators are ":" at i = 1 and ";" at i = 2. IIf evaluates both branches, which
                ' is harmless here because both are literals.
                sData.Append(IIf(i < Trades.Count, ":", ";"))
            Next
        End If

        sData.Append(m_sTerminator)

        Return System.Text.Encoding.Unicode.GetBytes(sData.ToString)
    End Function

    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New XmlDocument
        Dim oXMLMsgNode As XmlNode

        oXMLMsgNode = oXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        oXMLDoc.AppendChild(oXMLMsgNode)

        XMLUtil.SaveAttribute(oXMLMsgNode, "SubscriptionID", SubscriptionID)
        ' Adds the Count attribute and the trade contents to the same element after
        ' SubscriptionID.
        ListToXML(oXMLMsgNode)
        Return oXMLMsgNode.OuterXml
    End Function

    ''' <summary>
    ''' Writes Count as an attribute, then joins the trade strings with no separator and assigns
    ''' them as the node's inner XML. Setting InnerXml parses the text, so every trade string must
    ''' be a well-formed XML fragment or the assignment raises an XmlException. An empty list gives
    ''' Count="0" and no child content.
    ''' </summary>
    Protected Sub ListToXML(ByVal poNode As XmlNode)
        XMLUtil.SaveAttribute(poNode, "Count", Trades.Count.ToString)
        Dim sb As New StringBuilder
        For i As Integer = 1 To Trades.Count
            sb.Append(Trades.Item(i))
        Next
        poNode.InnerXml = sb.ToString
    End Sub

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Throw New Exception("Not implemented")
    End Sub
End Class

''' <summary>
''' A single key and value pair that MsgWTLookups collects; it uses MessageType.WTLookupEntry, the
''' only type AddMessage accepts.
''' </summary>
Public Class MsgWTLookup
    Inherits WTMessage

    Private Const mciMessageVersion As Int16 = 2

    Public Key As String
    Public Value As String

    Public Sub New()
        MyBase.New(MessageType.WTLookupEntry, mciMessageVersion)
        InitMessageData()
    End Sub

    ''' <summary>
    ''' Stores both values unchanged without calling InitMessageData, so Nothing arguments stay
    ''' Nothing and append as empty text.
    ''' </summary>
    Public Sub New(ByVal sKey As String, ByVal sValue As String)
        MyBase.New(MessageType.WTLookupEntry, mciMessageVersion)
        Key = sKey
        Value = sValue
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.WTLookupEntry, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        Key = ""
        Value = ""
    End Sub

    ''' <summary>
    ''' Produces Key©Value; with a semicolon and no m_sTerminator, so several entries can be
    ''' concatenated inside MsgWTLookups: entries ("a","1") and ("b","2") give a©1;b©2; before the
    ''' collection's terminator.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sData As New StringBuilder

        sData.Append(Key)
        sData.Append("©")
        sData.Append(Value)
        sData.Append(";")

        Return System.Text.Encoding.Unicode.GetBytes(sData.ToString)
    End Function

    ''' <summary>
    ''' Writes Key and Value as attributes on one element; MsgWTLookups nests this markup inside its
    ''' own element.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New XmlDocument
        Dim oXMLMsgNode As XmlNode

        oXMLMsgNode = oXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLMsgNode)

        XMLUtil.SaveAttribute(oXMLMsgNode, "Key", Key)
        XMLUtil.SaveAttribute(oXMLMsgNode, "Value", Value)
        Return oXMLMsgNode.OuterXml
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Throw New Exception("Not implemented")
    End Sub
End Class

''' <summary>
''' Holds an ordered list of WTLookupEntry messages and sends them as one message by concatenating
''' each entry's bytes or XML.
''' </summary>
Public Class MsgWTLookups
    Inherits WTMessage

    Private Const mciMessageVersion As Int16 = 2

    ''' <summary>
    ''' Items are WTMessage objects added through AddMessage, stored in insertion order.
    ''' </summary>
    Private p_cLookups As Collection
    ''' <summary>
    ''' Running count that BuildMessageBytes uses as its loop bound; AddMessage and InitMessageData
    ''' keep it equal to p_cLookups.Count, and ListToXML reads Count from the collection directly,
    ''' so both outputs stay in step only while these two agree.
    ''' </summary>
    Private p_iLookups As Integer

    Public Sub New()
        MyBase.New(MessageType.WTLookupCollection, mciMessageVersion)
        InitMessageData()
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.WTLookupCollection, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Accepts only messages whose MessageType is WTLookupEntry; anything else raises VB error 400
    ''' with "Invalid message type", and neither the collection nor the count changes.
    ''' </summary>
    Public Sub AddMessage(ByVal oMessage As WTMessage)
        If oMessage.MessageType = MessageType.WTLookupEntry Then
            p_cLookups.Add(oMessage)
            p_iLookups = p_iLookups + 1
            ' Called after each successful add, once the collection and count have both been
            ' updated.
            Unprepared()
        Else
            Err.Raise(400,, "Invalid message type")
        End If
    End Sub

    ''' <summary>
    ''' Starts with a new empty collection and a zero count, so building bytes then yields just the
    ''' terminator.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        p_cLookups = New Collection
        p_iLookups = 0
    End Sub

    ''' <summary>
    ''' Decodes each entry's Bytes as UTF-16 text, joins them in insertion order and re-encodes the
    ''' whole string once. Entries end with their own ";", so no separator is added between them and
    ''' only one m_sTerminator closes the set.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sData As New StringBuilder
        Dim iLookups As Integer
        For iLookups = 1 To p_iLookups
            ' Collection access is 1-based; the loop bound is p_iLookups, so an entry added to
            ' p_cLookups outside AddMessage would not be sent.
            Dim oMsg As WTMessage = p_cLookups.Item(iLookups)
            ' Decoding with Encoding.Unicode matches the UTF-16 encoding the entry's
            ' BuildMessageBytes uses, so the text survives the round trip before being encoded
            ' again at the end.
            sData.Append(System.Text.Encoding.Unicode.GetString(oMsg.Bytes))
        Next
        sData.Append(m_sTerminator)

        Return System.Text.Encoding.Unicode.GetBytes(sData.ToString)
    End Function

    ''' <summary>
    ''' Sets a Count attribute from the collection, then places each entry's ToXML output, in
    ''' insertion order, as the node's inner XML. Each item is read as a Message, so every stored
    ''' object must be usable as one; the joined markup is parsed when InnerXml is assigned.
    ''' </summary>
    Protected Sub ListToXML(ByVal poNode As XmlNode)
        Dim i As Integer
        XMLUtil.SaveAttribute(poNode, "Count", p_cLookups.Count.ToString)
        Dim sb As New Text.StringBuilder
        For i = 1 To p_cLookups.Count
            Dim oMsg As Message = p_cLookups.Item(i)
            sb.Append(oMsg.ToXML)
        Next
        poNode.InnerXml = sb.ToString
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New XmlDocument
        Dim oXMLMsgNode As XmlNode

        oXMLMsgNode = oXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        oXMLDoc.AppendChild(oXMLMsgNode)

        ' The element carries only Count plus the nested entry elements; the collection has no
        ' attributes of its own.
        ListToXML(oXMLMsgNode)
        Return oXMLMsgNode.OuterXml
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Throw New Exception("Not implemented")
    End Sub
End Class

''' <summary>
''' Full snapshot of one active market: 17 string fields covering identifiers, trade, bid and offer
''' values, and the session's open, high and low.
''' </summary>
Public Class MsgWTActiveMarketDetail
    Inherits WTMessage

    Private Const mciMessageVersion As Int16 = 2

    Public SubscriptionID As String
    Public MonthLookup As String
    Public ContractLookup As String
    Public ContractIDLookup As String
    Public Status As String
    Public NetChange As String
    Public TradePrice As String
    Public TradeVolume As String
    Public BidPrice As String
    Public BidVolume As String
    Public OfferPrice As String
    Public OfferVolume As String
    Public TotalVolume As String
    Public MarketIDLookup As String
    Public MarketHigh As String
    Public MarketLow As String
    Public MarketOpen As String

    Public Sub New()
        MyBase.New(MessageType.WTActiveMarketDetail, mciMessageVersion)
        InitMessageData()
    End Sub

    ''' <summary>
    ''' Assigns all 17 arguments in order without calling InitMessageData, so the "0" defaults apply
    ''' only to the parameterless constructor.
    ''' </summary>
    Public Sub New(ByVal sSubscriptionID As String, ByVal sMonthLookup As String, ByVal sContractLookup As String, ByVal sContractIDLookup As String, ByVal sStatus As String, ByVal sNetChange As String, ByVal sTradePrice As String, ByVal sTradeVolume As String, ByVal sBidPrice As String, ByVal sBidVolume As String, ByVal sOfferPrice As String, ByVal sOfferVolume As String, ByVal sTotalVolume As String, ByVal sMarketIDLookup As String, ByVal sMarketHigh As String, ByVal sMarketLow As String, ByVal sMarketOpen As String)
        MyBase.New(MessageType.WTActiveMarketDetail, mciMessageVersion)
        SubscriptionID = sSubscriptionID
        MonthLookup = sMonthLookup
        ContractLookup = sContractLookup
        ContractIDLookup = sContractIDLookup
        Status = sStatus
        NetChange = sNetChange
        TradePrice = sTradePrice
        TradeVolume = sTradeVolume
        BidPrice = sBidPrice
        BidVolume = sBidVolume
        OfferPrice = sOfferPrice
        OfferVolume = sOfferVolume
        TotalVolume = sTotalVolume
        MarketIDLookup = sMarketIDLookup
        MarketHigh = sMarketHigh
        MarketLow = sMarketLow
        MarketOpen = sMarketOpen
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.WTActiveMarketDetail, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Subscription ID and the volume fields start at "0" while prices and lookups start empty, so
    ''' a default message's first field is "0" and TradeVolume, BidVolume, OfferVolume and
    ''' TotalVolume read "0" in their positions.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        SubscriptionID = "0"
        MonthLookup = ""
        ContractLookup = ""
        ContractIDLookup = ""
        Status = ""
        NetChange = ""
        TradePrice = ""
        TradeVolume = "0"
        BidPrice = ""
        BidVolume = "0"
        OfferPrice = ""
        OfferVolume = "0"
        TotalVolume = "0"
        MarketIDLookup = ""
        MarketHigh = ""
        MarketLow = ""
        MarketOpen = ""
    End Sub

    ''' <summary>
    ''' Writes 17 fields joined by 16 "©" separators in declaration order, then the terminator. The
    ''' receiver matches fields by position, so the order here must stay fixed.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sData As New StringBuilder

        sData.Append(SubscriptionID)
        sData.Append("©")
        sData.Append(MonthLookup)
        sData.Append("©")
        sData.Append(ContractLookup)
        sData.Append("©")
        sData.Append(ContractIDLookup)
        sData.Append("©")
        sData.Append(Status)
        sData.Append("©")
        sData.Append(NetChange)
        sData.Append("©")
        sData.Append(TradePrice)
        sData.Append("©")
        sData.Append(TradeVolume)
        sData.Append("©")
        sData.Append(BidPrice)
        sData.Append("©")
        sData.Append(BidVolume)
        sData.Append("©")
        sData.Append(OfferPrice)
        sData.Append("©")
        sData.Append(OfferVolume)
        sData.Append("©")
        sData.Append(TotalVolume)
        sData.Append("©")
        sData.Append(MarketIDLookup)
        sData.Append("©")
        sData.Append(MarketHigh)
        sData.Append("©")
        sData.Append(MarketLow)
        sData.Append("©")
        sData.Append(MarketOpen)

        sData.Append(m_sTerminator)

        Return System.Text.Encoding.Unicode.GetBytes(sData.ToString)
    End Function

    ''' <summary>
    ''' Writes one attribute per field through XMLUtil.SaveAttribute on a single element named after
    ''' MessageType.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New XmlDocument
        Dim oXMLMsgNode As XmlNode

        oXMLMsgNode = oXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLMsgNode)

        XMLUtil.SaveAttribute(oXMLMsgNode, "SubscriptionID", SubscriptionID)
        XMLUtil.SaveAttribute(oXMLMsgNode, "MonthLookup", MonthLookup)
        XMLUtil.SaveAttribute(oXMLMsgNode, "ContractLookup", ContractLookup)
        XMLUtil.SaveAttribute(oXMLMsgNode, "Status", Status)
        XMLUtil.SaveAttribute(oXMLMsgNode, "NetChange", NetChange)
        XMLUtil.SaveAttribute(oXMLMsgNode, "TradePrice", TradePrice)
        XMLUtil.SaveAttribute(oXMLMsgNode, "TradeVolume", TradeVolume)
        XMLUtil.SaveAttribute(oXMLMsgNode, "BidPrice", BidPrice)
        XMLUtil.SaveAttribute(oXMLMsgNode, "BidVolume", BidVolume)
        XMLUtil.SaveAttribute(oXMLMsgNode, "OfferPrice", OfferPrice)
        XMLUtil.SaveAttribute(oXMLMsgNode, "OfferVolume", OfferVolume)
        XMLUtil.SaveAttribute(oXMLMsgNode, "TotalVolume", TotalVolume)
        XMLUtil.SaveAttribute(oXMLMsgNode, "MarketIDLookup", MarketIDLookup)
        XMLUtil.SaveAttribute(oXMLMsgNode, "MarketHigh", MarketHigh)
        XMLUtil.SaveAttribute(oXMLMsgNode, "MarketLow", MarketLow)
        XMLUtil.SaveAttribute(oXMLMsgNode, "MarketOpen", MarketOpen)
        Return oXMLMsgNode.OuterXml
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Throw New Exception("Not implemented")
    End Sub
End Class

''' <summary>
''' Incremental change for an active market with 14 fields: the snapshot layout without the month,
''' contract and contract-ID lookups.
''' </summary>
Public Class MsgWTActiveMarketUpdate
    Inherits WTMessage

    Private Const mciMessageVersion As Int16 = 2

    Public SubscriptionID As String
    Public Status As String
    Public NetChange As String
    Public TradePrice As String
    Public TradeVolume As String
    Public BidPrice As String
    Public BidVolume As String
    Public OfferPrice As String
    Public OfferVolume As String
    Public TotalVolume As String
    Public MarketIDLookup As String
    Public MarketHigh As String
    Public MarketLow As String
    Public MarketOpen As String

    Public Sub New()
        MyBase.New(MessageType.WTActiveMarketUpdate, mciMessageVersion)
        InitMessageData()
    End Sub

    ''' <summary>
    ''' Stores the 14 arguments unchanged; InitMessageData is not called, so Nothing arguments stay
    ''' Nothing and append as empty text.
    ''' </summary>
    Public Sub New(ByVal sSubscriptionID As String, ByVal sStatus As String, ByVal sNetChange As String, ByVal sTradePrice As String, ByVal sTradeVolume As String, ByVal sBidPrice As String, ByVal sBidVolume As String, ByVal sOfferPrice As String, ByVal sOfferVolume As String, ByVal sTotalVolume As String, ByVal sMarketIDLookup As String, ByVal sMarketHigh As String, ByVal sMarketLow As String, ByVal sMarketOpen As String)
        MyBase.New(MessageType.WTActiveMarketUpdate, mciMessageVersion)
        SubscriptionID = sSubscriptionID
        Status = sStatus
        NetChange = sNetChange
        TradePrice = sTradePrice
        TradeVolume = sTradeVolume
        BidPrice = sBidPrice
        BidVolume = sBidVolume
        OfferPrice = sOfferPrice
        OfferVolume = sOfferVolume
        TotalVolume = sTotalVolume
        MarketIDLookup = sMarketIDLookup
        MarketHigh = sMarketHigh
        MarketLow = sMarketLow
        MarketOpen = sMarketOpen
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.WTActiveMarketUpdate, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Uses the same defaults as the snapshot for the shared fields: "0" for the subscription ID
    ''' and volumes, "" for everything else.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        SubscriptionID = "0"
        Status = ""
        NetChange = ""
        TradePrice = ""
        TradeVolume = "0"
        BidPrice = ""
        BidVolume = "0"
        OfferPrice = ""
        OfferVolume = "0"
        TotalVolume = "0"
        MarketIDLookup = ""
        MarketHigh = ""
        MarketLow = ""
        MarketOpen = ""
    End Sub

    ''' <summary>
    ''' Writes 14 fields joined by 13 "©" separators in the snapshot's order with the lookup fields
    ''' left out, then the terminator.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sData As New StringBuilder

        sData.Append(SubscriptionID)
        sData.Append("©")
        sData.Append(Status)
        sData.Append("©")
        sData.Append(NetChange)
        sData.Append("©")
        sData.Append(TradePrice)
        sData.Append("©")
        sData.Append(TradeVolume)
        sData.Append("©")
        sData.Append(BidPrice)
        sData.Append("©")
        sData.Append(BidVolume)
        sData.Append("©")
        sData.Append(OfferPrice)
        sData.Append("©")
        sData.Append(OfferVolume)
        sData.Append("©")
        sData.Append(TotalVolume)
        sData.Append("©")
        sData.Append(MarketIDLookup)
        sData.Append("©")
        sData.Append(MarketHigh)
        sData.Append("©")
        sData.Append(MarketLow)
        sData.Append("©")
        sData.Append(MarketOpen)

        sData.Append(m_sTerminator)

        Return System.Text.Encoding.Unicode.GetBytes(sData.ToString)
    End Function

    ''' <summary>
    ''' Same attribute-per-field layout as the snapshot, without the month and contract attributes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New XmlDocument
        Dim oXMLMsgNode As XmlNode

        oXMLMsgNode = oXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLMsgNode)

        XMLUtil.SaveAttribute(oXMLMsgNode, "SubscriptionID", SubscriptionID)
        XMLUtil.SaveAttribute(oXMLMsgNode, "Status", Status)
        XMLUtil.SaveAttribute(oXMLMsgNode, "NetChange", NetChange)
        XMLUtil.SaveAttribute(oXMLMsgNode, "TradePrice", TradePrice)
        XMLUtil.SaveAttribute(oXMLMsgNode, "TradeVolume", TradeVolume)
        XMLUtil.SaveAttribute(oXMLMsgNode, "BidPrice", BidPrice)
        XMLUtil.SaveAttribute(oXMLMsgNode, "BidVolume", BidVolume)
        XMLUtil.SaveAttribute(oXMLMsgNode, "OfferPrice", OfferPrice)
        XMLUtil.SaveAttribute(oXMLMsgNode, "OfferVolume", OfferVolume)
        XMLUtil.SaveAttribute(oXMLMsgNode, "TotalVolume", TotalVolume)
        XMLUtil.SaveAttribute(oXMLMsgNode, "MarketIDLookup", MarketIDLookup)
        XMLUtil.SaveAttribute(oXMLMsgNode, "MarketHigh", MarketHigh)
        XMLUtil.SaveAttribute(oXMLMsgNode, "MarketLow", MarketLow)
        XMLUtil.SaveAttribute(oXMLMsgNode, "MarketOpen", MarketOpen)
        Return oXMLMsgNode.OuterXml
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Throw New Exception("Not implemented")
    End Sub
End Class

''' <summary>
''' Depth-of-market update carrying 12 string fields: identifiers, last trade, session range, net
''' change and bid and offer depth values.
''' </summary>
Public Class MsgWTMarketDepthUpdate
    Inherits WTMessage

    Private Const mciMessageVersion As Int16 = 2

    Public IDLookup As String
    Public DescriptionLookup As String
    Public LastTradePrice As String
    Public LastTradeVolume As String
    Public Mode As String
    Public TotalTradedVolume As String
    Public HighPrice As String
    Public LowPrice As String
    Public NetChange As String
    Public BidDepth As String
    Public OfferDepth As String
    Public MarketMonth As String

    Public Sub New()
        MyBase.New(MessageType.WTMarketDepthUpdate, mciMessageVersion)
        InitMessageData()
    End Sub

    ''' <summary>
    ''' The Ticks-named arguments go into LastTradePrice, HighPrice and LowPrice unchanged; no
    ''' tick-to-price conversion happens here.
    ''' </summary>
    Public Sub New(ByVal sIDLookup As String, ByVal sDescriptionLookup As String, ByVal sLastTradeTicks As String, ByVal sLastTradeVolume As String, ByVal sMode As String, ByVal sTotalTradedVolume As String, ByVal sHighTicks As String, ByVal sLowTicks As String, ByVal sNetChange As String, ByVal sBidDepth As String, ByVal sOfferDepth As String, ByVal sMarketMonth As String)
        MyBase.New(MessageType.WTMarketDepthUpdate, mciMessageVersion)
        IDLookup = sIDLookup
        DescriptionLookup = sDescriptionLookup
        LastTradePrice = sLastTradeTicks
        LastTradeVolume = sLastTradeVolume
        Mode = sMode
        TotalTradedVolume = sTotalTradedVolume
        HighPrice = sHighTicks
        LowPrice = sLowTicks
        NetChange = sNetChange
        BidDepth = sBidDepth
        OfferDepth = sOfferDepth
        MarketMonth = sMarketMonth
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.WTMarketDepthUpdate, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Unlike the active-market messages, every field here defaults to "", volumes included.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        IDLookup = ""
        DescriptionLookup = ""
        LastTradePrice = ""
        LastTradeVolume = ""
        Mode = ""
        TotalTradedVolume = ""
        HighPrice = ""
        LowPrice = ""
        NetChange = ""
        BidDepth = ""
        OfferDepth = ""
        MarketMonth = ""
    End Sub

    ''' <summary>
    ''' Writes 12 fields with 11 "©" separators and then the terminator. BidDepth and OfferDepth are
    ''' appended as single strings, so any inner structure they carry must avoid "©" to keep field
    ''' positions intact.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sData As New StringBuilder
        sData.Append(IDLookup)
        sData.Append("©")
        sData.Append(DescriptionLookup)
        sData.Append("©")
        sData.Append(LastTradePrice)
        sData.Append("©")
        sData.Append(LastTradeVolume)
        sData.Append("©")
        sData.Append(Mode)
        sData.Append("©")
        sData.Append(TotalTradedVolume)
        sData.Append("©")
        sData.Append(HighPrice)
        sData.Append("©")
        sData.Append(LowPrice)
        sData.Append("©")
        sData.Append(NetChange)
        sData.Append("©")
        sData.Append(BidDepth)
        sData.Append("©")
        sData.Append(OfferDepth)
        sData.Append("©")
        sData.Append(MarketMonth)

        sData.Append(m_sTerminator)

        Return System.Text.Encoding.Unicode.GetBytes(sData.ToString)
    End Function

    ''' <summary>
    ''' Builds one element with an attribute for each of the 12 fields, named after the fields, and
    ''' returns its markup.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New XmlDocument
        Dim oXMLMsgNode As XmlNode

        oXMLMsgNode = oXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLMsgNode)

        XMLUtil.SaveAttribute(oXMLMsgNode, "IDLookup", IDLookup)
        XMLUtil.SaveAttribute(oXMLMsgNode, "DescriptionLookup", DescriptionLookup)
        XMLUtil.SaveAttribute(oXMLMsgNode, "LastTradePrice", LastTradePrice)
        XMLUtil.SaveAttribute(oXMLMsgNode, "LastTradeVolume", LastTradeVolume)
        XMLUtil.SaveAttribute(oXMLMsgNode, "Mode", Mode)
        XMLUtil.SaveAttribute(oXMLMsgNode, "TotalTradedVolume", TotalTradedVolume)
        XMLUtil.SaveAttribute(oXMLMsgNode, "HighPrice", HighPrice)
        XMLUtil.SaveAttribute(oXMLMsgNode, "LowPrice", LowPrice)
        XMLUtil.SaveAttribute(oXMLMsgNode, "NetChange", NetChange)
        XMLUtil.SaveAttribute(oXMLMsgNode, "BidDepth", BidDepth)
        XMLUtil.SaveAttribute(oXMLMsgNode, "OfferDepth", OfferDepth)
        XMLUtil.SaveAttribute(oXMLMsgNode, "MarketMonth", MarketMonth)
        Return oXMLMsgNode.OuterXml
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Throw New Exception("Not implemented")
    End Sub
End Class
