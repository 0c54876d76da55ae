' Holds per-contract strike conversion and option-model settings, filled from a
' semicolon-separated list of NAME=VALUE pairs given to the constructor. ParseStrikeDetails resets
' the conversion defaults, then walks each pair, upper-cases the name, and stores the parsed value
' in a private field that a read-only property exposes. Values that fail to parse are mostly
' ignored, so earlier or default values stand. Pairs are applied in order, so a later pair can
' override an earlier one. IsEmpty tells callers whether any non-blank input was applied; the
' parameterless constructor leaves every field at its declared default.
Namespace T4
    Public Class ContractStrikeDetails

        ''' <summary>
        ''' Leaves all fields at their declarations: IsEmpty is True, both multipliers are 0 rather
        ''' than the 1 a parse would set, and the two conversion methods hold their enum's zero
        ''' value.
        ''' </summary>
        Sub New()

        End Sub

        ''' <summary>
        ''' Parses immediately. A Nothing, empty or blank string applies nothing and leaves IsEmpty
        ''' True, and parse errors are traced rather than thrown to the caller.
        ''' </summary>
        Sub New(strikedetails As String)
            ParseStrikeDetails(strikedetails)
        End Sub

        ''' <summary>
        ''' True until parsing has split a non-blank input. It turns False even when no pair was
        ''' recognised, and stays True if an exception stops the parse partway through.
        ''' </summary>
        ReadOnly Property IsEmpty As Boolean
            Get
                Return mblnIsEmpty
            End Get
        End Property

        Private mblnIsEmpty As Boolean = True

        ''' <summary>
        ''' Multiplier set by SM; it pairs with TicksStrikeConversionMethod, and an unparseable SM
        ''' value resets both of them.
        ''' </summary>
        ReadOnly Property TicksStrikeMultiplier As Double
            Get
                Return mdblTicksStrikeMultiplier
            End Get
        End Property
        Private mdblTicksStrikeMultiplier As Double

        ''' <summary>
        ''' Multiplier set by PSM; an unparseable PSM value resets it to 1 and
        ''' PriceStrikeConversionMethod to NoConversion.
        ''' </summary>
        ReadOnly Property PriceStrikeMultiplier As Double
            Get
                Return mdblPriceStrikeMultiplier
            End Get
        End Property
        Private mdblPriceStrikeMultiplier As Double

        ''' <summary>
        ''' Set only by SD; Nothing when SD is absent or its value is not an integer.
        ''' </summary>
        ReadOnly Property StrikeDisplayDecimals As Integer?
            Get
                Return miStrikeDisplayDecimals
            End Get
        End Property
        Private miStrikeDisplayDecimals As Integer? = Nothing

        ''' <summary>
        ''' Set by SD or SRD, whichever of them comes later in the input.
        ''' </summary>
        ReadOnly Property StrikeDisplayRealDecimals As Integer?
            Get
                Return miStrikeDisplayRealDecimals
            End Get
        End Property
        Private miStrikeDisplayRealDecimals As Integer? = Nothing

        ''' <summary>
        ''' Set by SD, SRD or SCD, the last of them in the input winning.
        ''' </summary>
        ReadOnly Property StrikeDisplayClearingDecimals As Integer?
            Get
                Return miStrikeDisplayClearingDecimals
            End Get
        End Property
        Private miStrikeDisplayClearingDecimals As Integer? = Nothing

        ''' <summary>
        ''' Set by SCM; parsing starts it at FromDisplay before any pair is read.
        ''' </summary>
        ReadOnly Property TicksStrikeConversionMethod As StrikeConversionMethod
            Get
                Return meTicksStrikeConversionMethod
            End Get
        End Property
        Private meTicksStrikeConversionMethod As StrikeConversionMethod

        ''' <summary>
        ''' Set by PSCM; parsing starts it at NoConversion before any pair is read.
        ''' </summary>
        ReadOnly Property PriceStrikeConversionMethod As StrikeConversionMethod
            Get
                Return mePriceStrikeConversionMethod
            End Get
        End Property
        Private mePriceStrikeConversionMethod As StrikeConversionMethod

        ''' <summary>
        ''' Month number 1 to 12 taken from SEXP; Nothing when SEXP is absent or its value is not a
        ''' month abbreviation.
        ''' </summary>
        ReadOnly Property ShortDatedUnderlyingExpiryMonth As Integer?
            Get
                Return mintShortDatedUnderlyingExpiryMonth
            End Get
        End Property
        Private mintShortDatedUnderlyingExpiryMonth As Integer?

        ''' <summary>
        ''' Month number taken from SCUT, parsed the same way as SEXP.
        ''' </summary>
        ReadOnly Property ShortDatedUnderlyingCutoverMonth As Integer?
            Get
                Return mintShortDatedUnderlyingCutoverMonth
            End Get
        End Property
        Private mintShortDatedUnderlyingCutoverMonth As Integer?

        ''' <summary>
        ''' Signed integer from OEXP; an unparseable OEXP value clears it back to Nothing.
        ''' </summary>
        ReadOnly Property UnderlyingMonthOffset As Integer?
            Get
                Return mintUnderlyingMonthOffset
            End Get
        End Property
        Private mintUnderlyingMonthOffset As Integer?

        ''' <summary>
        ''' Month numbers gathered from every SMTH pair; empty when there is none. The field's own
        ''' set is returned, so changes made by callers are seen here.
        ''' </summary>
        ReadOnly Property SkipUnderlyingMonths As HashSet(Of Integer)
            Get
                Return miSkipUnderlyingMonths
            End Get
        End Property
        Private miSkipUnderlyingMonths As New HashSet(Of Integer)

        ''' <summary>
        ''' Empty string unless an R value has at least two bar-separated parts.
        ''' </summary>
        ReadOnly Property ReferenceExchangeID As String
            Get
                Return msReferenceExchangeID
            End Get
        End Property
        Private msReferenceExchangeID As String = ""

        ''' <summary>
        ''' Empty string unless an R value has at least two bar-separated parts.
        ''' </summary>
        ReadOnly Property ReferenceContractID As String
            Get
                Return msReferenceContractID
            End Get
        End Property
        Private msReferenceContractID As String = ""

        ''' <summary>
        ''' Defaults to 1; any R pair resets it to 1 before trying its optional third part.
        ''' </summary>
        ReadOnly Property ReferenceRatio As Decimal
            Get
                Return mdecReferenceRatio
            End Get
        End Property
        Private mdecReferenceRatio As Decimal = 1

        ''' <summary>
        ''' Backing fields for UnderlyingUpdateUseLTD, UnderlyingUpdateAddDaysToCutOff and
        ''' BasisCash, set by ULTD, UOFF and BC respectively.
        ''' </summary>
        Private mblnUnderlyingUpdateUseLTD As Boolean = False
        Private miUnderlyingUpdateAddDaysToCutOff As Integer = 0
        Private mdblBasisCash As Double = 0


        ReadOnly Property ModelType As ModelType
            Get
                Return menModelType
            End Get
        End Property

        ''' <summary>
        ''' Default model type, replaced by a MOD pair.
        ''' </summary>
        Private menModelType As T4.ModelType = ModelType.WhaleyQuadratic
        ReadOnly Property RiskFreeRate As Double
            Get
                Return mdblRiskFreeRate
            End Get
        End Property

        ''' <summary>
        ''' Default rate, replaced by RFR, which is parsed with the invariant culture.
        ''' </summary>
        Private mdblRiskFreeRate As Double = 0.01
        ReadOnly Property RiskFreeRateType As ModelRateType
            Get
                Return menRiskFreeRateType
            End Get
        End Property

        ''' <summary>
        ''' Default rate type, replaced by RFRT.
        ''' </summary>
        Private menRiskFreeRateType As ModelRateType = ModelRateType.Continuous
        ReadOnly Property CostOfCarry As Double
            Get
                Return mdblCostOfCarry
            End Get
        End Property

        ''' <summary>
        ''' Default of zero, replaced by COC.
        ''' </summary>
        Private mdblCostOfCarry As Double = 0
        ReadOnly Property CostOfCarryType As ModelRateType
            Get
                Return menCostOfCarryType
            End Get
        End Property

        ''' <summary>
        ''' Default rate type, replaced by COCT.
        ''' </summary>
        Private menCostOfCarryType As ModelRateType = ModelRateType.Continuous
        ''' <summary>
        ''' Derived rather than stored: Weekdays gives 261, while Calendar and any other value,
        ''' including an integer stored by DTET that has no named member, give 365.
        ''' </summary>
        ReadOnly Property DaysInYear As Integer
            Get
                Select Case menDTECalculationType
                    Case DaysToExpiryCalculationType.Weekdays
                        Return 261
                    Case DaysToExpiryCalculationType.Calendar
                        Return 365
                    Case Else
                        Return 365
                End Select
            End Get
        End Property

        ReadOnly Property DTECalculationType As DaysToExpiryCalculationType
            Get
                Return menDTECalculationType
            End Get
        End Property

        ReadOnly Property UnderlyingUpdateUseLTD As Boolean
            Get
                Return mblnUnderlyingUpdateUseLTD
            End Get
        End Property

        ReadOnly Property UnderlyingUpdateAddDaysToCutOff As Integer
            Get
                Return miUnderlyingUpdateAddDaysToCutOff
            End Get
        End Property

        ReadOnly Property BasisCash As Double
            Get
                Return mdblBasisCash
            End Get
        End Property

        ''' <summary>
        ''' Defaults to Calendar, so DaysInYear is 365 unless DTET sets another value.
        ''' </summary>
        Private menDTECalculationType As DaysToExpiryCalculationType = DaysToExpiryCalculationType.Calendar

        ''' <summary>
        ''' Runs once, from the constructor. It splits on ';' and then splits each entry on '='; an
        ''' entry with no '=' or with more than one, such as "SM=1=2", is skipped whole. Names are
        ''' matched case-insensitively by upper-casing, and unknown names are ignored. Spaces are
        ''' not trimmed, so "SM= 2" still parses because NumberStyles.Any allows white space, while
        ''' " SM=2" never matches a name.
        ''' </summary>
        Private Sub ParseStrikeDetails(strikedetails As String)
            Try

                ' Only these six fields are reset here; the rest keep their declared defaults,
                ' which a fresh instance already has.
                mintShortDatedUnderlyingExpiryMonth = Nothing
                meTicksStrikeConversionMethod = StrikeConversionMethod.FromDisplay
                Me.mdblTicksStrikeMultiplier = 1

                mintUnderlyingMonthOffset = Nothing
                mePriceStrikeConversionMethod = StrikeConversionMethod.NoConversion
                Me.mdblPriceStrikeMultiplier = 1

                If Not String.IsNullOrWhiteSpace(strikedetails) Then
                    For Each lsNameValue In Split(strikedetails, ";")
                        If Not String.IsNullOrWhiteSpace(lsNameValue) Then
                            Dim larParams = Split(lsNameValue, "=")
                            If larParams.Length = 2 Then
                                Dim lsParamName As String = larParams(0).ToUpper
                                Select Case lsParamName
                                    ' The value is upper-cased, so "fd" selects FromDecimal; an
                                    ' unrecognised value falls back to FromDisplay.
                                    Case "SCM"
                                        Dim lsParamValue = larParams(1).ToUpper
                                        Select Case lsParamValue
                                            Case "NA"
                                                meTicksStrikeConversionMethod = StrikeConversionMethod.NoConversion
                                            Case "SDE"
                                                meTicksStrikeConversionMethod = StrikeConversionMethod.FromShortDecimalEighths
                                            Case "FD"
                                                meTicksStrikeConversionMethod = StrikeConversionMethod.FromDecimal
                                            Case "FRD"
                                                meTicksStrikeConversionMethod = StrikeConversionMethod.FromRealDecimal
                                            Case "FCD"
                                                meTicksStrikeConversionMethod = StrikeConversionMethod.FromClearingDecimal
                                            Case Else
                                                meTicksStrikeConversionMethod = StrikeConversionMethod.FromDisplay
                                        End Select

                                    ' There is no Case Else, so an unknown PSCM value leaves the
                                    ' method as it was: NoConversion, unless an earlier PSCM set
                                    ' it.
                                    Case "PSCM"
                                        Dim lsParamValue = larParams(1).ToUpper
                                        Select Case lsParamValue
                                            Case "NA"
                                                mePriceStrikeConversionMethod = StrikeConversionMethod.NoConversion
                                            Case "SDE"
                                                mePriceStrikeConversionMethod = StrikeConversionMethod.FromShortDecimalEighths
                                            Case "FD"
                                                mePriceStrikeConversionMethod = StrikeConversionMethod.FromDecimal
                                            Case "FRD"
                                                mePriceStrikeConversionMethod = StrikeConversionMethod.FromRealDecimal
                                            Case "FCD"
                                                mePriceStrikeConversionMethod = StrikeConversionMethod.FromClearingDecimal
                                            Case "DIS"
                                                mePriceStrikeConversionMethod = StrikeConversionMethod.FromDisplay
                                        End Select

                                    ' NumberStyles.Any with invariant info accepts "2.5", and also
                                    ' "1,000" as 1000. A bad value also switches the tick
                                    ' conversion to NoConversion, but a later SCM pair still sets
                                    ' it again, so the order of pairs matters.
                                    Case "SM"
                                        Dim ldblValue As Double
                                        If Double.TryParse(larParams(1), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, ldblValue) Then
                                            Me.mdblTicksStrikeMultiplier = ldblValue
                                        Else
                                            meTicksStrikeConversionMethod = StrikeConversionMethod.NoConversion
                                            Me.mdblTicksStrikeMultiplier = 1
                                        End If

                                    ' Same rules as SM, applied to the price multiplier and the
                                    ' price conversion method.
                                    Case "PSM"
                                        Dim ldblValue As Double
                                        If Double.TryParse(larParams(1), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, ldblValue) Then
                                            Me.mdblPriceStrikeMultiplier = ldblValue
                                        Else
                                            mePriceStrikeConversionMethod = StrikeConversionMethod.NoConversion
                                            Me.mdblPriceStrikeMultiplier = 1
                                        End If

                                    ' SD sets all three decimal counts, so "SD=4;SCD=2" gives 4, 4
                                    ' and 2, while "SCD=2;SD=4" gives 4 for all three.
                                    Case "SD"
                                        Dim liVal As Integer
                                        If Integer.TryParse(larParams(1), liVal) Then
                                            miStrikeDisplayDecimals = liVal
                                            miStrikeDisplayRealDecimals = liVal
                                            miStrikeDisplayClearingDecimals = liVal
                                        End If

                                    Case "SRD"
                                        Dim liVal As Integer
                                        If Integer.TryParse(larParams(1), liVal) Then
                                            miStrikeDisplayRealDecimals = liVal
                                            miStrikeDisplayClearingDecimals = liVal
                                        End If

                                    Case "SCD"
                                        Dim liVal As Integer
                                        If Integer.TryParse(larParams(1), liVal) Then
                                            miStrikeDisplayClearingDecimals = liVal
                                        End If

                                    ' The abbreviation is placed into a full date so TryParseExact
                                    ' can read it: "Mar" becomes "01 Mar 2000", giving month 3. A
                                    ' number such as "3" fails the pattern and leaves the previous
                                    ' value.
                                    Case "SEXP"
                                        Dim ldatParsedDate As Date
                                        If Not String.IsNullOrWhiteSpace(larParams(1)) AndAlso Date.TryParseExact($"01 {larParams(1)} 2000", "dd MMM yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, ldatParsedDate) Then
                                            mintShortDatedUnderlyingExpiryMonth = ldatParsedDate.Month
                                        End If

                                    ' Parsed exactly like SEXP; a failed parse keeps any earlier
                                    ' SCUT month.
                                    Case "SCUT"
                                        Dim ldatParsedDate As Date
                                        If Not String.IsNullOrWhiteSpace(larParams(1)) AndAlso Date.TryParseExact($"01 {larParams(1)} 2000", "dd MMM yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, ldatParsedDate) Then
                                            mintShortDatedUnderlyingCutoverMonth = ldatParsedDate.Month
                                        End If

                                    ' Unlike the month keys, an unparseable OEXP value clears the
                                    ' offset to Nothing instead of keeping an earlier value.
                                    Case "OEXP"
                                        Dim liMonthOffset As Integer
                                        If Integer.TryParse(larParams(1), liMonthOffset) Then
                                            mintUnderlyingMonthOffset = liMonthOffset
                                        Else
                                            mintUnderlyingMonthOffset = Nothing
                                        End If

                                    ' Takes bar-separated month abbreviations, each added once:
                                    ' "Mar|Jun|Sep" adds 3, 6 and 9. Blank or unparseable entries
                                    ' are skipped, and repeated SMTH pairs add to the set rather
                                    ' than replace it.
                                    Case "SMTH"
                                        Dim lasExcludedExpiries = Split(larParams(1), "|")
                                        If lasExcludedExpiries.Length > 0 Then
                                            For Each lsMonth In lasExcludedExpiries
                                                Dim ldatExpiryMonth As Date
                                                If Not String.IsNullOrWhiteSpace(lsMonth) AndAlso Date.TryParseExact($"01 {lsMonth} 2000", "dd MMM yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, ldatExpiryMonth) AndAlso Not miSkipUnderlyingMonths.Contains(ldatExpiryMonth.Month) Then
                                                    miSkipUnderlyingMonths.Add(ldatExpiryMonth.Month)
                                                End If
                                            Next
                                        End If

                                    ' Expects exchange|contract|ratio. "X|Y|0.5" sets both IDs and
                                    ' a ratio of 0.5, and "X|Y" sets the IDs with ratio 1. A
                                    ' single part changes no ID but still resets the ratio to 1.
                                    Case "R"
                                        Dim lsVals = larParams(1).Split("|"c)
                                        If lsVals.Length > 1 Then
                                            msReferenceExchangeID = lsVals(0)
                                            msReferenceContractID = lsVals(1)
                                        End If
                                        mdecReferenceRatio = 1
                                        If lsVals.Length > 2 Then
                                            ' An unparseable ratio leaves the ratio at 1.
                                            Dim ldecRatio As Decimal
                                            If Decimal.TryParse(lsVals(2), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, ldecRatio) Then
                                                mdecReferenceRatio = ldecRatio
                                            End If
                                        End If


                                    ' The integer is assigned to the enum by implicit conversion,
                                    ' so any integer is stored whether or not ModelType names it.
                                    ' The same holds for RFRT, COCT and DTET.
                                    Case "MOD"
                                        Dim liModelType As Integer
                                        If Integer.TryParse(larParams(1), liModelType) Then
                                            menModelType = liModelType
                                        End If
                                    Case "RFR"
                                        Dim ldblValue As Double
                                        If Double.TryParse(larParams(1), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, ldblValue) Then
                                            Me.mdblRiskFreeRate = ldblValue
                                        End If

                                    Case "RFRT"
                                        Dim liValue As Integer
                                        If Integer.TryParse(larParams(1), liValue) Then
                                            Me.menRiskFreeRateType = liValue
                                        End If

                                    Case "COC"
                                        Dim ldblValue As Double
                                        If Double.TryParse(larParams(1), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, ldblValue) Then
                                            Me.mdblCostOfCarry = ldblValue
                                        End If

                                    Case "COCT"
                                        Dim liValue As Integer
                                        If Integer.TryParse(larParams(1), liValue) Then
                                            Me.menCostOfCarryType = liValue
                                        End If

                                    Case "DTET"
                                        Dim liValue As Integer
                                        If Integer.TryParse(larParams(1), liValue) Then
                                            menDTECalculationType = liValue
                                        End If

                                    ' Boolean.TryParse accepts only "True" or "False" in any
                                    ' letter case; "1" or "yes" leaves the flag at False.
                                    Case "ULTD"
                                        Dim lblnVal As Boolean = False
                                        If Boolean.TryParse(larParams(1), lblnVal) Then
                                            mblnUnderlyingUpdateUseLTD = lblnVal
                                        End If

                                    ' A whole number of days, stored as given; negative values
                                    ' such as "-3" are accepted.
                                    Case "UOFF"
                                        Dim liVal As Integer
                                        If Integer.TryParse(larParams(1), liVal) Then
                                            miUnderlyingUpdateAddDaysToCutOff = liVal
                                        End If

                                    Case "BC"
                                        Dim ldblVal As Double = 0
                                        ' Like the other doubles, this is parsed with the
                                        ' invariant culture, so "." is the decimal point on
                                        ' every machine.
                                        If Double.TryParse(larParams(1), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, ldblVal) Then
                                            mdblBasisCash = ldblVal
                                        End If

                                End Select
                            End If
                        End If
                    Next
                    mblnIsEmpty = False
                End If

            Catch ex As Exception
                ' The error goes to the trace under the Error category and is swallowed, so the
                ' object keeps whatever the pairs before the failure had set.
                Trace.WriteLine($"StrikeDetails::ParseStrikeDetails Parse Error: {ex.ToString}", "Error")
            End Try

        End Sub

    End Class

End Namespace
