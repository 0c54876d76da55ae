using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer
{
    public sealed partial class Core
    {
        /// <summary>Raises an alert with its text, symbol and connection under a caption of its own (the chart's alert
        /// lines and histogram alerts name the alert apart from its message); the confirmation, where given, is what the
        /// user confirms.</summary>
        public void Alert(string text, string symbolName, string connectionName, System.Action confirmation, string name)
            => this.Alert(new Alert { Name = string.IsNullOrEmpty(name) ? text : name, Text = text, SymbolName = symbolName, ConnectionName = connectionName, Confirmation = confirmation });
    }
}
