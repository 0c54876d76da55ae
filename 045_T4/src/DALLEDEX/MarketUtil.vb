' Static helpers that test exchange and contract IDs against configured filter strings, reconcile
' depth-buffer and depth-level subscriptions, and turn contract descriptions, month names,
' strategy types and integer expiries into flags, numbers or display text. The filters are
' comma-separated lists, and a leading "-" turns an allow list into a deny list. The five-argument
' IsContractSupported runs the exchange check first and consults the contract list only if that
' passes. IsDepthBufferSet and DepthSubscribeAtLeast share one ordering of buffer values, so for
' the values handled here, a buffer merged by the second is reported by the first as covering both
' inputs.
Namespace T4
Public Class MarketUtil
    ''' <summary>
    ''' The exchange ID is split on "_". An empty prefix accepts every ID without further checks.
    ''' Otherwise the first segment plus "_" must equal the prefix. After that, an empty list
    ''' accepts, a list starting with "-" excludes, and any other list includes.
    ''' </summary>
    Public Shared Function IsExchangeSupported(ByVal psExchangeID As String _
                                              , ByVal psSupportedExchangePrefix As String _
                                              , ByVal psSupportedExchanges As String) As Boolean

        Dim values() As String = Split(psExchangeID, "_")

        If psSupportedExchangePrefix = "" Then
            Return True
        ElseIf psSupportedExchangePrefix = (values(values.GetLowerBound(0)) & "_") Then
            If psSupportedExchanges = "" Then
                Return True
            ElseIf psSupportedExchanges.StartsWith("-") Then
                ' When the list contains "*", it is not split on commas. The whole list, minus the
                ' "-" and spaces, becomes one Like pattern tested against the second segment, and
                ' the result is negated.
                If psSupportedExchanges.Contains("*") Then
                    Return Not values(1) Like psSupportedExchanges.TrimStart("-"c).Replace(" ", "")
                Else
                    ' Wrapping both the list and the last segment in commas means only whole
                    ' entries match, case-insensitively. Deny list "-Eq, Ag" becomes ",Eq,Ag,", so
                    ' "X_eq" is found and rejected while "X_Equ" is not found and accepted.
                    Return InStr("," + psSupportedExchanges.TrimStart("-"c).Replace(" ", "") + ",", "," + values(values.GetUpperBound(0)) + ",", CompareMethod.Text) <= 0
                End If
            Else
                ' As in the deny branch, a list containing "*" is used whole as a single Like
                ' pattern against the second segment, so list "Eq*" accepts "X_Eq2".
                If psSupportedExchanges.Contains("*") Then
                    Return values(1) Like psSupportedExchanges.Replace(" ", "")
                Else
                    ' Same whole-entry, case-insensitive test as the deny branch, but a hit
                    ' accepts: list "Eq, Ag" accepts "X_ag" and rejects "X_A".
                    Return InStr("," + psSupportedExchanges.Replace(" ", "") + ",", "," + values(values.GetUpperBound(0)) + ",", CompareMethod.Text) > 0
                End If
            End If
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' An empty list accepts any contract, and a leading "-" makes the list a deny list. An entry
    ''' matches either the whole contract ID or, when written as a letter followed by "*", any ID
    ''' starting with that letter. Comparison ignores case, and spaces are stripped from the list
    ''' but not from the ID.
    ''' </summary>
    Public Shared Function IsContractSupported(ByVal psContractID As String _
                                               , ByVal psSupportedContracts As String) As Boolean

        If psSupportedContracts = "" Then
            Return True
        ElseIf psSupportedContracts.StartsWith("-") Then
            If InStr("," + psSupportedContracts.TrimStart("-"c).Replace(" ", "") + ",", "," + psContractID + ",", CompareMethod.Text) > 0 Then
                Return False
            ElseIf InStr("," + psSupportedContracts.TrimStart("-"c).Replace(" ", "") + ",", "," + Left(psContractID, 1) + "*,", CompareMethod.Text) > 0 Then
                Return False
            Else
                Return True
            End If
        Else
            If InStr("," + psSupportedContracts.Replace(" ", "") + ",", "," + psContractID + ",", CompareMethod.Text) > 0 Then
                Return True
            ElseIf InStr("," + psSupportedContracts.Replace(" ", "") + ",", "," + Left(psContractID, 1) + "*,", CompareMethod.Text) > 0 Then
                Return True
            Else
                Return False
            End If
        End If

    End Function
    ''' <summary>
    ''' A rejected exchange returns False whatever the contract list says. With an empty prefix and
    ''' empty lists, everything is accepted.
    ''' </summary>
    Public Shared Function IsContractSupported(ByVal psExchangeID As String _
                                               , ByVal psContractID As String _
                                               , ByVal psSupportedExchangePrefix As String _
                                               , ByVal psSupportedExchanges As String _
                                               , ByVal psSupportedContracts As String) As Boolean

        If IsExchangeSupported(psExchangeID, psSupportedExchangePrefix, psSupportedExchanges) Then
            Return IsContractSupported(psContractID, psSupportedContracts)
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns True when penCheckFor already provides what penCheckIn asks for. Speeds rank Fast
    ''' over Smart over Slow, and a value covers every value of its own or a slower speed, with or
    ''' without Trade. TradeOnly is covered only by All and the Trade variants, which are exactly
    ''' the values IsDepthTradeFeed accepts. For example, (Smart, SlowTrade) gives True and
    ''' (FastSmart, TradeOnly) gives False.
    ''' </summary>
    Public Shared Function IsDepthBufferSet(ByVal penCheckFor As DepthBuffer _
                                           , ByVal penCheckIn As DepthBuffer) As Boolean

        Select Case penCheckFor
            Case DepthBuffer.All
                Return True
            Case DepthBuffer.FastTrade
                Select Case penCheckIn
                    Case DepthBuffer.NoSubscription, DepthBuffer.SlowTrade, DepthBuffer.SmartTrade, DepthBuffer.SlowSmart, DepthBuffer.Smart, DepthBuffer.FastSmart, DepthBuffer.FastTrade, DepthBuffer.TradeOnly
                        Return True
                    Case Else
                        Return False
                End Select
            Case DepthBuffer.FastSmart
                Select Case penCheckIn
                    Case DepthBuffer.NoSubscription, DepthBuffer.SlowTrade, DepthBuffer.SmartTrade, DepthBuffer.SlowSmart, DepthBuffer.Smart, DepthBuffer.FastSmart, DepthBuffer.FastTrade
                        Return True
                    Case Else
                        Return False
                End Select
            Case DepthBuffer.SmartTrade
                Select Case penCheckIn
                    Case DepthBuffer.NoSubscription, DepthBuffer.SlowTrade, DepthBuffer.SmartTrade, DepthBuffer.SlowSmart, DepthBuffer.Smart, DepthBuffer.TradeOnly
                        Return True
                    Case Else
                        Return False
                End Select
            Case DepthBuffer.Smart
                Select Case penCheckIn
                    Case DepthBuffer.NoSubscription, DepthBuffer.SlowTrade, DepthBuffer.SmartTrade, DepthBuffer.SlowSmart, DepthBuffer.Smart
                        Return True
                    Case Else
                        Return False
                End Select
            Case DepthBuffer.SlowTrade
                Select Case penCheckIn
                    Case DepthBuffer.NoSubscription, DepthBuffer.SlowTrade, DepthBuffer.SlowSmart, DepthBuffer.TradeOnly
                        Return True
                    Case Else
                        Return False
                End Select
            Case DepthBuffer.SlowSmart
                Select Case penCheckIn
                    Case DepthBuffer.NoSubscription, DepthBuffer.SlowTrade, DepthBuffer.SlowSmart
                        Return True
                    Case Else
                        Return False
                End Select
            ' As penCheckFor, TradeOnly covers only itself and NoSubscription, since it carries no
            ' speed.
            Case DepthBuffer.TradeOnly
                Select Case penCheckIn
                    Case DepthBuffer.NoSubscription, DepthBuffer.TradeOnly
                        Return True
                    Case Else
                        Return False
                End Select
            ' NoSubscription, and any value not listed above, covers only NoSubscription.
            Case Else
                Return (penCheckIn = DepthBuffer.NoSubscription)
        End Select

    End Function
    ''' <summary>
    ''' True only for All, TradeOnly and the three Trade variants, the same set that
    ''' IsDepthBufferSet lets cover TradeOnly.
    ''' </summary>
    Public Shared Function IsDepthTradeFeed(ByVal penDepthBuffer As DepthBuffer) As Boolean
        Select Case penDepthBuffer
            Case DepthBuffer.SlowTrade, DepthBuffer.SmartTrade, DepthBuffer.All, DepthBuffer.FastTrade, DepthBuffer.TradeOnly
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Returns the smallest buffer that covers both inputs. Its speed is the faster of the two, and
    ''' it is a Trade variant if either input is a Trade variant or TradeOnly; All beats everything.
    ''' For example, required Smart with current SlowTrade gives SmartTrade, and required TradeOnly
    ''' with current FastSmart gives FastTrade.
    ''' </summary>
    Public Shared Function DepthSubscribeAtLeast(ByVal penRequired As DepthBuffer _
                                                , ByVal penCurrent As DepthBuffer) As DepthBuffer

        Select Case penRequired
            Case DepthBuffer.All
                Return DepthBuffer.All
            Case DepthBuffer.FastTrade
                If penCurrent = DepthBuffer.All Then
                    Return DepthBuffer.All
                Else
                    Return DepthBuffer.FastTrade
                End If
            Case DepthBuffer.FastSmart
                Select Case penCurrent
                    Case DepthBuffer.All
                        Return DepthBuffer.All
                    Case DepthBuffer.FastTrade, DepthBuffer.SmartTrade, DepthBuffer.SlowTrade, DepthBuffer.TradeOnly
                        Return DepthBuffer.FastTrade
                    Case Else
                        Return DepthBuffer.FastSmart
                End Select
            Case DepthBuffer.SmartTrade
                Select Case penCurrent
                    Case DepthBuffer.All
                        Return DepthBuffer.All
                    Case DepthBuffer.FastTrade, DepthBuffer.FastSmart
                        Return DepthBuffer.FastTrade
                    Case Else
                        Return DepthBuffer.SmartTrade
                End Select
            Case DepthBuffer.Smart
                Select Case penCurrent
                    Case DepthBuffer.All
                        Return DepthBuffer.All
                    Case DepthBuffer.FastTrade
                        Return DepthBuffer.FastTrade
                    Case DepthBuffer.FastSmart
                        Return DepthBuffer.FastSmart
                    Case DepthBuffer.SmartTrade, DepthBuffer.SlowTrade, DepthBuffer.TradeOnly
                        Return DepthBuffer.SmartTrade
                    Case Else
                        Return DepthBuffer.Smart
                End Select
            Case DepthBuffer.SlowTrade
                Select Case penCurrent
                    Case DepthBuffer.All
                        Return DepthBuffer.All
                    Case DepthBuffer.FastTrade, DepthBuffer.FastSmart
                        Return DepthBuffer.FastTrade
                    Case DepthBuffer.SmartTrade, DepthBuffer.Smart
                        Return DepthBuffer.SmartTrade
                    Case Else
                        Return DepthBuffer.SlowTrade
                End Select
            Case DepthBuffer.SlowSmart
                Select Case penCurrent
                    Case DepthBuffer.All
                        Return DepthBuffer.All
                    Case DepthBuffer.FastTrade
                        Return DepthBuffer.FastTrade
                    Case DepthBuffer.SmartTrade
                        Return DepthBuffer.SmartTrade
                    Case DepthBuffer.SlowTrade, DepthBuffer.TradeOnly
                        Return DepthBuffer.SlowTrade
                    Case DepthBuffer.FastSmart
                        Return DepthBuffer.FastSmart
                    Case DepthBuffer.Smart
                        Return DepthBuffer.Smart
                    Case Else
                        Return DepthBuffer.SlowSmart
                End Select
            Case DepthBuffer.TradeOnly
                Select Case penCurrent
                    Case DepthBuffer.All
                        Return DepthBuffer.All
                    Case DepthBuffer.FastTrade, DepthBuffer.FastSmart
                        Return DepthBuffer.FastTrade
                    Case DepthBuffer.SmartTrade, DepthBuffer.Smart
                        Return DepthBuffer.SmartTrade
                    Case DepthBuffer.SlowSmart, DepthBuffer.SlowTrade
                        Return DepthBuffer.SlowTrade
                    Case Else
                        Return DepthBuffer.TradeOnly
                End Select
            ' A required NoSubscription, or any unlisted value, returns the current subscription
            ' unchanged, so it is never lowered.
            Case Else
                Return penCurrent
        End Select

    End Function
    ''' <summary>
    ''' Levels are ranked by their underlying integer values and the larger one wins; on a tie the
    ''' current value is returned.
    ''' </summary>
    Public Shared Function DepthSubscribeAtLeast(ByVal penRequired As DepthLevels _
                                                , ByVal penCurrent As DepthLevels) As DepthLevels

        If CInt(penRequired) > CInt(penCurrent) Then
            Return penRequired
        Else
            Return penCurrent
        End If

    End Function

    ''' <summary>
    ''' The check is case-insensitive and the text may appear anywhere, so "e-mini" and "E-Micro"
    ''' both count.
    ''' </summary>
    Public Shared Function IsEMiniContract(ByVal psContractDescription As String) As Boolean

        Return (psContractDescription.ToUpper.Contains("E-MINI")) OrElse (psContractDescription.ToUpper.Contains("E-MICRO"))

    End Function

    ''' <summary>
    ''' Accepts only three-letter English abbreviations after trimming and upper-casing, so "jan "
    ''' gives 1 but "January" does not match. An unrecognised value is traced as an error and
    ''' returns 0, which callers must treat as no month.
    ''' </summary>
    Public Shared Function MonthNameToInt(ByVal psMonth As String) As Integer

        Select Case psMonth.Trim.ToUpper
            Case "JAN"
                Return 1
            Case "FEB"
                Return 2
            Case "MAR"
                Return 3
            Case "APR"
                Return 4
            Case "MAY"
                Return 5
            Case "JUN"
                Return 6
            Case "JUL"
                Return 7
            Case "AUG"
                Return 8
            Case "SEP"
                Return 9
            Case "OCT"
                Return 10
            Case "NOV"
                Return 11
            Case "DEC"
                Return 12
            Case Else
                Trace.WriteLine(String.Format("MarketUtil::MonthNameToInt [{0}] not recognised", psMonth.Trim.ToUpper), "Error")
                Return 0
        End Select

    End Function
    ''' <summary>
    ''' Any description containing "WEEK" counts, unless IsWeeklyEuropeanContract also claims it, so
    ''' the two functions never both return True for the same text.
    ''' </summary>
    Public Shared Function IsWeeklyContract(ByVal psContractDescription As String) As Boolean

        Return (psContractDescription.ToUpper.Contains("WEEK")) AndAlso (IsWeeklyEuropeanContract(psContractDescription) = False)

    End Function
    ''' <summary>
    ''' Requires "WEEK" together with "PREM-QTE" or "VOL-QTE", all case-insensitive; "WEEK" on its
    ''' own is left to IsWeeklyContract.
    ''' </summary>
    Public Shared Function IsWeeklyEuropeanContract(ByVal psContractDescription As String) As Boolean

        Return (psContractDescription.ToUpper.Contains("PREM-QTE") OrElse (psContractDescription.ToUpper.Contains("VOL-QTE"))) AndAlso (psContractDescription.ToUpper.Contains("WEEK"))

    End Function

    ''' <summary>
    ''' Wraps the MarketStrikeDetails constructor, which does all the work.
    ''' </summary>
    Public Shared Function GetMarketStrikeDetails(ByVal contracttype As ContractType, ByVal details As String) As MarketStrikeDetails

        Return New MarketStrikeDetails(contracttype, details)

    End Function
    ''' <summary>
    ''' Substrings are taken at fixed positions, so the integer must have at least eight digits laid
    ''' out as yyyyMMdd; a shorter value makes Substring throw.
    ''' </summary>
    Public Shared Function GetExpiryDate(ByVal piExpiryDate As Integer) As DateTime

        Dim lsValue As String = CStr(piExpiryDate)
        Dim lsYear As String = lsValue.Substring(0, 4)
        Dim lsMonth As String = lsValue.Substring(4, 2)
        Dim lsDay As String = lsValue.Substring(6, 2)

        ' A day part of 00 would make the DateTime constructor throw, so it is turned into day 01.
        If lsDay = "00" Then lsDay = "01"

        Return New DateTime(CInt(lsYear), CInt(lsMonth), CInt(lsDay))

    End Function
    Public Shared Function GetExpiryDate(ByVal piExpiryDate As Integer _
                                        , ByVal penExpiryDisplay As ExpiryDisplayMode) As String

        Dim lsValue As String = CStr(piExpiryDate)
        Dim lsYear As String = lsValue.Substring(0, 4)
        Dim lsMonth As String = lsValue.Substring(4, 2)
        Dim lsDay As String = lsValue.Substring(6, 2)
        ' Stripping leading zeros turns a day like 07 into 7 and a 00 day into an empty string, so
        ' such an expiry prints with no day in front.
        lsDay = lsDay.TrimStart("0"c)

        Select Case penExpiryDisplay
            Case ExpiryDisplayMode.MonthCodeAnd1DigitYear
                ' The day is followed by the month code from MarketIDGenerator.MonthToString and
                ' the last year digit; the next mode uses the last two digits instead.
                Return String.Format("{0}{1}{2}", lsDay, MarketIDGenerator.MonthToString(CInt(lsMonth)), lsYear.Substring(3, 1))
            Case ExpiryDisplayMode.MonthCodeAnd2DigitYear
                Return String.Format("{0}{1}{2}", lsDay, MarketIDGenerator.MonthToString(CInt(lsMonth)), lsYear.Substring(2, 2))
            Case Else
                ' The date is built on day 1 because only month and year are formatted, which also
                ' keeps a 00 day from throwing. The MMMyy month abbreviation follows the current
                ' culture.
                Dim lotsOfDates As New DateTime(CInt(lsYear), CInt(lsMonth), 1)
                Dim result = String.Format("{0}{1:MMMyy}", lsDay, lotsOfDates)
                Return result

        End Select

    End Function

    ''' <summary>
    ''' None and plain CalendarSpread map to an empty string, and InterContractSpread and
    ''' SACBOTSoybeanSpread share "IC".
    ''' </summary>
    Public Shared Function GetStrategyAbbreviation(ByVal penStrategyType As StrategyType) As String

        Select Case penStrategyType
            Case StrategyType.None, StrategyType.CalendarSpread
                Return ""
            Case StrategyType.RTCalendarSpread
                Return "RT"
            Case StrategyType.InterContractSpread _
                                     , StrategyType.SACBOTSoybeanSpread
                Return "IC"
            Case StrategyType.FixedPriceRatioSpread
                Return "FPR"
            Case StrategyType.Butterfly
                Return "BF"
            Case StrategyType.Condor
                Return "CON"
            Case StrategyType.DoubleButterfly
                Return "DBF"
            Case StrategyType.Pack
                Return "PK"
            Case StrategyType.PackSpread
                Return "PKS"
            Case StrategyType.PackButterfly
                Return "PKB"
            Case StrategyType.MonthVsPack
                Return "MvP"
            Case StrategyType.Bundle
                Return "BUN"
            Case StrategyType.AveragePriceBundle
                Return "APB"
            Case StrategyType.BundleSpread
                Return "BUNS"
            Case StrategyType.Strip
                Return "STP"
            Case StrategyType.AveragePriceStrip
                Return "APS"
            Case StrategyType.AveragePriceStripSpread
                Return "APSS"
            Case StrategyType.Horizontal
                Return "HZ"
            Case StrategyType.Vertical
                Return "VT"
            Case StrategyType.Diagonal
                Return "DG"
            Case StrategyType.Straddle
                Return "STD"
            Case StrategyType.Strangle
                Return "STG"
            Case StrategyType.TreasurySpread
                Return "TSYS"
            Case StrategyType.Generic
                Return "GN"
            Case StrategyType.Ratio1x2
                Return "R1x2"
            Case StrategyType.Ratio1x3
                Return "R1x3"
            Case StrategyType.Ratio2x3
                Return "R2x3"
            Case StrategyType.Double
                Return "DBL"
            Case StrategyType.RiskReversal
                Return "RR"
            Case StrategyType.XmasTree
                Return "XT"
            Case StrategyType.ThreeWay
                Return "3W"
            Case Else
                ' An unlisted type uses its enum name, with any "Covered" shortened to "C"; a
                ' member named CoveredX would show as "CX".
                Return penStrategyType.ToString.Replace("Covered", "C")
        End Select

    End Function

End Class
End Namespace
