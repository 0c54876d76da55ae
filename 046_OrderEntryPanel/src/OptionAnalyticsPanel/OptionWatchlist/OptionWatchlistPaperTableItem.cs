/*
 * Supplies one row of the option watchlist for a paper (simulated) position, turning the request's
 * symbol, its Greeks, extra per-row info and an optional spot symbol into cell values. The
 * constructor resolves a spot symbol once, GetCellValue maps each column index of the shared
 * column list to a raw value and display text, and Subscribe/Unsubscribe attach and detach that
 * spot symbol's events. Any last, quote or day-bar event on the spot calls base.OnUpdate so the
 * row is refreshed. For most columns a missing number yields blank text while the raw value is
 * still returned.
 */
using OptionAnalyticsPanel.Business;
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Utils;
using TradingPlatform.PresentationLayer.Plugins.WatchlistPanel;
using OptionAnalyticsPanel.InnerRenderers;

namespace OptionAnalyticsPanel.OptionWatchlist
{
    internal partial class OptionWatchlistPaperTableItem : PaperPositionTableItem
    {
        /// <summary>
        /// Extra per-row data (open quantity and price, buy/sell totals and averages, comment) read
        /// by columns 36 to 39; it stays null when the constructor returns early.
        /// </summary>
        public OptionWatchlistAdditionalInfo AdditionalInfo { get; set; }
        /// <summary>
        /// Spot or underlier used for columns 41 to 44 and for the extra event subscription; it is
        /// only assigned in the constructor, so it never changes for the life of the row.
        /// </summary>
        private Symbol customSpotSymbol;
        /// <summary>
        /// Set only after handlers are attached, so Unsubscribe detaches nothing if Subscribe never
        /// ran or found no spot symbol.
        /// </summary>
        private bool isSpotSubscribed;
        /// <summary>
        /// An empty comment is read back as null, so callers only need a null check; writing while
        /// AdditionalInfo is null is silently dropped.
        /// </summary>
        public string Comment { get { return (AdditionalInfo?.Comment is string comment && !string.IsNullOrEmpty(comment)) ? comment : null; } set { if (AdditionalInfo != null) AdditionalInfo.Comment = value; } }
        /// <summary>
        /// Source of the button labels for columns 45, 46 and 47, read by index 0, 1 and 2.
        /// </summary>
        private readonly WatchlistPanelButtonAction[] WatchlistButtonActions;

        public OptionWatchlistPaperTableItem(PaperModifyRequest request, OptionWatchlistAdditionalInfo additionalInfo, WatchlistPanelButtonAction[] watchlistButtonActions) : base(request)
        {
            // When the base constructor leaves no current symbol, the row keeps null DataObject,
            // AdditionalInfo, button actions and spot symbol.
            if (CurrentSymbol == null)
                return;

            DataObject = request;
            AdditionalInfo = additionalInfo;
            WatchlistButtonActions = watchlistButtonActions;

            // For futures the spot comes from OptionAnalyticsUtils.GetSpot; it may stay null.
            if (CurrentSymbol.SymbolType == SymbolType.Futures)
                customSpotSymbol = OptionAnalyticsUtils.GetSpot(CurrentSymbol);

            // Options fall back to their underlier, taken only when it is a Symbol; any other
            // underlier type leaves the spot null and columns 42 to 44 blank.
            if (customSpotSymbol == null && CurrentSymbol.SymbolType == SymbolType.Options)
                if (CurrentSymbol.Underlier is Symbol synthUnderlier)
                    customSpotSymbol = synthUnderlier;
        }

        /// <summary>
        /// The switch in GetCellValue is keyed by position in this shared cached list, so adding or
        /// reordering columns there means renumbering the cases here.
        /// </summary>
        public override List<TableColumnDefinition> ColumnsDefinition => OptionWatchlistColumnDefinition.ColumnsDefinitionCache;

