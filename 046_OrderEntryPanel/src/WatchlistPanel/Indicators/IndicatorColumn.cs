/*
 * Serves as the base for watchlist table columns that show indicator output. It stores the
 * indicator description and a shared calculation cache for subclasses, and it keeps the column
 * header in step with the indicator's short name. Subclasses supply Title, and the constructor
 * hooks the description's short-name change event to UpdateHeaderText, which re-reads Title.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace WatchlistPanel.Indicators
{
    abstract class IndicatorColumn : TableColumnCustom
    {
        public IndicatorDescription IndicatorDescription;

        /// <summary>
        /// Shared with subclasses, which read computed values from it rather than calculating them
        /// themselves.
        /// </summary>
        protected readonly IndicatorsCalculationCache calculateionCache;

        private readonly IndicatorCacheItemsGroup indicatorGroup;
        public int Offset { get; set; }
        public virtual bool RoundValue { get; set; } = true;

        abstract protected string Title { get; }

        public IndicatorColumn(string headerKey, Table table, IndicatorDescription indicatorDescription, IndicatorsCalculationCache cache, IndicatorCacheItemsGroup indicatorGroup)
            : base(table)
        {
            HeaderKey = headerKey;

            IndicatorDescription = indicatorDescription;
            // From here on, any rename of the indicator calls UpdateHeaderText, for as long as the
            // description stays alive.
            IndicatorDescription.OnShortNameChanged += UpdateHeaderText;

            calculateionCache = cache;

            this.indicatorGroup = indicatorGroup;
        }

        protected void UpdateHeaderText()
        {
            string title = Title;
            // The header and its context menu are updated only when the text really changed, so a
            // repeated event with the same name costs nothing.
            if (HeaderText != title)
            {
                LocalizedHeaderText = title;
                QuickTable.UpdateHeaderContextMenu();
            }
        }
    }
}
