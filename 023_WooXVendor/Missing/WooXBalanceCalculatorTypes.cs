using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using Unbroken.WooXVendor;
using WooXVendor.Models.Private;

// The types Core/WooXVendor_Fixed.cs names that the repository lacks (written from their callers there; nothing in the
// build creates its calculators). Its token settings, balances, positions and account totals are the part's own models,
// joined by aliases in that file.
namespace WooXVendor.Common
{
    /// <summary>What the account balance calculators read: a token's margin settings, the account's collateral totals
    /// (with its positions), a token's positions and its open orders.</summary>
    internal interface IBalanceCalculationContext
    {
        bool TryGetTokenInfo(string token, out ClientGetCoinMarginRatioData tokenInfo);

        ClientPositionsData<WooXPositionInfo[]> GetAccountInfo();

        IEnumerable<WooXPositionInfo> GetPositions(ClientGetCoinMarginRatioData tokenInfo);

        IEnumerable<MessageOpenOrder> GetOpenOrders(ClientGetCoinMarginRatioData tokenInfo);
    }

    /// <summary>The balances the order entry's calculators read, and their change.</summary>
    internal interface IOrderBalanceProvider
    {
        void SubscribeBalanceUpdated(Action handler);

        void UnsubscribeBalanceUpdated(Action handler);

        double? GetBalance(Asset asset, OrderRequestParameters parameters);

        double? GetBalanceMultiplier(Symbol symbol, Account account);
    }

    /// <summary>The connection's settings (WooXConnectionSettings); nothing reads them through it.</summary>
    internal interface IWooXConnectionSettings
    {
    }
}

namespace WooXVendor.Core
{
    /// <summary>The base of the connection's settings (WooXConnectionSettings).</summary>
    internal abstract class WooXSettingsBase
    {
    }
}

namespace WooXVendor
{
    /// <summary>
    /// The balance calculators' and signature helper's hidden strings. Their data is not in the repository: each
    /// accessor returns a marker of its own name, decoded nowhere.
    /// </summary>
    internal static class ProtectedStrings
    {
        internal static string SettlementAssetName() => "{SettlementAssetName}";
        internal static string HexSeparator() => "{HexSeparator}";
        internal static string HexSeparatorReplacement() => "{HexSeparatorReplacement}";
    }
}
