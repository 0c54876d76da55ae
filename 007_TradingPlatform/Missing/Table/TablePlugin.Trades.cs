using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins
{
    public abstract partial class TablePlugin
    {
        /// <summary>The panel's row actions (its table alerts: colouring, hiding, filters), as the account overview panel names them.</summary>
        public List<AlertData> Actions => this.TableAlertsData;
    }
}
