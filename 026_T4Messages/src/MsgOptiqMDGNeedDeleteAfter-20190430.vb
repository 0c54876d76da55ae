' Converts three OPTIQ MDG market-data messages (a phase timetable and the start and end markers
' of a trade retransmission) between tagged text, object fields and an XML rendering. Each class
' inherits MsgOptiqMDGApplicationBase. InitMessageData resets the fields after the base has reset
' its own. BuildMessageBytes appends the base output, adds this message's tags and encodes the
' result as ASCII. ParseTag receives one tag name and value at a time and stores it, and
' BuildMessageXML writes the same values as attributes on an element named after the message type.
' A message round-trips only while the tag names in BuildMessageBytes match those in ParseTag; the
' timetable's repeating Phase group also depends on the order the tags arrive in.
Option Explicit On
Imports T4

#Region "OptiqMDGTimeTable"

''' <summary>
''' Holds a schedule of trading phases; Phases is a repeating group that is rebuilt from the tags in
''' the order they arrive.
''' </summary>
<Obsolete("Not needed after MDG segment change goes live near end of April, 2019", False)>
Public Class MsgOptiqMDGTimeTable
    Inherits MsgOptiqMDGApplicationBase

    ''' <summary>
    ''' Header values are kept as the raw strings that were parsed and are emitted unchanged.
    ''' </summary>
    Public RebroadcastIndicator As String
    Public EMM As String
    Public PatternID As String
    Public SymbolIndex As String
    ''' <summary>
    ''' Holds one entry per phaseTime tag parsed; InitMessageData assigns a new list, so the field
    ''' is not Nothing after that.
    ''' </summary>
    Public Phases As List(Of Phase)

    Public Sub New()
        ' Only the type and category are fixed here; the message starts with no data.
        MyBase.New(MessageType.OptiqMDGTimetable, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        ' Passes the message version and the received bytes to the base constructor, whose parsing
        ' reaches this class through ParseTag.
        MyBase.New(MessageType.OptiqMDGTimetable, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' The base is reset first. MarketDataSequenceNumber is declared in the base but is also
        ' reset here, and the new list drops any phases from earlier use.
        MyBase.InitMessageData()
        MarketDataSequenceNumber = sEmptyField
        RebroadcastIndicator = sEmptyField
        EMM = sEmptyField
        PatternID = sEmptyField
        SymbolIndex = sEmptyField
        Phases = New List(Of Phase)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStringBuffer As New Text.StringBuilder

        oStringBuffer.Append(BaseBuildMessage())

        ' Tags are written in a fixed order after the base header. The last AddTag argument is
        ' True for eMM, patternID, symbolIndex, phaseQualifier and orderEntryQualifier and False
        ' for the other tags, so choose it per tag when adding fields.
        AddTag(oStringBuffer, "mDSeqNum", MarketDataSequenceNumber, False)
        AddTag(oStringBuffer, "rebroadcastIndicator", RebroadcastIndicator, False)
        AddTag(oStringBuffer, "eMM", EMM, True)
        AddTag(oStringBuffer, "patternID", PatternID, True)
        AddTag(oStringBuffer, "symbolIndex", SymbolIndex, True)

        ' The count is written only when at least one phase exists, and it comes before the group.
        ' For example, two phases produce the count 2 followed by two runs of the seven phase
        ' tags.
        If Phases.Count > 0 Then
            AddTag(oStringBuffer, "Timetables", CStr(Phases.Count), False)
            For Each loPhase In Phases
                ' phaseTime must stay first in each run because ParseTag starts a new Phase only
                ' when it sees that tag.
                AddTag(oStringBuffer, "phaseTime", loPhase.PhaseTime, False)
                AddTag(oStringBuffer, "phaseId", loPhase.PhaseID, False)
                AddTag(oStringBuffer, "phaseQualifier", loPhase.PhaseQualifier, True)
                AddTag(oStringBuffer, "tradingPeriod", loPhase.TradingPeriod, False)
                AddTag(oStringBuffer, "orderEntryQualifier", loPhase.OrderEntryQualifier, True)
                AddTag(oStringBuffer, "session", loPhase.Session, False)
                AddTag(oStringBuffer, "scheduledEvent", loPhase.ScheduledEvent, False)
            Next
        End If

        ' Encoding.ASCII replaces any character outside 0 to 127 with a question mark.
        Return Text.Encoding.ASCII.GetBytes(oStringBuffer.ToString)
    End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psTagName As String, ByVal psValue As String) As Boolean
        ' Each recognised name overwrites its field, so if a header tag repeats, the last value
        ' wins.
        Select Case psTagName
            Case "mDSeqNum"
                MarketDataSequenceNumber = psValue

            Case "rebroadcastIndicator"
                RebroadcastIndicator = psValue

            Case "eMM"
                EMM = psValue

            Case "patternID"
                PatternID = psValue

            Case "symbolIndex"
                SymbolIndex = psValue

            ' The count tag is accepted and discarded. A VB Select Case branch does not fall
            ' through, so this branch does nothing and Phases grows only on phaseTime.
            Case "Timetables"
            Case "phaseTime"
                Phases.Add(New Phase)
                Phases(Phases.Count - 1).PhaseTime = psValue

            Case "phaseId"
                ' These tags update the newest Phase. If one arrives before any phaseTime,
                ' Phases.Count - 1 is -1 and the list indexer throws ArgumentOutOfRangeException.
                Phases(Phases.Count - 1).PhaseID = psValue

            Case "phaseQualifier"
                Phases(Phases.Count - 1).PhaseQualifier = psValue

            Case "tradingPeriod"
                Phases(Phases.Count - 1).TradingPeriod = psValue

            Case "orderEntryQualifier"
                Phases(Phases.Count - 1).OrderEntryQualifier = psValue

            Case "session"
                Phases(Phases.Count - 1).Session = psValue

            Case "scheduledEvent"
                Phases(Phases.Count - 1).ScheduledEvent = psValue

            Case Else
                ' Unknown tags with a non-empty value are reported through Tracing.EmailTraceOnce
                ' with Per.Day and a key built from the tag number and name. Unknown tags with
                ' empty values are ignored silently.
                If Not String.IsNullOrEmpty(psValue) Then Tracing.EmailTraceOnce(Per.Day, $"MsgOptiqMDGTimeTable.ParseTag(), Tag={piTag}, TagName={psTagName}", "MsgOptiqMDGFullTradeInformation.ParseTag(), Tag={0}, TagName={1}, Value={2} not expected for this message.", piTag, psTagName, psValue)
        End Select


        ' Returns True for every tag, including unexpected ones.
        Return True
    End Function

    Protected Overrides Function BuildMessageXML() As String
        Dim poRootNode As Xml.XmlNode
        Dim poDoc As New Xml.XmlDocument

        ' Builds a standalone document whose root element is named from MessageType.ToString; only
        ' the root's OuterXml is returned.
        poRootNode = poDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        poDoc.AppendChild(poRootNode)

        ' Base attributes are written before this message's attributes, so they come first on the
        ' element.
        SaveBaseAttributes(poRootNode)
        XMLUtil.SaveAttribute(poRootNode, "MarketDataSequenceNumber", MarketDataSequenceNumber)
        XMLUtil.SaveAttribute(poRootNode, "RebroadcastIndicator", RebroadcastIndicator)
        XMLUtil.SaveAttribute(poRootNode, "EMM", EMM)
        XMLUtil.SaveAttribute(poRootNode, "PatternID", PatternID)
        XMLUtil.SaveAttribute(poRootNode, "SymbolIndex", SymbolIndex)

        ' Each Phase becomes its own child element named Phases with seven attributes; with no
        ' phases the root has no children.
        For Each loPhase In Phases
            Dim loNode As Xml.XmlNode = poDoc.CreateNode(Xml.XmlNodeType.Element, "Phases", "")
            poRootNode.AppendChild(loNode)

            XMLUtil.SaveAttribute(loNode, "PhaseTime", loPhase.PhaseTime)
            XMLUtil.SaveAttribute(loNode, "PhaseID", loPhase.PhaseID)
            XMLUtil.SaveAttribute(loNode, "PhaseQualifier", loPhase.PhaseQualifier)
            XMLUtil.SaveAttribute(loNode, "TradingPeriod", loPhase.TradingPeriod)
            XMLUtil.SaveAttribute(loNode, "OrderEntryQualifier", loPhase.OrderEntryQualifier)
            XMLUtil.SaveAttribute(loNode, "Session", loPhase.Session)
            XMLUtil.SaveAttribute(loNode, "ScheduledEvent", loPhase.ScheduledEvent)
        Next

        Return poRootNode.OuterXml
    End Function

    ''' <summary>
    ''' Holds one timetable entry. Every field starts as the literal text nul, so a run that lacks
    ''' some tags keeps nul there, and that value is passed to AddTag and the XML unchanged.
    ''' </summary>
    Public Class Phase
        Public PhaseTime As String = "nul"
        Public PhaseID As String = "nul"
        Public PhaseQualifier As String = "nul"
        Public TradingPeriod As String = "nul"
        Public OrderEntryQualifier As String = "nul"
        Public Session As String = "nul"
        Public ScheduledEvent As String = "nul"
    End Class
End Class

''' <summary>
''' Marks the end of a trade retransmission. Its fields, tags and methods match
''' MsgOptiqMDGTradeRetransmissionStart, and only the MessageType passed to the base differs.
''' </summary>
<Obsolete("Not needed after MDG segment change goes live near end of April, 2019", False)>
Public Class MsgOptiqMDGTradeRetransmissionEnd
    Inherits MsgOptiqMDGApplicationBase

    Public RebroadcastIndicator As String
    Public EMM As String
    Public TradeRetransmissionStartTime As String
    Public TradeRetransmissionEndTime As String
    Public SymbolIndex As String

    Public Sub New()
        MyBase.New(MessageType.OptiqMDGTradeRetransmissionEnd, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.OptiqMDGTradeRetransmissionEnd, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' The base is reset first, then each field, including the inherited
        ' MarketDataSequenceNumber, is set to sEmptyField.
        MyBase.InitMessageData()
        MarketDataSequenceNumber = sEmptyField
        RebroadcastIndicator = sEmptyField
        EMM = sEmptyField
        TradeRetransmissionStartTime = sEmptyField
        TradeRetransmissionEndTime = sEmptyField
        SymbolIndex = sEmptyField
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStringBuffer As New Text.StringBuilder

        oStringBuffer.Append(BaseBuildMessage())

        ' All six tags pass False as the last AddTag argument, whereas eMM and symbolIndex pass
        ' True in the timetable message.
        AddTag(oStringBuffer, "mDSeqNum", MarketDataSequenceNumber, False)
        AddTag(oStringBuffer, "rebroadcastIndicator", RebroadcastIndicator, False)
        AddTag(oStringBuffer, "eMM", EMM, False)
        AddTag(oStringBuffer, "tradeRetransmissionStartTime", TradeRetransmissionStartTime, False)
        AddTag(oStringBuffer, "tradeRetransmissionEndTime", TradeRetransmissionEndTime, False)
        AddTag(oStringBuffer, "symbolIndex", SymbolIndex, False)


        Return Text.Encoding.ASCII.GetBytes(oStringBuffer.ToString)
    End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psTagName As String, ByVal psValue As String) As Boolean
        ' Each recognised tag overwrites one field; there is no repeating group here.
        Select Case psTagName
            Case "mDSeqNum"
                MarketDataSequenceNumber = psValue

            Case "rebroadcastIndicator"
                RebroadcastIndicator = psValue

            Case "eMM"
                EMM = psValue

            Case "tradeRetransmissionStartTime"
                TradeRetransmissionStartTime = psValue

            Case "tradeRetransmissionEndTime"
                TradeRetransmissionEndTime = psValue

            Case "symbolIndex"
                SymbolIndex = psValue

            Case Else
                ' Unexpected tags are traced only when their value is non-empty; parsing continues
                ' either way.
                If Not String.IsNullOrEmpty(psValue) Then Tracing.EmailTraceOnce(Per.Day, $"MsgOptiqMDGTradeRetransmissionEnd.ParseTag(), Tag={piTag}, TagName={psTagName}", "MsgOptiqMDGFullTradeInformation.ParseTag(), Tag={0}, TagName={1}, Value={2} not expected for this message.", piTag, psTagName, psValue)
        End Select


        Return True
    End Function

    Protected Overrides Function BuildMessageXML() As String
        Dim poDoc As New Xml.XmlDocument
        ' The root element is named from MessageType, the base attributes are followed by six
        ' attributes, and no child elements are added.
        Dim poRootNode As Xml.XmlNode = poDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        poDoc.AppendChild(poRootNode)

        SaveBaseAttributes(poRootNode)
        XMLUtil.SaveAttribute(poRootNode, "MarketDataSequenceNumber", MarketDataSequenceNumber)
        XMLUtil.SaveAttribute(poRootNode, "RebroadcastIndicator", RebroadcastIndicator)
        XMLUtil.SaveAttribute(poRootNode, "EMM", EMM)
        XMLUtil.SaveAttribute(poRootNode, "TradeRetransmissionStartTime", TradeRetransmissionStartTime)
        XMLUtil.SaveAttribute(poRootNode, "TradeRetransmissionEndTime", TradeRetransmissionEndTime)
        XMLUtil.SaveAttribute(poRootNode, "SymbolIndex", SymbolIndex)


        Return poRootNode.OuterXml
    End Function
End Class

''' <summary>
''' Marks the start of a trade retransmission, using the same layout as the end message. The type
''' OptiqMDGTradeRetransmissionStart is chosen at construction.
''' </summary>
<Obsolete("Not needed after MDG segment change goes live near end of April, 2019", False)>
Public Class MsgOptiqMDGTradeRetransmissionStart
    Inherits MsgOptiqMDGApplicationBase

    Public RebroadcastIndicator As String
    Public EMM As String
    Public TradeRetransmissionStartTime As String
    Public TradeRetransmissionEndTime As String
    Public SymbolIndex As String

    Public Sub New()
        MyBase.New(MessageType.OptiqMDGTradeRetransmissionStart, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.OptiqMDGTradeRetransmissionStart, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' Resets the base fields and then the six local fields to sEmptyField before any parsing
        ' or building.
        MyBase.InitMessageData()
        MarketDataSequenceNumber = sEmptyField
        RebroadcastIndicator = sEmptyField
        EMM = sEmptyField
        TradeRetransmissionStartTime = sEmptyField
        TradeRetransmissionEndTime = sEmptyField
        SymbolIndex = sEmptyField
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStringBuffer As New Text.StringBuilder

        oStringBuffer.Append(BaseBuildMessage())

        ' The tag order and the False flags match the end message exactly, so changes should be
        ' made to both classes together.
        AddTag(oStringBuffer, "mDSeqNum", MarketDataSequenceNumber, False)
        AddTag(oStringBuffer, "rebroadcastIndicator", RebroadcastIndicator, False)
        AddTag(oStringBuffer, "eMM", EMM, False)
        AddTag(oStringBuffer, "tradeRetransmissionStartTime", TradeRetransmissionStartTime, False)
        AddTag(oStringBuffer, "tradeRetransmissionEndTime", TradeRetransmissionEndTime, False)
        AddTag(oStringBuffer, "symbolIndex", SymbolIndex, False)


        Return Text.Encoding.ASCII.GetBytes(oStringBuffer.ToString)
    End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psTagName As String, ByVal psValue As String) As Boolean
        ' Tag names must equal those written in BuildMessageBytes, or the values are traced as
        ' unexpected instead of stored.
        Select Case psTagName
            Case "mDSeqNum"
                MarketDataSequenceNumber = psValue

            Case "rebroadcastIndicator"
                RebroadcastIndicator = psValue

            Case "eMM"
                EMM = psValue

            Case "tradeRetransmissionStartTime"
                TradeRetransmissionStartTime = psValue

            Case "tradeRetransmissionEndTime"
                TradeRetransmissionEndTime = psValue

            Case "symbolIndex"
                SymbolIndex = psValue

            Case Else
                If Not String.IsNullOrEmpty(psValue) Then Tracing.EmailTraceOnce(Per.Day, $"MsgOptiqMDGTradeRetransmissionStart.ParseTag(), Tag={piTag}, TagName={psTagName}", "MsgOptiqMDGFullTradeInformation.ParseTag(), Tag={0}, TagName={1}, Value={2} not expected for this message.", piTag, psTagName, psValue)
        End Select


        Return True
    End Function

    Protected Overrides Function BuildMessageXML() As String
        Dim poDoc As New Xml.XmlDocument
        Dim poRootNode As Xml.XmlNode = poDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        poDoc.AppendChild(poRootNode)

        ' The attribute names here are separate from the wire tag names, so renaming one set
        ' leaves the other unchanged.
        SaveBaseAttributes(poRootNode)
        XMLUtil.SaveAttribute(poRootNode, "MarketDataSequenceNumber", MarketDataSequenceNumber)
        XMLUtil.SaveAttribute(poRootNode, "RebroadcastIndicator", RebroadcastIndicator)
        XMLUtil.SaveAttribute(poRootNode, "EMM", EMM)
        XMLUtil.SaveAttribute(poRootNode, "TradeRetransmissionStartTime", TradeRetransmissionStartTime)
        XMLUtil.SaveAttribute(poRootNode, "TradeRetransmissionEndTime", TradeRetransmissionEndTime)
        XMLUtil.SaveAttribute(poRootNode, "SymbolIndex", SymbolIndex)

        Return poRootNode.OuterXml
    End Function
End Class
#End Region
