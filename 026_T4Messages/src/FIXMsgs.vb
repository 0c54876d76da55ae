Imports System.Text
Imports System.Xml


''' <summary>
''' Security status request in the Depth category. Only the LME, NADEX and CBOE versions add body
''' tags, so any other version sends the base content alone.
''' </summary>
Public Class MsgFIXSecurityStatusRequest
    Inherits MsgFIXBase

    ''' <summary>
    ''' InitMessageData sets each of these fields to an empty string. A new field must be added
    ''' there too, or it stays Nothing until it is set.
    ''' </summary>
    Public SecurityStatusReqID As String
    Public Symbol As String
    Public SubscriptionRequestType As String
    Public SecurityIDSource As String
    Public SecurityType As String
    Public TradingSessionID As String

    Sub New()
        MyBase.New(MessageType.FIXSecurityStatusRequest, MessageCategory.Depth)
    End Sub

    ''' <summary>
    ''' Used for a received message. The fixed type and category are passed to the base together
    ''' with the version and raw bytes, so the base knows how to read them.
    ''' </summary>
    Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXSecurityStatusRequest, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' BaseInitMessageData runs first so the shared header fields are reset before this class's own
    ''' fields.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        SecurityStatusReqID = ""
        Symbol = ""
        SubscriptionRequestType = ""
        SecurityIDSource = ""
        SecurityType = ""
        TradingSessionID = ""
    End Sub

    ''' <summary>
    ''' The result is the base content followed by the body tags. The order of AddTag calls inside a
    ''' branch is the order the tags take in the output.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sbContent As New StringBuilder()

        sbContent.Append(BaseBuildMessage())

        ' MessageVersion is a Short cast to the enum. A version with no Case here, such as ICE,
        ' matches nothing, and the bytes hold only what BaseBuildMessage returned.
        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            Case FIXUtil.FixMessageVersion.LME : 'LME
                AddTag(sbContent, "324", SecurityStatusReqID, False)
                AddTag(sbContent, "55", Symbol, False)
                AddTag(sbContent, "263", SubscriptionRequestType, False)

            ' NADEX sends the same three tags, in the same order, as LME.
            Case FIXUtil.FixMessageVersion.NADEX

                AddTag(sbContent, "324", SecurityStatusReqID, False)
                AddTag(sbContent, "55", Symbol, False)
                AddTag(sbContent, "263", SubscriptionRequestType, False)
            ' CBOE adds the security ID source, security type and trading session. This moves
            ' subscription type (263) from third place to fifth, between 167 and 336.
            Case FIXUtil.FixMessageVersion.CBOE
                AddTag(sbContent, "324", SecurityStatusReqID, False)
                AddTag(sbContent, "55", Symbol, False)
                AddTag(sbContent, "22", SecurityIDSource, False)
                AddTag(sbContent, "167", SecurityType, False)
                AddTag(sbContent, "263", SubscriptionRequestType, False)
                AddTag(sbContent, "336", TradingSessionID, False)

        End Select
        ' Encoding.ASCII replaces any character outside ASCII with '?', so a field holding such
        ' characters does not come through unchanged.
        Return System.Text.Encoding.ASCII.GetBytes(sbContent.ToString())
    End Function

    ''' <summary>
    ''' If MyBase.ParseTag claims a tag, the Select below never sees it. All six body tags are
    ''' accepted whatever the version, so a message read as LME can still fill SecurityType from tag
    ''' 167. The method returns False for a tag that neither level knows.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        Dim bProcessed As Boolean

        bProcessed = MyBase.ParseTag(piTag, psValue)
        If bProcessed = False Then
            bProcessed = True
            Select Case piTag
                Case 324 : SecurityStatusReqID = psValue
                Case 55 : Symbol = psValue
                Case 263 : SubscriptionRequestType = psValue
                Case 22 : SecurityIDSource = psValue
                Case 167 : SecurityType = psValue
                Case 336 : TradingSessionID = psValue
                Case Else : bProcessed = False
            End Select
        End If
        Return bProcessed
    End Function

    ''' <summary>
    ''' Builds a standalone element named after MessageType, writes the base attributes first, and
    ''' returns only the element's OuterXml. All six fields are written regardless of version, in an
    ''' order that differs from the CBOE tag order.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xDoc As New XmlDocument()
        Dim xNode As XmlNode

        xNode = xDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        xDoc.AppendChild(xNode)
        SaveBaseAttributes(xNode)

        XMLUtil.SaveAttribute(xNode, "SecurityStatusReqID", SecurityStatusReqID, False)
        XMLUtil.SaveAttribute(xNode, "Symbol", Symbol, False)
        XMLUtil.SaveAttribute(xNode, "SecurityIDSource", SecurityIDSource, False)
        XMLUtil.SaveAttribute(xNode, "SecurityType", SecurityType, False)
        XMLUtil.SaveAttribute(xNode, "SubscriptionRequestType", SubscriptionRequestType, False)
        XMLUtil.SaveAttribute(xNode, "TradingSessionID", TradingSessionID, False)
        Return xNode.OuterXml
    End Function

