/*
 * Opens the create-order plugin with the order as its sender parameter. The marker is built from
 * SenderOrderIdent plus the order id, so each order gets a distinct marker.
 */
using TradingPlatform.PresentationLayer.Plugins;
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading
{
    public class ModifyOrderChartCommand : IChartCommand
    {
        private IOrder _order;

        public ModifyOrderChartCommand(IOrder order)
        {
            _order = order;
        }

        public bool Visible => true;

        public bool Enabled => _order != null;

        public string VisualName => ResLocalizer.LocalizedResourceChange;

        public void Execute()
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin() {Name = PluginAlias.CreateOrder, Parameters = new PluginParameters(PluginParameterName.SenderPositions, _order), Marker = PluginParameterName.SenderOrderIdent + _order.Id});
        }

        public void Dispose() => _order = null;
    }
}
