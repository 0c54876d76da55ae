' Maps a moment in time to the trading day it belongs to. Times after a daily change time count
' toward the next day, and per-weekday and per-date change times and non-trading days are parsed
' from an exceptions string. GetTradeDate and GetTradeDateAlt do the mapping, and the prior and
' next helpers step the input a day at a time and remap until the trade date changes. The change
' helpers return the change moment on a given trade date. The Alt variants use the alternate
' change time with no overrides but still skip non-trading days.
Namespace T4
    '-------------------------------------------------------------------------
    ' Handles potential market holidays in trade date computation
    Public Class TradeDate
        ''' <summary>
        ''' Only the time-of-day parts of these values are used.
        ''' </summary>
        Private ReadOnly mDayChangeTime As DateTime
        Private ReadOnly mDayChangeTimeAlt As DateTime
        ''' <summary>
        ''' Change time overrides by weekday and by calendar date; a date override wins over a
        ''' weekday one.
        ''' </summary>
        Private ReadOnly mChangeTimeWeekDays As New Dictionary(Of DayOfWeek, DateTime)
        Private ReadOnly mChangeTimeDays As New Dictionary(Of DateTime, DateTime)
        ''' <summary>
        ''' Weekdays and calendar dates, at midnight, that can never be a trade date.
        ''' </summary>
        Private ReadOnly mNonTradingWeekDays As New HashSet(Of DayOfWeek)
        Private ReadOnly mNonTradingDays As New HashSet(Of DateTime)

        ' mDayChangeTime e.g: 23:00
        ' pExceptions e.g: "SUN=23:00;MON=19:00;WED=N;TUE=N;20180806=N" 
        Public Sub New(pDayChangeTime As DateTime, pExceptions As String, pDayChangeTimeAlt As DateTime)
            Me.mDayChangeTime = pDayChangeTime
            Me.mDayChangeTimeAlt = pDayChangeTimeAlt
            ' Entries without exactly one '=' are traced with the whole string and skipped. Keys
            ' that are neither a weekday abbreviation nor numeric are ignored silently, as are
            ' numeric keys not in yyyyMMdd form.
            Dim dExceptions = pExceptions.Split(";"c)
            For Each dException In dExceptions
                If String.IsNullOrWhiteSpace(dException) Then Continue For
                Dim dExcentionItem = dException.Split("="c)
                If dExcentionItem.Length = 2 Then
                    Select Case dExcentionItem(0).ToLower()
                        Case "mon"
                            ParseExceptionWeekDay(dExcentionItem(1), DayOfWeek.Monday)
                        Case "tue"
                            ParseExceptionWeekDay(dExcentionItem(1), DayOfWeek.Tuesday)
                        Case "wed"
                            ParseExceptionWeekDay(dExcentionItem(1), DayOfWeek.Wednesday)
                        Case "thu"
                            ParseExceptionWeekDay(dExcentionItem(1), DayOfWeek.Thursday)
                        Case "fri"
                            ParseExceptionWeekDay(dExcentionItem(1), DayOfWeek.Friday)
                        Case "sat"
                            ParseExceptionWeekDay(dExcentionItem(1), DayOfWeek.Saturday)
                        Case "sun"
                            ParseExceptionWeekDay(dExcentionItem(1), DayOfWeek.Sunday)
                        Case Else
                            If IsNumeric(dExcentionItem(0)) Then
                                ParseExceptionDay(dExcentionItem(1), dExcentionItem(0))
                            End If
                    End Select
                Else
                    Trace.WriteLine($"TradeDate(), Exception in invalid format: '{pExceptions}'", "Error")
                End If
            Next
        End Sub

        Private Sub ParseExceptionWeekDay(pEx As String, pDOW As DayOfWeek)
            ' A value starting with N marks the day non-trading. Any other value that parses as a
            ' date/time sets the override, and a later entry for the same day replaces an earlier
            ' one. Values that fail both tests are ignored.
            If Left(pEx, 1) = "N" Then
                Me.mNonTradingWeekDays.Add(pDOW)
            ElseIf IsDate(pEx) Then
                Me.mChangeTimeWeekDays(pDOW) = CDate(pEx)
            End If
        End Sub

        Private Sub ParseExceptionDay(pEx As String, psDay As String)
            Dim d As DateTime
            ' The parsed date has no time part, matching the .Date values it is later looked up
            ' with.
            If Date.TryParseExact(psDay, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then
                If Left(pEx, 1) = "N" Then
                    Me.mNonTradingDays.Add(d)
                ElseIf IsDate(pEx) Then
                    Me.mChangeTimeDays(d) = CDate(pEx)
                End If
            End If
        End Sub

        Public Function GetTradeDate(pDateTime As DateTime) As DateTime
            Dim dTradeDate = pDateTime.Date
            Dim dDayChangeTime As DateTime = Me.mDayChangeTime

            ' Overrides are looked up by the input's own calendar date, before any shift to the
            ' next day.
            If Me.mChangeTimeDays.Count > 0 AndAlso Me.mChangeTimeDays.ContainsKey(pDateTime.Date) Then
                dDayChangeTime = Me.mChangeTimeDays(pDateTime.Date)
            ElseIf Me.mChangeTimeWeekDays.Count > 0 AndAlso Me.mChangeTimeWeekDays.ContainsKey(pDateTime.DayOfWeek) Then
                dDayChangeTime = Me.mChangeTimeWeekDays(pDateTime.DayOfWeek)
            End If

            ' A time strictly after the change time moves to the next day, while a time exactly at
            ' it stays. With 23:00, Friday 23:30 maps to Saturday and Friday 23:00 to Friday.
            If pDateTime > pDateTime.Date.Add(dDayChangeTime.TimeOfDay) Then
                dTradeDate = dTradeDate.AddDays(1)
            End If

            Try
                Dim bIsNonTradeDate As Boolean = True
                ' Skips forward one day at a time until the date is neither a listed non-trading
                ' date nor a listed weekday; with SAT=N;SUN=N, Friday 23:30 ends on Monday.
                ' AddDays past DateTime.MaxValue throws, and the catch traces it and returns the
                ' date reached.
                While bIsNonTradeDate = True
                    bIsNonTradeDate = False

                    If Me.mNonTradingDays.Count > 0 AndAlso Me.mNonTradingDays.Contains(dTradeDate) Then
                        dTradeDate = dTradeDate.AddDays(1)
                        bIsNonTradeDate = True

                    ElseIf Me.mNonTradingWeekDays.Count > 0 AndAlso Me.mNonTradingWeekDays.Contains(dTradeDate.DayOfWeek) Then
                        dTradeDate = dTradeDate.AddDays(1)
                        bIsNonTradeDate = True
                    End If
                End While
            Catch ex As Exception
                Trace.WriteLine($"TradeDate.GetTradeDate(), Error: {ex}", "Error")
            End Try

            Return dTradeDate
        End Function

        Public Function GetTradeDateAlt(pDateTime As DateTime) As DateTime
            Dim dTradeDate = pDateTime.Date
            ' The per-weekday and per-date change time overrides are not applied here, but the
            ' same non-trading skip below still is.
            Dim dDayChangeTime As DateTime = Me.mDayChangeTimeAlt

            If pDateTime > pDateTime.Date.Add(dDayChangeTime.TimeOfDay) Then
                dTradeDate = dTradeDate.AddDays(1)
            End If

            Try
                Dim bIsNonTradeDate As Boolean = True
                While bIsNonTradeDate = True
                    bIsNonTradeDate = False

                    If Me.mNonTradingDays.Count > 0 AndAlso Me.mNonTradingDays.Contains(dTradeDate) Then
                        dTradeDate = dTradeDate.AddDays(1)
                        bIsNonTradeDate = True

                    ElseIf Me.mNonTradingWeekDays.Count > 0 AndAlso Me.mNonTradingWeekDays.Contains(dTradeDate.DayOfWeek) Then
                        dTradeDate = dTradeDate.AddDays(1)
                        bIsNonTradeDate = True
                    End If
                End While
            Catch ex As Exception
                Trace.WriteLine($"TradeDate.GetTradeDateAlt(), Error: {ex}", "Error")
            End Try

            Return dTradeDate
        End Function

        Public Function GetPriorTradeDate(pdTime As DateTime) As DateTime
            Dim dCurrTradeDate = Me.GetTradeDate(pdTime)
            Dim dPriorTradeDate = dCurrTradeDate
            Dim dTime = pdTime
            ' Steps the input back a day at a time and remaps, because a non-trading day maps
            ' forward and can repeat the current trade date. With MON=N and 23:00, Tuesday 10:00
            ' gives Tuesday, and Monday 10:00 also gives Tuesday. The loop therefore continues to
            ' Sunday 10:00, which gives Sunday.
            Do
                dTime = dTime.AddDays(-1)
                dPriorTradeDate = Me.GetTradeDate(dTime)
            Loop While dPriorTradeDate >= dCurrTradeDate
            Return dPriorTradeDate
        End Function

        Public Function GetPriorTradeDateAlt(pdTime As DateTime) As DateTime
            Dim dCurrTradeDate = Me.GetTradeDateAlt(pdTime)
            Dim dPriorTradeDate = dCurrTradeDate
            Dim dTime = pdTime
            Do
                dTime = dTime.AddDays(-1)
                dPriorTradeDate = Me.GetTradeDateAlt(dTime)
            Loop While dPriorTradeDate >= dCurrTradeDate
            Return dPriorTradeDate
        End Function

        Public Function GetNextTradeDate(pdTime As DateTime) As DateTime
            Dim dCurrTradeDate = Me.GetTradeDate(pdTime)
            Dim dNextTradeDate = dCurrTradeDate
            Dim dTime = pdTime
            ' Mirrors the prior search, stepping forward until the mapped date is strictly later.
            Do
                dTime = dTime.AddDays(1)
                dNextTradeDate = Me.GetTradeDate(dTime)
            Loop While dNextTradeDate <= dCurrTradeDate
            Return dNextTradeDate
        End Function

        Public Function GetNextTradeDateChange(pdTime As DateTime) As DateTime
            Dim dCurrTradeDate = Me.GetTradeDate(pdTime)
            ' The result is the change moment on the current trade date, the point after which
            ' times stop mapping to it.
            Return Me.GetTradeDateChange(dCurrTradeDate)
        End Function

        Public Function GetNextTradeDateChangeAlt(pdTime As DateTime) As DateTime
            Dim dCurrTradeDate = Me.GetTradeDateAlt(pdTime)
            Return Me.GetTradeDateChangeAlt(dCurrTradeDate)
        End Function

        Public Function GetPriorTradeDateChange(pdTime As DateTime) As DateTime
            ' Uses the prior trade date, so the result is the moment that earlier trade date
            ' ended.
            Dim dCurrTradeDate = Me.GetPriorTradeDate(pdTime)
            Return Me.GetTradeDateChange(dCurrTradeDate)
        End Function

        Public Function GetPriorTradeDateChangeAlt(pdTime As DateTime) As DateTime
            Dim dCurrTradeDate = Me.GetPriorTradeDateAlt(pdTime)
            Return Me.GetTradeDateChangeAlt(dCurrTradeDate)
        End Function

        ' pDateTime is a trade date, e.g. 2018-01-05
        Private Function GetTradeDateChange(pDateTime As DateTime) As DateTime
            Dim dDayChangeTime As DateTime = Me.mDayChangeTime
            ' Uses the same override order as GetTradeDate: date, then weekday, then default. E.g.
            ' FRI=17:00 with a Friday trade date gives Friday 17:00.
            If Me.mChangeTimeDays.Count > 0 AndAlso Me.mChangeTimeDays.ContainsKey(pDateTime.Date) Then
                dDayChangeTime = Me.mChangeTimeDays(pDateTime.Date)
            ElseIf Me.mChangeTimeWeekDays.Count > 0 AndAlso Me.mChangeTimeWeekDays.ContainsKey(pDateTime.DayOfWeek) Then
                dDayChangeTime = Me.mChangeTimeWeekDays(pDateTime.DayOfWeek)
            End If
            Return pDateTime.Date.Add(dDayChangeTime.TimeOfDay)
        End Function

        Private Function GetTradeDateChangeAlt(pDateTime As DateTime) As DateTime
            Dim dDayChangeTime As DateTime = Me.mDayChangeTimeAlt
            Return pDateTime.Date.Add(dDayChangeTime.TimeOfDay)
        End Function

    End Class

End Namespace
