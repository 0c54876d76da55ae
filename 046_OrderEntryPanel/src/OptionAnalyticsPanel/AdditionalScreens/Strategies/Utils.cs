/*
 * Plain data holders that the defined strategies fill to describe their legs and leg rules, plus
 * the shared image folder path that each strategy combines with its image file name.
 */
using System.Collections.Generic;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies
{
    internal class OptionStrategyStructure
    {
        public string Definition { get; set; }
        public IList<OptionStrategyStructureItem> Legs { get; set; }
        public OptionStrategyStructureRule Rule { get; internal set; }
    }

    internal class OptionStrategyStructureItem
    {
        public int Quantity { get; internal set; }
        public TradingPlatform.BusinessLayer.Side Side { get; internal set; }
        public OptionSymbolType OptionType { get; internal set; }
        /// <summary>
        /// Defaults to 0 through the constructor; the internal setters let only this assembly fill
        /// in leg values.
        /// </summary>
        public int ATMPriceOffset { get; internal set; }

        public OptionStrategyStructureItem()
        {
            this.ATMPriceOffset = 0;
        }
    }

    internal class OptionStrategyStructureRule
    {
        public OptionSymbolType[] AllowedSymbolTypes { get; internal set; }
        /// <summary>
        /// Defaults to false; of the strategies shown, only the conversion sets it to true.
        /// </summary>
        public bool UseSameATMPrice { get; set; }

        public OptionStrategyStructureRule()
        {
            this.UseSameATMPrice = false;
        }
    }    

    internal class Utils
    {
        public const string RELATIVE_STRATEGY_IMAGE_FOlDER = "images/opStrategyImages/";
    }
}
