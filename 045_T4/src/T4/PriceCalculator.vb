' Turns leg prices into strategy prices and solves for bond yields. Calculators derived from Base
' take legs one at a time through Add. Add rejects legs with zero volume or too little available
' volume, tracks the leg count, net volume, smallest fillable volume and distinct dates, then
' passes each accepted leg to the subclass AddImp to accumulate cash. GetStrategyPrice later turns
' that cash into a strategy price, and GetRemainingLegPrice works back from a target strategy
' price to the price an unfilled leg needs. Group subclasses route legs to one sub-calculator per
' leg group, and the Yield module solves for bond yield by repeatedly pricing with BondPrice.
Namespace T4
Public Class PriceCalculator

    ''' <summary>
    ''' Returns False when the enum member's name starts with "Covered", and for Generic,
    ''' ButterflySpread and IronButterflySpread; every other strategy type returns True.
    ''' </summary>
    Public Shared Function CanImplyPrices(ByVal penStrategyType As StrategyType) As Boolean
        ' Tests the enum member's text name, so any strategy type whose name begins with "Covered"
        ' is excluded without being listed in the Select below.
        If penStrategyType.ToString.StartsWith("Covered") Then Return False

        Select Case penStrategyType
            Case StrategyType.Generic
                Return False
            Case StrategyType.ButterflySpread, StrategyType.IronButterflySpread
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Subclasses only decide how an accepted leg adds to cash and volume (AddImp) and how results
    ''' are read back; screening and bookkeeping stay in Add.
    ''' </summary>
    Public MustInherit Class Base
        ''' <summary>
        ''' Running cash total, built by AddImp in each subclass's own units.
        ''' </summary>
        Protected mdecTotalCash As Decimal = 0
        ''' <summary>
        ''' Running volume, built by AddImp; Add in this class never changes it.
        ''' </summary>
        Protected miTotalVolume As Integer = 0
        ''' <summary>
        ''' Fewest strategy units every accepted leg can fill; it takes the first accepted leg's
        ''' value, then only decreases.
        ''' </summary>
        Private miSmallestVolume As Integer = 0
        Private miLegCount As Integer = 0
        Private miNetLegVolume As Integer = 0
        ''' <summary>
        ''' Counts rejected legs; any non-zero value makes Success False.
        ''' </summary>
        Private miFailedLegCount As Integer = 0
        ''' <summary>
        ''' Distinct calendar dates of the accepted legs; legs added without a date are stored as
        ''' DateTime.MinValue.Date.
        ''' </summary>
        Private moDates As New List(Of DateTime)

        ''' <summary>
        ''' Turns the accumulated cash into a price for the given order volume.
        ''' </summary>
        Public MustOverride Function GetStrategyPrice(ByVal poMarket As Price.IMarketConversion, ByVal piOrderVolume As Integer) As Price
        ''' <summary>
        ''' Called by Add only after a leg passes screening and after the base counters include that
        ''' leg.
        ''' </summary>
        Protected MustOverride Sub AddImp(ByVal piLegGroup As Integer, ByVal poPrice As Price, ByVal poMarket As Price.IMarketConversion, ByVal piLegVolume As Integer)
        ''' <summary>
        ''' Gives the per-unit price an unfilled leg of piRemainingVolume needs for the whole
        ''' strategy to reach the target order price.
        ''' </summary>
        Public MustOverride Function GetRemainingLegPrice(ByVal poStrategyOrderPrice As Price,
                                                          ByVal poStrategyMarket As Price.IMarketConversion,
                                                          ByVal piStrategyOrderVolume As Integer,
                                                          ByVal piRemainingVolume As Integer,
                                                          ByVal poLegMarket As Price.IMarketConversion) As Price

        ReadOnly Property TotalVolume As Integer
            Get
                Return Me.miTotalVolume
            End Get
        End Property

        ReadOnly Property LegCount As Integer
            Get
                Return Me.miLegCount
            End Get
        End Property

        ReadOnly Property NetLegVolume As Integer
            Get
                Return Me.miNetLegVolume
            End Get
        End Property

        ReadOnly Property FirstDate As DateTime
            Get
                'If more than one date, uses the first one.
                If Me.moDates.Count > 0 Then Return Me.moDates.Item(0)
                ' Returned when no leg has been accepted.
                Return DateTime.MinValue
            End Get
        End Property

        ReadOnly Property SmallestVolume As Integer
            Get
                Return Me.miSmallestVolume
            End Get
        End Property

        ReadOnly Property Success As Boolean
            Get
                ' Needs no rejected legs and exactly one distinct date. Mixing dated and undated
                ' legs yields two dates (the real one and MinValue), so Success is False.
                Return (Me.miFailedLegCount = 0) AndAlso (Me.moDates.Count = 1)
            End Get
        End Property

        ''' <summary>
        ''' Records a leg with no usable price as a failure; the leg group is ignored.
        ''' </summary>
        Public Sub Add(ByVal piLegGroup As Integer)
            Me.miFailedLegCount += 1
        End Sub

        ''' <summary>
        ''' Undated leg with unlimited availability: passes Integer.MaxValue and DateTime.MinValue
        ''' to the full overload.
        ''' </summary>
        Public Sub Add(ByVal piLegGroup As Integer, ByVal poPrice As Price, ByVal poMarket As Price.IMarketConversion, ByVal piLegVolume As Integer)
            Me.Add(piLegGroup, poPrice, poMarket, piLegVolume, Integer.MaxValue, DateTime.MinValue)
        End Sub

        ''' <summary>
        ''' Dated leg with unlimited availability.
        ''' </summary>
        Public Sub Add(ByVal piLegGroup As Integer, ByVal poPrice As Price, ByVal poMarket As Price.IMarketConversion, ByVal piLegVolume As Integer, ByVal pdDate As DateTime)
            Me.Add(piLegGroup, poPrice, poMarket, piLegVolume, Integer.MaxValue, pdDate)
        End Sub

        ''' <summary>
        ''' Undated leg limited by available volume.
        ''' </summary>
        Public Sub Add(ByVal piLegGroup As Integer, ByVal poPrice As Price, ByVal poMarket As Price.IMarketConversion, ByVal piLegVolume As Integer, ByVal piAvailableVolume As Integer)
            Me.Add(piLegGroup, poPrice, poMarket, piLegVolume, piAvailableVolume, DateTime.MinValue)
        End Sub

        ''' <summary>
        ''' All overloads end here. A leg is accepted only if it can fill at least one strategy
        ''' unit; otherwise it counts as a failure and AddImp is skipped.
        ''' </summary>
        Public Sub Add(ByVal piLegGroup As Integer, ByVal poPrice As Price, ByVal poMarket As Price.IMarketConversion, ByVal piLegVolume As Integer, ByVal piAvailableVolume As Integer, ByVal pdDate As DateTime)
            ' Zero leg volume is rejected here, before the division on the next line.
            If (piAvailableVolume <= 0) OrElse (piLegVolume = 0) Then
                Me.miFailedLegCount += 1
            Else
                Dim liMaxVolume As Integer
                ' Uses floating division and Convert.ToInt32's round-half-to-even. Available 7
                ' with leg volume 2 gives 3.5, which rounds to 4; available 5 gives 2.5, which
                ' rounds to 2; available 1 with leg volume 3 gives 0, so the leg fails.
                liMaxVolume = Convert.ToInt32(piAvailableVolume / System.Math.Abs(piLegVolume))
                If liMaxVolume <= 0 Then
                    Me.miFailedLegCount += 1
                Else
                    ' The first accepted leg sets the smallest volume; later legs can only lower
                    ' it.
                    If Me.miLegCount = 0 Then
                        Me.miSmallestVolume = liMaxVolume
                    Else
                        Me.miSmallestVolume = System.Math.Min(Me.miSmallestVolume, liMaxVolume)
                    End If
                    ' The count goes up before AddImp, so inside AddImp LegCount already includes
                    ' the current leg (1 for the first accepted leg).
                    Me.miLegCount += 1
                    Me.miNetLegVolume += piLegVolume

                    ' The time of day is dropped so legs on the same day share one date.
                    Dim ldDate As DateTime = pdDate.Date
                    If Not Me.moDates.Contains(ldDate) Then Me.moDates.Add(ldDate)
                    ' Runs last so subclasses see updated LegCount and NetLegVolume.
                    Me.AddImp(piLegGroup, poPrice, poMarket, piLegVolume)
                End If
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Sums price times signed leg volume (converted to cash when a market is given) and divides by
    ''' the order volume.
    ''' </summary>
    Public Class Addition
        Inherits Base

        Public Overrides Function GetStrategyPrice(ByVal poMarket As Price.IMarketConversion, ByVal piOrderVolume As Integer) As Price
            ' With legs of 10 at +1 and 4 at -1 the cash is 6; for an order volume of 2 this gives
            ' a price from cash 3. An order volume of zero is not guarded.
            Return Price.FromCash(poMarket, Me.mdecTotalCash / piOrderVolume)
        End Function

        Protected Overrides Sub AddImp(ByVal piLegGroup As Integer, ByVal poPrice As Price, ByVal poMarket As Price.IMarketConversion, ByVal piLegVolume As Integer)
            ' Without a market conversion the raw price is used as cash.
            If poMarket Is Nothing Then
                Me.mdecTotalCash += (poPrice * piLegVolume)
            Else
                Me.mdecTotalCash += (poPrice.ToCash(poMarket) * piLegVolume)
            End If

            ' Net signed volume, so in this class it matches NetLegVolume.
            Me.miTotalVolume += piLegVolume
        End Sub

        ''' <summary>
        ''' Cash per unit the remaining leg must add so the total equals the strategy cash times the
        ''' order volume. With strategy cash 6, volume 1, accumulated 10 and remaining -1: (6 - 10)
        ''' / -1 = 4. A remaining volume of 0 returns 0.
        ''' </summary>
        Friend Function GetRemainingCash(ByVal pdecStrategyOrderCash As Decimal, ByVal piStrategyOrderVolume As Integer, ByVal piRemainingLegVolume As Integer) As Decimal
            If piRemainingLegVolume = 0 Then Return 0
            Return ((pdecStrategyOrderCash * piStrategyOrderVolume) - Me.mdecTotalCash) / piRemainingLegVolume
        End Function


        Public Overrides Function GetRemainingLegPrice(ByVal poStrategyOrderPrice As Price,
                                                       ByVal poStrategyMarket As Price.IMarketConversion,
                                                       ByVal piStrategyOrderVolume As Integer,
                                                       ByVal piRemainingVolume As Integer,
                                                       ByVal poLegMarket As Price.IMarketConversion) As Price

            If piRemainingVolume = 0 Then Return Nothing
            ' Same formula as GetRemainingCash but with prices, converted through the strategy
            ' market in and the leg market out.
            Return Price.FromCash(poLegMarket, ((poStrategyOrderPrice.ToCash(poStrategyMarket) * piStrategyOrderVolume) - Me.mdecTotalCash) / piRemainingVolume)
        End Function
    End Class

    ''' <summary>
    ''' Uses only the sign of each leg volume, so every leg counts as one unit regardless of size,
    ''' and market conversions are ignored.
    ''' </summary>
    Public Class AdditionPriceOnly
        Inherits Base

        Public Overrides Function GetStrategyPrice(ByVal poMarket As Price.IMarketConversion, ByVal piOrderVolume As Integer) As Price
            ' Dividing by the sign flips the total for a negative order; the result is a plain
            ' Price with no market conversion.
            Return New Price(Me.mdecTotalCash / System.Math.Sign(piOrderVolume))
        End Function

        Protected Overrides Sub AddImp(ByVal piLegGroup As Integer, ByVal poPrice As Price, ByVal poMarket As Price.IMarketConversion, ByVal piLegVolume As Integer)
            Me.mdecTotalCash += (poPrice * System.Math.Sign(piLegVolume))
            ' Counts accepted legs rather than summing volume.
            Me.miTotalVolume += 1
        End Sub


        Public Overrides Function GetRemainingLegPrice(ByVal poStrategyOrderPrice As Price,
                                                       ByVal poStrategyMarket As Price.IMarketConversion,
                                                       ByVal piStrategyOrderVolume As Integer,
                                                       ByVal piRemainingVolume As Integer,
                                                       ByVal poLegMarket As Price.IMarketConversion) As Price

            If piRemainingVolume = 0 Then Return Nothing
            ' Legs at +10 and a target of 6 for a buy order with a remaining sign of -1 give (6 -
            ' 10) / -1 = 4. A remaining volume of 0 returns Nothing.
            Return ((poStrategyOrderPrice * System.Math.Sign(piStrategyOrderVolume) - Me.mdecTotalCash) / System.Math.Sign(piRemainingVolume))
        End Function

    End Class

    ''' <summary>
    ''' Accumulates cash like Addition but reports it scaled to the net leg volume.
    ''' </summary>
    Public Class Average
        Inherits Base

        Public Overrides Function GetStrategyPrice(ByVal poMarket As Price.IMarketConversion, ByVal piOrderVolume As Integer) As Price
            If Me.miTotalVolume = 0 Then Return Nothing
            ' TotalVolume and NetLegVolume both sum the same accepted leg volumes here, so for a
            ' non-zero sum this comes back to the accumulated cash. Legs of 3 and 5, each at +2,
            ' give 16 / 4 * 4 = 16.
            Return Price.FromCash(poMarket, Me.mdecTotalCash / Math.Abs(Me.miTotalVolume) * System.Math.Max(1, System.Math.Abs(Me.NetLegVolume)))
        End Function

        ''' <summary>
        ''' The same figure as GetStrategyPrice, as Decimal cash; AdditionOfAverageGroups reads it
        ''' for each leg group.
        ''' </summary>
        Friend Function GetCash() As Decimal
            If Me.miTotalVolume = 0 Then Return 0
            Return Me.mdecTotalCash / Math.Abs(Me.miTotalVolume) * Math.Max(1, Math.Abs(Me.NetLegVolume))
        End Function

        ''' <summary>
        ''' Same accumulation as Addition.AddImp.
        ''' </summary>
        Protected Overrides Sub AddImp(ByVal piLegGroup As Integer, ByVal poPrice As Price, ByVal poMarket As Price.IMarketConversion, ByVal piLegVolume As Integer)
            If poMarket Is Nothing Then
                Me.mdecTotalCash += (poPrice * piLegVolume)
            Else
                Me.mdecTotalCash += (poPrice.ToCash(poMarket) * piLegVolume)
            End If

            Me.miTotalVolume += piLegVolume
        End Sub

        Friend Function GetRemainingCash(ByVal pdecStrategyOrderCash As Decimal, ByVal piStrategyOrderVolume As Integer, ByVal piRemainingLegVolume As Integer) As Decimal
            'Straight division for the first group doesn't allow for intent to normalize later groups
            'to the correct volume (needed elsewhere in order creation code)
            Dim ldecAdjustedCash As Decimal = pdecStrategyOrderCash / (Convert.ToDecimal(Math.Max(1, Math.Abs(Me.NetLegVolume + piRemainingLegVolume))) / piStrategyOrderVolume)
            'The following is necessary to allow the remaining cash to be zero when normalized.
            Dim liTotalVolume As Integer = Me.miTotalVolume + piRemainingLegVolume
            ' Returns 0 when the existing and remaining volumes cancel out.
            If liTotalVolume = 0 Then Return 0
            Return ((ldecAdjustedCash * liTotalVolume) - Me.mdecTotalCash) / piRemainingLegVolume
        End Function

        ''' <summary>
        ''' Mirrors GetRemainingCash with price conversion. One leg at 3 for +2, a target cash of 4,
        ''' order volume 1 and remaining +2: adjusted cash 4 / (4 / 1) = 1, total volume 4, result
        ''' (1 * 4 - 6) / 2 = -1. With that leg added, the scaled average comes back to 4.
        ''' </summary>
        Public Overrides Function GetRemainingLegPrice(ByVal poStrategyOrderPrice As Price,
                                                       ByVal poStrategyMarket As Price.IMarketConversion,
                                                       ByVal piStrategyOrderVolume As Integer,
                                                       ByVal piRemainingVolume As Integer,
                                                       ByVal poLegMarket As Price.IMarketConversion) As Price
            Dim ldecAdjustedCash As Decimal = poStrategyOrderPrice.ToCash(poStrategyMarket) / (Convert.ToDecimal(Math.Max(1, Math.Abs(Me.NetLegVolume + piRemainingVolume))) / piStrategyOrderVolume)
            Dim liTotalVolume As Integer = Me.miTotalVolume + piRemainingVolume
            ' Returns Nothing when the existing and remaining volumes cancel out; the adjusted
            ' cash above is computed first regardless.
            If liTotalVolume = 0 Then Return Nothing
            Return (Price.FromCash(poLegMarket, ((ldecAdjustedCash * liTotalVolume) - Me.mdecTotalCash) / piRemainingVolume))
        End Function

    End Class

    ''' <summary>
    ''' Sums signed leg prices with a fixed divisor applied to one leg; market conversions are not
    ''' used.
    ''' </summary>
    Public Class SACBOTSoybeanSpread
        Inherits Base

        Public Overrides Function GetStrategyPrice(ByVal poMarket As Price.IMarketConversion, ByVal piOrderVolume As Integer) As Price
            ' Divides the summed cash by the order volume; zero order volume is not guarded.
            Return New Price(Me.mdecTotalCash / piOrderVolume)
        End Function

        Protected Overrides Sub AddImp(ByVal piLegGroup As Integer, ByVal poPrice As Price, ByVal poMarket As Price.IMarketConversion, ByVal piLegVolume As Integer)
            ' LegCount is raised before AddImp runs, so this branch applies to the first accepted
            ' leg, whose price is divided by 36.74 before being weighted by its volume.
            If Me.LegCount = 1 Then
                Me.mdecTotalCash += (poPrice / 36.74@ * piLegVolume)
            Else
                Me.mdecTotalCash += (poPrice * piLegVolume)
            End If
            Me.miTotalVolume += piLegVolume
        End Sub


        ''' <summary>
        ''' Solves (target price * order volume - accumulated cash) / remaining volume, with no
        ''' divisor applied to the remaining leg.
        ''' </summary>
        Public Overrides Function GetRemainingLegPrice(ByVal poStrategyOrderPrice As Price,
                                                       ByVal poStrategyMarket As Price.IMarketConversion,
                                                       ByVal piStrategyOrderVolume As Integer,
                                                       ByVal piRemainingVolume As Integer,
                                                       ByVal poLegMarket As Price.IMarketConversion) As Price

            Dim loPrice As Price

            loPrice = Nothing

            ' Returns Nothing when there is no remaining volume.
            If piRemainingVolume <> 0 Then
                loPrice = ((poStrategyOrderPrice * piStrategyOrderVolume) - Me.mdecTotalCash) / piRemainingVolume
            End If

            Return loPrice

        End Function

    End Class


    ''' <summary>
    ''' Sends each leg to a sub-calculator of type T keyed by its leg group, creating one the first
    ''' time a group appears. Screening and counts still happen in this outer object's Add. AddImp
    ''' never changes this object's cash or TotalVolume, so per-group figures live only in the
    ''' sub-calculators.
    ''' </summary>
    Public MustInherit Class Group(Of T As {Base, New})
        Inherits Base
        Implements System.Collections.Generic.IEnumerable(Of T)

        ''' <summary>
        ''' SortedList keeps sub-calculators ordered by leg-group key for enumeration.
        ''' </summary>
        Private ReadOnly moList As New Generic.SortedList(Of Integer, T)
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' The outer Add has already accepted the leg, and the sub-calculator sees it as undated
        ''' with unlimited availability.
        ''' </summary>
        Protected Overrides Sub AddImp(ByVal piLegGroup As Integer, ByVal poPrice As Price, ByVal poMarket As Price.IMarketConversion, ByVal piLegVolume As Integer)
            Dim loGroup As T = Nothing
            ' The New constraint on T lets a fresh sub-calculator be built for each new leg group.
            If Not Me.moList.TryGetValue(piLegGroup, loGroup) Then
                loGroup = New T
                Me.moList.Add(piLegGroup, loGroup)
            End If

            ' Sub-group legs get DateTime.MinValue, so each sub-group has that single date.
            loGroup.Add(piLegGroup, poPrice, poMarket, piLegVolume)
        End Sub


        ''' <summary>
        ''' Looks up by leg-group key, not position; an unknown key returns Nothing.
        ''' </summary>
        Default ReadOnly Property Group(ByVal piGroup As Integer) As T
            Get
                Dim loGroup As T = Nothing
                Me.moList.TryGetValue(piGroup, loGroup)
                Return loGroup
            End Get
        End Property

        ''' <summary>
        ''' Number of distinct leg groups seen.
        ''' </summary>
        ReadOnly Property Count As Integer
            Get
                Return Me.moList.Count
            End Get
        End Property


        ''' <summary>
        ''' Yields sub-calculators in ascending key order.
        ''' </summary>
        Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of T) Implements System.Collections.Generic.IEnumerable(Of T).GetEnumerator
            Return Me.moList.Values.GetEnumerator
        End Function

        Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return Me.moList.Values.GetEnumerator
        End Function
    End Class

    ''' <summary>
    ''' Averages each leg group per unit, then adds the groups as single legs weighted by their
    ''' average leg volume.
    ''' </summary>
    Public Class AdditionOfAverageGroups
        Inherits Group(Of Average)

        ''' <summary>
        ''' Returns Nothing if any group fails or the groups disagree on date.
        ''' </summary>
        Public Overrides Function GetStrategyPrice(ByVal poMarket As Price.IMarketConversion, ByVal piOrderVolume As Integer) As Price
            Dim loAverage As New PriceCalculator.Addition

            ' Reads groups by key 0 through Count - 1, so leg groups are expected to be numbered
            ' from zero with no gaps.
            For liIndex As Integer = 0 To Me.Count - 1
                Dim loSubGroup As Average = Me.Group(liIndex)

                'Calculating the average over all normalizes the cash
                'to a strategy volume of 1 so, to keep it in sync with 
                'the cash for total group volume, divide it by the 
                'sub group net leg volume to get back to the true cash
                If loSubGroup.Success Then
                    ' A group with legs of 3 and 5, each at +2, gives GetCash 16, divided by 4 to
                    ' get 4 per unit.
                    Dim ldecCash As Decimal = loSubGroup.GetCash / Math.Max(1, Math.Abs(loSubGroup.NetLegVolume))
                    'Calculate the average volume for the group
                    Dim liAverageVolume As Integer
                    ' That group's average leg volume is 4 / 2 = 2, so it enters the sum as 4 * 2
                    ' = 8.
                    liAverageVolume = Convert.ToInt32(Math.Abs(loSubGroup.TotalVolume) / loSubGroup.LegCount)

                    ' All groups go into one Addition group (0) with no market, so only the final
                    ' GetStrategyPrice converts.
                    loAverage.Add(0, New Price(ldecCash), Nothing, liAverageVolume, loSubGroup.FirstDate)

                Else
                    ' A failed group makes the sum unsuccessful without adding cash.
                    loAverage.Add(0)
                End If
            Next

            ' The sum succeeds only if every group succeeded and all share one date.
            If loAverage.Success Then Return loAverage.GetStrategyPrice(poMarket, piOrderVolume)
            Return Nothing
        End Function

        ''' <summary>
        ''' Treats the group with key Count - 1 as the one receiving the remaining leg. Group 0 has
        ''' one leg at 5 for +1; the last group has one at 3 for -1; the target cash is 0, order
        ''' volume 1, remaining -1. Expected volume is -1, the Addition needs (0 - 5) / -1 = 5,
        ''' scaled by 2 gives 10, and Average.GetRemainingCash gives (5 * -2 + 3) / -1 = 7, so the
        ''' last group averages 5.
        ''' </summary>
        Public Overrides Function GetRemainingLegPrice(ByVal poStrategyOrderPrice As Price,
                                                       ByVal poStrategyMarket As Price.IMarketConversion,
                                                       ByVal piStrategyOrderVolume As Integer,
                                                       ByVal piRemainingVolume As Integer,
                                                       ByVal poLegMarket As Price.IMarketConversion) As Price

            Dim loExpectedAverage As New PriceCalculator.Addition

            ' Every group except the last is summed as in GetStrategyPrice, without checking
            ' Success.
            For liIndex As Integer = 0 To Me.Count - 2
                Dim loSubGroup As Average = Me.Group(liIndex)
                Dim ldecCash As Decimal = loSubGroup.GetCash / Math.Max(1, Math.Abs(loSubGroup.NetLegVolume))
                'Calculate the average volume for the group
                Dim liAverageVolume As Integer
                liAverageVolume = Convert.ToInt32(Math.Abs(loSubGroup.TotalVolume) / loSubGroup.LegCount)

                loExpectedAverage.Add(0, New Price(ldecCash), Nothing, liAverageVolume, loSubGroup.FirstDate)

            Next

            ' Assumes at least one group exists; with no groups this lookup returns Nothing.
            Dim loSpecificGroup As Average = Me.Group(Me.Count - 1)

            'Since averages are specific to each size (volume), find the expected average
            Dim liExpectedVolume As Integer = Convert.ToInt32((loSpecificGroup.TotalVolume + piRemainingVolume) / (loSpecificGroup.LegCount + 1))

            'Now, get the expected cash for 1 strategy and adjust it to the volume so that the
            'expected average can be found.
            Dim ldecExpectedCash As Decimal
            ' Gives the per-unit cash the last group must add to the other groups' sum, at the
            ' expected average leg volume.
            ldecExpectedCash = loExpectedAverage.GetRemainingCash(poStrategyOrderPrice.ToCash(poStrategyMarket), piStrategyOrderVolume, liExpectedVolume)

            'Adjust cash to reflect the specific group volume by multiplying it by the expected
            ' group volume divided by the strategy volume.
            ldecExpectedCash *= Convert.ToDecimal(Math.Max(1, Math.Abs(loSpecificGroup.NetLegVolume + piRemainingVolume))) / piStrategyOrderVolume
            'The dividing by a strategy volume followed by multiplying by a strategy volume can't
            ' be optimized together because they're not always equal.

            ' Use the original remaining volume for the final price calculation.
            Return Price.FromCash(poLegMarket, loSpecificGroup.GetRemainingCash(ldecExpectedCash, piStrategyOrderVolume, piRemainingVolume))
        End Function
    End Class

End Class

'Replicate Excel's Yield as found in the Microsoft.Office.Interop.Excel.dll

Module Yield

    ''' <summary>
    ''' Returns an annual yield. With more than one coupon left it uses secant steps that reprice
    ''' through BondPrice; with one period left it uses a closed form.
    ''' </summary>
    Public Function YieldBond(ParValue As Double, SettleDate As DateTime, MaturityDate As DateTime, AnnualRate As Double, BPrice As Double, Redemption As Double, PaymentsPerYear As Double, Basis As Short) As Double
        Dim coupdb As Double
        Dim yld As Double
        Dim i As Integer
        Dim x1, x2, y1, y2 As Double
        Dim bprice_temp As Double
        Dim newrate As Double
        Dim couppcd_temp As Double
        Dim coupdays_temp As Double
        Dim coupdaysnc_temp As Double
        Dim acc_semi As Double
        Dim acc_coupnum As Double

        couppcd_temp = CoupDaysBS(SettleDate:=SettleDate, MaturityDate:=MaturityDate, PaymentsPerYear:=PaymentsPerYear, Basis:=Basis)
        coupdays_temp = CoupDays(SettleDate:=SettleDate, MaturityDate:=MaturityDate, PaymentsPerYear:=PaymentsPerYear, Basis:=Basis)
        coupdaysnc_temp = CoupDaysNC(SettleDate:=SettleDate, MaturityDate:=MaturityDate, PaymentsPerYear:=PaymentsPerYear, Basis:=Basis)
        ' Coupon paid per period.
        acc_semi = ParValue * AnnualRate / PaymentsPerYear

        newrate = RatePerPeriod(SRate:=AnnualRate, PeriodsPerYear:=PaymentsPerYear)
        acc_coupnum = CoupNum(SettleDate:=SettleDate, MaturityDate:=MaturityDate, PaymentsPerYear:=PaymentsPerYear, Basis:=Basis)

        ' Fractional periods to maturity: whole remaining coupons less one, plus the fraction of
        ' the current period still to run.
        coupdb = acc_coupnum - 1 + coupdaysnc_temp / coupdays_temp
        If acc_coupnum > 1 Then
            'multiple coupon periods left

            x1 = (acc_semi + (ParValue - BPrice) / coupdb) / ((ParValue + 2 * BPrice) / 3)
            ' Price at the first guess. x1 adds the coupon to the discount spread over the
            ' remaining periods and divides by a weighted mix of par and price. Par 100, price 95,
            ' a 5% semiannual coupon and 4 periods give (2.5 + 1.25) / 96.67, about 0.0388 per
            ' period.
            y1 = BondPrice(ParValue:=ParValue, SettleDate:=SettleDate, MaturityDate:=MaturityDate, AnnualRate:=AnnualRate, YieldToMaturity:=x1 * PaymentsPerYear, Redemption:=Redemption, _
                           PaymentsPerYear:=PaymentsPerYear, Basis:=Basis)


            ' Yields are per period inside this routine and are multiplied by PaymentsPerYear when
            ' returned.
            If y1 = BPrice Then
                'return the yield, if x1
                Return x1 * PaymentsPerYear
            ElseIf y1 > BPrice Then
                ' A higher yield lowers the price, so the second point steps upward when the first
                ' price is too high and downward otherwise.
                x2 = x1 + 0.0001
            Else
                x2 = x1 - 0.0001
            End If

            ' The second point lets the first secant step start.
            y2 = BondPrice(ParValue:=ParValue, SettleDate:=SettleDate, MaturityDate:=MaturityDate, AnnualRate:=AnnualRate, YieldToMaturity:=x2 * PaymentsPerYear, Redemption:=Redemption, _
                           PaymentsPerYear:=PaymentsPerYear, Basis:=Basis)
            i = 0

            Do
                ' Linear interpolation between the two bracketing points, solving for the yield
                ' where price equals BPrice.
                yld = (y1 - BPrice) / (y1 - y2) * (x2 - x1) + x1

                bprice_temp = BondPrice(ParValue:=ParValue, SettleDate:=SettleDate, MaturityDate:=MaturityDate, AnnualRate:=AnnualRate, YieldToMaturity:=yld * PaymentsPerYear, Redemption:=Redemption, _
                                        PaymentsPerYear:=PaymentsPerYear, Basis:=Basis)

                ' Accepts a result within one millionth of the target price on either side.
                If bprice_temp > BPrice And bprice_temp - BPrice < 0.000001 Then
                    Return yld * PaymentsPerYear

                ElseIf bprice_temp < BPrice And BPrice - bprice_temp < 0.000001 Then
                    Return yld * PaymentsPerYear
                Else

                    ' Replaces whichever endpoint's price is farther from the target with the new
                    ' estimate.
                    If Math.Abs(y1 - BPrice) > Math.Abs(y2 - BPrice) Then
                        y1 = bprice_temp
                        x1 = yld
                    Else
                        y2 = bprice_temp
                        x2 = yld
                    End If
                End If

                ' Runs at most 21 passes; if none meets the tolerance, the last estimate is
                ' returned.
                i = i + 1

            Loop While i <= 20

            'pass the value through
            YieldBond = yld * PaymentsPerYear
            If Err.Number <> 0 Then
                YieldBond = -9999
            End If

        Else

            'One Coupon period left
            Dim lastdivlastprice As Double
            Dim interest As Double

            ' Value received at maturity per unit of par: redemption plus the final coupon.
            lastdivlastprice = Redemption / ParValue + (AnnualRate / PaymentsPerYear)
            ' Price paid per unit of par plus accrued interest for the days since the last coupon.
            interest = BPrice / ParValue + ((couppcd_temp / coupdays_temp) * AnnualRate / PaymentsPerYear)

            ' Simple return over the remaining fraction of the period, annualised through
            ' PaymentsPerYear and scaled by the period length over the days to the next coupon.
            YieldBond = (lastdivlastprice - interest) / interest * PaymentsPerYear * coupdays_temp / coupdaysnc_temp
        End If

        Exit Function

    End Function

    ''' <summary>
    ''' Counts days from the coupon on or before settlement to settlement, using the basis's day
    ''' count.
    ''' </summary>
    Public Function CoupDaysBS(SettleDate As DateTime, MaturityDate As DateTime, PaymentsPerYear As Double, Basis As Short) As Integer

        Dim dateCouppcd As DateTime
        Dim daysbetween As Integer


        'Get the last previous coupon date (on or before the settle date) and 
        'then return the days between it and the settle date using the passed basis
        dateCouppcd = CoupPcd(SettleDate, MaturityDate, PaymentsPerYear, Basis)
        ' The previous coupon date comes first, so the count is never negative.
        daysbetween = Yield.DaysBetween(Date1:=dateCouppcd, Date2:=SettleDate, Basis:=Basis)

        Return daysbetween

    End Function


    ''' <summary>
    ''' Steps back one interval at a time from maturity to the first coupon date on or before
    ''' settlement. The loop runs at least once, so it never returns the maturity date itself.
    ''' </summary>
    Public Function CoupPcd(SettleDate As DateTime, MaturityDate As DateTime, PaymentsPerYear As Double, Basis As Short) As DateTime

        Dim coupon_date As DateTime

        coupon_date = MaturityDate
        ' Each step goes back from the previous result, so the end-of-month rule in CoupPrev
        ' carries through the chain.
        Do
            coupon_date = CoupPrev(CurrentCoupon:=coupon_date, MaturityDate:=MaturityDate, PaymentsPerYear:=PaymentsPerYear, _
            Basis:=Basis)


        Loop While coupon_date > SettleDate

        Return coupon_date
    End Function

    ''' <summary>
    ''' Moves one coupon interval back from CurrentCoupon; MaturityDate and Basis are not used.
    ''' </summary>
    Public Function CoupPrev(CurrentCoupon As DateTime, MaturityDate As DateTime, PaymentsPerYear As Double, ByRef Basis As Short) As DateTime

        Dim months_difference As Integer
        Dim test_date As DateTime

        ' 2 payments a year give 6 months, 4 give 3 and 1 gives 12; other values are rounded.
        months_difference = Convert.ToInt32(12 / PaymentsPerYear)
        ' AddMonths clamps the day to the target month's length.
        test_date = CurrentCoupon.AddMonths(-1 * months_difference)
        ' Set to end of month only if currentcoupondate was, 
        ' then return the date converted to end of month
        If EndOfMonth(CurrentCoupon) = True And Not (EndOfMonth(test_date)) = True Then
            ' Keeps month-end coupons on month-end: the 30th of a 30-day month stepped back six
            ' months lands on the 30th of a 31-day month and moves to the 31st.
            Do
                test_date = test_date.AddDays(1)
            Loop Until EndOfMonth(test_date) = True
        End If

        CoupPrev = test_date


    End Function

    ''' <summary>
    ''' True when the next day falls in another month.
    ''' </summary>
    Public Function EndOfMonth(Date1 As DateTime) As Boolean

        EndOfMonth = If(Date1.AddDays(1).Month = Date1.Month, False, True)

        Return EndOfMonth
    End Function
    ''' <summary>
    ''' Basis 0 and 4 use the 30/360 count below; 1 to 3 count actual days; any other basis returns
    ''' 0.
    ''' </summary>
    Public Function DaysBetween(Date1 As DateTime, Date2 As DateTime, ByRef Basis As Short) As Integer

        Dim m1, m2, d1, d2, y1, y2 As Integer


        ' 0 for US(NASD) 30/360; 

        If Basis = 0 Or Basis = 4 Then 'US or EU 30/360
            m1 = Date1.Month
            d1 = Date1.Day
            y1 = Date1.Year

            m2 = Date2.Month
            d2 = Date2.Day
            y2 = Date2.Year

            ' Excel seems to return yr2.serial with the short February, 
            ' Gnumeric with Feburary.29.serial; 
            ' this will be the difference in the DACOUNT between apps

            'US change: If d1 is the last day of February and d2 is the last day of February, 
            ' then set d2 = 30
            If Date2.AddDays(1).Month = 3 And Date2.AddDays(1).Day = 1 And _
                Date1.AddDays(1).Month = 3 And Date1.AddDays(1).Day = 1 Then
                ' When both dates are the last day of February, the end date is treated as the
                ' 30th.
                d2 = 30
            End If
            ' A start date on the last day of February is treated as the 30th, so a year's span of
            ' month-ends still counts as 360.
            If Date1.AddDays(1).Month = 3 And Date1.AddDays(1).Day = 1 Then
                d1 = 30
            End If

            ' If d2 is the 31st and d1 is the 30th or later, set d2 to 30
            If d2 = 31 And d1 >= 30 Then d2 = 30

            ' This runs after the d2 check above, so a start on the 31st still lets a 31st end
            ' become 30. The 31st of one month to the 31st of the month two later gives 2 * 30 + 0
            ' = 60.
            If d1 = 31 Then d1 = 30

            ' Each year counts as 360 days and each month as 30.
            DaysBetween = ((y2 - y1) * 360) + ((m2 - m1) * 30) + (d2 - d1)
            Return DaysBetween

        ElseIf Basis = 1 Or Basis = 2 Or Basis = 3 Then
            ' Actual calendar days; negative if Date2 is earlier.
            DaysBetween = Date2.Subtract(Date1).Days

        End If

        ' Reached only for a basis outside 0 to 4, returning 0.
        Return DaysBetween


    End Function
    ''' <summary>
    ''' Length in days of the coupon period containing settlement.
    ''' </summary>
    Public Function CoupDays(SettleDate As DateTime, MaturityDate As DateTime, PaymentsPerYear As Double, Basis As Short) As Double

        Dim lastcoupondat As DateTime                              'date of the last coupon date before SD
        Dim nextcoupondat As DateTime                              'date of the next coupon date after SD

        ' Fixed-length bases divide the year by the payment count: 360 / 2 gives 180 for
        ' semiannual basis 0. A basis outside 0 to 4 leaves the result at 0.
        Select Case Basis
            Case 0 'US 30/360
                CoupDays = 360 / PaymentsPerYear
            Case 1 'Actual Actual
                lastcoupondat = CoupPcd(SettleDate:=SettleDate, MaturityDate:=MaturityDate, PaymentsPerYear:=PaymentsPerYear, Basis:=Basis)
                nextcoupondat = CoupNcd(SettleDate:=SettleDate, MaturityDate:=MaturityDate, PaymentsPerYear:=PaymentsPerYear, Basis:=Basis)

                ' Actual/actual uses the real days between the surrounding coupon dates.
                CoupDays = nextcoupondat.Subtract(lastcoupondat).Days

            Case 2 'Actual.360
                CoupDays = 360 / PaymentsPerYear
            Case 3 'Actual.365
                CoupDays = 365 / PaymentsPerYear
            Case 4 'EU 30/360 (NOT IPMT/CUMIPMT compatible)
                CoupDays = 360 / PaymentsPerYear
        End Select


        Exit Function


    End Function

    ''' <summary>
    ''' The first coupon date after settlement: the previous coupon moved forward one interval.
    ''' </summary>
    Public Function CoupNcd(SettleDate As DateTime, MaturityDate As DateTime, PaymentsPerYear As Double, Basis As Short) As DateTime
        Dim lastcoupondat As DateTime

        lastcoupondat = CoupPcd(SettleDate:=SettleDate, MaturityDate:=MaturityDate, PaymentsPerYear:=PaymentsPerYear, Basis:=Basis)

        ' Applying CoupNext to CoupPcd's result keeps both dates in the same month-end chain.
        CoupNcd = CoupNext(CurrentCoupon:=lastcoupondat, MaturityDate:=MaturityDate, PaymentsPerYear:=PaymentsPerYear, _
                           Basis:=Basis)

        Return CoupNcd

    End Function


    ''' <summary>
    ''' Forward counterpart of CoupPrev, with the same month rounding and month-end rule.
    ''' </summary>
    Public Function CoupNext(CurrentCoupon As DateTime, MaturityDate As DateTime, PaymentsPerYear As Double, Basis As Short) As DateTime
        Dim months_difference As Integer
        Dim test_date As DateTime

        months_difference = Convert.ToInt32(12 / PaymentsPerYear)
        ' AddMonths can clamp a 31st to a shorter month's last day.
        test_date = CurrentCoupon.AddMonths(months_difference)


        ' Set to end of month only if currentcoupondate was, 
        ' then return the date converted to end of month
        If EndOfMonth(CurrentCoupon) = True And Not (EndOfMonth(test_date)) Then
            ' A coupon on a month-end stays on month-end: a 28-day February end moved six months
            ' lands on the 28th and moves to the 31st.
            Do
                test_date = test_date.AddDays(1)
            Loop Until EndOfMonth(test_date) = True
        End If

        CoupNext = test_date


    End Function


    ''' <summary>
    ''' Days from settlement to the next coupon, computed as the period length less the days already
    ''' elapsed, except under actual/actual.
    ''' </summary>
    Public Function CoupDaysNC(SettleDate As DateTime, MaturityDate As DateTime, PaymentsPerYear As Double, Basis As Short) As Double

        Dim Coupdaysbs_temp As Double
        Dim nextcoupondat As DateTime                              'date of the next coupon date after SD

        ' For bases other than 1 this keeps days-before plus days-after equal to CoupDays.
        Select Case Basis
            Case 0 'US 30/360
                Coupdaysbs_temp = CoupDaysBS(SettleDate:=SettleDate, MaturityDate:=MaturityDate, PaymentsPerYear:=PaymentsPerYear, Basis:=Basis)
                CoupDaysNC = CoupDays(SettleDate:=SettleDate, MaturityDate:=MaturityDate, PaymentsPerYear:=PaymentsPerYear, Basis:=Basis) - _
                    Coupdaysbs_temp

            Case 1 'Actual Actual
                nextcoupondat = CoupNcd(SettleDate:=SettleDate, MaturityDate:=MaturityDate, PaymentsPerYear:=PaymentsPerYear, Basis:=Basis)
                ' Actual/actual counts directly from settlement to the next coupon.
                CoupDaysNC = DaysBetween(Date1:=SettleDate, Date2:=nextcoupondat, Basis:=Basis)

            Case 2, 3, 4
                Coupdaysbs_temp = CoupDaysBS(SettleDate:=SettleDate, MaturityDate:=MaturityDate, PaymentsPerYear:=PaymentsPerYear, Basis:=Basis)
                CoupDaysNC = CoupDays(SettleDate:=SettleDate, MaturityDate:=MaturityDate, PaymentsPerYear:=PaymentsPerYear, Basis:=Basis) - _
                    Coupdaysbs_temp

            Case Else
                MsgBox("Invalid Basis - must be 0-4", MsgBoxStyle.ApplicationModal)
        End Select

        Return CoupDaysNC

    End Function

    ''' <summary>
    ''' Counts the coupons still to be paid after settlement, including the one at maturity.
    ''' </summary>
    Public Function CoupNum(SettleDate As DateTime, MaturityDate As DateTime, PaymentsPerYear As Double, Basis As Short) As Integer
        Dim i As Integer
        Dim coupondate As DateTime

        coupondate = MaturityDate
        i = 0

        ' Semiannual coupons on month-ends, with settlement two weeks into a period and maturity
        ' two years after that period's start: stepping back from maturity passes four dates
        ' before reaching one on or before settlement, so the result is 4.
        Do
            coupondate = CoupPrev(CurrentCoupon:=coupondate, MaturityDate:=MaturityDate, PaymentsPerYear:=PaymentsPerYear, _
             Basis:=Basis)
            i = i + 1
        Loop While coupondate > SettleDate

        CoupNum = i

        Return CoupNum

    End Function


    ''' <summary>
    ''' Divides an annual rate by the payment count.
    ''' </summary>
    Public Function RatePerPeriod(ByRef SRate As Double, ByRef PeriodsPerYear As Double) As Double

        RatePerPeriod = SRate / PeriodsPerYear

        If Err.Number <> 0 Then
            RatePerPeriod = -9999
        End If

        Return RatePerPeriod


    End Function


    ''' <summary>
    ''' Discounts the redemption and each remaining coupon at the per-period yield, using fractional
    ''' periods, then subtracts accrued interest.
    ''' </summary>
    Public Function BondPrice(ParValue As Double, SettleDate As DateTime, MaturityDate As DateTime, AnnualRate As Double, _
            YieldToMaturity As Double, Redemption As Double, PaymentsPerYear As Double, Basis As Short) As Double

        Dim sumI As Integer
        Dim coupnum_temp As Integer
        Dim coupdaysbs_temp As Double
        Dim coupdays_temp As Double
        Dim coupdaysnc_temp As Double
        Dim acc_semi As Double
        Dim bondprice_temp As Double
        Dim acc_temp As Double
        Dim newrate As Double
        Dim coupdb As Double

        coupdaysbs_temp = CoupDaysBS(SettleDate:=SettleDate, MaturityDate:=MaturityDate, PaymentsPerYear:=PaymentsPerYear, Basis:=Basis)
        coupdays_temp = CoupDays(SettleDate:=SettleDate, MaturityDate:=MaturityDate, PaymentsPerYear:=PaymentsPerYear, Basis:=Basis)
        coupdaysnc_temp = CoupDaysNC(SettleDate:=SettleDate, MaturityDate:=MaturityDate, PaymentsPerYear:=PaymentsPerYear, Basis:=Basis)
        acc_semi = ParValue * AnnualRate / PaymentsPerYear
        newrate = RatePerPeriod(SRate:=YieldToMaturity, PeriodsPerYear:=PaymentsPerYear)
        coupnum_temp = CoupNum(SettleDate:=SettleDate, MaturityDate:=MaturityDate, PaymentsPerYear:=PaymentsPerYear, Basis:=Basis)

        ' Periods until redemption, fractional for the part of the current period left.
        coupdb = coupnum_temp - 1 + coupdaysnc_temp / coupdays_temp

        ' The redemption is discounted over the full fractional period count.
        If coupnum_temp > 1 Then 'multiple coupon periods left 
            bondprice_temp = Redemption / pow(1 + newrate, coupdb)

            acc_temp = 0
            ' Coupon k is discounted over k - 1 whole periods plus the fraction left in the
            ' current one.
            For sumI = 1 To coupnum_temp Step 1
                coupdb = sumI - 1 + coupdaysnc_temp / coupdays_temp
                acc_temp = acc_temp + acc_semi / pow(1 + newrate, coupdb)
            Next sumI

            ' Accrued interest is the coupon times the elapsed share of the period.
            acc_semi = acc_semi * coupdaysbs_temp / coupdays_temp

            BondPrice = bondprice_temp + acc_temp - acc_semi
        Else
            ' One more coupon period left
            bondprice_temp = (Redemption + acc_semi) / (1 + coupdaysnc_temp / coupdays_temp * newrate)
            ' One-period case: the redemption and the last coupon are discounted by simple
            ' interest over the remaining fraction, then accrued interest is taken off.
            acc_semi = acc_semi * coupdaysbs_temp / coupdays_temp

            BondPrice = bondprice_temp - acc_semi

        End If


    End Function

    ''' <summary>
    ''' Raises TheFirst to the power TheSecond with VB's ^ operator.
    ''' </summary>
    Public Function pow(TheFirst As Double, TheSecond As Double) As Double

        pow = TheFirst ^ TheSecond

        If Err.Number <> 0 Then
            pow = -9999
        End If

        Return pow

    End Function

End Module

End Namespace
