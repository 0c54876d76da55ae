' Price is a Decimal-backed value type for market prices. It converts between raw values and
' per-market forms: integer ticks (scaled by Decimals), increments (MinPriceIncrement or the
' market's VPT), cash (PointValue), real and clearing decimals, yield, and display strings in
' price-code formats. Every conversion reads an IMarketConversion, which the nested Market class
' implements; most methods trace and return an unscaled fallback when that argument is Nothing.
' Display output runs through ToDisplayImp, which takes the price code and digit count from the
' shared PriceDisplay or StrikeDisplay mode, reshapes the value, then formats it in
' ToDisplayString; FromDisplay reverses those steps. Operators, equality, comparison, IConvertible
' and ISerializable let a Price stand in for a Decimal.
Imports System.Globalization
Imports System.Runtime.Serialization

Namespace T4

    ''' <summary>
    ''' Defines a <typeparamref name="Price"/>
    ''' <para>
    ''' When working with Prices in Java Script please remember javascript decimal operations dont necessarily work as expected
    ''' If you want to express a price in a numeric control you should express this as an increment of a price in javascript and then add it to the current price through a function
    ''' </para>
    ''' </summary>
    Public Structure Price
        Implements IComparable, IComparable(Of Price)
        Implements IEquatable(Of Price)
        Implements IConvertible
        Implements ISerializable

#Region "Price Constants/Statics"

        ''' <summary>
        ''' Shared and writable, so changing it changes the default mode for every ToDisplay and
        ''' FromDisplay overload that takes no mode, across all callers in the process.
        ''' </summary>
        Public Shared PriceDisplay As PriceDisplayMode = PriceDisplayMode.PriceFormatAndDecimal '<--- used for GridViews etc...
        ''' <summary>
        ''' Default mode for the ToStrikeDisplay and FromStrikeDisplay overloads that take no mode;
        ''' shared process-wide like PriceDisplay.
        ''' </summary>
        Public Shared StrikeDisplay As PriceDisplayMode = PriceDisplayMode.RealDecimal '<--- used for GridViews etc...

        ''' <summary>
        ''' Both wrap the Decimal extremes directly, so any arithmetic on them follows plain Decimal
        ''' rules.
        ''' </summary>
        Public Shared ReadOnly MaxValue As Price = New Price(Decimal.MaxValue)
        Public Shared ReadOnly MinValue As Price = New Price(Decimal.MinValue)

        Public Shared ReadOnly Zero As Price = New Price(Decimal.Zero)

#End Region

        ''' <summary>
        ''' The only state of the structure. It is ReadOnly, so every operator and rounding method
        ''' returns a new Price, and a default-initialised Price holds zero.
        ''' </summary>
        Private ReadOnly mdecValue As Decimal

#Region "Constructors"

        ''' <summary>
        ''' Obsolete with error set to True, so any call fails to compile; assigning one structure
        ''' to another already copies the value.
        ''' </summary>
        <Obsolete("Constructor not needed!", True)>
        Public Sub New(poPrice As Price)
            mdecValue = poPrice.mdecValue
        End Sub

        ''' <summary>
        ''' Goes through CDec, so a Double that is NaN, infinite or outside the Decimal range
        ''' throws, and binary rounding already in the Double carries into the price; this is the
        ''' route every Double-based operator and overload uses.
        ''' </summary>
        Public Sub New(pdecPrice As Double)
            mdecValue = CDec(pdecPrice)
        End Sub

        ''' <summary>
        ''' Exact constructor used by almost every internal path, including all Decimal and Int64
        ''' operators.
        ''' </summary>
        Public Sub New(pdecPrice As Decimal)
            mdecValue = pdecPrice
        End Sub

#End Region

#Region "Inner Classes/Interfaces"

        ''' <summary>
        ''' The members are -1 and +1 so they can act as a sign. Round and ToTicksRounded test only
        ''' for Down, so any other value, including an undefined cast, rounds up.
        ''' </summary>
        Public Enum RoundDirection
            Down = -1
            Up = 1 '+/- constant for math
        End Enum

        ''' <summary>
        ''' Contract that every conversion reads. Decimals scales ticks, RealDecimals and
        ''' ClearingDecimals add further powers of ten, PriceCode picks the display reshaping,
        ''' MinPriceIncrement and VPT drive increments and validity, MinCabPrice marks a special
        ''' price, PointValue converts to cash, and the Yield members feed ToYield.
        ''' </summary>
        Public Interface IMarketConversion
            ReadOnly Property MarketID As String
            ReadOnly Property Decimals As Integer
            ReadOnly Property PriceCode As String
            ReadOnly Property MinPriceIncrement As Price
            ReadOnly Property VPT As T4.VPT
            ReadOnly Property MinCabPrice As Price?
            ReadOnly Property RealDecimals As Integer
            ReadOnly Property ClearingDecimals As Integer
            ReadOnly Property PointValue As Decimal
            ReadOnly Property YieldYears As Integer
            ReadOnly Property YieldParValue As Double
            ReadOnly Property YieldRate As Double
            ReadOnly Property YieldValueDenominator As Integer
            ReadOnly Property YieldRedemption As Double
            ReadOnly Property YieldPaymentsPerYear As Double
            ReadOnly Property YieldBasis As Integer
        End Interface

        ''' <summary>
        ''' Mutable implementation of IMarketConversion filled through Set methods. Without setters,
        ''' MinPriceIncrement and PointValue are 1, the decimal counts are 0, PriceCode is empty and
        ''' VPT and MinCabPrice are Nothing.
        ''' </summary>
        Public Class Market
            Implements IMarketConversion

            Public Sub New()
            End Sub

            ''' <summary>
            ''' The order matters. The market ID is stored first so later error traces can name it,
            ''' and the increment is stored before the point value and VPT read it. For example, an
            ''' increment of 0.25 with a tick value of 12.5 gives a point value of 50. A VPT is
            ''' built only when VTT text or a MinCabPrice is supplied.
            ''' </summary>
            Public Sub New(psMarketID As String, psPriceCode As String, pMinPriceIncrement As Price, pDecimals As Integer, pdblTickValue As Double, psVTT As String, poMinCabPrice As Price?)
                SetMarketID(psMarketID)
                SetDecimals(pDecimals)
                SetMinPriceIncrement(pMinPriceIncrement)
                SetPointValue(pdblTickValue, pMinPriceIncrement)
                SetPriceCode(psPriceCode)
                ' The VPT receives the stored MinPriceIncrement rather than the argument, so if
                ' SetMinPriceIncrement rejected a non-positive increment, the default of 1 is used
                ' instead.
                If Not String.IsNullOrWhiteSpace(psVTT) OrElse poMinCabPrice.HasValue Then
                    SetVPT(New VPT(psVTT, psMarketID, poMinCabPrice, MinPriceIncrement))
                End If
                SetMinCabPrice(poMinCabPrice)
            End Sub

            ''' <summary>
            ''' Same sequence as the tick-value constructor, except the point value is taken as
            ''' given and SetPointValue rejects anything not above zero.
            ''' </summary>
            Public Sub New(psMarketID As String, psPriceCode As String, pMinPriceIncrement As Price, pDecimals As Integer, pPointValue As Decimal, psVTT As String, poMinCabPrice As Price?)
                SetMarketID(psMarketID)
                SetDecimals(pDecimals)
                SetMinPriceIncrement(pMinPriceIncrement)
                SetPointValue(pPointValue)
                SetPriceCode(psPriceCode)
                If Not String.IsNullOrWhiteSpace(psVTT) OrElse poMinCabPrice.HasValue Then
                    SetVPT(New VPT(psVTT, psMarketID, poMinCabPrice, MinPriceIncrement))
                End If
                SetMinCabPrice(poMinCabPrice)
            End Sub

            ''' <summary>
            ''' Obsolete with error set to True, so it cannot be compiled against. It derives
            ''' Decimals from the denominator through DenominatorToDecimals, for example 32 gives 5.
            ''' </summary>
            <Obsolete("This cannot handle large numerator/denominator and should not be used", True)>
            Public Sub New(psMarketID As String, psPriceCode As String, piNumerator As Integer, piDenominator As Integer, pdblTickValue As Double, psVTT As String, poMinCabPrice As Price?)
                SetMarketID(psMarketID)
                SetDecimals(DenominatorToDecimals(piDenominator))
                SetMinPriceIncrement(piNumerator, piDenominator)
                SetPointValue(pdblTickValue, piNumerator, piDenominator)
                SetPriceCode(psPriceCode)
                If Not String.IsNullOrWhiteSpace(psVTT) OrElse poMinCabPrice.HasValue Then
                    SetVPT(New VPT(psVTT, psMarketID, poMinCabPrice, MinPriceIncrement))
                End If
                SetMinCabPrice(poMinCabPrice)
            End Sub

            ''' <summary>
            ''' Used in the error traces of the Set methods, so it is empty until SetMarketID runs.
            ''' </summary>
            Private msMarketID As String
            Public ReadOnly Property MarketID As String Implements IMarketConversion.MarketID
                Get
                    Return msMarketID
                End Get
            End Property

            Public Sub SetMarketID(psMarketID As String)
                msMarketID = psMarketID
            End Sub

            ''' <summary>
            ''' Power-of-ten exponent between a price and its tick count, and the base digit count
            ''' for display. With 2, a price of 123.45 is 12345 ticks.
            ''' </summary>
            Private miDecimals As Integer = 0
            Public ReadOnly Property Decimals As Integer Implements IMarketConversion.Decimals
                Get
                    Return miDecimals
                End Get
            End Property

            Public Sub SetDecimals(piDecimals As Integer)
                miDecimals = piDecimals
            End Sub

            ''' <summary>
            ''' Extra digits added to Decimals in RealDecimal display modes; also the exponent for
            ''' FromRealDecimal and ToRealDecimal.
            ''' </summary>
            Private miRealDecimals As Integer = 0
            Public ReadOnly Property RealDecimals As Integer Implements IMarketConversion.RealDecimals
                Get
                    Return miRealDecimals
                End Get
            End Property

            Public Sub SetRealDecimals(piRealDecimals As Integer)
                miRealDecimals = piRealDecimals
            End Sub

            ''' <summary>
            ''' Extra digits added to Decimals in ClearingDecimal display modes; also the exponent
            ''' for the clearing conversions.
            ''' </summary>
            Private miClearingDecimals As Integer = 0
            Public ReadOnly Property ClearingDecimals As Integer Implements IMarketConversion.ClearingDecimals
                Get
                    Return miClearingDecimals
                End Get
            End Property

            Public Sub SetClearingDecimals(piClearingDecimals As Integer)
                miClearingDecimals = piClearingDecimals
            End Sub

            ''' <summary>
            ''' Starts at 1 rather than zero, so increment division in ToIncrements and the Mod in
            ''' IsValid have a non-zero divisor even if the setter never succeeds.
            ''' </summary>
            Private moMinPriceIncrement As Price = New Price(Decimal.One)
            Public ReadOnly Property MinPriceIncrement As Price Implements IMarketConversion.MinPriceIncrement
                Get
                    Return moMinPriceIncrement
                End Get
            End Property

            ''' <summary>
            ''' Rejects zero and negative increments by tracing only; no exception is thrown and the
            ''' previous increment stays in place.
            ''' </summary>
            Public Sub SetMinPriceIncrement(poMinPriceIncrement As Price)
                If poMinPriceIncrement > 0 Then
                    moMinPriceIncrement = poMinPriceIncrement
                Else
                    Tracing.ErrorTrace("Price::Market::SetMinPriceIncrement [{0}] MinPriceIncrement must be > 0. {1}", msMarketID, Environment.StackTrace)
                End If
            End Sub

            ''' <summary>
            ''' Obsolete as a warning only. It checks just the denominator and stores numerator over
            ''' denominator, for example 1 and 32 give 0.03125.
            ''' </summary>
            <Obsolete("This cannot handle large numerator/denominator and should not be used", False)>
            Public Sub SetMinPriceIncrement(piNumerator As Integer, piDenominator As Integer)
                If piDenominator > 0 Then
                    moMinPriceIncrement = NumeratorToMinPriceIncrement(piNumerator, piDenominator)
                Else
                    Tracing.ErrorTrace("Price::Market::SetMinPriceIncrement [{0}] MinPriceIncrement must be > 0. {1}", msMarketID, Environment.StackTrace)
                End If
            End Sub

            ''' <summary>
            ''' Starts empty, which every display path treats as the plain decimal format.
            ''' </summary>
            Private msPriceCode As String = ""
            Public ReadOnly Property PriceCode As String Implements IMarketConversion.PriceCode
                Get
                    Return msPriceCode
                End Get
            End Property

            Public Sub SetPriceCode(psPriceCode As String)
                msPriceCode = psPriceCode
            End Sub

            ''' <summary>
            ''' Stays Nothing unless SetVPT is called; every increment method falls back to
            ''' MinPriceIncrement while it is Nothing or reports itself invalid.
            ''' </summary>
            Private moVPT As VPT = Nothing
            Public ReadOnly Property VPT As VPT Implements IMarketConversion.VPT
                Get
                    Return moVPT
                End Get
            End Property

            Public Sub SetVPT(poVPT As VPT)
                moVPT = poVPT
            End Sub

            ''' <summary>
            ''' Nothing means the market has no such price. When set, ToTicksRounded and
            ''' ToDisplayImp compare prices against it exactly.
            ''' </summary>
            Private moMinCabPrice As Price? = Nothing
            Public ReadOnly Property MinCabPrice As Price? Implements IMarketConversion.MinCabPrice
                Get
                    Return moMinCabPrice
                End Get
            End Property

            Public Sub SetMinCabPrice(poPrice As Price?)
                moMinCabPrice = poPrice
            End Sub

            ''' <summary>
            ''' Cash per one unit of price; it starts at 1 so ToCash and FromCash work before it is
            ''' set.
            ''' </summary>
            Private mdecPointValue As Decimal = Decimal.One
            Public ReadOnly Property PointValue As Decimal Implements IMarketConversion.PointValue
                Get
                    Return mdecPointValue
                End Get
            End Property

            ''' <summary>
            ''' Accepts only positive values; anything else is traced and the previous value is
            ''' kept.
            ''' </summary>
            Public Sub SetPointValue(poPointValue As Decimal)
                If poPointValue > Decimal.Zero Then
                    mdecPointValue = poPointValue
                Else
                    Tracing.ErrorTrace("Price::Market::SetPointValue [{0}] Pointvalue must be > 0. {1}", msMarketID, Environment.StackTrace)
                End If
            End Sub

            ''' <summary>
            ''' Point value is tick value divided by increment. For example, a tick value of 6.25
            ''' with an increment of 0.0078125 gives 800. A non-positive input is traced and leaves
            ''' the old value.
            ''' </summary>
            Public Sub SetPointValue(pdblTickValue As Double, pMinPriceIncrement As Price)
                If pdblTickValue > 0 AndAlso pMinPriceIncrement > 0 Then
                    mdecPointValue = Convert.ToDecimal(pdblTickValue) / pMinPriceIncrement
                Else
                    Tracing.ErrorTrace("Price::Market::SetPointValue [{0}] Pointvalue must be > 0. {1}", msMarketID, Environment.StackTrace)
                End If
            End Sub

            ''' <summary>
            ''' Computes tick value divided by numerator, times denominator. For example, 31.25 with
            ''' 1 over 32 gives 1000. Only the numerator is checked.
            ''' </summary>
            <Obsolete("This cannot handle large numerator/denominator and should not be used", False)>
            Public Sub SetPointValue(pdblTickValue As Double, piNumerator As Integer, piDenominator As Integer)
                If piNumerator > 0 Then
                    mdecPointValue = (Convert.ToDecimal(pdblTickValue) / piNumerator) * piDenominator
                Else
                    Tracing.ErrorTrace("Price::Market::SetPointValue [{0}] Pointvalue must be > 0. {1}", msMarketID, Environment.StackTrace)
                End If
            End Sub

            ''' <summary>
            ''' The yield fields are stored as given with no checks and are read only by ToYield.
            ''' </summary>
            Private miYieldBasis As Integer
            Public ReadOnly Property YieldBasis As Integer Implements IMarketConversion.YieldBasis
                Get
                    Return miYieldBasis
                End Get
            End Property

            Public Sub SetYieldBasis(piYieldBasis As Integer)
                miYieldBasis = piYieldBasis
            End Sub

            Private mdblYieldParValue As Double
            Public ReadOnly Property YieldParValue As Double Implements IMarketConversion.YieldParValue
                Get
                    Return mdblYieldParValue
                End Get
            End Property

            Public Sub SetYieldParValue(pdecYieldParValue As Double)
                mdblYieldParValue = pdecYieldParValue
            End Sub

            Private mdblYieldPaymentsPerYear As Double
            Public ReadOnly Property YieldPaymentsPerYear As Double Implements IMarketConversion.YieldPaymentsPerYear
                Get
                    Return mdblYieldPaymentsPerYear
                End Get
            End Property

            Public Sub SetYieldPaymentsPerYear(pdecYieldPaymentsPerYear As Double)
                mdblYieldPaymentsPerYear = pdecYieldPaymentsPerYear
            End Sub

            Private mdblYieldRate As Double
            Public ReadOnly Property YieldRate As Double Implements IMarketConversion.YieldRate
                Get
                    Return mdblYieldRate
                End Get
            End Property

            Public Sub SetYieldRate(pdecYieldRate As Double)
                mdblYieldRate = pdecYieldRate
            End Sub

            Private mdblYieldRedemption As Double
            Public ReadOnly Property YieldRedemption As Double Implements IMarketConversion.YieldRedemption
                Get
                    Return mdblYieldRedemption
                End Get
            End Property

            Public Sub SetYieldRedemption(pdecYieldRedemption As Double)
                mdblYieldRedemption = pdecYieldRedemption
            End Sub

            Private miYieldValueDenominator As Integer
            Public ReadOnly Property YieldValueDenominator As Integer Implements IMarketConversion.YieldValueDenominator
                Get
                    Return miYieldValueDenominator
                End Get
            End Property

            Public Sub SetYieldValueDenominator(piYieldValueDenominator As Integer)
                miYieldValueDenominator = piYieldValueDenominator
            End Sub

            ''' <summary>
            ''' Starts at zero, and ToYield returns zero until this is set above zero.
            ''' </summary>
            Private miYieldYears As Integer = 0
            Public ReadOnly Property YieldYears As Integer Implements IMarketConversion.YieldYears
                Get
                    Return miYieldYears
                End Get
            End Property

            Public Sub SetYieldYears(piYieldYears As Integer)
                miYieldYears = piYieldYears
            End Sub

        End Class

        ''' <summary>
        ''' Strike makes ToDisplayImp trim trailing fractional zeros; Price leaves the padded string
        ''' as formatted.
        ''' </summary>
        Private Enum PriceDisplayType
            Price
            Strike
        End Enum

