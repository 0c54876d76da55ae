/*
 * Opens the modify-position plugin for one position, passing the position as the sender parameter
 * and marking it with PositionSlTp plus the position id.
 */
using TradingPlatform.PresentationLayer.Plugins;
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading
{
    public class ModifyPositionChartCommand : IChartCommand
    {
        private Position _position;
        public ModifyPositionChartCommand(Position position)
        {
            _position = position;
        }

        public bool Visible => true;

        public bool Enabled
        {
            get
            {
                // A null position disables the command before the rules manager is asked.
                if (_position == null)
                {
                    return false;
                }
                // Both permission checks run. The command is enabled if either changing the
                // position's stop loss and take profit or creating orders on its account and
                // symbol is allowed.
                var slTpStatus = Core.Instance.RulesManager.IsAllowed(CoreActionType.ModifyPositionSlTp, _position.Account, _position.Symbol).Status == TradingOperationStatus.Succeeded;
                var slTpStatus2 = Core.Instance.RulesManager.IsAllowed(CoreActionType.CreateOrder, _position.Account, _position.Symbol).Status == TradingOperationStatus.Succeeded;

                return slTpStatus || slTpStatus2;
            }
        }

        public string VisualName => ResLocalizer.LocalizedResourceChange;

        public void Execute()
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin() {Name = PluginAlias.ModifyPosition, Parameters = new PluginParameters(PluginParameterName.SenderPositions, _position), Marker = PluginParameterName.PositionSlTp + _position.Id});
        }

        public void Dispose() => _position = null;
    }
}
