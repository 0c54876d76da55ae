Imports T4

''' <summary>045's Price: arithmetic, rounding to the market's tick, display text.</summary>
Public Class PriceTests

    ' A decimal market with a 0.25 tick and 2 display decimals.
    Private Shared ReadOnly Market As New Price.Market("M1", "", New Price(0.25D), 2, 12.5R, "", Nothing)

    <Fact>
    Public Sub Arithmetic_RoundingAndDisplay()
        Dim a As New Price(4512.25D)
        Dim b As New Price(0.75D)
        Assert.Equal(New Price(4513D), a + b)
        Assert.Equal(New Price(4511.5D), a - b)
        Assert.Equal(New Price(-4512.25D), -a)

        Dim off As New Price(100.1D)
        Assert.Equal(New Price(100D), off.RoundDown(Market))
        Assert.Equal(New Price(100.25D), off.RoundUp(Market))
        Assert.Equal(New Price(100D), off.RoundToNearest(Market))
        ' A bid rounds down and an offer rounds up.
        Assert.Equal(New Price(100D), off.Round(Market, BidOffer.Bid))
        Assert.Equal(New Price(100.25D), off.Round(Market, BidOffer.Offer))

        ' Ticks count the display decimals (0.01 here); increments count the 0.25 steps.
        Assert.Equal(451225, a.ToTicks(Market))
        Assert.Equal(a, Price.FromTicks(Market, 451225))
        Assert.Equal(18049D, a.ToIncrements(Market))

        Dim lsText As String = Price.ToDisplay(Market, a)
        Assert.Equal(4512.25D, Decimal.Parse(lsText, Globalization.CultureInfo.CurrentCulture))
        Assert.Equal(a, Price.FromDisplay(Market, lsText).Value)
    End Sub

    <Fact>
    Public Sub PowerOfTwoDenominators_GiveTheirFractionDigits()
        ' 1/16 = 0.0625 has 4 digits, like 1/8 = 0.125 has 3 and 1/32 = 0.03125 has 5.
        Assert.Equal(New Integer() {3, 4, 5}, {8, 16, 32}.Select(Function(d) Price.DenominatorToDecimals(d)).ToArray())
    End Sub
End Class