End Class

''' <summary>
''' Sequence reset in the Misc category. It carries a new sequence number (tag 36) and a gap fill
''' flag (tag 123), both stored as received text.
''' </summary>
Public Class MsgFIXSequenceReset
    Inherits MsgFIXBase

    Public NewSeqNo As String
    Public GapFillFlag As String

    Sub New()
        MyBase.New(MessageType.FIXSequenceReset, MessageCategory.Misc)
    End Sub

    Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXSequenceReset, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        NewSeqNo = ""
        GapFillFlag = ""
    End Sub

    ''' <summary>
    ''' Every listed version writes the same two tags. Versions with no Case here, such as
    ''' CME_FIXFAST, get only the base content.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sbContent As New StringBuilder()

        sbContent.Append(BaseBuildMessage())

        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            ' In every branch NewSeqNo is passed with a final AddTag argument of False and
            ' GapFillFlag with True. Keep that pairing when adding a version.
            Case FIXUtil.FixMessageVersion.ICE : 'ICE
                AddTag(sbContent, "36", NewSeqNo, False)
                AddTag(sbContent, "123", GapFillFlag, True)
            Case FIXUtil.FixMessageVersion.CME
                AddTag(sbContent, "36", NewSeqNo, False)
                AddTag(sbContent, "123", GapFillFlag, True)
            Case FIXUtil.FixMessageVersion.LME : 'LME
                AddTag(sbContent, "36", NewSeqNo, False)
                AddTag(sbContent, "123", GapFillFlag, True)
            Case FIXUtil.FixMessageVersion.NADEX
                AddTag(sbContent, "36", NewSeqNo, False)
                AddTag(sbContent, "123", GapFillFlag, True)
            Case FIXUtil.FixMessageVersion.CBOE
                AddTag(sbContent, "36", NewSeqNo, False)
                AddTag(sbContent, "123", GapFillFlag, True)
            Case FIXUtil.FixMessageVersion.CFEBats
                AddTag(sbContent, "36", NewSeqNo, False)
                AddTag(sbContent, "123", GapFillFlag, True)
            Case FIXUtil.FixMessageVersion.LiffeUTP : 'Liffe
                AddTag(sbContent, "36", NewSeqNo, False)
                AddTag(sbContent, "123", GapFillFlag, True)
            ' Fidessa writes tag 123 before tag 36. The values match the other branches; only
            ' their order in the output changes.
            Case FIXUtil.FixMessageVersion.Fidessa
                AddTag(sbContent, "123", GapFillFlag, True)
                AddTag(sbContent, "36", NewSeqNo, False)
            Case FIXUtil.FixMessageVersion.EuronextOptiq
                AddTag(sbContent, "36", NewSeqNo, False)
                AddTag(sbContent, "123", GapFillFlag, True)
            Case FIXUtil.FixMessageVersion.T4
                AddTag(sbContent, "36", NewSeqNo, False)
                AddTag(sbContent, "123", GapFillFlag, True)
            Case FIXUtil.FixMessageVersion.QST
                AddTag(sbContent, "36", NewSeqNo, False)
                AddTag(sbContent, "123", GapFillFlag, True)
            ' MIAX uses the same reversed order as Fidessa. The remaining listed versions put 36
            ' first.
            Case FIXUtil.FixMessageVersion.MIAX
                AddTag(sbContent, "123", GapFillFlag, True)
                AddTag(sbContent, "36", NewSeqNo, False)
            Case FIXUtil.FixMessageVersion.Kalshi
                AddTag(sbContent, "36", NewSeqNo, False)
                AddTag(sbContent, "123", GapFillFlag, True)

        End Select
        Return System.Text.Encoding.ASCII.GetBytes(sbContent.ToString())
    End Function

    ''' <summary>
    ''' The base class gets the first chance at each tag. Only tags 36 and 123 are taken here, and
    ''' they are stored as text without checking the values.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        Dim bProcessed As Boolean

        bProcessed = MyBase.ParseTag(piTag, psValue)
        If bProcessed = False Then
            bProcessed = True
            Select Case piTag
                Case 36 : NewSeqNo = psValue
                Case 123 : GapFillFlag = psValue
                Case Else : bProcessed = False
            End Select
        End If
        Return bProcessed
    End Function

    ''' <summary>
    ''' Both fields are written as attributes even when the version would send neither tag.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xDoc As New XmlDocument()
        Dim xNode As XmlNode

        xNode = xDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        xDoc.AppendChild(xNode)
        SaveBaseAttributes(xNode)

        XMLUtil.SaveAttribute(xNode, "NewSeqNo", NewSeqNo, False)
        XMLUtil.SaveAttribute(xNode, "GapFillFlag", GapFillFlag, False)
        Return xNode.OuterXml
    End Function

