/*
 * Turns a set of configured symbol items into a SnapshotData for a simulated environment. One pass
 * over the items builds each symbol's message and day bar, and collects its exchange, sessions
 * container, assets and option series. The same pass gathers per-asset balances for spot items and
 * quoting currencies for margin items. Afterwards, margin currencies become numbered accounts and
 * spot balances are grouped under one crypto account. Everything is then handed to
 * SnapshotData.Create.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Serialization;

namespace SimulationEnvironmentControls.Models;

/// <summary>
/// Provides helper methods to assemble a platform snapshot from configured symbols.
/// </summary>
public static class SnapshotUtils
{
    /// <summary>
    /// Builds a <see cref="SnapshotData"/> instance from the supplied collection of symbol items and balance parameters.
    /// </summary>
    /// <param name="symbolItems">Source symbol items.</param>
    /// <param name="initialBalance">Initial balance to assign to generated accounts and asset balances.</param>
    /// <param name="accountsCount">Number of accounts to create per quoting currency of margin symbols.</param>
    /// <returns>A fully populated SnapshotData instance ready for serialization.</returns>
    public static SnapshotData PrepareSnapshot(IEnumerable<SymbolItem> symbolItems, double initialBalance, int accountsCount)
    {
        var assets = new HashSet<MessageAsset>();
        var accountCurrencies = new HashSet<Asset>();
        // Keyed by UniqueId, so an item whose UniqueId repeats overwrites the earlier entry here,
        // while relatedInstruments and barsToAdd still receive both.
        var symbols = new Dictionary<string, MessageSymbol>();
        var dayBars = new Dictionary<string, DayBar>();
        var relatedInstruments = new HashSet<MessageSymbol>();
        var barsToAdd = new List<DayBar>();
        var exchanges = new HashSet<MessageExchange>();
        var optionSeries = new HashSet<MessageOptionSerie>();
        var assetBalances = new HashSet<MessageCryptoAssetBalances>();
        var brokerConnections = new HashSet<MessageSessionsContainer>();

        foreach (var symbolItem in symbolItems)
        {
            // Items without a symbol contribute nothing: no bars, assets, balances or accounts.
            if (symbolItem.Symbol == null)
            {
                continue;
            }

            var symbolMessage = ((IMessageBuilder<MessageSymbol>)symbolItem.Symbol).BuildMessage();
            var dayBar = ((IMessageBuilder<DayBar>)symbolItem.Symbol).BuildMessage();
            symbols[symbolItem.UniqueId] = symbolMessage;
            dayBars[symbolItem.UniqueId] = dayBar;
            // Netting is kept only for margin trading; spot symbols always get NettingType.None
            // regardless of the item's setting.
            symbolMessage.NettingType = symbolItem.MarginalTrading
                ? symbolItem.NettingType
                : NettingType.None;
            // The connection name replaces the description when the symbol has a connection,
            // otherwise the built description stays.
            symbolMessage.Description = symbolItem.Symbol.Connection?.Name ?? symbolMessage.Description;
            // Derivative availability is cleared for every symbol, and only options symbols switch
            // options back on below.
            symbolMessage.AvailableFutures = AvailableDerivatives.None;
            symbolMessage.AvailableOptions = AvailableDerivatives.None;

            if (symbolMessage.SymbolType == SymbolType.Options)
            {
                // The underlier is built separately and added to relatedInstruments, so an
                // option's underlying instrument is present in the snapshot even when it is not
                // itself among the items.
                var underlierMessage = ((IMessageBuilder<MessageSymbol>)symbolItem.Symbol.Underlier).BuildMessage();
                symbolMessage.AvailableFutures = AvailableDerivatives.None;
                symbolMessage.AvailableOptions = AvailableDerivatives.All;
                relatedInstruments.Add(underlierMessage);
                optionSeries.Add(((IMessageBuilder<MessageOptionSerie>)symbolItem.Symbol.OptionSerie).BuildMessage());
            }

            relatedInstruments.Add(symbolMessage);
            barsToAdd.Add(dayBar);
            exchanges.Add(((IMessageBuilder<MessageExchange>)symbolItem.Symbol.Exchange).BuildMessage());

            // The sessions container is chosen in this order: the item's custom container, then
            // the one found for the symbol, then the default instance.
            var sessionsContainer = symbolItem.CustomSessionContainer
                ?? symbolItem.Symbol.FindSessionsContainer()
                ?? DefaultSessionsContainer.Instance;
            // Only a container that can build a message is attached; otherwise SessionsContainerId
            // keeps whatever BuildMessage produced.
            if (sessionsContainer is IMessageBuilder<MessageSessionsContainer> builder)
            {
                var container = builder.BuildMessage();
                symbolMessage.SessionsContainerId = container.Id;
                brokerConnections.Add(container);
            }

            // Market replay symbols get tick-only history with the local cache off, while other
            // symbols reuse their own history and volume metadata.
            if (symbolItem as SymboltemMarketReplay is { } symboltemMarketReplay)
            {
                var historyTypes = new List<HistoryType>()
                {
                    HistoryType.Trades,
                    HistoryType.BidAsk,
                    HistoryType.OpenInterest,
                };

                // Trades, BidAsk and OpenInterest are always allowed, and Last and Mark only when
                // their generation mode is not Disabled. For example, Last enabled and Mark
                // disabled yields four types.
                if (symboltemMarketReplay.LastQuoteGenerationParameters.EnableGeneration != MarketReplayGenerationMode.Disabled)
                {
                    historyTypes.Add(HistoryType.Last);
                }

                if (symboltemMarketReplay.MarkQuoteGenerationParameters.EnableGeneration != MarketReplayGenerationMode.Disabled)
                {
                    historyTypes.Add(HistoryType.Mark);
                }

                symbolMessage.HistoryMetadata = new HistoryMetadata
                {
                    AllowedAggregations = new[] { CandlesDataProvider.TickDataAggregationSource },
                    AllowedHistoryTypesHistoryAggregationTick = historyTypes.ToArray(),
                    UseHistoryLocalCache = false,
                };
            }
            else
            {
                symbolMessage.HistoryMetadata = symbolItem.Symbol.HistoryMetadata;
                // Uncompleted bars are switched off for both history and volume analysis metadata.
                symbolMessage.HistoryMetadata.BuildUncompletedBars = false;

                symbolMessage.VolumeAnalysisMetadata = symbolItem.Symbol.VolumeAnalysisMetadata;
                symbolMessage.VolumeAnalysisMetadata.BuildUncompletedBars = false;
            }

            // The quoting currency is registered as an asset for both spot and margin symbols.
            if (symbolItem.Symbol.QuotingCurrency != null)
            {
                assets.Add(((IMessageBuilder<MessageAsset>)symbolItem.Symbol.QuotingCurrency).BuildMessage());
            }

            // Spot symbols fund each side of the pair, product and quoting currency, with
            // initialBalance as both total and available balance.
            if (symbolItem.MarginalTrading == false)
            {
                if (symbolItem.Symbol.Product != null)
                {
                    assets.Add(((IMessageBuilder<MessageAsset>)symbolItem.Symbol.Product).BuildMessage());
                    assetBalances.Add(new MessageCryptoAssetBalances
                    {
                        AssetId = symbolItem.Symbol.Product.Id,
                        TotalBalance = initialBalance,
                        AvailableBalance = initialBalance,
                    });
                }

                if (symbolItem.Symbol.QuotingCurrency != null)
                {
                    assetBalances.Add(new MessageCryptoAssetBalances
                    {
                        AssetId = symbolItem.Symbol.QuotingCurrency.Id,
                        TotalBalance = initialBalance,
                        AvailableBalance = initialBalance,
                    });
                }
            }
            else if (symbolItem.Symbol.QuotingCurrency != null
                     && !accountCurrencies.Any(a => a.Name == symbolItem.Symbol.QuotingCurrency.Name))
            {
                accountCurrencies.Add(symbolItem.Symbol.QuotingCurrency);
            }
        }

        var accounts = new List<MessageAccount>();
        foreach (var currency in accountCurrencies)
        {
            // Each margin currency gets accountsCount accounts numbered from 1. Two currencies
            // with accountsCount 3 give six accounts, and a count of zero or less gives none.
            for (var index = 1; index <= accountsCount; index++)
            {
                // The name doubles as the account id, so it must differ per index and currency.
                var accountName = $"{RandomUtils.User}{index}_{currency.Name}_{RandomUtils.AccountSuffix}";
                var account = new MessageAccount()
                {
                    AccountId = accountName,
                    AccountName = accountName,
                    AssetId = currency.Id,
                    Balance = initialBalance,
                };

                accounts.Add(account);
            }
        }

        var cryptoAccounts = new List<MessageCryptoAccount>();
        // When any spot balances exist, they are all assigned to a single crypto account with one
        // shared name.
        if (assetBalances.Any())
        {
            var accountName = RandomUtils.CryptoAccountName;
            foreach (var balance in assetBalances)
            {
                balance.AccountId = accountName;
            }

            var cryptoAccount = new MessageCryptoAccount()
            {
                AccountId = accountName,
                AccountName = accountName,
                AssetId = assetBalances.First().AssetId,
                Balance = 0,
            };

            cryptoAccounts.Add(cryptoAccount);
        }

        // The symbols list comes from relatedInstruments, which also holds underliers.
        // symbolMessages and dayBarMessages hold only the items' own symbols, keyed by UniqueId.
        return SnapshotData.Create(
            symbols: relatedInstruments.ToList(),
            assets: assets,
            exchanges: exchanges,
            dayBars: barsToAdd,
            accounts: accounts,
            cryptoAccounts: cryptoAccounts,
            cryptoAssetBalances: assetBalances,
            optionSeries: optionSeries.ToList(),
            sessionContainers: brokerConnections,
            symbolMessages: symbols,
            dayBarMessages: dayBars);
    }

    /// <summary>The snapshot of one account (046's backtest panel: its environment has a single account).</summary>
    public static SnapshotData PrepareSnapshot(this IEnumerable<SymbolItem> symbolItems, double initialBalance)
        => PrepareSnapshot(symbolItems, initialBalance, 1);
}
