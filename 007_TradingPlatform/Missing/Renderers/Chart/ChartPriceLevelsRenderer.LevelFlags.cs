namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// The price levels the chart's price-scale menu switches on and off: one flag per level (session,
    /// previous session, week, month, settlement and price limits).
    /// </summary>
    public partial class ChartPriceLevelsRenderer
    {
        public bool HighVisible { get; set; }
        public bool LowVisible { get; set; }
        public bool MiddlePriceVisible { get; set; }
        public bool MonthHighVisible { get; set; }
        public bool MonthLowVisible { get; set; }
        public bool MonthMiddleVisible { get; set; }
        public bool MonthOpenVisible { get; set; }
        public bool OpenPriceVisible { get; set; }
        public bool PrevCloseVisible { get; set; }
        public bool PrevHighVisible { get; set; }
        public bool PrevLowVisible { get; set; }
        public bool PrevMiddlePriceVisible { get; set; }
        public bool PrevMonthHighVisible { get; set; }
        public bool PrevMonthLowVisible { get; set; }
        public bool PrevMonthMiddleVisible { get; set; }
        public bool PrevMonthOpenVisible { get; set; }
        public bool PrevOpenPriceVisible { get; set; }
        public bool PrevSettlementPriceVisible { get; set; }
        public bool PrevWeekHighVisible { get; set; }
        public bool PrevWeekLowVisible { get; set; }
        public bool PrevWeekMiddleVisible { get; set; }
        public bool PrevWeekOpenVisible { get; set; }
        public bool PriceLimitHighVisible { get; set; }
        public bool PriceLimitLowVisible { get; set; }
        public bool WeekHighVisible { get; set; }
        public bool WeekLowVisible { get; set; }
        public bool WeekMiddleVisible { get; set; }
        public bool WeekOpenVisible { get; set; }

        /// <summary>Whether any level is switched on.</summary>
        public bool IsAnyPriceLevelActive() =>
            HighVisible || LowVisible || MiddlePriceVisible || MonthHighVisible || MonthLowVisible || MonthMiddleVisible || MonthOpenVisible || OpenPriceVisible || PrevCloseVisible || PrevHighVisible || PrevLowVisible || PrevMiddlePriceVisible || PrevMonthHighVisible || PrevMonthLowVisible || PrevMonthMiddleVisible || PrevMonthOpenVisible || PrevOpenPriceVisible || PrevSettlementPriceVisible || PrevWeekHighVisible || PrevWeekLowVisible || PrevWeekMiddleVisible || PrevWeekOpenVisible || PriceLimitHighVisible || PriceLimitLowVisible || WeekHighVisible || WeekLowVisible || WeekMiddleVisible || WeekOpenVisible;
    }
}
