/*
 * Builds margin-specific Binance messages and request queries on top of the shared vendor factory,
 * where each override first takes the base result and then adds margin data. Symbol messages gain
 * margin level, margin ratio and per-asset rows for the base and quote assets, read from the
 * cached isolated margin account. Balance messages gain debt and equity figures. New-order queries
 * gain side-effect and isolated flags. Cancel and modify queries copy the isolated flag from the
 * cached order. The auto-borrow check on new orders runs only after SetMaxBorrowableProvider has
 * created the calculator.
 */
using System.Collections.Generic;
using System.Linq;
using BinanceAPI.Models.MarketData;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
namespace 낗
{
    internal class MarginMessageFactory : 낙.VendorFactory {
        /// <summary>
        /// Stays null until SetMaxBorrowableProvider runs, and the new-order override skips its
        /// auto-borrow check while it is null.
        /// </summary>
        private 낙.MarginBalanceCalculator maxBorrowableCalculator;
        public MarginMessageFactory(낙.VendorContext context) : base(context) { }
        public void SetMaxBorrowableProvider(BinanceVendor.Business.BinanceMaxBorrowableProvider provider) {
            // Each call replaces any earlier calculator, and the new one shares the vendor cache
            // and has AsyncBehavior switched off.
            maxBorrowableCalculator = new 낙.MarginBalanceCalculator(vendorContext.Cache, provider) {
                AsyncBehavior = false,
            };
        }
        public override MessageSymbol 낭(BinanceSymbol symbol) {
            var message = base.낭(symbol);
            BinanceIsolatedMarginAccountInformation account = vendorContext.Cache.IsolatedMarginAccountInformation;
            // Lookup is by exact symbol name. With no cached account, no asset list or no match,
            // the base message is returned without any margin rows.
            BinanceIsolatedMarginAssetInfo assetInfo = account?.Assets?.FirstOrDefault(info => info.Symbol == symbol.Name);
            if (assetInfo == null) return message;
            // One counter is shared by the top-level rows and the local function, so every row
            // gets a consecutive index: margin level 0, margin ratio 1, base asset rows 2 to 8,
            // quote asset rows 9 to 15.
            int sortIndex = 0;
            // Adds seven rows per asset. The prefix is used as given for name and tooltip keys and
            // lower-cased for ids, so base and quote rows keep distinct ids while sharing the same
            // suffixes.
            void AddAssetInfo(BinanceIsolatedMarginAsset asset, string prefix) {
                var idPrefix = prefix.ToLowerInvariant();
                message.SymbolAdditionalInfo.Add(new AdditionalInfoItem {
                    GroupInfo = a.co.냶냭(),
                    SortIndex = sortIndex++,
                    Id = idPrefix + a.co.넌냘(),
                    NameKey = prefix + a.co.냎낲(),
                    ToolTipKey = prefix + a.co.냎낲(),
                    DataType = ComparingType.String,
                    Value = asset.Asset,
                });
                message.SymbolAdditionalInfo.Add(new AdditionalInfoItem {
                    GroupInfo = a.co.냶냭(),
                    SortIndex = sortIndex++,
                    Id = idPrefix + a.co.냎낕(),
                    NameKey = prefix + a.co.냎낢(),
                    ToolTipKey = prefix + a.co.냎낢(),
                    DataType = ComparingType.Double,
                    Value = (double)asset.TotalAsset,
                    FormattingDescription = new AssetFormattingDescription(asset.Asset, (double)asset.TotalAsset, true) {
                        AllowFormatDefaultValue = true,
                    },
                });
                message.SymbolAdditionalInfo.Add(new AdditionalInfoItem {
                    GroupInfo = a.co.냶냭(),
                    SortIndex = sortIndex++,
                    Id = idPrefix + a.co.냎낶(),
                    NameKey = prefix + a.co.냎낾(),
                    ToolTipKey = prefix + a.co.냎낾(),
                    DataType = ComparingType.Double,
                    Value = (double)asset.Free,
                    FormattingDescription = new AssetFormattingDescription(asset.Asset, (double)asset.Free, true) {
                        AllowFormatDefaultValue = true,
                    },
                });
                // Borrowed and Interest go through 낙.낙낼.낿 with NaN as the second argument, while
                // TotalAsset, Free and NetAsset are cast directly to double.
                message.SymbolAdditionalInfo.Add(new AdditionalInfoItem {
                    GroupInfo = a.co.냶냭(),
                    SortIndex = sortIndex++,
                    Id = idPrefix + a.co.냎낓(),
                    NameKey = prefix + a.co.냎낻(),
                    ToolTipKey = prefix + a.co.냎낻(),
                    DataType = ComparingType.Double,
                    Value = 낙.낙낼.낿(asset.Borrowed, double.NaN),
                    FormattingDescription = new AssetFormattingDescription(asset.Asset, 낙.낙낼.낿(asset.Borrowed, double.NaN), true) {
                        AllowFormatDefaultValue = true,
                    },
                });
                message.SymbolAdditionalInfo.Add(new AdditionalInfoItem {
                    GroupInfo = a.co.냶냭(),
                    SortIndex = sortIndex++,
                    Id = idPrefix + a.co.냎냐(),
                    NameKey = prefix + a.co.냎냝(),
                    ToolTipKey = prefix + a.co.냎냝(),
                    DataType = ComparingType.Double,
                    Value = 낙.낙낼.낿(asset.Interest, double.NaN),
                    FormattingDescription = new AssetFormattingDescription(asset.Asset, 낙.낙낼.낿(asset.Interest, double.NaN), true) {
                        AllowFormatDefaultValue = true,
                    },
                });
                message.SymbolAdditionalInfo.Add(new AdditionalInfoItem {
                    GroupInfo = a.co.냶냭(),
                    SortIndex = sortIndex++,
                    Id = idPrefix + a.co.냶낓(),
                    NameKey = prefix + a.co.냎냜(),
                    ToolTipKey = prefix + a.co.냎냜(),
                    DataType = ComparingType.Double,
                    Value = (double)asset.NetAsset,
                    FormattingDescription = new AssetFormattingDescription(asset.Asset, (double)asset.NetAsset, true) {
                        AllowFormatDefaultValue = true,
                    },
                });
                // Unlike the other asset rows, this one formats its value against a fixed currency
                // string rather than the row's own asset name.
                message.SymbolAdditionalInfo.Add(new AdditionalInfoItem {
                    GroupInfo = a.co.냶냭(),
                    SortIndex = sortIndex++,
                    Id = idPrefix + a.co.냎냻(),
                    NameKey = prefix + a.co.냎냁(),
                    ToolTipKey = prefix + a.co.냎냁(),
                    DataType = ComparingType.Double,
                    Value = (double)asset.NetAssetOfBtc,
                    FormattingDescription = new AssetFormattingDescription(a.co.낒나(), (double)asset.NetAssetOfBtc, true) {
                        AllowFormatDefaultValue = true,
                    },
                });
            }
            // Margin level is stored as a double after RoundTo(-2), so it sorts and compares
            // numerically.
            message.SymbolAdditionalInfo.Add(new AdditionalInfoItem {
                GroupInfo = a.co.냶냭(),
                SortIndex = sortIndex++,
                Id = a.co.냶너(),
                NameKey = a.co.냶난(),
                ToolTipKey = a.co.냶난(),
                DataType = ComparingType.Double,
                Value = ((double)assetInfo.MarginLevel).RoundTo(-2),
            });
            // Margin ratio is built as text, the ratio followed by a fixed suffix, so it compares
            // as a string rather than as a number.
            message.SymbolAdditionalInfo.Add(new AdditionalInfoItem {
                GroupInfo = a.co.냶냭(),
                SortIndex = sortIndex++,
                Id = a.co.냶냣(),
                NameKey = a.co.냶넎(),
                ToolTipKey = a.co.냶넎(),
                DataType = ComparingType.String,
                Value = $"{assetInfo.MarginRatio}{a.co.낒넑()}",
            });
            // The base asset rows are added before the quote rows, so they take the lower sort
            // indices.
            AddAssetInfo(assetInfo.BaseAsset, a.co.냶냤());
            AddAssetInfo(assetInfo.QuoteAsset, a.co.냶냡());
            return message;
        }
        public override MessageCryptoAssetBalances 낿(BinanceAccountBalance balance) {
            var message = base.낿(balance);
            // Debt and Equity pass 0 as the second argument, where the symbol rows pass NaN.
            message.Debt = 낙.낙낼.낿(balance.Debt, 0d);
            message.Equity = 낙.낙낼.낿(balance.NetAsset, 0d);
            // EquityInBTC keeps whatever the base set unless NetAsset is present and the inherited
            // rate lookup succeeds. For example, a NetAsset of 2.5 at a rate of 0.01 gives 0.025.
            if (balance.NetAsset != null && this.낿(balance.Asset, a.co.낒나(), out double rate)) {
                message.EquityInBTC = (double)(balance.NetAsset * (decimal)rate);
            }
            return message;
        }
        public override BinanceNewOrderQueryParams 낿(OrderRequestParameters parameters) {
            var query = base.낿(parameters);
            query.SideEffectType = 낙.OrderAdditionalParameters.냶(parameters.AdditionalParameters);
            query.IsIsolated = 낙.OrderAdditionalParameters.냯(parameters.AdditionalParameters) == a.co.낒냨();
            // The auto-borrow check runs only when the setting is on, the chosen side-effect type
            // matches one specific value, and a calculator exists.
            if (vendorContext.Settings.UseAutoBorrowing && query.SideEffectType == a.co.낒넊() && maxBorrowableCalculator != null) {
                // Populate must run before the reads below, so that AvailableBalance, Total and
                // Quantity reflect this order's parameters.
                maxBorrowableCalculator.Populate(parameters.AdditionalParameters.ToArray(), parameters);
                double available = maxBorrowableCalculator.AvailableBalance;
                // A buy compares Total against the available balance, and any other side compares
                // Quantity. A buy with Total 150 and 100 available switches the side-effect type,
                // while a Total of 80 keeps it. If either value is NaN, the type is left
                // unchanged.
                double required = parameters.Side == TradingPlatform.BusinessLayer.Side.Buy ? maxBorrowableCalculator.Total : maxBorrowableCalculator.Quantity;
                if (!double.IsNaN(available) && !double.IsNaN(required) && required > available) {
                    query.SideEffectType = a.co.낒냒();
                }
            }
            return query;
        }
        public override BinanceCancelOrderQueryParams 낿(CancelOrderRequestParameters parameters) {
            var query = base.낿(parameters);
            // If the order is not in the cache, IsIsolated stays as the base query set it.
            if (vendorContext.Cache.Orders.TryGetValue(parameters.OrderId, out BinanceOrder order)) {
                query.IsIsolated = order.IsIsolated;
            }
            return query;
        }
        /// <summary>
        /// A modify request also yields a cancel query, and it gets the same isolated-flag lookup
        /// as a cancel.
        /// </summary>
        public override BinanceCancelOrderQueryParams 낿(ModifyOrderRequestParameters parameters) {
            var query = base.낿(parameters);
            if (vendorContext.Cache.Orders.TryGetValue(parameters.OrderId, out BinanceOrder order)) {
                query.IsIsolated = order.IsIsolated;
            }
            return query;
        }
        private protected override void 낿(MessageOpenOrder message, BinanceOrder order) {
            base.낿(message, order);
            // The row is added only when the isolated flag is known. The list is created here if
            // the base left it null.
            if (order.IsIsolated != null) {
                message.AdditionalInfoItems ??= new List<AdditionalInfoItem>();
                message.AdditionalInfoItems.Add(new AdditionalInfoItem {
                    Id = a.co.낒냍(),
                    NameKey = a.co.낒냺(),
                    Value = order.IsIsolated.Value ? a.co.낒냨() : a.co.낒냉(),
                });
            }
        }
    }
}
