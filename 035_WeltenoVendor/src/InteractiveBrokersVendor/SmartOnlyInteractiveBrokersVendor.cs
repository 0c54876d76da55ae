/*
 * Exposes each stock under a single SMART-routed symbol id while keeping every exchange listing
 * available for order routing and position tracking. GetNonFixedSymbol asks the server for all
 * listings of an equity and records exchange-to-symbol-id pairs in destinationsListMap.
 * GetAllDestinations and GetContractByDestination read that map when an order is placed.
 * Client_UpdatePortfolio uses CreateSymbolId to merge per-exchange portfolio updates into one
 * netted position, and CalculatePnL sums the base PnL of the merged entries. Destinations beyond
 * SMART exist only after GetNonFixedSymbol has run for that symbol.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using Contract = IBApi.Contract;

namespace InteractiveBrokersVendor
{
    /// <summary>
    /// Represent vendor implementation if only SMART order routing is available
    /// </summary>
    internal class SmartOnlyInteractiveBrokersVendor : InteractiveBrokersVendor, IGetAllDestinations
    {
        /// <summary>
        /// Used as the vendor name, the connection name and the connection title.
        /// </summary>
        private const string VENDOR_NAME = "IB Smart only";

        private readonly ConcurrentDictionary<string, string> stocksSmartSymbolsIdMap;
        /// <summary>
        /// Key is the SMART symbol id. The inner map links an exchange name to that listing's own
        /// symbol id, whose contract is stored in contractsCache.
        /// </summary>
        private readonly ConcurrentDictionary<string, Dictionary<string, string>> destinationsListMap;
        /// <summary>
        /// Outer key is the grouped id "account-smartSymbolId". Inner key is the per-exchange id
        /// "account-symbolId", which holds the latest portfolio update for that listing.
        /// </summary>
        private readonly ConcurrentDictionary<string, ConcurrentDictionary<string, IBMessageUpdatePortfolio>> positionsInfoCache;

        /// <summary>
        /// Connection parameters are delegated to the base vendor's metadata, so both vendors offer
        /// the same settings.
        /// </summary>
        public static VendorMetaData GetVendorMetaData() => new VendorMetaData
        {
            VendorName = VENDOR_NAME,
            GetDefaultConnections = () => new List<ConnectionInfo>
            {
                Vendor.CreateDefaultConnectionInfo(
                    typeof(InteractiveBrokersVendor).Assembly,
                    VENDOR_NAME,
                    VENDOR_NAME,
                    "interactivebrokers.svg",
                    VENDOR_NAME,
                    true, ConnectionState.Disconnected, null,
                    new List<ConnectionInfoLink> { new ConnectionInfoLink {Text="Register account", URL = "https://www.interactivebrokers.co.uk/inv/ru/main.php#open-account"}})
            },

            GetConnectionParameters = () => InteractiveBrokersVendor.GetVendorMetaData().GetConnectionParameters()
        };

        public SmartOnlyInteractiveBrokersVendor()
        {
            stocksSmartSymbolsIdMap = new();
            destinationsListMap = new();
            positionsInfoCache = new();
        }

        /// <inheritdoc />
        public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
        {
            var smartSymbol = base.GetNonFixedSymbol(requestParameters);
            // The extra lookup happens only when the base resolved the symbol and its contract is
            // cached.
            if (smartSymbol is not null && contractsCache.TryGetValue(requestParameters.SymbolId, out Contract smartContract))
            {
                if (smartSymbol.SymbolType == SymbolType.Equities)
                {
                    // Leaves exchange and ConId unset, so the server returns every listing of the
                    // stock in that currency.
                    Contract nonSmartContract = new Contract { SecType = "STK", Symbol = smartContract.Symbol, Currency = smartContract.Currency };
                    var contractRequestWaiter = RequestContractFromServer(nonSmartContract);
                    // A null or unfinished request records nothing, so GetAllDestinations falls
                    // back to SMART only. A finished request replaces the whole map for this
                    // symbol.
                    if (contractRequestWaiter is not null && contractRequestWaiter.isFinish)
                    {
                        Dictionary<string, string> destinations = new();

                        string smartSymbolId = smartSymbol.Id;
                        foreach (var item in contractRequestWaiter.Response)
                        {
                            // CreateSymbolIdOld keeps each listing's own id. CreateSymbolId would
                            // collapse every listing to the SMART id. If two results share an
                            // exchange, the later one wins.
                            string symbolId = CreateSymbolIdOld(item.Contract);
                            contractsCache[symbolId] = item.Contract;
                            // The exchange name is the key that GetContractByDestination later
                            // matches against the selected Destination value.
                            destinations[item.Contract.Exchange] = symbolId;
                        }
                        destinationsListMap[smartSymbolId] = destinations;
                    }
                }
            }

            return smartSymbol;
        }

        /// <inheritdoc />
        private protected override string CreateSymbolId(Contract contract)
        {
            string staticId = CreateSymbolIdOld(contract);
            if (contract.SecType != "STK") return staticId;
            // Ids that already end with the SMART exchange are returned unchanged.
            if (staticId.EndsWith(SMART_EXCHANGE)) return staticId;

            // Rebuilds the contract with the same ConId, symbol and currency on SMART, so a stock
            // listed on exchanges X and Y gets one id. Non-stock contracts keep their original id.
            return CreateSymbolIdOld(new Contract { ConId = contract.ConId, SecType = "STK", Symbol = contract.Symbol, Currency = contract.Currency, Exchange = SMART_EXCHANGE });
        }

        /// <inheritdoc />
        private protected override bool SkipStocksOnsearch(Contract contract)
        {
            // Hides every non-SMART stock listing from search, so each stock appears once. Other
            // security types are never skipped.
            if(contract.SecType == "STK" && contract.Exchange != SMART_EXCHANGE)
            {
                return true;
            }

            return false;
        }

        /// <inheritdoc />
        public override PnL? CalculatePnL(PnLRequestParameters parameters)
        {
            // PositionId here is the grouped id built in Client_UpdatePortfolio.
            if (string.IsNullOrEmpty(parameters.PositionId))
                return null;

            if (!positionsInfoCache.TryGetValue(parameters.PositionId, out ConcurrentDictionary<string, IBMessageUpdatePortfolio> cachedInfo))
                return null;

            // An empty group returns null before First() could throw on an empty array.
            if (cachedInfo.Any() != true) return null;
            // Each key is a per-exchange position id. For example, listings with PnL 120 and -20
            // give a GrossPnL of 100, in the first entry's asset.
            var pnls = cachedInfo.Keys.Select(CalculateSinglePositionPnL).ToArray();
            return new PnL
            {
                GrossPnL = new PnLItem
                {
                    AssetID = pnls.First().GrossPnL.AssetID,
                    Value = pnls.Sum(x => x.GrossPnL.Value)
                }
            };
        }

        /// <inheritdoc />
        private protected override void Client_UpdatePortfolio(IBMessageUpdatePortfolio e)
        {
            var contract = e.Contract;
            string symbolId = CreateSymbolIdOld(contract);
            // For currency contracts, the full contract comes from the cache or from the server.
            // If the server request fails, is unfinished or returns nothing, the update is
            // dropped.
            if (contract.SecType == "CASH" )
            {
                if(!contractsCache.TryGetValue(symbolId, out contract))
                {
                    var responseWaiter = RequestContractFromServer(e.Contract);
                    if (responseWaiter == null)
                        return;

                    if (!responseWaiter.isFinish)
                        return;

                    var resultContractDetail = responseWaiter.Response.FirstOrDefault();
                    if (resultContractDetail == null)
                        return;

                    contract = resultContractDetail.Contract;
                    // Stored under both the update's id and the resolved contract's id, so later
                    // updates are found either way.
                    contractsCache[symbolId] = contract;
                    symbolId = CreateSymbolIdOld(contract);
                    contractsCache[symbolId] = contract;
                }
                else
                {
                    symbolId = CreateSymbolIdOld(contract);
                }
            }

            // For stocks this is the SMART id. Holdings of 100 on X and 50 on Y for account A both
            // land in group "A-<smart id>", under keys "A-<X id>" and "A-<Y id>".
            string cleanSymbolId = CreateSymbolId(contract);
            string grouppedPositionId = $"{e.AccountName}-{cleanSymbolId}";
            string positionId = $"{e.AccountName}-{symbolId}";
            if (e.Position != 0)
            {
                if (!positionsInfoCache.TryGetValue(grouppedPositionId, out ConcurrentDictionary<string, IBMessageUpdatePortfolio> positionsDictionary))
                {
                    positionsDictionary = new ConcurrentDictionary<string, IBMessageUpdatePortfolio>();
                    positionsInfoCache[grouppedPositionId] = positionsDictionary;
                }
                positionsDictionary[positionId] = e;

                // Stored under the per-exchange id, the same key CalculateSinglePositionPnL passes
                // to the base calculation.
                positionsPnlInfo[positionId] = new PnL
                {
                    GrossPnL = new PnLItem
                    {
                        AssetID = contract.Currency,
                        Value = e.UnrealizedPnl
                    }
                };

                // Subscribes to single-position PnL only if no request id is registered for this
                // listing. Interlocked.Increment gives concurrent updates distinct ids, and the
                // two maps link responses back to the position.
                if (!pnlRequestsIds.TryGetValue(positionId, out int requestID))
                {
                    Task.Factory.StartNew(() =>
                    {
                        requestID = Interlocked.Increment(ref this.requestId);
                        pnlRequestsIds[positionId] = requestID;
                        positionsIdsForPnl[requestID] = positionId;
                        client.RequestPnlSingle(requestID, e.AccountName, contract.ConId);
                    });
                }
            }
            else
            {
                // A zero position removes the listing's cached update and PnL. If a subscription
                // id is registered, it is also cancelled.
                if (positionsInfoCache.TryGetValue(grouppedPositionId, out ConcurrentDictionary<string, IBMessageUpdatePortfolio> positionsDictionary))
                {
                    positionsDictionary.TryRemove(positionId, out _);
                }
                positionsPnlInfo.TryRemove(positionId, out _);

                if (pnlRequestsIds.TryRemove(positionId, out int requestId))
                {
                    positionsIdsForPnl.TryRemove(requestId, out _);

                    Task.Factory.StartNew(() =>
                    {
                        client.CancelPnlSingle(requestId);
                    });
                }
            }

            // The grouped position is rebuilt after every update from whatever listings remain.
            if(positionsInfoCache.TryGetValue(grouppedPositionId, out var grouppedDictionary))
            {
                // An emptied group is removed. Its sum is then 0, so a close message is still
                // pushed below.
                if(!grouppedDictionary.Any())
                {
                    positionsInfoCache.TryRemove(grouppedPositionId, out _);
                }

                // Nets all listings. Long 100 on X and short 30 on Y give 70, reported as Buy.
                decimal totalPositionSize = grouppedDictionary.Values.Sum(p => p.Position);
                if (totalPositionSize == 0)
                {
                    MessageClosePosition messageClosePosition = new MessageClosePosition() { PositionId = grouppedPositionId };
                    PushMessage(messageClosePosition);
                }
                else
                {
                    // An empty or unparsable multiplier counts as 1.
                    if (!double.TryParse(contract.Multiplier, NumberStyles.Float, CultureInfo.InvariantCulture, out double multiplier))
                    {
                        multiplier = 1;
                    }

                    // OpenPrice is the average cost weighted by absolute quantity, divided by the
                    // multiplier. For example, 100 at 10 and 50 at 13 give (1000 + 650) / 150 =
                    // 11.
                    MessageOpenPosition messageOpenPosition = new MessageOpenPosition(cleanSymbolId)
                    {
                        PositionId = grouppedPositionId,
                        AccountId = e.AccountName,
                        Side = totalPositionSize > 0 ? Side.Buy : Side.Sell,
                        Quantity = (double)Math.Abs(totalPositionSize),
                        OpenPrice = (double)(grouppedDictionary.Values.Sum(p => (decimal)p.AverageCost * Math.Abs(p.Position)) / Math.Abs(totalPositionSize) / (decimal) multiplier)
                    };
                    PushMessage(messageOpenPosition);
                }
            }
        }

        /// <inheritdoc />
        private protected override Contract? GetContractByDestination(OrderRequestParameters parameters)
        {
            // Returns null when any step fails: no destinations are known, there is no Destination
            // setting, the selection is empty, the exchange is unknown, or the contract is not
            // cached.
            if(!destinationsListMap.TryGetValue(parameters.SymbolId, out Dictionary<string, string> symbolIdsListByDestinations))
            {
                return null;
            }

            SettingItemSelectorLocalized? destinationSetting = parameters.AdditionalParameters.GetItemByPath("Destination") as SettingItemSelectorLocalized;
            if (destinationSetting is null) return null;
            string? destinationValue = ((SelectItem)destinationSetting.Value).Value as string;
            if (string.IsNullOrEmpty(destinationValue))
                return null;

            if (!symbolIdsListByDestinations.TryGetValue(destinationValue, out string symbolId))
                return null;

            if (!contractsCache.TryGetValue(symbolId, out Contract contract))
                return null;

            return contract;
        }

        /// <inheritdoc />
        public IEnumerable<string> GetAllDestinations(string symbolId)
        {
            // Returns the exchange names recorded by GetNonFixedSymbol, or only SMART when none
            // are recorded.
            return destinationsListMap.TryGetValue(symbolId, out Dictionary<string, string> symbolIdsListByDestinations)
                ? symbolIdsListByDestinations.Keys : new List<string> { SMART_EXCHANGE };
        }

        /// <summary>
        /// Calls the base calculation directly, because this class's override expects a grouped id
        /// rather than a per-exchange one.
        /// </summary>
        private PnL CalculateSinglePositionPnL(string key) => base.CalculatePnL(new PnLRequestParameters {PositionId = key });
    }
}