End Class

''' <summary>
''' Order status request in the Order category. It has the widest field set in this file, including
''' repeating party and instrument-leg groups whose layout depends on the version.
''' </summary>
Public Class MsgFIXStatusRequest
    Inherits MsgFIXBase

    Public Account As String
    Public ClOrdID As String
    Public OrderID As String
    Public Side As String
    Public Symbol As String
    Public SecurityDesc As String
    Public ClientID As String 'trader id
    Public ExecBroker As String 'member id for CBOE
    Public SecurityType As String
    Public StrikePrice As String
    Public CorrelationClOrdID As String
    Public ManualOrderIndicator As String
    Public CFICode As String
    Public SecurityID As String
    Public SecurityExchange As String
    Public IDSource As String
    Public MaturityMonthYear As String
    Public MaturityDay As String
    Public PutOrCall As String
    Public Text As String
    ''' <summary>
    ''' Parties go out as a counted group only in the NADEX and Fidessa branches, and only when the
    ''' list is not empty.
    ''' </summary>
    Public Parties As MsgFIXRoot.GroupList(Of FIXParty)
    ''' <summary>
    ''' Instrument legs go out only in the LME branch, as a count tag 10010 followed by four tags
    ''' per leg.
    ''' </summary>
    Public InstrumentLegs As MsgFIXRoot.GroupList(Of FIXInstrumentLeg)
    Public SymbolSfx As String
    Public MaturityDate As String
    Public CountryIfIssue As String
    Public ExDestination As String
    Public PriceType As String
    Public SettlMethod As String

    Sub New()
        MyBase.New(MessageType.FIXStatusRequest, MessageCategory.Order)
    End Sub

    Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXStatusRequest, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Both group lists are replaced with new empty instances here, so re-initialising a message
    ''' drops any entries it held before.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        Account = ""
        ClOrdID = ""
        OrderID = ""
        Side = ""
        Symbol = ""
        SecurityDesc = ""
        ClientID = "" 'trader id
        ExecBroker = "" 'member id for CBOE
        SecurityType = ""
        StrikePrice = ""
        CorrelationClOrdID = ""
        Parties = New MsgFIXRoot.GroupList(Of FIXParty)()
        ManualOrderIndicator = ""
        CFICode = ""
        SecurityID = ""
        SecurityExchange = ""
        IDSource = ""
        MaturityMonthYear = ""
        MaturityDay = ""
        PutOrCall = ""
        Text = ""
        InstrumentLegs = New MsgFIXRoot.GroupList(Of FIXInstrumentLeg)()
        SymbolSfx = ""
        MaturityDate = ""
        CountryIfIssue = ""
        ExDestination = ""
        PriceType = ""
        SettlMethod = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sbContent As New StringBuilder()

        sbContent.Append(BaseBuildMessage())

        ' The Short version is cast to the enum once and held in a local for the Select.
        Dim msgVersion As FIXUtil.FixMessageVersion = CType(MessageVersion, FIXUtil.FixMessageVersion)
        Select Case msgVersion
            ' Each branch has its own order. CME starts with Account (1) and ClOrdID (11) and ends
            ' with CorrelationClOrdID (9717) and ManualOrderIndicator (1028).
            Case FIXUtil.FixMessageVersion.CME : 'CME
                AddTag(sbContent, "1", Account, True)
                AddTag(sbContent, "11", ClOrdID, False)
                AddTag(sbContent, "37", OrderID, True)
                AddTag(sbContent, "54", Side, False)
                AddTag(sbContent, "55", Symbol, False)
                AddTag(sbContent, "107", SecurityDesc, False)
                AddTag(sbContent, "109", ClientID, True)
                AddTag(sbContent, "167", SecurityType, False)
                AddTag(sbContent, "9717", CorrelationClOrdID, False)
                AddTag(sbContent, "1028", ManualOrderIndicator, False)
            ' CBOE starts with OrderID (37), includes ExecBroker (76) and the option fields 200,
            ' 205, 201 and 202, and puts Side (54) last.
            Case FIXUtil.FixMessageVersion.CBOE
                AddTag(sbContent, "37", OrderID, True)
                AddTag(sbContent, "11", ClOrdID, False)
                AddTag(sbContent, "109", ClientID, True)
                AddTag(sbContent, "1", Account, True)
                AddTag(sbContent, "76", ExecBroker, True)
                AddTag(sbContent, "55", Symbol, False)
                AddTag(sbContent, "48", SecurityID, False)
                AddTag(sbContent, "22", IDSource, True)
                AddTag(sbContent, "167", SecurityType, True)
                AddTag(sbContent, "200", MaturityMonthYear, True)
                AddTag(sbContent, "205", MaturityDay, True)
                AddTag(sbContent, "201", PutOrCall, True)
                AddTag(sbContent, "202", StrikePrice, True)
                AddTag(sbContent, "207", SecurityExchange, True)
                AddTag(sbContent, "54", Side, False)
            ' LME writes the leg count even when InstrumentLegs is empty, passing "0" with no leg
            ' tags after it. The legs sit between CFICode (461) and StrikePrice (202).
            Case FIXUtil.FixMessageVersion.LME : 'LME
                AddTag(sbContent, "11", ClOrdID, False)
                AddTag(sbContent, "55", Symbol, False)
                AddTag(sbContent, "461", CFICode, False)

                AddTag(sbContent, "10010", CStr(InstrumentLegs.Count), False)
                ' Each leg adds four tags in a fixed order: 10004, 10000, 541, 10001. With two
                ' legs that gives 10010 "2", then eight leg tags. ParseTag sends these same four
                ' numbers to the active leg.
                For Each leg As FIXInstrumentLeg In InstrumentLegs


                    AddTag(sbContent, "10004", leg.PromptType, False)
                    AddTag(sbContent, "10000", leg.MaturityRollingPrompt, True)
                    AddTag(sbContent, "541", leg.MaturityDate, True)
                    AddTag(sbContent, "10001", leg.MaturityAveragePrompt, True)

                Next
                AddTag(sbContent, "202", StrikePrice, True)
                AddTag(sbContent, "54", Side, False)
            ' NADEX skips the party group when Parties is empty, unlike the LME leg count. Two
            ' parties give 453 "2" followed by 448, 452, 448, 452.
            Case FIXUtil.FixMessageVersion.NADEX

                AddTag(sbContent, "11", ClOrdID, False)

                If Parties.Count > 0 Then
                    AddTag(sbContent, "453", CStr(Parties.Count), False)
                    For Each party As FIXParty In Parties


                        AddTag(sbContent, "448", party.PartyID, False)
                        AddTag(sbContent, "452", party.PartyRole, False)

                    Next
                End If
                AddTag(sbContent, "55", Symbol, False)
                AddTag(sbContent, "54", Side, False)

            ' Fidessa party entries carry three tags each, with PartyIDSource (447) between 448
            ' and 452. The group comes after Side and before PriceType, SettlMethod and
            ' ManualOrderIndicator.
            Case FIXUtil.FixMessageVersion.Fidessa
                AddTag(sbContent, "37", OrderID, False)
                AddTag(sbContent, "11", ClOrdID, True)
                AddTag(sbContent, "1", Account, False)
                AddTag(sbContent, "55", Symbol, False)
                AddTag(sbContent, "65", SymbolSfx, True)
                AddTag(sbContent, "48", SecurityID, True)
                AddTag(sbContent, "22", IDSource, True)
                AddTag(sbContent, "167", SecurityType, True)
                AddTag(sbContent, "461", CFICode, True)
                AddTag(sbContent, "200", MaturityMonthYear, True)
                AddTag(sbContent, "541", MaturityDate, True)
                AddTag(sbContent, "470", CountryIfIssue, True)
                AddTag(sbContent, "202", StrikePrice, True)
                AddTag(sbContent, "207", SecurityExchange, True)
                AddTag(sbContent, "107", SecurityDesc, True)
                AddTag(sbContent, "100", ExDestination, True)
                AddTag(sbContent, "54", Side, False)

                If Parties.Count > 0 Then
                    AddTag(sbContent, "453", CStr(Parties.Count), False)

                    For Each Party As FIXParty In Parties
                        AddTag(sbContent, "448", Party.PartyID, False)
                        AddTag(sbContent, "447", Party.PartyIDSource, False)
                        AddTag(sbContent, "452", Party.PartyRole, False)
                    Next
                End If

                AddTag(sbContent, "423", PriceType, True)
                AddTag(sbContent, "1193", SettlMethod, True)
                AddTag(sbContent, "1028", ManualOrderIndicator, True)
            ' DALLEDEX mirrors the CME field set but adds SecurityID, SecurityExchange and Text.
            ' Several fields use a different final AddTag argument here than in the CME branch.
            Case FIXUtil.FixMessageVersion.T4
                ' The T4 branch writes no group tags and reuses the SecurityID, SecurityExchange
                ' and Text fields, which CME does not send.
                AddTag(sbContent, "1", Account, True)
                AddTag(sbContent, "11", ClOrdID, True)
                AddTag(sbContent, "37", OrderID, False)
                AddTag(sbContent, "48", SecurityID, False)
                AddTag(sbContent, "54", Side, False)
                AddTag(sbContent, "55", Symbol, True)

                AddTag(sbContent, "207", SecurityExchange, True)
                AddTag(sbContent, "107", SecurityDesc, True)
                AddTag(sbContent, "109", ClientID, True)
                AddTag(sbContent, "167", SecurityType, True)
                AddTag(sbContent, "58", Text, True)
                AddTag(sbContent, "1028", ManualOrderIndicator, True)
            ' ICE, CME_FIXFAST and LiffeUTP have empty branches, so they produce the same bytes as
            ' an unlisted version: the base content only.
            Case FIXUtil.FixMessageVersion.ICE : 'ICE

            Case FIXUtil.FixMessageVersion.CME_FIXFAST

            Case FIXUtil.FixMessageVersion.LiffeUTP : 'Liffe

        End Select
        Return System.Text.Encoding.ASCII.GetBytes(sbContent.ToString())
    End Function

    ''' <summary>
    ''' Scalar tags are stored directly. Group tags go through GetActive with the tag number, so
    ''' which leg or party receives a value depends on GetActive. Any tag the base class claims
    ''' first never reaches this Select.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        Dim bProcessed As Boolean

        bProcessed = MyBase.ParseTag(piTag, psValue)
        If bProcessed = False Then
            bProcessed = True
            Select Case piTag
                Case 1 : Account = psValue
                Case 11 : ClOrdID = psValue
                Case 22 : IDSource = psValue
                Case 37 : OrderID = psValue
                Case 48 : SecurityID = psValue
                Case 54 : Side = psValue
                Case 55 : Symbol = psValue
                Case 76 : ExecBroker = psValue
                Case 107 : SecurityDesc = psValue
                Case 109 : ClientID = psValue
                Case 167 : SecurityType = psValue
                Case 200 : MaturityMonthYear = psValue
                Case 205 : MaturityDay = psValue
                Case 201 : PutOrCall = psValue
                Case 207 : SecurityExchange = psValue
                Case 58 : Text = psValue
                Case 9717 : CorrelationClOrdID = psValue
                Case 1028 : ManualOrderIndicator = psValue
                Case 202 : StrikePrice = psValue
                Case 461 : CFICode = psValue
                Case 10004 : InstrumentLegs.GetActive(piTag).PromptType = psValue
                Case 10000 : InstrumentLegs.GetActive(piTag).MaturityRollingPrompt = psValue
                ' Tag 541 is stored on the active instrument leg, not in this class's MaturityDate
                ' field.
                Case 541 : InstrumentLegs.GetActive(piTag).MaturityDate = psValue
                Case 10001 : InstrumentLegs.GetActive(piTag).MaturityAveragePrompt = psValue
                ' A Case with no statement leaves bProcessed True, so the count tags 10010 and 453
                ' report as handled without being stored. The builders recompute the counts from
                ' each list's Count.
                Case 10010 'do nothing
                Case 453 'do nothing
                Case 448 : Parties.GetActive(piTag).PartyID = psValue
                Case 452 : Parties.GetActive(piTag).PartyRole = psValue
                Case 65 : SymbolSfx = psValue
                Case 470 : CountryIfIssue = psValue
                Case 100 : ExDestination = psValue
                Case 423 : PriceType = psValue
                Case 1193 : SettlMethod = psValue
                Case Else : bProcessed = False
            End Select
        End If
        Return bProcessed
    End Function

    ''' <summary>
    ''' Every scalar field is written as an attribute whatever the version. Then each leg and each
    ''' party adds its own XML through AddMessageXML, with all legs before all parties.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xDoc As New XmlDocument()
        Dim xNode As XmlNode

        xNode = xDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        xDoc.AppendChild(xNode)
        SaveBaseAttributes(xNode)

        XMLUtil.SaveAttribute(xNode, "Account", Account, False)
        XMLUtil.SaveAttribute(xNode, "ClOrdID", ClOrdID, False)
        XMLUtil.SaveAttribute(xNode, "OrderID", OrderID, False)
        XMLUtil.SaveAttribute(xNode, "Side", Side, False)
        XMLUtil.SaveAttribute(xNode, "Symbol", Symbol, False)
        XMLUtil.SaveAttribute(xNode, "SecurityID", SecurityID, False)
        XMLUtil.SaveAttribute(xNode, "IDSource", IDSource, False)
        XMLUtil.SaveAttribute(xNode, "SecurityExchange", SecurityExchange, False)
        XMLUtil.SaveAttribute(xNode, "Text", Text, False)
        XMLUtil.SaveAttribute(xNode, "SecurityDesc", SecurityDesc, False)
        XMLUtil.SaveAttribute(xNode, "CFICode", CFICode, False)
        XMLUtil.SaveAttribute(xNode, "ClientID", ClientID, False)
        XMLUtil.SaveAttribute(xNode, "ExecBroker", ExecBroker, False)
        XMLUtil.SaveAttribute(xNode, "SecurityType", SecurityType, False)
        XMLUtil.SaveAttribute(xNode, "CorrelationClOrdID", CorrelationClOrdID, False)
        XMLUtil.SaveAttribute(xNode, "ManualOrderIndicator", ManualOrderIndicator, False)
        XMLUtil.SaveAttribute(xNode, "StrikePrice", StrikePrice, False)
        XMLUtil.SaveAttribute(xNode, "MaturityMonthYear", MaturityMonthYear, False)
        XMLUtil.SaveAttribute(xNode, "MaturityDay", MaturityDay, False)
        XMLUtil.SaveAttribute(xNode, "PutOrCall", PutOrCall, False)

        XMLUtil.SaveAttribute(xNode, "SymbolSfx", SymbolSfx, False)
        XMLUtil.SaveAttribute(xNode, "MaturityDate", MaturityDate, False)
        XMLUtil.SaveAttribute(xNode, "CountryIfIssue", CountryIfIssue, False)
        XMLUtil.SaveAttribute(xNode, "ExDestination", ExDestination, False)
        XMLUtil.SaveAttribute(xNode, "PriceType", PriceType, False)
        XMLUtil.SaveAttribute(xNode, "SettlMethod", SettlMethod, False)

        For Each Leg As FIXInstrumentLeg In InstrumentLegs
            Leg.AddMessageXML(xNode)
        Next

        For Each Prty As FIXParty In Parties
            Prty.AddMessageXML(xNode)
        Next
        Return xNode.OuterXml
    End Function