        /// <summary>
        /// Returns the raw value for sorting or logic and the display text; when
        /// RequireFormattedValue is true, any case that leaves the text null gets it filled from
        /// the value at the end.
        /// </summary>
        public override (object value, string formatted) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            string formattedValue = null;
            object value = null;
            // Without a request the cell is (null, null) for every column.
            if (this.Request == null)
                return (value, formattedValue);
            switch (columnIndex)
            {
                case 1:
                    if (this.Request.Symbol != null)
                    {
                        value = this.Request.Symbol.Name;
                    }
                    break;
                case 2:
                    if (this.Request.Symbol != null)
                    {
                        value = this.Request.Symbol.Description;
                    }
                    break;
                case 3:
                    if (this.Request.Symbol != null)
                    {
                        value = this.Request.Symbol.SymbolType;
                    }
                    break;
                case 4:
                    // A default expiration date means the symbol has none; the NaN value is later
                    // turned into blank text by the final fallback.
                    if (this.Request.Symbol != null && this.Request.Symbol.ExpirationDate != default)
                    {
                        value = Core.Instance.TimeUtils.GetFormatedDate(this.Request.Symbol.ExpirationDate);
                    }
                    else
                    {
                        value = double.NaN;
                    }
                    break;
                case 5:
                    // Unlike column 4 this case sets both a 0 value and empty text, so the final
                    // fallback leaves it blank rather than showing "0".
                    if (this.Request.Symbol != null && this.Request.Symbol.ExpirationDate != default)
                    {
                        value = TradingPlatform.BusinessLayer.Options.OptionMath.CalculateDaysToExpire(this.Request.Symbol.ExpirationDate);
                    }
                    else
                    {
                        value = 0;
                        formattedValue = string.Empty;
                    }
                    break;
                case 6:
                    // No null check on the symbol here, unlike columns 1 to 5.
                    value = this.Request.Symbol.StrikePrice;
                    break;
                case 7:
                    value = this.Request.Side;
                    break;
                case 8:
                    value = this.Request.Quantity;
                    break;
                case 9:
                    value = this.IV;
                    // IV is a fraction shown as a percent with two decimals, e.g. 0.2534 becomes
                    // "25.34%"; NaN leaves the text to the final fallback, which blanks it.
                    if (!double.IsNaN(IV))
                        formattedValue = (100 * IV).Format(2, false) + "%";
                    break;
                case 10:
                    // Columns 10 to 14 share one rule: the Greek from the base item is the value
                    // and OptionAnalyticsUtils.FormatGreek gives the text unless it is NaN.
                    value = this.Delta;
                    if (!double.IsNaN(Delta))
                        formattedValue = OptionAnalyticsUtils.FormatGreek(Delta);
                    break;
                case 11:
                    value = this.Gamma;
                    if (!double.IsNaN(Gamma))
                        formattedValue = OptionAnalyticsUtils.FormatGreek(Gamma);
                    break;
                case 12:
                    value = this.Theta;
                    if (!double.IsNaN(Theta))
                        formattedValue = OptionAnalyticsUtils.FormatGreek(Theta);
                    break;
                case 13:
                    value = this.Vega;
                    if (!double.IsNaN(Vega))
                        formattedValue = OptionAnalyticsUtils.FormatGreek(Vega);
                    break;
                case 14:
                    value = this.Rho;
                    if (!double.IsNaN(Rho))
                        formattedValue = OptionAnalyticsUtils.FormatGreek(Rho);
                    break;
                case 15:
                    value = this.Request.Symbol?.Exchange?.ExchangeName;
                    break;
                case 16:
                    // Columns 16 to 33 follow one pattern: a NaN field gives empty text, otherwise
                    // the symbol's own price or quantity formatter is used, and the raw field is
                    // returned as the value either way.
                    if (double.IsNaN(this.Request.Symbol.Last))
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        formattedValue = this.Request.Symbol.FormatPrice(this.Request.Symbol.Last);
                    }
                    value = this.Request.Symbol.Last;
                    break;
                case 17:
                    if (double.IsNaN(this.Request.Symbol.LastSize))
                    {
                        formattedValue = string.Empty;
                    }
                    else

                    {
                        // Quantities are shown in lots when the application asks for that for this
                        // symbol type, and abbreviated according to the shared AbbreviateVolumes
                        // setting.
                        formattedValue = this.Request.Symbol.FormatQuantity(this.Request.Symbol.LastSize, Application.Instance.NeedDisplayQuantityInLots(this.Request.Symbol.SymbolType), TestAndRealPositionColumnDefinition.AbbreviateVolumes);
                    }
                    value = this.Request.Symbol.LastSize;
                    break;
                case 18:
                    // A default time means no trade has been seen yet, so the cell is blank.
                    if (this.Request.Symbol.LastDateTime == default)
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        formattedValue = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(this.Request.Symbol.LastDateTime).ToString();
                    }
                    value = this.Request.Symbol.LastDateTime;
                    break;
                case 19:

