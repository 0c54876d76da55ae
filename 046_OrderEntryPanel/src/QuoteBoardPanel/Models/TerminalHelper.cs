using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace QuoteBoardPanel.Models
{
    /// <summary>
    /// There are some helping method inside this class. 
    /// <para/>Almost all of them are made fo obtaining some specific business data based on common API  in different cases.
    /// </summary>
    internal sealed class TerminalHelper
    {
        public TerminalSettings TerminalSettings { get; private set; }

        public TerminalHelper(TerminalSettings ts)
        {
            TerminalSettings = ts;
        }

        /// <summary>
        /// Only connected connections are searched. An unconnected non-synthetic symbol gives an
        /// empty name.
        /// </summary>
        public string GetConnectionName(Symbol symbol)
        {
            var con = Core.Instance.Connections.Connected.FirstOrDefault(conn => symbol.ConnectionId == conn.Id);

            if (con != null)
                return con.Name;

            if (symbol.SymbolType == SymbolType.Synthetic)
                return "Synthetic";

            return string.Empty;
        }

    }
}