#End Region

#Region "Converter Methods."

        ''' <summary>
        ''' Obtains a <typeparamref name="Price"/> from an invariantly formatted string
        ''' <para>Invariant formats are independent of the current thread's <typeparamref name="CultureInfo"/>.CurrentCulture</para>
        ''' <para>This method should be used whenever the <paramref name="psValue"/> value is not auto-formatted by .NET</para>
        ''' </summary>
        ''' <param name="psValue">The price (invariantly formatted) to convert to a <typeparamref name="Price"/></param>
        Public Shared Function FromString(psValue As String) As Price?
            Dim ldecValue As Decimal = Nothing
            ' NumberStyles.Any with the invariant provider parses independently of the current
            ' culture and accepts signs, group separators, currency symbols and exponents.
            ' Nothing, or text that fails to parse, gives Nothing.
            If Decimal.TryParse(psValue, NumberStyles.Any, NumberFormatInfo.InvariantInfo, ldecValue) Then
                Return New Price(ldecValue)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Converts a <typeparamref name="Decimal"/>? to a <typeparamref name="Price"/>?
        ''' </summary>
        ''' <param name="pdecValue">The <typeparamref name="Decimal"/>? representing a <typeparamref name="Price"/> to convert to a <typeparamref name="Price"/>?</param>
        ''' <returns>A <typeparamref name="Price"/>? equivalent to the passed <typeparamref name="Decimal"/>?</returns>
        Public Shared Function FromDecimalN(pdecValue As Decimal?) As Price?
            ' Nothing maps to Nothing; otherwise the Decimal is wrapped exactly.
            If pdecValue.HasValue Then
                Return New Price(pdecValue.Value)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Nothing maps to Nothing; a value goes through the Double constructor, so it can throw
        ''' for NaN or out-of-range input.
        ''' </summary>
        Public Shared Function FromDoubleN(pdecValue As Double?) As Price?
            If pdecValue.HasValue Then
                Return New Price(pdecValue.Value)
            Else
                Return Nothing
            End If
        End Function

        Public ReadOnly Property DecimalValue As Decimal
            Get
                Return Me.mdecValue
            End Get
        End Property

        ''' <summary>
        ''' The format has 29 optional digits, which covers any Decimal scale. It writes every
        ''' significant fractional digit, no trailing zeros and no group separators, with a period
        ''' in every culture: 1234.5000 becomes "1234.5". Nothing becomes an empty string, which
        ''' FromInvariant turns back into Nothing.
        ''' </summary>
        Public Shared Function ToInvariant(poPrice As Price?) As String
            If poPrice.HasValue Then
                Return poPrice.Value.mdecValue.ToString("0.#############################", NumberFormatInfo.InvariantInfo)
            Else
                Return String.Empty
            End If
        End Function

        ''' <summary>
        ''' Parses like FromString, independent of the current culture. Used by the deserialization
        ''' constructor to read back the text that ToInvariant wrote.
        ''' </summary>
        Public Shared Function FromInvariant(psInvariant As String) As Price?
            Dim ldecValue As Decimal = Nothing
            If Decimal.TryParse(psInvariant, NumberStyles.Any, NumberFormatInfo.InvariantInfo, ldecValue) Then
                Return New Price(ldecValue)
            Else
                Return Nothing
            End If
        End Function

#Region "Tick Conversion Methods"

        ''' <summary>
        ''' The plain decimal modes return an empty code, so ToDisplayImp and FromDisplay take the
        ''' unscaled branch. Other modes use the market's code, with Nothing turned into an empty
        ''' string. A missing market also yields an empty code.
        ''' </summary>
        Private Shared Function GetDisplayPriceCode(poMarket As IMarketConversion, penPriceDisplay As PriceDisplayMode) As String
            If poMarket Is Nothing Then
                Tracing.ErrorTrace("Price::GetDisplayPriceCode poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                Return ""
            End If
            Select Case penPriceDisplay
                Case PriceDisplayMode.Decimal, PriceDisplayMode.RealDecimal, PriceDisplayMode.ClearingDecimal
                    Return String.Empty
                Case Else
                    Return If(poMarket.PriceCode, String.Empty)
            End Select
        End Function

        ''' <summary>
        ''' Works out how many fractional digits a mode shows. For example, with Decimals 2,
        ''' RealDecimals 3 and ClearingDecimals 4, RealDecimal gives 5 and ClearingDecimal gives 6.
        ''' The PriceFormatAnd modes add the extra digits only when the market's code is empty or
        ''' "0", because a coded format carries its own digit layout. Modes not listed use Decimals,
        ''' and a missing market gives 1.
        ''' </summary>
        Private Shared Function GetDisplayDecimals(poMarket As IMarketConversion, penPriceDisplay As PriceDisplayMode) As Integer
            If poMarket Is Nothing Then
                Tracing.ErrorTrace("Price::GetDisplayDecimals poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                Return 1
            End If
            Select Case penPriceDisplay
                Case PriceDisplayMode.Decimal
                    Return poMarket.Decimals
                Case PriceDisplayMode.RealDecimal
                    Return poMarket.Decimals + poMarket.RealDecimals
                Case PriceDisplayMode.ClearingDecimal
                    Return poMarket.Decimals + poMarket.ClearingDecimals
                Case PriceDisplayMode.PriceFormatAndRealDecimal
                    If poMarket.PriceCode = "" OrElse poMarket.PriceCode = "0" Then
                        Return poMarket.Decimals + poMarket.RealDecimals
                    Else
                        Return poMarket.Decimals
                    End If
                Case PriceDisplayMode.PriceFormatAndClearingDecimal
                    If poMarket.PriceCode = "" OrElse poMarket.PriceCode = "0" Then
                        Return poMarket.Decimals + poMarket.ClearingDecimals
                    Else
                        Return poMarket.Decimals
                    End If
            End Select

            Return poMarket.Decimals
        End Function

        ''' <summary>
        ''' With no market, the tick count comes back as the price unchanged.
        ''' </summary>
        Public Shared Function FromTicks(poMarket As IMarketConversion, piTicks As Integer) As Price
            Dim ldecTicks = Convert.ToDecimal(piTicks)
            If poMarket Is Nothing Then
                Tracing.ErrorTrace("Price::FromTicks poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                Return New Price(ldecTicks)
            End If

            ' Divides by 10 to the power Decimals in Double arithmetic before the Double
            ' constructor. For example, 12345 ticks with Decimals 2 gives 123.45.
            Return New Price(Convert.ToDouble(ldecTicks) / (10 ^ poMarket.Decimals))
        End Function

        ''' <summary>
        ''' Text that FromString cannot parse gives Nothing before the market is checked, so a
        ''' missing market only affects parseable input.
        ''' </summary>
        Public Shared Function FromTicks(poMarket As IMarketConversion, psTicks As String) As Price?
            Dim lpNonCab = FromString(psTicks)
            If lpNonCab.HasValue Then
                If poMarket Is Nothing Then
                    Tracing.ErrorTrace("Price::FromTicks poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                    Return lpNonCab
                End If
                ' The power is a Double, so this uses the Price / Double operator and round-trips
                ' the value through Double.
                Return lpNonCab / 10 ^ poMarket.Decimals
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Same scaling as the Integer overload, kept fractional if the tick count has a fraction.
        ''' </summary>
        Public Shared Function FromTicks(poMarket As IMarketConversion, pdblTicks As Double) As Price
            If poMarket Is Nothing Then
                Tracing.ErrorTrace("Price::FromTicks poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                Return New Price(pdblTicks)
            End If
            Return New Price(pdblTicks / 10 ^ poMarket.Decimals)
        End Function

        ''' <summary>
        ''' Multiplies by 10 to the power Decimals, clamps to the Int32 range with an info trace,
        ''' then converts. Convert.ToInt32 rounds half to even, so 123.455 with Decimals 2 gives
        ''' 12345.5 and then 12346, while 12344.5 would give 12344. With no market it returns the
        ''' raw value rounded, not a tick count.
        ''' </summary>
        Public Function ToTicks(poMarket As IMarketConversion) As Integer
            If poMarket Is Nothing Then
                Tracing.ErrorTrace("Price::ToTicks poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                Return Convert.ToInt32(Me.mdecValue)
            End If

            Dim ldblNum As Decimal = Me.mdecValue * CDec(10 ^ poMarket.Decimals)
            If ldblNum > Int32.MaxValue Then
                Tracing.InfoTrace("Price::ToTicks [{0}] Price of [{1}] Ticks [{2}] > Int32.MaxValue", poMarket.MarketID, Me.ToString(), ldblNum)
                Return Int32.MaxValue
            End If

            If ldblNum < Int32.MinValue Then
                Tracing.InfoTrace("Price::ToTicks [{0}] Price of [{1}] Ticks [{2}] < Int32.MinValue", poMarket.MarketID, Me.ToString(), ldblNum)
                Return Int32.MinValue
            End If

            Return Convert.ToInt32(ldblNum)
        End Function

        ''' <summary>
        ''' Rounds down by default, matching the bid side of Round.
        ''' </summary>
        Public Function ToTicksRounded(poMarket As IMarketConversion) As Integer
            Return ToTicksRounded(poMarket, RoundDirection.Down)
        End Function

        ''' <summary>
        ''' Snaps the price to the increment grid in the chosen direction before scaling to ticks,
        ''' so the result is always a whole tick count on the grid. With no market it returns the
        ''' raw value rounded.
        ''' </summary>
        Public Function ToTicksRounded(poMarket As IMarketConversion, penRounding As RoundDirection) As Integer
            If poMarket Is Nothing Then
                Tracing.ErrorTrace("Price::ToTicksRounded poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                Return Convert.ToInt32(Me.mdecValue)
            End If
            Dim lpRounded As Price = Me
            If penRounding = RoundDirection.Down Then
                lpRounded = RoundDown(poMarket)
            Else
                lpRounded = RoundUp(poMarket)
            End If

            ' If the snapped price equals MinCabPrice and MinCabPrice is not a multiple of
            ' MinPriceIncrement, the price moves one more increment in the same direction, so the
            ' tick count does not land on that price. For example, with increment 0.25 and
            ' MinCabPrice 0.1, a result of 0.1 rounding up becomes 0.35.
            If poMarket.MinCabPrice.HasValue = True Then
                If lpRounded = poMarket.MinCabPrice.Value Then
                    If poMarket.MinCabPrice.Value Mod poMarket.MinPriceIncrement <> 0 Then
                        If penRounding = RoundDirection.Down Then
                            lpRounded = lpRounded.AddIncrements(poMarket, -1)
                        Else
                            lpRounded = lpRounded.AddIncrements(poMarket, 1)
                        End If
                    End If
                End If
            End If
            Dim ldblNum As Decimal = lpRounded.mdecValue * CDec(10 ^ poMarket.Decimals)
            ' When out of range, the method runs again on the price of the Int32 limit, rounding
            ' toward the inside of the range, so the result still sits on an increment boundary
            ' instead of being clamped raw.
            If ldblNum > Int32.MaxValue Then
                Tracing.InfoTrace("Price::ToTicks [{0}] Price of [{1}] Ticks [{2}] > Int32.MaxValue", poMarket.MarketID, Me.ToString(), ldblNum)
                Return FromTicks(poMarket, Int32.MaxValue).ToTicksRounded(poMarket, RoundDirection.Down)
            End If

            If ldblNum < Int32.MinValue Then
                Tracing.InfoTrace("Price::ToTicks [{0}] Price of [{1}] Ticks [{2}] < Int32.MinValue", poMarket.MarketID, Me.ToString(), ldblNum)
                Return FromTicks(poMarket, Int32.MinValue).ToTicksRounded(poMarket, RoundDirection.Up)
            End If

            Return Convert.ToInt32(ldblNum)
        End Function

        ''' <summary>
        ''' No rounding and no clamping: 123.455 with Decimals 2 gives 12345.5, a fractional tick
        ''' count.
        ''' </summary>
        Public Function ToTicksDouble(poMarket As IMarketConversion) As Double
            If poMarket Is Nothing Then
                Tracing.ErrorTrace("Price::ToTicksDouble poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                Return Convert.ToDouble(Me.mdecValue)
            End If

            Return Convert.ToDouble(Me.mdecValue * CDec(10 ^ poMarket.Decimals))
        End Function

#End Region

#Region "ToDisplay"

        ''' <summary>
        ''' Formats a value that ToDisplayImp has already reshaped. It can rescale the value,
        ''' optionally round it, write it in the current culture, then pad or cut the fractional
        ''' digits to the display count. With no market it returns the Decimal's default string.
        ''' </summary>
        Private Shared Function ToDisplayString(poMarket As IMarketConversion, pdecDisplayValue As Decimal, piMaxExtraDecimals As Integer, psPriceCode As String, piDecimals As Integer, pbIsCab As Boolean, pbForceExtraDecimals As Boolean, pbRoundedDisplayPrice As Boolean) As String
            If poMarket Is Nothing Then
                Tracing.ErrorTrace("Price::ToDisplayString poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                Return pdecDisplayValue.ToString
            End If

            Dim ldecValue As Decimal = pdecDisplayValue
            ' Coded formats get zero base display digits, because the reshaped value already holds
            ' the code's digits in its integer part.
            Dim liDisplayDecimals As Integer = If(psPriceCode = "" OrElse psPriceCode = "0", piDecimals, 0)

            ' For plain formats showing a digit count other than Decimals, the value is scaled by
            ' 10 to the power Decimals minus that count. For example, Decimals 2 and 5 display
            ' digits multiply 1.23456 by 0.001. FromDisplayString applies the opposite power.
            If (psPriceCode = "" OrElse psPriceCode = "0") AndAlso piDecimals <> poMarket.Decimals Then
                Dim liMissingDecimals = poMarket.Decimals - piDecimals
                ldecValue *= CDec(10 ^ liMissingDecimals)
            End If
            ' Math.Round on Decimal rounds half to even here. Without this flag, later steps cut
            ' excess digits off instead of rounding them.
            If pbRoundedDisplayPrice Then
                ldecValue = Math.Round(ldecValue, liDisplayDecimals + piMaxExtraDecimals)
            End If

            Dim loNumberFormat = CultureInfo.CurrentCulture.NumberFormat
            ' F29 always writes 29 fractional digits, and removing trailing zeros stops at the
            ' separator. So 12.5 becomes "12.5" and 100 becomes "100.", with the bare separator
            ' removed at the end.
            Dim lsNum As String = ldecValue.ToString("F29", loNumberFormat).TrimEnd("0"c)
            Dim liDec As Integer = lsNum.IndexOf(loNumberFormat.CurrencyDecimalSeparator)
            ' A MinCabPrice value keeps all of its significant digits even if there are more than
            ' the market shows. For example, "0.005" with 2 display digits widens the count to 3.
            If pbIsCab Then
                liDisplayDecimals = Math.Max(liDisplayDecimals, lsNum.Length - liDec - loNumberFormat.CurrencyDecimalSeparator.Length)
            End If

            ' This branch handles strings where the separator was not found; zeros are appended
            ' only when a digit count calls for them.
            If liDec < 0 Then
                If pbForceExtraDecimals Then
                    If piMaxExtraDecimals > 0 Then lsNum &= loNumberFormat.CurrencyDecimalSeparator & New String("0"c, piMaxExtraDecimals)
                Else
                    If liDisplayDecimals > 0 Then lsNum &= loNumberFormat.CurrencyDecimalSeparator & New String("0"c, liDisplayDecimals)
                End If
            Else
                ' The forced path ignores the display digit count and writes exactly
                ' piMaxExtraDecimals fractional digits, cutting or padding. For example, "12.3456"
                ' with 2 gives "12.34", and "12." with 3 gives "12.000".
                If pbForceExtraDecimals Then
                    Dim lsIntPart As String = lsNum.Substring(0, liDec)
                    Dim lsFracPart As String = lsNum.Substring(liDec + 1, Math.Min(piMaxExtraDecimals, lsNum.Length - liDec - 1))
                    If lsFracPart.Length < piMaxExtraDecimals Then
                        lsFracPart &= New String("0"c, piMaxExtraDecimals - lsFracPart.Length)
                    End If
                    lsNum = lsIntPart & loNumberFormat.CurrencyDecimalSeparator & lsFracPart
                Else
                    ' Works out how many digits to pad. For example, "12.5" with 2 display digits:
                    ' 2 - (4 - 2) + 1 = 1, so one zero is added, giving "12.50". A value below
                    ' zero means surplus digits.
                    Dim liPadDec As Integer = liDisplayDecimals - (lsNum.Length - liDec) + loNumberFormat.CurrencyDecimalSeparator.Length
                    If liPadDec > 0 Then
                        lsNum &= New String("0"c, liPadDec)
                    ElseIf liPadDec < 0 - piMaxExtraDecimals Then
                        liPadDec = Math.Abs(liPadDec + piMaxExtraDecimals)
                        lsNum = lsNum.Substring(0, lsNum.Length - liPadDec)
                    End If
                End If
            End If
            ' Removes a separator left with no digits after it, so "125." becomes "125".
            If lsNum.EndsWith(loNumberFormat.CurrencyDecimalSeparator) Then _
                lsNum = lsNum.Substring(0, lsNum.Length - loNumberFormat.CurrencyDecimalSeparator.Length)
            Return lsNum
        End Function

        ''' <summary>
        ''' Parses with the current culture, since no provider is given; unparseable text gives
        ''' Nothing. For plain formats it reverses the rescaling in ToDisplayString. For example,
        ''' Decimals 2 and 5 display digits turn "0.00123456" back into 1.23456. With no market, the
        ''' parsed number is returned unscaled.
        ''' </summary>
        Private Shared Function FromDisplayString(poMarket As IMarketConversion, psDisplay As String, psPriceCode As String, piDecimals As Integer) As Decimal?
            Dim ldecValue As Decimal = Nothing
            If Decimal.TryParse(psDisplay, NumberStyles.Any, Nothing, ldecValue) Then
                If poMarket Is Nothing Then
                    Tracing.ErrorTrace("Price::FromDisplayString poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                    Return ldecValue
                End If
                If psPriceCode = "" OrElse psPriceCode = "0" Then
                    If piDecimals <> poMarket.Decimals Then
                        Dim liMissingDecimals = piDecimals - poMarket.Decimals
                        ldecValue *= CDec(10 ^ liMissingDecimals)
                    End If
                End If
                Return ldecValue
            End If
            Return Nothing
        End Function

        ''' <param name="poMarket">The enumerations representing the market.</param>
        ''' <param name="poPrice">The <typeparamref name="Price"/> value to destring.</param>
        Public Shared Function ToDisplay(poMarket As IMarketConversion, poPrice As Price?) As String
            ' Uses the shared PriceDisplay mode.
            Return ToDisplay(poMarket, poPrice, PriceDisplay)
        End Function

        Public Shared Function ToDisplay(poMarket As IMarketConversion, poPrice As Price?, penPriceDisplay As PriceDisplayMode) As String
            If poPrice.HasValue Then
                ' A price on the market's increment grid is shown with no extra digits. An
                ' off-grid price, or any price when the market is missing, may show up to 6 extra
                ' digits so it is not cut back to grid precision.
                If poPrice.Value.IsValid(poMarket) Then
                    Return ToDisplayImp(poMarket, poPrice.Value, 0, penPriceDisplay, PriceDisplayType.Price, False, False)
                Else
                    Return ToDisplayImp(poMarket, poPrice.Value, 6, penPriceDisplay, PriceDisplayType.Price, False, False)

                End If
            Else
                Return String.Empty
            End If
        End Function

        Public Shared Function ToDisplay(poMarket As IMarketConversion, poPrice As Price?, penOptions As PriceDisplayOption) As String
            Return ToDisplay(poMarket, poPrice, penOptions, PriceDisplay)
        End Function

        Public Shared Function ToDisplay(poMarket As IMarketConversion, poPrice As Price?, penOptions As PriceDisplayOption, penPriceDisplay As PriceDisplayMode) As String
            Select Case penOptions
                Case PriceDisplayOption.NetChange
                    If poPrice.HasValue Then
                        ' The comparison is true only for values above zero, so only those get a
                        ' "+" prefix; negatives already carry a sign and zero gets none.
                        Dim lblnNegative As Boolean? = poPrice > 0
                        If lblnNegative.GetValueOrDefault() Then
                            Return "+" & ToDisplayImp(poMarket, poPrice.Value, 0, penPriceDisplay, PriceDisplayType.Price, False, False)
                        Else
                            Return ToDisplayImp(poMarket, poPrice.Value, 0, penPriceDisplay, PriceDisplayType.Price, False, False)
                        End If
                    Else
                        ' Nothing falls back to the simple overload, which returns an empty
                        ' string; any option other than NetChange ignores the option and formats
                        ' normally.
                        Return ToDisplay(poMarket, poPrice)
                    End If
                Case Else
                    Return ToDisplay(poMarket, poPrice, penPriceDisplay)
            End Select
        End Function

        ''' <summary>
        ''' Same NetChange handling as the overload above, but passes the force-extra-decimals flag
        ''' through to ToDisplayString; other options and Nothing values ignore the flag.
        ''' </summary>
        Public Shared Function ToDisplay(poMarket As IMarketConversion, poPrice As Price?, penOptions As PriceDisplayOption, penPriceDisplay As PriceDisplayMode, pblnForceExtraDecimals As Boolean) As String
            Select Case penOptions
                Case PriceDisplayOption.NetChange
                    If poPrice.HasValue Then
                        Dim lblnNegative As Boolean? = poPrice > 0
                        If lblnNegative.GetValueOrDefault() Then
                            Return "+" & ToDisplayImp(poMarket, poPrice.Value, 0, penPriceDisplay, PriceDisplayType.Price, pblnForceExtraDecimals, False)
                        Else
                            Return ToDisplayImp(poMarket, poPrice.Value, 0, penPriceDisplay, PriceDisplayType.Price, pblnForceExtraDecimals, False)
                        End If
                    Else
                        Return ToDisplay(poMarket, poPrice)
                    End If
                Case Else
                    Return ToDisplay(poMarket, poPrice, penPriceDisplay)
            End Select
        End Function

        ''' <summary>
        ''' Uses the shared PriceDisplay mode with the given number of allowed extra digits.
        ''' </summary>
        Public Shared Function ToDisplay(poMarket As IMarketConversion, poPrice As Price?, piMaxExtraDecimals As Integer) As String
            Return ToDisplay(poMarket, poPrice, piMaxExtraDecimals, PriceDisplay)
        End Function

        ''' <summary>
        ''' The only public path that sets the rounding flag, so surplus digits are rounded to
        ''' display plus extra digits instead of cut. It always uses the shared PriceDisplay mode.
        ''' </summary>
        Public Shared Function ToDisplayRounded(poMarket As IMarketConversion, poPrice As Price?, piMaxExtraDecimals As Integer) As String
            If poPrice.HasValue Then
                Return ToDisplayImp(poMarket, poPrice.Value, piMaxExtraDecimals, PriceDisplay, PriceDisplayType.Price, False, True)
            Else
                Return String.Empty
            End If
        End Function

        ''' <summary>
        ''' Forwards with the shared PriceDisplay mode; the force flag makes the output carry
        ''' exactly piMaxExtraDecimals fractional digits.
        ''' </summary>
        Public Shared Function ToDisplay(poMarket As IMarketConversion, poPrice As Price?, piMaxExtraDecimals As Integer, pbForceMaxDecimals As Boolean) As String
            Return ToDisplay(poMarket, poPrice, piMaxExtraDecimals, PriceDisplay, pbForceMaxDecimals)
        End Function

        ''' <summary>
        ''' Unlike the overload without extra digits, this does not check grid validity; the
        ''' caller's count is used as is.
        ''' </summary>
        Public Shared Function ToDisplay(poMarket As IMarketConversion, poPrice As Price?, piMaxExtraDecimals As Integer, penPriceDisplay As PriceDisplayMode) As String
            If poPrice.HasValue Then
                Return ToDisplayImp(poMarket, poPrice.Value, piMaxExtraDecimals, penPriceDisplay, PriceDisplayType.Price, False, False)
            Else
                Return String.Empty
            End If
        End Function

        ''' <summary>
        ''' Nothing gives an empty string; otherwise the price is formatted with the forced digit
        ''' layout when pbForceMaxDecimals is set.
        ''' </summary>
        Public Shared Function ToDisplay(poMarket As IMarketConversion, poPrice As Price?, piMaxExtraDecimals As Integer, penPriceDisplay As PriceDisplayMode, pbForceMaxDecimals As Boolean) As String
            If poPrice.HasValue Then
                Return ToDisplayImp(poMarket, poPrice.Value, piMaxExtraDecimals, penPriceDisplay, PriceDisplayType.Price, pbForceMaxDecimals, False)
            Else
                Return String.Empty
            End If
        End Function

        ''' <summary>
        ''' Instance wrappers that pass this value as a non-null Price? to the shared overloads.
        ''' </summary>
        Public Function ToDisplay(poMarket As IMarketConversion) As String
            Return ToDisplay(poMarket, Me)
        End Function

        Public Function ToDisplay(poMarket As IMarketConversion, penOptions As PriceDisplayOption) As String
            Return ToDisplay(poMarket, Me, penOptions)
        End Function

        Public Function ToDisplay(poMarket As IMarketConversion, piMaxExtraDecimals As Integer) As String
            Return ToDisplay(poMarket, Me, piMaxExtraDecimals)
        End Function

        Public Function ToStrikeDisplay(poMarket As IMarketConversion) As String
            Return ToStrikeDisplay(poMarket, Me)
        End Function

        Public Function ToStrikeDisplay(poMarket As IMarketConversion, piMaxExtraDecimals As Integer) As String
            Return ToStrikeDisplay(poMarket, Me, piMaxExtraDecimals)
        End Function

        ''' <summary>
        ''' Strikes default to no extra digits and the shared StrikeDisplay mode.
        ''' </summary>
        Public Shared Function ToStrikeDisplay(poMarket As IMarketConversion, poPrice As Price?) As String
            Return ToStrikeDisplay(poMarket, poPrice, 0)
        End Function

        Public Shared Function ToStrikeDisplay(poMarket As IMarketConversion, poPrice As Price?, piMaxExtraDecimals As Integer) As String
            Return ToStrikeDisplay(poMarket, poPrice, piMaxExtraDecimals, StrikeDisplay)
        End Function

        ''' <summary>
        ''' Same path as ToDisplay, except the Strike type makes ToDisplayImp drop trailing
        ''' fractional zeros afterwards.
        ''' </summary>
        Public Shared Function ToStrikeDisplay(poMarket As IMarketConversion, poPrice As Price?, piMaxExtraDecimals As Integer, penStrikeDisplay As PriceDisplayMode) As String
            If poPrice.HasValue Then
                Return ToDisplayImp(poMarket, poPrice.Value, piMaxExtraDecimals, penStrikeDisplay, PriceDisplayType.Strike, False, False)
            Else
                Return String.Empty
            End If
        End Function

        ''' <summary>
        ''' Turns the price into the numeric form its code expects, then formats it. Fractional
        ''' formats put the whole part in the leading digits and the fraction, counted in the code's
        ''' units, in the trailing digits. Codes are compared in upper case, and an unknown code is
        ''' formatted like the plain case.
        ''' </summary>
        Private Shared Function ToDisplayImp(poMarket As IMarketConversion, pdecValue As Decimal, piMaxExtraDecimals As Integer, penPriceDisplay As PriceDisplayMode, penPriceDisplayType As PriceDisplayType, pbForceExtraDecimals As Boolean, pbRoundedDisplayPrice As Boolean) As String
            Dim lsNum As String = ""

            Dim lsPriceCode As String = GetDisplayPriceCode(poMarket, penPriceDisplay)
            Dim liDecimals As Integer = GetDisplayDecimals(poMarket, penPriceDisplay)
            ' Compares with the exact MinCabPrice value, so a price is treated as that special
            ' price only on an exact numeric match.
            Dim blIsCab As Boolean = poMarket IsNot Nothing AndAlso poMarket.MinCabPrice.HasValue AndAlso poMarket.MinCabPrice.Value = pdecValue
            Select Case lsPriceCode.ToUpper
                Case "", "0"
                    lsNum = ToDisplayString(poMarket, pdecValue, piMaxExtraDecimals, lsPriceCode, liDecimals, blIsCab, pbForceExtraDecimals, pbRoundedDisplayPrice)
                Case "A", "MA"
                    ' Shifts one place. For example, 12.3 is shown from 123.
                    lsNum = ToDisplayString(poMarket, pdecValue * 10, piMaxExtraDecimals, lsPriceCode, liDecimals, blIsCab, pbForceExtraDecimals, pbRoundedDisplayPrice)
                Case "B"
                    ' Fix truncates toward zero, so a negative price splits into a negative whole
                    ' part and a negative fraction. For example, -1.5 gives -1 and -0.5.
                    Dim ldecPrice As Decimal = Fix(pdecValue)
                    Dim ldecFraction As Decimal = pdecValue - ldecPrice
                    ' Whole part times 10 plus the fraction in eighths. For example, 101.625 gives
                    ' 1010 + 5 = 1015, and FromDisplay splits it back. Codes D and MC use the same
                    ' mapping.
                    lsNum = ToDisplayString(poMarket, ldecPrice * 10 + ldecFraction * 8, piMaxExtraDecimals, lsPriceCode, liDecimals, blIsCab, pbForceExtraDecimals, pbRoundedDisplayPrice)
                Case "C", "MB"
                    ' Fix after shifting one place drops digits below the tenths. For example,
                    ' 12.37 becomes 123. Code E does the same.
                    lsNum = ToDisplayString(poMarket, Fix(pdecValue * 10), piMaxExtraDecimals, lsPriceCode, liDecimals, blIsCab, pbForceExtraDecimals, pbRoundedDisplayPrice)
                Case "D", "MC"
                    Dim ldecPrice As Decimal = Fix(pdecValue)
                    Dim ldecFraction As Decimal = pdecValue - ldecPrice
                    lsNum = ToDisplayString(poMarket, ldecPrice * 10 + ldecFraction * 8, piMaxExtraDecimals, lsPriceCode, liDecimals, blIsCab, pbForceExtraDecimals, pbRoundedDisplayPrice)
                Case "E"
                    lsNum = ToDisplayString(poMarket, Fix(pdecValue * 10), piMaxExtraDecimals, lsPriceCode, liDecimals, blIsCab, pbForceExtraDecimals, pbRoundedDisplayPrice)
                Case "MD"
                    Dim ldecPrice As Decimal = Fix(pdecValue)
                    Dim ldecFraction As Decimal = pdecValue - ldecPrice
                    ' Whole part times 100 plus the fraction in sixteenths. For example, 99.5
                    ' gives 9900 + 8 = 9908.
                    lsNum = ToDisplayString(poMarket, ldecPrice * 100 + ldecFraction * 16, piMaxExtraDecimals, lsPriceCode, liDecimals, blIsCab, pbForceExtraDecimals, pbRoundedDisplayPrice)
                Case "F", "ME"
                    Dim ldecPrice As Decimal = Fix(pdecValue)
                    Dim ldecFraction As Decimal = pdecValue - ldecPrice
                    ' Whole part times 100 plus the fraction in thirty-seconds. For example, 99.5
                    ' gives 9916. Code G does the same with sixty-fourths: 99.5 gives 9932.
                    lsNum = ToDisplayString(poMarket, ldecPrice * 100 + ldecFraction * 32, piMaxExtraDecimals, lsPriceCode, liDecimals, blIsCab, pbForceExtraDecimals, pbRoundedDisplayPrice)
                Case "G", "MF"
                    Dim ldecPrice As Decimal = Fix(pdecValue)
                    Dim ldecFraction As Decimal = pdecValue - ldecPrice
                    lsNum = ToDisplayString(poMarket, ldecPrice * 100 + ldecFraction * 64, piMaxExtraDecimals, lsPriceCode, liDecimals, blIsCab, pbForceExtraDecimals, pbRoundedDisplayPrice)
                Case "H", "MG"
                    Dim ldecPrice As Decimal = Fix(pdecValue)
                    Dim ldecFraction As Decimal = pdecValue - ldecPrice
                    ' Whole part times 1000 plus the fraction times 320. For example, 99.515625
                    ' gives 99000 + 165 = 99165. Codes I, MH and MJ use the same factor, and J and
                    ' MI use 640.
                    lsNum = ToDisplayString(poMarket, ldecPrice * 1000 + ldecFraction * 320, piMaxExtraDecimals, lsPriceCode, liDecimals, blIsCab, pbForceExtraDecimals, pbRoundedDisplayPrice)
                Case "I", "MH"
                    Dim ldecPrice As Decimal = Fix(pdecValue)
                    Dim ldecFraction As Decimal = pdecValue - ldecPrice
                    lsNum = ToDisplayString(poMarket, ldecPrice * 1000 + ldecFraction * 320, piMaxExtraDecimals, lsPriceCode, liDecimals, blIsCab, pbForceExtraDecimals, pbRoundedDisplayPrice)
                Case "J", "MI"
                    Dim ldecPrice As Decimal = Fix(pdecValue)
                    Dim ldecFraction As Decimal = pdecValue - ldecPrice
                    lsNum = ToDisplayString(poMarket, ldecPrice * 1000 + ldecFraction * 640, piMaxExtraDecimals, lsPriceCode, liDecimals, blIsCab, pbForceExtraDecimals, pbRoundedDisplayPrice)
                Case "MJ"
                    Dim ldecPrice As Decimal = Fix(pdecValue)
                    Dim ldecFraction As Decimal = pdecValue - ldecPrice
                    lsNum = ToDisplayString(poMarket, ldecPrice * 1000 + ldecFraction * 320, piMaxExtraDecimals, lsPriceCode, liDecimals, blIsCab, pbForceExtraDecimals, pbRoundedDisplayPrice)
                Case "K"
                    lsNum = ToDisplayString(poMarket, pdecValue * 10, piMaxExtraDecimals, lsPriceCode, liDecimals, blIsCab, pbForceExtraDecimals, pbRoundedDisplayPrice)
                Case "N"
                    ' The N to Q codes scale by 10 to the power of the display digits. Since
                    ' GetDisplayDecimals returns Decimals for coded modes, 1.25 with Decimals 2 is
                    ' shown from 125.
                    lsNum = ToDisplayString(poMarket, pdecValue * CDec(10 ^ liDecimals), piMaxExtraDecimals, lsPriceCode, liDecimals, blIsCab, pbForceExtraDecimals, pbRoundedDisplayPrice)
                Case "O"
                    lsNum = ToDisplayString(poMarket, pdecValue * CDec(10 ^ liDecimals), piMaxExtraDecimals, lsPriceCode, liDecimals, blIsCab, pbForceExtraDecimals, pbRoundedDisplayPrice)
                Case "P"
                    lsNum = ToDisplayString(poMarket, pdecValue * CDec(10 ^ liDecimals), piMaxExtraDecimals, lsPriceCode, liDecimals, blIsCab, pbForceExtraDecimals, pbRoundedDisplayPrice)
                Case "Q"
                    lsNum = ToDisplayString(poMarket, pdecValue * CDec(10 ^ liDecimals), piMaxExtraDecimals, lsPriceCode, liDecimals, blIsCab, pbForceExtraDecimals, pbRoundedDisplayPrice)
                ' Unrecognised codes are formatted like the plain case, but ToDisplayString still
                ' treats them as coded, so no base fractional digits are forced.
                Case Else
                    lsNum = ToDisplayString(poMarket, pdecValue, piMaxExtraDecimals, lsPriceCode, liDecimals, blIsCab, pbForceExtraDecimals, pbRoundedDisplayPrice)
            End Select

            If penPriceDisplayType = PriceDisplayType.Strike Then
                ' Stikes do not display trailing 0's in the decimal part.
                ' They do however use the 'right' number of decimals
                Dim loNumberFormat = CultureInfo.CurrentCulture.NumberFormat
                ' Only strings containing a separator are trimmed, so whole numbers such as "100"
                ' keep their zeros; a bare separator left after trimming is removed.
                If lsNum.Contains(loNumberFormat.CurrencyDecimalSeparator) Then
                    lsNum = lsNum.TrimEnd("0"c)
                    If lsNum.EndsWith(loNumberFormat.CurrencyDecimalSeparator) Then
                        lsNum = lsNum.Replace(loNumberFormat.CurrencyDecimalSeparator, "")
                    End If
                End If
            End If

            Return lsNum
        End Function

#End Region

#Region "FromDisplay"

        ''' <summary>
        ''' This function assumes the format is in FuturesXstream Format
        ''' </summary>
        ''' <param name="poMarket">The enumerations representing the market.</param>
        ''' <param name="psDisplayPrice">The string to destring.</param>
        Public Shared Function FromDisplay(poMarket As IMarketConversion, psDisplayPrice As String) As Price?
            ' Uses the shared PriceDisplay mode.
            Return FromDisplay(poMarket, psDisplayPrice, PriceDisplay)
        End Function

        Public Shared Function FromDisplay(poMarket As IMarketConversion, psDisplayPrice As String, penPriceDisplay As PriceDisplayMode) As Price?
            Return FromDisplay(poMarket, psDisplayPrice, penPriceDisplay, PriceDisplayType.Price)
        End Function

        ''' <summary>
        ''' This function assumes the format is in FuturesXstream Format
        ''' </summary>
        ''' <param name="psDisplayPrice">The string to destring.</param>
        Public Shared Function FromStrikeDisplay(poMarket As IMarketConversion, psDisplayPrice As String) As Price?
            Return FromStrikeDisplay(poMarket, psDisplayPrice, StrikeDisplay)
        End Function

        Public Shared Function FromStrikeDisplay(poMarket As IMarketConversion, psDisplayPrice As String, penStrikeDisplay As PriceDisplayMode) As Price?
            Return FromDisplay(poMarket, psDisplayPrice, penStrikeDisplay, PriceDisplayType.Strike)
        End Function

        ''' <summary>
        ''' Reverses ToDisplayImp. The text is parsed and, for plain formats, rescaled by
        ''' FromDisplayString, then each code's trailing digits are converted back from the code's
        ''' fractional units. Unparseable text gives Nothing. The display type parameter is accepted
        ''' from both public paths.
        ''' </summary>
        Private Shared Function FromDisplay(poMarket As IMarketConversion, psDisplayPrice As String, penPriceDisplay As PriceDisplayMode, penPriceDisplayType As PriceDisplayType) As Price?
            Dim lsDisplay As String = psDisplayPrice
            Dim lsPriceCode As String = GetDisplayPriceCode(poMarket, penPriceDisplay)
            Dim liDecimals As Integer = GetDisplayDecimals(poMarket, penPriceDisplay)

            Dim lpNum = FromDisplayString(poMarket, lsDisplay, lsPriceCode, liDecimals)
            If lpNum.HasValue = False Then Return Nothing
            Dim ldecNum As Decimal = lpNum.Value
            Select Case lsPriceCode.ToUpper
                Case "", "0"
                    Return New Price(ldecNum)
                Case "A", "MA"
                    Return New Price(ldecNum / 10)
                Case "B"
                    Dim ldecPrice As Decimal = Fix(ldecNum / 10)
                    ' Reverses the eighths packing. For example, 1015 gives whole part Fix(101.5)
                    ' = 101 and fraction (1015 - 1010) / 8 = 0.625, so 101.625.
                    Dim ldecFraction As Decimal = (ldecNum - ldecPrice * 10) / 8
                    Return New Price(ldecPrice + ldecFraction)
                Case "C"
                    ' Code C is read back without rounding, so 123 gives 12.3.
                    Return New Price(ldecNum / 10)
                Case "MB"
                    If (ldecNum Mod 5) <> 0 Then
                        If ldecNum > 0 Then
                            ldecNum += 0.5D
                        ElseIf ldecNum < 0 Then
                            ldecNum -= 0.5D
                        End If
                    End If
                    Return New Price(ldecNum / 10)
                Case "D", "MC"
                    Dim ldecPrice As Decimal = Fix(ldecNum / 10)
                    Dim ldecFraction As Decimal = (ldecNum - ldecPrice * 10) / 8
                    Return New Price(ldecPrice + ldecFraction)
                Case "E"
                    If (ldecNum Mod 5) <> 0 Then
                        If ldecNum > 0 Then
                            ldecNum += 0.5D
                        ElseIf ldecNum < 0 Then
                            ldecNum -= 0.5D
                        End If
                    End If
                    Return New Price(ldecNum / 10)
                Case "MD"
                    Dim ldecPrice As Decimal = Fix(ldecNum / 100)
                    ' Reverses the sixteenths packing. For example, 9908 gives 99 + 8 / 16 = 99.5.
                    Dim ldecFraction As Decimal = (ldecNum - ldecPrice * 100) / 16
                    Return New Price(ldecPrice + ldecFraction)
                Case "F", "ME"
                    Dim ldecPrice As Decimal = Fix(ldecNum / 100)
                    ' Reverses the thirty-seconds packing. For example, 9916 gives 99 + 16 / 32 =
                    ' 99.5. Codes G and MF use 64 the same way.
                    Dim ldecFraction As Decimal = (ldecNum - ldecPrice * 100) / 32
                    Return New Price(ldecPrice + ldecFraction)
                Case "G", "MF"
                    Dim ldecPrice As Decimal = Fix(ldecNum / 100)
                    Dim ldecFraction As Decimal = (ldecNum - ldecPrice * 100) / 64
                    Return New Price(ldecPrice + ldecFraction)
                Case "H", "MG"
                    Dim ldecPrice As Decimal = Fix(ldecNum / 1000)
                    ' Reverses the factor-320 packing. For example, 99165 gives 99 + 165 / 320 =
                    ' 99.515625.
                    Dim ldecFraction As Decimal = (ldecNum - ldecPrice * 1000) / 320
                    Return New Price(ldecPrice + ldecFraction)
                Case "I"
                    ' After the half-unit adjustment, 99162 becomes 99162.5, giving 99 + 162.5 /
                    ' 320 = 99.5078125.
                    If ldecNum Mod 5 <> 0 Then
                        If ldecNum > 0 Then
                            ldecNum += 0.5D
                        ElseIf ldecNum < 0 Then
                            ldecNum -= 0.5D
                        End If
                    End If
                    Dim ldecPrice As Decimal = Fix(ldecNum / 1000)
                    Dim ldecFraction As Decimal = (ldecNum - ldecPrice * 1000) / 320
                    Return New Price(ldecPrice + ldecFraction)
                Case "MH"
                    If ldecNum Mod 5 <> 0 Then
                        If ldecNum > 0 Then
                            ldecNum += 0.5D
                        ElseIf ldecNum < 0 Then
                            ldecNum -= 0.5D
                        End If
                    End If
                    Dim ldecPrice As Decimal = Fix(ldecNum / 1000)
                    Dim ldecFraction As Decimal = (ldecNum - ldecPrice * 1000) / 320
                    Return New Price(ldecPrice + ldecFraction)
                Case "J", "MI"
                    Dim ldecPrice As Decimal = Fix(ldecNum / 1000)
                    ' Reverses the factor-640 packing used by codes J and MI.
                    Dim ldecFraction As Decimal = (ldecNum - ldecPrice * 1000) / 640
                    Return New Price(ldecPrice + ldecFraction)
                Case "MJ"
                    ' Takes the last digit of the number, then reduces digits above 4 by one. It
                    ' scales the result by ten eighths and adds the fractional part back. For
                    ' example, 99167: digit 7 becomes 6, 6 / 8 * 10 = 7.5, so 0.5 is added, giving
                    ' 99167.5. That is 99 + 167.5 / 320 = 99.5234375. For 99163, 3 / 8 * 10 =
                    ' 3.75, so 0.75 is added.
                    Dim ldecFraction As Decimal = (ldecNum / 10 - Fix(ldecNum / 10)) * 10
                    If ldecFraction > 4 Then
                        ldecFraction -= 1
                    End If
                    ldecFraction = (ldecFraction / 8) * 10
                    ldecNum += (ldecFraction - Fix(ldecFraction))

                    Dim ldecPrice As Decimal = Fix(ldecNum / 1000)
                    ldecFraction = (ldecNum - ldecPrice * 1000) / 320
                    Return New Price(ldecPrice + ldecFraction)
                Case "K"
                    Return New Price(ldecNum / 10)
                Case "N"
                    ' The N to Q codes divide by 10 to the power of the display digits, reversing
                    ' ToDisplayImp. For example, 125 with Decimals 2 gives 1.25.
                    Return New Price(ldecNum / CDec(10 ^ liDecimals))
                Case "O"
                    Return New Price(ldecNum / CDec(10 ^ liDecimals))
                Case "P"
                    Return New Price(ldecNum / CDec(10 ^ liDecimals))
                Case "Q"
                    Return New Price(ldecNum / CDec(10 ^ liDecimals))
            End Select
            ' Codes without a case return the parsed number unscaled, matching the fallback in
            ' ToDisplayImp.
            Return New Price(ldecNum)
        End Function

#End Region

#Region "Needed for direct download exchnages"

        ''' <summary>
        ''' Multiplies by 10 to the power RealDecimals. For example, 0.00123 with RealDecimals 3
        ''' gives 1.23; ToRealDecimal applies the opposite power. With no market, the value is taken
        ''' as is.
        ''' </summary>
        Public Shared Function FromRealDecimal(poMarket As IMarketConversion, pdecDecimal As Decimal) As Price
            If poMarket Is Nothing Then
                Tracing.ErrorTrace("Price::FromRealDecimal poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                Return New Price(pdecDecimal)
            End If
            Return New Price(pdecDecimal * CDec(10 ^ poMarket.RealDecimals))
        End Function

        ''' <summary>
        ''' Unparseable text gives Nothing before the market is checked; otherwise the same scaling
        ''' applies, using the Price * Decimal operator.
        ''' </summary>
        Public Shared Function FromRealDecimal(poMarket As IMarketConversion, psDecimal As String) As Price?
            Dim lpNonCab = FromString(psDecimal)
            If lpNonCab.HasValue Then
                If poMarket Is Nothing Then
                    Tracing.ErrorTrace("Price::FromRealDecimal poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                    Return lpNonCab
                End If
                Return lpNonCab * CDec(10 ^ poMarket.RealDecimals)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Divides by 10 to the power RealDecimals. For example, 1.23 with 3 gives 0.00123.
        ''' </summary>
        Public Function ToRealDecimal(poMarket As IMarketConversion) As Decimal
            If poMarket Is Nothing Then
                Tracing.ErrorTrace("Price::ToRealDecimal poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                Return Me.mdecValue
            End If
            Return Me.mdecValue / CDec(10 ^ poMarket.RealDecimals)
        End Function

#End Region

        ''' <summary>
        ''' Multiplies by 10 to the power ClearingDecimals, the reverse of ToClearingDecimal. For
        ''' example, 0.0125 with 4 gives 125.
        ''' </summary>
        Public Shared Function FromClearingDecimal(poMarket As IMarketConversion, pdecDecimal As Decimal) As Price
            If poMarket Is Nothing Then
                Tracing.ErrorTrace("Price::FromClearingDecimal poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                Return New Price(pdecDecimal)
            End If
            Return New Price(pdecDecimal * CDec(10 ^ poMarket.ClearingDecimals))
        End Function

        ''' <summary>
        ''' Unparseable text gives Nothing; a missing market returns the parsed value unscaled.
        ''' </summary>
        Public Shared Function FromClearingDecimal(poMarket As IMarketConversion, psDecimal As String) As Price?
            Dim lpNonCab = FromString(psDecimal)
            If lpNonCab.HasValue Then
                If poMarket Is Nothing Then
                    Tracing.ErrorTrace("Price::FromClearingDecimal poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                    Return lpNonCab
                End If
                Return lpNonCab * CDec(10 ^ poMarket.ClearingDecimals)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Scales in Double arithmetic, then goes through the Double constructor, so it can carry
        ''' binary rounding and can throw for NaN.
        ''' </summary>
        Public Shared Function FromClearingDecimal(poMarket As IMarketConversion, pdblDouble As Double) As Price
            If poMarket Is Nothing Then
                Tracing.ErrorTrace("Price::FromClearingDecimal poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                Return New Price(pdblDouble)
            End If
            Return New Price(pdblDouble * (10 ^ poMarket.ClearingDecimals))
        End Function

        ''' <summary>
        ''' Divides by 10 to the power ClearingDecimals. For example, 125 with 4 gives 0.0125.
        ''' </summary>
        Public Function ToClearingDecimal(poMarket As IMarketConversion) As Decimal
            If poMarket Is Nothing Then
                Tracing.ErrorTrace("Price::ToClearingDecimal poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                Return Me.mdecValue
            End If
            Return Me.mdecValue / CDec(10 ^ poMarket.ClearingDecimals)
        End Function

#Region "Cash Conersion Methods."

        ''' <summary>
        ''' Multiplies the price by PointValue. For example, 2.5 with a point value of 50 gives 125.
        ''' A Nothing price gives 0 without a trace, and a missing market gives 0 with one.
        ''' </summary>
        Public Shared Function ToCash(poMarket As IMarketConversion, poPrice As Price?) As Decimal
            If poPrice Is Nothing Then
                Return 0
            End If
            If poMarket Is Nothing Then
                Tracing.ErrorTrace("Price::ToCash poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                Return 0
            End If
            Return poMarket.PointValue * poPrice.Value.mdecValue
        End Function

        Public Function ToCash(poMarket As IMarketConversion) As Decimal
            Return ToCash(poMarket, Me)
        End Function

        ''' <summary>
        ''' Divides cash by PointValue, the reverse of ToCash: 125 / 50 gives 2.5. A zero PointValue
        ''' from some IMarketConversion throws DivideByZeroException, though Market never stores
        ''' one.
        ''' </summary>
        Public Shared Function FromCash(poMarket As IMarketConversion, pdecCash As Decimal) As Price
            If poMarket Is Nothing Then
                Tracing.ErrorTrace("Price::FromCash poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                Return New Price(pdecCash)
            End If
            Return New Price(pdecCash / poMarket.PointValue)
        End Function

        ''' <summary>
        ''' Divides in Double and builds the Price through the Double constructor.
        ''' </summary>
        <Obsolete("This can cause obscure rounding errors", False)>
        Public Shared Function FromCash(poMarket As IMarketConversion, pdblCash As Double) As Price
            If poMarket Is Nothing Then
                Tracing.ErrorTrace("Price::FromCash poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                Return New Price(pdblCash)
            End If
            Return New Price(pdblCash / Convert.ToDouble(poMarket.PointValue))
        End Function

        ''' <summary>
        ''' Measures the increments from zero, with no reference price.
        ''' </summary>
        Public Shared Function IncrementsToCash(poMarket As IMarketConversion, pdecIncrements As Decimal) As Decimal
            Return IncrementsToCash(poMarket, pdecIncrements, Nothing)
        End Function

        ''' <summary>
        ''' With a reference price, the result is the cash difference between the reference and the
        ''' reference moved by the increments, so a VPT whose step varies with price is measured
        ''' where it applies. Without one, the increments are counted from zero. For example, with
        ''' no VPT, an increment of 0.25 and a point value of 50, three increments give 0.75 * 50 =
        ''' 37.5.
        ''' </summary>
        Public Shared Function IncrementsToCash(poMarket As IMarketConversion, pdecIncrements As Decimal, poReferencePrice As Price?) As Decimal
            If poReferencePrice.HasValue Then
                Return ToCash(poMarket, poReferencePrice.Value.AddIncrements(poMarket, pdecIncrements)) - ToCash(poMarket, poReferencePrice)
            Else
                Return ToCash(poMarket, FromIncrements(poMarket, pdecIncrements))
            End If
        End Function

#End Region

        ''' <summary>
        ''' Yield is computed only when YieldYears is above zero and the price is positive;
        ''' otherwise, or on any exception, the result is zero. The result is the value from
        ''' Yield.YieldBond times 100.
        ''' </summary>
        Public Function ToYield(poMarket As IMarketConversion) As Decimal
            If poMarket Is Nothing Then
                Tracing.ErrorTrace("Price::ToYield poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                Return 0.0
            End If

            If poMarket.YieldYears > 0 AndAlso mdecValue > Decimal.Zero Then
                Try
                    ' The settlement date is fixed, and redemption text puts YieldYears as two
                    ' digits after "20", so the bond term is YieldYears whole years.
                    Dim ldtmSettlement As Date = "1 jan 2000"
                    Dim ldtmRedemption As Date = String.Format("1 jan 20{0:00}", poMarket.YieldYears)
                    ' The cash value divided by YieldValueDenominator becomes the price argument;
                    ' a zero denominator throws inside the Try, so the method returns zero.
                    Dim ldblPrice = Convert.ToDouble(Me.ToCash(poMarket) / poMarket.YieldValueDenominator)
                    Return CDec(Yield.YieldBond(100.0, ldtmSettlement, ldtmRedemption, poMarket.YieldRate, ldblPrice, poMarket.YieldRedemption, poMarket.YieldPaymentsPerYear, poMarket.YieldBasis) * 100)
                Catch ex As Exception
                    Tracing.ErrorTrace("Price::ToYield [{0}] Value: [{1}] Error: {2}", poMarket.MarketID, Me.mdecValue, ex.ToString)
                End Try
            End If

            Return Decimal.Zero
        End Function

#End Region

        ''' <summary>
        ''' Generates a default string representation of this <typeparamref name="Price"/>
        ''' </summary>
        ''' <returns>The string representing the <typeparamref name="Price"/></returns>
        ''' <remarks>
        ''' Note: This formatting cannot be trusted, because it is subject to both user and potentially software changes.  Use, at your own risk.
        ''' </remarks>
        Public Overrides Function ToString() As String
            ' Uses the current culture and drops trailing zeros: 1.50 gives "1.5". Equals(Object)
            ' compares this text with other types.
            Return mdecValue.ToString("0.#############################")
        End Function

        ''' <summary>
        '''     Use custom 'stringf'
        ''' </summary>
        Public Overloads Function ToString(psFormat As String) As String
            ' Applies the given format string in the current culture.
            Return mdecValue.ToString(psFormat)
        End Function

        ''' <summary>
        ''' Decimal hashing gives equal codes for 1.0 and 1.00, matching Equals, which ignores
        ''' scale.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return mdecValue.GetHashCode
        End Function

        ''' <summary>
        ''' A Price or a Decimal is compared numerically. Anything else is compared as text,
        ''' ToString against CStr of the object. This path serves the = and &lt;&gt; operators for
        ''' Double and Int64: a price of 2 equals the Int64 2 because both give "2", while 2.5
        ''' against 2 compares "2.5" with "2".
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            If TypeOf obj Is Price Then
                Return Equals(CType(obj, Price))
            ElseIf TypeOf obj Is Decimal Then
                Return mdecValue.Equals(CDec(obj))
            Else
                Return ToString().Equals(CStr(obj))
            End If

        End Function

        ''' <summary>
        ''' Decimal equality ignores scale, so 101.250 equals 101.25.
        ''' </summary>
        Public Overloads Function Equals(other As Price) As Boolean Implements IEquatable(Of Price).Equals
            Return mdecValue.Equals(other.mdecValue)
        End Function

        ''' <summary>
        ''' Only a boxed Price is accepted; a Decimal, Nothing or any other type throws
        ''' ArgumentException.
        ''' </summary>
        Public Function CompareTo(other As Object) As Integer Implements IComparable.CompareTo
            If TypeOf (other) Is Price Then
                Return CompareTo(CType(other, Price))
            Else
                Throw New ArgumentException("Price::CompareTo Error: Parameter other must be of type Price.")
            End If
        End Function

        Public Function CompareTo(other As Price) As Integer Implements IComparable(Of Price).CompareTo
            ' Orders by the underlying Decimal, so sorting matches numeric order regardless of
            ' scale.
            Return mdecValue.CompareTo(other.mdecValue)
        End Function

        ''' <summary>
        ''' Down rounds down; any other direction rounds up.
        ''' </summary>
        Public Function Round(poMarket As IMarketConversion, penRounding As Price.RoundDirection) As Price
            If penRounding = Price.RoundDirection.Down Then
                Return RoundDown(poMarket)
            Else
                Return RoundUp(poMarket)
            End If
        End Function

        ''' <summary>
        ''' Bid rounds down; every other value rounds up.
        ''' </summary>
        Public Function Round(poMarket As IMarketConversion, penBidOffer As BidOffer) As Price
            If penBidOffer = BidOffer.Bid Then
                Return RoundDown(poMarket)
            Else
                Return RoundUp(poMarket)
            End If
        End Function

        ''' <summary>
        ''' Buy rounds down; every other value rounds up.
        ''' </summary>
        Public Function Round(poMarket As IMarketConversion, penBidOffer As BuySell) As Price
            If penBidOffer = BuySell.Buy Then
                Return RoundDown(poMarket)
            Else
                Return RoundUp(poMarket)
            End If
        End Function

        Public Function RoundBid(poMarket As IMarketConversion) As Price
            Return RoundDown(poMarket)
        End Function

        Public Function RoundOffer(poMarket As IMarketConversion) As Price
            Return RoundUp(poMarket)
        End Function

        ''' <summary>
        ''' Works in increment units. For example, 101.30 with increment 0.25 is 405.2, which
        ''' truncates to 405, giving 101.25. For negatives, 0.99999 is subtracted before truncating,
        ''' so -405.2 gives -406. A negative fraction within 0.00001 of the whole below it truncates
        ''' toward zero instead. A value already on the grid is returned as is.
        ''' </summary>
        Public Function RoundDown(poMarket As IMarketConversion) As Price
            Dim ldecNum As Decimal = Me.ToIncrements(poMarket)
            If ldecNum Mod 1 <> 0 Then
                If ldecNum < 0 Then
                    ldecNum = Decimal.Truncate(ldecNum - 0.99999D)
                Else
                    ldecNum = Decimal.Truncate(ldecNum)
                End If
                Return FromIncrements(poMarket, ldecNum)
            End If
            Return Me
        End Function

        ''' <summary>
        ''' The mirror of RoundDown. For example, 405.2 plus 0.99999 truncates to 406, giving 101.5.
        ''' Negatives truncate toward zero: -405.2 gives -405.
        ''' </summary>
        Public Function RoundUp(poMarket As IMarketConversion) As Price
            Dim ldecNum As Decimal = Me.ToIncrements(poMarket)
            If ldecNum Mod 1 <> 0 Then
                If ldecNum > 0 Then
                    ldecNum = Decimal.Truncate(ldecNum + 0.99999D)
                Else
                    ldecNum = Decimal.Truncate(ldecNum)
                End If
                Return FromIncrements(poMarket, ldecNum)
            End If
            Return Me
        End Function

        ''' <summary>
        ''' Positive prices round up; zero and negative prices round down, so both move away from
        ''' zero.
        ''' </summary>
        Public Function RoundAwayFromZero(poMarket As IMarketConversion) As Price
            If mdecValue > Decimal.Zero Then
                Return RoundUp(poMarket)
            Else
                Return RoundDown(poMarket)
            End If
        End Function

        ''' <summary>
        ''' Negative prices round up and the rest round down, so both move toward zero.
        ''' </summary>
        Public Function RoundTowardsZero(poMarket As IMarketConversion) As Price
            If mdecValue < Decimal.Zero Then
                Return RoundUp(poMarket)
            Else
                Return RoundDown(poMarket)
            End If
        End Function

        ''' <summary>
        ''' Picks the closer of the two grid neighbours. Ties go down because the test is strict.
        ''' For example, 101.375 with increment 0.25 is equally far from 101.5 and 101.25, and
        ''' returns 101.25.
        ''' </summary>
        Public Function RoundToNearest(poMarket As IMarketConversion) As Price
            Dim lpUp As Price = RoundUp(poMarket)
            Dim lpDown As Price = RoundDown(poMarket)
            If Abs(lpUp - Me) < Abs(lpDown - Me) Then
                Return lpUp
            Else
                Return lpDown
            End If
        End Function

        ''' <summary>
        ''' Negate a <typeparamref name="Price"/> object
        ''' </summary>
        ''' <param name="l">The <typeparamref name="Price"/> object to negate</param>
        ''' <returns>The negated value of the <paramref name="l"/> parameter.</returns>
        Public Shared Operator -(l As Price) As Price
            Return New Price(-l.mdecValue)
        End Operator

        ''' <summary>
        ''' Adds <typeparam name="Price"></typeparam> to <typeparam name="Price"></typeparam>
        ''' </summary>
        ''' <remarks>
        ''' If <paramref name="l"/> is "Max Value" then the return value will also be "Max Value" irrespective of the <paramref name="r"/> value.
        ''' If <paramref name="r"/> is "Max Value" then the return value will also be "Max Value" irrespective of the <paramref name="l"/> value.
        ''' Whether either prices are invalid is not taken into account.
        ''' </remarks>
        Public Shared Operator +(l As Price, r As Price) As Price
            Return New Price(l.mdecValue + r.mdecValue)
        End Operator

        Public Shared Operator -(l As Price, r As Price) As Price
            Return New Price(l.mdecValue - r.mdecValue)
        End Operator

        Public Shared Operator *(l As Price, r As Price) As Price
            Return New Price(l.mdecValue * r.mdecValue)
        End Operator

        ''' <summary>
        ''' Decimal division, so a zero divisor throws DivideByZeroException.
        ''' </summary>
        Public Shared Operator /(l As Price, r As Price) As Price
            Return New Price(l.mdecValue / r.mdecValue)
        End Operator

        ''' <summary>
        ''' Returns the plain Decimal quotient, not an integer quotient: 7 \ 2 gives 3.5.
        ''' </summary>
        Public Shared Operator \(l As Price, r As Price) As Decimal
            Return l.mdecValue / r.mdecValue
        End Operator

        ''' <summary>
        ''' Decimal remainder takes the sign of the left operand: -1.3 Mod 0.25 gives -0.05. IsValid
        ''' and ToTicksRounded test this against zero to check grid alignment.
        ''' </summary>
        Public Shared Operator Mod(l As Price, r As Price) As Decimal
            Return l.mdecValue Mod r.mdecValue
        End Operator

        ''' <summary>
        ''' Numeric equality through Equals(Price).
        ''' </summary>
        Public Shared Operator =(l As Price, r As Price) As Boolean
            Return l.Equals(r)
        End Operator

        Public Shared Operator <>(l As Price, r As Price) As Boolean
            Return l.Equals(r) = False
        End Operator

        Public Shared Operator >(l As Price, r As Price) As Boolean
            Return l.mdecValue > r.mdecValue
        End Operator

        Public Shared Operator <(l As Price, r As Price) As Boolean
            Return l.mdecValue < r.mdecValue
        End Operator

        Public Shared Operator >=(l As Price, r As Price) As Boolean
            Return l.mdecValue >= r.mdecValue
        End Operator

        Public Shared Operator <=(l As Price, r As Price) As Boolean
            Return l.mdecValue <= r.mdecValue
        End Operator

        Public Shared Operator +(l As Price, r As Decimal) As Price
            Return New Price(l.mdecValue + r)
        End Operator

        Public Shared Operator -(l As Price, r As Decimal) As Price
            Return New Price(l.mdecValue - r)
        End Operator

        Public Shared Operator *(l As Price, r As Decimal) As Price
            Return New Price(l.mdecValue * r)
        End Operator

        Public Shared Operator /(l As Price, r As Decimal) As Price
            Return New Price(l.mdecValue / r)
        End Operator

        ''' <summary>
        ''' The boxed Decimal reaches the Decimal branch of Equals(Object), so this is numeric.
        ''' </summary>
        Public Shared Operator =(l As Price, r As Decimal) As Boolean
            Return l.Equals(CObj(r))
        End Operator

        Public Shared Operator <>(l As Price, r As Decimal) As Boolean
            Return l.Equals(CObj(r)) = False
        End Operator

        Public Shared Operator >(l As Price, r As Decimal) As Boolean
            Return l.mdecValue > r
        End Operator

        Public Shared Operator <(l As Price, r As Decimal) As Boolean
            Return l.mdecValue < r
        End Operator

        Public Shared Operator >=(l As Price, r As Decimal) As Boolean
            Return l.mdecValue >= r
        End Operator

        Public Shared Operator <=(l As Price, r As Decimal) As Boolean
            Return l.mdecValue <= r
        End Operator

        ''' <summary>
        ''' Widening lets a Price be used wherever a Decimal is expected, as in ToIncrements
        ''' returning a Price as its Decimal result.
        ''' </summary>
        Public Shared Widening Operator CType(l As Price) As Decimal
            Return l.mdecValue
        End Operator

        ''' <summary>
        ''' Narrowing, so under strict conversion rules a Decimal needs an explicit CType to become
        ''' a Price.
        ''' </summary>
        Public Shared Narrowing Operator CType(l As Decimal) As Price
            Return New Price(l)
        End Operator

        ''' <summary>
        ''' The Double operators convert the value to Double, compute, and rebuild through the
        ''' Double constructor, so results can carry binary rounding. FromTicks relies on the
        ''' division form because the power operator yields a Double.
        ''' </summary>
        Public Shared Operator +(l As Price, r As Double) As Price
            Return New Price(CType(l.mdecValue, Double) + r)
        End Operator

        Public Shared Operator -(l As Price, r As Double) As Price
            Return New Price(CType(l.mdecValue, Double) - r)
        End Operator

        Public Shared Operator *(l As Price, r As Double) As Price
            Return New Price(CType(l.mdecValue, Double) * r)
        End Operator

        Public Shared Operator /(l As Price, r As Double) As Price
            Return New Price(CType(l.mdecValue, Double) / r)
        End Operator

        ''' <returns>The quotient of <paramref name="l"/> and <paramref name="r"/>.</returns>
        Public Shared Operator \(l As Price, r As Double) As Double
            ' Returns the Double quotient, not an integer quotient.
            Return CType(l.mdecValue, Double) / r
        End Operator

        ''' <summary>
        ''' The boxed Double falls to the text comparison in Equals(Object), so equality depends on
        ''' both values printing identically in the current culture.
        ''' </summary>
        Public Shared Operator =(l As Price, r As Double) As Boolean
            Return l.Equals(CObj(r))
        End Operator

        Public Shared Operator <>(l As Price, r As Double) As Boolean
            Return l.Equals(CObj(r)) = False
        End Operator

        ''' <summary>
        ''' Ordering against a Double converts the price to Double first.
        ''' </summary>
        Public Shared Operator >(l As Price, r As Double) As Boolean
            Return CType(l.mdecValue, Double) > r
        End Operator

        Public Shared Operator <(l As Price, r As Double) As Boolean
            Return CType(l.mdecValue, Double) < r
        End Operator

        Public Shared Operator >=(l As Price, r As Double) As Boolean
            Return CType(l.mdecValue, Double) >= r
        End Operator

        Public Shared Operator <=(l As Price, r As Double) As Boolean
            Return CType(l.mdecValue, Double) <= r
        End Operator

        ''' <summary>
        ''' Int64 values convert to Decimal, so these operations are exact. Integer literals, as in
        ''' comparisons with 0 elsewhere in this file, widen to Int64 and resolve here.
        ''' </summary>
        Public Shared Operator *(l As Price, r As Int64) As Price
            Return New Price(l.mdecValue * r)
        End Operator

        Public Shared Operator /(l As Price, r As Int64) As Price
            Return New Price(l.mdecValue / r)
        End Operator

        ''' <summary>
        ''' Returns the Decimal quotient: 7 \ 2 gives 3.5.
        ''' </summary>
        Public Shared Operator \(l As Price, r As Int64) As Decimal
            Return l.mdecValue / r
        End Operator

        ''' <summary>
        ''' Equality with an Int64 uses the text comparison in Equals(Object): a price of 2.00
        ''' prints "2" and equals 2.
        ''' </summary>
        Public Shared Operator =(l As Price, r As Int64) As Boolean
            Return l.Equals(CObj(r))
        End Operator

        Public Shared Operator <>(l As Price, r As Int64) As Boolean
            Return l.Equals(CObj(r)) = False
        End Operator

        Public Shared Operator >(l As Price, r As Int64) As Boolean
            Return l.mdecValue > r
        End Operator

        Public Shared Operator <(l As Price, r As Int64) As Boolean
            Return l.mdecValue < r
        End Operator

        Public Shared Operator >=(l As Price, r As Int64) As Boolean
            Return l.mdecValue >= r
        End Operator

        Public Shared Operator <=(l As Price, r As Int64) As Boolean
            Return l.mdecValue <= r
        End Operator

        Public Shared Function Min(l As Price, r As Price) As Price
            Return New Price(Math.Min(l.mdecValue, r.mdecValue))
        End Function

        ''' <summary>
        ''' Nothing counts as absent, so the other value is returned; two Nothings give Nothing.
        ''' </summary>
        Public Shared Function Min(l As Price?, r As Price?) As Price?
            If l.HasValue = True Then
                If r.HasValue = True Then
                    Return New Price(Math.Min(l.Value.mdecValue, r.Value.mdecValue))
                Else
                    Return l
                End If
            Else
                Return r
            End If
        End Function

        Public Shared Function Max(l As Price, r As Price) As Price
            Return New Price(Math.Max(l.mdecValue, r.mdecValue))
        End Function

        ''' <summary>
        ''' Same absent-value rule as the nullable Min.
        ''' </summary>
        Public Shared Function Max(l As Price?, r As Price?) As Price?
            If l.HasValue = True Then
                If r.HasValue = True Then
                    Return New Price(Math.Max(l.Value.mdecValue, r.Value.mdecValue))
                Else
                    Return l
                End If
            Else
                Return r
            End If
        End Function

        ''' <summary>
        ''' Abs, Ceiling and Floor act on the raw Decimal and ignore any market grid; Floor of -1.5
        ''' gives -2.
        ''' </summary>
        Public Shared Function Abs(l As Price) As Price
            Return New Price(Math.Abs(l.mdecValue))
        End Function

        Public Shared Function Ceiling(l As Price) As Price
            Return New Price(Math.Ceiling(l.mdecValue))
        End Function

        Public Shared Function Floor(l As Price) As Price
            Return New Price(Math.Floor(l.mdecValue))
        End Function

        ''' <summary>
        ''' Averages the two values, so the result may fall between grid steps: 101.25 and 101.5
        ''' give 101.375. A single present value is returned alone.
        ''' </summary>
        Public Shared Function Midpoint(l As Price?, r As Price?) As Price?
            If l.HasValue AndAlso r.HasValue Then
                Return New Price((l.Value.mdecValue + r.Value.mdecValue) / 2)
            ElseIf l.HasValue Then
                Return l.Value
            ElseIf r.HasValue Then
                Return r.Value
            Else
                Return Nothing
            End If
        End Function

#Region "Increment Stuff"

        ''' <summary>
        ''' Convert a price into it's equivalent whole increment count for the VPT
        ''' </summary>
        ''' <param name="poMarket">The enumerations representing the market.</param>
        ''' <param name="poPrice">The <typeparamref name="Price"/> value representing the price to convert</param>
        ''' <returns> A whole increment count for the VPT</returns>
        ''' <remarks>
        ''' This function really screams out for unit tests. The logic here is rudimentary and can fail
        ''' </remarks>
        Public Shared Function ToIncrements(poMarket As IMarketConversion, poPrice As Price?) As Decimal
            ' Without a valid VPT, the price is divided by MinPriceIncrement and the fraction is
            ' kept. For example, 101.30 with 0.25 gives 405.2; RoundDown and RoundUp rely on that
            ' fraction. With no market, the price itself is returned, widened to Decimal. A
            ' Nothing price gives 0.
            If poPrice.HasValue Then
                If poMarket Is Nothing Then
                    Tracing.ErrorTrace("Price::ToIncrements poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                    Return poPrice.Value
                End If
                ' A VPT that is missing or reports itself invalid means the fixed increment
                ' applies.
                If poMarket.VPT Is Nothing OrElse poMarket.VPT.IsValid = False Then
                    Return (poPrice.Value / poMarket.MinPriceIncrement).mdecValue
                Else
                    Return poMarket.VPT.PriceToIncrements(poPrice.Value)
                End If
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Instance form of ToIncrements that passes this price as a non-null value.
        ''' </summary>
        Public Function ToIncrements(poMarket As IMarketConversion) As Decimal
            Return ToIncrements(poMarket, Me)
        End Function

        ''' <summary>
        ''' Without a valid VPT, the count is multiplied by the fixed increment: 405 * 0.25 gives
        ''' 101.25. Otherwise the VPT adds the count starting from zero. With no market, the count
        ''' becomes the price.
        ''' </summary>
        Public Shared Function FromIncrements(poMarket As IMarketConversion, pdecIncrements As Decimal) As Price
            If poMarket Is Nothing Then
                Tracing.ErrorTrace("Price::FromIncrements poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                Return New Price(pdecIncrements)
            End If
            If poMarket.VPT Is Nothing OrElse poMarket.VPT.IsValid = False Then
                Return poMarket.MinPriceIncrement * pdecIncrements
            Else
                Return poMarket.VPT.AddNums(New Price(0), pdecIncrements)
            End If
        End Function

        ''' <summary>
        ''' Integer version of the same conversion; the multiplication uses the Int64 operator, so
        ''' it is exact.
        ''' </summary>
        Public Shared Function FromIncrements(poMarket As IMarketConversion, piIncrements As Integer) As Price
            If poMarket Is Nothing Then
                Tracing.ErrorTrace("Price::FromIncrements poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                Return New Price(piIncrements)
            End If
            If poMarket.VPT Is Nothing OrElse poMarket.VPT.IsValid = False Then
                Return poMarket.MinPriceIncrement * piIncrements
            Else
                Return poMarket.VPT.AddNums(New Price(0), piIncrements)
            End If
        End Function

        ''' <summary>
        ''' Converts the Double count to Decimal and uses the Decimal overload.
        ''' </summary>
        <Obsolete("This can cause obscure rounding errors", False)>
        Public Shared Function FromIncrements(poMarket As IMarketConversion, pdblIncrements As Double) As Price
            Return FromIncrements(poMarket, Convert.ToDecimal(pdblIncrements))
        End Function

        ''' <summary>
        ''' Moves the price by a signed number of increments. For example, 101.25 plus 2 increments
        ''' of 0.25 gives 101.75. With a valid VPT, the step size is left to the VPT. With no
        ''' market, the raw count is added.
        ''' </summary>
        Public Function AddIncrements(poMarket As IMarketConversion, pdecIncrements As Decimal) As Price
            If poMarket Is Nothing Then
                Tracing.ErrorTrace("Price::AddIncrements poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                Return Me + pdecIncrements
            End If
            If poMarket.VPT Is Nothing OrElse poMarket.VPT.IsValid = False Then
                Return Me + (poMarket.MinPriceIncrement * pdecIncrements)
            Else
                Return poMarket.VPT.AddNums(Me, pdecIncrements)
            End If
        End Function

        ''' <summary>
        ''' A missing market makes every price invalid, which sends ToDisplay to its 6-extra-digit
        ''' path. A zero increment accepts every price. Otherwise the price must divide evenly by
        ''' the increment: 101.30 Mod 0.25 is 0.05, so it is invalid.
        ''' </summary>
        Public Function IsValid(poMarket As IMarketConversion) As Boolean
            If poMarket Is Nothing Then
                Tracing.ErrorTrace("Price::IsValid poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                Return False
            End If
            If poMarket.VPT Is Nothing OrElse poMarket.VPT.IsValid = False Then
                If poMarket.MinPriceIncrement.mdecValue = Decimal.Zero Then
                    Return True
                Else
                    Return Me.mdecValue Mod poMarket.MinPriceIncrement.mdecValue = 0
                End If
            Else
                Return poMarket.VPT.IsIncrmentalPrice(Me)
            End If
        End Function

        ''' <summary>
        ''' Returns the step in force at this price: the fixed increment, the VPT's step for this
        ''' price, or 1 when the market is missing.
        ''' </summary>
        Public Function GetIncrement(poMarket As IMarketConversion) As Price
            If poMarket Is Nothing Then
                Tracing.ErrorTrace("Price::GetIncrement poMarket is Null! StackTrace: {0}", Environment.StackTrace)
                Return New Price(1)
            End If
            If poMarket.VPT Is Nothing OrElse poMarket.VPT.IsValid = False Then
                Return poMarket.MinPriceIncrement
            Else
                Return poMarket.VPT.GetIncrementForPrice(Me)
            End If
        End Function

#End Region

        ''' <summary>
        ''' Convert a <see cref="MarketStrikeDetails"/> and <see cref="ContractStrikeDetails"/> to a <typeparamref name="Price"/> value.
        ''' </summary>
        ''' <param name="poMarketStrike">A <see cref="MarketStrikeDetails"/> object representing the strike on the market</param>
        ''' <param name="poContractStrike">A <see cref="ContractStrikeDetails"/> object representing the strike on the contract</param>
        ''' <returns>A <typeparamref name="Price"/> value representing the strike on the market.</returns>
        Public Shared Function FromStrike(poFuturesMarket As IMarketConversion, poMarketStrike As MarketStrikeDetails, poContractStrike As ContractStrikeDetails) As Price
            ' Strike prices that are Nothing are treated as zero. Without a futures market, the
            ' strike is multiplied by the contract's multiplier. Otherwise the contract's
            ' conversion method chooses the path. A method with no matching case returns a zero
            ' Price.
            If poFuturesMarket Is Nothing Then
                Return New Price(poMarketStrike.StrikePrice.GetValueOrDefault() * poContractStrike.PriceStrikeMultiplier)
            Else
                Select Case poContractStrike.PriceStrikeConversionMethod
                    Case StrikeConversionMethod.NoConversion
                        Return New Price(poMarketStrike.StrikePrice.GetValueOrDefault() * poContractStrike.PriceStrikeMultiplier)
                    Case StrikeConversionMethod.FromShortDecimalEighths
                        'We do not have the same levels of accuracy in the IR futures contracts as other decimalled products. Therefore we need to round ups 
                        'rather than going for the 1/8 of a 32nd tick which other nimalled products do work to
                        'so for IR futures, if there is a decimal on the strike price - always round up to nearest tick increment.
                        Dim ldc As Double = poMarketStrike.StrikePrice.GetValueOrDefault()
                        ' When the strike is not a multiple of 0.125, a 5 is appended to its text,
                        ' adding a digit in the next decimal place. For example, 0.3 becomes 0.35
                        ' and 97.03 becomes 97.035.
                        If ldc Mod 0.125 <> 0 Then
                            ldc = Convert.ToDouble(ldc.ToString() & "5")
                        End If
                        Return New Price(ldc)
                    Case StrikeConversionMethod.FromDecimal
                        Return New Price(poMarketStrike.StrikePrice.GetValueOrDefault())
                    Case StrikeConversionMethod.FromRealDecimal
                        Return Price.FromRealDecimal(poFuturesMarket, CDec(poMarketStrike.StrikePrice.GetValueOrDefault()))
                    Case StrikeConversionMethod.FromClearingDecimal
                        Return Price.FromClearingDecimal(poFuturesMarket, CDec(poMarketStrike.StrikePrice.GetValueOrDefault()))
                    Case StrikeConversionMethod.FromDisplay
                        ' The scaled strike is turned into text and parsed through FromDisplay
                        ' with the shared PriceDisplay mode; text that cannot be parsed yields
                        ' zero.
                        Return Price.FromDisplay(poFuturesMarket, CStr(poMarketStrike.StrikePrice.GetValueOrDefault() * poContractStrike.PriceStrikeMultiplier)).GetValueOrDefault()
                End Select
            End If
        End Function

#Region "Type Conversion Methods."

        ''' <summary>
        ''' Reporting Object makes Convert handle a Price as a non-primitive type.
        ''' </summary>
        Public Function GetTypeCode() As TypeCode Implements IConvertible.GetTypeCode
            Return TypeCode.Object
        End Function

        ''' <summary>
        ''' These members are obsolete with error set to True, so direct calls fail to compile;
        ''' calls through the IConvertible interface throw NotImplementedException.
        ''' </summary>
        <Obsolete("Not Implemented", True)>
        Public Function ToBoolean(provider As IFormatProvider) As Boolean Implements IConvertible.ToBoolean
            Throw New NotImplementedException()
        End Function

        <Obsolete("Not Implemented", True)>
        Public Function ToChar(provider As IFormatProvider) As Char Implements IConvertible.ToChar
            Throw New NotImplementedException()
        End Function

        <Obsolete("Not Implemented", True)>
        Public Function ToSByte(provider As IFormatProvider) As SByte Implements IConvertible.ToSByte
            Throw New NotImplementedException()
        End Function

        <Obsolete("Not Implemented", True)>
        Public Function ToByte(provider As IFormatProvider) As Byte Implements IConvertible.ToByte
            Throw New NotImplementedException()
        End Function

        <Obsolete("Not Implemented", True)>
        Public Function ToInt16(provider As IFormatProvider) As Short Implements IConvertible.ToInt16
            Throw New NotImplementedException()
        End Function

        <Obsolete("Not Implemented", True)>
        Public Function ToUInt16(provider As IFormatProvider) As UShort Implements IConvertible.ToUInt16
            Throw New NotImplementedException()
        End Function

        <Obsolete("Not Implemented", True)>
        Public Function ToInt32(provider As IFormatProvider) As Integer Implements IConvertible.ToInt32
            Throw New NotImplementedException()
        End Function

        <Obsolete("Not Implemented", True)>
        Public Function ToUInt32(provider As IFormatProvider) As UInteger Implements IConvertible.ToUInt32
            Throw New NotImplementedException()
        End Function

        <Obsolete("Not Implemented", True)>
        Public Function ToInt64(provider As IFormatProvider) As Long Implements IConvertible.ToInt64
            Throw New NotImplementedException()
        End Function

        <Obsolete("Not Implemented", True)>
        Public Function ToUInt64(provider As IFormatProvider) As ULong Implements IConvertible.ToUInt64
            Throw New NotImplementedException()
        End Function

        <Obsolete("Not Implemented", True)>
        Public Function ToSingle(provider As IFormatProvider) As Single Implements IConvertible.ToSingle
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' Marked as a warning only; it converts the underlying Decimal with the given provider.
        ''' </summary>
        <Obsolete("This can cause obscure rounding errors", False)>
        Public Function ToDouble(provider As IFormatProvider) As Double Implements IConvertible.ToDouble
            Return Convert.ToDouble(CObj(Me.mdecValue), provider)
        End Function

        ''' <summary>
        ''' Returns the Decimal exactly; the provider is not used.
        ''' </summary>
        Public Function ToDecimal(provider As IFormatProvider) As Decimal Implements IConvertible.ToDecimal
            Return Me.mdecValue
        End Function

        <Obsolete("Not Implemented", True)>
        Public Function ToDateTime(provider As IFormatProvider) As Date Implements IConvertible.ToDateTime
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' Uses the Decimal's default format, which keeps scale: 1.50 gives "1.50", unlike
        ''' ToString() without arguments.
        ''' </summary>
        Public Overloads Function ToString(provider As IFormatProvider) As String Implements IConvertible.ToString
            Return Me.mdecValue.ToString(provider)
        End Function

        ''' <summary>
        ''' Converts the underlying Decimal to the requested type; the provider argument is not
        ''' passed on.
        ''' </summary>
        Public Function ToType(conversionType As Type, provider As IFormatProvider) As Object Implements IConvertible.ToType
            Return Convert.ChangeType(Me.mdecValue, conversionType)
        End Function

#End Region

#Region "Serialization"
        ''' <summary>
        ''' Scans the stored entries for the name "d" and parses it as invariant text. A missing or
        ''' unparseable entry leaves the value at zero, and other names are ignored.
        ''' </summary>
        Public Sub New(info As SerializationInfo, context As StreamingContext)

            Dim loEnumerator As SerializationInfoEnumerator = info.GetEnumerator
            Do While loEnumerator.MoveNext
                Select Case loEnumerator.Current.Name
                    Case "d" : Me.mdecValue = FromInvariant(Convert.ToString(loEnumerator.Current.Value)).GetValueOrDefault
                End Select
            Loop

        End Sub

        ''' <summary>
        ''' Stores the value as invariant text, so the round trip does not depend on culture: 101.25
        ''' is written as "101.25".
        ''' </summary>
        Public Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
            info.AddValue("d", ToInvariant(Me))
        End Sub
#End Region

#Region "Exchange Conversions"

        ''' <summary>
        ''' Scales the increment to an integer count of the smallest digit: 0.25 with 2 decimals
        ''' gives 25. Results outside the Int32 range give 1. Halves round to even, so 0.125 with 2
        ''' decimals gives 12.
        ''' </summary>
        Public Shared Function MinPriceIncrementToNumerator(pMinPriceIncrement As Price, pDecimals As Integer) As Integer
            Dim ldblNum As Decimal = pMinPriceIncrement * CDec(10 ^ pDecimals)
            If ldblNum > Int32.MaxValue Then
                Return 1
            End If

            If ldblNum < Int32.MinValue Then
                Return 1
            End If

            Return Convert.ToInt32(ldblNum)
        End Function

        ''' <summary>
        ''' Divides numerator by denominator: 1 and 32 give 0.03125. A zero denominator returns the
        ''' numerator as the increment.
        ''' </summary>
        Public Shared Function NumeratorToMinPriceIncrement(pNumerator As Integer, pDenominator As Integer) As Price
            If pDenominator = 0 Then
                Return New Price(pNumerator)
            Else
                Return New Price(Convert.ToDecimal(pNumerator) / pDenominator)
            End If
        End Function

        ''' <summary>
        ''' Returns 10 to the power of the count: 2 gives 100. Ten or more decimals exceed the Int32
        ''' range and give 1. A negative count gives a fraction that rounds to 0.
        ''' </summary>
        Public Shared Function DecimalsToDenominator(pDecimals As Integer) As Integer
            Dim lblnNum As Double = 10 ^ pDecimals
            If lblnNum > Int32.MaxValue Then
                Return 1
            End If

            If lblnNum < Int32.MinValue Then
                Return 1
            End If

            Return Convert.ToInt32(lblnNum)
        End Function

        ''' <summary>
        ''' Powers of two from 2 to 128 map to their exponent of two. Other denominators use the
        ''' base-10 logarithm rounded to the nearest integer: 100 gives 2 and 50 gives 2. A zero
        ''' denominator gives 0, and a negative one produces NaN, which Convert.ToInt32 rejects with
        ''' an exception.
        ''' </summary>
        Public Shared Function DenominatorToDecimals(pDenominator As Integer) As Integer
            If pDenominator = 0 Then Return 0
            If pDenominator = 2 Then Return 1
            If pDenominator = 4 Then Return 2
            If pDenominator = 8 Then Return 3
            If pDenominator = 16 Then Return 4
            If pDenominator = 32 Then Return 5
            If pDenominator = 64 Then Return 6
            If pDenominator = 128 Then Return 7
            Return Convert.ToInt32(Math.Log10(CType(pDenominator, Double)))
        End Function

        ''' <summary>
        ''' Tick value divided by increment: 12.5 / 0.25 gives 50. A zero increment or a tick value
        ''' Decimal cannot hold throws inside the Try, so the result falls back to 1 after tracing.
        ''' </summary>
        Public Shared Function TickValueToPointValue(pTickValue As Double, pMinPriceIncrement As Price) As Decimal
            Try
                Return Convert.ToDecimal(pTickValue) / pMinPriceIncrement
            Catch e As Exception
                Tracing.ErrorTrace($"Price::TickValueToPointValue pTickValue: {pTickValue} pMinPriceIncrement: {pMinPriceIncrement} Error: {e.ToString}")
                Return 1.0000
            End Try
        End Function

        ''' <summary>
        ''' Reverse of TickValueToPointValue: 0.25 * 50 gives 12.5, through the Price * Decimal
        ''' operator and widening back to Decimal.
        ''' </summary>
        Public Shared Function PointValueToTickValue(pPointValue As Decimal, pMinPriceIncrement As Price) As Decimal
            Return pMinPriceIncrement * pPointValue
        End Function

#End Region

    End Structure


End Namespace