                    // The later of the last-trade and last-quote times is shown, e.g. trade
                    // 10:00:05 and quote 10:00:07 give 10:00:07, converted from UTC to the
                    // selected time zone; when both are default the cell is blank.
                    if (this.Request.Symbol != null && (this.Request.Symbol.LastDateTime != default || this.Request.Symbol.QuoteDateTime != default))
                    {
                        DateTime lastUpdateTime = new DateTime(Math.Max(this.Request.Symbol.LastDateTime.Ticks, this.Request.Symbol.QuoteDateTime.Ticks));
                        value = lastUpdateTime;
                        formattedValue = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(lastUpdateTime).ToLongTimeString();
                    }
                    else
                    {
                        formattedValue = string.Empty;
                        value = default(DateTime);
                    }

                    break;
                case 20:
                    if (double.IsNaN(this.Request.Symbol.Bid))
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        formattedValue = this.Request.Symbol.FormatPrice(this.Request.Symbol.Bid);
                    }
                    value = this.Request.Symbol.Bid;
                    break;
                case 21:
                    if (double.IsNaN(this.Request.Symbol.BidSize))
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        formattedValue = this.Request.Symbol.FormatQuantity(this.Request.Symbol.BidSize, Application.Instance.NeedDisplayQuantityInLots(this.Request.Symbol.SymbolType), TestAndRealPositionColumnDefinition.AbbreviateVolumes);
                    }
                    value = this.Request.Symbol.BidSize;
                    break;
                case 22:
                    if (double.IsNaN(this.Request.Symbol.Ask))
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        formattedValue = this.Request.Symbol.FormatPrice(this.Request.Symbol.Ask);
                    }
                    value = this.Request.Symbol.Ask;
                    break;
                case 23:
                    if (double.IsNaN(this.Request.Symbol.AskSize))
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        formattedValue = this.Request.Symbol.FormatQuantity(this.Request.Symbol.AskSize, Application.Instance.NeedDisplayQuantityInLots(this.Request.Symbol.SymbolType), TestAndRealPositionColumnDefinition.AbbreviateVolumes);
                    }
                    value = this.Request.Symbol.AskSize;
                    break;
                case 24:
                    {
                        var spread = this.Request.Symbol.Spread;
                        if (double.IsNaN(spread))
                        {
                            formattedValue = string.Empty;
                        }
                        else
                        {
                            // Spread is shown with no decimals and spread percentage with two.
                            formattedValue = spread.Format(0, false);
                        }
                        value = spread;
                    }
                    break;
                case 25:
                    {
                        var spreadPrcnt = this.Request.Symbol.SpreadPercentage;
                        if (double.IsNaN(spreadPrcnt))
                        {
                            formattedValue = string.Empty;
                        }
                        else
                        {
                            formattedValue = spreadPrcnt.Format(2, false);
                        }
                        value = spreadPrcnt;
                    }
                    break;
                case 26:
                    if (double.IsNaN(this.Request.Symbol.Open))
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        formattedValue = this.Request.Symbol.FormatPrice(this.Request.Symbol.Open);
                    }
                    value = this.Request.Symbol.Open;
                    break;
                case 27:
                    if (double.IsNaN(this.Request.Symbol.High))
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        formattedValue = this.Request.Symbol.FormatPrice(this.Request.Symbol.High);
                    }
                    value = this.Request.Symbol.High;
                    break;
                case 28:
                    if (double.IsNaN(this.Request.Symbol.Low))
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        formattedValue = this.Request.Symbol.FormatPrice(this.Request.Symbol.Low);
                    }
                    value = this.Request.Symbol.Low;
                    break;
                case 29:
                    if (double.IsNaN(this.Request.Symbol.PrevClose))
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        formattedValue = this.Request.Symbol.FormatPrice(this.Request.Symbol.PrevClose);
                    }
                    value = this.Request.Symbol.PrevClose;
                    break;
                case 30:
                    if (double.IsNaN(this.Request.Symbol.PrevSettlement))
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        formattedValue = this.Request.Symbol.FormatPrice(this.Request.Symbol.PrevSettlement);
                    }
                    value = this.Request.Symbol.PrevSettlement;
                    break;
                case 31:
                    // Volume uses IsNanOrDefault rather than a NaN test, so a zero volume shows as
                    // blank too.
                    if (this.Request.Symbol.Volume.IsNanOrDefault())
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        formattedValue = this.Request.Symbol.FormatQuantity(this.Request.Symbol.Volume, Application.Instance.NeedDisplayQuantityInLots(this.Request.Symbol.SymbolType), TestAndRealPositionColumnDefinition.AbbreviateVolumes);
                    }
                    value = this.Request.Symbol.Volume;
                    break;
                case 32:
                    if (double.IsNaN(this.Request.Symbol.OpenInterest))
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        formattedValue = this.Request.Symbol.FormatQuantity(this.Request.Symbol.OpenInterest, Application.Instance.NeedDisplayQuantityInLots(this.Request.Symbol.SymbolType), TestAndRealPositionColumnDefinition.AbbreviateVolumes);
                    }
                    value = this.Request.Symbol.OpenInterest;
                    break;
                case 33:
                    if (double.IsNaN(this.Request.Symbol.AverageTradedPrice))
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        formattedValue = this.Request.Symbol.FormatPrice(this.Request.Symbol.AverageTradedPrice);
                    }
                    value = this.Request.Symbol.AverageTradedPrice;
                    break;
                case 34:
                    // A zero trade or tick count shows as blank while the value stays 0.
                    if (this.Request.Symbol.Trades == 0)
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        formattedValue = this.Request.Symbol.Trades.ToString();
                    }
                    value = this.Request.Symbol.Trades;
                    break;
                case 35:
                    if (this.Request.Symbol.Ticks == 0)
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        formattedValue = this.Request.Symbol.Ticks.ToString();
                    }
                    value = this.Request.Symbol.Ticks;
                    break;
                case 36:
                    // Open quantity needs both AdditionalInfo and a current symbol, since the
                    // symbol formats the number; otherwise value and text stay null.
                    if (AdditionalInfo != null && CurrentSymbol != null)
                    {
                        value = AdditionalInfo.OpenQuantity;
                        formattedValue = CurrentSymbol.FormatQuantity(AdditionalInfo.OpenQuantity, Application.Instance.NeedDisplayQuantityInLots(CurrentSymbol.SymbolType), TestAndRealPositionColumnDefinition.AbbreviateVolumes);
                    }
                    break;
                case 37:
                    if (AdditionalInfo != null)
                    {
                        value = AdditionalInfo?.OpenPrice;
                        formattedValue = CurrentSymbol.FormatPrice(AdditionalInfo.OpenPrice);
                    }
                    break;
                case 38:
                    if (AdditionalInfo != null)
                        if (CurrentSymbol?.QuotingCurrency != null)
                        {
                            // Net quantity picks the PnL formula. Flat (0): realized PnL is total
                            // sell value minus total buy value.
                            double netQuantity = AdditionalInfo.TotalNetQuantity;
                            double calculatedPnl = 0;
                            if (netQuantity == 0)
                                calculatedPnl = AdditionalInfo.TotalSellValue - AdditionalInfo.TotalBuyValue;
                            else if (netQuantity > 0)
                                calculatedPnl = (CurrentSymbol.Bid - AdditionalInfo.BuyAveragePrice) * Math.Abs(netQuantity) * CurrentSymbol.LotSize + (AdditionalInfo.SellAveragePrice - AdditionalInfo.BuyAveragePrice) * (AdditionalInfo.TotalBuyQuantity - Math.Abs(netQuantity)) * CurrentSymbol.LotSize;
                            else if (netQuantity < 0)
                                calculatedPnl = (AdditionalInfo.SellAveragePrice - CurrentSymbol.Ask) * Math.Abs(netQuantity) * CurrentSymbol.LotSize + (AdditionalInfo.SellAveragePrice - AdditionalInfo.BuyAveragePrice) * (AdditionalInfo.TotalSellQuantity - Math.Abs(netQuantity)) * CurrentSymbol.LotSize;

                            value = calculatedPnl;
                            formattedValue = CurrentSymbol.QuotingCurrency.FormatPriceWithCurrency(calculatedPnl, true);
                            // This break returns the computed PnL; without AdditionalInfo or a
                            // quoting currency control falls through to the NaN below, which the
                            // final fallback shows as blank.
                            break;
                        }

                    value = double.NaN;

                    break;
                case 39:
                    // A non-empty comment becomes the value and is formatted by the final
                    // fallback; otherwise the column's default value is used with blank text.
                    if (AdditionalInfo != null && !string.IsNullOrEmpty(AdditionalInfo.Comment))
                    {
                        value = AdditionalInfo.Comment;
                    }
                    else
                    {
                        formattedValue = string.Empty;
                        value = GetDefaultValueForColumn(columnIndex);
                    }

                    break;
                case 40:
                    // The connection is looked up by the symbol's connection id and the value is
                    // null when no connection is found.
                    value = Core.Instance.Connections[this.Request.Symbol.ConnectionId]?.Name;
                    break;

                case 41:
                    {
                        // Shows the resolved spot name when there is one, otherwise the symbol's
                        // root, with a null root shown as empty text.
                        if (customSpotSymbol != null)
                        {
                            value = customSpotSymbol.Name;
                            formattedValue = customSpotSymbol.Name;
                        }
                        else
                        {
                            value = CurrentSymbol.Root;
                            formattedValue = string.IsNullOrEmpty(CurrentSymbol.Root) ? string.Empty : CurrentSymbol.Root;
                        }

                        break;
                    }

                case 42:

                    // Columns 42 to 44 return NaN when there is no spot symbol and blank text
                    // whenever the spot price is missing according to IsNanOrDefault.
                    value = customSpotSymbol?.Last ?? double.NaN;

                    if (customSpotSymbol != null && !customSpotSymbol.Last.IsNanOrDefault())
                        formattedValue = customSpotSymbol.FormatPrice(customSpotSymbol.Last);
                    else
                        formattedValue = string.Empty;

                    break;
                case 43:

                    value = customSpotSymbol?.Bid ?? double.NaN;

                    if (customSpotSymbol != null && !customSpotSymbol.Bid.IsNanOrDefault())
                        formattedValue = customSpotSymbol.FormatPrice(customSpotSymbol.Bid);
                    else
                        formattedValue = string.Empty;

                    break;
                case 44:
                    value = customSpotSymbol?.Ask ?? double.NaN;

                    if (customSpotSymbol != null && !customSpotSymbol.Ask.IsNanOrDefault())
                        formattedValue = customSpotSymbol.FormatPrice(customSpotSymbol.Ask);
                    else
                        formattedValue = string.Empty;

                    break;
                case 45:
                    // Button columns show the localized code of the matching action.
                    value = WatchlistButtonActions[0].LocalizedCode;
                    break;
                case 46:
                    value = WatchlistButtonActions[1].LocalizedCode;
                    break;
                case 47:
                    value = WatchlistButtonActions[2].LocalizedCode;
                    break;
                case 48:
                    value = string.Empty;
                    break;
                case 49:
                    // Strategy items sort under their strategy id, other paper rows under the
                    // shared paper-position name.
                    value = IsStrategyItem ? this.Request.StrategyId : PAPER_POSITION_SORTED_NAME;
                    break;
                case 50:
                    // Trading quantity is formatted like the other quantities; without a current
                    // symbol the NaN value is blanked by the final fallback.
                    if (CurrentSymbol != null)
                    {
                        value = this.Request.TradingQuantity;
                        formattedValue = CurrentSymbol.FormatQuantity(this.Request.TradingQuantity, Application.Instance.NeedDisplayQuantityInLots(CurrentSymbol.SymbolType), TestAndRealPositionColumnDefinition.AbbreviateVolumes);
                    }
                    else
                    {
                        value = double.NaN;
                    }
                    break;
                case 51:
                    value = string.Empty;
                    break;
                default:
                    (value, formattedValue) = GetMetricCellValue(columnIndex);
                    break;
            }//END SWITCH
            // Fills text only where a case left it null; cases that set empty text stay blank. A
            // double that IsNanOrDefault accepts becomes empty text, anything else uses ToString.
            if (RequireFormattedValue && formattedValue == null && value != null)
            {
                if (value is double dValue && dValue.IsNanOrDefault())
                {
                    formattedValue = string.Empty;
                }
                else
                {
                    formattedValue = value.ToString();
                }
            }
            return (value, formattedValue);
        }

        /// <summary>
        /// The base subscriptions run first; the spot symbol's events are added on top and all
        /// three route to the same refresh handler.
        /// </summary>
        public override void Subscribe()
        {
            base.Subscribe();

            if (customSpotSymbol != null)
            {
                customSpotSymbol.NewLast += NewQuoteOnSpotSymbol;
                customSpotSymbol.NewQuote += NewQuoteOnSpotSymbol;
                customSpotSymbol.NewDayBar += NewQuoteOnSpotSymbol;

                isSpotSubscribed = true;
            }
        }

        /// <summary>
        /// The flag check keeps the handlers from being removed when they were never added.
        /// </summary>
        public override void Unsubscribe()
        {
            base.Unsubscribe();

            if (customSpotSymbol != null && isSpotSubscribed)
            {
                customSpotSymbol.NewLast -= NewQuoteOnSpotSymbol;
                customSpotSymbol.NewQuote -= NewQuoteOnSpotSymbol;
                customSpotSymbol.NewDayBar -= NewQuoteOnSpotSymbol;

                isSpotSubscribed = false;
            }
        }

        /// <summary>
        /// Ignores which symbol and message fired and only triggers the base refresh, so every
        /// spot-dependent column is recomputed on the next read.
        /// </summary>
        private void NewQuoteOnSpotSymbol(Symbol symbol, MessageQuote quote)
        {
            base.OnUpdate();
        }
    }
}
