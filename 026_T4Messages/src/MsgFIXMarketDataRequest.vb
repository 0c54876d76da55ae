' Holds a market data subscription request and converts it between a FIX tag stream, parsed tags
' and XML. The request includes repeating groups for entry types, plain symbols, symbol records,
' trade sequence series and report codes. BuildMessageBytes writes each group as a count tag
' followed by one block per element, and the tags and their extra True flags vary by
' MessageVersion. ParseTag rebuilds the groups by appending each element tag as it arrives and
' ignores the count tags, so counts always come from the collections. Option Strict Off applies to
' the whole file, so implicit narrowing conversions here, such as passing Integer counts to
' AddTag, are not checked at compile time.
Option Strict Off

Imports System.Collections.Specialized

Public Class MsgFIXMarketDataRequest
    Inherits MsgFIXBase
    Public MDReqID As String
    Public SubscriptionRequestType As String
    Public MarketDepth As String
    Public MDUpdateType As String
    Public AggregatedBook As String
    ''' <summary>
    ''' Plain string lists. Each element becomes one repeated tag: 269 for entry types and 55 for
    ''' symbols.
    ''' </summary>
    Public MDEntryTypes As StringCollection
    Public Symbols As StringCollection
    Public ApplBeginSeqNo As String
    Public ApplEndSeqNo As String
    ''' <summary>
    ''' Symbol records with security details, used instead of Symbols by the two versions whose
    ''' builder writes tag 146 from FixSymbols.Count.
    ''' </summary>
    Public FixSymbols As GroupList(Of FIXSymbol)
    Public MDScope As String
    Public OpenCloseSettleFlag As String
    Public ApplicationQueueActionRequest As String
    ''' <summary>
    ''' Pairs of series and sequence number, written by one branch only and only when the list is
    ''' non-empty.
    ''' </summary>
    Public TradeSeqNoSeries As GroupList(Of FixTradeSeqNoSeries)
    Public MDSource As String
    ''' <summary>
    ''' Each code is written as one 10030 tag, and each 10030 tag read back appends one code.
    ''' </summary>
    Public MDReportCodes As List(Of String)
    Public MDQuoteType As String
    Public TradeDateStart As String
    Public TradeDateEnd As String
    Public SessionStartTime As String
    Public SessionEndTime As String
    Public ChartType As String
    Public DataFormat As String
    Public LastTrade As String


    Public Sub New()
        MyBase.New(MessageType.FIXMarketDataRequest, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXMarketDataRequest, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Creates fresh collections and empties every string, so a reused instance keeps no group
    ''' entries from earlier data. Every field is reset, including those only a few versions send.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        MDEntryTypes = New StringCollection
        Symbols = New StringCollection
        MDReqID = ""
        SubscriptionRequestType = ""
        MarketDepth = ""
        AggregatedBook = ""
        MDUpdateType = ""
        ApplBeginSeqNo = ""
        ApplEndSeqNo = ""
        MDQuoteType = ""
        TradeDateStart = ""
        TradeDateEnd = ""
        SessionStartTime = ""
        SessionEndTime = ""
        ChartType = ""
        DataFormat = ""
        FixSymbols = New GroupList(Of FIXSymbol)
        MDScope = ""
        OpenCloseSettleFlag = ""
        ApplicationQueueActionRequest = ""
        TradeSeqNoSeries = New GroupList(Of FixTradeSeqNoSeries)
        MDSource = ""
        MDReportCodes = New List(Of String)

        LastTrade = ""
    End Sub

    ''' <summary>
    ''' Writes the base header first, then one branch per version; an unmatched version yields only
    ''' the header. Within each branch a count tag comes directly before its elements. For example,
    ''' with MDEntryTypes holding "0" and "1", the stream gets 267 with 2, then 269 with 0 and 269
    ''' with 1.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sMessage As New System.Text.StringBuilder
        sMessage.Append(BaseBuildMessage)

        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            Case FIXUtil.FixMessageVersion.ICE
                AddTag(sMessage, "262", MDReqID)
                AddTag(sMessage, "263", SubscriptionRequestType)
                AddTag(sMessage, "264", MarketDepth)
                AddTag(sMessage, "265", MDUpdateType)
                ' The count is taken from the collection, so it always matches the number of 269
                ' tags that follow. An empty list still writes a count of zero.
                AddTag(sMessage, "267", MDEntryTypes.Count)
                For Each sEntry As String In MDEntryTypes
                    AddTag(sMessage, "269", sEntry)
                Next
                AddTag(sMessage, "146", Symbols.Count)
                For Each sSymbol As String In Symbols
                    AddTag(sMessage, "55", sSymbol)
                Next
            ' Sends only the request id and the sequence range, with ApplID from the base class.
            ' No entry types or symbols are written in this branch.
            Case FIXUtil.FixMessageVersion.CME_FIXFAST
                AddTag(sMessage, "1180", ApplID)
                AddTag(sMessage, "262", MDReqID)
                AddTag(sMessage, "1182", ApplBeginSeqNo)
                AddTag(sMessage, "1183", ApplEndSeqNo)
            Case FIXUtil.FixMessageVersion.LME
                AddTag(sMessage, "262", MDReqID)
                AddTag(sMessage, "263", SubscriptionRequestType)
                AddTag(sMessage, "264", MarketDepth)
                AddTag(sMessage, "265", MDUpdateType)
                AddTag(sMessage, "266", AggregatedBook, True)
                AddTag(sMessage, "267", MDEntryTypes.Count)
                For Each sEntry As String In MDEntryTypes
                    AddTag(sMessage, "269", sEntry)
                Next
                ' The series group is skipped entirely when empty, count included. The entry-type
                ' group above still writes a zero count.
                If TradeSeqNoSeries.Count > 0 Then
                    AddTag(sMessage, "7565", TradeSeqNoSeries.Count, True)
                    For Each t As FixTradeSeqNoSeries In TradeSeqNoSeries
                        AddTag(sMessage, "7555", t.TradeSeqNoSeries)
                        AddTag(sMessage, "7554", t.TradeSeqNo)
                    Next
                End If
                AddTag(sMessage, "146", Symbols.Count)
                For Each sSymbol As String In Symbols
                    AddTag(sMessage, "55", sSymbol)
                Next
                AddTag(sMessage, "10035", MDSource, True)
                ' The 10030 loop below runs even when the count is skipped, but with no codes it
                ' adds nothing. The output therefore matches putting the loop inside the If.
                If MDReportCodes.Count > 0 Then
                    AddTag(sMessage, "10041", MDReportCodes.Count, True)
                End If
                For Each s As String In MDReportCodes
                    AddTag(sMessage, "10030", s)
                Next
                AddTag(sMessage, "10042", LastTrade, True)
            Case FIXUtil.FixMessageVersion.NADEX
                AddTag(sMessage, "262", MDReqID)
                AddTag(sMessage, "263", SubscriptionRequestType)
                AddTag(sMessage, "264", MarketDepth)
                AddTag(sMessage, "265", MDUpdateType)
                AddTag(sMessage, "266", AggregatedBook)
                AddTag(sMessage, "267", MDEntryTypes.Count)
                For Each sEntry As String In MDEntryTypes
                    AddTag(sMessage, "269", sEntry)
                Next
                AddTag(sMessage, "146", Symbols.Count)
                For Each sSymbol As String In Symbols
                    AddTag(sMessage, "55", sSymbol)
                Next
            Case FIXUtil.FixMessageVersion.CBOE
                AddTag(sMessage, "262", MDReqID)
                AddTag(sMessage, "263", SubscriptionRequestType)
                AddTag(sMessage, "264", MarketDepth)
                AddTag(sMessage, "265", MDUpdateType)
                AddTag(sMessage, "266", AggregatedBook, True)
                AddTag(sMessage, "267", MDEntryTypes.Count)
                For Each sEntry As String In MDEntryTypes
                    AddTag(sMessage, "269", sEntry)
                Next
                ' The count comes from FixSymbols rather than Symbols. Each record writes its 55
                ' first and then its detail tags. In this branch only 55 and 336 are passed
                ' without the extra True argument.
                AddTag(sMessage, "146", FixSymbols.Count)
                For Each s As FIXSymbol In FixSymbols
                    AddTag(sMessage, "55", s.Symbol)
                    AddTag(sMessage, "48", s.SecurityID, True)
                    AddTag(sMessage, "22", s.SecurityIDSource, True)
                    AddTag(sMessage, "167", s.SecurityType, True)
                    AddTag(sMessage, "200", s.MaturityMonthYear, True)
                    AddTag(sMessage, "205", s.MaturityDay, True)
                    AddTag(sMessage, "201", s.PutOrCall, True)
                    AddTag(sMessage, "202", s.StrikePrice, True)
                    AddTag(sMessage, "336", s.TradingSessionID)
                Next
                AddTag(sMessage, "9315", MDScope, True)
                AddTag(sMessage, "286", OpenCloseSettleFlag, True)
                AddTag(sMessage, "6700", ApplicationQueueActionRequest, True)

            ' Uses the same record layout with these changes: SecurityID and SecurityType are
            ' passed without the True flag, exchange and description are added, and trading
            ' session is dropped. Six further fields follow the group.
            Case FIXUtil.FixMessageVersion.T4
                AddTag(sMessage, "262", MDReqID)
                AddTag(sMessage, "263", SubscriptionRequestType)
                AddTag(sMessage, "264", MarketDepth)
                AddTag(sMessage, "265", MDUpdateType, True)
                AddTag(sMessage, "266", AggregatedBook, True)
                AddTag(sMessage, "1070", MDQuoteType, True)
                AddTag(sMessage, "267", MDEntryTypes.Count)
                For Each sEntry As String In MDEntryTypes
                    AddTag(sMessage, "269", sEntry)
                Next
                AddTag(sMessage, "146", FixSymbols.Count)
                For Each s As FIXSymbol In FixSymbols
                    AddTag(sMessage, "55", s.Symbol)
                    AddTag(sMessage, "48", s.SecurityID)
                    AddTag(sMessage, "22", s.SecurityIDSource, True)
                    AddTag(sMessage, "167", s.SecurityType)
                    AddTag(sMessage, "200", s.MaturityMonthYear, True)
                    AddTag(sMessage, "205", s.MaturityDay, True)
                    AddTag(sMessage, "201", s.PutOrCall, True)
                    AddTag(sMessage, "202", s.StrikePrice, True)
                    AddTag(sMessage, "207", s.SecurityExchange, True)
                    AddTag(sMessage, "107", s.SecurityDesc, True)
                Next
                AddTag(sMessage, "3200", TradeDateStart, True)
                AddTag(sMessage, "3201", TradeDateEnd, True)
                AddTag(sMessage, "3202", SessionStartTime, True)
                AddTag(sMessage, "3203", SessionEndTime, True)
                AddTag(sMessage, "3204", ChartType, True)
                AddTag(sMessage, "3205", DataFormat, True)
        End Select

        Return System.Text.Encoding.ASCII.GetBytes(sMessage.ToString)

    End Function

    ''' <summary>
    ''' Base tags are tried first. If the base claims a tag, no local field or collection is
    ''' touched.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        If MyBase.ParseTag(piTag, psValue) Then
            Return True
        End If

        ' Makes sure the entry-type and symbol collections exist before any element is appended to
        ' them.
        If Me.MDEntryTypes Is Nothing Then Me.MDEntryTypes = New StringCollection
        If Me.Symbols Is Nothing Then Me.Symbols = New StringCollection
        If Me.FixSymbols Is Nothing Then Me.FixSymbols = New GroupList(Of FIXSymbol)

        Select Case piTag
            Case 262 : MDReqID = psValue
            Case 263 : SubscriptionRequestType = psValue
            Case 264 : MarketDepth = psValue
            Case 265 : MDUpdateType = psValue
            Case 266 : AggregatedBook = psValue
            ' Each 269 appends, so MDEntryTypes keeps the order in which entries appear in the
            ' stream.
            Case 269 : MDEntryTypes.Add(psValue)
            Case 55
                ' Tag 55 is routed by version so it lands in the collection that BuildMessageBytes
                ' counts for that version. That is FixSymbols for the two versions that send
                ' symbol records, and Symbols for all others. Changing one side without the other
                ' would lose the symbols on a round trip.
                Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
                    Case FIXUtil.FixMessageVersion.CBOE, FIXUtil.FixMessageVersion.T4
                        ' The record is fetched through GetActive with the tag number. The detail
                        ' tags below are set the same way on FixSymbols for every version, even
                        ' those whose builder never writes them.
                        FixSymbols.GetActive(piTag).Symbol = psValue
                    Case Else
                        Symbols.Add(psValue)
                End Select
            Case 1070 : MDQuoteType = psValue
            Case 1182 : ApplBeginSeqNo = psValue
            Case 1183 : ApplEndSeqNo = psValue
            Case 9315 : MDScope = psValue
            Case 286 : OpenCloseSettleFlag = psValue
            Case 6700 : ApplicationQueueActionRequest = psValue
            Case 48 : FixSymbols.GetActive(piTag).SecurityID = psValue
            Case 22 : FixSymbols.GetActive(piTag).SecurityIDSource = psValue
            Case 167 : FixSymbols.GetActive(piTag).SecurityType = psValue
            Case 200 : FixSymbols.GetActive(piTag).MaturityMonthYear = psValue
            Case 205 : FixSymbols.GetActive(piTag).MaturityDay = psValue
            Case 201 : FixSymbols.GetActive(piTag).PutOrCall = psValue
            Case 202 : FixSymbols.GetActive(piTag).StrikePrice = psValue
            Case 336 : FixSymbols.GetActive(piTag).TradingSessionID = psValue
            Case 207 : FixSymbols.GetActive(piTag).SecurityExchange = psValue
            Case 107 : FixSymbols.GetActive(piTag).SecurityDesc = psValue
            ' Series pairs use the same GetActive call on their own group list.
            Case 7555 : TradeSeqNoSeries.GetActive(piTag).TradeSeqNoSeries = psValue
            Case 7554 : TradeSeqNoSeries.GetActive(piTag).TradeSeqNo = psValue
            Case 10035 : MDSource = psValue
            Case 10030 : MDReportCodes.Add(psValue)
            Case 3200 : TradeDateStart = psValue
            Case 3201 : TradeDateEnd = psValue
            Case 3202 : SessionStartTime = psValue
            Case 3203 : SessionEndTime = psValue
            Case 3204 : ChartType = psValue
            Case 3205 : DataFormat = psValue
            Case 10042 : LastTrade = psValue
            ' Group count tags are accepted and discarded. Returning True keeps them from being
            ' treated as unknown, and counts are recomputed from the collections when building. So
            ' a 267 of 2 followed by three 269 tags yields three entry types.
            Case 146, 267, 7565, 10041
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Writes the scalar fields as attributes on a root element named after MessageType, then one
    ''' child element per collection entry. FIXSymbol and FixTradeSeqNoSeries entries add their own
    ''' markup through AddMessageXML, and each string entry gets a child element with a single
    ''' attribute.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXML As New System.Xml.XmlDocument, oNode As System.Xml.XmlNode

        oNode = oXML.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXML.AppendChild(oNode)

        SaveBaseAttributes(oNode)
        XMLUtil.SaveAttribute(oNode, "MDReqID", MDReqID)
        XMLUtil.SaveAttribute(oNode, "SubscriptionRequestType", SubscriptionRequestType)
        XMLUtil.SaveAttribute(oNode, "MarketDepth", MarketDepth)
        XMLUtil.SaveAttribute(oNode, "MDUpdateType", MDUpdateType)
        XMLUtil.SaveAttribute(oNode, "AggregatedBook", AggregatedBook)
        XMLUtil.SaveAttribute(oNode, "ApplBeginSeqNo", ApplBeginSeqNo)
        XMLUtil.SaveAttribute(oNode, "ApplEndSeqNo", ApplEndSeqNo)
        XMLUtil.SaveAttribute(oNode, "MDScope", MDScope)
        XMLUtil.SaveAttribute(oNode, "OpenCloseSettleFlag", OpenCloseSettleFlag)
        XMLUtil.SaveAttribute(oNode, "ApplicationQueueActionRequest", ApplicationQueueActionRequest)
        XMLUtil.SaveAttribute(oNode, "MDSource", MDSource)
        XMLUtil.SaveAttribute(oNode, "MDQuoteType", MDQuoteType)
        XMLUtil.SaveAttribute(oNode, "TradeDateStart", TradeDateStart)
        XMLUtil.SaveAttribute(oNode, "TradeDateEnd", TradeDateEnd)
        XMLUtil.SaveAttribute(oNode, "SessionStartTime", SessionStartTime)
        XMLUtil.SaveAttribute(oNode, "SessionEndTime", SessionEndTime)
        XMLUtil.SaveAttribute(oNode, "ChartType", ChartType)
        XMLUtil.SaveAttribute(oNode, "DataFormat", DataFormat)
        XMLUtil.SaveAttribute(oNode, "LastTrade", LastTrade)

        ' Children follow collection order, so entry types and symbols appear in the order they
        ' were parsed or added.
        For Each sEntryType As String In MDEntryTypes
            Dim oEntryTypeNode As System.Xml.XmlNode = oXML.CreateNode(Xml.XmlNodeType.Element, "MDEntryType", "")
            oNode.AppendChild(oEntryTypeNode)
            XMLUtil.SaveAttribute(oEntryTypeNode, "MDEntryType", sEntryType)
        Next

        For Each sSymbol As String In Symbols
            Dim oSymbolNode As System.Xml.XmlNode = oXML.CreateNode(Xml.XmlNodeType.Element, "Symbol", "")
            oNode.AppendChild(oSymbolNode)
            XMLUtil.SaveAttribute(oSymbolNode, "Symbol", sSymbol)
        Next

        For Each g As FIXSymbol In FixSymbols
            g.AddMessageXML(oNode)
        Next

        For Each b As FixTradeSeqNoSeries In TradeSeqNoSeries
            b.AddMessageXML(oNode)
        Next

        ' Each report code becomes an MDReportCode child holding its value in the Code attribute.
        For Each s As String In MDReportCodes
            Dim oGroupNode As System.Xml.XmlNode = oXML.CreateNode(Xml.XmlNodeType.Element, "MDReportCode", "")
            oNode.AppendChild(oGroupNode)
            XMLUtil.SaveAttribute(oGroupNode, "Code", s)
        Next

        Return oNode.OuterXml
    End Function
End Class
