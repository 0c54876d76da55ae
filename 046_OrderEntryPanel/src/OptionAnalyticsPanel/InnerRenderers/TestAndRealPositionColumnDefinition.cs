/*
 * Defines the column layout and the option greek values shared by every row of a position table.
 * Each row subclass returns one static list of 35 column definitions, and the order of that list
 * is the index scheme used by TestAndRealPositionColumnIndex. Tick is called for each row with a
 * pricing model, a price type and an interest rate. It reads the symbol, quantity and price that
 * the subclass supplies through the three abstract getters, computes implied volatility and
 * quantity-scaled greeks, and then calls OnUpdate. A row whose symbol is missing or not accepted
 * by the model gets NaN greeks.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Properties;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace OptionAnalyticsPanel.InnerRenderers
{
    /// <summary>
    /// Base row type: subclasses only provide the symbol, quantity and price, while the column set
    /// and the greek calculation live here.
    /// </summary>
    internal abstract class TestAndRealPositionColumnDefinition : TableItem
    {
        /// <summary>
        /// Built once and returned by ColumnsDefinition of every instance, so an edit here changes
        /// all rows. Position in this list is the column index: Account is 0, Strike price 5, Delta
        /// 25 and Group 34, matching TestAndRealPositionColumnIndex. Inserting or removing an entry
        /// therefore shifts every later index, and those constants must move with it. Date columns
        /// compare with DateTimeWithMinute, Days to expire with Int, and numeric columns with
        /// Double2Decimals.
        /// </summary>
        private static readonly List<TableColumnDefinition> _columns =
            new()
            {
                new TableColumnDefinition(loc.key("Account"), TableComparingType.StringWithCultureIgnore, 70, true)
                {
                    // Entries marked Visible = false are set not visible, and the rest are
                    // visible; Group is additionally marked Hidden.
                    Visible = false,
                    HeaderToolTip = loc.key("Account name")
                },

                new TableColumnDefinition(loc.key("Symbol"), TableComparingType.StringWithCultureIgnore, 70, true)
                {
                    HeaderToolTip = loc.key("Symbol name")
                },

                new TableColumnDefinition(loc.key("Description"), TableComparingType.StringWithCultureIgnore, 70, true)
                {
                    Visible = false,
                    HeaderToolTip = loc.key("The description of the symbol")
                },

                new TableColumnDefinition(loc.key("Symbol type"), TableComparingType.StringWithCultureIgnore, 70, true)
                {
                    HeaderToolTip = loc.key("Symbol’s asset class")
                },

                new TableColumnDefinition(loc.key("Expiration date"), TableComparingType.DateTimeWithMinute, 70, true)
                {
                    HeaderToolTip = loc.key("Expiration date of derivative symbol")
                },

                new TableColumnDefinition(loc.key("Strike price"), TableComparingType.Double2Decimals, 70, true)  //5
                {
                    HeaderToolTip = loc.key("Option’s strike price")
                },

                new TableColumnDefinition(loc.key("Side"), TableComparingType.StringWithCultureIgnore, 70, true) //6
                {
                    HeaderToolTip = loc.key("The direction of the position")
                },

                new TableColumnDefinition(loc.key("Quantity"), TableComparingType.Double2Decimals, 70, true) //7
                {
                    HeaderToolTip = loc.key("Postion’s quantity")
                },

                new TableColumnDefinition(loc.key("Open price"), TableComparingType.Double2Decimals, 70, true) //8
                {
                    HeaderToolTip = loc.key("The open/average open price of the position")
                },

                new TableColumnDefinition(loc.key("Current price"), TableComparingType.Double2Decimals, 70, true) //9
                {
                    HeaderToolTip = loc.key("Current price of the symbol.")
                },

                new TableColumnDefinition(loc.key("Gross P/L"), TableComparingType.Double2Decimals, 70, true) //10
                {
                    HeaderToolTip = loc.key("Current profit/loss value, before fee/commission applying")
                },

                new TableColumnDefinition(loc.key("Fee"), TableComparingType.Double2Decimals, 70, true) //11
                {
                    HeaderToolTip = loc.key("Fee value")
                },

                new TableColumnDefinition(loc.key("Net P/L"), TableComparingType.Double2Decimals, 70, true) //12
                {
                    HeaderToolTip = loc.key("Current profit/loss value that includes fee/commission")
                },

                new TableColumnDefinition(loc.key("Gross P/L,ticks"), TableComparingType.Double2Decimals, 70, true)
                {
                    Visible = false,
                    HeaderToolTip = loc.key("Current profit/loss value, presented in number of price ticks")
                },

                new TableColumnDefinition(loc.key("Stop loss"), TableComparingType.Double2Decimals, 70, true)
                {
                    Visible = false,
                    HeaderToolTip = loc.key("Stop loss value")
                },


                new TableColumnDefinition(loc.key("Take profit"), TableComparingType.Double2Decimals, 70, true)
                {
                    Visible = false,
                    HeaderToolTip = loc.key("Take profit value")
                },


                new TableColumnDefinition(loc.key("Swaps"), TableComparingType.StringWithCultureIgnore, 70, true)
                {
                    Visible = false,
                    HeaderToolTip = loc.key("Swaps value")
                },


                new TableColumnDefinition(loc.key("Position value(Open price)"), TableComparingType.Double2Decimals, 70, true)
                {
                    Visible = false,
                    HeaderToolTip = loc.key("Intrinsic value of the position, that based on open price")
                },


                new TableColumnDefinition(loc.key("Position value(Current price)"), TableComparingType.Double2Decimals, 70, true)
                {
                    Visible = false,
                    HeaderToolTip = loc.key("Intrinsic value of the position, that based on current price")
                },


                new TableColumnDefinition(loc.key("Date/Time"), TableComparingType.DateTimeWithMinute, 70, true)
                {
                    Visible = false,
                    HeaderToolTip = loc.key("The date/time when position was opened")
                },


                new TableColumnDefinition(loc.key("Position ID"), TableComparingType.StringWithCultureIgnore, 70, true)
                {
                    Visible = false,
                    HeaderToolTip = loc.key("The ID of the position")
                },

                new TableColumnDefinition(loc.key("Order type"), TableComparingType.StringWithCultureIgnore, 70, true) //21
                {
                    HeaderToolTip = loc.key("")
                },

                new TableColumnDefinition(loc.key("Trigger price(offset)"), TableComparingType.Double2Decimals, 70, true) //22
                {
                    HeaderToolTip = loc.key("")
                },

                new TableColumnDefinition(loc.key("TIF"), TableComparingType.StringWithCultureIgnore, 70, true)
                {
                    HeaderToolTip = loc.key("")
                },

                new TableColumnDefinition(loc.key("IV"), TableComparingType.Double2Decimals, 70, true) //IV
                {
                    HeaderToolTip = loc.key("")
                },

                new TableColumnDefinition(loc.key("Delta"), TableComparingType.Double2Decimals, 70, true)
                {
                    HeaderToolTip = loc.key("")
                },

                new TableColumnDefinition(loc.key("Gamma"), TableComparingType.Double2Decimals, 70, true)
                {
                    HeaderToolTip = loc.key("")
                },

                new TableColumnDefinition(loc.key("Theta"), TableComparingType.Double2Decimals, 70, true)
                {
                    HeaderToolTip = loc.key("")
                },

                new TableColumnDefinition(loc.key("Vega"), TableComparingType.Double2Decimals, 70, true)
                {
                    HeaderToolTip = loc.key("")
                },

                new TableColumnDefinition(loc.key("Rho"), TableComparingType.Double2Decimals, 70, true)
                {
                    HeaderToolTip = loc.key("")
                },

                new TableColumnDefinition(loc.key("Days to expire"), TableComparingType.Int, 70, true)
                {
                    Visible = false,
                    HeaderToolTip = loc.key("")
                },

                new TableColumnDefinition(loc.key("Analyse"), TableComparingType.StringWithCultureIgnore, 70, true)
                {
                    HeaderToolTip = loc.key("")
                },

                new TableColumnDefinition(loc.key("Place"), TableComparingType.StringWithCultureIgnore, 70, true)
                {
                    HeaderToolTip = loc.key("")
                },


                new TableColumnDefinition(loc.key("Remove"), TableComparingType.StringWithCultureIgnore, 70, true)
                {
                    HeaderToolTip = loc.key("")
                },

                new TableColumnDefinition(loc.key("Group"), TableComparingType.StringWithCultureIgnore, 70, true)
                {
                    Visible = false,
                    HeaderToolTip = loc.key(""),
                    Hidden = true
                },

            };
        /// <summary>
        /// Hands out the static field itself rather than a new list, so every caller shares the
        /// same instance.
        /// </summary>
        public override List<TableColumnDefinition> ColumnsDefinition => _columns;
        /// <summary>
        /// Static, so one value is shared by every row of every table.
        /// </summary>
        public static bool AbbreviateVolumes { get; set; }

        #region Greeks

        /// <summary>
        /// IV and the five greeks below are written only by Tick; they hold the default 0 until the
        /// first Tick and NaN after a Tick that could not price the symbol.
        /// </summary>
        public double IV { get; private set; } 
        public double Delta { get; private set; } 
        public double Gamma { get; private set; } 
        public double Theta { get; private set; } 
        public double Vega { get; private set; } 
        public double Rho { get; private set; }


        /// <summary>
        /// Recomputes IV and the greeks for this row from the subclass getters and then calls
        /// OnUpdate, whichever branch was taken.
        /// </summary>
        internal void Tick(TradingPlatform.BusinessLayer.Options.PriceModel pricingModel, TradingPlatform.BusinessLayer.Options.OptionPriceType optionPriceType, double int_Rate)
        {
            // Dividend value passed to each of the five greek calls; it stays zero here.
            double divident = 0;

            // The symbol and quantity are read once per call and reused for every calculation
            // below.
            var symbol = GetSymbolForGreeksCalculation;
            var quantity = GetQuontityForGreeksCalculation;

            // Greeks are computed only when a symbol exists and the pricing model accepts it for
            // the chosen price type; otherwise all six values become NaN.
            if (symbol != null && pricingModel.IsCalculationAllowed(symbol, optionPriceType))
            {
                var price = GetPriceForGreeksCalculation;

                // IV is solved from the row's price together with the expiration, strike and
                // option type; when the symbol has no underlier, 0 is used as the underlier's last
                // price. The resulting IV then feeds every greek below.
                IV = pricingModel.IV(symbol.ExpirationDate, symbol.StrikePrice, symbol.OptionType, price, symbol.Underlier?.Last ?? 0, optionPriceType, int_Rate, 0);

                // Each greek is the model's per-unit value scaled by quantity; for example,
                // quantity 3 and a per-unit delta of 0.5 give a Delta of 1.5.
                Delta = quantity * pricingModel.Delta(symbol, IV, int_Rate, divident);
                Gamma = quantity * pricingModel.Gamma(symbol, IV, int_Rate, divident);
                Theta = quantity * pricingModel.Theta(symbol, IV, int_Rate, divident);
                Vega = quantity * pricingModel.Vega(symbol, IV, int_Rate, divident);
                Rho = quantity * pricingModel.Rho(symbol, IV, int_Rate, divident);
            }
            else
            {
                // The chained assignment sets all six values to NaN, so values from an earlier
                // Tick are not kept.
                IV = Delta = Gamma = Theta = Vega = Rho = double.NaN;
            }

            // A non-option symbol, or an option without an underlier, gets a Delta equal to its
            // quantity, one unit of delta per unit held; quantity 100 gives Delta 100. This
            // overrides a NaN set above, while the other greeks keep whatever the branch above
            // assigned.
            if (symbol != null)
            {
                if (symbol.SymbolType != SymbolType.Options || symbol.Underlier == null)
                    Delta = quantity;
            }

            // Reached after every Tick, including the NaN path.
            OnUpdate();
        }
        #endregion

        #region Abstract
        /// <summary>
        /// Supplied by each row subclass; null makes Tick set NaN greeks and skip the Delta
        /// override.
        /// </summary>
        protected abstract Symbol GetSymbolForGreeksCalculation { get; }
        /// <summary>
        /// Multiplier for every greek and, for a non-option symbol, the Delta itself.
        /// </summary>
        protected abstract double GetQuontityForGreeksCalculation { get; }
        /// <summary>
        /// Read only when the model allows the calculation; it is the price from which IV is
        /// solved.
        /// </summary>
        protected abstract double GetPriceForGreeksCalculation { get; }
        #endregion

    }
}
