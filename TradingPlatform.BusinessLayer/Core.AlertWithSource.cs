using System;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer
{
    // The chart's alerts with their source.
    public sealed partial class Core
    {
        /// <summary>Raises an alert with its text, symbol and connection, named by the source that raised it (the text
        /// where none is given).</summary>
        public void Alert(string text, string symbolName, string connectionName, Action confirmation, string source)
            => this.Alert(new Alert { Name = string.IsNullOrEmpty(source) ? text : source, Text = text, SymbolName = symbolName, ConnectionName = connectionName, Confirmation = confirmation });
    }
}
