using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Net.NetworkInformation;
using System.Runtime.CompilerServices;
using com.prideren.omne.om;
using com.prideren.omnet;
using com.prideren.rapi;
using Utils;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Backtest.Utils;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Storage.InMemory;



namespace WeltenoVendor
{
    /// <summary>
    /// Provides connection with Welteno.
    /// </summary>
    public sealed partial class WeltenoVendor : Vendor
    {
        /// <summary>
        /// Synchronizes access to trade pnl data.
        /// </summary>
        private object tradePnlSync = new();

        /// <summary>
        /// Per-symbol MBO book-rebuild state (<see cref="DBORebuildingState"/>).
        /// Keyed by the symbol name.
        /// </summary>
        private Dictionary<string, DBORebuildingState> mboRebuildStateBySymbol = new();
    }
}