End Class

''' <summary>
''' Test request in the Misc category. Its one body field, TestReqID, is sent as tag 112.
''' </summary>
Public Class MsgFIXTestRequest
    Inherits MsgFIXBase

    Public TestReqID As String

    Sub New()
        MyBase.New(MessageType.FIXTestRequest, MessageCategory.Misc)
    End Sub

    Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXTestRequest, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        TestReqID = ""
    End Sub

    ''' <summary>
    ''' Every listed version writes only tag 112, and the branches differ only in AddTag's final
    ''' argument. It is False for LME, EuronextOptiq, MIAX and Kalshi and True for the rest.
    ''' Unlisted versions such as CME_FIXFAST get the base content only.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sbContent As New StringBuilder()

        sbContent.Append(BaseBuildMessage())

        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            Case FIXUtil.FixMessageVersion.ICE : 'ICE
                AddTag(sbContent, "112", TestReqID, True)
            Case FIXUtil.FixMessageVersion.CME : 'CME
                AddTag(sbContent, "112", TestReqID, True)
            Case FIXUtil.FixMessageVersion.LME : 'LME
                AddTag(sbContent, "112", TestReqID, False)
            Case FIXUtil.FixMessageVersion.NADEX

                AddTag(sbContent, "112", TestReqID, True)
            Case FIXUtil.FixMessageVersion.CBOE
                AddTag(sbContent, "112", TestReqID, True)
            Case FIXUtil.FixMessageVersion.CFEBats
                AddTag(sbContent, "112", TestReqID, True)
            Case FIXUtil.FixMessageVersion.LiffeUTP : 'Liffe
                AddTag(sbContent, "112", TestReqID, True)
            Case FIXUtil.FixMessageVersion.Fidessa
                AddTag(sbContent, "112", TestReqID, True)
            Case FIXUtil.FixMessageVersion.EuronextOptiq
                AddTag(sbContent, "112", TestReqID, False)
            Case FIXUtil.FixMessageVersion.T4
                AddTag(sbContent, "112", TestReqID, True)
            Case FIXUtil.FixMessageVersion.QST
                AddTag(sbContent, "112", TestReqID, True)
            Case FIXUtil.FixMessageVersion.MIAX
                AddTag(sbContent, "112", TestReqID, False)
            Case FIXUtil.FixMessageVersion.Kalshi
                AddTag(sbContent, "112", TestReqID, False)

        End Select
        Return System.Text.Encoding.ASCII.GetBytes(sbContent.ToString())
    End Function

    ''' <summary>
    ''' The base class is tried first. Only tag 112 is taken here, and any other tag it leaves
    ''' returns False.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        Dim bProcessed As Boolean

        bProcessed = MyBase.ParseTag(piTag, psValue)
        If bProcessed = False Then
            bProcessed = True
            Select Case piTag
                Case 112 : TestReqID = psValue
                Case Else : bProcessed = False
            End Select
        End If
        Return bProcessed
    End Function

    ''' <summary>
    ''' Writes the base attributes and then TestReqID, even when the version sends no tag 112.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xDoc As New XmlDocument()
        Dim xNode As XmlNode

        xNode = xDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        xDoc.AppendChild(xNode)
        SaveBaseAttributes(xNode)

        XMLUtil.SaveAttribute(xNode, "TestReqID", TestReqID, False)
        Return xNode.OuterXml
    End Function

End Class
