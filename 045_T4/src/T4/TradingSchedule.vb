' Holds a trading calendar as a list of trade dates, each with timestamped market-mode events, and
' answers questions such as the mode at a given time or the next open or close. A compact text
' form round-trips through the packed-string constructors and the ToPackedString methods. In that
' form each date is encoded relative to the previous one, and its events may refer back to the
' first or previous date's event text, so dates must be parsed and written in the same order.
' After parsing, the schedule constructor pairs events into open and closed time windows, which
' GetClosedTimeForLiquidation searches. The queries walk the lists in stored order, so their
' results are chronological only when the dates and events are. The file also defines a user-level
' attribute and a static tracing wrapper.
Imports System.Xml

Namespace T4
Public Class TradingSchedule
    ''' <summary>
    ''' Dates are kept in the order they were parsed or added. The packed form and every query
    ''' depend on this order, and this class never sorts the list.
    ''' </summary>
    Public ReadOnly TradeDates As New List(Of TradeDate)
#Region "Nested Class"
    ''' <summary>
    ''' One trading day: ci is the base date that packed event offsets are measured from, and
    ''' SessionEvents holds the absolute event times.
    ''' </summary>
    Public Class TradeDate
        Implements IComparable(Of TradeDate)

        Public ReadOnly ci As DateTime

        Public ReadOnly SessionEvents As New List(Of SessionEvent)
        ''' <summary>
        ''' Holds the event text from the last parse or write, so a later date can be encoded as "f"
        ''' or "p" when its text matches. ToPackedString rebuilds it before comparing.
        ''' </summary>
        Private msPackedEvents As String = ""

        ''' <summary>
        ''' For local creation of a TradeDate
        ''' </summary>
        ''' <param name="pdTradeDate"></param>
        Public Sub New(ByVal pdTradeDate As DateTime)
            ' Rebuilding the value from Ticks keeps the instant but gives a DateTime of
            ' Unspecified kind.
            ci = New Date(pdTradeDate.Ticks)
        End Sub

        ''' <summary>
        ''' Parses one date entry of the form header(events; the split in the schedule constructor
        ''' has already removed the closing parenthesis. poFirst and poPrev must be the
        ''' already-parsed first and previous dates, because an empty or numeric header and the
        ''' "f"/"p" markers read from them.
        ''' </summary>
        Friend Sub New(ByVal psPackedString As String, ByVal poFirst As TradeDate, ByVal poPrev As TradeDate)
            Dim laFields() As String = psPackedString.Split("("c)
            If laFields.Length > 0 Then
                If String.IsNullOrWhiteSpace(laFields(0)) Then
                    ' An empty header means the previous date plus one day.
                    ci = poPrev.ci.AddDays(1)
                ElseIf laFields(0).Length = 8 Then
                    ' An eight-character header is an absolute date. If it does not parse,
                    ' TryParseExact leaves ci at DateTime.MinValue.
                    Date.TryParseExact(laFields(0), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, ci)
                Else
                    ' Any other header is a signed day offset from the previous date, so "3("
                    ' lands three days later; non-numeric text makes CInt throw.
                    ci = poPrev.ci.AddDays(CInt(laFields(0)))
                End If
            End If

            If laFields.Length > 1 Then
                Dim lsEvents As String = laFields(1)
                ' Only the first character is tested, so any text starting with f or p is a
                ' back-reference. ToPackedString always writes the first date with explicit
                ' events, because both references are Nothing for it.
                If lsEvents.StartsWith("f") Then
                    lsEvents = poFirst.msPackedEvents
                ElseIf lsEvents.StartsWith("p") Then
                    lsEvents = poPrev.msPackedEvents
                End If
                ' The resolved event text is stored rather than the marker, so a later "p" copies
                ' real events.
                msPackedEvents = lsEvents
                Dim laSessionEvents() As String = lsEvents.Split(","c)
                For Each lsEvent In laSessionEvents
                    If Not String.IsNullOrWhiteSpace(lsEvent) Then
                        ' Each event's offset is added to this date's ci, so the same text yields
                        ' different absolute times on different dates.
                        SessionEvents.Add(New SessionEvent(lsEvent, ci))
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Writes this date as a header plus events and refreshes msPackedEvents. Callers must pass
        ''' the dates written before it, in the order the reader will use; otherwise the relative
        ''' header and back-references decode to different dates.
        ''' </summary>
        Friend Function ToPackedString(ByVal poFirst As TradeDate, ByVal poPrev As TradeDate) As String
            Dim lsString As String = ""
            If poPrev Is Nothing Then
                lsString = String.Format("{0:yyyyMMdd}(", ci)
            Else
                ' CInt rounds TotalDays, so dates 3 days and 1 hour apart encode as 3.
                Dim liDiff As Integer = CInt(ci.Subtract(poPrev.ci).TotalDays)
                If liDiff = 1 Then
                    lsString = "("
                Else
                    lsString = String.Format("{0}(", liDiff)
                End If
            End If

            ' Rebuilt on every call so the comparisons below use the current events; each event
            ' piece ends with a comma.
            msPackedEvents = ""
            For Each loEvent In SessionEvents
                msPackedEvents &= loEvent.ToPackedString(ci)
            Next
            ' The first-date match is tried before the previous-date match, so when both hold, "f"
            ' is written.
            If poFirst IsNot Nothing AndAlso msPackedEvents = poFirst.msPackedEvents Then
                Return lsString & "f)"
            End If

            If poPrev IsNot Nothing AndAlso msPackedEvents = poPrev.msPackedEvents Then
                Return lsString & "p)"
            End If
            ' The trailing comma is dropped only from the output, while msPackedEvents keeps it.
            Return lsString & msPackedEvents.TrimEnd(","c) & ")"
        End Function

        ''' <summary>
        ''' Orders by date alone, which lets List.Sort put trade dates in chronological order.
        ''' </summary>
        Public Function CompareTo(ByVal other As TradeDate) As Integer Implements System.IComparable(Of TradeDate).CompareTo
            Return ci.CompareTo(other.ci)
        End Function

    End Class

    ''' <summary>
    ''' A span between two event times, built by the schedule constructor. Open True marks a trading
    ''' span from an Open to the following close or halt; False marks the gap from that point to the
    ''' next Open.
    ''' </summary>
    Private Class TimeWindow
        Sub New(ByVal begintime As DateTime, ByVal endtime As DateTime, ByVal open As Boolean)
            _BeginTime = begintime
            _EndTime = endtime
            _Open = open
        End Sub
        Private _BeginTime As DateTime
        Public ReadOnly Property BeginTime() As DateTime
            Get
                Return _BeginTime
            End Get
        End Property
        Private _EndTime As DateTime
        Public ReadOnly Property EndTime() As DateTime
            Get
                Return _EndTime
            End Get
        End Property
        Private _Open As Boolean = False
        Public ReadOnly Property Open() As Boolean
            Get
                Return _Open
            End Get
        End Property
    End Class
    ''' <summary>
    ''' A market-mode change at an absolute time. In packed form the time is written as an offset
    ''' from the trade date, in units of TickMultiplier ticks.
    ''' </summary>
    Public Class SessionEvent
        Implements IComparable(Of SessionEvent)

        Public ReadOnly Mode As MarketMode
        Public ReadOnly Time As DateTime
        ''' <summary>
        ''' A tick is 100 ns, so one unit is 100 seconds; 08:30 after the base date (30,600 s) packs
        ''' as 306.
        ''' </summary>
        Const TickMultiplier As Long = 1000000000

        Public Sub New(ByVal penMode As MarketMode, ByVal pdTime As DateTime)
            Mode = penMode
            Time = New Date(pdTime.Ticks)
        End Sub

        Friend Sub New(ByVal psPackedString As String, ByVal pdTradeDate As DateTime)
            Dim laFields() As String = psPackedString.Split("="c)
            ' Without an '=' both fields keep their default values.
            If laFields.Length > 1 Then
                ' The mode is packed as its integer value, so the text before '=' must be numeric.
                Mode = CType(CInt(laFields(0)), MarketMode)
                ' Invariant Decimal parsing keeps fractional units such as 306.5 (08:30:50), and
                ' the product is converted to whole ticks.
                Time = pdTradeDate.AddTicks(Convert.ToInt64(Convert.ToDecimal(laFields(1), Globalization.NumberFormatInfo.InvariantInfo) * TickMultiplier))
            End If
        End Sub

        Friend Function ToPackedString(ByVal pdTradeDate As DateTime) As String
            ' The result ends with a comma so event strings can be concatenated. For example, an
            ' event 90 seconds after the date has 900,000,000 ticks and is written as 0.9.
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0}={1},", CInt(Mode), Convert.ToDecimal(Time.Subtract(pdTradeDate).Ticks, Globalization.NumberFormatInfo.InvariantInfo) / TickMultiplier)
        End Function

        Public Function CompareTo(ByVal other As SessionEvent) As Integer Implements System.IComparable(Of SessionEvent).CompareTo
            Return Time.CompareTo(other.Time)
        End Function

    End Class

#End Region

#Region "New Validation"
    ''' <summary>
    ''' Returns True only when all three have values and firstDate &lt; checkDate &lt; secondDate;
    ''' both comparisons are strict, so equal times give False.
    ''' </summary>
    Private Function IsBetween(ByVal firstDate As DateTime?, ByVal secondDate As DateTime?, ByVal checkDate As DateTime?) As Boolean
        If firstDate.HasValue AndAlso secondDate.HasValue AndAlso checkDate.HasValue Then
            If (firstDate < checkDate) AndAlso (checkDate < secondDate) Then
                Return True
            End If
        End If
        Return False
    End Function

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Splitting on ')' yields one entry per date, and blank pieces such as the one after the final
    ''' ')' are skipped. Each TradeDate is built with the first date and the one just built, so
    ''' relative headers and back-references resolve.
    ''' </summary>
    Public Sub New(ByVal psPackedString As String)
        Dim lsDates() As String = psPackedString.Split(")"c)
        Dim loFirst As TradeDate = Nothing
        Dim loPrev As TradeDate = Nothing
        For Each lsDate In lsDates
            If Not String.IsNullOrWhiteSpace(lsDate) Then
                loPrev = New TradeDate(lsDate, loFirst, loPrev)
                If loFirst Is Nothing Then
                    loFirst = loPrev
                End If
                TradeDates.Add(loPrev)
            End If
        Next

        Try
            ' 9.4.0 Trading Window
            Dim ldOpen As DateTime? = Nothing
            Dim ldClosed As DateTime? = Nothing
            ' ldOpen/ldClosed hold a pending open window and ldClosed1/ldClosed2 a pending closed
            ' window. They live outside the date loop, so a window can start on one date and end
            ' on a later one.
            Dim ldClosed1 As DateTime? = Nothing
            Dim ldClosed2 As DateTime? = Nothing
            moOpenClosedWindows = New List(Of TimeWindow)()
            For Each loTradeDate In TradeDates
                ' Hold this date's latest Open and Halted times; they restart at each date.
                Dim ldOpen1 As DateTime? = Nothing
                Dim ldOpen2 As DateTime? = Nothing
                For Each loEvent In loTradeDate.SessionEvents
                    'Start Open and Closed Window
                    If loEvent.Mode = MarketMode.[Open] AndAlso Not ldOpen.HasValue Then
                        'Set new window start
                        ldOpen = loEvent.Time
                    ElseIf loEvent.Mode = MarketMode.Closed AndAlso ldOpen.HasValue Then
                        'Add/Set an open time window Between three days due to allow tradeing by adding new window when a an open time exist in log filed
                        If IsBetween(ldOpen1, loEvent.Time, ldOpen2) Then
                            ' IsBetween(ldOpen1, event, ldOpen2) checks that a Halted came after
                            ' the last Open and before this Closed; if so, the window ends at the
                            ' halt. For example, Open 08:30, Halted 12:00, Closed 15:00 gives an
                            ' open window from 08:30 to 12:00.
                            ldClosed = ldOpen2
                        Else
                            ldClosed = loEvent.Time
                        End If
                    End If
                    'End Open and Closed Window
                    'Start Closed and Open Window
                    If loEvent.Mode = MarketMode.Closed AndAlso Not ldClosed1.HasValue Then
                        'Add/Set an closed time window Between three days due to allow tradeing by adding new window when a an open time exist in log filed
                        If IsBetween(ldOpen1, loEvent.Time, ldOpen2) Then
                            ' The same halt rule applies, so in that example the closed window
                            ' starts at 12:00 and ends at the next Open, possibly on a later date.
                            ldClosed1 = ldOpen2
                        Else
                            ldClosed1 = loEvent.Time
                        End If
                    ElseIf loEvent.Mode = MarketMode.[Open] AndAlso ldClosed1.HasValue Then
                        'Set new window start and also set closed
                        ldClosed2 = loEvent.Time
                    End If
                    'Add TimeWindow
                    If ldOpen IsNot Nothing AndAlso ldClosed IsNot Nothing Then
                        ' A window is added as soon as both ends are known and then cleared, so
                        ' the next Open or Closed starts a new one.
                        moOpenClosedWindows.Add(New TimeWindow(CDate(ldOpen), CDate(ldClosed), True))
                        'Remove TimeWindow
                        ldOpen = Nothing
                        ldClosed = Nothing
                    End If
                    If ldClosed1 IsNot Nothing AndAlso ldClosed2 IsNot Nothing Then
                        moOpenClosedWindows.Add(New TimeWindow(CDate(ldClosed1), CDate(ldClosed2), False))
                        'Remove TimeWindow
                        ldClosed1 = Nothing
                        ldClosed2 = Nothing
                    End If
                    ' End 9.4.0 Trading Window
                    If loEvent.Mode = MarketMode.Open Then
                        ' Updated after the window logic so the current event is never compared
                        ' with itself.
                        ldOpen1 = loEvent.Time
                    ElseIf loEvent.Mode = MarketMode.Halted Then
                        ldOpen2 = loEvent.Time
                    End If
                Next
            Next
        Catch ex As Exception
            ' On an exception the error is traced and the windows built so far are kept;
            ' TradeDates is already filled at this point.
            Tracing.ErrorTrace(String.Format("TradingSchedule::New  Error: {0}", ex.ToString))
        End Try
    End Sub

    ''' <summary>
    ''' Filled only by the packed-string constructor. It stays empty after New(), so
    ''' GetClosedTimeForLiquidation then returns DateTime.MaxValue.
    ''' </summary>
    Private moOpenClosedWindows As New List(Of TimeWindow)()
#End Region


    ''' <summary>
    ''' Encodes each date against the first and previous dates in list order, mirroring the
    ''' packed-string constructor; an empty list gives an empty string.
    ''' </summary>
    Public Function ToPackedString() As String
        Dim lsString As String = ""
        Dim loFirst As TradeDate = Nothing
        Dim loPrev As TradeDate = Nothing
        For Each loDate In TradeDates
            lsString &= loDate.ToPackedString(loFirst, loPrev)
            If loFirst Is Nothing Then
                loFirst = loDate
            End If
            loPrev = loDate
        Next
        Return lsString
    End Function

    ''' <summary>
    ''' Writes the schedule as XML with absolute event times, unlike the packed form; the attribute
    ''' text format is up to XMLUtil.SaveAttribute.
    ''' </summary>
    Public Function ToXML() As String
        Dim loDoc As New XmlDocument
        Dim loTradingSchedule = loDoc.CreateNode(XmlNodeType.Element, "TradingSchedule", "")
        loDoc.AppendChild(loTradingSchedule)
        For Each loTradeDate In TradeDates
            Dim loDate As XmlNode = loDoc.CreateNode(XmlNodeType.Element, "TradeDate", "")
            loTradingSchedule.AppendChild(loDate)
            XMLUtil.SaveAttribute(loDate, "TradeDate", loTradeDate.ci)
            For Each loEvent In loTradeDate.SessionEvents
                Dim loNode As XmlNode = loDoc.CreateNode(XmlNodeType.Element, "SessionEvent", "")
                loDate.AppendChild(loNode)
                XMLUtil.SaveAttribute(loNode, "Mode", loEvent.Mode.ToString)
                XMLUtil.SaveAttribute(loNode, "Time", loEvent.Time)
            Next
        Next
        Return loTradingSchedule.OuterXml
    End Function

    ''' <summary>
    ''' Returns Expired once pdTime reaches the last trading date, but only when dates exist.
    ''' Otherwise the result is Undefined with no dates, Closed before the first event, or else the
    ''' mode of the last event in list order at or before pdTime.
    ''' </summary>
    Public Function GetMarketMode(ByVal pdTime As Date, ByVal pdLastTradingDate As Date) As MarketMode
        'If time expired
        If TradeDates.Count > 0 AndAlso pdTime >= pdLastTradingDate Then
            'Expired
            Return MarketMode.Expired
        End If
        Dim lnMode As MarketMode = MarketMode.Undefined
        If TradeDates.Count > 0 Then
            lnMode = MarketMode.Closed
        End If
        For Each loTradeDate In TradeDates
            For Each loSessionEvent In loTradeDate.SessionEvents
                ' There is no early exit: later matching events overwrite earlier ones, which
                ' yields the latest event only when the lists are chronological.
                If pdTime >= loSessionEvent.Time Then
                    lnMode = loSessionEvent.Mode
                End If
            Next
        Next
        Return lnMode
    End Function

    Public Function GetNextOpenTime(ByVal pdTime As Date, ByVal pdLastTradingDate As Date) As DateTime
        Dim loEvent As SessionEvent = GetNextEvent(pdTime, MarketMode.Open, pdLastTradingDate)
        If loEvent Is Nothing Then
            ' With no following Open the result is DateTime.MinValue. An Open at or after the last
            ' trading date comes back as pdLastTradingDate, through the Expired event.
            Return New Date
        Else
            Return loEvent.Time
        End If
    End Function

    ''' <summary>
    ''' The result is capped at pdLastTradingDate. DateTime.MinValue is returned when pdTime is past
    ''' that date, and also when no close is found, since MinValue passes the cap check.
    ''' </summary>
    Public Function GetNextClosedTime(ByVal pdTime As Date, ByVal pdLastTradingDate As Date) As DateTime
        Dim ldTime As DateTime = New Date
        If pdTime > pdLastTradingDate Then
            Return ldTime
        End If

        ldTime = GetNextClosedTime(pdTime)
        If ldTime >= pdLastTradingDate Then
            Return pdLastTradingDate
        Else
            Return ldTime
        End If
    End Function

    ''' <summary>
    ''' Searches only dates that have an event strictly before and one strictly after pdTime, so a
    ''' date is skipped when pdTime falls before its first event or after its last. Returns
    ''' DateTime.MinValue when no date qualifies.
    ''' </summary>
    Public Function GetNextClosedTime(ByVal pdTime As Date) As DateTime
        Dim ldTime As DateTime = New Date
        For Each loDate In TradeDates
            Dim lbEventBefore As Boolean = False
            Dim lbEventAfter As Boolean = False
            For Each loEvent In loDate.SessionEvents
                If loEvent.Time < pdTime Then
                    lbEventBefore = True
                End If

                If loEvent.Time > pdTime Then
                    lbEventAfter = True
                End If
            Next
            If lbEventBefore AndAlso lbEventAfter Then
                Dim loClosedEvent As SessionEvent = Nothing
                For Each loEvent In loDate.SessionEvents
                    If loEvent.Mode = MarketMode.Open Then
                        ' An Open drops the current candidate, so a close before a reopening is
                        ' replaced by the next close or halt. With Open 08:30, Halted 12:00, Open
                        ' 13:00, Closed 15:00 and pdTime 10:00, the result is 15:00 rather than
                        ' 12:00.
                        loClosedEvent = Nothing
                    End If
                    'Also get halted event to accomodate options exchange.
                    If loEvent.Mode = MarketMode.Closed OrElse loEvent.Mode = MarketMode.Halted Then
                        If loEvent.Time > pdTime AndAlso loClosedEvent Is Nothing Then
                            loClosedEvent = loEvent
                        End If
                    End If
                Next
                If loClosedEvent IsNot Nothing Then
                    ' The first qualifying date that has a candidate wins; a date with no
                    ' candidate lets the search go on.
                    Return loClosedEvent.Time
                End If
            End If
        Next
        Return ldTime
    End Function

    ''' <summary>
    ''' This function only work if we host both spot and future market in one datafeed and also with this break it has to include trading day open time
    ''' </summary>
    ''' <param name="pdTime"></param>
    ''' <returns>Closed time for liquidation.</returns>
    Public Function GetClosedTimeForLiquidation(ByVal pdTime As Date) As DateTime
        'Return NextClosedTime
        Dim ldTime As DateTime = DateTime.MaxValue
        ' Looks through the windows in build order for one containing pdTime, begin inclusive and
        ' end exclusive. Inside an open window the result is its end; inside a closed window it is
        ' the window's begin, that is, the earlier close or halt.
        Try
            Dim liTradeIndex As TimeWindow = Nothing
            For Each eventWindow As TimeWindow In moOpenClosedWindows
                If (eventWindow.BeginTime <= pdTime) AndAlso (pdTime < eventWindow.EndTime) Then
                    If eventWindow.Open Then
                        ldTime = eventWindow.EndTime
                    Else
                        ldTime = eventWindow.BeginTime
                    End If
                    Exit For
                End If
                If eventWindow.Open Then
                    ' Remembers the latest open window passed; it is used only when the loop
                    ' finishes without a match.
                    liTradeIndex = eventWindow
                End If
            Next
            ' When no window contains pdTime, the result falls back to the end of the last open
            ' window in the list. With no windows it stays DateTime.MaxValue.
            If ldTime.Equals(DateTime.MaxValue) AndAlso liTradeIndex IsNot Nothing Then
                ldTime = liTradeIndex.EndTime
            End If
        Catch ex As Exception
            Tracing.ErrorTrace(String.Format("TradingSchedule::GetNextClosedTimeForLiquidation  Error: {0}", ex.ToString))
        End Try
        Return ldTime
    End Function

    ''' <summary>
    ''' An empty mode list accepts any mode, so this returns the next event of any kind.
    ''' </summary>
    Public Function GetNextEvent(ByVal pdTime As Date, ByVal pdLastTradingDate As Date) As SessionEvent
        Dim loModes As New List(Of MarketMode)
        Return GetNextEvent(pdTime, loModes, pdLastTradingDate)
    End Function

    Public Function GetNextEvent(ByVal pdTime As Date, ByVal penMode As MarketMode, ByVal pdLastTradingDate As Date) As SessionEvent
        Dim loModes As New List(Of MarketMode)
        loModes.Add(penMode)
        Return GetNextEvent(pdTime, loModes, pdLastTradingDate)
    End Function

    ''' <summary>
    ''' Returns the first event in list order that is later than pdTime and has a listed mode. If
    ''' that event is at or after pdLastTradingDate, a new Expired event at pdLastTradingDate is
    ''' returned instead. Returns Nothing when pdTime is already past the last trading date or no
    ''' event follows.
    ''' </summary>
    Public Function GetNextEvent(ByVal pdTime As Date, ByVal penModes As List(Of MarketMode), ByVal pdLastTradingDate As Date) As SessionEvent
        If pdTime > pdLastTradingDate Then
            Return Nothing
        End If

        For Each loDate In TradeDates
            For Each loEvent In loDate.SessionEvents
                ' Both Nothing and an empty list accept every mode.
                If penModes Is Nothing OrElse penModes.Count = 0 OrElse penModes.Contains(loEvent.Mode) Then
                    If loEvent.Time > pdTime Then
                        If loEvent.Time >= pdLastTradingDate Then
                            Return New SessionEvent(MarketMode.Expired, pdLastTradingDate)
                        Else
                            Return loEvent
                        End If
                    End If
                End If
            Next
        Next
        Return Nothing
    End Function

End Class

''' <summary>
''' An attribute that carries the ConfigUserLevel given where it is applied; the code here only
''' stores the value.
''' </summary>
Public Class UserLevelAttribute
    Inherits Attribute
    Enum ConfigUserLevel
        Minimal
        Basic
        Advanced
    End Enum

    Private _UserLevel As ConfigUserLevel
    Public Property UserLevel() As ConfigUserLevel
        Get
            Return _UserLevel
        End Get
        Set(ByVal Value As ConfigUserLevel)
            _UserLevel = Value
        End Set
    End Property

    Public Sub New(ByVal level As ConfigUserLevel)
        UserLevel = level
    End Sub

End Class

''' <summary>
''' Static pass-throughs to System.Diagnostics.Trace, so output goes to whatever Trace listeners are
''' configured; the instance constructor does nothing.
''' </summary>
Public Class WebTrace
    Public Sub New()
    End Sub

    Public Shared Sub Indent()
        Trace.Indent()
    End Sub

    Public Shared Sub Unindent()
        Trace.Unindent()
    End Sub

    Public Shared Sub WriteIf(ByVal condition As Boolean, ByVal message As String)
        Trace.WriteIf(condition, message)
    End Sub

    Public Shared Sub Write(ByVal message As String)
        Trace.Write(message)
    End Sub

    Public Shared Sub WriteLineIf(ByVal condition As Boolean, ByVal message As String)
        Trace.WriteLineIf(condition, message)
    End Sub

    Public Shared Sub WriteLine(ByVal message As String)
        Trace.WriteLine(message)
    End Sub

    Public Shared Sub Flush()
        Trace.Flush()
    End Sub

    Public Shared Sub WriteIf(ByVal condition As Boolean, ByVal message As String, ByVal category As String)
        Trace.WriteIf(condition, message, category)
    End Sub

    Public Shared Sub Write(ByVal message As String, ByVal category As String)
        Trace.Write(message, category)
    End Sub

    Public Shared Sub WriteIf(ByVal condition As Boolean, ByVal o As Object)
        Trace.WriteIf(condition, o)
    End Sub

    Public Shared Sub Write(ByVal o As Object)
        Trace.Write(o)
    End Sub

    Public Shared Sub WriteIf(ByVal condition As Boolean, ByVal o As Object, ByVal category As String)
        Trace.WriteIf(condition, o, category)
    End Sub

    Public Shared Sub Write(ByVal o As Object, ByVal category As String)
        Trace.Write(o, category)
    End Sub

    Public Shared Sub WriteLineIf(ByVal condition As Boolean, ByVal message As String, ByVal category As String)
        Trace.WriteLineIf(condition, message, category)
    End Sub

    Public Shared Sub WriteLine(ByVal message As String, ByVal category As String)
        Trace.WriteLine(message, category)
    End Sub

    Public Shared Sub WriteLineIf(ByVal condition As Boolean, ByVal o As Object)
        Trace.WriteLineIf(condition, o)
    End Sub

    Public Shared Sub WriteLine(ByVal o As Object)
        Trace.WriteLine(o)
    End Sub

    Public Shared Sub WriteLineIf(ByVal condition As Boolean, ByVal o As Object, ByVal category As String)
        Trace.WriteLineIf(condition, o, category)
    End Sub

    Public Shared Sub WriteLine(ByVal o As Object, ByVal category As String)
        Trace.WriteLine(o, category)
    End Sub

    ''' <summary>
    ''' Forwards to Trace.Fail, which reports the message through the configured trace listeners.
    ''' </summary>
    Public Shared Sub Fail(ByVal message As String)
        Trace.Fail(message)
    End Sub

    Public Shared Sub Fail(ByVal message As String, ByVal detailMessage As String)
        Trace.Fail(message, detailMessage)
    End Sub

End Class
End Namespace
