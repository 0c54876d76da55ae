/*
 * Holds the choices made on one curve settings screen: flags for which inputs may be edited, plus
 * the chosen root, connection, spot symbol, fair-price display and root item.
 */
using TradingPlatform.BusinessLayer;
using ForwardCurvePanel.BusinessObjects;

namespace ForwardCurvePanel.AdditionalScreens
{
    internal sealed class CurveSettings
    {
        public bool AllowRoot { get; set; }

        public bool AllowSpotSymbol { get; set; }

        public bool AllowFairPrice { get; set; }

        public string Root { get; set; }

        public string ConnectionID { get; set; }

        public Symbol SpotSymbol { get; set; }

        public bool ShowFairPrice { get; set; }

        public ForwardCurveRootItem RootItem { get; set; }
    }
}
