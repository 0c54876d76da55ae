/*
 * Adapts the base Binance order factory to coin-margined futures. Symbol messages get no symbol
 * group and no product asset id. Crypto symbols get a perpetual or dated contract type, and each
 * message gets a contract-size info entry and has its contract status copied into an existing
 * status entry. Position amounts, counted in contracts, are turned into a base-asset quantity
 * using contract size and price.
 */
namespace 낗;

using BinanceAPI.Models.MarketData;
using BinanceAPI.Models.Trading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using 낙;

internal class CoinFuturesOrderFactory(VendorContext context) : BinanceOrderFactory(context)
{
    public override MessageSymbolGroup? 낒(BinanceSymbol symbol)
    {
        return null;
    }

    public override MessageSymbol 낭(BinanceSymbol symbol)
    {
        MessageSymbol message = base.낭(symbol);

        message.ProductAssetId = null;

        if (message.SymbolType == SymbolType.Crypto)
        {
            // Any contract type containing this marker counts as perpetual, and every other value
            // falls back to dated futures.
            message.FutureContractType = symbol.ContractType.Contains(a.co.냶낙())
                ? FutureContractType.Perpetual
                : FutureContractType.Futures;
        }

        message.SymbolAdditionalInfo.Add(new AdditionalInfoItem
        {
            Id = a.co.냶냷(),
            GroupInfo = a.co.낒냛(),
            NameKey = loc.key(a.co.냎낡()),
            ToolTipKey = loc.key(a.co.냎낡()),
            DataType = ComparingType.Double,
            Value = symbol.ContractSize,
            SortIndex = 17,
            Hidden = false
        });

        // Status is only written when the base message already carries an item with this id. If
        // there is none, the contract status is dropped and no item is added.
        AdditionalInfoItem? statusItem = message.SymbolAdditionalInfo.FirstOrDefault(item => item.Id == a.co.낒낧());

        if (statusItem is not null)
        {
            statusItem.Value = symbol.ContractStatus;
        }

        return message;
    }

    private protected override string 낿(string value)
    {
        return value;
    }

    private protected override decimal 낿(BinancePosition position, decimal price)
    {
        // An uncached symbol or a missing amount yields zero rather than an error.
        if (!vendorContext.Cache.Symbols.TryGetValue(position.Symbol, out BinanceSymbol? symbol) || !position.Amount.HasValue)
        {
            return decimal.Zero;
        }

        // Contracts times contract size, divided by price. For example, -10 contracts of size 100
        // at price 50000 gives 0.02, since Abs makes short positions positive.
        return Math.Abs((decimal)position.Amount.Value * (decimal)symbol.ContractSize / price);
    }

    private protected override string 넌(BinanceSymbol symbol)
    {
        return symbol.BaseAsset;
    }
}
