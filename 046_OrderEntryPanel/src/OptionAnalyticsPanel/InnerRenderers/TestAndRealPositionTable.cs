/*
 * A table whose rows are refreshed with option greeks on every asynchronous tick. Initialize sets
 * it up with a PaperPositionTableItem. OnTickAsync first runs the base tick, then calls Tick on
 * each row whose item derives from TestAndRealPositionColumnDefinition, passing the pricing
 * settings held by PaperPositionsProcessor.
 */
using OptionAnalyticsPanel.Business;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Options;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace OptionAnalyticsPanel.InnerRenderers
{
    internal class TestAndRealPositionTable : Table
    {

        #region Data members

        /// <summary>
        /// Must be assigned before the first OnTickAsync, which dereferences it for every
        /// qualifying row.
        /// </summary>
        internal OptionAnalyticsProcessor PaperPositionsProcessor {  get; set; }
        #endregion

        #region Constructor
        public TestAndRealPositionTable(INativeWindow window)
            : base(window)
        {
        }

        public void Initialize ()
        {
            Initialize(new PaperPositionTableItem(null), null);
        }
        public override void OnTickAsync()
        {
            base.OnTickAsync();

            for (int i = 0; i < RowsArray.Count; i++)
            {
                var column = RowsArray[i].item as TestAndRealPositionColumnDefinition;

                // Rows holding any other item type are skipped by the null-conditional call.
                column?.Tick(PaperPositionsProcessor.PricingModel, PaperPositionsProcessor.IVCalculationPrice, PaperPositionsProcessor.InterestRatePercent );
            }
        }
        #endregion


    }
}
