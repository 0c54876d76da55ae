/*
 * Closes a position indirectly by opening the close-orders plugin with the position passed as the
 * sender-positions parameter. The plugin, not this command, does the closing.
 */
using TradingPlatform.PresentationLayer.Plugins;
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading
{
    public class ClosePositionChartCommand : IChartCommand
    {
        private Position _position;

        public ClosePositionChartCommand(Position position)
        {
            _position = position;
        }

        public bool Visible => true;

        public bool Enabled => _position != null;

        public string VisualName => ResLocalizer.LocalizedResourceTradingMenuClosePositions;

        public void Execute()
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin() {Name = PluginAlias.CloseOrders, Parameters = new PluginParameters(PluginParameterName.SenderPositions, _position)});
        }

        public void Dispose() => _position = null;
    }
}
