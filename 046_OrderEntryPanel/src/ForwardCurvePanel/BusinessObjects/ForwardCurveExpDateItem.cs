/*
 * Models one point on a forward curve. A point is either a real futures contract, whose expiry and
 * price come from its Symbol, or a custom point with its own date and price. Both kinds derive
 * days to expiry, the year fraction t, basis against a spot symbol, fair price and premium, and
 * the same ratios for three historical value pairs. SetSymbol and SetSpotSymbol both unsubscribe,
 * swap the symbol, then resubscribe to NewLast. During resubscription SpotSymbol becomes the
 * custom spot if one is set, otherwise the spot found through the contract symbol.
 */
using System;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace ForwardCurvePanel.BusinessObjects
{
    internal sealed class ForwardCurveExpDateItem : IDisposable
    {
        public ForwardCurveExpDateItemType ItemType { get; private set; }

        public Symbol Symbol { get; private set; }

        /// <summary>
        /// Read only for Custom items; Real items take date and price from Symbol.
        /// </summary>
        private DateTime customExpDate;
        private double customPrice;

        public string Name
        {
            get
            {
                // A custom item with no symbol also gets an empty name.
                if (Symbol == null)
                    return string.Empty;

                if (ItemType == ForwardCurveExpDateItemType.Real)
                {
                    return Symbol.ToString();
                }
                else
                {
                    return $"{Symbol.Root} {ExpDate.ToShortDateString()}";
                }
            }
        }

        public Symbol SpotSymbol { get; private set; }

        /// <summary>
        /// Set by SetSpotSymbol and preferred over the contract's own spot whenever Subscribe picks
        /// SpotSymbol.
        /// </summary>
        private Symbol customSpotSymbol;

        public DateTime ExpDate
        {
            get
            {
                // Real items need a non-null Symbol here; the expiry is cut to midnight UTC of its
                // calendar day.
                if (ItemType == ForwardCurveExpDateItemType.Real)
                    return ProcessDateTime(Symbol.ExpirationDate);
                else
                    return customExpDate;
            }
        }

        public double Price
        {
            get
            {
                if (ItemType == ForwardCurveExpDateItemType.Real)
                    return Symbol.Last;
                else
                    return customPrice;
            }
        }

        public int DaysToExpire
        {
            get
            {
                // MinValue marks a missing date; the -1 result makes t NaN.
                if (ExpDate == DateTime.MinValue)
                    return -1;

                // Counts the expiry day itself. For example, with expiry at midnight and now at
                // noon 4.5 days earlier, 4.5 + 1 = 5.5, which Math.Round rounds to even, giving 6.
                return (int)Math.Round((ExpDate - Core.Instance.TimeUtils.DateTimeUtcNow).TotalDays + 1);
            }
        }

        /// <summary>
        /// The value pairs start as NaN, and each historical percentage is computed only once both
        /// values of its pair are set.
        /// </summary>
        public double HistoryValue1 { get; set; } = double.NaN;
        public double HistoryValue2 { get; set; } = double.NaN;
        public double HistoryValue3 { get; set; } = double.NaN;

        public double HistoryLastValue1 { get; set; } = double.NaN;
        public double HistoryLastValue2 { get; set; } = double.NaN;
        public double HistoryLastValue3 { get; set; } = double.NaN;

        /// <summary>
        /// Year fraction on a 365-day year, so 73 days gives 0.2. At zero days t is 0, and the
        /// per-annum figures that divide by it yield infinity or NaN.
        /// </summary>
        public double t
        {
            get
            {
                if (DaysToExpire < 0)
                    return double.NaN;

                return DaysToExpire / 365.0;
            }
        }

        public double FairPrice
        {
            get
            {
                // The extension returns NaN when Symbol is null, as on a custom item without a
                // symbol.
                return this.Symbol.GetFairPrice(SpotSymbol, DaysToExpire);
            }
        }

        public double Theta
        {
            get
            {
                // Basis spread over the remaining days, so a basis of 10 with 5 days gives 2.
                return Basis / DaysToExpire;
            }
        }

        public double Basis
        {
            get
            {
                if (SpotSymbol == null)
                    return double.NaN;
                // With a price of 105 and a spot last of 100 the basis is 5.
                return (Price - SpotSymbol.Last);
            }
        }

        public double BasisPercent
        {
            get
            {
                if (SpotSymbol == null)
                    return double.NaN;
                // Using the same numbers, 105 / 100 - 1 gives 5 percent.
                return 100.0 * ((Price / SpotSymbol.Last) - 1.0);
            }
        }

        public double BasisPercentFair
        {
            get
            {
                if (SpotSymbol == null)
                    return double.NaN;
                return 100.0 * ((FairPrice / SpotSymbol.Last) - 1.0);
            }
        }

        public double BasisPercentPA
        {
            get
            {
                // For example, 5 percent with t = 0.25 annualizes to 20.
                return BasisPercent / t;
            }
        }

        public double BasisPercentPAFair
        {
            get
            {
                return BasisPercentFair / t;
            }
        }

        public double Premium
        {
            get
            {
                // Positive when the market price is above the fair price.
                return Price - FairPrice;
            }
        }

        public double PremiumPercent
        {
            get
            {
                return 100.0 * ((Price / FairPrice) - 1.0);
            }
        }

        public double PremiumPercentPA
        {
            get
            {
                return PremiumPercent / t;
            }
        }

        public double GetPriceByPremiumPercentPA(double value)
        {
            if (SpotSymbol != null)
                return (double)(((decimal)(t * value) / 100m + 1m) * (decimal)SpotSymbol.Last);

            return 0;
        }

        public ForwardCurveExpDateItem(ForwardCurveExpDateItemType itemType, Symbol symbol)
        {
            this.ItemType = itemType;
            // Setting the symbol through SetSymbol also performs the first subscription.
            SetSymbol(symbol);
        }

        public ForwardCurveExpDateItem(ForwardCurveExpDateItemType itemType, Symbol symbol, DateTime expDate, double price) : this(itemType, symbol)
        {
            // The chained constructor has already subscribed; only the custom values are filled in
            // here.
            this.customExpDate = ProcessDateTime(expDate);
            this.customPrice = price;
        }

        private void SpotSymbol_NewLast(Symbol symbol, Last last)
        {

        }

        private void Symbol_NewLast(Symbol symbol, Last last)
        {
            
        }

        public void Dispose()
        {
            Unsubscribe();
        }

        private void Subscribe()
        {
            if (Symbol == null)
                return;

            Symbol.NewLast += Symbol_NewLast;

            // A custom spot set through SetSpotSymbol wins; otherwise the spot is looked up
            // through the contract's AdditionalInfo.
            var customSymb = customSpotSymbol ?? Symbol.GetSpot();

            if (customSymb != null)
            {
                this.SpotSymbol = customSymb;
                this.SpotSymbol.NewLast += SpotSymbol_NewLast;
            }
        }

        private void Unsubscribe()
        {
            if (Symbol != null)
                Symbol.NewLast -= Symbol_NewLast;

            if (this.SpotSymbol != null)
            {
                this.SpotSymbol.NewLast -= SpotSymbol_NewLast;
                // Clearing SpotSymbol makes the next Subscribe choose the spot afresh.
                this.SpotSymbol = null;
            }
        }

        private static DateTime ProcessDateTime(DateTime customExpDate)
        {
            // Keeps only the calendar day and labels it UTC without converting from the source
            // kind.
            return new DateTime(customExpDate.Year, customExpDate.Month, customExpDate.Day, 0, 0, 0, DateTimeKind.Utc);
        }

        public void SetSymbol(Symbol symbol)
        {
            // Unsubscribing first removes the handler from the old symbol before the reference is
            // replaced.
            Unsubscribe();
            this.Symbol = symbol;
            Subscribe();
        }

        public void SetSpotSymbol(Symbol spotSymbol)
        {
            Unsubscribe();
            this.customSpotSymbol = spotSymbol;
            Subscribe();
        }

        public void SetCustomPrice(double customPrice)
        {
            // Real items take their price from the symbol, so setting a custom value on them
            // throws.
            if (this.ItemType != ForwardCurveExpDateItemType.Custom)
                throw new InvalidOperationException("Not available for real exp date");

            this.customPrice = customPrice;
        }

        public void SetCustomExpDAte(DateTime customExpDate)
        {
            if (this.ItemType != ForwardCurveExpDateItemType.Custom)
                throw new InvalidOperationException("Not available for real exp date");

            this.customExpDate = ProcessDateTime(customExpDate);
        }

        public double HistoryBasisPercent1
        {
            get
            {
                // A spot symbol is required even though the formula uses only the stored pair; for
                // example, 102 over 100 gives 2 percent.
                if (SpotSymbol != null && !double.IsNaN(HistoryValue1) && !double.IsNaN(HistoryLastValue1))
                    return 100.0 * ((HistoryValue1 / HistoryLastValue1) - 1.0);
                return double.NaN;
            }
        }

        public double HistoryBasisPercent2
        {
            get
            {
                if (SpotSymbol != null && !double.IsNaN(HistoryValue2) && !double.IsNaN(HistoryLastValue2))
                    return 100.0 * ((HistoryValue2 / HistoryLastValue2) - 1.0);
                return double.NaN;
            }
        }

        public double HistoryBasisPercent3
        {
            get
            {
                if (SpotSymbol != null && !double.IsNaN(HistoryValue3) && !double.IsNaN(HistoryLastValue3))
                    return 100.0 * ((HistoryValue3 / HistoryLastValue3) - 1.0);
                return double.NaN;
            }
        }

        public double HistoryBasisPercentPA1
        {
            get
            {
                // Annualized like BasisPercentPA, so it is NaN or infinite when t is NaN or 0.
                return HistoryBasisPercent1 / t;
            }
        }

        public double HistoryBasisPercentPA2
        {
            get
            {
                return HistoryBasisPercent2 / t;
            }
        }

        public double HistoryBasisPercentPA3
        {
            get
            {
                return HistoryBasisPercent3 / t;
            }
        }
    }
}
